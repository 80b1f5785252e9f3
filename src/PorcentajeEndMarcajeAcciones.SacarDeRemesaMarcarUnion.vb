' Two async database actions over union/END pairs, both using the supplied Funciones object for
' every query and reporting failure as returned text instead of throwing. The first filters the
' requested pairs against a prefetched context, soft-deletes the matching remesa request rows and
' their parent requirements, then updates the unions' test state. The second inserts a new END
' requirement for one union, adds one sector row per matching sector, rewrites the union's live
' state rows, then runs a sync step and a batch label procedure.
Imports System.Globalization

Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>
    ''' Returns the count of distinct request ids soft-deleted, the count of skipped pairs, the
    ''' distinct union ids whose state was updated (not remesa ids, despite the tuple name), and an
    ''' error text that is empty on success.
    ''' </summary>
    Public Async Function SacarUnionesDeRemesaMarcajeAsync(funciones As Funciones, authId As String, pares As IEnumerable(Of (idUnion As Integer, idEnd As Integer))) As Task(Of (eliminadas As Integer, omitidas As Integer, riRemesaIds As List(Of String), errorTexto As String))
        If funciones Is Nothing Then
            Return (0, 0, New List(Of String), "Funciones no inicializadas.")
        End If

        ' Drops pairs with a non-positive id and collapses duplicates by key, keeping the first;
        ' for example (5,2),(5,2),(0,3) leaves only (5,2).
        Dim listaPares As List(Of (idUnion As Integer, idEnd As Integer)) = (If(pares, Enumerable.Empty(Of (idUnion As Integer, idEnd As Integer))())).
            Where(Function(p) p.idUnion > 0 AndAlso p.idEnd > 0).
            GroupBy(Function(p) ClaveParUnionEnd(p.idUnion, p.idEnd)).
            Select(Function(g) g.First()).
            ToList()
        If listaPares.Count = 0 Then
            Return (0, 0, New List(Of String), "No hay uniones seleccionadas.")
        End If

        ' Every lookup in the loop below uses the same ClaveParUnionEnd key that this context is
        ' indexed by.
        Dim ctx As ContextoCambiarRemesaPrefetch = CargarContextoCambiarRemesa(funciones, listaPares)
        Dim riIds As New List(Of String)
        Dim requiereEnd As New List(Of String)
        Dim ensayoUnionIds As New List(Of String)
        Dim omit As Integer = 0
        For Each par In listaPares
            Dim clave As String = ClaveParUnionEnd(par.idUnion, par.idEnd)
            Dim liberado As Boolean = False
            ' Released pairs are skipped and counted as omitted.
            If ctx.LiberadoPorPar.TryGetValue(clave, liberado) AndAlso liberado Then
                omit += 1
                Continue For
            End If
            Dim riTup As (idRemesa As Integer, idRi As Integer)
            ' A pair needs both ids positive; the idRemesa value is what the first UPDATE matches
            ' against the id_end_requerido_r_i column.
            If ctx.RiRemesaPorPar.TryGetValue(clave, riTup) AndAlso riTup.idRemesa > 0 AndAlso riTup.idRi > 0 Then
                riIds.Add(riTup.idRemesa.ToString(CultureInfo.InvariantCulture))
                ensayoUnionIds.Add(par.idUnion.ToString(CultureInfo.InvariantCulture))
                Dim idReq As Integer = 0
                ' A parent requirement id is queued only when present and positive, so a pair can
                ' add a request row without queueing a parent.
                If ctx.RequeridoPorPar.TryGetValue(clave, idReq) AndAlso idReq > 0 Then
                    requiereEnd.Add(idReq.ToString(CultureInfo.InvariantCulture))
                End If
            Else
                omit += 1
            End If
        Next

        If riIds.Count = 0 Then
            ' When every pair was omitted the error text is empty, so the caller sees zero
            ' deletions without an error.
            Return (0, omit, New List(Of String), If(omit > 0, "", "Ninguna unión tiene remesa abierta sin informe."))
        End If

        Dim authIdNum As Long
        ' Parsing and re-formatting the id ensures only digits are concatenated into the SQL
        ' below.
        If Not Long.TryParse(authId, NumberStyles.Integer, CultureInfo.InvariantCulture, authIdNum) Then
            Return (0, omit, New List(Of String), "Usuario no válido.")
        End If
        Dim authIdSql As String = authIdNum.ToString(CultureInfo.InvariantCulture)

        Try
            ' Soft-deletes only rows still live, not closed, without an informe and attached to a
            ' remesa; ids failing these conditions are left untouched.
            funciones.ejecutar_update(
                "UPDATE gstpr_wm_end_requeridos_r_i SET f_eliminar = NOW(), e_eliminar = " & authIdSql &
                " WHERE f_eliminar IS NULL AND cerrado = 0 AND id_end_informe IS NULL AND id_end_remesa IS NOT NULL AND id_end_requerido_r_i IN (" &
                String.Join(",", riIds.Distinct()) & ")")
            Dim rq As List(Of String) = requiereEnd.Distinct().ToList()
            If rq.Count > 0 Then
                ' Must run after the previous UPDATE: a parent is soft-deleted only when NOT
                ' EXISTS finds no live request rows left, which depends on those rows already
                ' being marked deleted.
                funciones.ejecutar_update(
                    "UPDATE gstpr_wm_end_requeridos SET f_eliminar = NOW(), e_eliminar = " & authIdSql &
                    " WHERE f_eliminar IS NULL AND id_end_requerido IN (" & String.Join(",", rq) & ")" &
                    " AND NOT EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri WHERE ri.id_end_requerido = gstpr_wm_end_requeridos.id_end_requerido AND ri.f_eliminar IS NULL)")
            End If
            Dim idsEns As List(Of String) = ensayoUnionIds.Distinct().ToList()
            ' Moves the affected unions to state 1 under the "sacar_remesa_pe" tag.
            Await ActualizarEstadoEnsayoUnionesAsync(funciones, authId, idsEns, 1, "sacar_remesa_pe")
            ' The first count is the distinct ids submitted, not the number of rows the UPDATE
            ' actually changed.
            Return (riIds.Distinct().Count(), omit, idsEns, "")
        Catch ex As Exception
            Return (0, omit, New List(Of String), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty string on success, otherwise a message describing why nothing or only part
    ''' was done.
    ''' </summary>
    Public Async Function MarcarUnionEndAsync(funciones As Funciones, authId As String, idUnion As Integer, idEnd As Integer) As Task(Of String)
        If idUnion <= 0 OrElse idEnd <= 0 Then Return "Unión o END no válidos."
        If Not funciones.existe_diametro_union(idUnion) Then Return "La unión no tiene diámetro válido; no se puede marcar el END."
        ' Refuses a duplicate marking so the union never gets two live requirements for the same
        ' END.
        If funciones.existe_end_requerido(idUnion, idEnd) Then Return "El END ya está marcado en esta unión."

        Try
            Dim tablaInsert As New DataTable
            Dim listado_datos_end_requerido_insert As New List(Of Hashtable) From {
                New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_union", idUnion},
                    {"id_end", idEnd},
                    {"liberado", 0}
                }
            }
            ' Inserts the requirement and reads back the new id_end_requerido from the first
            ' column of the first row.
            Dim tablaEndRequerido As DataTable = Await funciones.returning_update_multiple(listado_datos_end_requerido_insert, "gstpr_wm_end_requeridos", "id_end_requerido", tablaInsert, "marcar_end_pe")
            If tablaEndRequerido.Rows.Count = 0 Then Return "No se pudo insertar el END requerido."
            Dim idEndRequerido As Integer = Convert.ToInt32(tablaEndRequerido.Rows(0)(0), CultureInfo.InvariantCulture)

            ' Joins the union through its diameter's placas to sector rows, defaulting the sector
            ' to 1 when no match exists, so at least one sector row is produced per live
            ' requirement.
            Dim tablaSectores As DataTable = funciones.Consulta_datatable("SELECT u.id_union, r.id_end_requerido, IFNULL(x.id_sector_rx, 1) AS id_sector_rx FROM gstpr_wm_uniones u LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales c ON c.id_union=u.id_union AND c.f_eliminar IS NULL LEFT JOIN gstpr_iso_diametros d ON d.id_diametro=c.diametro LEFT JOIN gstpr_wm_sectores_rx x ON x.placas=d.placas LEFT JOIN gstpr_wm_end_requeridos r ON r.id_union=u.id_union AND r.f_eliminar IS NULL WHERE u.f_eliminar IS NULL AND r.id_end_requerido = " & idEndRequerido.ToString(CultureInfo.InvariantCulture))
            Dim listado_end_sectores_insert As New List(Of Hashtable)
            For Each fila As DataRow In tablaSectores.Rows
                listado_end_sectores_insert.Add(New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_end_requerido", fila("id_end_requerido")},
                    {"id_sector_rx", fila("id_sector_rx")},
                    {"resultado", 0}
                })
            Next
            If listado_end_sectores_insert.Count > 0 Then
                Await funciones.returning_update_multiple(listado_end_sectores_insert, "gstpr_wm_end_sectores", "id_end_sector", tablaInsert, "marcar_end_pe")
            End If

            ' Every live state row of the union is rewritten with id_estado_ensayo 2 through the
            ' history-keeping update.
            Dim tablaEnsayoUnion As DataTable = funciones.Consulta_datatable("SELECT id_estado_union, id_union FROM gstpr_wm_datos_estados_union WHERE f_eliminar IS NULL AND id_union = " & idUnion.ToString(CultureInfo.InvariantCulture))
            Dim listado_estado_union_insert As New List(Of Hashtable)
            For Each filaEnsayo As DataRow In tablaEnsayoUnion.Rows
                listado_estado_union_insert.Add(New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_union", filaEnsayo("id_union")},
                    {"id_estado_union", filaEnsayo("id_estado_union")},
                    {"id_estado_ensayo", 2}
                })
            Next
            If listado_estado_union_insert.Count > 0 Then
                Await funciones.update_manteniendo_historico(listado_estado_union_insert, "gstpr_wm_datos_estados_union", "id_estado_union", "marcar_end_pe")
            End If

            ' Any exception from the sync step is discarded, so it never turns a completed marking
            ' into an error.
            Try
                SyncTecnicaRxTrasMarcar(funciones, idUnion, idEnd, authId)
            Catch
            End Try

            ' Runs the batch label procedure after all inserts and updates.
            funciones.ejecutar_insert("CALL asignar_etiquetas_batch();")

            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

End Module
