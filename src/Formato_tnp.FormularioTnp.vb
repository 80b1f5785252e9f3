' Builds the layout of a TNP sheet (TRABAJO NO PLANIFICADO, unplanned work) in code and returns it
' as a group box without showing it. crear_gb_formulario asks the Funciones helper for each label,
' text box, panel and the grid; the helper is created from the form's _asunto, _auth_id and
' _id_cliente fields. The controls are grouped into small TableLayoutPanels for the header fields,
' description, line captions, totals and signatures. Those panels are then placed by cell and span
' in one 10-column by 25-row outer panel that fills the group box. The line grid takes its columns
' from a DataTable turned into a list of Hashtables, and nothing here fills the fields or the
' grid.
Partial Public Class Formato_tnp
    Inherits System.Windows.Forms.Form

    Public Function crear_gb_formulario() As GroupBox
        ' Every control below comes from this Funciones instance rather than being created
        ' directly, so its defaults are whatever that helper applies before the properties set
        ' here.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)


        Dim gb_formulario As New GroupBox


        ' The returned container comes from this call, which sets only the title and descriptive
        ' text; the layout panel is added to it as the last step of the method.
        gb_formulario = f.crear_groupbox_generico("gb_formulario", "Formulario TNP Norravex", "Muestra el modelo de TNP de paradas en Norravex Puertollano")

        Dim tlp_formulario As New TableLayoutPanel

        tlp_formulario.Location = New System.Drawing.Point(1, 1)
        tlp_formulario.Name = "tlp_formulario"

        ' Every section below is positioned by a (column, row) cell plus column and row spans in
        ' this 10 by 25 grid, so changing these counts shifts every placement at the end of the
        ' method.
        tlp_formulario.ColumnCount = 10
        tlp_formulario.RowCount = 25

        tlp_formulario.AutoSize = True
        tlp_formulario.AutoSizeMode = AutoSizeMode.GrowAndShrink


        ' Percent styles act as relative weights: each of the 25 rows gets 1/25 = 0.04 and, being
        ' equal, takes the same share of the height; the 10 columns likewise get 0.1 each.
        For Filas As Integer = 0 To tlp_formulario.RowCount - 1
            tlp_formulario.RowStyles.Add(
                   New RowStyle(SizeType.Percent, 1 / tlp_formulario.RowCount)
       )

        Next Filas

        For columnas As Integer = 0 To tlp_formulario.ColumnCount - 1

            tlp_formulario.ColumnStyles.Add(
                    New ColumnStyle(SizeType.Percent, 1 / tlp_formulario.ColumnCount)
        )

        Next columnas


        ' Dock Fill makes the panel follow the group box's client area, and the equal percentage
        ' rows and columns then scale with it.
        tlp_formulario.Dock = DockStyle.Fill


        Dim bt_titulo As New Button
        ' The colours, zero margin and padding, flat style and bold font set after this call
        ' override whatever the helper gave the button.
        bt_titulo = f.crear_cuadro_herramienta(5, "bt_titulo", "TRABAJO NO PLANIFICADO", "", 1)

        bt_titulo.BackColor = Color.DeepSkyBlue
        bt_titulo.ForeColor = Color.White
        bt_titulo.Margin = New Padding(0)
        bt_titulo.Padding = New Padding(0)
        bt_titulo.FlatStyle = FlatStyle.Standard
        bt_titulo.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)

        Dim tlp_num_tnp As New TableLayoutPanel
        ' Controls.Add takes (control, column, row), so the two captions fill column 0 and their
        ' text boxes sit in column 1 on the same rows.
        tlp_num_tnp = f.crear_tlp(2, 2, "tlp_num_tnp", 1)

        Dim lb_num_tnp As New Label
        lb_num_tnp = f.crear_cuadro_herramienta(4, "lb_num_tnp", "Nº TNP", "", 1)
        lb_num_tnp.BackColor = Color.DodgerBlue

        Dim lb_fecha As New Label
        lb_fecha = f.crear_cuadro_herramienta(4, "lb_fecha", "Fecha Trabajo", "", 1)
        lb_fecha.BackColor = Color.DodgerBlue

        Dim tb_num_tnp As New TextBox
        tb_num_tnp = f.crear_cuadro_herramienta(2, "tb_num_tnp", "", "", 1)

        Dim tb_fecha_trabaj As New TextBox
        tb_fecha_trabaj = f.crear_cuadro_herramienta(2, "tb_fecha_trabaj", "", "", 1)

        tlp_num_tnp.Controls.Add(lb_num_tnp, 0, 0)
        tlp_num_tnp.Controls.Add(lb_fecha, 0, 1)
        tlp_num_tnp.Controls.Add(tb_num_tnp, 1, 0)
        tlp_num_tnp.Controls.Add(tb_fecha_trabaj, 1, 1)

        Dim tlp_contrato As New TableLayoutPanel
        ' Same caption-left, text-box-right pattern over three rows, for contract, contractor and
        ' OT.
        tlp_contrato = f.crear_tlp(2, 3, "tlp_contrato", 1)

        Dim lb_contrato As New Label
        lb_contrato = f.crear_cuadro_herramienta(4, "lb_contrato", "Contrato", "", 1)
        lb_contrato.BackColor = Color.DodgerBlue

        Dim lb_contratista As New Label
        lb_contratista = f.crear_cuadro_herramienta(4, "lb_contratista", "Contratista", "", 1)
        lb_contratista.BackColor = Color.DodgerBlue

        Dim lb_ot_tnp As New Label
        lb_ot_tnp = f.crear_cuadro_herramienta(4, "lb_ot_tnp", "OT", "", 1)
        lb_ot_tnp.BackColor = Color.DodgerBlue

        Dim tb_contrato As New TextBox
        tb_contrato = f.crear_cuadro_herramienta(2, "tb_contrato", "", "", 1)

        Dim tb_contratista As New TextBox
        tb_contratista = f.crear_cuadro_herramienta(2, "tb_contratista", "", "", 1)

        Dim tb_ot_tnp As New TextBox
        tb_ot_tnp = f.crear_cuadro_herramienta(2, "tb_ot_tnp", "", "", 1)

        tlp_contrato.Controls.Add(lb_contrato, 0, 0)
        tlp_contrato.Controls.Add(lb_contratista, 0, 1)
        tlp_contrato.Controls.Add(lb_ot_tnp, 0, 2)
        tlp_contrato.Controls.Add(tb_contrato, 1, 0)
        tlp_contrato.Controls.Add(tb_contratista, 1, 1)
        tlp_contrato.Controls.Add(tb_ot_tnp, 1, 2)

        Dim tlp_descripcion As New TableLayoutPanel
        ' Single column, with the heading in row 0 and the free-text box in row 1.
        tlp_descripcion = f.crear_tlp(1, 2, "tlp_descripcion", 1)

        Dim lb_descripcion As New Label
        lb_descripcion = f.crear_cuadro_herramienta(4, "lb_descripcion", "DESCRIPCION", "", 1)
        lb_descripcion.BackColor = Color.DeepSkyBlue
        lb_descripcion.ForeColor = Color.White
        lb_descripcion.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)

        Dim tb_descripcion As New TextBox
        tb_descripcion = f.crear_cuadro_herramienta(2, "tb_descripcion", "", "", 1)
        ' Multiline is needed for a text box to be taller than one text line, so the box can use
        ' the full height of its row.
        tb_descripcion.Multiline = True

        tlp_descripcion.Controls.Add(lb_descripcion, 0, 0)
        tlp_descripcion.Controls.Add(tb_descripcion, 0, 1)

        Dim tlp_encabezado_lineas As New TableLayoutPanel
        ' Header strip for the line grid: row 0 holds a title stretched over all six columns, and
        ' row 1 holds one caption per visible grid column.
        tlp_encabezado_lineas = f.crear_tlp(6, 2, "tlp_encabezado_lineas", 1)

        ' ColumnStyles are matched to columns by index, so any styles already present would keep
        ' governing columns 0 to 5 if the new ones were only appended.
        tlp_encabezado_lineas.ColumnStyles.Clear()

        For Columnas As Integer = 0 To tlp_encabezado_lineas.ColumnCount - 1

            ' The weights sum to 1: about 0.0724 each for Línea, Ud and Cantidad, 0.4795 for
            ' Denominación, 0.1487 for Precio Unitario and 0.1546 for Importe. Changing one
            ' without rebalancing the others moves every caption relative to the grid below.
            If Columnas = 0 Or Columnas = 2 Or Columnas = 3 Then
                tlp_encabezado_lineas.ColumnStyles.Add(
                        New ColumnStyle(SizeType.Percent, 0.072407044F)
                    )

            ElseIf Columnas = 1 Then
                tlp_encabezado_lineas.ColumnStyles.Add(
                       New ColumnStyle(SizeType.Percent, 0.47945204F)
                   )

            ElseIf Columnas = 4 Then
                tlp_encabezado_lineas.ColumnStyles.Add(
                       New ColumnStyle(SizeType.Percent, 0.14872798F)
                   )
            ElseIf Columnas = 5 Then
                tlp_encabezado_lineas.ColumnStyles.Add(
                       New ColumnStyle(SizeType.Percent, 0.15459883F)
                   )


            End If
        Next Columnas


        Dim lb_titulo_descripcion_lineas As New Label
        lb_titulo_descripcion_lineas = f.crear_cuadro_herramienta(4, "lb_descripcion", "DESGLOSE DE LOS TRABAJOS", "", 1)
        lb_titulo_descripcion_lineas.BackColor = Color.DeepSkyBlue
        lb_titulo_descripcion_lineas.ForeColor = Color.White
        lb_titulo_descripcion_lineas.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)

        Dim lb_linea As New Label
        lb_linea = f.crear_cuadro_herramienta(4, "lb_linea", "Línea", "", 1)

        Dim lb_denominacion As New Label
        lb_denominacion = f.crear_cuadro_herramienta(4, "lb_denominacion", "Denominación", "", 1)

        Dim lb_ud As New Label
        lb_ud = f.crear_cuadro_herramienta(4, "lb_ud", "Ud", "", 1)

        Dim lb_cantidad As New Label
        lb_cantidad = f.crear_cuadro_herramienta(4, "lb_cantidad", "Cantidad", "", 1)

        Dim lb_precio_unitario As New Label
        lb_precio_unitario = f.crear_cuadro_herramienta(4, "lb_precio_unitario", "Precio Unitario", "", 1)

        Dim lb_importe As New Label
        lb_importe = f.crear_cuadro_herramienta(4, "lb_importe", "Importe", "", 1)

        tlp_encabezado_lineas.Controls.Add(lb_titulo_descripcion_lineas, 0, 0)
        tlp_encabezado_lineas.SetColumnSpan(lb_titulo_descripcion_lineas, 6)

        ' Captions go in row 1 in the same left-to-right order as the grid's column definitions
        ' further down, because the grid hides its own headers and these labels serve in their
        ' place.
        tlp_encabezado_lineas.Controls.Add(lb_linea, 0, 1)
        tlp_encabezado_lineas.Controls.Add(lb_denominacion, 1, 1)
        tlp_encabezado_lineas.Controls.Add(lb_ud, 2, 1)
        tlp_encabezado_lineas.Controls.Add(lb_cantidad, 3, 1)
        tlp_encabezado_lineas.Controls.Add(lb_precio_unitario, 4, 1)
        tlp_encabezado_lineas.Controls.Add(lb_importe, 5, 1)

        '——— 1.  Definimos las columnas por orden
        Dim dt_columnas = New DataTable
        ' One schema row per grid column: name, fill weight, width ("with"), read-only, visible,
        ' autosize mode and resizable. Columns added by name only are String columns, so every
        ' value here is stored as text.
        dt_columnas.Columns.Add("name")
        dt_columnas.Columns.Add("fillweight")
        dt_columnas.Columns.Add("with")
        dt_columnas.Columns.Add("readonly")
        dt_columnas.Columns.Add("visible")
        dt_columnas.Columns.Add("autosizemode")
        dt_columnas.Columns.Add("resizable")

        ' Row order is column order. The six Fill rows have weights adding up to
        ' 98+575+100+100+187.5+187.5 = 1248, and denominacion's 575 is about 46 % of that, close
        ' to the 0.4795 its caption gets above.
        dt_columnas.Rows.Add("linea", "98", "43", "1", "0", "Fill", "1")
        dt_columnas.Rows.Add("denominacion", "575", "255", "0", "0", "Fill", "0")
        dt_columnas.Rows.Add("ud", "100", "44", "0", "0", "Fill", "0")
        dt_columnas.Rows.Add("cantidad", "100", "44", "1", "0", "Fill", "1")
        dt_columnas.Rows.Add("precio_unitario", "187,5", "83", "0", "0", "Fill", "0")
        dt_columnas.Rows.Add("importe", "187,5", "83", "0", "0", "Fill", "0")
        ' id_linea and clasificacion_linea are the only rows with "1" under visible and "NotSet"
        ' as autosize mode; being last, they do not shift the positions of the six visible
        ' columns.
        dt_columnas.Rows.Add("id_linea", "100", "100", "0", "1", "NotSet", "1")
        dt_columnas.Rows.Add("clasificacion_linea", "100", "100", "0", "1", "NotSet", "1")


        '——— 4.  Convertimos a lista de HASTable
        Dim lista_columnas As New List(Of Hashtable)

        ' Each schema row becomes its own one-row table. Clone copies the column definitions
        ' without rows, the current row's seven values are added, and crear_hashtable_desde_dt
        ' turns that table into one Hashtable; lista_columnas keeps these in definition order.
        For Each fila In dt_columnas.Rows
            Dim dtos_columna = New DataTable
            dtos_columna = dt_columnas.Clone

            ' The fields are copied by index in schema order, so a new schema column must also be
            ' added to this call or it will be left empty in the clone.
            dtos_columna.Rows.Add(
                fila(0), fila(1), fila(2), fila(3), fila(4), fila(5), fila(6)
                )
            Dim hst_columna As New Hashtable
            hst_columna = f.crear_hashtable_desde_dt(dtos_columna)

            lista_columnas.Add(hst_columna)

        Next fila

        Dim dtg_lineas As New DataGridView
        ' The grid receives the ordered column list and a name; no rows are added anywhere in this
        ' method.
        dtg_lineas = f.crear_datagridview_vacio(lista_columnas, "dtg_lineas", 1)

        ' With both header kinds hidden, the captions in tlp_encabezado_lineas are the only column
        ' titles, and no row-selector column pushes the grid's cells out of line with them.
        dtg_lineas.RowHeadersVisible = False
        dtg_lineas.ColumnHeadersVisible = False


        Dim tlp_sumatorios As New TableLayoutPanel
        ' Totals block of five columns by seven rows; as with the caption strip, its styles are
        ' cleared and replaced one per index.
        tlp_sumatorios = f.crear_tlp(5, 7, "tlp_sumatorios", 1)


        tlp_sumatorios.ColumnStyles.Clear()
        tlp_sumatorios.RowStyles.Clear()

        For Columnas As Integer = 0 To tlp_sumatorios.ColumnCount - 1
            ' The weights 0.35, 0.05, 0.2, 0.15 and 0.25 sum to 1. The hours caption and value use
            ' columns 0 and 1, column 2 is an empty gap, and the amount captions and values use
            ' columns 3 and 4.
            If Columnas = 0 Then
                tlp_sumatorios.ColumnStyles.Add(
                        New ColumnStyle(SizeType.Percent, 0.35F)
                    )

            ElseIf Columnas = 1 Then
                tlp_sumatorios.ColumnStyles.Add(
                       New ColumnStyle(SizeType.Percent, 0.05F)
                   )

            ElseIf Columnas = 2 Then
                tlp_sumatorios.ColumnStyles.Add(
                       New ColumnStyle(SizeType.Percent, 0.2F)
                   )

            ElseIf Columnas = 3 Then
                tlp_sumatorios.ColumnStyles.Add(
                       New ColumnStyle(SizeType.Percent, 0.15F)
                   )

            ElseIf Columnas = 4 Then
                tlp_sumatorios.ColumnStyles.Add(
                       New ColumnStyle(SizeType.Percent, 0.25F)
                   )

            End If
        Next Columnas

        For Filas As Integer = 0 To tlp_sumatorios.RowCount - 1
            ' Rows 1 and 5 get 0.05 and the other five get 0.18, again totalling 1 (5 × 0.18 + 2 ×
            ' 0.05). The thin rows separate the section titles from the figures and the three
            ' subtotals from the total in row 6.
            If Filas = 1 Or Filas = 5 Then
                tlp_sumatorios.RowStyles.Add(
                       New RowStyle(SizeType.Percent, 0.05F)
                   )

            Else
                tlp_sumatorios.RowStyles.Add(
                       New RowStyle(SizeType.Percent, 0.18F)
                   )
            End If

        Next Filas


        Dim lb_titulo_horas As New Label
        lb_titulo_horas = f.crear_cuadro_herramienta(4, "lb_titulo_horas", "HORAS", "", 1)
        lb_titulo_horas.BackColor = Color.DeepSkyBlue
        lb_titulo_horas.ForeColor = Color.White
        lb_titulo_horas.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)

        Dim lb_titulo_importes As New Label
        lb_titulo_importes = f.crear_cuadro_herramienta(4, "lb_titulo_importes", "IMPORTES", "", 1)
        lb_titulo_importes.BackColor = Color.DeepSkyBlue
        lb_titulo_importes.ForeColor = Color.White
        lb_titulo_importes.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)


        Dim lb_horas_trabajo As New Label
        lb_horas_trabajo = f.crear_cuadro_herramienta(4, "lb_horas_trabajo", "Horas de Trabajo", "", 1)
        lb_horas_trabajo.BackColor = Color.DodgerBlue


        Dim lb_materiales As New Label
        lb_materiales = f.crear_cuadro_herramienta(4, "lb_materiales", "Materiales", "", 1)
        lb_materiales.BackColor = Color.DodgerBlue


        Dim lb_medios As New Label
        lb_medios = f.crear_cuadro_herramienta(4, "lb_medios", "Medios", "", 1)
        lb_medios.BackColor = Color.DodgerBlue


        Dim lb_precios As New Label
        lb_precios = f.crear_cuadro_herramienta(4, "lb_precios", "Precios", "", 1)
        lb_precios.BackColor = Color.DodgerBlue

        Dim lb_total_importe As New Label
        lb_total_importe = f.crear_cuadro_herramienta(4, "lb_total_importe", "Total Importe", "", 1)
        lb_total_importe.BackColor = Color.DodgerBlue

        Dim tb_horas_trabajo As New TextBox
        tb_horas_trabajo = f.crear_cuadro_herramienta(2, "tb_horas_trabajo", "", "", 1)

        Dim tb_materiales As New TextBox
        tb_materiales = f.crear_cuadro_herramienta(2, "tb_materiales", "", "", 1)

        Dim tb_medios As New TextBox
        tb_medios = f.crear_cuadro_herramienta(2, "tb_medios", "", "", 1)

        Dim tb_precios As New TextBox
        tb_precios = f.crear_cuadro_herramienta(2, "tb_precios", "", "", 1)

        Dim tb_total_importe As New TextBox
        tb_total_importe = f.crear_cuadro_herramienta(2, "tb_total_importe", "", "", 1)

        tlp_sumatorios.Controls.Add(lb_titulo_horas, 0, 0)
        ' Spans of 2 put HORAS over columns 0-1 and IMPORTES over columns 3-4, leaving gap column
        ' 2 clear.
        tlp_sumatorios.SetColumnSpan(lb_titulo_horas, 2)

        tlp_sumatorios.Controls.Add(lb_titulo_importes, 3, 0)
        tlp_sumatorios.SetColumnSpan(lb_titulo_importes, 2)

        ' The only hours line is in row 2, so rows 3 and 4 on the left stay blank while materials,
        ' means and prices fill rows 2 to 4 on the right.
        tlp_sumatorios.Controls.Add(lb_horas_trabajo, 0, 2)
        tlp_sumatorios.Controls.Add(tb_horas_trabajo, 1, 2)

        tlp_sumatorios.Controls.Add(lb_materiales, 3, 2)
        tlp_sumatorios.Controls.Add(tb_materiales, 4, 2)

        tlp_sumatorios.Controls.Add(lb_medios, 3, 3)
        tlp_sumatorios.Controls.Add(tb_medios, 4, 3)

        tlp_sumatorios.Controls.Add(lb_precios, 3, 4)
        tlp_sumatorios.Controls.Add(tb_precios, 4, 4)

        ' The total sits in row 6, below the thin separator row 5.
        tlp_sumatorios.Controls.Add(lb_total_importe, 3, 6)
        tlp_sumatorios.Controls.Add(tb_total_importe, 4, 6)

        Dim tlp_firmas As New TableLayoutPanel
        ' Signature block of six columns by seven rows, with its default styles replaced below.
        tlp_firmas = f.crear_tlp(6, 7, "tlp_firmas", 1)

        tlp_firmas.ColumnStyles.Clear()
        tlp_firmas.RowStyles.Clear()

        For Columnas As Integer = 0 To tlp_firmas.ColumnCount - 1
            ' Columns 0, 2 and 4 are 0.1-wide gaps, and columns 1, 3 and 5 take 0.2333 each for
            ' the three signers; 3 × 0.1 + 3 × 0.2333 ≈ 1.
            If Columnas = 0 Or Columnas = 2 Or Columnas = 4 Then
                tlp_firmas.ColumnStyles.Add(
                        New ColumnStyle(SizeType.Percent, 0.1F)
                    )
            Else
                tlp_firmas.ColumnStyles.Add(
                    New ColumnStyle(SizeType.Percent, 0.2333F)
                )
            End If
        Next Columnas

        ' Seven equal rows of 1/7: title in row 0, role captions in row 1, signature boxes over
        ' rows 2 to 5 and date captions in row 6.
        For Filas As Integer = 0 To tlp_firmas.RowCount - 1
            tlp_firmas.RowStyles.Add(
                   New RowStyle(SizeType.Percent, 1 / tlp_firmas.RowCount)
                   )
        Next

        Dim lb_firmas As New Label
        lb_firmas = f.crear_cuadro_herramienta(4, "lb_firmas", "FIRMAS", "", 1)
        lb_firmas.BackColor = Color.DeepSkyBlue
        lb_firmas.ForeColor = Color.White
        lb_firmas.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)

        Dim lb_firma_supervisor As New Label
        lb_firma_supervisor = f.crear_cuadro_herramienta(4, "lb_firma_supervisor", "Supervisor", "", 1)
        lb_firma_supervisor.BackColor = Color.DodgerBlue

        Dim lb_firma_tecnico As New Label
        lb_firma_tecnico = f.crear_cuadro_herramienta(4, "lb_firma_tecnico", "Técnico/Planificador **", "", 1)
        lb_firma_tecnico.BackColor = Color.DodgerBlue

        Dim lb_firma_j_parada As New Label
        lb_firma_j_parada = f.crear_cuadro_herramienta(4, "lb_firma_j_parada", "Jefe Parada *>", "", 1)
        lb_firma_j_parada.BackColor = Color.DodgerBlue

        Dim lb_f_firma_supervisor As New Label
        lb_f_firma_supervisor = f.crear_cuadro_herramienta(4, "lb_f_firma_supervisor", "Fecha:", "", 1)
        lb_f_firma_supervisor.TextAlign = ContentAlignment.MiddleLeft

        Dim lb_f_firma_tecnico As New Label
        lb_f_firma_tecnico = f.crear_cuadro_herramienta(4, "lb_f_firma_tecnico", "Fecha:", "", 1)
        lb_f_firma_tecnico.TextAlign = ContentAlignment.MiddleLeft

        Dim lb_f_firma_j_parada As New Label
        lb_f_firma_j_parada = f.crear_cuadro_herramienta(4, "lb_f_firma_j_parada", "Fecha:", "", 1)
        lb_f_firma_j_parada.TextAlign = ContentAlignment.MiddleLeft

        Dim tb_firma_supervisor As New TextBox
        tb_firma_supervisor = f.crear_cuadro_herramienta(2, "tb_firma_supervisor", "", "", 1)
        ' Multiline lets the signature box be taller than one text line, so it can fill the
        ' four-row span it is given below.
        tb_firma_supervisor.Multiline = True

        Dim tb_firma_tecnico As New TextBox
        tb_firma_tecnico = f.crear_cuadro_herramienta(2, "tb_firma_tecnico", "", "", 1)
        tb_firma_tecnico.Multiline = True

        Dim tb_firma_j_parada As New TextBox
        tb_firma_j_parada = f.crear_cuadro_herramienta(2, "tb_firma_j_parada", "", "", 1)
        tb_firma_j_parada.Multiline = True

        tlp_firmas.Controls.Add(lb_firmas, 0, 0)
        tlp_firmas.SetColumnSpan(lb_firmas, 6)
        tlp_firmas.Controls.Add(lb_firma_supervisor, 1, 1)
        tlp_firmas.Controls.Add(lb_firma_tecnico, 3, 1)
        tlp_firmas.Controls.Add(lb_firma_j_parada, 5, 1)
        tlp_firmas.Controls.Add(tb_firma_supervisor, 1, 2)
        ' Each signature box spans rows 2 to 5 of its own column, so the "Fecha:" caption in row 6
        ' lands directly beneath it.
        tlp_firmas.SetRowSpan(tb_firma_supervisor, 4)

        tlp_firmas.Controls.Add(tb_firma_tecnico, 3, 2)
        tlp_firmas.SetRowSpan(tb_firma_tecnico, 4)

        tlp_firmas.Controls.Add(tb_firma_j_parada, 5, 2)
        tlp_firmas.SetRowSpan(tb_firma_j_parada, 4)
        tlp_firmas.Controls.Add(lb_f_firma_supervisor, 1, 6)
        tlp_firmas.Controls.Add(lb_f_firma_tecnico, 3, 6)
        tlp_firmas.Controls.Add(lb_f_firma_j_parada, 5, 6)

        Dim tbl_resumen_ot As New TableLayoutPanel
        tbl_resumen_ot = f.crear_tlp(1, 3, "tlp_resumen_ot", 1)

        tbl_resumen_ot.ColumnStyles.Clear()
        tbl_resumen_ot.RowStyles.Clear()

        For Columnas As Integer = 0 To tbl_resumen_ot.ColumnCount - 1
            tbl_resumen_ot.ColumnStyles.Add(
                    New ColumnStyle(SizeType.Percent, 1 / tbl_resumen_ot.ColumnCount)
                )
        Next Columnas

        For Filas As Integer = 0 To tbl_resumen_ot.RowCount - 1
            tbl_resumen_ot.RowStyles.Add(
                New RowStyle(SizeType.Percent, 1 / tbl_resumen_ot.RowCount)
            )
        Next Filas

        Dim lb_resumen_ot As New Label
        lb_resumen_ot = f.crear_cuadro_herramienta(4, "lb_resumen_ot", "Resumen OT - PARADAS - NO TOCAR", "", 1)
        lb_resumen_ot.BackColor = Color.Black
        lb_resumen_ot.ForeColor = Color.White
        lb_resumen_ot.Font = New Font("Microsoft Sans Serif", 8.25, FontStyle.Bold)

        Dim tb_resumen_ot_1_1 As New TextBox
        tb_resumen_ot_1_1 = f.crear_cuadro_herramienta(2, "tb_resumen_ot_1", "", "", 1)
        tb_resumen_ot_1_1.Multiline = True

        Dim tb_resumen_ot_2_1 As New TextBox
        tb_resumen_ot_2_1 = f.crear_cuadro_herramienta(2, "tb_resumen_ot_2", "", "", 1)
        tb_resumen_ot_2_1.Multiline = True


        tbl_resumen_ot.Controls.Add(lb_resumen_ot, 0, 0)
        tbl_resumen_ot.Controls.Add(tb_resumen_ot_1_1, 0, 1)
        tbl_resumen_ot.Controls.Add(tb_resumen_ot_2_1, 0, 2)


        ' In the outer 10 × 25 grid the title covers columns 3-9 of row 0, leaving columns 0-2 of
        ' that row empty.
        tlp_formulario.Controls.Add(bt_titulo, 3, 0)
        tlp_formulario.SetColumnSpan(bt_titulo, 7)

        ' The number and date block takes columns 0-3 of row 1. The contract block starts at
        ' column 6 and spans rows 1-2, so columns 4 and 5 stay empty between them.
        tlp_formulario.Controls.Add(tlp_num_tnp, 0, 1)
        tlp_formulario.SetColumnSpan(tlp_num_tnp, 4)
        tlp_formulario.SetRowSpan(tlp_num_tnp, 1)


        tlp_formulario.Controls.Add(tlp_contrato, 6, 1)
        tlp_formulario.SetColumnSpan(tlp_contrato, 4)
        tlp_formulario.SetRowSpan(tlp_contrato, 2)

        ' The description spans all ten columns in rows 3-4, the caption strip is in row 5 and the
        ' grid is in rows 6-10. The strip must stay directly above the grid at the same full width
        ' for its captions to line up with the grid columns.
        tlp_formulario.Controls.Add(tlp_descripcion, 0, 3)
        tlp_formulario.SetColumnSpan(tlp_descripcion, 10)
        tlp_formulario.SetRowSpan(tlp_descripcion, 2)

        tlp_formulario.Controls.Add(tlp_encabezado_lineas, 0, 5)
        tlp_formulario.SetColumnSpan(tlp_encabezado_lineas, 10)
        tlp_formulario.SetRowSpan(tlp_encabezado_lineas, 1)

        tlp_formulario.Controls.Add(dtg_lineas, 0, 6)
        tlp_formulario.SetColumnSpan(dtg_lineas, 10)
        tlp_formulario.SetRowSpan(dtg_lineas, 5)

        ' Totals take rows 11-13 and signatures rows 14-17. With 25 equal rows, each section's
        ' height is its row span times 1/25 of the panel height.
        tlp_formulario.Controls.Add(tlp_sumatorios, 0, 11)
        tlp_formulario.SetColumnSpan(tlp_sumatorios, 10)
        tlp_formulario.SetRowSpan(tlp_sumatorios, 3)

        tlp_formulario.Controls.Add(tlp_firmas, 0, 14)
        tlp_formulario.SetColumnSpan(tlp_firmas, 10)
        tlp_formulario.SetRowSpan(tlp_firmas, 4)


        ' The finished outer panel is the only child this method adds to the group box. The caller
        ' gets the group box back and must add it to a container itself to show it.
        gb_formulario.Controls.Add(tlp_formulario)
        Return gb_formulario
    End Function

End Class
