Imports System.Drawing
Imports System.Windows.Forms
Imports it.zenvozo.base
Imports Xunit

Public Class FormTests
    ''' <summary>
    ''' Six distinct colours, so each assertion shows which one colForm chose: white for the form,
    ''' blue and yellow for buttons, black for text, red for the grid's selection.
    ''' </summary>
    Private ReadOnly colori As New clsSistCol(Color.White, Color.Black, Color.Blue, Color.Yellow, Color.Red, Color.Green)

    <Fact>
    Public Sub ColoriDelModulo()
        Using frm As New Form
            ' A plain label and a bordered one, because colForm gives the plain label a
            ' transparent background and the bordered one the button colour.
            Dim btn As New Button, lbl As New Label, lblBordo As New Label With {.BorderStyle = BorderStyle.FixedSingle}
            Dim gb As New GroupBox, interna As New Label, grd As New DataGridView
            gb.Controls.Add(interna)
            grd.Columns.Add("a", "A")
            grd.Columns.Add("b", "B")
            ' The read-only column is the one that must not turn light yellow, unlike the editable
            ' column B.
            grd.Columns(0).ReadOnly = True
            frm.Controls.AddRange({btn, lbl, lblBordo, gb, grd})
            zenvozoForm.colForm(frm, SystemIcons.Application, colori)
            Assert.Equal(Color.White, frm.BackColor)
            Assert.Equal(Color.Blue, btn.BackColor)
            Assert.Equal(Color.Yellow, btn.ForeColor)
            Assert.Equal(Color.Transparent, lbl.BackColor)
            Assert.Equal(Color.Blue, lblBordo.BackColor)
            ' Containers are descended into.
            Assert.Equal(Color.Black, interna.ForeColor)
            Assert.Equal(Color.Red, grd.DefaultCellStyle.SelectionBackColor)
            Assert.Equal(Color.LightYellow, grd.Columns(1).DefaultCellStyle.BackColor)
            Assert.NotEqual(Color.LightYellow, grd.Columns(0).DefaultCellStyle.BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub GrigliaDeiMesiEEtichetta()
        Using grd As New DataGridView
            grd.Columns.Add("a", "A")
            grd.Columns.Add("b", "B")
            grd.Columns.Add("c", "C")
            ' Twelve month rows plus a TOTALE row, 13 rows in all.
            zenvozoForm.mesiGrd(grd, 1)
            Assert.Equal("gennaio", grd.Rows(0).HeaderCell.Value)
            Assert.Equal("dicembre", grd.Rows(11).HeaderCell.Value)
            Assert.Equal("TOTALE", grd.Rows(12).HeaderCell.Value)
            ' The label goes to the left edge of column 2, after the visible columns before it.
            grd.Left = 10
            grd.RowHeadersWidth = 40
            grd.Columns(0).Width = 60
            grd.Columns(1).Width = 80
            Dim lbl As New Label
            Dim f As New zenvozoForm
            ' The expected left edge is 10 + 40 + 60 + 80 = 190; with column 1 hidden its 80 px
            ' drop out, giving 110.
            f.posLblGrd(lbl, grd, 2)
            Assert.Equal(10 + 40 + 60 + 80, lbl.Left)
            grd.Columns(1).Visible = False
            f.posLblGrd(lbl, grd, 2)
            Assert.Equal(10 + 40 + 60, lbl.Left)
        End Using
    End Sub

    <Fact>
    Public Sub CellaNumericaValida()
        ' Both values are valid, so valCella leaves the cell as it was.
        Dim cella As Object = "2,5"
        zenvozoForm.valCella(cella, 0, 10, 0)
        Assert.Equal("2,5", cella)
        cella = "25"
        zenvozoForm.valCella(cella, 1)
        Assert.Equal("25", cella)
        Assert.Equal("Sud", New clsCboItem("Sud", 1).ToString())
    End Sub
End Class

Public Class GrafTests
    <Fact>
    Public Sub DisegnoDellaParete()
        Dim par = Parete(Nothing)
        ' To a JPEG file, layers left to right: the brick takes 0.25/0.33 of the 300 px inside.
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".jpg")
        zenvozoGraf.grafico(Nothing, par, 10, 20, 10, 20, file, 330, 100)
        Try
            Using bm As New Bitmap(file)
                Assert.Equal(330, bm.Width)
                ' x 100 falls within the brick's share (about 227 of the 300 px) and x 290 within
                ' the insulation; the colour ranges allow for JPEG loss.
                Dim mur = bm.GetPixel(100, 50), iso = bm.GetPixel(290, 50)
                Assert.InRange(CInt(mur.R), 235, 255)
                Assert.InRange(CInt(mur.G), 108, 148)
                Assert.InRange(CInt(iso.G), 235, 255)
                Assert.InRange(CInt(iso.R), 108, 148)
            End Using
        Finally
            ' The temporary file is deleted even when an assertion fails.
            IO.File.Delete(file)
        End Try
        ' To a picture box, a floor drawn top to bottom.
        Using pic As New PictureBox With {.Width = 100, .Height = 330}
            ' With orient 0 the layers run downwards, so the samples are taken along y, and the
            ' in-memory image is compared exactly with colore.
            zenvozoGraf.grafico(pic, par, 10, 20, 10, 20, orient:=0)
            Dim bm = CType(pic.Image, Bitmap)
            Assert.Equal(zenvozoGraf.colore("MUR").ToArgb(), bm.GetPixel(50, 100).ToArgb())
            Assert.Equal(zenvozoGraf.colore("ISO").ToArgb(), bm.GetPixel(50, 290).ToArgb())
        End Using
    End Sub
End Class
