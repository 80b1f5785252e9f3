' Ranks welded unions within each contract unit and END under batch-using percentage rules, and
' uses that rank to mark DataTable rows as suggested for sampling. Union ids are formatted as
' invariant-culture integer lists and inlined in the SQL. The asunto id is inlined as a literal
' and also bound as @a, and every query runs through EjecutarConsulta, which returns a DataTable.
' ObtenerMapaRnMuestreoUnidadAsunto ranks whole units but keeps only the requested unions, and
' caches the map per asunto and union set in a shared dictionary guarded by a lock. The
' element-group helpers classify each side of a union as PIPE, RESTO or empty, reading a computed
' type first, then the WM name, then the latest staging CSV row.
Imports MySqlConnector
Imports System.Data
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Returns the distinct batch numbers of non-deleted batches of the asunto that are linked to
    ''' any of the given unions. Non-positive and repeated ids are dropped first. A non-positive
    ''' asunto, or no ids left after filtering, gives an empty set without querying.
    ''' </summary>
    Private Function ListarBatchNoEpDeUniones(ByVal idAsunto As Integer,
                                                ByVal idsUniones As IList(Of Integer)) As HashSet(Of String)

        ' The set ignores case, so "B1" and "b1" from different rows count as one batch.
        Dim batchs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim unidos As List(Of Integer) = idsUniones.Where(Function(x) x > 0).Distinct().ToList()
        If idAsunto <= 0 OrElse unidos.Count = 0 Then Return batchs

        ' The ids are positive integers in invariant format, so the inlined IN list holds only
        ' digits and commas; {12, 7} becomes "12,7".
        Dim inList As String = String.Join(",", unidos.Select(Function(id) id.ToString(CultureInfo.InvariantCulture)))

        Dim sql As String =
            "SELECT DISTINCT TRIM(bh.batch_no_ep) AS batch_no_ep " &
            "FROM DodoM_porcentaje_end_batch_union bu " &
            "INNER JOIN DodoM_porcentaje_end_batch bh " &
            "ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL " &
            "  AND bh.id_asunto = @a " &
            "WHERE bu.id_union IN (" & inList & ") " &
            "  AND bh.batch_no_ep IS NOT NULL AND TRIM(bh.batch_no_ep) <> ''"

        ' Only the asunto is bound as a parameter; the union ids travel inside the SQL text.
        Dim dt As DataTable = EjecutarConsulta(sql, Sub(cmd)
                                                         cmd.Parameters.AddWithValue("@a", idAsunto)
                                                     End Sub, 0)
        ' A Nothing result is treated like no rows.
        If dt Is Nothing Then Return batchs

        For Each row As DataRow In dt.Rows
            If row.IsNull("batch_no_ep") Then Continue For
            ' The value is trimmed again in code and blanks are skipped, so the set never holds an
            ' empty string.
            Dim b As String = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            If b <> "" Then
                batchs.Add(b)
            End If
        Next

        Return batchs
    End Function

    ''' <summary>Filtra unidades solo por union (tabla base u). Alineado con rn_muestreo_unidad.</summary>
    Private Function SqlFiltroUnidadesPorUnionesRef(ByVal idAsuntoLit As String, ByVal inUniones As String) As String
        ' The fragment starts with a line break and AND, so it must follow an existing WHERE
        ' condition on alias i. It keeps every union of any contract unit that contains at least
        ' one reference union. That lets window functions rank over complete units rather than
        ' over the reference unions alone.
        Return vbCrLf &
            "  AND i.id_contrato_unidad IN (" & vbCrLf &
            "    SELECT DISTINCT i_ref.id_contrato_unidad" & vbCrLf &
            "    FROM gstpr_wm_uniones u_ref" & vbCrLf &
            "    INNER JOIN gstpr_wm_isometricos i_ref" & vbCrLf &
            "      ON i_ref.id_isometrico = u_ref.id_isometrico AND i_ref.f_eliminar IS NULL AND i_ref.id_asunto = " & idAsuntoLit & vbCrLf &
            "    WHERE u_ref.f_eliminar IS NULL AND IFNULL(u_ref.f_anular, 0) = 0" & vbCrLf &
            "      AND u_ref.id_union IN (" & inUniones & ")" & vbCrLf &
            "  )"
    End Function

    Private Function ClaveRnMuestreoScope(ByVal idAsunto As Integer, ByVal idsUnionReferencia As ICollection(Of Integer)) As String
        ' This builds the cache key for a union set. Non-positive ids and duplicates are dropped
        ' and the rest are sorted, so the same set in any order gives the same key. For example,
        ' asunto 7 with {5, 3, 3, -1} gives "7|2|3,5".
        Dim ids As List(Of Integer) = If(idsUnionReferencia Is Nothing, New List(Of Integer)(),
            idsUnionReferencia.Where(Function(x) x > 0).Distinct().OrderBy(Function(x) x).ToList())
        ' A set with no positive id collapses to "asunto|0", e.g. "7|0".
        If ids.Count = 0 Then Return idAsunto.ToString(CultureInfo.InvariantCulture) & "|0"
        Return idAsunto.ToString(CultureInfo.InvariantCulture) & "|" & ids.Count.ToString(CultureInfo.InvariantCulture) & "|" &
            String.Join(",", ids.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
    End Function

    ''' <summary>
    ''' ROW_NUMBER numbers unions within each contract unit and END. They are ordered by weld date,
    ''' then creation time, then union id, which breaks ties so the order is stable. Only welded
    ''' unions (date present, year above 1) are numbered, and only if their type counts welds or
    ''' supports and they match a non-deleted asunto rule that fn_pe_usa_batch accepts. A NULL rule
    ''' field matches any value. The unit filter applies before numbering, and the result is wrapped
    ''' as derived table ob so callers can filter rows afterwards without changing the numbers.
    ''' </summary>
    Private Function SqlRnMuestreoUnidadAsunto(ByVal idAsuntoLit As String, ByVal filtroUnidadesSql As String) As String
        Return "SELECT id_union, id_end, rn_muestreo_unidad FROM ( " &
            " SELECT u.id_union, r.id_end, " &
            "    ROW_NUMBER() OVER (" &
            "      PARTITION BY i.id_contrato_unidad, r.id_end " &
            "      ORDER BY p.fecha_soldado ASC, p.e_crear ASC, u.id_union" &
            "    ) AS rn_muestreo_unidad " &
            "  FROM gstpr_wm_uniones u " &
            "  INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoLit &
            "   INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL " &
            "   AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1 " &
            "  INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "  INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1) " &
            "  INNER JOIN dodom_especificacion_porcentaje_end r ON r.f_eliminar IS NULL AND r.id_asunto = " & idAsuntoLit &
            "    AND `fn_pe_usa_batch`(r.porcentaje) = 1 " &
            "   AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" & SqlCondReglaTipoUnionCoincide("r", "g") &
            "    AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo) " &
            "   AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro) " &
            "  WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & filtroUnidadesSql &
            ") ob"
    End Function

    ''' <summary>
    ''' Loads the rank of every union selected by the filter into a map keyed by
    ''' ClaveUnionEnd(union, END). If the same union and END pair comes back more than once, the
    ''' last row read wins.
    ''' </summary>
    Private Function CargarRnMuestreoUnidadAsuntoDesdeBd(ByVal idAsunto As Integer, ByVal filtroUnidadesSql As String) As Dictionary(Of String, Integer)
        Dim mapa As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim idAsuntoLit As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim dt As DataTable = EjecutarConsulta(SqlRnMuestreoUnidadAsunto(idAsuntoLit, filtroUnidadesSql),
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), TimeoutConsultaPeSinLimiteSeg)
        For Each r As DataRow In dt.Rows
            mapa(
                ClaveUnionEnd(
                    Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture),
                    Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture))
            ) = Convert.ToInt32(r("rn_muestreo_unidad"), CultureInfo.InvariantCulture)
        Next
        Return mapa
    End Function

    ''' <summary>
    ''' Returns the rank map limited to the reference unions, still numbered over their whole
    ''' contract units. Null or empty input gives an empty map that is not cached.
    ''' </summary>
    Private Function ObtenerMapaRnMuestreoUnidadAsunto(ByVal idAsunto As Integer, ByVal idsUnionReferencia As ICollection(Of Integer)) As Dictionary(Of String, Integer)
        Dim scope As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        If idsUnionReferencia Is Nothing OrElse idsUnionReferencia.Count = 0 Then Return scope

        Dim clave As String = ClaveRnMuestreoScope(idAsunto, idsUnionReferencia)
        ' A cache hit returns the cached dictionary instance itself, so callers must treat the
        ' result as read-only.
        SyncLock _cacheRnMuestreoLock
            If _cacheRnMuestreoScope.ContainsKey(clave) Then Return _cacheRnMuestreoScope(clave)
        End SyncLock

        Dim lit As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' If every id is non-positive, the loop below does not run and an empty map is cached
        ' under the key "asunto|0".
        Dim ids As List(Of Integer) = idsUnionReferencia.Where(Function(x) x > 0).Distinct().ToList()
        ' Ids are processed in chunks of TamanoChunkEnriquecimientoMarcaje, and take shortens the
        ' last chunk. With a chunk size of 100 and 250 ids, offsets 0, 100 and 200 take 100, 100
        ' and 50.
        For offset As Integer = 0 To ids.Count - 1 Step TamanoChunkEnriquecimientoMarcaje
            Dim take As Integer = Math.Min(TamanoChunkEnriquecimientoMarcaje, ids.Count - offset)
            Dim sub_ As New List(Of Integer)(take)
            For i As Integer = 0 To take - 1
                sub_.Add(ids(offset + i))
            Next

            Dim inU As String = String.Join(", ", sub_.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
            Dim filtroRef As String = SqlFiltroUnidadesPorUnionesRef(lit, inU)
            ' Two filters work together here. The inner filter limits numbering to the whole units
            ' of this chunk's unions. The outer WHERE on ob.id_union keeps only the chunk's own
            ' unions. Filtering by id inside instead would renumber positions from 1 over the
            ' chunk alone.
            Dim sql As String = SqlRnMuestreoUnidadAsunto(lit, filtroRef) & " WHERE ob.id_union IN (" & inU & ")"
            ' The queries run without the lock held, so concurrent callers with the same key may
            ' each run them.
            Dim dt As DataTable = EjecutarConsulta(sql, Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), TimeoutConsultaPeSinLimiteSeg)
            For Each r As DataRow In dt.Rows
                scope(
                    ClaveUnionEnd(
                        Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture),
                        Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture))
                ) = Convert.ToInt32(r("rn_muestreo_unidad"), CultureInfo.InvariantCulture)
            Next
        Next

        SyncLock _cacheRnMuestreoLock
            If Not _cacheRnMuestreoScope.ContainsKey(clave) Then
                ' A copy is stored, so the local map returned below is not the cached instance.
                _cacheRnMuestreoScope(clave) = New Dictionary(Of String, Integer)(scope, StringComparer.Ordinal)
            Else
                ' If another caller stored this key first, its map is returned instead, so every
                ' later reader of the key gets that one instance.
                scope = _cacheRnMuestreoScope(clave)
            End If
        End SyncLock
        Return scope
    End Function

    Private Function SqlCupoGlobalEndUnidad(ByVal idAsunto As Integer) As String
        Dim idAsuntoLit As String = idAsunto.ToString(CultureInfo.InvariantCulture)

        Return vbCrLf &
            "SELECT" & vbCrLf &
            "  en.cod_end," & vbCrLf &
            "  IFNULL(ru.cod_unidad, CONCAT('U', i0.id_contrato_unidad)) AS cod_unidad," & vbCrLf &
            "  r.porcentaje," & vbCrLf &
            "  COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " THEN u.id_union END) AS total_uniones," & vbCrLf &
            "  COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1 THEN u.id_union END) AS producidas," & vbCrLf &
            "  COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & " AND rq.id_end_requerido IS NOT NULL THEN u.id_union END) AS marcadas" & vbCrLf &
            "FROM gstpr_wm_uniones u0" & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos i0 ON i0.id_isometrico = u0.id_isometrico AND i0.f_eliminar IS NULL AND i0.id_asunto = " & idAsuntoLit & vbCrLf &
            "INNER JOIN gstpr_wm_isometricos i ON i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoLit & vbCrLf &
            " AND i.id_contrato_unidad = i0.id_contrato_unidad" & vbCrLf &
            "INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = i.id_isometrico AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & vbCrLf &
            "INNER JOIN dodom_especificacion_porcentaje_end r ON r.f_eliminar IS NULL AND r.id_asunto = " & idAsuntoLit & " AND r.id_end = @e" & vbCrLf &
            "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end" & vbCrLf &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            " AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" & SqlCondReglaTipoUnionCoincide("r", "g") & vbCrLf &
            " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)" & vbCrLf &
            " AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" & vbCrLf &
            "LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union" & vbCrLf &
            "LEFT JOIN gstpr_wm_end_requeridos rq ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL" & vbCrLf &
            "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i0.id_contrato_unidad" & vbCrLf &
            "LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL" & vbCrLf &
            "WHERE u0.id_union = @u AND u0.f_eliminar IS NULL AND IFNULL(u0.f_anular, 0) = 0" & vbCrLf &
            "GROUP BY en.cod_end, i0.id_contrato_unidad, ru.cod_unidad, r.porcentaje" & vbCrLf &
            "LIMIT 1"
    End Function


    ''' <summary>
    ''' Marca las "Sugeridas" para las uniones cuya rotacion cae en la posicion de muestreo
    ''' (rn_muestreo_unidad) pero aun no tienen batch asignado.
    ''' Solo para filas de BatchMuestreo; no toca la lista/UI, solo muta las filas.
    ''' </summary>
    Private Sub MarcarSugeridasMuestreoSinBatch(ByVal dt As DataTable)
        ' Reads the porcentaje and sugerida columns without checking that they exist; other
        ' columns are checked for presence first.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        For Each row As DataRow In dt.Rows
            If Not UsaBatchMuestreo(row) Then Continue For
            ' Solo cuando no hay batch asignado (sin batch): las sugeridas =
            ' uniones que caen en la posicion de muestreo pero aun no tienen batch.
            ' Hay batch = no hay sugeridas (ya estan planificadas).
            Dim tieneBatch As Boolean =
                dt.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") AndAlso
                Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim() <> ""
            If tieneBatch Then Continue For
            ' No marcar uniones sin soldador valido.
            If Not TieneSoldadoValido(row) Then Continue For
            ' solo las que cuentan soldadas.
            If Not UnionCuentaSoldadas(row) Then Continue For
            ' Si hay END requerido explicito, prevalece (no es sugerida por muestreo).
            If dt.Columns.Contains("id_end_requerido") AndAlso Not row.IsNull("id_end_requerido") Then Continue For
            If Not row.Table.Columns.Contains("rn_muestreo_unidad") OrElse row.IsNull("rn_muestreo_unidad") Then Continue For
            Dim pct As Decimal = Convert.ToDecimal(row("porcentaje"), CultureInfo.InvariantCulture)
            ' TamanoBloqueEndPct turns the percentage into a block size. A block size of zero or
            ' less marks nothing for the row.
            Dim bloque As Integer = TamanoBloqueEndPct(pct)
            If bloque <= 0 Then Continue For
            Dim rn As Integer = Convert.ToInt32(row("rn_muestreo_unidad"), CultureInfo.InvariantCulture)
            If rn <= 0 Then Continue For
            ' Only positions 1, 1+bloque, 1+2·bloque and so on are suggested. With a block of 10,
            ' ranks 1, 11 and 21 are marked, while 2 through 10 are not.
            If (rn - 1) Mod bloque <> 0 Then Continue For
            row("sugerida") = 1
            If row.Table.Columns.Contains("batch_tooltip") Then
                Dim prevTip As String = Convert.ToString(row("batch_tooltip"), CultureInfo.InvariantCulture).Trim()
                ' A percentage of 12.5 at position 11 gives "Sug: muestreo 12.5% · unidad · pos
                ' 11". The "0.##" format drops trailing zeros, so 10 shows as "10". The text is
                ' appended to any existing tooltip with " · ".
                Dim infoSug As String = "Sug: muestreo " & pct.ToString("0.##", CultureInfo.InvariantCulture) & "% · unidad · pos " & rn.ToString(CultureInfo.InvariantCulture)
                row("batch_tooltip") = If(prevTip = "", infoSug, prevTip & " · " & infoSug)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The outer query must alias the union table as u. The LEFT JOIN keeps unions that have no
    ''' staging row; for them group_1_ep and group_2_ep are NULL.
    ''' </summary>
    Private Function SqlJoinGruposElementoUnion(ByVal idAsunto As Integer) As String
        Return SqlJoinTipoPiezaUnion() & vbCrLf &
            "LEFT JOIN (" & SqlSubqueryWdumpGruposUltimo(idAsunto) & ") wg ON wg.id_union = u.id_union"
    End Function

    Private Function SqlSubqueryWdumpGruposUltimo(ByVal idAsunto As Integer) As String
        ' Item1 is the CSV table holding the group columns, and Item2 is the breakdown table
        ' linking unions to CSV rows.
        Dim tablas As (String, String) = ObtenerTablasStagingWdump(idAsunto)
        Dim columnas As (String, String) = ResolverColumnasGrupoWdump(tablas.Item1)
        ' Without a first group column, the subquery still exposes the three expected columns but
        ' returns no rows. The joining SQL stays valid and every group reads as NULL.
        If String.IsNullOrWhiteSpace(columnas.Item1) Then
            Return "SELECT NULL AS id_union, NULL AS group_1_ep, NULL AS group_2_ep LIMIT 0"
        End If

        ' Backticks are stripped from table and column names before they are wrapped in backticks,
        ' so a name cannot end the quoted identifier early.
        Dim tablaCsv As String = tablas.Item1.Replace("`", "")
        Dim tablaDesglose As String = tablas.Item2.Replace("`", "")
        Dim col1 As String = columnas.Item1.Replace("`", "")
        Dim col2 As String = If(String.IsNullOrWhiteSpace(columnas.Item2), columnas.Item1, columnas.Item2).Replace("`", "")
        ' With no second column, group_2_ep is NULL; col2 only falls back to col1 so that it is
        ' never blank.
        Dim exprGrupo2 As String = If(String.IsNullOrWhiteSpace(columnas.Item2), "NULL", "NULLIF(TRIM(c.`" & col2 & "`), '')")

        ' For each union, only the breakdown row with the highest id_desglose_csv is used. Blank
        ' group values become NULL.
        Return vbCrLf &
            "  SELECT d.id_union," & vbCrLf &
            "         NULLIF(TRIM(c.`" & col1 & "`), '') AS group_1_ep," & vbCrLf &
            "         " & exprGrupo2 & " AS group_2_ep" & vbCrLf &
            "  FROM `" & tablaDesglose & "` d" & vbCrLf &
            "  INNER JOIN `" & tablaCsv & "` c ON c.id_desglose_csv = d.id_desglose_csv" & vbCrLf &
            "  INNER JOIN (" & vbCrLf &
            "    SELECT d2.id_union, MAX(d2.id_desglose_csv) AS id_desglose_csv" & vbCrLf &
            "    FROM `" & tablaDesglose & "` d2" & vbCrLf &
            "    GROUP BY d2.id_union" & vbCrLf &
            "  ) ult ON ult.id_union = d.id_union AND ult.id_desglose_csv = d.id_desglose_csv"
    End Function

    ''' <summary>
    ''' Normaliza el grupo de elemento en PIPE / RESTO / vacio. Acepta sinonimos de tubo
    ''' (PIPE..., TUB..., TUBERIA); cualquier otro valor no vacio es RESTO.
    ''' </summary>
    Private Function NormalizarGrupoElemento(ByVal valor As String) As String
        ' Values are compared after trimming and invariant upper-casing. " pipe " and "Pipe-04"
        ' give "PIPE", and "tubo" and "Tubería" give "PIPE" through the TUB prefix. "FLANGE" gives
        ' "RESTO", while Nothing or spaces give "".
        Dim v As String = If(valor, "").Trim().ToUpperInvariant()
        If v = "" Then Return ""
        If v = "PIPE" OrElse v.StartsWith("PIPE", StringComparison.Ordinal) OrElse
            v = "TUB" OrElse v.StartsWith("TUB", StringComparison.Ordinal) OrElse
            v = "TUBERIA" OrElse v = "TUBERÍA" Then
            Return "PIPE"
        End If
        Return "RESTO"
    End Function

    ''' <summary>
    ''' Grupo de elemento ya normalizado (PIPE / RESTO / vacio) para la pieza numero 1 (lado=1) o 2
    ''' (lado=2). Orden de resolucion: campos calculados (tipo_elem1/2) > nombre de elemento WM
    ''' (elem1_nombre_wm/elem2_nombre_wm) > staging (group_1_ep/group_2_ep).
    ''' </summary>
    Private Function GrupoEfectivoElemento(ByVal row As DataRow, ByVal lado As Integer) As String
        If row Is Nothing Then Return ""

        ' Any lado other than 1 reads the side-2 columns.
        Dim colTipo As String = If(lado = 1, "tipo_elem1", "tipo_elem2")
        Dim colNombre As String = If(lado = 1, "elem1_nombre_wm", "elem2_nombre_wm")
        Dim colGrupo As String = If(lado = 1, "group_1_ep", "group_2_ep")

        ' A source that is present but normalizes to empty, such as whitespace, falls through to
        ' the next source.
        If row.Table.Columns.Contains(colTipo) AndAlso Not row.IsNull(colTipo) Then
            Dim grupoTipo As String = NormalizarGrupoElemento(Convert.ToString(row(colTipo), CultureInfo.InvariantCulture))
            If grupoTipo <> "" Then Return grupoTipo
        End If

        If row.Table.Columns.Contains(colNombre) AndAlso Not row.IsNull(colNombre) Then
            Dim grupoNombre As String = NormalizarGrupoElemento(Convert.ToString(row(colNombre), CultureInfo.InvariantCulture))
            If grupoNombre <> "" Then Return grupoNombre
        End If

        ' Staging is the last source and is returned as it normalizes, possibly "".
        If row.Table.Columns.Contains(colGrupo) AndAlso Not row.IsNull(colGrupo) Then
            Return NormalizarGrupoElemento(Convert.ToString(row(colGrupo), CultureInfo.InvariantCulture))
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Determina si una union con los dos elementos de tipo PIPE permite el muestreo del 10%:
    ''' Pipe-PIPE -> 10%. Cada elemento se normaliza via GrupoEfectivoElemento.
    ''' </summary>
    Private Function EsPipePipeUnion(ByVal row As DataRow) As Boolean
        ' An empty group on either side makes the result False.
        Dim grupo1 As String = GrupoEfectivoElemento(row, 1)
        Dim grupo2 As String = GrupoEfectivoElemento(row, 2)
        Return grupo1 = "PIPE" AndAlso grupo2 = "PIPE"
    End Function

    ''' <summary>
    ''' Determina si una union con una pieza PIPE y otra RESTO permite el muestreo del 5%,
    ''' sea cual sea el orden en que esten rellenadas (1-resto/2-pipe o 1-pipe/2-resto).
    ''' Cada elemento se normaliza via GrupoEfectivoElemento.
    ''' </summary>
    Private Function EsPipeRestoUnion(ByVal row As DataRow) As Boolean
        Dim grupo1 As String = GrupoEfectivoElemento(row, 1)
        Dim grupo2 As String = GrupoEfectivoElemento(row, 2)
        ' A side with no group rules out pipe-rest. For example, "" with "PIPE" is False, while
        ' "RESTO" with "PIPE" is True.
        If grupo1 = "" OrElse grupo2 = "" Then Return False
        Return (grupo1 = "PIPE" AndAlso grupo2 = "RESTO") OrElse (grupo2 = "PIPE" AndAlso grupo1 = "RESTO")
    End Function

    ''' <summary>
    ''' Returns True when any row's batch is in the context's set of already-tested batches,
    ''' stopping at the first match. An empty list or an empty set gives False without resolving any
    ''' batch.
    ''' </summary>
    Private Function GrupoBatchConjuntoYaEnsayado(ByVal lista As IList(Of DataRow), ByVal ctx As ContextoMuestreoMarcaje) As Boolean
        If lista Is Nothing OrElse lista.Count = 0 Then Return False
        If ctx.BatchConjuntoEnsayado Is Nothing OrElse ctx.BatchConjuntoEnsayado.Count = 0 Then Return False

        For Each row As DataRow In lista
            Dim batch As String = ""
            If row.Table.Columns.Contains("batch_no_ep") AndAlso Not row.IsNull("batch_no_ep") Then
                batch = Convert.ToString(row("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
            End If
            ' A blank or missing batch_no_ep is resolved through ResolverBatchGrupoUtRx. If that
            ' also yields "", the row cannot match.
            If batch = "" Then
                batch = ResolverBatchGrupoUtRx(row, ctx)
            End If
            ' Key matching follows whatever comparer ctx.BatchConjuntoEnsayado was built with.
            If batch <> "" AndAlso ctx.BatchConjuntoEnsayado.ContainsKey(batch) Then Return True
        Next

        Return False
    End Function

End Module
