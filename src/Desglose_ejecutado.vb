' Shows and edits, for one work order, the quantities executed per contract line. The form holds
' an input panel, a grid that pivots executed quantities by day, and a grid that compares
' committed against executed quantities per line; Load builds all three from the id_ot field. The
' three panel buttons share guardar_ejecutado, which reads the panel inputs and the grid
' selection, writes to DodoM_norravex_ce_ejecutado and then rebuilds both grids. Entering a cell
' of the day grid runs recuperar_datos_seleccionado, which copies that row back into the inputs.
' Controls are looked up again by Name rather than held in fields, so the names set when they are
' created must not change.
Imports MySqlConnector

Public Class Desglose_ejecutado

    ''' <summary>
    ''' _asunto, _auth_id and _id_cliente are passed to each Funciones and Consultas helper built in
    ''' this class; _asunto also limits the contract lines offered in tb_linea to preciario rows
    ''' whose id_asunto equals it.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public texto_asunto As String = ""
    '****************************************
    '*********Variables para la delegacion
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' Must hold the numeric work order id before the form loads. The SQL builders receive it as a
    ''' String, and it is converted to Integer when passed to the grid builders.
    ''' </summary>
    Public id_ot As String
    '***************************************
    Private Sub Desglose_ejecutado_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim g As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f As New Consultas(_asunto, _auth_id, _id_cliente)
        ' The title gets cod_ot and indice joined by a dash, e.g. cod_ot "A10" with indice 2 gives
        ' "A10-2".
        Dim ot As String = g.Consulta_string("SELECT CONCAT(cod_ot, '-', indice) as cod_ot FROM DodoM_ots WHERE id_ot = " & Val(id_ot), "cod_ot")
        Me.Text = Me.Text & " " & ot
        Dim tlp_funciones As New TableLayoutPanel
        ' The panel sits at the top over three columns and two rows; its Tag carries the work
        ' order id that the buttons read later.
        tlp_funciones = tlp_para_funciones_desglose(id_ot)
        tlp_desglose_ejecutado.Controls.Add(tlp_funciones, 0, 0)
        tlp_desglose_ejecutado.SetColumnSpan(tlp_funciones, 3)
        tlp_desglose_ejecutado.SetRowSpan(tlp_funciones, 2)

        Dim dtg_desglose_ejecutado As New DataGridView
        dtg_desglose_ejecutado = crear_dtg_desglose_ejecutado(id_ot)
        ' crear_dtg_desglose_ejecutado returns Nothing when the query has no rows, so the grid is
        ' added only when there is data.
        If Not IsNothing(dtg_desglose_ejecutado) Then
            tlp_desglose_ejecutado.Controls.Add(dtg_desglose_ejecutado, 0, 1)
            Dim s As Integer
            ' Wider pivots get more layout columns. A grid with 12 columns is not above 15 but is
            ' above 10, so its span is 4; a grid with 8 columns gets 3. guardar_ejecutado repeats
            ' the same rule after a refresh.
            If dtg_desglose_ejecutado.Columns.Count > 15 Then
                s = 5
            ElseIf dtg_desglose_ejecutado.Columns.Count > 10 Then
                s = 4
            Else
                s = 3
            End If
            tlp_desglose_ejecutado.SetColumnSpan(dtg_desglose_ejecutado, s)
            tlp_desglose_ejecutado.SetRowSpan(dtg_desglose_ejecutado, 4)
        End If


        Dim dtg_comparar_comprometido_ejecutado As New DataGridView
        dtg_comparar_comprometido_ejecutado = crear_dtg_comparar_comprometido_ejecutado(id_ot)
        If Not IsNothing(dtg_comparar_comprometido_ejecutado) Then
            ' The comparison grid goes to row 7 of the outer layout, below the four rows of the
            ' day grid.
            tlp_desglose_ejecutado.Controls.Add(dtg_comparar_comprometido_ejecutado, 0, 7)
            tlp_desglose_ejecutado.SetColumnSpan(dtg_comparar_comprometido_ejecutado, 3)
            tlp_desglose_ejecutado.SetRowSpan(dtg_comparar_comprometido_ejecutado, 1)
        End If

    End Sub
    ''' <summary>
    ''' The only Return is in the Else branch, so after the message box an empty comparar result
    ''' gives Nothing, and callers test IsNothing before adding the grid. The grid name lets
    ''' guardar_ejecutado find and replace it.
    ''' </summary>
    Public Function crear_dtg_comparar_comprometido_ejecutado(ByVal id_ot As Integer) As DataGridView


        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim g As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView

        Dim table As New DataTable
        table = comparar(id_ot)
        If table.Rows.Count = 0 Then
            MsgBox("No hay datos que mostrar. Proceso cancelado")
        Else

            Dim dtg_comparar_comprometido_ejecutado As DataGridView = f.crear_datagridview(table, "dtg_comparar_comprometido_ejecutado", 9, 0)


            Return dtg_comparar_comprometido_ejecutado
        End If

    End Function
    ''' <summary>
    ''' Follows the same empty-table rule as the comparison builder. guardar_ejecutado also calls
    ''' this method, and every grid it recreates gets its own CellEnter handler that links it to the
    ''' panel inputs.
    ''' </summary>
    Public Function crear_dtg_desglose_ejecutado(ByVal id_ot As Integer) As DataGridView


        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim g As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView

        Dim table As New DataTable
        table = desglose(id_ot)
        If table.Rows.Count = 0 Then
            MsgBox("No hay datos que mostrar. Proceso cancelado")
        Else
            Dim dtg_desglose_ejecutado As DataGridView = f.crear_datagridview(table, "dtg_desglose_ejecutado", 8, 0)
            AddHandler dtg_desglose_ejecutado.CellEnter, AddressOf recuperar_datos_seleccionado

            Return dtg_desglose_ejecutado

        End If

    End Function
    Public Function desglose(ByVal id_ot As String) As DataTable
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim g As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim table As New DataTable
        ' The year is dropped from the day key, so executions on the same month and day of
        ' different years share one column. The inner query sums c_ejecutado per preciario, date
        ' and comment; the outer grouping by day, line and comment leaves only the column of the
        ' row's own day filled, which recuperar_datos_seleccionado relies on. group_concat_max_len
        ' is raised to max_allowed_packet so a long day list is not cut short.
        table = f.Consulta_datatable("SET @sql =NULL;
SET @id_ot =" & Val(id_ot) & ";
SET SESSION group_concat_max_len = @@max_allowed_packet;
SELECT GROUP_CONCAT(DISTINCT CONCAT('SUM(CASE WHEN b.fecha = ""', a.fecha, '"" THEN b.cantidad ELSE NULL END) AS ""', a.fecha, '""' )) INTO @sql 
FROM (SELECT DISTINCT CONCAT(LPAD(EXTRACT(MONTH FROM j.f_ejecutar), 2, 0), '-', LPAD(EXTRACT(DAY FROM j.f_ejecutar), 2, 0)) AS fecha
FROM DodoM_norravex_ce_ejecutado as j WHERE j.f_eliminar IS NULL AND j.id_ot = @id_ot ORDER BY LPAD(EXTRACT(MONTH FROM j.f_ejecutar), 2, 0) ASC, LPAD(EXTRACT(DAY FROM j.f_ejecutar), 2, 0) ASC) as a;
	SET @sql = CONCAT( 'SELECT b.id_norravex_ce_ejecutado, b.id_preciario, b.f_ejecutar, b.linea, b.descripcion, b.precio_unitario, b.comentario', IF(ISNULL(@sql), '', CONCAT(',', @sql)), ' FROM 
(SELECT CONCAT(LPAD(EXTRACT(MONTH FROM j.f_ejecutar), 2, 0), \'-\', LPAD(EXTRACT(DAY FROM j.f_ejecutar), 2, 0)) as fecha, j.f_ejecutar,  
CAST(p.linea as INTEGER) as linea, p.precio_unitario, p.descripcion, j.comentario, SUM(j.c_ejecutado) as cantidad, j.id_norravex_ce_ejecutado, j.id_preciario FROM DodoM_norravex_ce_ejecutado as j 
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=j.id_preciario WHERE j.f_eliminar IS NULL AND j.id_ot = @id_ot GROUP BY j.id_preciario, j.f_ejecutar, j.comentario) as b 
GROUP BY b.fecha, b.linea, b.comentario ORDER BY  b.fecha ASC, b.linea ASC');	
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;")

        Return table
    End Function
    Public Function comparar(ByVal id_ot As String) As DataTable
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim g As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim table As New DataTable
        ' Executed quantity per line is SUM(c_ejecutado), while committed quantity is not summed
        ' in the inner query. HAVING on the record id drops lines that have no record of that
        ' kind. Both sides ignore rows with f_eliminar set, so a removal from guardar_ejecutado
        ' lowers the executed figures on refresh.
        table = f.Consulta_datatable("SET @sql =NULL;
SET @id_ot =" & Val(id_ot) & ";
SELECT GROUP_CONCAT(DISTINCT CONCAT('SUM(CASE WHEN b.linea = ""', a.linea, '"" THEN b.cantidad ELSE NULL END) AS ""', a.linea, '""' )) INTO @sql 
FROM (SELECT DISTINCT LPAD(p.linea, 3, 0) as linea
FROM gstpr_prod_preciario as p WHERE p.id_preciario IN (SELECT id_preciario FROM DodoM_norravex_ce_comprometido WHERE id_ot = @id_ot AND f_eliminar IS NULL) OR p.id_preciario IN (SELECT id_preciario FROM DodoM_norravex_ce_ejecutado WHERE id_ot = @id_ot AND f_eliminar IS NULL) ORDER BY LPAD(p.linea, 3, 0) ASC) as a;
	SET @sql = CONCAT( 'SELECT b.Control_Economico', IF(ISNULL(@sql), '', CONCAT(',', @sql)), ' FROM (SELECT LPAD(p.linea, 3, 0) as linea,
\'Comprometido\' as Control_Economico, 
IF(c.id_norravex_ce_comprometido IS NULL, 0, c.c_comprometido) AS Cantidad, 
c.id_norravex_ce_comprometido as id, 
p.id_preciario 
FROM gstpr_prod_preciario as p 
LEFT JOIN DodoM_norravex_ce_comprometido as c ON p.id_preciario=c.id_preciario AND c.f_eliminar IS NULL 
WHERE c.id_ot IN (@id_ot) GROUP BY p.linea HAVING id_norravex_ce_comprometido > 0 
UNION
SELECT LPAD(p.linea, 3, 0) as linea, 
\'Ejecutado\' as Control_Economico, 
IF(c.id_norravex_ce_ejecutado IS NULL, 0, SUM(c.c_ejecutado)) AS Cantidad, 
c.id_norravex_ce_ejecutado as id, 
p.id_preciario 
FROM gstpr_prod_preciario as p 
LEFT JOIN DodoM_norravex_ce_ejecutado as c ON p.id_preciario=c.id_preciario AND c.f_eliminar IS NULL 
WHERE c.id_ot IN (@id_ot) GROUP BY p.linea HAVING id_norravex_ce_ejecutado > 0 
) as b GROUP BY b.Control_Economico
');	
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;")

        Return table
    End Function
    ''' <summary>
    ''' Builds the input panel: a date picker, a quantity box, a contract line box with an
    ''' autocomplete list, a multiline comment and three buttons in column 5. The panel is named
    ''' tlp_funciones and tagged with id_ot; the other handlers use both to find it and to read the
    ''' order.
    ''' </summary>
    Public Function tlp_para_funciones_desglose(ByVal id_ot As String) As TableLayoutPanel
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim g As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tlp_desglose_ejecutado As New TableLayoutPanel
        tlp_desglose_ejecutado.Location = New Point(1, 1)
        tlp_desglose_ejecutado.Name = "tlp_funciones"
        tlp_desglose_ejecutado.ColumnCount = 9
        tlp_desglose_ejecutado.RowCount = 6
        tlp_desglose_ejecutado.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_desglose_ejecutado.Tag = id_ot
        ' Every column and row gets an equal percentage share, e.g. 1/9 per column. Percent styles
        ' divide space in proportion, so only the equal ratio matters.
        For c = 0 To tlp_desglose_ejecutado.ColumnCount - 1
            tlp_desglose_ejecutado.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_desglose_ejecutado.ColumnCount))
        Next
        For r = 0 To tlp_desglose_ejecutado.RowCount - 1
            tlp_desglose_ejecutado.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_desglose_ejecutado.RowCount))
        Next
        tlp_desglose_ejecutado.Dock = DockStyle.Fill


        Dim lb_fecha As New Label
        lb_fecha = f.crear_cuadro_herramienta(4, "lb_fecha", "Fecha", 0, 1)
        lb_fecha.Font = New Font(lb_fecha.Font, FontStyle.Bold)
        Dim lb_cantidad As New Label
        lb_cantidad = f.crear_cuadro_herramienta(4, "lb_cantidad", "Cantidad", 0, 1)
        lb_cantidad.Font = New Font(lb_cantidad.Font, FontStyle.Bold)
        Dim lb_linea As New Label
        lb_linea = f.crear_cuadro_herramienta(4, "lb_linea", "Linea", 0, 1)
        lb_linea.Font = New Font(lb_linea.Font, FontStyle.Bold)
        Dim lb_comentario As New Label
        lb_comentario = f.crear_cuadro_herramienta(4, "lb_comentario", "Comentario", 0, 1)
        lb_comentario.Font = New Font(lb_comentario.Font, FontStyle.Bold)

        Dim dtp_fecha As New DateTimePicker
        dtp_fecha = f.crear_cuadro_herramienta(3, "dtp_fecha", "Fecha", 0, 1)
        Dim tb_cantidad As New TextBox
        tb_cantidad = f.crear_cuadro_herramienta(2, "tb_cantidad", "", 0, 1)

        Dim gb_linea As New GroupBox
        gb_linea = f.crear_groupbox_generico("gb_linea", "Linea Contrato", _asunto)
        Dim tlp As New TableLayoutPanel
        tlp = f.crear_tlp(1, 2, "tlp_linea", 1)
        tlp.RowStyles.Clear()
        ' The inner line panel gets one row style for each row of the outer panel. Row 1, which
        ' holds the hidden list box, takes the remaining height, and the other rows are 20 pixels
        ' high.
        For r = 0 To tlp_desglose_ejecutado.RowCount - 1
            If r = 1 Then
                tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            Else
                tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 20))
            End If
        Next
        Dim tb_linea As New TextBox
        tb_linea = f.crear_cuadro_herramienta(2, "tb_linea", "", 0, 1)
        Dim lbx_linea As New ListBox
        lbx_linea = f.crear_cuadro_herramienta(9, "lbx_linea", "", 0, 1)
        lbx_linea.Visible = False
        ' Each entry pairs id_preciario with "linea.- descripcion"; the list feeds the Empleado
        ' autocomplete wired to tb_linea and lbx_linea.
        Dim sQuery As String = "SELECT id_preciario as id, CONCAT(linea, '.- ', descripcion) as cod FROM gstpr_prod_preciario WHERE id_asunto = " & _asunto & ";"
        Dim neoArrayList As List(Of String) = f.consulta_lista_string(sQuery)
        ' Empleado handles typing, click, focus and key-up for the line box and its list.
        ' guardar_ejecutado later turns the text of tb_linea into an id through f.id_dato.
        Dim MyEmpleados As New Empleado(_auth_id, neoArrayList, Now)
        AddHandler tb_linea.TextChanged, AddressOf MyEmpleados.tb_TextChanged
        AddHandler tb_linea.Click, AddressOf MyEmpleados.input_Click
        AddHandler tb_linea.GotFocus, AddressOf MyEmpleados.input_Click
        AddHandler lbx_linea.KeyUp, AddressOf MyEmpleados.lista_autocomplete_KeyUp
        tlp.Controls.Add(tb_linea, 0, 0)
        tlp.Controls.Add(lbx_linea, 0, 1)
        gb_linea.Controls.Add(tlp)

        Dim tb_comentario As New TextBox
        tb_comentario = f.crear_cuadro_herramienta(2, "tb_comentario", "", 0, 1)
        tb_comentario.Multiline = True
        tb_comentario.ScrollBars = ScrollBars.Vertical


        Dim bt_mas As New Button
        bt_mas = f.crear_cuadro_herramienta(5, "bt_mas", "", 1, 1)
        Dim ima = "mas1"
        bt_mas.BackgroundImage = My.Resources.ResourceManager.GetObject(ima)
        bt_mas.BackgroundImageLayout = ImageLayout.Zoom
        bt_mas.TextImageRelation = TextImageRelation.ImageAboveText
        ' All three buttons share guardar_ejecutado, which tells them apart only by the button's
        ' Tag and finds the inputs through the button's Parent, so the buttons must stay direct
        ' children of this panel.
        AddHandler bt_mas.Click, AddressOf guardar_ejecutado

        Dim bt_actualizar As New Button
        bt_actualizar = f.crear_cuadro_herramienta(5, "bt_actualizar", "", 2, 1)
        ima = "actualizar1"
        bt_actualizar.BackgroundImage = My.Resources.ResourceManager.GetObject(ima)
        bt_actualizar.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_actualizar.Click, AddressOf guardar_ejecutado

        Dim bt_menos As New Button
        bt_menos = f.crear_cuadro_herramienta(5, "bt_menos", "", 3, 1)
        ima = "menos1"
        bt_menos.BackgroundImage = My.Resources.ResourceManager.GetObject(ima)
        bt_menos.BackgroundImageLayout = ImageLayout.Zoom
        bt_menos.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_menos.Click, AddressOf guardar_ejecutado

        tlp_desglose_ejecutado.Controls.Add(lb_fecha, 0, 0)
        tlp_desglose_ejecutado.Controls.Add(lb_cantidad, 2, 0)
        tlp_desglose_ejecutado.Controls.Add(gb_linea, 0, 3)
        tlp_desglose_ejecutado.SetColumnSpan(gb_linea, 5)
        tlp_desglose_ejecutado.SetRowSpan(gb_linea, 4)
        tlp_desglose_ejecutado.Controls.Add(lb_comentario, 0, 1)
        tlp_desglose_ejecutado.Controls.Add(dtp_fecha, 1, 0)
        tlp_desglose_ejecutado.Controls.Add(tb_cantidad, 3, 0)
        tlp_desglose_ejecutado.Controls.Add(tb_comentario, 1, 1)
        tlp_desglose_ejecutado.SetColumnSpan(tb_comentario, 4)
        tlp_desglose_ejecutado.SetRowSpan(tb_comentario, 3)

        ' The buttons are stacked in column 5, two rows each, to the right of the inputs.
        tlp_desglose_ejecutado.Controls.Add(bt_mas, 5, 0)
        tlp_desglose_ejecutado.SetRowSpan(bt_mas, 2)
        tlp_desglose_ejecutado.Controls.Add(bt_actualizar, 5, 2)
        tlp_desglose_ejecutado.SetRowSpan(bt_actualizar, 2)
        tlp_desglose_ejecutado.Controls.Add(bt_menos, 5, 4)
        tlp_desglose_ejecutado.SetRowSpan(bt_menos, 2)


        Return tlp_desglose_ejecutado
    End Function
    ''' <summary>
    ''' Handler for the panel buttons. It reads the inputs, collects the distinct ids of the
    ''' selected day-grid rows and asks for confirmation. It then builds hashtables for an insert
    ''' (Tag 1), an update of one record (Tag 2) or a soft delete of each selected record (Tag 3),
    ''' writes them, and rebuilds both grids from the database.
    ''' </summary>
    Private Sub guardar_ejecutado(ByVal sender As Object, ByVal e As EventArgs)

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        Dim tlp_funciones As New TableLayoutPanel
        tlp_funciones = bt.Parent
        ' The order id comes from the Tag set in tlp_para_funciones_desglose, not from the id_ot
        ' field.
        Dim id_ot As Integer = tlp_funciones.Tag
        Dim sentencia As Integer = bt.Tag
        Dim tb As New TextBox
        Dim cantidad As Decimal = 0
        For Each tb In f.ObtenerControles(Of TextBox)(tlp_funciones)
            If tb.Name = "tb_cantidad" Then
                If tb.TextLength > 0 Then
                    ' Dots are turned into commas before parsing, so the conversion expects a
                    ' culture whose decimal separator is the comma; there "2.5" and "2,5" both
                    ' give 2.5. Empty or non-numeric text leaves cantidad at 0.
                    cantidad = If(IsNumeric(tb.Text.Replace(".", ",")), Decimal.Parse(tb.Text.Replace(".", ",")), 0)
                End If
                Exit For
            End If
        Next
        Dim tb_comentario As New TextBox
        Dim comentario As String = ""
        For Each tb In f.ObtenerControles(Of TextBox)(tlp_funciones)
            If tb.Name = "tb_comentario" Then
                If tb.TextLength > 0 Then
                    comentario = tb.Text
                End If
                Exit For
            End If
        Next

        Dim dtp_fecha As New DateTimePicker
        Dim fecha As String
        For Each dtp In f.ObtenerControles(Of DateTimePicker)(tlp_funciones)
            If dtp.Name = "dtp_fecha" Then
                fecha = dtp.Value.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next

        Dim TB_linea As New TextBox
        Dim linea As String
        For Each TB In f.ObtenerControles(Of TextBox)(tlp_funciones)
            If TB.Name = "tb_linea" Then
                If TB.TextLength > 0 Then
                    ' When tb_linea is empty, linea stays Nothing, and Nothing is what goes into
                    ' id_preciario.
                    linea = f.id_dato(TB.Text)
                End If
                Exit For
            End If
        Next


        Dim dtg_desglose_ejecutado As New DataGridView
        ' The day grid is found by name. When the order had no executed rows no such grid exists,
        ' so the new grid created here is kept. It has no selection, and the flow reaches the
        ' prompt for adding a line.
        For Each dtg In f.ObtenerControles(Of DataGridView)(Me)
            If dtg.Name = "dtg_desglose_ejecutado" Then
                dtg_desglose_ejecutado = dtg
                Exit For
            End If
        Next

        Dim dtg_comparar_comprometido_ejecutado As New DataGridView
        For Each dtg In f.ObtenerControles(Of DataGridView)(Me)
            If dtg.Name = "dtg_comparar_comprometido_ejecutado" Then
                dtg_comparar_comprometido_ejecutado = dtg
                Exit For
            End If
        Next
        Dim idS As New List(Of String)
        ' A record id that appears in more than one selected row is kept only once.
        For Each row In dtg_desglose_ejecutado.SelectedRows
            If Not idS.Contains(dtg_desglose_ejecutado.Rows.Item(row.index).Cells("id_norravex_ce_ejecutado").Value) Then
                idS.Add(dtg_desglose_ejecutado.Rows.Item(row.index).Cells("id_norravex_ce_ejecutado").Value)
            End If
        Next
        '** si sólo tenemos una fila seleccionada
        If dtg_desglose_ejecutado.SelectedRows.Count = 1 Then
            '*** Si el usuario quiere modificar la cantidad ejecutada en la linea seleccionada
            If MsgBox("¿Desea modificar la linea seleccionada?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then
                For Each row In dtg_desglose_ejecutado.SelectedRows
                    Dim id_norravex_ce_ejecutado As String = dtg_desglose_ejecutado.Rows.Item(row.index).Cells("id_norravex_ce_ejecutado").Value
                Next
            Else
                ' Any answer to the one-row prompt other than Yes ends the handler. The prompt
                ' depends only on how many rows are selected, not on which button was pressed;
                ' with two or more rows selected no prompt is shown.
                Exit Sub
            End If
        ElseIf dtg_desglose_ejecutado.SelectedRows.Count = 0 Then
            ' With nothing selected, only Yes to the add prompt lets the handler continue.
            If MsgBox("¿Desea añadir una nueva linea ejecutada?", MsgBoxStyle.YesNoCancel) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If

        Dim HashList_plus As New List(Of Hashtable)
        Dim HashList As New List(Of Hashtable)
        Dim HashList_minus As New List(Of Hashtable)
        If sentencia = 0 Then
            ' Tag 0 has nothing to write.
            Exit Sub
        ElseIf sentencia = 1 Then
            ' Builds one new record from the inputs, with the current user and time as creator;
            ' the grid selection plays no part.
            Dim HS_plus As Hashtable = New Hashtable From {
                    {"f_ejecutar", fecha},
                    {"id_ot", id_ot},
                    {"id_preciario", linea},
                    {"c_ejecutado", cantidad},
                    {"comentario", comentario},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}}
            HashList_plus.Add(HS_plus)
        ElseIf sentencia = 2 Then
            ' An update needs exactly one selected record; with none or several selected, the
            ' handler returns without a message.
            If idS.Count <> 1 Then
                Exit Sub
            End If
            For Each id As String In idS
                Dim HS As Hashtable = New Hashtable From {
                        {"id_norravex_ce_ejecutado", id},
                        {"f_ejecutar", fecha},
                        {"id_ot", id_ot},
                        {"id_preciario", linea},
                        {"c_ejecutado", cantidad},
                        {"comentario", comentario},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}}
                HashList.Add(HS)
            Next
        ElseIf sentencia = 3 Then
            ' A removal sets e_eliminar and f_eliminar instead of deleting the row. Both queries
            ' skip rows with f_eliminar set, so the record drops out of both grids after the
            ' refresh. With no selected ids nothing is built, and the handler ends with "Proceso
            ' cancelado".
            For Each id As String In idS
                Dim HS_minus As Hashtable = New Hashtable From {
                        {"id_norravex_ce_ejecutado", id},
                        {"e_eliminar", _auth_id},
                        {"f_eliminar", Now}}
                HashList_minus.Add(HS_minus)
            Next
        End If


        ' valor becomes True once a list has been passed to Funciones, whatever the call returns.
        Dim valor As Boolean = False
        If HashList.Count <> 0 Then
            Dim i = f.update_insert_select_multiple_tabla(HashList, "DodoM_norravex_ce_ejecutado", "id_norravex_ce_ejecutado")
            valor = True
        End If

        If HashList_minus.Count <> 0 Then
            Dim tabla As New DataTable
            Dim i = f.update_multiple_tabla(HashList_minus, "DodoM_norravex_ce_ejecutado", "id_norravex_ce_ejecutado", tabla)
            valor = True
        End If
        If HashList_plus.Count <> 0 Then
            Dim i = f.insert_multiple_tabla(HashList_plus, "DodoM_norravex_ce_ejecutado")
            valor = True
        End If

        ' The refresh removes each grid from its parent and rebuilds it from fresh queries. Each
        ' new grid goes into the same cells with the same span rule as Load, so new day columns
        ' and new totals appear.
        If valor = True Then
            MsgBox("El proceso se ha realizado corrrectamente")
            For Each dtg_desglose_ejecutado In f.ObtenerControles(Of DataGridView)(Me)
                If dtg_desglose_ejecutado.Name = "dtg_desglose_ejecutado" Then
                    dtg_desglose_ejecutado.Parent.Controls.Remove(dtg_desglose_ejecutado)
                    Exit For
                End If
            Next
            ' If the order now has no rows, crear_dtg_desglose_ejecutado shows its message and
            ' returns Nothing, and that area stays empty.
            dtg_desglose_ejecutado = crear_dtg_desglose_ejecutado(id_ot)
            If Not IsNothing(dtg_desglose_ejecutado) Then
                tlp_desglose_ejecutado.Controls.Add(dtg_desglose_ejecutado, 0, 1)
                Dim s As Integer
                If dtg_desglose_ejecutado.Columns.Count > 15 Then
                    s = 5
                ElseIf dtg_desglose_ejecutado.Columns.Count > 10 Then
                    s = 4
                Else
                    s = 3
                End If
                tlp_desglose_ejecutado.SetColumnSpan(dtg_desglose_ejecutado, s)
                tlp_desglose_ejecutado.SetRowSpan(dtg_desglose_ejecutado, 4)
            End If

            For Each dtg In f.ObtenerControles(Of DataGridView)(Me)
                If dtg.Name = "dtg_comparar_comprometido_ejecutado" Then
                    dtg_comparar_comprometido_ejecutado = dtg
                    dtg_comparar_comprometido_ejecutado.Parent.Controls.Remove(dtg_comparar_comprometido_ejecutado)
                    Exit For
                End If
            Next
            dtg_comparar_comprometido_ejecutado = crear_dtg_comparar_comprometido_ejecutado(id_ot)
            If Not IsNothing(dtg_comparar_comprometido_ejecutado) Then
                tlp_desglose_ejecutado.Controls.Add(dtg_comparar_comprometido_ejecutado, 0, 7)
                tlp_desglose_ejecutado.SetColumnSpan(dtg_comparar_comprometido_ejecutado, 3)
                tlp_desglose_ejecutado.SetRowSpan(dtg_comparar_comprometido_ejecutado, 1)
            End If
        Else
            MsgBox("Proceso cancelado")
        End If

    End Sub
    ''' <summary>
    ''' Runs on CellEnter of the day grid and copies the entered row into the panel, so an update
    ''' starts from the stored values. It copies the comment (DBNull becomes ""), the execution
    ''' date, the quantity and the preciario id.
    ''' </summary>
    Private Sub recuperar_datos_seleccionado(ByVal sender As DataGridView, ByVal e As DataGridViewCellEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dtg_desglose_ejecutado As New DataGridView
        dtg_desglose_ejecutado = sender

        Dim cantidad As Decimal = 0
        Dim comentario As String = ""
        If Not IsDBNull(dtg_desglose_ejecutado.Rows.Item(e.RowIndex).Cells("comentario").Value) Then
            comentario = dtg_desglose_ejecutado.Rows.Item(e.RowIndex).Cells("comentario").Value
        End If
        Dim fecha As String = dtg_desglose_ejecutado.Rows.Item(e.RowIndex).Cells("f_ejecutar").Value
        Dim id As String = dtg_desglose_ejecutado.Rows.Item(e.RowIndex).Cells("id_norravex_ce_ejecutado").Value
        Dim linea As String = dtg_desglose_ejecutado.Rows.Item(e.RowIndex).Cells("id_preciario").Value


        Dim tlp_desglose_ejecutado As New TableLayoutPanel
        ' The panel is found by the Name tlp_funciones given in tlp_para_funciones_desglose.
        For Each tlp In f.ObtenerControles(Of TableLayoutPanel)(Me)
            If tlp.Name = "tlp_funciones" Then
                tlp_desglose_ejecutado = tlp
                Exit For
            End If
        Next

        Dim TB_cantidad As New TextBox
        ' From index 7 on are the pivot's day columns, after the seven fixed ones. Only the column
        ' of the row's own day holds a value, so the loop ends with it; if that value is null,
        ' cantidad stays 0.
        For c = 7 To dtg_desglose_ejecutado.ColumnCount - 1
            If Not IsDBNull(dtg_desglose_ejecutado.Rows.Item(e.RowIndex).Cells(c).Value) Then
                cantidad = dtg_desglose_ejecutado.Rows.Item(e.RowIndex).Cells(c).Value
            End If
        Next
        For Each TB In f.ObtenerControles(Of TextBox)(tlp_desglose_ejecutado)
            If TB.Name = "tb_cantidad" Then
                TB.Text = cantidad
                Exit For
            End If
        Next

        Dim TB_comentario As New TextBox
        For Each TB In f.ObtenerControles(Of TextBox)(tlp_desglose_ejecutado)
            If TB.Name = "tb_comentario" Then
                TB.Text = comentario
                Exit For
            End If
        Next

        Dim dtp_fecha As New DateTimePicker
        For Each dtp In f.ObtenerControles(Of DateTimePicker)(tlp_desglose_ejecutado)
            If dtp.Name = "dtp_fecha" Then
                ' The stored date reaches the picker's DateTime Value through implicit conversion
                ' of the String.
                dtp.Value = fecha
                Exit For
            End If
        Next

        Dim TB_linea As New TextBox
        For Each TB In f.ObtenerControles(Of TextBox)(tlp_desglose_ejecutado)
            If TB.Name = "tb_linea" Then
                ' tb_linea receives the raw id_preciario, not the "linea.- descripcion" text that
                ' the autocomplete offers, and this assignment raises its TextChanged handler from
                ' Empleado.
                TB.Text = linea
                Exit For
            End If
        Next

    End Sub

End Class
