Imports System.Globalization
Imports MySqlConnector

Partial Public Module InformesPorDiaConsultas

    ' ═════════════════════════════════════════════════════════════════════════
    '   SERIE TEMPORAL DE EVOLUCIÓN DE BACKLOG (Producidas / Marcadas /
    '   Ensayadas) por período.
    '
    '   La serie se siembra con la foto del backlog anterior a FechaDesde
    '   (requeridos marcados y ensayados antes de esa fecha).
    '
    '   Condiciones:
    '     · Unidades: uniones con tipo_union cuenta_soldadas=1 o cuenta_soportes=1.
    ' ═════════════════════════════════════════════════════════════════════════

    ' ─── Flujos diarios para la gráfica de evolución real del backlog ────────

    ''' <summary>Carga desde vivo los flujos diarios agrupados por fecha (fe):
    ''' uniones producidas por el soldador, requeridos marcados, ensayados e
    ''' informados sin fecha de ensayo; cada métrica en unidades y en pulgadas.</summary>
    Private Function CargarFlujosEvolucionPorDiaVivo(f As FiltroInformesConsulta) As DataTable
        ' Written with the invariant culture so the number placed in the SQL has no group
        ' separators.
        Dim id = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condEnd = SqlCondFiltroEnd(f, "rq")
        Dim condTaller = SqlCondCampoTaller(f)
        Dim condTec = SqlCondTecnicaRxVivoUnion(f, "u")
        Dim exprEnsayo = SqlExprFechaEnsayoLiberacionRq()
        Dim exprRemesa = SqlExprFechaRemesaRq()
        Dim remesaSinFecha = SqlExprRemesaSinEnsayoRq()
        ' Each UNION ALL branch fills one metric and puts zeros in the others, and the outer GROUP
        ' BY fe adds them into one row per day. Days with no activity produce no row. Only the
        ' produced branch applies the taller filter, and only the requerido branches apply the END
        ' filter.
        Return Ejecutar("
SELECT fe,
       SUM(n_producidas) AS n_producidas,
       SUM(n_marcadas) AS n_marcadas,
       SUM(n_ensayadas) AS n_ensayadas,
       SUM(n_remesa_sin) AS n_remesa_sin,
       SUM(p_producidas) AS p_producidas,
       SUM(p_marcadas) AS p_marcadas,
       SUM(p_ensayadas) AS p_ensayadas,
       SUM(p_remesa_sin) AS p_remesa_sin
FROM (
  SELECT fe,
         COUNT(*) AS n_producidas,
         0 AS n_marcadas,
         0 AS n_ensayadas,
         0 AS n_remesa_sin,
         COALESCE(SUM(pulgadas), 0) AS p_producidas,
         0 AS p_marcadas,
         0 AS p_ensayadas,
         0 AS p_remesa_sin
  FROM (
    SELECT DATE(p.fecha_soldado) AS fe,
           u.id_union,
           MAX(IFNULL(dia.diametro_centesimal, 0)) AS pulgadas
    FROM gstpr_wm_uniones u
    INNER JOIN gstpr_wm_isometricos i
      ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & id & "
    INNER JOIN gstpr_wm_datos_produccion_union p
      ON p.id_union = u.id_union AND p.f_eliminar IS NULL
     AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1
    INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
      ON g.id_union = u.id_union AND g.f_eliminar IS NULL
    INNER JOIN gstpr_iso_tipo_union tu
      ON tu.id_tipo_union = g.tipo_union
     AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)
    LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro
    WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & condTaller & condTec & "
      AND DATE(p.fecha_soldado) BETWEEN @fecha_desde AND @fecha_hasta
    GROUP BY DATE(p.fecha_soldado), u.id_union
  ) prod_u
  GROUP BY fe

  UNION ALL

  SELECT DATE(rq.f_crear) AS fe,
         0, COUNT(DISTINCT rq.id_end_requerido), 0, 0,
         0, COALESCE(SUM(IFNULL(pulg.pulgadas, 0)), 0), 0, 0
  FROM gstpr_wm_end_requeridos rq
  INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & id & "
  " & SqlJoinPulgadasPorUnion("u", "pulg") & "
  WHERE rq.f_eliminar IS NULL
    AND rq.f_crear IS NOT NULL AND YEAR(IFNULL(rq.f_crear, '1900-01-01')) > 1
    AND DATE(rq.f_crear) BETWEEN @fecha_desde AND @fecha_hasta" & condEnd & condTec & "
  GROUP BY DATE(rq.f_crear)

  UNION ALL

  SELECT DATE(x.fecha_ensayo) AS fe,
         0, 0, COUNT(DISTINCT x.id_end_requerido), 0,
         0, 0, COALESCE(SUM(x.pulgadas), 0), 0
  FROM (
    SELECT rq.id_end_requerido, " & exprEnsayo & " AS fecha_ensayo, IFNULL(pulg.pulgadas, 0) AS pulgadas
    FROM gstpr_wm_end_requeridos rq
    INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
    INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & id & "
    " & SqlJoinPulgadasPorUnion("u", "pulg") & "
    WHERE rq.f_eliminar IS NULL" & condEnd & condTec & "
  ) x
  WHERE x.fecha_ensayo IS NOT NULL
    AND x.fecha_ensayo BETWEEN @fecha_desde AND @fecha_hasta
  GROUP BY DATE(x.fecha_ensayo)

  UNION ALL

  SELECT DATE(x.fecha_remesa) AS fe,
         0, 0, 0, COUNT(DISTINCT x.id_end_requerido),
         0, 0, 0, COALESCE(SUM(x.pulgadas), 0)
  FROM (
    SELECT rq.id_end_requerido, " & exprRemesa & " AS fecha_remesa, IFNULL(pulg.pulgadas, 0) AS pulgadas
    FROM gstpr_wm_end_requeridos rq
    INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
    INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & id & "
    " & SqlJoinPulgadasPorUnion("u", "pulg") & "
    WHERE rq.f_eliminar IS NULL" & condEnd & condTec & "
      AND " & remesaSinFecha & "
  ) x
  WHERE x.fecha_remesa IS NOT NULL
    AND x.fecha_remesa BETWEEN @fecha_desde AND @fecha_hasta
  GROUP BY DATE(x.fecha_remesa)
) t
GROUP BY fe
ORDER BY fe", f.FechaDesde, f.FechaHasta)
    End Function

    ''' <summary>Foto del backlog justo antes de FechaDesde. Se usa para sembrar la serie.
    ''' Si <paramref name="preferCache"/> es true o existe caché por día (<see cref="CacheEvoDiaDisponible"/>),
    ''' intenta derivarla de <c>DodoM_cache_backlog_evo_dia</c>; si no lo consigue, la calcula desde vivo.</summary>
    Private Function CargarSeedEvolucion(f As FiltroInformesConsulta, Optional preferCache As Boolean = False) As SeedEvolucionEnd
        ' preferCache forces a cache attempt even when the availability check says no. Any cache
        ' failure (okCache False) falls through to the live calculation.
        If preferCache OrElse CacheEvoDiaDisponible(f.IdAsunto, If(f.CampoTaller, "")) Then
            Dim okCache = False
            Dim fromCache = TryCargarSeedEvolucionDesdeCacheBd(f, okCache)
            If okCache Then Return fromCache
        End If
        Return CargarSeedEvolucionVivo(f)
    End Function

    ''' <summary>Foto del backlog antes de FechaDesde leída de la caché por día.</summary>
    Private Function TryCargarSeedEvolucionDesdeCacheBd(f As FiltroInformesConsulta, ByRef ok As Boolean) As SeedEvolucionEnd
        ok = False
        Dim empty = New SeedEvolucionEnd()
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return empty
        ' Any value other than C or T maps to the empty key, so the availability check and @ct
        ' both use the same normalized value.
        Dim ct = If(f.CampoTaller, "").Trim().ToUpperInvariant()
        If ct <> "C" AndAlso ct <> "T" Then
            ct = ""
        End If
        If Not CacheEvoDiaDisponible(f.IdAsunto, ct) Then Return empty

        Dim condEnd As String = SqlCondIdEndCacheEvoSoloEnds(f, "c")
        Dim condTec = SqlCondTecnicaRxCache(f, "c")
        Dim sql As String = "
SELECT COALESCE(SUM(c.n_marcadas), 0) AS marcadas_antes,
       COALESCE(SUM(c.n_ensayadas), 0) AS ensayadas_antes
FROM DodoM_cache_backlog_evo_dia c
WHERE c.id_asunto = @a
  AND c.campo_taller = @ct
  AND c.fecha < @fecha_desde" & condEnd & condTec
        Dim errSql As String = Nothing
        Dim dt = EjecutarConParamsSilent(sql,
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                cmd.Parameters.AddWithValue("@ct", ct)
                cmd.Parameters.AddWithValue("@fecha_desde", f.FechaDesde.Date)
            End Sub, errSql)
        ' A missing cache table sets the module flag and returns with ok still False, so the
        ' caller computes from live data.
        If EsErrorTablaCacheAusente(errSql) Then
            _cacheEvoTablasAusentes = True
            Return empty
        End If

        ' With no rows, ok stays False and the caller falls back to live data. Any other outcome
        ' of the call also ends up at this check.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return empty
        Dim s As New SeedEvolucionEnd()
        ' Only unit counts are read here. The inch fields of the seed are left as created.
        s.MarcadasAntes = LeerInt(dt.Rows(0), "marcadas_antes")
        s.EnsayadasAntes = LeerInt(dt.Rows(0), "ensayadas_antes")
        ok = True
        Return s
    End Function

    ''' <summary>Condición sobre <c>id_end</c> de la tabla de caché según el filtro de END
    ''' (familia UT/Rx, id_end, cod_end o códigos excluidos).</summary>
    Private Function SqlCondIdEndCacheEvoSoloEnds(f As FiltroInformesConsulta, aliasCache As String) As String
        Dim ac As String = aliasCache
        ' The filters are tried in this order: UT/Rx family, then IdEnd, then CodEnd, then the
        ' exclusion list. Only the first that applies is used.
        If EsFiltroFamiliaUtRx(f) Then
            Return $" AND {ac}.id_end IN (SELECT en.id_end FROM gstpr_wm_end en WHERE CONVERT(en.cod_end USING latin1) IN ('UT','Rx'))"
        End If
        If f IsNot Nothing AndAlso f.IdEnd > 0 Then
            ' IdEnd is an integer written with the invariant culture, so it can be placed directly
            ' in the SQL.
            Return $" AND {ac}.id_end = {f.IdEnd.ToString(CultureInfo.InvariantCulture)}"
        End If
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            Return $" AND {ac}.id_end IN (SELECT en.id_end FROM gstpr_wm_end en WHERE CONVERT(en.cod_end USING latin1) = {importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim())})"
        End If
        Dim listadoCod As String = ListaCodEndsExcluidosSql(f)
        If String.IsNullOrEmpty(listadoCod) Then
            ' Even with no END filter, cache rows with id_end of 0 or less are never counted.
            Return $" AND {ac}.id_end > 0"
        End If
        Return $" AND {ac}.id_end > 0 AND NOT EXISTS (SELECT 1 FROM gstpr_wm_end en_x WHERE en_x.id_end = {ac}.id_end AND CONVERT(en_x.cod_end USING latin1) IN ({listadoCod}))"
    End Function

    ''' <summary>Foto del backlog antes de FechaDesde calculada desde vivo: requeridos
    ''' marcados (creados) y ensayados antes de esa fecha.</summary>
    Private Function CargarSeedEvolucionVivo(f As FiltroInformesConsulta) As SeedEvolucionEnd
        Dim id = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condEnd = SqlCondFiltroEnd(f, "rq")
        Dim condTec = SqlCondTecnicaRxVivoUnion(f, "u")
        Dim exprEnsayo = SqlExprFechaEnsayoLiberacionRq()
        ' Una sola consulta con las dos cuentas.
        Dim dt = Ejecutar("
SELECT
  (SELECT COUNT(DISTINCT rq.id_end_requerido)
   FROM gstpr_wm_end_requeridos rq
   INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
   INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & id & "
   WHERE rq.f_eliminar IS NULL
     AND rq.f_crear IS NOT NULL AND YEAR(IFNULL(rq.f_crear, '1900-01-01')) > 1
     AND DATE(rq.f_crear) < @fecha_desde" & condEnd & condTec & "
  ) AS marcadas_antes,
  (SELECT COUNT(DISTINCT rq.id_end_requerido)
   FROM gstpr_wm_end_requeridos rq
   INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
   INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & id & "
   WHERE rq.f_eliminar IS NULL" & condEnd & condTec & "
     AND " & exprEnsayo & " IS NOT NULL
     AND " & exprEnsayo & " < @fecha_desde
  ) AS ensayadas_antes", f.FechaDesde, Nothing)
        Dim s As New SeedEvolucionEnd()
        ' With no rows the seed stays all zero and the series starts with no carry.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return s
        s.MarcadasAntes = LeerInt(dt.Rows(0), "marcadas_antes")
        s.EnsayadasAntes = LeerInt(dt.Rows(0), "ensayadas_antes")
        Return s
    End Function

    ''' <summary>Expresión en SQL (dentro del ámbito de <c>rq</c>) que devuelve la
    ''' fecha de ensayo/liberación del ENDr: la fecha más antigua del informe
    ''' (<c>car91</c>) asociado al requerido; si no la hay, cae a <c>v_b_ok</c>,
    ''' luego a <c>n_a</c> y por último a <c>f_crear</c> si el requerido está liberado.</summary>
    Private Function SqlExprFechaEnsayoLiberacionRq() As String
        Dim exprEnsayadaReal As String = LorneRel_ColaSubidaForm.SqlExprFechaInformeCar91("ri_f.id_end_informe")
        ' The earliest car91 report date wins. After that come v_b_ok, then n_a, then f_crear, but
        ' f_crear is used only when liberado = 1. The seed and the flows both use this expression,
        ' so "tested" means the same in both.
        Return "COALESCE((SELECT " & exprEnsayadaReal & " " &
               "FROM gstpr_wm_end_requeridos_r_i ri_f " &
               "WHERE ri_f.f_eliminar IS NULL AND ri_f.id_end_requerido = rq.id_end_requerido " &
               "AND ri_f.id_end_informe IS NOT NULL AND " & exprEnsayadaReal & " IS NOT NULL " &
               "ORDER BY " & exprEnsayadaReal & " ASC LIMIT 1), " &
               "CASE WHEN rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1 THEN DATE(rq.v_b_ok) END, " &
               "CASE WHEN rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1 THEN DATE(rq.n_a) END, " &
               "CASE WHEN IFNULL(rq.liberado, 0) = 1 AND rq.f_crear IS NOT NULL " &
               "AND YEAR(IFNULL(rq.f_crear, '1900-01-01')) > 1 THEN DATE(rq.f_crear) END)"
    End Function

    ''' <summary>Expresión en SQL (dentro del ámbito de <c>rq</c>) que devuelve la
    ''' fecha "remesa" del ENDr: la fecha de la característica 87 de la última remesa
    ''' de laboratorio que la tenga; si ninguna la tiene, DATE(f_crear) de la última
    ''' remesa de laboratorio.</summary>
    Private Function SqlExprFechaRemesaRq() As String
        ' Three text formats are accepted. An ISO prefix (later text such as a time is allowed),
        ' d/m/yyyy and d-m-yyyy. Text like 05/03 followed by a four-digit year reads as day 5,
        ' month 3. Any other text gives NULL.
        Const exprFecha87 As String = "(CASE WHEN TRIM(d87.valor) REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}' THEN STR_TO_DATE(TRIM(d87.valor), '%Y-%m-%d') WHEN TRIM(d87.valor) REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4}$' THEN STR_TO_DATE(TRIM(d87.valor), '%d/%m/%Y') WHEN TRIM(d87.valor) REGEXP '^[0-9]{1,2}-[0-9]{1,2}-[0-9]{4}$' THEN STR_TO_DATE(TRIM(d87.valor), '%d-%m-%Y') ELSE NULL END)"
        ' The first subquery prefers laboratory remesas with a parsable characteristic 87, newest
        ' link first. If none is parsable it returns NULL, and COALESCE falls back to f_crear of
        ' the newest laboratory remesa. With no laboratory remesa both parts are NULL.
        Return "COALESCE(" &
               "(SELECT " &
               exprFecha87 & " " &
               "FROM gstpr_wm_end_requeridos_r_i ri87 " &
               " INNER JOIN gstpr_wm_end_remesas rem87 ON rem87.id_end_remesa = ri87.id_end_remesa " &
               "  AND rem87.f_eliminar IS NULL AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem87") & " " &
               " LEFT JOIN gstpr_wm_datos_caracteristicas_end_remesa d87 ON d87.id_end_remesa = rem87.id_end_remesa " &
               "  AND d87.f_eliminar IS NULL AND d87.id_caracteristica = 87 " &
               "  AND NULLIF(TRIM(d87.valor), '') IS NOT NULL " &
               " WHERE ri87.f_eliminar IS NULL AND ri87.id_end_requerido = rq.id_end_requerido " &
               " AND ri87.id_end_remesa IS NOT NULL " &
               " ORDER BY CASE WHEN " & exprFecha87 & " IS NOT NULL THEN 0 ELSE 1 END, " &
               "ri87.id_end_requerido_r_i DESC LIMIT 1), " &
               "(SELECT DATE(rem_fc.f_crear) FROM gstpr_wm_end_requeridos_r_i ri_fc " &
               " INNER JOIN gstpr_wm_end_remesas rem_fc ON rem_fc.id_end_remesa = ri_fc.id_end_remesa " &
               "  AND rem_fc.f_eliminar IS NULL AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem_fc") & " " &
               " WHERE ri_fc.f_eliminar IS NULL AND ri_fc.id_end_requerido = rq.id_end_requerido " &
               " AND ri_fc.id_end_remesa IS NOT NULL " &
               " ORDER BY ri_fc.id_end_requerido_r_i DESC LIMIT 1))"
    End Function

    ''' <summary>Construye la serie de evolución por período a partir de los flujos
    ''' diarios y la foto inicial. Por cada período guarda, en unidades y en pulgadas:
    ''' producidas, marcadas, ensayadas e informadas sin fecha de ensayo; el arrastre
    ''' (pendientes al inicio del período), las pendientes (arrastre + marcadas - ensayadas,
    ''' nunca negativas), los acumulados de marcadas y ensayadas, y el saldo
    ''' (ensayadas - marcadas, en unidades).</summary>
    Private Function AgruparSerieEvolucion(raw As DataTable, seed As SeedEvolucionEnd,
                                           gran As GranularidadPeriodo, diaInicio As DayOfWeek,
                                           fechaDesde As DateTime, fechaHasta As DateTime) As DataTable
        Dim dt = CrearEsquemaSerieEvolucion()

        ' Mapa de períodos en orden cronológico de inicio, pre-llenado a 0 desde el
        ' primer hasta el último día del rango para no perder bloques sin actividad.
        ' Métricas por período: [0] producidas, [1] marcadas, [2] ensayadas,
        ' [3] remesa_sin (informadas sin fecha de ensayo). Las métricas en pulgadas
        ' viajan en un mapa paralelo con los mismos índices.
        Dim buckets = New SortedDictionary(Of DateTime, Integer())
        Dim bucketsPulg = New SortedDictionary(Of DateTime, Decimal())
        Dim ordenToClave As New Dictionary(Of DateTime, String)

        ' Pre-llenar calendario
        Dim d = fechaDesde.Date
        ' Each step jumps to the start of the next period, so every period the range touches gets
        ' exactly one bucket, even if the range starts mid-period. From the 15th of one month to
        ' the 3rd of the month after next gives three month buckets.
        While d <= fechaHasta.Date
            Dim clave As String = Nothing
            Dim orden As DateTime = Nothing
            ClavePeriodoEvolucion(d, gran, diaInicio, clave, orden)
            If Not buckets.ContainsKey(orden) Then
                buckets(orden) = New Integer(3) {}
                bucketsPulg(orden) = New Decimal(3) {}
                ordenToClave(orden) = clave
            End If
            If gran = GranularidadPeriodo.Mes Then
                d = New DateTime(d.Year, d.Month, 1).AddMonths(1)
            ElseIf gran = GranularidadPeriodo.Semana Then
                d = InicioSemana(d, diaInicio).AddDays(7)
            Else
                d = d.AddDays(1)
            End If
        End While

        If raw IsNot Nothing Then
            For Each r As DataRow In raw.Rows
                If Not r.IsNull("fe") Then
                    ' fe comes from DATE() in MySQL and is converted with the invariant culture.
                    ' Time is dropped so each day falls into exactly one bucket.
                    Dim fe As DateTime = Convert.ToDateTime(r("fe"), CultureInfo.InvariantCulture).Date
                    Dim clave As String = Nothing
                    Dim orden As DateTime = Nothing
                    ClavePeriodoEvolucion(fe, gran, diaInicio, clave, orden)
                    Dim b As Integer() = Nothing
                    Dim p As Decimal() = Nothing
                    ' A flow date outside the pre-filled calendar still gets its own bucket here,
                    ' so no data is lost.
                    If Not buckets.TryGetValue(orden, b) Then
                        b = New Integer(3) {}
                        p = New Decimal(3) {}
                        ordenToClave(orden) = clave
                        bucketsPulg(orden) = p
                    Else
                        p = bucketsPulg(orden)
                    End If
                    b(0) += LeerInt(r, "n_producidas")
                    b(1) += LeerInt(r, "n_marcadas")
                    b(2) += LeerInt(r, "n_ensayadas")
                    b(3) += LeerInt(r, "n_remesa_sin")
                    p(0) += LeerDec(r, "p_producidas")
                    p(1) += LeerDec(r, "p_marcadas")
                    p(2) += LeerDec(r, "p_ensayadas")
                    p(3) += LeerDec(r, "p_remesa_sin")
                    ' A new bucket is stored only at this point. For an existing bucket these
                    ' lines write back the same arrays.
                    buckets(orden) = b
                    bucketsPulg(orden) = p
                End If
            Next
        End If

        ' Foto inicial del backlog (antes de FechaDesde).
        Dim pendientes As Integer = Math.Max(0, seed.PendientesAntes)
        Dim marcadas As Integer = Math.Max(0, seed.MarcadasAntes)
        Dim ensayadas As Integer = Math.Max(0, seed.EnsayadasAntes)

        ' Foto inicial en pulgadas.
        Dim pendientesP As Decimal = Math.Max(0D, seed.PendientesAntesPulg)
        Dim marcadasP As Decimal = Math.Max(0D, seed.MarcadasAntesPulg)
        Dim ensayadasP As Decimal = Math.Max(0D, seed.EnsayadasAntesPulg)

        ' SortedDictionary yields periods in chronological order of their start, which the running
        ' carry and totals below rely on.
        For Each kv In buckets
            Dim nProd As Integer = kv.Value(0)
            Dim nMarc As Integer = kv.Value(1)
            Dim nEns As Integer = kv.Value(2)
            Dim nRemSin As Integer = kv.Value(3)
            ' Both maps are always filled together. The fallback only guards against a missing
            ' inch bucket.
            Dim pAct As Decimal() = If(bucketsPulg.ContainsKey(kv.Key), bucketsPulg(kv.Key), New Decimal(3) {})

            ' ── Unidades ───────────────────────────────────────────────────
            ' Arrastre: pendientes al inicio de este período.
            Dim nArr As Integer = pendientes
            ' Pending never goes below zero. With carry 5, marked 2 and tested 10 it becomes 0,
            ' not -3, and the next period starts from 0. After such a clamp, marked total minus
            ' tested total no longer equals pending.
            pendientes = Math.Max(0, pendientes + nMarc - nEns)
            marcadas += nMarc
            ensayadas += nEns

            ' ── Pulgadas, misma partición por período ──────────────────────
            Dim pArr As Decimal = pendientesP
            ' Inches are clamped separately from units, so pending inches can reach zero in a
            ' different period than pending units.
            pendientesP = Math.Max(0D, pendientesP + pAct(1) - pAct(2))
            marcadasP += pAct(1)
            ensayadasP += pAct(2)

            Dim row = dt.NewRow()
            row("periodo") = ordenToClave(kv.Key)
            row("periodo_orden") = kv.Key
            row("n_producidas") = nProd
            row("n_marcadas") = nMarc
            row("n_ensayadas") = nEns
            row("n_remesa_sin") = nRemSin
            row("n_arrastre") = nArr
            row("n_pendientes") = pendientes
            row("n_req_cumul") = marcadas
            row("n_ensayadas_cumul") = ensayadas
            ' Saldo uses only this period's flows, not the running totals. With 3 marked and 5
            ' tested it is 2. It is always in units, even in inch mode.
            row("saldo") = nEns - nMarc
            row("p_producidas") = pAct(0)
            row("p_marcadas") = pAct(1)
            row("p_ensayadas") = pAct(2)
            row("p_remesa_sin") = pAct(3)
            row("p_arrastre") = pArr
            row("p_pendientes") = pendientesP
            row("p_req_cumul") = marcadasP
            row("p_ensayadas_cumul") = ensayadasP
            dt.Rows.Add(row)
        Next
        Return dt
    End Function

    ''' <summary>Devuelve una copia de la serie de evolución en el eje de la métrica
    ''' pedida. Con <see cref="ModoMetricaBacklog.Pulgadas"/> reemplaza las columnas
    ''' en unidades por las de pulgadas redondeadas al entero más cercano.</summary>
    Public Function ProyectarSerieEvolucionModoMetrica(dt As DataTable,
                                                       modo As ModoMetricaBacklog) As DataTable
        ' A null input returns an empty table with the series schema instead of Nothing, so
        ' callers can bind it without a check.
        If dt Is Nothing Then Return CrearEsquemaSerieEvolucion()

        ' Works on a copy, so the caller's table keeps its unit values.
        Dim res = dt.Copy()

        If modo <> ModoMetricaBacklog.Pulgadas Then Return res

        ' Only the n_ columns are replaced and the p_ columns stay as they were. AwayFromZero
        ' turns 12.5 into 13, where banker's rounding would give 12. Columns missing from the
        ' input keep their unit values.
        For Each row As DataRow In res.Rows
            If res.Columns.Contains("p_producidas") Then
                row("n_producidas") = CInt(Math.Round(LeerDec(row, "p_producidas"), MidpointRounding.AwayFromZero))
            End If
            If res.Columns.Contains("p_marcadas") Then
                row("n_marcadas") = CInt(Math.Round(LeerDec(row, "p_marcadas"), MidpointRounding.AwayFromZero))
            End If
            If res.Columns.Contains("p_ensayadas") Then
                row("n_ensayadas") = CInt(Math.Round(LeerDec(row, "p_ensayadas"), MidpointRounding.AwayFromZero))
            End If
            If res.Columns.Contains("p_remesa_sin") Then
                row("n_remesa_sin") = CInt(Math.Round(LeerDec(row, "p_remesa_sin"), MidpointRounding.AwayFromZero))
            End If
            If res.Columns.Contains("p_pendientes") Then
                row("n_pendientes") = CInt(Math.Round(LeerDec(row, "p_pendientes"), MidpointRounding.AwayFromZero))
            End If
            If res.Columns.Contains("p_arrastre") Then
                row("n_arrastre") = CInt(Math.Round(LeerDec(row, "p_arrastre"), MidpointRounding.AwayFromZero))
            End If
            If res.Columns.Contains("p_req_cumul") Then
                row("n_req_cumul") = CInt(Math.Round(LeerDec(row, "p_req_cumul"), MidpointRounding.AwayFromZero))
            End If
            If res.Columns.Contains("p_ensayadas_cumul") Then
                row("n_ensayadas_cumul") = CInt(Math.Round(LeerDec(row, "p_ensayadas_cumul"), MidpointRounding.AwayFromZero))
            End If
        Next

        Return res
    End Function

    ''' <summary>Clave de agrupación (texto) y de ordenación (inicio del período) de un
    ''' día de evolución según <paramref name="gran"/>: mes (<c>yyyy-MM</c>),
    ''' semana (<c>yyyy-Snn</c>) o día (<c>dd/MM</c>).</summary>
    Private Sub ClavePeriodoEvolucion(fe As DateTime, gran As GranularidadPeriodo,
                                      diaInicio As DayOfWeek, ByRef clave As String, ByRef orden As DateTime)
        If gran = GranularidadPeriodo.Mes Then
            orden = New DateTime(fe.Year, fe.Month, 1)
            clave = orden.ToString("yyyy-MM", CultureInfo.InvariantCulture)
        ElseIf gran = GranularidadPeriodo.Semana Then
            ' The week key uses the year of the week's start day. A week that starts in December
            ' keeps that year even if the date being grouped is in January.
            orden = InicioSemana(fe, diaInicio)
            Dim num As Integer = ResumenProyectoConsultas.NumeroSemanaProyecto(fe, diaInicio)
            clave = String.Format(CultureInfo.InvariantCulture, "{0}-S{1:00}", orden.Year, num)
        Else
            ' The day key dd/MM has no year, so the same text can repeat across years. orden, not
            ' clave, keeps those days apart.
            orden = fe.Date
            clave = fe.ToString("dd/MM", CultureInfo.InvariantCulture)
        End If
    End Sub

    ''' <summary>
    ''' Serie de informes por fecha de informe (<c>car91</c>) en el rango [FechaDesde, FechaHasta]:
    ''' número de informes, uniones y requeridos distintos por día.
    ''' </summary>
    Public Function CargarSerieInformesPorDia(filtro As FiltroInformesConsulta) As DataTable
        Dim f = Validar(filtro)
        Dim id = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condEnd = SqlCondFiltroEnd(f, "rq")
        Dim exprInforme = LorneRel_ColaSubidaForm.SqlExprFechaInformeCar91("inf.id_end_informe")
        ' The counts are distinct per day. A requerido linked to two reports on the same day
        ' counts once in n_requeridos and twice in n_informes. Both the report and the isometric
        ' must belong to the asunto.
        Return Ejecutar("
SELECT
  x.fecha_informe,
  COUNT(DISTINCT x.id_end_informe) AS n_informes,
  COUNT(DISTINCT x.id_union) AS n_uniones,
  COUNT(DISTINCT x.id_end_requerido) AS n_requeridos
FROM (
  SELECT
    inf.id_end_informe,
    u.id_union,
    rq.id_end_requerido,
    " & exprInforme & " AS fecha_informe
  FROM gstpr_wm_end_informes inf
  INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_informe = inf.id_end_informe AND ri.f_eliminar IS NULL
  INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL
  INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & id & "
  WHERE inf.f_eliminar IS NULL AND inf.id_asunto = " & id & condEnd & "
) x
WHERE x.fecha_informe IS NOT NULL
  AND x.fecha_informe BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY x.fecha_informe
ORDER BY x.fecha_informe", f.FechaDesde, f.FechaHasta)
    End Function

End Module
