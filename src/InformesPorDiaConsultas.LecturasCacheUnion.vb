Imports MySqlConnector
Imports System.Globalization

Partial Public Module InformesPorDiaConsultas

#Region "Resumen en cascada desde DodoM_cache_backlog_union"
    Private Function TryCargarResumenCascadaDesdeCacheUnion(f As FiltroInformesConsulta, ByRef producidas As Integer,
                                                             ByRef producidasPulg As Decimal) As DataTable
        ' Outputs are zeroed first so every early return leaves them at 0.
        producidas = 0 : producidasPulg = 0
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return Nothing
        If Not CacheUnionDisponible(f.IdAsunto) Then Return Nothing

        Dim condCtYTec As String = SqlCondCtYTecnicaCache(f, "c")
        Dim condCodEnd As String = ""
        ' The END code condition is added only when the filter narrows the set: Visual or RxAtt
        ' excluded, or a specific END code or id given. With everything included, no END rows are
        ' filtered out.
        If Not f.IncluirVisual OrElse Not f.IncluirRxAtt OrElse
           Not String.IsNullOrWhiteSpace(f.CodEnd) OrElse f.IdEnd > 0 Then
            condCodEnd = SqlCondCodEndCacheUnion(f, "c")
        End If
        Dim condCupoReq As String = SqlExprCupoReqCache("c")
        Dim condPend As String = SqlExprPendienteCupoCache("c")
        Dim condLib As String = SqlExprLiberadaCupoCache("c")

        ' Produced joints are the id_end = 0 rows; END rows carry id_end > 0.
        Dim qProd As String = "
SELECT COUNT(DISTINCT c.id_union) AS n_producidas,
       COALESCE(SUM(c.pulgadas), 0) AS p_producidas
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end = 0 AND c.es_producida = 1" & condCtYTec

        Dim wProd As String = Nothing
        ' The silent variant reports failures through wProd rather than throwing. Any error
        ' aborts; a missing cache table also marks the cache tables as absent.
        Dim dtProd = EjecutarConParamsSilent(qProd,
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                AplicarParamsCtYTecnicaCache(cmd, f)
            End Sub, wProd)
        If EsErrorTablaCacheAusente(wProd) Then
            _cacheUnionTablasAusentes = True
            Return Nothing
        End If
        If Not String.IsNullOrEmpty(wProd) Then Return Nothing

        If dtProd IsNot Nothing AndAlso dtProd.Rows.Count > 0 Then
            producidas = LeerInt(dtProd.Rows(0), "n_producidas")
            producidasPulg = LeerDec(dtProd.Rows(0), "p_producidas")
        End If

        ' Counts use DISTINCT id_end_requerido, so a required END spread over several cache rows
        ' counts once. The inch sums add every matching row. Rows come out ordered by requeridas,
        ' which sets the cascade row order.
        Dim qEnds As String = "
