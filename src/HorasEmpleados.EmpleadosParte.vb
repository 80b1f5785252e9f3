' Builds and manages the per-employee rows of a work-report form. Each employee becomes a GroupBox
' whose Name holds the employee code and whose Tag marks selection: 1 is selected and green, 0 is
' not selected and grey. Inside it sits a 12-column TableLayoutPanel with a record checkbox, an
' hours label, hour textboxes and action buttons, and the GroupBox is placed in
' tlp_nombre_empleados. Button handlers find their GroupBox through Parent.Parent, that is button,
' then panel, then GroupBox. Adding, removing or toggling rows calls contar_empleados to refresh
' the totals. Removed GroupBoxes are disposed later through BeginInvoke in liberar_groupbox, which
' also disposes their fonts.
Partial Public Class HorasEmpleados
    Inherits System.Windows.Forms.Form

    Public Sub anadir_empleado_parte(nombre As String, txt As String)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        ' If a GroupBox with this employee code already exists, the method returns and the
        ' employee is not added again.
        For Each control As GroupBox In funciones.ObtenerControles(Of GroupBox)(tlp_nombre_empleados)
            If control.Name = nombre Then
                Exit Sub
            End If
        Next
        Dim fecha As String = dtp_fecha.Value.ToString("yyyy-MM-dd")
        Dim empleado As New Hashtable
        ' Only the keys centro_cotizacion, hora_max and d_i are read from the returned Hashtable.
        ' A missing key leaves the empty string or zero default.
        empleado = funciones.Valor_Hcv(nombre, fecha)
        Dim centro_coste As String = "", d_i As String = ""
        Dim hora_max As Decimal
        For Each item_dic As DictionaryEntry In empleado
            Select Case item_dic.Key
                Case "centro_cotizacion"
                    centro_coste = item_dic.Value
                Case "hora_max"
                    hora_max = item_dic.Value
                Case "d_i"
                    d_i = item_dic.Value
            End Select
        Next

        Dim groupbox As New GroupBox
        groupbox.Name = nombre
        groupbox.Text = txt & " (" & d_i & ")           " & centro_coste
        groupbox.Tag = 1
        groupbox.BackColor = Color.PaleGreen
        groupbox.Dock = DockStyle.Fill
        groupbox.FlatStyle = FlatStyle.System
        groupbox.Font = New Font("Tahoma", 14, FontStyle.Bold, GraphicsUnit.Pixel)
        Dim tlp_emp As New TableLayoutPanel
        tlp_emp.Location = New Point(1, 1)
        tlp_emp.Name = "tlp_" & nombre
        tlp_emp.ColumnCount = 12
        tlp_emp.RowCount = 1
        tlp_emp.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_emp.AutoSize = AutoSize
        tlp_emp.Tag = 1
        ' The first seven columns get 10.833333 percent each, about 75.8 in total. Columns 7 to 11
        ' get 35/(12-6) = 35/6, about 5.83 each, about 29.2 in total. Percent styles are shared
        ' out by their ratio, so a sum above 100 is scaled down.
        For c As Integer = 0 To tlp_emp.ColumnCount - 1
            If c < 7 Then
                tlp_emp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10.833333))
            Else
                tlp_emp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 35 / (tlp_emp.ColumnCount - 6)))
            End If
        Next
        For c As Integer = 0 To tlp_emp.RowCount - 1
            ' With a single row, 1/1 gives that row the whole height.
            tlp_emp.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_emp.RowCount))
        Next
        tlp_emp.Dock = DockStyle.Fill
        Dim ck_grabar As New CheckBox
        ' The first argument of crear_cuadro_herramienta picks the kind of control. The result is
        ' assigned to a CheckBox here (6), a Label (4), a TextBox (2) and a Button (5) further
        ' down.
        ck_grabar = funciones.crear_cuadro_herramienta(6, "ck", "Grabar", 0, 1)
        tlp_emp.Controls.Add(ck_grabar, 0, 0)
        ' Toggling the record checkbox only triggers a recount of the totals.
        AddHandler ck_grabar.CheckedChanged, AddressOf Ck_grabar_CheckedChanged
        ' The query returns 'S' when the employee's category for this asunto has tipo_m_obra
        ' 'Directo', otherwise 'N'. 'S' checks the box and 'N' clears it. Any other result leaves
        ' the state crear_cuadro_herramienta gave the box.
        Dim resultado = funciones.Consulta_string("SELECT IF(cc.tipo_m_obra='Directo','S','N')  as grabar FROM DodoM_categoria_cliente_asunto as c 
LEFT JOIN gstpr_prod_categorias_clientes as cc ON cc.id_categoria_cliente=c.id_categoria_cliente WHERE c.f_eliminar IS NULL AND c.cod_empleado = " & nombre & " AND c.id_asunto = " & _asunto, "grabar")
        If resultado = "N" Then
            ck_grabar.Checked = False
        ElseIf resultado = "S" Then
            ck_grabar.Checked = True
        End If
        Dim lb_h_n As New Label
        ' The maximum hours value from Valor_Hcv is shown as the label text.
        lb_h_n = funciones.crear_cuadro_herramienta(4, "lb_hn", hora_max, 0, 1)
        tlp_emp.Controls.Add(lb_h_n, 1, 0)
        Dim tb_hn As New TextBox
        Dim tb_hn_c As New TextBox
        tb_hn = funciones.crear_cuadro_herramienta(2, "tb_hn_g", "", 0, 1)
        ' The hour boxes start disabled, and every text change is routed to valor_textbox_hr_hcl.
        tb_hn.Enabled = False
        AddHandler tb_hn.TextChanged, AddressOf valor_textbox_hr_hcl
        tlp_emp.Controls.Add(tb_hn, 2, 0)
        tb_hn_c = funciones.crear_cuadro_herramienta(2, "tb_hn_c", "", 0, 1)
        tb_hn_c.Enabled = False
        AddHandler tb_hn_c.TextChanged, AddressOf valor_textbox_hr_hcl

        Dim lb_he As New Label
        lb_he = funciones.crear_cuadro_herramienta(4, "lb_he", "HE/CL", 0, 1)
        tlp_emp.Controls.Add(lb_he, 4, 0)
        Dim tb_he As New TextBox
        Dim tb_he_c As New TextBox
        tb_he = funciones.crear_cuadro_herramienta(2, "tb_he_g", "", 0, 1)
        tb_he.Enabled = False
        AddHandler tb_he.TextChanged, AddressOf valor_textbox_hr_hcl
        tlp_emp.Controls.Add(tb_he, 5, 0)
        tb_he_c = funciones.crear_cuadro_herramienta(2, "tb_he_c", "", 0, 1)
        tb_he_c.Enabled = False
        AddHandler tb_he_c.TextChanged, AddressOf valor_textbox_hr_hcl

        Dim bt_activar As New Button
        bt_activar = funciones.crear_cuadro_herramienta(5, "bt_activar", "", 0, 1)
        Dim ruta_img As String = "todos"
        bt_activar.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_img)
        bt_activar.BackgroundImageLayout = ImageLayout.Zoom
        bt_activar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_activar.BackColor = SystemColors.Control
        AddHandler bt_activar.Click, AddressOf activar_empleado
        tlp_emp.Controls.Add(bt_activar, 7, 0)

        Dim bt_eliminar As New Button
        bt_eliminar = funciones.crear_cuadro_herramienta(5, "bt_eliminar", "", 0, 1)
        Dim ruta_img_eli As String = "menos1"
        bt_eliminar.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_img_eli)
        bt_eliminar.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_eliminar.BackColor = SystemColors.Control
        AddHandler bt_eliminar.Click, AddressOf bt_eliminar_empleado_Click
        tlp_emp.Controls.Add(bt_eliminar, 8, 0)

        Dim bt_datos_empleado As New Button
        bt_datos_empleado = funciones.crear_cuadro_herramienta(5, "bt_datos_empleado", "", 0, 1)
        Dim ruta_img_eli_datos As String = "descripcion"
        bt_datos_empleado.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_img_eli_datos)
        bt_datos_empleado.BackgroundImageLayout = ImageLayout.Zoom
        bt_datos_empleado.TextImageRelation = TextImageRelation.ImageAboveText
        bt_datos_empleado.BackColor = SystemColors.Control
        AddHandler bt_datos_empleado.Click, AddressOf bt_datos_empleados_Click
        ' A red background flags an employee with no category for the current asunto.
        If Not funciones.existe_categoria_empleado_asunto(nombre, _asunto) Then
            bt_datos_empleado.BackColor = Color.Red
        End If
        tlp_emp.Controls.Add(bt_datos_empleado, 9, 0)

        Dim bt_ver_empleado As New Button
        bt_ver_empleado = funciones.crear_cuadro_herramienta(5, "bt_ver_empleado", "", 0, 1)
        Dim ruta_img_ver As String = "ojo"
        bt_ver_empleado.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_img_ver)
        bt_ver_empleado.BackgroundImageLayout = ImageLayout.Zoom
        bt_ver_empleado.TextImageRelation = TextImageRelation.ImageAboveText
        bt_ver_empleado.BackColor = SystemColors.Control
        AddHandler bt_ver_empleado.Click, AddressOf bt_ver_empleado_Click
        tlp_emp.Controls.Add(bt_ver_empleado, 10, 0)

        Dim bt_ver_mes_completo_empleado As New Button
        bt_ver_mes_completo_empleado = funciones.crear_cuadro_herramienta(5, "bt_ver_mes_completo_empleado", "", 0, 1)
        Dim ruta_img_ver_com As String = "descripcion_trabajos"
        bt_ver_mes_completo_empleado.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_img_ver_com)
        bt_ver_mes_completo_empleado.BackgroundImageLayout = ImageLayout.Zoom
        bt_ver_mes_completo_empleado.TextImageRelation = TextImageRelation.ImageAboveText
        bt_ver_mes_completo_empleado.BackColor = SystemColors.Control
        AddHandler bt_ver_mes_completo_empleado.Click, AddressOf bt_ver_mes_completo_empleado_Click
        tlp_emp.Controls.Add(bt_ver_mes_completo_empleado, 11, 0)

        ' Each cell gets its own new Font instance. liberar_groupbox collects these fonts and
        ' disposes them when the row is removed.
        For Each control As Control In tlp_emp.Controls
            control.Font = New Font("Tahoma", 12, FontStyle.Regular, GraphicsUnit.Pixel)
        Next
        groupbox.Controls.Add(tlp_emp)
        ' When every row is filled (RowCount ≤ control count), a new 50 px row is appended.
        ' Otherwise the first empty cell in column 0 is reused and its height goes back to 50,
        ' after bt_eliminar_empleado_Click collapsed it to 0. Example: with 5 rows and 3
        ' GroupBoxes, rows 0 to 4 are scanned and the first gap is filled.
        If tlp_nombre_empleados.RowCount <= tlp_nombre_empleados.Controls.Count Then
            Dim fila As Integer = tlp_nombre_empleados.RowCount
            tlp_nombre_empleados.RowCount = fila + 1
            tlp_nombre_empleados.Controls.Add(groupbox, 0, fila)
            tlp_nombre_empleados.RowStyles.Add(New RowStyle(SizeType.Absolute, 50))

        Else
            For fila As Integer = 0 To tlp_nombre_empleados.RowCount - 1
                Dim c_control As New Control
                If IsNothing(tlp_nombre_empleados.GetControlFromPosition(0, fila)) Then
                    tlp_nombre_empleados.Controls.Add(groupbox, 0, fila)
                    tlp_nombre_empleados.RowStyles(fila).Height = 50
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Toggles the selection of the row that owns the clicked button. A Tag of 0 becomes 1 with
    ''' green, and any other value becomes 0 with the system colour.
    ''' </summary>
    Public Sub activar_empleado(sender As Button, e As EventArgs)
        Dim boton As New Button
        boton = sender
        Dim groupbox As New GroupBox
        groupbox = boton.Parent.Parent
        If groupbox.Tag = 0 Then
            groupbox.BackColor = Color.PaleGreen
            groupbox.Tag = 1
        Else
            groupbox.BackColor = SystemColors.Control
            groupbox.Tag = 0
        End If
        contar_empleados()
    End Sub
    ''' <summary>
    ''' The two bulk buttons are told apart by Name. A button with any other name changes nothing
    ''' and only triggers the recount.
    ''' </summary>
    Public Sub todos_ninguno(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim boton As New Button
        boton = sender
        If boton.Name = "bt_activar_empleados_todos" Then
            For Each control As GroupBox In funciones.ObtenerControles(Of GroupBox)(tlp_nombre_empleados)
                control.BackColor = Color.PaleGreen
                control.Tag = 1
            Next
        ElseIf boton.Name = "bt_activar_empleados_ninguno" Then
            For Each control As GroupBox In funciones.ObtenerControles(Of GroupBox)(tlp_nombre_empleados)
                control.BackColor = SystemColors.Control
                control.Tag = 0
            Next
        End If
        contar_empleados()
    End Sub
    ''' <summary>
    ''' Each GroupBox is detached at once, but disposal is queued with BeginInvoke, so it runs after
    ''' the current event handler has returned.
    ''' </summary>
    Public Sub eliminar_todos(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each control As GroupBox In funciones.ObtenerControles(Of GroupBox)(tlp_nombre_empleados)
            tlp_nombre_empleados.Controls.Remove(control)
            Me.BeginInvoke(New Action(Of GroupBox)(AddressOf liberar_groupbox), control)
        Next
        ' The list goes back to 5 rows, and RowStyles beyond that count are trimmed so the styles
        ' match the rows again.
        tlp_nombre_empleados.RowCount = 5
        While tlp_nombre_empleados.RowStyles.Count > tlp_nombre_empleados.RowCount
            tlp_nombre_empleados.RowStyles.RemoveAt(tlp_nombre_empleados.RowStyles.Count - 1)
        End While
        contar_empleados()
    End Sub

    ''' <summary>
    ''' The total is the number of GroupBoxes in tlp_nombre_empleados. The selected and record
    ''' counts are computed by Funciones from tlp_horas_empleados.
    ''' </summary>
    Public Sub contar_empleados()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        tb_total_empl.Text = tlp_nombre_empleados.Controls.Count
        tb_Empl_Selec.Text = funciones.contar_seleccionados(tlp_horas_empleados)
        tb_grabar_si.Text = funciones.contar_grabar(tlp_horas_empleados)
    End Sub

    ''' <summary>
    ''' Reads the tb_empleado textbox inside gb_empleado and resolves it to an employee code, where
    ''' -1 means no match. On a match it adds the row, refreshes the counts and hours, and returns
    ''' focus for the next entry.
    ''' </summary>
    Private Sub bt_sel_empleado_Click(sender As Object, e As EventArgs) Handles bt_sel_empleado.Click
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim groupbox As New GroupBox
        Dim tb_empleado As New TextBox
        groupbox = funciones.obtener_groupbox("gb_empleado", Me)
        For Each control As Control In funciones.ObtenerControles(Of TextBox)(groupbox)
            If control.Name = "tb_empleado" Then
                tb_empleado = control
                Dim empleados = funciones.codigo_empleado(tb_empleado.Text)
                If empleados <> -1 Then
                    ' The numeric code becomes the GroupBox Name, and the typed text becomes the
                    ' visible title.
                    anadir_empleado_parte(empleados, tb_empleado.Text)
                    contar_empleados()
                    Actualizar_horas_empleados()
                    tb_empleado.Focus()
                End If
            End If
        Next
    End Sub

    Public Sub cargar_subasuntos()
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Each returned string is the subasunto label, and it is used as the button's name, text
        ' and tooltip.
        Dim consulta_subasuntos As List(Of String) = funciones.consulta_lista_string("SELECT id_subasunto as id, CONCAT_WS(', ', IF(siglas_prev <> '' or siglas_post <> '', CONCAT_WS('-',siglas_prev, subasunto, siglas_post), subasunto), nombre_subasunto) as cod FROM  subasuntos WHERE id_asunto = " & _asunto & " ORDER BY subasunto")


        Dim num_botones As Integer = consulta_subasuntos.Count
        Dim tlp_subasuntos As New TableLayoutPanel
        tlp_subasuntos.AutoScroll = True
        tlp_subasuntos.Name = "tlp_subasuntos"
        tlp_subasuntos.ColumnCount = 3
        ' The number of rows is the ceiling of buttons divided by 3. Example: 7 buttons give 7 \ 3
        ' + 1 = 3 rows, and 6 buttons give exactly 2.
        tlp_subasuntos.RowCount = IIf(num_botones Mod tlp_subasuntos.ColumnCount <> 0, num_botones \ tlp_subasuntos.ColumnCount + 1, num_botones \ tlp_subasuntos.ColumnCount)

        For c_col As Integer = 0 To tlp_subasuntos.ColumnCount - 1
            ' Every column gets the same weight, so the three columns share the width equally.
            tlp_subasuntos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_subasuntos.ColumnCount))
        Next
        For c_rows As Integer = 0 To tlp_subasuntos.RowCount - 1
            tlp_subasuntos.RowStyles.Add(New RowStyle(SizeType.Absolute, 55))
        Next
        tlp_subasuntos.Dock = DockStyle.Fill
        Dim contador_columnas As Integer = 0
        Dim contador_filas As Integer = 0
        ' Buttons fill left to right, and after column 2 the counter wraps to column 0 of the next
        ' row.
        For Each subasunto_id As String In consulta_subasuntos
            Dim bt_subasunto As New Button
            bt_subasunto = funciones.crear_cuadro_herramienta(5, subasunto_id, subasunto_id, 0, 1)
            bt_subasunto.Dock = DockStyle.Fill
            ' Each click runs both handlers, seleccionar_subasunto first and then asignar_plus, in
            ' the order they were attached.
            AddHandler bt_subasunto.MouseClick, AddressOf funciones.seleccionar_subasunto
            AddHandler bt_subasunto.MouseClick, AddressOf asignar_plus
            Dim toolTip As New ToolTip()
            toolTip.SetToolTip(bt_subasunto, subasunto_id)
            ' The tooltip is tied to the button's lifetime, so it is disposed when the button is.
            AddHandler bt_subasunto.Disposed, Sub(s As Object, ev As EventArgs) toolTip.Dispose()

            tlp_subasuntos.Controls.Add(bt_subasunto, contador_columnas, contador_filas)
            If contador_columnas >= tlp_subasuntos.ColumnCount - 1 Then
                contador_columnas = 0
                contador_filas += 1
            Else
                contador_columnas = contador_columnas + 1
            End If
        Next
        ' The previous subasunto panel is cleared out before the new one is added.
        Funciones.LimpiarYLiberarControles(gb_subasuntos)

        For Each control As Button In funciones.ObtenerControles(Of Button)(tlp_subasuntos)
            ' The button at cell (0,0), the first in the query's order, starts preselected with
            ' green and Tag 1.
            If tlp_subasuntos.GetPositionFromControl(control).Row = 0 And tlp_subasuntos.GetPositionFromControl(control).Column = 0 Then
                control.BackColor = Color.PaleGreen
                control.Tag = 1
            End If
        Next

        gb_subasuntos.Controls.Add(tlp_subasuntos)
        gb_subasuntos.Text = "Subasuntos " & tb_cambio_asunto.Text
    End Sub

    ''' <summary>
    ''' If the typed employee resolves, the team leader field is filled in. cargar_partes is still
    ''' called with cod_empl, which stays 0 when no tb_empleado textbox is found and is -1 when the
    ''' lookup fails.
    ''' </summary>
    Private Sub bt_sel_jefe_equipo_Click(sender As Object, e As EventArgs) Handles bt_sel_jefe_equipo.Click
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim groupbox As New GroupBox
        groupbox = funciones.obtener_groupbox("gb_empleado", Me)
        Dim cod_empl As Integer
        For Each control As Control In funciones.ObtenerControles(Of TextBox)(groupbox)
            If control.Name = "tb_empleado" Then
                cod_empl = funciones.codigo_empleado(control.Text)
                If cod_empl <> -1 Then
                    tb_jefe_equipo.Text = control.Text
                End If
            End If
        Next
        ' Puts the report button back into its new-report state before the list of reports is
        ' loaded.
        bt_id_parte.Text = "Nuevo Parte"
        bt_id_parte.BackColor = Color.PaleGreen
        cargar_partes(cod_empl)

    End Sub
    Private Sub Ck_grabar_CheckedChanged(sender As Object, e As EventArgs)
        contar_empleados()
    End Sub

    ''' <summary>
    ''' Finds the GroupBox whose Name matches the clicked button's grandparent, detaches it, queues
    ''' its disposal and recounts.
    ''' </summary>
    Private Sub bt_eliminar_empleado_Click(sender As Object, e As EventArgs)
        Dim boton As New Button
        boton = sender
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each control As GroupBox In funciones.ObtenerControles(Of GroupBox)(tlp_nombre_empleados)
            Dim groupbox As New GroupBox
            groupbox = control
            If boton.Parent.Parent.Name = groupbox.Name Then
                tlp_nombre_empleados.GetRow(groupbox)
                tlp_nombre_empleados.Controls.Remove(groupbox)
                Me.BeginInvoke(New Action(Of GroupBox)(AddressOf liberar_groupbox), groupbox)
                contar_empleados()
                ' Empty rows are collapsed to height 0 and filled rows are kept at 50, so gaps
                ' left by removals are hidden. anadir_empleado_parte reuses those gaps.
                For fila As Integer = 0 To tlp_nombre_empleados.RowCount - 1
                    Dim c_control As New Control
                    If IsNothing(tlp_nombre_empleados.GetControlFromPosition(0, fila)) Then
                        tlp_nombre_empleados.RowStyles(fila).Height = 0
                    Else
                        tlp_nombre_empleados.RowStyles(fila).Height = 50
                    End If
                Next
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The fonts are gathered before Dispose: the GroupBox's own font and those of the controls
    ''' inside its panel. The GroupBox is then disposed first and the collected fonts afterwards.
    ''' </summary>
    Private Sub liberar_groupbox(groupbox As GroupBox)
        Dim fuentes As New List(Of Font)
        fuentes.Add(groupbox.Font)
        For Each control As Control In groupbox.Controls
            For Each hijo As Control In control.Controls
                fuentes.Add(hijo.Font)
            Next
        Next
        groupbox.Dispose()
        For Each fuente As Font In fuentes
            fuente.Dispose()
        Next
    End Sub

    ''' <summary>
    ''' The GroupBox Name, which is the employee code, selects whose report is shown.
    ''' </summary>
    Private Sub bt_ver_empleado_Click(sender As Object, e As EventArgs)
        Dim boton As New Button
        boton = sender

        datos_ver_parte_empleado_dgv(boton.Parent.Parent.Name)
    End Sub
    Private Sub bt_ver_mes_completo_empleado_Click(sender As Object, e As EventArgs)
        Dim boton As New Button
        boton = sender

        datos_ver_mes_completo_empleado_dgv(boton.Parent.Parent.Name)
    End Sub
    ''' <summary>
    ''' Reads every textbox in gb_parte_trabajo. Each pass overwrites id_parte, so the last
    ''' textbox's value is the one used.
    ''' </summary>
    Private Sub bt_empleado_parte_seleccionado_Click(sender As Object, e As EventArgs) Handles bt_empleado_parte_seleccionado.Click
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_parte As String
        For Each control_parte As TextBox In funciones.ObtenerControles(Of TextBox)(gb_parte_trabajo)
            Dim tb_id_parte As New TextBox
            tb_id_parte = control_parte
            id_parte = funciones.id_dato(tb_id_parte.Text)
        Next
        Dim dt_empleados_partes_datos As New DataTable
        Dim id_parte_num As Long
        ' If the id does not parse as a Long, no query runs, the DataTable stays empty and no
        ' employees are re-added. The id is formatted with the invariant culture for the SQL text.
        If Long.TryParse(id_parte, id_parte_num) Then
            dt_empleados_partes_datos = funciones.Consulta_datatable("SELECT DISTINCT d.cod_empleado, CONCAT_WS(',', e.apellidos, e.nombre) as nombre FROM DodoM_partes_horas_datos as d INNER JOIN empleados as e on e.cod_empleado=d.cod_empleado WHERE d.f_eliminar IS NULL AND d.id_parte = " & id_parte_num.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End If
        ' Clicks bt_eliminar_empleado in code before the report's employees are re-added.
        bt_eliminar_empleado.PerformClick()
        For Each fila In dt_empleados_partes_datos.Rows
            Dim cod_empl As Integer = fila("cod_empleado")
            ' The title is built as "(code) surname,name". Example: code 12 gives "(12)
            ' Apellidos,Nombre".
            Dim txt As String = "(" & cod_empl & ") " & fila("nombre")
            If cod_empl <> -1 Then
                anadir_empleado_parte(cod_empl, txt)
            End If
        Next
        contar_empleados()
        Actualizar_horas_empleados()
    End Sub

    Private Sub bt_datos_empleados_Click(sender As Object, e As EventArgs)
        ' Returns early when the user lacks the access permission for the employee data form.
        If Not PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_datosempleados", Me) Then
            Exit Sub
        End If
        Dim boton As New Button
        boton = sender
        ' Opens DatosEmpleados without a border, passes the session fields and the employee code
        ' taken from the GroupBox Name, and gives it a reference back to this form.
        Dim d_e As New DatosEmpleados
        d_e = New DatosEmpleados
        d_e.FormBorderStyle = FormBorderStyle.None
        d_e._auth_id = _auth_id
        d_e._permisos = _permisos
        d_e._permisos_cptcn = _permisos_cptcn
        d_e._asunto = _asunto
        d_e.cod_empleado = boton.Parent.Parent.Name
        d_e._id_cliente = _id_cliente
        d_e.formllamador = Me
        d_e.Show()

    End Sub

End Class
