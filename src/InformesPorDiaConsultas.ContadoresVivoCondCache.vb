' Builds the live per-level and per-code counters for the project dashboard. Each loader first
' asks a cache-union helper and, when that returns Nothing, runs a live MySQL query scoped to the
' filter's id_asunto. The filter fragments (work-zone, technique, code) are plain strings that
' start with " AND " so they can be appended straight after a WHERE clause. The Aplicar* subs
' write the counts into the rows of dash.ResumenPorEnd and then recompute the pending and KPI
' figures; each sub reads values the other one writes, so the last one called decides the final
' pendientes. The module-level flags _cacheEvoTablasAusentes and _cacheUnionTablasAusentes, and
' the memo guarded by _cacheDisponibleLock, are shared by every call in the process.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module InformesPorDiaConsultas

    ' Flags de tablas ausentes para despacho por evolución: la primera llamada que detecte
    ' un error de tabla inexistente apaga el camino rápido del proceso y degrada limpiamente al vivo.

    ' Cache de disponibilidad del método por id_asunto: para el arranque frío evita intentar
    ' cargar el día actual desde una versión de backlog con cache_union aún sin poblar.

    ' ======================================================================
    '   PRODUCIDAS AGRUPADAS POR NIVEL  (módulo del resumen de proyecto)
    '
    '   Devuelve un DataTable con columnas `dimension` (etiqueta del nivel)
    '   y `n` (nº de uniones producidas, o suma de pulgadas si se piden
    '   pulgadas).
    ' ======================================================================
    Private Function CargarProducidasAgrupadasPorNivel(f As FiltroInformesConsulta, pulgadas As Boolean) As DataTable
        ' A non-Nothing table from the cache path is returned as is; only Nothing falls through to
        ' the live query below.
        Dim cacheDt = TryCargarProducidasAgrupadasDesdeCacheUnion(f, pulgadas)
        If cacheDt IsNot Nothing Then Return cacheDt

        ' The invariant culture keeps the id free of group separators, because the value is
        ' spliced directly into the SQL text.
        Dim idAsuntoInv = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        ' Either empty or an " AND EXISTS(...)" fragment that refers to the alias u, which the
        ' query below gives to the unions table.
        Dim condCt = SqlCondCampoTaller(f)
        Dim dimExpr As String
        ' Picks the label column for the level. COALESCE turns unmatched joins into one
        ' placeholder bucket per level, such as '(sin tramo)'.
        Select Case f.Nivel
            Case NivelJerarquia.Zona
                dimExpr = "COALESCE(CONVERT(ub.cod_ubicacion USING latin1), '(sin zona)')"
            Case NivelJerarquia.Circuito
                dimExpr = "COALESCE(CONVERT(ct.cod_circuito USING latin1), '(sin circuito)')"
            Case NivelJerarquia.Isometrico
                dimExpr = "COALESCE(CONVERT(i.cod_isometrico USING latin1), '(sin ISO)')"
            Case NivelJerarquia.Tramo
                dimExpr = "COALESCE(CONVERT(tr.cod_tramo USING latin1), '(sin tramo)')"
            ' For any other level the label is the unit code, then the location code, and only
            ' then '(sin área)'.
            Case Else  ' Area — área vía contrato_unidad → norravex_unidad
                dimExpr = "COALESCE(CONVERT(ru.cod_unidad USING latin1), CONVERT(ub.cod_ubicacion USING latin1), '(sin área)')"
        End Select

        ' In inches mode each union contributes its own largest diameter once. For example, a
        ' union whose rows carry 200 and 400 adds 400 to its bucket; otherwise each union adds 1.
        Dim aggExpr As String = If(pulgadas,
                                   "COALESCE(SUM(x.pulgadas), 0)",
                                   "COUNT(*)")

        ' Subconsulta por unión para fijar el diámetro máximo (criterio:
        ' pulgadas base de la unión = mayor diámetro dentro de la unión).
        Dim sql As String = $"
