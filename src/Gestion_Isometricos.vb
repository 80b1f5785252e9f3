''' <summary>
''' Windows form that manages the isometrics of one asunto: it lists them as selectable buttons,
''' assigns characteristic values, unit, subasunto and revision data to the selected ones, creates,
''' renames, soft-deletes and documents them, and opens related forms. Load builds the isometric,
''' location and characteristic panels and the data grid. Clicking a button in one panel rebuilds
''' the dependent panel (values, location picker or location TextBoxes), and the save buttons read
''' the current selection back out of these panels rather than from fields. Panels are found again
''' by Tag ("BTT", "MAS", "MNS", "LUPA") or by Name, and a button counts as selected when its
''' AccessibleDescription or its Tag equals 1, depending on the method. Rows count as active while
''' f_eliminar IS NULL. Characteristic, unit and subasunto saves, additions and deletions finish by
''' rebuilding the data grid.
''' </summary>
Public Class Gestion_Isometricos
    ''' <summary>
    ''' Passed unchanged to every Funciones and Funciones_crear_tlp instance, to the document
    ''' manager and to the child forms this form opens.
    ''' </summary>
    Public _id_cliente As String
    ''' <summary>
    ''' Numeric id of the asunto, concatenated straight into SQL text (for example "id_asunto = "
    ''' &amp; _asunto); it scopes the isometric list, the duplicate-code check and the caption
    ''' lookups.
    ''' </summary>
    Public _asunto As Integer
    ''' <summary>
    ''' Written into e_crear or e_eliminar of the batch inserts, updates and soft deletes, and
    ''' handed to each child form.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' Checked by PermissionGuard.ValidarPermisoFormulario before a child form or the document
    ''' viewer is opened, and propagated together with _permisos_cptcn to each newly created child
    ''' form.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    ''' <summary>
    ''' Shared state: ver_documento and subir_documento_isometrico overwrite it with the first
    ''' isometric whose Tag is 1, and abrir_trasmital passes whatever value it holds at that moment
    ''' to the new form.
    ''' </summary>
    Public id_isometrico As Integer
    ''' <summary>
    ''' Set by the caller before the form loads; it is only forwarded to texto_consulta_isometrico,
    ''' each time the isometric panel is built or rebuilt.
    ''' </summary>
    Public id_contrato_unidad As Integer
    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    Private bt_seleccionados As New List(Of String)
    Private ultimo_seleccionado As Integer
    Private hsh_elemento As New Hashtable
    ''' <summary>
    ''' Maps a search TextBox to an Action that TextBox_EnterPressed runs when Enter is pressed in
    ''' that box; the lookup is by TextBox reference, not by name.
    ''' </summary>
    Private TextBoxEnterActions As New Dictionary(Of TextBox, Action)

    ''' <summary>
    ''' Designer constructor: the ids keep their defaults (_asunto is 0, the strings are Nothing),
    ''' so a caller using it has to set _asunto, _auth_id and _id_cliente before Load runs its
    ''' queries.
    ''' </summary>
    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
    End Sub
    ''' <summary>
    ''' asunto arrives as a String and is converted implicitly to the Integer field, so a
    ''' non-numeric value raises InvalidCastException here, before the form loads.
    ''' </summary>
    Sub New(asunto As String, auth_id As String, id_cliente As String)
        ' Llamada necesaria para el diseñador.
        InitializeComponent()
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
    End Sub

    ''' <summary>
    ''' Prepares a value for a single-quoted SQL literal by doubling backslashes and then single
    ''' quotes; Nothing comes back unchanged. For example ISO'7\A becomes ISO''7\\A. Only the two
    ''' places that put a user-typed isometric code into literal SQL call it.
    ''' </summary>
    Private Function escapar_sql(valor As String) As String
        If valor Is Nothing Then Return valor
        Return valor.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Attaches a KeyDown handler that, on Enter only, sets SuppressKeyPress so the Enter character
    ''' never reaches the TextBox, then forwards the TextBox and its KeyEventArgs to accion. Every
    ''' search box built in this form is registered here with filtrar_botones2 and then also gets
    ''' TextBox_EnterPressed, so Enter runs both, in that order of attachment.
    ''' </summary>
    Public Sub RegistrarTextBox(tb As TextBox, accion As Action(Of Object, EventArgs))
        AddHandler tb.KeyDown, Sub(sender, e)
                                   If e.KeyCode = Keys.Enter Then
                                       e.SuppressKeyPress = True
                                       accion(sender, e)
                                   End If
                               End Sub
    End Sub
    ''' <summary>
    ''' Second Enter handler on the same search boxes: it runs the Action stored for that exact
    ''' TextBox in TextBoxEnterActions and does nothing when the box has no entry. Because it casts
    ''' sender to TextBox, it may only be attached to TextBox events.
    ''' </summary>
    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            Dim tb = CType(sender, TextBox)
            If TextBoxEnterActions.ContainsKey(tb) Then
                TextBoxEnterActions(tb).Invoke()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the form in dependency order: the isometric panel first, because
    ''' llenar_gb_datos_isometricos at the end reads its buttons to decide which rows to show; then
    ''' the location panel, the characteristic panel, and finally the wiring of bt_guardar_valores
    ''' and bt_transmital.
    ''' </summary>
    Private Sub Gestion_Isometricos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim sql As String = ""
        Dim filtro_especifico As String = ""
        Dim tlp_consulta As New TableLayoutPanel
        Dim tlp_isometricos As New TableLayoutPanel
        tlp_isometricos = crear_tlp_isometricos(_asunto, id_contrato_unidad)
        Dim val_asunto As String = ""
        ' The asunto's display name is read once here for the window title and the isometric group
        ' caption; llenar_gb_datos_isometricos reads it again for its own caption.
        val_asunto = fn.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")

        Me.Text = "Gestion Isometricos " & val_asunto
        gb_isometricos_iso.Text = "Seleccionar Isométricos del asunto " & val_asunto
        gb_isometricos_iso.Controls.Add(tlp_isometricos)

        Dim tlp_localizacion As New TableLayoutPanel
        tlp_localizacion = crear_tlp_localizacion()
        gb_localizacion.Controls.Add(tlp_localizacion)

        'para configurar
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_configurar)
            ' Only the first TableLayoutPanel found in gb_configurar is removed (Exit For),
            ' clearing whatever panel is already there before the characteristic panel is added.
            tlp_consulta = control
            gb_configurar.Controls.Remove(control)
            Exit For
        Next

        Dim tlp_configurar As New TableLayoutPanel
        ' Lists the characteristics offered for configuration: id_elemento_general = 1 and
        ' id_tipo_caracteristica 1, 3 or 4, in orden sequence. crear_tlp_valores repeats the same
        ' type filter, so any characteristic shown here also resolves there.
        sql = "SELECT id_caracteristica as id, cod_caracteristica as cod FROM gstpr_wm_caracteristicas WHERE id_elemento_general = 1 AND id_tipo_caracteristica IN (1,3,4) ORDER BY orden;"
        ' Same query plus HAVING cod LIKE '%XXX%'; HAVING is used because, in MySQL, it can refer
        ' to the cod alias, which a WHERE clause cannot.
        filtro_especifico = "SELECT id_caracteristica as id, cod_caracteristica as cod FROM gstpr_wm_caracteristicas WHERE id_elemento_general = 1 AND id_tipo_caracteristica IN (1,3,4) HAVING cod LIKE '%XXX%' ORDER BY orden;"
        tlp_configurar = crear_tlp.generar_tlp_completo_sin_acciones("", 5, 11, 1, sql, 6, "tlp_configurar", 30, 12, filtro_especifico)
        ' Each characteristic button runs seleccionar_boton_unico_groupbox first and
        ' llenar_gb_valores second; handlers fire in attachment order, so the values panel is
        ' built after the selection handler has run.
        For Each boton As Button In fn.ObtenerControles(Of Button)(tlp_configurar)
            Dim button_sender As New Button
            button_sender = CType(boton, Button)
            AddHandler button_sender.Click, AddressOf fn.seleccionar_boton_unico_groupbox
            AddHandler button_sender.Click, AddressOf llenar_gb_valores
        Next
        gb_configurar.Controls.Add(tlp_configurar)

        For Each boton As Button In fn.ObtenerControles(Of Button)(tlp_configurar)
            Dim button_sender As New Button
            button_sender = CType(boton, Button)
            AddHandler button_sender.Click, AddressOf fn.seleccionar_boton_unico_groupbox
            AddHandler button_sender.Click, AddressOf llenar_gb_valores
        Next
        ' guardar_caracteristica declares sender As Button, so it may only be attached to Button
        ' events.
        AddHandler bt_guardar_valores.Click, AddressOf guardar_caracteristica
        AddHandler bt_transmital.Click, AddressOf abrir_trasmital

        ' Has to run after gb_isometricos_iso holds its panel, since the grid is built from every
        ' button in that panel's "BTT" section.
        llenar_gb_datos_isometricos()
        Me.WindowState = FormWindowState.Maximized
    End Sub

    ''' <summary>
    ''' Builds the isometric selector and is reused to rebuild it after an addition or deletion. It
    ''' removes the first panel already in gb_isometricos_iso but does not add the new one, so
    ''' callers must add the returned panel themselves. The listing and filter queries come from
    ''' texto_consulta_isometrico using the _asunto field and the id_contrato_unidad argument.
    ''' </summary>
    Function crear_tlp_isometricos(id_asunto As Integer, id_contrato_unidad As Integer) As TableLayoutPanel
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp = New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            tlp = control
            gb_isometricos_iso.Controls.Remove(control)
            Exit For
        Next
        Dim sql As String = fn.texto_consulta_isometrico(_asunto, id_contrato_unidad, 0)
        Dim filtro_especifico As String = fn.texto_consulta_isometrico(_asunto, id_contrato_unidad, 1)
        ' Click handlers keyed by event name, given to the generator for the isometric buttons and
        ' also stored on the search box's Tag; clicking an isometric therefore refreshes the
        ' location panel through rellenar_localizacion_isometrico.
        Dim hsh_botones As New Dictionary(Of String, [Delegate]) From {
        {"Click", New EventHandler(AddressOf rellenar_localizacion_isometrico)}}
        tlp = crear_tlp.generar_tlp_completo_sin_acciones_gpt("1,3,4,5", 35, 11, 1, sql, 1, "tlp_isometricos", 40, 16, filtro_especifico, hsh_botones)

        ' filtrar_botones2 is called with this TextBox as sender, and the box carries the filter
        ' query in AccessibleName and the Click handler map in Tag.
        Dim tb As New TextBox
        tb = fn.buscar_tb_en_tlp(tlp)
        tb.AccessibleName = filtro_especifico
        tb.Tag = hsh_botones
        RegistrarTextBox(tb, AddressOf crear_tlp.filtrar_botones2)
        AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed

        ' The add panel is found by Tag "MAS"; when none exists tlp_botonera stays an empty new
        ' panel and no add handler gets attached.
        Dim tlp_botonera As New TableLayoutPanel
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(tlp)
            If control.Tag = "MAS" Then
                tlp_botonera = control
                Exit For
            End If
        Next
        ' Every button in the "MAS" panel triggers añadir_isometrico.
        For Each boton As Button In fn.ObtenerControles(Of Button)(tlp_botonera)
            Dim button_sender As New Button
            AddHandler CType(boton, Button).Click, AddressOf añadir_isometrico

        Next
        ' The panel tagged "MNS" holds bt_menos, wired to eliminar_isometrico, and bt_anular,
        ' which is hidden here; any other button in it gets no handler.
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(tlp)
            If control.Tag = "MNS" Then
                tlp_botonera = control
                Exit For
            End If
        Next
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_botonera)
            Dim button_sender As New Button
            If boton.Name = "bt_menos" Then
                AddHandler CType(boton, Button).Click, AddressOf eliminar_isometrico
            ElseIf boton.Name = "bt_anular" Then
                CType(boton, Button).Visible = False
            End If

        Next
        Return tlp
    End Function
    ''' <summary>
    ''' Builds a 2 x 3 grid with the Unidad, Subasunto and Revisión buttons in column 0 and a
    ''' centred multiline TextBox beside each in column 1. The button Texts select the branch in
    ''' crear_tlp_seleccionar_ubicación and the button Names select the save in
    ''' bt_guardar_ubicacion_Click, so both must stay exactly as written;
    ''' rellenar_localizacion_isometrico fills the three TextBoxes by Name.
    ''' </summary>
    Function crear_tlp_localizacion() As TableLayoutPanel
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim tlp_botonera As New TableLayoutPanel

        Dim tlp As TableLayoutPanel = crear_tlp.crear_tlp(2, 3, "tlp_localizacion", 0)

        'Botones para seleccionar la localización recibe id_asunto, nombre de cuadro de herramientas, texto del cuadro de herramientas, tipo_cuadro 1,2º3 , visibilidad. Si utilizo la linea 3 segunda columna  5 tipos de cajon
        Dim bt_unidad As New Button
        bt_unidad = fn.crear_cuadro_herramienta(5, "bt_unidad", "Unidad", 0, 1)
        ' Attachment order matters: the single-selection handler runs before
        ' llenar_gb_seleccionar_ubicación rebuilds the picker, and bt_guardar_ubicacion_Click
        ' later finds the chosen location button by Tag = 1.
        AddHandler bt_unidad.Click, AddressOf fn.seleccionar_boton_unico_groupbox
        AddHandler bt_unidad.Click, AddressOf llenar_gb_seleccionar_ubicación

        Dim bt_subasunto As New Button
        bt_subasunto = fn.crear_cuadro_herramienta(5, "bt_subasunto", "Subasunto", 0, 1)
        AddHandler bt_subasunto.Click, AddressOf fn.seleccionar_boton_unico_groupbox
        AddHandler bt_subasunto.Click, AddressOf llenar_gb_seleccionar_ubicación

        Dim bt_revision As New Button
        bt_revision = fn.crear_cuadro_herramienta(5, "bt_revision", "Revisión", 0, 1)
        AddHandler bt_revision.Click, AddressOf fn.seleccionar_boton_unico_groupbox
        AddHandler bt_revision.Click, AddressOf llenar_gb_seleccionar_ubicación

        Dim tb_unidad As New TextBox
        tb_unidad = fn.crear_cuadro_herramienta(2, "tb_unidad", "", 0, 0)
        tb_unidad.Multiline = True
        tb_unidad.TextAlign = HorizontalAlignment.Center

        Dim tb_subasunto As New TextBox
        tb_subasunto = fn.crear_cuadro_herramienta(2, "tb_subasunto", "", 0, 0)
        tb_subasunto.Multiline = True
        tb_subasunto.TextAlign = HorizontalAlignment.Center

        Dim tb_revision As New TextBox
        tb_revision = fn.crear_cuadro_herramienta(2, "tb_revision", "", 0, 0)
        tb_revision.Multiline = True
        tb_revision.TextAlign = HorizontalAlignment.Center

        tlp.Controls.Add(bt_unidad, 0, 0)
        tlp.Controls.Add(bt_subasunto, 0, 1)
        tlp.Controls.Add(bt_revision, 0, 2)
        tlp.Controls.Add(tb_unidad, 1, 0)
        tlp.Controls.Add(tb_subasunto, 1, 1)
        tlp.Controls.Add(tb_revision, 1, 2)
        Return tlp
    End Function

    ''' <summary>
    ''' Replaces the picker panel with one for the clicked location kind and titles the group
    ''' "Seleccionar " plus the button text, e.g. "Seleccionar Revisión". That title is state:
    ''' rellenar_localizacion_isometrico fills the revision fields only while it contains
    ''' "Revisión".
    ''' </summary>
    Sub llenar_gb_seleccionar_ubicación(sender As Object, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim sql As String = ""
        Dim filtro_especifico As String = ""
        Dim sender_btn As New Button
        ' The button's Text, not its Name, picks the branch, so it must equal "Unidad",
        ' "Subasunto" or "Revisión" exactly.
        Dim ubicacion As String = CType(sender, Button).Text
        Dim tlp_seleccion As New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación)
            tlp_seleccion = control
            gb_seleccionar_ubicación.Controls.Remove(control)
            Exit For
        Next
        tlp_seleccion = crear_tlp_seleccionar_ubicación(ubicacion)
        gb_seleccionar_ubicación.Controls.Add(tlp_seleccion)
        gb_seleccionar_ubicación.Text = "Seleccionar " & ubicacion
    End Sub
    ''' <summary>
    ''' Returns one picker per location kind. Subasunto and Unidad give a searchable button list of
    ''' the asunto's subasuntos or units with single selection inside the panel, Revisión gives the
    ''' editable revision form, and any other text returns an empty panel.
    ''' </summary>
    Function crear_tlp_seleccionar_ubicación(localizacion As String) As TableLayoutPanel
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_seleccionar_ubicación As New TableLayoutPanel
        If localizacion = "Subasunto" Then
            Dim sql As String = fn.texto_consulta_subasunto(_asunto)
            Dim filtro_especifico As String = ""
            Dim texto_busqueda As String = ""
            ' Here the search query is the listing query itself, with no HAVING clause, unlike the
            ' characteristic and value panels.
            filtro_especifico = sql
            texto_busqueda = sql
            Dim hsh_botones As New Dictionary(Of String, [Delegate])
            hsh_botones.Add("Click", New EventHandler(AddressOf fn.seleccionar_boton_unico_tlp_gpt))
            tlp_seleccionar_ubicación = crear_tlp.generar_tlp_completo_sin_acciones_gpt("1, 4", 30, 11, 1, sql, 4, "tlp_seleccionar_ubicación", 25, 12, texto_busqueda, hsh_botones)
            Dim tb As New TextBox
            tb = fn.buscar_tb_en_tlp(tlp_seleccionar_ubicación)
            tb.AccessibleName = texto_busqueda
            tb.Tag = hsh_botones
            RegistrarTextBox(tb, AddressOf crear_tlp.filtrar_botones2)
            AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed


        ElseIf localizacion = "Revisión" Then
            tlp_seleccionar_ubicación = crear_tlp_revision_isometrico()
        ElseIf localizacion = "Unidad" Then
            ' Apart from the query source, this branch mirrors the Subasunto branch;
            ' guardar_unidad later reads the first button of this panel whose
            ' AccessibleDescription is 1.
            Dim sql As String = fn.texto_consulta_unidad(_asunto, 0)
            Dim filtro_especifico As String = ""
            Dim texto_busqueda As String = ""
            filtro_especifico = sql
            texto_busqueda = sql
            Dim hsh_botones As New Dictionary(Of String, [Delegate])
            hsh_botones.Add("Click", New EventHandler(AddressOf fn.seleccionar_boton_unico_tlp_gpt))

            tlp_seleccionar_ubicación = crear_tlp.generar_tlp_completo_sin_acciones_gpt("1, 4", 30, 11, 1, sql, 4, "tlp_seleccionar_ubicación", 25, 12, texto_busqueda, hsh_botones)
            Dim tb As New TextBox
            tb = fn.buscar_tb_en_tlp(tlp_seleccionar_ubicación)
            tb.AccessibleName = texto_busqueda
            tb.Tag = hsh_botones
            RegistrarTextBox(tb, AddressOf crear_tlp.filtrar_botones2)
            AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed


        End If
        Return tlp_seleccionar_ubicación
    End Function
    ''' <summary>
    ''' The characteristic button's Text is reduced by id_dato to the id_caracteristica that
    ''' crear_tlp_valores needs, while the full Text still goes into the group caption.
    ''' </summary>
    Sub llenar_gb_valores(sender As Object, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim sender_btn As New Button
        sender_btn = CType(sender, Button)
        Dim id_caracteristica As String = fn.id_dato(sender_btn.Text)
        Dim tlp_seleccionar_valores As New TableLayoutPanel
        ' Only the first panel in gb_valores is removed before the rebuilt one is added.
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_valores)
            tlp_seleccionar_valores = control
            gb_valores.Controls.Remove(control)
            Exit For
        Next
        tlp_seleccionar_valores = crear_tlp_valores(id_caracteristica)
        gb_valores.Controls.Add(tlp_seleccionar_valores)
        gb_valores.Text = "Valores Seleccionables " & sender_btn.Text
    End Sub
    ''' <summary>
    ''' Builds the value list of one characteristic from metadata stored in
    ''' gstpr_wm_caracteristicas: campoid, campo_nombre, tabla_caracteristica, filtro_especifico and
    ''' order_by name the table and columns to read. The buttons allow one selection through
    ''' seleccionar_boton_unico_tlp_gpt, and guardar_caracteristica later takes the first one whose
    ''' AccessibleDescription is 1.
    ''' </summary>
    Function crear_tlp_valores(id_caracteristica As String) As TableLayoutPanel
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim hsh_tabla As New Hashtable
        ' id_caracteristica is concatenated unquoted, so it has to be the numeric text returned by
        ' id_dato.
        hsh_tabla = fn.crear_hashtable_desde_dt(fn.Consulta_datatable("Select * FROM gstpr_wm_caracteristicas WHERE id_caracteristica = " & id_caracteristica & " And id_tipo_caracteristica In (1, 3, 4) ORDER BY orden;"))
        Dim campoid As String = ""
        Dim campo_nombre As String = ""
        Dim tabla_caracteristica As String = ""
        Dim filtro_especifico_adicional As String = ""
        Dim order_by As String = ""
        campoid = hsh_tabla("campoid").ToString
        campo_nombre = hsh_tabla("campo_nombre").ToString
        tabla_caracteristica = hsh_tabla("tabla_caracteristica").ToString
        ' The metadata filter is appended directly after the table name with no separator, so it
        ' must be empty or start with its own leading space and clause, such as a WHERE condition.
        filtro_especifico_adicional = hsh_tabla("filtro_especifico").ToString
        order_by = hsh_tabla("order_by").ToString

        Dim sql As String
        Dim filtro_especifico As String
        Dim tlp_valores As New TableLayoutPanel
        ' Example: campoid id_diametro, campo_nombre diametro_pulgadas, tabla_caracteristica
        ' gstpr_iso_diametros, an empty filter and order_by diametro_pulgadas give Select
        ' id_diametro As id, diametro_pulgadas As cod FROM gstpr_iso_diametros ORDER BY
        ' diametro_pulgadas ASC;
        sql = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico_adicional & " ORDER BY " & order_by & " ASC;"
        filtro_especifico = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico_adicional & " HAVING cod LIKE '%XXX%' ORDER BY " & order_by & " ASC;"
        Dim hsh_botones As New Dictionary(Of String, [Delegate])
        hsh_botones.Add("Click", New EventHandler(AddressOf fn.seleccionar_boton_unico_tlp_gpt))
        ' The panel is named tlp_seleccionar_ubicación like the location pickers; the names do not
        ' clash because every lookup by that name searches only gb_seleccionar_ubicación.
        tlp_valores = crear_tlp.generar_tlp_completo_sin_acciones_gpt("4", 30, 11, 1, sql, 5, "tlp_seleccionar_ubicación", 25, 12, filtro_especifico, hsh_botones)

        Dim tb As New TextBox
        tb = fn.buscar_tb_en_tlp(tlp_valores)
        tb.AccessibleName = filtro_especifico
        tb.Tag = hsh_botones
        RegistrarTextBox(tb, AddressOf crear_tlp.filtrar_botones2)
        AddHandler tb.KeyDown, AddressOf TextBox_EnterPressed
        Return tlp_valores
    End Function

    ''' <summary>
    ''' Writes one characteristic value to every selected isometric. It gathers all isometric
    ''' buttons with AccessibleDescription 1, the first configuration button with Tag 1 and the
    ''' first value button with AccessibleDescription 1, cancels with a message when any of these is
    ''' empty, then updates the active rows in gstpr_wm_datos_caracteristicas_isometrico_generales
    ''' and inserts rows for the remaining isometrics.
    ''' </summary>
    Sub guardar_caracteristica(sender As Button, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        'Recuperar los valores tlp_seleccion para recoger los isometricos a los que se le van a añadir los valores
        'Recuperar los valores del tlp_valores para inserter el valores correspondiente en su columna correspondiente
        'comprobar si existe ya el isométrico en la tabla de datos_caracteristica

        'Recoger los valores del isométrico a los que se les quiere añadir el valor
        Dim tlp_isometricos As New TableLayoutPanel
        ' If no panel is tagged "BTT", the empty new panel remains, no id is collected and the
        ' first cancel message below is shown.
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If control.Tag = "BTT" Then
                tlp_isometricos = control
                Exit For
            End If
        Next
        Dim lista_isometricos_id As New List(Of String)
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_isometricos)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            ' No Exit For here: every isometric marked with AccessibleDescription 1 is collected,
            ' so one save can cover several isometrics.
            If boton2.AccessibleDescription = 1 Then
                lista_isometricos_id.Add(fn.id_dato(boton2.Text))
            End If
        Next
        'recoge los valores de la configuración
        Dim tlp_configuracion As New TableLayoutPanel
        Dim lista_configuracion_id As New List(Of String)
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_configurar)
            If control.Tag = "BTT" Then
                tlp_configuracion = control
                Exit For
            End If
        Next
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_configuracion)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            ' The configuration panel is read through Tag rather than AccessibleDescription, and
            ' only the first match is kept, so exactly one characteristic is written per save.
            If boton2.Tag = 1 Then
                lista_configuracion_id.Add(fn.id_dato(boton2.Text))
                Exit For
            End If
        Next

        'Recoge los valores del valor seleccionado
        ' recuperar el codigo de caracteristica
        Dim tlp_valores As New TableLayoutPanel
        Dim lista_valores_id As New List(Of String)
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_valores)
            If control.Tag = "BTT" Then
                tlp_valores = control
                Exit For
            End If
        Next
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_valores)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            ' Only the first selected value is taken, so str_valores below holds a single id.
            If boton2.AccessibleDescription = 1 Then
                lista_valores_id.Add(fn.id_dato(boton2.Text))
                Exit For
            End If
        Next

        If lista_isometricos_id.Count = 0 Then
            MsgBox("No ha seleccionado ningún Isometrico. Proceso cancelado")
            Exit Sub
        End If
        If lista_configuracion_id.Count = 0 Then
            MsgBox("No ha seleccionado ninguna configuración. Proceso cancelado")
            Exit Sub
        End If
        If lista_valores_id.Count = 0 Then
            MsgBox("No ha seleccionado ningún valor. Proceso cancelado")
            Exit Sub
        End If

        Dim str_isometricos = String.Join(",", lista_isometricos_id)
        'str_configuracion tiene que ser un string asi que tenemos recuperar el codigo de la tabla gstpr_wm_caracteristica"
        Dim str_tipo_caracteristica As String = String.Join(",", lista_configuracion_id)
        Dim str_valores As String = String.Join(",", lista_valores_id)

        ' The chosen characteristic's cod_caracteristica serves as a column name of the data
        ' table, both in the SELECT and as the key in each update or insert map.
        Dim cod_config As String = fn.Consulta_string("SELECT cod_caracteristica FROM gstpr_wm_caracteristicas WHERE id_caracteristica IN (" & str_tipo_caracteristica & ")", "cod_caracteristica")
        Dim dt_datos_caracteristica_existentes As New DataTable
        ' Only active rows of the selected isometrics are fetched; whether a row exists decides
        ' update or insert.
        dt_datos_caracteristica_existentes = fn.Consulta_datatable("SELECT id_datos_caracteristicas_isometrico, id_isometrico, " & cod_config & " FROM gstpr_wm_datos_caracteristicas_isometrico_generales WHERE 
f_eliminar IS NULL AND id_isometrico IN (" & str_isometricos & ");")
        'preparamos las listas
        Dim lista_insert As New List(Of Hashtable)
        Dim lista_update As New List(Of Hashtable)
        Dim lista_datos_caracteristica_existentes As New List(Of Hashtable)
        For Each hash As DataRow In dt_datos_caracteristica_existentes.Rows
            Dim lista_hsh_datos_caracteristica_existentes As New Hashtable From {
                {hash("id_datos_caracteristicas_isometrico"), hash("id_isometrico")}}
            lista_datos_caracteristica_existentes.Add(lista_hsh_datos_caracteristica_existentes)
        Next
        Dim lista_id_iso_para_eliminar_de_la_lista As New List(Of String)
        For Each hashtable In lista_datos_caracteristica_existentes
            'recorrer el diccionario que contiene:
            'clave = id_datos_caracteristicas_isometrico y el valor = id_isometrico
            Dim InumeratorData As System.Collections.IDictionaryEnumerator = hashtable.GetEnumerator
            While InumeratorData.MoveNext()
                Dim dato As DictionaryEntry = CType(InumeratorData.Current, DictionaryEntry)
                ' Example: isometrics 10, 11 and 12 selected, active rows 5 (isometric 10) and 7
                ' (isometric 12), characteristic diametro and value 3 give updates {5, 10,
                ' diametro=3} and {7, 12, diametro=3}, leaving isometric 11 for the insert loop.
                ' e_crear and f_crear are rewritten on update as well.
                Dim upd As New Hashtable From {
                    {"id_datos_caracteristicas_isometrico", dato.Key},
                    {"id_isometrico", dato.Value},
                    {cod_config, str_valores},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}}
                lista_update.Add(upd)
                ' Stored as strings so the Contains check below compares like with like against
                ' the string ids from id_dato.
                lista_id_iso_para_eliminar_de_la_lista.Add(dato.Value)
            End While
        Next
        'ahora buscamos los id_isometricos que estan seleccionados pero no aparecen en la lista de id_isometrico, para que tengan que añadirse
        For Each id_iso In lista_isometricos_id
            If Not IsDBNull(id_iso) Then
                ' Selected ids with no active row get a new row whose map has no
                ' id_datos_caracteristicas_isometrico key.
                If Not lista_id_iso_para_eliminar_de_la_lista.Contains(id_iso) Then
                    Dim hsh_insert As New Hashtable From {
                    {"id_isometrico", id_iso},
                    {cod_config, str_valores},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}}
                    lista_insert.Add(hsh_insert)
                End If
            End If
        Next
        ' Both stay 0 when their batch is empty. The success message needs a non-empty update
        ' batch and a non-empty insert batch that both returned non-zero; the error message
        ' appears when any non-empty batch returned 0; otherwise no message is shown.
        Dim results_update As Integer = 0
        Dim results_insert As Integer = 0

        If lista_update.Count <> 0 Then
            results_update = fn.update_insert_select_multiple_tabla(lista_update, "gstpr_wm_datos_caracteristicas_isometrico_generales", "id_datos_caracteristicas_isometrico")
        End If
        If lista_insert.Count <> 0 Then
            results_insert = fn.insert_multiple_tabla(lista_insert, "gstpr_wm_datos_caracteristicas_isometrico_generales")
        End If

        If lista_update.Count <> 0 And results_update <> 0 And (lista_insert.Count <> 0 And results_insert <> 0) Then
            MsgBox("El proceso se ha concluido correctamente.")
        ElseIf (lista_update.Count <> 0 And results_update = 0) Or (lista_insert.Count <> 0 And results_insert = 0) Then
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        End If
        ' Only the data grid is rebuilt; the selector panels keep their current selection.
        llenar_gb_datos_isometricos()
    End Sub

    ''' <summary>
    ''' Writes id_contrato_unidad in gstpr_wm_isometricos for the selected isometrics, using the
    ''' unit chosen in the picker. It reads the isometrics marked with AccessibleDescription 1, the
    ''' location button with Tag 1 and the first picker button with AccessibleDescription 1. Only
    ''' isometrics that are still active are updated; selected ids missing from the query are
    ''' skipped without notice. bt_guardar_ubicacion_Click calls it only when it sees bt_unidad
    ''' chosen.
    ''' </summary>
    Sub guardar_unidad()
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        'Recoger los valores del isométrico a los que se les quiere añadir el valor
        Dim tlp_isometricos As New TableLayoutPanel
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If control.Tag = "BTT" Then
                tlp_isometricos = control
                Exit For
            End If
        Next
        Dim lista_isometricos_id As New List(Of String)
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_isometricos)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            If boton2.AccessibleDescription = 1 Then
                lista_isometricos_id.Add(fn.id_dato(boton2.Text))
            End If
        Next
        Dim id_tabla As String = ""
        Dim tlp_localizacion As New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_localizacion)
            If control.Name = "tlp_localizacion" Then
                tlp_localizacion = control
                Exit For
            End If
        Next
        ' No Exit For: if several location buttons have Tag 1 the last one wins here, while
        ' bt_guardar_ubicacion_Click uses the first.
        For Each bt_localizacion As Button In fn.ObtenerControles(Of Button)(tlp_localizacion)
            If bt_localizacion.Tag = 1 Then
                id_tabla = bt_localizacion.Name
            End If
        Next

        Dim tlp_ubicación As New TableLayoutPanel
        Dim lista_ubicación As New List(Of String)
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación)
            If control.Tag = "BTT" Then
                tlp_ubicación = control
                Exit For
            End If
        Next
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_ubicación)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            If boton2.AccessibleDescription = 1 Then
                ' The value written is what id_dato returns for the chosen unit button's Text.
                lista_ubicación.Add(fn.id_dato(boton2.Text))
                Exit For
            End If
        Next

        If lista_isometricos_id.Count = 0 Then
            MsgBox("No ha seleccionado ningún isométrico. Proceso cancelado")
            Exit Sub
        End If
        If id_tabla = "" Then
            MsgBox("No ha seleccionado ninguna configuración. Proceso cancelado")
            Exit Sub
        End If
        If lista_ubicación.Count = 0 Then
            MsgBox("No ha seleccionado ningún valor. Proceso cancelado")
            Exit Sub
        End If
        Dim str_isometricos = String.Join(",", lista_isometricos_id)
        Dim str_ubicación As String = String.Join(",", lista_ubicación)
        Dim post_update As New DataTable
        Dim tabla_actualizar As String = ""
        ' tabla_actualizar holds a column name, not a table; only bt_unidad sets it, which matches
        ' the only case in which the dispatcher calls this method.
        If id_tabla = "bt_unidad" Then
            tabla_actualizar = "id_contrato_unidad"
        End If

        post_update = fn.Consulta_datatable("SELECT id_isometrico, " & tabla_actualizar & " FROM gstpr_wm_isometricos WHERE 
f_eliminar IS NULL AND id_isometrico IN (" & str_isometricos & ");")

        'preparamos las listas
        Dim lista_update As New List(Of Hashtable)
        Dim lista_post_update As New List(Of Hashtable)
        For Each hash As DataRow In post_update.Rows
            Dim lista_hsh_post_update As New Hashtable From {
                {hash("id_isometrico"), hash(tabla_actualizar)}}
            lista_post_update.Add(lista_hsh_post_update)
        Next
        Dim lista_id_iso_para_eliminar_de_la_lista As New List(Of String)
        For Each hashtable In lista_post_update
            'recorrer el diccionario que contiene:
            'clave = id_isometrico y el valor = valor actual de la columna a actualizar
            Dim InumeratorData As System.Collections.IDictionaryEnumerator = hashtable.GetEnumerator
            While InumeratorData.MoveNext()
                Dim dato As DictionaryEntry = CType(InumeratorData.Current, DictionaryEntry)
                ' Example: isometrics 4 and 9 selected and active, unit button resolving to 17:
                ' two maps {id_isometrico 4, id_contrato_unidad 17} and {9, 17}, applied by
                ' update_insert_select_multiple_tabla keyed on id_isometrico. The column's current
                ' value read above only serves to build the list of rows.
                Dim upd As New Hashtable From {
                    {"id_isometrico", dato.Key},
                    {tabla_actualizar, str_ubicación},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}}
                lista_update.Add(upd)
                lista_id_iso_para_eliminar_de_la_lista.Add(dato.Key)
            End While
        Next

        Dim results As Integer = 0
        If lista_update.Count <> 0 Then
            results = fn.update_insert_select_multiple_tabla(lista_update, "gstpr_wm_isometricos", "id_isometrico")
        End If

        ' results stays 0 for an empty batch, and then neither message appears; for a non-empty
        ' batch a non-zero return is reported as success.
        If lista_update.Count <> 0 And results <> 0 Then
            MsgBox("El proceso se ha concluido correctamente.")
        ElseIf (lista_update.Count <> 0 And results = 0) Then
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        End If
        llenar_gb_datos_isometricos()
    End Sub
    ''' <summary>
    ''' Same flow as guardar_unidad but writes id_subasunto; tabla_actualizar is set only when the
    ''' chosen location button is bt_subasunto. The selection gathering, active-row query, update
    ''' maps and result messages are duplicated in both methods, so a change to one has to be
    ''' repeated in the other.
    ''' </summary>
    Sub guardar_subasunto()
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        'Recoger los valores del isométrico a los que se les quiere añadir el valor
        Dim tlp_isometricos As New TableLayoutPanel
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If control.Tag = "BTT" Then
                tlp_isometricos = control
                Exit For
            End If
        Next
        Dim lista_isometricos_id As New List(Of String)
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_isometricos)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            If boton2.AccessibleDescription = 1 Then
                lista_isometricos_id.Add(fn.id_dato(boton2.Text))
            End If
        Next
        Dim id_tabla As String = ""
        Dim tlp_localizacion As New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_localizacion)
            If control.Name = "tlp_localizacion" Then
                tlp_localizacion = control
                Exit For
            End If
        Next
        For Each bt_localizacion As Button In fn.ObtenerControles(Of Button)(tlp_localizacion)
            If bt_localizacion.Tag = 1 Then
                id_tabla = bt_localizacion.Name
            End If
        Next
        Dim tlp_ubicación As New TableLayoutPanel
        Dim lista_ubicación As New List(Of String)
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación)
            If control.Tag = "BTT" Then
                tlp_ubicación = control
                Exit For
            End If
        Next
        For Each boton As Button In fn.ObtenerControles(Of Button)(tlp_ubicación)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            If boton2.AccessibleDescription = 1 Then
                lista_ubicación.Add(fn.id_dato(boton2.Text))
                Exit For
            End If
        Next

        If lista_isometricos_id.Count = 0 Then
            MsgBox("No ha seleccionado ningún isométrico. Proceso cancelado")
            Exit Sub
        End If
        If id_tabla = "" Then
            MsgBox("No ha seleccionado ninguna configuración. Proceso cancelado")
            Exit Sub
        End If
        If lista_ubicación.Count = 0 Then
            MsgBox("No ha seleccionado ningún valor. Proceso cancelado")
            Exit Sub
        End If
        Dim str_isometricos = String.Join(",", lista_isometricos_id)
        Dim str_ubicación As String = String.Join(",", lista_ubicación)
        Dim post_update As New DataTable
        Dim tabla_actualizar As String = ""
        If id_tabla = "bt_subasunto" Then
            tabla_actualizar = "id_subasunto"
        End If

        post_update = fn.Consulta_datatable("SELECT id_isometrico, " & tabla_actualizar & " FROM gstpr_wm_isometricos WHERE 
f_eliminar IS NULL AND id_isometrico IN (" & str_isometricos & ");")

        'preparamos las listas
        Dim lista_update As New List(Of Hashtable)
        Dim lista_post_update As New List(Of Hashtable)
        For Each hash As DataRow In post_update.Rows
            Dim lista_hsh_post_update As New Hashtable From {
                {hash("id_isometrico"), hash(tabla_actualizar)}}
            lista_post_update.Add(lista_hsh_post_update)
        Next
        Dim lista_id_iso_para_eliminar_de_la_lista As New List(Of String)
        For Each hashtable In lista_post_update
            'recorrer el diccionario que contiene:
            'clave = id_isometrico y el valor = valor actual de la columna a actualizar
            Dim InumeratorData As System.Collections.IDictionaryEnumerator = hashtable.GetEnumerator
            While InumeratorData.MoveNext()
                Dim dato As DictionaryEntry = CType(InumeratorData.Current, DictionaryEntry)
                ' Each active selected isometric gets one map setting id_subasunto to the single
                ' chosen subasunto id, keyed on id_isometrico.
                Dim upd As New Hashtable From {
                    {"id_isometrico", dato.Key},
                    {tabla_actualizar, str_ubicación},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}}
                lista_update.Add(upd)
                lista_id_iso_para_eliminar_de_la_lista.Add(dato.Key)
            End While
        Next

        Dim results As Integer = 0
        If lista_update.Count <> 0 Then
            results = fn.update_insert_select_multiple_tabla(lista_update, "gstpr_wm_isometricos", "id_isometrico")
        End If

        If lista_update.Count <> 0 And results <> 0 Then
            MsgBox("El proceso se ha concluido correctamente.")
        ElseIf (lista_update.Count <> 0 And results = 0) Then
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        End If
        llenar_gb_datos_isometricos()
    End Sub
    ''' <summary>
    ''' Saves the revision form for every selected isometric: an isometric that already has an
    ''' active row in gstpr_wm_revision_isometrico gets that row updated, the others get a new row
    ''' with hash_revision. After the updates, each upload attached to a current revision is moved
    ''' to the latest deleted revision row of the same isometric when the revision text changed.
    ''' Field values come from the picker panel, so the Revisión picker must be open; otherwise
    ''' every field stays an empty string.
    ''' </summary>
    Sub guardar_revision()
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        'Recoger los valores del isométrico a los que se les quiere añadir el valor
        Dim tlp_isometricos As New TableLayoutPanel
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If control.Tag = "BTT" Then
                tlp_isometricos = control
                Exit For
            End If
        Next
        Dim lista_isometricos_id As New List(Of String)
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_isometricos)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            If boton2.AccessibleDescription = 1 Then
                lista_isometricos_id.Add(fn.id_dato(boton2.Text))
            End If
        Next

        Dim tlp_seleccionar_ubicacion As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación)
            If tlp.Name = "tlp_seleccionar_ubicación" Then
                tlp_seleccionar_ubicacion = tlp
                Exit For
            End If
        Next
        Dim revision As String = ""
        Dim fecha As String = ""
        Dim plano As String = ""
        Dim descripcion As String = ""
        Dim observaciones As String = ""
        ' Fields are matched by Name inside the panel named tlp_seleccionar_ubicación, so renaming
        ' a TextBox in crear_tlp_revision_isometrico silently drops its value from the save.
        For Each tb As TextBox In fn.ObtenerControles(Of TextBox)(tlp_seleccionar_ubicacion)
            Dim textbox As New TextBox
            textbox = CType(tb, TextBox)
            If textbox.Name = "tb_revision" Then
                revision = textbox.Text
            ElseIf textbox.Name = "tb_plano" Then
                plano = textbox.Text
            ElseIf textbox.Name = "tb_descripcion" Then
                descripcion = textbox.Text
            ElseIf textbox.Name = "tb_observaciones" Then
                observaciones = textbox.Text
            End If
        Next

        ' The last DateTimePicker in the panel wins; its date is stored as yyyy-MM-dd text, so the
        ' time of day is dropped.
        For Each dtp As DateTimePicker In fn.ObtenerControles(Of DateTimePicker)(tlp_seleccionar_ubicacion)
            Dim datepicker As New DateTimePicker
            datepicker = CType(dtp, DateTimePicker)
            fecha = datepicker.Value.ToString("yyyy-MM-dd")
        Next

        If lista_isometricos_id.Count = 0 Then
            MsgBox("No ha seleccionado ningún isométrico. Proceso cancelado")
            Exit Sub
        End If
        If lista_isometricos_id.Count = 0 Then
            MsgBox("No ha seleccionado ningún isométrico. Proceso cancelado")
            Exit Sub
        End If

        Dim str_isometricos = String.Join(",", lista_isometricos_id)

        Dim dt_datos_isometricos_rev_actuales As New DataTable
        ' Active revision rows of the selected isometrics: each row's id_isometrico chooses update
        ' over insert, and its id_revision identifies the row to update.
        dt_datos_isometricos_rev_actuales = fn.Consulta_datatable("SELECT id_revision, id_isometrico, revision FROM gstpr_wm_revision_isometrico WHERE 
        f_eliminar IS NULL AND id_isometrico IN (" & str_isometricos & ");")

        Dim lista_insert As New List(Of Hashtable)
        Dim lista_update As New List(Of Hashtable)
        Dim lista_datos_isometrico_revisiones_actuales As New List(Of Hashtable)
        Dim lista_isometricos_insert_revision As New List(Of String)
        For Each hash As DataRow In dt_datos_isometricos_rev_actuales.Rows
            Dim lista_hsh_datos_isometricos_revisiones As New Hashtable From {
                {hash("id_isometrico"), hash("id_revision")}}
            lista_datos_isometrico_revisiones_actuales.Add(lista_hsh_datos_isometricos_revisiones)
            ' This list holds the isometrics that already have an active revision; it drives the
            ' update branch and the later MAX(id_revision) query.
            lista_isometricos_insert_revision.Add(hash("id_isometrico"))
        Next

        For Each iso In lista_isometricos_id
            ' hres is CreateMD5string of cod_isometrico followed by the revision text, the same
            ' formula añadir_isometrico uses for a first revision; e.g. code ISO-7 with revision B
            ' hashes ISO-7B. It costs one query per isometric, and only inserts store it, so
            ' updates leave hash_revision unchanged.
            Dim hres = fn.CreateMD5string(fn.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & iso & ";", "cod_isometrico") & revision)
            If lista_isometricos_insert_revision.Contains(iso) Then
                For Each hash In lista_datos_isometrico_revisiones_actuales
                    For Each dato As System.Collections.DictionaryEntry In hash
                        ' iso is a String and dato.Key comes from a DataRow, so the match relies
                        ' on loose comparison; an isometric with several active revision rows gets
                        ' one update per row.
                        If iso = dato.Key Then
                            Dim hsh_upd As New Hashtable From {
                        {"id_isometrico", dato.Key},
                        {"id_revision", dato.Value},
                        {"revision", revision},
                        {"fecha_revision", fecha},
                        {"revision_texto", descripcion},
                        {"observaciones", observaciones},
                        {"plano", plano},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}}
                            lista_update.Add(hsh_upd)

                        End If
                    Next
                Next
            Else
                Dim hsh_insert As New Hashtable From {
                        {"id_isometrico", iso},
                        {"revision", revision},
                        {"hash_revision", hres},
                        {"fecha_revision", fecha},
                        {"revision_texto", descripcion},
                        {"observaciones", observaciones},
                        {"plano", plano},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}}
                lista_insert.Add(hsh_insert)
            End If
        Next
        If lista_insert.Count <> 0 Then
            ' Inserts are written first; newly inserted isometrics never reach the upload move
            ' below, which only covers isometrics that already had an active revision.
            fn.insert_multiple_tabla(lista_insert, "gstpr_wm_revision_isometrico")
        End If
        If lista_update.Count <> 0 Then
            fn.update_insert_select_multiple_tabla(lista_update, "gstpr_wm_revision_isometrico", "id_revision")
            Dim datos_id_revisiones As New DataTable
            ' Per isometric that already had a revision, the highest active id_revision; these are
            ' the revisions whose uploads may have to move.
            Dim sql As String = "SELECT MAX(id_revision) as id_revision, id_isometrico, revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL 
