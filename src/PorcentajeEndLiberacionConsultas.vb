' Builds the SQL fragments, code lists and percentage lookups used to summarise END percentages
' for an asunto. END code lists and per-code percentage tiers are read from the database, then
' extended with derived codes (RxATT, RxDTT, PWHT) before use. Code lists are ordered and cached
' per asunto until InvalidarCacheCodEndsMarcajeAsunto clears them. The radiography percentage of a
' union can come from a precomputed map, from long-format rows or from pivot columns named
' "<code>_pct". All three use the same preference order, which puts the heat-treatment variants
' first for heat-treated unions.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Returns an " AND u.id_circuito IN (...)" fragment that limits a query to the circuits
    ''' returned by SqlTopCircuitosMarcaje, or "" when no limit applies. The row limit is chosen in
    ''' this order: SinLimiteFilas forces 0, then a positive limiteFilas, else 500. For example, a
    ''' null filter with limiteFilas 0 gives 500.
    ''' </summary>
    Private Function ResolverFiltroExtraCircuitos(idAsunto As Integer, f As FiltroMarcajeEnd, limiteFilas As Integer) As String
        Dim maxFilas As Integer
        If f IsNot Nothing AndAlso f.SinLimiteFilas Then
            maxFilas = 0
        ElseIf limiteFilas > 0 Then
            maxFilas = limiteFilas
        Else
            maxFilas = 500
        End If

        ' No list is built when there is no row limit or when the filter already names a single
        ' circuit.
        If maxFilas <= 0 OrElse (f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodCircuito)) Then
            Return ""
        End If

        ' When AmbitoMarcajeAcotadoParaPivot reports the scope as already narrow, no circuit list
        ' is added.
        If AmbitoMarcajeAcotadoParaPivot(f) Then
            Return ""
        End If

        Dim wh As String = FiltrosMarcajeSql(f)
        Dim dtC As DataTable = EjecutarConsulta(SqlTopCircuitosMarcaje(idAsunto, wh, maxFilas),
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        If dtC Is Nothing OrElse dtC.Rows.Count = 0 Then Return ""

        Dim circIn As New List(Of String)()
        For Each rc As DataRow In dtC.Rows
            ' Each id passes through Convert.ToInt32 and invariant formatting, so the IN list
            ' holds only integer literals.
            circIn.Add(Convert.ToInt32(rc("id_circuito"), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
        Next
        If circIn.Count = 0 Then Return ""
        Return " AND u.id_circuito IN (" & String.Join(",", circIn) & ")"
    End Function

    ''' <summary>
    ''' True only when the batch number is the sole active filter. Any view flag, contract unit,
    ''' technician, workshop field or code filter makes it false. The conditions match
    ''' UsarResumenAmbitoPorEndRapido, except that here the batch must be present rather than
    ''' absent.
    ''' </summary>
    Private Function SoloFiltroBatchAmbito(f As FiltroMarcajeEnd) As Boolean
        If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.BatchNo) Then Return False
        If f.VerCircuitos OrElse f.VerIsometricos OrElse f.IdContratoUnidad > 0 Then Return False
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) OrElse Not String.IsNullOrWhiteSpace(f.CampoTaller) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) OrElse Not String.IsNullOrWhiteSpace(f.CodEnd) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Builds a per-END summary limited to one batch by joining the counts from SqlAggBatchPorEnd
    ''' to the END table. Pending is required minus done, floored at zero, so 10 required and 12
    ''' done gives 0.
    ''' </summary>
    Private Function SqlResumenAmbitoPorBatchRapido(idAsunto As Integer, batchNo As String) As String
        Dim sIdA As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' The batch is trimmed and made into a literal by SqlLit. The same literal is used as the
        ' bh.batch_no_ep filter and as the batch_no_ep output column.
        Dim sBatch As String = SqlLit(batchNo.Trim())

        Return "
SELECT
  'END' AS ambito,
  agg.id_end AS ambito_id,
  en.id_end,
  en.cod_end,
  agg.total_uniones,
  agg.end_requeridos,
  IFNULL(agg.end_realizados, 0) AS end_realizados,
  GREATEST(agg.end_requeridos - IFNULL(agg.end_realizados, 0), 0) AS end_pendientes,
  NOW() AS f_calculo,
  " & sBatch & " AS batch_no_ep
FROM (" & SqlAggBatchPorEnd(idAsunto, " AND bh.batch_no_ep = " & sBatch) & ") agg
INNER JOIN gstpr_wm_end en ON en.id_end = agg.id_end
" & SqlOrderByGstprWmEnd("en")
    End Function

    ''' <summary>
    ''' Collects distinct non-blank cod_end values in first-seen order, comparing trimmed values
    ''' case-sensitively. A null table or a missing column gives an empty list.
    ''' </summary>
    Private Function ExtraerCodEndsDesdeAmbitoCircuito(dtLong As DataTable) As List(Of String)
        Dim codsEnd As New List(Of String)()
        If dtLong Is Nothing OrElse Not dtLong.Columns.Contains("cod_end") Then Return codsEnd
        For Each r As DataRow In dtLong.Rows
            Dim codEnd As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()
            If Not String.IsNullOrWhiteSpace(codEnd) AndAlso Not codsEnd.Exists(Function(x) String.Equals(x, codEnd, StringComparison.Ordinal)) Then
                codsEnd.Add(codEnd)
            End If
        Next
        Return codsEnd
    End Function

    ''' <summary>
    ''' Uses the asunto's cached or queried code list, and falls back to the codes found in dtLong
    ''' only when that list is null or empty.
    ''' </summary>
    Private Function ResolverCodEndsAmbitoPivot(idAsunto As Integer, dtLong As DataTable) As List(Of String)
        Dim codsCache As List(Of String) = CargarCodEndsMarcajeAsunto(idAsunto)
        If codsCache IsNot Nothing AndAlso codsCache.Count > 0 Then Return codsCache
        Return ExtraerCodEndsDesdeAmbitoCircuito(dtLong)
    End Function

    ''' <summary>
    ''' True when nothing narrows the scope, including a null filter, so a per-END summary can be
    ''' used. A batch number also makes it false, which leaves batch-only filters to
    ''' SoloFiltroBatchAmbito.
    ''' </summary>
    Private Function UsarResumenAmbitoPorEndRapido(f As FiltroMarcajeEnd) As Boolean
        If f Is Nothing Then Return True
        If f.VerCircuitos OrElse f.VerIsometricos OrElse f.IdContratoUnidad > 0 Then Return False
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) OrElse Not String.IsNullOrWhiteSpace(f.CampoTaller) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) OrElse Not String.IsNullOrWhiteSpace(f.CodEnd) Then Return False
        If Not String.IsNullOrWhiteSpace(f.BatchNo) Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Maps each END code, case-insensitively, to its sorted distinct percentage tiers from the
    ''' asunto's non-deleted specification rows, then merges in the derived heat-treatment tiers.
    ''' For example, rows Rx 100 and Rx 10 give "Rx" → {10, 100}.
    ''' </summary>
    Public Function CargarPorcentajesEndPorCodEndAsunto(idAsunto As Integer) As Dictionary(Of String, List(Of Decimal))
        Dim porCodEnd As New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase)
        Dim dtPct As DataTable = EjecutarConsulta(
            "SELECT en.cod_end, r.porcentaje FROM dodom_especificacion_porcentaje_end r " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end " &
            "WHERE r.id_asunto = @a AND r.f_eliminar IS NULL " &
            "GROUP BY en.cod_end, r.porcentaje ORDER BY en.cod_end, r.porcentaje",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        For Each rp As DataRow In dtPct.Rows
            Dim codEndPct As String = Convert.ToString(rp("cod_end"), CultureInfo.InvariantCulture).Trim()
            ' Blank codes and null percentages are skipped, so they never create an entry.
            If codEndPct = "" OrElse rp.IsNull("porcentaje") Then Continue For
            Dim pctVal As Decimal = Convert.ToDecimal(rp("porcentaje"), CultureInfo.InvariantCulture)
            Dim lista As List(Of Decimal) = Nothing
            If Not porCodEnd.TryGetValue(codEndPct, lista) Then
                lista = New List(Of Decimal)()
                porCodEnd(codEndPct) = lista
            End If
            If Not lista.Any(Function(x) x = pctVal) Then lista.Add(pctVal)
        Next
        ' Lists are sorted ascending before the derived tiers are merged in.
        For Each kvp In porCodEnd.ToList()
            kvp.Value.Sort()
        Next

        CompletarPorcentajesUtRxDinamicos(porCodEnd)
        ' Gives RxATT and RxDTT the Rx family tiers and makes sure PWHT contains 100.
        CompletarPorcentajesTtDinamicos(porCodEnd)
        Return porCodEnd
    End Function

    Private Sub CompletarCodEndsUtRxDinamicos(codEnds As List(Of String))
    End Sub

    Private Sub CompletarPorcentajesUtRxDinamicos(pcts As Dictionary(Of String, List(Of Decimal)))
    End Sub

    ''' <summary>
    ''' Finds the radiography percentage of one union. When a precomputed map is passed, only that
    ''' map is used: a missing or non-positive entry returns Nothing even if dt has rows. Otherwise
    ''' dt is scanned in preference order and the first positive percentage is returned.
    ''' </summary>
    Private Function ResolverPctRadiografiaUnionDesdeFilas(dt As DataTable, idUnion As Integer,
                                                             Optional filaContexto As DataRow = Nothing,
                                                             Optional pctPorUnion As Dictionary(Of Integer, Decimal) = Nothing) As Decimal?
        If idUnion <= 0 Then Return Nothing
        If pctPorUnion IsNot Nothing Then
            Dim pctCache As Decimal
            If pctPorUnion.TryGetValue(idUnion, pctCache) AndAlso pctCache > 0D Then Return pctCache
            Return Nothing
        End If
        If dt Is Nothing Then Return Nothing
        ' Without a context row the union is treated as not heat-treated, so plain Rx is tried
        ' first.
        Dim ordenEn() As String = OrdenEndsRadiografiaPorTt(If(filaContexto IsNot Nothing, EsUnionTratamientoTermico(filaContexto), False))
        ' Codes form the outer loop, so the preference order decides the result rather than the
        ' row order.
        For Each codRad As String In ordenEn
            For Each r As DataRow In dt.Rows
                If r.IsNull("id_union") Then Continue For
                If Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture) <> idUnion Then Continue For
                If Not String.Equals(Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim(), codRad, StringComparison.OrdinalIgnoreCase) Then Continue For
                If r.IsNull("porcentaje") Then Continue For
                Dim pctCelda As Decimal = Convert.ToDecimal(r("porcentaje"), CultureInfo.InvariantCulture)
                If pctCelda > 0D Then Return pctCelda
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a union → radiography percentage map in one pass over dt, meant to be passed as
    ''' pctPorUnion to ResolverPctRadiografiaUnionDesdeFilas. The heat-treatment flag comes from the
    ''' first row seen for each union, even if that row has no code or percentage.
    ''' </summary>
    Private Function ConstruirMapaPctRadiografiaPorUnion(dt As DataTable) As Dictionary(Of Integer, Decimal)
        Dim pctPorUnion As New Dictionary(Of Integer, Decimal)()
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return pctPorUnion

        Dim radPctPorEnd As New Dictionary(Of Integer, Dictionary(Of String, Decimal))()
        Dim esTtPorUnion As New Dictionary(Of Integer, Boolean)()

        For Each r As DataRow In dt.Rows
            If r.IsNull("id_union") Then Continue For
            Dim idUnionPct As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            If Not esTtPorUnion.ContainsKey(idUnionPct) Then
                esTtPorUnion(idUnionPct) = EsUnionTratamientoTermico(r)
            End If
            If r.IsNull("cod_end") OrElse r.IsNull("porcentaje") Then Continue For

            Dim codEndPct As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()
            ' Only codes accepted by EsEndFamiliaRx are kept.
            If Not EsEndFamiliaRx(codEndPct) Then Continue For

            Dim pctRad As Decimal = Convert.ToDecimal(r("porcentaje"), CultureInfo.InvariantCulture)
            Dim pctBatchUnion As Decimal = LeerBatchPorcentajeEpRow(r)
            ' A batch percentage strictly between 0 and 100 replaces the specification value. For
            ' example, row 100 with batch 25 stores 25, while a batch value of 0 or 100 keeps the
            ' row's value.
            If pctBatchUnion > 0D AndAlso pctBatchUnion < 100D Then pctRad = pctBatchUnion
            If pctRad <= 0D Then Continue For

            Dim subMapa As Dictionary(Of String, Decimal) = Nothing
            If Not radPctPorEnd.TryGetValue(idUnionPct, subMapa) Then
                subMapa = New Dictionary(Of String, Decimal)(StringComparer.OrdinalIgnoreCase)
                radPctPorEnd(idUnionPct) = subMapa
            End If
            ' A later row for the same union and code overwrites the earlier one.
            subMapa(codEndPct) = pctRad
        Next

        For Each par In radPctPorEnd
            Dim idUnionRx As Integer = par.Key
            Dim esTtRx As Boolean = esTtPorUnion.ContainsKey(idUnionRx) AndAlso esTtPorUnion(idUnionRx)
            ' The stored codes are then picked in the same preference order used by the other
            ' resolvers.
            Dim pctRes As Decimal? = ResolverPctRadiografiaDesdeSubmapa(par.Value, esTtRx)
            If pctRes.HasValue Then pctPorUnion(idUnionRx) = pctRes.Value
        Next
        Return pctPorUnion
    End Function

    ''' <summary>
    ''' Returns the first positive percentage among the preferred codes; codes outside the order
    ''' list are ignored.
    ''' </summary>
    Private Function ResolverPctRadiografiaDesdeSubmapa(porEnd As Dictionary(Of String, Decimal), isTT As Boolean) As Decimal?
        If porEnd Is Nothing OrElse porEnd.Count = 0 Then Return Nothing
        Dim ordenEn() As String = OrdenEndsRadiografiaPorTt(isTT)
        For Each codRad As String In ordenEn
            Dim pctRad As Decimal = 0D
            If porEnd.TryGetValue(codRad, pctRad) AndAlso pctRad > 0D Then Return pctRad
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Pivot version: reads the columns named SafeCodEndCol(code) &amp; "_pct" and skips columns
    ''' that are absent, null or not positive.
    ''' </summary>
    Private Function ResolverPctRadiografiaUnionPivot(row As DataRow) As Decimal?
        If row Is Nothing Then Return Nothing
        Dim esTt As Boolean = EsUnionTratamientoTermico(row)
        Dim ordenEn() As String = OrdenEndsRadiografiaPorTt(esTt)

        For Each codRad As String In ordenEn
            Dim colPct As String = SafeCodEndCol(codRad) & "_pct"
            If row.Table.Columns.Contains(colPct) AndAlso Not row.IsNull(colPct) Then
                Dim pctEnd As Decimal = Convert.ToDecimal(row(colPct), CultureInfo.InvariantCulture)
                If pctEnd > 0D Then Return pctEnd
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Preference order for radiography codes: heat-treated unions try RxATT, then RxDTT, then Rx;
    ''' all others try Rx first.
    ''' </summary>
    Private Function OrdenEndsRadiografiaPorTt(isTT As Boolean) As String()
        If isTT Then
            Return New String() {"RxATT", "RxDTT", "Rx"}
        End If
        Return New String() {"Rx", "RxATT", "RxDTT"}
    End Function

    ''' <summary>
    ''' Adds derived codes in place. Any Rx-family code brings in RxATT, RxDTT and PWHT; any
    ''' Pm-family code brings in PWHT. Codes already present (case-insensitive) are not added twice.
    ''' For example, if EsEndFamiliaRx accepts "Rx", {Rx, UT} becomes {Rx, UT, RxATT, RxDTT, PWHT}.
    ''' </summary>
    Private Sub CompletarCodEndsTtDinamicos(codEnds As List(Of String))
        If codEnds Is Nothing OrElse codEnds.Count = 0 Then Return
        Dim hayRx As Boolean = codEnds.Any(Function(c) EsEndFamiliaRx(c))
        Dim hayPm As Boolean = codEnds.Any(Function(c) EsEndFamiliaPm(c))
        If Not hayRx AndAlso Not hayPm Then Return

        Dim faltantes As New List(Of String)()
        If hayRx Then
            faltantes.AddRange(New String() {"RxATT", "RxDTT", "PWHT"})
        End If
        If hayPm Then faltantes.Add("PWHT")
        For Each cod As String In faltantes
            If Not codEnds.Any(Function(x) String.Equals(x, cod, StringComparison.OrdinalIgnoreCase)) Then
                codEnds.Add(cod)
            End If
        Next
    End Sub

    ''' <summary>
    ''' After RxATT and RxDTT inherit the Rx tiers, PWHT is made to contain 100. A missing PWHT is
    ''' created as {100}; an existing list without 100, such as {50}, becomes {50, 100}.
    ''' </summary>
    Private Sub CompletarPorcentajesTtDinamicos(pcts As Dictionary(Of String, List(Of Decimal)))
        If pcts Is Nothing Then Return
        HeredarTramosPctHaciaEnds(pcts, Function(ce) EsEndFamiliaRx(ce), {"RxATT", "RxDTT"})
        Dim lstPwht As List(Of Decimal) = Nothing
        If Not pcts.TryGetValue("PWHT", lstPwht) OrElse lstPwht Is Nothing Then
            pcts("PWHT") = New List(Of Decimal) From {100D}
            Return
        End If
        ' The 0.0001 tolerance keeps a stored value like 100.00 from causing a duplicate 100.
        If Not lstPwht.Any(Function(x) Math.Abs(x - 100D) < 0.0001D) Then
            lstPwht.Add(100D)
            lstPwht.Sort()
        End If
    End Sub

    ''' <summary>
    ''' Merges the distinct positive tiers of every source code into each destination code. A
    ''' missing or empty destination gets a copy of the merged tiers; otherwise the missing tiers
    ''' are added and the list is re-sorted. For example, Rx {10, 100} and RxATT {50} give RxATT
    ''' {10, 50, 100}. With no positive source tiers, nothing changes.
    ''' </summary>
    Private Sub HeredarTramosPctHaciaEnds(pcts As Dictionary(Of String, List(Of Decimal)), esOrigen As Func(Of String, Boolean), destEnds() As String)
        If pcts Is Nothing OrElse esOrigen Is Nothing OrElse destEnds Is Nothing Then Return

        Dim tramos As New List(Of Decimal)()
        For Each par In pcts
            If Not esOrigen(par.Key) OrElse par.Value Is Nothing Then Continue For
            For Each x As Decimal In par.Value
                If x > 0D AndAlso Not tramos.Any(Function(t) t = x) Then tramos.Add(x)
            Next
        Next
        If tramos.Count = 0 Then Return
        tramos.Sort()

        For Each dest As String In destEnds
            Dim lstDest As List(Of Decimal) = Nothing
            If Not pcts.TryGetValue(dest, lstDest) OrElse lstDest Is Nothing OrElse lstDest.Count = 0 Then
                ' Each destination gets its own copy, so later edits to one list do not affect the
                ' others.
                pcts(dest) = New List(Of Decimal)(tramos)
            Else
                For Each x As Decimal In tramos
                    If Not lstDest.Any(Function(y) y = x) Then lstDest.Add(x)
                Next
                lstDest.Sort()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks up an END id by code through a shared cache guarded by _cacheIdEndLock. The lock is
    ''' released during the query, so two threads may both query the same code and write the same
    ''' value. Unknown codes are cached as 0 and are not queried again. A blank code returns 0
    ''' without touching the cache.
    ''' </summary>
    Private Function ResolverIdEndPorCodEnd(codEnd As String) As Integer
        Dim c As String = If(codEnd, "").Trim()
        If c = "" Then Return 0
        SyncLock _cacheIdEndLock
            Dim idCache As Integer
            If _cacheIdEndPorCod.TryGetValue(c, idCache) Then Return idCache
        End SyncLock
        Dim dt As DataTable = EjecutarConsulta("SELECT id_end FROM gstpr_wm_end WHERE cod_end = @c LIMIT 1",
            Sub(cmd) cmd.Parameters.AddWithValue("@c", c), 0)
        Dim idEnd As Integer = 0
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then idEnd = Convert.ToInt32(dt.Rows(0)("id_end"), CultureInfo.InvariantCulture)
        SyncLock _cacheIdEndLock
            _cacheIdEndPorCod(c) = idEnd
        End SyncLock
        Return idEnd
    End Function

    ''' <summary>
    ''' Returns the asunto's ordered END codes, either from the cache or by querying, adding derived
    ''' codes, ordering with OrdenarCodEndsCanonicamente and caching the result. The cache stores a
    ''' copy and each caller gets a copy, so changing a returned list never alters the cache.
    ''' </summary>
    Public Function CargarCodEndsMarcajeAsunto(idAsunto As Integer) As List(Of String)
        SyncLock _cacheCodEndsLock
            Dim cacheados As List(Of String) = Nothing
            If _cacheCodEndsMarcaje.TryGetValue(idAsunto, cacheados) Then
                Return New List(Of String)(cacheados)
            End If
        End SyncLock

        Dim acumulados As New List(Of String)()
        Dim dt As DataTable = EjecutarConsulta(
            SqlListaCodEndsMarcajeAsunto(),
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        For Each r As DataRow In dt.Rows
            Dim codEnd As String = Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()
            If Not String.IsNullOrWhiteSpace(codEnd) Then acumulados.Add(codEnd)
        Next

        CompletarCodEndsUtRxDinamicos(acumulados)
        ' Derived codes are added before ordering so that they take their canonical positions.
        CompletarCodEndsTtDinamicos(acumulados)

        Dim resultado As List(Of String) = OrdenarCodEndsCanonicamente(acumulados)

        SyncLock _cacheCodEndsLock
            _cacheCodEndsMarcaje(idAsunto) = New List(Of String)(resultado)
        End SyncLock

        Return New List(Of String)(resultado)
    End Function

    ''' <summary>
    ''' Removes one asunto's cached list, or the whole cache when idAsunto is 0 or negative. Without
    ''' this, CargarCodEndsMarcajeAsunto keeps returning the old list after the data changes. The
    ''' END id cache is not affected.
    ''' </summary>
    Public Sub InvalidarCacheCodEndsMarcajeAsunto(Optional idAsunto As Integer = 0)
        SyncLock _cacheCodEndsLock
            If idAsunto > 0 Then
                _cacheCodEndsMarcaje.Remove(idAsunto)
            Else
                _cacheCodEndsMarcaje.Clear()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Lists END codes that have a non-deleted percentage row for the asunto. When
    ''' EndUnionEsquemaDisponible is true, codes from active complement rows also count, matched
    ''' after converting both sides to latin1.
    ''' </summary>
    Private Function SqlListaCodEndsMarcajeAsunto() As String
        Dim availPe As String = If(PorcentajeEndEndUnionReglas.EndUnionEsquemaDisponible(),
            "
OR EXISTS (
  SELECT 1 FROM DodoM_asunto_pe_end_complemento c
  WHERE c.id_asunto = @a AND c.f_eliminar IS NULL AND c.activo = 1
    AND CONVERT(c.cod_end_complemento USING latin1) = CONVERT(en.cod_end USING latin1)
)",
            "")
        Return "
SELECT en.cod_end
FROM gstpr_wm_end en
WHERE EXISTS (
  SELECT 1 FROM dodom_especificacion_porcentaje_end r
  WHERE r.id_end = en.id_end AND r.id_asunto = @a AND r.f_eliminar IS NULL
)" & availPe & "
" & SqlOrderByGstprWmEnd("en")
    End Function

End Module
