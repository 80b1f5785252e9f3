' Builds the production-breakdown form at load time and rebuilds its lower panels as the user
' picks a task, an isometric or filters. Selection cascades one way: a task (or the batch of union
' ids) sets the isometric buttons, an isometric sets the spool buttons, and those plus the
' union-type and shop/field filters decide which union buttons and which production grid are
' shown. The chosen date, process and welder 1 feed a WPS check over the grid rows, whose results
' sit in three per-union maps that the WPS combo later reads. Selection state lives in control
' properties (Tag 1, AccessibleName, AccessibleDescription) rather than in fields.
Imports System.ComponentModel
Imports MySqlConnector

''' <summary>
''' Construcción de la pantalla del desglose de producción: tarea (o lote de consulta 3), contexto del
''' equipo, fecha/turno/proceso, filtros, isométricos, spools, uniones, fases de producción y
''' empleados. Los nombres de los controles son los que leen guardar_produccion y las funciones de
''' WPS y de sincronización de la rejilla.
''' </summary>
Partial Public Class DesgloseProduccionInversiones
    Inherits Form

    ' Fases de producción: el número entre paréntesis es el id_cod_operario que lee guardar_produccion.
    Private Shared ReadOnly FasesProduccion As String() = {"(1) Armado", "(2) Punteado", "(3) Soldado", "(4) Corte", "(8) Embridado", "(9) Apriete", "(10) Borrar producción"}
    ' Botones de operario y su texto.
    Private Shared ReadOnly TextosBotonesEmpleado As String() = {"Tubero 1", "Tubero 2", "Soldador 1", "Soldador 2", "Montador 1", "Montador 2"}
    ''' <summary>
    ''' Created in CrearPanelEmpleados and only wired to the employee search in the background
    ''' worker, so the panel must exist before the worker starts.
    ''' </summary>
    Private _tbEmpleado As TextBox
    Private _lbxEmpleado As ListBox

    Private Sub DesgloseProduccionInversiones_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The order below matters: in batch mode CargarLote must fill the batch tables before
        ' CargarIsometricos reads them, and CrearPanelEmpleados must create the search controls
        ' before the worker attaches handlers to them.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Me.Text = "Desglose producción " & f.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        If ModoLoteConsulta3 Then CargarLote(f)
        CrearPanelTarea(f)
        CrearPanelesContexto(f)
        CrearPanelAvances(f)
        CrearPanelesFiltro()
        CrearPanelEmpleados(f)
        CargarIsometricos()
        ' La lista de empleados se carga en segundo plano; el buscador responde cuando termina.
        Cargar_empleados_worker.RunWorkerAsync()
    End Sub

    Private Sub Cargar_empleados_worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles Cargar_empleados_worker.DoWork
        Dim empleado As New Empleado(_auth_id, todosEmpleados, Now.ToShortDateString())
        ' Soldadores con su código de soldador además de la plantilla vigente.
        todosEmpleados = empleado.getSoldadores
        ' Every search event is routed to this one Empleado instance, so the text box, suggestion
        ' list and double-click choice share its state.
        AddHandler _tbEmpleado.TextChanged, AddressOf empleado.tb_TextChanged
        AddHandler _tbEmpleado.Click, AddressOf empleado.input_Click
        AddHandler _lbxEmpleado.KeyUp, AddressOf empleado.lista_autocomplete_KeyUp
        AddHandler _lbxEmpleado.DoubleClick, Sub() empleado.elegirEmpleado(_lbxEmpleado, _tbEmpleado)
    End Sub

    ''' <summary>Parámetros @i0..@in de una lista IN de enteros.</summary>
    Private Shared Function ParametrosIn(ids As IEnumerable(Of Integer), parametros As List(Of MySqlParameter)) As String
        ' Each call numbers its names from @i0; for ids {5, 7} it adds @i0=5 and @i1=7 to
        ' parametros and returns "@i0,@i1".
        Dim nombres As New List(Of String)
        For Each id In ids
            nombres.Add("@i" & nombres.Count)
            parametros.Add(New MySqlParameter(nombres.Last(), id))
        Next
        ' With no ids the caller's "IN (NULL)" matches no row, so an empty id list yields an empty
        ' result instead of a syntax error.
        Return If(nombres.Count = 0, "NULL", String.Join(",", nombres))
    End Function

    Private Shared Function Parametros(ParamArray pares() As Object) As List(Of MySqlParameter)
        Dim lista As New List(Of MySqlParameter)
        For i = 0 To pares.Length - 2 Step 2
            lista.Add(New MySqlParameter(CStr(pares(i)), pares(i + 1)))
        Next
        Return lista
    End Function

    ''' <summary>Lote de consulta 3: isométricos de las uniones pendientes y sus uniones.</summary>
    Private Sub CargarLote(f As Funciones)
        ' Maps each isometric id to the union ids of the batch that belong to it; CargarUniones
        ' uses it to restrict the union buttons in batch mode.
        _loteUnionPorIsometrico = New Dictionary(Of Integer, List(Of Integer))
        Dim p As New List(Of MySqlParameter)
        Dim dt = f.Consulta_datatable_p("SELECT u.id_union, i.id_isometrico, i.cod_isometrico FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico WHERE u.id_union IN (" & ParametrosIn(If(LoteIdsUnion, New List(Of Integer)), p) & ") ORDER BY i.cod_isometrico", p)
        ' The columns are named id and cod to match the aliases CargarIsometricos expects, so both
        ' modes fill the isometric panel the same way.
        _loteIsometricos = New DataTable
        _loteIsometricos.Columns.Add("id", GetType(Integer))
        _loteIsometricos.Columns.Add("cod", GetType(String))
        ' On a failed query the table keeps its columns with no rows, so the isometric panel shows
        ' zero entries.
        If dt Is Nothing Then Return
        For Each r As DataRow In dt.Rows
            Dim idIso = Convert.ToInt32(r("id_isometrico"))
            ' Rows come ordered by isometric code, so each isometric is added once, at its first
            ' union. Unions 10 and 11 on isometric 3 and union 12 on isometric 5 give {3: [10,
            ' 11], 5: [12]} and two table rows.
            If Not _loteUnionPorIsometrico.ContainsKey(idIso) Then
                _loteUnionPorIsometrico(idIso) = New List(Of Integer)
                _loteIsometricos.Rows.Add(idIso, Convert.ToString(r("cod_isometrico")))
            End If
            _loteUnionPorIsometrico(idIso).Add(Convert.ToInt32(r("id_union")))
        Next
    End Sub

    Private Sub CrearPanelTarea(f As Funciones)
        Dim tlp As TableLayoutPanel = f.crear_tlp(5, 1, "tlp_tarea", 0)
        gb_tareas.Controls.Add(tlp)
        Dim bt_avance As Button = f.crear_cuadro_herramienta(5, "bt_avance_tarea", "", "0", 1)
        ' Clicking the progress button recomputes it for whatever task is current at click time,
        ' including one chosen later from the combo.
        AddHandler bt_avance.Click, Sub() bt_avance.Text = calculo_avance_tarea(id_tipificado_tarea) & " %"
        If ModoLoteConsulta3 Then
            ' In batch mode no task is shown; the label only reports how many union ids the batch
            ' holds.
            tlp.Controls.Add(f.crear_cuadro_herramienta(4, "lb_tarea", "Lote consulta 3: " & If(LoteIdsUnion, New List(Of Integer)).Count & " uniones pendientes de soldar", "0", 1), 0, 0)
        ElseIf ModoSeleccionTarea Then
            ' Desde el raíl no llega tarea: se elige entre las tareas de los equipos del asunto.
            Dim cmb As ComboBox = f.crear_cuadro_herramienta(1, "cmb_tarea", "", "0", 1)
            cmb.DropDownStyle = ComboBoxStyle.DropDownList
            cmb.DisplayMember = "Nombre"
            cmb.ValueMember = "Id"
            tlp.Controls.Add(cmb, 0, 0)
            ' Only tasks not flagged deleted, whose unit-equipment link is not flagged deleted,
            ' and whose contract belongs to this asunto are listed; Id is the value and Nombre the
            ' shown text.
            cmb.DataSource = f.Consulta_datatable_p("SELECT t.id_tipificado_tarea AS Id, CONCAT('(', t.id_tipificado_tarea, ') ', IFNULL(re.cod_equipo, ''), ' · ', IFNULL(t.descripcion, '')) AS Nombre " &
                "FROM DodoM_tipificado_tareas t INNER JOIN DodoM_norravex_unidad_equipo ue ON ue.id_unidad_equipo = t.id_unidad_equipo AND ue.f_eliminar IS NULL " &
                "INNER JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = ue.id_contrato_unidad " &
                "INNER JOIN DodoM_contrato_cliente cc ON cc.id_contrato_cliente = cu.id_contrato_cliente " &
                "LEFT JOIN DodoM_norravex_equipos re ON re.id_equipo = ue.id_equipo WHERE t.f_eliminar IS NULL AND cc.id_asunto = @asunto ORDER BY Nombre", Parametros("@asunto", _asunto))
            ' Cleared after binding so no task starts selected; SelectionChangeCommitted then
            ' fires only when the user picks one.
            cmb.SelectedIndex = -1
            ' Remains True until seleccionar_tarea runs for a non-null value.
            _pendienteSeleccionTarea = True
            AddHandler cmb.SelectionChangeCommitted, AddressOf seleccionar_tarea
        Else
            tlp.Controls.Add(f.crear_cuadro_herramienta(4, "lb_tarea", "(" & id_tipificado_tarea & ") " & f.Consulta_string("SELECT descripcion FROM DodoM_tipificado_tareas WHERE id_tipificado_tarea = " & id_tipificado_tarea, "descripcion"), "0", 1), 0, 0)
        End If
        ' All three branches put their control at column 0 row 0, so this lookup always finds it
        ' and lets it span the four columns left of the progress button.
        tlp.SetColumnSpan(tlp.GetControlFromPosition(0, 0), 4)
        bt_avance.Text = calculo_avance_tarea(id_tipificado_tarea) & " %"
        tlp.Controls.Add(bt_avance, 4, 0)
    End Sub

    Private Sub seleccionar_tarea(sender As Object, e As EventArgs)
        Dim cmb = DirectCast(sender, ComboBox)
        If cmb.SelectedValue Is Nothing Then Return
        ' Everything below depends on this id: the progress text, the context labels and the
        ' isometric list are all rebuilt for the new task.
        id_tipificado_tarea = Convert.ToInt32(cmb.SelectedValue)
        _pendienteSeleccionTarea = False
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The progress button is found by name because CrearPanelTarea keeps no reference to it.
        For Each bt As Button In f.ObtenerControles(Of Button)(gb_tareas)
            If bt.Name = "bt_avance_tarea" Then bt.Text = calculo_avance_tarea(id_tipificado_tarea) & " %"
        Next
        CrearPanelesContexto(f)
        CargarIsometricos()
    End Sub

    ''' <summary>Unidad, tipo de equipo y equipo de la tarea, como etiquetas informativas.</summary>
    Private Sub CrearPanelesContexto(f As Funciones)
        ' LEFT JOINs keep the task row even when its equipment, type or unit is missing; those
        ' fields then come back null.
        Dim dt = f.Consulta_datatable_p("SELECT t.id_unidad_equipo, re.cod_equipo, te.cod_tipo_equipo, UPPER(u.cod_unidad) AS cod_unidad FROM DodoM_tipificado_tareas t " &
            "LEFT JOIN DodoM_norravex_unidad_equipo ue ON ue.id_unidad_equipo = t.id_unidad_equipo LEFT JOIN DodoM_norravex_equipos re ON re.id_equipo = ue.id_equipo " &
            "LEFT JOIN DodoM_norravex_tipo_equipo te ON te.id_tipo_equipo = re.id_tipo_equipo LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = ue.id_contrato_unidad " &
            "LEFT JOIN DodoM_norravex_unidad u ON u.id_unidad = cu.id_unidad WHERE t.id_tipificado_tarea = @id", Parametros("@id", id_tipificado_tarea))
        Dim fila As DataRow = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, dt.Rows(0), Nothing)
        ' When the task has no unit-equipment link, id_unidad_equipo keeps whatever value it held
        ' before.
        If fila IsNot Nothing AndAlso Not IsDBNull(fila("id_unidad_equipo")) Then id_unidad_equipo = Convert.ToInt32(fila("id_unidad_equipo"))
        For Each par In {Tuple.Create(gb_equipos, "cod_equipo"), Tuple.Create(gb_tipos_equipos, "cod_tipo_equipo"), Tuple.Create(gb_unidad_contrato, "cod_unidad")}
            ' Each box is cleared first, so calling this again after a task change replaces the
            ' labels instead of stacking them.
            par.Item1.Controls.Clear()
            par.Item1.Controls.Add(f.crear_cuadro_herramienta(4, "lb_" & par.Item2, ObtenerCampoTexto(fila, par.Item2), "0", 1))
        Next
    End Sub

    Private Sub CrearPanelAvances(f As Funciones)
        Dim tlp As TableLayoutPanel = f.crear_tlp(6, 1, "tlp_avances", 0)
        Dim dtp As DateTimePicker = f.crear_cuadro_herramienta(3, "dtp_fecha_produccion", "", "0", 1)
        Dim ck_noche As CheckBox = f.crear_cuadro_herramienta(6, "ck_turno_noche", "Noche", "Turno de noche", 1)
        Dim ck_auto As CheckBox = f.crear_cuadro_herramienta(6, "ck_autocompletar_soldado", "Autocompl.", "Al soldar, completa armado y punteado que falten", 1)
        Dim bt_gtaw As Button = f.crear_cuadro_herramienta(5, "bt_proc_gtaw", "GTAW", "0", 1)
        Dim bt_smaw As Button = f.crear_cuadro_herramienta(5, "bt_proc_smaw", "SMAW", "0", 1)
        ' GTAW starts selected and SMAW unselected; the Tag value 1 marks a selected process
        ' button.
        EstablecerSeleccionProceso(bt_gtaw, True)
        EstablecerSeleccionProceso(bt_smaw, False)
        AddHandler bt_gtaw.Click, AddressOf cambiar_proceso_soldadura
        AddHandler bt_smaw.Click, AddressOf cambiar_proceso_soldadura
        ' A different date can change which welder qualifications apply, so the WPS check is
        ' redone.
        AddHandler dtp.ValueChanged, Sub() RecalcularWpsSoldador()
        tlp.Controls.Add(dtp, 0, 0)
        tlp.SetColumnSpan(dtp, 2)
        tlp.Controls.Add(ck_noche, 2, 0)
        tlp.Controls.Add(ck_auto, 3, 0)
        tlp.Controls.Add(bt_gtaw, 4, 0)
        tlp.Controls.Add(bt_smaw, 5, 0)
        gb_avances.Controls.Add(tlp)

        ' Fases de producción: cada botón guarda la fase en las uniones marcadas.
        Dim tlp_fases As TableLayoutPanel = f.crear_tlp(FasesProduccion.Length, 1, "tlp_fases_produccion", 0)
        For i = 0 To FasesProduccion.Length - 1
            ' The button name is built from the number in the phase text; every phase button
            ' shares guardar_produccion as its click handler.
            Dim bt As Button = f.crear_cuadro_herramienta(5, "bt_fase_" & f.id_dato(FasesProduccion(i)), FasesProduccion(i), "0", 1)
            AddHandler bt.Click, AddressOf guardar_produccion
            tlp_fases.Controls.Add(bt, i, 0)
        Next
        gb_avance_iso.Controls.Add(tlp_fases)
    End Sub

    Private Sub cambiar_proceso_soldadura(sender As Object, e As EventArgs)
        Dim bt = DirectCast(sender, Button)
        ' Flips only the clicked button: Tag 1 becomes unselected, any other Tag becomes selected.
        ' The WPS check is then redone because it depends on the process.
        EstablecerSeleccionProceso(bt, Convert.ToInt32(bt.Tag) <> 1)
        RecalcularWpsSoldador()
    End Sub

    ''' <summary>Filtros de uniones por tipo de unión y por campo/taller (marcados en AccessibleDescription).</summary>
    Private Sub CrearPanelesFiltro()
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        ' The same Click handler goes to both filter panels, so toggling any filter reloads the
        ' unions.
        Dim handlers As New Dictionary(Of String, [Delegate]) From {{"Click", New EventHandler(AddressOf filtrar_uniones)}}
        gb_tipos_union.Controls.Add(f_tlp.generar_tlp_completo_sin_acciones_gpt("1", 35, 11, 1, f.consulta_tipos_union(0), 4, "tlp_t_union", 30, 12, f.consulta_tipos_union(1), handlers))
        gb_taller_campo.Controls.Add(f_tlp.generar_tlp_completo_sin_acciones_gpt("1", 35, 11, 1, f.consulta_taller_campo(0), 2, "tlp_taller_campo", 30, 12, f.consulta_taller_campo(1), handlers))
    End Sub

    Private Sub filtrar_uniones(sender As Object, e As EventArgs)
        ' Without an isometric in view there is no union list to filter, so the click only changes
        ' the filter state.
        If ObtenerIdIsometricoSeleccionadoEnVista() > 0 Then CargarUniones()
    End Sub

    Private Function IdsMarcados(gb As GroupBox) As List(Of Integer)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ids As New List(Of Integer)
        For Each bt As Button In f.ObtenerControles(Of Button)(gb)
            Dim id As Integer
            ' A button counts only when its parent is tagged BTT, it is marked with
            ' AccessibleDescription "1" and its text yields an integer through id_dato. An empty
            ' result means that filter is not applied.
            If bt.Parent IsNot Nothing AndAlso Convert.ToString(bt.Parent.Tag) = "BTT" AndAlso Convert.ToString(bt.AccessibleDescription) = "1" AndAlso Integer.TryParse(f.id_dato(bt.Text), id) Then ids.Add(id)
        Next
        Return ids
    End Function

    Private Sub CrearPanelEmpleados(f As Funciones)
        ' Three columns by six rows: the search box in column 0 row 0 with its suggestion list
        ' spanning rows 1 to 5, and the operator and action buttons in columns 1 and 2.
        Dim tlp As TableLayoutPanel = f.crear_tlp(3, 6, "tlp_empleados", 1)
        ' Filas de alto fijo: la lista de sugerencias del buscador (lbx) nunca queda sin alto.
        tlp.RowStyles.Clear()
        For i = 0 To 5
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        Next
        _tbEmpleado = f.crear_cuadro_herramienta(2, "tb_empleado", "", "0", 1)
        _lbxEmpleado = New ListBox With {.Name = "lbx_empleado", .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right, .IntegralHeight = False}
        tlp.Controls.Add(_tbEmpleado, 0, 0)
        tlp.Controls.Add(_lbxEmpleado, 0, 1)
        tlp.SetRowSpan(_lbxEmpleado, 5)
        ' TextosBotonesEmpleado is indexed with the positions of NombresBotonesEmpleado, so it
        ' needs at least as many entries. Button i goes to column 1 + i Mod 2, row i \ 2: i = 0 to
        ' 5 fill rows 0 to 2.
        For i = 0 To NombresBotonesEmpleado.Length - 1
            Dim bt As Button = f.crear_cuadro_herramienta(5, NombresBotonesEmpleado(i), TextosBotonesEmpleado(i), "0", 1)
            ' An empty AccessibleName means no employee is assigned; asignar_empleado_boton stores
            ' the employee code there.
            bt.AccessibleName = ""
            AddHandler bt.Click, AddressOf asignar_empleado_boton
            tlp.Controls.Add(bt, 1 + i Mod 2, i \ 2)
        Next
        ' Contar: la unión cortada suma en la cuenta de soldaduras (guardar_produccion, fase corte).
        Dim bt_contar As Button = f.crear_cuadro_herramienta(5, "bt_contar", "Contar", "0", 1)
        ' Contar is a toggle with the same Tag convention as the process buttons.
        AddHandler bt_contar.Click, Sub() EstablecerSeleccionProceso(bt_contar, Convert.ToInt32(bt_contar.Tag) <> 1)
        Dim bt_borrar As Button = f.crear_cuadro_herramienta(5, "bt_borrar_empleados", "Borrar", "0", 1)
        AddHandler bt_borrar.Click, Sub() borrar_boton_datos_produccion()
        ' Row 3 sits just below the six operator buttons; the WPS combo takes row 4 across both
        ' columns.
        tlp.Controls.Add(bt_contar, 1, 3)
        tlp.Controls.Add(bt_borrar, 2, 3)
        Dim cmb_wps As ComboBox = f.crear_cuadro_herramienta(1, "cmb_wps_soldador", "", "0", 1)
        tlp.Controls.Add(cmb_wps, 1, 4)
        tlp.SetColumnSpan(cmb_wps, 2)
        gb_empleados.Controls.Add(tlp)
        CargarComboWpsPorDefecto(cmb_wps)
        ' The handler is attached after the default items are loaded and fires only on a user
        ' choice.
        AddHandler cmb_wps.SelectionChangeCommitted, AddressOf aplicar_wps_combo_uniones_marcadas
    End Sub

    ''' <summary>
    ''' Pone en el botón de operario el empleado del buscador (código en AccessibleName, Tag 1). Un
    ''' segundo clic lo quita. Con el soldador 1 se validan los WPS de las uniones en vista.
    ''' </summary>
    Private Sub asignar_empleado_boton(sender As Object, e As EventArgs)
        Dim bt = DirectCast(sender, Button)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cod As Integer
        ' A button already holding an employee (Tag 1) is emptied whatever the search box
        ' contains.
        If Convert.ToInt32(bt.Tag) = 1 Then
            bt.Tag = 0
            bt.BackColor = SystemColors.Control
            bt.AccessibleName = ""
            _toolTipEmpleados.SetToolTip(bt, Nothing)
        ElseIf Integer.TryParse(f.id_dato(_tbEmpleado.Text), cod) Then
            bt.Tag = 1
            bt.BackColor = Color.PaleGreen
            bt.AccessibleName = cod.ToString()
            _toolTipEmpleados.SetToolTip(bt, _tbEmpleado.Text)
        End If
        ' Assigning or clearing welder 1 changes the qualifications the WPS check uses, so the
        ' grid is checked again.
        If bt.Name = "bt_sold1" Then RecalcularWpsSoldador()
    End Sub

    Private Function CodigoSoldador1() As Integer
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each bt As Button In f.ObtenerControles(Of Button)(gb_empleados)
            Dim cod As Integer
            ' Only an assigned welder 1 with a numeric code counts.
            If bt.Name = "bt_sold1" AndAlso Convert.ToInt32(bt.Tag) = 1 AndAlso Integer.TryParse(bt.AccessibleName, cod) Then Return cod
        Next
        ' -1 means no welder 1; RecalcularWpsSoldador treats any value of 0 or below as none.
        Return -1
    End Function

    ''' <summary>
    ''' Valida cada unión en vista (sin WPS ya guardado) contra las homologaciones del soldador 1 en
    ''' la fecha y proceso elegidos: guarda el WPS casado, y las opciones cuando hay varias (la
    ''' celda wps abre entonces el selector), y lo muestra en la columna wps.
    ''' </summary>
    Private Sub RecalcularWpsSoldador()
        ' The maps are emptied before any early return, so with no welder, grid or isometric no
        ' earlier result is left for the combo to apply.
        _wpsIdPorUnion.Clear()
        _wpsOpcionesPorUnion.Clear()
        _wpsRequiereSeleccionManualUnion.Clear()
        Dim codSoldador = CodigoSoldador1()
        Dim dtg = ObtenerGridAvancesUniones()
        If codSoldador <= 0 OrElse dtg Is Nothing OrElse ObtenerIdIsometricoSeleccionadoEnVista() <= 0 Then Return
        Dim ids = dtg.Rows.Cast(Of DataGridViewRow)().Select(Function(r) ObtenerIdUnionDesdeFilaGrid(r)).Where(Function(id) id > 0).ToList()
        ' Unions that already have a WPS saved with their production are skipped, and their cells
        ' are left as they are.
        Dim conWps = ObtenerIdsUnionConWpsProduccion(ids)
        Dim colWps = ObtenerColumnaIndexWps(dtg)
        Dim fecha = ObtenerFechaSoldadoSeleccionada()
        Dim proceso = ObtenerProcesoSoldaduraSeleccionado()
        For Each row As DataGridViewRow In dtg.Rows
            Dim idUnion = ObtenerIdUnionDesdeFilaGrid(row)
            If idUnion <= 0 OrElse conWps.Contains(idUnion) Then Continue For
            Dim dt = ConsultarValidacionWpsUnion(idUnion, codSoldador, fecha, proceso)
            ' Only the first row of the check result is used for each union.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Continue For
            Dim fila = dt.Rows(0)
            Dim idWps As Integer
            ' A failed parse leaves idWps at 0, which is not stored as a match.
            Integer.TryParse(ObtenerCampoTexto(fila, "id_wps"), idWps)
            Dim compatibles = ObtenerCampoTexto(fila, "wps_compatibles")
            If idWps > 0 Then _wpsIdPorUnion(idUnion) = idWps
            ' With more than one compatible WPS, for example two ids, the options are stored and
            ' the union is marked for a manual choice; with one, only the matched id is kept.
            If ContarIdsWpsCompatibles(compatibles) > 1 Then
                _wpsOpcionesPorUnion(idUnion) = CargarOpcionesWpsDesdeCompatibles(compatibles)
                _wpsRequiereSeleccionManualUnion.Add(idUnion)
            End If
            ' The cell is written only if the grid has a wps column.
            If colWps >= 0 Then row.Cells(colWps).Value = FormatearTextoWps(Nothing, idWps, ObtenerCampoTexto(fila, "wps_compatibles_texto"))
        Next
    End Sub

    ''' <summary>El WPS elegido en el combo pasa a las uniones marcadas que lo tienen entre sus opciones.</summary>
    Private Sub aplicar_wps_combo_uniones_marcadas(sender As Object, e As EventArgs)
        Dim cmb = DirectCast(sender, ComboBox)
        Dim dtg = ObtenerGridAvancesUniones()
        If cmb.SelectedValue Is Nothing OrElse dtg Is Nothing Then Return
        Dim idWps = Convert.ToInt32(cmb.SelectedValue)
        Dim colWps = ObtenerColumnaIndexWps(dtg)
        ' Only selected grid rows are changed, and only those with stored options; unions with a
        ' single match or none have no entry and keep their WPS.
        For Each row As DataGridViewRow In dtg.SelectedRows
            Dim idUnion = ObtenerIdUnionDesdeFilaGrid(row)
            Dim opciones As List(Of WpsOpcionItem) = Nothing
            If Not _wpsOpcionesPorUnion.TryGetValue(idUnion, opciones) Then Continue For
            Dim opcion = opciones.FirstOrDefault(Function(o) o.Id = idWps)
            ' A WPS that is not among this union's options is ignored for that row.
            If opcion Is Nothing Then Continue For
            _wpsIdPorUnion(idUnion) = idWps
            If colWps >= 0 Then row.Cells(colWps).Value = opcion.Texto
        Next
    End Sub

    ''' <summary>Isométricos de la tarea, o del lote de consulta 3.</summary>
    Private Sub CargarIsometricos()
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The spool, union and production panels depend on the chosen isometric, so they are
        ' emptied until one is picked again.
        For Each gb In {gb_isometricos, gb_tramos, gb_uniones, gb_avances_union}
            gb.Controls.Clear()
        Next
        ' In batch mode the table from CargarLote is used as is; otherwise the task's isometrics
        ' not flagged deleted are read, one row per isometric.
        Dim dt As DataTable = _loteIsometricos
        If Not ModoLoteConsulta3 Then
            dt = f.Consulta_datatable_p("SELECT i.id_isometrico AS id, i.cod_isometrico AS cod FROM DodoM_tipificado_tareas_iso ti " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = ti.id_isometrico AND i.f_eliminar IS NULL " &
                "WHERE ti.f_eliminar IS NULL AND ti.id_tipificado_tarea = @id GROUP BY i.id_isometrico ORDER BY i.cod_isometrico", Parametros("@id", id_tipificado_tarea))
        End If
        Dim n As Integer = If(dt Is Nothing, 0, dt.Rows.Count)
        ' Two buttons per row with at least one row: n = 5 gives 3 rows, n = 0 gives 1.
        Dim tlp As TableLayoutPanel = f.crear_tlp(2, Math.Max(1, (n + 1) \ 2), "tlp_isometricos", 1)
        tlp.RowStyles.Clear()
        For i = 0 To tlp.RowCount - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        Next
        For i = 0 To n - 1
            ' The id goes in parentheses at the start of the text so seleccionar_isometrico can
            ' read it back with id_dato.
            Dim bt As Button = f.crear_cuadro_herramienta(5, "bt_iso_" & dt.Rows(i)("id"), "(" & dt.Rows(i)("id") & ") " & dt.Rows(i)("cod"), "0", 1)
            AddHandler bt.Click, AddressOf seleccionar_isometrico
            tlp.Controls.Add(bt, i Mod 2, i \ 2)
        Next
        gb_isometricos.Controls.Add(tlp)
        gb_isometricos.Text = "Isometricos (" & n & ")"
    End Sub

    Private Sub seleccionar_isometrico(sender As Object, e As EventArgs)
        Dim bt = DirectCast(sender, Button)
        ' Only one isometric is marked at a time: all buttons in the panel are reset before the
        ' clicked one gets Tag 1.
        For Each otro As Control In bt.Parent.Controls
            If TypeOf otro Is Button Then
                otro.Tag = 0
                otro.BackColor = SystemColors.Control
            End If
        Next
        bt.Tag = 1
        bt.BackColor = Color.PaleGreen
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim idIso = CInt(f.id_dato(bt.Text))
        gb_tramos.Controls.Clear()
        Dim f_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim handlers As New Dictionary(Of String, [Delegate]) From {{"Click", New EventHandler(AddressOf filtrar_uniones)}}
        ' Spool buttons are rebuilt for this isometric with the filter handler, so clearing the
        ' box first drops the previous spool filters.
        gb_tramos.Controls.Add(f_tlp.crear_tlp_botones_gpt(f.consulta_lista_string(f.texto_consulta_tramo(idIso)), 2, "tlp_tramos", 30, 1, 12, handlers))
        CargarUniones()
    End Sub

    ''' <summary>
    ''' Botones de las uniones del isométrico en vista (filtradas por spool, tipo de unión y
    ''' campo/taller; en modo lote, solo las del lote) y la rejilla de su producción.
    ''' </summary>
    Private Sub CargarUniones()
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim idIso = ObtenerIdIsometricoSeleccionadoEnVista()
        gb_uniones.Controls.Clear()
        Dim p = Parametros("@iso", idIso)
        ' The LEFT JOIN keeps unions without general data, but any tipo_union or zona_trabajo
        ' filter below drops them because their joined columns are null.
        Dim sql = "SELECT u.id_union AS id, u.cod_union AS cod FROM gstpr_wm_uniones u " &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND u.id_isometrico = @iso"
        Dim tramos = IdsMarcados(gb_tramos), tipos = IdsMarcados(gb_tipos_union), ubicaciones = IdsMarcados(gb_taller_campo)
        If tramos.Count > 0 Then sql &= " AND u.id_tramo IN (" & ParametrosIn(tramos, p) & ")"
        If tipos.Count > 0 Then sql &= " AND g.tipo_union IN (" & ParametrosIn(tipos, p) & ")"
        If ubicaciones.Count > 0 Then sql &= " AND g.zona_trabajo IN (" & ParametrosIn(ubicaciones, p) & ")"
        If ModoLoteConsulta3 AndAlso _loteUnionPorIsometrico IsNot Nothing Then
            ' An isometric with no batch entry gets an empty list, so IN (NULL) shows no unions
            ' for it.
            sql &= " AND u.id_union IN (" & ParametrosIn(If(_loteUnionPorIsometrico.ContainsKey(idIso), _loteUnionPorIsometrico(idIso), New List(Of Integer)), p) & ")"
        End If
        ' GROUP BY collapses the duplicates the join can produce when a union has several general
        ' rows.
        Dim dt = f.Consulta_datatable_p(sql & " GROUP BY u.id_union ORDER BY u.cod_union", p)
        Dim lista As New List(Of String)
        If dt IsNot Nothing Then
            For Each r As DataRow In dt.Rows
                lista.Add("(" & r("id") & ") " & r("cod"))
            Next
        End If
        Dim divisor = f_tlp.crear_tlp_divisor(35, 11)
        Dim todos_ninguno = f_tlp.crear_tlp_botones_todos_ninguno()
        divisor.Controls.Add(todos_ninguno, 0, 0)
        divisor.SetColumnSpan(todos_ninguno, 2)
        Dim botones = f_tlp.crear_tlp_botones(lista, 6, "tlp_uniones", 30, 1, 12)
        divisor.Controls.Add(botones, 0, 1)
        divisor.SetColumnSpan(botones, 11)
        ' Every button in the divider, including all/none, updates the selected-union counter when
        ' clicked.
        For Each bt As Button In f.ObtenerControles(Of Button)(divisor)
            AddHandler bt.Click, AddressOf acceder_a_contador_uniones_seleccionadas
        Next
        gb_uniones.Controls.Add(divisor)
        ' Called once by hand so the counter matches the freshly built buttons before any click.
        acceder_a_contador_uniones_seleccionadas(Nothing, EventArgs.Empty)
        gb_avances_union.Controls.Add(CrearTlpAvancesProduccionUnion(idIso))
        ' The grid rows have just been replaced, so the WPS results for the old rows are rebuilt.
        RecalcularWpsSoldador()
    End Sub

End Class
