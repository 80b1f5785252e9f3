' These functions put union/END pairs into test remesas, move an ensayo group to another carrier
' union, and reassign selected pairs to another remesa. MarcarYRemesaAsync runs the marking helper
' first and then AnadirUnionEndRemesaAsync, so the add step finds a required-END row through
' id_end_requerido. Writes go through funciones as lists of Hashtables, tagged with an operation
' label such as "marcar_end_pe" or "cambiar_remesa_pe". Expected failures come back as message
' text, and an empty message means success.
Imports System.Globalization
Imports System.Linq

Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>
    ''' Marca END y añade el par a remesa.
    ''' </summary>
    Public Async Function AnadirUnionEndRemesaAsync(funciones As Funciones, authId As String,
                                                    idUnion As Integer, idEnd As Integer,
                                                    idRemesa As Integer) As Task(Of String)
        ' A non-positive remesa id is rejected before any database call.
        If idRemesa <= 0 Then
            Return "Seleccione una remesa."
        End If

        ' A result of zero or less means no required-END row exists for this union and END, so
        ' nothing is inserted.
        Dim idEndReq As Integer = funciones.id_end_requerido(idUnion, idEnd)
        If idEndReq <= 0 Then
            Return "La unión no tiene el END marcado; márquelo antes de añadir a remesa."
        End If

        Try
            Dim dtReturn As New DataTable()
            ' One row links the required END to the remesa, with cerrado = 0 and the union's
            ' production id from existe_produccion_union.
            Dim listaHashRi As New List(Of Hashtable) From {
                New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_end_requerido", idEndReq},
                    {"id_end_remesa", idRemesa},
                    {"id_datos_produccion_union", funciones.existe_produccion_union(idUnion)},
                    {"cerrado", 0}
                }
            }
            ' The row is written to the r_i table keyed by id_end_requerido_r_i and labelled
            ' "marcar_end_pe".
            Await funciones.returning_update_multiple(listaHashRi, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", dtReturn, "marcar_end_pe")

            ' idUnion is an Integer formatted with the invariant culture, so the concatenated SQL
            ' holds plain digits; only rows with no f_eliminar are loaded.
            Dim dt As DataTable = funciones.Consulta_datatable(
                "SELECT id_estado_union, id_union FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union = " & idUnion.ToString(CultureInfo.InvariantCulture))
            Dim listaHashUnion As New List(Of Hashtable)
            For Each row As DataRow In dt.Rows
                ' Each live state row of the union is rewritten with id_estado_ensayo = 3 through
                ' update_manteniendo_historico; for example, a union with two live state rows
                ' produces two hashtables.
                listaHashUnion.Add(New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_union", row("id_union")},
                    {"id_estado_union", row("id_estado_union")},
                    {"id_estado_ensayo", 3}
                })
            Next
            ' A union with no live state rows skips the history update entirely.
            If listaHashUnion.Count > 0 Then
                Await funciones.update_manteniendo_historico(listaHashUnion, "gstpr_wm_datos_estados_union", "id_estado_union", "marcar_end_pe")
            End If

            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Marca el END de la unión y, si indicamos remesa, añade el par enseguida.
    ''' </summary>
    Public Async Function MarcarYRemesaAsync(funciones As Funciones, authId As String,
                                             idUnion As Integer, idEnd As Integer,
                                             idRemesa As Integer) As Task(Of String)
        ' Marking must succeed first; any non-blank message stops before the remesa insert.
        Dim errMarc As String = Await AsegurarMarcadoUnionEndParaRemesaAsync(funciones, authId, idUnion, idEnd)
        If Not String.IsNullOrWhiteSpace(errMarc) Then Return errMarc
        ' idRemesa is only checked inside AnadirUnionEndRemesaAsync, so a zero remesa still runs
        ' the marking step and then returns "Seleccione una remesa.".
        Return Await AnadirUnionEndRemesaAsync(funciones, authId, idUnion, idEnd, idRemesa)
    End Function

    ''' <summary>
    ''' Cambia la unión portadora sobre la que cuelga el grupo de ensayo.
    ''' Si la portadora destino ya está en una remesa abierta, la operación se deniega y la UI debe usar «Cambiar remesa».
    ''' Si está sin remesa pero tiene END marcado, la desmarca antes.
    ''' </summary>
    Public Async Function CambiarPortadorMuestreoBatchAsync(funciones As Funciones, authId As String,
                                                           idAsunto As Integer,
                                                           idUnionNueva As Integer, idEnd As Integer,
                                                           codUnionPortador As String,
                                                           Optional idUnionPortadorPreferido As Integer = 0) As Task(Of (ok As Boolean, mens As String, idUnionPortadorDestino As Integer))
        ' These guard clauses return ok = False and destination 0 before any query runs.
        If funciones Is Nothing Then Return (False, "Sin conexión.", 0)
        If idUnionNueva <= 0 OrElse idEnd <= 0 Then Return (False, "Unión o END no válidos.", 0)
        If idAsunto <= 0 Then Return (False, "Asunto no válido.", 0)

        Dim codUnion As String = (If(codUnionPortador, "")).Trim()
        ' A positive preferred id takes precedence over the code lookup; otherwise a non-empty
        ' code is resolved within idAsunto.
        Dim idUnionDestino As Integer = idUnionPortadorPreferido
        If idUnionDestino <= 0 Then
            If codUnion = "" Then Return (False, "No se identificó la unión portadora del grupo.", 0)
            idUnionDestino = BuscarIdUnionPorCodAsunto(funciones, idAsunto, codUnion)
        End If
        If idUnionDestino <= 0 Then
            Return (False, "No se encontró la unión portadora «" & If(codUnion, "?") & "» en el asunto.", 0)
        End If

        ' If the destination is already the new union, the call counts as success and nothing is
        ' changed.
        If idUnionDestino = idUnionNueva Then
            Return (True, "", idUnionDestino)
        End If

        ' When the id came from the preferred parameter, the code may be blank; it is fetched only
        ' for the message text, and a failed query leaves it blank.
        If String.IsNullOrWhiteSpace(codUnion) Then
            Try
                codUnion = funciones.Consulta_string(
                    "SELECT cod_union FROM gstpr_wm_uniones WHERE id_union = " &
                    idUnionDestino.ToString(CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL LIMIT 1",
                    "cod_union").Trim()
            Catch
            End Try
        End If

        ' Comprobamos remesa de la portadora destino: si ya está en remesa abierta, abortamos.
        Dim idEndReqDestino As Integer = funciones.id_end_requerido(idUnionDestino, idEnd)
        ' The remesa check and the unmarking happen only when the destination has a required-END
        ' row for this END; a zero result skips both.
        If idEndReqDestino > 0 Then
            If funciones.existe_end_requerido_r_i(0, idEndReqDestino) Then
                Return (False,
                        "La portadora «" & codUnion & "» ya está en remesa. Quítela de remesa o use «Cambiar remesa» antes de cambiar la portadora del grupo.",
                        idUnionDestino)
            End If
            ' Sin remesa pero con END marcado: desmarcar
            DesmarcarEndUnionSinRemesa(funciones, authId, idUnionDestino, idEnd)
        End If

        ' The new union is marked only after the destination's state has been checked or cleared,
        ' and a marking error returns ok = False with the destination id.
        Dim errM As String = Await AsegurarMarcadoUnionEndParaRemesaAsync(funciones, authId, idUnionNueva, idEnd)
        If Not String.IsNullOrWhiteSpace(errM) Then Return (False, errM, idUnionDestino)

        ' A failure moving the group to the new carrier is returned as an error. The later steps
        ' each have their own Try, so a failure in one still lets the rest run and the method
        ' still reports success.
        Try
            ' The batch update receives the destination id before the new union id, both scoped to
            ' idAsunto and idEnd.
            ActualizarIdUnionEnsayoBatch(funciones, authId, idAsunto, idEnd, idUnionDestino, idUnionNueva)
        Catch ex As Exception
            Return (False, ex.Message, idUnionDestino)
        End Try
        Try
            ' These procedures run only after the group move has succeeded; the second one is
            ' scoped to idAsunto.
            funciones.ejecutar_insert("CALL asignar_etiquetas_batch();")
        Catch
        End Try
        Try
            funciones.ejecutar_insert(
                "CALL sp_cache_backlog_union_patch_batch(" & idAsunto.ToString(CultureInfo.InvariantCulture) & ");")
        Catch
        End Try
        Try
            ' Both the previous and the new carrier are passed, so the cache for each union is
            ' patched.
            PorcentajeEndCacheBacklog.PatchEstado(idAsunto, New Integer() {idUnionDestino, idUnionNueva})
        Catch
        End Try

        ' The destination id is returned so the caller knows which union was the previous carrier.
        Return (True, "", idUnionDestino)
    End Function

    ''' <summary>
    ''' Cambia el par (unión END, remesa) sobre el subconjunto activo del grupo.
    ''' Asigna la remesa destino a las uniones seleccionadas; ignora inactivas y cerradas.
    ''' pares.item1 = id_union, pares.item2 = id_end.
    ''' </summary>
    Public Async Function CambiarRemesaUnionesAsync(funciones As Funciones, authId As String,
                                                   pares As IEnumerable(Of (idUnion As Integer, idEnd As Integer)),
                                                   idRemesaDestino As Integer,
                                                   Optional idEndEsperado As Integer = 0,
                                                   Optional ubicacionFs As String = "",
                                                   Optional idInspector As Integer = 0) As Task(Of (cambiadas As Integer, omitidas As Integer, mens As String))
        ' Any exception in the body returns (0, 0, message), and counts gathered so far are
        ' discarded.
        Try
            If idRemesaDestino <= 0 Then Return (0, 0, "Seleccione la remesa destino.")
            ' Compatibility with idEndEsperado and ubicacionFs is checked once for the destination
            ' remesa, before any pair is read.
            If Not RemesaCompatibleMarcaje(funciones, idRemesaDestino, idEndEsperado, ubicacionFs) Then
                Return (0, 0, "La remesa destino no coincide con el tipo END o ubicación Campo/Taller.")
            End If

            ' A Nothing sequence becomes an empty list and is reported as no selection.
            Dim paresList As List(Of (Integer, Integer)) = If(pares, Enumerable.Empty(Of (Integer, Integer))()).ToList()
            If paresList.Count = 0 Then Return (0, 0, "No hay uniones seleccionadas.")

            ' Per-pair lookups are loaded once and keyed by ClaveParUnionEnd, so the loop runs no
            ' queries.
            Dim prefetch = CargarContextoCambiarRemesa(funciones, paresList)
            Dim hayParaActualizar As New List(Of Hashtable)
            Dim hayParaInsertar As New List(Of Integer)
            Dim nombresParaInsertar As New List(Of String)
            Dim omitidas As Integer = 0

            ' The inspector is written only when a positive id is given and the schema check
            ' reports the column is available.
            Dim sincronizarInsp As Boolean =
                idInspector > 0 AndAlso PorcentajeEndRemesaInspectores.EsquemaInspectorEnRiDisponible()

            For Each par In paresList
                If par.Item1 <= 0 OrElse par.Item2 <= 0 Then
                    omitidas += 1
                    Continue For
                End If

                Dim clave As String = ClaveParUnionEnd(par.Item1, par.Item2)
                Dim idEndReq As Integer = 0
                ' A pair without a required-END row cannot be placed in a remesa and is counted as
                ' omitted.
                If Not prefetch.RequeridoPorPar.TryGetValue(clave, idEndReq) OrElse idEndReq <= 0 Then
                    omitidas += 1
                    Continue For
                End If

                Dim liberado As Boolean = False
                If prefetch.LiberadoPorPar.TryGetValue(clave, liberado) AndAlso liberado Then
                    omitidas += 1
                    Continue For
                End If

                Dim [rem] As (idEndRi As Integer, idRemesa As Integer)
                ' A pair that already has an r_i row with a remesa is updated in place. For
                ' example, a pair in remesa 7 with destination 7 is omitted, while destination 9
                ' rewrites the row to 9.
                If prefetch.RiRemesaPorPar.TryGetValue(clave, [rem]) AndAlso [rem].idEndRi > 0 AndAlso [rem].idRemesa > 0 Then
                    If [rem].idRemesa = idRemesaDestino Then
                        omitidas += 1
                        Continue For
                    End If
                    Dim hRi = New Hashtable From {
                        {"id_end_requerido_r_i", [rem].idEndRi},
                        {"id_end_remesa", idRemesaDestino},
                        {"e_crear", authId},
                        {"f_crear", Now}
                    }
                    If sincronizarInsp Then hRi("id_inspector") = idInspector
                    hayParaActualizar.Add(hRi)
                Else
                    ' A pair without an r_i row becomes an insert, and its union id is kept as
                    ' text for the later state update.
                    hayParaInsertar.Add(idEndReq)
                    nombresParaInsertar.Add(par.Item1.ToString(CultureInfo.InvariantCulture))
                End If
            Next

            Dim cambiadas As Integer = 0

            If hayParaActualizar.Count > 0 Then
                ' Each updated row counts as one change.
                Await funciones.update_manteniendo_historico(hayParaActualizar, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", "cambiar_remesa_pe")
                cambiadas += hayParaActualizar.Count
            End If

            If hayParaInsertar.Count > 0 Then
                ' Duplicate required-END ids are inserted once; for example, the same pair
                ' selected twice yields one insert.
                Dim idsEndReq As List(Of Integer) = hayParaInsertar.Distinct().ToList()
                Dim insertadas As Integer = Await InsertarRequeridosRemesaBulkAsync(funciones, authId, idsEndReq,
                    idRemesaDestino, "cambiar_remesa_pe", idInspector)
                ' The unions get state 3 only when at least one row was inserted.
                If insertadas > 0 Then
                    Await ActualizarEstadoEnsayoUnionesAsync(funciones, authId,
                        nombresParaInsertar.Distinct().ToList(), 3, "cambiar_remesa_pe")
                    cambiadas += insertadas
                Else
                    ' If nothing was inserted, every distinct required-END id counts as omitted.
                    omitidas += idsEndReq.Count
                End If
            End If

            ' The explanatory message appears only when something was omitted; for example, three
            ' pairs already in the destination return (0, 3, message).
            If cambiadas = 0 Then
                Return (0, omitidas, If(omitidas > 0,
                            "Ninguna unión puede cambiar de remesa (requiere remesa abierta sin informe o ensayo marcado).",
                            ""))
            End If
            ' Partial success returns both counts with an empty message.
            Return (cambiadas, omitidas, "")
        Catch ex As Exception
            Return (0, 0, ex.Message)
        End Try
    End Function

End Module
