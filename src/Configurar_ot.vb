' Builds, at load time, an order screen for one asunto: six table panels of generated controls,
' placed into the form's group boxes, for order choice, dates, client-required data, Tnp data,
' economic data and documents. Controls are made through funciones.crear_cuadro_herramienta and
' found again by Name with funciones.ObtenerControles, so those names tie Load to every click
' handler. The selected order lives in the text of the button named bt_orden, filled when tb_ot
' holds a "(id) code" text, and most handlers parse the id back from it with funciones.id_dato.
' Deletion only stamps f_eliminar, which the listing queries filter out.
Imports cuadros = JalnoVio.Controles
Public Class Configurar_ot
    ''' <summary>
    ''' Passed, with _asunto and _auth_id, to every Funciones and Consultas instance; it also limits
    ''' the order classification types loaded into the client-data panel.
    ''' </summary>
    Public _id_cliente As String
    ''' <summary>
    ''' Limits the order lists and suggestions, is stored as id_asunto on new orders and is
    ''' concatenated as a plain number into the SQL text.
    ''' </summary>
    Public _asunto As Integer
    ''' <summary>
    ''' Written as e_crear on every inserted row and as e_eliminar when an order is deleted.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' Checked by PermissionGuard before the results form opens, and handed on to that form
    ''' together with _permisos_cptcn.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList 'Contendra el perfil y las secciones a las que tiene permiso el Usuario.
    ''' <summary>
    ''' Set by the document handler to the order's folder, ending in a backslash, so the chosen file
    ''' name can be appended directly.
    ''' </summary>
    Public _ruta As String = ""
    Public nombre_asunto As String = ""
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' Builds every dynamic panel in turn and adds each one to its designer group box only at the
    ''' end. Handlers later search those group boxes by control name, so a control moved to another
    ''' panel or box is no longer found. One Funciones instance serves all creation calls here, and
    ''' each handler makes its own from the same three fields.
    ''' </summary>
    Private Sub Configurar_ot_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        ' The asunto name is read by its numeric id and appended to the designer title, so the
        ' window shows which asunto it edits.
        nombre_asunto = funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Me.Text = Text & " " & nombre_asunto


        ' Order panel: a 4 by 5 grid holding the New checkbox, the Ot/Tnp choice, the code box
        ' with its suggestion list, the order button, and the save, delete, search and MO
        ' controls.
        Dim tlp_ot As New TableLayoutPanel
        tlp_ot.Location = New Point(1, 1)
        tlp_ot.Name = "tlp_ot"
        tlp_ot.ColumnCount = 4
        tlp_ot.RowCount = 5
        tlp_ot.AutoSize = True
        tlp_ot.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' Each row gets the weight 1/RowCount, here 0.2, and each column 1/ColumnCount, 0.25.
        ' Percent styles share the space in proportion, so rows and columns come out equal. The
        ' same loop pattern is repeated for every panel below.
        Dim dif_tg As Integer = tlp_ot.RowCount - 1
        For r As Integer = 0 To dif_tg
            tlp_ot.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_ot.RowCount))
        Next
        Dim dif_ltr As Integer = tlp_ot.ColumnCount - 1
        For w As Integer = 0 To dif_ltr
            tlp_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_ot.ColumnCount))
        Next
        tlp_ot.Dock = DockStyle.Fill

        Dim ck_new As New CheckBox
        ck_new = funciones.crear_cuadro_herramienta(cuadros.checkbox, "ck_new", "New", "", 1)
        ' Toggling New switches the panel between entering a new order (plain code box, save
        ' enabled) and choosing an existing one (code box with suggestions, delete and order
        ' button enabled); see ck_new_.
        AddHandler ck_new.CheckedChanged, AddressOf ck_new_

        Dim tb_ot As New TextBox
        Dim orden_lbx As New ListBox
        tb_ot = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_ot", "", "", 1)
        orden_lbx = funciones.crear_cuadro_herramienta(cuadros.Lista, "lbx_ot", "", "", 1)
        orden_lbx.Visible = False
        ' Live orders of this asunto, as id and code, feed the suggestion list; rows with
        ' f_eliminar set are left out.
        Dim orden_cs As String = "SELECT id_ot as id, cod_ot as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & ";"
        Dim orden As List(Of String) = funciones.consulta_lista_string(orden_cs)
        ' Each suggestion field gets its own Empleado instance built from its list. Its handlers
        ' are attached to the text box's TextChanged and Click and to the list box's KeyUp.
        Dim autocomplete_orden As New Empleado(_auth_id, orden, Now)
        AddHandler tb_ot.TextChanged, AddressOf autocomplete_orden.tb_TextChanged
        AddHandler tb_ot.Click, AddressOf autocomplete_orden.input_Click
        AddHandler orden_lbx.KeyUp, AddressOf autocomplete_orden.lista_autocomplete_KeyUp

        ' A second TextChanged handler on the same box. Delegates run in the order they were
        ' added, so the suggestion handler runs first, and then bt_orden_ot checks whether the
        ' text now names an order.
        AddHandler tb_ot.TextChanged, AddressOf bt_orden_ot

        'Seleccion de Ot o Tnp
        Dim rb_tipo_ot_estado As New RadioButton
        Dim rb_tipo_tnp_estado As New RadioButton
        ' The fourth argument is what the handlers later read back as the control's Tag.
        ' bt_guardar_ot takes "Ot" or "Tnp" from the checked button and stores it in ot_tnp, and
        ' only "Tnp" also creates a Tnp record.
        rb_tipo_ot_estado = funciones.crear_cuadro_herramienta(cuadros.radioButton, "rb_ot", "Ot", "Ot", 1)
        rb_tipo_tnp_estado = funciones.crear_cuadro_herramienta(cuadros.radioButton, "rb_tnp", "Tnp", "Tnp", 1)
        ' Starting with Ot checked means bt_guardar_ot finds a checked radio button in tlp_ot from
        ' the very first save.
        rb_tipo_ot_estado.Checked = True

        ' bt_orden carries the selected order: bt_orden_ot writes the order's entry into its Text,
        ' the other handlers parse the id back out of it, and clicking it loads every section for
        ' that order.
        Dim bt_orden As New Button
        bt_orden = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_orden", "", "", 1)
        bt_orden.Margin = New Padding(3)
        bt_orden.Padding = New Padding(3)
        AddHandler bt_orden.MouseWheel, AddressOf funciones.boton_opciones_MouseWheel
        AddHandler bt_orden.Click, AddressOf seleccionar_ot

        Dim bt_guardar As New Button
        ' Save button for a new order; ck_new_ enables it only while New is checked.
        bt_guardar = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_guardar", "", "Guardar ot", 0)
        Dim imgNameBoton As String = "mas1"
        bt_guardar.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_guardar.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_guardar.Click, AddressOf bt_guardar_ot

        Dim bt_eliminar As New Button
        ' Soft-deletes the order shown on bt_orden; ck_new_ disables it while a new code is being
        ' entered.
        bt_eliminar = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_eliminar", "", "Eliminar ot", 1)
        imgNameBoton = "menos1"
        bt_eliminar.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_eliminar.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_eliminar.Click, AddressOf bt_eliminar_ot

        Dim bt_buscar As New Button
        ' Opens a search, across all asuntos, for orders whose code contains the text of tb_ot.
        bt_buscar = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_buscar", "", "", 1)
        imgNameBoton = "lupa"
        bt_buscar.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_buscar.BackgroundImageLayout = ImageLayout.Zoom
        bt_buscar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_buscar.Click, AddressOf buscar_ot_en_contratos

        Dim ck_mo_lineas As New CheckBox
        ' When this box is checked at the moment bt_orden is clicked, seleccionar_ot also builds
        ' the labour and executed-lines breakdowns and then clears the box again.
        ck_mo_lineas = funciones.crear_cuadro_herramienta(cuadros.checkbox, "ck_mo_lineas", "MO", "Ejecuta el desglose de mano de obra y horas de la ot seleccionada", 1)

        ' Cells are (column, row). Row 0 holds New, Ot, Tnp and save. tb_ot spans columns 0 to 2
        ' of row 1, with its list box below spanning rows 2 to 4. Column 3 holds bt_orden, search,
        ' delete and MO in rows 1 to 4.
        tlp_ot.Controls.Add(ck_new, 0, 0) 'labels
        tlp_ot.Controls.Add(rb_tipo_ot_estado, 1, 0) 'textbox
        tlp_ot.Controls.Add(rb_tipo_tnp_estado, 2, 0)
        tlp_ot.Controls.Add(bt_guardar, 3, 0)
        tlp_ot.Controls.Add(bt_eliminar, 3, 3)
        tlp_ot.Controls.Add(ck_mo_lineas, 3, 4)
        tlp_ot.Controls.Add(tb_ot, 0, 1)
        tlp_ot.SetColumnSpan(tb_ot, 3)
        tlp_ot.Controls.Add(orden_lbx, 0, 2)
        tlp_ot.SetColumnSpan(orden_lbx, 3)
        tlp_ot.SetRowSpan(orden_lbx, 3)
        tlp_ot.Controls.Add(bt_orden, 3, 1)
        tlp_ot.Controls.Add(bt_buscar, 3, 2)

        Dim tt_ayuda As New ToolTip
        ' Every checkbox in the order panel gets its Tag as tooltip text; for ck_mo_lineas this is
        ' the description passed at creation.
        For Each ck_tooltip As CheckBox In funciones.ObtenerControles(Of CheckBox)(tlp_ot)
            Dim checkBox_tag As New CheckBox
            checkBox_tag = ck_tooltip
            tt_ayuda.SetToolTip(checkBox_tag, checkBox_tag.Tag)
        Next


        ' Dates panel, 5 by 5: one date picker shared by all the date buttons, then four label and
        ' text box pairs for start, end, certification and planned end.
        Dim tlp_fechas As New TableLayoutPanel
        tlp_fechas.Location = New Point(1, 1)
        tlp_fechas.Name = "tlp_fechas"
        tlp_fechas.ColumnCount = 5
        tlp_fechas.RowCount = 5
        tlp_fechas.AutoSize = True
        tlp_fechas.AutoSizeMode = AutoSizeMode.GrowAndShrink

        Dim dif_tg_ As Integer = tlp_fechas.RowCount - 1
        For r As Integer = 0 To dif_tg_
            tlp_fechas.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_fechas.RowCount))
        Next
        Dim dif_ltr_ As Integer = tlp_fechas.ColumnCount - 1
        For w As Integer = 0 To dif_ltr_
            tlp_fechas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_fechas.ColumnCount))
        Next
        tlp_fechas.Dock = DockStyle.Fill


        Dim dtp_fechas As New DateTimePicker
        Dim lb_inicio As New Label
        Dim lb_fin As New Label
        Dim lb_f_certificacion As New Label
        Dim lb_f_prevista_fin As New Label
        ' This single picker supplies the date for whichever of the start, end or certification
        ' handlers runs; each formats its value as yyyy-MM-dd.
        dtp_fechas = funciones.crear_cuadro_herramienta(cuadros.DateTime, "dtp_fechas", "", "", 1)
        dtp_fechas.Font = New Font("arial", 10, FontStyle.Bold)

        lb_inicio = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_inicio", "F. Inicio", "", 1)
        lb_fin = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_fin", "F. Fin", "", 1)
        lb_f_certificacion = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_f_certificacion", "F. Certif.", "", 1)
        lb_f_prevista_fin = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_f_prevista_fin", "F. Prev. Fin", "", 1)

        Dim tb_inicio As New TextBox
        Dim tb_fin As New TextBox
        Dim tb_f_certificacion As New TextBox
        Dim tb_f_prevista_fin As New TextBox
        ' The date handlers call funciones.recuperar_fechas_ot right after each save to refresh
        ' this section for the selected order.
        tb_inicio = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_inicio", "", "", 0)
        tb_fin = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_fin", "", "", 0)
        tb_f_certificacion = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_f_certificacion", "", "", 0)
        tb_f_prevista_fin = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_f_prevista_fin", "", "", 0)

        Dim bt_inicio As New Button
        bt_inicio = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_inicio", "", "Guardar fecha de inicio", 1)
        imgNameBoton = "Inicio"
        bt_inicio.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_inicio.BackgroundImageLayout = ImageLayout.Zoom
        bt_inicio.TextImageRelation = TextImageRelation.ImageAboveText
        ' Saves the picker date as f_inicio of the order on bt_orden.
        AddHandler bt_inicio.Click, AddressOf guardar_f_inicio_ot

        Dim bt_fin As New Button
        bt_fin = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_fin", "", "Guardar fecha de fin", 1)
        imgNameBoton = "Fin"
        bt_fin.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_fin.BackgroundImageLayout = ImageLayout.Zoom
        bt_fin.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_fin.Click, AddressOf guardar_f_fin_ot

        Dim bt_continua As New Button
        ' Its handler sends an empty value for f_fin instead of reading the picker.
        bt_continua = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_continua", "", "Quitar fecha de fin", 1)
        imgNameBoton = "Continua"
        bt_continua.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_continua.BackgroundImageLayout = ImageLayout.Zoom
        bt_continua.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_continua.Click, AddressOf guardar_f_continua_ot

        Dim bt_certificacion As New Button
        bt_certificacion = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_certificacion", "", "Guardar fecha de certificacion", 1)
        imgNameBoton = "checkverde"
        bt_certificacion.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_certificacion.BackgroundImageLayout = ImageLayout.Zoom
        bt_certificacion.TextImageRelation = TextImageRelation.ImageAboveText
        bt_certificacion.Visible = False
        Dim bt_prevista_fin As New Button
        bt_prevista_fin = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_prevista_fin", "", "Poner fecha de prevision de fin", 1)
        imgNameBoton = "checkverde"
        bt_prevista_fin.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_prevista_fin.BackgroundImageLayout = ImageLayout.Zoom
        bt_prevista_fin.TextImageRelation = TextImageRelation.ImageAboveText

        ' The picker spans columns 0 to 2 of row 0, beside the start and end buttons. Each label
        ' spans columns 0 and 1, and its box spans columns 2 and 3 of rows 1 to 4. That leaves
        ' column 4 for the clear, certification and planned-end buttons.
        tlp_fechas.Controls.Add(dtp_fechas, 0, 0)
        tlp_fechas.SetColumnSpan(dtp_fechas, 3)
        tlp_fechas.Controls.Add(lb_inicio, 0, 1)
        tlp_fechas.SetColumnSpan(lb_inicio, 2)
        tlp_fechas.Controls.Add(lb_fin, 0, 2)
        tlp_fechas.SetColumnSpan(lb_fin, 2)
        tlp_fechas.Controls.Add(lb_f_certificacion, 0, 3)
        tlp_fechas.SetColumnSpan(lb_f_certificacion, 2)
        tlp_fechas.Controls.Add(lb_f_prevista_fin, 0, 4)
        tlp_fechas.SetColumnSpan(lb_f_prevista_fin, 2)


        tlp_fechas.Controls.Add(tb_inicio, 2, 1)
        tlp_fechas.SetColumnSpan(tb_inicio, 2)
        tlp_fechas.Controls.Add(tb_fin, 2, 2)
        tlp_fechas.SetColumnSpan(tb_fin, 2)
        tlp_fechas.Controls.Add(tb_f_certificacion, 2, 3)
        tlp_fechas.SetColumnSpan(tb_f_certificacion, 2)
        tlp_fechas.Controls.Add(tb_f_prevista_fin, 2, 4)
        tlp_fechas.SetColumnSpan(tb_f_prevista_fin, 2)

        tlp_fechas.Controls.Add(bt_inicio, 3, 0)
        tlp_fechas.Controls.Add(bt_fin, 4, 0)
        tlp_fechas.Controls.Add(bt_continua, 4, 2)
        tlp_fechas.Controls.Add(bt_certificacion, 4, 3)
        tlp_fechas.Controls.Add(bt_prevista_fin, 4, 4)

        ' Client-required data panel, 5 columns by 8 rows, holding the free-text fields, the two
        ' suggestion group boxes, the order classification and its save button.
        Dim tlp_datos_requeridos As New TableLayoutPanel
        tlp_datos_requeridos.Location = New Point(1, 1)
        tlp_datos_requeridos.Name = "tlp_datos_requeridos"
        tlp_datos_requeridos.ColumnCount = 5
        tlp_datos_requeridos.RowCount = 8
        tlp_datos_requeridos.AutoSize = True
        tlp_datos_requeridos.AutoSizeMode = AutoSizeMode.GrowAndShrink


        Dim dif_tr As Integer = tlp_datos_requeridos.RowCount - 1
        For r As Integer = 0 To dif_tr
            tlp_datos_requeridos.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_datos_requeridos.RowCount))
        Next
        Dim dif_ltr1 As Integer = tlp_datos_requeridos.ColumnCount - 1
        For w As Integer = 0 To dif_ltr1
            ' The column weights 0.15, 0.2, 0.45, 0.15 and 0.3 sum to 1.25 and are shared in
            ' proportion. Column 2 therefore gets 0.45/1.25 = 36% of the width, columns 0 and 3
            ' get 12% each, column 1 16% and column 4 24%.
            If w = 0 Or w = 3 Then
                tlp_datos_requeridos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.15))
            ElseIf w = 1 Then
                tlp_datos_requeridos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.2))
            ElseIf w = 4 Then
                tlp_datos_requeridos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.3))
            ElseIf w = 2 Then
                tlp_datos_requeridos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.45))
            End If

        Next
        tlp_datos_requeridos.Dock = DockStyle.Fill

        Dim lb_tag As New Label
        Dim lb_descripcion As New Label
        Dim lb_certificacion As New Label
        Dim lb_acta As New Label
        Dim lb_imputacion As New Label
        Dim lb_autorizacion As New Label
        lb_tag = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_tag", "Tag", "", 1)
        lb_descripcion = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_descripcion", "Descripcion", "", 1)
        lb_certificacion = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_certificacion", "Certificacion", "", 1)
        lb_acta = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_acta", "Acta", "", 1)
        lb_imputacion = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_imputacion", "Imputación", "", 1)
        lb_autorizacion = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_autorizacion", "Autorización", "", 1)

        Dim gb_supervisor As New GroupBox
        gb_supervisor = funciones.crear_cuadro_herramienta(cuadros.GroupBox, "gb_supervisor", "Supervisor", "", 1)

        ' Supervisor box: a one-column grid with the text box in the upper third and its
        ' suggestion list in the lower two thirds (weights 0.333 and 0.667).
        Dim tlp_supervisor As New TableLayoutPanel
        tlp_supervisor.Location = New Point(1, 1)
        tlp_supervisor.Name = "tlp_supervisor"
        tlp_supervisor.ColumnCount = 1
        tlp_supervisor.RowCount = 2
        tlp_supervisor.AutoSize = True
        tlp_supervisor.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Dim dif_tf As Integer = tlp_supervisor.RowCount - 1
        For r As Integer = 0 To dif_tf
            If r = 0 Then
                tlp_supervisor.RowStyles.Add(New RowStyle(SizeType.Percent, 0.33333334))
            Else
                tlp_supervisor.RowStyles.Add(New RowStyle(SizeType.Percent, 0.6666667))
            End If
        Next
        Dim dif_ltr2 As Integer = tlp_supervisor.ColumnCount - 1
        For w As Integer = 0 To dif_ltr2
            tlp_supervisor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_supervisor.ColumnCount))
        Next
        tlp_supervisor.Dock = DockStyle.Fill

        Dim tb_supervisor As New TextBox
        Dim supervisor_lbx As New ListBox
        tb_supervisor = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_supervisor", "", "", 1)
        supervisor_lbx = funciones.crear_cuadro_herramienta(cuadros.Lista, "lbx_supervisor", "", "", 1)
        supervisor_lbx.Visible = False
        ' Suggestions list every supervisor as an id with a "code, name" text built by concat_WS,
        ' not limited to the asunto or client.
        orden_cs = "SELECT id_supervisor as id, concat_WS(', ', cod_supervisor, supervisor) as cod FROM gstpr_prod_supervisores;"
        orden = funciones.consulta_lista_string(orden_cs)
        Dim autocomplete_supervisor As New Empleado(_auth_id, orden, Now)
        AddHandler tb_supervisor.TextChanged, AddressOf autocomplete_supervisor.tb_TextChanged
        AddHandler tb_supervisor.Click, AddressOf autocomplete_supervisor.input_Click
        AddHandler supervisor_lbx.KeyUp, AddressOf autocomplete_supervisor.lista_autocomplete_KeyUp

        tlp_supervisor.Controls.Add(tb_supervisor, 0, 0)
        tlp_supervisor.Controls.Add(supervisor_lbx, 0, 1)
        gb_supervisor.Controls.Add(tlp_supervisor)

        Dim gb_contrato_certificacion As New GroupBox
        gb_contrato_certificacion = funciones.crear_cuadro_herramienta(cuadros.GroupBox, "gb_contrato_certificacion", "Contrato Cert.", "", 1)

        Dim tlp_contrato_certificacion As New TableLayoutPanel
        tlp_contrato_certificacion.Location = New Point(1, 1)
        tlp_contrato_certificacion.Name = "tlp_contrato_certificacion"
        tlp_contrato_certificacion.ColumnCount = 1
        tlp_contrato_certificacion.RowCount = 2
        tlp_contrato_certificacion.AutoSize = True
        tlp_contrato_certificacion.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Dim dif_tf_ As Integer = tlp_contrato_certificacion.RowCount - 1
        For r As Integer = 0 To dif_tf_
            If r = 0 Then
                tlp_contrato_certificacion.RowStyles.Add(New RowStyle(SizeType.Percent, 0.33333334))
            Else
                tlp_contrato_certificacion.RowStyles.Add(New RowStyle(SizeType.Percent, 0.6666667))
            End If
        Next
        Dim dif_ltr3 As Integer = tlp_contrato_certificacion.ColumnCount - 1
        For w As Integer = 0 To dif_ltr3
            tlp_contrato_certificacion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_contrato_certificacion.ColumnCount))
        Next
        tlp_contrato_certificacion.Dock = DockStyle.Fill

        Dim tb_contrato_certificacion As New TextBox
        Dim contrato_certificacion_lbx As New ListBox
        tb_contrato_certificacion = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_contrato_certificacion", "", "", 1)
        contrato_certificacion_lbx = funciones.crear_cuadro_herramienta(cuadros.Lista, "lbx_contrato_certificacion", "", "", 1)
        contrato_certificacion_lbx.Visible = False
        ' Contract suggestions. The first part lists every contract code sharing this asunto's
        ' id_proceso_seleccion, and the second adds this asunto's own contract; deleted rows and
        ' null codes are left out. The = comparison with the subquery needs at most one live
        ' contract row for this asunto.
        orden_cs = "SELECT DISTINCT id_asunto as id, cod_contrato as cod FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = (SELECT id_proceso_seleccion FROM 
DodoM_contrato_cliente WHERE id_asunto = " & _asunto & " AND f_eliminar IS NULL) AND cod_contrato IS NOT NULL AND f_eliminar IS NULL
UNION 
SELECT id_asunto as id, cod_contrato as cod FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & " and f_eliminar IS NULL
GROUP BY cod HAVING cod is NOT NULL;
"
        orden = funciones.consulta_lista_string(orden_cs)
        Dim autocomplete_contrato_certificacion As New Empleado(_auth_id, orden, Now)
        AddHandler tb_contrato_certificacion.TextChanged, AddressOf autocomplete_contrato_certificacion.tb_TextChanged
        AddHandler tb_contrato_certificacion.Click, AddressOf autocomplete_contrato_certificacion.input_Click
        AddHandler contrato_certificacion_lbx.KeyUp, AddressOf autocomplete_contrato_certificacion.lista_autocomplete_KeyUp

        tlp_contrato_certificacion.Controls.Add(tb_contrato_certificacion, 0, 0)
        tlp_contrato_certificacion.Controls.Add(contrato_certificacion_lbx, 0, 1)
        gb_contrato_certificacion.Controls.Add(tlp_contrato_certificacion)


        Dim tb_tag As New TextBox
        Dim tb_descripcion As New TextBox
        Dim tb_certificacion As New TextBox
        Dim tb_acta As New TextBox
        Dim tb_imputacion As New TextBox
        Dim tb_autorizacion As New TextBox
        tb_tag = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_tag", "", "", 1)
        tb_descripcion = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_descripcion", "", "", 1)
        ' Multiline so longer descriptions fit in the two rows it spans.
        tb_descripcion.Multiline = True
        tb_certificacion = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_certificacion", "", "", 1)
        tb_acta = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_acta", "", "", 1)
        tb_imputacion = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_imputacion", "", "", 1)
        tb_autorizacion = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_autorizacion", "", "", 1)

        Dim gb_clasificacion_ot As New GroupBox
        gb_clasificacion_ot = funciones.crear_cuadro_herramienta(cuadros.GroupBox, "gb_clasificacion_ot", "Clasificación Ot", "", 1)


        Dim dt_tipos_not As New DataTable
        ' One radio button per classification type of this client, and one grid column per type,
        ' so with three types each column weighs 1/3.
        dt_tipos_not = funciones.Consulta_datatable("SELECT * FROM gstpr_prod_tipo_not WHERE id_cliente = " & _id_cliente)
        Dim tlp_clasificacion_ot As New TableLayoutPanel
        tlp_clasificacion_ot.Location = New Point(1, 1)
        tlp_clasificacion_ot.Name = "tlp_clasificacion_ot"
        tlp_clasificacion_ot.ColumnCount = dt_tipos_not.Rows.Count
        tlp_clasificacion_ot.RowCount = 1
        tlp_clasificacion_ot.AutoSize = True
        tlp_clasificacion_ot.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_clasificacion_ot.Dock = DockStyle.Fill
        Dim dif_clsf_r As Integer = tlp_clasificacion_ot.RowCount - 1
        For r As Integer = 0 To dif_clsf_r
            tlp_clasificacion_ot.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_clasificacion_ot.RowCount))
        Next
        Dim dif_clsf_c As Integer = tlp_clasificacion_ot.ColumnCount - 1
        For w As Integer = 0 To dif_clsf_c
            tlp_clasificacion_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_clasificacion_ot.ColumnCount))
        Next

        ' i is the grid column for each type, in row order. The type named "parada" starts
        ' checked, so saves use its id unless the user picks another. Without such a type none is
        ' checked, and the handlers keep id_tipo_not at -1.
        Dim i As Integer = 0

        For Each dia In dt_tipos_not.Rows
            Dim rb_cla_ot As New RadioButton
            ' Name is rb_ plus the type text and the caption is the type text. The fourth
            ' argument, the type id, is what the save handlers read back from Tag.
            rb_cla_ot = funciones.crear_cuadro_herramienta(cuadros.radioButton, "rb_" & dia("tipo_not"), dia("tipo_not"), dia("id_tipo_not"), 1)
            If dia("tipo_not") = "parada" Then
                rb_cla_ot.Checked = True
            End If
            tlp_clasificacion_ot.Controls.Add(rb_cla_ot, i, 0)
            i = i + 1
        Next
        gb_clasificacion_ot.Controls.Add(tlp_clasificacion_ot)

        Dim bt_guardar_datos_requeridos As New Button
        bt_guardar_datos_requeridos = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_guardar_datos_requeridos", "", "Guardar Datos requeridos del cliente", 1)
        imgNameBoton = "checkverde"
        bt_guardar_datos_requeridos.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_guardar_datos_requeridos.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_datos_requeridos.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_guardar_datos_requeridos.Click, AddressOf guardar_datos_clientes_requeridos


        ' Labels fill column 0 in rows 0 to 4 and row 6, and their boxes fill column 1. The
        ' supervisor box spans columns 2 and 3 of rows 0 to 3, with the contract box in column 4
        ' of the same rows. Classification spans columns 2 to 4 of rows 4 and 5. The description
        ' spans columns 1 to 3 of rows 6 and 7, beside the save button.
        tlp_datos_requeridos.Controls.Add(lb_tag, 0, 0)
        tlp_datos_requeridos.Controls.Add(lb_certificacion, 0, 1)
        tlp_datos_requeridos.Controls.Add(lb_acta, 0, 2)
        tlp_datos_requeridos.Controls.Add(lb_imputacion, 0, 3)
        tlp_datos_requeridos.Controls.Add(lb_autorizacion, 0, 4)
        tlp_datos_requeridos.Controls.Add(lb_descripcion, 0, 6)



        tlp_datos_requeridos.Controls.Add(tb_tag, 1, 0)
        tlp_datos_requeridos.Controls.Add(tb_certificacion, 1, 1)
        tlp_datos_requeridos.Controls.Add(tb_acta, 1, 2)
        tlp_datos_requeridos.Controls.Add(tb_imputacion, 1, 3)
        tlp_datos_requeridos.Controls.Add(tb_autorizacion, 1, 4)

        tlp_datos_requeridos.Controls.Add(gb_supervisor, 2, 0)
        tlp_datos_requeridos.SetRowSpan(gb_supervisor, 4)
        tlp_datos_requeridos.SetColumnSpan(gb_supervisor, 2)

        tlp_datos_requeridos.Controls.Add(gb_contrato_certificacion, 4, 0)
        tlp_datos_requeridos.SetRowSpan(gb_contrato_certificacion, 4)
        tlp_datos_requeridos.Controls.Add(gb_clasificacion_ot, 2, 4)
        tlp_datos_requeridos.SetColumnSpan(gb_clasificacion_ot, 3)
        tlp_datos_requeridos.SetRowSpan(gb_clasificacion_ot, 2)
        tlp_datos_requeridos.Controls.Add(bt_guardar_datos_requeridos, 4, 6)
        tlp_datos_requeridos.SetRowSpan(bt_guardar_datos_requeridos, 2)
        tlp_datos_requeridos.Controls.Add(tb_descripcion, 1, 6)
        tlp_datos_requeridos.SetColumnSpan(tb_descripcion, 3)
        tlp_datos_requeridos.SetRowSpan(tb_descripcion, 2)

        ' Tnp panel: number and state labels over their boxes. seleccionar_ot calls
        ' funciones.recuperar_datos_tnp for the selected order.
        Dim tlp_datos_tnp As New TableLayoutPanel
        tlp_datos_tnp.Location = New Point(1, 1)
        tlp_datos_tnp.Name = "tlp_datos_tnp"
        tlp_datos_tnp.ColumnCount = 4
        tlp_datos_tnp.RowCount = 2
        tlp_datos_tnp.AutoSize = True
        tlp_datos_tnp.AutoSizeMode = AutoSizeMode.GrowAndShrink

        Dim dif_tg1 As Integer = tlp_datos_tnp.RowCount - 1
        For r As Integer = 0 To dif_tg1
            tlp_datos_tnp.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_datos_tnp.RowCount))
        Next
        Dim dif_ltr4 As Integer = tlp_datos_tnp.ColumnCount - 1
        For w As Integer = 0 To dif_ltr4
            tlp_datos_tnp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_datos_tnp.ColumnCount))
        Next
        tlp_datos_tnp.Dock = DockStyle.Fill

        Dim lb_num_tnp As New Label
        Dim lb_estado_tnp As New Label
        lb_num_tnp = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_num_tnp", "Num. Tnp", "", 1)
        lb_estado_tnp = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_estado_tnp", "Estado Tnp", "", 1)

        Dim tb_num_tnp As New TextBox
        Dim tb_estado_tnp As New TextBox
        tb_num_tnp = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_num_tnp", "", "", 0)
        tb_estado_tnp = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_estado_tnp", "", "", 0)

        tlp_datos_tnp.Controls.Add(lb_num_tnp, 0, 0)
        tlp_datos_tnp.Controls.Add(lb_estado_tnp, 1, 0)
        tlp_datos_tnp.Controls.Add(tb_num_tnp, 0, 1)
        tlp_datos_tnp.SetColumnSpan(tb_num_tnp, 1)
        tlp_datos_tnp.Controls.Add(tb_estado_tnp, 1, 1)
        tlp_datos_tnp.SetColumnSpan(tb_estado_tnp, 2)

        ' Economic panel, 4 by 4. The estimated, committed and executed amounts sit in rows 1 to 3
        ' of columns 0 and 1. The Hr and Hcl boxes sit in row 0, after their shared label.
        Dim tlp_datos_economicos As New TableLayoutPanel
        tlp_datos_economicos.Location = New Point(1, 1)
        tlp_datos_economicos.Name = "tlp_datos_economicos"
        tlp_datos_economicos.ColumnCount = 4
        tlp_datos_economicos.RowCount = 4
        tlp_datos_economicos.AutoSize = True
        tlp_datos_economicos.AutoSizeMode = AutoSizeMode.GrowAndShrink

        Dim dif_tg2 As Integer = tlp_datos_economicos.RowCount - 1
        For r As Integer = 0 To dif_tg2
            tlp_datos_economicos.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_datos_economicos.RowCount))
        Next
        Dim dif_ltr5 As Integer = tlp_datos_economicos.ColumnCount - 1
        For w As Integer = 0 To dif_ltr5
            tlp_datos_economicos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_datos_economicos.ColumnCount))
        Next
        tlp_datos_economicos.Dock = DockStyle.Fill

        Dim lb_estimado As New Label
        Dim lb_comprometido As New Label
        Dim lb_ejecutado As New Label
        lb_estimado = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_estimado", "Estimado", "", 1)
        lb_comprometido = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_comprometido", "Comprometido", "", 1)
        lb_ejecutado = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_ejecutado", "Ejecutado", "", 1)

        Dim tb_estimado As New TextBox
        Dim tb_comprometido As New TextBox
        Dim tb_ejecutado As New TextBox
        tb_estimado = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_estimado", "", "", 0)
        tb_comprometido = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_comprometido", "", "", 0)
        tb_ejecutado = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_ejecutado", "", "", 0)


        Dim lb_hr_hcl As New Label
        Dim tb_hr As New TextBox
        Dim tb_hcl As New TextBox
        lb_hr_hcl = funciones.crear_cuadro_herramienta(cuadros.Label, "lb_hr_hcl", "Hr/Hcl", "", 1)
        tb_hr = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_hr", "", "", 0)
        tb_hcl = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_hcl", "", "", 0)

        tlp_datos_economicos.Controls.Add(lb_estimado, 0, 1)
        tlp_datos_economicos.Controls.Add(lb_comprometido, 0, 2)
        tlp_datos_economicos.Controls.Add(lb_ejecutado, 0, 3)
        tlp_datos_economicos.Controls.Add(tb_estimado, 1, 1)
        tlp_datos_economicos.Controls.Add(tb_comprometido, 1, 2)
        tlp_datos_economicos.Controls.Add(tb_ejecutado, 1, 3)
        tlp_datos_economicos.Controls.Add(lb_hr_hcl, 1, 0)
        tlp_datos_economicos.Controls.Add(tb_hr, 2, 0)
        tlp_datos_economicos.Controls.Add(tb_hcl, 3, 0)

        ' Documents panel: add, delete, view and observations buttons down column 0, with the
        ' multiline observations box spanning columns 1 to 4 of the last row.
        Dim tlp_documentacion As New TableLayoutPanel
        tlp_documentacion.Location = New Point(1, 1)
        tlp_documentacion.Name = "tlp_documentacion"
        tlp_documentacion.ColumnCount = 5
        tlp_documentacion.RowCount = 4
        tlp_documentacion.AutoSize = True
        tlp_documentacion.AutoSizeMode = AutoSizeMode.GrowAndShrink

        Dim dif_tgd As Integer = tlp_documentacion.RowCount - 1
        For r As Integer = 0 To dif_tgd
            tlp_documentacion.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_documentacion.RowCount))
        Next
        Dim dif_ltr6 As Integer = tlp_documentacion.ColumnCount - 1
        For w As Integer = 0 To dif_ltr6
            tlp_documentacion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_documentacion.ColumnCount))
        Next
        tlp_documentacion.Dock = DockStyle.Fill

        Dim bt_añadir_documento As New Button
        bt_añadir_documento = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_añadir_documento", "", "Guardar documento", 1)
        imgNameBoton = "mas1"
        bt_añadir_documento.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_añadir_documento.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_documento.TextImageRelation = TextImageRelation.ImageAboveText
        ' Copies a chosen file into the order's folder and records it, storing the text of
        ' tb_observaciones with it.
        AddHandler bt_añadir_documento.Click, AddressOf guardar_documento_de_ot

        Dim bt_eliminar_documento As New Button
        bt_eliminar_documento = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_eliminar_documento", "", "Eliminar documento", 0)
        imgNameBoton = "menos1"
        bt_eliminar_documento.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_eliminar_documento.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_documento.TextImageRelation = TextImageRelation.ImageAboveText

        Dim bt_ver_documento As New Button
        bt_ver_documento = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_ver_documento", "", "Ver documento", 0)
        imgNameBoton = "ojo"
        bt_ver_documento.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_ver_documento.BackgroundImageLayout = ImageLayout.Zoom
        bt_ver_documento.TextImageRelation = TextImageRelation.ImageAboveText

        Dim bt_observaciones As New Button
        bt_observaciones = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_observaciones", "", "guardar observaciones", 0)
        imgNameBoton = "descripcion"
        bt_observaciones.BackgroundImage = My.Resources.ResourceManager.GetObject(imgNameBoton)
        bt_observaciones.BackgroundImageLayout = ImageLayout.Zoom
        bt_observaciones.TextImageRelation = TextImageRelation.ImageAboveText

        Dim tb_observaciones As New TextBox
        tb_observaciones = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_observaciones", "", "", 0)
        tb_observaciones.Multiline = True

        tlp_documentacion.Controls.Add(bt_añadir_documento, 0, 0)
        tlp_documentacion.Controls.Add(bt_eliminar_documento, 0, 1)
        tlp_documentacion.Controls.Add(bt_ver_documento, 0, 2)
        tlp_documentacion.Controls.Add(bt_observaciones, 0, 3)
        tlp_documentacion.Controls.Add(tb_observaciones, 1, 3)
        tlp_documentacion.SetColumnSpan(tb_observaciones, 4)
        ' The panels go into the designer group boxes last. The handlers search gb_ot,
        ' gb_fechas_ot and gb_datos_requeridos for their controls, so each panel must stay in
        ' these exact containers.
        gb_ot.Controls.Add(tlp_ot)
        gb_fechas_ot.Controls.Add(tlp_fechas)
        gb_datos_requeridos.Controls.Add(tlp_datos_requeridos)

        gb_tnp.Controls.Add(tlp_datos_tnp)
        gb_datos_economicos.Controls.Add(tlp_datos_economicos)
        gb_documentacion.Controls.Add(tlp_documentacion)

    End Sub
    ''' <summary>
    ''' Creates the folder when it is missing and returns the path with a backslash appended, so a
    ''' file name can be concatenated directly, as guardar_documento_de_ot does with _ruta.
    ''' </summary>
    Private Function crear_directorio(ruta As String) As String
        If Not System.IO.Directory.Exists(ruta) Then
            'Creamos el directorio si no existiera
            System.IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"
    End Function
    ''' <summary>
    ''' Escapes text for use inside single-quoted SQL literals. Each backslash is doubled, then each
    ''' quote is doubled, so O'Brien becomes O''Brien and a\b becomes a\\b. Null or empty input is
    ''' returned unchanged.
    ''' </summary>
    Private Function escapar_sql(texto As String) As String
        If String.IsNullOrEmpty(texto) Then
            Return texto
        End If
        Return texto.Replace("\", "\\").Replace("'", "''")
    End Function
    ''' <summary>
    ''' Click handler of bt_orden. It parses the order id from the button text, reloads every
    ''' section for that order through the Funciones recuperar_ methods, and replaces the breakdown
    ''' area of tlp_configurar_ot.
    ''' </summary>
    Private Sub seleccionar_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_Ot As New Button
        bt_Ot = sender
        ' The id comes from bt_orden's own text, as written by bt_orden_ot or bt_guardar_ot; every
        ' recuperar_ call below receives it.
        Dim id_ot As String = funciones.id_dato(bt_Ot.Text)

        funciones.recuperar_datos_ot(id_ot)
        funciones.recuperar_fechas_ot(id_ot)
        funciones.recuperar_datos_cliente_requeridos(id_ot)
        funciones.recuperar_datos_tnp(id_ot)
        funciones.recuperar_datos_economicos(id_ot)
        funciones.recuperar_documentacion(id_ot)

        ' Removes whatever occupies cells (0,5) and (0,10), which are the previous labour and
        ' executed-line group boxes, so each click starts from an empty breakdown area.
        tlp_configurar_ot.Controls.Remove(Me.tlp_configurar_ot.GetControlFromPosition(0, 5))
        tlp_configurar_ot.Controls.Remove(Me.tlp_configurar_ot.GetControlFromPosition(0, 10))
        Dim ck_mo_lineas As New CheckBox
        ' ck_mo_lineas is searched in the button's own parent, tlp_ot. If no match is found, the
        ' fresh unchecked CheckBox keeps the breakdown off.
        For Each control_ck As Control In funciones.ObtenerControles(Of CheckBox)(bt_Ot.Parent)
            If control_ck.Name = "ck_mo_lineas" Then
                ck_mo_lineas = control_ck
                Exit For
            End If
        Next
        If ck_mo_lineas.Checked Then
            Dim gb_mano_de_obra_ot As New GroupBox
            ' crear_gb_mano_de_obra_ot returns Nothing when the order has no live date row; in
            ' that case nothing is placed.
            gb_mano_de_obra_ot = crear_gb_mano_de_obra_ot(id_ot)

            If Not IsNothing(gb_mano_de_obra_ot) Then
                tlp_configurar_ot.Controls.Add(gb_mano_de_obra_ot, 0, 5)
                ' Each breakdown spans 19 columns and 5 rows: labour fills rows 5 to 9 and
                ' executed lines fill rows 10 to 14, matching the cells cleared above.
                tlp_configurar_ot.SetColumnSpan(gb_mano_de_obra_ot, 19)
                tlp_configurar_ot.SetRowSpan(gb_mano_de_obra_ot, 5)
            End If

            'desglose de lineas ejecutadas en ot

            Dim gb_lineas_ejecutadas_ot As New GroupBox
            gb_lineas_ejecutadas_ot = crear_gb_lineas_ejecutadas_ot(id_ot)

            If Not IsNothing(gb_mano_de_obra_ot) Then
                tlp_configurar_ot.Controls.Add(gb_lineas_ejecutadas_ot, 0, 10)
                tlp_configurar_ot.SetColumnSpan(gb_lineas_ejecutadas_ot, 19)
                tlp_configurar_ot.SetRowSpan(gb_lineas_ejecutadas_ot, 5)
            End If
        End If
        ' Unchecking after every click makes the breakdown a one-off request, so the next click on
        ' bt_orden only reloads the sections.
        ck_mo_lineas.Checked = False
    End Sub
    ''' <summary>
    ''' TextChanged handler of tb_ot. When the text looks like "(id) code", it looks up the newest
    ''' live index of that code in this asunto and shows that order on bt_orden.
    ''' </summary>
    Private Sub bt_orden_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_orden As New Button
        Dim tb As New TextBox
        tb = CType(sender, TextBox)

        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(Me)
            If ctrl.Name = "bt_orden" Then
                bt_orden = ctrl
                Exit For
            End If
        Next

        ' Only text with both parentheses triggers the lookup, as set by a chosen suggestion or by
        ' bt_guardar_ot. Ordinary typing therefore never queries the database.
        If tb.Text.Contains("(") And tb.Text.Contains(")") Then
            ' The code is everything after the first space. For "(42) OT-100", InStr gives the
            ' 1-based position 5; as a 0-based Substring start, that skips the space, and the
            ' length 11 - 5 = 6 yields "OT-100".
            Dim start As Integer = InStr(tb.Text, " ")
            Dim length As Integer = tb.Text.Length - start
            Dim cod As String = escapar_sql(tb.Text.Substring(start, length))


            Dim cs As String = "SELECT indice as cod, id_ot as id FROM DodoM_ots 
WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " AND cod_ot = '" & cod & "' ORDER BY indice DESC;"
            ' The query for every live index of the code, newest first, is kept on bt_orden.Tag.
            ' The list below takes only the row whose indice equals the maximum, so the latest
            ' index is selected.
            bt_orden.Tag = cs
            Dim orden As List(Of String) = funciones.consulta_lista_string("SELECT indice as cod, id_ot as id FROM DodoM_ots 
WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " AND cod_ot = '" & cod & "' AND indice IN ( SELECT MAX(indice) 
FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " AND cod_ot = '" & cod & "');")
            ' A code that matches no live order (half typed or deleted) leaves the button as it is.
            If orden.Count = 0 Then
                Exit Sub
            End If

            ' bt_orden.Text keeps the returned entry so later handlers can parse the id from it.
            ' Only the part after the first ")" is drawn as the button image, and the text itself
            ' is made transparent and 3-point.
            bt_orden.Text = orden(0)
            Dim obe As String = bt_orden.Text.Split(")")(1)
            Dim bm As Bitmap = funciones.convertir_texto_imagen(obe, 0, 12)
            bt_orden.BackgroundImage = bm
            bt_orden.BackgroundImageLayout = ImageLayout.Center
            bt_orden.TextImageRelation = TextImageRelation.ImageAboveText
            bt_orden.ForeColor = Color.Transparent
            bt_orden.TextAlign = ContentAlignment.BottomLeft
            bt_orden.Font = New Font("arial", 3, FontStyle.Regular)

        End If
    End Sub
    ''' <summary>
    ''' Creates a new order from the code typed in tb_ot. It computes the next index for that code
    ''' and asks for confirmation. It then inserts the order, its first state and its client-data
    ''' row, plus a Tnp record and state for a Tnp. Finally it returns the panel to selection mode
    ''' with the new order selected.
    ''' </summary>
    Private Sub bt_guardar_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_guardar As New Button
        bt_guardar = sender
        Dim cod_ot As String = ""
        Dim indice As Integer = 1
        Dim tipo_filiacion_ot As String = ""


        Dim tlp_ot As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_ot)
            If tlp.Name = "tlp_ot" Then
                tlp_ot = tlp
                Exit For
            End If
        Next

        Dim tb_ot As New TextBox
        For Each Tb As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_ot)
            If Tb.Name = "tb_ot" Then
                tb_ot = Tb
                Exit For
            End If
        Next

        Dim rb_tipo_ot As New RadioButton
        ' Picks the checked one of the two radio buttons placed directly in tlp_ot; the
        ' classification radio buttons sit in another panel and are not seen here.
        rb_tipo_ot = tlp_ot.Controls.OfType(Of RadioButton)().Where(Function(r) r.Checked).FirstOrDefault()

        ' An empty code stops the handler before any database access.
        If tb_ot.Text.Length = 0 Then
            MsgBox("Introduzca un número de ot. Proceso cancelado")
            Exit Sub
        Else
            cod_ot = tb_ot.Text
        End If


        tipo_filiacion_ot = rb_tipo_ot.Tag
        Dim id_tlp_ot_estado As Integer = 1
        Dim id_ot As Integer

        ' The next index counts every row with this code, whatever its asunto and including
        ' deleted rows. With indices 1 and 2 stored, tx is "2" and indice becomes 3. With none,
        ' MAX is null, and the check, which covers both DBNull and an empty result, leaves indice
        ' at 1.
        Dim tx As String = funciones.Consulta_string("SELECT MAX(indice) as indice FROM DodoM_ots WHERE cod_ot = '" & escapar_sql(cod_ot) & "';", "indice")
        If Not (IsDBNull(tx) Or tx = "") Then
            indice = Integer.Parse(tx) + 1
        End If

        ' Cancel exits without writing anything and leaves New checked.
        If MsgBox("¿Va a crear el/la " & tipo_filiacion_ot & " con número " & cod_ot & ", si es correcto pulsa Aceptar, en caso contrario Cancelar?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then

            'proceso para insertar ot

            Dim dt_ot As New DataTable
            dt_ot.Columns.Add("cod_ot")
            dt_ot.Columns.Add("indice")
            dt_ot.Columns.Add("ot_tnp")
            dt_ot.Columns.Add("id_asunto")
            dt_ot.Columns.Add("id_ot_t_estado")
            dt_ot.Columns.Add("e_crear")
            dt_ot.Columns.Add("f_crear")
            dt_ot.Rows.Add(cod_ot, indice, tipo_filiacion_ot, _asunto, id_tlp_ot_estado, _auth_id, Now)
            ' insert_tabla returns the new id_ot, which every following insert uses as its foreign
            ' key, so the order row must be written first.
            id_ot = funciones.insert_tabla(dt_ot, "DodoM_ots")

            'se inserta un estado para la ot, el estado en este caso se establece en uno "estado lanzado"
            Dim dt_ot_estados As New DataTable
            dt_ot_estados.Columns.Add("id_ot")
            dt_ot_estados.Columns.Add("id_ot_t_estado")
            dt_ot_estados.Columns.Add("e_crear")
            dt_ot_estados.Columns.Add("f_crear")
            dt_ot_estados.Rows.Add(id_ot, id_tlp_ot_estado, _auth_id, Now)
            funciones.insert_tabla(dt_ot_estados, "DodoM_ots_estados")

            ' id_tipo_not stays -1 when no classification radio button in gb_datos_requeridos is
            ' checked.
            Dim id_tipo_not As Integer = -1
            For Each rb_clas_ot As RadioButton In funciones.ObtenerControles(Of RadioButton)(gb_datos_requeridos)
                Dim rb_clas_ot_ As New RadioButton
                rb_clas_ot_ = rb_clas_ot
                If rb_clas_ot_.Checked Then
                    id_tipo_not = rb_clas_ot_.Tag
                    Exit For
                End If
            Next

            Dim dt_ot_cliente_datos_requeridos As New DataTable
            dt_ot_cliente_datos_requeridos.Columns.Add("id_ot")
            dt_ot_cliente_datos_requeridos.Columns.Add("id_tipo_not")
            dt_ot_cliente_datos_requeridos.Columns.Add("contrato_certificacion")
            dt_ot_cliente_datos_requeridos.Columns.Add("e_crear")
            dt_ot_cliente_datos_requeridos.Columns.Add("f_crear")
            ' contrato_certificacion starts out as the asunto id;
            ' guardar_datos_clientes_requeridos can later send a contract id or code for this
            ' field.
            dt_ot_cliente_datos_requeridos.Rows.Add(id_ot, id_tipo_not, _asunto, _auth_id, Now)
            funciones.insert_tabla(dt_ot_cliente_datos_requeridos, "DodoM_ots_datos_cliente")

            If tipo_filiacion_ot = "Tnp" Then
                ' The next Tnp number is one more than the largest live numero_tnp over all orders
                ' of this asunto, so with numbers 1 to 4 it gives 5. The LEFT JOIN and IFNULL make
                ' it 1 when none exists. The new order already exists here but has no Tnp yet, so
                ' it does not change the result.
                Dim num_tnp As String = funciones.Consulta_string("SELECT IFNULL(max(t.numero_tnp),0) + 1 as tnp FROM DodoM_ots as o LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar IS NULL WHERE o.id_asunto = " & _asunto, "tnp")
                Dim id_tlp_tnp_estado As Integer = 1
                Dim dt_ot_tnp As New DataTable
                dt_ot_tnp.Columns.Add("id_ot")
                dt_ot_tnp.Columns.Add("numero_tnp")
                dt_ot_tnp.Columns.Add("e_crear")
                dt_ot_tnp.Columns.Add("f_crear")
                dt_ot_tnp.Rows.Add(id_ot, num_tnp, _auth_id, Now)
                ' The Tnp id returned here keys its first state row, which is given state 1.
                Dim id_tnp As Integer = funciones.insert_tabla(dt_ot_tnp, "DodoM_ots_tnps")

                Dim dt_tnp_estados As New DataTable
                dt_tnp_estados.Columns.Add("id_tnp")
                dt_tnp_estados.Columns.Add("id_ot_tnp_t_estado")
                dt_tnp_estados.Columns.Add("e_crear")
                dt_tnp_estados.Columns.Add("f_crear")
                dt_tnp_estados.Rows.Add(id_tnp, id_tlp_tnp_estado, _auth_id, Now)
                funciones.insert_tabla(dt_tnp_estados, "DodoM_ots_tnps_estados")
            End If
            MsgBox("Se ha creado la/el " & tipo_filiacion_ot & " indicada/o")
        Else
            MsgBox("Proceso cancelado")
            Exit Sub
        End If

        ' Unchecking New fires ck_new_, which removes tb_ot and builds a new one with fresh
        ' suggestions. The box is therefore searched for again below instead of reusing the old
        ' reference.
        Dim ck_new As New CheckBox
        For Each ck_new_ As CheckBox In funciones.ObtenerControles(Of CheckBox)(tlp_ot)
            If ck_new_.Name = "ck_new" Then
                ck_new = ck_new_
                Exit For
            End If
        Next
        ck_new.Checked = False

        For Each Tb As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_ot)
            If Tb.Name = "tb_ot" Then
                tb_ot = Tb
                Exit For
            End If
        Next
        ' Writing "(id) code" into the new box fires bt_orden_ot, which selects the just-created
        ' order on bt_orden.
        tb_ot.Text = "(" & id_ot & ") " & cod_ot
    End Sub
    ''' <summary>
    ''' Soft-deletes the order on bt_orden after a Yes/No confirmation, stamping e_eliminar and
    ''' f_eliminar on its DodoM_ots row keyed by id_ot. The listing queries filter on f_eliminar, so
    ''' the order drops out of them.
    ''' </summary>
    Private Sub bt_eliminar_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_eliminar As New Button
        bt_eliminar = sender
        Dim id_ot As String = ""
        Dim bt_orden As New Button
        ' Without Exit For, the last matching button wins; Load creates a single bt_orden.
        For Each bt_or As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt_or.Name = "bt_orden" Then
                bt_orden = bt_or
                id_ot = funciones.id_dato(bt_orden.Text)
            End If
        Next

        ' With no order on bt_orden the id is empty, and the handler ends without a message.
        If id_ot.Length > 0 Then
            If MsgBox("Quiere eliminar la ot seleccionada?", vbYesNo) = vbNo Then
                Exit Sub
            End If

            Dim dato_update As New List(Of Hashtable)
            Dim ht_update As New Hashtable
            ht_update.Add("id_ot", id_ot)
            ht_update.Add("e_eliminar", _auth_id)
            ht_update.Add("f_eliminar", Now)
            dato_update.Add(ht_update)
            If dato_update.Count <> 0 Then
                Dim tb_ot_update As New DataTable
                funciones.update_multiple_tabla(dato_update, "DodoM_ots", "id_ot", tb_ot_update)
            End If
            MsgBox("La ot seleccionada se ha eliminado")
        End If
    End Sub
    ''' <summary>
    ''' CheckedChanged handler of ck_new. It swaps the order code box between entry mode and
    ''' selection mode and sets which order buttons are enabled.
    ''' </summary>
    Private Sub ck_new_(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ck_new As New CheckBox
        ck_new = sender
        Dim bt_guardar As New Button
        For Each bt As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt.Name = "bt_guardar" Then
                bt_guardar = bt
                Exit For
            End If
        Next
        Dim bt_eliminar As New Button
        For Each bt As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt.Name = "bt_eliminar" Then
                bt_eliminar = bt
                Exit For
            End If
        Next
        Dim bt_Ot As New Button
        For Each bt As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt.Name = "bt_orden" Then
                bt_Ot = bt
                Exit For
            End If
        Next
        Dim tlp_ot As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_ot)
            If tlp.Name = "tlp_ot" Then
                tlp_ot = tlp
                Exit For
            End If
        Next

        Dim tb_ot As New TextBox
        Dim orden_lbx As New ListBox
        ' Entry mode: the old box and the suggestion list are removed and replaced by a bare tb_ot
        ' with neither suggestions nor bt_orden_ot. Typing a new code therefore selects nothing,
        ' and only save stays enabled.
        If ck_new.Checked Then
            For Each tb As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_ot)
                If tb.Name = "tb_ot" Then
                    tb_ot = tb
                    tlp_ot.Controls.Remove(tb_ot)
                    Exit For
                End If
            Next
            For Each lbx As ListBox In funciones.ObtenerControles(Of ListBox)(tlp_ot)
                If lbx.Name = "lbx_ot" Then
                    orden_lbx = lbx
                    tlp_ot.Controls.Remove(orden_lbx)
                    Exit For
                End If
            Next
            tb_ot = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_ot", "", "", 1)
            tlp_ot.Controls.Add(tb_ot, 0, 1)
            tlp_ot.SetColumnSpan(tb_ot, 3)
            bt_guardar.Enabled = True
            bt_eliminar.Enabled = False
            bt_Ot.Enabled = False
        Else
            ' Selection mode: tb_ot is rebuilt with a freshly queried order list, so orders
            ' created since load appear in the suggestions. The list box is created and added
            ' again because entry mode removed it.
            For Each tb As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_ot)
                If tb.Name = "tb_ot" Then
                    tb_ot = tb
                    tlp_ot.Controls.Remove(tb_ot)

                    Exit For
                End If
            Next
            tb_ot = funciones.crear_cuadro_herramienta(cuadros.textbox, "tb_ot", "", "", 1)
            orden_lbx = funciones.crear_cuadro_herramienta(cuadros.Lista, "lbx_ot", "", "", 1)
            orden_lbx.Visible = False
            Dim orden_cs As String = "SELECT id_ot as id, cod_ot as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & ";"
            Dim orden As List(Of String) = funciones.consulta_lista_string(orden_cs)
            Dim autocomplete_orden As New Empleado(_auth_id, orden, Now)
            AddHandler tb_ot.TextChanged, AddressOf autocomplete_orden.tb_TextChanged
            AddHandler tb_ot.Click, AddressOf autocomplete_orden.input_Click
            AddHandler orden_lbx.KeyUp, AddressOf autocomplete_orden.lista_autocomplete_KeyUp
            AddHandler tb_ot.TextChanged, AddressOf bt_orden_ot
            tlp_ot.Controls.Add(tb_ot, 0, 1)
            tlp_ot.SetColumnSpan(tb_ot, 3)
            tlp_ot.Controls.Add(orden_lbx, 0, 2)
            tlp_ot.SetColumnSpan(orden_lbx, 3)
            tlp_ot.SetRowSpan(orden_lbx, 2)
            bt_guardar.Enabled = False
            bt_eliminar.Enabled = True
            bt_Ot.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Stores the picker date, as yyyy-MM-dd, in f_inicio of the selected order through
    ''' funciones.insertar_fecha_ot, then reloads the dates with recuperar_fechas_ot. The end and
    ''' certification handlers below follow the same steps with another column name.
    ''' </summary>
    Private Sub guardar_f_inicio_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim tiempo As DateTimePicker = New DateTimePicker
        Dim fecha As String
        For Each tb As System.Windows.Forms.DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_fechas_ot)
            If tb.Name = "dtp_fechas" Then
                fecha = tb.Value.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next

        Dim id_ot As String = ""
        Dim bt_Ot As New Button
        For Each bt_orden_ot As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt_orden_ot.Name = "bt_orden" Then
                bt_Ot = bt_orden_ot
                id_ot = funciones.id_dato(bt_Ot.Text)
            End If
        Next
        ' Nothing is saved when bt_orden holds no order id.
        If id_ot.Length > 0 Then
            funciones.insertar_fecha_ot("f_inicio", fecha, id_ot)
            funciones.recuperar_fechas_ot(id_ot)
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the start-date handler, writing the picker date to f_fin.
    ''' </summary>
    Private Sub guardar_f_fin_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim tiempo As DateTimePicker = New DateTimePicker
        Dim fecha As String
        For Each tb As System.Windows.Forms.DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_fechas_ot)
            If tb.Name = "dtp_fechas" Then
                fecha = tb.Value.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next

        Dim id_ot As String = ""
        Dim bt_Ot As New Button
        For Each bt_orden_ot As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt_orden_ot.Name = "bt_orden" Then
                bt_Ot = bt_orden_ot
                id_ot = funciones.id_dato(bt_Ot.Text)
            End If
        Next
        If id_ot.Length > 0 Then
            funciones.insertar_fecha_ot("f_fin", fecha, id_ot)
            funciones.recuperar_fechas_ot(id_ot)
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the start-date handler, writing the picker date to f_certificacion.
    ''' </summary>
    Private Sub guardar_f_certificacion_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim tiempo As DateTimePicker = New DateTimePicker
        Dim fecha As String
        For Each tb As System.Windows.Forms.DateTimePicker In funciones.ObtenerControles(Of DateTimePicker)(gb_fechas_ot)
            If tb.Name = "dtp_fechas" Then
                fecha = tb.Value.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next

        Dim id_ot As String = ""
        Dim bt_Ot As New Button
        For Each bt_orden_ot As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt_orden_ot.Name = "bt_orden" Then
                bt_Ot = bt_orden_ot
                id_ot = funciones.id_dato(bt_Ot.Text)
            End If
        Next
        If id_ot.Length > 0 Then
            funciones.insertar_fecha_ot("f_certificacion", fecha, id_ot)
            funciones.recuperar_fechas_ot(id_ot)
        End If
    End Sub
    ''' <summary>
    ''' Handler of the button whose tooltip reads "Quitar fecha de fin". It sends an empty string as
    ''' f_fin for the selected order without reading the picker, then reloads the dates.
    ''' </summary>
    Private Sub guardar_f_continua_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim tiempo As DateTimePicker = New DateTimePicker
        Dim fecha As String = ""

        Dim id_ot As String = ""
        Dim bt_Ot As New Button
        For Each bt_orden_ot As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt_orden_ot.Name = "bt_orden" Then
                bt_Ot = bt_orden_ot
                id_ot = funciones.id_dato(bt_Ot.Text)
            End If
        Next
        If id_ot.Length > 0 Then
            funciones.insertar_fecha_ot("f_fin", fecha, id_ot)
            funciones.recuperar_fechas_ot(id_ot)
        End If
    End Sub
    ''' <summary>
    ''' Collects the client-required fields from gb_datos_requeridos by control name, with "" or -1
    ''' for anything empty. It passes them, with the selected order id, to
    ''' funciones.insertar_datos_cliente_requeridos.
    ''' </summary>
    Private Sub guardar_datos_clientes_requeridos(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim descripcion As String = ""
        Dim tag As String = ""
        Dim supervisor As Integer = -1
        Dim cod_certificacion As String = ""
        Dim num_acta As String = ""
        Dim cod_imputacion As String = ""
        Dim num_autorizacion As String = ""
        Dim contrato_certificacion As String = ""
        Dim id_tipo_not As Integer = -1

        Dim tb_tag As New TextBox
        Dim tb_cod_certificacion As New TextBox
        Dim tb_descripcion As New TextBox
        Dim tb_supervisor As New TextBox
        Dim tb_num_acta As New TextBox
        Dim tb_cod_imputacion As New TextBox
        Dim tb_num_autorizacion As New TextBox
        Dim tb_contrato_certificacion As New TextBox

        ' Each loop finds one named box and copies its text only when it is non-empty. An empty
        ' box leaves the default value, and the loop goes on over the remaining boxes.
        For Each tb_t As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_requeridos)
            If tb_t.Name = "tb_tag" Then
                tb_tag = tb_t
                If tb_tag.TextLength <> 0 Then
                    tag = tb_tag.Text
                    Exit For
                End If
            End If
        Next
        For Each tb_t As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_requeridos)
            If tb_t.Name = "tb_acta" Then
                tb_num_acta = tb_t
                If tb_num_acta.TextLength <> 0 Then
                    num_acta = tb_num_acta.Text
                    Exit For
                End If
            End If
        Next
        For Each tb_t As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_requeridos)
            If tb_t.Name = "tb_imputacion" Then
                tb_cod_imputacion = tb_t
                If tb_cod_imputacion.TextLength <> 0 Then
                    cod_imputacion = tb_cod_imputacion.Text
                    Exit For
                End If
            End If
        Next
        For Each tb_t As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_requeridos)
            If tb_t.Name = "tb_autorizacion" Then
                tb_num_autorizacion = tb_t
                If tb_num_autorizacion.TextLength <> 0 Then
                    num_autorizacion = tb_num_autorizacion.Text

                    Exit For
                End If
            End If
        Next
        For Each tb_t As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_requeridos)
            If tb_t.Name = "tb_certificacion" Then
                tb_cod_certificacion = tb_t
                If tb_cod_certificacion.TextLength <> 0 Then
                    cod_certificacion = tb_cod_certificacion.Text
                    Exit For
                Else
                    Exit For
                End If
            End If
        Next
        For Each tb_t As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_requeridos)
            If tb_t.Name = "tb_supervisor" Then
                tb_supervisor = tb_t
                If tb_supervisor.TextLength <> 0 Then
                    ' A supervisor chosen from the suggestions is stored as the id parsed by
                    ' id_dato, converted to Integer.
                    supervisor = funciones.id_dato(tb_supervisor.Text)

                    Exit For
                End If
            End If
        Next
        For Each tb_t As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_requeridos)
            If tb_t.Name = "tb_descripcion" Then
                tb_descripcion = tb_t
                If tb_descripcion.TextLength <> 0 Then
                    descripcion = tb_descripcion.Text
                    Exit For
                Else
                    Exit For
                End If
            End If
        Next
        For Each tb_t As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_requeridos)
            If tb_t.Name = "tb_contrato_certificacion" Then
                tb_contrato_certificacion = tb_t
                If tb_contrato_certificacion.TextLength <> 0 Then
                    contrato_certificacion = tb_contrato_certificacion.Text
                    ' A contract picked from the suggestions contains "(" and is stored as its
                    ' parsed id; a code typed by hand is stored as written.
                    If contrato_certificacion.Contains("(") Then
                        contrato_certificacion = funciones.id_dato(tb_contrato_certificacion.Text)
                    End If

                    Exit For
                Else
                    Exit For
                End If
            End If
        Next

        ' The checked classification radio button gives id_tipo_not through its Tag; it stays -1
        ' when none is checked.
        For Each rb_clas_ot As RadioButton In funciones.ObtenerControles(Of RadioButton)(gb_datos_requeridos)
            Dim rb_clas_ot_ As New RadioButton
            rb_clas_ot_ = rb_clas_ot
            If rb_clas_ot_.Checked Then
                id_tipo_not = rb_clas_ot_.Tag
                Exit For
            End If
        Next

        'para lanzar la insert tenemos que tener la id de la ot, para ello buscamos esa id en el texto de bt_orden

        Dim id_ot As String = ""
        Dim bt_Ot As New Button
        For Each bt_orden_ot As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt_orden_ot.Name = "bt_orden" Then
                bt_Ot = bt_orden_ot
                id_ot = funciones.id_dato(bt_Ot.Text)
            End If
        Next
        If id_ot.Length > 0 Then
            funciones.insertar_datos_cliente_requeridos(descripcion, tag, supervisor, cod_certificacion, num_acta, cod_imputacion, num_autorizacion, contrato_certificacion, id_tipo_not, id_ot)
        End If
    End Sub
    ''' <summary>
    ''' Builds the labour breakdown for an order as a grid of buttons and labels inside a new group
    ''' box, using the order's live start and end dates as the range. Returns Nothing when the order
    ''' has no live row in DodoM_ots_fechas.
    ''' </summary>
    Public Function crear_gb_mano_de_obra_ot(id_ot As Integer) As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_ As New GroupBox
        gb_ = funciones.crear_groupbox_generico("gb_mano_de_obra_ot", "Empleados en Ot", "")
        Dim dt_f_fecha_ot As New DataTable
        dt_f_fecha_ot = funciones.Consulta_datatable("SELECT f_inicio, f_fin FROM DodoM_ots_fechas WHERE f_eliminar IS NULL AND id_ot = " & id_ot)
        ' Both ends default to today, and a missing f_inicio or f_fin keeps that default. With
        ' several date rows, the last non-null value wins. An order started a week ago with no end
        ' therefore covers that week up to today.
        Dim f_inicio_ot As String = Now.ToString("yyyy-MM-dd")
        Dim f_fin_ot As String = Now.ToString("yyyy-MM-dd")
        If dt_f_fecha_ot.Rows.Count <> 0 Then

            For Each dia In dt_f_fecha_ot.Rows
                If Not IsDBNull(dia("f_inicio")) Then
                    f_inicio_ot = CDate(dia("f_inicio")).ToString("yyyy-MM-dd")
                End If
                If Not IsDBNull(dia("f_fin")) Then
                    f_fin_ot = CDate(dia("f_fin")).ToString("yyyy-MM-dd")
                End If
            Next
            Dim dt_mano_obra_ot As New DataTable
            ' funciones.dt_empleados_en_ot supplies the table; its first three columns become
            ' buttons and the later columns become numeric labels.
            dt_mano_obra_ot = funciones.dt_empleados_en_ot(id_ot, f_inicio_ot, f_fin_ot)

            Dim tlp_empleados_ot As New TableLayoutPanel
            tlp_empleados_ot.Location = New Point(1, 1)
            tlp_empleados_ot.Name = "tlp_empleados_ot"
            ' One spare column and two extra rows: row 0 holds the headers, and data row n goes to
            ' grid row n + 1. Three employees give 5 grid rows.
            tlp_empleados_ot.ColumnCount = dt_mano_obra_ot.Columns.Count + 1
            tlp_empleados_ot.RowCount = dt_mano_obra_ot.Rows.Count + 1 + 1
            tlp_empleados_ot.AutoSize = True
            tlp_empleados_ot.AutoSizeMode = AutoSizeMode.GrowAndShrink
            tlp_empleados_ot.AutoScroll = True

            Dim dif_f As Integer = tlp_empleados_ot.RowCount - 1
            For r As Integer = 0 To dif_f
                ' Fixed sizes: 30-pixel rows, column 1 at 200 pixels, column 2 at 100 and every
                ' other column at 50.
                tlp_empleados_ot.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Next
            Dim dif_c As Integer = tlp_empleados_ot.ColumnCount - 1
            For c As Integer = 0 To dif_c
                If c = 1 Then
                    tlp_empleados_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 200))
                ElseIf c = 2 Then
                    tlp_empleados_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 100))
                Else
                    tlp_empleados_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50))
                End If
            Next

            tlp_empleados_ot.Dock = DockStyle.Fill
            Dim dif_ci As Integer = dt_mano_obra_ot.Columns.Count - 1
            For ci As Integer = 0 To dif_ci
                Dim bt_cabecera As New Button
                Dim nombre As String = ""
                ' Headers after column 2 drop the first five characters of the column name:
                ' "xxxx_abc" (8 characters) gives Substring(5, 3) = "abc".
                If ci > 2 Then
                    nombre = dt_mano_obra_ot.Columns(ci).ColumnName.Substring(5, dt_mano_obra_ot.Columns(ci).ColumnName.Length - 5)
                Else
                    nombre = dt_mano_obra_ot.Columns(ci).ColumnName
                End If
                bt_cabecera = funciones.crear_cuadro_herramienta(cuadros.Boton, dt_mano_obra_ot.Columns(ci).ColumnName, nombre, 0, 1)
                tlp_empleados_ot.Controls.Add(bt_cabecera, ci, 0)
            Next


            For Each dr In dt_mano_obra_ot.Rows

                For Each dc In dt_mano_obra_ot.Columns
                    ' The column index decides the cell type. Columns 0 to 2 are buttons named
                    ' bt_col_row and later columns are labels named lt_col_row, each placed one
                    ' grid row below its data row.
                    Dim index_c As Integer = dt_mano_obra_ot.Columns.IndexOf(dc)
                    If index_c <= 2 Then
                        Dim bt_caja As New Button
                        Dim fila As String = dt_mano_obra_ot.Rows.IndexOf(dr)
                        Dim texto As String = dt_mano_obra_ot.Rows(CInt(fila))(index_c)
                        bt_caja = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_" & index_c & "_" & fila, texto, 0, 1)
                        tlp_empleados_ot.Controls.Add(bt_caja, index_c, CInt(fila) + 1)
                    Else
                        Dim lt_caja As New Label
                        Dim fila As String = dt_mano_obra_ot.Rows.IndexOf(dr)
                        Dim texto As String = dt_mano_obra_ot.Rows(CInt(fila))(index_c)
                        lt_caja = funciones.crear_cuadro_herramienta(cuadros.Label, "lt_" & index_c & "_" & fila, texto, 0, 1)
                        ' Non-zero values are highlighted in pale green. The text must convert
                        ' with CDec, so these columns are expected to hold numbers.
                        If CDec(texto) <> 0 Then
                            lt_caja.BackColor = Color.PaleGreen
                        End If
                        tlp_empleados_ot.Controls.Add(lt_caja, index_c, CInt(fila) + 1)
                    End If
                Next

            Next
            gb_.Controls.Add(tlp_empleados_ot)
            Return gb_
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Same construction as crear_gb_mano_de_obra_ot, for executed lines from
    ''' funciones.dt_lineas_ejecutadas_en_ot. Only the first two columns are buttons, column 1 is
    ''' 300 pixels wide, headers are trimmed from column 2 on, and non-zero values are pale
    ''' turquoise.
    ''' </summary>
    Public Function crear_gb_lineas_ejecutadas_ot(id_ot As Integer) As GroupBox
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_ As New GroupBox
        gb_ = funciones.crear_groupbox_generico("gb_lineas_ejecutadas_ot", "Lineas Ejecutadas en Ot", "")
        Dim dt_f_fecha_ot As New DataTable
        dt_f_fecha_ot = funciones.Consulta_datatable("SELECT f_inicio, f_fin FROM DodoM_ots_fechas WHERE f_eliminar IS NULL AND id_ot = " & id_ot)
        ' The range defaults to today at both ends and is overwritten by the non-null dates of the
        ' live date rows, the last row winning.
        Dim f_inicio_ot As String = Now.ToString("yyyy-MM-dd")
        Dim f_fin_ot As String = Now.ToString("yyyy-MM-dd")
        If dt_f_fecha_ot.Rows.Count <> 0 Then

            For Each dia In dt_f_fecha_ot.Rows
                If Not IsDBNull(dia("f_inicio")) Then
                    f_inicio_ot = CDate(dia("f_inicio")).ToString("yyyy-MM-dd")
                End If
                If Not IsDBNull(dia("f_fin")) Then
                    f_fin_ot = CDate(dia("f_fin")).ToString("yyyy-MM-dd")
                End If
            Next
            Dim dt_lineas_ejecutadas_ot As New DataTable
            dt_lineas_ejecutadas_ot = funciones.dt_lineas_ejecutadas_en_ot(id_ot, f_inicio_ot, f_fin_ot)

            Dim tlp_lineas_ot As New TableLayoutPanel
            tlp_lineas_ot.Location = New Point(1, 1)
            tlp_lineas_ot.Name = "tlp_lineas_ot"
            tlp_lineas_ot.ColumnCount = dt_lineas_ejecutadas_ot.Columns.Count + 1
            ' Header in row 0, data row n in grid row n + 1, plus one spare row.
            tlp_lineas_ot.RowCount = dt_lineas_ejecutadas_ot.Rows.Count + 1 + 1
            tlp_lineas_ot.AutoSize = True
            tlp_lineas_ot.AutoSizeMode = AutoSizeMode.GrowAndShrink
            tlp_lineas_ot.AutoScroll = True

            Dim dif_f As Integer = tlp_lineas_ot.RowCount - 1
            For r As Integer = 0 To dif_f
                tlp_lineas_ot.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Next
            Dim dif_c As Integer = tlp_lineas_ot.ColumnCount - 1
            For c As Integer = 0 To dif_c
                If c = 1 Then
                    tlp_lineas_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 300))
                Else
                    tlp_lineas_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 50))
                End If
            Next

            tlp_lineas_ot.Dock = DockStyle.Fill
            Dim dif_ci As Integer = dt_lineas_ejecutadas_ot.Columns.Count - 1
            For ci As Integer = 0 To dif_ci
                Dim bt_cabecera As New Button
                Dim nombre As String = ""
                ' From column 2 on, the first five characters of each column name are dropped for
                ' the header caption.
                If ci > 1 Then
                    nombre = dt_lineas_ejecutadas_ot.Columns(ci).ColumnName.Substring(5, dt_lineas_ejecutadas_ot.Columns(ci).ColumnName.Length - 5)
                Else
                    nombre = dt_lineas_ejecutadas_ot.Columns(ci).ColumnName
                End If
                bt_cabecera = funciones.crear_cuadro_herramienta(cuadros.Boton, dt_lineas_ejecutadas_ot.Columns(ci).ColumnName, nombre, 0, 1)
                tlp_lineas_ot.Controls.Add(bt_cabecera, ci, 0)
            Next


            For Each dr In dt_lineas_ejecutadas_ot.Rows

                For Each dc In dt_lineas_ejecutadas_ot.Columns
                    Dim index_c As Integer = dt_lineas_ejecutadas_ot.Columns.IndexOf(dc)
                    If index_c <= 1 Then
                        Dim bt_caja As New Button
                        Dim fila As String = dt_lineas_ejecutadas_ot.Rows.IndexOf(dr)
                        Dim texto As String = dt_lineas_ejecutadas_ot.Rows(CInt(fila))(index_c)
                        bt_caja = funciones.crear_cuadro_herramienta(cuadros.Boton, "bt_" & index_c & "_" & fila, texto, 0, 1)
                        tlp_lineas_ot.Controls.Add(bt_caja, index_c, CInt(fila) + 1)
                    Else
                        Dim lt_caja As New Label
                        Dim fila As String = dt_lineas_ejecutadas_ot.Rows.IndexOf(dr)
                        Dim texto As String = dt_lineas_ejecutadas_ot.Rows(CInt(fila))(index_c)
                        lt_caja = funciones.crear_cuadro_herramienta(cuadros.Label, "lt_" & index_c & "_" & fila, texto, 0, 1)
                        ' Non-zero values get a pale turquoise background; the text must convert
                        ' with CDec.
                        If CDec(texto) <> 0 Then
                            lt_caja.BackColor = Color.PaleTurquoise
                        End If
                        tlp_lineas_ot.Controls.Add(lt_caja, index_c, CInt(fila) + 1)
                    End If
                Next

            Next
            gb_.Controls.Add(tlp_lineas_ot)
            Return gb_
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Searches orders whose code contains the text of tb_ot, in every asunto. It shows the result
    ''' in Resultado_ot_por_contrato when the user's permissions allow that form.
    ''' </summary>
    Private Sub buscar_ot_en_contratos(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim excell As New Formatos_Excel(_asunto, _auth_id, _id_cliente)

        Dim bt_filtrar_contrato As New Button
        bt_filtrar_contrato = sender

        Dim cod_ot As String = ""
        ' tb_ot is looked up in the button's parent, tlp_ot. Its text is used as typed, so a "(id)
        ' code" entry searches for that whole text.
        For Each tb_of_ot As TextBox In funciones.ObtenerControles(Of TextBox)(bt_filtrar_contrato.Parent)
            If tb_of_ot.Name = "tb_ot" Then
                Dim tb As New TextBox
                tb = tb_of_ot
                cod_ot = tb.Text
                Exit For
            End If
        Next

        Dim dt_resultado_seguimiento_cartas As New DataTable
        ' LIKE '%text%' matches the code anywhere, so an empty box lists every live order. The
        ' LEFT JOINs keep orders without an asunto name or description, and GROUP BY o.id_ot gives
        ' one row per order. The text passes through escapar_sql first.
        dt_resultado_seguimiento_cartas = funciones.Consulta_datatable("SELECT 
o.id_ot,
a.asunto,
o.cod_ot,
o.indice,
d.descripcion as descripcion_ot,
o.ot_tnp
FROM DodoM_ots as o 
LEFT JOIN asuntos as a ON a.id_asunto=o.id_asunto
LEFT JOIN DodoM_ots_datos_cliente as d ON d.id_ot=o.id_ot and d.f_eliminar IS NULL
WHERE o.cod_ot LIKE '%" & escapar_sql(cod_ot) & "%' AND o.f_eliminar IS NULL GROUP BY o.id_ot
ORDER BY cod_ot ASC;")
        ' The form opens only when PermissionGuard accepts the permission named
        ' acceso_form_resultado_ot_por_contrato; otherwise the query result is simply dropped.
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_resultado_ot_por_contrato", Me) Then
            Dim frm As New Resultado_ot_por_contrato
            frm._asunto = _asunto
            frm.dt = dt_resultado_seguimiento_cartas
            frm._auth_id = _auth_id
            frm._id_cliente = _id_cliente
            frm._permisos = _permisos
            frm._permisos_cptcn = _permisos_cptcn
            frm.formllamador = Me
            frm.Show()

            ' Activates the first open form with that Name, so the results come to the front.
            For Each ventana As Form In Application.OpenForms
                If ventana.Name = "Resultado_ot_por_contrato" Then
                    ventana.Activate()
                    Exit For
                End If
            Next

        End If
    End Sub
    ''' <summary>
    ''' Copies a file picked by the user into a folder per contract and order, records it in
    ''' DodoM_norravex_documentacion, and reloads the documents section.
    ''' </summary>
    Private Sub guardar_documento_de_ot(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim observaciones As String = ""
        Dim nom_documento As String = ""
        Dim origen_documento As String = ""
        Dim id_ot As String = ""

        Dim bt_Ot As New Button
        For Each bt_orden_ot As Button In funciones.ObtenerControles(Of Button)(gb_ot)
            If bt_orden_ot.Name = "bt_orden" Then
                bt_Ot = bt_orden_ot
                id_ot = funciones.id_dato(bt_Ot.Text)
            End If
        Next
        If id_ot.Length > 0 Then
            ' The folder name is the code and index joined by an underscore, so OT-100 with index
            ' 3 gives OT-100_3 and each index has its own folder.
            Dim cod_carpeta As String = funciones.Consulta_string("SELECT CONCAT(cod_ot, '_', indice) as cod_ot FROM DodoM_ots WHERE id_ot = " & id_ot, "cod_ot")
            Dim cod_contrato_certificacion As String = funciones.Consulta_string("SELECT c.cod_contrato FROM DodoM_ots as o LEFT JOIN DodoM_contrato_cliente As c On c.id_asunto=o.id_asunto
WHERE o.f_eliminar IS NULL AND c.f_eliminar IS NULL AND o.id_ot = " & id_ot, "cod_contrato")

            ' Slashes in the contract code become underscores so the code forms a single folder
            ' level; "C/12" becomes "C_12". The folder is created when missing and kept in _ruta.
            _ruta = crear_directorio("\\nas.example\Parada\3.- Produccion\3_1 Control de Costes\Certificaciones\" & cod_contrato_certificacion.Replace("/", "_") & "\" & cod_carpeta & "\")


            Dim gb_datos_economicos_ As New GroupBox
            ' The observations box is searched inside the group box that funciones.gb_padre
            ' returns for the clicked button; empty observations are stored as "".
            gb_datos_economicos = funciones.gb_padre(bt)
            Dim tb_observaciones As New TextBox
            Dim tb_hr As New TextBox
            Dim tb_hcl As New TextBox
            Dim tb_tag As New TextBox
            Dim tb_sup As New TextBox
            For Each Tb As TextBox In funciones.ObtenerControles(Of TextBox)(gb_datos_economicos)
                If Tb.Name = "tb_observaciones" Then
                    tb_observaciones = Tb
                    If tb_observaciones.TextLength <> 0 Then
                        observaciones = tb_observaciones.Text
                        Exit For
                    End If
                End If
            Next

            Dim dialog As New OpenFileDialog
            ' Cancelling the file dialog ends the handler before anything is copied or recorded.
            If dialog.ShowDialog() <> DialogResult.OK Then Exit Sub
            If dialog.FileName <> "" Then
                Dim extension As String = dialog.FileName.Split(".")(dialog.FileName.Split(".").Count - 1)

                origen_documento = dialog.FileName
                nom_documento = dialog.SafeFileName
                ' Only the file name is appended to the folder. A file of the same name already
                ' there stops the handler with a message, so nothing is overwritten and no record
                ' is added.
                Dim path As String = _ruta & nom_documento
                If Not System.IO.File.Exists(path) Then
                    System.IO.File.Copy(dialog.FileName, path)
                Else
                    MsgBox("El documento no se ha guardado")
                    Exit Sub
                End If
            End If


            ' The record keeps the file name as cod_documento and the full source path as
            ' origen_documento, together with the observations, the user and the time.
            Dim dt_documentacion As New List(Of Hashtable)
            Dim r_documento As New Hashtable
            r_documento.Add("id_ot", id_ot)
            r_documento.Add("cod_documento", nom_documento)
            r_documento.Add("origen_documento", origen_documento)
            r_documento.Add("observaciones", observaciones)
            r_documento.Add("e_crear", _auth_id)
            r_documento.Add("f_crear", Now)
            dt_documentacion.Add(r_documento)
            If dt_documentacion.Count <> 0 Then
                funciones.insert_multiple_tabla(dt_documentacion, "DodoM_norravex_documentacion")
            End If
            funciones.recuperar_documentacion(id_ot)
            MsgBox("Documento guardado")
        End If
    End Sub
End Class
