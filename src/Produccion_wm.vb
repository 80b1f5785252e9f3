' Builds the production screen for one isometric and runs its selection and order actions. On load
' it fills the designer's tlp_produccion grid with five group boxes: tramos, unions (desglose),
' fabrication order, union fabrication and complementary data, each laid out in its own
' TableLayoutPanel. Selection state lives in the buttons themselves. A selected button is
' PaleGreen with Tag 1, an unselected one has the system colour and Tag 0, and the code reads each
' button's Name as the database id of what it stands for. Clicking a tramo marks its unions,
' elementos_seleccionados_hsh reads the marked union buttons back from the group named desglose,
' and crear_orden_fabricacion or seleccionar_orden_fabricacion turn that list into rows linking
' unions to an order. The public fields must be set before the form loads, since every helper
' builds its Funciones and Empleado objects from them.
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Deployment.Application
Public Class Produccion_wm
    ''' <summary>
    ''' Passed to every Funciones instance and stored as e_crear on every row this form inserts.
    ''' </summary>
    Public _auth_id As String
    ''' <summary>
    ''' Employee list handed to each Empleado helper behind the responsable, montador and soldador
    ''' textboxes; Load shows a message and closes the form when it is Nothing.
    ''' </summary>
    Public todosEmpleados As New List(Of String)
    ''' <summary>
    ''' Passed together with id_asunto_ and _auth_id to each Funciones helper the form creates.
    ''' </summary>
    Public id_cliente_ As Integer
    Public ids As New Hashtable
    ''' <summary>
    ''' Scopes the order work: new orders get this id_asunto, order listings filter on it, and order
    ''' codes are checked for uniqueness only within it.
    ''' </summary>
    Public id_asunto_ As Integer
    ''' <summary>
    ''' Selects which isometric's code goes into the window title and whose tramos and unions get
    ''' buttons.
    ''' </summary>
    Public id_isometrico As Integer



    ''' <summary>
    ''' Places the groups in a fixed layout: tramos at column 0 row 0, unions below them, the
    ''' fabrication order spanning columns 1 and 2 of row 0, union fabrication at column 1 row 1 and
    ''' complementary data at column 2 row 1.
    ''' </summary>
    Private Sub Produccion_wm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A Nothing list means the employees were not loaded, so the user is told to try later and
        ' the form is asked to close.
        If IsNothing(todosEmpleados) Then
            MsgBox("Empleados no cargados. intentalo mas tarde")
            Me.Close()
        End If
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim Empleados As New Empleado(id_asunto_, todosEmpleados, Now())

        ' The isometric code is used only to build the window title.
        Dim cod_isometrico As String = Funciones.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & id_isometrico, "cod_isometrico")
        Me.Text = "Produccion del isometrico " & cod_isometrico

        Dim gb_tramos As New GroupBox
        gb_tramos = crear_gb_tramos(9, id_isometrico)
        tlp_produccion.Controls.Add(gb_tramos, 0, 0)
        Dim gb_desglose As New GroupBox
        gb_desglose = crear_gb_desglose(3, id_isometrico)
        tlp_produccion.Controls.Add(gb_desglose, 0, 1)
        tlp_produccion.SetRowSpan(gb_desglose, 1)
        Dim gb_orden_fabricacion As New GroupBox
        gb_orden_fabricacion = crear_gb_orden_fabricacion()
        tlp_produccion.Controls.Add(gb_orden_fabricacion, 1, 0)
        ' Spanning two columns puts the order group above both the union-fabrication and the data
        ' groups.
        tlp_produccion.SetColumnSpan(gb_orden_fabricacion, 2)
        Dim gb_fabricar_union As New GroupBox
        gb_fabricar_union = crear_gb_fabricar_union(todosEmpleados)
        tlp_produccion.Controls.Add(gb_fabricar_union, 1, 1)
        Dim gb_datos_complementarios As New GroupBox
        gb_datos_complementarios = crear_gb_datos_complementarios()
        tlp_produccion.Controls.Add(gb_datos_complementarios, 2, 1)

    End Sub

    ''' <summary>
    ''' Wraps the buttons of element type 9 for this isometric in a group named tramos, two buttons
    ''' per row. Clicks on these buttons drive the union highlighting done in
    ''' seleccionar_desglose_tramo.
    ''' </summary>
    Public Function crear_gb_tramos(ByVal id_elemento_general As Integer, ByVal id_isometrico As Integer) As GroupBox
        Dim ids As New Hashtable
        Dim gb_Elemento As New GroupBox
        gb_Elemento = crear_groupbox("tramos", "Tramos", "1")
        'form inspeccion visual
        Dim TLP_botones_elemento_genereal As New TableLayoutPanel
        TLP_botones_elemento_genereal.Location = New Point(1, 1)
        TLP_botones_elemento_genereal = crear_tlp_botones_elemento_genereal(9, id_isometrico, 2)
        TLP_botones_elemento_genereal.Dock = DockStyle.Fill
        gb_Elemento.Controls.Add(TLP_botones_elemento_genereal)
        Return gb_Elemento


    End Function

    ''' <summary>
    ''' Builds the group named desglose, which every selection reader searches for. A two-row
    ''' divisor holds the panel from crear_tlp_botones_todos_ninguno in a fixed top strip and the
    ''' union buttons of element type 3, three per row, in the rest.
    ''' </summary>
    Public Function crear_gb_desglose(ByVal id_elemento_general As Integer, ByVal id_isometrico As Integer) As GroupBox
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim Funciones_crear_tlp As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim ids As New Hashtable
        Dim gb_Elemento As New GroupBox
        gb_Elemento = crear_groupbox("desglose", "Uniones", "1")
        Dim TLP_divisor As New TableLayoutPanel
        TLP_divisor.Location = New Point(1, 1)
        TLP_divisor.Name = "tlp_divisor"
        TLP_divisor.ColumnCount = 1
        TLP_divisor.RowCount = 2
        TLP_divisor.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TLP_divisor.AutoSize = AutoSize
        TLP_divisor.Tag = id_elemento_general
        'defino columnas y filas.
        For I = 0 To TLP_divisor.ColumnCount - 1
            ' With one column, the percent value 1/1 still gives it the whole width, because
            ' percent columns share space in proportion to each other.
            TLP_divisor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / TLP_divisor.ColumnCount))
        Next
        For I = 0 To TLP_divisor.RowCount - 1
            ' Row 0 is fixed at 25 pixels for the strip added at (0,0), and row 1 takes all
            ' remaining height for the union buttons.
            If I = 0 Then
                TLP_divisor.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
            Else
                TLP_divisor.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            End If

        Next
        TLP_divisor.Dock = DockStyle.Fill
        gb_Elemento.Controls.Add(TLP_divisor)

        'form inspeccion visual
        Dim TLP_botonesuniones As New TableLayoutPanel
        TLP_botonesuniones.Location = New Point(1, 1)
        TLP_botonesuniones = crear_tlp_botones_elemento_genereal(3, id_isometrico, 3)
        TLP_botonesuniones.Dock = DockStyle.Fill
        ' Row 1 holds the union panel, which has AutoScroll on, so long lists scroll below the
        ' fixed strip.
        TLP_divisor.Controls.Add(TLP_botonesuniones, 0, 1)

        Dim TLP_botones_todos_ninguno As New TableLayoutPanel
        TLP_botones_todos_ninguno = Funciones_crear_tlp.crear_tlp_botones_todos_ninguno()
        TLP_botones_todos_ninguno.Dock = DockStyle.Fill
        TLP_divisor.Controls.Add(TLP_botones_todos_ninguno, 0, 0)


        Return gb_Elemento

    End Function

    ''' <summary>
    ''' Builds the group named orden_fabricacion. crear_orden_fabricacion later finds its controls
    ''' by name: the code combo cb_orden_fabr, the date picker dtp_f_ejecutar and the responsable
    ''' textbox tb_responsable_o_fabr. Renaming any of them breaks that lookup.
    ''' </summary>
    Public Function crear_gb_orden_fabricacion() As GroupBox
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim Empleado As New Empleado(id_asunto_, todosEmpleados, Now())
        Dim ids As New Hashtable
        Dim gb_Datos_List As New GroupBox
        gb_Datos_List = crear_groupbox("orden_fabricacion", "Orden de Fabricación", "1")


        'controles:
        Dim tlp_orden_fabricacion As New TableLayoutPanel
        tlp_orden_fabricacion.Location = New Point(1, 1)
        tlp_orden_fabricacion.Name = "tlp_orden_fabricacion"
        tlp_orden_fabricacion.ColumnCount = 5
        tlp_orden_fabricacion.RowCount = 2
        tlp_orden_fabricacion.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_orden_fabricacion.AutoSize = AutoSize
        tlp_orden_fabricacion.Tag = tlp_orden_fabricacion.Name
        'defino columnas y filas.
        For x = 0 To tlp_orden_fabricacion.ColumnCount - 1
            ' Percent widths are relative, so 0.12, 0.21, 0.12, 0.15 and 0.4 split the width
            ' 12:21:12:15:40. Column 4, the widest, holds the hidden employee list.
            If x = 0 Or x = 2 Then
                tlp_orden_fabricacion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.12!))
            ElseIf x = 1 Then
                tlp_orden_fabricacion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.21!))
            ElseIf x = 3 Then
                tlp_orden_fabricacion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.15!))
            Else
                tlp_orden_fabricacion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.4!))

            End If
        Next
        For x = 0 To tlp_orden_fabricacion.RowCount - 1

            ' Two rows of 50% each.
            tlp_orden_fabricacion.RowStyles.Add(New RowStyle(SizeType.Percent, 100 / tlp_orden_fabricacion.RowCount))
        Next
        tlp_orden_fabricacion.Dock = DockStyle.Fill


        'controles:

        Dim cb_cod_orden_fabricacion As New ComboBox
        ' Selecting an order here calls datos_orden_fabricacion, and the combo's Text becomes the
        ' code of a new order when the add button is pressed.
        cb_cod_orden_fabricacion = Funciones.crear_cuadro_herramienta(1, "cb_orden_fabr", "Introducir orden", 0, 1)
        Dim dt_orden_fabricacion As New DataTable
        dt_orden_fabricacion = Funciones.Consulta_datatable("SELECT * FROM gstpr_wm_ordenes_fabricacion WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto_)
        AddHandler cb_cod_orden_fabricacion.SelectedIndexChanged, AddressOf datos_orden_fabricacion
        tlp_orden_fabricacion.Controls.Add(cb_cod_orden_fabricacion, 0, 0)
        tlp_orden_fabricacion.SetColumnSpan(cb_cod_orden_fabricacion, 2)


        Dim lb_f_fabricacion_o_fab As New Label
        lb_f_fabricacion_o_fab = Funciones.crear_cuadro_herramienta(4, "lb_fecha_o_fabr", "Fecha", 0, 1)
        tlp_orden_fabricacion.Controls.Add(lb_f_fabricacion_o_fab, 2, 0)

        Dim dtp_f_ejecutar As New DateTimePicker
        dtp_f_ejecutar = Funciones.crear_cuadro_herramienta(3, "dtp_f_ejecutar", "", 1, 1)
        tlp_orden_fabricacion.Controls.Add(dtp_f_ejecutar, 3, 0)

        Dim lb_responsable_o_fab As New Label
        lb_responsable_o_fab = Funciones.crear_cuadro_herramienta(4, "lb_responsable_o_fabr", "Responsable", 0, 1)
        tlp_orden_fabricacion.Controls.Add(lb_responsable_o_fab, 0, 1)

        Dim tb_responsable_fabr As New TextBox
        tb_responsable_fabr = Funciones.crear_cuadro_herramienta(2, "tb_responsable_o_fabr", "Introduzca Responsable  de Fabricación", 1, 1)
        ' Typing and clicks go to the Empleado instance created above, which also handles key
        ' presses in lbx_o_fabricacion below, so the textbox and its list share that one helper.
        AddHandler tb_responsable_fabr.TextChanged, AddressOf Empleado.tb_TextChanged
        AddHandler tb_responsable_fabr.Click, AddressOf Empleado.input_Click
        tlp_orden_fabricacion.Controls.Add(tb_responsable_fabr, 1, 1)
        tlp_orden_fabricacion.SetColumnSpan(tb_responsable_fabr, 2)

        'Del autocomplete con una lista de empleado

        Dim lista_empleado As New ListBox
        lista_empleado.Name = "lbx_o_fabricacion"
        lista_empleado.Dock = DockStyle.Fill
        ' Starts hidden in column 4 and spans both rows, next to the textbox it serves.
        lista_empleado.Visible = False
        AddHandler lista_empleado.KeyUp, AddressOf Empleado.lista_autocomplete_KeyUp
        tlp_orden_fabricacion.Controls.Add(lista_empleado, 4, 0)
        tlp_orden_fabricacion.SetRowSpan(lista_empleado, 2)

        'boton crear orden fabricación

        Dim tlp_bt_fabricacion As New TableLayoutPanel
        ' Mode 0 is the only button panel whose add button gets a handler,
        ' crear_orden_fabricacion.
        tlp_bt_fabricacion = crear_tlp_botones_genericos(0)
        tlp_orden_fabricacion.Controls.Add(tlp_bt_fabricacion, 3, 1)


        gb_Datos_List.Controls.Add(tlp_orden_fabricacion)
        Return gb_Datos_List
    End Function

    Public Function crear_gb_fabricar_union(ByVal todosEmpleados As List(Of String)) As GroupBox
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim Empleado As New Empleado(id_asunto_, todosEmpleados, Now())
        Dim ids As New Hashtable
        Dim gb_Datos_List As New GroupBox
        gb_Datos_List = crear_groupbox("fabricar_union", "Fabricación de Unión", "1")


        'controles:
        Dim tlp_fabricar_union As New TableLayoutPanel
        tlp_fabricar_union.Location = New Point(1, 1)
        tlp_fabricar_union.Name = "tlp_fabricar_union"
        tlp_fabricar_union.ColumnCount = 4
        tlp_fabricar_union.RowCount = 6
        tlp_fabricar_union.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_fabricar_union.AutoSize = AutoSize
        tlp_fabricar_union.Tag = tlp_fabricar_union.Name
        'defino columnas y filas.
        For x = 0 To tlp_fabricar_union.ColumnCount - 1

            ' 100/4 and 100/6 give 25% columns and rows of about 16.7%, so every cell is the same
            ' size.
            tlp_fabricar_union.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100 / tlp_fabricar_union.ColumnCount))

        Next
        For x = 0 To tlp_fabricar_union.RowCount - 1
            tlp_fabricar_union.RowStyles.Add(New RowStyle(SizeType.Percent, 100 / tlp_fabricar_union.RowCount))
        Next
        tlp_fabricar_union.Dock = DockStyle.Fill


        'controles:
        Dim lb_f_fabricacion_m As New Label
        lb_f_fabricacion_m = Funciones.crear_cuadro_herramienta(4, "lb_fecha_montaje", "Fecha", 0, 1)

        tlp_fabricar_union.Controls.Add(lb_f_fabricacion_m, 0, 0)

        Dim dtp_responsable_m As New DateTimePicker
        dtp_responsable_m = Funciones.crear_cuadro_herramienta(3, "tb_responsable__montaje", "", 1, 1)

        tlp_fabricar_union.Controls.Add(dtp_responsable_m, 1, 0)


        Dim lb_montadores As New Label
        lb_montadores = Funciones.crear_cuadro_herramienta(4, "lb_montadores", "Montadores", 0, 1)
        tlp_fabricar_union.Controls.Add(lb_montadores, 2, 0)


        Dim lb_soldadores As New Label
        lb_soldadores = Funciones.crear_cuadro_herramienta(4, "lb_soldadores", "Soldadores", 0, 1)
        tlp_fabricar_union.Controls.Add(lb_soldadores, 2, 3)

        Dim tb_montador1 As New TextBox
        tb_montador1 = Funciones.crear_cuadro_herramienta(2, "tb_montador1", "Introduzca Montador 1", 0, 1)
        AddHandler tb_montador1.TextChanged, AddressOf Empleado.tb_TextChanged
        AddHandler tb_montador1.Click, AddressOf Empleado.input_Click
        tlp_fabricar_union.Controls.Add(tb_montador1, 2, 1)
        tlp_fabricar_union.SetColumnSpan(tb_montador1, 2)


        Dim tb_montador2 As New TextBox
        tb_montador2 = Funciones.crear_cuadro_herramienta(2, "tb_montador2", "Introduzca Montador 2", 0, 1)
        AddHandler tb_montador2.TextChanged, AddressOf Empleado.tb_TextChanged
        AddHandler tb_montador2.Click, AddressOf Empleado.input_Click
        tlp_fabricar_union.Controls.Add(tb_montador2, 2, 2)
        tlp_fabricar_union.SetColumnSpan(tb_montador2, 2)

        Dim tb_soldador1 As New TextBox
        tb_soldador1 = Funciones.crear_cuadro_herramienta(2, "tb_soldador1", "Introduzca Soldador 1", 0, 1)
        AddHandler tb_soldador1.TextChanged, AddressOf Empleado.tb_TextChanged
        AddHandler tb_soldador1.Click, AddressOf Empleado.input_Click
        tlp_fabricar_union.Controls.Add(tb_soldador1, 2, 4)
        tlp_fabricar_union.SetColumnSpan(tb_soldador1, 2)

        Dim tb_soldador2 As New TextBox
        tb_soldador2 = Funciones.crear_cuadro_herramienta(2, "tb_soldador2", "Introduzca Soldador 2", 0, 1)
        AddHandler tb_soldador2.TextChanged, AddressOf Empleado.tb_TextChanged
        AddHandler tb_soldador2.Click, AddressOf Empleado.input_Click
        tlp_fabricar_union.Controls.Add(tb_soldador2, 2, 5)
        tlp_fabricar_union.SetColumnSpan(tb_soldador2, 2)

        'Del autocomplete con una lista de empleado

        Dim lista_empleado As New ListBox
        lista_empleado.Name = "lbx_fabricacion"
        lista_empleado.Dock = DockStyle.Fill
        lista_empleado.Visible = False
        AddHandler lista_empleado.KeyUp, AddressOf Empleado.lista_autocomplete_KeyUp
        tlp_fabricar_union.Controls.Add(lista_empleado, 0, 1)
        tlp_fabricar_union.SetColumnSpan(lista_empleado, 2)
        ' Covers rows 1 to 5 of columns 0 and 1, the whole area left of the textboxes below the
        ' date row.
        tlp_fabricar_union.SetRowSpan(lista_empleado, 5)

        'boton crear orden fabricación

        Dim tlp_bt_fabricacion As New TableLayoutPanel
        ' Panels in modes 1 and 2 get the same three buttons as mode 0, but
        ' crear_tlp_botones_genericos attaches no Click handler for these modes.
        tlp_bt_fabricacion = crear_tlp_botones_genericos(1)
        tlp_fabricar_union.Controls.Add(tlp_bt_fabricacion, 3, 0)

        'botones fabricacion unión
        Dim tlp_bt_union As New TableLayoutPanel
        tlp_bt_union = crear_tlp_botones_genericos(2)
        tlp_fabricar_union.Controls.Add(tlp_bt_union, 3, 3)

        gb_Datos_List.Controls.Add(tlp_fabricar_union)
        Return gb_Datos_List
    End Function

    ''' <summary>
    ''' Returns a one-row, three-column panel of add, delete and update buttons showing the mas1,
    ''' menos1 and actualizar1 resource images. The fabricar argument becomes the panel Tag and part
    ''' of its Name (tlp_0 for mode 0) and picks which handlers are attached. Only the add button in
    ''' mode 0 gets one.
    ''' </summary>
    Public Function crear_tlp_botones_genericos(ByVal fabricar As Integer) As TableLayoutPanel
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_bt_fabr As New TableLayoutPanel
        Dim nombre_imagen As String
        tlp_bt_fabr.Location = New Point(1, 1)
        tlp_bt_fabr.Name = "tlp_" & fabricar
        tlp_bt_fabr.ColumnCount = 3
        tlp_bt_fabr.RowCount = 1
        tlp_bt_fabr.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_bt_fabr.AutoSize = AutoSize
        tlp_bt_fabr.Tag = fabricar
        'defino columnas y filas. 
        For x = 0 To tlp_bt_fabr.ColumnCount - 1
            ' Three equal columns of 33.3%, one per button.
            tlp_bt_fabr.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100 / tlp_bt_fabr.ColumnCount))
        Next
        For x = 0 To tlp_bt_fabr.RowCount - 1
            tlp_bt_fabr.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_bt_fabr.RowCount))
        Next
        tlp_bt_fabr.Dock = DockStyle.Fill


        Dim bt_crear_o_firm As New Button
        bt_crear_o_firm = Funciones.crear_cuadro_herramienta(5, "bt_añadir", "", 0, 1)
        nombre_imagen = "mas1"
        ' ResourceManager.GetObject returns Nothing for a missing name, and CType then leaves the
        ' button with no background image.
        Dim o_buenas As Object = My.Resources.ResourceManager.GetObject(nombre_imagen)

        bt_crear_o_firm.BackgroundImage = CType(o_buenas, Image)
        bt_crear_o_firm.BackgroundImageLayout = ImageLayout.Zoom

        bt_crear_o_firm.TextImageRelation = TextImageRelation.ImageAboveText
        bt_crear_o_firm.BackColor = SystemColors.Control
        Select Case fabricar
            Case 0
                AddHandler bt_crear_o_firm.Click, AddressOf crear_orden_fabricacion
            Case 1

            Case 2

        End Select
        tlp_bt_fabr.Controls.Add(bt_crear_o_firm, 0, 0)


        Dim bt_eliminar_o_firm As New Button
        bt_eliminar_o_firm = Funciones.crear_cuadro_herramienta(5, "bt_eliminar", "", 0, 1)
        nombre_imagen = "menos1"
        Dim o_buenas_2 As Object = My.Resources.ResourceManager.GetObject(nombre_imagen)
        bt_eliminar_o_firm.BackgroundImage = CType(o_buenas_2, Image)
        bt_eliminar_o_firm.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_o_firm.TextImageRelation = TextImageRelation.ImageAboveText
        bt_eliminar_o_firm.BackColor = SystemColors.Control
        tlp_bt_fabr.Controls.Add(bt_eliminar_o_firm, 1, 0)

        Dim bt_actualizar_o_firm As New Button
        bt_actualizar_o_firm = Funciones.crear_cuadro_herramienta(5, "bt_actualizar", "", "abrir_actualizar_elemento", 1)
        nombre_imagen = "actualizar1"
        Dim o_buenas_3 As Object = My.Resources.ResourceManager.GetObject(nombre_imagen)
        bt_actualizar_o_firm.BackgroundImage = CType(o_buenas_3, Image)
        bt_actualizar_o_firm.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_o_firm.TextImageRelation = TextImageRelation.ImageAboveText
        bt_actualizar_o_firm.BackColor = SystemColors.Control
        Select Case fabricar
            Case 0

            Case 1


            Case 2
        End Select
        tlp_bt_fabr.Controls.Add(bt_actualizar_o_firm, 2, 0)

        Return tlp_bt_fabr
    End Function

    ''' <summary>
    ''' Stacks labels and combos for procedure and filler material in rows 0 to 3 of a six-row
    ''' single column. Row 4 stays empty, and row 5 holds a button panel in mode 4, which gets no
    ''' handlers.
    ''' </summary>
    Public Function crear_gb_datos_complementarios() As GroupBox
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim Empleado As New Empleado(id_asunto_, todosEmpleados, Now())
        Dim ids As New Hashtable
        Dim gb_Datos_List As New GroupBox
        gb_Datos_List = crear_groupbox("datos_complementarios", "Datos", "1")
        'controles:
        Dim tlp_datos_complementarios As New TableLayoutPanel
        tlp_datos_complementarios.Location = New Point(1, 1)
        tlp_datos_complementarios.Name = "tlp_datos"
        tlp_datos_complementarios.ColumnCount = 1
        tlp_datos_complementarios.RowCount = 6
        tlp_datos_complementarios.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_datos_complementarios.AutoSize = AutoSize
        tlp_datos_complementarios.Tag = tlp_datos_complementarios.Name
        'defino columnas y filas.
        For x = 0 To tlp_datos_complementarios.ColumnCount - 1

            tlp_datos_complementarios.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100 / tlp_datos_complementarios.ColumnCount))

        Next
        For x = 0 To tlp_datos_complementarios.RowCount - 1

            tlp_datos_complementarios.RowStyles.Add(New RowStyle(SizeType.Percent, 100 / tlp_datos_complementarios.RowCount))
        Next
        tlp_datos_complementarios.Dock = DockStyle.Fill

        'cosntruir comboboxes

        Dim lb_procedimiento As New Label
        lb_procedimiento = Funciones.crear_cuadro_herramienta(4, "lb_procedimiento", "Procedimiento", 0, 1)
        tlp_datos_complementarios.Controls.Add(lb_procedimiento, 0, 0)
        Dim cb_proc As New ComboBox
        cb_proc = Funciones.crear_cuadro_herramienta(1, "cb_procedimiento", "Introducir procedimiento", 0, 1)
        tlp_datos_complementarios.Controls.Add(cb_proc, 0, 1)

        Dim lb_material As New Label
        lb_material = Funciones.crear_cuadro_herramienta(4, "lb_material_aporte", "Material de Aporte", 0, 1)
        tlp_datos_complementarios.Controls.Add(lb_material, 0, 2)
        Dim cb_material_aporte As New ComboBox
        cb_material_aporte = Funciones.crear_cuadro_herramienta(1, "cb_material_aporte", "Introducir mat aporte", 0, 1)
        tlp_datos_complementarios.Controls.Add(cb_material_aporte, 0, 3)

        Dim tlp_bt_fabricacion As New TableLayoutPanel
        tlp_bt_fabricacion = crear_tlp_botones_genericos(4)
        tlp_datos_complementarios.Controls.Add(tlp_bt_fabricacion, 0, 5)
        gb_Datos_List.Controls.Add(tlp_datos_complementarios)
        Return gb_Datos_List
    End Function

    ''' <summary>
    ''' Click handler of the add button in mode 0. It collects the selected union buttons, reads the
    ''' responsable, code and date from the orden_fabricacion group and validates them. It then
    ''' inserts one order row and one link row per union not yet in an order. Each validation
    ''' failure shows a message and returns before anything is written.
    ''' </summary>
    Public Sub crear_orden_fabricacion(sender As Object, e As EventArgs)
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim Empleado As Integer
        Dim cod_orden_f As String = ""
        Dim ids As New Hashtable
        ' Element type 7 supplies the name of the table the order row is inserted into.
        Dim tabla_elemento_general As String = Funciones.datos_genericos_elemento_general(7)("tabla_elemento_general")
        'construir_lista de id_uniones que queremos crear orden
        Dim elementos_seleccionados As New List(Of Hashtable)
        ' The selection comes from the Tag 1 buttons in the desglose group, so it covers both
        ' single toggles and the unions highlighted by clicking a tramo.
        elementos_seleccionados = elementos_seleccionados_hsh(tlp_produccion)

        ' An empty selection is allowed after confirmation; the order is then created with no link
        ' rows.
        If elementos_seleccionados.Count = 0 Then
            Dim respuesta As MsgBoxResult = MsgBox("No ha seleccionado uniones en la orden de fabricación. Quiere crear la orden sin asignarle uniones a fabricar?", MsgBoxStyle.YesNo)
            If respuesta = MsgBoxResult.No Then
                Exit Sub
            End If
        End If

        Dim f_ejecutar As String = ""
        Dim formulario As New Form
        ' Each pass assigns Form.ActiveForm, so after the loop formulario is the form that has
        ' focus, which is this one while its button is being clicked.
        For Each formulario In Application.OpenForms
            formulario = Form.ActiveForm
        Next
        Dim groupBox As New GroupBox 'es el groupbox que quiero buscar su nombre de entrada es el nombre y el tlp output es el groupbox
        groupBox = Funciones.obtener_groupbox("orden_fabricacion", formulario)

        ' The responsable text is expected to contain the employee code in parentheses, and
        ' codigo_empleado returns -1 when it cannot read one.
        For Each ctrl In Funciones.ObtenerControles(Of TextBox)(groupBox)
            If ctrl.Name = "tb_responsable_o_fabr" Then
                Empleado = codigo_empleado(ctrl.Text)
            End If
        Next
        If Empleado = -1 Then
            MsgBox("No ha seleccionado un responsable para la orden de fabricación. Proceso cancelado")
            Exit Sub
        End If
        For Each ctrl In Funciones.ObtenerControles(Of ComboBox)(groupBox)
            If ctrl.Name = "cb_orden_fabr" Then
                cod_orden_f = ctrl.Text
            End If
        Next

        ' The duplicate-name check runs first, scoped to id_asunto_, and the empty-or-"0" name
        ' check runs second; either failure cancels before any insert.
        If existe_orden_fabricacion(cod_orden_f, id_asunto_) Then
            MsgBox("Ya existe una orden de fabricacion con este nombre en este asunto. Proceso cancelado")
            Exit Sub
        End If

        If cod_orden_f.Trim = "" Or cod_orden_f = "0" Then
            MsgBox("El nombre de la orden no puede estar vacío. Proceso cancelado")
            Exit Sub
        End If

        For Each ctrl In Funciones.ObtenerControles(Of DateTimePicker)(groupBox)
            If ctrl.Name = "dtp_f_ejecutar" Then
                Dim dtp_validar As New DateTimePicker
                dtp_validar = ctrl
                Dim f_ejecutar1 As Date = dtp_validar.Value
                ' The date is sent as text in day-month-year order with a four-digit year, not as
                ' a Date value.
                f_ejecutar = f_ejecutar1.ToString("dd-MM-yyyy")
            End If
        Next

        Dim dt_orden_fabricacion As New DataTable
        ' Column names must match the order table's columns. The single row records creator,
        ' creation time, code, id_asunto, execution date, responsable code and the fixed
        ' tipo_orden Completa.
        dt_orden_fabricacion.Columns.Add("e_crear")
        dt_orden_fabricacion.Columns.Add("f_crear")
        dt_orden_fabricacion.Columns.Add("cod_orden_fabricacion")
        dt_orden_fabricacion.Columns.Add("id_asunto")
        dt_orden_fabricacion.Columns.Add("f_ejecutar")
        dt_orden_fabricacion.Columns.Add("e_responsable")
        dt_orden_fabricacion.Columns.Add("tipo_orden")
        dt_orden_fabricacion.Rows.Add(_auth_id, Now(), cod_orden_f, id_asunto_, f_ejecutar, Empleado, "Completa")

        ' The returned id becomes id_orden_fabricacion on each link row inserted below.
        Dim id_orden_fabricacion As Integer = Funciones.insert_tabla(dt_orden_fabricacion, tabla_elemento_general)
        'insert rows into orden fabricacion
        If elementos_seleccionados.Count > 0 Then
            Dim cod_union As String = ""
            For u = 0 To elementos_seleccionados.Count - 1
                Dim id_union As Integer
                Dim hsh_union As New Hashtable
                ' The id arrives as the button Name string and is converted to Integer on
                ' assignment, so union buttons must be named with their numeric id.
                For Each entry As DictionaryEntry In elementos_seleccionados(u)
                    If entry.Key = "id" Then
                        id_union = entry.Value
                    ElseIf entry.Key = "cod" Then
                        cod_union = entry.Value
                    End If
                Next
                ' A union already linked to an order is skipped with a message and the loop
                ' continues, so the new order can receive only part of the selection.
                If existe_union_orden_fabricacion(id_union) Then
                    MsgBox("la unión " & cod_union & " ya pertenece a otra orden de fabricacion. no se incluye en la actual")
                Else
                    Dim dt_datos_prefabricacion_union As New DataTable
                    dt_datos_prefabricacion_union.Columns.Add("e_crear")
                    dt_datos_prefabricacion_union.Columns.Add("f_crear")
                    dt_datos_prefabricacion_union.Columns.Add("id_union")
                    dt_datos_prefabricacion_union.Columns.Add("id_orden_fabricacion")
                    dt_datos_prefabricacion_union.Rows.Add(_auth_id, Now(), id_union, id_orden_fabricacion)
                    Funciones.insert_tabla(dt_datos_prefabricacion_union, "gstpr_wm_datos_prefabricacion_union")
                End If

            Next
        End If

        For Each ctrl In Funciones.ObtenerControles(Of ComboBox)(groupBox)
            Dim combo As New ComboBox
            combo = ctrl
            Dim dt_orden_fabricacion1 As New DataTable
            dt_orden_fabricacion1 = Funciones.Consulta_datatable("SELECT * FROM gstpr_wm_ordenes_fabricacion WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto_)
        Next
    End Sub

    ''' <summary>
    ''' Creates one button per row of the element data for id_elemento_general in this isometric and
    ''' lays them out left to right, columnas per row. Every button toggles its own selection
    ''' through seleccionar_boton_click. Types 7 and 9 also get a second handler that acts on other
    ''' parts of the form.
    ''' </summary>
    Public Function crear_tlp_botones_elemento_genereal(ByVal id_elemento_general As Integer, ByVal id_isometrico As Integer, ByVal columnas As Integer) As TableLayoutPanel
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim hsh_elemento As New Hashtable
        hsh_elemento = Funciones.datos_genericos_elemento_general(id_elemento_general)
        Dim dt_datos_elemento As New DataTable
        dt_datos_elemento = Funciones.datos_elemento_seleccionado(hsh_elemento, 3, id_isometrico)
        Dim TLP_botones_energia As New TableLayoutPanel
        TLP_botones_energia.Location = New Point(1, 1)
        TLP_botones_energia.Name = "tlp_" & id_elemento_general
        TLP_botones_energia.ColumnCount = columnas
        ' Rows are the quotient of items by columns, plus one when that quotient is not zero, plus
        ' two. For example, 7 items in 3 columns give 2 + 1 + 2 = 5 rows, and 0 items give 0 + 2 =
        ' 2 rows.
        TLP_botones_energia.RowCount = IIf((dt_datos_elemento.Rows.Count / columnas) = 0, Math.Floor(dt_datos_elemento.Rows.Count / columnas), Math.Floor(dt_datos_elemento.Rows.Count / columnas) + 1) + 2
        TLP_botones_energia.AutoSizeMode = AutoSizeMode.GrowAndShrink
        TLP_botones_energia.AutoSize = AutoSize
        TLP_botones_energia.Tag = id_elemento_general
        'defino columnas y filas. las filas son iguales a los rows del datatable

        For I = 0 To TLP_botones_energia.ColumnCount - 1
            TLP_botones_energia.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / TLP_botones_energia.ColumnCount))
        Next
        For I = 0 To TLP_botones_energia.RowCount - 1
            ' Each row gets an absolute height of at least 30 pixels, taken from the panel's
            ' Height at this point. With AutoScroll on, rows that do not fit scroll instead of
            ' shrinking.
            Dim height_fila As Integer = (TLP_botones_energia.Height / TLP_botones_energia.RowCount)
            If height_fila < 30 Then
                height_fila = 30
            End If
            TLP_botones_energia.RowStyles.Add(New RowStyle(SizeType.Absolute, height_fila))
        Next
        TLP_botones_energia.Dock = DockStyle.Fill
        TLP_botones_energia.AutoScroll = True
        'construir botones (cuadros texto méto datos):
        Dim fila As Integer = 0
        Dim columna As Integer = 0
        For Each dr In dt_datos_elemento.Rows
            Dim bt_energia As New Button
            ' codigo and nombre go to crear_cuadro_herramienta, and the selection code elsewhere
            ' in this form treats each button's Name as a numeric id.
            bt_energia = Funciones.crear_cuadro_herramienta(5, dr("codigo"), dr("nombre"), 0, 1)
            ' Handlers run in the order they were added, so this toggle runs first. For type 9,
            ' seleccionar_desglose_tramo then resets all tramo buttons and marks the clicked one,
            ' so the button ends up selected whatever the toggle did.
            AddHandler bt_energia.Click, AddressOf seleccionar_boton_click
            Select Case id_elemento_general
                Case 7
                    ' Keyboard activation raises Click with plain EventArgs, so the lambda
                    ' substitutes a left-button MouseEventArgs and the left-click branch still
                    ' runs.
                    AddHandler bt_energia.Click, Sub(s, ev) seleccionar_orden_fabricacion(CType(s, Button), If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
                Case 9
                    AddHandler bt_energia.Click, Sub(s, ev) seleccionar_desglose_tramo(CType(s, Button), If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
                Case 3


            End Select
            bt_energia.BackColor = SystemColors.Control
            TLP_botones_energia.Controls.Add(bt_energia, columna, fila)
            ' Fills columns 0 to columnas-1, then wraps to the next row; with 3 columns the fourth
            ' button lands at column 0, row 1.
            If columna < columnas - 1 Then
                columna = columna + 1
            Else
                columna = 0
                fila = fila + 1
            End If
        Next

        Return TLP_botones_energia
    End Function

    Public Sub datos_orden_fabricacion(sender As Object, e As EventArgs)
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        'comprobar datos orden fabricacion.
        Dim combo_orden_f As New ComboBox
        combo_orden_f = sender
        Dim dt_datos_fabricac As New DataTable
    End Sub

    ''' <summary>
    ''' Event-handler overload: finds tb_responsable_o_fabr in the orden_fabricacion group of the
    ''' active form and runs the string overload on its text.
    ''' </summary>
    Public Sub codigo_empleado(sender As Object, e As EventArgs)
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim bt_empleado As New Button
        bt_empleado = sender
        Dim formulario As New Form
        For Each formulario In Application.OpenForms
            formulario = Form.ActiveForm
        Next
        Dim groupBox As New GroupBox 'es el groupbox que quiero buscar su nombre de entrada es el nombre y el tlp output es el groupbox
        groupBox = Funciones.obtener_groupbox("orden_fabricacion", formulario)

        For Each ctrl In Funciones.ObtenerControles(Of TextBox)(groupBox)
            If ctrl.Name = "tb_responsable_o_fabr" Then
                codigo_empleado(ctrl.Text)
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the integer between the first "(" and the first ")". It returns -1 when either
    ''' bracket is missing, they are out of order, nothing lies between them, or the content is not
    ''' an integer. For "abc (42)" the brackets sit at 4 and 7, so inicio is 5, final is 6, and the
    ''' two characters "42" parse to 42.
    ''' </summary>
    Public Function codigo_empleado(ByVal txt As String) As Integer
        Dim apertura As String = "("
        Dim cierre As String = ")"
        If txt.Contains(apertura) = False Or txt.Contains(cierre) = False Then
            Return -1
        Else
            Dim inicio As Integer = txt.IndexOf(apertura) + 1
            Dim final As Integer = txt.IndexOf(cierre) - 1
            Dim codigo As Integer

            ' For ")x(", inicio is 3 and final is -1, giving a length of -3; OrElse stops
            ' Substring from being called with that negative length. For "()" the length is 0, and
            ' the empty string fails TryParse.
            If final - inicio + 1 < 0 OrElse Not Integer.TryParse(txt.Substring(inicio, final - inicio + 1), codigo) Then
                Return -1
            End If
            Return codigo
        End If
    End Function

    ''' <summary>
    ''' The Name set here is what the by-name lookups search for, such as desglose and
    ''' orden_fabricacion. The Tag is the string "1", not an Integer.
    ''' </summary>
    Public Function crear_groupbox(ByVal nombre As String, ByVal txt As String, ByVal tag As String) As GroupBox
        Dim gb As New GroupBox
        gb.Name = nombre
        gb.Text = txt
        gb.Tag = tag
        gb.Dock = DockStyle.Fill
        gb.FlatStyle = FlatStyle.System
        Return gb
    End Function

    ''' <summary>
    ''' Adapts the Click signature to seleccionar_boton, treating non-mouse clicks as left clicks.
    ''' </summary>
    Private Sub seleccionar_boton_click(sender As Object, e As EventArgs)
        seleccionar_boton(CType(sender, Button), If(TryCast(e, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)))
    End Sub

    ''' <summary>
    ''' A left click toggles between PaleGreen with Tag 1 (selected) and the system colour with Tag
    ''' 0 (not selected). Any other button only shows a message. The selection readers check Tag, so
    ''' the colour and Tag must always change together.
    ''' </summary>
    Private Sub seleccionar_boton(sender As Button, e As MouseEventArgs)

        Dim sender_dr As Button = CType(sender, Button)
        Select Case e.Button
            Case Windows.Forms.MouseButtons.Left
                If sender_dr.BackColor = Color.PaleGreen Then
                    sender_dr.BackColor = SystemColors.Control
                    sender_dr.Tag = 0

                Else
                    sender_dr.BackColor = Color.PaleGreen
                    sender_dr.Tag = 1
                End If


            Case Else
                MsgBox("añadir caracteristica")
        End Select
    End Sub

    ''' <summary>
    ''' Counts rows with this code in the given id_asunto, and only exactly one match gives True.
    ''' Rows with f_eliminar set are counted too, unlike the listing query in
    ''' crear_gb_orden_fabricacion. Backslashes and single quotes are doubled so the code can sit
    ''' inside the quoted SQL literal.
    ''' </summary>
    Public Function existe_orden_fabricacion(ByVal cod_orden_fabricacion As String, ByVal id_asunto As Integer) As Boolean
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim existe As Boolean = False
        Dim cod_orden_seguro As String = Replace(Replace(cod_orden_fabricacion, "\", "\\"), "'", "''")
        Dim dt_orden_fabricacion_ext As New DataTable
        dt_orden_fabricacion_ext = Funciones.Consulta_datatable("SELECT id_orden_fabricacion FROM gstpr_wm_ordenes_fabricacion WHERE id_asunto = " & id_asunto & " AND cod_orden_fabricacion = '" & cod_orden_seguro & "'")
        If dt_orden_fabricacion_ext.Rows.Count = 1 Then
            existe = True
        End If
        Return existe
    End Function
    ''' <summary>
    ''' Looks the union up in the link table by its hash column. The query compares that column with
    ''' AES_ENCRYPT of MD5 of the id followed by a fixed suffix, all computed in SQL. Exactly one
    ''' matching row means the union already belongs to an order.
    ''' </summary>
    Public Function existe_union_orden_fabricacion(ByVal id_union As Integer) As Boolean
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim existe As Boolean = False
        Dim dt_union_orden_fabricacion_ext As New DataTable
        dt_union_orden_fabricacion_ext = Funciones.Consulta_datatable("SELECT id_datos_prefabricacion_union FROM gstpr_wm_datos_prefabricacion_union WHERE hash = AES_ENCRYPT(MD5('" & id_union & "11'),'AES_KEY_PLACEHOLDER')")
        If dt_union_orden_fabricacion_ext.Rows.Count = 1 Then
            existe = True
        End If
        Return existe
    End Function

    ''' <summary>
    ''' Second Click handler on tramo buttons. It makes the clicked tramo the only selected one
    ''' among its siblings, then clears every union button in the desglose group. It then marks the
    ''' buttons whose Name equals an id_union of that tramo's non-deleted unions, so union
    ''' selections made by hand are replaced on each tramo click.
    ''' </summary>
    Private Sub seleccionar_desglose_tramo(sender As Button, e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
            Dim formulario As New Form
            For Each formulario In Application.OpenForms
                formulario = Form.ActiveForm
            Next
            Dim groupBox_desglose As New GroupBox
            For Each ctrl In Funciones.ObtenerControles(Of GroupBox)(formulario)
                If ctrl.Name = "desglose" Then
                    groupBox_desglose = ctrl
                End If
            Next
            ' sender.Parent is the tramo panel, so only tramo buttons are reset here.
            For Each ctrl In Funciones.ObtenerControles(Of Button)(sender.Parent)
                Dim boton_tramo As Button = ctrl
                boton_tramo.BackColor = SystemColors.Control
                boton_tramo.Tag = 0
            Next
            sender.BackColor = Color.PaleGreen
            sender.Tag = 1

            Dim dt_uniones As New DataTable
            dt_uniones = Funciones.Consulta_datatable("SELECT id_union FROM gstpr_wm_uniones WHERE f_eliminar IS NULL AND id_tramo = " & sender.Name)
            For Each ctrl In Funciones.ObtenerControles(Of Button)(groupBox_desglose)
                Dim boton_desglose As Button = ctrl
                boton_desglose.BackColor = SystemColors.Control
                boton_desglose.Tag = 0
            Next
            ' Each union id is compared with every button Name, so the cost grows with the number
            ' of unions times the number of buttons.
            For Each dr In dt_uniones.Rows
                For Each ctrl In Funciones.ObtenerControles(Of Button)(groupBox_desglose)
                    Dim boton_desglose As Button = ctrl
                    If ctrl.Name = dr("id_union").ToString Then
                        boton_desglose.BackColor = Color.PaleGreen
                        boton_desglose.Tag = 1
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the ids of the Tag 1 buttons in the desglose group of tlp_produccion, converting
    ''' each Name with CInt, which throws for a non-numeric Name. When several groups are named
    ''' desglose, the last one found is used.
    ''' </summary>
    Private Function elementos_seleccionados() As List(Of Integer)
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim gb_union_seleccionada As New GroupBox
        For Each ctrl In Funciones.ObtenerControles(Of GroupBox)(tlp_produccion)
            If ctrl.Name = "desglose" Then
                gb_union_seleccionada = ctrl
            End If
        Next
        Dim id_union_selecionada As New List(Of Integer)
        For Each ctrl In Funciones.ObtenerControles(Of Button)(gb_union_seleccionada)
            If ctrl.Tag = 1 Then
                Dim bt_union_selecionada As New Button
                bt_union_selecionada = ctrl
                id_union_selecionada.Add(CInt(bt_union_selecionada.Name))
            End If

        Next
        Return id_union_selecionada
    End Function
    ''' <summary>
    ''' Runs the same scan as elementos_seleccionados but keeps each selected button's Name under
    ''' "id" and its Text under "cod", both unconverted, so callers can name the union in messages.
    ''' The tlp argument chooses which panel is searched.
    ''' </summary>
    Public Function elementos_seleccionados_hsh(ByVal tlp As TableLayoutPanel) As List(Of Hashtable)
        Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim gb_union_seleccionada As New GroupBox
        For Each ctrl In Funciones.ObtenerControles(Of GroupBox)(tlp)
            If ctrl.Name = "desglose" Then
                gb_union_seleccionada = ctrl
            End If
        Next
        Dim id_union_selecionada As New List(Of Hashtable)
        For Each ctrl In Funciones.ObtenerControles(Of Button)(gb_union_seleccionada)
            If ctrl.Tag = 1 Then
                Dim bt_union_selecionada As New Button
                bt_union_selecionada = ctrl
                Dim hsh_id_union As New Hashtable
                hsh_id_union("id") = bt_union_selecionada.Name
                hsh_id_union("cod") = bt_union_selecionada.Text
                id_union_selecionada.Add(hsh_id_union)
            End If

        Next
        Return id_union_selecionada
    End Function

    Public Sub abrir_actualizar_orden_fabricacion(sender As Object, e As EventArgs)

    End Sub

    ''' <summary>
    ''' Click handler for order buttons. It marks the clicked order as the only selected one in the
    ''' group named ordenes_fabricacon, then links every selected union to it, using the clicked
    ''' button's Name as the order id. Unions with no link get a new row, and already linked ones
    ''' are moved only after the user confirms.
    ''' </summary>
    Public Sub seleccionar_orden_fabricacion(sender As Button, e As MouseEventArgs)
        If e.Button = Windows.Forms.MouseButtons.Left Then
            Dim Funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)

            Dim formulario As New Form
            For Each formulario In Application.OpenForms
                formulario = Form.ActiveForm
            Next
            Dim groupBox As New GroupBox
            For Each ctrl In Funciones.ObtenerControles(Of GroupBox)(formulario)
                If ctrl.Name = "ordenes_fabricacon" Then
                    groupBox = ctrl
                End If
            Next

            For Each ctrl In Funciones.ObtenerControles(Of Button)(groupBox)
                Dim boton_orden_f As Button = ctrl
                boton_orden_f.BackColor = SystemColors.Control
                boton_orden_f.Tag = 0
            Next
            sender.BackColor = Color.PaleGreen
            sender.Tag = 1

            Dim groupBox_desglose As New GroupBox
            For Each ctrl In Funciones.ObtenerControles(Of GroupBox)(formulario)
                If ctrl.Name = "desglose" Then
                    groupBox = ctrl
                End If
            Next

            Dim tlp As New TableLayoutPanel
            For Each ctrl In Funciones.ObtenerControles(Of TableLayoutPanel)(formulario)
                If ctrl.Name = "ordenes_fabricacon" Then
                    tlp = ctrl
                End If
            Next
            Dim elementos_seleccionados As New List(Of Hashtable)
            ' The selection is read from tlp_produccion, the same place crear_orden_fabricacion
            ' reads it.
            elementos_seleccionados = elementos_seleccionados_hsh(tlp_produccion)

            ' Unlike crear_orden_fabricacion, an empty selection cancels here without asking.
            If elementos_seleccionados.Count = 0 Then
                MsgBox("No ha seleccionado uniones para añadir a la orden " & sender.Text & ". Proceso cancelado")
                Exit Sub
            End If

            If elementos_seleccionados.Count > 0 Then
                Dim cod_union As String = ""
                For u = 0 To elementos_seleccionados.Count - 1
                    Dim id_union As Integer
                    Dim hsh_union As New Hashtable
                    For Each entry As DictionaryEntry In elementos_seleccionados(u)
                        If entry.Key = "id" Then
                            id_union = entry.Value
                        ElseIf entry.Key = "cod" Then
                            cod_union = entry.Value
                        End If
                    Next
                    If existe_union_orden_fabricacion(id_union) Then
                        ' Answering No leaves the union in its current order and moves on to the
                        ' next one.
                        If MsgBox("la unión " & cod_union & " ya pertenece a otra orden de fabricacion. Quieres cambiarla de orden de fabricación", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                            ' Fetches the id of the existing link row with the same hash match
                            ' used in existe_union_orden_fabricacion. That id is passed as the key
                            ' to update_insert_select_tabla, together with a row carrying the new
                            ' order id.
                            Dim id_datos_fab_uniones As String = Funciones.Consulta_string("SELECT id_datos_prefabricacion_union FROM gstpr_wm_datos_prefabricacion_union WHERE hash = AES_ENCRYPT(MD5('" & id_union & "11'),'AES_KEY_PLACEHOLDER')", "id_datos_prefabricacion_union")
                            Dim dt_datos_prefabricacion_union As New DataTable
                            dt_datos_prefabricacion_union.Columns.Add("e_crear")
                            dt_datos_prefabricacion_union.Columns.Add("f_crear")
                            dt_datos_prefabricacion_union.Columns.Add("id_union")
                            dt_datos_prefabricacion_union.Columns.Add("id_orden_fabricacion")
                            dt_datos_prefabricacion_union.Rows.Add(_auth_id, Now(), id_union, sender.Name)
                            Funciones.update_insert_select_tabla(dt_datos_prefabricacion_union, "gstpr_wm_datos_prefabricacion_union", "id_datos_prefabricacion_union", id_datos_fab_uniones)
                        End If
                    Else
                        Dim dt_datos_prefabricacion_union As New DataTable
                        dt_datos_prefabricacion_union.Columns.Add("e_crear")
                        dt_datos_prefabricacion_union.Columns.Add("f_crear")
                        dt_datos_prefabricacion_union.Columns.Add("id_union")
                        dt_datos_prefabricacion_union.Columns.Add("id_orden_fabricacion")
                        dt_datos_prefabricacion_union.Rows.Add(_auth_id, Now(), id_union, sender.Name)
                        Funciones.insert_tabla(dt_datos_prefabricacion_union, "gstpr_wm_datos_prefabricacion_union")
                    End If

                Next
            End If
        End If
    End Sub
End Class
