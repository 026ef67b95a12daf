''' <summary>
''' Holds a linear joint or bridge: calcU and calcHg multiply its length by psi. clone copies all
''' four fields.
''' </summary>
Public Class clsGiunto
    Public descr As String
    Public lungh As Double
    Public psi As Double
    Public bMiglio As Byte
    Public Function clone() As clsGiunto
        Dim newClsGiunto As New clsGiunto
        With newClsGiunto
            .descr = descr
            .lungh = lungh
            .bMiglio = bMiglio
            .psi = psi
        End With
        clone = newClsGiunto
    End Function
End Class