AND id_isometrico IN (" & String.Join(",", lista_isometricos_insert_revision) & ") GROUP BY id_isometrico;"
            datos_id_revisiones = fn.Consulta_datatable(sql)

            Dim lista_id_revision As New List(Of String)
            For Each hsh In datos_id_revisiones.Rows
                lista_id_revision.Add(hsh("id_revision"))
            Next
            'comprobar si hay documentación para la revision anterior
            'hay que buscar el documento, el id_revision

            Dim dt_revision_anterior_con_doc As New DataTable
            ' Uploads still active on those revisions, with the owning isometric taken from the
            ' join.
            sql = "SELECT u.id_upload_isometrico, u.id_revision, r.id_isometrico FROM wm_uploads_revision_isometrico u INNER JOIN gstpr_wm_revision_isometrico r ON r.id_revision = u.id_revision WHERE u.f_eliminar IS NULL AND u.id_revision IN (" & String.Join(",", lista_id_revision) & ");"
            dt_revision_anterior_con_doc = fn.Consulta_datatable(sql)
            Dim lista_update_uploads_isometricos As New List(Of Hashtable)
            Dim dt_revision_anterior_anulada As New DataTable
            ' La copia eliminada más reciente de cada isométrico (la que acaba de escribir la revisión).
            sql = "SELECT id_revision, id_isometrico, revision FROM gstpr_wm_revision_isometrico WHERE id_revision IN (SELECT MAX(id_revision) as id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NOT NULL 
