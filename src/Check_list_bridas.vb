' Runs the flanged-joint quality checklist screen. The user picks an isometric, then a spool; the
' form narrows the union buttons to the spool's circuit, finds or creates a dated checklist for it
' and writes "(id) name" into the id_check_list_bridas box. That box is the shared state most
' handlers read back, and its TextChanged rebuilds the DataGridView, whose check cells and headers
' write straight to the brida table. Toolbar buttons link or remove selected unions, save
' tightening data (optionally passing date and fitter to production and fabrication state), export
' to Excel and upload documents. Controls are built at run time and found again only by Name.
Imports System.IO
Imports System.Globalization


''' <summary>
''' Formulario de Control de Calidad - Uniones Bridadas (checklist).
''' Permite seleccionar isométrico y spool, crear o reutilizar checklists, añadir o quitar
''' uniones, editar sus datos de apriete (par, junta, dinamométrica, montador, notas),
''' marcar las verificaciones en el DataGridView, exportar a Excel y subir documentos.
''' </summary>
Partial Public Class Check_list_bridas
    ''' <summary>
    ''' Together with _asunto and _auth_id, this is handed to every Funciones and helper object the
    ''' form creates; _asunto also scopes the isometric and checklist queries, and _auth_id is
    ''' stored as the creating or deleting user in the inserts and soft deletes below.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    ''' <summary>
    ''' Filled in Load with the value returned by crear_directorio for the flanged-joint control
    ''' folder.
    ''' </summary>
    Public _ruta As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    ''' <summary>
    ''' Written into the rebuilt checklist box by cargar_chech_list before that box gets its change
    ''' handlers, and then cleared, so it never triggers a grid load by itself.
    ''' </summary>
    Public texto_remesa As String
    Public orden As Integer = 0
    Public repetir_produccion As Integer = -1

    ' Estado de los buscadores sincronizados (isométrico -> circuito del spool -> uniones).
    ' -1 = sin selección.
    Private id_isometrico_filtro As Integer = -1
    ''' <summary>
    ''' Both filters change only in On_isometrico_confirmado, which resets the circuit to -1, and
    ''' On_spool_confirmado; crear_tlp_uniones reads them to build its WHERE clause, so they must be
    ''' set before it is called.
    ''' </summary>
    Private id_circuito_filtro As Integer = -1

    ''' <summary>
    ''' When this is Nothing or empty at the time the data panel is built, it is filled from the
    ''' soldadores list of the employee helper.
    ''' </summary>
    Public todosEmpleados As List(Of String)
    ''' <summary>
    ''' Reassigned both by cargar_chech_list (checklist list) and by the data panel builder (junta
    ''' types); each autocomplete helper is constructed with whatever list this field holds at that
    ''' moment.
    ''' </summary>
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' Maps a TextBox to the action TextBox_EnterPressed runs when Enter is pressed in it; a box
    ''' without an entry does nothing there.
    ''' </summary>
    Private TextBoxEnterActions As New Dictionary(Of TextBox, Action)
    ' Tooltip que muestra la cadena asociada a un botón de empleados seleccionado.
    Private ReadOnly _toolTipEmpleados As New ToolTip()
    ' Mapeo columna check del DataGridView -> campo de BD.
    Private ReadOnly ColumnasCheckGrid As New Dictionary(Of String, String) From {
        {"verif_campo", "verif_campo"},
        {"Alineación", "alineacion"},
        {"Paralelismo", "paralelismo"},
        {"Est_Asiento_Junta", "est_asiento_junta"},
        {"Limp_lubr", "limp_lubr"},
        {"Superf_Contacto_Tuerca", "superf_contacto_tuerca"}
        }
    ' Booleano para evitar generar bucles al actualizar programáticamente el DGV.
    Private _cargandoGridCheckList As Boolean = False

    Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
    ''' <summary>
    ''' Wraps the given handler so it runs only on Enter; SuppressKeyPress stops the key from
    ''' reaching the box, so a single-line box does not beep and the key is not processed further.
    ''' The handler receives the box as sender and the KeyEventArgs as e.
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
    ''' Looks the box up in TextBoxEnterActions and runs its action; crear_tlp_uniones attaches this
    ''' as a second KeyDown handler next to the one from RegistrarTextBox, so both react to the same
    ''' Enter.
    ''' </summary>
    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True

            Dim tb = DirectCast(sender, TextBox)

            If TextBoxEnterActions.ContainsKey(tb) Then
                TextBoxEnterActions(tb).Invoke()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Builds the screen in a fixed order: isometric search first, then the toolbar, then the
    ''' checklist selector, then the edit panel. cargar_chech_list locates tlp_check_list_bridas by
    ''' searching the form, so the toolbar must already be in gb_acciones_check_list when it runs.
    ''' </summary>
    Private Sub Check_list_bridas_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim ensayos = New Ensayos(_asunto, _auth_id, _id_cliente)

        Me.WindowState = FormWindowState.Maximized
        Me.Text = "Check List Uniones Bridadas"

        ' The path passed already ends in a backslash and crear_directorio appends one more before
        ' returning it.
        _ruta = crear_directorio("C:\Solvirel_dodom\Control_Calidad\Uniones_bridadas\")

        Configurar_buscador_isometricos()


        Dim tlp_check_list_bridas_acciones As New TableLayoutPanel
        ' The toolbar holds the action buttons in columns 4 to 13 and the date picker in column 3;
        ' columns 0 to 2 are left for the checklist selector that cargar_chech_list inserts next.
        tlp_check_list_bridas_acciones = crear_tlp_check_list_bridas()
        gb_acciones_check_list.Controls.Add(tlp_check_list_bridas_acciones)

        ' Crear el selector de check list
        cargar_chech_list()

        ' The edit panel holds par, junta, dinamométrica, employee and notes controls; the save
        ' and production handlers find them again by Name anywhere on the form.
        Dim tlp_datos_check_list_bridas As New TableLayoutPanel
        tlp_datos_check_list_bridas = crear_tlp_datos_check_list_bridas()
        gb_datos_bridas.Controls.Add(tlp_datos_check_list_bridas)

    End Sub
    ''' <summary>
    ''' Creates the folder only when missing and returns the input with a backslash appended.
    ''' </summary>
    Private Function crear_directorio(ruta As String) As String
        If Not System.IO.Directory.Exists(ruta) Then
            Dim di As System.IO.DirectoryInfo
            di = System.IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"
    End Function

