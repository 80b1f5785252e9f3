' Builds a maximized configuration screen that links price-list lines (preciario) to combinations
' of piping characteristics, equipment types, task types, unit-of-measure groups and a
' coefficient, then saves those links or soft-deletes them in the database. The Load handler fills
' one group box per characteristic with button panels made by Funciones_crear_tlp. Each
' characteristic panel is tagged with its id in AccessibleDescription, so later handlers find it
' by walking the form's TableLayoutPanels. Buttons mark selection with AccessibleDescription "1",
' or with Tag 1 in the unit-of-measure panels, and the contar_* handlers turn the status buttons
' in the preciario box green or dark red from those marks. The save and delete handlers read the
' same marks, refuse to run while the combination status is dark red, and turn the selections into
' insert rows or an UPDATE filter.
Imports System.ComponentModel.Design
Imports iTextSharp.text.pdf.qrcode
Imports MySqlConnector

Public Class Configurador_dia_sch_mat
    Inherits Form
    ''' <summary>
    ''' _id_cliente, _asunto and _auth_id are passed to every Funciones and Funciones_crear_tlp
    ''' helper this form creates. _asunto also scopes most queries to one asunto, and _auth_id is
    ''' written as the creator (e_crear) or the deleter (e_eliminar).
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String

    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form

    Public id_isometrico As Integer
    Public id_union As Integer

    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)

    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' Holds the id/line pairs of the current asunto's price-list lines, loaded when the preciario
    ''' panel is built and handed to the Empleado helper that serves the line search box.
    ''' </summary>
    Public todos_datos As List(Of String)

    ''' <summary>
    ''' Filled from the rows loaded by crear_tlp_valores. All six lists are cleared at the start of
    ''' each call to that method, before the list matching the characteristic id (if any) is
    ''' refilled.
    ''' </summary>
    Private lista_diametro As New List(Of String)
    Private lista_schedule As New List(Of String)
    Private lista_material As New List(Of String)
    Private lista_rating As New List(Of String)
    Private lista_tipo_union As New List(Of String)
    Private lista_ubicacion As New List(Of String)

    ''' <summary>
    ''' Only initializes the designer controls; the context fields stay unset, so helpers created
    ''' later receive empty values.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Stores the context used by every helper; asunto arrives as a String and is converted on
    ''' assignment to the Integer field.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)
        InitializeComponent()
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
    End Sub

    ''' <summary>
    ''' The numbers passed are id_caracteristica values from gstpr_wm_caracteristicas. 17, 20, 21,
    ''' 22, 18 and 19 become the characteristic panels that the combination handlers hide, show and
    ''' count. 162, 163, 167 and 166 fill the unit, equipment type, task type and piece type boxes.
    ''' </summary>
    Private Sub Configurador_dia_sch_mat_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim f_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Me.WindowState = FormWindowState.Maximized

        Dim tlp_diam = New TableLayoutPanel
        tlp_diam = crear_tlp_valores(17, 1)
        gb_diametro.Controls.Add(tlp_diam)

        Dim tlp_schedule = New TableLayoutPanel
        tlp_schedule = crear_tlp_valores(20, 1)
        gb_schedule.Controls.Add(tlp_schedule)

        Dim tlp_rating = New TableLayoutPanel
        tlp_rating = crear_tlp_valores(21, 1)
        gb_rating.Controls.Add(tlp_rating)

        Dim tlp_material = New TableLayoutPanel
        tlp_material = crear_tlp_valores(22, 1)
        gb_materiales.Controls.Add(tlp_material)

        Dim tlp_tipo_union = New TableLayoutPanel
        tlp_tipo_union = crear_tlp_valores(18, 1)
        gb_tipo_union.Controls.Add(tlp_tipo_union)

        Dim tlp_ubicacion = New TableLayoutPanel
        tlp_ubicacion = crear_tlp_valores(19, 1)
        gb_ubicacion.Controls.Add(tlp_ubicacion)

        Dim tlp_unidad_medida = New TableLayoutPanel
        ' The unit-of-measure box uses two columns and the variant that also inserts the
        ' tb_de/tb_a range inputs, which crear_grupo_unidad_medida reads.
        tlp_unidad_medida = crear_tlp_valores_unidad_medida(162, 2)
        gb_unidad_medida.Controls.Add(tlp_unidad_medida)

        Dim tlp_tipo_equipo = New TableLayoutPanel
        tlp_tipo_equipo = crear_tlp_valores(163, 1)
        gb_tipo_equipo.Controls.Add(tlp_tipo_equipo)

        Dim tlp_valores = New TableLayoutPanel

        ' Finds the generated inner panel named tlp_valores so its buttons can report their
        ' selection count. The loop has no early exit, so the last control with that name is the
        ' one kept.
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(tlp_tipo_equipo)
            If c.Name = "tlp_valores" Then
                tlp_valores = c
            End If
        Next
        For Each bt As Button In f.ObtenerControles(Of Button)(tlp_valores)
            ' Added alongside whatever click handlers the generator already attached, so the "Tipo
            ' Equipo" status button is refreshed after each click.
            AddHandler bt.Click, AddressOf contar_tipo_equipos_seleccionadas
        Next

        Dim tlp_tarea_tipo = New TableLayoutPanel
        tlp_tarea_tipo = crear_tlp_valores(167, 1)
        gb_tarea_tipo.Controls.Add(tlp_tarea_tipo)

        ' The same name lookup is repeated for the task type panel, reusing tlp_valores as the
        ' holder.
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(tlp_tarea_tipo)
            If c.Name = "tlp_valores" Then
                tlp_valores = c
            End If
        Next
        For Each bt As Button In f.ObtenerControles(Of Button)(tlp_valores)
            ' After each click on a task type button, the "Tarea Tipo" status button is
            ' recalculated; it turns green only when exactly one task type is selected.
            AddHandler bt.Click, AddressOf contar_tareas_tipo_seleccionadas
        Next

        Dim tlp_tipo_pieza = New TableLayoutPanel
        tlp_tipo_pieza = crear_tlp_valores(166, 1)
        gb_tipo_pieza.Controls.Add(tlp_tipo_pieza)

        Dim tlp_datos_preciario = New TableLayoutPanel
        ' The preciario box holds the status buttons that every contar_* handler looks up inside
        ' gb_preciario, so it is built before any of those handlers can run.
        tlp_datos_preciario = crear_tlp_valores_preciario(1)
        gb_preciario.Controls.Add(tlp_datos_preciario)

        Dim tlp_clasificacion_combinaciones = New TableLayoutPanel
        tlp_clasificacion_combinaciones = crear_tlp_clasificacion_combinaciones(1)
        gb_combinaciones.Controls.Add(tlp_clasificacion_combinaciones)

        Dim tlp_grupos_unidad_medida = New TableLayoutPanel
        ' Here the inner panel is found under the name tlp_grupos_unidad_medida, the name given to
        ' it in crear_tlp_grupo_unidad_medida.
        tlp_grupos_unidad_medida = crear_tlp_grupo_unidad_medida()
        gb_grupos_unidad_medida.Controls.Add(tlp_grupos_unidad_medida)
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(tlp_grupos_unidad_medida)
            If c.Name = "tlp_grupos_unidad_medida" Then
                tlp_valores = c
            End If
        Next
        For Each bt As Button In f.ObtenerControles(Of Button)(tlp_valores)
            ' Hooks the unit-of-measure status count onto the group buttons present at load time.
            AddHandler bt.Click, AddressOf contar_unidad_medida_seleccionadas
        Next

        Dim tlp_coeficiente = New TableLayoutPanel
        tlp_coeficiente = crear_tlp_coeficiente()
        gb_coeficiente.Controls.Add(tlp_coeficiente)

    End Sub
    ''' <summary>
    ''' Builds the list of unit-of-measure groups for the current asunto, ordered numerically by
    ''' code through CAST AS UNSIGNED: codes "10" and "2" sort as 2 then 10 instead of in text
    ''' order. The filter variant adds HAVING cod LIKE '%XXX%' and is passed together with the base
    ''' query to generar_tlp_completo_sin_acciones. The first button named bt_mas in the result is
    ''' wired to crear_grupo_unidad_medida.
    ''' </summary>
    Public Function crear_tlp_grupo_unidad_medida() As TableLayoutPanel
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_datos As New TableLayoutPanel
        Dim query As String = ""
        Dim filtro As String = ""

        query = " SELECT id_grupo_unidad_medida as id, cod_grupo_unidad_medida as cod " & _
                    "FROM DodoM_mediciones_grupo_unidad_medida " & _
                    "WHERE id_asunto = " & _asunto & " " & _
                    "ORDER BY CAST(cod_grupo_unidad_medida AS UNSIGNED);"


        filtro = " SELECT id_grupo_unidad_medida as id, cod_grupo_unidad_medida as cod " & _
                    "FROM DodoM_mediciones_grupo_unidad_medida " & _
                    "WHERE id_asunto = " & _asunto & " HAVING cod LIKE '%XXX%' " & _
                    "ORDER BY CAST(cod_grupo_unidad_medida AS UNSIGNED);"

        ' The panel name passed here is the one the Load handler searches for when it attaches the
        ' status count handler.
        tlp_datos = f_tlp.generar_tlp_completo_sin_acciones("1,3,4", 35, 11, 1, query, 1, "tlp_grupos_unidad_medida", 25, 12, filtro)
        For Each c As Control In f.ObtenerControles(Of Button)(tlp_datos)
            Dim bt As New Button
            If c.Name = "bt_mas" Then
                bt = c
                AddHandler bt.Click, AddressOf crear_grupo_unidad_medida
                Exit For
            End If
        Next
        Return tlp_datos
    End Function
    ''' <summary>
    ''' Builds the coefficient row: a label in cell (0,0) and a NumericUpDown in cell (1,0) limited
    ''' to 1.00–2.00 in steps of 0.05, so five clicks up from 1 give 1.25. The save handler finds it
    ''' by the name nud_coeficiente, and both the save and delete handlers set it back to 1.
    ''' </summary>
    Public Function crear_tlp_coeficiente() As TableLayoutPanel

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp As New TableLayoutPanel
        tlp = f_tlp.crear_tlp(4, 1, "tlp_coeficiente", 0)

        Dim nud_coef As New NumericUpDown
        nud_coef = f.crear_cuadro_herramienta(8, "nud_coeficiente", 1, 0, 1)
        nud_coef.Maximum = 2
        nud_coef.Minimum = 1
        nud_coef.DecimalPlaces = 2
        nud_coef.Increment = 0.05

        Dim lb_lista As New Label
        lb_lista = f.crear_cuadro_herramienta(4, "lb_coeficiente", "Coeficiente", 0, 1)

        tlp.Controls.Add(lb_lista, 0, 0)
        tlp.Controls.Add(nud_coef, 1, 0)

        Return tlp
    End Function
    ''' <summary>
    ''' Creates a unit-of-measure group from the current screen state. It uses the name typed in
    ''' tb_buscar of the groups box, the ids of buttons with Tag 1 in the tlp_valores panel of the
    ''' equipment type box, and the range typed in tb_de and tb_a. It cancels when nothing is
    ''' selected, when the name is empty, or when a selected id already belongs to a group of this
    ''' asunto. Otherwise it inserts the group, then one datos row per selected id, and rebuilds the
    ''' groups panel.
    ''' </summary>
    Private Sub crear_grupo_unidad_medida(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        Dim sender_bt As Button = sender

        Dim tlp_tipo_equipo As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_tipo_equipo)
            If c.Name = "tlp_valores" Then
                tlp_tipo_equipo = c
                Exit For
            End If
        Next
        ' Selection is read from Tag = 1 here, not from AccessibleDescription; each selected id
        ' comes from the button text via f.id_dato.
        Dim lista_equipos As New List(Of String)
        For Each c As Control In f.ObtenerControles(Of Button)(tlp_tipo_equipo)
            Dim bt_equip As New Button
            If c.Tag = 1 Then
                bt_equip = c
                lista_equipos.Add(f.id_dato(bt_equip.Text))
            End If
        Next

        Dim cod_grupo_unidad_medida = ""
        ' The group name is the trimmed text of the groups panel's search box, so a name made only
        ' of spaces counts as empty and cancels below.
        For Each c As Control In f.ObtenerControles(Of TextBox)(gb_grupos_unidad_medida)
            If c.Name = "tb_buscar" Then
                cod_grupo_unidad_medida = c.Text.Trim
                Exit For
            End If
        Next
        Dim tlp_rango_medida As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_unidad_medida)
            If c.Name = "tlp_rango_medida" Then
                tlp_rango_medida = c
                Exit For
            End If
        Next
        Dim inicio As Decimal = 0
        Dim fin As Decimal = 0
        ' Commas are turned into dots and the text is parsed with the invariant culture, so "2,5"
        ' and "2.5" both give 2.5. Text that fails to parse leaves the bound at 0.
        For Each c As Control In f.ObtenerControles(Of TextBox)(tlp_rango_medida)
            Dim tb_ini As New TextBox
            If c.Name = "tb_de" Then
                Decimal.TryParse(CType(c, TextBox).Text.Replace(",", "."), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, inicio)
            End If
        Next
        For Each c As Control In f.ObtenerControles(Of TextBox)(tlp_rango_medida)
            Dim tb_ini As New TextBox
            If c.Name = "tb_a" Then
                Decimal.TryParse(CType(c, TextBox).Text.Replace(",", "."), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, fin)
            End If
        Next
        Dim lista_unidad_medida As New List(Of String)
        Dim lista_unidad_medida_total As New List(Of String)

        ' The LEFT JOIN from groups to their datos rows keeps groups that have no datos rows.
        ' lista_unidad_medida_total collects every unit id already assigned to any group of this
        ' asunto.
        Dim query = "SELECT m.id_grupo_unidad_medida_datos, m.id_grupo_unidad_medida, m.id_unidad_medida, m.inicio, m.fin, d.cod_grupo_unidad_medida 
    FROM DodoM_mediciones_grupo_unidad_medida as d LEFT JOIN DodoM_mediciones_grupo_unidad_medida_datos as m on m.id_grupo_unidad_medida=d.id_grupo_unidad_medida 
    WHERE d.id_asunto = " & _asunto
        Dim dt = New DataTable
        dt = f.Consulta_datatable(query)
        For Each row In dt.Rows
            If Not lista_unidad_medida.Contains(row("cod_grupo_unidad_medida")) Then
                lista_unidad_medida.Add(row("cod_grupo_unidad_medida"))
            End If
            If Not lista_unidad_medida_total.Contains(row("id_unidad_medida")) Then
                lista_unidad_medida_total.Add(row("id_unidad_medida"))
            End If
        Next
        Dim correcto = True
        ' Any overlap cancels the process: selecting 4 and 7 when 7 already sits in another group
        ' sets correcto to False.
        For Each item As String In lista_equipos
            If lista_unidad_medida_total.Contains(item) Then
                correcto = False
                Exit For
            End If
        Next
        If lista_equipos.Count = 0 OrElse cod_grupo_unidad_medida = "" Then
            correcto = False
        End If

        ' One message covers all three rejection causes: overlap, no selection and empty name.
        If Not correcto Then
            MsgBox("El nombre o las unidades de medida seleccionadas ya están incluidos en otra agrupación de este asunto." &
                   "Proceso Cancelado")
            Exit Sub
        End If

        Dim id_grupo_unidad_medida = -1
        Dim lista_tablas As New List(Of Hashtable)
        Dim ht_grupo_unidad_medida As New Hashtable From {
            {"cod_grupo_unidad_medida", cod_grupo_unidad_medida},
            {"id_asunto", _asunto},
            {"inicio", inicio},
            {"fin", fin},
            {"e_crear", _auth_id},
            {"f_crear", Now()}
        }
        If Not cod_grupo_unidad_medida = "" Then
            lista_tablas.Add(ht_grupo_unidad_medida)
        End If

        If lista_tablas.Count > 0 Then
            Dim dt_respuesta As New DataTable
            ' The value returned by insert_multiple_tabla is taken as the new group's id and
            ' written into every datos row built below.
            id_grupo_unidad_medida = f.insert_multiple_tabla(lista_tablas, "DodoM_mediciones_grupo_unidad_medida")

        End If
        Dim lista_tablas_valores As New List(Of Hashtable)
        ' One datos row per selected id, each pointing at the group just inserted.
        For Each item As String In lista_equipos

            Dim ht_grupo_medida_datos As New Hashtable From {
                {"id_grupo_unidad_medida", id_grupo_unidad_medida},
                {"id_unidad_medida", item},
                {"e_crear", _auth_id},
                {"f_crear", Now()}
            }
            lista_tablas_valores.Add(ht_grupo_medida_datos)
        Next
        If lista_tablas_valores.Count > 0 Then
            Dim dt_respuesta As New DataTable
            id_grupo_unidad_medida = f.insert_multiple_tabla(lista_tablas_valores, "DodoM_mediciones_grupo_unidad_medida_datos")
            MsgBox("Agrupación creada")


            Dim tlp_datos = New TableLayoutPanel
            ' The old groups panel is removed and a new one built, so the new group shows up. The
            ' rebuilt panel gets the bt_mas handler again from crear_tlp_grupo_unidad_medida.
            For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_grupos_unidad_medida)
                gb_grupos_unidad_medida.Controls.Remove(c)
            Next

            tlp_datos = crear_tlp_grupo_unidad_medida()
            gb_grupos_unidad_medida.Controls.Add(tlp_datos)
        End If

    End Sub
    ''' <summary>
    ''' Builds a selectable value panel for one characteristic. Its row in gstpr_wm_caracteristicas,
    ''' restricted to tipo 1, 3 or 4, supplies the id column, the name column, the source table, an
    ''' extra filter appended right after the table name, and the ORDER BY column. These are
    ''' concatenated into "Select &lt;campoid&gt; As id, &lt;campo_nombre&gt; As cod FROM
    ''' &lt;tabla&gt;&lt;filtro&gt; ORDER BY &lt;order_by&gt; ASC;".
    ''' </summary>
    Public Function crear_tlp_valores(id_caracteristica As String, col As Integer) As TableLayoutPanel

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim ht_tabla_caracteristica As New Hashtable
        ht_tabla_caracteristica = f.crear_hashtable_desde_dt(f.Consulta_datatable("Select * FROM gstpr_wm_caracteristicas WHERE id_caracteristica = " & id_caracteristica & " And id_tipo_caracteristica In (1, 3, 4) ORDER BY orden;"))
        Dim campoid = ""
        Dim campo_nombre = ""
        Dim tabla_caracteristica = ""
        Dim filtro_especifico = ""
        Dim order_by = ""
        campoid = ht_tabla_caracteristica("campoid").ToString
        campo_nombre = ht_tabla_caracteristica("campo_nombre").ToString
        tabla_caracteristica = ht_tabla_caracteristica("tabla_caracteristica").ToString
        filtro_especifico = ht_tabla_caracteristica("filtro_especifico").ToString
        order_by = ht_tabla_caracteristica("order_by").ToString

        Dim query = ""
        Dim filtro = ""
        Dim tlp_datos As New TableLayoutPanel

        query = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico & " " &
                                "ORDER BY " & order_by & " ASC;"

        ' The filter variant keeps the same source but orders numerically by the name column and
        ' adds the '%XXX%' LIKE pattern.
        filtro = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico & " " &
                                "HAVING cod LIKE '%XXX%' ORDER BY CAST(" & campo_nombre & " AS UNSIGNED);"

        ' Every value button gets contar_combinaciones_seleccionadas on Click, so the combination
        ' status is recalculated after each change of selection.
        Dim lista_funciones_tlp_valores As New Dictionary(Of String, [Delegate]) From {
            {"Click", Sub(sender As Object, e As EventArgs)
                          contar_combinaciones_seleccionadas(sender, e)
                      End Sub}
        }
        tlp_datos = f_tlp.generar_tlp_completo_sin_acciones_gpt("1", 30, 11, 1, query, col, "tlp_valores", 25, 12, filtro, lista_funciones_tlp_valores)
        ' Tagging the panel with its characteristic id lets the show/hide, count, clear, save and
        ' delete handlers match it against id_caracteristica rows of
        ' DodoM_mediciones_combinaciones_base_caracteristicas.
        tlp_datos.AccessibleDescription = id_caracteristica


        Dim dt As New DataTable
        ' The same query runs again to fill the private id lists. The String id is compared with
        ' Integer cases, so "20" matches Case 20.
        dt = f.Consulta_datatable(query)

        lista_diametro.Clear()
        lista_schedule.Clear()
        lista_material.Clear()
        lista_rating.Clear()
        lista_tipo_union.Clear()
        lista_ubicacion.Clear()
        For Each row In dt.Rows
            Select Case id_caracteristica
                Case 1
                    lista_diametro.Add(row("id"))
                Case 20
                    lista_schedule.Add(row("id"))
                Case 21
                    lista_rating.Add(row("id"))
                Case 22
                    lista_material.Add(row("id"))
                Case 18
                    lista_tipo_union.Add(row("id"))
                Case 19
                    lista_ubicacion.Add(row("id"))
            End Select
        Next
        Return tlp_datos
    End Function
    ''' <summary>
    ''' Assembles the preciario box on a grid whose placements use columns 0–5 and rows 0–7. The
    ''' line search box with its list sits top-left (2 columns by 6 rows), the long description
    ''' top-right, the short description bottom-left, the four status buttons in columns 2–3 of rows
    ''' 4–7, and the add and remove buttons in columns 4 and 5 across rows 4–7.
    ''' </summary>
    Public Function crear_tlp_valores_preciario(col As Integer) As TableLayoutPanel
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_datos As New TableLayoutPanel

        tlp_datos = f_tlp.crear_tlp(6, 8, "tlp_preciario", 0)

        Dim tlp_lista As New TableLayoutPanel
        tlp_lista = f_tlp.crear_tlp(1, 2, "tlp_lista_preciario", 0)

        ' RowStyles are cleared first so that only these styles apply: a fixed 30-pixel row for
        ' the search box and a row that fills the rest for the list box.
        tlp_lista.RowStyles.Clear()
        For i As Integer = 0 To tlp_lista.RowCount - 1
            If i = 0 Then
                tlp_lista.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp_lista.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            End If
        Next

        Dim tb_preciario As New TextBox
        Dim lista_preciario As New ListBox
        tb_preciario = f.crear_cuadro_herramienta(2, "tb_preciario", "", 0, 1)
        tb_preciario.Text = ""
        tb_preciario.Font = New Font("arial", 15, FontStyle.Bold)
        tlp_lista.Controls.Add(tb_preciario, 0, 0)
        lista_preciario.Name = "lbx_preciario"
        lista_preciario.Dock = DockStyle.Fill
        ' The list box starts hidden; its KeyUp events go to the Empleado helper together with the
        ' search box events.
        lista_preciario.Visible = False
        tlp_lista.Controls.Add(lista_preciario, 0, 1)

        Dim query = "SELECT id_preciario as id, linea as cod FROM gstpr_prod_preciario WHERE id_asunto = " & _asunto
        todos_datos = f.consulta_lista_string(query)
        Dim empleado As New Empleado(_asunto, todos_datos, Now)

        ' Both handlers are attached to one event, and a multicast event runs its handlers in the
        ' order they were added, so the Empleado handler runs before mostrar_descripcion_preciario
        ' on each change.
        AddHandler tb_preciario.TextChanged, AddressOf empleado.tb_TextChanged
        AddHandler tb_preciario.TextChanged, AddressOf mostrar_descripcion_preciario
        AddHandler tb_preciario.Click, AddressOf empleado.input_Click
        AddHandler lista_preciario.KeyUp, AddressOf empleado.lista_autocomplete_KeyUp

        Dim bt1 As New Button
        Dim bt2 As New Button
        Dim bt3 As New Button
        Dim bt4 As New Button
        Dim bt5 As New Button
        Dim bt6 As New Button

        ' The four status buttons start dark red, and the matching contar_* handlers switch them
        ' to dark green. The save and delete handlers check only the color of bt_combinaciones.
        bt1 = f.crear_cuadro_herramienta(5, "bt_combinaciones", "Combinación n elem.", 0, 1)
        bt1.BackColor = Color.DarkRed
        bt2 = f.crear_cuadro_herramienta(5, "bt_tipo_equipo", "Tipo Equipo", 0, 1)
        bt2.BackColor = Color.DarkRed
        bt3 = f.crear_cuadro_herramienta(5, "bt_tarea_tipo", "Tarea Tipo", 0, 1)
        bt3.BackColor = Color.DarkRed
        bt4 = f.crear_cuadro_herramienta(5, "bt_unidad_medida", "Unidad Medida", 0, 1)
        bt4.BackColor = Color.DarkRed

        Dim tp_mas_menos As New ToolTip

        bt5 = f.crear_cuadro_herramienta(5, "bt_anadir", "", 0, 1)
        bt5.Dock = DockStyle.Fill
        Dim icon As String = "mas1"
        bt5.BackgroundImage = My.Resources.ResourceManager.GetObject(icon)
        bt5.BackgroundImageLayout = ImageLayout.Zoom
        bt5.TextImageRelation = TextImageRelation.ImageAboveText
        tp_mas_menos.SetToolTip(bt5, "Añade las combinaciones seleccionadas")
        ' The plus button saves the current selections as classification rows of the chosen
        ' price-list line.
        AddHandler bt5.Click, AddressOf guardar_combinacion_a_preciario

        bt6 = f.crear_cuadro_herramienta(5, "bt_eliminar", "", 0, 1)
        bt6.Dock = DockStyle.Fill
        icon = "menos1"
        bt6.BackgroundImage = My.Resources.ResourceManager.GetObject(icon)
        bt6.BackgroundImageLayout = ImageLayout.Zoom
        bt6.TextImageRelation = TextImageRelation.ImageAboveText
        tp_mas_menos.SetToolTip(bt6, "Elimina las combinaciones seleccionadas")
        ' The minus button soft-deletes the rows that match the current selections.
        AddHandler bt6.Click, AddressOf eliminar_combinacion_de_preciario


        Dim tb_descripcion_larga As New TextBox
        tb_descripcion_larga = f.crear_cuadro_herramienta(2, "tb_descripcion", "", 0, 1)
        tb_descripcion_larga.Multiline = True
        Dim tb_descripcion_corta As New TextBox
        tb_descripcion_corta = f.crear_cuadro_herramienta(2, "tb_descripcion_corta", "", 0, 1)
        tb_descripcion_corta.Font = New Font("arial", 15, FontStyle.Bold)
        tb_descripcion_corta.Multiline = True

        tlp_datos.Controls.Add(bt1, 2, 4)
        tlp_datos.SetColumnSpan(bt1, 2)
        tlp_datos.Controls.Add(bt2, 2, 5)
        tlp_datos.SetColumnSpan(bt2, 2)
        tlp_datos.Controls.Add(bt3, 2, 6)
        tlp_datos.SetColumnSpan(bt3, 2)
        tlp_datos.Controls.Add(bt4, 2, 7)
        tlp_datos.SetColumnSpan(bt4, 2)

        tlp_datos.Controls.Add(tlp_lista, 0, 0)
        tlp_datos.SetRowSpan(tlp_lista, 6)
        tlp_datos.SetColumnSpan(tlp_lista, 2)

        tlp_datos.Controls.Add(tb_descripcion_larga, 2, 0)
        tlp_datos.SetRowSpan(tb_descripcion_larga, 4)
        tlp_datos.SetColumnSpan(tb_descripcion_larga, 4)
        tlp_datos.Controls.Add(tb_descripcion_corta, 0, 6)
        tlp_datos.SetRowSpan(tb_descripcion_corta, 2)
        tlp_datos.SetColumnSpan(tb_descripcion_corta, 2)
        tlp_datos.Controls.Add(bt5, 4, 4)
        tlp_datos.SetRowSpan(bt5, 4)
        tlp_datos.Controls.Add(bt6, 5, 4)
        tlp_datos.SetRowSpan(bt6, 4)
        Return tlp_datos

    End Function
    ''' <summary>
    ''' Uses the same configuration lookup as crear_tlp_valores, but orders the main query
    ''' numerically by the name column, attaches no click dictionary and does not tag the panel with
    ''' the characteristic id. The panel from crear_tlp_rango_medida goes into cell (0,0) and spans
    ''' every column; crear_grupo_unidad_medida finds tb_de and tb_a there through tlp_rango_medida.
    ''' </summary>
    Public Function crear_tlp_valores_unidad_medida(id_caracteristica As String, col As Integer) As TableLayoutPanel

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim ht_tabla_caracteristica As New Hashtable
        ht_tabla_caracteristica = f.crear_hashtable_desde_dt(f.Consulta_datatable("Select * FROM gstpr_wm_caracteristicas WHERE id_caracteristica = " & id_caracteristica & " And id_tipo_caracteristica In (1, 3, 4) ORDER BY orden;"))
        Dim campoid = ""
        Dim campo_nombre = ""
        Dim tabla_caracteristica = ""
        Dim filtro_especifico = ""
        Dim order_by = ""
        campoid = ht_tabla_caracteristica("campoid").ToString
        campo_nombre = ht_tabla_caracteristica("campo_nombre").ToString
        tabla_caracteristica = ht_tabla_caracteristica("tabla_caracteristica").ToString
        filtro_especifico = ht_tabla_caracteristica("filtro_especifico").ToString
        order_by = ht_tabla_caracteristica("order_by").ToString

        Dim query = ""
        Dim filtro = ""
        Dim tlp_datos As New TableLayoutPanel

        query = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico & " " &
                                "ORDER BY CAST(" & campo_nombre & " AS UNSIGNED);"

        filtro = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico & " " &
                                "HAVING cod LIKE '%XXX%' ORDER BY CAST(" & campo_nombre & " AS UNSIGNED);"

        tlp_datos = f_tlp.generar_tlp_completo_sin_acciones("", 30, 11, 1, query, col, "tlp_valores", 25, 12, filtro)


        Dim tlp_rango_medida As New TableLayoutPanel
        tlp_rango_medida = f_tlp.crear_tlp_rango_medida()
        tlp_datos.Controls.Add(tlp_rango_medida, 0, 0)
        tlp_datos.SetColumnSpan(tlp_rango_medida, tlp_datos.ColumnCount)
        Return tlp_datos
    End Function
    ''' <summary>
    ''' Lays out one column per combination size. limit is the largest elementos_combinables among
    ''' non-deleted base combinations. For limit = 3 the grid gets three columns, each with a
    ''' numbered header button (1, 2, 3) in row 0 and, in row 1, a panel named tlp_combinaciones_1
    ''' to tlp_combinaciones_3 that lists the combinations with exactly that many elements.
    ''' </summary>
    Public Function crear_tlp_clasificacion_combinaciones(col As Integer) As TableLayoutPanel

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim limit As Integer = Integer.Parse(f.Consulta_string("SELECT MAX(elementos_combinables) as elementos_combinables FROM DodoM_mediciones_combinaciones_base WHERE f_eliminar IS NULL", "elementos_combinables"))
        Dim tlp_datos As New TableLayoutPanel

        tlp_datos = f_tlp.crear_tlp(limit, 2, "tlp_combinaciones", 0)

        ' Row 0 is a fixed 25-pixel header row, and the remaining row takes the rest of the
        ' height.
        tlp_datos.RowStyles.Clear()
        For i As Integer = 0 To tlp_datos.RowCount - 1
            If i = 0 Then
                tlp_datos.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
            Else
                tlp_datos.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            End If
        Next

        Dim query = ""
        Dim filtro = ""
        Dim tlp_i As New TableLayoutPanel

        query = ""
        filtro = ""

        ' These entries give the generator the handlers for the combination buttons. In order,
        ' they keep the selection to one button, show only the characteristic boxes the
        ' combination uses, write the element count into the status text, clear earlier
        ' characteristic choices, and recount the combination status.
        Dim lista_funciones_tlp_combinaciones As New Dictionary(Of String, [Delegate]) From {
             {"Click", Sub(sender As Object, e As EventArgs)
                           seleccionar_boton_unico_tlp_combinaciones(sender, e)
                       End Sub},
            {"Click1", Sub(sender As Object, e As EventArgs)
                           mostrar_ocultar_combinaciones(sender, e)
                       End Sub},
            {"Click2", Sub(sender As Object, e As EventArgs)
                           seleccionar_combinacion_n_elementos(sender, e)
                       End Sub},
            {"Click3", Sub(sender As Object, e As EventArgs)
                           limpiar_combinaciones_seleccionadas(sender, e)
                       End Sub},
            {"Click4", Sub(sender As Object, e As EventArgs)
                           contar_combinaciones_seleccionadas(sender, e)
                       End Sub}
          }

        For i As Integer = 1 To limit
            Dim bt_cuenta As New Button
            bt_cuenta = f.crear_cuadro_herramienta(5, "bt_cuenta" & i, i, 0, 0)

            query = "SELECT id_combinaciones as id, cod_combinaciones as cod FROM DodoM_mediciones_combinaciones_base WHERE f_eliminar IS NULL AND elementos_combinables = " & i
            ' The filter query is identical to the base query and has no LIKE placeholder.
            filtro = query

            tlp_i = f_tlp.generar_tlp_completo_sin_acciones_gpt("", 30, 11, 1, query, col, "tlp_combinaciones_" & i, 25, 12, filtro, lista_funciones_tlp_combinaciones)
            ' Header button i goes to column i - 1 and its combination panel directly below it, so
            ' the column index plus one equals the element count;
            ' seleccionar_combinacion_n_elementos relies on this.
            tlp_datos.Controls.Add(bt_cuenta, i - 1, 0)
            tlp_datos.Controls.Add(tlp_i, i - 1, 1)
        Next


        Return tlp_datos
    End Function
    ''' <summary>
    ''' A left click makes the sender the only selected button inside the ancestor three levels up.
    ''' Every other button there except bt_buscar is reset to the default color with "0", and the
    ''' sender becomes pale green with "1". A right click only deselects the sender, and other mouse
    ''' buttons change nothing.
    ''' </summary>
    Public Sub seleccionar_boton_unico_tlp_combinaciones(sender As Button, e As MouseEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim tlp As New TableLayoutPanel
        tlp = bt.Parent.Parent.Parent
        If e.Button = MouseButtons.Left Then
            For Each c As Control In f.ObtenerControles(Of Button)(tlp)
                If Not c.Name = "bt_buscar" Then
                    c.BackColor = SystemColors.Control
                    c.AccessibleDescription = 0
                End If

            Next
            bt.BackColor = Color.PaleGreen
            bt.AccessibleDescription = 1
        ElseIf e.Button = MouseButtons.Right Then
            bt.BackColor = SystemColors.Control
            bt.AccessibleDescription = 0
        End If
    End Sub
    ''' <summary>
    ''' Shows only the group boxes of the characteristics the clicked combination uses. The
    ''' combination id comes from the button text via f.id_dato. Boxes holding panels tagged 17–22
    ''' or 166 are hidden first; then each panel whose tag equals an id_caracteristica of that
    ''' combination has its box shown. A combination linked to 17 and 20 leaves only gb_diametro and
    ''' gb_schedule visible.
    ''' </summary>
    Public Sub mostrar_ocultar_combinaciones(sender As Button, e As MouseEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim id_combinaciones = CInt(f.id_dato(bt.Text))
        Dim dt As New DataTable
        dt = f.Consulta_datatable("SELECT id_caracteristica FROM DodoM_mediciones_combinaciones_base_caracteristicas WHERE f_eliminar IS NULL AND id_combinaciones = " & id_combinaciones)
        Dim control_tlp As New List(Of Integer) From {17, 18, 19, 20, 21, 22, 166}
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(Me)
            Dim tlp As New TableLayoutPanel
            If control_tlp.Contains(c.AccessibleDescription) Then
                tlp = c
                Dim gb As New GroupBox
                gb = f.gb_padre(tlp)
                gb.Visible = False
            End If
        Next
        ' This second pass compares every TableLayoutPanel on the form against the combination's
        ' characteristic rows, not just the listed ids.
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(Me)
            Dim tlp As New TableLayoutPanel
            tlp = c
            For Each row In dt.Rows
                If tlp.AccessibleDescription = row("id_caracteristica") Then
                    Dim gb As New GroupBox
                    gb = f.gb_padre(tlp)
                    gb.Visible = True
                End If
            Next

        Next

    End Sub
    ''' <summary>
    ''' Runs on every change of the search box but acts only once the text contains ")". If
    ''' f.id_dato does not yield an integer, the screen is left unchanged. Otherwise it fills the
    ''' long and short description boxes and replaces the grid in gb_datos_preciario with a summary
    ''' of the line's active classification rows.
    ''' </summary>
    Public Sub mostrar_descripcion_preciario(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        SuspendLayout()
        Dim tb_preciario As New TextBox
        tb_preciario = sender
        If tb_preciario.Text.Contains(")") Then
            Dim id_preciario_texto = f.id_dato(tb_preciario.Text)
            Dim id_preciario As Integer
            If Not Integer.TryParse(id_preciario_texto, id_preciario) Then
                ' Resuming the layout on this early exit keeps the SuspendLayout and ResumeLayout
                ' calls paired.
                ResumeLayout()
                Exit Sub
            End If
            Dim query = "SELECT id_preciario, descripcion, descripcion_larga FROM gstpr_prod_preciario WHERE id_preciario = " & id_preciario
            Dim dt As New DataTable
            dt = f.Consulta_datatable(query)
            Dim descripcion_corta = ""
            Dim descripcion_larga = ""
            For Each row In dt.Rows
                ' DBNull descriptions become empty strings; if several rows came back, the last
                ' row's values would remain.
                descripcion_corta = IIf(IsDBNull(row("descripcion")), "", row("descripcion"))
                descripcion_larga = IIf(IsDBNull(row("descripcion_larga")), "", row("descripcion_larga"))
            Next
            For Each c As Control In f.ObtenerControles(Of TextBox)(gb_preciario)
                Dim tb_txt As New TextBox
                If c.Name = "tb_descripcion" Then
                    CType(c, TextBox).Text = descripcion_larga
                ElseIf c.Name = "tb_descripcion_corta" Then
                    CType(c, TextBox).Text = descripcion_corta
                End If
            Next
            Dim dtg_datos_preciario = New DataGridView
            ' The previous grid is removed first, so only the grid built for the current line
            ' remains.
            For Each c As Control In f.ObtenerControles(Of DataGridView)(gb_datos_preciario)
                gb_datos_preciario.Controls.Remove(c)
            Next

            Dim dt_datos_preciario = New DataTable
            ' Returns one row per group of combination code, location, union type, equipment type
            ' and coefficient. Every other column joins its distinct values with " - ", so two
            ' diameters in one group show as "a - b". id_combinaciones_preciario uses
            ' GROUP_CONCAT's default comma separator.
            dt_datos_preciario = f.Consulta_datatable("SELECT
		GROUP_CONCAT(DISTINCT b.elementos_combinables SEPARATOR ' - ') as elem_combinables
		, GROUP_CONCAT(DISTINCT b.cod_combinaciones SEPARATOR ' - ') as combinaciones
		, GROUP_CONCAT(DISTINCT gt.tipo_union SEPARATOR ' - ') as tipo_union
		, GROUP_CONCAT(DISTINCT gu.cod_ubicacion SEPARATOR ' - ') as ubicacion
		, GROUP_CONCAT(DISTINCT gd.diametro_pulgadas SEPARATOR ' - ') as diametro
		, GROUP_CONCAT(DISTINCT gs.`schedule` SEPARATOR ' - ') as `schedule`
		, GROUP_CONCAT(DISTINCT gr.rating SEPARATOR ' - ') as rating
		, GROUP_CONCAT(DISTINCT gm.material SEPARATOR ' - ') as material		
		, GROUP_CONCAT(DISTINCT gz.cod_tipo_pieza SEPARATOR ' - ') as tipo_pieza
		, GROUP_CONCAT(DISTINCT ge.cod_tipo_equipo SEPARATOR ' - ') as tipo_equipo
		, GROUP_CONCAT(DISTINCT gtt.descripcion SEPARATOR ' - ') as tarea_tipo
		, GROUP_CONCAT(DISTINCT gg.cod_grupo_unidad_medida SEPARATOR ' - ') as unidad_medida
		, GROUP_CONCAT(DISTINCT p.coeficiente SEPARATOR ' - ') as coeficiente
        , GROUP_CONCAT(DISTINCT p.id_combinaciones_preciario) as id_combinaciones_preciario
		FROM DodoM_mediciones_combinaciones_preciario as p
		LEFT JOIN DodoM_mediciones_combinaciones_tipo as t ON t.id_combinaciones_hash=p.id_combinaciones_hash
		LEFT JOIN DodoM_mediciones_combinaciones_base as b ON b.id_combinaciones=t.id_combinaciones AND b.f_eliminar IS NULL
		LEFT JOIN gstpr_iso_diametros as gd on gd.id_diametro=t.id_diametro
		LEFT JOIN gstpr_iso_schedule as gs on gs.id_schedule=t.id_schedule
		LEFT JOIN gstpr_iso_rating as gr on gr.id_rating=t.id_rating
		LEFT JOIN gstpr_iso_material as gm on gm.id_material=t.id_material
		LEFT JOIN gstpr_iso_tipo_union as gt on gt.id_tipo_union=t.id_tipo_union
		LEFT JOIN gstpr_wm_ubicacion as gu on gu.id_ubicacion=t.id_ubicacion
		LEFT JOIN DodoM_tipos_pieza_material as gz on gz.id_tipo_pieza=t.id_tipo_pieza
		LEFT JOIN DodoM_norravex_tipo_equipo as ge on ge.id_tipo_equipo=p.id_tipo_equipo
		LEFT JOIN DodoM_tipificado_tareas_tipo as gtt on gtt.id_tarea_tipo=p.id_tarea_tipo
		LEFT JOIN DodoM_mediciones_grupo_unidad_medida_datos as ggd on ggd.id_grupo_unidad_medida_datos=p.id_grupo_unidad_medida_datos		
		LEFT JOIN DodoM_mediciones_grupo_unidad_medida as gg on gg.id_grupo_unidad_medida=ggd.id_grupo_unidad_medida		
		WHERE p.f_eliminar IS NULL AND p.id_preciario= " & id_preciario & "
		GROUP BY b.cod_combinaciones, gu.cod_ubicacion, gt.tipo_union, ge.cod_tipo_equipo, p.coeficiente")

            dtg_datos_preciario = f.crear_datagridview(dt_datos_preciario, "dtg_datos_preciario", 40, 1)
            gb_datos_preciario.Controls.Add(dtg_datos_preciario)


        End If
        ResumeLayout()


    End Sub
    ''' <summary>
    ''' The element count comes from the column of the combination button's grandparent within
    ''' tlp_combinaciones: a button in column 2 gives "Combinación 3 elem.". The search stops at the
    ''' first panel named tlp_combinaciones.
    ''' </summary>
    Public Sub seleccionar_combinacion_n_elementos(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        SuspendLayout()
        Dim tlp_combinaciones As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_combinaciones)
            If c.Name = "tlp_combinaciones" Then
                tlp_combinaciones = c
                Exit For
            End If
        Next
        Dim tlpCellPosition As TableLayoutPanelCellPosition = tlp_combinaciones.GetCellPosition(bt.Parent.Parent)
        Dim num_elementos = tlpCellPosition.Column + 1
        For Each c As Control In f.ObtenerControles(Of Button)(gb_preciario)
            If c.Name = "bt_combinaciones" Then
                c.Text = "Combinación " & num_elementos & " elem."
            End If
        Next
        ResumeLayout()
    End Sub
    ''' <summary>
    ''' Counts the visible characteristic boxes and, among them, those with at least one button
    ''' marked "1"; the combination status turns green when the two counts match. With three visible
    ''' boxes and selections in two it stays red. With no visible box both counts are 0, and it
    ''' turns green.
    ''' </summary>
    Public Sub contar_combinaciones_seleccionadas(sender As Button, e As MouseEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim control_tlp As New List(Of Integer) From {17, 18, 19, 20, 21, 22, 166}
        Dim contador_gb = 0
        Dim contador_sel = 0
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(Me)
            Dim tlp As New TableLayoutPanel
            If control_tlp.Contains(c.AccessibleDescription) Then
                tlp = c
                Dim gb As New GroupBox
                gb = f.gb_padre(tlp)
                If gb.Visible Then
                    contador_gb += 1
                    For Each c_sel As Control In f.ObtenerControles(Of Button)(tlp)
                        ' One selected button is enough for a box to count, so the inner loop
                        ' stops at the first one.
                        If c_sel.AccessibleDescription = 1 Then
                            contador_sel += 1
                            Exit For
                        End If
                    Next
                End If

            End If

        Next

        For Each c As Control In f.ObtenerControles(Of Button)(gb_preciario)
            If c.Name = "bt_combinaciones" Then
                If contador_gb = contador_sel Then
                    c.BackColor = Color.DarkGreen
                Else
                    c.BackColor = Color.DarkRed
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Counts the buttons marked "1" among the clicked button's siblings; any count of one or more
    ''' makes the equipment type status green, because several equipment types may be saved at once.
    ''' </summary>
    Public Sub contar_tipo_equipos_seleccionadas(sender As Button, e As MouseEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim contador_sel = 0
        For Each c_sel As Control In f.ObtenerControles(Of Button)(bt.Parent)
            If c_sel.AccessibleDescription = 1 Then
                contador_sel += 1
            End If
        Next

        For Each c As Control In f.ObtenerControles(Of Button)(gb_preciario)
            If c.Name = "bt_tipo_equipo" Then
                If contador_sel > 0 Then
                    c.BackColor = Color.DarkGreen
                Else
                    c.BackColor = Color.DarkRed
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Task type status is green only when exactly one sibling is marked "1"; the save and delete
    ''' handlers use only the first selected task type.
    ''' </summary>
    Public Sub contar_tareas_tipo_seleccionadas(sender As Button, e As MouseEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim contador_sel = 0
        For Each c_sel As Control In f.ObtenerControles(Of Button)(bt.Parent)
            If c_sel.AccessibleDescription = 1 Then
                contador_sel += 1
            End If
        Next

        For Each c As Control In f.ObtenerControles(Of Button)(gb_preciario)
            If c.Name = "bt_tarea_tipo" Then
                If contador_sel = 1 Then
                    c.BackColor = Color.DarkGreen
                Else
                    c.BackColor = Color.DarkRed
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Counts siblings whose Tag is 1 and turns the unit-of-measure status green only when exactly
    ''' one is set.
    ''' </summary>
    Public Sub contar_unidad_medida_seleccionadas(sender As Button, e As MouseEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim contador_sel = 0
        For Each c_sel As Control In f.ObtenerControles(Of Button)(bt.Parent)
            If c_sel.Tag = 1 Then
                contador_sel += 1
            End If
        Next

        For Each c As Control In f.ObtenerControles(Of Button)(gb_preciario)
            If c.Name = "bt_unidad_medida" Then
                If contador_sel = 1 Then
                    c.BackColor = Color.DarkGreen
                Else
                    c.BackColor = Color.DarkRed
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Resets every button in the visible characteristic boxes to unselected ("0" and the default
    ''' color), so choices made for one combination do not carry over to another. Boxes that are
    ''' hidden keep their marks.
    ''' </summary>
    Public Sub limpiar_combinaciones_seleccionadas(sender As Button, e As MouseEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim control_tlp As New List(Of Integer) From {17, 18, 19, 20, 21, 22, 166}

        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(Me)
            Dim tlp As New TableLayoutPanel
            If control_tlp.Contains(c.AccessibleDescription) Then
                tlp = c
                Dim gb As New GroupBox
                gb = f.gb_padre(tlp)
                If gb.Visible Then
                    For Each c_bt As Control In f.ObtenerControles(Of Button)(tlp)
                        Dim bt As New Button
                        bt = c_bt
                        bt.BackColor = SystemColors.Control
                        bt.AccessibleDescription = 0
                    Next
                End If
            End If

        Next

    End Sub
    ''' <summary>
    ''' Saves the current selections as rows of DodoM_mediciones_combinaciones_preciario for the
    ''' chosen price-list line. It resolves the concrete combination rows covered by the
    ''' characteristic choices. Each row is copied from one base row that holds the line, the
    ''' optional task type, the unit group and the coefficient. The copies are then multiplied by
    ''' the selected equipment types.
    ''' </summary>
    Private Sub guardar_combinacion_a_preciario(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        ' This check relies on contar_combinaciones_seleccionadas having turned bt_combinaciones
        ' green; a dark red status cancels before anything is read.
        For Each c As Control In f.ObtenerControles(Of Button)(gb_preciario)
            If c.Name = "bt_combinaciones" And c.BackColor = Color.DarkRed Then
                MsgBox("No ha completado la combinacion de caracteristicas seleccionada." & _
                       " Proceso cancelado")

                Exit Sub
            End If

        Next

        Dim id_preciario = -1
        ' The search text must contain "(" before f.id_dato is used on it. The id stays -1 only
        ' when no text box named tb_preciario is found.
        For Each c As Control In f.ObtenerControles(Of TextBox)(gb_preciario)
            Dim txt_preciario As New TextBox
            If c.Name = "tb_preciario" Then
                txt_preciario = c
                If Not txt_preciario.Text.Contains("(") Then
                    MsgBox("No ha seleccionado linea de preciario." & _
                       " Proceso cancelado")

                    Exit Sub
                Else
                    id_preciario = f.id_dato(txt_preciario.Text)
                    Exit For
                End If

            End If
        Next
        If id_preciario = -1 Then
            MsgBox("No ha seleccionado linea de preciario." & _
                       " Proceso cancelado")

            Exit Sub
        End If
        ' Base values shared by every row inserted below.
        Dim ht As New Hashtable From {
            {"id_preciario", id_preciario},
            {"id_asunto", _asunto},
            {"e_crear", _auth_id},
            {"f_crear", Now()}
        }
        ' Only the first task type marked "1" is used. When none is chosen, the user may continue
        ' and the key is left out of the rows.
        Dim id_tarea_tipo = -1
        For Each c As Control In f.ObtenerControles(Of Button)(gb_tarea_tipo)
            Dim bt_tarea_tipo As New Button
            If c.AccessibleDescription = 1 Then
                bt_tarea_tipo = c
                id_tarea_tipo = f.id_dato(bt_tarea_tipo.Text)
                Exit For
            End If
        Next
        If Not id_tarea_tipo = -1 Then
            ht.Add("id_tarea_tipo", id_tarea_tipo)
        Else
            If MsgBox("No ha seleccionado Tarea Tipo. Desea continuar?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                MsgBox("Proceso cancelado")
                Exit Sub
            End If
        End If

        ' The selected group's id is stored under the key id_grupo_unidad_medida_datos, the column
        ' the summary query in mostrar_descripcion_preciario joins to the datos table.
        Dim id_grupo_unidad_medida = -1
        For Each c As Control In f.ObtenerControles(Of Button)(gb_grupos_unidad_medida)
            Dim bt_grupo_unidad_medida As New Button
            If c.AccessibleDescription = 1 Then
                bt_grupo_unidad_medida = c
                id_grupo_unidad_medida = f.id_dato(bt_grupo_unidad_medida.Text)
                Exit For
            End If
        Next

        If Not id_grupo_unidad_medida = -1 Then
            ht.Add("id_grupo_unidad_medida_datos", id_grupo_unidad_medida)
        Else
            If MsgBox("No ha seleccionado Grupo de Medida. Desea continuar?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                MsgBox("Proceso cancelado")
                Exit Sub
            End If
        End If
        ' The coefficient is parsed from the control's text, and a value of 0 falls back to 1.
        Dim coeficiente As Decimal = 0
        Dim nud_coeficiente As New NumericUpDown
        For Each c As Control In f.ObtenerControles(Of NumericUpDown)(gb_coeficiente)
            If c.Name = "nud_coeficiente" Then
                nud_coeficiente = c
                coeficiente = Decimal.Parse(nud_coeficiente.Text)
                Exit For
            End If
        Next
        If Not coeficiente = 0 Then
            ht.Add("coeficiente", coeficiente)
        Else
            ht.Add("coeficiente", 1)
        End If

        ' The combination used is the first button marked "1" in the combinations box; if none is
        ' marked, the id stays -1.
        Dim id_combinaciones = -1
        For Each c As Control In f.ObtenerControles(Of Button)(gb_combinaciones)
            Dim bt_combinaciones As New Button
            If c.AccessibleDescription = 1 Then
                bt_combinaciones = c
                id_combinaciones = f.id_dato(bt_combinaciones.Text)
                Exit For
            End If
        Next

        Dim dt_caracteristicas = f.Consulta_datatable("SELECT c.id_caracteristica, r.campo_nombre, r.campoid FROM DodoM_mediciones_combinaciones_base_caracteristicas c
LEFT JOIN gstpr_wm_caracteristicas r on r.id_caracteristica=c.id_caracteristica 
WHERE c.f_eliminar IS NULL AND c.id_combinaciones = " & id_combinaciones)
        Dim where_tablas = ""
        Dim and_tablas = " AND "
        ' For each panel of the combination's characteristics, appends " AND <campoid> IN (ids) "
        ' with the selected ids. Characteristic 17 with 3 and 5 selected plus 20 with 7 selected
        ' gives " AND  <campoid of 17> IN (3,5)  AND  <campoid of 20> IN (7) ".
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(Me)
            Dim tlp_c As New TableLayoutPanel
            tlp_c = c
            For Each row In dt_caracteristicas.Rows
                If tlp_c.AccessibleDescription = row("id_caracteristica") Then
                    Dim lista_ids As New List(Of String)
                    For Each c_bt In f.ObtenerControles(Of Button)(tlp_c)
                        If c_bt.AccessibleDescription = 1 Then
                            Dim bt_id As New Button
                            bt_id = c_bt
                            lista_ids.Add(f.id_dato(bt_id.Text))
                        End If
                    Next
                    where_tablas &= and_tablas & " " & row("campoid") & " IN (" & String.Join(",", lista_ids) & ") "
                End If
            Next

        Next
        ' Returns every active type row of the combination whose characteristic ids fall within
        ' the selections, that is, every concrete combination the choices cover.
        Dim query As String = "SELECT id_combinaciones_hash, hash_combinacion as hash_caracteristica FROM DodoM_mediciones_combinaciones_tipo WHERE f_eliminar IS NULL " & vbCrLf &
            "AND id_combinaciones = " & id_combinaciones & " " & where_tablas

        Dim dt_combinaciones_hash = New DataTable
        dt_combinaciones_hash = f.Consulta_datatable(query)

        Dim lista_hashes = f.crear_list_of_hashtable_desde_datatable(dt_combinaciones_hash)

        Dim lista_hashtable As New List(Of Hashtable)
        Dim lista_hashtable_equipo As New List(Of Hashtable)
        ' Each result row becomes its own shallow clone of the base table, extended with
        ' id_combinaciones_hash and hash_caracteristica. Adding these keys to a single shared
        ' Hashtable would throw on the second row, because Add rejects an existing key.
        For Each hash In lista_hashes
            Dim ht_clon As New Hashtable
            ht_clon = ht.Clone()
            For Each item As DictionaryEntry In hash
                ht_clon.Add(item.Key, item.Value)
            Next
            lista_hashtable.Add(ht_clon)
        Next

        Dim lista_tipo_equipo As New List(Of String)

        For Each c As Control In f.ObtenerControles(Of Button)(gb_tipo_equipo)
            Dim bt_equipo As New Button
            If c.AccessibleDescription = 1 Then
                bt_equipo = c
                lista_tipo_equipo.Add(f.id_dato(bt_equipo.Text))
            End If
        Next

        ' Cross product with the equipment types: 4 type rows and 2 equipment types produce 8
        ' rows, each with its own id_tipo_equipo.
        If lista_tipo_equipo.Count > 0 Then
            For Each item In lista_tipo_equipo
                For Each item_dia In lista_hashtable
                    Dim ht_clon As New Hashtable
                    ht_clon = item_dia.Clone()
                    ht_clon.Add("id_tipo_equipo", item)
                    lista_hashtable_equipo.Add(ht_clon)
                Next

            Next
        Else
            If MsgBox("No ha seleccionado Tipo de equipo. Desea continuar?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                MsgBox("Proceso cancelado")
                Exit Sub
            Else
                ' If the user continues without equipment types, the rows are inserted without
                ' id_tipo_equipo.
                lista_hashtable_equipo = lista_hashtable
            End If
        End If

        ' When no type row matched, nothing is inserted and no message is shown.
        If Not lista_hashtable_equipo.Count = 0 Then
            f.insert_multiple_tabla(lista_hashtable_equipo, "DodoM_mediciones_combinaciones_preciario")
            MsgBox("Se ha añadido un criterio de clasificacion al preciario")


        End If
        ' The coefficient goes back to 1 after every run that reaches this point.
        nud_coeficiente.Value = 1

    End Sub
    ''' <summary>
    ''' Soft-deletes classification rows of the chosen line by setting f_eliminar and e_eliminar,
    ''' after the same status and line checks as the save handler. Matching combination rows are
    ''' found with the same characteristic filter. Task type, unit group and equipment types narrow
    ''' the UPDATE only when selected, so continuing without one of them affects rows with any value
    ''' in that field.
    ''' </summary>
    Private Sub eliminar_combinacion_de_preciario(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        For Each c As Control In f.ObtenerControles(Of Button)(gb_preciario)
            If c.Name = "bt_combinaciones" And c.BackColor = Color.DarkRed Then
                MsgBox("No ha completado la combinacion de caracteristicas seleccionada." & _
                       " Proceso cancelado")

                Exit Sub
            End If

        Next
        Dim id_preciario = -1
        For Each c As Control In f.ObtenerControles(Of TextBox)(gb_preciario)
            Dim txt_preciario As New TextBox
            If c.Name = "tb_preciario" Then
                txt_preciario = c
                If Not txt_preciario.Text.Contains("(") Then
                    MsgBox("No ha seleccionado linea de preciario." & _
                       " Proceso cancelado")

                    Exit Sub
                Else
                    id_preciario = f.id_dato(txt_preciario.Text)
                    Exit For
                End If

            End If
        Next
        If id_preciario = -1 Then
            MsgBox("No ha seleccionado linea de preciario." & _
                       " Proceso cancelado")

            Exit Sub
        End If

        Dim id_combinaciones = -1
        For Each c As Control In f.ObtenerControles(Of Button)(gb_combinaciones)
            Dim bt_combinaciones As New Button
            If c.AccessibleDescription = 1 Then
                bt_combinaciones = c
                id_combinaciones = f.id_dato(bt_combinaciones.Text)
                Exit For
            End If
        Next
        Dim dt_caracteristicas = f.Consulta_datatable("SELECT c.id_caracteristica, r.campo_nombre, r.campoid FROM DodoM_mediciones_combinaciones_base_caracteristicas c
LEFT JOIN gstpr_wm_caracteristicas r on r.id_caracteristica=c.id_caracteristica 
WHERE c.f_eliminar IS NULL AND c.id_combinaciones = " & id_combinaciones)
        Dim where_tablas = ""
        Dim and_tablas = " AND "
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(Me)
            Dim tlp_c As New TableLayoutPanel
            tlp_c = c
            For Each row In dt_caracteristicas.Rows
                If tlp_c.AccessibleDescription = row("id_caracteristica") Then
                    Dim lista_ids As New List(Of String)
                    For Each c_bt In f.ObtenerControles(Of Button)(tlp_c)
                        If c_bt.AccessibleDescription = 1 Then
                            Dim bt_id As New Button
                            bt_id = c_bt
                            lista_ids.Add(f.id_dato(bt_id.Text))
                        End If
                    Next
                    where_tablas &= and_tablas & " " & row("campoid") & " IN (" & String.Join(",", lista_ids) & ") "
                End If
            Next

        Next

        Dim query As String = "SELECT id_combinaciones_hash, hash_combinacion as hash_caracteristica FROM DodoM_mediciones_combinaciones_tipo WHERE f_eliminar IS NULL " & vbCrLf &
            "AND id_combinaciones = " & id_combinaciones & " " & where_tablas
        Dim dt = New DataTable
        dt = f.Consulta_datatable(query)

        ' The ids are joined unquoted into the IN list of the UPDATE.
        Dim lista_hash As New List(Of String)
        For Each row In dt.Rows
            lista_hash.Add(row("id_combinaciones_hash"))
        Next
        Dim id_tarea_tipo = -1
        For Each c As Control In f.ObtenerControles(Of Button)(gb_tarea_tipo)
            Dim bt_tarea_tipo As New Button
            If c.AccessibleDescription = 1 Then
                bt_tarea_tipo = c
                id_tarea_tipo = f.id_dato(bt_tarea_tipo.Text)
                Exit For
            End If
        Next
        Dim where_tarea_tipo As String = ""
        If id_tarea_tipo = -1 Then
            If MsgBox("No ha seleccionado tarea_tipo. Desea continuar?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                MsgBox("Proceso cancelado")
                Exit Sub
            End If
        Else
            where_tarea_tipo = " AND id_tarea_tipo = " & id_tarea_tipo
        End If

        Dim id_grupo_unidad_medida = -1
        For Each c As Control In f.ObtenerControles(Of Button)(gb_grupos_unidad_medida)
            Dim bt_grupo_unidad_medida As New Button
            If c.AccessibleDescription = 1 Then
                bt_grupo_unidad_medida = c
                id_grupo_unidad_medida = f.id_dato(bt_grupo_unidad_medida.Text)
                Exit For
            End If
        Next

        Dim where_grupo_unidad_medida As String = ""
        If id_grupo_unidad_medida = -1 Then
            If MsgBox("No ha seleccionado grupo unidad medida. Desea continuar?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                MsgBox("Proceso cancelado")
                Exit Sub
            End If
        Else
            where_grupo_unidad_medida = " AND id_grupo_unidad_medida_datos = " & id_grupo_unidad_medida
        End If
        Dim lista_tipo_equipo As New List(Of String)

        For Each c As Control In f.ObtenerControles(Of Button)(gb_tipo_equipo)
            Dim bt_equipo As New Button
            If c.AccessibleDescription = 1 Then
                bt_equipo = c
                lista_tipo_equipo.Add(f.id_dato(bt_equipo.Text))
            End If
        Next

        Dim where_id_tipo_equipo As String = ""

        If lista_tipo_equipo.Count = 0 Then
            If MsgBox("No ha seleccionado Tipo de equipo. Desea continuar?", MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                MsgBox("Proceso cancelado")
                Exit Sub
            End If
        Else
            where_id_tipo_equipo = " AND id_tipo_equipo IN (" & String.Join(",", lista_tipo_equipo) & ") "
        End If

        query = "UPDATE DodoM_mediciones_combinaciones_preciario SET f_eliminar = Now(), e_eliminar = " & _auth_id & " " & vbCrLf &
            "WHERE id_combinaciones_hash IN (" & String.Join(",", lista_hash) & ") " & vbCrLf &
             "AND id_preciario = " & id_preciario & where_tarea_tipo & where_grupo_unidad_medida & where_id_tipo_equipo & " AND f_eliminar IS NULL;"
        ' A nonzero result from f.ejecutar_update is reported as success; zero gives the combined
        ' error or nothing-found message.
        If Not f.ejecutar_update(query) = 0 Then
            MsgBox("Se han eliminado los criterios de clasificacion seleccionados del preciario")
        Else
            MsgBox("se ha producido un error o no se han encontrado criterios de clasificacion para eliminar")
        End If
        Dim nud_coeficiente As New NumericUpDown
        For Each c As Control In f.ObtenerControles(Of NumericUpDown)(gb_coeficiente)
            If c.Name = "nud_coeficiente" Then
                nud_coeficiente = c
                Exit For
            End If
        Next
        ' The coefficient is reset to 1 here as well, matching the save handler.
        nud_coeficiente.Value = 1
    End Sub
    ''' <summary>
    ''' Builds the Cartesian product of the lists by recursion. At each index it appends one
    ''' Hashtable from lists(index), recurses with index + 1, then removes that table so current is
    ''' restored for the next item. At index = lists.Count a copy of current goes into result, so
    ''' later backtracking cannot change it. Lists of 2 and 3 items yield 6 combinations of 2 tables
    ''' each. Any empty inner list yields none, and an empty outer list yields one empty
    ''' combination.
    ''' </summary>
    Public Sub GenerateHashtableCombinations(ByVal lists As List(Of List(Of Hashtable)), ByVal index As Integer, ByVal current As List(Of Hashtable), ByVal result As List(Of List(Of Hashtable)))
        If index = lists.Count Then
            result.Add(New List(Of Hashtable)(current))
            Return
        End If

        For Each item As Hashtable In lists(index)
            current.Add(item)
            GenerateHashtableCombinations(lists, index + 1, current, result)
            current.RemoveAt(current.Count - 1)
        Next
    End Sub

End Class
