' Holds the row limits, batch sizes, shared caches and timing counters for this module, and builds
' the SQL fragments and summary queries for end-percentage marking. Each cache is a module-level
' dictionary keyed by asunto id or by a code, and most are guarded by their own lock object. The
' global cod_end order is loaded lazily once and then shared by IndiceOrdenGlobalCodEnd and
' OrdenarCodEndsCanonicamente. CargarResumenAmbito and CargarResumenAmbitoPorBatch resolve a
' filter and pass it to CargarResumenAmbitoInterno, which picks an isometric, circuit or per-END
' query, binds @a to the asunto id and pivots the result. Phase timings accumulate through
' MedirFase until ReiniciarPerfFasesEnriquecimiento clears them.
Imports MySqlConnector
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Also used as the modulus in the fallback of IndiceOrdenGlobalCodEnd, so unknown codes land
    ''' between Count and Count + 999.
    ''' </summary>
    Public Const LimiteFilasGridMarcaje As Integer = 1000
    ''' <summary>
    ''' Default cap passed to ResolverLimiteAmbitoMarcaje when the circuit summary uses the rollup
    ''' path.
    ''' </summary>
    Public Const LimiteFilasAmbitoCircuito As Integer = 500
    ''' <summary>
    ''' Cap used by ResolverFiltroExtraIsometricos when the filter does not ask for unlimited rows
    ''' and the caller passes no positive limit.
    ''' </summary>
    Public Const LimiteFilasAmbitoIsometrico As Integer = 500

    ''' <summary>Lotes para roll-up / análisis (IN de ids); más pequeños que el detalle pesado.</summary>
    Private Const TamanoLoteUnionesAnalisisEnd As Integer = 800
    ''' <summary>Lotes para el detalle allRows con enriquecimiento en memoria.</summary>
    Private Const TamanoLoteUnionesDetalleMarcaje As Integer = 400
    ''' <summary>Tamaño del chunk cuando el IN enviado a provider_find_for_rows_sql supera el límite.</summary>
    Private Const TamanoChunkEnriquecimientoMarcaje As Integer = 2000

    ''' <summary>Último resultado completo pre-gruporn de <see cref="CargarDetalleMarcajePorEndLongBase"/> para cálculo de progreso.</summary>
    Friend UltimoDetalleLongBaseMarcaje As DataTable = Nothing
    ''' <summary>Clave compacta sin campo taller de la última consulta LONG-BASE ejecutada por el último <see cref="CargarDetalleMarcajePorEndLongBase"/>.</summary>
    Friend UltimoDetalleLongClaveSinCampoTaller As String = ""
    ''' <summary>Clave virtual de portador batch para agrupar todas las utrx de una union en una celda.</summary>
    Private Const ClavePortadorBatchUtRxAgrupado As String = "UTRX"
    Public Const RolMuestreoActivo As String = "activo"
    Public Const RolMuestreoCubierto As String = "cubierto"
    Public Const RolMuestreoConsolidado As String = "consolidado"
    Public Const RolMuestreoCumplido As String = "cumplido"

    ''' <summary>Clave inyectada por <see cref="CargarDetalleMarcajePorEndLongBase"/> por unión.</summary>
    Private Const KeyPwhtAplicablePorUnion As String = "pe_pwht_aplicable_por_union"

    ''' <summary>
    ''' Estado N/D cuando una requisición ha sido sustituida por una U o R posterior (renumbering tras re-muestreo).
    ''' </summary>
    Public Const CodReqSustituidoPorUt As String = "U"
    Public Const CodReqSustituidoPorRx As String = "R"
    Public Const CodReqNoAplicaUnion As String = "·"

    Private _ultimoInfoUtRxPorUnionMarcaje As Dictionary(Of Integer, InfoUtRxUnion)