SELECT c.id_end,
       MAX(CONVERT(c.cod_end USING latin1)) AS cod_end,
       COUNT(DISTINCT c.id_union) AS ambito_uniones,
       COUNT(DISTINCT CASE WHEN " & condCupoReq & " THEN c.id_end_requerido END) AS requeridas,
       COUNT(DISTINCT CASE WHEN c.flg_ensayada = 1 THEN c.id_end_requerido END) AS ensayadas,
       COUNT(DISTINCT CASE WHEN c.flg_remesa_sin = 1 THEN c.id_end_requerido END) AS remesa_sin_ensayo,
       COUNT(DISTINCT CASE WHEN " & condPend & " THEN c.id_end_requerido END) AS pendientes,
       COUNT(DISTINCT CASE WHEN " & condLib & " THEN c.id_end_requerido END) AS liberadas,
       COALESCE(SUM(CASE WHEN " & condCupoReq & " THEN c.pulgadas ELSE 0 END), 0) AS pulg_req,
       COALESCE(SUM(CASE WHEN c.flg_ensayada = 1 THEN c.pulgadas ELSE 0 END), 0) AS pulg_ensayadas,
       COALESCE(SUM(CASE WHEN c.flg_remesa_sin = 1 THEN c.pulgadas ELSE 0 END), 0) AS pulg_remesa_sin,
       COALESCE(SUM(CASE WHEN " & condPend & " THEN c.pulgadas ELSE 0 END), 0) AS pulg_pendientes,
       COALESCE(SUM(CASE WHEN " & condLib & " THEN c.pulgadas ELSE 0 END), 0) AS pulg_liberadas
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end > 0 AND c.es_producida = 1" & condCtYTec & condCodEnd & "
GROUP BY c.id_end
ORDER BY requeridas DESC"


        Dim wEnds As String = Nothing
        Dim dtEnds = EjecutarConParamsSilent(qEnds,
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                AplicarParamsCtYTecnicaCache(cmd, f)
                AplicarParamsCodEndCacheUnion(cmd, f)
            End Sub, wEnds)
        ' Returning Nothing here can still leave producidas and producidasPulg filled from the
        ' first query, so callers must not treat those outputs as valid on their own.
        If EsErrorTablaCacheAusente(wEnds) OrElse dtEnds Is Nothing Then
            If EsErrorTablaCacheAusente(wEnds) Then _cacheUnionTablasAusentes = True
            Return Nothing
        End If

        Try
            Dim dtCasc = CrearEsquemaCascada()
            For Each rEnd As DataRow In dtEnds.Rows
                Dim codEnd As String = TextoCelda(rEnd, "cod_end")
                Dim ambito As Integer = LeerInt(rEnd, "ambito_uniones")
                Dim req As Integer = LeerInt(rEnd, "requeridas")
                Dim ens As Integer = LeerInt(rEnd, "ensayadas")
                Dim remSin As Integer = LeerInt(rEnd, "remesa_sin_ensayo")
                Dim pend As Integer = LeerInt(rEnd, "pendientes")
                Dim [lib] As Integer = LeerInt(rEnd, "liberadas")
                AgregarFilaCascada(dtCasc, codEnd, codEnd, ambito, req, ens, remSin, pend, [lib])
                ' The last row is taken as the one AgregarFilaCascada just added, so that call
                ' must append exactly one row at the end.
                Dim rC = dtCasc.Rows(dtCasc.Rows.Count - 1)
                Dim pReq As Decimal = LeerDec(rEnd, "pulg_req")
                Dim pEns As Decimal = LeerDec(rEnd, "pulg_ensayadas")
                Dim pRem As Decimal = LeerDec(rEnd, "pulg_remesa_sin")
                Dim pPend As Decimal = LeerDec(rEnd, "pulg_pendientes")
                Dim pLib As Decimal = LeerDec(rEnd, "pulg_liberadas")
                ' total_uniones_pulg = requeridas_pulg
                rC("total_uniones_pulg") = pReq
                rC("requeridas_pulg") = pReq
                rC("ensayadas_pulg") = pEns
                rC("remesa_sin_ensayo_pulg") = pRem
                rC("liberadas_pulg") = pLib
                rC("pendientes_pulg") = pPend
                rC("end_de_mas_pulg") = CalcularEndDeMasDec(pReq, pEns, pRem, pPend)
            Next
            Return dtCasc
        Catch
            Return Nothing
        End Try
    End Function

    ' Condición SQL (sobre el alias de la tabla cacheada) que cuenta la nomenclatura a
    ' efectos de consumo del cupo (flg_cupo_req = 1).
    Private Function SqlExprCupoReqCache(Optional aliasCache As String = "c") As String
        ' A blank alias falls back to "c". The alias is concatenated into SQL, so it must be a
        ' plain identifier.
        Dim pref As String = If(String.IsNullOrWhiteSpace(aliasCache), "c", aliasCache.Trim())
        Return "IFNULL(" & pref & ".flg_cupo_req, 0) = 1"
    End Function

    ' Condición SQL (sobre el alias de la tabla cacheada) que cuenta las ENDs con cupo
    ' requerido pendientes de ensayar: cupo requerido (flg_cupo_req = 1), no vinculada a
    ' un informe (flg_informe_vinc = 0), sin ensayo sin informe asociado
    ' (flg_ok_sin_inf = 0) y sin remesa posterior asociada (flg_tiene_remesa = 0).
    Private Function SqlExprPendienteCupoCache(Optional aliasCache As String = "c") As String
        Dim pref As String = If(String.IsNullOrWhiteSpace(aliasCache), "c", aliasCache.Trim())
        ' IFNULL turns NULL flags into 0. A row with flg_cupo_req = 1 and the other three flags
        ' NULL therefore counts as pending.
        Return "IFNULL(" & pref & ".flg_cupo_req, 0) = 1 AND IFNULL(" & pref & ".flg_informe_vinc, 0) = 0 AND IFNULL(" & pref & ".flg_ok_sin_inf, 0) = 0 AND IFNULL(" & pref & ".flg_tiene_remesa, 0) = 0"
    End Function

    ' Condición SQL (sobre el alias de la tabla cacheada) que cuenta las ENDs con cupo
    ' liberado, esto es, la nomenclatura a efectos de consumo del cupo (flg_cupo_req = 1)
    ' cuya unión ha sido liberada (flg_liberada = 1).
    Private Function SqlExprLiberadaCupoCache(Optional aliasCache As String = "c") As String
        Dim pref As String = If(String.IsNullOrWhiteSpace(aliasCache), "c", aliasCache.Trim())
        Return "IFNULL(" & pref & ".flg_cupo_req, 0) = 1 AND IFNULL(" & pref & ".flg_liberada, 0) = 1"
    End Function

    ' Condición SQL (sobre el alias de la tabla cacheada) que determina si una END tiene
    ' su ensayo hecho: el ensayo es de esta unión (id_union_ensayo = id_union) o se ha
    ' vinculado a un informe (flg_informe_vinc = 1).
    Private Function SqlExprEnsayoHechoCache(Optional aliasCache As String = "c") As String
        Dim pref As String = If(String.IsNullOrWhiteSpace(aliasCache), "c", aliasCache.Trim())
        ' This is a different test from the precomputed flg_ensayada used by the cascade queries.
        ' A NULL id_union_ensayo fails the first branch, so only the informe link can make such a
        ' row count.
        Return "((" & pref & ".id_union_ensayo IS NOT NULL AND " & pref & ".id_union = " & pref & ".id_union_ensayo) OR IFNULL(" & pref & ".flg_informe_vinc, 0) = 1)"
    End Function
