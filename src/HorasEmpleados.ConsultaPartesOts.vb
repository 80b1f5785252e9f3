' Fills each employee's hour boxes on the form from saved hours, and binds the results of the
' parte and work-order queries to dgv_resumen. It also rebuilds the work-order and parte
' autocomplete boxes, switches the active asunto, and updates or clears hours on selected grid
' rows. Actualizar_precio_medio_ot writes each employee's maximum into the lb_hn label, and
' valor_textbox_hr_hcl later reads that label to color the boxes, falling back to 8 when it holds
' 0. Every method builds its own Funciones/Consultas from the shared fields _asunto, _auth_id and
' _id_cliente, so changing those fields (as the asunto switch does) changes what later queries
' return.
Partial Public Class HorasEmpleados
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' For every employee group box in tlp_nombre_empleados, the box Name is read as the employee
    ''' id. The method loads that employee's stored hours for dtp_fecha and the Valor_Hcv values,
    ''' then writes "hr/hcl" pairs into the four text boxes and the maximum into lb_hn. nud_n and
    ''' nud_e hold the normal and extra hours being entered now.
    ''' </summary>
    Sub Actualizar_precio_medio_ot()
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim hn As Decimal = nud_n.Value
        Dim he As Decimal = nud_e.Value
        Dim id_empleado As Integer
        Dim fecha As Date = dtp_fecha.Value
        Dim fecha_f As String = fecha.ToString("yyyy-MM-dd")
        For Each c_empleado As GroupBox In f.ObtenerControles(Of GroupBox)(tlp_nombre_empleados)
            Dim gb_empleado As New GroupBox
            gb_empleado = CType(c_empleado, GroupBox)
            id_empleado = gb_empleado.Name
            Dim tborrar As DataTable = New DataTable
            tborrar = f.Consulta_datatable(c.horas_empleado(id_empleado, fecha_f))
            ' Only the first row of the result is read, so the query must return at least one row
            ' or Rows(0) throws; a NULL sum becomes 0.
            Dim hr_n As Decimal = Decimal.Parse(IIf(IsDBNull(tborrar.Rows(0).Item("hr_N")), 0, tborrar.Rows(0).Item("hr_N")))
            Dim hcl_n As Decimal = Decimal.Parse(IIf(IsDBNull(tborrar.Rows(0).Item("hcl_N")), 0, tborrar.Rows(0).Item("hcl_N")))
            Dim hr_e As Decimal = Decimal.Parse(IIf(IsDBNull(tborrar.Rows(0).Item("hr_E")), 0, tborrar.Rows(0).Item("hr_E")))
            Dim hcl_e As Decimal = Decimal.Parse(IIf(IsDBNull(tborrar.Rows(0).Item("hcl_E")), 0, tborrar.Rows(0).Item("hcl_E")))

            Dim d_hv As New Hashtable
            Dim centro_coste_cliente As String
            Dim hm As Decimal
            Dim hoy As String
            ' Only the keys centro_cotizacion, hora_max and d_i are used. If hora_max is missing,
            ' hm keeps its Decimal default of 0, and every comparison below runs against 0.
            For Each entrada As DictionaryEntry In f.Valor_Hcv(id_empleado, fecha_f)
                Dim dato As Object = entrada.Key

                Select Case dato
                    Case "centro_cotizacion"
                        centro_coste_cliente = CType(entrada.Value, String)
                    Case "hora_max"
                        hm = CDec(entrada.Value)
                    Case "d_i"
                        hoy = entrada.Value
                End Select
            Next
            ' The tb_hn_g and tb_he_g boxes show stored normal and extra hours as "hr/hcl". The
            ' tb_hn_c and tb_he_c boxes show values computed against hm for the hr side and
            ' against a fixed 8 for the hcl side.
            For Each c_fila As TextBox In f.ObtenerControles(Of TextBox)(gb_empleado)
                Dim fila As New TextBox
                Dim hncs As String = 0
                Dim hncd As String = 0
                Dim hees As String = 0
                Dim heed As String = 0
                fila = CType(c_fila, TextBox)
                If fila.Name = "tb_hn_g" Then
                    fila.Text = hr_n & "/" & hcl_n
                ElseIf fila.Name = "tb_he_g" Then
                    fila.Text = hr_e & "/" & hcl_e
                ElseIf fila.Name = "tb_hn_c" Then
                    ' Example: with hm=8, hn=3 and hr_n=2, the sum 5 is below 8, so hncs = 8 - 5 =
                    ' 3. With hr_n=6 instead, the sum 9 exceeds 8, so hncs is just the stored 6.
                    If hn + hr_n = hm Then
                        hncs = hm
                    ElseIf hn + hr_n < hm Then
                        hncs = hm - (hn + hr_n)
                    ElseIf hn + hr_n > hm Then
                        hncs = hr_n
                    End If
                    ' The hcl side uses he plus hcl_n against a constant 8. For example, he=1 and
                    ' hcl_n=4 give 5, so hncd = 3.
                    If he + hcl_n = 8 Then
                        hncd = 8
                    ElseIf he + hcl_n < 8 Then
                        hncd = 8 - he - hcl_n
                    ElseIf he + hcl_n > 8 Then
                        hncd = hcl_n
                    End If
                    fila.Text = hncs & "/" & hncd
                ElseIf fila.Name = "tb_he_c" Then
                    ' Uses the same three-way split as tb_hn_c. When the normal sum reaches hm
                    ' exactly, the stored extras are kept; below it the extras are 0; above it the
                    ' entered normal hours are added to the stored extras.
                    If hn + hr_n = hm Then
                        hees = hr_e
                    ElseIf hn + hr_n < hm Then
                        hees = 0
                    ElseIf hn + hr_n > hm Then
                        hees = hn + hr_e
                    End If
                    If he + hcl_n = 8 Then
                        heed = hcl_e
                    ElseIf he + hcl_n < 8 Then
                        heed = 0
                    ElseIf he + hcl_n > 8 Then
                        heed = he + hcl_e
                    End If
                    fila.Text = hees & "/" & heed
                End If
            Next
            ' lb_hn receives hm here, and valor_textbox_hr_hcl parses it back as this employee's
            ' maximum.
            For Each c_hora As Label In f.ObtenerControles(Of Label)(gb_empleado)
                Dim fila As New Label
                fila = CType(c_hora, Label)
                If fila.Name = "lb_hn" Then
                    fila.Text = hm
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Colors each employee's computed boxes. tb_hn_c turns LightCoral above the employee's lb_hn
    ''' maximum, and tb_he_c turns LightCoral above 4; every other text box is reset to
    ''' SystemColors.Control. Example: with lb_hn "6", a tb_hn_c value of 7 is flagged.
    ''' </summary>
    Sub valor_textbox_hr_hcl()
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each c_empleado As GroupBox In f.ObtenerControles(Of GroupBox)(tlp_nombre_empleados)
            Dim gb_empleado As New GroupBox
            gb_empleado = CType(c_empleado, GroupBox)
            Dim hmax_empleado As Decimal = 0
            For Each c_label As Control In f.ObtenerControles(Of Label)(gb_empleado)
                If c_label.Name = "lb_hn" Then
                    Dim l_hm As New Label
                    ' Decimal.Parse throws if lb_hn holds text that is not a number, so lb_hn must
                    ' already contain a number when this runs.
                    hmax_empleado = Decimal.Parse(CType(c_label, Label).Text)
                End If
            Next
            ' A maximum of 0, which includes a label never set by Actualizar_precio_medio_ot,
            ' falls back to 8 hours.
            If hmax_empleado = 0 Or IsDBNull(hmax_empleado) Then hmax_empleado = 8
            For Each c_fila As TextBox In f.ObtenerControles(Of TextBox)(gb_empleado)
                Dim fila As New TextBox
                fila = CType(c_fila, TextBox)
                ' The value compared comes from Funciones.valor_textbox_hr_hcl applied to the
                ' whole box, and that value is the same for every branch below.
                Dim test_valor As Decimal = f.valor_textbox_hr_hcl(fila)
                If fila.Name = "tb_hn_c" And test_valor > hmax_empleado Then
                    fila.BackColor = Color.LightCoral
                ElseIf fila.Name = "tb_he_c" And test_valor > 4 Then
                    fila.BackColor = Color.LightCoral
                Else
                    fila.BackColor = SystemColors.Control
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Binds the rows of one parte to dgv_resumen through a fresh BindingSource on each call,
    ''' replacing whatever the grid showed before.
    ''' </summary>
    Sub datos_parte_dgv(id_parte As Integer)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tborrar As DataTable = New DataTable
        tborrar = f.Consulta_datatable(c.datos_parte(id_parte))
        Dim bindingsource1 As New BindingSource
        bindingsource1.DataSource = tborrar
        dgv_resumen.DataSource = bindingsource1
        ' No el usuario no puede añadir filas porque toda fila debe estar referenciada con un id_parte
        dgv_resumen.AllowUserToAddRows = False
    End Sub

    Sub datos_ver_parte_empleado_dgv(cod_empleado As Integer)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tborrar As DataTable = New DataTable
        Dim fecha As String = dtp_fecha.Value.ToString("yyyy-MM-dd")
        tborrar = f.Consulta_datatable(c.ver_parte_empleado(cod_empleado, fecha))
        Dim bindingsource1 As New BindingSource
        ' Clearing DataSource first makes the grid rebuild its columns from the new table. The two
        ' Frozen lines then need the result to have at least two columns, or Columns(1) throws.
        dgv_resumen.DataSource = Nothing
        bindingsource1.DataSource = tborrar
        dgv_resumen.DataSource = bindingsource1
        dgv_resumen.Columns(0).Frozen = True
        dgv_resumen.Columns(1).Frozen = True
        ' No el usuario no puede añadir filas porque toda fila debe estar referenciada con un id_parte
        dgv_resumen.AllowUserToAddRows = False
    End Sub

    ''' <summary>
    ''' Shows the whole month containing dtp_fecha for one employee. It binds, freezes the first two
    ''' columns and blocks new rows the same way as the single-day view above.
    ''' </summary>
    Sub datos_ver_mes_completo_empleado_dgv(cod_empleado As Integer)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tborrar As DataTable = New DataTable
        Dim fecha As String = dtp_fecha.Value.ToString("yyyy-MM-dd")
        tborrar = f.Consulta_datatable(c.Consulta_horas_mes_empleado(cod_empleado, fecha))
        Dim bindingsource1 As New BindingSource
        dgv_resumen.DataSource = Nothing
        bindingsource1.DataSource = tborrar
        dgv_resumen.DataSource = bindingsource1
        dgv_resumen.Columns(0).Frozen = True
        dgv_resumen.Columns(1).Frozen = True
        ' No el usuario no puede añadir filas porque toda fila debe estar referenciada con un id_parte
        dgv_resumen.AllowUserToAddRows = False
    End Sub

    Sub cargar_partes(ByVal responsable As String)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        tlp_parte_trabajo.Controls.Remove(tlp_parte_trabajo.GetControlFromPosition(0, 1))
        tlp_parte_trabajo.Controls.Remove(tlp_parte_trabajo.GetControlFromPosition(0, 2))
        Dim strconsulta_lista As String
        ' Backslashes are doubled and single quotes doubled before responsable is placed inside
        ' the quoted SQL literal.
        strconsulta_lista = "SELECT DISTINCT p.id_parte as id, CONCAT('Parte dia ', p.fecha) as cod FROM DodoM_partes_horas as p
LEFT JOIN DodoM_partes_horas_datos as d ON d.id_parte=p.id_parte and d.f_eliminar IS NULL LEFT JOIN subasuntos as s ON s.id_subasunto=d.id_subasunto 
WHERE p.f_eliminar IS NULL AND p.responsable = '" & responsable.Replace("\", "\\").Replace("'", "''") & "' ORDER BY p.fecha DESC"
        todos_datos = f.consulta_lista_string(strconsulta_lista)
        Dim elemento_partes As New TextBox
        elemento_partes = f.crear_cuadro_herramienta(2, "tb_parte_trabajo", "", 0, 1)
        Dim lbx_partes As New ListBox
        lbx_partes.Name = "lbx_parte_trabajo"
        lbx_partes.Visible = False
        lbx_partes.Dock = DockStyle.Fill
        ' The Empleado object is only referenced by the handlers below, and those handlers keep it
        ' alive for as long as the new controls exist.
        Dim empleado_crear As New Empleado(_auth_id, todos_datos, Now)
        AddHandler elemento_partes.TextChanged, AddressOf empleado_crear.tb_TextChanged
        AddHandler elemento_partes.Click, AddressOf empleado_crear.input_Click
        AddHandler lbx_partes.KeyUp, AddressOf empleado_crear.lista_autocomplete_KeyUp
        tlp_parte_trabajo.Controls.Add(elemento_partes, 0, 1)
        tlp_parte_trabajo.SetColumnSpan(elemento_partes, 3)
        tlp_parte_trabajo.Controls.Add(lbx_partes, 0, 2)
        tlp_parte_trabajo.SetColumnSpan(lbx_partes, 3)
        ' The newest parte is prefilled; with no partes the box stays empty.
        If todos_datos.Count > 0 Then elemento_partes.Text = todos_datos.Item(0)
    End Sub

    ''' <summary>
    ''' The _asunto parameter shadows the field of the same name, so the query and the Funciones
    ''' built here use the value passed in. The method replaces every control in column 0 of
    ''' tlp_orden_trabajo with a new text box and a hidden list, offering work orders as
    ''' "cod_ot-indice", highest cod_ot first.
    ''' </summary>
    Sub cargar_ots(ByVal _asunto As Integer, ByVal ot As String)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim strconsulta_lista As String
        strconsulta_lista = "SELECT id_ot as id, CONCAT(cod_ot, '-', indice) as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " ORDER BY cod_ot DESC;"
        Dim convocatorias As New List(Of String)
        convocatorias = f.consulta_lista_string(strconsulta_lista)
        For i As Integer = 0 To tlp_orden_trabajo.RowCount - 1
            Dim ctrl_ot As Control = tlp_orden_trabajo.GetControlFromPosition(0, i)
            If ctrl_ot IsNot Nothing Then
                Dim fuente_ot As Font = ctrl_ot.Font
                ' Only the old tb_orden_trabajo box carries its own Font created below. Its font
                ' is disposed along with it, while a font shared with the panel is left alone.
                Dim fuente_propia As Boolean = fuente_ot IsNot tlp_orden_trabajo.Font AndAlso ctrl_ot.Name = "tb_orden_trabajo"
                tlp_orden_trabajo.Controls.Remove(ctrl_ot)
                ctrl_ot.Dispose()
                If fuente_propia Then fuente_ot.Dispose()
            End If
        Next
        Dim tb_cod_ot As New TextBox
        tb_cod_ot = f.crear_cuadro_herramienta(2, "tb_orden_trabajo", "", 0, 1)
        ' The font is 16 pixels, bold Tahoma, owned by this box, which is why the cleanup loop
        ' above disposes it on the next rebuild.
        tb_cod_ot.Font = New Font("Tahoma", 16, FontStyle.Bold, GraphicsUnit.Pixel)
        If convocatorias.Count > 0 Then
            tb_cod_ot.Text = convocatorias.Item(0)
        End If
        Dim lbx_ots As New ListBox
        lbx_ots.Name = "lbx_orden_trabajo"
        lbx_ots.Visible = False
        lbx_ots.Dock = DockStyle.Fill
        Dim orden_trabajo_crear As New Empleado(_auth_id, convocatorias, Now)
        AddHandler tb_cod_ot.TextChanged, AddressOf orden_trabajo_crear.tb_TextChanged
        AddHandler tb_cod_ot.Click, AddressOf orden_trabajo_crear.input_Click
        AddHandler lbx_ots.KeyUp, AddressOf orden_trabajo_crear.lista_autocomplete_KeyUp
        ' marcar_ot_fecha_fin runs on Leave of both controls and on every text change, so picking
        ' or typing an OT can turn the box red.
        AddHandler lbx_ots.Leave, AddressOf marcar_ot_fecha_fin
        AddHandler tb_cod_ot.Leave, AddressOf marcar_ot_fecha_fin
        AddHandler tb_cod_ot.TextChanged, AddressOf marcar_ot_fecha_fin
        tlp_orden_trabajo.Controls.Add(tb_cod_ot, 0, 0)
        tlp_orden_trabajo.Controls.Add(lbx_ots, 0, 1)
        Dim tb_ot As New TextBox
        ' The loop leaves tb_ot pointing at the last TextBox in gb_orden_trabajo. If there is
        ' none, tb_ot is the detached TextBox created above and the assignments below change
        ' nothing on screen.
        For Each c_fila As TextBox In f.ObtenerControles(Of TextBox)(gb_orden_trabajo)
            tb_ot = CType(c_fila, TextBox)
        Next
        ' The test reads the orden_trabajo member, while the text written comes from the ot
        ' parameter. When the member is "#", the first list entry containing lowercase "ot" is
        ' used instead.
        If Not orden_trabajo = "#" Then
            tb_ot.Text = ot
        Else
            For Each col As String In convocatorias
                If col.ToString.Contains("ot") Then
                    tb_ot.Text = col
                    Exit For
                End If
            Next
        End If
        tb_ot = Nothing
    End Sub

    ''' <summary>
    ''' id_parte is taken from the last TextBox in gb_parte_trabajo through id_dato, and stays 0
    ''' when that group has no text box.
    ''' </summary>
    Private Sub bt_ver_parte_Click(sender As Object, e As EventArgs) Handles bt_ver_parte.Click
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_parte As Integer
        For Each c_fila As TextBox In f.ObtenerControles(Of TextBox)(gb_parte_trabajo)
            Dim parte As New TextBox
            parte = CType(c_fila, TextBox)
            id_parte = f.id_dato(parte.Text)
        Next
        'Si el usuario ha seleccinado una convocatoria realizamos la consulta
        If IsNumeric(id_parte) Then
            datos_parte_dgv(id_parte)
        End If
    End Sub

    ''' <summary>
    ''' On Enter, the typed asunto name is looked up; an unknown name restores the previous name. A
    ''' known name that passes existe_asunto(1, ...) becomes the active _asunto, and then the
    ''' client, title, OTs, combo boxes, sub-tasks and plus_activo state are reloaded for it.
    ''' </summary>
    Private Sub tb_cambio_asunto_KeyDown(sender As Object, e As KeyEventArgs) Handles tb_cambio_asunto.KeyDown
        If e.KeyCode = Keys.Enter Then
            Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
            Dim texto As String = tb_cambio_asunto.Text.ToUpper.Trim
            ' The box's Name stores the last accepted asunto, with "/" kept as "_" by the
            ' assignment further down. For example, "a/1" is stored as "A_1" and restored here as
            ' "A/1".
            Dim nombre As String = tb_cambio_asunto.Name.ToUpper.Replace("_", "/")
            Dim id_asunto As String = f.Consulta_string("SELECT id_asunto FROM asuntos WHERE asunto = '" & texto.Replace("\", "\\").Replace("'", "''") & "'", "id_asunto")
            If Not id_asunto = "" Then

                If f.existe_asunto(1, id_asunto) Then
                    _asunto = Integer.Parse(f.Consulta_string("SELECT id_asunto FROM asuntos WHERE id_asunto = " & id_asunto, "id_asunto"))
                    ' _id_cliente comes from the asunto's contract row, and both combo queries
                    ' below filter on it, so it must be set before they run.
                    _id_cliente = f.Consulta_string("SELECT id_cliente FROM DodoM_contrato_cliente WHERE f_eliminar IS NULL AND id_asunto = " & _asunto, "id_cliente")
                    Dim asunto As String = f.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
                    Me.Text = "Horas Empleado (" & asunto & ")"
                    'Actualizar OTs
                    cargar_ots(_asunto, "#")
                    'Actualizar Tipo hora Cliente
                    Dim sl As New DataTable
                    sl = f.Consulta_datatable("SELECT id_tipo_hora_cliente as codigo, tipo_hora_cliente AS nombre FROM gstpr_prod_tipo_hora_cliente WHERE id_cliente= " & _id_cliente)
                    f.cargar_combobox(cb_tipo_hora_cliente, sl)
                    'Actualizar codigos Improductivos
                    Dim sl3 As New DataTable
                    sl3 = f.Consulta_datatable("SELECT id_cod_improductivo as codigo, definicion as nombre, codigo_improd FROM gstpr_prod_codigo_improductivo WHERE id_cliente= " & _id_cliente)
                    f.cargar_combobox(cb_improductivos, sl3)
                    cargar_subasuntos()
                    tb_cambio_asunto.Text = texto.Trim
                    tb_cambio_asunto.Name = texto.Replace("/", "_")

                    plus_activo(dtp_fecha.Value.ToString("yyyy-MM-dd"), _asunto)

                End If
            Else
                tb_cambio_asunto.Text = nombre
            End If
        End If

    End Sub

    Private Sub bt_aprobar_cerrar_Click(sender As Object, e As EventArgs) Handles bt_aprobar_cerrar.Click
        ' The approval form opens non-modally and only when the permission check passes; it
        ' receives the current user, permissions, asunto and client, and this form as
        ' formllamador.
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_aprobarpartes", Me) Then
            Dim todo_hora As New AprobarPartes
            todo_hora = New AprobarPartes With {._auth_id = _auth_id, ._permisos = _permisos, ._permisos_cptcn = _permisos_cptcn, ._asunto = _asunto, ._id_cliente = _id_cliente, .formllamador = Me}
            todo_hora.Show()
        End If
    End Sub

    Private Sub bt_modificar_horas_Click_revisar(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Enter in the employee box moves focus to the select button instead of being handled by the
    ''' box.
    ''' </summary>
    Sub tb_empleado_KeyDown(sender As Object, e As KeyEventArgs) Handles tb_empleado.KeyDown
        If e.KeyCode = Keys.Enter Then
            bt_sel_empleado.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Turns an OT box red when its work order has a non-empty f_fin in DodoM_ots_fechas. A ListBox
    ''' sender is mapped to the first TextBox in its parent, which is the OT box cargar_ots puts in
    ''' the same panel. The color is never reset here.
    ''' </summary>
    Sub marcar_ot_fecha_fin(sender As Object, e As EventArgs)
        Dim f As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim elemento As New TextBox
        Dim lbx_elemento As New ListBox
        If TypeOf (sender) Is TextBox Then
            elemento = CType(sender, TextBox)
        ElseIf TypeOf (sender) Is ListBox Then
            lbx_elemento = CType(sender, ListBox)
        End If
        Dim id_caso As Integer = -1
        If TypeOf (sender) Is TextBox Then
            ' Text without "(" is not passed to id_dato, so partial or free text stops here.
            If Not elemento.Text.Contains("(") Then Exit Sub
            id_caso = f.id_dato(elemento.Text)
        ElseIf TypeOf (sender) Is ListBox Then
            For Each c_fila As TextBox In f.ObtenerControles(Of TextBox)(lbx_elemento.Parent)
                elemento = CType(c_fila, TextBox)
                Exit For
            Next
            If Not elemento.Text.Contains("(") Then Exit Sub
            id_caso = f.id_dato(elemento.Text)
        End If
        Dim f_fin = f.Consulta_string("SELECT f_fin FROM DodoM_ots_fechas WHERE f_eliminar IS NULL AND id_ot = " & id_caso & ";", "f_fin")
        If Not f_fin = "" Then
            elemento.BackColor = Color.Red
        End If
    End Sub

    ''' <summary>
    ''' The clicked ToolStripMenuItem's Tag names the column to set. For each selected grid row, a
    ''' one-row table holding "0" in that column plus e_crear and f_crear is written to
    ''' DodoM_partes_horas_datos, keyed by the row's id_parte_datos. For example, a Tag of "hr_E"
    ''' sets hr_E to "0".
    ''' </summary>
    Private Sub bt_eliminar_horas_especiales_Click(sender As Object, e As EventArgs)
        Dim f As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim i_ot_ei As New ToolStripMenuItem
        i_ot_ei = sender
        Dim c_ot As String = "0"
        Dim id_parte_dato As String = ""
        Dim id_parte As String = ""
        If dgv_resumen.SelectedRows.Count > 0 Then
            For Each row In dgv_resumen.SelectedRows
                id_parte_dato = dgv_resumen.Rows(row.index).Cells("id_parte_datos").Value
                id_parte = dgv_resumen.Rows(row.index).Cells("id_parte").Value
                Dim tparte_datos As New DataTable
                tparte_datos.Columns.Add(i_ot_ei.Tag)
                tparte_datos.Columns.Add("e_crear")
                tparte_datos.Columns.Add("f_crear")
                tparte_datos.Rows.Add(c_ot, _auth_id, Now)

                f.update_insert_select_tabla(tparte_datos, "DodoM_partes_horas_datos", "id_parte_datos", id_parte_dato)
            Next
            ' The grid is reloaded with the id_parte of the last row processed, so selected rows
            ' from other partes are not shown afterwards.
            datos_parte_dgv(id_parte)
            MsgBox("Se han modificado los registros indicados")
        Else
            MsgBox("No se han seleccionado registros para modificar")
        End If

    End Sub

End Class
