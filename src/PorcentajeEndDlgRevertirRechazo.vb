' Shows a modal dialog that lets the user pick which still-rejected tests of one registered report
' to switch back to accepted, then runs the reversal and reports what changed. Mostrar first asks
' PorcentajeEndMarcajeAcciones whether the report has any rejected tests, and returns at once when
' it has none. Otherwise it builds the form in code, fills the grid through a reload lambda driven
' by the test-type combo, and tracks the checked rows in a counter. The revert button confirms
' with the user, awaits RevertirRechazoInformeAsync on the checked items, and copies the outcome
' into the Resultado that Mostrar returns after the dialog closes.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms

''' <summary>
''' Diálogo para revertir masivamente a aceptado los ensayos que se rechazaron accidentalmente en un
''' informe ya registrado. Lista los ensayos aún rechazados de UN informe y revierte los marcados.
''' Devuelve un <see cref="Resultado"/> con lo revertido, los reensayos dados de baja y las id
''' de unión afectadas.
''' </summary>
Public NotInheritable Class PorcentajeEndDlgRevertirRechazo
    ''' <summary>
    ''' Name of the checkbox column. Cells are looked up by this name to read or set each row's
    ''' mark, and it is the only column left editable.
    ''' </summary>
    Private Const ColMarca As String = "sel"

    ''' <summary>
    ''' Resultado del diálogo: Items lleva los ensayos revertidos e IdUniones las uniones afectadas.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property Revertidos As Integer
        Public Property ReensayosAnulados As Integer
        Public Property IdUniones As New List(Of Integer)
        Public Property Items As New List(Of PorcentajeEndMarcajeAcciones.EnsayoRechazadoInforme)
    End Class

    ''' <summary>
    ''' Muestra el diálogo sobre el informe con id <paramref name="idInforme"/>. Devuelve el resultado
    ''' con el recuento revertido (0 si el usuario cancela).
    ''' </summary>
    ''' <param name="authId">Id de la autorización que registra la reversión.</param>
    ''' <param name="codInforme">Código del informe, para los textos.</param>
    Public Shared Function Mostrar(
            owner As Form,
            funciones As Funciones,
            authId As String,
            idInforme As Integer,
            codInforme As String) As Resultado

        ' The same instance is filled by the revert handler and returned at the end, so every
        ' early exit returns Revertidos = 0 and empty lists.
        Dim resultado As New Resultado
        If funciones Is Nothing OrElse idInforme <= 0 Then Return resultado

        ' Solo informes con algún ensayo aún rechazado: si no hay ninguno no hay nada que revertir y
        ' no abrimos el diálogo.
        Dim tieneRechazo As DataTable =
            PorcentajeEndMarcajeAcciones.CargarEndsConRechazoInforme(funciones, idInforme)
        ' Each row of this table is one test type that has rejections (columns id, cod, n). It
        ' both gates the dialog and feeds the filter combo below.
        If tieneRechazo.Rows.Count = 0 Then
            MessageBox.Show(owner,
                "El informe " & codInforme & " no tiene ensayos rechazados que revertir." & vbCrLf & vbCrLf &
                "Solo se pueden revertir los ensayos con algún sector marcado para repetir (RF).",
                "Revertir rechazo", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return resultado
        End If

        ' The Using block disposes the hand-built form and all its child controls once ShowDialog
        ' returns.
        Using dlg As New Form()
            dlg.Text = "Revertir rechazo a aceptado · informe " & codInforme
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = True
            dlg.Width = 900
            dlg.Height = 560
            If owner IsNot Nothing Then dlg.Owner = owner

            ' There are four stacked rows: fixed-height info text, filter bar, the grid taking all
            ' remaining height, and the fixed-height button bar.
            Dim tabla As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Padding = New Padding(10)}
            tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))
            tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
            tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))

            Dim lblInfo As New Label() With {
                .Dock = DockStyle.Fill, .ForeColor = Color.DimGray, .TextAlign = ContentAlignment.MiddleLeft,
                .Text = "Los ensayos marcados quedarán aceptados y liberados, como si el informe se hubiera " &
                        "registrado aceptado: sectores a aceptado, sin motivo de rechazo y sin el reensayo que " &
                        "se abrió por el rechazo."}
            tabla.Controls.Add(lblInfo, 0, 0)

            ' Filtro por tipo de END + acciones masivas.
            Dim pnlFiltro As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = False}
            Dim cmbEndFiltro As New ComboBox() With {
                .DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200, .Margin = New Padding(0, 4, 12, 0)}
            Dim dtEnds As New DataTable()
            dtEnds.Columns.Add("id", GetType(Integer)) : dtEnds.Columns.Add("cod", GetType(String))
            ' Each combo entry shows cod followed by n in parentheses, and keeps id as its value.
            ' For example, a row with cod "RX" and n 4 shows as "RX (4)".
            For Each rw As DataRow In tieneRechazo.Rows
                dtEnds.Rows.Add(Convert.ToInt32(rw("id"), CultureInfo.InvariantCulture),
                    Convert.ToString(rw("cod"), CultureInfo.InvariantCulture) & " (" &
                    Convert.ToString(rw("n"), CultureInfo.InvariantCulture) & ")")
            Next
            ' The SelectedIndexChanged handler is only attached further down, so filling the combo
            ' here does not trigger a grid reload before the columns exist.
            funciones.cargar_combobox2(cmbEndFiltro, dtEnds, "cod", "id")
            Dim btnMarcarTodo As New Button() With {.Text = "Marcar todo", .Width = 100, .Margin = New Padding(0, 2, 6, 0)}
            Dim btnDesmarcar As New Button() With {.Text = "Desmarcar", .Width = 90, .Margin = New Padding(0, 2, 0, 0)}
            pnlFiltro.Controls.Add(New Label() With {.Text = "Tipo de END", .AutoSize = True, .Margin = New Padding(0, 8, 6, 0)})
            pnlFiltro.Controls.Add(cmbEndFiltro)
            pnlFiltro.Controls.Add(btnMarcarTodo)
            pnlFiltro.Controls.Add(btnDesmarcar)
            tabla.Controls.Add(pnlFiltro, 0, 1)

            Dim grid As New DataGridView() With {
                .Dock = DockStyle.Fill, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
                .AllowUserToResizeRows = False, .RowHeadersVisible = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            PorcentajeEndGridEstilo.AplicarPielGrid(grid)
            tabla.Controls.Add(grid, 0, 2)

            ' Because the flow runs right to left, the revert button sits at the far right, with
            ' Cancel and then the counter label to its left.
            Dim pnlBtn As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 6, 0, 0)}
            Dim btnRevertir As New Button() With {.Text = "Revertir a aceptado", .Width = 150}
            Dim btnCancelar As New Button() With {.Text = "Cancelar", .Width = 90, .DialogResult = DialogResult.Cancel}
            Dim lblContador As New Label() With {
                .AutoSize = True, .Margin = New Padding(12, 10, 0, 0), .ForeColor = Color.DimGray}
            pnlBtn.Controls.Add(btnRevertir)
            pnlBtn.Controls.Add(btnCancelar)
            pnlBtn.Controls.Add(lblContador)
            tabla.Controls.Add(pnlBtn, 0, 3)

            ' Lista de trabajo: solo se leen los marcados en el momento de revertir.
            Dim rechazos As New List(Of PorcentajeEndMarcajeAcciones.EnsayoRechazadoInforme)

            ' Counts the rows whose mark cell is True, treating a Nothing cell as unchecked, and
            ' writes text such as "3 de 10 marcado(s)". The revert button is enabled only while at
            ' least one row is marked.
            Dim actualizarEstado = Sub()
                                       Dim marcados = grid.Rows.Cast(Of DataGridViewRow)().
                                           Count(Function(r) CBool(If(r.Cells(ColMarca).Value, False)))
                                       lblContador.Text = marcados.ToString(CultureInfo.InvariantCulture) & " de " &
                                           rechazos.Count.ToString(CultureInfo.InvariantCulture) & " marcado(s)"
                                       btnRevertir.Enabled = (marcados > 0)
                                   End Sub

            ' When the combo has no usable value (Nothing or DBNull), finalId stays 0 and is
            ' passed to the loader as it is. The grid is then rebuilt from scratch.
            Dim recargarGrid = Sub()
                                   Dim finalId As Integer = 0
                                   If cmbEndFiltro.SelectedValue IsNot Nothing AndAlso
                                      Not IsDBNull(cmbEndFiltro.SelectedValue) Then
                                       finalId = Convert.ToInt32(cmbEndFiltro.SelectedValue, CultureInfo.InvariantCulture)
                                   End If
                                   rechazos = PorcentajeEndMarcajeAcciones.CargarEnsayosRechazadosInforme(
                                       funciones, idInforme, finalId)
                                   grid.Rows.Clear()
                                   For Each rch In rechazos
                                       ' Every row starts checked. The seven values must match the
                                       ' column order added below: mark, isometric, union, test,
                                       ' sectors, reason, retest batch.
                                       Dim idxFila As Integer = grid.Rows.Add(True, rch.CodIsometrico, rch.CodUnion, rch.CodEnd,
                                                     rch.Sectores, rch.Motivo, rch.RemesaReensayo)
                                       ' The Tag keeps the full item, so the revert handler can
                                       ' recover it from the row without parsing cell text.
                                       grid.Rows(idxFila).Tag = rch
                                   Next
                                   actualizarEstado()
                               End Sub

            ' The columns are defined before recargarGrid first runs at the end of setup, because
            ' Rows.Add with values needs them to exist.
            grid.Columns.Add(New DataGridViewCheckBoxColumn() With {.Name = ColMarca, .HeaderText = "", .FillWeight = 22})
            grid.Columns.Add("iso", "Isométrico")
            grid.Columns.Add("union", "Unión")
            grid.Columns.Add("end", "END")
            grid.Columns.Add("sectores", "Sectores")
            grid.Columns.Add("motivo", "Motivo del rechazo")
            grid.Columns.Add("reensayo", "Reensayo abierto")
            grid.Columns("iso").FillWeight = 90
            grid.Columns("union").FillWeight = 45
            grid.Columns("end").FillWeight = 45
            grid.Columns("sectores").FillWeight = 50
            grid.Columns("motivo").FillWeight = 130
            grid.Columns("reensayo").FillWeight = 100
            For Each col As DataGridViewColumn In grid.Columns
                ' Every column except the mark is read-only, so the checkbox is the only thing the
                ' user can change in the grid.
                If col.Name <> ColMarca Then col.ReadOnly = True
            Next

            AddHandler cmbEndFiltro.SelectedIndexChanged, Sub() recargarGrid()

            ' A checkbox click normally stays pending in the edit until the cell loses focus.
            ' Committing it at once raises CellValueChanged immediately, so the counter follows
            ' each click.
            AddHandler grid.CurrentCellDirtyStateChanged, Sub()
                                                              If grid.IsCurrentCellDirty Then grid.CommitEdit(DataGridViewDataErrorContexts.Commit)
                                                          End Sub
            AddHandler grid.CellValueChanged, Sub(s2, e2) actualizarEstado()
            ' Setting cell values in code also raises CellValueChanged once per row. The explicit
            ' refresh afterwards still covers an empty grid.
            AddHandler btnMarcarTodo.Click, Sub()
                                                For Each r As DataGridViewRow In grid.Rows
                                                    r.Cells(ColMarca).Value = True
                                                Next
                                                actualizarEstado()
                                            End Sub
            AddHandler btnDesmarcar.Click, Sub()
                                               For Each r As DataGridViewRow In grid.Rows
                                                   r.Cells(ColMarca).Value = False
                                               Next
                                               actualizarEstado()
                                           End Sub

            Dim revirtiendo As Boolean = False
            ' While a reversal is running, closes reported as UserClosing (title-bar X, Alt+F4)
            ' are cancelled, so the form cannot disappear under the awaited call.
            AddHandler dlg.FormClosing, Sub(s3, e3)
                                            If revirtiendo AndAlso e3.CloseReason = CloseReason.UserClosing Then e3.Cancel = True
                                        End Sub

            AddHandler btnRevertir.Click, Async Sub()
                                              ' Marcados por índice de fila sobre la lista de trabajo.
                                              Dim marcados As New List(Of PorcentajeEndMarcajeAcciones.EnsayoRechazadoInforme)
                                              ' Rows are walked by index and stop at the working
                                              ' list's length. Each checked row contributes the
                                              ' item stored in its Tag.
                                              For i As Integer = 0 To grid.Rows.Count - 1
                                                  ' Each grid row carries its item in Tag, so the
                                                  ' mapping survives sorting. The guard stops
                                                  ' if the grid ever holds more rows than the list.
                                                  If i >= rechazos.Count Then Exit For
                                                  If CBool(If(grid.Rows(i).Cells(ColMarca).Value, False)) Then
                                                      marcados.Add(DirectCast(grid.Rows(i).Tag, PorcentajeEndMarcajeAcciones.EnsayoRechazadoInforme))
                                                  End If
                                              Next
                                              ' The button is normally disabled with no marks, but
                                              ' the check also guards against firing while the
                                              ' marks are out of step.
                                              If marcados.Count = 0 Then Return

                                              ' Solo cuentan los que aún tienen remesa de reensayo.
                                              Dim reensayosItems As Integer =
                                                  marcados.Where(Function(x) x.RemesaReensayo <> "").Count()

                                              Dim msg As String =
                                                  "Se van a aceptar y liberar " & marcados.Count.ToString(CultureInfo.InvariantCulture) &
                                                  " ensayo(s) del informe " & codInforme & "."
                                              If reensayosItems > 0 Then
                                                  msg &= vbCrLf & vbCrLf & "De ellos, " & reensayosItems.ToString(CultureInfo.InvariantCulture) &
                                                      " tienen un reensayo abierto en otra remesa que se dará de baja."
                                              End If
                                              msg &= vbCrLf & vbCrLf & "¿Continuar?"
                                              If MessageBox.Show(dlg, msg, dlg.Text, MessageBoxButtons.YesNo,
                                                                 MessageBoxIcon.Warning) <> DialogResult.Yes Then Return

                                              ' The buttons are disabled and the flag raised
                                              ' before the await, so the user cannot start a
                                              ' second reversal or close the dialog while the
                                              ' first one runs.
                                              btnRevertir.Enabled = False
                                              btnCancelar.Enabled = False
                                              revirtiendo = True
                                              Dim prev As Cursor = dlg.Cursor
                                              dlg.Cursor = Cursors.WaitCursor
                                              Try
                                                  Dim sqlres = Await PorcentajeEndMarcajeAcciones.RevertirRechazoInformeAsync(
                                                      funciones, authId, idInforme, marcados)
                                                  ' Item1 is taken as the reverted count, Item2 as the
                                                  ' retests cancelled, and Item3 as an optional
                                                  ' message. With zero reverted, the message (or a
                                                  ' default) is shown and the dialog stays open for
                                                  ' another try.
                                                  If sqlres.Item1 = 0 Then
                                                      MessageBox.Show(dlg,
                                                          If(sqlres.Item3 = "", "No se pudo revertir ningún ensayo.", sqlres.Item3),
                                                          dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                      Return
                                                  End If
                                                  resultado.Revertidos = sqlres.Item1
                                                  resultado.ReensayosAnulados = sqlres.Item2
                                                  resultado.Items = marcados
                                                  ' Each affected union is reported once. For example,
                                                  ' marked items on unions 7, 7 and 9 give IdUniones
                                                  ' {7, 9}.
                                                  resultado.IdUniones = marcados.Select(Function(x) x.IdUnion).Distinct().ToList()
                                                  If Not String.IsNullOrWhiteSpace(sqlres.Item3) Then
                                                      MessageBox.Show(dlg, sqlres.Item3, dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                  End If
                                                  ' The flag is cleared before Close, so the
                                                  ' FormClosing handler, which cancels user closes
                                                  ' while the flag is set, lets this close through.
                                                  revirtiendo = False
                                                  dlg.DialogResult = DialogResult.OK
                                                  dlg.Close()
                                              Finally
                                                  revirtiendo = False
                                                  dlg.Cursor = prev
                                                  btnRevertir.Enabled = True
                                                  btnCancelar.Enabled = True
                                              End Try
                                          End Sub

            dlg.Controls.Add(tabla)
            ' Esc and the Cancel button, which carries DialogResult.Cancel, close the dialog
            ' without touching resultado.
            dlg.CancelButton = btnCancelar

            ' Fills the grid with the combo's initial selection before the form is shown, which
            ' also sets the first counter text and button state.
            recargarGrid()
            dlg.ShowDialog(owner)
        End Using

        ' After a cancel this returns the untouched, empty result. After a successful reversal it
        ' returns the values filled in by the revert handler.
        Return resultado
    End Function

End Class
