' Moves the selected detail-grid unions from their current report to the report chosen in the
' upper search box. Each selected row yields a (union id, END id) pair, kept only when its state
' and report cell pass EstadoUiPermiteCambiarInforme, otherwise counted as skipped. The action
' stops on mixed END ids, a missing destination or a declined confirmation. Confirmed pairs go to
' CambiarInformeUnionesAsync, and on any update the affected unions and the report combo are
' refreshed. The loading state is started before the call and released in Finally.
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    Private Async Sub OnCambiarInformeSeleccion(sender As Object, e As EventArgs)
        ' Returns silently while _cargando is set, so nothing is read or sent during that state.
        If _cargando Then
            Return
        End If

        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones vinculadas a un informe.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Sorting by grid Index makes processing follow the visual row order rather than the order
        ' in which rows were selected.
        Dim filasOrdenadas As List(Of DataGridViewRow) =
            dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index).ToList()

        Dim filasVinculadas As New List(Of (idUnion As Integer, idEnd As Integer))()
        Dim omitidas As Integer = 0

        Dim prefEndDesdeCodigoEnd As String = PrefEndDesdeCodEndSeleccionado()
        Dim idEnd100 As Integer = IdEndPct100Seleccionado()
        ' In the pivot layout each END has its own prefixed columns, so without a prefix from the
        ' code combo or a positive 100% END id there is no column to read.
        If EsDetallePivotGrid() AndAlso String.IsNullOrWhiteSpace(prefEndDesdeCodigoEnd) AndAlso idEnd100 <= 0 Then
            MessageBox.Show("Seleccione un END en el combo para cambiar de informe.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim hayLiberada As Boolean = False

        For Each row As DataGridViewRow In filasOrdenadas
            Dim idUnion As Integer = EnteroCelda(row, "id_union")
            Dim idEnd As Integer = EnteroCelda(row, "id_end")
            Dim estado As String = ""
            Dim informeCol As String = ""

            ' Pivot with a code prefix: for a prefix P the row is read from P_id_end, P_estado_cod
            ' and P_informe instead of the flat columns.
            If EsDetallePivotGrid() AndAlso Not String.IsNullOrWhiteSpace(prefEndDesdeCodigoEnd) Then
                idEnd = EnteroCelda(row, prefEndDesdeCodigoEnd & "_id_end")
                estado = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells(prefEndDesdeCodigoEnd & "_estado_cod").Value, CultureInfo.InvariantCulture))
                informeCol = Convert.ToString(row.Cells(prefEndDesdeCodigoEnd & "_informe").Value, CultureInfo.InvariantCulture).Trim()
            ElseIf EsDetallePivotGrid() AndAlso idEnd100 > 0 Then
                Dim prefPivot As String = PrefEndDesdeCodEndSeleccionado()
                idEnd = EnteroCelda(row, prefPivot & "_id_end")
                estado = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells(prefPivot & "_estado_cod").Value, CultureInfo.InvariantCulture))
                informeCol = Convert.ToString(row.Cells(prefPivot & "_informe").Value, CultureInfo.InvariantCulture).Trim()
            Else
                estado = NormalizarEstadoCodMarcaje(Convert.ToString(row.Cells("estado_end").Value, CultureInfo.InvariantCulture))
                If dgvDetalle.Columns.Contains("informe") Then
                    informeCol = Convert.ToString(row.Cells("informe").Value, CultureInfo.InvariantCulture).Trim()
                End If
            End If

            ' Rows with a zero or negative union or END id are dropped without being counted in
            ' omitidas.
            If idUnion > 0 AndAlso idEnd > 0 Then
                If Not PorcentajeEndMarcajeAcciones.EstadoUiPermiteCambiarInforme(estado, informeCol) Then
                    omitidas += 1
                Else
                    ' Released unions are still changed; the flag only adds the warning text and
                    ' switches the confirmation icon.
                    If estado = "liberado" Then
                        hayLiberada = True
                    End If

                    filasVinculadas.Add((idUnion, idEnd))
                End If
            End If
        Next

        If filasVinculadas.Count = 0 Then
            MessageBox.Show("Ninguna unión seleccionada puede cambiar de informe." & vbCrLf & vbCrLf &
                            "Válidas: con informe (aceptado, rechazado o liberado) en el END del combo." & vbCrLf &
                            "Si no tiene informe, use «Añadir selección a informe».",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' For example, pairs (10,3), (11,3) and (12,5) give 2 distinct END ids, so the action
        ' stops before any change.
        Dim tiposEndDistintos As Integer = filasVinculadas.Select(Function(p) p.idEnd).Distinct().ToList().Count
        If tiposEndDistintos > 1 Then
            MessageBox.Show("Hay varios tipos de END en la selección. Cambie el informe de un solo tipo de END cada vez.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim idInformeDestino As Integer = IdInformeSeleccionado()
        If idInformeDestino <= 0 Then
            MessageBox.Show("Seleccione el informe destino en el buscador «Informe» del panel superior.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim mensaje As String = "Cambiar " & filasVinculadas.Count.ToString(CultureInfo.InvariantCulture) &
                                " unión(es) al informe seleccionado?"
        If hayLiberada Then
            mensaje &= vbCrLf & vbCrLf &
                       "Atención: hay uniones YA LIBERADAS. Se mantiene liberado=1 y solo se cambia el vínculo al informe destino."
        End If
        ' omitidas counts only rows rejected by the state check, not rows dropped for missing ids.
        If omitidas > 0 Then
            mensaje &= vbCrLf & omitidas.ToString(CultureInfo.InvariantCulture) &
                       " omitida(s) (sin informe o sin ensayo marcado)."
        End If

        Dim res As DialogResult = MessageBox.Show(mensaje, "Cambiar informe",
                                                  MessageBoxButtons.YesNo,
                                                  If(hayLiberada, MessageBoxIcon.Warning, MessageBoxIcon.Question))
        If res <> DialogResult.Yes Then
            Return
        End If

        ' Paired with LiberarCargaAccionDetalleMarcaje in Finally, so the loading state is
        ' released even when the call throws.
        IniciarCargaAccionDetalleMarcaje()
        Try
            Dim resultado = Await PorcentajeEndMarcajeAcciones.CambiarInformeUnionesAsync(
                _funciones, _auth_id, _asunto, filasVinculadas, idInformeDestino)

            If resultado.Actualizados > 0 Then
                ' Distinct avoids refreshing the same union twice when several selected rows share
                ' a union id.
                Dim idUnionesRefresco = filasVinculadas.Select(Function(p) p.idUnion).Distinct().ToList()
                _telAccionActual = "marcaje_end.informe_cambiar"
                Await RefrescarTrasInformeAsync(idUnionesRefresco)
                ' Refreshing the combo with the destination id runs only after at least one union
                ' was updated.
                RefrescarComboInformeMarcaje(idInformeDestino)
            End If

            Dim msg As String = resultado.Actualizados.ToString(CultureInfo.InvariantCulture) & " cambiada(s)"
            ' The skipped total adds destination-side skips from the result to the local ones,
            ' e.g. 2 + 1 shows "3 omitida(s)".
            If resultado.OmitidosDestino > 0 OrElse omitidas > 0 Then
                msg &= ", " & (resultado.OmitidosDestino + omitidas).ToString(CultureInfo.InvariantCulture) & " omitida(s)"
            End If
            If Not String.IsNullOrWhiteSpace(resultado.ErrorMsg) Then
                msg &= vbCrLf & resultado.ErrorMsg
            End If
            ' Information icon only when there is no error message and at least one union changed;
            ' zero updates warns even without an error.
            MessageBox.Show(msg, Me.Text, MessageBoxButtons.OK,
                            If(String.IsNullOrWhiteSpace(resultado.ErrorMsg) AndAlso resultado.Actualizados > 0,
                               MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show("Error al cambiar informe: " & ex.Message, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            LiberarCargaAccionDetalleMarcaje()
        End Try
    End Sub

End Class
