' Drives the operational-notes strip and the spool index cache of the marking detail grid.
' RefrescarUiNotas turns the open notes into a badge, a context summary and a union/END index that
' the grid uses to mark rows. The capture panel, the scope combo and the grid-row readers feed the
' note being written. The spool index is built from the visible pivot, either inline or on a
' worker task, or it is loaded in full for the whole asunto. Sequential tokens
' (_spoolVisibleToken, _spoolSqlToken) keep a late result from overwriting a newer one. Callers
' must run AsegurarIndiceSpoolCoherenteConFiltros before trusting the cache, so that a batch
' change invalidates it first.
Imports System.Globalization
Imports System.Threading

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    ' Filtros vigentes del detalle del asunto (iso/circuito).

#Region "Notas operativas"

    ''' <summary>
    ''' Height of the toolbar row. It is always counted in the panel height.
    ''' </summary>
    Private Const AltNotasToolbar As Single = 32.0F
    ''' <summary>
    ''' Height added when the capture row is shown. For example, 32 + 76 gives a 108 px panel.
    ''' </summary>
    Private Const AltNotasCaptura As Single = 76.0F

#End Region

    ''' <summary>
    ''' Everything is derived again from _notasOperativas on each call. If the badge label does not
    ''' exist yet, nothing runs, not even the grid index or the height update.
    ''' </summary>
    Private Sub RefrescarUiNotas()
        If lblNotasBadge Is Nothing Then Return
        ' The list is materialised once, so the badge count, the context filter and both index
        ' builders all see the same set of open notes.
        Dim abiertas = _notasOperativas.Where(Function(n) n.Abierta).ToList()
        ' With zero open notes the badge text is empty rather than showing "0".
        lblNotasBadge.Text = If(abiertas.Count > 0,
                                "Abiertas en asunto: " & abiertas.Count.ToString(CultureInfo.InvariantCulture),
                                "")
        ' The context is rebuilt on every refresh, so selection or filter changes are picked up.
        ' Only the iso/circuit union lookup is cached.
        Dim ctx = ConstruirContextoNotasMarcaje()
        Dim abiertasContexto = PorcentajeEndNotaOperativaConsultas.FiltrarPorContexto(abiertas, ctx)
        If lblNotasContexto IsNot Nothing Then
            lblNotasContexto.Text = PorcentajeEndNotaOperativaConsultas.FormatearResumenNotasContexto(abiertasContexto, ctx)
        End If
        ' Construir el índice UNION/END con las notas abiertas del asunto para marcar filas en el detalle.
        PorcentajeEndGridEstilo.EstablecerIndiceNotasUnionEndMarcaje(PorcentajeEndNotaOperativaConsultas.ConstruirIndiceNotasUnionEndAbiertas(abiertas),
                                                                    PorcentajeEndNotaOperativaConsultas.ConstruirTextosNotasUnionEndAbiertas(abiertas))
        ' The repaint runs only after the new index has been stored above, so marked rows reflect
        ' the current notes.
        If dgvDetalle IsNot Nothing Then
            PorcentajeEndGridEstilo.RefrescarAvisoNotasEnDetalleMarcaje(dgvDetalle, False)
        End If
        ' The height is recalculated last because the summary and capture state may have changed
        ' the visible rows.
        ActualizarAlturaPanelNotas()
    End Sub

    ''' <summary>
    ''' Only an open note that exists in _notasOperativas can be edited. Any other id returns
    ''' without touching the panel.
    ''' </summary>
    Private Sub MostrarEdicionNota(idNota As Integer)
        Dim n = _notasOperativas.FirstOrDefault(Function(x) x.Id = idNota)
        If n Is Nothing OrElse Not n.Abierta Then Return
        _notaEditandoId = n.Id
        _notasCapturaAbierta = True
        pnlNotasCaptura.Visible = True
        SeleccionarAmbitoComboNota(n.AmbitoTipo)
        ' Priority 1..3 maps to combo index 0..2 and is clamped. Priority 5 gives index 2, and
        ' priority 0 or less gives index 0.
        cboNotaPrioridad.SelectedIndex = Math.Max(0, Math.Min(2, n.Prioridad - 1))
        chkNotaFechaLimite.Checked = n.FechaLimite.HasValue
        ' With no deadline the picker keeps whatever value it had. Only the checkbox marks the
        ' date as unused.
        If n.FechaLimite.HasValue Then dtpNotaFechaLimite.Value = n.FechaLimite.Value
        ' The flag brackets the programmatic text assignment. The handler is then called once
        ' explicitly, so its dependent UI matches the loaded text.
        _suprimirNotaTextoChanged = True
        txtNotaTexto.Text = n.Texto
        _suprimirNotaTextoChanged = False
        OnNotaTextoChanged(Nothing, EventArgs.Empty)
        ' El ámbito de una nota existente no es editable en modo edición.
        cboNotaAmbito.Enabled = False
        ' The capture panel just became visible, so the notes row and the header row must grow.
        ActualizarAlturaPanelNotas()
        txtNotaTexto.Focus()
    End Sub

    ''' <summary>
    ''' Resets the capture fields for a new note. Priority index 1 is the middle value under the
    ''' 1..3 mapping used for editing.
    ''' </summary>
    Private Sub PrepararCapturaNotaPorDefecto()
        cboNotaPrioridad.SelectedIndex = 1
        chkNotaFechaLimite.Checked = False
        _suprimirNotaTextoChanged = True
        txtNotaTexto.Text = ""
        _suprimirNotaTextoChanged = False
        OnNotaTextoChanged(Nothing, EventArgs.Empty)
        ' Ámbito por defecto según los filtros activos
        If IdRemesaSeleccionada() > 0 Then
            SeleccionarAmbitoComboNota("REMESA")
        ElseIf IdInformeSeleccionado() > 0 Then
            SeleccionarAmbitoComboNota("INFORME")
        ElseIf dgvDetalle IsNot Nothing AndAlso RecogerFilasDetalleParaNota().Count > 0 Then
            SeleccionarAmbitoComboNota("UNION")
        ElseIf CodigoIsometricoNotaContexto() <> "" Then
            SeleccionarAmbitoComboNota("ISOMETRICO")
        ElseIf CodigoCircuitoNotaContexto() <> "" Then
            SeleccionarAmbitoComboNota("CIRCUITO")
        Else
            cboNotaAmbito.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Must stay the exact inverse of AmbitoDesdeComboNota. The input is normalised first, and any
    ''' unrecognised value, including "UNION", lands on index 0.
    ''' </summary>
    Private Sub SeleccionarAmbitoComboNota(ambito As String)
        Select Case PorcentajeEndNotaOperativaConsultas.NormalizarAmbito(ambito)
            Case "REMESA" : cboNotaAmbito.SelectedIndex = 1
            Case "INFORME" : cboNotaAmbito.SelectedIndex = 2
            Case "ISOMETRICO" : cboNotaAmbito.SelectedIndex = 3
            Case "CIRCUITO" : cboNotaAmbito.SelectedIndex = 4
            Case Else : cboNotaAmbito.SelectedIndex = 0
        End Select
    End Sub

    ''' <summary>
    ''' Any index outside 1..4, including -1 when nothing is selected, yields UNION.
    ''' </summary>
    Private Function AmbitoDesdeComboNota() As String
        Select Case cboNotaAmbito.SelectedIndex
            Case 1 : Return "REMESA"
            Case 2 : Return "INFORME"
            Case 3 : Return "ISOMETRICO"
            Case 4 : Return "CIRCUITO"
            Case Else : Return "UNION"
        End Select
    End Function

    ''' <summary>
    ''' IdsUnion comes from the first available source: the cached union set for the iso/circuit
    ''' scope, then the selected or current detail rows, then every row of the bound detail table.
    ''' Ids of zero or less are skipped, and the HashSet absorbs duplicates.
    ''' </summary>
    Private Function ConstruirContextoNotasMarcaje() As PorcentajeEndNotaOperativaConsultas.ContextoNotasMarcaje
        Dim codIso As String = CodigoIsometricoNotaContexto()
        Dim codCirc As String = CodigoCircuitoNotaContexto()
        ' IdsUnion se usarán para filtrar las notas operativas del contexto
        Dim ctx As New PorcentajeEndNotaOperativaConsultas.ContextoNotasMarcaje With {
            .IdRemesa = IdRemesaSeleccionada(),
            .IdInforme = IdInformeSeleccionado(),
            .CodIsometrico = codIso,
            .CodCircuito = codCirc,
            .IdsUnion = New HashSet(Of Integer)()
        }
        ' Either code alone is enough to use the scope lookup instead of the grid.
        If codIso <> "" OrElse codCirc <> "" Then
            ' Uniones del ámbito iso/circuito (cacheadas)
            For Each idu In ObtenerIdsUnionAmbitoNotasCacheado(codIso, codCirc)
                ctx.IdsUnion.Add(idu)
            Next
        Else
            ' Sin ámbito iso/circ las uniones se limitan a las filas seleccionadas o al detalle enlazado
            Dim filas = RecogerFilasDetalleParaNota()
            If filas.Count > 0 Then
                For Each fila In filas
                    Dim idu = EnteroCelda(fila, "id_union")
                    If idu > 0 Then ctx.IdsUnion.Add(idu)
                Next
            Else
                ' With no selected or current row, every union in the bound detail table counts as
                ' context.
                Dim dtDet = ObtenerDataTableDetalleEnlazado()
                If dtDet IsNot Nothing Then
                    For Each row As DataRow In dtDet.Rows
                        Dim idu = EnteroNotaDataRow(row, "id_union")
                        If idu > 0 Then ctx.IdsUnion.Add(idu)
                    Next
                End If
            End If
        End If
        Return ctx
    End Function

    ''' <summary>
    ''' Codes are resolved in stages, and each stage runs only while both codes are still empty:
    ''' first the active filters, then the selected or current grid row with this union id, then a
    ''' query through ResolverCodigosAmbitoUnion. The result can be ("", "").
    ''' </summary>
    Private Function ResolverCodigosAmbitoNotaUnion(idUnion As Integer) As (String, String)
        Dim codIso = CodigoIsometricoNotaContexto()
        Dim codCirc = CodigoCircuitoNotaContexto()
        If codIso = "" AndAlso codCirc = "" AndAlso dgvDetalle IsNot Nothing AndAlso idUnion > 0 Then
            For Each fila In RecogerFilasDetalleParaNota()
                If EnteroCelda(fila, "id_union") = idUnion Then
                    ' Convert.ToString turns Nothing or DBNull into an empty string, so a blank
                    ' cell leaves the code empty. Each column is read only if the grid has it.
                    If dgvDetalle.Columns.Contains("cod_isometrico") Then codIso = Convert.ToString(fila.Cells("cod_isometrico").Value, CultureInfo.InvariantCulture).Trim()
                    If dgvDetalle.Columns.Contains("cod_circuito") Then codCirc = Convert.ToString(fila.Cells("cod_circuito").Value, CultureInfo.InvariantCulture).Trim()
                    Exit For
                End If
            Next
        End If
        ' The query needs _funciones. Without it the empty codes are returned as they are.
        If codIso = "" AndAlso codCirc = "" AndAlso idUnion > 0 AndAlso _funciones IsNot Nothing Then
            ' Si el detalle no aporta los códigos, se resuelven a partir de la unión
            Dim r = PorcentajeEndNotaOperativaConsultas.ResolverCodigosAmbitoUnion(_funciones, _asunto, idUnion)
            codIso = r.Item1
            codCirc = r.Item2
        End If
        Return (codIso, codCirc)
    End Function

    ''' <summary>
    ''' Returns the selected rows if there are any, otherwise the current row unless it is the
    ''' new-row placeholder, otherwise an empty list. Callers treat an empty list as "no row
    ''' context".
    ''' </summary>
    Private Function RecogerFilasDetalleParaNota() As List(Of DataGridViewRow)
        Dim filas As New List(Of DataGridViewRow)
        If dgvDetalle Is Nothing Then Return filas
        If dgvDetalle.SelectedRows.Count > 0 Then
            ' SelectedRows follows the order in which rows were selected, so rows are sorted by
            ' Index to return them in grid order.
            filas.AddRange(dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index))
        ElseIf dgvDetalle.CurrentRow IsNot Nothing AndAlso Not dgvDetalle.CurrentRow.IsNewRow Then
            filas.Add(dgvDetalle.CurrentRow)
        End If
        Return filas
    End Function

    ''' <summary>
    ''' Builds distinct (union, END) pairs from the selected or current rows. Both ids must be
    ''' greater than zero, or the row is skipped.
    ''' </summary>
    Private Function RecogerParesUnionParaNota() As List(Of (Integer, Integer))
        Dim pares As New List(Of (Integer, Integer))
        If dgvDetalle Is Nothing Then Return pares

        Dim idEndReferencia = IdEndPct100Seleccionado()
        Dim prefReferencia = PrefEndDesdeCodEndSeleccionado()
        Dim detallePivot = EsDetallePivotGrid()

        For Each fila In RecogerFilasDetalleParaNota()
            Dim idUnion = EnteroCelda(fila, "id_union")
            Dim idEnd = 0
            Dim prefEnd = ""
            ' In a pivot grid each END has its own column group named with a prefix. The prefix
            ' comes from the selected END code, or else from the first *_id_end column whose value
            ' equals the selected END id.
            If detallePivot Then
                ' En el pivot, las columnas de cada END llevan su prefijo.
                If Not String.IsNullOrWhiteSpace(prefReferencia) Then
                    prefEnd = prefReferencia
                    idEnd = EnteroCelda(fila, prefEnd & "_id_end")
                ElseIf idEndReferencia > 0 Then
                    For Each col As DataGridViewColumn In dgvDetalle.Columns
                        ' The first matching column wins, so a row with the same END id under two
                        ' prefixes uses the leftmost one.
                        If col.Name.EndsWith("_id_end", StringComparison.OrdinalIgnoreCase) AndAlso EnteroCelda(fila, col.Name) = idEndReferencia Then
                            ' Strips the suffix. For "RX_id_end" (9 chars), removing 7 chars
                            ' leaves "RX", so later reads use "RX_id_union".
                            prefEnd = col.Name.Substring(0, col.Name.Length - "_id_end".Length)
                            idEnd = idEndReferencia
                            Exit For
                        End If
                    Next
                End If

                ' A pivot row may lack a plain id_union column, so the union is read from the
                ' prefixed column instead.
                If idUnion <= 0 AndAlso prefEnd <> "" Then
                    idUnion = EnteroCelda(fila, prefEnd & "_id_union")
                End If
            Else
                idEnd = EnteroCelda(fila, "id_end")
            End If

            ' A row with no END id of its own falls back to the selected END, so a flat grid
            ' filtered to one END still yields pairs.
            If idEnd <= 0 Then idEnd = idEndReferencia
            If idUnion > 0 AndAlso idEnd > 0 Then
                pares.Add((idUnion, idEnd))
            End If
        Next

        ' Value tuples compare by both fields, so two selected rows with the same union and END
        ' produce a single pair.
        Return pares.Distinct().ToList()
    End Function


    Private Function CodigoIsometricoNotaContexto() As String
        ' The detail filter takes precedence over the search box. Both are trimmed, and "" means
        ' there is no isometric context.
        If Not String.IsNullOrWhiteSpace(_filtroIsoDetalle) Then Return _filtroIsoDetalle.Trim()
        Return If(txtBuscarIso IsNot Nothing, txtBuscarIso.Text.Trim(), "")
    End Function

    Private Function CodigoCircuitoNotaContexto() As String
        If Not String.IsNullOrWhiteSpace(_filtroCircuitoDetalle) Then Return _filtroCircuitoDetalle.Trim()
        Return If(txtBuscarCircuito IsNot Nothing, txtBuscarCircuito.Text.Trim(), "")
    End Function

    ''' <summary>
    ''' Returns 0 for a null row, a missing column, DBNull or unparsable text. With
    ''' NumberStyles.Integer, "12.5" fails and TryParse leaves v at 0.
    ''' </summary>
    Private Shared Function EnteroNotaDataRow(row As DataRow, col As String) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return 0
        Dim v As Integer
        Integer.TryParse(Convert.ToString(row(col), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>
    ''' Notes closed: panel 32, header row 36. Capture open: panel 32 + 76 = 108, header row 112,
    ''' where the extra 4 is the separator.
    ''' </summary>
    Private Sub ActualizarAlturaPanelNotas()
        If pnlNotasMarcaje Is Nothing Then Return
        Dim altoTotal = AltNotasToolbar
        If _notasCapturaAbierta AndAlso pnlNotasCaptura.Visible Then altoTotal += AltNotasCaptura
        pnlNotasMarcaje.RowStyles(1).Height = If(pnlNotasCaptura.Visible, AltNotasCaptura, 0.0F)
        pnlNotasMarcaje.Height = CInt(altoTotal)
        ' La fila del contenedor cabecera (fila 3) se alinea al alto visible total de notas + separador
        Dim contenedor = TryCast(pnlNotasMarcaje.Parent, TableLayoutPanel)
        ' Skipped unless the parent is a TableLayoutPanel with a row at index 3.
        If contenedor IsNot Nothing AndAlso contenedor.RowStyles.Count > 3 Then
            contenedor.RowStyles(3).Height = altoTotal + 4.0F
        End If
    End Sub
#Region "Optimizaciones de latencia"

    ' Caché de los IdUnion del ámbito iso/circ (evita reconsultar en cada refresco)

    Private Function ObtenerIdsUnionAmbitoNotasCacheado(codIso As String, codCirc As String) As HashSet(Of Integer)
        ' Single-entry cache keyed by "iso|circ"; iso "A1" with no circuit gives the key "A1|".
        ' Callers receive the cached set instance itself, so they must only read it.
        Dim clave = codIso & "|" & codCirc
        If _cacheIdsUnionAmbitoNotas IsNot Nothing AndAlso String.Equals(_cacheIdsUnionAmbitoNotasClave, clave, StringComparison.Ordinal) Then
            Return _cacheIdsUnionAmbitoNotas
        End If
        Dim resultado = PorcentajeEndNotaOperativaConsultas.CargarIdsUnionAmbitoMarcaje(_funciones, _asunto, codIso, codCirc)
        _cacheIdsUnionAmbitoNotas = resultado
        _cacheIdsUnionAmbitoNotasClave = clave
        Return resultado
    End Function

    ''' <summary>
    ''' Clearing the key forces a reload even when the codes are unchanged, then refreshes the notes
    ''' UI with the fresh union set.
    ''' </summary>
    Private Sub NotificarCambioContextoNotas()
        _cacheIdsUnionAmbitoNotas = Nothing
        _cacheIdsUnionAmbitoNotasClave = Nothing
        RefrescarUiNotas()
    End Sub

    ''' <summary>
    ''' Strips any trailing run of ';', ':' and 'f' characters, then caps the text at 255 chars.
    ''' Nothing becomes "".
    ''' </summary>
    Private Shared Function RecortarContexto(texto As String) As String
        Dim limpio = (If(texto, "")).TrimEnd(";"c, ":"c, "f"c)
        If limpio.Length > 255 Then limpio = limpio.Substring(0, 255)
        Return limpio
    End Function

#End Region

#Region "Caché ligera del índice spool"

    ' Umbral de filas del detalle a partir del cual el índice se construye
    ' en segundo plano para no bloquear la UI.

    ' Verdadero cuando el índice cacheado cubre el asunto completo (no un subconjunto del detalle en pantalla).
    ' Token secuencial de cargas del índice: una carga antigua no sobrescribe la caché.
    ' Token de la última construcción del índice desde el pivot visible.
    ' Token de la carga completa en curso; 0 si no hay ninguna.
    ' Batch con el que se construyó el último índice.

    Private Function IndiceSpoolUsaPivotVisibleDetalle() As Boolean
        ' With no batch selected, the visible pivot is used as the index source. With a batch,
        ' only the full-asunto index is used.
        Return String.IsNullOrWhiteSpace(BatchSeleccionado())
    End Function

    ''' <summary>
    ''' El índice UI sólo está vigente si el batch activo sigue siendo el mismo
    ''' que produjo su última construcción. Es el que ata el cambio de filtro
    ''' (que puede mantener asunto y recargar sólo detalle) a invalidación.
    ''' </summary>
    Private Sub AsegurarIndiceSpoolCoherenteConFiltros()
        Dim batchActual = BatchSeleccionado()
        ' Nothing and "" count as equal, and the comparison ignores case, so "b1" and "B1" do not
        ' invalidate the cache.
        If String.Equals(If(_spoolCacheScopeBatch, ""), If(batchActual, ""), StringComparison.OrdinalIgnoreCase) Then
            Return
        End If
        ' The new batch is recorded before invalidating, so a repeated call with the same batch
        ' returns early.
        _spoolCacheScopeBatch = batchActual
        InvalidarCacheSpoolPorCambioDeFiltro()
    End Sub

    ''' <summary>
    ''' A full-asunto index covers every batch, so it is kept. Only the detail table copy and the
    ''' batch carrier cache are dropped.
    ''' </summary>
    Friend Sub InvalidarCacheSpoolPorCambioDeFiltro()
        If IndiceSpoolCompletoDisponible() Then
            _dtSpoolLiberacionCache = Nothing
            PorcentajeEndLiberacionConsultas.InvalidarCachePortadoresBatchAsunto(_asunto)
            Return
        End If
        InvalidarCacheIndiceSpoolLiberacion()
    End Sub

    ''' <summary>
    ''' Full reset. Bumping _spoolSqlToken marks loads already running as outdated, and zeroing
    ''' _spoolSqlTokenEnCurso lets IniciarCargaIndiceSpoolSqlCompleto start a new one.
    ''' </summary>
    Friend Sub InvalidarCacheIndiceSpoolLiberacion()
        _dtSpoolLiberacionCache = Nothing
        _spoolLibIdAsunto = 0
        _indiceSpoolCompletoAsuntoDisponible = False
        Interlocked.Increment(_spoolSqlToken)
        _spoolSqlTokenEnCurso = 0
        PorcentajeEndSpoolLiberacion.LimpiarIndiceSegmentos()
        PorcentajeEndLiberacionConsultas.InvalidarCachePortadoresBatchAsunto(_asunto)
    End Sub

    ''' <summary>
    ''' All three conditions must hold. The shared index can be replaced by a partial one through
    ''' EstablecerIndiceSegmentos, and that clears its complete flag even while the local fields
    ''' still say true.
    ''' </summary>
    Private Function IndiceSpoolCompletoDisponible() As Boolean
        Return _spoolLibIdAsunto = _asunto AndAlso
               _indiceSpoolCompletoAsuntoDisponible AndAlso
               PorcentajeEndSpoolLiberacion.IndiceEsCompletoAsunto
    End Function

    ''' <summary>
    ''' Repaints from the index already stored in memory, without loading anything. It is skipped
    ''' while the form is closing or the grid is disposed.
    ''' </summary>
    Private Sub AplicarIndiceSpoolCompletoDesdeMemoria()
        If Not IndiceSpoolCompletoDisponible() OrElse _cerrando OrElse dgvDetalle Is Nothing OrElse
           dgvDetalle.IsDisposed OrElse dgvDetalle.Disposing Then Return

        PorcentajeEndGridEstilo.RefrescarColorSpoolDetalleMarcaje(dgvDetalle, Nothing)
        If dgvDetalle.Columns.Contains("cod_spool") Then
            dgvDetalle.InvalidateColumn(dgvDetalle.Columns("cod_spool").Index)
        End If
        PorcentajeEndGridEstilo.ReintentarTooltipSpoolSiCursorEnCelda(dgvDetalle)
    End Sub

    Private Sub AplicarIndiceSpoolDesdeDetallePivot(dtDetalle As DataTable, codEnds As IList(Of String))
        ' Runs first so that a batch change invalidates the cache before the decisions below read
        ' it.
        AsegurarIndiceSpoolCoherenteConFiltros()
        If dtDetalle Is Nothing OrElse codEnds Is Nothing OrElse codEnds.Count = 0 Then Return
        If Not PorcentajeEndGridEstilo.EsTablaDetallePivot(dtDetalle) Then Return
        ' Sin filas en el detalle no se toca el índice.
        If dtDetalle.Rows.Count = 0 Then Return
        ' Con un batch filtrado el pivot visible no representa el asunto completo:
        ' se usa el índice completo del asunto.
        If Not IndiceSpoolUsaPivotVisibleDetalle() Then
            ' Reuses the in-memory full index. Otherwise it clears the shared segments so stale
            ' colours are not drawn while the SQL load runs.
            If IndiceSpoolCompletoDisponible() Then
                AplicarIndiceSpoolCompletoDesdeMemoria()
            Else
                PorcentajeEndSpoolLiberacion.LimpiarIndiceSegmentos()
                IniciarCargaIndiceSpoolSqlCompleto()
            End If
            Return
        End If

        ' A detail at or below the threshold is indexed inline. Anything larger goes to a worker
        ' task.
        Dim umbralFilas = UmbralFilasIndiceSpoolUi
        If dtDetalle.Rows.Count <= umbralFilas Then
            ' Rápido, síncrono
            Interlocked.Increment(_spoolVisibleToken)
            Dim indice = PorcentajeEndSpoolLiberacion.ConstruirIndiceDesdePivot(dtDetalle, codEnds, False, _asunto)
            ' The union-to-segment map is taken straight after the build on the same thread,
            ' pairing it with this index.
            Dim unionSegDetalle = PorcentajeEndSpoolLiberacion.ConsumirUltimoIndiceUnionSegmento()
            AplicarIndiceSpoolLiberacion(indice, unionSegmento:=unionSegDetalle)
            Return
        End If

        ' Pivot grande: calcular en segundo plano y publicar el resultado en la UI.
        Dim tokenVisible = Interlocked.Increment(_spoolVisibleToken)
        Dim dt = dtDetalle
        Dim codEndsSnap = codEnds.ToList()
        Dim asuntoSnap = _asunto
        Task.Run(Sub()
                     Dim indice = PorcentajeEndSpoolLiberacion.ConstruirIndiceDesdePivot(dt, codEndsSnap, False, asuntoSnap)
                     Dim unionSeg = PorcentajeEndSpoolLiberacion.ConsumirUltimoIndiceUnionSegmento()
                     PublicarIndiceSpoolEnUi(tokenVisible, indice, False, unionSeg)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Does nothing without an asunto. It reuses the full index in memory, or starts a load only if
    ''' none is already marked in progress.
    ''' </summary>
    Friend Sub SolicitarIndiceSpoolCompletoBajoDemanda()
        If _asunto <= 0 Then Return
        AsegurarIndiceSpoolCoherenteConFiltros()
        If IndiceSpoolCompletoDisponible() Then
            AplicarIndiceSpoolCompletoDesdeMemoria()
        ElseIf _spoolSqlTokenEnCurso <= 0 Then
            IniciarCargaIndiceSpoolSqlCompleto()
        End If
    End Sub

    Private Sub IniciarCargaIndiceSpoolSqlCompleto()
        ' Single-flight: while a token is recorded as in progress, further requests do not start a
        ' second full load.
        If _spoolSqlTokenEnCurso > 0 Then Return
        Dim token = Interlocked.Increment(_spoolSqlToken)
        _spoolSqlTokenEnCurso = token
        CargarIndiceSpoolSqlCompletoCore(token)
    End Sub

    ''' <summary>
    ''' Can be called from a worker thread. The result is marshalled to the UI thread with
    ''' BeginInvoke, and dropped if the handle does not exist yet.
    ''' </summary>
    Private Sub PublicarIndiceSpoolEnUi(tokenVisible As Integer,
                                        indice As Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool),
                                        indiceCompletoAsunto As Boolean,
                                        Optional unionSegmento As Dictionary(Of Integer, String) = Nothing)
        If indice Is Nothing Then Return
        ' Un índice parcial sólo se publica si sigue siendo el último solicitado;
        ' un índice completo del asunto siempre se aplica.
        If Not indiceCompletoAsunto AndAlso tokenVisible <> _spoolVisibleToken Then Return
        If Me.IsDisposed OrElse _cerrando Then Return
        Dim pub = Sub()
                      ' Checked again inside the delegate because the form may close between
                      ' queueing and running.
                      If Me.IsDisposed OrElse _cerrando Then Return
                      AplicarIndiceSpoolLiberacion(indice, indiceCompletoAsunto, unionSegmento)
                  End Sub
        Try
            If Me.InvokeRequired Then
                If Me.IsHandleCreated AndAlso Not Me.IsDisposed Then Me.BeginInvoke(pub)
            Else
                pub()
            End If
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    ''' <summary>
    ''' The index is stored in the shared PorcentajeEndSpoolLiberacion state before the grid guard,
    ''' so it is kept even if the grid is already gone.
    ''' </summary>
    Private Sub AplicarIndiceSpoolLiberacion(indice As Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool),
                                             Optional completoAsunto As Boolean = False,
                                             Optional unionSegmento As Dictionary(Of Integer, String) = Nothing)
        If indice Is Nothing Then Return
        PorcentajeEndSpoolLiberacion.EstablecerIndiceSegmentos(indice, completoAsunto, unionSegmento)
        ' Only a complete index marks this asunto as fully indexed. That is what makes
        ' IndiceSpoolCompletoDisponible true later.
        If completoAsunto Then
            _spoolLibIdAsunto = _asunto
            _indiceSpoolCompletoAsuntoDisponible = True
        End If

        If _cerrando OrElse dgvDetalle Is Nothing OrElse dgvDetalle.IsDisposed OrElse dgvDetalle.Disposing Then Return

        ' Repintar sólo la columna cod_spool
        PorcentajeEndGridEstilo.RefrescarColorSpoolDetalleMarcaje(dgvDetalle, Nothing)
        If dgvDetalle.Columns.Contains("cod_spool") Then
            dgvDetalle.InvalidateColumn(dgvDetalle.Columns("cod_spool").Index)
        End If
        ' El tooltip puede quedar obsoleto si no hay movimiento de cursor
        PorcentajeEndGridEstilo.ReintentarTooltipSpoolSiCursorEnCelda(dgvDetalle)
    End Sub

    ''' <summary>
    ''' Loads the asunto's END codes itself instead of taking the ones shown, so the index covers
    ''' every END of the asunto.
    ''' </summary>
    Private Shared Function ConstruirIndiceSpoolDesdePivot(dt As DataTable, idAsunto As Integer, Optional agruparPorIsometrico As Boolean = False) As Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool)
        Dim codEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
        Return PorcentajeEndSpoolLiberacion.ConstruirIndiceDesdePivot(dt, codEnds, agruparPorIsometrico, idAsunto)
    End Function

    ''' <summary>
    ''' Actualiza la caché del índice spool tras cambios parciales del detalle.
    ''' </summary>
    ''' <param name="dtNuevo">Filas del detalle recargadas</param>
    ''' <param name="idsAfectadas">Ids de unión afectados por el cambio</param>
    Private Sub ActualizarIndiceSpoolLiberacionParcial(dtNuevo As DataTable, Optional idsAfectadas As List(Of Integer) = Nothing)
        ' With no affected ids, the received rows are merged into the cached pivot, and the index
        ' is rebuilt from it under a fresh token. Failures are swallowed, leaving the cache as
        ' merged so far.
        If idsAfectadas Is Nothing OrElse idsAfectadas.Count = 0 Then
            ' No conocemos el alcance de los cambios (p.ej. actualizaciones masivas):
            ' se fusiona lo recibido en la caché y se recalcula el índice desde ella.
            If dtNuevo IsNot Nothing AndAlso dtNuevo.Rows.Count > 0 _
               AndAlso _dtSpoolLiberacionCache IsNot Nothing AndAlso PorcentajeEndGridEstilo.EsTablaDetallePivot(_dtSpoolLiberacionCache) Then
                Try
                    PorcentajeEndMarcajeDetalle.FusionarPorUnion(_dtSpoolLiberacionCache, dtNuevo)
                    Dim tokenCache = Interlocked.Increment(_spoolSqlToken)
                    CargarIndiceSpoolDesdeCacheLegacyCore(tokenCache)
                Catch
                End Try
            End If
            Return
        End If
        ' Conocemos los ids afectados y sólo necesitamos actualizar esas filas
        ' 1) Fusión inmediata en la caché
        If _dtSpoolLiberacionCache IsNot Nothing AndAlso PorcentajeEndGridEstilo.EsTablaDetallePivot(_dtSpoolLiberacionCache) _
               AndAlso dtNuevo IsNot Nothing AndAlso dtNuevo.Rows.Count > 0 Then
            Try
                ' The merge is attempted only when both tables are present. Failures are ignored
                ' and the background load below still runs.
                PorcentajeEndMarcajeDetalle.FusionarPorUnion(_dtSpoolLiberacionCache, dtNuevo)
            Catch
            End Try
        End If
        ' 2) En segundo plano, carga del índice sólo para esas uniones
        Dim token = Interlocked.Increment(_spoolSqlToken)
        Dim asunto = _asunto
        Dim snapshotIds = idsAfectadas.Where(Function(x) x > 0).Distinct().ToList()
        Task.Run(Sub()
                     CargarIndiceSpoolPorIdsCore(token, snapshotIds, asunto)
                 End Sub)
    End Sub

    ''' <summary>
    ''' Repaints from the index already stored, without rebuilding it.
    ''' </summary>
    Private Sub AplicarIndiceSpoolLiberacionTrasFusionParcial()
        If _cerrando OrElse dgvDetalle Is Nothing OrElse dgvDetalle.IsDisposed OrElse dgvDetalle.Disposing Then Return
        ' Repintar sólo la columna cod_spool
        PorcentajeEndGridEstilo.RefrescarColorSpoolDetalleMarcaje(dgvDetalle, Nothing)
        If dgvDetalle.Columns.Contains("cod_spool") Then
            dgvDetalle.InvalidateColumn(dgvDetalle.Columns("cod_spool").Index)
        End If
        ' El tooltip puede quedar obsoleto si no hay movimiento de cursor
        PorcentajeEndGridEstilo.ReintentarTooltipSpoolSiCursorEnCelda(dgvDetalle)
    End Sub

    ''' <summary>
    ''' True when any one of the batch, remesa or informe detail filters is active.
    ''' </summary>
    Private Function DetalleAcotadoAUnEndPorFiltro() As Boolean
        Return Not String.IsNullOrWhiteSpace(BatchSeleccionado()) OrElse
               _idRemesaFiltroDetalle > 0 OrElse
               _idInformeFiltroDetalle > 0
    End Function

    ''' <summary>
    ''' With batch " b1 ", remesa 12 and informe 0, the key is "B1|12|0". Trimming and upper-casing
    ''' make batches that differ only in case or spacing share a key.
    ''' </summary>
    Private Function ClaveDetalleAcotadoAUnEnd() As String
        Return If(BatchSeleccionado(), "").Trim().ToUpperInvariant() & "|" &
               _idRemesaFiltroDetalle.ToString(CultureInfo.InvariantCulture) & "|" &
               _idInformeFiltroDetalle.ToString(CultureInfo.InvariantCulture)
    End Function

#End Region


End Class
