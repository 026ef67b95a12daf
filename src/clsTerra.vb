' Computes ground-contact losses for a floor, a buried wall and optionally a suspended floor.
' Perimeter P, depth z, height h, soil lambda and the element U values feed calcLs, which yields
' Ubf, Ubw, Ls and the capacity C, and calcHg then adds the bridges in ponti. Every input setter
' ends in calcLs, directly or through calcHV, so the results stay current. calcLsRif and
' calcLsClass reuse the last Ubf and Ubw with reference U values.
Imports System.Collections.ObjectModel
Imports System.Math
Public Class clsTerra
    Public descr As String
    Public ambConf As Byte
    Public clima As clsClima
    Public pavimento, muro, pavSosp As clsParete
    Dim mP, mZ, mH As Double
    Dim mTipoTerr As Byte
    Dim mLambda, mBg, mB, mDt, mDw, mUbf, mUbw As Double
    Dim mLs, mC, mHV, mVvent, mEps As Double
    Dim mTipoScherm As Byte
    Dim mFw As Double
    ''' <summary>
    ''' Linear bridges whose length times psi calcHg adds to Ls.
    ''' </summary>
    Public ponti As New Collection(Of clsGiunto)
    Dim mHg, mHgRif, mHgClass As Double
    ''' <summary>
    ''' Each property assignment here reruns calcLs on the copy, after the cloned walls are in
    ''' place.
    ''' </summary>
    Public Function clone() As clsTerra
        Dim newClsTerra As New clsTerra(clima)
        With newClsTerra
            .pavimento = pavimento.clone
            .muro = muro.clone
            .pavSosp = pavSosp.clone
            .ambConf = ambConf
            For Each ponte As clsGiunto In ponti
                .ponti.Add(ponte.clone)
            Next
            .P = mP
            .z = mZ
            .h = mH
            .tipoTerr = mTipoTerr
            .lambda = mLambda
            .tipoScherm = mTipoScherm
            .fw = mFw
            .eps = mEps
            .vVent = mVvent
        End With

        clone = newClsTerra
    End Function
    Property vVent As Double
        Get
            vVent = mVvent
        End Get
        Set(ByVal value As Double)
            mVvent = value
            calcHV()
        End Set
    End Property
    Property tipoTerr As Byte
        Get
            tipoTerr = mTipoTerr
        End Get
        Set(value As Byte)
            mTipoTerr = value
            ' Type 1..3 sets lambda; other values keep the current one but still recalculate.
            Select Case mTipoTerr
                Case 1
                    mLambda = 1.5
                Case 2
                    mLambda = 2
                Case 3
                    mLambda = 3.5
            End Select
            calcLs()
        End Set
    End Property
    Property tipoScherm As Byte
        Get
            tipoScherm = mTipoScherm
        End Get
        Set(value As Byte)
            mTipoScherm = value
            Select Case mTipoScherm
                Case 0 : mFw = 0.02
                Case 1 : mFw = 0.05
                Case 2 : mFw = 0.1
            End Select
            calcHV()
        End Set
    End Property
    Property lambda As Double
        Get
            lambda = mLambda
        End Get
        Set(value As Double)
            mLambda = value
            calcLs()
        End Set
    End Property
    ReadOnly Property Hv As Double
        Get
            Hv = mHV
        End Get
    End Property
    Property P As Double
        Get
            P = mP
        End Get
        Set(ByVal value As Double)
            mP = value
            calcHV()
        End Set
    End Property
    Property h As Double
        Get
            h = mH
        End Get
        Set(ByVal value As Double)
            mH = value
            calcLs()
        End Set
    End Property
    Property z As Double
        Get
            z = mZ
        End Get
        Set(ByVal value As Double)
            mZ = value
            calcLs()
        End Set
    End Property
    Property eps As Double
        Get
            eps = mEps
        End Get
        Set(ByVal value As Double)
            mEps = value
            calcHV()
        End Set
    End Property
    Property fw As Double
        Get
            fw = mFw
        End Get
        Set(ByVal value As Double)
            mFw = value
            calcHV()
        End Set
    End Property
    ''' <summary>
    ''' Ventilation term. For example, vVent 4, P 40, eps 0.003 and fw 0.05 give 725×4×40×0.003×0.05
    ''' = 17.4.
    ''' </summary>
    Public Sub calcHV()
        mHV = 725 * mVvent * mP * mEps * mFw
        calcLs()
    End Sub
    ReadOnly Property Ls As Double
        Get
            Ls = mLs
        End Get
    End Property
    ReadOnly Property Ubf As Double
        Get
            Ubf = mUbf
        End Get
    End Property
    ReadOnly Property Ubw As Double
        Get
            Ubw = mUbw
        End Get
    End Property
    ReadOnly Property C As Double
        Get
            C = mC
        End Get
    End Property
    Property bg As Double
        Get
            bg = mBg
        End Get
        Set(value As Double)
            mBg = value
        End Set
    End Property
    Public Sub calcLs()
        If pavimento.U = 0 Then
            ' A floor with U 0 is given U = 1/(0.17 + 0.04) ≈ 4.76, so that dt has no division by
            ' zero.
            pavimento.U = 1 / (0.17 + 0.04)
        End If
        If mP = 0 Then
            mB = 0
        Else
            ' For example, floor area 100 and P 40 give B = 5; a P of 0 gives B = 0.
            mB = 2 * pavimento.area(0) / mP
        End If
        mDt = muro.spess + mLambda / pavimento.U
        If mDt + 0.5 * mZ = 0 Then
            mUbf = 0
        Else
            ' For example, lambda 2, B 5, dt 0.5 and z 0 take the first branch: 4×ln(π×5/0.5 +
            ' 1)/(π×5 + 0.5) ≈ 0.86.
            If mDt + 0.5 * z < mB Then
                mUbf = 2 * mLambda * Math.Log(PI * mB / (mDt + 0.5 * z) + 1) / (PI * B + mDt + 0.5 * z)
            Else
                mUbf = mLambda / (0.457 * mB + mDt + 0.5 * z)
            End If

        End If
        If muro.U = 0 Then
            mDw = 0
        Else
            mDw = mLambda / muro.U
        End If
        ' With no depth or no wall U there is no buried wall loss.
        If z = 0 Or muro.U = 0 Then
            mUbw = 0
        Else
            If mDw >= mDt Then
                mUbw = 2 * mLambda / (PI * z) * (1 + 0.5 * mDt / (mDt + z)) * Math.Log(z / mDw + 1)
            Else
                mUbw = 2 * mLambda / (PI * z) * (1 + 0.5 * mDw / (mDw + z)) * Math.Log(z / mDw + 1)
            End If
        End If
        ' ambConf 1 puts the suspended floor in series with the ground path: hSosp 30 and hTerra
        ' 60 give 30×60/90 = 20. C then uses the suspended floor and the wall above ground.
        ' Otherwise Ls and C use the floor and the buried wall.
        If ambConf = 1 Then
            Dim hSosp As Double = pavSosp.area(0) * pavSosp.U
            Dim hTerra As Double = pavimento.area(0) * mUbf + z * mP * mUbw + h * mP * muro.U + mHV
            If hSosp + hTerra > 0 Then
                mLs = hSosp * hTerra / (hSosp + hTerra)
            Else
                mLs = 0
            End If
            mC = pavimento.area(0) * pavSosp.chiInt + h * mP * muro.chiInt

        Else
            mLs = pavimento.area(0) * mUbf + z * mP * mUbw
            mC = pavimento.area(0) * pavimento.chiInt + z * mP * muro.chiInt
        End If

        calcHg()
    End Sub
    ''' <summary>
    ''' Uses Ubf, Ubw and HV from the last calcLs, so calcLs must run first. Urif index 2 replaces
    ''' the floor U and index 1 the wall U. Bridges are not added.
    ''' </summary>
    Public Sub calcLsRif(ByVal bAnno As Byte)
        If ambConf = 1 Then
            Dim hSosp As Double = pavSosp.area(0) * zenvozoRif.Urif(bAnno, 2)
            Dim hTerra As Double = pavimento.area(0) * mUbf + z * mP * mUbw + h * mP * muro.U + mHV
            If hSosp + hTerra > 0 Then
                mHgRif = hSosp * hTerra / (hSosp + hTerra)
            Else
                mHgRif = 0
            End If

        Else
            mHgRif = pavimento.area(0) * zenvozoRif.Urif(bAnno, 2) + z * mP * zenvozoRif.Urif(bAnno, 1)
        End If
    End Sub
    ''' <summary>
    ''' Same as calcLsRif with the first Urif index fixed at 1.
    ''' </summary>
    Public Sub calcLsClass()
        If ambConf = 1 Then
            Dim hSosp As Double = pavSosp.area(0) * zenvozoRif.Urif(1, 2)
            Dim hTerra As Double = pavimento.area(0) * mUbf + z * mP * mUbw + h * mP * muro.U + mHV
            If hSosp + hTerra > 0 Then
                mHgClass = hSosp * hTerra / (hSosp + hTerra)
            Else
                mHgClass = 0
            End If

        Else
            mHgClass = pavimento.area(0) * zenvozoRif.Urif(1, 2) + z * mP * zenvozoRif.Urif(1, 1)
        End If
    End Sub
    ''' <summary>
    ''' Hg is Ls plus each bridge's length times psi.
    ''' </summary>
    Public Sub calcHg()
        Dim item As clsGiunto
        mHg = mLs
        For Each item In ponti
            mHg += item.lungh * item.psi
        Next
    End Sub
    ReadOnly Property Hg As Double
        Get
            Hg = mHg
        End Get
    End Property
    ReadOnly Property HgRif As Double
        Get
            HgRif = mHgRif
        End Get
    End Property
    ReadOnly Property HgClass As Double
        Get
            HgClass = mHgClass
        End Get
    End Property
    ReadOnly Property B As Double
        Get
            B = mB
        End Get
    End Property
    ReadOnly Property dt As Double
        Get
            dt = mDt
        End Get
    End Property
    ReadOnly Property dw As Double
        Get
            dw = mDw
        End Get
    End Property
    ''' <summary>
    ''' With ambConf 1 this is Ls per suspended floor area, or 0 when that area is 0. Otherwise a
    ''' positive orient gives the wall value and anything else the floor value.
    ''' </summary>
    Default ReadOnly Property U(orient As Integer) As Double
        Get
            If ambConf = 1 Then
                If pavSosp.area(0) = 0 Then
                    U = 0
                Else
                    U = mLs / pavSosp.area(0)
                End If
            Else
                If orient > 0 Then
                    U = mUbw
                Else
                    U = mUbf
                End If
            End If
        End Get

    End Property

    ''' <summary>
    ''' Setting tipoTerr last replaces the default lambda of 2 with 1.5 and runs the first calcLs.
    ''' With P still 0, B is 0 and wall losses are 0.
    ''' </summary>
    Public Sub New(ByRef cli As clsClima)
        clima = cli
        pavimento = New clsParete(clima)
        muro = New clsParete(clima)
        pavSosp = New clsParete(clima)
        If clima IsNot Nothing Then
            mVvent = clima.vVentM
        End If
        mLs = 0
        mLambda = 2
        bg = 0.45
        tipoTerr = 1
    End Sub
End Class
