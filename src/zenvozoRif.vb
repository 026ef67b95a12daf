' Supplies fixed lookup values selected by a climate zone letter and by simple switch codes.
' defUrif and defUlim write zone values into the shared tables Urif and Ulim, which all callers
' read. The matching fill call must run before a table is read, and a later call for another zone
' overwrites the earlier values. A zone string not listed leaves a table as it was (zeros before
' any call) and makes H1Tlim return 0. Kfv, AsolLim and H1Tlim return values directly and touch no
' shared state.
Option Explicit On 
Option Strict On

Public NotInheritable Class zenvozoRif
    ''' <summary>
    ''' New Double(1, 3) gives indexes 0 to 1 by 0 to 3, eight cells in all; in every listed zone,
    ''' column 3 holds the largest value of its row.
    ''' </summary>
    Public Shared Urif(,) As Double = New Double(1, 3) {}
    Public Shared Ulim(,) As Double = New Double(1, 3) {}

    Public Shared gRif As Double = 0.35 'altezza rif. inverno Kd metro

    ''' <summary>
    '''  Trasmittanza vetri kW/m2
    ''' </summary>
    ''' <param name="bAnno">1=rif inverno;2=rif. estate</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Kfv(ByVal bAnno As Byte) As Double
        ' bAnno 1 gives 50; any other value, not only 2, gives 65.
        If bAnno = 1 Then
            Kfv = 50
        Else
            Kfv = 65
        End If
    End Function
    Public Shared Function AsolLim(ByVal destUso As Byte) As Double
        ' Only destUso 1 gives 0.03; every other value gives 0.04.
        If destUso = 1 Then
            AsolLim = 0.03
        Else
            AsolLim = 0.04
        End If
    End Function

    ''' <summary>
    ''' 
    ''' </summary>
    ''' <param name="bInterv">0-recupero 1-manutenzione straordinaria</param>
    ''' <param name="zc"></param>
    ''' <param name="sv">Rapporto superfici vetrate esposte</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function H1Tlim(ByVal bInterv As Byte, ByVal zc As String, ByVal sv As Double) As Double
        Dim t As Double
        ' bInterv 1 uses one value per zone; any other value also looks at sv. A zone that is not
        ' listed leaves t at 0.
        If bInterv = 1 Then
            Select Case zc
                Case "A", "B"
                    t = 0.73
                Case "C"
                    t = 0.7
                Case "D"
                    t = 0.68
                Case "E"
                    t = 0.65
                Case "F"
                    t = 0.62
            End Select
        Else
            Select Case zc
                Case "A", "B"
                    ' Case ranges are inclusive and the first match wins, so sv of exactly 0.4
                    ' takes the first band and 0.7 takes the second. sv above 0.7, and also
                    ' negative sv, falls to Case Else. Example for zone A: sv 0.5 gives 0.63.
                    Select Case sv
                        Case 0 To 0.4
                            t = 0.8
                        Case 0.4 To 0.7
                            t = 0.63
                        Case Else
                            t = 0.58
                    End Select
                Case "C"
                    Select Case sv
                        Case 0 To 0.4
                            t = 0.8
                        Case 0.4 To 0.7
                            t = 0.6
                        Case Else
                            t = 0.55
                    End Select
                Case "D"
                    Select Case sv
                        Case 0 To 0.4
                            t = 0.8
                        Case 0.4 To 0.7
                            t = 0.58
                        Case Else
                            t = 0.53
                    End Select
                Case "E"
                    Select Case sv
                        Case 0 To 0.4
                            t = 0.75
                        Case 0.4 To 0.7
                            t = 0.55
                        Case Else
                            t = 0.5
                    End Select
                Case "F"
                    Select Case sv
                        Case 0 To 0.4
                            t = 0.7
                        Case 0.4 To 0.7
                            t = 0.53
                        Case Else
                            t = 0.48
                    End Select
            End Select
        End If
        Return t
    End Function

    ''' <summary>
    ''' Valori liniari iniziali delle trasmittanze limite espresse in W / ( m2k)
    ''' </summary>
    ''' <param name="ZC"></param>
    ''' <remarks></remarks>
    Public Shared Sub defUrif(ByVal ZC As String)
        ' Each listed zone sets all eight cells. In every zone, each row-1 value is lower than the
        ' row-0 value in the same column.
        Select Case ZC
            Case "A", "B"
                Urif(0, 0) = 0.38
                Urif(0, 1) = 0.45
                Urif(0, 2) = 0.46
                Urif(0, 3) = 3.2
                Urif(1, 0) = 0.35
                Urif(1, 1) = 0.43
                Urif(1, 2) = 0.44
                Urif(1, 3) = 3
            Case "C"
                Urif(0, 0) = 0.36
                Urif(0, 1) = 0.38
                Urif(0, 2) = 0.4
                Urif(0, 3) = 2.4
                Urif(1, 0) = 0.33
                Urif(1, 1) = 0.34
                Urif(1, 2) = 0.38
                Urif(1, 3) = 2.2
            Case "D"
                Urif(0, 0) = 0.3
                Urif(0, 1) = 0.34
                Urif(0, 2) = 0.32
                Urif(0, 3) = 2
                Urif(1, 0) = 0.26
                Urif(1, 1) = 0.29
                Urif(1, 2) = 0.29
                Urif(1, 3) = 1.8
            Case "E"
                Urif(0, 0) = 0.25
                Urif(0, 1) = 0.3
                Urif(0, 2) = 0.3
                Urif(0, 3) = 1.8
                Urif(1, 0) = 0.22
                Urif(1, 1) = 0.26
                Urif(1, 2) = 0.26
                Urif(1, 3) = 1.4
            Case "F"
                Urif(0, 0) = 0.23
                Urif(0, 1) = 0.28
                Urif(0, 2) = 0.25
                Urif(0, 3) = 1.5
                Urif(1, 0) = 0.2
                Urif(1, 1) = 0.24
                Urif(1, 2) = 0.24
                Urif(1, 3) = 1.1
        End Select
    End Sub
    ''' <summary>
    ''' reg only matters for zones E and F, and only for cell (0, 3): the exact string LOMBARDIA
    ''' gives 1.8 or 1.6, and any other string gives 1.9 or 1.7.
    ''' </summary>
    Public Shared Sub defUlim(ByVal ZC As String, ByVal reg As String)
        Select Case ZC
            Case "A", "B"
                Ulim(0, 0) = 0.34
                Ulim(0, 1) = 0.45
                Ulim(0, 2) = 0.48
                Ulim(0, 3) = 3.2
                Ulim(1, 0) = 0.32
                Ulim(1, 1) = 0.4
                Ulim(1, 2) = 0.42
                Ulim(1, 3) = 3
            Case "C"
                Ulim(0, 0) = 0.34
                Ulim(0, 1) = 0.4
                Ulim(0, 2) = 0.42
                Ulim(0, 3) = 2.4
                Ulim(1, 0) = 0.32
                Ulim(1, 1) = 0.36
                Ulim(1, 2) = 0.38
                Ulim(1, 3) = 2
            Case "D"
                Ulim(0, 0) = 0.28
                Ulim(0, 1) = 0.36
                Ulim(0, 2) = 0.36
                Ulim(0, 3) = 2.1
                Ulim(1, 0) = 0.26
                Ulim(1, 1) = 0.32
                Ulim(1, 2) = 0.32
                Ulim(1, 3) = 1.8
            Case "E"
                Ulim(0, 0) = 0.26
                Ulim(0, 1) = 0.3
                Ulim(0, 2) = 0.31
                If reg = "LOMBARDIA" Then
                    Ulim(0, 3) = 1.8
                Else
                    Ulim(0, 3) = 1.9
                End If

                Ulim(1, 0) = 0.24
                Ulim(1, 1) = 0.28
                Ulim(1, 2) = 0.29
                Ulim(1, 3) = 1.4
            Case "F"
                Ulim(0, 0) = 0.24
                Ulim(0, 1) = 0.28
                Ulim(0, 2) = 0.3
                If reg = "LOMBARDIA" Then
                    Ulim(0, 3) = 1.6
                Else
                    Ulim(0, 3) = 1.7
                End If

                Ulim(1, 0) = 0.22
                Ulim(1, 1) = 0.26
                Ulim(1, 2) = 0.28
                Ulim(1, 3) = 1
        End Select
    End Sub


End Class
