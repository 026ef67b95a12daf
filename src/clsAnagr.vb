''' <summary>
''' Holds client, contact and note text fields, each initialised to an empty string.
''' </summary>
Public Class clsAnagr
    Public committente As String = ""
    Public indirizzo As String = ""
    Public telefono As String = ""
    Public email As String = ""
    Public esecutore As String = ""
    Public commento As String = ""
End Class
