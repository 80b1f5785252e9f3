' Builds the status-bar text and telemetry context for the END marking form, totals and END-type
' labels from the scope table, filter event handling, and small cell-format helpers.
' ActualizarEstado and RegistrarTelemetriaDetalle both read the last-load timing values kept as
' shared properties on PorcentajeEndLiberacionConsultas, so they report whatever the most recent
' detail load left there. The warning suffix is cached in _estadoAvisosExtra and guarded by
' _estadoAvisosCargado, so its two extra queries are not repeated on every refresh. The filter
' handlers change form state and then call AplicarFiltrosInmediato. CapturarEstadoRecarga freezes
' the current filter state into a snapshot, and that snapshot also feeds the telemetry context.
Imports System.Data
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form


#Region "Estado"

    ''' <summary>
    ''' Queries the runtime END/batch state on each call and assembles one pipe-separated line: base
    ''' state, cached warnings, optional timings and the pending undo description.
    ''' </summary>
    Private Sub ActualizarEstado()
        Dim dtEstado = PorcentajeEndLiberacionConsultas.CargarEstadoRuntime(_asunto)
        ' With no configuration row, the method stops early, so the warning queries, timings and
        ' undo text are all skipped and the colour goes back to the default.
        If dtEstado.Rows.Count = 0 Then
            lblEstado.Text = "Sin configuración END/batch para este asunto."
            lblEstado.ForeColor = SystemColors.ControlText
            Return
        End If

        ' Only the first row of the runtime state is shown, even if the query returns several.
        Dim fila As DataRow = dtEstado.Rows(0)
        ' A null recalculation date shows as a dash; any other date uses the "g" short date/time
        ' pattern of the current culture.
        Dim ultimoTxt = If(IsDBNull(fila("f_ultimo_recalc")), "—", Convert.ToDateTime(fila("f_ultimo_recalc")).ToString("g"))
        ' The origen_batch column is optional, and when it is missing the label shows a dash
        ' instead of failing on the column lookup.
        Dim origen = If(dtEstado.Columns.Contains("origen_batch"),
                        Convert.ToString(fila("origen_batch"), CultureInfo.InvariantCulture),
                        "—")
        Dim mensaje = String.Format(
            CultureInfo.InvariantCulture,
            "Ámbito: {0} | Modo batch: {1} | Origen: {2} | Cola pendiente: {3} | Último recalc: {4}",
            fila("ambito"),
            fila("modo_batch"),
            origen,
            fila("cola_pendiente"),
            ultimoTxt)

        ' Both warning queries run only while _estadoAvisosCargado is False; later refreshes reuse
        ' the cached suffix and keep the colour chosen here.
        If Not _estadoAvisosCargado Then
            Dim extras As New List(Of String)
            Dim dtAmb = PorcentajeEndLiberacionConsultas.CargarBatchNoAmbiguos(_asunto)
            If dtAmb.Rows.Count > 0 Then
                ' The warning text counts rows, so three ambiguous batches produce "3 batch(es)
                ' con varios WPS/bloques …".
                extras.Add(dtAmb.Rows.Count.ToString(CultureInfo.InvariantCulture) & " batch(es) con varios WPS/bloques (mismo batch_no; SW ignora soldador)")
            End If

            Dim dtSinF = PorcentajeEndLiberacionConsultas.CargarUnionesBatchSinSoldadura(_asunto)
            If dtSinF.Rows.Count > 0 Then
                extras.Add(dtSinF.Rows.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) en batch sin fecha de soldadura")
            End If

            If extras.Count > 0 Then
                _estadoAvisosExtra = " | AVISO: " & String.Join("; ", extras)
                ' Dark red appears only when at least one of the two checks found rows.
                lblEstado.ForeColor = Color.DarkRed
            Else
                _estadoAvisosExtra = ""
                lblEstado.ForeColor = SystemColors.ControlText
            End If
            _estadoAvisosCargado = True
        End If

        mensaje &= _estadoAvisosExtra

        ' Negative values mean "not measured". The sql/cpu breakdown is added only when the detail
        ' time and both parts were measured. For example, ámbito 120, detalle 450, sql 300, cpu
        ' 140, rn -1 and 2000 rows give " · ámbito 120 ms · detalle 450 ms (sql 300 + cpu 140 ·
        ' 2000 filas)".
        If _ultimoMsAmbito >= 0 Then
            mensaje &= String.Format(CultureInfo.InvariantCulture, " · ámbito {0} ms", _ultimoMsAmbito)
            If _ultimoMsDetalle >= 0 Then
                mensaje &= String.Format(CultureInfo.InvariantCulture, " · detalle {0} ms", _ultimoMsDetalle)
                Dim sqlMs = PorcentajeEndLiberacionConsultas.UltimoPerfDetalleMarcajeSqlMs
                Dim cpuMs = PorcentajeEndLiberacionConsultas.UltimoPerfDetalleMarcajeEnriquecimientoMs
                Dim rnMs = PorcentajeEndLiberacionConsultas.UltimoPerfDetalleMarcajeRnMs
                If sqlMs >= 0 AndAlso cpuMs >= 0 Then
                    Dim filas = PorcentajeEndLiberacionConsultas.UltimoPerfDetalleMarcajeFilasLong
                    mensaje &= String.Format(CultureInfo.InvariantCulture, " (sql {0} + cpu {1}", sqlMs, cpuMs)
                    If rnMs >= 0 Then
                        mensaje &= String.Format(CultureInfo.InvariantCulture, " · rn {0}", rnMs)
                    End If
                    If filas >= 0 Then
                        mensaje &= String.Format(CultureInfo.InvariantCulture, " · {0} filas", filas)
                    End If
                    mensaje &= ")"
                End If
            End If
        End If

        ' The undo hint is appended only when an undo object exists and reports a pending action.
        If _ultimaUndo IsNot Nothing AndAlso _ultimaUndo.TieneAccion Then
            mensaje &= " | Deshacer: " & _ultimaUndo.Descripcion
        End If
        lblEstado.Text = mensaje
    End Sub

    ''' <summary>
    ''' Sends one telemetry record for a detail load. Unmeasured (negative) counters become Nothing,
    ''' and any exception is swallowed so a telemetry failure never interrupts the form.
    ''' </summary>
    Private Sub RegistrarTelemetriaDetalle(accion As String, msTotal As Long,
                                           Optional snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap = Nothing,
                                           Optional origen As String = "")
        Try
            Dim sqlMs As Integer? = Nothing
            Dim cpuMs As Integer? = Nothing
            Dim filas As Integer? = Nothing
            Dim sqlTotal = PorcentajeEndLiberacionConsultas.UltimoPerfDetalleMarcajeSqlMs
            Dim cpu = PorcentajeEndLiberacionConsultas.UltimoPerfDetalleMarcajeEnriquecimientoMs
            Dim rn = PorcentajeEndLiberacionConsultas.UltimoPerfDetalleMarcajeRnMs
            Dim f = PorcentajeEndLiberacionConsultas.UltimoPerfDetalleMarcajeFilasLong
            ' The reported SQL time includes the rn time when that was measured, so sql 300 and rn
            ' 50 are logged as 350.
            If sqlTotal >= 0 Then sqlMs = CInt(sqlTotal + If(rn >= 0, rn, 0))
            If cpu >= 0 Then cpuMs = CInt(cpu)
            If f >= 0 Then filas = f
            Dim ctx = ConstruirContextoTelemetriaDetalle(snap, origen)
            ' Up to six enrichment phases are appended after ";f:" to the flag string built from
            ' the snapshot.
            Dim fases = PorcentajeEndLiberacionConsultas.ResumenFasesEnriquecimiento(6)
            If fases <> "" Then ctx &= ";f:" & fases
            ' The second truncation is needed because the phase summary can push a context that
            ' was already capped at 255 characters past that limit again.
            If ctx.Length > 255 Then ctx = ctx.Substring(0, 255)
            TelemetriaUi.Registrar(accion, CInt(msTotal), sqlMs, cpuMs, filas,
                                   _asunto, Nothing, ctx)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Encodes which filters are active as key=1/0 pairs joined by semicolons, for example
    ''' "ori=filtros;iso=1;circ=0;…;lim=500", and caps the result at 255 characters.
    ''' </summary>
    Private Function ConstruirContextoTelemetriaDetalle(snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap,
                                                        origen As String) As String
        Dim f = snap.FiltroMarcaje
        Dim ori = origen
        ' With no explicit origin, _sinLimiteGrids takes precedence over _cargaDetalleExplicita,
        ' and "filtros" is the fallback.
        If String.IsNullOrWhiteSpace(ori) Then
            ori = If(_sinLimiteGrids, "cargar_todo",
                     If(_cargaDetalleExplicita, "explicito", "filtros"))
        End If
        ' Each flag reads only whether a filter is set, never its value, and a Nothing filter
        ' yields "0" for every field.
        Dim partes As New List(Of String) From {
            "ori=" & ori,
            "iso=" & If(f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodIsometrico), "1", "0"),
            "circ=" & If(f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodCircuito), "1", "0"),
            "batch=" & If(f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.BatchNo), "1", "0"),
            "end=" & If(f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodEnd), "1", "0"),
            "u=" & If(f IsNot Nothing AndAlso f.IdContratoUnidad > 0, "1", "0"),
            "tec=" & If(f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.NombreTecnico), "1", "0"),
            "prod=" & If(f IsNot Nothing AndAlso f.SoloConProduccion, "1", "0"),
            "fprod=" & If(f IsNot Nothing AndAlso f.FiltrarFechaProduccion, "1", "0"),
            "rem=" & If(f IsNot Nothing AndAlso f.IdEndRemesaFiltro > 0, "1", "0"),
            "inf=" & If(f IsNot Nothing AndAlso f.IdEndInformeFiltro > 0, "1", "0"),
            "sinLim=" & If((f IsNot Nothing AndAlso f.SinLimiteFilas) OrElse _sinLimiteGrids, "1", "0"),
            "lim=" & LimiteFilasActivo().ToString(CultureInfo.InvariantCulture)
        }
        Dim ctx = String.Join(";", partes)
        If ctx.Length > 255 Then ctx = ctx.Substring(0, 255)
        Return ctx
    End Function

