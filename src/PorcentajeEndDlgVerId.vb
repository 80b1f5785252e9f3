' Shows a read-only two-column grid of field labels and values, can highlight one entry by key,
' and offers buttons that copy either the selected value or all entries to the clipboard. Mostrar
' skips empty input, then builds the private DlgVerId form. The form snapshots the items, fills
' the grid in Rellenar and keeps each ItemId in its row's Tag. Both copy handlers go through
' CopiarAlPortapapeles, which ignores empty text and tries a second clipboard call before warning
' the user.
Imports System.Text

Public NotInheritable Class PorcentajeEndDlgVerId

    Public NotInheritable Class ItemId
        Public Property Clave As String = ""
        Public Property Etiqueta As String = ""
        Public Property Valor As String = ""
    End Class

    Public Shared Sub Mostrar(owner As Form, subtitulo As String, items As IList(Of ItemId), Optional claveDestacada As String = "")
        ' Null or empty items means no dialog is shown at all.
        If items Is Nothing OrElse items.Count = 0 Then Return
        Using dlg As New DlgVerId(subtitulo, items, claveDestacada)
            If owner IsNot Nothing Then
                dlg.StartPosition = FormStartPosition.CenterParent
                dlg.ShowDialog(owner)
            Else
                dlg.ShowDialog()
            End If
        End Using
    End Sub

    Private NotInheritable Class DlgVerId
        Inherits Form

        Private ReadOnly _items As List(Of ItemId)
        Private ReadOnly _claveDestacada As String
        Private _dgv As DataGridView

        Public Sub New(subtitulo As String, items As IList(Of ItemId), claveDestacada As String)
            ' The list is copied so later changes to the caller's list do not alter the grid; the
            ' ItemId objects themselves are shared.
            _items = New List(Of ItemId)(items)
            ' Trimmed once here so Rellenar can compare directly; an empty key turns highlighting
            ' off.
            _claveDestacada = If(claveDestacada, "").Trim()

            Me.Text = "Ver Id"
            Me.FormBorderStyle = FormBorderStyle.Sizable
            Me.MinimizeBox = False
            Me.MaximizeBox = False
            Me.ShowInTaskbar = False
            Me.Width = 460
            Me.Height = 520
            Me.MinimumSize = New Size(380, 320)

            Dim lbSub As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 34,
                .Padding = New Padding(8, 8, 8, 4),
                .Font = New Font("Tahoma", 8.25!, FontStyle.Bold),
                .AutoEllipsis = True,
                .Text = If(subtitulo, "")
            }

            _dgv = New DataGridView() With {
                .Dock = DockStyle.Fill,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .AllowUserToResizeRows = False,
                .ReadOnly = True,
                .RowHeadersVisible = False,
                .MultiSelect = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .BorderStyle = BorderStyle.FixedSingle,
                .BackgroundColor = Color.White,
                .Font = New Font("Tahoma", 8.25!)
            }
            _dgv.Columns.Add("etiqueta", "Campo")
            _dgv.Columns.Add("valor", "Valor")
            ' With AutoSizeColumnsMode.Fill, these weights split the width about 55:45 between
            ' label and value.
            _dgv.Columns("etiqueta").FillWeight = 55
            _dgv.Columns("valor").FillWeight = 45
            _dgv.Columns("valor").DefaultCellStyle.Font = New Font("Consolas", 8.75!)

            Dim pnlBtn As New FlowLayoutPanel() With {
                .Dock = DockStyle.Bottom,
                .Height = 40,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8, 6, 8, 6),
                .WrapContents = False
            }
            Dim btClose As New Button() With {.Text = "Cerrar", .Width = 84, .Height = 28, .DialogResult = DialogResult.OK}
            Dim btCopyVal As New Button() With {.Text = "Copiar valor", .Width = 96, .Height = 28}
            Dim btCopyAll As New Button() With {.Text = "Copiar todo", .Width = 96, .Height = 28}
            AddHandler btCopyVal.Click, AddressOf OnCopiarValor
            AddHandler btCopyAll.Click, AddressOf OnCopiarTodo
            pnlBtn.Controls.Add(btClose)
            pnlBtn.Controls.Add(btCopyVal)
            pnlBtn.Controls.Add(btCopyAll)

            Dim pnlCentro As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(8, 0, 8, 4)}
            pnlCentro.Controls.Add(_dgv)
            Me.Controls.Add(pnlCentro)
            Me.Controls.Add(lbSub)
            Me.Controls.Add(pnlBtn)
            ' Cerrar is both the accept and the cancel button, so Enter and Esc both close the
            ' dialog.
            Me.AcceptButton = btClose
            Me.CancelButton = btClose

            Rellenar()
        End Sub

        Private Sub Rellenar()
            _dgv.Rows.Clear()
            Dim idxDest As Integer = -1
            For Each it In _items
                Dim r = _dgv.Rows.Add(it.Etiqueta, it.Valor)
                ' The Tag keeps the source ItemId so OnCopiarValor can recover Valor from the
                ' selected row.
                _dgv.Rows(r).Tag = it
                ' Only the first row whose Clave matches the key, ignoring case, is highlighted;
                ' later duplicates stay plain.
                If idxDest < 0 AndAlso _claveDestacada.Length > 0 AndAlso String.Equals(it.Clave, _claveDestacada, StringComparison.OrdinalIgnoreCase) Then
                    idxDest = r
                    _dgv.Rows(r).DefaultCellStyle.BackColor = Color.FromArgb(255, 245, 200)
                    _dgv.Rows(r).DefaultCellStyle.Font = New Font("Tahoma", 8.25!, FontStyle.Bold)
                End If
            Next
            ' Drops the grid's automatic selection, then selects the highlighted row, or the first
            ' row when no key matched.
            _dgv.ClearSelection()
            If idxDest >= 0 Then
                _dgv.CurrentCell = _dgv.Rows(idxDest).Cells(0)
                _dgv.Rows(idxDest).Selected = True
                ' Scrolls so that up to two rows show above the highlight; e.g. index 5 starts the
                ' view at row 3, and index 1 at row 0.
                _dgv.FirstDisplayedScrollingRowIndex = Math.Max(0, idxDest - 2)
            ElseIf _dgv.Rows.Count > 0 Then
                _dgv.CurrentCell = _dgv.Rows(0).Cells(0)
                _dgv.Rows(0).Selected = True
            End If
        End Sub

        Private Sub OnCopiarValor(sender As Object, e As EventArgs)
            ' MultiSelect is off, so at most one row is selected; a blank value is not copied.
            If _dgv.SelectedRows.Count = 0 Then Return
            Dim it = TryCast(_dgv.SelectedRows(0).Tag, ItemId)
            If it Is Nothing OrElse String.IsNullOrWhiteSpace(it.Valor) Then Return
            CopiarAlPortapapeles(it.Valor)
        End Sub

        Private Sub OnCopiarTodo(sender As Object, e As EventArgs)
            Dim sb As New StringBuilder()
            For Each it In _items
                ' Each line is Clave, a tab, then Valor. It uses the key rather than the displayed
                ' label and covers every item, whatever is selected.
                sb.Append(it.Clave).Append(ControlChars.Tab).AppendLine(it.Valor)
            Next
            CopiarAlPortapapeles(sb.ToString())
        End Sub

        Private Sub CopiarAlPortapapeles(texto As String)
            If String.IsNullOrEmpty(texto) Then Return
            Try
                ' If SetText throws, SetDataObject is tried with copy set to True, which keeps the
                ' data after the application exits. The user is warned only if that fails too.
                Clipboard.SetText(texto, TextDataFormat.UnicodeText)
            Catch
                Try
                    Clipboard.SetDataObject(CType(texto, Object), True)
                Catch
                    MessageBox.Show(Me, "No se pudo copiar al portapapeles.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End Try
            End Try
        End Sub
    End Class
End Class
