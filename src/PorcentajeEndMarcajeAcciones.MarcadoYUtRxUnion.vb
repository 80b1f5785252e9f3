' Marks an END for remittance on a union and stores, replaces or clears a per-union Rx/PAUT
' override. Both functions check their input first and return a message string, where an empty
' string means success. Exceptions from the main database work are caught and returned as their
' message. After each write, follow-up technique calls run inside an empty Catch, so a failure
' there never changes the returned result. The override function picks one of three paths: clear,
' update the existing row, or insert a new one.
Imports JalnoVio.PorcentajeEndLiberacionTipos

Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>
    ''' Without a required END for the pair, the whole marking is handed to MarcarUnionEndAsync and
    ''' its message is returned. Otherwise the required END id is resolved, and any missing sector
    ''' rows for it are inserted.
    ''' </summary>
    Public Async Function AsegurarMarcadoUnionEndParaRemesaAsync(funciones As Funciones, authId As String, idUnion As Integer, idEnd As Integer) As Task(Of String)
        If idUnion <= 0 OrElse idEnd <= 0 Then Return "Unión o END no válidos."
        If Not funciones.existe_diametro_union(idUnion) Then Return "La unión no tiene diámetro válido; no se puede marcar el END."
        Dim idEndRequerido As Integer
        If funciones.existe_end_requerido(idUnion, idEnd) Then
            idEndRequerido = funciones.id_end_requerido(idUnion, idEnd)
            If idEndRequerido <= 0 Then Return "No se pudo resolver el END requerido."
            ' An existing remittance record for this required END stops the call, so the END is
            ' not marked twice. Moving it is left to the change-remittance action.
            If funciones.existe_end_requerido_r_i(0, idEndRequerido) Then
                Return "El END ya está en remesa en esta unión. Use «Cambiar remesa» si debe moverla."
            End If
        Else
            ' The sector insertion below only runs when a required END already exists.
            Return Await MarcarUnionEndAsync(funciones, authId, idUnion, idEnd)
        End If

        Try
            Dim dtResultado As New DataTable
            ' The query gives one row per matching required END. IFNULL puts sector 1 in place
            ' when the union's diameter has no sector with matching plates. For example, an
            ' unmatched diameter yields id_sector_rx = 1, so every row gets a sector.
            Dim dtEndRequeridos As DataTable = funciones.Consulta_datatable(
                "SELECT u.id_union, r.id_end_requerido, IFNULL(x.id_sector_rx, 1) AS id_sector_rx " &
                "FROM gstpr_wm_uniones u " &
                "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales c ON c.id_union=u.id_union AND c.f_eliminar IS NULL " &
                "LEFT JOIN gstpr_iso_diametros d ON d.id_diametro=c.diametro " &
                "LEFT JOIN gstpr_wm_sectores_rx x ON x.placas=d.placas " &
                "LEFT JOIN gstpr_wm_end_requeridos r ON r.id_union=u.id_union AND r.f_eliminar IS NULL " &
                "WHERE u.f_eliminar IS NULL AND r.id_end_requerido = " & idEndRequerido.ToString(Globalization.CultureInfo.InvariantCulture))
            Dim objetos As New List(Of Hashtable)
            For Each dr As DataRow In dtEndRequeridos.Rows
                Dim idSectorRx As Integer = Convert.ToInt32(dr("id_sector_rx"), Globalization.CultureInfo.InvariantCulture)
                Dim idEndSector As String = funciones.Consulta_string(
                    "SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL " &
                    "AND id_end_requerido = " & idEndRequerido.ToString(Globalization.CultureInfo.InvariantCulture) &
                    " AND id_sector_rx = " & idSectorRx.ToString(Globalization.CultureInfo.InvariantCulture), "id_end_sector")
                ' A live sector row for this (required END, sector) pair is skipped, so calling
                ' again adds no duplicates.
                If Not String.IsNullOrWhiteSpace(idEndSector) Then Continue For
                objetos.Add(New Hashtable From {
                    {"e_crear", authId}, {"f_crear", Now()}, {"id_end_requerido", dr("id_end_requerido")}, {"id_sector_rx", dr("id_sector_rx")}, {"resultado", 0}
                })
            Next
            ' Writes only when there is at least one new row. dtResultado receives the returned
            ' rows but is not read afterwards.
            If objetos.Count > 0 Then Await funciones.returning_update_multiple(objetos, "gstpr_wm_end_sectores", "id_end_sector", dtResultado, "marcar_end_pe")
            ' Technique sync runs even when nothing was inserted.
            Try
                SyncTecnicaRxTrasMarcar(funciones, idUnion, idEnd, authId)
            Catch : End Try
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' A Nothing or blank valor means clear the override. Text that does not normalize to a value
    ''' is rejected.
    ''' </summary>
    Public Async Function GuardarUtRxOverrideUnionAsync(funciones As Funciones, authId As String, idUnion As Integer, valor As String) As Task(Of String)
        If idUnion <= 0 Then Return "Unión no válida."
        Dim normalizado As String = NormalizarValorUtRxOverride(valor)
        ' For example, "   " trims to "" and is treated as a clear request, not as an error.
        If valor IsNot Nothing AndAlso valor.Trim() <> "" AndAlso normalizado = "" Then _
            Return "Valor Rx/PAUT no válido (use Rx o PAUT)."
        ' Only PAUT is checked: SW-type and workshop unions refuse it, while Rx is accepted for
        ' them.
        If normalizado = "PAUT" AndAlso Not funciones Is Nothing Then
            If PorcentajeEndLiberacionConsultas.FiltrarIdsUnionTipoSw(funciones, New Integer() {idUnion}).Count > 0 Then _
                Return "Las uniones de tipo SW siempre son Rx; no se puede forzar PAUT."
            If PorcentajeEndLiberacionConsultas.FiltrarIdsUnionTaller(funciones, New Integer() {idUnion}).Count > 0 Then _
                Return "En taller la técnica radiografía es siempre Rx; no se puede forzar PAUT."
        End If

        Try
            Dim dtCurr As DataTable = funciones.Consulta_datatable(
                "SELECT id_ut_rx_override, end_ut_rx FROM " & TablaUtRxOverride &
                " WHERE f_eliminar IS NULL AND id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture))

            ' Clearing with no live rows is a no-op. authId must parse as an integer because it
            ' goes into the UPDATE as a number. Each live row is soft-deleted by setting
            ' f_eliminar.
            If normalizado = "" Then
                If dtCurr.Rows.Count = 0 Then Return ""
                Dim idAutor As Long
                If Not Long.TryParse(authId, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idAutor) Then Return "Usuario no válido."
                For Each dr As DataRow In dtCurr.Rows
                    funciones.ejecutar_update("UPDATE " & TablaUtRxOverride & " SET f_eliminar = NOW(), e_eliminar = " &
                        idAutor.ToString(Globalization.CultureInfo.InvariantCulture) & " WHERE id_ut_rx_override = " & Convert.ToInt32(dr("id_ut_rx_override"), Globalization.CultureInfo.InvariantCulture).ToString(Globalization.CultureInfo.InvariantCulture))
                Next
                Try
                    ' The stored technique is reset with Nothing. The effective technique is then
                    ' read back, because without an override it comes from elsewhere, and that
                    ' value drives the sync and cache patch.
                    PorcentajeEndTecnicaRx.GuardarTecnicaUnion(funciones, idUnion, Nothing, Nothing, authId)
                    Dim tecLiberar As String = LeerTecnicaEfectivaUnion(funciones, idUnion)
                    PorcentajeEndTecnicaRx.SyncTecnicaRequeridosUnion(funciones, idUnion, tecLiberar)
                    PorcentajeEndTecnicaRx.PatchCacheTecnicaUnion(funciones, idUnion, tecLiberar)
                Catch : End Try
                Return ""
            End If

            ' Only the first live row's value is compared. If it matches the new value ignoring
            ' case, nothing is written.
            If dtCurr.Rows.Count > 0 Then
                Dim valActual As String = Convert.ToString(dtCurr.Rows(0)("end_ut_rx"), Globalization.CultureInfo.InvariantCulture).Trim()
                If String.Equals(valActual, normalizado, StringComparison.OrdinalIgnoreCase) Then Return ""
                Dim objetosUpd As New List(Of Hashtable)
                For Each dr As DataRow In dtCurr.Rows
                    objetosUpd.Add(New Hashtable From {
                        {"id_ut_rx_override", Convert.ToInt32(dr("id_ut_rx_override"), Globalization.CultureInfo.InvariantCulture)},
                        {"e_crear", authId}, {"f_crear", Now()},
                        {"id_union", idUnion},
                        {"end_ut_rx", normalizado}
                    })
                Next
                ' Every live override row gets the new value through the history-keeping update.
                Await funciones.update_manteniendo_historico(objetosUpd, TablaUtRxOverride, "id_ut_rx_override", "ut_rx_override_pe")
                Try
                    PorcentajeEndTecnicaRx.GuardarTecnicaUnion(funciones, idUnion, Nothing, normalizado, authId)
                    PorcentajeEndTecnicaRx.SyncTecnicaRequeridosUnion(funciones, idUnion, normalizado)
                    PorcentajeEndTecnicaRx.PatchCacheTecnicaUnion(funciones, idUnion, normalizado)
                Catch : End Try
                Return ""
            End If

            ' No live override exists, so a single new row is inserted and the same three
            ' technique steps follow.
            Dim dt As New DataTable
            Dim objetos As New List(Of Hashtable)
            objetos.Add(New Hashtable From {
                {"e_crear", authId}, {"f_crear", Now()},
                {"id_union", idUnion}, {"end_ut_rx", normalizado}
            })
            Await funciones.returning_update_multiple(objetos, TablaUtRxOverride, "id_ut_rx_override", dt, "ut_rx_override_pe")
            Try
                PorcentajeEndTecnicaRx.GuardarTecnicaUnion(funciones, idUnion, Nothing, normalizado, authId)
                PorcentajeEndTecnicaRx.SyncTecnicaRequeridosUnion(funciones, idUnion, normalizado)
                PorcentajeEndTecnicaRx.PatchCacheTecnicaUnion(funciones, idUnion, normalizado)
            Catch : End Try
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Module
