' Opens report documents and runs marking actions from the detail grid of the END percentage form.
' A double-click on a report or state cell turns that row's report code into an id_informe. It
' then opens the document and offers a PDF upload when the returned message says none exists. The
' context-menu handlers read the selected row into a marking context (union, END prefix,
' normalised state). That context decides which menu items are enabled and also feeds the
' remittance dialog. The grid is either flat or a pivot whose per-END columns share a prefix, as
' in "<pref>_id_end", and most helpers branch on EsDetallePivotGrid. The clicked column index
' stored on double-click is read again later to choose the pivot prefix.
Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing
Imports System.Globalization
Imports System.Windows.Forms
Imports JalnoVio.BuscadorListaColumnaControl

Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

#Region "Variables de instancia"

#End Region

#Region "Ver informe / PDF desde el grid"

    ''' <summary>Doble click en columnas del grid que representan informes (incl. EndConObservacion):
    ''' '_informe', 'informe', 'estado_end' o '_estado' (= misma columna que estado_end).
    ''' Resuelve el id_informe de ESA celda (no el seleccionado del combo).</summary>
    Private Sub OnDetalleCellDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' Clicks that arrive while the grid is being loaded are ignored, so a rebind cannot open
        ' documents by accident.
        If _cargando Then Return
        ' Header clicks report index -1, and the upper bounds guard against indices that went
        ' stale after the rows changed.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        If e.RowIndex >= dgvDetalle.Rows.Count OrElse e.ColumnIndex >= dgvDetalle.Columns.Count Then Return

        Dim colName As String = dgvDetalle.Columns(e.ColumnIndex).Name
        If Not EsColumnaInformeParaVerPdf(colName) Then Return

        ' The clicked cell is remembered so that ResolverContextoFilaMarcajeDetalle picks the
        ' pivot prefix from this same column rather than from the combo.
        _ctxDetalleColIndex = e.ColumnIndex
        _ctxDetalleRowIndex = e.RowIndex

        ' Only the clicked row is selected, unless it was already part of the selection, so later
        ' actions that read SelectedRows(0) work on this row.
        If Not dgvDetalle.Rows(e.RowIndex).Selected Then
            dgvDetalle.ClearSelection()
            dgvDetalle.Rows(e.RowIndex).Selected = True
        End If

        Dim row As DataGridViewRow = dgvDetalle.Rows(e.RowIndex)
        ' The id comes from the clicked row and column, never from the report combo; zero or less
        ' means no usable report code and the click does nothing.
        Dim idInforme As Integer = ResolverIdInformeDesdeCeldaDetalle(row, colName)
        If idInforme <= 0 Then
            Return
        End If

        Dim soloHistorial As Boolean = (chkHistorialPdfInforme IsNot Nothing AndAlso chkHistorialPdfInforme.Checked)
        Dim prevCursor As Cursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Dim msg As String
        ' Try/Finally restores the previous cursor even when opening the document throws; the
        ' exception itself still propagates.
        Try
            msg = PorcentajeEndMarcajeAcciones.VerDocumentoEndInforme(_asunto, _auth_id, _id_cliente, _funciones,
                                                                     idInforme, soloHistorial, Me)
        Finally
            Me.Cursor = prevCursor
        End Try

        ' An empty message means there is nothing to tell the user.
        If String.IsNullOrWhiteSpace(msg) Then Return

        ' A missing PDF is detected only by this substring of the returned text, so changing that
        ' wording in VerDocumentoEndInforme silently removes the upload offer; missing PDF gets an
        ' information icon, any other message a warning.
        Dim sinPdf As Boolean = msg.IndexOf("no tiene PDF subido", StringComparison.OrdinalIgnoreCase) >= 0
        Dim ico As MessageBoxIcon = If(sinPdf, MessageBoxIcon.Information, MessageBoxIcon.Warning)
        If sinPdf AndAlso MessageBox.Show(msg & vbCrLf & vbCrLf & "¿Desea subir el PDF ahora?",
                                          Text, MessageBoxButtons.YesNo, ico) = DialogResult.Yes Then
            ' The combo is moved to this report before the upload handler runs, so both refer to
            ' the same id_informe; the handler receives the grid's sender and event args.
            SeleccionarInformeEnComboPorId(idInforme)
            OnSubirPdfInformeSeleccionado(sender, e)
            Return
        End If
        MessageBox.Show(msg, Text, MessageBoxButtons.OK, ico)
    End Sub

    ''' <summary>Columnas de detalle plano o EndConObservacion que llevan id_informe en otra columna.</summary>
    Private Shared Function EsColumnaInformeParaVerPdf(colName As String) As Boolean
        ' Examples: "informe" in any case → True; "RX_informe" → True (suffix is case-sensitive);
        ' "estado_end" → True; "RX_estado" → True; "RX_estado_cod" → False; a bare "estado" →
        ' False.
        If String.IsNullOrWhiteSpace(colName) Then Return False
        Dim n As String = colName.Trim()
        If String.Equals(n, "informe", StringComparison.OrdinalIgnoreCase) Then Return True
        If n.EndsWith("_informe", StringComparison.Ordinal) Then Return True
        If String.Equals(n, "estado_end", StringComparison.OrdinalIgnoreCase) Then Return True
        ' EndConObservacion: columna codEnd_estado (sin sufijo _cod)
        If n.EndsWith("_estado", StringComparison.Ordinal) AndAlso
           Not n.EndsWith("_estado_cod", StringComparison.Ordinal) Then Return True
        Return False
    End Function

    ''' <summary>Códigos de informe (no vacíos ni metadatos de texto de la tabla).</summary>
    Private Shared Function EsCodigoInformeUtilParaPdf(cod As String) As Boolean
        ' Null becomes empty; after trimming, empty, "0", text starting with an arrow, "Informe…"
        ' labels and the state words below are rejected, so only real codes reach the database
        ' lookup.
        Dim c As String = If(cod, "").Trim()
        If c.Length = 0 OrElse String.Equals(c, "0", StringComparison.Ordinal) Then Return False
        If c.StartsWith("←", StringComparison.Ordinal) Then Return False
        If c.StartsWith("Informe", StringComparison.OrdinalIgnoreCase) Then Return False
        If String.Equals(c, "Liberado", StringComparison.OrdinalIgnoreCase) Then Return False
        If String.Equals(c, "Rechazado", StringComparison.OrdinalIgnoreCase) Then Return False
        If String.Equals(c, "informe_rechazado", StringComparison.OrdinalIgnoreCase) Then Return False
        If String.Equals(c, "Remesa", StringComparison.OrdinalIgnoreCase) Then Return False
        If String.Equals(c, "Marcado", StringComparison.OrdinalIgnoreCase) Then Return False
        Return True
    End Function

    ''' <summary>Obtiene el código de informe de la celda clicada y devuelve su gstpr_wm_informe.id_informe.</summary>
    Private Function ResolverIdInformeDesdeCeldaDetalle(fila As DataGridViewRow, colName As String) As Integer
        ' Zero means "no report"; the callers treat any value <= 0 as nothing to open.
        If fila Is Nothing OrElse _funciones Is Nothing OrElse _asunto <= 0 Then Return 0

        Dim codigo As String = ""
        ' Columna final (Grid / pivot plano) o columna de informe del pivot (U/R).
        If String.Equals(colName, "informe", StringComparison.OrdinalIgnoreCase) OrElse
           colName.EndsWith("_informe", StringComparison.Ordinal) Then
            codigo = TextoCeldaVerId(fila, colName)
        ElseIf EsDetallePivotGrid() Then
            ' In the pivot the END prefix comes from the clicked column name, so an estado cell
            ' maps to the informe and estado columns of the same END.
            Dim pref As String = PorcentajeEndGridEstilo.ResolverPrefijoEndColumnaDetallePivot(colName)
            If String.IsNullOrWhiteSpace(pref) Then Return 0
            ' Prioridad: col_informe del END que el usuario toca (historial vivo).
            codigo = TextoCeldaVerId(fila, pref & "_informe")
            ' Carga vieja del pivot: _informe vacío pero estado con código de informe.
            If Not EsCodigoInformeUtilParaPdf(codigo) Then
                Dim estadoCod As String = TextoCeldaVerId(fila, pref & "_estado")
                If EsCodigoInformeUtilParaPdf(estadoCod) Then
                    codigo = estadoCod
                End If
            End If
        Else
            ' The flat grid has a single END per row, so it reads the fixed "informe" column and
            ' falls back to "estado_end".
            codigo = TextoCeldaVerId(fila, "informe")
            If Not EsCodigoInformeUtilParaPdf(codigo) Then
                Dim estadoCod As String = TextoCeldaVerId(fila, "estado_end")
                If EsCodigoInformeUtilParaPdf(estadoCod) Then
                    codigo = estadoCod
                End If
            End If
        End If

        ' The code is checked again because both candidates may have been placeholders; only then
        ' is it resolved to an id within the current asunto.
        If Not EsCodigoInformeUtilParaPdf(codigo) Then Return 0
        Return MiActividadTareasConsultas.ResolverIdInformePorCodigo(_funciones, _asunto, codigo)
    End Function

    ''' <summary>Sincroniza el combo de informes con el id indicado (sin disparar recarga de grid).</summary>
    Private Sub SeleccionarInformeEnComboPorId(idInforme As Integer)
        ' Exceptions from the search control are swallowed, so a failed selection does not stop
        ' the upload that follows.
        If idInforme <= 0 OrElse busInforme Is Nothing Then Return
        Try
            busInforme.SeleccionarPorId(idInforme)
        Catch
        End Try
    End Sub

#End Region

#Region "Marcaje desde detalle (marcar solo / marcar+remesa / añadir fila a remesa / confirmar ensayo)"

    Private Sub OnCorregirProduccionClick(sender As Object, e As EventArgs)
        ' Only the first selected row is corrected, even when several are selected.
        If dgvDetalle.SelectedRows.Count = 0 Then Exit Sub
        CorregirProduccionFilaAsync(dgvDetalle.SelectedRows(0))
    End Sub

    ''' <summary>Formulario de corrección de producción (unicode); debe crearse en el hilo de UI.</summary>
    Private Function MostrarDialogoCorregirProduccion(codIso As String, codUnion As String,
                                                      soldadorBatch As String, wpsBatch As String,
                                                      idSoldBatch As Integer, idWpsBatch As Integer,
                                                      idSoldProd As Integer, idWpsProd As Integer,
                                                      batchNoEp As String, codEnd As String,
                                                      lk As PorcentajeEndAsuntoConsultas.LookupsPorcentajeEnd) As (Soldador As Integer, Wps As Integer)?
        ' The dialog is built inside EjecutarEnUi so it is created on the UI thread when reached
        ' from async code; the lambda fills resultado only on OK, so cancelling returns Nothing.
        Dim resultado As (Soldador As Integer, Wps As Integer)? = Nothing
        EjecutarEnUi(Sub()
                         Using frm As New Form_ProduccionEndG(_funciones, _asunto, _auth_id, _id_cliente, codIso, codUnion,
                                                              soldadorBatch, wpsBatch, idSoldBatch, idWpsBatch,
                                                              idSoldProd, idWpsProd, batchNoEp, codEnd, lk, Me)
                             If frm.ShowDialog(Me) = DialogResult.OK Then
                                 resultado = (frm.IdSoldadorSeleccionado, frm.IdWpsSeleccionado)
                             End If
                         End Using
                     End Sub)
        Return resultado
    End Function

    Private Function ResolverIdContratoUnidad(row As DataGridViewRow) As Integer
        ' An area chosen in the filter wins over the row's own id_contrato_unidad; zero comes back
        ' when neither has a value.
        Dim fromFiltro As Integer = IdAreaSeleccionada()
        If fromFiltro > 0 Then Return fromFiltro
        Return EnteroCelda(row, "id_contrato_unidad")
    End Function

    Private Function ResolverConfigZonaTecnico(row As DataGridViewRow) As PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd
        Dim idCu As Integer = ResolverIdContratoUnidad(row)
        ' Without a unit there is no zone configuration, and ResolverContextoRemesaMarcaje then
        ' leaves the technician code unset.
        If idCu <= 0 Then Return Nothing
        Return PorcentajeEndAsuntoConsultas.ObtenerZonaTecnico(_asunto, idCu)
    End Function

    Private Function ResolverUbicacionFsFiltro() As String
        ' "F" for field (campo), "S" for workshop (taller), empty when neither radio is checked.
        If rbCampo IsNot Nothing AndAlso rbCampo.Checked Then Return "F"
        If rbTaller IsNot Nothing AndAlso rbTaller.Checked Then Return "S"
        Return ""
    End Function

    Private Function ResolverContextoRemesaMarcaje(row As DataGridViewRow) As PorcentajeEndDlgRemesa.ContextoRemesa
        Dim ctx As New PorcentajeEndDlgRemesa.ContextoRemesa With {
            .ZonaCfg = ResolverConfigZonaTecnico(row),
            .UbicacionFs = ResolverUbicacionFsFiltro(),
            .NombreTecnico = _nombreTecnicoFiltro
        }

        ' The END chosen in the 100% combo takes priority; only when it is unset is the END read
        ' from the row, through the prefix columns in the pivot or id_end/cod_end in the flat
        ' grid.
        Dim idEnd As Integer = IdEndPct100Seleccionado()
        If idEnd <= 0 AndAlso row IsNot Nothing Then
            If EsDetallePivotGrid() Then
                Dim ctxFila = ResolverContextoFilaMarcajeDetalle(row)
                Dim pref As String = If(ctxFila.HasValue, ctxFila.Value.Pref, "")
                If Not String.IsNullOrWhiteSpace(pref) Then
                    idEnd = EnteroCelda(row, pref & "_id_end")
                    ctx.CodEnd = CodEndDesdePref(pref)
                End If
            Else
                idEnd = EnteroCelda(row, "id_end")
                ctx.CodEnd = Convert.ToString(row.Cells("cod_end").Value, CultureInfo.InvariantCulture)
            End If
        ElseIf idEnd > 0 Then
            If cboEndPct100 IsNot Nothing AndAlso cboEndPct100.SelectedItem IsNot Nothing Then
                ctx.CodEnd = Convert.ToString(cboEndPct100.SelectedItem, CultureInfo.InvariantCulture)
            End If
        End If
        ctx.IdEnd = idEnd

        ' The RX technique is read only when the grid has that column; a DBNull value converts to
        ' an empty string.
        If row IsNot Nothing AndAlso dgvDetalle.Columns.Contains("end_ut_rx_efectivo") Then
            ctx.TecnicaRx = Convert.ToString(row.Cells("end_ut_rx_efectivo").Value, CultureInfo.InvariantCulture).Trim()
        End If

        If ctx.ZonaCfg IsNot Nothing Then
            If ctx.ZonaCfg.CodEmpleado.HasValue Then ctx.CodEmpleadoTecnico = ctx.ZonaCfg.CodEmpleado.Value
        End If
        Return ctx
    End Function

    Private Function ConfirmarMarcajeSiCupoGlobalCumplido(idUnion As Integer, idEnd As Integer) As Boolean
        ' Returning True means "go ahead without asking". It does so when any id is missing, when
        ' the percentage is 0 or at least 100, or when the production-based quota is not yet met.
        If _asunto <= 0 OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return True
        Dim cupo As PorcentajeEndLiberacionConsultas.CupoGlobalEndUnidad = PorcentajeEndLiberacionConsultas.ConsultarCupoGlobalEndUnidad(_asunto, idUnion, idEnd)
        If cupo.Porcentaje <= 0D OrElse cupo.Porcentaje >= 100D Then Return True
        If Not cupo.CupoSegunProduccionCumplido() Then Return True

        ' Formatting with "0.##" gives 12.5 → "12.5" and 10 → "10" in the confirmation text.
        Dim pct As String = cupo.Porcentaje.ToString("0.##", CultureInfo.InvariantCulture)
        Dim unidad As String = If(String.IsNullOrWhiteSpace(cupo.CodUnidad), "—", cupo.CodUnidad)
        Dim codEnd As String = If(String.IsNullOrWhiteSpace(cupo.CodEnd), "END", cupo.CodEnd)
        Return MessageBox.Show(
            "El porcentaje de END " & codEnd & " (" & pct & "%) ya está cumplido en la unidad " & unidad & " (" &
            cupo.Marcadas.ToString(CultureInfo.InvariantCulture) & " marcadas de " &
            cupo.ReqSegunProduccion.ToString(CultureInfo.InvariantCulture) & " requeridas según " &
            cupo.Producidas.ToString(CultureInfo.InvariantCulture) & " uniones producidas)." &
            vbCrLf & vbCrLf &
            "¿Desea marcar esta unión igualmente?",
            "Cupo END cumplido",
            MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
    End Function

    ''' <summary>Solo admite la remesa del buscador si el END y el filtro campo/taller encajan;
    ''' si no, el diálogo propondrá una remesa compatible (o crear una nueva).</summary>
    Private Function IdRemesaCompatibleDelBuscador(idEnd As Integer) As Integer
        Dim idRm As Integer = IdRemesaSeleccionada()
        ' With no remittance or no END there is nothing to check, so the searcher value is
        ' returned as it is.
        If idRm <= 0 OrElse idEnd <= 0 Then Return idRm
        ' An incompatible remittance becomes 0, so the dialog proposes a compatible one instead of
        ' preselecting it.
        If PorcentajeEndMarcajeAcciones.RemesaCompatibleMarcaje(_funciones, idRm, idEnd, ResolverUbicacionFsFiltro()) Then
            Return idRm
        End If
        Return 0
    End Function

    ''' <summary>Primer END de la lista no compatible con la remesa (campo/taller).</summary>
    Private Function EndNoAdmitidoEnRemesa(idRemesa As Integer, idsEnd As IEnumerable(Of Integer),
                                           ubicacionFs As String) As Integer
        ' Returns the first END id that fails the check; 0 means all passed, or there was no
        ' remittance or list. Ids <= 0 are skipped, and each END costs one compatibility query.
        If idRemesa <= 0 OrElse idsEnd Is Nothing Then Return 0
        For Each idEnd In idsEnd
            If idEnd > 0 AndAlso
               Not PorcentajeEndMarcajeAcciones.RemesaCompatibleMarcaje(_funciones, idRemesa, idEnd, ubicacionFs) Then
                Return idEnd
            End If
        Next
        Return 0
    End Function

    Private Function ElegirRemesaParaMarcaje(row As DataGridViewRow) As Integer
        Dim ctx = ResolverContextoRemesaMarcaje(row)
        ' The dialog opens with the row's context and the compatible searcher remittance
        ' preselected; cancelling or an id <= 0 returns 0.
        Dim resultado = PorcentajeEndDlgRemesa.Mostrar(Me, _asunto, _funciones, ctx,
                                                       IdRemesaCompatibleDelBuscador(ctx.IdEnd))
        If resultado.Cancelado OrElse resultado.IdRemesa <= 0 Then
            Return 0
        End If
        ' The remittance combo is refreshed to the chosen remittance so later actions see it.
        RefrescarComboRemesaMarcaje(resultado.IdRemesa)
        Return resultado.IdRemesa
    End Function

    Private Function ResolverContextoFilaMarcajeDetalle(row As DataGridViewRow) As ContextoFilaMarcajeDetalle?
        ' Nothing is returned when there is no row or no id_union; callers then disable the menu
        ' or skip the row.
        If row Is Nothing Then Return Nothing
        Dim idUnion As Integer = EnteroCelda(row, "id_union")
        If idUnion <= 0 Then Return Nothing
        ' Unlike EnteroCelda, these direct Cells(name) reads require the column to exist in both
        ' grid layouts.
        Dim codIso As String = Convert.ToString(row.Cells("cod_isometrico").Value, CultureInfo.InvariantCulture)
        Dim ctx As New ContextoFilaMarcajeDetalle With {
            .IdUnion = idUnion,
            .CodIso = codIso,
            .EsPivot = EsDetallePivotGrid()
        }
        If ctx.EsPivot Then
            ' Pivot: el contexto lo manda la columna CLICADA (prefijo del codEnd).
            Dim colName As String = ""
            ' The stored index may be -1 or stale, so it is bounds-checked. Without a prefix from
            ' the clicked column, the combo END is used; without either, there is no context.
            If _ctxDetalleColIndex >= 0 AndAlso _ctxDetalleColIndex < dgvDetalle.Columns.Count Then
                colName = dgvDetalle.Columns(_ctxDetalleColIndex).Name
            End If
            Dim pref As String = PorcentajeEndGridEstilo.ResolverPrefijoEndColumnaDetallePivot(colName)
            If String.IsNullOrWhiteSpace(pref) Then pref = PrefEndDesdeCodEndSeleccionado()
            If String.IsNullOrWhiteSpace(pref) Then Return Nothing
            ctx.Pref = pref
            ctx.IdEnd = EnteroCelda(row, pref & "_id_end")
            ctx.IdEndRequerido = EnteroCelda(row, pref & "_id_end_requerido")
            ' The state is normalised so the menu rules can compare against "sin_marcar",
            ' "marcado" and "remesa".
            ctx.Estado = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells(pref & "_estado_cod").Value, CultureInfo.InvariantCulture))
            ctx.CodEnd = CodEndDesdePref(pref)
        Else
            ctx.Pref = ""
            ctx.IdEnd = EnteroCelda(row, "id_end")
            ' The flat grid has no required-END column, so IdEndRequerido stays 0.
            ctx.IdEndRequerido = 0
            ctx.Estado = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells("estado_end").Value, CultureInfo.InvariantCulture))
            ctx.CodEnd = Convert.ToString(row.Cells("cod_end").Value, CultureInfo.InvariantCulture)
        End If
        Return ctx
    End Function

    Private Sub ActualizarMenuMarcajeDetalleContextual()
        ' Items are looked up by name; if any is missing the method returns and leaves every item
        ' as it was.
        Dim mnuSolo = TryCast(_ctxDetalle.Items("mnuMarcarSolo"), ToolStripMenuItem)
        Dim mnuRemesa = TryCast(_ctxDetalle.Items("mnuMarcarYRemesa"), ToolStripMenuItem)
        Dim mnuAnadir = TryCast(_ctxDetalle.Items("mnuAnadirFilaRemesa"), ToolStripMenuItem)
        Dim mnuConfirmar = TryCast(_ctxDetalle.Items("mnuConfirmarEnsayo"), ToolStripMenuItem)
        If mnuSolo Is Nothing OrElse mnuRemesa Is Nothing OrElse mnuAnadir Is Nothing OrElse mnuConfirmar Is Nothing Then Return
        ' Everything is disabled before the selection is evaluated, so no action stays enabled
        ' without a valid row context.
        mnuSolo.Enabled = False
        mnuRemesa.Enabled = False
        mnuAnadir.Enabled = False
        mnuConfirmar.Enabled = False
        If dgvDetalle.SelectedRows.Count = 0 Then Return

        Dim row = dgvDetalle.SelectedRows(0)
        Dim ctx = ResolverContextoFilaMarcajeDetalle(row)
        If Not ctx.HasValue Then Return
        Dim c As ContextoFilaMarcajeDetalle = ctx.Value

        If c.EsPivot Then
            ' Marcar: sin_marcar (con UT/RX aplicable a este END o END cubierto por muestreo).
            If c.Estado = "sin_marcar" AndAlso UtRxAplicaOEsMuestreoCubierto(row, c.Pref, c.CodEnd) Then
                mnuSolo.Enabled = True
                mnuRemesa.Enabled = True
            ElseIf EsFilaMuestreoCubierta(row, c.Pref) Then
                mnuSolo.Enabled = True
                mnuRemesa.Enabled = True
            End If
            If c.Estado = "marcado" Then mnuAnadir.Enabled = True
            ' Confirming is allowed for remittance, marked or markable rows, but only when the row
            ' has a real id_end for this prefix.
            If c.Estado = "remesa" OrElse c.Estado = "marcado" OrElse
               (c.Estado = "sin_marcar" AndAlso UtRxAplicaOEsMuestreoCubierto(row, c.Pref, c.CodEnd)) Then
                mnuConfirmar.Enabled = (c.IdEnd > 0)
            End If
        Else
            ' Detalle plano: el estado de la fila manda.
            If c.Estado = "sin_marcar" Then
                mnuSolo.Enabled = True
                mnuRemesa.Enabled = True
            ElseIf c.Estado = "marcado" Then
                mnuAnadir.Enabled = True
            End If
        End If
    End Sub

    Private Sub OnMarcarSoloDetalleContextual(sender As Object, e As EventArgs)
        ' The last two flags select "add row to remittance" and "confirm inspection"; those two
        ' handlers pass Cancelar as the action together with their flag.
        EjecutarMarcajeDetalleMenuAsync(AccionMarcajeDetalle.MarcarSolo, False, False)
    End Sub

    Private Sub OnMarcarYRemesaDetalleContextual(sender As Object, e As EventArgs)
        EjecutarMarcajeDetalleMenuAsync(AccionMarcajeDetalle.MarcarYRemesa, False, False)
    End Sub

    Private Sub OnAnadirFilaRemesaDetalleContextual(sender As Object, e As EventArgs)
        EjecutarMarcajeDetalleMenuAsync(AccionMarcajeDetalle.Cancelar, True, False)
    End Sub

    Private Sub OnConfirmarEnsayoDetalleContextual(sender As Object, e As EventArgs)
        EjecutarMarcajeDetalleMenuAsync(AccionMarcajeDetalle.Cancelar, False, True)
    End Sub

    Private Function EsDetallePivotGrid() As Boolean
        ' The layout is detected from the bound DataTable on every call, so it follows whatever
        ' table is currently bound.
        Return PorcentajeEndGridEstilo.EsTablaDetallePivot(ObtenerDataTableDetalleEnlazado())
    End Function

    Private Function FechaAccionMarcaje() As Date
        ' Time is dropped from the picker value, and today is used when there is no picker.
        Return If(dtpFechaProduccion Is Nothing, Date.Today, dtpFechaProduccion.Value.Date)
    End Function

    ''' <summary>Prefijo pivot (cod_end) asociado a un id_end (WPS arrastrado).</summary>
    Private Function PrefEndDesdeIdEnd(idEnd As Integer) As String
        If idEnd <= 0 Then Return ""
        ' The combo map is text → id, so it is searched backwards; the text is converted to a
        ' column prefix with SafeCodEndCol.
        For Each kv In _endPct100IdPorTexto
            If kv.Value = idEnd Then Return PorcentajeEndLiberacionConsultas.SafeCodEndCol(kv.Key)
        Next
        If _funciones Is Nothing Then Return ""
        ' As a fallback the END code is read from the database; the id is formatted with the
        ' invariant culture, so only digits enter the SQL text.
        Return PorcentajeEndLiberacionConsultas.SafeCodEndCol(
            _funciones.Consulta_string("SELECT cod_end FROM gstpr_wm_end WHERE id_end = " & idEnd.ToString(CultureInfo.InvariantCulture), "cod_end"))
    End Function

    Private Function PrefEndDesdeCodEndSeleccionado() As String
        Return PrefEndDesdeIdEnd(IdEndPct100Seleccionado())
    End Function

    Private Function CodEndDesdePref(pref As String) As String
        ' Reverse lookup: finds the combo text whose column-safe form matches the prefix, ignoring
        ' case; when none matches, the prefix itself is returned.
        For Each kv In _endPct100IdPorTexto
            If String.Equals(PorcentajeEndLiberacionConsultas.SafeCodEndCol(kv.Key), pref, StringComparison.OrdinalIgnoreCase) Then Return kv.Key
        Next
        Return pref
    End Function

    ''' <summary>Uniones confirmadas del grid para la END indicada.</summary>
    Private Function RecogerItemsConfirmadoMarcaje(pref As String) As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)
        Dim res As New List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)()
        Dim idEndCbo As Integer = IdEndPct100Seleccionado()
        Dim codEnd As String = CodEndDesdePref(pref)
        ' One item is built per selected row, in SelectedRows order; the row's prefixed id_end
        ' falls back to the combo END.
        For Each row As DataGridViewRow In dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)()
            Dim id As Integer = EnteroCelda(row, "id_union")
            Dim idEnd As Integer = EnteroCelda(row, pref & "_id_end")
            If idEnd <= 0 Then idEnd = idEndCbo
            ' Rows without a union or an END are skipped, as are rows where UT/RX does not apply
            ' or whose report state counts as accepted.
            If id <= 0 OrElse idEnd <= 0 Then Continue For
            ' Informe aceptado (estado_cod) → no marcable.
            If Not UtRxAplicaEnFilaDetalle(row, pref, codEnd) Then Continue For
            Dim estadoInf As String = Convert.ToString(row.Cells(pref & "_estado_cod").Value, CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
            If PorcentajeEndLiberacionConsultas.InformeAceptadoDetalleMarcaje(estadoInf) Then Continue For
            res.Add(New PorcentajeEndMarcajeAcciones.MarcajeItemInforme() With {
                .IdUnion = id,
                .IdEnd = idEnd,
                .IdEndRequerido = EnteroCelda(row, pref & "_id_end_requerido")
            })
        Next
        Return res
    End Function

    Private Shared Function EnteroCelda(row As DataGridViewRow, col As String) As Integer
        ' Missing columns, Nothing and DBNull all give 0; any other value is converted with the
        ' invariant culture, and non-numeric text throws.
        If Not row.DataGridView.Columns.Contains(col) Then Return 0
        Dim v = row.Cells(col).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Actualiza el número en el texto y el tooltip a partir del snapshot activo.</summary>
    Private Sub ActualizarBotonDeshacer()
        If btDeshacer Is Nothing Then Return
        ' The button is enabled only when a snapshot exists and has an action; for example, a
        ' snapshot with 3 report rows shows "Deshacer (3)".
        Dim hay = _ultimaUndo IsNot Nothing AndAlso _ultimaUndo.TieneAccion
        btDeshacer.Enabled = hay
        If hay Then
            Dim n = _ultimaUndo.FilasInforme.Count.ToString(CultureInfo.InvariantCulture)
            btDeshacer.Text = "Deshacer (" & n & ")"
            Dim tip = "Deshacer: " & _ultimaUndo.Descripcion
            ' One ToolTip is created and kept in the button's Tag, then reused on later refreshes
            ' instead of creating a new one each time.
            Dim toolTip = TryCast(btDeshacer.Tag, ToolTip)
            If toolTip Is Nothing Then
                toolTip = New ToolTip()
                btDeshacer.Tag = toolTip
            End If
            toolTip.SetToolTip(btDeshacer, tip)
        Else
            ' When disabled the text is reset, but the last tooltip text is kept.
            btDeshacer.Text = "Deshacer"
        End If
    End Sub

    ''' <summary>Excel «detalle proyecto» (histórico temporal) cuelga de sus propios permisos
    ''' (<see cref="PermisoExcelDetalleProyecto"/>).</summary>
    Private Sub AplicarVisibilidadExcelDetalleProyecto()
        If btExcelDetalleProyecto Is Nothing Then Return
        ' The Excel project-detail button and the Welding Book button share this one permission.
        Dim visible As Boolean = PermissionGuard.TienePermiso(_permisos, PermisoExcelDetalleProyecto)
        btExcelDetalleProyecto.Visible = visible
        If btWeldingBook IsNot Nothing Then btWeldingBook.Visible = visible
    End Sub

#End Region

#Region "Eventos de usuario sobre el marcaje"

    ''' <summary>Abre Configurar_Porcentaje_End en modo marcaje para poder trabajar las dos
    ''' pantallas a la vez. Si ya hay uno abierto se le da foco.</summary>
    Private Sub OnAbrirEspecificacion(sender As Object, e As EventArgs)
        ' Permission is checked first; an open configuration form for the same asunto already in
        ' marking mode is only activated, not duplicated.
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_configurar_porcentaje_end", Me) = False Then Return
        For Each f As Form In Application.OpenForms
            If TypeOf f Is Configurar_Porcentaje_End Then
                Dim frm = CType(f, Configurar_Porcentaje_End)
                If frm._asunto = _asunto AndAlso frm.ModoMarcaje Then
                    frm.Activate()
                    Exit Sub
                End If
            End If
        Next
        Dim frme As New Configurar_Porcentaje_End
        frme._asunto = _asunto
        frme._auth_id = _auth_id
        ' The configuration form stores the client id as text, so it is converted with the
        ' invariant culture.
        frme._id_cliente = _id_cliente.ToString(CultureInfo.InvariantCulture)
        frme._permisos = _permisos
        frme.ModoMarcaje = True
        frme.Show()
    End Sub

    Private Sub OnVerInformeSeleccionado(sender As Object, e As EventArgs)
        ' This combo-driven variant warns when no report is selected, and unlike the double-click
        ' it neither changes the cursor nor moves the combo.
        Dim idInforme = IdInformeSeleccionado()
        If idInforme <= 0 Then
            MessageBox.Show("Seleccione un informe válido en el combo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim soloHistorial As Boolean = (Me.chkHistorialPdfInforme IsNot Nothing AndAlso Me.chkHistorialPdfInforme.Checked)
        Dim msg = PorcentajeEndMarcajeAcciones.VerDocumentoEndInforme(_asunto, _auth_id, _id_cliente, _funciones, idInforme, soloHistorial, Me)
        If Not String.IsNullOrWhiteSpace(msg) Then
            Dim sinPdf As Boolean = msg.IndexOf("no tiene PDF subido", StringComparison.OrdinalIgnoreCase) >= 0
            Dim ico = If(sinPdf, MessageBoxIcon.Information, MessageBoxIcon.Warning)
            If sinPdf AndAlso MessageBox.Show(msg & vbCrLf & vbCrLf & "¿Desea subir el PDF ahora?",
                                              Me.Text, MessageBoxButtons.YesNo, ico) = DialogResult.Yes Then
                ' The combo already holds this report, so the upload handler is called directly.
                OnSubirPdfInformeSeleccionado(sender, e)
                Return
            End If
            MessageBox.Show(msg, Me.Text, MessageBoxButtons.OK, ico)
        End If
    End Sub

#End Region

End Class
