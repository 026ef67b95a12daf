' Applies a colour scheme from a clsSistCol to a form and its controls, and provides helpers for
' DataGridView input and layout. colForm sets the form's own colours and then hands its control
' collection to colControlli, which descends into container controls. valCella filters a cell
' value to digits and checks it against a range, mesiGrd fills a grid with month rows, and
' posLblGrd aligns a label over a grid column.
Imports System.Windows.Forms
Imports System.Drawing

Public NotInheritable Class zenvozoForm
    ''' <summary>
    ''' The form's own background and icon are set first, and then every child control is coloured
    ''' through the recursive walk.
    ''' </summary>
    Public Shared Sub colForm(ByRef frm As Form, ByVal icona As Icon, ByVal frmCol As clsSistCol)
        frm.BackColor = frmCol.colSfondo
        frm.Icon = icona
        colControlli(frm.Controls, frmCol)
    End Sub
    ''' <summary>
    ''' Controls are matched on their exact runtime type name, so a subclass of Button or Label
    ''' keeps its own colours. Recursion happens only through GroupBox, Panel, TabControl, TabPage
    ''' and TableLayoutPanel, so controls inside any other kind of container are left as they are.
    ''' </summary>
    Private Shared Sub colControlli(ByRef controlli As Control.ControlCollection, ByVal frmCol As clsSistCol)
        For Each ctl As Control In controlli
            If ctl.GetType.Name = "Button" Then
                ctl.BackColor = frmCol.colDett
                ctl.ForeColor = frmCol.colDettTesti
            End If
            If ctl.GetType.Name = "DataGridView" Then
                With CType(ctl, DataGridView)
                    .EnableHeadersVisualStyles = False
                    .BackgroundColor = frmCol.colSfondo
                    .ColumnHeadersDefaultCellStyle.BackColor = frmCol.colDett
                    .RowHeadersDefaultCellStyle.BackColor = frmCol.colDett
                    .ColumnHeadersDefaultCellStyle.ForeColor = frmCol.colDettTesti
                    .RowHeadersDefaultCellStyle.ForeColor = frmCol.colDettTesti
                    .DefaultCellStyle.BackColor = SystemColors.Window
                    .DefaultCellStyle.ForeColor = SystemColors.ControlText
                    .DefaultCellStyle.SelectionBackColor = frmCol.colSel
                    .DefaultCellStyle.SelectionForeColor = frmCol.colSelTesti
                    .RowHeadersDefaultCellStyle.SelectionBackColor = frmCol.colSel
                    .RowHeadersDefaultCellStyle.SelectionForeColor = frmCol.colSelTesti
                    ' Editable columns are tinted light yellow only when the grid as a whole is
                    ' editable, which marks the cells the user can type into.
                    If Not .ReadOnly Then
                        For Each c As DataGridViewColumn In .Columns
                            If Not c.ReadOnly Then
                                c.DefaultCellStyle.BackColor = Color.LightYellow
                            End If
                        Next
                    End If
                End With
            End If
            If ctl.GetType.Name = "Label" Then
                ' Labels without a border blend into the form with a transparent background.
                ' Bordered labels take the detail colours, like the buttons do.
                If CType(ctl, Label).BorderStyle = BorderStyle.None Then
                    ctl.BackColor = Color.Transparent
                    ctl.ForeColor = frmCol.colTesti
                Else
                    ctl.BackColor = frmCol.colDett
                    ctl.ForeColor = frmCol.colDettTesti
                End If
            End If
            If ctl.GetType.Name = "RadioButton" Or ctl.GetType.Name = "CheckBox" Then
                ctl.BackColor = frmCol.colSfondo
                ctl.ForeColor = frmCol.colTesti
            End If
            If ctl.GetType.Name = "GroupBox" Or ctl.GetType.Name = "Panel" Or ctl.GetType.Name = "TabControl" Or ctl.GetType.Name = "TabPage" Or ctl.GetType.Name = "TableLayoutPanel" Then
                ctl.BackColor = frmCol.colSfondo
                ctl.ForeColor = frmCol.colTesti
                If ctl.Controls.Count > 0 Then
                    colControlli(ctl.Controls, frmCol)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Both the type and the sign are enforced by stripping characters rather than parsing. With
    ''' bInt = 1 only digits are kept, and otherwise dots and commas are also allowed, so a minus
    ''' sign is always removed.
    ''' </summary>
    Public Shared Sub valCella(ByRef cella As Object, Optional ByVal bInt As Byte = 0, Optional ByVal max As Double = -1, Optional ByVal min As Double = 0)
        If cella Is Nothing Then cella = "0"
        Dim c As Char, s As String = cella.ToString, sOk As String = ""
        For i As Integer = 1 To s.Length
            c = s.Chars(i - 1)
            If bInt = 1 Then
                If Char.IsDigit(c) Then
                    sOk = sOk & c
                End If
            Else
                If Char.IsDigit(c) Or c = "." Or c = "," Then
                    sOk = sOk & c
                End If
            End If
        Next
        ' For example, "-12a,5" with bInt = 0 becomes "12,5", the warning is shown, and the cell
        ' gets the filtered string. Input left with no valid characters becomes "0".
        If Not sOk = s Then
            MessageBox.Show("Inserire un numero positivo")
            If sOk = "" Then sOk = "0"
            cella = sOk
        End If
        ' With the defaults (max -1, min 0) min is not below max, so no range check runs. When a
        ' check fails, the cell is replaced by the numeric bound rather than a string.
        If min < max Then
            If Val(zenvozoUtil.VirgPunto(cella.ToString)) < min Then
                MessageBox.Show("Il numero deve essere >= " & min.ToString)
                cella = min
            End If
            If Val(zenvozoUtil.VirgPunto(cella.ToString)) > max Then
                MessageBox.Show("Il numero deve essere <= " & max.ToString)
                cella = max
            End If
        End If
    End Sub
    ''' <summary>
    ''' The grid must start with no rows, because headers are written to indexes 0–11 and the total
    ''' row is assumed to be index 12.
    ''' </summary>
    Public Shared Sub mesiGrd(ByRef grd As DataGridView, ByVal bTot As Byte)
        With grd
            .Rows.Add(12)
            For i As Integer = 1 To 12
                .Rows(i - 1).HeaderCell.Value = zenvozoUtil.mese(i)
            Next
            If bTot = 1 Then
                .Rows.Add()
                .Rows(12).HeaderCell.Value = "TOTALE"
                .Rows(12).DefaultCellStyle.BackColor = Color.LightGray
            End If
        End With
    End Sub
    ''' <summary>
    ''' The label's X position is the grid's Left, plus the row-header width if row headers are
    ''' shown, plus the widths of the visible columns before column n, minus the horizontal scroll.
    ''' For example, Left 5, row headers 40 and columns of 100 and 80 give 225 for n = 2 when the
    ''' grid is not scrolled.
    ''' </summary>
    Public Sub posLblGrd(ByVal lbl As Label, ByVal grd As DataGridView, ByVal n As Integer)
        Dim j As Integer
        With grd
            j = .Left + If(.RowHeadersVisible, .RowHeadersWidth, 0)
            For i As Integer = 0 To n - 1
                If .Columns(i).Visible Then
                    j = j + .Columns(i).Width
                End If
            Next
            j = j - grd.HorizontalScrollingOffset
            lbl.Left = j
        End With
        lbl.BackColor = grd.ColumnHeadersDefaultCellStyle.BackColor
    End Sub
End Class
