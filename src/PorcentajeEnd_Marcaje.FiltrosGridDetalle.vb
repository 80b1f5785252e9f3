' Manages the filter state of the detail grid. An exclusive scope (batch, remesa, report or
' alcance) can take over the grid. When it does, the ordinary iso, circuit, area and technician
' filters and the per-column filter boxes are saved, then restored when the scope is cleared. A
' strip of text boxes is aligned under the visible grid columns and applied through a 250 ms
' debounce timer, with a right-hand bar holding a row counter, a select-all toggle and a clear
' button. The file also binds the scope grid with its pivot column map, and widens a set of union
' ids to the rows that share a batch value. The _suprimirFiltroDetalle and
' _suprimirEventosSeleccionDetalle flags stop programmatic writes from re-entering their handlers.
Imports JalnoVio.Comunes
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    ' Filtros del dgvDetalle suspendidos cuando un filtro exclusivo (batch/rem/inf) toma el control.
    ' Tipo de filtro exclusivo activo: 0=ninguno, 1=batch, 2=remesa, 3=informe.
    ' Alternador rápido al final de la barra de filtros.
    ' Contador de filas visibles del detalle (a la izquierda de "Quitar filtros grid").
    ' Barra de filtros estilo CargasDatos: txt debajo de cada columna visible.
    ' Debounce + suppression: aplicar filtro al dejar de teclear, sin recursión.
    ' Reservamos a la derecha el ancho de selector de tipo de filtro + botón limpiar filtros.
    ' En esa zona no se colocan cajas; la barra ("Filas filtradas" + "Quitar filtros grid")
    ' vive ahí para usar el espacio vacío que dejan los filtros científicos de la izquierda.
    ' True mientras se selecciona/deselecciona programáticamente para suprimir handlers
    ' y evitar recursión en el botón "Seleccionar todo".

    ' Devuelve las dos partes (batch, tipo_end) del selector, o ("","") si no hay selección.
    Private Function PartesBatchCombo() As (String, String)
        ' Reads the picker on the UI thread; called from another thread, it re-enters itself
        ' through Invoke and returns that result.
        If Me.InvokeRequired Then
            Return DirectCast(Me.Invoke(New Func(Of (String, String))(AddressOf Me.PartesBatchCombo)), (String, String))
        End If
        If selBatch Is Nothing OrElse selBatch.Seleccion Is Nothing Then
            Return ("", "")
        End If
        ' The selected code is split on " · " into "batch · tipo_end", so "A · B" gives ("A",
        ' "B"); parts past the second are ignored, and a code without the separator yields empty
        ' parts.
        Dim partes As String() = selBatch.Seleccion.Cod.Split(New String() {" · "}, StringSplitOptions.None)
        If partes.Length < 2 Then
            Return ("", "")
        End If
        Return (partes(0).Trim(), partes(1).Trim())
    End Function

    ''' <summary>
    ''' Resets the stored iso filter and its search box together so the two stay consistent.
    ''' </summary>
    Private Sub LimpiarBusquedaIsometrico()
        _filtroIsoDetalle = ""
        If txtBuscarIso IsNot Nothing Then
            txtBuscarIso.Text = ""
        End If
    End Sub

    Private Sub LimpiarBusquedaCircuito()
        _filtroCircuitoDetalle = ""
        If txtBuscarCircuito IsNot Nothing Then
            txtBuscarCircuito.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Isometric takes priority over circuit when both boxes are checked; with neither checked, the
    ''' per-END title is used.
    ''' </summary>
    Private Sub ActualizarTituloAmbitoMarcaje()
        If gbAmbitoMarcaje Is Nothing Then Return
        If chkVerIsometricos IsNot Nothing AndAlso chkVerIsometricos.Checked Then
            gbAmbitoMarcaje.Text = "Liberación teórica por isométrico (columnas por tipo END · doble clic filtra)"
            Return
        End If
        If chkVerCircuitos IsNot Nothing AndAlso chkVerCircuitos.Checked Then
            gbAmbitoMarcaje.Text = "Liberación teórica por circuito (columnas por tipo END · doble clic filtra)"
            Return
        End If
        gbAmbitoMarcaje.Text = "Liberación teórica por END (doble clic filtra detalle)"
    End Sub

    ''' <summary>
    ''' Does nothing without a selected batch. Otherwise it enters exclusive type 1, which saves the
    ''' current filters first, and only then narrows the END filter to the batch's END type, so the
    ''' saved snapshot keeps the previous END value.
    ''' </summary>
    Private Sub AplicarFiltroBatchSeleccionado()
        If String.IsNullOrWhiteSpace(BatchSeleccionado()) Then Return
        SuspenderFiltrosDetalleParaExclusivo(1)
        LimpiarBusquedaIsometrico()
        LimpiarBusquedaCircuito()
        _filtroEndDetalle = BatchEndSeleccionado()
        _idAreaFiltro = 0
    End Sub

    ''' <summary>
    ''' Re-entering the active type is a no-op. Otherwise any other exclusive scope is left first,
    ''' the ordinary filters are snapshotted once, and the iso, circuit, area and technician filters
    ''' are wiped; the END filter is not wiped here, because the caller sets it.
    ''' </summary>
    Private Sub SuspenderFiltrosDetalleParaExclusivo(tipo As Integer)
        If _tipoFiltroExclusivo = tipo Then Return
        ' Leaving an exclusive scope clears it, since only one is kept: a batch also takes its END
        ' label and pivot with it, as when the picker is cleared by hand; a remesa, report or alcance its id.
        Dim dejaBatch As Boolean = _tipoFiltroExclusivo = 1
        ' dejaBatch is read before this call because clearing restores the saved filters and
        ' resets the type to 0; that reset is also why the snapshot test below then takes a fresh
        ' copy.
        If _tipoFiltroExclusivo <> 0 Then LimpiarFiltrosExclusivosDetalle()
        ' The colon puts both calls under the single-line If, so both run only when a batch was
        ' left.
        If dejaBatch Then ActualizarLabelEndSeleccionado() : CargarSoloAmbitoAsync(False)
        ' A snapshot is taken only from the unscoped state and when none is held, so switching
        ' between scopes never overwrites the user's original filters with already-wiped ones.
        If _tipoFiltroExclusivo = 0 AndAlso Not _filtrosDetalleSuspendidos.HasValue Then
            _filtrosDetalleSuspendidos = New FiltrosDetalleSuspendidos With {
                .Iso = _filtroIsoDetalle,
                .Circuito = _filtroCircuitoDetalle,
                .EndDet = _filtroEndDetalle,
                .IsoBuscar = If(txtBuscarIso IsNot Nothing, txtBuscarIso.Text.Trim(), ""),
                .CircBuscar = If(txtBuscarCircuito IsNot Nothing, txtBuscarCircuito.Text.Trim(), ""),
                .IdArea = _idAreaFiltro,
                .NombreTecnico = _nombreTecnicoFiltro,
                .UnidadTexto = If(tbUnidad IsNot Nothing, tbUnidad.Text.Trim(), ""),
                .TecnicoTexto = If(tbTecnico IsNot Nothing, tbTecnico.Text.Trim(), "")
            }
            ' The column-box texts are saved with the ordinary filters, so both are restored as
            ' one unit.
            _filtrosGridDetalleSuspendidos = CapturarFiltrosGridDetalleActuales()
        End If
        ' From here on, only the new scope's filters apply until
        ' RestaurarFiltrosDetalleSuspendidos runs.
        _tipoFiltroExclusivo = tipo
        _filtroIsoDetalle = ""
        _filtroCircuitoDetalle = ""
        _idAreaFiltro = 0
        _nombreTecnicoFiltro = ""
        If txtBuscarIso IsNot Nothing Then
            txtBuscarIso.Text = ""
        End If
        If txtBuscarCircuito IsNot Nothing Then
            txtBuscarCircuito.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' With no snapshot, only the type and the column boxes are reset. Otherwise every saved field
    ''' is written back, but the unit and technician boxes are overwritten only when the saved text
    ''' is non-empty. The snapshot is then dropped so the next scope can take a new one.
    ''' </summary>
    Private Sub RestaurarFiltrosDetalleSuspendidos()
        If Not _filtrosDetalleSuspendidos.HasValue Then
            _tipoFiltroExclusivo = 0
            RestaurarFiltrosGridDetalleSuspendidos()
            Return
        End If
        Dim guardados As FiltrosDetalleSuspendidos = _filtrosDetalleSuspendidos.Value
        _filtroIsoDetalle = guardados.Iso
        _filtroCircuitoDetalle = guardados.Circuito
        _filtroEndDetalle = guardados.EndDet
        _idAreaFiltro = guardados.IdArea
        _nombreTecnicoFiltro = guardados.NombreTecnico
        If txtBuscarIso IsNot Nothing Then
            txtBuscarIso.Text = guardados.IsoBuscar
        End If
        If txtBuscarCircuito IsNot Nothing Then
            txtBuscarCircuito.Text = guardados.CircBuscar
        End If
        If tbUnidad IsNot Nothing AndAlso guardados.UnidadTexto <> "" Then
            tbUnidad.Text = guardados.UnidadTexto
        End If
        If tbTecnico IsNot Nothing AndAlso guardados.TecnicoTexto <> "" Then
            tbTecnico.Text = guardados.TecnicoTexto
        End If
        _filtrosDetalleSuspendidos = Nothing
        _tipoFiltroExclusivo = 0
        RestaurarFiltrosGridDetalleSuspendidos()
    End Sub

    ''' <summary>
    ''' Keys compare case-insensitively, and a missing box is stored as an empty string so the
    ''' restore loop can still match its key.
    ''' </summary>
    Private Function CapturarFiltrosGridDetalleActuales() As Dictionary(Of String, String)
        Dim resultado As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each kv In _txtFiltrosDetalle
            resultado(kv.Key) = If(kv.Value?.Text, "")
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' The snapshot is consumed before any other check, so it is restored at most once.
    ''' </summary>
    Private Sub RestaurarFiltrosGridDetalleSuspendidos()
        If _filtrosGridDetalleSuspendidos Is Nothing Then Return
        Dim guardados As Dictionary(Of String, String) = _filtrosGridDetalleSuspendidos
        _filtrosGridDetalleSuspendidos = Nothing
        ' If every saved box was blank, nothing is written, and text typed while the scope was
        ' active stays in place.
        If Not guardados.Values.Any(Function(v) Not String.IsNullOrEmpty(v)) Then Return
        ' While the flag is set, OnTxtFiltroDetalleChanged returns early, so these writes schedule
        ' no filter pass; Finally clears the flag even if a setter throws.
        _suprimirFiltroDetalle = True
        Try
            For Each kv In _txtFiltrosDetalle
                Dim valor As String = Nothing
                If guardados.TryGetValue(kv.Key, valor) AndAlso kv.Value IsNot Nothing Then
                    kv.Value.Text = If(valor, "")
                End If
            Next
        Finally
            _suprimirFiltroDetalle = False
        End Try
    End Sub

    ''' <summary>
    ''' The picker is cleared under _suprimirEventoBatch so its selection handling does not fire
    ''' back into this flow. The remesa, report and alcance ids are zeroed together, and their
    ''' buttons refreshed, only when any of them was set. The saved ordinary filters are restored
    ''' last, and only when an exclusive type was active.
    ''' </summary>
    Private Sub LimpiarFiltrosExclusivosDetalle()
        If _tipoFiltroExclusivo = 1 Then
            _suprimirEventoBatch = True
            Try
                If selBatch IsNot Nothing Then
                    selBatch.LimpiarSeleccion()
                End If
            Finally
                _suprimirEventoBatch = False
            End Try
        End If
        If _idRemesaFiltroDetalle > 0 OrElse _idInformeFiltroDetalle > 0 OrElse _idAlcanceFiltroDetalle > 0 Then
            _idRemesaFiltroDetalle = 0
            _idInformeFiltroDetalle = 0
            _idAlcanceFiltroDetalle = 0
            ActualizarBotonesFiltroRemesaInforme()
        End If
        If _tipoFiltroExclusivo <> 0 Then
            RestaurarFiltrosDetalleSuspendidos()
        End If
    End Sub

    Private Function IdAreaSeleccionada() As Integer
        Return _idAreaFiltro
    End Function

    ''' <summary>
    ''' Ignored while a load is in progress, so no reload starts from here on top of a running one.
    ''' </summary>
    Private Sub RecargarTodo()
        If _cargando Then Return
        RecargarTodoAsync()
    End Sub

    ''' <summary>
    ''' The code-to-column map is cleared on every call and refilled only for pivot views. The pivot
    ''' styling runs after DataSource is set because the columns come from the table. A null fm or
    ''' pivot list falls back to the plain END tag, and isometric wins when both views are flagged.
    ''' </summary>
    Private Sub EnlazarGridAmbito(fm As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd, dtAmbito As DataTable, codEndsPivot As List(Of String))
        dgvAmbito.SuspendLayout()
        Try
            _mapPrefEndAmbito.Clear()
            If fm IsNot Nothing AndAlso fm.VerIsometricos AndAlso codEndsPivot IsNot Nothing Then
                For Each codEnd In codEndsPivot
                    ' Maps each safe column name back to its END code; if two codes give the same
                    ' safe name, the later one wins.
                    _mapPrefEndAmbito(PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)) = codEnd
                Next
                dgvAmbito.Tag = New Object() {"pe_ambito_isometrico", codEndsPivot}
            ElseIf fm IsNot Nothing AndAlso fm.VerCircuitos AndAlso codEndsPivot IsNot Nothing Then
                For Each codEnd In codEndsPivot
                    _mapPrefEndAmbito(PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)) = codEnd
                Next
                dgvAmbito.Tag = New Object() {"pe_ambito_circuito", codEndsPivot}
            Else
                dgvAmbito.Tag = "pe_ambito_end"
            End If
            ActualizarTituloAmbitoMarcaje()
            dgvAmbito.DataSource = dtAmbito
            If fm IsNot Nothing AndAlso fm.VerIsometricos AndAlso codEndsPivot IsNot Nothing Then
                PorcentajeEndGridEstilo.ConfigurarGridAmbitoIsometrico(dgvAmbito, codEndsPivot)
            ElseIf fm IsNot Nothing AndAlso fm.VerCircuitos AndAlso codEndsPivot IsNot Nothing Then
                PorcentajeEndGridEstilo.ConfigurarGridAmbitoCircuito(dgvAmbito, codEndsPivot)
            End If
        Finally
            dgvAmbito.ResumeLayout(True)
        End Try
        dgvAmbito.Invalidate()
    End Sub

    ''' <summary>
    ''' Any change to the bound list refreshes both the counter and the select-all button.
    ''' </summary>
    Private Sub OnBsDetalleListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
        ActualizarConteoDetalleVisible()
        ActualizarBotonSeleccionDetalle()
    End Sub

    Private Sub LimpiarEnlaceDetalle()
        dgvDetalle.DataSource = Nothing
        _bsDetalle.DataSource = Nothing
        LimpiarFiltrosTextBoxDetalle(True)
        If lblConteoDetalle IsNot Nothing Then
            lblConteoDetalle.Text = ""
        End If
        If pnlFiltrosDetalle IsNot Nothing Then
            pnlFiltrosDetalle.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Handles both binding shapes, a BindingSource over a DataTable or a DataTable bound directly;
    ''' anything else yields Nothing.
    ''' </summary>
    Private Function ObtenerDataTableDetalleEnlazado() As DataTable
        Dim bs As BindingSource = TryCast(dgvDetalle.DataSource, BindingSource)
        If bs IsNot Nothing Then
            Return TryCast(bs.DataSource, DataTable)
        End If
        Return TryCast(dgvDetalle.DataSource, DataTable)
    End Function

    ''' <summary>
    ''' Keeps the distinct positive ids. When widening is asked for, it gathers the non-blank values
    ''' of every column ending in "_batch" on the matching rows, then adds any other row sharing one
    ''' of them, ignoring case. For example, {5} with row 5 x_batch "B1" and row 9 y_batch "b1"
    ''' gives {5, 9}. Widening is a single step: rows added in the second pass add no batches of
    ''' their own.
    ''' </summary>
    Private Function AmpliarIdsRecargaPeersBatchVisiblesEnDetalle(idsAfectadas As IList(Of Integer), ampliarPeersBatch As Boolean) As List(Of Integer)
        Dim ids As New HashSet(Of Integer)()
        If idsAfectadas IsNot Nothing Then
            For Each id In idsAfectadas
                If id > 0 Then
                    ids.Add(id)
                End If
            Next
        End If
        If Not ampliarPeersBatch OrElse ids.Count = 0 Then
            Return ids.ToList()
        End If
        Dim tabla As DataTable = ObtenerDataTableDetalleEnlazado()
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 OrElse Not tabla.Columns.Contains("id_union") Then
            Return ids.ToList()
        End If
        Dim batches As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each fila As DataRow In tabla.Rows
            If fila.IsNull("id_union") Then Continue For
            ' id_union is converted with the invariant culture, so it must hold values convertible
            ' to Int32.
            Dim idUnion As Integer = Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)
            If Not ids.Contains(idUnion) Then Continue For
            For Each columna As DataColumn In tabla.Columns
                If columna.ColumnName.EndsWith("_batch", StringComparison.Ordinal) AndAlso Not fila.IsNull(columna) Then
                    Dim batch As String = Convert.ToString(fila(columna), CultureInfo.InvariantCulture).Trim()
                    If batch <> "" Then
                        batches.Add(batch)
                    End If
                End If
            Next
        Next
        If batches.Count = 0 Then
            Return ids.ToList()
        End If
        For Each fila As DataRow In tabla.Rows
            If fila.IsNull("id_union") Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)
            If ids.Contains(idUnion) Then Continue For
            For Each columna As DataColumn In tabla.Columns
                If columna.ColumnName.EndsWith("_batch", StringComparison.Ordinal) AndAlso Not fila.IsNull(columna) Then
                    Dim batch As String = Convert.ToString(fila(columna), CultureInfo.InvariantCulture).Trim()
                    If batch <> "" AndAlso batches.Contains(batch) Then
                        ids.Add(idUnion)
                        ' One matching batch column is enough to include the row.
                        Exit For
                    End If
                End If
            Next
        Next
        Return ids.ToList()
    End Function

    ''' <summary>
    ''' Without a BindingSource no filter can apply, so the full count is shown. With one, bs.Count
    ''' is the filtered count; for example, 40 of 120 rows shows "Filas visibles: 40 (de 120
    ''' cargadas)".
    ''' </summary>
    Private Sub ActualizarConteoDetalleVisible()
        If lblConteoDetalle Is Nothing Then Return
        Dim tabla As DataTable = ObtenerDataTableDetalleEnlazado()
        If tabla Is Nothing OrElse tabla.Rows.Count = 0 Then
            lblConteoDetalle.Text = ""
            Return
        End If
        Dim bs As BindingSource = TryCast(dgvDetalle.DataSource, BindingSource)
        If bs Is Nothing Then
            lblConteoDetalle.Text = "Filas: " & tabla.Rows.Count.ToString(CultureInfo.InvariantCulture)
            Return
        End If
        Dim visibles As Integer = bs.Count
        If visibles = tabla.Rows.Count Then
            lblConteoDetalle.Text = "Filas: " & visibles.ToString(CultureInfo.InvariantCulture)
            Return
        End If
        lblConteoDetalle.Text = "Filas visibles: " & visibles.ToString(CultureInfo.InvariantCulture) & " (de " & tabla.Rows.Count.ToString(CultureInfo.InvariantCulture) & " cargadas)"
    End Sub

    Private Sub LimpiarFiltrosGridDetalle()
        LimpiarFiltrosTextBoxDetalle(False)
        ActualizarConteoDetalleVisible()
        ActualizarBotonSeleccionDetalle()
    End Sub

    Private Sub OnLimpiarFiltrosDetalle(sender As Object, e As EventArgs)
        LimpiarFiltrosGridDetalle()
    End Sub

    ''' <summary>
    ''' One box is created per filter key, and all start hidden; PosicionarFilaFiltrosDetalle later
    ''' shows and places the boxes whose column is visible. The "soldador" key is resolved to a real
    ''' column at layout time. The timer is the typing debounce, and panel resizes re-run the
    ''' layout.
    ''' </summary>
    Private Sub InicializarPanelFiltrosDetalle()
        pnlFiltrosDetalle = New Panel With {.Dock = DockStyle.Top, .Height = 24, .BackColor = Color.FromArgb(245, 245, 245), .Visible = False}
        Dim columnasFiltro As (String, String)() = {
            ("cod_linea", "Línea"),
            ("cod_spool", "Spool"),
            ("cod_union", "Unión"),
            ("especificacion", "Esp."),
            ("material", "Material"),
            ("tipo_union", "TU"),
            ("zona", "Zona"),
            ("diametro", "Ø"),
            ("soldador", "Soldador"),
            ("wps_produccion", "WPS")
        }
        For Each columnaFiltro In columnasFiltro
            Dim txt As New TextBox With {.BorderStyle = BorderStyle.FixedSingle, .Font = New Font("Tahoma", 8.25F), .Visible = False}
            AddHandler txt.TextChanged, AddressOf OnTxtFiltroDetalleChanged
            ' The key is the grid column name, except for "soldador".
            _txtFiltrosDetalle(columnaFiltro.Item1) = txt
            pnlFiltrosDetalle.Controls.Add(txt)
        Next
        btLimpiarFiltrosDetalle = New Button With {.Text = "Quitar filtros grid", .Width = 110, .Height = 22, .Visible = False}
        AddHandler btLimpiarFiltrosDetalle.Click, AddressOf OnLimpiarFiltrosDetalle
        btColumnasEndDetalle = New Button With {.Text = "Columnas END…", .Width = 108, .Height = 22, .Visible = False}
        AddHandler btColumnasEndDetalle.Click, AddressOf OnColumnasEndDetalle
        btSeleccionDetalle = New Button With {.Text = "Seleccionar todo", .Width = 108, .Height = 22, .Visible = False}
        AddHandler btSeleccionDetalle.Click, AddressOf OnToggleSeleccionDetalle
        lblConteoDetalle = New Label With {
            .AutoSize = False,
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Font = New Font("Tahoma", 8.25F, FontStyle.Italic),
            .TextAlign = ContentAlignment.MiddleLeft,
            .Text = "",
            .Visible = False
        }
        pnlFiltrosDetalle.Controls.Add(btLimpiarFiltrosDetalle)
        pnlFiltrosDetalle.Controls.Add(btColumnasEndDetalle)
        pnlFiltrosDetalle.Controls.Add(btSeleccionDetalle)
        pnlFiltrosDetalle.Controls.Add(lblConteoDetalle)
        ' Puts the bar controls above the filter boxes in the panel's z-order.
        btLimpiarFiltrosDetalle.BringToFront()
        btColumnasEndDetalle.BringToFront()
        btSeleccionDetalle.BringToFront()
        lblConteoDetalle.BringToFront()
        _timerFiltroDetalle = New Timer With {.Interval = 250}
        AddHandler _timerFiltroDetalle.Tick, AddressOf OnTimerFiltroDetalleTick
        AddHandler pnlFiltrosDetalle.Resize, AddressOf OnDetalleGridLayoutChanged
    End Sub

    Private Sub OnDetalleGridLayoutChanged(sender As Object, e As EventArgs)
        PosicionarFilaFiltrosDetalle()
    End Sub

    Private Sub OnDetalleColumnStateChanged(sender As Object, e As DataGridViewColumnStateChangedEventArgs)
        PosicionarFilaFiltrosDetalle()
    End Sub

    ''' <summary>
    ''' Each keystroke restarts the timer, so the filter runs 250 ms after the last change.
    ''' </summary>
    Private Sub OnTxtFiltroDetalleChanged(sender As Object, e As EventArgs)
        If _suprimirFiltroDetalle Then Return
        _timerFiltroDetalle.Stop()
        _timerFiltroDetalle.Start()
    End Sub

    ''' <summary>
    ''' The timer stops itself so each burst of typing fires once; a tick during a load is dropped,
    ''' not retried.
    ''' </summary>
    Private Sub OnTimerFiltroDetalleTick(sender As Object, e As EventArgs)
        _timerFiltroDetalle.Stop()
        If _cargando Then Return
        AplicarFiltrosParcialesDetalle()
    End Sub

    ''' <summary>
    ''' Picks the first visible column of the three candidates, in this order; with none visible it
    ''' stays empty, and the soldador box is hidden.
    ''' </summary>
    Private Sub ActualizarColumnaFiltroSoldadorDetalle()
        _columnaFiltroSoldadorActual = ""
        If dgvDetalle Is Nothing Then Return
        For Each nombreColumna In New String() {"cod_soldado", "soldador_batch", "n_soldador_prod"}
            If dgvDetalle.Columns.Contains(nombreColumna) AndAlso dgvDetalle.Columns(nombreColumna).Visible Then
                _columnaFiltroSoldadorActual = nombreColumna
                Return
            End If
        Next
    End Sub

    Private Function ResolverColumnaFiltroDetalle(clave As String) As String
        If String.Equals(clave, "soldador", StringComparison.OrdinalIgnoreCase) Then
            Return _columnaFiltroSoldadorActual
        End If
        Return clave
    End Function

    ''' <summary>
    ''' The strip is hidden when the grid is hidden, has no columns or is unbound. Each box is
    ''' clipped where the reserved right zone starts. For example, panel 1000 and reserve 400 give
    ''' limiteX 600; a column at X 550, 120 wide, gets min(119, 50) = 50; a column at X 620 is
    ''' hidden.
    ''' </summary>
    Private Sub PosicionarFilaFiltrosDetalle()
        If pnlFiltrosDetalle Is Nothing OrElse dgvDetalle Is Nothing OrElse Not dgvDetalle.Visible Then
            If pnlFiltrosDetalle IsNot Nothing Then
                pnlFiltrosDetalle.Visible = False
            End If
            Return
        End If
        If dgvDetalle.Columns.Count = 0 OrElse _bsDetalle.DataSource Is Nothing Then
            pnlFiltrosDetalle.Visible = False
            Return
        End If
        pnlFiltrosDetalle.Visible = True
        Dim alto As Integer = Math.Max(20, pnlFiltrosDetalle.ClientSize.Height - 2)
        Dim limiteX As Integer = Math.Max(0, pnlFiltrosDetalle.ClientSize.Width - AnchoReservadoBarraFiltrosDetalle)
        For Each kv In _txtFiltrosDetalle
            Dim nombreColumna As String = ResolverColumnaFiltroDetalle(kv.Key)
            Dim txt As TextBox = kv.Value
            If String.IsNullOrEmpty(nombreColumna) OrElse Not dgvDetalle.Columns.Contains(nombreColumna) OrElse Not dgvDetalle.Columns(nombreColumna).Visible Then
                txt.Visible = False
                Continue For
            End If
            Dim columna As DataGridViewColumn = dgvDetalle.Columns(nombreColumna)
            ' With cutOverflow True only the on-screen part is returned, so a column scrolled out
            ' of view has zero width and is hidden by the next test.
            Dim rect As Rectangle = dgvDetalle.GetColumnDisplayRectangle(columna.Index, True)
            If rect.Width <= 4 OrElse rect.X >= limiteX Then
                txt.Visible = False
                Continue For
            End If
            Dim ancho As Integer = Math.Max(18, Math.Min(rect.Width - 1, limiteX - rect.X))
            txt.Visible = True
            txt.SetBounds(Math.Max(0, rect.X), 1, ancho, alto)
        Next
        PosicionarBarraFiltrosDetalle(alto)
    End Sub

    ''' <summary>
    ''' Inside the reserve, from left to right: the label, select-all, the END columns button (only
    ''' if already visible; this code never changes its visibility) and the clear button, with 4 px
    ''' gaps. The label gets the rest after the buttons and six gaps, at least 60 px. For example,
    ''' reserve 400 with buttons 108+108+110 gives 400-326-24 = 50, raised to 60.
    ''' </summary>
    Private Sub PosicionarBarraFiltrosDetalle(alto As Integer)
        If pnlFiltrosDetalle Is Nothing OrElse btLimpiarFiltrosDetalle Is Nothing OrElse lblConteoDetalle Is Nothing Then Return
        If Not pnlFiltrosDetalle.Visible Then
            btLimpiarFiltrosDetalle.Visible = False
            If btColumnasEndDetalle IsNot Nothing Then
                btColumnasEndDetalle.Visible = False
            End If
            If btSeleccionDetalle IsNot Nothing Then
                btSeleccionDetalle.Visible = False
            End If
            lblConteoDetalle.Visible = False
            Return
        End If
        Dim margen As Integer = 4
        Dim anchoLimpiar As Integer = btLimpiarFiltrosDetalle.Width
        Dim anchoColumnas As Integer = If(btColumnasEndDetalle IsNot Nothing AndAlso btColumnasEndDetalle.Visible, btColumnasEndDetalle.Width, 0)
        Dim anchoSeleccion As Integer = If(btSeleccionDetalle IsNot Nothing, btSeleccionDetalle.Width, 0)
        Dim altoBoton As Integer = Math.Min(22, alto)
        Dim xInicio As Integer = Math.Max(0, pnlFiltrosDetalle.ClientSize.Width - AnchoReservadoBarraFiltrosDetalle) + margen
        Dim anchoEtiqueta As Integer = Math.Max(60, AnchoReservadoBarraFiltrosDetalle - anchoLimpiar - anchoColumnas - anchoSeleccion - margen * 6)
        lblConteoDetalle.SetBounds(xInicio, 1, anchoEtiqueta, altoBoton)
        Dim x As Integer = xInicio + anchoEtiqueta + margen
        If btSeleccionDetalle IsNot Nothing Then
            btSeleccionDetalle.SetBounds(x, 1, anchoSeleccion, altoBoton)
            x += anchoSeleccion + margen
        End If
        If btColumnasEndDetalle IsNot Nothing AndAlso btColumnasEndDetalle.Visible Then
            btColumnasEndDetalle.SetBounds(x, 1, anchoColumnas, altoBoton)
            x += anchoColumnas + margen
        End If
        btLimpiarFiltrosDetalle.SetBounds(x, 1, anchoLimpiar, altoBoton)
        lblConteoDetalle.Visible = True
        btLimpiarFiltrosDetalle.Visible = True
        If btSeleccionDetalle IsNot Nothing Then
            btSeleccionDetalle.Visible = True
        End If
        btLimpiarFiltrosDetalle.BringToFront()
        If btColumnasEndDetalle IsNot Nothing Then
            btColumnasEndDetalle.BringToFront()
        End If
        If btSeleccionDetalle IsNot Nothing Then
            btSeleccionDetalle.BringToFront()
        End If
        lblConteoDetalle.BringToFront()
        ActualizarBotonSeleccionDetalle()
    End Sub

    Private Function TodasFilasVisiblesSeleccionadas() As Boolean
        Dim hayFilas As Boolean = False
        For Each fila In EnumerarFilasDetalleVisibles()
            hayFilas = True
            If Not fila.Selected Then
                Return False
            End If
        Next
        Return hayFilas
    End Function

    ''' <summary>
    ''' Handlers are muted during the loop so the button is not re-evaluated row by row; both
    ''' selection handlers are then invoked once by hand.
    ''' </summary>
    Private Sub SeleccionarTodasFilasDetalleVisibles()
        If dgvDetalle Is Nothing Then Return
        _suprimirEventosSeleccionDetalle = True
        Try
            For Each fila In EnumerarFilasDetalleVisibles()
                fila.Selected = True
            Next
        Finally
            _suprimirEventosSeleccionDetalle = False
        End Try
        OnDetalleSelectionChanged(dgvDetalle, EventArgs.Empty)
        OnDetalleSelectionChangedNotas(dgvDetalle, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' The button is disabled with no visible rows; its text becomes "Quitar selección" once every
    ''' visible row is selected.
    ''' </summary>
    Private Sub ActualizarBotonSeleccionDetalle()
        If btSeleccionDetalle Is Nothing Then Return
        Dim hayFilas As Boolean = EnumerarFilasDetalleVisibles().Any()
        btSeleccionDetalle.Enabled = hayFilas
        btSeleccionDetalle.Text = If(TodasFilasVisiblesSeleccionadas(), "Quitar selección", "Seleccionar todo")
    End Sub

    Private Sub OnToggleSeleccionDetalle(sender As Object, e As EventArgs)
        If dgvDetalle Is Nothing Then Return
        ' ClearSelection drops every selected row, not only the visible ones.
        If TodasFilasVisiblesSeleccionadas() Then
            dgvDetalle.ClearSelection()
        Else
            SeleccionarTodasFilasDetalleVisibles()
        End If
        ActualizarBotonSeleccionDetalle()
    End Sub

    Private Sub OnDetalleSelectionChanged(sender As Object, e As EventArgs)
        If _suprimirEventosSeleccionDetalle Then Return
        ActualizarBotonSeleccionDetalle()
    End Sub

    ''' <summary>
    ''' Escapes a value for a RowFilter LIKE pattern: quotes are doubled, and "[", "*" and "%" are
    ''' bracketed so they match literally. "[" is replaced first so the brackets added later are not
    ''' escaped again; for example, "5%'" becomes "5[%]''". Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function EscaparRowFilterLike(valor As String) As String
        If valor Is Nothing Then
            Return ""
        End If
        Return valor.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
    End Function
End Class
