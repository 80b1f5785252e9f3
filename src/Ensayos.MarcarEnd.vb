' Handles a button click on the Ensayos form that writes the currently selected unions into
' gstpr_wm_end_requeridos and related tables, optionally attaching them to a batch typed into the
' gb_remesas group. Funciones supplies the selection, and marcar_end sorts its rows into lists by
' which keys are filled. Two of those lists drive the database writes: new required rows, their
' sector rows, links to the batch, and history-keeping state updates on
' gstpr_wm_datos_estados_union. The button's name decides whether a batch id is read, and that id
' picks the branch. Each write step that returns rows raises a counter, and only a non-zero count
' runs the relabel procedure.
Imports JalnoVio.RestApiOperations
Imports Renci.SshNet
Imports Renci.SshNet.Common
Imports JalnoVio.UsersGlobals.User
Imports JalnoVio.RestApiOperations.Operations_type
Imports System.Deployment.Internal.CodeSigning
Imports System.Data.Common
Imports ICSharpCode.SharpZipLib.Zip
Imports JalnoVio.SharedCode
Imports ICSharpCode.SharpZipLib.Core
Imports DocumentFormat.OpenXml.Wordprocessing

Partial Public Class Ensayos
    Inherits Form

    Public Async Sub marcar_end(sender As Button, e As EventArgs)

        ' One Funciones instance serves every lookup and write below, so they all share asunto_,
        ' _auth_id and id_cliente_, and every inserted or edited row is stamped with that same
        ' _auth_id as e_crear.
        Dim fn as New Funciones(asunto_, _auth_id, id_cliente_)
        Dim bt_sender As New Button
        ' The button is disabled for the whole run, across every Await, so it cannot be clicked
        ' again while writes are pending. The Finally block re-enables it, including after the
        ' early Exit Sub paths.
        bt_sender = sender

        ' -1 means no batch. From here on it chooses the branch: rx_en_remesa is only written when
        ' a batch id is set, and rx_completos goes through one of two branches depending on it.
        Dim id_remesa As Integer = -1

        Try
            bt_sender.Enabled = False

            'comprobar si el elemento seleccionado es un link para añadir a remesa
            If bt_sender.Name = "bt_añadir_a_remesa" Then
                Dim tx_remesa As New TextBox

                ' If the group holds several text boxes, the loop keeps overwriting tx_remesa, so
                ' the last one returned is the one read.
                For Each tb In fn.ObtenerControles(Of TextBox)(Me.gb_remesas)
                    tx_remesa = tb
                Next

                ' Texto vacío o sin "(id)": queda -1 en vez de fallar la conversión (que el Catch callaba).
                If IsNumeric(fn.id_dato(tx_remesa.Text)) Then id_remesa = fn.id_dato(tx_remesa.Text)
                If id_remesa = -1 Then
                    MsgBox("No ha seleccionado ningna remesa. Proceso cancelado")
                    Exit Sub
                End If
            End If

            Dim uniones_selec As New List(Of Hashtable)
            ' An empty selection cancels before any lookup or write happens.
            uniones_selec = fn.ensayos_uniones()

            If uniones_selec.Count = 0 Then
                MsgBox("No hay nada seleccionado. Proceso cancelado")
                Exit Sub
            End If

            Dim end_requeridos As New List(Of Hashtable)
            end_requeridos = fn.end_requeridos(uniones_selec)

            Dim end_requeridos_r_i As New List(Of Hashtable)
            ' Each row in this list is a Hashtable; the classification below reads its
            ' id_end_informe, id_end_remesa, id_end_requerido_r_i and id_end_requerido keys, and
            ' later steps read its union and end keys.
            end_requeridos_r_i = fn.end_requeridos_r_i(end_requeridos)

            Dim regulares_completos As New List(Of Hashtable)
            Dim regulares_en_remesa As New List(Of Hashtable)
            Dim rx_completos As New List(Of Hashtable)
            Dim rx_en_remesa As New List(Of Hashtable)

            ' The checks run in order, and the first non-empty key decides: report, then batch,
            ' then batch link, then no required row at all. A row that has id_end_requerido but
            ' none of the other three keys (marked, not in a batch) is linked as a batch link is.
            For Each ht_fila As Hashtable In end_requeridos_r_i
                ' Each row is cloned before it is added, so the lists hold their own copies rather
                ' than the rows fetched from Funciones. For example, a row with only
                ' id_end_requerido = 15 filled goes to rx_en_remesa through the final Else.
                Dim ht_aux As New Hashtable
                ht_aux = ht_fila.Clone
                If Not ht_fila("id_end_informe") = Nothing Then
                    regulares_completos.Add(ht_aux)
                ElseIf Not ht_fila("id_end_remesa") = Nothing Then
                    regulares_en_remesa.Add(ht_aux)
                ElseIf Not ht_fila("id_end_requerido_r_i") = Nothing Then
                    rx_en_remesa.Add(ht_aux)
                ElseIf ht_fila("id_end_requerido") = Nothing Then
                    rx_completos.Add(ht_aux)
                Else
                    rx_en_remesa.Add(ht_aux)
                End If
            Next

            ' Starts at 0, so the final check needs at least one counted step to succeed before
            ' it reports success and relabels.
            Dim total_cambios = 0

            Dim ds_auxiliar As New DataSet
            Dim dt_auxiliar_1 As New DataTable
            Dim dt_auxiliar_2 As New DataTable
            Dim dt_auxiliar_3 As New DataTable
            Dim dt_auxiliar_4 As New DataTable
            Dim ds_auxiliar_capa As New DataSet
            Dim dt_auxiliar_capa As New DataTable

            Dim id_estado As Integer = -1

            ' This branch runs only for rows that already have an id_end_requerido. Without a
            ' batch it is skipped entirely, so those rows get no write.
            If rx_en_remesa.Count > 0 And Not id_remesa = -1 Then
                Dim insert_capa As New List(Of Hashtable)
                For Each fila_end_requerido In rx_en_remesa
                    ' Builds one link row per required row, tying its id_end_requerido to the
                    ' chosen batch. The production union id is looked up separately for each
                    ' union.
                    Dim insert_capa_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_end_requerido", fila_end_requerido("id_end_requerido")},
                        {"id_end_remesa", id_remesa},
                        {"id_datos_produccion_union", fn.existe_produccion_union(fila_end_requerido("union"))},
                        {"cerrado", "0"}
                    }
                    insert_capa.Add(insert_capa_row)
                Next
                If insert_capa.Count > 0 Then
                    dt_auxiliar_2 = Await fn.returning_update_multiple(insert_capa, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", dt_auxiliar_capa, "marcar_end")
                    ' The counter grows by one per step, not per row. Inserting three links that
                    ' return three rows still adds one.
                    If dt_auxiliar_2.Rows.Count > 0 Then total_cambios += 1
                End If

                'paso 1 actualizar todos los end
                id_estado = 3

                Dim end_regulares As New List(Of String)

                For Each ht_auxiliar As Hashtable In rx_en_remesa
                    end_regulares.Add(ht_auxiliar("union"))
                Next

                Dim dta_estados_regulares As New DataTable

                ' The IN list is built from the union values of rx_en_remesa. That list is
                ' non-empty here, since the branch requires rx_en_remesa.Count > 0.
                dta_estados_regulares = fn.Consulta_datatable("SELECT id_estado_union, id_union FROM gstpr_wm_datos_estados_union
WHERE f_eliminar IS NULL AND id_union IN (" & String.Join(",", end_regulares) & ")")

                Dim lg_editar_union As New List(Of Hashtable)
                ' For each live state row (f_eliminar IS NULL) of those unions, this builds an
                ' edit that keeps id_union and id_estado_union and sets id_estado_ensayo to 3.
                For Each obj_estado_regular In dta_estados_regulares.Rows
                    Dim editar_estado As New Hashtable
                    editar_estado.Add("e_crear", _auth_id)
                    editar_estado.Add("f_crear", Now)
                    editar_estado.Add("id_union", obj_estado_regular("id_union"))
                    editar_estado.Add("id_estado_union", obj_estado_regular("id_estado_union"))
                    editar_estado.Add("id_estado_ensayo", id_estado)
                    lg_editar_union.Add(editar_estado)
                Next

                If lg_editar_union.Count > 0 Then
                    ' Writes through update_manteniendo_historico, keyed by id_estado_union. The
                    ' step counts as a change when the returned DataSet has any table.
                    ds_auxiliar = Await fn.update_manteniendo_historico(lg_editar_union, "gstpr_wm_datos_estados_union", "id_estado_union", "marcar_end")
                    If ds_auxiliar.Tables.Count > 0 Then total_cambios += 1
                End If
            End If

            ' With no batch, rows that have no id_end_requerido get new required rows, sector rows
            ' and state 2. The ElseIf below handles the same rows when a batch is set.
            If rx_completos.Count > 0 And id_remesa = -1 Then
                Dim editar_end_r_i As New List(Of Hashtable)
                For Each fill_end As Hashtable In rx_completos
                    Dim editar_end_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_union", fill_end("union")},
                        {"id_end", fill_end("end")},
                        {"liberado", 0}
                    }
                    editar_end_r_i.Add(editar_end_row)
                Next

                If rx_completos.Count > 0 Then
                    ' dt_auxiliar_1 keeps the rows returned for the new gstpr_wm_end_requeridos
                    ' records. The sector step and, in the batch branch, the link step both read
                    ' it.
                    dt_auxiliar_1 = Await fn.returning_update_multiple(editar_end_r_i, "gstpr_wm_end_requeridos", "id_end_requerido", dt_auxiliar_capa, "marcar_end")

                    If dt_auxiliar_1.Rows.Count > 0 Then total_cambios += 1
                End If

                'añadir registros a end_sectores
                Dim id_end_requerido_list As New List(Of String)

                For Each parte_de_cadena In dt_auxiliar_1.Rows
                    ' Column 0 of each returned row is taken as the new id_end_requerido and feeds
                    ' the IN list of the sector query.
                    id_end_requerido_list.Add(parte_de_cadena(0))
                Next

                Dim lg_ins_end_requeridos As New List(Of Hashtable)

                'obtener el sr que corresponde a cada end
                Dim sectores_rx As New DataTable
                ' When a union has no general characteristics, no diameter, or no sector whose
                ' placas match, IFNULL gives sector 1. If several sectors share the same placas,
                ' the union returns one row per sector, and each row becomes its own sector
                ' insert.
                sectores_rx = fn.Consulta_datatable("SELECT u.id_union, r.id_end_requerido, IFNULL(x.id_sector_rx, 1) as id_sector_rx, cod_sector_rx 
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as c on c.id_union=u.id_union and c.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=c.diametro
LEFT JOIN gstpr_wm_sectores_rx as x on x.placas=d.placas 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
WHERE u.f_eliminar IS NULL AND r.id_end_requerido IN " & "(" & String.Join(",", id_end_requerido_list) & ")")

                For Each fila_union In sectores_rx.Rows
                    ' Every new sector row starts with resultado 0.
                    Dim insert_lg_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_end_requerido", fila_union("id_end_requerido")},
                        {"id_sector_rx", fila_union("id_sector_rx")},
                        {"resultado", 0}
                    }
                    lg_ins_end_requeridos.Add(insert_lg_row)
                Next

                If lg_ins_end_requeridos.Count > 0 Then
                    dt_auxiliar_2 = Await fn.returning_update_multiple(lg_ins_end_requeridos, "gstpr_wm_end_sectores", "id_end_sector", dt_auxiliar_capa, "marcar_end")

                    If dt_auxiliar_2.Rows.Count > 0 Then total_cambios += 1

                End If

                'marcar x y capas todos los end
                id_estado = 2
                Dim caps As New List(Of String)
                For Each fill_end As Hashtable In rx_completos
                    caps.Add(fill_end("union"))
                Next
                Dim dta_estados_rx As New DataTable


                dta_estados_rx = fn.Consulta_datatable("SELECT id_estado_union, id_union FROM gstpr_wm_datos_estados_union
WHERE f_eliminar IS NULL AND id_union IN (" & String.Join(",", caps) & ")")

                Dim lg_editar_union_rx As New List(Of Hashtable)
                ' Same state edit as above, but built from the unions of rx_completos with
                ' id_estado_ensayo 2.
                For Each obj_estado_rx In dta_estados_rx.Rows
                    Dim editar_union_rx_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_union", obj_estado_rx("id_union")},
                        {"id_estado_union", obj_estado_rx("id_estado_union")},
                        {"id_estado_ensayo", id_estado}
                    }
                    lg_editar_union_rx.Add(editar_union_rx_row)
                Next

                If lg_editar_union_rx.Count > 0 Then
                    ds_auxiliar = Await fn.update_manteniendo_historico(lg_editar_union_rx, "gstpr_wm_datos_estados_union", "id_estado_union", "marcar_end")
                    If ds_auxiliar.Tables.Count > 0 Then total_cambios += 1
                End If

            ElseIf rx_completos.Count > 0 And Not id_remesa = -1 Then
                'marcar caps en remesa
                Dim editar_end_r_i As New List(Of Hashtable)
                For Each fill_end As Hashtable In rx_completos
                    Dim editar_end_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_union", fill_end("union")},
                        {"id_end", fill_end("end")},
                        {"liberado", 0}
                    }
                    editar_end_r_i.Add(editar_end_row)
                Next
                If rx_completos.Count > 0 Then
                    ' The first three steps of this branch repeat the no-batch branch: create the
                    ' required rows, create their sector rows, and set state 2. After that, the
                    ' new rows are linked to the batch and the state is raised to 3.
                    dt_auxiliar_1 = Await fn.returning_update_multiple(editar_end_r_i, "gstpr_wm_end_requeridos", "id_end_requerido", dt_auxiliar_capa, "marcar_end")

                    If dt_auxiliar_1.Rows.Count > 0 Then total_cambios += 1
                End If

                'añadir registros a end_sectores
                Dim id_end_requerido_list As New List(Of String)

                For Each parte_de_cadena In dt_auxiliar_1.Rows
                    id_end_requerido_list.Add(parte_de_cadena(0))
                Next

                Dim lg_ins_end_requeridos As New List(Of Hashtable)

                'obtener el sr que corresponde a cada end
                Dim sectores_rx As New DataTable
                sectores_rx = fn.Consulta_datatable("SELECT u.id_union, r.id_end_requerido, IFNULL(x.id_sector_rx, 1) as id_sector_rx, cod_sector_rx 
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as c on c.id_union=u.id_union and c.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=c.diametro
LEFT JOIN gstpr_wm_sectores_rx as x on x.placas=d.placas 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
WHERE u.f_eliminar IS NULL AND r.id_end_requerido IN " & "(" & String.Join(",", id_end_requerido_list) & ")")

                For Each fila_union In sectores_rx.Rows
                    Dim insert_lg_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_end_requerido", fila_union("id_end_requerido")},
                        {"id_sector_rx", fila_union("id_sector_rx")},
                        {"resultado", 0}
                    }
                    lg_ins_end_requeridos.Add(insert_lg_row)
                Next

                If lg_ins_end_requeridos.Count > 0 Then
                    dt_auxiliar_2 = Await fn.returning_update_multiple(lg_ins_end_requeridos, "gstpr_wm_end_sectores", "id_end_sector", dt_auxiliar_capa, "marcar_end")

                    If dt_auxiliar_2.Rows.Count > 0 Then total_cambios += 1

                End If

                ' marcar enviado a x y capas todos los end
                id_estado = 2
                Dim caps As New List(Of String)
                For Each fill_end As Hashtable In rx_completos
                    caps.Add(fill_end("union"))
                Next
                Dim dta_estados_rx As New DataTable


                dta_estados_rx = fn.Consulta_datatable("SELECT id_estado_union, id_union FROM gstpr_wm_datos_estados_union
WHERE f_eliminar IS NULL AND id_union IN (" & String.Join(",", caps) & ")")

                Dim lg_editar_union_rx As New List(Of Hashtable)
                For Each obj_estado_rx In dta_estados_rx.Rows
                    Dim editar_union_rx_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_union", obj_estado_rx("id_union")},
                        {"id_estado_union", obj_estado_rx("id_estado_union")},
                        {"id_estado_ensayo", id_estado}
                    }
                    lg_editar_union_rx.Add(editar_union_rx_row)
                Next

                If lg_editar_union_rx.Count > 0 Then
                    ds_auxiliar = Await fn.update_manteniendo_historico(lg_editar_union_rx, "gstpr_wm_datos_estados_union", "id_estado_union", "marcar_end")
                    If ds_auxiliar.Tables.Count > 0 Then total_cambios += 1
                End If

                'insertar en remesa
                Dim insert_rem_rx As New List(Of Hashtable)
                ' Links each newly created required row to the batch, using the id_end_requerido
                ' returned by the insert.
                For Each fila_end In dt_auxiliar_1.Rows
                    Dim insert_rem_rx_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_end_requerido", fila_end("id_end_requerido")},
                        {"id_end_remesa", id_remesa},
                        {"id_datos_produccion_union", fn.existe_produccion_union(rx_completos(dt_auxiliar_1.Rows.IndexOf(fila_end))("union"))},
                        {"cerrado", 0}
                    }
                    insert_rem_rx.Add(insert_rem_rx_row)
                Next
                If insert_rem_rx.Count > 0 Then
                    dt_auxiliar_2 = Await fn.returning_update_multiple(insert_rem_rx, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", dt_auxiliar_capa, "marcar_end")
                    If dt_auxiliar_2.Rows.Count > 0 Then total_cambios += 1
                End If

                ' Two separate state updates run, 2 and then 3, so the history-keeping writer
                ' handles each one on its own.
                id_estado = 3
                ' The lists are cleared and refilled rather than newly declared, because caps and
                ' lg_editar_union_rx are still in scope from the state-2 step.
                caps.Clear()
                lg_editar_union_rx.Clear()

                For Each fill_end As Hashtable In rx_completos
                    caps.Add(fill_end("union"))
                Next

                ' The live state rows (f_eliminar IS NULL) are queried again instead of reusing
                ' the earlier result, so the state-3 edit is keyed on the rows that are current
                ' after the state-2 write.
                dta_estados_rx = fn.Consulta_datatable("SELECT id_estado_union, id_union FROM gstpr_wm_datos_estados_union
WHERE f_eliminar IS NULL AND id_union IN (" & String.Join(",", caps) & ")")

                For Each obj_estado_rx In dta_estados_rx.Rows
                    Dim editar_union_rx_row As New Hashtable From {
                        {"e_crear", _auth_id},
                        {"f_crear", Now},
                        {"id_union", obj_estado_rx("id_union")},
                        {"id_estado_union", obj_estado_rx("id_estado_union")},
                        {"id_estado_ensayo", id_estado}
                    }
                    lg_editar_union_rx.Add(editar_union_rx_row)
                Next

                If lg_editar_union_rx.Count > 0 Then
                    ds_auxiliar = Await fn.update_manteniendo_historico(lg_editar_union_rx, "gstpr_wm_datos_estados_union", "id_estado_union", "marcar_end")
                    If ds_auxiliar.Tables.Count > 0 Then total_cambios += 1
                End If
            End If

            ' Every branch skipped, or every step returning nothing, leaves the count at 0, and
            ' the user sees the cancel message with no relabel.
            If total_cambios > 0 Then
                ' Relabels the records only when at least one step reported rows; see the 0
                ' start of total_cambios.
                fn.ejecutar_insert("CALL asignar_etiquetas_batch();")
                MsgBox("Proceso realizado correctamente")
            Else
                MsgBox("Proceso cancelado")
            End If

        Catch ex As Exception
            ' Any exception ends the run here with its message. This method itself undoes nothing,
            ' so steps that already wrote stay written.
            MsgBox("Se ha producido un error. Proceso cancelado" & vbCrLf & ex.Message)
        Finally
            bt_sender.Enabled = True
        End Try

    End Sub
End Class