#End Region

#Region "Contadores agregados y jerarquía con cupo/ensayos leídos de DodoM_cache_backlog_union"
    ' Cuenta de uniones producidas (id_end = 0) del cache con las condiciones de
    ' producida + CT/técnica.
    ' Devuelve True si el cache responde.
    Private Function TryContarProducidasDesdeCacheUnion(f As FiltroInformesConsulta, ByRef n As Integer) As Boolean
        n = 0
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return False
        If Not CacheUnionDisponible(f.IdAsunto) Then Return False

        Dim condCtYTec As String = SqlCondCtYTecnicaCache(f, "c")
        Dim q As String = "
SELECT COUNT(DISTINCT c.id_union) AS n
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end = 0 AND c.es_producida = 1" & condCtYTec

        ' Any exception becomes False here, and unlike the silent queries, a missing table does
        ' not set _cacheUnionTablasAusentes.
        Try
            Dim dt = EjecutarConParams(q,
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                    AplicarParamsCtYTecnicaCache(cmd, f)
                End Sub)
            ' No row at all is reported as failure, distinct from a successful count of 0.
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False
            n = LeerInt(dt.Rows(0), "n") : Return True
        Catch
            Return False
        End Try
    End Function

    ' Suma en pulgadas de las uniones producidas (id_end = 0) del cache con las
    ' condiciones de producida + CT/técnica.
    ' Devuelve True si el cache responde.
    Private Function TrySumarPulgadasProducidasDesdeCacheUnion(f As FiltroInformesConsulta, ByRef p As Decimal) As Boolean
        p = 0
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return False
        If Not CacheUnionDisponible(f.IdAsunto) Then Return False

        Dim condCtYTec As String = SqlCondCtYTecnicaCache(f, "c")
        Dim q As String = "
SELECT COALESCE(SUM(c.pulgadas), 0) AS n
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end = 0 AND c.es_producida = 1" & condCtYTec

        Try
            Dim dt = EjecutarConParams(q,
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                    AplicarParamsCtYTecnicaCache(cmd, f)
                End Sub)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False
            p = LeerDec(dt.Rows(0), "n") : Return True
        Catch
            Return False
        End Try
    End Function

    ' Conteo de ends requeridas distintas por end (id_end > 0) con flag = 1.
    ' Lee de DodoM_cache_backlog_union usando una columna flag precalculada.
    Private Function TryContarFlagPorEndDesdeCacheUnion(f As FiltroInformesConsulta,
                                                         colFlag As String,
                                                         colOut As String) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return Nothing
        If Not CacheUnionDisponible(f.IdAsunto) Then Return Nothing

        Dim condCtYTec As String = SqlCondCtYTecnicaCache(f, "c")
        ' Unlike the cascade queries, this one applies the END code condition unconditionally.
        Dim condCodEnd As String = SqlCondCodEndCacheUnion(f, "c")

        ' colFlag and colOut are pasted into the SQL as identifiers, so callers must pass fixed
        ' column names. Only rows whose flag equals 1 count; NULL flags drop out.
        Dim q As String = "
