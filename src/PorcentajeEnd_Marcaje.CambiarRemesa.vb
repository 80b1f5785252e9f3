' Moves the joints selected in the detail grid to another remesa. Each selected row is checked
' against its END status and remesa, and only the rows that pass are kept. The selection must then
' be a single END type, or types sharing a lab abbreviation. A destination remesa is taken from
' the search combo or chosen by the user, then checked against the first row's Campo/Taller
' context, and an inspector is resolved. After confirmation, one async call applies the change,
' and the grid and combo are refreshed. Form state `_cargando`, `_funciones`, `_auth_id` and
' `_telAccionActual` is shared with the rest of the partial class.
Imports MySql.Data.MySqlClient
Imports System.Globalization

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    Private Async Sub OnCambiarRemesaSeleccion(sender As Object, e As EventArgs)
        ' While `_cargando` is set, the form is still loading, so selection events are ignored.
        If _cargando Then Return
        If dgvDetalle.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione una o más uniones en remesa (sin informe definitivo).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim filasOrdenadas = dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index).ToList()
        Dim codSelSupr = PrefEndDesdeCodEndSeleccionado()
        Dim idEndPct100Cambiar = IdEndPct100Seleccionado()
        ' In the pivot layout, columns are prefixed per END, so without a chosen END there is no
        ' way to know which columns to read.
        If EsDetallePivotGrid() AndAlso String.IsNullOrWhiteSpace(codSelSupr) AndAlso idEndPct100Cambiar <= 0 Then
            MessageBox.Show("Seleccione un END en el combo para cambiar de remesa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim cambiables As New List(Of (IdUnion As Integer, IdEnd As Integer))()
        Dim omitidas As Integer = 0
        For Each row As DataGridViewRow In filasOrdenadas
            Dim idUnion = EnteroCelda(row, "id_union")
            Dim idEnd = EnteroCelda(row, "id_end")
            Dim estado As String = ""
            Dim remesaVal As String = ""
            Dim codFila As String = ""
            ' Pivot rows read the prefixed columns: with prefix P, the END id comes from
            ' "P_id_end", the status from "P_estado_cod" and the remesa from "P_remesa",
            ' overriding the plain `id_end` read above.
            If EsDetallePivotGrid() AndAlso Not String.IsNullOrWhiteSpace(codSelSupr) Then
                codFila = codSelSupr
                idEnd = EnteroCelda(row, codSelSupr & "_id_end")
                estado = Convert.ToString(row.Cells(codSelSupr & "_estado_cod").Value, CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
                remesaVal = Convert.ToString(row.Cells(codSelSupr & "_remesa").Value, CultureInfo.InvariantCulture).Trim()
            ElseIf EsDetallePivotGrid() AndAlso idEndPct100Cambiar > 0 Then
                codFila = PrefEndDesdeCodEndSeleccionado()
                idEnd = EnteroCelda(row, codFila & "_id_end")
                estado = Convert.ToString(row.Cells(codFila & "_estado_cod").Value, CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
                remesaVal = Convert.ToString(row.Cells(codFila & "_remesa").Value, CultureInfo.InvariantCulture).Trim()
            Else
                ' In the flat layout the status comes from `estado_end`, and `remesaVal` stays
                ' empty when the grid has no `remesa` column.
                estado = Convert.ToString(row.Cells("estado_end").Value, CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
                If dgvDetalle.Columns.Contains("remesa") Then
                    remesaVal = Convert.ToString(row.Cells("remesa").Value, CultureInfo.InvariantCulture).Trim()
                End If
            End If
            ' Rows lacking a positive union or END id are dropped silently and are not counted in
            ' `omitidas`.
            If idUnion <= 0 OrElse idEnd <= 0 Then Continue For
            ' The status is normalized first so the permission check sees canonical codes.
            estado = NormalizarEstadoCodMarcaje(estado)

            ' Marcaje: «en remesa» o N/A/OK+remesa sin informe. Si no se puede → «Añadir a remesa».
            If PorcentajeEndMarcajeAcciones.EstadoUiPermiteCambiarRemesa(estado, remesaVal) Then
                cambiables.Add((idUnion, idEnd))
            Else
                ' This count of rejected rows is reported both in the confirmation prompt and in
                ' the final summary.
                omitidas += 1
            End If
        Next

        If cambiables.Count = 0 Then
            MessageBox.Show("Ninguna unión seleccionada puede cambiar de remesa." & vbCrLf & vbCrLf &
                            "Válidas: en remesa sin informe, N/A/OK sin informe con remesa activa, o rechazo pendiente de reensayo." & vbCrLf &
                            "Si no tiene remesa abierta (p. ej. informe_rechazado tras RF), «Cambiar remesa» crea la r_i de reensayo; también puede usar «Añadir a remesa».",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Un solo tipo de END por operación (salvo que compartan abreviatura de laboratorio).
        Dim endsSel = cambiables.Select(Function(p) p.IdEnd).Distinct().ToList()
        ' With several distinct END ids, each one must appear in the abbreviation group of the
        ' first; for example, ids 3 and 5 pass only if the group for 3 contains 5.
        If endsSel.Count > 1 Then
            Dim idsMismoTipoEnd = PorcentajeEndMarcajeAcciones.IdsEndMismaAbreviatura(_funciones, endsSel(0))
            If Not endsSel.All(Function(idEndSel) idsMismoTipoEnd.Contains(idEndSel)) Then
                MessageBox.Show("Hay varios tipos de END en la selección. Cambie la remesa de un solo tipo de END cada vez," & vbCrLf &
                                "salvo los que comparten abreviatura de laboratorio, que sí van juntos.",
                                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
        End If

        ' The remesa in the search combo is used when it is compatible with the first END;
        ' otherwise the user picks one for the top row, and any result of zero or less cancels.
        Dim idRemesaDestino = IdRemesaCompatibleDelBuscador(endsSel(0))
        If idRemesaDestino <= 0 Then
            Dim filaFuente = dgvDetalle.Rows(filasOrdenadas(0).Index)
            idRemesaDestino = ElegirRemesaParaMarcaje(filaFuente)
            If idRemesaDestino <= 0 Then Return
        End If
        ' The context (END id, field/workshop location) comes from the top row and feeds both the
        ' compatibility check and the change call.
        Dim ctx = ResolverContextoRemesaMarcaje(dgvDetalle.Rows(filasOrdenadas(0).Index))
        ' A positive result is an END id the destination does not admit, and the message names it.
        Dim endIncompatible = EndNoAdmitidoEnRemesa(idRemesaDestino, endsSel, ctx.UbicacionFs)
        If endIncompatible > 0 Then
            MessageBox.Show("La remesa del combo no admite " & PrefEndDesdeIdEnd(endIncompatible) & " o no coincide en Campo/Taller. Elija otra remesa.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim msg = "Cambiar " & cambiables.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) a la remesa seleccionada?"
        If omitidas > 0 Then msg &= vbCrLf & omitidas.ToString(CultureInfo.InvariantCulture) & " omitida(s) (liberadas, con informe aceptado o sin ensayo marcado)."
        If MessageBox.Show(msg, "Cambiar remesa", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        ' The inspector is resolved only after confirmation; cancelling or an error message aborts
        ' before any change is made.
        Dim inspRem = PorcentajeEndRemesaInspectores.ResolverInspectorParaAsignacion(Me, idRemesaDestino, "Inspector al cambiar remesa")
        If inspRem.Cancelado Then Return
        If Not String.IsNullOrWhiteSpace(inspRem.MensajeError) Then
            MessageBox.Show(inspRem.MensajeError, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The start/release pair wraps the Try so the loading state is released even when the call
        ' throws.
        IniciarCargaAccionDetalleMarcaje()
        Try
            Dim res = Await PorcentajeEndMarcajeAcciones.CambiarRemesaUnionesAsync(_funciones, _auth_id, cambiables, idRemesaDestino, ctx.IdEnd, ctx.UbicacionFs, inspRem.IdInspector)
            ' The grid is refreshed only for the distinct unions that were sent, and only if at
            ' least one actually changed.
            If res.Cambiadas > 0 Then
                Dim idsUnionCambiar = cambiables.Select(Function(p) p.IdUnion).Distinct().ToList()
                _telAccionActual = "marcaje_end.remesa_cambiar"
                Await RefrescarTrasAccionMarcajeAsync(idsUnionCambiar, False)
                ' Reforzar el combo tras el refresco
                RefrescarComboRemesaMarcaje(idRemesaDestino)
            End If
            Dim txt = res.Cambiadas.ToString(CultureInfo.InvariantCulture) & " cambiada(s)"
            ' The reported total adds server-side omissions to local ones: 2 local plus 1 from
            ' `res` shows "3 omitida(s)".
            If res.Omitidas > 0 OrElse omitidas > 0 Then txt &= ", " & (res.Omitidas + omitidas).ToString(CultureInfo.InvariantCulture) & " omitida(s)"
            If Not String.IsNullOrWhiteSpace(res.mens) Then txt &= vbCrLf & res.mens
            ' The Information icon is used only when something changed and no message came back;
            ' otherwise the Warning icon is shown.
            MessageBox.Show(txt, Me.Text, MessageBoxButtons.OK, If(String.IsNullOrWhiteSpace(res.mens) AndAlso res.Cambiadas > 0, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        Catch ex As Exception
            ' Exceptions from the change call or the refresh end up here, and nothing is retried.
            MessageBox.Show("Error al cambiar remesa: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            LiberarCargaAccionDetalleMarcaje()
        End Try
    End Sub

End Class
