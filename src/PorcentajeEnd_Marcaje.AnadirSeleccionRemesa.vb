' Handles the add-to-remesa action for the rows selected in the detail grid. Each selected union
' is sorted into one of three work lists, or into an omitted list with a reason: directly
' actionable unions, covered group (G) unions that will take over as carrier, and covered unions
' needing an additional test. The handler then checks that the END types are compatible, picks a
' target remesa and an inspector, and asks for confirmation. The write phase runs carrier changes
' and additional-test markings first and appends each success to the actionable list. It then
' submits that list in one batch call and refreshes the grid, with
' IniciarCargaAccionDetalleMarcaje and LiberarCargaAccionDetalleMarcaje bracketing only this
' phase.
Imports Microsoft.VisualBasic.FileIO

Imports System.Data.Common
Imports MySqlConnector


Imports System.Globalization
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Deployment.Internal
Imports DataGridViewAutoFilter
Imports Renci.SshNet
Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    ''' <summary>
    ''' Async Sub event handler. Every validation step and dialog runs before the Try block, so only
    ''' the database writes are covered by the catch and by the Finally that releases the loading
    ''' state.
    ''' </summary>
    Private Async Sub OnAnadirSeleccionRemesa(sender As Object, e As EventArgs)
        If _cargando Then Exit Sub
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones en el grid (Ctrl o Shift).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Rows are ordered by grid index so that processing follows on-screen order whatever order
        ' the user selected them in. filas(0) is later used to prompt for a remesa.
        Dim filas = dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index).ToList()

        Dim prefSel As String = PrefEndDesdeCodEndSeleccionado()
        Dim idEndSel As Integer = IdEndPct100Seleccionado()
        ' In the pivot layout, the END comes from the combo, either as a column prefix or as an
        ' id. Without one of them, there is no column to read the per-END id and state from.
        If EsDetallePivotGrid() AndAlso String.IsNullOrWhiteSpace(prefSel) AndAlso idEndSel <= 0 Then
            MessageBox.Show("Seleccione un END en el combo para añadir a remesa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Unions whose state allows adding directly. The estado kept here is passed to the batch
        ' call, which decides whether to mark the union first.
        Dim accionables As New List(Of (idUnion As Integer, idEnd As Integer, estado As String, codIso As String, codEnd As String))
        ' Covered (G) unions whose carrier has no additional-test requirement. Adding them makes
        ' the union the new carrier of the group.
        Dim candidatosCubiertos As New List(Of (idUnion As Integer, idEnd As Integer, codIso As String, codEnd As String, portadoraCod As String))()
        ' Covered unions whose carrier already has its own test. They get an extra marking plus
        ' the optional note typed in the confirmation dialog.
        Dim cubiertosEnsayoAdicional As New List(Of (idUnion As Integer, idEnd As Integer, codIso As String, codEnd As String, codPortadora As String, nota As String))()
        Dim omitidas = 0
        Dim detalleOmitidas As New List(Of String)

        For Each row In filas
            Dim idUnion As Integer = EnteroCelda(row, "id_union")
            Dim idEndUnion As Integer = EnteroCelda(row, "id_end")
            Dim estado As String = ""
            Dim codEnd As String = ""
            Dim prefEnd As String = ""
            Dim codIso As String = Convert.ToString(row.Cells("cod_isometrico").Value, CultureInfo.InvariantCulture)
            Dim codUnDet As String = CodUnionFilaDetalle(row)

            ' In pivot mode, each END has its own column set. For a prefix P, the handler reads
            ' P_id_end and P_estado_cod, replacing the row's id_end read above.
            If EsDetallePivotGrid() AndAlso Not String.IsNullOrWhiteSpace(prefSel) Then
                prefEnd = prefSel
                idEndUnion = EnteroCelda(row, prefSel & "_id_end")
                estado = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells(prefSel & "_estado_cod").Value, CultureInfo.InvariantCulture))
                codEnd = CodEndDesdePref(prefSel)
            ElseIf EsDetallePivotGrid() AndAlso idEndSel > 0 Then
                prefEnd = PrefEndDesdeCodEndSeleccionado()
                idEndUnion = EnteroCelda(row, prefEnd & "_id_end")
                estado = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells(prefEnd & "_estado_cod").Value, CultureInfo.InvariantCulture))
                codEnd = CodEndDesdePref(prefEnd)
            Else
                ' In the non-pivot layout, prefEnd stays empty and the row's own id_end,
                ' estado_end and cod_end columns describe the single END.
                estado = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells("estado_end").Value, CultureInfo.InvariantCulture))
                codEnd = Convert.ToString(row.Cells("cod_end").Value, CultureInfo.InvariantCulture)
            End If

            ' A missing union id or END id cannot be written. The row is counted as omitted and
            ' its reason is kept for the summary.
            If idUnion <= 0 OrElse idEndUnion <= 0 Then
                omitidas += 1
                detalleOmitidas.Add($"{codUnDet}: sin id_end del combo («{If(codEnd, "").Trim()}»)")
                Continue For
            End If
            ' Rows whose effective technique rules them out are skipped. When the grid has the
            ' end_ut_rx_efectivo column, its value is added to the reason.
            If Not UtRxAplicaOEsMuestreoCubierto(row, prefEnd, codEnd) Then
                omitidas += 1
                Dim utEf As String = ""
                If dgvDetalle.Columns.Contains("end_ut_rx_efectivo") Then
                    utEf = Convert.ToString(row.Cells("end_ut_rx_efectivo").Value, CultureInfo.InvariantCulture).Trim()
                End If
                detalleOmitidas.Add($"{codUnDet}: técnica Rx/PAUT (END {If(codEnd, "").Trim()}{If(utEf = "", "", $", efectiva={utEf}")})")
                Continue For
            End If
            ' Covered rows never reach the state switch below. They need a readable carrier code,
            ' which is resolved to a union id within _asunto.
            If EsFilaMuestreoCubierta(row, prefEnd) Then
                Dim portCod As String = CodUnionPortadorMuestreoFila(row, prefEnd)
                If portCod = "" Then
                    omitidas += 1
                    detalleOmitidas.Add($"{codUnDet}: cubierta (G) sin portadora legible")
                    Continue For
                End If
                Dim portHead As Integer = PorcentajeEndMarcajeAcciones.ConsultarIdUnionPorCodAsunto(_funciones, _asunto, portCod)
                ' If the carrier id cannot be resolved (0 or less), or the carrier needs no
                ' additional test, the row falls through to candidatosCubiertos.
                If portHead > 0 AndAlso PorcentajeEndMarcajeAcciones.PortadorRequiereEnsayoAdicional(_funciones, portHead, idEndUnion, codEnd) Then
                    ' Flujo ensayo adicional: la portadora conserva su ensayo; se registra
                    ' un marcado adicional sin desmarcarla. Si ya está en remesa/liberado
                    ' se pide confirmación explícita y nota operativa.
                    Dim stPort = PorcentajeEndMarcajeAcciones.ResolverEstadoPortadorMuestreo(_funciones, portHead, idEndUnion, codEnd)
                    ' A separate confirmation is shown for each row. Cancelling one row only omits
                    ' that row.
                    Dim adiConf = ConfirmarEnsayoAdicionalGrupo(codIso, codUnDet, codEnd, portCod, stPort.estadoCod, stPort.estadoTexto)
                    If adiConf.Ok Then
                        cubiertosEnsayoAdicional.Add((idUnion, idEndUnion, codIso, codEnd, portCod, adiConf.nota))
                    Else
                        omitidas += 1
                        detalleOmitidas.Add($"{codUnDet}: ensayo adicional cancelado")
                    End If
                    Continue For
                End If
                candidatosCubiertos.Add((idUnion, idEndUnion, codIso, codEnd, portCod))
                Continue For
            End If

            ' Six states are accepted. A union already in "remesa" is pointed to Cambiar remesa,
            ' and any other state is omitted with its name in the reason.
            Select Case estado
                Case "sin_marcar", "marcado", "ok_sin_informe", "n_a_sin_informe", "informe_rechazado", "rechazado"
                    accionables.Add((idUnion, idEndUnion, estado, codIso, codEnd))
                Case "remesa"
                    omitidas += 1
                    detalleOmitidas.Add($"{codUnDet}: ya en remesa (use Cambiar remesa)")
                Case Else
                    omitidas += 1
                    detalleOmitidas.Add($"{codUnDet}: estado «{estado}» no admite Añadir")
            End Select
        Next

        ' With all three lists empty, nothing is written. The message lists at most 12 reasons, so
        ' 15 omitted rows show 12 lines plus "… +3 más".
        If accionables.Count = 0 AndAlso candidatosCubiertos.Count = 0 AndAlso cubiertosEnsayoAdicional.Count = 0 Then
            Dim msgNada = "Ninguna unión seleccionada puede añadirse a remesa." & vbCrLf & vbCrLf &
                          "Válidas: sin marcar, marcadas, OK/N/A sin informe (sin remesa activa), informe rechazado (reensayo RF), " &
                          "cubiertas (G) con portadora solo marcada (cambio portadora) o cubiertas con portadora en remesa/liberado (ensayo adicional)." & vbCrLf &
                          "Si la unión ya está en remesa (p. ej. N/A registrado en remesa anterior), use «Cambiar remesa»."
            If omitidas > 0 Then
                msgNada &= vbCrLf & omitidas.ToString(CultureInfo.InvariantCulture) &
                           " omitida(s): revise END del combo, técnica Rx/PAUT, informe/liberado o use Cambiar remesa."
                If detalleOmitidas.Count > 0 Then
                    msgNada &= vbCrLf & vbCrLf & "Detalle:" & vbCrLf & String.Join(vbCrLf, detalleOmitidas.Take(12))
                    If detalleOmitidas.Count > 12 Then
                        msgNada &= vbCrLf & "… +" & (detalleOmitidas.Count - 12).ToString(CultureInfo.InvariantCulture) & " más"
                    End If
                End If
            End If
            MessageBox.Show(msgNada, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        ' Recopilar los END de las uniones accionables
        Dim endsDeLaRemesa As List(Of Integer) = accionables.Select(Function(a) a.idEnd).Distinct().ToList()
        ' Only the ENDs of the actionable list are checked. Mixing is allowed only if every END is
        ' in the same-abbreviation group of the first one.
        If endsDeLaRemesa.Count > 1 Then
            ' Dentro de una remesa solo caben varios tipos de END si son equivalentes
            ' entre laboratorios (misma abreviatura).
            Dim versDeRemesa As List(Of Integer) = PorcentajeEndMarcajeAcciones.IdsEndMismaAbreviatura(_funciones, endsDeLaRemesa(0))
            If Not endsDeLaRemesa.All(Function(v) versDeRemesa.Contains(v)) Then
                MessageBox.Show("Hay varios tipos de END en la selección. Cada remesa debe contener un solo tipo de END," & vbCrLf &
                                "salvo los que comparten abreviatura de laboratorio, que sí van juntos.",
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If
        ' The END used to find a remesa is the first actionable END, or else the first covered
        ' candidate's, or else the first additional-test union's. If all three lists were empty,
        ' the handler would already have exited.
        Dim idEnd As Integer = If(endsDeLaRemesa.Count > 0, endsDeLaRemesa(0), If(candidatosCubiertos.Count > 0, candidatosCubiertos(0).idEnd, If(cubiertosEnsayoAdicional.Count > 0, cubiertosEnsayoAdicional(0).idEnd, 0)))
        ' A compatible remesa from the search filter is preferred. Otherwise the user is prompted
        ' using the first selected row, and a result of 0 or less means the user cancelled.
        Dim idRemesa As Integer = IdRemesaCompatibleDelBuscador(idEnd)
        If idRemesa <= 0 Then
            idRemesa = ElegirRemesaParaMarcaje(dgvDetalle.Rows(filas(0).Index))
            If idRemesa <= 0 Then Exit Sub
        End If
        ' Si la selección mezcla varios END (equivalentes entre laboratorios del mismo tipo),
        ' la remesa elegida debe admitirlos a todos.
        If endsDeLaRemesa.Count > 1 Then
            ' The chosen remesa must admit every END in the selection, given the current FS
            ' location filter. The first END it rejects is named in the warning.
            Dim idEndNo As Integer = EndNoAdmitidoEnRemesa(idRemesa, endsDeLaRemesa, ResolverUbicacionFsFiltro())
            If idEndNo > 0 Then
                MessageBox.Show("La remesa elegida no admite " & PrefEndDesdeIdEnd(idEndNo) & "." & vbCrLf &
                                "Solo conviven en una remesa los END con la misma abreviatura de laboratorio.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If

        ' Counts are taken before the covered unions are appended. With 5 actionable unions, 2 of
        ' them sin_marcar, the message reads "2 se marcarán" and "3 ya marcada(s)".
        Dim nSinMarcar As Integer = accionables.Where(Function(a) a.estado = "sin_marcar").Count
        Dim nYaMarcada As Integer = accionables.Count - nSinMarcar
        Dim confirmMsg As String = "Añadir " & accionables.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) a la remesa seleccionada."
        If nSinMarcar > 0 Then
            confirmMsg &= vbCrLf & nSinMarcar.ToString(CultureInfo.InvariantCulture) & " se marcarán y enviarán a remesa."
        End If
        If nYaMarcada > 0 Then confirmMsg &= vbCrLf & nYaMarcada.ToString(CultureInfo.InvariantCulture) & " ya marcada(s), solo se añadirán a remesa."
        If candidatosCubiertos.Count > 0 Then confirmMsg &= vbCrLf & candidatosCubiertos.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) del grupo (G) pasarán a ser portadora del ensayo (se desmarcará la actual)."
        If cubiertosEnsayoAdicional.Count > 0 Then confirmMsg &= vbCrLf & cubiertosEnsayoAdicional.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) con ensayo adicional (la portadora no se modifica)."
        If omitidas > 0 Then confirmMsg &= vbCrLf & omitidas.ToString(CultureInfo.InvariantCulture) & " omitida(s) (ya en remesa o liberadas)."

        If MessageBox.Show(confirmMsg, "Añadir a remesa", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' A cancelled inspector choice exits silently. A returned message is treated as a blocking
        ' error.
        Dim resolInsp As (idInspector As Integer, mensaje As String, cancelado As Boolean) =
            PorcentajeEndRemesaInspectores.ResolverInspectorParaAsignacion(Me, idRemesa, "Inspector al añadir a remesa")
        If resolInsp.cancelado Then Exit Sub
        If Not String.IsNullOrWhiteSpace(resolInsp.mensaje) Then
            MessageBox.Show(resolInsp.mensaje, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim idInspector As Integer = resolInsp.idInspector

        ' Exit Sub inside this Try still runs the Finally, so the loading state is always
        ' released.
        IniciarCargaAccionDetalleMarcaje()
        Try
            Dim idUnionesInsertadas As New List(Of Integer)()

            ' Each carrier change runs separately. A failure adds to omitidas, shows its message,
            ' and leaves that union out of the batch.
            If candidatosCubiertos.Count > 0 Then
                For Each c In candidatosCubiertos
                    Dim cambio = Await PorcentajeEndMarcajeAcciones.CambiarPortadorMuestreoBatchAsync(
                        _funciones, _auth_id, _asunto, c.idUnion, c.idEnd, c.portadoraCod, 0)
                    If Not cambio.ok Then
                        omitidas += 1
                        If Not String.IsNullOrWhiteSpace(cambio.mens) Then
                            MessageBox.Show(cambio.mens, "Cambiar portadora del grupo", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                        Continue For
                    End If
                    ' The union is added as "marcado" because the carrier change has already
                    ' handled it, so the batch only needs to place it in the remesa.
                    accionables.Add((c.idUnion, c.idEnd, "marcado", c.codIso, c.codEnd))
                    idUnionesInsertadas.Add(c.idUnion)
                    ' The new carrier union is also recorded so that the refresh redraws both
                    ' rows.
                    If cambio.idUnionPortadorDestino > 0 Then idUnionesInsertadas.Add(cambio.idUnionPortadorDestino)
                Next
            End If

            If cubiertosEnsayoAdicional.Count > 0 Then
                For Each ca In cubiertosEnsayoAdicional
                    ' A non-empty return means the marking failed. Such unions are counted as
                    ' omitted and not sent to the batch.
                    Dim msg As String = Await PorcentajeEndMarcajeAcciones.AsegurarMarcadoUnionEndParaRemesaAsync(
                        _funciones, _auth_id, ca.idUnion, ca.idEnd)
                    If Not String.IsNullOrWhiteSpace(msg) Then
                        omitidas += 1
                        MessageBox.Show(msg, "Ensayo adicional", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Continue For
                    End If
                    If Not String.IsNullOrWhiteSpace(ca.nota) Then
                        ' The note is saved only after a successful marking. A failure to save it
                        ' only warns, and the union is still added.
                        Dim notaMsg As String = Await GuardarNotaEnsayoAdicionalUnionEndAsync(ca.idUnion, ca.idEnd, ca.nota)
                        If Not String.IsNullOrWhiteSpace(notaMsg) Then
                            MessageBox.Show(notaMsg, "Nota operativa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    End If
                    accionables.Add((ca.idUnion, ca.idEnd, "marcado", ca.codIso, ca.codEnd))
                    idUnionesInsertadas.Add(ca.idUnion)
                Next
            End If

            ' This can happen when every covered union failed and there were no directly
            ' actionable unions.
            If accionables.Count = 0 Then
                MessageBox.Show("No quedó ninguna unión válida para añadir a remesa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Exit Sub
            End If

            ' One batch call adds every union to idRemesa with the chosen inspector. It returns
            ' the processed and omitted counts and the last error.
            Dim tup = Await PorcentajeEndMarcajeAcciones.AnadirUnionesSeleccionRemesaAsync(
                _funciones, _auth_id, accionables.Select(Function(a) (a.idUnion, a.idEnd, a.estado)), idRemesa, idInspector)
            ' Covered unions end up in the list twice. Distinct in the refresh call removes the
            ' duplicates.
            idUnionesInsertadas.AddRange(accionables.Select(Function(a) a.idUnion))
            _telAccionActual = "marcaje_end.remesa_anadir"
            ' The second argument is True whenever carrier changes were attempted, even if all of
            ' them failed.
            Await RefrescarTrasAccionMarcajeAsync(idUnionesInsertadas.Distinct().ToList(), candidatosCubiertos.Count > 0)
            ' The remesa combo is refreshed only when the batch actually processed something.
            If tup.procesadas > 0 Then
                RefrescarComboRemesaMarcaje(idRemesa)
            End If
            Dim resumen = $"{tup.procesadas.ToString(CultureInfo.InvariantCulture)} procesada(s)"
            ' Local and batch omissions are summed, so 2 local and 1 batch omission show "3
            ' omitida(s)".
            If tup.omitidas > 0 OrElse omitidas > 0 Then resumen &= $", {(tup.omitidas + omitidas).ToString(CultureInfo.InvariantCulture)} omitida(s)"
            If Not String.IsNullOrWhiteSpace(tup.ultimoError) Then resumen &= vbCrLf & "Último error: " & tup.ultimoError
            ' The icon becomes a warning whenever the batch reported an error.
            MessageBox.Show(resumen, Me.Text, MessageBoxButtons.OK, If(String.IsNullOrWhiteSpace(tup.ultimoError), MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            ' Any exception in the write phase is shown as a warning. Changes already applied to
            ' the database are not undone here.
            MessageBox.Show("Error al añadir a remesa: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            LiberarCargaAccionDetalleMarcaje()
        End Try
    End Sub


End Class