SELECT c.id_end,
       MAX(CONVERT(c.cod_end USING latin1)) AS cod_end,
       COUNT(DISTINCT c.id_end_requerido) AS " & colOut & "
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end > 0 AND c.es_producida = 1
  AND c." & colFlag & " = 1" & condCtYTec & condCodEnd & "
GROUP BY c.id_end
ORDER BY " & colOut & " DESC"

        Try
            Return EjecutarConParams(q,
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                    AplicarParamsCtYTecnicaCache(cmd, f)
                    AplicarParamsCodEndCacheUnion(cmd, f)
                End Sub)
        Catch
            Return Nothing
        End Try
    End Function

    ' Liberadas y ensayadas por end leyendo de DodoM_cache_backlog_union:
    '   - liberada = flg_liberada = 1
    '   - ensayada = ensayo hecho (ver SqlExprEnsayoHechoCache)
    ' Devuelve Nothing si el cache no responde.
    Private Function TryContarLiberadasEnsayadasDesdeCacheUnion(f As FiltroInformesConsulta) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return Nothing
        If Not CacheUnionDisponible(f.IdAsunto) Then Return Nothing

        Dim condCtYTec As String = SqlCondCtYTecnicaCache(f, "c")
        Dim condCodEnd As String = SqlCondCodEndCacheUnion(f, "c")

        Dim condEnsayoHecho As String = SqlExprEnsayoHechoCache("c")
        Dim q As String = "
SELECT c.id_end,
       MAX(CONVERT(c.cod_end USING latin1)) AS cod_end,
       COUNT(DISTINCT CASE WHEN c.flg_liberada = 1 THEN c.id_end_requerido END) AS n_liberadas,
       COUNT(DISTINCT CASE WHEN " & condEnsayoHecho & " THEN c.id_end_requerido END) AS n_ensayadas
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end > 0 AND c.es_producida = 1" & condCtYTec & condCodEnd & "
GROUP BY c.id_end
ORDER BY n_liberadas DESC"

        Try
            Return EjecutarConParams(q,
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                    AplicarParamsCtYTecnicaCache(cmd, f)
                    AplicarParamsCodEndCacheUnion(cmd, f)
                End Sub)
        Catch
            Return Nothing
        End Try
    End Function

    ' Pulgadas por cod_end leídas de DodoM_cache_backlog_union: total, ensayadas,
    ' remesa sin ensayo y liberadas, con las condiciones CT/técnica y cod_end
    ' aplicadas sobre el cache. Devuelve Nothing si el cache no responde.
    Private Function TryContarPulgadasStockDesdeCacheUnion(f As FiltroInformesConsulta) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return Nothing
        If Not CacheUnionDisponible(f.IdAsunto) Then Return Nothing

        Dim condCtYTec As String = SqlCondCtYTecnicaCache(f, "c")
        Dim condCodEnd As String = SqlCondCodEndCacheUnion(f, "c")

        Dim condEnsayoHecho As String = SqlExprEnsayoHechoCache("c")
        Dim q As String = "
