''' <summary>
''' This is the production screen. The designer supplies only the layout and empty group boxes;
''' carga_inicial builds every panel in code. id_asunto_, _auth_id and id_cliente_ must be set
''' before the form loads, because every Funciones instance and query uses them.
''' </summary>
Public Class Produccion
    Public _auth_id As String
    Public _permisos As ArrayList = New ArrayList()
    Public _permisos_cptcn As ArrayList

    Public id_cliente_ As Int32
    Public ids As Hashtable = New Hashtable
    Public id_asunto_ As Int32
    Public id_isometrico As Int32
    Public repetir_produccion As Int32
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Private resumen_pendiente As Boolean = False

    Private Sub Ensayos_Load(sender As Object, e As EventArgs) Handles Me.Load
        repetir_produccion = -1
        ' Runs on Load, after the caller has set the public fields.
        carga_inicial()

    End Sub
    Sub carga_inicial()
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim funcs_tlp As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        WindowState = FormWindowState.Maximized
        ' UserPaint with AllPaintingInWmPaint makes painting happen only in WM_PAINT, which
        ' reduces flicker while many controls are built.
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.SupportsTransparentBackColor Or ControlStyles.AllPaintingInWmPaint, True)
        'generar la ficha del asunto con todos los datos correspondientes
        Dim asunto As String = funcs.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & id_asunto_, "asunto")
        ' id_asunto_ is concatenated into the SQL above, so it must hold the matter id before
        ' Load.
        Text = "Producción Asunto " & asunto

        Dim lista As New List(Of String)
        'creamos la tlp de material de aporte
        Dim tlp_material_aporte As New TableLayoutPanel
        tlp_material_aporte = crear_tlp_material_aporte()
        gb_material_aporte.Controls.Clear()
        gb_material_aporte.Controls.Add(tlp_material_aporte)
        ' cargar_material_aporte looks up its panel by name under the form, so the panel must be
        ' added to gb_material_aporte first.
        cargar_material_aporte()

        'crear la tlp de procedimiento de soldadura
        Dim tlp_procedimientos As New TableLayoutPanel
        tlp_procedimientos = crear_tlp_procedimientos()
        gb_procedimientos.Controls.Clear()
        gb_procedimientos.Controls.Add(tlp_procedimientos)
        ' Same order as above: the panel must be in gb_procedimientos before cargar_procedimientos
        ' searches for it.
        cargar_procedimientos()

        'crear la tlp de coladas
        Dim tlp_coladas As New TableLayoutPanel
        tlp_coladas = crear_tlp_coladas()
        gb_coladas.Controls.Clear()
        gb_coladas.Controls.Add(tlp_coladas)
        ' Same order: the panel must be in gb_coladas before cargar_coladas searches for it by
        ' name.
        cargar_coladas()

        'crear la tlp de material
        Dim tlp_materiales As New TableLayoutPanel
        tlp_materiales = crear_tlp_coladas()
        gb_materiales.Controls.Clear()
        gb_materiales.Controls.Add(tlp_materiales)
        cargar_coladas()

        'rellenar la tlp de montador
        Dim tlp_montador As New TableLayoutPanel
        tlp_montador = crear_tlp_montador()
        gb_montador.Controls.Clear()
        gb_montador.Controls.Add(tlp_montador)

        'rellenar la tlp de soldador
        Dim tlp_soldador As New TableLayoutPanel
        tlp_soldador = crear_tlp_soldador()
        gb_soldador.Controls.Clear()
        gb_soldador.Controls.Add(tlp_soldador)

        'rellenar la tlp de Orden de fabricación
        Dim tlp_o_fabricacion As New TableLayoutPanel
        tlp_o_fabricacion = crear_tlp_o_fabricacion()
        gb_orden_fabricacion.Controls.Clear()
        gb_orden_fabricacion.Controls.Add(tlp_o_fabricacion)

        'rellenar la tlp de montaje de la Orden de fabricación
        Dim tlp_of_montador As New TableLayoutPanel
        tlp_of_montador = crear_tlp_of_montador()
        gb_montaje.Controls.Clear()
        gb_montaje.Controls.Add(tlp_of_montador)

        'rellenar la tlp de fabricación de la Orden de fabricación
        Dim tlp_of_soldador As New TableLayoutPanel
        tlp_of_soldador = crear_tlp_of_soldador()
        gb_fabricacion.Controls.Clear()
        gb_fabricacion.Controls.Add(tlp_of_soldador)

        'rellenar la tlp de isometricos
        'Creamos el tablelayoutpanel de los botones

        Dim tlp_isometrico_superior As New TableLayoutPanel
        gb_isometrico.Controls.Clear()
        ' Outer frame for the isometric group: a 55-pixel strip for tlp_fila_0 and the rest for
        ' the buttons.
        tlp_isometrico_superior = crear_tlp_divisor(55)
        tlp_isometrico_superior.AutoScroll = True

        'creamos en una tlp la primera fila
        Dim tlp_fila_0 As New TableLayoutPanel

        tlp_fila_0 = crear_tlp_fila_0()
        tlp_fila_0.Dock = DockStyle.Fill

        'La segunda fila tiene que estar formada por otro tablelayoutpanel con otras dos filas
        'La primera fila tendrá los botones de todos y ninguno y la segunda los botones de los isometricos
        Dim tlp_isometrico As New TableLayoutPanel
        gb_isometrico.Controls.Clear()
        ' Inner frame with a 40-pixel row for the all/none buttons.
        tlp_isometrico = crear_tlp_divisor(40)
        tlp_isometrico.AutoScroll = True
        'consultamos todos los isometricos
        Dim botones As New TableLayoutPanel
        ' Only drawings of this matter that are not marked deleted are listed.
        lista = funcs.consulta_lista_string("SELECT id_isometrico as id, cod_isometrico as cod FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto_ & ";")
        ' The name "tlp_isometrico" is what the colour worker searches for inside gb_isometrico,
        ' so renaming this grid breaks the lookup of the selected drawing.
        botones = crear_tlp_botones(lista, 3, "tlp_isometrico")
        botones.Dock = DockStyle.Fill

        'creamos las funciones para editar los botones y gestionar su color
        For Each ctl As Button In funcs.ObtenerControles(Of Button)(botones)
            Dim bt As New Button
            bt = CType(ctl, Button)
            AddHandler bt.Click, AddressOf funcs.activar_boton
            Dim partes As String() = bt.Text.Split(New Char() {" "c})
            ' partes(1) is the second space-separated word of the button text. A text with no
            ' space throws IndexOutOfRangeException.
            Dim cod As String = partes(1)
            Dim imagen As Bitmap
            ' The second argument is the colour code; the summary worker passes the database
            ' colour in this same position. 0 draws the starting colour. Isometric buttons use 12
            ' as the third argument, and joint buttons use 24.
            imagen = funcs.convertir_texto_imagen(cod, 0, 12)
            bt.BackgroundImage = imagen
            bt.BackgroundImageLayout = ImageLayout.Center
            bt.TextImageRelation = TextImageRelation.ImageAboveText
            ' Transparent text keeps bt.Text and bt.Name intact for later parsing while only the
            ' drawn code is visible.
            bt.ForeColor = Color.Transparent
            bt.TextAlign = ContentAlignment.BottomCenter
            ' Only the button whose id matches id_isometrico starts selected. Tag 1 marks the
            ' selected button and Tag 0 the rest; the summary worker reads Tag = 1 to find the
            ' chosen drawing.
            If funcs.id_dato(bt.Name) = id_isometrico Then
                bt.BackColor = Color.PaleGreen
                bt.Tag = 1
            Else
                bt.Tag = 0
                bt.BackColor = SystemColors.Control
            End If

            'Asignamos la función de seleccionar uniones
            AddHandler bt.Click, AddressOf funcs.seleccionar_boton_unico_groupbox
            'asignamos la función de crear las uniones correspondientes a los tubos seleccionados
            AddHandler bt.Click, AddressOf crear_tlp_uniones
            ' Click handlers run in the order they were added: activar_boton,
            ' seleccionar_boton_unico_groupbox, crear_tlp_uniones, then actualizar_resumen. The
            ' joint panel must be rebuilt before the worker starts, because the worker looks up
            ' "tlp_uniones" inside gb_uniones and recolours the buttons it finds there.
            AddHandler bt.Click, AddressOf actualizar_resumen
        Next

        'creamos los botones de todos y ninguno
        Dim botones_todos_ninguno As New TableLayoutPanel
        botones_todos_ninguno = funcs_tlp.crear_tlp_botones_todos_ninguno()
        For Each ctl As Button In funcs.ObtenerControles(Of Button)(botones_todos_ninguno)
            Dim bt As New Button
            bt = CType(ctl, Button)
            If bt.Name = "bt_ninguno" Then
                AddHandler bt.Click, AddressOf actualizar_resumen
            End If
        Next
        botones_todos_ninguno.Dock = DockStyle.Fill
        tlp_isometrico.Controls.Add(botones_todos_ninguno, 0, 0)
        tlp_isometrico.Controls.Add(botones, 0, 1)
        ' The button grid spans all four columns of the divisor, which crear_tlp_divisor always
        ' builds with four.
        tlp_isometrico.SetColumnSpan(botones, 4)

        'rellenamos la primera mitad con la primera fila
        tlp_isometrico_superior.Controls.Add(tlp_fila_0, 0, 0)
        tlp_isometrico_superior.SetColumnSpan(tlp_fila_0, 4)
        'rellenamos la segunda mitad con la segunda fila
        tlp_isometrico_superior.Controls.Add(tlp_isometrico, 0, 1)
        ' Spans the four columns for the same reason.
        tlp_isometrico_superior.SetColumnSpan(tlp_isometrico, 4)

        'introducimos los tablelayoutpanel en el groupbox correspondientes
        gb_isometrico.Controls.Add(tlp_isometrico_superior)

        'rellenamos la tlp de los tipos de unión

        'Creamos el tablelayoutpanel de los botones
        Dim tlp_tipos_union_superior As New TableLayoutPanel
        gb_tipos_union.Controls.Clear()
        ' A 50-pixel first row holds the all/none buttons; the second row holds the joint-type
        ' grid.
        tlp_tipos_union_superior = crear_tlp_divisor(50)
        'consultamos todos los tipos de union
        Dim botones_union As New TableLayoutPanel
        ' This is the same joint-type query that later gives the summary grid its rows.
        lista = funcs.consulta_lista_string(funcs.consulta_tipos_union(0))
        gb_tipos_union.Controls.Clear()
        botones_union = crear_tlp_botones(lista, 4, "tlp_t_union")
        For Each ctl As Button In funcs.ObtenerControles(Of Button)(botones_union)
            Dim bt As New Button
            bt = CType(ctl, Button)
            'Asignamos la función de seleccionar uniones
            AddHandler bt.Click, AddressOf funcs.activar_boton
            'asignamos la función de crear las uniones correspondientes a los tubos seleccionados
            AddHandler bt.Click, AddressOf crear_tlp_uniones
            ' A joint-type click rebuilds the joint panel first and then starts the colour worker,
            ' in that order.
            AddHandler bt.Click, AddressOf pintar_color_botones_uniones_desde_tipos_union
        Next

        'creamos los botones de todos y ninguno
        Dim botones_todos_ninguno_union As New TableLayoutPanel
        botones_todos_ninguno_union = funcs_tlp.crear_tlp_botones_todos_ninguno()
        For Each ctl As Button In funcs.ObtenerControles(Of Button)(botones_todos_ninguno_union)
            Dim bt As New Button
            bt = CType(ctl, Button)
            'asignamos la función de crear las uniones correspondientes a los tubos seleccionados
            AddHandler bt.Click, AddressOf crear_tlp_uniones
            ' The all/none buttons of the joint-type group also rebuild the joints and recolour
            ' them.
            AddHandler bt.Click, AddressOf pintar_color_botones_uniones_desde_tipos_union
        Next
        botones_todos_ninguno_union.Dock = DockStyle.Fill
        tlp_tipos_union_superior.Controls.Add(botones_todos_ninguno_union, 0, 0)
        tlp_tipos_union_superior.Controls.Add(botones_union, 0, 1)
        tlp_tipos_union_superior.SetColumnSpan(botones_union, 4)

        ' The assembled frame goes into the group box only after both rows are filled.
        gb_tipos_union.Controls.Add(tlp_tipos_union_superior)

        'rellenamos el resumen
        Dim tlp_resumen As New TableLayoutPanel
        tlp_resumen = crear_tlp_resumen()
        ' The summary sits in column 3, row 0 and spans two columns and two rows. That is the
        ' top-right area beside tlp_gestion_mixta, which spans columns 1 and 2.
        tlp_produccion.Controls.Add(tlp_resumen, 3, 0)
        tlp_produccion.SetColumnSpan(tlp_resumen, 2)
        tlp_produccion.SetRowSpan(tlp_resumen, 2)
        ' This is the first colouring pass. It needs tlp_resumen already added above, and it
        ' returns before the colours change because the work runs in the background.
        actualizar_resumen()


    End Sub
    ''' <summary>
    ''' Builds one button per list entry and fills the grid row by row with col columns. Each entry
    ''' becomes both the button's Name and Text, which is why later code can split either one to get
    ''' the code. The grid is returned without a parent; callers place it.
    ''' </summary>
    Public Function crear_tlp_botones(consulta As List(Of String), col As Int32, nombre As String) As TableLayoutPanel
        'creamos el tablelayoutpanel añadiendo el nombre recibido
        Dim tablero As New TableLayoutPanel
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        'definimos el tamaño del mismo en función a lo recibido
        Dim longitud As Integer = consulta.Count
        tablero.AutoScroll = True
        tablero.Name = nombre
        tablero.ColumnCount = col
        ' The row count is the ceiling of entries divided by columns. For example, 10 entries in 3
        ' columns give 10 \ 3 + 1 = 4 rows, and 9 entries give 3. An empty list gives 0 rows and
        ' no row styles. IIf evaluates both branches, and col is 3 or 4 in every call shown, so
        ' neither branch divides by zero.
        tablero.RowCount = IIf(longitud Mod tablero.ColumnCount <> 0, longitud \ tablero.ColumnCount + 1, longitud \ tablero.ColumnCount)

        'Creamos las columnas en un bucle
        For indice_col As Integer = 0 To tablero.ColumnCount - 1
            ' Percent styles are weighed against each other, so equal weights of 1/col give equal
            ' widths even though they do not add up to 100. With 4 columns each gets 0.25, a
            ' quarter of the width.
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'Creamos las filas en un bucle
        'establecemos el alto de las filas en función al tablero, estableciendo un mínimo de 30 pixels
        For row As Integer = 0 To tablero.RowCount - 1
            Dim alto_fila As Integer
            ' Height is read before the grid is docked or parented, so this uses the control's
            ' initial height, not the group box's. Any value under 30 pixels is raised to 30: a
            ' height of 100 over 5 rows gives 20, which is stored as 30. Because row heights are
            ' fixed, a long list scrolls instead of squeezing the buttons.
            alto_fila = CInt(tablero.Height / tablero.RowCount)
            If alto_fila < 30 Then alto_fila = 30
            tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, alto_fila))
        Next

        tablero.Dock = DockStyle.Fill
        tablero.AutoScroll = True
        'recorremos las columnas y filas e introducimos los botones
        Dim columna As Int32 = 0
        Dim fila As Int32 = 0

        For Each elemento As String In consulta

            Dim bt As New Button
            ' The first argument picks the control kind, as the assignments in this class show: 2
            ' gives a TextBox, 3 a DateTimePicker, 4 a Label and 5 a Button. The entry is passed
            ' as both name and text.
            bt = funcs.crear_cuadro_herramienta(5, elemento, elemento, 0, 1)
            bt.Dock = DockStyle.Fill
            'creamos el tooltip de cada boton
            Dim ToolTip1 As New ToolTip()
            ' The tooltip carries the full entry. In the isometric and joint grids the text is
            ' later made transparent, leaving only the drawn code visible.
            ToolTip1.SetToolTip(bt, elemento)
            tablero.Controls.Add(bt, columna, fila)
            ' Wraps after the last column. With 3 columns, entries go to (0,0), (1,0), (2,0), then
            ' (0,1), and so on.
            If columna >= tablero.ColumnCount - 1 Then
                columna = 0
                fila = fila + 1
            Else
                columna = columna + 1
            End If

        Next

        'devolvemos la tlp con los botones
        Return tablero

    End Function

    ''' <summary>
    ''' Builds the four-column, two-row frame used by the isometric, joint-type and joint panels.
    ''' Row 0 is fixed at ancho_fila_0 pixels and row 1 takes what is left. Content in row 1 must
    ''' span 4 columns to use the full width.
    ''' </summary>
    Public Function crear_tlp_divisor(ancho_fila_0 As Int32) As TableLayoutPanel
        'creamos el tablelayoutpanel divisor
        Dim tablero As New TableLayoutPanel
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        tablero.AutoScroll = True
        tablero.Name = "tlp_divisor"
        tablero.ColumnCount = 4
        tablero.RowCount = 2

        'Creamos las columnas en un bucle
        For col As Integer = 0 To tablero.ColumnCount - 1
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'la primera fila tiene la altura recibida, la segunda ocupa el resto
        For row As Integer = 0 To tablero.RowCount - 1
            If row = 0 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, ancho_fila_0))
            Else
                ' The only percentage row takes all space left after the fixed row, whatever its
                ' weight.
                tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            End If
        Next

        tablero.Dock = DockStyle.Fill
        'devolvemos la tlp
        Return tablero

    End Function


    Public Function crar_tlp_isometricos() As TableLayoutPanel

        Dim tabla As New TableLayoutPanel
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim consulta As List(Of String) = funcs.consulta_lista_string(funcs.consulta_tipos_end(0))
        Dim longitud As Integer = consulta.Count

        Dim tlp_tipos_end As New TableLayoutPanel

        tlp_tipos_end.AutoScroll = True
        tlp_tipos_end.Name = "tlp_tipos_end"
        tlp_tipos_end.ColumnCount = 4
        ' Uses the same ceiling row count as crear_tlp_botones: for example, 7 end types in 4
        ' columns give 2 rows.
        tlp_tipos_end.RowCount = IIf(longitud Mod tlp_tipos_end.ColumnCount <> 0, longitud \ tlp_tipos_end.ColumnCount + 1, longitud \ tlp_tipos_end.ColumnCount)

        'Creamos las columnas en un bucle
        For col As Integer = 0 To tlp_tipos_end.ColumnCount - 1
            tlp_tipos_end.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tipos_end.ColumnCount))
        Next

        'Creamos las filas en un bucle
        For row As Integer = 0 To tlp_tipos_end.RowCount - 1
            ' Equal percent rows share the height evenly.
            tlp_tipos_end.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_tipos_end.RowCount))
        Next

        tlp_tipos_end.Dock = DockStyle.Fill
        'hay que llamar a las funciones para introducir los botones
        Dim columna As Int32 = 0
        Dim fila As Int32 = 0

        For Each elemento As String In consulta

            Dim bt As New Button
            bt = funcs.crear_cuadro_herramienta(5, elemento, elemento, 0, 1)
            bt.Dock = DockStyle.Fill
            AddHandler bt.Click, AddressOf funcs.activar_boton
            Dim toolTip1 As New ToolTip()
            toolTip1.SetToolTip(bt, elemento)
            tlp_tipos_end.Controls.Add(bt, columna, fila)
            If columna >= tlp_tipos_end.ColumnCount - 1 Then
                columna = 0
                fila = fila + 1
            Else
                columna = columna + 1
            End If

        Next

        gb_procedimientos.Controls.Clear()
        gb_procedimientos.Controls.Add(tlp_tipos_end)

        Return tabla
    End Function

    ''' <summary>
    ''' Rebuilds the whole joint panel on every call, discarding the previous buttons together with
    ''' their handlers. New buttons are drawn with colour 0, so actualizar_resumen has to run
    ''' afterwards to show status colours. It has no parameters, so it is wired to Click through
    ''' relaxed delegate conversion.
    ''' </summary>
    Public Sub crear_tlp_uniones()
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim funcs_tlp As New Funciones_crear_tlp(id_asunto_, _auth_id, id_cliente_)
        Dim lista As List(Of String)

        gb_uniones.SuspendLayout()

        'Primero creamos la primera tlp que va incluir el selector de todos, la leyenda de colores y la tlp con los botones de las uniones
        Dim tlp_primer_divisor As New TableLayoutPanel
        Dim imagenes_viejas As New List(Of Image)
        For Each tlp_vieja As Control In funcs.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            If tlp_vieja.Name = "tlp_uniones" Then
                For Each bt_viejo As Control In funcs.ObtenerControles(Of Button)(tlp_vieja)
                    If bt_viejo.BackgroundImage IsNot Nothing Then imagenes_viejas.Add(bt_viejo.BackgroundImage)
                Next
            End If
        Next
        Dim controles_viejos As New List(Of Control)
        For Each ctl_viejo As Control In gb_uniones.Controls
            controles_viejos.Add(ctl_viejo)
        Next
        gb_uniones.Controls.Clear()
        For Each ctl_viejo As Control In controles_viejos
            ctl_viejo.Dispose()
        Next
        For Each img As Image In imagenes_viejas
            img.Dispose()
        Next
        tlp_primer_divisor = crear_tlp_divisor(50)

        'Segundo crearemos también una tlp con los botones
        Dim tlp_botones_uniones As New TableLayoutPanel
        lista = funcs.uniones_mostrar("Produccion")
        gb_uniones.Controls.Clear()
        ' The name "tlp_uniones" is how the colour worker finds this grid inside gb_uniones;
        ' renaming it stops the joint buttons from being recoloured.
        tlp_botones_uniones = crear_tlp_botones(lista, 4, "tlp_uniones")
        tlp_botones_uniones.AutoScroll = True
        For Each ctl As Button In funcs.ObtenerControles(Of Button)(tlp_botones_uniones)
            Dim bt As New Button
            bt = CType(ctl, Button)
            'Asignamos la función de seleccionar uniones
            AddHandler bt.Click, AddressOf funcs.activar_boton
            'creamos la imagen con el código de la unión
            Dim partes As String() = bt.Text.Split(New Char() {" "c})
            Dim cod As String = partes(1)
            Dim imagen As Bitmap
            ' The button is drawn with colour 0. Status colours come only from the summary worker,
            ' which matches buttons by the id in their Name.
            imagen = funcs.convertir_texto_imagen(cod, 0, 24)
            bt.BackgroundImage = imagen
            bt.BackgroundImageLayout = ImageLayout.Center
            bt.TextImageRelation = TextImageRelation.ImageAboveText
            bt.ForeColor = Color.Transparent
            bt.TextAlign = ContentAlignment.BottomCenter

        Next

        'Tercero creamos una tlp con la leyenda de los botones
        Dim tlp_leyenda As New TableLayoutPanel
        ' The colour legend sits beside the all/none buttons in the fixed top row and spans the
        ' remaining three columns.
        tlp_leyenda = funcs.crear_tlp_colores_produccion()
        tlp_leyenda.Dock = DockStyle.Fill


        'Cuarto creamos la tlp con los botones de todos y ninguno
        Dim tlp_botones_todos_ninguno As New TableLayoutPanel
        tlp_botones_todos_ninguno = funcs_tlp.crear_tlp_botones_todos_ninguno()
        tlp_botones_todos_ninguno.Dock = DockStyle.Fill

        gb_uniones.ResumeLayout()
        'Y ahora ya montamos todas las piezas con la que vamos a rellenar el groups box

        tlp_primer_divisor.Controls.Add(tlp_botones_todos_ninguno, 0, 0)
        tlp_primer_divisor.Controls.Add(tlp_leyenda, 1, 0)
        tlp_primer_divisor.SetColumnSpan(tlp_leyenda, 3)
        ' The joint grid fills the lower row across all four columns of the divisor.
        tlp_primer_divisor.Controls.Add(tlp_botones_uniones, 0, 1)
        tlp_primer_divisor.SetColumnSpan(tlp_botones_uniones, 4)

        gb_uniones.Controls.Add(tlp_primer_divisor)

    End Sub

    ''' <summary>
    ''' Builds the header strip above the isometric buttons: four labels over four text boxes, one
    ''' per share of marked, tested, released and rejected joints, as the label texts show.
    ''' </summary>
    Public Function crear_tlp_fila_0() As TableLayoutPanel
        'Esta función crea una tlp con cuatro textbox donde se ven todas las uniones y cuantas están marcadas, ensayadas, liberadas o rechazadas
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_fila_0"
        tablero.ColumnCount = 4
        tablero.RowCount = 2
        ' GrowAndShrink lets the strip fit its content; Dock Fill set below decides where it sits.
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Cramos los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount - 1
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tablero.RowCount))
        Next

        tablero.Dock = DockStyle.Fill

        'primera fila con las etiquetas

        Dim label_marcados As New Label
        label_marcados = funcs.crear_cuadro_herramienta(4, "lb_marcados", "%_Marc", 0, 1)
        tablero.Controls.Add(label_marcados, 0, 0)
        Dim label_ensayados As New Label
        label_ensayados = funcs.crear_cuadro_herramienta(4, "lb_ensayados", "%_Ensay", 0, 1)
        tablero.Controls.Add(label_ensayados, 1, 0)
        Dim label_liberados As New Label
        label_liberados = funcs.crear_cuadro_herramienta(4, "lb_liberados", "%_Liber", 0, 1)
        tablero.Controls.Add(label_liberados, 2, 0)
        Dim label_rechazados As New Label
        label_rechazados = funcs.crear_cuadro_herramienta(4, "lb_rechazados", "%_Rech", 0, 1)
        tablero.Controls.Add(label_rechazados, 3, 0)


        'Segunda fila con los resultados
        Dim tx_marcados As New TextBox
        tx_marcados = funcs.crear_cuadro_herramienta(2, "txt_marcados", "", 0, 1)
        tablero.Controls.Add(tx_marcados, 0, 1)
        Dim tx_ensayados As New TextBox
        tx_ensayados = funcs.crear_cuadro_herramienta(2, "txt_ensayados", "", 0, 1)
        tablero.Controls.Add(tx_ensayados, 1, 1)
        Dim tx_liberados As New TextBox
        tx_liberados = funcs.crear_cuadro_herramienta(2, "txt_liberados", "", 0, 1)
        tablero.Controls.Add(tx_liberados, 2, 1)
        Dim tx_rechazados As New TextBox
        tx_rechazados = funcs.crear_cuadro_herramienta(2, "txt_rechazados", "", 0, 1)
        tablero.Controls.Add(tx_rechazados, 3, 1)
        'return el tablero creado
        Return tablero

    End Function

    ''' <summary>
    ''' Builds the welding procedure panel: a text box with a hidden list box under it, and three
    ''' icon buttons in row 0 for create, refresh and save to joints. cargar_procedimientos later
    ''' replaces the text box and list box made here and wires the autocomplete.
    ''' </summary>
    Public Function crear_tlp_procedimientos() As TableLayoutPanel
        'Esta función crea la tlp para seleccionar y asignar procedimientos de soldadura
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_procedimientos"
        tablero.ColumnCount = 6
        tablero.RowCount = 5
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Creamos los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            If row = 0 Then
                ' The row 0 height is Width / ColumnCount - 1, read before Dock is set, so it
                ' comes from the panel's initial width. A width of 300 gives 300 / 6 - 1 = 49
                ' pixels.
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, (tablero.Width / tablero.ColumnCount) - 1))
            ElseIf row = tablero.RowCount - 1 Then
                ' Rows 1 to 3 are 30 pixels high; the last row is the only percentage row and
                ' takes the remainder.
                tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            Else
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            End If

        Next

        tablero.Dock = DockStyle.Fill

        'Creamos los elementos de la primera fila

        Dim bt_procedimiento As New Button
        bt_procedimiento = funcs.crear_cuadro_herramienta(5, "bt_procedimiento", "", 0, 1)
        bt_procedimiento.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        Dim text_resource As String = "mas1"
        ' GetObject returns Nothing for a name that is not in the resources, leaving the button
        ' with no image and no text.
        bt_procedimiento.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_procedimiento.BackgroundImageLayout = ImageLayout.Zoom
        bt_procedimiento.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_procedimiento.Click, AddressOf listar_procedimientos
        Dim ToolTip1 As New ToolTip()
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_procedimiento, "Crear Procedimientos de Soldadura")
        tablero.Controls.Add(bt_procedimiento, 3, 0)

        Dim bt_actualizar_remesa As New Button
        bt_actualizar_remesa = funcs.crear_cuadro_herramienta(5, "bt_actualizar_remesa", "", 0, 1)
        bt_actualizar_remesa.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "actualizar1"
        bt_actualizar_remesa.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_actualizar_remesa.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_remesa.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_actualizar_remesa.Click, AddressOf cargar_procedimientos
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_actualizar_remesa, "refresca el listado de procedimientos")
        tablero.Controls.Add(bt_actualizar_remesa, 4, 0)

        Dim bt_añadir_procedimiento As New Button
        bt_añadir_procedimiento = funcs.crear_cuadro_herramienta(5, "bt_añadir_procedimiento", "", 0, 1)
        bt_añadir_procedimiento.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_añadir_procedimiento.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_procedimiento.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_procedimiento.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_añadir_procedimiento.Click, AddressOf guardar_procedimiento_en_union
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_añadir_procedimiento, "Guarda el procedimiento seleccionado en las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_procedimiento, 5, 0)

        'Creamos el cuadro de texto y la lista del autocompletado

        Dim id_procedimiento As New TextBox
        ' The text box spans columns 0–2 of row 0; the icons occupy columns 3–5.
        id_procedimiento = funcs.crear_cuadro_herramienta(2, "id_procedimiento", "", 0, 1)
        tablero.Controls.Add(id_procedimiento, 0, 0)
        tablero.SetColumnSpan(id_procedimiento, 3)

        Dim lbx_procedimiento As New ListBox
        lbx_procedimiento.Name = "lbx_procedimiento"
        lbx_procedimiento.Dock = DockStyle.Fill
        lbx_procedimiento.Visible = False
        ' The list box starts hidden and covers rows 1–3 under the text box.
        tablero.Controls.Add(lbx_procedimiento, 0, 1)
        tablero.SetRowSpan(lbx_procedimiento, 3)
        tablero.SetColumnSpan(lbx_procedimiento, 3)

        Return tablero

    End Function

    ''' <summary>
    ''' Reloads the procedure list. It finds the panel by name anywhere under the form, removes the
    ''' existing text box and list box, adds fresh ones in the same cells, and wires a new
    ''' autocompleter to them. Replacing the controls drops the previous autocompleter's handlers,
    ''' which RemoveHandler could not reach without a reference to that instance. The refresh button
    ''' also calls this.
    ''' </summary>
    Public Sub cargar_procedimientos()

        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_procedimientos As New TableLayoutPanel
        ' If no panel named "tlp_procedimientos" is under the form yet, the New panel above is
        ' used and the new controls end up in a panel that is never shown. For this reason
        ' carga_inicial adds the panel to gb_procedimientos before calling this method.
        For Each ctl As Control In funcs.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctl.Name = "tlp_procedimientos" Then
                tlp_procedimientos = CType(ctl, TableLayoutPanel)
                Exit For
            End If
        Next
        Dim txt_proc As New TextBox
        Dim lbx_proc As New ListBox
        ' If the text box is not found, Remove receives the unparented New TextBox and does
        ' nothing.
        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(tlp_procedimientos)
            If ctl.Name = "id_procedimiento" Then
                txt_proc = CType(ctl, TextBox)
            End If
        Next
        ' Every list box in the panel is emptied, but only the last one found is removed below.
        For Each ctl As Control In funcs.ObtenerControles(Of ListBox)(tlp_procedimientos)
            If TypeOf ctl Is ListBox Then
                lbx_proc = CType(ctl, ListBox)
                lbx_proc.Items.Clear()
            End If
        Next
        tlp_procedimientos.Controls.Remove(txt_proc)
        tlp_procedimientos.Controls.Remove(lbx_proc)
        Dim id_procedimiento As New TextBox
        id_procedimiento = funcs.crear_cuadro_herramienta(2, "id_procedimiento", "", 0, 1)
        tlp_procedimientos.Controls.Add(id_procedimiento, 0, 0)
        tlp_procedimientos.SetColumnSpan(id_procedimiento, 3)

        Dim lbx_procedimiento As New ListBox
        lbx_procedimiento.Name = "lbx_procedimiento"
        lbx_procedimiento.Dock = DockStyle.Fill
        lbx_procedimiento.Visible = False
        tlp_procedimientos.Controls.Add(lbx_procedimiento, 0, 1)
        tlp_procedimientos.SetRowSpan(lbx_procedimiento, 3)
        tlp_procedimientos.SetColumnSpan(lbx_procedimiento, 3)

        'Creamos los datos en la lista
        Dim consultas = "SELECT id_wps as id, procedimiento as cod FROM gstpr_calidad_wps WHERE f_eliminar IS NULL;"
        todos_datos = funcs.consulta_lista_string(consultas)

        'creamos el autocmplete de elementos
        Dim autocomp_procedimiento As New Empleado(id_asunto_, todos_datos, Now)
        AddHandler id_procedimiento.TextChanged, AddressOf autocomp_procedimiento.tb_TextChanged
        AddHandler id_procedimiento.Click, AddressOf autocomp_procedimiento.input_Click
        AddHandler lbx_procedimiento.KeyUp, AddressOf autocomp_procedimiento.lista_autocomplete_KeyUp


    End Sub

    ''' <summary>
    ''' Writes the chosen procedure to each selected joint, one row per joint. It updates the
    ''' joint's live row (f_eliminar IS NULL) if one exists, otherwise it inserts one. With no
    ''' joints selected, nothing is written and no message appears.
    ''' </summary>
    Public Sub guardar_procedimiento_en_union(sender As Button, e As MouseEventArgs)
        'Esta función guarda para las uniones seleccionadas el procedimiento registrado en la tlp de procedimientos
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        'recuperamos el id y el texto de los datos registrados en la tlp de procedimientos
        Dim datos As New TextBox

        ' Keeps the last TextBox found. After cargar_procedimientos the group holds one, the
        ' procedure box.
        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(gb_procedimientos)
            datos = ctl
        Next

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        ' An empty id cancels before any database call.
        If id_dato = "" Then
            MsgBox("No ha seleccionado ningun procedimiento. Proceso cancelado")
            Exit Sub
        End If

        'recuperamos el id de las uniones que van a registrarse esos datos
        Dim ids As New List(Of Hashtable)
        ids = funcs.uniones_fabricar()
        If ids.Count > 0 Then

            'recorremos el array con las uniones donde vamos a registrar los datos
            Dim i As Int32
            Dim union As Int32
            For i = 0 To ids.Count - 1

                Dim ids_uniones As New Hashtable
                ' Each entry returned by uniones_fabricar holds the joint id under the key
                ' "union".
                For Each item As DictionaryEntry In ids(i)
                    If item.Key = "union" Then union = item.Value

                Next

                Dim nueva_union As New DataTable
                nueva_union.Columns.Add("id_union")
                nueva_union.Columns.Add("wps")
                nueva_union.Columns.Add("e_crear")
                nueva_union.Columns.Add("f_crear")

                ' Values go in the column order above: id_union, wps, e_crear, f_crear. e_crear is
                ' the session user and f_crear the local time.
                nueva_union.Rows.Add(union, id_dato, _auth_id, Now)

                ' An empty result means there is no live row for this joint; otherwise Resultado
                ' is that row's id and becomes the key for the update. There is one lookup and one
                ' write per joint, so 20 selected joints make 40 database calls.
                Dim Resultado As String = funcs.Consulta_string("SELECT id_datos_produccion_union_wps FROM gstpr_wm_datos_produccion_union_4wps WHERE f_eliminar IS NULL AND id_union = " & union, "id_datos_produccion_union_wps")

                If Resultado.Length <= 0 Then

                    Resultado = funcs.insert_tabla(nueva_union, "gstpr_wm_datos_produccion_union_4wps")
                Else
                    Resultado = funcs.update_insert_select_tabla(nueva_union, "gstpr_wm_datos_produccion_union_4wps", "id_datos_produccion_union_wps", Resultado)
                End If


            Next
            MsgBox("Se ha guardado el procedimiento indicado para las uniones seleccionadas")
            ' Recolours the joint buttons after saving.
            actualizar_resumen()
        End If
    End Sub

    ''' <summary>
    ''' Shows End_Informe. An instance that is already open is reused; a new one is created only
    ''' after the permission check passes and receives the session id, permissions, matter and
    ''' client before Show.
    ''' </summary>
    Public Sub listar_procedimientos(sender As Button, e As MouseEventArgs)
        'Creamos un cpontrol para recoger los elementos que tengamos con la funciones
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        'recuperamos el id y el texto de los datos registrados en la tlp de procedimientos
        Dim datos As New TextBox

        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(gb_procedimientos)
            datos = ctl
        Next

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        'Creamos un parámetro que define si está abierto el formulario de informes
        Dim abierta As Boolean = False

        'creamos un control para recuperarlo de la lista si existe
        Dim form_end_remesas As New End_Informe

        'definimos un identificador para saber si esta abierto el formulario
        For Each formulario As System.Windows.Forms.Form In Application.OpenForms
            ' Forms are matched by Name; if several are open, the last one listed is the one
            ' reused.
            If formulario.Name = "End_Informe" Then
                'ya está abierto, cambiamos el valor del parámetro y recuperamos el formulario
                abierta = True
                form_end_remesas = formulario
            End If
        Next

        ' An open form only gets new text and focus; its other fields keep the values set when it
        ' was created.
        If abierta = True Then
            form_end_remesas.texto_informe = datos.Text
            form_end_remesas.Focus()
        Else
            'pasamos a calos los datos de este formulario al otro y se lo mostramos
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_end_informe", Me) Then
                form_end_remesas = New End_Informe
                form_end_remesas._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(form_end_remesas, _permisos, _permisos_cptcn)
                form_end_remesas._asunto = id_asunto_
                form_end_remesas._id_cliente = id_cliente_
                form_end_remesas.texto_informe = datos.Text
                form_end_remesas.formllamador = Me
                form_end_remesas.Show()
                form_end_remesas.Focus()
            End If

        End If



    End Sub

    ''' <summary>
    ''' Builds the filler material panel with the same layout as the procedure panel, but it also
    ''' wires the autocomplete itself. carga_inicial then calls cargar_material_aporte, which
    ''' replaces the text box and list box and wires them again.
    ''' </summary>
    Public Function crear_tlp_material_aporte() As TableLayoutPanel
        'Esta función crea la tlp para seleccionar y asignar el material de aporte
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_material_aporte"
        tablero.ColumnCount = 6
        tablero.RowCount = 5
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Cramos los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            If row = 0 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, (tablero.Width / tablero.ColumnCount) - 1))
            ElseIf row = tablero.RowCount - 1 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            Else
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            End If

        Next

        tablero.Dock = DockStyle.Fill

        'Creamos los elementos de la primera fila

        Dim bt_material_aporte As New Button
        bt_material_aporte = funcs.crear_cuadro_herramienta(5, "bt_material_aporte", "", 0, 1)
        bt_material_aporte.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        Dim text_resource As String = "mas1"
        bt_material_aporte.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_material_aporte.BackgroundImageLayout = ImageLayout.Zoom
        bt_material_aporte.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_material_aporte.Click, AddressOf listar_material_aporte
        Dim ToolTip1 As New ToolTip()
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_material_aporte, "crear una remesa")
        tablero.Controls.Add(bt_material_aporte, 3, 0)

        Dim bt_actualizar_material_aporte As New Button
        bt_actualizar_material_aporte = funcs.crear_cuadro_herramienta(5, "bt_actualizar_material_aporte", "", 0, 1)
        bt_actualizar_material_aporte.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "actualizar1"
        bt_actualizar_material_aporte.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_actualizar_material_aporte.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_material_aporte.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_actualizar_material_aporte.Click, AddressOf cargar_material_aporte
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_actualizar_material_aporte, "refresca el listado de remesas")
        tablero.Controls.Add(bt_actualizar_material_aporte, 4, 0)

        Dim bt_añadir_material_aporte As New Button
        bt_añadir_material_aporte = funcs.crear_cuadro_herramienta(5, "bt_añadir_material_aporte", "", 0, 1)
        bt_añadir_material_aporte.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_añadir_material_aporte.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_material_aporte.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_material_aporte.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_añadir_material_aporte.Click, AddressOf guardar_material_aporte_en_union
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_añadir_material_aporte, "Guarda el material de aporte seleccionado en las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_material_aporte, 5, 0)

        'Creamos el cuadro de texto y la lista del autocompletado

        Dim id_material_aporte As New TextBox
        id_material_aporte = funcs.crear_cuadro_herramienta(2, "id_material_aporte", "", 0, 1)
        tablero.Controls.Add(id_material_aporte, 0, 0)
        tablero.SetColumnSpan(id_material_aporte, 3)

        Dim lbx_material_aporte As New ListBox
        lbx_material_aporte.Name = "lbx_material_aporte"
        lbx_material_aporte.Dock = DockStyle.Fill
        lbx_material_aporte.Visible = False
        tablero.Controls.Add(lbx_material_aporte, 0, 1)
        tablero.SetRowSpan(lbx_material_aporte, 3)
        tablero.SetColumnSpan(lbx_material_aporte, 3)

        'Creamos los datos en la lista
        Dim consultas = "SELECT id_material_base as id, material_base as cod FROM gstpr_calidad_material_base WHERE f_eliminar IS NULL AND materialbase_aporte = 'material_aporte';"
        todos_datos = funcs.consulta_lista_string(consultas)

        'creamos el autocmplete de elementos
        Dim autocomp_material_aporte As New Empleado(id_asunto_, todos_datos, Now)
        AddHandler id_material_aporte.TextChanged, AddressOf autocomp_material_aporte.tb_TextChanged
        AddHandler id_material_aporte.Click, AddressOf autocomp_material_aporte.input_Click
        AddHandler lbx_material_aporte.KeyUp, AddressOf autocomp_material_aporte.lista_autocomplete_KeyUp

        Return tablero

    End Function

    ''' <summary>
    ''' Performs the same replace-and-rewire reload as cargar_procedimientos, for the filler
    ''' material panel.
    ''' </summary>
    Public Sub cargar_material_aporte()

        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_material_aporte As New TableLayoutPanel
        For Each ctl As Control In funcs.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctl.Name = "tlp_material_aporte" Then
                tlp_material_aporte = CType(ctl, TableLayoutPanel)
                Exit For
            End If
        Next
        Dim txt_proc As New TextBox
        Dim lbx_proc As New ListBox
        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(tlp_material_aporte)
            If ctl.Name = "id_material_aporte" Then
                txt_proc = CType(ctl, TextBox)
            End If
        Next
        For Each ctl As Control In funcs.ObtenerControles(Of ListBox)(tlp_material_aporte)
            If TypeOf ctl Is ListBox Then
                lbx_proc = CType(ctl, ListBox)
                lbx_proc.Items.Clear()
            End If
        Next
        tlp_material_aporte.Controls.Remove(txt_proc)
        tlp_material_aporte.Controls.Remove(lbx_proc)
        Dim id_material_aporte As New TextBox
        id_material_aporte = funcs.crear_cuadro_herramienta(2, "id_material_aporte", "", 0, 1)
        tlp_material_aporte.Controls.Add(id_material_aporte, 0, 0)
        tlp_material_aporte.SetColumnSpan(id_material_aporte, 3)

        Dim lbx_material_aporte As New ListBox
        lbx_material_aporte.Name = "lbx_material_aporte"
        lbx_material_aporte.Dock = DockStyle.Fill
        lbx_material_aporte.Visible = False
        tlp_material_aporte.Controls.Add(lbx_material_aporte, 0, 1)
        tlp_material_aporte.SetRowSpan(lbx_material_aporte, 3)
        tlp_material_aporte.SetColumnSpan(lbx_material_aporte, 3)

        'Creamos los datos en la lista
        Dim consultas = "SELECT id_material_base as id, material_base as cod FROM gstpr_calidad_material_base WHERE f_eliminar IS NULL AND materialbase_aporte = 'material_aporte';"
        todos_datos = funcs.consulta_lista_string(consultas)

        'creamos el autocmplete de elementos
        Dim autocomp_material_aporte As New Empleado(id_asunto_, todos_datos, Now)
        AddHandler id_material_aporte.TextChanged, AddressOf autocomp_material_aporte.tb_TextChanged
        AddHandler id_material_aporte.Click, AddressOf autocomp_material_aporte.input_Click
        AddHandler lbx_material_aporte.KeyUp, AddressOf autocomp_material_aporte.lista_autocomplete_KeyUp

    End Sub

    ''' <summary>
    ''' Writes the chosen filler material to each selected joint with the same update-or-insert
    ''' pattern, in gstpr_wm_datos_produccion_union_3m_aporte.
    ''' </summary>
    Public Sub guardar_material_aporte_en_union(sender As Button, e As MouseEventArgs)
        'Esta función guarda para las uniones seleccionadas el material de aporte registrado en su tlp
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        'recuperamos el id y el texto de los datos registrados en la tlp de material de aporte
        Dim datos As New TextBox

        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(gb_material_aporte)
            datos = ctl
        Next

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        If id_dato = "" Then
            MsgBox("No ha seleccionado ningun material de aporte. Proceso cancelado")
            Exit Sub
        End If

        'recuperamos el id de las uniones que van a registrarse esos datos
        Dim ids As New List(Of Hashtable)
        ids = funcs.uniones_fabricar()
        If ids.Count > 0 Then

            'recorremos el array con las uniones donde vamos a registrar los datos
            Dim i As Int32
            Dim union As Int32
            For i = 0 To ids.Count - 1

                Dim ids_uniones As New Hashtable
                For Each item As DictionaryEntry In ids(i)
                    If item.Key = "union" Then union = item.Value

                Next

                Dim nueva_union As New DataTable
                nueva_union.Columns.Add("id_union")
                nueva_union.Columns.Add("material_aporte")
                nueva_union.Columns.Add("e_crear")
                nueva_union.Columns.Add("f_crear")

                nueva_union.Rows.Add(union, id_dato, _auth_id, Now)

                Dim Resultado As String = funcs.Consulta_string("SELECT id_datos_produccion_union_m_aporte FROM gstpr_wm_datos_produccion_union_3m_aporte WHERE f_eliminar IS NULL AND id_union = " & union, "id_datos_produccion_union_m_aporte")

                If Resultado.Length <= 0 Then

                    Resultado = funcs.insert_tabla(nueva_union, "gstpr_wm_datos_produccion_union_3m_aporte")
                Else
                    Resultado = funcs.update_insert_select_tabla(nueva_union, "gstpr_wm_datos_produccion_union_3m_aporte", "id_datos_produccion_union_m_aporte", Resultado)
                End If


            Next
            MsgBox("Se ha guardado el procedimiento indicado para las uniones seleccionadas")
            actualizar_resumen()
        End If
    End Sub

    ''' <summary>
    ''' Shows End_Remesa with the filler material text. An open instance is reused and also gets
    ''' this form set again as formllamador.
    ''' </summary>
    Public Sub listar_material_aporte(sender As Button, e As MouseEventArgs)
        'Creamos un cpontrol para recoger los elementos que tengamos con la funciones
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        'recuperamos el id y el texto de los datos registrados en la tlp de material de aporte
        Dim datos As New TextBox

        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(gb_material_aporte)
            datos = ctl
        Next

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        'Creamos un parámetro que define si está abierto el formulario de remesas
        Dim abierta As Boolean = False

        'creamos un control para recuperarlo de la lista si existe
        Dim form_end_remesas As New End_Remesa

        'definimos un identificador para saber si esta abierto el formulario
        For Each formulario As System.Windows.Forms.Form In Application.OpenForms
            If formulario.Name = "End_Remesa" Then
                'ya está abierto, cambiamos el valor del parámetro y recuperamos el formulario
                abierta = True
                form_end_remesas = formulario
            End If
        Next

        If abierta = True Then
            form_end_remesas.texto_remesa = datos.Text
            form_end_remesas.formllamador = Me
            form_end_remesas.Focus()
        Else
            'pasamos a calos los datos de este formulario al otro y se lo mostramos
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_end_remesa", Me) Then
                form_end_remesas = New End_Remesa
                form_end_remesas._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(form_end_remesas, _permisos, _permisos_cptcn)
                form_end_remesas._asunto = id_asunto_
                form_end_remesas._id_cliente = id_cliente_
                form_end_remesas.texto_remesa = datos.Text
                form_end_remesas.formllamador = Me
                form_end_remesas.Show()
                form_end_remesas.Focus()
            End If

        End If


    End Sub

    Public Function crear_tlp_montador() As TableLayoutPanel
        'Esta función crea la tlp para seleccionar y asignar montadores a las uniones
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_montador"
        tablero.ColumnCount = 6
        tablero.RowCount = 5
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Crear los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            If row = 0 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, (tablero.Width / tablero.ColumnCount) - 1))
            ElseIf row = tablero.RowCount - 1 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            Else
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            End If

        Next

        tablero.Dock = DockStyle.Fill

        'Creamos los elementos de la primera fila
        Dim toolTip1 As New ToolTip()
        Dim bt_añadir_uniones1 As New Button
        ' guardar_montador_en_union builds the column name from the button's Tag, so these two
        ' buttons must carry 1 and 2 to write tubero1 and tubero2.
        bt_añadir_uniones1 = funcs.crear_cuadro_herramienta(5, "bt_añadir_montador1", "1", "1", 1)
        bt_añadir_uniones1.Dock = DockStyle.Fill
        bt_añadir_uniones1.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        Dim text_resource = "checkverde"
        bt_añadir_uniones1.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_uniones1.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_uniones1.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_uniones1.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_añadir_uniones1.Click, AddressOf guardar_montador_en_union
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_añadir_uniones1, "Guarda el montador1 de las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_uniones1, 4, 0)

        Dim bt_añadir_uniones2 As New Button
        bt_añadir_uniones2 = funcs.crear_cuadro_herramienta(5, "bt_añadir_montador2", "2", "2", 1)
        bt_añadir_uniones2.Dock = DockStyle.Fill
        bt_añadir_uniones2.TextAlign = ContentAlignment.MiddleRight
        bt_añadir_uniones2.Font = New Font("Tahoma", 12, FontStyle.Bold)
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_añadir_uniones2.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_uniones2.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_uniones2.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_añadir_uniones2.Click, AddressOf guardar_montador_en_union
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_añadir_uniones2, "Guarda el montador2 de las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_uniones2, 5, 0)

        'Cramos los elementos de la seguna fila

        Dim lb_fecha As New Label
        lb_fecha = funcs.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tablero.Controls.Add(lb_fecha, 4, 1)

        Dim dtp_remesa As New DateTimePicker
        dtp_remesa = funcs.crear_cuadro_herramienta(3, "dtp_remesa", "", 1, 1)
        ' This picker supplies fecha_armado when a fitter is saved.
        tablero.Controls.Add(dtp_remesa, 4, 2)
        tablero.SetColumnSpan(dtp_remesa, 2)

        Dim id_remesa As New TextBox
        ' Lookups in this group box go by control type, not by this name.
        id_remesa = funcs.crear_cuadro_herramienta(2, "id_soldador", "", 0, 1)
        tablero.Controls.Add(id_remesa, 0, 0)
        tablero.SetColumnSpan(id_remesa, 4)

        Dim lbx_remesa As New ListBox
        lbx_remesa.Name = "lbx_soldador"
        lbx_remesa.Dock = DockStyle.Fill
        lbx_remesa.Visible = False
        tablero.Controls.Add(lbx_remesa, 0, 1)
        tablero.SetRowSpan(lbx_remesa, 3)
        tablero.SetColumnSpan(lbx_remesa, 4)

        'creamos el autocomplete de elementos
        Dim autocomp_empleados As New Empleado(id_asunto_, todos_datos, Now)
        todosEmpleados = autocomp_empleados.getEmpleados()
        AddHandler id_remesa.TextChanged, AddressOf autocomp_empleados.tb_TextChanged
        AddHandler id_remesa.Click, AddressOf autocomp_empleados.input_Click
        AddHandler lbx_remesa.KeyUp, AddressOf autocomp_empleados.lista_autocomplete_KeyUp

        Return tablero

    End Function

    ''' <summary>
    ''' Saves fitter 1 or 2, the assembly date and rechazo "0" for each selected joint. It updates
    ''' the live row in the fitters table or inserts one.
    ''' </summary>
    Public Sub guardar_montador_en_union(sender As Button, e As MouseEventArgs)
        'Esta función debe guardar para las uniones seleccionadas los datos registrada en la tlp de montador
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim boton As New Button
        boton = sender

        'recuperamos el id y el texto de los datos registrados en la tlp de montador
        Dim datos As New TextBox

        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(gb_montador)
            datos = ctl
        Next

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        If id_dato = "" Then
            MsgBox("No ha seleccionado ningun montador. Proceso cancelado")
            Exit Sub
        End If

        Dim fecha_montador As String = ""
        'recuperamos la fecha
        For Each ctl As DateTimePicker In funcs.ObtenerControles(Of DateTimePicker)(gb_montador)

            Dim fecha As New DateTimePicker
            fecha = CType(ctl, DateTimePicker)

            ' The date is stored as text with a four-digit year and two-digit month and day; only
            ' the date part of the picker is kept. If the group holds no picker, fecha_montador
            ' stays empty.
            fecha_montador = fecha.Value.ToString("yyyy-MM-dd")
        Next

        'recuperamos el id de las uniones que van a registrarse esos datos
        Dim ids As New List(Of Hashtable)
        ids = funcs.uniones_fabricar()
        If ids.Count > 0 Then

            'recorremos el array con las uniones donde vamos a registrar los datos
            Dim i As Int32
            Dim union As Int32
            For i = 0 To ids.Count - 1

                Dim ids_uniones As New Hashtable
                For Each item As DictionaryEntry In ids(i)
                    If item.Key = "union" Then union = item.Value

                Next

                Dim nueva_union As New DataTable
                nueva_union.Columns.Add("id_union")
                ' The button's Tag picks the column: Tag 2 gives tubero2.
                nueva_union.Columns.Add("tubero" & boton.Tag)
                nueva_union.Columns.Add("fecha_armado")
                nueva_union.Columns.Add("rechazo")
                nueva_union.Columns.Add("e_crear")
                nueva_union.Columns.Add("f_crear")

                ' Every save writes rechazo "0" for the joint along with the fitter.
                nueva_union.Rows.Add(union, id_dato, fecha_montador, "0", _auth_id, Now)

                Dim Resultado As String = funcs.Consulta_string("SELECT id_datos_produccion_union_montador FROM gstpr_wm_datos_produccion_union_2montadores WHERE f_eliminar IS NULL AND id_union = " & union, "id_datos_produccion_union_montador")

                If Resultado.Length <= 0 Then

                    Resultado = funcs.insert_tabla(nueva_union, "gstpr_wm_datos_produccion_union_2montadores")
                Else
                    Resultado = funcs.update_insert_select_tabla(nueva_union, "gstpr_wm_datos_produccion_union_2montadores", "id_datos_produccion_union_montador", Resultado)
                End If


            Next
            MsgBox("Se ha guardado el montador indicado para las uniones seleccionadas")
            actualizar_resumen()
        End If
    End Sub

    ''' <summary>
    ''' Links the selected joints to a manufacturing order with one fitter or welder. The button
    ''' name decides which group box is read and which column is written. For example,
    ''' bt_of_añadir_montador2 with Tag 2 reads gb_montador and writes montador2. After saving, the
    ''' matching display button bt_of_montador2 in the same panel shows the employee text.
    ''' </summary>
    Public Sub guardar_empleados_en_orden_fabricacion(sender As Button, e As MouseEventArgs)
        'Esta función guarda en la orden de fabricación el montador o soldador de las uniones seleccionadas
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim boton As New Button
        boton = sender

        'Creamos la lista de uniones
        Dim ids As New List(Of Hashtable)
        Dim id_empleado As Int32 = -1
        Dim tabla As String = ""
        Dim boton_montador_of As New Button
        Dim datos As New TextBox

        ' A button whose name contains neither word leaves tabla empty and datos as a blank box,
        ' so the id check below cancels the save.
        If boton.Name.Contains("montador") Then
            tabla = "montador" & boton.Tag
            'recuperamos el id y el texto de los datos registrados en la tlp_montador
            For Each ctl As TextBox In funcs.ObtenerControles(Of TextBox)(gb_montador)
                datos = ctl
            Next
        ElseIf boton.Name.Contains("soldador") Then
            tabla = "soldador" & boton.Tag
            'recuperamos el id y el texto de los datos registrados en la tlp_soldador
            For Each ctl As TextBox In funcs.ObtenerControles(Of TextBox)(gb_soldador)
                datos = ctl
            Next
        End If

        Dim datos_of As New TextBox
        For Each ctl As TextBox In funcs.ObtenerControles(Of TextBox)(gb_orden_fabricacion)
            datos_of = ctl
        Next

        'Buscamos el texto para ver si hemos consignado la Orden de Fabricación
        Dim id_datos_of As String = funcs.id_dato(datos_of.Text)
        ' The order id must be numeric because it is later passed through CInt.
        If Not (IsNumeric(id_datos_of)) Then
            MsgBox("Introduczca una orden de fabricación valida.Proceso cancelado")
            Exit Sub
        End If

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        ' A non-empty id goes to Int32.Parse, which throws FormatException if it is not a whole
        ' number.
        If id_dato = "" Then
            MsgBox("No ha seleccionado ningun empleado. Proceso cancelado")
            Exit Sub
        Else
            'recuperamos el id del empleado
            id_empleado = Int32.Parse(id_dato)
        End If

        'Obtenemos la lista de todas las uniones seleccionadas
        ids = funcs.uniones_fabricar()

        If ids.Count > 0 Then

            'recorremos el array con las uniones donde vamos a registrar los datos
            Dim i As Int32
            Dim union As Int32
            For i = 0 To ids.Count - 1

                Dim ids_uniones As New Hashtable
                For Each item As DictionaryEntry In ids(i)
                    If item.Key = "union" Then union = item.Value

                Next

                Dim nueva_union As New DataTable
                nueva_union.Columns.Add("id_union")
                nueva_union.Columns.Add("id_orden_fabricacion")
                nueva_union.Columns.Add(tabla)
                nueva_union.Columns.Add("e_crear")
                nueva_union.Columns.Add("f_crear")

                ' id_empleado goes into the column named by tabla, for example soldador1.
                nueva_union.Rows.Add(union, id_datos_of, id_empleado, _auth_id, Now)

                Dim Resultado As String = funcs.Consulta_string("SELECT id_datos_prefabricacion_union FROM gstpr_wm_datos_prefabricacion_union WHERE f_eliminar IS NULL AND id_union = " & union, "id_datos_prefabricacion_union")

                If Resultado.Length <= 0 Then

                    Resultado = funcs.insert_tabla(nueva_union, "gstpr_wm_datos_prefabricacion_union")
                Else
                    Resultado = funcs.update_insert_select_tabla(nueva_union, "gstpr_wm_datos_prefabricacion_union", "id_datos_prefabricacion_union", Resultado)
                End If


            Next
            MsgBox("Se ha guardado el montador/soldador indicado para la prefabricacion de las uniones seleccionadas")
            actualizar_resumen()
            'añadimos el nombre del trabajador en el boton vinculado
            For Each ctl As Button In funcs.ObtenerControles(Of Button)(boton.Parent)
                boton_montador_of = CType(ctl, Button)
                ' "bt_of_" & tabla gives bt_of_montador1, bt_of_montador2, bt_of_soldador1 or
                ' bt_of_soldador2, the names given in crear_tlp_of_montador and
                ' crear_tlp_of_soldador.
                If boton_montador_of.Name = "bt_of_" & tabla Then
                    boton_montador_of.Text = datos.Text
                End If
            Next

            ' CInt is reached only after the IsNumeric check above.
            funcs.datos_orden_fabricacion(CInt(id_datos_of))

        End If
    End Sub

    ''' <summary>
    ''' Builds the welder panel with the same layout as the fitter panel; its two save buttons call
    ''' guardar_soldador_en_union.
    ''' </summary>
    Public Function crear_tlp_soldador() As TableLayoutPanel
        'Esta función crea la tlp para seleccionar y asignar soldadores a las uniones
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_soldador"
        tablero.ColumnCount = 6
        tablero.RowCount = 5
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Cramos los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            If row = 0 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, (tablero.Width / tablero.ColumnCount) - 1))
            ElseIf row = tablero.RowCount - 1 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            Else
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            End If

        Next

        tablero.Dock = DockStyle.Fill

        'Creamos los elementos de la primera fila
        Dim toolTip1 As New ToolTip()
        Dim bt_añadir_uniones1 As New Button
        bt_añadir_uniones1 = funcs.crear_cuadro_herramienta(5, "bt_añadir_soldador1", "1", "1", 1)
        bt_añadir_uniones1.Dock = DockStyle.Fill
        bt_añadir_uniones1.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        Dim text_resource = "checkverde"
        bt_añadir_uniones1.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_uniones1.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_uniones1.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_uniones1.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_añadir_uniones1.Click, AddressOf guardar_soldador_en_union
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_añadir_uniones1, "Guarda el montador1 de las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_uniones1, 4, 0)

        Dim bt_añadir_uniones2 As New Button
        bt_añadir_uniones2 = funcs.crear_cuadro_herramienta(5, "bt_añadir_soldador2", "2", "2", 1)
        bt_añadir_uniones2.Dock = DockStyle.Fill
        bt_añadir_uniones2.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_añadir_uniones2.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_uniones2.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_uniones2.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_uniones2.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_añadir_uniones2.Click, AddressOf guardar_soldador_en_union
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_añadir_uniones2, "Guarda el soldador2 de las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_uniones2, 5, 0)

        'Cramos los elementos de la seguna fila

        Dim lb_fecha As New Label
        lb_fecha = funcs.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tablero.Controls.Add(lb_fecha, 4, 1)

        Dim dtp_remesa As New DateTimePicker
        dtp_remesa = funcs.crear_cuadro_herramienta(3, "dtp_remesa", "", 1, 1)
        tablero.Controls.Add(dtp_remesa, 4, 2)
        tablero.SetColumnSpan(dtp_remesa, 2)

        Dim id_remesa As New TextBox
        id_remesa = funcs.crear_cuadro_herramienta(2, "id_soldador", "", 0, 1)
        tablero.Controls.Add(id_remesa, 0, 0)
        tablero.SetColumnSpan(id_remesa, 4)

        Dim lbx_remesa As New ListBox
        lbx_remesa.Name = "lbx_soldador"
        lbx_remesa.Dock = DockStyle.Fill
        lbx_remesa.Visible = False
        tablero.Controls.Add(lbx_remesa, 0, 1)
        tablero.SetRowSpan(lbx_remesa, 3)
        tablero.SetColumnSpan(lbx_remesa, 4)

        'creamos el autocomplete de elementos
        Dim autocomp_empleados As New Empleado(id_asunto_, todos_datos, Now)
        todosEmpleados = autocomp_empleados.getEmpleados()
        AddHandler id_remesa.TextChanged, AddressOf autocomp_empleados.tb_TextChanged
        AddHandler id_remesa.Click, AddressOf autocomp_empleados.input_Click
        AddHandler lbx_remesa.KeyUp, AddressOf autocomp_empleados.lista_autocomplete_KeyUp

        Return tablero

    End Function

    ''' <summary>
    ''' Saves welder 1 or 2, the weld date and rechazo "0" for each selected joint. It updates the
    ''' live row in the welders table or inserts one.
    ''' </summary>
    Public Sub guardar_soldador_en_union(sender As Button, e As MouseEventArgs)
        'Esta función guarda para las uniones seleccionadas los datos registrados en la tlp de soldador
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim boton As New Button
        boton = sender

        'recuperamos el id y el texto de los datos registrados en la tlp de soldador
        Dim datos As New TextBox

        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(gb_soldador)
            datos = ctl
        Next

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        If id_dato = "" Then
            MsgBox("No ha seleccionado ningun soldador. Proceso cancelado")
            Exit Sub
        End If

        Dim fecha_soldador As String = ""
        'recuperamos la fecha
        For Each ctl As DateTimePicker In funcs.ObtenerControles(Of DateTimePicker)(gb_soldador)

            Dim fecha As New DateTimePicker
            fecha = CType(ctl, DateTimePicker)

            fecha_soldador = fecha.Value.ToString("yyyy-MM-dd")
        Next

        'recuperamos el id de las uniones que van a registrarse esos datos
        Dim ids As New List(Of Hashtable)
        ids = funcs.uniones_fabricar()
        If ids.Count > 0 Then

            'recorremos el array con las uniones donde vamos a registrar los datos
            Dim i As Int32
            Dim union As Int32
            For i = 0 To ids.Count - 1

                Dim ids_uniones As New Hashtable
                For Each item As DictionaryEntry In ids(i)
                    If item.Key = "union" Then union = item.Value

                Next

                Dim nueva_union As New DataTable
                nueva_union.Columns.Add("id_union")
                ' Tag 1 or 2 gives soldador1 or soldador2.
                nueva_union.Columns.Add("soldador" & boton.Tag)
                nueva_union.Columns.Add("fecha_soldado")
                nueva_union.Columns.Add("rechazo")
                nueva_union.Columns.Add("e_crear")
                nueva_union.Columns.Add("f_crear")

                nueva_union.Rows.Add(union, id_dato, fecha_soldador, "0", _auth_id, Now)

                Dim Resultado As String = funcs.Consulta_string("SELECT id_datos_produccion_union_soldador FROM gstpr_wm_datos_produccion_union_1soldadores WHERE f_eliminar IS NULL AND id_union = " & union, "id_datos_produccion_union_soldador")

                If Resultado.Length <= 0 Then

                    Resultado = funcs.insert_tabla(nueva_union, "gstpr_wm_datos_produccion_union_1soldadores")
                Else
                    Resultado = funcs.update_insert_select_tabla(nueva_union, "gstpr_wm_datos_produccion_union_1soldadores", "id_datos_produccion_union_soldador", Resultado)
                End If


            Next
            MsgBox("Se ha guardado el soldador indicado para las uniones seleccionadas")
            actualizar_resumen()
        End If
    End Sub

    ''' <summary>
    ''' Builds the heat number panel: a text box, a hidden list, create and refresh icons, and two
    ''' save buttons stacked in column 5 at rows 0 and 1. Only cargar_coladas wires the
    ''' autocomplete.
    ''' </summary>
    Public Function crear_tlp_coladas() As TableLayoutPanel
        'Esta función crea la tlp para seleccionar y asignar coladas a las uniones
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_coladas"
        tablero.ColumnCount = 6
        tablero.RowCount = 5
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Cramos los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            If row = 0 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, (tablero.Width / tablero.ColumnCount) - 1))
            ElseIf row = tablero.RowCount - 1 Then
                tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            Else
                tablero.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            End If

        Next

        tablero.Dock = DockStyle.Fill

        'Creamos los elementos de la primera fila

        Dim bt_procedimiento As New Button
        bt_procedimiento = funcs.crear_cuadro_herramienta(5, "bt_colada", "", 0, 1)
        bt_procedimiento.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        Dim text_resource As String = "mas1"
        bt_procedimiento.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_procedimiento.BackgroundImageLayout = ImageLayout.Zoom
        bt_procedimiento.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_procedimiento.Click, AddressOf listar_coladas
        Dim ToolTip1 As New ToolTip()
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_procedimiento, "Crear Colada de Material o de marterial de aporte")
        tablero.Controls.Add(bt_procedimiento, 3, 0)

        Dim bt_actualizar_remesa As New Button
        bt_actualizar_remesa = funcs.crear_cuadro_herramienta(5, "bt_actualizar_colada", "", 0, 1)
        bt_actualizar_remesa.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "actualizar1"
        bt_actualizar_remesa.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_actualizar_remesa.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_remesa.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_actualizar_remesa.Click, AddressOf cargar_coladas
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_actualizar_remesa, "refresca el listado de coladas")
        tablero.Controls.Add(bt_actualizar_remesa, 4, 0)


        Dim bt_añadir_colada1 As New Button
        bt_añadir_colada1 = funcs.crear_cuadro_herramienta(5, "bt_añadir_colada1", "1", "1", 1)
        bt_añadir_colada1.Dock = DockStyle.Fill
        bt_añadir_colada1.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_añadir_colada1.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_colada1.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_colada1.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_colada1.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_añadir_colada1.Click, AddressOf guardar_coladas_en_union
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_añadir_colada1, "Guarda la colada1 de los materiales que forman las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_colada1, 5, 0)

        Dim bt_añadir_colada2 As New Button
        bt_añadir_colada2 = funcs.crear_cuadro_herramienta(5, "bt_añadir_colada2", "2", "2", 1)
        bt_añadir_colada2.Dock = DockStyle.Fill
        bt_añadir_colada2.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_añadir_colada2.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_colada2.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_colada2.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_colada2.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_añadir_colada2.Click, AddressOf guardar_coladas_en_union
        'añadimos el texto al tooltip
        ToolTip1.SetToolTip(bt_añadir_colada2, "Guarda la colada2 de los materiales que forman las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_colada2, 5, 1)

        Dim id_colada As New TextBox
        id_colada = funcs.crear_cuadro_herramienta(2, "id_colada", "", 0, 1)
        tablero.Controls.Add(id_colada, 0, 0)
        tablero.SetColumnSpan(id_colada, 3)

        Dim lbx_colada As New ListBox
        lbx_colada.Name = "lbx_colada"
        lbx_colada.Dock = DockStyle.Fill
        lbx_colada.Visible = False
        tablero.Controls.Add(lbx_colada, 0, 1)
        tablero.SetRowSpan(lbx_colada, 3)
        tablero.SetColumnSpan(lbx_colada, 3)

        Return tablero

    End Function

    ''' <summary>
    ''' Exit For stops at the first panel named "tlp_coladas", in the order ObtenerControles returns
    ''' them. The text box and list box of that panel are replaced and the autocomplete is wired to
    ''' the new pair.
    ''' </summary>
    Public Sub cargar_coladas()

        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tlp_coladas As New TableLayoutPanel
        For Each ctl As Control In funcs.ObtenerControles(Of TableLayoutPanel)(Me)
            If ctl.Name = "tlp_coladas" Then
                tlp_coladas = CType(ctl, TableLayoutPanel)
                Exit For
            End If
        Next
        Dim id_colada As New TextBox
        Dim lbx_colada As New ListBox
        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(tlp_coladas)
            If ctl.Name = "id_colada" Then
                id_colada = CType(ctl, TextBox)
            End If
        Next
        For Each ctl As Control In funcs.ObtenerControles(Of ListBox)(tlp_coladas)
            If TypeOf ctl Is ListBox Then
                lbx_colada = CType(ctl, ListBox)
                lbx_colada.Items.Clear()
            End If
        Next
        tlp_coladas.Controls.Remove(id_colada)
        tlp_coladas.Controls.Remove(lbx_colada)
        Dim nuevo_id_colada As New TextBox
        nuevo_id_colada = funcs.crear_cuadro_herramienta(2, "id_colada", "", 0, 1)
        tlp_coladas.Controls.Add(nuevo_id_colada, 0, 0)
        tlp_coladas.SetColumnSpan(nuevo_id_colada, 3)

        Dim lbx_nueva_colada As New ListBox
        lbx_nueva_colada.Name = "lbx_colada"
        lbx_nueva_colada.Dock = DockStyle.Fill
        lbx_nueva_colada.Visible = False
        tlp_coladas.Controls.Add(lbx_nueva_colada, 0, 1)
        tlp_coladas.SetRowSpan(lbx_nueva_colada, 3)
        tlp_coladas.SetColumnSpan(lbx_nueva_colada, 3)

        'Creamos los datos en la lista
        Dim consultas = "SELECT id_colada as id, cod_colada as cod FROM gstpr_wm_coladas WHERE f_eliminar IS NULL;"
        todos_datos = funcs.consulta_lista_string(consultas)

        'creamos el autocmplete de elementos
        Dim autocomp_coladas As New Empleado(id_asunto_, todos_datos, Now)
        AddHandler nuevo_id_colada.TextChanged, AddressOf autocomp_coladas.tb_TextChanged
        AddHandler nuevo_id_colada.Click, AddressOf autocomp_coladas.input_Click
        AddHandler lbx_nueva_colada.KeyUp, AddressOf autocomp_coladas.lista_autocomplete_KeyUp

    End Sub

    ''' <summary>
    ''' Writes the selected heat to each selected joint with the same update-or-insert pattern, in
    ''' gstpr_wm_datos_produccion_union_6coladas.
    ''' </summary>
    Public Sub guardar_coladas_en_union(sender As Button, e As MouseEventArgs)
        'Esta función guarda para las uniones seleccionadas la colada registrada en la tlp de coladas
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        'recuperamos el id y el texto de los datos registrados en la tlp de coladas
        Dim datos As New TextBox

        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(gb_coladas)
            datos = ctl
        Next

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        If id_dato = "" Then
            MsgBox("No ha seleccionado ninguna colada. Proceso cancelado")
            Exit Sub
        End If

        'recuperamos el id de las uniones que van a registrarse esos datos
        Dim ids As New List(Of Hashtable)
        ids = funcs.uniones_fabricar()
        If ids.Count > 0 Then

            'recorremos el array con las uniones donde vamos a registrar los datos
            Dim i As Int32
            Dim union As Int32
            For i = 0 To ids.Count - 1

                Dim ids_uniones As New Hashtable
                For Each item As DictionaryEntry In ids(i)
                    If item.Key = "union" Then union = item.Value

                Next

                Dim nueva_union As New DataTable
                nueva_union.Columns.Add("id_union")
                nueva_union.Columns.Add("wps")
                nueva_union.Columns.Add("e_crear")
                nueva_union.Columns.Add("f_crear")

                nueva_union.Rows.Add(union, id_dato, _auth_id, Now)

                Dim Resultado As String = funcs.Consulta_string("SELECT id_datos_produccion_union_coladas FROM gstpr_wm_datos_produccion_union_6coladas WHERE f_eliminar IS NULL AND id_union = " & union, "id_datos_produccion_union_coladas")

                If Resultado.Length <= 0 Then

                    Resultado = funcs.insert_tabla(nueva_union, "gstpr_wm_datos_produccion_union_6coladas")
                Else
                    Resultado = funcs.update_insert_select_tabla(nueva_union, "gstpr_wm_datos_produccion_union_6coladas", "id_datos_produccion_union_coladas", Resultado)
                End If


            Next
            MsgBox("Se ha guardado el procedimiento indicado para las uniones seleccionadas")
            actualizar_resumen()
        End If
    End Sub

    Public Sub listar_coladas(sender As Button, e As MouseEventArgs)
        'Creamos un cpontrol para recoger los elementos que tengamos con la funciones
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        'recuperamos el id y el texto de los datos registrados en la tlp de coladas
        Dim datos As New TextBox

        For Each ctl As Control In funcs.ObtenerControles(Of TextBox)(gb_coladas)
            datos = ctl
        Next

        'recuperamos el id y el texto de los datos a registrar en las uniones
        Dim id_dato As String = funcs.id_dato(datos.Text)

        'Creamos un parámetro que define si está abierto el formulario de remesas
        Dim abierta As Boolean = False

        'creamos un control para recuperarlo de la lista si existe
        Dim form_end_remesas As New End_Remesa

        'definimos un identificador para saber si esta abierto el formulario
        For Each formulario As System.Windows.Forms.Form In Application.OpenForms
            If formulario.Name = "End_Remesa" Then
                'ya está abierto, cambiamos el valor del parámetro y recuperamos el formulario
                abierta = True
                form_end_remesas = formulario
            End If
        Next

        If abierta = True Then
            form_end_remesas.texto_remesa = datos.Text
            form_end_remesas.formllamador = Me
            form_end_remesas.Focus()
        Else
            'pasamos a calos los datos de este formulario al otro y se lo mostramos
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_end_remesa", Me) Then
                form_end_remesas = New End_Remesa
                form_end_remesas._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(form_end_remesas, _permisos, _permisos_cptcn)
                form_end_remesas._asunto = id_asunto_
                form_end_remesas._id_cliente = id_cliente_
                form_end_remesas.texto_remesa = datos.Text
                form_end_remesas.formllamador = Me
                form_end_remesas.Show()
                form_end_remesas.Focus()
            End If

        End If

    End Sub

    ''' <summary>
    ''' Builds the manufacturing order panel: an order text box with a hidden list, icon buttons,
    ''' and buttons for type, date and responsible person. The autocomplete offers only orders of
    ''' this matter.
    ''' </summary>
    Public Function crear_tlp_o_fabricacion() As TableLayoutPanel
        'Esta función crea la tlp para seleccionar la orden de fabricación
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_o_fabricacion"
        tablero.ColumnCount = 6
        tablero.RowCount = 5
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Crear los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            ' Five equal percent rows, 1/5 each.
            tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tablero.RowCount))
        Next

        tablero.Dock = DockStyle.Fill

        'crear los elementos de la primera fila
        Dim toolTip1 As New ToolTip()
        Dim bt_ofabricacion As New Button
        bt_ofabricacion = funcs.crear_cuadro_herramienta(5, "bt_ofabricacion", "", 0, 1)
        bt_ofabricacion.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        Dim text_resource As String = "mas1"
        bt_ofabricacion.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_ofabricacion.BackgroundImageLayout = ImageLayout.Zoom
        bt_ofabricacion.TextImageRelation = TextImageRelation.ImageAboveText
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_ofabricacion, "crear una remesa")
        tablero.Controls.Add(bt_ofabricacion, 3, 0)

        Dim bt_actualizar_ofabricacion As New Button
        bt_actualizar_ofabricacion = funcs.crear_cuadro_herramienta(5, "bt_actualizar_o_fabricacion", "", 0, 1)
        bt_actualizar_ofabricacion.Dock = DockStyle.Fill
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "actualizar1"
        bt_actualizar_ofabricacion.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_actualizar_ofabricacion.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_ofabricacion.TextImageRelation = TextImageRelation.ImageAboveText
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_actualizar_ofabricacion, "refresca el listado de remesas")
        tablero.Controls.Add(bt_actualizar_ofabricacion, 4, 0)

        Dim bt_fabricar As New Button
        bt_fabricar = funcs.crear_cuadro_herramienta(5, "bt_fabricar", "", 0, 1)
        bt_fabricar.Dock = DockStyle.Fill
        bt_fabricar.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_fabricar.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_fabricar.BackgroundImageLayout = ImageLayout.Zoom
        bt_fabricar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_fabricar.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_fabricar.Click, AddressOf bt_fabricar_Click
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_fabricar, "Genera la fabricación completa de la orden de fabricación seleccionada")
        tablero.Controls.Add(bt_fabricar, 5, 0)

        'creamos lo elementos de la segunda fila
        Dim lb_tipo_of As New Label
        lb_tipo_of = funcs.crear_cuadro_herramienta(4, "lb_tipo_of", "Tipo O.F.", 0, 1)
        tablero.Controls.Add(lb_tipo_of, 3, 2)

        Dim bt_tipo_of As New Button
        bt_tipo_of = funcs.crear_cuadro_herramienta(5, "bt_tipo_of", "", 0, 1)
        tablero.Controls.Add(bt_tipo_of, 4, 2)
        tablero.SetColumnSpan(bt_tipo_of, 2)

        'creamos los elementos de la tercera fila
        Dim lb_responsable As New Label
        lb_responsable = funcs.crear_cuadro_herramienta(4, "lb_responsable", "Responsable", 0, 1)
        tablero.Controls.Add(lb_responsable, 0, 4)
        tablero.SetColumnSpan(lb_responsable, 2)

        Dim bt_responsable As New Button
        bt_responsable = funcs.crear_cuadro_herramienta(5, "bt_responsable", "", 0, 1)
        tablero.Controls.Add(bt_responsable, 2, 4)
        tablero.SetColumnSpan(bt_responsable, 4)

        'creamos los elementos de la cuarta fila
        Dim lb_fecha As New Label
        lb_fecha = funcs.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tablero.Controls.Add(lb_fecha, 3, 1)

        Dim bt_fecha As New Button
        bt_fecha = funcs.crear_cuadro_herramienta(5, "bt_fecha_o_fabricacion", "", 0, 1)
        tablero.Controls.Add(bt_fecha, 4, 1)
        tablero.SetColumnSpan(bt_fecha, 2)

        Dim id_ofabricacion As New TextBox
        id_ofabricacion = funcs.crear_cuadro_herramienta(2, "id_orden_fabricacion", "", 0, 1)
        tablero.Controls.Add(id_ofabricacion, 0, 0)
        tablero.SetColumnSpan(id_ofabricacion, 3)

        Dim lbx_ofabricacion As New ListBox
        lbx_ofabricacion.Name = "lbx_o_fabricacion"
        lbx_ofabricacion.Dock = DockStyle.Fill
        lbx_ofabricacion.Visible = False
        tablero.Controls.Add(lbx_ofabricacion, 0, 1)
        tablero.SetRowSpan(lbx_ofabricacion, 3)
        tablero.SetColumnSpan(lbx_ofabricacion, 3)

        'creamos el autocomplete de elementos
        Dim consultas = "SELECT id_orden_fabricacion as id, cod_orden_fabricacion as cod FROM gstpr_wm_ordenes_fabricacion WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto_
        todos_datos = funcs.consulta_lista_string(consultas)
        Dim autocomp_empleados As New Empleado(id_asunto_, todos_datos, Now)
        AddHandler id_ofabricacion.TextChanged, AddressOf autocomp_empleados.tb_TextChanged
        AddHandler id_ofabricacion.Click, AddressOf autocomp_empleados.input_Click
        AddHandler lbx_ofabricacion.KeyUp, AddressOf autocomp_empleados.lista_autocomplete_KeyUp

        'filtrar los datos solo con las Orden de Fabricación que existen
        AddHandler id_ofabricacion.TextChanged, AddressOf datos_orden_fabricacion

        Return tablero

    End Function

    ''' <summary>
    ''' Two save buttons in column 0, each with a display button beside it spanning columns 1–5,
    ''' named bt_of_montador1 and bt_of_montador2. guardar_empleados_en_orden_fabricacion finds the
    ''' display button by that name and writes the employee text on it.
    ''' </summary>
    Public Function crear_tlp_of_montador() As TableLayoutPanel
        'Esta función crea la tlp para asignar los montadores a la orden de fabricación
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_of_montador"
        tablero.ColumnCount = 6
        tablero.RowCount = 2
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Cramos los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tablero.RowCount))
        Next

        tablero.Dock = DockStyle.Fill

        'Creamos los elementos de la primera fila
        Dim toolTip1 As New ToolTip()
        Dim bt_añadir_uniones1 As New Button
        bt_añadir_uniones1 = funcs.crear_cuadro_herramienta(5, "bt_of_añadir_montador1", "1", "1", 1)
        bt_añadir_uniones1.Dock = DockStyle.Fill
        bt_añadir_uniones1.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        Dim text_resource = "checkverde"
        bt_añadir_uniones1.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_uniones1.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_uniones1.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_uniones1.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_añadir_uniones1.Click, AddressOf guardar_empleados_en_orden_fabricacion
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_añadir_uniones1, "Guarda en la orden de fabricación el montador1 de las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_uniones1, 0, 0)

        Dim bt_añadir_uniones2 As New Button
        bt_añadir_uniones2 = funcs.crear_cuadro_herramienta(5, "bt_of_añadir_montador2", "2", "2", 1)
        bt_añadir_uniones2.Dock = DockStyle.Fill
        bt_añadir_uniones2.TextAlign = ContentAlignment.MiddleRight
        bt_añadir_uniones2.Font = New Font("Tahoma", 12, FontStyle.Bold)
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_añadir_uniones2.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_uniones2.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_uniones2.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_añadir_uniones2.Click, AddressOf guardar_empleados_en_orden_fabricacion
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_añadir_uniones2, "Guarda en la orden de fabricación el montador2 de las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_uniones2, 0, 1)

        'creamos los botones de uniones
        Dim bt_of_montador As New Button
        bt_of_montador = funcs.crear_cuadro_herramienta(5, "bt_of_montador1", "", 0, 1)
        tablero.Controls.Add(bt_of_montador, 1, 0)
        tablero.SetColumnSpan(bt_of_montador, 5)

        Dim bt_of_montador2 As New Button
        bt_of_montador2 = funcs.crear_cuadro_herramienta(5, "bt_of_montador2", "", 0, 1)
        tablero.Controls.Add(bt_of_montador2, 1, 1)
        tablero.SetColumnSpan(bt_of_montador2, 5)

        Return tablero

    End Function

    ''' <summary>
    ''' Same layout as crear_tlp_of_montador, with display buttons named bt_of_soldador1 and
    ''' bt_of_soldador2.
    ''' </summary>
    Public Function crear_tlp_of_soldador() As TableLayoutPanel
        'Esta función crea la tlp para asignar los soldadores a la orden de fabricación
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        tablero.Location = New Point(1, 1)
        tablero.Name = "tlp_of_soldador"
        tablero.ColumnCount = 6
        tablero.RowCount = 2
        tablero.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tablero.AutoSize = True
        tablero.Tag = 0
        'Crear los elementos con sus columnas
        For col As Integer = 0 To tablero.ColumnCount
            tablero.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tablero.ColumnCount))
        Next

        'y las filas
        For row As Integer = 0 To tablero.RowCount - 1
            tablero.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tablero.RowCount))
        Next

        tablero.Dock = DockStyle.Fill

        'Creamos los elementos de la primera fila
        Dim toolTip1 As New ToolTip()
        Dim bt_añadir_uniones1 As New Button
        bt_añadir_uniones1 = funcs.crear_cuadro_herramienta(5, "bt_of_añadir_soldador1", "1", "1", 1)
        bt_añadir_uniones1.Dock = DockStyle.Fill
        bt_añadir_uniones1.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        Dim text_resource = "checkverde"
        bt_añadir_uniones1.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_uniones1.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_uniones1.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_uniones1.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_añadir_uniones1.Click, AddressOf guardar_empleados_en_orden_fabricacion
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_añadir_uniones1, "Guarda en la orden de fabricación el soldador1 de las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_uniones1, 0, 0)

        Dim bt_añadir_uniones2 As New Button
        bt_añadir_uniones2 = funcs.crear_cuadro_herramienta(5, "bt_of_añadir_soldador2", "2", "2", 1)
        bt_añadir_uniones2.Dock = DockStyle.Fill
        bt_añadir_uniones2.TextAlign = ContentAlignment.MiddleRight
        'Por el momento consultamos resources para ver que imagen contiene y utilizarla en el cuadro
        text_resource = "checkverde"
        bt_añadir_uniones2.BackgroundImage = My.Resources.ResourceManager.GetObject(text_resource)
        bt_añadir_uniones2.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_uniones2.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_uniones2.Font = New Font("Tahoma", 12, FontStyle.Bold)
        AddHandler bt_añadir_uniones2.Click, AddressOf guardar_empleados_en_orden_fabricacion
        'añadimos el texto al tooltip
        toolTip1.SetToolTip(bt_añadir_uniones2, "Guarda en la orden de fabricación el soldador2 de las uniones seleccionadas")
        tablero.Controls.Add(bt_añadir_uniones2, 0, 1)

        'creamos los botones de uniones
        Dim bt_of_soldador As New Button
        bt_of_soldador = funcs.crear_cuadro_herramienta(5, "bt_of_soldador1", "", 0, 1)
        tablero.Controls.Add(bt_of_soldador, 1, 0)
        tablero.SetColumnSpan(bt_of_soldador, 5)

        Dim bt_of_soldador2 As New Button
        bt_of_soldador2 = funcs.crear_cuadro_herramienta(5, "bt_of_soldador2", "", 0, 1)
        tablero.Controls.Add(bt_of_soldador2, 1, 1)
        tablero.SetColumnSpan(bt_of_soldador2, 5)

        Return tablero

    End Function

    ''' <summary>
    ''' Builds the summary grid: one row per joint type and one column per end type, plus a header
    ''' row and header column and a TOTAL row and column.
    ''' </summary>
    Public Function crear_tlp_resumen() As TableLayoutPanel
        'Esta función crea una tlp que vamos a utilizar para ver las uniones que tenemos activas para cada tubo
        'Utilizaremos colores que nos permitan saber si están todas las uniones en el panel visibles o no
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)

        'obtenemos una lista con los tipos de uniones existentes que son pintadas en la tlp
        Dim uniones_yx As List(Of String) = funcs.consulta_lista_string(funcs.consulta_tipos_union(0))

        'obtenemos una lista con los tipos de end que son pintados en las columnas correspondientes
        Dim end_x As List(Of String) = funcs.consulta_lista_string(funcs.consulta_tipos_end(0))

        Dim tlp_resumen As New TableLayoutPanel

        'montamos una tlp a la que le vamos a meter la leyenda
        tlp_resumen.Location = New Point(1, 1)
        tlp_resumen.Name = "tlp_resumen"
        ' For example, 5 end types and 3 joint types give 7 columns and 5 rows of 80-pixel cells,
        ' 560 by 400 pixels. The grid scrolls when the space is smaller than that.
        tlp_resumen.ColumnCount = end_x.Count + 2
        tlp_resumen.RowCount = uniones_yx.Count + 2
        tlp_resumen.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tlp_resumen.BackColor = SystemColors.Window
        tlp_resumen.AutoSize = True
        tlp_resumen.Tag = 0

        'Cramos los elementos con sus columnas
        For col As Integer = 0 To tlp_resumen.ColumnCount - 1
            tlp_resumen.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 80))
        Next

        'y las filas
        For row As Integer = 0 To tlp_resumen.RowCount - 1
            tlp_resumen.RowStyles.Add(New RowStyle(SizeType.Absolute, 80))
        Next

        tlp_resumen.AutoScroll = True
        tlp_resumen.Dock = DockStyle.Fill

        'añadimos la primera columna

        'creamos un cuadro
        Dim columna As Integer = 2
        Dim bt_total_x As New Button
        bt_total_x = funcs.crear_cuadro_herramienta(5, "bt_total_x", "TOTAL", 0, 1)
        ' TOTAL sits at column 0, row 1; joint types go down column 0 starting at row 2.
        tlp_resumen.Controls.Add(bt_total_x, 0, 1)

        For Each elemento As String In uniones_yx
            Dim bt_x As New Button
            bt_x = funcs.crear_cuadro_herramienta(5, elemento, elemento, 0, 1)
            ' columna is the row index here, because Controls.Add takes the column first and the
            ' row second.
            tlp_resumen.Controls.Add(bt_x, 0, columna)
            columna = columna + 1
        Next


        'añadimos la primera fila recorriendo end_x y añadiendo elementos
        Dim i As Integer = 2
        Dim bt_total_y As New Button
        bt_total_y = funcs.crear_cuadro_herramienta(5, "bt_total_y", "TOTAL", 0, 1)
        ' TOTAL sits at column 1, row 0; end types go along row 0 starting at column 2.
        tlp_resumen.Controls.Add(bt_total_y, 1, 0)
        For Each elemento As String In end_x
            Dim bt As New Button
            bt = funcs.crear_cuadro_herramienta(5, elemento, elemento, 0, 1)
            tlp_resumen.Controls.Add(bt, i, 0)
            i = i + 1
        Next

        'devolvemos la tabla del resumen con las uniones
        Return tlp_resumen

    End Function

    ''' <summary>
    ''' Starts the colour worker with the value 3. It has no parameters, so it can be called
    ''' directly and also wired to Click through Visual Basic's relaxed delegate conversion.
    ''' RunWorkerAsync raises InvalidOperationException if the worker is still busy with an earlier
    ''' run, so a call made while it is busy starts one more run when that run completes.
    ''' </summary>
    Public Sub actualizar_resumen()
        'Esta función lo que hace es recuperar todos los botones de color
        'creamos un tableLayoutPanel para recibir el control
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim tablero As New TableLayoutPanel

        ' Finds the summary grid by its name, so it only works once crear_tlp_resumen's panel has
        ' been added to tlp_produccion.
        For Each ctl As Control In funcs.ObtenerControles(Of TableLayoutPanel)(tlp_produccion)
            If ctl.Name = "tlp_resumen" Then
                'definimos la tlp del resumen
                tablero = CType(ctl, TableLayoutPanel)
                Exit For
            End If
        Next
        tablero.SuspendLayout()
        Dim v_buscado As Int32 = 3
        If BackgroundWorker_uniones.IsBusy Then
            resumen_pendiente = True
        Else
            BackgroundWorker_uniones.RunWorkerAsync(v_buscado)
        End If
        tablero.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It finds the joint grid, reads a colour code for each joint
    ''' from the database and redraws every matching joint button with that colour. The argument is
    ''' the searched value passed on to the query.
    ''' </summary>
    Private Sub BackgroundWorker_uniones_dowork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker_uniones.DoWork


        ' A non-numeric argument falls back to 3. An empty string, which
        ' pintar_color_botones_uniones_desde_tipos_union passes when no button is selected, gives
        ' 3; a numeric string such as "5" gives 5.
        Dim int_valor_buscado As Int32 = IIf(Not (IsNumeric(e.Argument)), 3, e.Argument)


        'buscamos la tlp de las uniones
        Dim tlp_uniones As New TableLayoutPanel
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim id_isometrico_sel As Int32 = id_isometrico
        Me.Invoke(New MethodInvoker(Sub()
        For Each ctl As Control In funcs.ObtenerControles(Of TableLayoutPanel)(gb_uniones)
            'definimos la tlp de las uniones
            If ctl.Name = "tlp_uniones" Then
                tlp_uniones = CType(ctl, TableLayoutPanel)
            End If

        Next

        For Each ctl As Control In funcs.ObtenerControles(Of TableLayoutPanel)(gb_isometrico)
            'buscamos el isometrico seleccionado
            Dim tlp_isometrico_botones As New TableLayoutPanel
            If ctl.Name = "tlp_isometrico" Then
                tlp_isometrico_botones = CType(ctl, TableLayoutPanel)
                For Each boton_is As Control In funcs.ObtenerControles(Of Button)(tlp_isometrico_botones)
                    If boton_is.Tag = 1 Then
                        id_isometrico_sel = funcs.id_dato(boton_is.Text)
                        Exit For
                    End If
                Next
            End If

        Next
        End Sub))

        'ahora debemos consultar cual es la tabla restringida para el isometrico seleccionado, estado de soldadura es en datos_prod_union
        'y guardamos los id que encontramos en un listado

        Dim consulta_lista As New List(Of String)
        'Antes consultamos que campos se han modificado para montar la consulta en función a esto
        consulta_lista = funcs.consulta_lista_string(funcs.consulta_color_codigo_union_produccion(id_isometrico_sel, int_valor_buscado))


        'consultamos las uniones a través de la lista recorriendo en cada case los diferentes valores
        Me.Invoke(New MethodInvoker(Sub()
        For Each elemento As String In consulta_lista

            'buscamos el id de la union
            Dim id_union As String = funcs.id_dato(elemento)

            'buscamos las coincidencias del estado de soldadura
            Dim color_union As Int32 = elemento.Split(New Char() {" "c})(1)

            'localizamos el control y modificamos su color
            For Each boton_union As Control In funcs.ObtenerControles(Of Button)(tlp_uniones)
                ' The joint id comes from id_dato and the colour code is the second
                ' space-separated word of the row, converted to Int32. A conversion error here is
                ' passed back to the worker and is captured by the BackgroundWorker.
                Dim bt As New Button
                bt = CType(boton_union, Button)
                'buscamos el id de la union
                Dim id_buscado As String = funcs.id_dato(bt.Name)
                ' The button's Name holds the same entry as its Text, because crear_tlp_botones
                ' passes the entry as both. The second word is therefore the joint code that is
                ' redrawn in the new colour.
                Dim Texto As String = bt.Name.Split(New Char() {" "c})(1)
                'comparamos cada id con los buscados y una vez localizado modificamos el color del boton
                If id_buscado = id_union Then
                    Dim imagen As Bitmap
                    imagen = funcs.convertir_texto_imagen(Texto, color_union, 24)
                    bt.BackgroundImage = imagen
                    bt.BackgroundImageLayout = ImageLayout.Center
                    bt.TextImageRelation = TextImageRelation.ImageAboveText
                    ' Each joint id appears on one button, so the search stops at the first match.
                    Exit For
                End If
            Next
        Next
        End Sub))


    End Sub

    Private Sub BackgroundWorker_uniones_completado(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker_uniones.RunWorkerCompleted
        If resumen_pendiente Then
            resumen_pendiente = False
            actualizar_resumen()
        End If
    End Sub

    ''' <summary>
    ''' Passes the pressed button's id to the worker; an id that is not numeric becomes 3 there.
    ''' </summary>
    Public Sub pintar_color_botones_uniones_desde_tipos_end(sender As Button, e As MouseEventArgs)
        Dim boton As New Button
        boton = sender

        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        'consultamos cual es el codigo del boton que hemos pulsado
        Dim cod_bt As String = funcs.id_dato(boton.Text)

        BackgroundWorker_uniones.RunWorkerAsync(cod_bt)

    End Sub

    ''' <summary>
    ''' Looks for the first selected (Tag 1) button in a panel named "tlp_end" under
    ''' gb_procedimientos. When none is found, cod_button stays "" and the worker falls back to 3.
    ''' </summary>
    Public Sub pintar_color_botones_uniones_desde_tipos_union(sender As Button, e As MouseEventArgs)
        'recorremos todos los botones activos de tipo end y modificamos el color de las uniones filtrando las que tienen ese end
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim cod_button As String = ""
        For Each ctl As Control In funcs.ObtenerControles(Of TableLayoutPanel)(gb_procedimientos)
            Dim tlp_end As New TableLayoutPanel
            If ctl.Name = "tlp_end" Then
                tlp_end = CType(ctl, TableLayoutPanel)
                For Each boton As Control In funcs.ObtenerControles(Of Button)(tlp_end)
                    If boton.Tag = 1 Then
                        cod_button = funcs.id_dato(boton.Text)
                        Exit For
                    End If
                Next
            End If
        Next
        ' The busy-worker rule of actualizar_resumen applies here too. On a joint-type click,
        ' crear_tlp_uniones runs before this handler.
        If BackgroundWorker_uniones.IsBusy Then
            resumen_pendiente = True
        Else
            BackgroundWorker_uniones.RunWorkerAsync(cod_button)
        End If
    End Sub

    '************ Area de funciones de Orden de fabricacion************

    Private Sub tlp_funciones_orden_fabricacion_Paint(sender As Object, e As PaintEventArgs) Handles tlp_funciones_orden_fabricacion.Paint

    End Sub

    ''' <summary>
    ''' Every control on both sides is enabled first and then one side is disabled. The result
    ''' therefore depends only on the current Checked value, not on earlier toggles. When checked,
    ''' the planning side is usable and the fitter and welder buttons and pickers are locked. When
    ''' unchecked, the planning group boxes and buttons are locked. The designer starts the planning
    ''' groups and buttons disabled.
    ''' </summary>
    Private Sub ckb_activar_orden_fabricacion_CheckedChanged(sender As Object, e As EventArgs) Handles ckb_activar_orden_fabricacion.CheckStateChanged
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim ckb As New CheckBox
        ckb = CType(sender, CheckBox)
        For Each ctl As Control In funcs.ObtenerControles(Of Button)(gb_soldador)
            Dim bt As New Button
            bt = CType(ctl, Button)
            bt.Enabled = True
        Next
        For Each ctl As Control In funcs.ObtenerControles(Of Button)(gb_montador)
            Dim bt As New Button
            bt = CType(ctl, Button)
            bt.Enabled = True
        Next
        For Each ctl As Control In funcs.ObtenerControles(Of DateTimePicker)(gb_soldador)
            Dim dt As New DateTimePicker
            dt = CType(ctl, DateTimePicker)
            dt.Enabled = True
        Next
        For Each ctl As Control In funcs.ObtenerControles(Of DateTimePicker)(gb_montador)
            Dim dt As New DateTimePicker
            dt = CType(ctl, DateTimePicker)
            dt.Enabled = True
        Next
        For Each ctl As Control In funcs.ObtenerControles(Of GroupBox)(gb_planing)
            Dim gb As New GroupBox
            gb = CType(ctl, GroupBox)
            gb.Enabled = True
        Next
        For Each ctl As Control In funcs.ObtenerControles(Of Button)(gb_planing)
            Dim bt As New Button
            bt = CType(ctl, Button)
            bt.Enabled = True
        Next

        If ckb.Checked Then
            'bloqueamos todos los elementos de las cajas de gestión
            For Each ctl As Control In funcs.ObtenerControles(Of Button)(gb_soldador)
                Dim bt As New Button
                bt = CType(ctl, Button)
                bt.Enabled = False
            Next
            For Each ctl As Control In funcs.ObtenerControles(Of Button)(gb_montador)
                Dim bt As New Button
                bt = CType(ctl, Button)
                bt.Enabled = False
            Next
            For Each ctl As Control In funcs.ObtenerControles(Of DateTimePicker)(gb_soldador)
                Dim dt As New DateTimePicker
                dt = CType(ctl, DateTimePicker)
                dt.Enabled = False
            Next
            For Each ctl As Control In funcs.ObtenerControles(Of DateTimePicker)(gb_montador)
                Dim dt As New DateTimePicker
                dt = CType(ctl, DateTimePicker)
                dt.Enabled = False
            Next
        Else
            'bloqueamos los elementos de gestion_planing
            For Each ctl As Control In funcs.ObtenerControles(Of GroupBox)(gb_planing)
                Dim gb As New GroupBox
                gb = CType(ctl, GroupBox)
                gb.Enabled = False
            Next
            For Each ctl As Control In funcs.ObtenerControles(Of Button)(gb_planing)
                Dim bt As New Button
                bt = CType(ctl, Button)
                bt.Enabled = False
            Next
        End If

    End Sub

    ''' <summary>
    ''' Loads the order's data only once the text contains both "(" and ")", so partly typed text
    ''' does not reach CInt. An id between them that is not numeric is ignored.
    ''' </summary>
    Private Sub datos_orden_fabricacion(sender As TextBox, e As EventArgs)
        'buscamos la ordn de fabricaciónq ue cumple los datos
        Dim txt As New TextBox
        txt = CType(sender, TextBox)
        Dim funcs As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim ids As New List(Of Hashtable)

        If txt.Text.Contains("(") And txt.Text.Contains(")") Then

            Dim cod_dato As String = funcs.id_dato(txt.Text)
            If IsNumeric(cod_dato) Then funcs.datos_orden_fabricacion(CInt(cod_dato))

        End If

    End Sub

    Private Sub bt_fabricar_Click(sender As Object, e As EventArgs) Handles bt_fabricar.Click

    End Sub

    Private Sub bt_marcar_of_Click(sender As Object, e As EventArgs) Handles bt_marcar_of.Click

    End Sub
End Class
