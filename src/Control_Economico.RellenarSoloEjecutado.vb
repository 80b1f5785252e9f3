' Handles four actions on the economic control form. It fills each budget line of one work order
' with the quantity and amount executed on a chosen date. It saves client-required data for a work
' order after the user confirms. It searches work orders by a code fragment and opens a results
' form. It opens the executed breakdown. Each handler builds its own Funciones helper from the
' shared _asunto, _auth_id and _id_cliente fields and finds its controls by name in the form's
' control tree, so those controls must already exist with the expected names.
Imports Renci.SshNet
Imports System.Data
Imports System.Text.RegularExpressions
Imports JalnoVio.PermissionGuard

Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form

#Region "Rellenar gb_control_economico"

    ''' <summary>
    ''' Rellena el groupbox de control economico con la produccion ejecutada de cada día.
    ''' </summary>
    Private Sub rellenar_gb_control_economico_solo_ejecutado(sender As Object, e As EventArgs)

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)

        ' Starts as an empty panel, so if no "tlp_ot" exists the radio button search below finds
        ' nothing and the method exits without touching the grid.
        Dim tlp As New TableLayoutPanel

        Dim id_semana As Integer

        '~~~~~~~ El dia de la produccion ejecutado.
        For Each o_tlp As TableLayoutPanel In f.ObtenerControles(Of TableLayoutPanel)(gb_ots)
            If o_tlp.Name = "tlp_ot" Then
                tlp = o_tlp
                Exit For
            End If
        Next
        ' Comprobar si hay una semana seleccionada.
        Dim semana_seleccionada = tlp.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        ' With no week selected there is no filter to build, so the existing values are left as
        ' they are.
        If semana_seleccionada Is Nothing Then
            Exit Sub
        End If
        ' The radio button's Tag carries the week id, and 0 picks the asunto-wide branch of the
        ' filter below.
        id_semana = semana_seleccionada.Tag()

        ' If no picker named "ck_ver_ejecutado_dia" is found, this new picker's default Value, the
        ' current date, is the day queried.
        Dim ck_ver_ejecutado_dia As New DateTimePicker
        For Each o_ck_dia As Control In f.ObtenerControles(Of DateTimePicker)(Me)
            If o_ck_dia.Name = "ck_ver_ejecutado_dia" Then
                ck_ver_ejecutado_dia = o_ck_dia
                Exit For
            End If
        Next

        ' The yyyy-MM-dd text is compared directly with j.f_ejecutar inside the SQL literal.
        Dim _fecha As String = ck_ver_ejecutado_dia.Value.ToString("yyyy-MM-dd")

        Dim tb_ot As New TextBox
        For Each obj As Control In f.ObtenerControles(Of TextBox)(tlp)
            If obj.Name = "tb_ot" Then
                tb_ot = obj
                Exit For
            End If
        Next

        ' The same id_ot filters the query and builds the per-order control names searched further
        ' down.
        Dim id_ot As String = f.id_dato(tb_ot.Text)


        Dim str_semana As String
        ' For week 0 the asunto goes in WHERE and the order id is checked in HAVING. Otherwise the
        ' order id goes in WHERE and HAVING keeps only groups that have an executed record id
        ' above 0.
        If id_semana = 0 Then
            str_semana = " AND n.id_asunto = " & _asunto & " GROUP BY p.linea, n.id_ot HAVING n.id_ot IN ('" & MySqlConnector.MySqlHelper.EscapeString(id_ot) & "') "
        Else
            str_semana = " AND n.id_ot IN ('" & MySqlConnector.MySqlHelper.EscapeString(id_ot) & "') GROUP BY p.linea, n.id_ot HAVING id_norravex_ce_ejecutado > 0"
        End If

        ' Holds one Hashtable per result row with the four keys that the fill loop at the end
        ' reads.
        Dim datos_ots_solvirel_trabajo As New List(Of Hashtable)
        Dim datos_ots_solvirel_row As New List(Of Hashtable)

        Dim total_ejecutado_ot_solvirel As New DataTable
        Dim total_ejecutado_ot_array As New List(Of Hashtable)

        ' Rows are grouped by line and order. Cant_j is the summed c_ejecutado and Total_j is
        ' Cant_j times precio_unitario, so 2.5 units at 10.00 give 25.00. The window adds those
        ' amounts over every row of the same order into total_ot_j. Because the date condition on
        ' j sits in WHERE, rows with no executed record on that day drop out despite the LEFT
        ' JOIN.
        total_ejecutado_ot_solvirel = f.Consulta_datatable("SELECT 
	n.id_ot,
	p.linea,
	p.descripcion AS Descripcion,
	p.precio_unitario,
    p.unidad,
	IF(j.id_norravex_ce_ejecutado IS NULL, 0, SUM(j.c_ejecutado)) AS Cant_j,
	IF(j.id_norravex_ce_ejecutado IS NULL, 0, SUM(j.c_ejecutado)) * p.precio_unitario  AS Total_j,
	j.id_norravex_ce_ejecutado,
	p.id_preciario,
	sum(IF(j.id_norravex_ce_ejecutado IS NULL, 0, j.c_ejecutado)* p.precio_unitario) over w as total_ot_j
FROM
	DodoM_ots as n
	LEFT JOIN gstpr_prod_preciario as p ON p.id_asunto=n.id_asunto 
	LEFT JOIN DodoM_norravex_ce_ejecutado as j ON j.id_ot=n.id_ot AND p.id_preciario=j.id_preciario AND j.f_eliminar IS NULL
	WHERE n.f_eliminar IS NULL AND j.f_ejecutar = '" & _fecha & "' " & str_semana & " 
    window w as (PARTITION BY n.id_ot)
    ORDER BY p.id_preciario ASC")

        ' Each result row yields a line-detail entry and a total entry, so an order's total_ot_j
        ' is repeated once per line.
        For Each row As DataRow In total_ejecutado_ot_solvirel.Rows
            Dim jj As New Hashtable()

            'Array con los datos de cada ot.
            jj = New Hashtable()
            jj.Add("id_preciario", row("id_preciario"))
            jj.Add("id_ot", row("id_ot"))
            jj.Add("Cant_j", row("Cant_j"))
            jj.Add("Total_j", row("Total_j"))

            Dim hash_datos_trabajo As Hashtable = jj

            datos_ots_solvirel_trabajo.Add(hash_datos_trabajo)

            'Array con los totales de cada ot.
            jj = New Hashtable()
            jj.Add("id_ot", row("id_ot"))
            jj.Add("total_ot_j", row("total_ot_j"))

            Dim hash_total_ot_j As Hashtable = jj

            total_ejecutado_ot_array.Add(hash_total_ot_j)

        Next

        ' Matches by Contains, so the first group box whose name includes the text is taken.
        Dim gb_control_economico As New GroupBox
        For Each gbs As GroupBox In f.ObtenerControles(Of GroupBox)(Me)
            If gbs.Name.Contains("gb_control_economico") Then
                gb_control_economico = gbs
                Exit For
            End If
        Next

        Dim gb_horas_y_columnas_ot_solvirel As New GroupBox
        For Each gbs As GroupBox In f.ObtenerControles(Of GroupBox)(gb_control_economico)
            If gbs.Name.Contains("gb_horas_y_columnas_ot_solvirel") Then
                gb_horas_y_columnas_ot_solvirel = gbs
                Exit For
            End If
        Next

        Dim _bt_ejecutado As New Button
        For Each _btn As Button In f.ObtenerControles(Of Button)(gb_horas_y_columnas_ot_solvirel)
            If _btn.Name = "bt_ejecutado" Then
                _bt_ejecutado = _btn
                Exit For
            End If
        Next

        Dim gb_lineas_ot_solvirel As New GroupBox
        For Each gbs As GroupBox In f.ObtenerControles(Of GroupBox)(gb_control_economico)
            ' Line group boxes carry the order id as a name suffix, so only the panel for the
            ' current order is filled.
            If gbs.Name = "gb_lineas_ot_solvirel_" & id_ot Then
                gb_lineas_ot_solvirel = gbs
                Exit For
            End If
        Next

        Dim tlp_lineas_ot_solvirel As New TableLayoutPanel
        For Each o_tlp As TableLayoutPanel In f.ObtenerControles(Of TableLayoutPanel)(gb_lineas_ot_solvirel)
            If o_tlp.Name = "tlp_lineas_ot_solvirel_" & id_ot Then
                tlp_lineas_ot_solvirel = o_tlp
                Exit For
            End If
        Next

        'Bucle para pintar 000 en todos los campos.
        For i As Integer = 0 To tlp_lineas_ot_solvirel.RowCount - 1
            Dim tbp As New TextBox
            Dim lb As New Label

            ' Column 0 must hold the quantity TextBox and column 1 the amount Label in every row,
            ' since both are written without a check.
            tbp = tlp_lineas_ot_solvirel.GetControlFromPosition(0, i)
            lb = tlp_lineas_ot_solvirel.GetControlFromPosition(1, i)

            ' Every row is reset to zero first, so lines with nothing executed on the chosen date
            ' do not keep values from an earlier fill.
            tbp.Text = Format(0, "##,##0.00")
            lb.Text = Format(0, "##,##0.00")
        Next

        ' Rellenar los datos de los detalles de las líneas.
        For Each linea As Hashtable In datos_ots_solvirel_trabajo
            Dim id_preciario, id_ot_linea, cant_c, total_c As String
            id_preciario = Nothing
            id_ot_linea = Nothing
            cant_c = Nothing
            total_c = Nothing
            ' Keys missing from the entry leave their variable as Nothing.
            For Each entry As DictionaryEntry In linea
                If entry.Key = "id_preciario" Then
                    id_preciario = entry.Value
                ElseIf entry.Key = "id_ot" Then
                    id_ot_linea = entry.Value
                ElseIf entry.Key = "Cant_j" Then
                    cant_c = entry.Value
                ElseIf entry.Key = "Total_j" Then
                    total_c = entry.Value
                End If
            Next

            For i As Integer = 0 To tlp_lineas_ot_solvirel.RowCount - 1
                Dim tbj As New TextBox
                Dim lbj As New Label

                tbj = tlp_lineas_ot_solvirel.GetControlFromPosition(0, i)
                lbj = tlp_lineas_ot_solvirel.GetControlFromPosition(1, i)

                ' The line id is the fourth underscore-separated part of the TextBox name, so a
                ' name like "a_b_c_15" matches id_preciario "15". A name with fewer than four
                ' parts makes the index fail.
                If id_preciario = tbj.Name.Split("_")(3) Then
                    ' Format uses the current culture, so 1234.5 shows as 1,234.50 or 1.234,50
                    ' depending on the machine's settings.
                    tbj.Text = Format(CDec(cant_c), "##,##0.00")
                    lbj.Text = Format(CDec(total_c), "##,##0.00")
                End If
            Next
        Next

    End Sub

#End Region

#Region "Guardar datos ot de solvirel"
    ''' <summary>
    ''' Saves the client-required data of the group box that holds the clicked control, but only
    ''' after the user confirms.
    ''' </summary>
    Private Sub guardar_datos_clientes_requeridos(sender As Object, e As MouseEventArgs)

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta As New Consultas(_asunto, _auth_id, _id_cliente)

        ' Only Yes goes on, while No and Cancel both leave the data unchanged.
        If MsgBox("Quiere modificar los datos de la ot?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then

            Dim gb_id As New GroupBox()
            ' Every text box lookup below is limited to this group box, and its Tag is sent along
            ' with the save.
            gb_id = f.gb_padre(sender)

            Dim _descripcion, _codigo_tag As String
            _descripcion = ""
            _codigo_tag = ""
            ' -1 marks a supervisor or notification type left empty, while empty text fields stay
            ' as "".
            Dim _id_supervisor, _id_codigo_notificacion As Integer
            _id_supervisor = -1
            _id_codigo_notificacion = -1

            Dim tb_tag As New TextBox()
            Dim tb_rp_supervisor As New TextBox()
            Dim tb_descripcion As New TextBox()
            Dim tb_id_tipo_not As New TextBox()

            For Each o_tb As TextBox In f.ObtenerControles(Of TextBox)(gb_id)
                If o_tb.Name = "tb_tag" Then
                    tb_tag = o_tb
                    ' An empty tb_tag does not end the loop, so a later box with the same name can
                    ' still supply the value.
                    If tb_tag.TextLength <> 0 Then
                        _codigo_tag = tb_tag.Text
                        Exit For
                    End If
                End If
            Next

            For Each o_tb As TextBox In f.ObtenerControles(Of TextBox)(gb_id)
                If o_tb.Name = "tb_rp_supervisor" Then
                    tb_rp_supervisor = o_tb
                    If tb_rp_supervisor.TextLength <> 0 Then
                        ' Turns the typed supervisor code into its id, and the text is escaped
                        ' before it is concatenated.
                        _id_supervisor = f.Consulta_string("SELECT id_supervisor FROM gstpr_prod_supervisores WHERE cod_supervisor = '" & MySqlConnector.MySqlHelper.EscapeString(tb_rp_supervisor.Text) & "';", "id_supervisor")
                        Exit For
                    End If
                End If
            Next

            For Each o_tb As TextBox In f.ObtenerControles(Of TextBox)(gb_id)
                If o_tb.Name = "tb_descripcion" Then
                    tb_descripcion = o_tb
                    If tb_descripcion.TextLength = 0 Then
                        Exit For
                    Else
                        _descripcion = tb_descripcion.Text
                        Exit For
                    End If
                End If
            Next

            For Each o_tb As TextBox In f.ObtenerControles(Of TextBox)(gb_id)
                If o_tb.Name = "tb_id_tipo_not" Then
                    tb_id_tipo_not = o_tb
                    If tb_id_tipo_not.TextLength = 0 Then
                        Exit For
                    Else
                        ' The notification type is looked up by its text, limited to the current
                        ' client.
                        _id_codigo_notificacion = f.Consulta_string("SELECT id_tipo_not FROM gstpr_prod_tipo_not WHERE tipo_not = '" & MySqlConnector.MySqlHelper.EscapeString(tb_id_tipo_not.Text) & "' AND id_cliente = " & _id_cliente & ";", "id_tipo_not")
                        Exit For
                    End If
                End If
            Next

            ' Nothing is saved unless the group box Tag holds a non-empty string.
            Dim txt_help As String = gb_id.Tag
            If txt_help.Length > 0 Then
                f.insertar_datos_cliente_requeridos(_descripcion, _codigo_tag, _id_supervisor, "#", "#", "#", "#", "#", _id_codigo_notificacion, txt_help)
            End If
        End If

    End Sub
#End Region

#Region "Buscar ot en contrato"
    ''' <summary>
    ''' Searches work orders whose code contains the typed text and shows the results in a separate
    ''' form.
    ''' </summary>
    Private Sub buscar_ot_en_contratos(sender As Object, e As EventArgs)

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ff As New Formatos_Excel(_asunto, _auth_id, _id_cliente)

        Dim bt As New Button
        bt = sender

        Dim ot As String = ""

        ' The search box must share a parent with the button that was clicked, and if none is
        ' found the search text stays "".
        For Each tb As TextBox In f.ObtenerControles(Of TextBox)(bt.Parent)
            If tb.Name = "tb_buscar_ot" Then
                Dim tb_buscar_op As New TextBox
                tb_buscar_op = tb
                ot = tb_buscar_op.Text
                Exit For
            End If
        Next

        Dim dt As New DataTable
        ' LIKE with % on both sides matches anywhere in cod_ot, so empty text returns every
        ' non-deleted order. GROUP BY id_ot gives one row per order even when it has several
        ' client data rows.
        dt = f.Consulta_datatable("SELECT 
o.id_ot,
a.asunto,
o.cod_ot,
o.indice,
d.descripcion as descripcion_ot,
o.ot_tnp
FROM DodoM_ots as o 
LEFT JOIN asuntos as a ON a.id_asunto=o.id_asunto
LEFT JOIN DodoM_ots_datos_cliente as d ON d.id_ot=o.id_ot and d.f_eliminar IS NULL
WHERE o.cod_ot LIKE '%" & MySqlConnector.MySqlHelper.EscapeString(ot) & "%' AND o.f_eliminar IS NULL GROUP BY o.id_ot
ORDER BY cod_ot ASC;")


        ' The results form opens only when the permission check allows it.
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_resultado_ot_por_contrato", Me) = True Then
            Dim frm As New Resultado_ot_por_contrato With {
                            ._asunto = _asunto,
                            .dt = dt,
                            ._auth_id = _auth_id,
                            ._id_cliente = _id_cliente,
                            ._permisos = _permisos,
                            ._permisos_cptcn = _permisos_cptcn,
                            .formllamador = Me
                            }
            ' A new instance is created on every click. The loop then activates the first open
            ' form with that Name, which can be an earlier instance.
            frm.Show()

            ' Recorrer el formularios existentes para evitar que lo forzo.
            For Each frm_abierto As Form In Application.OpenForms
                If frm_abierto.Name = "Resultado_ot_por_contrato" Then
                    frm_abierto.Activate()
                    Exit Sub
                End If
            Next
        End If

    End Sub
#End Region

#Region "Ver desglose ejecutado de otm"
    Private Sub Ver_desglose_ejecutado(sender As Object, e As EventArgs)

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ff As New Formatos_Excel(_asunto, _auth_id, _id_cliente)

        Dim bt As New Button()
        bt = sender

        Dim id_ot As Integer = -1
        ' The order id comes from the text of the first "bt_orden" button inside gb_ots. If no
        ' such button exists, -1 is passed on.
        For Each o_tb As Button In f.ObtenerControles(Of Button)(gb_ots)
            If o_tb.Name = "bt_orden" Then
                id_ot = f.id_dato(o_tb.Text)
                Exit For
            End If
        Next

        Dim frm As New Form()
        ' The form and the order id go to the shared helper, which produces the breakdown.
        f.Ver_desglose_ejecutado(Me, id_ot)
    End Sub
#End Region

End Class