#Region "Seleccion Isometrico, Spool y generacion automatica de checklist"

    ''' <summary>
    ''' Rebuilds the isometric search inside gb_isometricos from scratch, so repeated calls leave a
    ''' single search and a single set of handlers. Only the box named "tb_iso" gets the Enter
    ''' handler.
    ''' </summary>
    Private Sub Configurar_buscador_isometricos()
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        gb_isometricos.Controls.Clear()

        ' Buscador de isométricos: solo los que tienen uniones bridadas.
        Dim tlp_buscador_isometricos As New TableLayoutPanel
        ' The query returns id and cod columns; the search box text then takes a "(id) cod" shape
        ' that Obtener_id_isometrico_buscador parses back.
        tlp_buscador_isometricos = funciones.cargar_tlp_buscador_lista(SqlIsometricosBridadasBuscador(), "tb_iso")
        gb_isometricos.Controls.Add(tlp_buscador_isometricos)

        ' Confirmar seleccion de isometrico -> filtra el desplegable de spools del gb_spools.
        Dim tb_iso As TextBox
        For Each ctrl As TextBox In funciones.ObtenerControles(Of TextBox)(gb_isometricos)
            If ctrl.Name = "tb_iso" Then
                tb_iso = ctrl
                RegistrarTextBox(tb_iso, AddressOf On_isometrico_confirmado)
                Exit For
            End If
        Next
        ' Al abandonar la lista de sugerencias se confirma también el isométrico,
        ' sin necesidad de pulsar Enter en el TextBox.
        For Each ctrl As ListBox In funciones.ObtenerControles(Of ListBox)(gb_isometricos)
            ' Leaving the suggestion list and pressing Enter can both fire for one choice;
            ' On_isometrico_confirmado returns early when the id has not changed, so the second
            ' call does no work.
            AddHandler ctrl.Leave, AddressOf On_isometrico_confirmado
        Next
    End Sub

    ''' <summary>Consulta de isometricos del asunto que tienen uniones bridadas.</summary>
    Private Function SqlIsometricosBridadasBuscador() As String
        ' DISTINCT is needed because the joins produce one row per live flanged union, so an
        ' isometric with five such unions would otherwise appear five times. Only isometrics of
        ' the current _asunto with at least one non-deleted union and bridada row are listed.
        Return "SELECT DISTINCT i.id_isometrico AS id, i.cod_isometrico AS cod " &
               "FROM gstpr_wm_isometricos i " &
               "INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = i.id_isometrico AND u.f_eliminar IS NULL " &
               "INNER JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales b ON b.id_union = u.id_union AND b.f_eliminar IS NULL " &
               "WHERE i.f_eliminar IS NULL AND i.id_asunto = " & _asunto.ToString(CultureInfo.InvariantCulture) & " ORDER BY cod;"
    End Function

    ''' <summary>Resuelve el id del isometrico que haya confirmado el buscador.</summary>
    Private Function Obtener_id_isometrico_buscador() As Integer
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        For Each ctrl As TextBox In funciones.ObtenerControles(Of TextBox)(gb_isometricos)
            ' A text without ")" is still being typed and not yet a confirmed suggestion, so it
            ' yields -1; the same applies when the extracted id is not numeric.
            If ctrl.Name = "tb_iso" AndAlso ctrl.Text.Trim().Length > 0 AndAlso ctrl.Text.Contains(")") Then
                Dim id As String = funciones.id_dato(ctrl.Text)
                If IsNumeric(id) Then Return Convert.ToInt32(id, CultureInfo.InvariantCulture)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Al confirmar un isometrico distinto del actual, se reinicia el circuito, se recargan
    ''' las uniones del isometrico y se crea el buscador de spools limitado a ese isometrico.
    ''' </summary>
    Private Sub On_isometrico_confirmado(sender As Object, e As EventArgs)
        ' Compares against the stored filter, so reconfirming the same isometric keeps the current
        ' spool search, circuit and union buttons untouched.
        Dim idNuevo = Obtener_id_isometrico_buscador()
        If idNuevo = id_isometrico_filtro Then Return
        id_isometrico_filtro = idNuevo
        ' A new isometric invalidates any circuit chosen from the previous one, so the circuit
        ' filter is cleared before the unions are rebuilt.
        id_circuito_filtro = -1

        ' With no valid isometric the union panel, its title and the spool search are all cleared,
        ' leaving nothing selectable until an isometric is confirmed again.
        If id_isometrico_filtro <= 0 Then
            Limpiar_tlp_en_gb(gb_uniones)
            gb_uniones.Text = "Seleccionar Uniones"
            gb_spools.Controls.Clear()
            Return
        End If

        ' Solo se mostraran los spools del isometrico seleccionado.
        crear_tlp_uniones()
        ' The union buttons are rebuilt first with only the isometric filter, then the spool
        ' search is created for that isometric.
        Configurar_buscador_spools(id_isometrico_filtro)
    End Sub

    ''' <summary>
    ''' Crea el buscador de spools limitado al isometrico seleccionado (consulta de texto_consulta_tramo).
    ''' </summary>
    Private Sub Configurar_buscador_spools(idIsometrico As Integer)
        ' Replaces any earlier spool search, so spools listed always belong to the isometric
        ' passed in.
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        gb_spools.Controls.Clear()

        Dim consulta_col = funciones.texto_consulta_tramo(idIsometrico)
        Dim tlp_buscador_spools As New TableLayoutPanel
        tlp_buscador_spools = funciones.cargar_tlp_buscador_lista(consulta_col, "tb_spool")
        gb_spools.Controls.Add(tlp_buscador_spools)

        ' Confirmar seleccion -> crea/reutiliza el checklist del circuito del spool.
        Dim tb_spool As TextBox
        ' Only the "tb_spool" box gets the Enter handler; suggestion-list Leave events below reach
        ' the same handler.
        For Each ctrl As TextBox In funciones.ObtenerControles(Of TextBox)(gb_spools)
            If ctrl.Name = "tb_spool" Then
                tb_spool = ctrl
                RegistrarTextBox(tb_spool, AddressOf On_spool_confirmado)
                Exit For
            End If
        Next
        ' Al abandonar la lista de sugerencias se confirma también el spool,
        ' sin necesidad de pulsar Enter.
        For Each ctrl As ListBox In funciones.ObtenerControles(Of ListBox)(gb_spools)
            AddHandler ctrl.Leave, AddressOf On_spool_confirmado
        Next
    End Sub

    ''' <summary>
    ''' Mirrors Obtener_id_isometrico_buscador for the spool box: -1 unless the text contains ")"
    ''' and yields a numeric id.
    ''' </summary>
    Private Function Obtener_id_tramo_buscador() As Integer
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        For Each ctrl As TextBox In funciones.ObtenerControles(Of TextBox)(gb_spools)
            If ctrl.Name = "tb_spool" AndAlso ctrl.Text.Trim().Length > 0 AndAlso ctrl.Text.Contains(")") Then
                Dim id As String = funciones.id_dato(ctrl.Text)
                If IsNumeric(id) Then Return Convert.ToInt32(id, CultureInfo.InvariantCulture)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Al seleccionar un spool con circuito, reemplaza el tlp_uniones por las uniones del
    ''' circuito del spool y selecciona o crea el checklist "Check_list_" + cod_circuito + "_" + fecha.
    ''' </summary>
    Private Sub On_spool_confirmado(sender As Object, e As EventArgs)
        ' A spool can only be confirmed after an isometric, because the union filter and checklist
        ' both hang off the isometric filter.
        If id_isometrico_filtro <= 0 Then Return

        Dim id_tramo = Obtener_id_tramo_buscador()
        If id_tramo <= 0 Then Return

        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        ' The LEFT JOIN keeps the tramo row even when its circuit is missing or deleted, in which
        ' case cod_circuito comes back as an empty string through IFNULL.
        Dim tramo As DataTable = funciones.Consulta_datatable(
            "SELECT t.id_circuito, IFNULL(c.cod_circuito, '') AS cod_circuito " &
            "FROM gstpr_wm_tramos t LEFT JOIN gstpr_wm_circuitos c ON c.id_circuito = t.id_circuito AND c.f_eliminar IS NULL " &
            "WHERE t.id_tramo = " & id_tramo.ToString(CultureInfo.InvariantCulture))
        Dim id_circuito As Integer = -1
        Dim cod_circuito As String = ""
        ' A NULL id_circuito leaves both values at their defaults, which the next check treats as
        ' "no circuit".
        If tramo IsNot Nothing AndAlso tramo.Rows.Count > 0 AndAlso Not IsDBNull(tramo.Rows(0)("id_circuito")) Then
            id_circuito = Convert.ToInt32(tramo.Rows(0)("id_circuito"), CultureInfo.InvariantCulture)
            cod_circuito = Convert.ToString(tramo.Rows(0)("cod_circuito"), CultureInfo.InvariantCulture).Trim()
        End If

        ' Both an id and a non-empty code are required, because the code becomes part of the
        ' checklist name; missing either falls back to all flanged unions of the isometric without
        ' touching checklists.
        If id_circuito <= 0 OrElse cod_circuito = "" Then
            ' Sin circuito se muestran todas las uniones bridadas del isometrico y no se crea nada.
            id_circuito_filtro = -1
            crear_tlp_uniones()
            MsgBox("El spool seleccionado no tiene circuito asignado: se muestran todas las uniones bridadas del isométrico y no se crea checklist automático.")
            Return
        End If

        ' Choosing another spool of the same circuit changes nothing, so the existing checklist
        ' and union list are not rebuilt or duplicated.
        If id_circuito <> id_circuito_filtro Then
            id_circuito_filtro = id_circuito
            crear_tlp_uniones()
            SeleccionarOCrearChecklistCircuito(cod_circuito)
        End If
    End Sub

    ''' <summary>
    ''' Selecciona o crea el checklist del circuito del spool y lo muestra en el cuadro
    ''' id_check_list_bridas. El nombre es "Check_list_" + cod_circuito + "_" + fecha (yyyyMMdd);
    ''' si ya existe uno con ese nombre en el asunto, se reutiliza.
    ''' </summary>
    Private Sub SeleccionarOCrearChecklistCircuito(codCircuito As String)
        ' Builds the name from the circuit code and the picker date; for example circuit "C1"
        ' gives "Check_list_C1_" followed by the eight-digit yyyyMMdd date.
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        ' La fecha del checklist se recupera del campo de fecha (dtp_check_list) del formulario.
        Dim fecha_check_list As Date = ObtenerFechaCheckList(funciones)
        ' ObtenerFechaCheckList returns Date.MinValue when the picker is not found; today is used
        ' instead so the name always carries a real date.
        If fecha_check_list = Date.MinValue Then fecha_check_list = Date.Today
        Dim nombre_checklist As String = "Check_list_" & codCircuito & "_" & fecha_check_list.ToString("yyyyMMdd", CultureInfo.InvariantCulture)

        ' Buscar un checklist con el mismo nombre; si existe se reutiliza.
        Dim id_cl As Integer = -1
        ' When no row is found the string is empty and Integer.TryParse sets id_cl to 0, which the
        ' next check treats as "create one". Quotes in the name are doubled for the SQL literal.
        Integer.TryParse(If(funciones.Consulta_string(
            "SELECT id_check_list_bridas FROM DodoM_chkl_check_list_bridas WHERE f_eliminar IS NULL AND id_asunto = " & _asunto.ToString(CultureInfo.InvariantCulture) &
            " AND cod_check_list_bridas = '" & nombre_checklist.Replace("'", "''") & "' LIMIT 1", "id_check_list_bridas"), "").Trim(), id_cl)

        If id_cl <= 0 Then
            Dim tabla As New DataTable
            tabla.Columns.Add("cod_check_list_bridas")
            tabla.Columns.Add("f_chkl")
            tabla.Columns.Add("id_asunto")
            tabla.Columns.Add("e_crear")
            tabla.Columns.Add("f_crear")
            ' Values go in the same order as the five columns above; f_chkl is written as
            ' yyyy-MM-dd text and the insert result is used as the new id.
            tabla.Rows.Add(nombre_checklist, fecha_check_list.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), _asunto, _auth_id, Now)
            id_cl = funciones.insert_tabla(tabla, "DodoM_chkl_check_list_bridas")
            ' Reloads the selector so the new checklist appears in its suggestion list; this also
            ' recreates the id_check_list_bridas box, which is why the text is written afterwards.
            cargar_chech_list()
        End If

        ' Mostrar el checklist resuelto en el cuadro de texto ("(<id>) <cod>").
        If id_cl > 0 Then
            For Each tb As TextBox In funciones.ObtenerControles(Of TextBox)(Me)
                If tb.Name = "id_check_list_bridas" Then
                    ' Writing "(id) name" fires the box's TextChanged handlers, which load the
                    ' checklist into the grid through actualizar_datos_check_list_bridas.
                    tb.Text = "(" & id_cl.ToString(CultureInfo.InvariantCulture) & ") " & nombre_checklist
                    Exit For
                End If
            Next
        End If
    End Sub

#End Region

#Region "Tabla uniones bridadas"
    ''' <summary>
    ''' Removes every TableLayoutPanel ObtenerControles returns for the groupbox, leaving its other
    ''' controls in place.
    ''' </summary>
    Private Sub Limpiar_tlp_en_gb(gb As GroupBox)
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            gb.Controls.Remove(ctrl)
        Next
    End Sub
    ''' <summary>
    ''' Replaces the union button table in gb_uniones according to id_isometrico_filtro and
    ''' id_circuito_filtro; with no isometric the panel is left empty.
    ''' </summary>
    Public Sub crear_tlp_uniones()
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim consulta_union As String
        Dim consulta_col As String
        ' Limpiar el GB de uniones bridadas existentes
        Dim tlp_uniones As New TableLayoutPanel
        ' Only the first table found is removed; the new one is added at the end, so the groupbox
        ' keeps a single union table across calls.
        For Each ctrl As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            tlp_uniones = ctrl
            gb_uniones.Controls.Remove(tlp_uniones)
            Exit For
        Next


        Dim id_iso_seleccionada As Integer = id_isometrico_filtro

        ' Sin isometrico seleccionado el gb_uniones queda vacio; con circuito se limita a sus uniones.
        If id_iso_seleccionada > 0 Then
            ' Example: isometric 42 and circuit 7 give " u.id_isometrico = 42 AND u.id_circuito =
            ' 7"; without a circuit only the isometric part is used.
            Dim where_union As String = " u.id_isometrico = " & id_iso_seleccionada.ToString(CultureInfo.InvariantCulture)
            Dim cod_isometrico As String = funciones.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_iso_seleccionada, "cod_isometrico")

            If id_circuito_filtro > 0 Then
                where_union += " AND u.id_circuito = " & id_circuito_filtro.ToString(CultureInfo.InvariantCulture)
                gb_uniones.Text = "Uniones bridadas de " & cod_isometrico & " (circuito del spool)"
            Else
                gb_uniones.Text = "Uniones del isométrico " & cod_isometrico
            End If

            ' The same schema join with alias "car" is passed to both texto_consulta_union calls,
            ' with 0 for the button query and 1 for the column query.
            Dim schema_sql As String = BridasParAprieteConsultas.SqlJoinFiltroTipoUnionBridadaGenerales("car")

            Dim tlp_informe_uniones As New TableLayoutPanel
            consulta_union = funciones.texto_consulta_union(schema_sql, "", where_union, 0)
            consulta_col = funciones.texto_consulta_union(schema_sql, "", where_union, 1)

            Dim dic_funciones_cuadros As New Dictionary(Of String, [Delegate])
            ' The resulting table is named "tlp_uniones"; ObtenerIdsUnionesSeleccionadasCheckList
            ' and subir_uniones_a_check_list_bridas locate it by that name to read the selected
            ' buttons.
            tlp_informe_uniones = funciones_tlp.generar_tlp_completo_sin_acciones_gpt("1,4", 35, 11, 1, consulta_union, 4, "tlp_uniones", 40, 16, consulta_col, dic_funciones_cuadros)
            Dim tb_union As New TextBox
            tb_union = funciones.buscar_tb_en_tlp(tlp_informe_uniones)
            ' The search box carries the column query in AccessibleName and the delegate
            ' dictionary in Tag, and is passed as sender to filtrar_botones2 when Enter is
            ' pressed.
            tb_union.AccessibleName = consulta_col
            tb_union.Tag = dic_funciones_cuadros
            RegistrarTextBox(tb_union, AddressOf funciones_tlp.filtrar_botones2)
            AddHandler tb_union.KeyDown, AddressOf TextBox_EnterPressed
            gb_uniones.Controls.Add(tlp_informe_uniones)
        End If
    End Sub
    ''' <summary>
    ''' Builds the toolbar as one row of fifteen equal-width cells; the button factory, images and
    ''' tooltips are set per button and each button is placed in a fixed column.
    ''' </summary>
    Public Function crear_tlp_check_list_bridas() As TableLayoutPanel
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        Dim cuadro_herramienta As Button
        Dim color As String
        tlp.Location = New System.Drawing.Point(1, 1)
        tlp.Name = "tlp_check_list_bridas"
        tlp.ColumnCount = 15
        tlp.RowCount = 1
        tlp.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        tlp.AutoSize = True
        tlp.Tag = 0

        ' Ajustar las columnas y filas
        For x As Integer = 0 To tlp.ColumnCount - 1
            ' Percent sizes are relative to each other, so fifteen columns of 1/15 each simply
            ' divide the width evenly.
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp.ColumnCount))
        Next
        For y As Integer = 0 To tlp.RowCount - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, tlp.RowCount))
        Next
        tlp.Dock = DockStyle.Fill

        cuadro_herramienta = New Button
        ' Each button comes from crear_cuadro_herramienta with a Name that other code may look up;
        ' the image is loaded by resource name.
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_check_list", "", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "mas1"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        ' nuevo_check_list takes the sender as Button, which matches since only buttons are wired
        ' to it.
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf nuevo_check_list
        Dim trt_check_list As New ToolTip()
        trt_check_list.SetToolTip(cuadro_herramienta, "crear un check_list")
        tlp.Controls.Add(cuadro_herramienta, 4, 0)


        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_check_list_eliminar", "", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "menos1"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf eliminar_check_list
        trt_check_list.SetToolTip(cuadro_herramienta, "eliminar un check_list")
        tlp.Controls.Add(cuadro_herramienta, 5, 0)

        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_check_list_actualizar", "", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "actualizar1"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        trt_check_list.SetToolTip(cuadro_herramienta, "actualizar datos check_list")
        tlp.Controls.Add(cuadro_herramienta, 6, 0)

        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_check_list_excel", "", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "excel"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf crear_excel_check_list
        trt_check_list.SetToolTip(cuadro_herramienta, "crear documento en formato excel")
        tlp.Controls.Add(cuadro_herramienta, 7, 0)

        ' The same 66 is given to the document manager used by the viewer button and to the
        ' factory of the pdf and viewer buttons; subir_documento_check_list builds its own manager
        ' from the clicked button's Tag.
        Dim id_tabla_upload As Integer = 66

        Dim gestor_documental = New GestorDocumental(_asunto, _auth_id, _id_cliente, id_tabla_upload)

        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_check_list_pdf", "", id_tabla_upload, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "logo_pdf"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf subir_documento_check_list
        trt_check_list.SetToolTip(cuadro_herramienta, "crear documento en formato pdf y subirlo al servidor")
        tlp.Controls.Add(cuadro_herramienta, 8, 0)

        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_check_list_visor", "", id_tabla_upload, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "ojo"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        ' The viewer click goes directly to the document manager instance created above.
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf gestor_documental.ver_documento
        trt_check_list.SetToolTip(cuadro_herramienta, "ver documento")
        tlp.Controls.Add(cuadro_herramienta, 9, 0)

        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_enviar_email", "", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "email"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        trt_check_list.SetToolTip(cuadro_herramienta, "generar excel y enviar por email")
        tlp.Controls.Add(cuadro_herramienta, 10, 0)

        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_anadir_union", "", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "boton_down"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        ' Handlers run in the order they are added, so the unions are linked before the grid is
        ' reloaded.
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf subir_uniones_a_check_list_bridas
        ' Tras vincular las uniones se refresca el DataGridView del check list.
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf actualizar_datos_check_list_bridas
        trt_check_list.SetToolTip(cuadro_herramienta, "añade las uniones seleccionadas al check_list")
        tlp.Controls.Add(cuadro_herramienta, 11, 0)

        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_quitar_union", "", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        color = "boton_up"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(color)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        trt_check_list.SetToolTip(cuadro_herramienta, "quita las uniones seleccionadas del check_list (baja en BD)")
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf quitar_uniones_check_list_bridas
        tlp.Controls.Add(cuadro_herramienta, 12, 0)

        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_editar_fila", "Editar" & vbCrLf & "fila", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf editar_fila_seleccionada_check_list
        trt_check_list.SetToolTip(cuadro_herramienta, "editar la fila seleccionada del check_list (par, junta, dinamométrica, medidas, notas)")
        tlp.Controls.Add(cuadro_herramienta, 13, 0)

        ' TLP Fecha
        Dim tlp_seleccionar_fecha = New TableLayoutPanel
        ' The date column is a two-row table: a fixed 30-pixel label row and the picker below it
        ' taking the rest.
        tlp_seleccionar_fecha = funciones.crear_tlp(1, 2, "tlp_seleccionar_fecha", 0)
        ' Ajustar las filas
        tlp_seleccionar_fecha.RowStyles.Clear()
        For y As Integer = 0 To tlp_seleccionar_fecha.RowCount - 1
            If y = 0 Then
                tlp_seleccionar_fecha.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp_seleccionar_fecha.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            End If
        Next
        Dim lb_fecha = New Label
        lb_fecha = funciones.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tlp_seleccionar_fecha.Controls.Add(lb_fecha, 0, 0)
        Dim dtp_check_list = New DateTimePicker
        ' The picker is named "dtp_check_list"; ObtenerFechaCheckList, nuevo_check_list and the
        ' circuit checklist name all read its date through that name.
        dtp_check_list = funciones.crear_cuadro_herramienta(3, "dtp_check_list", "", 1, 1)
        tlp_seleccionar_fecha.Controls.Add(dtp_check_list, 0, 1)

        tlp.Controls.Add(tlp_seleccionar_fecha, 3, 0)

        Return tlp
    End Function

#End Region
#Region "Tabla edicion datos Uniones bridadas"
    ''' <summary>
    ''' Builds the 5x5 edit panel: par in (0,0), junta types in (0,1-2), dinamométrica in (0,3-4),
    ''' notes across columns 1-4 of rows 0-1, the production checkbox in row 2, employees in columns
    ''' 1-2 of rows 3-4 and the save button in column 4 of rows 3-4.
    ''' </summary>
    Public Function crear_tlp_datos_check_list_bridas() As TableLayoutPanel
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        Dim cuadro_herramienta As Button
        Dim nombre_imagen As String
        tlp.Location = New System.Drawing.Point(1, 1)
        tlp.Name = "tlp_datos_check_list_bridas"
        tlp.ColumnCount = 5
        tlp.RowCount = 5
        tlp.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        tlp.AutoSize = True
        tlp.Tag = 0

        ' Ajustar las columnas y filas
        For x As Integer = 0 To tlp.ColumnCount - 1
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp.ColumnCount))
        Next
        For y As Integer = 0 To tlp.RowCount - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, tlp.RowCount))
        Next
        tlp.Dock = DockStyle.Fill

        ' Boton guardar
        cuadro_herramienta = New Button
        cuadro_herramienta = funciones.crear_cuadro_herramienta(5, "bt_guardar", "", 0, 1)
        cuadro_herramienta.Dock = DockStyle.Fill
        nombre_imagen = "checkverde"
        cuadro_herramienta.BackgroundImage = My.Resources.ResourceManager.GetObject(nombre_imagen)
        cuadro_herramienta.BackgroundImageLayout = ImageLayout.Zoom
        cuadro_herramienta.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler DirectCast(cuadro_herramienta, Button).Click, AddressOf guardar_datos_uniones_check_list_bridas
        Dim toolTip_guardar As New ToolTip()
        toolTip_guardar.SetToolTip(cuadro_herramienta, "guardar datos de las uniones seleccionadas")
        ' Spanning two rows makes the save button as tall as the employee and dinamométrica blocks
        ' beside it.
        tlp.Controls.Add(cuadro_herramienta, 4, 3)
        tlp.SetRowSpan(cuadro_herramienta, 2)

        ' === NOTAS (col 1, row 0-1) ===
        Dim tlp_notas = New TableLayoutPanel
        ' The notes label takes a quarter of the height and the multiline box the other three
        ' quarters.
        tlp_notas = funciones.crear_tlp(1, 2, "tlp_notas", 0)
        tlp_notas.RowStyles.Clear()
        For y As Integer = 0 To tlp_notas.RowCount - 1
            If y = 0 Then
                tlp_notas.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))
            Else
                tlp_notas.RowStyles.Add(New RowStyle(SizeType.Percent, 0.75))
            End If
        Next
        tlp_notas.Dock = DockStyle.Fill

        Dim lb_notas As New Label
        lb_notas = funciones.crear_cuadro_herramienta(4, "lb_notas", "Notas", 0, 1)
        lb_notas.TextAlign = ContentAlignment.MiddleLeft
        tlp_notas.Controls.Add(lb_notas, 0, 0)

        Dim tb_notas As New TextBox
        tb_notas = funciones.crear_cuadro_herramienta(2, "tb_notas", "", 1, 1)
        tb_notas.Multiline = True
        tb_notas.Dock = DockStyle.Fill
        tlp_notas.Controls.Add(tb_notas, 0, 1)

        tlp.Controls.Add(tlp_notas, 1, 0)
        tlp.SetRowSpan(tlp_notas, 2)
        tlp.SetColumnSpan(tlp_notas, 4)

        ' === CHECKBOX "Pasar producción" ===
        ' Si está marcado, al guardar se vuelcan también fecha de apriete y montador a producción.
        Dim chk_pasar_produccion As New CheckBox
        chk_pasar_produccion.Name = "chk_pasar_produccion"
        chk_pasar_produccion.Text = "Pasar producción"
        chk_pasar_produccion.AutoSize = True
        chk_pasar_produccion.Dock = DockStyle.Fill
        ' Read through ObtenerFlagPasarProduccion when saving; if it cannot be found the flag
        ' counts as unchecked.
        tlp.Controls.Add(chk_pasar_produccion, 1, 2)
        tlp.SetColumnSpan(chk_pasar_produccion, 4)

        ' Par de apriete (col 0, row 0) - TextBox de solo lectura; doble clic para introducir
        ' un par manual que al guardar se aplica a todas las uniones seleccionadas.
        Dim tlp_par_de_apriete_hojas As New GroupBox
        tlp_par_de_apriete_hojas = funciones.crear_groupbox_generico("gb_par_apriete", "Par de Apriete (N·m)", "0")

        Dim p_tb_par_de_apriete As TextBox
        p_tb_par_de_apriete = New TextBox
        ' Starts read-only with the control colour; LeerCamposDatosBridasCheckList reads it, and
        ' only a parsable number becomes a manual par that overrides every selected union's stored
        ' par.
        p_tb_par_de_apriete = funciones.crear_cuadro_herramienta(2, "tb_par_de_apriete", "", 0, 1)
        p_tb_par_de_apriete.ReadOnly = True
        p_tb_par_de_apriete.BackColor = SystemColors.Control
        Dim toolTip_apriete As New ToolTip()
        toolTip_apriete.SetToolTip(p_tb_par_de_apriete, "Par automático del catálogo (par_100). Doble clic para editar un par manual (se aplicará a todas las uniones seleccionadas al guardar).")
        ' Double click is the only way to make the par box editable; it stays editable afterwards,
        ' since nothing here sets it back to read-only.
        AddHandler p_tb_par_de_apriete.DoubleClick, Sub(ss, ee)
                                                        p_tb_par_de_apriete.ReadOnly = False
                                                        p_tb_par_de_apriete.BackColor = Color.White
                                                        p_tb_par_de_apriete.Focus()
                                                    End Sub
        tlp_par_de_apriete_hojas.Controls.Add(p_tb_par_de_apriete)
        tlp.Controls.Add(tlp_par_de_apriete_hojas, 0, 0)

        ' Tipos de junta (col 0, row 1-2) - buscador con autocompletado.
        Dim tlp_datos_tipos_junta_hojas As New GroupBox
        tlp_datos_tipos_junta_hojas = funciones.crear_groupbox_generico("gb_tipo_junta", "Tipos de Junta", "0")
        Dim tlp_tipo_junta As New TableLayoutPanel
        tlp_tipo_junta = funciones.crear_tlp(1, 2, "tlp_tipo_junta", 0)
        tlp_tipo_junta.Dock = DockStyle.Fill
        ' Fila del TextBox lo más pequeña posible para que la lista de sugerencias tenga espacio.
        tlp_tipo_junta.RowStyles.Clear()
        For fila_tj As Integer = 0 To tlp_tipo_junta.RowCount - 1
            If fila_tj = 0 Then
                ' The 15-pixel first row keeps the text box compact so the hidden suggestion list
                ' below gets the remaining height.
                tlp_tipo_junta.RowStyles.Add(New RowStyle(SizeType.Absolute, 15))
            Else
                tlp_tipo_junta.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            End If
        Next

        Dim tb_tipo_junta = New TextBox
        Dim lbx_tipo_junta = New ListBox
        ' Named "id_tipo_junta"; the save code extracts the id from its "(id) cod" text and treats
        ' anything without ")" as no junta selected.
        tb_tipo_junta = funciones.crear_cuadro_herramienta(2, "id_tipo_junta", "", 0, 1)
        tb_tipo_junta.Font = New Font("arial", 10, FontStyle.Bold)
        tlp_tipo_junta.Controls.Add(tb_tipo_junta, 0, 0)
        lbx_tipo_junta.Name = "lbx_tipo_junta"
        lbx_tipo_junta.Dock = DockStyle.Fill
        lbx_tipo_junta.Visible = False
        tlp_tipo_junta.Controls.Add(lbx_tipo_junta, 0, 1)
        tlp_datos_tipos_junta_hojas.Controls.Add(tlp_tipo_junta)
        tlp.Controls.Add(tlp_datos_tipos_junta_hojas, 0, 1)
        tlp.SetRowSpan(tlp_datos_tipos_junta_hojas, 2)
        ' The query returns id and cod columns, the same shape used by the other autocomplete
        ' lists.
        Dim consulta_tipo_junta As String = "SELECT id_tipo_junta as id, tipo_junta as cod FROM gstpr_wm_bridas_tipos_juntas "
        todos_datos = funciones.consulta_lista_string(consulta_tipo_junta)
        Dim autocomplete_tipo_junta As New Empleado(_asunto, todos_datos, Now)
        AddHandler tb_tipo_junta.TextChanged, AddressOf autocomplete_tipo_junta.tb_TextChanged
        AddHandler tb_tipo_junta.Click, AddressOf autocomplete_tipo_junta.input_Click
        AddHandler lbx_tipo_junta.KeyUp, AddressOf autocomplete_tipo_junta.lista_autocomplete_KeyUp

        ' Fila empleados (col 1-2, row 3-4)

        Dim gesttionar_empleados_tlp = funciones.crear_groupbox_generico("gb_empleados", "Empleados", "0")
        Dim tlp_empleados As New TableLayoutPanel
        ' Named "tlp_empleados" inside "gb_empleados"; ObtenerCodMontadorSeleccionado finds the
        ' fitter by those names.
        tlp_empleados = funciones.crear_tlp(1, 2, "tlp_empleados", 1)
        tlp_empleados.Dock = DockStyle.Fill
        Dim empleado_selec = New Empleado(_auth_id, todosEmpleados, Now.ToShortDateString)
        If todosEmpleados Is Nothing OrElse todosEmpleados.Count = 0 Then
            todosEmpleados = empleado_selec.getSoldadores()
        End If
        Dim tb_empleados As TextBox
        Dim lbx_empleados As ListBox
        tb_empleados = funciones.crear_cuadro_herramienta(2, "tb_empleado", "", "", 1)
        lbx_empleados = funciones.crear_cuadro_herramienta(9, "lbx_empleado", "", "", 1)
        lbx_empleados.Visible = False
        tb_empleados.Dock = DockStyle.Fill
        lbx_empleados.Dock = DockStyle.Fill

        ' Asignar eventos a los TextBox y ListBox
        AddHandler tb_empleados.TextChanged, AddressOf empleado_selec.tb_TextChanged
        AddHandler tb_empleados.Click, AddressOf empleado_selec.input_Click
        ' Al ganar foco salta la lista de soldadores.
        AddHandler tb_empleados.GotFocus, AddressOf empleado_selec.input_Click
        AddHandler lbx_empleados.KeyUp, AddressOf empleado_selec.lista_autocomplete_KeyUp

        tlp_empleados.Controls.Add(tb_empleados, 0, 0)
        tlp_empleados.Controls.Add(lbx_empleados, 0, 1)

        gesttionar_empleados_tlp.Controls.Add(tlp_empleados)
        tlp.Controls.Add(gesttionar_empleados_tlp, 1, 3)

        tlp.SetRowSpan(gesttionar_empleados_tlp, 2)
        tlp.SetColumnSpan(gesttionar_empleados_tlp, 2)

        ' ===== Sub-groupbox: gb_dinamometrica =====
        ' Selección automática (por defecto) o manual mediante el buscador de dinamométricas vigentes.
        Dim gb_dinamometrica = funciones.crear_groupbox_generico("gb_dinamometrica", "Dinamométrica", "0")
        ' Three rows: 22 pixels for the auto checkbox, 24 for the search box and the rest for the
        ' suggestion list.
        Dim tlp_dinamometrica = funciones.crear_tlp(1, 3, "tlp_dinamometrica", 0)
        tlp_dinamometrica.RowStyles.Clear()
        tlp_dinamometrica.RowStyles.Add(New RowStyle(SizeType.Absolute, 22))
        tlp_dinamometrica.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        tlp_dinamometrica.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp_dinamometrica.Dock = DockStyle.Fill

        Dim chk_auto_dinamometrica As CheckBox
        Dim tb_dinamometrica As TextBox
        Dim lbx_tb_dinamometrica As ListBox

        ' Automatic selection is the default, so saving needs a montador but no manual
        ' dinamométrica choice unless the user unticks this.
        chk_auto_dinamometrica = New CheckBox With {
            .Name = "chk_auto_dinamometrica",
            .Text = "Selección automática de dinamométrica",
            .Checked = True,
            .AutoSize = True,
            .Dock = DockStyle.Fill
        }
        tlp_dinamometrica.Controls.Add(chk_auto_dinamometrica, 0, 0)

        tb_dinamometrica = funciones.crear_cuadro_herramienta(2, "tb_dinamometrica", "", 0, 1)
        tb_dinamometrica.Dock = DockStyle.Fill
        lbx_tb_dinamometrica = funciones.crear_cuadro_herramienta(9, "lbx_tb_dinamometrica", "", "", 1)
        lbx_tb_dinamometrica.Visible = False
        lbx_tb_dinamometrica.Dock = DockStyle.Fill
        tlp_dinamometrica.Controls.Add(tb_dinamometrica, 0, 1)
        tlp_dinamometrica.Controls.Add(lbx_tb_dinamometrica, 0, 2)

        ' Only dinamométricas listed by SqlListaVigentesSelector are offered in the manual search.
        Dim todos_dinamometricas As List(Of String) = funciones.consulta_lista_string(BridasDinamometricasConsultas.SqlListaVigentesSelector())
        Dim autocomplete_dinamometrica As New Empleado(_auth_id, todos_dinamometricas, Now)
        AddHandler tb_dinamometrica.TextChanged, AddressOf autocomplete_dinamometrica.tb_TextChanged
        AddHandler tb_dinamometrica.Click, AddressOf autocomplete_dinamometrica.input_Click
        AddHandler lbx_tb_dinamometrica.KeyUp, AddressOf autocomplete_dinamometrica.lista_autocomplete_KeyUp
        ' Con auto activado, el TextBox de dinamométrica queda deshabilitado; al desactivarlo
        ' se habilita el buscador para selección manual.
        tb_dinamometrica.Enabled = False
        ' Rechecking auto clears any manual text and hides the list, so
        ' ObtenerIdDinamometricaSeleccionada returns -1 afterwards; unchecking only enables the
        ' box.
        AddHandler chk_auto_dinamometrica.CheckedChanged, Sub(s, ev)
                                                              tb_dinamometrica.Enabled = Not chk_auto_dinamometrica.Checked
                                                              If chk_auto_dinamometrica.Checked Then
                                                                  tb_dinamometrica.ReadOnly = False
                                                                  tb_dinamometrica.Clear()
                                                                  lbx_tb_dinamometrica.Items.Clear()
                                                                  lbx_tb_dinamometrica.Hide()
                                                              End If
                                                          End Sub
        gb_dinamometrica.Controls.Add(tlp_dinamometrica)
        tlp.Controls.Add(gb_dinamometrica, 0, 3)
        tlp.SetRowSpan(gb_dinamometrica, 2)

        Return tlp
    End Function

    ''' <summary>Devuelve el valor del flag chk_auto_dinamometrica (True si el control no existe).</summary>
    Private Function ObtenerFlagAutoDinamometrica(funciones As Funciones) As Boolean
        For Each ctrl As Control In funciones.ObtenerControles(Of CheckBox)(Me)
            If String.Equals(ctrl.Name, "chk_auto_dinamometrica", StringComparison.OrdinalIgnoreCase) Then
                Return DirectCast(ctrl, CheckBox).Checked
            End If
        Next
        ' With no checkbox on the form, automatic assignment is assumed.
        Return True
    End Function

    ''' <summary>Resuelve el id de la dinamométrica seleccionada manualmente (-1 si no hay selección).</summary>
    Private Function ObtenerIdDinamometricaSeleccionada(funciones As Funciones) As Integer
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(Me)
            If String.Equals(ctrl.Name, "tb_dinamometrica", StringComparison.OrdinalIgnoreCase) Then
                Dim texto As String = DirectCast(ctrl, TextBox).Text
                ' Requires both parentheses, as in "(5) code"; free text or a non-numeric id gives
                ' -1, which the save code treats as "no manual selection".
                If texto IsNot Nothing AndAlso texto.Contains("(") AndAlso texto.Contains(")") Then
                    Dim id As String = funciones.id_dato(texto)
                    If IsNumeric(id) Then Return Convert.ToInt32(id, CultureInfo.InvariantCulture)
                End If
                ' Returns at the first box named tb_dinamometrica, so a second box with that name
                ' is never checked.
                Return -1
            End If
        Next
        Return -1
    End Function

    ''' <summary>Escribe el nombre de la dinamométrica asignada en el TextBox de edición del formulario.</summary>
    Private Sub MostrarDinamometricaAsignada(funciones As Funciones, cod As String)
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(Me)
            If String.Equals(ctrl.Name, "tb_dinamometrica", StringComparison.OrdinalIgnoreCase) Then
                Dim tb = DirectCast(ctrl, TextBox)
                ' ReadOnly is cleared before writing; in auto mode the box stays disabled, so the
                ' code is only displayed.
                tb.ReadOnly = False
                tb.Text = cod
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Marca o desmarca el botón pulsado con el empleado escrito en el buscador de empleados de su
    ''' groupbox (código entre paréntesis). Sin empleado válido el botón se limpia.
    ''' </summary>
    Private Sub SeleccionarEmpleadoEnBotonProduccion(sender As Object, e As EventArgs)
        ' Keeps the selection state on the button itself: PaleGreen background with Tag 1 means
        ' marked, AccessibleName holds the employee id and the tooltip shows the employee text.
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim boton = TryCast(sender, Button)
        If boton Is Nothing Then Return

        ' The employee box is searched only in the button's own parent groupbox, so each group
        ' uses its own search.
        Dim gb_empleados = funciones.gb_padre(boton)
        If gb_empleados Is Nothing Then Return

        Dim tb_empleados As TextBox = Nothing
        Dim id_empleado As Integer
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(gb_empleados)
            If String.Equals(ctrl.Name, "tb_empleado", StringComparison.OrdinalIgnoreCase) Then
                tb_empleados = ctrl
                Exit For
            End If
        Next

        ' Without a tb_empleado box in that groupbox the button is left unchanged.
        If tb_empleados IsNot Nothing Then
            id_empleado = -1

            ' Only a "(id) name" text counts; anything else keeps id_empleado at -1 and clears the
            ' button below.
            If tb_empleados.Text IsNot Nothing AndAlso tb_empleados.Text.Contains("(") AndAlso tb_empleados.Text.Contains(")") Then
                id_empleado = funciones.id_dato(tb_empleados.Text)
            End If

            If id_empleado > 0 Then
                ' Botón ya marcado: con el mismo empleado se desmarca; con otro se cambia el empleado.
                If boton.BackColor = Color.PaleGreen Then
                    Dim id_boton As Integer = -1
                    ' A blank or non-numeric AccessibleName leaves id_boton at 0, so it cannot
                    ' equal a valid employee id.
                    Integer.TryParse(Convert.ToString(boton.AccessibleName, CultureInfo.InvariantCulture).Trim(), id_boton)

                    If id_boton = id_empleado Then
                        ' Mismo empleado: desmarcar.
                        boton.BackColor = SystemColors.Control
                        boton.Tag = 0
                        _toolTipEmpleados.SetToolTip(boton, "")
                        boton.AccessibleName = ""
                    Else
                        ' Empleado distinto: actualizar la cadena y tooltip.
                        boton.AccessibleName = id_empleado.ToString(CultureInfo.InvariantCulture)
                        _toolTipEmpleados.SetToolTip(boton, tb_empleados.Text)
                    End If
                Else
                    ' Botón no marcado: marcar con color, tooltip y AccessibleName.
                    boton.BackColor = Color.PaleGreen
                    boton.Tag = 1
                    _toolTipEmpleados.SetToolTip(boton, tb_empleados.Text)
                    boton.AccessibleName = id_empleado.ToString(CultureInfo.InvariantCulture)
                End If
            Else
                ' Sin empleado válido: limpiar el botón.
                boton.BackColor = SystemColors.Control
                boton.Tag = 0
                _toolTipEmpleados.SetToolTip(boton, "")
                boton.AccessibleName = ""
            End If
        End If

    End Sub
    ''' <summary>
    ''' Creates a checklist with a user-chosen name; it requires a confirmed isometric, whose code
    ''' and the picker date form the suggested name.
    ''' </summary>
    Public Sub nuevo_check_list(sender As Button, e As EventArgs)
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_check_list_bridas As New TableLayoutPanel
        Dim dtp_check_list As New DateTimePicker
        ' Both the toolbar table and the picker are located by name; if not found, the freshly
        ' created picker's value is used.
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_check_list_bridas" Then
                tlp_check_list_bridas = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of DateTimePicker)(tlp_check_list_bridas)
            If ctrl.Name = "dtp_check_list" Then
                dtp_check_list = ctrl

                Exit For
            End If
        Next

        ' Without a confirmed isometric the method ends silently, since only id -1 is rejected
        ' below.
        Dim id_isometrico As Integer = Obtener_id_isometrico_buscador()
        Dim cod_isometrico As String = ""

        If id_isometrico > 0 Then
            For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(gb_isometricos)
                If ctrl.Name = "tb_iso" AndAlso ctrl.Text.Contains(") ") Then
                    ' The code is the text after the first ")", so it keeps the leading space of
                    ' "(id) cod".
                    Dim parts = ctrl.Text.Split(")"c)
                    If parts.Length > 1 Then
                        cod_isometrico = parts(1)
                    End If
                    Exit For ' Esto salta la búsqueda una vez que se encuentra el text_box
                End If
            Next

        End If

        If id_isometrico <> -1 Then

            Dim fecha_check_list As String = dtp_check_list.Value.ToString("yyyy-MM-dd")
            Dim nom_check_list As String = ""
            ' InputBox returns an empty string on cancel, which the next check rejects as invalid
            ' data.
            nom_check_list = InputBox("Indica el nombre para el check_list a crear con fecha de realizacion " & dtp_check_list.Value, "CHECK LIST CONTROL DE APRIETES", "CHECK " & cod_isometrico & " " & dtp_check_list.Value.ToString("dd-MM-yyyy").Replace("/", "-"))
            ' Or evaluates both sides, but both are plain comparisons; an empty or blank name is
            ' reported as incorrect data and nothing is inserted.
            If CDate(fecha_check_list) <= Date.MinValue Or nom_check_list.Trim = "" Then
                MsgBox("Datos incorrectos")
                Exit Sub
            Else

                Dim tabla As New DataTable
                tabla.Columns.Add("cod_check_list_bridas")
                tabla.Columns.Add("f_chkl")
                tabla.Columns.Add("id_asunto")
                tabla.Columns.Add("e_crear")
                tabla.Columns.Add("f_crear")

                tabla.Rows.Add(nom_check_list, fecha_check_list, _asunto, _auth_id, Now)
                ' Unlike the circuit flow, the new id is not shown in the selector; the user picks
                ' it from the reloaded list.
                funciones.insert_tabla(tabla, "DodoM_chkl_check_list_bridas")

                cargar_chech_list()
                MsgBox("Proceso realizado")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Soft-deletes the checklist whose id is in the selector box by setting f_eliminar and
    ''' e_eliminar; its brida rows keep their id_check_list_bridas.
    ''' </summary>
    Public Sub eliminar_check_list(sender As Button, e As EventArgs)
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        ' Marca como eliminado el check_list seleccionado

        Dim tlp_check_list_bridas As New TableLayoutPanel
        Dim tb_check_list_bridas As New TextBox
        Dim id_check_list_bridas As Integer = -1
        Dim consulta_eliminar As String
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_check_list_bridas" Then
                tlp_check_list_bridas = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(tlp_check_list_bridas)
            If ctrl.Name = "id_check_list_bridas" Then
                tb_check_list_bridas = ctrl
                id_check_list_bridas = funciones.id_dato(tb_check_list_bridas.Text)
                Exit For
            End If
        Next


        ' With no checklist box found the id stays -1 and the UPDATE runs with that value.
        consulta_eliminar = "UPDATE DodoM_chkl_check_list_bridas SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE id_check_list_bridas = " & id_check_list_bridas & ";"

        id_check_list_bridas = funciones.ejecutar_update(consulta_eliminar)
        ' Rebuilding the selector clears the box and drops the deleted checklist from the list,
        ' since the list query skips rows with f_eliminar.
        cargar_chech_list()

        MsgBox("Proceso realizado")
    End Sub

    ''' <summary>
    ''' Replaces the checklist selector in columns 0-2 of the toolbar with a new box and list,
    ''' reloads the checklist names of the asunto and rewires the handlers.
    ''' </summary>
    Public Sub cargar_chech_list()
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_check_list_bridas As New TableLayoutPanel
        Dim tlp_seleccionar_check_list As New TableLayoutPanel
        Dim tb_check_list_bridas As New TextBox
        Dim lbx_check_list_bridas As New ListBox
        Dim texto As String = ""

        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_check_list_bridas" Then
                tlp_check_list_bridas = ctrl
                Exit For
            End If
        Next
        ' The old selector is removed before the new one is added, so the toolbar cell never holds
        ' two selector boxes.
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(tlp_check_list_bridas)
            If ctrl.Name = "tlp_seleccionar_check_list" Then
                tlp_seleccionar_check_list = ctrl
                tlp_check_list_bridas.Controls.Remove(tlp_seleccionar_check_list)
                Exit For
            End If
        Next

        ' Row 0 is a fixed 15-pixel box row; the hidden suggestion list fills the rest.
        tlp_seleccionar_check_list = funciones.crear_tlp(1, 2, "tlp_seleccionar_check_list", 0)
        ' Ajustar las filas
        tlp_seleccionar_check_list.RowStyles.Clear()
        For y As Integer = 0 To tlp_seleccionar_check_list.RowCount - 1
            If y = 0 Then
                tlp_seleccionar_check_list.RowStyles.Add(New RowStyle(SizeType.Absolute, 15))
            Else
                tlp_seleccionar_check_list.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            End If
        Next

        ' The box is named "id_check_list_bridas"; every handler that needs the active checklist
        ' reads the id from its "(id) cod" text.
        tb_check_list_bridas = funciones.crear_cuadro_herramienta(2, "id_check_list_bridas", "", 0, 1)

        ' This assignment happens before any handler is attached, so it does not load the grid.
        tb_check_list_bridas.Text = texto_remesa
        tlp_seleccionar_check_list.Controls.Add(tb_check_list_bridas, 0, 0)
        lbx_check_list_bridas.Name = "lbx_check_list"
        lbx_check_list_bridas.Dock = DockStyle.Fill
        lbx_check_list_bridas.Visible = False

        tlp_seleccionar_check_list.Controls.Add(lbx_check_list_bridas, 0, 1)
        tlp_check_list_bridas.Controls.Add(tlp_seleccionar_check_list, 0, 0)
        tlp_check_list_bridas.SetColumnSpan(tlp_seleccionar_check_list, 3)
        ' Only non-deleted checklists of the current asunto are listed, in the id, cod shape the
        ' autocomplete expects.
        Dim consulta_check_list As String = "SELECT id_check_list_bridas as id, cod_check_list_bridas as cod FROM DodoM_chkl_check_list_bridas WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = funciones.consulta_lista_string(consulta_check_list)
        Dim empleado_selec = New Empleado(_asunto, todos_datos, Now)

        ' Every change of the box text reloads the grid; texts without ")" are ignored by that
        ' reload.
        AddHandler tb_check_list_bridas.TextChanged, AddressOf empleado_selec.tb_TextChanged
        AddHandler tb_check_list_bridas.TextChanged, AddressOf actualizar_datos_check_list_bridas
        AddHandler tb_check_list_bridas.Click, AddressOf empleado_selec.input_Click
        AddHandler lbx_check_list_bridas.KeyUp, AddressOf empleado_selec.lista_autocomplete_KeyUp
        ' texto is always empty here, so the box ends blank; the TextChanged events fired by these
        ' two lines find no ")" and leave the current grid in gb_check_list as it is.
        tb_check_list_bridas.ResetText()
        tb_check_list_bridas.Text = texto
    End Sub
#End Region
    ' Generar archivo excel del check list seleccionado
    Public Sub crear_excel_check_list(sender As Button, e As EventArgs)
        ' Exports the active checklist: reads its id from the selector box, runs the report query
        ' in Excel mode and passes the box text with the data to Formatos_Excel.
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim boton_tlp = New Button
        Dim tlp_check_list_bridas As New TableLayoutPanel
        Dim tlp_seleccionar_check_list As New TableLayoutPanel
        Dim tb_check_list_bridas As New TextBox
        Dim id_check_list_bridas As Integer = -1

        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_check_list_bridas" Then
                tlp_check_list_bridas = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(tlp_check_list_bridas)
            If ctrl.Name = "tlp_seleccionar_check_list" Then
                tlp_seleccionar_check_list = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(tlp_seleccionar_check_list)
            If ctrl.Name = "id_check_list_bridas" Then
                tb_check_list_bridas = ctrl
                ' Without a "(id) cod" text no export is attempted.
                If Not tb_check_list_bridas.Text.Contains(")") Then Exit Sub
                id_check_list_bridas = funciones.id_dato(tb_check_list_bridas.Text)

                Dim parts = tb_check_list_bridas.Text.Split(")"c)
                Dim cod_check_list_bridas As String = parts(1)
            End If
        Next

        Dim excel_check_list_bridas As New DataTable
        ' Excel mode returns 'X' or empty text in the verification columns instead of 0/1.
        excel_check_list_bridas = funciones.Consulta_datatable(consulta_check_list_para_excel(id_check_list_bridas))

        Dim ds As New DataSet
        ds.Tables.Add(excel_check_list_bridas)
        Dim excel = New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        ' The full "(id) cod" text of the selector box is handed to the Excel builder together
        ' with the one-table DataSet.
        excel.excel_check_list_bridas(tb_check_list_bridas.Text, ds)

    End Sub
    ''' <summary>
    ''' Consulta de las uniones del checklist dado con sus datos de apriete.
    ''' paraExcel = True produce 'X' en las columnas de verificación; False devuelve 0/1 para el DGV.
    ''' </summary>
    Public Function consulta_check_list_para_excel(id_check_list_bridas As Integer, Optional paraExcel As Boolean = True) As String
        ' Builds the report query for one checklist, shared by the Excel export (paraExcel True)
        ' and the grid (False); the grid relies on its column aliases, notably the verification
        ' names, id_union and par_apriete.
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        ' Join compartido con los datos de par (alias pa: par_30/par_70/par_100, pernos).
        Dim join_par As String = BridasParAprieteConsultas.SqlJoinParAprieteUnion(_asunto)

        ' Example for "alineacion": Excel mode gives "IF(b.alineacion = 1, 'X', '')", grid mode
        ' gives "IFNULL(b.alineacion, 0)", which ConvertirColumnaCheckBooleana later turns into a
        ' Boolean.
        Dim campo_bool = Function(col As String) If(paraExcel, "IF(b." & col & " = 1, 'X', '')", "IFNULL(b." & col & ", 0)")

        ' The checklist id is set once in a session variable and used in WHERE. In grid mode both
        ' diameters are prefixed with an apostrophe character. The INNER JOIN on the bridada table
        ' keeps only unions with a live brida row, and GROUP BY u.id_union returns one row per
        ' union even when joined tables have several matches. The pa alias comes from the shared
        ' par join and must precede the dp join that uses it.
        Dim consulta As String =
            "SET @id_check_list_bridas = " & id_check_list_bridas & ";" & vbCrLf &
            "SELECT" & vbCrLf &
            "u.cod_union" & vbCrLf &
            ", IF(ISNULL(g.tie_in), i.cod_isometrico, CONCAT(i.cod_isometrico, ' ', g.tie_in )) as cod_isometrico" & vbCrLf &
            ", " & If(paraExcel, "dm.diametro_pulgadas", "CONCAT('\'', dm.diametro_pulgadas)") & " as diametro" & vbCrLf &
            ", rt.rating" & vbCrLf &
            ", " & If(paraExcel, "dp.diametro_pulgadas", "CONCAT('\'', dp.diametro_pulgadas)") & " as diametro_perno" & vbCrLf &
            ", IFNULL(pa.largo_perno, '') as long_perno" & vbCrLf &
            ", e.calidad_perno" & vbCrLf &
            ", pa.n_pernos" & vbCrLf &
            ", tj.nombre_corto" & vbCrLf &
            ", cb.material_base" & vbCrLf &
            ", IFNULL(b.dist_bridas, '') as Dist_Bridas" & vbCrLf &
            ", " & campo_bool("alineacion") & " as Alineación" & vbCrLf &
            ", " & campo_bool("paralelismo") & " as Paralelismo" & vbCrLf &
            ", " & campo_bool("est_asiento_junta") & " as Est_Asiento_Junta" & vbCrLf &
            ", " & campo_bool("limp_lubr") & " as Limp_lubr" & vbCrLf &
            ", " & campo_bool("superf_contacto_tuerca") & " as Superf_Contacto_Tuerca" & vbCrLf &
            ", IFNULL(b.metodo, '') as Metodo" & vbCrLf &
            ", IFNULL(b.dinamometrica, '') as Herramienta" & vbCrLf &
            ", pa.par_30" & vbCrLf &
            ", pa.par_70" & vbCrLf &
            ", pa.par_100" & vbCrLf &
            ", b.par_apriete" & vbCrLf &
            ", " & campo_bool("verif_campo") & " as verif_campo" & vbCrLf &
            ", IFNULL(b.observaciones, '') as notas" & vbCrLf &
            ", i.id_isometrico" & vbCrLf &
            ", u.id_union" & vbCrLf &
            ", ck.f_chkl" & vbCrLf &
            ",  (SELECT GROUP_CONCAT(DISTINCT g2.tie_in ORDER BY g2.tie_in SEPARATOR ', ')" & vbCrLf &
            "  FROM gstpr_wm_datos_caracteristicas_union_generales g2" & vbCrLf &
            "  INNER JOIN gstpr_wm_uniones u2 ON u2.id_union = g2.id_union AND u2.f_eliminar IS NULL" & vbCrLf &
            "  WHERE g2.f_eliminar IS NULL AND u2.id_isometrico = i.id_isometrico" & vbCrLf &
            ") AS tie_in" & vbCrLf &
            ", ud.n_unidad" & vbCrLf &
            "FROM gstpr_wm_uniones as u" & vbCrLf &
            "LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico and i.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales as b on b.id_union=u.id_union AND b.f_eliminar IS NULL" & vbCrLf &
            join_par & vbCrLf &
            "LEFT JOIN DodoM_chkl_check_list_bridas as ck on ck.id_check_list_bridas=b.id_check_list_bridas and ck.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_wm_uniones_especificacion as e on e.id_especificacion=g.cod_especificacion" & vbCrLf &
            "LEFT JOIN gstpr_iso_diametros as dm on dm.id_diametro=g.diametro" & vbCrLf &
            "LEFT JOIN gstpr_iso_rating as rt on rt.id_rating=g.rating" & vbCrLf &
            "LEFT JOIN gstpr_iso_material as mt on mt.id_material=g.material" & vbCrLf &
            "LEFT JOIN gstpr_calidad_material_base as cb on cb.id_material_base=mt.material_junta" & vbCrLf &
            "LEFT JOIN gstpr_wm_bridas_series as sr on sr.id_serie=b.id_serie" & vbCrLf &
            "LEFT JOIN gstpr_wm_bridas_tipos_juntas as tj on tj.id_tipo_junta=b.id_tipo_junta" & vbCrLf &
            "LEFT JOIN gstpr_iso_diametros as dp on dp.id_diametro=pa.id_diametro_perno" & vbCrLf &
            "LEFT JOIN DodoM_norravex_contrato_unidad as cu on cu.id_contrato_unidad=i.id_contrato_unidad" & vbCrLf &
            "LEFT JOIN DodoM_norravex_unidad as ud on ud.id_unidad=cu.id_unidad" & vbCrLf &
            vbCrLf &
            "WHERE u.f_eliminar IS NULL AND b.id_check_list_bridas = @id_check_list_bridas" & vbCrLf &
            "GROUP BY u.id_union;"
        Return consulta
    End Function

    ''' <summary>
    ''' Finds the table tagged "BTT" in the groupbox (the last one if several) and, for gb_uniones,
    ''' walks its buttons; the return value is always Nothing.
    ''' </summary>
    Public Function agregar_eventos_button_btt(gb As GroupBox) As Object
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_buttons As New TableLayoutPanel

        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Tag = "BTT" Then
                tlp_buttons = ctrl
            End If
        Next

        ' Only the gb_uniones groupbox has a case; other groupboxes pass straight through.
        Select Case gb.Name
            Case "gb_uniones"
                For Each ctrl As Button In funciones.ObtenerControles(Of Button)(tlp_buttons)
                    Dim button_union As New Button
                    button_union = ctrl
                Next
        End Select

        Return Nothing
    End Function

    ''' <summary>
    ''' Rebuilds the checklist grid from the database for the id in the selector box; layout is
    ''' suspended for the whole rebuild and resumed once at the end on every path.
    ''' </summary>
    Public Sub actualizar_datos_check_list_bridas()
        SuspendLayout()
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim tlp_check_list_bridas = New TableLayoutPanel
        Dim id_check_list_bridas As Integer = -1

        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_check_list_bridas" Then
                tlp_check_list_bridas = ctrl
                Exit For
            End If
        Next

        Dim tb_check_list_bridas = New TextBox

        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(tlp_check_list_bridas)
            If ctrl.Name = "id_check_list_bridas" Then
                tb_check_list_bridas = ctrl
                Exit For
            End If
        Next

        ' A text without ")" (empty, or still being typed) leaves the current grid untouched.
        If tb_check_list_bridas.Text.Contains(")") Then
            id_check_list_bridas = funciones.id_dato(tb_check_list_bridas.Text)
            If IsNumeric(id_check_list_bridas) Then
                ' DataGridView con celdas checkbox que se guardan al marcar/desmarcar.
                Dim dtg_check_list_bridas = New DataGridView
                ' Every DataGridView in gb_check_list is removed, so after the rebuild the
                ' groupbox holds only the new grid.
                For Each ctrl As DataGridView In funciones.ObtenerControles(Of DataGridView)(gb_check_list)
                    Dim dataGridTolDelete As New DataGridView
                    dataGridTolDelete = ctrl
                    gb_check_list.Controls.Remove(dataGridTolDelete)
                Next

                ' Carga datos del checklist desde el estado actual de la BD.
                _cargandoGridCheckList = True

                Dim dt_check_list_bridas = New DataTable
                dt_check_list_bridas = funciones.Consulta_datatable(consulta_check_list_para_excel(id_check_list_bridas, False))

                ' Convertir las columnas de verificación (0/1) a Boolean para que el DataGridView
                ' las muestre como checkbox, manteniendo su posición en la consulta.
                For Each nombre_col As String In ColumnasCheckGrid.Keys
                    ' Only columns present in the result are converted; a missing name is skipped
                    ' by the converter.
                    ConvertirColumnaCheckBooleana(dt_check_list_bridas, nombre_col)
                Next

                dtg_check_list_bridas = funciones.crear_datagridview(dt_check_list_bridas, "dtg_check_list_bridas", 30, 0)
                dtg_check_list_bridas.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                dtg_check_list_bridas.AllowUserToResizeColumns = True

                ' Must run before the flag is cleared below, since it attaches the
                ' CellValueChanged handler that checks the flag.
                ConfigurarGridCheckListAutomatico(dtg_check_list_bridas)
                gb_check_list.Controls.Add(dtg_check_list_bridas)
                _cargandoGridCheckList = False
            End If
        End If
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Convierte una columna numérica 0/1 de la DataTable a Boolean: crea una columna temporal
    ''' con sufijo "__b", elimina la original, renombra la nueva con el nombre original y la
    ''' devuelve a su posición.
    ''' </summary>
    Private Shared Sub ConvertirColumnaCheckBooleana(dt As DataTable, nombre As String)
        ' The conversion cannot rename in place because a DataTable column keeps its type, so a
        ' Boolean copy is built and swapped in.
        If dt Is Nothing OrElse Not dt.Columns.Contains(nombre) Then Return
        Dim pos_orig As Integer = dt.Columns(nombre).Ordinal
        Dim nombre_nuevo As String = nombre & "__b"
        ' Added at the end of the column list; its ordinal is fixed afterwards.
        dt.Columns.Add(nombre_nuevo, GetType(Boolean))
        For Each fila As DataRow In dt.Rows
            Dim val_num = fila(nombre)
            ' Example: values 1, 0 and NULL become True, False and False; any non-zero number
            ' counts as True.
            fila(nombre_nuevo) = Not IsDBNull(val_num) AndAlso Convert.ToInt32(val_num, CultureInfo.InvariantCulture) <> 0
        Next
        ' The original must go first, since a DataTable cannot hold two columns with the same name
        ' during the rename.
        dt.Columns.Remove(nombre)
        dt.Columns(nombre_nuevo).ColumnName = nombre
        ' Devolver la columna convertida a su posición original para mantener el orden de la consulta.
        dt.Columns(nombre).SetOrdinal(pos_orig)
    End Sub

    ''' <summary>
    ''' Configura el DataGridView: solo las columnas check son editables y cada cambio se
    ''' escribe en BD. Las columnas check están mapeadas en ColumnasCheckGrid.
    ''' </summary>
    Private Sub ConfigurarGridCheckListAutomatico(dtg As DataGridView)
        ' Makes only the mapped check columns editable, marks headers whose column is fully
        ' ticked, highlights rows without par and wires the write-back handlers.
        For Each col As DataGridViewColumn In dtg.Columns
            ' Every column not in ColumnasCheckGrid becomes read-only, including par, notes and
            ' ids.
            col.ReadOnly = Not ColumnasCheckGrid.ContainsKey(col.Name)
            ' En las columnas check, añadir ✔ al encabezado cuando TODAS las filas están marcadas.
            If ColumnasCheckGrid.ContainsKey(col.Name) AndAlso dtg.Rows.Count > 0 Then
                Dim todas_marcadas As Boolean = True
                For Each fila As DataGridViewRow In dtg.Rows
                    Dim v = fila.Cells(col.Index).Value
                    ' A NULL or empty cell counts as unticked, so one such row prevents the header
                    ' mark; with zero rows the check is skipped entirely.
                    If v Is Nothing OrElse IsDBNull(v) OrElse Not Convert.ToBoolean(v) Then
                        todas_marcadas = False
                        Exit For
                    End If
                Next
                If todas_marcadas Then
                    col.HeaderText = col.HeaderText & " ✔"
                End If
            End If
        Next

        ' Resaltar las filas sin par de apriete.
        If dtg.Columns.Contains("par_apriete") Then
            ' Rows whose par_apriete is NULL or blank get a MistyRose background, matching the
            ' rows the par autofill could not fill.
            For Each fila As DataGridViewRow In dtg.Rows
                Dim val = fila.Cells("par_apriete").Value
                If val Is Nothing OrElse IsDBNull(val) OrElse Convert.ToString(val, CultureInfo.InvariantCulture).Trim() = "" Then
                    fila.DefaultCellStyle.BackColor = Color.MistyRose
                End If
            Next
        End If

        ' Confirmar la edición de la celda en el mismo clic.
        AddHandler dtg.CurrentCellDirtyStateChanged,
            Sub(s, e)
                ' A checkbox cell normally keeps its new value uncommitted until the cell is left;
                ' committing on the dirty event makes CellValueChanged fire on the click itself.
                If dtg.IsCurrentCellDirty Then
                    dtg.CommitEdit(DataGridViewDataErrorContexts.Commit)
                End If
            End Sub
        ' These handlers are added to each freshly built grid; the discarded grid is removed from
        ' the form with its own handlers.
        AddHandler dtg.CellValueChanged, AddressOf GridCheckList_CellValueChanged
        AddHandler dtg.ColumnHeaderMouseClick, AddressOf GridCheckList_HeaderClick
    End Sub

    ''' <summary>
    ''' Cuando cambia el valor de una celda check -> lo escribe en BD fila a fila.
    ''' </summary>
    Private Sub GridCheckList_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
        ' Ignores changes while the grid is being loaded or reverted, and header or row-header
        ' cells with negative indexes.
        If _cargandoGridCheckList OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim dtg As DataGridView = TryCast(sender, DataGridView)
        If dtg Is Nothing Then Return

        Dim nombre_col As String = dtg.Columns(e.ColumnIndex).Name
        Dim campo_bd As String = Nothing
        ' Only the columns in ColumnasCheckGrid are written; the mapped value is the database
        ' field name.
        If Not ColumnasCheckGrid.TryGetValue(nombre_col, campo_bd) Then Return

        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        ' The checklist id is read from the selector box again, so the UPDATE below targets
        ' whatever checklist that box shows.
        Dim id_check_list As Integer = ResolverIdCheckListBridasActivo(funciones)
        Dim fila_grid As DataGridViewRow = dtg.Rows(e.RowIndex)

        Dim id_union As Integer = 0
        ' The union id comes from the hidden id_union column of the same row; without it nothing
        ' is written.
        If dtg.Columns.Contains("id_union") AndAlso Not IsDBNull(fila_grid.Cells("id_union").Value) Then
            id_union = Convert.ToInt32(fila_grid.Cells("id_union").Value, CultureInfo.InvariantCulture)
        End If

        If id_union > 0 AndAlso id_check_list > 0 Then
            ' A NULL cell is taken as False, so it writes 0.
            Dim valor As Boolean = Convert.ToBoolean(If(IsDBNull(fila_grid.Cells(e.ColumnIndex).Value), False, fila_grid.Cells(e.ColumnIndex).Value))

            ' verif_campo solo puede marcarse cuando la fila dispone de par, junta, dinamométrica
            ' y serie; de lo contrario se revierte el check y se informa del motivo.
            If campo_bd = "verif_campo" AndAlso valor Then
                ' Only ticking verif_campo is validated; unticking it, or ticking or unticking any
                ' other check, is written directly.
                Dim motivo As String = MotivoFilaNoVerificable(funciones, id_union)
                If motivo <> "" Then
                    MsgBox("No se puede verificar la unión: " & motivo)
                    ' The flag stops the revert from re-entering this handler and writing False to
                    ' the database.
                    _cargandoGridCheckList = True
                    fila_grid.Cells(e.ColumnIndex).Value = False
                    _cargandoGridCheckList = False
                    Return
                End If
            End If

            ' Se limita siempre al id_check_list_bridas activo.
            funciones.ejecutar_update(
                "UPDATE gstpr_wm_datos_caracteristicas_union_bridada_generales " &
                "SET " & campo_bd & " = " & If(valor, "1", "0") &
                " WHERE f_eliminar IS NULL" &
                " AND id_check_list_bridas = " & id_check_list.ToString(CultureInfo.InvariantCulture) &
                " AND id_union = " & id_union.ToString(CultureInfo.InvariantCulture) & ";")

        End If
    End Sub

    ''' <summary>
    ''' Devuelve "" si la fila dispone de par, junta, dinamométrica y serie (condición para
    ''' poder marcar verif_campo); en caso contrario describe qué le falta.
    ''' </summary>
    Private Function MotivoFilaNoVerificable(funciones As Funciones, idUnion As Integer) As String
        ' Reads the union's first live brida row with LIMIT 1 and no checklist filter; IFNULL
        ' turns missing junta, dinamométrica and serie into 0 or empty so the checks below need no
        ' NULL tests, except for par.
        Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT par_apriete, IFNULL(id_tipo_junta, 0) AS id_tipo_junta, IFNULL(dinamometrica, '') AS dinamometrica, " &
            "IFNULL(id_serie, 0) AS id_serie FROM gstpr_wm_datos_caracteristicas_union_bridada_generales " &
            "WHERE f_eliminar IS NULL AND id_union = " & idUnion.ToString(CultureInfo.InvariantCulture) & " LIMIT 1")

        ' A union without a live brida row cannot be verified and gets its own message.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return "sin fila de brida en BD."

        Dim fila As DataRow = dt.Rows(0)
        Dim faltan As New List(Of String)
        If IsDBNull(fila("par_apriete")) Then faltan.Add("par de apriete")
        If Convert.ToInt32(fila("id_tipo_junta"), CultureInfo.InvariantCulture) <= 0 Then faltan.Add("tipo de junta")
        If Convert.ToString(fila("dinamometrica"), CultureInfo.InvariantCulture).Trim() = "" Then faltan.Add("dinamométrica")
        If Convert.ToInt32(fila("id_serie"), CultureInfo.InvariantCulture) <= 0 Then faltan.Add("serie")

        If faltan.Count = 0 Then Return ""
        ' Example: par NULL and id_serie 0 give "faltan par de apriete, serie."; all present gives
        ' an empty string, meaning verifiable.
        Return "faltan " & String.Join(", ", faltan) & "."
    End Function

    ''' <summary>
    ''' Clic en cabecera de columna check -> marca/desmarca todas las filas y escribe el update
    ''' a BD de un solo golpe. Para verif_campo solo se marcan las filas que disponen de par,
    ''' junta, dinamométrica y serie.
    ''' </summary>
    Private Sub GridCheckList_HeaderClick(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Header clicks on non-check columns return at once; for check columns the whole checklist
        ' is updated in SQL and the grid is rebuilt.
        Dim dtg As DataGridView = TryCast(sender, DataGridView)
        If dtg Is Nothing OrElse e.ColumnIndex < 0 Then Return

        Dim nombre_col As String = dtg.Columns(e.ColumnIndex).Name
        Dim campo_bd As String = Nothing
        If Not ColumnasCheckGrid.TryGetValue(nombre_col, campo_bd) Then Return

        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_check_list As Integer = ResolverIdCheckListBridasActivo(funciones)
        ' Without an active checklist in the selector no update is sent.
        If id_check_list <= 0 Then Return

        ' ¿Están todas las filas marcadas actualmente? Si sí -> desmarcar todas; si no -> marcar todas.
        Dim todo_marcado As Boolean = True
        ' Example: three rows with two ticked means not all ticked, so every row gets ticked; all
        ' three ticked unticks all. With zero rows the loop does not run, everything counts as
        ' ticked and the column is unticked.
        For Each row As DataGridViewRow In dtg.Rows
            Dim v = row.Cells(e.ColumnIndex).Value
            If v Is Nothing OrElse IsDBNull(v) OrElse Not Convert.ToBoolean(v) Then
                todo_marcado = False
                Exit For
            End If
        Next
        ' The new state applies to every live brida row of the checklist in the database, not only
        ' the rows shown.
        Dim valor_final As Boolean = Not todo_marcado

        Dim id_check_str As String = id_check_list.ToString(CultureInfo.InvariantCulture)
        Dim msg_salto As String = ""

        If campo_bd = "verif_campo" AndAlso valor_final Then
            ' Solo marcamos verif_campo en filas con par, junta, dinamométrica y serie.
            funciones.ejecutar_update(
                "UPDATE gstpr_wm_datos_caracteristicas_union_bridada_generales " &
                "SET verif_campo = 1" &
                " WHERE f_eliminar IS NULL" &
                " AND id_check_list_bridas = " & id_check_str &
                " AND par_apriete IS NOT NULL AND IFNULL(id_tipo_junta, 0) > 0" &
                " AND NULLIF(TRIM(IFNULL(dinamometrica, '')), '') IS NOT NULL" &
                " AND IFNULL(id_serie, 0) > 0;")

            ' Counted after the conditional UPDATE, so the rows still at 0 are the ones lacking
            ' par, junta, dinamométrica or serie.
            Dim pendientes As String = funciones.Consulta_string(
                "SELECT COUNT(*) AS n FROM gstpr_wm_datos_caracteristicas_union_bridada_generales" &
                " WHERE f_eliminar IS NULL AND id_check_list_bridas = " & id_check_str &
                " AND IFNULL(verif_campo, 0) = 0", "n")
            Dim n_pendientes As Integer = 0
            If pendientes Is Nothing Then pendientes = "0"
            ' A non-numeric result makes TryParse set 0, so no message is shown.
            Integer.TryParse(pendientes.Trim(), n_pendientes)
            If n_pendientes > 0 Then
                msg_salto = n_pendientes.ToString(CultureInfo.InvariantCulture) &
                    " unión(es) no se han podido verificar (faltan par/tipo junta/dinamométrica/serie)."
            End If
        Else
            ' Unticking verif_campo and ticking or unticking any other check need no conditions
            ' and apply to every live row of the checklist.
            funciones.ejecutar_update(
                "UPDATE gstpr_wm_datos_caracteristicas_union_bridada_generales " &
                "SET " & campo_bd & " = " & If(valor_final, "1", "0") &
                " WHERE f_eliminar IS NULL AND id_check_list_bridas = " & id_check_str & ";")
        End If

        ' The grid is rebuilt from the database so cells and header marks reflect the update; the
        ' message comes after, over the refreshed grid.
        actualizar_datos_check_list_bridas()
        If msg_salto <> "" Then MsgBox(msg_salto)
    End Sub
#Region "Tabla check list"
    ''' <summary>
    ''' Links the union buttons selected in gb_uniones to the active checklist. Each selected union
    ''' ends in one of three groups: already in this checklist, in another checklist (reported by
    ''' code) or free; only the free group's unlinked brida rows get the checklist id, and the par
    ''' autofill runs after.
    ''' </summary>
    Public Sub subir_uniones_a_check_list_bridas(sender As Object, e As EventArgs)
        SuspendLayout()
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_check_list_bridas As Integer = -1
        Dim tlp_check_list_bridas As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_check_list_bridas" Then
                tlp_check_list_bridas = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(tlp_check_list_bridas)
            Dim tb_check_list_bridas As New TextBox
            If ctrl.Name = "id_check_list_bridas" Then
                tb_check_list_bridas = ctrl
                ' An empty selector box stops before anything is queried.
                If tb_check_list_bridas.Text = "" Then
                    ResumeLayout()
                    Exit Sub
                End If
                id_check_list_bridas = funciones.id_dato(tb_check_list_bridas.Text)
                Exit For
            End If
        Next
        ' buscar las uniones seleccionadas en el gb_uniones
        Dim array_uniones_id As New List(Of String)

        Dim grupo_uniones As New GroupBox
        Dim tlp_uniones As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of GroupBox)(Me)
            If ctrl.Name = "gb_uniones" Then
                grupo_uniones = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(grupo_uniones)
            If ctrl.Name = "tlp_uniones" Then
                tlp_uniones = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(tlp_uniones)
            Dim button_union As New Button
            ' Selected buttons carry AccessibleDescription 1; the union id is taken from the
            ' button's "(id) cod" text.
            If ctrl.AccessibleDescription = 1 Then
                button_union = ctrl
                array_uniones_id.Add(funciones.id_dato(button_union.Text))
            End If
        Next
        ' Without selection the method ends here, resuming layout first as on every other exit.
        If array_uniones_id.Count = 0 Then
            MsgBox("Seleccione al menos una unión para añadir al check list.")
            ResumeLayout()
            Exit Sub
        End If
        ' Separar las uniones que ya están en este check list y las que están en otro
        Dim uniones_in_multi As String = String.Join(",", array_uniones_id)
        Dim array_insert_id As New List(Of String)
        Dim array_update_id As New List(Of String)
        Dim update_uniones_chl As New DataTable
        ' This set holds unions already in the active checklist.
        update_uniones_chl = funciones.Consulta_datatable("SELECT id_union FROM gstpr_wm_datos_caracteristicas_union_bridada_generales " & vbCrLf &
                                                          "WHERE f_eliminar IS NULL AND id_check_list_bridas IN (" & id_check_list_bridas & ") " & vbCrLf &
                                                          "AND id_check_list_bridas IS NOT NULL AND id_union IN (" & uniones_in_multi & ");")
        Dim insert_uniones_chl As New DataTable
        ' This set holds unions linked to a different checklist; they are reported and never
        ' moved.
        insert_uniones_chl = funciones.Consulta_datatable("SELECT id_union FROM gstpr_wm_datos_caracteristicas_union_bridada_generales " & vbCrLf &
                                                          "WHERE f_eliminar IS NULL AND id_check_list_bridas NOT IN (" & id_check_list_bridas & ") " & vbCrLf &
                                                          "AND id_check_list_bridas IS NOT NULL AND id_union IN (" & uniones_in_multi & ");")

        For Each i_check In update_uniones_chl.Rows
            array_update_id.Add(i_check("id_union"))
        Next
        For Each i_check In insert_uniones_chl.Rows
            array_insert_id.Add(i_check("id_union"))
        Next

        Dim array_union_id As New List(Of String)


        For Each union_id In array_uniones_id
            ' Example: selecting unions 10, 11 and 12, where 10 is already here and 11 is in
            ' another checklist, leaves only 12 to link.
            If Not array_update_id.Contains(union_id) And Not array_insert_id.Contains(union_id) Then
                array_union_id.Add(union_id)
            End If
        Next
        Dim union_ids As String = String.Join(",", array_union_id)

        Dim insert_base_datos_bridas As New DataTable
        If array_union_id.Count > 0 Then
            ' Only brida rows with no checklist are picked; a free union without a live brida row
            ' adds nothing here.
            insert_base_datos_bridas = funciones.Consulta_datatable("SELECT id_datos_caracteristicas_union_bridada " & vbCrLf &
                                                  "FROM gstpr_wm_datos_caracteristicas_union_bridada_generales WHERE f_eliminar IS NULL AND id_check_list_bridas IS NULL " & vbCrLf &
                                                  "AND id_union IN (" & union_ids & ");")
        End If


        Dim uniones_bridadas_no_insertadas As List(Of String)
        Dim array_no_insertadas_ids As String = String.Join(",", array_insert_id)

        uniones_bridadas_no_insertadas = New List(Of String)
        If array_insert_id.Count <> 0 Then
            ' Codes of the unions found in another checklist, listed in the final message.
            uniones_bridadas_no_insertadas = funciones.consulta_lista_string("SELECT cod_union FROM gstpr_wm_uniones WHERE f_eliminar IS NULL " & vbCrLf &
                                                                 "AND id_union IN (" & array_no_insertadas_ids & ");")

        End If

        Dim array_bridadas_update As New List(Of Hashtable)
        ' Each row becomes one update keyed by its brida row id, setting the checklist id and the
        ' e_crear and f_crear values.
        For Each fila As DataRow In insert_base_datos_bridas.Rows
            Dim hash_union_bridadas As New Hashtable
            hash_union_bridadas.Add("id_datos_caracteristicas_union_bridada", fila("id_datos_caracteristicas_union_bridada"))
            hash_union_bridadas.Add("id_check_list_bridas", id_check_list_bridas)
            hash_union_bridadas.Add("e_crear", _auth_id)
            hash_union_bridadas.Add("f_crear", Now)
            array_bridadas_update.Add(hash_union_bridadas)
        Next

        Dim insert_soporte_bridada_result As New DataTable
        If array_bridadas_update.Count <> 0 Then
            funciones.update_multiple_tabla(array_bridadas_update, "gstpr_wm_datos_caracteristicas_union_bridada_generales", "id_datos_caracteristicas_union_bridada", insert_soporte_bridada_result)
            ' Runs only when at least one row was linked, and fills par for any row of the
            ' checklist that still has none.
            Dim aviso_par As String = AutorrellenarParDesdeCatalogo(funciones, id_check_list_bridas)

            MsgBox("Se han insertado las uniones seleccionadas en el check_list." &
                   If(aviso_par <> "", vbCrLf & aviso_par, ""))
            If uniones_bridadas_no_insertadas.Count > 0 Then
                MsgBox("Las uniones " & String.Join(",", uniones_bridadas_no_insertadas) & "no se han insertado en el check_list, pertenecen a otro check_list")
            End If
        Else
            If uniones_bridadas_no_insertadas.Count > 0 Then
                MsgBox("Las uniones " & String.Join(",", uniones_bridadas_no_insertadas) & " no se han insertado en el check_list, pertenecen a otro check_list")
            Else
                ' Reached when nothing was linked and no union was in another checklist, which
                ' includes free unions lacking a brida row.
                MsgBox("Las uniones seleccionadas ya están en este check list.")
            End If
        End If
        ResumeLayout()
    End Sub
    ''' <summary>
    ''' Rellena par_apriete de las uniones del check_list con par_100 del catálogo. Solo
    ''' actualiza filas con par_apriete NULL y omite las uniones cuyo grado_perno difiere de
    ''' la calidad_perno de su especificación. Devuelve el aviso a mostrar al usuario
    ''' ("" si todas las uniones quedan con par).
    ''' </summary>
    Private Function AutorrellenarParDesdeCatalogo(funciones As Funciones, idCheckList As Integer) As String
        ' The same par join used by the report query, so the par_100 copied here matches the one
        ' the grid shows.
        Dim join_par As String = BridasParAprieteConsultas.SqlJoinParAprieteUnion(_asunto)
        Dim id_str As String = idCheckList.ToString(CultureInfo.InvariantCulture)

        ' Copia par_100 cuando grado_perno es NULL o igual a la especificación de la unión.
        Dim sql As String =
            "UPDATE gstpr_wm_datos_caracteristicas_union_bridada_generales b " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = b.id_union AND u.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion " &
            join_par &
            "SET b.par_apriete = CAST(pa.par_100 AS DECIMAL(10,2)) " &
            "WHERE b.f_eliminar IS NULL AND b.id_check_list_bridas = " & id_str &
            " AND b.par_apriete IS NULL" &
            " AND NULLIF(TRIM(pa.par_100), '') IS NOT NULL AND TRIM(pa.par_100) <> '0'" &
            " AND (NULLIF(TRIM(IFNULL(b.grado_perno, '')), '') IS NULL" &
            "   OR NULLIF(TRIM(IFNULL(esp.calidad_perno, '')), '') IS NULL" &
            "   OR b.grado_perno = esp.calidad_perno) "
        ' The UPDATE touches only rows of this checklist with NULL par and a par_100 that is
        ' non-blank and not '0'. Rows whose grado_perno and specification calidad_perno are both
        ' filled and differ are skipped. An existing par is never overwritten.
        funciones.ejecutar_update(sql)

        ' Contar las uniones del checklist que quedan SIN par tras el autorrelleno.
        Dim dt_sin_par As DataTable = funciones.Consulta_datatable(
            "SELECT SUM(NULLIF(TRIM(IFNULL(b.grado_perno, '')), '') IS NOT NULL" &
            " AND NULLIF(TRIM(IFNULL(esp.calidad_perno, '')), '') IS NOT NULL" &
            " AND b.grado_perno <> esp.calidad_perno) AS excluidas_grado, COUNT(*) AS sin_par " &
            "FROM gstpr_wm_datos_caracteristicas_union_bridada_generales b " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = b.id_union AND u.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion " &
            "WHERE b.f_eliminar IS NULL AND b.id_check_list_bridas = " & id_str &
            " AND b.par_apriete IS NULL")

        ' SUM returns NULL when no rows are left without par; the DBNull checks keep both counts
        ' at 0 then.
        Dim n_sin_par As Integer = 0
        Dim n_excluidas As Integer = 0
        If dt_sin_par IsNot Nothing AndAlso dt_sin_par.Rows.Count > 0 Then
            Dim fila As DataRow = dt_sin_par.Rows(0)
            If Not IsDBNull(fila("sin_par")) Then n_sin_par = Convert.ToInt32(fila("sin_par"), CultureInfo.InvariantCulture)
            If Not IsDBNull(fila("excluidas_grado")) Then n_excluidas = Convert.ToInt32(fila("excluidas_grado"), CultureInfo.InvariantCulture)
        End If

        ' Example: 5 unions left without par, 2 of them with a differing bolt grade, produce both
        ' lines; the other 3 had no usable par_100. With none left the result is empty.
        If n_sin_par > 0 Then
            Dim aviso As String =
                "Par automático: " & n_sin_par.ToString(CultureInfo.InvariantCulture) &
                " unión(es) del checklist quedan SIN par (filas resaltadas, edítelas antes de verificar)."
            If n_excluidas > 0 Then
                aviso &= vbCrLf & "De ellas, " & n_excluidas.ToString(CultureInfo.InvariantCulture) &
                    " excluida(s) por tener grado de perno distinto al de su especificación (par del catálogo no aplicable)."
            End If
            Return aviso
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Saves junta, dinamométrica, par and notes to the brida rows of the selected unions and, if
    ''' asked, passes date and fitter to production. Every check runs before the first write, so a
    ''' rejected save leaves the database as it was; only the production step runs after the brida
    ''' rows are saved.
    ''' </summary>
    Public Sub guardar_datos_uniones_check_list_bridas(sender As Object, e As EventArgs)
        SuspendLayout()
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        ' ---------- Resolver checklist activo y uniones seleccionadas ----------
        Dim id_check_list_bridas As Integer = ResolverIdCheckListBridasActivo(funciones)
        If id_check_list_bridas <= 0 Then
            MsgBox("Seleccione un check list válido.")
            ResumeLayout()
            Exit Sub
        End If

        Dim ids_union As List(Of Integer) = ObtenerIdsUnionesSeleccionadasCheckList(funciones)
        If ids_union.Count = 0 Then
            MsgBox("Seleccione al menos una unión.")
            ResumeLayout()
            Exit Sub
        End If

        ' ---------- Leer campos del UI ----------
        Dim par_apriete As Nullable(Of Decimal) = Nothing
        Dim id_tipo_junta As Integer = 0
        Dim dinamometrica As String = ""
        Dim notas As String = ""
        ' Fills the four values from the edit panel; par stays without a value unless the par box
        ' holds a parsable number.
        LeerCamposDatosBridasCheckList(funciones, par_apriete, id_tipo_junta, dinamometrica, notas)

        Dim auto_dinamometrica As Boolean = ObtenerFlagAutoDinamometrica(funciones)
        Dim hay_par_manual As Boolean = par_apriete.HasValue

        ' ---------- Obligatorios: tipo de junta y, en modo manual, dinamométrica ----------
        Dim faltantes As New List(Of String)
        If id_tipo_junta <= 0 Then faltantes.Add("tipo de junta")
        ' In manual mode a dinamométrica must be chosen from the search list, i.e. have a "(id)"
        ' part.
        If Not auto_dinamometrica AndAlso ObtenerIdDinamometricaSeleccionada(funciones) <= 0 Then
            faltantes.Add("dinamométrica (selección manual: elija una del buscador)")
        End If

        If faltantes.Count > 0 Then
            MsgBox("Faltan datos obligatorios para guardar: " & String.Join(", ", faltantes) & "." & vbCrLf &
                   "Solo las notas pueden quedar vacías.")
            ResumeLayout()
            Exit Sub
        End If

        ' ---------- Opción pasar a producción + fecha/montador ----------
        Dim aplicar_produccion As Boolean = ObtenerFlagPasarProduccion(funciones)
        Dim fecha_apriete As Date = ObtenerFechaCheckList(funciones)
        Dim cod_montador As Integer = ObtenerCodMontadorSeleccionado(funciones)

        ' Comparing a Date with Nothing compares it with Date.MinValue, which
        ' ObtenerFechaCheckList returns when the picker is missing.
        If fecha_apriete = Nothing Then
            MsgBox("No se pudo resolver la fecha del check list (dtp_check_list).")
            ResumeLayout()
            Exit Sub
        End If

        ' Validacion previa de produccion para no guardar nada si falla.
        If aplicar_produccion Then
            ' Production needs a fitter id taken from the "(id) name" employee box.
            If cod_montador <= 0 Then
                MsgBox("Seleccione un empleado en el buscador de empleados (debe contener el código entre paréntesis).")
                ResumeLayout()
                Exit Sub
            End If

            ' Checked before any write, so an apriete date earlier than a union's embridado date
            ' cancels the whole save.
            Dim aviso_fecha_prod As String = ValidarFechaAprieteVsEmbridado(funciones, ids_union, fecha_apriete)
            If aviso_fecha_prod <> "" Then
                MsgBox(aviso_fecha_prod)
                ResumeLayout()
                Exit Sub
            End If
        End If

        ' ---------- Recuperar las filas de brida existentes de las uniones ----------
        Dim ids_union_in As String = String.Join(",", ids_union)
        ' Loads every live brida row of the selected unions regardless of checklist; unions in
        ' another checklist are still checked below for par, dinamométrica and serie, and are
        ' skipped only when the updates are built.
        Dim dt_filas_existentes As DataTable = funciones.Consulta_datatable(
            "SELECT id_datos_caracteristicas_union_bridada, id_union, IFNULL(id_check_list_bridas, 0) AS id_check_list_bridas, IFNULL(id_serie, 0) AS id_serie, par_apriete " &
            "FROM gstpr_wm_datos_caracteristicas_union_bridada_generales " &
            "WHERE f_eliminar IS NULL AND id_union IN (" & ids_union_in & ")")

        If dt_filas_existentes Is Nothing OrElse dt_filas_existentes.Rows.Count = 0 Then
            MsgBox("Las uniones seleccionadas no tienen fila de brida. Añádalas al check list con el botón + unión.")
            ResumeLayout()
            Exit Sub
        End If

        ' ---------- Resolver par_apriete: manual o el ya guardado en cada unión ----------
        ' Si alguna union queda sin par, se aborta el guardado con aviso.
        Dim par_por_union As New Dictionary(Of Integer, Decimal)
        Dim uniones_sin_par As New List(Of String)
        For Each fila As DataRow In dt_filas_existentes.Rows
            Dim id_union_fila As Integer = Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)
            If hay_par_manual Then
                par_por_union(id_union_fila) = par_apriete.Value
            ElseIf Not IsDBNull(fila("par_apriete")) Then
                par_por_union(id_union_fila) = Convert.ToDecimal(fila("par_apriete"), CultureInfo.InvariantCulture)
            Else
                uniones_sin_par.Add(id_union_fila.ToString(CultureInfo.InvariantCulture))
            End If
        Next

        If uniones_sin_par.Count > 0 Then
            MsgBox("Hay uniones sin par de apriete (sin par_100 en catálogo y sin par manual)." & vbCrLf &
                   "Edite el par (doble clic en el cuadro de par, o botón Editar fila) antes de guardar." & vbCrLf &
                   "Uniones (id_union): " & String.Join(",", uniones_sin_par))
            ResumeLayout()
            Exit Sub
        End If

        ' ---------- Resolver dinamometrica: automatica o manual ----------
        ' Si auto=on, se asigna en funcion del par de cada union, la fecha y el montador.
        ' Si auto=off, se valida la dinamométrica del buscador para cada union.
        Dim map_union_dinamometrica As New Dictionary(Of Integer, String)
        ' Automatic mode assigns a dinamométrica per union from its par, the apriete date and the
        ' fitter, so a fitter is required even without production.
        If auto_dinamometrica Then
            If cod_montador <= 0 Then
                MsgBox("Para la asignación automática de dinamométrica seleccione el empleado (montador del apriete) en el buscador de empleados.")
                ResumeLayout()
                Exit Sub
            End If
            Dim cod_actual As String = ""
            For Each kvp In par_por_union
                Dim razon_union As String = ""
                ' Each call gets the code chosen for the previous union in cod_actual; an empty
                ' result stops the save with the reason returned for that union.
                Dim cod As String = BridasDinamometricasConsultas.AsignarAutomatica(funciones, kvp.Value, fecha_apriete, cod_montador, razon_union, cod_actual)

                If cod = "" Then
                    MsgBox("Unión " & kvp.Key.ToString(CultureInfo.InvariantCulture) & " (par " & kvp.Value.ToString(CultureInfo.InvariantCulture) & "): " & razon_union)
                    ResumeLayout()
                    Exit Sub
                Else
                    map_union_dinamometrica(kvp.Key) = cod
                    cod_actual = cod
                End If
            Next
            ' The summary lists each distinct code once, compared without case; the edit box shows
            ' the code only when every union got the same one.
            Dim disponibles As List(Of String) = map_union_dinamometrica.Values.Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            dinamometrica = String.Join(", ", disponibles)
            If disponibles.Count = 1 Then MostrarDinamometricaAsignada(funciones, disponibles(0))
        Else
            ' Manual: validar la seleccion para cada union usada.
            Dim id_din_sel As Integer = ObtenerIdDinamometricaSeleccionada(funciones)
            For Each kvp In par_por_union
                Dim razon_union As String = ""
                Dim codigo_final As String = ""
                If Not BridasDinamometricasConsultas.ValidarSeleccionManual(funciones, id_din_sel, kvp.Value, fecha_apriete, codigo_final, razon_union) Then
                    MsgBox("Unión " & kvp.Key.ToString(CultureInfo.InvariantCulture) & " (par " & kvp.Value.ToString(CultureInfo.InvariantCulture) & "): " & razon_union)
                    ResumeLayout()
                    Exit Sub
                End If
                map_union_dinamometrica(kvp.Key) = codigo_final
                dinamometrica = codigo_final
            Next
        End If

        ' ---------- Serie obligatoria ----------
        Dim uniones_sin_serie As New List(Of String)
        ' id_serie was turned into 0 by IFNULL in the query, so both NULL and 0 count as missing.
        For Each fila As DataRow In dt_filas_existentes.Rows
            If Convert.ToInt32(fila("id_serie"), CultureInfo.InvariantCulture) <= 0 Then
                uniones_sin_serie.Add(Convert.ToString(fila("id_union"), CultureInfo.InvariantCulture))
            End If
        Next

        If uniones_sin_serie.Count > 0 Then
            MsgBox("Hay uniones sin serie de brida (id_serie) en BD; no se puede guardar." & vbCrLf &
                   "Uniones (id_union): " & String.Join(",", uniones_sin_serie))
            ResumeLayout()
            Exit Sub
        End If

        ' ---------- Repartir uniones: sin checklist (se vinculan) vs. del checklist activo ----------
        Dim to_insert As New List(Of Hashtable)
        Dim to_update As New List(Of Hashtable)
        Dim uniones_en_otro_cl As New List(Of String)
        For Each fila As DataRow In dt_filas_existentes.Rows
            Dim id_fila As Integer = Convert.ToInt32(fila("id_datos_caracteristicas_union_bridada"), CultureInfo.InvariantCulture)
            Dim id_union As Integer = Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)
            Dim id_cl_fila As Integer = Convert.ToInt32(fila("id_check_list_bridas"), CultureInfo.InvariantCulture)
            ' Rows of another checklist are neither updated nor linked.
            If id_cl_fila > 0 AndAlso id_cl_fila <> id_check_list_bridas Then
                ' La unión ya pertenece a otro checklist → no la toca.
                Continue For
            End If
            ' Junta and dinamométrica are always written; par only when entered manually, and
            ' notes only when non-empty, so blank notes keep the stored observations.
            Dim hash As New Hashtable From {
                {"id_datos_caracteristicas_union_bridada", id_fila},
                {"id_tipo_junta", id_tipo_junta},
                {"dinamometrica", If(map_union_dinamometrica.ContainsKey(id_union), map_union_dinamometrica(id_union), dinamometrica)}
            }
            If hay_par_manual Then hash("par_apriete") = par_apriete.Value
            If notas <> "" Then hash("observaciones") = notas
            ' Rows without a checklist also get the active checklist id, so saving links them;
            ' uniones_en_otro_cl collects these newly linked unions for the message.
            If id_cl_fila <= 0 Then
                ' Sin check list previo: añadirlo al checklist activo.
                uniones_en_otro_cl.Add(id_union.ToString(CultureInfo.InvariantCulture))
                hash("id_check_list_bridas") = id_check_list_bridas
                to_insert.Add(hash)
            Else
                to_update.Add(hash)
            End If
        Next

        Dim total As Integer = to_insert.Count + to_update.Count
        If total = 0 Then
            MsgBox("Ninguna unión seleccionada pertenece al check list activo o ya está en otro check list.")
            ResumeLayout()
            Exit Sub
        End If

        Dim result As New DataTable
        ' Primero las uniones sin check list previo (incluyen id_check_list_bridas para vincularlas).
        If to_insert.Count > 0 Then
            ' Both groups go through the same update call keyed by brida row id; they differ only
            ' in the checklist id included in the linking rows.
            funciones.update_multiple_tabla(to_insert, "gstpr_wm_datos_caracteristicas_union_bridada_generales", "id_datos_caracteristicas_union_bridada", result)
        End If
        ' Después las uniones que ya estaban en el checklist activo.
        If to_update.Count > 0 Then
            funciones.update_multiple_tabla(to_update, "gstpr_wm_datos_caracteristicas_union_bridada_generales", "id_datos_caracteristicas_union_bridada", result)
        End If

        ' The grid is refreshed before the production step, so it already shows the saved data if
        ' that step fails.
        actualizar_datos_check_list_bridas()

        Dim detalle As String = "Datos guardados en " & total.ToString(CultureInfo.InvariantCulture) & " unión(es)." & vbCrLf &
                                "Dinamométrica " & If(auto_dinamometrica, "asignada automáticamente", "seleccionada") & ": " & dinamometrica & "."
        If uniones_en_otro_cl.Count > 0 Then
            detalle &= vbCrLf & "Se vincularon al check list " & uniones_en_otro_cl.Count.ToString(CultureInfo.InvariantCulture) &
                       " unión(es) sin check list previo."
        End If

        ' ---------- Pasar a produccion: fecha de apriete y montador ----------
        If aplicar_produccion Then
            Dim aviso_produccion As String = ""
            ' Runs after the brida data is saved; an error message here ends the method without
            ' the summary, but the brida changes stay.
            Dim aviso_fecha_prod As String = AplicarProduccionParAprieteYEmbridado(funciones, ids_union, fecha_apriete, cod_montador, aviso_produccion)
            If aviso_fecha_prod <> "" Then
                MsgBox(aviso_fecha_prod)
                ResumeLayout()
                Exit Sub
            End If

            detalle &= vbCrLf & "Producción: guardado par de apriete (" & fecha_apriete.ToString("dd-MM-yyyy", CultureInfo.InvariantCulture) & ") y montador (" & cod_montador.ToString(CultureInfo.InvariantCulture) & ")."
            If aviso_produccion <> "" Then detalle &= vbCrLf & aviso_produccion
        End If

        MsgBox(detalle)
        ResumeLayout()
    End Sub

    ''' <summary>
    ''' Abre un formulario de edicion de la fila seleccionada del check_list activo, precargando
    ''' par, tipo de junta, dinamometrica, dist_bridas, metodo y observaciones, y guarda los cambios.
    ''' </summary>
    Public Sub editar_fila_seleccionada_check_list(sender As Object, e As EventArgs)
        ' Edits one grid row in a modal dialog and writes the changes with one UPDATE limited to
        ' that union and the active checklist; the grid is reloaded only after a successful save.
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        ' 1) Checklist activo y fila seleccionada.
        Dim id_check_list_bridas As Integer = ResolverIdCheckListBridasActivo(funciones)
        If id_check_list_bridas <= 0 Then
            MsgBox("Seleccione un check list válido.")
            Exit Sub
        End If

        ' Only the first grid in gb_check_list is used, the one actualizar_datos_check_list_bridas
        ' leaves there.
        Dim dtg_check_list_bridas As DataGridView = Nothing
        For Each ctrl As DataGridView In funciones.ObtenerControles(Of DataGridView)(gb_check_list)
            dtg_check_list_bridas = ctrl
            Exit For
        Next

        If dtg_check_list_bridas Is Nothing OrElse dtg_check_list_bridas.CurrentRow Is Nothing OrElse Not dtg_check_list_bridas.Columns.Contains("id_union") Then
            MsgBox("Seleccione una fila del check list.")
            Exit Sub
        End If

        Dim id_union_seleccionada As Integer = 0
        If Not IsDBNull(dtg_check_list_bridas.CurrentRow.Cells("id_union").Value) Then
            id_union_seleccionada = Convert.ToInt32(dtg_check_list_bridas.CurrentRow.Cells("id_union").Value, CultureInfo.InvariantCulture)
        End If

        If id_union_seleccionada <= 0 Then
            MsgBox("No se pudo resolver la unión de la fila seleccionada.")
            Exit Sub
        End If

        ' Filtering also by checklist id confirms the selected row still belongs to the active
        ' checklist; a row from a grid of another checklist is rejected.
        Dim dt_fila_bridas As DataTable = funciones.Consulta_datatable(
            "SELECT u.cod_union, b.par_apriete, IFNULL(b.id_tipo_junta, 0) AS id_tipo_junta, " &
            "IFNULL(b.dinamometrica, '') AS dinamometrica, b.dist_bridas, IFNULL(b.metodo, '') AS metodo, " &
            "IFNULL(b.observaciones, '') AS observaciones " &
            "FROM gstpr_wm_datos_caracteristicas_union_bridada_generales b " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = b.id_union " &
            "WHERE b.f_eliminar IS NULL AND b.id_union = " & id_union_seleccionada.ToString(CultureInfo.InvariantCulture) &
            " AND b.id_check_list_bridas = " & id_check_list_bridas.ToString(CultureInfo.InvariantCulture) & " LIMIT 1")

        If dt_fila_bridas Is Nothing OrElse dt_fila_bridas.Rows.Count = 0 Then
            MsgBox("La fila seleccionada no pertenece al check list activo.")
            Exit Sub
        End If

        Dim fila As DataRow = dt_fila_bridas.Rows(0)

        ' 2) Editor con los principales campos.
        Using form_edit As New Form()
            form_edit.Text = "Editar unión " & Convert.ToString(fila("cod_union"), CultureInfo.InvariantCulture) & " del check list"
            form_edit.StartPosition = FormStartPosition.CenterParent
            form_edit.FormBorderStyle = FormBorderStyle.FixedDialog
            form_edit.MinimizeBox = False
            form_edit.MaximizeBox = False
            form_edit.Size = New Size(520, 360)

            ' Six fixed 34-pixel rows hold the fields and the seventh takes the remaining height,
            ' so the notes box spanning rows 5 and 6 grows with the dialog.
            Dim tlp_form As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 7, .Padding = New Padding(10)}
            tlp_form.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35))
            tlp_form.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 65))
            For filas As Integer = 0 To 5
                tlp_form.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
            Next
            tlp_form.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim tb_par_edicion As New TextBox() With {.Dock = DockStyle.Fill, .Text = If(IsDBNull(fila("par_apriete")), "", Convert.ToDecimal(fila("par_apriete"), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))}
            Dim cb_tipo_junta_edic As New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
            For Each junta_txt As String In funciones.consulta_lista_string("SELECT id_tipo_junta AS id, tipo_junta AS cod FROM gstpr_wm_bridas_tipos_juntas")
                cb_tipo_junta_edic.Items.Add(junta_txt)
            Next
            Dim id_tipo_junta_actual As Integer = Convert.ToInt32(fila("id_tipo_junta"), CultureInfo.InvariantCulture)
            For item_index_junta As Integer = 0 To cb_tipo_junta_edic.Items.Count - 1
                ' Items are matched by their leading "(id)" text; a junta id of 0 matches none and
                ' the combo stays unselected.
                If Convert.ToString(cb_tipo_junta_edic.Items(item_index_junta)).StartsWith("(" & id_tipo_junta_actual.ToString(CultureInfo.InvariantCulture) & ")") Then
                    cb_tipo_junta_edic.SelectedIndex = item_index_junta
                    Exit For
                End If
            Next
            ' Combo de dinamométrica: primero la opción que conserva la actual + todas las vigentes.
            ' Si la fila ya tiene dinamometrica, se selecciona en el combo.
            Dim cb_dinam_edic As New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
            ' Index 0 means keep the stored dinamométrica; nothing about dinamométrica is written
            ' when it stays selected.
            cb_dinam_edic.Items.Add("(automática al guardar)")
            cb_dinam_edic.SelectedIndex = 0
            Dim dinam_actual_edic As String = Convert.ToString(fila("dinamometrica"), CultureInfo.InvariantCulture).Trim()
            For Each dinam_txt As String In funciones.consulta_lista_string(BridasDinamometricasConsultas.SqlListaVigentesSelector())
                cb_dinam_edic.Items.Add(dinam_txt)
                ' The stored code is matched as ") code " inside an item, so only an item
                ' containing the full code followed by a space is preselected.
                If dinam_actual_edic <> "" AndAlso Convert.ToString(dinam_txt).Contains(") " & dinam_actual_edic & " ") Then
                    cb_dinam_edic.SelectedIndex = cb_dinam_edic.Items.Count - 1
                End If
            Next
            Dim tb_dist_bridas_edic As New TextBox() With {.Dock = DockStyle.Fill, .Text = If(IsDBNull(fila("dist_bridas")), "", Convert.ToDecimal(fila("dist_bridas"), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))}
            Dim tb_metodo_edic As New TextBox() With {.Dock = DockStyle.Fill, .MaxLength = 30, .Text = Convert.ToString(fila("metodo"), CultureInfo.InvariantCulture)}
            Dim tb_obs_edic As New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .Text = Convert.ToString(fila("observaciones"), CultureInfo.InvariantCulture)}

            Dim fila_tlp As Integer = 0
            Dim pares_filas As Object()() = {
                New Object() {"Par de apriete (N·m)", tb_par_edicion},
                New Object() {"Tipo de junta", cb_tipo_junta_edic},
                New Object() {"Dinamométrica", cb_dinam_edic},
                New Object() {"Dist. bridas", tb_dist_bridas_edic},
                New Object() {"Método", tb_metodo_edic},
                New Object() {"Notas", tb_obs_edic}
            }
            For Each par_fila In pares_filas
                tlp_form.Controls.Add(New Label() With {.Text = CStr(par_fila(0)), .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, fila_tlp)
                tlp_form.Controls.Add(DirectCast(par_fila(1), Control), 1, fila_tlp)
                fila_tlp += 1
            Next
            ' Notas con dos filas de alto.
            tlp_form.SetRowSpan(tb_obs_edic, 2)

            Dim panel_botones_edic As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .FlowDirection = FlowDirection.RightToLeft, .Height = 40, .Padding = New Padding(6)}
            Dim btn_cancelar_edic As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel, .AutoSize = True}
            Dim btn_guardar_edic As New Button() With {.Text = "Guardar", .DialogResult = DialogResult.OK, .AutoSize = True}
            panel_botones_edic.Controls.Add(btn_cancelar_edic)
            panel_botones_edic.Controls.Add(btn_guardar_edic)

            form_edit.Controls.Add(tlp_form)
            form_edit.Controls.Add(panel_botones_edic)
            form_edit.AcceptButton = btn_guardar_edic
            form_edit.CancelButton = btn_cancelar_edic

            ' Any result other than OK, including closing the window, leaves the Using block
            ' without writing or reloading.
            If form_edit.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' 3) Guardado de la fila con los datos editados.
            Dim asignaciones As New List(Of String)
            Dim par_final_str As String = tb_par_edicion.Text.Trim()
            ' An empty par box writes NULL; a comma is read as the decimal point, so "12,5"
            ' becomes 12.5.
            If par_final_str = "" Then
                asignaciones.Add("par_apriete = NULL")
            Else
                Dim par_num As Decimal
                If Not Decimal.TryParse(par_final_str.Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, par_num) Then
                    MsgBox("Par de apriete no numérico.")
                    Exit Sub
                End If
                asignaciones.Add("par_apriete = " & par_num.ToString(CultureInfo.InvariantCulture))
            End If
            ' Junta is written only when an item with an "(id)" part is selected.
            If cb_tipo_junta_edic.SelectedIndex >= 0 AndAlso Convert.ToString(cb_tipo_junta_edic.SelectedItem).Contains(")") Then
                asignaciones.Add("id_tipo_junta = " & funciones.id_dato(Convert.ToString(cb_tipo_junta_edic.SelectedItem)))
            End If
            ' Dinamométrica: si se selecciona una (índice > 0) se valida con el par y la fecha
            ' y se guarda; con la opción 0 se conserva la anterior.
            If cb_dinam_edic.SelectedIndex > 0 Then
                Dim id_din_seleccionada As Integer = Convert.ToInt32(funciones.id_dato(Convert.ToString(cb_dinam_edic.SelectedItem)), CultureInfo.InvariantCulture)
                Dim codigo_final_edic As String = ""
                Dim razon_edic As String = ""
                Dim par_for_val As Decimal = 0D
                ' An empty or invalid par leaves par_for_val at 0, which is what the dinamométrica
                ' validation then receives.
                Decimal.TryParse(par_final_str.Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, par_for_val)
                If Not BridasDinamometricasConsultas.ValidarSeleccionManual(funciones, id_din_seleccionada, par_for_val, ObtenerFechaCheckList(funciones), codigo_final_edic, razon_edic) Then
                    MsgBox(razon_edic)
                    Exit Sub
                End If
                ' Stores the code returned by the validation, with quotes doubled for the SQL
                ' literal.
                asignaciones.Add("dinamometrica = '" & codigo_final_edic.Replace("'", "''") & "'")
            End If
            Dim dist_str_edic = tb_dist_bridas_edic.Text.Trim()
            If dist_str_edic = "" Then
                asignaciones.Add("dist_bridas = NULL")
            Else
                Dim dist_num As Decimal
                If Not Decimal.TryParse(dist_str_edic.Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, dist_num) Then
                    MsgBox("Dist. bridas no numérica.")
                    Exit Sub
                End If
                asignaciones.Add("dist_bridas = " & dist_num.ToString(CultureInfo.InvariantCulture))
            End If
            ' Blank method and notes are stored as NULL; otherwise the trimmed text with quotes
            ' doubled.
            asignaciones.Add("metodo = " & If(tb_metodo_edic.Text.Trim() = "", "NULL", "'" & tb_metodo_edic.Text.Trim().Replace("'", "''") & "'"))
            asignaciones.Add("observaciones = " & If(tb_obs_edic.Text.Trim() = "", "NULL", "'" & tb_obs_edic.Text.Trim().Replace("'", "''") & "'"))

            ' Every collected assignment goes into a single UPDATE, so either all edited fields
            ' are written or none.
            funciones.ejecutar_update("UPDATE gstpr_wm_datos_caracteristicas_union_bridada_generales SET " & String.Join(", ", asignaciones) &
                                      " WHERE f_eliminar IS NULL AND id_union = " & id_union_seleccionada.ToString(CultureInfo.InvariantCulture) &
                                      " AND id_check_list_bridas = " & id_check_list_bridas.ToString(CultureInfo.InvariantCulture) & ";")
        End Using

        actualizar_datos_check_list_bridas()
    End Sub

    ''' <summary>
    ''' Quita del check list activo (baja en BD de la fila de brida) las uniones seleccionadas
    ''' en gb_uniones que pertenecen a ese check list.
    ''' </summary>
    Public Sub quitar_uniones_check_list_bridas(sender As Object, e As EventArgs)
        ' Removes the selected unions from the active checklist by soft-deleting their brida rows
        ' there, after the user confirms the list of affected codes.
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim id_check_list_bridas As Integer = ResolverIdCheckListBridasActivo(funciones)
        If id_check_list_bridas <= 0 Then
            MsgBox("Seleccione un check list válido.")
            Exit Sub
        End If

        Dim ids_union As List(Of Integer) = ObtenerIdsUnionesSeleccionadasCheckList(funciones)
        If ids_union.Count = 0 Then
            MsgBox("Seleccione al menos una unión para quitar del check list.")
            Exit Sub
        End If

        ' Sólo se consideran las uniones que pertenecen al checklist activo.
        Dim ids_union_in As String = String.Join(",", ids_union)
        ' Only unions with a live brida row in the active checklist are listed; the count and
        ' codes in the confirmation come from this query.
        Dim nombres_union_en_cl As List(Of String) = funciones.consulta_lista_string(
            "SELECT u.id_union AS id, u.cod_union AS cod FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales b ON b.id_union = u.id_union " &
            "AND b.f_eliminar IS NULL AND b.id_check_list_bridas = " & id_check_list_bridas.ToString(CultureInfo.InvariantCulture) &
            " WHERE u.f_eliminar IS NULL AND u.id_union IN (" & ids_union_in & ")")

        If nombres_union_en_cl Is Nothing OrElse nombres_union_en_cl.Count = 0 Then
            MsgBox("Ninguna de las uniones seleccionadas pertenece al check list activo.")
            Exit Sub
        End If

        Dim confirmacion As MsgBoxResult = MsgBox("Se quitarán del check list (baja en BD de la fila de brida) " &
                                                  nombres_union_en_cl.Count.ToString(CultureInfo.InvariantCulture) &
                                                  " unión(es):" & vbCrLf & String.Join(", ", nombres_union_en_cl) & vbCrLf & vbCrLf &
                                                  "¿Continuar?", MsgBoxStyle.YesNo, "Quitar uniones del check list")
        ' Any answer other than Yes leaves the database untouched.
        If confirmacion <> MsgBoxResult.Yes Then Exit Sub

        ' The WHERE repeats the checklist and live-row conditions, so selected unions outside the
        ' checklist are not affected.
        Dim sql_quitar As String = "UPDATE gstpr_wm_datos_caracteristicas_union_bridada_generales SET f_eliminar = Now(), e_eliminar = " & _auth_id &
                                   " WHERE f_eliminar IS NULL AND id_check_list_bridas = " & id_check_list_bridas.ToString(CultureInfo.InvariantCulture) &
                                   " AND id_union IN (" & ids_union_in & ");"
        funciones.ejecutar_update(sql_quitar)

        actualizar_datos_check_list_bridas()
        ' The union buttons are rebuilt from the database after the removal.
        crear_tlp_uniones()
        MsgBox("Se han quitado " & nombres_union_en_cl.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) del check list.")
    End Sub

    ''' <summary>
    ''' Returns False when the checkbox is not found, so production is only touched when it exists
    ''' and is ticked.
    ''' </summary>
    Private Function ObtenerFlagPasarProduccion(funciones As Funciones) As Boolean
        For Each ctrl As Control In funciones.ObtenerControles(Of CheckBox)(Me)
            If String.Equals(ctrl.Name, "chk_pasar_produccion", StringComparison.OrdinalIgnoreCase) Then
                Return DirectCast(ctrl, CheckBox).Checked
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns only the date part of the picker; Date.MinValue signals that no picker was found.
    ''' </summary>
    Private Function ObtenerFechaCheckList(funciones As Funciones) As Date
        For Each ctrl As Control In funciones.ObtenerControles(Of DateTimePicker)(Me)
            If String.Equals(ctrl.Name, "dtp_check_list", StringComparison.OrdinalIgnoreCase) Then
                Return DirectCast(ctrl, DateTimePicker).Value.Date
            End If
        Next
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Reads the fitter id from the "(id) name" text of tb_empleado inside gb_empleados; -1 when
    ''' either control is missing, the text lacks parentheses or the id is not positive.
    ''' </summary>
    Private Function ObtenerCodMontadorSeleccionado(funciones As Funciones) As Integer
        Dim gb_empleados As GroupBox = Nothing
        For Each ctrl As Control In funciones.ObtenerControles(Of GroupBox)(Me)
            If String.Equals(ctrl.Name, "gb_empleados", StringComparison.OrdinalIgnoreCase) Then
                gb_empleados = DirectCast(ctrl, GroupBox)
                Exit For
            End If
        Next

        If gb_empleados Is Nothing Then Return -1
        For Each ctrl_tb As Control In funciones.ObtenerControles(Of TextBox)(gb_empleados)
            If String.Equals(ctrl_tb.Name, "tb_empleado", StringComparison.OrdinalIgnoreCase) Then
                Dim texto As String = DirectCast(ctrl_tb, TextBox).Text
                If texto IsNot Nothing AndAlso texto.Contains("(") AndAlso texto.Contains(")") Then
                    Dim cod As String = funciones.id_dato(texto)
                    If cod > 0 Then Return CInt(cod)
                End If
                Exit For
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Returns an empty string when every apriete date is on or after the union's embridado date,
    ''' otherwise a message listing the offending union ids.
    ''' </summary>
    Private Function ValidarFechaAprieteVsEmbridado(funciones As Funciones, idsUnion As List(Of Integer), fechaApriete As Date) As String
        If idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return ""
        Dim ids_in As String = String.Join(",", idsUnion)
        Dim dt As DataTable = funciones.Consulta_datatable("SELECT id_union, fecha_embridado FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union IN (" & ids_in & ")")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ""
        Dim errores As New List(Of String)
        For Each fila As DataRow In dt.Rows
            ' Unions without a production row or without an embridado date are not checked.
            If fila Is Nothing OrElse IsDBNull(fila("fecha_embridado")) Then Continue For
            Dim fecha_embridado As Date = Convert.ToDateTime(fila("fecha_embridado"), CultureInfo.InvariantCulture).Date
            ' Example: embridado one day after the apriete date fails; the same day passes,
            ' because only the date parts are compared.
            If fechaApriete.Date < fecha_embridado Then
                errores.Add(Convert.ToString(fila("id_union"), CultureInfo.InvariantCulture))
            End If
        Next
        If errores.Count = 0 Then Return ""
        Return "Hay uniones con fecha de embridado posterior a la de par de apriete." & vbCrLf &
               "Regla: par de apriete debe ser igual o superior a embridado." & vbCrLf &
               "Uniones: " & String.Join(",", errores)
    End Function

    ''' <summary>
    ''' Writes fitter and apriete date to production for each union, recalculates the spool stages
    ''' and then moves the unions to the apretado state; aviso carries the state summary and the
    ''' return value carries an error or "".
    ''' </summary>
    Private Function AplicarProduccionParAprieteYEmbridado(funciones As Funciones, idsUnion As List(Of Integer), fechaApriete As Date, codMontador As Integer, ByRef aviso As String) As String
        aviso = ""
        If idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return ""
        If codMontador <= 0 Then Return "Montador inválido."
        If fechaApriete = Nothing Then Return "Fecha de par de apriete inválida."

        Dim ids_in As String = String.Join(",", idsUnion)
        Dim dt_prod As DataTable = funciones.Consulta_datatable(
            "SELECT id_datos_produccion_union, id_union, fecha_embridado " &
            "FROM gstpr_wm_datos_produccion_union " &
            "WHERE f_eliminar IS NULL AND id_union IN (" & ids_in & ")")
        Dim map_prod_by_union As New Dictionary(Of Integer, DataRow)
        If dt_prod IsNot Nothing Then
            For Each fila As DataRow In dt_prod.Rows
                Dim id_union As Integer = Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)
                ' Only the first live production row of each union is kept, so a union with two
                ' rows is updated through one of them.
                If Not map_prod_by_union.ContainsKey(id_union) Then map_prod_by_union.Add(id_union, fila)
            Next
        End If

        Dim to_update_sin_embridado As New List(Of Hashtable)
        Dim to_update_con_embridado As New List(Of Hashtable)
        Dim to_insert As New List(Of Hashtable)

        For Each id_union As Integer In idsUnion
            If map_prod_by_union.ContainsKey(id_union) Then
                Dim fila = map_prod_by_union(id_union)
                Dim hash_update As New Hashtable From {
                    {"id_datos_produccion_union", Convert.ToInt32(fila("id_datos_produccion_union"), CultureInfo.InvariantCulture)},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }
                ' Every existing row gets fitter and apriete date; e_crear and f_crear are also
                ' rewritten on update.
                hash_update("mont_apriete1") = codMontador
                hash_update("fecha_apriete") = fechaApriete
                ' An existing row without an embridado date also receives fitter and embridado
                ' date equal to the apriete date, keeping the rule that apriete is never before
                ' embridado.
                If IsDBNull(fila("fecha_embridado")) Then
                    hash_update("montador1") = codMontador
                    hash_update("fecha_embridado") = fechaApriete
                    to_update_con_embridado.Add(hash_update)
                Else
                    to_update_sin_embridado.Add(hash_update)
                End If
            Else
                ' Unions without a production row get a new one with both embridado and apriete
                ' set to the same date and fitter.
                Dim hash_insert As New Hashtable From {
                    {"id_union", id_union},
                    {"e_crear", _auth_id},
                    {"f_crear", Now},
                    {"mont_apriete1", codMontador},
                    {"fecha_apriete", fechaApriete},
                    {"montador1", codMontador},
                    {"fecha_embridado", fechaApriete}
                }
                to_insert.Add(hash_insert)
            End If
        Next

        If to_update_sin_embridado.Count > 0 Then funciones.update_insert_select_multiple_tabla(to_update_sin_embridado, "gstpr_wm_datos_produccion_union", "id_datos_produccion_union")
        If to_update_con_embridado.Count > 0 Then funciones.update_insert_select_multiple_tabla(to_update_con_embridado, "gstpr_wm_datos_produccion_union", "id_datos_produccion_union")
        If to_insert.Count > 0 Then funciones.insert_multiple_tabla(to_insert, "gstpr_wm_datos_produccion_union")

        ' Recalcular las etapas de los tramos afectados; un fallo aquí no impide el guardado.
        Try
            Dim uniones_str_recalc As New List(Of String)
            For Each id_union_recalc As Integer In idsUnion
                uniones_str_recalc.Add(id_union_recalc.ToString(CultureInfo.InvariantCulture))
            Next
            SpoolEtapasRecalc.RecalcularTramosPorUniones(uniones_str_recalc,
                                                         _auth_id,
                                                         "BRIDADA_PRODUCCION")
        Catch
        End Try

        Return ActualizarEstadoFabricacionApretado(funciones, idsUnion, aviso)
    End Function

    ''' <summary>
    ''' Pasa las uniones al estado de fabricación "apretado":
    ''' - las que ya están apretadas no se tocan;
    ''' - las bridadas o sin estado pasan a apretado;
    ''' - las que están en otro estado solo pasan si desbloqueo_estado lo permite.
    ''' En aviso se devuelve el resumen para el usuario; el retorno es "" o el error.
    ''' </summary>
    Private Function ActualizarEstadoFabricacionApretado(funciones As Funciones, idsUnion As List(Of Integer), ByRef aviso As String) As String
        ' Classifies each union by its current fabrication state: already apretado, bridado or no
        ' state, or anything else; only the last group goes through the unlock check before being
        ' set to apretado.
        aviso = ""
        If funciones Is Nothing Then Return "Funciones no disponible."
        If idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return ""

        ' Algunos orígenes tienen gstpr_wm_estados_fabricacion sin f_eliminar; se adapta.
        Dim tiene_f_eliminar As Boolean = False
        Try
            ' Counts the f_eliminar column in the schema of the current database; any failure
            ' means the column is treated as absent and no deletion filter is used on the state
            ' catalogue.
            tiene_f_eliminar = Convert.ToInt32(If(funciones.Consulta_string(
                "SELECT COUNT(*) AS n FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND " &
                "TABLE_NAME = 'gstpr_wm_estados_fabricacion' AND COLUMN_NAME = 'f_eliminar'", "n"), "0"), CultureInfo.InvariantCulture) > 0
        Catch
            tiene_f_eliminar = False
        End Try
        Dim where_del As String = If(tiene_f_eliminar, " AND f_eliminar IS NULL ", " ")

        ' Without an apretado id nothing is changed and the message is returned as an error.
        Dim id_estado_apretado As Integer = ResolverIdEstadoFabricacion(funciones, "apretado", where_del)
        If id_estado_apretado <= 0 Then
            Return "No se pudo resolver el estado de fabricación 'apretado' en catálogo (gstpr_wm_estados_fabricacion)."
        End If
        Dim id_estado_bridado As Integer = ResolverIdEstadoFabricacion(funciones, "bridado", where_del)

        ' Recuperar el estado actual de cada unión.
        Dim map_estado_union As New Dictionary(Of Integer, Integer)
        Dim dt_estado_reg As DataTable = funciones.Consulta_datatable(
            "SELECT id_union, IFNULL(id_estado_fabricacion, 0) AS id_estado_fabricacion " &
            "FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union IN (" & String.Join(",", idsUnion) & ")")
        If dt_estado_reg IsNot Nothing Then
            For Each fila As DataRow In dt_estado_reg.Rows
                Dim id_union_estado As Integer = Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)
                ' A union with several live state rows keeps the last one read.
                map_estado_union(id_union_estado) = Convert.ToInt32(fila("id_estado_fabricacion"), CultureInfo.InvariantCulture)
            Next
        End If

        Dim uniones_sin_cambio As Integer = 0
        Dim uniones_a_apretado As New List(Of Integer)
        Dim uniones_candidatas As New List(Of Integer)
        For Each id_union As Integer In idsUnion
            Dim estado_actual As Integer = 0
            ' A union without a state row keeps 0 and is moved straight to apretado.
            map_estado_union.TryGetValue(id_union, estado_actual)

            If estado_actual = id_estado_apretado Then
                ' Ya estaba apretada: no se toca.
                uniones_sin_cambio += 1
            ElseIf estado_actual = id_estado_bridado OrElse estado_actual = 0 Then
                ' Estaba bridada o sin registro: pasa a apretada.
                uniones_a_apretado.Add(id_union)
            Else
                ' Otro estado: se comprueba el bloqueo antes de dejarla apretada.
                uniones_candidatas.Add(id_union)
            End If
        Next

        ' Las candidatas que desbloqueo_estado permite pasan a apretado; el resto queda bloqueado.
        Dim uniones_bloqueadas As New List(Of Integer)
        If uniones_candidatas.Count > 0 Then
            Dim ids_para_desbloqueo As List(Of String) = uniones_candidatas.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)).ToList()
            ' desbloqueo_estado receives the candidate ids as strings; only numeric positive ids
            ' in its answer count as allowed.
            Dim lista_desbloqueada As List(Of String) = funciones.desbloqueo_estado("gstpr_wm_estados_fabricacion", id_estado_apretado, ids_para_desbloqueo)
            Dim ids_desbloqueados As New HashSet(Of Integer)
            If lista_desbloqueada IsNot Nothing Then
                For Each item_id As String In lista_desbloqueada
                    Dim id_num As Integer = -1
                    If Integer.TryParse(Convert.ToString(item_id, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, id_num) AndAlso id_num > 0 Then
                        ids_desbloqueados.Add(id_num)
                    End If
                Next
            End If

            For Each id_union_cand As Integer In uniones_candidatas
                If ids_desbloqueados.Contains(id_union_cand) Then
                    uniones_a_apretado.Add(id_union_cand)
                Else
                    uniones_bloqueadas.Add(id_union_cand)
                End If
            Next
        End If

        For Each id_union_upd As Integer In uniones_a_apretado
            If id_union_upd > 0 Then
                ' Adds the apretado state for each union in the list; ids of 0 or less are
                ' skipped.
                funciones.wm_anadir_estado(3, id_union_upd, -1, id_estado_apretado, -1, -1)
            End If
        Next

        ' Avisos de situación para el usuario.
        Dim avisos_cambio As New List(Of String)
        If uniones_sin_cambio > 0 Then avisos_cambio.Add(uniones_sin_cambio.ToString(CultureInfo.InvariantCulture) & " unión(es) ya estaban en estado 'apretado' (sin cambios).")
        If uniones_bloqueadas.Count > 0 Then avisos_cambio.Add("Sin cambio de estado por reglas de bloqueo (id_union): " & String.Join(",", uniones_bloqueadas) & ".")

        ' The summary lists unions that were already apretado and unions kept by the lock rules;
        ' an empty summary means every union moved.
        aviso = String.Join(vbCrLf, avisos_cambio)
        Return ""
    End Function

    Private Shared Function ResolverIdEstadoFabricacion(funciones As Funciones, codEstado As String, whereDel As String) As Integer
        ' The state code is compared with the lowercased catalogue code, so callers pass it in
        ' lowercase.
        Dim qry As String = funciones.Consulta_string(
            "SELECT id_estado_fabricacion FROM gstpr_wm_estados_fabricacion WHERE LOWER(cod_estado_fabricacion) = '" & codEstado & "' " & whereDel &
            "LIMIT 1", "id_estado_fabricacion")
        Dim resultado As Integer = -1
        If qry Is Nothing Then qry = ""
        ' Integer.TryParse sets resultado to 0 when the text is empty or not numeric, so a missing
        ' state gives 0 rather than -1; callers test for values of 0 or less.
        Integer.TryParse(qry.Trim(), resultado)
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the id in the first "id_check_list_bridas" box of the toolbar whose text contains
    ''' ")", or -1.
    ''' </summary>
    Private Function ResolverIdCheckListBridasActivo(funciones As Funciones) As Integer
        Dim tlp As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_check_list_bridas" Then
                tlp = DirectCast(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next

        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(tlp)
            If ctrl.Name = "id_check_list_bridas" AndAlso ctrl.Text.Contains(")") Then
                Return Convert.ToInt32(funciones.id_dato(ctrl.Text), CultureInfo.InvariantCulture)
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Collects the ids of union buttons marked with AccessibleDescription 1 in tlp_uniones; ids of
    ''' 0 or less are dropped and an empty list means nothing is selected.
    ''' </summary>
    Private Function ObtenerIdsUnionesSeleccionadasCheckList(funciones As Funciones) As List(Of Integer)
        Dim ids As New List(Of Integer)
        Dim tlp_u As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            If ctrl.Name = "tlp_uniones" Then
                tlp_u = DirectCast(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(tlp_u)
            If ctrl.AccessibleDescription = 1 Then
                Dim id_val As Integer = Convert.ToInt32(funciones.id_dato(ctrl.Text), CultureInfo.InvariantCulture)
                If id_val > 0 Then ids.Add(id_val)
            End If
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Lee los TextBox del tlp_datos_check_list_bridas para obtener par_apriete (si lo hay),
    ''' id_tipo_junta, dinamometrica y notas. Devuelve False si no se localiza el tlp o si no
    ''' hay ningún dato.
    ''' </summary>
    Private Function LeerCamposDatosBridasCheckList(funciones As Funciones, ByRef parApriete As Nullable(Of Decimal), ByRef idTipoJunta As Integer, ByRef dinamometrica As String, ByRef notas As String) As Boolean
        ' All outputs are reset first, so a missing or empty control leaves its value at the
        ' neutral default the save checks rely on.
        parApriete = Nothing
        idTipoJunta = 0
        dinamometrica = ""
        notas = ""

        Dim tlp_datos As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctrl.Name = "tlp_datos_check_list_bridas" Then
                tlp_datos = DirectCast(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next

        ' The panel variable starts as an unnamed new table, so an empty Name means the real panel
        ' was not found.
        If tlp_datos Is Nothing OrElse tlp_datos.Name = "" Then Return False

        For Each ctrl As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_datos)
            Select Case ctrl.Name
                Case "tb_par_de_apriete"
                    Dim par_txt As String = ctrl.Text.Trim()
                    Dim par_val As Decimal
                    ' A comma is read as the decimal point, so "85,5" gives 85.5; an unparsable
                    ' text leaves par without a value.
                    If par_txt <> "" AndAlso Decimal.TryParse(par_txt.Replace(","c, "."c), NumberStyles.Any, CultureInfo.InvariantCulture, par_val) Then
                        parApriete = par_val
                    End If
                Case "id_tipo_junta"
                    If ctrl.Text.Contains(")") Then
                        idTipoJunta = Convert.ToInt32(funciones.id_dato(ctrl.Text), CultureInfo.InvariantCulture)
                    End If
                Case "tb_dinamometrica"
                    dinamometrica = ctrl.Text.Trim()
                Case "tb_notas"
                    notas = ctrl.Text.Trim()
            End Select
        Next

        ' True when at least one field produced a value.
        Return parApriete.HasValue OrElse idTipoJunta > 0 OrElse dinamometrica <> "" OrElse notas <> ""
    End Function
    ''' <summary>
    ''' Reruns a button search: the query in the clicked button's Tag is executed, with any "XXX"
    ''' replaced by the search text, and the "BTT" button table in tlp_divisor is replaced by a new
    ''' one built from the results, in the same cell.
    ''' </summary>
    Public Sub filtrar_botones(sender As Object, e As EventArgs)
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funciones_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim boton As New Button
        boton = sender
        Dim textobox_buscador As New TextBox
        Dim tag As String = boton.Tag
        ' The search box is the first TextBox in the button's parent container.
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(boton.Parent)
            textobox_buscador = ctrl
            Exit For
        Next
        Dim tlp_botones_consulta As New TableLayoutPanel
        Dim gb_tlp_consulta As New GroupBox
        gb_tlp_consulta = funciones.gb_padre(textobox_buscador)
        Dim tlp_divisor As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_tlp_consulta)
            If ctrl.Name = "tlp_divisor" Then
                tlp_divisor = ctrl
                Exit For
            End If
        Next
        Dim columnas = 1
        Dim color = 30
        Dim nombre = ""
        Dim columna = 1
        Dim fila = 1
        Dim columnabt As Integer
        Dim filabt As Integer
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_tlp_consulta)
            If ctrl.Tag = "BTT" Then
                tlp_botones_consulta = ctrl
                ' IIf evaluates both branches, which here are plain values; a table with zero
                ' columns falls back to one column.
                columnas = IIf(tlp_botones_consulta.ColumnCount = 0, columnas, tlp_botones_consulta.ColumnCount)
                nombre = tlp_botones_consulta.Name
                color = color
                columna = 1
                fila = 14
                columnabt = tlp_divisor.GetPositionFromControl(tlp_botones_consulta).Column
                filabt = tlp_divisor.GetPositionFromControl(tlp_botones_consulta).Row
                ' The old table's cell position is saved first so the new table can be placed
                ' exactly where it was.
                tlp_divisor.Controls.Remove(tlp_divisor.GetControlFromPosition(columnabt, filabt))
                Exit For
            End If
        Next
        Dim todos_datos_control As New List(Of String)
        Dim tag_consulta As String
        If boton.Tag.ToString.Contains("XXX") = True Then
            ' Example: searching for O'R\1 turns "XXX" into O''R\\1, doubling quotes and
            ' backslashes for the SQL literal.
            tag_consulta = boton.Tag.ToString.Replace("XXX", textobox_buscador.Text.Replace("\", "\\").Replace("'", "''"))
            todos_datos_control = funciones.consulta_lista_string(tag_consulta)
        Else
            todos_datos_control = funciones.consulta_lista_string(boton.Tag)
        End If

        ' With no results an empty button table takes the old one's cell, so the next search finds it.
        If todos_datos_control.Count <> 0 Then
            ' The new table gets the old one's name and spans every column of tlp_divisor.
            tlp_botones_consulta = funciones_tlp.crear_tlp_botones(todos_datos_control, columnas, nombre, color, columna, fila)
            tlp_divisor.Controls.Add(tlp_botones_consulta, columnabt, filabt)
            tlp_divisor.SetColumnSpan(tlp_botones_consulta, tlp_divisor.ColumnCount)
            Dim dummy_col As Integer = agregar_eventos_button_btt(gb_tlp_consulta)
        Else
            tlp_botones_consulta = funciones_tlp.crear_tlp(columnas, 1, nombre, 1)
            tlp_botones_consulta.Tag = "BTT"
            tlp_divisor.Controls.Add(tlp_botones_consulta, columnabt, filabt)
            tlp_divisor.SetColumnSpan(tlp_botones_consulta, tlp_divisor.ColumnCount)
        End If
        Dim ensayos = New Ensayos(_asunto, _auth_id, _id_cliente)
        Dim gestion_iso = New Gestion_Isometricos(_asunto, _auth_id, _id_cliente)
        Dim gestion_uniones = New Gestion_Uniones(_asunto, _auth_id, _id_cliente)

        Select Case gb_tlp_consulta.Name
            Case "gb_isometricos_iso"
                ' Only in the isometric management groupbox, the owning form refreshes its data
                ' panel after the search.
                DirectCast(gb_tlp_consulta.FindForm(), Gestion_Isometricos).llenar_gb_datos_isometricos()
        End Select

        ' Asignar la consulta al boton de busqueda
        Dim tlp As New TableLayoutPanel
        For Each ctrl As Control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_tlp_consulta)
            If ctrl.Tag = "LUPA" Then
                tlp = ctrl
                Exit For
            End If
        Next
        For Each ctrl As Control In funciones.ObtenerControles(Of Button)(tlp)
            If ctrl.Name = "bt_buscar" Then
                ' The search button in the "LUPA" table gets back the original Tag, still
                ' containing "XXX", so the next search can substitute new text again.
                ctrl.Tag = tag
                Exit For
            End If
        Next
    End Sub
#End Region
#Region "Subir documento"
    ''' <summary>
    ''' Uploads a document tied to the active checklist: the clicked button's Tag gives the document
    ''' manager id, the database says which text field is the principal key, and that field's id is
    ''' sent with the upload.
    ''' </summary>
    Public Async Sub subir_documento_check_list(sender As Button, e As EventArgs)
        Dim funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        ' Localizamos el botón que ha enviado el click
        Dim boton_tlp = New Button
        boton_tlp = sender
        Dim dic_datos_insert As New Hashtable
        Dim id_tlp_subir_archivo As Integer = boton_tlp.Tag
        Dim tlp_check_list_bridas_excel As New TableLayoutPanel
        Dim tb_id_check_list_bridas As New TextBox
        Dim gestor_documental = New GestorDocumental(_asunto, _auth_id, _id_cliente, id_tlp_subir_archivo)
        Dim id_gestordocumental As Integer
        Dim tabla_upload As String
        Dim id_ruta As Integer

        Dim datos_gestordocumental As New Hashtable

        ' Reads id_gestordocumental, tabla_upload and id_ruta from the key-value entries returned
        ' for this manager id; entries with other keys are ignored.
        For Each dicc_columnas In funciones.consulta_id_gestordocumental(id_tlp_subir_archivo)
            Dim valor_columna As DictionaryEntry = If(dicc_columnas Is Nothing, New DictionaryEntry(), CType(dicc_columnas, DictionaryEntry))
            Dim columna = valor_columna
            If columna.Key = "id_gestordocumental" Then
                id_gestordocumental = columna.Value
            ElseIf columna.Key = "tabla_upload" Then
                tabla_upload = columna.Value
            ElseIf columna.Key = "id_ruta" Then
                id_ruta = columna.Value
            End If
        Next

        Dim gb_padre As New GroupBox
        ' The button sits in the toolbar table, so its grandparent is the groupbox searched for
        ' the principal field.
        gb_padre = boton_tlp.Parent.Parent

        Dim name_campo = funciones.Consulta_string("SELECT cod_campo FROM gestorDocumental_gestion_upload_campos WHERE is_principal = '1' AND f_eliminar IS NULL " & vbCrLf &
                                                   "AND id_gestordocumental = " & id_gestordocumental & " LIMIT 1;", "cod_campo")
        ' Every TextBox whose Name equals the principal field is checked, and the last match wins.
        For Each ctrl As Control In funciones.ObtenerControles(Of TextBox)(gb_padre)
            If ctrl.Name = name_campo Then
                tb_id_check_list_bridas = ctrl
            End If
        Next

        ' The value stored is the id from the box's "(id) cod" text, so a checklist must be
        ' selected before uploading.
        Dim valor_bd As String = funciones.id_dato(tb_id_check_list_bridas.Text)

        dic_datos_insert.Add(name_campo, valor_bd)

        ' A -1 result from the upload is reported as cancelled by the user; any other result as
        ' uploaded.
        If gestor_documental.subir_documento(dic_datos_insert, 1) = -1 Then
            MsgBox("Proceso cancelado por el usuario.")
        Else
            MsgBox("Documento subido.")
        End If

    End Sub

#End Region
End Class