#Region "Instrumentación de performance"

    ''' <summary>Últimos tiempos de fase (ms) expuestos para diagnóstico externo.</summary>
    Public UltimoPerfDetalleMarcajeSqlMs As Long = -1
    ''' <summary>
    ''' Like the SQL timing above, these start at -1, which is their value until a run writes them.
    ''' </summary>
    Public UltimoPerfDetalleMarcajeEnriquecimientoMs As Long = -1
    Public UltimoPerfDetalleMarcajeFilasLong As Integer = -1
    Public UltimoPerfDetalleMarcajeRnMs As Long = -1

    ''' <summary>
    ''' Accumulated milliseconds per phase name. Code locks on the dictionary itself rather than on
    ''' a separate lock object.
    ''' </summary>
    Private ReadOnly _perfFasesEnriquecimiento As New Dictionary(Of String, Long)(StringComparer.Ordinal)
#End Region

    ''' <summary>
    ''' Keyed by a scope string compared ordinally, and guarded by _cacheRnMuestreoLock below.
    ''' </summary>
    Private ReadOnly _cacheRnMuestreoScope As New Dictionary(Of String, Dictionary(Of String, Integer))(StringComparer.Ordinal)

    Private ReadOnly _cacheRnMuestreoLock As New Object()
#Region "Caché de configuración de batch por asunto"

    ''' <summary>
    ''' Keyed by asunto id. It shares _cacheCodEndsLock with _cacheTienePct100 and
    ''' _cacheCodEndsPct100.
    ''' </summary>
    Private ReadOnly _cacheCodEndsMarcaje As New Dictionary(Of Integer, List(Of String))()
    Private ReadOnly _cacheTienePct100 As New Dictionary(Of Integer, Boolean)()

    ''' <summary>
    ''' Conjunto de cod_end de E4/E5 pre-calculado para un asunto en modo batch (cache).
    ''' Evita ejecutar las subqueries de pct=100 en cada SELECT del LONG-BASE durante el progreso.
    ''' El conjunto es el mismo independientemente del techo de batch, por lo que se cachea junto a _cacheCodEndsMarcaje.
    ''' </summary>
    Private ReadOnly _cacheCodEndsPct100 As New Dictionary(Of Integer, HashSet(Of String))()
    ''' <summary>
    ''' Single lock for all three batch-configuration caches, so related entries can be read or
    ''' written together.
    ''' </summary>
    Private ReadOnly _cacheCodEndsLock As New Object()

    ''' <summary>Caché del orden global canónico de todos los cod_end (cargado una vez por proceso).</summary>
    Private ReadOnly _cacheOrdenGlobalCodEndsLock As New Object()
    ''' <summary>
    ''' Filled only by AsegurarCacheOrdenGlobalCodEnds and read under _cacheOrdenGlobalCodEndsLock.
    ''' </summary>
    Private _cacheOrdenGlobalLista As List(Of String) = Nothing
    ''' <summary>Mapeo cod_end → índice; clave cod_end y safe_cod_end para búsqueda directa.</summary>
    Private _cacheOrdenGlobalIndice As Dictionary(Of String, Integer) = Nothing
    ''' <summary>
    ''' Set when the global-order query returns a table, even an empty one.
    ''' </summary>
    Private _cacheOrdenGlobalCargado As Boolean = False
    ''' <summary>
    ''' Caché de cod_end del LONG-BASE por batch individual (id_asunto → HashSet OrdinalIgnoreCase).
    ''' Evita re-ejecutar subqueries estructuralmente idénticas entre batches durante el batch-progress.
    ''' </summary>
    Private ReadOnly _cacheBatchConjuntoEnsayado As New Dictionary(Of Integer, HashSet(Of String))()
    ''' <summary>
    ''' Guards _cacheBatchConjuntoEnsayado.
    ''' </summary>
    Private ReadOnly _cacheBatchConjuntoLock As New Object()

#End Region

#Region "Caché lote de portadores BD por asunto"

    ''' <summary>
    ''' Pre-pobla _cachePortadorBdAsunto con todos los portadores BD del asunto en una sola query
    ''' indexada por (asunto_id, registro_fase, registro_id).
    ''' </summary>
    Private ReadOnly _cachePortadorBdAsunto As New Dictionary(Of Integer, List(Of PortadorBdMuestreoRow))()

    ''' <summary>
    ''' Guards _cachePortadorBdAsunto.
    ''' </summary>
    Private ReadOnly _cachePortadorBdLock As New Object()

    Private _mapEndUtRxAutoMarcaje As Dictionary(Of Integer, String) = Nothing

    ''' <summary>
    ''' Pre-pobla _cachePortadorBatchAsunto con todos los portadores batch (registros en CSV con batch_no)
    ''' del asunto en una sola query indexada por (tipo_reporte, registro_id, batch_no).
    ''' </summary>
    Private ReadOnly _cachePortadorBatchAsunto As New Dictionary(Of Integer, Dictionary(Of String, PortadorBatchAsuntoInfo))()

    ''' <summary>
    ''' Guards _cachePortadorBatchAsunto.
    ''' </summary>
    Private ReadOnly _cachePortadorBatchAsuntoLock As New Object()

#End Region

#Region "Cache de fechas de informe WDUMP por asunto"

    ''' <summary>
    ''' Cache de fecha_informe por registro WDUMP (tipo_reporte, registro_id).
    ''' </summary>
    Private ReadOnly _cacheFechaInformeAsunto As New Dictionary(Of Integer, Dictionary(Of String, DateTime?))()

    ''' <summary>
    ''' Guards _cacheFechaInformeAsunto.
    ''' </summary>
    Private ReadOnly _cacheFechaInformeLock As New Object()

#End Region

#Region "Caché de id_end por cod_end"

    ''' <summary>
    ''' Case-insensitive keys, so "rt" and "RT" share one entry.
    ''' </summary>
    Private ReadOnly _cacheIdEndPorCod As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Guards _cacheIdEndPorCod.
    ''' </summary>
    Private ReadOnly _cacheIdEndLock As New Object()

#End Region

#Region "Abreviaturas de estado y filtro extra"

    Private Const PctPwhtEspecificacionTt As Decimal = 100D

#End Region

    ''' <summary>
    ''' Keyed by asunto id, holding a pair of strings. It shares _cacheStagingWdumpLock with the
    ''' WDUMP group cache below.
    ''' </summary>
    Private ReadOnly _cacheStagingWdump As New Dictionary(Of Integer, ValueTuple(Of String, String))()
    ''' <summary>
    ''' Keyed case-insensitively by a group string.
    ''' </summary>
    Private ReadOnly _cacheWdumpGrupos As New Dictionary(Of String, ValueTuple(Of String, String))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _cacheStagingWdumpLock As New Object()


    ''' <summary>
    ''' Per-asunto map from one integer id to another. Both this map and the scope-keyed map below
    ''' are guarded by _cacheRnSoldadorLock.
    ''' </summary>
    Private ReadOnly _cacheRnSoldadorAsunto As New Dictionary(Of Integer, Dictionary(Of Integer, Integer))
    Private ReadOnly _cacheRnSoldadorScope As New Dictionary(Of String, Dictionary(Of Integer, Integer))(StringComparer.Ordinal)
    Private ReadOnly _cacheRnSoldadorLock As New Object()

    ''' <summary>
    ''' Call this before a run so that ResumenFasesEnriquecimiento reports only the phases of that
    ''' run.
    ''' </summary>
    Public Sub ReiniciarPerfFasesEnriquecimiento()
        SyncLock _perfFasesEnriquecimiento
            _perfFasesEnriquecimiento.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds to any existing total rather than replacing it, so two calls for "x" with 30 and 40 ms
    ''' leave x=70. A null or empty phase name is ignored.
    ''' </summary>
    Private Sub AnotarFaseEnriquecimiento(fase As String, ms As Long)
        If String.IsNullOrEmpty(fase) Then Return
        SyncLock _perfFasesEnriquecimiento
            Dim acumulado As Long = 0
            _perfFasesEnriquecimiento.TryGetValue(fase, acumulado)
            _perfFasesEnriquecimiento(fase) = acumulado + ms
        End SyncLock
    End Sub

    ''' <summary>
    ''' The time is recorded in Finally, so an action that throws still has its elapsed time counted
    ''' before the exception propagates. A null action records nothing.
    ''' </summary>
    Private Sub MedirFase(fase As String, accion As Action)
        If accion Is Nothing Then Return
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            accion()
        Finally
            sw.Stop()
            AnotarFaseEnriquecimiento(fase, sw.ElapsedMilliseconds)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps only phases of at least 50 ms, largest first, and at most maxFases of them (never
    ''' fewer than 1). For example, {a=120, b=40, c=300} gives "c=300,a=120". The result is empty
    ''' when nothing is recorded or nothing reaches 50 ms.
    ''' </summary>
    Public Function ResumenFasesEnriquecimiento(Optional maxFases As Integer = 6) As String
        SyncLock _perfFasesEnriquecimiento
            If _perfFasesEnriquecimiento.Count = 0 Then Return ""
            Return String.Join(",", _perfFasesEnriquecimiento.
                Where(Function(kv) kv.Value >= 50L).
                OrderByDescending(Function(kv) kv.Value).
                Take(Math.Max(1, maxFases)).
                Select(Function(kv) kv.Key & "=" & kv.Value.ToString(CultureInfo.InvariantCulture)))
        End SyncLock
    End Function

    ''' <summary>
    ''' Looks up the raw code first, then its SafeCodEndCol form, then scans the list, and otherwise
    ''' falls back to a number past the end of the list. A blank code returns 0, the same position
    ''' as the first known code.
    ''' </summary>
    Public Function IndiceOrdenGlobalCodEnd(codEnd As String) As Integer
        Dim cod As String = If(codEnd, "").Trim()
        If cod = "" Then Return 0
        AsegurarCacheOrdenGlobalCodEnds()
        SyncLock _cacheOrdenGlobalCodEndsLock
            Dim idx As Integer
            If _cacheOrdenGlobalIndice.TryGetValue(cod, idx) Then Return idx
            Dim safeCod As String = SafeCodEndCol(cod)
            If _cacheOrdenGlobalIndice.TryGetValue(safeCod, idx) Then Return idx
            For i As Integer = 0 To _cacheOrdenGlobalLista.Count - 1
                If String.Equals(SafeCodEndCol(_cacheOrdenGlobalLista(i)), safeCod, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            ' Mod binds tighter than +, so this is Count + (hash Mod 1000). With 40 known codes,
            ' an unknown code gets a value from 40 to 1039 and sorts after every known one.
            Return _cacheOrdenGlobalLista.Count + Math.Abs(safeCod.GetHashCode()) Mod LimiteFilasGridMarcaje
        End SyncLock
    End Function

    ''' <summary>
    ''' Trims each code, drops blanks and removes case-insensitive duplicates, keeping the first
    ''' spelling. For example, " RT", "rt", "UT" gives "RT" and "UT", ordered by the global order
    ''' and then by name.
    ''' </summary>
    Public Function OrdenarCodEndsCanonicamente(codEnds As IEnumerable(Of String)) As List(Of String)
        ' Loads the cache before sorting. The comparator still calls IndiceOrdenGlobalCodEnd,
        ' which takes the lock on every comparison.
        AsegurarCacheOrdenGlobalCodEnds()
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim lista As New List(Of String)()
        If codEnds IsNot Nothing Then
            For Each item As String In codEnds
                Dim cod As String = If(item, "").Trim()
                If cod <> "" AndAlso vistos.Add(cod) Then
                    lista.Add(cod)
                End If
            Next
        End If
        lista.Sort(Function(a As String, b As String)
                       Dim ia As Integer = IndiceOrdenGlobalCodEnd(a)
                       Dim ib As Integer = IndiceOrdenGlobalCodEnd(b)
                       If ia <> ib Then Return ia.CompareTo(ib)
                       ' The name tie-break gives a stable order for codes with the same index,
                       ' such as two unknown codes whose hashes collide modulo 1000.
                       Return String.Compare(a, b, StringComparison.OrdinalIgnoreCase)
                   End Function)
        Return lista
    End Function

    Private Sub AsegurarCacheOrdenGlobalCodEnds()
        SyncLock _cacheOrdenGlobalCodEndsLock
            ' Loaded once per process and never cleared here. An empty result still counts as
            ' loaded, so later calls do not query again; a null result is retried on the next call.
            If _cacheOrdenGlobalCargado Then Return
            _cacheOrdenGlobalLista = New List(Of String)()
            _cacheOrdenGlobalIndice = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            ' orden is cast to a number so that "10" sorts after "9". id_end and then cod_end
            ' break ties, matching SqlOrderByGstprWmEnd.
            Dim sql As String = "SELECT cod_end FROM gstpr_wm_end ORDER BY CAST(orden AS UNSIGNED), id_end, cod_end"
            ' The empty lambda binds no parameters because the query has none.
            Dim dt As DataTable = EjecutarConsulta(sql, Sub(cmd As MySqlCommand)
                                                        End Sub, 0)
            If dt IsNot Nothing Then
                _cacheOrdenGlobalCargado = True
                For i As Integer = 0 To dt.Rows.Count - 1
                    ' Rows with a blank cod_end are skipped, but i still counts them, so the
                    ' stored indices are row positions and may have gaps.
                    Dim cod As String = Convert.ToString(dt.Rows(i)("cod_end"), CultureInfo.InvariantCulture).Trim()
                    If cod <> "" Then
                        _cacheOrdenGlobalLista.Add(cod)
                        ' On duplicates the first row wins, for both the raw key and the safe key.
                        If Not _cacheOrdenGlobalIndice.ContainsKey(cod) Then
                            _cacheOrdenGlobalIndice(cod) = i
                        End If
                        Dim safeCod As String = SafeCodEndCol(cod)
                        If Not _cacheOrdenGlobalIndice.ContainsKey(safeCod) Then
                            _cacheOrdenGlobalIndice(safeCod) = i
                        End If
                    End If
                Next
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' A limit of zero or less gives no clause, meaning no cap. A limit of 500 gives " LIMIT 500".
    ''' </summary>
    Private Function SqlLimitFilas(limite As Integer) As String
        If limite <= 0 Then Return ""
        Return " LIMIT " & limite.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Same ordering as the query that loads the global cache. Keep the two in step so that grids
    ''' and the canonical sort agree.
    ''' </summary>
    Private Function SqlOrderByGstprWmEnd(Optional enAlias As String = "en") As String
        Return "ORDER BY CAST(" & enAlias & ".orden AS UNSIGNED), " & enAlias & ".id_end, " & enAlias & ".cod_end"
    End Function

    ''' <summary>
    ''' Drops the id_end tie-break, ordering only by numeric orden and then by code.
    ''' </summary>
    Private Function SqlOrderByGstprWmEndCodOnly(Optional enAlias As String = "en") As String
        Return "ORDER BY CAST(" & enAlias & ".orden AS UNSIGNED), " & enAlias & ".cod_end"
    End Function

    ''' <summary>
    ''' A rule matches when it has no union type, has the same type id, or names a type whose
    ''' trimmed upper-case name equals the union's type name. Different ids with the same name
    ''' therefore count as equal. Both aliases are concatenated into the SQL text as they are.
    ''' </summary>
    Private Function SqlCondReglaTipoUnionCoincide(Optional aliasRegla As String = "r", Optional aliasUnionG As String = "g") As String
        Return " AND (" & aliasRegla & ".id_tipo_union IS NULL OR " & aliasRegla & ".id_tipo_union = " & aliasUnionG & ".tipo_union OR EXISTS (SELECT 1 FROM gstpr_iso_tipo_union tu_r INNER JOIN gstpr_iso_tipo_union tu_g ON tu_g.id_tipo_union = " & aliasUnionG & ".tipo_union AND UPPER(TRIM(tu_r.tipo_union)) = UPPER(TRIM(tu_g.tipo_union)) WHERE tu_r.id_tipo_union = " & aliasRegla & ".id_tipo_union))"
    End Function

    ''' <summary>
    ''' Ranks rules by which criteria they set, in the fixed priority specification, type, location,
    ''' diameter, material, with the lowest rule id last. The ranking is lexicographic, not a count,
    ''' so a rule with only a specification beats one with type, location, diameter and material.
    ''' When aliasUnionG is given, an exact specification match ranks above everything else.
    ''' </summary>
    Private Function SqlOrderByReglaPrioridadEspecificidad(Optional aliasRegla As String = "r", Optional aliasUnionG As String = "") As String
        Dim prefijo As String = ""
        If Not String.IsNullOrWhiteSpace(aliasUnionG) Then
            prefijo = "(CASE WHEN " & aliasRegla & ".id_especificacion = " & aliasUnionG & ".cod_especificacion THEN 1 ELSE 0 END) DESC, "
        End If
        Return prefijo & "(CASE WHEN " & aliasRegla & ".id_especificacion IS NOT NULL THEN 1 ELSE 0 END) DESC, (CASE WHEN " & aliasRegla & ".id_tipo_union IS NOT NULL THEN 1 ELSE 0 END) DESC, (CASE WHEN " & aliasRegla & ".id_ubicacion IS NOT NULL THEN 1 ELSE 0 END) DESC, (CASE WHEN " & aliasRegla & ".id_diametro IS NOT NULL THEN 1 ELSE 0 END) DESC, (CASE WHEN " & aliasRegla & ".id_material IS NOT NULL THEN 1 ELSE 0 END) DESC, " & aliasRegla & ".id_especificacion_porc_end ASC"
    End Function

    ''' <summary>
    ''' The regla_ prefix keeps the rule's criteria distinct from union columns of the same name in
    ''' the same SELECT.
    ''' </summary>
    Private Function SqlExprColumnasReglaPrioridad(Optional aliasRegla As String = "r") As String
        Return aliasRegla & ".id_especificacion AS regla_id_especificacion, " & aliasRegla & ".id_tipo_union AS regla_id_tipo_union, " & aliasRegla & ".id_ubicacion AS regla_id_ubicacion, " & aliasRegla & ".id_diametro AS regla_id_diametro, " & aliasRegla & ".id_material AS regla_id_material"
    End Function

    ''' <summary>
    ''' A rule with no material applies to every material.
    ''' </summary>
    Private Function SqlCondReglaMaterialCoincide(Optional aliasRegla As String = "r", Optional aliasUnionG As String = "g") As String
        Return " AND (" & aliasRegla & ".id_material IS NULL OR " & aliasRegla & ".id_material = " & aliasUnionG & ".material)"
    End Function

    Private Function SqlCondLikeCodIsometricoMarcaje(columnaIso As String, codIsometrico As String) As String
        ' Spaces become underscores on both sides (SqlLit doubles the quotes). Since "_" in LIKE
        ' matches any single character, "A B" and "A_B" find each other.
        Dim patron As String = If(codIsometrico, "").Trim().Replace(" "c, "_"c)
        ' A blank isometric code adds no condition, so the caller's query is unchanged. "A B"
        ' becomes the pattern "%A_B%".
        If patron = "" Then Return ""
        Return " AND REPLACE(" & columnaIso & ", ' ', '_') LIKE " & SqlLit("%" & patron & "%")
    End Function

    ''' <summary>
    ''' In strict mode a rule matches when it has no specification or the same one. In relaxed mode
    ''' a rule with no specification applies only when no undeleted rule for the same asunto and END
    ''' names the union's specification. For example, if rule R1 has spec 7 and rule R2 has none, R2
    ''' is excluded for spec-7 unions but still covers spec-8 unions.
    ''' </summary>
    Private Function SqlCondReglaEspecificacionMarcaje(Optional aliasRegla As String = "r", Optional aliasUnionG As String = "g", Optional relajarSiSinReglaEsp As Boolean = False) As String
        Dim colEsp As String = aliasUnionG & ".cod_especificacion"
        Dim condIgual As String = aliasRegla & ".id_especificacion = " & colEsp
        Dim condNula As String = aliasRegla & ".id_especificacion IS NULL"
        If Not relajarSiSinReglaEsp Then
            Return " AND (" & condNula & " OR " & condIgual & ")"
        End If
        Return " AND (" & condIgual & " OR (" & condNula & " AND NOT EXISTS (SELECT 1 FROM dodom_especificacion_porcentaje_end r2 WHERE r2.f_eliminar IS NULL AND r2.id_asunto = " & aliasRegla & ".id_asunto AND r2.id_end = " & aliasRegla & ".id_end AND r2.id_especificacion = " & colEsp & ")))"
    End Function

    ''' <summary>
    ''' Exact match on the trimmed code. The surrounding query must alias gstpr_wm_end as en.
    ''' </summary>
    Private Function SqlFiltroCodEndMarcajeDetalle(f As FiltroMarcajeEnd) As String
        If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.CodEnd) Then Return ""
        Return " AND en.cod_end = " & SqlLit(f.CodEnd.Trim())
    End Function

    ''' <summary>
    ''' Opens its own connection and closes it in Finally, even when the query throws. It is true
    ''' when any configuration row for the asunto has a mode other than 'NINGUNO'.
    ''' </summary>
    Public Function TieneConfigBatch(idAsunto As Integer) As Boolean
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM DodoM_asunto_porcentaje_end_config WHERE id_asunto = @a AND modo_batch <> 'NINGUNO'", cn.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0
            End Using
        Finally
            cn.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Passes an empty batch number to ResolverFiltroMarcaje, which is all that distinguishes it
    ''' from the batch variant below.
    ''' </summary>
    Public Function CargarResumenAmbito(idAsunto As Integer, Optional idContratoUnidad As Integer = 0, Optional codIsometrico As String = "", Optional codEnd As String = "", Optional limiteFilas As Integer = 0, Optional fm As FiltroMarcajeEnd = Nothing) As DataTable
        Dim f As FiltroMarcajeEnd = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, "", codEnd)
        Return CargarResumenAmbitoInterno(idAsunto, f, limiteFilas)
    End Function

    Public Function CargarResumenAmbitoPorBatch(idAsunto As Integer, batchNo As String, Optional idContratoUnidad As Integer = 0, Optional codIsometrico As String = "", Optional codEnd As String = "", Optional limiteFilas As Integer = 0, Optional fm As FiltroMarcajeEnd = Nothing) As DataTable
        ' batchNo is trimmed here, so it must not be Nothing.
        Dim f As FiltroMarcajeEnd = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo.Trim(), codEnd)
        Return CargarResumenAmbitoInterno(idAsunto, f, limiteFilas)
    End Function

    ''' <summary>
    ''' Isometric view takes precedence over circuit view when both flags are set. Otherwise the
    ''' per-END summary is built.
    ''' </summary>
    Private Function CargarResumenAmbitoInterno(idAsunto As Integer, f As FiltroMarcajeEnd, limiteFilas As Integer) As DataTable
        If f IsNot Nothing Then
            f = f.CopiaAmbitoSuperiorMarcaje()
        End If
        Dim resultado As DataTable
        If f IsNot Nothing AndAlso f.VerIsometricos Then
            If PreferirMarcajeAmbitoIsometricoRollup(f) Then
                ' The isometric rollup always receives a limit of 0, regardless of limiteFilas,
                ' together with the long timeout.
                Dim limiteRollup As Integer = 0
                Dim dtRollup As DataTable = EjecutarConsulta(SqlResumenAmbitoIsometricoDesdeAmbitoEstado(idAsunto, f, limiteRollup), Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), TimeoutConsultaPeSinLimiteSeg)
                AlinearAggAmbitoIsometricoTtBundle(dtRollup)
                resultado = PivotAmbitoPorIsometrico(ResolverCodEndsAmbitoPivot(idAsunto, dtRollup), dtRollup)
            Else
                Dim filtroExtra As String = ResolverFiltroExtraIsometricos(idAsunto, f, limiteFilas)
                ' The long timeout is used when the query is unbounded, either because unlimited
                ' rows were requested or because no top-N filter came back. Otherwise 0 is passed.
                Dim timeout As Integer = If(f.SinLimiteFilas OrElse filtroExtra = "", TimeoutConsultaPeSinLimiteSeg, 0)
                Dim dt As DataTable = EjecutarConsulta(SqlResumenAmbitoIsometrico(idAsunto, f, filtroExtra), Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), timeout)
                resultado = PivotAmbitoPorIsometrico(ResolverCodEndsAmbitoPivot(idAsunto, dt), dt)
            End If
        ElseIf f IsNot Nothing AndAlso f.VerCircuitos Then
            If PreferirMarcajeAmbitoCircuitoRollup(f) Then
                ' Unlike the isometric rollup, the circuit rollup honours the caller's limit, with
                ' 500 as its default.
                Dim limiteRollup As Integer = ResolverLimiteAmbitoMarcaje(f, limiteFilas, LimiteFilasAmbitoCircuito)
                Dim dtRollup As DataTable = EjecutarConsulta(SqlResumenAmbitoCircuitoDesdeAmbitoEstado(idAsunto, f, limiteRollup), Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
                resultado = PivotAmbitoPorCircuito(ResolverCodEndsAmbitoPivot(idAsunto, dtRollup), dtRollup)
            Else
                Dim filtroExtra As String = ResolverFiltroExtraCircuitos(idAsunto, f, limiteFilas)
                Dim timeout As Integer = If(f.SinLimiteFilas OrElse filtroExtra = "", TimeoutConsultaPeSinLimiteSeg, 0)
                Dim dt As DataTable = EjecutarConsulta(SqlResumenAmbitoCircuito(idAsunto, f, filtroExtra), Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), timeout)
                resultado = PivotAmbitoPorCircuito(ResolverCodEndsAmbitoPivot(idAsunto, dt), dt)
            End If
        Else
            Dim sql As String
            ' The first matching case wins: batch-only filter, then the fast per-END query, then
            ' the rollup, then the full query.
            If SoloFiltroBatchAmbito(f) Then
                sql = SqlResumenAmbitoPorBatchRapido(idAsunto, f.BatchNo.Trim())
            ElseIf UsarResumenAmbitoPorEndRapido(f) Then
                sql = SqlResumenAmbitoPorEndRapido(idAsunto)
            ElseIf PreferirMarcajeAmbitoPorEndRollup(f) Then
                sql = SqlResumenAmbitoPorEndDesdeAmbitoEstado(idAsunto, f, limiteFilas)
            Else
                sql = SqlResumenAmbitoPorEnd(idAsunto, f, limiteFilas)
            End If
            ' Only @a is bound as a parameter. All other filter values are already written into
            ' the SQL text.
            resultado = EjecutarConsulta(sql, Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' True when any narrowing criterion is set. Such a filter is already small enough that no
    ''' top-N restriction is added. A null filter gives False.
    ''' </summary>
    Private Function AmbitoMarcajeAcotadoParaPivot(f As FiltroMarcajeEnd) As Boolean
        If f Is Nothing Then Return False
        Return f.IdContratoUnidad > 0 OrElse Not String.IsNullOrWhiteSpace(f.NombreTecnico) OrElse Not String.IsNullOrWhiteSpace(f.CodIsometrico) OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) OrElse f.SoloConProduccion OrElse f.FiltrarFechaProduccion
    End Function

    ''' <summary>
    ''' Builds an IN list of the top isometrics so that an unfiltered pivot stays within the limit.
    ''' The limit is 0 when unlimited rows are requested, otherwise the caller's positive limit,
    ''' otherwise 500. No restriction is added when a specific isometric is requested or the filter
    ''' is already narrow.
    ''' </summary>
    Private Function ResolverFiltroExtraIsometricos(idAsunto As Integer, f As FiltroMarcajeEnd, limiteFilas As Integer) As String
        Dim limite As Integer
        If f IsNot Nothing AndAlso f.SinLimiteFilas Then
            limite = 0
        ElseIf limiteFilas > 0 Then
            limite = limiteFilas
        Else
            limite = LimiteFilasAmbitoIsometrico
        End If
        If limite <= 0 OrElse Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then Return ""
        If AmbitoMarcajeAcotadoParaPivot(f) Then Return ""
        Dim filtros As String = FiltrosMarcajeSql(f)
        Dim dt As DataTable = EjecutarConsulta(SqlTopIsometricosMarcaje(idAsunto, filtros, limite), Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ""
        Dim ids As New List(Of String)()
        For Each row As DataRow In dt.Rows
            ' Each id goes through an integer conversion and invariant formatting, so only digits
            ' reach the IN list.
            ids.Add(Convert.ToInt32(row("id_isometrico"), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
        Next
        If ids.Count = 0 Then Return ""
        ' The main query must alias the union table as u for this condition to apply.
        Return " AND u.id_isometrico IN (" & String.Join(",", ids) & ")"
    End Function

End Module
