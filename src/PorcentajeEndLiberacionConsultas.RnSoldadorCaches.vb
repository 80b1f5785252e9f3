' Keeps per-project caches, keyed by the project id `idAsunto`, for three things: welder sequence
' numbers per union, report dates by report code, and the carrier lookups. It also clears those
' caches when the underlying data changes. `ObtenerMapaRnSoldadorAsunto` answers from
' `_cacheRnSoldadorAsunto` or `_cacheRnSoldadorScope` when it can, always under
' `_cacheRnSoldadorLock`. Otherwise it builds SQL through `SqlRnSoldadorAsunto`, queries, and
' stores the result. Report dates follow the same pattern: a locked lookup, then an unlocked
' query, then a locked store. The invalidation methods drop a whole project's entries, or prune
' single batches from the carrier caches.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Works in three modes. With no universe and no reference ids, it returns the numbering for
    ''' the whole project and caches it. With reference ids only, it filters the whole-project cache
    ''' if present; otherwise it runs chunked queries that are not cached. With a non-empty
    ''' universe, it numbers only the universe rows and caches them under a scoped key. Reference
    ''' ids missing from the result map are simply absent.
    ''' </summary>
    Private Function ObtenerMapaRnSoldadorAsunto(idAsunto As Integer,
                                                 Optional idsUnionReferencia As ICollection(Of Integer) = Nothing,
                                                 Optional idsUniversoRn As ICollection(Of Integer) = Nothing) As Dictionary(Of Integer, Integer)
        ' An empty universe collection counts the same as Nothing, so it falls back to the
        ' whole-project modes.
        Dim acotarUniverso = idsUniversoRn IsNot Nothing AndAlso idsUniversoRn.Count > 0
        If Not acotarUniverso Then
            If idsUnionReferencia Is Nothing OrElse idsUnionReferencia.Count = 0 Then
                SyncLock _cacheRnSoldadorLock
                    Dim enCache As Dictionary(Of Integer, Integer) = Nothing
                    If _cacheRnSoldadorAsunto.TryGetValue(idAsunto, enCache) Then
                        ' Returns the cached instance itself, so every caller of this mode shares
                        ' one dictionary.
                        Return enCache
                    End If
                End SyncLock
            Else
                ' A cached whole-project map can answer any subset. If there is no such map,
                ' control falls through to the chunked query below, and that result is not cached.
                SyncLock _cacheRnSoldadorLock
                    Dim enCache As Dictionary(Of Integer, Integer) = Nothing
                    If _cacheRnSoldadorAsunto.TryGetValue(idAsunto, enCache) Then
                        Dim fil As New Dictionary(Of Integer, Integer)()
                        For Each idU In idsUnionReferencia
                            Dim rnAux As Integer
                            If enCache.TryGetValue(idU, rnAux) Then
                                fil(idU) = rnAux
                            End If
                        Next
                        Return fil
                    End If
                End SyncLock
            End If
        Else
            ' Scoped results are cached separately because numbering restricted to a universe can
            ' differ from numbering over the whole project.
            Dim clave = ClaveRnSoldadorScope(idAsunto, idsUniversoRn)
            SyncLock _cacheRnSoldadorLock
                Dim enScope As Dictionary(Of Integer, Integer) = Nothing
                If _cacheRnSoldadorScope.TryGetValue(clave, enScope) Then
                    If idsUnionReferencia Is Nothing OrElse idsUnionReferencia.Count = 0 Then
                        Return enScope
                    End If
                    Dim fil As New Dictionary(Of Integer, Integer)()
                    For Each idU In idsUnionReferencia
                        Dim rnAux As Integer
                        If enScope.TryGetValue(idU, rnAux) Then
                            fil(idU) = rnAux
                        End If
                    Next
                    Return fil
                End If
            End SyncLock
        End If

        Dim map As New Dictionary(Of Integer, Integer)()
        Dim aLit = idAsunto.ToString(CultureInfo.InvariantCulture)
        If Not acotarUniverso Then
            If idsUnionReferencia Is Nothing OrElse idsUnionReferencia.Count = 0 Then
                ' An empty filter numbers every welded union in the project.
                Dim dt = EjecutarConsulta(SqlRnSoldadorAsunto(aLit, ""), Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), TimeoutConsultaPeSinLimiteSeg)
                For Each row As DataRow In dt.Rows
                    map(Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)) = Convert.ToInt32(row("rn_soldador"), CultureInfo.InvariantCulture)
                Next
                SyncLock _cacheRnSoldadorLock
                    ' The cache keeps a copy, so later edits the caller makes to the returned map
                    ' do not reach the cache.
                    _cacheRnSoldadorAsunto(idAsunto) = New Dictionary(Of Integer, Integer)(map)
                End SyncLock
                Return map
            End If
        End If

        ' In the no-universe path, the reference ids are known to be non-empty here. In the
        ' universe path with no reference ids, the universe itself is used.
        Dim idsPrueba As ICollection(Of Integer) = If(idsUnionReferencia, idsUniversoRn)
        ' Drops non-positive ids and duplicates, for example {5, 0, 5, -2, 9} becomes [5, 9].
        Dim idsUnionesNormalizados = idsPrueba.Where(Function(x) x > 0).Distinct().ToList()
        If acotarUniverso AndAlso idsUnionesNormalizados.Count = 0 Then
            idsUnionesNormalizados = idsUniversoRn.Where(Function(x) x > 0).Distinct().ToList()
        End If

        If acotarUniverso Then
            ' The filter lands in the inner WHERE clause of `SqlRnSoldadorAsunto`, before
            ' ROW_NUMBER runs, so sequence numbers count only rows inside the universe.
            Dim filtro = SqlFiltroUnionesEnUniversoRn(String.Join(", ", idsUniversoRn.Select(Function(x) x.ToString(CultureInfo.InvariantCulture))))
            Dim dt = EjecutarConsulta(SqlRnSoldadorAsunto(aLit, filtro), Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), TimeoutConsultaPeSinLimiteSeg)
            For Each row As DataRow In dt.Rows
                Dim idU = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
                map(idU) = Convert.ToInt32(row("rn_soldador"), CultureInfo.InvariantCulture)
            Next
            Dim claveGuardar = ClaveRnSoldadorScope(idAsunto, idsUniversoRn)
            SyncLock _cacheRnSoldadorLock
                ' The lock is not held during the query, so two threads may both query; the first
                ' one to store wins and later results are discarded.
                If Not _cacheRnSoldadorScope.ContainsKey(claveGuardar) Then
                    _cacheRnSoldadorScope(claveGuardar) = New Dictionary(Of Integer, Integer)(map)
                End If
            End SyncLock
            ' When the reference ids are the same collection object as the universe, the scoped
            ' map already matches them and is returned unfiltered.
            If idsUnionReferencia IsNot Nothing AndAlso idsUnionReferencia.Count > 0 AndAlso
               Not ReferenceEquals(idsUnionReferencia, idsUniversoRn) Then
                Dim fil As New Dictionary(Of Integer, Integer)()
                For Each idU In idsUnionReferencia
                    Dim rnAux As Integer
                    If map.TryGetValue(idU, rnAux) Then
                        fil(idU) = rnAux
                    End If
                Next
                Return fil
            End If
            Return map
        End If

        Dim inUni = String.Join(", ", idsUnionesNormalizados.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
        ' Limits the numbered rows to welders (NULL and 0 merged into 0) who welded any reference
        ' union. Each such welder's whole history in the project is still numbered, so a union
        ' gets the same number as in whole-project numbering.
        Dim filUnionSoloPrueba = " AND IFNULL(NULLIF(p_ob.soldador1, 0), 0) IN (" &
                                 "SELECT DISTINCT IFNULL(NULLIF(p_ref.soldador1, 0), 0) " &
                                 "FROM gstpr_wm_datos_produccion_union p_ref " &
                                 "WHERE p_ref.id_union IN (" & inUni & ") AND p_ref.f_eliminar IS NULL" &
                                 ")"

        ' Splits the outer id list into chunks. For example, 2500 ids with a chunk size of 1000
        ' give ranges [0,1000), [1000,2000) and [2000,2500); the welder subquery still lists every
        ' id in each query.
        For ini = 0 To idsUnionesNormalizados.Count - 1 Step TamanoChunkEnriquecimientoMarcaje
            Dim fin = Math.Min(ini + TamanoChunkEnriquecimientoMarcaje, idsUnionesNormalizados.Count)
            Dim chunk As New List(Of Integer)(fin - ini)
            For i = ini To fin - 1
                chunk.Add(idsUnionesNormalizados(i))
            Next
            Dim inUnionesChunk = String.Join(", ", chunk.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
            ' This WHERE follows ") ob", so it filters the outer select after numbering, leaving
            ' each welder's sequence intact.
            Dim sqlUnion = SqlRnSoldadorAsunto(aLit, filUnionSoloPrueba) & " WHERE ob.id_union IN (" & inUnionesChunk & ")"
            Dim dtUnion = EjecutarConsulta(sqlUnion, Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), TimeoutConsultaPeSinLimiteSeg)
            For Each row As DataRow In dtUnion.Rows
                Dim idU = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
                map(idU) = Convert.ToInt32(row("rn_soldador"), CultureInfo.InvariantCulture)
            Next
        Next
        Return map
    End Function

    ''' <summary>
    ''' Numbers each welded union per welder by weld date, with creation time breaking ties; rows
    ''' with a NULL or 0 welder share partition 0. Only undeleted, unannulled unions count, and only
    ''' when their production row has a weld date whose year is greater than 1. `filtroSoldadores`
    ''' is appended to the inner WHERE clause, so it must start with " AND" or be empty.
    ''' </summary>
    Private Function SqlRnSoldadorAsunto(idAsuntoLit As String, filtroSoldadores As String) As String
        Return "SELECT id_union, rn_soldador FROM (" &
               "  SELECT u.id_union, " &
               "    ROW_NUMBER() OVER (" &
               "      PARTITION BY i.id_asunto, IFNULL(NULLIF(p_ob.soldador1, 0), 0) " &
               "      ORDER BY p_ob.fecha_soldado ASC, p_ob.e_crear ASC" &
               "    ) AS rn_soldador " &
               "  FROM gstpr_wm_uniones u " &
               "  INNER JOIN gstpr_wm_isometricos i " &
               "    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoLit & " " &
               "  INNER JOIN gstpr_wm_datos_produccion_union p_ob " &
               "    ON p_ob.id_union = u.id_union AND p_ob.f_eliminar IS NULL " &
               "   AND p_ob.fecha_soldado IS NOT NULL AND YEAR(p_ob.fecha_soldado) > 1 " &
               "  WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & filtroSoldadores &
               ") ob"
    End Function

    ''' <summary>
    ''' Fills `rn_muestreo_unidad`, adding the column if it is missing. Only rows for which
    ''' `UsaBatchMuestreo` holds and that have no batch number are filled. The first pass collects
    ''' the union ids for one lookup call; the second pass reapplies the same tests and matches rows
    ''' by the (union, end) key. Rows without a match keep their current value.
    ''' </summary>
    Private Sub EnriquecerRnMuestreoUnidadDetalleMarcaje(idAsunto As Integer, dt As DataTable)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Exit Sub
        If Not dt.Columns.Contains("rn_muestreo_unidad") Then
            dt.Columns.Add("rn_muestreo_unidad", GetType(Integer))
        End If
        Dim idsUnion As New HashSet(Of Integer)()
        For Each dr As DataRow In dt.Rows
            If Not UsaBatchMuestreo(dr) Then
                Continue For
            End If
            ' A missing column, a DBNull value and a blank or whitespace-only string all mean the
            ' row has no batch.
            If Not dt.Columns.Contains("batch_no_ep") OrElse dr.IsNull("batch_no_ep") OrElse Convert.ToString(dr("batch_no_ep"), CultureInfo.InvariantCulture).Trim() = "" Then
                If Not dr.IsNull("id_union") Then
                    idsUnion.Add(Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture))
                End If
            End If
        Next
        If idsUnion.Count = 0 Then Exit Sub
        Dim map = ObtenerMapaRnMuestreoUnidadAsunto(idAsunto, idsUnion)
        For Each dr As DataRow In dt.Rows
            ' A row lacking `id_end` is skipped here even though its union was included in the
            ' lookup.
            If dr.IsNull("id_union") OrElse dr.IsNull("id_end") Then Continue For
            Dim idU = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)
            Dim idE = Convert.ToInt32(dr("id_end"), CultureInfo.InvariantCulture)
            If Not idsUnion.Contains(idU) Then Continue For
            If Not UsaBatchMuestreo(dr) Then Continue For
            If dt.Columns.Contains("batch_no_ep") AndAlso Not dr.IsNull("batch_no_ep") AndAlso Convert.ToString(dr("batch_no_ep"), CultureInfo.InvariantCulture).Trim() <> "" Then Continue For
            Dim clave = ClaveUnionEnd(idU, idE)
            Dim rnAux As Integer = 0
            If map.TryGetValue(clave, rnAux) Then
                dr("rn_muestreo_unidad") = rnAux
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears every cache entry for the project. Non-positive ids are ignored. The trailing "|"
    ''' keeps the prefix exact: for project 1 the prefix "1|" does not match keys beginning with
    ''' "12|".
    ''' </summary>
    Public Sub InvalidarCacheEnriquecimientoMarcajeAsunto(idAsunto As Integer)
        If idAsunto <= 0 Then Exit Sub
        Dim prefijo = idAsunto.ToString(CultureInfo.InvariantCulture) & "|"
        SyncLock _cacheRnMuestreoLock
            ' Keys are copied to a list first, because removing entries while enumerating a
            ' Dictionary's Keys throws.
            Dim quitar = _cacheRnMuestreoScope.Keys.Where(Function(k) k.StartsWith(prefijo, StringComparison.Ordinal)).ToList()
            For Each k In quitar
                _cacheRnMuestreoScope.Remove(k)
            Next
        End SyncLock
        SyncLock _cacheRnSoldadorLock
            _cacheRnSoldadorAsunto.Remove(idAsunto)
            Dim quitarSold = _cacheRnSoldadorScope.Keys.Where(Function(k) k.StartsWith(prefijo, StringComparison.Ordinal)).ToList()
            For Each k In quitarSold
                _cacheRnSoldadorScope.Remove(k)
            Next
        End SyncLock
        SyncLock _cacheBatchConjuntoLock
            _cacheBatchConjuntoEnsayado.Remove(idAsunto)
        End SyncLock
        ' Carrier and report-date caches are cleared as well, through the shared method.
        InvalidarCachePortadoresBatchAsunto(idAsunto)
    End Sub

    Public Sub InvalidarCachePortadoresBatchAsunto(idAsunto As Integer)
        If idAsunto <= 0 Then Exit Sub
        SyncLock _cachePortadorBdLock
            _cachePortadorBdAsunto.Remove(idAsunto)
        End SyncLock
        SyncLock _cachePortadorBatchAsuntoLock
            _cachePortadorBatchAsunto.Remove(idAsunto)
        End SyncLock
        SyncLock _cacheFechaInformeLock
            _cacheFechaInformeAsunto.Remove(idAsunto)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Trims the code, and returns Nothing for a non-positive project or a blank code. Lookup
    ''' ignores case because of the comparer set in `ConsultarMapaFechasInformeAsunto`. A code whose
    ''' date could not be parsed also yields Nothing, the same as an unknown code.
    ''' </summary>
    Public Function TryObtenerFechaInformePorCod(idAsunto As Integer, codInforme As String) As Date?
        Dim ci = (If(codInforme, "")).Trim()
        If idAsunto <= 0 OrElse ci = "" Then Return Nothing
        Dim map = ObtenerMapaFechasInformeAsunto(idAsunto)
        Dim f As Date?
        f = Nothing
        If map IsNot Nothing AndAlso map.TryGetValue(ci, f) Then
            Return f
        End If
        Return Nothing
    End Function

    Private Function ObtenerMapaFechasInformeAsunto(idAsunto As Integer) As Dictionary(Of String, Date?)
        SyncLock _cacheFechaInformeLock
            Dim enCache As Dictionary(Of String, Date?) = Nothing
            ' A cached Nothing is treated as a miss and queried again.
            If _cacheFechaInformeAsunto.TryGetValue(idAsunto, enCache) AndAlso enCache IsNot Nothing Then
                Return enCache
            End If
        End SyncLock
        ' The query runs outside the lock, so concurrent callers may each query; the last one to
        ' store wins.
        Dim mapa = ConsultarMapaFechasInformeAsunto(idAsunto)
        SyncLock _cacheFechaInformeLock
            _cacheFechaInformeAsunto(idAsunto) = mapa
            Return mapa
        End SyncLock
    End Function

    Private Function ConsultarMapaFechasInformeAsunto(idAsunto As Integer) As Dictionary(Of String, Date?)
        Dim mapa As New Dictionary(Of String, Date?)(StringComparer.OrdinalIgnoreCase)
        If idAsunto <= 0 Then Return mapa
        Dim idCod = 91.ToString(CultureInfo.InvariantCulture)
        ' The correlated subquery takes the newest value, by highest id, among the report's
        ' undeleted characteristic rows for that characteristic.
        Dim sql = "SELECT i.cod_end_informe AS cod, " &
                  "(SELECT d.valor FROM gstpr_wm_datos_caracteristicas_end_informe d " &
                  " WHERE d.f_eliminar IS NULL AND d.id_caracteristica = " & idCod &
                  " AND d.id_end_informe = i.id_end_informe " &
                  " ORDER BY d.id_datos_caracteristicas_end_informe DESC LIMIT 1) AS fecha " &
                  "FROM gstpr_wm_end_informes i WHERE i.f_eliminar IS NULL AND i.id_asunto = @a"
        Dim dt = EjecutarConsulta(sql, Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        If dt Is Nothing Then Return mapa
        For Each dr As DataRow In dt.Rows
            If dr.IsNull("cod") Then Continue For
            Dim cod = Convert.ToString(dr("cod"), CultureInfo.InvariantCulture).Trim()
            If cod = "" Then Continue For
            Dim fVal As Date? = Nothing
            If Not dr.IsNull("fecha") Then
                Dim textoFecha = Convert.ToString(dr("fecha"), CultureInfo.InvariantCulture).Trim()
                Dim f As Date
                ' Tries the invariant culture first, then the current culture. A year of 1 (the
                ' minimum date) counts as no date, and the time part is dropped.
                If Date.TryParse(textoFecha, CultureInfo.InvariantCulture, DateTimeStyles.None, f) OrElse
                   Date.TryParse(textoFecha, CultureInfo.CurrentCulture, DateTimeStyles.None, f) Then
                    If f.Year > 1 Then fVal = f.Date
                End If
            End If
            ' Codes that differ only in case collide, and the later row overwrites the earlier
            ' one.
            mapa(cod) = fVal
        Next
        Return mapa
    End Function

    ''' <summary>
    ''' Finds the batch numbers the given unions belong to and prunes only those batches from both
    ''' carrier caches. It then calls the BD carrier loader and the batch map merge for the same
    ''' batches. Pruning comes first so stale entries for these batches are gone before they are
    ''' reloaded.
    ''' </summary>
    Public Sub InvalidarCachePortadoresBatchesDeUniones(idAsunto As Integer, idsUniones As IList(Of Integer))
        If idAsunto <= 0 OrElse idsUniones Is Nothing OrElse idsUniones.Count = 0 Then
            Exit Sub
        End If
        Dim batchesAfectados = ListarBatchNoEpDeUniones(idAsunto, idsUniones)
        If batchesAfectados.Count = 0 Then
            Exit Sub
        End If
        InvalidarCachePortadoresBatches(idAsunto, batchesAfectados)
        ObtenerPortadoresBdMuestreoParaBatches(idAsunto, batchesAfectados)
        FusionarMapaPortadoresBatchAsuntoBatches(idAsunto, batchesAfectados)
    End Sub

    Private Sub InvalidarCachePortadoresBatches(idAsunto As Integer, batches As HashSet(Of String))
        If idAsunto <= 0 OrElse batches Is Nothing OrElse batches.Count = 0 Then
            Exit Sub
        End If

        SyncLock _cachePortadorBdLock
            Dim listaBd As List(Of PortadorBdMuestreoRow) = Nothing
            If _cachePortadorBdAsunto.TryGetValue(idAsunto, listaBd) AndAlso listaBd IsNot Nothing Then
                ' Prunes a copy of the cached list instead of dropping the whole project, so other
                ' batches stay cached and a list already handed out never changes.
                Dim podada As New List(Of PortadorBdMuestreoRow)(listaBd)
                ' Matching uses the HashSet's own comparer.
                podada.RemoveAll(Function(x) batches.Contains(x.BatchNoEp))
                _cachePortadorBdAsunto(idAsunto) = podada
            End If
        End SyncLock

        SyncLock _cachePortadorBatchAsuntoLock
            Dim mapaPortador As Dictionary(Of String, PortadorBatchAsuntoInfo) = Nothing
            If _cachePortadorBatchAsunto.TryGetValue(idAsunto, mapaPortador) AndAlso mapaPortador IsNot Nothing Then
                Dim aQuitar = mapaPortador.Keys.Where(Function(k) batches.Contains(k)).ToList()
                ' The copy keeps the original map's comparer, so key matching in the cache does
                ' not change after pruning; the map is replaced rather than edited in place, the
                ' same way as the list above.
                Dim podado As New Dictionary(Of String, PortadorBatchAsuntoInfo)(mapaPortador, mapaPortador.Comparer)
                For Each clave In aQuitar
                    podado.Remove(clave)
                Next
                _cachePortadorBatchAsunto(idAsunto) = podado
            End If
        End SyncLock
    End Sub

End Module
