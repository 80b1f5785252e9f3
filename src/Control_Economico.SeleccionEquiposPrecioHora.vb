' Handles events on the economic-control form. It locks each equipment filter once it is chosen,
' and when both the unit and equipment-type filters are set it gives the equipment button the SQL
' that lists matching equipment. It also resets those filters, toggles the index-comparison
' checkboxes, highlights the price line being edited, recomputes the per-OT hour labels, shows
' executed-by-day data and exports the control to Excel. Each handler builds a helper from the
' form's _asunto, _auth_id and _id_cliente and finds controls by their Name through
' fn.ObtenerControles. GroupBox Tag values 0 and 1 are the state shared between
' activar_button_equipo and activar_button_groupbox.
Imports Microsoft.Identity.Client.Cache
Imports Renci.SshNet.Messages

Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Buttons that already have the mouse-wheel handler attached. HashSet.Add returns False for a
    ''' button already present, so the handler is subscribed at most once per button, however often
    ''' both filters are completed again.
    ''' </summary>
    Private bt_equipos_con_rueda As New System.Collections.Generic.HashSet(Of Button)

    ''' <summary>
    ''' Click handler for a filter button inside one of the selection groups. It locks the clicked
    ''' group, then looks up the unit, equipment-type and equipment groups and their buttons by
    ''' name. When both filters are locked it stores in bt_equipos.Tag the query for that unit and
    ''' type; otherwise it disables bt_equipos and clears its Tag.
    ''' </summary>
    Private Sub activar_button_equipo(ByVal sender As Object, ByVal e As EventArgs)

        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cs As New Consultas(_asunto, _auth_id, _id_cliente)
        'Botón pulsado
        Dim bt_pulsado As New Button
        ' sender must be a Button, and its Parent a GroupBox, or the CType calls throw
        ' InvalidCastException.
        bt_pulsado = CType(sender, Button)

        '/*/*Obtenemos el padre del botón, lo convertimos en GroupBox y lo almacenamos en la variable groupbox*/*/
        Dim gb_pulsado As New GroupBox
        gb_pulsado = CType(bt_pulsado.Parent, GroupBox)

        '/*/*Obtenemos el apartado de unidad en el control econ, lo convertimos en GroupBox y lo almacenamos en la variable gb_unidades*/*/
        Dim gb_unidades As New GroupBox

        ' Each lookup keeps the first control with that exact Name and stops; if none matches, the
        ' variable keeps the new control created on the line above, which is not on the form.
        For Each control_gb_unidades As Control In fn.ObtenerControles(Of GroupBox)(gb_seleccionar_equipos)
            If control_gb_unidades.Name = "gb_unidades" Then
                gb_unidades = CType(control_gb_unidades, GroupBox)
                Exit For
            End If
        Next
        '/*/*Obtenemos el botón de unidades, lo convertimos en Button y lo almacenamos en la variable bt_unidad*/*/
        Dim bt_unidad As New Button
        For Each control_bt_unidades As Control In fn.ObtenerControles(Of Button)(gb_unidades)
            If control_bt_unidades.Name = "bt_unidades" Then
                bt_unidad = CType(control_bt_unidades, Button)
                Exit For
            End If
        Next


        '/*/*Obtenemos el apartado de tipo de equipo en el control econ, lo convertimos en GroupBox y lo almacenamos en la variable gb_tipo_equipo*/*/
        Dim gb_tipo_equipo As New GroupBox
        For Each control_gb_tipo_equipo As Control In fn.ObtenerControles(Of GroupBox)(gb_seleccionar_equipos)
            If control_gb_tipo_equipo.Name = "gb_tipo_equipo" Then
                gb_tipo_equipo = CType(control_gb_tipo_equipo, GroupBox)
                Exit For
            End If
        Next
        '/*/*Obtenemos el botón de tipo de equipo, lo convertimos en Button y lo almacenamos en la variable bt_tipo_equipo*/*/
        Dim bt_tipo_equipo As New Button
        For Each control_bt_tipo_equipo As Control In fn.ObtenerControles(Of Button)(gb_tipo_equipo)
            If control_bt_tipo_equipo.Name = "bt_tipo_equipo" Then
                bt_tipo_equipo = CType(control_bt_tipo_equipo, Button)
                Exit For
            End If
        Next

        '/*/*Obtenemos el apartado de equipos en el control econ, lo convertimos en GroupBox y lo almacenamos en la variable gb_equipos*/*/
        Dim gb_equipos As New GroupBox
        For Each control_gb_equipos As Control In fn.ObtenerControles(Of GroupBox)(gb_seleccionar_equipos)
            If control_gb_equipos.Name = "gb_equipos" Then
                gb_equipos = CType(control_gb_equipos, GroupBox)
                Exit For
            End If
        Next
        '/*/*Obtenemos el botón de equipos, lo convertimos en Button y lo almacenamos en la variable bt_equipos*/*/
        Dim bt_equipos As New Button
        For Each Ctrl As Control In fn.ObtenerControles(Of Button)(gb_equipos)
            If Ctrl.Name = "bt_equipos" Then
                bt_equipos = CType(Ctrl, Button)
                Exit For
            End If
        Next

        ' Tag 0 means the group is still open. The first click disables it and sets Tag 1, which
        ' the test below reads as "this filter is chosen"; a group already at 1 is left as it is,
        ' and only activar_button_groupbox puts groups back to 0.
        If gb_pulsado.Tag = 0 Then
            gb_pulsado.Enabled = False
            gb_pulsado.Tag = 1
        End If
        '/*/*Si bt_unidades y bt_tipo_equipo están habilitado, habilitamos el botón de equipos*/*/
        If gb_unidades.Tag = 1 And gb_tipo_equipo.Tag = 1 Then
            ' Reached only when both the unit group and the type group have Tag 1, that is, both
            ' were clicked since the last reset; VB's And evaluates both sides.
            bt_equipos.Enabled = True
            ' The Tag carries the SQL for the equipment list. It joins unit-equipment rows to
            ' equipment, drops deleted rows on both sides, filters by the ids fn.id_dato takes
            ' from the unit and type button texts, orders by equipment id and returns the columns
            ' id and cod.
            bt_equipos.Tag = "SELECT e.id_unidad_equipo as id, re.cod_equipo as cod FROM DodoM_norravex_unidad_equipo as e " & vbCrLf &
                         "LEFT JOIN DodoM_norravex_equipos as re on re.id_equipo= e.id_equipo AND re.f_eliminar IS NULL " & vbCrLf &
                         "WHERE e.f_eliminar IS NULL AND e.id_contrato_unidad = " & fn.id_dato(bt_unidad.Text) & " AND re.id_tipo_equipo = " & fn.id_dato(bt_tipo_equipo.Text) & " " &
                         "ORDER BY e.id_equipo;"
            ' AddressOf fn.boton_opciones_MouseWheel binds the delegate to this click's fn
            ' instance, so the handler kept is the one from the first successful Add.
            If bt_equipos_con_rueda.Add(bt_equipos) Then
                AddHandler bt_equipos.MouseWheel, AddressOf fn.boton_opciones_MouseWheel
            End If
        Else
            '/*/*Sino, deshabilitamos el botón de equipos y su tag*/*/
            bt_equipos.Enabled = False
            ' Clearing the Tag removes any query left from an earlier complete selection, so the
            ' disabled button carries no old filter.
            bt_equipos.Tag = ""
        End If

    End Sub
    ''' <summary>
    ''' Reset handler. It re-enables every group in gb_seleccionar_equipos and sets its Tag to 0,
    ''' which reopens all filters for activar_button_equipo, then clears the equipment button's
    ''' query Tag, background image and text; bt_equipos.Enabled is not changed here.
    ''' </summary>
    Private Sub activar_button_groupbox(ByVal sender As Object, ByVal e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        '/*/*Obtenemos cada gb_seleccionar_equipos y los habilitamos*/*/
        Dim gb_pulsado As New GroupBox
        For Each control As GroupBox In fn.ObtenerControles(Of GroupBox)(gb_seleccionar_equipos)
            Dim gb As New GroupBox
            gb = CType(control, GroupBox)
            gb.Enabled = True
            gb.Tag = 0
            ' Only the group named gb_equipos is kept, so that its button can be cleared after the
            ' loop.
            If gb.Name = "gb_equipos" Then
                gb_pulsado = gb
            End If
        Next
        Dim bt_equipos As New Button
        '/*/*Obtenemos el botón de equipos, lo convertimos en Button y lo almacenamos en la variable bt_equipos*/*/
        For Each Ctrl As Control In fn.ObtenerControles(Of Button)(gb_pulsado)
            If Ctrl.Name = "bt_equipos" Then
                bt_equipos = CType(Ctrl, Button)
                ' With the query and the shown selection removed, the next choice of unit and type
                ' starts from an empty equipment pick.
                bt_equipos.Tag = ""
                bt_equipos.BackgroundImage = Nothing
                bt_equipos.ResetText()
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Change handler for a RadioButton. While it is checked, every ck_comparar_indices checkbox
    ''' under gb_ots is cleared and disabled. When it is unchecked they are only re-enabled, so they
    ''' stay unticked until the user ticks them again.
    ''' </summary>
    Private Sub bloquear_comparar_indices(ByVal sender As Object, ByVal e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        '/*/*Obtenemos el radio button pulsado*/*/
        Dim rb_pulsado As New RadioButton
        rb_pulsado = CType(sender, RadioButton)
        '/*/*Comprobamos si está marcado o no. Si está marcado, recorremos todos los checkbox 'ck_comparar_indices' del apartado de ots y los desmarcamos y deshabilitamos.*/*/
        If rb_pulsado.Checked Then
            For Each control As Control In fn.ObtenerControles(Of CheckBox)(gb_ots)
                Dim ck As New CheckBox
                If control.Name = "ck_comparar_indices" Then
                    ck = CType(control, CheckBox)
                    ck.Checked = False
                    ck.Enabled = False
                End If
            Next
            '/*/*Si NO está marcado, habilitamos todos los check box 'ck_comparar_indices' del apartado de ots*/*/
        Else
            For Each control As Control In fn.ObtenerControles(Of CheckBox)(gb_ots)
                Dim ck As New CheckBox
                If control.Name = "ck_comparar_indices" Then
                    ck = CType(control, CheckBox)
                    ck.Enabled = True
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Highlights the price line whose quantity box raised this event. It takes the box's row in
    ''' its own TableLayoutPanel and colours column 0 of that same row in tlp_lineas_preciario, so
    ''' both tables must share row numbers.
    ''' </summary>
    Private Sub seleccionar_textbox_cantidad(ByVal sender As Object, ByVal e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tb_pulsado As New TextBox
        tb_pulsado = CType(sender, TextBox)
        Dim tlp_lineas_preciario_pulsado As New TableLayoutPanel
        tlp_lineas_preciario_pulsado = CType(tb_pulsado.Parent, TableLayoutPanel)
        Dim fila As Integer
        ' GetPositionFromControl gives the row the layout actually placed the box in, e.g. row 3
        ' for the fourth line.
        fila = tlp_lineas_preciario_pulsado.GetPositionFromControl(tb_pulsado).Row
        Dim gb_lineas_preciario As New GroupBox
        For Each control As Control In fn.ObtenerControles(Of GroupBox)(Me)
            If control.Name = "gb_lineas_preciario" Then
                gb_lineas_preciario = CType(control, GroupBox)
                Exit For
            End If
        Next
        Dim tlp_lineas_preciario As New TableLayoutPanel
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_lineas_preciario)
            If control.Name = "tlp_lineas_preciario" Then
                tlp_lineas_preciario = CType(control, TableLayoutPanel)
                Exit For
            End If
        Next
        Dim lb_linea As New Label
        ' The cell at column 0 of that row must hold a Label for this assignment and the colour
        ' change to work.
        lb_linea = tlp_lineas_preciario.GetControlFromPosition(0, fila)
        lb_linea.BackColor = Color.LightCoral
        tb_pulsado.BackColor = Color.LightCoral
        ' SelectAll lets typing replace the whole quantity instead of inserting into it.
        tb_pulsado.SelectAll()
    End Sub

    ''' <summary>
    ''' Reverses seleccionar_textbox_cantidad with the same row lookup. It gives the label the
    ''' default control colour and the box a white background again, so the two handlers must use
    ''' the same colours and tables to keep the highlight in step.
    ''' </summary>
    Private Sub des_seleccionar_textbox_cantidad(ByVal sender As Object, ByVal e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tb_pulsado As New TextBox
        tb_pulsado = CType(sender, TextBox)
        Dim tlp_lineas_preciario_pulsado As New TableLayoutPanel
        tlp_lineas_preciario_pulsado = CType(tb_pulsado.Parent, TableLayoutPanel)
        Dim fila As Integer
        fila = tlp_lineas_preciario_pulsado.GetPositionFromControl(tb_pulsado).Row
        Dim gb_lineas_preciario As New GroupBox
        For Each control As Control In fn.ObtenerControles(Of GroupBox)(Me)
            If control.Name = "gb_lineas_preciario" Then
                gb_lineas_preciario = CType(control, GroupBox)
                Exit For
            End If
        Next
        Dim tlp_lineas_preciario As New TableLayoutPanel
        For Each control As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb_lineas_preciario)
            If control.Name = "tlp_lineas_preciario" Then
                tlp_lineas_preciario = CType(control, TableLayoutPanel)
                Exit For
            End If
        Next
        Dim lb_linea As New Label
        lb_linea = tlp_lineas_preciario.GetControlFromPosition(0, fila)
        lb_linea.BackColor = SystemColors.Control
        tb_pulsado.BackColor = Color.White
    End Sub

    ''' <summary>
    ''' Recomputes the hour labels of each per-OT hour group when the fixed-price checkbox changes.
    ''' For each group it reads the estimated and committed hours and totals. It then writes either
    ''' the hours at the fixed price or the price per hour drawn from the group's own hours.
    ''' </summary>
    Private Sub aplicar_precio_hora_fijo(ByVal sender As Object, ByVal e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ck_pulsado As New CheckBox
        ck_pulsado = CType(sender, CheckBox)
        'Obtenemos el precio hora del textbox
        Dim tb_precio_ucl As New TextBox
        ' The price box is searched only among the checkbox's siblings. If none is found, the new
        ' empty TextBox fails IsNumeric and nothing is recalculated.
        For Each control As Control In fn.ObtenerControles(Of TextBox)(ck_pulsado.Parent)
            If control.Name = "tb_precio_hora" Then
                tb_precio_ucl = CType(control, TextBox)
                Exit For
            End If
        Next
        If IsNumeric(tb_precio_ucl.Text) Then
            ' Format rounds to two decimals and returns text, which is converted back to Decimal;
            ' e.g. 30.456 becomes "30.46" and then 30.46.
            Dim pr_hora As Decimal = Format(CDec(tb_precio_ucl.Text), "##,##0.00")

            Dim total_ot_est As Decimal = 0
            Dim total_ot_com As Decimal = 0

            Dim hora_est As Decimal = 0
            Dim hora_com As Decimal = 0

            Dim gb_horas_y_columnas_ot As New GroupBox

            Dim lb_precio_hora_est As New Label
            Dim lb_precio_hora_com As New Label
            Dim tb_total_ot_est As New TextBox
            Dim tb_total_ot_com As New TextBox
            Dim tb_horas_est As New TextBox
            Dim tb_hcl As New TextBox
            For Each control As Control In fn.ObtenerControles(Of GroupBox)(Me)
                ' Only the per-OT hour groups are recalculated. Groups whose name contains
                ' "solvirel" are left out.
                If control.Name.Contains("gb_horas_y_columnas_ot_") And Not control.Name.Contains("solvirel") Then
                    gb_horas_y_columnas_ot = CType(control, GroupBox)
                    ' The values are reset for each matching group, so one OT's figures do not
                    ' carry into the next.
                    total_ot_est = 0
                    total_ot_com = 0
                    hora_est = 0
                    hora_com = 0
                    'Obtenemos el total OT
                    For Each lb As Control In fn.ObtenerControles(Of Label)(gb_horas_y_columnas_ot)
                        If lb.Name = "lb_precio_hora_est" Then
                            lb_precio_hora_est = CType(lb, Label)
                        ElseIf lb.Name = "lb_precio_hora_com" Then
                            lb_precio_hora_com = CType(lb, Label)
                        End If
                    Next
                    For Each ctrl As Control In fn.ObtenerControles(Of TextBox)(gb_horas_y_columnas_ot)
                        If ctrl.Name = "tb_horas_est" Then
                            tb_horas_est = CType(ctrl, TextBox)
                            ' An empty box leaves its value at 0. Text that is not empty must
                            ' parse as a decimal, or CDec throws.
                            If tb_horas_est.Text <> "" Then
                                hora_est = Format(CDec(tb_horas_est.Text), "##,##0.00")
                            End If
                        ElseIf ctrl.Name = "tb_hcl" Then
                            tb_hcl = CType(ctrl, TextBox)
                            If tb_hcl.Text <> "" Then
                                hora_com = Format(CDec(tb_hcl.Text), "##,##0.00")
                            End If
                        ElseIf ctrl.Name = "tb_total_ot_est" Then
                            tb_total_ot_est = CType(ctrl, TextBox)
                            If tb_total_ot_est.Text <> "" Then
                                total_ot_est = Format(CDec(tb_total_ot_est.Text), "##,##0.00")
                            End If
                        ElseIf ctrl.Name = "tb_total_ot_com" Then
                            tb_total_ot_com = CType(ctrl, TextBox)
                            If tb_total_ot_com.Text <> "" Then
                                total_ot_com = Format(CDec(tb_total_ot_com.Text), "##,##0.00")
                            End If
                        End If
                    Next

                End If
                ' When checked, each label shows hours: the total divided by the fixed hourly
                ' price, e.g. 1500 / 30 = 50.00 hcl. A price of 0 shows only the unit.
                If ck_pulsado.Checked Then
                    If pr_hora <> 0 Then
                        lb_precio_hora_est.Text = Format(total_ot_est / pr_hora, "##,##0.00") & " hcl"
                        lb_precio_hora_com.Text = Format(total_ot_com / pr_hora, "##,##0.00") & " hcl"
                    Else
                        lb_precio_hora_est.Text = "hcl"
                        lb_precio_hora_com.Text = "hcl"
                    End If
                Else
                    ' When unchecked, each label shows the group's own price per hour, total
                    ' divided by hours; e.g. 1500 / 50 = 30.00 €/hcl. With 0 hours only the unit
                    ' is shown, which avoids a division by zero. Like the checked branch, this
                    ' runs for every GroupBox the loop visits, using the labels and values held
                    ' from the last matching group.
                    If hora_est > 0 Then
                        lb_precio_hora_est.Text = Format(total_ot_est / hora_est, "##,##0.00") & " €/hcl "
                    Else
                        lb_precio_hora_est.Text = "€/hcl"
                    End If
                    If hora_com > 0 Then
                        lb_precio_hora_com.Text = Format(total_ot_com / hora_com, "##,##0.00") & " €/hcl"
                    Else
                        lb_precio_hora_com.Text = "€/hcl"
                    End If
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Shows or hides dtp_fecha_ejecutado beside the checkbox. It enables or disables bt_ejecutado
    ''' in the hour groups that aplicar_precio_hora_fijo leaves out. When unchecked, it loads every
    ''' OT listed in gb_ots again through seleccionar_ot_funcion.
    ''' </summary>
    Private Sub Ver_datos_ejecutado_dia(ByVal sender As Object, ByVal e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ck_pulsado As New CheckBox
        ck_pulsado = CType(sender, CheckBox)
        'Obtenemos el datepicker
        Dim dtp_fecha_ejecutado As New DateTimePicker
        For Each control As Control In fn.ObtenerControles(Of DateTimePicker)(ck_pulsado.Parent)
            If control.Name = "dtp_fecha_ejecutado" Then
                dtp_fecha_ejecutado = CType(control, DateTimePicker)
                Exit For
            End If
        Next
        If ck_pulsado.Checked Then
            dtp_fecha_ejecutado.Visible = True
        Else
            dtp_fecha_ejecutado.Visible = False
        End If
        Dim gb_horas_y_columnas_ot_solvirel As New GroupBox
        Dim bt_ejecutado As New Button
        ' Set when the checkbox is unchecked and at least one GroupBox is visited; it triggers the
        ' reload after the loop.
        Dim des_habilita_datos As Boolean = False
        For Each control As Control In fn.ObtenerControles(Of GroupBox)(Me)
            If control.Name.Contains("gb_horas_y_columnas_ot_solvirel") Then
                gb_horas_y_columnas_ot_solvirel = CType(control, GroupBox)
                For Each ctrl As Control In fn.ObtenerControles(Of Button)(gb_horas_y_columnas_ot_solvirel)
                    If ctrl.Name = "bt_ejecutado" Then
                        bt_ejecutado = CType(ctrl, Button)
                    End If
                Next
            End If
            ' The enable state is applied on every GroupBox iteration, to whichever bt_ejecutado
            ' was found most recently.
            If ck_pulsado.Checked Then
                bt_ejecutado.Enabled = True
            Else
                bt_ejecutado.Enabled = False
                des_habilita_datos = True
            End If
        Next
        Dim tb_ot As New TextBox
        If des_habilita_datos = True Then
            For Each control As Control In fn.ObtenerControles(Of TextBox)(gb_ots)
                If control.Name = "tb_ot" Then
                    tb_ot = CType(control, TextBox)
                    ' Each tb_ot box under gb_ots leads to one seleccionar_ot_funcion call, with
                    ' the id fn.id_dato takes from its text.
                    seleccionar_ot_funcion(fn.id_dato(tb_ot.Text))
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Print handler; only a Yes answer goes on, while No and Cancel do nothing. It gathers the
    ''' contract code, the OT and TNP counts, the matter's price lines and the per-OT quantities. It
    ''' then passes them to Formatos_Excel.excel_control_economico to write the workbook under
    ''' _ruta.
    ''' </summary>
    Private Sub imprimir_control_economico(ByVal sender As Object, ByVal e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fe As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim bt_pulsado As New Button
        bt_pulsado = CType(sender, Button)

        If MsgBox("Desea imprimir el control económico del asunto", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
            ' Slashes become underscores because the contract code goes into the file name, e.g.
            ' "A/12" gives "A_12".
            Dim cod_contrato As String = fn.Consulta_string("SELECT REPLACE(cod_contrato,'/','_') as cod_contrato FROM DodoM_contrato_cliente WHERE f_eliminar IS NULL AND id_asunto = " & _asunto, "cod_contrato")
            Dim cod_asunto As String = fn.Consulta_string("SELECT REPLACE(asunto,'/','_') as asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")


            ' Integer.Parse throws if the count text is not a whole number; the result is stored
            ' back as text, the form passed to excel_control_economico.
            Dim cuenta_ot_total As String
            ' This counts every row of _asunto with ot_tnp 'Ot', and the next query counts 'Tnp'.
            ' As in dt_ots, deleted OTs (f_eliminar set) are excluded.
            cuenta_ot_total = Integer.Parse(fn.Consulta_string("SELECT COUNT(o.id_ot) as id_ot FROM DodoM_ots as o WHERE o.f_eliminar IS NULL AND o.ot_tnp = 'Ot' AND o.id_asunto = " & _asunto, "id_ot"))

            Dim cunta_tnp_total As String
            cunta_tnp_total = Integer.Parse(fn.Consulta_string("SELECT COUNT(o.id_ot) as id_ot FROM DodoM_ots as o WHERE o.f_eliminar IS NULL AND o.ot_tnp = 'Tnp' AND o.id_asunto = " & _asunto, "id_ot"))

            Dim dt_asunto As New DataTable
            ' One row per price line of the matter, with importe computed in SQL as cantidad times
            ' precio_unitario, e.g. 3 × 20.00 = 60.00.
            dt_asunto = fn.Consulta_datatable("SELECT p.id_preciario, p.linea, p.descripcion, p.unidad, p.cantidad, p.precio_unitario, (p.cantidad * p.precio_unitario) as importe" & vbCrLf &
                                              "FROM gstpr_prod_preciario as p" & vbCrLf &
                                              "WHERE p.id_asunto = " & _asunto)
            Dim ds_asunto As New DataSet
            ' Each DataTable goes into its own DataSet, which is the form excel_control_economico
            ' receives.
            ds_asunto.Tables.Add(dt_asunto)

            Dim dt_ots As New DataTable
            ' Pairs every OT of the matter with every price line, since the price-line join
            ' matches on the matter only. Estimated and committed quantities are 0 where no row
            ' exists. Results are grouped to one row per OT and line, and only pairs with some
            ' quantity are kept. TNP data joins only in states 2 and 3. The window count runs
            ' after HAVING, so cuenta counts the kept OT-line rows per ot_tnp value, not distinct
            ' OTs.
            dt_ots = fn.Consulta_datatable("SELECT o.id_ot, o.cod_ot, o.ot_tnp, o.indice, t.numero_tnp, es.cod_ot_tnp_t_estado, cl.descripcion, cl.tag, " & vbCrLf &
                                               "s.supervisor, s.cod_supervisor," & vbCrLf &
                                               "p.id_preciario," & vbCrLf &
                                               "IF(e.id_norravex_ce_estimado IS NULL, 0, e.c_estimado) AS Cant_e," & vbCrLf &
                                               "IF(c.id_norravex_ce_comprometido IS NULL, 0, c.c_comprometido) AS Cant_c," & vbCrLf &
                                               "COUNT(o.id_ot) over w as cuenta" & vbCrLf &
                                               "FROM DodoM_ots as o" & vbCrLf &
                                               "LEFT JOIN DodoM_ots_datos_cliente as cl on cl.id_ot=o.id_ot and cl.f_eliminar IS NULL" & vbCrLf &
                                               "LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=cl.id_supervisor" & vbCrLf &
                                               "LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar is null AND t.id_ot_tnp_t_estado IN (2,3)" & vbCrLf &
                                               "LEFT JOIN DodoM_ots_tnps_tipos_estados as es on es.id_ot_tnp_t_estado=t.id_ot_tnp_t_estado" & vbCrLf &
                                               "LEFT JOIN gstpr_prod_preciario as p ON p.id_asunto=o.id_asunto " & vbCrLf &
                                               "LEFT JOIN DodoM_norravex_ce_estimado as e ON e.id_ot=o.id_ot AND p.id_preciario=e.id_preciario AND e.f_eliminar IS NULL" & vbCrLf &
                                               "LEFT JOIN DodoM_norravex_ce_comprometido as c ON c.id_ot=o.id_ot AND p.id_preciario=c.id_preciario AND c.f_eliminar IS NULL" & vbCrLf &
                                               "WHERE o.f_eliminar IS NULL AND o.id_asunto = " & _asunto & " " & vbCrLf &
                                               "GROUP BY o.id_ot, p.id_preciario" & vbCrLf &
                                               "HAVING Cant_e > 0 OR Cant_c > 0" & vbCrLf &
                                               "window w as (PARTITION BY ot_tnp)" & vbCrLf &
                                               "ORDER BY o.ot_tnp ASC, t.numero_tnp ASC")

            Dim ds_ots As New DataSet
            ds_ots.Tables.Add(dt_ots)

            ' The file name is a fixed prefix, the cleaned contract code, a fixed middle part and
            ' the current short date with its slashes turned into underscores. The two counts go
            ' in as text.
            fe.excel_control_economico(_ruta, "SOLVIREL_" & cod_contrato & "_CONTROL_ECONOMICO_EECC_" & Now().ToShortDateString.Replace("/", "_"), ds_asunto, ds_ots, cuenta_ot_total, cunta_tnp_total, cod_contrato)
        End If
    End Sub

End Class
