''' <summary>
''' Holds the factors tau, rho and alpha, where alpha is kept at 1 - tau - rho, and a factor rid,
''' all filled from lookup tables keyed by the codes tipo, bTrasm and bEsterna. tipoCalc picks which
''' table applies: mode 1 fills rid through calcRid, and mode 2 fills tau, rho and alpha through
''' calcFattori. The code setters re-run the chosen table, so the result follows the latest codes
''' whatever order they are set in. ridRif is only stored and copied. clone rebuilds a copy through
''' the same setters.
''' </summary>
Public Class clsScherm
    ''' <summary>
    ''' Mode selector for the code setters. 0 pins rid at 1, 1 fills rid through calcRid, and 2
    ''' fills tau, rho and alpha through calcFattori. Any other value makes the setters recompute
    ''' nothing.
    ''' </summary>
    Private mTipoCalc As Byte
    Private mTipo As Byte
    Private mBtrasm As Byte
    Private mBesterna As Byte
    ''' <summary>
    ''' rid starts at 1, which is also the value calcRid falls back to when no table entry matches.
    ''' </summary>
    Private mRid As Double = 1
    Private mRidRif As Double = 1
    Private mTau As Double
    Private mRho As Double
    ''' <summary>
    ''' Written only by the tau and rho setters and by calcFattori, each of which sets it to 1 - tau
    ''' - rho from the values current at that moment.
    ''' </summary>
    Private mAlpha As Double
    Public Property tau() As Double
        Get
            tau = Me.mTau
        End Get
        Set(ByVal Value As Double)
            Me.mTau = Value
            ' Recomputed from the current rho, so the order of setting does not matter: tau 0.2
            ' then rho 0.4, or the reverse, both end with alpha 0.4.
            Me.mAlpha = 1 - Me.mTau - Me.mRho
        End Set
    End Property
    Public Property rho() As Double
        Get
            rho = Me.mRho
        End Get
        Set(ByVal Value As Double)
            Me.mRho = Value
            Me.mAlpha = 1 - Me.mTau - Me.mRho
        End Set
    End Property
    Public ReadOnly Property alpha() As Double
        Get
            alpha = Me.mAlpha
        End Get
    End Property
    ''' <summary>
    ''' tipoCalc is copied after tipo, whose setter turns 0 into 1. tau, rho and rid come last so
    ''' the source values override the recomputed ones.
    ''' </summary>
    Public Function clone() As clsScherm
        Dim res As New clsScherm
        With res
            .tipo = Me.mTipo
            .bTrasm = Me.mBtrasm
            .bEsterna = Me.mBesterna
            .tipoCalc = Me.mTipoCalc
            .tau = Me.mTau
            .rho = Me.mRho
            .rid = Me.mRid
            .ridRif = Me.mRidRif
        End With
        clone = res
    End Function
    Public Property tipo() As Byte
        Get
            tipo = Me.mTipo
        End Get
        Set(ByVal Value As Byte)
            Me.mTipo = Value
            ' A non-zero tipo moves an object still in mode 0 to mode 1. On a fresh object,
            ' setting tipo 2 therefore starts the rid lookup, and since bTrasm is still 0 no inner
            ' case matches and rid stays 1.
            If Me.mTipo > 0 And Me.mTipoCalc = 0 Then Me.mTipoCalc = 1
            If Me.mTipoCalc = 1 Then
                Call Me.calcRid()
            ElseIf Me.mTipoCalc = 2 Then
                Call Me.calcFattori()
            End If
        End Set
    End Property
    Public Property bTrasm() As Byte
        Get
            bTrasm = Me.mBtrasm
        End Get
        Set(ByVal Value As Byte)
            Me.mBtrasm = Value
            ' Both table modes read bTrasm, so whichever mode is active is re-run.
            If Me.mTipoCalc = 1 Then
                Call Me.calcRid()
            ElseIf Me.mTipoCalc = 2 Then
                Call Me.calcFattori()
            End If
        End Set
    End Property
    Public Property tipoCalc() As Byte
        Get
            tipoCalc = Me.mTipoCalc
        End Get
        Set(ByVal Value As Byte)
            Me.mTipoCalc = Value
            ' Only modes 0 and 1 act here. In mode 2 the factors are refreshed the next time tipo
            ' or bTrasm is set.
            If Me.mTipoCalc = 0 Then
                Me.mRid = 1
            ElseIf Me.mTipoCalc = 1 Then
                Call Me.calcRid()
            End If
        End Set
    End Property
    Public Property bEsterna() As Byte
        Get
            bEsterna = Me.mBesterna
        End Get
        Set(ByVal Value As Byte)
            Me.mBesterna = Value
            ' Only the rid table reads bEsterna, so mode 2 needs no refresh here.
            If Me.mTipoCalc = 1 Then
                Call Me.calcRid()
            End If
        End Set
    End Property
    ''' <summary>
    ''' tipo codes here run 0..3, while calcRid reads the same field as 1..4. An unlisted bTrasm
    ''' leaves tau and rho untouched, and an unlisted tipo sets tau only. alpha is kept at
    ''' 1 - tau - rho, as the tau and rho setters do.
    ''' </summary>
    Private Sub calcFattori()
        Select Case Me.mBtrasm
            Case 1 'disperdente
                Me.mTau = 0
                Select Case Me.mTipo
                    Case 0 'alluminio
                        Me.mRho = 0.7
                    Case 1 'acciaio
                        Me.mRho = 0.5
                    Case 2 'pvc
                        Me.mRho = 0.3
                    Case 3 'legno
                        Me.mRho = 0.1
                End Select
            Case 2 'semidisp
                Me.mTau = 0.2
                Select Case Me.mTipo
                    Case 0 'alluminio
                        Me.mRho = 0.6
                    Case 1 'acciaio
                        Me.mRho = 0.4
                    Case 2 'pvc
                        Me.mRho = 0.2
                    Case 3 'legno
                        Me.mRho = 0.1
                End Select
            Case 3 'non disp
                Me.mTau = 0.4
                Select Case Me.mTipo
                    Case 0 'alluminio
                        Me.mRho = 0.4
                    Case 1 'acciaio
                        Me.mRho = 0.3
                    Case 2 'pvc
                        Me.mRho = 0.2
                    Case 3 'legno
                        Me.mRho = 0.1
                End Select

        End Select
        Me.mAlpha = 1 - Me.mTau - Me.mRho

    End Sub

    Private Sub calcRid()
        ' Reset first so any tipo and bTrasm pair without an entry yields 1. Example: tipo 1 with
        ' bTrasm 2 gives 0.15 when bEsterna is 1 and 0.3 for any other bEsterna. tipo 4 ignores
        ' bTrasm entirely.
        Me.mRid = 1
        Select Case Me.mTipo
            Case 1 'avvolgibile
                Select Case Me.mBtrasm
                    Case 1 'disperdenti
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.1
                        Else
                            Me.mRid = 0.25
                        End If
                    Case 2
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.15
                        Else
                            Me.mRid = 0.3
                        End If

                    Case 3
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.35
                        Else
                            Me.mRid = 0.45
                        End If
                End Select
            Case 2 'batt
                Select Case Me.mBtrasm
                    Case 1 'disperdenti
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.55
                        Else
                            Me.mRid = 0.65
                        End If

                    Case 2
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.75
                        Else
                            Me.mRid = 0.8
                        End If

                    Case 3
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.95
                        Else
                            Me.mRid = 0.95
                        End If

                End Select
            Case 3 'tenda
                Select Case Me.mBtrasm
                    Case 1 'disperdenti
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.17
                        Else
                            Me.mRid = 0.42
                        End If

                    Case 2
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.37
                        Else
                            Me.mRid = 0.57
                        End If

                    Case 3
                        If Me.mBesterna = 1 Then
                            Me.mRid = 0.57
                        Else
                            Me.mRid = 0.77
                        End If

                End Select
            Case 4 'veneziana
                If Me.mBesterna = 1 Then
                    Me.mRid = 0.08
                Else
                    Me.mRid = 0.2
                End If
        End Select
    End Sub

    Public Property rid() As Double
        Get
            rid = Me.mRid
        End Get
        Set(ByVal Value As Double)
            ' Stored as given. In mode 1 a later change of tipo, bTrasm or bEsterna overwrites it,
            ' and so does setting tipoCalc to 0 or 1.
            Me.mRid = Value
        End Set
    End Property
    Public Property ridRif() As Double
        Get
            ridRif = Me.mRidRif
        End Get
        Set(ByVal Value As Double)
            Me.mRidRif = Value
        End Set
    End Property
End Class
