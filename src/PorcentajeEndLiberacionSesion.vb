' Keeps one process-wide, in-memory snapshot of an asunto's END liberation data so that tabs can
' filter, pivot and summarise it without querying again. CargarProyecto fills the shared session
' with the detail table, the technician-to-unit index, the END codes and the percentages.
' Instancia hands that session out and Invalidar drops it. The heavier union×END analysis tables
' load later and separately per mode through AsegurarAnalisisUnionSnapshot, and
' NotificarConfigEndCambiada clears them and reloads percentages, codes and detail. _lock guards
' which session is active and its base fields, while _lockAnalisis serialises analysis loads and
' refreshes.
Imports System.Collections.Generic
Imports System.Data
Imports System.Diagnostics
Imports System.Linq

''' <summary>
''' Snapshot de liberación END por IdAsunto para pestañas grandes (pivot drill, informe) y reglas UT/Rx + TT por código.
''' Resumen y cuadro se derivan en memoria. Detalle en vivo: PorcentajeEndLiberacionConsultas.
''' </summary>
Public NotInheritable Class PorcentajeEndLiberacionSesion

    ''' <summary>
    ''' CargarProyecto compares this with the active session's Version and reuses a session only on
    ''' a match. Every new session is stamped with this value.
    ''' </summary>
    Private Const VersionSnapshot As Integer = 6

    ''' <summary>
    ''' Starts as Nothing. Instancia or CargarProyecto creates it, and Invalidar clears it again.
    ''' </summary>
    Private Shared _activa As PorcentajeEndLiberacionSesion
    ''' <summary>
    ''' Guards replacement of _activa and the bulk assignment of loaded fields in CargarProyecto.
    ''' </summary>
    Private Shared ReadOnly _lock As New Object()
    ''' <summary>
    ''' Serialises analysis snapshot loads with config refreshes, so two modes or a refresh never
    ''' build tables at the same time.
    ''' </summary>
    Private Shared ReadOnly _lockAnalisis As New Object()

    Public Property IdAsunto As Integer
    Public Property DetalleProyecto As DataTable
    ''' <summary>
    ''' Keys are trimmed technician names compared case-insensitively, as CargarUnidadesPorTecnico
    ''' builds them. Values are id_contrato_unidad sets used by the NombreTecnico filter.
    ''' </summary>
    Public Property UnidadesPorTecnico As Dictionary(Of String, HashSet(Of Integer))
    Public Property CodEnds As List(Of String)
    Public Property PorcentajesEnd As Dictionary(Of String, List(Of Decimal))
    ''' <summary>Union×END enriquecida (rollup UT/Rx + TT por regla). Snapshot lazy por modo.</summary>
    Public Property AnalisisUnionEjecucion As DataTable
    ''' <summary>
    ''' Both analysis tables stay Nothing until AsegurarAnalisisUnionSnapshot loads their mode, and
    ''' RefrescarConfigAnalisis clears them again.
    ''' </summary>
    Public Property AnalisisUnionPrevision As DataTable
    Public Property Version As Integer
    Public Property CargadoUtc As DateTime
    Public Property MsCargaSql As Long
    ''' <summary>
    ''' Holds the time of the most recent mode load only, because each load overwrites it.
    ''' </summary>
    Public Property MsCargaAnalisisSql As Long
    ''' <summary>
    ''' Empty means no error. Any message makes EstaListo false, and TextoEstado shows it.
    ''' </summary>
    Public Property ErrorCarga As String = ""

    Public ReadOnly Property EstaListo As Boolean
        Get
            ' A session from Instancia has IdAsunto 0, and a session still loading has
            ' DetalleProyecto Nothing, so neither counts as ready.
            Return IdAsunto > 0 AndAlso DetalleProyecto IsNot Nothing AndAlso String.IsNullOrEmpty(ErrorCarga)
        End Get
    End Property

    Public Shared Function Instancia() As PorcentajeEndLiberacionSesion
        SyncLock _lock
            ' Creates an empty, not-ready session so callers never receive Nothing.
            If _activa Is Nothing Then
                _activa = New PorcentajeEndLiberacionSesion()
            End If
            Return _activa
        End SyncLock
    End Function

    Public Shared Sub Invalidar(idAsunto As Integer)
        SyncLock _lock
            ' Only a session for the given asunto is dropped. Callers that already hold a
            ' reference keep using their object; only the shared slot is cleared.
            If _activa IsNot Nothing AndAlso _activa.IdAsunto = idAsunto Then
                _activa = Nothing
            End If
        End SyncLock
    End Sub

    ''' <summary>Tras guardar pct/aplica en Analisis END: invalida caches UT/Rx, recarga cache y snapshots lazy.</summary>
    Public Shared Sub NotificarConfigEndCambiada(idAsunto As Integer)
        SyncLock _lock
            ' The whole refresh, including the detail query, runs while _lock is held, and
            ' _lockAnalisis is taken inside it. For an absent, foreign or not-ready session the
            ' call does nothing.
            If _activa IsNot Nothing AndAlso _activa.IdAsunto = idAsunto AndAlso _activa.EstaListo Then
                _activa.RefrescarConfigAnalisis(idAsunto)
            End If
        End SyncLock
    End Sub

    ''' <summary>Limpia cache de reglas, codEnds marcaje y snapshots analisis END.</summary>
    Public Sub RefrescarConfigAnalisis(idAsunto As Integer)
        ' Uses the same guard as AsegurarAnalisisUnionSnapshot: a positive id that matches this
        ' session, which must be ready.
        If idAsunto <= 0 OrElse Not EstaListo OrElse idAsunto <> Me.IdAsunto Then Return
        SyncLock _lockAnalisis
            ' The three external caches are invalidated before the percentages and codes below are
            ' loaded again.
            PorcentajeEndEndUnionReglas.InvalidarCache(idAsunto)
            PorcentajeEndLiberacionConsultas.InvalidarCacheCodEndsMarcajeAsunto(idAsunto)
            PorcentajeEndUtRxReglas.InvalidarCacheReglasUtRx(idAsunto)
            PorcentajesEnd = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(idAsunto)
            CodEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
            ' Setting both tables to Nothing makes AnalisisSnapshotListo false for both modes, so
            ' the next AsegurarAnalisisUnionSnapshot rebuilds them.
            AnalisisUnionPrevision = Nothing
            AnalisisUnionEjecucion = Nothing
            MsCargaAnalisisSql = 0
        End SyncLock
        ' The detail reload runs outside _lockAnalisis. On failure the previous DetalleProyecto
        ' stays assigned, but the ErrorCarga set below makes EstaListo false.
        Try
            Dim fFila = New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas With {.IdAsunto = idAsunto}
            Dim dtFila = PorcentajeEndLiberacionConsultas.CargarDetalleLiberacionEnd(fFila)
            ' Marks the freshly loaded rows as Unchanged.
            dtFila.AcceptChanges()
            DetalleProyecto = dtFila
        Catch ex As Exception
            ErrorCarga = ex.Message
        End Try
    End Sub

    ''' <summary>Snapshot union×END con UT/Rx + TT por codigo (cargado lazy al abrir Analisis END).</summary>
    Public Function AnalisisSnapshotListo(modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As Boolean
        If Not EstaListo Then Return False
        Dim dt = If(modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra,
                    AnalisisUnionPrevision,
                    AnalisisUnionEjecucion)
        ' A table with no rows, or without the aplica_ut_rx column, counts as not ready. A mode
        ' whose load returned no rows is therefore loaded again on every
        ' AsegurarAnalisisUnionSnapshot call.
        Return dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso dt.Columns.Contains("aplica_ut_rx")
    End Function

    ''' <summary>True si hay al menos un modo listo (compatibilidad codigo antiguo).</summary>
    Public ReadOnly Property AnalisisListo As Boolean
        Get
            ' Is true when either mode has its table loaded.
            Return AnalisisSnapshotListo(PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra) _
                OrElse AnalisisSnapshotListo(PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Ejecucion)
        End Get
    End Property

    Public ReadOnly Property NumFilas As Integer
        Get
            If DetalleProyecto Is Nothing Then Return 0
            Return DetalleProyecto.Rows.Count
        End Get
    End Property

    Public Function TextoEstado() As String
        If Not EstaListo Then
            Return If(String.IsNullOrWhiteSpace(ErrorCarga), "Sin snapshot", ErrorCarga)
        End If
        Dim sAnalisis = ""
        If AnalisisUnionPrevision IsNot Nothing AndAlso AnalisisUnionPrevision.Rows.Count > 0 Then
            sAnalisis = $" · prevision {AnalisisUnionPrevision.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture)} filas"
        End If
        If AnalisisUnionEjecucion IsNot Nothing AndAlso AnalisisUnionEjecucion.Rows.Count > 0 Then
            sAnalisis &= $" · ejecucion {AnalisisUnionEjecucion.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture)} filas"
        End If
        ' With 1250 detail rows, 300 prevision rows, a load at 13:05 UTC shown in local time and
        ' 820 ms, the text reads like "1250 filas en memoria · prevision 300 filas · 14:05 (820 ms
        ' SQL)".
        Return $"{NumFilas.ToString(Globalization.CultureInfo.InvariantCulture)} filas en memoria{sAnalisis} · {CargadoUtc.ToLocalTime().ToString("HH:mm", Globalization.CultureInfo.InvariantCulture)} ({MsCargaSql.ToString(Globalization.CultureInfo.InvariantCulture)} ms SQL)"
    End Function

    Public Function PuedeAnalisisMemoria(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                         modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As Boolean
        ' The filter must target the asunto this snapshot was loaded for, and the requested mode
        ' must already be ready.
        Return AnalisisSnapshotListo(modo) AndAlso f IsNot Nothing AndAlso f.IdAsunto = IdAsunto
    End Function

    Public Function ConstruirCuadroAnalisis(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                            modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd
        If Not PuedeAnalisisMemoria(f, modo) Then
            Return New PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd() With {
                .MensajeError = "Analisis END no cargado. Abra la pestaña Analisis END."
            }
        End If
        ' The prevision table is chosen only for PrevisionObra when it has rows, and every other
        ' case falls back to ejecucion. PuedeAnalisisMemoria has already required the requested
        ' mode to be ready, so the chosen table matches the mode.
        Dim dtUnion = If(modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra AndAlso AnalisisUnionPrevision IsNot Nothing AndAlso AnalisisUnionPrevision.Rows.Count > 0,
            AnalisisUnionPrevision,
            AnalisisUnionEjecucion)
        Dim listaCodEnds = If(CodEnds IsNot Nothing, CodEnds, New List(Of String)())
        ' Gives the aggregator its own copy and forces case-insensitive keys whatever comparer the
        ' session dictionary uses.
        Dim pcts = If(PorcentajesEnd IsNot Nothing,
            New Dictionary(Of String, List(Of Decimal))(PorcentajesEnd, StringComparer.OrdinalIgnoreCase),
            New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase))
        Return PorcentajeEndAnalisisAgregado.ConstruirCuadroDesdeUnionesProyecto(
            dtUnion, f, UnidadesPorTecnico, listaCodEnds, pcts, modo)
    End Function

    Public Function AsegurarPivotAnalisis(idAsunto As Integer,
                                          modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                          Optional reportar As Action(Of String) = Nothing) As Boolean
        ' Delegates unchanged to AsegurarAnalisisUnionSnapshot.
        Return AsegurarAnalisisUnionSnapshot(idAsunto, modo, reportar)
    End Function

    ''' <summary>Carga union×END + UT/Rx + TT por condiciones en BD (una vez). Bajo demanda al abrir Analisis END.</summary>
    Public Function AsegurarAnalisisUnionSnapshot(idAsunto As Integer,
                                                  modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                  Optional reportar As Action(Of String) = Nothing) As Boolean
        If idAsunto <= 0 OrElse Not EstaListo OrElse idAsunto <> Me.IdAsunto Then Return False
        ' This lock-free fast path skips all work when the mode is already loaded.
        If AnalisisSnapshotListo(modo) Then Return True
        Dim fMarca = New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas With {.IdAsunto = idAsunto}
        ' When the query layer reports that no snapshot is needed for this mode, the method
        ' returns True without loading anything. AnalisisSnapshotListo stays false, so
        ' ConstruirCuadroAnalisis still returns its MensajeError result for that mode.
        If Not PorcentajeEndLiberacionConsultas.NecesitaSnapshotUnionEndUtRx(fMarca, modo, False) Then
            If reportar IsNot Nothing Then reportar("Analisis END: " & If(modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra, "prevision requiere snapshot UT/Rx", "rollup ambito_estado (sin union×reglas vivo)"))
            Return True
        End If
        SyncLock _lockAnalisis
            ' The check is repeated under the lock because another thread may have finished the
            ' same load while this one waited.
            If AnalisisSnapshotListo(modo) Then Return True
            Dim esPrev = (modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra)
            Dim swA = Stopwatch.StartNew()
            Try
                Dim tagAnalisis = If(esPrev, "prevision obra", "ejecucion")
                If reportar IsNot Nothing Then reportar("Cargando analisis END (" & tagAnalisis & ", consulta ligera)...")
                ' Progress arrives as batch counters (done/total), which are forwarded as text
                ' only when a reporter was supplied.
                Dim dtAna = PorcentajeEndLiberacionConsultas.CargarAnalisisUnionEndProyecto(idAsunto, esPrev,
                    Sub(hecho, total)
                        If reportar IsNot Nothing Then reportar("Analisis " & tagAnalisis & ": consulta BD lote " & hecho.ToString(Globalization.CultureInfo.InvariantCulture) & "/" & total.ToString(Globalization.CultureInfo.InvariantCulture))
                    End Sub)
                dtAna.AcceptChanges()
                If reportar IsNot Nothing Then
                    reportar("Analisis " & tagAnalisis & ": aplicando UT/Rx pipe-pipe/TT (" & dtAna.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " filas union×END)...")
                End If
                PorcentajeEndLiberacionConsultas.EnriquecerUnionEndUtRx(idAsunto, dtAna,
                    PorcentajeEndLiberacionConsultas.UnionEndUtRxContexto.AnalisisSnapshot,
                    Sub(msg)
                        If reportar IsNot Nothing Then reportar(msg)
                    End Sub, False)
                If reportar IsNot Nothing Then
                    Dim fuenteAna = If(esPrev, "memoria_ut_rx", "memoria_ejecucion")
                    reportar("Analisis " & tagAnalisis & ": snapshot listo (" & fuenteAna & ")")
                End If
                ' The table is published only after the load and the enrichment both succeed. A
                ' failure leaves the mode's table Nothing, so the mode is not ready.
                If esPrev Then
                    AnalisisUnionPrevision = dtAna
                Else
                    AnalisisUnionEjecucion = dtAna
                End If
                MsCargaAnalisisSql = swA.ElapsedMilliseconds
                Return AnalisisSnapshotListo(modo)
            Catch ex As Exception
                ' A failure here sets ErrorCarga, so EstaListo turns false for the whole session.
                ' FiltrarDetalle and ConstruirCuadro then return empty results until the project
                ' is loaded again.
                ErrorCarga = ex.Message
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Works on the shared active session and returns the session it loaded, not Me. An existing session is reused
    ''' only for the same IdAsunto, when ready and at VersionSnapshot; otherwise it is replaced at
    ''' once by an empty one, which stays not ready while the load runs outside the lock.
    ''' </summary>
    Public Function CargarProyecto(idAsunto As Integer, Optional reportar As Action(Of String) = Nothing) As PorcentajeEndLiberacionSesion
        Dim sesion As PorcentajeEndLiberacionSesion
        SyncLock _lock
            ' The active session is reused only when all four conditions hold. A session with an
            ' error, or one still loading, fails EstaListo and is replaced.
            If _activa IsNot Nothing AndAlso _activa.IdAsunto = idAsunto AndAlso _activa.EstaListo AndAlso _activa.Version = VersionSnapshot Then
                Return _activa
            End If
            sesion = New PorcentajeEndLiberacionSesion() With {.IdAsunto = idAsunto, .Version = VersionSnapshot}
            _activa = sesion
        End SyncLock

        ' One stopwatch covers the detail, technician, code and percentage loads, so MsCargaSql is
        ' their total time.
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Try
            If reportar IsNot Nothing Then reportar("Cargando snapshot proyecto (liberacion)...")
            Dim fFila = New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas With {.IdAsunto = idAsunto}
            Dim dtFila = PorcentajeEndLiberacionConsultas.CargarDetalleLiberacionEnd(fFila)
            dtFila.AcceptChanges()

            If reportar IsNot Nothing Then reportar("Indexando tecnicos de calidad...")
            Dim unidadesPorTec = CargarUnidadesPorTecnico(idAsunto)
            ' END codes are resolved from the loaded detail rows.
            Dim codEndsProyecto = PorcentajeEndLiberacionPivot.ResolverCodEnds(dtFila, idAsunto, Nothing)
            Dim porcentajesProyecto = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(idAsunto)

            ' Every loaded field is assigned in one block under _lock. Setting DetalleProyecto
            ' together with an empty ErrorCarga is what makes the session ready.
            SyncLock _lock
                sesion.DetalleProyecto = dtFila
                sesion.UnidadesPorTecnico = unidadesPorTec
                sesion.CodEnds = codEndsProyecto
                sesion.PorcentajesEnd = porcentajesProyecto
                sesion.AnalisisUnionEjecucion = Nothing
                sesion.AnalisisUnionPrevision = Nothing
                sesion.CargadoUtc = DateTime.UtcNow
                sesion.MsCargaSql = sw.ElapsedMilliseconds
                sesion.MsCargaAnalisisSql = 0
                sesion.ErrorCarga = ""
            End SyncLock

            If reportar IsNot Nothing Then reportar($"Snapshot listo ({dtFila.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture)} uniones). Analisis END al abrir esa pestaña.")
        Catch ex As Exception
            ' On failure the session stays in _activa but is not ready, and the next
            ' CargarProyecto for this asunto replaces it.
            SyncLock _lock
                sesion.ErrorCarga = ex.Message
                sesion.DetalleProyecto = Nothing
                sesion.AnalisisUnionEjecucion = Nothing
                sesion.AnalisisUnionPrevision = Nothing
            End SyncLock
        End Try

        ' The session is returned even after a failure, so callers need EstaListo or ErrorCarga to
        ' tell whether the load succeeded.
        Return sesion
    End Function

    Public Function ConstruirCuadro(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                    cfg As PorcentajeEndAsuntoConsultas.ConfigLiberacionEnd,
                                    Optional cargarGridSinRegla As Boolean = False,
                                    Optional incluirDetalleEnRespuesta As Boolean = False) As PorcentajeEndLiberacionConsultas.CuadroLiberacionEndDatos
        ' Every member starts as an empty table or list, so callers get non-null members even from
        ' the early return.
        Dim salida As New PorcentajeEndLiberacionConsultas.CuadroLiberacionEndDatos() With {
            .Detalle = New DataTable(),
            .PivotAmbito = New DataTable(),
            .ResumenEnd = New DataTable(),
            .Combinaciones = New DataTable(),
            .SinRegla = New DataTable(),
            .Resumen = New PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd(),
            .CodEnds = New List(Of String)(),
            .OrigenCarga = "memoria"
        }

        ' A session that is not ready, a missing filter or a filter for another asunto yields the
        ' empty output above.
        If Not EstaListo OrElse f Is Nothing OrElse f.IdAsunto <> IdAsunto Then
            Return salida
        End If

        If cfg Is Nothing Then
            cfg = PorcentajeEndAsuntoConsultas.CargarConfigLiberacionEnd(f.IdAsunto)
        End If

        Dim dtDetalle As DataTable = FiltrarDetalle(f)
        ' END codes and the per-END summary come from the filtered rows, not from the project-wide
        ' CodEnds.
        Dim codEndsDetalle As List(Of String) = PorcentajeEndLiberacionPivot.ResolverCodEnds(dtDetalle, IdAsunto, Nothing)
        Dim ambitoPivot As String = PorcentajeEndLiberacionPivot.ResolverAmbitoPivotDrill(f)

        salida.AmbitoPivot = ambitoPivot
        salida.NivelDrill = PorcentajeEndLiberacionPivot.TituloNivelDrill(f)
        salida.CodEnds = codEndsDetalle
        salida.ResumenEnd = PorcentajeEndLiberacionPivot.ConstruirResumenPorEnd(dtDetalle, codEndsDetalle)
        salida.Resumen = PorcentajeEndLiberacionPivot.CalcularKpisDesdeDetalle(dtDetalle, -1)

        If incluirDetalleEnRespuesta Then
            salida.Detalle = dtDetalle
        End If

        ' Only the grid of unions without a rule goes back to the database; everything else here
        ' comes from memory.
        If cargarGridSinRegla Then
            salida.SinRegla = PorcentajeEndLiberacionConsultas.CargarUnionesSinReglaEnd(f)
            salida.Resumen.UnionesSinRegla = PorcentajeEndLiberacionConsultas.ContarUnionesSinReglaEnd(f)
        End If

        Return salida
    End Function

    ''' <summary>Cuadro de liberación desde el snapshot en memoria (el detalle se carga bajo demanda).</summary>
    Public Function ConstruirDatosCuadro(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                         cargarGridSinRegla As Boolean,
                                         cfg As PorcentajeEndAsuntoConsultas.ConfigLiberacionEnd) As PorcentajeEndLiberacionConsultas.CuadroLiberacionEndDatos
        ' This wrapper never copies the filtered detail into the response.
        Return ConstruirCuadro(f, cfg, cargarGridSinRegla, False)
    End Function

    Public Function FiltrarDetalle(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As DataTable
        ' Returns a table with no columns when the session is not ready or no filter is given.
        If Not EstaListo OrElse f Is Nothing Then Return New DataTable()
        Dim unidadesTec As HashSet(Of Integer) = Nothing
        ' The technician name is trimmed before the lookup. An unknown name leaves unidadesTec as
        ' Nothing, and FilaCumpleFiltro then rejects every row.
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) AndAlso UnidadesPorTecnico IsNot Nothing Then
            UnidadesPorTecnico.TryGetValue(f.NombreTecnico.Trim(), unidadesTec)
        End If
        ' The query is lazy, so it is evaluated twice: once by Any and once by CopyToDataTable.
        Dim q = From r As DataRow In DetalleProyecto Where FilaCumpleFiltro(r, f, unidadesTec)
        ' CopyToDataTable throws on an empty sequence, so an empty result is returned as a clone,
        ' which keeps the columns but has no rows.
        If Not q.Any() Then
            Return DetalleProyecto.Clone()
        End If
        Return q.CopyToDataTable()
    End Function

    ''' <summary>
    ''' All conditions must hold. A zero id or a blank code skips that condition. For example,
    ''' IdCircuito 0 ignores the circuit, while CodZona " z1 " still matches a zona value of "Z1".
    ''' </summary>
    Private Shared Function FilaCumpleFiltro(row As DataRow, f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas, unidadesTec As HashSet(Of Integer)) As Boolean
        If f.IdContratoUnidad > 0 AndAlso LeerInt(row, "id_contrato_unidad") <> f.IdContratoUnidad Then Return False
        If f.IdCircuito > 0 AndAlso LeerInt(row, "id_circuito") <> f.IdCircuito Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodCircuito) AndAlso Not Eq(row, "cod_circuito", f.CodCircuito) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) AndAlso Not Eq(row, "cod_isometrico", f.CodIsometrico) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodLinea) AndAlso Not Eq(row, "cod_linea", f.CodLinea) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodEnd) AndAlso Not Eq(row, "cod_end", f.CodEnd) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodEspecificacion) AndAlso Not Eq(row, "especificacion", f.CodEspecificacion) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodTipoUnion) AndAlso Not Eq(row, "tipo_union", f.CodTipoUnion) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodZona) AndAlso Not Eq(row, "zona", f.CodZona) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodDiametro) AndAlso Not Eq(row, "diametro", f.CodDiametro) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CampoTaller) Then
            Dim ct = ""
            ' "C" and "T" map to Campo and Taller in any letter case. Any other value skips the
            ' condition.
            If String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) Then ct = "Campo"
            If String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then ct = "Taller"
            If ct <> "" AndAlso Not Eq(row, "campo_taller", ct) Then Return False
        End If
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then
            ' Once a technician name is given, a technician with no active units matches no rows
            ' at all.
            If unidadesTec Is Nothing OrElse unidadesTec.Count = 0 Then Return False
            Dim idCu = LeerInt(row, "id_contrato_unidad")
            If Not unidadesTec.Contains(idCu) Then Return False
        End If
        Return True
    End Function

    Private Shared Function Eq(row As DataRow, col As String, valor As String) As Boolean
        ' Both sides are trimmed and compared case-insensitively. A missing column or NULL reads
        ' as "", so it fails any non-blank filter value.
        Return String.Equals(LeerStr(row, col), If(valor, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function LeerStr(row As DataRow, col As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    Private Shared Function LeerInt(row As DataRow, col As String) As Integer
        ' A missing column or NULL yields 0, so such rows fail any positive id filter. A
        ' non-numeric value makes Convert.ToInt32 throw.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return 0
        Return Convert.ToInt32(row(col), Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Shared Function CargarUnidadesPorTecnico(idAsunto As Integer) As Dictionary(Of String, HashSet(Of Integer))
        Dim map As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.OrdinalIgnoreCase)
        ' Only active assignments whose date window includes today are selected. A NULL f_inicio
        ' or f_fin counts as an open end.
        Dim sql As String = "SELECT id_contrato_unidad, nombre_tecnico FROM DodoM_asunto_pe_zona_tecnico " &
            "WHERE id_asunto = @a AND activo = 1 AND (f_fin IS NULL OR f_fin >= CURDATE()) AND (f_inicio IS NULL OR f_inicio <= CURDATE())"
        Dim sqlcn As New Conexion(Nothing)
        Try
            If Not sqlcn.IsOpen() Then sqlcn.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(sql, sqlcn.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd As MySqlConnector.MySqlDataReader = cmd.ExecuteReader()
                    While rd.Read()
                        Dim tec As String = Convert.ToString(rd("nombre_tecnico"), Globalization.CultureInfo.InvariantCulture).Trim()
                        ' Blank technician names are skipped so they never become a key.
                        If tec = "" Then Continue While
                        Dim idCu As Integer = Convert.ToInt32(rd("id_contrato_unidad"), Globalization.CultureInfo.InvariantCulture)
                        Dim [set] As HashSet(Of Integer) = Nothing
                        ' Names that differ only in case share one set because of the map's
                        ' comparer, and the HashSet drops repeated units.
                        If Not map.TryGetValue(tec, [set]) Then
                            [set] = New HashSet(Of Integer)()
                            map(tec) = [set]
                        End If
                        [set].Add(idCu)
                    End While
                End Using
            End Using
        Finally
            ' The connection is closed even when the query throws; the exception reaches the
            ' caller, where CargarProyecto records it in ErrorCarga and the analysis loads in MensajeError.
            sqlcn.CerrarConexion()
        End Try
        Return map
    End Function

End Class
