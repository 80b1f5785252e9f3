' Saves progress values for pairs of equipment units and phase types chosen on the form, and opens
' extra panels on the main layout. Both save handlers read the chosen unit buttons from the panel
' tagged "BTT" in gb_equipos and the chosen phase buttons from tlp_fases in gb_fases, then form
' every unit/phase pair. For each pair they make sure a live row exists in
' DodoM_norravex_fases_aplicadas. They then update each applied phase's existing live progress
' row, or insert a new one, with a single avance value. Finally they re-click the type buttons
' whose Tag equals 1 in gb_tipos_equipos. The welded-inch handler keeps one unit and only
' is_soldada phases, and the three remaining click handlers place a panel from
' crear_gb_multifuncional into the same cell of tlp_produccion_equipos.
Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

#Region "AVANCES"
    ''' <summary>
    ''' Handles clicks from bt_guardar_avance, which saves the value in the sibling nud_avance, or
    ''' from any other button whose Text starts with a number. The order of steps matters: missing
    ''' applied phases must be inserted before their ids are read back, because the new progress
    ''' rows need those ids.
    ''' </summary>
    Private Sub guardar_avances_equipo(sender As Object, e As EventArgs)
        ' objFunciones supplies the control lookup, the id parsing and all database calls used
        ' below.
        Dim objFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim btn_avance As New Button
        btn_avance = sender
        Dim tlp_codigos_equipo As New TableLayoutPanel
        Dim lista_unidad_equipo As New List(Of String)
        ' Takes the first TableLayoutPanel tagged "BTT". If none exists, the next loop scans an
        ' empty new panel, the unit list stays empty and the save is cancelled further down.
        For Each ctrl In objFunciones.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            If ctrl.Tag = "BTT" Then
                tlp_codigos_equipo = ctrl
                Exit For
            End If
        Next
        ' Only buttons whose Tag equals 1 contribute a unit id, and ObtenerIdUnidadEquipoBoton
        ' derives that id from the button.
        For Each itm In objFunciones.ObtenerControles(Of Button)(tlp_codigos_equipo)
            Dim btn_equipo As New Button
            btn_equipo = itm
            If btn_equipo.Tag = 1 Then
                lista_unidad_equipo.Add(ObtenerIdUnidadEquipoBoton(btn_equipo))
            End If
        Next
        Dim tlp_fases_tipo_equipo As New TableLayoutPanel
        Dim lista_fases_tipo_equipo As New List(Of String)
        ' Same lookup for the phase buttons, found by name rather than by tag.
        For Each ctrl_fases In objFunciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If ctrl_fases.Name = "tlp_fases" Then
                tlp_fases_tipo_equipo = ctrl_fases
                Exit For
            End If
        Next
        For Each itm In objFunciones.ObtenerControles(Of Button)(tlp_fases_tipo_equipo)
            Dim btn_fases_tipo_equipo As New Button
            btn_fases_tipo_equipo = itm
            If btn_fases_tipo_equipo.Tag = 1 Then
                ' The phase-type id comes from the button's Text via id_dato, not from its Tag.
                lista_fases_tipo_equipo.Add(objFunciones.id_dato(btn_fases_tipo_equipo.Text))
            End If
        Next
        Dim f_avance As String = Now
        Dim avance As Decimal = 0
        Dim nud_avance As New NumericUpDown
        ' nud_avance is searched among the controls of the clicked button's Parent. If it is
        ' absent, the new NumericUpDown keeps its default Value of 0.
        For Each itm In objFunciones.ObtenerControles(Of NumericUpDown)(btn_avance.Parent)
            If itm.Name = "nud_avance" Then
                nud_avance = itm
                Exit For
            End If
        Next
        If btn_avance.Name = "bt_guardar_avance" Then
            avance = nud_avance.Value
        Else
            ' Any other button supplies the value as the first space-separated token of its Text,
            ' e.g. Text "75 %" gives "75", stored as 75D. The Text must therefore start with a
            ' number.
            avance = btn_avance.Text.Split(" ")(0)
        End If
        Dim lista_btns As New List(Of Hashtable)
        ' Builds the cross product of units and phases: 2 units and 3 phases give 6 pairs, each a
        ' Hashtable with the two id keys.
        For Each ue In lista_unidad_equipo
            For Each fs In lista_fases_tipo_equipo
                Dim tabla_btns As New Hashtable() From {
                            {"id_unidad_equipo", ue},
                            {"id_fase_tipo_equipo", fs}
                        }
                lista_btns.Add(tabla_btns)
            Next
        Next
        'Si faltan datos, cancelo el proceso
        If (lista_unidad_equipo.Count = 0 Or lista_fases_tipo_equipo.Count = 0) Then
            MsgBox("Proceso cancelado")
            Exit Sub
        End If
        ' The ids are joined into comma lists and placed directly into the SQL IN clauses, so they
        ' must be the numeric ids produced above.
        Dim unidad_equipo_inlist As String = String.Join(",", lista_unidad_equipo)
        Dim fases_tipo_equipo_inlist As String = String.Join(",", lista_fases_tipo_equipo)
        'Creo fases aplicadas
        Dim tabla_existentes As New DataTable
        Dim lista_fases_aplicadas_insert As New List(Of Hashtable)
        ' The LEFT JOIN returns every live applied phase, with id_avance_equipo empty when it has
        ' no non-deleted progress row. Rows with a progress row are updated below; every other
        ' unit/phase pair is queued as a new applied phase.
        tabla_existentes = objFunciones.Consulta_datatable($"SELECT f.id_fase_aplicada, f.id_unidad_equipo, f.id_fase_tipo_equipo, a.id_avance_equipo FROM DodoM_norravex_fases_aplicadas as f 
LEFT JOIN DodoM_norravex_avances_equipos AS a ON a.id_fase_aplicada=f.id_fase_aplicada AND a.f_eliminar IS NULL WHERE f.f_eliminar IS NULL 
AND f.id_unidad_equipo IN ({unidad_equipo_inlist}) AND f.id_fase_tipo_equipo IN ({fases_tipo_equipo_inlist})")
        ' For each pair, checks whether tabla_existentes already has a live applied phase for it.
        ' Unmatched pairs are queued for insertion with the current user and time.
        For Each row_btns In lista_btns
            Dim id_unidad_equipo = -1
            Dim id_fase_tipo_equipo = -1

            ' Reads the two ids back out of the pair Hashtable. A Hashtable has no fixed order, so
            ' they are matched by key.
            For Each BtnEnt As DictionaryEntry In row_btns
                If BtnEnt.Key = "id_unidad_equipo" Then
                    id_unidad_equipo = BtnEnt.Value
                ElseIf BtnEnt.Key = "id_fase_tipo_equipo" Then
                    id_fase_tipo_equipo = BtnEnt.Value
                End If

            Next
            Dim existe_registro As Boolean = False
            For Each row As DataRow In tabla_existentes.Rows
                If id_unidad_equipo = row.Item("id_unidad_equipo") And id_fase_tipo_equipo = row.Item("id_fase_tipo_equipo") Then
                    existe_registro = True
                    Exit For
                End If
            Next
            If Not existe_registro Then
                Dim tabla_fases_aplicadas_insert As New Hashtable() From {
                            {"id_unidad_equipo", id_unidad_equipo},
                            {"id_fase_tipo_equipo", id_fase_tipo_equipo},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
                lista_fases_aplicadas_insert.Add(tabla_fases_aplicadas_insert)
            End If
        Next
        ' Inserts only when something is missing, so saving the same selection again creates no
        ' duplicate applied phases.
        If lista_fases_aplicadas_insert.Count <> 0 Then
            objFunciones.insert_multiple_tabla(lista_fases_aplicadas_insert, "DodoM_norravex_fases_aplicadas")
        End If
        'obtengo los id_fases_aplicadas con nuevo id
        Dim lista_fases_aplicadas As New List(Of String)
        ' Queried again after the insert so the result includes the ids of the applied phases just
        ' created. tabla_existentes was read earlier and lacks them.
        lista_fases_aplicadas = objFunciones.consulta_lista_string_campo_definido($"SELECT f.id_fase_aplicada FROM DodoM_norravex_fases_aplicadas AS f
WHERE f.f_eliminar IS NULL AND f.id_unidad_equipo IN ({unidad_equipo_inlist}) AND f.id_fase_tipo_equipo IN ({fases_tipo_equipo_inlist});", "id_fase_aplicada")

        Dim lista_avances_equipos_insert As New List(Of Hashtable)
        Dim lista_avances_equipos_update As New List(Of Hashtable)
        Dim lista_btns_update As New List(Of Hashtable)

        ' Rows where the LEFT JOIN found no progress row are skipped here and picked up by the
        ' insert pass below.
        For Each row As DataRow In tabla_existentes.Rows
            If IsDBNull(row.Item("id_avance_equipo")) Then Continue For
            Dim tabla_btns As New Hashtable
            ' Each entry is keyed by id_avance_equipo and holds its id_fase_aplicada. There is one
            ' single-entry Hashtable per existing row that has a progress row.
            tabla_btns.Add(row.Item("id_avance_equipo"), row.Item("id_fase_aplicada"))
            lista_btns_update.Add(tabla_btns)
        Next
        Dim lista_id_fase_aplicada_update As New List(Of String)
        ' Each update row carries its id_avance_equipo as key, plus the new avance and the current
        ' user and time. Its id_fase_aplicada is also recorded so the insert pass can skip that
        ' applied phase.
        For Each btna In lista_btns_update
            For Each btnentr As DictionaryEntry In btna
                Dim tabla_row_update As New Hashtable() From {
                            {"id_avance_equipo", btnentr.Key},
                            {"f_avance", Now},
                            {"id_fase_aplicada", btnentr.Value},
                            {"avance", avance},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
                lista_avances_equipos_update.Add(tabla_row_update)
                lista_id_fase_aplicada_update.Add(btnentr.Value)
            Next
        Next
        ' Every live applied phase without an updated progress row gets a new one. Example: units
        ' 7 and 8 with phase 3, where unit 7 has applied phase 40 with progress row 90 and unit 8
        ' has nothing. Applied phase 41 is inserted for unit 8, and the re-query returns 40 and
        ' 41. Row 90 is then updated and a new progress row is inserted for 41.
        For Each id_fase_aplicada In lista_fases_aplicadas
            If Not IsDBNull(id_fase_aplicada) Then
                ' Contains compares strings, so ids in both lists must share the same text form.
                If Not lista_id_fase_aplicada_update.Contains(id_fase_aplicada) Then
                    Dim tabla_row_insert As New Hashtable() From {
                    {"f_avance", Now},
                    {"id_fase_aplicada", id_fase_aplicada},
                    {"avance", avance},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }
                    lista_avances_equipos_insert.Add(tabla_row_insert)
                End If
            End If
        Next
        If lista_avances_equipos_update.Count <> 0 Then
            ' Existing progress rows are written with id_avance_equipo named as the key column.
            objFunciones.update_insert_select_multiple_tabla(lista_avances_equipos_update, "DodoM_norravex_avances_equipos", "id_avance_equipo")

        End If
        If lista_avances_equipos_insert.Count <> 0 Then
            objFunciones.insert_multiple_tabla(lista_avances_equipos_insert, "DodoM_norravex_avances_equipos")
        End If
        If lista_unidad_equipo.Count > 0 And lista_fases_tipo_equipo.Count > 0 Then
            MsgBox("Se han insertado el avance indicado en los equipos seleccionados")
            ' Raises Click again on each button in gb_tipos_equipos whose Tag equals 1, so that
            ' handler runs again after the save.
            For Each item In objFunciones.ObtenerControles(Of Button)(gb_tipos_equipos)
                Dim btn_tipo_equipo As New Button
                If item.Tag = 1 Then
                    CType(item, Button).PerformClick()
                End If
            Next
        Else
            MsgBox("No hay datos para insertar. Proceso cancelado")
        End If

    End Sub

    ''' <summary>
    ''' Follows the same save flow as guardar_avances_equipo, limited to welded phases and to a
    ''' single unit. The value comes only from nud_avance, and only when the clicked button is
    ''' bt_guardar_avance_pulgadas.
    ''' </summary>
    Private Sub guardar_avances_pulgadas_soldadura(sender As Object, e As EventArgs)
        Dim objFunciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim btn_avance_pulgadas As New Button
        btn_avance_pulgadas = sender
        Dim ck_campo_taller As New CheckBox
        Dim tipo_pulgada As String = ""
        ' The ck_campo_taller checkbox among the button's siblings chooses the column read later:
        ' checked means pulg_campo, unchecked means pulg_taller. Without that checkbox,
        ' tipo_pulgada stays empty.
        For Each itm In objFunciones.ObtenerControles(Of CheckBox)(btn_avance_pulgadas.Parent)
            If itm.Name = "ck_campo_taller" Then
                If CType(itm, CheckBox).Checked Then
                    tipo_pulgada = "pulg_campo"
                Else
                    tipo_pulgada = "pulg_taller"
                End If
                Exit For
            End If
        Next
        Dim lista_fases_soldadas As New List(Of String)
        ' Ids of the phases flagged is_soldada = 1, used to filter the chosen phase buttons.
        lista_fases_soldadas = objFunciones.consulta_lista_string_campo_definido($"SELECT id_fase FROM DodoM_norravex_fases WHERE is_soldada = 1;", "id_fase")
        Dim tlp_codigos_equipo As New TableLayoutPanel
        Dim lista_unidad_equipo As New List(Of String)
        For Each ctrl In objFunciones.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            If ctrl.Tag = "BTT" Then
                tlp_codigos_equipo = ctrl
                Exit For
            End If
        Next
        For Each itm In objFunciones.ObtenerControles(Of Button)(tlp_codigos_equipo)
            Dim btn_equipo As New Button
            btn_equipo = itm
            If btn_equipo.Tag = 1 Then
                lista_unidad_equipo.Add(ObtenerIdUnidadEquipoBoton(btn_equipo))
                ' Exit For keeps only the first unit button whose Tag equals 1, so
                ' lista_unidad_equipo holds at most one id.
                Exit For
            End If
        Next
        Dim tlp_fases_tipo_equipo As New TableLayoutPanel
        Dim lista_fases_tipo_equipo As New List(Of String)
        For Each ctrl_fases In objFunciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If ctrl_fases.Name = "tlp_fases" Then
                tlp_fases_tipo_equipo = ctrl_fases
                Exit For
            End If
        Next
        For Each itm In objFunciones.ObtenerControles(Of Button)(tlp_fases_tipo_equipo)
            Dim btn_fases_tipo_equipo As New Button
            btn_fases_tipo_equipo = itm
            If btn_fases_tipo_equipo.Tag = 1 Then
                Dim id_dato = objFunciones.id_dato(btn_fases_tipo_equipo.Text)
                ' A chosen phase is kept only when its id_dato value is in the welded list. If
                ' none match, the list stays empty and the save is cancelled below.
                If lista_fases_soldadas.Contains(id_dato) Then
                    lista_fases_tipo_equipo.Add(objFunciones.id_dato(btn_fases_tipo_equipo.Text))
                End If

            End If
        Next

        Dim f_avance As String = Now
        Dim avance As Decimal = 0
        Dim nud_avance As New NumericUpDown
        For Each itm In objFunciones.ObtenerControles(Of NumericUpDown)(btn_avance_pulgadas.Parent)
            If itm.Name = "nud_avance" Then
                nud_avance = itm
                Exit For
            End If
        Next
        ' Any other button name leaves avance at 0, and that value is what gets written to the
        ' matched progress rows.
        If btn_avance_pulgadas.Name = "bt_guardar_avance_pulgadas" Then
            avance = nud_avance.Value
        End If

        Dim lista_btns As New List(Of Hashtable)
        For Each ue In lista_unidad_equipo
            For Each fs In lista_fases_tipo_equipo
                Dim tabla_btns As New Hashtable() From {
                            {"id_unidad_equipo", ue},
                            {"id_fase_tipo_equipo", fs}
                        }
                lista_btns.Add(tabla_btns)
            Next
        Next
        'Si faltan datos, cancelo el proceso
        If (lista_unidad_equipo.Count = 0 Or lista_fases_tipo_equipo.Count = 0) Then
            MsgBox("Proceso cancelado")
            Exit Sub
        End If
        Dim avance_pulgada = objFunciones.Consulta_string($"SELECT {tipo_pulgada} FROM DodoM_temporal_datos_sdt WHERE id_equipo = {String.Join("", lista_unidad_equipo)}", tipo_pulgada)
        Dim unidad_equipo_inlist As String = String.Join(",", lista_unidad_equipo)
        Dim fases_tipo_equipo_inlist As String = String.Join(",", lista_fases_tipo_equipo)
        'Creo fases aplicadas
        Dim tabla_existentes As New DataTable
        Dim lista_fases_aplicadas_insert As New List(Of Hashtable)
        ' As in guardar_avances_equipo, every live applied phase appears in this result; those with
        ' a live progress row are updated and the rest get a new progress row.
        tabla_existentes = objFunciones.Consulta_datatable($"SELECT f.id_fase_aplicada, f.id_unidad_equipo, f.id_fase_tipo_equipo, a.id_avance_equipo FROM DodoM_norravex_fases_aplicadas as f 
LEFT JOIN DodoM_norravex_avances_equipos AS a ON a.id_fase_aplicada=f.id_fase_aplicada AND a.f_eliminar IS NULL WHERE f.f_eliminar IS NULL 
AND f.id_unidad_equipo IN ({unidad_equipo_inlist}) AND f.id_fase_tipo_equipo IN ({fases_tipo_equipo_inlist})")
        For Each row_btns In lista_btns
            Dim id_unidad_equipo = -1
            Dim id_fase_tipo_equipo = -1

            For Each BtnEnt As DictionaryEntry In row_btns
                If BtnEnt.Key = "id_unidad_equipo" Then
                    id_unidad_equipo = BtnEnt.Value
                ElseIf BtnEnt.Key = "id_fase_tipo_equipo" Then
                    id_fase_tipo_equipo = BtnEnt.Value
                End If

            Next
            Dim existe_registro As Boolean = False
            For Each row As DataRow In tabla_existentes.Rows
                If id_unidad_equipo = row.Item("id_unidad_equipo") And id_fase_tipo_equipo = row.Item("id_fase_tipo_equipo") Then
                    existe_registro = True
                    Exit For
                End If
            Next
            If Not existe_registro Then
                Dim tabla_fases_aplicadas_insert As New Hashtable() From {
                            {"id_unidad_equipo", id_unidad_equipo},
                            {"id_fase_tipo_equipo", id_fase_tipo_equipo},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
                lista_fases_aplicadas_insert.Add(tabla_fases_aplicadas_insert)
            End If
        Next
        If lista_fases_aplicadas_insert.Count <> 0 Then
            objFunciones.insert_multiple_tabla(lista_fases_aplicadas_insert, "DodoM_norravex_fases_aplicadas")
        End If
        'obtengo los id_fases_aplicadas con nuevo id
        Dim lista_fases_aplicadas As New List(Of String)
        lista_fases_aplicadas = objFunciones.consulta_lista_string_campo_definido($"SELECT f.id_fase_aplicada FROM DodoM_norravex_fases_aplicadas AS f
WHERE f.f_eliminar IS NULL AND f.id_unidad_equipo IN ({unidad_equipo_inlist}) AND f.id_fase_tipo_equipo IN ({fases_tipo_equipo_inlist});", "id_fase_aplicada")

        Dim lista_avances_equipos_insert As New List(Of Hashtable)
        Dim lista_avances_equipos_update As New List(Of Hashtable)
        Dim lista_btns_update As New List(Of Hashtable)

        ' Same split as in the first handler: rows with a live progress row feed the update list,
        ' and the others are left to the insert pass.
        For Each row As DataRow In tabla_existentes.Rows
            If IsDBNull(row.Item("id_avance_equipo")) Then Continue For
            Dim tabla_btns As New Hashtable
            tabla_btns.Add(row.Item("id_avance_equipo"), row.Item("id_fase_aplicada"))
            lista_btns_update.Add(tabla_btns)
        Next
        Dim lista_id_fase_aplicada_update As New List(Of String)
        For Each btna In lista_btns_update
            For Each btnentr As DictionaryEntry In btna
                Dim tabla_row_update As New Hashtable() From {
                            {"id_avance_equipo", btnentr.Key},
                            {"f_avance", Now},
                            {"id_fase_aplicada", btnentr.Value},
                            {"avance", avance},
                            {"e_crear", _auth_id},
                            {"f_crear", Now}
                        }
                lista_avances_equipos_update.Add(tabla_row_update)
                lista_id_fase_aplicada_update.Add(btnentr.Value)
            Next
        Next
        ' Applied phases without an updated progress row get a new row with the same avance.
        For Each id_fase_aplicada In lista_fases_aplicadas
            If Not IsDBNull(id_fase_aplicada) Then
                If Not lista_id_fase_aplicada_update.Contains(id_fase_aplicada) Then
                    Dim tabla_row_insert As New Hashtable() From {
                    {"f_avance", Now},
                    {"id_fase_aplicada", id_fase_aplicada},
                    {"avance", avance},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                }
                    lista_avances_equipos_insert.Add(tabla_row_insert)
                End If
            End If
        Next
        If lista_avances_equipos_update.Count <> 0 Then
            objFunciones.update_insert_select_multiple_tabla(lista_avances_equipos_update, "DodoM_norravex_avances_equipos", "id_avance_equipo")

        End If
        If lista_avances_equipos_insert.Count <> 0 Then
            objFunciones.insert_multiple_tabla(lista_avances_equipos_insert, "DodoM_norravex_avances_equipos")
        End If
        If lista_unidad_equipo.Count > 0 And lista_fases_tipo_equipo.Count > 0 Then
            MsgBox("Se han insertado el avance indicado en los equipos seleccionados")
            ' As in guardar_avances_equipo, clicks the type buttons whose Tag equals 1 again after
            ' saving.
            For Each item In objFunciones.ObtenerControles(Of Button)(gb_tipos_equipos)
                Dim btn_tipo_equipo As New Button
                If item.Tag = 1 Then
                    CType(item, Button).PerformClick()
                End If
            Next
        Else
            MsgBox("No hay datos para insertar. Proceso cancelado")
        End If

    End Sub
#End Region

#Region "UNION"
    ''' <summary>
    ''' Each of these handlers builds a panel with crear_gb_multifuncional, passing a different
    ''' code. It adds the panel at column 10, row 0 of tlp_produccion_equipos, spanning 10 columns
    ''' and 4 rows.
    ''' </summary>
    Private Sub bt_resumen_avances_Click(sender As Object, e As EventArgs) Handles bt_resumen_avances.Click
        Dim gb_resumen_avances_nuevo As New GroupBox
        gb_resumen_avances_nuevo = crear_gb_multifuncional("RA")
        tlp_produccion_equipos.Controls.Add(gb_resumen_avances_nuevo, 10, 0)
        tlp_produccion_equipos.SetColumnSpan(gb_resumen_avances_nuevo, 10)
        tlp_produccion_equipos.SetRowSpan(gb_resumen_avances_nuevo, 4)
    End Sub

    ''' <summary>
    ''' Same placement, for the panel created with code "VE".
    ''' </summary>
    Private Sub bt_vincular_equipo_Click(sender As Object, e As EventArgs) Handles bt_vincular_equipo.Click
        Dim gb_vincular_nuevo As New GroupBox
        gb_vincular_nuevo = crear_gb_multifuncional("VE")
        tlp_produccion_equipos.Controls.Add(gb_vincular_nuevo, 10, 0)
        tlp_produccion_equipos.SetColumnSpan(gb_vincular_nuevo, 10)
        tlp_produccion_equipos.SetRowSpan(gb_vincular_nuevo, 4)
    End Sub

    ''' <summary>
    ''' Same placement, for the panel created with code "PE".
    ''' </summary>
    Private Sub bt_pulgadas_soldadas_Click(sender As Object, e As EventArgs) Handles bt_pulgadas_soldadas.Click
        Dim gb_pulgad_sold_nuevo As New GroupBox
        gb_pulgad_sold_nuevo = crear_gb_multifuncional("PE")
        tlp_produccion_equipos.Controls.Add(gb_pulgad_sold_nuevo, 10, 0)
        tlp_produccion_equipos.SetColumnSpan(gb_pulgad_sold_nuevo, 10)
        tlp_produccion_equipos.SetRowSpan(gb_pulgad_sold_nuevo, 4)
    End Sub
#End Region

End Class
