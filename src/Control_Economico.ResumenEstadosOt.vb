' Builds the economic-summary panels for an asunto and reads executed quantities back for one OT.
' crear_gb_ot creates a grid with one header column per OT state and one per TNP state. It fills
' the grid by running two dynamic MySQL pivot queries, each four times with a different metric:
' count, estimated, committed and executed. crear_gb_comentarios_ejecutado returns a group box
' holding a multiline text box. firmar_tnp finds an OT's line grid and the executed-date picker on
' the form by their names, queries that OT's executed quantities for the picked date, and matches
' result rows to grid rows by preciario id.
Imports MySqlConnector

Partial Public Class Control_Economico
    Inherits Form

    ''' <summary>
    ''' Returns a group box whose grid pairs state headers in row 0 with per-state figures, all for
    ''' the asunto in id_asunto. Rows 1-4 hold OT figures and rows 5-8 hold TNP figures.
    ''' </summary>
    Public Function crear_gb_ot(id_asunto As Integer) As GroupBox
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_tipos_ot As New GroupBox
        gb_tipos_ot = f.crear_groupbox_generico("gb_tipos_ot_", "Tipos Ot/Tnp", "")
        Dim lt_ot_t_estados As New List(Of String)
        Dim lt_ot_tnp_t_estados As New List(Of String)
        ' Each list entry has the form "id_cod", built by concat_ws and ordered by id. The header
        ' loops split it on "_", taking index 0 for the control name and index 1 for the caption.
        lt_ot_t_estados = f.consulta_lista_string_campo_definido("SELECT id_ot_t_estado as id, cod_ot_t_estado as cod, concat_ws('_', id_ot_t_estado, cod_ot_t_estado) as d_ot FROM DodoM_ots_tipos_estados ORDER BY id", "d_ot")
        lt_ot_tnp_t_estados = f.consulta_lista_string_campo_definido("SELECT id_ot_tnp_t_estado as id, cod_ot_tnp_t_estado as cod, concat_ws('_', id_ot_tnp_t_estado, cod_ot_tnp_t_estado) as d_tnp FROM DodoM_ots_tnps_tipos_estados ORDER BY id", "d_tnp")

        Dim ctl_tlp_tipos_ot As New TableLayoutPanel
        ctl_tlp_tipos_ot.Location = New Point(1, 1)
        ctl_tlp_tipos_ot.Name = "tlp_tipos_ot"
        ' Column 0 holds the row captions. For example, 3 OT states and 2 TNP states give 6
        ' columns: captions in 0, OT states in 1-3 and TNP states in 4-5.
        ctl_tlp_tipos_ot.ColumnCount = lt_ot_t_estados.Count + lt_ot_tnp_t_estados.Count + 1
        ' Row 0 holds headers, rows 1-4 the OT count and amounts, and rows 5-8 the TNP count and
        ' amounts.
        ctl_tlp_tipos_ot.RowCount = 9
        ctl_tlp_tipos_ot.AutoSize = True
        ctl_tlp_tipos_ot.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i As Integer = 0 To ctl_tlp_tipos_ot.RowCount - 1
            ' Every row and column gets the same percentage share, so the cells split the panel
            ' evenly.
            ctl_tlp_tipos_ot.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / ctl_tlp_tipos_ot.RowCount))
        Next

        Dim ln_cols As Integer

        For i As Integer = 0 To ctl_tlp_tipos_ot.ColumnCount - 1
            ctl_tlp_tipos_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / ctl_tlp_tipos_ot.ColumnCount))
        Next
        ctl_tlp_tipos_ot.Dock = DockStyle.Fill
        ' Header columns start at 1 because column 0 is kept for the row captions.
        Dim column_cod As Integer = 1

        For Each ot_t_estado In lt_ot_t_estados
            Dim bt_ot_t_estados As New Button
            bt_ot_t_estados = f.crear_cuadro_herramienta(5, "bt_ot_" & ot_t_estado.Split("_")(0), ot_t_estado.Split("_")(1), "0", 1)
            ctl_tlp_tipos_ot.Controls.Add(bt_ot_t_estados, column_cod, 0)
            column_cod += 1
        Next

        ' TNP headers continue in the columns after the OT headers, which matches the ColumnCount
        ' sum above.
        For Each ot_tnp_t_estado In lt_ot_tnp_t_estados
            Dim bt_ot_tnp_t_estados As New Button
            bt_ot_tnp_t_estados = f.crear_cuadro_herramienta(5, "bt_tnp_" & ot_tnp_t_estado.Split("_")(0), ot_tnp_t_estado.Split("_")(1), "0", 1)
            ctl_tlp_tipos_ot.Controls.Add(bt_ot_tnp_t_estados, column_cod, 0)
            column_cod += 1
        Next


        ' The caption column places "Ots Totales" at row 1 and "Tnps Totales" at row 5. Each is
        ' followed by three amount captions in the next three rows.
        Dim bt_numero_ot_total_asunt As New Button
        bt_numero_ot_total_asunt = f.crear_cuadro_herramienta(5, "bt_total_ot", "Ots Totales", "", 1)
        ctl_tlp_tipos_ot.Controls.Add(bt_numero_ot_total_asunt, 0, 1)

        Dim bt_total_tnp As New Button
        bt_total_tnp = f.crear_cuadro_herramienta(5, "bt_total_tnp", "Tnps Totales", "", 1)
        ctl_tlp_tipos_ot.Controls.Add(bt_total_tnp, 0, 5)

        Dim lb_estado_ot_precio_est As New Label
        Dim lb_estado_ot_precio_comp As New Label
        Dim lb_estado_ot_precio_ejec As New Label

        lb_estado_ot_precio_est = f.crear_cuadro_herramienta(4, "lb_ot_estimado", "ESTIMADO", "0", 1)
        lb_estado_ot_precio_comp = f.crear_cuadro_herramienta(4, "lb_ot_comprometido", "COMPROMETIDO", "0", 1)
        lb_estado_ot_precio_ejec = f.crear_cuadro_herramienta(4, "lb_ot_ejecutado", "EJECUTADO", "0", 1)
        ctl_tlp_tipos_ot.Controls.Add(lb_estado_ot_precio_est, 0, 2)
        ctl_tlp_tipos_ot.Controls.Add(lb_estado_ot_precio_comp, 0, 3)
        ctl_tlp_tipos_ot.Controls.Add(lb_estado_ot_precio_ejec, 0, 4)

        Dim lb_estado_t_precio_est As New Label
        Dim lb_estado_t_precio_comp As New Label
        Dim lb_estado_t_precio_ejec As New Label

        lb_estado_t_precio_est = f.crear_cuadro_herramienta(4, "lb_tnp_estimado", "ESTIMADO", "0", 1)
        lb_estado_t_precio_comp = f.crear_cuadro_herramienta(4, "lb_tnp_comprometido", "COMPROMETIDO", "0", 1)
        lb_estado_t_precio_ejec = f.crear_cuadro_herramienta(4, "lb_tnp_ejecutado", "EJECUTADO", "0", 1)
        ctl_tlp_tipos_ot.Controls.Add(lb_estado_t_precio_est, 0, 6)
        ctl_tlp_tipos_ot.Controls.Add(lb_estado_t_precio_comp, 0, 7)
        ctl_tlp_tipos_ot.Controls.Add(lb_estado_t_precio_ejec, 0, 8)

        gb_tipos_ot.Controls.Add(ctl_tlp_tipos_ot)
        ' This is a dynamic pivot. GROUP_CONCAT builds one sum(CASE ...) column per OT state id,
        ' and the final query is then prepared and executed. The placeholder xxx is replaced
        ' before each run to choose which metric gets summed. The inner subqueries total quantity
        ' times precio_unitario per OT, ignoring rows with f_eliminar set. The outer query groups
        ' by ot_tnp, so each result row has ot_tnp in column 0 followed by one column per state.
        Dim sql As String = "SET @sql =NULL, @asunto=" & id_asunto & ";
