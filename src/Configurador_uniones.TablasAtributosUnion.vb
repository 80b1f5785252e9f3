' Builds the WinForms panels that fill the group boxes of the union configuration form.
' `crear_tlp_rating`, `crear_tlp_schedule` and `crear_tlp_material` each read one lookup table
' from the database and lay its values out as a three-column grid of buttons; they differ only in
' the table queried, the panel name and the click handler wired. `crear_tlp_coladas` assembles a
' fixed layout of certificate and colada controls around two search panels built elsewhere in the
' class. `llenar_gb_datos_uniones` reads the isometric filter text box, falls back to the form's
' `id_isometrico` field when it is empty, and puts the grid from `crear_tlp_datos_union` into
' `gb_resumen`. Every method builds its helpers from the same `_asunto`, `_auth_id` and
' `_id_cliente` fields, and the grid builders return panels that the caller must add to their
' group box.
Partial Public Class Configurador_uniones
    Inherits System.Windows.Forms.Form

    ''' DESCRIPCION: FUNCION QUE CREA UN TLP PARA LAS UNIONES WELDMAP. CREARA EL TLP CON LAS HERRAMIENTAS NECESARIAS
    Public Function crear_tlp_rating() As TableLayoutPanel

        ' A fresh pair of helpers is created on each call from the shared session fields; nothing
        ' built here is cached between calls.
        Dim fun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fun_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        ' Only the first `TableLayoutPanel` found inside `gb_rating` is removed and disposed,
        ' because of the `Exit For`. Disposing it also disposes its buttons, which in turn
        ' disposes their tooltips through the `Disposed` handler below. The new panel is not added
        ' back here; the caller has to add the returned panel.
        Dim tlp_elementos_propiedades As New TableLayoutPanel
        'QUITAR TLP DE ELEMENTOS SI EXISTE
        For Each tabla As TableLayoutPanel In fun.ObtenerControles(Of TableLayoutPanel)(gb_rating)
            tlp_elementos_propiedades = tabla
            gb_rating.Controls.Remove(tlp_elementos_propiedades)
            tlp_elementos_propiedades.Dispose()
            Exit For
        Next
        Dim lista_elementos As New List(Of String)
        ' The query sorts by the rating text ascending, so buttons are placed in that order.
        lista_elementos = fun.consulta_lista_string("Select id_rating As id, rating As cod FROM gstpr_iso_rating ORDER BY rating ASC;")

        'EN LISTA ELEMENTOS TENDREMOS LOS ELEMENTOS A AÑADIR EN EL TLP DE PROPIEDADES DE ELEMENTO QUE HAY QUE CREAR
        Dim long_lista = lista_elementos.Count   'obtenemos el número de elementos para saber cuantos botones hay que crear y así crear los tlp
        Dim num_col = 3
        ' Row count is the ceiling of items divided by three, plus one extra row. For example, 7
        ' items give 7 Mod 3 = 1, so 7 \ 3 + 1 = 3, and 3 + 1 = 4 rows. Six items give 2 + 1 = 3
        ' rows. An empty list gives 0 + 1 = 1 row with no buttons.
        tlp_elementos_propiedades = fun_tlp.crear_tlp(num_col, IIf(long_lista Mod num_col <> 0, (long_lista \ num_col) + 1, long_lista \ num_col) + 1, "tlp_rating", 1)
        tlp_elementos_propiedades.Tag = "BTT"
        tlp_elementos_propiedades.RowStyles.Clear()
        'AÑADIR ROWS STYLES POR CADA FILA QUE HAYA
        For i = 0 To tlp_elementos_propiedades.RowCount - 1
            ' The panel's current height is split evenly across its rows, and `/` returns a Double
            ' that is rounded when stored in an Integer. For example, a height of 200 with 4 rows
            ' gives 50, while a height of 100 with 4 rows gives 25, which is raised to the 35
            ' minimum so that rows never collapse below 35 pixels.
            Dim alto As Integer = tlp_elementos_propiedades.Height / tlp_elementos_propiedades.RowCount
            If alto < 35 Then
                alto = 35
            End If

            ' The styles are cleared first so that the panel ends up with exactly one absolute
            ' style per row.
            tlp_elementos_propiedades.RowStyles.Add(New RowStyle(SizeType.Absolute, alto))
        Next
        ' `f` and `c` track the next free row and column; cells are filled left to right and then
        ' wrap to the next row.
        Dim f As Integer = 0
        Dim c As Integer = 0
        For Each elemento As String In lista_elementos
            Dim info_herramienta As String = elemento
            Dim bt As New Button
            ' The same string from the query is passed as both of the helper's text arguments, and
            ' again as the tooltip below.
            bt = fun.crear_cuadro_herramienta(5, info_herramienta, info_herramienta, 0, 1)

            bt.Dock = DockStyle.Fill

            ' Every button in the rating grid shares one click handler; the schedule and material
            ' grids wire their own handlers instead.
            AddHandler bt.Click, AddressOf funcion_id_equipo

            Dim tip As New ToolTip
            tip.SetToolTip(bt, elemento)
            ' Tying the tooltip's disposal to the button's means each rebuild of the grid also
            ' releases the tooltips created for the old buttons.
            AddHandler bt.Disposed, AddressOf tip.Dispose

            tlp_elementos_propiedades.Controls.Add(bt, c, f)
            ' With 3 columns, the third item (c = 2) resets `c` to 0 and moves `f` down, so the
            ' fourth item lands at column 0, row 1.
            If c >= tlp_elementos_propiedades.ColumnCount - 1 Then
                c = 0
                f = f + 1
            Else
                c = c + 1
            End If
            Dim nombre_convertido = ""
            ' This drops the first space-separated word of the button text and rebuilds the rest,
            ' each word preceded by a space. For example, "A B C" becomes " B C", and a
            ' single-word text yields an empty string.
            For j = 1 To bt.Text.Split(" ").Count - 1
                nombre_convertido = nombre_convertido + " " + bt.Text.Split(" ")(j)
            Next

            ' The shortened text is drawn as an image and used as the visible label.
            Dim grafico_texto = fun.convertir_texto_imagen(nombre_convertido, 0, 12)
            bt.BackgroundImage = grafico_texto
            bt.BackgroundImageLayout = ImageLayout.Center
            bt.TextImageRelation = TextImageRelation.ImageAboveText
            ' A transparent colour and a 1-point font hide the button's real `Text`, so only the
            ' image shows while `Text` keeps the full value.
            bt.ForeColor = Color.Transparent
            bt.TextAlign = ContentAlignment.BottomRight
            bt.Font = New Font("arial", 1, FontStyle.Regular)

        Next
        Return tlp_elementos_propiedades

    End Function

    ''' DESCRIPCION: FUNCION QUE CREA UN TLP PARA LAS UNIONES WELDMAP. CREARA EL TLP CON LAS HERRAMIENTAS NECESARIAS
    Public Function crear_tlp_schedule() As TableLayoutPanel

        Dim fun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fun_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim tlp_elementos_propiedades As New TableLayoutPanel
        'QUITAR TLP DE ELEMENTOS SI EXISTE
        For Each tabla As TableLayoutPanel In fun.ObtenerControles(Of TableLayoutPanel)(gb_schedule)
            tlp_elementos_propiedades = tabla
            gb_schedule.Controls.Remove(tlp_elementos_propiedades)
            tlp_elementos_propiedades.Dispose()
            Exit For
        Next
        Dim lista_elementos As New List(Of String)
        ' Same construction as the rating grid, but for `gb_schedule` and the schedule table, and
        ' sorted by schedule text.
        lista_elementos = fun.consulta_lista_string("Select id_schedule As id, schedule As cod FROM gstpr_iso_schedule ORDER BY schedule ASC;")

        'EN LISTA ELEMENTOS TENDREMOS LOS ELEMENTOS A AÑADIR EN EL TLP DE PROPIEDADES DE ELEMENTO QUE HAY QUE CREAR
        Dim long_lista = lista_elementos.Count   'obtenemos el número de elementos para saber cuantos botones hay que crear y así crear los tlp
        Dim num_col = 3
        tlp_elementos_propiedades = fun_tlp.crear_tlp(num_col, IIf(long_lista Mod num_col <> 0, (long_lista \ num_col) + 1, long_lista \ num_col) + 1, "tlp_schedule", 1)
        tlp_elementos_propiedades.Tag = "BTT"
        tlp_elementos_propiedades.RowStyles.Clear()
        'AÑADIR ROWS STYLES POR CADA FILA QUE HAYA
        For i = 0 To tlp_elementos_propiedades.RowCount - 1
            Dim alto As Integer = tlp_elementos_propiedades.Height / tlp_elementos_propiedades.RowCount
            If alto < 35 Then
                alto = 35
            End If

            tlp_elementos_propiedades.RowStyles.Add(New RowStyle(SizeType.Absolute, alto))
        Next
        Dim f As Integer = 0
        Dim c As Integer = 0
        For Each elemento As String In lista_elementos
            Dim info_herramienta As String = elemento
            Dim bt As New Button
            bt = fun.crear_cuadro_herramienta(5, info_herramienta, info_herramienta, 0, 1)

            bt.Dock = DockStyle.Fill

            ' Schedule buttons wire `funcion_schedule`; the rest of the layout, sizing and
            ' labelling matches the rating grid.
            AddHandler bt.Click, AddressOf funcion_schedule

            Dim tip As New ToolTip
            tip.SetToolTip(bt, elemento)
            AddHandler bt.Disposed, AddressOf tip.Dispose

            tlp_elementos_propiedades.Controls.Add(bt, c, f)
            If c >= tlp_elementos_propiedades.ColumnCount - 1 Then
                c = 0
                f = f + 1
            Else
                c = c + 1
            End If
            Dim nombre_convertido = ""
            For j = 1 To bt.Text.Split(" ").Count - 1
                nombre_convertido = nombre_convertido + " " + bt.Text.Split(" ")(j)
            Next

            Dim grafico_texto = fun.convertir_texto_imagen(nombre_convertido, 0, 12)
            bt.BackgroundImage = grafico_texto
            bt.BackgroundImageLayout = ImageLayout.Center
            bt.TextImageRelation = TextImageRelation.ImageAboveText
            bt.ForeColor = Color.Transparent
            bt.TextAlign = ContentAlignment.BottomRight
            bt.Font = New Font("arial", 1, FontStyle.Regular)

        Next
        Return tlp_elementos_propiedades

    End Function

    ''' DESCRIPCION: FUNCION QUE CREA UN TLP PARA LAS UNIONES WELDMAP. CREARA EL TLP CON LAS HERRAMIENTAS NECESARIAS
    Public Function crear_tlp_material() As TableLayoutPanel

        Dim fun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fun_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim tlp_elementos_propiedades As New TableLayoutPanel
        'QUITAR TLP DE ELEMENTOS SI EXISTE
        For Each tabla As TableLayoutPanel In fun.ObtenerControles(Of TableLayoutPanel)(gb_material)
            tlp_elementos_propiedades = tabla
            gb_material.Controls.Remove(tlp_elementos_propiedades)
            tlp_elementos_propiedades.Dispose()
            Exit For
        Next
        Dim lista_elementos As New List(Of String)
        ' Same construction as the rating grid, but for `gb_material` and the material table, and
        ' sorted by material text.
        lista_elementos = fun.consulta_lista_string("Select id_material As id, material As cod FROM gstpr_iso_material ORDER BY material ASC;")

        'EN LISTA ELEMENTOS TENDREMOS LOS ELEMENTOS A AÑADIR EN EL TLP DE PROPIEDADES DE ELEMENTO QUE HAY QUE CREAR
        Dim long_lista = lista_elementos.Count   'obtenemos el número de elementos para saber cuantos botones hay que crear y así crear los tlp
        Dim num_col = 3
        tlp_elementos_propiedades = fun_tlp.crear_tlp(num_col, IIf(long_lista Mod num_col <> 0, (long_lista \ num_col) + 1, long_lista \ num_col) + 1, "tlp_material", 1)
        tlp_elementos_propiedades.Tag = "BTT"
        tlp_elementos_propiedades.RowStyles.Clear()
        'AÑADIR ROWS STYLES POR CADA FILA QUE HAYA
        For i = 0 To tlp_elementos_propiedades.RowCount - 1
            Dim alto As Integer = tlp_elementos_propiedades.Height / tlp_elementos_propiedades.RowCount
            If alto < 35 Then
                alto = 35
            End If

            tlp_elementos_propiedades.RowStyles.Add(New RowStyle(SizeType.Absolute, alto))
        Next
        Dim f As Integer = 0
        Dim c As Integer = 0
        For Each elemento As String In lista_elementos
            Dim info_herramienta As String = elemento
            Dim bt As New Button
            bt = fun.crear_cuadro_herramienta(5, info_herramienta, info_herramienta, 0, 1)

            bt.Dock = DockStyle.Fill

            ' Material buttons wire `funcion_material`; the row count, 35-pixel minimum and
            ' hidden-text labelling are identical to the rating grid.
            AddHandler bt.Click, AddressOf funcion_material

            Dim tip As New ToolTip
            tip.SetToolTip(bt, elemento)
            AddHandler bt.Disposed, AddressOf tip.Dispose

            tlp_elementos_propiedades.Controls.Add(bt, c, f)
            If c >= tlp_elementos_propiedades.ColumnCount - 1 Then
                c = 0
                f = f + 1
            Else
                c = c + 1
            End If
            Dim nombre_convertido = ""
            For j = 1 To bt.Text.Split(" ").Count - 1
                nombre_convertido = nombre_convertido + " " + bt.Text.Split(" ")(j)
            Next

            Dim grafico_texto = fun.convertir_texto_imagen(nombre_convertido, 0, 12)
            bt.BackgroundImage = grafico_texto
            bt.BackgroundImageLayout = ImageLayout.Center
            bt.TextImageRelation = TextImageRelation.ImageAboveText
            bt.ForeColor = Color.Transparent
            bt.TextAlign = ContentAlignment.BottomRight
            bt.Font = New Font("arial", 1, FontStyle.Regular)

        Next
        Return tlp_elementos_propiedades

    End Function

    Public Function crear_tlp_reducciones() As TableLayoutPanel

        Dim fun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fun_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim tlp_reducciones As TableLayoutPanel
        Dim tlp_reducciones_temp = New TableLayoutPanel
        'QUITAR TLP DE ELEMENTOS SI EXISTE
        For Each tabla As TableLayoutPanel In fun.ObtenerControles(Of TableLayoutPanel)(gb_reducciones)
            tlp_reducciones_temp = tabla
            gb_reducciones.Controls.Remove(tlp_reducciones_temp)
            Exit For
        Next


        Return tlp_reducciones
    End Function

    Public Function crear_tlp_coladas() As TableLayoutPanel
        Dim fun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fun_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim tlp_main_coladas = New TableLayoutPanel
        ' The main layout has 10 columns, so each upper row can hold two blocks that span 5
        ' columns each, and the bottom row holds one block spanning all 10.
        tlp_main_coladas = fun_tlp.crear_tlp(10, 3, "tlp_coladas", 0)
        ' Percent row styles are shared out in proportion to their sum, so 0.3, 0.4 and 0.3 give
        ' the rows 30 %, 40 % and 30 % of the height.
        tlp_main_coladas.RowStyles.Clear()
        For i = 0 To tlp_main_coladas.RowCount - 1
            If i = 0 Then
                tlp_main_coladas.RowStyles.Add(New RowStyle(SizeType.Percent, 0.3))
            ElseIf i = 1 Then
                tlp_main_coladas.RowStyles.Add(New RowStyle(SizeType.Percent, 0.4))

            ElseIf i = 2 Then
                tlp_main_coladas.RowStyles.Add(New RowStyle(SizeType.Percent, 0.3))
            End If

        Next

        '-----------CERIFICADOS---------------

        Dim gb_num_certificados As New GroupBox
        gb_num_certificados = fun.crear_groupbox_generico("gb_num_certificados", "CERTIFICADOS", "")

        Dim tlp_opciones_certificados As New TableLayoutPanel
        ' The certificate options use a 4×3 grid; only the first three cells of row 0 are filled.
        tlp_opciones_certificados = fun_tlp.crear_tlp(4, 3, "tlp_opciones_certificados", 0)

        Dim bt_añadir_certificado As New Button
        ' The add button passes 1 where the view and upload buttons below pass `tipo_documento`.
        bt_añadir_certificado = fun.crear_cuadro_herramienta(5, "bt_añadir_certificado", "", 1, 1)
        bt_añadir_certificado.BackgroundImage = My.Resources.ResourceManager.GetObject("mas1")
        bt_añadir_certificado.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_certificado.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_certificado.BackColor = SystemColors.Control
        AddHandler bt_añadir_certificado.Click, AddressOf guardar_certificado_colada

        ' Document type 98 is passed into the view and upload certificate buttons.
        Dim tipo_documento As Integer = 98
        Dim gestor_doc = New GestorDocumental(_asunto, _auth_id, _id_cliente, tipo_documento)

        Dim bt_ver_certificado As New Button
        bt_ver_certificado = fun.crear_cuadro_herramienta(5, "bt_ver_certificado", "", tipo_documento, 1)
        bt_ver_certificado.BackgroundImage = My.Resources.ResourceManager.GetObject("ojo")
        bt_ver_certificado.BackgroundImageLayout = ImageLayout.Zoom
        bt_ver_certificado.TextImageRelation = TextImageRelation.ImageAboveText
        bt_ver_certificado.BackColor = SystemColors.Control
        AddHandler bt_ver_certificado.Click, AddressOf ver_documento

        Dim bt_subir_certificado As New Button
        bt_subir_certificado = fun.crear_cuadro_herramienta(5, "bt_subir_certificado", "", tipo_documento, 1)
        bt_subir_certificado.BackgroundImage = My.Resources.ResourceManager.GetObject("pdf")
        bt_subir_certificado.BackgroundImageLayout = ImageLayout.Zoom
        bt_subir_certificado.TextImageRelation = TextImageRelation.ImageAboveText
        bt_subir_certificado.BackColor = SystemColors.Control
        AddHandler bt_subir_certificado.Click, AddressOf subir_documento_certificado_colada


        ' The add, view and upload certificate buttons occupy columns 0, 1 and 2 of the first row.
        tlp_opciones_certificados.Controls.Add(bt_añadir_certificado, 0, 0)
        tlp_opciones_certificados.Controls.Add(bt_ver_certificado, 1, 0)
        tlp_opciones_certificados.Controls.Add(bt_subir_certificado, 2, 0)
        gb_num_certificados.Controls.Add(tlp_opciones_certificados)


        Dim gb_num_colada As New GroupBox
        gb_num_colada = fun.crear_groupbox_generico("gb_num_coladas", "COLADAS", "")

        Dim tlp_opciones_coladas = New TableLayoutPanel
        ' The colada options grid puts the add and save-values buttons at the two ends of row 0,
        ' the label on row 1 and the text box on row 2; the label and text box each span all 4
        ' columns.
        tlp_opciones_coladas = fun_tlp.crear_tlp(4, 3, "tlp_opciones_coladas", 0)

        Dim bt_añadir_colada As New Button
        bt_añadir_colada = fun.crear_cuadro_herramienta(5, "bt_añadir_colada", "", 1, 1)
        bt_añadir_colada.BackgroundImage = My.Resources.ResourceManager.GetObject("mas1")
        bt_añadir_colada.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_colada.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_colada.BackColor = SystemColors.Control
        AddHandler bt_añadir_colada.Click, AddressOf guardar_colada

        Dim bt_valores_colada As New Button
        bt_valores_colada = fun.crear_cuadro_herramienta(5, "bt_valores_colada", "", 1, 1)
        bt_valores_colada.BackgroundImage = My.Resources.ResourceManager.GetObject("checkverde")
        bt_valores_colada.BackgroundImageLayout = ImageLayout.Zoom
        bt_valores_colada.TextImageRelation = TextImageRelation.ImageAboveText
        bt_valores_colada.BackColor = SystemColors.Control
        AddHandler bt_valores_colada.Click, AddressOf guardar_caracteristicas_coladas

        Dim tb_num_colada As New TextBox
        tb_num_colada = fun.crear_cuadro_herramienta(2, "tb_num_colada", "", "", 1)
        Dim lbl_num_colada = New Label
        lbl_num_colada = fun.crear_cuadro_herramienta(4, "lb_num_colada", "Num. Colada", 0, 1)

        tlp_opciones_coladas.Controls.Add(bt_añadir_colada, 0, 0)
        tlp_opciones_coladas.Controls.Add(bt_valores_colada, 3, 0)
        tlp_opciones_coladas.Controls.Add(lbl_num_colada, 0, 1)
        tlp_opciones_coladas.SetColumnSpan(lbl_num_colada, 4)
        tlp_opciones_coladas.Controls.Add(tb_num_colada, 0, 2)
        tlp_opciones_coladas.SetColumnSpan(tb_num_colada, 4)

        gb_num_colada.Controls.Add(tlp_opciones_coladas)

        'GRUPO CON PANEL DE BUSQUEDA

        Dim tlp_filtro_certificado = New TableLayoutPanel
        ' The variable names are crossed with the builders they call. The panel from
        ' `crear_tlp_buscar_coladas` is later placed under the COLADAS box at column 5, and the
        ' certificate search panel under the CERTIFICADOS box at column 0.
        tlp_filtro_certificado = crear_tlp_buscar_coladas()

        Dim tlp_filtro_coladas = New TableLayoutPanel
        ' The certificate search panel is stored in `tlp_filtro_coladas` and placed at column 0,
        ' row 1, beneath the certificate group.
        tlp_filtro_coladas = crear_tlp_buscar_certificados_coladas()

        Dim gb_botones_coladas As New GroupBox
        gb_botones_coladas = fun.crear_groupbox_generico("gb_botones_coladas", "COLADAS", "")

        ' Row 0 holds the certificate and colada groups side by side; row 1 holds their search
        ' panels in the same order.
        tlp_main_coladas.Controls.Add(gb_num_certificados, 0, 0)
        tlp_main_coladas.SetColumnSpan(gb_num_certificados, 5)
        tlp_main_coladas.Controls.Add(gb_num_colada, 5, 0)
        tlp_main_coladas.SetColumnSpan(gb_num_colada, 5)
        tlp_main_coladas.Controls.Add(tlp_filtro_coladas, 0, 1)
        tlp_main_coladas.SetColumnSpan(tlp_filtro_coladas, 5)
        tlp_main_coladas.Controls.Add(tlp_filtro_certificado, 5, 1)
        tlp_main_coladas.SetColumnSpan(tlp_filtro_certificado, 5)
        ' The bottom group spans the full width and is returned with no child controls from this
        ' method.
        tlp_main_coladas.Controls.Add(gb_botones_coladas, 0, 2)
        tlp_main_coladas.SetColumnSpan(gb_botones_coladas, 10)
        Return tlp_main_coladas

    End Function

    Public Sub llenar_gb_datos_uniones()
        ' Clears the summary box and rebuilds its grid for the isometric chosen in the filter
        ' panel.
        Dim fun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funtlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim tlp_resumen_uniones As New TableLayoutPanel
        'QUITAR TLP DE ELEMENTOS SI EXISTE
        For Each tabla As TableLayoutPanel In fun.ObtenerControles(Of TableLayoutPanel)(gb_resumen)
            ' Only the first panel found is removed, and it is not disposed, unlike in the
            ' button-grid builders.
            tlp_resumen_uniones = tabla
            gb_resumen.Controls.Remove(tlp_resumen_uniones)
            Exit For
        Next

        ' A value of -1 means no isometric was resolved. It is passed to the query unchanged if
        ' the filter panel or its `tb_iso` text box is not found.
        Dim id_isometrico As Integer = -1
        'BUSCAMOS EL VALOR QUE HAY QUE FILTRAR
        Dim tlp_filtro_iso As New TableLayoutPanel
        ' If no control named `tlp_filtro_iso` is returned, `tlp_filtro_iso` stays a new empty
        ' panel and the text box search below finds nothing.
        For Each funtlp1 As Control In fun.ObtenerControles(Of TableLayoutPanel)(Me)
            If funtlp1.Name = "tlp_filtro_iso" Then
                tlp_filtro_iso = funtlp1
                Exit For
            End If
        Next
        For Each contr As Control In fun.ObtenerControles(Of TextBox)(tlp_filtro_iso)
            If contr.Name = "tb_iso" Then
                Dim tb_filtro = New TextBox
                tb_filtro = contr
                ' An empty filter means the isometric already stored in the form's own
                ' `id_isometrico` field is used.
                If tb_filtro.Text = "" Then
                    id_isometrico = Me.id_isometrico
                    Exit For
                Else
                    ' Typed filter text is turned into an id through `fun.id_dato`, and that id
                    ' replaces the form's value for this call only.
                    id_isometrico = fun.id_dato(tb_filtro.Text)
                    Exit For
                End If

            End If
        Next

        'AÑADIR TLP
        tlp_resumen_uniones = crear_tlp_datos_union(id_isometrico)

        ' The summary group box title is derived from the form title: the prefix "Configurador
        ' Uniones " is swapped for "Desglose isometrico ", and a title without that prefix is
        ' copied unchanged.
        gb_resumen.Controls.Add(tlp_resumen_uniones)
        Dim new_texx = ""
        new_texx = Text.Replace("Configurador Uniones ", "Desglose isometrico ")
        gb_resumen.Text = new_texx
    End Sub

    Public Function crear_tlp_datos_union(id_isometrico As Integer) As TableLayoutPanel
        Dim fun As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funtlp1 As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim tlp_datos_union As New TableLayoutPanel
        ' The result is a single-cell panel whose only child is the grid created below.
        tlp_datos_union = fun.crear_tlp(1, 1, "tlp_datos_uniones", 0)
        Dim dat_datos_union As New DataTable
        ' Two statements are sent in one command: the isometric id is set as a session variable,
        ' then the select uses it. The id is an Integer, so only digits and a sign are
        ' concatenated. Each union is joined to its general characteristics, the lookup tables and
        ' a derived table giving both sides of the configuration (rating, diameter, piece type)
        ' plus the base material. Rows with `f_eliminar` set are dropped, but a union with no
        ' characteristics row is kept, because the LEFT JOIN leaves `c.f_eliminar` null.
        ' `DISTINCT` removes only fully identical rows, so several differing configuration rows
        ' still give several rows per union. `LPAD` to 3 makes codes sort numerically: "7" becomes
        ' "007" and sorts before "012". In MySQL, codes longer than 3 characters are cut to their
        ' first 3 for sorting.
        dat_datos_union = fun.Consulta_datatable("SET @id_isometrico =" & id_isometrico & ";
SELECT DISTINCT
u.id_union
, u.cod_union
, ct.cod_circuito
, tr.cod_tramo
, d.diametro_pulgadas
, t.tipo_union
, z.cod_ubicacion
, s.`schedule`
, r.rating
, m.material
, ep.cod_especificacion
, cc.id_rating1
, cc.id_rating2
, cc.id_diametro1
, cc.id_diametro2
, cc.id_elemento1
, cc.id_elemento2
, cc.elemento1
, cc.diametro1
, cc.rating1
, cc.elemento2
, cc.diametro2
, cc.rating2
, cc.material_base
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as c on c.id_union=u.id_union
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=c.diametro
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=c.tipo_union
LEFT JOIN gstpr_wm_ubicacion as z on z.id_ubicacion=c.zona_trabajo
LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=c.`schedule`
LEFT JOIN gstpr_iso_rating as r on r.id_rating=c.rating
LEFT JOIN gstpr_iso_material as m on m.id_material=c.material
LEFT JOIN gstpr_iso_union_critica as uc on uc.id_union_critica=c.union_critica
LEFT JOIN gstpr_iso_tipo_conexion_union as tc on tc.id_tipo_conexion_union=c.tipo_conexion
LEFT JOIN gstpr_iso_tie_in as ti on ti.id_tie_in=c.tie_in
LEFT JOIN gstpr_wm_numero_pernos as n on n.id_n_pernos=c.num_pernos
LEFT JOIN gstpr_wm_unidades_medida as um on um.id_unidad_media=c.unidad_medida
LEFT JOIN gstpr_wm_uniones_especificacion as ep on ep.id_especificacion=c.cod_especificacion
LEFT JOIN gstpr_wm_circuitos as ct on ct.id_circuito=u.id_circuito
LEFT JOIN gstpr_wm_tramos as tr on tr.id_tramo=u.id_tramo
LEFT JOIN (SELECT cc.id_union
, r1.id_rating as id_rating1
, r1.rating as rating1
, r2.id_rating as id_rating2
, r2.rating as rating2
, d1.id_diametro as id_diametro1
, d1.diametro_pulgadas as diametro1
, d2.id_diametro as id_diametro2
, d2.diametro_pulgadas as diametro2
, pz1.id_tipo_pieza as id_elemento1
, pz1.tipo_pieza as elemento1
, pz2.id_tipo_pieza as id_elemento2
, pz2.tipo_pieza as elemento2
, b.material_base
FROM gstpr_wm_datos_caracteristicas_union_configuracion as cc
LEFT JOIN gstpr_iso_rating as r1 on r1.id_rating=cc.id_rating1
LEFT JOIN gstpr_iso_rating as r2 on r2.id_rating=cc.id_rating2
LEFT JOIN gstpr_iso_diametros as d1 on d1.id_diametro=cc.id_diametro1
LEFT JOIN gstpr_iso_diametros as d2 on d2.id_diametro=cc.id_diametro2
LEFT JOIN gstpr_prod_list_tipos_piezas as pz1 on pz1.id_tipo_pieza=cc.id_elemento1
LEFT JOIN gstpr_prod_list_tipos_piezas as pz2 on pz2.id_tipo_pieza=cc.id_elemento2
LEFT JOIN gstpr_calidad_material_base as b on b.id_material_base=cc.id_material_base
WHERE cc.f_eliminar IS NULL ) as cc on cc.id_union=u.id_union 
WHERE u.f_eliminar IS NULL AND c.f_eliminar IS NULL  AND u.id_union IN (SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico = @id_isometrico)
ORDER BY LPAD(u.cod_union, 3, '0') ASC")

        Dim dtg_datos_uniones As New DataGridView
        ' The query result is bound straight into a new grid, and row headers are hidden so that
        ' the columns start at the left edge.
        dtg_datos_uniones = fun.crear_datagridview(dat_datos_union, "dtg_datos_union", 37, "1")
        dtg_datos_uniones.RowHeadersVisible = False

        tlp_datos_union.Controls.Add(dtg_datos_uniones, 0, 0)

        Return tlp_datos_union
    End Function

End Class
