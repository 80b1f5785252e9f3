' Resolves foreign-key columns of imported client rows in batches, so that row resolution reads
' from a shared cache instead of querying MySQL once per cell. The callers collect the pending
' lookup values under a cache key that joins table, read column, id column and filter column. Two
' executors then run parameterized IN queries in chunks of ParametrosInCacheFkPorConsulta and
' store each found id in the cache entry's Mapa, keyed by the normalized read value and any filter
' value. PrepararYResolverTodasLasFilasValores works through the columns group by group in
' resolution order: it collects, prefetches, then resolves, so filtered lookups can read columns
' resolved by earlier groups. The prefetch must run before ResolverCeldaParaInsertValores for a
' group, or that call finds no cached ids.
Imports DocumentFormat.OpenXml
Imports JalnoVio.NewLorneRel
Imports JalnoVio.Utilidades
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports DocumentFormat.OpenXml.Office2013.Excel

Imports System.Diagnostics.Eventing.Reader
Imports System.Globalization
Imports System.Net.Security
Imports System.Runtime.CompilerServices
Imports System.Runtime.ConstrainedExecution
Imports System.ServiceModel.PeerResolvers
Imports System.Text

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Each key of pendiente is a cache key, and its inner dictionary maps a Mapa-style key to the
    ''' value that will be sent as a query parameter. Only values not already in the entry's Mapa
    ''' are queried, so repeated calls for the same cache add only new values.
    ''' </summary>
    Private Sub EjecutarPrefetchFkSinFiltro(
        ctxCache As ContextoCacheFkResolucion,
        pendiente As Dictionary(Of String, Dictionary(Of String, Object)),
        trans As MySqlConnector.MySqlTransaction)
        If ctxCache Is Nothing OrElse pendiente Is Nothing Then Return
        For Each kp As KeyValuePair(Of String, Dictionary(Of String, Object)) In pendiente
            Dim tabla As String = "", lectura As String = "", idc As String = "", filtro As String = ""
            ' The four identifiers come back through ByRef arguments, and filtro may stay empty
            ' here because unfiltered keys carry no filter.
            DesglosarClaveCacheResolucionFk(kp.Key, tabla, lectura, idc, filtro)
            If tabla.Length = 0 OrElse lectura.Length = 0 OrElse idc.Length = 0 Then Continue For
            ' Passing filtro and trans lets the entry be fetched or created for exactly this
            ' table/column combination inside the import's transaction.
            Dim ent = ObtenerEntradaCacheResolucionFk(ctxCache, tabla, lectura, idc, trans, filtro)
            ' An entry already marked as fully loaded is skipped, and no IN query is built for it.
            If ent.EsCargaCompleta Then Continue For
            Dim vals As New List(Of Object)
            For Each par As KeyValuePair(Of String, Object) In kp.Value
                If Not ent.Mapa.ContainsKey(par.Key) Then vals.Add(par.Value)
            Next
            If vals.Count = 0 Then Continue For
            ' Chunking example: with a chunk size of 500 and 1200 pending values, offsets are 0,
            ' 500 and 1000, and lote is 500, 500 and 200.
            For offset As Integer = 0 To vals.Count - 1 Step ParametrosInCacheFkPorConsulta
                Dim lote As Integer = System.Math.Min(ParametrosInCacheFkPorConsulta, vals.Count - offset)
                Dim sql As New StringBuilder()
                ' Table and column names are placed inside backticks in the SQL text, and only the
                ' values are parameters. The callers in this file accumulate names only after
                ' EsIdentificadorSqlSeguro accepts them.
                sql.Append("SELECT `").Append(idc).Append("`, `").Append(lectura).Append("` FROM `").Append(tabla).Append("` WHERE `").Append(lectura).Append("` IN (")
                For si As Integer = 0 To lote - 1
                    If si > 0 Then sql.Append(",")
                    sql.Append("@p").Append(si.ToString(System.Globalization.CultureInfo.InvariantCulture))
                Next
                sql.Append(")")
                ' On tables that have an f_eliminar column, rows with that column set are left
                ' out, so they never enter the cache.
                If TablaTieneFeliminar(tabla, Nothing) Then sql.Append(" AND `f_eliminar` IS NULL")
                Using cmd As MySqlConnector.MySqlCommand = CrearComando(sql.ToString(), trans)
                    For si As Integer = 0 To lote - 1
                        cmd.Parameters.AddWithValue("@p" & si.ToString(System.Globalization.CultureInfo.InvariantCulture), ObjetoSqlParam(vals(offset + si)))
                    Next
                    Using rdr As MySqlConnector.MySqlDataReader = cmd.ExecuteReader()
                        Do While rdr.Read()
                            Dim vLec = rdr(lectura)
                            Dim vId = rdr(idc)
                            ' The key is rebuilt from the database value after
                            ' NormalizarValorImportacion, with an empty filter, to match the form
                            ' used for lookups. When two database rows share a read value, the
                            ' first row read keeps its id.
                            Dim k As String = ClaveMapaFkLecturaYFiltro(NormalizarValorImportacion(vLec), "")
                            ' Values that the query does not return get no Mapa entry.
                            If Not ent.Mapa.ContainsKey(k) Then ent.Mapa(k) = vId
                        Loop
                    End Using
                End Using
            Next
        Next
    End Sub

    ''' <summary>
    ''' Prefetch FK con filtro (pares valor lectura + valor filtro) parametrizado en <see cref="ParametrosInCacheFkPorConsulta"/> por consulta.
    ''' </summary>
    Private Sub EjecutarPrefetchFkConFiltro(
        ctxCache As ContextoCacheFkResolucion,
        pendienteFiltrado As Dictionary(Of String, Dictionary(Of String, ParBusquedaFkFiltrado)),
        trans As MySqlConnector.MySqlTransaction)
        ' Mirrors the unfiltered executor, but each pending item is a pair of read value and
        ' filter value, and both must match in the database.
        If ctxCache Is Nothing OrElse pendienteFiltrado Is Nothing Then Return
        For Each kp As KeyValuePair(Of String, Dictionary(Of String, ParBusquedaFkFiltrado)) In pendienteFiltrado
            Dim tabla As String = "", lectura As String = "", idc As String = "", filtro As String = ""
            DesglosarClaveCacheResolucionFk(kp.Key, tabla, lectura, idc, filtro)
            ' Unlike the unfiltered executor, a key without a filter column is skipped, because
            ' the row-value IN below needs it.
            If tabla.Length = 0 OrElse lectura.Length = 0 OrElse idc.Length = 0 OrElse filtro.Length = 0 Then Continue For
            Dim ent = ObtenerEntradaCacheResolucionFk(ctxCache, tabla, lectura, idc, trans, filtro)
            If ent.EsCargaCompleta Then Continue For
            Dim pares As New List(Of ParBusquedaFkFiltrado)
            For Each par As KeyValuePair(Of String, ParBusquedaFkFiltrado) In kp.Value
                If Not ent.Mapa.ContainsKey(par.Key) Then pares.Add(par.Value)
            Next
            If pares.Count = 0 Then Continue For
            For offset As Integer = 0 To pares.Count - 1 Step ParametrosInCacheFkPorConsulta
                Dim lote As Integer = System.Math.Min(ParametrosInCacheFkPorConsulta, pares.Count - offset)
                Dim sql As New StringBuilder()
                ' The filter column is also selected so the Mapa key can be rebuilt from both
                ' columns of each returned row.
                sql.Append("SELECT `").Append(idc).Append("`, `").Append(lectura).Append("`, `").Append(filtro).Append("` FROM `").Append(tabla).Append("` WHERE (`").Append(lectura).Append("`, `").Append(filtro).Append("`) IN (")
                For si As Integer = 0 To lote - 1
                    If si > 0 Then sql.Append(",")
                    ' For lote = 2 this emits (@l0,@f0),(@l1,@f1), giving WHERE (lectura, filtro)
                    ' IN ((@l0,@f0),(@l1,@f1)).
                    sql.Append("(@l").Append(si.ToString(System.Globalization.CultureInfo.InvariantCulture)).Append(",@f").Append(si.ToString(System.Globalization.CultureInfo.InvariantCulture)).Append(")")
                Next
                sql.Append(")")
                If TablaTieneFeliminar(tabla, Nothing) Then sql.Append(" AND `f_eliminar` IS NULL")
                Using cmd As MySqlConnector.MySqlCommand = CrearComando(sql.ToString(), trans)
                    For si As Integer = 0 To lote - 1
                        Dim par As ParBusquedaFkFiltrado = pares(offset + si)
                        cmd.Parameters.AddWithValue("@l" & si.ToString(System.Globalization.CultureInfo.InvariantCulture), ObjetoSqlParam(par.ValorLectura))
                        cmd.Parameters.AddWithValue("@f" & si.ToString(System.Globalization.CultureInfo.InvariantCulture), ObjetoSqlParam(par.ValorFiltro))
                    Next
                    Using rdr As MySqlConnector.MySqlDataReader = cmd.ExecuteReader()
                        Do While rdr.Read()
                            Dim vLec = rdr(lectura)
                            Dim vId = rdr(idc)
                            Dim vF = rdr(filtro)
                            ' Because the key joins the normalized read value and filter value,
                            ' one read value under two filter values caches two different ids.
                            Dim k As String = ClaveMapaFkLecturaYFiltro(NormalizarValorImportacion(vLec), NormalizarValorImportacion(vF))
                            If Not ent.Mapa.ContainsKey(k) Then ent.Mapa(k) = vId
                        Loop
                    End Using
                End Using
            Next
        Next
    End Sub

    ''' <summary>
    ''' Antes de resolver cada celda en el bucle de filas, parametrizamos todas las FK sin filtro y con filtro
    ''' presentes en el lote, para rellenar <see cref="ContextoCacheFkResolucion"/> sin N+1 en MySQL.
    ''' </summary>
    Private Sub PrefetchCacheResolucionFkParaLoteDesdeMapa(
        ctxCache As ContextoCacheFkResolucion,
        columnasMysql As List(Of String),
        cabecerasCatalogo As List(Of String),
        mapa As Dictionary(Of Long, Object()),
        ctxMapeo As LorneRelMapeoCargaContexto,
        tiposPorCampo As Dictionary(Of String, LorneRelTipoCampoCatalogo),
        camposConTablaOrigen As HashSet(Of String),
        trans As MySqlConnector.MySqlTransaction)
        ' With an empty batch or no columns, nothing is queried and the cache is left untouched.
        If ctxCache Is Nothing OrElse mapa Is Nothing OrElse mapa.Count = 0 Then Return
        Dim n As Integer = If(columnasMysql Is Nothing, 0, columnasMysql.Count)
        If n <= 0 Then Return
        ' Case-insensitive grouping means cache keys that differ only in letter case share one
        ' pending set and one query.
        Dim pendiente As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)
        Dim pendienteFiltrado As New Dictionary(Of String, Dictionary(Of String, ParBusquedaFkFiltrado))(StringComparer.OrdinalIgnoreCase)

        ' First pass, over every row: collects only destinations that do not have both a filter
        ' column and a filter reference field.
        For Each kvp As KeyValuePair(Of Long, Object()) In mapa
            Dim fila As Object() = kvp.Value
            For i As Integer = 0 To n - 1
                Dim nombreCabecera As String = ""
                If cabecerasCatalogo IsNot Nothing AndAlso i < cabecerasCatalogo.Count Then nombreCabecera = cabecerasCatalogo(i)
                If String.IsNullOrEmpty(nombreCabecera) OrElse camposConTablaOrigen Is Nothing OrElse Not camposConTablaOrigen.Contains(nombreCabecera) Then Continue For
                Dim rawInicial As Object = If(fila Is Nothing OrElse i >= fila.Length, Nothing, fila(i))
                If rawInicial Is Nothing OrElse TypeOf rawInicial Is DBNull Then Continue For
                Dim destinosInicialRef As List(Of LorneRelMapeoCampoDestino) = Nothing
                Dim hayDestinosInicial As Boolean = ctxMapeo IsNot Nothing AndAlso ctxMapeo.DestinosPorCampo IsNot Nothing AndAlso ctxMapeo.DestinosPorCampo.TryGetValue(nombreCabecera, destinosInicialRef) AndAlso destinosInicialRef IsNot Nothing
                If Not hayDestinosInicial Then Continue For
                For Each dInicial As LorneRelMapeoCampoDestino In destinosInicialRef
                    If dInicial Is Nothing Then Continue For
                    Dim tablaFk As String = (If(dInicial.TablaOrigen, "")).Trim()
                    Dim lecturaFk As String = (If(dInicial.CampoLectura, "")).Trim()
                    Dim idFk As String = (If(dInicial.CampoId, "")).Trim()
                    ' Blank or rejected table, read or id names drop this destination from the
                    ' prefetch.
                    If tablaFk.Length = 0 OrElse lecturaFk.Length = 0 OrElse idFk.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tablaFk) OrElse Not EsIdentificadorSqlSeguro(lecturaFk) OrElse Not EsIdentificadorSqlSeguro(idFk) Then Continue For
                    Dim filtroCampoInicial As String = (If(dInicial.FiltroCampo1, "")).Trim()
                    Dim filtroRefCampoInicial As String = (If(dInicial.FiltroRefCampo, "")).Trim()
                    ' A destination counts as filtered only when both FiltroCampo1 and
                    ' FiltroRefCampo are non-empty. With only one of them set, it is treated as
                    ' unfiltered.
                    If filtroCampoInicial.Length > 0 AndAlso filtroRefCampoInicial.Length > 0 Then Continue For
                    ' Converting with the destination's TipoDato and Formato makes the prefetched
                    ' value the same typed value that resolution later looks up.
                    Dim vTipadoInicial As Object = LorneRelConversionValores.ConvertirValorSegunTipo(rawInicial, dInicial.TipoDato, dInicial.Formato)
                    If vTipadoInicial Is Nothing OrElse TypeOf vTipadoInicial Is DBNull Then Continue For
                    If TypeOf vTipadoInicial Is String AndAlso String.IsNullOrWhiteSpace(DirectCast(vTipadoInicial, String)) Then Continue For
                    AcumularPendienteFkSinFiltro(pendiente, tablaFk, lecturaFk, idFk, TablaTieneFeliminar(tablaFk, Nothing), vTipadoInicial)
                Next
            Next
        Next
        ' Unfiltered ids are cached before the second pass, so the approximate cell resolution
        ' below can read them when it fills filaBase.
        EjecutarPrefetchFkSinFiltro(ctxCache, pendiente, trans)

        ' The second pass visits columns in resolution order, so a referenced column is placed in
        ' filaBase before the columns whose filter depends on it.
        Dim indicesCol = ConstruirIndicesColumnasPorOrdenResolucion(n, cabecerasCatalogo, ctxMapeo)

        ' Second pass: filaBase is rebuilt for each row from resolved values. It gives
        ' ObtenerValorReferenciaFiltroParaFila the values of columns that were visited earlier.
        For Each kvp As KeyValuePair(Of Long, Object()) In mapa
            Dim fila As Object() = kvp.Value
            Dim filaBase As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each i As Integer In indicesCol
                Dim nombreCabecera As String = If(cabecerasCatalogo IsNot Nothing AndAlso i < cabecerasCatalogo.Count, cabecerasCatalogo(i), "")
                If String.IsNullOrEmpty(nombreCabecera) OrElse camposConTablaOrigen Is Nothing OrElse Not camposConTablaOrigen.Contains(nombreCabecera) Then Continue For
                Dim rawRef As Object = If(fila Is Nothing OrElse i >= fila.Length, Nothing, fila(i))
                Dim destinosRef As List(Of LorneRelMapeoCampoDestino) = Nothing
                If ctxMapeo IsNot Nothing AndAlso ctxMapeo.DestinosPorCampo IsNot Nothing AndAlso ctxMapeo.DestinosPorCampo.TryGetValue(nombreCabecera, destinosRef) AndAlso destinosRef IsNot Nothing Then
                    For Each dRef As LorneRelMapeoCampoDestino In destinosRef
                        If dRef Is Nothing Then Continue For
                        Dim filtroCampoRef As String = (If(dRef.FiltroCampo1, "")).Trim()
                        Dim filtroRefCampoRef As String = (If(dRef.FiltroRefCampo, "")).Trim()
                        ' Only destinations with both filter names set take part in this pass.
                        If filtroCampoRef.Length = 0 OrElse filtroRefCampoRef.Length = 0 Then Continue For
                        Dim tablaFk As String = (If(dRef.TablaOrigen, "")).Trim()
                        Dim lecturaFk As String = (If(dRef.CampoLectura, "")).Trim()
                        Dim idFk As String = (If(dRef.CampoId, "")).Trim()
                        ' The filter column is checked as an identifier here as well, because it
                        ' is written into the SQL text of the filtered query.
                        If tablaFk.Length = 0 OrElse lecturaFk.Length = 0 OrElse idFk.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tablaFk) OrElse Not EsIdentificadorSqlSeguro(lecturaFk) OrElse Not EsIdentificadorSqlSeguro(idFk) OrElse Not EsIdentificadorSqlSeguro(filtroCampoRef) OrElse rawRef Is Nothing OrElse TypeOf rawRef Is DBNull Then Continue For
                        Dim vTipadoRef As Object = LorneRelConversionValores.ConvertirValorSegunTipo(rawRef, dRef.TipoDato, dRef.Formato)
                        If vTipadoRef Is Nothing OrElse TypeOf vTipadoRef Is DBNull Then Continue For
                        If TypeOf vTipadoRef Is String AndAlso String.IsNullOrWhiteSpace(DirectCast(vTipadoRef, String)) Then Continue For
                        ' The reference value may come from filaBase, from the raw row, or from a
                        ' cache lookup that the called helper makes.
                        Dim vRefPrefetch As Object = ObtenerValorReferenciaFiltroParaFila(filtroRefCampoRef, filaBase, fila, cabecerasCatalogo, ctxMapeo, tiposPorCampo, trans, camposConTablaOrigen, ctxCache)
                        If vRefPrefetch Is Nothing OrElse TypeOf vRefPrefetch Is DBNull Then Continue For
                        AcumularPendienteFkConFiltro(pendienteFiltrado, tablaFk, lecturaFk, idFk, TablaTieneFeliminar(tablaFk, Nothing), filtroCampoRef, vTipadoRef, vRefPrefetch)
                    Next
                End If
                ' Every origin-table column is resolved and stored, even without a filtered
                ' destination and even when rawRef is Nothing, so later columns can use it as a
                ' filter reference.
                Dim vCeldaAprox As Object = ResolverCeldaParaInsertValores(rawRef, nombreCabecera, ctxMapeo, tiposPorCampo, trans, camposConTablaOrigen, ctxCache, filaBase, fila, cabecerasCatalogo)
                filaBase(nombreCabecera) = vCeldaAprox
            Next
        Next
        ' All filtered pairs from the whole batch go out in one set of chunked queries after the
        ' second pass.
        EjecutarPrefetchFkConFiltro(ctxCache, pendienteFiltrado, trans)
    End Sub

    ''' <summary>
    ''' Antes de armar INSERT SQL, batch:
    ''' 1) Plan de orden de resolución por columna (padres primero, referencias de filtro antes que consumidores).
    ''' 2) Prefetch de FK en pasada primaria y referenciada para llenar cache.
    ''' 3) Resolver definitivamente por fila, ya con cache caliente.
    ''' </summary>
    Private Function PrepararYResolverTodasLasFilasValores(
        ctxCache As ContextoCacheFkResolucion,
        mapaFilas As Dictionary(Of Long, Object()),
        columnasMysql As List(Of String),
        cabecerasCatalogo As List(Of String),
        ctxMapeo As LorneRelMapeoCargaContexto,
        tiposPorCampo As Dictionary(Of String, LorneRelTipoCampoCatalogo),
        camposConTablaOrigen As HashSet(Of String),
        trans As MySqlConnector.MySqlTransaction,
        Optional progresoFilas As IProgress(Of LorneRelProgresoFilas) = Nothing) As Dictionary(Of Long, Dictionary(Of String, Object))
        ' The result is keyed by row id, and each inner dictionary is keyed by header name,
        ' ignoring case. No rows gives an empty result.
        Dim resultadoFilas As New Dictionary(Of Long, Dictionary(Of String, Object))()
        If mapaFilas Is Nothing OrElse mapaFilas.Count = 0 Then Return resultadoFilas

        Dim n As Integer = If(columnasMysql Is Nothing, 0, columnasMysql.Count)
        ' The flag is set on the shared cache before any prefetch or resolve call below asks it
        ' for an entry.
        If ctxCache IsNot Nothing Then ctxCache.SoloDistinctDelFichero = True

        ' Creamos el diccionario de salida de cada fila para ir rellenándolo por grupos de resolución.
        For Each idFila As Long In mapaFilas.Keys
            resultadoFilas(idFila) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Next

        Dim indicesCol = ConstruirIndicesColumnasPorOrdenResolucion(n, cabecerasCatalogo, ctxMapeo)
        ' SortedDictionary runs the groups in ascending order. For example, columns 2 and 5 with
        ' order 0 and column 3 with order 1 give groups 0:[2,5] and then 1:[3], and the order from
        ' indicesCol is kept within a group.
        Dim planPorOrden As New SortedDictionary(Of Integer, List(Of Integer))()
        For Each i As Integer In indicesCol
            Dim nombreCabecera As String = If(cabecerasCatalogo IsNot Nothing AndAlso i < cabecerasCatalogo.Count, cabecerasCatalogo(i), "")
            Dim ordenCampo As Integer = ObtenerOrdenResolucionCampo(nombreCabecera, ctxMapeo)
            If Not planPorOrden.ContainsKey(ordenCampo) Then planPorOrden(ordenCampo) = New List(Of Integer)()
            planPorOrden(ordenCampo).Add(i)
        Next

        Dim totalFilas As Integer = mapaFilas.Count
        Dim contadorGrupos As Integer = 0
        ' Max(1, …) keeps the progress division valid when no column produced a group.
        Dim totalGrupos As Integer = System.Math.Max(1, planPorOrden.Count)

        For Each grupoOrden As KeyValuePair(Of Integer, List(Of Integer)) In planPorOrden
            contadorGrupos += 1
            Dim pendiente As New Dictionary(Of String, Dictionary(Of String, Object))(StringComparer.OrdinalIgnoreCase)
            Dim pendienteFiltrado As New Dictionary(Of String, Dictionary(Of String, ParBusquedaFkFiltrado))(StringComparer.OrdinalIgnoreCase)

            ' Collect phase for this group. It runs over every row before any query, so each cache
            ' key gets one batched lookup per group.
            For Each kvp As KeyValuePair(Of Long, Object()) In mapaFilas
                Dim fila As Object() = kvp.Value
                Dim filaActual As Dictionary(Of String, Object) = resultadoFilas(kvp.Key)

                For Each i As Integer In grupoOrden.Value
                    Dim nombreCabecera As String = If(cabecerasCatalogo IsNot Nothing AndAlso i < cabecerasCatalogo.Count, cabecerasCatalogo(i), "")
                    If String.IsNullOrEmpty(nombreCabecera) Then Continue For
                    Dim raw As Object = If(fila Is Nothing OrElse i >= fila.Length, Nothing, fila(i))
                    If raw Is Nothing OrElse TypeOf raw Is DBNull Then Continue For
                    ' Cells without an origin table are not prefetched, but the resolve phase
                    ' below still writes them into filaActual.
                    If camposConTablaOrigen Is Nothing OrElse Not camposConTablaOrigen.Contains(nombreCabecera) Then Continue For

                    Dim destinos As List(Of LorneRelMapeoCampoDestino) = Nothing
                    If ctxMapeo?.DestinosPorCampo IsNot Nothing AndAlso ctxMapeo.DestinosPorCampo.TryGetValue(nombreCabecera, destinos) AndAlso destinos IsNot Nothing Then
                        For Each d As LorneRelMapeoCampoDestino In destinos
                            If d Is Nothing Then Continue For
                            Dim tablaFk As String = (If(d.TablaOrigen, "")).Trim()
                            Dim lecturaFk As String = (If(d.CampoLectura, "")).Trim()
                            Dim idFk As String = (If(d.CampoId, "")).Trim()
                            If tablaFk.Length = 0 OrElse lecturaFk.Length = 0 OrElse idFk.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tablaFk) OrElse Not EsIdentificadorSqlSeguro(lecturaFk) OrElse Not EsIdentificadorSqlSeguro(idFk) Then Continue For
                            Dim vTipado As Object = LorneRelConversionValores.ConvertirValorSegunTipo(raw, d.TipoDato, d.Formato)
                            If vTipado Is Nothing OrElse TypeOf vTipado Is DBNull Then Continue For
                            If TypeOf vTipado Is String AndAlso String.IsNullOrWhiteSpace(DirectCast(vTipado, String)) Then Continue For
                            Dim filtroCampo As String = (If(d.FiltroCampo1, "")).Trim()
                            Dim filtroRefCampo As String = (If(d.FiltroRefCampo, "")).Trim()
                            ' The filtered path is used only when both filter names are present
                            ' and the filter column passes the identifier check. Any other
                            ' destination is collected as an unfiltered lookup.
                            If filtroCampo.Length > 0 AndAlso filtroRefCampo.Length > 0 AndAlso EsIdentificadorSqlSeguro(filtroCampo) Then
                                ' filaActual holds only the values of groups already resolved, so
                                ' a filter reference has to belong to a lower resolution order to
                                ' be found here.
                                Dim vRef As Object = ObtenerValorReferenciaFiltroParaFila(filtroRefCampo, filaActual, fila, cabecerasCatalogo, ctxMapeo, tiposPorCampo, trans, camposConTablaOrigen, ctxCache)
                                ' A filtered destination whose reference value cannot be found is
                                ' not prefetched.
                                If vRef Is Nothing OrElse TypeOf vRef Is DBNull Then Continue For
                                AcumularPendienteFkConFiltro(pendienteFiltrado, tablaFk, lecturaFk, idFk, TablaTieneFeliminar(tablaFk, Nothing), filtroCampo, vTipado, vRef)
                            Else
                                AcumularPendienteFkSinFiltro(pendiente, tablaFk, lecturaFk, idFk, TablaTieneFeliminar(tablaFk, Nothing), vTipado)
                            End If
                        Next
                    End If
                Next
            Next

            ' Both executors finish before resolution, so the resolve loop reads from a cache that
            ' already holds this group's lookups.
            EjecutarPrefetchFkSinFiltro(ctxCache, pendiente, trans)
            EjecutarPrefetchFkConFiltro(ctxCache, pendienteFiltrado, trans)

            ' Resolve phase: every column of the group is written into filaActual, including
            ' Nothing values and columns without an origin table, so later groups see a complete
            ' row.
            For Each kvp As KeyValuePair(Of Long, Object()) In mapaFilas
                Dim fila As Object() = kvp.Value
                Dim filaActual As Dictionary(Of String, Object) = resultadoFilas(kvp.Key)

                For Each i As Integer In grupoOrden.Value
                    Dim nombreCabecera As String = If(cabecerasCatalogo IsNot Nothing AndAlso i < cabecerasCatalogo.Count, cabecerasCatalogo(i), "")
                    If String.IsNullOrEmpty(nombreCabecera) Then Continue For
                    Dim raw As Object = If(fila Is Nothing OrElse i >= fila.Length, Nothing, fila(i))
                    Dim vCelda As Object = ResolverCeldaParaInsertValores(raw, nombreCabecera, ctxMapeo, tiposPorCampo, trans, camposConTablaOrigen, ctxCache, filaActual, fila, cabecerasCatalogo)
                    filaActual(nombreCabecera) = vCelda
                Next
            Next

            ' Progress grows by group, not by row. For example, with 10 rows and 3 groups, Actual
            ' reports 3, 6 and 10, and Min caps it at totalFilas.
            If progresoFilas IsNot Nothing AndAlso totalFilas > 0 Then
                progresoFilas.Report(New LorneRelProgresoFilas() With {
                    .Actual = System.Math.Min(totalFilas, (contadorGrupos * totalFilas) \ totalGrupos),
                    .Total = totalFilas,
                    .Etapa = $"Subfase valores: resolviendo FK ({contadorGrupos.ToString(CultureInfo.InvariantCulture)}/{totalGrupos.ToString(CultureInfo.InvariantCulture)})"
                })
            End If
        Next

        ' Every input row id appears in the result, even when none of its cells resolved to a
        ' value.
        Return resultadoFilas
    End Function

End Class
