' Styles, sizes and wires up pivot-style DataGridViews that show END test progress, and builds the
' tooltip text for their cells. The configure methods hide id columns and set header texts. They
' then order the columns as a code column, total_uniones, and a req/ok/pte triple for each END
' code prefix. Each triple is coloured by its palette index, after which the widths are sized and
' the pivot event handlers attached. The tooltip helpers read cells by "prefix_suffix" column
' names. When _idAsuntoTooltipMarcaje is positive, they also query
' PorcentajeEndLiberacionConsultas for report dates and carrier batch data, and a failed lookup
' gives empty text or a fallback. The resize, scroll, row-paint and spool enter/leave handlers
' redraw separators and show or hide the spool popup.
Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Linq

Partial Public Module PorcentajeEndGridEstilo

    ''' <summary>
    ''' Note texts keyed by PorcentajeEndNotaOperativaConsultas.ClaveNotaUnionEnd(idUnion, idEnd).
    ''' When this is Nothing or has no non-empty entry for a key, the note tooltip falls back to the
    ''' generic "Nota operativa abierta" line.
    ''' </summary>
    Private _textoNotasUnionEndMarcaje As Dictionary(Of String, String)
    ''' <summary>
    ''' Asunto id used by every database lookup in the tooltips; zero or negative disables them, so
    ''' date tooltips come back empty and carrier tooltips fall back to the sampling-role cell.
    ''' </summary>
    Private _idAsuntoTooltipMarcaje As Integer
    ''' <summary>
    ''' Fonts passed to AnchoMaximoCeldaColumna for width measurement: the bold one for the code
    ''' column, the normal one for count columns.
    ''' </summary>
    Private ReadOnly FuenteNormal As Font
    Private ReadOnly FuenteNegrita As Font

    ''' <summary>
    ''' Finds the report code for the row and END prefix through the three-stage fallback in
    ''' CodInformeParaTooltipPivot, then formats it; an empty code yields empty text without any
    ''' query.
    ''' </summary>
    Private Function ToolTipFechaInformeDetallePivot(dgv As DataGridView, rowIndex As Integer, pref As String) As String
        Return FormatearTipFechaInforme(
            CodInformeParaTooltipPivot(dgv, rowIndex, pref))
    End Function

    ''' <summary>
    ''' Non-pivot layout with a single "informe" column; "0" counts as no report, the same as an
    ''' empty cell, so no lookup is made.
    ''' </summary>
    Private Function ToolTipFechaInformeDetalleLong(dgv As DataGridView, rowIndex As Integer) As String
        If dgv Is Nothing OrElse rowIndex < 0 Then Return ""
        Dim cod = ValorCeldaTexto(dgv, rowIndex, "informe").Trim()
        If cod = "" OrElse String.Equals(cod, "0", StringComparison.Ordinal) Then Return ""
        Return FormatearTipFechaInforme(cod)
    End Function

    ''' <summary>
    ''' Gives three outcomes: "" when the code is blank, no asunto is set or the lookup throws; a
    ''' "Fecha informe" line with the date as day/month/four-digit year; or "Sin fecha de informe"
    ''' when the lookup succeeds but finds no date.
    ''' </summary>
    Private Function FormatearTipFechaInforme(codInforme As String) As String
        Dim cod = If(codInforme, "").Trim()
        If cod = "" OrElse _idAsuntoTooltipMarcaje <= 0 Then Return ""
        Try
            Dim f = PorcentajeEndLiberacionConsultas.TryObtenerFechaInformePorCod(_idAsuntoTooltipMarcaje, cod)
            If f.HasValue Then
                ' Invariant culture keeps the slash separators and digit form whatever the thread
                ' culture is.
                Return "Fecha informe: " & f.Value.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            End If
            Return "Sin fecha de informe"
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Resolves a report code in three stages: the prefix_informe cell, then the carrier batch
    ''' lookup, then the prefix_estado cell when the detail state is report-like. For prefix P,
    ''' "P_informe" is read first, and only a blank or "0" there moves on to "P_batch".
    ''' </summary>
    Private Function CodInformeParaTooltipPivot(dgv As DataGridView, rowIndex As Integer, pref As String) As String
        If dgv Is Nothing OrElse rowIndex < 0 Then Return ""
        If String.IsNullOrWhiteSpace(pref) Then Return ""

        Dim cod = ValorCeldaTexto(dgv, rowIndex, pref & "_informe").Trim()
        If cod <> "" AndAlso cod <> "0" Then Return cod

        ' The batch lookup runs only with a batch value and an asunto id. Exceptions are
        ' swallowed, so a failing query falls through to the state-based stage instead of breaking
        ' the tooltip.
        Dim batch = ValorCeldaTexto(dgv, rowIndex, pref & "_batch").Trim()
        If batch <> "" AndAlso _idAsuntoTooltipMarcaje > 0 Then
            Try
                Dim port = PorcentajeEndLiberacionConsultas.TryObtenerPortadorBatchAsunto(
                    _idAsuntoTooltipMarcaje, batch, pref)
                If port IsNot Nothing AndAlso port.TieneInforme AndAlso
                   Not String.IsNullOrWhiteSpace(port.CodInforme) Then
                    Return port.CodInforme.Trim()
                End If
            Catch
            End Try
        End If

        ' Only the states informe, liberado, informe_rechazado and rechazado let the estado cell
        ' stand in as a report code; any other detail state returns "".
        Dim tipoDetalle = ResolverCodigoEstadoDetallePivot(dgv, rowIndex, pref)
        If tipoDetalle <> "informe" AndAlso tipoDetalle <> "liberado" AndAlso
           tipoDetalle <> "informe_rechazado" AndAlso tipoDetalle <> "rechazado" Then
            Return ""
        End If

        ' The estado text is rejected when it is a display label rather than a code: blank,
        ' prefixed with an arrow, one of the status words, or anything starting with "Informe".
        ' Whatever remains is returned as the code.
        Dim est = ValorCeldaTexto(dgv, rowIndex, pref & "_estado").Trim()
        If est = "" Then Return ""
        If est.StartsWith("←", StringComparison.Ordinal) Then Return ""
        If String.Equals(est, "informe_rechazado", StringComparison.OrdinalIgnoreCase) Then Return ""
        If String.Equals(est, "Rechazado", StringComparison.OrdinalIgnoreCase) Then Return ""
        If String.Equals(est, "Liberado", StringComparison.OrdinalIgnoreCase) Then Return ""
        If est.StartsWith("Informe", StringComparison.OrdinalIgnoreCase) Then Return ""
        Return est
    End Function

    ''' <summary>
    ''' Describes the batch's carrier union and its report or remesa. Without carrier data (no
    ''' batch, no asunto, a thrown lookup or a Nothing result) it shows the sampling-role text
    ''' instead.
    ''' </summary>
    Private Function ToolTipPortadorEstadoEndPivot(dgv As DataGridView, rowIndex As Integer, pref As String) As String
        If dgv Is Nothing OrElse rowIndex < 0 OrElse String.IsNullOrWhiteSpace(pref) Then
            Return ""
        End If

        Dim batch = ValorCeldaTexto(dgv, rowIndex, pref & "_batch").Trim()
        Dim port As PorcentajeEndLiberacionConsultas.PortadorBatchAsuntoInfo = Nothing

        If batch <> "" AndAlso _idAsuntoTooltipMarcaje > 0 Then
            Try
                port = PorcentajeEndLiberacionConsultas.TryObtenerPortadorBatchAsunto(_idAsuntoTooltipMarcaje, batch, pref)
            Catch
                port = Nothing
            End Try
        End If

        If port Is Nothing Then
            Return ToolTipMuestreoCasadoPivot(dgv, rowIndex, pref)
        End If

        ' The row's id_union is compared with the carrier's IdUnion. With row 12 and carrier 12
        ' the text reads "Portadora: esta unión (code)", and otherwise the isometric and union
        ' codes are shown. A missing id_union column leaves 0, which can't match because IdUnion
        ' must be positive.
        Dim idFilaUnion As Integer = 0
        If dgv.Columns.Contains("id_union") Then
            idFilaUnion = LeerEnteroCeldaGrid(dgv.Rows(rowIndex).Cells("id_union").Value)
        End If

        Dim sb As New System.Text.StringBuilder()
        If port.IdUnion > 0 AndAlso port.IdUnion = idFilaUnion Then
            sb.Append("Portadora: esta unión (").Append(port.CodUnion).Append(")")
        Else
            sb.Append("Portadora: ")
            If port.CodIsometrico <> "" Then
                sb.Append(port.CodIsometrico).Append(" · ")
            End If
            sb.Append("unión ").Append(port.CodUnion)
        End If

        ' Report data takes precedence over remesa data, so at most one second line is added, and
        ' the rejected marker applies only to the report line.
        If port.TieneInforme Then
            sb.Append(vbCrLf).Append("Informe: ").Append(port.CodInforme)
            If port.InformeRechazado Then
                sb.Append(" (rechazado)")
            End If
        ElseIf port.TieneRemesa Then
            sb.Append(vbCrLf).Append("Remesa: ").Append(port.CodRemesa)
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Reads prefix_rol_muestreo_tip; a missing column, Nothing or DBNull gives "". rowIndex isn't
    ''' range-checked here, and ToolTipPortadorEstadoEndPivot rejects negative indexes before
    ''' calling.
    ''' </summary>
    Private Function ToolTipMuestreoCasadoPivot(dgv As DataGridView, rowIndex As Integer, pref As String) As String
        If dgv Is Nothing OrElse pref = "" Then Return ""
        Dim colRol As String = pref & "_rol_muestreo_tip"
        If Not dgv.Columns.Contains(colRol) Then Return ""
        Dim rolObj = dgv.Rows(rowIndex).Cells(colRol).Value
        If rolObj Is Nothing OrElse IsDBNull(rolObj) Then Return ""
        Return Convert.ToString(rolObj, System.Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Shows a note only when idEnd and the row's id_union are both positive and
    ''' TieneNotaUnionEndMarcaje reports a note for that pair. The text comes from the cached
    ''' dictionary, or the generic line when no text is cached.
    ''' </summary>
    Private Function ToolTipNotaUnionEndMarcaje(dgv As DataGridView, rowIndex As Integer, idEnd As Integer) As String
        If dgv Is Nothing OrElse rowIndex < 0 OrElse idEnd <= 0 Then
            Return ""
        End If
        If Not dgv.Columns.Contains("id_union") Then
            Return ""
        End If
        Dim idUnion = LeerEnteroCeldaGrid(dgv.Rows(rowIndex).Cells("id_union").Value)
        If idUnion <= 0 OrElse Not TieneNotaUnionEndMarcaje(idUnion, idEnd) Then
            Return ""
        End If
        Dim clave = PorcentajeEndNotaOperativaConsultas.ClaveNotaUnionEnd(idUnion, idEnd)
        Dim texto As String = ""
        If _textoNotasUnionEndMarcaje IsNot Nothing AndAlso
           _textoNotasUnionEndMarcaje.TryGetValue(clave, texto) AndAlso texto <> "" Then
            Return "Nota operativa: " & texto
        End If
        Return "Nota operativa abierta"
    End Function

    ''' <summary>
    ''' Drops null, empty and whitespace parts and joins the rest with a blank line between them.
    ''' ("A", "", "B") gives "A", two line breaks, then "B"; all-empty input gives "".
    ''' </summary>
    Private Function CombinarToolTips(ParamArray partes As String()) As String
        If partes Is Nothing OrElse partes.Length = 0 Then Return ""
        Dim unidos = partes.Where(Function(p) Not String.IsNullOrWhiteSpace(p)).ToList()
        If unidos.Count = 0 Then Return ""
        Return String.Join(vbCrLf & vbCrLf, unidos)
    End Function

    ''' <summary>
    ''' Set while widths are being recalculated, so a resize raised during that work returns at once
    ''' instead of re-entering the handler.
    ''' </summary>
    Private _ajustandoAnchoCircuito As Boolean

    ''' <summary>
    ''' Chooses the width routine by grid kind (detail pivot, rules pivot, or plain fill), reading
    ''' END codes and rule criteria from the grid's Tag, then repaints.
    ''' </summary>
    Private Sub OnGridEndPivotResize(sender As Object, e As EventArgs)
        If _ajustandoAnchoCircuito Then Return
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 OrElse Not EsModoGridEndPivot(dgv) Then
            Return
        End If
        _ajustandoAnchoCircuito = True
        Try
            If EsGridDetallePivot(dgv) Then
                AjustarAnchoColumnasDetallePivot(dgv, ObtenerCodEndsDesdeTag(dgv), Nothing)
            ElseIf EsGridReglasPivot(dgv) Then
                AjustarAnchoColumnasReglasPivot(dgv, ObtenerCriteriosReglasDesdeTag(dgv), ObtenerCodEndsDesdeTag(dgv))
            Else
                RellenarAnchoGridEndPivot(dgv)
            End If
            dgv.Invalidate()
        Finally
            _ajustandoAnchoCircuito = False
        End Try
    End Sub

    ''' <summary>
    ''' Hides the spool popup on any scroll because its cell moves away under it, and repaints on
    ''' either axis so custom separators are drawn at the new offsets.
    ''' </summary>
    Private Sub OnGridEndPivotScroll(sender As Object, e As ScrollEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse Not EsModoGridEndPivot(dgv) Then
            Return
        End If
        PorcentajeEndSpoolTooltipPopup.Ocultar()
        If e.ScrollOrientation = ScrollOrientation.HorizontalScroll OrElse
           e.ScrollOrientation = ScrollOrientation.VerticalScroll Then
            dgv.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' The popup appears only over a cod_spool data cell of a detail pivot grid. Entering any other
    ''' column of that grid hides it, and it is positioned at the current cursor location.
    ''' </summary>
    Private Sub OnGridDetalleSpoolTooltipEnter(sender As Object, e As DataGridViewCellEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
            Return
        End If
        If Not EsGridDetallePivot(dgv) Then
            Return
        End If
        If Not String.Equals(dgv.Columns(e.ColumnIndex).Name, "cod_spool", StringComparison.OrdinalIgnoreCase) Then
            PorcentajeEndSpoolTooltipPopup.Ocultar()
            Return
        End If
        PorcentajeEndSpoolTooltipPopup.Mostrar(dgv, e.RowIndex, Cursor.Position)
    End Sub

    Private Sub OnGridDetalleSpoolTooltipLeave(sender As Object, e As EventArgs)
        PorcentajeEndSpoolTooltipPopup.Ocultar()
    End Sub

    ''' <summary>
    ''' Re-shows the spool popup when the cursor is already over a cod_spool cell. It exits early if
    ''' the grid or its form is disposed, disposing or without a handle, if the cursor is outside
    ''' the client area, or if the hit isn't a data cell, which excludes headers.
    ''' </summary>
    Public Sub ReintentarTooltipSpoolSiCursorEnCelda(dgv As DataGridView)
        If dgv Is Nothing OrElse dgv.IsDisposed OrElse dgv.Disposing OrElse Not dgv.IsHandleCreated Then
            Return
        End If
        Dim frm = dgv.FindForm()
        If frm IsNot Nothing AndAlso (frm.IsDisposed OrElse frm.Disposing OrElse Not frm.IsHandleCreated) Then
            Return
        End If
        If Not EsGridDetallePivot(dgv) Then
            Return
        End If
        If Not dgv.ClientRectangle.Contains(dgv.PointToClient(Cursor.Position)) Then
            Return
        End If
        Dim ptCelda = dgv.PointToClient(Cursor.Position)
        Dim hit = dgv.HitTest(ptCelda.X, ptCelda.Y)
        If hit.Type <> DataGridViewHitTestType.Cell OrElse hit.RowIndex < 0 OrElse hit.ColumnIndex < 0 Then
            Return
        End If
        If Not String.Equals(dgv.Columns(hit.ColumnIndex).Name, "cod_spool", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If
        PorcentajeEndSpoolTooltipPopup.Mostrar(dgv, hit.RowIndex, Cursor.Position)
    End Sub

    ''' <summary>
    ''' Paints separators over each row's band. For the last row it also paints from the row's
    ''' bottom down to the top of the horizontal scrollbar, so separators continue through the empty
    ''' area below the data.
    ''' </summary>
    Private Sub OnGridEndPivotRowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse Not EsModoGridEndPivot(dgv) Then
            Return
        End If
        PintarSeparadoresEnRango(dgv, e.Graphics, e.RowBounds.Top, e.RowBounds.Bottom)
        If e.RowIndex = dgv.Rows.Count - 1 Then
            Dim yFondoHasta = AlturaInferiorGridEndPivot(dgv, e.RowBounds.Bottom)
            If yFondoHasta > e.RowBounds.Bottom Then
                PintarSeparadoresEnRango(dgv, e.Graphics, e.RowBounds.Bottom, yFondoHasta)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Math.Max keeps the result at or below-row: with client height 400, scrollbar 17 and row
    ''' bottom 250, it returns 383. If rows already reach past 383, it returns yDesde and the caller
    ''' paints nothing extra.
    ''' </summary>
    Private Function AlturaInferiorGridEndPivot(dgv As DataGridView, yDesde As Integer) As Integer
        Return Math.Max(yDesde, dgv.ClientSize.Height - AlturaScrollHorizontal(dgv))
    End Function

    ''' <summary>
    ''' Flat scope grid: Spanish titles, a fixed column order, and the first visible column styled
    ''' bold and frozen.
    ''' </summary>
    Public Sub ConfigurarGridAmbito(dgv As DataGridView)
        OcultarColumnasId(dgv)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"cod_isometrico", "Isométrico"},
            {"cod_end", "END"},
            {"total_uniones", "Uniones"},
            {"end_requeridos", "Ensayos req."},
            {"end_realizados", "Ensayos ok"},
            {"end_pendientes", "Ensayos pend."},
            {"batch_no_ep", "Batch EP"}})
        OrdenarColumnas(dgv, New String() {"cod_isometrico", "cod_end", "total_uniones", "end_requeridos", "end_realizados", "end_pendientes", "batch_no_ep"})
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
    End Sub

    ''' <summary>
    ''' Same layout without the isometric column. It detaches the circuit-scope handlers in case
    ''' this grid was configured that way before, and RemoveHandler on a handler that isn't attached
    ''' does nothing.
    ''' </summary>
    Public Sub ConfigurarGridAmbitoPorEnd(dgv As DataGridView)
        OcultarColumnasId(dgv)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"cod_end", "END"},
            {"total_uniones", "Uniones"},
            {"end_requeridos", "Ensayos req."},
            {"end_realizados", "Ensayos ok"},
            {"end_pendientes", "Ensayos pend."},
            {"batch_no_ep", "Batch EP"}})
        OrdenarColumnas(dgv, New String() {"cod_end", "total_uniones", "end_requeridos", "end_realizados", "end_pendientes", "batch_no_ep"})
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.Single
        RemoveHandler dgv.SizeChanged, AddressOf OnGridAmbitoCircuitoResize
        RemoveHandler dgv.Scroll, AddressOf OnGridAmbitoCircuitoScroll
        RemoveHandler dgv.RowPostPaint, AddressOf OnGridAmbitoCircuitoRowPostPaint
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
    End Sub

    ''' <summary>
    ''' Circuit pivot whose header texts are blanked for the code and triple columns, with a fixed
    ''' 48-pixel header aligned to the bottom. With two END codes the order becomes cod_circuito,
    ''' total_uniones, then req/ok/pte for the first code and then for the second.
    ''' </summary>
    Public Sub ConfigurarGridAmbitoCircuito(dgv As DataGridView, codEnds As IEnumerable(Of String))
        OcultarColumnasId(dgv)
        If dgv.Columns.Contains("id_circuito") Then
            dgv.Columns("id_circuito").Visible = False
        End If
        ' Autosize is turned off so the explicit widths set later are kept.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 48

        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

        If dgv.Columns.Contains("cod_circuito") Then
            dgv.Columns("cod_circuito").HeaderText = ""
        End If
        If dgv.Columns.Contains("total_uniones") Then
            dgv.Columns("total_uniones").HeaderText = "Uniones"
            dgv.Columns("total_uniones").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If

        ' The canonical list decides the triple order and is reused for colouring and widths, so
        ' all three passes agree.
        Dim lista = ListaEndsCanonica(codEnds)
        Dim columnasFinales As New List(Of String) From {"cod_circuito", "total_uniones"}

        For Each codEnd In lista
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            If dgv.Columns.Contains(pref & "_req") Then dgv.Columns(pref & "_req").HeaderText = ""
            If dgv.Columns.Contains(pref & "_ok") Then dgv.Columns(pref & "_ok").HeaderText = ""
            If dgv.Columns.Contains(pref & "_pte") Then dgv.Columns(pref & "_pte").HeaderText = ""
            ' Names are added even when a column is absent, so OrdenarColumnas receives the full
            ' intended order.
            columnasFinales.AddRange(New String() {pref & "_req", pref & "_ok", pref & "_pte"})
        Next

        OrdenarColumnas(dgv, columnasFinales)

        ' Colouring runs after ordering. req, ok and pte share one palette index, so a group has
        ' one background, and its selection colour comes from the same index.
        For Each codEnd In lista
            Dim indiceEnd = IndicePaletaCodEnd(codEnd)
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            Dim bgGrupo = ColorFondoEndGrupoIndiceFila(indiceEnd, True)
            For Each suf In {"_req", "_ok", "_pte"}
                Dim colName = pref & suf
                If dgv.Columns.Contains(colName) Then
                    With dgv.Columns(colName)
                        .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        .DefaultCellStyle.BackColor = bgGrupo
                        .DefaultCellStyle.SelectionBackColor = ColorSeleccionEndIndice(indiceEnd)
                    End With
                End If
            Next
        Next

        ' Explicit widths come first, then RellenarAnchoGridEndPivot fills any remaining width.
        ' Events are hooked, the first column is bolded and frozen, and the grid is repainted.
        AjustarAnchoColumnasAmbitoCircuito(dgv, lista)
        RellenarAnchoGridEndPivot(dgv)
        EngancharEventosEndPivot(dgv)
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
        dgv.Invalidate()
    End Sub

    ''' <summary>
    ''' Same steps as the circuit pivot, keyed on id_isometrico and cod_isometrico, with
    ''' isometric-specific width sizing.
    ''' </summary>
    Public Sub ConfigurarGridAmbitoIsometrico(dgv As DataGridView, codEnds As IEnumerable(Of String))
        OcultarColumnasId(dgv)
        If dgv.Columns.Contains("id_isometrico") Then
            dgv.Columns("id_isometrico").Visible = False
        End If
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 48

        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

        If dgv.Columns.Contains("cod_isometrico") Then
            dgv.Columns("cod_isometrico").HeaderText = ""
        End If
        If dgv.Columns.Contains("total_uniones") Then
            dgv.Columns("total_uniones").HeaderText = "Uniones"
            dgv.Columns("total_uniones").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If

        Dim lista = ListaEndsCanonica(codEnds)
        Dim columnasFinales As New List(Of String) From {"cod_isometrico", "total_uniones"}

        For Each codEnd In lista
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            If dgv.Columns.Contains(pref & "_req") Then dgv.Columns(pref & "_req").HeaderText = ""
            If dgv.Columns.Contains(pref & "_ok") Then dgv.Columns(pref & "_ok").HeaderText = ""
            If dgv.Columns.Contains(pref & "_pte") Then dgv.Columns(pref & "_pte").HeaderText = ""
            columnasFinales.AddRange(New String() {pref & "_req", pref & "_ok", pref & "_pte"})
        Next

        OrdenarColumnas(dgv, columnasFinales)

        For Each codEnd In lista
            Dim indiceEnd = IndicePaletaCodEnd(codEnd)
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            Dim bgGrupo = ColorFondoEndGrupoIndiceFila(indiceEnd, True)
            For Each suf In {"_req", "_ok", "_pte"}
                Dim colName = pref & suf
                If dgv.Columns.Contains(colName) Then
                    With dgv.Columns(colName)
                        .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        .DefaultCellStyle.BackColor = bgGrupo
                        .DefaultCellStyle.SelectionBackColor = ColorSeleccionEndIndice(indiceEnd)
                    End With
                End If
            Next
        Next

        AjustarAnchoColumnasAmbitoIsometrico(dgv, lista)
        RellenarAnchoGridEndPivot(dgv)
        EngancharEventosEndPivot(dgv)
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
        dgv.Invalidate()
    End Sub

    ''' <summary>
    ''' Delegates to the generic pivot with the area id column, code column and visible first-column
    ''' title.
    ''' </summary>
    Public Sub ConfigurarGridAmbitoArea(dgv As DataGridView, codEnds As IEnumerable(Of String))
        ConfigurarGridAmbitoPivotGenerico(dgv, codEnds, "id_contrato_unidad", "cod_area", "Area")
    End Sub

    ''' <summary>
    ''' Delegates to the generic pivot with the line id column, code column and visible first-column
    ''' title.
    ''' </summary>
    Public Sub ConfigurarGridAmbitoLinea(dgv As DataGridView, codEnds As IEnumerable(Of String))
        ConfigurarGridAmbitoPivotGenerico(dgv, codEnds, "id_linea", "cod_linea", "Linea")
    End Sub

    ''' <summary>
    ''' Summary grid, unlike the pivots: counts are right-aligned, frozen columns are cleared and
    ''' Fill autosize stretches the columns, with no custom event handlers.
    ''' </summary>
    Public Sub ConfigurarGridResumenEndLiberacion(dgv As DataGridView)
        OcultarColumnasId(dgv)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"cod_end", "END"},
            {"total_uniones", "Uniones"},
            {"end_requeridos", "Ensayos req."},
            {"end_realizados", "Ensayos ok"},
            {"end_pendientes", "Ensayos pend."}})
        OrdenarColumnas(dgv, New String() {"cod_end", "total_uniones", "end_requeridos", "end_realizados", "end_pendientes"})
        For Each colName In {"total_uniones", "end_requeridos", "end_realizados", "end_pendientes"}
            If dgv.Columns.Contains(colName) Then
                dgv.Columns(colName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        LimpiarColumnasFijas(dgv)
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        PrimeraColumnaVisibleNegrita(dgv)
    End Sub

    ''' <summary>
    ''' Shared pivot setup for area and line. It differs from the circuit and isometric versions in
    ''' giving the first column a visible title rather than a blank one.
    ''' </summary>
    Private Sub ConfigurarGridAmbitoPivotGenerico(dgv As DataGridView, codEnds As IEnumerable(Of String),
                                                   colId As String, colCod As String, tituloPrimeraCol As String)
        OcultarColumnasId(dgv)
        If dgv.Columns.Contains(colId) Then
            dgv.Columns(colId).Visible = False
        End If
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 48

        dgv.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomCenter

        If dgv.Columns.Contains(colCod) Then
            dgv.Columns(colCod).HeaderText = tituloPrimeraCol
        End If
        If dgv.Columns.Contains("total_uniones") Then
            dgv.Columns("total_uniones").HeaderText = "Uniones"
            dgv.Columns("total_uniones").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        End If

        Dim lista = ListaEndsCanonica(codEnds)
        Dim columnasFinales As New List(Of String) From {colCod, "total_uniones"}

        For Each codEnd In lista
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            If dgv.Columns.Contains(pref & "_req") Then dgv.Columns(pref & "_req").HeaderText = ""
            If dgv.Columns.Contains(pref & "_ok") Then dgv.Columns(pref & "_ok").HeaderText = ""
            If dgv.Columns.Contains(pref & "_pte") Then dgv.Columns(pref & "_pte").HeaderText = ""
            columnasFinales.AddRange(New String() {pref & "_req", pref & "_ok", pref & "_pte"})
        Next

        OrdenarColumnas(dgv, columnasFinales)

        For Each codEnd In lista
            Dim indiceEnd = IndicePaletaCodEnd(codEnd)
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            Dim bgGrupo = ColorFondoEndGrupoIndiceFila(indiceEnd, True)
            For Each suf In {"_req", "_ok", "_pte"}
                Dim colName = pref & suf
                If dgv.Columns.Contains(colName) Then
                    With dgv.Columns(colName)
                        .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        .DefaultCellStyle.BackColor = bgGrupo
                        .DefaultCellStyle.SelectionBackColor = ColorSeleccionEndIndice(indiceEnd)
                    End With
                End If
            Next
        Next

        AjustarAnchoColumnasAmbitoPivotGenerico(dgv, lista, colCod)
        RellenarAnchoGridEndPivot(dgv)
        EngancharEventosEndPivot(dgv)
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
        dgv.Invalidate()
    End Sub

    ''' <summary>
    ''' Each width comes from AnchoMaximoCeldaColumna. The code column uses the bold font, matching
    ''' the bold styling requested for the first visible column, while counts use the normal font.
    ''' total_uniones also passes its header text "Uniones".
    ''' </summary>
    Private Sub AjustarAnchoColumnasAmbitoPivotGenerico(dgv As DataGridView, codEnds As IList(Of String), colCod As String)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return

        If dgv.Columns.Contains(colCod) Then
            dgv.Columns(colCod).Width = AnchoMaximoCeldaColumna(dgv, colCod, FuenteNegrita, 12, 90, 520, False, Nothing, Nothing)
        End If
        If dgv.Columns.Contains("total_uniones") Then
            dgv.Columns("total_uniones").Width = AnchoMaximoCeldaColumna(dgv, "total_uniones", FuenteNormal, 12, 52, 90, True,
                                                                        New String() {"Uniones"}, Nothing)
        End If

        ' A Nothing END list leaves the triple widths as they were.
        If codEnds IsNot Nothing Then
            For Each codEnd In codEnds
                Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
                For Each suf In {"_req", "_ok", "_pte"}
                    Dim colName = pref & suf
                    If dgv.Columns.Contains(colName) Then
                        dgv.Columns(colName).Width = AnchoMaximoCeldaColumna(dgv, colName, FuenteNormal, 12, 28, 120, False, Nothing, Nothing)
                    End If
                Next
            Next
        End If
    End Sub

End Module
