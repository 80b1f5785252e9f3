' Updates an END remesa's name, laboratory, date, window and technician, and saves a rejection
' reason for selected requirements of a report. Both methods return an empty string on success and
' a user-facing message on validation failure or exception. The update reads the latest
' characteristic rows for the remesa and compares them with the requested values, so only changed
' values become hashtables. It then writes those hashtables with history, characteristic rows
' first and the remesa row second, and optionally saves inspectors. The rejection method resolves
' one requirement-report row id per item and writes all rows in one history-keeping update.
Imports System.Globalization

Partial Public Module PorcentajeEndMarcajeAcciones

#Region "Remesa — actualizar (marcaje + informe)"
    ''' <summary>Actualiza nombre, laboratorio, fecha, ventana y técnico de la remesa e inserta fila CARÁCTERÍSTICA REMESA si falta.</summary>
    Public Async Function ActualizarRemesaEndAsync(funciones As Funciones,
                                                   authId As String,
                                                   idRemesa As Integer,
                                                   codRemesa As String,
                                                   idLaboratorio As Integer,
                                                   txtLaboratorio As String,
                                                   fecha As Date,
                                                   idVentana As Integer,
                                                   txtVentana As String,
                                                   Optional codEmpleadoTecnico As Integer = 0,
                                                   Optional nombreTecnico As String = Nothing,
                                                   Optional idsInspectoresLab As IEnumerable(Of Integer) = Nothing,
                                                   Optional actualizarInspectores As Boolean = False) As Task(Of String)
        ' Each guard returns its message before anything is read or written, so an invalid call
        ' has no side effects.
        If funciones Is Nothing Then Return "Funciones no inicializadas."
        If idRemesa <= 0 Then Return "Remesa no válida."

        ' A null or whitespace-only name becomes "" and is rejected by the next check.
        Dim cod As String = If(codRemesa, "").Trim()
        If cod.Length = 0 Then Return "Indique el nombre de la remesa."
        If idLaboratorio <= 0 Then Return "Seleccione un laboratorio."
        If idVentana <= 0 Then Return "Seleccione una ventana."

        ' The format check is skipped for remesas that EsRemesaGeneral reports as general.
        ' Otherwise the name must pass EsCodRemesaCnd or EsCodRemesaExentoCnd. The duplicate-name
        ' check runs only after the format check.
        Dim esGeneral As Boolean = EsRemesaGeneral(funciones, idRemesa)
        If Not esGeneral AndAlso Not EsCodRemesaCnd(cod) AndAlso Not EsCodRemesaExentoCnd(cod) Then
            Return "El nombre debe seguir el formato CND_correlativo_END_LAB_fecha (ej. CND_1259_RX_TUV_290726)."
        End If
        If ExisteOtraRemesaConCod(funciones, cod, idRemesa) Then Return "Ya existe otra remesa con ese nombre."

        ' Gives the invariant text stored for the date, e.g. 29 July 2026 gives "2026-07-29". The
        ' date case compares this ordinally, so a stored value in any other text form counts as a
        ' change.
        Dim fechaSql As String = fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim txtLab As String = If(txtLaboratorio, "").Trim()
        Dim txtVent As String = If(txtVentana, "").Trim()
        Dim nombreTec As String = If(nombreTecnico, "").Trim()

        ' Builds an invariant comma-separated list of the five characteristic ids, e.g. ids 3 and
        ' 7 give "3,7". SqlUltimasCaracteristicasRemesa uses this list to return the latest row
        ' per characteristic.
        Dim carIds As String = String.Join(",", {CarRemesaCod, CarRemesaLaboratorio, CarRemesaFecha, CarRemesaVentana, CarRemesaTecnico}.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
        Dim dtC As DataTable = funciones.Consulta_datatable(SqlUltimasCaracteristicasRemesa(idRemesa, carIds))
        ' A failed query aborts here. An empty table passes, and then no characteristic rows are
        ' updated.
        If dtC Is Nothing Then Return "No se pudieron leer los datos de la remesa."

        ' Reads the name held on the remesa row itself, which is compared separately from the name
        ' characteristic. A null result becomes "".
        Dim codRemesaDb As String = If(funciones.Consulta_string("SELECT cod_end_remesa FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_end_remesa = " & idRemesa.ToString(CultureInfo.InvariantCulture), "cod_end_remesa"), "").Trim()

        Dim listaDCRemesa As New List(Of Hashtable)()
        Dim listaEndRemesa As New List(Of Hashtable)()

        ' Each returned row yields at most one hashtable, keyed by that row's own id.
        ' Characteristics with no row get no update in this loop.
        For Each dr As DataRow In dtC.Rows
            Dim idCar As Integer = Convert.ToInt32(dr("id_caracteristica"), CultureInfo.InvariantCulture)
            Dim idFila As Integer = Convert.ToInt32(dr("id_datos_caracteristicas_end_remesa"), CultureInfo.InvariantCulture)
            Dim idValorActual As Integer = Convert.ToInt32(dr("id_valor"), CultureInfo.InvariantCulture)
            ' A DBNull value reads as "", so an empty new text matches a null stored value and is
            ' not rewritten.
            Dim valorActual As String = If(IsDBNull(dr("valor")), "", Convert.ToString(dr("valor"), CultureInfo.InvariantCulture))

            Dim horas As Hashtable = Nothing

            Select Case idCar
                Case CarRemesaCod
                    ' The comparison is ordinal and case-sensitive, so "cnd_1" versus "CND_1"
                    ' counts as a change. The name row stores the remesa id as its id_valor.
                    If Not String.Equals(cod, valorActual, StringComparison.Ordinal) Then
                        horas = New Hashtable From {
                            {"id_datos_caracteristicas_end_remesa", idFila},
                            {"id_valor", idRemesa},
                            {"valor", cod},
                            {"e_crear", authId},
                            {"f_crear", Now}
                        }
                    End If

                Case CarRemesaLaboratorio
                    ' The laboratory is compared by id only. A different label with the same id is
                    ' not written.
                    If idValorActual <> idLaboratorio Then
                        horas = New Hashtable From {
                            {"id_datos_caracteristicas_end_remesa", idFila},
                            {"id_valor", idLaboratorio},
                            {"valor", txtLab},
                            {"e_crear", authId},
                            {"f_crear", Now}
                        }
                    End If

                Case CarRemesaFecha
                    ' The date row always carries id_valor 0, so only its text decides whether it
                    ' changes.
                    If Not String.Equals(fechaSql, valorActual, StringComparison.Ordinal) Then
                        horas = New Hashtable From {
                            {"id_datos_caracteristicas_end_remesa", idFila},
                            {"id_valor", 0},
                            {"valor", fechaSql},
                            {"e_crear", authId},
                            {"f_crear", Now}
                        }
                    End If

                Case CarRemesaVentana
                    If idValorActual <> idVentana Then
                        horas = New Hashtable From {
                            {"id_datos_caracteristicas_end_remesa", idFila},
                            {"id_valor", idVentana},
                            {"valor", txtVent},
                            {"e_crear", authId},
                            {"f_crear", Now}
                        }
                    End If

                Case CarRemesaTecnico
                    ' With a positive employee code, a change in either the code or the name is
                    ' written. Without a code, only a non-empty name that differs is written, with
                    ' id_valor 0. A zero code with an empty name leaves the technician untouched,
                    ' so it cannot be cleared here.
                    If codEmpleadoTecnico > 0 Then
                        If idValorActual <> codEmpleadoTecnico OrElse Not String.Equals(nombreTec, valorActual, StringComparison.Ordinal) Then
                            horas = New Hashtable From {
                                {"id_datos_caracteristicas_end_remesa", idFila},
                                {"id_valor", codEmpleadoTecnico},
                                {"valor", nombreTec},
                                {"e_crear", authId},
                                {"f_crear", Now}
                            }
                        End If
                    ElseIf nombreTec.Length > 0 AndAlso Not String.Equals(nombreTec, valorActual, StringComparison.Ordinal) Then
                        horas = New Hashtable From {
                            {"id_datos_caracteristicas_end_remesa", idFila},
                            {"id_valor", 0},
                            {"valor", nombreTec},
                            {"e_crear", authId},
                            {"f_crear", Now}
                        }
                    End If
            End Select

            If horas IsNot Nothing Then listaDCRemesa.Add(horas)
        Next

        ' The remesa row is updated whenever its own stored name differs, independent of the name
        ' characteristic.
        If Not String.Equals(cod, codRemesaDb, StringComparison.Ordinal) Then
            listaEndRemesa.Add(New Hashtable From {
                {"id_end_remesa", idRemesa},
                {"cod_end_remesa", cod},
                {"e_crear", authId},
                {"f_crear", Now}
            })

            ' When no name characteristic row came back, one is inserted immediately. This happens
            ' before the "nothing to change" check and outside the Try, so it persists even if
            ' later writes fail.
            If Not dtC.AsEnumerable().Any(Function(r) Convert.ToInt32(r("id_caracteristica"), CultureInfo.InvariantCulture) = CarRemesaCod) Then
                InsertarCaracteristicaRemesa(funciones, idRemesa, CarRemesaCod, idRemesa, cod)
            End If
        End If

        ' The message is returned only when no value changed and inspectors were not requested.
        If listaDCRemesa.Count = 0 AndAlso listaEndRemesa.Count = 0 AndAlso Not actualizarInspectores Then
            Return "No hay datos que modificar."
        End If

        Try
            ' Writes run in a fixed order: characteristic rows, the remesa row, then inspectors.
            ' The first non-empty error returns at once, and earlier writes are not undone here.
            If listaDCRemesa.Count > 0 Then
                Dim errDC As String = Await ActualizarListaConHistoricoAsync(funciones, listaDCRemesa,
                    "gstpr_wm_datos_caracteristicas_end_remesa", "id_datos_caracteristicas_end_remesa", "actualizar_remesa_pe")
                If errDC.Length > 0 Then Return errDC
            End If

            If listaEndRemesa.Count > 0 Then
                Dim errER As String = Await ActualizarListaConHistoricoAsync(funciones, listaEndRemesa,
                    "gstpr_wm_end_remesas", "id_end_remesa", "actualizar_remesa_pe")
                If errER.Length > 0 Then Return errER
            End If

            If actualizarInspectores Then
                ' The general flag is passed on. A whitespace-only result is treated as success.
                Dim errIns As String = PorcentajeEndRemesaInspectores.GuardarInspectoresRemesa(idRemesa, idsInspectoresLab, authId, esGeneral)
                If Not String.IsNullOrWhiteSpace(errIns) Then Return errIns
            End If

            Return ""
        Catch ex As Exception
            ' Exceptions become their message, so callers only need to test for an empty string.
            Return ex.Message
        End Try

    End Function
#End Region

#Region "Motivo de rechazo — marcaje"
    ''' <summary>Guarda motivo de rechazo en gstpr_wm_end_requeridos_r_i para los requeridos indicados.</summary>
    Public Async Function GuardarMotivoRechazoInformeAsync(funciones As Funciones,
                                                            authId As String,
                                                            idInforme As Integer,
                                                            items As IEnumerable(Of MarcajeItemInforme),
                                                            idMotivoRechazo As Integer,
                                                            Optional idRiPorRequerido As IDictionary(Of Integer, Integer) = Nothing) As Task(Of String)
        ' Validation order is reason, then items, then report. The first failure is what the user
        ' sees.
        If idMotivoRechazo <= 0 Then Return "Seleccione el motivo de rechazo."

        ' A null sequence is treated as empty and reported as no selection.
        Dim listItems As List(Of MarcajeItemInforme) = If(items, Enumerable.Empty(Of MarcajeItemInforme)()).ToList()
        If listItems.Count = 0 Then Return "No hay ensayos seleccionados."

        If idInforme <= 0 Then Return "Informe no válido."

        Try
            Dim datos As New List(Of Hashtable)
            For Each item In listItems
                ' Items without a positive requirement id are skipped silently.
                If item.IdEndRequerido <= 0 Then Continue For
                Dim idRi As Integer = 0
                ' A positive id from the supplied map wins. Missing or non-positive entries fall
                ' back to ResolverRequeridoRiInformeMarcaje, and items still unresolved are
                ' skipped.
                If idRiPorRequerido IsNot Nothing Then idRiPorRequerido.TryGetValue(item.IdEndRequerido, idRi)
                If idRi <= 0 Then
                    idRi = ResolverRequeridoRiInformeMarcaje(funciones, authId, item.IdEndRequerido, idInforme)
                End If
                If idRi <= 0 Then Continue For
                datos.Add(New Hashtable From {
                    {"id_end_requerido_r_i", idRi},
                    {"id_motivo_rechazo", idMotivoRechazo},
                    {"e_crear", authId},
                    {"f_crear", Now}
                })
            Next

            ' This fails only when every item was skipped. If some items were skipped and others
            ' resolved, the call still returns "".
            If datos.Count = 0 Then Return "No se pudo registrar el motivo de rechazo."

            ' Writes directly through update_manteniendo_historico rather than the helper used for
            ' remesas. Any exception from it becomes the returned message.
            Await funciones.update_manteniendo_historico(datos, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", "motivo_rechazo_pe")
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try

    End Function
#End Region

End Module
