''' <summary>
''' Runs a Windows Forms screen for managing the supports of one asunto. The user chooses a line in
''' one search box, or types a support name in a second search box that narrows the lines to those
''' holding that support. Choosing a line rebuilds the spool, support and union button lists, the
''' grid of support-union links and the summary label. Choosing a support loads its piece breakdown
''' into a grid and its consolidated production dates onto one button per milestone. Handlers share
''' state through fields: the line filter, the spool filter, the selected support and a pending
''' support-name navigation, each -1 or empty when unset. List buttons carry their id in
''' AccessibleName and their marked state in AccessibleDescription as 1 or 0, and all reads and
''' writes go through Funciones, SoporteAsignacion and SoporteProduccion.
''' </summary>
Public Class Gestion_Soportes

    ''' <summary>
    ''' Pairs a line id with its code as read by IsometricosConSoporte.
    ''' Seleccionar_isometrico_en_buscador turns the pair back into the "(id) code" text of the line
    ''' search box.
    ''' </summary>
    Private Structure IsoBuscador
        Dim idIso As Integer
        Dim codIso As String
    End Structure

    ''' <summary>
    ''' These three values are set by the second constructor, and every Funciones and
    ''' Funciones_crear_tlp instance in the form is built from them. They must be set before the
    ''' form loads, because Load queries the asunto text straight away.
    ''' </summary>
    Public _id_cliente, _auth_id As String
    ''' <summary>
    ''' An integer because it is concatenated into every asunto filter, formatted with the invariant
    ''' culture in most queries.
    ''' </summary>
    Public _asunto As Integer
    Public _permisos, _permisos_cptcn As ArrayList

    Public formllamador As Form

    ''' <summary>
    ''' The line whose data fills the panels, or -1 when no line is chosen. On_isometrico_cambiado
    ''' compares it with the id read from the search box, so that a repeated Enter or Leave on the
    ''' same line does not rebuild everything.
    ''' </summary>
    Private id_isometrico_filtro As Integer = -1
    ''' <summary>
    ''' The spool that narrows the union list and the union count in the summary. -1 shows every
    ''' union of the line. Any change of line resets it, as do the "all" and "none" buttons.
    ''' </summary>
    Private id_tramo_filtro As Integer = -1
    ''' <summary>
    ''' The support whose pieces and dates are shown. Every action that writes to a support checks
    ''' that it is above 0 first, and Limpiar_detalle_soporte sets it back to -1.
    ''' </summary>
    Private id_soporte_sel As Integer = -1
    Private asunto_txt As String = ""

    ''' <summary>
    ''' Holds the suggestions in the same order as the items of lbx_sugerencias, so that the list's
    ''' SelectedIndex can be used as an index into this list.
    ''' </summary>
    Private sugerencias_actuales As New List(Of SoporteAsignacion.SugerenciaUnion)
    ''' <summary>
    ''' Created at run time in Configurar_panel_produccion. Its date, without the time, is the date
    ''' written when a milestone button is clicked.
    ''' </summary>
    Private dtp_produccion As DateTimePicker
    ''' <summary>
    ''' Pending navigation set by the support search. Aplicar_navegacion_por_soporte_pendiente
    ''' consumes it and always clears it in its Finally block, together with the spool below.
    ''' </summary>
    Private nombre_soporte_navegacion As String = ""
    Private id_tramo_navegacion As Integer = -1
    ''' <summary>
    ''' While navigation rebuilds and clears the search boxes, this flag makes
    ''' On_soporte_buscador_confirmado return at once, so the events of those controls cannot start
    ''' a second navigation.
    ''' </summary>
    Private _aplicandoNavegacionSoporte As Boolean = False
    ''' <summary>
    ''' The support name last acted on, compared without regard to case. It stops Enter and the two
    ''' Leave handlers from processing the same choice more than once, and it is cleared when the
    ''' navigation ends or the line is cleared.
    ''' </summary>
    Private _ultimoNombreSoporteConfirmado As String = ""

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    ''' <summary>
    ''' The asunto arrives as text and is converted with CInt, which throws for text that is not
    ''' numeric. The other two values are kept as they are.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _asunto = CInt(asunto)
        _auth_id = auth_id
        _id_cliente = id_cliente

    End Sub

    ''' <summary>
    ''' Runs the given action when Enter is pressed in the box. SuppressKeyPress keeps the key from
    ''' reaching the box as a keystroke. Each call adds another handler, so registering the same box
    ''' twice runs the action twice per Enter.
    ''' </summary>
    Public Sub RegistrarTextBox(tb As TextBox, accion As Action(Of Object, EventArgs))
        AddHandler tb.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                   If e.KeyCode = Keys.Enter Then
                                       e.SuppressKeyPress = True
                                       accion.Invoke(sender, e)
                                   End If
                               End Sub
    End Sub

    ''' <summary>
    ''' Builds both search boxes before the grids and the production panel. It ends with
    ''' Limpiar_paneles and Actualizar_resumen, which show empty panels and the prompt to choose a
    ''' line, because no line is selected yet.
    ''' </summary>
    Private Sub Gestion_Soportes_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        WindowState = FormWindowState.Maximized
        ' The window title shows the asunto text read here. If Consulta_string returns nothing,
        ' the title ends after "Asunto".
        asunto_txt = funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Text = "Gestión Soportes — Asunto " & asunto_txt

        Configurar_buscador_linea()
        Configurar_buscador_soportes()
        ' The action buttons are wired here, once per load. The list buttons are rebuilt and
        ' rewired on every refresh instead.
        AddHandler bt_guardar_despiece.Click, AddressOf Guardar_despiece
        AddHandler bt_añadir_pieza.Click, AddressOf Añadir_pieza
        AddHandler bt_eliminar_pieza.Click, AddressOf Eliminar_pieza

        AddHandler bt_asignar_union.Click, AddressOf Asignar_union_click
        AddHandler bt_quitar_union.Click, AddressOf Quitar_union_click
        AddHandler bt_auto_casar.Click, AddressOf Auto_casar_click
        AddHandler bt_sugerencias.Click, AddressOf Sugerencias_click
        AddHandler lbx_sugerencias.DoubleClick, AddressOf Sugerencia_doble_click

        Configurar_grid_despiece()
        Configurar_grid_casadas()
        Configurar_panel_produccion()
        Limpiar_paneles()
        Actualizar_resumen()

    End Sub

    ''' <summary>
    ''' The column Names are the keys used by the cell lookups in Obtener_piezas_objetivo,
    ''' Colorear_filas_despiece, Eliminar_pieza and Guardar_despiece. The DataPropertyNames match
    ''' both the despiece query in Cargar_detalle_soporte and the table that Añadir_pieza builds.
    ''' </summary>
    Private Sub Configurar_grid_despiece()

        dgv_despiece.AutoGenerateColumns = False
        dgv_despiece.Columns.Clear()
        dgv_despiece.AllowUserToAddRows = False
        dgv_despiece.RowHeadersVisible = False
        ' Multiple full-row selection lets a date or removal in Guardar_fecha_soporte act on
        ' several pieces at once.
        dgv_despiece.MultiSelect = True
        dgv_despiece.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        ' The hidden id is 0 for rows not yet saved, which is how saving and date recording tell
        ' new rows from stored ones.
        Dim col_id As New DataGridViewTextBoxColumn With {.Name = "id_despiece", .DataPropertyName = "id_despiece", .Visible = False}
        Dim col_pieza As New DataGridViewTextBoxColumn With {.Name = "pieza", .DataPropertyName = "pieza", .HeaderText = "Pieza", .FillWeight = 200}
        Dim col_peso As New DataGridViewTextBoxColumn With {.Name = "peso", .DataPropertyName = "peso", .HeaderText = "Peso (kg)", .FillWeight = 60}
        col_peso.DefaultCellStyle = New DataGridViewCellStyle() With {.Format = "N2"}
        Dim col_merma As New DataGridViewTextBoxColumn With {.Name = "merma", .DataPropertyName = "merma", .HeaderText = "Merma", .FillWeight = 50}
        col_merma.DefaultCellStyle = New DataGridViewCellStyle() With {.Format = "N2"}
        ' The combo offers only these two values. On save, Guardar_despiece turns anything other
        ' than SECUNDARIO into PRIMARIO.
        Dim col_rele As New DataGridViewComboBoxColumn With {.Name = "relevancia", .DataPropertyName = "relevancia", .HeaderText = "Relevancia", .FillWeight = 80, .FlatStyle = FlatStyle.Flat}
        col_rele.Items.AddRange("PRIMARIO", "SECUNDARIO")

        dgv_despiece.Columns.AddRange(col_id, col_pieza, col_peso, col_merma, col_rele)
        dgv_despiece.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

    End Sub

    ''' <summary>
    ''' Read-only view of the support-union links of the current line. The two id columns are bound
    ''' but hidden.
    ''' </summary>
    Private Sub Configurar_grid_casadas()

        dgv_casadas.AutoGenerateColumns = False
        dgv_casadas.Columns.Clear()

        Dim col_sop As New DataGridViewTextBoxColumn With {.Name = "soporte", .DataPropertyName = "soporte", .HeaderText = "Soporte", .FillWeight = 120}
        Dim col_uni As New DataGridViewTextBoxColumn With {.Name = "cod_union", .DataPropertyName = "cod_union", .HeaderText = "Unión", .FillWeight = 120}
        Dim col_id_sop As New DataGridViewTextBoxColumn With {.Name = "id_soporte", .DataPropertyName = "id_soporte", .Visible = False}
        Dim col_id_uni As New DataGridViewTextBoxColumn With {.Name = "id_union", .DataPropertyName = "id_union", .Visible = False}

        dgv_casadas.Columns.AddRange(col_sop, col_uni, col_id_sop, col_id_uni)
        dgv_casadas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill

    End Sub

    ''' <summary>
    ''' Lays out one column for the date picker plus one per live milestone, all with equal
    ''' percentages. With 3 milestones there are 4 columns at 25% each. With none, Math.Max still
    ''' gives 2 columns at 50%, and the second stays empty. Each milestone gets a group box holding
    ''' a single button.
    ''' </summary>
    Private Sub Configurar_panel_produccion()
        tlp_produccion.Controls.Clear()
        tlp_produccion.ColumnStyles.Clear()
        tlp_produccion.RowStyles.Clear()
        tlp_produccion.Margin = New Padding(0)
        tlp_produccion.Padding = New Padding(0)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The milestones come in their table order, and that order decides the column each one
        ' lands in, starting at column 1.
        Dim dt_hitos As DataTable = funciones.Consulta_datatable("SELECT id_soporte_fechas, cod_soporte_fechas FROM DodoM_soportes_fechas WHERE f_eliminar IS NULL ORDER BY orden_tabla")
        Dim n_hitos As Integer = dt_hitos.Rows.Count

        Dim n_columnas As Integer = 1 + Math.Max(n_hitos, 1)

        tlp_produccion.ColumnCount = n_columnas
        tlp_produccion.RowCount = 1
        tlp_produccion.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        For c As Integer = 0 To n_columnas - 1
            tlp_produccion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CSng(100 / n_columnas)))
        Next

        ' The returned control is used as the DateTimePicker whose date every milestone button
        ' records.
        dtp_produccion = funciones.crear_cuadro_herramienta(3, "dtp_produccion", "", "", 1)
        dtp_produccion.Dock = DockStyle.Fill
        dtp_produccion.Format = DateTimePickerFormat.Short
        dtp_produccion.Margin = New Padding(1)
        tlp_produccion.Controls.Add(dtp_produccion, 0, 0)

        Dim col_nueva As Integer = 1

        For Each hito As DataRow In dt_hitos.Rows
            Dim id_soporte_fecha As Integer = Convert.ToInt32(hito("id_soporte_fechas"), Globalization.CultureInfo.InvariantCulture)
            Dim cod_etapa As String = Convert.ToString(hito("cod_soporte_fechas"))

            ' The milestone id forms the group box name suffix that
            ' Vaciar_botones_fechas_produccion looks for. Pintar_fechas_consolidadas also matches
            ' the group box Tag against milestone ids.
            Dim gb_etapa As GroupBox = funciones.crear_groupbox_generico("gb_hito_" & id_soporte_fecha.ToString(Globalization.CultureInfo.InvariantCulture), cod_etapa, id_soporte_fecha.ToString(Globalization.CultureInfo.InvariantCulture))
            AjustarGroupBoxFechaEtapa(gb_etapa)

            Dim bt_hito As Button = funciones.crear_cuadro_herramienta(5, "bt_hito_" & id_soporte_fecha.ToString(Globalization.CultureInfo.InvariantCulture), "", id_soporte_fecha.ToString(Globalization.CultureInfo.InvariantCulture), 1)
            ' Guardar_fecha_soporte reads the milestone id back from AccessibleName.
            bt_hito.AccessibleName = id_soporte_fecha.ToString(Globalization.CultureInfo.InvariantCulture)
            AjustarBotonFechaEtapa(bt_hito)

            ' MouseUp is used instead of Click so the handler can see which mouse button was
            ' pressed. The right button means removal.
            AddHandler bt_hito.MouseUp, AddressOf Guardar_fecha_soporte

            gb_etapa.Controls.Add(bt_hito)
            tlp_produccion.Controls.Add(gb_etapa, col_nueva, 0)
            col_nueva += 1
        Next
    End Sub

    Private Sub AjustarGroupBoxFechaEtapa(gb As GroupBox)
        If gb Is Nothing Then Exit Sub
        gb.Margin = New Padding(1)
        gb.Padding = New Padding(2, 0, 2, 0)
        gb.Font = New Font("Microsoft Sans Serif", 7.5!, FontStyle.Regular)
    End Sub

    Private Sub AjustarBotonFechaEtapa(bt As Button)
        If bt Is Nothing Then Exit Sub
        bt.Margin = New Padding(1)
        bt.FlatStyle = FlatStyle.Standard
        bt.UseVisualStyleBackColor = True
        bt.BackColor = SystemColors.Control
        bt.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular)
        bt.TextAlign = ContentAlignment.MiddleCenter
    End Sub

    ''' <summary>
    ''' Blanks every button inside the milestone group boxes. Only group boxes whose names start
    ''' with gb_hito_ are touched, so other group boxes in the panel keep their text.
    ''' </summary>
    Private Sub Vaciar_botones_fechas_produccion()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        For Each gb_hito In funciones.ObtenerControles(Of GroupBox)(tlp_produccion)
            If gb_hito.Name.StartsWith("gb_hito_", StringComparison.Ordinal) Then
                For Each bt_fecha_soporte In funciones.ObtenerControles(Of Button)(gb_hito)
                    bt_fecha_soporte.ResetText()
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets the selected support, its header, its piece grid and its date buttons. Callers run it
    ''' before loading a different support, so values from the previous support never remain on
    ''' screen.
    ''' </summary>
    Private Sub Limpiar_detalle_soporte()
        id_soporte_sel = -1
        lb_soporte_sel.Text = "Seleccione un soporte"
        dgv_despiece.DataSource = Nothing
        Vaciar_botones_fechas_produccion()
    End Sub

    ''' <summary>
    ''' Clears the date buttons and then, for the selected support, writes each consolidated date as
    ''' dd-MM-yyyy onto the buttons of the group box whose Tag equals the milestone id. Milestones
    ''' with no consolidated date stay blank. Group boxes with no Tag are skipped.
    ''' </summary>
    Private Sub Pintar_fechas_consolidadas()
        Vaciar_botones_fechas_produccion()

        If id_soporte_sel > 0 Then
            Dim fechas_consolidadas As Dictionary(Of Integer, Date) = SoporteProduccion.ObtenerFechasConsolidadas(id_soporte_sel)
            Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

            For Each fecha_consolidada In fechas_consolidadas
                For Each gb_hito In funciones.ObtenerControles(Of GroupBox)(tlp_produccion)
                    If gb_hito.Tag IsNot Nothing Then
                        If Convert.ToInt32(gb_hito.Tag, Globalization.CultureInfo.InvariantCulture) = fecha_consolidada.Key Then
                            For Each bt_hito In funciones.ObtenerControles(Of Button)(gb_hito)
                                bt_hito.Text = fecha_consolidada.Value.ToString("dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture)
                            Next
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Chooses the piece ids a date action applies to. Selected rows win, and rows with id 0 or
    ''' less, meaning unsaved, are left out. With nothing selected it asks whether to use every
    ''' piece of the support. It returns an empty list when the support has no pieces, when the user
    ''' declines, or when no grid row has a saved id.
    ''' </summary>
    Private Function Obtener_piezas_objetivo() As List(Of Integer)
        Dim piezas_objetivo As New List(Of Integer)

        If dgv_despiece.SelectedRows.Count > 0 Then
            For Each fila As DataGridViewRow In dgv_despiece.SelectedRows
                If Not fila.IsNewRow Then
                    Dim id_despiece As Integer = Convert.ToInt32(fila.Cells("id_despiece").Value, Globalization.CultureInfo.InvariantCulture)
                    If id_despiece > 0 Then
                        piezas_objetivo.Add(id_despiece)
                    End If
                End If
            Next
            ' Three selected rows, one of them unsaved, give a list of two ids. If every selected
            ' row is unsaved the list is empty, no message is shown, and the caller stops
            ' silently.
            Return piezas_objetivo
        End If

        ' The count shown in the question comes from the database. The ids themselves are still
        ' read from the grid rows below.
        Dim total_piezas As Integer = SoporteProduccion.ContarPiezasSoporte(id_soporte_sel)

        If total_piezas = 0 Then Return piezas_objetivo

        If MsgBox("No hay filas seleccionadas. ¿Aplicar a las " & total_piezas.ToString(Globalization.CultureInfo.InvariantCulture) & " piezas del soporte?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then
            Return piezas_objetivo
        End If

        For Each fila As DataGridViewRow In dgv_despiece.Rows
            If Not fila.IsNewRow Then
                Dim id_despiece As Integer = Convert.ToInt32(fila.Cells("id_despiece").Value, Globalization.CultureInfo.InvariantCulture)
                If id_despiece > 0 Then
                    piezas_objetivo.Add(id_despiece)
                End If
            End If
        Next

        ' Shown when the user agreed to use every piece but no grid row has a saved id.
        If piezas_objetivo.Count = 0 Then
            MsgBox("Guarde el despiece antes de registrar producción (hay piezas sin id).")
        End If

        Return piezas_objetivo
    End Function

    ''' <summary>
    ''' Records the picker's date for one milestone on the target pieces with the left button, or
    ''' removes that milestone from them with the right button. Only removal asks for confirmation.
    ''' The button stays disabled during the call and is re-enabled in Finally even if the call
    ''' throws. The dates are repainted only when the result reports success.
    ''' </summary>
    Private Sub Guardar_fecha_soporte(sender As Object, e As MouseEventArgs)
        If id_soporte_sel <= 0 Then
            MsgBox("Seleccione un soporte.")
            Exit Sub
        End If

        Dim bt_fecha_soporte As Button = TryCast(sender, Button)
        If bt_fecha_soporte Is Nothing Then Exit Sub

        Dim eliminar_hito As Boolean = (e.Button = MouseButtons.Right)
        ' The milestone id written into AccessibleName by Configurar_panel_produccion.
        Dim id_soporte_fechas As Integer = Convert.ToInt32(bt_fecha_soporte.AccessibleName, Globalization.CultureInfo.InvariantCulture)
        ' Only the date part is sent, so the time the picker holds never reaches the stored value.
        Dim fecha_hito As Date = dtp_produccion.Value.Date
        Dim piezas_objetivo As List(Of Integer) = Obtener_piezas_objetivo()

        If piezas_objetivo.Count = 0 Then Exit Sub

        If eliminar_hito AndAlso MsgBox("¿Eliminar este hito de " & piezas_objetivo.Count & " pieza(s)?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
            Exit Sub
        End If

        bt_fecha_soporte.Enabled = False
        Try
            Dim resultado As SoporteProduccion.ResultadoProduccion = SoporteProduccion.AplicarFechaPiezas(id_soporte_sel, id_soporte_fechas, piezas_objetivo, fecha_hito, _auth_id, eliminar_hito, _asunto)
            MsgBox(resultado.Mensaje)
            If resultado.Exito Then
                Pintar_fechas_consolidadas()
            End If
        Finally
            bt_fecha_soporte.Enabled = True
        End Try

    End Sub

    ''' <summary>
    ''' Runs on Enter in the line box or when a line suggestion list loses focus. A different line
    ''' resets the spool filter, the support detail and the suggestions. No line also drops any
    ''' pending navigation and restores the unfiltered line search. A valid line refreshes the four
    ''' panels and then applies any pending support navigation, and the summary is refreshed either
    ''' way.
    ''' </summary>
    Private Sub On_isometrico_cambiado(sender As Object, e As EventArgs)
        Dim id_iso As Integer = Obtener_id_isometrico_buscar()

        If id_iso <> id_isometrico_filtro Then
            id_isometrico_filtro = id_iso
            id_tramo_filtro = -1
            Limpiar_detalle_soporte()
            Ocultar_sugerencias()
            If id_isometrico_filtro <= 0 Then
                nombre_soporte_navegacion = ""
                id_tramo_navegacion = -1
                _ultimoNombreSoporteConfirmado = ""
                ' Rebuilding the line search without a filter removes any narrowing that an
                ' earlier support-name search left in place.
                Configurar_buscador_linea()
                Limpiar_paneles()
            Else
                ' Unions are listed for the whole line here because the spool filter was just
                ' reset to -1. A pending navigation can then pick the spool.
                Refrescar_tramos()
                Refrescar_lista_soportes()
                Refrescar_lista_uniones()
                Refrescar_casadas()
                If Not String.IsNullOrWhiteSpace(nombre_soporte_navegacion) Then
                    Aplicar_navegacion_por_soporte_pendiente()
                End If
            End If
            Actualizar_resumen()
        ElseIf id_iso > 0 AndAlso Not String.IsNullOrWhiteSpace(nombre_soporte_navegacion) Then
            ' The line already shown was picked while a support navigation is pending.
            Aplicar_navegacion_por_soporte_pendiente()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the line search box from scratch. A support name restricts the lines offered to
    ''' those holding that support. The handlers must be attached again after each rebuild because
    ''' the old box and list are gone.
    ''' </summary>
    Private Sub Configurar_buscador_linea(Optional filtroNombreSoporte As String = Nothing)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        gb_buscar.Controls.Clear()
        Dim tlp_buscador As TableLayoutPanel = funciones.cargar_tlp_buscador_lista(SqlIsometricosBuscador(filtroNombreSoporte), "tb_iso")

        gb_buscar.Controls.Add(tlp_buscador)
        Enlazar_handlers_buscador_linea()

    End Sub

    ''' <summary>
    ''' Both Enter in tb_iso and the Leave of any list in the search box lead to
    ''' On_isometrico_cambiado. Repeated triggers do nothing there unless the line id changed or a
    ''' navigation is pending.
    ''' </summary>
    Private Sub Enlazar_handlers_buscador_linea()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        For Each tb In funciones.ObtenerControles(Of TextBox)(gb_buscar)
            If tb.Name = "tb_iso" Then
                RegistrarTextBox(tb, AddressOf On_isometrico_cambiado)
                Exit For
            End If
        Next

        For Each lb In funciones.ObtenerControles(Of ListBox)(gb_buscar)
            AddHandler lb.Leave, AddressOf On_isometrico_cambiado
        Next
    End Sub

    ''' <summary>
    ''' Enter and Leave on the text box, and Leave on the suggestion lists, all lead to
    ''' On_soporte_buscador_confirmado. That method drops repeats of the same name, so the three
    ''' paths can fire together.
    ''' </summary>
    Private Sub Configurar_buscador_soportes()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        gb_buscar_soporte.Controls.Clear()

        Dim tlp_buscador As TableLayoutPanel = funciones.cargar_tlp_buscador_lista(SqlNombresSoporteBuscador(), "tb_soporte")
        gb_buscar_soporte.Controls.Add(tlp_buscador)

        For Each tb In funciones.ObtenerControles(Of TextBox)(gb_buscar_soporte)
            If tb.Name = "tb_soporte" Then
                RegistrarTextBox(tb, AddressOf On_soporte_buscador_confirmado)
                AddHandler tb.Leave, AddressOf On_soporte_buscador_confirmado
                Exit For
            End If
        Next
        For Each lb In funciones.ObtenerControles(Of ListBox)(gb_buscar_soporte)
            AddHandler lb.Leave, AddressOf On_soporte_buscador_confirmado
        Next
    End Sub

    ''' <summary>
    ''' Gives one row per distinct trimmed support name across the live supports on live lines of
    ''' the asunto. MIN(id) only supplies an id for the list entry, because navigation works from
    ''' the name and not from that id.
    ''' </summary>
    Private Function SqlNombresSoporteBuscador() As String
        Return "SELECT MIN(s.id_soporte) AS id, TRIM(s.nombre) AS cod " &
                "FROM DodoM_soportes s " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = s.id_isometrico AND i.f_eliminar IS NULL " &
                "WHERE s.f_eliminar IS NULL AND i.id_asunto = " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
                "GROUP BY TRIM(s.nombre) ORDER BY cod;"
    End Function

    ''' <summary>
    ''' DISTINCT in the filtered query is needed because one line can hold several supports with the
    ''' same name, which would otherwise list the line once for each support.
    ''' </summary>
    Private Function SqlIsometricosBuscador(Optional filtroNombreSoporte As String = Nothing) As String
        ' Backslashes and single quotes are doubled for the SQL literal. An empty or null filter
        ' lists every live line of the asunto.
        Dim nombre As String = (If(filtroNombreSoporte, "")).Trim().Replace("\", "\\").Replace("'", "''")
        If nombre.Length = 0 Then
            Return "SELECT id_isometrico AS id, cod_isometrico AS cod " &
                    "FROM gstpr_wm_isometricos " &
                    "WHERE f_eliminar IS NULL AND id_asunto = " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
                    "ORDER BY cod;"
        End If

        Return "SELECT DISTINCT i.id_isometrico AS id, i.cod_isometrico AS cod " &
                "FROM gstpr_wm_isometricos i " &
                "INNER JOIN DodoM_soportes s ON s.id_isometrico = i.id_isometrico AND s.f_eliminar IS NULL " &
                "WHERE i.f_eliminar IS NULL AND i.id_asunto = " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
                "AND TRIM(s.nombre) = '" & nombre & "' " &
                "ORDER BY i.cod_isometrico;"
    End Function

    ''' <summary>
    ''' Starts navigation from a support name. An editable box is accepted only when its text starts
    ''' with "(" and holds ")", the "(id) name" form. A read-only box skips that check. A name seen
    ''' in lines leads either to that single line or to a line search narrowed to the candidate
    ''' lines.
    ''' </summary>
    Private Sub On_soporte_buscador_confirmado(sender As Object, e As EventArgs)
        If _aplicandoNavegacionSoporte Then Exit Sub
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tb As TextBox = Obtener_tb_soporte_buscador()
        If tb Is Nothing Then Exit Sub

        If Not tb.ReadOnly Then
            Dim t As String = tb.Text.Trim()
            If t.Length > 0 AndAlso t.StartsWith("(") AndAlso t.Contains(")") Then
                ' ya normalizado
            Else
                Exit Sub
            End If
        End If

        ' "(12) SP-01" becomes "SP-01". An empty result, or the same name as last time, ends the
        ' call without any change.
        Dim nombre_soporte As String = NombreSoporteDesdeTextoBuscador(tb.Text)
        If nombre_soporte.Length = 0 Then Exit Sub
        If String.Equals(nombre_soporte, _ultimoNombreSoporteConfirmado, StringComparison.OrdinalIgnoreCase) Then Exit Sub
        _ultimoNombreSoporteConfirmado = nombre_soporte

        Dim isos_candidatas As List(Of IsoBuscador) = IsometricosConSoporte(nombre_soporte)
        ' No live line holds the name, so the search box is cleared. The name stays recorded as
        ' the last confirmed one.
        If isos_candidatas.Count = 0 Then
            MsgBox("No hay líneas con el soporte """ & nombre_soporte & """.", MsgBoxStyle.Information, Text)
            Limpiar_buscador_soportes()
            Exit Sub
        End If

        ' The pending name must be set before the line is selected, because On_isometrico_cambiado
        ' reads it to decide whether to navigate.
        nombre_soporte_navegacion = nombre_soporte
        id_tramo_navegacion = -1
        Limpiar_detalle_soporte()

        ' With a single candidate line the line is chosen directly, and On_isometrico_cambiado
        ' applies the pending navigation, also when that line was already shown.
        If isos_candidatas.Count = 1 Then
            Dim iso As IsoBuscador = isos_candidatas(0)
            id_tramo_navegacion = ResolverTramoUnicoSoporte(iso.idIso, nombre_soporte)
            Seleccionar_isometrico_en_buscador(iso.idIso, iso.codIso)
        Else
            ' With several candidates the navigation stays pending. When the user picks one of the
            ' narrowed lines, On_isometrico_cambiado applies it.
            Configurar_buscador_linea(nombre_soporte)
            lb_resumen.Text = "Soporte """ & nombre_soporte & """: seleccione la línea (" & isos_candidatas.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " candidatas)."
        End If
    End Sub

    ''' <summary>
    ''' Uses the same join and the same escaping as the filtered query in SqlIsometricosBuscador, so
    ''' the candidate count matches the lines later offered in the search box.
    ''' </summary>
    Private Function IsometricosConSoporte(nombre As String) As List(Of IsoBuscador)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nSqlEsc As String = nombre.Replace("\", "\\").Replace("'", "''")
        Dim dt As DataTable = funciones.Consulta_datatable("SELECT DISTINCT i.id_isometrico, i.cod_isometrico " &
            "FROM gstpr_wm_isometricos i INNER JOIN DodoM_soportes s ON s.id_isometrico = i.id_isometrico AND s.f_eliminar IS NULL " &
            "WHERE i.f_eliminar IS NULL AND i.id_asunto = " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
            "AND TRIM(s.nombre) = '" & nSqlEsc & "' ORDER BY i.cod_isometrico")
        Dim lista As New List(Of IsoBuscador)
        For Each row As DataRow In dt.Rows
            lista.Add(New IsoBuscador With {
                .idIso = Convert.ToInt32(row("id_isometrico"), Globalization.CultureInfo.InvariantCulture),
                .codIso = Convert.ToString(row("cod_isometrico"), Globalization.CultureInfo.InvariantCulture)
            })
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Returns the spool of the supports with this name on this line, ignoring null or zero spools.
    ''' With several distinct spools the first row the database returns is used, since the query has
    ''' no ORDER BY. It returns -1 when no such spool exists, and callers treat values of 0 or less
    ''' as "leave the spool unchosen".
    ''' </summary>
    Private Function ResolverTramoUnicoSoporte(idIso As Integer, nombre As String) As Integer
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nSqlEsc As String = nombre.Replace("\", "\\").Replace("'", "''")
        Dim dt As DataTable = funciones.Consulta_datatable("SELECT DISTINCT IFNULL(s.id_tramo, 0) AS id_tramo " &
            "FROM DodoM_soportes s WHERE s.f_eliminar IS NULL AND s.id_isometrico = " & idIso.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
            "AND TRIM(s.nombre) = '" & nSqlEsc & "' AND IFNULL(s.id_tramo, 0) > 0")
        If dt.Rows.Count = 1 Then
            Return Convert.ToInt32(dt.Rows(0)("id_tramo"), Globalization.CultureInfo.InvariantCulture)
        ElseIf dt.Rows.Count > 1 Then
            Return Convert.ToInt32(dt.Rows(0)("id_tramo"), Globalization.CultureInfo.InvariantCulture)
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Writes the line as "(id) code" into the read-only line box, so id 15 with code L-7 becomes
    ''' "(15) L-7". It unlocks the box for the write and locks it again. The handler is then called
    ''' directly, because setting Text does not raise the KeyDown that normally triggers it.
    ''' </summary>
    Private Sub Seleccionar_isometrico_en_buscador(idIso As Integer, codIso As String)
        Dim tb_iso As TextBox = Obtener_tb_iso_buscador()
        ' With no line box present the filter is set to -1 before calling the handler.
        If tb_iso Is Nothing Then
            id_isometrico_filtro = -1
            On_isometrico_cambiado(Me, EventArgs.Empty)
            Exit Sub
        End If
        tb_iso.ReadOnly = False
        tb_iso.Text = "(" & idIso.ToString(Globalization.CultureInfo.InvariantCulture) & ") " & codIso
        tb_iso.ReadOnly = True
        tb_iso.BackColor = Color.White
        On_isometrico_cambiado(tb_iso, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Finishes a support-name navigation on the current line. It resolves the spool if it is still
    ''' unknown, restores the unfiltered line search with the current line written back into it,
    ''' clears the support search, selects the spool, and marks and loads the supports with that
    ''' name. The guard flag blocks re-entry, and Finally clears all pending state even on an
    ''' exception.
    ''' </summary>
    Private Sub Aplicar_navegacion_por_soporte_pendiente()

        If String.IsNullOrWhiteSpace(nombre_soporte_navegacion) Then Exit Sub

        _aplicandoNavegacionSoporte = True
        Try
            ' Copied to locals because later steps clear or rebuild controls whose events could
            ' reach these fields.
            Dim nombre_navegacion As String = nombre_soporte_navegacion
            Dim id_tramo_sel As Integer = id_tramo_navegacion
            If id_tramo_sel <= 0 Then
                id_tramo_sel = ResolverTramoUnicoSoporte(id_isometrico_filtro, nombre_navegacion)
            End If
            ' Rebuilding empties the line box, so the current line's text is written back below
            ' without calling On_isometrico_cambiado again.
            Configurar_buscador_linea()
            Limpiar_buscador_soportes()
            If id_isometrico_filtro > 0 Then
                Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
                Dim cod_iso As String = funciones.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & id_isometrico_filtro.ToString(Globalization.CultureInfo.InvariantCulture), "cod_isometrico")
                Dim tb_iso As TextBox = Obtener_tb_iso_buscador()
                If tb_iso IsNot Nothing AndAlso cod_iso.Length > 0 Then
                    tb_iso.ReadOnly = False
                    tb_iso.Text = "(" & id_isometrico_filtro.ToString(Globalization.CultureInfo.InvariantCulture) & ") " & cod_iso
                    tb_iso.ReadOnly = True
                    tb_iso.BackColor = Color.White
                End If
            End If
            ' A spool of 0 or less leaves the union list covering the whole line.
            If id_tramo_sel > 0 Then
                Autoseleccionar_spool_por_id(id_tramo_sel)
            End If
            Marcar_soportes_por_nombre(nombre_navegacion)

        Finally
            nombre_soporte_navegacion = ""
            id_tramo_navegacion = -1
            _ultimoNombreSoporteConfirmado = ""
            _aplicandoNavegacionSoporte = False
        End Try
    End Sub

    ''' <summary>
    ''' Empties and unlocks the support search box and hides its suggestion lists. It does nothing
    ''' when the box cannot be found.
    ''' </summary>
    Private Sub Limpiar_buscador_soportes()
        Dim tb_soporte As TextBox = Obtener_tb_soporte_buscador()
        If tb_soporte IsNot Nothing Then
            tb_soporte.ReadOnly = False
            tb_soporte.Clear()
            tb_soporte.BackColor = SystemColors.Window
            For Each lb As ListBox In (New Funciones(_asunto, _auth_id, _id_cliente)).ObtenerControles(Of ListBox)(gb_buscar_soporte)
                lb.Items.Clear()
                lb.Hide()
            Next
        End If
    End Sub

    Private Sub Autoseleccionar_spool_por_id(idTramo As Integer)
        Aplicar_seleccion_spool(idTramo)
    End Sub

    ''' <summary>
    ''' Marks each support button whose trimmed text equals the name, ignoring case, with
    ''' AccessibleDescription 1, and sets every other button to 0. The first match with a valid id
    ''' becomes the selected support and is loaded. When nothing matches, the current selection is
    ''' kept.
    ''' </summary>
    Private Sub Marcar_soportes_por_nombre(nombre As String)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nombre_trim As String = nombre.Trim()
        Dim ids_encontrados As New List(Of Integer)

        For Each tlp_lista In funciones.ObtenerControles(Of TableLayoutPanel)(gb_soportes)
            If String.Equals(Convert.ToString(tlp_lista.Tag), "BTT", StringComparison.Ordinal) Then
                For Each bt In funciones.ObtenerControles(Of Button)(tlp_lista)
                    If String.Equals(bt.Text.Trim(), nombre_trim, StringComparison.OrdinalIgnoreCase) Then
                        bt.AccessibleDescription = 1
                        Dim id_sop As Integer = IdDesdeBotonLista(bt)
                        If id_sop > 0 Then ids_encontrados.Add(id_sop)
                    Else
                        bt.AccessibleDescription = 0
                    End If
                Next
            End If
        Next

        If ids_encontrados.Count > 0 Then
            ' Only a change of support clears the detail first. Reloading the same support keeps
            ' the flow but still refreshes its data.
            If ids_encontrados(0) <> id_soporte_sel Then Limpiar_detalle_soporte()
            id_soporte_sel = ids_encontrados(0)
            Cargar_detalle_soporte(ids_encontrados(0))
        End If
    End Sub

    ''' <summary>
    ''' Looks the box up by name on every call, because the search box is rebuilt whenever the line
    ''' search is reconfigured.
    ''' </summary>
    Private Function Obtener_tb_iso_buscador() As TextBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tb In funciones.ObtenerControles(Of TextBox)(gb_buscar)
            If tb.Name = "tb_iso" Then Return tb
        Next
        Return Nothing
    End Function

    Private Function Obtener_tb_soporte_buscador() As TextBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tb In funciones.ObtenerControles(Of TextBox)(gb_buscar_soporte)
            If tb.Name = "tb_soporte" Then Return tb
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' "(12) SP-01" gives "SP-01". "SP-01" comes back unchanged. "(12)" alone also comes back
    ''' unchanged, because nothing follows the ")".
    ''' </summary>
    Private Shared Function NombreSoporteDesdeTextoBuscador(texto As String) As String
        Dim t As String = (If(texto, "")).Trim()
        If t.Length = 0 Then Return ""
        If t.StartsWith("(") AndAlso t.Contains(")") Then
            Dim idx As Integer = t.IndexOf(")"c)
            If idx >= 0 AndAlso idx + 1 < t.Length Then
                Return t.Substring(idx + 1).Trim()
            End If
        End If
        Return t
    End Function

    ''' <summary>
    ''' Removes the spool, support and union lists, restores the default group titles and unbinds
    ''' the link grid. The piece grid and the dates are handled by Limpiar_detalle_soporte instead.
    ''' </summary>
    Private Sub Limpiar_paneles()
        Limpiar_tlp_en_gb(gb_tramos)
        Limpiar_tlp_en_gb(gb_soportes)
        Limpiar_tlp_en_gb(gb_uniones)
        gb_tramos.Text = "Spool"
        gb_uniones.Text = "Seleccionar uniones"
        dgv_casadas.DataSource = Nothing
    End Sub

    ''' <summary>
    ''' Removes every TableLayoutPanel that the helper finds in the group box, which is how each
    ''' list is dropped before it is rebuilt.
    ''' </summary>
    Private Sub Limpiar_tlp_en_gb(gb As GroupBox)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tlp In funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            gb.Controls.Remove(tlp)
            ' Disposed once the current event ends, because the clicked button may be inside it.
            BeginInvoke(New Action(AddressOf tlp.Dispose))
        Next
    End Sub

    ''' <summary>
    ''' Returns the id part of the line box text as read by funciones.id_dato, or -1 when the box is
    ''' empty, missing, or holds an id part that is not numeric.
    ''' </summary>
    Private Function Obtener_id_isometrico_buscar() As Integer
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tb In funciones.ObtenerControles(Of TextBox)(gb_buscar)
            If tb.Name = "tb_iso" AndAlso tb.Text.Trim().Length > 0 Then
                Dim id_txt As String = funciones.id_dato(tb.Text)
                If IsNumeric(id_txt) Then Return Convert.ToInt32(id_txt, Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Rebuilds the spool buttons of the current line with On_spool_seleccionado as their Click
    ''' handler. The filter box keeps the query in AccessibleName and the handler map in Tag. Button
    ''' ids are assigned only after the panel is in the group box, because Etiquetar_ids_botones_btt
    ''' searches the group box.
    ''' </summary>
    Private Sub Refrescar_tramos()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Limpiar_tlp_en_gb(gb_tramos)

        If id_isometrico_filtro > 0 Then
            Dim texto_consulta_tramo As String = funciones.texto_consulta_tramo(id_isometrico_filtro)
            Dim dict_funcion As New Dictionary(Of String, [Delegate]) From {{"Click", New EventHandler(AddressOf On_spool_seleccionado)}}
            Dim tlp_tramos As TableLayoutPanel = funciones_crear_tlp.generar_tlp_completo_sin_acciones_gpt("1,4", 35, 11, 1, texto_consulta_tramo, 2, "tlp_tramos", 30, 12, texto_consulta_tramo, dict_funcion)
            Dim tb_filtro As TextBox = funciones.buscar_tb_en_tlp(tlp_tramos)
            If tb_filtro IsNot Nothing Then
                tb_filtro.AccessibleName = texto_consulta_tramo
                tb_filtro.Tag = dict_funcion
                RegistrarTextBox(tb_filtro, AddressOf Filtrar_botones_tramos)
            End If
            Dim cod_iso As String = funciones.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & id_isometrico_filtro, "cod_isometrico")
            gb_tramos.Text = "Spool del isométrico " & cod_iso
            gb_tramos.Controls.Add(tlp_tramos)
            Etiquetar_ids_botones_btt(gb_tramos, funciones.consulta_lista_string(texto_consulta_tramo))
            ' The "all" and "none" buttons exist only in the freshly built panel, so they are
            ' wired again on each refresh.
            Enlazar_spool_todos_ninguno_liberar_uniones()
        End If
    End Sub

    ''' <summary>
    ''' Attaches the clear-spool handler to the "all" and "none" buttons so that either one brings
    ''' back the unions of the whole line.
    ''' </summary>
    Private Sub Enlazar_spool_todos_ninguno_liberar_uniones()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each bt As Button In funciones.ObtenerControles(Of Button)(gb_tramos)
            If bt.Name = "bt_todos" OrElse bt.Name = "bt_ninguno" Then
                AddHandler bt.Click, AddressOf On_spool_todos_ninguno_liberar_uniones
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops the spool filter and lists every union of the line again.
    ''' </summary>
    Private Sub On_spool_todos_ninguno_liberar_uniones(sender As Object, e As EventArgs)
        id_tramo_filtro = -1
        Refrescar_lista_uniones()
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' Buttons without a readable positive id are ignored.
    ''' </summary>
    Private Sub On_spool_seleccionado(sender As Object, e As EventArgs)
        Dim bt As Button = TryCast(sender, Button)
        If bt Is Nothing Then Exit Sub
        Dim idTramo As Integer = IdDesdeBotonLista(bt)
        If idTramo > 0 Then Aplicar_seleccion_spool(idTramo)
    End Sub

    ''' <summary>
    ''' Shared by spool clicks and by navigation. It sets the filter, highlights the button and
    ''' narrows the union list and the union count to that spool.
    ''' </summary>
    Private Sub Aplicar_seleccion_spool(idTramo As Integer)
        If idTramo <= 0 Then Exit Sub
        id_tramo_filtro = idTramo
        Resaltar_boton_spool(idTramo)
        Refrescar_lista_uniones()
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' Paints the button of the chosen spool green and marks it, and resets every other list
    ''' button. The search button is skipped so it keeps its own look.
    ''' </summary>
    Private Sub Resaltar_boton_spool(idTramo As Integer)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tlp_lista In funciones.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            If String.Equals(Convert.ToString(tlp_lista.Tag), "BTT", StringComparison.Ordinal) Then
                For Each bt In funciones.ObtenerControles(Of Button)(tlp_lista)
                    If bt.Name = "bt_buscar" Then Continue For
                    If IdDesdeBotonLista(bt) = idTramo Then
                        bt.BackColor = Color.PaleGreen
                        bt.AccessibleDescription = 1
                    Else
                        bt.BackColor = SystemColors.Control
                        bt.AccessibleDescription = 0
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the support buttons of the current line from two query texts that differ only in
    ''' their last argument; the second one is kept in the filter box. The sub-panels are recognised
    ''' by their Tag: MAS holds the add button, MNS the remove button and the hidden cancel button,
    ''' and BTT the support buttons, each of which gets a selection handler.
    ''' </summary>
    Private Sub Refrescar_lista_soportes()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Limpiar_tlp_en_gb(gb_soportes)

        If id_isometrico_filtro <= 0 Then Exit Sub

        Dim texto_consulta As String = funciones.texto_consulta_soporte(_asunto, id_isometrico_filtro, 0)
        Dim texto_consulta_buscador As String = funciones.texto_consulta_soporte(_asunto, id_isometrico_filtro, 1)
        Dim lista_codigos_soportes As List(Of String) = funciones.consulta_lista_string(texto_consulta)
        Dim dict_funcion As New Dictionary(Of String, [Delegate])
        Dim tlp_soportes_lista As TableLayoutPanel = funciones_crear_tlp.generar_tlp_completo_sin_acciones_gpt("1,3,4,5", 35, 11, 1, texto_consulta, 1, "tlp_soportes", 30, 10, texto_consulta_buscador, dict_funcion)

        For Each tlp In funciones.ObtenerControles(Of TableLayoutPanel)(tlp_soportes_lista)
            If tlp.Tag = "MAS" Then
                For Each bt In funciones.ObtenerControles(Of Button)(tlp)
                    AddHandler bt.Click, AddressOf Añadir_soporte
                Next
            ElseIf tlp.Tag = "MNS" Then
                For Each bt In funciones.ObtenerControles(Of Button)(tlp)
                    If bt.Name = "bt_menos" Then AddHandler bt.Click, AddressOf Eliminar_soporte
                    If bt.Name = "bt_anular" Then bt.Visible = False
                Next
            ElseIf tlp.Tag = "BTT" Then
                For Each bt In funciones.ObtenerControles(Of Button)(tlp)
                    AddHandler bt.Click, AddressOf Seleccionar_soporte_click
                Next
            End If
        Next
        Dim tb_filtro As TextBox = funciones.buscar_tb_en_tlp(tlp_soportes_lista)
        If tb_filtro IsNot Nothing Then
            tb_filtro.AccessibleName = texto_consulta_buscador
            RegistrarTextBox(tb_filtro, AddressOf Filtrar_botones_soportes)
        End If
        ' The ids are assigned after the panel is added, because Etiquetar_ids_botones_btt
        ' searches gb_soportes.
        gb_soportes.Controls.Add(tlp_soportes_lista)
        Etiquetar_ids_botones_btt(gb_soportes, lista_codigos_soportes)

    End Sub

    ''' <summary>
    ''' Rebuilds the union buttons of the current line, narrowed to the chosen spool when there is
    ''' one, and titles the group box with the spool code or the line code.
    ''' </summary>
    Private Sub Refrescar_lista_uniones()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Limpiar_tlp_en_gb(gb_uniones)

        If id_isometrico_filtro <= 0 Then Exit Sub

        Dim sql_filtro As String = " u.id_isometrico = " & id_isometrico_filtro.ToString(Globalization.CultureInfo.InvariantCulture)

        If id_tramo_filtro > 0 Then
            sql_filtro = sql_filtro & " AND u.id_tramo = " & id_tramo_filtro.ToString(Globalization.CultureInfo.InvariantCulture)
            Dim cod_tramo As String = funciones.Consulta_string("SELECT cod_tramo FROM gstpr_wm_tramos WHERE id_tramo = " & id_tramo_filtro, "cod_tramo")
            gb_uniones.Text = "Uniones del Spool " & cod_tramo
        Else
            Dim cod_iso As String = funciones.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & id_isometrico_filtro, "cod_isometrico")
            gb_uniones.Text = "Uniones del isométrico " & cod_iso
        End If

        Dim texto_consulta_union As String = funciones.texto_consulta_union("", "", sql_filtro, 0)
        Dim texto_consulta_buscador As String = funciones.texto_consulta_union("", "", sql_filtro, 1)
        Dim lista_codigos_uniones As List(Of String) = funciones.consulta_lista_string(texto_consulta_union)
        Dim dict_funcion As New Dictionary(Of String, [Delegate])
        Dim tlp_uniones_lista As TableLayoutPanel = funciones_crear_tlp.generar_tlp_completo_sin_acciones_gpt("1,3,4", 35, 11, 1, texto_consulta_union, 4, "tlp_uniones", 30, 12, texto_consulta_buscador, dict_funcion)
        Dim tb_filtro As TextBox = funciones.buscar_tb_en_tlp(tlp_uniones_lista)
        If tb_filtro IsNot Nothing Then
            tb_filtro.AccessibleName = texto_consulta_buscador
            tb_filtro.Tag = dict_funcion
            RegistrarTextBox(tb_filtro, AddressOf Filtrar_botones_uniones)
        End If

        gb_uniones.Controls.Add(tlp_uniones_lista)
        Etiquetar_ids_botones_btt(gb_uniones, lista_codigos_uniones)
    End Sub

    ''' <summary>
    ''' Binds the links between live supports and live unions of the current line, ordered by
    ''' support name and then union code. Without a line the grid is unbound.
    ''' </summary>
    Private Sub Refrescar_casadas()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        If id_isometrico_filtro <= 0 Then
            dgv_casadas.DataSource = Nothing
            Exit Sub
        End If

        Dim sql_casadas As String = "SELECT s.id_soporte, s.nombre AS soporte, u.id_union, u.cod_union " &
                                    "FROM DodoM_soportes_union su " &
                                    "INNER JOIN DodoM_soportes s ON s.id_soporte = su.id_soporte AND s.f_eliminar IS NULL " &
                                    "INNER JOIN gstpr_wm_uniones u ON u.id_union = su.id_union AND u.f_eliminar IS NULL " &
                                    "WHERE su.f_eliminar IS NULL AND s.id_isometrico = " & id_isometrico_filtro & " " &
                                    "ORDER BY s.nombre, u.cod_union"

        dgv_casadas.DataSource = funciones.Consulta_datatable(sql_casadas)
    End Sub

    ''' <summary>
    ''' Runs the shared button filter, then reassigns ids from the stored query with XXX replaced by
    ''' the escaped filter text. With empty text, a substituted clause HAVING cod LIKE '%%'; is
    ''' swapped for LIMIT 50;, so the ids come from the same first 50 rows.
    ''' </summary>
    Private Sub Filtrar_botones_soportes(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tb_filtro As TextBox = TryCast(sender, TextBox)
        funciones_crear_tlp.filtrar_botones2(sender, e)
        If tb_filtro IsNot Nothing Then
            Dim texto_consulta As String = tb_filtro.AccessibleName.ToString.Replace("XXX", tb_filtro.Text.Replace("\", "\\").Replace("'", "''"))
            If tb_filtro.Text = "" Then
                texto_consulta = texto_consulta.Replace("HAVING cod LIKE '%%';", "LIMIT 50;")
            End If
            Etiquetar_ids_botones_btt(gb_soportes, funciones.consulta_lista_string(texto_consulta))
        End If
    End Sub

    ''' <summary>
    ''' Works the same way as the support filter, but for the union buttons in gb_uniones.
    ''' </summary>
    Private Sub Filtrar_botones_uniones(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tb_filtro As TextBox = TryCast(sender, TextBox)
        funciones_crear_tlp.filtrar_botones2(sender, e)
        If tb_filtro IsNot Nothing Then
            Dim texto_consulta As String = tb_filtro.AccessibleName.ToString.Replace("XXX", tb_filtro.Text.Replace("\", "\\").Replace("'", "''"))
            If tb_filtro.Text = "" Then
                texto_consulta = texto_consulta.Replace("HAVING cod LIKE '%%';", "LIMIT 50;")
            End If
            Etiquetar_ids_botones_btt(gb_uniones, funciones.consulta_lista_string(texto_consulta))
        End If
    End Sub

    ''' <summary>
    ''' The spool filter has no empty-text case, so the query keeps whatever the substitution
    ''' produced.
    ''' </summary>
    Private Sub Filtrar_botones_tramos(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tb_filtro As TextBox = TryCast(sender, TextBox)
        funciones_crear_tlp.filtrar_botones2(sender, e)
        If tb_filtro IsNot Nothing Then Etiquetar_ids_botones_btt(gb_tramos, funciones.consulta_lista_string(tb_filtro.AccessibleName.ToString.Replace("XXX", tb_filtro.Text.Replace("\", "\\").Replace("'", "''"))))
    End Sub

    ''' <summary>
    ''' Builds a map from each "(id) name" item to its id, keyed by the trimmed name without regard
    ''' to case; the first occurrence of a name wins. Each list button whose trimmed text matches
    ''' gets that id in AccessibleName. Otherwise a button whose text has parentheses gets the id
    ''' that funciones.id_dato extracts from its text, and any other button keeps its old id.
    ''' </summary>
    Private Sub Etiquetar_ids_botones_btt(contenedor As Control, items As List(Of String))

        ' An empty or missing list leaves the existing ids on the buttons.
        If items Is Nothing OrElse items.Count = 0 Then Exit Sub

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dic_nombre_id As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each s As String In items
            Dim id_zero As String = funciones.id_dato(s)
            Dim nombre_sin_id As String = s
            ' Only the first ") " is taken as the end of the id part, so "(7) A) B" maps the name
            ' "A) B".
            Dim idx_sep As Integer = s.IndexOf(") ", StringComparison.Ordinal)

            If idx_sep >= 0 Then
                nombre_sin_id = s.Substring(idx_sep + 2).Trim()
            End If

            If Not dic_nombre_id.ContainsKey(nombre_sin_id) Then
                dic_nombre_id(nombre_sin_id) = id_zero
            End If
        Next

        For Each tlp_lista In funciones.ObtenerControles(Of TableLayoutPanel)(contenedor)
            If String.Equals(Convert.ToString(tlp_lista.Tag), "BTT", StringComparison.Ordinal) Then
                For Each bt As Button In funciones.ObtenerControles(Of Button)(tlp_lista)
                    Dim id_from_map As String = Nothing
                    If dic_nombre_id.TryGetValue(bt.Text.Trim(), id_from_map) Then
                        bt.AccessibleName = id_from_map
                    ElseIf bt.Text.Contains("(") AndAlso bt.Text.Contains(")") Then
                        bt.AccessibleName = funciones.id_dato(bt.Text)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prefers the numeric id in AccessibleName, then an id read from the button text, and returns
    ''' -1 when neither is numeric.
    ''' </summary>
    Private Function IdDesdeBotonLista(bt As Button) As Integer
        If Not String.IsNullOrEmpty(bt.AccessibleName) AndAlso IsNumeric(bt.AccessibleName) Then
            Return Convert.ToInt32(bt.AccessibleName, Globalization.CultureInfo.InvariantCulture)
        End If
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim s As String = funciones.id_dato(bt.Text)
        If IsNumeric(s) Then Return Convert.ToInt32(s, Globalization.CultureInfo.InvariantCulture)
        Return -1
    End Function

    ''' <summary>
    ''' Returns the first marked union with a positive id. Only the first BTT panel found is
    ''' scanned, because Exit For ends the loop after it.
    ''' </summary>
    Private Function Obtener_id_union_seleccionada() As Integer
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tlp_lista In funciones.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            If tlp_lista.Tag = "BTT" Then
                For Each bt As Control In funciones.ObtenerControles(Of Button)(tlp_lista)
                    If CType(bt, Button).AccessibleDescription = 1 Then
                        Dim id_u As Integer = IdDesdeBotonLista(CType(bt, Button))
                        If id_u > 0 Then Return id_u
                    End If
                Next
                Exit For
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Fills the summary line. Supports, pieces, kilograms and linked supports cover the whole
    ''' line, while unions follow the spool filter. The link subquery gives at most one row per
    ''' support, so the join cannot repeat piece rows and inflate the weight. For example, two
    ''' supports, one with pieces of 1.5 and 2.0 kg and a link, give "Soportes: 2 (vinc. 1) |
    ''' Piezas: 2 | Kg: 3.5".
    ''' </summary>
    Private Sub Actualizar_resumen()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        If id_isometrico_filtro <= 0 Then
            lb_resumen.Text = "Seleccione un isométrico en Buscar línea."
            Exit Sub
        End If

        Dim sql_stat_sop As String = " AND s.id_isometrico = " & id_isometrico_filtro
        Dim sql_filtro_union As String = " u.id_isometrico = " & id_isometrico_filtro
        If id_tramo_filtro > 0 Then sql_filtro_union = sql_filtro_union & " AND u.id_tramo = " & id_tramo_filtro

        Dim dt_res As DataTable = funciones.Consulta_datatable(
            "SELECT COUNT(DISTINCT s.id_soporte) AS n, " &
            "IFNULL(SUM(d.peso),0) AS kg, " &
            "COUNT(DISTINCT d.id_despiece) AS piezas, " &
            "COUNT(DISTINCT su.id_soporte) AS vinc " &
            "FROM DodoM_soportes s " &
            "LEFT JOIN DodoM_soportes_despiece d ON d.id_soporte = s.id_soporte AND d.f_eliminar IS NULL " &
            "LEFT JOIN (SELECT DISTINCT id_soporte FROM DodoM_soportes_union WHERE f_eliminar IS NULL) su ON su.id_soporte = s.id_soporte " &
            "WHERE s.f_eliminar IS NULL " & sql_stat_sop
        )

        Dim n_Soportes As Integer = 0
        Dim kg_total As Decimal = 0
        Dim n_piezas As Integer = 0
        Dim n_vinculados As Integer = 0

        ' An aggregate query returns one row even with no supports, with zero counts and IFNULL
        ' turning the weight into 0.
        If dt_res.Rows.Count > 0 Then
            n_Soportes = Convert.ToInt32(dt_res.Rows(0)("n"))
            kg_total = Convert.ToDecimal(dt_res.Rows(0)("kg"))
            n_piezas = Convert.ToInt32(dt_res.Rows(0)("piezas"))
            n_vinculados = Convert.ToInt32(dt_res.Rows(0)("vinc"))
        End If

        Dim n_Uniones As String = funciones.Consulta_string("SELECT COUNT(*) AS n FROM gstpr_wm_uniones u WHERE u.f_eliminar IS NULL AND " & sql_filtro_union, "n")

        lb_resumen.Text = String.Format(Globalization.CultureInfo.InvariantCulture, "Soportes: {0} (vinc. {1}) | Piezas: {2} | Kg: {3:N1} | Uniones: {4}", n_Soportes, n_vinculados, n_piezas, kg_total, n_Uniones)
    End Sub


    ''' <summary>
    ''' A click on a support button selects that support. An id that cannot be read stops with a
    ''' message and keeps the current selection.
    ''' </summary>
    Private Sub Seleccionar_soporte_click(sender As Object, e As EventArgs)
        Dim bt As Button = CType(sender, Button)
        Dim id_sop As Integer = IdDesdeBotonLista(bt)
        If id_sop <= 0 Then
            MsgBox("No se pudo identificar el soporte seleccionado.")
            Exit Sub
        End If
        If id_sop <> id_soporte_sel Then Limpiar_detalle_soporte()
        id_soporte_sel = id_sop
        Cargar_detalle_soporte(id_sop)
    End Sub

    ''' <summary>
    ''' Fills the support header and the piece grid, then repaints the dates and hides any
    ''' suggestions belonging to the previous support. A support deleted in the meantime shows
    ''' "Soporte no encontrado" and clears the grid and the dates. Name S-1 on line ISO-3, spool T2,
    ''' 3.5 kg and quantity 2 gives "S-1 — ISO-3 / T2 — 3.5 kg (2 ud.)".
    ''' </summary>
    Private Sub Cargar_detalle_soporte(id_soporte As Integer)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim sql As String = "SELECT s.nombre, i.cod_isometrico, IFNULL(t.cod_tramo,'') AS cod_tramo, s.cantidad, " &
        "IFNULL(SUM(d.peso),0) AS kg_total " &
        "FROM DodoM_soportes s " &
        "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = s.id_isometrico AND i.f_eliminar IS NULL " &
        "LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = s.id_tramo AND t.f_eliminar IS NULL " &
        "LEFT JOIN DodoM_soportes_despiece d ON d.id_soporte = s.id_soporte AND d.f_eliminar IS NULL " &
        "WHERE s.id_soporte = " & id_soporte & " AND s.f_eliminar IS NULL " &
        "GROUP BY s.id_soporte, s.nombre, i.cod_isometrico, t.cod_tramo, s.cantidad"
        Dim dt As DataTable = funciones.Consulta_datatable(sql)
        If dt.Rows.Count = 0 Then
            lb_soporte_sel.Text = "Soporte no encontrado"
            dgv_despiece.DataSource = Nothing
            Pintar_fechas_consolidadas()
            Exit Sub
        End If

        Dim r As DataRow = dt.Rows(0)
        lb_soporte_sel.Text = String.Format(Globalization.CultureInfo.InvariantCulture, "{0} — {1}{2} — {3:N1} kg ({4} ud.)", r("nombre"), r("cod_isometrico"), If(r("cod_tramo").ToString().Length > 0, " / " & r("cod_tramo"), ""), Convert.ToDecimal(r("kg_total")), r("cantidad"))
        ' Rows are ordered by relevance text and then by piece name, so PRIMARIO rows come before
        ' SECUNDARIO rows.
        Dim dt_despiece As DataTable = funciones.Consulta_datatable(
        "SELECT id_despiece, pieza, peso, merma, relevancia " &
        "FROM DodoM_soportes_despiece WHERE f_eliminar IS NULL AND id_soporte = " & id_soporte &
        " ORDER BY relevancia, pieza")
        dgv_despiece.DataSource = dt_despiece
        Colorear_filas_despiece()
        Pintar_fechas_consolidadas()
        Ocultar_sugerencias()
    End Sub

    ''' <summary>
    ''' Colors rows by relevance, matched without regard to case. Any other value, including empty,
    ''' shows white.
    ''' </summary>
    Private Sub Colorear_filas_despiece()
        For Each fila As DataGridViewRow In dgv_despiece.Rows
            If fila.IsNewRow Then Continue For
            Dim relev As String = Convert.ToString(fila.Cells("relevancia").Value)
            If String.Equals(relev, "PRIMARIO", StringComparison.OrdinalIgnoreCase) Then
                fila.DefaultCellStyle.BackColor = Color.Honeydew
            ElseIf String.Equals(relev, "SECUNDARIO", StringComparison.OrdinalIgnoreCase) Then
                fila.DefaultCellStyle.BackColor = Color.AliceBlue
            Else
                fila.DefaultCellStyle.BackColor = Color.White
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the text typed in the search box of the supports panel, the box named tb_buscar inside
    ''' the panel tagged LUPA. Añadir_soporte uses it as the new support's name.
    ''' </summary>
    Private Function Obtener_codigo_buscador_soportes() As String
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tlp_buscador As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_soportes)
            If tlp_buscador.Tag = "LUPA" Then
                For Each tb As Control In funciones.ObtenerControles(Of TextBox)(tlp_buscador)
                    If tb.Name = "tb_buscar" Then Return tb.Text.Trim()
                Next
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Creates a support named after the search text on the current line, with quantity 1. It stops
    ''' when the name or the line is missing, or when a live support with exactly that name already
    ''' exists on the line.
    ''' </summary>
    Public Sub Añadir_soporte(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nombre_soporte As String = Obtener_codigo_buscador_soportes()
        If nombre_soporte.Length = 0 Then
            MsgBox("Introduzca el código del soporte en el buscador.")
            Exit Sub
        End If
        If id_isometrico_filtro <= 0 Then
            MsgBox("Seleccione un isométrico en Buscar línea.")
            Exit Sub
        End If

        If funciones.existe_valor_en_tabla("SELECT id_soporte FROM DodoM_soportes WHERE f_eliminar IS NULL AND nombre = '" & nombre_soporte.Replace("\", "\\").Replace("'", "''") & "' AND id_isometrico = " & id_isometrico_filtro) Then
            MsgBox("Ya existe un soporte con ese nombre en el isométrico.")
            Exit Sub
        End If

        Dim ht_soporte As New Hashtable From {
            {"nombre", nombre_soporte},
            {"id_isometrico", id_isometrico_filtro},
            {"cantidad", 1},
            {"e_crear", _auth_id},
            {"f_crear", Now}
        }

        Dim lista_ht As New List(Of Hashtable) From {ht_soporte}
        funciones.insert_multiple_tabla(lista_ht, "DodoM_soportes")
        MsgBox("Soporte creado.")

        Refrescar_lista_soportes()
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' Deletes the marked supports of the first BTT panel by setting their deletion user and time.
    ''' The rows stay in the table, so every query here that filters on f_eliminar IS NULL stops
    ''' showing them. Afterwards the detail, the list, the link grid and the summary are refreshed.
    ''' </summary>
    Public Sub Eliminar_soporte(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim lista_ids As New List(Of String)
        For Each tlp In funciones.ObtenerControles(Of TableLayoutPanel)(gb_soportes)
            If tlp.Tag = "BTT" Then
                For Each bt_soporte In funciones.ObtenerControles(Of Button)(tlp)
                    If bt_soporte.AccessibleDescription = 1 Then
                        Dim id_sop As Integer = IdDesdeBotonLista(bt_soporte)
                        If id_sop > 0 Then lista_ids.Add(id_sop.ToString(Globalization.CultureInfo.InvariantCulture))
                    End If
                Next
                Exit For
            End If
        Next
        If lista_ids.Count = 0 Then
            MsgBox("Seleccione al menos un soporte (clic para marcar).")
            Exit Sub
        End If
        If MsgBox("¿Eliminar " & lista_ids.Count & " soporte(s)?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub

        Dim lista_eliminar As New List(Of Hashtable)
        For Each id_s In lista_ids
            lista_eliminar.Add(New Hashtable() From {{"id_soporte", id_s}, {"e_eliminar", _auth_id}, {"f_eliminar", Now}})
        Next
        funciones.update_multiple_tabla(lista_eliminar, "DodoM_soportes", "id_soporte", New DataTable)

        Limpiar_detalle_soporte()
        Refrescar_lista_soportes()
        Refrescar_casadas()
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' Links the marked union to the selected support. A non-empty text from AsignarUnion is an
    ''' error message, and on error nothing is refreshed.
    ''' </summary>
    Private Sub Asignar_union_click(sender As Object, e As EventArgs)
        If id_soporte_sel <= 0 Then
            MsgBox("Seleccione un soporte.")
            Exit Sub
        End If
        Dim id_union As Integer = Obtener_id_union_seleccionada()
        If id_union <= 0 Then
            MsgBox("Seleccione una unión en la lista.")
            Exit Sub
        End If
        Dim err As String = SoporteAsignacion.AsignarUnion(id_soporte_sel, id_union, _auth_id)
        If err.Length > 0 Then
            MsgBox(err)
            Exit Sub
        End If
        MsgBox("Unión vinculada.")
        Ocultar_sugerencias()
        Refrescar_casadas()
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' Asks for confirmation only when the selected support actually has a linked union.
    ''' </summary>
    Private Sub Quitar_union_click(sender As Object, e As EventArgs)
        If id_soporte_sel <= 0 Then
            MsgBox("Seleccione un soporte.")
            Exit Sub
        End If
        If SoporteAsignacion.ObtenerIdUnionVinculada(id_soporte_sel) <= 0 Then
            MsgBox("El soporte no tiene unión vinculada.")
            Exit Sub
        End If
        If MsgBox("¿Quitar vínculo?", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then Exit Sub
        SoporteAsignacion.QuitarVinculo(id_soporte_sel, _auth_id)
        Refrescar_casadas()
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' With a support selected, automatic matching runs for that support alone and shows any
    ''' suggestions it returns. Without one, and after confirmation, it runs over the whole line.
    ''' </summary>
    Private Sub Auto_casar_click(sender As Object, e As EventArgs)
        If id_isometrico_filtro <= 0 Then
            MsgBox("Seleccione un isométrico.")
            Exit Sub
        End If
        If id_soporte_sel > 0 Then
            Dim r As SoporteAsignacion.ResultadoAutoCasar = SoporteAsignacion.AutoCasarSoporte(id_soporte_sel, _auth_id)
            MsgBox(r.Mensaje)
            If r.Sugerencias IsNot Nothing AndAlso r.Sugerencias.Count > 0 Then Mostrar_sugerencias(r.Sugerencias)
            Refrescar_casadas()
            Actualizar_resumen()
            Exit Sub
        End If
        If MsgBox("¿Auto-casar soportes sin vínculo del isométrico?", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
            Dim r2 As String = SoporteAsignacion.AutoCasarLote(_asunto, id_isometrico_filtro, _auth_id)
            MsgBox(r2)
            Refrescar_casadas()
            Actualizar_resumen()
        End If
    End Sub

    ''' <summary>
    ''' Lists free unions compatible with the selected support. An empty result hides any list that
    ''' was showing before.
    ''' </summary>
    Private Sub Sugerencias_click(sender As Object, e As EventArgs)
        If id_soporte_sel <= 0 Then
            MsgBox("Seleccione un soporte.")
            Exit Sub
        End If
        Dim lista As List(Of SoporteAsignacion.SugerenciaUnion) = SoporteAsignacion.ObtenerCandidatosUnionesLibres(id_soporte_sel)
        If lista.Count = 0 Then
            MsgBox("No hay uniones libres compatibles.")
            Ocultar_sugerencias()
            Exit Sub
        End If
        Mostrar_sugerencias(lista)
    End Sub

    ''' <summary>
    ''' Keeps the list in the field so that Sugerencia_doble_click can map the clicked index to its
    ''' union.
    ''' </summary>
    Private Sub Mostrar_sugerencias(lista As List(Of SoporteAsignacion.SugerenciaUnion))
        sugerencias_actuales = lista
        lbx_sugerencias.Items.Clear()
        For Each s In lista
            lbx_sugerencias.Items.Add(s.CodUnion & " — " & s.Motivo)
        Next
        lbx_sugerencias.Visible = True
    End Sub

    ''' <summary>
    ''' Clears the stored suggestions together with the visible list, so the index mapping never
    ''' points at stale entries.
    ''' </summary>
    Private Sub Ocultar_sugerencias()
        sugerencias_actuales.Clear()
        lbx_sugerencias.Items.Clear()
        lbx_sugerencias.Visible = False
    End Sub

    Private Sub Sugerencia_doble_click(sender As Object, e As EventArgs)
        ' The index is checked against both the list and the stored suggestions before it is used.
        If id_soporte_sel <= 0 OrElse lbx_sugerencias.SelectedIndex < 0 OrElse lbx_sugerencias.SelectedIndex >= sugerencias_actuales.Count Then Exit Sub
        Dim s As SoporteAsignacion.SugerenciaUnion = sugerencias_actuales(lbx_sugerencias.SelectedIndex)
        Dim err As String = SoporteAsignacion.AsignarUnion(id_soporte_sel, s.IdUnion, _auth_id)
        If err.Length > 0 Then
            MsgBox(err)
            Exit Sub
        End If
        MsgBox("Vinculado a " & s.CodUnion & ".")
        Ocultar_sugerencias()
        Refrescar_casadas()
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' Adds an unsaved row with id 0, an empty name, weight 0, waste 0.05 and PRIMARIO. When no
    ''' table is bound, it first builds one with the same columns as the despiece query. Nothing is
    ''' stored until Guardar_despiece runs.
    ''' </summary>
    Private Sub Añadir_pieza(sender As Object, e As EventArgs)
        If id_soporte_sel <= 0 Then
            MsgBox("Seleccione un soporte.")
            Exit Sub
        End If
        Dim dt As DataTable = TryCast(dgv_despiece.DataSource, DataTable)
        If dt Is Nothing Then
            dt = New DataTable
            dt.Columns.Add("id_despiece", GetType(Integer))
            dt.Columns.Add("pieza", GetType(String))
            dt.Columns.Add("peso", GetType(Decimal))
            dt.Columns.Add("merma", GetType(Decimal))
            dt.Columns.Add("relevancia", GetType(String))
        End If
        dt.Rows.Add(0, "", 0D, 0.05D, "PRIMARIO")
        dgv_despiece.DataSource = dt
        Colorear_filas_despiece()
    End Sub

    ''' <summary>
    ''' Acts only on the first selected row. A saved row is marked deleted in the database, and an
    ''' unsaved row is only removed from the grid. The reload that follows rebuilds the grid from
    ''' the database, which drops every other unsaved row too.
    ''' </summary>
    Private Sub Eliminar_pieza(sender As Object, e As EventArgs)
        If id_soporte_sel <= 0 OrElse dgv_despiece.SelectedRows.Count = 0 Then
            MsgBox("Seleccione una fila de despiece.")
            Exit Sub
        End If
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fila As DataGridViewRow = dgv_despiece.SelectedRows(0)
        Dim id_desp As Integer = Convert.ToInt32(fila.Cells("id_despiece").Value)
        If id_desp > 0 Then
            Dim l As New List(Of Hashtable) From {New Hashtable From {{"id_despiece", id_desp}, {"e_eliminar", _auth_id}, {"f_eliminar", Now}}}
            funciones.update_multiple_tabla(l, "DodoM_soportes_despiece", "id_despiece", New DataTable)
        End If
        dgv_despiece.Rows.Remove(fila)
        Cargar_detalle_soporte(id_soporte_sel)
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' Saves the grid. Rows with an empty piece name are skipped, relevance other than SECUNDARIO
    ''' is stored as PRIMARIO, rows with an id are updated, and rows with id 0 are inserted under
    ''' the selected support. Updates run before inserts, and the reload afterwards gives the new
    ''' rows their ids.
    ''' </summary>
    Private Sub Guardar_despiece(sender As Object, e As EventArgs)
        If id_soporte_sel <= 0 Then
            MsgBox("Seleccione un soporte.")
            Exit Sub
        End If
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim lista_insertar As New List(Of Hashtable)
        Dim lista_actualizar As New List(Of Hashtable)
        For Each fila As DataGridViewRow In dgv_despiece.Rows
            If fila.IsNewRow Then Continue For
            Dim pieza As String = Convert.ToString(fila.Cells("pieza").Value).Trim()
            If pieza.Length = 0 Then Continue For
            Dim peso As Decimal = ParseDecimal(fila.Cells("peso").Value)
            Dim merma As Decimal = ParseDecimal(fila.Cells("merma").Value)
            Dim relev As String = Convert.ToString(fila.Cells("relevancia").Value)
            If Not String.Equals(relev, "SECUNDARIO", StringComparison.OrdinalIgnoreCase) Then relev = "PRIMARIO"
            Dim id_desp As Integer = Convert.ToInt32(fila.Cells("id_despiece").Value)
            If id_desp > 0 Then
                lista_actualizar.Add(New Hashtable From {{"id_despiece", id_desp}, {"pieza", pieza}, {"peso", peso}, {"merma", merma}, {"relevancia", relev}})
            Else
                lista_insertar.Add(New Hashtable From {{"id_soporte", id_soporte_sel}, {"pieza", pieza}, {"peso", peso}, {"merma", merma}, {"relevancia", relev}, {"e_crear", _auth_id}, {"f_crear", Now}})
            End If
        Next
        If lista_actualizar.Count > 0 Then funciones.update_multiple_tabla(lista_actualizar, "DodoM_soportes_despiece", "id_despiece", New DataTable)
        If lista_insertar.Count > 0 Then funciones.insert_multiple_tabla(lista_insertar, "DodoM_soportes_despiece")
        MsgBox("Despiece guardado.")
        Cargar_detalle_soporte(id_soporte_sel)
        Actualizar_resumen()
    End Sub

    ''' <summary>
    ''' Returns 0 for null or DBNull. It writes the value in the current culture, turns commas into
    ''' dots and parses with the invariant culture, so 2.5 shown as "2,5" becomes 2.5. If that fails
    ''' it parses the original text in the current culture. If both fail it returns 0, because a
    ''' failed TryParse leaves d at 0.
    ''' </summary>
    Private Shared Function ParseDecimal(value As Object) As Decimal
        If value Is Nothing OrElse IsDBNull(value) Then Return 0D
        Dim d As Decimal
        If Decimal.TryParse(Convert.ToString(value, Globalization.CultureInfo.CurrentCulture).Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Decimal.TryParse(Convert.ToString(value), d)
        Return d
    End Function

End Class
