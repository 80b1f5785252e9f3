' Builds a checkbox tree of one matter's measurement structure (contract unit, equipment type,
' equipment unit, task, isometric) from a flat query result, fills several group boxes with value
' panels, and draws a count-based pivot grid. On load, CrearNodoPadre adds the root node and
' llenartreeview nests the child nodes by comparing each row's ids with the previous row's. The
' same query result is kept in dtOriginal, and its column names fill the three combo boxes. The
' update button runs GenerarTablaDinamica, which gathers the checked nodes and their ancestors,
' turns their Tag/Name pairs into an IN filter over dtOriginal, and counts the numeric values for
' each row/column pair. Checking a node passes its state down to all of its descendants through
' Aftercheck.
Imports System.ComponentModel

Public Class Mediciones
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    ' Listas declaradas en Mediciones
    Dim lista_diametro As New List(Of String)
    Dim lista_schedule As New List(Of String)
    Dim lista_material As New List(Of String)
    Dim lista_rating As New List(Of String)
    Dim lista_tipo_union As New List(Of String)
    Dim lista_ubicacion As New List(Of String)

    Dim dtOriginal As New DataTable

    Dim nodosSeleccionados As New List(Of TreeNode)()
    Dim list_nodos_seleccionados As New List(Of Hashtable)()
    Private WithEvents worker As New BackgroundWorker

    Private Sub Mediciones_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The tree is built before the AfterCheck handler is attached, so building it never runs
        ' the cascade.
        CrearNodoPadre()

        Me.WindowState = FormWindowState.Maximized
        AddHandler trw_mediciones.AfterCheck, AddressOf Aftercheck
        ' This is the same query string as in llenartreeview and worker_DoWork. Because of that,
        ' the node Names and Tags built from it match the values and column names that
        ' GenerarTablaDinamica later filters dtOriginal on.
        dtOriginal = f.Consulta_datatable(f.consulta_estructura_mediciones_proyecto(_asunto, 0, 1, 1, 0, 0, 0, -1, -1, -1))

        Dim dtFiltrado As New DataTable
        ' Only these twelve columns are offered in the combo boxes. The node Tags used for
        ' filtering are among them.
        Dim parametros As New List(Of String) From {"id_isometrico", "id_union", "id_contrato_unidad", "id_unidad_equipo", "id_tipo_equipo", "id_tarea_tipo", "id_tipificado_tarea", "UNIDAD", "TIPO_EQUIPO", "EQUIPO", "TAREA", "ISOMETRICO"}
        dtFiltrado = f.FiltrarColumnasDataTable(dtOriginal, parametros)

        ' NULL cells and empty-string cells both become the text "0" here, before the column names
        ' are copied to the combos.
        For Each row As DataRow In dtFiltrado.Rows
            For Each col In dtFiltrado.Columns
                'Si la columna contiene un valor NULL
                If IsDBNull(row.Item(col)) = True Then
                    'Le doy un valor "0"
                    row.Item(col) = "0"
                Else
                    ' DBNull is tested first because DBNull.ToString gives an empty string. This
                    ' branch catches values that are real empty strings.
                    If String.IsNullOrEmpty(row.Item(col).ToString()) Then
                        'Otra vez la comprobación do segu
                        row.Item(col) = "0"
                    End If
                End If
            Next
        Next

        'Añado las columnas del datatable filtrado al cbFila, cbColumna, cbValor
        For Each col As DataColumn In dtFiltrado.Columns
            ' All three combos list the same columns in the same order, so a single index picks
            ' the same column in any of them.
            cbFila.Items.Add(col.ColumnName)
            cbColumna.Items.Add(col.ColumnName)
            cbValor.Items.Add(col.ColumnName)

        Next
        ' The defaults pick the first three columns. The table needs at least three columns,
        ' otherwise setting index 2 throws ArgumentOutOfRangeException.
        cbFila.SelectedIndex = 0
        cbColumna.SelectedIndex = 1
        cbValor.SelectedIndex = 2
    End Sub


    Public Function crear_tlp_tipos_equipo() As TableLayoutPanel
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)
        ' Consultar tipos de equipo
        Dim consulta_tipos_equipo As String = "SELECT t.id_tipo_equipo, t.cod_tipo_equipo FROM DodoM_norravex_tipo_equipo as t WHERE t.f_eliminar IS NULL;"
        Dim dt_tipos_equipos = f.Consulta_datatable(consulta_tipos_equipo)
        ' Crear el TableLayoutPanel
        Dim tlp_tipos_equipos As New TableLayoutPanel With {
            .Location = New Point(1, 1),
            .Name = "tlp_tipos_equipos",
            .ColumnCount = 1, ' Fijar a 1 columnas
            .RowCount = 1 + Int(dt_tipos_equipos.Rows.Count / .ColumnCount), ' Calcular el número de filas
            .AutoSize = True,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink
        } ' Posición en el formulario
        ' Establecer que las columnas se expandan para llenar el espacio
        For i = 0 To tlp_tipos_equipos.ColumnCount - 1
            ' With a single column the percent value is 1, and the one column takes the whole
            ' width.
            tlp_tipos_equipos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tipos_equipos.ColumnCount))
        Next
        tlp_tipos_equipos.RowStyles.Clear()
        ' Establecer que las filas tengan una altura fija
        For i = 0 To tlp_tipos_equipos.RowCount - 1
            ' The panel's current height is divided before it is docked, and the result is rounded
            ' to an Integer. For example, a height of 100 over 8 rows gives 12.5, which becomes 12
            ' and is then raised to the minimum of 30.
            Dim height As Integer = tlp_tipos_equipos.Height / tlp_tipos_equipos.RowCount
            If height < 30 Then height = 30 ' Establecer una altura mínima
            tlp_tipos_equipos.RowStyles.Add(New RowStyle(SizeType.Absolute, height))
        Next
        tlp_tipos_equipos.Dock = DockStyle.Fill
        tlp_tipos_equipos.AutoScroll = True
        ' Añadir botones al TableLayoutPanel
        Dim contador_filas As Integer = 0
        Dim contador_columnas As Integer = 0
        For Each tipo_equipo In dt_tipos_equipos.Rows
            Dim btn_equipo As New Button()
            ' Configurar el botón (texto, tamaño, etc.)
            btn_equipo = f.crear_cuadro_herramienta(5, tipo_equipo("cod_tipo_equipo"), "(" & tipo_equipo("id_tipo_equipo") & ") " & tipo_equipo("cod_tipo_equipo"), 0, 1)
            ' Agregar el botón al TableLayoutPanel
            tlp_tipos_equipos.Controls.Add(btn_equipo, contador_columnas, contador_filas)
            ' Avanzar en la columna y fila
            contador_columnas += 1
            ' Buttons fill the grid left to right and wrap to the next row. With ColumnCount 1,
            ' every button lands in its own row.
            If contador_columnas = tlp_tipos_equipos.ColumnCount Then
                contador_filas += 1
                contador_columnas = 0
            End If
        Next
        ' Añadir el TableLayoutPanel al formulario 
        gb_tipo_equipo.Controls.Add(tlp_tipos_equipos)
        Dim toolTip As New ToolTip()

        ' Iterar sobre todos los botones dentro de la cabecera de la pestaña
        For Each btn As Button In f.ObtenerControles(Of Button)(Me.gb_tipo_equipo)
            Dim btn_actuales As New Button
            btn_actuales = btn
            toolTip.SetToolTip(btn_actuales, btn_actuales.Text)

        Next
        Return tlp_tipos_equipos
    End Function

    Private Sub worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles worker.DoWork
        ' Código para cargar la tabla dtOriginal
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Reloads dtOriginal with the same query that the Load handler uses.
        dtOriginal = f.Consulta_datatable(f.consulta_estructura_mediciones_proyecto(_asunto, 0, 1, 1, 0, 0, 0, -1, -1, -1))
    End Sub
    Public Sub CrearNodoPadre()
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim trw_detalle_asunto As New TabControl
        Dim id_proceso_seleccion As Integer = _asunto

        Dim trw_pequeño As New TreeView
        ' The local variable points to the designer's trw_mediciones, so every change below acts
        ' on that control.
        trw_pequeño = trw_mediciones
        trw_pequeño.CheckBoxes = True
        trw_pequeño.Nodes.Clear()
        Dim dt_asuntos = New DataTable

        ' Only the row for the current matter id is requested. If the result is empty, no root is
        ' added and llenartreeview is never reached.
        dt_asuntos = f.Consulta_datatable("SELECT id_asunto, asunto FROM asuntos WHERE id_asunto = " & _asunto)

        ' BeginUpdate and EndUpdate hold back redrawing while the nodes are added.
        trw_pequeño.BeginUpdate()

        For Each Asunto In dt_asuntos.Rows
            Dim tree_node = New TreeNode
            tree_node.Name = Asunto("id_asunto")
            tree_node.Text = Asunto("asunto")
            ' The Tag "id_asunto" marks the root. llenartreeview finds the root by this Tag, and
            ' lista_para_filtrar_resultados leaves it out of the filters.
            tree_node.Tag = "id_asunto"
            trw_pequeño.Nodes.Add(tree_node)
            ' This runs once for each root row, so one matching matter builds the child levels
            ' exactly once.
            llenartreeview(trw_pequeño, _asunto)
        Next
        trw_pequeño.EndUpdate()
    End Sub

    Public Sub crear_nodo(trw As TreeView, trn_padre As TreeNode, trn_nuevo As TreeNode)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dt_tipos_ingreso = New DataTable

        ' The child is added through SelectedNode, so SelectedNode is left on the parent
        ' afterwards. llenartreeview resets SelectedNode itself before each level.
        trw.SelectedNode = trn_padre
        trw.SelectedNode.Nodes.Add(trn_nuevo)
    End Sub

    ''' <summary>
    ''' A node is created only when a row's id differs from the previous row's id at the same level.
    ''' So rows that share a parent must come in adjacent, or the same id appears as more than one
    ''' sibling.
    ''' </summary>
    Public Sub llenartreeview(trw As TreeView, id_proceso_seleccion As Integer)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim Asunto = New TreeNode


        For Each nodo As TreeNode In trw.Nodes
            ' If several top-level nodes carry this Tag, the last one becomes the parent for every
            ' level.
            If nodo.Tag = "id_asunto" Then
                Asunto = nodo
            End If
        Next

        'Todos los datos de cada medicion
        Dim dt_isometricos = New DataTable
        dt_isometricos = f.Consulta_datatable(f.consulta_estructura_mediciones_proyecto(_asunto, 0, 1, 1, 0, 0, 0, -1, -1, -1))

        ' These hold the last id seen at each level. A row that repeats the id reuses the node
        ' already made.
        Dim id_contrato_unidad_anterior = ""
        Dim id_tipo_equipo_anterior = ""
        Dim id_unidad_equipo_anterior = ""
        Dim id_tipificado_tarea_anterior = ""
        Dim id_isometrológico_anterior = ""

        ' These hold the current parent node at each level. A row missing a lower level still
        ' attaches the next level to whatever node is current.
        Dim Contrato_unidad = New TreeNode
        Dim Tipo_equipo = New TreeNode
        Dim Unidad_equipo = New TreeNode
        Dim Tipificado_tarea = New TreeNode
        Dim Tarea = New TreeNode
        Dim Isometrico = New TreeNode

        trw.SelectedNode = Asunto

        For Each medicion In dt_isometricos.Rows
            ' A new contract unit resets the lower trackers. Example: rows (U1,T1), (U1,T1),
            ' (U2,T1) give U1>T1 and U2>T1, instead of a single T1 node.
            If IsDBNull(medicion("id_contrato_unidad")) = False And medicion("id_contrato_unidad").ToString <> id_contrato_unidad_anterior Then
                Dim nodo_unidad_equipo As New TreeNode
                nodo_unidad_equipo.Name = medicion("id_contrato_unidad")
                nodo_unidad_equipo.Tag = "id_contrato_unidad"
                ' IIf evaluates both branches. The DBNull test keeps the node's Text empty instead
                ' of passing DBNull to Text.
                nodo_unidad_equipo.Text = IIf(IsDBNull(medicion("UNIDAD")), "", medicion("UNIDAD"))
                id_contrato_unidad_anterior = nodo_unidad_equipo.Name
                crear_nodo(trw, trw.SelectedNode, nodo_unidad_equipo)
                Contrato_unidad = nodo_unidad_equipo
                ' The lower parents point at the new unit, so a row without an equipment type or
                ' unit attaches its deeper nodes directly under the unit.
                Tipo_equipo = Contrato_unidad
                Unidad_equipo = Contrato_unidad
                Tipificado_tarea = Contrato_unidad
                id_tipo_equipo_anterior = ""
                id_unidad_equipo_anterior = ""
                id_tipificado_tarea_anterior = ""
            End If

            trw.SelectedNode = Contrato_unidad
            'tree vaya desde el último seleccionado.
            If IsDBNull(medicion("id_tipo_equipo")) = False And medicion("id_tipo_equipo").ToString <> id_tipo_equipo_anterior Then
                Dim nodo_tipo_equipo As New TreeNode
                nodo_tipo_equipo.Name = medicion("id_tipo_equipo")
                nodo_tipo_equipo.Tag = "id_tipo_equipo"
                nodo_tipo_equipo.Text = IIf(IsDBNull(medicion("TIPO_EQUIPO")), "", medicion("TIPO_EQUIPO"))
                id_tipo_equipo_anterior = nodo_tipo_equipo.Name
                crear_nodo(trw, trw.SelectedNode, nodo_tipo_equipo)
                Tipo_equipo = nodo_tipo_equipo
            End If

            ' Each level re-selects its stored parent, because crear_nodo left SelectedNode on the
            ' parent of the node just added.
            trw.SelectedNode = Tipo_equipo
            trw.SelectedNode.Collapse()

            If IsDBNull(medicion("id_unidad_equipo")) = False And medicion("id_unidad_equipo").ToString <> id_unidad_equipo_anterior Then
                Dim nodo_equipo As New TreeNode
                nodo_equipo.Name = medicion("id_unidad_equipo")
                nodo_equipo.Tag = "id_unidad_equipo"
                nodo_equipo.Text = IIf(IsDBNull(medicion("EQUIPO")), "", medicion("EQUIPO"))
                id_unidad_equipo_anterior = nodo_equipo.Name
                crear_nodo(trw, trw.SelectedNode, nodo_equipo)
                Unidad_equipo = nodo_equipo
                ' A new equipment unit resets the task tracker, so a task id already seen under a
                ' previous unit gets its own node here.
                id_tipificado_tarea_anterior = ""
            End If


            trw.SelectedNode = Unidad_equipo
            ' Tasks hang under the current equipment unit node. If no unit was created, they hang
            ' under the contract unit.
            If IsDBNull(medicion("id_tipificado_tarea")) = False And medicion("id_tipificado_tarea").ToString <> id_tipificado_tarea_anterior Then
                Dim nodo_tarea As New TreeNode
                nodo_tarea.Name = medicion("id_tipificado_tarea")
                nodo_tarea.Tag = "id_tipificado_tarea"
                nodo_tarea.Text = IIf(IsDBNull(medicion("TAREA")), "", medicion("TAREA"))
                id_tipificado_tarea_anterior = nodo_tarea.Name
                crear_nodo(trw, trw.SelectedNode, nodo_tarea)
                Tipificado_tarea = nodo_tarea
            End If

            trw.SelectedNode = Tipificado_tarea
            ' Isometrics are leaves under the current task node. No reference to them is kept
            ' after they are added.
            If IsDBNull(medicion("id_isometrico")) = False And medicion("id_isometrico").ToString <> id_isometrológico_anterior Then
                Dim nodo_isometrico As New TreeNode
                nodo_isometrico.Name = medicion("id_isometrico")
                nodo_isometrico.Tag = "id_isometrico"
                nodo_isometrico.Text = IIf(IsDBNull(medicion("ISOMETRICO")), "", medicion("ISOMETRICO"))
                id_isometrológico_anterior = nodo_isometrico.Name
                crear_nodo(trw, trw.SelectedNode, nodo_isometrico)
            End If
            ' SelectedNode returns to the root before the next row, so every row starts its level
            ' checks from the matter.
            trw.SelectedNode = Asunto
        Next
        ' The whole tree is shown collapsed after the build, whatever state Collapse left on
        ' individual nodes.
        trw.CollapseAll()
        id_contrato_unidad_anterior = Nothing
        id_tipo_equipo_anterior = Nothing
        id_unidad_equipo_anterior = Nothing
        id_tipificado_tarea_anterior = Nothing
        id_isometrológico_anterior = Nothing
        Contrato_unidad = Nothing
        Tipo_equipo = Nothing
        Unidad_equipo = Nothing
        Tipificado_tarea = Nothing
        ' Crear el contenido de la tabla de medición
        Dim tlp_rapido As New TableLayoutPanel
        ' Each call passes a characteristic id and a column count, and the returned panel goes
        ' into its own group box. Unit of measure uses its own builder, which fills no lists.
        tlp_rapido = crear_tlp_valores("163", 2)
        gb_tipo_equipo.Controls.Add(tlp_rapido)

        ' CREAR UBICACION
        Dim tlp_ubicacion As New TableLayoutPanel
        tlp_ubicacion = crear_tlp_valores("19", 3)
        gb_ubicacion.Controls.Add(tlp_ubicacion)

        ' CREAR UNIDAD MEDIDA
        Dim tlp_unidad_medida As New TableLayoutPanel
        tlp_unidad_medida = crear_tlp_valores_unidad_medida("162", 4)
        gb_unidad_medida.Controls.Add(tlp_unidad_medida)

        ' CREAR TIPO DE UNIÓN
        Dim tlp_tipo_union As New TableLayoutPanel
        tlp_tipo_union = crear_tlp_valores("18", 3)
        gb_tipo_union.Controls.Add(tlp_tipo_union)

    End Sub

    ''' <summary>
    ''' Reads one definition row for the characteristic, builds a query that returns id and cod from
    ''' the table it names, and gets a panel for that query. It then runs the plain query again to
    ''' refill one of the six lists, chosen by the id.
    ''' </summary>
    Public Function crear_tlp_valores(id_caracteristica As String, col As Integer) As TableLayoutPanel
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente) ' Crear TableLayoutPanel para Tipos de Equipo
        Dim hs_caracteristica_dato As New Hashtable

        ' The first row's values are looked up by key. If a key is missing, the Hashtable returns
        ' Nothing and ToString throws NullReferenceException.
        hs_caracteristica_dato = f.crear_hashtable_desde_dt(f.Consulta_datatable("Select * FROM gstpr_wm_caracteristicas WHERE id_caracteristica = " & id_caracteristica & " And id_tipo_caracteristica In (1, 3, 4) ORDER BY orden;"))

        Dim campoid As String = ""
        Dim campo_nombre As String = ""
        Dim tabla_caracteristica As String = ""
        Dim filtro_especifico As String = ""
        Dim order_by As String = ""

        campoid = hs_caracteristica_dato.Item("campoid").ToString
        campo_nombre = hs_caracteristica_dato.Item("campo_nombre").ToString
        tabla_caracteristica = hs_caracteristica_dato.Item("tabla_caracteristica").ToString
        filtro_especifico = hs_caracteristica_dato.Item("filtro_especifico").ToString
        order_by = hs_caracteristica_dato.Item("order_by").ToString

        Dim consulta As String = ""
        Dim consulta_con_filtro_busqueda As String = ""

        Dim tlp As New TableLayoutPanel
        ' filtro_especifico is appended directly after the table name, so it must carry its own
        ' leading space and WHERE. CAST AS UNSIGNED sorts by numeric value, so "2" comes before
        ' "10".
        consulta = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico & " ORDER BY CAST(" & campo_nombre & " AS UNSIGNED);"
        ' This is the same query with a HAVING condition on the cod alias; MySQL lets HAVING use
        ' select aliases. 'XXX' sits literally inside the LIKE pattern.
        consulta_con_filtro_busqueda = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico & " HAVING cod LIKE '%XXX%' ORDER BY CAST(" & campo_nombre & " AS UNSIGNED);"
        tlp = f_tlp.generar_tlp_completo_sin_acciones("", 1, 11, 1, consulta, col, "tlp_valores", 25, 12, consulta_con_filtro_busqueda)

        Dim dt_general_datos As New DataTable
        dt_general_datos = f.Consulta_datatable(consulta)

        ' Limpiar las listas antes de llenarlas
        lista_diametro.Clear()
        lista_schedule.Clear()
        lista_material.Clear()
        lista_rating.Clear()
        lista_tipo_union.Clear()
        lista_ubicacion.Clear()

        ' dato is typed Object, so dato("id") is resolved by late binding on the DataRow.
        For Each dato As Object In dt_general_datos.Rows
            ' Usar una estructura Select Case para manejar las listas de datos
            Select Case id_caracteristica
                Case "1"
                    lista_diametro.Add(dato("id"))
                Case "20"
                    lista_schedule.Add(dato("id"))
                Case "21"
                    lista_rating.Add(dato("id"))
                Case "22"
                    lista_material.Add(dato("id"))
                Case "18"
                    lista_tipo_union.Add(dato("id"))
                Case "19"
                    lista_ubicacion.Add(dato("id"))
            End Select

        Next
        Return tlp

    End Function

    ''' <summary>
    ''' Builds its queries exactly as crear_tlp_valores does, but leaves the six lists untouched.
    ''' </summary>
    Public Function crear_tlp_valores_unidad_medida(id_caracteristica As String, col As Integer) As TableLayoutPanel
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente) ' Crear TableLayoutPanel para Tipos de Equipo
        Dim hs_caracteristica_dato As New Hashtable

        hs_caracteristica_dato = f.crear_hashtable_desde_dt(f.Consulta_datatable("Select * FROM gstpr_wm_caracteristicas WHERE id_caracteristica = " & id_caracteristica & " And id_tipo_caracteristica In (1, 3, 4) ORDER BY orden;"))

        Dim campoid As String = ""
        Dim campo_nombre As String = ""
        Dim tabla_caracteristica As String = ""
        Dim filtro_especifico As String = ""
        Dim order_by As String = ""

        campoid = hs_caracteristica_dato.Item("campoid").ToString
        campo_nombre = hs_caracteristica_dato.Item("campo_nombre").ToString
        tabla_caracteristica = hs_caracteristica_dato.Item("tabla_caracteristica").ToString
        filtro_especifico = hs_caracteristica_dato.Item("filtro_especifico").ToString
        order_by = hs_caracteristica_dato.Item("order_by").ToString

        Dim consulta As String = ""
        Dim consulta_con_filtro_busqueda As String = ""

        Dim tlp As New TableLayoutPanel
        consulta = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico & " ORDER BY CAST(" & campo_nombre & " AS UNSIGNED);"
        consulta_con_filtro_busqueda = "Select " & campoid & " As id, " & campo_nombre & " As cod FROM " & tabla_caracteristica & filtro_especifico & " HAVING cod LIKE '%XXX%' ORDER BY CAST(" & campo_nombre & " AS UNSIGNED);"
        tlp = f_tlp.generar_tlp_completo_sin_acciones("", 1, 11, 1, consulta, col, "tlp_valores", 25, 12, consulta_con_filtro_busqueda)

        Return tlp

    End Function


    Public Function crear_tlp_resultados() As TableLayoutPanel
        Dim tlp As TableLayoutPanel

        Return tlp
    End Function

    Private Sub ActualizarFiltros()
    End Sub

    Private Sub btnActualizar_Click(sender As Object, e As EventArgs) Handles bt_actualizar.Click
        ' The pivot is rebuilt from dtOriginal on every click, using the current checks and combo
        ' choices.
        GenerarTablaDinamica()
    End Sub

    Private Sub GenerarTablaDinamica()
        ' PRIMERO, FILTRAR
        list_nodos_seleccionados = GetCheckedNodes(trw_mediciones)

        Dim lista_para_filtar_resultados As New List(Of String)
        ' Example result: "id_contrato_unidad IN ('5') " and "id_tipo_equipo IN ('2','3') ".
        ' Ancestors of checked nodes are included, so checking an equipment type also adds its
        ' unit to the unit filter.
        lista_para_filtar_resultados = lista_para_filtrar_resultados(list_nodos_seleccionados)

        ' Combinar todas las cadenas con el operador AND
        Dim cadena_de_filtros As String = String.Join(" AND ", lista_para_filtar_resultados)

        ' Crear un DataView para filtrar los datos del DataTable original
        Dim dv As New DataView(dtOriginal)
        ' Joining an empty list gives an empty RowFilter, which keeps every row. Each Tag must
        ' name a column of dtOriginal, or the filter throws.
        dv.RowFilter = cadena_de_filtros

        ' Obtener la tabla filtrada
        Dim dtFiltrado As DataTable = dv.ToTable()

        Dim fila = cbFila.SelectedItem?.ToString()
        Dim columna = cbColumna.SelectedItem?.ToString()
        Dim valor = cbValor.SelectedItem?.ToString()

        ' If any combo has no selection, nothing is built and the grid keeps its previous
        ' contents.
        If fila Is Nothing Or columna Is Nothing Or valor Is Nothing Then
            Return
        End If

        ' Sustituir los valores vacíos según el tipo de la columna
        For Each row As DataRow In dtFiltrado.Rows
            For Each col As DataColumn In dtFiltrado.Columns
                Dim valor_celda As Object = row(col)
                ' Blank text cells become the literal "Null", so they group together as one
                ' visible key. Other column types are set back to DBNull, whose ToString is empty.
                If valor_celda Is DBNull.Value OrElse valor_celda Is Nothing OrElse valor_celda.ToString().Trim() = "" Then
                    If col.DataType Is GetType(String) Then
                        row(col) = "Null"
                    ElseIf col.DataType Is GetType(Decimal) OrElse col.DataType Is GetType(Integer) OrElse col.DataType Is GetType(Byte) OrElse col.DataType Is GetType(Double) Then
                        row(col) = DBNull.Value
                    ElseIf col.DataType Is GetType(Boolean) Then
                        row(col) = DBNull.Value
                    ElseIf col.DataType Is GetType(DateTime) Then
                        row(col) = DBNull.Value
                    Else
                        row(col) = DBNull.Value
                    End If
                End If
            Next
        Next

        ' SEGUNDO, ACTUALIZAR PIVOT TABLE
        Dim uniqueFilas = (From r As DataRow In dtFiltrado.AsEnumerable() Select valorFila = r(fila).ToString).Distinct.ToList
        Dim uniqueColumnas = (From r As DataRow In dtFiltrado.AsEnumerable() Select valorColumna = r(columna).ToString).Distinct.ToList

        ' Crear una nueva tabla para el DataGridView con las columnas y filas únicas
        Dim dtPivot As New DataTable
        ' The first column is named after the row field. A column value equal to that name would
        ' make Columns.Add throw DuplicateNameException.
        dtPivot.Columns.Add(fila) ' Agregar columna para los valores de la columna 'Fila'

        ' Añadir columnas basadas en la columna de uniqueColumnas, luego el unique columnas con su número
        For Each col As String In uniqueColumnas
            ' Each distinct value of the column field becomes a Double column that holds the
            ' counts.
            dtPivot.Columns.Add(col, GetType(Double)) ' Agregar columnas basadas en uniqueColumnas
        Next

        ' Llenar el nuevo DataTable con los valores ya contados
        For Each filaActual As String In uniqueFilas
            Dim newRow As DataRow = dtPivot.NewRow()
            newRow(fila) = filaActual
            For Each col As String In uniqueColumnas
                'Obtener todos los datos de uniqueColumnas
                Dim dtOriginal_filtrado = dtFiltrado.AsEnumerable().Where(Function(r) r(fila).ToString() = filaActual AndAlso r(columna).ToString() = col)

                Dim count As Double = 0
                If dtOriginal_filtrado.Any() Then
                    ' This is a count, not a sum. For example, values "3", "abc", "" and "Null" in
                    ' one cell give 1, because only "3" parses as a Double.
                    count = dtOriginal_filtrado.Count(Function(r) Not String.IsNullOrEmpty(r(valor).ToString()) AndAlso Double.TryParse(r(valor).ToString(), 0))
                End If
                ' The offset of one skips the row-label column, so this writes the same cell as
                ' newRow(col).
                newRow(uniqueColumnas.IndexOf(col) + 1) = count
            Next
            dtPivot.Rows.Add(newRow)
        Next

        ' Establecer el DataSource del DataGridView
        dgvPivot.DataSource = dtPivot
    End Sub

    ''' <summary>
    ''' Setting Checked on each child raises AfterCheck again. Removing the handler first stops one
    ''' event per descendant, and the recursion below reaches the whole subtree instead.
    ''' </summary>
    Private Sub Aftercheck(sender As Object, e As TreeViewEventArgs)
        Dim trv As New TreeView
        trv = sender

        ' Desuscribir el manejador del evento para evitar recursividad
        RemoveHandler trv.AfterCheck, AddressOf Aftercheck

        Try
            ' Marcar o desmarcar todos los nodos hijos basados en el estado actual del nodo
            SetChildNodeCheckState(e.Node, e.Node.Checked)
        Finally
            ' Volver a suscribir el manejador del evento
            AddHandler trv.AfterCheck, AddressOf Aftercheck
        End Try
    End Sub

    ''' <summary>
    ''' Sets every child and then recurses into it, so all descendants at any depth take the
    ''' parent's state.
    ''' </summary>
    Private Sub SetChildNodeCheckState(parent As TreeNode, isChecked As Boolean)
        For Each childNode As TreeNode In parent.Nodes
            childNode.Checked = isChecked
            ' Si el nodo hijo tiene hijos, establecer también su estado de verificación
            If childNode.Nodes.Count > 0 Then
                ' Llamada recursiva para marcar o desmarcar los hijos
                SetChildNodeCheckState(childNode, isChecked)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns one Hashtable with Text, Tag and Name for each checked node and each of its
    ''' ancestors. An empty tree gives an empty list, which later means no filter.
    ''' </summary>
    Private Function GetCheckedNodes(ByVal tv As TreeView) As List(Of Hashtable)
        ' Función para obtener los nodos marcados en un TreeView
        Dim list_nodos_padres_seleccionados As New List(Of Hashtable)

        If tv.Nodes Is Nothing OrElse tv.Nodes.Count = 0 Then
            Return list_nodos_padres_seleccionados
        End If

        Dim root As New TreeNode

        ' Every node in tv.Nodes has no Parent, so the last top-level node becomes root, and only
        ' its subtree is visited.
        For Each node In tv.Nodes
            If node.Parent Is Nothing Then
                root = node
            End If
        Next

        ' nodosSeleccionados is shared across calls, so it is cleared before each collection.
        nodosSeleccionados.Clear()
        ObtenerNodosSeleccionadosYPadres(root)

        For Each nodo In nodosSeleccionados
            Dim row As New Hashtable
            row("Text") = nodo.Text
            row("Tag") = nodo.Tag
            row("Name") = nodo.Name
            list_nodos_padres_seleccionados.Add(row)
        Next

        Return list_nodos_padres_seleccionados

    End Function
    ''' <summary>
    ''' Post-order walk: children are visited before the node itself, so descendants enter the list
    ''' before their ancestors.
    ''' </summary>
    Public Sub ObtenerNodosSeleccionadosYPadres(nodo As TreeNode)
        ' Recorrer todos los nodos hijos primero
        For Each child As TreeNode In nodo.Nodes
            ObtenerNodosSeleccionadosYPadres(child)
        Next

        ' Si el nodo actual está marcado, agregarlo y sus padres a la lista
        If nodo.Checked Then
            ' Verificar si el nodo ya está en la lista para evitar duplicados
            If Not nodosSeleccionados.Contains(nodo) Then
                nodosSeleccionados.Add(nodo)
            End If

            ' Recorrer todos los nodos padres hasta la raíz y agregarlos
            Dim nodoPadre As TreeNode = nodo.Parent
            ' The climb goes all the way to the root, so the "id_asunto" node is always added when
            ' any node is checked.
            While Not nodoPadre Is Nothing
                If Not nodosSeleccionados.Contains(nodoPadre) Then
                    nodosSeleccionados.Add(nodoPadre)
                End If
                nodoPadre = nodoPadre.Parent
            End While
        End If

    End Sub
    ''' <summary>
    ''' First pass: collect the distinct Tags, in the order first seen. Second pass: gather the
    ''' quoted Names for each Tag. Example: {id_tipo_equipo, 4}, {id_contrato_unidad, 2} and the
    ''' root give "id_tipo_equipo IN ('4') " and "id_contrato_unidad IN ('2') ".
    ''' </summary>
    Public Function lista_para_filtrar_resultados(list_nodos As List(Of Hashtable)) As List(Of String)
        Dim string_filtro As New List(Of String)
        Dim lista_elementos_a_filtrar As New List(Of String)
        Dim lista_tipos_elemento As New List(Of String)

        '1) Es un dato con su tipo asociado concreto. Se filtrará de la siguiente manera: [id_isometrico] IN (1200)
        For Each element1 In list_nodos
            For Each element2 As DictionaryEntry In element1
                ' The root's Tag is skipped, because dtOriginal has no id_asunto column to filter
                ' on.
                If element2.Key = "Tag" And Not element2.Value = "id_asunto" Then
                    If Not lista_tipos_elemento.Contains(element2.Value) Then
                        lista_tipos_elemento.Add(element2.Value)
                    End If

                End If
            Next
        Next

        Dim cadena_de_filtros As String = ""
        For Each tipo_elemento In lista_tipos_elemento
            Dim lista_elementos_a_filtrar_sublista As New List(Of String)
            For Each element1 In list_nodos
                Dim name As String = ""
                Dim tag As String = ""

                For Each element2 As DictionaryEntry In element1
                    If element2.Key = "Tag" Then
                        tag = element2.Value
                    ElseIf element2.Key = "Name" Then
                        name = element2.Value
                    End If
                Next

                ' Names are quoted as strings. RowFilter compares them against the column values
                ' by converting between the types.
                If tipo_elemento = tag Then
                    lista_elementos_a_filtrar_sublista.Add("'" & name & "'")
                End If
            Next

            'Buscar todos los elementos que tengan ese mismo tipo de elemento y añadir al sublista
            cadena_de_filtros = tipo_elemento & " IN (" & String.Join(",", lista_elementos_a_filtrar_sublista) & ") "
            string_filtro.Add(cadena_de_filtros)
        Next

        Return string_filtro

    End Function

End Class
