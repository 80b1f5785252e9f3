' Takes union/required-test pairs back out of their reports. The first function filters and
' deduplicates the pairs, then resolves each one through the context built by
' CargarContextoCambiarInforme. Pairs with no requirement or no report link are only counted, and
' the rest go to AnularEnsayosDeInformeBulkAsync. That function updates requirements, then report
' links, then the sectors tied to those links, and finally queries the affected unions. The first
' function then passes those unions to ActualizarEstadoEnsayoUnionesAsync with state 3.
Imports System.Globalization

Partial Public Module PorcentajeEndMarcajeAcciones

    Public Async Function SacarUnionesDeInformeMarcajeAsync(funciones As Funciones, authId As String,
                                                             pares As IEnumerable(Of (idUnion As Integer, idEndTrabajoRequerido As Integer))) _
        As Task(Of (liberadas As Integer, sinInformeOSector As Integer, mensajeError As String))
        If funciones Is Nothing Then Return (0, 0, "Funciones no inicializadas.")
        ' A Nothing sequence is treated as empty, and pairs with a zero or negative id are dropped
        ' before anything is looked up.
        Dim paresSeguros = If(pares, Enumerable.Empty(Of (Integer, Integer))()).Where(Function(p) p.Item1 > 0 AndAlso p.Item2 > 0)
        ' Duplicate pairs collapse on their key and the first one is kept, so (5,7),(5,7),(5,8)
        ' becomes two pairs.
        Dim paresDistintos = paresSeguros.GroupBy(Function(p) ClaveParUnionEnd(p.Item1, p.Item2)).Select(Function(g) g.
            First()).ToList()
        If paresDistintos.Count = 0 Then Return (0, 0, "No hay uniones seleccionadas.")

        ' The context is keyed by the same ClaveParUnionEnd string, so each lookup below uses the
        ' key built for its pair.
        Dim ctx = CargarContextoCambiarInforme(funciones, paresDistintos)
        Dim itemsAnular As New List(Of (idEndRequeridoId As Integer, idEndInformeActual As Integer, idUnion As Integer))
        Dim sinInformeOSector = 0
        For Each par In paresDistintos
            Dim clave As String = ClaveParUnionEnd(par.Item1, par.Item2)
            Dim idReq As Integer = 0
            ' A missing or non-positive requirement id counts toward sinInformeOSector and skips
            ' the pair.
            If Not ctx.RequeridoPorPar.TryGetValue(clave, idReq) OrElse idReq <= 0 Then
                sinInformeOSector += 1
                Continue For
            End If
            Dim riInf As (idEndRequeridoRiInforme As Integer, idEndInforme As Integer, idEndRemesa As Integer) = Nothing
            ' Item1 is the report-link id and Item2 the report id, and both must be positive. The
            ' remittance in Item3 is not checked here.
            If Not ctx.RiInformePorPar.TryGetValue(clave, riInf) OrElse riInf.Item1 <= 0 OrElse riInf.Item2 <= 0 Then
                sinInformeOSector += 1
                Continue For
            End If
            ' idEndInformeActual receives the link id (Item1), not the report id, because the bulk
            ' function uses it as the id_end_requerido_r_i key.
            itemsAnular.Add((idEndRequeridoId:=idReq, idEndInformeActual:=riInf.Item1, idUnion:=par.Item1))
        Next
        ' Every distinct pair either adds an item or raises the counter, so reaching here means
        ' all pairs were skipped and the message is empty.
        If itemsAnular.Count = 0 Then Return (0, sinInformeOSector, If(sinInformeOSector > 0,
                                                                      "", "Ninguna unión tiene informe vinculado."))
        Dim anulados = Await AnularEnsayosDeInformeBulkAsync(funciones, authId, itemsAnular, "sacar_informe_pe").ConfigureAwait(False)
        ' An error message aborts the call only when nothing was freed.
        If Not String.IsNullOrWhiteSpace(anulados.mensajeError) AndAlso anulados.liberados = 0 Then Return _
            (0, sinInformeOSector, anulados.mensajeError)
        If anulados.idUnionesAfectadas.Count > 0 Then
            Try
                ' The state update is best effort: any exception is swallowed, and the freed count
                ' is still returned.
                Await ActualizarEstadoEnsayoUnionesAsync(funciones, authId, anulados.idUnionesAfectadas, 3, "sacar_informe_pe").ConfigureAwait(False)
            Catch
            End Try
        End If
        ' The freed count is the number of distinct report links processed, not the number of
        ' unions.
        Return (anulados.liberados, sinInformeOSector, If(anulados.mensajeError, ""))
    End Function
    Public Async Function AnularEnsayosDeInformeBulkAsync(
        funciones As Funciones,
        authId As String,
        items As IEnumerable(Of (idEndRequeridoId As Integer, idEndInformeActual As Integer, idUnion As Integer)),
        Optional origen As String = "anular_informe_pe") _
        As Task(Of (liberados As Integer, idUnionesAfectadas As List(Of String), mensajeError As String))

        Dim idsUnionesAfectados As New List(Of String)

        If funciones Is Nothing Then
            Return (0, idsUnionesAfectados, "Funciones no inicializadas.")
        End If

        ' Items are deduplicated by link id, keeping the first. For (10,20,1),(11,20,2), only
        ' requirement 10 is reset.
        Dim itemsSeguros = If(items, Enumerable.Empty(Of (idEndRequeridoId As Integer, idEndInformeActual As Integer, idUnion As Integer))()).
            Where(Function(x) x.idEndRequeridoId > 0 AndAlso x.idEndInformeActual > 0).
            GroupBy(Function(x) x.idEndInformeActual).
            Select(Function(g) g.First()).
            ToList()

        If itemsSeguros.Count = 0 Then
            Return (0, idsUnionesAfectados, "No hay ensayos a anular.")
        End If

        Try
            ' One timestamp is shared by every row written in this call.
            Dim ahora As DateTime = Now
            Dim idsReq As List(Of Integer) = itemsSeguros.Select(Function(x) x.idEndRequeridoId).Distinct().ToList()
            Dim idsInficmacion As List(Of Integer) = itemsSeguros.Select(Function(x) x.idEndInformeActual).Distinct().
                ToList()
            Dim updReq As New List(Of Hashtable)
            For Each idReq As Integer In idsReq
                updReq.Add(New Hashtable From
                {
                    {"id_end_requerido", idReq},
                    {"liberado", 0},
                    {"e_crear", authId},
                    {"f_crear", ahora}
                })
            Next
            ' Requirements are marked not freed first, then links, then sectors, each through the
            ' history-keeping update with the given origin.
            Await funciones.update_manteniendo_historico(updReq, "gstpr_wm_end_requeridos", "id_end_requerido", origen)

            Dim updRi As New List(Of Hashtable)
            For Each idRi As Integer In idsInficmacion
                updRi.Add(New Hashtable From
                {
                    {"id_end_requerido_r_i", idRi},
                    {"cerrado", 0},
                    {"id_end_informe", "Null"},
                    {"id_motivo_rechazo", "Null"},
                    {"e_crear", authId},
                    {"f_crear", ahora}
                })
            Next
            Await funciones.update_manteniendo_historico(updRi, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", origen)
            ' The IN list is built from integers formatted with the invariant culture. It is never
            ' empty because itemsSeguros has at least one item here.
            Dim dtSect As DataTable = funciones.Consulta_datatable(
                "SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL AND id_end_requerido_r_i IN (" _
                & String.Join(",", idsInficmacion.Select(Function(x) x.ToString(CultureInfo.InvariantCulture))) & ")")

            ' Every live sector attached to the processed links gets result 0 and its link
            ' cleared.
            If dtSect IsNot Nothing AndAlso dtSect.Rows.Count > 0 Then
                Dim updSect As New List(Of Hashtable)
                For Each dr As DataRow In dtSect.Rows
                    updSect.Add(New Hashtable From
                    {
                        {"id_end_sector", Convert.ToInt32(dr("id_end_sector"), CultureInfo.InvariantCulture)},
                        {"resultado", 0},
                        {"id_end_requerido_r_i", "Null"},
                        {"e_crear", authId},
                        {"f_crear", ahora}
                    })
                Next
                If updSect.Count > 0 Then
                    Await funciones.update_manteniendo_historico(updSect, "gstpr_wm_end_sectores", "id_end_sector", origen)
                End If
            End If
            Dim idsUnionesDeInforme As New List(Of String)
            ' This runs after the links lose their report, but id_end_remesa is untouched, so it
            ' returns the distinct unions whose link carries a remittance. They come back as
            ' strings.
            Dim dtUniones As DataTable = funciones.Consulta_datatable(
                "SELECT DISTINCT rq.id_union FROM gstpr_wm_end_requeridos_r_i ri " _
                & "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido " _
                & " AND rq.f_eliminar IS NULL WHERE ri.f_eliminar IS NULL" _
                & " AND ri.id_end_remesa IS NOT NULL AND ri.id_end_requerido_r_i IN (" _
                & String.Join(",", idsInficmacion.Select(Function(x) x.ToString(CultureInfo.InvariantCulture))) & ")")
            If dtUniones IsNot Nothing Then
                For Each dr As DataRow In dtUniones.Rows
                    Dim idUnionDeTabla As Integer = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)
                    ' Zero or negative union ids from the query are skipped.
                    If idUnionDeTabla > 0 Then
                        idsUnionesDeInforme.Add(idUnionDeTabla.ToString(CultureInfo.InvariantCulture))
                    End If
                Next
            End If

            Return (itemsSeguros.Count, idsUnionesDeInforme, "")
        Catch ex As Exception
            ' Any exception from the updates or queries is reported as zero freed, with the
            ' exception text as the message.
            Return (0, idsUnionesAfectados, ex.Message)
        End Try
    End Function
End Module