SELECT GROUP_CONCAT(DISTINCT CONCAT('sum(CASE WHEN b.id_ot_t_estado = ""', a.id_ot_t_estado, '"" THEN b.xxx ELSE NULL END) AS ""', a.id_ot_t_estado, '""')) INTO @sql 
FROM (SELECT te.id_ot_t_estado FROM DodoM_ots_tipos_estados as te) as a;
	SET @sql = CONCAT(
    'SELECT b.ot_tnp, ',
    @sql,
    ' FROM (SELECT DISTINCT o.ot_tnp, o.id_ot_t_estado, count(o.id_ot) as total, sum(e.estimado) as estimado, 
		sum(c.comprometido) as comprometido, sum(j.ejecutado) as ejecutado
		FROM DodoM_ots as o 
		LEFT JOIN (SELECT o.ot_tnp, o.id_ot, o.id_ot_t_estado, sum((e.c_estimado*p_e.precio_unitario)) as estimado FROM DodoM_ots as o 
LEFT JOIN DodoM_norravex_ce_estimado as e on o.id_ot=e.id_ot AND e.f_eliminar IS NULL
LEFT JOIN gstpr_prod_preciario as p_e on p_e.id_preciario=e.id_preciario 
WHERE o.id_asunto=@asunto AND o.f_eliminar IS NULL GROUP BY o.ot_tnp, o.id_ot) as e on e.id_ot=o.id_ot 
		LEFT JOIN (SELECT o.ot_tnp, o.id_ot, o.id_ot_t_estado, sum((c.c_comprometido*p_e.precio_unitario)) as comprometido FROM DodoM_ots as o 
LEFT JOIN DodoM_norravex_ce_comprometido as c on o.id_ot=c.id_ot AND c.f_eliminar IS NULL
LEFT JOIN gstpr_prod_preciario as p_e on p_e.id_preciario=c.id_preciario 
WHERE o.id_asunto=@asunto AND o.f_eliminar IS NULL GROUP BY o.ot_tnp, o.id_ot) as c on c.id_ot=o.id_ot
		LEFT JOIN (SELECT o.ot_tnp, o.id_ot, o.id_ot_t_estado, sum((j.c_ejecutado*p_e.precio_unitario)) as ejecutado FROM DodoM_ots as o 
LEFT JOIN DodoM_norravex_ce_ejecutado as j on o.id_ot=j.id_ot AND j.f_eliminar IS NULL
LEFT JOIN gstpr_prod_preciario as p_e on p_e.id_preciario=j.id_preciario 
WHERE o.id_asunto=@asunto AND o.f_eliminar IS NULL GROUP BY o.ot_tnp, o.id_ot) as j on j.id_ot=o.id_ot
				WHERE o.id_asunto=@asunto AND o.f_eliminar IS NULL GROUP BY o.ot_tnp, o.id_ot_t_estado
		) as b GROUP BY b.ot_tnp ');	
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

        Dim dt_resul As New DataTable
        ' Pass i uses the metric that belongs in grid row i: 1 for total, 2 for estimado, 3 for
        ' comprometido and 4 for ejecutado.
        For i As Integer = 1 To 4
            Select Case i
                Case 1
                    dt_resul = f.Consulta_datatable(sql.Replace("xxx", "total"))
                Case 2
                    dt_resul = f.Consulta_datatable(sql.Replace("xxx", "estimado"))
                Case 3
                    dt_resul = f.Consulta_datatable(sql.Replace("xxx", "comprometido"))
                Case 4
                    dt_resul = f.Consulta_datatable(sql.Replace("xxx", "ejecutado"))
            End Select

            ' The first result row is written to grid row i. Every later row is written to row
            ' i+4, which places it in the TNP half of the grid.
            Dim fila_tlp As Integer = i
            For Each fila In dt_resul.Rows
                ' The loop upper bound equals the OT state count; for example, 6 - (2 + 1) = 3.
                ' Result column col is placed under header column col, which relies on the pivot
                ' columns following the same order as the header list.
                For col = 1 To ctl_tlp_tipos_ot.ColumnCount - (lt_ot_tnp_t_estados.Count + 1)
                    Dim lb_ot_t_precio As New Label
                    Dim precio As Decimal
                    ' A NULL sum leaves the fresh, empty Label unchanged, so the cell is still
                    ' occupied but shows no text.
                    If IsDBNull(fila(col)) Then
                    Else
                        precio = fila(col).ToString
                        ' The value passes through its string form into a Decimal and is then
                        ' formatted. For example, 1234.5 displays as "1,234.50" and a count of 3
                        ' displays as "3.00".
                        lb_ot_t_precio = f.crear_cuadro_herramienta(4, "lb_" & col & "_" & fila_tlp, Format(precio, "##,##0.00"), "0", 1)
                    End If
                    ctl_tlp_tipos_ot.Controls.Add(lb_ot_t_precio, col, fila_tlp)
                Next
                fila_tlp = i + 4
            Next
        Next


        ' This is the same pivot keyed on TNP states. It joins DodoM_ots_tnps, skipping rows with
        ' f_eliminar set, and groups by id_ot_tnp_t_estado instead of the OT state.
        sql = "SET @sql =NULL, @asunto=" & id_asunto & ";
