' Loads the flat per-union marking detail for one subject (idAsunto) as a DataTable by running the
' unified detail SQL as one query or in chunks of TamanoLoteUnionesDetalleMarcaje union ids. For
' chunked runs, the first chunk's result supplies the schema and each later chunk's rows are
' imported into it. The exhaustive path first lists union ids, then runs every chunk on one
' Conexion kept open for the whole report and closed in Finally. The remaining functions build SQL
' fragments: IN lists, remesa/informe joins and select expressions, the preferred-requerido join
' and a batch-restricted join. Numbers are written into the SQL text in invariant culture, text
' goes through SqlLit, and @idAsunto is also bound as a parameter.
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

#Region "Marcaje Ends — Detalle unificado (Fase 1)"

    ''' <summary>
    ''' Detalle plano: SQL único con repetición por requerido (variantes Cant > 1) sin UNION ALL.
    ''' <paramref name="limiteFilas"/> &gt; 0 anexa LIMIT (vista general o aviso de carga larga).
    ''' <paramref name="idsUnionesForzados"/>: lista completa tras paso 2 (inventario de uniones).
    ''' </summary>
    Private Function CargarDetalleMarcajeLong(idAsunto As Integer,
                                              Optional f As FiltroMarcajeEnd = Nothing,
                                              Optional limiteFilas As Integer = 0,
                                              Optional progresoLotes As Action(Of Integer, Integer) = Nothing,
                                              Optional idsUnionesForzados As IList(Of Integer) = Nothing) As DataTable
        ' A caller-supplied union list takes priority over limiteFilas and union filters; it is
        ' deduplicated, and limit 0 is passed, so no LIMIT is added to these queries.
        If idsUnionesForzados IsNot Nothing AndAlso idsUnionesForzados.Count > 0 Then
            Dim idsList As List(Of Integer) = idsUnionesForzados.Distinct().ToList()
            If idsList.Count <= TamanoLoteUnionesDetalleMarcaje Then
                ' Progress is reported as 1 of 1 before the single query, so callers see one step
                ' even when nothing is chunked.
                progresoLotes?.Invoke(1, 1)
                Return EjecutarConsulta(SqlDetalleMarcajeUnificado(idAsunto, f, 0, idsList, False),
                                        Sub(cmd As MySqlCommand) cmd.Parameters.AddWithValue("@idAsunto", idAsunto),
                                        TimeoutConsultaPeSinLimiteSeg)
            End If
            Dim total As DataTable = Nothing
            ' Dividing as Double lets Ceiling count a partial last chunk; with 250 ids and a batch
            ' size of 100 this gives Ceiling(2.5) = 3 chunks.
            Dim totalLotes As Integer = CInt(Math.Ceiling(idsList.Count / CDbl(TamanoLoteUnionesDetalleMarcaje)))
            Dim loteActual As Integer = 0
            For i As Integer = 0 To idsList.Count - 1 Step TamanoLoteUnionesDetalleMarcaje
                loteActual += 1
                progresoLotes?.Invoke(loteActual, totalLotes)
                ' Clamps the last chunk; in the 250/100 example, i = 200 gives n = Min(100, 50) =
                ' 50.
                Dim n As Integer = Math.Min(TamanoLoteUnionesDetalleMarcaje, idsList.Count - i)
                Dim loteIds As New List(Of Integer)(n)
                For k As Integer = 0 To n - 1
                    loteIds.Add(idsList(i + k))
                Next
                Dim part As DataTable = EjecutarConsulta(SqlDetalleMarcajeUnificado(idAsunto, f, 0, loteIds, False),
                                                         Sub(cmd As MySqlCommand) cmd.Parameters.AddWithValue("@idAsunto", idAsunto),
                                                         TimeoutConsultaPeSinLimiteSeg)
                ' Clone copies columns but not rows, so the first chunk fixes the schema and
                ' ImportRow then copies every chunk's rows, including the first, into it.
                If total Is Nothing Then total = part.Clone()
                For Each row As DataRow In part.Rows
                    total.ImportRow(row)
                Next
            Next
            Return If(total, New DataTable())
        End If
        ' Row-limited preview: one query, no progress callback, and a timeout derived from the row
        ' limit.
        If limiteFilas > 0 Then
            Return EjecutarConsulta(SqlDetalleMarcajeUnificado(idAsunto, f, limiteFilas, Nothing, False),
                                    Sub(cmd As MySqlCommand) cmd.Parameters.AddWithValue("@idAsunto", idAsunto),
                                    TimeoutConsultaMarcaje(limiteFilas))
        End If
        ' Filtros de unión (incl. informe/remesa): id_union terminal acotado + slice acotado.
        If f IsNot Nothing AndAlso TieneFiltroUnionMarcajeSql(f) Then
            ' limiteFilas is 0 here because positive values returned above, so the timeout is
            ' TimeoutConsultaMarcaje(0) and no LIMIT is applied.
            progresoLotes?.Invoke(1, 1)
            Return EjecutarConsulta(SqlDetalleMarcajeUnificado(idAsunto, f, limiteFilas, Nothing, False),
                                    Sub(cmd As MySqlCommand) cmd.Parameters.AddWithValue("@idAsunto", idAsunto),
                                    TimeoutConsultaMarcaje(If(limiteFilas > 0, limiteFilas, 0)))
        End If
        ' Reportes exhaustivos: un solo ejecutor / una sola conexión (anidar lotes bajo el
        ' DataTable del paso 1 deja huérfana cada conexión → system log too many).
        Return CargarDetalleMarcajeLongPorLotes(idAsunto, f, progresoLotes)
    End Function

    ''' <summary>
    ''' Exhaustive load: lists the union ids in isometric/union order, then runs the detail SQL per
    ''' chunk on a single shared connection, keeping the listed order across chunks.
    ''' </summary>
    Private Function CargarDetalleMarcajeLongPorLotes(
        idAsunto As Integer,
        f As FiltroMarcajeEnd,
        Optional progresoLotes As Action(Of Integer, Integer) = Nothing) As DataTable
        Dim idsList As List(Of Integer) = ListarUnionesDetalleMarcaje(idAsunto, f)
        ' With no unions, an empty table without columns is returned before any connection is
        ' created or progress is reported.
        If idsList.Count = 0 Then Return New DataTable()
        ' Lotes secuenciales en una misma conexión: reduce picos del pool por unión y el
        ' riesgo de crear cientos de conexiones físicas al servidor. Las subconsultas SQL siguen
        ' acotadas por lote; la conexión vive todo el reporte.
        Dim totalLotes As Integer = CInt(Math.Ceiling(idsList.Count / CDbl(TamanoLoteUnionesDetalleMarcaje)))
        ' Every chunk uses the no-limit timeout, and the same parameter binder supplies @idAsunto
        ' to each command.
        Dim tc As Integer = TimeoutConsultaPeSinLimiteSeg
        Dim aplicarParams = Sub(cmd As MySqlCommand) cmd.Parameters.AddWithValue("@idAsunto", idAsunto)

        ' The connection is created before Try, so the Finally block covers everything from
        ' suspending auto-close onward.
        Dim cn As New Conexion(Nothing)
        Try
            ' Auto-close is suspended before opening and resumed in Finally, so the pair brackets
            ' all chunk queries, including when a chunk throws.
            cn.SuspenderAutoCierreConexion()
            If Not cn.IsOpen() Then cn.AbrirConexion(False)
            ' If opening fails, the exception still passes through Finally, which resumes
            ' auto-close and calls CerrarConexion.
            If Not cn.IsOpen() Then
                Throw New InvalidOperationException("No se pudo abrir la conexión MySQL para detalle marcaje.")
            End If
            ' A list that fits in one chunk runs as a single query on the same connection instead
            ' of entering the loop.
            If idsList.Count <= TamanoLoteUnionesDetalleMarcaje Then
                progresoLotes?.Invoke(1, 1)
                Return EjecutarConsultaEnConexion(cn, SqlDetalleMarcajeUnificado(idAsunto, f, 0, idsList, False), aplicarParams, tc)
            End If

            Dim total As DataTable = Nothing
            Dim loteActual As Integer = 0
            For i As Integer = 0 To idsList.Count - 1 Step TamanoLoteUnionesDetalleMarcaje
                loteActual += 1
                progresoLotes?.Invoke(loteActual, totalLotes)

                Dim n As Integer = Math.Min(TamanoLoteUnionesDetalleMarcaje, idsList.Count - i)
                Dim loteIds As New List(Of Integer)(n)
                For k As Integer = 0 To n - 1
                    loteIds.Add(idsList(i + k))
                Next

                ' Each chunk writes its own ids into the SQL text, while @idAsunto comes from the
                ' shared binder.
                Dim part As DataTable = EjecutarConsultaEnConexion(cn, SqlDetalleMarcajeUnificado(
                    idAsunto, f, 0, loteIds, False), aplicarParams, tc)
                If total Is Nothing Then total = part.Clone()
                For Each row As DataRow In part.Rows
                    total.ImportRow(row)
                Next
            Next

            Return If(total, New DataTable())
        Finally
            ' Auto-close is resumed before the explicit close, restoring the connection's normal
            ' mode on every exit path.
            cn.ReanudarAutoCierreConexion()
            cn.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' The timeout depends on f.SinLimiteFilas; a Nothing filter gets the standard
    ''' TimeoutConsultaPeSeg.
    ''' </summary>
    Private Function ListarUnionesDetalleMarcaje(idAsunto As Integer, f As FiltroMarcajeEnd) As List(Of Integer)
        Dim tc As Integer = If(f IsNot Nothing AndAlso f.SinLimiteFilas, TimeoutConsultaPeSinLimiteSeg, TimeoutConsultaPeSeg)
        Dim dtIds As DataTable = EjecutarConsulta(SqlListarUnionesDetalleMarcaje(idAsunto, f),
                                                  Sub(cmd As MySqlCommand) cmd.Parameters.AddWithValue("@idAsunto", idAsunto),
                                                  tc)
        ' Ids keep the SQL ORDER BY order; a NULL id_union cell would make Convert.ToInt32 throw.
        Dim lista As New List(Of Integer)(dtIds.Rows.Count)
        For Each r As DataRow In dtIds.Rows
            lista.Add(Convert.ToInt32(r("id_union"), System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Lista las uniones a detallar (inventario + filtros comunes), ordenadas por
    ''' isométrico y unión.
    ''' </summary>
    Private Function SqlListarUnionesDetalleMarcaje(idAsunto As Integer, f As FiltroMarcajeEnd) As String
        Dim idAsuntoSql As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' With union filters, the scoped_uniones CTE is reused and ordered by its cod_isometrico
        ' and cod_union columns, which that CTE must expose.
        If TieneFiltroUnionMarcajeSql(f) Then
            Dim cteMarcaje As String = SqlScopedUnionesCteMarcaje(idAsunto, f, True, 0)
            Return "WITH " & cteMarcaje &
                   vbCrLf & "SELECT id_union FROM scoped_uniones ORDER BY cod_isometrico, cod_union"
        End If
        ' The filter fragments assume alias p for production data and u for unions, matching the
        ' FROM clause below.
        Dim filtros As String = FiltrosMarcajeSql(f) &
                                SqlFiltroFechaProduccion(f, "p") &
                                SqlFiltroSoloConProduccion(f, "p") &
                                SqlFiltroUnionRemesaInformeDetalle(f, "u")
        ' DISTINCT is needed because the LEFT JOIN to production data can return several rows per
        ' union; deleted or annulled unions and isometrics that are deleted or belong to another
        ' subject are excluded.
        Return vbCrLf & "SELECT DISTINCT u.id_union" &
               vbCrLf & "FROM gstpr_wm_uniones u" &
               vbCrLf & "INNER JOIN gstpr_wm_isometricos i" &
               vbCrLf & "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoSql &
               vbCrLf & "LEFT JOIN gstpr_wm_datos_produccion_union p" &
               vbCrLf & "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" &
               vbCrLf & "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & filtros &
               vbCrLf & "ORDER BY i.cod_isometrico, u.cod_union"
    End Function

    ''' <summary>
    ''' Nothing or an empty list returns "" (no restriction); {5, 12} gives " AND u.id_union IN
    ''' (5,12)", and duplicate ids are kept.
    ''' </summary>
    Private Function SqlFiltroUnionesIn(ids As IList(Of Integer)) As String
        If ids Is Nothing OrElse ids.Count = 0 Then Return ""
        Dim partes As New List(Of String)(ids.Count)
        For Each id As Integer In ids
            partes.Add(id.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Return " AND u.id_union IN (" & String.Join(",", partes) & ")"
    End Function

    ''' <summary>
    ''' Combines the rule-to-union conditions for aliases r and g; a NULL id_ubicacion or
    ''' id_diametro in the rule matches any work zone or diameter.
    ''' </summary>
    Private Function SqlOnReglaUnionEndDetalleMarcaje(relajarReglaEsp As Boolean) As String
        Return SqlCondReglaEspecificacionMarcaje("r", "g", relajarReglaEsp) &
               SqlCondReglaTipoUnionCoincide("r", "g") &
               " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo) AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" &
               SqlCondReglaMaterialCoincide("r", "g")
    End Function

    ''' <summary>
    ''' Batch filtering applies when BatchNo has non-blank text; a Nothing filter counts as
    ''' unfiltered.
    ''' </summary>
    Private Function DetalleMarcajeFiltradoPorBatch(f As FiltroMarcajeEnd) As Boolean
        Return f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.BatchNo)
    End Function

    ''' <summary>
    ''' Requires both the flag to ignore general filters and a positive remesa or informe id; either
    ''' alone gives False.
    ''' </summary>
    Private Function DetalleMarcajeFiltradoPorRemesaInforme(f As FiltroMarcajeEnd) As Boolean
        If f Is Nothing OrElse Not f.RemesaInformeIgnorarFiltrosGenerales Then Return False
        Return f.IdEndRemesaFiltro > 0 OrElse f.IdEndInformeFiltro > 0
    End Function

    ''' <summary>
    ''' When both ids are set, the remesa id wins; IdEndRemesaFiltro = 7 gives " AND
    ''' ri_rq.id_end_remesa = 7".
    ''' </summary>
    Private Function SqlFiltroRiRemesaInformeDetalle(f As FiltroMarcajeEnd, Optional aliasRi As String = "ri_rq") As String
        If f Is Nothing OrElse Not f.TieneFiltroRemesaInformeDetalle Then Return ""
        If f.IdEndRemesaFiltro > 0 Then
            Return " AND " & aliasRi & ".id_end_remesa = " & f.IdEndRemesaFiltro.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        If f.IdEndInformeFiltro > 0 Then
            Return " AND " & aliasRi & ".id_end_informe = " & f.IdEndInformeFiltro.ToString(Globalization.CultureInfo.InvariantCulture)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Without a remesa/informe filter, the per-subject join is delegated (subject 0 when f is
    ''' Nothing); otherwise rem_u and inf_u are joined through ri_rq, which must already be defined
    ''' in the query.
    ''' </summary>
    Private Function SqlJoinRiEndRemesaInformeFiltro(f As FiltroMarcajeEnd) As String
        If f Is Nothing OrElse Not DetalleMarcajeFiltradoPorRemesaInforme(f) Then
            Return SqlJoinRiEndUltimoPorAsunto(If(f IsNot Nothing, f.IdAsunto, 0))
        End If
        Return vbCrLf & "LEFT JOIN gstpr_wm_end_remesas rem_u" &
               vbCrLf & "  ON rem_u.id_end_remesa = ri_rq.id_end_remesa AND rem_u.f_eliminar IS NULL" &
               vbCrLf & "LEFT JOIN gstpr_wm_end_informes inf_u" &
               vbCrLf & "  ON inf_u.id_end_informe = ri_rq.id_end_informe AND inf_u.f_eliminar IS NULL"
    End Function

    ''' <summary>
    ''' JOIN al requerido preferido por unión y END: primero el liberado, luego el que tiene
    ''' informe, luego el que tiene remesa y, a igualdad, el más reciente.
    ''' Con universo acotado (<c>scoped_uniones</c>) o lista de uniones se omite el JOIN a
    ''' unión/isométrico del requerido.
    ''' </summary>
    Private Function SqlJoinRequeridoPreferidoDetalle(idAsunto As Integer,
                                                      Optional acotarScopedUniones As Boolean = False,
                                                      Optional idsUniones As IList(Of Integer) = Nothing,
                                                      Optional aliasEnd As String = "en") As String
        ' Ids are deduplicated and written as invariant-culture literals into the inner subquery.
        Dim filtroUnions As String = ""
        If idsUniones IsNot Nothing AndAlso idsUniones.Count > 0 Then
            filtroUnions = " AND rq0.id_union IN (" &
                           String.Join(",", idsUniones.Distinct().
                                            Select(Function(id) id.ToString(Globalization.CultureInfo.InvariantCulture))) &
                           ")"
        End If
        ' When acotarScopedUniones is True, the enclosing SQL must define the scoped_uniones CTE,
        ' or this join has nothing to reference.
        Dim joinScopedUniones As String = If(acotarScopedUniones,
                                             vbCrLf & "      INNER JOIN scoped_uniones sc_rq ON sc_rq.id_union = rq0.id_union",
                                             "")
        ' El JOIN por asunto sólo se aplica cuando no hay universo acotado ni lista de uniones.
        Dim joinPorDireccion As String = ""
        ' The per-subject join is added only when idAsunto is positive and no scope or id list is
        ' given; otherwise the subquery relies on that scope or list, plus the outer ON against
        ' u.id_union, to bound its rows.
        If idAsunto > 0 AndAlso Not acotarScopedUniones AndAlso String.IsNullOrEmpty(filtroUnions) Then
            Dim idA As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
            joinPorDireccion = vbCrLf & "      INNER JOIN gstpr_wm_uniones u_rq" &
                               vbCrLf & "        ON u_rq.id_union = rq0.id_union AND u_rq.f_eliminar IS NULL AND IFNULL(u_rq.f_anular, 0) = 0" &
                               vbCrLf & "      INNER JOIN gstpr_wm_isometricos i_rq" &
                               vbCrLf & "        ON i_rq.id_isometrico = u_rq.id_isometrico AND i_rq.f_eliminar IS NULL AND i_rq.id_asunto = " & idA
        End If
        ' The inner query collapses each requerido's r_i rows into informe/remesa flags via MAX;
        ' ROW_NUMBER then ranks per union and END. For example, liberado A without informe beats
        ' non-liberado B with informe, and between two equal rows the higher id_end_requerido
        ' wins.
        Return vbCrLf & "LEFT JOIN (" &
               vbCrLf & "  SELECT x.id_end_requerido, x.id_union, x.id_end, x.v_b_ok, x.n_a, x.liberado," &
               vbCrLf & "         ROW_NUMBER() OVER (" &
               vbCrLf & "           PARTITION BY x.id_union, x.id_end" &
               vbCrLf & "           ORDER BY CASE WHEN IFNULL(x.liberado, 0) = 1 THEN 0 ELSE 1 END," &
               vbCrLf & "                    CASE WHEN x.tiene_informe = 1 THEN 0" &
               vbCrLf & "                         WHEN x.tiene_remesa = 1 THEN 1" &
               vbCrLf & "                         ELSE 2 END," &
               vbCrLf & "                    x.id_end_requerido DESC" &
               vbCrLf & "         ) AS rn_rq" &
               vbCrLf & "  FROM (" &
               vbCrLf & "    SELECT rq0.id_end_requerido, rq0.id_union, rq0.id_end, rq0.v_b_ok, rq0.n_a, rq0.liberado," &
               vbCrLf & "           MAX(CASE WHEN ri_p.id_end_informe IS NOT NULL THEN 1 ELSE 0 END) AS tiene_informe," &
               vbCrLf & "           MAX(CASE WHEN ri_p.id_end_remesa IS NOT NULL THEN 1 ELSE 0 END) AS tiene_remesa" &
               vbCrLf & "    FROM gstpr_wm_end_requeridos rq0" & joinScopedUniones & joinPorDireccion &
               vbCrLf & "    LEFT JOIN gstpr_wm_end_requeridos_r_i ri_p" &
               vbCrLf & "      ON ri_p.id_end_requerido = rq0.id_end_requerido AND ri_p.f_eliminar IS NULL" &
               vbCrLf & "    WHERE rq0.f_eliminar IS NULL" & filtroUnions &
               vbCrLf & "    GROUP BY rq0.id_end_requerido, rq0.id_union, rq0.id_end, rq0.v_b_ok, rq0.n_a, rq0.liberado" &
               vbCrLf & "  ) x" &
               vbCrLf & ") rq ON rq.id_union = u.id_union AND rq.id_end = " & aliasEnd & ".id_end AND rq.rn_rq = 1"
    End Function

    ''' <summary>Expresiones SELECT de remesa e informe según la base del reporte.</summary>
    ''' <returns>Par (expr_remesa, expr_informe)</returns>
    Private Function SqlExprRemesaInformeDetalleMarcaje(f As FiltroMarcajeEnd) As (String, String)
        ' The aliases chosen here must match SqlJoinRiEndRemesaInformeFiltro's choice: rem_u/inf_u
        ' for the remesa/informe filter, ri_u from the per-subject join otherwise.
        If DetalleMarcajeFiltradoPorRemesaInforme(f) Then
            Return ("IFNULL(rem_u.cod_end_remesa, '')",
                    "IFNULL(inf_u.cod_end_informe, '')")
        End If
        Return ("IFNULL(ri_u.cod_end_remesa, '')",
                "IFNULL(ri_u.cod_end_informe, '')")
    End Function

    ''' <summary>
    ''' Returns distinct ids in first-seen order, skipping NULL cells; a column sequence 3, 3, 8,
    ''' NULL, 3 gives [3, 8]. A Nothing table or a missing column gives an empty list.
    ''' </summary>
    Private Function ExtraerIdsUnionDistintosDetalleMarcaje(dt As DataTable) As List(Of Integer)
        Dim idsList As New List(Of Integer)()
        If dt Is Nothing OrElse Not dt.Columns.Contains("id_union") Then Return idsList
        Dim vistos As New HashSet(Of Integer)
        For Each filaCarga As DataRow In dt.Rows
            If filaCarga.IsNull("id_union") Then Continue For
            Dim idU As Integer = Convert.ToInt32(filaCarga("id_union"), System.Globalization.CultureInfo.InvariantCulture)
            If Not vistos.Add(idU) Then Continue For
            idsList.Add(idU)
        Next
        Return idsList
    End Function

    ''' <summary>JOIN previo al detalle, restringido a una sola planilla EP (batch_no_ep)
    ''' y, si se indica, a un solo END.</summary>
    Private Function SqlJoinBatchDetalleMarcajeNucleo(idAsunto As Integer, f As FiltroMarcajeEnd) As String
        ' Expects f and f.BatchNo to be set, the condition DetalleMarcajeFiltradoPorBatch checks,
        ' because both are trimmed without a null check.
        Dim idA As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim condEnBj As String = ""
        ' A non-blank CodEnd also restricts the batch rows to that END code.
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            condEnBj = " AND en_bj.cod_end = " & SqlLit(f.CodEnd.Trim())
        End If
        ' The INNER JOIN drops unions with no row in that EP batch; NULL welder, WPS and test
        ' values become 0, and the LEFT JOIN to WPS keeps rows whose id_wps is 0.
        Return vbCrLf & "INNER JOIN (" &
               vbCrLf & "  SELECT bu.id_union, bh.id_end, bh.batch_no_ep, bu.posicion_en_batch," &
               vbCrLf & "         IFNULL(bh.id_soldador, 0) AS id_soldador," &
               vbCrLf & "         IFNULL(bh.id_wps, 0) AS id_wps," &
               vbCrLf & "         IFNULL(bh.ensayo_realizado, 0) AS ensayo_realizado," &
               vbCrLf & "         bh.porcentaje" &
               vbCrLf & "  FROM DodoM_porcentaje_end_batch_union bu" &
               vbCrLf & "  INNER JOIN DodoM_porcentaje_end_batch bh" &
               vbCrLf & "    ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = " & idA &
               vbCrLf & "   AND bh.batch_no_ep = " & SqlLit(f.BatchNo.Trim()) &
               vbCrLf & "  INNER JOIN gstpr_wm_end en_bj ON en_bj.id_end = bh.id_end" & condEnBj &
               vbCrLf & ") bh ON bh.id_union = u.id_union" &
               vbCrLf & "LEFT JOIN gstpr_calidad_wps w_bh ON w_bh.id_wps = bh.id_wps AND w_bh.f_eliminar IS NULL"
    End Function

#End Region

End Module
