' Drives the marking detail grid: binds a DataTable to dgvDetalle through _bsDetalle, turns the
' per-column filter textboxes into BindingSource filter expressions, and keeps the selection by
' id_union across full rebinds and partial row refreshes. Shared flags (_enlazandoGridDetalle,
' _aplicandoFiltroDetalle, _suprimirFiltroDetalle, _suprimirEventosSeleccionDetalle) are raised
' around rebinding, filtering and reselection and reset in Finally blocks. Filter changes are
' debounced through _timerFiltros, and a reload is skipped while _cargando is set. Snapshot
' comparers report when only CampoTaller or only the VerCircuitos/VerIsometricos flags changed
' between two reload states. Work coming from other threads reaches the controls through
' EjecutarEnUi or BeginInvoke, and cancelling increments the load, action and export tokens with
' Interlocked.
Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds a "contains" filter, case-insensitive, without using LIKE. It collects the distinct
    ''' cell texts given by ExtraerTextoFiltroColumna that contain the typed text, then ORs equality
    ''' tests on them. Example: col "iso", texto "ab", texts "AB-1", "xab", "C" gives "([iso] =
    ''' 'AB-1' OR [iso] = 'xab')". Blank text or an unknown column returns "", meaning no condition.
    ''' </summary>
    Private Function ConstruirExpresionFiltroContiene(dt As DataTable, col As String, texto As String) As String
        ' A Nothing texto is treated as empty, so it yields "" instead of throwing.
        Dim valor As String = If(texto, "").Trim()
        If valor.Length = 0 OrElse Not dt.Columns.Contains(col) Then Return ""
        Dim column = dt.Columns(col)
        Dim valores = dt.AsEnumerable().
            Select(Function(r) PorcentajeEndGridEstilo.ExtraerTextoFiltroColumna(r, col, column)).
            Where(Function(s) s.IndexOf(valor, StringComparison.OrdinalIgnoreCase) >= 0).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' "1=0" is never true, so a search with no matches empties the view instead of being
        ' dropped from the filter.
        If valores.Count = 0 Then Return "1=0"
        ' Single quotes are doubled to escape them inside the filter literal, e.g. O'Neil becomes
        ' 'O''Neil'. Distinct ignores case, so "AB" and "ab" produce one term, and whether that
        ' term matches both depends on the table's CaseSensitive setting.
        Dim expr = valores.Select(Function(v) $"[{col}] = '{v.Replace("'", "''")}'")
        Return "(" & String.Join(" OR ", expr) & ")"
    End Function

    ''' <summary>
    ''' Rebuilds the whole detail filter from every filter textbox and ANDs the terms, one per
    ''' non-empty box, e.g. "(iso…) AND (soldador…)". It returns at once while a filter is already
    ''' being applied or the grid is being bound, which stops filter and binding events from
    ''' re-entering it.
    ''' </summary>
    Private Sub AplicarFiltrosParcialesDetalle()
        If _aplicandoFiltroDetalle OrElse _enlazandoGridDetalle Then Return
        ' Only a DataTable source is filtered; any other source leaves the grid as it is.
        Dim dt = TryCast(_bsDetalle.DataSource, DataTable)
        If dt Is Nothing Then Return
        Dim expr As New List(Of String)
        For Each kv In _txtFiltrosDetalle
            Dim col = ResolverColumnaFiltroDetalle(kv.Key)
            Dim valor = (If(kv.Value?.Text, "")).Trim()
            ' Because the text and column are checked here, ConstruirExpresionFiltroContiene never
            ' returns "" for an added term, so the AND join never contains empty pieces.
            If String.IsNullOrEmpty(col) OrElse String.IsNullOrEmpty(valor) OrElse Not dt.Columns.Contains(col) Then Continue For
            expr.Add(ConstruirExpresionFiltroContiene(dt, col, valor))
        Next
        ' Set before changing Filter, so any call back into this method raised by the
        ' BindingSource during the change returns at its first line.
        _aplicandoFiltroDetalle = True
        Try
            PorcentajeEndGridEstilo.EjecutarSinFormatoDetalleBindingComplete(
                Sub()
                    ' With no active boxes the filter is removed completely instead of being set
                    ' to an empty string.
                    If expr.Count = 0 Then
                        _bsDetalle.RemoveFilter()
                    Else
                        _bsDetalle.Filter = String.Join(" AND ", expr)
                    End If
                End Sub)
        Finally
            _aplicandoFiltroDetalle = False
        End Try
        ' Visible rows have changed, so the grid is repainted and the visible count and selection
        ' button are recalculated.
        If dgvDetalle IsNot Nothing AndAlso Not dgvDetalle.IsDisposed Then dgvDetalle.Invalidate()
        ActualizarConteoDetalleVisible()
        ActualizarBotonSeleccionDetalle()
    End Sub


    ''' <summary>
    ''' Empties every filter textbox while _suprimirFiltroDetalle is raised; the flag is cleared in
    ''' Finally even if a Clear throws. With soloTextos True, _bsDetalle keeps its current filter,
    ''' so the grid can stay filtered while the boxes look empty until the next filter pass.
    ''' </summary>
    Private Sub LimpiarFiltrosTextBoxDetalle(soloTextos As Boolean)
        _suprimirFiltroDetalle = True
        Try
            For Each txt In _txtFiltrosDetalle.Values
                txt.Clear()
            Next
            If Not soloTextos Then
                _bsDetalle.RemoveFilter()
            End If
        Finally
            _suprimirFiltroDetalle = False
        End Try
    End Sub


    ''' <summary>
    ''' Full rebind of the detail grid. The order matters: canonical End order first, optional
    ''' enrichment, binding with layout suspended, then filter row, text filters, selection, End
    ''' column visibility and finally background enrichment. Text filters are reapplied only after
    ''' _enlazandoGridDetalle is cleared, because AplicarFiltrosParcialesDetalle returns early while
    ''' it is set.
    ''' </summary>
    Private Sub EnlazarGridDetalle(dtDetalle As DataTable, Optional idsSeleccion As List(Of Integer) = Nothing)
        Dim idsEndsOrden = PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(
            PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(_asunto))
        ' When the detail is narrowed to a single End by filter, the table is enriched with the
        ' remaining Ends before binding and again afterwards by
        ' IniciarEnriquecimientoRestoEndsAcotado.
        Dim detalleAcotadoEnd = DetalleAcotadoAUnEndPorFiltro()
        If detalleAcotadoEnd Then
            EnriquecerDetalleConRestoEnds(dtDetalle, idsEndsOrden, Nothing)
        End If
        dgvDetalle.SuspendLayout()
        _enlazandoGridDetalle = True
        Try
            ' Pivot tables carry the End order in Tag next to the grid key; other tables get only
            ' the key string, so code that reads Tag must handle both shapes.
            If PorcentajeEndGridEstilo.EsTablaDetallePivot(dtDetalle) Then
                dgvDetalle.Tag = New Object() {"pe_detalle", idsEndsOrden}
            Else
                dgvDetalle.Tag = "pe_detalle"
            End If
            PorcentajeEndGridEstilo.EjecutarSinFormatoDetalleBindingComplete(
                Sub()
                    PorcentajeEndGridEstilo.EnlazarDataGridView(dgvDetalle, _bsDetalle, dtDetalle, "pe_detalle")
                End Sub)
        Finally
            ' Runs even if binding throws, so the flag never stays set and the layout is always
            ' resumed.
            _enlazandoGridDetalle = False
            dgvDetalle.ResumeLayout(True)
        End Try

        ActualizarColumnaFiltroSoldadorDetalle()
        PosicionarFilaFiltrosDetalle()
        AplicarFiltrosParcialesDetalle()
        ' Selection is restored after filtering, so ids hidden by the filter stay unselected.
        If idsSeleccion IsNot Nothing AndAlso idsSeleccion.Count > 0 Then
            RestaurarSeleccionDetallePorUnion(idsSeleccion)
        End If
        AplicarVisibilidadEndsDetalleGrid(idsEndsOrden)
        ActualizarBotonSeleccionDetalle()
        If detalleAcotadoEnd Then
            IniciarEnriquecimientoRestoEndsAcotado(dtDetalle, idsEndsOrden)
        End If
    End Sub


    ''' <summary>
    ''' Returns the distinct positive id_union values of the selected rows, in selection order. It
    ''' returns an empty list, never Nothing, when there is no grid, and ids of 0 or less are
    ''' skipped.
    ''' </summary>
    Private Function CapturarIdsUnionSeleccionados() As List(Of Integer)
        Dim ids As New List(Of Integer)
        If dgvDetalle Is Nothing Then Return ids
        For Each row As DataGridViewRow In dgvDetalle.SelectedRows
            Dim id = EnteroCelda(row, "id_union")
            If id > 0 AndAlso Not ids.Contains(id) Then ids.Add(id)
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Reselects rows whose id_union is in ids, using a HashSet for lookup. Selection events are
    ''' suppressed during the loop, and both selection handlers are then called once directly so
    ''' dependent views update a single time. Ids that have no row stay unselected and cause no
    ''' error.
    ''' </summary>
    Private Sub RestaurarSeleccionDetallePorUnion(ids As List(Of Integer))
        If dgvDetalle Is Nothing OrElse ids Is Nothing OrElse ids.Count = 0 _
            OrElse Not dgvDetalle.Columns.Contains("id_union") Then Return
        Dim setIds As New HashSet(Of Integer)(ids)
        _suprimirEventosSeleccionDetalle = True
        Try
            dgvDetalle.ClearSelection()
            For Each row As DataGridViewRow In dgvDetalle.Rows
                ' The new-row placeholder has no data and is never selected.
                If row.IsNewRow Then Continue For
                If setIds.Contains(EnteroCelda(row, "id_union")) Then
                    row.Selected = True
                End If
            Next
        Finally
            _suprimirEventosSeleccionDetalle = False
        End Try
        OnDetalleSelectionChanged(dgvDetalle, EventArgs.Empty)
        OnDetalleSelectionChangedNotas(dgvDetalle, EventArgs.Empty)
    End Sub

    Private Shared Function ResolverItemsRefreshInforme(dlg As PorcentajeEndDlgInforme.Resultado, itemsOrig As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)) As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)
        Return PorcentajeEndMarcajeUndo.ItemsRefreshDesdeDialogoInforme(dlg, itemsOrig)
    End Function

    ''' <summary>
    ''' Merges new data into the bound table instead of rebinding. It returns False without touching
    ''' the grid when there is no bound table or dtNuevo is Nothing or empty. The grid is refreshed
    ''' inside the layout suspension after the merge, and again after selection, End visibility and
    ''' count are updated.
    ''' </summary>
    Private Function AplicarActualizacionParcialDetalle(dtNuevo As DataTable, idsAfectadas As List(Of Integer), idsSeleccion As List(Of Integer)) As Boolean
        Dim dtGrid = ObtenerDataTableDetalleEnlazado()
        If dtGrid Is Nothing OrElse dtNuevo Is Nothing OrElse dtNuevo.Rows.Count = 0 Then Return False
        dgvDetalle.SuspendLayout()
        Try
            PorcentajeEndGridEstilo.EjecutarSinFormatoDetalleBindingComplete(
                Sub()
                    PorcentajeEndGridEstilo.AplicarRefreshParcial(dgvDetalle, dtGrid, dtNuevo, idsAfectadas)
                End Sub)
            dgvDetalle.Refresh()
            dgvDetalle.Invalidate()
        Finally
            dgvDetalle.ResumeLayout(True)
        End Try
        If idsSeleccion IsNot Nothing AndAlso idsSeleccion.Count > 0 Then RestaurarSeleccionDetallePorUnion(idsSeleccion)
        ' Unlike EnlazarGridDetalle, no End order is passed here.
        AplicarVisibilidadEndsDetalleGrid(Nothing)
        ActualizarConteoDetalleVisible()
        dgvDetalle.Refresh()
        dgvDetalle.Invalidate(True)
        ActualizarEstado()
        Return True
    End Function

    ''' <summary>
    ''' Captures the current detail scope fields into a new context on every call, so scope checks
    ''' always see the latest values, including _cargaDetalleExplicita.
    ''' </summary>
    Private Function CrearScopeDetalle() As PorcentajeEndMarcajeRefresh.ScopeDetalleContext
        Return New PorcentajeEndMarcajeRefresh.ScopeDetalleContext() With {
            .IdRemesaFiltroDetalle = _idRemesaFiltroDetalle,
            .IdInformeFiltroDetalle = _idInformeFiltroDetalle,
            .IdAlcanceFiltroDetalle = _idAlcanceFiltroDetalle,
            .FiltroCircuitoDetalle = _filtroCircuitoDetalle,
            .FiltroIsoDetalle = _filtroIsoDetalle,
            .CargaDetalleExplicita = _cargaDetalleExplicita
        }
    End Function

    Private Sub EstablecerUndoInformeSesion(dlg As PorcentajeEndDlgInforme.Resultado,
                                            itemsOrig As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme))
        ' Replaces any earlier undo snapshot; only the latest report-dialog action can be undone.
        _ultimaUndo = PorcentajeEndMarcajeUndo.ConstruirSnapshotTrasDialogoInforme(_funciones, dlg, itemsOrig)
    End Sub

    ''' <summary>
    ''' Builds a reduced marking filter that keeps only asunto, area, NombreTecnico, CampoTaller and
    ''' FiltroConjunto; every other criterion of fm is dropped. A positive idArea wins, otherwise
    ''' fm.IdContratoUnidad is used, otherwise 0. Example: idArea 0 and fm.IdContratoUnidad 7 give
    ''' 7. With fm Nothing, the texts are "" and FiltroConjunto is True.
    ''' </summary>
    Private Shared Function FiltroMarcajeSoloAreaProyecto(idAsunto As Integer, fm As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd, idArea As Integer) As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd
        Dim idArea0 As Integer = If(idArea > 0, idArea, If(fm IsNot Nothing, fm.IdContratoUnidad, 0))
        Return New PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd With {
            .IdAsunto = idAsunto,
            .IdContratoUnidad = idArea0,
            .NombreTecnico = If(fm IsNot Nothing, fm.NombreTecnico, ""),
            .CampoTaller = If(fm IsNot Nothing, fm.CampoTaller, ""),
            .FiltroConjunto = If(fm Is Nothing OrElse fm.FiltroConjunto, True, False)
        }
    End Function

    Private Function IdAreaResumen(snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap) As Integer
        ' Same precedence on a snapshot: a positive IdArea, then a positive
        ' FiltroMarcaje.IdContratoUnidad, else 0.
        Return If(snap.IdArea > 0, snap.IdArea, If(snap.FiltroMarcaje IsNot Nothing AndAlso snap.FiltroMarcaje.IdContratoUnidad > 0, snap.FiltroMarcaje.IdContratoUnidad, 0))
    End Function

    ''' <summary>
    ''' Nothing and whitespace both become "", so "  " and Nothing compare equal in the snapshot
    ''' checks.
    ''' </summary>
    Private Shared Function TextoSnapMarcaje(s As String) As String
        Return If(s, "").Trim()
    End Function

    ''' <summary>
    ''' Compares two reload states on every field except VerCircuitos and VerIsometricos. Texts are
    ''' trimmed before the &lt;&gt; comparison, so case follows the project's Option Compare
    ''' setting. Two Nothing filters count as equal and one Nothing filter as different.
    ''' FechaProduccion is compared even when FiltrarFechaProduccion is off.
    ''' </summary>
    Private Shared Function SnapMarcajeIgualExceptoVistaAmbito(a As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap, b As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap) As Boolean
        If TextoSnapMarcaje(a.Batch) <> TextoSnapMarcaje(b.Batch) Then Return False
        If TextoSnapMarcaje(a.BatchEnd) <> TextoSnapMarcaje(b.BatchEnd) Then Return False
        If TextoSnapMarcaje(a.Iso) <> TextoSnapMarcaje(b.Iso) Then Return False
        If TextoSnapMarcaje(a.IsoFiltro) <> TextoSnapMarcaje(b.IsoFiltro) Then Return False
        If TextoSnapMarcaje(a.CodEndDet) <> TextoSnapMarcaje(b.CodEndDet) Then Return False
        If TextoSnapMarcaje(a.CodIsoDet) <> TextoSnapMarcaje(b.CodIsoDet) Then Return False
        If a.IdArea <> b.IdArea Then Return False
        If a.SoloSugeridas <> b.SoloSugeridas Then Return False
        If a.SoloBatchPend <> b.SoloBatchPend Then Return False
        Dim fa = a.FiltroMarcaje
        Dim fb = b.FiltroMarcaje
        If fa Is Nothing AndAlso fb Is Nothing Then Return True
        If fa Is Nothing OrElse fb Is Nothing Then Return False
        If fa.IdAsunto <> fb.IdAsunto Then Return False
        If fa.IdContratoUnidad <> fb.IdContratoUnidad Then Return False
        If TextoSnapMarcaje(fa.NombreTecnico) <> TextoSnapMarcaje(fb.NombreTecnico) Then Return False
        If TextoSnapMarcaje(fa.CampoTaller) <> TextoSnapMarcaje(fb.CampoTaller) Then Return False
        If TextoSnapMarcaje(fa.CodIsometrico) <> TextoSnapMarcaje(fb.CodIsometrico) Then Return False
        If TextoSnapMarcaje(fa.CodCircuito) <> TextoSnapMarcaje(fb.CodCircuito) Then Return False
        If TextoSnapMarcaje(fa.CodEnd) <> TextoSnapMarcaje(fb.CodEnd) Then Return False
        If TextoSnapMarcaje(fa.BatchNo) <> TextoSnapMarcaje(fb.BatchNo) Then Return False
        If fa.SoloConProduccion <> fb.SoloConProduccion Then Return False
        If fa.FiltrarFechaProduccion <> fb.FiltrarFechaProduccion Then Return False
        If fa.FechaProduccion <> fb.FechaProduccion Then Return False
        If fa.FiltroConjunto <> fb.FiltroConjunto Then Return False
        If fa.IdEndRemesaFiltro <> fb.IdEndRemesaFiltro Then Return False
        If fa.IdEndInformeFiltro <> fb.IdEndInformeFiltro Then Return False
        If fa.IdAlcanceFiltro <> fb.IdAlcanceFiltro Then Return False
        If fa.RemesaInformeIgnorarFiltrosGenerales <> fb.RemesaInformeIgnorarFiltrosGenerales Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Mirror of SnapMarcajeIgualExceptoVistaAmbito: CampoTaller is left out here, while
    ''' VerCircuitos and VerIsometricos are included.
    ''' </summary>
    Private Shared Function SnapMarcajeIgualExceptoCampoTaller(a As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap, b As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap) As Boolean
        If TextoSnapMarcaje(a.Batch) <> TextoSnapMarcaje(b.Batch) Then Return False
        If TextoSnapMarcaje(a.BatchEnd) <> TextoSnapMarcaje(b.BatchEnd) Then Return False
        If TextoSnapMarcaje(a.Iso) <> TextoSnapMarcaje(b.Iso) Then Return False
        If TextoSnapMarcaje(a.IsoFiltro) <> TextoSnapMarcaje(b.IsoFiltro) Then Return False
        If TextoSnapMarcaje(a.CodEndDet) <> TextoSnapMarcaje(b.CodEndDet) Then Return False
        If TextoSnapMarcaje(a.CodIsoDet) <> TextoSnapMarcaje(b.CodIsoDet) Then Return False
        If a.IdArea <> b.IdArea Then Return False
        If a.SoloSugeridas <> b.SoloSugeridas Then Return False
        If a.SoloBatchPend <> b.SoloBatchPend Then Return False
        Dim fa = a.FiltroMarcaje
        Dim fb = b.FiltroMarcaje
        If fa Is Nothing AndAlso fb Is Nothing Then Return True
        If fa Is Nothing OrElse fb Is Nothing Then Return False
        If fa.IdAsunto <> fb.IdAsunto Then Return False
        If fa.IdContratoUnidad <> fb.IdContratoUnidad Then Return False
        If TextoSnapMarcaje(fa.NombreTecnico) <> TextoSnapMarcaje(fb.NombreTecnico) Then Return False
        If TextoSnapMarcaje(fa.CodIsometrico) <> TextoSnapMarcaje(fb.CodIsometrico) Then Return False
        If TextoSnapMarcaje(fa.CodCircuito) <> TextoSnapMarcaje(fb.CodCircuito) Then Return False
        If TextoSnapMarcaje(fa.CodEnd) <> TextoSnapMarcaje(fb.CodEnd) Then Return False
        If TextoSnapMarcaje(fa.BatchNo) <> TextoSnapMarcaje(fb.BatchNo) Then Return False
        If fa.VerCircuitos <> fb.VerCircuitos Then Return False
        If fa.VerIsometricos <> fb.VerIsometricos Then Return False
        If fa.SoloConProduccion <> fb.SoloConProduccion Then Return False
        If fa.FiltrarFechaProduccion <> fb.FiltrarFechaProduccion Then Return False
        If fa.FechaProduccion <> fb.FechaProduccion Then Return False
        If fa.FiltroConjunto <> fb.FiltroConjunto Then Return False
        If fa.IdEndRemesaFiltro <> fb.IdEndRemesaFiltro Then Return False
        If fa.IdEndInformeFiltro <> fb.IdEndInformeFiltro Then Return False
        If fa.IdAlcanceFiltro <> fb.IdAlcanceFiltro Then Return False
        If fa.RemesaInformeIgnorarFiltrosGenerales <> fb.RemesaInformeIgnorarFiltrosGenerales Then Return False
        Return True
    End Function

    ''' <summary>
    ''' True only when every other field matches and CampoTaller differs after trimming, e.g. "A"
    ''' against " A " gives False.
    ''' </summary>
    Private Shared Function SoloCambioCampoTallerMarcaje(a As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap, b As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap) As Boolean
        If Not SnapMarcajeIgualExceptoCampoTaller(a, b) Then Return False
        Dim fa = a.FiltroMarcaje
        Dim fb = b.FiltroMarcaje
        ' When both filters are Nothing the states are equal but there is no CampoTaller to
        ' differ, so the result is False.
        If fa Is Nothing OrElse fb Is Nothing Then Return False
        Return TextoSnapMarcaje(fa.CampoTaller) <> TextoSnapMarcaje(fb.CampoTaller)
    End Function

    ''' <summary>
    ''' True only when everything else matches and at least one of VerCircuitos or VerIsometricos
    ''' differs; both filters Nothing gives False.
    ''' </summary>
    Private Shared Function SoloCambioVistaAmbitoMarcaje(a As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap, b As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap) As Boolean
        If Not SnapMarcajeIgualExceptoVistaAmbito(a, b) Then Return False
        Dim fa = a.FiltroMarcaje
        Dim fb = b.FiltroMarcaje
        If fa Is Nothing OrElse fb Is Nothing Then Return False
        Return fa.VerCircuitos <> fb.VerCircuitos OrElse fa.VerIsometricos <> fb.VerIsometricos
    End Function

    ''' <summary>
    ''' Progress callback that a loader calls with the batch number and running row total; the label
    ''' update is routed to the UI thread.
    ''' </summary>
    Private Function CrearProgresoCargaDetalleSinLimite() As Action(Of Integer, Integer)
        Return Sub(lote, total)
                   EjecutarEnUi(Sub()
                                    lblEstado.Text = $"Cargando detalle sin limite... {total} filas (lote {lote})"
                                End Sub)
               End Sub
    End Function

    ''' <summary>
    ''' Runs inline when the form has no handle yet, posts with BeginInvoke from other threads
    ''' without waiting, and runs inline on the UI thread. If anything throws, including the action
    ''' itself when run inline, the action is posted again with BeginInvoke, so it may run a second
    ''' time; errors from that second attempt are swallowed.
    ''' </summary>
    Private Sub EjecutarEnUi(accion As System.Action)
        If accion Is Nothing OrElse Me.IsDisposed Then Return
        Try
            If Not Me.IsHandleCreated Then
                accion.Invoke()
                Return
            End If
            If Me.InvokeRequired Then
                Me.BeginInvoke(accion)
            Else
                accion.Invoke()
            End If
        Catch
            Try
                If Me.IsHandleCreated Then Me.BeginInvoke(accion)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Undoes IniciarCargaAccionDetalleMarcaje, posting itself to the UI thread when called from
    ''' elsewhere. The five action buttons are re-enabled whatever their state was before.
    ''' </summary>
    Private Sub LiberarCargaAccionDetalleMarcaje()
        If Me.IsDisposed Then Return
        If Me.InvokeRequired Then
            Me.BeginInvoke(New Action(AddressOf LiberarCargaAccionDetalleMarcaje))
            Return
        End If
        Me.Cursor = Cursors.Default
        MostrarCargaPanel("detalle", False)
        If btAnadirSeleccionRemesa IsNot Nothing Then btAnadirSeleccionRemesa.Enabled = True
        If btCambiarRemesaSeleccion IsNot Nothing Then btCambiarRemesaSeleccion.Enabled = True
        If btSacarDeRemesa IsNot Nothing Then btSacarDeRemesa.Enabled = True
        If btCambiarInformeSeleccion IsNot Nothing Then btCambiarInformeSeleccion.Enabled = True
        If btSacarDeInforme IsNot Nothing Then btSacarDeInforme.Enabled = True
        ActualizarBotonDetener()
    End Sub

    ''' <summary>
    ''' Touches controls directly with no InvokeRequired check, so it must be called on the UI
    ''' thread.
    ''' </summary>
    Private Sub IniciarCargaAccionDetalleMarcaje()
        Me.Cursor = Cursors.WaitCursor
        If btAnadirSeleccionRemesa IsNot Nothing Then btAnadirSeleccionRemesa.Enabled = False
        If btCambiarRemesaSeleccion IsNot Nothing Then btCambiarRemesaSeleccion.Enabled = False
        If btSacarDeRemesa IsNot Nothing Then btSacarDeRemesa.Enabled = False
        If btCambiarInformeSeleccion IsNot Nothing Then btCambiarInformeSeleccion.Enabled = False
        If btSacarDeInforme IsNot Nothing Then btSacarDeInforme.Enabled = False
        MostrarCargaPanel("detalle", True)
        ActualizarBotonDetener()
    End Sub

    Private Function TieneScopeDetalle(snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap) As Boolean
        Return PorcentajeEndMarcajeRefresh.TieneScopeDetalle(snap, CrearScopeDetalle())
    End Function

    Private Function DebeCargarDetalle(snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap) As Boolean
        Return PorcentajeEndMarcajeRefresh.DebeCargarDetalle(snap, CrearScopeDetalle())
    End Function

    ''' <summary>
    ''' Stopping the timer makes each tick fire once. If a load is already running, the reload is
    ''' skipped and not retried here.
    ''' </summary>
    Private Sub OnTimerFiltrosTick(sender As Object, e As EventArgs)
        _timerFiltros.Stop()
        If Not _cargando Then RecargarTodoAsync()
    End Sub

    ''' <summary>
    ''' Stop followed by Start restarts the interval, so a burst of filter changes triggers a single
    ''' reload after the last change.
    ''' </summary>
    Private Sub ProgramarRecargaFiltros()
        If _timerFiltros Is Nothing Then Return
        _timerFiltros.Stop()
        _timerFiltros.Start()
    End Sub

    ''' <summary>
    ''' A filter change turns off unlimited grids and explicit detail loading before the debounced
    ''' reload is scheduled.
    ''' </summary>
    Private Sub AplicarFiltros()
        _sinLimiteGrids = False
        _cargaDetalleExplicita = False
        ProgramarRecargaFiltros()
    End Sub

    Private Sub AplicarFiltrosInmediato()
        ' Cancels any pending debounce tick so this reload does not run twice.
        If _timerFiltros IsNot Nothing Then _timerFiltros.Stop()
        If Not _cargando Then RecargarTodoAsync()
    End Sub

    Private Sub OnCargarDetalle(sender As Object, e As EventArgs)
        If _cargando Then Return
        ' Sets the explicit-load flag that CrearScopeDetalle passes into the scope checks, then
        ' reloads without the debounce delay.
        _cargaDetalleExplicita = True
        AplicarFiltrosInmediato()
    End Sub

    Private Sub RefrescarCombosMarcaje()
        CargarComboBatch()
        CargarComboRemesa(0)
        CargarComboInforme(0)
        PoblarComboEndPct100(PorcentajeEndLiberacionConsultas.CargarEndsMarcajePct100(_asunto))
    End Sub

    ''' <summary>
    ''' Recognises the panel names "ambito" and "detalle"; any other name only refreshes the stop
    ''' button. Showing "ambito" records the UTC time it appeared.
    ''' </summary>
    Private Sub MostrarCargaPanel(panel As String, visible As Boolean)
        EjecutarEnUi(Sub()
                         Select Case panel
                             Case "ambito"
                                 If lblCargaAmbito IsNot Nothing Then lblCargaAmbito.Visible = visible
                                 If visible Then _cargaAmbitoMostradaDesde = DateTime.UtcNow
                             Case "detalle"
                                 If lblCargaDetalle IsNot Nothing Then lblCargaDetalle.Visible = visible
                         End Select
                         ActualizarBotonDetener()
                     End Sub)
    End Sub

    ''' <summary>
    ''' Uses a synchronous Invoke, unlike EjecutarEnUi, so the caller waits for the update. While
    ''' loading, only the hint label and load button are hidden and the grid's visibility is left as
    ''' it is. The filter panel is shown only when the grid is visible and has a data source.
    ''' </summary>
    Private Sub ActualizarVistaDetalleSinScope(detalleCargado As Boolean, cargando As Boolean)
        If Me.InvokeRequired Then
            Me.Invoke(New Action(Of Boolean, Boolean)(AddressOf ActualizarVistaDetalleSinScope), detalleCargado, cargando)
            Return
        End If

        If cargando Then
            If lblDetalleSinScope IsNot Nothing Then lblDetalleSinScope.Visible = False
            If btCargarDetalle IsNot Nothing Then btCargarDetalle.Visible = False
            Return
        End If

        Dim debeMostrarSinScope = Not detalleCargado
        If lblDetalleSinScope IsNot Nothing Then lblDetalleSinScope.Visible = debeMostrarSinScope
        If btCargarDetalle IsNot Nothing Then btCargarDetalle.Visible = debeMostrarSinScope
        If dgvDetalle IsNot Nothing Then dgvDetalle.Visible = Not debeMostrarSinScope
        If pnlFiltrosDetalle IsNot Nothing Then pnlFiltrosDetalle.Visible = (Not debeMostrarSinScope) AndAlso (dgvDetalle IsNot Nothing AndAlso dgvDetalle.DataSource IsNot Nothing)
    End Sub

    Private Sub OnFiltroDetalleChanged(sender As Object, e As EventArgs)
        If _cargando Then Return
        AplicarFiltros()
    End Sub

    ''' <summary>
    ''' True when any of the remesa, informe or alcance detail ids is positive.
    ''' </summary>
    Private Function HayFiltroExclusivoDetalleActivo() As Boolean
        Return _idRemesaFiltroDetalle > 0 OrElse _idInformeFiltroDetalle > 0 OrElse _idAlcanceFiltroDetalle > 0
    End Function

    ''' <summary>
    ''' Each button caption shows "Quitar filtro" while its id is positive, else "Ver uniones".
    ''' </summary>
    Private Sub ActualizarBotonesFiltroRemesaInforme()
        If btFiltrarUnionesRemesa IsNot Nothing Then
            btFiltrarUnionesRemesa.Text = If(_idRemesaFiltroDetalle > 0, "Quitar filtro", "Ver uniones")
        End If
        If btFiltrarUnionesInforme IsNot Nothing Then
            btFiltrarUnionesInforme.Text = If(_idInformeFiltroDetalle > 0, "Quitar filtro", "Ver uniones")
        End If
        If btFiltrarUnionesAlcance IsNot Nothing Then
            btFiltrarUnionesAlcance.Text = If(_idAlcanceFiltroDetalle > 0, "Quitar filtro", "Ver uniones")
        End If
    End Sub

    Private Sub OnDetenerOperaciones(sender As Object, e As EventArgs)
        CancelarOperacionesMarcajeEnCurso()
    End Sub

    ''' <summary>
    ''' Increments the three tokens atomically, clears both pending flags, stops both timers and
    ''' resets _recargaTrasAccionEnCurso to 0 before posting the UI cleanup through EjecutarEnUi.
    ''' </summary>
    Private Sub CancelarOperacionesMarcajeEnCurso()
        Threading.Interlocked.Increment(_cargaToken)
        Threading.Interlocked.Increment(_accionToken)
        Threading.Interlocked.Increment(_excelDetalleProyectoToken)
        _pendienteCargarTodo = False
        _pendienteRecargaDetalle = False
        If _timerFiltros IsNot Nothing Then _timerFiltros.Stop()
        If _timerFiltroDetalle IsNot Nothing Then _timerFiltroDetalle.Stop()
        Threading.Interlocked.Exchange(_recargaTrasAccionEnCurso, 0)
        EjecutarEnUi(AddressOf AplicarUiTrasCancelarOperacionesMarcaje)
    End Sub

End Class
