' Computes heat-loss values for a floor and buried walls in contact with the ground, and
' optionally for a suspended floor over a space below. Each property setter stores its value and
' then calls calcHV or calcLs. calcHV always ends by calling calcLs, so dt, B, Ubf, dw, Ubw, HV
' and Ls are recomputed after every change. Callers can set inputs in any order and read results
' through the read-only properties or through U.
Imports System.Math

Public Class clsControTerra
    ''' <summary>
    ''' Only the value 1 selects the suspended-floor formulas in calcLs and U; any other value is
    ''' treated as a floor on the ground.
    ''' </summary>
    Private mBvesp As Byte 'se True allora si considera che il pavimento sia sottovespaio 
    Private mP As Double
    Private mZ As Double
    Private mH As Double
    Private mTipoTerr As Byte
    Private mLambda As Double
    Private mB As Double
    Private mDt As Double
    Private mDw As Double
    Private mUbf As Double
    Private mUbw As Double
    Private mLs As Double
    Private mHV As Double
    Private mVvent As Double
    Private mEps As Double
    Private mTipoScherm As Byte
    Private mFw As Double
    Private mUpav As Double         'trasmittanza pavimento
    Private mUpavSosp As Double     'trasmittanza pav. sospeso
    Private mUmuro As Double        'trasmittanza muro
    Private mArea As Double
    Private mSpess As Double
    ''' <summary>
    ''' Copies inputs through the public setters, so each assignment recalculates. lambda is
    ''' assigned after tipoTerr, and fw after tipoScherm, so the copied values overwrite the table
    ''' values those setters load. Derived fields are rebuilt by the recalculations rather than
    ''' copied.
    ''' </summary>
    Public Function clone() As clsControTerra
        clone = New clsControTerra()
        With clone
            .P = mP
            .z = mZ
            .h = mH
            .area = mArea
            .spess = mSpess
            .Upav = mUpav
            .tipoTerr = mTipoTerr
            .lambda = mLambda
            .tipoScherm = mTipoScherm
            .fw = mFw
            .eps = mEps
            .bVesp = mBvesp
            .Umuro = mUmuro
            .UpavSosp = mUpavSosp
            .vVent = mVvent
        End With
    End Function
    Public Property area() As Double
        Get
            area = mArea
        End Get
        Set(ByVal Value As Double)
            mArea = Value
            Me.calcLs()
        End Set
    End Property
    Public Property spess() As Double
        Get
            spess = mSpess
        End Get
        Set(ByVal Value As Double)
            mSpess = Value
            Me.calcLs()
        End Set
    End Property
    Public Property Upav() As Double
        Get
            Upav = mUpav
        End Get
        Set(ByVal Value As Double)
            mUpav = Value
            Me.calcLs()
        End Set
    End Property
    Public Property UpavSosp() As Double
        Get
            UpavSosp = mUpavSosp
        End Get
        Set(ByVal Value As Double)
            mUpavSosp = Value
            Me.calcLs()
        End Set
    End Property
    Public Property Umuro() As Double
        Get
            Umuro = mUmuro
        End Get
        Set(ByVal Value As Double)
            mUmuro = Value
            Me.calcLs()
        End Set
    End Property
    Public Property vVent() As Double
        Get
            vVent = mVvent
        End Get
        Set(ByVal Value As Double)
            mVvent = Value
            Me.calcHV()
        End Set
    End Property
    Public Property tipoTerr() As Byte
        Get
            tipoTerr = mTipoTerr
        End Get
        Set(ByVal Value As Byte)
            mTipoTerr = Value
            ' Codes 1 to 3 load lambda 1.5, 2 or 3.5; any other code keeps the current lambda, and
            ' calcLs still runs.
            Select Case mTipoTerr
                Case 1
                    mLambda = 1.5#
                Case 2
                    mLambda = 2#
                Case 3
                    mLambda = 3.5#
            End Select
            Me.calcLs()
        End Set
    End Property
    Public Property tipoScherm() As Byte
        Get
            tipoScherm = mTipoScherm
        End Get
        Set(ByVal Value As Byte)
            mTipoScherm = Value
            ' Codes 0 to 2 load fw 0.02, 0.05 or 0.1; other codes keep fw. calcHV then refreshes
            ' HV and, through it, Ls.
            Select Case mTipoScherm
                Case 0
                    mFw = 0.02#
                Case 1
                    mFw = 0.05#
                Case 2
                    mFw = 0.1#
            End Select
            Me.calcHV()
        End Set
    End Property
    Public Property lambda() As Double
        Get
            lambda = mLambda
        End Get
        Set(ByVal Value As Double)
            mLambda = Value
            Me.calcLs()
        End Set
    End Property
    Public ReadOnly Property Hv() As Double
        Get
            Hv = mHV
        End Get
    End Property
    Public Property P() As Double
        Get
            P = mP
        End Get
        Set(ByVal Value As Double)
            mP = Value
            Call calcHV()
        End Set
    End Property
    Public Property h() As Double
        Get
            h = mH
        End Get
        Set(ByVal Value As Double)
            mH = Value
            Me.calcLs()
        End Set
    End Property
    Public Property z() As Double
        Get
            z = mZ
        End Get
        Set(ByVal Value As Double)
            mZ = Value
            Call calcLs()
        End Set
    End Property
    Public Property eps() As Double
        Get
            eps = mEps
        End Get
        Set(ByVal Value As Double)
            mEps = Value
            Call calcHV()
        End Set
    End Property
    Public Property fw() As Double
        Get
            fw = mFw
        End Get
        Set(ByVal Value As Double)
            mFw = Value
            Call calcHV()
        End Set
    End Property
    Public Sub calcHV()
        ' HV stays 0 while any factor is 0. Example: vVent 2, P 40, eps 0.05 and fw 0.05 give
        ' 725·2·40·0.05·0.05 = 145. HV enters Ls only when bVesp is 1.
        mHV = 725 * mVvent * mP * mEps * mFw
        Call calcLs()
    End Sub
    Public ReadOnly Property Ls() As Double
        Get
            Ls = mLs
        End Get
    End Property
    Public ReadOnly Property Ubf() As Double
        Get
            Ubf = mUbf
        End Get
    End Property
    Public ReadOnly Property Ubw() As Double
        Get
            Ubw = mUbw
        End Get
    End Property
    Private Sub calcLs()
        ' With Upav zero, bare ground, R = 1/Upav is Rsi + Rse = 0.21. Example: spess 0.3, lambda
        ' 2 and Upav 0.5 give dt = 0.3 + 4 = 4.3.
        If mUpav = 0 Then
            'soletta a terra
            mDt = mSpess + mLambda * (0.17 + 0.04)
        Else
            mDt = mSpess + mLambda / mUpav
        End If

        ' B = 2·area/P; for example, area 100 and P 40 give B = 5. P of 0 gives B = 0.
        If mP = 0 Then
            'evito divisione per zero
            mB = 0
        Else
            mB = 2 * mArea / mP
        End If

        'caso piano
        If mDt + 0.5 * mZ = 0 Then
            ' A zero dt + z/2 would divide by zero in both formulas below, so Ubf is set to 0
            ' instead.
            mUbf = 0
        ElseIf mDt + 0.5 * z < mB Then
            ' Used while dt + z/2 is below B (B and z read mB and mZ). Example: dt 4.3, z 0, B 5
            ' and lambda 2 give 4·ln(π·5/4.3 + 1)/(π·5 + 4.3) ≈ 0.31; otherwise Ubf =
            ' lambda/(0.457·B + dt + z/2).
            mUbf = 2 * mLambda * Log((PI * mB) / (mDt + 0.5 * z) + 1) / (PI * B + mDt + 0.5 * z)
        Else
            mUbf = mLambda / (0.457 * mB + mDt + 0.5 * z)
        End If

        '****** caso perimetrale ********
        If mUmuro = 0 Then
            ' With Umuro 0, dw becomes 0, and the next test then also sets Ubw to 0.
            mDw = 0
        Else
            mDw = mLambda / mUmuro
        End If

        ' A z or dw of 0 gives Ubw 0, which also avoids dividing by z. Otherwise the factor before
        ' the logarithm uses the smaller of dt and dw.
        If (z = 0) Or (mDw = 0) Then
            '****** tutto uguale a zero *******
            mUbw = 0
        ElseIf mDw >= mDt Then
            mUbw = 2 * mLambda * (1 + 0.5 * mDt / (mDt + z)) * Log((z / mDw) + 1) / (PI * z)
        Else
            mUbw = 2 * mLambda * (1 + 0.5 * mDw / (mDw + z)) * Log((z / mDw) + 1) / (PI * z)
        End If

        ' With bVesp 1, Udi sums area·Ubf, z·P·Ubw, h·P·Umuro and HV in parallel, then combines in
        ' series with Ucs: Ucs 50 and Udi 50 give Ls 25. The positive-sum test avoids dividing by
        ' zero. Otherwise Ls is area·Ubf + z·P·Ubw.
        If mBvesp = 1 Then
            Dim Ucs As Double
            Dim Udi As Double
            Ucs = mArea * mUpavSosp
            Udi = mArea * mUbf + mZ * mP * mUbw + mH * mP * mUmuro + mHV
            If (Ucs + Udi) > 0 Then
                mLs = Ucs * Udi / (Ucs + Udi)
            Else
                mLs = 0
            End If
        Else
            ' pavimento a terra
            mLs = mArea * mUbf + mZ * mP * mUbw
        End If
    End Sub
    Public ReadOnly Property B() As Double
        Get
            B = mB
        End Get
    End Property
    Public ReadOnly Property dt() As Double
        Get
            dt = mDt
        End Get
    End Property
    Public ReadOnly Property dw() As Double
        Get
            dw = mDw
        End Get
    End Property
    Public Property bVesp() As Byte
        Get
            bVesp = mBvesp
        End Get
        Set(ByVal Value As Byte)
            mBvesp = Value
            Call calcLs()
        End Set
    End Property
    ''' <summary>
    ''' With bVesp 1, U returns Ls per unit area (0 when area is 0) and ignores orient. Otherwise a
    ''' positive orient returns Ubw, and a zero or negative orient returns Ubf.
    ''' </summary>
    Public ReadOnly Property U(ByVal orient As Integer) As Double
        Get
            If mBvesp = 1 Then
                If mArea = 0 Then
                    U = 0
                Else
                    U = mLs / mArea
                End If
            Else
                'terreno , orient<>0 è dispersione verso il vespaio
                If orient > 0 Then
                    'restituisce la trasmittanza tra terreno e aria interna
                    U = mUbw
                Else
                    'restituisce la trasmittanza tra terreno e vespaio
                    U = mUbf
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Setting tipoTerr to 1 replaces lambda 2 with 1.5 and runs calcLs once. fw is not loaded
    ''' here, so fw and HV stay 0 until tipoScherm or fw is set.
    ''' </summary>
    Public Sub New()
        mLs = 0
        mLambda = 2
        Me.tipoTerr = 1
    End Sub
End Class
