' Converts a material's declared conductivity lambdaD into a design value lambdaP for a given
' temperature and relative humidity. Setting tipo runs calcF, which reads the material's rows from
' the ft table, picks or interpolates the temperature coefficient fT against lambdaD, and loads
' the moisture-curve data. lambdaProg then multiplies lambdaD by an exponential temperature factor
' and an exponential moisture factor built from b and w. The setters for lambdaD, Tprog, urProg,
' fT and fw recompute lambdaP at once. Those for w100, wRif and urRif do not, so their effect
' appears only at the next recomputation.
Imports System.Data.SQLite

Public Class clsConvLambda

    Private mLambdaD As Double
    Private mLambdaP As Double
    Private mFt As Double
    Private mTprog As Double
    Private mTipo As Integer
    Private mTipoUmid As Byte
    Private mW50 As Double
    Private mW80 As Double
    Private mW100 As Double
    Private mFw As Double
    Private mURprog As Double
    Private mURrif As Double
    Private mWrif As Double
    Private mFt1, mFt2 As Double

    Public Function clone() As clsConvLambda
        ' lambdaD is set before tipo so that calcF on the copy interpolates fT from the copied
        ' conductivity. The values assigned after tipo then replace what calcF loaded, while w50,
        ' w80 and tipoUmid keep the database values.
        Dim retValue As New clsConvLambda

        With retValue
            .lambdaD = mLambdaD
            .tipo = mTipo
            .Tprog = mTprog
            .fT = mFt
            .fw = mFw
            .w100 = mW100
            .wRif = mWrif
            .urRif = mURrif
            .urProg = mURprog
        End With

        Return retValue
    End Function

    Public ReadOnly Property lambdaP As Double
        Get
            lambdaP = mLambdaP
        End Get
    End Property
    Public Property lambdaD As Double
        Get
            lambdaD = mLambdaD
        End Get
        Set(ByVal Value As Double)
            mLambdaD = Value
            mLambdaP = lambdaProg(mTprog, mURprog)
        End Set
    End Property
    Public Property tipo As Integer
        Get
            tipo = mTipo
        End Get
        Set(ByVal Value As Integer)
            mTipo = Value
            calcF()
        End Set
    End Property
    Public ReadOnly Property w50 As Double
        Get
            w50 = mW50
        End Get
    End Property
    Public ReadOnly Property w80 As Double
        Get
            w80 = mW80
        End Get
    End Property
    Public Property w100 As Double
        Get
            w100 = mW100
        End Get
        Set(ByVal Value As Double)
            mW100 = Value
        End Set
    End Property
    Public Property urProg As Double
        Get
            urProg = mURprog
        End Get
        Set(ByVal Value As Double)
            mURprog = Value
            mLambdaP = lambdaProg(mTprog, mURprog)
        End Set
    End Property
    Public Property urRif As Double
        Get
            urRif = mURrif
        End Get
        Set(ByVal Value As Double)
            mURrif = Value
        End Set
    End Property
    Public Property wRif As Double
        Get
            wRif = mWrif
        End Get
        Set(ByVal Value As Double)
            mWrif = Value
        End Set
    End Property
    Public ReadOnly Property tipoUmid As Byte
        Get
            tipoUmid = mTipoUmid
        End Get
    End Property

    Public Property fw As Double
        Get
            fw = mFw
        End Get
        Set(ByVal Value As Double)
            mFw = Value
            mLambdaP = lambdaProg(mTprog, mURprog)
        End Set
    End Property

    Private Sub calcF()
        Dim dbComm As SQLiteCommand
        Dim dbReader As SQLiteDataReader
        ' Rows go into indices 1 to count and index 0 stays 0, so the arrays hold at most five
        ' rows per material.
        Dim mLamb(5) As Double
        Dim mFtt(5) As Double
        Dim count As Integer

        dbComm = New SQLiteCommand("SELECT * FROM ft WHERE IDmat=@IDmat ORDER BY ID", conn)
        dbComm.Parameters.AddWithValue("@IDmat", mTipo)
        dbReader = dbComm.ExecuteReader()
        ' A type without moisture data leaves none of the previous type's.
        mTipoUmid = 0 : mW50 = 0 : mW80 = 0 : mW100 = 0 : mURrif = 0 : mWrif = 0 : mFw = 0

        Do While dbReader.Read
            count = count + 1
            mLamb(count) = dbReader.Item("lambda")
            mFtt(count) = dbReader.Item("ft")
            ' If several rows carry moisture data, the last one read wins. urRif 0.5 with wRif =
            ' W50 is the point the moisture curve w is made to pass through.
            If (CByte(dbReader.Item("tipoUmid")) > 0) Then
                mTipoUmid = dbReader.Item("tipoUmid")
                mW50 = dbReader.Item("W50")
                mW80 = dbReader.Item("W80")
                mW100 = dbReader.Item("W100")
                mURrif = 0.5
                mWrif = mW50
                mFw = dbReader.Item("fw")
            End If
        Loop
        dbReader.Close()

        ' Type 13 uses two fT values from the first two rows: one up to 20 °C and one above.
        ' fT itself is not changed here; lambdaProg keeps the two for the setters.
        If (mTipo = 13) Then
            mFt1 = mFtt(1)
            mFt2 = mFtt(2)
            mLambdaP = lambdaProg(mTprog, mURprog, 1, mFtt(1), mFtt(2))
        Else
            ' A single row gives its fT for any lambdaD. With no rows count stays 0, so a positive
            ' lambdaD exceeds mLamb(0) = 0 and fT becomes mFtt(0) = 0.
            If (count = 1) Then
                mFt = mFtt(1)
            Else
                If (mLambdaD > mLamb(count)) Then
                    mFt = mFtt(count)
                ElseIf (mLambdaD < mLamb(1)) Then
                    mFt = mFtt(1)
                Else
                    ' The rows must be ascending in lambda. The loop does not stop at a match, so
                    ' a lambdaD equal to an inner table value takes the later bracket.
                    For i = 2 To count
                        If (mLambdaD >= mLamb(i - 1) And mLambdaD <= mLamb(i)) Then
                            mFt = interp(mLambdaD, mLamb(i - 1), mLamb(i), mFtt(i - 1), mFtt(i))
                        End If
                    Next
                End If
            End If
            mLambdaP = lambdaProg(mTprog, mURprog)
        End If

    End Sub

    Public Property Tprog As Double
        Get
            Tprog = mTprog
        End Get
        Set(ByVal Value As Double)
            mTprog = Value
            mLambdaP = lambdaProg(mTprog, mURprog)
        End Set
    End Property
    Public Property fT As Double
        Get
            fT = mFt
        End Get
        Set(ByVal Value As Double)
            mFt = Value
            mLambdaP = lambdaProg(mTprog, mURprog)
        End Set
    End Property

    ''' <summary>
    ''' Worked case with fw = 0: lambdaD 0.04, fT 0.003 and Tp 30 give 0.04·e^0.06 ≈ 0.04247. With
    ''' tipoCalc 1, ft1 0.004 and ft2 0.006, the 20 °C value is 0.04·e^0.04 ≈ 0.04163, and at 30 °C
    ''' it becomes 0.04163·e^0.06 ≈ 0.04421. At Tp 10 and URp 0.5 both factors are 1.
    ''' </summary>
    Public Function lambdaProg(ByVal Tp As Double,
                               ByVal URp As Double,
                               Optional ByVal tipoCalc As Byte = 0,
                               Optional ByVal ft1 As Double = 0,
                               Optional ByVal ft2 As Double = 0) As Double
        Dim mTref As Double
        Dim mLamdaRef As Double
        Dim lambdaT As Double

        mTref = 10
        ' Type 13 keeps its two slopes whichever setter recomputes it.
        If (mTipo = 13 And tipoCalc = 0) Then Return lambdaProg(Tp, URp, 1, mFt1, mFt2)

        If (tipoCalc = 1) Then
            If (Tp > 20) Then
                mLamdaRef = mLambdaD * Math.Exp(ft1 * (20 - mTref))
                lambdaT = mLamdaRef * Math.Exp(ft2 * (Tp - 20))
            Else
                lambdaT = mLambdaD * Math.Exp(ft1 * (Tp - mTref))
            End If
        Else
            lambdaT = mLambdaD * Math.Exp(mFt * (Tp - mTref))
        End If

        ' Moisture content at URp is compared with that at 0.5, so the factor is 1 when URp is 0.5
        ' or fw is 0. The first b() call may store a zero wRif as 0.0001.
        Dim wProg As Double = w(URp, b())
        Dim wref As Double = w(0.5, b())
        Return lambdaT * Math.Exp(mFw * (wProg - wref))

    End Function

    ''' <summary>
    ''' b makes w pass through (urRif, wRif) and reach w100 at ur = 1. For example, urRif 0.5, w100
    ''' 20 and wRif 5 give b = 0.5·15/(10−5) = 1.5, and w(0.5, 1.5) = 20·0.5·0.5/1 = 5. A zero
    ''' denominator returns 0.
    ''' </summary>
    Public Function b() As Double
        If (mWrif = 0) Then mWrif = 0.0001
        If (mURrif * mW100 - mWrif = 0) Then
            Return 0
        Else
            Return mURrif * (mW100 - mWrif) / (mURrif * mW100 - mWrif)
        End If

    End Function

    ''' <summary>
    ''' w(0, b) is 0, and for b other than 1, w(1, b) is w100. When ur equals b the result is 0
    ''' rather than a division by zero.
    ''' </summary>
    Public Function w(ByVal ur As Double, ByVal b As Double) As Double
        If (b = ur) Then
            Return 0
        Else
            Return mW100 * (b - 1) * ur / (b - ur)
        End If
    End Function

End Class
