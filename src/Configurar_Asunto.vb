Public Class Configurar_Asunto
    Public _id_cliente As String
    ''' <summary>
    ''' Matter id handed in by the caller before the form is shown; every Funciones and Consultas
    ''' built here receives it, the phase breakdown queries filter on it, and
    ''' actualizar_unidad_contrato_asunto overwrites it with the id typed in the matter box.
    ''' </summary>
    Public _asunto As Integer
    ''' <summary>
    ''' User id copied into the creator or deletion column of every row this form writes, and passed
    ''' to each helper object and to the END percentages form.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' Permission list checked by PermissionGuard before the END percentages form opens, and handed
    ''' on to that form.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    ''' <summary>
    ''' Starts empty, so the title set at load only gains a trailing space;
    ''' actualizar_unidad_contrato_asunto fills it from the matter table and rebuilds the title and
    ''' two group box captions from it.
    ''' </summary>
    Private nombre_asunto As String = ""
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""

    ''' <summary>
    ''' Lays out each group box in a fixed order, and the order matters: the unit, equipment and
    ''' phase panels must be inside their group boxes before later handlers search for them by name,
    ''' and the matter text is assigned last so that its TextChanged handler runs with the
    ''' autocomplete already attached.
    ''' </summary>
    Private Sub Configurar_Asunto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Text += " " + nombre_asunto

        Dim tlp_asuntos As New TableLayoutPanel
        tlp_asuntos.Location = New Point(1, 1)
        tlp_asuntos.Name = "tlp_asuntos"
        tlp_asuntos.ColumnCount = 1
        tlp_asuntos.RowCount = 2
        tlp_asuntos.AutoSize = True
        tlp_asuntos.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Percent row styles are weights shared out among the percent rows, so 0.25 and 0.75 split
        ' the free height 1:3; with 200 pixels free the text box row gets 50 and the list row 150.
        For i = 0 To tlp_asuntos.RowCount - 1
            If i = 0 Then
                tlp_asuntos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))
            Else
                tlp_asuntos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.75))
            End If
        Next
        tlp_asuntos.Dock = DockStyle.Fill

        ' TABLE LAYOUT PANEL con tb y lbx
        Dim tb_asunto As New TextBox
        Dim lbx_asuntos As New ListBox
        tb_asunto = funciones.crear_cuadro_herramienta(2, "tb_asuntos", "", "", 1) 'creamos la textbox
        ' The matter box gets seleccionar_asunto on LostFocus before
        ' actualizar_unidad_contrato_asunto is attached below; handlers run in the order they are
        ' added, so the contract fields are filled from the typed id before _asunto is replaced
        ' and the matter's unit list reloaded.
        AddHandler tb_asunto.LostFocus, AddressOf seleccionar_asunto
        lbx_asuntos = funciones.crear_cuadro_herramienta(9, "lbx_asuntos", "", "", 1) 'creamos la listbox
        ' The list box starts hidden in the cell under the text box; its key presses go to the
        ' Empleado object attached below.
        lbx_asuntos.Visible = False
        tlp_asuntos.Controls.Add(tb_asunto, 0, 0) 'añadimos el textbox a la columna 0 fila 0
        tlp_asuntos.Controls.Add(lbx_asuntos, 0, 1) 'añadimos la listbox a la columna 0 fila 1
        gb_asunto.Controls.Add(tlp_asuntos) 'añadimos el tlp_asuntos al groupbox

        'LISTBOX autocomplete
        Dim consulta_empleados As String = "SELECT id_asunto as id, asunto as cod FROM asuntos;"
        ' The three autocomplete queries alias their columns as id and cod, so the same list
        ' helper and the same Empleado handlers serve matters, clients and selection processes.
        Dim todosEmpleados As List(Of String) = funciones.consulta_lista_string(consulta_empleados)

        ' A separate Empleado is built per text box, holding its own list and its creation time,
        ' so the three autocomplete boxes filter independently of one another.
        Dim todos_datos = New Empleado(_auth_id, todosEmpleados, Now)
        AddHandler tb_asunto.TextChanged, AddressOf todos_datos.tb_TextChanged   'cada vez que el textbox cambie llamamos a la sub tb_TextCHanged de la clase Empleado que logicamente filtrará un resultado para mostrarlo posteriormente en la list_box
        ' Second LostFocus handler on the same box; it runs after seleccionar_asunto because it is
        ' added later.
        AddHandler tb_asunto.LostFocus, AddressOf actualizar_unidad_contrato_asunto
        AddHandler tb_asunto.Click, AddressOf todos_datos.input_Click
        AddHandler lbx_asuntos.KeyUp, AddressOf todos_datos.lista_autocomplete_KeyUp

        'CREACION TABLELAYOUTPANEL PARA CLIENTE
        Dim tlp_clientes As New TableLayoutPanel
        tlp_clientes.Location = New Point(1, 1)
        tlp_clientes.Name = "tlp_clientes"
        tlp_clientes.ColumnCount = 2
        tlp_clientes.RowCount = 2
        tlp_clientes.AutoSize = True
        tlp_clientes.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' The client box takes the width left after a fixed 40-pixel column that holds the filter
        ' button; a percent of 1 is only a weight, and as the sole percent column it receives all
        ' the free width.
        For col = 0 To tlp_clientes.ColumnCount - 1
            If col = 0 Then
                tlp_clientes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1))
            Else
                tlp_clientes.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 40))
            End If
        Next
        For i = 0 To tlp_clientes.RowCount - 1
            If i = 0 Then
                tlp_clientes.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))
            Else
                tlp_clientes.RowStyles.Add(New RowStyle(SizeType.Percent, 0.75))
            End If
        Next
        tlp_clientes.Dock = DockStyle.Fill

        Dim tb_cliente As New TextBox
        Dim lbx_clientes As New ListBox
        tb_cliente = funciones.crear_cuadro_herramienta(2, "tb_clientes", "", "", 1) 'creamos la textbox
        lbx_clientes = funciones.crear_cuadro_herramienta(9, "lbx_clientes", "", "", 1) 'creamos la listbox
        lbx_clientes.Visible = False
        tlp_clientes.Controls.Add(tb_cliente, 0, 0) 'añadimos el textbox a la columna 0 fila 0
        tlp_clientes.Controls.Add(lbx_clientes, 0, 1) 'añadimos la listbox a la columna 0 fila 1
        gb_cliente.Controls.Add(tlp_clientes) 'añadimos el tlp_clientes al groupbox

        'LISTBOX autocomplete
        Dim consulta_clientes As String = "SELECT id_cliente as id, cliente as cod FROM clientes;"
        Dim todos_clientes As List(Of String) = funciones.consulta_lista_string(consulta_clientes)
        ' Unlike the matter box, the client box has no LostFocus handler: its text is read only
        ' when saving the contract, filtering units or linking a unit, and seleccionar_asunto
        ' writes the stored client id into it.
        Dim todos_datos_clientes = New Empleado(_auth_id, todos_clientes, Now)
        AddHandler tb_cliente.TextChanged, AddressOf todos_datos_clientes.tb_TextChanged   'cada vez que el textbox cambie llamamos a la sub tb_TextCHanged de la clase Empleado que logicamente filtrará un resultado para mostrarlo posteriormente en la list_box
        AddHandler tb_cliente.Click, AddressOf todos_datos_clientes.input_Click
        AddHandler lbx_clientes.KeyUp, AddressOf todos_datos_clientes.lista_autocomplete_KeyUp

        'CREAMOS BOTÓN PARA FILTRAR UNIDAD CONTRATO GENERALES POR CLIENTE
        Dim bt_filtro_unidades_cliente As New Button
        bt_filtro_unidades_cliente = funciones.crear_cuadro_herramienta(5, "bt_filtro_unidades_cliente", "", "Filtra las unidades solo por las que son del cliente seleccionado", 1)
        Dim icono As String = "filtro"
        ' ResourceManager.GetObject looks the image up by resource name and returns Nothing when
        ' no resource has that name, which leaves the button without a background image rather
        ' than failing.
        bt_filtro_unidades_cliente.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_filtro_unidades_cliente.BackgroundImageLayout = ImageLayout.Zoom
        bt_filtro_unidades_cliente.TextImageRelation = TextImageRelation.ImageAboveText
        ' Clicking rebuilds the general unit list limited to units linked to a live contract of
        ' the client typed in the client box at the moment of the click.
        AddHandler bt_filtro_unidades_cliente.Click, AddressOf aplicar_filtro_cliente_a_unidad_contrato_generales
        tlp_clientes.Controls.Add(bt_filtro_unidades_cliente, 1, 0) 'añadimos el bt_filtro a la columna 1 fila 0

        'CREACION TABLELAYOUTPANEL PARA CONTRATO
        Dim tlp_contratos As New TableLayoutPanel
        tlp_contratos.Location = New Point(1, 1)
        tlp_contratos.Name = "tlp_contratos"
        tlp_contratos.ColumnCount = 2
        tlp_contratos.RowCount = 3
        tlp_contratos.AutoSize = True
        tlp_contratos.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Three rows weighted 0.25, 0.2 and 0.55 and two columns weighted 0.35 and 0.65: labels in
        ' column 0 and boxes in column 1 line up row by row, and the description gets the tallest
        ' row.
        For row = 0 To tlp_contratos.RowCount - 1
            If row = 0 Then
                tlp_contratos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))
            ElseIf row = 1 Then
                tlp_contratos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.2))
            Else
                tlp_contratos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.55))
            End If
        Next
        For col = 0 To tlp_contratos.ColumnCount - 1
            If col = 0 Then
                tlp_contratos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.35))
            Else
                tlp_contratos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.65))
            End If
        Next
        tlp_contratos.Dock = DockStyle.Fill

        Dim lb_contrato As New Label
        Dim lb_dwir_prefijo As New Label
        Dim lb_descripcion As New Label
        Dim tb_contrato As New TextBox
        Dim tb_dwir_prefijo As New TextBox
        Dim tb_descripcion As New TextBox
        lb_contrato = funciones.crear_cuadro_herramienta(4, "lb_contratos", "Contrato Cliente", "", 1) 'creamos la label
        lb_dwir_prefijo = funciones.crear_cuadro_herramienta(4, "lb_dwir_prefijo", "Prefijo DWIR", "", 1) 'label para el prefijo del DWIR No.
        lb_descripcion = funciones.crear_cuadro_herramienta(4, "lb_descripcion", "Descripción", "", 1) 'creamos la label
        tb_contrato = funciones.crear_cuadro_herramienta(2, "tb_contratos", "", "", 1) 'creamos la textbox
        ' The prefix box is named tb_dwir_prefijo; bt_guardar_Click and seleccionar_asunto find it
        ' by that name, so renaming it breaks both the save and the reload of the prefix.
        tb_dwir_prefijo = funciones.crear_cuadro_herramienta(2, "tb_dwir_prefijo", "", "", 1) 'textbox para el prefijo del DWIR No. en informes
        tb_descripcion = funciones.crear_cuadro_herramienta(2, "tb_descripcion", "", "", 1) 'creamos la textbox
        ' Multiline lets the description use the height of its tall row instead of a single line.
        tb_descripcion.Multiline = True
        Dim ttDwir As New ToolTip()
        ' The default named in the tooltip is not applied by this form: bt_guardar_Click stores
        ' the trimmed text as typed, so an empty box saves an empty prefix.
        ttDwir.SetToolTip(lb_dwir_prefijo, "Prefijo del DWIR No. en ficheros LorneRel (ej. VT-SELRIRA). Vacío = VT-SELRIRA.")
        ttDwir.SetToolTip(tb_dwir_prefijo, "Prefijo del DWIR No. en ficheros LorneRel (ej. VT-SELRIRA). Vacío = VT-SELRIRA.")

        tlp_contratos.Controls.Add(lb_contrato, 0, 0) 'añadimos el lb a la columna 0 fila 0
        tlp_contratos.Controls.Add(lb_dwir_prefijo, 0, 1) 'prefijo DWIR
        tlp_contratos.Controls.Add(lb_descripcion, 0, 2) 'añadimos el lb a la columna 0 fila 2
        tlp_contratos.Controls.Add(tb_contrato, 1, 0) 'añadimos el tb a la columna 1 fila 0
        tlp_contratos.Controls.Add(tb_dwir_prefijo, 1, 1) 'prefijo DWIR
        tlp_contratos.Controls.Add(tb_descripcion, 1, 2) 'añadimos el tb a la columna 1 fila 2
        gb_contrato.Controls.Add(tlp_contratos) 'añadimos el tlp_contratos al groupbox

        'CREAMOS UN TABLE LAYOUT PANEL PARA EL PROCESO DE SELECCIÓN
        Dim tlp_procesos_seleccion As New TableLayoutPanel
        tlp_procesos_seleccion.Location = New Point(1, 1)
        tlp_procesos_seleccion.Name = "tlp_procesos_seleccion"
        tlp_procesos_seleccion.ColumnCount = 1
        tlp_procesos_seleccion.RowCount = 2
        tlp_procesos_seleccion.AutoSize = True
        tlp_procesos_seleccion.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For row = 0 To tlp_procesos_seleccion.RowCount - 1
            If row = 0 Then
                tlp_procesos_seleccion.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))
            Else
                tlp_procesos_seleccion.RowStyles.Add(New RowStyle(SizeType.Percent, 0.75))
            End If
        Next
        tlp_procesos_seleccion.Dock = DockStyle.Fill

        Dim tb_proceso_seleccion As New TextBox
        Dim lbx_proceso_seleccion As New ListBox
        tb_proceso_seleccion = funciones.crear_cuadro_herramienta(2, "tb_procesos_seleccion", "", "", 1) 'creamos la textbox
        lbx_proceso_seleccion = funciones.crear_cuadro_herramienta(9, "lbx_procesos_seleccion", "", "", 1) 'creamos la listbox
        lbx_proceso_seleccion.Visible = False
        tlp_procesos_seleccion.Controls.Add(tb_proceso_seleccion, 0, 0) 'añadimos el textbox a la columna 0 fila 0
        tlp_procesos_seleccion.Controls.Add(lbx_proceso_seleccion, 0, 1) 'añadimos la listbox a la columna 0 fila 1
        gb_proceso_seleccion.Controls.Add(tlp_procesos_seleccion) 'añadimos el tlp_procesos_seleccion al groupbox

        'LISTBOX autocomplete PROCESOS
        Dim consulta_procesos_seleccion As String = "SELECT id_proceso_seleccion as id, cod_proceso_seleccion as cod FROM cptcn_proceso_seleccion WHERE f_eliminar IS NULL AND visible = '1' ORDER BY id;"
        ' Only processes without a deletion date and with visible set to '1' are offered, ordered
        ' by id.
        Dim todos_procesos_seleccion As List(Of String) = funciones.consulta_lista_string(consulta_procesos_seleccion)
        Dim todos_datos_procesos_seleccion = New Empleado(_auth_id, todos_procesos_seleccion, Now)
        AddHandler tb_proceso_seleccion.TextChanged, AddressOf todos_datos_procesos_seleccion.tb_TextChanged   'cada vez que el textbox cambie llamamos a la sub tb_TextCHanged de la clase Empleado que logicamente filtrará un resultado para mostrarlo posteriormente en la list_box
        AddHandler tb_proceso_seleccion.Click, AddressOf todos_datos_procesos_seleccion.input_Click
        AddHandler lbx_proceso_seleccion.KeyUp, AddressOf todos_datos_procesos_seleccion.lista_autocomplete_KeyUp


        'CREAMOS UN TABLE LAYOUT PANEL PARA PLUSES
        Dim tlp_pluses As New TableLayoutPanel
        tlp_pluses.Location = New Point(1, 1)
        tlp_pluses.Name = "tlp_pluses"
        tlp_pluses.ColumnCount = 3
        tlp_pluses.RowCount = 3
        tlp_pluses.AutoSize = True
        tlp_pluses.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Three rows of equal weight 1/3, since / in Visual Basic is floating-point division and
        ' never truncates to 0; rows 0 and 1 hold the start and end lines.
        For i = 0 To tlp_pluses.RowCount - 1
            tlp_pluses.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_pluses.RowCount))
        Next
        ' Columns 0 and 1 each get weight 1/(3-1) = 0.5 and share the free width; column 2 is a
        ' fixed 35 pixels for the save buttons.
        For col = 0 To tlp_pluses.ColumnCount - 1
            If col = 2 Then
                tlp_pluses.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 35))
            Else
                tlp_pluses.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / (tlp_pluses.ColumnCount - 1)))
            End If
        Next
        tlp_pluses.Dock = DockStyle.Fill

        Dim ck_inicio_plus As New CheckBox
        Dim ck_fin_plus As New CheckBox
        Dim dtp_inicio_plus As New DateTimePicker
        Dim dtp_fin_plus As New DateTimePicker
        ' Both check boxes share ck_activar_pluses, which tells them apart by the names ck_inicio
        ' and ck_fin; the pickers and buttons below are matched by the names dtp_inicio, dtp_fin,
        ' bt_inicio and bt_fin in that handler and in seleccionar_asunto.
        ck_inicio_plus = funciones.crear_cuadro_herramienta(6, "ck_inicio", "Inicio", "", 1)
        ck_fin_plus = funciones.crear_cuadro_herramienta(6, "ck_fin", "Fin", "", 1)
        AddHandler ck_inicio_plus.CheckedChanged, AddressOf ck_activar_pluses
        AddHandler ck_fin_plus.CheckedChanged, AddressOf ck_activar_pluses

        dtp_inicio_plus = funciones.crear_cuadro_herramienta(3, "dtp_inicio", "", "", 1)
        dtp_fin_plus = funciones.crear_cuadro_herramienta(3, "dtp_fin", "", "", 1)
        ' Pickers and save buttons start hidden and appear when their check box is ticked, either
        ' by the user or by seleccionar_asunto when the stored contract has that date.
        dtp_inicio_plus.Visible = False
        dtp_fin_plus.Visible = False

        Dim bt_guardar_f_inicio_plus As New Button
        Dim bt_guardar_f_fin_plus As New Button
        bt_guardar_f_inicio_plus = funciones.crear_cuadro_herramienta(5, "bt_inicio", "", "Guardar fecha de inicio de pluses", 1)
        icono = "checkverde"
        bt_guardar_f_inicio_plus.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_guardar_f_inicio_plus.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_f_inicio_plus.TextImageRelation = TextImageRelation.ImageAboveText
        bt_guardar_f_inicio_plus.Visible = False
        ' Each save button writes one date column of the matter's live contract; the start and end
        ' buttons are independent, and each sends a row with just its own date.
        AddHandler bt_guardar_f_inicio_plus.Click, AddressOf guardar_f_inicio_plus
        bt_guardar_f_fin_plus = funciones.crear_cuadro_herramienta(5, "bt_fin", "", "Guardar fecha de fin de pluses", 1)
        icono = "checkverde"
        bt_guardar_f_fin_plus.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_guardar_f_fin_plus.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_f_fin_plus.TextImageRelation = TextImageRelation.ImageAboveText
        bt_guardar_f_fin_plus.Visible = False
        AddHandler bt_guardar_f_fin_plus.Click, AddressOf guardar_f_fin_plus

        tlp_pluses.Controls.Add(ck_inicio_plus, 0, 0)
        tlp_pluses.Controls.Add(ck_fin_plus, 0, 1)
        tlp_pluses.Controls.Add(dtp_inicio_plus, 1, 0)
        tlp_pluses.Controls.Add(dtp_fin_plus, 1, 1)
        tlp_pluses.Controls.Add(bt_guardar_f_inicio_plus, 2, 0)
        tlp_pluses.Controls.Add(bt_guardar_f_fin_plus, 2, 1)
        gb_pluses.Controls.Add(tlp_pluses)

        Dim tlp_unidad_contrato_generales As New TableLayoutPanel
        ' cargar_unidades_contrato_generales builds its list before the container returned here is
        ' added to the group box, so the removal search inside
        ' tlp_desglose_unidades_contrato_generales finds nothing on this first call.
        tlp_unidad_contrato_generales = cargar_unidades_contrato_generales()
        gb_unidad_contrato_generales.Controls.Add(tlp_unidad_contrato_generales)

        Dim tlp_unidad_contrato_asunto As New TableLayoutPanel
        ' The list inside is built from the field _asunto, so at load the panel shows the units of
        ' the matter handed in by the caller.
        tlp_unidad_contrato_asunto = cargar_unidades_contrato_asunto(_asunto)
        gb_unidad_contrato_asunto.Controls.Add(tlp_unidad_contrato_asunto)

        Dim tlp_tipo_equipos As New TableLayoutPanel
        ' One button per live equipment type; clicking one selects it and loads that type's phases
        ' for the matter into gb_fases.
        tlp_tipo_equipos = cargar_equipos()
        gb_tipos_equipos.Controls.Add(tlp_tipo_equipos)

        Dim tlp_fases_generales As New TableLayoutPanel
        ' Catalogue of phases with a search box; the phase selected here is the one
        ' guardar_fase_asunto links to the matter.
        tlp_fases_generales = cargar_fases_generales()
        gb_fases_generales.Controls.Add(tlp_fases_generales)

        Dim tlp_fases_asunto As New TableLayoutPanel
        ' Creates the toolbar, entry boxes and total for the matter's phases; the breakdown cell
        ' stays empty until an equipment type is clicked.
        tlp_fases_asunto = cargar_fases_asunto(_asunto)
        gb_fases.Controls.Add(tlp_fases_asunto)

        'creamos el tlp para tipos de ensayos
        Dim tlp_tipos_ensayos As New TableLayoutPanel
        tlp_tipos_ensayos = crear_tlp_tipos_ensayos("")
        gb_tipos_ensayos.Controls.Add(tlp_tipos_ensayos)

        ' Botón para configurar porcentajes END del asunto seleccionado
        Dim bt_porcentaje_end_asunto As New Button
        ' Docked to the bottom of the test-type group box, under the button panel, with a fixed
        ' height of 30 pixels.
        bt_porcentaje_end_asunto = funciones.crear_cuadro_herramienta(5, "bt_porcentaje_end_asunto", "% END · criterios", 0, 1)
        bt_porcentaje_end_asunto.Dock = DockStyle.Bottom
        bt_porcentaje_end_asunto.Height = 30
        ' Opens, or brings forward, the END percentages form for the matter currently typed in the
        ' matter box.
        AddHandler bt_porcentaje_end_asunto.Click, AddressOf AbrirPorcentajesEndAsunto
        gb_tipos_ensayos.Controls.Add(bt_porcentaje_end_asunto)

        'creamos el tlp para vincular fases y end
        Dim tlp_vincular_fases_end As New TableLayoutPanel
        tlp_vincular_fases_end = crear_tlp_vincular_fases_end("")
        gb_vincular_fase_end.Controls.Add(tlp_vincular_fases_end)

        ' The integer id is converted to its digits, which fires the autocomplete TextChanged
        ' handler; a bare number has no parentheses, so seleccionar_asunto returns early on it and
        ' the contract fields stay empty until the box holds an entry in parentheses.
        tb_asunto.Text = _asunto 'introducimos el código de asunto en el tb_asuntos
        ' Focus is requested for the client box and then the matter box, so the matter box is the
        ' last one asked for.
        tb_cliente.Focus()
        tb_asunto.Focus()
    End Sub

    ''' <summary>
    ''' Shows or hides the picker and save button of the bonus line whose check box changed, leaving
    ''' the other line as it is. Because it also runs when seleccionar_asunto changes Checked, that
    ''' method sets the stored date afterwards so the reset to Now does not survive.
    ''' </summary>
    Private Sub ck_activar_pluses(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim ck_pulsado As New CheckBox
        ck_pulsado = sender
        Dim dtp_inicio_plus As New DateTimePicker
        Dim dtp_fin_plus As New DateTimePicker
        ' A toggle resets to Now only the picker tied to the box that changed.
        For Each control As DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_pluses)
            If control.Name = "dtp_inicio" Then
                dtp_inicio_plus = control
                If ck_pulsado.Name = "ck_inicio" Then dtp_inicio_plus.Value = Now
            ElseIf control.Name = "dtp_fin" Then
                dtp_fin_plus = control
                If ck_pulsado.Name = "ck_fin" Then dtp_fin_plus.Value = Now
            End If
        Next

        Dim bt_f_inicio_plus As New Button
        Dim bt_f_fin_plus As New Button

        ' Buttons are matched by name inside gb_pluses; if a name is not found, the placeholder
        ' button created above receives the visibility change instead and nothing on screen
        ' changes.
        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_pluses)
            If control.Name = "bt_inicio" Then
                bt_f_inicio_plus = control
            ElseIf control.Name = "bt_fin" Then
                bt_f_fin_plus = control
            End If
        Next

        ' Ticked shows the picker and its save button, unticked hides both; unticking does not
        ' clear the date already stored.
        If ck_pulsado.Name = "ck_inicio" Then
            If ck_pulsado.Checked Then
                dtp_inicio_plus.Visible = True
                bt_f_inicio_plus.Visible = True
            Else
                dtp_inicio_plus.Visible = False
                bt_f_inicio_plus.Visible = False
            End If
        ElseIf ck_pulsado.Name = "ck_fin" Then
            If ck_pulsado.Checked Then
                dtp_fin_plus.Visible = True
                bt_f_fin_plus.Visible = True
            Else
                dtp_fin_plus.Visible = False
                bt_f_fin_plus.Visible = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the contract data of the matter typed in the matter box: it reads the ids and texts
    ''' from the boxes, builds one row, inserts it when the matter has no live contract, or updates
    ''' the existing contract after a Yes to the confirmation.
    ''' </summary>
    Private Sub bt_guardar_Click(sender As Object, e As EventArgs) Handles bt_guardar.Click
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim id_asunto As String = ""
        Dim id_cliente As String = ""
        Dim id_proceso_seleccion As String = ""
        Dim contrato As String = ""
        Dim descripcion_texto As String = ""
        Dim dwir_prefijo As String = ""

        Dim tb_asunto As New TextBox
        ' The box text is passed to id_dato and the result kept as text; the TryParse check
        ' further down decides whether the save goes ahead.
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_asunto)
            If control.Name = "tb_asuntos" Then
                tb_asunto = control
                id_asunto = funciones.id_dato(tb_asunto.Text)
                Exit For
            End If
        Next

        Dim tb_cliente As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_cliente)
            If control.Name = "tb_clientes" Then
                tb_cliente = control
                id_cliente = funciones.id_dato(tb_cliente.Text)
                Exit For
            End If
        Next

        Dim tb_contrato As New TextBox
        Dim tb_dwir_prefijo As New TextBox
        Dim tb_descripcion As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_contrato)
            If control.Name = "tb_contratos" Then
                contrato = CType(control, TextBox).Text
            ElseIf control.Name = "tb_dwir_prefijo" Then
                ' Surrounding spaces are trimmed from the prefix, so "  AB " is stored as "AB";
                ' the contract code and description are kept exactly as typed.
                dwir_prefijo = If(CType(control, TextBox).Text, "").Trim()
            ElseIf control.Name = "tb_descripcion" Then
                descripcion_texto = CType(control, TextBox).Text
            End If
        Next

        Dim tb_proceso_seleccion As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_proceso_seleccion)
            If control.Name = "tb_procesos_seleccion" Then
                tb_proceso_seleccion = control
                id_proceso_seleccion = funciones.id_dato(tb_proceso_seleccion.Text)
                Exit For
            End If
        Next

        ' Columns are added without a type, so each is a string column and every value added below
        ' is stored as its text.
        Dim dtb_contrato As New DataTable
        dtb_contrato.Columns.Add("cod_contrato")
        dtb_contrato.Columns.Add("descripcion")
        dtb_contrato.Columns.Add("dwir_prefijo")  ' prefijo DWIR editable
        ' Rows.Add fills columns by position, so the argument list in the Rows.Add below must
        ' follow this column order; inserting a column here without a matching value there shifts
        ' every later value one column over.
        dtb_contrato.Columns.Add("id_asunto")
        dtb_contrato.Columns.Add("id_cliente")
        dtb_contrato.Columns.Add("id_proceso_seleccion")
        dtb_contrato.Columns.Add("tipo_vista_produccion")
        dtb_contrato.Columns.Add("tipo_vista_certificacion")
        dtb_contrato.Columns.Add("tipo_vista_ot")
        dtb_contrato.Columns.Add("e_crear")
        dtb_contrato.Columns.Add("f_crear")

        ' The three view-type columns receive the fixed values 2, 1 and 1, and the row carries the
        ' current user and time in the creator columns on every save, update included.
        dtb_contrato.Rows.Add(contrato, descripcion_texto, dwir_prefijo, id_asunto, id_cliente, id_proceso_seleccion, 2, 1, 1, _auth_id, Now)

        ' TryParse with Nothing only tests the text: an empty or non-numeric matter id such as
        ' "abc" cancels before any query, and the row built above is discarded.
        If Not Integer.TryParse(id_asunto, Nothing) Then
            MsgBox("Proceso cancelado")
            Exit Sub
        End If

        ' An empty result is taken to mean the matter has no contract without a deletion date;
        ' otherwise it holds the id of the contract to update.
        Dim consulta_contrato_existe As String = funciones.Consulta_string("SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto & ";", "id_contrato_cliente")
        Dim reply As MsgBoxResult
        If consulta_contrato_existe = "" Then
            consulta_contrato_existe = funciones.insert_tabla(dtb_contrato, "DodoM_contrato_cliente")
            MsgBox("Contrato de cliente guardado")
        Else
            ' Yes updates the contract with the row built above; No and Cancel both end in the
            ' cancellation message and write nothing.
            reply = MsgBox("El asunto ya tiene un contrato de cliente asignado. ¿Desea modificar los datos del asunto?", vbYesNoCancel)
            If reply = vbYes Then
                consulta_contrato_existe = funciones.update_insert_select_tabla(dtb_contrato, "DodoM_contrato_cliente", "id_contrato_cliente", consulta_contrato_existe)
                MsgBox("Contrato de cliente actualizado")
            Else
                MsgBox("Proceso cancelado")
            End If

        End If
    End Sub

    ''' <summary>
    ''' Saves the bonus start date on the matter's live contract: it reads the start picker, formats
    ''' the date, reads the matter id from the matter box and, when that id is numeric, writes the
    ''' date with the current user and time through update_insert_select_tabla.
    ''' </summary>
    Private Sub guardar_f_inicio_plus(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim bt_pulsado As New Button
        bt_pulsado = sender

        Dim dtp_plus As New DateTimePicker
        Dim f_inicio_plus As String
        Dim id_asunto As String
        For Each control As DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_pluses)
            If control.Name = "dtp_inicio" Then
                Dim fecha As Date = CType(control, DateTimePicker).Value
                ' The custom format gives a four-digit year, two-digit month and two-digit day
                ' joined by hyphens, whatever the regional date order, because "-" is a literal in
                ' a custom format.
                f_inicio_plus = fecha.ToString("yyyy-MM-dd")
            End If
        Next

        Dim tb_asunto As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_asunto)
            If control.Name = "tb_asuntos" Then
                tb_asunto = control
                id_asunto = funciones.id_dato(tb_asunto.Text)
            End If
        Next

        ' Both tests must pass; with an empty or non-numeric id nothing is written and no message
        ' is shown.
        If (id_asunto.Length > 0) AndAlso Integer.TryParse(id_asunto, Nothing) Then
            Dim dtb_contrato As New DataTable
            dtb_contrato.Columns.Add("f_inicio_plus")
            dtb_contrato.Columns.Add("e_crear")
            dtb_contrato.Columns.Add("f_crear")

            dtb_contrato.Rows.Add(f_inicio_plus, _auth_id, Now)

            ' The contract id found for the matter is the key handed to
            ' update_insert_select_tabla; when no live contract exists the key is an empty string.
            Dim consulta_contrato_existe As String = funciones.Consulta_string("SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto & ";", "id_contrato_cliente")
            consulta_contrato_existe = funciones.update_insert_select_tabla(dtb_contrato, "DodoM_contrato_cliente", "id_contrato_cliente", consulta_contrato_existe)
        End If

    End Sub

    ''' <summary>
    ''' Same sequence as guardar_f_inicio_plus, reading the end picker and sending a row whose date
    ''' column is the end date instead of the start date.
    ''' </summary>
    Private Sub guardar_f_fin_plus(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim bt_pulsado As New Button
        bt_pulsado = sender

        Dim dtp_plus As New DateTimePicker
        Dim f_fin_plus As String
        Dim id_asunto As String
        For Each control As DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_pluses)
            If control.Name = "dtp_fin" Then
                Dim fecha As Date = CType(control, DateTimePicker).Value
                ' Same hyphenated year-month-day text as the start date.
                f_fin_plus = fecha.ToString("yyyy-MM-dd")
            End If
        Next

        Dim tb_asunto As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_asunto)
            If control.Name = "tb_asuntos" Then
                tb_asunto = control
                id_asunto = funciones.id_dato(tb_asunto.Text)
            End If
        Next

        ' Identical guard: an empty or non-numeric matter id skips the write without a message.
        If (id_asunto.Length > 0) AndAlso Integer.TryParse(id_asunto, Nothing) Then
            Dim dtb_contrato As New DataTable
            dtb_contrato.Columns.Add("f_fin_plus")
            dtb_contrato.Columns.Add("e_crear")
            dtb_contrato.Columns.Add("f_crear")

            dtb_contrato.Rows.Add(f_fin_plus, _auth_id, Now)

            Dim consulta_contrato_existe As String = funciones.Consulta_string("SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto & ";", "id_contrato_cliente")
            consulta_contrato_existe = funciones.update_insert_select_tabla(dtb_contrato, "DodoM_contrato_cliente", "id_contrato_cliente", consulta_contrato_existe)
        End If

    End Sub

    ''' <summary>
    ''' Runs when the matter box loses focus and reloads the contract fields for the matter typed
    ''' there: it takes the id from the text, loads the live contract rows of that matter and copies
    ''' client, contract code, prefix, description, selection process and both bonus dates into
    ''' their controls.
    ''' </summary>
    Private Sub seleccionar_asunto(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim tb_asunto_sender As New TextBox
        tb_asunto_sender = sender
        ' Both parentheses are required: the Or of the two negations exits when either is missing,
        ' so "(12) NAME" goes on while "12" or "(12" stops here.
        If Not tb_asunto_sender.Text.Contains("(") Or Not tb_asunto_sender.Text.Contains(")") Then
            Exit Sub
        End If
        Dim id_asunto_sender = funciones.id_dato(tb_asunto_sender.Text)
        ' A text with parentheses whose extracted id is not an integer also stops here, before any
        ' query.
        If Not Integer.TryParse(id_asunto_sender, Nothing) Then
            Exit Sub
        End If
        Dim dtb_contrato As New DataTable
        ' SELECT * is used, so the columns read below must exist in the result; the prefix column
        ' alone is checked before it is read.
        dtb_contrato = funciones.Consulta_datatable("SELECT * FROM DodoM_contrato_cliente WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto_sender & ";")
        Dim id_cliente_bd As String = ""
        Dim proceso_seleccion_bd As String = ""
        Dim cod_contrato_bd As String = ""
        Dim descripcion_bd As String = ""
        Dim dwir_prefijo_bd As String = ""
        Dim f_inicio_plus_bd As String = ""
        Dim f_fin_plus_bd As String = ""

        ' When several live contracts exist for the matter the loop keeps overwriting the values,
        ' so the last row returned wins; with no rows every value stays empty and the boxes are
        ' cleared.
        For Each R As Object In dtb_contrato.Rows
            If Not IsDBNull(R("id_cliente")) Then
                id_cliente_bd = R("id_cliente")
            End If
            If Not IsDBNull(R("id_proceso_seleccion")) Then
                proceso_seleccion_bd = R("id_proceso_seleccion")
            End If
            If Not IsDBNull(R("cod_contrato")) Then
                cod_contrato_bd = R("cod_contrato")
            End If
            If Not IsDBNull(R("descripcion")) Then
                descripcion_bd = R("descripcion")
            End If
            ' Cargar prefijo DWIR si existe la columna (evita error si la BBDD no tiene dwir_prefijo hasta aplicar la migración)
            If dtb_contrato.Columns.Contains("dwir_prefijo") AndAlso Not IsDBNull(R("dwir_prefijo")) Then
                dwir_prefijo_bd = Convert.ToString(R("dwir_prefijo"))
            End If
            If Not IsDBNull(R("f_inicio_plus")) Then
                ' Assigning the date to a String uses the current culture's format, and the picker
                ' assignment further down converts it back with the same culture.
                f_inicio_plus_bd = R("f_inicio_plus")
            End If
            If Not IsDBNull(R("f_fin_plus")) Then
                f_fin_plus_bd = R("f_fin_plus")
            End If
        Next

        Dim tb_cliente As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_cliente)
            If control.Name = "tb_clientes" Then
                tb_cliente = control
                ' The box receives the stored client id as a bare value, which raises that box's
                ' TextChanged autocomplete handler when the text changes.
                CType(control, TextBox).Text = id_cliente_bd
                Exit For
            End If
        Next

        Dim tb_contrato As New TextBox
        Dim tb_dwir_prefijo As New TextBox
        Dim tb_descripcion As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_contrato)
            If control.Name = "tb_contratos" Then
                CType(control, TextBox).Text = cod_contrato_bd
            ElseIf control.Name = "tb_dwir_prefijo" Then
                CType(control, TextBox).Text = dwir_prefijo_bd
            ElseIf control.Name = "tb_descripcion" Then
                CType(control, TextBox).Text = descripcion_bd
            End If
        Next

        Dim tb_proceso_seleccion As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_proceso_seleccion)
            If control.Name = "tb_procesos_seleccion" Then
                tb_proceso_seleccion = control
                CType(control, TextBox).Text = proceso_seleccion_bd
                Exit For
            End If
        Next

        Dim ck_inicio_plus As New CheckBox
        For Each control As CheckBox In funciones.ObtenerControles(Of CheckBox)(gb_pluses)
            If control.Name = "ck_inicio" Then
                ck_inicio_plus = control
                ' Setting Checked raises CheckedChanged only when the value changes, and
                ' ck_activar_pluses then resets the start picker to Now; the picker loop that
                ' follows runs afterwards and puts back the stored date, so these loops must stay
                ' in this order.
                If f_inicio_plus_bd <> "" Then
                    ck_inicio_plus.Checked = True
                Else
                    ck_inicio_plus.Checked = False
                End If
            End If
        Next
        Dim dtp_inicio_plus As New DateTimePicker
        For Each control As DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_pluses)
            If control.Name = "dtp_inicio" Then
                dtp_inicio_plus = control
                If f_inicio_plus_bd <> "" Then
                    dtp_inicio_plus.Visible = True
                    dtp_inicio_plus.Value = f_inicio_plus_bd
                Else
                    dtp_inicio_plus.Visible = False
                End If
            End If
        Next
        Dim bt_inicio As New Button
        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_pluses)
            If control.Name = "bt_inicio" Then
                bt_inicio = control
                If f_inicio_plus_bd <> "" Then
                    bt_inicio.Visible = True
                Else
                    bt_inicio.Visible = False
                End If
            End If
        Next

        Dim ck_fin_plus As New CheckBox
        For Each control As CheckBox In funciones.ObtenerControles(Of CheckBox)(gb_pluses)
            If control.Name = "ck_fin" Then
                ck_fin_plus = control
                ' Same order for the end date: the check box first, then the picker value, then
                ' the save button.
                If f_fin_plus_bd <> "" Then
                    ck_fin_plus.Checked = True
                Else
                    ck_fin_plus.Checked = False
                End If
            End If
        Next
        Dim dtp_fin_plus As New DateTimePicker
        For Each control As DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_pluses)
            If control.Name = "dtp_fin" Then
                dtp_fin_plus = control
                If f_fin_plus_bd <> "" Then
                    dtp_fin_plus.Visible = True
                    dtp_fin_plus.Value = f_fin_plus_bd
                Else
                    dtp_fin_plus.Visible = False
                End If
            End If
        Next
        Dim bt_fin As New Button
        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_pluses)
            If control.Name = "bt_fin" Then
                bt_fin = control
                If f_fin_plus_bd <> "" Then
                    bt_fin.Visible = True
                Else
                    bt_fin.Visible = False
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Builds the general unit area: a 40-pixel toolbar row with a clear button, a large entry box
    ''' and save, delete and refresh buttons, and below it the unfiltered list of live units from
    ''' tlp_desglose_unidades_contrato_generales. The container is named
    ''' tlp_unidad_contrato_generales, which is how the save, refresh and filter handlers find it
    ''' again to replace the list in cell (0,1).
    ''' </summary>
    Public Function cargar_unidades_contrato_generales() As TableLayoutPanel

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tooltip As New ToolTip

        Dim tlp_unidad_contrato_generales As New TableLayoutPanel
        tlp_unidad_contrato_generales.Location = New Point(1, 1)
        tlp_unidad_contrato_generales.Name = "tlp_unidad_contrato_generales"
        tlp_unidad_contrato_generales.ColumnCount = 11
        tlp_unidad_contrato_generales.RowCount = 2
        tlp_unidad_contrato_generales.AutoSize = True
        tlp_unidad_contrato_generales.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_unidad_contrato_generales.RowCount - 1
            If i = 0 Then
                tlp_unidad_contrato_generales.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
            Else
                tlp_unidad_contrato_generales.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_unidad_contrato_generales.RowCount))
            End If
        Next
        ' Eleven columns of weight 1/11 give a grid of equal cells, so placement is by column
        ' index: clear in 0, entry box spanning columns 1 to 6, save in 7, delete in 8, refresh in
        ' 9.
        For col = 0 To tlp_unidad_contrato_generales.ColumnCount - 1
            tlp_unidad_contrato_generales.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_unidad_contrato_generales.ColumnCount))
        Next
        tlp_unidad_contrato_generales.Dock = DockStyle.Fill

        Dim tb_unidad_contrato As New TextBox
        tb_unidad_contrato = funciones.crear_cuadro_herramienta(2, "tb_unidad_contrato", "", "Introduce la unidad de contrato que vas a crear", 1) 'creamos la textbox
        tb_unidad_contrato.Multiline = True
        tb_unidad_contrato.Font = New Font("arial", 14, FontStyle.Bold)

        Dim bt_eliminar_unidad_contrato As New Button
        bt_eliminar_unidad_contrato = funciones.crear_cuadro_herramienta(5, "bt_eliminar_unidad_contrato", "", "Elimina la unidad de contrato seleccionada", 1)
        Dim icono As String = "menos1"
        bt_eliminar_unidad_contrato.TextAlign = ContentAlignment.BottomCenter
        bt_eliminar_unidad_contrato.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_eliminar_unidad_contrato.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_unidad_contrato.TextImageRelation = TextImageRelation.ImageAboveText

        Dim bt_guardar_unidad_contrato As New Button
        bt_guardar_unidad_contrato = funciones.crear_cuadro_herramienta(5, "bt_guardar_unidad_contrato", "", "Crear una unidad de contrato nueva", 1)
        icono = "mas1"
        bt_guardar_unidad_contrato.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_guardar_unidad_contrato.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_unidad_contrato.TextImageRelation = TextImageRelation.ImageAboveText
        ' Save adds the typed unit to the catalogue and then rebuilds the list.
        AddHandler bt_guardar_unidad_contrato.Click, AddressOf guardar_unidad_contrato_generales

        Dim bt_actualizar_unidad_contrato As New Button
        bt_actualizar_unidad_contrato = funciones.crear_cuadro_herramienta(5, "bt_actualizar_unidad_contrato", "", "Crear una unidad de contrato nueva", 1)
        icono = "actualizar1"
        bt_actualizar_unidad_contrato.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_actualizar_unidad_contrato.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_unidad_contrato.TextImageRelation = TextImageRelation.ImageAboveText
        ' Refresh rebuilds the list without a client filter, undoing any filter applied with the
        ' client button.
        AddHandler bt_actualizar_unidad_contrato.Click, AddressOf actualizar_unidad_contrato_generales

        Dim bt_limpiar_unidad_contrato As New Button
        bt_limpiar_unidad_contrato = funciones.crear_cuadro_herramienta(5, "bt_limpiar_unidad_contrato", "", "Limpia el cuadro de texto", 1)
        icono = "limpiar"
        bt_limpiar_unidad_contrato.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_limpiar_unidad_contrato.BackgroundImageLayout = ImageLayout.Zoom
        bt_limpiar_unidad_contrato.TextImageRelation = TextImageRelation.ImageAboveText
        ' limpiar_textbox clears the text boxes inside the clicked button's parent, which here is
        ' this container holding the entry box.
        AddHandler bt_limpiar_unidad_contrato.Click, AddressOf limpiar_textbox

        Dim tlp_unidades As New TableLayoutPanel
        ' At this point the container is not yet inside gb_unidad_contrato_generales, so the
        ' builder's search for an old list finds nothing and removes nothing.
        tlp_unidades = tlp_desglose_unidades_contrato_generales(0)

        tlp_unidad_contrato_generales.Controls.Add(bt_limpiar_unidad_contrato, 0, 0)
        tlp_unidad_contrato_generales.Controls.Add(tb_unidad_contrato, 1, 0)
        tlp_unidad_contrato_generales.SetColumnSpan(tb_unidad_contrato, 6)
        tlp_unidad_contrato_generales.Controls.Add(bt_guardar_unidad_contrato, 7, 0)
        tlp_unidad_contrato_generales.Controls.Add(bt_actualizar_unidad_contrato, 9, 0)
        tlp_unidad_contrato_generales.Controls.Add(bt_eliminar_unidad_contrato, 8, 0)
        tlp_unidad_contrato_generales.Controls.Add(tlp_unidades, 0, 1) 'añadimos el desglose a la columna 0 fila 1
        ' The list spans all 11 columns of row 1; the handlers that rebuild it set the same span
        ' again.
        tlp_unidad_contrato_generales.SetColumnSpan(tlp_unidades, 11)

        ' Tooltips take each button's Tag as it stands now; seleccionar_boton_unico later
        ' overwrites Tag with 0 or 1 but does not change the tooltip.
        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_unidad_contrato_generales)
            Dim bt_guardado As New Button
            bt_guardado = control
            tooltip.SetToolTip(bt_guardado, bt_guardado.Tag)
        Next

        Return tlp_unidad_contrato_generales
    End Function

    ''' <summary>
    ''' Rebuilds the two-column list of units as selectable buttons labelled "(id_unidad) CODE"; a
    ''' filtro of 0 lists every live unit, any other value lists the units linked to a live contract
    ''' of that client id. It removes the old list from cell (0,1) of the container but does not add
    ''' the new one: callers place the returned panel in that cell.
    ''' </summary>
    Public Function tlp_desglose_unidades_contrato_generales(ByVal filtro As Integer) As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        'se crea el tlp de las unidades
        Dim tlp_desglose_unidades As New TableLayoutPanel

        ' The loop variable ends up holding the outer container, not the list;
        ' GetControlFromPosition(0, 1) returns the list currently in that cell, which is then
        ' removed.
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato_generales)
            If control.Name = "tlp_unidad_contrato_generales" Then
                tlp_desglose_unidades = control
                tlp_desglose_unidades.Controls.Remove(tlp_desglose_unidades.GetControlFromPosition(0, 1)) ' Eliminamos el desglose anterior ya que vamos a meter uno nuevo filtrado con consulta_sql_buscar
                Exit For
            End If
        Next
        Dim whereFiltroUnidad As String = " WHERE u.f_eliminar IS NULL ORDER BY u.id_unidad;"
        ' The client filter joins units to their contract links and the links to live client
        ' contracts; because the WHERE clause tests c.id_cliente, units without a matching link
        ' get NULL there and drop out, so the left joins behave as inner joins. DISTINCT keeps one
        ' button per unit when it is linked to several contracts of the same client.
        If filtro <> 0 Then
            whereFiltroUnidad = " LEFT JOIN DodoM_norravex_contrato_unidad as cu on cu.id_unidad=u.id_unidad and cu.f_eliminar IS NULL
