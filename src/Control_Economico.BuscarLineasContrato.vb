' Event handlers that read the OT selected in gb_ots, query its data from DodoM_ots and the joined
' tables, and pass it to rellenar_gb_control_economico for display in tlp_control_economico.
' pasar_ejecutado_a_comprometido compares committed lines with summed executed lines, per
' id_preciario, for the OT shown in the header group box. It writes the changes and then reloads
' that OT through seleccionar_ot_funcion. The checkbox ck_comparar_indices is shared state: when
' it is checked, the search covers every OT of the current _asunto with the same cod_ot,
' chekedchanged_ver_indices disables the committed-quantity buttons, and the reconciliation
' returns at once. Controls are found by name on every call through funciones.ObtenerControles
' rather than held in fields, so a renamed control is simply not found.
Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Builds the list of OT ids to show, runs one joined query for them, and places the resulting
    ''' group box in tlp_control_economico. The bt_orden text and the tb_ot text are both read up
    ''' front, whichever mode the checkbox selects.
    ''' </summary>
    Private Sub buscar_linea_contrato(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim indice_buscado As String = ""

        Dim buscar_una_ot As String = ""

        ' Takes the id from the first button named bt_orden in gb_ots; if there is no such button,
        ' buscar_una_ot stays empty.
        For Each c As Control In funciones.ObtenerControles(Of Button)(gb_ots)
            Dim bt As New Button
            If c.Name = "bt_orden" Then
                bt = CType(c, Button)
                buscar_una_ot = funciones.id_dato(c.Text)
                Exit For
            End If

        Next

        For Each c1 As Control In funciones.ObtenerControles(Of TextBox)(gb_ots)
            Dim tb As New TextBox
            If c1.Name = "tb_ot" Then
                tb = CType(c1, TextBox)
                ' Keeps the piece after the first ")". For example "(7) 120" gives " 120", and
                ' Long.Parse with NumberStyles.Integer below accepts the surrounding spaces. A
                ' text with no ")" splits into one piece, so index 1 throws.
                indice_buscado = tb.Text.Split(")")(1)
                Exit For
            End If

        Next

        Dim check As New CheckBox
        Dim buscar_indices As Boolean = False

        ' Only the first checkbox named ck_comparar_indices decides the mode; both branches end
        ' the loop once it is found.
        For Each c3 As Control In funciones.ObtenerControles(Of CheckBox)(gb_ots)
            If c3.Name = "ck_comparar_indices" Then
                check = CType(c3, CheckBox)
                If check.Checked = True Then
                    buscar_indices = True
                    Exit For
                Else
                    Exit For
                End If
            End If
        Next

        Dim boton As New Button

        ' Both committed-quantity buttons are enabled after every search, whatever the state of
        ' ck_comparar_indices; pasar_ejecutado_a_comprometido tests the checkbox again itself.
        For Each c4 As Control In funciones.ObtenerControles(Of Button)(Me)
            If c4.Name = "bt_actualizar_comprometido" Then
                boton = CType(c4, Button)
                boton.Enabled = True
                Exit For
            End If
        Next

        For Each c5 As Control In funciones.ObtenerControles(Of Button)(Me)
            If c5.Name = "bt_poner_a_cero_comprometido_no_ejecutado" Then
                boton = CType(c5, Button)
                boton.Enabled = True
                Exit For
            End If
        Next


        Dim aIds_buscar_certificaciones As New List(Of String)

        ' When the box is unchecked, only the bt_orden OT is searched. When it is checked, the
        ' search takes every non-deleted OT of the current _asunto whose cod_ot equals the parsed
        ' number, so several ids can come back.
        If buscar_indices = False Then
            aIds_buscar_certificaciones.Add(buscar_una_ot)
        Else
            ' The invariant culture keeps both the parse and the number written into the SQL
            ' independent of the user's regional settings.
            Dim cod_ot_buscado As Long = Long.Parse(indice_buscado, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture)
            aIds_buscar_certificaciones = funciones.consulta_lista_string_campo_definido("SELECT d.id_ot FROM DodoM_ots as d WHERE d.f_eliminar IS NULL " & vbCrLf & "AND id_asunto =" & _asunto & " AND cod_ot = " & cod_ot_buscado.ToString(System.Globalization.CultureInfo.InvariantCulture) & ";", "id_ot")
        End If

        Dim string_buscar_certificaciones As String = ""


        ' Each id is placed in front with a trailing comma, so ids "5" and then "9" give "9,5,".
        ' The order is reversed, which does not matter inside an IN list.
        For Each i In aIds_buscar_certificaciones
            string_buscar_certificaciones = i & "," & string_buscar_certificaciones
        Next

        ' Drops the final comma, so "9,5," becomes "9,5". An empty id list leaves an empty string,
        ' and Substring then gets length -1 and throws ArgumentOutOfRangeException.
        string_buscar_certificaciones = string_buscar_certificaciones.Substring(0, string_buscar_certificaciones.Length - 1)


        Dim dts_ots_a_controlar_economicamente As New DataTable
        ' The LEFT JOINs keep OTs that have no client data, TNP or load rows, with nulls in those
        ' columns. GROUP BY o.id_ot reduces the result to one row per OT.
        dts_ots_a_controlar_economicamente = funciones.Consulta_datatable("SELECT o.id_ot, o.cod_ot, o.ot_tnp, o.indice, t.numero_tnp, e.cod_ot_tnp_t_estado, c.descripcion, c.tag, " & vbCrLf &
"s.supervisor, s.cod_supervisor, c.id_tipo_not, n.tipo_not, rc.tipo_subwin as subwin" & vbCrLf &
"FROM DodoM_ots as o" & vbCrLf &
"LEFT JOIN DodoM_ots_datos_cliente as c on c.id_ot=o.id_ot and c.f_eliminar IS NULL" & vbCrLf &
"LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=c.id_supervisor" & vbCrLf &
"LEFT JOIN gstpr_prod_tipo_not as n on n.id_tipo_not=c.id_tipo_not" & vbCrLf &
"LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar IS NULL" & vbCrLf &
"LEFT JOIN DodoM_ots_tnps_tipos_estados as e on e.id_ot_tnp_t_estado=t.id_ot_tnp_t_estado" & vbCrLf &
"LEFT JOIN DodoM_norravex_carga as rc on rc.id_ot=o.id_ot" & vbCrLf &
"WHERE o.f_eliminar IS NULL AND o.id_ot IN (" & string_buscar_certificaciones & ") GROUP BY o.id_ot")

        Dim aHastables_datos_ots_a_control_economico As New List(Of Hashtable)


        ' Each row becomes a Hashtable keyed by the selected column names. DBNull is kept for
        ' columns that found no joined row, and the list keeps the query order.
        For Each dr_datos_ots In dts_ots_a_controlar_economicamente.Rows
            Dim hashtable_datos_ots_a_controlar_economicamente As New Hashtable

            hashtable_datos_ots_a_controlar_economicamente.Add("id_ot", dr_datos_ots.Item("id_ot"))
            hashtable_datos_ots_a_controlar_economicamente.Add("cod_ot", dr_datos_ots.Item("cod_ot"))
            hashtable_datos_ots_a_controlar_economicamente.Add("ot_tnp", dr_datos_ots.Item("ot_tnp"))
            hashtable_datos_ots_a_controlar_economicamente.Add("indice", dr_datos_ots.Item("indice"))
            hashtable_datos_ots_a_controlar_economicamente.Add("numero_tnp", dr_datos_ots.Item("numero_tnp"))
            hashtable_datos_ots_a_controlar_economicamente.Add("cod_ot_tnp_t_estado", dr_datos_ots.Item("cod_ot_tnp_t_estado"))
            hashtable_datos_ots_a_controlar_economicamente.Add("descripcion", dr_datos_ots.Item("descripcion"))
            hashtable_datos_ots_a_controlar_economicamente.Add("tag", dr_datos_ots.Item("tag"))
            hashtable_datos_ots_a_controlar_economicamente.Add("supervisor", dr_datos_ots.Item("supervisor"))
            hashtable_datos_ots_a_controlar_economicamente.Add("cod_supervisor", dr_datos_ots.Item("cod_supervisor"))
            hashtable_datos_ots_a_controlar_economicamente.Add("id_tipo_not", dr_datos_ots.Item("id_tipo_not"))
            hashtable_datos_ots_a_controlar_economicamente.Add("tipo_not", dr_datos_ots.Item("tipo_not"))
            hashtable_datos_ots_a_controlar_economicamente.Add("subwin", dr_datos_ots.Item("subwin"))

            aHastables_datos_ots_a_control_economico.Add(hashtable_datos_ots_a_controlar_economicamente)
        Next

        Dim gb_certificacion_total As New GroupBox

        gb_certificacion_total = rellenar_gb_control_economico(aHastables_datos_ots_a_control_economico)

        ' The group box starts at column 0, row 5 and spans 20 columns and 15 rows. Group boxes
        ' added by earlier searches are not removed here.
        tlp_control_economico.Controls.Add(gb_certificacion_total, 0, 5)

        tlp_control_economico.SetColumnSpan(gb_certificacion_total, 20)
        Me.tlp_control_economico.SetRowSpan(gb_certificacion_total, 15)
    End Sub

    ''' <summary>
    ''' Brings the committed quantities in line with the executed ones, one id_preciario at a time,
    ''' for the OT whose id is in the header group box Tag. It then writes the changes and reloads
    ''' that OT.
    ''' </summary>
    Private Sub pasar_ejecutado_a_comprometido(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)


        Dim boton As New Button
        boton = CType(sender, Button)

        Dim check As New CheckBox
        'si la casilla comparar indices esta marcada no se puede volcar esta info en el comprometido
        For Each c3 As Control In funciones.ObtenerControles(Of CheckBox)(Me)
            If c3.Name = "ck_comparar_indices" Then
                check = CType(c3, CheckBox)
                If check.Checked = True Then
                    Exit Sub
                End If
            End If
        Next

        Dim gb_cabecera As New GroupBox

        ' The first group box whose name contains gb_cabecera_ot_control_economico_ gives the OT
        ' id through its Tag, which must hold an integer string.
        For Each c As Control In funciones.ObtenerControles(Of GroupBox)(Me)
            If c.Name.Contains("gb_cabecera_ot_control_economico_") = True Then
                gb_cabecera = CType(c, GroupBox)
                Exit For
            End If
        Next

        Dim id_ot As Integer = Integer.Parse(gb_cabecera.Tag)

        Dim aId_preciarios_totales As New List(Of String)
        Dim dts_lineas_ejecutado As New DataTable
        ' Executed quantities are summed per id_preciario. The committed query groups by
        ' id_preciario without summing, so one id_norravex_ce_comprometido and one c_comprometido
        ' stand for each id_preciario.
        dts_lineas_ejecutado = funciones.Consulta_datatable("SELECT id_norravex_ce_ejecutado, id_preciario, SUM(c_ejecutado) as c_ejecutado FROM DodoM_norravex_ce_ejecutado WHERE f_eliminar IS NULL and id_ot = " & id_ot & " GROUP BY id_preciario")
        Dim dts_lineas_comprometido As New DataTable
        dts_lineas_comprometido = funciones.Consulta_datatable("SELECT id_norravex_ce_comprometido, id_preciario, c_comprometido FROM DodoM_norravex_ce_comprometido WHERE f_eliminar IS NULL and id_ot = " & id_ot & " GROUP BY id_preciario")

        Dim aHasTables_addorupdate_comprometido As New List(Of Hashtable)
        Dim aHasTables_insert_comprometido As New List(Of Hashtable)
        Dim aHasTables_delete_comprometido As New List(Of Hashtable)

        For Each dr_ejecutado In dts_lineas_ejecutado.Rows
            If IsDBNull(dr_ejecutado.Item("id_preciario")) Then
                ' Rows with a null id_preciario are skipped; the rest of this result is still
                ' collected.
                Continue For
            End If
            ' Builds the union of the id_preciario values from both results, without duplicates;
            ' this union drives the case loop below.
            If aId_preciarios_totales.Contains(dr_ejecutado.Item("id_preciario")) = False Then
                aId_preciarios_totales.Add((dr_ejecutado.Item("id_preciario")))
            End If
        Next

        For Each dr_comprometido In dts_lineas_comprometido.Rows
            If IsDBNull(dr_comprometido.Item("id_preciario")) Then
                Continue For
            End If
            If aId_preciarios_totales.Contains(dr_comprometido.Item("id_preciario")) = False Then
                aId_preciarios_totales.Add((dr_comprometido.Item("id_preciario")))
            End If
        Next

        ' For each id_preciario, looks up the first matching committed row and the first matching
        ' executed row, then picks a case from whether each exists.
        For Each id_preciario As String In aId_preciarios_totales
            Dim hash_lineas_a_actualizar_comprometido As New Hashtable
            Dim existe_ct As Boolean = False
            Dim existe_pi As Boolean = False
            Dim id_f_comprometido As Integer = -1
            Dim c_id_preciario As Integer = CInt(id_preciario)
            Dim c_comprometido As Decimal
            Dim c_ejecutado As Decimal
            For Each dr_datos_comprometido In dts_lineas_comprometido.Rows
                If id_preciario = dr_datos_comprometido.Item("id_preciario") Then
                    existe_ct = True

                    id_f_comprometido = dr_datos_comprometido.Item("id_norravex_ce_comprometido")
                    c_comprometido = dr_datos_comprometido.Item("c_comprometido")
                    Exit For
                End If
            Next
            For Each dr_datos_ejecutado In dts_lineas_ejecutado.Rows
                If id_preciario = dr_datos_ejecutado.Item("id_preciario") Then
                    existe_pi = True

                    c_ejecutado = dr_datos_ejecutado.Item("c_ejecutado")

                    Exit For
                End If
            Next

            ' When both exist, the committed quantity is raised to the executed sum only if it is
            ' smaller. For example, committed 10 with executed 12 becomes 12, while committed 10
            ' with executed 8 stays as it is.
            If existe_ct = True And existe_pi = True Then
                If c_ejecutado > c_comprometido Then
                    hash_lineas_a_actualizar_comprometido.Add("id_norravex_ce_comprometido", id_f_comprometido)

                    ' The executed Decimal value is written back as is, independent of the culture.
                    hash_lineas_a_actualizar_comprometido.Add("c_comprometido", c_ejecutado)
                    hash_lineas_a_actualizar_comprometido.Add("e_crear", _auth_id)
                    hash_lineas_a_actualizar_comprometido.Add("f_crear", Now)
                    aHasTables_addorupdate_comprometido.Add(hash_lineas_a_actualizar_comprometido)
                End If
            ElseIf existe_ct = True And existe_pi = False Then

                ' A committed row with no executed lines is marked deleted through e_eliminar and
                ' f_eliminar, not removed.
                hash_lineas_a_actualizar_comprometido.Add("id_norravex_ce_comprometido", id_f_comprometido)
                hash_lineas_a_actualizar_comprometido.Add("e_eliminar", _auth_id)
                hash_lineas_a_actualizar_comprometido.Add("f_eliminar", Now)
                aHasTables_delete_comprometido.Add(hash_lineas_a_actualizar_comprometido)
            ElseIf existe_ct = False And existe_pi = True Then

                ' Executed lines with no committed row produce a new committed row whose quantity
                ' is the executed sum.
                hash_lineas_a_actualizar_comprometido.Add("id_ot", id_ot)
                hash_lineas_a_actualizar_comprometido.Add("id_preciario", id_preciario)
                hash_lineas_a_actualizar_comprometido.Add("c_comprometido", c_ejecutado)
                hash_lineas_a_actualizar_comprometido.Add("e_crear", _auth_id)
                hash_lineas_a_actualizar_comprometido.Add("f_crear", Now)
                aHasTables_insert_comprometido.Add(hash_lineas_a_actualizar_comprometido)
            End If
        Next
        ' A sender tagged "solo_ceros" applies only the deletions. Any other sender applies only
        ' the raises and the inserts, so one click never does both.
        If boton.Tag = "solo_ceros" Then

            If aHasTables_delete_comprometido.Count <> 0 Then
                Dim dt As New DataTable
                funciones.update_multiple_tabla(aHasTables_delete_comprometido, "DodoM_norravex_ce_comprometido", "id_norravex_ce_comprometido", dt)
            End If

        Else
            If aHasTables_addorupdate_comprometido.Count <> 0 Then

                ' Every row in this list carries id_norravex_ce_comprometido, which is the key
                ' column passed here.
                funciones.update_insert_select_multiple_tabla(aHasTables_addorupdate_comprometido, "DodoM_norravex_ce_comprometido", "id_norravex_ce_comprometido")

            End If


            If aHasTables_insert_comprometido.Count <> 0 Then

                ' This list holds new rows and is inserted.
                funciones.insert_multiple_tabla(aHasTables_insert_comprometido, "DodoM_norravex_ce_comprometido")
            End If
        End If


        Dim rb As New RadioButton
        ' Selects rb_cantidad before the reload, so the OT is shown again with that option set.
        For Each rb_cantidad As Control In funciones.ObtenerControles(Of RadioButton)(gb_ots)
            If rb_cantidad.Name = "rb_cantidad" Then
                rb = CType(rb_cantidad, RadioButton)
                rb.Checked = True
            End If
        Next
        Dim tb As New TextBox
        ' Each text box named tb_ot reloads the OT whose id id_dato takes from its text. The
        ' message box that follows shows the same text whatever was written.
        For Each c1 As Control In funciones.ObtenerControles(Of TextBox)(gb_ots)

            If c1.Name = "tb_ot" Then
                tb = CType(c1, TextBox)
                seleccionar_ot_funcion(funciones.id_dato(tb.Text))
            End If

        Next
        MsgBox("todo OK")
    End Sub
    ''' <summary>
    ''' Clears tb_cod_tnp_en_control_economico and tb_linea_contrato_def_auto inside the group box
    ''' that holds the sender, as found by gb_padre.
    ''' </summary>
    Private Sub cambiar_texto_buscar_lineas(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tb_ot As New TextBox
        tb_ot = CType(sender, TextBox)
        Dim gb As New GroupBox
        gb = funciones.gb_padre(tb_ot)

        For Each c2 As Control In funciones.ObtenerControles(Of TextBox)(gb)
            Dim tb_2 As New TextBox
            If tb_2.Name <> tb_ot.Name And (c2.Name = "tb_cod_tnp_en_control_economico" Or c2.Name = "tb_linea_contrato_def_auto") Then
                Dim tb_3 As TextBox = CType(c2, TextBox)
                tb_3.ResetText()
            End If
        Next
    End Sub
    Private Sub actualizar_ot(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        ' Lists id and cod for every non-deleted OT of the current _asunto.
        Dim consulta As String = "SELECT id_ot as id, cod_ot as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & ";"

        ' The autocomplete of tb_ot reads its list again, so orders added since the form opened
        ' are offered.
        autocomplete_ot.todosEmpleados = funciones.consulta_lista_string(consulta)

    End Sub
    ''' <summary>
    ''' Enables the three buttons when the sender is unchecked and disables them when it is checked.
    ''' If a button is not found, the New Button placeholder is toggled instead, which has no effect
    ''' on the form.
    ''' </summary>
    Private Sub chekedchanged_ver_indices(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim check As New CheckBox
        check = CType(sender, CheckBox)

        Dim boton_actualizar_cp As New Button

        For Each c5 As Control In funciones.ObtenerControles(Of Button)(Me)
            If c5.Name = "bt_actualizar_comprometido" Then
                boton_actualizar_cp = CType(c5, Button)
                Exit For
            End If
        Next

        Dim boton_0 As New Button

        For Each c5 As Control In funciones.ObtenerControles(Of Button)(Me)
            If c5.Name = "bt_poner_a_cero_comprometido_no_ejecutado" Then
                boton_0 = CType(c5, Button)
                Exit For
            End If
        Next
        Dim boton_dos As New Button

        For Each c5 As Control In funciones.ObtenerControles(Of Button)(Me)
            If c5.Name = "bt_certificacion_ot" Then
                boton_dos = CType(c5, Button)
                Exit For
            End If
        Next
        If check.Checked = False Then
            boton_actualizar_cp.Enabled = True
            boton_0.Enabled = True
            boton_dos.Enabled = True
        ElseIf check.Checked = True Then
            boton_actualizar_cp.Enabled = False
            boton_0.Enabled = False
            boton_dos.Enabled = False

        End If
    End Sub
    ''' <summary>
    ''' Passes the OT id from the first bt_orden button in gb_ots to certificacion as a one-element
    ''' string list. Without that button, id_ot stays -1 and "-1" is passed.
    ''' </summary>
    Private Sub generar_certificacion_cliente(sender As Object, e As EventArgs)


        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim boton_comprobar As New Button
        boton_comprobar = CType(sender, Button)
        Dim id_ot As Integer = -1

        For Each c As Control In funciones.ObtenerControles(Of Button)(gb_ots)
            Dim bt As New Button
            If c.Name = "bt_orden" Then
                bt = CType(c, Button)
                id_ot = funciones.id_dato(bt.Text)
                Exit For
            End If
        Next

        Dim alist As New List(Of String)

        alist.Add(id_ot)
        certificacion(alist)

    End Sub

End Class
