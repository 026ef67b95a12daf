''' <summary>
''' Collects independent shared helpers: labels for months, orientations and category codes,
''' character and string conversions, vapour-pressure functions, linear interpolation, least-squares
''' regression, and small complex arithmetic. regr builds normal equations from a data matrix and
''' passes them to the private chol, which solves them by Cholesky factorization into the caller's
''' coefficient array. pressSat and invPressSat form a pair, each switching constants at zero.
''' ProdCompl feeds ProdMat, which multiplies 2×2 matrices whose entries are clsCompl values. The
''' only state is the three shared fields, and no method changes them.
''' </summary>
Public NotInheritable Class zenvozoUtil

    Public Shared CalToJ As Double = 4184
    ''' <summary>
    ''' SI value of the Stefan–Boltzmann constant, in W/(m²·K⁴).
    ''' </summary>
    Public Shared sigma As Double = 0.0000000567 'costante di Boltzman
    Public Shared deltaAria As Double = 0.000000000187 'delta viritim aria

    ''' <summary>
    ''' February always gets 28 days. Any index other than 2, 4, 6, 9 and 11, including 0 or 13,
    ''' gets 31.
    ''' </summary>
    Public Shared Function giorniMese(ByVal index As Integer) As Integer
        Select Case index
            Case 2
                giorniMese = 28
            Case 4, 6, 9, 11
                giorniMese = 30
            Case Else
                giorniMese = 31
        End Select
    End Function


    ''' <summary>
    ''' Codes must match exactly as written, so Ca and C are different codes; an unknown code
    ''' returns an empty string.
    ''' </summary>
    Public Shared Function nomeCatPonti(ByVal sigla As String) As String
        'def descrizione ponti
        Select Case sigla
            Case "B"
                nomeCatPonti = "Balcone"
            Case "C"
                nomeCatPonti = "Angolo"
            Case "Ca"
                nomeCatPonti = "Angolo convessi"
            Case "Cb"
                nomeCatPonti = "Angolo concavi"
            Case "IF"
                nomeCatPonti = "Solaio interpiano"
            Case "NF"
                nomeCatPonti = "Solaio sotto ambiente non riscaldato"
            Case "P"
                nomeCatPonti = "Pilastro"
            Case "PP"
                nomeCatPonti = "Piano pilotis"
            Case "R"
                nomeCatPonti = "Copertura"
            Case "SF"
                nomeCatPonti = "Solaio su ambiente non riscaldato"
            Case "S"
                nomeCatPonti = "Cambiamento di spessore o materiale"
            Case "W"
                nomeCatPonti = "Serramento"
            Case "IW"
                nomeCatPonti = "Parete interna"
            Case "GF"
                nomeCatPonti = "Controterra"
            Case "NO"
                nomeCatPonti = "Elementi non omogenei"
            Case Else
                nomeCatPonti = ""
        End Select
    End Function

    ''' <summary>
    ''' Turns decimal commas into points, so "3,14" becomes "3.14"; Nothing gives an empty string.
    ''' </summary>
    Public Shared Function VirgPunto(ByVal str As String) As String
        If str Is Nothing Then
            'non lo trova come campo
            VirgPunto = ""
        Else
            VirgPunto = Replace(str, ",", ".")
        End If
    End Function

    ''' <summary>
    ''' Filters one character: a letter or punctuation mark is replaced and a beep sounds, while
    ''' other characters, digits among them, pass through unchanged.
    ''' </summary>
    Public Shared Function interi(ByVal car As Char) As Char
        If Char.IsLetter(car) Or Char.IsPunctuation(car) Then
            car = ""
            Beep()
        End If
        Return car
    End Function

    ''' <summary>
    ''' A letter is replaced and a beep sounds. Any punctuation except '-' becomes '.', so a typed
    ''' comma becomes a decimal point.
    ''' </summary>
    Public Shared Function Reali(ByVal car As Char) As Char
        If Char.IsLetter(car) Then
            car = ""
            Beep()
        End If
        If Char.IsPunctuation(car) Then
            If CStr(car) <> "-" Then car = CChar(".")
        End If
        Return car
    End Function

    ''' <summary>
    ''' Doubles every apostrophe, so l'aria becomes l''aria; Nothing gives an empty string.
    ''' </summary>
    Public Shared Function Apo2(ByVal str As String) As String
        If str Is Nothing Then
            'non lo trova come campo
            Apo2 = ""
        Else
            Apo2 = Replace(str, "'", "''")
        End If
    End Function

    ''' <summary>
    ''' Fits Y ≈ X·be by least squares. It builds d = Xᵀ·Y and the symmetric a = Xᵀ·X, filling the
    ''' lower triangle and mirroring it, then chol solves a·be = d into be. All arrays are read from
    ''' index 1, with m from the upper bound of Y and n from that of be, so be must be sized before
    ''' the call.
    ''' </summary>
    Public Shared Sub regr(ByRef Y() As Double, ByRef X(,) As Double, ByRef be() As Double)
        'Y(m)   variabile dipendente
        'X(m,n) matrice dei regressori
        'be(n)  coeff.di regressione

        'Matrice di Varianza Covarianza e di correlazione a(n,n)
        ' x per regressore
        ' m per misura
        On Error Resume Next
        Dim i, j, s, m, n As Integer 'contatori
        Dim a(,) As Double
        Dim d(-1) As Double 'vettore dei termini noti
        m = UBound(Y)
        n = UBound(be)
        ReDim d(n), a(n, n)
        'vettore dei termini noti
        For j = 1 To n
            d(j) = 0
            For i = 1 To m
                d(j) = d(j) + X(i, j) * Y(i)
            Next
        Next
        For j = 1 To n
            For i = 1 To j
                a(j, i) = 0
                For s = 1 To m
                    a(j, i) = a(j, i) + X(s, j) * X(s, i)
                Next
                a(i, j) = a(j, i)
            Next
        Next
        Call chol(a, d, be)
        Erase d, a
    End Sub
    ''' <summary>
    ''' Indexes 1 to 12 give month names; anything else gives an empty string.
    ''' </summary>
    Public Shared Function mese(ByVal Index As Integer) As String
        Select Case Index
            Case 1
                mese = "gennaio"
            Case 2
                mese = "febbraio"
            Case 3
                mese = "marzo"
            Case 4
                mese = "aprile"
            Case 5
                mese = "maggio"
            Case 6
                mese = "giugno"
            Case 7
                mese = "luglio"
            Case 8
                mese = "agosto"
            Case 9
                mese = "settembre"
            Case 10
                mese = "ottobre"
            Case 11
                mese = "novembre"
            Case 12
                mese = "dicembre"
            Case Else
                mese = ""
        End Select
    End Function
    ''' <summary>
    ''' Index 0 is horizontal, and 1 to 8 run from south through east, north and west to south-west.
    ''' bSigla 1 gives the short form and any other value the full name; any other index returns an
    ''' empty string.
    ''' </summary>
    Public Shared Function orient(ByVal Index As Integer, ByVal bSigla As Byte) As String
        Select Case Index
            Case 0
                If bSigla = 1 Then
                    orient = "Orizz."
                Else
                    orient = "Orizzontale"
                End If
            Case 1
                If bSigla = 1 Then
                    orient = "S"
                Else
                    orient = "Sud"
                End If
            Case 2
                If bSigla = 1 Then
                    orient = "SE"
                Else
                    orient = "Sud-Est"
                End If
            Case 3
                If bSigla = 1 Then
                    orient = "E"
                Else
                    orient = "Est"
                End If
            Case 4
                If bSigla = 1 Then
                    orient = "NE"
                Else
                    orient = "Nord-Est"
                End If
            Case 5
                If bSigla = 1 Then
                    orient = "N"
                Else
                    orient = "Nord"
                End If
            Case 6
                If bSigla = 1 Then
                    orient = "NO"
                Else
                    orient = "Nord-Ovest"
                End If
            Case 7
                If bSigla = 1 Then
                    orient = "O"
                Else
                    orient = "Ovest"
                End If
            Case 8
                If bSigla = 1 Then
                    orient = "SO"
                Else
                    orient = "Sud-Ovest"
                End If
            Case Else
                orient = ""
        End Select
    End Function

    ''' <summary>
    ''' Builds a lower triangle L with A = L·Lᵀ. Each diagonal entry is the square root of A(i,i)
    ''' minus the squares already in row i, and each entry below it divides the remaining term by
    ''' that diagonal. A must be symmetric and positive definite, or a NaN or infinity reaches X.
    ''' Only indexes 1 to n are used, where n is the upper bound of Y.
    ''' </summary>
    Private Shared Sub chol(ByRef A(,) As Double, ByRef Y() As Double, ByRef X() As Double)
        'risolve la equazione A*X=Y col metodo di Choleski
        On Error Resume Next
        Dim i, j, k, n As Integer 'contatori
        Dim triang(,) As Double
        Dim b As Double 'contatore per la somma
        n = UBound(Y)
        ReDim triang(n, n)

        For i = 1 To n
            'elementi diagonali
            b = 0
            For j = 1 To i - 1
                b = b + triang(i, j) ^ 2
            Next
            triang(i, i) = Math.Sqrt(A(i, i) - b)
            'elementi extradiagonali
            For k = i + 1 To n
                b = 0
                For j = 1 To i - 1
                    b = b + triang(i, j) * triang(k, j)
                Next
                triang(k, i) = (A(k, i) - b) / triang(i, i)
            Next
        Next
        'vettore soluzione intermedio
        For i = 1 To n
            b = 0
            For j = 1 To i - 1
                b = b + triang(i, j) * X(j)
            Next
            ' Forward substitution solves L·w = Y, holding w in X.
            X(i) = (Y(i) - b) / triang(i, i)
        Next
        'vettore soluzione finale
        For i = n To 1 Step -1
            b = 0
            For j = i + 1 To n
                b = b + triang(j, i) * X(j)
            Next
            ' Back substitution solves Lᵀ·X = w in place, reading Lᵀ as triang(j, i).
            X(i) = (X(i) - b) / triang(i, i)
        Next
        Erase triang

    End Sub

    ''' <summary>
    ''' Draws a straight line through (x1, y1) and (x2, y2) and also extrapolates outside that
    ''' range. Example: x 5 between (0, 2) and (10, 4) gives 2 + 5·2/10 = 3.
    ''' </summary>
    Public Shared Function interp(ByVal x As Double, ByVal x1 As Double, ByVal x2 As Double, _
                                  ByVal y1 As Double, ByVal y2 As Double) As Double
        Dim val As Double
        'se i due punti sono alineati orizzontalmente si prende il valore di y1
        If x1 = x2 Then
            val = y1
        Else
            val = y1 + (x - x1) * (y2 - y1) / (x2 - x1)
        End If
        interp = val
    End Function

    ''' <summary>
    ''' Returns 610.5·exp(a·θ/(b+θ)), with the second set of constants for θ ≤ 0. At θ = 0 the
    ''' exponent is 0, so either set gives 610.5.
    ''' </summary>
    Public Shared Function pressSat(ByVal theta As Double) As Double
        Dim pressCamp As Double
        Dim a As Double
        Dim b As Double

        pressCamp = 610.5#

        If theta > 0 Then
            a = 17.269
            b = 237.3

        Else
            a = 21.875
            b = 265.5
        End If

        pressSat = pressCamp * Math.Exp((a * theta) / (b + theta))

    End Function

    ''' <summary>
    ''' 101325 is standard atmospheric pressure in pascals. Example: press 1000 gives
    ''' 622·1000/100325 ≈ 6.2, and the result grows without bound as press nears 101325.
    ''' </summary>
    Public Shared Function umidAss(ByVal press As Double) As Double

        umidAss = 622 * press / (101325 - press)
    End Function

    ''' <summary>
    ''' inversa della funziona pressSat
    ''' </summary>
    ''' <param name="press"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function invPressSat(ByVal press As Double) As Double
        Dim pressCamp As Double
        Dim a As Double
        Dim b As Double
        Dim pow As Double

        pressCamp = 610.5#
        a = 17.269
        b = 237.3

        ' Matches pressSat, which tends to 0 as θ falls towards -265.5 with the below-zero
        ' constants.
        If press = 0 Then
            b = 265.5
            invPressSat = -b
        Else
            ' Inverts first with the above-zero constants; a negative result marks a below-zero
            ' temperature, so it inverts again with those constants. Example: press 610.5 gives
            ' pow 0 and a result of 0.
            pow = Math.Log(press / pressCamp)
            invPressSat = b * pow / (a - pow)

            If invPressSat < 0 Then
                a = 21.875
                b = 265.5
                invPressSat = b * pow / (a - pow)
            End If
        End If

        Return invPressSat
    End Function

    Public Shared Function modulo(ByVal x As Double, ByVal y As Double) As Double
        modulo = System.Math.Sqrt(x * x + y * y)
    End Function
    Public Shared Function modulo(ByVal x As clsCompl) As Double
        modulo = System.Math.Sqrt(x.Re * x.Re + x.Im * x.Im)
    End Function
    ''' <summary>
    ''' (a + bi)(c + di) = (ac − bd) + (ad + bc)i; for example, (1 + 2i)(3 + 4i) = −5 + 10i.
    ''' </summary>
    Private Shared Function ProdCompl(ByVal x As clsCompl, ByVal y As clsCompl) As clsCompl
        ProdCompl = New clsCompl()
        ProdCompl.Re = x.Re * y.Re - x.Im * y.Im
        ProdCompl.Im = x.Re * y.Im + x.Im * y.Re
    End Function
    ''' <summary>
    ''' Each entry is a sum of row-by-column products, such as Z11 = A.Z11·B.Z11 + A.Z12·B.Z21.
    ''' ProdCompl runs once for the real part and once for the imaginary part, so each entry takes
    ''' four calls.
    ''' </summary>
    Public Shared Function ProdMat(ByVal A As clsMatrCompl, ByVal B As clsMatrCompl) As clsMatrCompl
        ProdMat = New clsMatrCompl()
        ProdMat.Z11.Re = ProdCompl(A.Z11, B.Z11).Re + ProdCompl(A.Z12, B.Z21).Re
        ProdMat.Z11.Im = ProdCompl(A.Z11, B.Z11).Im + ProdCompl(A.Z12, B.Z21).Im
        ProdMat.Z12.Re = ProdCompl(A.Z11, B.Z12).Re + ProdCompl(A.Z12, B.Z22).Re
        ProdMat.Z12.Im = ProdCompl(A.Z11, B.Z12).Im + ProdCompl(A.Z12, B.Z22).Im
        ProdMat.Z21.Re = ProdCompl(A.Z21, B.Z11).Re + ProdCompl(A.Z22, B.Z21).Re
        ProdMat.Z21.Im = ProdCompl(A.Z21, B.Z11).Im + ProdCompl(A.Z22, B.Z21).Im
        ProdMat.Z22.Re = ProdCompl(A.Z21, B.Z12).Re + ProdCompl(A.Z22, B.Z22).Re
        ProdMat.Z22.Im = ProdCompl(A.Z21, B.Z12).Im + ProdCompl(A.Z22, B.Z22).Im
    End Function

End Class
