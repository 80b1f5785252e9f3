' Takes the selected detail-grid unions out of their current remesa and unmarks them. Each
' selected row is read in either the pivot layout, whose columns are prefixed by the chosen END,
' or the flat layout. Only rows whose state and remesa pass the shared rule are kept, and a
' selection that mixes END ids is rejected. After the user confirms, the async action runs, the
' changed unions are refreshed and the counts are reported; the action-loading mode started before
' the call is ended in Finally.
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    Private Async Sub OnSacarDeRemesaSeleccion(sender As Object, e As EventArgs)
        ' While _cargando is true the handler does nothing and shows no message.
        If _cargando Then Return
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones en remesa (sin informe definitivo).",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A positive END id and a non-blank prefix are required even in the flat layout, because
        ' the id is the fallback for rows without their own id_end.
        Dim pivotIdEndPct100 As Integer = IdEndPct100Seleccionado()
        Dim pivotPref As String = PrefEndDesdeCodEndSeleccionado()
        If pivotIdEndPct100 <= 0 OrElse String.IsNullOrWhiteSpace(pivotPref) Then
            MessageBox.Show("Seleccione un END en el combo para sacar uniones de remesa.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Sorting by Index processes rows in grid order rather than selection order, so pares
        ' keeps that order.
        Dim filasOrdenadas = dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index).ToList()
        Dim pares As New List(Of (IdUnion As Integer, IdEnd As Integer))()
        ' The case-insensitive set removes duplicate remesa names before they are listed in the
        ' confirmation.
        Dim remesasAfectadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim omitidas As Integer = 0

        For Each row As DataGridViewRow In filasOrdenadas
            Dim idUnion As Integer = EnteroCelda(row, "id_union")
            Dim idEnd As Integer = EnteroCelda(row, "id_end")
            Dim estadoCod As String = ""
            Dim remesaActual As String = ""

            If EsDetallePivotGrid() Then
                idEnd = EnteroCelda(row, pivotPref & "_id_end")
                ' A pivot row whose pivotPref_id_end cell is blank or zero falls back to the
                ' combo's END id.
                If idEnd <= 0 Then idEnd = pivotIdEndPct100
                estadoCod = Convert.ToString(row.Cells(pivotPref & "_estado_cod").Value, CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
                remesaActual = Convert.ToString(row.Cells(pivotPref & "_remesa").Value, CultureInfo.InvariantCulture).Trim()
            Else
                If idEnd <= 0 Then idEnd = pivotIdEndPct100
                estadoCod = Convert.ToString(row.Cells("estado_end").Value, CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
                If dgvDetalle.Columns.Contains("remesa") Then
                    remesaActual = Convert.ToString(row.Cells("remesa").Value, CultureInfo.InvariantCulture).Trim()
                End If
            End If

            ' Rows without a union or END id are skipped without counting as omitted, so they
            ' appear in no total.
            If idUnion <= 0 OrElse idEnd <= 0 Then Continue For

            If Not PorcentajeEndMarcajeAcciones.EstadoUiPermiteSacarDeRemesa(estadoCod, remesaActual) Then
                omitidas += 1
                Continue For
            End If

            pares.Add((idUnion, idEnd))
            ' An empty remesa and "0" are both treated as no remesa and are not listed.
            If remesaActual <> "" AndAlso Not String.Equals(remesaActual, "0", StringComparison.Ordinal) Then
                remesasAfectadas.Add(remesaActual)
            End If
        Next

        If pares.Count = 0 Then
            MessageBox.Show("Ninguna unión seleccionada puede sacarse de remesa." & vbCrLf & vbCrLf &
                            "Válidas: en remesa sin informe aceptado (la remesa se ve en la fila del END seleccionado).",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Flat rows can carry their own id_end, so a selection can mix ENDs; for example, ids {5,
        ' 5, 7} give 2 distinct values and the action stops.
        If pares.Select(Function(p) p.IdEnd).Distinct().ToList().Count > 1 Then
            MessageBox.Show("Hay varios tipos de END en la selección. Saque de remesa un solo tipo de END cada vez.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim codEnd As String = If(EsDetallePivotGrid(), CodEndDesdePref(pivotPref), CodEndPct100SeleccionadoTexto())
        Dim msg As String = "¿Sacar " & pares.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) de su remesa actual y desmarcarlas?"
        If codEnd <> "" Then msg &= vbCrLf & "END: " & codEnd
        If remesasAfectadas.Count > 0 Then
            msg &= vbCrLf & "Remesa(s): " & String.Join(", ", remesasAfectadas.OrderBy(Function(x) x).ToList())
        End If
        msg &= vbCrLf & vbCrLf & "Las uniones saldrán de la remesa y quedarán SIN MARCAR (se quita el marcado del END, igual que en Ensayos)." & vbCrLf &
               "No hace falta tener filtrada la remesa en el combo."
        If omitidas > 0 Then
            msg &= vbCrLf & omitidas.ToString(CultureInfo.InvariantCulture) & " omitida(s) (liberadas, con informe o sin remesa activa)."
        End If

        If MessageBox.Show(msg, "Sacar de remesa", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        IniciarCargaAccionDetalleMarcaje()
        Try
            ' In the returned tuple, Item1 is the count done, Item2 the server-side omissions and
            ' Item4 an optional message; Item3 is not read here.
            Dim result = Await PorcentajeEndMarcajeAcciones.SacarUnionesDeRemesaMarcajeAsync(_funciones, _auth_id, pares)
            ' The refresh runs only when at least one union changed, and it is tagged with the
            ' telemetry action name set just before it.
            If result.Item1 > 0 Then
                Dim idsUnion = pares.Select(Function(p) p.IdUnion).Distinct().ToList()
                _telAccionActual = "marcaje_end.remesa_sacar"
                Await RefrescarTrasAccionMarcajeAsync(idsUnion, False)
            End If

            Dim resumen As String = result.Item1.ToString(CultureInfo.InvariantCulture) & " sacada(s) de remesa y desmarcada(s)"
            ' The server and local omissions are summed; for example, 3 done, 1 omitted by the
            ' server and 2 skipped locally gives "3 sacada(s)..., 3 omitida(s)".
            If result.Item2 > 0 OrElse omitidas > 0 Then
                resumen &= ", " & (result.Item2 + omitidas).ToString(CultureInfo.InvariantCulture) & " omitida(s)"
            End If
            If Not String.IsNullOrWhiteSpace(result.Item4) Then resumen &= vbCrLf & result.Item4
            ' The Information icon is shown only when there is no message and at least one union
            ' was done; otherwise Warning.
            MessageBox.Show(resumen, Text, MessageBoxButtons.OK, If(String.IsNullOrWhiteSpace(result.Item4) AndAlso result.Item1 > 0,
                                                                     MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            MessageBox.Show("Error al sacar de remesa: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Loading mode is ended here, both on success and after an exception.
            LiberarCargaAccionDetalleMarcaje()
        End Try
    End Sub
End Class