SELECT c.id_end,
       MAX(CONVERT(c.cod_end USING latin1)) AS cod_end,
       COALESCE(SUM(c.pulgadas), 0) AS pulg_req,
       COALESCE(SUM(CASE WHEN " & condEnsayoHecho & " THEN c.pulgadas ELSE 0 END), 0) AS pulg_ensayadas,
       COALESCE(SUM(CASE WHEN c.flg_remesa_sin = 1 THEN c.pulgadas ELSE 0 END), 0) AS pulg_remesa_sin,
       COALESCE(SUM(CASE WHEN c.flg_liberada = 1 THEN c.pulgadas ELSE 0 END), 0) AS pulg_liberadas
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end > 0 AND c.es_producida = 1" & condCtYTec & condCodEnd & "
GROUP BY c.id_end"

        Try
            Return EjecutarConParams(q,
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                    AplicarParamsCtYTecnicaCache(cmd, f)
                    AplicarParamsCodEndCacheUnion(cmd, f)
                End Sub)
        Catch
            Return Nothing
        End Try
    End Function

    ' Cascada por nivel desde DodoM_cache_backlog_union. La dimensión se deriva con
    ' `ResolverExprsDimCacheUnion`. Filtros aplicados sobre las columnas de la cache
    ' (CT, técnica, id_end/cod_end). Contadores:
    '   - requeridas     → flg_cupo_req = 1
    '   - ensayadas      → flg_ensayada = 1
    '   - remesa_sin_ensayo → flg_remesa_sin = 1
    '   - pendientes     → flg_cupo_req = 1 AND flg_informe_vinc = 0 AND flg_ok_sin_inf = 0 AND flg_tiene_remesa = 0
    '   - liberadas      → flg_cupo_req = 1 AND flg_liberada = 1
    ' Devuelve Nothing si el cache no responde.
    Private Function TryCargarJerarquiaDesdeCacheUnion(f As FiltroInformesConsulta) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return Nothing
        If Not CacheUnionDisponible(f.IdAsunto) Then Return Nothing

        Dim dimIdCache As String = Nothing
        Dim dimNomCache As String = Nothing
        ' The two expressions come back as SQL text over alias c and are used verbatim in SELECT
        ' and GROUP BY.
        ResolverExprsDimCacheUnion(f.Nivel, dimIdCache, dimNomCache)

        Dim condCtYTec As String = SqlCondCtYTecnicaCache(f, "c")
        Dim condCodEndCache As String = ""
        If Not f.IncluirVisual OrElse Not f.IncluirRxAtt OrElse
           Not String.IsNullOrWhiteSpace(f.CodEnd) OrElse f.IdEnd > 0 Then
            condCodEndCache = SqlCondCodEndCacheUnion(f, "c")
        End If

        Dim condCupoReq As String = SqlExprCupoReqCache("c")
        Dim condPend As String = SqlExprPendienteCupoCache("c")
        Dim condLib As String = SqlExprLiberadaCupoCache("c")

        Dim q As String = "
