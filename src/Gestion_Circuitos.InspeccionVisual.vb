' Runs the visual inspection process from a button on the circuit management form. It reads the
' welds of the marked circuits, groups them by complete line, and creates a new "IV-" report for a
' line unless that line already has exactly one report. It then ensures each weld has a
' visual-inspection requirement row and a sector row, and links each weld's requirement to the
' day's batch and to its line's report. The database steps run in a fixed order because later
' queries look up ids that earlier inserts create.
Imports MySqlConnector

Partial Public Class Gestion_Circuitos
    Inherits Form

#Region "CREACION DE PROCESOS"
    ''' <summary>
    ''' Async Sub handler, so callers cannot await it and any exception escapes to the UI thread.
    ''' The steps are: collect welds, create reports, create missing requirements, mark sectors,
    ''' then attach each weld's requirement to the batch and report, all built from the same
    ''' `Funciones` instance.
    ''' </summary>
    Private Async Sub crear_proceso_inspeccion_visual(sender As Button, e As MouseEventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Slashes in the subject are replaced with underscores so the subject becomes a single
        ' folder name. The report files produced by `Generar_informe_visual` are written here.
        Dim ubicacion_archivo_subido As String = crear_directorio("C:\Solvirel_dodom\Control_Calidad\Inspeccion_Visual\" & asunto_txt.Replace("/", "_") & "\")
        Dim boton As New Button
        Dim circuitos As New List(Of String)()
        circuitos.AddRange(CircuitosMarcados())
        Dim id_circuito As String = CircuitoActivoId()

        ' Checked before the batch is ensured, so cancelling creates no batch row.
        If circuitos.Count = 0 Then
            MsgBox("Selecciona un circuito. Proceso cancelado")
            Exit Sub
        End If

        ' The laboratory values passed here match id_laboratorio 10 and "SOLVIREL" on the reports
        ' below. Item1 <= 0 means no batch, and Item2 carries the reason.
        Dim remesa = PorcentajeEndMarcajeAcciones.AsegurarRemesaDiaEnd(func, _asunto, 1, 10, "SOLVIREL")
        If remesa.Item1 <= 0 Then
            MsgBox("No se pudo crear la remesa de inspección visual. " & remesa.Item2)
            Exit Sub
        End If
        Dim id_end_remesa As Integer = remesa.Item1

        Dim data_isos As DataTable = New DataTable
        Dim fields_select_informes As New List(Of String)
        ' One row per weld of the marked circuits. It carries the line, the isometric, the weld's
        ' existing requirement, requirement link, batch and report ids, and the labels that go on
        ' the report.
        data_isos = func.Consulta_datatable(func.consulta_crear_informes_insp_visual(circuitos))

        'SE CREA UNA LISTA DE SOLDADURAS A INSPECCIONAR PARA CADA INFORME (SE AGRUPAN SI ESTAN EN EL MISMO ISO Y SI TIENEN IGUAL DESCRIPCION ABREVIADA, CONTROL DE EJECUCION Y CIRCUITO)
        Dim soldaduras_isos As New Dictionary(Of String, Dictionary(Of String, List(Of String)))
        Dim informes_end As New Dictionary(Of String, List(Of String))
        Dim dic_ids_y_end_requeridos_a_marcar As New Dictionary(Of String, Hashtable)
        Dim categorias As New Dictionary(Of String, List(Of String))
        Dim wps As New Dictionary(Of String, List(Of String))
        Dim material As New Dictionary(Of String, List(Of String))

        Dim nombres_abreviados As New List(Of String)
        Dim cod_circuito As New List(Of String)
        ' Fills per-line maps keyed by `linea_completa`: isometric to welds, distinct report ids,
        ' and distinct non-blank category, WPS and material. `nombres_abreviados` and
        ' `cod_circuito` are collected across all rows rather than per line, so every report
        ' created below gets the same two lists.
        For Each fila As DataRow In data_isos.Rows
            Dim lin_comp As String = func.GetStr(fila, "linea_completa")
            Dim iso As String = func.GetStr(fila, "cod_isometrico")
            Dim union As String = func.GetStr(fila, "id_union")
            Dim id_end_requerido As String = func.GetStr(fila, "id_end_requerido")
            Dim id_end_requerido_r_i As String = func.GetStr(fila, "id_end_requerido_r_i")
            Dim id_end_remesa_ As String = func.GetStr(fila, "id_end_remesa")
            Dim id_end_informe As String = func.GetStr(fila, "id_end_informe")
            Dim categoria As String = func.GetStr(fila, "categoria")
            Dim wps_ As String = func.GetStr(fila, "wps")
            Dim material_ As String = func.GetStr(fila, "material")
            Dim nombre_abreviado As String = func.GetStr(fila, "nombre_abreviado")
            Dim cod_circuito_ As String = func.GetStr(fila, "cod_circuito")

            ' The five per-line maps are created together, so a key present in `soldaduras_isos`
            ' is present in all of them. The lookups in the report loop depend on this.
            If Not soldaduras_isos.ContainsKey(lin_comp) Then
                soldaduras_isos(lin_comp) = New Dictionary(Of String, List(Of String))
                informes_end(lin_comp) = New List(Of String)
                categorias(lin_comp) = New List(Of String)
                wps(lin_comp) = New List(Of String)
                material(lin_comp) = New List(Of String)
            End If
            If Not soldaduras_isos(lin_comp).ContainsKey(iso) Then
                soldaduras_isos(lin_comp)(iso) = New List(Of String)
            End If
            soldaduras_isos(lin_comp)(iso).Add(union)
            ' This holds the distinct id_end_informe values of the line's welds,
            ' not the welds. A blank id is kept as an entry but is not counted below.
            If Not informes_end(lin_comp).Contains(id_end_informe) Then
                informes_end(lin_comp).Add(id_end_informe)
            End If
            Dim ids_y_end_requeridos As New Hashtable From {
                {"linea_completa", lin_comp},
                {"id_end_requerido", id_end_requerido},
                {"id_end_requerido_r_i", id_end_requerido_r_i},
                {"id_end_remesa", id_end_remesa_},
                {"id_end_informe", id_end_informe}
            }

            ' `Dictionary.Add` throws on a repeated key, so each `id_union` may appear only once
            ' in the query result.
            dic_ids_y_end_requeridos_a_marcar.Add(union, ids_y_end_requeridos)

            If Not categorias(lin_comp).Contains(categoria) AndAlso categoria <> "" Then
                categorias(lin_comp).Add(categoria)
            End If
            If Not wps(lin_comp).Contains(wps_) AndAlso wps_ <> "" Then
                wps(lin_comp).Add(wps_)
            End If
            If Not material(lin_comp).Contains(material_) AndAlso material_ <> "" Then
                material(lin_comp).Add(material_)
            End If
            If nombre_abreviado <> "" Then
                If Not nombres_abreviados.Contains(nombre_abreviado) Then
                    nombres_abreviados.Add(nombre_abreviado)
                End If
            End If
            If cod_circuito_ <> "" Then
                If Not cod_circuito.Contains(cod_circuito_) Then
                    cod_circuito.Add(cod_circuito_)
                End If
            End If
        Next
        ' Takes the highest trailing ordinal of existing "IV" report codes, or 1 if there are
        ' none, padded to four digits and parsed back to an integer. With no IV reports yet it
        ' yields 1, so the first code created below ends in 0002.
        Dim data_for_informes As Integer = Integer.Parse(func.Consulta_string("SELECT LPAD(IFNULL(MAX(a.ordinal), 1), 4, '0') as ordinal FROM " & vbNewLine &
            "(SELECT TRIM(SUBSTRING_INDEX(cod_end_informe, '-', -1)) AS ordinal FROM gstpr_wm_end_informes WHERE cod_end_informe LIKE 'IV%') as a;", "ordinal"))
        Dim informes_a_crear As New List(Of Hashtable)
        Dim ids_informes_creados As New Dictionary(Of String, String)
        'A CADA SOLDADURA AÑADIDA POR ISO Y CAMPOS SELECT EN EL HASHTABLE
        For Each union As String In informes_end.Keys


            Dim soldaduras_ As New List(Of String)
            ' The loop variable holds a `linea_completa` key, not a weld id. The list holds the
            ' line's distinct report ids.
            soldaduras_ = informes_end(union)

            Dim cont_soldaduras As Integer = 0

            ' Counts only non-blank ids. A line whose welds have no report counts 0; a line whose
            ' welds share one report counts 1.
            For Each soldadura As String In soldaduras_
                If Not String.IsNullOrWhiteSpace(soldadura) Then
                    cont_soldaduras += 1
                End If
            Next

            Dim id_upload As Integer = -1
            Dim isos As New List(Of String)
            Dim isos_y_uniones As New Dictionary(Of String, List(Of String))
            isos_y_uniones = soldaduras_isos(union)
            For Each iso_x As String In isos_y_uniones.Keys
                isos.Add(iso_x.ToString)
            Next
            Dim und_cat As New List(Of String)
            Dim und_wps As New List(Of String)
            Dim und_MT As New List(Of String)

            und_cat = categorias(union)
            und_wps = wps(union)
            und_MT = material(union)

            ' Category, WPS and material come from this line only. Abbreviated names and circuit
            ' codes are the whole selection's. The hashtable is the input `Generar_informe_visual`
            ' uses to build the document.
            Dim apartados_informe As New Hashtable From {{"isos_en_nuevo_informe", isos},
                                                     {"plano", union.ToString},
                                                     {"asunto", asunto_txt},
                                                     {"categoria", String.Join(",", und_cat)},
                                                     {"wps", String.Join(",", und_wps)},
                                                     {"material", String.Join(",", und_MT)},
                                                     {"nombre_abreviado", String.Join(",", nombres_abreviados)},
                                                     {"cod_circuito", String.Join(",", cod_circuito)}}
            ' A new report is made when the line has no report or its welds are split over
            ' several. A line with exactly one existing report keeps it and gets no entry in
            ' `ids_informes_creados`.
            If cont_soldaduras = 0 Or cont_soldaduras > 1 Then
                ''crear informes ESCORPORA
                data_for_informes += 1
                ' Example: subject "A/B" and a current ordinal of 7 give "IV-A_B-0008". The
                ' counter grows once per created report, so codes within one run never repeat.
                Dim codigo As String = "IV-" & asunto_txt.Replace("/", "_") & "-" & data_for_informes.ToString.PadLeft(4, "0"c)
                apartados_informe.Add("cod_end_informe", codigo)

                id_upload = Generar_informe_visual(apartados_informe, ubicacion_archivo_subido)
                ' Row for the report table. `id_upload` is the value returned by
                ' `Generar_informe_visual`; -1 means that call did not set it. The laboratory
                ' values match those passed for the batch.
                Dim new_informe As New Hashtable From {{"id_hash_file", -1},
                                                            {"id_upload", id_upload},
                                                            {"id_laboratorio", 10},
                                                            {"nombre_file", "NULL"},
                                                            {"cod_end_informe", codigo},
                                                            {"f_informe", Now},
                                                            {"laboratorio", "SOLVIREL"}}
                informes_a_crear.Add(new_informe)
                ' Keyed by line so that, once inserted, the report's database id can be traced
                ' back to the line.
                ids_informes_creados.Add(union, codigo)
            Else
            End If
        Next
        ' Inserts all new reports in one call. Their ids are not taken from here; they are fetched
        ' afterwards by code.
        Await func.crear_nuevo_informe_end_multiple(informes_a_crear, False)

        'ELABORAR END.REQUERIDOS
        Dim end_requeridos_a_update As New List(Of Hashtable)
        Dim end_requeridos_r_i_a_insert As New List(Of Hashtable)
        Dim end_requeridos_sectores As New List(Of Hashtable)
        Dim wps_a_insert As New List(Of Hashtable)
        Dim end_requeridos_r_i_a_update As New List(Of Hashtable)
        Dim fields_select As New List(Of String)

        Dim en_requerido As Hashtable

        ' `fields_select` collects every weld id for the requirement query further down. Only
        ' welds without a requirement get a new row with `id_end` 1, released.
        For Each union As String In dic_ids_y_end_requeridos_a_marcar.Keys
            fields_select.Add(union)
            Dim datos_end_requerido As New Hashtable
            If CStr(dic_ids_y_end_requeridos_a_marcar(union)("id_end_requerido")) = "" Then
                en_requerido = New Hashtable From {
                    {"id_union", union},
                    {"id_end", 1},
                    {"liberado", "1"},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }
                end_requeridos_a_update.Add(en_requerido)

            End If
        Next
        Dim dt_update_contr_ejec As New DataTable
        Dim dt_update_insertados As New DataTable
        ' The returned table holds the rows written, and only these rows receive a sector record
        ' next.
        dt_update_contr_ejec = Await func.returning_update_multiple(end_requeridos_a_update, "gstpr_wm_end_requeridos", "id_end_requerido", dt_update_insertados,
                                                            "crear_proceso_inspeccion_visual")
        'MARCAR
        For Each fila_end_requerido As Object In dt_update_contr_ejec.Rows
            Dim end_req As New Hashtable()
            end_req.Add("id_end_requerido", fila_end_requerido("id_end_requerido"))
            end_req.Add("id_sector_rx", 1)
            end_req.Add("resultado", "1")
            end_req.Add("e_crear", _auth_id)
            end_req.Add("f_crear", Now)
            Dim end_requerido_sector As Hashtable = end_req
            end_requeridos_sectores.Add(end_requerido_sector)

        Next
        ' Skipped when every weld already had a requirement, so no empty batch is sent.
        If end_requeridos_sectores.Count > 0 Then
            Dim dt_hist_sector_requerido As New DataTable
            Await func.returning_update_multiple(end_requeridos_sectores, "gstpr_wm_end_sectores", "id_end_sector",
                                         dt_hist_sector_requerido, "marcar_end")
        End If

        Dim dic_cod_final_y_id_end_informe As New Dictionary(Of String, String)
        Dim lista_cod_finales_informes As New List(Of String)
        For Each cod_final_informe As String In ids_informes_creados.Keys
            lista_cod_finales_informes.Add(ids_informes_creados(cod_final_informe))
        Next
        Dim dt_select_ids_informes As New DataTable
        ' Looks up the ids of the reports created above by their codes, escaping each code before
        ' it is put into the IN list.
        dt_select_ids_informes = func.Consulta_datatable("SELECT id_end_informe, cod_end_informe" & vbNewLine &
                                                         "FROM gstpr_wm_end_informes " & vbNewLine &
                                                         "WHERE f_eliminar IS NULL AND cod_end_informe IN ('" & String.Join("','", lista_cod_finales_informes.Select(Function(cod) MySqlHelper.EscapeString(cod))) & "');")
        ' Nested match: each returned code is compared against every line's generated code to
        ' rebuild the line-to-report-id map.
        For Each fila_row_informe As Object In dt_select_ids_informes.Rows
            For Each cod_informe_union As String In ids_informes_creados.Keys
                If fila_row_informe("cod_end_informe") = ids_informes_creados(cod_informe_union) Then
                    dic_cod_final_y_id_end_informe.Add(cod_informe_union, fila_row_informe("id_end_informe"))
                End If
            Next
        Next


        Dim dic_plano_y_end_requerido As New Dictionary(Of String, String)
        ' The weld ids are joined unquoted, so they are assumed numeric. The result holds, for
        ' each weld, its requirement with `id_end` 1, whether it already existed or was inserted
        ' above.
        Dim dt_end_r_isos As DataTable = func.Consulta_datatable("SELECT id_union, id_end_requerido" & vbNewLine &
                                    "FROM gstpr_wm_end_requeridos as r " & vbNewLine &
                                    "WHERE r.f_eliminar IS NULL AND r.id_end = 1 AND r.id_union IN (" + String.Join(",", fields_select) + ");")
        ' `Add` throws if a weld has more than one live `id_end` 1 requirement.
        For Each fila_r_i As Object In dt_end_r_isos.Rows
            dic_plano_y_end_requerido.Add(fila_r_i("id_union"), fila_r_i("id_end_requerido"))
        Next

        For Each union_key As String In dic_ids_y_end_requeridos_a_marcar.Keys
            fields_select.Add(union_key)
            Dim datos_end_requerido As New Hashtable

            Dim fila = dic_ids_y_end_requeridos_a_marcar(union_key)
            Dim ling_comp As String = fila("linea_completa")
            ' Throws `KeyNotFoundException` if the query above returned no requirement for this
            ' weld.
            Dim end_requerido_union As String = dic_plano_y_end_requerido(union_key)
            Dim end_requerido_r_i As String = fila("id_end_requerido_r_i")
            Dim reg_requerido_r_i_a_insert As Hashtable
            Dim reg_requerido_r_i_a_update As Hashtable
            Dim id_remesa As String = fila("id_end_remesa")
            Dim id_informe As String = fila("id_end_informe")
            ' A line that kept its single existing report uses that report's id.
            Dim id_informe_linea As String
            ' Every weld of a line is linked to the same report: the newly created one, or the
            ' line's single existing one.
            If dic_cod_final_y_id_end_informe.ContainsKey(ling_comp) Then
                id_informe_linea = dic_cod_final_y_id_end_informe(ling_comp)
            Else
                ' Reached only when no report was created for the line, which happens only when
                ' the line has exactly one non-blank report id. That id is the one `First` picks.
                id_informe_linea = informes_end(ling_comp).First(Function(s) Not String.IsNullOrWhiteSpace(s))
            End If
            ' A weld with no requirement link gets a new one. An existing link is rewritten to the
            ' current batch and report. Both are marked closed.
            If end_requerido_r_i = "" Then
                reg_requerido_r_i_a_insert = New Hashtable From {
                            {"id_end_requerido", end_requerido_union},
                            {"id_end_remesa", id_end_remesa},
                            {"id_end_informe", id_informe_linea},
                            {"cerrado", "1"},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
                end_requeridos_r_i_a_insert.Add(reg_requerido_r_i_a_insert)
            Else
                ' Applied through `update_manteniendo_historico`, so existing links are changed
                ' while keeping history, unlike the direct insert path.
                reg_requerido_r_i_a_update = New Hashtable From {
                            {"id_end_requerido_r_i", end_requerido_r_i},
                            {"id_end_remesa", id_end_remesa},
                            {"id_end_informe", id_informe_linea},
                            {"cerrado", "1"},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
                end_requeridos_r_i_a_update.Add(reg_requerido_r_i_a_update)
            End If
        Next
        ' Inserts and updates are sent separately and only when non-empty. Both run after the
        ' report ids were resolved, since every row needs `id_informe_linea`.
        If end_requeridos_r_i_a_insert.Count > 0 Then
            Dim dt_update_r_i As New DataTable
            Await func.returning_update_multiple(end_requeridos_r_i_a_insert, "gstpr_wm_end_requeridos_r_i",
                                                    "id_end_requerido_r_i", dt_update_r_i, "marcar_end")
        End If
        If end_requeridos_r_i_a_update.Count > 0 Then
            Dim dt_update_r_i As New DataTable
            Await func.update_manteniendo_historico(end_requeridos_r_i_a_update, "gstpr_wm_end_requeridos_r_i",
                                                    "id_end_requerido_r_i", "marcar_end")
        End If
        ' Shown after all awaited database calls have finished. An exception in any of them ends
        ' the handler before this message appears.
        MsgBox("Proceso terminado")
    End Sub
#End Region
End Class
