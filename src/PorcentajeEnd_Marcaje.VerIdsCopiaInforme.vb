' Provides the context-menu actions of the marking form's detail grid and report search box. The
' "view ids" action takes the detail row and column saved in _ctxDetalleRowIndex and
' _ctxDetalleColIndex, loads one identifier row for that union (and END, when known), turns it
' into label/value items and opens a dialog that highlights the id matching the clicked column.
' ConstruirDestinosTareaMarcaje builds union, remesa and informe task contexts from the same row
' and falls back to a free task. The report search box gets copy actions for code, date and
' laboratory: the Opening handler enables them, and each click reloads the report data. Clicking a
' pivot batch cell selects that batch in a combo.
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    ''' <summary>
    ''' Maps a detail column name to the id key the dialog should highlight. The resolver's prefix
    ''' marks a pivot column, and the rest of the name picks the key. For example, if the resolver
    ''' returns "RX" for "RX_remesa", the suffix "_remesa" gives id_end_remesa. Any other pivot
    ''' suffix falls to id_end. Other names go through the fixed table, and unknown or blank names
    ''' give an empty key.
    ''' </summary>
    Private Shared Function ClaveIdDestacadaDetalle(colName As String) As String
        If String.IsNullOrWhiteSpace(colName) Then Return ""
        Dim n As String = colName.Trim()
        Dim pref As String = PorcentajeEndGridEstilo.ResolverPrefijoEndColumnaDetallePivot(n)
        ' The length check requires a real suffix, so a name equal to the prefix itself falls
        ' through to the plain-name table.
        If Not String.IsNullOrWhiteSpace(pref) AndAlso n.Length > pref.Length Then
            Dim sufPivot As String = n.Substring(pref.Length)
            Select Case sufPivot
                Case "_remesa" : Return "id_end_remesa"
                Case "_informe" : Return "id_end_informe"
                Case "_id_end_requerido", "_estado_cod", "_estado", "_v_b_ok", "_n_a" : Return "id_end_requerido"
                Case "_batch", "_batch_tip" : Return "id_batch"
                Case Else : Return "id_end"
            End Select
        End If
        Select Case n
            Case "cod_union" : Return "id_union"
            Case "cod_isometrico" : Return "id_isometrico"
            Case "cod_end", "porcentaje" : Return "id_end"
            Case "remesa" : Return "id_end_remesa"
            Case "informe" : Return "id_end_informe"
            Case "estado_end" : Return "id_end_requerido"
            Case "batch_no_ep", "posicion_en_batch" : Return "id_batch"
            Case "especificacion" : Return "id_especificacion"
            Case "tipo_union" : Return "id_tipo_union"
            Case "zona" : Return "id_ubicacion"
            Case "diametro" : Return "id_diametro"
            Case "schedule" : Return "id_schedule"
            Case "wps_produccion" : Return "id_wps_produccion"
            Case "wps_batch" : Return "id_wps_batch"
            Case "cod_soldado", "soldador", "soldador_prod", "n_soldador_prod" : Return "id_soldador_produccion"
            Case Else : Return ""
        End Select
    End Function
    ''' <summary>
    ''' Adds an item only when siempre is set or the trimmed value is non-empty and not "0", so zero
    ''' ids are hidden. For example, "0" with siempre False is skipped, but with True it shows "0".
    ''' A forced blank value shows "—".
    ''' </summary>
    Private Shared Sub AgregarItemVerId(lista As List(Of PorcentajeEndDlgVerId.ItemId), clave As String, etiqueta As String, valor As String, Optional siempre As Boolean = False)
        Dim v As String = If(valor, "").Trim()
        If siempre OrElse (v.Length > 0 AndAlso v <> "0") Then lista.Add(New PorcentajeEndDlgVerId.ItemId With {.Clave = clave, .Etiqueta = etiqueta, .Valor = If(v.Length = 0, "—", v)})
    End Sub
    ''' <summary>
    ''' Gives "" for a missing row, an absent column or DBNull, so callers treat all three alike.
    ''' Values are formatted with the invariant culture.
    ''' </summary>
    Private Shared Function ValorFilaVerId(row As DataRow, col As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function
    ''' <summary>
    ''' Same contract as ValorFilaVerId but reads the grid cell. Checking Columns.Contains first
    ''' avoids the exception Cells(col) throws for an absent column.
    ''' </summary>
    Private Shared Function TextoCeldaVerId(row As DataGridViewRow, col As String) As String
        If row Is Nothing OrElse Not row.DataGridView.Columns.Contains(col) Then Return ""
        Dim v As Object = row.Cells(col).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
    End Function
    ''' <summary>
    ''' Prefers the row index saved when the menu opened, skipping the new-row placeholder. It then
    ''' tries the first selected row, then the current row, which may be Nothing.
    ''' </summary>
    Private Function FilaDetalleDelMenuContextual() As DataGridViewRow
        If dgvDetalle Is Nothing Then Return Nothing
        If _ctxDetalleRowIndex >= 0 AndAlso _ctxDetalleRowIndex < dgvDetalle.Rows.Count Then
            Dim r As DataGridViewRow = dgvDetalle.Rows(_ctxDetalleRowIndex)
            If r IsNot Nothing AndAlso Not r.IsNewRow Then
                Return r
            End If
        End If
        If dgvDetalle.SelectedRows.Count > 0 Then Return dgvDetalle.SelectedRows(0)
        Return dgvDetalle.CurrentRow
    End Function
    ''' <summary>
    ''' Reads id_union from the grid cell first. When that is not positive, it falls back to the
    ''' bound DataRowView, so a union id that is in the data but not in the grid is still found.
    ''' </summary>
    Private Shared Function IdUnionFilaDetalle(row As DataGridViewRow) As Integer
        If row Is Nothing Then Return 0
        Dim idU As Integer = EnteroCelda(row, "id_union")
        If idU > 0 Then Return idU
        Dim dv As DataRowView = TryCast(row.DataBoundItem, DataRowView)
        If dv Is Nothing Then Return 0
        If Not dv.Row.Table.Columns.Contains("id_union") OrElse dv.Row.IsNull("id_union") Then Return 0
        Dim r As Integer
        ' TryParse leaves r at 0 on failure, which callers treat as "no union".
        Integer.TryParse(Convert.ToString(dv("id_union"), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, r)
        Return r
    End Function
    ''' <summary>
    ''' The row context from ResolverContextoFilaMarcajeDetalle wins when present. Without it, the
    ''' union comes from IdUnionFilaDetalle and the END id is 0. Entries are added in the order
    ''' UNION, REMESA, INFORME, each only when its id is positive.
    ''' </summary>
    Private Function ConstruirDestinosTareaMarcaje(fila As DataGridViewRow) As List(Of MiActividadTareasConsultas.ContextoNuevaTarea)
        Dim lista As New List(Of MiActividadTareasConsultas.ContextoNuevaTarea)()
        Dim fRef As PorcentajeEnd_Marcaje.ContextoFilaMarcajeDetalle? = ResolverContextoFilaMarcajeDetalle(fila)
        Dim idUnion As Integer = If(fRef.HasValue, fRef.Value.IdUnion, IdUnionFilaDetalle(fila))
        Dim pref As String = If(fRef.HasValue, fRef.Value.Pref, "")
        ' Without a row context, pref is "" here, so esPivot is False and the plain column names
        ' are read.
        Dim esPivot As Boolean = If(fRef.HasValue, fRef.Value.EsPivot, (pref <> ""))
        Dim idEnd As Integer = If(fRef.HasValue, fRef.Value.IdEnd, 0)
        If idUnion > 0 Then
            Dim codIso As String = If(fRef.HasValue, fRef.Value.CodIso, "")
            If codIso = "" Then codIso = TextoCeldaVerId(fila, "cod_isometrico")
            lista.Add(New MiActividadTareasConsultas.ContextoNuevaTarea() With {
                .OrigenTipo = "UNION",
                .IdUnion = idUnion,
                .IdEnd = idEnd,
                .IdEndRequerido = If(fRef.HasValue, fRef.Value.IdEndRequerido, 0),
                .CodIsometrico = codIso,
                .Referencia = MiActividadTareasConsultas.ReferenciaUnion(codIso, TextoCeldaVerId(fila, "cod_union"), If(fRef.HasValue, fRef.Value.CodEnd, ""))
            })
        End If
        ' Pivot rows keep the remesa code in the column named prefix plus "_remesa"; plain rows
        ' use "remesa".
        Dim codRem As String = TextoCeldaVerId(fila, If(esPivot, pref & "_remesa", "remesa"))
        Dim idRem As Integer = MiActividadTareasConsultas.ResolverIdRemesaPorCodigo(_funciones, _asunto, codRem)
        ' When the cell code does not resolve to an id, the remesa selected in the search box is
        ' used instead, and its displayed text becomes the reference code.
        If idRem <= 0 Then
            idRem = IdRemesaSeleccionada()
            If idRem > 0 AndAlso busRemesa IsNot Nothing Then codRem = busRemesa.TextoSeleccionado
        End If
        If idRem > 0 Then
            lista.Add(New MiActividadTareasConsultas.ContextoNuevaTarea() With {
                .OrigenTipo = "REMESA", .IdEndRemesa = idRem, .IdEnd = idEnd,
                .Referencia = MiActividadTareasConsultas.ReferenciaRemesa(codRem)
            })
        End If
        ' Same lookup as for the remesa: the prefixed or plain informe column first, then the
        ' selected report as fallback.
        Dim codInf As String = TextoCeldaVerId(fila, If(esPivot, pref & "_informe", "informe"))
        Dim idInf As Integer = MiActividadTareasConsultas.ResolverIdInformePorCodigo(_funciones, _asunto, codInf)
        If idInf <= 0 Then
            idInf = IdInformeSeleccionado()
            If idInf > 0 AndAlso busInforme IsNot Nothing Then codInf = busInforme.TextoSeleccionado
        End If
        If idInf > 0 Then
            lista.Add(New MiActividadTareasConsultas.ContextoNuevaTarea() With {
                .OrigenTipo = "INFORME", .IdEndInforme = idInf, .IdEnd = idEnd,
                .Referencia = MiActividadTareasConsultas.ReferenciaInforme(codInf)
            })
        End If
        ' The LIBRE entry means callers always receive at least one destination.
        If lista.Count = 0 Then lista.Add(New MiActividadTareasConsultas.ContextoNuevaTarea() With {.OrigenTipo = "LIBRE"})
        Return lista
    End Function
    ''' <summary>
    ''' Requires a union id, then loads the identifiers under a wait cursor, which the Finally
    ''' restores even when loading fails. Only the first returned row is used. Batch and WPS batch
    ''' values come from the grid row, and the rest come from the loaded row.
    ''' </summary>
    Private Sub OnVerIdDetalleContextual(sender As Object, e As EventArgs)
        Dim row As DataGridViewRow = FilaDetalleDelMenuContextual()
        If row Is Nothing Then Return
        Dim idUnion As Integer = IdUnionFilaDetalle(row)
        If idUnion <= 0 Then
            MessageBox.Show("La fila no tiene unión asociada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim fRef As PorcentajeEnd_Marcaje.ContextoFilaMarcajeDetalle? = ResolverContextoFilaMarcajeDetalle(row)
        Dim idEnd As Integer = If(fRef.HasValue, fRef.Value.IdEnd, 0)
        Dim codEndVer As String = If(fRef.HasValue, fRef.Value.CodEnd, "")
        Dim pref As String = If(fRef.HasValue, fRef.Value.Pref, "")
        Dim dtVer As DataTable
        Dim prevCursor As Cursor = Me.Cursor
        Try
            Me.Cursor = Cursors.WaitCursor
            ' dtVer is assigned only here. The Catch returns, so the code below never sees it
            ' unassigned.
            dtVer = PorcentajeEndLiberacionConsultas.CargarIdentificadoresUnion(idUnion, idEnd)
        Catch ex As Exception
            MessageBox.Show("No se pudieron leer los identificadores: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            Me.Cursor = prevCursor
        End Try
        If dtVer Is Nothing OrElse dtVer.Rows.Count = 0 Then
            MessageBox.Show("No se encontró la unión " & idUnion.ToString(CultureInfo.InvariantCulture) & ".", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim dr As DataRow = dtVer.Rows(0)
        Dim items As New List(Of PorcentajeEndDlgVerId.ItemId)()
        ' The four union and isometric entries are forced so the dialog always shows them, with
        ' "—" when blank. Most entries after these appear only when non-empty and non-zero.
        AgregarItemVerId(items, "id_union", "Unión (id_union)", ValorFilaVerId(dr, "id_union"), True)
        AgregarItemVerId(items, "cod_union", "Unión (código)", ValorFilaVerId(dr, "cod_union"), True)
        AgregarItemVerId(items, "id_isometrico", "Isométrico (id_isometrico)", ValorFilaVerId(dr, "id_isometrico"), True)
        AgregarItemVerId(items, "cod_isometrico", "Isométrico (código)", ValorFilaVerId(dr, "cod_isometrico"), True)
        AgregarItemVerId(items, "id_tramo", "Tramo (id_tramo)", ValorFilaVerId(dr, "id_tramo"), False)
        AgregarItemVerId(items, "id_circuito", "Circuito (id_circuito)", ValorFilaVerId(dr, "id_circuito"), False)
        AgregarItemVerId(items, "id_asunto", "Asunto (id_asunto)", ValorFilaVerId(dr, "id_asunto"), False)
        AgregarItemVerId(items, "id_subasunto", "Subasunto (id_subasunto)", ValorFilaVerId(dr, "id_subasunto"), False)
        AgregarItemVerId(items, "id_contrato_unidad", "Área/unidad (id_contrato_unidad)", ValorFilaVerId(dr, "id_contrato_unidad"), False)
        ' The END id and code are shown only when the row context supplied a positive END id.
        If idEnd > 0 Then
            AgregarItemVerId(items, "id_end", "END (id_end)", idEnd.ToString(CultureInfo.InvariantCulture), True)
            AgregarItemVerId(items, "cod_end", "END (código)", codEndVer, True)
        End If
        AgregarItemVerId(items, "id_end_requerido", "Requerido (id_end_requerido)", ValorFilaVerId(dr, "id_end_requerido"), False)
        AgregarItemVerId(items, "cod_item", "Item requerido (cod_item)", ValorFilaVerId(dr, "cod_item"), False)
        AgregarItemVerId(items, "id_end_remesa", "Remesa (id_end_remesa)", ValorFilaVerId(dr, "id_end_remesa"), False)
        AgregarItemVerId(items, "id_end_informe", "Informe (id_end_informe)", ValorFilaVerId(dr, "id_end_informe"), False)
        ' Plain rows take id_batch and batch_no_ep from their own columns. Pivot rows only have
        ' the prefixed batch text, which is listed under the id_batch key so the "_batch"
        ' highlight from ClaveIdDestacadaDetalle still matches.
        If String.IsNullOrWhiteSpace(pref) Then
            ' A missing cell makes EnteroCelda give 0 here, which becomes "0" and is dropped by
            ' AgregarItemVerId.
            AgregarItemVerId(items, "id_batch", "Batch (id_batch)", EnteroCelda(row, "id_batch").ToString(CultureInfo.InvariantCulture), False)
            AgregarItemVerId(items, "batch_no_ep", "Batch (batch_no_ep)", TextoCeldaVerId(row, "batch_no_ep"), False)
        Else
            AgregarItemVerId(items, "id_batch", "Batch (batch_no_ep)", TextoCeldaVerId(row, pref & "_batch"), False)
        End If
        AgregarItemVerId(items, "id_wps_batch", "WPS batch (id_wps)", EnteroCelda(row, "id_wps").ToString(CultureInfo.InvariantCulture), False)
        AgregarItemVerId(items, "id_wps_produccion", "WPS producción (id_wps)", ValorFilaVerId(dr, "id_wps_produccion"), False)
        AgregarItemVerId(items, "id_soldador_produccion", "Soldador producción (cod_empleado)", ValorFilaVerId(dr, "id_soldador_produccion"), False)
        AgregarItemVerId(items, "id_especificacion", "Especificación (id)", ValorFilaVerId(dr, "id_especificacion"), False)
        AgregarItemVerId(items, "id_tipo_union", "Tipo unión (id)", ValorFilaVerId(dr, "id_tipo_union"), False)
        AgregarItemVerId(items, "id_ubicacion", "Zona (id_ubicacion)", ValorFilaVerId(dr, "id_ubicacion"), False)
        AgregarItemVerId(items, "id_diametro", "Diámetro (id)", ValorFilaVerId(dr, "id_diametro"), False)
        AgregarItemVerId(items, "id_schedule", "Schedule (id)", ValorFilaVerId(dr, "id_schedule"), False)
        Dim colNombre As String = ""
        ' An out-of-range column index leaves colNombre blank, and the highlight key then comes
        ' back empty.
        If _ctxDetalleColIndex >= 0 AndAlso _ctxDetalleColIndex < dgvDetalle.Columns.Count Then
            colNombre = dgvDetalle.Columns(_ctxDetalleColIndex).Name
        End If
        ' Example: isometric "ISO-1", union "U5" and END "RT" give the subtitle "ISO-1 · unión U5
        ' · END RT".
        Dim subt As String = ValorFilaVerId(dr, "cod_isometrico") & " · unión " & ValorFilaVerId(dr, "cod_union")
        If Not String.IsNullOrWhiteSpace(codEndVer) Then subt &= " · END " & codEndVer.Trim()
        PorcentajeEndDlgVerId.Mostrar(Me, subt, items, ClaveIdDestacadaDetalle(colNombre))
    End Sub
    ''' <summary>
    ''' Each item gets a Name so the Opening handler can find it through Items(name). The menu is
    ''' attached to the search box's text box only when busInforme exists.
    ''' </summary>
    Private Sub ConfigurarMenuContextualBusInforme()
        _ctxBusInforme = New ContextMenuStrip()
        Dim mnuCopiarInforme As New ToolStripMenuItem("Copiar código informe")
        mnuCopiarInforme.Name = "mnuCopiarCodInforme"
        AddHandler mnuCopiarInforme.Click, AddressOf OnCopiarCodInformeBus
        Dim mnuCopiarFecha As New ToolStripMenuItem("Copiar fecha informe")
        mnuCopiarFecha.Name = "mnuCopiarFechaInforme"
        AddHandler mnuCopiarFecha.Click, AddressOf OnCopiarFechaInformeBus
        Dim mnuCopiarLab As New ToolStripMenuItem("Copiar laboratorio")
        mnuCopiarLab.Name = "mnuCopiarLaboratorioInforme"
        AddHandler mnuCopiarLab.Click, AddressOf OnCopiarLaboratorioInformeBus
        _ctxBusInforme.Items.AddRange(New ToolStripItem() {mnuCopiarInforme, mnuCopiarFecha, mnuCopiarLab})
        AddHandler _ctxBusInforme.Opening, AddressOf OnCtxBusInformeOpening
        If busInforme IsNot Nothing Then busInforme.tb.ContextMenuStrip = _ctxBusInforme
    End Sub
    ''' <summary>
    ''' Cancels when no report is selected and enables each item only when it has something to copy.
    ''' It cancels again when all three are disabled, so an empty menu never shows. The report data
    ''' and metadata are loaded each time the menu opens.
    ''' </summary>
    Private Sub OnCtxBusInformeOpening(sender As Object, e As ComponentModel.CancelEventArgs)
        Dim idIn As Integer = IdInformeSeleccionado()
        If idIn <= 0 Then
            e.Cancel = True
            Return
        End If
        Dim datos As PorcentajeEndMarcajeAcciones.DatosInformeEdicion = DatosInformeSeleccionadoParaCopia()
        Dim cod As String = If(datos?.CodInforme, "").Trim()
        ' Falls back to the search box text when the stored code is blank, the same fallback the
        ' copy handler uses.
        If cod.Length = 0 AndAlso busInforme IsNot Nothing Then cod = busInforme.TextoSeleccionado.Trim()
        Dim meta = PorcentajeEndMarcajeAcciones.CargarMetadatosInformeEnd(_funciones, idIn)
        Dim lab As String = TextoLaboratorioInforme(_funciones, datos)
        Dim itemCod = TryCast(_ctxBusInforme.Items("mnuCopiarCodInforme"), ToolStripMenuItem)
        Dim itemFecha = TryCast(_ctxBusInforme.Items("mnuCopiarFechaInforme"), ToolStripMenuItem)
        Dim itemLab = TryCast(_ctxBusInforme.Items("mnuCopiarLaboratorioInforme"), ToolStripMenuItem)
        If itemCod IsNot Nothing Then itemCod.Enabled = (cod.Length > 0)
        ' meta.Item3 is the nullable report date that OnCopiarFechaInformeBus later formats.
        If itemFecha IsNot Nothing Then itemFecha.Enabled = meta.Item3.HasValue
        If itemLab IsNot Nothing Then itemLab.Enabled = (lab.Length > 0)
        If (itemCod Is Nothing OrElse Not itemCod.Enabled) AndAlso (itemFecha Is Nothing OrElse Not itemFecha.Enabled) AndAlso (itemLab Is Nothing OrElse Not itemLab.Enabled) Then e.Cancel = True
    End Sub
    ''' <summary>
    ''' Returns Nothing when no report is selected. Otherwise it reloads the data on every call
    ''' instead of caching it.
    ''' </summary>
    Private Function DatosInformeSeleccionadoParaCopia() As PorcentajeEndMarcajeAcciones.DatosInformeEdicion
        Dim idIn As Integer = IdInformeSeleccionado()
        If idIn <= 0 Then Return Nothing
        Return PorcentajeEndMarcajeAcciones.CargarDatosInformeParaEdicion(_funciones, idIn)
    End Function
    ''' <summary>
    ''' Prefers the free-text laboratory. When that is blank, it looks up the name by IdLaboratorio.
    ''' </summary>
    Private Shared Function TextoLaboratorioInforme(funciones As Funciones, datos As PorcentajeEndMarcajeAcciones.DatosInformeEdicion) As String
        If datos Is Nothing Then Return ""
        Dim t As String = If(datos.TxtLaboratorio, "").Trim()
        If t.Length > 0 Then Return t
        Return PorcentajeEndMarcajeAcciones.NombreLaboratorioPorId(funciones, datos.IdLaboratorio)
    End Function
    ''' <summary>
    ''' Trims the text and refuses empty text with a message naming what was missing.
    ''' Clipboard.SetText can throw when the clipboard is busy, so the error is shown instead of
    ''' passed on.
    ''' </summary>
    Private Sub CopiarTextoPortapapeles(texto As String, etiqueta As String)
        Dim t As String = If(texto, "").Trim()
        If t.Length = 0 Then
            MessageBox.Show("No hay " & etiqueta & " para copiar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Clipboard.SetText(t)
        Catch ex As Exception
            MessageBox.Show("No se pudo copiar al portapapeles: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
    Private Sub OnCopiarCodInformeBus(sender As Object, e As EventArgs)
        Dim datos As PorcentajeEndMarcajeAcciones.DatosInformeEdicion = DatosInformeSeleccionadoParaCopia()
        If datos Is Nothing Then Return
        Dim cod As String = If(datos.CodInforme, "").Trim()
        ' Same search-box fallback as the Opening handler.
        If cod.Length = 0 Then cod = busInforme.TextoSeleccionado
        CopiarTextoPortapapeles(cod, "código de informe")
    End Sub
    Private Sub OnCopiarFechaInformeBus(sender As Object, e As EventArgs)
        Dim idIn As Integer = IdInformeSeleccionado()
        If idIn <= 0 Then Return
        Dim meta = PorcentajeEndMarcajeAcciones.CargarMetadatosInformeEnd(_funciones, idIn)
        If Not meta.Item3.HasValue Then
            MessageBox.Show("No hay fecha de informe para copiar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Formats the date as a two-digit day, an English month abbreviation and a four-digit
        ' year, joined by hyphens. The en-GB culture keeps the output the same whatever the user's
        ' culture.
        CopiarTextoPortapapeles(meta.Item3.Value.ToString("dd-MMM-yyyy", CultureInfo.GetCultureInfo("en-GB")), "fecha de informe")
    End Sub
    Private Sub OnCopiarLaboratorioInformeBus(sender As Object, e As EventArgs)
        Dim datos As PorcentajeEndMarcajeAcciones.DatosInformeEdicion = DatosInformeSeleccionadoParaCopia()
        If datos Is Nothing Then Return
        CopiarTextoPortapapeles(TextoLaboratorioInforme(_funciones, datos), "laboratorio")
    End Sub
    ''' <summary>
    ''' The mouse position is relative to the cell, so adding the cell's display rectangle origin
    ''' gives client coordinates, which are then converted to screen coordinates.
    ''' CalcularPosicionPopupPantalla then fits the menu's preferred size into the screen's working
    ''' area before it is shown.
    ''' </summary>
    Private Sub MostrarContextoDetalleEnClick(dgv As DataGridView, e As DataGridViewCellMouseEventArgs)
        Dim rect As Rectangle = dgv.GetCellDisplayRectangle(e.ColumnIndex, e.RowIndex, False)
        Dim clientPt As Point = New Point(rect.X + e.X, rect.Y + e.Y)
        Dim screenPt As Point = dgv.PointToScreen(clientPt)
        Dim work As Rectangle = Screen.FromControl(dgv).WorkingArea
        Dim preferred As Size = _ctxDetalle.PreferredSize
        Dim finalPt As Point = PorcentajeEndSpoolTooltipPopup.CalcularPosicionPopupPantalla(screenPt, preferred, work)
        _ctxDetalle.Show(finalPt.X, finalPt.Y)
    End Sub
    ''' <summary>
    ''' Acts only on pivot grids and not while loading. A click on a column ending in "_batch"
    ''' strips the suffix to get the prefix: for example, "X_batch" gives "X". That prefix maps to
    ''' an END code, and the batch is selected in the combo. Convert.ToString turns Nothing or
    ''' DBNull into "", so empty cells are ignored.
    ''' </summary>
    Private Sub OnDetalleCellClick(sender As Object, e As DataGridViewCellEventArgs)
        If _cargando OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse Not EsDetallePivotGrid() Then Return
        Dim colName As String = dgvDetalle.Columns(e.ColumnIndex).Name
        If colName.EndsWith("_batch", StringComparison.Ordinal) Then
            Dim batchVal As String = Convert.ToString(dgvDetalle.Rows(e.RowIndex).Cells(e.ColumnIndex).Value, CultureInfo.InvariantCulture).Trim()
            If batchVal <> "" Then
                Dim pref As String = colName.Substring(0, colName.Length - "_batch".Length)
                Dim codEnd As String = CodEndDesdePref(pref)
                If Not String.IsNullOrWhiteSpace(codEnd) Then SeleccionarBatchEnCombo(batchVal, codEnd)
            End If
        End If
    End Sub
End Class
