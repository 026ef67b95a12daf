''' <summary>
''' Holds one pane's tau, rho and surface eps values, and its resistance R = spess / lambda. Both
''' the spess and lambda setters recompute R, and R is 0 when lambda is not positive.
''' </summary>
Public Class clsVetro
    Public descr As String
    Public epsInt As Double = 0.837
    Public epsEst As Double = 0.837
    Public tau As Double
    Public rho As Double
    ''' <summary>
    ''' Writing this field directly bypasses the setter and leaves R unchanged.
    ''' </summary>
    Public mSpess As Double
    Private mLambda As Double = 1

    Private mR As Double

    Public Function clone() As clsVetro
        Dim res As clsVetro
        res = New clsVetro
        With res
            .descr = Me.descr
            ' spess and lambda each recompute R, so after both are copied R matches: spess 0.004
            ' with lambda 1 gives R 0.004.
            .spess = Me.mSpess
            .lambda = Me.mLambda
            .epsInt = Me.epsInt
            .epsEst = Me.epsEst
            .tau = Me.tau
            .rho = Me.rho
        End With
        clone = res
    End Function

    Public Property lambda() As Double
        Get
            Return Me.mLambda
        End Get
        Set(ByVal Value As Double)
            Me.mLambda = Value
            If Me.mLambda > 0 Then
                Me.mR = Me.mSpess / Me.mLambda
            Else : Me.mR = 0
            End If
        End Set
    End Property

    Public Property spess() As Double
        Get
            Return Me.mSpess
        End Get
        Set(ByVal Value As Double)
            Me.mSpess = Value
            If Me.mLambda > 0 Then
                Me.mR = Me.mSpess / Me.mLambda
            Else : Me.mR = 0
            End If
        End Set
    End Property

    Public ReadOnly Property R() As Double
        Get
            Return Me.mR
        End Get
    End Property
End Class
