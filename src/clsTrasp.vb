' Computes U and g for a stack of up to three clsVetro panes separated by clsIntercGas layers, all
' indexed from 1. calcU sets each active layer's R by repeatedly sharing a fixed temperature
' difference across the layers until their summed R settles. It then adds the surface and pane
' resistances, and it always ends by calling calcG, which derives tau, q and g from pane tau and
' rho values and the resistances. The incl setter runs that whole chain; the area, U, nrVetri,
' intGas and epsEst setters only store, so calcU must be called after the stack changes. bCalcU or
' bCalcG set to anything but 1 keeps U or g as set by hand.
Imports System.Math
Public Class clsTrasp

    Public descr As String = ""
    Private mArea As Double
    ''' <summary>
    ''' Pane count, 1 to 3. Layer i sits between panes i and i+1, so mIntGas uses slots
    ''' 1..nrVetri-1.
    ''' </summary>
    Private mNrVetri As Byte = 1
    Private mU As Double
    Private mTau As Double
    Private mq As Double
    Private mg As Double
    Private mIncl As Double
    Public bCalcU As Byte = 1
    Public bCalcG As Byte = 1

    Private mVetro(3) As clsVetro
    Private mIntGas(2) As clsIntercGas

    Private mRse As Double = 0.04
    ''' <summary>
    ''' Changed in two places: the vetro setter derives it from the last pane's epsInt, and calcU
    ''' then replaces it with a value chosen by incl.
    ''' </summary>
    Private mRsi As Double = 0.13

    Private mEpsEst As Double = 0.837
    Private mEpsInt As Double = 0.837

    Public Property area() As Double
        Get
            Return mArea
        End Get
        Set(ByVal value As Double)
            mArea = value
        End Set
    End Property

    Public Property U() As Double
        Get
            Return mU
        End Get
        Set(ByVal value As Double)
            mU = value
        End Set
    End Property

    Public Property nrVetri() As Byte
        Get
            Return mNrVetri
        End Get
        Set(ByVal value As Byte)
            mNrVetri = value
        End Set
    End Property

    Default Public Property vetro(ByVal Index As Integer) As clsVetro
        Get
            Return mVetro(Index)
        End Get
        Set(ByVal value As clsVetro)
            mVetro(Index) = value
            If Index = 1 Then
                mEpsEst = mVetro(1).epsEst
            End If
            ' nrVetri must already be set when panes are assigned, or the last pane's epsInt never
            ' reaches mEpsInt. With epsInt 0.837, mRsi = 1 / (3.6 + 4.4) = 0.125.
            If Index = nrVetri Then
                mEpsInt = mVetro(Index).epsInt
                mRsi = 1 / (3.6 + 4.4 * mEpsInt / 0.837)
            End If
        End Set
    End Property

    Public Property intGas(ByVal Index As Integer) As clsIntercGas
        Get
            Return mIntGas(Index)
        End Get
        Set(ByVal value As clsIntercGas)
            mIntGas(Index) = value
        End Set
    End Property

    Public Sub calcU()
        Const R_INF_INT_INC1 As Double = 0.1
        Const R_INF_INT_INC2 As Double = 0.13

        Dim beta(2) As Double
        Dim T As Double, tolleranza As Double, D1 As Double, D2 As Double
        Dim Gr As Double, Pr As Double, Nu As Double, H As Double, condac(2) As Double, conv(2) As Double
        Dim deltaT As Double
        Dim i As Integer
        Dim R As Double
        Dim p1 As Double, p2 As Double

        T = 283
        deltaT = 15
        tolleranza = 0.0001

        ' Fit parameters linear in incl. At incl 0 they are p1 0.16 and p2 0.28; at the default 90
        ' they are p1 0.035 and p2 0.38.
        If Me.mIncl < 45 Then
            p1 = -0.06 * Me.mIncl / 45 + 0.16
            p2 = 0.03 * Me.mIncl / 45 + 0.28
        Else
            p1 = -0.065 * Me.mIncl / 45 + 0.165
            p2 = 0.07 * Me.mIncl / 45 + 0.24
        End If

        If Me.mNrVetri > 1 Then
            For i = 1 To Me.mNrVetri - 1
                ' Computed once from the facing surfaces. With both eps at 0.837 the denominator
                ' is 2 / 0.837 - 1, about 1.39.
                condac(i) = 4 * zenvozoUtil.sigma * (T ^ 3) / (1 / Me.mVetro(i).epsInt + 1 / Me.mVetro(i + 1).epsEst - 1)
                ' Starting split shares deltaT evenly, for example 7.5 per layer with three panes.
                beta(i) = deltaT / (Me.mNrVetri - 1)
            Next

            D1 = 0
            D2 = 1
            ' D2 starts at 1 so at least one pass runs. Each pass refreshes layer R from the
            ' current beta, then reshares deltaT in proportion to each R, until the sum moves by
            ' less than tolleranza.
            Do While D2 > tolleranza
                For i = 1 To Me.mNrVetri - 1
                    ' Layers with IDgas 0 keep whatever R they already hold, and that R still
                    ' counts in H.
                    If Me.mIntGas(i).IDgas > 0 Then
                        Gr = 9.81 * Me.mIntGas(i).spess ^ 3 * beta(i) * Me.mIntGas(i).rho ^ 2 / (T * Me.mIntGas(i).mu ^ 2)
                        Pr = Me.mIntGas(i).mu * Me.mIntGas(i).c / Me.mIntGas(i).lambda
                        Nu = p1 * (Gr * Pr) ^ p2
                        ' Floored at 1, so conv never falls below lambda / spess.
                        If Nu < 1 Then Nu = 1
                        conv(i) = Nu * Me.mIntGas(i).lambda / Me.mIntGas(i).spess
                        Me.mIntGas(i).R = 1 / (condac(i) + conv(i))
                    End If
                Next i

                H = 0
                For i = 1 To Me.mNrVetri - 1
                    H = H + Me.mIntGas(i).R
                Next i
                D2 = Abs(H - D1)
                D1 = H
                For i = 1 To Me.mNrVetri - 1
                    beta(i) = deltaT * Me.mIntGas(i).R / H
                Next

            Loop
            H = 0
            For i = 1 To Me.mNrVetri - 1
                H = H + Me.mIntGas(i).R
            Next
        End If ' >1 vetro
        ' With one pane H stays 0, so R is Rse + Rsi + pane R. At incl 90 a pane R of 0.004 gives
        ' R = 0.174 and U about 5.75.
        If Me.mIncl < 45 Then
            Me.mRsi = R_INF_INT_INC1
        Else
            Me.mRsi = R_INF_INT_INC2
        End If
        R = H + Me.mRse + Me.mRsi
        For i = 1 To mNrVetri
            R = R + Me.mVetro(i).R
        Next
        If Me.bCalcU = 1 Then
            Me.mU = 1 / R
        End If
        ' Runs even when bCalcU is not 1, using the layer R values just computed.
        Me.calcG()
    End Sub

    Private Sub calcG()
        Dim a(3) As Double, delta As Double, rcap() As Double
        Dim p() As Double, R() As Double, K() As Double
        Dim i As Integer
        Dim D As Double
        ReDim p(3)
        ReDim K(3) ' coefficienti G
        ReDim R(3)
        ReDim rcap(3)
        For i = 1 To 3
            p(i) = 0
            ' Absent panes act as K 1, p 0 and R 0, so the three-pane formulas reduce. One pane
            ' with tau 0.8 and rho 0.1 gives delta 1, tau 0.8, a(1) 0.1, and a(2) and a(3) both 0.
            ' At incl 90 that makes q = 0.1 × 0.04 / 0.17 ≈ 0.024 and g ≈ 0.824.
            K(i) = 1
            R(i) = 0
        Next
        If Me.mNrVetri = 2 Then
            R(1) = Me.mIntGas(1).R + Me.mVetro(1).R + Me.mVetro(2).R
        End If
        If Me.mNrVetri = 3 Then
            ' With three panes, the middle pane's R is split half to each side.
            R(1) = Me.mIntGas(1).R + Me.mVetro(1).R + 1 / 2 * Me.mVetro(2).R
            R(2) = Me.mIntGas(2).R + Me.mVetro(3).R + 1 / 2 * Me.mVetro(2).R
        End If
        For i = 1 To Me.mNrVetri
            K(i) = Me.mVetro(i).tau
            p(i) = Me.mVetro(i).rho
        Next
        delta = (1 - p(1) * p(2)) * (1 - p(2) * p(3))
        delta = delta - p(1) * p(3) * K(2) ^ 2
        Me.mTau = K(1) * K(2) * K(3) / delta
        D = 1 - p(2) * p(3)
        For i = 1 To 3
            rcap(i) = 1 - K(i) - p(i)
        Next
        a(1) = rcap(1) + K(1) * rcap(1) * (p(2) * D + K(2) ^ 2 * p(3)) / delta
        a(2) = K(1) * rcap(2) * (D + K(2) * p(3)) / delta
        a(3) = K(1) * K(2) * rcap(3) / delta
        Me.mq = (a(1) + a(2) + a(3)) * Me.mRse
        Me.mq = Me.mq + (a(2) + a(3)) * R(1)
        Me.mq = Me.mq + a(3) * R(2)
        Me.mq = Me.mq / (Me.mRse + R(1) + R(2) + Me.mRsi)
        If Me.bCalcG = 1 Then
            Me.mg = Me.mTau + Me.mq
        End If
    End Sub

    Public Property g() As Double
        Get
            Return Me.mg
        End Get
        Set(ByVal Value As Double)
            Me.mg = Value
        End Set
    End Property

    Public ReadOnly Property Rsi() As Double
        Get
            Return Me.mRsi
        End Get
    End Property

    Public ReadOnly Property Rse() As Double
        Get
            Return Me.mRse
        End Get
    End Property

    Public Sub New()
        Dim i As Integer
        ' Set on the field directly, so no calcU runs during construction.
        Me.mIncl = 90
        Me.mEpsInt = 0.837
        Me.mEpsEst = 0.837
        For i = 1 To 3
            Me.mVetro(i) = New clsVetro
            Me.mVetro(i).descr = "Vetro " & i.ToString
        Next
        For i = 1 To 2
            Me.mIntGas(i) = New clsIntercGas
            Me.mIntGas(i).descr = "Intercapedine"
        Next
    End Sub

    Public Property epsEst() As Double
        Get
            Return Me.mEpsEst
        End Get
        Set(ByVal Value As Double)
            Me.mEpsEst = Value
        End Set
    End Property

    Public Property incl() As Double
        Get
            Return Me.mIncl
        End Get
        Set(ByVal Value As Double)
            Me.mIncl = Value
            Me.calcU()
        End Set
    End Property

    Public ReadOnly Property tau() As Double
        Get
            Return Me.mTau
        End Get
    End Property

    Public ReadOnly Property q() As Double
        Get
            Return Me.mq
        End Get
    End Property
End Class
