' Records a non-destructive testing report result for a set of joints, then recomputes which test
' requirements and joint states are released. One async function loads the required tests for the
' given joints and END and links each one to the report. It creates or updates RX sector rows with
' the result and writes everything through the Funciones helpers. Each write is awaited in turn,
' and the sector writes come before the release query, which reads them back. The function returns
' a flag and a message instead of throwing, and on failure the message carries the exception text.
Imports System.Globalization
Imports System.Threading.Tasks

Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>
    ''' Validation failures return True with a Spanish message before any database access. authId is
    ''' stored as e_crear on every row written. resultado 1 moves the joints of released
    ''' requirements to test state 6, and any other value moves them to 5.
    ''' </summary>
    Public Async Function GuardarResultadoInformeEndRemesaAsync(funciones As Funciones, authId As String, idInforme As Integer, idEnd As Integer, listaUniones As IList(Of String), resultado As Integer, idSectorRx As Integer) As Task(Of (hayError As Boolean, mensaje As String))
        If funciones Is Nothing Then Return (True, "Funciones no inicializadas.")
        If idInforme <= 0 Then Return (True, "Informe no válido.")
        If idEnd <= 0 Then Return (True, "END no válido.")

        ' Only entries that parse as a Long in invariant culture remain, so the joined list can go
        ' straight into the SQL IN clause. A null list counts as empty. Duplicates are removed by
        ' exact string, so "7" and "07" both remain.
        Dim uniones As List(Of String) = If(listaUniones, New List(Of String)()).Where(Function(x) Not String.IsNullOrWhiteSpace(x) AndAlso Long.TryParse(x, NumberStyles.Integer, CultureInfo.InvariantCulture, Nothing)).Distinct().ToList()
        If uniones.Count = 0 Then Return (True, "No hay uniones seleccionadas.")

        ' The returned flag starts as True exactly when resultado is 1. It can be reset to False
        ' further down when a requirement is not fully released.
        Dim hayError As Boolean = resultado = 1
        Dim idEstadoEnsayo As Integer = If(resultado = 1, 6, 5)
        Dim uniones_in = String.Join(",", uniones)
        ' This is the default sector join filter: only sectors not yet linked to a report row and
        ' still at resultado 0.
        Dim sectores_join_extra As String = " AND e.id_end_requerido_r_i IS NULL AND e.resultado = 0"
        ' A negative idSectorRx takes every pending sector. Zero or above takes that RX sector's
        ' live row, pending or already judged, so a changed result updates it.
        If idSectorRx >= 0 Then
            sectores_join_extra = " AND e.id_sector_rx = " & idSectorRx.ToString(CultureInfo.InvariantCulture)
        End If

        Try
            ' Cargar END requeridos para las uniones del informe
            Dim sql = "SELECT r.id_union, r.id_end, r.id_end_requerido, ri.id_end_requerido_r_i, ri.id_end_informe, " &
                      "GROUP_CONCAT(DISTINCT e.id_end_sector) AS id_end_sector " &
                      "FROM gstpr_wm_end_requeridos AS r " &
                      "LEFT JOIN gstpr_wm_end_requeridos_r_i AS ri ON ri.id_end_requerido = r.id_end_requerido AND ri.f_eliminar IS NULL " &
                      "LEFT JOIN gstpr_wm_end_sectores AS e ON e.id_end_requerido = r.id_end_requerido AND e.f_eliminar IS NULL" & sectores_join_extra &
                      " WHERE r.f_eliminar IS NULL AND r.id_union IN (" & uniones_in & ") AND r.id_end = " & idEnd.ToString(CultureInfo.InvariantCulture) &
                      " GROUP BY r.id_end_requerido"
            ' The query gives one row per requirement. id_end_sector is a comma-separated list of
            ' the matching sector ids, or DBNull when the left join found none; for example,
            ' sectors 12 and 15 under one requirement give "12,15".
            Dim dt As DataTable = funciones.Consulta_datatable(sql)

            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                ' When no requirement matches these joints and this END, nothing is written and
                ' the flag reflects resultado only.
                Return (hayError, "")
            End If

            Dim endRequeridosIn As New List(Of String)
            Dim lista_r_i As New List(Of Hashtable)
            Dim lista_sectores_r_i As New List(Of Hashtable)
            Dim lista_sectores_update As New List(Of Hashtable)

            Dim dt_aux As New DataTable

            For Each row As DataRow In dt.Rows
                Dim idEndRequerido As Integer = Convert.ToInt32(row("id_end_requerido"), CultureInfo.InvariantCulture)
                ' A requirement with no active report-link row cannot be linked here and is skipped.
                If IsDBNull(row("id_end_requerido_r_i")) Then Continue For
                Dim idEndRI As Integer = Convert.ToInt32(row("id_end_requerido_r_i"), CultureInfo.InvariantCulture)

                endRequeridosIn.Add(idEndRequerido.ToString(CultureInfo.InvariantCulture))

                Dim sectoresCsv As String = If(IsDBNull(row("id_end_sector")), "", row("id_end_sector").ToString()).Trim()
                ' With a specific RX sector but no row for it yet, a new sector row is queued at
                ' resultado 0. Its id only exists after insertion, so the link and result are
                ' applied through the follow-up query below.
                If sectoresCsv.Length = 0 AndAlso idSectorRx >= 0 Then
                    lista_sectores_r_i.Add(New Hashtable From {
                        {"id_end_requerido", idEndRequerido},
                        {"id_sector_rx", idSectorRx},
                        {"resultado", 0},
                        {"e_crear", authId},
                        {"f_crear", Now}
                    })
                ElseIf sectoresCsv.Length > 0 Then
                    Dim listaS = sectoresCsv.Split(","c)
                    For Each s In listaS
                        Dim idEndSector = s.Trim()
                        If idEndSector.Length = 0 Then Continue For
                        lista_sectores_update.Add(New Hashtable From {
                            {"id_end_sector", idEndSector},
                            {"id_end_requerido_r_i", idEndRI},
                            {"resultado", resultado},
                            {"e_crear", authId},
                            {"f_crear", Now}
                        })
                    Next
                End If

                ' A link row is assigned to this report and closed only when it has no report yet,
                ' so a link already tied to a report keeps it.
                If IsDBNull(row("id_end_informe")) Then
                    lista_r_i.Add(New Hashtable From {
                        {"id_end_requerido_r_i", idEndRI},
                        {"id_end_informe", idInforme},
                        {"cerrado", "1"},
                        {"e_crear", authId},
                        {"f_crear", Now}
                    })
                End If
            Next

            If lista_sectores_r_i.Count > 0 Then
                ' The new sector rows are inserted first so they can be selected back with their
                ' generated ids.
                Await funciones.returning_update_multiple(lista_sectores_r_i, "gstpr_wm_end_sectores", "id_end_sector", dt_aux, ProcInformeEndRemesa)
                Dim idRequeridos = lista_sectores_r_i.Select(Function(h) CInt(h("id_end_requerido"))).Distinct().ToList()

                ' This selects unlinked rows at resultado 0 for this RX sector, among the
                ' requirements that just got new rows. Those rows then get the same link and
                ' result as the existing sectors.
                Dim sqlSectoresUpdate = "SELECT id_end_sector, id_end_requerido FROM gstpr_wm_end_sectores " &
                                        "WHERE f_eliminar IS NULL AND id_end_requerido_r_i IS NULL AND resultado = 0 " &
                                        "AND id_sector_rx = " & idSectorRx.ToString(CultureInfo.InvariantCulture) &
                                        " AND id_end_requerido IN (" & String.Join(",", idRequeridos.Select(Function(x) x.ToString(CultureInfo.InvariantCulture))) & ")"
                Dim dtSectoresUpdate As DataTable = funciones.Consulta_datatable(sqlSectoresUpdate)
                If dtSectoresUpdate IsNot Nothing Then
                    For Each row As DataRow In dtSectoresUpdate.Rows
                        Dim idEndRequerido As Integer = Convert.ToInt32(row("id_end_requerido"), CultureInfo.InvariantCulture)
                        ' The link id comes from the first query's row for the same requirement.
                        ' FirstOrDefault yields 0 when nothing matches, and the check below skips
                        ' such rows.
                        Dim idEndRI As Integer = (From rr As DataRow In dt.AsEnumerable() Where Convert.ToInt32(rr("id_end_requerido"), CultureInfo.InvariantCulture) = idEndRequerido Select Convert.ToInt32(rr("id_end_requerido_r_i"), CultureInfo.InvariantCulture)).FirstOrDefault()
                        If idEndRI > 0 Then
                            lista_sectores_update.Add(New Hashtable From {
                                {"id_end_sector", row("id_end_sector")},
                                {"id_end_requerido_r_i", idEndRI},
                                {"resultado", resultado},
                                {"e_crear", authId},
                                {"f_crear", Now}
                            })
                        End If
                    Next
                End If
            End If

            If lista_r_i.Count > 0 Then
                Await funciones.update_manteniendo_historico(lista_r_i, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", ProcInformeEndRemesa)
            End If

            ' Sector results must be written before the release query below, because that query
            ' counts the sectors with a stored resultado 1.
            If lista_sectores_update.Count > 0 Then
                Await funciones.update_manteniendo_historico(lista_sectores_update, "gstpr_wm_end_sectores", "id_end_sector", ProcInformeEndRemesa)
            End If

            ' Only requirements with an active link row are checked for release. If none had one,
            ' joint states are left untouched.
            If endRequeridosIn.Count = 0 Then
                Return (hayError, "")
            End If

            ' Cerrar estado de unión cuando todos los END requeridos están liberados
            sql = "WITH r AS " &
                  "(SELECT e.id_estado_union, e.id_estado_ensayo, req.id_end_requerido, req.id_union " &
                  "FROM gstpr_wm_datos_estados_union AS e " &
                  "LEFT JOIN gstpr_wm_end_requeridos AS req ON req.id_union = e.id_union AND req.f_eliminar IS NULL " &
                  "WHERE e.f_eliminar IS NULL AND req.id_end_requerido IN (" & String.Join(",", endRequeridosIn) & ")) " &
                  "SELECT s.id_end_requerido, r.id_union, r.id_estado_union, IF(COUNT(DISTINCT IF(s.resultado = 1, s.id_sector_rx, NULL)) = COUNT(DISTINCT s.id_sector_rx), 1, 0) AS liberado " &
                  "FROM gstpr_wm_end_sectores AS s " &
                  "INNER JOIN r ON r.id_end_requerido = s.id_end_requerido " &
                  "WHERE s.f_eliminar IS NULL AND s.id_end_requerido IN (" & String.Join(",", endRequeridosIn) & ") " &
                  "GROUP BY s.id_end_requerido, r.id_union, r.id_estado_union"
            ' liberado is 1 when every distinct RX sector of a requirement has a row with
            ' resultado 1. For example, rx 3 at 1 and rx 4 at 0 give 1 of 2, so 0; once rx 4
            ' stores 1 it becomes 2 of 2, so 1. Requirements with no active sector rows drop out
            ' because of the inner join.
            Dim dt_liberados As DataTable = funciones.Consulta_datatable(sql)
            Dim listaEndLiberados As New List(Of Hashtable)
            Dim listaEstadosUniones As New List(Of Hashtable)

            For Each row As DataRow In dt_liberados.Rows
                Dim liberadoEnd As Integer = Convert.ToInt32(row("liberado"), CultureInfo.InvariantCulture)
                If liberadoEnd <> 1 Then
                    ' Any unreleased requirement clears the returned flag, even if other
                    ' requirements in the same call are released. Its joint is set to test state
                    ' 5.
                    hayError = False
                    listaEstadosUniones.Add(New Hashtable From {{"id_estado_union", row("id_estado_union")}, {"id_union", row("id_union")}, {"id_estado_ensayo", 5}, {"e_crear", authId}, {"f_crear", Now}})
                    Continue For
                End If
                ' Released requirements are marked liberado "1" in gstpr_wm_end_requeridos.
                listaEndLiberados.Add(New Hashtable From {
                                     {"id_end_requerido", row("id_end_requerido")},
                                     {"liberado", "1"},
                                     {"e_crear", authId},
                                     {"f_crear", Now}
                                 })
                ' Joints of released requirements change their test state to 6 or 5 depending on
                ' the input resultado; the others get 5 above, as in Ensayos.
                listaEstadosUniones.Add(New Hashtable From {
                                        {"id_estado_union", row("id_estado_union")},
                                        {"id_union", row("id_union")},
                                        {"id_estado_ensayo", idEstadoEnsayo},
                                        {"e_crear", authId},
                                        {"f_crear", Now}
                                    })
            Next

            If listaEndLiberados.Count > 0 Then
                Await funciones.update_manteniendo_historico(listaEndLiberados, "gstpr_wm_end_requeridos", "id_end_requerido", ProcInformeEndRemesa)
            End If

            If listaEstadosUniones.Count > 0 Then
                ' A joint with several requirements gets one state entry per requirement. The list
                ' can therefore hold both 5 and the idEstadoEnsayo value for the same
                ' id_estado_union.
                Await funciones.update_manteniendo_historico(listaEstadosUniones, "gstpr_wm_datos_estados_union", "id_estado_union", ProcInformeEndRemesa)
            End If

            Return (hayError, "")
        Catch ex As Exception
            ' Errors from the queries or writes land here. Writes already awaited are not rolled
            ' back by this function, and the flag is returned as it stood when the exception
            ' occurred.
            Return (hayError, ex.Message)
        End Try
    End Function

End Module
