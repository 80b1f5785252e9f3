' Copies the other ENDs' values into the pivot detail table while that table is scoped to one END
' by the filter, matching detail rows to source rows by id_union. The source is either the spool
' release cache, once it is reported loaded, or a table fetched on a background task and handed
' back to the UI thread with BeginInvoke. A shared token and a filter key let the apply step drop
' results that no longer match the latest request. After a successful merge the grid is rebound,
' END visibility and partial filters are reapplied, and the selection is restored. While a load is
' running, the refresh is deferred through a pending flag and retried later.
Imports System.Threading
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Agrega al detalle acotado las uniones de los ENDs fuera del filtro para que coincida con el spool.
    ''' Usa el cache del maestro de liberación (mismas uniones que el resumen 100% / PEL).
    ''' </summary>
    Private Function EnriquecerDetalleConRestoEnds(dtDetalle As DataTable, codEnds As IList(Of String), Optional dtFuente As DataTable = Nothing) As Boolean
        ' On null or empty input the function returns False without touching the table, and
        ' callers refresh the grid only on True.
        If dtDetalle Is Nothing OrElse codEnds Is Nothing OrElse codEnds.Count = 0 Then Return False
        If Not dtDetalle.Columns.Contains("id_union") Then Return False
        If Not PorcentajeEndGridEstilo.EsTablaDetallePivot(dtDetalle) Then Return False

        ' With no explicit source, the release cache is used, and the function returns False if
        ' that cache is not loaded yet or is not pivot-shaped.
        If dtFuente Is Nothing Then
            If _dtSpoolLiberacionCache Is Nothing OrElse Not PorcentajeEndGridEstilo.EsTablaDetallePivot(_dtSpoolLiberacionCache) Then Return False
            dtFuente = _dtSpoolLiberacionCache
        End If
        ' A caller-supplied dtFuente skipped the cache checks above, so its shape and its id_union
        ' column are validated here.
        If dtFuente Is Nothing OrElse Not PorcentajeEndGridEstilo.EsTablaDetallePivot(dtFuente) OrElse Not dtFuente.Columns.Contains("id_union") Then Return False

        Dim codEndFiltroCol As String = ""
        ' The selected END's block is already in the detail, so its column prefix is excluded from
        ' the ENDs to copy.
        Dim batchEndFiltro As String = BatchEndSeleccionado()
        If Not String.IsNullOrWhiteSpace(batchEndFiltro) Then
            codEndFiltroCol = PorcentajeEndLiberacionConsultas.SafeCodEndCol(batchEndFiltro.Trim())
        End If

        ' Only the first row for each id_union is kept, and later duplicates in the source are
        ' ignored. Convert.ToInt32 throws on a non-numeric id.
        Dim cachePorUnion As New Dictionary(Of Integer, DataRow)()
        For Each rowFuente As DataRow In dtFuente.Rows
            If rowFuente.RowState = DataRowState.Deleted OrElse rowFuente.IsNull("id_union") Then Continue For
            Dim idUnionF As Integer = Convert.ToInt32(rowFuente("id_union"), CultureInfo.InvariantCulture)
            If Not cachePorUnion.ContainsKey(idUnionF) Then cachePorUnion(idUnionF) = rowFuente
        Next
        If cachePorUnion.Count = 0 Then Return False

        ' Materializar ENDs diferentes al que ya está en detalle (filtro vacío → ninguno de codEnds).
        Dim endsNuevos As New List(Of String)()
        For Each codCrudo As String In codEnds
            Dim codEnd As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codCrudo)
            ' Both sides of the comparison use the SafeCodEndCol prefix, and repeated codes
            ' collapse to one entry.
            If codEnd <> codEndFiltroCol AndAlso Not endsNuevos.Contains(codEnd) Then endsNuevos.Add(codEnd)
        Next
        If endsNuevos.Count = 0 Then Return False

        ' Snapshot de columnas SUFIJO existentes en detalle por END nuevo.
        Dim sufCols As List(Of KeyValuePair(Of String, String())) = New List(Of KeyValuePair(Of String, String()))()
        For Each codEnd As String In endsNuevos
            ' Only suffix columns that already exist in the detail are written, and none are
            ' created, so an END with no block in dtDetalle is dropped.
            Dim cols() As String = SufijosBloqueEndDetalleMarcaje _
                .Select(Function(suf) PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd) & "_" & suf) _
                .Where(Function(c) dtDetalle.Columns.Contains(c)) _
                .ToArray()
            If cols.Length > 0 Then sufCols.Add(New KeyValuePair(Of String, String())(codEnd, cols))
        Next
        If sufCols.Count = 0 Then Return False

        ' Becomes True once any source union has a live matching detail row for an END with
        ' columns, whether or not a value was actually copied.
        Dim habiaAgregadoEnds As Boolean = False
        PorcentajeEndGridEstilo.EjecutarSinFormatoDetalleBindingComplete(
            Sub()
                ' Maps each id_union to its first live detail row. Source unions with no detail
                ' row are skipped, so rows are updated and never added.
                Dim unToDr As New Dictionary(Of Integer, DataRow)()
                For Each drD As DataRow In dtDetalle.Rows
                    If drD.RowState = DataRowState.Deleted OrElse drD.IsNull("id_union") Then Continue For
                    Dim idU As Integer = Convert.ToInt32(drD("id_union"), CultureInfo.InvariantCulture)
                    If Not unToDr.ContainsKey(idU) Then unToDr(idU) = drD
                Next

                ' Reflejar en el detalle todos los ENDs del filtro de detalle cargados en el spool.
                For Each par As KeyValuePair(Of String, String()) In sufCols
                    Dim cols() As String = par.Value
                    For Each idU As Integer In cachePorUnion.Keys
                        Dim drF As DataRow = Nothing
                        If Not cachePorUnion.TryGetValue(idU, drF) OrElse drF Is Nothing Then Continue For
                        Dim drD As DataRow = Nothing
                        If Not unToDr.TryGetValue(idU, drD) OrElse drD Is Nothing OrElse drD.RowState = DataRowState.Deleted Then Continue For
                        For Each colDst As String In cols
                            ' When the source lacks a column, that detail cell keeps its current
                            ' value.
                            If Not dtFuente.Columns.Contains(colDst) Then Continue For
                            Dim valor As Object = If(drF.IsNull(colDst), DBNull.Value, drF(colDst))
                            ' Columns ending in _DF keep the raw value or DBNull. Every other
                            ' suffix column gets an invariant-culture string, with null becoming
                            ' "", so a source value of 3.5 is written as "3.5".
                            If colDst.EndsWith("_DF") Then
                                drD(colDst) = If(valor Is DBNull.Value, DBNull.Value, valor)
                            Else
                                drD(colDst) = If(valor Is DBNull.Value, "", Convert.ToString(valor, CultureInfo.InvariantCulture))
                            End If
                        Next
                        habiaAgregadoEnds = True
                    Next
                Next
            End Sub)

        Return habiaAgregadoEnds
    End Function

    ''' <summary>
    ''' Completa el detalle con lookup end+unión desde el maestro en segundo plano.
    ''' El fetch MySQL corre en BG; la hidratación de valores al Grid ocurre en hilo UI al terminar.
    ''' </summary>
    Private Sub IniciarEnriquecimientoRestoEndsAcotado(dtDetalle As DataTable, codEnds As IList(Of String))
        If IsDisposed OrElse _cerrando OrElse dtDetalle Is Nothing OrElse dtDetalle.Rows.Count = 0 Then Return
        If Not dtDetalle.Columns.Contains("id_union") OrElse Not PorcentajeEndGridEstilo.EsTablaDetallePivot(dtDetalle) Then Return
        ' The background enrichment runs only while the detail is scoped to a single END by the
        ' filter.
        If Not DetalleAcotadoAUnEndPorFiltro() Then Return

        Dim uniones As New List(Of Integer)()
        Dim unionSet As New HashSet(Of Integer)()
        For Each drD As DataRow In dtDetalle.Rows
            If drD.RowState = DataRowState.Deleted OrElse drD.IsNull("id_union") Then Continue For
            Dim idU As Integer = Convert.ToInt32(drD("id_union"), CultureInfo.InvariantCulture)
            ' The HashSet drops duplicate ids while the list keeps first-seen order. Ids of zero
            ' or below are not sent to the query.
            If idU > 0 AndAlso unionSet.Add(idU) Then uniones.Add(idU)
        Next
        If uniones.Count = 0 Then Return

        ' Each call bumps the shared token, and the apply step compares it, so only the most
        ' recent fetch is applied.
        Dim token As Integer = Interlocked.Increment(_enriquecerRestoEndsToken)

        ' The asunto, a copy of codEnds and the filter key are captured on the UI thread before
        ' Task.Run. This way the background work reads no form state, and later changes to the
        ' caller's list do not affect it.
        Dim asunto As Integer = _asunto
        Dim codEndsSnap As List(Of String) = codEnds.ToList()
        Dim claveFiltro As String = ClaveDetalleAcotadoAUnEnd()
        Task.Run(Sub()
                     Dim dtScoped As DataTable = Nothing
                     Try
                         ' Any exception leaves dtScoped as Nothing. The merge then receives no
                         ' source table and falls back to the release cache.
                         dtScoped = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndPorUniones(asunto, uniones, "", "", "", 0, False, False, Nothing, True)
                     Catch
                         dtScoped = Nothing
                     End Try
                     ' The result is queued to the UI thread because the bound table and the grid
                     ' must be touched there.
                     Me.BeginInvoke(Sub()
                                        AplicarEnriquecimientoRestoEndsAcotado(token, claveFiltro, codEndsSnap, dtScoped)
                                    End Sub)
                 End Sub)
    End Sub

    ''' <summary>Aplica el enriquecimiento en el hilo UI tras fetch en background (sin relanzar otro fetch).</summary>
    Private Sub AplicarEnriquecimientoRestoEndsAcotado(token As Integer, claveFiltro As String, codEnds As IList(Of String), dtScoped As DataTable)
        ' The result is discarded if a newer request has started or the form is closing or
        ' disposed.
        If token <> _enriquecerRestoEndsToken OrElse IsDisposed OrElse _cerrando Then Return
        ' The result is also discarded if the filter key changed during the fetch. A null captured
        ' key compares as "".
        If Not String.Equals(ClaveDetalleAcotadoAUnEnd(), If(claveFiltro, ""), StringComparison.Ordinal) Then Return
        ' The merge targets the table bound now, not the one passed when the fetch started.
        Dim dtG As DataTable = ObtenerDataTableDetalleEnlazado()
        If dtG Is Nothing OrElse dtG.Rows.Count = 0 Then Return
        If Not EnriquecerDetalleConRestoEnds(dtG, codEnds, dtScoped) Then Return
        RefrescarDetalleTrasEnriquecerRestoEnds(dtG, codEnds)
    End Sub

    ''' <summary>
    ''' Completa el detalle del filtro con los ENDs fuera del filtro desde el cache de spoolcontrol.
    ''' Se llama cuando se notifica que el cache ya fue cargado.
    ''' </summary>
    Private Sub EnriquecerDetalleTrasCacheDisponible()
        If IsDisposed OrElse _cerrando Then Return
        If Not DetalleAcotadoAUnEndPorFiltro() Then Return
        Dim dtDet As DataTable = ObtenerDataTableDetalleEnlazado()
        If dtDet Is Nothing OrElse dtDet.Rows.Count = 0 Then Return
        ' The cache path reads the current END list instead of a snapshot.
        Dim codEnds As IList(Of String) = CodEndsDetalleActuales()
        If EnriquecerDetalleConRestoEnds(dtDet, codEnds) Then
            RefrescarDetalleTrasEnriquecerRestoEnds(dtDet, codEnds)
        End If
    End Sub

    Private Sub ReintentarRefrescoEnriquecerRestoEndsSiPendiente()
        If Not _refrescoEnriquecerRestoEndsPendiente Then Return
        ' The flag is cleared before the checks, so each deferral produces at most one retry even
        ' if that retry bails out.
        _refrescoEnriquecerRestoEndsPendiente = False
        If _cargando OrElse IsDisposed OrElse _cerrando Then Return
        If Not DetalleAcotadoAUnEndPorFiltro() Then Return
        Dim dtD As DataTable = ObtenerDataTableDetalleEnlazado()
        If dtD Is Nothing OrElse dtD.Rows.Count = 0 Then Return
        RefrescarDetalleTrasEnriquecerRestoEnds(dtD, CodEndsDetalleActuales())
    End Sub

    Private Sub RefrescarDetalleTrasEnriquecerRestoEnds(dt As DataTable, codEnds As IList(Of String))
        ' Rebinding during a load is postponed, and
        ' ReintentarRefrescoEnriquecerRestoEndsSiPendiente performs it later.
        If _cargando Then
            _refrescoEnriquecerRestoEndsPendiente = True
            Return
        End If
        If _cerrando OrElse dgvDetalle Is Nothing OrElse dgvDetalle.IsDisposed OrElse dgvDetalle.Disposing Then Return
        ' The selected unions are captured by id before ResetBindings and restored by id
        ' afterwards, because row positions can change.
        Dim uniones As List(Of Integer) = CapturarIdsUnionSeleccionados()
        dgvDetalle.SuspendLayout()
        ' Finally resumes layout even if rebinding or applying visibility throws.
        Try
            PorcentajeEndGridEstilo.EjecutarSinFormatoDetalleBindingComplete(Sub()
                                                                                 _bsDetalle.ResetBindings(False)
                                                                             End Sub)
            AplicarVisibilidadEndsDetalleGrid(codEnds)
        Finally
            dgvDetalle.ResumeLayout(True)
        End Try
        ' Partial filters are reapplied after the rebind, before the selection is restored.
        AplicarFiltrosParcialesDetalle()
        If uniones IsNot Nothing AndAlso uniones.Count > 0 Then RestaurarSeleccionDetallePorUnion(uniones)
        dgvDetalle.Invalidate()
    End Sub

    Private Async Sub PorcentajeEnd_Marcaje_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The on-demand full-index callback is registered on the shared
        ' PorcentajeEndSpoolLiberacion member before the lightweight initialization is awaited.
        PorcentajeEndSpoolLiberacion.AccionSolicitarIndiceCompleto = AddressOf SolicitarIndiceSpoolCompletoBajoDemanda
        PorcentajeEndGridEstilo.EstablecerAsuntoTooltipMarcaje(_asunto)

        CargarBuscadoresCalidad()

        Await InicializarLigeroAsync()
    End Sub
End Class