LEFT JOIN DodoM_contrato_cliente as c on c.id_contrato_cliente=cu.id_contrato_cliente and c.f_eliminar IS NULL
WHERE u.f_eliminar IS NULL AND c.id_cliente = " & filtro & " ORDER BY u.id_unidad;"
        End If
        ' The unit code is upper-cased in the query, so button names and labels show it in
        ' capitals whatever case it was saved in.
        Dim consulta_sql_buscar As String = "SELECT DISTINCT u.id_unidad, UPPER(u.cod_unidad) as cod_unidad FROM DodoM_norravex_unidad as u " & whereFiltroUnidad
        Dim dtb_unidades_buscar As DataTable
        dtb_unidades_buscar = funciones.Consulta_datatable(consulta_sql_buscar)

        Dim tlp_unidad As New TableLayoutPanel
        tlp_unidad.Location = New Point(1, 1)
        tlp_unidad.Name = "tlp_unidad"
        tlp_unidad.ColumnCount = 2
        ' Rows are 1 + Int(count / 2): 5 units give 1 + Int(2.5) = 3 rows filled as (0,0), (1,0),
        ' (0,1), (1,1), (0,2); 4 units also give 3 rows with the last left empty; no units give a
        ' single empty row.
        tlp_unidad.RowCount = 1 + Int(dtb_unidades_buscar.Rows.Count / tlp_unidad.ColumnCount)
        tlp_unidad.AutoSize = True
        tlp_unidad.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_unidad.RowCount - 1
            tlp_unidad.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_unidad.RowCount))
        Next
        For col = 0 To tlp_unidad.ColumnCount - 1
            tlp_unidad.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_unidad.ColumnCount))
        Next
        tlp_unidad.Dock = DockStyle.Fill

        Dim fila As Integer = 0
        Dim columna As Integer = 0

        For Each R As Object In dtb_unidades_buscar.Rows
            Dim bt_unidad As New Button
            ' The label starts with the unit id in parentheses; guardar_unidad_contrato_asunto
            ' reads the id back from this label with id_dato.
            bt_unidad = funciones.crear_cuadro_herramienta(5, "bt_" & R("cod_unidad"), "(" & R("id_unidad") & ") " & R("cod_unidad"), 0, 1)
            ' Selection goes through seleccionar_boton_unico, which clears the other buttons of
            ' this same panel, so a click leaves the clicked unit as the one button here with Tag
            ' 1.
            AddHandler bt_unidad.Click, AddressOf seleccionar_boton_unico
            tlp_unidad.Controls.Add(bt_unidad, columna, fila)
            tlp_unidad.SetColumnSpan(bt_unidad, 1)
            columna = columna + 1
            ' After the second column the position wraps to column 0 of the next row.
            If columna = tlp_unidad.ColumnCount Then
                fila = fila + 1
                columna = 0
            End If
        Next

        Return tlp_unidad
    End Function

    ''' <summary>
    ''' Adds the unit typed in the entry box to the catalogue unless a live unit with that code
    ''' exists, then rebuilds the unfiltered list and puts it back in cell (0,1) of the container.
    ''' </summary>
    Private Sub guardar_unidad_contrato_generales(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_guardar_unidad_contrato As New Button
        bt_guardar_unidad_contrato = sender
        'obtenemos el control y texto introducido
        Dim tb_unidad_contrato As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_unidad_contrato_generales)
            If control.Name = "tb_unidad_contrato" Then
                tb_unidad_contrato = control
                Exit For
            End If
        Next
        ' The text is used as typed: only a zero-length text is rejected, and spaces count as
        ' characters and are not trimmed.
        Dim texto_unidad_nueva As String = tb_unidad_contrato.Text

        'Comprobamos si se ha introducido nombre de unidad
        If texto_unidad_nueva.Length = 0 Then
            MsgBox("El nombre introducido no es correcto. Proceso Cancelado")
            Exit Sub
        End If
        'confirmar que no existe la unidad a crear
        If funciones.existe_unidad_contrato(texto_unidad_nueva) = False Then
            'si no existe, la creamos; si sí existe, no hacemos nada
            'creamos un datatable con los valores a insertar
            Dim dtb_unidades As New DataTable
            dtb_unidades.Columns.Add("cod_unidad")
            dtb_unidades.Columns.Add("e_crear")
            dtb_unidades.Columns.Add("f_crear")

            ' The new row carries the code, the current user and the current time.
            dtb_unidades.Rows.Add(texto_unidad_nueva, _auth_id, Now)

            funciones.insert_tabla(dtb_unidades, "DodoM_norravex_unidad")
        Else
            ' Before the code goes inside the quoted literal, backslashes and single quotes are
            ' doubled, so O'K\1 becomes O''K\\1.
            Dim id_unidad = Integer.Parse(funciones.Consulta_string("SELECT id_unidad FROM DodoM_norravex_unidad WHERE f_eliminar IS NULL AND cod_unidad = '" & texto_unidad_nueva.Replace("\", "\\").Replace("'", "''") & "';", "id_unidad"))
        End If

        Dim tlp_unidades As New TableLayoutPanel
        ' Passing 0 lists every live unit again, so a client filter applied earlier is dropped
        ' after saving.
        tlp_unidades = tlp_desglose_unidades_contrato_generales(0)

        Dim tlp_unidad_contrato_generales As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato_generales)
            If control.Name = "tlp_unidad_contrato_generales" Then
                tlp_unidad_contrato_generales = control
                ' The new list goes back into the cell the builder emptied, and the span is set
                ' again because a newly added control starts with a column span of 1.
                tlp_unidad_contrato_generales.Controls.Add(tlp_unidades, 0, 1) 'añadimos el desglose a la columna 0 fila 1
                tlp_unidad_contrato_generales.SetColumnSpan(tlp_unidades, 11)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the general unit list without a client filter and puts it back in cell (0,1), so
    ''' units added since appear and any client filter is cleared.
    ''' </summary>
    Private Sub actualizar_unidad_contrato_generales(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_actualizar_unidad_contrato As New Button
        bt_actualizar_unidad_contrato = sender

        Dim tlp_unidades As New TableLayoutPanel
        tlp_unidades = tlp_desglose_unidades_contrato_generales(0)

        Dim tlp_unidad_contrato_generales As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato_generales)
            If control.Name = "tlp_unidad_contrato_generales" Then
                tlp_unidad_contrato_generales = control
                tlp_unidad_contrato_generales.Controls.Add(tlp_unidades, 0, 1) 'añadimos el desglose a la columna 0 fila 1
                tlp_unidad_contrato_generales.SetColumnSpan(tlp_unidades, 11)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Limits the general unit list to units linked to a live contract of the client typed in the
    ''' client box; an empty id stops with the cancellation message.
    ''' </summary>
    Private Sub aplicar_filtro_cliente_a_unidad_contrato_generales(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_filtrar_unidad_contrato As New Button
        bt_filtrar_unidad_contrato = sender

        Dim tb_cliente_gb As New TextBox
        Dim cliente_seleccionado As String = ""
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_cliente)
            If control.Name = "tb_clientes" Then
                tb_cliente_gb = control
                cliente_seleccionado = funciones.id_dato(tb_cliente_gb.Text)
                Exit For
            End If
        Next

        If (cliente_seleccionado.Length = 0) Then
            MsgBox("El nombre introducido no es correcto. Proceso Cancelado")
            Exit Sub
        Else
            Dim tlp_unidades As New TableLayoutPanel
            ' The id text is passed to an Integer parameter and converted implicitly, so it must
            ' be numeric; an id of "0" would list every unit, since 0 means no filter in the
            ' builder.
            tlp_unidades = tlp_desglose_unidades_contrato_generales(cliente_seleccionado)

            Dim tlp_unidad_contrato_generales As New TableLayoutPanel
            For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato_generales)
                If control.Name = "tlp_unidad_contrato_generales" Then
                    tlp_unidad_contrato_generales = control
                    tlp_unidad_contrato_generales.Controls.Add(tlp_unidades, 0, 1) 'añadimos el desglose a la columna 0 fila 1
                    tlp_unidad_contrato_generales.SetColumnSpan(tlp_unidades, 11)
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the area of units linked to the matter's contract: a 40-pixel toolbar with save in
    ''' column 0, delete in 1 and refresh in 2, and below it the list from
    ''' tlp_desglose_unidades_contrato_asunto. The container is named tlp_unidad_contrato, which is
    ''' how the link and refresh handlers find it to replace the list in cell (0,1).
    ''' </summary>
    Public Function cargar_unidades_contrato_asunto(ByVal id_asunto As Integer) As TableLayoutPanel

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tooltip As New ToolTip

        Dim tlp_unidad_contrato As New TableLayoutPanel
        tlp_unidad_contrato.Location = New Point(1, 1)
        tlp_unidad_contrato.Name = "tlp_unidad_contrato"
        tlp_unidad_contrato.ColumnCount = 11
        tlp_unidad_contrato.RowCount = 2
        tlp_unidad_contrato.AutoSize = True
        tlp_unidad_contrato.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_unidad_contrato.RowCount - 1
            If i = 0 Then
                tlp_unidad_contrato.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
            Else
                tlp_unidad_contrato.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_unidad_contrato.RowCount))
            End If
        Next
        For col = 0 To tlp_unidad_contrato.ColumnCount - 1
            tlp_unidad_contrato.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_unidad_contrato.ColumnCount))
        Next
        tlp_unidad_contrato.Dock = DockStyle.Fill

        Dim bt_eliminar_unidad_contrato As New Button
        bt_eliminar_unidad_contrato = funciones.crear_cuadro_herramienta(5, "bt_eliminar_unidad_contrato", "", "Elimina la unidad de contrato seleccionada", 1)
        Dim icono As String = "menos1"
        bt_eliminar_unidad_contrato.TextAlign = ContentAlignment.BottomCenter
        bt_eliminar_unidad_contrato.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_eliminar_unidad_contrato.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_unidad_contrato.TextImageRelation = TextImageRelation.ImageAboveText

        Dim bt_guardar_unidad_contrato As New Button
        bt_guardar_unidad_contrato = funciones.crear_cuadro_herramienta(5, "bt_guardar_unidad_contrato", "", "Crear una unidad de contrato nueva", 1)
        icono = "mas1"
        bt_guardar_unidad_contrato.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_guardar_unidad_contrato.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_unidad_contrato.TextImageRelation = TextImageRelation.ImageAboveText
        ' Save links the unit selected in the general list to the matter's contract.
        AddHandler bt_guardar_unidad_contrato.Click, AddressOf guardar_unidad_contrato_asunto

        Dim bt_actualizar_unidad_contrato As New Button
        bt_actualizar_unidad_contrato = funciones.crear_cuadro_herramienta(5, "bt_actualizar_unidad_contrato", "", "Crear una unidad de contrato nueva", 1)
        icono = "actualizar1"
        bt_actualizar_unidad_contrato.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_actualizar_unidad_contrato.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_unidad_contrato.TextImageRelation = TextImageRelation.ImageAboveText
        ' Refresh runs the same routine as the matter box's LostFocus, so it also reads the matter
        ' box and can switch _asunto, the title and the captions.
        AddHandler bt_actualizar_unidad_contrato.Click, AddressOf actualizar_unidad_contrato_asunto

        Dim tlp_unidades As New TableLayoutPanel
        ' The list is built for the field _asunto, so at load it shows the units of the matter
        ' passed in by the caller.
        tlp_unidades = tlp_desglose_unidades_contrato_asunto(_asunto)

        tlp_unidad_contrato.Controls.Add(bt_guardar_unidad_contrato, 0, 0)
        tlp_unidad_contrato.Controls.Add(bt_actualizar_unidad_contrato, 2, 0)
        tlp_unidad_contrato.Controls.Add(bt_eliminar_unidad_contrato, 1, 0)
        tlp_unidad_contrato.Controls.Add(tlp_unidades, 0, 1) 'añadimos el desglose a la columna 0 fila 1
        tlp_unidad_contrato.SetColumnSpan(tlp_unidades, 11)

        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_unidad_contrato)
            Dim bt_guardado As New Button
            bt_guardado = control
            tooltip.SetToolTip(bt_guardado, bt_guardado.Tag)
        Next

        Return tlp_unidad_contrato
    End Function

    ''' <summary>
    ''' Rebuilds the two-column list of units linked to the contracts of matter id_asunto, labelled
    ''' "(id_contrato_unidad) CODE"; unlike the general list, the number in the label is the id of
    ''' the link row, not of the unit. It removes the old list from cell (0,1) of
    ''' tlp_unidad_contrato and leaves placing the returned panel to the caller.
    ''' </summary>
    Public Function tlp_desglose_unidades_contrato_asunto(ByVal id_asunto As Integer) As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        'se crea el tlp de las unidades
        Dim tlp_desglose_unidades As New TableLayoutPanel

        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato_asunto)
            If control.Name = "tlp_unidad_contrato" Then
                tlp_desglose_unidades = control
                tlp_desglose_unidades.Controls.Remove(tlp_desglose_unidades.GetControlFromPosition(0, 1)) ' Eliminamos el desglose anterior ya que vamos a meter uno nuevo filtrado con consulta_sql_buscar
                Exit For
            End If
        Next
        ' Live links are joined to their client contract to filter by matter and to the unit for
        ' its code; DISTINCT removes repeated link and code pairs.
        Dim consulta_sql_buscar As String = "SELECT DISTINCT c.id_contrato_unidad, UPPER(u.cod_unidad) as cod_unidad FROM DodoM_norravex_contrato_unidad as c 
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_contrato_cliente=c.id_contrato_cliente 
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad WHERE c.f_eliminar IS NULL AND cc.id_asunto = " & id_asunto & ";"
        Dim dtb_unidades_buscar As DataTable
        dtb_unidades_buscar = funciones.Consulta_datatable(consulta_sql_buscar)

        Dim tlp_unidad As New TableLayoutPanel
        tlp_unidad.Location = New Point(1, 1)
        ' Both unit lists name their panel tlp_unidad; the one found is decided by the group box
        ' each lookup starts from.
        tlp_unidad.Name = "tlp_unidad"
        tlp_unidad.ColumnCount = 2
        ' Same row rule as the general list, 1 + Int(count / 2): 3 links give 2 rows.
        tlp_unidad.RowCount = 1 + Int(dtb_unidades_buscar.Rows.Count / tlp_unidad.ColumnCount)
        tlp_unidad.AutoSize = True
        tlp_unidad.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_unidad.RowCount - 1
            tlp_unidad.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_unidad.RowCount))
        Next
        For col = 0 To tlp_unidad.ColumnCount - 1
            tlp_unidad.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_unidad.ColumnCount))
        Next
        tlp_unidad.Dock = DockStyle.Fill

        Dim fila As Integer = 0
        Dim columna As Integer = 0

        For Each R As Object In dtb_unidades_buscar.Rows
            Dim bt_unidad As New Button
            bt_unidad = funciones.crear_cuadro_herramienta(5, "bt_" & R("cod_unidad"), "(" & R("id_contrato_unidad") & ") " & R("cod_unidad"), 0, 1)
            AddHandler bt_unidad.Click, AddressOf seleccionar_boton_unico
            tlp_unidad.Controls.Add(bt_unidad, columna, fila)
            tlp_unidad.SetColumnSpan(bt_unidad, 1)
            columna = columna + 1
            If columna = tlp_unidad.ColumnCount Then
                fila = fila + 1
                columna = 0
            End If
        Next

        Return tlp_unidad
    End Function

    ''' <summary>
    ''' Links the unit selected in the general list to the client contract of the matter and client
    ''' typed in their boxes, unless that link is already live, then rebuilds the matter's unit list
    ''' for the typed matter.
    ''' </summary>
    Private Sub guardar_unidad_contrato_asunto(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_guardar_unidad_contrato As New Button
        bt_guardar_unidad_contrato = sender

        Dim tlp_unidades As New TableLayoutPanel
        ' The general list is found by the name tlp_unidad inside gb_unidad_contrato_generales;
        ' the matter's own list carries the same name but lives in another group box.
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato_generales)
            If control.Name = "tlp_unidad" Then
                tlp_unidades = control
                Exit For
            End If
        Next
        'obtenemos la unidad seleccionada
        Dim bt_unidad_a_guardar As New Button
        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_unidades)
            If control.Tag = 1 Then
                bt_unidad_a_guardar = control
                Exit For
            End If
        Next
        ' When no button has Tag 1 the placeholder button created above is still the one held; its
        ' Tag is Nothing, which is the sign that no unit was selected.
        If IsNothing(bt_unidad_a_guardar.Tag) Then
            MsgBox("No ha seleccionado unidad. Proceso Cancelado")
            Exit Sub
        End If

        ' General list labels carry the unit id, so this is the id_unidad stored in the link row.
        Dim id_unidad As String = funciones.id_dato(bt_unidad_a_guardar.Text)

        'Recuperamos el id del asunto introducido
        Dim tb_asunto As New TextBox
        Dim id_asunto As Integer = -1
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_asunto)
            If control.Name = "tb_asuntos" Then
                tb_asunto = control
                ' The id text is converted implicitly to Integer, so the matter box must hold an
                ' entry whose id is numeric.
                id_asunto = funciones.id_dato(tb_asunto.Text)
                Exit For
            End If
        Next

        'Recuperamos el id del cliente introducido
        Dim tb_cliente As New TextBox
        Dim id_cliente As Integer = -1
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_cliente)
            If control.Name = "tb_clientes" Then
                tb_cliente = control
                id_cliente = funciones.id_dato(tb_cliente.Text)
                Exit For
            End If
        Next

        'recuperamos el contrato de cliente del asunto
        Dim id_contrato_cliente As String = funciones.Consulta_string("SELECT c.id_contrato_cliente FROM DodoM_contrato_cliente as c WHERE c.f_eliminar IS NULL AND c.id_cliente = " & id_cliente & " AND c.id_asunto = " & id_asunto & ";", "id_contrato_cliente")

        'confirmar que no existe la unidad a asignar al contrato de cliente
        If funciones.existe_unidad_contrato_asunto(id_contrato_cliente, id_unidad) = False Then
            'creamos un datatable con los valores a insertar
            Dim dtb_unidades As New DataTable
            ' The contract id in this row comes from a lookup that must match both the client and
            ' the matter typed in the boxes; a client box holding another client gives an empty
            ' id, and existe_unidad_contrato_asunto is checked against that same id.
            dtb_unidades.Columns.Add("id_contrato_cliente")
            dtb_unidades.Columns.Add("id_unidad")
            dtb_unidades.Columns.Add("e_crear")
            dtb_unidades.Columns.Add("f_crear")

            dtb_unidades.Rows.Add(id_contrato_cliente, id_unidad, _auth_id, Now)
            id_unidad = funciones.insert_tabla(dtb_unidades, "DodoM_norravex_contrato_unidad")
        Else
            ' When the link already exists its row id is looked up and the user is told the save
            ' was cancelled; the list is still rebuilt below.
            id_unidad = Integer.Parse(funciones.Consulta_string("SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad WHERE f_eliminar IS NULL AND id_contrato_cliente = " & id_contrato_cliente & " AND id_unidad = " & id_unidad & ";", "id_contrato_unidad"))
            MsgBox("Ya existe la unidad indicada en el asunto. Proceso Cancelado")
        End If

        Dim tlp_tlp_unidades As New TableLayoutPanel
        ' The rebuild uses the id from the matter box, not _asunto, so the list shows the matter
        ' the link was saved for.
        tlp_tlp_unidades = tlp_desglose_unidades_contrato_asunto(id_asunto)

        Dim tlp_unidad_contrato As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato_asunto)
            If control.Name = "tlp_unidad_contrato" Then
                tlp_unidad_contrato = control
                tlp_unidad_contrato.Controls.Add(tlp_tlp_unidades, 0, 1) 'añadimos el desglose a la columna 0 fila 1
                tlp_unidad_contrato.SetColumnSpan(tlp_tlp_unidades, 11)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Takes the matter id from the matter box, makes it the form's current matter and refreshes
    ''' the title, the captions of the unit and phase group boxes, and the list of units linked to
    ''' that matter. It runs on the matter box's LostFocus, after seleccionar_asunto, and on the
    ''' refresh button of the matter's units.
    ''' </summary>
    Private Sub actualizar_unidad_contrato_asunto(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'Recuperamos el id del asunto introducido
        Dim tb_asunto As New TextBox
        Dim id_asunto As Integer = -1
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_asunto)
            If control.Name = "tb_asuntos" Then
                tb_asunto = control
                ' A non-numeric id leaves the whole method at once, so _asunto, the title and the
                ' list keep their previous state.
                If Not Integer.TryParse(funciones.id_dato(tb_asunto.Text), id_asunto) Then Exit Sub
                ' From here on every Funciones and Consultas the form builds, and the phase
                ' breakdown query, use the new matter id.
                _asunto = id_asunto
                nombre_asunto = funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
                ' The whole title is replaced, dropping the text set at load.
                Me.Text = "Configurar Asunto " & nombre_asunto
                Exit For
            End If
        Next

        Dim tlp_tlp_unidades As New TableLayoutPanel
        tlp_tlp_unidades = tlp_desglose_unidades_contrato_asunto(id_asunto)


        Dim tlp_unidad_contrato As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato_asunto)
            If control.Name = "tlp_unidad_contrato" Then
                tlp_unidad_contrato = control
                tlp_unidad_contrato.Controls.Add(tlp_tlp_unidades, 0, 1)
                tlp_unidad_contrato.SetColumnSpan(tlp_tlp_unidades, 11)

                gb_unidad_contrato_asunto.Text = "Unidad Contrato Asunto " & nombre_asunto
                ' Only the captions change here; the phase breakdown already on screen stays until
                ' an equipment type is clicked or a phase toolbar button reloads it.
                gb_fases.Text = "Fases Tipo Equipo Asunto " & nombre_asunto

                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a four-column grid with one button per live equipment type, labelled "(id) code",
    ''' used to pick the type whose phases the matter area shows and edits.
    ''' </summary>
    Public Function cargar_equipos() As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tooltip As New ToolTip

        Dim consulta_tipo_equipos As String = "SELECT t.id_tipo_equipo, t.cod_tipo_equipo FROM DodoM_norravex_tipo_equipo as t WHERE t.f_eliminar IS NULL;"
        Dim dtb_equipos_buscar As DataTable
        dtb_equipos_buscar = funciones.Consulta_datatable(consulta_tipo_equipos)

        Dim tlp_tipos_equipos As New TableLayoutPanel
        tlp_tipos_equipos.Location = New Point(1, 1)
        tlp_tipos_equipos.Name = "tlp_tipos_equipos"
        tlp_tipos_equipos.ColumnCount = 4
        ' Rows are 1 + Int(count / 4): 9 types give 3 rows of 4, 4 and 1 buttons; 8 types also
        ' give 3 rows with the last empty.
        tlp_tipos_equipos.RowCount = 1 + Int(dtb_equipos_buscar.Rows.Count / tlp_tipos_equipos.ColumnCount)
        tlp_tipos_equipos.AutoSize = True
        tlp_tipos_equipos.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_tipos_equipos.RowCount - 1
            tlp_tipos_equipos.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_tipos_equipos.RowCount))
        Next
        For col = 0 To tlp_tipos_equipos.ColumnCount - 1
            tlp_tipos_equipos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tipos_equipos.ColumnCount))
        Next
        tlp_tipos_equipos.Dock = DockStyle.Fill

        Dim fila As Integer = 0
        Dim columna As Integer = 0

        For Each R As Object In dtb_equipos_buscar.Rows
            Dim bt_tipo_equipo As New Button
            ' These buttons are named by the bare code, without the "bt_" prefix the other lists
            ' use; the label carries the type id that the phase methods read back with id_dato.
            bt_tipo_equipo = funciones.crear_cuadro_herramienta(5, R("cod_tipo_equipo"), "(" & R("id_tipo_equipo") & ") " & R("cod_tipo_equipo"), 0, 1)
            AddHandler bt_tipo_equipo.Click, AddressOf seleccionar_boton_unico
            ' The three Click handlers run in the order added: seleccionar_boton_unico first sets
            ' Tag 1 on the clicked type, then ejecutar_cargar_fases_asunto reads that Tag to pick
            ' the type, then the total is recomputed from the new breakdown. The last two take no
            ' parameters, which Visual Basic accepts through relaxed delegate conversion.
            AddHandler bt_tipo_equipo.Click, AddressOf ejecutar_cargar_fases_asunto
            AddHandler bt_tipo_equipo.Click, AddressOf ejecutar_sumar_porcentaje_fases
            tlp_tipos_equipos.Controls.Add(bt_tipo_equipo, columna, fila)
            columna = columna + 1
            If columna = tlp_tipos_equipos.ColumnCount Then
                fila = fila + 1
                columna = 0
            End If
        Next

        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_tipos_equipos)
            Dim bt_guardado As New Button
            bt_guardado = control
            ' The tooltip repeats the full label, which a narrow button may cut off.
            tooltip.SetToolTip(bt_guardado, bt_guardado.Text)
        Next

        Return tlp_tipos_equipos
    End Function

    ''' <summary>
    ''' Builds the phase catalogue area: a 40-pixel toolbar with clear, entry box, save, delete,
    ''' refresh and search buttons and a check box that limits the search to the selected equipment
    ''' type, and below it the list of live phases. The container is named tlp_fases_generales, and
    ''' the list in its cell (0,1) is named tlp_desglose_fases_generales, the name
    ''' guardar_fase_asunto searches for.
    ''' </summary>
    Public Function cargar_fases_generales() As TableLayoutPanel

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tooltip As New ToolTip

        Dim tlp_fases_generales As New TableLayoutPanel
        tlp_fases_generales.Location = New Point(1, 1)
        tlp_fases_generales.Name = "tlp_fases_generales"
        tlp_fases_generales.ColumnCount = 11
        tlp_fases_generales.RowCount = 2
        tlp_fases_generales.AutoSize = True
        tlp_fases_generales.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_fases_generales.RowCount - 1
            If i = 0 Then
                tlp_fases_generales.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
            Else
                tlp_fases_generales.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_fases_generales.RowCount))
            End If
        Next
        ' Eleven equal columns: clear in 0, entry box spanning 1 to 5, save in 6, delete in 7,
        ' refresh in 8, search in 9 and the equipment-type check box in 10.
        For col = 0 To tlp_fases_generales.ColumnCount - 1
            tlp_fases_generales.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_fases_generales.ColumnCount))
        Next
        tlp_fases_generales.Dock = DockStyle.Fill

        Dim tb_fases As New TextBox
        tb_fases = funciones.crear_cuadro_herramienta(2, "tb_fases", "", "Introduce la fase que vas a crear", 1) 'creamos la textbox
        tb_fases.Multiline = True
        tb_fases.Font = New Font("arial", 14, FontStyle.Bold)

        Dim bt_eliminar_fases As New Button
        bt_eliminar_fases = funciones.crear_cuadro_herramienta(5, "bt_eliminar_fases", "", "Elimina la fase seleccionada", 1)
        Dim icono As String = "menos1"
        bt_eliminar_fases.TextAlign = ContentAlignment.BottomCenter
        bt_eliminar_fases.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_eliminar_fases.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_fases.TextImageRelation = TextImageRelation.ImageAboveText

        Dim bt_guardar_fases As New Button
        bt_guardar_fases = funciones.crear_cuadro_herramienta(5, "bt_guardar_fases", "", "Crear una fase nueva", 1)
        icono = "mas1"
        bt_guardar_fases.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_guardar_fases.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_fases.TextImageRelation = TextImageRelation.ImageAboveText
        ' Save adds the typed phase to the catalogue when no live phase has that code.
        AddHandler bt_guardar_fases.Click, AddressOf guardar_fases_generales

        Dim bt_buscar_fases As New Button
        bt_buscar_fases = funciones.crear_cuadro_herramienta(5, "bt_buscar_fases", "", "Filtra las fases que contengan el texto indicado", 1)
        icono = "lupa"
        bt_buscar_fases.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_buscar_fases.BackgroundImageLayout = ImageLayout.Zoom
        bt_buscar_fases.TextImageRelation = TextImageRelation.ImageAboveText
        ' Search filters the list by the typed text and, when the check box is ticked, by the
        ' selected equipment type.
        AddHandler bt_buscar_fases.Click, AddressOf buscar_fases_generales

        Dim bt_actualizar_fases As New Button
        bt_actualizar_fases = funciones.crear_cuadro_herramienta(5, "bt_actualizar_fases", "", "Crear una fase nueva", 1)
        icono = "actualizar1"
        bt_actualizar_fases.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_actualizar_fases.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_fases.TextImageRelation = TextImageRelation.ImageAboveText
        ' Refresh lists every live phase again and clears the entry box and the check box.
        AddHandler bt_actualizar_fases.Click, AddressOf actualizar_fases_generales

        Dim bt_limpiar_fases_generales As New Button
        bt_limpiar_fases_generales = funciones.crear_cuadro_herramienta(5, "bt_limpiar_fases", "", "Limpia el cuadro de texto", 1)
        icono = "limpiar"
        bt_limpiar_fases_generales.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_limpiar_fases_generales.BackgroundImageLayout = ImageLayout.Zoom
        bt_limpiar_fases_generales.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_limpiar_fases_generales.Click, AddressOf limpiar_textbox

        Dim ck_tipo_equipo As New CheckBox
        ' The check box takes effect only when the search button is pressed; ticking it does not
        ' rebuild the list by itself.
        ck_tipo_equipo = funciones.crear_cuadro_herramienta(6, "ck_tipo_equipo", "Eq", "Indica si se filtra la busqueda por tipo de equipo seleccionado", 1)

        Dim seleccionar_tipos_equipos As String = ""

        Dim tlp_fases As New TableLayoutPanel
        ' An empty filter lists every live phase; at this point the container is not yet in
        ' gb_fases_generales, so no earlier list is removed.
        tlp_fases = crear_tlp_desglose_fases_generales(seleccionar_tipos_equipos)

        tlp_fases_generales.Controls.Add(bt_limpiar_fases_generales, 0, 0)
        tlp_fases_generales.Controls.Add(tb_fases, 1, 0)
        tlp_fases_generales.SetColumnSpan(tb_fases, 5)
        tlp_fases_generales.Controls.Add(bt_guardar_fases, 6, 0)
        tlp_fases_generales.Controls.Add(bt_actualizar_fases, 8, 0)
        tlp_fases_generales.Controls.Add(bt_eliminar_fases, 7, 0)
        tlp_fases_generales.Controls.Add(bt_buscar_fases, 9, 0)
        tlp_fases_generales.Controls.Add(ck_tipo_equipo, 10, 0)
        tlp_fases_generales.Controls.Add(tlp_fases, 0, 1) 'añadimos el desglose a la columna 0 fila 1
        tlp_fases_generales.SetColumnSpan(tlp_fases, 11)

        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_fases)
            Dim bt_guardado As New Button
            bt_guardado = control
            tooltip.SetToolTip(bt_guardado, bt_guardado.Text)
        Next

        Return tlp_fases_generales
    End Function

    ''' <summary>
    ''' Rebuilds the one-column list of phase buttons labelled "(id_fase) code". filtro_buscar is
    ''' raw SQL placed after the deletion test and before ORDER BY, so callers pass either an empty
    ''' string or a fragment starting with AND or HAVING. The old list in cell (0,1) of
    ''' tlp_fases_generales is removed and the caller places the new one.
    ''' </summary>
    Public Function crear_tlp_desglose_fases_generales(ByVal filtro_buscar As String) As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        'se crea el tlp de las fases
        Dim tlp_desglose_fases As New TableLayoutPanel

        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases_generales)
            If control.Name = "tlp_fases_generales" Then
                tlp_desglose_fases = control
                tlp_desglose_fases.Controls.Remove(tlp_desglose_fases.GetControlFromPosition(0, 1)) ' Eliminamos el desglose anterior ya que vamos a meter uno nuevo filtrado con consulta_sql_buscar
                Exit For
            End If
        Next


        ' The left join to the phase and equipment links lets an equipment-type filter test
        ' e.id_tipo_equipo; DISTINCT keeps one row per phase when a phase is linked several times.
        Dim consulta_sql_buscar As String = "SELECT DISTINCT f.id_fase, f.cod_fase FROM DodoM_norravex_fases as f 
