''' <summary>
''' Gives the extra resistance DeltaR of a shutter from a tapp type 0..4 and perm class 1..3.
''' calcDeltaR reruns on either setter, and DeltaR can also be written directly. Types 1..4 give
''' values that rise with perm.
''' </summary>
Public Class clsOscur

    Dim mDeltaR As Double
    Dim mTipoTapp As Byte
    Dim mPerm As Byte
    Public Function clone() As clsOscur
        Dim newClsOscur As New clsOscur
        With newClsOscur
            ' The type and perm are set first and DeltaR last, so a DeltaR entered by hand
            ' survives cloning.
            .tipoTapp = mTipoTapp
            .perm = mPerm
            .DeltaR = mDeltaR
        End With
        clone = newClsOscur
    End Function
    Property perm As Byte
        Get
            perm = mPerm
        End Get
        Set(ByVal value As Byte)
            mPerm = value
            calcDeltaR()
        End Set
    End Property
    Property tipoTapp As Byte
        Get
            tipoTapp = mTipoTapp
        End Get

        Set(ByVal value As Byte)
            mTipoTapp = value
            calcDeltaR()
        End Set
    End Property
    Private Sub calcDeltaR()
        Select Case mTipoTapp
            Case 0 : mDeltaR = 0
            Case 1
                ' A perm outside 1..3 keeps the previous DeltaR, and so does a type above 4.
                Select Case mPerm
                    Case 1 : mDeltaR = 0.09
                    Case 2 : mDeltaR = 0.12
                    Case 3 : mDeltaR = 0.15
                End Select
            Case 2
                Select Case mPerm
                    Case 1 : mDeltaR = 0.12
                    Case 2 : mDeltaR = 0.16
                    Case 3 : mDeltaR = 0.22
                End Select
            Case 3
                Select Case mPerm
                    Case 1 : mDeltaR = 0.13
                    Case 2 : mDeltaR = 0.19
                    Case 3 : mDeltaR = 0.26
                End Select
            Case 4
                Select Case mPerm
                    Case 1 : mDeltaR = 0.14
                    Case 2 : mDeltaR = 0.22
                    Case 3 : mDeltaR = 0.3
                End Select
        End Select
    End Sub
    Property DeltaR As Double
        Get
            DeltaR = mDeltaR
        End Get
        Set(ByVal value As Double)
            mDeltaR = value
        End Set
    End Property

End Class