AND id_isometrico IN (" & String.Join(",", lista_isometricos_insert_revision) & ") GROUP BY id_isometrico);"

            dt_revision_anterior_anulada = fn.Consulta_datatable(sql)

            For Each hash In dt_revision_anterior_con_doc.Rows
                ' Cada plano pasa a la copia eliminada de su propio isométrico, si su revisión cambia.
                Dim anulada As DataRow = dt_revision_anterior_anulada.Select("id_isometrico = " & hash("id_isometrico"))(0)
                ' Example: isometric 10 has upload 900 on its active revision and its latest
                ' deleted row is revision A with id 55. Saving revision B moves upload 900 to
                ' id_revision 55, while saving A again leaves it where it is.
                If anulada("revision") = revision Then Continue For
                Dim hsh_up_uploads As New Hashtable()
                hsh_up_uploads.Add("id_upload_isometrico", hash("id_upload_isometrico"))
                hsh_up_uploads.Add("id_revision", anulada("id_revision"))
                hsh_up_uploads.Add("f_crear", Now)
                hsh_up_uploads.Add("e_crear", _auth_id)
                lista_update_uploads_isometricos.Add(hsh_up_uploads)
            Next
            If lista_update_uploads_isometricos.Count <> 0 Then
                ' Each map is applied to the upload row identified by id_upload_isometrico,
                ' pointing it at the deleted revision row.
                fn.update_insert_select_multiple_tabla(lista_update_uploads_isometricos, "wm_uploads_revision_isometrico", "id_upload_isometrico")

            End If

        End If
        MsgBox("El proceso se ha concluido correctamente.")
    End Sub
    ''' <summary>
    ''' Rebuilds the data grid from every button in the isometric panel, selected or not, after
    ''' removing the first panel in gb_datos_isometricos; the asunto name is read again for the
    ''' caption.
    ''' </summary>
    Sub llenar_gb_datos_isometricos()
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_datos_isometrico As New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_datos_isometricos)
            tlp_datos_isometrico = control
            gb_datos_isometricos.Controls.Remove(control)
            Exit For
        Next
        Dim tlp_isometricos As New TableLayoutPanel
        Dim lista_isometricos_id As New List(Of String)
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If control.Tag = "BTT" Then
                tlp_isometricos = control
                Exit For
            End If
        Next
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_isometricos)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            lista_isometricos_id.Add(fn.id_dato(boton2.Text))
        Next


        tlp_datos_isometrico = crear_tlp_datos_isometrico(lista_isometricos_id)
        gb_datos_isometricos.Controls.Add(tlp_datos_isometrico)
        Dim val_asunto As String = ""
        val_asunto = fn.Consulta_string("Select asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        gb_datos_isometricos.Text = "Datos Isométricos del asunto " & val_asunto
    End Sub

    ''' <summary>
    ''' Joins each isometric with its state row and characteristic row and resolves each
    ''' characteristic id to its display column through the lookup tables. An empty list skips the
    ''' query, because an empty IN () list is not valid SQL, leaving an empty DataTable and
    ''' therefore an empty grid.
    ''' </summary>
    Function crear_tlp_datos_isometrico(list_isometricos As List(Of String)) As TableLayoutPanel
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_datos_isometrico As New TableLayoutPanel
        tlp_datos_isometrico = fn.crear_tlp(1, 1, "tlp_datos_isometricos", 0)
        Dim dt_datos_isometrico As New DataTable
        Dim texto_consulta_datos_isometrico As String = ""
        If list_isometricos.Count <> 0 Then
            ' Since the WHERE filters on ci.f_eliminar and di.f_eliminar after LEFT JOINs, an
            ' isometric with no characteristic or state row still appears (those columns are
            ' NULL), while one whose only matching row is soft-deleted does not; several active
            ' characteristic rows give one grid row each.
            texto_consulta_datos_isometrico = "SET @id_asunto =" & _asunto & ";
SELECT
i.id_isometrico
, i.cod_isometrico
, ea.cod_estado_activo 
, ey.cod_estado_ensayo 
, ef.cod_estado_fabricacion 
, d.diametro_pulgadas
, c.categoria_cliente
, e.especificacion
, h.hoja
, l.linea
, m.modulo
, s.servicio
, y.system
, u.unidad
, mt.material
, ta.tipo_aislamiento
, sl.espesor_aislamiento
, ub.cod_ubicacion

FROM gstpr_wm_isometricos as i
LEFT JOIN gstpr_wm_datos_estados_isometrico as di on di.id_isometrico=i.id_isometrico
LEFT JOIN gstpr_wm_estados_activos as ea on ea.id_estado_activo=di.id_estado_activo
LEFT JOIN gstpr_wm_estados_ensayos as ey on ey.id_estado_ensayo=di.id_estado_ensayo
LEFT JOIN gstpr_wm_estados_fabricacion as ef on ef.id_estado_fabricacion=di.id_estado_fabricacion
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales as ci on ci.id_isometrico=i.id_isometrico
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=ci.diametro
LEFT JOIN gstpr_prod_categorias_clientes as c on c.id_categoria_cliente=ci.categoria
LEFT JOIN gstpr_iso_especificacion as e on e.id_especificacion=ci.especificacion
LEFT JOIN gstpr_iso_hoja as h on h.id_hoja=ci.hoja
LEFT JOIN gstpr_iso_linea as l on l.id_linea=ci.linea
LEFT JOIN gstpr_iso_modulo as m on m.id_modulo=ci.modulo
LEFT JOIN gstpr_iso_servicio as s on s.id_servicio=ci.servicio
LEFT JOIN gstpr_iso_system as y on y.id_system=ci.System
LEFT JOIN gstpr_iso_unidad as u on u.id_unidad=ci.unidad
LEFT JOIN gstpr_iso_material as mt on mt.id_material=ci.material_isometrico
LEFT JOIN gstpr_iso_tipo_aislamiento as ta on ta.id_tipo_aislamiento_isometrico=ci.tipo_aislamiento
LEFT JOIN gstpr_iso_espesor_aislamiento as sl on sl.id_espesor_aislamiento=ci.espesor_aislamiento
LEFT JOIN gstpr_wm_ubicacion as ub on ub.id_ubicacion=ci.ubicacion
WHERE i.f_eliminar IS NULL AND ci.f_eliminar IS NULL AND di.f_eliminar IS NULL AND i.id_isometrico IN (" & String.Join(",", list_isometricos) & ");"
            dt_datos_isometrico = fn.Consulta_datatable(texto_consulta_datos_isometrico)
        End If

        Dim dgw As New DataGridView
        dgw = fn.crear_datagridview(dt_datos_isometrico, "dtg_datos_isometrico", 20, "1")
        ' marcar_isometricos_desde_dgw reads the cell named id_isometrico, so the SELECT above
        ' must keep a column with that name.
        AddHandler dgw.CellDoubleClick, AddressOf marcar_isometricos_desde_dgw
        dgw.RowHeadersVisible = False
        tlp_datos_isometrico.Controls.Add(dgw, 0, 0)

        Return tlp_datos_isometrico
    End Function
    ''' <summary>
    ''' Marks, from the grid, the isometric button whose Name resolves through id_dato to the row's
    ''' id_isometrico, with a green background and Tag 1. Earlier marks are not cleared and
    ''' AccessibleDescription is left unchanged, so the saves and eliminar_isometrico, which select
    ''' by AccessibleDescription, do not see these marks, while the Tag readers do.
    ''' </summary>
    Sub marcar_isometricos_desde_dgw(sender As DataGridView, e As DataGridViewCellEventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim dgw As New DataGridView
        dgw = CType(sender, DataGridView)
        Dim tlp_isometricos As New TableLayoutPanel
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If control.Tag = "BTT" Then
                tlp_isometricos = control
                Exit For
            End If
        Next
        ' Header double-clicks report RowIndex -1 and are ignored.
        If e.RowIndex < 0 Then Exit Sub
        Dim id_isometrico As String = dgw.Rows(e.RowIndex).Cells.Item("id_isometrico").Value
        For Each boton As Button In fn.ObtenerControles(Of Button)(tlp_isometricos)
            Dim btn = New Button
            btn = CType(boton, Button)
            If fn.id_dato(btn.Name) = id_isometrico Then
                btn.BackColor = Color.PaleGreen
                btn.Tag = 1

            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates a new isometric from the text typed in tb_buscar inside the panel tagged "LUPA",
    ''' refusing an empty code or one already active in this asunto. It then asks for a first
    ''' revision name, inserts the isometric and its first revision, records a state through
    ''' añadir_estado_isometrico, and rebuilds the isometric panel and the grid.
    ''' </summary>
    Sub añadir_isometrico(sender As Object, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim btn_sender = New Button
        btn_sender = CType(sender, Button)
        Dim val_tb As String = ""
        Dim tabla As String = "gstpr_wm_isometricos"
        Dim tb = New TextBox
        Dim tlp_buscar = New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If control.Tag = "LUPA" Then
                tlp_buscar = control
                Exit For
            End If
        Next
        For Each cntrl As TextBox In fn.ObtenerControles(Of TextBox)(tlp_buscar)
            If cntrl.Name = "tb_buscar" Then
                val_tb = CType(cntrl, TextBox).Text
                ' Whitespace-only text is rejected, but the accepted code is stored untrimmed.
                If val_tb.Trim.Length = 0 Then
                    MsgBox("No ha introducido codigo de isometrico. Proceso cancelado")
                    Exit Sub
                End If
                Exit For
            End If
        Next
        ' The code's CreateMD5string result is stored as hash_cod_isometrico next to the plain
        ' code.
        Dim hash = fn.CreateMD5string(val_tb)
        'comprobar que existe el isometrico para ese asunto
        Dim existe = False
        ' Only active isometrics of this asunto count as duplicates, so a soft-deleted code can be
        ' reused; escapar_sql doubles any quote so the code stays inside its literal.
        existe = fn.existe_valor_en_tabla("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND cod_isometrico = '" & escapar_sql(val_tb) & "' AND id_asunto = " & _asunto & ";")
        If existe = True Then
            MsgBox("Este asunto ya contiene un isometrico con el mismo nombre. Proceso Cancelado")
            Exit Sub
        End If
        Dim lista_insert As New List(Of Hashtable)

        Dim hsh_insert As New Hashtable From {
        {"cod_isometrico", val_tb},
        {"id_asunto", _asunto},
        {"hash_cod_isometrico", hash},
        {"e_crear", _auth_id},
        {"f_crear", Now}}
        lista_insert.Add(hsh_insert)
        Dim results_insert As Integer = -1
        ' If no tb_buscar was found, val_tb is still empty here and the method ends without
        ' inserting or showing any message.
        If val_tb <> "" Then

            ' InputBox returns an empty string on Cancel as well as on a blank entry; both become
            ' revision "0", so Cancel does not stop the creation.
            Dim primera_revision As String = InputBox("Introduzca nombre de la primera revisión del isométrico creado", "Primera Revisión", "0")
            If primera_revision.Trim.Length = 0 Then
                primera_revision = "0"
            End If


            ' A return of -1 is treated as failure; any other value is used as the new
            ' id_isometrico for the revision row and for the state range below.
            results_insert = fn.insert_multiple_tabla(lista_insert, tabla)
            If results_insert = -1 Then
                MsgBox("Se ha producido un error durante el proceso, revise los datos.")
                Exit Sub
            End If
            ' Example: code ISO-7 with first revision 0 gives CreateMD5string of ISO-70, the same
            ' value guardar_revision computes for that code and revision.
            Dim hash_revision As String = fn.CreateMD5string(val_tb & primera_revision)
            Dim lista_insert_primera_revision As New List(Of Hashtable)

            ' fecha_revision is Now including the time of day, whereas guardar_revision writes a
            ' yyyy-MM-dd string.
            Dim htbl_insert_primera_revision As New Hashtable From {
            {"id_isometrico", results_insert},
            {"revision", primera_revision},
            {"hash_revision", hash_revision},
            {"fecha_revision", Now},
            {"e_crear", _auth_id},
            {"f_crear", Now}}
            lista_insert_primera_revision.Add(htbl_insert_primera_revision)

            If lista_insert_primera_revision.Count <> 0 Then
                Dim rs_hashencountered As Integer = fn.insert_multiple_tabla(lista_insert_primera_revision, "gstpr_wm_revision_isometrico")
            End If

            'buscamos el auto_increment para la tabla, para recuperarlo en la posterior inserción
            Dim _auto_incrementUnidad As Integer = fn.Consulta_string("select auto_increment from information_schema.tables where TABLE_SCHEMA='intranet' and TABLE_NAME='" & tabla & "'", "auto_increment")
            Dim id_isometricos As New List(Of String)
            For i As Integer = _auto_incrementUnidad - 1 To results_insert
                id_isometricos.Add(i)
            Next
            fn.añadir_estado_isometrico("insert", id_isometricos, 1, "")
            MsgBox("El proceso se ha concluido correctamente.")

            'Limpiar tlp
            Dim tlp_nuevo_tlp_iso As New TableLayoutPanel
            ' crear_tlp_isometricos removes the old panel itself; the new one is added here and
            ' agregar_eventos_button_btt attaches rellenar_localizacion_isometrico to its buttons.
            tlp_nuevo_tlp_iso = crear_tlp_isometricos(_asunto, id_contrato_unidad)
            gb_isometricos_iso.Controls.Add(tlp_nuevo_tlp_iso)
            agregar_eventos_button_btt(gb_isometricos_iso)
            llenar_gb_datos_isometricos()
        End If
    End Sub
    ''' <summary>
    ''' Click handler for isometric buttons: after copying the selection mark to Tag it shows the
    ''' isometric's unit, subasunto and active revision in the location TextBoxes and, when the
    ''' Revisión picker is open, loads the active revision into its fields. It always ends by
    ''' disabling those fields, so editing needs a click on the picker's Rev. button, which runs
    ''' activar_campos_revision.
    ''' </summary>
    Sub rellenar_localizacion_isometrico(sender As Object, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim btn_sender = New Button
        btn_sender = CType(sender, Button)
        ' La marca de selección (AccessibleDescription) pasa a Tag, que leen renombrar, sacar de welding, historial y documentos.
        btn_sender.Tag = btn_sender.AccessibleDescription
        ' What id_dato returns for the button's Text must convert to Integer; the id is then
        ' concatenated into the lookups below.
        Dim id_isometrico As Integer = fn.id_dato(btn_sender.Text)
        Dim tlp_localizacion As New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_localizacion)
            If control.Name = "tlp_localizacion" Then
                tlp_localizacion = control
                Exit For
            End If
        Next
        Dim tb_unidad = New TextBox
        For Each tb As TextBox In fn.ObtenerControles(Of TextBox)(tlp_localizacion)
            If tb.Name = "tb_unidad" Then
                ' The unit code is reached through the isometric's id_contrato_unidad and the
                ' contract-unit link to the unit table.
                tb.Text = fn.Consulta_string("SELECT u.cod_unidad FROM DodoM_norravex_contrato_unidad as cu
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=cu.id_unidad
WHERE cu.id_contrato_unidad IN (SELECT id_contrato_unidad FROM gstpr_wm_isometricos WHERE id_isometrico = " & id_isometrico & ")", "cod_unidad")
                Exit For
            End If
        Next
        Dim tb_subasunto = New TextBox
        For Each tb As TextBox In fn.ObtenerControles(Of TextBox)(tlp_localizacion)
            If tb.Name = "tb_subasunto" Then
                ' The subasunto lookup ignores soft-deleted isometrics, whereas the unit lookup
                ' above does not filter on f_eliminar.
                tb.Text = fn.Consulta_string("SELECT nombre_subasunto FROM subasuntos WHERE id_subasunto = (SELECT id_subasunto FROM gstpr_wm_isometricos WHERE f_Eliminar IS NULL AND id_isometrico = " & id_isometrico & ")", "nombre_subasunto")
                Exit For
            End If
        Next

        Dim tb_revision = New TextBox
        For Each tb As TextBox In fn.ObtenerControles(Of TextBox)(tlp_localizacion)
            If tb.Name = "tb_revision" Then
                ' Shows the active revision with the Rev.- prefix, so revision B appears as
                ' Rev.-B.
                tb.Text = fn.Consulta_string("SELECT CONCAT('Rev.-', revision) as revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL AND id_isometrico = " & id_isometrico, "revision")
                Exit For
            End If
        Next

        ' The picker title set by llenar_gb_seleccionar_ubicación is the only signal that the
        ' revision form is showing.
        If gb_seleccionar_ubicación.Text.Contains("Revisión") Then
            Dim tlp_seleccionar_ubicación As New TableLayoutPanel
            Dim tb_revision_ As New TextBox
            Dim dtp_revision As New DateTimePicker
            Dim tb_descripcion_ As New TextBox
            Dim tb_observaciones_ As New TextBox
            Dim tb_plano As New TextBox
            For Each control In fn.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación)
                If control.Name = "tlp_seleccionar_ubicación" Then
                    tlp_seleccionar_ubicación = control
                    Exit For
                End If
            Next
            For Each tb In fn.ObtenerControles(Of TextBox)(tlp_seleccionar_ubicación)
                If tb.Name = "tb_revision" Then
                    tb_revision_ = tb
                ElseIf tb.Name = "tb_plano" Then
                    tb_plano = tb
                ElseIf tb.Name = "tb_descripcion" Then
                    tb_descripcion_ = tb
                ElseIf tb.Name = "tb_observaciones" Then
                    tb_observaciones_ = tb
                End If
            Next
            For Each dtp In fn.ObtenerControles(Of DateTimePicker)(tlp_seleccionar_ubicación)
                dtp_revision = CType(dtp, DateTimePicker)
            Next

            Dim dt_revision_activa = New DataTable
            ' LIMIT 1 without ORDER BY takes one active revision row; Rows(0) assumes it exists,
            ' so an isometric with no active revision raises IndexOutOfRangeException here.
            dt_revision_activa = fn.Consulta_datatable("SELECT * FROM gstpr_wm_revision_isometrico WHERE 
        f_eliminar IS NULL AND id_isometrico = " & id_isometrico & " LIMIT 1;")
            ' IIf evaluates both branches, which does not fail here because reading a DBNull cell
            ' does not throw; DBNull values turn into empty text.
            tb_revision_.Text = IIf(Not IsDBNull(dt_revision_activa.Rows(0)("revision")), dt_revision_activa.Rows(0)("revision"), "")
            dtp_revision.Text = IIf(Not IsDBNull(dt_revision_activa.Rows(0)("fecha_revision")), dt_revision_activa.Rows(0)("fecha_revision"), "")
            tb_plano.Text = IIf(Not IsDBNull(dt_revision_activa.Rows(0)("plano")), dt_revision_activa.Rows(0)("plano"), "")
            tb_descripcion_.Text = IIf(Not IsDBNull(dt_revision_activa.Rows(0)("revision_texto")), dt_revision_activa.Rows(0)("revision_texto"), "")
            tb_observaciones_.Text = IIf(Not IsDBNull(dt_revision_activa.Rows(0)("observaciones")), dt_revision_activa.Rows(0)("observaciones"), "")
        End If
        desactivar_campos_revision()
    End Sub

    ''' <summary>
    ''' Builds the 10-column, 3-row revision form. Column 0 holds the Rev., Fecha and Plano label
    ''' buttons with their inputs in column 1, and column 2 holds the Descripción and Observaciones
    ''' labels. Descripción spans columns 3 to 9 of row 0, Observaciones columns 3 to 7 over rows 1
    ''' and 2, and Plano columns 1 and 2 of row 2, which leaves columns 8 and 9 of rows 1 and 2 for
    ''' the four icon buttons.
    ''' </summary>
    Function crear_tlp_revision_isometrico() As TableLayoutPanel
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_seleccionar_ubicación As New TableLayoutPanel
        tlp_seleccionar_ubicación = crear_tlp.crear_tlp(10, 3, "tlp_seleccionar_ubicación", 0)
        Dim texto_imagen As String = ""
        Dim bt_revision As New Button
        bt_revision = fn.crear_cuadro_herramienta(5, "bt_revision", "Rev.", "", 1)
        ' The Rev. label is the only label button with a handler: it enables the inputs that
        ' rellenar_localizacion_isometrico disables after loading a revision.
        AddHandler bt_revision.Click, AddressOf activar_campos_revision


        Dim bt_fecha As New Button
        bt_fecha = fn.crear_cuadro_herramienta(5, "bt_fecha", "Fecha", "", 1)

        Dim bt_descripcion As New Button
        bt_descripcion = fn.crear_cuadro_herramienta(5, "bt_descripcion", "Descripción", "", 1)

        Dim bt_observaciones As New Button
        bt_observaciones = fn.crear_cuadro_herramienta(5, "bt_observaciones", "Observaciones", "", 1)
        Dim bt_plano As New Button
        bt_plano = fn.crear_cuadro_herramienta(5, "bt_plano", "Plano", "", 1)

        Dim bt_subir_documento As New Button()
        bt_subir_documento = fn.crear_cuadro_herramienta(5, "bt_subir_documento", "", "Adjuntar un documento al isometrico", 1)
        texto_imagen = "mas1"
        ' Icons are loaded by resource name through My.Resources.ResourceManager; GetObject
        ' returns Nothing for an unknown name, and the button then shows no image.
        bt_subir_documento.BackgroundImage = My.Resources.ResourceManager.GetObject(texto_imagen)
        bt_subir_documento.BackgroundImageLayout = ImageLayout.Zoom
        bt_subir_documento.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_subir_documento.Click, AddressOf subir_documento_isometrico

        Dim bt_ver_documento As New Button()
        bt_ver_documento = fn.crear_cuadro_herramienta(5, "bt_ver_documento", "", "Ver documento seleccionado", 1)
        texto_imagen = "ojo"
        bt_ver_documento.BackgroundImage = My.Resources.ResourceManager.GetObject(texto_imagen)
        bt_ver_documento.BackgroundImageLayout = ImageLayout.Zoom
        bt_ver_documento.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_ver_documento.Click, AddressOf ver_documento

        Dim bt_historico_revisiones As New Button()
        bt_historico_revisiones = fn.crear_cuadro_herramienta(5, "bt_historico_revisiones", "", "muestra el historial de revisiones del isometrico", 1)
        texto_imagen = "descripcion_trabajos"
        bt_historico_revisiones.BackgroundImage = My.Resources.ResourceManager.GetObject(texto_imagen)
        bt_historico_revisiones.BackgroundImageLayout = ImageLayout.Zoom
        bt_historico_revisiones.TextImageRelation = TextImageRelation.ImageAboveText
        ' The history icon opens the revision history form through abrir_gestion_isometricos.
        AddHandler bt_historico_revisiones.Click, AddressOf abrir_gestion_isometricos

        Dim bt_trasmital As New Button()
        bt_trasmital = fn.crear_cuadro_herramienta(5, "bt_trasmital", "", "Descarga las revisiones enviadas por el cliente", 1)
        texto_imagen = "duplicar"
        bt_trasmital.BackgroundImage = My.Resources.ResourceManager.GetObject(texto_imagen)
        bt_trasmital.BackgroundImageLayout = ImageLayout.Zoom
        bt_trasmital.TextImageRelation = TextImageRelation.ImageAboveText


        Dim tb_revision As New TextBox
        ' The TextBox Names tb_revision, tb_plano, tb_descripcion and tb_observaciones are what
        ' guardar_revision, rellenar_localizacion_isometrico and the enable and disable helpers
        ' look up; the location panel also has a tb_revision, but every lookup is scoped to the
        ' panel named tlp_seleccionar_ubicación. The DateTimePicker is found by type, not by name.
        tb_revision = fn.crear_cuadro_herramienta(2, "tb_revision", "", "", 0)

        Dim dtp_fecha As New DateTimePicker
        dtp_fecha = fn.crear_cuadro_herramienta(3, "dtp_fecha", "", "", 0)
        Dim tb_plano As New TextBox
        tb_plano = fn.crear_cuadro_herramienta(2, "tb_plano", "", "", 0)
        Dim tb_descripcion As New TextBox
        tb_descripcion = fn.crear_cuadro_herramienta(2, "tb_descripcion", "", "", 0)
        tb_descripcion.Multiline = True
        Dim tb_observaciones As New TextBox
        tb_observaciones = fn.crear_cuadro_herramienta(2, "tb_observaciones", "", "", 0)
        tb_observaciones.Multiline = True

        tlp_seleccionar_ubicación.Controls.Add(bt_revision, 0, 0)
        tlp_seleccionar_ubicación.Controls.Add(bt_fecha, 0, 1)
        tlp_seleccionar_ubicación.Controls.Add(bt_plano, 0, 2)
        tlp_seleccionar_ubicación.Controls.Add(bt_descripcion, 2, 0)
        tlp_seleccionar_ubicación.Controls.Add(bt_observaciones, 2, 1)
        tlp_seleccionar_ubicación.Controls.Add(bt_subir_documento, 8, 1)
        tlp_seleccionar_ubicación.Controls.Add(bt_ver_documento, 9, 1)
        tlp_seleccionar_ubicación.Controls.Add(bt_historico_revisiones, 8, 2)
        tlp_seleccionar_ubicación.Controls.Add(bt_trasmital, 9, 2)
        tlp_seleccionar_ubicación.Controls.Add(tb_revision, 1, 0)
        tlp_seleccionar_ubicación.Controls.Add(dtp_fecha, 1, 1)
        tlp_seleccionar_ubicación.Controls.Add(tb_plano, 1, 2)
        tlp_seleccionar_ubicación.SetColumnSpan(tb_plano, 2)
        tlp_seleccionar_ubicación.Controls.Add(tb_descripcion, 3, 0)
        tlp_seleccionar_ubicación.SetColumnSpan(tb_descripcion, 7)
        tlp_seleccionar_ubicación.Controls.Add(tb_observaciones, 3, 1)
        tlp_seleccionar_ubicación.SetColumnSpan(tb_observaciones, 5)
        tlp_seleccionar_ubicación.SetRowSpan(tb_observaciones, 2)

        ' Each button's tooltip text is its Tag, so the tooltip shows whatever
        ' crear_cuadro_herramienta stored there.
        For Each bt As Button In fn.ObtenerControles(Of Button)(tlp_seleccionar_ubicación)
            Dim btn As New Button
            btn = CType(bt, Button)
            Dim toolTip1 As New ToolTip()
            toolTip1.SetToolTip(btn, btn.Tag)
        Next
        Return tlp_seleccionar_ubicación
    End Function
    ''' <summary>
    ''' Opens the revision history form for the first isometric button with Tag 1, or brings an open
    ''' history form to the front without changing the isometric it shows. The isometric is read
    ''' from whichever form named Gestion_Isometricos comes first in Application.OpenForms, not
    ''' necessarily this instance, and stays -1 when none is marked. A new form is created only
    ''' after ValidarPermisoFormulario passes, and receives user, permissions, asunto, client and
    ''' isometric before Show.
    ''' </summary>
    Public Sub abrir_gestion_isometricos(sender As Object, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim GI As New Historial_revisiones_isometrico
        Dim encontrado As Boolean = False
        ' No Exit For: if more than one history form is open, the last match in OpenForms is the
        ' one focused.
        For Each ventana As Form In Application.OpenForms
            If ventana.Name = "Historial_revisiones_isometrico" Then
                encontrado = True
                GI = ventana
            End If
        Next

        Dim frm_llamada As New Form
        For Each frm As Form In Application.OpenForms
            If frm.Name = "Gestion_Isometricos" Then
                frm_llamada = frm
                Exit For
            End If
        Next

        Dim val_id_isometrico As Integer = -1
        Dim grupbox_llamada As New GroupBox
        Dim tlp_llamada As New TableLayoutPanel
        For Each gbox As GroupBox In fn.ObtenerControles(Of GroupBox)(frm_llamada)
            If gbox.Name = "gb_isometricos_iso" Then
                grupbox_llamada = gbox
                Exit For
            End If
        Next
        For Each tlp As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(grupbox_llamada)
            If tlp.Tag = "BTT" Then
                tlp_llamada = tlp
                Exit For
            End If
        Next
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_llamada)
            If boton.Tag = 1 Then
                Dim bt = New Button
                bt = CType(boton, Button)
                ' Integer.Parse raises FormatException when id_dato does not return a whole
                ' number.
                val_id_isometrico = Integer.Parse(fn.id_dato(bt.Text))
                Exit For
            End If
        Next
        If encontrado = True Then
            GI.Focus()
        Else
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_historial_revisiones_isometrico", Me) Then
                GI = New Historial_revisiones_isometrico
                GI._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(GI, _permisos, _permisos_cptcn)

                GI._asunto = _asunto
                GI.id_isometrico = val_id_isometrico
                GI._id_cliente = _id_cliente
                GI.Show()
                GI.Focus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same open-or-focus pattern for Trasmital_isometricos, but the isometric passed is the
    ''' id_isometrico field, which is only as current as the last ver_documento or
    ''' subir_documento_isometrico call, or whatever the opener set.
    ''' </summary>
    Public Sub abrir_trasmital(sender As Object, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim GI As New Trasmital_isometricos
        Dim encontrado As Boolean = False
        For Each ventana As Form In Application.OpenForms
            If ventana.Name = "Trasmital_isometricos" Then
                encontrado = True
                GI = ventana
            End If
        Next
        If encontrado = True Then
            GI.Focus()
        Else
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_trasmital_isometricos", Me) Then
                GI = New Trasmital_isometricos
                GI._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(GI, _permisos, _permisos_cptcn)
                GI._asunto = _asunto
                GI.id_isometrico = id_isometrico
                GI._id_cliente = _id_cliente
                GI.Show()
                GI.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the viewer for the active revision of the first isometric whose Tag is 1, with
    ''' id_unidad fixed at 49 for the document manager. If no isometric is marked or it has no
    ''' active revision, id_revision stays empty and a message is shown instead. The form returned
    ''' by funcion_ver_documento is shown only when the permission check passes and the result is
    ''' not Nothing.
    ''' </summary>
    Public Sub ver_documento(sender As Object, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        'tengo que recuperar el id del isometrico. el id del asunto, el id de la unidad y sin unidad es 49.
        Dim id_revision As String = ""
        Dim id_unidad As Integer = 49
        Dim tlp_isometrico_iso As New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(Me.gb_isometricos_iso)
            If control.Tag = "BTT" Then
                tlp_isometrico_iso = control
                Exit For
            End If
        Next
        For Each control As Control In fn.ObtenerControles(Of Button)(tlp_isometrico_iso)
            If (control.Tag = 1) Then
                Dim bt_isom = New Button
                bt_isom = CType(control, Button)
                ' Side effect: the shared id_isometrico field is overwritten, and abrir_trasmital
                ' reads it later.
                id_isometrico = Integer.Parse(fn.id_dato(bt_isom.Text))

                id_revision = fn.Consulta_string("SELECT id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL AND id_isometrico = " & id_isometrico, "id_revision")
                Exit For
            End If
        Next
        Dim gestordocumental As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_unidad)

        If String.IsNullOrWhiteSpace(id_revision) Then
            MsgBox("No hay documentación vinculada.")
            Return
        End If

        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_visor", Me) Then
            Dim V = gestordocumental.funcion_ver_documento(id_revision, id_unidad)
            If V IsNot Nothing Then
                V.Show()
                V.Focus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Enables the four named TextBoxes and every DateTimePicker of the revision form; when another
    ''' picker is showing, none of these controls exist and nothing changes.
    ''' </summary>
    Sub activar_campos_revision(sender As Button, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_seleccionar_ubicacion As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación)
            If tlp.Name = "tlp_seleccionar_ubicación" Then
                tlp_seleccionar_ubicacion = tlp
                Exit For
            End If
        Next
        Dim tb_revision_ As New TextBox
        Dim dtp_revision As New DateTimePicker
        Dim tb_descripcion_ As New TextBox
        Dim tb_observaciones_ As New TextBox
        Dim tb_plano As New TextBox

        For Each tb As TextBox In fn.ObtenerControles(Of TextBox)(tlp_seleccionar_ubicacion)
            If tb.Name = "tb_revision" Then
                tb.Enabled = True
            ElseIf tb.Name = "tb_plano" Then
                tb.Enabled = True
            ElseIf tb.Name = "tb_descripcion" Then
                tb.Enabled = True
            ElseIf tb.Name = "tb_observaciones" Then
                tb.Enabled = True
            End If
        Next


        For Each dtp As DateTimePicker In fn.ObtenerControles(Of DateTimePicker)(tlp_seleccionar_ubicacion)
            dtp.Enabled = True
        Next
    End Sub
    ''' <summary>
    ''' Mirror of activar_campos_revision, called after every isometric click so loaded revision
    ''' data stays read-only until Rev. is clicked.
    ''' </summary>
    Sub desactivar_campos_revision()
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_seleccionar_ubicacion As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_seleccionar_ubicación)
            If tlp.Name = "tlp_seleccionar_ubicación" Then
                tlp_seleccionar_ubicacion = tlp
                Exit For
            End If
        Next
        Dim tb_revision_ As New TextBox
        Dim dtp_revision As New DateTimePicker
        Dim tb_descripcion_ As New TextBox
        Dim tb_observaciones_ As New TextBox
        Dim tb_plano As New TextBox

        For Each tb As TextBox In fn.ObtenerControles(Of TextBox)(tlp_seleccionar_ubicacion)
            If tb.Name = "tb_revision" Then
                tb.Enabled = False
            ElseIf tb.Name = "tb_plano" Then
                tb.Enabled = False
            ElseIf tb.Name = "tb_descripcion" Then
                tb.Enabled = False
            ElseIf tb.Name = "tb_observaciones" Then
                tb.Enabled = False
            End If
        Next
        For Each dtp As DateTimePicker In fn.ObtenerControles(Of DateTimePicker)(tlp_seleccionar_ubicacion)
            dtp.Enabled = False
        Next
    End Sub

    ''' <summary>
    ''' Dispatches the location save by the Name of the first location button whose Tag is 1:
    ''' bt_subasunto, bt_revision or bt_unidad. With no marked button the placeholder Button has an
    ''' empty Name, no branch matches and nothing happens, without a message.
    ''' </summary>
    Private Sub bt_guardar_ubicacion_Click(sender As Object, e As EventArgs) Handles bt_guardar_ubicacion.Click
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_localizacion As New TableLayoutPanel
        For Each control As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_localizacion)
            If control.Name = "tlp_localizacion" Then
                tlp_localizacion = control
                Exit For
            End If
        Next
        Dim bt_localizacion As New Button
        For Each bt As Button In fn.ObtenerControles(Of Button)(tlp_localizacion)
            If bt.Tag = 1 Then
                bt_localizacion = bt
                Exit For
            End If
        Next
        If bt_localizacion.Name = "bt_subasunto" Then
            guardar_subasunto()
        ElseIf bt_localizacion.Name = "bt_revision" Then
            guardar_revision()
        ElseIf bt_localizacion.Name = "bt_unidad" Then
            guardar_unidad()
        End If


    End Sub
    ''' <summary>
    ''' Re-attaches Click handlers after a panel in gb has been rebuilt, choosing them by the group
    ''' box Name; in the shown code it is only called for gb_isometricos_iso. It first takes the
    ''' last panel tagged "BTT" (no Exit For), which the gb_configurar and gb_seleccionar_ubicación
    ''' cases then replace with the panel of the expected Name. As a Function with no return type
    ''' and no Return it yields Nothing, which callers ignore.
    ''' </summary>
    Function agregar_eventos_button_btt(gb As GroupBox)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_configurar As New TableLayoutPanel
        For Each tlp_gb As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb)
            If tlp_gb.Tag = "BTT" Then
                tlp_configurar = tlp_gb
            End If
        Next
        Select Case gb.Name
            Case "gb_configurar"
                For Each tlp_cfg As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb)
                    If tlp_cfg.Name = "tlp_configurar" Then
                        tlp_configurar = tlp_cfg
                    End If
                Next

                For Each boton As Button In fn.ObtenerControles(Of Button)(tlp_configurar)
                    Dim button_sender As New Button
                    button_sender = CType(boton, Button)
                    AddHandler button_sender.Click, AddressOf fn.seleccionar_boton_unico_groupbox
                    AddHandler button_sender.Click, AddressOf llenar_gb_valores
                Next
            Case "gb_isometricos_iso"
                For Each boton As Button In fn.ObtenerControles(Of Button)(tlp_configurar)
                    Dim button_sender As New Button
                    ' Isometric buttons get rellenar_localizacion_isometrico.
                    AddHandler CType(boton, Button).Click, AddressOf rellenar_localizacion_isometrico
                Next
            Case "gb_seleccionar_ubicación"
                For Each tlp_ubic As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb)
                    If tlp_ubic.Name = "tlp_seleccionar_ubicación" Then
                        tlp_configurar = tlp_ubic
                    End If
                Next
                For Each boton As Button In fn.ObtenerControles(Of Button)(tlp_configurar)
                    Dim button_sender As New Button
                    button_sender = CType(boton, Button)
                    AddHandler button_sender.Click, AddressOf fn.seleccionar_boton_unico_groupbox
                Next
        End Select
    End Function
    ''' <summary>
    ''' Renames the first isometric whose Tag is 1 after a Yes/No confirmation. Cancelling the
    ''' InputBox gives an empty string, which still reaches the confirmation, and Yes then stores an
    ''' empty code. No duplicate check is made here, and neither the buttons nor the grid are
    ''' rebuilt, so the old name stays on screen until they are.
    ''' </summary>
    Private Sub cambiar_nombre_isometrico(sender As Object, e As EventArgs) Handles bt_cambiar_nombre.Click
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_iso As New Button
        Dim tlp_iso = New TableLayoutPanel
        For Each tlp As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If tlp.Tag = "BTT" Then
                tlp_iso = tlp
                Exit For
            End If
        Next
        For Each bt As Button In fn.ObtenerControles(Of Button)(tlp_iso)
            If bt.Tag = 1 Then
                bt_iso = bt
                Exit For
            End If
        Next

        Dim id_iso As Integer = fn.id_dato(bt_iso.Text)
        Dim nombre_iso As String = InputBox("Introduce el nuevo nombre del isometrico", "CAMBIAR NOMBRE ISOMETRICO" & bt_iso.Text)
        Dim res As MsgBoxResult = MsgBox("Va a cambiar el nombre del isometrico. " & bt_iso.Text & " por el nuevo nombre " & nombre_iso & " ¿Quiere continuar?", MsgBoxStyle.YesNo)
        If res = MsgBoxResult.Yes Then
            id_iso = fn.ejecutar_update("UPDATE gstpr_wm_isometricos SET cod_isometrico = '" & escapar_sql(nombre_iso) & "' WHERE id_isometrico = " & id_iso)
        End If
    End Sub
    ''' <summary>
    ''' Sets is_welding_book to '0', written as a quoted string, for the first isometric whose Tag
    ''' is 1, after a Yes/No confirmation.
    ''' </summary>
    Private Sub sacar_isometrico_de_weldingbook(sender As Object, e As EventArgs) Handles bt_sacar_weldingbook.Click
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_iso As New Button
        Dim tlp_iso = New TableLayoutPanel
        For Each tlp As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If tlp.Tag = "BTT" Then
                tlp_iso = tlp
                Exit For
            End If
        Next
        For Each bt As Button In fn.ObtenerControles(Of Button)(tlp_iso)
            If bt.Tag = 1 Then
                bt_iso = bt
                Exit For
            End If
        Next
        Dim id_iso As Integer = fn.id_dato(bt_iso.Text)
        Dim res As MsgBoxResult = MsgBox("Va a sacar el isometrico " & bt_iso.Text & " del weldingbook. ¿Quiere continuar?", MsgBoxStyle.YesNo)
        If res = MsgBoxResult.Yes Then
            id_iso = fn.ejecutar_update("UPDATE gstpr_wm_isometricos SET is_welding_book = '0' WHERE id_isometrico = " & id_iso)
            MsgBox("Proceso realizado")
        End If
    End Sub

    ''' <summary>
    ''' Opens the clone form, or focuses an open one; unlike the history form it receives no
    ''' isometric, only user, permissions, asunto and client.
    ''' </summary>
    Private Sub bt_clonar_isometrico_Click(sender As Object, e As EventArgs) Handles bt_clonar_isometrico.Click
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim CI As New Clonar_isometrico
        Dim encontrado As Boolean = False
        For Each ventana As Form In Application.OpenForms
            If ventana.Name = "Clonar_isometrico" Then
                encontrado = True
                CI = ventana
            End If
        Next
        If encontrado = True Then
            CI.Focus()
        Else
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_clonar_isometrico", Me) Then
                CI = New Clonar_isometrico
                CI._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(CI, _permisos, _permisos_cptcn)
                CI._asunto = _asunto
                CI._id_cliente = _id_cliente

                CI.Show()
                CI.Focus()
            End If
        End If


    End Sub
    ''' <summary>
    ''' Uploads a document to the active revision of the first isometric whose Tag is 1, passing the
    ''' revision id in a Hashtable under the key id_revision, and overwrites the shared
    ''' id_isometrico field along the way. A return of -1 from subir_documento is reported as a user
    ''' cancel, any other value as a successful upload.
    ''' </summary>
    Public Async Sub subir_documento_isometrico(sender As Button, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_revision_iso As String = ""
        Dim id_unidad As Integer = 49
        Dim identificador As Hashtable = New Hashtable()
        Dim tlp_iso As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If tlp.Tag = "BTT" Then
                tlp_iso = tlp
                Exit For
            End If
        Next
        For Each bt As Control In fn.ObtenerControles(Of Button)(tlp_iso)
            If bt.Tag = 1 Then
                Dim btn As New Button
                btn = CType(bt, Button)
                id_isometrico = Integer.Parse(fn.id_dato(btn.Text))
                id_revision_iso = fn.Consulta_string("SELECT id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL AND id_isometrico = " & id_isometrico, "id_revision")
                Exit For
            End If
        Next
        ' If no isometric is marked, or it has no active revision, an empty id_revision is still
        ' passed on.
        identificador.Add("id_revision", id_revision_iso)

        Dim gestordocumental As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_unidad)
        Dim Answer = gestordocumental.subir_documento(identificador, 1)
        If Answer = -1 Then
            MsgBox("Proceso cancelado por el usuario.")
        Else
            MsgBox("Documento subido.")
        End If
    End Sub


    ''' <summary>
    ''' Soft-deletes every isometric marked with AccessibleDescription 1 after a Yes answer, since
    ''' No and Cancel both stop. Each row gets e_eliminar and f_eliminar; returning_update_multiple
    ''' must return at least one row for the state change, rebuild and success message, and no rows
    ''' gives the error message. With nothing selected and Yes, no update runs and no message
    ''' appears.
    ''' </summary>
    Public Async Sub eliminar_isometrico(sender As Object, e As EventArgs)
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim crear_tlp As Funciones_crear_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        'Recoger los datos del botón
        Dim tabla As String = "gstpr_wm_isometricos"
        'Recoger los datos de la tabla de datos_isometrico que vamos a modificar
        Dim tlp_isometricos As New TableLayoutPanel
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_isometricos_iso)
            If control.Tag = "BTT" Then
                tlp_isometricos = control
                Exit For
            End If
        Next
        Dim lista_isometricos_id As New List(Of String)
        For Each boton As Control In fn.ObtenerControles(Of Button)(tlp_isometricos)
            Dim boton2 As New Button
            boton2 = CType(boton, Button)
            If boton2.AccessibleDescription = 1 Then
                lista_isometricos_id.Add(fn.id_dato(boton2.Text))
            End If
        Next
        If MsgBox("Quiere eliminar el/los isométrico/s seleccionado/s", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            Dim lista_update_isometrico As New List(Of Hashtable)
            For Each id_iso As String In lista_isometricos_id
                Dim htbl_update As New Hashtable
                htbl_update.Add("id_isometrico", id_iso)
                htbl_update.Add("e_eliminar", _auth_id)
                htbl_update.Add("f_eliminar", Now)
                lista_update_isometrico.Add(htbl_update)
            Next
            Dim dt_insert_estado As New DataTable
            Dim nearlyId = fn.Consulta_string("select auto_increment from information_schema.tables where TABLE_SCHEMA='intranet' and TABLE_NAME='" & tabla & "'", "auto_increment")
            If lista_update_isometrico.Count <> 0 Then
                ' Awaiting inside an Async Sub resumes on the UI thread in WinForms, so the
                ' control changes after it run on the thread that owns the controls.
                dt_insert_estado = Await fn.returning_update_multiple(lista_update_isometrico, tabla, "id_isometrico", New DataTable, "eliminar_isometrico")
            End If
            If lista_update_isometrico.Count <> 0 And dt_insert_estado.Rows.Count <> 0 Then
                ' The same ids are passed to añadir_estado_isometrico in update mode with 2 and
                ' id_estado_activo, only after the soft delete returned rows.
                fn.añadir_estado_isometrico("update", lista_isometricos_id, 2, "id_estado_activo")
                MsgBox("El proceso se ha concluido correctamente.")
                Dim tlp_nuevo_tlp_iso As New TableLayoutPanel
                tlp_nuevo_tlp_iso = crear_tlp_isometricos(_asunto, id_contrato_unidad)
                gb_isometricos_iso.Controls.Add(tlp_nuevo_tlp_iso)
                agregar_eventos_button_btt(gb_isometricos_iso)
                llenar_gb_datos_isometricos()


            ElseIf lista_update_isometrico.Count <> 0 And dt_insert_estado.Rows.Count = 0 Then
                MsgBox("Se ha producido un error durante el proceso, revise los datos.")

            End If
        End If
    End Sub
End Class
