' Shows the open operational notes for a chosen joint or END in a grid and lets the user pick one
' to edit or conclude. Mostrar copies the incoming notes into a local list, and the recargarGrid
' action rebuilds the grid from that list each time it changes. Each row's Tag carries the note
' Id, which the buttons read back through idSeleccionNota. Concluding calls
' PorcentajeEndNotaOperativaConsultas at once and removes the note locally. Editing only closes
' the dialog and hands the Id back in Resultado for the caller to open. DescribirAmbitoNota builds
' the scope column text.
Option Strict On
Option Explicit On
Imports System.Globalization

Public NotInheritable Class PorcentajeEndDlgNotasMarcaje

    ''' <summary>
    ''' Both fields can be set in one session, because notes may be concluded before another is
    ''' picked for editing; callers should check Recargar even when IdNotaEditar is 0.
    ''' </summary>
    Public NotInheritable Class Resultado
        ''' <summary> &gt; 0 = abrir edición de esa nota. </summary>
        Public Property IdNotaEditar As Integer
        ''' <summary> Hubo concluir/recargar la lista. </summary>
        Public Property Recargar As Boolean
    End Class

    ''' <summary>Lista notas abiertas (unión o END elegidos) con Editar / Concluir.</summary>
    Public Shared Function Mostrar(owner As Form,
                                   notas As IList(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem),
                                   resumenContexto As String,
                                   funciones As Funciones, authId As String) _
        As Resultado

        Dim res As New Resultado()
        Dim lista As IList(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem) =
            If(notas, New List(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem)())
        ' A null or empty list returns a blank result without showing any dialog.
        If lista.Count = 0 Then Return res

        Using dlg As New Form()
            dlg.Text = "Notas operativas"
            dlg.FormBorderStyle = FormBorderStyle.Sizable
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.Width = 820
            dlg.Height = 380
            dlg.MinimumSize = New Size(580, 280)
            If owner IsNot Nothing Then dlg.Owner = owner

            ' Uses the caller's summary when given, otherwise a count such as "3 nota(s)
            ' abierta(s)".
            Dim lblResumen As New Label With {
                .Dock = DockStyle.Top,
                .Height = 36,
                .Padding = New Padding(8, 8, 8, 4),
                .Text = If(String.IsNullOrWhiteSpace(resumenContexto),
                           lista.Count.ToString(CultureInfo.InvariantCulture) & " nota(s) abierta(s)",
                           resumenContexto)
            }

            Dim gridNotas As New DataGridView With {
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .RowHeadersVisible = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .MultiSelect = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
                .BackgroundColor = SystemColors.Window
            }
            gridNotas.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "cod_union", .HeaderText = "Unión", .FillWeight = 11, .MinimumWidth = 64})
            gridNotas.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "cod_end", .HeaderText = "END", .FillWeight = 8, .MinimumWidth = 44})
            ' Hidden column that keeps the numeric union id next to the displayed code, holding
            ' DBNull when the note has none.
            gridNotas.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "id_union", .HeaderText = "id_union", .Visible = False})
            gridNotas.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "ambito", .HeaderText = "Ámbito", .FillWeight = 12, .MinimumWidth = 68})
            gridNotas.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "prioridad", .HeaderText = "Prior.", .FillWeight = 7, .MinimumWidth = 48})
            gridNotas.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "texto", .HeaderText = "Texto", .FillWeight = 38, .MinimumWidth = 120})
            gridNotas.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "limite", .HeaderText = "Límite", .FillWeight = 10, .MinimumWidth = 68})
            gridNotas.Columns.Add(New DataGridViewTextBoxColumn() With {
                .Name = "creado", .HeaderText = "Creada", .FillWeight = 18, .MinimumWidth = 100})

            Dim panelNotasBotones As New FlowLayoutPanel() With {
                .Dock = DockStyle.Bottom,
                .Height = 40,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8, 6, 8, 6),
                .WrapContents = False
            }
            ' The panel flows right to left, so Cerrar ends up rightmost, then Concluir, then
            ' Editar.
            Dim btnCerrarNotas As New Button() With {.Text = "Cerrar", .Width = 80, .Height = 28, .DialogResult = DialogResult.Cancel}
            Dim btnConcluirNotas As New Button() With {.Text = "Concluir", .Width = 80, .Height = 28}
            Dim btnEditarNotas As New Button() With {.Text = "Editar", .Width = 80, .Height = 28}
            panelNotasBotones.Controls.Add(btnCerrarNotas)
            panelNotasBotones.Controls.Add(btnConcluirNotas)
            panelNotasBotones.Controls.Add(btnEditarNotas)

            ' Docked controls are laid out starting from the last one added. The label therefore
            ' takes the top and the panel the bottom, and the grid, added first, fills what
            ' remains.
            dlg.Controls.Add(gridNotas)
            dlg.Controls.Add(panelNotasBotones)
            dlg.Controls.Add(lblResumen)
            dlg.CancelButton = btnCerrarNotas

            ' A separate copy, so removing concluded notes does not change the caller's list.
            Dim notasState As New List(Of PorcentajeEndNotaOperativaConsultas.NotaOperativaItem)(lista)

            Dim recargarGrid As Action = Sub()
                gridNotas.Rows.Clear()
                For Each n As PorcentajeEndNotaOperativaConsultas.NotaOperativaItem In notasState
                    ' Dates are shown as dd/MM/yy, and a missing limit leaves the cell empty.
                    Dim fl As String = If(n.FechaLimite.HasValue, n.FechaLimite.Value.ToString("dd/MM/yy", CultureInfo.InvariantCulture), "")
                    Dim creado As String = n.ECrear
                    ' The creator text and the creation date share one cell. The later Trim
                    ' removes the leading space when there is no creator text.
                    If n.FCrear.HasValue Then creado &= " " & n.FCrear.Value.ToString("dd/MM/yy", CultureInfo.InvariantCulture)
                    Dim codEndFila As String = ""
                    ' The END code column is filled only for union-scoped notes; other scopes
                    ' leave it blank.
                    If PorcentajeEndNotaOperativaConsultas.NormalizarAmbito(n.AmbitoTipo) = "UNION" Then
                        codEndFila = n.CodEnd
                    End If
                    ' The value order must match the columns added above. The union cell falls
                    ' back to the numeric id when there is no code, and is empty when neither
                    ' exists.
                    Dim idx As Integer = gridNotas.Rows.Add(
                        If(n.CodUnion <> "", n.CodUnion, If(n.IdUnion.HasValue, n.IdUnion.Value.ToString(CultureInfo.InvariantCulture), "")),
                        codEndFila,
                        If(n.IdUnion.HasValue, CObj(n.IdUnion.Value), DBNull.Value),
                        DescribirAmbitoNota(n),
                        PorcentajeEndNotaOperativaConsultas.EtiquetaPrioridad(n.Prioridad),
                        n.Texto, fl, creado.Trim())
                    ' Editar and Concluir read the note Id from the Tag, not from any visible
                    ' column.
                    gridNotas.Rows(idx).Tag = n.Id
                    ' Overdue notes get orange-red text, and the background colour depends on the
                    ' note's scope.
                    gridNotas.Rows(idx).DefaultCellStyle.ForeColor = If(n.Vencida, Color.OrangeRed, SystemColors.ControlText)
                    gridNotas.Rows(idx).DefaultCellStyle.BackColor = PorcentajeEndNotaOperativaConsultas.ColorFondoNota(n.AmbitoTipo)
                Next
                ' With no rows, both actions are disabled.
                btnEditarNotas.Enabled = gridNotas.Rows.Count > 0
                btnConcluirNotas.Enabled = gridNotas.Rows.Count > 0
            End Sub

            ' Returns the Id of the current row, or 0 when no row is current or the Tag is not
            ' positive. Both handlers treat 0 as nothing selected.
            Dim idSeleccionNota As Func(Of Integer) = Function()
                                                          If gridNotas.CurrentRow Is Nothing Then Return 0
                                                          Dim idTag As Integer = Convert.ToInt32(gridNotas.CurrentRow.Tag, CultureInfo.InvariantCulture)
                                                          Return If(idTag > 0, idTag, 0)
                                                      End Function

            AddHandler btnEditarNotas.Click,
                Sub(s, ev)
                    Dim idEditar As Integer = idSeleccionNota()
                    If idEditar <= 0 Then Return
                    ' No editing happens here: the Id is returned and the dialog closes so the
                    ' caller can open the editor.
                    res.IdNotaEditar = idEditar
                    dlg.DialogResult = DialogResult.OK
                    dlg.Close()
                End Sub

            AddHandler btnConcluirNotas.Click,
                Sub(s, ev)
                    Dim idConcluir As Integer = idSeleccionNota()
                    If idConcluir <= 0 Then Return
                    If MessageBox.Show(dlg, "¿Concluir la nota seleccionada?",
                                       dlg.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                    ' An empty string from ConcluirNota means success. Any other text is shown to
                    ' the user and the list is left unchanged.
                    Dim errConcluir As String = PorcentajeEndNotaOperativaConsultas.ConcluirNota(funciones, authId, idConcluir)
                    If errConcluir <> "" Then
                        MessageBox.Show(dlg, errConcluir, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    ' The note is dropped locally and the grid rebuilt only after ConcluirNota
                    ' succeeds, so the grid never loses a note that is still open.
                    notasState.RemoveAll(Function(n) n.Id = idConcluir)
                    res.Recargar = True
                    recargarGrid()
                    ' Once the last note is concluded the dialog closes by itself, returning
                    ' Recargar = True with no note to edit.
                    If notasState.Count = 0 Then
                        dlg.DialogResult = DialogResult.OK
                        dlg.Close()
                    End If
                End Sub

            AddHandler gridNotas.CellDoubleClick,
                Sub(s, ev)
                    ' RowIndex -1 is the column header.
                    If ev.RowIndex < 0 Then Return
                    ' Moving the current cell to the clicked row makes idSeleccionNota read that
                    ' row when the Editar click is replayed.
                    gridNotas.CurrentCell = gridNotas.Rows(ev.RowIndex).Cells(0)
                    btnEditarNotas.PerformClick()
                End Sub

            recargarGrid()
            ' However the dialog closes, res keeps what the handlers set; closing with Cerrar
            ' leaves IdNotaEditar at 0.
            dlg.ShowDialog()
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Builds the scope cell from the scope label, plus the isometric or circuit code for those
    ''' scopes when the code is present, plus " !" for overdue notes.
    ''' </summary>
    Private Shared Function DescribirAmbitoNota(n As PorcentajeEndNotaOperativaConsultas.NotaOperativaItem) As String
        If n Is Nothing Then Return ""
        Dim txt As String = PorcentajeEndNotaOperativaConsultas.EtiquetaAmbito(n)
        Select Case PorcentajeEndNotaOperativaConsultas.NormalizarAmbito(n.AmbitoTipo)
            Case "UNION"
                ' Cod. unión en columna aparte; nota sobre una END concreta.
            Case "ISOMETRICO"
                If n.CodIsometrico <> "" Then txt &= " " & n.CodIsometrico
            Case "CIRCUITO"
                If n.CodCircuito <> "" Then txt &= " " & n.CodCircuito
        End Select
        If n.Vencida Then txt &= " !"
        Return txt
    End Function

End Class
