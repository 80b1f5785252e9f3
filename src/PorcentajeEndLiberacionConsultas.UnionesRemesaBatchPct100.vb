' Builds and runs the MySQL queries that limit the END marking detail to the welds of a batch, a
' scope (alcance), a remesa or an informe. It also keeps per-asunto caches of the END codes whose
' required percentage is 100 or more. A key built from the resolved filter is compared with the
' key of the stored long table (UltimoDetalleLongBaseMarcaje). When the two match, the detail is
' re-pivoted in memory instead of being queried again. The scoped_uniones CTE builders produce
' text that the listing functions prefix with WITH. The 100% caches share _cacheCodEndsLock and
' are filled either by their own queries or by values read elsewhere and passed in.
Imports MySqlConnector
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Timeout in seconds for the scope listings and the 100% existence check; the other queries
    ''' here pass 0 to EjecutarConsulta instead.
    ''' </summary>
    Private Const TimeoutConsultaPeSeg As Integer = 120

    ''' <summary>¿El filtro de marcaje acota el detalle (unión/estructura sobre <b>gstpr_wm_uniones</b>)?</summary>
    Private Function TieneFiltroUnionMarcajeSql(f As FiltroMarcajeEnd) As Boolean
        ' Returns True at the first field that narrows the welds. A Nothing filter, or one with
        ' all IDs at zero, all strings blank and both flags off, gives False. FechaProduccion on
        ' its own does not count; only FiltrarFechaProduccion does.
        If f Is Nothing Then Return False
        If f.IdContratoUnidad > 0 Then Return True
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then Return True
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then Return True
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then Return True
        If Not String.IsNullOrWhiteSpace(f.BatchNo) Then Return True
        If Not String.IsNullOrWhiteSpace(f.CodCircuito) Then Return True
        If f.SoloConProduccion Then Return True
        If f.FiltrarFechaProduccion Then Return True
        If f.IdEndRemesaFiltro > 0 OrElse f.IdEndInformeFiltro > 0 OrElse f.IdAlcanceFiltro > 0 Then Return True
        Return False
    End Function

    ''' <summary>Clave de caché de la larga <b>sin</b> filtro campo/taller (refresco en memoria al cambiar solo estado/ENDs).</summary>
    Public Function ClaveCargaDetalleMarcajeEnd(idAsunto As Integer, codEnd As String, codIsometrico As String, batchNo As String,
                                               idContratoUnidad As Integer, soloSugeridas As Boolean, soloBatchPend As Boolean, limiteFilas As Integer,
                                               fm As FiltroMarcajeEnd) As String
        ' The key is built from the resolved filter rather than from fm, the same way
        ' CargarDetalleMarcajeEndSoloCampoTaller resolves it, so equal arguments give equal keys.
        Dim familia = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo, codEnd)
        Return ClaveDetalleMarcajeSinCampoTaller(idAsunto, familia, codEnd, codIsometrico, batchNo, idContratoUnidad, soloSugeridas, soloBatchPend, limiteFilas)
    End Function

    ''' <summary>Misma firma textual que detalle campo/taller, pero con el filtro ya sin NombreTecnico.</summary>
    Friend Function ClaveDetalleMarcajeSinCampoTaller(idAsunto As Integer, f As FiltroMarcajeEnd, codEnd As String, codIsometrico As String, batchNo As String,
                                                     idContratoUnidad As Integer, soloSugeridas As Boolean, soloBatchPend As Boolean, limiteFilas As Integer) As String
        ' A Nothing filter is replaced by a new one that carries only idAsunto, so the key reads
        ' defaults instead of failing; otherwise the filter fields come from the copy returned by
        ' CopiaAmbitoSuperiorMarcaje.
        Dim base As FiltroMarcajeEnd = If(f Is Nothing, New FiltroMarcajeEnd() With {.IdAsunto = idAsunto}, f.CopiaAmbitoSuperiorMarcaje())
        ' Fields are joined with '|' in a fixed order. Strings are trimmed, and & "" turns Nothing
        ' into empty text. Numbers and booleans use invariant culture and the date uses
        ' yyyy-MM-dd, so the key does not depend on machine culture. Example: idAsunto 12, codEnd
        ' " RT ", empty codes, contract 0, both flags False and limit 500 gives a key that starts
        ' "12|RT|||0|False|False|500|". Reordering fields breaks matching against keys already
        ' stored.
        Return idAsunto.ToString(CultureInfo.InvariantCulture) & "|" & (codEnd & "").Trim() & "|" & (codIsometrico & "").Trim() & "|" & (batchNo & "").Trim() & "|" & idContratoUnidad.ToString(CultureInfo.InvariantCulture) & "|" & soloSugeridas.ToString(CultureInfo.InvariantCulture) & "|" & soloBatchPend.ToString(CultureInfo.InvariantCulture) & "|" & limiteFilas.ToString(CultureInfo.InvariantCulture) & "|" & base.IdContratoUnidad.ToString(CultureInfo.InvariantCulture) & "|" & (base.NombreTecnico & "").Trim() & "|" & (base.CodIsometrico & "").Trim() & "|" & (base.CodCircuito & "").Trim() & "|" & (base.CodEnd & "").Trim() & "|" & (base.BatchNo & "").Trim() & "|" & base.SoloConProduccion.ToString(CultureInfo.InvariantCulture) & "|" & base.FiltrarFechaProduccion.ToString(CultureInfo.InvariantCulture) & "|" & base.FechaProduccion.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "|" & base.IdEndRemesaFiltro.ToString(CultureInfo.InvariantCulture) & "|" & base.IdEndInformeFiltro.ToString(CultureInfo.InvariantCulture) & "|" & base.IdAlcanceFiltro.ToString(CultureInfo.InvariantCulture) & "|" & base.RemesaInformeIgnorarFiltrosGenerales.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An in-memory refresh is allowed only when a non-empty long table is held and its stored key
    ''' equals this key ordinally, which means case-sensitive; a blank key never matches.
    ''' </summary>
    Friend Function PuedeRefrescarDetalleCampoTallerEnMemoria(clave As String) As Boolean
        Return UltimoDetalleLongBaseMarcaje IsNot Nothing AndAlso UltimoDetalleLongBaseMarcaje.Rows.Count > 0 AndAlso
            Not String.IsNullOrWhiteSpace(clave) AndAlso
            StringComparer.Ordinal.Equals(UltimoDetalleLongClaveSinCampoTaller, clave)
    End Function

    ''' <summary>Pivot desde una tabla larga <b>ya enriquecida</b> (mismas columnas que <see cref="CargarDetalleMarcajeEnd"/> justo antes del pivot).</summary>
    Friend Function PivotarDetalleMarcajeDesdeLong(idAsunto As Integer, dtLong As DataTable, f As FiltroMarcajeEnd,
                                                  batchNo As String, soloSugeridas As Boolean, soloBatchPend As Boolean,
                                                  limiteFilas As Integer) As DataTable
        ' A missing or empty input returns a table with no columns. The empty-view path below
        ' still pivots, so it returns the END column layout.
        If dtLong Is Nothing OrElse dtLong.Rows.Count = 0 Then Return New DataTable()

        ' The asunto's END codes are read once and given to both the pivot and the final filter,
        ' so both work on the same column list.
        Dim colsEndOrdenDescartado = CargarCodEndsMarcajeAsunto(idAsunto)
        Dim dtLongVista = FiltrarLongDetalleVistaMarcaje(dtLong, f)
        ' When the view filter leaves no rows, the empty table is pivoted so callers still get the
        ' END columns; sampling roles and the final filter are skipped.
        If dtLongVista.Rows.Count = 0 Then
            Return PivotDetalleMarcajeEnd(idAsunto, dtLongVista, colsEndOrdenDescartado)
        End If

        ' Roles are assigned after view filtering and before pivoting, so they are computed only
        ' over the long rows that will be shown.
        AsignarRolesMuestreoDetalleMarcaje(dtLongVista, idAsunto, True)
        Dim dt = PivotDetalleMarcajeEnd(idAsunto, dtLongVista, colsEndOrdenDescartado)
        ' Batch, suggested-only, batch-pending and row-limit restrictions act on the pivoted
        ' table, after the pivot.
        Return FiltrarPivotDetalleVistaMarcaje(dt, idAsunto, f, batchNo, soloSugeridas, soloBatchPend, limiteFilas, colsEndOrdenDescartado)
    End Function

    ''' <summary>Refresco solo de columnas campo/taller en memoria (sin volver a SQL). Usa <see cref="UltimoDetalleLongBaseMarcaje"/>.</summary>
    Public Function CargarDetalleMarcajeEndSoloCampoTaller(
        idAsunto As Integer,
        codEnd As String,
        codIsometrico As String,
        batchNo As String,
        idContratoUnidad As Integer,
        soloSugeridas As Boolean,
        soloBatchPend As Boolean,
        limiteFilas As Integer,
        fm As FiltroMarcajeEnd,
        claveSinCampoTaller As String) As DataTable

        ' Returns Nothing, not an empty table, when the key does not match the stored long table;
        ' callers must take Nothing to mean that a SQL reload is needed.
        If Not PuedeRefrescarDetalleCampoTallerEnMemoria(claveSinCampoTaller) Then Return Nothing

        Dim familia = ResolverFiltroMarcaje(idAsunto, fm, idContratoUnidad, codIsometrico, batchNo, codEnd)
        ' The timing covers only filtering, roles and pivot. The SQL and RN counters are set to 0
        ' because no query runs, and the row count is taken from the stored long table, not from
        ' the result.
        Dim swp = System.Diagnostics.Stopwatch.StartNew()
        Dim dt As DataTable = PivotarDetalleMarcajeDesdeLong(idAsunto, UltimoDetalleLongBaseMarcaje, familia, batchNo, soloSugeridas, soloBatchPend, limiteFilas)
        swp.Stop()
        UltimoPerfDetalleMarcajeSqlMs = 0L
        UltimoPerfDetalleMarcajeEnriquecimientoMs = swp.ElapsedMilliseconds
        UltimoPerfDetalleMarcajeFilasLong = UltimoDetalleLongBaseMarcaje.Rows.Count
        UltimoPerfDetalleMarcajeRnMs = 0L
        Return dt
    End Function

    ''' <summary>Condición <c>EXISTS</c> sobre la unión por alcance, remesa o informe.</summary>
    Private Function SqlFiltroUnionRemesaInformeDetalle(f As FiltroMarcajeEnd, Optional aliasUnion As String = "u") As String
        ' Order of precedence is alcance, then remesa, then informe, and only one EXISTS is
        ' emitted even when several IDs are set. Example: IdAlcanceFiltro 0 and IdEndRemesaFiltro
        ' 7 give a remesa clause comparing id_end_remesa = 7. With no filter, or all IDs at zero,
        ' the result is "", which leaves the caller's WHERE unchanged.
        If f Is Nothing Then Return ""
        If f.IdAlcanceFiltro > 0 Then
            ' aliasUnion must be the alias of gstpr_wm_uniones in the enclosing query. IDs are
            ' inlined as invariant integers, and deleted link rows or deleted alcance headers do
            ' not qualify.
            Return $" AND EXISTS (SELECT 1 FROM DodoM_porcentaje_end_alcance_union au INNER JOIN DodoM_porcentaje_end_alcance cab ON cab.id_alcance = au.id_alcance AND cab.f_eliminar IS NULL WHERE au.f_eliminar IS NULL AND au.id_union = {aliasUnion}.id_union AND au.id_alcance = {f.IdAlcanceFiltro.ToString(CultureInfo.InvariantCulture)})"
        ElseIf f.IdEndRemesaFiltro > 0 Then
            ' The remesa and informe clauses use the same requeridos join and differ only in the
            ' column compared; a deleted row on either side of the link excludes it.
            Return $" AND EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_ri INNER JOIN gstpr_wm_end_requeridos_r_i ri_ri ON ri_ri.id_end_requerido = rq_ri.id_end_requerido AND ri_ri.f_eliminar IS NULL WHERE rq_ri.f_eliminar IS NULL AND rq_ri.id_union = {aliasUnion}.id_union AND ri_ri.id_end_remesa = {f.IdEndRemesaFiltro.ToString(CultureInfo.InvariantCulture)})"
        ElseIf f.IdEndInformeFiltro > 0 Then
            Return $" AND EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_ri INNER JOIN gstpr_wm_end_requeridos_r_i ri_ri ON ri_ri.id_end_requerido = rq_ri.id_end_requerido AND ri_ri.f_eliminar IS NULL WHERE rq_ri.f_eliminar IS NULL AND rq_ri.id_union = {aliasUnion}.id_union AND ri_ri.id_end_informe = {f.IdEndInformeFiltro.ToString(CultureInfo.InvariantCulture)})"
        End If
        Return ""
    End Function

    ''' <summary>CTE <c>scoped_uniones</c> con el mismo ámbito que el detalle pivotado (alcance o remesa/informe).</summary>
    Private Function SqlScopedUnionesRemesaInformeSolo(
        idAsunto As Integer,
        f As FiltroMarcajeEnd,
        Optional limiteFilas As Integer = 0) As String

        ' Uses the same precedence as SqlFiltroUnionRemesaInformeDetalle; an empty return tells
        ' the listing functions to skip the query.
        If f Is Nothing Then Return ""
        Dim a = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' LimiteUnionesScopeDetalleMarcaje decides the effective cap. When it is positive, rows
        ' are ordered by isometric and weld code before LIMIT, so the same first welds are kept on
        ' every call.
        Dim lim = LimiteUnionesScopeDetalleMarcaje(f, limiteFilas)
        Dim sufLim = If(lim > 0, $" ORDER BY i.cod_isometrico, u.cod_union LIMIT {lim.ToString(CultureInfo.InvariantCulture)}", "")

        ' The alcance path also requires the header to belong to the asunto. Both paths drop
        ' deleted welds, annulled welds (a null f_anular counts as not annulled) and isometrics of
        ' other asuntos.
        If f.IdAlcanceFiltro > 0 Then
            Return $"
scoped_uniones AS (
  SELECT DISTINCT u.id_union, i.cod_isometrico, u.cod_union
  FROM DodoM_porcentaje_end_alcance_union au
  INNER JOIN DodoM_porcentaje_end_alcance cab
    ON cab.id_alcance = au.id_alcance AND cab.f_eliminar IS NULL AND cab.id_asunto = {a}
  INNER JOIN gstpr_wm_uniones u
    ON u.id_union = au.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = {a}
  WHERE au.f_eliminar IS NULL AND au.id_alcance = {f.IdAlcanceFiltro.ToString(CultureInfo.InvariantCulture)}{sufLim}
)"
        End If

        ' Only one of remesa or informe reaches the condition. With neither set and no alcance,
        ' the function returns "" even though f is not Nothing.
        Dim riCond As String = ""
        If f.IdEndRemesaFiltro > 0 Then
            riCond = $" AND ri.id_end_remesa = {f.IdEndRemesaFiltro.ToString(CultureInfo.InvariantCulture)}"
        ElseIf f.IdEndInformeFiltro > 0 Then
            riCond = $" AND ri.id_end_informe = {f.IdEndInformeFiltro.ToString(CultureInfo.InvariantCulture)}"
        Else
            Return ""
        End If

        ' DISTINCT collapses a weld reached through several requeridos rows, such as one per END,
        ' into a single row.
        Return $"
scoped_uniones AS (
  SELECT DISTINCT u.id_union, i.cod_isometrico, u.cod_union
  FROM gstpr_wm_end_requeridos rq
  INNER JOIN gstpr_wm_end_requeridos_r_i ri
    ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL
  INNER JOIN gstpr_wm_uniones u
    ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = {a}
  WHERE rq.f_eliminar IS NULL{riCond}{sufLim}
)"
    End Function

    ''' <summary>CTE <c>scoped_uniones</c> restringida a las filas batch del lote (pestaña BATCH NO).</summary>
    Private Function SqlScopedUnionesBatchSolo(
        idAsunto As Integer,
        batchNo As String,
        Optional codEnd As String = "",
        Optional limiteFilas As Integer = 0) As String

        ' A non-positive asunto or a blank batch number gives "", and the listing function then
        ' returns an empty list.
        If idAsunto <= 0 OrElse String.IsNullOrWhiteSpace(batchNo) Then Return ""
        Dim a = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' Here limiteFilas is applied directly; the remesa/informe builder instead passes it
        ' through LimiteUnionesScopeDetalleMarcaje.
        Dim sufLim = If(limiteFilas > 0, $" ORDER BY i.cod_isometrico, u.cod_union LIMIT {limiteFilas.ToString(CultureInfo.InvariantCulture)}", "")
        Dim sufEnd = ""
        ' An optional END code narrows the batch rows to that END. Both codEnd and batchNo are
        ' trimmed before SqlLit inlines them.
        If Not String.IsNullOrWhiteSpace(codEnd) Then
            sufEnd = $" AND EXISTS (SELECT 1 FROM gstpr_wm_end en_b WHERE en_b.id_end = bh.id_end AND en_b.cod_end = {SqlLit(codEnd.Trim())})"
        End If
        ' A weld is in scope when it is linked to a non-deleted batch of this asunto whose
        ' batch_no_ep matches.
        Return $"
