Partial Public Class Ensayos
    Inherits Form

    ''' <summary>
    ''' Every input is located by control name inside gb_porcentaje_end. If a named control is not
    ''' found, its value keeps its default (0 for percentages, -1 for ids), and the check further
    ''' down cancels the save.
    ''' </summary>
    Private Sub guardar_porcentaje_de_end(sender As Object, e As EventArgs)
        Dim clase_funciones As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim boton_auxiliar As New Button
        Dim button_click As Button
        Dim boton_pulsado As String = CType(sender, Button).Name
        Select Case boton_pulsado
            Case "bt_ac", "bt_aleado"

            Case "bt_inox"

        End Select

        Dim tlp_modificar_porcentaje As New TableLayoutPanel
        ' Only the first TableLayoutPanel named "tlp_porcentaje_end" is used. The text boxes and
        ' buttons below are searched inside it.
        For Each c As Control In clase_funciones.ObtenerControles(Of TableLayoutPanel)(gb_porcentaje_end)
            If c.Name = "tlp_porcentaje_end" Then
                tlp_modificar_porcentaje = CType(c, TableLayoutPanel)
                Exit For
            End If
        Next
        Dim ac_value As Integer = 0
        Dim txtbox_auxiliar As New TextBox
        For Each c As Control In clase_funciones.ObtenerControles(Of TextBox)(tlp_modificar_porcentaje)
            If c.Name = "tb_p_req_ac" Then
                ' Empty or non-numeric text leaves the value at 0, so the missing-data check below
                ' cancels the save.
                Integer.TryParse(CType(c, TextBox).Text, ac_value)
                Exit For
            End If
        Next
        Dim inox_value As Integer = 0
        Dim txtbox_auxiliar2 As New TextBox
        For Each c As Control In clase_funciones.ObtenerControles(Of TextBox)(tlp_modificar_porcentaje)
            If c.Name = "tb_p_req_inox" Then
                Integer.TryParse(CType(c, TextBox).Text, inox_value)
                Exit For
            End If
        Next
        Dim aleado_value As Integer = 0
        Dim txtbox_auxiliar3 As New TextBox
        For Each c As Control In clase_funciones.ObtenerControles(Of TextBox)(tlp_modificar_porcentaje)
            If c.Name = "tb_p_req_aleado" Then
                Integer.TryParse(CType(c, TextBox).Text, aleado_value)
                Exit For
            End If
        Next

        Dim id_tipo_union As Integer = -1
        Dim boton_auxiliar2 As New Button
        For Each c As Control In clase_funciones.ObtenerControles(Of Button)(tlp_modificar_porcentaje)
            If c.Name = "bt_tipo_union" Then
                ' The union type id travels in the button's AccessibleName string and is converted
                ' to Integer on assignment. A non-numeric name raises a conversion error instead
                ' of leaving -1.
                id_tipo_union = CType(c, Button).AccessibleName
                Exit For
            End If
        Next


        Dim id_tipoensayo As Integer = -1
        Dim boton_auxiliar3 As New Button
        For Each c As Control In clase_funciones.ObtenerControles(Of Button)(tlp_modificar_porcentaje)
            If c.Name = "bt_tipo_end" Then
                ' The test type id is read the same way, from the AccessibleName of bt_tipo_end.
                id_tipoensayo = CType(c, Button).AccessibleName
                Exit For
            End If
        Next
        ' A zero in any of the three percentages counts as missing data, so a percentage of 0 can
        ' never be stored through this handler.
        If id_tipoensayo = -1 Or id_tipo_union = -1 Or ac_value = 0 Or aleado_value = 0 Or inox_value = 0 Then
            MsgBox("Faltan datos para poder guardar el porcentaje indicado.Proceso cancelado")
            Exit Sub
        End If
        Dim dt_porcentajes_end As New DataTable
        Dim data As New List(Of Hashtable)
        ' Selects the non-deleted percentage rows for the current asunto, union type and test
        ' type. All three values are concatenated into the SQL text as session variables.
        dt_porcentajes_end = clase_funciones.Consulta_datatable("SET @id_asunto= " & asunto_ & ";
SET @id_tipo_union=" & id_tipo_union & ";
SET @id_tipo_end=" & id_tipoensayo & ";
SELECT
p.*
FROM gstpr_wm_porcentajes_end as p
WHERE p.id_asunto=@id_asunto AND p.id_tipo_union=@id_tipo_union AND p.id_tipoensayo=@id_tipo_end AND p.f_eliminar IS NULL")
        For Each row As Object In dt_porcentajes_end.Rows
            Dim objDataDB As New Hashtable
            ' Each row becomes a one-entry Hashtable keyed by id_porcentaje_end, with the material
            ' id as its value. That gives data exactly one entry per existing row.
            objDataDB.Add(row("id_porcentaje_end"), row("id_material_porcentaje_end"))
            Dim wave_wm_end As Hashtable = objDataDB
            data.Add(wave_wm_end)
        Next


        Dim oldData As New List(Of Hashtable)
        Dim newData As New List(Of Hashtable)

        If data.Count > 0 Then
            For Each registro As Hashtable In data
                For Each ht_data As DictionaryEntry In registro
                    Dim porcentaje As Integer = 0
                    ' The material id picks which typed value applies. For example, a row with
                    ' material 2 and an aleado box holding 25 gets porcentaje 25. A material id
                    ' outside 1–3 keeps porcentaje 0.
                    Select Case ht_data.Value
                        Case 1 'ac
                            porcentaje = ac_value
                        Case 2 'aleado
                            porcentaje = aleado_value
                        Case 3 'inox
                            porcentaje = inox_value
                    End Select
                    ' Update records carry the row key id_porcentaje_end but no id_asunto. The key
                    ' column name is passed to update_insert_select_multiple_tabla below.
                    Dim reg_hash As New Hashtable
                    reg_hash.Add("id_porcentaje_end", ht_data.Key)
                    reg_hash.Add("id_material_porcentaje_end", ht_data.Value)
                    reg_hash.Add("id_tipoensayo", id_tipoensayo)
                    reg_hash.Add("id_tipo_union", id_tipo_union)
                    reg_hash.Add("porcentaje", porcentaje)
                    reg_hash.Add("e_crear", _auth_id)
                    reg_hash.Add("f_crear", Now)
                    newData.Add(reg_hash)
                Next
            Next
        Else
            ' With no existing rows, three new rows are built, one each for material ids 1, 2 and
            ' 3, which the Select above pairs with ac, aleado and inox. Each row includes
            ' id_asunto, so the rows can be found by the query above on the next save.
            Dim reg_hash As New Hashtable
            reg_hash.Add("id_material_porcentaje_end", 1)
            reg_hash.Add("id_tipoensayo", id_tipoensayo)
            reg_hash.Add("id_tipo_union", id_tipo_union)
            reg_hash.Add("porcentaje", ac_value)
            reg_hash.Add("id_asunto", asunto_)
            reg_hash.Add("e_crear", _auth_id)
            reg_hash.Add("f_crear", Now)

            Dim reg_hash2 As New Hashtable
            reg_hash2.Add("id_material_porcentaje_end", 2)
            reg_hash2.Add("id_tipoensayo", id_tipoensayo)
            reg_hash2.Add("id_tipo_union", id_tipo_union)
            reg_hash2.Add("porcentaje", aleado_value)
            reg_hash2.Add("id_asunto", asunto_)
            reg_hash2.Add("e_crear", _auth_id)
            reg_hash2.Add("f_crear", Now)

            Dim reg_hash3 As New Hashtable
            reg_hash3.Add("id_material_porcentaje_end", 3)
            reg_hash3.Add("id_tipoensayo", id_tipoensayo)
            reg_hash3.Add("id_tipo_union", id_tipo_union)
            reg_hash3.Add("porcentaje", inox_value)
            reg_hash3.Add("id_asunto", asunto_)
            reg_hash3.Add("e_crear", _auth_id)
            reg_hash3.Add("f_crear", Now)

            ' These insert records go into oldData, which is sent to insert_multiple_tabla.
            oldData.Add(reg_hash)
            oldData.Add(reg_hash2)
            oldData.Add(reg_hash3)
        End If


        ' The two branches above are exclusive. Each call therefore fills only one of newData and
        ' oldData, and the user sees exactly one confirmation message.
        If newData.Count <> 0 Then
            clase_funciones.update_insert_select_multiple_tabla(newData, "gstpr_wm_porcentajes_end", "id_porcentaje_end")
            MsgBox("Se han modificado los porcentajes")
        End If
        If oldData.Count <> 0 Then
            clase_funciones.insert_multiple_tabla(oldData, "gstpr_wm_porcentajes_end")
            MsgBox("Se han insertado los porcentajes")
        End If


    End Sub
    Public Function crear_tlp_remesas() As TableLayoutPanel
        Dim clase_func As New Funciones(asunto_, _auth_id, id_cliente_)
        Dim tlp_configuracion As New TableLayoutPanel
        tlp_configuracion.Location = New System.Drawing.Point(1, 1)
        tlp_configuracion.Name = "tlp_remesas"
        tlp_configuracion.ColumnCount = 6
        tlp_configuracion.RowCount = 5

        tlp_configuracion.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_configuracion.AutoSize = True
        tlp_configuracion.Tag = 0

        For i As Integer = 0 To tlp_configuracion.ColumnCount
            tlp_configuracion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / (tlp_configuracion.ColumnCount)))
        Next
        ' Row 0 holds the search box and the three buttons. Rows 1–3 are fixed at 30 pixels for
        ' the label/field pairs, and the last row takes a percentage share.
        For i As Integer = 0 To tlp_configuracion.RowCount - 1
            If i = 0 Then
                ' This height is computed from the panel's width at this point, before Dock = Fill
                ' resizes the panel.
                Dim property_r As New RowStyle(SizeType.Absolute, (tlp_configuracion.Width() / tlp_configuracion.ColumnCount) - 1)
                tlp_configuracion.RowStyles.Add(property_r)
            ElseIf i = tlp_configuracion.RowCount - 1 Then
                Dim property_r As New RowStyle(SizeType.Percent, 1)
                tlp_configuracion.RowStyles.Add(property_r)
            Else
                Dim property_r As New RowStyle(SizeType.Absolute, 30)
                tlp_configuracion.RowStyles.Add(property_r)
            End If
        Next
        tlp_configuracion.Dock = DockStyle.Fill

        ' Row 0, columns 3–5 hold the create, refresh and add buttons. The search box fills
        ' columns 0–2.
        Dim bt_remesa As New Button
        bt_remesa = clase_func.crear_cuadro_herramienta(5, "bt_remesa", "", 0, 1)
        bt_remesa.Dock = DockStyle.Fill
        Dim var As String = "mas1"
        bt_remesa.BackgroundImage = My.Resources.ResourceManager.GetObject(var)
        bt_remesa.BackgroundImageLayout = ImageLayout.Zoom
        bt_remesa.TextImageRelation = TextImageRelation.ImageAboveText

        ' Clicking opens End_Remesa, or brings an already open one forward, through listar_remesa.
        AddHandler bt_remesa.Click, AddressOf listar_remesa
        Dim tooltip_insertar As New ToolTip
        tooltip_insertar.SetToolTip(bt_remesa, "crear una remesa")
        tlp_configuracion.Controls.Add(bt_remesa, 3, 0)


        Dim bt_actualizar_remesa As New Button
        bt_actualizar_remesa = clase_func.crear_cuadro_herramienta(5, "bt_actualizar_remesa", "", 0, 1)
        bt_actualizar_remesa.Dock = DockStyle.Fill
        var = "actualizar1"
        bt_actualizar_remesa.BackgroundImage = My.Resources.ResourceManager.GetObject(var)
        bt_actualizar_remesa.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_remesa.TextImageRelation = TextImageRelation.ImageAboveText
        ' Refreshing replaces the search box and list so that autocomplete sees remesas created
        ' since the panel was built.
        AddHandler bt_actualizar_remesa.Click, AddressOf cargar_remesas
        tooltip_insertar.SetToolTip(bt_actualizar_remesa, "refresca el listado de remesas")
        tlp_configuracion.Controls.Add(bt_actualizar_remesa, 4, 0)

        Dim bt_añadir_a_remesa As New Button
        bt_añadir_a_remesa = clase_func.crear_cuadro_herramienta(5, "bt_añadir_a_remesa", "", 0, 1)
        bt_añadir_a_remesa.Dock = DockStyle.Fill
        var = "checkverde"
        bt_añadir_a_remesa.BackgroundImage = My.Resources.ResourceManager.GetObject(var)
        bt_añadir_a_remesa.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_a_remesa.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_añadir_a_remesa.Click, AddressOf marcar_end
        tooltip_insertar.SetToolTip(bt_añadir_a_remesa, "añade a la remesa los ensayos seleccionados sobre las uniones marcadas")
        tlp_configuracion.Controls.Add(bt_añadir_a_remesa, 5, 0)

        ' Labels sit in column 3, and their matching fields span columns 4–5 on the same row.
        Dim lb_fecha As New Label
        lb_fecha = clase_func.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tlp_configuracion.Controls.Add(lb_fecha, 3, 1)

        Dim dtp_remesa As New Button
        dtp_remesa = clase_func.crear_cuadro_herramienta(5, "dtp_remesa", "", 1, 1)
        tlp_configuracion.Controls.Add(dtp_remesa, 4, 1)
        tlp_configuracion.SetColumnSpan(dtp_remesa, 2)

        Dim lb_laboratorio As New Label
        lb_laboratorio = clase_func.crear_cuadro_herramienta(4, "lb_laboratorio", "LAB", 0, 1)
        tlp_configuracion.Controls.Add(lb_laboratorio, 3, 2)

        Dim lb_ventana As New Label
        lb_ventana = clase_func.crear_cuadro_herramienta(4, "lb_ventana", "VENTANA", 0, 1)
        tlp_configuracion.Controls.Add(lb_ventana, 3, 3)

        Dim cb_laboratorio As New Button
        cb_laboratorio = clase_func.crear_cuadro_herramienta(5, "cb_laboratorio", "", 0, 1)
        tlp_configuracion.Controls.Add(cb_laboratorio, 4, 2)
        tlp_configuracion.SetColumnSpan(cb_laboratorio, 2)

        Dim cb_ventana As New Button
        cb_ventana = clase_func.crear_cuadro_herramienta(5, "cb_ventana", "", 0, 1)
        tlp_configuracion.Controls.Add(cb_ventana, 4, 3)
        tlp_configuracion.SetColumnSpan(cb_ventana, 2)

        Dim tb_remesa As New TextBox
        ' cargar_remesas finds this box by the name "id_end_remesa". The name and its cell at
        ' column 0, row 0 must match there.
        tb_remesa = clase_func.crear_cuadro_herramienta(2, "id_end_remesa", "", 0, 1)
        tlp_configuracion.Controls.Add(tb_remesa, 0, 0)
        tlp_configuracion.SetColumnSpan(tb_remesa, 3)

        ' The list starts hidden and covers rows 1–3 of columns 0–2. It overlaps none of the
        ' labels or fields, which all start at column 3.
        Dim lista As New ListBox
        lista.Name = "lbx_remesa"
        lista.Dock = DockStyle.Fill
        lista.Visible = False
        tlp_configuracion.Controls.Add(lista, 0, 1)
        tlp_configuracion.SetRowSpan(lista, 3)
        tlp_configuracion.SetColumnSpan(lista, 3)

        Dim consulta As String = "SELECT id_end_remesa as id, cod_end_remesa as cod FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto = " & asunto_
        todos_datos = clase_func.consulta_lista_string(consulta)
        Dim clase_rel = New Empleado(asunto_, todos_datos, Now)

        ' Handlers on the same event run in the order they were added. The Empleado handler
        ' therefore processes each text change before actualizar_datos_remesa runs.
        AddHandler tb_remesa.TextChanged, AddressOf clase_rel.tb_TextChanged
        AddHandler tb_remesa.TextChanged, AddressOf actualizar_datos_remesa
        AddHandler tb_remesa.Click, AddressOf clase_rel.input_Click

        AddHandler lista.KeyUp, AddressOf clase_rel.lista_autocomplete_KeyUp
        Return tlp_configuracion
    End Function
    ''' <summary>
    ''' Refreshes the remesa list by discarding the search box and list and recreating them. A new
    ''' Empleado is built so that autocomplete uses the newly queried data instead of the list
    ''' captured earlier.
    ''' </summary>
    Public Sub cargar_remesas(sender As Button, e As EventArgs)


        Dim clase_rel = New Funciones(asunto_, _auth_id, id_cliente_)
        Dim tlp_abuelo As New TableLayoutPanel

        ' The panel is found by the name "tlp_remesas" anywhere in the form, so crear_tlp_remesas
        ' must already have placed it.
        For Each c As Control In clase_rel.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_remesas" Then
                tlp_abuelo = CType(c, TableLayoutPanel)
                Exit For
            End If
        Next
        Dim tb_remesa As New TextBox
        Dim lista As New ListBox
        For Each c As Control In clase_rel.ObtenerControles(Of TextBox)(tlp_abuelo)
            If c.Name = "id_end_remesa" Then
                tb_remesa = CType(c, TextBox)
            End If
        Next
        For Each c As Control In clase_rel.ObtenerControles(Of ListBox)(tlp_abuelo)
            ' Any ListBox in the panel is taken and cleared. If several exist, the last one found
            ' is removed below.
            If TypeOf c Is ListBox Then
                lista = CType(c, ListBox)
                lista.Items.Clear()
            End If
        Next
        ' The old controls are removed from the panel before being disposed, so the new ones can
        ' take the same cells.
        tlp_abuelo.Controls.Remove(tb_remesa)
        tlp_abuelo.Controls.Remove(lista)
        tb_remesa.Dispose()
        lista.Dispose()


        ' The cells and spans repeat those used in crear_tlp_remesas. A layout change there must
        ' be copied here.
        Dim tb_remesa2 As New TextBox
        tb_remesa2 = clase_rel.crear_cuadro_herramienta(2, "id_end_remesa", "", 0, 1)
        tlp_abuelo.Controls.Add(tb_remesa2, 0, 0)
        tlp_abuelo.SetColumnSpan(tb_remesa2, 3)

        Dim lista2 As New ListBox
        lista2.Name = "lbx_remesa"
        lista2.Dock = DockStyle.Fill
        lista2.Visible = False
        tlp_abuelo.Controls.Add(lista2, 0, 1)
        tlp_abuelo.SetRowSpan(lista2, 3)
        tlp_abuelo.SetColumnSpan(lista2, 3)

        Dim consulta As String = "SELECT id_end_remesa as id, cod_end_remesa as cod FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto = " & asunto_
        todos_datos = clase_rel.consulta_lista_string(consulta)

        Dim clase_rel_2 = New Empleado(asunto_, todos_datos, Now)

        AddHandler tb_remesa2.TextChanged, AddressOf clase_rel_2.tb_TextChanged
        AddHandler tb_remesa2.TextChanged, AddressOf actualizar_datos_remesa
        AddHandler tb_remesa2.Click, AddressOf clase_rel_2.input_Click

        AddHandler lista2.KeyUp, AddressOf clase_rel_2.lista_autocomplete_KeyUp

    End Sub

    ''' <summary>
    ''' The remesa text comes from the last TextBox found inside gb_remesas.
    ''' </summary>
    Public Sub listar_remesa(sender As System.Windows.Forms.Button, e As EventArgs)
        Dim clase_end = New Funciones(asunto_, _auth_id, id_cliente_)
        Dim tb_remesa As New TextBox
        For Each imput_remesa As TextBox In clase_end.ObtenerControles(Of TextBox)(gb_remesas)
            tb_remesa = imput_remesa
        Next

        Dim form_remesa As New End_Remesa

        Dim encontrado As Boolean = False
        ' Open forms are matched by Name. If several share "End_Remesa", the last one in the
        ' collection is reused.
        For Each [lib] As Form In Application.OpenForms
            If [lib].Name = "End_Remesa" Then
                encontrado = True
                form_remesa = CType([lib], End_Remesa)
            End If

        Next
        ' An already open form only receives the new text and caller reference and is focused. The
        ' permission check below applies only when a new form is created.
        If encontrado Then
            form_remesa.texto_remesa = tb_remesa.Text
            form_remesa.formllamador = Me
            form_remesa.Focus()
        Else
            ' If the permission check fails, nothing is opened and the handler simply returns.
            If JalnoVio.PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_end_remesa", Me) Then

                ' Identity, permissions, asunto, client and remesa text are all set before Show,
                ' so they are in place when the form loads.
                form_remesa = New End_Remesa
                form_remesa._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(form_remesa, _permisos, _permisos_cptcn) 'enviamos también los permisos para comprobar con ellos dentro de los nuevos formularios
                form_remesa._asunto = asunto_
                form_remesa._id_cliente = id_cliente_

                form_remesa.texto_remesa = tb_remesa.Text
                form_remesa.formllamador = Me
                form_remesa.Show()
                form_remesa.Focus()
            End If
        End If

    End Sub

End Class
