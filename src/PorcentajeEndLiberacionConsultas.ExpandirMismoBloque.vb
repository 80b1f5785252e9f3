' Expands a set of union ids, for one asunto, to every union that shares a sampling block or an RX
' batch with them. ExpandirUnionesMismoBloqueMarcaje loads the percentage rules that match each
' input union. It then follows one of two paths per union and end: rows with a batch number are
' resolved through batch tables, and rows without one use the RN sampling map from
' ObtenerMapaRnMuestreoTodasUnidadesReferencia to collect every union whose RN falls in the same
' block. UT rows in the RX-complementary family are deferred to a second pass that first reads
' their RX batch number. All paths add into one HashSet, so the result has no duplicates.
' ClavePortadorGlobalBatchEnd builds a text key for a batch and an end.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Returns the positive input ids plus every union reached through a batch or a sampling block.
    ''' The result is built from a HashSet, so duplicates collapse and no order is implied.
    ''' </summary>
    Private Function ExpandirUnionesMismoBloqueMarcaje(idAsunto As Integer,
                                                        idsUniones As IList(Of Integer)) As List(Of Integer)
        Dim resultado As New HashSet(Of Integer)()
        ' A null or empty input yields an empty list without touching the database.
        If idsUniones Is Nothing OrElse idsUniones.Count = 0 Then Return resultado.ToList()

        ' Siempre preservar las uniones recibidas
        For Each idU In idsUniones
            ' Non-positive ids are dropped here and are also filtered out of the SQL IN list
            ' below.
            If idU > 0 Then resultado.Add(idU)
        Next
        ' When no id is positive, the method returns before building the query, because an empty
        ' "IN ()" list is not valid MySQL.
        If resultado.Count = 0 Then Return resultado.ToList()

        ' Traer todas las uniones isométricas con sus pctEND configurados + datos de batch opcional
        Dim dtUniones = EjecutarConsulta(
            "SELECT u.id_union, i.id_contrato_unidad, r.id_end, en.cod_end, r.porcentaje, " &
            "IFNULL(bh.batch_no_ep, '') AS batch_no_ep, " &
            "IFNULL(bh.batch_id_soldador, 0) AS batch_id_soldador, " &
            "IFNULL(bh.batch_id_wps, 0) AS batch_id_wps, " &
            "IFNULL(bh.batch_porcentaje_ep, 0) AS batch_porcentaje_ep " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
            "AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "INNER JOIN dodom_especificacion_porcentaje_end r ON r.f_eliminar IS NULL AND r.id_asunto = @a " &
            " AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" &
            SqlCondReglaTipoUnionCoincide("r", "g") &
            " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo) " &
            " AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro) " &
            " AND `fn_pe_usa_batch`(r.porcentaje) = 1 " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end AND en.f_eliminar IS NULL " &
            "LEFT JOIN ( " &
            " SELECT bu.id_union, bh.id_end, bh.batch_no_ep, " &
            "    IFNULL(bh.id_soldador, 0) AS batch_id_soldador, IFNULL(bh.id_wps, 0) AS batch_id_wps, " &
            "    IFNULL(bh.porcentaje, 0) AS batch_porcentaje_ep " &
            "  FROM DodoM_porcentaje_end_batch_union bu " &
            "  INNER JOIN DodoM_porcentaje_end_batch bh " &
            "    ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = @a" &
            ") bh ON bh.id_union = u.id_union AND bh.id_end = r.id_end " &
            "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
            "AND u.id_union IN (" & String.Join(", ", idsUniones.Where(Function(x) x > 0).Distinct().Select(Function(x) x.ToString(CultureInfo.InvariantCulture))) & ")",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)

        ' When no rule applies to any input union, the result is just the positive input ids.
        If dtUniones.Rows.Count = 0 Then Return resultado.ToList()

        ' Carga de RN por end para las unidades de las uniones de entrada.
        Dim mapaRngGlobal = ObtenerMapaRnMuestreoTodasUnidadesReferencia(idAsunto, idsUniones)
        ' Regroups the RN map by end, as idEnd mapped to a list of (idUnion, RN) pairs. The block
        ' step can then scan only the candidates for one end.
        Dim rnsPorEndGlobal As New Dictionary(Of Integer, List(Of KeyValuePair(Of Integer, Integer)))()
        For Each kv In mapaRngGlobal
            ' Map keys are parsed with the union id first and the end id second, both split on
            ' "|". Keys with fewer parts, non-numeric parts or non-positive ids are skipped.
            Dim seg = kv.Key.Split("|"c)
            If seg.Length >= 2 Then
                Dim idU As Integer = 0
                Dim idE As Integer = 0
                If Integer.TryParse(seg(0), NumberStyles.Integer, CultureInfo.InvariantCulture, idU) AndAlso
                   Integer.TryParse(seg(1), NumberStyles.Integer, CultureInfo.InvariantCulture, idE) AndAlso
                   idU > 0 AndAlso idE > 0 Then
                    Dim lst As List(Of KeyValuePair(Of Integer, Integer)) = Nothing
                    If Not rnsPorEndGlobal.TryGetValue(idE, lst) Then
                        lst = New List(Of KeyValuePair(Of Integer, Integer))()
                        rnsPorEndGlobal(idE) = lst
                    End If
                    lst.Add(New KeyValuePair(Of Integer, Integer)(idU, kv.Value))
                End If
            End If
        Next

        ' Por cada unión, reunir los batches RX relevantes o las uniones del mismo bloque de muestreo
        Dim batchesRxAg As New List(Of (reg As String, esSimple As Boolean, idEndPrincipal As Integer))
        ' Holds UT rows that have a batch. Their batch number is re-read from RX batches in a
        ' second pass.
        Dim uniones_UT_RX_con_mismo_batch_grupo As New List(Of (idU As Integer, idE As Integer, cod As String, pctEp As Decimal, fila As DataRow))
        For Each fila As DataRow In dtUniones.Rows
            Dim idCrmu As Integer = Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)
            Dim idEnd As Integer = Convert.ToInt32(fila("id_end"), CultureInfo.InvariantCulture)
            Dim pctEnd As Decimal = Convert.ToDecimal(fila("porcentaje"), CultureInfo.InvariantCulture)
            ' A rule percentage of 0 or less, or of 100 or more, adds nothing for that row. The
            ' row is skipped before either the batch path or the block path.
            If pctEnd <= 0 OrElse pctEnd >= 100 Then
                Continue For
            End If

            ' The query turns a missing batch into '' through IFNULL. An empty value therefore
            ' means "no batch" and sends the row to the RN block path.
            Dim batchNoFila As String = Convert.ToString(fila("batch_no_ep"), CultureInfo.InvariantCulture).Trim()

            If Not batchNoFila = "" Then
                Dim codEnd As String = Convert.ToString(fila("cod_end"), CultureInfo.InvariantCulture)
                ' A code must pass both checks to be deferred. RX-complementary codes that are not
                ' in the UT family stay on this path, and esRxSimpleUt records that case.
                If EsEndUtRxComplementario(codEnd) AndAlso EsEndFamiliaUt(codEnd) Then
                    uniones_UT_RX_con_mismo_batch_grupo.Add((idCrmu, idEnd, codEnd, pctEnd, fila))
                Else
                    Dim esRxSimpleUt As Boolean = EsEndUtRxComplementario(codEnd)
                    Dim batchesRx As New List(Of String) From {batchNoFila}
                    ' The batch list widens to the consolidated super-group only for a simple RX
                    ' end whose batch percentage lies strictly between 0 and 100 and differs from
                    ' the rule percentage. Otherwise the row's own batch number is the only entry.
                    If EsEndRxSimple(codEnd) AndAlso Not fila.IsNull("batch_porcentaje_ep") Then
                        Dim pctBatchM As Decimal = Convert.ToDecimal(fila("batch_porcentaje_ep"), CultureInfo.InvariantCulture)
                        If pctBatchM > 0D AndAlso pctBatchM < 100D AndAlso pctBatchM <> pctEnd Then
                            Dim idCuM As Integer = If(fila.IsNull("id_contrato_unidad"), 0, Convert.ToInt32(fila("id_contrato_unidad"), CultureInfo.InvariantCulture))
                            Dim idSldM As Integer = If(fila.IsNull("batch_id_soldador"), 0, Convert.ToInt32(fila("batch_id_soldador"), CultureInfo.InvariantCulture))
                            Dim idWpsM As Integer = If(fila.IsNull("batch_id_wps"), 0, Convert.ToInt32(fila("batch_id_wps"), CultureInfo.InvariantCulture))
                            batchesRx = ObtenerBatchesEpSuperGrupoConsolidadoRx(idAsunto, idEnd, idCuM, idSldM, idWpsM, pctBatchM, pctEnd, batchNoFila)
                        End If
                    End If
                    For Each reg As String In batchesRx
                        If Not String.IsNullOrWhiteSpace(reg) Then batchesRxAg.Add((reg.Trim(), esRxSimpleUt, idEnd))
                    Next
                End If
                ' Rows with a batch never reach the RN block calculation below.
                Continue For
            End If

            ' Resolver bloque exclusivamente desde dodom_porcentaje_end (RN de muestreo).
            Dim tamano As Integer = TamanoBloqueEndPct(pctEnd)
            ' A block size of zero or less means no block can be formed, so the row adds nothing.
            If tamano <= 0 Then Continue For

            ' Obtener el RN muestreo de esta unión desde el mapa global.
            Dim claveUnionEndActual As String = ClaveUnionEnd(idCrmu, idEnd)
            Dim miRng As Integer = 0
            ' A union with no RN for this end, or a non-positive RN, is skipped.
            If Not mapaRngGlobal.TryGetValue(claveUnionEndActual, miRng) OrElse miRng <= 0 Then Continue For

            ' Calcular bloque: primer RN del grupo y segmento válido (descarta vecinos extra).
            Dim primerRnDel As Integer = ((miRng - 1) \ tamano) * tamano + 1
            ' Integer division floors the RN to the start of its block. For example, with tamano
            ' 10 and miRng 23, the first RN is (22 \ 10) * 10 + 1 = 21 and the last is 30. Every
            ' union on this end with an RN from 21 to 30 is then added.
            Dim ultimoRnDel As Integer = primerRnDel + tamano - 1

            Dim rnsGlobales As List(Of KeyValuePair(Of Integer, Integer)) = Nothing
            ' Candidates are keyed only by end, not by unit. Any union in the loaded map that
            ' shares this end and has an RN in range is included.
            If Not rnsPorEndGlobal.TryGetValue(idEnd, rnsGlobales) OrElse rnsGlobales Is Nothing Then Continue For

            For Each par In rnsGlobales
                Dim idUV As Integer = par.Key
                Dim rnV As Integer = par.Value
                If rnV >= primerRnDel AndAlso rnV <= ultimoRnDel AndAlso idUV > 0 Then
                    resultado.Add(idUV)
                End If
            Next
        Next

        ' Second pass for the deferred UT rows. It needs the whole first loop to finish so that
        ' every deferred row has been collected.
        If uniones_UT_RX_con_mismo_batch_grupo.Count > 0 Then
            Dim uIds = uniones_UT_RX_con_mismo_batch_grupo.Select(Function(p) p.Item1).Distinct()
            Dim filtroUnionesUT = String.Join(", ", uIds.Select(Function(u) u.ToString(CultureInfo.InvariantCulture)))
            Dim mapa As New Dictionary(Of Integer, String)
            ' Looks up each deferred union's batch in RX, RXATT or RXDTT batches. The IN list
            ' cannot be empty because the list count was checked above.
            Dim dtBatchMap = EjecutarConsulta(
                "SELECT bu.id_union, bh.batch_no_ep " &
                "FROM DodoM_porcentaje_end_batch_union bu " &
                "INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch " &
                "AND bh.f_eliminar IS NULL AND bh.id_asunto = @a " &
                "INNER JOIN gstpr_wm_end e ON e.id_end = bh.id_end AND e.f_eliminar IS NULL " &
                " AND UPPER(TRIM(e.cod_end)) IN ('RX', 'RXATT', 'RXDTT') " &
                "WHERE bu.id_union IN (" & filtroUnionesUT & ")",
                Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
            If dtBatchMap IsNot Nothing Then
                For Each filaB As DataRow In dtBatchMap.Rows
                    If filaB.IsNull("id_union") OrElse filaB.IsNull("batch_no_ep") Then Continue For
                    Dim idU As Integer = Convert.ToInt32(filaB("id_union"), CultureInfo.InvariantCulture)
                    Dim batchNo As String = Convert.ToString(filaB("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                    If batchNo = "" Then Continue For
                    ' When a union belongs to several RX batches, only the first row returned is
                    ' kept. The query sets no order, so which batch wins is not fixed.
                    If Not mapa.ContainsKey(idU) Then mapa(idU) = batchNo
                Next
            End If

            For Each par In uniones_UT_RX_con_mismo_batch_grupo
                Dim idUnion As Integer = par.Item1
                Dim idEndUt As Integer = par.Item2
                Dim codEndUt As String = par.Item3
                Dim pctEndUt As Decimal = par.Item4
                Dim fila As DataRow = par.Item5
                Dim batchNo As String = Nothing
                ' Without an RX batch, the row falls back to the batch number from the main query.
                ' If that is also empty, the row is skipped.
                If Not mapa.TryGetValue(idUnion, batchNo) OrElse String.IsNullOrWhiteSpace(batchNo) Then
                    batchNo = Convert.ToString(fila("batch_no_ep"), CultureInfo.InvariantCulture).Trim()
                End If
                If batchNo = "" Then Continue For
                Dim batchesUt As New List(Of String) From {batchNo}
                ' Uses the same super-group widening rule as the first pass, but with the UT row's
                ' end and percentages.
                If EsEndRxSimple(codEndUt) AndAlso Not fila.IsNull("batch_porcentaje_ep") Then
                    Dim pctBatchM As Decimal = Convert.ToDecimal(fila("batch_porcentaje_ep"), CultureInfo.InvariantCulture)
                    If pctBatchM > 0D AndAlso pctBatchM < 100D AndAlso pctBatchM <> pctEndUt Then
                        Dim idCuM As Integer = If(fila.IsNull("id_contrato_unidad"), 0, Convert.ToInt32(fila("id_contrato_unidad"), CultureInfo.InvariantCulture))
                        Dim idSldM As Integer = If(fila.IsNull("batch_id_soldador"), 0, Convert.ToInt32(fila("batch_id_soldador"), CultureInfo.InvariantCulture))
                        Dim idWpsM As Integer = If(fila.IsNull("batch_id_wps"), 0, Convert.ToInt32(fila("batch_id_wps"), CultureInfo.InvariantCulture))
                        batchesUt = ObtenerBatchesEpSuperGrupoConsolidadoRx(idAsunto, idEndUt, idCuM, idSldM, idWpsM, pctBatchM, pctEndUt, batchNo)
                    End If
                End If
                For Each reg As String In batchesUt
                    ' Deferred UT entries are always flagged as simple. They are matched against
                    ' the whole UT/RX end set instead of a single end.
                    If Not String.IsNullOrWhiteSpace(reg) Then batchesRxAg.Add((reg.Trim(), True, idEndUt))
                Next
            Next
        End If

        If batchesRxAg.Count > 0 Then
            ' Batch numbers are de-duplicated case-insensitively, and each one passes through
            ' SqlLit before it is placed in the IN list.
            Dim batchesRxUnicos = batchesRxAg.Select(Function(s) s.reg).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
            Dim filtroBatchesRx = String.Join(", ", batchesRxUnicos.Select(Function(e) SqlLit(e)))
            Dim dtUnionesRx = EjecutarConsulta(
                "SELECT DISTINCT bh.batch_no_ep, u.id_union, bh.id_end " &
                "FROM gstpr_wm_uniones u " &
                "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_union = u.id_union " &
                "INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch " &
                "AND bh.f_eliminar IS NULL AND bh.id_asunto = @a " &
                "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
                "AND bh.batch_no_ep IN (" & filtroBatchesRx & ")",
                Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
            If dtUnionesRx IsNot Nothing Then
                Dim endsSimplesRx As HashSet(Of Integer) = Nothing
                ' The UT/RX end-id set is loaded only when at least one batch entry is flagged
                ' simple.
                If batchesRxAg.Any(Function(s) s.esSimple) Then
                    endsSimplesRx = New HashSet(Of Integer)(
                        EjecutarConsulta(
                            "SELECT id_end FROM gstpr_wm_end WHERE f_eliminar IS NULL " &
                            "AND UPPER(TRIM(cod_end)) IN ('UT', 'RX', 'RXATT', 'RXDTT')",
                            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0).
                        Rows.Cast(Of DataRow)().
                        Select(Function(r) Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture)))
                End If
                ' Every batch entry scans every returned row, so the cost grows with entries times
                ' rows. A row can match more than one entry, and the HashSet absorbs any repeats.
                For Each s In batchesRxAg
                    For Each fB As DataRow In dtUnionesRx.Rows
                        ' Batch numbers are compared trimmed and case-insensitively, which matches
                        ' the de-duplication above.
                        If Not fB.IsNull("batch_no_ep") AndAlso Not fB.IsNull("id_union") AndAlso Not fB.IsNull("id_end") AndAlso
                           String.Equals(Convert.ToString(fB("batch_no_ep"), CultureInfo.InvariantCulture).Trim(), s.reg, StringComparison.OrdinalIgnoreCase) Then
                            Dim idEndUnRx As Integer = Convert.ToInt32(fB("id_end"), CultureInfo.InvariantCulture)
                            ' A simple entry accepts any union in the batch whose batch end is in
                            ' the UT/RX set. A non-simple entry accepts only the batch end equal
                            ' to its rule end, unless that end is 0.
                            If s.esSimple Then
                                If endsSimplesRx Is Nothing Then
                                    Continue For
                                End If
                                If Not endsSimplesRx.Contains(idEndUnRx) Then
                                    Continue For
                                End If
                            Else
                                If s.idEndPrincipal > 0 AndAlso idEndUnRx <> s.idEndPrincipal Then Continue For
                            End If
                            resultado.Add(Convert.ToInt32(fB("id_union"), CultureInfo.InvariantCulture))
                        End If
                    Next
                Next
            End If
        End If

        ' The final list holds the input ids, the block neighbours and the batch members.
        Return resultado.ToList()
    End Function

    '''Carga mapa global RN por [id_union{sep}id_end] para el asunto, filtrando a las uniones de referencia.
    Private Function ObtenerMapaRnMuestreoTodasUnidadesReferencia(idAsunto As Integer,
                                                                  idsUnionReferencia As ICollection(Of Integer)) As Dictionary(Of String, Integer)
        ' Keys are compared ordinally, so the lookups in the caller must build keys with the exact
        ' same text.
        Dim resultado As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        If idsUnionReferencia Is Nothing OrElse idsUnionReferencia.Count = 0 Then
            Return resultado
        End If
        Dim idAsuntoStr As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' Only distinct positive ids go into the filter. The guard below avoids an empty IN list.
        Dim uniquesU = idsUnionReferencia.Where(Function(x) x > 0).Distinct().ToList()
        If uniquesU.Count = 0 Then
            Return resultado
        End If
        Dim filtroU As String = String.Join(", ", uniquesU.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
        ' The unit condition is built from the asunto and the reference unions, and then passed to
        ' the RN loader.
        Dim condUnidades As String = SqlFiltroUnidadesPorUnionesRef(idAsuntoStr, filtroU)
        Return CargarRnMuestreoUnidadAsuntoDesdeBd(idAsunto, condUnidades)
    End Function


    '''Clave contractual del portador global { "BATCH|NO|idEnd" } para un batch y un end no-UT.
    Private Function ClavePortadorGlobalBatchEnd(batchNo As String, idEnd As Integer) As String
        ' A null batch number is treated as empty. A blank batch or an end of zero or less returns
        ' "" instead of a key.
        Dim b As String = If(batchNo, "").Trim()
        If b = "" OrElse idEnd <= 0 Then Return ""
        ' For example, batch " B7 " with end 3 gives "BATCH|B7|3", because the batch is trimmed
        ' and the end is written in invariant culture.
        Return "BATCH|" & b & "|" & idEnd.ToString(CultureInfo.InvariantCulture)
    End Function

End Module
