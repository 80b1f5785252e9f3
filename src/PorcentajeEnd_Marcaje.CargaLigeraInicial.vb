Imports System.Globalization
Imports MySqlConnector

''' <summary>
''' Piezas del marcaje END: carga ligera inicial (combos de batch, remesa, informe y alcance,
''' override Rx/PAUT), marcaje masivo al 100 %, recarga completa (ámbito, detalle, contadores y
''' colores), recálculo y detalle del resumen de informe.
''' </summary>
Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ''' <summary>Momento (UTC) en que se mostró por última vez el aviso «Cargando ámbito...».</summary>
    Private _cargaAmbitoMostradaDesde As DateTime = DateTime.MinValue
    ''' <summary>Combo Rx/PAUT: valor que se fuerza en las uniones seleccionadas del detalle.</summary>
    Private cboUtRxOverride As ComboBox
    Private ReadOnly _ttUtRxOverride As New ToolTip()
    Private ReadOnly _ttTotalesAmbito As New ToolTip()
    Private _asuntoRxOverrideValor As Integer

#Region "Carga ligera inicial"

    ''' <summary>Batches del asunto (batch · END) para el selector del ámbito.</summary>
    Private Function ConsultarEndsAmbito() As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarBatchNos(_asunto)
    End Function

    ''' <summary>Remesas del asunto para el buscador (abiertas, o también cerradas).</summary>
    Private Function ConsultarEtiquetasRx(verCerradas As Boolean) As DataTable
        Return PorcentajeEndMarcajeAcciones.CargarRemesasAbiertas(_asunto, verCerradas)
    End Function

    ''' <summary>Informes del asunto para el buscador de informes.</summary>
    Private Function ConsultarEtiquetasTope() As DataTable
        Return PorcentajeEndMarcajeAcciones.CargarInformesAsunto(_asunto)
    End Function

    ''' <summary>Alcances guardados del asunto para el buscador de alcances.</summary>
    Private Function ConsultarMarcasTr() As DataTable
        Return PorcentajeEndAlcancePersistencia.CargarAlcancesAsunto(_asunto)
    End Function

    Private Sub PoblarCombosEnd(dtBatches As DataTable)
        PoblarComboBatch(dtBatches)
    End Sub

    ''' <summary>
    ''' Rellena remesa, informe y alcance. Si «+ cerradas» cambió mientras se consultaba, la lista
    ''' de remesas se vuelve a pedir con el valor actual.
    ''' </summary>
    Private Sub PoblarCombosRemesaNota(verCerradasConsultado As Boolean, dtRemesas As DataTable,
                                       dtInformes As DataTable, dtAlcances As DataTable)
        If VerRemesasCerradas() = verCerradasConsultado Then
            PoblarComboRemesa(dtRemesas)
        Else
            CargarComboRemesa()
        End If
        PoblarComboInforme(dtInformes)
        PoblarComboAlcance(dtAlcances)
    End Sub

    ''' <summary>Uniones del asunto con Rx/PAUT forzado (override vivo no vacío).</summary>
    Private Function ObtenerAsuntoRxOverride() As Integer
        Dim dt = _funciones.Consulta_datatable_p(
            "SELECT COUNT(DISTINCT o.id_union) AS n FROM DodoM_porcentaje_end_ut_rx_override o " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = o.id_union AND u.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
            "WHERE i.id_asunto = @a AND o.f_eliminar IS NULL AND TRIM(IFNULL(o.end_ut_rx, '')) <> ''",
            New List(Of MySqlParameter) From {New MySqlParameter("@a", _asunto)})
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse dt.Rows(0).IsNull("n") Then Return 0
        Return Convert.ToInt32(dt.Rows(0)("n"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Valor Rx/PAUT más forzado en el asunto ("PAUT" o "Rx"); "" (automático) si no hay ninguno.
    ''' </summary>
    Private Function ObtenerUtRxOverrideDefault() As String
        Dim dt = _funciones.Consulta_datatable_p(
            "SELECT UPPER(TRIM(o.end_ut_rx)) AS valor, COUNT(*) AS n FROM DodoM_porcentaje_end_ut_rx_override o " &
            "INNER JOIN gstpr_wm_uniones u ON u.id_union = o.id_union AND u.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
            "WHERE i.id_asunto = @a AND o.f_eliminar IS NULL AND TRIM(IFNULL(o.end_ut_rx, '')) <> '' " &
            "GROUP BY UPPER(TRIM(o.end_ut_rx)) ORDER BY n DESC LIMIT 1",
            New List(Of MySqlParameter) From {New MySqlParameter("@a", _asunto)})
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ""
        Select Case Convert.ToString(dt.Rows(0)("valor"), CultureInfo.InvariantCulture)
            Case "PAUT", "UT" : Return "PAUT"
            Case "RX" : Return "Rx"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>Uniones del asunto con Rx/PAUT forzado; se muestra en la ayuda del combo.</summary>
    Private Property _asuntoRxOverride As Integer
        Get
            Return _asuntoRxOverrideValor
        End Get
        Set(value As Integer)
            _asuntoRxOverrideValor = value
            If cboUtRxOverride IsNot Nothing Then
                _ttUtRxOverride.SetToolTip(cboUtRxOverride,
                    "Rx/PAUT a forzar en las uniones seleccionadas del detalle." & vbCrLf &
                    value.ToString(CultureInfo.InvariantCulture) & " unión(es) del asunto con Rx/PAUT forzado.")
            End If
        End Set
    End Property

    ''' <summary>Combo Rx/PAUT de la zona de marcaje ("" = automático).</summary>
    Private Function CrearComboUtRxOverride() As ComboBox
        cboUtRxOverride = New ComboBox() With {
            .Width = 118,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .FormattingEnabled = True,
            .Margin = New Padding(0, 5, 2, 0)
        }
        cboUtRxOverride.Items.AddRange(New Object() {"", "PAUT", "Rx"})
        cboUtRxOverride.SelectedIndex = 0
        AddHandler cboUtRxOverride.Format,
            Sub(s, e)
                If String.IsNullOrEmpty(Convert.ToString(e.Value, CultureInfo.InvariantCulture)) Then e.Value = "Rx/PAUT: auto"
            End Sub
        ' Only a choice made by the user is saved; setting the default from code does not save.
        AddHandler cboUtRxOverride.SelectionChangeCommitted, AddressOf OnUtRxOverrideComboCommitted
        _asuntoRxOverride = _asuntoRxOverrideValor
        Return cboUtRxOverride
    End Function

    Private Async Sub OnUtRxOverrideComboCommitted(sender As Object, e As EventArgs)
        If _cargando OrElse cboUtRxOverride Is Nothing Then Return
        Await GuardarUtRxOverrideSeleccionAsync(Convert.ToString(cboUtRxOverride.SelectedItem, CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Fin de la carga inicial: deja el aviso de ámbito visible al menos un segundo desde que se
    ''' mostró, para que no parpadee, y libera la pantalla.
    ''' </summary>
    Private Sub MostrarCargaAlMenosUnSegundo()
        If _cerrando OrElse IsDisposed Then Return
        _cargando = False
        ActualizarBotonDetener()
        ' «Cargar todo» or a detail filter chosen during the initial load is applied now.
        If _pendienteCargarTodo OrElse _pendienteRecargaDetalle Then
            Dim recargarTodo As Boolean = _pendienteCargarTodo
            _pendienteCargarTodo = False
            _pendienteRecargaDetalle = False
            If recargarTodo Then RecargarTodoAsync() Else RecargarDetalleAsync()
        End If
        Dim restanteMs As Integer = 1000 - CInt(Math.Min(1000, (DateTime.UtcNow - _cargaAmbitoMostradaDesde).TotalMilliseconds))
        If restanteMs <= 0 Then
            MostrarCargaPanel("ambito", False)
            Return
        End If
        If lblCargaAmbito IsNot Nothing Then lblCargaAmbito.Visible = True
        Dim t As New Timer() With {.Interval = restanteMs}
        AddHandler t.Tick,
            Sub(s, e)
                t.Stop()
                t.Dispose()
                ' A load started meanwhile owns the label now.
                If Not _cargando AndAlso Not _cerrando AndAlso Not IsDisposed Then MostrarCargaPanel("ambito", False)
            End Sub
        t.Start()
    End Sub

#End Region

#Region "Marcaje masivo al 100 %"

    ''' <summary>Filtros de texto del grid de detalle (columna resuelta → texto), para acotar igual que en pantalla.</summary>
    Private Function CapturarFiltrosExtrasDetalle() As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each kv In _txtFiltrosDetalle
            Dim col = ResolverColumnaFiltroDetalle(kv.Key)
            Dim valor = (If(kv.Value?.Text, "")).Trim()
            If String.IsNullOrEmpty(col) OrElse valor.Length = 0 Then Continue For
            res(col) = valor
        Next
        Return res
    End Function

    ''' <summary>
    ''' Uniones del ámbito actual con regla al 100 % del END y sin marcar (una fila por unión),
    ''' acotadas también por los filtros de texto del grid de detalle.
    ''' </summary>
    Private Function ObtenerUnionesSinMarcaPct100Ambito(idEnd As Integer,
                                                        filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd,
                                                        filtrosExtras As Dictionary(Of String, String),
                                                        isoFiltro As String) As DataTable
        Dim f = If(filtro IsNot Nothing, filtro.CopiaSinCodEnd(), New PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd With {.IdAsunto = _asunto})
        If String.IsNullOrWhiteSpace(f.CodIsometrico) AndAlso Not String.IsNullOrWhiteSpace(isoFiltro) Then f.CodIsometrico = isoFiltro.Trim()
        Dim dt As DataTable = PorcentajeEndLiberacionConsultas.CargarUnionesSinMarcaPct100Ambito(_asunto, idEnd, f)
        If dt.Rows.Count > 0 AndAlso filtrosExtras IsNot Nothing AndAlso filtrosExtras.Count > 0 Then
            Dim expr = filtrosExtras.Where(Function(kv) dt.Columns.Contains(kv.Key)).
                Select(Function(kv) ConstruirExpresionFiltroContiene(dt, kv.Key, kv.Value)).
                Where(Function(x) x <> "").ToList()
            If expr.Count > 0 Then
                dt = New DataView(dt) With {.RowFilter = String.Join(" AND ", expr)}.ToTable()
            End If
        End If
        ' A union matching several rules, or several technicians, comes back more than once.
        Dim unicas = dt.Clone()
        Dim vistos As New HashSet(Of Integer)
        For Each r As DataRow In dt.Rows
            If vistos.Add(Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)) Then unicas.ImportRow(r)
        Next
        Return unicas
    End Function

#End Region

#Region "Recarga completa"

    ''' <summary>Antes de consultar: índice de spool coherente con el batch y título del ámbito.</summary>
    Private Sub PrecargarDatosMarcajeDesdeFiltro()
        AsegurarIndiceSpoolCoherenteConFiltros()
        ActualizarTituloAmbitoMarcaje()
    End Sub

    ''' <summary>Muestra el ámbito en cuanto llega y recuenta los filtros rápidos (A / N/A) del filtro.</summary>
    Private Sub AplicarFiltroRapidoUnificadoMarcaje(filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd,
                                                    dtAmbito As DataTable, codEnds As List(Of String))
        If dgvAmbito Is Nothing OrElse dgvAmbito.IsDisposed Then Return
        EnlazarGridAmbito(filtro, dtAmbito, codEnds)
        ProgramarActualizarContadoresFiltrosRapidos()
    End Sub

    ''' <summary>
    ''' Con un isométrico buscado y el ámbito por isométrico, selecciona y muestra la primera fila
    ''' que coincide, para que sus contadores queden a la vista.
    ''' </summary>
    Private Sub AplicarCoincidenciaIsoPendProyectoAContadores()
        If dgvAmbito Is Nothing OrElse Not dgvAmbito.Columns.Contains("cod_isometrico") Then Return
        Dim iso As String = If(txtBuscarIso IsNot Nothing, txtBuscarIso.Text.Trim(), "")
        If iso.Length = 0 Then Return
        For Each fila As DataGridViewRow In dgvAmbito.Rows
            If fila.IsNewRow Then Continue For
            Dim cod As String = Convert.ToString(fila.Cells("cod_isometrico").Value, CultureInfo.InvariantCulture)
            If cod IsNot Nothing AndAlso cod.IndexOf(iso, StringComparison.OrdinalIgnoreCase) >= 0 Then
                dgvAmbito.ClearSelection()
                fila.Selected = True
                If fila.Visible Then dgvAmbito.FirstDisplayedScrollingRowIndex = fila.Index
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fin de la recarga: ámbito rehecho desde el detalle si cambió, detalle enlazado (o vaciado si
    ''' ya no hay alcance), índice de spool, aviso de límite de filas y contadores rápidos.
    ''' </summary>
    Private Sub ActualizarContadoresVisiblesMarcaje(dtDetalle As DataTable,
                                                    filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd,
                                                    ambitoUsado As DataTable)
        If _cerrando OrElse IsDisposed Then Return
        If ambitoUsado IsNot Nothing AndAlso ambitoUsado IsNot _ambitoCruzadoMarcaje Then
            EnlazarGridAmbito(filtro, ambitoUsado, Nothing)
        End If
        Dim snap = CapturarEstadoRecarga()
        If dtDetalle IsNot Nothing Then
            CompletarRecargaDetalleMarcaje(dtDetalle, snap, CapturarIdsUnionSeleccionados(), False)
            AplicarIndiceSpoolDesdeDetallePivot(dtDetalle, CodEndsDetalleActuales())
        ElseIf Not DebeCargarDetalle(snap) Then
            LimpiarGridDetalleMarcaje("el detalle está vacío, cerrado o en proyecto")
        End If
        ActualizarUiLimiteGrids(ambitoUsado, dtDetalle)
        ProgramarActualizarContadoresFiltrosRapidos()
    End Sub

    ''' <summary>Repinta de una vez los dos grids (estados, avisos de notas y color de spool).</summary>
    Private Sub AplicarColoresUnaPasada()
        If dgvAmbito IsNot Nothing AndAlso Not dgvAmbito.IsDisposed Then dgvAmbito.Invalidate()
        PorcentajeEndGridEstilo.RefrescarAvisoNotasEnDetalleMarcaje(dgvDetalle, True)
    End Sub

    ''' <summary>En la vista por circuito, añade al título cuántos circuitos tienen END requerido.</summary>
    Private Sub CantidadCircuitosMarcados()
        ActualizarTituloAmbitoMarcaje()
        If gbAmbitoMarcaje Is Nothing OrElse chkVerCircuitos Is Nothing OrElse Not chkVerCircuitos.Checked Then Return
        Dim dt = TryCast(dgvAmbito.DataSource, DataTable)
        If dt Is Nothing Then Return
        Dim colsReq = dt.Columns.Cast(Of DataColumn)().Where(Function(c) c.ColumnName.EndsWith("_req", StringComparison.Ordinal)).ToList()
        Dim n As Integer = dt.AsEnumerable().Count(Function(r) colsReq.Any(Function(c) Entero(r, c.ColumnName) > 0))
        gbAmbitoMarcaje.Text &= " · " & n.ToString(CultureInfo.InvariantCulture) & " circuito(s) con END requerido"
    End Sub

    ''' <summary>Totales del ámbito cargado (uniones, requeridos, realizados, pendientes y END) como ayuda del grupo.</summary>
    Private Sub PrecargarCantidadesTrabajadasEjecucionLocal()
        If gbAmbitoMarcaje Is Nothing Then Return
        Dim dt = TryCast(dgvAmbito.DataSource, DataTable)
        If dt Is Nothing Then Return
        Dim total As Integer = 0, req As Integer = 0, realiz As Integer = 0, pend As Integer = 0
        AgregarTotalesDesdeAmbito(dt, total, req, realiz, pend)
        Dim texto As String = "Uniones: " & total.ToString(CultureInfo.InvariantCulture) &
                              " · Requeridos: " & req.ToString(CultureInfo.InvariantCulture) &
                              " · Realizados: " & realiz.ToString(CultureInfo.InvariantCulture) &
                              " · Pendientes: " & pend.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                              "END: " & TextoTiposEndAmbito(ContarTiposEndAmbito(dt), Nothing, dt)
        _ttTotalesAmbito.SetToolTip(gbAmbitoMarcaje, texto)
        _ttTotalesAmbito.SetToolTip(dgvAmbito, texto)
    End Sub

#End Region

#Region "Recalcular y resumen de informe"

    ''' <summary>Ejecuta el recálculo END del asunto; devuelve el aviso a mostrar ("" si fue bien).</summary>
    Private Function ObtenerComentarioRevisionHoras() As String
        Dim err As String = PorcentajeEndLiberacionConsultas.EjecutarRecalc(_asunto)
        If String.IsNullOrWhiteSpace(err) Then Return ""
        Return "El recálculo END no terminó: " & err
    End Function

    ''' <summary>Detalle del resumen de informe: mismo ámbito (área del proyecto) que su resumen.</summary>
    Private Function CargarDetalleResumenInforme(estado As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap, idArea As Integer) As DataTable
        Dim filtroArea = FiltroMarcajeSoloAreaProyecto(_asunto, estado.FiltroMarcaje, idArea)
        Return PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEnd(_asunto, "", "", "", idArea, False, False, 0, LimiteFilasActivo(), filtroArea)
    End Function

#End Region

End Class
