''' <summary>
''' Holds a 2×2 matrix of complex numbers as four clsCompl entries, used as a layer's transfer
''' matrix. clone copies each real and imaginary part into new entries, so the copy shares no
''' element with its source.
''' </summary>
Public Class clsMatrCompl
    'Class che descrive una matrice di due elementi complessi
    Public Z11 As New clsCompl
    Public Z12 As New clsCompl
    Public Z21 As New clsCompl
    Public Z22 As New clsCompl

    Public Function clone() As clsMatrCompl
        Dim retValue As New clsMatrCompl

        With retValue
            .Z11.Re = Me.Z11.Re
            .Z11.Im = Me.Z11.Im
            .Z12.Re = Me.Z12.Re
            .Z12.Im = Me.Z12.Im
            .Z21.Re = Me.Z21.Re
            .Z21.Im = Me.Z21.Im
            .Z22.Re = Me.Z22.Re
            .Z22.Im = Me.Z22.Im

        End With
        Return retValue
    End Function

End Class
