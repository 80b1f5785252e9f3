' Builds the union configurator screen for one isometric: on load it maximizes the form, fills
' each group box with a grid of controls, places the action buttons on the main layout panel and
' finally calls llenar_gb_datos_uniones. Every crear_tlp_* method follows one pattern: remove the
' first TableLayoutPanel already in its group box, build a new one, wire its handlers and return
' it so the caller can add it, which lets a box be rebuilt by calling the method again. The unions
' grid is filtered by the form's id_isometrico and carries its own search text box. The
' element-type and diameter grids are button palettes loaded from database lists, and the two
' element panels are identical label and text-box forms. Each method creates its own Funciones and
' Funciones_crear_tlp instances from _asunto, _auth_id and _id_cliente.
Partial Public Class Configurador_uniones
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Order matters here: the unions grid is built from id_isometrico before the title is looked
    ''' up, and llenar_gb_datos_uniones runs only after every group box holds its panel and the
    ''' filler-material combo is in place.
    ''' </summary>
    Private Sub Configurador_uniones_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim f_cffs As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_cffs_c As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim cc_c As New TableLayoutPanel

        Me.WindowState = FormWindowState.Maximized

        Dim tlp_uni = New TableLayoutPanel

        Dim tlp_iso_data = New TableLayoutPanel
        ' The instance created on the line above is discarded; only controls inside the panel
        ' returned by cargar_tlp_iso get handlers.
        tlp_iso_data = f_cffs.cargar_tlp_iso
        ' Only the first list box named lbx_iso gets the Leave handler, and only the first tb_iso
        ' below gets KeyDown; if neither name is present the loops end without wiring anything.
        For Each ctrl In f_cffs.ObtenerControles(Of ListBox)(tlp_iso_data)
            If ctrl.Name = "lbx_iso" Then
                Dim lbx_ant As New ListBox
                lbx_ant = ctrl
                AddHandler lbx_ant.Leave, AddressOf cargar_groupbox_uniones
                Exit For
            End If
        Next
        For Each ctrl In f_cffs.ObtenerControles(Of TextBox)(tlp_iso_data)
            If ctrl.Name = "tb_iso" Then
                Dim tb_ant As New TextBox
                tb_ant = ctrl
                AddHandler tb_ant.KeyDown, AddressOf cargar_groupbox_uniones2
                Exit For
            End If
        Next

        Dim tlp_cj = New TableLayoutPanel
        ' crear_tlp_uniones also removes any earlier grid from gb_uniones, so adding its result
        ' below leaves a single grid in the box.
        tlp_cj = crear_tlp_uniones(id_isometrico)

        Dim isometrico_buscado As String = ""
        ' The isometric's code is read only to build the window title.
        isometrico_buscado = f_cffs.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")
        Me.Text = "Configurador Uniones " & isometrico_buscado

        gb_uniones.Controls.Add(tlp_cj)

        Dim bt_elem1_2 As New Button
        ' In this file the first argument of crear_cuadro_herramienta matches the control kind the
        ' result is used as: 5 for Buttons, 1 for the ComboBox, 4 for Labels and 2 for TextBoxes.
        bt_elem1_2 = f_cffs.crear_cuadro_herramienta(5, "bt_elem1_2", "ELEM (1 + 2)", 1, 1)
        AddHandler bt_elem1_2.Click, AddressOf datos_elem1_2

        Dim bt_elem1 As New Button
        bt_elem1 = f_cffs.crear_cuadro_herramienta(5, "bt_elemento1", "ELEMENTO 1", 1, 1)
        AddHandler bt_elem1.Click, AddressOf datos_elemento1

        Dim bt_elem2 As New Button
        bt_elem2 = f_cffs.crear_cuadro_herramienta(5, "bt_elemento2", "ELEMENTO 2", 1, 1)
        AddHandler bt_elem2.Click, AddressOf datos_elemento2

        Dim bt_limpiar As New Button
        bt_limpiar = f_cffs.crear_cuadro_herramienta(5, "bt_limpiar", "", 1, 1)
        Dim img_limpiar As String = "limpiar"
        ' The image is fetched by resource name; with empty text the zoomed image alone fills the
        ' button.
        bt_limpiar.BackgroundImage = My.Resources.ResourceManager.GetObject(img_limpiar)
        bt_limpiar.BackgroundImageLayout = ImageLayout.Zoom
        bt_limpiar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_limpiar.BackColor = SystemColors.Control
        ' The lambda ignores sender and e, so limpiar is called without parameters.
        AddHandler bt_limpiar.Click, Sub() limpiar()

        Dim cb_material_aporte As New ComboBox
        cb_material_aporte = f_cffs.crear_cuadro_herramienta(1, "cb_material_aporte", "", 0, 1)

        Dim dt_material_aporte = New DataTable
        ' Only rows with no f_eliminar value and flagged as material_aporte fill the combo, shown
        ' by material_base and keyed by id_material_base.
        dt_material_aporte = f_cffs.Consulta_datatable("SELECT * FROM gstpr_calidad_material_base WHERE f_eliminar IS NULL AND materialbase_aporte = 'material_aporte'")
        f_cffs.cargar_combobox2(cb_material_aporte, dt_material_aporte, "material_base", "id_material_base")

        ' DropDownList allows choosing only loaded rows; with IntegralHeight off the list is
        ' exactly the group box height minus 15, e.g. 185 pixels for a 200-pixel box.
        cb_material_aporte.DropDownStyle = ComboBoxStyle.DropDownList
        cb_material_aporte.IntegralHeight = False
        cb_material_aporte.DropDownHeight = gb_material_aporte.Height - 15

        Dim bt_guardar As New Button
        bt_guardar = f_cffs.crear_cuadro_herramienta(5, "bt_guardar", "", 1, 1)
        Dim img_guardar As String = "checkverde"
        bt_guardar.BackgroundImage = My.Resources.ResourceManager.GetObject(img_guardar)
        bt_guardar.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_guardar.BackColor = SystemColors.Control
        AddHandler bt_guardar.Click, AddressOf guardar

        Dim tlp_elemento1 = New TableLayoutPanel
        tlp_elemento1 = crear_tlp_elemento1()
        gb_elemento1.Controls.Add(tlp_elemento1)

        Dim tlp_elemento2 = New TableLayoutPanel
        tlp_elemento2 = crear_tlp_elemento2()
        gb_elemento2.Controls.Add(tlp_elemento2)

        Dim tlp_elementos = New TableLayoutPanel
        tlp_elementos = crear_tlp_tipos_elemento()
        gb_elementos.Controls.Add(tlp_elementos)

        Dim tlp_diametros = New TableLayoutPanel
        tlp_diametros = crear_tlp_diametros()
        gb_diametros.Controls.Add(tlp_diametros)

        Dim tlp_schedule = New TableLayoutPanel
        tlp_schedule = crear_tlp_schedule()
        gb_schedule.Controls.Add(tlp_schedule)

        Dim tlp_material = New TableLayoutPanel
        tlp_material = crear_tlp_material()
        gb_material.Controls.Add(tlp_material)

        Dim tlp_rating = New TableLayoutPanel
        tlp_rating = crear_tlp_rating()
        gb_rating.Controls.Add(tlp_rating)

        Dim tlp_coladas = New TableLayoutPanel
        tlp_coladas = crear_tlp_coladas()
        gb_coladas.Controls.Add(tlp_coladas)

        ' The three element buttons sit in row 0 at columns 6, 8 and 10, each spanning two
        ' columns, so together they cover columns 6 to 11 without overlap.
        Me.tlp_configurador_uniones.Controls.Add(bt_elem1, 6, 0)
        Me.tlp_configurador_uniones.SetColumnSpan(bt_elem1, 2)

        Me.tlp_configurador_uniones.Controls.Add(bt_elem1_2, 8, 0)
        Me.tlp_configurador_uniones.SetColumnSpan(bt_elem1_2, 2)

        Me.tlp_configurador_uniones.Controls.Add(bt_elem2, 10, 0)
        Me.tlp_configurador_uniones.SetColumnSpan(bt_elem2, 2)

        ' The isometric search block takes the top-left corner, four columns wide and three rows
        ' tall.
        Me.tlp_configurador_uniones.Controls.Add(tlp_iso_data, 0, 0)
        Me.tlp_configurador_uniones.SetColumnSpan(tlp_iso_data, 4)
        Me.tlp_configurador_uniones.SetRowSpan(tlp_iso_data, 3)

        ' Save and clear share row 4, with clear at column 10 and save at column 11.
        Me.tlp_configurador_uniones.Controls.Add(bt_guardar, 11, 4)
        Me.tlp_configurador_uniones.Controls.Add(bt_limpiar, 10, 4)

        gb_elementos.Controls.Add(tlp_elementos)
        gb_diametros.Controls.Add(tlp_diametros)
        gb_rating.Controls.Add(tlp_rating)
        ' The combo is added only after its DropDownHeight was taken from gb_material_aporte's
        ' height.
        gb_material_aporte.Controls.Add(cb_material_aporte)

        llenar_gb_datos_uniones()

    End Sub
    ''' <summary>
    ''' Returns a new unions grid filtered to the given isometric; the caller must add it to
    ''' gb_uniones.
    ''' </summary>
    Public Function crear_tlp_uniones(id_isometrico As Integer) As TableLayoutPanel
        Dim f_cffs As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_cffs_c As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim cc_c As New TableLayoutPanel

        ' Only the first TableLayoutPanel found is removed, so one grid remains as long as each
        ' call's result replaces the last.
        For Each ctrl In f_cffs.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            cc_c = ctrl
            gb_uniones.Controls.Remove(cc_c)
            Exit For
        Next

        Dim sql_uniones As String = ""
        Dim col_sql_uniones As String = ""

        ' Maps the event name Click to valores_uniones; the same map goes to the grid generator
        ' and is stored on the search text box.
        Dim dicc_m As New Dictionary(Of String, [Delegate]) From {
            {"Click", New EventHandler(AddressOf valores_uniones)}
        }

        ' The same filter is passed twice: mode 0 yields the query text and mode 1 the column text
        ' paired with it.
        sql_uniones = f_cffs.texto_consulta_union("", "", " u.id_isometrico = " & id_isometrico, 0)
        col_sql_uniones = f_cffs.texto_consulta_union("", "", " u.id_isometrico = " & id_isometrico, 1)

        cc_c = f_cffs_c.generar_tlp_completo_sin_acciones_gpt("1,4", 35, 11, 1, sql_uniones, 4, "tlp_uniones", 40, 16, col_sql_uniones, dicc_m)

        Dim tb_p As New TextBox
        ' The search text box is taken from inside the generated grid, so it can only be found
        ' after the generator has run.
        tb_p = f_cffs.buscar_tb_en_tlp(cc_c)

        ' The column text and the handler map travel on the text box itself, in AccessibleName and
        ' Tag, so code that receives only this control can reach both.
        tb_p.AccessibleName = col_sql_uniones
        tb_p.Tag = dicc_m
        ' Filtering is routed to filtrar_botones2 of this call's Funciones_crear_tlp instance, and
        ' key presses to TextBox_EnterPressed.
        RegistrarTextBox(tb_p, AddressOf f_cffs_c.filtrar_botones2)
        AddHandler tb_p.KeyDown, AddressOf TextBox_EnterPressed


        Return cc_c
    End Function
    ''' <summary>
    ''' Builds the element 1 form as five rows, each with a caption label in column 0 and a text box
    ''' spanning columns 1 to 3.
    ''' </summary>
    Function crear_tlp_elemento1() As TableLayoutPanel

        Dim f_cffs As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_cffs_c As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim cc_c As New TableLayoutPanel

        For Each ctrl In f_cffs.ObtenerControles(Of TableLayoutPanel)(gb_elemento1)
            cc_c = ctrl
            gb_elemento1.Controls.Remove(cc_c)
            Exit For
        Next

        ' As with the other crear_tlp calls in this file, the first two arguments are columns then
        ' rows: 4 columns, 5 rows.
        cc_c = f_cffs_c.crear_tlp(4, 5, "tlp_elemento1", 1)

        Dim lb_elemento As New Label
        lb_elemento = f_cffs.crear_cuadro_herramienta(4, "lb_elemento", "Elemento", 0, 1)
        Dim lb_diametro As New Label
        lb_diametro = f_cffs.crear_cuadro_herramienta(4, "lb_diametro", "Diámetro", 0, 1)
        Dim lb_rating As New Label
        lb_rating = f_cffs.crear_cuadro_herramienta(4, "lb_rating", "Rating", 0, 1)
        Dim lb_reduccion As New Label
        lb_reduccion = f_cffs.crear_cuadro_herramienta(4, "lb_reduccion", "Reduccion", 0, 1)
        Dim lb_colada As New Label
        lb_colada = f_cffs.crear_cuadro_herramienta(4, "lb_colada", "Colada", 0, 1)

        Dim tb_elemento As New TextBox
        tb_elemento = f_cffs.crear_cuadro_herramienta(2, "tb_elemento", "", 0, 0)
        Dim tb_diametro As New TextBox
        tb_diametro = f_cffs.crear_cuadro_herramienta(2, "tb_diametro", "", 0, 0)
        Dim tb_rating As New TextBox
        tb_rating = f_cffs.crear_cuadro_herramienta(2, "tb_rating", "", 0, 0)
        Dim tb_reduccion As New TextBox
        tb_reduccion = f_cffs.crear_cuadro_herramienta(2, "tb_reduccion", "", 0, 0)
        Dim tb_colada As New TextBox
        tb_colada = f_cffs.crear_cuadro_herramienta(2, "tb_colada", "", 0, 0)

        cc_c.Controls.Add(lb_elemento, 0, 0)
        ' A span set before the control is added still applies once it is placed, so each box
        ' covers column 1 plus the next two.
        cc_c.SetColumnSpan(tb_elemento, 3)
        cc_c.Controls.Add(tb_elemento, 1, 0)

        cc_c.Controls.Add(lb_diametro, 0, 1)
        cc_c.SetColumnSpan(tb_diametro, 3)
        cc_c.Controls.Add(tb_diametro, 1, 1)

        cc_c.Controls.Add(lb_rating, 0, 2)
        cc_c.SetColumnSpan(tb_rating, 3)
        cc_c.Controls.Add(tb_rating, 1, 2)

        cc_c.Controls.Add(lb_reduccion, 0, 3)
        cc_c.SetColumnSpan(tb_reduccion, 3)
        cc_c.Controls.Add(tb_reduccion, 1, 3)

        cc_c.Controls.Add(lb_colada, 0, 4)
        cc_c.SetColumnSpan(tb_colada, 3)
        cc_c.Controls.Add(tb_colada, 1, 4)

        ' Every label in the panel, meaning the five captions, sends its click to
        ' asignar_datos_manual with the clicked label as sender.
        For Each ctrl In f_cffs.ObtenerControles(Of Label)(cc_c)
            Dim lb_ctrl_c As New Label
            lb_ctrl_c = ctrl
            AddHandler lb_ctrl_c.Click, AddressOf asignar_datos_manual
        Next

        Return cc_c
    End Function
    ''' <summary>
    ''' Same layout as crear_tlp_elemento1 under the panel name tlp_elemento2; the child controls
    ''' reuse element 1's names, so any lookup by name has to be limited to one panel.
    ''' </summary>
    Function crear_tlp_elemento2() As TableLayoutPanel

        Dim f_cffs As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_cffs_c As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim cc_c As New TableLayoutPanel

        For Each ctrl In f_cffs.ObtenerControles(Of TableLayoutPanel)(gb_elemento2)
            cc_c = ctrl
            gb_elemento2.Controls.Remove(cc_c)
            Exit For
        Next

        cc_c = f_cffs_c.crear_tlp(4, 5, "tlp_elemento2", 1)

        Dim lb_elemento As New Label
        lb_elemento = f_cffs.crear_cuadro_herramienta(4, "lb_elemento", "Elemento", 0, 1)
        Dim lb_diametro As New Label
        lb_diametro = f_cffs.crear_cuadro_herramienta(4, "lb_diametro", "Diámetro", 0, 1)
        Dim lb_rating As New Label
        lb_rating = f_cffs.crear_cuadro_herramienta(4, "lb_rating", "Rating", 0, 1)
        Dim lb_reduccion As New Label
        lb_reduccion = f_cffs.crear_cuadro_herramienta(4, "lb_reduccion", "Reduccion", 0, 1)
        Dim lb_colada As New Label
        lb_colada = f_cffs.crear_cuadro_herramienta(4, "lb_colada", "Colada", 0, 1)

        Dim tb_elemento As New TextBox
        tb_elemento = f_cffs.crear_cuadro_herramienta(2, "tb_elemento", "", 0, 0)
        Dim tb_diametro As New TextBox
        tb_diametro = f_cffs.crear_cuadro_herramienta(2, "tb_diametro", "", 0, 0)
        Dim tb_rating As New TextBox
        tb_rating = f_cffs.crear_cuadro_herramienta(2, "tb_rating", "", 0, 0)
        Dim tb_reduccion As New TextBox
        tb_reduccion = f_cffs.crear_cuadro_herramienta(2, "tb_reduccion", "", 0, 0)
        Dim tb_colada As New TextBox
        tb_colada = f_cffs.crear_cuadro_herramienta(2, "tb_colada", "", 0, 0)

        cc_c.Controls.Add(lb_elemento, 0, 0)
        cc_c.SetColumnSpan(tb_elemento, 3)
        cc_c.Controls.Add(tb_elemento, 1, 0)

        cc_c.Controls.Add(lb_diametro, 0, 1)
        cc_c.SetColumnSpan(tb_diametro, 3)
        cc_c.Controls.Add(tb_diametro, 1, 1)

        cc_c.Controls.Add(lb_rating, 0, 2)
        cc_c.SetColumnSpan(tb_rating, 3)
        cc_c.Controls.Add(tb_rating, 1, 2)

        cc_c.Controls.Add(lb_reduccion, 0, 3)
        cc_c.SetColumnSpan(tb_reduccion, 3)
        cc_c.Controls.Add(tb_reduccion, 1, 3)

        cc_c.Controls.Add(lb_colada, 0, 4)
        cc_c.SetColumnSpan(tb_colada, 3)
        cc_c.Controls.Add(tb_colada, 1, 4)

        For Each ctrl In f_cffs.ObtenerControles(Of Label)(cc_c)
            Dim lb_ctrl_c As New Label
            lb_ctrl_c = ctrl
            AddHandler lb_ctrl_c.Click, AddressOf asignar_datos_manual
        Next

        Return cc_c
    End Function
    ''' <summary>
    ''' Builds a six-column palette with one button per piece type that has nombre_wm set; each
    ''' button opens crear_cj_form with its own name.
    ''' </summary>
    Public Function crear_tlp_tipos_elemento() As TableLayoutPanel
        Dim f_cffs As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_cffs_c As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim cc_c As New TableLayoutPanel

        For Each ctrl In f_cffs.ObtenerControles(Of TableLayoutPanel)(gb_elementos)
            cc_c = ctrl
            gb_elementos.Controls.Remove(cc_c)
            Exit For
        Next

        Dim lista_o_consulta As New List(Of String)

        lista_o_consulta = f_cffs.consulta_lista_string("SELECT p.id_tipo_pieza as id, p.nombre_wm as cod FROM gstpr_prod_list_tipos_piezas as p WHERE p.nombre_wm IS NOT NULL")

        Dim tope As Integer = lista_o_consulta.Count

        Dim columnas As Integer = 6

        ' Rows are the rounded-up quotient plus one: 13 types over 6 columns give 13 \ 6 + 1 = 3
        ' filled rows plus one, so 4; 12 types give 2 + 1 = 3.
        cc_c = f_cffs_c.crear_tlp(columnas, If(tope Mod columnas <> 0, tope \ columnas + 1, tope \ columnas) + 1, "tlp_elementos", 1)
        ' The diameters panel carries the same "BTT" tag.
        cc_c.Tag = "BTT"
        ' Eliminar filas predeterminadas
        cc_c.RowStyles.Clear()

        ' Agregar filas personalizadas
        For i As Integer = 0 To cc_c.RowCount - 1
            ' Row height is the panel height split evenly with a floor of 35 pixels: 200 pixels
            ' over 4 rows gives 50, over 8 rows gives 25, which is raised to 35.
            Dim height_rs As Integer = CInt(cc_c.Height / cc_c.RowCount)
            If height_rs < 35 Then height_rs = 35
            cc_c.RowStyles.Add(New RowStyle(SizeType.Absolute, height_rs))
        Next

        ' f and c are the row and column for the next button, filling left to right.
        Dim f As Integer = 0
        Dim c As Integer = 0

        For Each linea_wm As String In lista_o_consulta

            Dim bt_elemento As New Button

            ' Name and Text both hold the full list string; the click handler reads Name.
            bt_elemento = f_cffs.crear_cuadro_herramienta(5, linea_wm, linea_wm, 0, 1)
            bt_elemento.Dock = DockStyle.Fill

            ' bt_elemento is declared inside the loop, so each lambda captures its own button and
            ' passes that button's name.
            AddHandler bt_elemento.Click, Sub() f_cffs.crear_cj_form(bt_elemento.Name)

            Dim tt_elemento As New ToolTip()
            tt_elemento.SetToolTip(bt_elemento, linea_wm)

            cc_c.Controls.Add(bt_elemento, c, f)

            ' After the last column (index 5 here) placement wraps to column 0 of the next row.
            If c >= cc_c.ColumnCount - 1 Then
                c = 0
                f += 1
            Else
                c += 1
            End If

            ' Drops the first space-separated word and keeps the rest with a leading space: "A B
            ' C" gives " B C", and a single word gives an empty caption.
            Dim text_btf As String = ""
            For i = 0 To bt_elemento.Text.Split(" ").Count - 1
                If i >= 1 Then
                    text_btf &= " " & bt_elemento.Text.Split(" ")(i)
                End If
            Next

            ' The shortened caption is drawn into a bitmap that becomes the visible face of the
            ' button.
            Dim bm_ctrl As Bitmap = f_cffs.convertir_texto_imagen(text_btf, 0, 12)

            bt_elemento.BackgroundImage = bm_ctrl
            bt_elemento.BackgroundImageLayout = ImageLayout.Center
            bt_elemento.TextImageRelation = TextImageRelation.ImageAboveText
            ' Transparent 1-point text hides the real Text behind the image, while the tooltip
            ' still shows the full string.
            bt_elemento.ForeColor = Color.Transparent
            bt_elemento.TextAlign = ContentAlignment.BottomRight
            bt_elemento.Font = New Font("arial", 1, FontStyle.Regular)

        Next

        Return cc_c

    End Function
    ''' <summary>
    ''' Builds the diameter palette in the same way as the element types, but with three columns.
    ''' </summary>
    Public Function crear_tlp_diametros() As TableLayoutPanel
        Dim f_cffs As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_cffs_c As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim cc_c As New TableLayoutPanel

        For Each ctrl In f_cffs.ObtenerControles(Of TableLayoutPanel)(gb_diametros)
            cc_c = ctrl
            gb_diametros.Controls.Remove(cc_c)
            Exit For
        Next

        Dim lista_o_consulta As New List(Of String)

        ' Sorted by diametro_centesimal, so buttons fill row by row from the smallest diameter up.
        lista_o_consulta = f_cffs.consulta_lista_string("Select id_diametro As id, diametro_pulgadas As cod FROM gstpr_iso_diametros ORDER BY diametro_centesimal ASC;")

        Dim tope As Integer = lista_o_consulta.Count

        Dim columnas As Integer = 3

        ' For example, 10 diameters over 3 columns give 10 \ 3 + 1 = 4 filled rows plus one, so 5
        ' rows.
        cc_c = f_cffs_c.crear_tlp(columnas, If(tope Mod columnas <> 0, tope \ columnas + 1, tope \ columnas) + 1, "tlp_diametros", 1)
        cc_c.Tag = "BTT"
        ' Eliminar filas predeterminadas
        cc_c.RowStyles.Clear()

        ' Agregar filas personalizadas
        For i As Integer = 0 To cc_c.RowCount - 1
            Dim height_rs As Integer = CInt(cc_c.Height / cc_c.RowCount)
            If height_rs < 35 Then height_rs = 35
            cc_c.RowStyles.Add(New RowStyle(SizeType.Absolute, height_rs))
        Next

        Dim f As Integer = 0
        Dim c As Integer = 0

        For Each diametro As String In lista_o_consulta

            Dim bt_diam As New Button

            bt_diam = f_cffs.crear_cuadro_herramienta(5, diametro, diametro, 0, 1)
            bt_diam.Dock = DockStyle.Fill

            ' bt_diam is declared inside the loop, so each click passes its own button's name.
            AddHandler bt_diam.Click, Sub() f_cffs.crear_cj_form(bt_diam.Name)

            Dim tt_diam As New ToolTip()
            tt_diam.SetToolTip(bt_diam, diametro)

            cc_c.Controls.Add(bt_diam, c, f)

            If c >= cc_c.ColumnCount - 1 Then
                c = 0
                f += 1
            Else
                c += 1
            End If

            Dim text_btf As String = ""
            ' The same caption rule as for element types: every word after the first, joined with
            ' leading spaces.
            For i = 0 To bt_diam.Text.Split(" ").Count - 1
                If i >= 1 Then
                    text_btf &= " " & bt_diam.Text.Split(" ")(i)
                End If
            Next

            Dim bm_ctrl As Bitmap = f_cffs.convertir_texto_imagen(text_btf, 0, 12)

            bt_diam.BackgroundImage = bm_ctrl
            bt_diam.BackgroundImageLayout = ImageLayout.Center
            bt_diam.TextImageRelation = TextImageRelation.ImageAboveText
            bt_diam.ForeColor = Color.Transparent
            bt_diam.TextAlign = ContentAlignment.BottomRight
            bt_diam.Font = New Font("arial", 1, FontStyle.Regular)

        Next

        Return cc_c
    End Function

End Class
