' Builds three panels of the Tnp format form in code: an asunto picker with autocomplete, a Tnp
' work order group, and a price list group whose grid can be filtered or reloaded. A handler also
' adds an empty pricing row. Each builder creates its own Funciones helper from the form's
' _asunto, _auth_id and _id_cliente and returns a GroupBox for the caller to place. The price list
' grid always sits in cell (0,1) of a panel named tlp_preciario inside a group named gb_preciario.
' The search and refresh handlers find these by name and replace that cell, so names and position
' must stay in step.
Partial Public Class Formato_tnp
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the asunto group: a contract code textbox above a hidden list box used by the
    ''' autocomplete handlers, with a narrow second column. The textbox starts with the current
    ''' _asunto, and its KeyDown goes to cargar_ot_cambio_contrato.
    ''' </summary>
    Function crear_gb_asuntos() As GroupBox
        Dim _Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim _Consultas As New JalnoVio.Consultas(_asunto, _auth_id, _id_cliente)
        'creamos el groupbox--------------------------------------------------------
        Dim gb_asuntos As New GroupBox
        gb_asuntos = _Funciones.crear_groupbox_generico("gb_asuntos", "Asuntos", "Selecciona el asunto para ver o crear un Tnp")

        'creamos el tlp
        Dim tlp_asuntos As New TableLayoutPanel
        tlp_asuntos.Location = New System.Drawing.Point(1, 1)
        tlp_asuntos.Name = "tlp_asuntos"
        tlp_asuntos.ColumnCount = 2
        tlp_asuntos.RowCount = 2
        tlp_asuntos.AutoSize = True
        tlp_asuntos.AutoSizeMode = AutoSizeMode.GrowAndShrink


        For filas As Integer = 0 To tlp_asuntos.RowCount - 1 'propiedades: Filas: se mete en cada fila y añade un RowStyle(alto de viñeta)
            If filas = 0 Then
                ' Percent styles are proportions of each other, so 0.25 and 0.75 split the height
                ' 1:3 between the textbox row and the list row.
                tlp_asuntos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))
            Else
                tlp_asuntos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.75))
            End If

        Next
        For columnas As Integer = 0 To tlp_asuntos.ColumnCount - 1 'propiedades: Columnas: se mete en cada columna y añade un ColumnStyle(ancho de columna)
            If columnas = 0 Then
                ' Column 0 is the only percent column, so it takes all width left after the 40 px
                ' column 1.
                tlp_asuntos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1))
            Else
                tlp_asuntos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 40))
            End If

        Next
        tlp_asuntos.Dock = DockStyle.Fill

        Dim tb_numero_Contrato As New TextBox
        Dim lbx_asuntos As New ListBox

        'TEXTBOXS Y LISTBOX
        tb_numero_Contrato = _Funciones.crear_cuadro_herramienta(2, "tb_asuntos", "", "", 1)
        lbx_asuntos = _Funciones.crear_cuadro_herramienta(9, "lbx_asuntos", "", "", 1)
        ' Starts hidden below the textbox in row 1; the Empleado handlers attached below receive
        ' its KeyUp.
        lbx_asuntos.Visible = False
        tlp_asuntos.Controls.Add(tb_numero_Contrato, 0, 0)
        tlp_asuntos.Controls.Add(lbx_asuntos, 0, 1)
        'CONSTRUIMOS LA LISTA PARA EL AUTOCOMPLETE DEL CODIGO DE CONTRATO-------------------------
        Dim consulta_string As String = "SELECT DISTINCT id_asunto as id, asunto as cod FROM asuntos WHERE id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion IN (SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & ")) GROUP BY cod HAVING cod is NOT NULL;"
        Dim listado_de_contratos As List(Of String) = _Funciones.consulta_lista_string(consulta_string)
        'Configuramos los controles para que funcionen sobre el autocomplete---------------
        Dim Configuracion_formulario_asuntos As New Empleado(_auth_id, listado_de_contratos, Now)
        AddHandler tb_numero_Contrato.TextChanged, AddressOf Configuracion_formulario_asuntos.tb_TextChanged
        AddHandler tb_numero_Contrato.Click, AddressOf Configuracion_formulario_asuntos.input_Click
        AddHandler lbx_asuntos.KeyUp, AddressOf Configuracion_formulario_asuntos.lista_autocomplete_KeyUp
        ' Set after the autocomplete handlers are attached, so a change of text here already goes
        ' through tb_TextChanged. KeyDown is attached afterwards and only sees keys typed later.
        tb_numero_Contrato.Text = _asunto
        AddHandler tb_numero_Contrato.KeyDown, AddressOf cargar_ot_cambio_contrato
        gb_asuntos.Controls.Add(tlp_asuntos)
        Return gb_asuntos
    End Function
    ''' <summary>
    ''' Returns the Tnp group as a 4x5 grid. Row 0 holds the New checkbox, the Tnp radio and the
    ''' save button. The order textbox spans columns 0 to 2 on row 1, with its hidden suggestion
    ''' list below. Column 3 stacks the order, search and delete buttons.
    ''' </summary>
    Function crear_gb_ot_tnp()
        Dim _Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim _Consultas As New JalnoVio.Consultas(_asunto, _auth_id, _id_cliente)
        'creamos el groupbox--------------------------------------------------------
        Dim GB_ot As New GroupBox
        GB_ot = _Funciones.crear_groupbox_generico("gb_tnp", "Tnp", "Seleccionar o crear Tnp")
        '----------------------------------------------------------------
        'creamos la tabla con 5 filas y 4 columnas------------------------------
        Dim tlp_ot As New TableLayoutPanel
        tlp_ot.Location = New System.Drawing.Point(1, 1)
        tlp_ot.Name = "tlp_ot"
        tlp_ot.ColumnCount = 4
        tlp_ot.RowCount = 5
        tlp_ot.AutoSize = True
        tlp_ot.AutoSizeMode = AutoSizeMode.GrowAndShrink

        'añadir los controles----------------------------------------------------------------

        'propiedades: al añadir una fila o columna hay que añadir cada fila o columna para definir el alto y ancho de esta
        For filas As Integer = 0 To tlp_ot.RowCount - 1 'propiedades: Filas: se mete en cada fila y añade un RowStyle(alto de viñeta)
            ' VB's / yields a floating result, so each row gets 1 / 5 = 0.2 and each column 1 / 4
            ' = 0.25 rather than 0.
            tlp_ot.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_ot.RowCount))
        Next
        For columnas As Integer = 0 To tlp_ot.ColumnCount - 1 'propiedades: Columnas: se mete en cada columna y añade un ColumnStyle(ancho de columna)
            tlp_ot.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_ot.ColumnCount))
        Next
        tlp_ot.Dock = DockStyle.Fill

        Dim ck_new As New CheckBox
        ck_new = _Funciones.crear_cuadro_herramienta(6, "ck_new", "New", "", 1)
        AddHandler ck_new.CheckedChanged, AddressOf ck_new_
        Dim tb_ot As New TextBox
        Dim lbx_ot As New ListBox
        tb_ot = _Funciones.crear_cuadro_herramienta(2, "tb_ot", "", "", 1)
        lbx_ot = _Funciones.crear_cuadro_herramienta(9, "lbx_ot", "", "", 1)
        lbx_ot.Visible = False

        ' Only orders of this asunto with a null f_eliminar and ot_tnp = 'Tnp' feed the
        ' suggestions.
        Dim consulta_string As String = "SELECT id_ot as id, cod_ot as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND ot_tnp = 'Tnp' AND id_asunto = " & _asunto & ";"
        Dim listado_de_ots As List(Of String) = _Funciones.consulta_lista_string(consulta_string)
        Dim Configuracion_formulario_ot As New Empleado(_auth_id, listado_de_ots, Now)
        AddHandler tb_ot.TextChanged, AddressOf Configuracion_formulario_ot.tb_TextChanged
        AddHandler tb_ot.Click, AddressOf Configuracion_formulario_ot.input_Click
        AddHandler lbx_ot.KeyUp, AddressOf Configuracion_formulario_ot.lista_autocomplete_KeyUp
        ' A second TextChanged handler. Handlers run in the order added, so the autocomplete
        ' update happens before bt_orden_ot.
        AddHandler tb_ot.TextChanged, AddressOf bt_orden_ot

        Dim RB_Tnp As New RadioButton
        RB_Tnp = _Funciones.crear_cuadro_herramienta(11, "rb_tnp", "Tnp", "Tnp", 1)
        RB_Tnp.Checked = True

        Dim bt_orden As New Button
        bt_orden = _Funciones.crear_cuadro_herramienta(5, "bt_orden", "", "", 1)
        bt_orden.Margin = New System.Windows.Forms.Padding(1)
        bt_orden.Padding = New System.Windows.Forms.Padding(0)
        ' The handler belongs to the local Funciones instance, which the delegate keeps alive as
        ' long as the button holds the subscription.
        AddHandler bt_orden.MouseWheel, AddressOf _Funciones.boton_opciones_MouseWheel

        Dim bt_guardar As New Button
        bt_guardar = _Funciones.crear_cuadro_herramienta(5, "bt_guardar", "", "Guardar ot", 0)

        Dim url_imagen As String = "mas1"
        ' GetObject looks the image up by resource name and returns Object, assigned as the
        ' background. Zoom keeps its aspect ratio inside the button.
        bt_guardar.BackgroundImage = My.Resources.ResourceManager.GetObject(url_imagen)
        bt_guardar.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_guardar.Click, AddressOf bt_guardar_ot

        Dim bt_eliminar_ot As New Button
        bt_eliminar_ot = _Funciones.crear_cuadro_herramienta(5, "bt_actualizar", "", "Eliminar ot", 1)

        url_imagen = "actualizar1"
        bt_eliminar_ot.BackgroundImage = My.Resources.ResourceManager.GetObject(url_imagen)
        bt_eliminar_ot.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_ot.TextImageRelation = TextImageRelation.ImageAboveText

        Dim bt_buscar_ot As New Button
        bt_buscar_ot = _Funciones.crear_cuadro_herramienta(5, "bt_buscar", "", "", 1)

        url_imagen = "lupa"
        bt_buscar_ot.BackgroundImage = My.Resources.ResourceManager.GetObject(url_imagen)
        bt_buscar_ot.BackgroundImageLayout = ImageLayout.Zoom
        bt_buscar_ot.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_buscar_ot.Click, AddressOf buscar_ot_en_contratos

        ' Cells are given explicitly, so the add order does not matter; column 1 of row 0 stays
        ' empty.
        tlp_ot.Controls.Add(ck_new, 0, 0)
        tlp_ot.Controls.Add(RB_Tnp, 2, 0)
        tlp_ot.Controls.Add(bt_guardar, 3, 0)


        tlp_ot.Controls.Add(bt_eliminar_ot, 3, 3)
        tlp_ot.Controls.Add(tb_ot, 0, 1)
        tlp_ot.SetColumnSpan(tb_ot, 3)
        tlp_ot.Controls.Add(lbx_ot, 0, 2)
        tlp_ot.SetColumnSpan(lbx_ot, 3)
        ' Spanning rows 2 to 4 gives the suggestion list the height below the textbox, while
        ' column 3 keeps the buttons beside it.
        tlp_ot.SetRowSpan(lbx_ot, 3)
        tlp_ot.Controls.Add(bt_orden, 3, 1)
        tlp_ot.Controls.Add(bt_buscar_ot, 3, 2)
        GB_ot.Controls.Add(tlp_ot)
        Return GB_ot

    End Function
    ''' <summary>
    ''' Adds one empty pricing row to tlp_lineas: the line textbox in column 0, description and unit
    ''' labels in 1 and 2, quantity in 3, unit price in 4 and the amount label in 5.
    ''' </summary>
    Private Sub bt_linea_nueva(sender As Object, e As EventArgs)
        Dim _Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim _Consultas As New JalnoVio.Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_mas As New Button
        bt_mas = sender
        Dim clasificacion As String = "PU"
        Dim rb As New RadioButton
        ' Takes the Tag of the checked radio button in gb_clasificacion as the classification for
        ' this row.
        clasificacion = gb_clasificacion.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked).Tag
        Dim tb_linea As New TextBox
        Dim tb_cantidad As New TextBox
        Dim lb_descripcion As New Label
        Dim lb_unidad As New Label
        Dim lb_precio_unitario As New Label
        Dim lb_importe As New Label
        tb_linea = _Funciones.crear_cuadro_herramienta(2, "tb_linea", "", "", 1)
        tb_cantidad = _Funciones.crear_cuadro_herramienta(2, "tb_cantidad", "", "", 1)
        lb_descripcion = _Funciones.crear_cuadro_herramienta(4, "lb_descripcion", "", "", 1)
        lb_unidad = _Funciones.crear_cuadro_herramienta(4, "lb_unidad", "", "", 1)
        lb_precio_unitario = _Funciones.crear_cuadro_herramienta(4, "lb_precio_unitario", "", "", 1)
        ' The classification reaches the amount label through the fourth argument, the slot the
        ' other builders fill with help texts.
        lb_importe = _Funciones.crear_cuadro_herramienta(4, "lb_importe", "", clasificacion, 1)
        Dim fila_actual As Integer = 0
        ' Scans column 0 downwards for the first empty cell. For example, with controls in rows 0,
        ' 1 and 2 the loop stops at 3, and a gap in column 0 above filled rows is reused first.
        While tlp_lineas.GetControlFromPosition(0, fila_actual) IsNot Nothing
            fila_actual += 1
        End While
        'añadimos los controles a la primera fila libre
        tlp_lineas.Controls.Add(tb_linea, 0, fila_actual)
        tlp_lineas.Controls.Add(tb_cantidad, 3, fila_actual)
        tlp_lineas.Controls.Add(lb_descripcion, 1, fila_actual)
        tlp_lineas.Controls.Add(lb_unidad, 2, fila_actual)
        tlp_lineas.Controls.Add(lb_precio_unitario, 4, fila_actual)
        tlp_lineas.Controls.Add(lb_importe, 5, fila_actual)
    End Sub
    ''' <summary>
    ''' Replaces whatever sits in cell (0,5) of tlp_formato_tnp with a fresh price list group for
    ''' the current asunto, spanning 8 columns and 20 rows.
    ''' </summary>
    Private Sub cargar_preciario(sender As Object, e As EventArgs) 'funcion para crear el formulario que carga los datos del producto en si
        Dim bt_mas As New Button
        bt_mas = sender
        Dim gb_anterior As Control = tlp_formato_tnp.GetControlFromPosition(0, 5)
        tlp_formato_tnp.Controls.Remove(gb_anterior)
        ' Disposing, not just removing, frees the old group and its grid. It also raises Disposed,
        ' which crear_gb_preciario uses to dispose that group's ToolTip.
        If gb_anterior IsNot Nothing Then gb_anterior.Dispose()
        'creamos el groupbox para añadir a la tabla grande
        Dim gb_preciario As New GroupBox
        gb_preciario = crear_gb_preciario(_asunto)
        'añadimos el gb_preciario a la tabla original
        tlp_formato_tnp.Controls.Add(gb_preciario, 0, 5)
        tlp_formato_tnp.SetColumnSpan(gb_preciario, 8)
        tlp_formato_tnp.SetRowSpan(gb_preciario, 20)
    End Sub
    ''' <summary>
    ''' Builds the price list group. Row 0 holds the search panel over columns 0 to 3 and the
    ''' refresh button in column 4. Row 1 holds the grid across 10 columns, first loaded with the
    ''' rows of the current asunto whose descripcion contains the search box text.
    ''' </summary>
    Function crear_gb_preciario(id_asunto As Integer) As GroupBox
        Dim _Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim _Consultas As New JalnoVio.Consultas(_asunto, _auth_id, _id_cliente)

        Dim tooltip As New ToolTip

        Dim gb_preciario As New GroupBox
        gb_preciario = _Funciones.crear_groupbox_generico("gb_preciario", "Preciario", "Preciario correspondiente al asunto seleccionado")

        '-------------------------------------------------------------------------------------------------
        '   dejamos creado el tlp_preciario
        '-------------------------------------------------------------------------------------------------
        Dim tlp_preciario As New TableLayoutPanel
        tlp_preciario = _Funciones.crear_tlp(10, 2, "tlp_preciario", 1)
        tlp_preciario.RowStyles.Clear()
        ' Each pass adds a 75 px style followed by a percent style, so row 0 gets 75 px and row 1,
        ' where the grid goes, gets the percent share of the remaining height.
        For fila As Integer = 0 To tlp_preciario.RowCount - 1
            tlp_preciario.RowStyles.Add(New RowStyle(SizeType.Absolute, 75))
            tlp_preciario.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
        Next
        'CREAMOS EL TLP_BUSCAR_LINEA(Contiene los controles para buscar una linea en concreto de preciario, Cuadro de texto y botón de buscar)
        Dim tlp_buscar_linea As New TableLayoutPanel
        tlp_buscar_linea = _Funciones.crear_tlp(4, 1, "tlp_buscar_linea", 0)       'creamos la tabla de búsqueda
        Dim tb_buscar As New TextBox
        tb_buscar = _Funciones.crear_cuadro_herramienta(2, "tb_buscar", "", "Introduce el texto que deseas buscar", 1)
        tb_buscar.Multiline = True
        tb_buscar.Font = New System.Drawing.Font("arial", 14, System.Drawing.FontStyle.Bold)
        Dim bt_buscar As New Button
        'Llamamos al método para crear el botón, le decimos el tipo(5), el id y el tooltip.
        bt_buscar = _Funciones.crear_cuadro_herramienta(5, "bt_buscar", "", "Busca las lineas que contienen los caracteres introducidos", 1)
        Dim bt_buscar_url As String = "lupa"
        bt_buscar.TextAlign = ContentAlignment.BottomCenter
        bt_buscar.BackgroundImage = My.Resources.ResourceManager.GetObject(bt_buscar_url)
        bt_buscar.BackgroundImageLayout = ImageLayout.Zoom
        bt_buscar.TextImageRelation = TextImageRelation.ImageAboveText
        ' sender is declared As Button; VB's relaxed delegate conversion lets the handler
        ' subscribe to Click, and it uses the button's Parent to find the search box.
        AddHandler bt_buscar.Click, AddressOf buscar_linea_preciario

        tlp_buscar_linea.Controls.Add(tb_buscar, 0, 0)              'añadimos cuadro de texto a la tabla de búsqueda en la posicion 0,0
        tlp_buscar_linea.SetColumnSpan(tb_buscar, 3)              'decimos que el cuadro de texto ocupe las 3 primeras columnas
        tlp_buscar_linea.Controls.Add(bt_buscar, 3, 0)             'añadimos el botón de buscar en la ultima columna

        'CREAMOS EL BOTÓN PARA CREAR LA TABLA DEL PRECIARIO
        Dim bt_actualizar As New Button
        bt_actualizar = _Funciones.crear_cuadro_herramienta(5, "bt_actualizar_preciario", "", "Regenera la tabla con el preciario completo", 1)
        Dim bt_actualizar_url As String = "actualizar1"
        bt_actualizar.BackgroundImage = My.Resources.ResourceManager.GetObject(bt_actualizar_url)
        bt_actualizar.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_actualizar.Click, AddressOf actualizar_preciario


        Dim dtg_lineas_contrato As New DataGridView
        Dim dt As New DataTable
        ' Returns id_preciario, linea, descripcion, unidad and precio_unitario for the grid,
        ' limited to the current asunto.
        dt = _Funciones.Consulta_datatable("SELECT id_preciario, linea, descripcion, unidad, precio_unitario FROM gstpr_prod_preciario WHERE descripcion LIKE '%" & tb_buscar.Text & "%' AND id_asunto = " & _asunto)
        dtg_lineas_contrato = _Funciones.crear_datagridview(dt, "dtg_lineas_contrato", 15, 1)

        'Añadimos los elementos al tlp
        tlp_preciario.Controls.Add(dtg_lineas_contrato, 0, 1)
        tlp_preciario.SetColumnSpan(dtg_lineas_contrato, 10)
        tlp_preciario.Controls.Add(tlp_buscar_linea, 0, 0)    'BUSCAR LINEA EN EL DATAGRIDVIEW
        tlp_preciario.SetColumnSpan(tlp_buscar_linea, 4)
        tlp_preciario.Controls.Add(bt_actualizar, 4, 0)
        gb_preciario.Controls.Add(tlp_preciario)
        ' Each button returned by ObtenerControles gets its Tag as tooltip text through the one
        ' shared ToolTip.
        For Each control In _Funciones.ObtenerControles(Of Button)(gb_preciario)
            Dim bt As New Button
            bt = control
            tooltip.SetToolTip(bt, bt.Tag)
        Next
        ' The ToolTip is not a child control, so it is disposed explicitly with the group, for
        ' example when cargar_preciario replaces it.
        AddHandler gb_preciario.Disposed, Sub() tooltip.Dispose()
        Return gb_preciario
    End Function
    'funcion para filtrar datos del tlp_preciario con el textbox de búsqueda
    Private Sub buscar_linea_preciario(sender As Button, e As EventArgs)
        ' Filters the grid by the typed text. It reads tb_buscar next to the clicked button, finds
        ' gb_preciario in the form and tlp_preciario inside it, then swaps the grid at (0,1) for
        ' one built from a new query.
        Dim _Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim _Consultas As New JalnoVio.Consultas(_asunto, _auth_id, _id_cliente)
        Dim _Formatos_Excel As New JalnoVio.Formatos_Excel(_asunto, _auth_id, _id_cliente)
        'Obtenemos los controles necesarios para crear la tabla y llenarla de información
        Dim bt As New Button
        bt = sender    'cargamos el botón que ha llamado a la función
        'Cargamos el cuadro de búsqueda
        Dim tb_buscar As New TextBox
        ' The button sits in tlp_buscar_linea beside tb_buscar, so searching its Parent finds the
        ' box of this same group.
        For Each control In _Funciones.ObtenerControles(Of TextBox)(bt.Parent)
            If control.Name = "tb_buscar" Then
                tb_buscar = control
            End If
        Next
        'seleccionamos el groupbox que contiene el tlp_preciario
        Dim gb_preciario As New GroupBox
        ' Searched by name from the whole form; if several groups matched, the loop keeps the last
        ' one.
        For Each control In _Funciones.ObtenerControles(Of GroupBox)(Me)
            If control.Name = "gb_preciario" Then
                gb_preciario = control
            End If
        Next
        'Seleccionamos el tlp_preciario
        Dim tlp_preciario As New TableLayoutPanel
        For Each control In _Funciones.ObtenerControles(Of TableLayoutPanel)(gb_preciario)
            If control.Name = "tlp_preciario" Then
                tlp_preciario = control
            End If
        Next
        'eliminamos el dtg_lineas_contrato del tlp_preciario
        Dim dtg_anterior As Control = tlp_preciario.GetControlFromPosition(0, 1)
        tlp_preciario.Controls.Remove(dtg_anterior)
        If dtg_anterior IsNot Nothing Then dtg_anterior.Dispose()
        'Obtenemos los datos
        Dim dtg_lineas_contrato As New DataGridView
        Dim dt As New DataTable
        ' Doubles each backslash and apostrophe before the text enters the quoted LIKE pattern, so
        ' a'b\c becomes a''b\\c. % and _ stay as typed and still act as wildcards.
        Dim texto_buscar As String = tb_buscar.Text.Replace("\", "\\").Replace("'", "''")
        dt = _Funciones.Consulta_datatable("SELECT id_preciario, linea, descripcion, unidad, precio_unitario FROM gstpr_prod_preciario WHERE descripcion LIKE '%" & texto_buscar & "%' AND id_asunto = " & _asunto)
        dtg_lineas_contrato = _Funciones.crear_datagridview(dt, "dtg_lineas_contrato", 15, 1)
        'Agregamos el dtg_lineas_contrato
        tlp_preciario.Controls.Add(dtg_lineas_contrato, 0, 1)
        ' Same span as the grid built in crear_gb_preciario, so the layout does not shift after a
        ' search.
        tlp_preciario.SetColumnSpan(dtg_lineas_contrato, 10)
    End Sub
    'funcion que regenera el datagridview del preciario y lo pone al completo
    Private Sub actualizar_preciario(sender As Button, e As EventArgs)
        ' Reloads the full preciario of the asunto, ignoring the search text. It uses the same
        ' find-by-name and replace-cell-(0,1) steps as buscar_linea_preciario.
        Dim _Funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim _Consultas As New JalnoVio.Consultas(_asunto, _auth_id, _id_cliente)
        Dim _Formatos_Excel As New JalnoVio.Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        'cargamos el gb_preciario
        Dim gb_preciario As New GroupBox
        For Each control In _Funciones.ObtenerControles(Of GroupBox)(Me)
            If control.Name = "gb_preciario" Then
                gb_preciario = control
            End If
        Next
        'Seleccionamos el tlp_preciario
        Dim tlp_preciario As New TableLayoutPanel
        For Each control In _Funciones.ObtenerControles(Of TableLayoutPanel)(gb_preciario)
            If control.Name = "tlp_preciario" Then
                tlp_preciario = control
            End If
        Next
        'eliminamos el dtg_lineas_contrato del tlp_preciario
        Dim dtg_anterior As Control = tlp_preciario.GetControlFromPosition(0, 1)
        tlp_preciario.Controls.Remove(dtg_anterior)
        If dtg_anterior IsNot Nothing Then dtg_anterior.Dispose()
        'Obtenemos los datos
        Dim dtg_lineas_contrato As New DataGridView
        Dim dt As New DataTable
        ' No descripcion filter, so every preciario row of the current asunto comes back.
        dt = _Funciones.Consulta_datatable("SELECT id_preciario, linea, descripcion, unidad, precio_unitario FROM gstpr_prod_preciario WHERE  id_asunto = " & _asunto)
        dtg_lineas_contrato = _Funciones.crear_datagridview(dt, "dtg_lineas_contrato", 15, 1)
        'Agregamos el dtg_lineas_contrato
        tlp_preciario.Controls.Add(dtg_lineas_contrato, 0, 1)
        tlp_preciario.SetColumnSpan(dtg_lineas_contrato, 10)
    End Sub
End Class
