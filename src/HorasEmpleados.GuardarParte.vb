' Builds the hour-entry part of the HorasEmpleados form: button grids for absence types and
' subasuntos, plus the handlers that save, duplicate and switch work reports. Buttons act as
' toggles marked active by a Tag of 1. Those Tags, the caption of bt_id_parte and the text boxes
' in gb_parte_trabajo are the shared state the other methods read. Saving gets a report id either
' from a new DodoM_partes_horas row with its state row, or from the report box, then inserts one
' DodoM_partes_horas_datos row per hours hashtable. The hbt_ functions turn control values into
' hashtables whose keys are matched against a table's field list before each insert.
Imports MySqlConnector

Partial Public Class HorasEmpleados
    Inherits Form

    Public Sub cargar_ausencias()
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Only non-productive hour types (is_productiva = '0') are listed, so every button in this
        ' grid is an absence or incidence.
        Dim lst = fc.consulta_lista_string("SELECT id_tipo_hora as id, descripcion as cod FROM tipos_horas WHERE is_productiva = '0'")
        Dim registros = lst.Count
        Dim tbl = New TableLayoutPanel()
        tbl.AutoScroll = True
        tbl.Name = "tlp_ausencias"
        tbl.ColumnCount = 1
        ' The row count is the record count divided by the columns, rounded up; with one column, 5
        ' types give 5 \ 1 = 5 rows and 5 Mod 1 = 0, so no extra row.
        tbl.RowCount = IIf(registros Mod tbl.ColumnCount <> 0, CInt(registros \ tbl.ColumnCount + 1), CInt(registros \ tbl.ColumnCount))
        For c As Integer = 0 To tbl.ColumnCount - 1
            ' Percent styles are shared out in proportion, so equal values give each column an
            ' equal share of the width whatever the number itself is.
            tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tbl.ColumnCount))
        Next
        For r As Integer = 0 To tbl.RowCount - 1
            tbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Next
        tbl.Dock = DockStyle.Fill
        Dim row, column As Integer
        ' A row and column cursor places each button, and it moves to the next row after column 3.
        For Each tipo_hora As String In lst
            Dim bt As New Button
            bt = fc.crear_cuadro_herramienta(5, tipo_hora, tipo_hora, 0, 1)
            bt.Dock = DockStyle.Fill
            'La funcion que permite elegir entre subasuntos e incidencias
            AddHandler bt.MouseDown, AddressOf fc.mover_boton
            'Al clicar, comprueba posibles Ausencias
            AddHandler bt.MouseDown, AddressOf cambiar_a_subasuntos_ausencias
            Dim tp As New ToolTip()
            tp.SetToolTip(bt, tipo_hora)
            tbl.Controls.Add(bt, column, row)
            If column > 2 Then
                column = 0
                row = row + 1
            Else
                column = column + 1
            End If
        Next
        ' The old grid is removed so that only one absence table sits in gb_incidencias.
        gb_incidencias.Controls.Clear()
        gb_incidencias.Controls.Add(tbl)
    End Sub
    Public Sub cargar_subasuntos_incidencias()
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim lst = fc.consulta_lista_string("SELECT s.id_subasunto as id, s.nombre_subasunto as cod FROM  subasuntos as s LEFT JOIN asuntos as a on a.id_asunto=s.id_asunto WHERE a.estado_asunto_libro = 'Picaje de Horas' AND a.id_delegacion_libro_asuntos = 7 ORDER BY s.id_subasunto")
        Dim registros = lst.Count
        Dim tbl = New TableLayoutPanel()
        tbl.AutoScroll = True
        tbl.Name = "tlp_subasuntos"
        tbl.ColumnCount = 1
        ' Unlike the absence grid, the extra row depends on the count being odd: with one column,
        ' 5 subasuntos give 5 \ 1 + 1 = 6 rows and 4 give 4.
        tbl.RowCount = IIf(registros Mod 2 <> 0, CInt(registros \ tbl.ColumnCount + 1), CInt(registros \ tbl.ColumnCount))
        For c As Integer = 0 To tbl.ColumnCount - 1
            tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tbl.ColumnCount))
        Next
        For r As Integer = 0 To tbl.RowCount - 1
            tbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Next
        tbl.Dock = DockStyle.Fill
        Dim row, column As Integer
        For Each subasunto As String In lst
            Dim bt As New Button
            bt = fc.crear_cuadro_herramienta(5, subasunto, subasunto, 0, 1)
            bt.Dock = DockStyle.Fill
            AddHandler bt.MouseClick, AddressOf fc.clic_boton
            Dim tp As New ToolTip()
            tp.SetToolTip(bt, subasunto)
            ' Each tooltip is tied to its button and disposed together with it when the button is
            ' disposed.
            AddHandler bt.Disposed, Sub(s As Object, ev As EventArgs) tp.Dispose()
            tbl.Controls.Add(bt, column, row)
            If column > 2 Then
                column = 0
                row = row + 1
            Else
                column = column + 1
            End If
        Next
        Funciones.LimpiarYLiberarControles(gb_subasuntos)
        'Pongo como default el primer subasunto, pero en caso de no tener funcionará
        For Each ctrl As Button In fc.ObtenerControles(Of Button)(tbl)
            If tbl.GetPositionFromControl(ctrl).Row = 0 Then
                ctrl.BackColor = Color.PaleGreen
                ctrl.Tag = 1
                Exit For
            End If
        Next
        gb_subasuntos.Controls.Add(tbl)
    End Sub
    ''' <summary>
    ''' Shows the incidence subasuntos when any absence button is active, otherwise the normal
    ''' subasunto list from cargar_subasuntos.
    ''' </summary>
    Public Sub cambiar_a_subasuntos_ausencias()
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)
        'Botón Activo ausencias
        Dim incidencias As Boolean = False
        For Each bt As Button In fc.ObtenerControles(Of Button)(gb_incidencias)
            If bt.Tag = 1 Then
                incidencias = True
            End If
        Next
        If incidencias Then
            cargar_subasuntos_incidencias()
        Else
            cargar_subasuntos()
        End If
    End Sub

    Private Sub bt_guardar_Click(sender As Object, e As EventArgs) Handles bt_guardar.Click
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)
        'Compruebo si existe el parte
        Dim parte_nuevo As Boolean = False
        ' The caption of bt_id_parte is the switch: only the exact text "Parte en curso" sets
        ' parte_nuevo to True.
        If bt_id_parte.Text = "Parte en curso" Then parte_nuevo = True
        Dim id_parte As Integer
        If parte_nuevo = False Then
            'Si el parte no existe
            Dim hbt = New Hashtable
            hbt = Me.hbt_parte_nuevo
            Dim dt = New DataTable
            ' Field list 3 is matched with the report hashtable so that only the matching columns
            ' reach DodoM_partes_horas; insert_tabla returns the new id.
            dt = fc.recuperar_campos_de_tabla(3)
            dt = fc.casar_tabla_hashtable(dt, hbt)
            id_parte = fc.insert_tabla(dt, "DodoM_partes_horas")
            Dim id_empleado As Integer = fc.codigo_empleado(Me.tb_jefe_equipo.Text)
            ' The report list for the team leader's employee code is reloaded once the new report
            ' exists.
            cargar_partes(id_empleado)
            Dim hbt_estado = New Hashtable
            ' Every new report starts with a state row of type 1; the "-1" arguments become -1 for
            ' the approver and "-1" for the state date.
            hbt_estado = Me.hbt_estado_parte_nuevo(id_parte, "-1", "-1")
            dt = Nothing
            dt = fc.recuperar_campos_de_tabla(4)
            dt = fc.casar_tabla_hashtable(dt, hbt_estado)
            fc.insert_tabla(dt, "DodoM_estados_parte")
            ' After this the caption reads "Parte en curso", so the next save takes the other
            ' branch and reuses this id.
            bt_id_parte.Text = "Parte en curso"
            bt_id_parte.BackColor = Color.OrangeRed
            'Asignamos a todos los empleados activos el id_parte para poder insertarlo
            For Each ctrl As TextBox In fc.ObtenerControles(Of TextBox)(Me.gb_parte_trabajo)
                Dim txt As New TextBox
                txt = ctrl
                'Llamo a todos los elmentos tipo textbox
                txt.Text = id_parte
            Next
        Else
            'Si el parte existe
            For Each ctrl As TextBox In fc.ObtenerControles(Of TextBox)(Me.gb_parte_trabajo)
                'Llamo a todos los elmentos tipo textbox
                Dim txt As New TextBox
                ' When several text boxes exist, id_parte ends up holding the id from the last
                ' one.
                txt = ctrl
                'Llamo a todos los elmentos tipo textbox
                id_parte = fc.id_dato(txt.Text)
            Next
        End If

        'Guardo las horas trabajadas por los empleados
        Dim lst_empleados_parte_horas As New List(Of Hashtable)
        ' Hashtable.Add throws ArgumentException if a row already has an "id_parte" key, so these
        ' rows must arrive without one.
        lst_empleados_parte_horas = Me.hbt_empleados_parte_horas_unico(id_parte)
        If lst_empleados_parte_horas.Count > 0 Then
            For Each fila In lst_empleados_parte_horas
                fila.Add("id_parte", id_parte)
                Dim dt = New DataTable
                dt = fc.recuperar_campos_de_tabla(2)
                dt = fc.casar_tabla_hashtable(dt, fila)
                fc.insert_tabla(dt, "DodoM_partes_horas_datos")
            Next
            ' The grid is refreshed and the count shown only when rows were inserted;
            ' Actualizar_horas_empleados runs in both cases.
            datos_parte_dgv(id_parte)
            MsgBox("Se han insertado " & lst_empleados_parte_horas.Count & " registros")
        End If
        Actualizar_horas_empleados()
    End Sub

    Private Sub bt_duplicar_parte_Click(sender As Object, e As EventArgs) Handles bt_duplicar_parte.Click
        Dim fc As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_parte As String
        Dim txt_obs As New TextBox
        For Each ctrl As TextBox In fc.ObtenerControles(Of TextBox)(Me.gb_parte_trabajo)
            txt_obs = ctrl
            ' id_parte takes the id of the last report box, which is the report being copied.
            id_parte = fc.id_dato(txt_obs.Text)
        Next
        ' The text is "(id) Parte dia yyyy-MM-dd", as cargar_partes lists it; its fourth word is the source report's date.
        ' Duplicating onto that same date is refused.
        If dtp_fecha.Value.ToString("yyyy-MM-dd") = txt_obs.Text.Split(" ")(3) Then
            MsgBox("No puede duplicar el mismo parte en el mismo día. Proceso cancelado")
            Exit Sub
        End If
        '1º INSERTAMOS EL REGISTRO EN LA TABLA DE PARTES
        Dim hbt = New Hashtable
        hbt = Me.hbt_parte_nuevo
        Dim dt = New DataTable
        dt = fc.recuperar_campos_de_tabla(3)
        dt = fc.casar_tabla_hashtable(dt, hbt)
        ' The copy is a new report built from the current form fields, so its date is dtp_fecha
        ' and not the source report's date.
        Dim id_parte_insert As String = fc.insert_tabla(dt, "DodoM_partes_horas")
        Dim id_empleado As Integer = fc.codigo_empleado(Me.tb_jefe_equipo.Text)
        cargar_partes(id_empleado)
        '2º ESTADO DEL PARTE
        Dim hbt_estado = New Hashtable
        hbt_estado = Me.hbt_estado_parte_nuevo(id_parte_insert, "-1", "-1")
        dt = Nothing
        dt = fc.recuperar_campos_de_tabla(4)
        dt = fc.casar_tabla_hashtable(dt, hbt_estado)
        fc.insert_tabla(dt, "DodoM_estados_parte")
        bt_id_parte.Text = "Parte en curso"
        bt_id_parte.BackColor = Color.OrangeRed
        ' The report box names the copy, so later saves add their hours to it.
        For Each ctrl As TextBox In fc.ObtenerControles(Of TextBox)(Me.gb_parte_trabajo)
            ctrl.Text = todos_datos.Find(Function(s) fc.id_dato(s) = id_parte_insert)
        Next
        'Recuperamos todos los registros de la tabla empleados ots
        Dim c = New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dtb_horas = New DataTable
        ' Reads the hour rows of the source report, not of the copy.
        dtb_horas = fc.Consulta_datatable(c.datos_parte(id_parte))
        For Each row In dtb_horas.Rows
            Dim dt_duplicar = New DataTable
            dt_duplicar.Columns.Add("id_parte")
            dt_duplicar.Columns.Add("e_crear")
            dt_duplicar.Columns.Add("f_crear")
            ' A one-row table with the new report id, the current user and the current time goes
            ' with each source row's id_parte_datos to duplicar_registro_tabla.
            dt_duplicar.Rows.Add(id_parte_insert, _auth_id, Now)
            fc.duplicar_registro_tabla(dt_duplicar, "DodoM_partes_horas_datos", "id_parte_datos", row("id_parte_datos"))
        Next
        MsgBox("Parte Duplicado")
    End Sub
    ''' <summary>
    ''' Toggles the caption between "Nuevo Parte" and "Parte en curso"; bt_guardar_Click reads that
    ''' caption to choose between inserting a report and reusing the one in the report box.
    ''' </summary>
    Private Sub bt_añadir_empelado_a_parte_Click(sender As Object, e As EventArgs) Handles bt_añadir_empleado_a_parte_existente.Click
        If Me.bt_id_parte.Text = "Parte en curso" Then
            'Añadimos un nuevo parte
            Me.bt_id_parte.Text = "Nuevo Parte"
            Me.bt_id_parte.BackColor = Color.PaleGreen
        Else
            Me.bt_id_parte.Text = "Parte en curso"
            Me.bt_id_parte.BackColor = Color.OrangeRed
        End If
    End Sub

    Public Function hbt_parte_nuevo() As Hashtable
        Dim fc = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim hbt = New Hashtable
        ' The DateTimePicker value becomes a String through implicit conversion, so its format
        ' follows the current culture.
        Dim f_parte As String = Me.dtp_fecha.Value
        Dim observaciones = Me.tb_observaciones.Text
        ' The responsible person is stored as the employee code looked up from the team leader's
        ' text.
        Dim responsable = fc.codigo_empleado(Me.tb_jefe_equipo.Text)
        hbt.Add("fecha", f_parte)
        hbt.Add("observaciones", observaciones)
        hbt.Add("responsable", responsable)
        Return hbt
    End Function
    Public Function hbt_horas_guardar() As Hashtable
        Dim fc = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim hbt = New Hashtable
        ' Th holds the normal hours and Th_cl the hours for the client, both read from numeric
        ' up-downs.
        Dim th = Me.nud_n.Value
        Dim the = Me.nud_e.Value
        hbt.Add("Th", th)
        hbt.Add("Th_cl", the)
        Return hbt
    End Function
    Public Function hbt_estado_parte_nuevo(id_parte As Integer, id_aprobador As Integer, f_estado As String) As Hashtable
        Dim fc = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim hbt = New Hashtable
        ' The state type is always 1, whatever the caller passes.
        Dim id_tipo_estado = 1
        hbt.Add("id_parte", id_parte)
        hbt.Add("id_tipo_estado", id_tipo_estado)
        hbt.Add("id_aprobador", id_aprobador)
        hbt.Add("f_estado", f_estado)
        Return hbt
    End Function


    Public Function hbt_empleados_parte() As List(Of Hashtable)
        Dim fc = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim lst = New List(Of Hashtable)
        ' Only employee group boxes with Tag 1 count; each box's Name must be numeric, because the
        ' Integer conversion throws InvalidCastException otherwise.
        For Each Gpb In fc.ObtenerControles(Of GroupBox)(Me.tlp_nombre_empleados)
            Dim Gp_b = New GroupBox
            Gp_b = Gpb
            If Gp_b.Tag = 1 Then
                Dim cod_empleado As Integer = Gp_b.Name
                Dim grabar_cliente As Integer = 0
                ' grabar_cliente becomes 1 when at least one check box in the employee's box is
                ' checked.
                For Each chb In fc.ObtenerControles(Of CheckBox)(Gp_b)
                    Dim chb_cte = New CheckBox
                    chb_cte = chb
                    If chb_cte.Checked = True Then
                        grabar_cliente = 1
                    End If
                Next
                Dim hbt = New Hashtable
                hbt.Add("cod_empleado", cod_empleado)
                hbt.Add("grabar_cliente", grabar_cliente)
                lst.Add(hbt)
            End If
        Next
        Return lst
    End Function
    Public Function existe_incidencia_parte() As Boolean
        Dim fc = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim incidencias As Boolean = False
        ' True when at least one absence button is active.
        For Each bt As Button In fc.ObtenerControles(Of Button)(Me.gb_incidencias)
            If bt.Tag = 1 Then
                incidencias = True
            End If
        Next
        Return incidencias
    End Function

    Public Function tipo_incidencia_parte() As Integer
        Dim fc = New Funciones(_asunto, _auth_id, _id_cliente)
        ' -1 means no active absence; with several active buttons, the last one found sets the id.
        Dim id_tipo_hora As Integer = -1
        For Each bt As Button In fc.ObtenerControles(Of Button)(Me.gb_incidencias)
            Dim boton_activo = New Button
            boton_activo = bt
            If boton_activo.Tag = 1 Then
                id_tipo_hora = fc.id_dato(boton_activo.Text)
            End If
        Next
        Return id_tipo_hora
    End Function
    Public Function hbt_empleados_parte_horas_normales() As List(Of Hashtable)
        Dim fc = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim lst = New List(Of Hashtable)
        Dim hbt = New Hashtable
        Dim hbt_impr = New Hashtable
        Dim id_ot As Integer
        Dim id_tipo_hora As Integer
        Dim id_subasunto As Integer
        Dim festiva As Integer 'Las leo de los botones activos
        Dim retencion As Integer
        Dim nocturna As Integer
        Dim hr As Decimal
        Dim hcl As Decimal
        ' The toggle buttons hold 0 or 1 in their Tag, and these flags are copied into every hours
        ' row.
        Dim id_cliente As Integer = bt_cliente.Tag
        Dim impr As Integer = bt_impr.Tag
        Dim taller As Integer = bt_taller.Tag
        Dim administracion As Integer = bt_administracion.Tag
        nocturna = bt_nocturna.Tag
        festiva = bt_festiva.Tag
        retencion = bt_reten.Tag
        Dim plus As Integer = bt_plus.Tag
        Dim tipo_hora_cliente = CInt(cb_tipo_hora_cliente.SelectedValue)
        Dim txt_ot = New TextBox
        For Each txt As TextBox In fc.ObtenerControles(Of TextBox)(gb_orden_trabajo)
            txt_ot = txt
        Next
        ' The last text box in gb_orden_trabajo holds the work order; an empty text, or no text
        ' box, gives -1.
        If txt_ot.Text = "" Then
            id_ot = -1
        Else
            id_ot = fc.id_dato(txt_ot.Text)
        End If
        For Each bt As Button In fc.ObtenerControles(Of Button)(gb_subasuntos)
            Dim bt_ As New Button
            bt_ = bt
            If bt_.Tag = 1 Then
                id_subasunto = fc.id_dato(bt_.Text)
                Exit For
            End If
        Next
        ' An active absence overrides the hour type and sets the client and non-productive flags
        ' to 0, so it always yields one row with hcl equal to hr.
        If existe_incidencia_parte() Then
            id_tipo_hora = tipo_incidencia_parte()
            id_cliente = 0
            impr = 0
        ElseIf nocturna = 0 And festiva = 0 Then
            id_tipo_hora = 1
        ElseIf nocturna = 1 And festiva = 0 Then
            id_tipo_hora = 6
        ElseIf nocturna = 0 And festiva = 1 Then
            id_tipo_hora = 3
        ElseIf nocturna = 1 And festiva = 1 Then
            id_tipo_hora = 3 'sin servicio en el festivo
        End If
        hr = Me.nud_n.Value
        hcl = hr
        ' When non-productive work is flagged, two rows are built. For example, 8 hours with 2
        ' non-productive and a client value of 6 give a productive row of hr 6 and hcl 4 and a
        ' non-productive row of 2 and 2.
        If impr = 1 Then
            Dim id_cod_improductivo As Integer = Me.cb_improductivos.SelectedValue
            Dim horas_impr As Decimal = Me.nud_n_improductivos.Value
            hcl = hr
            If id_cliente = 1 Then hcl = nud_n_hcl.Value
            'Resto al total las horas empleadas en trabajos improductivos
            hbt.Add("id_ot", id_ot)
            hbt.Add("id_subasunto", id_subasunto)
            hbt.Add("id_tipo_hora", id_tipo_hora)
            hbt.Add("id_tipo_hora_cliente", tipo_hora_cliente)
            hbt.Add("id_cod_improductivo", -1)
            ' The subtraction goes through CStr and Decimal.Parse, which both use the current
            ' culture, so the value keeps its decimal separator.
            hbt.Add("hr", Decimal.Parse(CStr(hr - horas_impr)))
            hbt.Add("hcl", Decimal.Parse(CStr(hcl - horas_impr)))
            hbt.Add("taller", taller)
            hbt.Add("administracion", administracion)
            hbt.Add("nocturna", nocturna)
            hbt.Add("festiva", festiva)
            hbt.Add("plus", plus)
            hbt_impr.Add("id_ot", id_ot)
            hbt_impr.Add("id_subasunto", id_subasunto)
            hbt_impr.Add("id_tipo_hora", id_tipo_hora)
            hbt_impr.Add("id_tipo_hora_cliente", tipo_hora_cliente)
            ' Only the non-productive row carries the chosen code; the productive row keeps -1.
            hbt_impr.Add("id_cod_improductivo", id_cod_improductivo)
            hbt_impr.Add("hr", horas_impr)
            hbt_impr.Add("hcl", horas_impr)
            hbt_impr.Add("taller", taller)
            hbt_impr.Add("administracion", administracion)
            hbt_impr.Add("nocturna", nocturna)
            hbt_impr.Add("festiva", festiva)
            hbt_impr.Add("plus", plus)
            lst.Add(hbt)
            lst.Add(hbt_impr)
        Else
            hcl = hr
            ' Without the client flag, hcl equals hr.
            If id_cliente = 1 Then hcl = nud_n_hcl.Value
            hbt.Add("id_ot", id_ot)
            hbt.Add("id_subasunto", id_subasunto)
            hbt.Add("id_tipo_hora", id_tipo_hora)
            hbt.Add("id_tipo_hora_cliente", tipo_hora_cliente)
            hbt.Add("id_cod_improductivo", -1)
            hbt.Add("hr", hr)
            hbt.Add("hcl", hcl)
            hbt.Add("taller", taller)
            hbt.Add("administracion", administracion)
            hbt.Add("nocturna", nocturna)
            hbt.Add("festiva", festiva)
            hbt.Add("plus", plus)
            lst.Add(hbt)
        End If
        Return lst
    End Function
End Class
