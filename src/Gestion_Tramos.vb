''' <summary>
''' Manages the spools (tramos) of one isometric. On load it builds the location panel, the
''' production-stage date panel and, in spool mode, the circuit-assignment panel. Picking an
''' isometric in the location panel's textbox or listbox rebuilds the unions, spools and schema
''' panels for it. Handlers read the current selection back from the UI: they find the child panel
''' tagged "BTT" and take the buttons whose AccessibleDescription is 1. Writes go through
''' stored-procedure calls or the Funciones multi-row helpers, and the affected panel is then
''' rebuilt. The asunto, auth, client and id_isometrico_ fields must hold values before Load,
''' because every helper instance and the initial captions are built from them.
''' </summary>
Public Class Gestion_Tramos
    Inherits Form
    ''' <summary>
    ''' Leaves the asunto, auth and client fields at their defaults. Every Funciones helper created
    ''' later copies them as they stand, so they need values before the form loads.
    ''' </summary>
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    ''' <summary>
    ''' Client id handed to every Funciones and Funciones_crear_tlp instance the form creates.
    ''' </summary>
    Public id_cliente_ As String
    ''' <summary>
    ''' Asunto id. Besides feeding the helpers, it decides through
    ''' CircuitoSpoolAsignacion.EsModoSpool whether the circuit panel is shown and whether union
    ''' changes propagate circuits.
    ''' </summary>
    Public id_asunto_ As Integer
    ''' <summary>
    ''' User id. It is concatenated into every stored-procedure call and stored as e_crear or
    ''' e_eliminar in the rows the form writes.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    ''' <summary>
    ''' Alternating switch shared by the textbox and listbox handlers. A call that builds the panels
    ''' sets it to 1, and the next call resets it to 0 and returns without building. Three
    ''' consecutive calls therefore build, skip, build.
    ''' </summary>
    Private repetido As Integer = 0
    'variables para el control del tlp del isometrico
    Public id_isometrico_ As Integer
    ''' <summary>
    ''' Spool id that guardar_fechas passes to datos_tramos_individuales_fechas after a save, so the
    ''' stage buttons repaint for whatever value this field holds.
    ''' </summary>
    Public id_tramo As Integer
    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' Maps a textbox instance to the parameterless action that TextBox_EnterPressed runs when
    ''' Enter is pressed in it.
    ''' </summary>
    Private TextBoxEnterActions As New Dictionary(Of TextBox, Action)()
    ''' <summary>
    ''' Maps a listbox instance to the parameterless action that ListBox_leavePressed runs when it
    ''' loses focus.
    ''' </summary>
    Private ListBoxLeaveActions As New Dictionary(Of ListBox, Action)()
    Private bt_seleccionados As New List(Of String)
    Private ultimo_seleccionado As Integer
    Private hsh_elemento As New Hashtable
    ''' <summary>
    ''' Event registrar shared by the panels. Each RegistrarControlesAutomatico or RegistrarButton
    ''' call on it is bracketed by BloquearEventos and DesbloquearEventos.
    ''' </summary>
    Private ui As New UIEventManager

    ''' <summary>
    ''' The asunto string is stored in an Integer field, so Visual Basic converts it implicitly. A
    ''' string that is not a number raises InvalidCastException here, before the form exists.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)
        InitializeComponent()
        id_asunto_ = asunto
        _auth_id = auth_id
        id_cliente_ = id_cliente
    End Sub

    ''' <summary>
    ''' Adds a KeyDown lambda that fires accion only for Enter, passing the original sender and
    ''' KeyEventArgs. Each call adds another handler, so registering the same box twice runs accion
    ''' twice per Enter.
    ''' </summary>
    Public Sub RegistrarTextBox(tb As TextBox, accion As Action(Of Object, EventArgs))
        AddHandler tb.KeyDown, Sub(sender, e)
                                   If e.KeyCode = Keys.Enter Then
                                       ' Suppressing the key press stops Enter from also reaching
                                       ' the textbox as typed input, which would otherwise produce
                                       ' the system beep.
                                       e.SuppressKeyPress = True
                                       accion.Invoke(sender, e)
                                   End If
                               End Sub

    End Sub

    ''' <summary>
    ''' Dispatches Enter through TextBoxEnterActions, keyed by the instance that raised the event. A
    ''' box with no entry still has Enter suppressed but runs nothing.
    ''' </summary>
    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True ' Evita el "DING" del sistema

            ' 1. Identificar cuál TextBox disparó el evento
            Dim tb As TextBox = DirectCast(sender, TextBox)

            ' 2. Ejecutar la acción asociada si existe en el diccionario
            If TextBoxEnterActions.ContainsKey(tb) Then
                TextBoxEnterActions(tb).Invoke()
            Else
            End If
        End If
    End Sub

    ''' <summary>
    ''' Unlike RegistrarTextBox, there is no filter: accion runs every time the listbox loses focus,
    ''' whatever the selection.
    ''' </summary>
    Public Sub RegistrarListBox_leave(lbx As ListBox, accion As Action(Of Object, EventArgs))
        AddHandler lbx.Leave, Sub(sender, e)
                                  accion.Invoke(sender, e)
                              End Sub
    End Sub

    ''' <summary>
    ''' Leave counterpart of TextBox_EnterPressed. It runs the action stored for this exact listbox
    ''' instance, if there is one.
    ''' </summary>
    Private Sub ListBox_leavePressed(sender As Object, e As EventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim lbx As ListBox = DirectCast(sender, ListBox)

        If ListBoxLeaveActions.ContainsKey(lbx) Then
            ListBoxLeaveActions(lbx).Invoke()
        Else
        End If
    End Sub

    ''' <summary>
    ''' The order of steps matters. cambiar_nombres writes the area into the first button of
    ''' gb_localizacion, so the location panel must already be added. The isometric text is written
    ''' last, once the panels exist.
    ''' </summary>
    Private Sub Gestion_Tramos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_localizacion As New TableLayoutPanel
        tlp_localizacion = crear_tlp_localizacion()
        gb_localizacion.Controls.Add(tlp_localizacion)

        Dim tlp_acciones As New TableLayoutPanel
        tlp_acciones = crear_tlp_acciones()
        gb_estados.Controls.Add(tlp_acciones)

        ConfigurarPanelCircuitoSpool()
        cambiar_nombres(id_isometrico_)

        ' Only non-deleted isometrics match. For a deleted or unknown id, the caption code comes
        ' back from Consulta_string with whatever it returns for no row.
        Dim cod_iso As String = fx.consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos as i 
WHERE i.f_eliminar IS NULL AND i.id_isometrico = " & id_isometrico_ & ";", "cod_isometrico")
        'solo llamo a la iniciadora del último para que se cargue todo
        Dim tb_iso As New TextBox
        ' Only the first textbox found in gb_localizacion receives the text. For id 42 with code
        ' ISO-7 it shows "(42) ISO-7", the same "(id) code" form that Añadir_tramo and the other
        ' handlers later read back through id_dato.
        For Each tb As TextBox In fx.ObtenerControles(Of TextBox)(gb_localizacion)
            tb.Text = "(" & id_isometrico_ & ") " & cod_iso
            Exit For
        Next
    End Sub
    ''' <summary>
    ''' Callback given to RegistrarControlesAutomatico for the spool buttons panel. It looks inside
    ''' each panel named tlp_tramos in gb_tramos for the first selected button and passes that
    ''' button's text to id_dato.
    ''' </summary>
    Public Sub pintar_color_botones_tramos()
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        ' Suponiendo que gb_tramos es el GroupBox que contiene el TableLayoutPanel
        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            If TypeOf tlp Is TableLayoutPanel AndAlso tlp.Name = "tlp_tramos" Then
                ' Aquí puedes acceder a los botones dentro del TableLayoutPanel
                For Each ctr As Control In fx.ObtenerControles(Of Button)(tlp)
                    ' The selection flag is the string in AccessibleDescription compared with the
                    ' number 1, so the text "1" counts as selected. This test is repeated by every
                    ' handler in the form.
                    If ctr.AccessibleDescription = 1 Then
                        fx.id_dato(ctr.Text)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub


    ''' <summary>
    ''' Wired to the isometric textbox by crear_tlp_localizacion. It turns the box's "(id) code"
    ''' text into an id through id_dato and rebuilds the three isometric panels, subject to the
    ''' repetido switch.
    ''' </summary>
    Private Sub textbox_llamar_a_crear_tlp_tramos(sender As Object, e As EventArgs)

        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tb As New TextBox
        tb = TryCast(sender, TextBox)
        If tb IsNot Nothing Then
            ' When the previous call built the panels, this call only clears the switch and
            ' returns. An event raised twice in a row therefore builds once.
            If repetido > 0 Then
                repetido = 0
                Exit Sub
            End If
            ' -1 is the same value crear_tlp_uniones treats as "no isometric". It is immediately
            ' overwritten by the id_dato result.
            Dim id_isometrico As Integer = -1
            id_isometrico = (fx.id_dato(tb.Text))
            repetido += 1
            crear_tlp_formulario(id_isometrico)
        End If
    End Sub


    ''' <summary>
    ''' Listbox twin of the textbox handler. It shares the same repetido switch, so a textbox build
    ''' followed by a listbox event also skips one call.
    ''' </summary>
    Private Sub listbox_llamar_a_crear_tlp_tramos(sender As Object, e As EventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim lbx As New ListBox
        lbx = TryCast(sender, ListBox)
        If lbx IsNot Nothing Then
            If repetido > 0 Then
                repetido = 0
                Exit Sub
            End If
            ' The list's selection can change to none (SelectedItem Nothing); that builds nothing.
            If lbx.SelectedItem Is Nothing Then Exit Sub
            Dim id_isometrico As Integer = -1
            ' The selected item's display text must have the "(id) code" form that id_dato reads.
            id_isometrico = (fx.id_dato(lbx.SelectedItem.ToString))
            repetido += 1
            crear_tlp_formulario(id_isometrico)
        End If
    End Sub




    ''' <summary>
    ''' Rebuilds all three panels for one isometric: unions first, then spools, then the schema. It
    ''' then updates the captions and always returns True. Each builder removes the first panel
    ''' already in its group box before making a new one, so repeat calls replace instead of
    ''' stacking.
    ''' </summary>
    Function crear_tlp_formulario(id_isometrico As Integer) As Boolean

        Dim tlp_uniones As New TableLayoutPanel
        tlp_uniones = crear_tlp_uniones(id_isometrico)
        gb_uniones.Controls.Add(tlp_uniones)

        Dim tlp_tramos As New TableLayoutPanel
        tlp_tramos = crear_tlp_tramos(id_isometrico)
        gb_tramos.Controls.Add(tlp_tramos)



        Dim tlp_esquema As New TableLayoutPanel
        tlp_esquema = crear_tlp_esquema(id_isometrico)
        gb_esquema_tramo.Controls.Add(tlp_esquema)
        cambiar_nombres(id_isometrico)
        Return True

    End Function

    ''' <summary>
    ''' Builds the spool list and wires its sub-panels, which are found by Tag. "MAS" buttons call
    ''' Añadir_tramo. In "MNS", bt_menos calls Eliminar_tramo and bt_anular is hidden. Every button
    ''' in "BTT" loads that spool's stage dates when clicked.
    ''' </summary>
    Public Function crear_tlp_tramos(id_isometrico As Integer) As TableLayoutPanel
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim consulta As String = fx.texto_consulta_tramo(id_isometrico)
        ' The same query text serves both as the list source and as the search source passed to
        ' the generator.
        Dim consulta_buscar As String = fx.texto_consulta_tramo(id_isometrico)

        'ES DEL TIPO CREAR COMBO BOX, PERO NECESITO ACCESO A LOS BOTONES MAS Y MENOS PARA LLAMAR A LAS FUNCIONES ADECUADAS
        For Each tlp_old As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            gb_tramos.Controls.Remove(tlp_old)
            Exit For
        Next
        Dim _dic As New Dictionary(Of String, [Delegate])

        Dim tlp_tramo As New TableLayoutPanel
        tlp_tramo = cx.generar_tlp_completo_sin_acciones_gpt("1,3,4,5", 35, 11, 1, consulta, 2, "tlp_tramos", 30, 12, consulta_buscar, _dic)


        ' 2. Acceder al botón "MAS" y asignar evento Click

        ' Accedemos a "Mas" y "Menos" desde el TableLayoutPanel principal
        Dim tlp_mas As New TableLayoutPanel
        For Each child As Control In fx.ObtenerControles(Of TableLayoutPanel)(tlp_tramo)
            ' Tag is compared with a string, so children whose Tag is Nothing or different simply
            ' do not match.
            If child.Tag = "MAS" Then
                tlp_mas = CType(child, TableLayoutPanel)
                Exit For
            End If
        Next

        ' tlp_mas starts as a new empty panel, so it is never Nothing. When no "MAS" child exists,
        ' the loop below finds no buttons and wires nothing.
        If tlp_mas IsNot Nothing Then
            ' Como antes, accedemos al botón interno y le asignamos el evento
            For Each boton As Button In fx.ObtenerControles(Of Button)(tlp_mas)
                AddHandler boton.Click, AddressOf Añadir_tramo
            Next
        End If

        ' Accedemos a "Mas" y "Menos" desde el TableLayoutPanel principal
        For Each child As Control In fx.ObtenerControles(Of TableLayoutPanel)(tlp_tramo)
            ' The same variable is reused for the "MNS" panel. If no "MNS" child exists, it still
            ' points at the "MAS" panel, whose buttons are then checked only by name.
            If child.Tag = "MNS" Then
                tlp_mas = CType(child, TableLayoutPanel)
                Exit For
            End If
        Next

        If tlp_mas IsNot Nothing Then
            ' Como antes, accedemos al botón interno y le asignamos el evento
            For Each boton As Button In fx.ObtenerControles(Of Button)(tlp_mas)
                If boton.Name = "bt_menos" Then
                    AddHandler boton.Click, AddressOf Eliminar_tramo
                ElseIf boton.Name = "bt_anular" Then
                    boton.Visible = False
                End If
            Next
        End If

        Dim tlp_botones_tratamientos As New TableLayoutPanel
        For Each child As Control In fx.ObtenerControles(Of TableLayoutPanel)(tlp_tramo)
            ' "BTT" marks the panel holding one button per spool. Every handler in the form finds
            ' the selection through this tag.
            If child.Tag = "BTT" Then
                tlp_botones_tratamientos = CType(child, TableLayoutPanel)
                Exit For
            End If
        Next

        'ASI SIRVE PARA CUALQUIER TIPO DE DATO QUE NECESITE PULSAR EN TODOS LOS BOTONES 
        ui.BloquearEventos()

        ui.RegistrarControlesAutomatico(tlp_botones_tratamientos, Nothing, Nothing, Nothing, Nothing,
                     Sub() pintar_color_botones_tramos())

        For Each sender As Button In fx.ObtenerControles(Of Button)(tlp_botones_tratamientos)
            Dim bt As New Button
            bt = sender

            ' Each spool button gets its own registration. Clicking spool X repaints the stage
            ' buttons in gb_estados with X's dates.
            ui.RegistrarButton(bt, AddressOf cargar_fechas_desde_tramo)
        Next
        ui.DesbloquearEventos()
        Return tlp_tramo

    End Function

    ''' <summary>
    ''' Returns Nothing for id -1 and leaves gb_uniones untouched. Otherwise it replaces the first
    ''' panel in gb_uniones with an outer grid whose cell (0,1) holds the list of the isometric's
    ''' unions.
    ''' </summary>
    Public Function crear_tlp_uniones(id_isometrico As Integer) As TableLayoutPanel
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        If id_isometrico <> -1 Then
            Dim tlp As New TableLayoutPanel
            For Each tlp In fx.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
                gb_uniones.Controls.Remove(tlp)
                Exit For
            Next
            Dim cod_iso As String = ""
            cod_iso = fx.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")
            gb_uniones.Text = "Uniones del isométrico " & cod_iso

            ' The outer grid is generated without a query and serves only as a frame for the union
            ' list added below.
            tlp = cx.generar_tlp_completo_sin_acciones("", 1, 1, 1, "", 10, "tlp_uniones", 30, 16, "")
            ' **Desactivar AutoScroll para que ajuste todo dentro del tamaño del GroupBox**
            tlp.AutoScroll = False

            ' Eliminar cualquier estilo de columna residual
            tlp.ColumnStyles.Clear()

            ' Percent column widths are relative to each other, so 0.75 and 0.25 split the width
            ' 3:1, the same as 75% and 25%.
            For i As Integer = 0 To tlp.ColumnCount - 1
                If i = 0 Then
                    tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.75))
                Else
                    tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.25))
                End If
            Next

            Dim tlp_uniones_final As New TableLayoutPanel

            ' Lists only non-deleted unions that also have a non-deleted general-characteristics
            ' row. They are ordered by the letters of the code and then by its digits read as a
            ' number. For example, A10, A2 and B1 sort as A2, A10, B1 instead of the text order
            ' A10, A2, B1.
            Dim consulta As String = "SELECT u.id_union as id, u.cod_union as cod FROM gstpr_wm_datos_caracteristicas_union_generales as g 
LEFT JOIN gstpr_wm_uniones as u ON u.id_union=g.id_union WHERE g.f_eliminar IS NULL AND u.f_eliminar IS NULL AND u.id_isometrico = " & id_isometrico & " ORDER BY REGEXP_REPLACE(u.cod_union, '[0-9]', ''),
    CAST(REGEXP_REPLACE(u.cod_union, '[^0-9]', '') AS UNSIGNED);"
            Dim _dic3 As New Dictionary(Of String, [Delegate])

            ' The same query is passed both as the list source and as the search source.
            tlp_uniones_final = cx.generar_tlp_completo_sin_acciones_gpt("1", 35, 11, 1, consulta, 5, "tlp_union", 30, 16, consulta, _dic3)
            tlp.Controls.Add(tlp_uniones_final, 0, 1)
            Return tlp

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Sets the form caption and the gb_tramos caption to the isometric code. It writes the unit's
    ''' abbreviation, or its unit code when the abbreviation is null, into the first button of
    ''' gb_localizacion. It always returns True.
    ''' </summary>
    Public Function cambiar_nombres(isometrico As Integer) As Boolean
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cod_iso As String = ""
        cod_iso = fx.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & isometrico, "cod_isometrico")
        Me.Text = "Gestion Tramos " & cod_iso
        Me.gb_tramos.Text = "Spool del isométrico " & cod_iso

        Dim cod_area As String = fx.Consulta_string("SELECT IFNULL(p1.abreviatura, p1.cod_unidad) as area FROM gstpr_wm_isometricos as i 
LEFT JOIN DodoM_norravex_contrato_unidad AS c ON c.id_contrato_unidad=i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad AS p1 ON p1.id_unidad = c.id_unidad AND p1.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND id_isometrico = " & isometrico & ";", "area")
        Dim bt As New Button
        ' Only the first button in gb_localizacion is updated. It is the "Unidad" button that
        ' crear_tlp_localizacion places at the top of that panel.
        For Each bt In fx.ObtenerControles(Of Button)(gb_localizacion)
            bt.Text = cod_area
            Exit For
        Next

        Return True
    End Function

    ''' <summary>
    ''' The unit button takes the first two rows and the isometric panel from cargar_tlp_iso takes
    ''' the next four. Its textbox and listbox are wired so that either one rebuilds the isometric
    ''' panels.
    ''' </summary>
    Public Function crear_tlp_localizacion() As TableLayoutPanel
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)

        Dim tlp As TableLayoutPanel = cx.crear_tlp(1, 6, "tlp_localizacion", 0)

        Dim bt As Button = fx.crear_cuadro_herramienta(5, "bt_unidad", "Unidad", 0, 1)

        Dim tlp_iso As TableLayoutPanel = fx.cargar_tlp_iso()

        tlp.Controls.Add(bt, 0, 0)
        tlp.SetRowSpan(bt, 2)
        tlp.Controls.Add(tlp_iso, 0, 2)
        tlp.SetRowSpan(tlp_iso, 4)

        ui.BloquearEventos()
        ' The textbox and listbox callbacks both end in crear_tlp_formulario. The Nothing
        ' arguments leave the other control kinds handled by RegistrarControlesAutomatico without
        ' a callback.
        ui.RegistrarControlesAutomatico(tlp, AddressOf textbox_llamar_a_crear_tlp_tramos, Nothing, AddressOf listbox_llamar_a_crear_tlp_tramos, Nothing, Nothing)
        ui.DesbloquearEventos()

        Return tlp

    End Function


    ''' <summary>
    ''' Builds one group box with one button for each production stage flagged as spool. Each
    ''' button's AccessibleName holds the stage id. Column 0 holds the date picker spanning three
    ''' rows, and the stage boxes fill columns 1 to 4 row by row.
    ''' </summary>
    Public Function crear_tlp_acciones() As TableLayoutPanel
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)

        ' is_spool is compared as the text '1', and deleted stages are left out, so each row
        ' returned gets one button.
        Dim consulta_sql As String = "SELECT e.id_etapa_produccion as id, e.etapa_produccion as cod FROM DodoM_norravex_etapas_produccion as e WHERE e.f_eliminar IS NULL AND e.is_spool = '1';"

        Dim tabla As New DataTable

        tabla = fx.Consulta_datatable(consulta_sql)

        Dim tlp_mayor As New TableLayoutPanel

        tlp_mayor = cx.crear_tlp(5, 3, "tlp_acciones_tramos", 0)
        tlp_mayor.Margin = New Padding(0)
        tlp_mayor.Padding = New Padding(0)

        Dim gb_fecha As New GroupBox
        gb_fecha = fx.crear_groupbox_generico("gb_fecha", "Seleccionar Fecha", "")
        AjustarGroupBoxFechaEtapaTramo(gb_fecha)

        Dim dtp_fecha As New DateTimePicker
        ' The returned control is stored in a DateTimePicker variable, and guardar_fechas later
        ' finds it by the name dtp_fecha inside gb_fecha.
        dtp_fecha = fx.crear_cuadro_herramienta(3, "dtp_fecha", "", "", 1)
        dtp_fecha.Margin = New Padding(1)

        gb_fecha.Controls.Add(dtp_fecha)

        Dim cr As Integer = 0
        Dim cc As Integer = 1

        For Each val As Object In tabla.Rows

            Dim gb As New GroupBox
            gb = fx.crear_groupbox_generico("gb_" & val("cod"), val("cod"), val("id"))
            AjustarGroupBoxFechaEtapaTramo(gb)

            Dim bt As New Button
            bt = fx.crear_cuadro_herramienta(5, "bt_" & val("cod"), "", "", 1)
            ' guardar_fechas reads the stage id back from here with CInt, and
            ' datos_tramos_individuales_fechas compares it with the stage of each saved date.
            bt.AccessibleName = val("id")
            AjustarBotonFechaEtapaTramo(bt)

            ' A left click saves dates, because guardar_fechas treats a Click without mouse data
            ' as a left click.
            AddHandler bt.Click, AddressOf guardar_fechas
            ' A right click raises no Click; it reaches guardar_fechas through MouseUp, which deletes the dates.
            AddHandler bt.MouseUp, Sub(s, m) If m.Button = MouseButtons.Right Then guardar_fechas(s, m)

            gb.Controls.Add(bt)


            tlp_mayor.Controls.Add(gb, cc, cr)


            cc += 1
            ' Wraps after column 4. With six stages, the boxes go to (1,0), (2,0), (3,0), (4,0),
            ' (1,1) and (2,1), leaving column 0 to the date group.
            If cc = 5 Then
                cc = 1
                cr += 1
            End If
        Next
        tlp_mayor.Controls.Add(gb_fecha, 0, 0)
        tlp_mayor.SetRowSpan(gb_fecha, 3)
        Return (tlp_mayor)
    End Function

    ''' <summary>
    ''' Gives the date group and each stage group the same compact margins, side-only padding and
    ''' small font. Nothing is ignored.
    ''' </summary>
    Private Sub AjustarGroupBoxFechaEtapaTramo(gb As GroupBox)
        If gb Is Nothing Then Exit Sub

        gb.Margin = New Padding(1)
        gb.Padding = New Padding(2, 0, 2, 0)
        gb.Font = New Font("Microsoft Sans Serif", 7.5!, FontStyle.Regular)
    End Sub

    ''' <summary>
    ''' Gives every stage button the same standard look. The button's text is later replaced by a
    ''' date or cleared by datos_tramos_individuales_fechas.
    ''' </summary>
    Private Sub AjustarBotonFechaEtapaTramo(bt As Button)
        If bt Is Nothing Then Exit Sub

        bt.Margin = New Padding(1)
        bt.FlatStyle = FlatStyle.Standard
        bt.UseVisualStyleBackColor = True
        bt.BackColor = SystemColors.Control
        bt.Font = New Font("Microsoft Sans Serif", 8.25!, FontStyle.Regular)
        bt.TextAlign = ContentAlignment.MiddleCenter
    End Sub

    ''' <summary>
    ''' Backslashes are doubled before single quotes are doubled, so O'Neil\x becomes O''Neil\\x.
    ''' Nothing becomes an empty string.
    ''' </summary>
    Private Function EscaparTextoSql(valor As String) As String
        If valor Is Nothing Then Return ""
        Return valor.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Adds a spool to the isometric shown in tb_iso. The new code comes from the tb_buscar box of
    ''' the panel tagged "LUPA". Blank codes and codes already used by a non-deleted spool of the
    ''' same isometric are rejected. It then calls the insert procedure and rebuilds the spool list.
    ''' </summary>
    Sub Añadir_tramo(sender As Object, e As EventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cf As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim bmas As New Button
        bmas = CType(sender, Button)

        'CARGO EN LA VARIABLE ID_ISO EL CODIGO SI EL USUARIO LO VA A AÑADIR DESDE CODIGO
        Dim id_iso As Integer = -1
        Dim tb_iso As New TextBox
        For Each tb As TextBox In fx.ObtenerControles(Of TextBox)(gb_localizacion)
            If tb.Name = "tb_iso" Then
                tb_iso = tb
                ' Integer.Parse on the id_dato result throws when the box text does not yield
                ' digits. The handler then stops before any message.
                id_iso = Integer.Parse(fx.id_dato(tb_iso.Text))
                Exit For
            End If
        Next

        'COMPRUEBO QUE EXISTA LA VARIABLE DE ISO Y SI NO LANZO MENSAJE
        If id_iso = -1 Then
            MsgBox("No ha introducido codigo de isometrico. Proceso cancelado")
            Exit Sub
        End If

        'RECOJO EL CODIGO DEL TRAMO 
        Dim cod_tramo As String = ""
        Dim tb_tramo As New TextBox
        Dim tlp_tramos As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            ' "LUPA" marks the search sub-panel whose tb_buscar box the user types the new spool
            ' code into.
            If tlp.Tag = "LUPA" Then
                tlp_tramos = tlp
                Exit For
            End If
        Next

        For Each tb As TextBox In fx.ObtenerControles(Of TextBox)(tlp_tramos)
            If tb.Name = "tb_buscar" Then
                cod_tramo = tb.Text
                If cod_tramo.Trim.Length = 0 Then
                    MsgBox("No ha introducido codigo de tramo. Proceso cancelado")
                    Exit Sub
                End If
                Exit For
            End If
        Next
        'COMPRUEBO SI EXISTE YA EN ESA ISO EL TRAMO CON EL NUEVO NOMBRE
        If fx.existe_valor_en_tabla("SELECT cod_tramo FROM gstpr_wm_tramos WHERE f_eliminar IS NULL AND cod_tramo = '" & EscaparTextoSql(cod_tramo) & "' AND id_isometrico = " & id_iso & ";") Then
            MsgBox("Este isométrico ya contiene un tramo con el mismo nombre. Proceso Cancelado")
            Exit Sub
        End If

        ' Arguments are the isometric id, the escaped spool code and the user id, in that order.
        fx.ejecutar_insert("CALL cf_insertar_tramo_wm(" & id_iso & ", '" & EscaparTextoSql(cod_tramo) & "', " & _auth_id & ");")

        MsgBox("El proceso ha concluido correctamente.")

        Dim tlp_tramos_nuevos As New TableLayoutPanel
        ' crear_tlp_tramos removes the old panel itself, so only the new one needs adding.
        tlp_tramos_nuevos = crear_tlp_tramos(id_iso)
        gb_tramos.Controls.Add(tlp_tramos_nuevos)

    End Sub

    ''' <summary>
    ''' The method is marked Async but awaits nothing, so it runs synchronously on the UI thread. It
    ''' deletes the selected spool through a procedure after refusing selections of more than one
    ''' spool, then rebuilds the list.
    ''' </summary>
    Public Async Sub Eliminar_tramo(sender As Object, e As EventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cf As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)

        Dim id_iso As Integer = -1
        Dim tb_iso As New TextBox
        For Each tb As TextBox In fx.ObtenerControles(Of TextBox)(gb_localizacion)
            If tb.Name = "tb_iso" Then
                tb_iso = tb
                id_iso = Integer.Parse(fx.id_dato(tb_iso.Text))
                Exit For
            End If
        Next

        If id_iso = -1 Then
            MsgBox("No ha introducido codigo de isometrico. Proceso cancelado")
            Exit Sub
        End If

        Dim tlp_tramos As New TableLayoutPanel
        Dim lista_tramos As New List(Of String)

        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            If tlp.Tag = "BTT" Then
                tlp_tramos = tlp
                Exit For
            End If
        Next

        For Each bt_tramo As Button In fx.ObtenerControles(Of Button)(tlp_tramos)
            Dim bt_objeto As New Button
            bt_objeto = CType(bt_tramo, Button)
            If bt_objeto.AccessibleDescription = 1 Then
                ' The id goes through Integer.Parse and back to invariant text, so "007" becomes
                ' "7" and a non-numeric value throws.
                lista_tramos.Add(Integer.Parse(fx.id_dato(bt_objeto.Text), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next

        If lista_tramos.Count > 1 Then
            MsgBox("Solo puede eliminar un tramo. Proceso cancelado")
            Exit Sub
        End If

        Dim tramos As String = String.Join(",", lista_tramos)
        ' The ids are sent as one quoted comma-separated string followed by the user id.
        fx.ejecutar_insert("CALL cf_eliminar_tramo_wm('" & tramos & "', " & _auth_id & ");")
        MsgBox("El proceso ha concluido correctamente.")

        tlp_tramos = crear_tlp_tramos(id_iso)
        gb_tramos.Controls.Add(tlp_tramos)
    End Sub

    ''' <summary>
    ''' Builds the spool schema: one pair of buttons per spool, the spool itself and its connection
    ''' union, in position order. The pairs sit four to a row in an eight-column grid. It shows a
    ''' message and returns Nothing when the isometric has no non-deleted spools.
    ''' </summary>
    Public Function crear_tlp_esquema(id_isometrico As Integer) As TableLayoutPanel
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cf As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim tlp As New TableLayoutPanel
        For Each tlp In fx.ObtenerControles(Of TableLayoutPanel)(gb_esquema_tramo)
            gb_esquema_tramo.Controls.Remove(tlp)
            Exit For
        Next
        ' LEFT JOINs keep spools that have no characteristics or union state. Those rows carry
        ' NULL position, union and state, which the loop below maps to 0.
        Dim consulta_sql As String = "SET @id_isometrico=" & id_isometrico & ";
SELECT 
t.id_isometrico
, t.id_tramo
, t.cod_tramo
, tg.posicion
, tg.id_union_conexion
, e.id_estado_fabricacion
FROM gstpr_wm_tramos t
LEFT JOIN gstpr_wm_datos_caracteristicas_tramo_generales tg on tg.id_tramo=t.id_tramo AND tg.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_estados_union e on e.id_union=tg.id_union_conexion AND e.f_eliminar IS NULL
WHERE t.id_isometrico = @id_isometrico AND t.f_eliminar IS NULL ORDER BY tg.posicion ASC"

        Dim tabla As New DataTable
        tabla = fx.Consulta_datatable(consulta_sql)

        Dim num_tramos As Integer = tabla.Rows.Count

        If (num_tramos < 1) Then
            MsgBox("El isométrico no tiene tramos definidos. Proceso cancelado")
            tlp = Nothing

        Else
            Dim maxCols As Integer = 8 ' Base de organización

            ' Eight columns hold four spool/union pairs. For example, 10 spools give
            ' Ceiling(10/8)=2, which the next check raises to 3 rows.
            Dim maxRows As Integer = Math.Ceiling(num_tramos / maxCols)

            'SOLO AÑADIMOS FILAS SI realmente existen TRAMOS EN ESA FILA
            If maxRows < 4 Then
                maxRows = 3
            End If

            tlp = cf.crear_tlp(maxCols, maxRows, "tlp_esquema", 0)

            tlp.ColumnStyles.Clear()

            ' Only indices 0 to 7 occur with eight columns. The even columns share the width
            ' equally and the odd columns are fixed at 20 pixels for the union buttons.
            For i As Integer = 0 To tlp.ColumnCount - 1
                Select Case i
                    Case 0, 2, 4, 6, 8
                        ' Columnas principales
                        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.25))
                    Case 1, 3, 5, 7, 9
                        ' Columnas secundarias: pequeñas y fijas
                        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20)) ' Ancho fijo para columnas estrechas
                End Select
            Next
            Dim cont_row As Integer = 0
            Dim cont_col As Integer = 0
            For Each fila In tabla.Rows

                Dim b_tramos As New Button
                Dim b_union As New Button
                ' Crear botón para cada tramo
                Dim id_tramo As Integer = fila("id_tramo")
                Dim cod_tramo As String = fila("cod_tramo")
                ' A spool without connection union (or its state row) yet shows 0 on its union button.
                Dim id_union_conexion As Integer = If(IsDBNull(fila("id_union_conexion")), 0, fila("id_union_conexion"))
                Dim id_estado_fabricacion As Integer = If(IsDBNull(fila("id_estado_fabricacion")), 0, fila("id_estado_fabricacion"))

                ' The spool button is built from the spool id and code. The union button next to
                ' it is built from the connection union id and its manufacturing state.
                b_tramos = fx.crear_cuadro_herramienta(5, id_tramo, cod_tramo, id_tramo, 1)

                b_union = fx.crear_cuadro_herramienta(5, id_union_conexion, id_estado_fabricacion, id_union_conexion, 1)

                ' Agregar botones al TableLayoutPanel
                tlp.Controls.Add(b_tramos, cont_col, cont_row)

                ' The union button always goes in the column right after its spool, which is why
                ' the spool columns step by 2.
                tlp.Controls.Add(b_union, cont_col + 1, cont_row)

                cont_col += 2

                ' After a pair placed in column 6, the next pair starts column 0 of the next row.
                ' The rows are filled as 4, 4, 2 for 10 spools.
                If cont_col > 6 Then
                    cont_col = 0
                    cont_row += 1
                End If
            Next
        End If
        Return tlp
    End Function

    ''' <summary>
    ''' Handles both clicks of a stage button. The stage id comes from the button's AccessibleName,
    ''' the date from dtp_fecha, and the spools from the selected buttons of the "BTT" panel. A
    ''' right click soft-deletes that stage's dates for the selected spools. A left click updates
    ''' the spools that already have a row and inserts the rest.
    ''' </summary>
    Private Sub guardar_fechas(sender As Object, ev As EventArgs)
        Dim e = If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)) ' Bajo Mono el clic llega con EventArgs.Empty: sin datos del ratón es un clic izquierdo.
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)

        Dim eliminar As Boolean = False


        If e.Button = MouseButtons.Right Then
            eliminar = True
        End If

        Dim bt As New Button
        bt = CType(sender, Button)
        ' The button stays disabled for the whole operation. Finally re-enables it on every exit,
        ' including the early Exit Sub paths and exceptions.
        bt.Enabled = False

        Try

            Dim etapa_produccion As Integer = CInt(bt.AccessibleName)


            Dim gb_fecha As New GroupBox

            Dim dtp As New DateTimePicker

            ' If gb_fecha or dtp_fecha is missing, dtp stays a new picker, whose Value is the
            ' current date and time, and that date is saved.
            For Each gb As GroupBox In fx.ObtenerControles(Of GroupBox)(gb_estados)
                If gb.Name = "gb_fecha" Then
                    gb_fecha = TryCast(gb, GroupBox)
                    Exit For
                End If
            Next

            For Each dt As DateTimePicker In fx.ObtenerControles(Of DateTimePicker)(gb_fecha)
                If dt.Name = "dtp_fecha" Then
                    dtp = TryCast(dt, DateTimePicker)
                    Exit For
                End If
            Next


            ' Formatted with a four-digit year, then month, then day, each separated by hyphens,
            ' so the database receives an unambiguous date regardless of the user's culture.
            Dim f_etapa As String = dtp.Value.ToString("yyyy-MM-dd")

            Dim tramos As String = ""


            Dim tlp_tramos As New TableLayoutPanel

            Dim lista_tramos As New List(Of String)

            For Each tlp In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
                If tlp.Tag = "BTT" Then
                    tlp_tramos = tlp
                    Exit For
                End If
            Next


            For Each bt_tramo In fx.ObtenerControles(Of Button)(tlp_tramos)
                Dim bt_objeto As New Button
                bt_objeto = CType(bt_tramo, Button)
                If bt_objeto.AccessibleDescription = 1 Then
                    lista_tramos.Add(Integer.Parse(fx.id_dato(bt_objeto.Text), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
                End If
            Next

            ' Nothing is written or deleted unless at least one spool button is selected.
            If lista_tramos.Count = 0 Then
                MsgBox("No hay circuitos seleccionados. Proceso cancelado")
                Exit Sub
            End If

            tramos = String.Join(",", lista_tramos)

            Dim tabla_comprobar As New DataTable
            ' Finds the non-deleted date rows that already exist for this stage and the selected
            ' spools. These rows decide update versus insert below.
            tabla_comprobar = fx.Consulta_datatable("SELECT id_fecha_datos, id_tramo, id_etapa_produccion FROM DodoM_tramos_fechas_datos 
WHERE f_eliminar IS NULL AND id_tramo IN (" & tramos & ") AND id_etapa_produccion IN (" & etapa_produccion & ");")
            Dim lista_hash_comprobar As New List(Of Hashtable)
            For Each fila As DataRow In tabla_comprobar.Rows
                ' Each hashtable holds a single entry mapping the date row id to its spool id.
                Dim ht As New Hashtable From {
                    {fila("id_fecha_datos"), fila("id_tramo")}
                }
                lista_hash_comprobar.Add(ht)
            Next

            'SI ES PARA ELIMINAR VUELVO A COMPROBAR SI SE HA CONFIRMADO LA ELIMINACION
            If eliminar = True Then
                ' MsgBox returns 6 for Yes. No, Cancel and closing the box all abandon the
                ' deletion.
                If MsgBox("Va a eliminar las fechas seleccionadas de " & lista_tramos.Count & " circuitos. ¿Es correcto?", vbYesNoCancel) = 6 Then
                    ' MSGBOX AGREGADO SI ES SÍ
                Else
                    Exit Sub
                End If
                'COMPRUEBO SI HAY CIRCUITOS RELACIONADOS CON ESE TRAMO PARA BORRARLOS
                Dim cons_borrar As String = "UPDATE DodoM_tramos_fechas_datos SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE f_eliminar IS NULL AND id_etapa_produccion = " & etapa_produccion & " AND id_tramo IN (" & tramos & ");"

                fx.ejecutar_update(cons_borrar)
                ' The loop exits on its first pass, so only the first selected spool's dates are
                ' repainted after a deletion.
                For Each t As Integer In lista_tramos
                    datos_tramos_individuales_fechas(t)
                    Exit Sub
                Next
                Exit Sub
            End If

            Dim lista_hash_actualizar As New List(Of Hashtable)
            Dim lista_hash_insert As New List(Of Hashtable)
            Dim lista_tramos_insertados As New List(Of String)

            ' Every existing row becomes an update that keeps its id_fecha_datos key and replaces
            ' the date, with a new author and timestamp.
            For Each ht As Hashtable In lista_hash_comprobar
                For Each entrada As DictionaryEntry In ht
                    Dim actualizar_dictionary As New Hashtable From {
                        {"id_fecha_datos", entrada.Key},
                        {"id_tramo", entrada.Value},
                        {"id_etapa_produccion", etapa_produccion},
                        {"f_etapa", f_etapa},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                        }
                    lista_hash_actualizar.Add(actualizar_dictionary)
                    ' Records which spools already have a row. The database value is stored as
                    ' text, so it can match the invariant strings in lista_tramos.
                    lista_tramos_insertados.Add(entrada.Value)
                Next
            Next

            ' Spools without a row become inserts. For example, with spools 5, 7 and 9 selected
            ' and a row only for 7, row 7 is updated and 5 and 9 are inserted.
            For Each tramo In lista_tramos
                If IsDBNull(tramo) = True Then
                    Continue For
                End If
                If lista_tramos_insertados.Contains(tramo) Then

                Else
                    Dim insert_dictionary As New Hashtable From {
                        {"id_tramo", tramo},
                        {"id_etapa_produccion", etapa_produccion},
                        {"f_etapa", f_etapa},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                        }
                    lista_hash_insert.Add(insert_dictionary)
                    Dim id_tramo_insertado As Integer = CInt(tramo)
                End If
            Next


            ' True means neither helper returned 0. Either one returning 0 switches the message
            ' to the error text.
            Dim guardado_ok As Boolean = True

            If lista_hash_actualizar.Count <> 0 Then
                ' Updates are keyed on id_fecha_datos, so each existing row keeps its id.
                If fx.update_insert_select_multiple_tabla(lista_hash_actualizar, "DodoM_tramos_fechas_datos", "id_fecha_datos") = 0 Then
                    guardado_ok = False
                End If
            End If


            If lista_hash_insert.Count <> 0 Then
                If fx.insert_multiple_tabla(lista_hash_insert, "DodoM_tramos_fechas_datos") = 0 Then
                    guardado_ok = False
                End If
            End If

            If guardado_ok = True Then
                MsgBox("Proceso concluido correctamente")
            Else
                MsgBox("Se ha producido un error. Revisar proceso")
            End If

            ' Repaints the stage buttons for the spool held in the form's id_tramo field.
            datos_tramos_individuales_fechas(id_tramo)

        Finally

            bt.Enabled = True

        End Try
    End Sub

    ''' <summary>
    ''' Repaints gb_estados for one spool. It sets the caption to the spool code, clears every
    ''' button's text, then writes each stage's saved date as dd-MM-yyyy on the button whose
    ''' AccessibleName equals that stage id.
    ''' </summary>
    Sub datos_tramos_individuales_fechas(id_tramo As Integer)

        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim cod_tramo As String = fx.Consulta_string("SELECT cod_tramo FROM gstpr_wm_tramos WHERE id_tramo = " & id_tramo & ";", "cod_tramo")
        gb_estados.Text = "Fechas del Tramo " & cod_tramo
        Dim tabla As New DataTable

        ' The LEFT JOINs return one row with a NULL stage for a spool that has no dates. That row
        ' is skipped below, so all stage buttons end up blank.
        tabla = fx.Consulta_datatable("SELECT t.id_tramo, f.id_etapa_produccion, f.f_etapa 
FROM gstpr_wm_tramos as t
LEFT JOIN DodoM_tramos_fechas_datos as f on f.id_tramo=t.id_tramo AND f.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_etapas_produccion as p on p.id_etapa_produccion=f.id_etapa_produccion and p.f_eliminar IS NULL
WHERE t.f_eliminar IS NULL AND t.id_tramo = " & id_tramo & "
GROUP BY f.id_etapa_produccion")

        For Each bt As Button In fx.ObtenerControles(Of Button)(gb_estados)
            Dim bt_nuevo As New Button
            bt_nuevo = CType(bt, Button)
            ' AccessibleName is a String, so IsDBNull is False for every button and every button's
            ' text is cleared.
            If IsDBNull(bt_nuevo.AccessibleName) = False Then
                bt_nuevo.ResetText()
            End If
        Next

        For Each fila In tabla.Rows
            If IsDBNull(fila("id_etapa_produccion")) = False Then
                Dim etapa_produccion As Integer = fila("id_etapa_produccion")
                Dim f_etapa As Date = fila("f_etapa")
                For Each btn In fx.ObtenerControles(Of Button)(gb_estados)
                    Dim bt_nuevo As New Button
                    bt_nuevo = CType(btn, Button)
                    ' AccessibleName holds the stage id set in crear_tlp_acciones. Buttons with a
                    ' different stage are left blank.
                    If bt_nuevo.AccessibleName = etapa_produccion Then
                        bt_nuevo.Text = f_etapa.ToString("dd-MM-yyyy")

                    End If
                Next
            End If

        Next

    End Sub

    ''' <summary>
    ''' Click handler registered on each spool button. The button's text yields the spool id, and
    ''' that spool's dates are painted on the stage buttons.
    ''' </summary>
    Private Sub cargar_fechas_desde_tramo(sender As Object, e As EventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim bt As New Button
        bt = CType(sender, Button)

        Dim id_tramo As Integer = fx.id_dato(bt.Text)
        datos_tramos_individuales_fechas(id_tramo)


    End Sub

    ''' <summary>
    ''' Moves the first selected spool to the position in the NumericUpDown of gb_cambiar_orden,
    ''' through the move procedure. It then rebuilds the schema for the isometric in tb_iso so the
    ''' new order shows.
    ''' </summary>
    Private Sub bt_cambiar_orden_Click(sender As Object, e As EventArgs) Handles bt_cambiar_orden.Click
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_tramos As New TableLayoutPanel

        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            If tlp.Tag = "BTT" Then
                tlp_tramos = tlp
                Exit For
            End If
        Next
        Dim id_tramo As Integer = -1
        For Each bt As Button In fx.ObtenerControles(Of Button)(tlp_tramos)
            Dim bt_objeto As New Button
            bt_objeto = CType(bt, Button)
            If bt_objeto.AccessibleDescription = 1 Then
                id_tramo = fx.id_dato(bt_objeto.Text)
                Exit For
            End If
        Next
        If id_tramo = -1 Then
            MsgBox("No ha seleccionado ningun tramo. Proceso cancelado.")
            Exit Sub
        End If

        Dim nud As New NumericUpDown
        Dim num_orden As Integer = -1
        ' The loop keeps overwriting nud, so when several NumericUpDowns exist the last one found
        ' supplies the position.
        For Each nud_new As NumericUpDown In fx.ObtenerControles(Of NumericUpDown)(gb_cambiar_orden)
            nud = nud_new
        Next
        num_orden = Integer.Parse(nud.Value)
        ' -1 is reached only when the control itself holds -1. With no NumericUpDown present, the
        ' new control's default value of 0 is used.
        If num_orden = -1 Then
            MsgBox("No ha indicado orden correcto. Proceso cancelado.")
            Exit Sub
        End If

        fx.ejecutar_insert("CALL cf_mover_tramo_wm(" & id_tramo & ", " & num_orden & ", " & _auth_id & ");")
        MsgBox("El proceso ha concluido correctamente.")

        Dim id_iso As Integer = -1
        Dim tb_iso As New TextBox
        For Each tb As TextBox In fx.ObtenerControles(Of TextBox)(gb_localizacion)
            If tb.Name = "tb_iso" Then
                tb_iso = tb
                id_iso = Integer.Parse(fx.id_dato(tb_iso.Text))
                Exit For
            End If
        Next

        'ELIMINO EL TLP DEL ESQUEMA Y LO CREO DE NUEVO
        Dim tlp_esquema As New TableLayoutPanel
        ' crear_tlp_esquema removes the previous schema panel before returning the new one.
        tlp_esquema = crear_tlp_esquema(id_iso)
        gb_esquema_tramo.Controls.Add(tlp_esquema)

    End Sub

    ''' <summary>
    ''' Handles both bt_asignar and bt_quitar. Every selected union in gb_uniones's "BTT" panel is
    ''' written to the unions table keyed on id_union. Assign sets the union's spool to the first
    ''' selected spool, and remove sends the text "Null" instead. In spool mode, circuits are then
    ''' propagated or cleared for those unions.
    ''' </summary>
    Private Sub bt_asignar_Click(sender As Object, e As EventArgs) Handles bt_quitar.Click, bt_asignar.Click
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)

        Dim bt As New Button

        bt = CType(sender, Button)

        Dim tlp_tramos As New TableLayoutPanel

        Dim id_tramo As Integer = -1

        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            If tlp.Tag = "BTT" Then
                tlp_tramos = tlp
                Exit For
            End If
        Next

        For Each bt_seleccionado As Button In fx.ObtenerControles(Of Button)(tlp_tramos)
            Dim bt_for As New Button
            bt_for = CType(bt_seleccionado, Button)
            If bt_for.AccessibleDescription = 1 Then
                id_tramo = fx.id_dato(bt_for.Text)
                Exit For
            End If
        Next

        If id_tramo = -1 Then
            MsgBox("No ha seleccionado ningun tramo. Proceso cancelado.")
            Exit Sub
        End If
        Dim tlp_uniones As New TableLayoutPanel
        Dim bt_selecciones As New List(Of String)

        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            If tlp.Tag = "BTT" Then
                tlp_uniones = tlp
                Exit For
            End If
        Next

        For Each bt_selec As Button In fx.ObtenerControles(Of Button)(tlp_uniones)
            Dim bt_for As New Button
            bt_for = CType(bt_selec, Button)
            If bt_for.AccessibleDescription = 1 Then
                bt_selecciones.Add(fx.id_dato(bt_for.Text))
            End If
        Next

        Dim lista_hash As New List(Of Hashtable)

        For Each seleccion As String In bt_selecciones
            Dim insert_dictionary As New Hashtable From {
                    {"id_union", seleccion},
                    {"id_tramo", IIf(bt.Name = "bt_quitar", "Null", id_tramo)},
                    {"e_crear", _auth_id},
                     {"f_crear", Now}
                    }
            lista_hash.Add(insert_dictionary)
        Next
        Dim resultado As Integer = 0

        If lista_hash.Count <> 0 Then
            resultado = fx.update_insert_select_multiple_tabla(lista_hash, "gstpr_wm_uniones", "id_union")
        End If

        ' The outcome message appears only when unions were selected. With no union selected, the
        ' handler ends silently.
        If lista_hash.Count <> 0 And resultado <> 0 Then
            MsgBox("El proceso se ha concluido correctamente.")
            ' Circuit propagation runs only after a successful write. Assigning makes the unions
            ' inherit the spool's circuit and recalculates the spool stages, and removing clears
            ' the circuit of the now spool-less unions.
            If CircuitoSpoolAsignacion.EsModoSpool(id_asunto_) Then
                If bt.Name = "bt_asignar" Then
                    CircuitoSpoolAsignacion.HeredarCircuitoAlCambiarTramo(bt_selecciones, id_tramo, _auth_id)
                    SpoolEtapasRecalc.RecalcularPorCambioSpool(bt_selecciones, Nothing, id_tramo, _auth_id)
                Else
                    CircuitoSpoolAsignacion.LimpiarCircuitoSinSpool(bt_selecciones, _auth_id, False)
                End If
            End If
        ElseIf lista_hash.Count <> 0 And resultado = 0 Then
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        End If
    End Sub

    ''' <summary>
    ''' Sets the selected spool's connection union, which is the union the schema shows next to it.
    ''' Only the first selected union is used. It is written to the spool's general-characteristics
    ''' row, keyed on id_datos_caracteristicas_tramo.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim bt_circuito As New Button
        bt_circuito = CType(sender, Button)

        Dim tlp_tramos As New TableLayoutPanel


        Dim id_tramo As Integer = -1

        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            If tlp.Tag = "BTT" Then
                tlp_tramos = tlp
                Exit For
            End If
        Next

        For Each bt_seleccionado As Button In fx.ObtenerControles(Of Button)(tlp_tramos)
            Dim bt_for As New Button
            bt_for = CType(bt_seleccionado, Button)
            If bt_for.AccessibleDescription = 1 Then
                id_tramo = fx.id_dato(bt_for.Text)
                Exit For
            End If
        Next

        If id_tramo = -1 Then
            MsgBox("No ha seleccionado ningun tramo. Proceso cancelado.")
            Exit Sub
        End If


        Dim tlp_uniones As New TableLayoutPanel
        Dim bt_selecciones As New List(Of String)

        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            If tlp.Tag = "BTT" Then
                tlp_uniones = tlp
                Exit For
            End If
        Next

        For Each bt_selec As Button In fx.ObtenerControles(Of Button)(tlp_uniones)
            Dim bt_for As New Button
            bt_for = CType(bt_selec, Button)
            If bt_for.AccessibleDescription = 1 Then
                bt_selecciones.Add(fx.id_dato(bt_for.Text))
                ' Unlike bt_asignar_Click, this loop stops at the first selected union, so at most
                ' one row is written.
                Exit For
            End If
        Next

        Dim lista_hash As New List(Of Hashtable)

        For Each seleccion As String In bt_selecciones
            ' The characteristics row id is looked up by spool id, so the write targets that
            ' spool's existing non-deleted row.
            Dim insert_dictionary As New Hashtable From {
                    {"id_datos_caracteristicas_tramo", fx.Consulta_string("SELECT id_datos_caracteristicas_tramo FROM gstpr_wm_datos_caracteristicas_tramo_generales WHERE f_eliminar IS NULL AND id_tramo = " & id_tramo, "id_datos_caracteristicas_tramo")},
                    {"id_union_conexion", seleccion},
                    {"id_tramo", id_tramo},
                    {"e_crear", _auth_id},
                     {"f_crear", Now}
                    }
            lista_hash.Add(insert_dictionary)
        Next
        Dim resultado As Integer = 0

        If lista_hash.Count <> 0 Then
            resultado = fx.update_insert_select_multiple_tabla(lista_hash, "gstpr_wm_datos_caracteristicas_tramo_generales", "id_datos_caracteristicas_tramo")
        End If

        If lista_hash.Count <> 0 And resultado <> 0 Then
            MsgBox("El proceso se ha concluido correctamente.")
        ElseIf lista_hash.Count <> 0 And resultado = 0 Then
            MsgBox("Se ha producido un error durante el proceso, revise los datos.")
        End If
    End Sub

    ''' <summary>
    ''' Circuit chosen in the picker. It stays -1 until SeleccionarCircuitoSpoolDesdePicker sets it,
    ''' and AsignarCircuitoSpoolTramoSeleccionado refuses values of 0 or below.
    ''' </summary>
    Private _idCircuitoSpoolSeleccionado As Integer = -1
    ''' <summary>
    ''' Ensures the assign and picker handlers are subscribed once, even if
    ''' ConfigurarPanelCircuitoSpool runs again.
    ''' </summary>
    Private _circuitoSpoolUiConfigurada As Boolean = False

    ''' <summary>
    ''' Outside spool mode, gb_revision is hidden. In spool mode its controls are reused:
    ''' bt_rev_actual becomes "Asignar", TextBox2 becomes a read-only display of the chosen circuit,
    ''' TextBox1 is hidden, and Button3 shows a puzzle image and opens the circuit picker.
    ''' </summary>
    Private Sub ConfigurarPanelCircuitoSpool()
        If Not CircuitoSpoolAsignacion.EsModoSpool(id_asunto_) Then
            gb_revision.Visible = False
            Exit Sub
        End If

        gb_revision.Visible = True
        gb_revision.Text = "Circuito spool"
        bt_rev_actual.Text = "Asignar"
        TextBox2.ReadOnly = True
        TextBox2.Text = ""
        TextBox1.Visible = False
        Button3.BackgroundImage = My.Resources.puzzle_piezas
        Button3.BackgroundImageLayout = ImageLayout.Zoom
        If Not _circuitoSpoolUiConfigurada Then
            AddHandler bt_rev_actual.Click, AddressOf AsignarCircuitoSpoolTramoSeleccionado
            AddHandler Button3.Click, AddressOf MostrarSelectorCircuitoSpool
            _circuitoSpoolUiConfigurada = True
        End If
    End Sub

    ''' <summary>
    ''' Replaces any open picker with a new list of the asunto's circuits, placed in row 1 across
    ''' four columns of tlp_revision. Clicking a circuit button goes to
    ''' SeleccionarCircuitoSpoolDesdePicker through the "Click" entry of the dictionary.
    ''' </summary>
    Private Sub MostrarSelectorCircuitoSpool(sender As Object, e As EventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cx As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        ' ToList takes a snapshot, so removing panels does not change the collection being
        ' enumerated.
        For Each old_tlp In tlp_revision.Controls.OfType(Of TableLayoutPanel)().ToList()
            If old_tlp.Name = "tlp_selector_circuito_spool" Then
                tlp_revision.Controls.Remove(old_tlp)
            End If
        Next
        ' The same circuit query builder is called with 0 for the list source and 1 for the search
        ' source.
        Dim consulta_sql As String = fx.texto_consulta_circuito(id_asunto_, 0)
        Dim consulta_buscar As String = fx.texto_consulta_circuito(id_asunto_, 1)
        Dim dic As New Dictionary(Of String, [Delegate]) From
    {
        {"Click", New EventHandler(AddressOf SeleccionarCircuitoSpoolDesdePicker)}
    }
        Dim tlp_circuitos As TableLayoutPanel = cx.generar_tlp_completo_sin_acciones_gpt(
            "1, 4", 30, 11, 1, consulta_sql, 5,
            "tlp_selector_circuito_spool", 25, 12, consulta_buscar, dic)
        tlp_revision.Controls.Add(tlp_circuitos, 0, 1)
        tlp_revision.SetColumnSpan(tlp_circuitos, 4)
        TextBox1.Visible = False
    End Sub

    ''' <summary>
    ''' Stores the clicked circuit's id, shows its text in TextBox2 and closes the picker. Senders
    ''' that are not buttons are ignored.
    ''' </summary>
    Private Sub SeleccionarCircuitoSpoolDesdePicker(sender As Object, e As EventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim bt As Button = TryCast(sender, Button)
        If bt Is Nothing Then Exit Sub
        ' Integer.Parse with the invariant culture throws when the button text does not yield
        ' digits, and the previous selection is then kept.
        _idCircuitoSpoolSeleccionado = Integer.Parse(fx.id_dato(bt.Text), Globalization.CultureInfo.InvariantCulture)
        TextBox2.Text = bt.Text
        For Each old_tlp In tlp_revision.Controls.OfType(Of TableLayoutPanel)().ToList()
            If old_tlp.Name = "tlp_selector_circuito_spool" Then
                tlp_revision.Controls.Remove(old_tlp)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Assigns the chosen circuit to the first selected spool. Unlike the other handlers, a missing
    ''' "BTT" panel is reported, because tlp_tramos starts as Nothing. Spool and circuit ids must
    ''' both be positive.
    ''' </summary>
    Private Sub AsignarCircuitoSpoolTramoSeleccionado(sender As Object, e As EventArgs)
        Dim fx As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_tramos As TableLayoutPanel = Nothing
        For Each tlp As TableLayoutPanel In fx.ObtenerControles(Of TableLayoutPanel)(gb_tramos)
            If tlp.Tag = "BTT" Then
                tlp_tramos = tlp
                Exit For
            End If
        Next
        If tlp_tramos Is Nothing Then
            MsgBox("No hay tramos cargados. Proceso cancelado.")
            Exit Sub
        End If
        Dim id_tramo As Integer = -1
        For Each bt As Button In fx.ObtenerControles(Of Button)(tlp_tramos)
            Dim bt_for As Button = CType(bt, Button)
            If bt_for.AccessibleDescription = 1 Then
                id_tramo = Integer.Parse(fx.id_dato(bt_for.Text), Globalization.CultureInfo.InvariantCulture)
                Exit For
            End If
        Next
        If id_tramo <= 0 Then
            MsgBox("Seleccione un spool/tramo. Proceso cancelado.")
            Exit Sub
        End If
        If _idCircuitoSpoolSeleccionado <= 0 Then
            MsgBox("Seleccione un circuito (icono puzzle). Proceso cancelado.")
            Exit Sub
        End If
        ' The success message appears only when AsignarCircuitoTramo returns True. On False, this
        ' handler shows nothing.
        If CircuitoSpoolAsignacion.AsignarCircuitoTramo(id_tramo, _idCircuitoSpoolSeleccionado, _auth_id, True) Then
            MsgBox("Circuito asignado al spool correctamente.")
        End If
    End Sub
End Class
