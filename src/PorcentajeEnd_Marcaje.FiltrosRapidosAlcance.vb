' Toggles a scope filter on the detail grid and runs two fixed quick filters that list the
' selected END's unions in one state. The quick filters open a compact dialog, which can add those
' unions to a remesa or export it to Excel through the two callbacks below. The scope toggle
' changes the shared _idAlcanceFiltroDetalle, suspends or restores the other detail filters and
' clears the remesa and informe ids. While _cargando is set, it only marks
' _pendienteRecargaDetalle instead of reloading. After the dialog asks for a reload, only the END
' ids found in the listed rows are refreshed.
Imports MySqlConnector
Imports System.Windows.Forms.DataVisualization.Charting

Imports DataGridViewAutoFilter


Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    Private Async Sub OnFiltrarDetalleAlcance(sender As Object, e As EventArgs)
        Dim idAlcance As Integer = IdAlcanceSeleccionado()
        ' A value of zero or below means the finder has no usable scope, so nothing is toggled.
        If idAlcance <= 0 Then
            MessageBox.Show("Seleccione un alcance válido en el buscador.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If _cargando Then
            ' Durante la carga solo se actualiza el estado del filtro; la recarga queda pendiente.
            If _idAlcanceFiltroDetalle = idAlcance Then
                _idAlcanceFiltroDetalle = 0
                RestaurarFiltrosDetalleSuspendidos()
            Else
                SuspenderFiltrosDetalleParaExclusivo(4)
                _idAlcanceFiltroDetalle = idAlcance
                ' 3f2: al activar el alcance como filtro se LIMPIAN Remesa e Informe —en
                ' origen del botón y externos, tal y como pide el diseño.
                _idRemesaFiltroDetalle = 0
                _idInformeFiltroDetalle = 0
                If chkRemesaInformeIgnorarFiltros IsNot Nothing Then chkRemesaInformeIgnorarFiltros.Checked = True
            End If
            ActualizarBotonesFiltroRemesaInforme()
            ' This is evaluated after the toggle, so it reflects the new set of exclusive filters,
            ' including the case where turning the scope off leaves none active.
            _cargaDetalleExplicita = HayFiltroExclusivoDetalleActivo()
            _pendienteRecargaDetalle = True
            Exit Sub
        End If
        ' Clicking again with the same scope turns the filter off, so the button works as an
        ' on/off toggle.
        If _idAlcanceFiltroDetalle = idAlcance Then
            _idAlcanceFiltroDetalle = 0
            ' Se restauran los filtros suspendidos y se relanza la recarga.
            RestaurarFiltrosDetalleSuspendidos()
        Else
            ' The other detail filters are suspended before the scope id is stored, so that
            ' RestaurarFiltrosDetalleSuspendidos can bring them back when the scope is toggled
            ' off.
            SuspenderFiltrosDetalleParaExclusivo(4)
            _idAlcanceFiltroDetalle = idAlcance
            ' 3f2: al activar el alcance como filtro se LIMPIAN Remesa e Informe —en
            ' origen del botón y externos, tal y como pide el diseño.
            _idRemesaFiltroDetalle = 0
            _idInformeFiltroDetalle = 0
            If chkRemesaInformeIgnorarFiltros IsNot Nothing Then chkRemesaInformeIgnorarFiltros.Checked = True
        End If
        ActualizarBotonesFiltroRemesaInforme()
        _cargaDetalleExplicita = HayFiltroExclusivoDetalleActivo()
        ' The reload is awaited before the notes are notified, so they see the grid already
        ' filtered.
        Await RecargarDetalleAsync()
        NotificarCambioContextoNotas()
    End Sub

#Region "Filtros rápidos fijos A / N/A"

    Private Async Sub OnFiltroRapidoA(sender As Object, e As EventArgs)
        ' Passing True marks the list as pending at the laboratory, and False marks it as pending
        ' in production.
        Await MostrarFiltroRapidoUnionesAsync("ok_sin_informe", "OK sin informe (A) — reclamar al laboratorio", True)
    End Sub

    Private Async Sub OnFiltroRapidoNa(sender As Object, e As EventArgs)
        Await MostrarFiltroRapidoUnionesAsync("n_a_sin_informe", "N/A sin informe — pendiente producción", False)
    End Sub

    Private Async Function MostrarFiltroRapidoUnionesAsync(estadoEnd As String, tituloBase As String, esLab As Boolean) As Task
        Dim codEnd As String = CodEndPct100SeleccionadoTexto()
        ' Without an END code there is nothing to query, so no cursor change or dialog happens.
        If codEnd = "" Then
            MessageBox.Show("Seleccione un END en el combo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If
        Dim filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd = ConstruirFiltroMarcajeDesdeUi(
        _filtroIsoDetalle,
        codEnd,
        "",
        _filtroCircuitoDetalle)
        Dim prevCursor As System.Windows.Forms.Cursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Dim dt As DataTable = Nothing
        Try
            ' The query runs on the thread pool so the form stays responsive. The Finally block
            ' restores the cursor on success, on error and on the early exit.
            dt = Await Task.Run(Function() LeerUnionesFiltroRapido(filtro, codEnd, estadoEnd))
        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Function
        Finally
            Me.Cursor = prevCursor
        End Try
        ' An empty or missing result shows a message and never opens the dialog.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("No hay uniones " & codEnd & " en ese estado para el alcance filtrado.",
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Function
        End If

        Dim titulo As String = tituloBase & " · " & codEnd
        ' The count uses the invariant culture, so 12 rows with END X give "12 unión(es) · END X".
        Dim resumen As String = dt.Rows.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " unión(es) · END " & codEnd

        ' --- DIÁLOGO COMPACTO ---
        Dim opc As New PorcentajeEndDlgListaFiltrada.Opciones() With {
            .Titulo = titulo,
            .Resumen = resumen,
            .DtUniones = dt,
            .CodEnd = codEnd,
            .EsPendienteLaboratorio = esLab,
            .EsPendienteProduccion = Not esLab,
            .OnAnadirRemesaAsync = Function(filas) AnadirFilasFiltroRapidoRemesaAsync(filas),
            .OnExcelRemesaAsync = Function(idR) GenerarExcelRemesaFiltroRapidoAsync(idR)
        }
        Dim res = PorcentajeEndDlgListaFiltrada.Mostrar(Me, opc)
        ' When the dialog reports no change, no refresh is done.
        If Not res.Recargar Then Exit Function

        ' Refrescar datos y el detalle de las uniones tocadas.
        Await RecargarDatosTrasAccionAsync(
            PorcentajeEndFiltrosRapidosConsultas.LeerFilasUnionDesdeDataTable(dt).Select(Function(f) f.IdEnd).Distinct().ToList(),
            PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback, False, False)
        ProgramarActualizarContadoresFiltrosRapidos()
    End Function

    ' Añade las filas elegidas a una remesa. Devuelve (terminado, idRemesa, mensaje).
    Private Async Function AnadirFilasFiltroRapidoRemesaAsync(filas As IList(Of PorcentajeEndFiltrosRapidosConsultas.FilaUnionFiltroRapido)) As Task(Of (Boolean, Integer, String))
        If filas Is Nothing OrElse filas.Count = 0 Then Return (False, 0, "Sin uniones.")
        Dim tecnica As String = ""
        Try
            ' The technique comes only from the first row, and any error is swallowed, leaving an
            ' empty technique for the remesa choice.
            If filas.Count > 0 AndAlso _funciones IsNot Nothing Then tecnica = PorcentajeEndMarcajeAcciones.LeerTecnicaEfectivaUnion(_funciones, filas(0).IdUnion)
        Catch
        End Try
        Dim idRemesa As Integer = ElegirRemesaFiltroRapido(tecnica)
        ' Cancelling the choice returns an empty message, unlike the "Sin uniones." case.
        If idRemesa <= 0 Then Return (False, 0, "")
        ' Each state is trimmed and lower-cased, and a blank or null state falls back to
        ' "ok_sin_informe". For example, " OK_Sin_Informe " becomes "ok_sin_informe".
        Dim tuplas = filas.Select(Function(f) (f.IdUnion, f.IdEnd, (If(f.EstadoEnd, "")).Trim().ToLowerInvariant())).
                           Select(Function(t) (t.Item1, t.Item2, If(t.Item3 = "", "ok_sin_informe", t.Item3)))
        Dim res As (Integer, Integer, String) = Await PorcentajeEndMarcajeAcciones.AnadirUnionesSeleccionRemesaAsync(
            _funciones, _auth_id, tuplas, idRemesa, 0)
        ' A generic message is supplied only when nothing was added and the action gave no text of
        ' its own; otherwise its message passes through unchanged.
        If res.Item1 <= 0 AndAlso String.IsNullOrWhiteSpace(res.Item3) Then Return (False, idRemesa, "Ninguna unión pudo añadirse a la remesa.")
        Return (res.Item1 > 0, idRemesa, res.Item3)
    End Function

    ' Genera el Excel agregado de una remesa. Devuelve la ruta generada.
    Private Async Function GenerarExcelRemesaFiltroRapidoAsync(idRemesa As Integer) As Task(Of String)
        ' For an invalid id the caller receives this text where a path would normally be.
        If idRemesa <= 0 Then Return "Remesa no válida."
        Dim textoRemesa As String = ""
        ' The remesa label comes from the finder's current selection and stays empty if that
        ' control is absent.
        If busRemesa IsNot Nothing Then textoRemesa = busRemesa.TextoSeleccionado
        Dim rutaGenerada As String = Await Task.Run(
            Function()
                Return PorcentajeEndMarcajeAcciones.ExportarRemesaDetalladoAgregadoExcel(_funciones, idRemesa, textoRemesa)
            End Function)
        Return rutaGenerada
    End Function

#End Region


End Class
