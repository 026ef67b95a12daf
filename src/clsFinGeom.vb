''' <summary>
''' This class has no members.
''' </summary>
Public Class clsFinGeom

End Class