SELECT " & dimIdCache & " AS dim_id,
       " & dimNomCache & " AS dimension,
       c.id_end,
       MAX(CONVERT(c.cod_end USING latin1)) AS cod_end,
       COUNT(DISTINCT c.id_union) AS total_uniones,
       COUNT(DISTINCT CASE WHEN " & condCupoReq & " THEN c.id_end_requerido END) AS requeridas,
       COUNT(DISTINCT CASE WHEN c.flg_ensayada = 1 THEN c.id_end_requerido END) AS ensayadas,
       COUNT(DISTINCT CASE WHEN c.flg_remesa_sin = 1 THEN c.id_end_requerido END) AS remesa_sin_ensayo,
       COUNT(DISTINCT CASE WHEN " & condPend & " THEN c.id_end_requerido END) AS pendientes,
       COUNT(DISTINCT CASE WHEN " & condLib & " THEN c.id_end_requerido END) AS liberadas,
       COALESCE(SUM(CASE WHEN " & condCupoReq & " THEN c.pulgadas ELSE 0 END), 0) AS pulg_req,
       COALESCE(SUM(CASE WHEN c.flg_ensayada = 1 THEN c.pulgadas ELSE 0 END), 0) AS pulg_ensayadas,
       COALESCE(SUM(CASE WHEN c.flg_remesa_sin = 1 THEN c.pulgadas ELSE 0 END), 0) AS pulg_remesa_sin,
       COALESCE(SUM(CASE WHEN " & condPend & " THEN c.pulgadas ELSE 0 END), 0) AS pulg_pendientes,
       COALESCE(SUM(CASE WHEN " & condLib & " THEN c.pulgadas ELSE 0 END), 0) AS pulg_liberadas
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end > 0 AND c.es_producida = 1" & condCtYTec & condCodEndCache & "
GROUP BY " & dimIdCache & ", c.id_end
ORDER BY total_uniones DESC, dimension, cod_end"

        Try
            Dim dtRaw = EjecutarConParams(q,
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                    AplicarParamsCtYTecnicaCache(cmd, f)
                    AplicarParamsCodEndCacheUnion(cmd, f)
                End Sub)
            If dtRaw Is Nothing Then Return Nothing
            Dim dtCasc = CrearEsquemaCascada()
            For Each r As DataRow In dtRaw.Rows
                Dim req = LeerInt(r, "requeridas")
                Dim ens = LeerInt(r, "ensayadas")
                Dim remSin = LeerInt(r, "remesa_sin_ensayo")
                Dim pend = LeerInt(r, "pendientes")
                Dim [lib] = LeerInt(r, "liberadas")
                AgregarFilaCascada(dtCasc, TextoCelda(r, "dimension"), TextoCelda(r, "cod_end"),
                                   LeerInt(r, "total_uniones"), req, ens, remSin, pend, [lib])
                Dim rC = dtCasc.Rows(dtCasc.Rows.Count - 1)
                ' dim_id is written after the row is added because AgregarFilaCascada takes no id
                ' argument.
                rC("dim_id") = LeerInt(r, "dim_id")
                ' Pulgadas por fila: requeridas, ensayadas, remesa sin ensayo,
                ' pendientes y liberadas.
                Dim pReq = LeerDec(r, "pulg_req")
                Dim pEns = LeerDec(r, "pulg_ensayadas")
                Dim pRem = LeerDec(r, "pulg_remesa_sin")
                Dim pPend = LeerDec(r, "pulg_pendientes")
                Dim pLib = LeerDec(r, "pulg_liberadas")
                rC("requeridas_pulg") = pReq
                rC("ensayadas_pulg") = pEns
                rC("remesa_sin_ensayo_pulg") = pRem
                rC("liberadas_pulg") = pLib
                rC("pendientes_pulg") = pPend
                rC("end_de_mas_pulg") = CalcularEndDeMasDec(pReq, pEns, pRem, pPend)
            Next
            ' The caller receives the result of UnificarFilasUtRxPorCodEnd, not dtCasc itself.
            Return UnificarFilasUtRxPorCodEnd(dtCasc)
        Catch
            Return Nothing
        End Try
    End Function

    ' Producidas agrupadas por nivel (sin filtro de ENDs). Lee del cache la dimensión,
    ' contando uniones distintas o sumando pulgadas según el flag. CT / técnica se
    ' aplican sobre el cache. Devuelve Nothing si el cache no responde.
    Private Function TryCargarProducidasAgrupadasDesdeCacheUnion(f As FiltroInformesConsulta,
                                                                  pulgadas As Boolean) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return Nothing
        If Not CacheUnionDisponible(f.IdAsunto) Then Return Nothing

        Dim dimIdCache As String = Nothing
        Dim dimNomCache As String = Nothing
        ResolverExprsDimCacheUnion(f.Nivel, dimIdCache, dimNomCache)

        Dim condCtYTec As String = SqlCondCtYTecnicaCache(f, "c")
        ' The output column is called n either way, but it holds a Decimal inch sum when pulgadas
        ' is True and an integer count otherwise.
        Dim selN As String = If(pulgadas,
            "COALESCE(SUM(c.pulgadas), 0)",
            "COUNT(DISTINCT c.id_union)")

        ' Produced rows (id_end = 0) are read with no END filter, only CT and technique.
        Dim q As String = "
SELECT " & dimIdCache & " AS dim_id,
       " & dimNomCache & " AS dimension,
       " & selN & " AS n
FROM DodoM_cache_backlog_union c
WHERE c.id_asunto = @a AND c.id_end = 0 AND c.es_producida = 1" & condCtYTec & "
GROUP BY " & dimIdCache

        Try
            Return EjecutarConParams(q,
                Sub(cmd)
                    cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                    AplicarParamsCtYTecnicaCache(cmd, f)
                End Sub)
        Catch
            Return Nothing
        End Try
    End Function
#End Region

