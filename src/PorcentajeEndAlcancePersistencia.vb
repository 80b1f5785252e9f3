' Stores and reads END scopes ("alcances") in MySQL. Each scope is one header row in
' DodoM_porcentaje_end_alcance plus union/END pair rows in DodoM_porcentaje_end_alcance_union, and
' both are soft-deleted by setting f_eliminar. For display, a pairs subquery (the stored pairs of
' one scope, or the pending pairs of a technician) is wrapped by SqlGridDesdePares into one row
' per union with comma-joined END ids, and PivotarEnds then turns those ids into one "X" column
' per END. ExtraerParesDesdeGrid reads the "X" marks back into pairs, and GuardarAlcance inserts
' them in one transaction. ImprimirAlcance keeps only the grid rows whose unions belong to the
' scope and writes an Excel file, then a PDF made from it. Reads go through Ejecutar, which opens
' and closes a connection per call; the two write methods manage their own connection.
Imports System.IO
Imports System.Text
Imports MySqlConnector

''' <summary>
''' Persistencia de los alcances END (DodoM_porcentaje_end_alcance y
''' DodoM_porcentaje_end_alcance_union): guardar, listar, cargar, eliminar e
''' imprimir (Excel + PDF) un alcance, y el pendiente de un técnico.
''' </summary>
Public Module PorcentajeEndAlcancePersistencia

    ''' <summary>Marca de celda END que entra en un alcance nuevo (ver PorcentajeEndAlcanceConsultas).</summary>
    Private Const MarcaCandidato As String = "X"

    ''' <summary>Alcance guardado, tal como se lista en el combo.</summary>
    Public Class ItemAlcanceGuardado
        Public Property IdAlcance As Integer
        Public Property Nombre As String
        Public Property NombreTecnico As String
        Public Property FechaCreacion As Date?
        ''' <summary>
        ''' Combo text joins id, name and technician, so id 12, name "Alcance A" and technician "
        ''' TEC1 " give "#12 · Alcance A · TEC1"; a blank technician drops the last segment and a
        ''' Nothing name becomes "".
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim s = "#" & IdAlcance.ToString(Globalization.CultureInfo.InvariantCulture) & " · " & If(Nombre, "")
            If Not String.IsNullOrWhiteSpace(NombreTecnico) Then s &= " · " & NombreTecnico.Trim()
            Return s
        End Function
    End Class

    ''' <summary>Combinación unión/END de un alcance. Columna es el nombre de la columna END del grid.</summary>
    Public Class ParUnionEnd
        Public Property UnionId As Integer
        Public Property EndId As Integer
        ''' <summary>
        ''' Holds the sanitized column name produced by SanitizarNombreColumna, the same name
        ''' PivotarEnds gives the END column; GuardarAlcance does not use it.
        ''' </summary>
        Public Property Columna As String
    End Class

    ''' <summary>Cabecera de un alcance: técnico y filtros usados para generarlo.</summary>
    Public Class DatosCabeceraAlcance
        Public Property IdAsunto As Integer
        Public Property Nombre As String
        ''' <summary>
        ''' GuardarAlcance writes this as invariant text into cod_empleado, and the pending query
        ''' matches it against CAST(e.cod_empleado AS CHAR), so both sides must be the plain decimal
        ''' form.
        ''' </summary>
        Public Property CodEmpleado As Integer?
        Public Property NombreTecnico As String
        Public Property CampoTaller As String
        Public Property FechaSoldado As Date?
        Public Property WeldingCompleto As Boolean
        ''' <summary>
        ''' When it has no value, the column is written as NULL.
        ''' </summary>
        Public Property MinCoincidencias As Integer?
        ''' <summary>
        ''' Persisted as a comma-joined id list in ends_ids; if set to Nothing, GuardarAlcance
        ''' writes an empty string.
        ''' </summary>
        Public Property EndsIds As List(Of Integer) = New List(Of Integer)()
        Public Property AuthId As String
    End Class

    ''' <summary>Columna visible del grid que se exporta al imprimir (nombre de datos y título).</summary>
    Public Class ColumnaExportAlcance
        Public Property Nombre As String
        Public Property Titulo As String
    End Class

    ' ---------- Nombre y listados ----------

    ''' <summary>Nombre propuesto: «Alcance TÉCNICO dd/MM/yyyy HH:mm».</summary>
    Public Function SugerirNombreAlcance(tec As PorcentajeEndAlcanceConsultas.ItemTecnico) As String
        ' A Nothing technician or a blank name yields only "Alcance " followed by the date.
        Dim nombreTec As String = If(tec Is Nothing, "", If(tec.Nombre, "").Trim())
        ' The invariant culture with an explicit pattern keeps "/" and ":" fixed whatever the
        ' machine's locale is; the time is the local clock.
        Dim fecha = DateTime.Now.ToString("dd/MM/yyyy HH:mm", Globalization.CultureInfo.InvariantCulture)
        If nombreTec.Length = 0 Then Return "Alcance " & fecha
        Return "Alcance " & nombreTec & " " & fecha
    End Function

    ''' <summary>Alcances vigentes del asunto, el más reciente primero.</summary>
    Public Function ListarAlcances(idAsunto As Integer) As List(Of ItemAlcanceGuardado)
        Dim lista As New List(Of ItemAlcanceGuardado)()
        ' Only scopes with f_eliminar NULL are listed, and a descending id stands in for newest
        ' first.
        Dim dt = Ejecutar("SELECT id_alcance, nombre, nombre_tecnico, f_crear FROM DodoM_porcentaje_end_alcance " &
                          "WHERE id_asunto = @a AND f_eliminar IS NULL ORDER BY id_alcance DESC",
                          Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
        For Each r As DataRow In dt.Rows
            ' NULL name or technician becomes "", and a NULL f_crear leaves FechaCreacion without
            ' a value.
            lista.Add(New ItemAlcanceGuardado With {
                .IdAlcance = Convert.ToInt32(r("id_alcance"), Globalization.CultureInfo.InvariantCulture),
                .Nombre = If(r.IsNull("nombre"), "", Convert.ToString(r("nombre"), Globalization.CultureInfo.InvariantCulture)),
                .NombreTecnico = If(r.IsNull("nombre_tecnico"), "", Convert.ToString(r("nombre_tecnico"), Globalization.CultureInfo.InvariantCulture)),
                .FechaCreacion = If(r.IsNull("f_crear"), CType(Nothing, Date?), Convert.ToDateTime(r("f_crear"), Globalization.CultureInfo.InvariantCulture))})
        Next
        Return lista
    End Function

    ''' <summary>Alcances vigentes del asunto como tabla id/cod para los buscadores del marcaje.</summary>
    Public Function CargarAlcancesAsunto(idAsunto As Integer) As DataTable
        ' Same filter and order as ListarAlcances, with the columns renamed to id and cod.
        Return Ejecutar("SELECT id_alcance AS id, nombre AS cod FROM DodoM_porcentaje_end_alcance " &
                        "WHERE id_asunto = @a AND f_eliminar IS NULL ORDER BY id_alcance DESC",
                        Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
    End Function

    ''' <summary>
    ''' Returns False when the id is not found or the value is NULL; the value is compared as text
    ''' so "1" or "true" in any case counts, matching the "1"/"0" that GuardarAlcance writes. The
    ''' query does not filter on f_eliminar.
    ''' </summary>
    Public Function ObtenerWeldingCompletoAlcance(idAlcance As Integer) As Boolean
        Dim dt = Ejecutar("SELECT welding_completo FROM DodoM_porcentaje_end_alcance WHERE id_alcance = @id",
                          Sub(cmd) cmd.Parameters.AddWithValue("@id", idAlcance))
        If dt.Rows.Count = 0 OrElse dt.Rows(0).IsNull(0) Then Return False
        Dim v = Convert.ToString(dt.Rows(0)(0), Globalization.CultureInfo.InvariantCulture).Trim()
        Return v = "1" OrElse String.Equals(v, "true", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>ENDs con pares vigentes en el alcance, en el orden del catálogo.</summary>
    Public Function CargarEndsAlcance(idAlcance As Integer) As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
        ' One row per END. The code prefers the current catalog code and falls back to the one
        ' stored on the pair; the INNER JOIN drops pairs whose END is not in gstpr_wm_end, and the
        ' order follows the catalog orden, then the code.
        Dim dt = Ejecutar("SELECT en.id_end AS id, MAX(IFNULL(en.cod_end, au.cod_end)) AS cod " &
                          "FROM DodoM_porcentaje_end_alcance_union au " &
                          "INNER JOIN gstpr_wm_end en ON en.id_end = au.id_end " &
                          "WHERE au.id_alcance = @id AND au.f_eliminar IS NULL " &
                          "GROUP BY en.id_end ORDER BY MAX(en.orden), cod",
                          Sub(cmd) cmd.Parameters.AddWithValue("@id", idAlcance))
        ' ItemsCatalogo discards rows with a NULL id or a blank code, so those ENDs get no grid
        ' column.
        Return ItemsCatalogo(dt)
    End Function

    ' ---------- Grid de un alcance / pendiente de técnico ----------

    ''' <summary>
    ''' Snapshot del alcance con las columnas del grid de resultados: una fila por unión
    ''' (códigos guardados en el alcance, datos de ficha actuales) y una columna por END
    ''' con «X» en los pares del alcance.
    ''' </summary>
    Public Function CargarGridAlcance(idAlcance As Integer) As DataTable
        ' Rows with a NULL id_union are excluded here because the grid groups by union.
        Dim pares = "SELECT au.id_union, au.id_end, au.cod_isometrico, au.cod_tramo, au.cod_union, au.cod_end " &
                    "FROM DodoM_porcentaje_end_alcance_union au " &
                    "WHERE au.id_alcance = @id AND au.f_eliminar IS NULL AND au.id_union IS NOT NULL"
        ' The pairs text is inlined as a derived table, so @id is bound on the outer command.
        Dim dt = Ejecutar(SqlGridDesdePares(pares), Sub(cmd) cmd.Parameters.AddWithValue("@id", idAlcance))
        ' The END columns come from a second query over the same stored pairs; passing Nothing
        ' removes cods_end from this grid.
        PivotarEnds(dt, CargarEndsAlcance(idAlcance), Nothing)
        Return dt
    End Function

    ''' <summary>
    ''' Pares de los alcances vigentes del técnico cuyo requerido sigue sin remesa ni
    ''' informe; una columna por END con «X» en los pendientes.
    ''' </summary>
    Public Function CargarGridPendienteTecnico(idAsunto As Integer, tecnico As String) As DataTable
        ' The pending variant keeps the comma-joined END codes, renamed to ends_alcance.
        Dim dt = Ejecutar(SqlGridDesdePares(SqlParesPendienteTecnico()), Sub(cmd) BindPendiente(cmd, idAsunto, tecnico))
        PivotarEnds(dt, CargarEndsPendienteTecnico(idAsunto, tecnico), "ends_alcance")
        Return dt
    End Function

    Public Function CargarEndsPendienteTecnico(idAsunto As Integer, tecnico As String) As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
        Dim dt = Ejecutar("SELECT en.id_end AS id, MAX(en.cod_end) AS cod FROM (" & SqlParesPendienteTecnico() & ") pp " &
                          "INNER JOIN gstpr_wm_end en ON en.id_end = pp.id_end " &
                          "GROUP BY en.id_end ORDER BY MAX(en.orden), cod",
                          Sub(cmd) BindPendiente(cmd, idAsunto, tecnico))
        Return ItemsCatalogo(dt)
    End Function

    Private Sub BindPendiente(cmd As MySqlCommand, idAsunto As Integer, tecnico As String)
        cmd.Parameters.AddWithValue("@a", idAsunto)
        ' The name is trimmed here and upper-cased in SQL, so matching ignores case and outer
        ' spaces. Nothing becomes "", which matches scopes stored with a blank technician name.
        cmd.Parameters.AddWithValue("@t", If(tecnico, "").Trim())
    End Sub

    ''' <summary>
    ''' Pares (unión, END) de alcances vigentes del asunto asignados al técnico (por nombre
    ''' guardado o por el del empleado) cuyo requerido no tiene r_i activo con remesa o informe.
    ''' </summary>
    Private Function SqlParesPendienteTecnico() As String
        ' DISTINCT collapses a pair that appears in several of the technician's scopes. The INNER
        ' JOINs require an active requirement and an active, non-cancelled union. The technician
        ' matches by the stored name, by "apellidos, nombre" of the linked employee, or by
        ' nombre_completo.
        Return "SELECT DISTINCT au.id_union, au.id_end, au.cod_isometrico, au.cod_tramo, au.cod_union, au.cod_end " &
               "FROM DodoM_porcentaje_end_alcance a " &
               "INNER JOIN DodoM_porcentaje_end_alcance_union au ON au.id_alcance = a.id_alcance AND au.f_eliminar IS NULL " &
               "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_union = au.id_union AND rq.id_end = au.id_end AND rq.f_eliminar IS NULL " &
               "INNER JOIN gstpr_wm_uniones u ON u.id_union = au.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL " &
               "LEFT JOIN empleados e ON CAST(e.cod_empleado AS CHAR) = a.cod_empleado " &
               "WHERE a.id_asunto = @a AND a.f_eliminar IS NULL " &
               "AND (UPPER(TRIM(IFNULL(a.nombre_tecnico, ''))) = UPPER(@t) " &
               "  OR UPPER(TRIM(CONCAT(IFNULL(e.apellidos, ''), ', ', IFNULL(e.nombre, '')))) = UPPER(@t) " &
               "  OR UPPER(TRIM(IFNULL(e.nombre_completo, ''))) = UPPER(@t)) " &
               "AND NOT EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri " &
               "  WHERE ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
               "    AND (ri.id_end_remesa IS NOT NULL OR ri.id_end_informe IS NOT NULL))"
    End Function

    ''' <summary>
    ''' Filas del grid a partir de una consulta de pares (id_union, id_end, cod_isometrico,
    ''' cod_tramo, cod_union, cod_end): códigos guardados primero, ficha actual después;
    ''' ids_end y cods_end llevan los ENDs de la unión separados por comas.
    ''' </summary>
    Private Function SqlGridDesdePares(sqlPares As String) As String
        ' Builds one row per union. For each code, a stored value that is non-blank after trimming
        ' wins, then the current record, then "". For example, a stored cod_tramo of " " becomes
        ' NULL through NULLIF(TRIM) and falls back to tr.cod_tramo.
        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT")
        sb.AppendLine("  COALESCE(MAX(NULLIF(TRIM(pa.cod_isometrico), '')), MAX(i.cod_isometrico), '') AS isometrico,")
        sb.AppendLine("  COALESCE(MAX(NULLIF(TRIM(pa.cod_tramo), '')), MAX(tr.cod_tramo), '') AS spool,")
        sb.AppendLine("  COALESCE(MAX(NULLIF(TRIM(pa.cod_union), '')), MAX(u.cod_union), '') AS uniones,")
        sb.AppendLine("  IFNULL(MAX(esp.cod_especificacion), '') AS especificacion,")
        sb.AppendLine("  IFNULL(MAX(mat.material), '') AS material,")
        sb.AppendLine("  IFNULL(MAX(tu.tipo_union), '') AS TU,")
        sb.AppendLine("  IFNULL(MAX(ub.cod_ubicacion), '') AS Zona,")
        sb.AppendLine("  IFNULL(MAX(CAST(dia.diametro_pulgadas AS CHAR)), '') AS diametro,")
        sb.AppendLine("  IFNULL(MAX(sch.schedule), '') AS schedule,")
        ' Uses the employee's cod_soldador_Portugal when it is non-blank, otherwise the raw
        ' soldador1 value as text, otherwise "".
        sb.AppendLine("  IFNULL(MAX(NULLIF(TRIM(CAST(emp.cod_soldador_Portugal AS CHAR)), '')), IFNULL(MAX(CAST(p.soldador1 AS CHAR)), '')) AS soldador,")
        sb.AppendLine("  MAX(p.fecha_soldado) AS fecha_soldado,")
        ' ids_end is sorted numerically with "," for PivotarEnds to parse; cods_end follows
        ' catalog order with ", " for display.
        sb.AppendLine("  GROUP_CONCAT(DISTINCT pa.id_end ORDER BY pa.id_end SEPARATOR ',') AS ids_end,")
        sb.AppendLine("  GROUP_CONCAT(DISTINCT IFNULL(en.cod_end, pa.cod_end) ORDER BY en.orden SEPARATOR ', ') AS cods_end,")
        sb.AppendLine("  pa.id_union")
        sb.AppendLine("FROM (" & sqlPares & ") pa")
        sb.AppendLine("LEFT JOIN gstpr_wm_end en ON en.id_end = pa.id_end")
        sb.AppendLine("LEFT JOIN gstpr_wm_uniones u ON u.id_union = pa.id_union")
        sb.AppendLine("LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union")
        sb.AppendLine("LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo")
        sb.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro")
        sb.AppendLine("LEFT JOIN gstpr_iso_material mat ON mat.id_material = g.material")
        sb.AppendLine("LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.`schedule` AND sch.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion")
        sb.AppendLine("LEFT JOIN empleados emp ON emp.cod_empleado = p.soldador1")
        ' This filter on the LEFT JOINed union removes pairs whose union is missing, deleted or
        ' cancelled, just as an inner join would.
        sb.AppendLine("WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL")
        sb.AppendLine("GROUP BY pa.id_union")
        sb.AppendLine("ORDER BY isometrico, spool, uniones")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Añade una columna por END (nombre saneado, como en la consulta de alcance) con «X»
    ''' donde la unión tiene el par; quita ids_end y deja cods_end con el nombre indicado
    ''' (o la quita si es Nothing).
    ''' </summary>
    Private Sub PivotarEnds(dt As DataTable, ends As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo), nombreColumnaCods As String)
        ' Mutates dt in place: it adds the END columns, fills them, and drops or renames the
        ' helper columns.
        If dt Is Nothing Then Return
        Dim colsEnd As New List(Of KeyValuePair(Of Integer, String))()
        For Each en In ends
            If en Is Nothing OrElse en.Id <= 0 Then Continue For
            ' Uses the same sanitizer as ExtraerParesDesdeGrid, so a grid built here can be read
            ' back into pairs.
            Dim col = PorcentajeEndAlcanceConsultas.SanitizarNombreColumna(en.Cod)
            ' ENDs whose codes sanitize to the same name share one column, and the later END in
            ' the list sets its value on each row.
            If Not dt.Columns.Contains(col) Then dt.Columns.Add(col, GetType(String))
            colsEnd.Add(New KeyValuePair(Of Integer, String)(en.Id, col))
        Next
        For Each r As DataRow In dt.Rows
            Dim ids As New HashSet(Of Integer)()
            If dt.Columns.Contains("ids_end") AndAlso Not r.IsNull("ids_end") Then
                ' For example, ids_end "3,7" yields {3, 7}; parts that do not parse are skipped,
                ' and a missing or NULL ids_end leaves the set empty.
                For Each parte In Convert.ToString(r("ids_end"), Globalization.CultureInfo.InvariantCulture).Split(","c)
                    Dim v As Integer
                    If Integer.TryParse(parte.Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, v) Then ids.Add(v)
                Next
            End If
            For Each kv In colsEnd
                ' Every END column is written on every row ("X" or ""), so none is left as DBNull.
                r(kv.Value) = If(ids.Contains(kv.Key), MarcaCandidato, "")
            Next
        Next
        ' ids_end is only needed for the pivot and is removed once the marks are set.
        If dt.Columns.Contains("ids_end") Then dt.Columns.Remove("ids_end")
        If dt.Columns.Contains("cods_end") Then
            If String.IsNullOrEmpty(nombreColumnaCods) Then
                dt.Columns.Remove("cods_end")
            Else
                dt.Columns("cods_end").ColumnName = nombreColumnaCods
            End If
        End If
        ' Marks every row Unchanged, so the rows built here do not look like pending edits.
        dt.AcceptChanges()
    End Sub

    ' ---------- Generar / eliminar ----------

    ''' <summary>
    ''' Pares unión/END marcados como candidatos («X») en el resultado, por cada END de la
    ''' lista que tiene columna en la tabla. Sin repetidos.
    ''' </summary>
    Public Function ExtraerParesDesdeGrid(dt As DataTable, ends As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)) As List(Of ParUnionEnd)
        Dim res As New List(Of ParUnionEnd)()
        ' Without an id_union column no pair can be built, so the result is an empty list rather
        ' than an exception.
        If dt Is Nothing OrElse ends Is Nothing OrElse Not dt.Columns.Contains("id_union") Then Return res
        Dim vistos As New HashSet(Of String)(StringComparer.Ordinal)
        For Each r As DataRow In dt.Rows
            ' Deleted rows are skipped because reading their current values throws.
            If r.RowState = DataRowState.Deleted OrElse r.IsNull("id_union") Then Continue For
            Dim idU As Integer
            ' Parses through text so int, long or string columns all work; ids of zero or below
            ' are ignored.
            If Not Integer.TryParse(Convert.ToString(r("id_union"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idU) OrElse idU <= 0 Then Continue For
            For Each en In ends
                If en Is Nothing OrElse en.Id <= 0 Then Continue For
                Dim col = PorcentajeEndAlcanceConsultas.SanitizarNombreColumna(en.Cod)
                ' ENDs without a column in this table, or with a NULL cell, add nothing.
                If Not dt.Columns.Contains(col) OrElse r.IsNull(col) Then Continue For
                ' Case-sensitive: lowercase "x" / "✓" are covered requirements and do not enter.
                If Not String.Equals(Convert.ToString(r(col), Globalization.CultureInfo.InvariantCulture).Trim(), MarcaCandidato, StringComparison.Ordinal) Then Continue For
                ' The key is "union|end", for example "15|4"; HashSet.Add returns False on a
                ' repeat, so an END listed twice gives one pair.
                If vistos.Add(idU.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & en.Id.ToString(Globalization.CultureInfo.InvariantCulture)) Then
                    res.Add(New ParUnionEnd With {.UnionId = idU, .EndId = en.Id, .Columna = col})
                End If
            Next
        Next
        Return res
    End Function

    ''' <summary>
    ''' Guarda la cabecera y los pares en una transacción; los códigos de isométrico, spool,
    ''' unión y END se copian de la ficha actual. Devuelve el id del alcance nuevo.
    ''' </summary>
    Public Function GuardarAlcance(cab As DatosCabeceraAlcance, pares As List(Of ParUnionEnd)) As Integer
        ' Refuses a missing header or an empty pair list before any connection is opened.
        If cab Is Nothing Then Throw New ArgumentNullException(NameOf(cab))
        If pares Is Nothing OrElse pares.Count = 0 Then Throw New ArgumentException("El alcance no tiene pares unión/END.")
        ' Uses a dedicated connection so the transaction covers both inserts; Finally closes it on
        ' success or failure.
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using tx As MySqlTransaction = cn.conexion.BeginTransaction()
                Dim idAlcance As Integer
                Using cmd As New MySqlCommand(
                    "INSERT INTO DodoM_porcentaje_end_alcance " &
                    "(id_asunto, nombre, nombre_tecnico, cod_empleado, n_filas, n_pares, welding_completo, " &
                    " campo_taller, fecha_soldado, min_coincidencias, ends_ids, f_crear, e_crear, hora) " &
                    "VALUES (@a, @nombre, @tec, @emp, @filas, @pares, @wc, @ct, @fs, @minc, @ends, NOW(), @e, DATE_FORMAT(NOW(), '%H:%i'))",
                    cn.conexion, tx)
                    cmd.Parameters.AddWithValue("@a", cab.IdAsunto)
                    cmd.Parameters.AddWithValue("@nombre", If(cab.Nombre, "").Trim())
                    cmd.Parameters.AddWithValue("@tec", If(cab.NombreTecnico, "").Trim())
                    cmd.Parameters.AddWithValue("@emp", If(cab.CodEmpleado.HasValue, CObj(cab.CodEmpleado.Value.ToString(Globalization.CultureInfo.InvariantCulture)), DBNull.Value))
                    ' n_filas counts distinct unions: the pairs (15,4), (15,7) and (20,4) give
                    ' n_filas 2 and n_pares 3.
                    cmd.Parameters.AddWithValue("@filas", pares.Select(Function(p) p.UnionId).Distinct().Count())
                    cmd.Parameters.AddWithValue("@pares", pares.Count)
                    ' Stored as "1"/"0", which ObtenerWeldingCompletoAlcance reads back.
                    cmd.Parameters.AddWithValue("@wc", If(cab.WeldingCompleto, "1", "0"))
                    cmd.Parameters.AddWithValue("@ct", If(String.IsNullOrWhiteSpace(cab.CampoTaller), CObj(DBNull.Value), cab.CampoTaller.Trim()))
                    cmd.Parameters.AddWithValue("@fs", If(cab.FechaSoldado.HasValue, CObj(cab.FechaSoldado.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@minc", If(cab.MinCoincidencias.HasValue, CObj(cab.MinCoincidencias.Value), DBNull.Value))
                    cmd.Parameters.AddWithValue("@ends", String.Join(",", If(cab.EndsIds, New List(Of Integer)()).Select(Function(x) x.ToString(Globalization.CultureInfo.InvariantCulture))))
                    cmd.Parameters.AddWithValue("@e", If(cab.AuthId, ""))
                    cmd.ExecuteNonQuery()
                    ' The new header id is read on the same command and connection and becomes @id
                    ' for every pair insert.
                    idAlcance = CInt(cmd.LastInsertedId)
                End Using
                ' Copies the current codes from the union, spool, isometric and END records.
                ' Because of the INNER JOIN on the END and the WHERE on the union, a pair whose
                ' union or END id does not exist inserts zero rows without an error.
                Using cmd As New MySqlCommand(
                    "INSERT INTO DodoM_porcentaje_end_alcance_union " &
                    "(id_alcance, id_union, id_end, cod_isometrico, cod_tramo, cod_union, union_cod, cod_end) " &
                    "SELECT @id, u.id_union, en.id_end, i.cod_isometrico, tr.cod_tramo, u.cod_union, u.cod_union, en.cod_end " &
                    "FROM gstpr_wm_uniones u " &
                    "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
                    "LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL " &
                    "INNER JOIN gstpr_wm_end en ON en.id_end = @end " &
                    "WHERE u.id_union = @union", cn.conexion, tx)
                    cmd.Parameters.AddWithValue("@id", idAlcance)
                    ' Both parameters are created once and only their values change per pair, so a
                    ' single command serves the whole loop.
                    Dim pU = cmd.Parameters.Add("@union", MySqlDbType.Int32)
                    Dim pE = cmd.Parameters.Add("@end", MySqlDbType.Int32)
                    For Each p In pares
                        pU.Value = p.UnionId
                        pE.Value = p.EndId
                        cmd.ExecuteNonQuery()
                    Next
                End Using
                ' Commit runs only after every insert. An exception skips it, and disposing the
                ' uncommitted transaction rolls back the header and the pairs together.
                tx.Commit()
                Return idAlcance
            End Using
        Finally
            cn.CerrarConexion()
        End Try
    End Function

    ''' <summary>Baja lógica del alcance y de sus pares; la autoría queda en e_modif/f_modif.</summary>
    Public Sub EliminarAlcance(idAlcance As Integer, authId As String)
        ' Soft delete in one transaction: the header records who deleted it in e_modif and
        ' f_modif, while the pairs get only f_eliminar.
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using tx As MySqlTransaction = cn.conexion.BeginTransaction()
                Using cmd As New MySqlCommand(
                    "UPDATE DodoM_porcentaje_end_alcance SET f_eliminar = NOW(), f_modif = NOW(), e_modif = @e " &
                    "WHERE id_alcance = @id AND f_eliminar IS NULL", cn.conexion, tx)
                    cmd.Parameters.AddWithValue("@id", idAlcance)
                    cmd.Parameters.AddWithValue("@e", If(authId, ""))
                    cmd.ExecuteNonQuery()
                End Using
                Using cmd As New MySqlCommand(
                    "UPDATE DodoM_porcentaje_end_alcance_union SET f_eliminar = NOW() " &
                    "WHERE id_alcance = @id AND f_eliminar IS NULL", cn.conexion, tx)
                    cmd.Parameters.AddWithValue("@id", idAlcance)
                    cmd.ExecuteNonQuery()
                End Using
                tx.Commit()
            End Using
        Finally
            cn.CerrarConexion()
        End Try
    End Sub

    ' ---------- Imprimir ----------

    ''' <summary>Columnas visibles del grid en el orden en que se ven.</summary>
    Public Function ColumnasDesdeGrid(grid As DataGridView) As List(Of ColumnaExportAlcance)
        Dim res As New List(Of ColumnaExportAlcance)()
        If grid Is Nothing Then Return res
        ' DisplayIndex reflects the order the user sees after reordering columns; hidden columns
        ' are skipped.
        For Each c As DataGridViewColumn In grid.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(x) x.DisplayIndex)
            If Not c.Visible Then Continue For
            ' DataPropertyName is the bound DataTable column, which ImprimirAlcance looks up;
            ' unbound columns fall back to the grid column Name.
            Dim nombre = If(String.IsNullOrEmpty(c.DataPropertyName), c.Name, c.DataPropertyName)
            res.Add(New ColumnaExportAlcance With {.Nombre = nombre, .Titulo = If(String.IsNullOrWhiteSpace(c.HeaderText), nombre, c.HeaderText)})
        Next
        Return res
    End Function

    ''' <summary>
    ''' Escribe en la carpeta el Excel y el PDF del alcance: las filas del grid cuyas uniones
    ''' están en el alcance, con las columnas indicadas. Devuelve "" si todo fue bien o el
    ''' mensaje de error.
    ''' </summary>
    Public Function ImprimirAlcance(idAlcance As Integer, carpeta As String, dt As DataTable,
                                    cols As List(Of ColumnaExportAlcance), tecnicaRx As String) As String
        ' Errors are returned as messages instead of thrown; an empty string means both files were
        ' written.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return "No hay filas en el grid para imprimir."
        If cols Is Nothing OrElse cols.Count = 0 Then Return "No hay columnas visibles para imprimir."
        Try
            ' A deleted or unknown scope is refused before any file is written.
            Dim cab = Ejecutar("SELECT nombre FROM DodoM_porcentaje_end_alcance WHERE id_alcance = @id AND f_eliminar IS NULL",
                               Sub(cmd) cmd.Parameters.AddWithValue("@id", idAlcance))
            If cab.Rows.Count = 0 Then Return "El alcance #" & idAlcance.ToString(Globalization.CultureInfo.InvariantCulture) & " no existe o está eliminado."
            Dim nombre = If(cab.Rows(0).IsNull(0), "", Convert.ToString(cab.Rows(0)(0), Globalization.CultureInfo.InvariantCulture))

            ' The stored union ids decide which grid rows belong to this scope.
            Dim idsUnion As New HashSet(Of Integer)()
            For Each r As DataRow In Ejecutar("SELECT DISTINCT id_union FROM DodoM_porcentaje_end_alcance_union " &
                                              "WHERE id_alcance = @id AND f_eliminar IS NULL AND id_union IS NOT NULL",
                                              Sub(cmd) cmd.Parameters.AddWithValue("@id", idAlcance)).Rows
                idsUnion.Add(Convert.ToInt32(r(0), Globalization.CultureInfo.InvariantCulture))
            Next

            ' Export table: one column per visible grid column, titled as in the grid.
            Dim exp As New DataTable("Alcance")
            Dim origen As New List(Of String)()
            For Each c In cols
                If Not dt.Columns.Contains(c.Nombre) Then Continue For
                Dim titulo = If(c.Titulo, c.Nombre)
                ' Repeated titles get a suffix: two columns titled "Zona" become "Zona" and "Zona
                ' (2)".
                Dim unico = titulo
                Dim n = 2
                While exp.Columns.Contains(unico)
                    unico = titulo & " (" & n.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
                    n += 1
                End While
                Dim tipo = dt.Columns(c.Nombre).DataType
                ' Only DateTime, Decimal, Double and Integer keep their type; any other type, such
                ' as Boolean or Long, is exported as text.
                exp.Columns.Add(unico, If(tipo Is GetType(DateTime) OrElse tipo Is GetType(Decimal) OrElse tipo Is GetType(Double) OrElse tipo Is GetType(Integer), tipo, GetType(String)))
                ' origen runs parallel to exp.Columns by index, which lets the row copy address
                ' both with the same k.
                origen.Add(c.Nombre)
            Next
            If origen.Count = 0 Then Return "Las columnas visibles no están en los datos del grid."

            ' If the grid has no id_union column or the scope has no unions, every non-deleted row
            ' is exported unfiltered.
            Dim filtrarPorUnion = dt.Columns.Contains("id_union") AndAlso idsUnion.Count > 0
            For Each r As DataRow In dt.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                If filtrarPorUnion Then
                    Dim idU As Integer
                    If r.IsNull("id_union") OrElse Not Integer.TryParse(Convert.ToString(r("id_union"), Globalization.CultureInfo.InvariantCulture), idU) OrElse Not idsUnion.Contains(idU) Then Continue For
                End If
                Dim nueva = exp.NewRow()
                For k = 0 To origen.Count - 1
                    Dim v = r(origen(k))
                    If v Is Nothing OrElse IsDBNull(v) Then
                        nueva(k) = DBNull.Value
                    ElseIf exp.Columns(k).DataType Is GetType(String) Then
                        ' Text columns are filled with the invariant-culture form of the value.
                        nueva(k) = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
                    Else
                        nueva(k) = v
                    End If
                Next
                exp.Rows.Add(nueva)
            Next
            If exp.Rows.Count = 0 Then Return "Ninguna fila del grid pertenece al alcance #" & idAlcance.ToString(Globalization.CultureInfo.InvariantCulture) & "."

            ' Creates the folder if needed; it does nothing if the folder already exists.
            Directory.CreateDirectory(carpeta)
            Dim tec = PorcentajeEndAlcanceConsultas.NormalizarFiltroTecnicaRx(tecnicaRx)
            ' For example, id 12, name "Alcance A" and no technique give "Alcance_12_Alcance_A".
            Dim baseNombre = "Alcance_" & idAlcance.ToString(Globalization.CultureInfo.InvariantCulture) & "_" & NombreFicheroSeguro(nombre) &
                             If(String.IsNullOrEmpty(tec), "", "_" & NombreFicheroSeguro(tec))
            Dim rutaXlsx = Path.Combine(carpeta, baseNombre & ".xlsx")
            Dim rutaPdf = Path.Combine(carpeta, baseNombre & ".pdf")
            ' The Excel file is written first because the PDF is produced from it; if the PDF step
            ' fails, the xlsx stays on disk.
            If Not ExcelOpenXmlExport.ExportarDataTable(exp, rutaXlsx, "Alcance") Then Return "No se pudo escribir el Excel: " & rutaXlsx
            If Not DocumentoPdf.Exportar(rutaXlsx, rutaPdf) Then Return "Excel generado, pero no se pudo exportar el PDF: " & rutaPdf
            Return ""
        Catch ex As Exception
            ' Any exception, from the database or from file access, is turned into the returned
            ' message.
            Return "Error imprimiendo alcance: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Replaces characters that are invalid in file names, and spaces, with "_", then cuts the
    ''' result to 80 characters. With "/" invalid, "A/B c" becomes "A_B_c"; empty input gives
    ''' "sin_nombre".
    ''' </summary>
    Private Function NombreFicheroSeguro(texto As String) As String
        Dim s = If(texto, "").Trim()
        For Each ch In Path.GetInvalidFileNameChars()
            s = s.Replace(ch, "_"c)
        Next
        s = s.Replace(" "c, "_"c)
        If s.Length > 80 Then s = s.Substring(0, 80)
        Return If(s.Length = 0, "sin_nombre", s)
    End Function

    ' ---------- Utilidades ----------

    Private Function ItemsCatalogo(dt As DataTable) As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
        ' Expects columns named id and cod, which is why the catalog queries alias them that way.
        Dim lista As New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)()
        For Each r As DataRow In dt.Rows
            If r.IsNull("id") Then Continue For
            Dim cod = If(r.IsNull("cod"), "", Convert.ToString(r("cod"), Globalization.CultureInfo.InvariantCulture).Trim())
            If cod.Length = 0 Then Continue For
            lista.Add(New PorcentajeEndAlcanceConsultas.ItemCatalogo With {.Id = Convert.ToInt32(r("id"), Globalization.CultureInfo.InvariantCulture), .Cod = cod})
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Each call uses its own connection, opened only if not already open and closed in Finally.
    ''' The bind callback adds parameters before Fill, and exceptions reach the caller.
    ''' </summary>
    Private Function Ejecutar(sql As String, Optional bind As Action(Of MySqlCommand) = Nothing) As DataTable
        Dim dt As New DataTable()
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cn.conexion)
                ' Allows up to 300 seconds, since the grid queries join many tables over derived
                ' pair sets.
                cmd.CommandTimeout = 300
                If bind IsNot Nothing Then bind(cmd)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            cn.CerrarConexion()
        End Try
        Return dt
    End Function

End Module
