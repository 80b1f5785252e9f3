' Saves per-union Rx/PAUT technique overrides, records OK without report on required rows, and
' assigns a welder and WPS to a union, with every function returning error text instead of
' throwing. The override function filters the union ids and reads the live override rows. It then
' either soft-deletes them and recomputes the effective technique, or updates changed rows and
' inserts missing ones. After that it aligns each union's technique and its required rows, and
' patches the technique cache only for unions that aligned without error. The OK function first
' makes sure the required rows exist, then reloads them by id and writes the OK date on those
' without an accepted report.
Imports System.Globalization

Partial Public Module PorcentajeEndMarcajeAcciones

    ' =========================================================================
    ' Marcaje POR Requerido: 1 fila = 1 Requerido (definición) en
    ' gstpr_wm_end_requeridos. Todas las acciones (Rx, Retjunta, PWHT, ...)
    ' aplican al requerido concreto, no a la unión+end de forma global.
    ' =========================================================================

    Public Async Function GuardarUtRxOverrideUnionesAsync(funciones As Funciones, authId As String,
                                                          idUniones As IEnumerable(Of Integer),
                                                          valor As String) As Task(Of String)
        ' A null list returns the same empty string as a successful save, while a list with no
        ' positive ids returns a message.
        If idUniones Is Nothing Then Return ""

        ' Non-positive ids are dropped and duplicates collapsed, so {5, 0, 5, -2, 7} becomes {5,
        ' 7} and each union is handled once.
        Dim uniones As List(Of Integer) = idUniones.Where(Function(x) x > 0).Distinct().ToList()
        If uniones.Count = 0 Then Return "No hay uniones válidas."

        Dim valorNorm As String = NormalizarValorUtRxOverride(valor)
        ' Nothing or blank input normalizes to "" and means removing the override; only non-blank
        ' text that does not normalize is rejected.
        If valor IsNot Nothing AndAlso valor.Trim() <> "" AndAlso valorNorm = "" Then
            Return "Valor Rx/PAUT no válido (use Rx o PAUT)."
        End If

        ' Validacion: en uniones SW la tecnica es siempre Rx; en uniones de Taller
        ' los end UT siempre son radiografia (Rx). Estas uniones no admiten forzar PAUT.
        If valorNorm = "PAUT" AndAlso funciones IsNot Nothing Then
            ' SW unions are removed from the set without a message, so for {5, 7} with 7 being SW
            ' the save goes on with {5}; an error is returned only when nothing remains.
            Dim idsSw As HashSet(Of Integer) = PorcentajeEndLiberacionConsultas.FiltrarIdsUnionTipoSw(funciones, uniones)
            If idsSw.Count > 0 Then
                uniones = uniones.Where(Function(x) Not idsSw.Contains(x)).ToList()
                If uniones.Count = 0 Then Return "Las uniones de tipo SW siempre son Rx; no se puede forzar PAUT."
            End If

            ' The Taller filter runs on the list already reduced by the SW filter.
            Dim idsTaller As HashSet(Of Integer) = PorcentajeEndLiberacionConsultas.FiltrarIdsUnionTaller(funciones, uniones)
            If idsTaller.Count > 0 Then
                uniones = uniones.Where(Function(x) Not idsTaller.Contains(x)).ToList()
                If uniones.Count = 0 Then Return "En taller la técnica radiografía es siempre Rx; no se puede forzar PAUT."
            End If
        End If

        Try
            ' The list is non-empty here, so the IN clause always has at least one
            ' invariant-culture id.
            Dim idsStr As String = String.Join(",", uniones.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
            ' Se lee el override actual de cada unión.
            Dim dtOver As DataTable = funciones.Consulta_datatable(
                "SELECT id_ut_rx_override, id_union, end_ut_rx FROM DodoM_porcentaje_end_ut_rx_override" &
                " WHERE f_eliminar IS NULL AND id_union IN (" & idsStr & ")")
            ' The map is keyed by union, so if a union has several live rows, the last one read is
            ' kept.
            Dim mapaOver As New Dictionary(Of Integer, (idOver As Integer, valor As String))()
            For Each rw As DataRow In dtOver.Rows
                mapaOver(Convert.ToInt32(rw("id_union"), CultureInfo.InvariantCulture)) =
                    (Convert.ToInt32(rw("id_ut_rx_override"), CultureInfo.InvariantCulture),
                     Convert.ToString(rw("end_ut_rx"), CultureInfo.InvariantCulture).Trim())
            Next

            If valorNorm = "" Then
                ' Quitar el forzado: borra el Override y resuelve la tecnica del end
                ' sin marca (la cadena normal).
                Dim unionesQuitadas As New List(Of Integer)()
                For Each idUnion As Integer In uniones
                    Dim overEx As (idOver As Integer, valor As String) = Nothing
                    ' Unions with no live override still go through the technique recomputation
                    ' below.
                    If mapaOver.TryGetValue(idUnion, overEx) Then
                        funciones.ejecutar_update("UPDATE DodoM_porcentaje_end_ut_rx_override" &
                                   " SET f_eliminar = NOW(), e_eliminar = '" & If(authId, "").Replace("\", "\\").Replace("'", "''") & "'" &
                                   " WHERE id_ut_rx_override = " & overEx.idOver.ToString(CultureInfo.InvariantCulture))
                    End If
                    Try
                        ' Passing Nothing clears the forced technique. The effective value is then
                        ' read back and pushed to the union's required rows.
                        PorcentajeEndTecnicaRx.GuardarTecnicaUnion(funciones, idUnion, Nothing, Nothing, authId)
                        Dim valS As String = ConsultarTecnicaEfectivaUnion(funciones, idUnion)
                        PorcentajeEndTecnicaRx.SyncTecnicaRequeridosUnion(funciones, idUnion, valS)
                        unionesQuitadas.Add(idUnion)
                    Catch
                        ' Indiferente si esta union aun no existia.
                    End Try
                Next
                ' The cache is patched with Nothing only for unions whose recomputation did not
                ' throw.
                PorcentajeEndTecnicaRx.PatchCacheTecnicaUniones(funciones, unionesQuitadas, Nothing)
                Return ""
            End If

            Dim updates As New List(Of Hashtable)()
            Dim inserts As New List(Of Hashtable)()
            For Each idUnion As Integer In uniones
                Dim overEx As (idOver As Integer, valor As String) = Nothing
                If mapaOver.TryGetValue(idUnion, overEx) Then
                    ' The comparison ignores case, so a stored "paut" against a new "PAUT" causes
                    ' no write.
                    If Not String.Equals(overEx.valor, valorNorm, StringComparison.OrdinalIgnoreCase) Then
                        ' The existing override id is the key column passed to
                        ' update_manteniendo_historico, so the row is updated in place rather than
                        ' duplicated.
                        updates.Add(New Hashtable() From {
                            {"id_ut_rx_override", overEx.idOver},
                            {"e_crear", authId},
                            {"f_crear", Now},
                            {"id_union", idUnion},
                            {"end_ut_rx", valorNorm}
                        })
                    End If
                Else
                    inserts.Add(New Hashtable() From {
                        {"e_crear", authId},
                        {"f_crear", Now},
                        {"id_union", idUnion},
                        {"end_ut_rx", valorNorm}
                    })
                End If
            Next

            ' Updates are written before inserts, and both are written before any alignment
            ' starts.
            If updates.Count > 0 Then
                Await funciones.update_manteniendo_historico(
                    updates, TablaUtRxOverride, "id_ut_rx_override", "ut_rx_override_pe")
            End If
            If inserts.Count > 0 Then
                Dim dtIns As New DataTable()
                Await funciones.returning_update_multiple(
                    inserts, TablaUtRxOverride, "id_ut_rx_override", dtIns, "ut_rx_override_pe")
            End If

            ' Each union is aligned on its own. A failure skips only that union and keeps it out
            ' of the cache patch. The overrides are already saved, and the first error is returned.
            Dim unionesAlineadas As New List(Of Integer)()
            ' An empty string at the end means every union aligned.
            Dim errAlineado As String = ""
            ' Alinea la técnica de cada unión y de sus requeridos con el override.
            For Each idUnion As Integer In uniones
                ' Each union has its own Try, so one failure does not stop the others.
                Try
                    PorcentajeEndTecnicaRx.GuardarTecnicaUnion(funciones, idUnion, Nothing,
                        If(valorNorm = "", Nothing, valorNorm), authId)
                    Dim valS As String = If(valorNorm <> "", valorNorm, LeerTecnicaEfectivaUnion(funciones, idUnion))
                    PorcentajeEndTecnicaRx.SyncTecnicaRequeridosUnion(funciones, idUnion, valS)
                    unionesAlineadas.Add(idUnion)
                Catch exAl As Exception
                    ' Only the first message is kept. Later failures just leave their unions out
                    ' of the cache patch.
                    If errAlineado = "" Then errAlineado = exAl.Message
                End Try
            Next

            ' Refresca el cache de la técnica.
            PorcentajeEndTecnicaRx.PatchCacheTecnicaUniones(funciones, unionesAlineadas, valorNorm)

            Return errAlineado
        Catch ex As Exception
            ' An exception during the read or the writes lands here, and updates already written
            ' before a failed insert stay in place.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' OK marcaje informe (sin informe): registra OK en gstpr_wm_end_requeridos
    ''' para los requeridos sin informe aceptado. Crea los requeridos ausentes antes.
    ''' </summary>
    Public Async Function OkSinInformeEndAsync(funciones As Funciones, authId As String,
                                               items As IEnumerable(Of MarcajeItemInforme),
                                               fOk As Date) As Task(Of (insertados As Integer, err As String))
        ' A null sequence is treated as empty and gets the "no unions selected" message.
        Dim lista As List(Of MarcajeItemInforme) = If(items, Enumerable.Empty(Of MarcajeItemInforme)()).ToList()
        If lista.Count = 0 Then Return (0, "No hay uniones seleccionadas.")

        Try
            ' Item1 carries the required-row ids used for the reload, and Item2 carries an error
            ' that stops the process before any OK is written.
            Dim resReq = Await AsegurarRequeridosMarcajeAsync(funciones, authId, lista)
            If Not String.IsNullOrWhiteSpace(resReq.Item2) Then Return (0, resReq.Item2)

            Dim dt As DataTable = CargarRequeridosPorIds(funciones, resReq.Item1)
            Dim nuevos As New List(Of Hashtable)()
            For Each r As DataRow In dt.Rows
                ' Rows whose report is already accepted are skipped and do not count toward the
                ' result.
                If InformeAceptadoEnRequerido(funciones, r) Then Continue For
                ' id_union, id_end and liberado are copied unchanged from the loaded row, and
                ' v_b_ok keeps only the date part of fOk, so any time of day is dropped.
                nuevos.Add(New Hashtable() From {
                    {"id_end_requerido", r("id_end_requerido")},
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_union", r("id_union")},
                    {"id_end", r("id_end")},
                    {"liberado", r("liberado")},
                    {"v_b_ok", fOk.Date}
                })
            Next
            If nuevos.Count = 0 Then Return (0, "Ninguna fila puede registrar OK sin informe (informe aceptado o liberada).")

            ' The rows are keyed by id_end_requerido, so they match the required rows ensured
            ' above.
            Await funciones.update_manteniendo_historico(
                nuevos, "gstpr_wm_end_requeridos", "id_end_requerido", "ok_sin_informe")

            ' The count returned is the number of rows sent to the update.
            Return (nuevos.Count, "")
        Catch ex As Exception
            Return (0, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Asigna Soldador y WPS a la unión seleccionada.
    ''' </summary>
    Public Async Function ActualizarProduccionSoldadorWpsAsync(funciones As Funciones, authId As String,
                                                               idUnion As Integer, idSoldador As Integer,
                                                               idWps As Integer) As Task(Of String)
        ' The checks run in this order and the first failing one is returned, so an invalid union
        ' is reported before a missing welder.
        If idUnion <= 0 Then Return "Unión no válida."
        If idSoldador <= 0 Then Return "Seleccione un soldador."
        If idWps <= 0 Then Return "Seleccione un WPS."

        ' The synchronous ActualizarProduccionBase runs on the thread pool, and its string result
        ' is returned unchanged.
        Return Await Task.Run(Function() ActualizarProduccionBase(funciones, authId, idUnion, idSoldador, idWps))
    End Function

End Module