SELECT GROUP_CONCAT(DISTINCT CONCAT('sum(CASE WHEN b.id_ot_tnp_t_estado = ""', a.id_ot_tnp_t_estado, '"" THEN b.xxx ELSE NULL END) AS ""', a.id_ot_tnp_t_estado, '""')) INTO @sql 
FROM (SELECT te.id_ot_tnp_t_estado FROM DodoM_ots_tnps_tipos_estados as te) as a;
	SET @sql = CONCAT(
    'SELECT b.ot_tnp, ',
    @sql,
    ' FROM (SELECT DISTINCT o.ot_tnp, tnp.id_ot_tnp_t_estado, count(o.id_ot) as total, sum(e.estimado) as estimado, 
		sum(c.comprometido) as comprometido, sum(j.ejecutado) as ejecutado
		FROM DodoM_ots as o 
        LEFT JOIN DodoM_ots_tnps as tnp on tnp.id_ot=o.id_ot AND tnp.f_eliminar IS NULL
		LEFT JOIN (SELECT o.ot_tnp, o.id_ot, tnp.id_ot_tnp_t_estado, sum((e.c_estimado*p_e.precio_unitario)) as estimado FROM DodoM_ots as o 
LEFT JOIN DodoM_norravex_ce_estimado as e on o.id_ot=e.id_ot AND e.f_eliminar IS NULL
LEFT JOIN gstpr_prod_preciario as p_e on p_e.id_preciario=e.id_preciario 
LEFT JOIN DodoM_ots_tnps as tnp on tnp.id_ot=o.id_ot AND tnp.f_eliminar IS NULL
WHERE o.id_asunto=@asunto AND o.f_eliminar IS NULL GROUP BY o.ot_tnp, o.id_ot) as e on e.id_ot=o.id_ot 
		LEFT JOIN (SELECT o.ot_tnp, o.id_ot, tnp.id_ot_tnp_t_estado, sum((c.c_comprometido*p_e.precio_unitario)) as comprometido FROM DodoM_ots as o 
LEFT JOIN DodoM_norravex_ce_comprometido as c on o.id_ot=c.id_ot AND c.f_eliminar IS NULL
LEFT JOIN gstpr_prod_preciario as p_e on p_e.id_preciario=c.id_preciario 
LEFT JOIN DodoM_ots_tnps as tnp on tnp.id_ot=o.id_ot AND tnp.f_eliminar IS NULL
WHERE o.id_asunto=@asunto AND o.f_eliminar IS NULL GROUP BY o.ot_tnp, o.id_ot) as c on c.id_ot=o.id_ot
		LEFT JOIN (SELECT o.ot_tnp, o.id_ot, tnp.id_ot_tnp_t_estado, sum((j.c_ejecutado*p_e.precio_unitario)) as ejecutado FROM DodoM_ots as o 
LEFT JOIN DodoM_norravex_ce_ejecutado as j on o.id_ot=j.id_ot AND j.f_eliminar IS NULL
LEFT JOIN gstpr_prod_preciario as p_e on p_e.id_preciario=j.id_preciario 
LEFT JOIN DodoM_ots_tnps as tnp on tnp.id_ot=o.id_ot AND tnp.f_eliminar IS NULL
WHERE o.id_asunto=@asunto AND o.f_eliminar IS NULL GROUP BY o.ot_tnp, o.id_ot) as j on j.id_ot=o.id_ot
				WHERE o.id_asunto=@asunto AND o.f_eliminar IS NULL GROUP BY o.ot_tnp, tnp.id_ot_tnp_t_estado
		) as b GROUP BY b.ot_tnp ');	
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

        Dim dt_resul2 As New DataTable
        ' Here i is both the metric selector and the grid row, 5 to 8.
        For i As Integer = 5 To 8
            Select Case i
                Case 5
                    dt_resul2 = f.Consulta_datatable(sql.Replace("xxx", "total"))
                Case 6
                    dt_resul2 = f.Consulta_datatable(sql.Replace("xxx", "estimado"))
                Case 7
                    dt_resul2 = f.Consulta_datatable(sql.Replace("xxx", "comprometido"))
                Case 8
                    dt_resul2 = f.Consulta_datatable(sql.Replace("xxx", "ejecutado"))
            End Select

            For Each fila In dt_resul2.Rows
                ln_cols = dt_resul2.Rows.IndexOf(fila)
                ' Only the result row at index 1, the second ot_tnp group, fills the TNP cells.
                If ln_cols = 1 Then
                    Dim limite As Integer = lt_ot_t_estados.Count + 1
                    ' Grid columns after the OT columns map back to pivot columns starting at 1.
                    ' With 3 OT states, grid columns 4 and 5 read result columns 1 and 2.
                    For col = limite To ctl_tlp_tipos_ot.ColumnCount - 1
                        Dim lb_tnp_t_precio As New Label
                        Dim precio As Decimal
                        If IsDBNull(fila(col - lt_ot_t_estados.Count)) Then
                        Else
                            precio = fila(col - lt_ot_t_estados.Count).ToString
                            lb_tnp_t_precio = f.crear_cuadro_herramienta(4, "lb_" & col & "_" & i, Format(precio, "##,##0.00"), "0", 1)
                        End If
                        ctl_tlp_tipos_ot.Controls.Add(lb_tnp_t_precio, col, i)

                    Next
                End If
            Next
        Next

        ' Every RadioButton that ObtenerControles finds inside the group box gets Arial 10
        ' regular.
        Dim cbb_gb_asc_tip_ot As New List(Of RadioButton)
        cbb_gb_asc_tip_ot = f.ObtenerControles(Of RadioButton)(gb_tipos_ot)
        For Each cbb_asc_tip_ot In cbb_gb_asc_tip_ot
            Dim r As New RadioButton
            r = cbb_asc_tip_ot
            r.Font = New Font("arial", 10, FontStyle.Regular)
        Next


        Return gb_tipos_ot
    End Function

    ''' <summary>
    ''' Returns a group box titled for executed-line comments, containing a multiline text box.
    ''' </summary>
    Public Function crear_gb_comentarios_ejecutado(id_asunto As Integer) As GroupBox
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim gb_comentarios As New GroupBox
        gb_comentarios = f.crear_groupbox_generico("gb_comentarios_ejecutado", "Comentarios en linea ejecutado", "")

        Dim tb_coment As New TextBox
        tb_coment = f.crear_cuadro_herramienta(2, "tb_comentaios_ejecutado", "", "", 1)
        tb_coment.Multiline = True
        gb_comentarios.Controls.Add(tb_coment)

        Return gb_comentarios
    End Function

    ''' <summary>
    ''' Has an event-handler signature with the clicked Button as sender. The OT id comes from the
    ''' Tag of the group box returned by f.gb_padre for that button.
    ''' </summary>
    Private Sub firmar_tnp(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender

        Dim src_gb_lineas As New GroupBox
        Dim id_ot As Integer = Integer.Parse(f.gb_padre(bt).Tag)
        Dim gb_ot As New GroupBox

        ' Searches the whole form for the group box and date picker, matching by name. The name of
        ' gb_lineas_ot_solvirel_ carries the OT id as a suffix.
        For Each control In f.ObtenerControles(Of GroupBox)(Me)
            If control.Name = "gb_lineas_ot_solvirel_" & id_ot Then
                gb_ot = control
                Exit For
            End If
        Next

        Dim fecha As String

        For Each control In f.ObtenerControles(Of DateTimePicker)(Me)
            If control.Name = "dtp_fecha_ejecutado" Then
                Dim cch_fecha As New DateTimePicker
                cch_fecha = control
                ' The date is formatted as yyyy-MM-dd so that it can be compared directly with
                ' f_ejecutar in the query text.
                fecha = cch_fecha.Value.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next

        Dim cb_tlp_ot As New TableLayoutPanel
        For Each control In f.ObtenerControles(Of TableLayoutPanel)(gb_ot)

            If control.Name = "tlp_lineas_ot_solvirel_" & id_ot Then
                cb_tlp_ot = control
                Exit For
            End If
        Next

        Dim dt_src As New DataTable
        ' Lists the preciario lines of the asunto that have an executed record for this OT on that
        ' date. Cant_j and Total_j are the summed quantity and amount for each line. The window
        ' sum over w repeats the OT's overall executed amount on every row.
        dt_src = f.Consulta_datatable("SELECT 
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
	LEFT JOIN DodoM_norravex_ce_ejecutado as j ON j.id_ot=n.id_ot AND p.id_preciario=j.id_preciario  AND j.f_eliminar IS NULL
	WHERE n.f_eliminar IS NULL AND n.id_ot = " & id_ot & " AND j.f_ejecutar = '" & fecha & "' GROUP BY p.linea, n.id_ot HAVING id_norravex_ce_ejecutado > 0  
  window w as (PARTITION BY n.id_ot)
  ORDER BY p.id_preciario ASC")
        For Each fila In dt_src.Rows

            ' The last two grid rows are left out of the scan. Each scanned row is expected to
            ' hold a TextBox in column 0 and a Label in column 1.
            For l = 0 To cb_tlp_ot.RowCount - 3
                Dim tbo_dest As New TextBox
                Dim lbl_dest As New Label

                tbo_dest = cb_tlp_ot.GetControlFromPosition(0, l)
                lbl_dest = cb_tlp_ot.GetControlFromPosition(1, l)

                ' The fourth "_"-separated part of the text box name is the preciario id. For
                ' example, "tb_x_y_42" matches the result row whose id_preciario is 42.
                If CInt(tbo_dest.Name.Split("_")(3)) = fila("id_preciario") Then
                    Dim tbo_src As New TextBox
                    Dim lbl_src As New Label

                    tbo_src.Text = fila("Cant_j").ToString
                    lbl_src.Text = fila("Cant_j").ToString


                Else
                    Continue For
                End If
            Next
        Next

    End Sub

End Class