#Region "Flujos diarios desde DodoM_cache_backlog_evo_dia"
    ' Condición SQL sobre id_end de la cache de evolución: las filas de producidas
    ' (id_end = 0) siempre entran; las de ENDs se acotan a la familia UT/Rx, a la END
    ' del filtro (id o código) o se excluyen las del catálogo de exclusión.
    Private Function SqlCondIdEndCacheEvo(f As FiltroInformesConsulta, aliasCache As String) As String
        ' The checks run in a fixed order of precedence: UT/Rx family, then END id, then END code,
        ' then the exclusion list. Only the first that applies is used. Produced rows (id_end = 0)
        ' always pass.
        Dim pref As String = aliasCache
        If EsFiltroFamiliaUtRx(f) Then
            Return " AND (" & pref & ".id_end = 0 OR " & pref & ".id_end IN (SELECT en.id_end FROM gstpr_wm_end en WHERE CONVERT(en.cod_end USING latin1) IN ('UT','Rx')))"
        End If
        If f IsNot Nothing AndAlso f.IdEnd > 0 Then
            ' The invariant culture keeps the id free of locale digit separators inside the SQL
            ' text.
            Return " AND (" & pref & ".id_end = 0 OR " & pref & ".id_end = " & f.IdEnd.ToString(CultureInfo.InvariantCulture) & ")"
        End If
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            Return " AND (" & pref & ".id_end = 0 OR " & pref & ".id_end IN (SELECT en.id_end FROM gstpr_wm_end en WHERE CONVERT(en.cod_end USING latin1) = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim()) & "))"
        End If
        Dim excluidos As String = ListaCodEndsExcluidosSql(f)
        If String.IsNullOrEmpty(excluidos) Then
            ' Even with no exclusions, rows with a negative or NULL id_end are dropped.
            Return " AND (" & pref & ".id_end = 0 OR " & pref & ".id_end > 0)"
        End If
        Return " AND (" & pref & ".id_end = 0 OR (" & pref & ".id_end > 0 AND NOT EXISTS (SELECT 1 FROM gstpr_wm_end en_x WHERE en_x.id_end = " & pref & ".id_end AND CONVERT(en_x.cod_end USING latin1) IN (" & excluidos & "))))"
    End Function

    ' Devuelve las ocho series diarias (producidas, marcadas, ensayadas, remesa sin
    ' ensayo y sus pulgadas) leídas de DodoM_cache_backlog_evo_dia para el rango de
    ' fechas del informe (@fecha_desde y @fecha_hasta, ambos inclusivos), agrupadas por
    ' día, con los filtros de END y técnica aplicados sobre la tabla. 'campoTaller' fija
    ' el taller cuyas filas se leen; solo se aceptan "C" y "T". Devuelve Nothing si no
    ' hay asunto, la cache no está disponible o las tablas no existen.
    Private Function TryCargarFlujosEvolucionDesdeCacheBd(f As FiltroInformesConsulta) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return Nothing
        ' A missing table seen on an earlier call skips the query entirely, without even checking
        ' availability.
        If _cacheEvoTablasAusentes Then Return Nothing

        ' Null becomes "", then trimmed and upper-cased, and anything but "C" or "T" is reset to
        ' "". So " t" reads the "T" rows, while "X" reads only rows whose campo_taller equals the
        ' empty string.
        Dim campoTaller As String = (If(f.CampoTaller, "")).Trim().ToUpperInvariant()
        If campoTaller <> "C" AndAlso campoTaller <> "T" Then campoTaller = ""
        If Not CacheEvoDiaDisponible(f.IdAsunto, campoTaller) Then Return Nothing

        Dim condIdEnd As String = SqlCondIdEndCacheEvo(f, "c")
        Dim condTecnica As String = SqlCondTecnicaRxCache(f, "c")

        ' GROUP BY fecha returns only days that have rows, so days without activity are missing
        ' from the series rather than zero.
        Dim q As String = "
SELECT c.fecha AS fe,
       SUM(c.n_producidas) AS n_producidas,
       SUM(c.n_marcadas) AS n_marcadas,
       SUM(c.n_ensayadas) AS n_ensayadas,
       SUM(c.n_remesa_sin) AS n_remesa_sin,
       SUM(c.p_producidas) AS p_producidas,
       SUM(c.p_marcadas) AS p_marcadas,
       SUM(c.p_ensayadas) AS p_ensayadas,
       SUM(c.p_remesa_sin) AS p_remesa_sin
FROM DodoM_cache_backlog_evo_dia c
WHERE c.id_asunto = @a
  AND c.campo_taller = @ct
  AND c.fecha BETWEEN @fecha_desde AND @fecha_hasta" & condIdEnd & condTecnica & "
GROUP BY c.fecha
ORDER BY c.fecha"

        Dim wErr As String = Nothing
        Dim dt = EjecutarConParamsSilent(q,
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", f.IdAsunto)
                cmd.Parameters.AddWithValue("@ct", campoTaller)
                ' Rango de fechas del informe.
                importacion_datos_cliente.AplicarParamsFechasCacheEvo(cmd, f)
            End Sub, wErr)
        ' Other errors are not flagged. dt may then be Nothing and is passed back as is.
        If EsErrorTablaCacheAusente(wErr) Then
            _cacheEvoTablasAusentes = True
            Return Nothing
        End If
        Return dt
    End Function
#End Region

End Module
