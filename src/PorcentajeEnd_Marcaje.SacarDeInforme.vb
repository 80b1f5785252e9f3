' Handles two detail-grid actions of the marcaje form: taking selected unions out of their END
' report, and running the context-menu action on one selected row. Both first check the _cargando
' flag and the grid selection. They then read ids either from pivot columns prefixed by the
' selected END or from flat columns, call the async operations in PorcentajeEndMarcajeAcciones,
' and reload the touched unions. Report removal is bracketed by IniciarCargaAccionDetalleMarcaje
' and LiberarCargaAccionDetalleMarcaje, while the menu action takes a token from
' IniciarTokenAccionMarcaje and rechecks it with OperacionAccionCancelada around its awaits.
Imports MySqlConnector
Imports JalnoVio.PorcentajeEndMarcajeAcciones
Imports JalnoVio.PorcentajeEndMarcajeRefresh

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    ''' <summary>
    ''' Builds (union, END) pairs from the selected rows, asks for confirmation and sends them to be
    ''' removed from their report. Rows whose UI state does not allow removal are counted as omitted
    ''' and reported in both the confirmation and the result message.
    ''' </summary>
    Private Async Sub OnSacarDeInformeSeleccion(sender As Object, e As EventArgs)
        If _cargando Then Return
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones con informe (grupo malva).", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Both the combo END id and its column prefix are required; in the pivot grid the prefix
        ' selects which END's columns are read for each row.
        Dim idEndPct100 = IdEndPct100Seleccionado()
        Dim prefDetalle = PrefEndDesdeCodEndSeleccionado()
        If idEndPct100 <= 0 OrElse String.IsNullOrWhiteSpace(prefDetalle) Then
            MessageBox.Show("Seleccione un END en el combo para sacar uniones de informe.", Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Sorting by Index puts the rows in grid order, because the order of SelectedRows follows
        ' how the user selected them.
        Dim seleccion = dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)() _
            .OrderBy(Function(r) r.Index) _
            .ToList()
        Dim items As New List(Of (IdUnion As Integer, IdEnd As Integer))()
        ' The case-insensitive set lists each report once in the confirmation, even when several
        ' unions share it or its text differs only in case.
        Dim informesUnicos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim hayLiberada = False
        Dim omitidas = 0

        For Each row In seleccion
            Dim idUnion = EnteroCelda(row, "id_union")
            Dim idEnd = EnteroCelda(row, "id_end")
            Dim estadoCod = ""
            Dim informeTxt = ""
            If EsDetallePivotGrid() Then
                ' In the pivot grid the END comes from that END's own column, and an empty or zero
                ' cell falls back to the combo END.
                idEnd = EnteroCelda(row, prefDetalle & "_id_end")
                If idEnd <= 0 Then idEnd = idEndPct100
                estadoCod = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells(prefDetalle & "_estado_cod").Value,
                                                                        Globalization.CultureInfo.InvariantCulture))
                If dgvDetalle.Columns.Contains(prefDetalle & "_informe") Then
                    informeTxt = Convert.ToString(row.Cells(prefDetalle & "_informe").Value,
                                                  Globalization.CultureInfo.InvariantCulture).Trim()
                End If
            Else
                ' The flat grid reads id_end from the row, with the same fallback to the combo
                ' END.
                If idEnd <= 0 Then idEnd = idEndPct100
                estadoCod = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells("estado_end").Value,
                                                                        Globalization.CultureInfo.InvariantCulture))
                If dgvDetalle.Columns.Contains("informe") Then
                    informeTxt = Convert.ToString(row.Cells("informe").Value,
                                                 Globalization.CultureInfo.InvariantCulture).Trim()
                End If
            End If

            ' Rows without a union or END id are dropped without adding to omitidas, so they never
            ' show up in the omitted count.
            If idUnion <= 0 OrElse idEnd <= 0 Then Continue For
            If Not EstadoUiPermiteSacarDeInforme(estadoCod, informeTxt) Then
                omitidas += 1
                Continue For
            End If

            ' A single released union is enough to add the warning paragraph and switch the dialog
            ' icon to a warning.
            If estadoCod = "liberado" Then hayLiberada = True
            items.Add((idUnion, idEnd))
            ' A report text of "0" is treated as no report: the union is still removed, but "0" is
            ' not listed among the reports.
            If informeTxt <> "" AndAlso Not String.Equals(informeTxt, "0", StringComparison.Ordinal) Then
                informesUnicos.Add(informeTxt)
            End If
        Next

        If items.Count = 0 Then
            MessageBox.Show("Ninguna unión seleccionada puede sacarse de informe." & vbCrLf & vbCrLf &
                            "Válidas: con informe (aceptado, rechazado o liberado) en el END del combo.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Only one END per call. For example, flat rows with id_end 5 and 7 abort the whole action
        ' before anything is sent.
        Dim distintosEnd = items.Select(Function(p) p.IdEnd).Distinct().ToList()
        If distintosEnd.Count > 1 Then
            MessageBox.Show("Hay varios tipos de END en la selección. Saque de informe un solo tipo de END cada vez.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' In the pivot grid the END label is derived from the prefix, otherwise from the combo; an
        ' empty label leaves out the "END:" line.
        Dim codEndTexto = If(EsDetallePivotGrid(),
                             CodEndDesdePref(prefDetalle),
                             CodEndPct100SeleccionadoTexto())
        Dim pregunta = "¿Sacar " & items.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " unión(es) del informe?"
        If codEndTexto <> "" Then pregunta &= vbCrLf & "END: " & codEndTexto
        If informesUnicos.Count > 0 Then
            Dim listaInf = informesUnicos.OrderBy(Function(x) x).ToList()
            pregunta &= vbCrLf & "Informe(s): " & String.Join(", ", listaInf)
        End If
        pregunta &= vbCrLf & vbCrLf &
                    "Se deshace el vínculo con el informe (liberado=0, cerrado=0, sin id_end_informe; " &
                    "sectores a resultado=0)." & vbCrLf &
                    "Si había remesa, vuelve a remesa; si había OK/N/A sin informe, vuelve a ese estado."
        If hayLiberada Then
            pregunta &= vbCrLf & vbCrLf & "Atención: hay uniones YA LIBERADAS. Esta acción puede alterar el control del asunto."
        End If
        If omitidas > 0 Then
            pregunta &= vbCrLf & omitidas.ToString(Globalization.CultureInfo.InvariantCulture) &
                        " omitida(s) (sin informe en el END seleccionado)."
        End If

        ' Any answer other than Yes returns before any change is made.
        If MessageBox.Show(pregunta, "Sacar de informe",
                           MessageBoxButtons.YesNo,
                           If(hayLiberada, MessageBoxIcon.Warning, MessageBoxIcon.Question)) <> DialogResult.Yes Then Return

        ' Paired with the call in Finally, so the loading state is released on success, failure or
        ' exception.
        IniciarCargaAccionDetalleMarcaje()
        Try
            ' The result tuple carries the removed count (Item1), the count omitted by the
            ' operation (Item2) and an optional message (Item3).
            Dim ret = Await PorcentajeEndMarcajeAcciones.SacarUnionesDeInformeMarcajeAsync(_funciones, _auth_id, items)
            If ret.Item1 > 0 Then
                ' The grid is refreshed only when something was removed, passing each union id
                ' once and tagging the action first.
                Dim idsRefresh = items.Select(Function(p) p.IdUnion).Distinct().ToList()
                _telAccionActual = "marcaje_end.informe_sacar"
                Await RefrescarTrasAccionMarcajeAsync(idsRefresh, False)
            End If
            Dim mensaje = ret.Item1.ToString(Globalization.CultureInfo.InvariantCulture) & " sacada(s) de informe"
            ' Locally and remotely omitted unions are summed; for example, 2 skipped here and 1
            ' rejected remotely give "3 omitida(s)".
            If ret.Item2 > 0 OrElse omitidas > 0 Then
                mensaje &= ", " & (ret.Item2 + omitidas).ToString(Globalization.CultureInfo.InvariantCulture) & " omitida(s)"
            End If
            If Not String.IsNullOrWhiteSpace(ret.Item3) Then mensaje &= vbCrLf & ret.Item3
            ' The information icon is shown only when at least one union was removed and no
            ' message came back; otherwise a warning icon is used.
            MessageBox.Show(mensaje, Me.Text, MessageBoxButtons.OK,
                            If(String.IsNullOrWhiteSpace(ret.Item3) AndAlso ret.Item1 > 0,
                               MessageBoxIcon.Information,
                               MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show("Error al sacar de informe: " & ex.Message, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            LiberarCargaAccionDetalleMarcaje()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the menu action for the first selected row. When set, the two flags take precedence
    ''' over accion: soloConfirmarEnsayo confirms the test without a report, and
    ''' soloAnadirFilaRemesa only adds the row to a remesa.
    ''' </summary>
    Private Async Function EjecutarMarcajeDetalleMenuAsync(accion As AccionMarcajeDetalle,
                                                            Optional soloAnadirFilaRemesa As Boolean = False,
                                                            Optional soloConfirmarEnsayo As Boolean = False) As Task
        If _cargando OrElse dgvDetalle.SelectedRows.Count = 0 Then Return

        Dim fila = dgvDetalle.SelectedRows(0)
        Dim ctx = ResolverContextoFilaMarcajeDetalle(fila)
        ' Nothing happens when no context can be resolved for the row.
        If Not ctx.HasValue Then Return

        ' The token identifies this run; OperacionAccionCancelada is checked after user choices
        ' and awaits so a stopped run shows no further dialogs and makes no calls.
        Dim idOp = IniciarTokenAccionMarcaje()
        Try
            If ctx.Value.EsPivot Then
                ' An unmarked pivot cell can be acted on only when UtRxAplicaOEsMuestreoCubierto
                ' accepts it; otherwise the user gets an explanation and nothing runs.
                If ctx.Value.Estado = "sin_marcar" AndAlso
                   Not UtRxAplicaOEsMuestreoCubierto(fila, ctx.Value.Pref, ctx.Value.CodEnd) Then
                    MessageBox.Show(MensajeEndUtRxNoAplica(ctx.Value.CodEnd, fila), Me.Text,
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                If OperacionAccionCancelada(idOp) Then Return

                ' The confirmation is sent as a one-item list together with the required END and
                ' the origin "MENU".
                If soloConfirmarEnsayo Then
                    Await EjecutarOkSinInformeAsync(
                        New List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme) From {
                            New PorcentajeEndMarcajeAcciones.MarcajeItemInforme() With {
                                .IdUnion = ctx.Value.IdUnion, .IdEnd = ctx.Value.IdEnd, .IdEndRequerido = ctx.Value.IdEndRequerido}},
                        ctx.Value.CodIso, ctx.Value.CodEnd, "MENU")
                    Return
                End If

                If soloAnadirFilaRemesa Then
                    ' Adding to a remesa needs a row in the "marcado" state, and a remesa id of
                    ' zero or less means none was chosen.
                    If ctx.Value.Estado <> "marcado" Then Return
                    Dim idRemesaPivot = ElegirRemesaParaMarcaje(fila)
                    If idRemesaPivot <= 0 Then Return
                    If OperacionAccionCancelada(idOp) Then Return
                    ' An empty returned message means success; a non-empty one is shown as a
                    ' warning, and in that case no reload happens.
                    Dim msgPivot = Await PorcentajeEndMarcajeAcciones.AnadirUnionEndRemesaAsync(_funciones, _auth_id, ctx.Value.IdUnion, ctx.Value.IdEnd, idRemesaPivot)
                    If OperacionAccionCancelada(idOp) Then Return
                    If Not String.IsNullOrWhiteSpace(msgPivot) Then
                        MessageBox.Show(msgPivot, "Remesa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        MessageBox.Show("Añadido a remesa: " & ctx.Value.CodIso & " / " & ctx.Value.CodEnd, Me.Text,
                                        MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Await RecargarDatosTrasAccionAsync(New List(Of Integer) From {ctx.Value.IdUnion},
                            DetallePolicy.ParcialConFallback,
                            False,
                            False)
                    End If
                    Return
                End If

                If accion = AccionMarcajeDetalle.MarcarSolo OrElse accion = AccionMarcajeDetalle.MarcarYRemesa Then
                    ' In the pivot grid, marking is allowed on an unmarked cell or a covered
                    ' sampling row; any other accion value does nothing here.
                    If ctx.Value.Estado <> "sin_marcar" AndAlso Not EsFilaMuestreoCubierta(fila, ctx.Value.Pref) Then Return
                    Await EjecutarAccionMarcajeDetalleAsync(accion, fila, ctx.Value.IdUnion, ctx.Value.IdEnd,
                                                            ctx.Value.CodIso, ctx.Value.CodEnd, ctx.Value.Pref,
                                                            False, idOp)
                End If
                Return
            End If

            ' Confirming a test is handled only in the pivot grid, so in the flat grid the request
            ' ends here.
            If soloConfirmarEnsayo Then Return

            If soloAnadirFilaRemesa Then
                If ctx.Value.Estado <> "marcado" Then Return
                Dim idRemesa = ElegirRemesaParaMarcaje(fila)
                If idRemesa <= 0 Then Return
                If OperacionAccionCancelada(idOp) Then Return
                Dim msgAdd = Await PorcentajeEndMarcajeAcciones.AnadirUnionEndRemesaAsync(_funciones, _auth_id, ctx.Value.IdUnion, ctx.Value.IdEnd, idRemesa)
                If OperacionAccionCancelada(idOp) Then Return
                If Not String.IsNullOrWhiteSpace(msgAdd) Then
                    MessageBox.Show(msgAdd, "Remesa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    MessageBox.Show("Añadido a remesa: " & ctx.Value.CodIso & " / " & ctx.Value.CodEnd, Me.Text,
                                    MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Await RecargarDatosTrasAccionAsync(New List(Of Integer) From {ctx.Value.IdUnion},
                        DetallePolicy.ParcialConFallback,
                        False,
                        False)
                End If
                Return
            End If

            ' In the flat grid only unmarked rows run the action, and they pass an empty prefix;
            ' rows in any other state are ignored.
            Select Case ctx.Value.Estado
            Case "sin_marcar"
                Await EjecutarAccionMarcajeDetalleAsync(accion, fila, ctx.Value.IdUnion, ctx.Value.IdEnd,
                                                        ctx.Value.CodIso, ctx.Value.CodEnd, "",
                                                        False, idOp)
            End Select
        Finally
            ' Because this runs in Finally, the stop button is updated on every return path,
            ' including early returns and exceptions.
            ActualizarBotonDetener()
        End Try
    End Function

End Class