SELECT dimension, {aggExpr} AS n
FROM (
  SELECT {dimExpr} AS dimension,
         u.id_union,
         MAX(IFNULL(dia.diametro_centesimal, 0)) AS pulgadas
  FROM gstpr_wm_uniones u
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = {idAsuntoInv}
  INNER JOIN gstpr_wm_datos_produccion_union p
    ON p.id_union = u.id_union AND p.f_eliminar IS NULL
   AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1
  INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
    ON g.id_union = u.id_union AND g.f_eliminar IS NULL
  INNER JOIN gstpr_iso_tipo_union tu
    ON tu.id_tipo_union = g.tipo_union
   AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)
  LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro
  LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
  LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL
  LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
  LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
  WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0{condCt}
  GROUP BY dimension, u.id_union
) x
GROUP BY dimension"

        ' The inner query groups by dimension and union, so the extra rows from joins count a
        ' union only once. A union is counted only when it has a live production row with a weld
        ' date whose year is above 1, and a union type flagged for welds or for supports. The
        ' outer query then aggregates per label. All values are already inlined, so no parameters
        ' are passed.
        Return Ejecutar(sql, Nothing, Nothing)
    End Function

    ''' <summary>
    ''' Writes the same global produced figures into every row rather than per-row values. Negative
    ''' inputs are clamped to 0, and the sub does nothing when the table is Nothing or has no
    ''' total_uniones column.
    ''' </summary>
    Private Sub AplicarProducidasGlobalesEnCascada(dt As DataTable,
                                                   producidas As Integer,
                                                   Optional producidasPulg As Decimal = 0D)
        If dt Is Nothing OrElse Not dt.Columns.Contains("total_uniones") Then Return
        ' Called before the loop because the loop also writes total_uniones_pulg.
        AsegurarColumnasPulgadasCascada(dt)

        Dim prod As Integer = Math.Max(producidas, 0)
        Dim prodPulg As Decimal = Math.Max(producidasPulg, 0D)
        For Each row As DataRow In dt.Rows
            row("total_uniones") = prod
            row("total_uniones_pulg") = prodPulg
        Next
    End Sub

    ''' <summary>
    ''' Refreshes the queued-without-test count per code and in the KPIs. The guard skips missing
    ''' dashboards, missing KPIs and non-positive asuntos.
    ''' </summary>
    Private Sub AplicarRemesaSinEnsayoViva(dash As DashboardCascadaEnd, f As FiltroInformesConsulta)
        If dash Is Nothing OrElse dash.Kpis Is Nothing OrElse f Is Nothing OrElse f.IdAsunto <= 0 Then Return

        Dim remEnd = ContarRemesaSinEnsayoPorEnd(f)
        ' The map ignores case when matching codes. A code that repeats in the result overwrites
        ' its map entry, but both values are still added to total.
        Dim map As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim total As Integer = 0
        If remEnd IsNot Nothing Then
            For Each r As DataRow In remEnd.Rows
                Dim cod As String = TextoCelda(r, "cod_end")
                Dim nRem As Integer = LeerInt(r, "n_remesa_sin")
                If Not String.IsNullOrWhiteSpace(cod) Then
                    map(cod) = nRem
                    total += nRem
                End If
            Next
        End If

        ' When the summary has rows, the KPI total is rebuilt from those rows only, so live codes
        ' that have no summary row drop out. An empty summary keeps the full live total.
        If dash.ResumenPorEnd IsNot Nothing Then
            Dim totalRows As Integer = 0
            Dim filtrado As Boolean = False
            For Each r As DataRow In dash.ResumenPorEnd.Rows
                filtrado = True
                Dim codEnd As String = TextoCelda(r, "cod_end")
                ' Rows without cod_end are matched through their dimension label instead.
                If String.IsNullOrWhiteSpace(codEnd) Then
                    codEnd = TextoCelda(r, "dimension")
                End If

                Dim nRem As Integer = 0
                If Not String.IsNullOrWhiteSpace(codEnd) Then
                    ' Rows whose code is not in the map end up with 0.
                    nRem = ValorMapaCodEndInt(map, codEnd)
                End If

                r("remesa_sin_ensayo") = nRem
                Dim req As Integer = LeerInt(r, "requeridas")
                Dim ens As Integer = LeerInt(r, "ensayadas")
                ' Pending = required − tested − queued, floored at 0. For example, 10 − 6 − 3
                ' gives 1, and 10 − 6 − 5 gives 0 rather than −1.
                r("pendientes") = Math.Max(req - ens - nRem, 0)
                ' Recomputed after pendientes changes, because it uses the updated row values.
                RecalcularEndDeMasFila(r)
                totalRows += nRem
            Next
            If filtrado Then total = totalRows
        End If

        dash.Kpis.RemesaSinEnsayo = Math.Max(total, 0)
        ' Uses Kpis.Ensayadas as it stands, so the result depends on whether AplicarLiberadasViva
        ' has already run.
        dash.Kpis.Pendientes = Math.Max(dash.Kpis.Requeridas - dash.Kpis.Ensayadas - dash.Kpis.RemesaSinEnsayo, 0)
        dash.Kpis.EndDeMas = CalcularEndDeMas(dash.Kpis.Requeridas, dash.Kpis.Ensayadas,
                                              dash.Kpis.RemesaSinEnsayo, dash.Kpis.Pendientes)
    End Sub

    ''' <summary>
    ''' Same pattern as the queued update, but it fills two maps from one query and rewrites both
    ''' liberadas and ensayadas per row and in the KPIs.
    ''' </summary>
    Private Sub AplicarLiberadasViva(dash As DashboardCascadaEnd, f As FiltroInformesConsulta)
        If dash Is Nothing OrElse dash.Kpis Is Nothing OrElse f Is Nothing OrElse f.IdAsunto <= 0 Then Return

        Dim libEnd = ContarLiberadasEnsayadasPorEnd(f)
        Dim mapLib As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim mapEns As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim totalLib As Integer = 0
        Dim totalEns As Integer = 0

        ' Only rows with a non-blank code feed the maps and the totals. Both counts of a row are
        ' stored together, so the two maps always hold the same keys.
        If libEnd IsNot Nothing Then
            For Each r As DataRow In libEnd.Rows
                Dim cod As String = TextoCelda(r, "cod_end")
                If Not String.IsNullOrWhiteSpace(cod) Then
                    Dim nLib As Integer = LeerInt(r, "n_liberadas")
                    Dim nEns As Integer = LeerInt(r, "n_ensayadas")
                    mapLib(cod) = nLib
                    mapEns(cod) = nEns
                    totalLib += nLib
                    totalEns += nEns
                End If
            Next
        End If

        If dash.ResumenPorEnd IsNot Nothing Then
            Dim totalLibRows As Integer = 0
            Dim totalEnsRows As Integer = 0
            Dim filtrado As Boolean = False
            For Each r As DataRow In dash.ResumenPorEnd.Rows
                filtrado = True
                Dim codEnd As String = TextoCelda(r, "cod_end")
                If String.IsNullOrWhiteSpace(codEnd) Then
                    codEnd = TextoCelda(r, "dimension")
                End If
                Dim nLib As Integer = 0
                Dim nEns As Integer = 0
                If Not String.IsNullOrWhiteSpace(codEnd) Then
                    nLib = ValorMapaCodEndInt(mapLib, codEnd)
                    nEns = ValorMapaCodEndInt(mapEns, codEnd)
                End If
                r("liberadas") = nLib
                r("ensayadas") = nEns
                Dim req As Integer = LeerInt(r, "requeridas")
                Dim remSin As Integer = LeerInt(r, "remesa_sin_ensayo")
                ' Reads remesa_sin_ensayo from the row as it is now, so the queued count should
                ' already be written for this figure to use it.
                r("pendientes") = Math.Max(req - nEns - remSin, 0)
                RecalcularEndDeMasFila(r)
                totalLibRows += nLib
                totalEnsRows += nEns
            Next
            ' As with the queued count, a non-empty summary replaces the live totals with the sums
            ' over its rows.
            If filtrado Then
                totalLib = totalLibRows
                totalEns = totalEnsRows
            End If
        End If

        dash.Kpis.Liberadas = Math.Max(totalLib, 0)
        dash.Kpis.Ensayadas = Math.Max(totalEns, 0)
        ' Reuses Kpis.RemesaSinEnsayo, which is set by AplicarRemesaSinEnsayoViva.
        dash.Kpis.Pendientes = Math.Max(dash.Kpis.Requeridas - dash.Kpis.Ensayadas - dash.Kpis.RemesaSinEnsayo, 0)
        dash.Kpis.EndDeMas = CalcularEndDeMas(dash.Kpis.Requeridas, dash.Kpis.Ensayadas,
                                              dash.Kpis.RemesaSinEnsayo, dash.Kpis.Pendientes)
    End Sub

    ''' <summary>
    ''' Counts the distinct required records per code that match the queued-without-test expression,
    ''' with the largest count first. These unions must have f_anular IS NULL, unlike the produced
    ''' query, which accepts 0 as well.
    ''' </summary>
    Private Function ContarRemesaSinEnsayoPorEnd(f As FiltroInformesConsulta) As DataTable
        Dim cacheDt = TryContarFlagPorEndDesdeCacheUnion(f, "flg_remesa_sin", "n_remesa_sin")
        If cacheDt IsNot Nothing Then Return cacheDt

        Dim liv = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condEnd = SqlCondFiltroEnd(f, "rq")
        Dim condCt = SqlCondCampoTaller(f)
        Dim exprRemesaSin = SqlExprRemesaSinEnsayoRq()
        Return Ejecutar($"
SELECT CONVERT(en.cod_end USING latin1) AS cod_end,
       COUNT(DISTINCT rq.id_end_requerido) AS n_remesa_sin
FROM gstpr_wm_end_requeridos rq
INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = {liv}
WHERE rq.f_eliminar IS NULL{condEnd}{condCt}
  AND {exprRemesaSin}
GROUP BY en.cod_end
ORDER BY n_remesa_sin DESC", Nothing, Nothing)
    End Function

    ''' <summary>
    ''' A CASE with no ELSE yields NULL, which COUNT ignores. Each column therefore counts only the
    ''' distinct required ids that match its own expression, in a single pass over the rows.
    ''' </summary>
    Private Function ContarLiberadasEnsayadasPorEnd(f As FiltroInformesConsulta) As DataTable
        Dim cacheDt = TryContarLiberadasEnsayadasDesdeCacheUnion(f)
        If cacheDt IsNot Nothing Then Return cacheDt

        Dim liv = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condEnd = SqlCondFiltroEnd(f, "rq")
        Dim condCt = SqlCondCampoTaller(f)
        Dim exprConInformeLiberada = SqlExprConInformeLiberadaRq()
        Dim exprConInformeOLiberada = SqlExprConInformeOLiberadoRq()
        Return Ejecutar($"
SELECT CONVERT(en.cod_end USING latin1) AS cod_end,
       COUNT(DISTINCT CASE WHEN {exprConInformeLiberada} THEN rq.id_end_requerido END) AS n_liberadas,
       COUNT(DISTINCT CASE WHEN {exprConInformeOLiberada} THEN rq.id_end_requerido END) AS n_ensayadas
FROM gstpr_wm_end_requeridos rq
INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = {liv}
WHERE rq.f_eliminar IS NULL{condEnd}{condCt}
GROUP BY en.cod_end
ORDER BY n_liberadas DESC", Nothing, Nothing)
    End Function

    ' Devuelve el fragmento AND que filtra las uniones por la zona de trabajo
    ' asociada al campo_taller ('C' o 'T') del filtro activo.
    Private Function SqlCondCampoTaller(f As FiltroInformesConsulta) As String
        ' No asunto, or a value other than C/T, means no work-zone restriction at all.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return ""
        If Not String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then Return ""

        Dim zp = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(f.IdAsunto)
        ' C selects the project's first zone code and T the second one.
        Dim codZona = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase),
                         zp.CodZona1, zp.CodZona2)
        ' If(codZona, "") guards against Nothing before Trim. A blank code again disables the
        ' filter.
        codZona = If(codZona, "").Trim()
        If String.IsNullOrWhiteSpace(codZona) Then Return ""

        Dim condGrupoTu As String = ""
        Dim idGrupoTu = ResumenProyectoConsultas.ObtenerIdGrupoTu(f.IdAsunto)
        ' The location group condition is added only for a positive group id.
        If idGrupoTu.HasValue AndAlso idGrupoTu.Value > 0 Then
            condGrupoTu = " AND ub_ct.id_grupo_tu = " & idGrupoTu.Value.ToString(CultureInfo.InvariantCulture)
        End If

        ' The subquery is correlated on u.id_union, so it only works inside queries that alias the
        ' unions table as u. The column is trimmed and uppercased in SQL and the literal is
        ' uppercased, so the comparison ignores case and surrounding spaces.
        Return " AND EXISTS (SELECT 1 FROM gstpr_wm_datos_caracteristicas_union_generales g_ct " &
               "INNER JOIN gstpr_wm_ubicacion ub_ct ON ub_ct.id_ubicacion = g_ct.zona_trabajo " &
               "WHERE g_ct.id_union = u.id_union AND g_ct.f_eliminar IS NULL" & condGrupoTu &
               " AND UPPER(TRIM(CONVERT(ub_ct.cod_ubicacion USING latin1))) = UPPER(" &
               importacion_datos_cliente.SqlLiteralLatin1(codZona) & "))"
    End Function

    ''' <summary>
    ''' Convenience overload for callers that don't need to know whether the cache answered.
    ''' </summary>
    Private Function CargarFlujosEvolucionPorDia(f As FiltroInformesConsulta) As DataTable
        Dim usoCache As Boolean = False
        Return CargarFlujosEvolucionPorDia(f, usoCache)
    End Function

    ' Devuelve el flujo generador/revisor por día para el rango del filtro:
    ' intenta primero la caché en BD y, si no hay datos o las tablas no existen,
    ' deriva a CargarFlujosEvolucionPorDiaVivo como ruta de respaldo.
    '
    ' El parámetro `usoCache` se rellena con True cuando el resultado provino
    ' de la caché.
    Private Function CargarFlujosEvolucionPorDia(f As FiltroInformesConsulta, ByRef usoCache As Boolean) As DataTable
        ' Reset first, so every fallback path reports False.
        usoCache = False
        Try
            ' Once the flag is set, the cache is never tried again in this process.
            If Not _cacheEvoTablasAusentes Then
                Dim cacheDt = TryCargarFlujosEvolucionDesdeCacheBd(f)
                If cacheDt IsNot Nothing Then
                    usoCache = True
                    Return cacheDt
                End If
            End If
        Catch
            ' Any exception from the cache attempt sets the flag, not only a missing-table error,
            ' and the call then falls back to the live query.
            _cacheEvoTablasAusentes = True
            usoCache = False
        End Try

        Return CargarFlujosEvolucionPorDiaVivo(f)
    End Function

    ' Comprueba de forma barata si existe fila en DodoM_cache_backlog_evo_dia_meta
    ' con n_filas > 0 para el asunto y el campo_taller.
    Private Function CacheEvoDiaDisponible(idAsunto As Integer, campoTaller As String) As Boolean
        ' The missing-table flag short-circuits to False without touching the database.
        If idAsunto <= 0 OrElse _cacheEvoTablasAusentes Then Return False

        ' Any value other than C/T becomes "", which is the key of the unfiltered meta row.
        Dim ct = If(campoTaller, "").Trim().ToUpperInvariant()
        If ct <> "C" AndAlso ct <> "T" Then ct = ""

        Dim sql = "SELECT n_filas FROM DodoM_cache_backlog_evo_dia_meta " &
                  "WHERE id_asunto = @a AND campo_taller = @ct LIMIT 1"
        Dim err As String = Nothing
        Dim dt = EjecutarConParamsSilent(sql,
                                         Sub(cmd)
                                             cmd.Parameters.Add("@a", MySqlDbType.Int32).Value = idAsunto
                                             cmd.Parameters.Add("@ct", MySqlDbType.String).Value = ct
                                         End Sub, err)
        ' Only a missing-table error sets the process-wide flag. Other failures end in the Nothing
        ' or empty check below and just return False.
        If EsErrorTablaCacheAusente(err) Then
            _cacheEvoTablasAusentes = True
            Return False
        End If
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False
        ' Only a meta row with a positive n_filas counts as available.
        Return LeerInt(dt.Rows(0), "n_filas") > 0
    End Function

    ' Comprueba que el asunto tenga cache_union calculada. Una versión antigua
    ' de backlog puede tener día actual aún sin DodoM_cache_backlog_union; servirlo
    ' solo con evolución produce stats vacías porque los KPIs parten de union.
    Private Function CacheUnionDisponible(idAsunto As Integer) As Boolean
        ' The memo below remembers a single asunto. Asking about another one re-queries and
        ' replaces it.
        If idAsunto <= 0 OrElse _cacheUnionTablasAusentes Then Return False

        ' The lock covers only the memo read and write, not the query. Two threads can both query,
        ' and the last write wins.
        SyncLock _cacheDisponibleLock
            If _cacheUnionDispMemo = idAsunto Then
                Return _cacheUnionDispValor
            End If
        End SyncLock

        Dim sql = "SELECT n_filas FROM DodoM_cache_backlog_union_meta " &
                  "WHERE id_asunto = @a LIMIT 1"
        Dim err As String = Nothing
        Dim dt = EjecutarConParamsSilent(sql,
                                         Sub(cmd)
                                             cmd.Parameters.Add("@a", MySqlDbType.Int32).Value = idAsunto
                                         End Sub, err)
        ' A missing table is memoized as False and also sets the flag, so later calls return at
        ' the first guard.
        If EsErrorTablaCacheAusente(err) Then
            _cacheUnionTablasAusentes = True
            SyncLock _cacheDisponibleLock
                _cacheUnionDispMemo = idAsunto
                _cacheUnionDispValor = False
            End SyncLock
            Return False
        End If
        ' The result is True only for an existing row with n_filas > 0. It is not cleared here, so
        ' it stays until a different asunto is queried.
        Dim result As Boolean = dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso
                                LeerInt(dt.Rows(0), "n_filas") > 0
        SyncLock _cacheDisponibleLock
            _cacheUnionDispMemo = idAsunto
            _cacheUnionDispValor = result
        End SyncLock
        Return result
    End Function

    ' Detecta el error que devuelve MySQL cuando aún no existe la tabla
    ' DodoM_cache_backlog_*. Se usa para que el primer error "tabla ausente"
    ' apague el camino rápido sin que el resto del SQL truene.
    Private Function EsErrorTablaCacheAusente(err As String) As Boolean
        ' Matching is on lowercase substrings in English and Spanish, plus any message that names
        ' the cache table prefix, so such errors are also treated as a missing table.
        If String.IsNullOrWhiteSpace(err) Then Return False
        Dim e = err.ToLowerInvariant()
        Return e.Contains("doesn't exist") OrElse
               e.Contains("does not exist") OrElse
               e.Contains("no existe") OrElse
               e.Contains("unknown table") OrElse
               e.Contains("dodom_cache_backlog")
    End Function

    ' Normaliza el filtro campo_taller a la convención del cache: "C" o "T".
    ' Sin filtro devuelve "" (sin discriminar).
    Private Function NormalizarCampoTallerCache(campoTaller As String) As String
        ' Trims and uppercases, so " c " becomes "C"; Nothing and any other value become "".
        Dim v = If(campoTaller, "").Trim().ToUpperInvariant()
        If v <> "C" AndAlso v <> "T" Then Return ""
        Return v
    End Function

    ''' <summary>
    ''' The empty case adds no condition, so the query covers rows of every campo_taller value.
    ''' </summary>
    Private Function SqlCondCampoTallerCache(aliasC As String, campoTaller As String) As String
        Dim ct = NormalizarCampoTallerCache(campoTaller)
        If ct = "" Then Return ""
        Return " AND " & aliasC & ".campo_taller = " & importacion_datos_cliente.SqlLiteralLatin1(ct)
    End Function

    ' Normaliza el filtro técnica RX a la convención usada por DodoM_wm_union_tecnica_rx.
    Public Function NormalizarFiltroTecnicaRx(valor As String) As String
        ' Blank or Nothing returns "" before PorcentajeEndTecnicaRx.NormalizarTecnica is called.
        Dim v = If(valor, "").Trim()
        If v.Length = 0 Then Return ""
        Return PorcentajeEndTecnicaRx.NormalizarTecnica(v)
    End Function

    ''' <summary>
    ''' PAUT requires an exact PAUT value. Any other non-empty technique matches rows whose
    ''' tecnica_rx is 'Rx', and also NULL or blank rows, which IFNULL/NULLIF map to 'Rx'.
    ''' </summary>
    Private Function SqlCondTecnicaRxCache(f As FiltroInformesConsulta, aliasC As String) As String
        Dim tecnica = NormalizarFiltroTecnicaRx(If(f Is Nothing, Nothing, f.TecnicaRx))
        If tecnica.Length = 0 Then Return ""

        Dim alias0 = aliasC
        If tecnica = "PAUT" Then
            Return " AND CONVERT(" & alias0 & ".tecnica_rx USING latin1) = CONVERT(" & importacion_datos_cliente.SqlLiteralLatin1("PAUT") & " USING latin1)"
        End If

        Return " AND IFNULL(NULLIF(TRIM(CONVERT(" & alias0 & ".tecnica_rx USING latin1)), ''), " &
               importacion_datos_cliente.SqlLiteralLatin1("Rx") & ") = " & importacion_datos_cliente.SqlLiteralLatin1("Rx")
    End Function

    ''' <summary>
    ''' In the live path PAUT needs an effective PAUT row for the union. Any other technique
    ''' excludes unions that have one, so unions with no row at all count as non-PAUT.
    ''' </summary>
    Private Function SqlCondTecnicaRxVivoUnion(f As FiltroInformesConsulta, aliasU As String) As String
        Dim tecnica = NormalizarFiltroTecnicaRx(If(f Is Nothing, Nothing, f.TecnicaRx))
        If tecnica.Length = 0 Then Return ""

        Dim a = aliasU
        If tecnica = "PAUT" Then
            Return " AND EXISTS (SELECT 1 FROM DodoM_wm_union_tecnica_rx tec_f " &
                   "WHERE tec_f.id_union = " & a & ".id_union " &
                   "AND CONVERT(tec_f.tecnica_efectiva USING latin1) = CONVERT(" & importacion_datos_cliente.SqlLiteralLatin1("PAUT") & " USING latin1))"
        End If

        Return " AND NOT EXISTS (SELECT 1 FROM DodoM_wm_union_tecnica_rx tec_f " &
               "WHERE tec_f.id_union = " & a & ".id_union " &
               "AND CONVERT(tec_f.tecnica_efectiva USING latin1) = CONVERT(" & importacion_datos_cliente.SqlLiteralLatin1("PAUT") & " USING latin1))"
    End Function

    ''' <summary>
    ''' Joins the two cache fragments; each one is empty when its filter is not set.
    ''' </summary>
    Private Function SqlCondCtYTecnicaCache(f As FiltroInformesConsulta, aliasC As String) As String
        Return SqlCondCampoTallerCache(aliasC, If(f Is Nothing, "", f.CampoTaller)) &
               SqlCondTecnicaRxCache(f, aliasC)
    End Function

    ' Para caches con grano por unión: acepta id_end exacto o agrupado por cod_end.
    Private Function SqlCondCodEndCacheUnion(f As FiltroInformesConsulta, aliasC As String) As String
        ' Precedence is the UT/Rx family first, then the exact IdEnd, then CodEnd, and only then
        ' the exclusion list. Only the first matching case applies.
        If f Is Nothing Then Return ""
        Dim a = aliasC
        If EsFiltroFamiliaUtRx(f) Then
            Return " AND " & a & ".id_end IN (SELECT en.id_end FROM gstpr_wm_end en " &
                   "WHERE CONVERT(en.cod_end USING latin1) IN ('UT','Rx'))"
        End If
        If f.IdEnd > 0 Then
            Return " AND " & a & ".id_end = " & f.IdEnd.ToString(CultureInfo.InvariantCulture)
        ElseIf Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            Return " AND " & a & ".id_end IN (SELECT en.id_end FROM gstpr_wm_end en " &
                   "WHERE CONVERT(en.cod_end USING latin1) = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim()) & ")"
        End If
        ' An empty exclusion list leaves the codes unfiltered.
        Dim inList = ListaCodEndsExcluidosSql(f)
        If String.IsNullOrEmpty(inList) Then Return ""
        Return " AND NOT EXISTS (SELECT 1 FROM gstpr_wm_end en_x " &
               "WHERE en_x.id_end = " & a & ".id_end " &
               "AND CONVERT(en_x.cod_end USING latin1) IN (" & inList & "))"
    End Function

    ''' <summary>
    ''' NULL ids group under 0, giving one placeholder bucket. The label goes through MAX because it
    ''' is evaluated in the grouped query, and COALESCE supplies the same placeholder texts as the
    ''' live query.
    ''' </summary>
    Private Sub ResolverExprsDimCacheUnion(nivel As NivelJerarquia, ByRef grpIdExpr As String, ByRef dimLabelExpr As String)
        Select Case nivel
            Case NivelJerarquia.Zona
                grpIdExpr = "IFNULL(c.id_ubicacion, 0)"
                dimLabelExpr = "COALESCE(MAX(CONVERT(c.cod_ubicacion USING latin1)), '(sin zona)')"
            Case NivelJerarquia.Circuito
                grpIdExpr = "IFNULL(c.id_circuito, 0)"
                dimLabelExpr = "COALESCE(MAX(CONVERT(c.cod_circuito USING latin1)), '(sin circuito)')"
            Case NivelJerarquia.Isometrico
                grpIdExpr = "IFNULL(c.id_isometrico, 0)"
                dimLabelExpr = "COALESCE(MAX(CONVERT(c.cod_isometrico USING latin1)), '(sin ISO)')"
            Case NivelJerarquia.Tramo
                grpIdExpr = "IFNULL(c.id_tramo, 0)"
                dimLabelExpr = "COALESCE(MAX(CONVERT(c.cod_tramo USING latin1)), '(sin tramo)')"
            Case Else ' Area
                grpIdExpr = "IFNULL(c.id_contrato_unidad, 0)"
                dimLabelExpr = "COALESCE(MAX(CONVERT(c.cod_area USING latin1)), '(sin área)')"
        End Select
    End Sub

End Module
