' Builds and runs two panels of the "Mi actividad" area on this form: a task list and a per-day
' log of personal activity. Tasks come from MiActividadTareasConsultas into _tareasMiActividad,
' and that one list feeds the calendar's bold days, the grid rows and the summary label. Each grid
' row keeps its TareaItem in Tag, so cell colouring and the row actions read the item rather than
' the cell text. Concluding, reopening and deleting each call the query layer, show any error text
' it returns and otherwise reload everything. The log panel rebuilds the host area, loads one
' day's counters for the current employee through ActividadOperativaConsultas, and repaints a
' DataTable filtered by the selected group, with the group buttons highlighted to match that
' filter.
Imports System.Globalization

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ' ==============================================================
    ' Mi actividad - TAREAS (submódulo Tareas, db/mi_actividad_tareas_pre.sql)
    ' ==============================================================

    ''' <summary>
    ''' Barra superior del submódulo Tareas: cambia el ámbito (asignadas / creadas
    ''' por mí / todas) y permite incluir las concluidas recientes.
    ''' </summary>
    Private Function ConstruirBarraFiltrosTareas() As Control
        ' The panel fills its row and does not wrap, so the view selector, the check box and the
        ' summary stay on a single line.
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False,
                                             .BackColor = SolvirelUi.FondoClaro, .Padding = New Padding(0, 2, 0, 0)}
        pnl.Controls.Add(New Label With {.Text = "Ver:", .AutoSize = True, .Padding = New Padding(0, 6, 4, 0),
                                         .ForeColor = SolvirelUi.Azul})
        ' The position of each item matters: RecargarTareasMiActividad maps index 1 to Creadas,
        ' index 2 to Ambas and anything else to Asignadas, so reordering these items changes which
        ' query runs.
        _cboTareasVista = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 190,
                                             .Margin = New Padding(0, 2, 8, 0)}
        _cboTareasVista.Items.AddRange(New Object() {"Asignadas a mí", "Creadas por mí", "Todas las mías"})
        ' The initial index is set before the handler is attached, so building the bar does not
        ' trigger OnVistaTareasCambiada.
        _cboTareasVista.SelectedIndex = 0
        AddHandler _cboTareasVista.SelectedIndexChanged, AddressOf OnVistaTareasCambiada
        pnl.Controls.Add(_cboTareasVista)
        ' The 30 days in this label match the 30 that RecargarTareasMiActividad passes to
        ' CargarTareas; change both together.
        _chkTareasConcluidas = New CheckBox With {.Text = "Incluir concluidas (30 días)", .AutoSize = True,
                                                  .Margin = New Padding(0, 6, 12, 0), .ForeColor = SolvirelUi.Azul}
        AddHandler _chkTareasConcluidas.CheckedChanged, AddressOf OnConcluidasTareasCambiado
        pnl.Controls.Add(_chkTareasConcluidas)
        ' Two places write this label: ActualizarResumenTareas, and the branch of
        ' RecargarTareasMiActividad that runs when the tasks table is missing.
        _lblTareasResumen = New Label With {.AutoSize = True, .Padding = New Padding(0, 6, 0, 0),
                                            .ForeColor = SolvirelUi.TextoMuted}
        pnl.Controls.Add(_lblTareasResumen)
        Return pnl
    End Function

    ''' <summary>Fila inferior del submódulo Tareas con las acciones sobre la tarea seleccionada.</summary>
    Private Function ConstruirBarraAccionesTareas() As Control
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False,
                                             .BackColor = SolvirelUi.FondoClaro, .Padding = New Padding(0, 4, 0, 0)}
        pnl.Controls.Add(CrearBotonTareas("Nueva tarea…", AddressOf OnTareaNueva))
        pnl.Controls.Add(CrearBotonTareas("Editar…", AddressOf OnTareaEditar))
        pnl.Controls.Add(CrearBotonTareas("Marcar hecha", AddressOf OnTareaConcluir))
        pnl.Controls.Add(CrearBotonTareas("Reabrir", AddressOf OnTareaReabrir))
        pnl.Controls.Add(CrearBotonTareas("Eliminar", AddressOf OnTareaEliminar))
        ' A lambda is used here because RecargarTareasMiActividad takes no sender or event
        ' arguments.
        pnl.Controls.Add(CrearBotonTareas("Refrescar", Sub(s, e) RecargarTareasMiActividad()))
        Return pnl
    End Function

    ''' <summary>
    ''' Takes an ordinary EventHandler, whereas CrearBotonActividad wraps a parameterless Action.
    ''' </summary>
    Private Function CrearBotonTareas(texto As String, handler As EventHandler) As Button
        Dim btn As New Button With {.Text = texto, .AutoSize = True, .Height = 28,
                                    .Margin = New Padding(0, 0, 8, 0), .FlatStyle = FlatStyle.Flat,
                                    .BackColor = Color.White, .ForeColor = SolvirelUi.Azul,
                                    .Cursor = Cursors.Hand}
        btn.FlatAppearance.BorderColor = SolvirelUi.Azul
        btn.FlatAppearance.MouseOverBackColor = SolvirelUi.FondoHoverClaro
        AddHandler btn.Click, handler
        Return btn
    End Function

    ''' <summary>Columna de texto del grid de Tareas.</summary>
    Private Sub AgregarColumnaTareas(nombre As String, cabecera As String)
        _dgvTareas.Columns.Add(New DataGridViewTextBoxColumn With {.Name = nombre, .HeaderText = cabecera})
    End Sub

    ''' <summary>Entorno mínimo con el que soportamos las consultas de tareas.</summary>
    Private Function FuncionesMiActividad() As Funciones
        ' A new Funciones is built on every call from the invariant text of _asunto, _auth_id and
        ' _id_cliente, so those three fields must already be set before any task or log query
        ' runs.
        Return New Funciones(_asunto.ToString(Globalization.CultureInfo.InvariantCulture), _auth_id, _id_cliente)
    End Function

    ''' <summary>
    ''' Lee las tareas según la vista elegida (asignadas/creadas/todas) y el check de
    ''' concluidas recientes. Si la tabla no existe (BD sin migrar) lo avisa
    ''' y deja el submódulo vacío sin reventar.
    ''' </summary>
    Private Sub RecargarTareasMiActividad()
        ' The grid may not exist yet, or may have been disposed when the host area was rebuilt; in
        ' either case there is nothing to refresh.
        If _dgvTareas Is Nothing OrElse _dgvTareas.IsDisposed Then Exit Sub
        Dim fn = FuncionesMiActividad()
        ' When the table is missing, the list is set to an empty list rather than Nothing and the
        ' rows are cleared directly. The method then returns before the calendar and grid refresh
        ' steps further down.
        If Not MiActividadTareasConsultas.TablaTareasDisponible(fn) Then
            _tareasMiActividad = New List(Of MiActividadTareasConsultas.TareaItem)
            If _lblTareasResumen IsNot Nothing Then
                _lblTareasResumen.Text = "Tareas no instaladas en esta base de datos (db/mi_actividad_tareas_pre.sql)."
            End If
            _dgvTareas.Rows.Clear()
            Exit Sub
        End If
        ' Asignadas is the default. It also covers a missing combo box and an index of 0 or -1.
        Dim vista = MiActividadTareasConsultas.VistaTareas.Asignadas
        If _cboTareasVista IsNot Nothing Then
            Select Case _cboTareasVista.SelectedIndex
                Case 1
                    vista = MiActividadTareasConsultas.VistaTareas.Creadas
                Case 2
                    vista = MiActividadTareasConsultas.VistaTareas.Ambas
            End Select
        End If
        ' The Finally block always restores the cursor. On an exception the list is replaced with
        ' an empty one, so the grid is cleared instead of keeping stale rows.
        Try
            Me.Cursor = Cursors.WaitCursor
            ' The boolean is true only when the check box exists and is ticked. The 30 is the
            ' window for recently concluded tasks.
            _tareasMiActividad = MiActividadTareasConsultas.CargarTareas(fn, _asunto, _auth_id, vista,
                _chkTareasConcluidas IsNot Nothing AndAlso _chkTareasConcluidas.Checked, 30)
        Catch ex As Exception
            _tareasMiActividad = New List(Of MiActividadTareasConsultas.TareaItem)
            MessageBox.Show(Me, "No se pudieron leer las tareas: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        ' The calendar and the grid both read the list that was just loaded.
        MarcarDiasConTareasEnCalendario()
        RefrescarGridTareas()
    End Sub

    ''' <summary>Resalta en el calendario los días que tienen tareas pendientes.</summary>
    Private Sub MarcarDiasConTareasEnCalendario()
        If _calTareas Is Nothing OrElse _calTareas.IsDisposed Then Exit Sub
        ' Only the date keys are used; the counts are ignored. All bold dates are removed first so
        ' that days with no pending tasks lose their bold, and UpdateBoldedDates makes the
        ' calendar repaint.
        Dim porFecha = MiActividadTareasConsultas.ContarPendientesPorFecha(_tareasMiActividad)
        _calTareas.RemoveAllBoldedDates()
        For Each kv In porFecha
            _calTareas.AddBoldedDate(kv.Key)
        Next
        _calTareas.UpdateBoldedDates()
    End Sub

    ''' <summary>
    ''' The chosen day is stored with its time stripped. If the show-all box is ticked, this code
    ''' only unticks it; otherwise it refreshes the grid directly.
    ''' </summary>
    Private Sub OnTareasDiaSeleccionado(sender As Object, e As DateRangeEventArgs)
        _diaTareasSeleccionado = e.Start.Date
        If _chkTareasTodas IsNot Nothing AndAlso _chkTareasTodas.Checked Then
            _chkTareasTodas.Checked = False
        Else
            RefrescarGridTareas()
        End If
    End Sub

    Private Sub RefrescarGridTareas()
        If _dgvTareas Is Nothing OrElse _dgvTareas.IsDisposed Then Exit Sub
        Dim todas = If(_tareasMiActividad, New List(Of MiActividadTareasConsultas.TareaItem))
        ' A missing show-all box counts as "show all". Filtering by day therefore needs the box to
        ' exist, to be unticked and a day to be selected. Example: with a day selected, a task due
        ' that day at 10:00 is shown, while an undated task or one due the next day is skipped.
        Dim verTodas = _chkTareasTodas Is Nothing OrElse _chkTareasTodas.Checked
        Dim visibles As New List(Of MiActividadTareasConsultas.TareaItem)
        For Each t In todas
            If Not verTodas AndAlso _diaTareasSeleccionado.HasValue Then
                If Not t.FechaPrevista.HasValue OrElse t.FechaPrevista.Value.Date <> _diaTareasSeleccionado.Value.Date Then Continue For
            End If
            visibles.Add(t)
        Next
        _dgvTareas.Rows.Clear()
        For Each t In visibles
            ' Dates are formatted as dd/MM/yyyy with the invariant culture; tasks without a date
            ' show "sin fecha".
            Dim fechaTxt = If(t.FechaPrevista.HasValue, t.FechaPrevista.Value.ToString("dd/MM/yyyy",
                                Globalization.CultureInfo.InvariantCulture), "sin fecha")
            ' The values must follow the order of the grid columns: status mark, date, priority
            ' label, reference, text, assignee, id.
            Dim ri = _dgvTareas.Rows.Add(MarcaEstadoTarea(t), fechaTxt,
                                         MiActividadTareasConsultas.EtiquetaPrioridad(t.Prioridad),
                                         t.Referencia, t.Texto, t.NombreAsignado,
                                         t.Id.ToString(Globalization.CultureInfo.InvariantCulture))
            ' The stored item is what OnTareasCellFormatting and TareaSeleccionada read later.
            _dgvTareas.Rows(ri).Tag = t
        Next
        AjustarColumnasATexto(_dgvTareas, 340)
        ' The summary counts the full loaded list, not only the rows shown for the selected day.
        ActualizarResumenTareas(todas, visibles.Count, verTodas)
    End Sub

    ''' <summary>
    ''' A concluded task shows "OK" even if it is flagged as overdue. A pending overdue task shows
    ''' "!", and any other pending task shows an empty mark.
    ''' </summary>
    Private Shared Function MarcaEstadoTarea(t As MiActividadTareasConsultas.TareaItem) As String
        If Not t.Pendiente Then Return "OK"
        If t.Vencida Then Return "!"
        Return ""
    End Function

    Private Sub ActualizarResumenTareas(todas As List(Of MiActividadTareasConsultas.TareaItem),
                                        visibles As Integer, verTodas As Boolean)
        If _lblTareasResumen Is Nothing Then Exit Sub
        ' Only pending tasks are counted, and the overdue and undated counts are taken from within
        ' them. Example: 5 pending with 2 overdue gives "5 pendiente(s) · 2 vencida(s)". When
        ' filtering by day, the day and the visible count in parentheses are appended.
        Dim pendientes = 0, vencidas = 0, sinFecha = 0
        For Each t In todas
            If t.Pendiente Then
                pendientes += 1
                If t.Vencida Then vencidas += 1
                If t.SinFecha Then sinFecha += 1
            End If
        Next
        Dim txt = pendientes.ToString(Globalization.CultureInfo.InvariantCulture) & " pendiente(s)"
        If vencidas > 0 Then txt &= " · " & vencidas.ToString(Globalization.CultureInfo.InvariantCulture) & " vencida(s)"
        If sinFecha > 0 Then txt &= " · " & sinFecha.ToString(Globalization.CultureInfo.InvariantCulture) & " sin fecha"
        If Not verTodas AndAlso _diaTareasSeleccionado.HasValue Then
            txt &= " · mostrando el " & _diaTareasSeleccionado.Value.ToString("dd/MM/yyyy",
                   Globalization.CultureInfo.InvariantCulture) & " (" & visibles.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End If
        _lblTareasResumen.Text = txt
    End Sub

    ''' <summary>
    ''' The bold font is created once, on the first urgent cell, and then shared by every later
    ''' formatting call so that no new Font is built per cell.
    ''' </summary>
    Private _fuenteTareasNegrita As Font

    ''' <summary>Colorea las tareas vencidas/hechas/urgentes.</summary>
    Private Sub OnTareasCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Formatting events also arrive for the header, where the row index is -1; those are
        ' ignored.
        If e.RowIndex < 0 OrElse e.RowIndex >= _dgvTareas.Rows.Count Then Exit Sub
        Dim item = TryCast(_dgvTareas.Rows(e.RowIndex).Tag, MiActividadTareasConsultas.TareaItem)
        If item Is Nothing Then Exit Sub
        ' The checks are made in order: concluded (muted), then overdue (red), then priority 1
        ' (bold). An overdue priority-1 task is therefore shown red, not bold.
        If Not item.Pendiente Then
            e.CellStyle.ForeColor = SolvirelUi.TextoMuted
        ElseIf item.Vencida Then
            e.CellStyle.ForeColor = SolvirelUi.Rojo
        ElseIf item.Prioridad = 1 Then
            If _fuenteTareasNegrita Is Nothing Then _fuenteTareasNegrita = New Font(_dgvTareas.Font, FontStyle.Bold)
            e.CellStyle.Font = _fuenteTareasNegrita
        End If
    End Sub

    Private Function TareaSeleccionada() As MiActividadTareasConsultas.TareaItem
        ' Returns Nothing when there is no current row or its Tag is not a task, and every action
        ' treats that as "do nothing".
        If _dgvTareas Is Nothing OrElse _dgvTareas.CurrentRow Is Nothing Then Return Nothing
        Return TryCast(_dgvTareas.CurrentRow.Tag, MiActividadTareasConsultas.TareaItem)
    End Function

    Private Sub OnTareaEditarDobleClic(sender As Object, e As DataGridViewCellEventArgs)
        ' A double-click on the header row has index -1 and does not open the editor.
        If e.RowIndex >= 0 Then OnTareaEditar(sender, EventArgs.Empty)
    End Sub

    Private Sub OnTareaConcluir(sender As Object, e As EventArgs)
        Dim t = TareaSeleccionada()
        ' Only pending tasks can be concluded. ConcluirTarea returns error text, and an empty
        ' string means it succeeded.
        If t Is Nothing OrElse Not t.Pendiente Then Exit Sub
        Dim err = MiActividadTareasConsultas.ConcluirTarea(FuncionesMiActividad(), _auth_id, t.Id)
        If err <> "" Then
            MessageBox.Show(Me, "No se pudo cerrar la tarea: " & err, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        RecargarTareasMiActividad()
    End Sub

    Private Sub OnTareaReabrir(sender As Object, e As EventArgs)
        Dim t = TareaSeleccionada()
        ' Only tasks that are no longer pending can be reopened. Note that this call does not pass
        ' _auth_id, unlike the conclude and delete calls.
        If t Is Nothing OrElse t.Pendiente Then Exit Sub
        Dim err = MiActividadTareasConsultas.ReabrirTarea(FuncionesMiActividad(), t.Id)
        If err <> "" Then
            MessageBox.Show(Me, "No se pudo reabrir la tarea: " & err, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        RecargarTareasMiActividad()
    End Sub

    Private Sub OnTareaEliminar(sender As Object, e As EventArgs)
        Dim t = TareaSeleccionada()
        If t Is Nothing Then Exit Sub
        ' Any answer other than Yes cancels the deletion.
        If MessageBox.Show(Me, "¿Eliminar la tarea seleccionada?", Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Dim err = MiActividadTareasConsultas.EliminarTarea(FuncionesMiActividad(), _auth_id, t.Id)
        If err <> "" Then
            MessageBox.Show(Me, "No se pudo eliminar la tarea: " & err, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        RecargarTareasMiActividad()
    End Sub


    ' ==============================================================
    ' Mi actividad - LOG (submódulo Actividad personal, db/mi_actividad_pre.sql)
    ' ==============================================================

    Private Sub MostrarPanelMiActividadLog()
        If _hostSubmenu Is Nothing Then Exit Sub
        ' An asunto is required: anything that is not numeric or not greater than zero shows a
        ' notice and leaves the current panel unchanged.
        If Not IsNumeric(_asunto) OrElse _asunto <= 0 Then
            MessageBox.Show(Me, "Seleccione un asunto antes de abrir su actividad.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' The module marker is set and the drill-down state (level, key and group filter) is reset
        ' to the unfiltered summary before the panel is built.
        _moduloActual = "mi_log"
        If _lblModuloActivo IsNot Nothing Then _lblModuloActivo.Text = "Mi actividad · Actividad personal"
        AsegurarAtajosHome()
        _nivelActividad = 0
        _claveActividad = ""
        _grupoActividadFiltro = ""
        ' Layout is suspended while the previous controls are removed and the new ones are added,
        ' and it is resumed once everything is in place.
        _hostSubmenu.SuspendLayout()
        Funciones.LimpiarYLiberarControles(_hostSubmenu)
        ' The four rows hold the day bar, the group bar and the path bar at fixed heights, and the
        ' grid takes the remaining space.
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4,
                                              .BackColor = SolvirelUi.FondoClaro, .Padding = New Padding(8, 6, 8, 6)}
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 36.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        tlp.Controls.Add(ConstruirBarraDiaActividad(), 0, 0)
        tlp.Controls.Add(ConstruirBarraGruposActividad(), 0, 1)
        tlp.Controls.Add(ConstruirBarraRutaActividad(), 0, 2)
        ' AutoGenerateColumns is left on because PintarResumenActividad binds a DataTable and then
        ' looks up the generated columns by their table column names.
        _dgvActividad = New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                               .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
                                               .MultiSelect = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                               .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells,
                                               .BackgroundColor = Color.White, .AllowUserToResizeRows = False,
                                               .AutoGenerateColumns = True}
        ' Double-clicks go to OnActividadCellClick, which is the way into the detail view.
        AddHandler _dgvActividad.CellDoubleClick, AddressOf OnActividadCellClick
        AddHandler _dgvActividad.CellFormatting, AddressOf OnActividadCellFormatting
        AddHandler _dgvActividad.CellMouseUp, AddressOf OnActividadCellMouseUp
        DataGridViewMenuCopiar.Adjuntar(_dgvActividad)
        tlp.Controls.Add(_dgvActividad, 0, 3)
        _hostSubmenu.Controls.Add(tlp)
        _hostSubmenu.ResumeLayout(True)
        ' The load runs last because RecargarActividadPersonal exits while _dgvActividad is
        ' Nothing.
        RecargarActividadPersonal()
    End Sub

    Private Function ConstruirBarraDiaActividad() As Control
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .BackColor = SolvirelUi.FondoClaro}
        pnl.Controls.Add(New Label With {.Text = "Día:", .AutoSize = True, .Padding = New Padding(0, 6, 4, 0), .ForeColor = SolvirelUi.Azul})
        ' The arrow buttons move the picker by one day; the picker's ValueChanged handler then
        ' reacts to the new date.
        pnl.Controls.Add(CrearBotonActividad("‹", Sub() DesplazarDiaActividad(-1), 30))
        _dtpActividadDia = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110,
                                                    .Margin = New Padding(4, 2, 4, 0), .Value = Date.Today}
        AddHandler _dtpActividadDia.ValueChanged, AddressOf OnDiaActividadCambiado
        pnl.Controls.Add(_dtpActividadDia)
        pnl.Controls.Add(CrearBotonActividad("›", Sub() DesplazarDiaActividad(1), 30))
        ' If the picker already shows today, setting it to today is not a change, so ValueChanged
        ' does not fire.
        pnl.Controls.Add(CrearBotonActividad("Hoy", Sub() _dtpActividadDia.Value = Date.Today, 52))
        pnl.Controls.Add(CrearBotonActividad("Refrescar", Sub() RecargarActividadPersonal(), 80))
        _lblActividadResumen = New Label With {.AutoSize = True, .Padding = New Padding(10, 7, 0, 0), .ForeColor = SolvirelUi.TextoMuted}
        pnl.Controls.Add(_lblActividadResumen)
        Return pnl
    End Function

    Private Function ConstruirBarraGruposActividad() As Control
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .BackColor = SolvirelUi.FondoClaro}
        _botonesGrupoActividad = New List(Of Button)
        AgregarBotonGrupoActividad(pnl, "", "Todo")
        AgregarBotonGrupoActividad(pnl, "ALCANCES", "Alcances")
        AgregarBotonGrupoActividad(pnl, "REMESAS", "Remesas")
        AgregarBotonGrupoActividad(pnl, "INFORMES", "Informes")
        AgregarBotonGrupoActividad(pnl, "LORNEREL", "Informes LorneRel")
        Return pnl
    End Function

    Private Sub AgregarBotonGrupoActividad(pnl As FlowLayoutPanel, grupo As String, texto As String)
        Dim g = grupo
        Dim btn = CrearBotonActividad(texto, Sub() SeleccionarGrupoActividad(g), 0)
        btn.Tag = g
        _botonesGrupoActividad.Add(btn)
        pnl.Controls.Add(btn)
    End Sub

    Private Function ConstruirBarraRutaActividad() As Control
        Dim pnl As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False, .BackColor = SolvirelUi.FondoClaro}
        _btnActividadVolver = CrearBotonActividad("‹ Volver", Sub() RetrocederNivelActividad(), 76)
        _btnActividadVolver.Visible = False
        pnl.Controls.Add(_btnActividadVolver)
        _lblActividadRuta = New Label With {.AutoSize = True, .Padding = New Padding(6, 5, 0, 0), .ForeColor = SolvirelUi.Azul}
        pnl.Controls.Add(_lblActividadRuta)
        Return pnl
    End Function

    Private Function CrearBotonActividad(texto As String, accion As System.Action, ancho As Integer) As Button
        Dim a = accion
        ' A width of zero or less means the button sizes itself; the group buttons pass 0, while
        ' the arrow buttons use a fixed 30.
        Dim btn As New Button With {.Text = texto, .Height = 26, .AutoSize = (ancho <= 0),
                                    .Margin = New Padding(0, 2, 6, 0), .FlatStyle = FlatStyle.Flat,
                                    .BackColor = Color.White, .ForeColor = SolvirelUi.Azul,
                                    .Cursor = Cursors.Hand}
        If ancho > 0 Then btn.Width = ancho
        btn.FlatAppearance.BorderColor = SolvirelUi.Azul
        btn.FlatAppearance.MouseOverBackColor = SolvirelUi.FondoHoverClaro
        AddHandler btn.Click, Sub(sender, e) a()
        Return btn
    End Function

    Private Sub DesplazarDiaActividad(dias As Integer)
        ' The time part is dropped before adding days, so -1 lands on the previous calendar day.
        If _dtpActividadDia IsNot Nothing Then _dtpActividadDia.Value = _dtpActividadDia.Value.Date.AddDays(dias)
    End Sub

    Private Sub SeleccionarGrupoActividad(grupo As String)
        ' Nothing is treated as an empty string, which means all groups. Changing the group always
        ' returns the view to the summary level.
        _grupoActividadFiltro = If(grupo, "")
        VolverNivelResumenActividad()
    End Sub

    Private Sub VolverNivelResumenActividad()
        _nivelActividad = 0
        _claveActividad = ""
        _tituloNivelActividad = ""
        RecargarActividadPersonal()
    End Sub

    Private Sub RetrocederNivelActividad()
        ' From level 2 or deeper, Back reopens the detail for the saved key and title. From lower
        ' levels it returns to the summary.
        If _nivelActividad >= 2 Then
            MostrarDetalleActividad(_claveActividad, _tituloNivelActividad)
        Else
            VolverNivelResumenActividad()
        End If
    End Sub

    Private Sub RecargarActividadPersonal()
        If _dgvActividad Is Nothing OrElse _dgvActividad.IsDisposed Then Exit Sub
        ' If the picker is missing, the day defaults to today.
        Dim dia = If(_dtpActividadDia Is Nothing, Date.Today, _dtpActividadDia.Value.Date)
        Try
            Me.Cursor = Cursors.WaitCursor
            ' Desde and Hasta are both set to the same day, which limits the query to one day for
            ' the current employee. If res.Leido is false, its counters are still kept and a
            ' warning is shown.
            Dim res = ActividadOperativaConsultas.CargarActividad(FuncionesMiActividad(), FiltroActividadPersonal(dia))
            _resumenActividad = res.Contadores
            If Not res.Leido Then
                MessageBox.Show(Me, "No se pudo leer la actividad del día.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Catch ex As Exception
            ' On an exception the counters are emptied, but the summary is still painted below so
            ' the grid shows no stale data.
            _resumenActividad = New List(Of ActividadOperativaConsultas.ContadorActividad)
            MessageBox.Show(Me, "No se pudo leer la actividad del día: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        PintarResumenActividad(dia)
    End Sub

    Private Function FiltroActividadPersonal(dia As Date) As ActividadOperativaConsultas.FiltroActividad
        Return New ActividadOperativaConsultas.FiltroActividad With {.IdAsunto = _asunto, .Desde = dia, .Hasta = dia, .CodEmpleado = _auth_id}
    End Function

    Private Sub PintarResumenActividad(dia As Date)
        ' A Nothing counter list is treated as an empty one.
        Dim lista = If(_resumenActividad, New List(Of ActividadOperativaConsultas.ContadorActividad))
        Dim dt As New DataTable("resumen")
        dt.Columns.Add("grupo", GetType(String))
        dt.Columns.Add("concepto", GetType(String))
        dt.Columns.Add("n", GetType(Integer))
        dt.Columns.Add("clave", GetType(String))
        Dim total = 0
        For Each it In lista
            ' An empty filter keeps every counter, and the group comparison ignores case. The
            ' total adds only the rows kept. Example: with the filter REMESAS and counters Remesas
            ' 3 and Informes 2, one row is kept and the total is 3.
            If _grupoActividadFiltro = "" OrElse String.Equals(it.Grupo, _grupoActividadFiltro, StringComparison.OrdinalIgnoreCase) Then
                dt.Rows.Add(ActividadOperativaConsultas.EtiquetaGrupo(it.Grupo), it.Concepto, it.Valor, it.Clave)
                total += it.Valor
            End If
        Next
        ' Repainting the summary always sets the level back to 0.
        _nivelActividad = 0
        ' DataSource is cleared and the columns are removed before binding again, so columns from
        ' an earlier view do not remain alongside the new ones.
        _dgvActividad.DataSource = Nothing
        _dgvActividad.Columns.Clear()
        _dgvActividad.DataSource = dt
        ' The key column stays in the row data but is hidden from the user.
        If _dgvActividad.Columns.Contains("clave") Then _dgvActividad.Columns("clave").Visible = False
        If _dgvActividad.Columns.Contains("grupo") Then _dgvActividad.Columns("grupo").HeaderText = "Grupo"
        If _dgvActividad.Columns.Contains("concepto") Then _dgvActividad.Columns("concepto").HeaderText = "Concepto"
        If _dgvActividad.Columns.Contains("n") Then
            _dgvActividad.Columns("n").HeaderText = "Nº"
            _dgvActividad.Columns("n").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        AjustarColumnasATexto(_dgvActividad, 340)
        If _btnActividadVolver IsNot Nothing Then _btnActividadVolver.Visible = False
        If _lblActividadRuta IsNot Nothing Then _lblActividadRuta.Text = "Doble clic en una línea con datos para ver el detalle."
        If _lblActividadResumen IsNot Nothing Then
            ' This label uses the current culture for the weekday and month names, while task
            ' dates use a fixed invariant format.
            _lblActividadResumen.Text = dia.ToString("dddd d 'de' MMMM", Globalization.CultureInfo.CurrentCulture) &
                " · " & total.ToString(Globalization.CultureInfo.CurrentCulture) & " movimientos"
        End If
        ResaltarBotonesGrupoActividad()
    End Sub

    Private Sub ResaltarBotonesGrupoActividad()
        If _botonesGrupoActividad Is Nothing Then Exit Sub
        For Each btn In _botonesGrupoActividad
            Dim activo = String.Equals(Convert.ToString(btn.Tag, Globalization.CultureInfo.InvariantCulture), _grupoActividadFiltro, StringComparison.OrdinalIgnoreCase)
            btn.BackColor = If(activo, SolvirelUi.FondoHoverClaro, Color.White)
            btn.Font = New Font(btn.Font, If(activo, FontStyle.Bold, FontStyle.Regular))
        Next
    End Sub

End Class
