' Draws a wall's material layers as a cross-section picture, with each layer's size along the
' stacking direction proportional to its spess over the wall's par.spess. grafico renders the
' layers into a new bitmap, filled with the colour that colore gives for each material's cat code
' and hatched when bUte = 1. It shows the result in a PictureBox and can also save it as a JPEG.
' scriviGraf must run afterwards, because it writes layer numbers onto the image the PictureBox
' already holds. Those numbers line up with the layers only when grafico used margins of
' 10/20/10/20 and the PictureBox size.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public NotInheritable Class zenvozoGraf
    Public Shared colPan As Color = Color.FromArgb(255, 231, 0) 'giallo pan
    Public Shared colEcho As Color = Color.FromArgb(64, 200, 244) 'azzurro echosole
    Public Shared colLeto As Color = Color.FromArgb(141, 198, 63) 'verde sleto
    Public Shared colIris As Color = Color.FromArgb(247, 148, 29) 'arancio iris
    Public Shared colApollo As Color = Color.FromArgb(240, 70, 69) 'rosso apollo
    ''' <summary>
    ''' Each known three-letter category maps to a fixed RGB colour. Any other code, including an
    ''' empty one, falls back to white, which is also the colour for "UTE".
    ''' </summary>
    Public Shared Function colore(ByVal sig As String) As Color
        Select Case sig
            Case "CLS"
                Return Color.FromArgb(128, 128, 128)
            Case "IMP"
                Return Color.FromArgb(128, 128, 255)
            Case "INA"
                Return Color.FromArgb(192, 255, 255)
            Case "INT"
                Return Color.FromArgb(255, 255, 128)
            Case "ISO"
                Return Color.FromArgb(128, 255, 128)
            Case "LEG"
                Return Color.FromArgb(128, 64, 0)
            Case "MET"
                Return Color.FromArgb(0, 128, 128)
            Case "MUR"
                Return Color.FromArgb(255, 128, 0)
            Case "PLA"
                Return Color.FromArgb(255, 255, 0)
            Case "ROC"
                Return Color.FromArgb(255, 128, 128)
            Case "SOL"
                Return Color.FromArgb(0, 128, 0)
            Case "VAR"
                Return Color.FromArgb(192, 0, 192)
            Case "UTE"
                Return Color.FromArgb(255, 255, 255)
            Case "PCM"
                Return Color.FromArgb(166, 0, 55)
            Case "GOM"
                Return Color.FromArgb(255, 153, 0)
            Case "PAV"
                Return Color.FromArgb(0, 204, 0)
            Case "SIG"
                Return Color.FromArgb(102, 51, 153)
            Case "RES"
                Return Color.FromArgb(102, 255, 204)
            Case Else
                Return Color.White
        End Select
    End Function
    ''' <summary>
    ''' orient = 100 means "use the wall's own orient". Positive values and any values outside 0, -1
    ''' and -2 lay the layers out left to right. 0 and -2 stack them top to bottom, and -1 stacks
    ''' them from the bottom upward.
    ''' </summary>
    Public Shared Sub grafico(ByRef pic As PictureBox, ByRef par As clsParete, ByVal bSx As Single, ByVal bDx As Single, ByVal bSopra As Single, ByVal bSotto As Single, Optional ByVal sFile As String = "", Optional ByVal L As Integer = 0, Optional ByVal H As Integer = 0, Optional ByVal orient As Integer = 100)
        Dim bm As Bitmap
        Dim gr As Graphics
        Dim px As Single, py As Single, H1 As Single, L1 As Single
        Dim col As Color
        Dim mat As clsMateriale
        ' A width or height of 0 means the bitmap takes the PictureBox size, which lets the same
        ' drawing be rendered at another size for saving.
        If L = 0 Then L = pic.Width
        If H = 0 Then H = pic.Height
        bm = New Bitmap(L, H)
        gr = Graphics.FromImage(bm)
        Dim orientazione As Integer
        If orient = 100 Then
            orientazione = par.orient
        Else
            orientazione = orient
        End If
        If Not pic Is Nothing Then
            pic.Image = Nothing
        End If
        With par.materiali
            ' With no materials the picture has already been cleared, so the box ends up empty and
            ' no file is written.
            If .Count = 0 Then gr.Dispose() : bm.Dispose() : Exit Sub
            gr.FillRectangle(Brushes.White, 0, 0, L, H)
            gr.DrawRectangle(Pens.Black, bSx, bSopra, L - bSx - bDx, H - bSopra - bSotto)
            ' In horizontal layouts every layer spans the full inner height and only its width
            ' varies. In vertical layouts the width is fixed and the height varies.
            If orientazione > 0 Then
                px = bSx
                py = bSopra
                H1 = H - bSopra - bSotto
            Else
                px = bSx
                L1 = L - bSx - bDx
                py = bSopra
            End If
            par.calcTot()
            For i As Integer = 1 To .Count
                mat = .Item(i - 1)
                With mat
                    col = colore(.cat)
                    Dim sb As SolidBrush = New SolidBrush(col)
                    Dim hb As HatchBrush = New HatchBrush(HatchStyle.BackwardDiagonal, Color.Black, col)
                    ' For example, L = 300 with margins of 10 and 10 leaves 280 pixels. A 10-unit
                    ' layer in a 30-unit wall then gets 10 × 280 / 30 ≈ 93.3 pixels.
                    If orientazione > 0 Then
                        L1 = .spess * (L - bSx - bDx) / par.spess
                    Else
                        H1 = .spess * (H - bSopra - bSotto) / par.spess
                    End If
                    Select Case orientazione
                        Case 0, -2
                            If .bUte = 1 Then
                                gr.FillRectangle(hb, px, py, L1, H1)
                            Else
                                gr.FillRectangle(sb, px, py, L1, H1)
                            End If
                            gr.DrawRectangle(Pens.Black, px, py, L1, H1)
                            py = py + H1
                        ' The Y coordinate is mirrored against H, so the first material is drawn
                        ' at the bottom and later ones are placed above it.
                        Case -1
                            If .bUte = 1 Then
                                gr.FillRectangle(hb, px, H - bSopra - py - H1, L1, H1)
                            Else
                                gr.FillRectangle(sb, px, H - bSopra - py - H1, L1, H1)
                            End If
                            gr.DrawRectangle(Pens.Black, px, H - bSopra - py - H1, L1, H1)
                            py = py + H1
                        Case Else
                            If .bUte = 1 Then
                                gr.FillRectangle(hb, px, py, L1, H1)
                            Else
                                gr.FillRectangle(sb, px, py, L1, H1)
                            End If
                            gr.DrawRectangle(Pens.Black, px, py, L1, H1)
                            px = px + L1
                    End Select
                    sb.Dispose()
                    hb.Dispose()
                End With
            Next
        End With
        gr.Flush()
        If Not pic Is Nothing Then
            ' The PictureBox gets a clone because the original bitmap is disposed at the end of
            ' this method.
            pic.Image = bm.Clone
        End If
        If Not sFile = "" Then
            bm.Save(sFile, ImageFormat.Jpeg)
        End If
        gr.Dispose()
        bm.Dispose()
    End Sub
    ''' <summary>
    ''' Layer numbers start at 1 and follow the order of par.materiali. Positions are computed from
    ''' the PictureBox size with fixed margins, repeating grafico's proportional sizing so that each
    ''' number falls next to its layer.
    ''' </summary>
    Public Shared Sub scriviGraf(ByRef pic As PictureBox, ByRef par As clsParete)
        Dim bm As Bitmap = New Bitmap(200, 200)
        Dim gr As Graphics
        ' The box's current image is drawn on directly. A blank 200×200 bitmap is used only when
        ' the box has no image.
        If Not pic.Image Is Nothing Then
            bm.Dispose()
            bm = pic.Image
        End If
        If bm Is Nothing Then Exit Sub
        gr = Graphics.FromImage(bm)
        Dim mat As clsMateriale
        Dim fnt As Font = New Font("MS Sans Serif", 10)
        Dim pxSx As Single = 10, pxDx As Single = 20, pxSopra As Single = 10, pxSotto As Single = 20
        Dim px As Single, py As Single, H1 As Single, L1 As Single
        With par.materiali
            If .Count = 0 Then gr.Dispose() : fnt.Dispose() : Exit Sub
            If par.orient > 0 Then
                px = pxSx
                py = pxSopra
                H1 = pic.Height - pxSopra - pxSotto
            Else
                px = pxSx
                L1 = pic.Width - pxSx - pxDx
                py = pxSopra
            End If
            For i As Integer = 1 To .Count
                mat = .Item(i - 1)
                If par.orient > 0 Then
                    L1 = mat.spess * (pic.Width - pxSx - pxDx) / par.spess
                Else
                    H1 = mat.spess * (pic.Height - pxSopra - pxSotto) / par.spess
                End If
                ' Vertical layouts put each number in the right margin, level with the middle of
                ' its layer. Horizontal layouts put it in the bottom margin, under the middle of
                ' its layer.
                Select Case par.orient
                    Case 0, -2
                        gr.DrawString(i.ToString, fnt, Brushes.Black, pic.Width - pxDx, py + H1 / 2)
                        py = py + H1
                    Case -1
                        gr.DrawString(i.ToString, fnt, Brushes.Black, pic.Width - pxDx, pic.Height - pxSopra - py - H1 / 2)
                        py = py + H1
                    Case Else
                        gr.DrawString(i.ToString, fnt, Brushes.Black, px + L1 / 2, pic.Height - pxSotto)
                        px = px + L1
                End Select
            Next
        End With
        gr.Flush()
        pic.Image = bm
        gr.Dispose()
        fnt.Dispose()
    End Sub
End Class
