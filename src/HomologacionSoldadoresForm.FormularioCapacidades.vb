' Provides an inline editor for a homologation's capacities and a reusable filterable row picker.
' The grid dgvCapacidades lists the capacities, and the form below it is filled from the selected
' row through four catalog selectors and several text boxes. Nueva clears the form for a new
' capacity. Guardar validates the form, calls a stored procedure, reloads the grid and reselects
' the saved row. The shared flag _capSyncEnCurso is raised whenever code changes the selection or
' fills the form, so CapacidadSelectionChanged ignores those changes. _capIdEditando holds the id
' shown, with 0 meaning a new capacity. HomologacionSelectorDlg.Elegir shows a modal list with a
' text filter and returns the chosen DataRow or Nothing.
Imports System.Globalization

Partial Public Class HomologacionSoldadoresForm
    Inherits System.Windows.Forms.Form

    ' --- Estado de capacidades: mapa codigo -> id_cat para resolver el textbox
    '     comun con la lista del catalogo (patron del proyecto) ---

    ' ============================================================
    '  FORMULARIO INLINE DE CAPACIDADES
    '  El grid dgvCapacidades hace de listado (fuente de verdad) y
    '  el formulario se rellena al cambiar la fila seleccionada.
    '  Los botones Nueva/Cancelar/Guardar operan sobre el sub-form.
    ' ============================================================

    Private Sub CargarCapacidadEnFormulario(row As DataGridViewRow)
        ' Without the id_capacidad column the row cannot be identified, so nothing is loaded.
        If row Is Nothing OrElse Not row.DataGridView.Columns.Contains("id_capacidad") Then Exit Sub
        ' Setting the selectors and text boxes can raise events, and the flag makes
        ' CapacidadSelectionChanged ignore them. Finally lowers the flag even if a conversion
        ' throws.
        _capSyncEnCurso = True
        Try
            ' Guardar later sends this id instead of NULL. A positive value therefore targets this
            ' existing capacity.
            _capIdEditando = Convert.ToInt64(row.Cells("id_capacidad").Value)
            ' Selectores por codigo de catalogo (via mapas codigo -> id_cat)
            SeleccionarSelectorCapacidad(selCapProceso, _capMapProceso, Convert.ToString(row.Cells("proceso").Value))
            SeleccionarSelectorCapacidad(selCapTipoAporte, _capMapTipoAporte, Convert.ToString(row.Cells("tipo_aporte").Value))
            SeleccionarSelectorCapacidad(selCapOrigen, _capMapOrigen, Convert.ToString(row.Cells("origen").Value))
            SeleccionarSelectorCapacidad(selCapTipoLimite, _capMapTipoLimite, Convert.ToString(row.Cells("tipo_limite_espesor").Value))
            ' Numeros y textos
            txtCapPNumber.Text = Convert.ToString(row.Cells("p_number").Value)
            txtCapFNumber.Text = Convert.ToString(row.Cells("f_number").Value)
            ' The thickness values are shown with the invariant culture, so they always use a dot,
            ' for example "2.5". SqlDecCap reads them back the same way.
            txtCapEspMin.Text = ValorDecimalTextoCap(row.Cells("espesor_mm_min").Value)
            txtCapEspMax.Text = ValorDecimalTextoCap(row.Cells("espesor_mm_max").Value)
            txtCapEspExacto.Text = ValorDecimalTextoCap(row.Cells("espesor_mm_exacto").Value)
            txtCapComentario.Text = Convert.ToString(row.Cells("comentario").Value)
            ' Only the value 1 checks the box. Any other number leaves it unchecked.
            chkCapActiva.Checked = (Convert.ToInt32(row.Cells("is_activa").Value) = 1)
        Finally
            _capSyncEnCurso = False
        End Try
    End Sub

    ''' <summary>
    ''' Nothing and DBNull show as an empty box, which SqlDecCap turns back into NULL.
    ''' </summary>
    Private Function ValorDecimalTextoCap(v As Object) As String
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        Return Convert.ToDecimal(v).ToString(CultureInfo.InvariantCulture)
    End Function

    ' La seleccion del grid manda: cada cambio de fila rellena el formulario.
    Private Sub CapacidadSelectionChanged(sender As Object, e As EventArgs)
        ' Selection changes made by code are skipped, so a reload or reselect does not overwrite
        ' the form partway through.
        If _capSyncEnCurso Then Exit Sub
        If dgvCapacidades Is Nothing Then Exit Sub
        ' The placeholder new row holds no data, so it is never loaded.
        If dgvCapacidades.CurrentRow Is Nothing OrElse dgvCapacidades.CurrentRow.IsNewRow Then Exit Sub
        CargarCapacidadEnFormulario(dgvCapacidades.CurrentRow)
    End Sub

    ' "Nueva": limpia el formulario (queda un alta) y lleva el foco al proceso.
    Private Sub CapacidadNuevaInline()
        ' A capacity needs a parent homologation, so no blank form is offered until one is
        ' selected.
        If ObtenerIdHomologSeleccionado() <= 0 Then
            MessageBox.Show("Guarde o seleccione una homologacion primero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' ClearSelection raises SelectionChanged, and the flag stops that event from reloading the
        ' old row.
        _capSyncEnCurso = True
        Try
            dgvCapacidades.ClearSelection()
        Finally
            _capSyncEnCurso = False
        End Try
        ' Clearing sets _capIdEditando to 0, so the next Guardar sends a NULL id.
        LimpiarFormularioCapacidad()
        If lblPieHomolog IsNot Nothing Then lblPieHomolog.Text = "Nueva capacidad: complete los campos y pulse Guardar."
        ' The focus goes to the process selector's container. SelectNextControl then moves it to
        ' the next tab stop inside that container, without wrapping.
        If selCapProceso IsNot Nothing AndAlso selCapProceso.Contenedor IsNot Nothing Then
            selCapProceso.Contenedor.Focus()
            selCapProceso.Contenedor.SelectNextControl(selCapProceso.Contenedor, True, True, True, False)
        End If
    End Sub

    ' "Cancelar": restaura la fila seleccionada en el grid o vacia el form.
    Private Sub CapacidadCancelarInline()
        ' Cancel discards the edits by reloading from the grid, which holds the saved values. With
        ' no row, the form goes back to a blank new capacity.
        If dgvCapacidades IsNot Nothing AndAlso dgvCapacidades.CurrentRow IsNot Nothing AndAlso Not dgvCapacidades.CurrentRow.IsNewRow Then
            CargarCapacidadEnFormulario(dgvCapacidades.CurrentRow)
        Else
            LimpiarFormularioCapacidad()
        End If
    End Sub

    ' "Guardar": persiste por SP, recarga el grid y deja seleccionada la
    ' capacidad guardada (que puede ser un alta nueva: el SP devuelve su id).
    Private Sub CapacidadGuardarInline()
        Dim idH As Integer = ObtenerIdHomologSeleccionado()
        If idH <= 0 Then
            MessageBox.Show("Guarde o seleccione una homologacion primero.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim proceso = CodigoSelectorCapacidad(selCapProceso)
        Dim tipoAporte = CodigoSelectorCapacidad(selCapTipoAporte)
        Dim origen = CodigoSelectorCapacidad(selCapOrigen)
        Dim tipoLimite = CodigoSelectorCapacidad(selCapTipoLimite)
        ' All four catalogs are required. The number, thickness and comment fields may be left
        ' blank.
        If proceso.Length = 0 OrElse tipoAporte.Length = 0 OrElse origen.Length = 0 OrElse tipoLimite.Length = 0 Then
            MessageBox.Show("Complete los catalogos obligatorios.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' A blank thickness passes and is sent as NULL. Only text that does not parse blocks the
        ' save, so "abc" stops it while "" does not.
        If EspesorNoValidoCap(txtCapEspMin.Text) OrElse EspesorNoValidoCap(txtCapEspMax.Text) OrElse EspesorNoValidoCap(txtCapEspExacto.Text) Then
            MessageBox.Show("Espesor no valido: introduzca un numero decimal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' _capIdEditando = 0 sends NULL as the id, and 42 sends 42.
        Dim idCap As String = If(_capIdEditando > 0, _capIdEditando.ToString(CultureInfo.InvariantCulture), "NULL")
        ' The header WPS is optional. A missing or non-positive value goes as NULL.
        Dim idWps As Integer? = ObtenerIdWpsCabecera()
        Dim idWpsSql As String = If(idWps.HasValue AndAlso idWps.Value > 0,
                                    idWps.Value.ToString(CultureInfo.InvariantCulture), "NULL")
        ' Text fields go through SqlStrCap and thickness fields through SqlDecCap. The order of
        ' the arguments must match the procedure's parameters.
        Dim consulta As String = "CALL sp_homolog_capacidad_guardar(" & idCap & ", " &
            idH.ToString(CultureInfo.InvariantCulture) & ", " &
            SqlStrCap(proceso) & ", " & SqlStrCap(tipoAporte) & ", " & SqlStrCap(origen) & ", " &
            SqlStrCap(tipoLimite) & ", " & SqlStrCap(txtCapPNumber.Text) & ", " & SqlStrCap(txtCapFNumber.Text) & ", " &
            SqlDecCap(txtCapEspMin.Text) & ", " & SqlDecCap(txtCapEspMax.Text) & ", " & SqlDecCap(txtCapEspExacto.Text) & ", " &
            If(chkCapActiva.Checked, "1", "0") & ", " & SqlStrCap(txtCapComentario.Text) & ", " & idWpsSql & ", " & _authId & ")"
        Dim dt As DataTable = _funciones.Consulta_datatable(consulta)
        ' The procedure is expected to answer with one row holding ok and mensaje.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("Sin respuesta del servidor.", Text, MessageBoxButtons.OK, MessageBoxIcon.Error) : Exit Sub
        End If
        ' On any ok other than 1, the server's message is shown and the form keeps its values for
        ' correction.
        If Convert.ToInt32(dt.Rows(0)("ok")) <> 1 Then
            MessageBox.Show(Convert.ToString(dt.Rows(0)("mensaje")), Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation) : Exit Sub
        End If
        ' The procedure may return id_capacidad, which gives a newly created capacity its id. If
        ' that text does not parse, TryParse sets idGuardada to 0 and no row is reselected.
        Dim idGuardada As Long = _capIdEditando
        If dt.Columns.Contains("id_capacidad") AndAlso Not IsDBNull(dt.Rows(0)("id_capacidad")) Then
            Long.TryParse(Convert.ToString(dt.Rows(0)("id_capacidad")), idGuardada)
        End If
        ' The grid is reloaded before selecting, because a new capacity only appears in the grid
        ' after the reload.
        RecargarCapacidades(idH)
        SeleccionarCapacidadEnGrid(idGuardada)
        If lblPieHomolog IsNot Nothing Then lblPieHomolog.Text = "Capacidad guardada."
    End Sub

    ''' <summary>
    ''' Text is trimmed, and blank becomes NULL. Backslashes and single quotes are doubled, so
    ''' O'Brien becomes 'O''Brien'.
    ''' </summary>
    Private Function SqlStrCap(s As String) As String
        Dim t = (If(s, "")).Trim()
        If t.Length = 0 Then Return "NULL"
        Return "'" & t.Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    Private Function EspesorNoValidoCap(texto As String) As Boolean
        ' The result is True only for non-blank text that SqlDecCap cannot parse.
        Return Not String.IsNullOrWhiteSpace(texto) AndAlso SqlDecCap(texto) = "NULL"
    End Function

    Private Function SqlDecCap(texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return "NULL"
        Dim d As Decimal
        ' A comma is replaced by a dot before parsing, so "2,5" and "2.5" both give 2.5. "1.234,5"
        ' becomes "1.234.5", which fails and returns NULL.
        If Decimal.TryParse(texto.Trim().Replace(",", "."), NumberStyles.Any,
                            CultureInfo.InvariantCulture, d) Then
            Return d.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    ' Reselecciona en el grid la capacidad editada/guardada y carga su form.
    Private Sub SeleccionarCapacidadEnGrid(idCapacidad As Long)
        ' An id of 0 or less, or a grid without the id column, leaves the selection unchanged.
        If dgvCapacidades Is Nothing OrElse idCapacidad <= 0 OrElse
           Not dgvCapacidades.Columns.Contains("id_capacidad") Then Exit Sub
        ' Setting Selected and CurrentCell both raise SelectionChanged. The flag suppresses those
        ' events, and the form is loaded explicitly once the row is found.
        _capSyncEnCurso = True
        Try
            For Each fila As DataGridViewRow In dgvCapacidades.Rows
                If fila.IsNewRow Then Continue For
                Dim idFila As Long = 0
                ' A cell that does not parse gives 0, which never matches because idCapacidad is
                ' positive here.
                Long.TryParse(Convert.ToString(fila.Cells("id_capacidad").Value), idFila)
                If idFila = idCapacidad Then
                    fila.Selected = True
                    ' CurrentCell can only be set to a visible cell, so the first visible column
                    ' is used. Moving CurrentCell also moves CurrentRow, which Cancel reads.
                    For Each col As DataGridViewColumn In dgvCapacidades.Columns
                        If col.Visible Then
                            dgvCapacidades.CurrentCell = fila.Cells(col.Index)
                            Exit For
                        End If
                    Next
                    CargarCapacidadEnFormulario(fila)
                    Exit Sub
                End If
            Next
        Finally
            _capSyncEnCurso = False
        End Try
    End Sub

    ' Si tras una recarga el grid tiene una fila seleccionada la carga; si no,
    ' vacia el formulario para evitar una capacidad "huerfana" en pantalla.
    Private Sub SincronizarFormularioCapacidadTrasCarga()
        If dgvCapacidades Is Nothing Then Exit Sub
        If dgvCapacidades.CurrentRow IsNot Nothing AndAlso Not dgvCapacidades.CurrentRow.IsNewRow Then
            CargarCapacidadEnFormulario(dgvCapacidades.CurrentRow)
        Else
            LimpiarFormularioCapacidad()
        End If
    End Sub

End Class

' -------------------------------------------------------------
'  Dialogo auxiliar de seleccion con filtro (para lookups FK)
' -------------------------------------------------------------
Public Class HomologacionSelectorDlg
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' This is set only by Aceptar. It is a row of the dialog's filtered copy, not of the DataTable
    ''' passed to Cargar.
    ''' </summary>
    Public Property FilaSeleccionada As DataRow

    Private ReadOnly _tbFiltro As TextBox
    Private ReadOnly _dgv As DataGridView
    Private ReadOnly _btnOk As Button
    ''' <summary>
    ''' _dtFuente keeps the table as loaded, and _dtVista is rebuilt from it on each filter change
    ''' and bound to the grid.
    ''' </summary>
    Private _dtFuente As DataTable
    Private _dtVista As DataTable

    Public Sub New(titulo As String)
        Me.Text = titulo
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.StartPosition = FormStartPosition.CenterParent
        Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ClientSize = New Size(720, 440)

        ' The filter row is 30 pixels and the button row 40; the grid takes the remaining height.
        Dim tl As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(10)}
        tl.RowStyles.Add(New RowStyle(SizeType.Absolute, 30)) ' filtro
        tl.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) ' grid
        tl.RowStyles.Add(New RowStyle(SizeType.Absolute, 40)) ' botonera

        ' filtro
        Dim tlFiltro As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .Margin = New Padding(0)}
        tlFiltro.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 56))
        tlFiltro.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlFiltro.Controls.Add(New Label With {.Text = "Filtro", .Dock = DockStyle.Fill, .TextAlign = System.Drawing.ContentAlignment.MiddleLeft}, 0, 0)
        _tbFiltro = New TextBox With {.Dock = DockStyle.Fill}
        AddHandler _tbFiltro.TextChanged, AddressOf Filtrar
        ' Enter in the filter box accepts the current row. It does nothing when the filter leaves
        ' no rows.
        AddHandler _tbFiltro.KeyDown, Sub(s, ev)
            If ev.KeyCode = Keys.Enter Then
                ev.SuppressKeyPress = True
                If _dgv.Rows.Count > 0 Then
                    If _dgv.CurrentRow Is Nothing Then _dgv.Rows(0).Selected = True
                    Aceptar()
                End If
            End If
        End Sub
        tlFiltro.Controls.Add(_tbFiltro, 1, 0)

        ' grid
        _dgv = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False, .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
            .AutoGenerateColumns = True}
        ' A header double-click has RowIndex -1 and is ignored.
        AddHandler _dgv.CellDoubleClick, Sub(s, ev)
            If ev.RowIndex >= 0 Then Aceptar()
        End Sub
        AddHandler _dgv.SelectionChanged, AddressOf ActualizarOk

        ' botonera
        Dim fl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False}
        ' The button starts disabled and is enabled once a current row exists.
        _btnOk = New Button With {.Text = "Aceptar", .AutoSize = True, .Enabled = False}
        Dim btnCancel As New Button With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
        SolvirelUi.EstiloBotonPrimario(_btnOk, 40)
        SolvirelUi.EstiloBotonSecundario(btnCancel)
        AddHandler _btnOk.Click, Sub() Aceptar()
        fl.Controls.Add(btnCancel)
        fl.Controls.Add(_btnOk)

        tl.Controls.Add(tlFiltro, 0, 0)
        tl.Controls.Add(_dgv, 0, 1)
        tl.Controls.Add(fl, 0, 2)
        Me.Controls.Add(tl)

        ' Enter maps to Aceptar and Esc to Cancelar. Cancelar closes the dialog with
        ' DialogResult.Cancel, so Elegir returns Nothing.
        Me.AcceptButton = _btnOk
        Me.CancelButton = btnCancel
    End Sub

    ''' <summary>
    ''' Cargar must run before ShowDialog. It shows every row by using an empty filter.
    ''' </summary>
    Public Sub Cargar(dt As DataTable)
        _dtFuente = dt
        AplicarFiltro("")
        ActualizarOk()
    End Sub

    Public Shared Function Elegir(owner As System.Windows.Forms.IWin32Window, titulo As String, dt As DataTable, Optional forzarDialogo As Boolean = False) As DataRow
        ' An empty or Nothing table returns Nothing without opening the dialog.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        ' A single row is returned directly unless forzarDialogo asks for the dialog anyway.
        If Not forzarDialogo AndAlso dt.Rows.Count = 1 Then Return dt.Rows(0)
        Using dlg As New HomologacionSelectorDlg(titulo)
            dlg.Cargar(dt)
            If dlg.ShowDialog(owner) <> System.Windows.Forms.DialogResult.OK Then
                Return Nothing
            End If
            Return dlg.FilaSeleccionada
        End Using
    End Function

    Private Sub Filtrar(sender As Object, e As EventArgs)
        ' The filter text is trimmed, so whitespace alone shows every row.
        AplicarFiltro(If(_tbFiltro.Text, "").Trim())
    End Sub

    Private Sub AplicarFiltro(texto As String)
        If _dtFuente Is Nothing Then _dgv.DataSource = Nothing : Return
        If String.IsNullOrEmpty(texto) Then
            ' An empty filter copies the whole table. Otherwise Clone copies only the schema, and
            ' the matching rows are imported into it.
            _dtVista = _dtFuente.Copy()
        Else
            _dtVista = _dtFuente.Clone()
            ' Matching is a case-insensitive substring test over every column's text. For example,
            ' "gt" matches a row whose code is "GTAW", and hidden id_ columns count too.
            Dim f = texto.ToLowerInvariant()
            For Each fila As DataRow In _dtFuente.Rows
                Dim match As Boolean = False
                For Each c As DataColumn In _dtFuente.Columns
                    Dim v As String = Convert.ToString(fila(c), CultureInfo.InvariantCulture)
                    If v IsNot Nothing AndAlso v.ToLowerInvariant().Contains(f) Then match = True : Exit For
                Next
                If match Then _dtVista.ImportRow(fila)
            Next
        End If
        ' Binding again can regenerate the columns, so the id_ columns are hidden after each bind.
        _dgv.DataSource = _dtVista
        For Each col As DataGridViewColumn In _dgv.Columns
            If col.Name.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then col.Visible = False
        Next
        ActualizarOk()
    End Sub

    Private Sub ActualizarOk(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        _btnOk.Enabled = (_dgv IsNot Nothing AndAlso _dgv.CurrentRow IsNot Nothing AndAlso _dgv.CurrentRow.Index >= 0)
    End Sub

    Private Sub Aceptar()
        ' The bound DataRowView's row is preferred, with the same index in _dtVista as a fallback.
        ' Setting DialogResult to OK lets Elegir read FilaSeleccionada.
        If _dgv.CurrentRow Is Nothing OrElse _dtVista Is Nothing Then Exit Sub
        Dim i As Integer = _dgv.CurrentRow.Index
        If i >= 0 AndAlso i < _dtVista.Rows.Count Then
            Dim vista = TryCast(_dgv.CurrentRow.DataBoundItem, DataRowView)
            Me.FilaSeleccionada = If(vista IsNot Nothing, vista.Row, _dtVista.Rows(i))
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        End If
    End Sub
End Class
