' Builds the whole form at run time and wires its controls to handlers in the rest of the class.
' Load creates three panels: a line-management panel of action buttons, an OT panel, and an
' equipment panel. It then creates two local folders whose paths are kept in _ruta and _ruta1. In
' the OT panel, typing in tb_ot triggers both the autocomplete object and bt_orden_ot, which looks
' up the newest index of the chosen OT and shows it on bt_orden. Clicking bt_orden runs
' seleccionar_ot, which turns that button's text into an id and selects the OT. Handlers find
' tb_ot and bt_orden by Name instead of through fields, so those names must stay unique where they
' are searched.
Imports System.IO

Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form

#Region "Funciones formulario"
    ''' <summary>
    ''' Autocomplete helper for the OT text box, built in Load from the list of OTs of the current
    ''' matter; its instance methods handle tb_ot and lbx_ot events.
    ''' </summary>
    Private autocomplete_ot As JalnoVio.Empleado
    ''' <summary>
    ''' Builds every panel before creating the folders, so if a folder cannot be created the
    ''' controls are already in place but _ruta and _ruta1 are not set.
    ''' </summary>
    Private Sub Control_Economico_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The helpers are built from the matter, auth and client ids held by the form, the same
        ' way every handler in this file builds its own copy.
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim mi_configurar_ot As New Configurar_ot
        '######################## GRUPO BOXS PRINCIPALES ###########################
        '################################ SUPERIOR #################################
        Dim consulta_asunto As String = mis_funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Text += " " & consulta_asunto
        '################################ CUERPO PRINCIPAL #########################
        '############################## READAPTACION ###############################
        '############################# CREACION DE TLP #############################
        '############################# CREACION DE GROUPBOX ########################
        '######################## SUPERIOR ############################
        Dim gb_gestion_de_lineas As New GroupBox
        gb_gestion_de_lineas = mis_funciones.crear_groupbox_generico("gb_gestion_de_lineas", "Gestión de líneas", 1)
        gb_gestion_de_lineas.Font = New Font("", 8, FontStyle.Bold)

        Dim tlp_gestion_de_lineas As New TableLayoutPanel
        tlp_gestion_de_lineas = mis_funciones.crear_tlp(3, 7, "tlp_gestion_de_lineas", 0)

        Dim bt_ejecutado_dia As New Button
        ' The first argument picks the kind of control: in this file 2 gives a TextBox, 3 a
        ' DateTimePicker, 5 a Button, 6 a CheckBox, 9 a ListBox and 11 a RadioButton, matching the
        ' variable each result is assigned to.
        bt_ejecutado_dia = mis_funciones.crear_cuadro_herramienta(5, "bt_ver_ejecutado_dia", "Ejecutado dia", "", 1)
        AddHandler bt_ejecutado_dia.Click, AddressOf Ejecutado_dia

        Dim dtp_fecha_ejecutado As New DateTimePicker
        dtp_fecha_ejecutado = mis_funciones.crear_cuadro_herramienta(3, "dtp_fecha_ejecutado", "", "0", 1)
        dtp_fecha_ejecutado.Font = New Font("arial", 10, FontStyle.Bold)

        Dim bt_imprimir_control_economico As New Button
        bt_imprimir_control_economico = mis_funciones.crear_cuadro_herramienta(5, "bt_imprimir_control_economico", "Imprimir", "", 1)
        AddHandler bt_imprimir_control_economico.Click, AddressOf imprimir_control_economico

        Dim bt_firmar_tnp As New Button
        bt_firmar_tnp = mis_funciones.crear_cuadro_herramienta(5, "bt_firmar_tnp", "Firmar TNP", "", 1)
        AddHandler bt_firmar_tnp.Click, AddressOf firmar_tnp

        Dim bt_generar_plantilla_produccion As New Button
        bt_generar_plantilla_produccion = mis_funciones.crear_cuadro_herramienta(5, "bt_generar_plantilla_produccion", "Plantilla Producción", "", 1)
        AddHandler bt_generar_plantilla_produccion.Click, AddressOf generar_plantilla_produccion

        Dim bt_actualizar_comprometido As New Button
        bt_actualizar_comprometido = mis_funciones.crear_cuadro_herramienta(5, "bt_actualizar_comprometido", "Actualizar Comprometido", "", 0)
        ' This handler is shared with bt_poner_a_cero_comprometido_no_ejecutado below, so any
        ' difference between the two actions must come from the sender, whose creation adds the
        ' "solo_ceros" value.
        AddHandler bt_actualizar_comprometido.Click, AddressOf pasar_ejecutado_a_comprometido

        Dim bt_poner_a_cero_comprometido_no_ejecutado As New Button
        bt_poner_a_cero_comprometido_no_ejecutado = mis_funciones.crear_cuadro_herramienta(5, "bt_poner_a_cero_comprometido_no_ejecutado", "Poner a Cero Comprometido no Ejecutado", "solo_ceros", 0)
        AddHandler bt_poner_a_cero_comprometido_no_ejecutado.Click, AddressOf pasar_ejecutado_a_comprometido

        Dim ck_fijar_precio_hora As New CheckBox
        ck_fijar_precio_hora = mis_funciones.crear_cuadro_herramienta(6, "ck_fijar_precio_hora", "fijar precio hora", "0", 1)
        ck_fijar_precio_hora.Font = New Font("arial", 8, FontStyle.Bold)
        ' Checked is set before the handler is attached, so aplicar_precio_hora_fijo is not raised
        ' while the form loads.
        ck_fijar_precio_hora.Checked = False
        AddHandler ck_fijar_precio_hora.CheckedChanged, AddressOf aplicar_precio_hora_fijo

        Dim tb_precio_hora As New TextBox
        tb_precio_hora = mis_funciones.crear_cuadro_herramienta(2, "tb_precio_hora", "", "", 1)

        Dim tb_buscar_ot As New TextBox
        Dim bt_buscar_ot As New Button
        tb_buscar_ot = mis_funciones.crear_cuadro_herramienta(2, "tb_buscar_ot", "", "", 1)
        bt_buscar_ot = mis_funciones.crear_cuadro_herramienta(5, "bt_buscar_ot", "Buscar Ot", "", 1)
        AddHandler bt_buscar_ot.Click, AddressOf buscar_ot_en_contratos

        Dim bt_desglosar_ejecutado As New Button
        bt_desglosar_ejecutado = mis_funciones.crear_cuadro_herramienta(5, "bt_desglosar_ejecutado", "Desglose Ejecutado", "", 1)
        AddHandler bt_desglosar_ejecutado.Click, AddressOf Ver_desglose_ejecutado

        Dim tb_buscar_linea As New TextBox
        tb_buscar_linea = mis_funciones.crear_cuadro_herramienta(2, "tb_buscar_linea", "", "", 1)
        ' Both search boxes, line and description, share one TextChanged handler.
        AddHandler tb_buscar_linea.TextChanged, AddressOf cambiar_texto_buscar_lineas

        Dim tb_buscar_descripcion As New TextBox
        tb_buscar_descripcion = mis_funciones.crear_cuadro_herramienta(2, "tb_buscar_descripcion", "", "", 1)
        AddHandler tb_buscar_descripcion.TextChanged, AddressOf cambiar_texto_buscar_lineas

        Dim bt_buscar_linea As New Button
        bt_buscar_linea = mis_funciones.crear_cuadro_herramienta(5, "bt_buscar_linea", "Buscar linea", "", 1)
        AddHandler bt_buscar_linea.Click, AddressOf buscar_linea_contrato

        Dim bt_certificacion_ot As New Button
        bt_certificacion_ot = mis_funciones.crear_cuadro_herramienta(5, "bt_certificacion_ot", "Certificar Ot", "Genera certificacion de la ot activa", 0)
        AddHandler bt_certificacion_ot.Click, AddressOf generar_certificacion_cliente

        Dim bt_certificar_ot_por_f_fin As New Button
        bt_certificar_ot_por_f_fin = mis_funciones.crear_cuadro_herramienta(5, "bt_certificar_ot_por_f_fin", "Certificar Ot Por Fecha Fin", "Genera certificacion de todas las ot con fecha fin seleccionada", 1)
        AddHandler bt_certificar_ot_por_f_fin.Click, AddressOf generar_certificacion_cliente_f_fin

        Dim ck_mi_directorio As New CheckBox
        ck_mi_directorio = mis_funciones.crear_cuadro_herramienta(6, "ck_mi_directorio", "Guardar en C:\", "Guarda directamente en mi ordenador C:\, si es false guarda en la nass", 1)
        ck_mi_directorio.Font = New Font("arial", 8, FontStyle.Bold)
        ' Starts checked and has no handler here; code that saves files must read its Checked
        ' state at that time.
        ck_mi_directorio.Checked = True

        ' Controls.Add takes column then row. For example, the print button sits at column 3, row
        ' 0 and covers rows 0 and 1 through its row span of 2.
        tlp_gestion_de_lineas.Controls.Add(bt_imprimir_control_economico, 3, 0)
        tlp_gestion_de_lineas.SetColumnSpan(bt_imprimir_control_economico, 1)
        tlp_gestion_de_lineas.SetRowSpan(bt_imprimir_control_economico, 2)
        tlp_gestion_de_lineas.Controls.Add(bt_generar_plantilla_produccion, 2, 2)
        tlp_gestion_de_lineas.SetColumnSpan(bt_generar_plantilla_produccion, 1)
        tlp_gestion_de_lineas.SetRowSpan(bt_generar_plantilla_produccion, 2)
        tlp_gestion_de_lineas.Controls.Add(bt_actualizar_comprometido, 1, 2)
        tlp_gestion_de_lineas.SetColumnSpan(bt_actualizar_comprometido, 1)
        tlp_gestion_de_lineas.SetRowSpan(bt_actualizar_comprometido, 2)
        tlp_gestion_de_lineas.Controls.Add(bt_poner_a_cero_comprometido_no_ejecutado, 1, 4)
        tlp_gestion_de_lineas.SetColumnSpan(bt_poner_a_cero_comprometido_no_ejecutado, 1)
        tlp_gestion_de_lineas.SetRowSpan(bt_poner_a_cero_comprometido_no_ejecutado, 2)
        tlp_gestion_de_lineas.Controls.Add(bt_certificacion_ot, 0, 4)
        tlp_gestion_de_lineas.SetColumnSpan(bt_certificacion_ot, 1)
        tlp_gestion_de_lineas.SetRowSpan(bt_certificacion_ot, 2)
        tlp_gestion_de_lineas.Controls.Add(bt_certificar_ot_por_f_fin, 0, 2)
        tlp_gestion_de_lineas.SetColumnSpan(bt_certificar_ot_por_f_fin, 1)
        tlp_gestion_de_lineas.SetRowSpan(bt_certificar_ot_por_f_fin, 2)
        tlp_gestion_de_lineas.Controls.Add(bt_ejecutado_dia, 0, 0)
        tlp_gestion_de_lineas.Controls.Add(dtp_fecha_ejecutado, 1, 0)
        tlp_gestion_de_lineas.Controls.Add(ck_fijar_precio_hora, 0, 1)
        tlp_gestion_de_lineas.Controls.Add(tb_precio_hora, 1, 1)
        tlp_gestion_de_lineas.Controls.Add(bt_buscar_linea, 0, 6)
        tlp_gestion_de_lineas.Controls.Add(tb_buscar_ot, 2, 5)
        tlp_gestion_de_lineas.Controls.Add(bt_buscar_ot, 2, 6)
        tlp_gestion_de_lineas.Controls.Add(bt_desglosar_ejecutado, 1, 6)
        tlp_gestion_de_lineas.Controls.Add(tb_buscar_linea, 0, 7)
        tlp_gestion_de_lineas.Controls.Add(ck_mi_directorio, 2, 4)
        tlp_gestion_de_lineas.Controls.Add(tb_buscar_descripcion, 1, 7)
        ' The description search box spans columns 1 and 2 of row 7, beside the line search box in
        ' column 0.
        tlp_gestion_de_lineas.SetColumnSpan(tb_buscar_descripcion, 2)
        gb_gestion_de_lineas.Controls.Add(tlp_gestion_de_lineas)

        Dim gb_ot As New GroupBox
        ' The OT box is placed at column 8, row 0 of the main layout, spanning 12 columns and 5
        ' rows; the management box is placed later at column 0 with 4 columns.
        gb_ot = crear_gb_ot(_asunto)
        tlp_control_economico.Controls.Add(gb_ot, 8, 0)
        tlp_control_economico.SetColumnSpan(gb_ot, 12)
        tlp_control_economico.SetRowSpan(gb_ot, 5)
        '######################### GESTION_LINEAS ############################
        Dim tlp_ot As New TableLayoutPanel
        tlp_ot.Location = New Point(1, 1)
        tlp_ot.Name = "tlp_ot"
        tlp_ot.ColumnCount = 2
        tlp_ot.RowCount = 9
        tlp_ot.AutoSize = True
        tlp_ot.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For r As Integer = 0 To tlp_ot.RowCount - 1
            ' Percent sizes are relative weights, so each of the 9 rows gets 1/9 of the height.
            ' For the same reason, the 0.75 and 0.25 columns split the width 3:1.
            tlp_ot.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_ot.RowCount))
        Next
        For c As Integer = 0 To tlp_ot.ColumnCount - 1
            If c = 0 Then
                tlp_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.75))
            Else
                tlp_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.25))
            End If

        Next
        tlp_ot.Dock = DockStyle.Fill

        Dim tb_ot As New TextBox
        Dim lbx_ot As New ListBox
        tb_ot = mis_funciones.crear_cuadro_herramienta(2, "tb_ot", "", "", 1)
        lbx_ot = mis_funciones.crear_cuadro_herramienta(9, "lbx_ot", "", "", 1)
        lbx_ot.Visible = False

        Dim consulta As String
        Dim datos As List(Of String)
        ' Lists the OTs of the current matter that have no deletion date, aliased to id and cod
        ' like the other queries in this file that feed option lists.
        consulta = "SELECT id_ot as id, cod_ot as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & ";"
        'rellenar funcion autocompletar con los datos
        datos = mis_funciones.consulta_lista_string(consulta)
        autocomplete_ot = New JalnoVio.Empleado(_auth_id, datos, Now)
        ' tb_ot gets two TextChanged handlers. They run in the order they were added, so the
        ' autocomplete reacts to each keystroke before bt_orden_ot does.
        AddHandler tb_ot.TextChanged, AddressOf autocomplete_ot.tb_TextChanged
        AddHandler tb_ot.Click, AddressOf autocomplete_ot.input_Click
        AddHandler lbx_ot.KeyUp, AddressOf autocomplete_ot.lista_autocomplete_KeyUp
        AddHandler tb_ot.TextChanged, AddressOf bt_orden_ot

        Dim bt_orden As New Button
        bt_orden = mis_funciones.crear_cuadro_herramienta(5, "bt_orden", "", "", 1)
        ' The same mouse-wheel helper is wired to bt_unidades and bt_tipo_equipo.
        AddHandler bt_orden.MouseWheel, AddressOf mis_funciones.boton_opciones_MouseWheel
        AddHandler bt_orden.Click, AddressOf seleccionar_ot

        Dim rb_todas As New RadioButton
        Dim rb_cantidad As New RadioButton
        Dim rb_buscar As New RadioButton
        rb_todas = mis_funciones.crear_cuadro_herramienta(11, "rb_todas", "Todas", "0", 1)
        ' Only rb_todas has a handler. Because radio buttons in one container uncheck each other,
        ' choosing another option also raises this event on rb_todas.
        AddHandler rb_todas.CheckedChanged, AddressOf bloquear_comparar_indices
        rb_cantidad = mis_funciones.crear_cuadro_herramienta(11, "rb_cantidad", "Sólo con cantidad", "1", 1)
        rb_cantidad.Checked = True
        rb_buscar = mis_funciones.crear_cuadro_herramienta(11, "rb_buscar", "Modo Buscar", "2", 1)


        Dim ck_comparar_indices As New CheckBox
        ck_comparar_indices = mis_funciones.crear_cuadro_herramienta(6, "ck_comparar_indices", "Comparar indices", "0", 1)
        ck_comparar_indices.Font = New Font("arial", 8, FontStyle.Regular)
        AddHandler ck_comparar_indices.CheckedChanged, AddressOf chekedchanged_ver_indices
        Dim bt_actualizar As New Button
        bt_actualizar = mis_funciones.crear_cuadro_herramienta(5, "bt_actualizar", "", "0", 1)
        bt_actualizar.Dock = DockStyle.Fill
        Dim imagen As String = "actualizar1"
        ' The image is looked up by its resource name as a string, so renaming the resource is not
        ' caught at compile time and GetObject returns Nothing.
        bt_actualizar.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_actualizar.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_actualizar.BackColor = System.Drawing.SystemColors.Control
        ' MouseClick is raised only by the mouse, unlike Click, so pressing Enter or Space on this
        ' button does not refresh.
        AddHandler bt_actualizar.MouseClick, AddressOf actualizar_ot

        For Each rb As RadioButton In mis_funciones.ObtenerControles(Of RadioButton)(gb_ots)
            Dim rb_sin_indice As New RadioButton
            rb_sin_indice = CType(rb, RadioButton)
            rb_sin_indice.Font = New Font("arial", 8, FontStyle.Regular)
        Next

        ' The text box and bt_orden share row 0 at the 3:1 split; the list, the filter options,
        ' the index check box and the refresh button fill the rows below.
        tlp_ot.Controls.Add(tb_ot, 0, 0)
        tlp_ot.Controls.Add(lbx_ot, 0, 1)
        tlp_ot.SetColumnSpan(lbx_ot, 2)
        tlp_ot.SetRowSpan(lbx_ot, 5)
        tlp_ot.Controls.Add(bt_orden, 1, 0)
        tlp_ot.Controls.Add(rb_todas, 0, 5)
        tlp_ot.Controls.Add(rb_cantidad, 0, 6)
        tlp_ot.SetColumnSpan(rb_cantidad, 2)
        tlp_ot.Controls.Add(rb_buscar, 0, 7)
        tlp_ot.Controls.Add(ck_comparar_indices, 0, 8)
        tlp_ot.Controls.Add(bt_actualizar, 1, 8)

        gb_ots.Controls.Add(tlp_ot)
        '######################### SELECCIONAR_EQUIPOS ############################
        Dim tlp_equipos As New TableLayoutPanel
        tlp_equipos.Location = New Point(1, 1)
        tlp_equipos.Name = "tlp_equipos"
        tlp_equipos.ColumnCount = 1
        tlp_equipos.RowCount = 4
        tlp_equipos.AutoSize = True
        tlp_equipos.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For r As Integer = 0 To tlp_equipos.RowCount - 1
            ' Four equal rows: the activation button, then the unit, equipment-type and equipment
            ' boxes.
            tlp_equipos.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_equipos.RowCount))
        Next
        For c As Integer = 0 To tlp_equipos.ColumnCount - 1
            tlp_equipos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_equipos.ColumnCount))
        Next
        tlp_equipos.Dock = DockStyle.Fill

        Dim gb_unidades As New GroupBox
        gb_unidades = mis_funciones.crear_groupbox_generico("gb_unidades", "Selecciona unidad", "0")
        Dim gb_tipo_equipo As New GroupBox
        gb_tipo_equipo = mis_funciones.crear_groupbox_generico("gb_tipo_equipo", "Selecciona Tipo de equipo", "0")
        Dim gb_equipos As New GroupBox
        gb_equipos = mis_funciones.crear_groupbox_generico("gb_equipos", "Selecciona equipo", "2")

        Dim bt_equipos As New Button
        bt_equipos = mis_funciones.crear_cuadro_herramienta(5, "bt_equipos", "Activar botones", "", 1)
        AddHandler bt_equipos.Click, AddressOf activar_button_groupbox

        Dim bt_unidades As New Button
        ' The query lists the contract units of the current matter, with the unit code in upper
        ' case. Because the WHERE clause tests cc.id_asunto, units without a client contract in
        ' this matter are left out despite the LEFT JOIN.
        bt_unidades = mis_funciones.crear_cuadro_herramienta(5, "bt_unidades", "", "SELECT c.id_contrato_unidad as id, UPPER(u.cod_unidad) as cod FROM DodoM_norravex_contrato_unidad as c 
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_contrato_cliente=c.id_contrato_cliente 
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad WHERE c.f_eliminar IS NULL AND cc.id_asunto = " & _asunto & ";", 1)
        ' Unit and equipment-type buttons share activar_button_equipo, while the equipment button
        ' below is handled by seleccionar_ot_equipos.
        AddHandler bt_unidades.Click, AddressOf activar_button_equipo
        AddHandler bt_unidades.MouseWheel, AddressOf mis_funciones.boton_opciones_MouseWheel

        Dim bt_tipo_equipo As New Button
        bt_tipo_equipo = mis_funciones.crear_cuadro_herramienta(5, "bt_tipo_equipo", "", "SELECT t.id_tipo_equipo as id, t.cod_tipo_equipo as cod FROM DodoM_norravex_tipo_equipo as t WHERE t.f_eliminar IS NULL;", 1)
        AddHandler bt_tipo_equipo.Click, AddressOf activar_button_equipo
        AddHandler bt_tipo_equipo.MouseWheel, AddressOf mis_funciones.boton_opciones_MouseWheel

        Dim bt_equipo As New Button
        bt_equipo = mis_funciones.crear_cuadro_herramienta(5, "bt_equipos", "", "", 0)
        AddHandler bt_equipo.Click, AddressOf seleccionar_ot_equipos

        gb_unidades.Controls.Add(bt_unidades)
        gb_tipo_equipo.Controls.Add(bt_tipo_equipo)
        gb_equipos.Controls.Add(bt_equipo)
        tlp_equipos.Controls.Add(bt_equipos, 0, 0)
        tlp_equipos.Controls.Add(gb_unidades, 0, 1)
        tlp_equipos.Controls.Add(gb_tipo_equipo, 0, 2)
        tlp_equipos.Controls.Add(gb_equipos, 0, 3)
        ' The management box takes columns 0 to 3 and rows 0 to 4 of the main layout, to the left
        ' of the OT box.
        tlp_control_economico.Controls.Add(gb_gestion_de_lineas, 0, 0)
        tlp_control_economico.SetColumnSpan(gb_gestion_de_lineas, 4)
        tlp_control_economico.SetRowSpan(gb_gestion_de_lineas, 5)
        ' gb_seleccionar_equipos and gb_ots are form-level boxes; the panels built here are only
        ' attached to them.
        gb_seleccionar_equipos.Controls.Add(tlp_equipos)

        ' Runs on every load; folders that already exist are kept. _ruta points to
        ' Control_Economico and _ruta1 to Certificaciones.
        _ruta = crear_directorio("C:\Solvirel_dodom\Control_Economico")
        _ruta1 = crear_directorio("C:\Solvirel_dodom\Certificaciones")
    End Sub
    '####################################################################################
    '#########################FUNCIONES SECUNDARIAS######################################
    '################## CREAR DIRECTORIO ####################################
    Private Function crear_directorio(ruta As String) As String
        'funcion que devuelve una cadena de texto
        If Directory.Exists(ruta) = False Then
            'creara la carpeta si ya no existiera ninguna carpeta con ese nombre
            Directory.CreateDirectory(ruta)
        End If
        ' The returned path ends in a backslash, so a file name can be appended directly. Example:
        ' "C:\Solvirel_dodom\Certificaciones" returns "C:\Solvirel_dodom\Certificaciones\".
        crear_directorio = ruta & "\"
    End Function

    ''' <summary>
    ''' Runs after the autocomplete on each change of tb_ot. It shows the highest indice of the
    ''' typed OT code on bt_orden, which seleccionar_ot reads later.
    ''' </summary>
    Private Sub bt_orden_ot(sender As Object, e As EventArgs)
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_orden As New Button
        Dim tb_ot As New TextBox

        tb_ot = CType(sender, TextBox)
        ' Searches every button on the form and keeps the first one named bt_orden; if none is
        ' found, the unattached Button created above is updated instead.
        For Each bt As Control In mis_funciones.ObtenerControles(Of Button)(Me)
            If bt.Name = "bt_orden" Then
                bt_orden = CType(bt, Button)
                Exit For
            End If
        Next
        ' Only text holding both parentheses is treated as a finished choice; partial typing
        ' leaves the button as it was.
        If tb_ot.Text.Contains("(") And tb_ot.Text.Contains(")") Then

            Dim inicio As Integer
            Dim cierre As Integer
            ' InStr is 1-based, so its result is also the 0-based index just after the first
            ' space. For "x (y) z": inicio = 2, cierre = 7 - 2 = 5, and Substring(2, 5) gives "(y)
            ' z". With no space, InStr returns 0 and the whole text is used.
            inicio = InStr(tb_ot.Text, " ") 'nos buscará el primer espacio que encuentre
            cierre = (tb_ot.Text.Length - inicio)
            ' Backslashes and single quotes are doubled so the code can sit inside the quoted SQL
            ' literal below.
            Dim resultado As String = tb_ot.Text.Substring(inicio, cierre).Replace("\", "\\").Replace("'", "''")
            Dim consulta As String = "SELECT indice as cod, id_ot as id FROM DodoM_ots 
WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " AND cod_ot = '" & resultado & "' ORDER BY indice DESC;"
            ' Stores on the button's Tag the query for all indices of this OT code, highest first;
            ' the query run right after fetches only the row with the highest indice.
            bt_orden.Tag = consulta
            Dim oferta = mis_funciones.consulta_lista_string("SELECT indice as cod, id_ot as id FROM DodoM_ots 
WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " AND cod_ot = '" & resultado & "' AND indice IN ( SELECT MAX(indice) 
FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " AND cod_ot = '" & resultado & "');")
            ' If no row matches, the button keeps whatever it showed before.
            If oferta Is Nothing OrElse oferta.Count = 0 Then Exit Sub
            bt_orden.Text = oferta.Item(0)
            Dim palabra As String = bt_orden.Text
            '##########################################################################################
            '############################# BOTON CONTRATO #############################################
            Dim orden As String = palabra.Split(")")(1)
            Dim imagen As Bitmap = mis_funciones.convertir_texto_imagen(orden, 0, 12)
            bt_orden.BackgroundImage = imagen
            bt_orden.BackgroundImageLayout = ImageLayout.Center
            bt_orden.TextImageRelation = TextImageRelation.ImageAboveText
            ' The full text stays in Text but is made transparent and tiny, because seleccionar_ot
            ' still reads the id from it while the user sees only the image.
            bt_orden.ForeColor = Color.Transparent
            bt_orden.TextAlign = ContentAlignment.BottomLeft
            bt_orden.Font = New Font("arial", 3, FontStyle.Regular)
        End If
    End Sub
    ''' <summary>
    ''' Click handler for bt_orden. It finds tb_ot, gets the id from the button text, selects that
    ''' OT, and then copies the OT text across the form.
    ''' </summary>
    Private Sub seleccionar_ot(sender As Object, e As EventArgs)
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_orden As New Button
        bt_orden = CType(sender, Button)
        Dim tb_ot As New TextBox
        ' Searches only the button's own panel. With no early exit, the last box named tb_ot wins.
        For Each tb As Control In mis_funciones.ObtenerControles(Of TextBox)(bt_orden.Parent)
            If tb.Name = "tb_ot" Then
                tb_ot = CType(tb, TextBox)
            End If
        Next
        ' If no tb_ot was found, the new empty TextBox from above is still in place, so this check
        ' also stops the handler.
        If tb_ot.TextLength = 0 Then Exit Sub
        ' The id comes from the text that bt_orden_ot placed on the button, not from what was
        ' typed in tb_ot.
        Dim id_seleccionada As String = mis_funciones.id_dato(bt_orden.Text)
        '########################## SELECCIONAR OT ################################
        seleccionar_ot_funcion(id_seleccionada)

        ' Runs only after the selection above, with the OT text exactly as typed.
        mis_funciones.copiar_ot_en_textbox(Me, tb_ot.Text)
    End Sub
#End Region
End Class
