' Builds the economic-control panel for a list of OT hashtables. It reads filter state from the
' form: the checked radio button in tlp_ot and the search boxes in gb_gestion_de_lineas. It then
' runs one grouped query over the price-list lines of the certification contract and splits each
' result row into three parallel lists. Those lists drive two things: a price-line column on the
' left, and for each OT a three-column block with a header, estimated and committed totals,
' executed totals, and per-line quantity grids. Each quantity row is placed on the same row as the
' price-line label with the same id_preciario. The filled GroupBox is returned; the control
' already at cell (0,5) of tlp_control_economico is removed and disposed first.
Imports MySqlConnector
Imports System.Drawing.Text
Imports System.Math
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging

Partial Public Class Control_Economico
    Inherits Form

    ''' <summary>
    ''' lista_hsh_ot holds one Hashtable per OT, keyed by names such as id_ot, cod_ot, indice,
    ''' ot_tnp, tipo_not and subwin; id_ot is required in every entry. The list must not be empty,
    ''' because building the id list below fails on an empty string. Returns Nothing without
    ''' building anything when search mode 2 is selected and no search text was entered.
    ''' </summary>
    Public Function rellenar_gb_control_economico(ByVal lista_hsh_ot As List(Of Hashtable)) As GroupBox
        ' Both helpers are built from the form's _asunto, _auth_id and _id_cliente, and every
        ' query, lookup and control factory call in this method goes through them.
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cl_c As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim gb_gestion_de_lineas As New GroupBox
        ' Takes the first GroupBox on the form named gb_gestion_de_lineas. If none exists, the
        ' empty GroupBox created above is searched instead, so no search text is found and mode 2
        ' cancels.
        For Each gb As GroupBox In fn.ObtenerControles(Of GroupBox)(Me)

            If (gb.Name = "gb_gestion_de_lineas") Then
                gb_gestion_de_lineas = gb
                Exit For
            End If
        Next
        Dim ct2 As New Control

        ' Whatever control sits at column 0, row 5 of tlp_control_economico is taken out of the
        ' layout and disposed. This runs before the mode 2 check, so a cancelled search still
        ' leaves that cell empty.
        If IsDBNull(tlp_control_economico.GetControlFromPosition(0, 5)) Then
        Else
            Dim ct_anterior As Control = tlp_control_economico.GetControlFromPosition(0, 5)
            tlp_control_economico.Controls.Remove(ct_anterior)
            If ct_anterior IsNot Nothing Then
                ct_anterior.Dispose()
            End If

        End If

        Dim tlp_ot_3relleno As New TableLayoutPanel
        ' Finds the TableLayoutPanel named tlp_ot inside gb_ots, which holds the filter radio
        ' buttons.
        For Each ct As TableLayoutPanel In fn.ObtenerControles(Of TableLayoutPanel)(gb_ots)
            If ct.Name = "tlp_ot" Then
                tlp_ot_3relleno = ct
                Exit For
            End If
        Next
        ' Exactly one RadioButton in tlp_ot must be checked. With none checked, FirstOrDefault
        ' yields Nothing and reading Tag throws. The Tag is converted to Integer and selects the
        ' filter mode below: 0 shows all lines, 1 shows lines with recorded amounts, 2 runs a text
        ' search.
        Dim valor_ot_seleccionada As Integer = tlp_ot_3relleno.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked).Tag

        Dim gb_control_economico As New GroupBox
        gb_control_economico = fn.crear_groupbox_generico("gb_control_economico", "Control Económico", "0")


        Dim t_layout As New TableLayoutPanel

        t_layout.Location = New Point(1, 1)
        t_layout.Name = "tlp_interno"
        ' Each OT occupies three columns after the three reserved for the price-line list and
        ' comments. Up to four OTs fit in 15 proportional columns (3 + 3×4 = 15). From five OTs
        ' on, the panel gets 3 + 3n fixed columns of 127 px each, so 7 OTs give 24 columns, about
        ' 3048 px, and AutoScroll takes over.
        If lista_hsh_ot.Count < 5 Then
            t_layout.ColumnCount = 15
        Else
            t_layout.ColumnCount = 3 + (3 * (lista_hsh_ot.Count))
        End If
        ' Fifteen rows are used as bands: rows 0–2 for OT headers and comments, rows 3–4 for
        ' totals, and rows 5–14 for the line grids.
        t_layout.RowCount = 15
        t_layout.AutoSize = True
        t_layout.AutoSizeMode = AutoSizeMode.GrowAndShrink
        t_layout.AutoScroll = True
        For row As Integer = 0 To t_layout.RowCount - 1
            ' All rows get the same percent weight, so they share the height equally. The actual
            ' number is irrelevant as long as it is the same for every row.
            t_layout.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / t_layout.RowCount))
        Next
        ' Equal percent weights split the width evenly when there are fewer than five OTs;
        ' otherwise every column is a fixed 127 px.
        For col As Integer = 0 To t_layout.ColumnCount - 1
            If lista_hsh_ot.Count < 5 Then
                t_layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / t_layout.ColumnCount))
            Else
                t_layout.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 127))
            End If
        Next
        t_layout.Dock = DockStyle.Fill

        Dim gb_comentarios As New GroupBox
        ' The comments group box is built hidden. Its text box is located by the exact name
        ' tb_comentaios_ejecutado. If no control has that name, the text written to it later goes
        ' to a detached TextBox and is never shown.
        gb_comentarios = crear_gb_comentarios_ejecutado(_asunto)
        gb_comentarios.Visible = False
        Dim tb_comentarios_ejecutado As New TextBox
        For Each tb_com As Control In fn.ObtenerControles(Of TextBox)(gb_comentarios)
            If tb_com.Name = "tb_comentaios_ejecutado" Then
                tb_comentarios_ejecutado = tb_com
                Exit For
            End If
        Next
        Dim gb_lineas_preciario As New GroupBox
        ' The third argument differs between this box and gb_control_economico ("1" vs "0"). Its
        ' effect is decided inside crear_groupbox_generico.
        gb_lineas_preciario = fn.crear_groupbox_generico("gb_lineas_preciario", "Líneas Preciario Asunto", "1")

        Dim linea_ots As String = ""
        ' Collects every id_ot into a comma list by prepending, so the order comes out reversed.
        ' Ids 10, 11, 12 produce "12,11,10,". The last character is then cut to give "12,11,10",
        ' which is used in the SQL IN clauses.
        For Each hsh As Hashtable In lista_hsh_ot
            For Each entry_hsh As DictionaryEntry In hsh
                If entry_hsh.Key = "id_ot" Then
                    linea_ots = entry_hsh.Value & "," & linea_ots
                End If
            Next
        Next
        ' With an empty lista_hsh_ot, linea_ots is "" and Substring is asked for length -1, which
        ' throws ArgumentOutOfRangeException.
        linea_ots = linea_ots.Substring(0, linea_ots.Length - 1)

        Dim tb_buscar_texto As String = ""
        Dim having_buscar_texto As String = ""
        ' Only the first of tb_buscar_descripcion or tb_buscar_linea with text is used, in the
        ' order ObtenerControles returns them. Whichever is found first decides whether the search
        ' matches the description or the line code.
        For Each tb_bs As Control In fn.ObtenerControles(Of TextBox)(gb_gestion_de_lineas)

            If tb_bs.Name = "tb_buscar_descripcion" And tb_bs.Text.Length > 0 Then
                tb_buscar_texto = tb_bs.Text
                ' Backslashes are doubled before quotes so MySQL's LIKE literal keeps them. Single
                ' quotes are doubled to stay inside the quoted pattern. The HAVING also limits the
                ' result to the selected OTs, because mode 2 has no other OT filter.
                having_buscar_texto = " HAVING p.descripcion LIKE '%" & tb_buscar_texto.Replace("\", "\\").Replace("'", "''") & "%' AND n.id_ot IN (" & linea_ots & ") "
                Exit For
            ElseIf tb_bs.Name = "tb_buscar_linea" And tb_bs.Text.Length > 0 Then
                tb_buscar_texto = tb_bs.Text
                having_buscar_texto = " HAVING p.linea LIKE '%" & tb_buscar_texto.Replace("\", "\\").Replace("'", "''") & "%' AND n.id_ot IN (" & linea_ots & ") "
                Exit For

            End If
        Next
        Dim preciario_a_utilizar As String = _asunto
        ' num_preciario is the asunto name shown in the title; preciario_a_utilizar is the asunto
        ' id whose price list is queried. Both start from the form's own asunto.
        Dim num_preciario As String = fn.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto & ";", "asunto")


        ' Only a single OT can switch the price list. In that case linea_ots is just one id, so it
        ' can be used directly in "id_ot =". An empty contrato_certificacion falls back to the
        ' form's asunto.
        If lista_hsh_ot.Count = 1 Then
            preciario_a_utilizar = fn.Consulta_string("SELECT contrato_certificacion FROM DodoM_ots_datos_cliente WHERE f_eliminar IS NULL AND id_ot = " & linea_ots & ";", "contrato_certificacion")
            If preciario_a_utilizar = "" Then
                preciario_a_utilizar = _asunto
            End If
            num_preciario = fn.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & preciario_a_utilizar & ";", "asunto")

            ' When the single OT certifies against a different asunto, the price-line box title
            ' names that asunto and turns bold red to flag it.
            If _asunto <> preciario_a_utilizar Then
                gb_lineas_preciario.Text = "Lineas Preciario Asunto " & num_preciario & " (cambia asunto de certificación)"
                gb_lineas_preciario.Font = New Font("arial", 8, FontStyle.Bold)
                gb_lineas_preciario.ForeColor = Color.Red
            End If

        End If
        '***********************************************************************************************
        '*********************Formar las ordenes de ejecucion para todas las OTs************************
        '***********************************************************************************************
        Dim where_eco As String
        ' Mode 0 lists every price line of the contract for the selected OTs. The OT filter sits
        ' in HAVING, after grouping by line and OT.
        If valor_ot_seleccionada = 0 Then
            where_eco = " AND d.contrato_certificacion = " & preciario_a_utilizar & " GROUP BY p.linea, n.id_ot HAVING n.id_ot IN (" & linea_ots & ") "
        ElseIf valor_ot_seleccionada = 1 Then
            ' Mode 1 filters OTs in WHERE and keeps only line/OT groups where at least one
            ' estimated, committed or executed record was joined, because the id columns are NULL
            ' otherwise.
            where_eco = " AND d.contrato_certificacion = " & preciario_a_utilizar & " AND n.id_ot IN (" & linea_ots & ") GROUP BY p.linea, n.id_ot HAVING id_norravex_ce_estimado > 0 OR id_norravex_ce_comprometido > 0 OR id_norravex_ce_ejecutado > 0"
        ElseIf valor_ot_seleccionada = 2 Then
            ' Mode 2 relies entirely on having_buscar_texto for both the text filter and the OT
            ' filter. That string stays empty when no search box has text, which the next check
            ' catches.
            where_eco = " AND d.contrato_certificacion = " & preciario_a_utilizar & " GROUP BY p.linea, n.id_ot " & having_buscar_texto
        End If
        ' Leaving through Exit Function returns the function's default value, Nothing. The caller
        ' receives no panel.
        If valor_ot_seleccionada = 2 And tb_buscar_texto = "" Then
            MsgBox("No hay texto que buscar. Proceso Cancelado")
            Exit Function
        End If

        Dim lista_lineas_preciario As New List(Of Hashtable)
        Dim lista_lineas_preciario2 As New List(Of Hashtable)
        Dim dt2 As New DataTable
        Dim lista_asig_total_ot As New List(Of Hashtable)
        ' One row per price line and OT. Cant_e and Cant_c come from the joined estimated and
        ' committed rows, or 0 when none are joined. Cant_j sums all executed rows. Each Total is
        ' quantity × precio_unitario, so 3 units at 12.50 give 37.50. Window w, partitioned by
        ' id_ot, adds the per-OT totals to every row of that OT. Distinct executed comments are
        ' joined into one string. Rows are ordered by id_preciario.
        dt2 = fn.Consulta_datatable("SELECT " & vbCrLf &
                                                  vbTab & "n.id_ot," & vbCrLf &
                                                  vbTab & "p.linea," & vbCrLf &
                                                  vbTab & "p.descripcion AS Descripcion," & vbCrLf &
                                                  vbTab & "p.precio_unitario," & vbCrLf &
                                                  "    p.unidad," & vbCrLf &
                                                  vbTab & "IF(e.id_norravex_ce_estimado IS NULL, 0, e.c_estimado) AS Cant_e," & vbCrLf &
                                                  vbTab & "IF(e.id_norravex_ce_estimado IS NULL, 0, e.c_estimado)* p.precio_unitario AS Total_e," & vbCrLf &
                                                  vbTab & "IF(c.id_norravex_ce_comprometido IS NULL, 0, c.c_comprometido) AS Cant_c," & vbCrLf &
                                                  vbTab & "IF(c.id_norravex_ce_comprometido IS NULL, 0, c.c_comprometido) * p.precio_unitario AS Total_c," & vbCrLf &
                                                  vbTab & "IF(j.id_norravex_ce_ejecutado IS NULL, 0, SUM(j.c_ejecutado)) AS Cant_j," & vbCrLf &
                                                  vbTab & "IF(j.id_norravex_ce_ejecutado IS NULL, 0, SUM(j.c_ejecutado)) * p.precio_unitario  AS Total_j," & vbCrLf &
                                                  vbTab & "e.id_norravex_ce_estimado," & vbCrLf &
                                                  vbTab & "c.id_norravex_ce_comprometido," & vbCrLf &
                                                  vbTab & "j.id_norravex_ce_ejecutado," & vbCrLf &
                                                  vbTab & "p.id_preciario," & vbCrLf &
                                                  vbTab & "sum(IF(e.id_norravex_ce_estimado IS NULL, 0, e.c_estimado)* p.precio_unitario) over w as total_ot_e," & vbCrLf &
                                                  vbTab & "sum(IF(c.id_norravex_ce_comprometido IS NULL, 0, c.c_comprometido)* p.precio_unitario) over w as total_ot_c," & vbCrLf &
                                                  vbTab & "sum(IF(j.id_norravex_ce_ejecutado IS NULL, 0, sum(j.c_ejecutado))* p.precio_unitario) over w as total_ot_j," & vbCrLf &
                                                  "    GROUP_CONCAT(DISTINCT j.comentario) as comentario " & vbCrLf &
                                                  "FROM" & vbCrLf &
                                                  vbTab & "DodoM_ots as n" & vbCrLf &
                                                  "    LEFT JOIN DodoM_ots_datos_cliente as d ON d.id_ot=n.id_ot " & vbCrLf &
                                                  vbTab & "LEFT JOIN gstpr_prod_preciario as p ON p.id_asunto=d.contrato_certificacion " & vbCrLf &
                                                  vbTab & "LEFT JOIN DodoM_norravex_ce_estimado as e ON e.id_ot=n.id_ot AND p.id_preciario=e.id_preciario AND e.f_eliminar IS NULL" & vbCrLf &
                                                  vbTab & "LEFT JOIN DodoM_norravex_ce_comprometido as c ON c.id_ot=n.id_ot AND p.id_preciario=c.id_preciario AND c.f_eliminar IS NULL" & vbCrLf &
                                                  vbTab & "LEFT JOIN DodoM_norravex_ce_ejecutado as j ON j.id_ot=n.id_ot AND p.id_preciario=j.id_preciario  AND j.f_eliminar IS NULL" & vbCrLf &
                                                  vbTab & "WHERE n.f_eliminar IS NULL " & where_eco & " " & vbCrLf &
                                                  "    window w as (PARTITION BY n.id_ot)" & vbCrLf &
                                                  "    ORDER BY p.id_preciario ASC")
        ' Each result row is split into three hashtables that are read back later by key.
        ' lista_lineas_preciario holds line descriptors and repeats a line once per OT.
        ' lista_lineas_preciario2 holds the per-OT quantities and totals. lista_asig_total_ot
        ' holds the OT-wide totals, repeated on every row of that OT.
        For Each row2 As Object In dt2.Rows
            Dim hash_cl As Hashtable

            hash_cl = New Hashtable
            hash_cl.Add("id_preciario", row2("id_preciario"))
            hash_cl.Add("linea", row2("linea"))
            hash_cl.Add("unidad", row2("unidad"))
            hash_cl.Add("precio_unitario", row2("precio_unitario"))
            hash_cl.Add("descripcion", row2("descripcion"))
            lista_lineas_preciario.Add(hash_cl)
            hash_cl = New Hashtable
            hash_cl.Add("id_preciario", row2("id_preciario"))
            hash_cl.Add("id_ot", row2("id_ot"))
            hash_cl.Add("Cant_e", row2("Cant_e"))
            hash_cl.Add("Total_e", row2("Total_e"))
            hash_cl.Add("Cant_c", row2("Cant_c"))
            hash_cl.Add("Total_c", row2("Total_c"))
            hash_cl.Add("Cant_j", row2("Cant_j"))
            hash_cl.Add("Total_j", row2("Total_j"))
            hash_cl.Add("comentario", row2("comentario"))
            lista_lineas_preciario2.Add(hash_cl)
            hash_cl = New Hashtable

            hash_cl.Add("id_ot", row2("id_ot"))
            hash_cl.Add("total_ot_e", row2("total_ot_e"))
            hash_cl.Add("total_ot_c", row2("total_ot_c"))
            hash_cl.Add("total_ot_j", row2("total_ot_j"))
            lista_asig_total_ot.Add(hash_cl)


        Next
        '*****************************************************************************************************
        '*********************Creando en Table Layout el listado de lineas preciario*************
        '*****************************************************************************************************
        Dim tlp_lineas_preciario As New TableLayoutPanel
        ' The row count is the number of result rows plus two. Because lines repeat across OTs,
        ' this is at least the number of distinct lines, and the spare rows stay empty.
        tlp_lineas_preciario = fn.crear_tlp(4, lista_lineas_preciario.Count + 2, "tlp_lineas_preciario", 1)

        tlp_lineas_preciario.Tag = "scroll"

        ' The same Tag "scroll" and the same Scroll and MouseWheel handlers are attached to this
        ' panel and to every per-OT line panel built below.
        AddHandler tlp_lineas_preciario.Scroll, AddressOf mover_scroll_tlp
        AddHandler tlp_lineas_preciario.MouseWheel, AddressOf mover_scroll_tlp_mousewheel

        tlp_lineas_preciario.ColumnStyles.Clear()
        tlp_lineas_preciario.RowStyles.Clear()

        ' Fixed 30 px rows keep row n of this panel at the same height as row n of each OT line
        ' grid.
        For row_gd_precio = 0 To tlp_lineas_preciario.RowCount - 1
            tlp_lineas_preciario.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        Next
        ' Proportional widths of 0.1, 0.1, 0.64 and 0.16 hold line code, unit, description and
        ' unit price. The description gets most of the width.
        For col_gd_precio = 0 To tlp_lineas_preciario.ColumnCount - 1
            If col_gd_precio = 2 Then
                tlp_lineas_preciario.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.64))
            ElseIf col_gd_precio = 3 Then
                tlp_lineas_preciario.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.16))
            Else
                tlp_lineas_preciario.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.1))

            End If
        Next
        Dim conta_filas_preciario As Integer = 0
        Dim limite_filas_lista As New List(Of String)
        Dim toolt As New ToolTip
        ' One ToolTip serves every description label. It is disposed together with the panel so it
        ' does not outlive the labels it refers to.
        AddHandler tlp_lineas_preciario.Disposed, Sub(sender, e) toolt.Dispose()
        For row As Integer = 0 To lista_lineas_preciario.Count - 1
            Dim val_id_preciario As String = ""
            Dim val_linea As String = ""
            Dim val_unidad As String = ""
            Dim val_precio_unitario As String = ""
            Dim val_descripcion As String = ""

            Dim lb_linea As New Label

            Dim hash_cl = New Hashtable
            ' Values come back as Object and are assigned to Strings by implicit conversion. For
            ' example, precio_unitario becomes text here and is turned back into Decimal when
            ' formatted.
            For Each entry_hsh As DictionaryEntry In lista_lineas_preciario(row)
                If entry_hsh.Key = "id_preciario" Then
                    val_id_preciario = entry_hsh.Value
                ElseIf entry_hsh.Key = "linea" Then
                    val_linea = entry_hsh.Value
                ElseIf entry_hsh.Key = "unidad" Then
                    val_unidad = entry_hsh.Value
                ElseIf entry_hsh.Key = "descripcion" Then
                    val_descripcion = entry_hsh.Value
                ElseIf entry_hsh.Key = "precio_unitario" Then
                    val_precio_unitario = entry_hsh.Value
                End If
            Next
            ' A line appears in the result once per OT. Only the first occurrence of an
            ' id_preciario creates a row. With two OTs sharing three lines, six entries produce
            ' three rows, numbered 0–2 in query order.
            If limite_filas_lista.Contains(val_id_preciario) = False Then
                limite_filas_lista.Add(val_id_preciario)

                ' The label name linea_<id_preciario> is what the OT grids later search for to
                ' find the row where each line was placed.
                lb_linea = fn.crear_cuadro_herramienta(4, "linea_" & val_id_preciario, val_linea, "", 1)
                lb_linea.TextAlign = ContentAlignment.TopCenter
                tlp_lineas_preciario.Controls.Add(lb_linea, 0, conta_filas_preciario)

                lb_linea = fn.crear_cuadro_herramienta(4, "unidad_" & val_id_preciario, val_unidad, "", 1)
                lb_linea.TextAlign = ContentAlignment.TopCenter
                tlp_lineas_preciario.Controls.Add(lb_linea, 1, conta_filas_preciario)

                lb_linea = fn.crear_cuadro_herramienta(4, "descripcion_" & val_id_preciario, val_descripcion, "", 1)

                tlp_lineas_preciario.Controls.Add(lb_linea, 2, conta_filas_preciario)


                Dim s As String = val_descripcion
                toolt.SetToolTip(lb_linea, s)

                ' Formatting uses the current culture's separators; 1234.5 prints as 1,234.50 with
                ' a comma group separator. A DBNull price would make CDec fail.
                lb_linea = fn.crear_cuadro_herramienta(4, "precio_unitario_" & val_id_preciario, Format(CDec(val_precio_unitario), "##,##0.00"), "", 1)
                lb_linea.TextAlign = ContentAlignment.TopCenter
                tlp_lineas_preciario.Controls.Add(lb_linea, 3, conta_filas_preciario)

                conta_filas_preciario = conta_filas_preciario + 1

            End If
        Next

        ' OT blocks start at column 3 of t_layout and advance three columns per OT.
        Dim col_gb_ot As Integer = 3
        For ot_conta As Integer = 0 To lista_hsh_ot.Count - 1
            Dim val_id_ot As Integer = -1
            Dim val_cod_ot As String = ""
            Dim val_cont2_cod_ot As Integer = -1
            Dim val_ot_tnp As String = ""
            Dim val_numero_tnp As String = ""
            Dim val_cod_ot_tnp_t_estado As String = ""
            Dim val_descripcion As String = ""
            Dim val_tag As String = ""
            Dim val_supervisor As String = ""
            Dim val_cod_supervisor As String = ""
            Dim val_id_tipo_not As String = ""
            Dim val_tipo_not As String = ""
            Dim val_subwin As String = ""

            Dim hash_cl = New Hashtable
            For Each entry_hsh As DictionaryEntry In lista_hsh_ot(ot_conta)
                ' Null fields are skipped, so they keep the defaults above: -1 for id_ot and
                ' indice, and "" for text fields.
                If Not IsDBNull(entry_hsh.Value) Then
                    If entry_hsh.Key = "id_ot" Then
                        val_id_ot = entry_hsh.Value
                    ElseIf entry_hsh.Key = "cod_ot" Then
                        val_cod_ot = entry_hsh.Value
                    ElseIf entry_hsh.Key = "indice" Then
                        val_cont2_cod_ot = entry_hsh.Value
                    ElseIf entry_hsh.Key = "ot_tnp" Then
                        val_ot_tnp = entry_hsh.Value
                    ElseIf entry_hsh.Key = "numero_tnp" Then
                        val_numero_tnp = entry_hsh.Value
                    ElseIf entry_hsh.Key = "cod_ot_tnp_t_estado" Then
                        val_cod_ot_tnp_t_estado = entry_hsh.Value
                    ElseIf entry_hsh.Key = "descripcion" Then
                        val_descripcion = entry_hsh.Value
                    ElseIf entry_hsh.Key = "tag" Then
                        val_tag = entry_hsh.Value
                    ElseIf entry_hsh.Key = "supervisor" Then
                        val_supervisor = entry_hsh.Value
                    ElseIf entry_hsh.Key = "cod_supervisor" Then
                        val_cod_supervisor = entry_hsh.Value
                    ElseIf entry_hsh.Key = "id_tipo_not" Then
                        val_id_tipo_not = entry_hsh.Value
                    ElseIf entry_hsh.Key = "tipo_not" Then
                        val_tipo_not = entry_hsh.Value
                    ElseIf entry_hsh.Key = "subwin" Then
                        val_subwin = entry_hsh.Value
                    End If

                End If
            Next

            Dim gb_cabecera_tlp_ot As New GroupBox
            ' The title reads "(ot_tnp) cod_ot-indice", for example "(Ot) 4500-2". The box's name
            ' carries the OT id.
            gb_cabecera_tlp_ot = fn.crear_groupbox_generico("gb_cabecera_ot_control_economico_" & val_id_ot, "(" & val_ot_tnp & ") " & val_cod_ot & "-" & val_cont2_cod_ot, val_id_ot)
            gb_cabecera_tlp_ot.Font = New Font("", 8, FontStyle.Bold)
            Dim tlp_cabecera_ot_ce As New TableLayoutPanel
            ' A 4×5 header grid of alternating label/value columns. The description box spans all
            ' four columns of rows 3–4.
            tlp_cabecera_ot_ce = fn.crear_tlp(4, 5, "tlp_cabecera_ot_control_economico_" & val_id_ot, 0)


            Dim lb_tag As New Label
            Dim lb_cod_t_estado As New Label
            Dim lb_tipo_not As New Label
            Dim lb_id_ot As New Label
            Dim lb_estado_tnp As New Label
            Dim lb_cod_supervisor As New Label
            Dim lb_supervisor As New Label
            Dim lb_subwin As New Label

            lb_subwin = fn.crear_cuadro_herramienta(4, "lb_subwin", "Subwin", 0, 1)
            lb_tipo_not = fn.crear_cuadro_herramienta(4, "lb_id_tipo_not", "Clas. Cliente", 0, 1)
            lb_supervisor = fn.crear_cuadro_herramienta(4, "lb_nombre_supervisor", "Nombre Supervisor", 0, 1)
            lb_estado_tnp = fn.crear_cuadro_herramienta(4, "lb_estado_tnp", "Estado Tnp", 0, 1)
            lb_cod_supervisor = fn.crear_cuadro_herramienta(4, "lb_rp_supervisor", "Rp Superv.", 0, 1)
            lb_tag = fn.crear_cuadro_herramienta(4, "lb_tag", "Equipo", 0, 1)
            lb_id_ot = fn.crear_cuadro_herramienta(4, "lb_ot", "Num. Ot", 0, 1)
            lb_cod_t_estado = fn.crear_cuadro_herramienta(4, "lb_num_tnp", "Número Tnp", 0, 1)

            Dim tb_descripcion As New TextBox
            Dim tb_tag As New TextBox
            Dim tb_cod_ot_tnp_t_estado As New TextBox
            Dim tb_tipo_not As New TextBox
            Dim tb_id_ot As New TextBox
            Dim tb_estado_tnp As New TextBox
            Dim tb_cod_supervisor As New TextBox
            Dim tb_supervisor As New TextBox
            Dim tb_subwin As New TextBox

            tb_tipo_not = fn.crear_cuadro_herramienta(2, "tb_id_tipo_not", "", val_id_tipo_not, 1)
            tb_tipo_not.Text = val_tipo_not
            tb_subwin = fn.crear_cuadro_herramienta(2, "tb_subwin", "", val_id_tipo_not, 1)
            tb_subwin.Text = val_subwin
            tb_supervisor = fn.crear_cuadro_herramienta(2, "tb_nombre_supervisor", "", "", 1)
            tb_supervisor.Text = val_supervisor
            tb_estado_tnp = fn.crear_cuadro_herramienta(2, "tb_estado_tnp", "", "", 1)
            tb_estado_tnp.Text = val_cod_ot_tnp_t_estado
            tb_cod_supervisor = fn.crear_cuadro_herramienta(2, "tb_rp_supervisor", "", "", 1)
            tb_cod_supervisor.Text = val_cod_supervisor
            tb_tag = fn.crear_cuadro_herramienta(2, "tb_tag", "", "", 1)
            tb_tag.Text = val_tag
            tb_id_ot = fn.crear_cuadro_herramienta(2, "tb_ot", "", "", 1)
            tb_id_ot.Text = val_cod_ot
            tb_cod_ot_tnp_t_estado = fn.crear_cuadro_herramienta(2, "tb_num_tnp", "", "", 1)
            tb_cod_ot_tnp_t_estado.Text = val_numero_tnp
            tb_descripcion = fn.crear_cuadro_herramienta(2, "tb_descripcion", "", "", 1)
            tb_descripcion.Multiline = True
            tb_descripcion.Text = val_descripcion

            ' Double-clicking the "Rp Superv." label calls guardar_datos_clientes_requeridos. It
            ' is the only header element with a handler.
            AddHandler lb_cod_supervisor.MouseDoubleClick, AddressOf Me.guardar_datos_clientes_requeridos

            tlp_cabecera_ot_ce.Controls.Add(lb_cod_supervisor, 2, 0)
            tlp_cabecera_ot_ce.Controls.Add(lb_tag, 0, 1)
            tlp_cabecera_ot_ce.Controls.Add(lb_id_ot, 2, 1)
            tlp_cabecera_ot_ce.Controls.Add(tb_cod_supervisor, 3, 0)
            tlp_cabecera_ot_ce.Controls.Add(tb_tag, 1, 1)
            tlp_cabecera_ot_ce.Controls.Add(tb_id_ot, 3, 1)
            ' Only the exact text "Ot" gets the supervisor, client classification and subwin
            ' labels and a light blue background. Any other value shows the TNP state and number
            ' instead, in sandy brown, with the tipo_not and subwin boxes moved to columns 3 and 2
            ' and no labels.
            If val_ot_tnp = "Ot" Then


                tlp_cabecera_ot_ce.Controls.Add(lb_supervisor, 0, 0)
                tlp_cabecera_ot_ce.Controls.Add(tb_supervisor, 1, 0)
                tlp_cabecera_ot_ce.Controls.Add(tb_descripcion, 0, 3)
                tlp_cabecera_ot_ce.SetColumnSpan(tb_descripcion, 4)
                tlp_cabecera_ot_ce.SetRowSpan(tb_descripcion, 2)
                tlp_cabecera_ot_ce.Controls.Add(lb_tipo_not, 2, 2)
                tlp_cabecera_ot_ce.Controls.Add(tb_tipo_not, 3, 2)
                tlp_cabecera_ot_ce.Controls.Add(lb_subwin, 0, 2)
                tlp_cabecera_ot_ce.Controls.Add(tb_subwin, 1, 2)
                gb_cabecera_tlp_ot.BackColor = Color.LightSkyBlue
            Else

                tlp_cabecera_ot_ce.Controls.Add(lb_estado_tnp, 0, 0)
                tlp_cabecera_ot_ce.Controls.Add(lb_cod_t_estado, 0, 2)
                tlp_cabecera_ot_ce.Controls.Add(tb_estado_tnp, 1, 0)
                tlp_cabecera_ot_ce.Controls.Add(tb_cod_ot_tnp_t_estado, 1, 2)
                tlp_cabecera_ot_ce.Controls.Add(tb_descripcion, 0, 3)
                tlp_cabecera_ot_ce.SetColumnSpan(tb_descripcion, 4)
                tlp_cabecera_ot_ce.SetRowSpan(tb_descripcion, 2)
                tlp_cabecera_ot_ce.Controls.Add(tb_tipo_not, 3, 2)
                tlp_cabecera_ot_ce.Controls.Add(tb_subwin, 2, 2)
                gb_cabecera_tlp_ot.BackColor = Color.SandyBrown
            End If

            '*************************************************************************
            ' Crear un GroupBox para confinar las cantidades y totales de cada OT y horas
            Dim gb_cantidad_importes_totales As New GroupBox
            ' This box sits under the header and holds the estimated and committed quantity boxes,
            ' their totals and the two action buttons.
            gb_cantidad_importes_totales = fn.crear_groupbox_generico("gb_horas_y_columnas_ot_" & val_id_ot, "", val_id_ot)


            gb_cantidad_importes_totales.Padding = New Padding(1, 0, 1, 2)
            gb_cantidad_importes_totales.Margin = New Padding(1, 0, 1, 1)

            ' Crear un TableLayoutPanel para organizar los controles dentro del GroupBox
            Dim tlp_cant_totales As New TableLayoutPanel
            tlp_cant_totales = fn.crear_tlp(4, 4, "tlp_horas_y_columnas_ot_" & val_id_ot, 0)

            ' Establecer el estilo de las columnas y filas
            tlp_cant_totales.ColumnStyles.Clear()
            tlp_cant_totales.RowStyles.Clear()
            ' Widths of 0.22/0.28/0.22/0.28 pair a narrow quantity column with a wider total
            ' column for estimated (0–1) and committed (2–3).
            For i_cant_total = 0 To tlp_cant_totales.ColumnCount - 1
                If i_cant_total = 0 Or i_cant_total = 2 Then
                    tlp_cant_totales.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.22))
                Else
                    tlp_cant_totales.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.28))
                End If
            Next
            For i_cant_total = 0 To tlp_cant_totales.RowCount - 1
                If i_cant_total = 2 Then
                    tlp_cant_totales.RowStyles.Add(New RowStyle(SizeType.Percent, 0.31))
                Else
                    tlp_cant_totales.RowStyles.Add(New ColumnStyle(SizeType.Percent, 0.23))
                End If
            Next
            ' In VB, a Dim without an initializer inside a loop keeps its value from the previous
            ' pass. These variables may still hold the last OT's values until the lookup below
            ' replaces them.
            Dim ot_id_ot As Integer
            Dim total_ot_e As Decimal
            Dim total_ot_c As Decimal
            Dim total_ot_j As Decimal
            ' Any row of an OT carries its full totals thanks to the SQL window, so the scan stops
            ' at the first row whose id_ot matches this OT.
            For col_tot_ot = 0 To lista_asig_total_ot.Count - 1
                Dim hash_cl_total = New Hashtable
                For Each entry_hsh As DictionaryEntry In lista_asig_total_ot(col_tot_ot)
                    If entry_hsh.Key = "id_ot" Then
                        ot_id_ot = entry_hsh.Value
                    ElseIf entry_hsh.Key = "total_ot_e" Then
                        total_ot_e = entry_hsh.Value
                    ElseIf entry_hsh.Key = "total_ot_c" Then
                        total_ot_c = entry_hsh.Value
                    ElseIf entry_hsh.Key = "total_ot_j" Then
                        total_ot_j = entry_hsh.Value
                    ElseIf entry_hsh.Key = "total_ot_j" Then
                        total_ot_j = entry_hsh.Value
                    End If
                Next
                If val_id_ot = ot_id_ot Then
                    Exit For
                End If
            Next
            ' If the scan ended without a match, the variables hold another OT's totals (or 0 when
            ' the list is empty), so they are zeroed. An OT with no lines therefore shows 0.00.
            If val_id_ot <> ot_id_ot Then
                total_ot_e = 0
                total_ot_c = 0
                total_ot_j = 0
            End If

            Dim bt_cod_t As New Button
            Dim bt_cod_c As New Button
            Dim lb_cantidad_ot_e As New Label
            Dim lb_cantidad_ot_c As New Label
            Dim lb_total_ot_e As New Label
            Dim lb_total_ot_c As New Label
            Dim lb_precio_hr_ot_e As New Label
            Dim lb_precio_hr_ot_c As New Label

            bt_cod_t = fn.crear_cuadro_herramienta(5, "bt_estimado", "ESTIMADO", 0, 1)
            bt_cod_t.Font = New Font("arial", 9, FontStyle.Bold)
            ' ESTIMADO reacts to Click. COMPROMETIDO and EJECUTADO are wired to MouseDown instead,
            ' which also fires on right and middle buttons.
            AddHandler bt_cod_t.Click, AddressOf guardar_estimado
            bt_cod_c = fn.crear_cuadro_herramienta(5, "bt_comprometido", "COMPROMETIDO", 0, 1)
            bt_cod_c.Font = New Font("arial", 9, FontStyle.Bold)

            AddHandler bt_cod_c.MouseDown, AddressOf guardar_comprometido
            lb_cantidad_ot_e = fn.crear_cuadro_herramienta(4, "lb_cantidad_est", "Cant.", 0, 1)
            lb_cantidad_ot_c = fn.crear_cuadro_herramienta(4, "lb_cantidad_com", "Cant.", 0, 1)

            lb_total_ot_e = fn.crear_cuadro_herramienta(4, "lb_total_est", "Total", 0, 1)
            lb_total_ot_c = fn.crear_cuadro_herramienta(4, "lb_total_com", "Total", 0, 1)
            lb_precio_hr_ot_e = fn.crear_cuadro_herramienta(4, "lb_precio_hora_est", " €/hcl", 0, 1)
            lb_precio_hr_ot_c = fn.crear_cuadro_herramienta(4, "lb_precio_hora_com", " €/hcl", 0, 1)

            Dim tb_cantidad_ot_e As New TextBox
            Dim tb_cantidad_ot_c As New TextBox
            Dim tb_total_ot_e As New TextBox
            Dim tb_total_ot_c As New TextBox

            ' The quantity boxes in row 0 start empty. Only the totals in row 1 are filled from
            ' the query.
            tb_cantidad_ot_e = fn.crear_cuadro_herramienta(2, "tb_horas_est", "", "", 1)
            tb_cantidad_ot_e.Text = ""
            tb_cantidad_ot_c = fn.crear_cuadro_herramienta(2, "tb_hcl", "", "", 1)
            tb_cantidad_ot_c.Text = ""
            tb_total_ot_e = fn.crear_cuadro_herramienta(2, "tb_total_ot_est", "", "", 0)

            tb_total_ot_e.TextAlign = HorizontalAlignment.Center
            ' Once shown, the total is reset so it cannot carry into the next OT through the
            ' loop-retained variable.
            tb_total_ot_e.Text = Format(total_ot_e, "##,##0.00")
            total_ot_e = 0

            tb_total_ot_c = fn.crear_cuadro_herramienta(2, "tb_total_ot_com", "", "", 0)

            tb_total_ot_c.TextAlign = HorizontalAlignment.Center
            tb_total_ot_c.Text = Format(total_ot_c, "##,##0.00")
            total_ot_c = 0

            tlp_cant_totales.Controls.Add(tb_cantidad_ot_e, 0, 0)
            tlp_cant_totales.Controls.Add(tb_total_ot_e, 0, 1)
            tlp_cant_totales.SetColumnSpan(tb_total_ot_e, 2)
            tlp_cant_totales.Controls.Add(tb_cantidad_ot_c, 2, 0)
            tlp_cant_totales.Controls.Add(tb_total_ot_c, 2, 1)
            tlp_cant_totales.SetColumnSpan(tb_total_ot_c, 2)
            tlp_cant_totales.Controls.Add(bt_cod_t, 0, 2)
            tlp_cant_totales.SetColumnSpan(bt_cod_t, 2)
            tlp_cant_totales.Controls.Add(bt_cod_c, 2, 2)
            tlp_cant_totales.SetColumnSpan(bt_cod_c, 2)

            tlp_cant_totales.Controls.Add(lb_cantidad_ot_e, 0, 3)
            tlp_cant_totales.Controls.Add(lb_total_ot_e, 1, 3)
            tlp_cant_totales.Controls.Add(lb_cantidad_ot_c, 2, 3)
            tlp_cant_totales.Controls.Add(lb_total_ot_c, 3, 3)

            tlp_cant_totales.Controls.Add(lb_precio_hr_ot_e, 1, 0)
            tlp_cant_totales.Controls.Add(lb_precio_hr_ot_c, 3, 0)
            '*******************************************************************
            '*****************Crear Groupbox para subdividir operari mea********
            ' Crear un GroupBox para confinar las cantidades y totales de cada OT y horas
            Dim gb_cant_tot_ot_solvirel As New GroupBox
            ' A second, light green block holds the executed values for the same OT. It is placed
            ' in the third column of the OT's block.
            gb_cant_tot_ot_solvirel = fn.crear_groupbox_generico("gb_horas_y_columnas_ot_solvirel_" & val_id_ot, "", val_id_ot)


            gb_cant_tot_ot_solvirel.Padding = New Padding(1, 0, 1, 2)
            gb_cant_tot_ot_solvirel.Margin = New Padding(1, 0, 1, 2)
            gb_cant_tot_ot_solvirel.BackColor = Color.LightGreen

            ' Crear un TableLayoutPanel para organizar los controles dentro del GroupBox
            Dim tlp_cant_tot_ot_solvirel As New TableLayoutPanel
            tlp_cant_tot_ot_solvirel = fn.crear_tlp(2, 4, "tlp_horas_y_columnas_ot_solvirel_" & val_id_ot, 0)

            ' Establecer el estilo de las columnas y filas
            tlp_cant_tot_ot_solvirel.ColumnStyles.Clear()
            tlp_cant_tot_ot_solvirel.RowStyles.Clear()
            ' The grid has only two columns, so only the 0.22 and 0.28 branches take effect.
            For i_cant_total = 0 To tlp_cant_tot_ot_solvirel.ColumnCount - 1
                If i_cant_total = 0 Or i_cant_total = 2 Then
                    tlp_cant_tot_ot_solvirel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.22))
                Else
                    tlp_cant_tot_ot_solvirel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.28))
                End If
            Next
            For i_cant_total = 0 To tlp_cant_tot_ot_solvirel.RowCount - 1
                If i_cant_total = 2 Then
                    tlp_cant_tot_ot_solvirel.RowStyles.Add(New RowStyle(SizeType.Percent, 0.31))
                Else
                    tlp_cant_tot_ot_solvirel.RowStyles.Add(New ColumnStyle(SizeType.Percent, 0.23))
                End If
            Next

            Dim bt_cod_j As New Button
            Dim lb_cantidad_ot_j As New Label
            Dim lb_total_ot_j As New Label
            Dim lb_precio_hr_ot_j As New Label




            bt_cod_j = fn.crear_cuadro_herramienta(5, "bt_ejecutado", "EJECUTADO", 0, 1)
            bt_cod_j.Font = New Font("arial", 9, FontStyle.Bold)
            AddHandler bt_cod_j.MouseDown, AddressOf guardar_ejecutado
            lb_cantidad_ot_j = fn.crear_cuadro_herramienta(4, "lb_cantidad_eje", "Cant.", 0, 1)
            lb_total_ot_j = fn.crear_cuadro_herramienta(4, "lb_total_eje", "Total", 0, 1)
            lb_precio_hr_ot_j = fn.crear_cuadro_herramienta(4, "lb_precio_hora_eje", " €/hr", 0, 1)


            Dim tb_cantidad_ot_j As New TextBox
            Dim tb_total_ot_j As New TextBox
            tb_cantidad_ot_j = fn.crear_cuadro_herramienta(2, "tb_hr", "", "", 0)
            ' The hours value comes from a separate query that cl_c.horas_cliente_ot builds from
            ' the header box's Tag. It is read from its HCL column.
            tb_cantidad_ot_j.Text = fn.Consulta_string(cl_c.horas_cliente_ot(gb_cabecera_tlp_ot.Tag), "HCL")

            tb_total_ot_j = fn.crear_cuadro_herramienta(2, "tb_precio_hr", "", "", 0)

            tb_total_ot_j.TextAlign = HorizontalAlignment.Center
            ' The executed total comes from the window sum over SUM(c_ejecutado) × price for this
            ' OT.
            tb_total_ot_j.Text = Format(total_ot_j, "##,##0.00")
            total_ot_j = 0

            tlp_cant_tot_ot_solvirel.Controls.Add(tb_cantidad_ot_j, 0, 0)
            tlp_cant_tot_ot_solvirel.Controls.Add(tb_total_ot_j, 0, 1)
            tlp_cant_tot_ot_solvirel.SetColumnSpan(tb_total_ot_j, 2)
            tlp_cant_tot_ot_solvirel.Controls.Add(bt_cod_j, 0, 2)
            tlp_cant_tot_ot_solvirel.SetColumnSpan(bt_cod_j, 2)

            tlp_cant_tot_ot_solvirel.Controls.Add(lb_cantidad_ot_j, 0, 3)
            tlp_cant_tot_ot_solvirel.Controls.Add(lb_total_ot_j, 1, 3)

            tlp_cant_tot_ot_solvirel.Controls.Add(lb_precio_hr_ot_j, 1, 0)
            '*******************************************************************
            '*************Groupbox y Tlp con las lineas de cada OT******************
            Dim gb_lineas_ot As New GroupBox
            gb_lineas_ot = fn.crear_groupbox_generico("gb_lineas_ot_" & val_id_ot, "", val_id_ot)

            Dim tlp_lineas_ot As New TableLayoutPanel
            ' Same row count and 30 px rows as the price-line panel, so row indexes line up
            ' between the two.
            tlp_lineas_ot = fn.crear_tlp(4, lista_lineas_preciario.Count + 2, "tlp_lineas_ot_" & val_id_ot, 1)

            tlp_lineas_ot.Tag = "scroll"

            AddHandler tlp_lineas_ot.Scroll, AddressOf mover_scroll_tlp
            AddHandler tlp_lineas_ot.MouseWheel, AddressOf mover_scroll_tlp_mousewheel

            tlp_lineas_ot.RowStyles.Clear()
            For row_gd_ot = 0 To tlp_lineas_ot.RowCount - 1
                tlp_lineas_ot.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
            Next
            tlp_lineas_ot.ColumnStyles.Clear()
            For col_gd_ot = 0 To tlp_lineas_ot.ColumnCount - 1
                If col_gd_ot = 0 Then
                    tlp_lineas_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.44))
                Else
                    tlp_lineas_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.56))
                End If
            Next

            ' The row is looked up fresh for each entry, so this counter only serves as a fallback
            ' when no matching label exists.
            conta_filas_preciario = 0
            ' Comments are collected from every entry, not only this OT's, by prepending each with
            ' a comma. The text box therefore ends with comments from all OTs.
            Dim str_comen As String = ""
            For Each hsh As Hashtable In lista_lineas_preciario2
                Dim val_id_preciario As String = ""
                Dim val_id_ot_linea As String = ""
                Dim val_Cant_e As String = ""
                Dim val_Total_e As String = ""
                Dim val_Cant_c As String = ""
                Dim val_Total_c As String = ""

                For Each entry_hsh As DictionaryEntry In hsh
                    If entry_hsh.Key = "id_preciario" Then
                        val_id_preciario = entry_hsh.Value
                    ElseIf entry_hsh.Key = "id_ot" Then
                        val_id_ot_linea = entry_hsh.Value
                    ElseIf entry_hsh.Key = "Cant_e" Then
                        val_Cant_e = entry_hsh.Value
                    ElseIf entry_hsh.Key = "Total_e" Then
                        val_Total_e = entry_hsh.Value
                    ElseIf entry_hsh.Key = "Cant_c" Then
                        val_Cant_c = entry_hsh.Value
                    ElseIf entry_hsh.Key = "Total_c" Then
                        val_Total_c = entry_hsh.Value
                    ElseIf entry_hsh.Key = "comentario" Then
                        str_comen = entry_hsh.Value & "," & str_comen
                    End If
                Next
                ' Finds the label named linea_<id_preciario> in the left panel. Its row becomes
                ' the row for this OT's cells, so quantities sit next to their price line.
                For Each label_linea As Control In fn.ObtenerControles(Of Label)(tlp_lineas_preciario)
                    If label_linea.Name = "linea_" & val_id_preciario Then
                        Dim pos As TableLayoutPanelCellPosition = tlp_lineas_preciario.GetPositionFromControl(label_linea)
                        conta_filas_preciario = pos.Row
                    End If
                Next
                ' Only entries belonging to the OT being built add cells. The comparison converts
                ' the stored id text to Double.
                If val_id_ot = CDbl(val_id_ot_linea) Then
                    Dim tb_cant_e As New TextBox
                    Dim tb_cant_c As New TextBox
                    Dim lb_tot_e As New Label
                    Dim lb_tot_c As New Label

                    ' Names embed both the line and the OT id
                    ' (tb_cantidad_est_<id_preciario>_<id_ot>), which makes each cell name unique
                    ' across all OT grids. Click and LostFocus go to the shared selection
                    ' handlers.
                    tb_cant_e = fn.crear_cuadro_herramienta(2, "tb_cantidad_est_" & val_id_preciario & "_" & val_id_ot, Format(CDec(val_Cant_e), "##,##0.00"), "", 1)
                    AddHandler tb_cant_e.Click, AddressOf seleccionar_textbox_cantidad
                    AddHandler tb_cant_e.LostFocus, AddressOf des_seleccionar_textbox_cantidad
                    tb_cant_c = fn.crear_cuadro_herramienta(2, "tb_cantidad_com_" & val_id_preciario & "_" & val_id_ot, Format(CDec(val_Cant_c), "##,##0.00"), "", 1)
                    AddHandler tb_cant_c.Click, AddressOf seleccionar_textbox_cantidad
                    AddHandler tb_cant_c.LostFocus, AddressOf des_seleccionar_textbox_cantidad
                    ' The totals are Labels with a tb_ prefix in their names. They show quantity ×
                    ' unit price as computed by the query.
                    lb_tot_e = fn.crear_cuadro_herramienta(4, "tb_total_est_" & val_id_preciario & "_" & val_id_ot, Format(CDec(val_Total_e), "##,##0.00"), "", 0)
                    lb_tot_e.TextAlign = ContentAlignment.TopCenter

                    lb_tot_c = fn.crear_cuadro_herramienta(4, "tb_total_com_" & val_id_preciario & "_" & val_id_ot, Format(CDec(val_Total_c), "##,##0.00"), "", 0)

                    lb_tot_c.TextAlign = ContentAlignment.TopCenter


                    tlp_lineas_ot.Controls.Add(tb_cant_e, 0, conta_filas_preciario)

                    tlp_lineas_ot.Controls.Add(lb_tot_e, 1, conta_filas_preciario)

                    tlp_lineas_ot.Controls.Add(tb_cant_c, 2, conta_filas_preciario)

                    tlp_lineas_ot.Controls.Add(lb_tot_c, 3, conta_filas_preciario)

                    conta_filas_preciario = conta_filas_preciario + 1

                End If
            Next
            '**********************************************************************************************
            Dim gb_lineas_ot_solvirel As New GroupBox
            gb_lineas_ot_solvirel = fn.crear_groupbox_generico("gb_lineas_ot_solvirel_" & val_id_ot, "", val_id_ot)
            gb_lineas_ot_solvirel.BackColor = Color.LightGreen

            Dim tlp_lineas_ot_solvirel As New TableLayoutPanel
            tlp_lineas_ot_solvirel = fn.crear_tlp(2, lista_lineas_preciario.Count + 2, "tlp_lineas_ot_solvirel_" & val_id_ot, 1)

            tlp_lineas_ot_solvirel.Tag = "scroll"

            AddHandler tlp_lineas_ot_solvirel.Scroll, AddressOf mover_scroll_tlp
            AddHandler tlp_lineas_ot_solvirel.MouseWheel, AddressOf mover_scroll_tlp_mousewheel

            tlp_lineas_ot_solvirel.RowStyles.Clear()
            For row_gd_ot = 0 To tlp_lineas_ot_solvirel.RowCount - 1
                tlp_lineas_ot_solvirel.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
            Next
            tlp_lineas_ot_solvirel.ColumnStyles.Clear()
            For col_gd_ot = 0 To tlp_lineas_ot_solvirel.ColumnCount - 1
                If col_gd_ot = 0 Then
                    tlp_lineas_ot_solvirel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.44))
                Else
                    tlp_lineas_ot_solvirel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.56))
                End If
            Next

            conta_filas_preciario = 0
            ' Same alignment pass as above for executed quantities, into the two-column green
            ' grid. No comments are collected here.
            For Each hsh2 As Hashtable In lista_lineas_preciario2
                Dim val_id_preciario As String = ""
                Dim val_id_ot_linea As String = ""
                Dim val_Cant_j As String = ""
                Dim val_Total_j As String = ""

                For Each entry_hsh As DictionaryEntry In hsh2
                    If entry_hsh.Key = "id_preciario" Then
                        val_id_preciario = entry_hsh.Value
                    ElseIf entry_hsh.Key = "id_ot" Then
                        val_id_ot_linea = entry_hsh.Value
                    ElseIf entry_hsh.Key = "Cant_j" Then
                        val_Cant_j = entry_hsh.Value
                    ElseIf entry_hsh.Key = "Total_j" Then
                        val_Total_j = entry_hsh.Value

                    End If
                Next
                For Each label_linea As Control In fn.ObtenerControles(Of Label)(tlp_lineas_preciario)
                    If label_linea.Name = "linea_" & val_id_preciario Then
                        Dim pos As TableLayoutPanelCellPosition = tlp_lineas_preciario.GetPositionFromControl(label_linea)
                        conta_filas_preciario = pos.Row
                    End If
                Next

                If val_id_ot = CDbl(val_id_ot_linea) Then
                    Dim tb_cant_j As New TextBox
                    Dim lb_tot_j As New Label
                    tb_cant_j = fn.crear_cuadro_herramienta(2, "tb_cantidad_eje_" & val_id_preciario & "_" & val_id_ot, Format(CDec(val_Cant_j), "##,##0.00"), "", 1)
                    AddHandler tb_cant_j.Click, AddressOf seleccionar_textbox_cantidad
                    AddHandler tb_cant_j.LostFocus, AddressOf des_seleccionar_textbox_cantidad
                    ' The executed total label is named tb_total_eje<id_preciario>_<id_ot>, with
                    ' no separator after eje.
                    lb_tot_j = fn.crear_cuadro_herramienta(4, "tb_total_eje" & val_id_preciario & "_" & val_id_ot, Format(CDec(val_Total_j), "##,##0.00"), "", 1)

                    lb_tot_j.TextAlign = ContentAlignment.TopCenter

                    tlp_lineas_ot_solvirel.Controls.Add(tb_cant_j, 0, conta_filas_preciario)

                    tlp_lineas_ot_solvirel.Controls.Add(lb_tot_j, 1, conta_filas_preciario)


                    conta_filas_preciario = conta_filas_preciario + 1

                End If
            Next
            ' Written once per OT. Since str_comen is rebuilt from all entries each time, the
            ' final text is the same whichever OT runs last.
            tb_comentarios_ejecutado.Text = str_comen

            ' Add the GroupBox to the main layout panel
            gb_cabecera_tlp_ot.Controls.Add(tlp_cabecera_ot_ce)
            ' The header spans the OT's three columns over rows 0–2.
            t_layout.Controls.Add(gb_cabecera_tlp_ot, col_gb_ot, 0)
            t_layout.SetColumnSpan(gb_cabecera_tlp_ot, 3)
            t_layout.SetRowSpan(gb_cabecera_tlp_ot, 3)



            gb_cantidad_importes_totales.Controls.Add(tlp_cant_totales)

            ' Add the GroupBox to the main layout panel
            t_layout.Controls.Add(gb_cantidad_importes_totales, col_gb_ot, 3)
            ' Estimated and committed totals take the first two OT columns in rows 3–4. The green
            ' executed block takes the third.
            t_layout.SetColumnSpan(gb_cantidad_importes_totales, 2)
            t_layout.SetRowSpan(gb_cantidad_importes_totales, 2)


            gb_cant_tot_ot_solvirel.Controls.Add(tlp_cant_tot_ot_solvirel)

            ' Add the GroupBox to the main layout panel
            t_layout.Controls.Add(gb_cant_tot_ot_solvirel, col_gb_ot + 2, 3)
            t_layout.SetColumnSpan(gb_cant_tot_ot_solvirel, 1)
            t_layout.SetRowSpan(gb_cant_tot_ot_solvirel, 2)

            gb_lineas_ot.Controls.Add(tlp_lineas_ot)

            ' Add the GroupBox to the main layout panel
            t_layout.Controls.Add(gb_lineas_ot, col_gb_ot, 5)
            ' The line grid spans the first two OT columns over rows 5–14, level with the
            ' price-line panel.
            t_layout.SetColumnSpan(gb_lineas_ot, 2)
            t_layout.SetRowSpan(gb_lineas_ot, 10)


            gb_lineas_ot_solvirel.Controls.Add(tlp_lineas_ot_solvirel)

            ' Add the GroupBox to the main layout panel
            t_layout.Controls.Add(gb_lineas_ot_solvirel, col_gb_ot + 2, 5)
            ' The executed line grid takes the third OT column in rows 5–14.
            t_layout.SetColumnSpan(gb_lineas_ot_solvirel, 1)
            t_layout.SetRowSpan(gb_lineas_ot_solvirel, 10)
            ' With two OTs, blocks occupy columns 3–5 and 6–8; in a 15-column layout, columns 9–14
            ' stay empty.
            col_gb_ot = col_gb_ot + 3
        Next
        ' The hidden comments box shares rows 0–2 of columns 0–2 with no other control.
        t_layout.Controls.Add(gb_comentarios, 0, 0)
        t_layout.SetColumnSpan(gb_comentarios, 3)
        t_layout.SetRowSpan(gb_comentarios, 3)

        gb_lineas_preciario.Controls.Add(tlp_lineas_preciario)
        ' The price-line panel fills columns 0–2 of rows 5–14, aligned with the line grids of
        ' every OT.
        t_layout.Controls.Add(gb_lineas_preciario, 0, 5)
        t_layout.SetColumnSpan(gb_lineas_preciario, 3)
        t_layout.SetRowSpan(gb_lineas_preciario, 10)


        gb_control_economico.Controls.Add(t_layout)

        ' The panel is returned to the caller and is not added to tlp_control_economico here.
        rellenar_gb_control_economico = gb_control_economico
    End Function
End Class
