' Builds and runs the SQL behind the aggregated END analysis, and decides when the marking screens
' can read the materialized scope rollup instead of computing from unions. The shared CTE turns
' each live union and each matching percentage rule into one row, ranked so that consumers keep
' only `rn_regla_prio = 1` per union and END. The aggregate queries count unions, production,
' marks, batches and releases on those ranked rows, and the bundle loader splits one result into
' unit and area tables. The rollup helpers read the runtime state, pick the configured scope and
' produce the SQL filters applied to alias `ae`.
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

#Region "SQL compartido — CTE detalle_regla_rank (filtros en contexto de union)"

    ''' <summary>Cabecera CTE: marcaje elegible por regla (sin filtrar por fila de informe).</summary>
    Private Function SqlCteAnalisisUnionEndRankedCache(f As FiltroInformeEndAreas,
                                                       catalogoObra As Boolean,
                                                       Optional idsUniones As IList(Of Integer) = Nothing) As String
        ' The asunto id is formatted with the invariant culture because it is pasted into the SQL
        ' text as a literal, not passed as a parameter.
        Dim id = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim exprTallerU = SqlExprCampoTaller(f.IdAsunto, "ub")
        ' The rules join `r` has no union key, so each union is paired with every live rule of the
        ' asunto. The conditions placed on the `g` join then narrow those pairs, and a NULL
        ' location or diameter on a rule matches any value. ROW_NUMBER numbers the surviving rules
        ' per union and END, and the ordering expression decides which rule gets 1. The CTE itself
        ' does not filter on the rank. The LEFT JOINs keep unions that lack optional data, showing
        ' "-" or an empty string instead.
        Return "detalle_regla_rank AS (" & vbCrLf &
               "SELECT" & vbCrLf &
               "  u.id_union," & vbCrLf &
               "  i.id_contrato_unidad," & vbCrLf &
               "  i.id_isometrico," & vbCrLf &
               "  u.id_circuito," & vbCrLf &
               "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
               "  " & SqlIfNullLatin1("ct.cod_circuito", "-") & " AS cod_circuito," & vbCrLf &
               "  " & SqlIfNullLatin1("i.cod_isometrico", "-") & " AS cod_isometrico," & vbCrLf &
               "  " & SqlIfNullLatin1("l.linea", "-") & " AS cod_linea," & vbCrLf &
               "  " & SqlIfNullLatin1("esp.cod_especificacion", "-") & " AS especificacion," & vbCrLf &
               "  " & SqlIfNullLatin1("tu.tipo_union", "-") & " AS tipo_union," & vbCrLf &
               "  " & SqlIfNullLatin1("ub.cod_ubicacion", "-") & " AS zona," & vbCrLf &
               "  " & SqlIfNullLatin1("dia.diametro_pulgadas", "-") & " AS diametro," & vbCrLf &
               "  " & exprTallerU & " AS campo_taller," & vbCrLf &
               "  " & SqlExprNombreTecnicoCalidad(f.IdAsunto) & " AS nombre_tecnico," & vbCrLf &
               "  g.material AS id_material_union," & vbCrLf &
               "  " & SqlIfNullLatin1("mat.material", "-") & " AS material," & vbCrLf &
               "  IFNULL(esp.is_tratamiento_termico, 0) AS is_tratamiento_termico," & vbCrLf &
               "  IFNULL(pz1.tipo_pieza, '') AS tipo_elem1," & vbCrLf &
               "  IFNULL(pz2.tipo_pieza, '') AS tipo_elem2," & vbCrLf &
               "  IFNULL(pz1.nombre_wm, '') AS elem1_nombre_wm," & vbCrLf &
               "  IFNULL(pz2.nombre_wm, '') AS elem2_nombre_wm," & vbCrLf &
               "  IFNULL(utrx.end_ut_rx, '') AS end_ut_rx_override," & vbCrLf &
               "  en.cod_end," & vbCrLf &
               "  en.id_end," & vbCrLf &
               "  r.porcentaje," & vbCrLf &
               "  CASE WHEN " & SqlCondicionUnionConProduccion("p") & " THEN 1 ELSE 0 END AS tiene_produccion," & vbCrLf &
               "  rq.id_end_requerido," & vbCrLf &
               "  IFNULL(rq.liberado, 0) AS liberado," & vbCrLf &
               "  rq.v_b_ok," & vbCrLf &
               "  rq.n_a," & vbCrLf &
               "  ri_u.id_end_remesa," & vbCrLf &
               "  ri_u.id_end_informe," & vbCrLf &
               "  IFNULL(bh.batch_no_ep, '') AS batch_no_ep," & vbCrLf &
               "  ROW_NUMBER() OVER (" & vbCrLf &
               "    PARTITION BY u.id_union, r.id_end" & vbCrLf &
               "    ORDER BY " & SqlOrderByReglaPrioridadEspecificidad("r", "g") & vbCrLf &
               "  ) AS rn_regla_prio" & vbCrLf &
               "FROM gstpr_wm_uniones u" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & id & vbCrLf &
               "INNER JOIN dodom_especificacion_porcentaje_end r" & vbCrLf &
               "  ON r.f_eliminar IS NULL AND r.id_asunto = " & id & vbCrLf &
               "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end" & vbCrLf &
               "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               SqlCondReglaEspecificacionMarcaje("r", "g", catalogoObra) &
               SqlCondReglaTipoUnionCoincide("r", "g") & vbCrLf &
               " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)" & vbCrLf &
               " AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" &
               SqlCondReglaMaterialCoincide("r", "g") & vbCrLf &
               "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union" & vbCrLf &
               " AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)" & vbCrLf &
               SqlJoinProduccionAnalisisAgregado(catalogoObra) & vbCrLf &
               SqlJoinBatchAnalisisUnionEnd(f.IdAsunto) & vbCrLf &
               "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion" & vbCrLf &
               "LEFT JOIN gstpr_iso_material mat ON mat.id_material = g.material" & vbCrLf &
               "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
               "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro" & vbCrLf &
               "LEFT JOIN DodoM_porcentaje_end_ut_rx_override utrx" & vbCrLf &
               "  ON utrx.id_union = u.id_union AND utrx.f_eliminar IS NULL" & vbCrLf &
               SqlJoinTipoPiezaUnion() & vbCrLf &
               "LEFT JOIN gstpr_wm_end_requeridos rq" & vbCrLf &
               "  ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL" & vbCrLf &
               SqlJoinRiEndUltimoPorAsunto(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" &
               SqlFiltroUnionesIn(idsUniones) & vbCrLf &
               ")"
    End Function

#End Region

#Region "Análisis agregado — unidad END de informe (WM + RI/ZB)"

    ''' <summary>Análisis real en una ejecución: por unidad END y uniones por área (vista informe).</summary>
    Public Function CargarAnalisisAgregadoBundle(f As FiltroInformeEndAreas, catalogoObra As Boolean) As AnalisisAgregadoBundle
        Dim resultado As New AnalisisAgregadoBundle With {
            .FilasUnidadEnd = New DataTable(),
            .UnionesPorArea = New DataTable()
        }

        ' A null filter or non-positive asunto returns empty, non-null tables, so callers can bind
        ' the result without checking for null.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then
            Return resultado
        End If

        ' One query returns both levels, tagged by the `nivel` column. The empty lambda adds no
        ' parameters because every value is already embedded in the SQL text.
        Dim dt = EjecutarConsulta(
            SqlAnalisisAgregadoUnificado(f, catalogoObra),
            Sub(cmd)
            End Sub,
            TimeoutConsultaPeSinLimiteSeg)

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return resultado
        End If

        ' Rows are split by `nivel` using a case-insensitive comparison. A row whose `nivel` is
        ' neither UNIDAD_END nor AREA goes into neither table.
        Dim filasEnd = dt.AsEnumerable().
            Where(Function(r) String.Equals(Convert.ToString(r("nivel"), Globalization.CultureInfo.InvariantCulture),
                                            "UNIDAD_END", StringComparison.OrdinalIgnoreCase)).
            ToList()
        Dim filasArea = dt.AsEnumerable().
            Where(Function(r) String.Equals(Convert.ToString(r("nivel"), Globalization.CultureInfo.InvariantCulture),
                                            "AREA", StringComparison.OrdinalIgnoreCase)).
            ToList()

        ' CopyToDataTable throws on an empty sequence, so each copy is guarded by a count check.
        ' Otherwise the empty tables created above are kept.
        If filasEnd.Count > 0 Then
            resultado.FilasUnidadEnd = filasEnd.CopyToDataTable()
        End If

        If filasArea.Count > 0 Then
            resultado.UnionesPorArea = filasArea.CopyToDataTable()
        ElseIf filasEnd.Count > 0 Then
            ' With no AREA rows, per-area totals are rebuilt from the unit rows. The result is an
            ' approximation, not a distinct count.
            resultado.UnionesPorArea = ReconstruirUnionesPorAreaDesdeFilasEnd(resultado.FilasUnidadEnd)
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Groups unit rows by trimmed `cod_area` and skips rows where it is NULL. It keeps the largest
    ''' `uniones` value per area rather than a sum, because the same union appears under several END
    ''' rows. For example, area A with RX=40 and UT=25 yields 40. That is never more than the true
    ''' distinct count. Rows from different contract units with the same area code are merged.
    ''' </summary>
    Private Function ReconstruirUnionesPorAreaDesdeFilasEnd(dtFilas As DataTable) As DataTable
        Dim dt = New DataTable()
        dt.Columns.Add("cod_area", GetType(String))
        dt.Columns.Add("uniones", GetType(Integer))

        If dtFilas Is Nothing Then Return dt

        For Each g In dtFilas.AsEnumerable().
            Where(Function(r) Not r.IsNull("cod_area")).
            GroupBy(Function(r) Convert.ToString(r("cod_area"), Globalization.CultureInfo.InvariantCulture).Trim())

            Dim nr = dt.NewRow()
            nr("cod_area") = g.Key
            nr("uniones") = g.Max(Function(r) Convert.ToInt32(r("uniones"), Globalization.CultureInfo.InvariantCulture))
            dt.Rows.Add(nr)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Aggregates the top-ranked rows per contract unit, area, END code and percentage. Every count
    ''' except `uniones` only considers unions with production. `ok_sin_informe` needs a `v_b_ok`
    ''' whose year is above 1, which excludes zero dates, plus no report, no remittance and no
    ''' release. `batches_distintos` only counts non-blank batches for partial percentages: with
    ''' 100, a batch is never counted.
    ''' </summary>
    Private Function SqlAnalisisAgregadoUnidadEnd(f As FiltroInformeEndAreas, catalogoObra As Boolean) As String
        Return vbCrLf &
               "WITH " & SqlCteAnalisisUnionEndRanked(f, catalogoObra) & vbCrLf &
               "SELECT" & vbCrLf &
               "  id_contrato_unidad," & vbCrLf &
               "  cod_area," & vbCrLf &
               "  cod_end," & vbCrLf &
               "  porcentaje," & vbCrLf &
               "  COUNT(DISTINCT id_union) AS uniones," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 THEN id_union END) AS uniones_producidas," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND id_end_requerido IS NOT NULL THEN id_union END) AS marcadas," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND id_end_remesa IS NOT NULL THEN id_union END) AS remesa," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND v_b_ok IS NOT NULL AND YEAR(IFNULL(v_b_ok, '1900-01-01')) > 1" & vbCrLf &
               "    AND id_end_informe IS NULL AND id_end_remesa IS NULL AND IFNULL(liberado, 0) = 0 THEN id_union END) AS ok_sin_informe," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN tiene_produccion = 1 AND " & SqlExprUnionEndLiberadaAnalisisCol("detalle_regla_rank.id_end_requerido") & " THEN id_union END) AS informe_liberadas," & vbCrLf &
               "  COUNT(DISTINCT CASE WHEN porcentaje > 0 AND porcentaje < 100 AND TRIM(IFNULL(batch_no_ep, '')) <> '' THEN batch_no_ep END) AS batches_distintos" & vbCrLf &
               "FROM detalle_regla_rank" & vbCrLf &
               "WHERE rn_regla_prio = 1" & vbCrLf &
               "GROUP BY id_contrato_unidad, cod_area, cod_end, porcentaje" & vbCrLf &
               "ORDER BY cod_area, cod_end, porcentaje"
    End Function

    ''' <summary>
    ''' Counts distinct unions per area on the top-ranked rows. A union that has rules for several
    ''' ENDs is still counted once in its area.
    ''' </summary>
    Private Function SqlAnalisisUnionesPorArea(f As FiltroInformeEndAreas, catalogoObra As Boolean) As String
        Return vbCrLf &
               "WITH " & SqlCteAnalisisUnionEndRanked(f, catalogoObra) & vbCrLf &
               "SELECT" & vbCrLf &
               "  cod_area," & vbCrLf &
               "  COUNT(DISTINCT id_union) AS uniones" & vbCrLf &
               "FROM detalle_regla_rank" & vbCrLf &
               "WHERE rn_regla_prio = 1" & vbCrLf &
               "GROUP BY cod_area" & vbCrLf &
               "ORDER BY cod_area"
    End Function


    Public Function CargarAnalisisAgregadoUnidadEnd(f As FiltroInformeEndAreas, catalogoObra As Boolean) As DataTable
        ' The same guard as the bundle loader returns an empty table instead of querying.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Return EjecutarConsulta(SqlAnalisisAgregadoUnidadEnd(f, catalogoObra),
                                Sub(cmd)
                                End Sub,
                                0)
    End Function

    Public Function CargarAnalisisUnionesPorArea(f As FiltroInformeEndAreas, catalogoObra As Boolean) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Return EjecutarConsulta(SqlAnalisisUnionesPorArea(f, catalogoObra),
                                Sub(cmd)
                                End Sub,
                                0)
    End Function

#End Region

#Region "Rollup muestral por ámbito estado + PorcentajeEndMarcajeRapidoService"

    ''' <summary>Ámbito configurado para el asunto. Por defecto ISOMETRICO.</summary>
    Public Function AmbitoEstadoConfigurado(idAsunto As Integer) As String
        ' Falls back to ISOMETRICO for a non-positive id, a missing row, a NULL value, a value
        ' outside the four accepted scopes, or any exception while reading the state.
        If idAsunto <= 0 Then Return "ISOMETRICO"
        Try
            Dim dt = CargarEstadoRuntime(idAsunto)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Not dt.Rows(0).IsNull("ambito") Then
                ' The value is trimmed and upper-cased before comparing, so " linea " is accepted
                ' as LINEA.
                Dim amb = Convert.ToString(dt.Rows(0)("ambito"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                If amb = "AREA" OrElse amb = "ISOMETRICO" OrElse amb = "LINEA" OrElse amb = "CIRCUITO" Then
                    Return amb
                End If
            End If
        Catch
        End Try
        Return "ISOMETRICO"
    End Function

    ''' <summary>True si existe al menos una fila materializada para el asunto y su ámbito configurado.</summary>
    Public Function AmbitoEstadoTieneDatos(idAsunto As Integer) As Boolean
        If idAsunto <= 0 Then Return False
        ' The lookup uses the configured scope, so rows materialized under a different scope do
        ' not count as data.
        Dim amb = AmbitoEstadoConfigurado(idAsunto)
        ' LIMIT 1 turns this into an existence check. Unlike the analysis SQL, the values here are
        ' bound as parameters.
        Dim dt = EjecutarConsulta(
            "SELECT 1 FROM DodoM_porcentaje_end_ambito_estado " &
            "WHERE id_asunto = @a AND ambito = @amb LIMIT 1",
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@amb", amb)
            End Sub,
            0)
        Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
    End Function

    ''' <summary>Aviso breve de frescura en UI. Vacío si no procede aviso.</summary>
    Public Function AvisoRollupMarcaje(idAsunto As Integer) As String
        If idAsunto <= 0 Then Return ""
        ' A missing rollup takes precedence over the pending-recalculation warning.
        If Not AmbitoEstadoTieneDatos(idAsunto) Then
            Return "AVISO: sin rollup ámbito — pulse Recalcular para tiempos rápidos."
        End If
        Try
            Dim dt = CargarEstadoRuntime(idAsunto)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ""
            Dim row = dt.Rows(0)
            ' Both counters are optional columns. Contains is checked first because indexing a
            ' missing column would throw, and NULL is read as 0.
            Dim cola As Integer = 0
            If dt.Columns.Contains("cola_pendiente") AndAlso Not row.IsNull("cola_pendiente") Then
                cola = Convert.ToInt32(row("cola_pendiente"), Globalization.CultureInfo.InvariantCulture)
            End If
            Dim rp As Integer = 0
            If dt.Columns.Contains("recalc_pendiente") AndAlso Not row.IsNull("recalc_pendiente") Then
                rp = Convert.ToInt32(row("recalc_pendiente"), Globalization.CultureInfo.InvariantCulture)
            End If
            ' Any pending queue item or any non-zero recalculation flag, including a negative one,
            ' triggers the warning. An exception while reading the state yields no warning.
            If cola > 0 OrElse rp <> 0 Then
                Return "AVISO: recalc pendiente — espere o pulse Recalcular antes de confiar en cifras."
            End If
        Catch
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Any non-blank specification, union type, zone or diameter filter rules out every rollup path
    ''' that calls this helper.
    ''' </summary>
    Private Function FiltrosFinosImpidenRollupAmbitoEstado(codEsp As String, codTu As String, codZona As String, codDiam As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(codEsp) OrElse
               Not String.IsNullOrWhiteSpace(codTu) OrElse
               Not String.IsNullOrWhiteSpace(codZona) OrElse
               Not String.IsNullOrWhiteSpace(codDiam)
    End Function

    ''' <summary>Modo isométrico con rollup listo: no restringir por batch ni por filtros finos.</summary>
    Public Function PreferirMarcajeAmbitoIsometricoRollup(f As FiltroMarcajeEnd) As Boolean
        ' Cheap in-memory checks run first. AmbitoEstadoTieneDatos is reached last because it
        ' queries the runtime state and the rollup table.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return False
        If Not f.VerIsometricos Then Return False
        If Not String.IsNullOrWhiteSpace(f.BatchNo) Then Return False
        If FiltrosFinosImpidenRollupAmbitoEstado(f.CodEspecificacion, f.CodTipoUnion, f.CodZona, f.CodDiametro) Then Return False
        Return AmbitoEstadoTieneDatos(f.IdAsunto)
    End Function

    ''' <summary>Modo circuito con rollup listo.</summary>
    Public Function PreferirMarcajeAmbitoCircuitoRollup(f As FiltroMarcajeEnd) As Boolean
        ' Same sequence as the isometric variant, but gated on the circuit view.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return False
        If Not f.VerCircuitos Then Return False
        If Not String.IsNullOrWhiteSpace(f.BatchNo) Then Return False
        If FiltrosFinosImpidenRollupAmbitoEstado(f.CodEspecificacion, f.CodTipoUnion, f.CodZona, f.CodDiametro) Then Return False
        Return AmbitoEstadoTieneDatos(f.IdAsunto)
    End Function

    ''' <summary>Vista END (!circ && !iso) con rollup ámbito.</summary>
    Public Function PreferirMarcajeAmbitoPorEndRollup(f As FiltroMarcajeEnd) As Boolean
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return False
        ' Applies only when neither circuits nor isometrics are shown.
        If f.VerCircuitos OrElse f.VerIsometricos Then Return False
        If Not String.IsNullOrWhiteSpace(f.BatchNo) Then Return False
        If FiltrosFinosImpidenRollupAmbitoEstado(f.CodEspecificacion, f.CodTipoUnion, f.CodZona, f.CodDiametro) Then Return False
        ' When the fast per-END summary applies, it wins and this rollup path is not used.
        If UsarResumenAmbitoPorEndRapido(f) Then Return False
        Return AmbitoEstadoTieneDatos(f.IdAsunto)
    End Function

    ''' <summary>True si los filtros del informe permiten delegar al servicio de marcaje rápido.</summary>
    Public Function PuedeUsarCuadroAmbitoEstado(f As FiltroInformeEndAreas) As Boolean
        ' Only the fine filters are checked here. Data presence and batch are not checked, unlike
        ' the marking variants.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return False
        Return Not FiltrosFinosImpidenRollupAmbitoEstado(f.CodEspecificacion, f.CodTipoUnion, f.CodZona, f.CodDiametro)
    End Function

#End Region

#Region "Helpers SQL compartidos para marcaje muestral"

    ''' <summary>JOIN uniones→isométrico cuando no se filtra por circuito (consulta por asunto).</summary>
    Private Function SqlJoinUnionCircuitoIsometrico() As String
        ' Collapses each isometric's live unions to a single circuit, the lowest id, so the join
        ' adds at most one circuit row per isometric. An isometric with unions in circuits 7 and 9
        ' is shown under 7.
        Return vbCrLf &
               "LEFT JOIN (" & vbCrLf &
               "  SELECT ux.id_isometrico, MIN(ux.id_circuito) AS id_circuito" & vbCrLf &
               "  FROM gstpr_wm_uniones ux" & vbCrLf &
               "  WHERE ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0" & vbCrLf &
               "  GROUP BY ux.id_isometrico" & vbCrLf &
               ") uc ON uc.id_isometrico = i.id_isometrico" & vbCrLf &
               "LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = uc.id_circuito AND ct.f_eliminar IS NULL"
    End Function

    ''' <summary>Filtros END/isométrico sobre alias de tabla materializada ae (sin modificar unidad_end).</summary>
    Private Function SqlFiltroAmbitoEstadoExtra(f As FiltroInformeEndAreas) As String
        ' The END filter is correlated on `ae.id_end`. The isometric filter uses alias `i`
        ' directly, so the caller's query must already join isometrics as `i`.
        Dim sql As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            sql.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_end en_f WHERE en_f.id_end = ae.id_end AND en_f.cod_end = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim()) & ")")
        End If
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then
            sql.Add(" AND i.cod_isometrico = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodIsometrico.Trim()))
        End If
        Return String.Concat(sql.ToArray())
    End Function

    ''' <summary>
    ''' Filtros de área operativa (siglas: taller, isométrico, línea, técnico, etc.) sobre tablas
    ''' del dataset o sobre EXISTS en modo muestral, replicando la semántica del CTE de wm_uniones.
    ''' </summary>
    Private Function SqlFiltroAmbitoEstadoAlcanceArea(f As FiltroInformeEndAreas) As String
        ' Returns AND clauses to append to a WHERE clause that has alias `ae`, treating
        ' `ae.ambito_id` as the contract unit. Most filters are EXISTS subqueries limited to live
        ' isometrics of the asunto in that unit. An empty string means no filter applies.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return ""
        Dim id = f.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim sql As New List(Of String)()
        If f.IdContratoUnidad > 0 Then
            sql.Add(" AND ae.ambito_id = " & f.IdContratoUnidad.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        ' A unit passes if it contains at least one live, non-annulled union in the requested
        ' circuit.
        If f.IdCircuito > 0 Then
            sql.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_uniones ux" &
                    " INNER JOIN gstpr_wm_isometricos ix ON ix.id_isometrico = ux.id_isometrico" &
                    "   AND ix.f_eliminar IS NULL AND ix.id_asunto = " & id &
                    "  AND ix.id_contrato_unidad = ae.ambito_id" &
                    " WHERE ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0" &
                    " AND ux.id_circuito = " & f.IdCircuito.ToString(Globalization.CultureInfo.InvariantCulture) & ")")
        End If
        ' Same test as above, but matching the circuit code through a live circuit row.
        If Not String.IsNullOrWhiteSpace(f.CodCircuito) Then
            sql.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_uniones ux" &
                    " INNER JOIN gstpr_wm_isometricos ix ON ix.id_isometrico = ux.id_isometrico" &
                    "   AND ix.f_eliminar IS NULL AND ix.id_asunto = " & id &
                    "  AND ix.id_contrato_unidad = ae.ambito_id" &
                    " INNER JOIN gstpr_wm_circuitos ctx ON ctx.id_circuito = ux.id_circuito AND ctx.f_eliminar IS NULL" &
                    " WHERE ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0" &
                    " AND ctx.cod_circuito = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodCircuito.Trim()) & ")")
        End If
        ' The technician must have an active assignment to the unit whose date window covers
        ' today. A NULL start or end leaves that side of the window open.
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then
            sql.Add(" AND EXISTS (SELECT 1 FROM DodoM_asunto_pe_zona_tecnico zt_f" &
                    " WHERE zt_f.id_asunto = " & id &
                    " AND zt_f.id_contrato_unidad = ae.ambito_id AND zt_f.activo = 1" &
                    " AND (zt_f.f_fin IS NULL OR zt_f.f_fin >= CURDATE())" &
                    " AND (zt_f.f_inicio IS NULL OR zt_f.f_inicio <= CURDATE())" &
                    " AND zt_f.nombre_tecnico = " & SqlLit(If(f.NombreTecnico, "").Trim()) & ")")
        End If
        ' The workshop/field filter is built elsewhere and appended only when it is non-empty.
        Dim frgT = SqlFiltroCampoTallerInformeAmbitoEstadoArea(f)
        If Not String.IsNullOrEmpty(frgT) Then sql.Add(frgT)
        ' A unit passes if any of its live isometrics has general data linked to a live line with
        ' that code.
        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then
            sql.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_datos_caracteristicas_isometrico_generales gi_f" &
                    " INNER JOIN gstpr_wm_isometricos ix ON ix.id_isometrico = gi_f.id_isometrico" &
                    "   AND ix.f_eliminar IS NULL AND ix.id_asunto = " & id &
                    "  AND ix.id_contrato_unidad = ae.ambito_id" &
                    " INNER JOIN gstpr_iso_linea l_f ON l_f.id_linea = gi_f.linea AND l_f.f_eliminar IS NULL" &
                    " WHERE gi_f.f_eliminar IS NULL AND l_f.linea = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodLinea.Trim()) & ")")
        End If
        ' Matches the END code against the materialized row's `ae.id_end`.
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            sql.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_end en_f WHERE en_f.id_end = ae.id_end AND en_f.cod_end = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim()) & ")")
        End If
        ' Unlike SqlFiltroAmbitoEstadoExtra, this checks for an isometric with that code inside
        ' the unit through EXISTS, so it needs no `i` alias.
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then
            sql.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_isometricos ix WHERE ix.f_eliminar IS NULL" &
                    " AND ix.id_asunto = " & id &
                    " AND ix.id_contrato_unidad = ae.ambito_id " &
                    " AND ix.cod_isometrico = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodIsometrico.Trim()) & ")")
        End If
        Return String.Concat(sql.ToArray())
    End Function

#End Region

End Module
