' These handlers create, soft-delete and display links between an OT and preciario lines in
' DodoM_ots_lineas_preciario, and rebuild the panels that show them inside
' tlp_vincular_equipo_ot_linea_contrato. boton_ver_ot_vincula_a_equipo lists the OTs linked to the
' equipment in gb_ot_v. Clicking one of those OT buttons runs seleccionar_boton_unico and then
' boton_ver_linea_preciario_vincula_a_ot, which lists that OT's lines in gb_preciario_v. The link,
' unlink and quantity handlers read the OT from the gb_ot_v button whose Tag is 1, so gb_ot_v must
' be built and an OT chosen first. No control references are kept between calls: every handler
' builds its own Funciones from _asunto, _auth_id and _id_cliente and finds controls by name each
' time.
Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

#Region "OT-LINEA GASTO"


    ''' <summary>
    ''' Creates an active OT to preciario link. The OT comes from the selected button in gb_ot_v,
    ''' and the preciario id comes from the first text box in tlp_filtro_preciario.
    ''' </summary>
    Private Sub boton_vincular_ot_linea_preciario(sender As Object, e As EventArgs)
        Dim cl_funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As Button = New Button
        bt = sender

        ' These placeholders start empty. If no control with the expected name exists, the later
        ' searches find nothing and id_ot stays empty.
        Dim gb_ot = New GroupBox
        Dim bt_ot_vinculo = New Button
        Dim id_ot = ""
        For Each GroupBox As Control In cl_funciones.ObtenerControles(Of GroupBox)(Me)
            If GroupBox.Name = "gb_ot_v" Then
                gb_ot = DirectCast(GroupBox, GroupBox)
                Exit For
            End If
        Next
        For Each boton As Control In cl_funciones.ObtenerControles(Of Button)(gb_ot)
            ' The first button in gb_ot_v whose Tag equals 1 is taken as the chosen OT. Its text
            ' holds the OT id, which id_dato reads.
            If boton.Tag = 1 Then
                bt_ot_vinculo = boton
                id_ot = (cl_funciones.id_dato(bt_ot_vinculo.Text))
                Exit For
            End If
        Next

        Dim tlp_filtro_preciario = New TableLayoutPanel
        Dim texto_preciario = New TextBox
        Dim id_preciario = ""
        For Each TableLayoutPanel As Control In cl_funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If TableLayoutPanel.Name = "tlp_filtro_preciario" Then
                tlp_filtro_preciario = TableLayoutPanel
                Exit For
            End If
        Next
        ' Only the first TextBox found in the filter panel is read. The loop exits after one
        ' iteration.
        For Each cuadro_texto As TextBox In cl_funciones.ObtenerControles(Of TextBox)(tlp_filtro_preciario)
            texto_preciario = cuadro_texto
            id_preciario = cl_funciones.id_dato(texto_preciario.Text)
            Exit For
        Next
        Dim num_preciario As Long
        ' The preciario id is normalised to an invariant integer string. NumberStyles.Integer
        ' allows surrounding spaces and a sign, so " 12 " becomes "12". A value such as "12a"
        ' fails to parse, becomes "", and leads to the "revise los datos" message.
        If Long.TryParse(id_preciario, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, num_preciario) Then
            id_preciario = num_preciario.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Else
            id_preciario = ""
        End If

        ' Both ids must be non-empty before the database is touched. id_ot is not parsed here,
        ' unlike id_preciario.
        If id_preciario <> "" And id_ot <> "" Then
            ' Only rows with f_eliminar IS NULL count as existing. A link that was soft-deleted
            ' therefore does not block creating it again, and an empty result means no active
            ' link.
            Dim id_ot_l As String = cl_funciones.Consulta_string("SELECT id_ot_lineas_preciario FROM DodoM_ots_lineas_preciario WHERE f_eliminar IS NULL AND id_ot = " & id_ot & " AND id_preciario =  " & id_preciario & ";", "id_ot_lineas_preciario")
            If id_ot_l = "" Then
                Dim tabla = New DataTable
                tabla.Columns.Add("id_preciario")
                tabla.Columns.Add("id_ot")
                tabla.Columns.Add("e_crear")
                tabla.Columns.Add("f_crear")

                ' Values follow the column order above. e_crear records the current user and
                ' f_crear the client's local time.
                tabla.Rows.Add(id_preciario, id_ot, _auth_id, Now)
                Dim respuesta As String = cl_funciones.insert_tabla(tabla, "DodoM_ots_lineas_preciario")
                MsgBox("Se ha creado el vinculo ot-linea_preciario")
            Else
                MsgBox("Ya existe el vinculo ot-linea_preciario. Proceso cancelado")
            End If
        Else
            MsgBox("No se ha creado el vinculo ot-linea_preciario, revise los datos introducidos")
        End If
    End Sub

    ''' <summary>
    ''' Soft-deletes the active link between the selected OT and the selected preciario line. Unlike
    ''' linking, the preciario id is read from the Tag-1 button in gb_preciario_v, not from the
    ''' filter text box. When no active link matches, nothing is updated and no message is shown.
    ''' </summary>
    Private Sub boton_desvincular_ot_linea_preciario(sender As Object, e As EventArgs)
        Dim cl_funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As Button = New Button
        bt = sender
        Dim bt_ot_vinculo = New Button

        Dim gb_ot = New GroupBox
        Dim bt_ot_vinculo_id = New Button
        Dim id_ot = ""
        For Each GroupBox As Control In cl_funciones.ObtenerControles(Of GroupBox)(Me)
            If GroupBox.Name = "gb_ot_v" Then
                gb_ot = DirectCast(GroupBox, GroupBox)
                Exit For
            End If
        Next
        For Each boton As Control In cl_funciones.ObtenerControles(Of Button)(gb_ot)
            If boton.Tag = 1 Then
                bt_ot_vinculo_id = boton
                id_ot = (cl_funciones.id_dato(bt_ot_vinculo_id.Text))
                Exit For
            End If
        Next

        Dim gb_preciario = New GroupBox
        Dim bt_preciario_vinculo = New Button
        Dim id_preciario = ""
        For Each GroupBox As Control In cl_funciones.ObtenerControles(Of GroupBox)(Me)
            If GroupBox.Name = "gb_preciario_v" Then
                gb_preciario = DirectCast(GroupBox, GroupBox)
                Exit For
            End If
        Next
        For Each boton As Control In cl_funciones.ObtenerControles(Of Button)(gb_preciario)
            If boton.Tag = 1 Then
                bt_preciario_vinculo = boton
                id_preciario = (cl_funciones.id_dato(bt_preciario_vinculo.Text))
                Exit For
            End If
        Next
        Dim id_ot_l As String = ""
        If id_preciario <> "" And id_ot <> "" Then
            id_ot_l = cl_funciones.Consulta_string("SELECT id_ot_lineas_preciario FROM DodoM_ots_lineas_preciario WHERE f_eliminar IS NULL AND id_ot = " & id_ot & " AND id_preciario =  " & id_preciario & ";", "id_ot_lineas_preciario")
            If id_ot_l <> "" Then
                ' The row is not removed. f_eliminar is set with the database's Now() and
                ' e_eliminar with the current user, which hides the row from every f_eliminar IS
                ' NULL query in this class.
                id_ot_l = cl_funciones.ejecutar_update("UPDATE DodoM_ots_lineas_preciario SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE id_ot_lineas_preciario = " & id_ot_l)
                MsgBox("Se ha eliminado el vinculo ot-linea_preciario")
            End If
        Else
            MsgBox("No se ha eliminado el vinculo ot-linea_preciario, revise los datos introducidos")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds gb_preciario_v with the lines linked to an OT. It runs as the second Click handler
    ''' of each OT button, after seleccionar_boton_unico has already marked the clicked button.
    ''' </summary>
    Private Sub boton_ver_linea_preciario_vincula_a_ot(sender As Object, e As EventArgs)

        Dim cl_funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_presentado = New Button
        bt_presentado = sender
        Dim id_ot As String = cl_funciones.id_dato(bt_presentado.Text)

        Dim gb_multifuncional As New GroupBox
        For Each gb As Control In cl_funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If gb.Name = "gb_multifuncional" Then
                gb_multifuncional = DirectCast(gb, GroupBox)
                Exit For
            End If
        Next

        ' When the sender's text yields no numeric id, the OT falls back to the selected button in
        ' gb_ot_v.
        If Not IsNumeric(id_ot) Then
            Dim gb_ot_v As New GroupBox
            Dim bt_ot_v As New Button
            For Each gb As Control In cl_funciones.ObtenerControles(Of GroupBox)(Me)
                If gb.Name = "gb_ot_v" Then
                    gb_ot_v = DirectCast(gb, GroupBox)
                    Exit For
                End If
            Next
            For Each boton As Control In cl_funciones.ObtenerControles(Of Button)(gb_ot_v)
                If boton.Tag = 1 Then
                    bt_ot_v = DirectCast(boton, Button)
                    id_ot = cl_funciones.id_dato(bt_ot_v.Text)
                    Exit For
                End If
            Next
        End If

        Dim tlp_vincular_equipo_ot_linea_contrato As New TableLayoutPanel
        For Each tlp As Control In cl_funciones.ObtenerControles(Of TableLayoutPanel)(gb_multifuncional)
            If tlp.Name = "tlp_vincular_equipo_ot_linea_contrato" Then
                tlp_vincular_equipo_ot_linea_contrato = DirectCast(tlp, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim gb_preciario_v As New GroupBox
        ' Any previous gb_preciario_v is removed and disposed before a new one is created. This
        ' keeps a single line list in the layout, and it always belongs to the current OT.
        For Each gb As Control In cl_funciones.ObtenerControles(Of GroupBox)(tlp_vincular_equipo_ot_linea_contrato)
            If gb.Name = "gb_preciario_v" Then
                gb_preciario_v = DirectCast(gb, GroupBox)
                tlp_vincular_equipo_ot_linea_contrato.Controls.Remove(gb_preciario_v)
                gb_preciario_v.Dispose()
                Exit For
            End If
        Next
        gb_preciario_v = cl_funciones.crear_groupbox_generico("gb_preciario_v", "Líneas vinculada/s", 1)

        Dim dt_preciario_v As New DataTable
        ' The line label is cut to its first 100 characters. The LEFT JOIN keeps link rows even
        ' when no matching preciario row exists.
        dt_preciario_v = cl_funciones.Consulta_datatable("SELECT r.id_preciario, SUBSTRING(CONCAT(p.linea, ' - ', p.descripcion), 1, 100) as cod_linea, r.cantidad FROM DodoM_ots_lineas_preciario as r 
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=r.id_preciario
WHERE r.f_eliminar IS NULL AND r.id_ot IN (" & id_ot & ");")
        ' The grid always has at least two rows. Zero or one result gives 2 rows, and five results
        ' give 5.
        Dim filas_preciario = 2
        If dt_preciario_v.Rows.Count >= 2 Then
            filas_preciario = dt_preciario_v.Rows.Count
        End If
        Dim tlp_preciario_v As New TableLayoutPanel
        tlp_preciario_v = cl_funciones.crear_tlp(3, filas_preciario, "tlp_preciario_v", 1)
        tlp_preciario_v.RowStyles.Clear()
        tlp_preciario_v.ColumnStyles.Clear()

        For i As Integer = 0 To tlp_preciario_v.RowCount - 1
            tlp_preciario_v.RowStyles.Add(New RowStyle(SizeType.Absolute, AltoFilaTlpEquipos))
        Next
        ' Column 0 is the only percent column, so it takes the width left after the fixed 70-pixel
        ' and 30-pixel columns. Column 1 receives no control here.
        For y As Integer = 0 To tlp_preciario_v.ColumnCount - 1
            If y = 0 Then
                tlp_preciario_v.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1))
            ElseIf y = 1 Then
                tlp_preciario_v.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
            Else
                tlp_preciario_v.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 30))
            End If
        Next

        If dt_preciario_v.Rows.Count <> 0 Then
            For Each datarow In dt_preciario_v.Rows
                ' IndexOf gives the row's position, which is used as the grid row for both
                ' buttons.
                Dim i = dt_preciario_v.Rows.IndexOf(datarow)
                Dim bt_preciario_v = New Button
                bt_preciario_v = cl_funciones.crear_cuadro_herramienta(5, "bt_" & datarow("id_preciario"), "(" & datarow("id_preciario") & ") " & datarow("cod_linea"), 0, 1)
                AddHandler bt_preciario_v.Click, AddressOf seleccionar_boton_unico

                Dim bt_presupuestado As New Button
                ' The second button shows the "checkverde" resource image. Its click opens the
                ' executed breakdown through guardar_cantidad_linea.
                bt_presupuestado = cl_funciones.crear_cuadro_herramienta(5, "bt_ot_cantidad" & datarow("id_preciario"), "", 0, 1)
                Dim recurso = "checkverde"
                bt_presupuestado.BackgroundImage = DirectCast(My.Resources.ResourceManager.GetObject(recurso), Image)
                bt_presupuestado.BackgroundImageLayout = ImageLayout.Zoom
                bt_presupuestado.TextImageRelation = TextImageRelation.ImageAboveText
                AddHandler bt_presupuestado.Click, AddressOf guardar_cantidad_linea

                tlp_preciario_v.Controls.Add(bt_preciario_v, 0, i)
                tlp_preciario_v.Controls.Add(bt_presupuestado, 2, i)
            Next
        End If
        gb_preciario_v.Controls.Add(tlp_preciario_v)

        ' The panel goes in column 2, row 5 of the shared layout and spans 8 columns and 3 rows.
        tlp_vincular_equipo_ot_linea_contrato.Controls.Add(gb_preciario_v, 2, 5)
        tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(gb_preciario_v, 8)
        tlp_vincular_equipo_ot_linea_contrato.SetRowSpan(gb_preciario_v, 3)
    End Sub

    ''' <summary>
    ''' Finds the OT selected in gb_ot_v and passes it to Ver_desglose_ejecutado. If no button there
    ''' has Tag 1, id_ot stays "" and CInt throws an InvalidCastException.
    ''' </summary>
    Private Sub guardar_cantidad_linea(sender As Object, e As EventArgs)
        Dim cl_funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As Button = New Button
        bt = sender

        Dim gb_multifuncional As New GroupBox
        For Each gb As Control In cl_funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If gb.Name = "gb_multifuncional" Then
                gb_multifuncional = DirectCast(gb, GroupBox)
                Exit For
            End If
        Next

        Dim tlp_vincular_equipo_ot_linea_contrato As New TableLayoutPanel
        For Each tlp As Control In cl_funciones.ObtenerControles(Of TableLayoutPanel)(gb_multifuncional)
            If tlp.Name = "tlp_vincular_equipo_ot_linea_contrato" Then
                tlp_vincular_equipo_ot_linea_contrato = DirectCast(tlp, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim gb_ot_v As New GroupBox
        Dim bt_ot_v As New Button
        Dim id_ot = ""
        For Each gb As Control In cl_funciones.ObtenerControles(Of GroupBox)(Me)
            If gb.Name = "gb_ot_v" Then
                gb_ot_v = DirectCast(gb, GroupBox)
                Exit For
            End If
        Next
        For Each boton As Control In cl_funciones.ObtenerControles(Of Button)(gb_ot_v)
            If boton.Tag = 1 Then
                bt_ot_v = DirectCast(boton, Button)
                id_ot = cl_funciones.id_dato(bt_ot_v.Text)
                Exit For
            End If
        Next
        Dim frm As New Form
        cl_funciones.Ver_desglose_ejecutado(Me, CInt(id_ot))
    End Sub

    ''' <summary>
    ''' Shows text in a WScript.Shell popup with a single OK button that closes itself after one
    ''' second. Popup returns 1 when OK is pressed and -1 on timeout. The calls are late-bound
    ''' through Object.
    ''' </summary>
    Private Sub MessageBoxTimer(texto As String)
        Dim retorno As Object
        Dim WshShell As Object = CreateObject("WScript.Shell")
        Dim segundos As Integer = 1
        retorno = WshShell.Popup(texto, segundos, "", 0)
        If retorno = 1 OrElse retorno = -1 Then
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds gb_ot_v with the active OTs linked to the equipment. The equipment id is read from
    ''' the button named bt_equipo_v in the shared layout, not from the clicked button.
    ''' </summary>
    Private Sub boton_ver_ot_vincula_a_equipo(sender As Object, e As EventArgs)
        Dim cl_funciones As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_presupuestado = New Button
        bt_presupuestado = sender
        Dim id_equipo As String = cl_funciones.id_dato(bt_presupuestado.Text)

        Dim gb_multifuncional As New GroupBox
        For Each gb As Control In cl_funciones.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If gb.Name = "gb_multifuncional" Then
                gb_multifuncional = DirectCast(gb, GroupBox)
                Exit For
            End If
        Next

        Dim tlp_vincular_equipo_ot_linea_contrato As New TableLayoutPanel
        For Each tlp As Control In cl_funciones.ObtenerControles(Of TableLayoutPanel)(gb_multifuncional)
            If tlp.Name = "tlp_vincular_equipo_ot_linea_contrato" Then
                tlp_vincular_equipo_ot_linea_contrato = DirectCast(tlp, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim bt_equipo_v As New Button
        Dim id_equipo_v = ""
        For Each boton As Control In cl_funciones.ObtenerControles(Of Button)(tlp_vincular_equipo_ot_linea_contrato)
            If boton.Name = "bt_equipo_v" Then
                bt_equipo_v = DirectCast(boton, Button)
                id_equipo_v = (cl_funciones.id_dato(bt_equipo_v.Text))
                Exit For
            End If
        Next

        ' The old line list is also removed. Without this, lines from a previously chosen OT would
        ' stay visible beside the new OT list.
        Dim gb_preciario_v As New GroupBox
        For Each gb As Control In cl_funciones.ObtenerControles(Of GroupBox)(tlp_vincular_equipo_ot_linea_contrato)
            If gb.Name = "gb_preciario_v" Then
                gb_preciario_v = DirectCast(gb, GroupBox)
                tlp_vincular_equipo_ot_linea_contrato.Controls.Remove(gb_preciario_v)
                gb_preciario_v.Dispose()
                Exit For
            End If
        Next

        Dim gb_ot_v As New GroupBox
        For Each gb As Control In cl_funciones.ObtenerControles(Of GroupBox)(tlp_vincular_equipo_ot_linea_contrato)
            If gb.Name = "gb_ot_v" Then
                gb_ot_v = DirectCast(gb, GroupBox)
                tlp_vincular_equipo_ot_linea_contrato.Controls.Remove(gb_ot_v)
                gb_ot_v.Dispose()
                Exit For
            End If
        Next
        gb_ot_v = cl_funciones.crear_groupbox_generico("gb_ot_v", "Ot vinculada/s", 1)

        Dim dt_ot_v As New DataTable
        ' Both the link row and the OT itself must be active (f_eliminar IS NULL) for an OT to
        ' appear.
        dt_ot_v = cl_funciones.Consulta_datatable("SELECT r.id_ot, CONCAT(o.cod_ot, ' - ', o.indice) as cod_ot FROM DodoM_norravex_equipos_ots_produccion as r 
JOIN DodoM_ots as o on o.id_ot=r.id_ot and o.f_eliminar IS NULL
WHERE r.f_eliminar IS NULL AND r.id_unidad_equipo = " & id_equipo_v)
        ' At least three data rows are reserved, plus one extra. Two OTs give 3+1 = 4 rows, and
        ' five OTs give 6.
        Dim filas_ot = 3
        If dt_ot_v.Rows.Count >= 3 Then
            filas_ot = dt_ot_v.Rows.Count
        End If

        Dim lista_id_ots As New List(Of String)

        Dim tlp_ot_v As New TableLayoutPanel
        tlp_ot_v = cl_funciones.crear_tlp(1, filas_ot + 1, "tlp_ot_v", 1)

        If dt_ot_v.Rows.Count <> 0 Then
            For Each datarow In dt_ot_v.Rows
                Dim i = dt_ot_v.Rows.IndexOf(datarow)
                Dim bt_ot = New Button
                ' Button text follows the form "(id_ot) cod_ot". The handlers that read the OT id
                ' later take it from this text.
                bt_ot = cl_funciones.crear_cuadro_herramienta(5, "bt_" & datarow("cod_ot"), "(" & datarow("id_ot") & ") " & datarow("cod_ot"), 0, 1)
                AddHandler bt_ot.Click, AddressOf seleccionar_boton_unico
                ' Handlers run in the order they were added. The clicked button is therefore
                ' marked as selected before its line list is built.
                AddHandler bt_ot.Click, AddressOf boton_ver_linea_preciario_vincula_a_ot
                tlp_ot_v.Controls.Add(bt_ot, 0, i)

                lista_id_ots.Add(datarow("id_ot"))
            Next
        End If

        gb_ot_v.Controls.Add(tlp_ot_v)

        ' The OT list is placed at column 0, row 3 of the shared layout and spans 2 columns and 5
        ' rows.
        tlp_vincular_equipo_ot_linea_contrato.Controls.Add(gb_ot_v, 0, 3)
        tlp_vincular_equipo_ot_linea_contrato.SetColumnSpan(gb_ot_v, 2)
        tlp_vincular_equipo_ot_linea_contrato.SetRowSpan(gb_ot_v, 5)
    End Sub

#End Region

End Class
