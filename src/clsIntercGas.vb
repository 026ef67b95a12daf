''' <summary>
''' Holds one gas-filled gap. Setting IDgas 1..4 loads that gas's conductivity, density, viscosity
''' and specific heat and names descr from enGas, while thickness and R are stored as given. An
''' IDgas of 0 leaves the properties unchanged and gives descr with an empty gas name.
''' </summary>
Public Class clsIntercGas

    Public descr As String
    Dim mLambda, mRho, mMu, mC As Double
    Dim mIDgas As Integer
    Dim mSpess, mR As Double
    Dim enGas(4) As String

    ''' <summary>
    ''' Assigns IDgas through the property, so the copy reloads its gas constants and descr instead
    ''' of copying them.
    ''' </summary>
    Public Function clone() As clsIntercGas
        Dim newClsIC As New clsIntercGas
        With newClsIC
            .IDgas = mIDgas
            .spess = mSpess
            .R = mR
        End With
        clone = newClsIC
    End Function
    ReadOnly Property lambda As Double
        Get
            lambda = mLambda
        End Get
    End Property
    ReadOnly Property rho As Double
        Get
            rho = mRho
        End Get
    End Property
    ReadOnly Property mu As Double
        Get
            mu = mMu
        End Get
    End Property
    ReadOnly Property c As Double
        Get
            c = mC
        End Get
    End Property
    Property IDgas As Integer
        Get
            IDgas = mIDgas
        End Get
        Set(ByVal value As Integer)
            mIDgas = value
            ' IDs above 4 throw IndexOutOfRangeException at the enGas lookup below; the property
            ' values have already been set by then.
            Select Case mIDgas
                Case 1
                    mLambda = 0.02496
                    mRho = 1.232
                    mMu = 0.00001761
                    mC = 1008
                Case 2
                    mLambda = 0.01684
                    mRho = 1.699
                    mMu = 0.00002164
                    mC = 519
                Case 3
                    mLambda = 0.01275
                    mRho = 6.36
                    mMu = 0.00001459
                    mC = 614
                Case 4
                    mLambda = 0.009
                    mRho = 3.56
                    mMu = 0.000024
                    mC = 245
            End Select
            descr = "Intercapedine con " & enGas(mIDgas)
        End Set
    End Property

    ''' <summary>
    ''' Index 0 of enGas is never filled.
    ''' </summary>
    Public Sub New()
        enGas(1) = "aria"
        enGas(2) = "argon"
        enGas(3) = "SF6"
        enGas(4) = "kripton"
    End Sub

    Property R As Double
        Get
            R = mR
        End Get
        Set(ByVal value As Double)
            mR = value
        End Set
    End Property

    Property spess As Double
        Get
            spess = mSpess
        End Get
        Set(ByVal value As Double)
            mSpess = value

        End Set
    End Property
End Class
