Imports System.Globalization
Imports MySqlConnector

Partial Public Class DesgloseProduccionInversiones
    Inherits Form

    ' Botones de operario del grupo de empleados (tuberos, soldadores y montadores).
    Private Shared ReadOnly NombresBotonesEmpleado As String() = {"bt_tub1", "bt_tub2", "bt_sold1", "bt_sold2", "bt_mont1", "bt_mont2"}

    Private Function EsBotonEmpleadoProduccion(nombre As String) As Boolean
        Return NombresBotonesEmpleado.Contains(If(nombre, ""), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>Quita los tooltips de empleado de los botones de operario del grupo.</summary>
    Private Sub LimpiarTooltipsBotonesEmpleados(gb As Control)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each bt As Button In f.ObtenerControles(Of Button)(gb)
            If EsBotonEmpleadoProduccion(bt.Name) Then _toolTipEmpleados.SetToolTip(bt, Nothing)
        Next
    End Sub

    Private Function ObtenerComboWpsSoldador() As ComboBox
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each cb As ComboBox In f.ObtenerControles(Of ComboBox)(Me)
            If cb.Name = "cmb_wps_soldador" Then Return cb
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Carga en el combo todos los WPS vigentes del catálogo (columnas Id y Nombre, las que usa
    ''' buscar_texto_en_combobox) y lo deja sin elección.
    ''' </summary>
    Private Sub CargarComboWpsPorDefecto(cb As ComboBox)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt As DataTable = f.Consulta_datatable_p("SELECT id_wps AS Id, procedimiento AS Nombre FROM gstpr_calidad_wps WHERE f_eliminar IS NULL ORDER BY procedimiento", Nothing)
        originalTables.Remove(cb)
        cb.DataSource = Nothing
        cb.DisplayMember = "Nombre"
        cb.ValueMember = "Id"
        cb.DataSource = dt
        cb.SelectedIndex = -1
        RegistrarComboBox(cb)
    End Sub

    ''' <summary>
    ''' Tras filtrar un combo, los combos del mismo grupo que comparten columnas (Id/Nombre) toman el
    ''' mismo valor elegido si lo tienen en su lista.
    ''' </summary>
    Private Sub PropagateToSimilar(cb As ComboBox)
        If cb Is Nothing OrElse cb.Parent Is Nothing OrElse cb.SelectedValue Is Nothing Then Return
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each otro As ComboBox In f.ObtenerControles(Of ComboBox)(cb.Parent)
            If otro Is cb OrElse otro.ValueMember <> cb.ValueMember Then Continue For
            Dim dt = TryCast(otro.DataSource, DataTable)
            If dt Is Nothing OrElse Not dt.Columns.Contains(cb.ValueMember) Then Continue For
            If dt.Select(cb.ValueMember & " = '" & Convert.ToString(cb.SelectedValue).Replace("'", "''") & "'").Length > 0 Then
                otro.SelectedValue = cb.SelectedValue
            End If
        Next
    End Sub

    Private Function ObtenerCheckPorNombre(contiene As String) As CheckBox
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each ck As CheckBox In f.ObtenerControles(Of CheckBox)(Me)
            If ck.Name.IndexOf(contiene, StringComparison.OrdinalIgnoreCase) >= 0 Then Return ck
        Next
        Return Nothing
    End Function

    ' Casilla de turno de noche del grupo de avances.
    Private Function ObtenerTurnoNocheSeleccionado() As Boolean
        Dim ck = ObtenerCheckPorNombre("noche")
        Return ck IsNot Nothing AndAlso ck.Checked
    End Function

    ' Casilla que, al guardar soldador, completa armado y punteado que falten.
    Private Function ObtenerAutocompletarDesdeSoldadoSeleccionado() As Boolean
        Dim ck = ObtenerCheckPorNombre("autocompletar")
        Return ck IsNot Nothing AndAlso ck.Checked
    End Function

    ' Valor de las columnas is_*_noche.
    Private Function ValorFlagTurnoNoche(esTurnoNoche As Boolean) As Integer
        Return If(esTurnoNoche, 1, 0)
    End Function

    Private Shared Function FechaVacia(fila As Hashtable, campo As String) As Boolean
        If fila Is Nothing OrElse Not fila.ContainsKey(campo) Then Return True
        Dim v = fila(campo)
        Return v Is Nothing OrElse IsDBNull(v) OrElse Convert.ToString(v).Trim() = ""
    End Function

    ''' <summary>Al puntear una unión sin armado, el armado queda con la misma fecha y tubero.</summary>
    Private Sub CompletarFechaArmadoDesdePunteado(hs As Hashtable, fila As Hashtable, fecha As String, tubero As Integer, esTurnoNoche As Boolean)
        If Not FechaVacia(fila, "fecha_armado") OrElse hs.ContainsKey("fecha_armado") Then Return
        hs("tubero1") = tubero
        hs("fecha_armado") = fecha
        hs("is_armado_noche") = ValorFlagTurnoNoche(esTurnoNoche)
    End Sub

    ''' <summary>Al soldar una unión sin armado o punteado, se completan con la fecha y el soldador.</summary>
    Private Sub CompletarFechasArmadoPunteadoDesdeSoldado(hs As Hashtable, fila As Hashtable, fecha As String, soldador As Integer, esTurnoNoche As Boolean)
        If FechaVacia(fila, "fecha_armado") AndAlso Not hs.ContainsKey("fecha_armado") Then
            hs("tubero1") = soldador
            hs("fecha_armado") = fecha
            hs("is_armado_noche") = ValorFlagTurnoNoche(esTurnoNoche)
        End If
        If FechaVacia(fila, "fecha_punteado") AndAlso Not hs.ContainsKey("fecha_punteado") Then
            hs("punteado1") = soldador
            hs("fecha_punteado") = fecha
            hs("is_punteado_noche") = ValorFlagTurnoNoche(esTurnoNoche)
        End If
    End Sub

    Private Function MostrarConfirmacionNoCompatible(titulo As String, mensaje As String) As Boolean
        Return MessageBox.Show(Me, mensaje, titulo, MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ''' <summary>WPS de las homologaciones vigentes del soldador, separados por comas.</summary>
    Private Function ObtenerWpsHomologadosTextoSoldador(codEmpleado As Integer) As String
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt As DataTable = f.Consulta_datatable_p("SELECT DISTINCT w.procedimiento FROM DodoM_HomologacionSoldadores h " &
            "INNER JOIN gstpr_calidad_wps w ON w.id_wps = h.id_wps WHERE h.f_eliminar IS NULL AND h.cod_empleado = @cod " &
            "AND DATE_ADD(h.f_homologacion, INTERVAL 3 YEAR) >= CURDATE() ORDER BY w.procedimiento",
            New List(Of MySqlParameter) From {New MySqlParameter("@cod", codEmpleado)})
        If dt Is Nothing Then Return ""
        Return String.Join(", ", dt.Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r("procedimiento"))))
    End Function

    ''' <summary>
    ''' Aviso que no bloquea: una ventana pequeña, verde si fue bien y roja si no, que se cierra sola
    ''' a los milisegundos dados.
    ''' </summary>
    Private Sub MostrarAvisoTemporal(titulo As String, mensaje As String, milisegundos As Integer, ok As Boolean)
        Dim aviso As New Form With {.Text = titulo, .FormBorderStyle = FormBorderStyle.FixedToolWindow, .StartPosition = FormStartPosition.CenterParent,
                                    .Size = New Size(520, 260), .ShowInTaskbar = False, .TopMost = True,
                                    .BackColor = If(ok, Color.Honeydew, Color.MistyRose)}
        aviso.Controls.Add(New Label With {.Text = mensaje, .Dock = DockStyle.Fill, .Padding = New Padding(10), .AutoEllipsis = True})
        Dim temporizador As New Timer With {.Interval = Math.Max(1, milisegundos)}
        AddHandler temporizador.Tick, Sub()
                                          temporizador.Stop()
                                          temporizador.Dispose()
                                          aviso.Close()
                                      End Sub
        aviso.Show(Me)
        temporizador.Start()
    End Sub

    ''' <summary>En modo lote, las uniones ya soldadas salen del lote pendiente.</summary>
    Private Sub ActualizarLoteTrasGuardarSoldado(idsGuardados As List(Of String))
        If LoteIdsUnion Is Nothing OrElse idsGuardados Is Nothing Then Return
        Dim guardados As New HashSet(Of Integer)
        For Each s In idsGuardados
            Dim id As Integer
            If Integer.TryParse(s, id) Then guardados.Add(id)
        Next
        LoteIdsUnion.RemoveAll(Function(id) guardados.Contains(id))
        If _loteUnionPorIsometrico IsNot Nothing Then
            For Each lista In _loteUnionPorIsometrico.Values
                lista.RemoveAll(Function(id) guardados.Contains(id))
            Next
        End If
    End Sub

    ''' <summary>
    ''' En modo lote, los botones de unión del isométrico activo que ya no están en el lote se quitan
    ''' del panel de uniones.
    ''' </summary>
    Private Sub RefrescarUnionesIsometricoActivoLote()
        If LoteIdsUnion Is Nothing Then Return
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim pendientes As New HashSet(Of Integer)(LoteIdsUnion)
        For Each bt As Button In f.ObtenerControles(Of Button)(gb_uniones)
            If bt.Parent Is Nothing OrElse Not String.Equals(Convert.ToString(bt.Parent.Tag), "BTT", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim id As Integer
            If Integer.TryParse(f.id_dato(bt.Text), id) AndAlso Not pendientes.Contains(id) Then bt.Parent.Controls.Remove(bt)
        Next
        ActualizarMarcadoGridUnionesDesdeBotones()
    End Sub

    ''' <summary>
    ''' Cuenta las uniones marcadas del panel de uniones y lo muestra en el título del grupo.
    ''' </summary>
    Private Sub acceder_a_contador_uniones_seleccionadas(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim n As Integer = 0
        For Each bt As Button In f.ObtenerControles(Of Button)(gb_uniones)
            If bt.Parent IsNot Nothing AndAlso String.Equals(Convert.ToString(bt.Parent.Tag), "BTT", StringComparison.OrdinalIgnoreCase) AndAlso Convert.ToString(bt.Tag) = "1" Then n += 1
        Next
        gb_uniones.Text = "Uniones (" & n & " seleccionadas)"
    End Sub

    ''' <summary>
    ''' Panel con la rejilla dtg_avances_union: producción de cada unión del isométrico. Quita antes
    ''' el panel anterior de gb_avances_union y engancha la sincronización con los botones.
    ''' </summary>
    Private Function CrearTlpAvancesProduccionUnion(idIsometrico As Integer) As TableLayoutPanel
        For Each viejo In gb_avances_union.Controls.OfType(Of TableLayoutPanel)().ToList()
            gb_avances_union.Controls.Remove(viejo)
            viejo.Dispose()
        Next
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt As DataTable = f.Consulta_datatable_p("SELECT u.id_union, u.cod_union, p.fecha_armado, p.tubero1, p.fecha_punteado, p.punteado1, " &
            "p.fecha_soldado, p.soldador1, p.soldador2, p.proceso_soldadura, p.wps, p.fecha_embridado, p.fecha_apriete " &
            "FROM gstpr_wm_uniones u LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL " &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND u.id_isometrico = @id_isometrico ORDER BY u.cod_union",
            New List(Of MySqlParameter) From {New MySqlParameter("@id_isometrico", idIsometrico)})
        Dim tlp As New TableLayoutPanel With {.Name = "tlp_avances_union", .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 1}
        Dim dtg As New DataGridView With {.Name = "dtg_avances_union", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                          .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells, .DataSource = dt}
        tlp.Controls.Add(dtg, 0, 0)
        AddHandler dtg.DataBindingComplete, Sub()
                                                If dtg.Columns.Contains("id_union") Then dtg.Columns("id_union").Visible = False
                                                ConfigurarSincronizacionGridUniones()
                                            End Sub
        Return tlp
    End Function

    ''' <summary>
    ''' Avance de la tarea: porcentaje de uniones de sus isométricos que ya están soldadas o
    ''' embridadas.
    ''' </summary>
    Private Function calculo_avance_tarea(idTipificadoTarea As Integer) As String
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dt As DataTable = f.Consulta_datatable_p("SELECT COUNT(DISTINCT u.id_union) AS total, " &
            "COUNT(DISTINCT IF(p.fecha_soldado IS NOT NULL OR p.fecha_embridado IS NOT NULL, u.id_union, NULL)) AS hechas " &
            "FROM DodoM_tipificado_tareas_iso ti INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = ti.id_isometrico AND i.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = ti.id_isometrico AND u.f_eliminar IS NULL AND u.f_anular IS NULL " &
            "LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL " &
            "WHERE ti.f_eliminar IS NULL AND ti.id_tipificado_tarea = @id",
            New List(Of MySqlParameter) From {New MySqlParameter("@id", idTipificadoTarea)})
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return "0"
        Dim total As Decimal = Convert.ToDecimal(dt.Rows(0)("total"))
        If total = 0 Then Return "0"
        Return Math.Round(Convert.ToDecimal(dt.Rows(0)("hechas")) * 100D / total, 2).ToString(CultureInfo.CurrentCulture)
    End Function

End Class