LEFT JOIN DodoM_norravex_fases_tipo_equipo as e on e.id_fase=f.id_fase 
WHERE f.f_eliminar IS NULL " & filtro_buscar & " ORDER BY f.cod_fase ASC;"
        Dim dtb_equipos_buscar As DataTable
        dtb_equipos_buscar = funciones.Consulta_datatable(consulta_sql_buscar)

        Dim tlp_fases As New TableLayoutPanel
        tlp_fases.Location = New Point(1, 1)
        ' This name is what guardar_fase_asunto searches for inside gb_fases_generales to find the
        ' selected phase.
        tlp_fases.Name = "tlp_desglose_fases_generales"
        tlp_fases.ColumnCount = 1
        ' With one column the row count is 1 + count: 12 phases give 13 rows of 40 pixels, and
        ' AutoScroll lets the panel scroll when they do not fit.
        tlp_fases.RowCount = 1 + Int(dtb_equipos_buscar.Rows.Count / tlp_fases.ColumnCount)
        tlp_fases.AutoSize = True
        tlp_fases.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_fases.RowCount - 1
            tlp_fases.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        Next
        For col = 0 To tlp_fases.ColumnCount - 1
            tlp_fases.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_fases.ColumnCount))
        Next
        tlp_fases.Dock = DockStyle.Fill
        tlp_fases.AutoScroll = True

        Dim fila As Integer = 0
        Dim columna As Integer = 0

        For Each R As Object In dtb_equipos_buscar.Rows
            Dim bt_fase As New Button
            bt_fase = funciones.crear_cuadro_herramienta(5, "bt_" & R("cod_fase"), "(" & R("id_fase") & ") " & R("cod_fase"), 0, 1)
            AddHandler bt_fase.Click, AddressOf seleccionar_boton_unico
            tlp_fases.Controls.Add(bt_fase, columna, fila)
            ' One phase per row; the column index stays at 0.
            fila = fila + 1
        Next

        Return tlp_fases

    End Function

    ''' <summary>
    ''' Adds the phase typed in the entry box to the catalogue unless a live phase with the same
    ''' code exists, then rebuilds the unfiltered list and puts it back in cell (0,1).
    ''' </summary>
    Private Sub guardar_fases_generales(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_guardar_fases As New Button
        bt_guardar_fases = sender
        'obtenemos el control y texto introducido
        Dim tb_fases As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_fases_generales)
            If control.Name = "tb_fases" Then
                tb_fases = control
                Exit For
            End If
        Next
        ' Only a zero-length text is rejected below; the text is not trimmed.
        Dim fase As String = tb_fases.Text

        'Comprobamos si se ha introducido nombre de fase
        If fase.Length = 0 Then
            MsgBox("El nombre introducido no es correcto. Proceso Cancelado")
            Exit Sub
        End If
        'confirmar que no existe la fase a crear
        If funciones.existe_fase(fase) = False Then
            'si no existe, la creamos; si sí existe, no hacemos nada
            'creamos un datatable con los valores a insertar
            Dim dtb_unidades As New DataTable
            dtb_unidades.Columns.Add("cod_fase")
            dtb_unidades.Columns.Add("is_soldada")
            dtb_unidades.Columns.Add("is_ensayos")
            dtb_unidades.Columns.Add("is_prefabricacion")
            dtb_unidades.Columns.Add("e_crear")
            dtb_unidades.Columns.Add("f_crear")
            ' New phases start with the three flag columns at 0, plus the current user and time.
            dtb_unidades.Rows.Add(fase, 0, 0, 0, _auth_id, Now)


            funciones.insert_tabla(dtb_unidades, "DodoM_norravex_fases")
        Else
            ' Same escaping as for units: backslashes and single quotes are doubled before the
            ' code goes inside the quoted literal.
            Dim id_unidad = Integer.Parse(funciones.Consulta_string("SELECT id_fase FROM DodoM_norravex_fases WHERE f_eliminar IS NULL AND cod_fase = '" & fase.Replace("\", "\\").Replace("'", "''") & "';", "id_fase"))
        End If

        Dim seleccionar_tipos_equipos As String = ""

        Dim tlp_fases As New TableLayoutPanel
        ' An empty filter drops any search in force, so the rebuilt list shows every live phase
        ' again.
        tlp_fases = crear_tlp_desglose_fases_generales(seleccionar_tipos_equipos)

        Dim tlp_fases_generales As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases_generales)
            If control.Name = "tlp_fases_generales" Then
                tlp_fases_generales = control
                tlp_fases_generales.Controls.Add(tlp_fases, 0, 1) 'añadimos el desglose a la columna 0 fila 1
                tlp_fases_generales.SetColumnSpan(tlp_fases, 11)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the phase list with no filter, puts it back in cell (0,1), then clears the entry
    ''' box and unticks the equipment-type check box so the toolbar matches the unfiltered list.
    ''' </summary>
    Private Sub actualizar_fases_generales(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_buscar_fases As New Button
        bt_buscar_fases = sender
        'obtenemos el control y texto introducido
        Dim tb_fases As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_fases_generales)
            If control.Name = "tb_fases" Then
                tb_fases = control
                Exit For
            End If
        Next
        Dim ck_tipo_equipo As New CheckBox
        For Each control As CheckBox In funciones.ObtenerControles(Of CheckBox)(gb_fases_generales)
            If control.Name = "ck_tipo_equipo" Then
                ck_tipo_equipo = control
                Exit For
            End If
        Next


        Dim seleccionar_tipos_equipos As String = ""

        Dim tlp_fases As New TableLayoutPanel
        tlp_fases = crear_tlp_desglose_fases_generales(seleccionar_tipos_equipos)


        Dim tlp_fases_generales As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases_generales)
            If control.Name = "tlp_fases_generales" Then
                tlp_fases_generales = control
                tlp_fases_generales.Controls.Add(tlp_fases, 0, 1) 'añadimos el desglose a la columna 0 fila 1
                tlp_fases_generales.SetColumnSpan(tlp_fases, 11)

                ' Clearing happens only once the container has been found and the list placed.
                tb_fases.ResetText()
                ck_tipo_equipo.Checked = False
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the phase list filtered by the text in the entry box and, when the check box is
    ''' ticked and an equipment type is selected, by that type's links.
    ''' </summary>
    Private Sub buscar_fases_generales(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_buscar_fases As New Button
        bt_buscar_fases = sender
        'obtenemos el control y texto introducido
        Dim tb_fases As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_fases_generales)
            If control.Name = "tb_fases" Then
                tb_fases = control
                Exit For
            End If
        Next
        Dim ck_tipo_equipo As New CheckBox
        For Each control As CheckBox In funciones.ObtenerControles(Of CheckBox)(gb_fases_generales)
            If control.Name = "ck_tipo_equipo" Then
                ck_tipo_equipo = control
                Exit For
            End If
        Next


        'comprobamos si hay algún checkbox seleccionado
        Dim seleccionar_tipos_equipos As String = ""
        If ck_tipo_equipo.Checked Then
            Dim bt_tipo_equipo_pintado As New Button
            ' Set to Nothing so the IsNothing test below can tell that no selected type was found;
            ' the other lookups keep a new Button as placeholder instead.
            bt_tipo_equipo_pintado = Nothing
            For Each control As Button In funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
                If control.Tag = 1 Then
                    bt_tipo_equipo_pintado = control
                    Exit For
                End If
            Next
            If Not IsNothing(bt_tipo_equipo_pintado) Then
                ' With type 3 selected the fragment is " AND e.id_tipo_equipo = 3 "; with the box
                ' ticked but no type selected it stays empty and only the text filter applies.
                seleccionar_tipos_equipos = " AND e.id_tipo_equipo = " & funciones.id_dato(bt_tipo_equipo_pintado.Text) & " "
            End If
        End If

        ' The text filter is appended as a HAVING clause on the selected code: typing sold with
        ' type 3 selected gives " AND e.id_tipo_equipo = 3  HAVING f.cod_fase LIKE '%sold%'", and
        ' an empty box gives LIKE '%%', which keeps every phase whose code is not NULL.
        ' Backslashes and quotes are doubled first.
        Dim seleccionar_tipos_equipos_y_busqueda As String = seleccionar_tipos_equipos & " HAVING f.cod_fase LIKE '%" & tb_fases.Text.Replace("\", "\\").Replace("'", "''") & "%'"

        Dim tlp_fases As New TableLayoutPanel
        tlp_fases = crear_tlp_desglose_fases_generales(seleccionar_tipos_equipos_y_busqueda)

        Dim tlp_fases_generales As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases_generales)
            If control.Name = "tlp_fases_generales" Then
                tlp_fases_generales = control
                tlp_fases_generales.Controls.Add(tlp_fases, 0, 1) 'añadimos el desglose a la columna 0 fila 1
                tlp_fases_generales.SetColumnSpan(tlp_fases, 11)
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the toolbar of the matter's phase area: save, delete and refresh buttons, boxes for
    ''' the order and weight of the next phase to link, the total box and two further buttons. Cell
    ''' (0,2) is left empty for the breakdown that ejecutar_cargar_fases_asunto places once an
    ''' equipment type is selected, and the name tlp_fases_asunto is how the other phase methods
    ''' find this container.
    ''' </summary>
    Public Function cargar_fases_asunto(ByVal id_asunto As Integer) As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tooltip As New ToolTip


        Dim tlp_fases_asunto As New TableLayoutPanel
        tlp_fases_asunto.Location = New Point(1, 1)
        tlp_fases_asunto.Name = "tlp_fases_asunto"
        tlp_fases_asunto.ColumnCount = 25
        tlp_fases_asunto.RowCount = 3
        tlp_fases_asunto.AutoSize = True
        tlp_fases_asunto.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Rows 0 and 1 are fixed at 25 pixels for the toolbar; row 2 is the only percent row, so
        ' it takes the remaining height.
        For i = 0 To tlp_fases_asunto.RowCount - 1
            If i < 2 Then
                tlp_fases_asunto.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
            Else
                tlp_fases_asunto.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_fases_asunto.RowCount))
            End If
        Next
        ' 25 equal columns: buttons span rows 0 and 1 in columns 0 to 2, labels span columns 3 and
        ' 4, the order and weight boxes sit in column 5, and the total label and box in column 7.
        For col = 0 To tlp_fases_asunto.ColumnCount - 1
            tlp_fases_asunto.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_fases_asunto.ColumnCount))
        Next
        tlp_fases_asunto.Dock = DockStyle.Fill

        Dim bt_eliminar_fases As New Button
        bt_eliminar_fases = funciones.crear_cuadro_herramienta(5, "bt_eliminar_fases", "", "Elimina la fase seleccionada", 1)
        Dim icono As String = "menos1"
        bt_eliminar_fases.TextAlign = ContentAlignment.BottomCenter
        bt_eliminar_fases.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_eliminar_fases.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_fases.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_eliminar_fases.Click, AddressOf eliminar_fase_asunto
        ' Save, delete and refresh each have their action first and
        ' ejecutar_sumar_porcentaje_fases second; handlers run in the order added, so the total is
        ' computed from the breakdown the action has just rebuilt.
        AddHandler bt_eliminar_fases.Click, AddressOf ejecutar_sumar_porcentaje_fases

        Dim bt_guardar_fases As New Button
        bt_guardar_fases = funciones.crear_cuadro_herramienta(5, "bt_guardar_fases", "", "Crear una fase nueva", 1)
        icono = "mas1"
        bt_guardar_fases.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_guardar_fases.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_fases.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_guardar_fases.Click, AddressOf guardar_fase_asunto
        AddHandler bt_guardar_fases.Click, AddressOf ejecutar_sumar_porcentaje_fases

        Dim bt_actualizar_fases As New Button
        bt_actualizar_fases = funciones.crear_cuadro_herramienta(5, "bt_actualizar_fases", "", "Crear una fase nueva", 1)
        icono = "actualizar1"
        bt_actualizar_fases.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_actualizar_fases.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_fases.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_actualizar_fases.Click, AddressOf actualizar_fase_asunto
        AddHandler bt_actualizar_fases.Click, AddressOf ejecutar_sumar_porcentaje_fases

        Dim bt_actualizar_porcentaje As New Button
        bt_actualizar_porcentaje = funciones.crear_cuadro_herramienta(5, "bt_actualizar_porcentajes", "%", "Crear una fase nueva", 1)
        icono = "actualizar1"
        bt_actualizar_porcentaje.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_actualizar_porcentaje.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_porcentaje.TextImageRelation = TextImageRelation.ImageAboveText

        Dim bt_actualizar_orden As New Button
        bt_actualizar_orden = funciones.crear_cuadro_herramienta(5, "bt_actualizar_orden", "º", "Crear una fase nueva", 1)
        icono = "actualizar1"
        bt_actualizar_orden.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_actualizar_orden.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_orden.TextImageRelation = TextImageRelation.ImageAboveText


        Dim lb_peso_fase_a_insertar As New Label
        lb_peso_fase_a_insertar = funciones.crear_cuadro_herramienta(4, "lb_peso_fase_nueva", "Peso Fase (%)", "", 1)
        Dim lb_orden_fase_a_insertar As New Label
        lb_orden_fase_a_insertar = funciones.crear_cuadro_herramienta(4, "lb_orden_fase_nueva", "Orden Fase", "", 1)
        Dim lb_porcentaje_total As New Label
        lb_porcentaje_total = funciones.crear_cuadro_herramienta(4, "lb_porcentaje_total", "% Total", "", 1)

        Dim tb_peso_fase_a_insertar As New TextBox
        tb_peso_fase_a_insertar = funciones.crear_cuadro_herramienta(2, "tb_peso_fase_nueva", "", 0, 1)
        ' The weight box accepts digits and a dot, the order box digits only; in both, Enter moves
        ' focus on.
        AddHandler tb_peso_fase_a_insertar.KeyPress, AddressOf validad_txt_valor_decimal
        Dim tb_orden_fase_a_insertar As New TextBox
        tb_orden_fase_a_insertar = funciones.crear_cuadro_herramienta(2, "tb_orden_fase_nueva", "", 0, 1)
        AddHandler tb_orden_fase_a_insertar.KeyPress, AddressOf validad_txt_valor_integer
        Dim tb_porcentaje_total As New TextBox
        ' The total box is written by ejecutar_sumar_porcentaje_fases after each rebuild and when
        ' a weight box in the breakdown loses focus.
        tb_porcentaje_total = funciones.crear_cuadro_herramienta(2, "tb_porcentaje_total", "", 0, 0)

        tlp_fases_asunto.Controls.Add(bt_guardar_fases, 0, 0)
        tlp_fases_asunto.SetRowSpan(bt_guardar_fases, 2)
        tlp_fases_asunto.Controls.Add(bt_eliminar_fases, 1, 0)
        tlp_fases_asunto.SetRowSpan(bt_eliminar_fases, 2)
        tlp_fases_asunto.Controls.Add(bt_actualizar_fases, 2, 0)
        tlp_fases_asunto.SetRowSpan(bt_actualizar_fases, 2)

        tlp_fases_asunto.Controls.Add(lb_orden_fase_a_insertar, 3, 0)
        tlp_fases_asunto.SetColumnSpan(lb_orden_fase_a_insertar, 2)
        tlp_fases_asunto.Controls.Add(lb_peso_fase_a_insertar, 3, 1)
        tlp_fases_asunto.SetColumnSpan(lb_peso_fase_a_insertar, 2)
        tlp_fases_asunto.Controls.Add(tb_orden_fase_a_insertar, 5, 0)
        tlp_fases_asunto.Controls.Add(tb_peso_fase_a_insertar, 5, 1)
        tlp_fases_asunto.Controls.Add(lb_porcentaje_total, 7, 0)
        tlp_fases_asunto.Controls.Add(tb_porcentaje_total, 7, 1)
        tlp_fases_asunto.Controls.Add(bt_actualizar_porcentaje, 8, 0)
        tlp_fases_asunto.SetRowSpan(bt_actualizar_porcentaje, 2)
        tlp_fases_asunto.Controls.Add(bt_actualizar_orden, 9, 0)
        tlp_fases_asunto.SetRowSpan(bt_actualizar_orden, 2)

        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_fases)
            Dim bt_guardado As New Button
            bt_guardado = control
            tooltip.SetToolTip(bt_guardado, bt_guardado.Text)
        Next

        Return tlp_fases_asunto
    End Function

    ''' <summary>
    ''' Places a fresh breakdown of the matter's phases for the selected equipment type in cell
    ''' (0,2) of tlp_fases_asunto. The old breakdown is removed by desglose_fases_del_asunto itself,
    ''' so this method only adds.
    ''' </summary>
    Private Sub ejecutar_cargar_fases_asunto()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim tlp_fases_asunto As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If control.Name = "tlp_fases_asunto" Then
                tlp_fases_asunto = control
                Exit For
            End If
        Next

        Dim tlp_desglose_fases_asunto As New TableLayoutPanel
        ' The field _asunto is used, so the breakdown shows the matter passed in or last confirmed
        ' by actualizar_unidad_contrato_asunto, which can differ from the text in the matter box.
        tlp_desglose_fases_asunto = desglose_fases_del_asunto(_asunto)
        ' With no equipment type selected there is no breakdown to place.
        If IsNothing(tlp_desglose_fases_asunto) Then
            Exit Sub
        End If
        tlp_fases_asunto.Controls.Add(tlp_desglose_fases_asunto, 0, 2)
        ' The breakdown spans 10 of the 25 columns.
        tlp_fases_asunto.SetColumnSpan(tlp_desglose_fases_asunto, 10)
    End Sub

    ''' <summary>
    ''' Writes the sum of the weight boxes in the current breakdown into tb_porcentaje_total, 0 when
    ''' no breakdown is shown. It has no parameters and is attached to Click and LostFocus events
    ''' through relaxed delegate conversion.
    ''' </summary>
    Private Sub ejecutar_sumar_porcentaje_fases()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim tlp_fases_asunto As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If control.Name = "tlp_fases_asunto" Then
                tlp_fases_asunto = control
                Exit For
            End If
        Next

        Dim tb_porcentaje_total As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_fases_asunto)
            If control.Name = "tb_porcentaje_total" Then
                tb_porcentaje_total = control
                Exit For
            End If
        Next
        Dim tb_peso_fase As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_fases_asunto)
            If control.Name = "tb_peso_fase_nueva" Then
                tb_peso_fase = control
                Exit For
            End If
        Next

        ' The Decimal result is turned into text with the current culture's format when assigned.
        tb_porcentaje_total.Text = sumar_porcentaje_fases()
    End Sub

    ''' <summary>
    ''' Returns a new three-column breakdown of the phases linked to _asunto for the selected
    ''' equipment type, one row per link with a selectable phase button, the weight shown as a
    ''' percentage, and the order. Without a selected type it shows a message and returns Nothing
    ''' before removing anything, so the old breakdown stays; otherwise it removes the old breakdown
    ''' from cell (0,2) and leaves placing the new one to the caller.
    ''' </summary>
    Public Function desglose_fases_del_asunto(ByVal id_asunto As Integer) As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tooltip As New ToolTip

        Dim id_tipo_equipo_seleccionado As Integer = -1
        Dim bt_tipo_equipo_pintado As New Button
        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            If control.Tag = 1 Then
                bt_tipo_equipo_pintado = control
                id_tipo_equipo_seleccionado = funciones.id_dato(bt_tipo_equipo_pintado.Text)
                Exit For
            End If
        Next

        ' The search above stops at the first button with Tag 1; -1 stays when none is selected.
        If id_tipo_equipo_seleccionado = -1 Then
            MsgBox("No hay equipo seleccionado. Proceso cancelado")
            Return Nothing
        End If

        'se crea el tlp de las fases
        Dim tlp_desglose_fases_asunto As New TableLayoutPanel

        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If control.Name = "tlp_fases_asunto" Then
                tlp_desglose_fases_asunto = control
                tlp_desglose_fases_asunto.Controls.Remove(tlp_desglose_fases_asunto.GetControlFromPosition(0, 2)) ' Eliminamos el desglose anterior ya que vamos a meter uno nuevo filtrado con consulta_sql_limit
                Exit For
            End If
        Next

        ' The query filters by the field _asunto and by the single selected type inside IN, and
        ' sorts by the stored order, so rows appear in the order the user gave them.
        Dim consulta_sql_limit As String = "SELECT fe.id_fase_tipo_equipo, f.cod_fase, fe.peso, fe.orden FROM DodoM_norravex_fases_tipo_equipo as fe
LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase AND f.f_eliminar IS NULL
WHERE fe.f_eliminar IS NULL AND fe.id_asunto = " & _asunto & " AND fe.id_tipo_equipo IN (" & id_tipo_equipo_seleccionado & ") ORDER BY fe.orden ASC;"
        Dim dtb_fases_asunto As DataTable
        dtb_fases_asunto = funciones.Consulta_datatable(consulta_sql_limit)

        Dim tlp_fases As New TableLayoutPanel
        tlp_fases.Location = New Point(1, 1)
        tlp_fases.Name = "tlp_fases_asunto_desglosado"
        tlp_fases.ColumnCount = 3
        ' Short lists still get 15 rows: 4 links give 15 rows, 20 links give 20.
        If dtb_fases_asunto.Rows.Count <= 15 Then
            tlp_fases.RowCount = 15
        Else
            tlp_fases.RowCount = dtb_fases_asunto.Rows.Count
        End If
        tlp_fases.AutoSize = True
        tlp_fases.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_fases.RowCount - 1
            tlp_fases.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_fases.RowCount))
        Next
        ' Column weights 0.08, 0.01 and 0.01 give the phase button 80 percent of the width and
        ' each box 10 percent.
        For col = 0 To tlp_fases.ColumnCount - 1
            If col = 0 Then
                tlp_fases.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.08))
            Else
                tlp_fases.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.01))
            End If
        Next
        tlp_fases.Dock = DockStyle.Fill
        tlp_fases.AutoScroll = True

        Dim fila As Integer = 0
        Dim columna As Integer = 0

        For Each R As Object In dtb_fases_asunto.Rows
            Dim bt_fase As New Button
            Dim tb_peso_fase As New TextBox
            Dim tb_orden_fase As New TextBox

            ' The label carries the id of the phase and equipment link row, which
            ' eliminar_fase_asunto reads back to mark that row deleted.
            bt_fase = funciones.crear_cuadro_herramienta(5, "bt_" & R("cod_fase"), "(" & R("id_fase_tipo_equipo") & ") " & R("cod_fase"), 0, 1)
            ' Weight is stored as a fraction and shown times 100, so a stored 0.125 appears as
            ' 12.5; the weights sit in column 1, the column sumar_porcentaje_fases sums.
            tb_peso_fase = funciones.crear_cuadro_herramienta(2, "bt_peso_" & R("cod_fase"), R("peso") * 100, 0, 1)
            tb_orden_fase = funciones.crear_cuadro_herramienta(2, "bt_orden" & R("cod_fase"), R("orden"), 0, 1)

            AddHandler bt_fase.Click, AddressOf seleccionar_boton_unico
            ' Leaving a weight box recomputes the total, reformatting the weight boxes on the way.
            AddHandler tb_peso_fase.LostFocus, AddressOf ejecutar_sumar_porcentaje_fases

            tlp_fases.Controls.Add(bt_fase, columna, fila)
            tlp_fases.Controls.Add(tb_peso_fase, columna + 1, fila)
            tlp_fases.Controls.Add(tb_orden_fase, columna + 2, fila)

            fila = fila + 1
        Next

        Return tlp_fases
    End Function

    ''' <summary>
    ''' Links the phase selected in the catalogue list to the matter typed in the matter box and the
    ''' selected equipment type, with a weight and order taken from the entry boxes or derived,
    ''' unless that link already exists, then reloads the breakdown; the second click handler then
    ''' recomputes the total.
    ''' </summary>
    Private Sub guardar_fase_asunto(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_guardar_fase As New Button
        bt_guardar_fase = sender

        Dim tlp_fases As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases_generales)
            ' The selected phase is looked for in the catalogue list by its panel name,
            ' tlp_desglose_fases_generales, inside gb_fases_generales.
            If control.Name = "tlp_desglose_fases_generales" Then
                tlp_fases = control
                Exit For
            End If
        Next

        Dim bt_fase_a_guardar As New Button
        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_fases)
            If control.Tag = 1 Then
                bt_fase_a_guardar = control
                Exit For
            End If
        Next
        ' A Nothing Tag on the placeholder means no phase button had Tag 1.
        If IsNothing(bt_fase_a_guardar.Tag) Then
            MsgBox("No ha seleccionado unidad. Proceso Cancelado")
            Exit Sub
        End If

        Dim id_fase_a_guardar As String = funciones.id_dato(bt_fase_a_guardar.Text)

        Dim tb_asunto_import01 As New TextBox
        Dim id_asunto_filtrado_import01 As Integer = -1
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_asunto)
            If control.Name = "tb_asuntos" Then
                tb_asunto_import01 = control
                ' The matter id comes from the box, while the reload at the end uses _asunto; the
                ' two agree once actualizar_unidad_contrato_asunto has run for that box.
                id_asunto_filtrado_import01 = funciones.id_dato(tb_asunto_import01.Text)
                Exit For
            End If
        Next

        Dim id_tipo_equipo_seleccionado As Integer = -1
        Dim bt_tipo_equipo_pintado As New Button
        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            If control.Tag = 1 Then
                bt_tipo_equipo_pintado = control
                id_tipo_equipo_seleccionado = funciones.id_dato(bt_tipo_equipo_pintado.Text)
                Exit For
            End If
        Next

        ' Linking needs an equipment type: without one nothing is written and the breakdown is not
        ' reloaded.
        If id_tipo_equipo_seleccionado = -1 Then
            MsgBox("No hay equipo seleccionado. Proceso cancelado")
            Exit Sub
        End If

        Dim peso_insertar As Decimal = 0.0      ' Valor divido por cien para guardar en base de datos
        ' The next order is one past the highest live order for this type and matter: with orders
        ' 1, 2 and 4 the new link gets 5; with none the result is empty and the default 1 stays. A
        ' value typed in the order box overrides this.
        Dim consulta_sql_orden As String = funciones.Consulta_string("SELECT (MAX(orden)) as orden 
FROM DodoM_norravex_fases_tipo_equipo WHERE f_eliminar IS NULL AND id_tipo_equipo = " & id_tipo_equipo_seleccionado & " AND id_asunto = " & id_asunto_filtrado_import01 & ";", "orden")
        Dim orden_insertar As Integer = 1
        If Not (consulta_sql_orden = "" Or IsDBNull(consulta_sql_orden)) Then
            orden_insertar = Integer.Parse(consulta_sql_orden) + 1
        End If

        Dim tb_peso_fase_a_insertar As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_fases)
            If control.Name = "tb_peso_fase_nueva" Then
                tb_peso_fase_a_insertar = control
                If tb_peso_fase_a_insertar.Text <> "" Then
                    ' The dot accepted by the weight box is changed to a comma before
                    ' Decimal.Parse with the current culture, so parsing relies on a culture whose
                    ' decimal separator is a comma: "12.5" becomes "12,5", parses as 12.5 and is
                    ' stored as 0.125. An empty box leaves the weight at 0.
                    peso_insertar = Decimal.Parse(tb_peso_fase_a_insertar.Text.Replace(".", ","))
                    peso_insertar = peso_insertar / 100
                    Exit For
                End If
            End If
        Next

        Dim tb_orden_fase_a_insertar As New TextBox
        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_fases)
            If control.Name = "tb_orden_fase_nueva" Then
                tb_orden_fase_a_insertar = control
                If tb_orden_fase_a_insertar.Text <> "" Then
                    ' The order text is parsed as Decimal and then converted to Int32; the box
                    ' accepts digits only, so "3" becomes 3.
                    orden_insertar = Convert.ToInt32(Decimal.Parse(tb_orden_fase_a_insertar.Text))
                    Exit For
                End If
            End If
        Next


        ' Existence is checked for the same type, phase and matter; a repeated link only shows the
        ' cancellation message, and the breakdown is still reloaded below.
        If funciones.existe_fase_tipo_equipo_asunto(id_tipo_equipo_seleccionado, id_fase_a_guardar, id_asunto_filtrado_import01) = False Then
            'si no existe, la creamos; si sí existe, no hacemos nada
            'creamos un datatable con los valores a insertar
            Dim dtb_fases As New DataTable
            dtb_fases.Columns.Add("id_tipo_equipo")
            dtb_fases.Columns.Add("id_fase")
            dtb_fases.Columns.Add("id_asunto")
            dtb_fases.Columns.Add("peso")
            dtb_fases.Columns.Add("orden")
            dtb_fases.Columns.Add("e_crear")
            dtb_fases.Columns.Add("f_crear")
            dtb_fases.Rows.Add(id_tipo_equipo_seleccionado, id_fase_a_guardar, id_asunto_filtrado_import01, peso_insertar, orden_insertar, _auth_id, Now)

            Dim id_fase_ins As String = funciones.insert_tabla(dtb_fases, "DodoM_norravex_fases_tipo_equipo")
        Else
            MsgBox("Ya existe la fase indicada en el asunto. Proceso Cancelado")
        End If

        ' The reload removes and replaces the breakdown in cell (0,2), so a new link appears in
        ' its place by order.
        Call ejecutar_cargar_fases_asunto()
    End Sub

    ''' <summary>
    ''' Marks the phase link selected in the breakdown as deleted by setting its deletion time and
    ''' user, then reloads the breakdown; the second click handler recomputes the total afterwards.
    ''' </summary>
    Private Sub eliminar_fase_asunto(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_eliminar_fases As New Button
        bt_eliminar_fases = sender

        Dim tlp_desglose_fases_asunto As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            ' The breakdown is found by its name, tlp_fases_asunto_desglosado; only its buttons
            ' are scanned, so the weight and order boxes in it play no part.
            If control.Name = "tlp_fases_asunto_desglosado" Then
                tlp_desglose_fases_asunto = control
                Exit For
            End If
        Next

        Dim id_fase_a_guardar As Integer = -1
        Dim bt_fase_a_guardar As New Button
        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_desglose_fases_asunto)
            If control.Tag = 1 Then
                bt_fase_a_guardar = control
                ' The id read here is the link row id carried in the breakdown label, not the
                ' phase id.
                id_fase_a_guardar = funciones.id_dato(bt_fase_a_guardar.Text)
                Exit For
            End If
        Next
        ' -1 remains when no phase in the breakdown has Tag 1, and the method stops before any
        ' update.
        If id_fase_a_guardar = -1 Then
            MsgBox("No hay fase seleccionada. Proceso cancelado")
            Exit Sub
        End If

        ' The row is not removed: f_eliminar gets the database's current time and e_eliminar the
        ' user, and the breakdown query skips rows with f_eliminar set.
        Dim result As Integer = funciones.ejecutar_update("UPDATE DodoM_norravex_fases_tipo_equipo SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE id_fase_tipo_equipo = " & id_fase_a_guardar)

        ' A result of 1 is read as one row updated; any other count, 0 included, gives the failure
        ' message.
        If result = 1 Then
            MsgBox("Se ha eliminado la fase indicada")
        Else
            MsgBox("No se ha eliminado la fase indicada. Proceso Cancelado")
        End If

        ' The breakdown is reloaded in both cases.
        Call ejecutar_cargar_fases_asunto()


    End Sub

    ''' <summary>
    ''' The refresh reloads the breakdown for the selected type; the total follows from the second
    ''' click handler.
    ''' </summary>
    Private Sub actualizar_fase_asunto(sender As Object, e As EventArgs)
        'no se necesita actualizar masivamente las fases, simplemente actualizamos todas las fases
        Call ejecutar_cargar_fases_asunto()
    End Sub

    ''' <summary>
    ''' Gives single selection among the buttons of one panel: the buttons in the clicked button's
    ''' parent go back to the system colour with Tag 0, then the clicked one turns pale green with
    ''' Tag 1. Panels are independent, so picking a unit in the general list does not clear a
    ''' selection in the matter's list; the methods that need a selection look for the button with
    ''' Tag 1.
    ''' </summary>
    Private Sub seleccionar_boton_unico(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_pulsado As New Button
        bt_pulsado = sender

        For Each control As Button In funciones.ObtenerControles(Of Button)(bt_pulsado.Parent)
            Dim bt As New Button
            bt = control
            bt.BackColor = SystemColors.Control
            bt.Tag = 0
        Next
        ' sender is typed Object, so BackColor and Tag are set through late binding on the same
        ' button cast above.
        sender.BackColor = Color.PaleGreen
        sender.Tag = 1
    End Sub

    ''' <summary>
    ''' Clears the buttons and panels of gb_fases and, when equipment types are selected, shows the
    ''' matter's phases for all of them in a divisor panel: a bar of select-all and select-none
    ''' buttons on top, when there are phases, and a one-column list of phase buttons below.
    ''' </summary>
    Private Sub seleccionar_tipo_equipo(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        'se eliminan todos los botones y tlp del group box de fases
        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_fases)
            Dim bt_eliminado As New Button
            bt_eliminado = control
            gb_fases.Controls.Remove(bt_eliminado)
        Next
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            Dim tlp_eliminado As New TableLayoutPanel
            tlp_eliminado = control
            gb_fases.Controls.Remove(tlp_eliminado)
        Next

        'RECUPERARMOS LOS BOTONES DE LOS EQUIPOS SELECCIONADOS
        Dim seleccionar_tipos_equipos As New List(Of String)
        ' Every button with Tag 1 is collected, so several types can count here, whereas
        ' desglose_fases_del_asunto takes the first one it finds.
        For Each control As Button In funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim bt_pintado As New Button
            bt_pintado = control
            If bt_pintado.Tag = 1 Then
                seleccionar_tipos_equipos.Add(funciones.id_dato(bt_pintado.Text))
            End If
        Next

        If seleccionar_tipos_equipos.Count > 0 Then
            'CREAR LA CADENA PARA AÑADIR A LA CONSULTA SQL
            Dim criterio_tipos_equipos As String = ""
            For Each tipo_equipo In seleccionar_tipos_equipos
                ' Each id is put in front of the string with a trailing ", ": ids 3 then 7 give
                ' "7, 3, ", and dropping the last two characters leaves "7, 3" for the IN list.
                criterio_tipos_equipos = tipo_equipo & ", " & criterio_tipos_equipos
            Next
            criterio_tipos_equipos = criterio_tipos_equipos.Substring(0, criterio_tipos_equipos.Length - 2)

            'HACEMOS LA CONSULTA Y ASIGNARLO A UN DATATABLE
            Dim consulta_sql_listar As String = "SELECT DISTINCT fe.id_fase_tipo_equipo, f.cod_fase, fe.peso, fe.orden FROM DodoM_norravex_fases_tipo_equipo as fe
LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase AND f.f_eliminar IS NULL
WHERE fe.f_eliminar IS NULL AND fe.id_asunto = " & _asunto & " AND fe.id_tipo_equipo IN (" & criterio_tipos_equipos & ") ORDER BY fe.orden ASC;"
            Dim dtb_fases_asunto As DataTable
            dtb_fases_asunto = funciones.Consulta_datatable(consulta_sql_listar)

            'SE CREA UN TABLE LAYOUT PANEL CON LAS FASES RECUPERADAS
            'creamos un tlp divisor para incluir todos los tipos de equipo que aparecen
            Dim tlp_divisor As New TableLayoutPanel
            tlp_divisor.Location = New Point(1, 1)
            tlp_divisor.Name = "tlp_divisor"
            tlp_divisor.ColumnCount = 1
            tlp_divisor.RowCount = 2
            tlp_divisor.AutoSizeMode = AutoSizeMode.GrowAndShrink
            ' The right-hand AutoSize is the form's own property, so the panel copies the form's
            ' setting.
            tlp_divisor.AutoSize = AutoSize
            tlp_divisor.Tag = ""
            For col = 0 To tlp_divisor.ColumnCount - 1
                tlp_divisor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_divisor.ColumnCount))
            Next
            For row = 0 To tlp_divisor.RowCount - 1
                If row = 0 Then
                    tlp_divisor.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
                Else
                    ' Row 0 is a fixed 25-pixel bar for the buttons; row 1, at a weight of 100, is
                    ' the only percent row and takes the rest.
                    tlp_divisor.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                End If
            Next
            tlp_divisor.Dock = DockStyle.Fill

            'se crea un tlp para las fases
            Dim tlp_fases As New TableLayoutPanel
            tlp_fases.Location = New Point(1, 1)
            tlp_fases.Name = "tlp_fases"
            tlp_fases.ColumnCount = 1
            tlp_fases.RowCount = 1 + Int(dtb_fases_asunto.Rows.Count / tlp_fases.ColumnCount)
            tlp_fases.AutoSize = True
            tlp_fases.AutoSizeMode = AutoSizeMode.GrowAndShrink
            For i = 0 To tlp_fases.RowCount - 1
                tlp_fases.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_fases.RowCount))
            Next
            For col = 0 To tlp_fases.ColumnCount - 1
                tlp_fases.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_fases.ColumnCount))
            Next
            tlp_fases.Dock = DockStyle.Fill

            ' Botonera Todos/Ninguno
            Dim tlp_botones_todos_ninguno As New TableLayoutPanel
            tlp_botones_todos_ninguno = funciones_tlp.crear_tlp_botones_todos_ninguno()
            tlp_botones_todos_ninguno.Dock = DockStyle.Fill
            ' The select-all and select-none bar is added only when the query returned phases.
            If dtb_fases_asunto.Rows.Count > 0 Then
                tlp_divisor.Controls.Add(tlp_botones_todos_ninguno, 0, 0)
            End If
            'añadimos el tlp de fases al divisor
            tlp_divisor.Controls.Add(tlp_fases, 1, 0)

            Dim fila As Integer = 0
            Dim columna As Integer = 0

            For Each R As Object In dtb_fases_asunto.Rows
                Dim bt_fase As New Button
                ' The label shows order, link id and code and, on a second line, the weight as a
                ' percentage: order 2, link 15 and a stored weight of 0.25 give "[2] (15) CODE"
                ' then "[25 %]".
                bt_fase = funciones.crear_cuadro_herramienta(5, "bt_" & R("cod_fase"), "[" & R("orden") & "] (" & R("id_fase_tipo_equipo") & ") " & R("cod_fase") & vbCrLf & "[" & R("peso") * 100 & " %]", 0, 1)
                tlp_fases.Controls.Add(bt_fase, columna, fila)
                columna = columna + 1
                If columna >= tlp_fases.ColumnCount Then
                    fila = fila + 1
                    columna = 0
                End If
            Next

            gb_fases.Controls.Add(tlp_divisor)

            Dim tooltip As New ToolTip
            ' Tooltips repeat the full two-line label.
            For Each control As Button In funciones.ObtenerControles(Of Button)(gb_fases)
                Dim bt_guardado As New Button
                bt_guardado = control
                tooltip.SetToolTip(bt_guardado, bt_guardado.Text)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Adds up the weights shown in column 1 of the breakdown in cell (0,2) of tlp_fases_asunto and
    ''' returns the total in percent as shown, so weights of 25, 30 and 45 give 100.
    ''' </summary>
    Public Function sumar_porcentaje_fases() As Decimal
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim porcentaje_total_fases As Decimal = 0.0
        Dim tlp_fases_asunto As New TableLayoutPanel
        For Each control As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If control.Name = "tlp_fases_asunto" Then
                ' The control in cell (0,2) is the breakdown placed by
                ' ejecutar_cargar_fases_asunto; it reaches the TableLayoutPanel variable through
                ' an implicit cast.
                tlp_fases_asunto = CType(control, TableLayoutPanel).GetControlFromPosition(0, 2)
                Exit For
            End If
        Next
        ' Until an equipment type has been opened the cell is empty and the total is 0.
        If IsNothing(tlp_fases_asunto) Then
            Return porcentaje_total_fases
        End If
        ' Rows from 0 up to RowCount are checked; cells without a text box, such as the padding
        ' rows below the last link, fail the TypeOf test and are skipped.
        For i = 0 To tlp_fases_asunto.RowCount
            If TypeOf tlp_fases_asunto.GetControlFromPosition(1, i) Is TextBox Then
                Dim tb_actual As New TextBox
                tb_actual = tlp_fases_asunto.GetControlFromPosition(1, i)
                If Not String.IsNullOrWhiteSpace(tb_actual.Text) Then
                    ' FormatNumber rewrites each non-blank weight with two decimals in the current
                    ' culture's format, so computing the total also rewrites what the boxes show.
                    tb_actual.Text = FormatNumber(tb_actual.Text, 2)
                End If
                If tb_actual.TextLength <> 0 Then
                    ' The formatted text has its dots turned into commas before Decimal.Parse with
                    ' the current culture, the same comma-decimal assumption used when a phase
                    ' link is saved.
                    Dim valor_entero As Decimal = Decimal.Parse(tb_actual.Text.Replace(".", ","))
                    porcentaje_total_fases = porcentaje_total_fases + valor_entero
                End If
            End If

        Next

        Return porcentaje_total_fases
    End Function

    ''' <summary>
    ''' Empties the text boxes that ObtenerControles returns for the clicked button's parent; the
    ''' clear buttons sit directly in the unit and phase toolbars, so the entry box beside them is
    ''' cleared.
    ''' </summary>
    Private Sub limpiar_textbox(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_pulsado As New Button
        bt_pulsado = sender

        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(bt_pulsado.Parent)
            Dim tb As New TextBox
            tb = control
            tb.ResetText()
        Next
    End Sub

    Private Sub validad_txt_valor_decimal(sender As Object, e As KeyPressEventArgs)
        'validamos que es un número
        If Char.IsNumber(e.KeyChar) Or e.KeyChar = "." Or e.KeyChar = Chr(Keys.Back) Or e.KeyChar = Chr(Keys.Escape) Then
            ' Digits, the dot, Backspace and Escape pass; Enter is swallowed and turned into a Tab
            ' so focus moves on, which also raises the box's LostFocus; any other key is
            ' swallowed. The dot is the only separator allowed, which is why saving and summing
            ' turn it into a comma before parsing.
            e.Handled = False
        ElseIf e.KeyChar = Chr(Keys.Enter) Then
            e.Handled = True
            ' SendKeys queues a Tab to the active application, so focus goes to the next control
            ' in tab order.
            SendKeys.Send("{TAB}")
        Else
            e.Handled = True

        End If
    End Sub

    ''' <summary>
    ''' Same filter for whole numbers: digits, Backspace and Escape pass, Enter becomes a Tab, and
    ''' the dot is rejected along with any other key.
    ''' </summary>
    Private Sub validad_txt_valor_integer(sender As Object, e As KeyPressEventArgs)
        'validamos que es un número
        If Char.IsNumber(e.KeyChar) Or e.KeyChar = Chr(Keys.Back) Or e.KeyChar = Chr(Keys.Escape) Then
            e.Handled = False
        ElseIf e.KeyChar = Chr(Keys.Enter) Then
            e.Handled = True
            SendKeys.Send("{TAB}")
        Else
            e.Handled = True

        End If
    End Sub


    ''' <summary>
    ''' Builds a panel of test-type buttons through crear_tlp_botones from the list that the query
    ''' from consulta_tipos_end(0) returns, then wires each button's click to activar_boton and sets
    ''' its tooltip from its Tag.
    ''' </summary>
    Public Function crear_tlp_tipos_ensayos(ByVal filtro_buscar As String) As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        'lista todos los tipos de ensayos
        Dim tlp_tipos_ensayos As New TableLayoutPanel

        Dim dtb_tipos_ensayos As List(Of String) = funciones.consulta_lista_string(funciones.consulta_tipos_end(0))

        Dim noRep As New Button
        noRep.Name = "No_replicar"

        tlp_tipos_ensayos = funciones_tlp.crear_tlp_botones(dtb_tipos_ensayos, 4, "tlp_tipos_ensayos", 30, 1, 12)


        Dim tooltip As New ToolTip
        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_tipos_ensayos)
            Dim bt_ensayo As New Button
            bt_ensayo = control
            ' The handler belongs to the Funciones object created in this method; the delegate
            ' keeps that object alive after the method returns, and the test buttons all share it.
            AddHandler bt_ensayo.Click, AddressOf funciones.activar_boton
            tooltip.SetToolTip(bt_ensayo, bt_ensayo.Tag)
        Next

        Return tlp_tipos_ensayos

    End Function

    ''' <summary>
    ''' Builds a panel through crear_tlp with one button in cell (0,0), whose Click event goes to
    ''' guardar_fase_end.
    ''' </summary>
    Public Function crear_tlp_vincular_fases_end(ByVal filtro_buscar As String) As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim tlp_vincular_fases_end As New TableLayoutPanel
        tlp_vincular_fases_end = funciones.crear_tlp(4, 2, "tlp_vincular_fases_end", 1)

        Dim bt_vincular_fase_end As New Button
        bt_vincular_fase_end = funciones.crear_cuadro_herramienta(5, "bt_vincular_fase_end", "", "Vincular fase con end para el avance por isometrico", 1)
        Dim icono As String = "checkverde"
        bt_vincular_fase_end.BackgroundImage = My.Resources.ResourceManager.GetObject(icono)
        bt_vincular_fase_end.BackgroundImageLayout = ImageLayout.Zoom
        bt_vincular_fase_end.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_vincular_fase_end.Click, AddressOf guardar_fase_end

        tlp_vincular_fases_end.Controls.Add(bt_vincular_fase_end, 0, 0)

        Return tlp_vincular_fases_end
    End Function
    Private Sub guardar_fase_end(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Opens the END percentage settings for the matter typed in the matter box, falling back to
    ''' _asunto when the box yields no id, after a permission check; a window already open for that
    ''' matter is brought forward instead of a second one being opened.
    ''' </summary>
    Private Sub AbrirPorcentajesEndAsunto(ByVal sender As Object, ByVal e As EventArgs)
        ' Without the permission named by this key the method returns at once; the check also
        ' receives this form.
        If Not PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_configurar_porcentaje_end", Me) Then
            Return
        End If

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim asuntoSeleccionado As Integer = _asunto

        For Each control As TextBox In funciones.ObtenerControles(Of TextBox)(gb_asunto)
            If control.Name = "tb_asuntos" Then
                Dim idTexto As String = funciones.id_dato(control.Text)
                If String.IsNullOrEmpty(idTexto) Then
                    Exit For
                End If
                ' A non-empty id must be numeric, since Integer.Parse is used here rather than
                ' TryParse.
                asuntoSeleccionado = Integer.Parse(idTexto)
                Exit For
            End If
        Next

        ' Zero or negative ids, including an _asunto of 0 when the box yields nothing, stop with a
        ' message.
        If asuntoSeleccionado <= 0 Then
            MsgBox("Seleccione un asunto antes de configurar los porcentajes END.")
            Return
        End If

        ' Open windows are matched by matter: with windows open for matters 12 and 15, a click for
        ' 12 activates the first and opens nothing new, while a click for 20 opens a third.
        For Each formAbierto As Form In Application.OpenForms
            If TypeOf formAbierto Is Configurar_Porcentaje_End Then
                Dim formExistente As Configurar_Porcentaje_End = CType(formAbierto, Configurar_Porcentaje_End)
                If formExistente._asunto = asuntoSeleccionado Then
                    formExistente.Activate()
                    Exit Sub
                End If
            End If
        Next

        Dim formPorcentaje As New Configurar_Porcentaje_End()
        ' The new form receives the matter, user, client and permissions and is shown modeless, so
        ' this form stays usable alongside it.
        formPorcentaje._asunto = asuntoSeleccionado
        formPorcentaje._auth_id = _auth_id
        formPorcentaje._id_cliente = _id_cliente
        formPorcentaje._permisos = _permisos
        formPorcentaje.Show()
    End Sub


End Class
