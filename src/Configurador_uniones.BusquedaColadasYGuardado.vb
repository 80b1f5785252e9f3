' Builds two single-column search panels, each a text box over a hidden list box filled from a
' database lookup. It also opens the document linked to the chosen certificate, and saves one set
' of field values as the configuration of several unions. The panels are returned to the caller
' rather than placed here. ver_documento later finds the certificate panel inside gb_coladas by
' its Name, so the names set below must stay in step with those lookups.
' guardar_configuracion_uniones gathers ids from form controls into a shared hashtable and splits
' the unions into updates and inserts by their existing live rows. It runs both writes and reports
' the outcome in a message box.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Drawing.Printing

Partial Public Class Configurador_uniones
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns a detached panel that the caller must add to gb_coladas for ver_documento to find
    ''' it. The Empleado instance built from the lookup rows handles typing, clicking and key
    ''' navigation between the text box and the list.
    ''' </summary>
    Public Function crear_tlp_buscar_certificados_coladas() As TableLayoutPanel
        Dim _funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_buscar_certificados_filtro_certificados As New TableLayoutPanel
        tlp_buscar_certificados_filtro_certificados.Location = New Point(1, 1)
        tlp_buscar_certificados_filtro_certificados.Name = "tlp_buscar_certificados_filtro_certificados"
        tlp_buscar_certificados_filtro_certificados.ColumnCount = 1
        tlp_buscar_certificados_filtro_certificados.RowCount = 2
        tlp_buscar_certificados_filtro_certificados.AutoSize = True
        tlp_buscar_certificados_filtro_certificados.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Row 0 is fixed at 30 pixels for the text box. Row 1 is the only percent row, so it takes
        ' all remaining height whatever its value (0.5 here).
        For fila = 0 To tlp_buscar_certificados_filtro_certificados.RowCount - 1
            If fila = 0 Then
                tlp_buscar_certificados_filtro_certificados.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp_buscar_certificados_filtro_certificados.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_buscar_certificados_filtro_certificados.RowCount))
            End If
        Next
        ' With one column the percent is 1/1 = 1, so the single column spans the full width.
        For columna = 0 To tlp_buscar_certificados_filtro_certificados.ColumnCount - 1
            tlp_buscar_certificados_filtro_certificados.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_buscar_certificados_filtro_certificados.ColumnCount))
        Next
        tlp_buscar_certificados_filtro_certificados.Dock = DockStyle.Fill
        Dim tb_certificado As New TextBox
        Dim lbx_certificado As New ListBox
        ' The numeric first argument selects the kind of control the helper builds. The result is
        ' assigned to TextBox and ListBox variables, so a helper returning another type would fail
        ' at run time.
        tb_certificado = _funciones.crear_cuadro_herramienta(2, "tb_certificado", "", "", 1)
        lbx_certificado = _funciones.crear_cuadro_herramienta(9, "lbx_certificado", "", "", 1)
        lbx_certificado.Visible = False

        ' The lookup is read once, when the panel is built, so rows added to the table later
        ' appear only after the panel is rebuilt.
        Dim consulta_certificados As String = "Select id_certificado_colada As id, cod_certificado_colada As cod FROM gstpr_wm_certificados_coladas ORDER BY cod_certificado_colada ASC;"
        Dim consulta_certificados_lista As List(Of String) = _funciones.consulta_lista_string(consulta_certificados)
        Dim c_input_certificados As New Empleado(_auth_id, consulta_certificados_lista, Now)

        AddHandler tb_certificado.TextChanged, AddressOf c_input_certificados.tb_TextChanged
        AddHandler tb_certificado.Click, AddressOf c_input_certificados.input_Click
        AddHandler lbx_certificado.KeyUp, AddressOf c_input_certificados.lista_autocomplete_KeyUp


        ' AccessibleName holds the lookup SQL rather than a display label, so code reading this
        ' property gets the query text.
        lbx_certificado.AccessibleName = consulta_certificados
        ' Both search panels register the same callback, llamar_a_crear_tlp_botones_coladas, so
        ' leaving either list leads to the same follow-up through ListBox_leavePressed.
        RegistrarListBox_leave(lbx_certificado, AddressOf llamar_a_crear_tlp_botones_coladas)
        AddHandler lbx_certificado.Leave, AddressOf ListBox_leavePressed
        tlp_buscar_certificados_filtro_certificados.Controls.Add(tb_certificado, 0, 0)
        tlp_buscar_certificados_filtro_certificados.Controls.Add(lbx_certificado, 0, 1)

        Return tlp_buscar_certificados_filtro_certificados

    End Function

    ''' <summary>
    ''' Any earlier panel with this name is removed from gb_coladas and disposed before a new one is
    ''' built, so repeated calls do not leave a second copy alongside the new panel. The caller
    ''' still has to add the returned panel.
    ''' </summary>
    Public Function crear_tlp_buscar_coladas() As TableLayoutPanel
        Dim _funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tlb As TableLayoutPanel In _funciones.ObtenerControles(Of TableLayoutPanel)(gb_coladas)
            ' The new instance is replaced at once by the loop item; only the Name check decides
            ' what is removed.
            Dim tlp As New TableLayoutPanel
            tlp = tlb
            If tlp.Name = "tlp_buscar_coladas_filtro_coladas" Then
                gb_coladas.Controls.Remove(tlp)
                tlp.Dispose()
            End If
        Next
        Dim tlp_buscar_coladas_filtro_coladas As New TableLayoutPanel
        tlp_buscar_coladas_filtro_coladas.Location = New Point(1, 1)
        tlp_buscar_coladas_filtro_coladas.Name = "tlp_buscar_coladas_filtro_coladas"
        tlp_buscar_coladas_filtro_coladas.ColumnCount = 1
        tlp_buscar_coladas_filtro_coladas.RowCount = 2
        tlp_buscar_coladas_filtro_coladas.AutoSize = True
        tlp_buscar_coladas_filtro_coladas.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For fila = 0 To tlp_buscar_coladas_filtro_coladas.RowCount - 1
            If fila = 0 Then
                tlp_buscar_coladas_filtro_coladas.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp_buscar_coladas_filtro_coladas.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_buscar_coladas_filtro_coladas.RowCount))
            End If
        Next
        For columna = 0 To tlp_buscar_coladas_filtro_coladas.ColumnCount - 1
            tlp_buscar_coladas_filtro_coladas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_buscar_coladas_filtro_coladas.ColumnCount))
        Next
        tlp_buscar_coladas_filtro_coladas.Dock = DockStyle.Fill
        Dim tb_colada As New TextBox
        Dim lbx_colada As New ListBox
        tb_colada = _funciones.crear_cuadro_herramienta(2, "tb_colada", "", "", 1)
        lbx_colada = _funciones.crear_cuadro_herramienta(9, "lbx_colada", "", "", 1)
        lbx_colada.Visible = False

        ' Same shape as the certificate lookup, with the same id and cod aliases, but reading the
        ' heat table.
        Dim consulta_coladas As String = "Select id_colada As id, cod_colada As cod FROM gstpr_wm_colada ORDER BY cod_colada ASC;"
        Dim consulta_coladas_lista As List(Of String) = _funciones.consulta_lista_string(consulta_coladas)
        Dim c_input_coladas As New Empleado(_auth_id, consulta_coladas_lista, Now)

        AddHandler tb_colada.TextChanged, AddressOf c_input_coladas.tb_TextChanged
        AddHandler tb_colada.Click, AddressOf c_input_coladas.input_Click
        AddHandler lbx_colada.KeyUp, AddressOf c_input_coladas.lista_autocomplete_KeyUp


        lbx_colada.AccessibleName = consulta_coladas
        RegistrarListBox_leave(lbx_colada, AddressOf llamar_a_crear_tlp_botones_coladas)
        AddHandler lbx_colada.Leave, AddressOf ListBox_leavePressed
        tlp_buscar_coladas_filtro_coladas.Controls.Add(tb_colada, 0, 0)
        tlp_buscar_coladas_filtro_coladas.Controls.Add(lbx_colada, 0, 1)

        Return tlp_buscar_coladas_filtro_coladas
    End Function

    ''' <summary>
    ''' Has the standard event signature so it can be wired to a Click. If the certificate panel or
    ''' its text box is not found, id_certificado stays -1 and the viewer is still called with -1.
    ''' </summary>
    Public Sub ver_documento(sender As Object, e As EventArgs)
        Dim _funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The same grouping value goes to both the GestorDocumental constructor and
        ' funcion_ver_documento.
        Dim agrupacion_fecha As Integer = 98
        Dim tlp_vdoc As New TableLayoutPanel
        For Each ctrl As Control In _funciones.ObtenerControles(Of TableLayoutPanel)(gb_coladas)
            If ctrl.Name = "tlp_buscar_certificados_filtro_certificados" Then
                tlp_vdoc = ctrl
                Exit For
            End If
        Next
        Dim tb_certificado As New TextBox
        Dim id_certificado As Integer = -1
        For Each _ctrl As Control In _funciones.ObtenerControles(Of TextBox)(tlp_vdoc)
            If _ctrl.Name = "tb_certificado" Then
                tb_certificado = _ctrl
                ' An empty text box ends the method with a message and opens nothing.
                If tb_certificado.Text <> "" Then
                    ' id_dato turns the displayed text back into an id, so the text must be in the
                    ' form that helper expects.
                    id_certificado = _funciones.id_dato(tb_certificado.Text)

                Else
                    MsgBox("No hay documentación vinculada")
                    Exit Sub

                End If

                Exit For
            End If
        Next
        Dim _gestor_documental_validacion As New GestorDocumental(_asunto, _auth_id, _id_cliente, agrupacion_fecha)
        _gestor_documental_validacion.funcion_ver_documento(id_certificado, agrupacion_fecha)
    End Sub


    ''' <summary>
    ''' Saves one shared set of values to every union in lista_uniones. Unions with a live
    ''' configuration row are updated through update_manteniendo_historico, and the rest get new
    ''' rows. Every entry must convert with CInt, or building the query throws.
    ''' </summary>
    Public Async Function guardar_configuracion_uniones(ByVal lista_uniones As List(Of String)) As Task(Of DataSet)
        Dim _funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Every row, whether updated or inserted, is stamped with the current user id and time.
        Dim hashtable_comun As New Hashtable From {
           {"e_crear", _auth_id},
           {"f_crear", Now}
        }
        Dim cb_material_base As New ComboBox
        Dim id_material_base As Integer = -1

        For Each _ctrl As Control In _funciones.ObtenerControles(Of ComboBox)(gb_material_aporte)
            If _ctrl.Name = "cb_material_aporte" Then
                Dim cb As New ComboBox
                cb = _ctrl
                ' CInt of an unselected SelectedValue (Nothing) gives 0, so id_material_base
                ' becomes 0 rather than -1. If no combo with this name exists, the key is simply
                ' absent.
                id_material_base = CInt(cb.SelectedValue)
                hashtable_comun.Add("id_material_base", id_material_base)
                Exit For
            End If
        Next

        Dim tlp_elemento1 As New TableLayoutPanel
        For Each _ctrl As Control In _funciones.ObtenerControles(Of TableLayoutPanel)(gb_elemento1)
            If _ctrl.Name = "tlp_elemento1" Then
                tlp_elemento1 = _ctrl
                Exit For
            End If
        Next

        Dim id_elemento1 As Integer = -1
        Dim id_rating1 As Integer = -1
        Dim id_diametro1 As Integer = -1
        Dim id_colada1 As Integer = -1
        Dim id_reduccion1 As Integer = -1

        ' Only non-empty text boxes contribute, and an empty field leaves its key out of the
        ' hashtable. For example, tb_elemento filled and tb_rating empty yields id_elemento1 but
        ' no id_rating1. Hashtable.Add throws if two boxes in the panel share a name.
        For Each _ctrl As Control In _funciones.ObtenerControles(Of TextBox)(tlp_elemento1)
            If _ctrl.Text <> "" Then
                Select Case _ctrl.Name
                    Case "tb_elemento"
                        id_elemento1 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_elemento1", id_elemento1)
                    Case "tb_rating"
                        id_rating1 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_rating1", id_rating1)
                    Case "tb_diametro"
                        id_diametro1 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_diametro1", id_diametro1)
                    Case "tb_colada"
                        id_colada1 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_colada1", id_colada1)
                    Case "tb_reduccion"
                        id_reduccion1 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_reduccion1", id_reduccion1)
                End Select
            End If
        Next

        Dim tlp_elemento2 As New TableLayoutPanel
        For Each _ctrl As Control In _funciones.ObtenerControles(Of TableLayoutPanel)(gb_elemento2)
            If _ctrl.Name = "tlp_elemento2" Then
                tlp_elemento2 = _ctrl
                Exit For
            End If
        Next

        Dim id_elemento2 As Integer = -1
        Dim id_rating2 As Integer = -1
        Dim id_diametro2 As Integer = -1
        Dim id_colada2 As Integer = -1
        Dim id_reduccion2 As Integer = -1

        ' Same control names as element 1, but the 2 suffix keeps these keys distinct in the
        ' shared hashtable.
        For Each _ctrl As Control In _funciones.ObtenerControles(Of TextBox)(tlp_elemento2)
            If _ctrl.Text <> "" Then
                Select Case _ctrl.Name
                    Case "tb_elemento"
                        id_elemento2 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_elemento2", id_elemento2)
                    Case "tb_rating"
                        id_rating2 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_rating2", id_rating2)
                    Case "tb_diametro"
                        id_diametro2 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_diametro2", id_diametro2)
                    Case "tb_colada"
                        id_colada2 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_colada2", id_colada2)
                    Case "tb_reduccion"
                        id_reduccion2 = _funciones.id_dato(_ctrl.Text)
                        hashtable_comun.Add("id_reduccion2", id_reduccion2)
                End Select
            End If
        Next
        Dim list_sql_actualizar_notificacion As New List(Of Hashtable)
        ' Fetches the non-deleted rows (f_eliminar IS NULL) for the given unions. CInt keeps the
        ' IN list numeric: {"12","15"} becomes IN (12,15).
        list_sql_actualizar_notificacion = _funciones.crear_list_of_hashtable_desde_datatable(_funciones.Consulta_datatable("SELECT id_datos_configuracion_union, id_union " & vbCrLf &
                                                                  "FROM gstpr_wm_datos_caracteristicas_union_configuracion WHERE id_union IN (" & String.Join(",", lista_uniones.Select(Function(u) CInt(u))) & ") AND f_eliminar IS NULL"))
        Dim list_sql_actualizar As New List(Of Hashtable)
        Dim list_sql_insertar As New List(Of Hashtable)
        For Each union In lista_uniones
            Dim update As Boolean = False
            Dim id_configuracion_union As Integer = -1
            Dim id_union As Integer = CInt(union)
            ' Every returned row is scanned; if a union matches more than one row, the id from the
            ' last match is kept.
            For Each actualizar In list_sql_actualizar_notificacion
                If actualizar.Item("id_union") = union Then
                    update = True
                    id_configuracion_union = CInt(actualizar.Item("id_datos_configuracion_union"))
                End If
            Next
            If update Then
                Dim hashtable_actualizar As New Hashtable
                ' Clone gives each union its own shallow copy of the shared values, so the
                ' per-union keys added next stay out of hashtable_comun. For example, unions 12
                ' and 15 with rows and 20 without produce two update tables and one insert table.
                hashtable_actualizar = CType(hashtable_comun.Clone, Hashtable)
                hashtable_actualizar.Add("id_datos_configuracion_union", id_configuracion_union)
                hashtable_actualizar.Add("id_union", id_union)
                list_sql_actualizar.Add(hashtable_actualizar)
            Else
                Dim hashtable_insertar As New Hashtable
                hashtable_insertar = CType(hashtable_comun.Clone, Hashtable)
                hashtable_insertar.Add("id_union", id_union)
                list_sql_insertar.Add(hashtable_insertar)
            End If
        Next
        ' Counts the branches that returned rows. Success is reported only when every branch that
        ' ran returned rows; an empty union list gives 0 and the failure message.
        Dim proceso_insertar As Integer = 0
        Dim ds_retorno = New DataSet
        If list_sql_actualizar.Count > 0 Then
            Dim resultado = Await _funciones.update_manteniendo_historico(list_sql_actualizar, "gstpr_wm_datos_caracteristicas_union_configuracion",
                                              "id_datos_configuracion_union", "guardar_configuracion_uniones")
            ds_retorno = resultado
            ' An update counts only if both the first and second tables have rows. And evaluates
            ' both sides, so the DataSet must hold at least two tables.
            If ds_retorno.Tables(0).Rows.Count > 0 And ds_retorno.Tables(1).Rows.Count > 0 Then
                proceso_insertar += 1
            End If

        End If
        Dim dt_retorno As New DataTable
        Dim dt_insertar = New DataTable
        If list_sql_insertar.Count > 0 Then
            ' Inserts pass an empty dt_insertar, and any returned row counts as success.
            Dim resultado = Await _funciones.returning_update_multiple(list_sql_insertar, "gstpr_wm_datos_caracteristicas_union_configuracion",
                             "id_datos_configuracion_union", dt_insertar, "guardar_configuracion_uniones")
            dt_retorno = resultado
            If dt_retorno.Rows.Count > 0 Then
                proceso_insertar += 1
            End If
        End If
        Select Case proceso_insertar
            ' The expected count is the number of branches that ran, with a minimum of 1. For
            ' example, if updates and inserts both ran and the insert returned no rows, the count
            ' is 1 against 2 expected, and the failure message shows.
            Case Math.Max(1, If(list_sql_actualizar.Count > 0, 1, 0) + If(list_sql_insertar.Count > 0, 1, 0))
                MsgBox("Proceso realizado")
            Case Else
                MsgBox("No se ha podido concluir el proceso.")
        End Select
        ' Only the update DataSet is returned, while the insert result feeds only the count. With
        ' inserts alone, the caller receives an empty DataSet.
        Return ds_retorno


    End Function
End Class