#End Region

#Region "Alcance desde ámbito"

    ''' <summary>
    ''' Fills the totals from one of two table shapes. The summary shape overwrites req, realiz and
    ''' pend. The pivot shape adds to the incoming values, so callers should pass zeros unless they
    ''' want the sums combined.
    ''' </summary>
    Private Shared Sub AgregarTotalesDesdeAmbito(dtAmbito As DataTable, ByRef totalUniones As Integer,
                                                 ByRef req As Integer, ByRef realiz As Integer, ByRef pend As Integer)
        ' The summary path expects end_realizados and end_pendientes to exist whenever
        ' end_requeridos does.
        If dtAmbito.Columns.Contains("end_requeridos") Then
            req = dtAmbito.AsEnumerable().Sum(Function(row) Entero(row, "end_requeridos"))
            realiz = dtAmbito.AsEnumerable().Sum(Function(row) Entero(row, "end_realizados"))
            pend = dtAmbito.AsEnumerable().Sum(Function(row) Entero(row, "end_pendientes"))
            If dtAmbito.Columns.Contains("total_uniones") Then
                totalUniones = dtAmbito.AsEnumerable().Sum(Function(row) Entero(row, "total_uniones"))
            End If
            Return
        End If

        ' Pivot: columnas *_req / *_ok / *_pte por END
        For Each col As DataColumn In dtAmbito.Columns
            Dim nombre = col.ColumnName
            ' Suffixes are matched case-sensitively. Any column without _req, _ok or _pte,
            ' including total_uniones, is ignored in this loop.
            If nombre.EndsWith("_req", StringComparison.Ordinal) Then
                req += dtAmbito.AsEnumerable().Sum(Function(row) Entero(row, nombre))
            ElseIf nombre.EndsWith("_ok", StringComparison.Ordinal) Then
                realiz += dtAmbito.AsEnumerable().Sum(Function(row) Entero(row, nombre))
            ElseIf nombre.EndsWith("_pte", StringComparison.Ordinal) Then
                pend += dtAmbito.AsEnumerable().Sum(Function(row) Entero(row, nombre))
            End If
        Next
        ' total_uniones is summed only if the incoming value is still zero.
        If totalUniones = 0 AndAlso dtAmbito.Columns.Contains("total_uniones") Then
            totalUniones = dtAmbito.AsEnumerable().Sum(Function(row) Entero(row, "total_uniones"))
        End If
        ' When no _pte column contributed anything, pending is derived from the other totals: req
        ' 10 and realiz 7 give 3, and realiz 12 gives 0 because of Math.Max.
        If pend = 0 AndAlso req > 0 Then
            pend = Math.Max(req - realiz, 0)
        End If
    End Sub

    ''' <summary>
    ''' Chooses a counting source in order: distinct id_end values, then distinct non-empty cod_end
    ''' ignoring case, then one END per _req pivot column. A Nothing or empty table counts as 0.
    ''' </summary>
    Private Shared Function ContarTiposEndAmbito(dtAmbito As DataTable) As Integer
        If dtAmbito Is Nothing OrElse dtAmbito.Rows.Count = 0 Then Return 0
        If dtAmbito.Columns.Contains("id_end") Then
            Return dtAmbito.AsEnumerable().
                Select(Function(r) Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture)).
                Distinct().Count()
        End If
        If dtAmbito.Columns.Contains("cod_end") Then
            Return dtAmbito.AsEnumerable().
                Select(Function(r) Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()).
                Where(Function(s) s <> "").
                Distinct(StringComparer.OrdinalIgnoreCase).Count()
        End If
        Return dtAmbito.Columns.Cast(Of DataColumn)().
            Where(Function(c) c.ColumnName.EndsWith("_req", StringComparison.Ordinal)).Count()
    End Function

    ''' <summary>
    ''' Collects END codes from the first source that yields any: the classification table, then the
    ''' prefix map values, then cod_end or the _req column prefixes of the scope table. It then
    ''' formats them as "count — codes".
    ''' </summary>
    Private Function TextoTiposEndAmbito(nEnds As Integer, dtClasif As DataTable, dtAmbito As DataTable) As String
        Dim codigos As New List(Of String)()
        If dtClasif IsNot Nothing Then
            codigos.AddRange(
                dtClasif.AsEnumerable().
                    Select(Function(r) Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()).
                    Where(Function(s) s <> ""))
        End If
        If codigos.Count = 0 AndAlso _mapPrefEndAmbito.Count > 0 Then
            codigos.AddRange(_mapPrefEndAmbito.Values)
        ElseIf codigos.Count = 0 AndAlso dtAmbito IsNot Nothing Then
            If dtAmbito.Columns.Contains("cod_end") Then
                codigos.AddRange(
                    dtAmbito.AsEnumerable().
                        Select(Function(r) Convert.ToString(r("cod_end"), CultureInfo.InvariantCulture).Trim()).
                        Where(Function(s) s <> ""))
            Else
                For Each col As DataColumn In dtAmbito.Columns
                    If col.ColumnName.EndsWith("_req", StringComparison.Ordinal) Then
                        ' Removing the four characters of "_req" turns a column named "RX_req"
                        ' into the prefix "RX".
                        Dim pref = col.ColumnName.Substring(0, col.ColumnName.Length - 4)
                        Dim codEnd As String = Nothing
                        If _mapPrefEndAmbito.TryGetValue(pref, codEnd) Then
                            codigos.Add(codEnd)
                        Else
                            codigos.Add(pref)
                        End If
                    End If
                Next
            End If
        End If

        ' Duplicates are removed ignoring case, and the first spelling is kept. With nEnds 0 and
        ' codes UT, rt, RT, this becomes "2 — rt, UT".
        Dim ordenados = codigos.Distinct(StringComparer.OrdinalIgnoreCase).OrderBy(Function(s) s).ToList()
        If nEnds <= 0 Then nEnds = ordenados.Count
        ' The text is "0" only when neither the caller's count nor any code is available.
        If nEnds <= 0 Then Return "0"
        If ordenados.Count = 0 Then Return nEnds.ToString(CultureInfo.InvariantCulture)

        Return nEnds.ToString(CultureInfo.InvariantCulture) & " — " &
               String.Join(", ", ordenados)
    End Function

    ''' <summary>
    ''' Keeps the asunto's END codes whose sanitised column prefix has a matching _req column, in
    ''' the order the codes are loaded. A Nothing table or one with no columns returns an empty list
    ''' without querying.
    ''' </summary>
    Private Function ExtraerCodEndsDesdePivotAmbito(dt As DataTable) As List(Of String)
        Dim codigos As New List(Of String)()
        If dt Is Nothing OrElse dt.Columns.Count = 0 Then Return codigos
        For Each codEnd As String In PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(_asunto)
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            If dt.Columns.Contains(pref & "_req") Then
                codigos.Add(codEnd)
            End If
        Next
        Return codigos
    End Function

#End Region

#Region "Filtros"

    Private Sub OnLimpiarFiltroAmbito(sender As Object, e As EventArgs)
        ' While _cargando is set, programmatic resets do not clear filters or trigger a reload.
        If Not _cargando Then
            LimpiarBusquedaIsometrico()
            LimpiarBusquedaCircuito()
            LimpiarFechaProduccion()
            _filtroEndDetalle = ""
            _cargaDetalleExplicita = False
            AplicarFiltrosInmediato()
        End If
    End Sub

    Private Sub OnBuscarCircuitoKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            ' Suppressing the key press keeps Enter from reaching the text box, so the search runs
            ' as if the button had been pressed.
            e.SuppressKeyPress = True
            OnBuscarCircuito(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub OnBuscarIsoKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            OnBuscarIso(sender, EventArgs.Empty)
        End If
    End Sub

    Private Sub OnBatchChanged(sender As Object, e As EventArgs)
        ' _suprimirEventoBatch lets code change the combo without running this reload sequence.
        If Not _suprimirEventoBatch Then
            If BatchSeleccionado() <> "" Then
                AplicarFiltroBatchSeleccionado()
                LimpiarFiltrosTextBoxDetalle(True)
            Else
                LimpiarFiltrosTextBoxDetalle(True)
                ' Clearing the batch either restores the detail filters that were suspended
                ' (exclusive filter type 1) or just clears the isometric search.
                If _tipoFiltroExclusivo = 1 Then
                    RestaurarFiltrosDetalleSuspendidos()
                Else
                    LimpiarBusquedaIsometrico()
                End If
                _filtroEndDetalle = ""
                _cargaDetalleExplicita = False
            End If
            ' The spool cache is invalidated before the reload, so AplicarFiltrosInmediato does
            ' not reuse data from the previous batch.
            InvalidarCacheSpoolPorCambioDeFiltro()
            ActualizarLabelEndSeleccionado()
            AplicarFiltrosInmediato()
            NotificarCambioContextoNotas()
        End If
    End Sub

    Private Sub SeleccionarBatchEnCombo(batchNo As String, codEnd As String)
        If String.IsNullOrWhiteSpace(batchNo) OrElse String.IsNullOrWhiteSpace(codEnd) OrElse selBatch Is Nothing Then Return
        ' Keys have the form "batch · END", and a key that is not found triggers one combo reload
        ' before the method gives up silently.
        Dim clave = batchNo.Trim() & " · " & codEnd.Trim()
        Dim idBatch As Integer
        If Not _idBatchPorClave.TryGetValue(clave, idBatch) Then
            CargarComboBatch()
            If Not _idBatchPorClave.TryGetValue(clave, idBatch) Then Return
        End If
        ' Selecting the id that is already selected would raise no change event, so the handler is
        ' called directly to reapply the filters.
        If selBatch.Seleccion IsNot Nothing AndAlso selBatch.Seleccion.Id = idBatch Then
            OnBatchChanged(selBatch, EventArgs.Empty)
            Return
        End If
        selBatch.SeleccionarPorId(idBatch)
    End Sub

    Private Function CapturarEstadoRecarga() As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap
        ' Reads controls, so a call from a worker thread is marshalled to the UI thread and
        ' returns that result.
        If InvokeRequired Then
            Return CType(Invoke(New Func(Of PorcentajeEndMarcajeRefresh.EstadoRecargaSnap)(AddressOf CapturarEstadoRecarga)),
                         PorcentajeEndMarcajeRefresh.EstadoRecargaSnap)
        End If

        Dim batch = BatchSeleccionado()
        Dim batchEnd = BatchEndSeleccionado()
        Dim iso = txtBuscarIso.Text.Trim()
        Dim circuito = If(txtBuscarCircuito IsNot Nothing, txtBuscarCircuito.Text.Trim(), "")
        ' A non-empty detail filter overrides the text typed in the search box.
        Dim isoFiltro = If(String.IsNullOrWhiteSpace(_filtroIsoDetalle), iso, _filtroIsoDetalle)
        Dim circuitoFiltro = If(String.IsNullOrWhiteSpace(_filtroCircuitoDetalle), circuito, _filtroCircuitoDetalle)
        Dim codEnd = _filtroEndDetalle
        ' The batch's own END code is used only when a batch is chosen and no explicit detail END
        ' is set.
        If Not String.IsNullOrWhiteSpace(batch) AndAlso String.IsNullOrWhiteSpace(codEnd) AndAlso Not String.IsNullOrWhiteSpace(batchEnd) Then
            codEnd = batchEnd
        End If
        Dim filtro = ConstruirFiltroMarcajeDesdeUi(isoFiltro, codEnd, batch, circuitoFiltro)
        Dim idArea = IdAreaSeleccionada()
        ' A selected batch overrides the area filter by forcing the area id to 0.
        If Not String.IsNullOrWhiteSpace(batch) Then
            idArea = 0
        End If
        Return New PorcentajeEndMarcajeRefresh.EstadoRecargaSnap With {
            .Batch = batch,
            .BatchEnd = batchEnd,
            .Iso = iso,
            .IsoFiltro = isoFiltro,
            .CodEndDet = codEnd,
            .CodIsoDet = isoFiltro,
            .IdArea = idArea,
            .FiltroMarcaje = filtro,
            .SoloSugeridas = chkSoloSugeridas.Checked,
            .SoloBatchPend = chkSoloBatchPend.Checked,
            .FiltroExtrasDetalle = CapturarFiltrosExtrasDetalle()
        }
    End Function

    ''' <summary>
    ''' Both helpers parse the combo text again on each call: Item1 is the batch number and Item2 is
    ''' its END code.
    ''' </summary>
    Private Function BatchSeleccionado() As String
        Return PartesBatchCombo().Item1
    End Function

    Private Function BatchEndSeleccionado() As String
        Return PartesBatchCombo().Item2
    End Function

#End Region

#Region "Helpers de celda"

    ''' <summary>
    ''' Shows up to two decimals, so 12.500 becomes "12.5%" and 33.333 becomes "33.33%". Nothing or
    ''' DBNull gives a dash, and non-numeric text is returned as-is with "%" appended.
    ''' </summary>
    Private Shared Function FormatearPorcentaje(valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then Return "—"
        Dim d As Decimal
        If Decimal.TryParse(Convert.ToString(valor, CultureInfo.InvariantCulture),
                            NumberStyles.Number,
                            CultureInfo.InvariantCulture,
                            d) Then
            Return d.ToString("0.##", CultureInfo.InvariantCulture) & "%"
        End If
        Return Convert.ToString(valor, CultureInfo.InvariantCulture) & "%"
    End Function

    ''' <summary>
    ''' Returns 0 for a Nothing row, a null cell, or text that is not a plain integer. For example,
    ''' 3.5 becomes "3.5", which fails the Integer parse and leaves v at 0.
    ''' </summary>
    Private Shared Function Entero(row As DataRow, col As String) As Integer
        If row Is Nothing OrElse row.IsNull(col) Then Return 0
        Dim v As Integer
        Integer.TryParse(Convert.ToString(row(col), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>
    ''' Null cells show as a dash, and other values use invariant-culture formatting.
    ''' </summary>
    Private Shared Function Celda(row As DataRow, col As String) As String
        If row Is Nothing OrElse row.IsNull(col) Then Return "—"
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