scoped_uniones AS (
  SELECT DISTINCT u.id_union, i.cod_isometrico, u.cod_union
  FROM DodoM_porcentaje_end_batch bh
  INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch
  INNER JOIN gstpr_wm_uniones u
    ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0
  INNER JOIN gstpr_wm_isometricos i
    ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = {a}
  WHERE bh.id_asunto = {a} AND bh.f_eliminar IS NULL AND bh.batch_no_ep = {SqlLit(batchNo.Trim())}{sufEnd}{sufLim}
)"
    End Function


    Private Function ListarUnionesRemesaInformeMarcaje(idAsunto As Integer, f As FiltroMarcajeEnd) As List(Of Integer)
        ' Needs TieneFiltroRemesaInformeDetalle. Passing 0 as limiteFilas still leaves any cap to
        ' LimiteUnionesScopeDetalleMarcaje.
        If f Is Nothing OrElse Not f.TieneFiltroRemesaInformeDetalle Then Return New List(Of Integer)()
        Dim scopeU = SqlScopedUnionesRemesaInformeSolo(idAsunto, f, 0)
        If scopeU = "" Then Return New List(Of Integer)()
        ' The outer ORDER BY matches the CTE's order, so IDs come back by isometric and then by
        ' weld code.
        Dim dt = EjecutarConsulta("WITH " & scopeU & " SELECT id_union FROM scoped_uniones ORDER BY cod_isometrico, cod_union",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), TimeoutConsultaPeSeg)
        Dim ids As New List(Of Integer)(dt.Rows.Count)
        For Each dr As DataRow In dt.Rows
            ids.Add(Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture))
        Next
        Return ids
    End Function

    ''' <summary>Lista id_union del batch (misma regla que el scope del detalle marcaje).</summary>
    Private Function ListarUnionesBatchMarcaje(idAsunto As Integer, batchNo As String, Optional codEnd As String = "") As List(Of Integer)
        If idAsunto <= 0 OrElse String.IsNullOrWhiteSpace(batchNo) Then Return New List(Of Integer)()
        ' A limit of 0 adds no LIMIT suffix, so every weld linked to the batch, optionally for one
        ' END, is listed.
        Dim scopeU = SqlScopedUnionesBatchSolo(idAsunto, batchNo, codEnd, 0)
        If scopeU = "" Then Return New List(Of Integer)()
        Dim dt = EjecutarConsulta("WITH " & scopeU & " SELECT id_union FROM scoped_uniones ORDER BY cod_isometrico, cod_union",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), TimeoutConsultaPeSeg)
        Dim ids As New List(Of Integer)(dt.Rows.Count)
        For Each dr As DataRow In dt.Rows
            ids.Add(Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture))
        Next
        Return ids
    End Function

    Private Function TieneEndsMarcajePct100(idAsunto As Integer) As Boolean
        ' The cache is checked under the lock, and the lock is released before querying, so the
        ' database round trip does not block other cache users.
        SyncLock _cacheCodEndsLock
            Dim valorCacheado As Boolean
            If _cacheTienePct100.TryGetValue(idAsunto, valorCacheado) Then Return valorCacheado
        End SyncLock
        Dim resultado As Boolean = False
        ' The connection is opened only if it is not already open, and it is closed in Finally. If
        ' the command fails, the exception propagates and nothing is cached.
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using cmd = New MySqlCommand("SELECT 1 FROM dodom_especificacion_porcentaje_end WHERE id_asunto = @a AND f_eliminar IS NULL AND IFNULL(porcentaje, 0) >= 100 LIMIT 1", cn.conexion)
                cmd.CommandTimeout = TimeoutConsultaPeSeg
                cmd.Parameters.AddWithValue("@a", idAsunto)
                ' ExecuteScalar yields Nothing when no row matches. LIMIT 1 stops at the first
                ' live spec with porcentaje >= 100, and a null percentage counts as 0.
                resultado = (cmd.ExecuteScalar() IsNot Nothing)
            End Using
        Finally
            cn.CerrarConexion()
        End Try
        SyncLock _cacheCodEndsLock
            ' Only the boolean cache is written; any cached END set for the asunto is left as it
            ' was.
            _cacheTienePct100(idAsunto) = resultado
        End SyncLock
        Return resultado
    End Function

    ''' <summary>Actualiza la caché de ENDs con porcentaje 100% (sin query; llamar desde hilo UI con el valor ya leído en background).</summary>
    Public Sub ActualizarCacheTieneEndsPct100(idAsunto As Integer, tiene As Boolean)
        ' Takes the same lock as the readers, so other threads see the flag and the set change
        ' together.
        SyncLock _cacheCodEndsLock
            _cacheTienePct100(idAsunto) = tiene
            ' When the flag is false, an empty END set is stored too, so later lookups skip the
            ' query. When it is true, the cached set is dropped so it is read again.
            If Not tiene Then _cacheCodEndsPct100(idAsunto) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) Else _cacheCodEndsPct100.Remove(idAsunto)
        End SyncLock
    End Sub

    ''' <summary>Puebla la caché de conjunto de ENDs 100% directamente desde datos pre-leídos (evita query).</summary>
    Public Sub ActualizarCacheCodEndsPct100(idAsunto As Integer, codEnds As IEnumerable(Of String))
        ' Replaces any earlier set. Blank entries are skipped and values are trimmed and compared
        ' case-insensitively, so "rt" and "RT " count once. The flag is derived from the set, and
        ' a Nothing input gives an empty set and False.
        SyncLock _cacheCodEndsLock
            Dim h As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            If codEnds IsNot Nothing Then
                For Each v As String In codEnds
                    If Not String.IsNullOrWhiteSpace(v) Then h.Add(v.Trim())
                Next
            End If
            _cacheCodEndsPct100(idAsunto) = h
            _cacheTienePct100(idAsunto) = (h.Count > 0)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The cached HashSet instance itself is returned, so changing it would change the cache for
    ''' every caller.
    ''' </summary>
    Private Function CodEndsMarcajePct100Set(idAsunto As Integer) As HashSet(Of String)
        SyncLock _cacheCodEndsLock
            Dim cached As HashSet(Of String) = Nothing
            If _cacheCodEndsPct100.TryGetValue(idAsunto, cached) Then Return cached
        End SyncLock
        Dim h As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Uses the same percentage condition as TieneEndsMarcajePct100, but joined to END codes.
        ' It also rewrites the boolean flag from the size of the resulting set.
        Dim dt = EjecutarConsulta(
            "SELECT DISTINCT en.cod_end FROM dodom_especificacion_porcentaje_end r " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end " &
            "WHERE r.id_asunto = @a AND r.f_eliminar IS NULL AND IFNULL(r.porcentaje, 0) >= 100",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        For Each dr As DataRow In dt.Rows
            Dim ce As String = Convert.ToString(dr("cod_end"), CultureInfo.InvariantCulture).Trim()
            If Not String.IsNullOrWhiteSpace(ce) Then h.Add(ce)
        Next
        SyncLock _cacheCodEndsLock
            _cacheCodEndsPct100(idAsunto) = h
            _cacheTienePct100(idAsunto) = (h.Count > 0)
        End SyncLock
        Return h
    End Function

    ''' <summary>
    ''' A blank code is never 100%. The lookup trims the code and ignores case through the set's
    ''' comparer.
    ''' </summary>
    Private Function EndEsMarcajePct100(idAsunto As Integer, codEnd As String) As Boolean
        If String.IsNullOrWhiteSpace(codEnd) Then Return False
        Return CodEndsMarcajePct100Set(idAsunto).Contains(codEnd.Trim())
    End Function

    ''' <summary>
    ''' Determina si se necesita cargar el detalle de marcaje 100%.
    ''' <paramref name="soloBatchPend"/> = True cuando el usuario filtra solo sin-resultado (pestaña BATCH NO),
    ''' porque todos los asignados son por definición <c>porcentaje >= 100</c>.
    ''' </summary>
    Private Function NecesitaDetalleMarcajePct100(idAsunto As Integer, codEnd As String, soloBatchPend As Boolean) As Boolean
        ' Batch-pending returns before any query runs. Next comes the cached or queried flag. A
        ' blank END means any END, so one 100% spec is enough; otherwise the given code must be in
        ' the set. Example: flag True and "UT" not in the set give False.
        If soloBatchPend Then Return False
        If Not TieneEndsMarcajePct100(idAsunto) Then Return False
        If String.IsNullOrWhiteSpace(codEnd) Then Return True
        Return EndEsMarcajePct100(idAsunto, codEnd)
    End Function

    ''' <summary>Combina filas batch + filas 100% (misma estructura de tabla pivotada).</summary>
    Private Function CombinarDetalleMarcaje(dtBatch As DataTable, dtPct As DataTable) As DataTable
        ' Empty batch rows return a copy of the 100% table, or a new empty table, so dtPct itself
        ' is never handed out. Empty 100% rows return dtBatch itself, uncopied.
        If dtBatch Is Nothing OrElse dtBatch.Rows.Count = 0 Then Return If(dtPct Is Nothing, New DataTable(), dtPct.Copy())
        If dtPct Is Nothing OrElse dtPct.Rows.Count = 0 Then Return dtBatch
        ' Batch rows come first and the 100% rows are imported after them, which needs matching
        ' column names. DedupDetallePorUnionEnd then removes repeated weld/END rows.
        Dim combined = dtBatch.Copy()
        For Each dr As DataRow In dtPct.Rows : combined.ImportRow(dr) : Next
        Return DedupDetallePorUnionEnd(combined)
    End Function

    Public Function CargarBatchNos(idAsunto As Integer) As DataTable
        ' Lists non-deleted batches with a non-blank batch number, together with the END code, the
        ' welder as "surname, name" and the WPS procedure. Left joins keep batches whose END,
        ' welder or WPS is missing.
        Return EjecutarConsulta("SELECT bh.id_batch, bh.batch_no_ep, en.cod_end, bh.id_soldador, bh.id_wps, bh.ensayo_realizado, TRIM(CONCAT(IFNULL(e.apellidos,''), ', ', IFNULL(e.nombre,''))) AS soldador, IFNULL(w.procedimiento, '') AS wps FROM DodoM_porcentaje_end_batch bh LEFT JOIN gstpr_wm_end en ON en.id_end = bh.id_end LEFT JOIN empleados e ON e.cod_empleado = bh.id_soldador LEFT JOIN gstpr_calidad_wps w ON w.id_wps = bh.id_wps AND w.f_eliminar IS NULL WHERE bh.id_asunto = @a AND bh.f_eliminar IS NULL AND TRIM(IFNULL(bh.batch_no_ep,'')) <> '' ORDER BY bh.batch_no_ep, en.cod_end, bh.id_soldador, bh.id_wps",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    Public Function CargarBatchNoAmbiguos(idAsunto As Integer) As DataTable
        ' A batch number/END pair is listed when it has more than one option. If all linked welds
        ' are SW type (all_sw = 1), options are distinct WPS; otherwise they are distinct batch
        ' rows. MIN over the CASE gives 1 only when every weld is typed SW, and a pair with no
        ' typed welds gets null, treated as 0. Example: three batch rows sharing two WPS give
        ' n_opciones 2 when all welds are SW, and 3 otherwise. Rows are ordered numerically by END
        ' orden.
        Return EjecutarConsulta("SELECT bh.batch_no_ep, en.cod_end, CASE WHEN IFNULL(sw.all_sw, 0) = 1 THEN COUNT(DISTINCT bh.id_wps) ELSE COUNT(DISTINCT bh.id_batch) END AS n_opciones, GROUP_CONCAT(DISTINCT CONCAT(bh.id_soldador, '/', IFNULL(w.procedimiento, bh.id_wps)) ORDER BY bh.id_soldador, bh.id_wps SEPARATOR '; ') AS opciones FROM DodoM_porcentaje_end_batch bh INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end LEFT JOIN gstpr_calidad_wps w ON w.id_wps = bh.id_wps AND w.f_eliminar IS NULL LEFT JOIN (  SELECT bh2.batch_no_ep, bh2.id_end,     MIN(CASE WHEN tu.tipo_union IS NULL OR UPPER(TRIM(tu.tipo_union)) <> 'SW' THEN 0 ELSE 1 END) AS all_sw   FROM DodoM_porcentaje_end_batch bh2   INNER JOIN DodoM_porcentaje_end_batch_union bu2 ON bu2.id_batch = bh2.id_batch   INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g2     ON g2.id_union = bu2.id_union AND g2.f_eliminar IS NULL   LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g2.tipo_union   WHERE bh2.id_asunto = @a AND bh2.f_eliminar IS NULL     AND TRIM(IFNULL(bh2.batch_no_ep, '')) <> ''   GROUP BY bh2.batch_no_ep, bh2.id_end ) sw ON sw.batch_no_ep = bh.batch_no_ep AND sw.id_end = bh.id_end WHERE bh.id_asunto = @a AND bh.f_eliminar IS NULL AND TRIM(IFNULL(bh.batch_no_ep,'')) <> '' GROUP BY bh.batch_no_ep, en.cod_end, en.orden, sw.all_sw HAVING (IFNULL(sw.all_sw, 0) = 1 AND COUNT(DISTINCT bh.id_wps) > 1)     OR (IFNULL(sw.all_sw, 0) <> 1 AND COUNT(DISTINCT bh.id_batch) > 1) ORDER BY CAST(en.orden AS UNSIGNED), en.cod_end, bh.batch_no_ep",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    Public Function CargarUnionesBatchSinSoldadura(idAsunto As Integer) As DataTable
        ' Lists batch welds that have no production row, a null weld date, or a date whose year is
        ' below 2. n_soldador is soldador1, or 0 when it is null or 0. A weld appears once for
        ' each batch that lists it.
        Return EjecutarConsulta("SELECT bh.batch_no_ep, en.cod_end, bu.id_union, u.cod_union, i.cod_isometrico, IFNULL(NULLIF(p.soldador1, 0), 0) AS n_soldador " &
            "FROM DodoM_porcentaje_end_batch bh " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end " &
            "LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL " &
            "WHERE bh.id_asunto = @a AND bh.f_eliminar IS NULL " &
            "AND (p.fecha_soldado IS NULL OR YEAR(IFNULL(p.fecha_soldado,'1900-01-01')) < 2) " &
            "ORDER BY bh.batch_no_ep, en.cod_end, i.cod_isometrico, u.cod_union",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

End Module
