' Three event handlers on the production-equipment form read the current selection directly from
' its nested panels and group boxes. Each container is found by Name or Tag through
' Funciones.ObtenerControles, and a button whose Tag equals 1 counts as the selected one. One
' handler searches task buttons by text and clicks every match. Another gathers the selected task,
' contract unit and equipment type ids and opens one DesgloseProduccionInversiones form with them.
' The third links the selected task to the applied phases of the selected equipment, inserting
' only pairs not already stored. Each handler builds its own Funciones from _asunto, _auth_id and
' _id_cliente, and the handlers share only those form fields and the controls themselves.
Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

    Private Sub Buscar_tarea_Click(sender As Object, e As EventArgs)
        Dim Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim Boton As New Button : Boton = DirectCast(sender, Button)
        Dim Tlp_tareas, Tlp_tareas_equipo As New TableLayoutPanel : Dim Tb_tarea_buscada As New TextBox
        Dim Txt_buscado As String = ""

        ' Every lookup starts from a New placeholder control, so if a named container is not
        ' found, the later loops search an empty control and match nothing.
        For Each Control In Funciones.ObtenerControles(Of TableLayoutPanel)(tlp_produccion_equipos)
            If Control.Name = "tlp_crear_tareas" Then
                Tlp_tareas = Control
                Exit For
            End If
        Next
        For Each Control In Funciones.ObtenerControles(Of TableLayoutPanel)(tlp_produccion_equipos)
            If Control.Name = "tlp_tareas_equipo" Then
                Tlp_tareas_equipo = Control
                Exit For
            End If
        Next

        ' If no tb_tareas box is found, Txt_buscado stays empty, and the Contains test below then
        ' matches every button.
        For Each Control In Funciones.ObtenerControles(Of TextBox)(Tlp_tareas)
            If Control.Name = "tb_tareas" Then
                Tb_tarea_buscada = Control
                Txt_buscado = Tb_tarea_buscada.Text.Trim() ' Obtener el texto ingresado por el usuario
                Exit For
            End If
        Next
        Dim listaParaMostrar As New List(Of String)
        Dim Boton_encontrado As New Button
        Dim resultado_busqueda As String
        For Each Control In Funciones.ObtenerControles(Of Button)(Tlp_tareas_equipo)
            ' String.Contains is case-sensitive, and an empty search text matches every button.
            ' For example, searching "Pint" over buttons "Pintura", "Lijado" and "Pintado" clicks
            ' the first and third.
            If Control.Text.Contains(Txt_buscado) Then
                ' PerformClick runs each matching button's own Click handlers, as if the user had
                ' pressed it, so a search can select several tasks at once.
                DirectCast(Control, Button).PerformClick()
                resultado_busqueda = Control.Text
                listaParaMostrar.Add(resultado_busqueda)
            End If
        Next
        ' Luego, actualizas el TextBox con todo el contenido
        Tb_tarea_buscada.Text = String.Join(", ", listaParaMostrar)

        ' The box now holds the matched names, for example "Pintura, Pintado". Selecting all of it
        ' lets the next typed text replace them in one go.
        Tb_tarea_buscada.Focus()
        Tb_tarea_buscada.SelectAll()
    End Sub
    ''' <summary>
    ''' Opens the production breakdown form with ids read from the current selection. Any id with no
    ''' selected button keeps its default of -1 and is passed on as -1.
    ''' </summary>
    Sub Abrir_form_desglose_produccion(sender As Object, e As EventArgs)
        Dim Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim Boton As New Button : Boton = DirectCast(sender, Button) : Dim NombreForm As New DesgloseProduccionInversiones
        Dim NombreForm2 As String = "DesgloseProduccionInversiones" : Dim Formulario_existente As Boolean = Funciones.existe_formulario_abierto(NombreForm2)
        Dim id_tipificado_tarea As Integer = -1 : Dim id_tipo_equipo As Integer = -1 : Dim id_unidad_contrato As Integer = -1
        Dim Gb_multifuncional As New GroupBox
        For Each Control In Funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If Control.Name = "gb_multifuncional" Then
                Gb_multifuncional = Control
                Exit For
            End If
        Next
        Dim Gb_tareas As New GroupBox
        For Each Control In Funciones.ObtenerControles(Of GroupBox)(Gb_multifuncional)
            If Control.Name = "gb_tareas" Then
                Gb_tareas = Control
                Exit For
            End If
        Next
        Dim Tlp_tareas_equipo As New TableLayoutPanel
        For Each Control In Funciones.ObtenerControles(Of TableLayoutPanel)(Gb_multifuncional)
            If Control.Name = "tlp_tareas_equipo" Then
                Tlp_tareas_equipo = Control
                Exit For
            End If
        Next
        Dim Gb_listado_de_tareas As New GroupBox
        For Each Control In Funciones.ObtenerControles(Of GroupBox)(Tlp_tareas_equipo)
            If Control.Name = "gb_listado_tareas" Then
                Gb_listado_de_tareas = Control
                Exit For
            End If
        Next
        Dim Boton_tarea As New Button
        ' This loop has no Exit For, so if several task buttons carry Tag 1, the last one decides
        ' id_tipificado_tarea.
        For Each Control In Funciones.ObtenerControles(Of Button)(Gb_listado_de_tareas)
            If Control.Tag = 1 Then
                Boton_tarea = Control
                id_tipificado_tarea = Funciones.id_dato(Boton_tarea.Text)
            End If
        Next

        ' Unlike the task loop, this loop and the next stop at the first selected button, so the
        ' first selected one wins.
        For Each Control In Funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim Boton_uc As New Button
            If Control.Tag = 1 Then
                Boton_uc = Control
                id_unidad_contrato = Funciones.id_dato(Boton_uc.Text)
                Exit For
            End If
        Next
        For Each Control In Funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim Boton_tipo As New Button
            If Control.Tag = 1 Then
                Boton_tipo = Control
                id_tipo_equipo = Funciones.id_dato(Boton_tipo.Text)
                Exit For
            End If
        Next
        Dim id_unidad_equipo As Integer
        Dim tlp_gb_equipos As New TableLayoutPanel
        Dim Boton_equipo As New Button
        ' The equipment buttons sit in a child TableLayoutPanel tagged "BTT", and
        ' ObtenerIdUnidadEquipoBoton reads the id from the selected button.
        For Each Control In Funciones.ObtenerControles(Of TableLayoutPanel)(Me.gb_equipos)
            If Control.Tag = "BTT" Then
                tlp_gb_equipos = Control
                For Each Control2 In Funciones.ObtenerControles(Of Button)(tlp_gb_equipos)
                    If Control2.Tag = 1 Then
                        Boton_equipo = Control2
                        id_unidad_equipo = ObtenerIdUnidadEquipoBoton(Boton_equipo)
                        Exit For
                    End If
                Next
            End If
        Next

        ' Nothing opens unless the permission check for acceso_form_desgloseproduccioninversiones
        ' passes.
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_desgloseproduccioninversiones", Me) Then
            If Formulario_existente = False Then
                NombreForm._asunto = _asunto : NombreForm._auth_id = _auth_id : NombreForm._id_cliente = _id_cliente
                NombreForm._permisos = _permisos : NombreForm._permisos_cptcn = _permisos_cptcn
                NombreForm.id_tipificado_tarea = id_tipificado_tarea : NombreForm.id_contrato_unidad = id_unidad_contrato
                NombreForm.id_tipo_equipo = id_tipo_equipo : NombreForm.formllamador = Me : NombreForm.Show()
            Else
                Dim formBuscado As New Form
                ' The matching form is only remembered inside the loop and closed after it.
                ' Closing it during the For Each would change Application.OpenForms while it is
                ' being enumerated.
                For Each Form As Form In Application.OpenForms
                    If Form.Name = NombreForm2 Then
                        formBuscado = Form
                    End If
                Next
                formBuscado.Close()
                ' A fresh instance replaces the closed one, so the breakdown shows the ids just
                ' read. formllamador gives the new form a reference back to this form.
                Dim NombreForm3 As New DesgloseProduccionInversiones : NombreForm3._asunto = _asunto : NombreForm3._auth_id = _auth_id : NombreForm3._id_cliente = _id_cliente
                NombreForm3._permisos = _permisos : NombreForm3._permisos_cptcn = _permisos_cptcn : NombreForm3.id_tipificado_tarea = id_tipificado_tarea
                NombreForm3.id_contrato_unidad = id_unidad_contrato : NombreForm3.id_tipo_equipo = id_tipo_equipo : NombreForm3.formllamador = Me
                NombreForm3.Show()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Links the selected task to every live applied phase of the selected equipment whose phase
    ''' type is selected. It skips pairs already present in DodoM_tipificado_fase_tarea and
    ''' bulk-inserts the rest.
    ''' </summary>
    Private Sub boton_vincular_tarea_fase_aplicada(sender As Object, e As EventArgs)
        Dim Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim BotonTareaSeleccionado As New Button
        Dim boton_pulsado As Button = DirectCast(sender, Button)
        Dim Gb_multifuncional As New GroupBox
        For Each Control In Funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If Control.Name = "gb_multifuncional" Then
                Gb_multifuncional = Control
                Exit For
            End If
        Next
        Dim Gb_listado_de_tareas As New GroupBox
        For Each Control In Funciones.ObtenerControles(Of GroupBox)(Gb_multifuncional)
            If Control.Name = "gb_listado_tareas" Then
                Gb_listado_de_tareas = Control
                Exit For
            End If
        Next
        Dim tlp_tareas As New TableLayoutPanel
        For Each Control In Funciones.ObtenerControles(Of TableLayoutPanel)(Gb_listado_de_tareas)
            If Control.Name = "tlp_tareas" Then
                tlp_tareas = Control
                Exit For
            End If
        Next
        Dim Boton_tarea_elegida As New Button
        Dim id_tipificado_tarea As Integer = -1
        ' Only the first task button with Tag 1 is used; with none selected, the task id stays -1.
        For Each Control In Funciones.ObtenerControles(Of Button)(tlp_tareas)
            If Control.Tag = 1 Then
                Boton_tarea_elegida = Control
                id_tipificado_tarea = Funciones.id_dato(Boton_tarea_elegida.Text)
                Exit For
            End If
        Next
        Dim Tlp_equipos_boton As New TableLayoutPanel
        Dim lista_id_unidad_equipo As New List(Of String)
        For Each Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            If Control.Tag = "BTT" Then
                Tlp_equipos_boton = Control
                Exit For
            End If
        Next
        ' The Exit For below runs even when parsing fails, so only the first selected equipment
        ' button counts and lista_id_unidad_equipo holds at most one id.
        For Each Control In Funciones.ObtenerControles(Of Button)(Tlp_equipos_boton)
            Dim Equipo_pulsado As New Button
            Equipo_pulsado = DirectCast(Control, Button)
            If Equipo_pulsado.Tag = 1 Then
                Dim id_unidad_equipo As Long
                ' Passing the id through Long.TryParse keeps only numeric ids, written as plain
                ' digits, because these strings are pasted into the SQL IN list.
                If Long.TryParse(Convert.ToString(ObtenerIdUnidadEquipoBoton(Equipo_pulsado)), id_unidad_equipo) Then
                    lista_id_unidad_equipo.Add(id_unidad_equipo.ToString())
                End If
                Exit For
            End If
        Next

        Dim Tlp_Fases As New TableLayoutPanel
        For Each Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If Control.Name = "tlp_fases" Then
                Tlp_Fases = Control
                Exit For
            End If
        Next
        Dim lista_id_tipo_fase As New List(Of String)
        ' There is no Exit For here, so every selected phase button contributes its type id.
        For Each Control In Funciones.ObtenerControles(Of Button)(Tlp_Fases)
            Dim Boton_fase_seleccionada As New Button
            Boton_fase_seleccionada = DirectCast(Control, Button)
            If Boton_fase_seleccionada.Tag = 1 Then
                Dim id_tipo_fase As Long
                If Long.TryParse(Convert.ToString(Funciones.id_dato(Boton_fase_seleccionada.Text)), id_tipo_fase) Then
                    lista_id_tipo_fase.Add(id_tipo_fase.ToString())
                End If
            End If
        Next
        ' Either list being empty would leave an empty IN () clause, so the process stops before
        ' querying.
        If lista_id_tipo_fase.Count = 0 Or lista_id_unidad_equipo.Count = 0 Then
            MsgBox("Faltan datos. Proceso Cancelado")
            Exit Sub
        End If

        Dim dt_fases_aplicadas As New DataTable
        ' The task id is echoed as a quoted constant column, so every returned row already pairs
        ' it with an id_fase_aplicada. For example, task 5, equipment 42 and phase types 3,7 give
        ' one row ('5', id) per live applied phase of 42 with type 3 or 7.
        dt_fases_aplicadas = Funciones.Consulta_datatable("SELECT '" & id_tipificado_tarea & "' as id_tipificado_tarea, id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL AND
id_unidad_equipo IN (" & String.Join(",", lista_id_unidad_equipo) & ") AND id_fase_tipo_equipo IN (" & String.Join(",", lista_id_tipo_fase) & ");")


        ' Obtener las fases aplicadas con la tabla existente
        Dim dt_fases_aplicadas_ya_insertadas As New DataTable
        Dim lista_id_fases_aplicadas As New List(Of String)
        Dim list_insert_fase_tarea_equipo As New List(Of Hashtable)
        ' Turning the rows into hashtables lets each one later supply the values for a possible
        ' insert.
        list_insert_fase_tarea_equipo = Funciones.crear_list_of_hashtable_desde_datatable(dt_fases_aplicadas)
        If list_insert_fase_tarea_equipo.Count <> 0 Then
            For Each hash_fases_aplicadas In list_insert_fase_tarea_equipo
                Dim hashIterator As IDictionaryEnumerator = hash_fases_aplicadas.GetEnumerator()
                While hashIterator.MoveNext()
                    Dim parClaveValor As DictionaryEntry = CType(hashIterator.Current, DictionaryEntry)
                    ' Only the id_fase_aplicada entry of each row is collected; the constant task
                    ' id is ignored here.
                    If parClaveValor.Key = "id_fase_aplicada" Then
                        Dim id_fase_aplicada As Long
                        If Long.TryParse(Convert.ToString(parClaveValor.Value), id_fase_aplicada) Then
                            lista_id_fases_aplicadas.Add(id_fase_aplicada.ToString())
                        End If
                    End If
                End While

            Next
            ' Existing links are fetched only for these applied phases, and soft-deleted rows
            ' (f_eliminar set) are left out.
            dt_fases_aplicadas_ya_insertadas = Funciones.Consulta_datatable("SELECT id_fase_tarea, id_fase_aplicada, id_tipificado_tarea FROM DodoM_tipificado_fase_tarea WHERE f_eliminar IS NULL AND id_fase_aplicada IN (" & String.Join(",", lista_id_fases_aplicadas) & ")")
        End If
        ' This also covers the case where the first query returned no rows.
        If lista_id_fases_aplicadas.Count = 0 Then
            MsgBox("El equipo no tiene fases aplicadas. Proceso Cancelado")
            Exit Sub
        End If

        Dim list_insertar_tft As New List(Of Hashtable)
        ' Filtrar los diccionarios para insertar
        For Each Fase_creada_equipo In list_insert_fase_tarea_equipo
            Dim dicc_insertar As New Hashtable()
            Dim fase_ya_insertada As Boolean = False
            For Each Fila_insertada In dt_fases_aplicadas_ya_insertadas.Rows
                ' Both sides go through Convert.ToString because the task id came back as the
                ' quoted text '5', so string comparison makes '5' and 5 equal. A pair counts as
                ' already linked only if both ids match.
                If Convert.ToString(Fase_creada_equipo("id_fase_aplicada")) = Convert.ToString(Fila_insertada("id_fase_aplicada")) AndAlso
                    Convert.ToString(Fase_creada_equipo("id_tipificado_tarea")) = Convert.ToString(Fila_insertada("id_tipificado_tarea")) Then
                    fase_ya_insertada = True
                End If
            Next
            If fase_ya_insertada = False Then
                dicc_insertar.Add("id_fase_aplicada", Fase_creada_equipo("id_fase_aplicada"))
                dicc_insertar.Add("id_tipificado_tarea", Fase_creada_equipo("id_tipificado_tarea"))
                ' Each new row records who created it (_auth_id) and when (Now).
                dicc_insertar.Add("e_crear", _auth_id)
                dicc_insertar.Add("f_crear", Now)
                list_insertar_tft.Add(dicc_insertar)
            End If
        Next

        ' For example, applied phases 10, 11 and 12 for task 5, with link (11, 5) already present,
        ' insert (10, 5) and (12, 5). If every pair already exists, nothing is inserted and no
        ' message appears.
        If list_insertar_tft.Count > 0 Then
            Funciones.insert_multiple_tabla(list_insertar_tft, "DodoM_tipificado_fase_tarea")
            MsgBox("Proceso realizado")
        End If
    End Sub
End Class
