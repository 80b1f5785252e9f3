Imports MySqlConnector

Partial Public Class HorasEmpleados
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns one overtime entry, or two when the unproductive button is on. Every entry carries
    ''' the same twelve keys, which unificar_parte_horas relies on when it merges in the employee
    ''' data.
    ''' </summary>
    Public Function hbt_empleados_parte_horas_extras() As List(Of Hashtable) 'lista obtenida de los campos de orden de trabajo
        Dim objFun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim list_hablas_final As New List(Of Hashtable)
        Dim hbt_parte_1 As New Hashtable
        Dim hbt_parte_2 As New Hashtable
        Dim tipo_hora As Integer
        Dim id_tipo_hora_cliente As Integer

        'campos que indican si los botones estan activos
        Dim boton_c As Integer = bt_cliente.Tag
        Dim boton_i As Integer = bt_impr.Tag
        Dim boton_t As Integer = bt_taller.Tag
        Dim boton_a As Integer = bt_administracion.Tag
        Dim boton_n As Integer = bt_nocturna.Tag 'horas nocturnas 
        Dim boton_f As Integer = bt_festiva.Tag 'horas festivas
        Dim boton_r As Integer = bt_reten.Tag 'estado del boton
        Dim boton_p As Integer = bt_plus.Tag

        id_tipo_hora_cliente = cb_tipo_hora_cliente.SelectedValue

        'Obtiene el valor del id_dato asignado a la ot del parte
        Dim tb As New TextBox
        ' Only the last TextBox in the group is kept. Empty text gives id_ot -1.
        For Each tx As TextBox In objFun.ObtenerControles(Of TextBox)(gb_orden_trabajo)
            tb = tx
        Next
        Dim id_ot As Integer
        If tb.Text = "" Then
            id_ot = -1
        Else
            id_ot = objFun.id_dato(tb.Text)
        End If

        'Se obtiene el subasunto del parte (es un botón rellenado de manera automatica)
        Dim bt_sub As Integer
        ' bt_sub is the id of the last button whose Tag is 1. If none is marked it stays 0.
        For Each bt As Button In objFun.ObtenerControles(Of Button)(gb_subasuntos)
            Dim bts As New Button
            bts = bt
            If bts.Tag = 1 Then
                bt_sub = objFun.id_dato(bts.Text)
            End If
        Next

        Dim hr As Decimal 'VALOR SPINNER HORAS CON CARGO AL CLIENTE
        Dim hcl As Decimal

        'gestiona las horas del spinner
        If existe_incidencia_parte() = True Then
            tipo_hora = tipo_incidencia_parte()
            boton_c = 0
            boton_i = 0
        Else
            ' Holiday takes precedence: festiva alone or together with nocturna both map to 3,
            ' nocturna alone maps to 5, and neither maps to 2.
            If boton_n = 0 And boton_f = 0 Then
                'HORAS EXTRAS
                tipo_hora = 2
            ElseIf boton_n = 1 And boton_f = 0 Then
                'HORAS EXTRAS NOCTURNAS
                tipo_hora = 5
            ElseIf boton_n = 0 And boton_f = 1 Then
                'HORAS EXTRAS FESTIVAS DIURNAS
                tipo_hora = 3
            ElseIf boton_n = 1 And boton_f = 1 Then
                'HORAS EXTRAS FESTIVAS NOCTURNAS
                tipo_hora = 3
            End If
        End If

        hr = nud_e.Value
        hcl = hr 'se inicializa para asignarle el valor de hr

        'GESTIONAR LAS HORAS DE LOS IMPRODUCTIVOS
        'SI EXISTEN IMPRODUCTIVOS HAY MÁS DE UN PARTE
        If boton_i = 1 Then
            Dim id_cod_improductivo As Integer = cb_improductivos.SelectedValue
            Dim nud_i As Decimal = nud_e_improductivos.Value
            hcl = hr
            ' Client hours come from their own spinner only while the client button is on.
            ' Otherwise they equal hr.
            If boton_c = 1 Then
                hcl = nud_e_hcl.Value
            End If
            hbt_parte_1.Add("id_ot", id_ot) 'asignacion del id_dato de la OT
            hbt_parte_1.Add("id_subasunto", bt_sub) 'id del botón subasunto
            hbt_parte_1.Add("id_tipo_hora", tipo_hora) 'id tipo hora
            hbt_parte_1.Add("id_tipo_hora_cliente", id_tipo_hora_cliente) 'id tipo hora cliente
            hbt_parte_1.Add("id_cod_improductivo", -1) 'id cod_improductivo
            ' The unproductive hours are split into a second entry, so the two entries add up to
            ' the spinner. For example, nud_e 4 and 1.5 unproductive give hr 2.5 here and 1.5 in
            ' hbt_parte_2.
            hbt_parte_1.Add("hr", Decimal.Parse(hr - nud_i)) 'horas de la empresa - las horas improductivas
            hbt_parte_1.Add("hcl", Decimal.Parse(hcl - nud_i)) 'horas del cliente (se utiliza cuando hr = hcl)
            hbt_parte_1.Add("taller", boton_t) 'establece si va en taller
            hbt_parte_1.Add("administracion", boton_a) 'establece si van en administracion
            hbt_parte_1.Add("nocturna", boton_n) 'establece si va en nocturno
            hbt_parte_1.Add("festiva", boton_f) 'establece si es festiva
            hbt_parte_1.Add("plus", boton_p) 'establece si se plus

            hbt_parte_2.Add("id_ot", id_ot) 'asignacion del id_dato de la OT
            hbt_parte_2.Add("id_subasunto", bt_sub) 'id del botón subasunto
            hbt_parte_2.Add("id_tipo_hora", tipo_hora) 'id tipo hora
            hbt_parte_2.Add("id_tipo_hora_cliente", id_tipo_hora_cliente) 'id tipo hora cliente
            hbt_parte_2.Add("id_cod_improductivo", id_cod_improductivo) 'id cod_improductivo
            hbt_parte_2.Add("hr", nud_i) 'horas improductivas para la empresa
            hbt_parte_2.Add("hcl", nud_i) 'horas improductivas para el cliente 
            hbt_parte_2.Add("taller", boton_t) 'establece si va en taller
            hbt_parte_2.Add("administracion", boton_a) 'establece si van en administracion
            hbt_parte_2.Add("nocturna", boton_n) 'establece si va en nocturno
            hbt_parte_2.Add("festiva", boton_f) 'establece si es festiva
            hbt_parte_2.Add("plus", boton_p) 'establece si se plus

            list_hablas_final.Add(hbt_parte_1)
            list_hablas_final.Add(hbt_parte_2)
        Else
            'SI NO EXISTEN IMPRODUCTIVOS SOLO HAY UN PARTE

            hcl = hr 'se inicializa para asignarle el valor de hr.
            If boton_c = 1 Then
                hcl = nud_e_hcl.Value
            End If


            hbt_parte_1.Add("id_ot", id_ot) 'asignacion del id_dato de la OT
            hbt_parte_1.Add("id_subasunto", bt_sub) 'id del botón subasunto
            hbt_parte_1.Add("id_tipo_hora", tipo_hora) 'id tipo hora
            hbt_parte_1.Add("id_tipo_hora_cliente", id_tipo_hora_cliente) 'id tipo hora cliente
            hbt_parte_1.Add("id_cod_improductivo", -1) 'id cod_improductivo
            hbt_parte_1.Add("hr", hr) 'horas de la empresa
            hbt_parte_1.Add("hcl", hcl) 'horas del cliente (se utiliza cuando hr = hcl)
            hbt_parte_1.Add("taller", boton_t) 'establece si va en taller
            hbt_parte_1.Add("administracion", boton_a) 'establece si van en administracion
            hbt_parte_1.Add("nocturna", boton_n) 'establece si va en nocturno
            hbt_parte_1.Add("festiva", boton_f) 'establece si es festiva
            hbt_parte_1.Add("plus", boton_p) 'establece si se plus
            list_hablas_final.Add(hbt_parte_1)

        End If

        Return list_hablas_final
    End Function

    ''' <summary>
    ''' Builds one row for each pair of time entry and employee. For example, 2 normal entries, 1
    ''' overtime entry and 3 employees give 9 rows. With no employees, or with every spinner of a
    ''' block at zero, that block adds nothing.
    ''' </summary>
    Public Function unificar_parte_horas() As List(Of Hashtable)
        Dim list_total_horas As New List(Of Hashtable)
        Dim list_hablas_empleados As New List(Of Hashtable)


        list_hablas_empleados = hbt_empleados_parte()


        If list_hablas_empleados.Count > 0 Then
            Dim list_parte_tiempo As New List(Of Hashtable)
            If nud_n.Value > 0 Or nud_n_hcl.Value > 0 Or nud_n_improductivos.Value > 0 Then
                list_parte_tiempo = hbt_empleados_parte_horas_normales()
                For Each ht1 As Hashtable In list_parte_tiempo
                    For Each ht2 As Hashtable In list_hablas_empleados
                        Dim hb As New Hashtable
                        ' Clone is a shallow copy, so adding the employee keys to hb leaves ht1
                        ' untouched and it can be reused for the next employee.
                        hb = ht1.Clone
                        Dim i As Integer = 0
                        For Each d As DictionaryEntry In ht2
                            ' The Keys and Values of a Hashtable enumerate in the same order, so
                            ' the i-th key belongs with the i-th value.
                            Dim key As String = ht2.Keys.Cast(Of Object)().ElementAtOrDefault(i)
                            Dim value As String = ht2.Values.Cast(Of Object)().ElementAtOrDefault(i)
                            ' Hashtable.Add throws on a duplicate key, so the employee entries
                            ' from hbt_empleados_parte must never share a key with the time
                            ' entries (id_ot, hr, hcl, taller and the rest). Every employee value
                            ' is stored as a String here, while the time values keep their own
                            ' types.
                            hb.Add(key, value)
                            i = i + 1
                        Next
                        list_total_horas.Add(hb)
                        hb = Nothing
                    Next
                Next

            End If

            Dim list_parte_tiempo_extra As New List(Of Hashtable)
            If nud_e.Value > 0 Or nud_e_hcl.Value > 0 Or nud_e_improductivos.Value > 0 Then
                list_parte_tiempo_extra = hbt_empleados_parte_horas_extras()
                For Each ht1 As Hashtable In list_parte_tiempo_extra
                    For Each ht2 As Hashtable In list_hablas_empleados
                        Dim hb As New Hashtable
                        hb = ht1.Clone
                        Dim i As Integer = 0
                        For Each d As DictionaryEntry In ht2
                            Dim key As String = ht2.Keys.Cast(Of Object)().ElementAtOrDefault(i)
                            Dim value As String = ht2.Values.Cast(Of Object)().ElementAtOrDefault(i)
                            hb.Add(key, value)
                            i = i + 1
                        Next
                        list_total_horas.Add(hb)
                        hb = Nothing
                    Next
                Next
            End If

        End If

        Return list_total_horas
    End Function

    Private Sub bt_id_parte_Click(sender As Object, e As EventArgs) Handles bt_id_parte.Click
        Dim bt As New Button
        bt = sender
        bt.Text = "Nuevo Parte"
        bt.BackColor = Color.PaleGreen
    End Sub

    ''' <summary>
    ''' Turning the button off zeroes the hidden spinners. unificar_parte_horas checks
    ''' nud_n_improductivos and nud_e_improductivos, so values left in them would still produce
    ''' entries.
    ''' </summary>
    Private Sub bt_impr_Click(sender As Object, e As EventArgs) Handles bt_impr.Click
        Dim objFun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        If bt.Tag = 0 Then
            bt.BackColor = Color.PaleGreen
            bt.Tag = 1

            gb_improductivos.Visible = True
        Else
            bt.BackColor = SystemColors.Control
            bt.Tag = 0

            For Each nud As NumericUpDown In objFun.ObtenerControles(Of NumericUpDown)(gb_improductivos)
                Dim nud_nuevo As New NumericUpDown
                nud_nuevo = nud
                nud_nuevo.Value = 0
            Next

            gb_improductivos.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Zeroing on close matters because nud_n_hcl and nud_e_hcl also decide whether a block of
    ''' entries is built.
    ''' </summary>
    Private Sub bt_cliente_Click(sender As Object, e As EventArgs) Handles bt_cliente.Click
        Dim objFun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        If bt.Tag = 0 Then
            bt.BackColor = Color.PaleGreen
            bt.Tag = 1
            gb_hcl.Visible = True
        Else
            bt.BackColor = SystemColors.Control
            bt.Tag = 0

            For Each nud As NumericUpDown In objFun.ObtenerControles(Of NumericUpDown)(gb_hcl)
                Dim nud_nuevo As New NumericUpDown
                nud_nuevo = nud
                nud_nuevo.Value = 0
            Next
            gb_hcl.Visible = False
        End If
    End Sub

    'PARA RECARGAR GRUPO DE PARTES AL CAMBIAR EL DIA EN EL DATETIMEPICKER
    Private Sub dtp_fecha_ValueChanged(sender As Object, e As EventArgs) Handles dtp_fecha.ValueChanged
        Dim objFun As New Funciones(_asunto, _auth_id, _id_cliente)
        bt_id_parte.Text = "Nuevo Parte"
        bt_id_parte.BackColor = Color.PaleGreen
        ' The date goes out as yyyy-MM-dd, the same format Actualizar_horas_empleados uses for its
        ' query.
        plus_activo(dtp_fecha.Value.ToString("yyyy-MM-dd"), _asunto)
        valor_textbox_hr_hcl()
        Actualizar_horas_empleados()
    End Sub


    ''' <summary>
    ''' Shows the spinner text with a comma as the decimal separator.
    ''' </summary>
    Private Sub nud_ValueChanged(sender As Object, e As EventArgs)
        Dim nud As New NumericUpDown
        nud = sender
        nud.Text = nud.Text.Replace(".", ",")
    End Sub

    Private Sub nud_Click(sender As Object, e As EventArgs)
        Dim nud As New NumericUpDown
        nud = sender
        nud.ResetText()
    End Sub

    ''' <summary>
    ''' AddHandler does not skip duplicates, so this must run only once, or every change fires the
    ''' handlers twice. Each value change re-runs the per-employee query in
    ''' Actualizar_horas_empleados.
    ''' </summary>
    Public Sub eventos_numericupdown()
        Dim objFun As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each nud As NumericUpDown In objFun.ObtenerControles(Of NumericUpDown)(gb_horas_cantidad)
            Dim nud_nuevo As New NumericUpDown
            nud_nuevo = nud
            AddHandler nud_nuevo.ValueChanged, AddressOf nud_ValueChanged
            AddHandler nud_nuevo.ValueChanged, Sub() Actualizar_horas_empleados()
            AddHandler nud_nuevo.Click, AddressOf nud_Click
        Next
    End Sub

    ''' <summary>
    ''' The menu items carry the button text in lower case in their Tag. A left click toggles Tag
    ''' between 0 and 1.
    ''' </summary>
    Private Sub horas_especiales_click(sender As Object, e As MouseEventArgs)
        Dim bt As New Button
        bt = sender
        If e.Button = MouseButtons.Right Then
            Dim contextmenu As New ContextMenuStrip
            AddHandler contextmenu.Closed, Sub() bt.BeginInvoke(New MethodInvoker(AddressOf contextmenu.Dispose))
            Dim añadir As New ToolStripMenuItem
            añadir.Text = "Añadir " & bt.Text
            añadir.Tag = LCase(bt.Text)
            contextmenu.Items.Add(añadir)
            AddHandler añadir.MouseDown, AddressOf bt_añadir_horas_especiales_Click

            Dim eliminar As New ToolStripMenuItem
            eliminar.Text = "Eliminar " & bt.Text
            eliminar.Tag = LCase(bt.Text)
            contextmenu.Items.Add(eliminar)
            AddHandler eliminar.MouseDown, AddressOf bt_eliminar_horas_especiales_Click

            Dim punto As New Point
            punto = New Point(e.X, e.Y)
            bt.PointToClient(punto)
            ' e.X and e.Y are already relative to the button, so the menu opens at the cursor.
            contextmenu.Show(bt, punto)
        Else
            If bt.Tag = 0 Then
                bt.Tag = 1
                bt.BackColor = Color.PaleGreen
            Else
                bt.Tag = 0
                bt.BackColor = SystemColors.Control
            End If
        End If
    End Sub


    ''' <summary>
    ''' MouseDown toggles the Tag before MouseClick runs asignar_plus, so asignar_plus sees the new
    ''' state. bt_plus only toggles.
    ''' </summary>
    Public Sub evento_horas_especiales()
        Dim objFun As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each bts As Button In objFun.ObtenerControles(Of Button)(gb_tipos_especiales)
            Dim bt As New Button
            bt = bts
            AddHandler bt.MouseDown, AddressOf horas_especiales_click
            If bt.Name <> "bt_plus" Then
                AddHandler bt.MouseClick, AddressOf asignar_plus
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each GroupBox Name in tlp_nombre_empleados must be a numeric employee id, because it is
    ''' converted to Integer. The query must return at least one row, since Rows(0) is read. NULL
    ''' totals count as 0.
    ''' </summary>
    Public Sub Actualizar_horas_empleados() 'Para actualizar los grupos de los empleados
        Dim objfun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim con As New Consultas(_asunto, _auth_id, _id_cliente)

        Dim hr = nud_n.Value
        Dim he = nud_e.Value
        Dim id_e As Integer


        Dim str_fecha As String
        Dim fecha As Date
        fecha = dtp_fecha.Value
        str_fecha = fecha.ToString("yyyy-MM-dd")

        For Each grupos As GroupBox In objfun.ObtenerControles(Of GroupBox)(tlp_nombre_empleados)
            Dim gb = New GroupBox
            gb = grupos
            id_e = gb.Name

            Dim dt_horas = New DataTable
            dt_horas = objfun.Consulta_datatable(con.horas_empleado(id_e, str_fecha))
            Dim horas_n As Decimal = Decimal.Parse(IIf(IsDBNull(dt_horas.Rows(0)("hr_N")), 0, dt_horas.Rows(0)("hr_N")))
            Dim horas_n_cli As Decimal = Decimal.Parse(IIf(IsDBNull(dt_horas.Rows(0)("hcl_N")), 0, dt_horas.Rows(0)("hcl_N")))
            Dim horas_e As Decimal = Decimal.Parse(IIf(IsDBNull(dt_horas.Rows(0)("hr_E")), 0, dt_horas.Rows(0)("hr_E")))
            Dim horas_e_cli As Decimal = Decimal.Parse(IIf(IsDBNull(dt_horas.Rows(0)("hcl_E")), 0, dt_horas.Rows(0)("hcl_E")))

            Dim Hashtable_Hcv As New Hashtable
            Hashtable_Hcv = objfun.Valor_Hcv(id_e, str_fecha)
            Dim centro_cotizacion As String
            Dim hora_max As Decimal
            Dim d_i As String
            ' Keys missing from the returned table leave their defaults, so hora_max would be 0.
            For Each d As DictionaryEntry In Hashtable_Hcv
                Select Case d.Key
                    Case "centro_cotizacion"
                        centro_cotizacion = d.Value
                    Case "hora_max"
                        hora_max = d.Value
                    Case "d_i"
                        d_i = d.Value
                End Select
            Next

            For Each tb As TextBox In objfun.ObtenerControles(Of TextBox)(gb)
                Dim tb_nuevo As New TextBox
                Dim texto_hn As String = 0
                Dim texto_hcl_n As String = 0
                Dim texto_he As String = 0
                Dim texto_hcl_e As String = 0
                tb_nuevo = tb
                If tb_nuevo.Name = "tb_hn_g" Then
                    tb_nuevo.Text = horas_n & "/" & horas_n_cli
                ElseIf tb_nuevo.Name = "tb_he_g" Then
                    tb_nuevo.Text = horas_e & "/" & horas_e_cli
                ElseIf tb_nuevo.Name = "tb_hn_c" Then
                    ' Remaining normal hours against hora_max. With hora_max 8, hr 2 and horas_n 3
                    ' the text is 3, because the expression evaluates as 8 - 2 - 3.
                    If hr + horas_n = hora_max Then
                        texto_hn = hora_max
                    ElseIf hr + horas_n < hora_max Then
                        texto_hn = hora_max - hr - horas_n
                    ElseIf hr + horas_n > hora_max Then
                        texto_hn = horas_n
                    End If
                    ' The client half compares against a fixed 8 and uses he, the client-hours (HCL)
                    ' spinner value, which is saved as Th_cl.
                    If he + horas_n_cli = 8 Then
                        texto_hcl_n = 8
                    ElseIf he + horas_n_cli < 8 Then
                        texto_hcl_n = 8 - he - horas_n_cli
                    ElseIf he + horas_n_cli > 8 Then
                        texto_hcl_n = horas_n_cli
                    End If
                    tb_nuevo.Text = texto_hn & "/" & texto_hcl_n
                ElseIf tb_nuevo.Name = "tb_he_c" Then
                    ' Overtime shows only once normal hours pass hora_max. Below it the text is 0,
                    ' and exactly at it the stored overtime is shown.
                    If hr + horas_n = hora_max Then
                        texto_he = horas_e
                    ElseIf hr + horas_n < hora_max Then
                        texto_he = 0
                    ElseIf hr + horas_n > hora_max Then
                        texto_he = hr + horas_e
                    End If
                    If he + horas_n_cli = 8 Then
                        texto_hcl_e = horas_e_cli
                    ElseIf he + horas_n_cli < 8 Then
                        texto_hcl_e = 0
                    ElseIf he + horas_n_cli > 8 Then
                        texto_hcl_e = he + horas_e_cli
                    End If
                    tb_nuevo.Text = texto_he & "/" & texto_hcl_e
                End If
            Next

            For Each lb As Label In objfun.ObtenerControles(Of Label)(gb)
                Dim lb_nuevo As New Label
                lb_nuevo = lb
                If lb_nuevo.Name = "lb_hn" Then
                    lb_nuevo.Text = hora_max
                End If
            Next


        Next

    End Sub

End Class
