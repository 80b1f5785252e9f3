' Links END requerido records to an informe. VincularRequeridosInformeAsync filters the requested
' IDs, loads their context rows and sorts them into three groups: rows that already hold an
' informe record, pending rows that have a remesa record, and pending rows that have none. For the
' last group it first ensures an open remesa and then re-reads the context. Each distinct remesa
' record among the pending rows is then closed against the informe in one bulk historical update.
' The result tuple carries the linked count, the FilaInforme rows and a message that is empty on
' success.
Imports System.Globalization
Imports JalnoVio.PorcentajeEndMarcajeUndo

Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>
    ''' Editable header of an informe. Its string properties start empty rather than Nothing, and
    ''' Fecha defaults to the current day.
    ''' </summary>
    Public NotInheritable Class DatosInformeEdicion
        Public Property IdInforme As Integer
        Public Property CodInforme As String = ""
        Public Property IdLaboratorio As Integer
        Public Property TxtLaboratorio As String = ""
        Public Property Fecha As Date = Date.Today
    End Class

    ' Fila persistida (read-only) de un ensayo rechazado dentro de un informe.
    ' IdEndRequerido  = id_end_requerido (END existente)
    ' IdEndRequeridoRi= id_ri_informe    (registro END_REQUERIDOS_R_I)
    Public NotInheritable Class EnsayoRechazadoInforme
        Public Property IdEndRequerido As Integer
        Public Property IdEndRequeridoRi As Integer
        Public Property IdUnion As Integer
        Public Property IdEnd As Integer
        Public Property CodEnd As String = ""
        Public Property CodIsometrico As String = ""
        Public Property CodUnion As String = ""
        Public Property Sectores As String = ""
        Public Property Motivo As String = ""
        Public Property RemesaReensayo As String = ""
    End Class

    ''' <summary>
    ''' Four lookup tables keyed by string with ordinal comparison, so their keys are case-sensitive
    ''' and culture-independent.
    ''' </summary>
    Private NotInheritable Class ContextoRegistroInformeInterno
        Public ReadOnly Property ReqPorPar As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Public ReadOnly Property RemesaAbiertaPorPar As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Public ReadOnly Property RemesaBatchPorPar As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Public ReadOnly Property BatchPorPar As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    End Class


    ''' <summary>
    ''' Returns (linked count, rows, message). Validation failures return zero with a message rather
    ''' than throwing. Errors from the first context load and the classification loop do propagate,
    ''' because they run before the Try.
    ''' </summary>
    Public Async Function VincularRequeridosInformeAsync(
        funciones As Funciones,
        authId As String,
        idAsunto As Integer,
        idInforme As Integer,
        idEndRequeridos As IEnumerable(Of Integer)) As Task(Of (Integer, List(Of FilaInforme), String))

        If idInforme <= 0 Then Return (0, New List(Of FilaInforme), "Informe no válido.")

        ' Paso 1: dedup + filtro ID > 0
        Dim source = If(idEndRequeridos, Enumerable.Empty(Of Integer)())
        ' A Nothing sequence is treated as empty, zero and negative IDs are dropped, and
        ' duplicates collapse. For example, {3, 0, 3, -1, 7} becomes {3, 7}.
        Dim idUnionesPedidas As List(Of Integer) = source.Where(Function(x) x > 0).Distinct().ToList()
        If idUnionesPedidas.Count = 0 Then
            Return (0, New List(Of FilaInforme), "Ninguna unión válida para informe (marque el END antes de vincular).")
        End If

        Dim lista As New List(Of FilaInforme)()
        ' The context table supplies, per requerido row, the liberado flag and the id_ri_informe,
        ' id_ri_remesa_sin_inf and id_ri_abierto record IDs used below. A missing or empty table
        ' ends the call before anything is written.
        Dim ctxDt As DataTable = CargarContextoVincularInforme(funciones, idUnionesPedidas, idInforme)
        If ctxDt Is Nothing OrElse ctxDt.Rows.Count = 0 Then
            Return (0, lista, "No hay requeridos END para las uniones seleccionadas.")
        End If

        ' --- Clasificación preservada: duros / pendientes con remesa ---
        Dim omitidasLiberada As Integer = 0
        Dim omitidasSinRemesa As Integer = 0
        Dim duros As New List(Of (Integer, Integer, Integer, Integer))  ' (req, ri, union, end)
        Dim pendientesConRemesa As New List(Of (Integer, Integer, Integer, Integer))  ' (req, ri, uni, end)
        Dim pendientesSinRemesa As New List(Of (Integer, Integer, Integer))  ' (req, uni, end)

        For Each r As DataRow In ctxDt.Rows
            Dim idReq As Integer = Convert.ToInt32(r("id_end_requerido"), CultureInfo.InvariantCulture)
            Dim idUni As Integer = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            Dim idEnd As Integer = Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture)

            ' Rows flagged liberado are never linked; they are only counted for the final message.
            If Convert.ToInt32(r("liberado"), CultureInfo.InvariantCulture) = 1 Then
                omitidasLiberada += 1
                Continue For
            End If

            Dim idRiInforme As Integer = Convert.ToInt32(r("id_ri_informe"), CultureInfo.InvariantCulture)
            ' A positive id_ri_informe sends the row straight to duros with no write. Otherwise, a
            ' positive id_ri_remesa_sin_inf makes the row pending with that record, and a row with
            ' neither needs a remesa first.
            If idRiInforme > 0 Then
                duros.Add((idReq, idRiInforme, idUni, idEnd))
            Else
                Dim idRiRemesaSinInf As Integer = Convert.ToInt32(r("id_ri_remesa_sin_inf"), CultureInfo.InvariantCulture)
                If idRiRemesaSinInf > 0 Then
                    pendientesConRemesa.Add((idReq, idRiRemesaSinInf, idUni, idEnd))
                Else
                    pendientesSinRemesa.Add((idReq, idUni, idEnd))
                End If
            End If
        Next

        Try
            ' --- Garantizar remesa abierta para los pendientes sin remesa ---
            If pendientesSinRemesa.Count > 0 Then
                ' A non-blank message means the open remesa could not be ensured. The call then
                ' returns only the duros rows and count, leaves every pending row unlinked and
                ' issues no update.
                Dim msgGarantizar As String = Await AsegurarRemesaAbiertaParaInformeBulkAsync(funciones, authId, idAsunto, pendientesSinRemesa).ConfigureAwait(False)

                If Not String.IsNullOrWhiteSpace(msgGarantizar) Then
                    For Each t As (Integer, Integer, Integer, Integer) In duros
                        lista.Add(New FilaInforme With {.IdEndRequerido = t.Item1, .IdEndRequeridoRi = t.Item2, .IdUnion = t.Item3, .IdEnd = t.Item4})
                    Next
                    Return (duros.Count, lista, msgGarantizar)
                End If

                ' Re-consulta para obtener la remesa asignada (id_ri_remesa_sin_inf o id_ri_abierto)
                Dim uniLista As List(Of Integer) = pendientesSinRemesa.Select(Function(x) x.Item1).Distinct().ToList()
                ' The context is read again after the remesa step so that record IDs assigned by
                ' it become visible.
                Dim dtSnapshot As DataTable = CargarContextoVincularInforme(funciones, uniLista, idInforme)

                Dim mapAbierto As New Dictionary(Of Integer, (Integer, Integer, Integer))
                If dtSnapshot IsNot Nothing Then
                    For Each r As DataRow In dtSnapshot.Rows
                        Dim e As Integer = Convert.ToInt32(r("id_end_requerido"), CultureInfo.InvariantCulture)
                        Dim riAbierto As Integer = Convert.ToInt32(r("id_ri_remesa_sin_inf"), CultureInfo.InvariantCulture)
                        ' id_ri_remesa_sin_inf takes priority over id_ri_abierto. If several rows
                        ' share an id_end_requerido, the last one with a positive record
                        ' overwrites earlier entries in the map.
                        If riAbierto <= 0 Then riAbierto = Convert.ToInt32(r("id_ri_abierto"), CultureInfo.InvariantCulture)
                        If riAbierto > 0 Then mapAbierto(e) = (riAbierto, Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture), Convert.ToInt32(r("id_end"), CultureInfo.InvariantCulture))
                    Next
                End If

                For Each p As (Integer, Integer, Integer) In pendientesSinRemesa
                    Dim ax As (Integer, Integer, Integer) = Nothing
                    ' Requeridos that still lack a positive record after the re-read are counted
                    ' as omitted instead of failing the call.
                    If mapAbierto.TryGetValue(p.Item1, ax) AndAlso ax.Item1 > 0 Then
                        pendientesConRemesa.Add((p.Item1, ax.Item1, ax.Item2, ax.Item3))
                    Else
                        omitidasSinRemesa += 1
                    End If
                Next
            End If

            ' Un único registro por remesa
            Dim porRemesa As List(Of (Integer, Integer, Integer, Integer)) = pendientesConRemesa.GroupBy(Function(x) x.Item2).Select(Function(g) g.First()).ToList()

            ' ── SINGLE BULK ──
            If porRemesa.Count > 0 Then
                ' A single timestamp is taken so every row of the batch gets the same f_crear.
                Dim ahora As Date = Now

                ' Each Hashtable carries the key column id_end_requerido_r_i plus the values to
                ' write: the informe ID, cerrado = 1 and the creator fields. Because porRemesa
                ' keeps only the first pending row per record, three requeridos sharing record 50
                ' produce one batch entry and one returned row.
                Dim batch As New List(Of Hashtable)
                For Each ep In porRemesa
                    batch.Add(New Hashtable From {
                        {"id_end_requerido_r_i", ep.Item2},
                        {"id_end_informe", idInforme},
                        {"cerrado", 1},
                        {"e_crear", authId},
                        {"f_crear", ahora}
                    })
                Next

                ' All classification is done before this point, so the whole write is a single
                ' call. An exception here is caught below while lista is still empty.
                Await funciones.update_manteniendo_historico(batch, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", "vincular_informe_pe")
            End If

            ' Construir lista final
            For Each t As (Integer, Integer, Integer, Integer) In duros
                ' The final rows list duros first, then the remesa rows in porRemesa order.
                lista.Add(New FilaInforme With {.IdEndRequerido = t.Item1, .IdEndRequeridoRi = t.Item2, .IdUnion = t.Item3, .IdEnd = t.Item4})
            Next
            For Each t As (Integer, Integer, Integer, Integer) In porRemesa
                lista.Add(New FilaInforme With {.IdEndRequerido = t.Item1, .IdEndRequeridoRi = t.Item2, .IdUnion = t.Item3, .IdEnd = t.Item4})
            Next

            Dim vinculados As Integer = lista.Count
            ' When nothing was linked, the message lists each omission count that applies on its
            ' own line, or gives a generic hint when neither counter moved.
            If vinculados = 0 Then
                Dim msgResult As String = "No se pudo vincular ningún ensayo al informe."
                If omitidasLiberada > 0 Then msgResult &= vbCrLf & omitidasLiberada.ToString(CultureInfo.InvariantCulture) & " omitida(s): END ya liberado (no admite nuevo informe)."
                If omitidasSinRemesa > 0 Then msgResult &= vbCrLf & omitidasSinRemesa.ToString(CultureInfo.InvariantCulture) & " omitida(s): sin remesa WM (marque el END y añádala a remesa, o repita la acción)."
                If omitidasLiberada = 0 AndAlso omitidasSinRemesa = 0 Then
                    msgResult &= vbCrLf & "Compruebe que el END está marcado y no liberado."
                End If
                Return (0, lista, msgResult)
            End If

            ' Success is signalled by an empty message.
            Return (vinculados, lista, "")
        Catch ex As Exception
            ' Errors inside the Try become the message, and the count is whatever lista held at
            ' that point.
            Return (lista.Count, lista, ex.Message)
        End Try

    End Function

End Module
