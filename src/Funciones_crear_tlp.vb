' Builds WinForms TableLayoutPanel layouts that show a grid of selectable buttons made from query
' results, under a header strip of optional controls (all/none, plus, minus/cancel and a search
' box), all held in a two-row "divisor" panel. generar_tlp_completo_sin_acciones and its _gpt
' variant read digits from a type string to fill the header row, then place the button grid from
' crear_tlp_botones or crear_tlp_botones_gpt in row 1. Later click handlers climb to the enclosing
' GroupBox and find panels again by Tag ("BTT", "LUPA") or Name ("tlp_divisor"). They rebuild the
' grid from a new query and reattach click handlers, either through agregar_eventos_button_btt by
' GroupBox name or from a handler dictionary. Each Funciones helper created here is built from
' _asunto, _auth_id and _id_cliente, so only the three-argument constructor gives those helpers
' real context.
Imports System.Reflection

Public Class Funciones_crear_tlp
    ''' <summary>
    ''' _auth_id, _asunto and _id_cliente are passed unchanged into each Funciones, Ensayos,
    ''' Gestion_Isometricos and Gestion_Uniones instance created here; the other two constructors
    ''' leave them at Nothing or 0.
    ''' </summary>
    Public _auth_id As String
    Public _permisos As ArrayList
    Public _asunto As Integer
    Public _id_cliente As Integer
    Public todosEmpleados As New List(Of String)
    Public WithEvents Button1 As Button
    Public orden As Integer = 0
    Private _contenedor As Control

    ''' <summary>
    ''' Stores only the container; the context fields keep their default values with this
    ''' constructor.
    ''' </summary>
    Sub New(contenedor As Control)
        _contenedor = contenedor
    End Sub

    ''' <summary>
    ''' asunto and id_cliente arrive as String but are stored in Integer fields, so they are
    ''' converted implicitly and non-numeric text throws at construction.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)
        Me._asunto = asunto
        Me._auth_id = auth_id
        Me._id_cliente = id_cliente
    End Sub

    Public Sub New(todosEmpleados As List(Of String))
        Me.todosEmpleados = todosEmpleados
    End Sub



    ''' <summary>
    ''' Returns a new panel with col columns and filas rows, each given an equal percent share;
    ''' scroll_ = 1 turns on AutoScroll and any other value leaves it off. Dock Fill means the
    ''' Location set below has no effect once a parent hosts the panel. With col or filas at 0 the
    ''' matching style loop runs zero times, so the 1.0 / 0 division is never reached.
    ''' </summary>
    Function crear_tlp(col As Integer, filas As Integer, nombre As String, scroll_ As Integer) As TableLayoutPanel

        Dim nuevo_tlp As New TableLayoutPanel()

        nuevo_tlp.Location = New Point(1, 1)  ' Ubicación del panel en el formulario
        nuevo_tlp.Name = nombre  ' Nombre del panel
        nuevo_tlp.ColumnCount = col
        nuevo_tlp.RowCount = filas
        nuevo_tlp.AutoSize = True
        nuevo_tlp.AutoSizeMode = AutoSizeMode.GrowAndShrink
        If scroll_ = 1 Then
            nuevo_tlp.AutoScroll = True
        End If

        ' Agregar estilos de columna y fila
        For i As Integer = 0 To nuevo_tlp.ColumnCount - 1
            ' Percent values act as relative weights, so equal entries split the width evenly; for
            ' example col = 3 gives three weights of 0.333, one third of the width each.
            nuevo_tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1.0 / col))
        Next
        For j As Integer = 0 To nuevo_tlp.RowCount - 1
            nuevo_tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 1.0 / filas))
        Next

        nuevo_tlp.Dock = DockStyle.Fill

        Return nuevo_tlp
    End Function




    ''' <summary>
    ''' Two-row container: row 0 is a fixed strip of ancho_fila_0 pixels for header controls and row
    ''' 1 gets the rest for the button grid. It keeps the Name "tlp_divisor" from crear_tlp, which
    ''' limpiar_textbox and the filtrar handlers use to find it, and it is tagged "DVS".
    ''' </summary>
    Function crear_tlp_divisor(ancho_fila_0 As Integer, col As Integer) As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim divisor As New TableLayoutPanel
        divisor = crear_tlp(col, 2, "tlp_divisor", 1)
        divisor.Tag = "DVS"
        ' Drops the two equal percent rows that crear_tlp added so the mixed absolute/percent
        ' styles below line up with row indices 0 and 1.
        divisor.RowStyles.Clear()
        For i As Integer = 0 To divisor.RowCount - 1
            If i = 0 Then
                divisor.RowStyles.Add(New RowStyle(SizeType.Absolute, ancho_fila_0))
            Else
                ' `/` is floating division, so with RowCount 2 the weight is 0.5; as the only
                ' Percent row it still takes all the height left after the absolute row 0.
                divisor.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / divisor.RowCount))
            End If
        Next

        Return divisor
    End Function

    Function crear_tlp_botones_todos_ninguno() As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim tlp_all_none As New TableLayoutPanel

        tlp_all_none = crear_tlp(2, 1, "tlp_todos_ninguno", 1)
        tlp_all_none.Tag = "T_N"

        Dim img As String

        Dim bt_all As New Button
        bt_all = Funciones.crear_cuadro_herramienta(5, "bt_todos", "", 0, 1)
        img = "todos"
        bt_all.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_all.BackgroundImageLayout = ImageLayout.Zoom
        bt_all.TextImageRelation = TextImageRelation.ImageAboveText
        bt_all.BackColor = SystemColors.Control
        AddHandler bt_all.Click, AddressOf todos_ninguno

        Dim bt_none As New Button
        bt_none = Funciones.crear_cuadro_herramienta(5, "bt_ninguno", "", 0, 1)
        img = "ninguno"
        bt_none.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_none.BackgroundImageLayout = ImageLayout.Zoom
        bt_none.TextImageRelation = TextImageRelation.ImageAboveText
        bt_none.BackColor = SystemColors.Control
        AddHandler bt_none.Click, AddressOf todos_ninguno

        tlp_all_none.Controls.Add(bt_all, 0, 0)
        tlp_all_none.Controls.Add(bt_none, 1, 0)

        Return tlp_all_none

    End Function

    ''' <summary>
    ''' Click handler for the all/none buttons. It climbs to the owning GroupBox with gb_padre,
    ''' takes the first TableLayoutPanel tagged "BTT" inside it, and marks every Button there as
    ''' selected (PaleGreen, Tag 1, AccessibleDescription 1) or cleared (Control colour, Tag 0,
    ''' AccessibleDescription 0). The selection state is carried in Tag and AccessibleDescription,
    ''' not only in the colour.
    ''' </summary>
    Sub todos_ninguno(sender As Object, e As EventArgs)

        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim bt_as_button As New Button
        bt_as_button = DirectCast(sender, Button)
        Dim gb As New GroupBox
        gb = Funciones.gb_padre(bt_as_button)
        Dim tlp_bt As New TableLayoutPanel
        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            ' Tag is Object, so this is a late-bound comparison; a Nothing Tag compares as an
            ' empty string and does not match.
            If ctrl.Tag = "BTT" Then
                tlp_bt = ctrl
                Exit For
            End If
        Next

        ' tlp_bt is created at its declaration, so when no "BTT" panel exists it is the empty
        ' panel and the loop below finds no buttons.
        If Not IsNothing(tlp_bt) Then
            For Each ctrl As Control In Funciones.ObtenerControles(Of Button)(tlp_bt)
                Dim cb_bt As New Button
                cb_bt = ctrl
                ' Sender names other than "bt_todos" and "bt_ninguno" match neither branch, so the
                ' grid is left unchanged.
                If bt_as_button.Name = "bt_todos" Then
                    cb_bt.BackColor = Color.PaleGreen
                    cb_bt.Tag = 1
                    cb_bt.AccessibleDescription = 1
                ElseIf bt_as_button.Name = "bt_ninguno" Then
                    cb_bt.BackColor = SystemColors.Control
                    cb_bt.Tag = 0
                    cb_bt.AccessibleDescription = 0
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Same selection toggle, but applied to the buttons of the sender's own parent panel; that
    ''' parent must be a TableLayoutPanel or DirectCast throws. Only BackColor and Tag are updated
    ''' here, not AccessibleDescription.
    ''' </summary>
    Sub todos_ninguno_mismo_tlp(sender As Object, e As EventArgs)

        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim bt_as_button As New Button
        bt_as_button = DirectCast(sender, Button)
        Dim tlp As New TableLayoutPanel
        tlp = DirectCast(bt_as_button.Parent, TableLayoutPanel)

        For Each ctrl As Control In Funciones.ObtenerControles(Of Button)(tlp)
            Dim cb_bt As New Button
            cb_bt = ctrl
            If bt_as_button.Name = "bt_todos" Then
                cb_bt.BackColor = Color.PaleGreen
                cb_bt.Tag = 1
            ElseIf bt_as_button.Name = "bt_ninguno" Then
                cb_bt.BackColor = SystemColors.Control
                cb_bt.Tag = 0
            End If
        Next
    End Sub
    ''' <summary>
    ''' Variant for an all/none button nested one level deeper. The grandparent must be a
    ''' TableLayoutPanel or DirectCast throws, and the buttons acted on are those of the sender's
    ''' direct parent.
    ''' </summary>
    Sub todos_ninguno_tlp_padre(sender As Object, e As EventArgs)

        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim bt_as_button As New Button
        bt_as_button = DirectCast(sender, Button)
        Dim tlp_parent As New TableLayoutPanel
        tlp_parent = DirectCast(bt_as_button.Parent.Parent, TableLayoutPanel)
        Dim tlp_child As New TableLayoutPanel
        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(tlp_parent)
            If ctrl.Name <> tlp_parent.Name Then
                tlp_child = ctrl
                Exit For
            End If
        Next
        ' This assignment decides which panel is processed, whatever the search loop above
        ' selected.
        tlp_child = bt_as_button.Parent
        For Each ctrl As Control In Funciones.ObtenerControles(Of Button)(tlp_child)
            Dim cb_bt As New Button
            cb_bt = ctrl
            If bt_as_button.Name = "bt_todos" Then
                cb_bt.BackColor = Color.PaleGreen
                cb_bt.Tag = 1
            ElseIf bt_as_button.Name = "bt_ninguno" Then
                cb_bt.BackColor = SystemColors.Control
                cb_bt.Tag = 0
            End If
        Next

    End Sub


    ''' <summary>
    ''' Builds the button grid: one button per string in consulta, filled row by row into col_btt
    ''' columns, tagged "BTT" so the handlers can find and replace it. When col_btt is 0 it returns
    ''' Nothing, which also avoids the Mod by zero below. The row count is the ceiling of count /
    ''' col_btt plus one extra row. For example, 7 items in 3 columns gives 7 Mod 3 = 1, so 7 \ 3 +
    ''' 1 = 3 rows, plus 1 = 4. An empty list gives 0 + 1 = 1 row.
    ''' </summary>
    Public Function crear_tlp_botones(consulta As List(Of String), col_btt As Integer, nombre As String, alto_referencia As Integer, scroll_ As Integer, tamano_bt As Integer) As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim cantidad_consulta = consulta.Count
        If col_btt <> 0 Then


            Dim tlp_botones As New TableLayoutPanel
            tlp_botones = crear_tlp(col_btt, IIf(cantidad_consulta Mod col_btt <> 0, cantidad_consulta \ col_btt + 1, cantidad_consulta \ col_btt) + 1, nombre, scroll_)
            tlp_botones.Tag = "BTT"

            ' Replaces the equal percent rows from crear_tlp with absolute heights so extra rows
            ' add scrolling instead of shrinking the buttons.
            tlp_botones.RowStyles.Clear()
            For i As Integer = 0 To tlp_botones.RowCount - 1
                ' Each row gets the larger of an equal share of the current Height and
                ' alto_referencia. For example, Height 100 over 4 rows gives 25, and with
                ' alto_referencia 30 the row becomes 30 pixels. The Double result is rounded on
                ' assignment to Integer.
                Dim altura_row As Integer = tlp_botones.Height / tlp_botones.RowCount
                If altura_row < alto_referencia Then altura_row = alto_referencia 'para evitar pintar unos botones minúsculos
                tlp_botones.RowStyles.Add(New RowStyle(SizeType.Absolute, altura_row)) 'para hacer que al aumentar el número de filas en vez de hacer minúsculos los botones, aparezca el scroll y dejar los botones con el mismo tamaño
            Next

            Dim actual_row As Integer = 0
            Dim actual_col As Integer = 0
            ' A single ToolTip serves every button of this grid and always shows the full item
            ' string, even when the visible text is shortened or replaced by an image further
            ' down.
            Dim toolTip As New System.Windows.Forms.ToolTip()
            ' Layout is suspended while the buttons are added so the panel does not relayout for
            ' each one; the Finally block resumes it even if building a button throws.
            ' ResumeLayout(False) does not force an immediate layout pass.
            tlp_botones.SuspendLayout()
            Try
                For Each botón As String In consulta
                    Dim bt_elem As New Button
                    bt_elem = Funciones.crear_cuadro_herramienta(5, botón, botón, 0, 1)
                    bt_elem.Dock = DockStyle.Fill
                    ' The handler is bound to this method's local Funciones instance, and the
                    ' delegate keeps that instance alive as long as the button holds it.
                    AddHandler bt_elem.Click, AddressOf Funciones.activar_boton


                    toolTip.SetToolTip(bt_elem, botón)

                    ' Fills left to right and wraps. With 3 columns, items 0, 1 and 2 go to row 0,
                    ' columns 0 to 2, and item 3 goes to row 1, column 0.
                    tlp_botones.Controls.Add(bt_elem, actual_col, actual_row)
                    If actual_col >= tlp_botones.ColumnCount - 1 Then
                        actual_col = 0
                        actual_row += 1
                    Else
                        actual_col += 1
                    End If

                    ' Everything after the first space-separated word is the label to display; for
                    ' example "X1 abc def" gives "abc def".
                    Dim palabrasSeparadas As String() = bt_elem.Text.Split(" "c)

                    Dim palabrasAIncluir As String = If(palabrasSeparadas.Length > 1, String.Join(" ", palabrasSeparadas, 1, palabrasSeparadas.Length - 1), "")
                    palabrasAIncluir = palabrasAIncluir.Trim()
                    ' More than 28 characters: the button shows that remainder as plain 7pt text.
                    ' A single-word item has an empty remainder and shows the whole string
                    ' centred. Otherwise the remainder is drawn into a bitmap of size tamano_bt.
                    If palabrasAIncluir.Length > 28 Then
                        bt_elem.Text = palabrasAIncluir
                        bt_elem.Font = New Font("Arial", 7, FontStyle.Regular)
                        bt_elem.TextAlign = ContentAlignment.MiddleCenter
                    Else
                        If palabrasAIncluir.Length = 0 Then
                            bt_elem.Text = botón
                            bt_elem.TextAlign = ContentAlignment.MiddleCenter
                        Else
                            ' In the image case, Text still holds the full item string but is
                            ' hidden by the transparent colour, the 1pt font and the bottom-right
                            ' alignment, so only the bitmap is visible.
                            Dim bitmap As Bitmap = Funciones.convertir_texto_imagen(palabrasAIncluir, 0, tamano_bt)
                            bt_elem.BackgroundImage = bitmap
                            bt_elem.BackgroundImageLayout = ImageLayout.Center

                            bt_elem.TextImageRelation = TextImageRelation.ImageAboveText
                            bt_elem.ForeColor = Color.Transparent
                            bt_elem.TextAlign = ContentAlignment.BottomRight
                            bt_elem.Font = New Font("arial", 1, FontStyle.Regular)
                        End If
                    End If
                Next
            Finally
                tlp_botones.ResumeLayout(False)
            End Try

            Return tlp_botones

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same assembly as generar_tlp_completo_sin_acciones, except the grid is built by
    ''' crear_tlp_botones_gpt, which also attaches every delegate in eventosHandlers to each button.
    ''' Changes to the header layout should be made in both methods.
    ''' </summary>
    Public Function generar_tlp_completo_sin_acciones_gpt(tipo As String, ancho_fila_0 As Integer, col As Integer, scroll_ As Integer, consulta As String, col_btt As Integer, nombre As String, alto_referencia As Integer, tamano_bt As Integer, consulta_filtro As String, eventosHandlers As Dictionary(Of String, [Delegate])) As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim divisor As New TableLayoutPanel
        Dim tlp_all_none As New TableLayoutPanel
        Dim tlp_numero As New TableLayoutPanel
        Dim tlp_filtro As New TableLayoutPanel
        Dim tlp_bt_mas As New TableLayoutPanel
        Dim tlp_botones As New TableLayoutPanel
        Dim tlp_bt_menos_anular As New TableLayoutPanel

        divisor = crear_tlp_divisor(ancho_fila_0, col)

        Dim ub_col As Integer = 0


        ' Column spans of the header widgets in row 0 of the divisor; ub_col is the next free
        ' column as they are placed from left to right.
        Dim todos_ninguno As Integer = 2
        Dim filtro As Integer = 6
        Dim mas As Integer = 2
        Dim clic_derecho As Integer = 1
        Dim menos_anular As Integer = 2

        ' Digits in tipo are tested as substrings in the fixed order 1, 2, 3, 5, 4, whatever their
        ' order in the string. For example, col = 10 and tipo "134" put all/none in columns 0 and
        ' 1, plus in column 2, and the search box from column 3 spanning 10 - 3 = 7 columns.
        If tipo.Contains("1") Then
            tlp_all_none = crear_tlp_botones_todos_ninguno
            divisor.Controls.Add(tlp_all_none, ub_col, 0)
            divisor.SetColumnSpan(tlp_all_none, todos_ninguno)
            ub_col += todos_ninguno
        End If
        ' "2" only reserves two empty columns; no control is placed there.
        If tipo.Contains("2") Then ub_col += mas
        If tipo.Contains("3") Then
            tlp_bt_mas = crear_tlp_bt_mas()
            divisor.Controls.Add(tlp_bt_mas, ub_col, 0)
            divisor.SetColumnSpan(tlp_bt_mas, clic_derecho)
            ub_col += clic_derecho
        End If
        If tipo.Contains("5") Then
            tlp_bt_menos_anular = crear_tlp_bt_menos_anular()
            divisor.Controls.Add(tlp_bt_menos_anular, ub_col, 0)
            divisor.SetColumnSpan(tlp_bt_menos_anular, menos_anular)
            ub_col += menos_anular
        End If
        If tipo.Contains("4") Then
            tlp_filtro = crear_tlp_buscador(consulta, consulta_filtro)
            divisor.Controls.Add(tlp_filtro, ub_col, 0)
            ' The search box takes every column that is left, so at least one free column must
            ' remain; SetColumnSpan rejects spans below 1.
            filtro = col - ub_col
            divisor.SetColumnSpan(tlp_filtro, filtro)
            ub_col += filtro
        End If

        Dim listaConsulta As New List(Of String)
        ' With an empty consulta, tlp_botones stays the untagged empty panel from its declaration
        ' and is still placed in row 1.
        If consulta <> "" Then
            listaConsulta = Funciones.consulta_lista_string(consulta)
            tlp_botones = crear_tlp_botones_gpt(listaConsulta, col_btt, nombre, alto_referencia, scroll_, tamano_bt, eventosHandlers)
        End If


        divisor.Controls.Add(tlp_botones, 0, 1)
        divisor.SetColumnSpan(tlp_botones, col)

        Return divisor

    End Function

    ''' <summary>
    ''' Same grid construction as crear_tlp_botones, with two differences: each button starts with
    ''' AccessibleDescription 0 and uses activar_boton_gpt, and every delegate in eventosHandlers is
    ''' also attached by reflection. Those extra handlers are added after activar_boton_gpt, so on a
    ''' click they run after it, in dictionary order.
    ''' </summary>
    Function crear_tlp_botones_gpt(consulta As List(Of String), col_btt As Integer, nombre As String, alto_referencia As Integer, scroll_ As Integer, tamano_bt As Integer, eventosHandlers As Dictionary(Of String, [Delegate])) As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim cantidad_consulta = consulta.Count
        If col_btt <> 0 Then


            Dim tlp_botones As New TableLayoutPanel
            tlp_botones = crear_tlp(col_btt, IIf(cantidad_consulta Mod col_btt <> 0, cantidad_consulta \ col_btt + 1, cantidad_consulta \ col_btt) + 1, nombre, scroll_)
            tlp_botones.Tag = "BTT"

            tlp_botones.RowStyles.Clear()
            For i As Integer = 0 To tlp_botones.RowCount - 1
                Dim altura_row As Integer = tlp_botones.Height / tlp_botones.RowCount
                If altura_row < alto_referencia Then altura_row = alto_referencia 'para evitar pintar unos botones minúsculos
                tlp_botones.RowStyles.Add(New RowStyle(SizeType.Absolute, altura_row)) 'para hacer que al aumentar el número de filas en vez de hacer minúsculos los botones, aparezca el scroll y dejar los botones con el mismo tamaño
            Next

            Dim actual_row As Integer = 0
            Dim actual_col As Integer = 0
            Dim toolTip As New System.Windows.Forms.ToolTip()
            tlp_botones.SuspendLayout()
            Try
                For Each botón As String In consulta
                    Dim bt_elem As New Button
                    bt_elem = Funciones.crear_cuadro_herramienta(5, botón, botón, 0, 1)
                    bt_elem.Dock = DockStyle.Fill
                    bt_elem.AccessibleDescription = 0
                    AddHandler bt_elem.Click, AddressOf Funciones.activar_boton_gpt

                    toolTip.SetToolTip(bt_elem, botón)

                    tlp_botones.Controls.Add(bt_elem, actual_col, actual_row)
                    If actual_col >= tlp_botones.ColumnCount - 1 Then
                        actual_col = 0
                        actual_row += 1
                    Else
                        actual_col += 1
                    End If

                    Dim palabrasSeparadas As String() = bt_elem.Text.Split(" "c)

                    Dim palabrasAIncluir As String = If(palabrasSeparadas.Length > 1, String.Join(" ", palabrasSeparadas, 1, palabrasSeparadas.Length - 1), "")
                    palabrasAIncluir = palabrasAIncluir.Trim()
                    If palabrasAIncluir.Length > 28 Then
                        bt_elem.Text = palabrasAIncluir
                        bt_elem.Font = New Font("Arial", 7, FontStyle.Regular)
                        bt_elem.TextAlign = ContentAlignment.MiddleCenter
                    Else
                        If palabrasAIncluir.Length = 0 Then
                            bt_elem.Text = botón
                            bt_elem.TextAlign = ContentAlignment.MiddleCenter
                        Else
                            Dim bitmap As Bitmap = Funciones.convertir_texto_imagen(palabrasAIncluir, 0, tamano_bt)
                            bt_elem.BackgroundImage = bitmap
                            bt_elem.BackgroundImageLayout = ImageLayout.Center

                            bt_elem.TextImageRelation = TextImageRelation.ImageAboveText
                            bt_elem.ForeColor = Color.Transparent
                            bt_elem.TextAlign = ContentAlignment.BottomRight
                            bt_elem.Font = New Font("arial", 1, FontStyle.Regular)
                        End If
                    End If

                    ' Each key names a Button event, but any key containing "Click" is mapped to
                    ' Click. Because dictionary keys must be unique, this lets several click
                    ' handlers (for example "Click1" and "Click2") be supplied. Each delegate must
                    ' match the event's handler type or AddEventHandler throws.
                    For Each evento In eventosHandlers
                        Dim nombreEvento As String = evento.Key
                        If evento.Key.Contains("Click") Then
                            nombreEvento = "Click"
                        End If
                        Dim handler As [Delegate] = evento.Value
                        Dim eventInfo As EventInfo = bt_elem.GetType().GetEvent(nombreEvento)
                        If eventInfo IsNot Nothing Then
                            eventInfo.AddEventHandler(bt_elem, handler)
                        Else
                            ' An event name that Button does not have aborts the whole build; the
                            ' exception leaves this method after the Finally block resumes layout.
                            Throw New Exception("Evento '" & nombreEvento & "' no encontrado en " & bt_elem.GetType().Name)
                        End If
                    Next

                Next
            Finally
                tlp_botones.ResumeLayout(False)
            End Try

            Return tlp_botones

        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Search strip: a 6-column, 1-row panel tagged "LUPA", which filtrar_botones uses to find the
    ''' bt_buscar button inside it.
    ''' </summary>
    Function crear_tlp_buscador(consulta As String, consulta_filtro As String) As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)


        Dim tlp_buscador As New TableLayoutPanel
        tlp_buscador = crear_tlp(6, 1, "tlp_buscador", 1)
        tlp_buscador.Tag = "LUPA"

        For i As Integer = 0 To tlp_buscador.ColumnCount - 1
            If i = 0 Then
                tlp_buscador.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1))
            Else
                tlp_buscador.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, tlp_buscador.Height))
            End If

        Next

        tlp_buscador.Dock = DockStyle.Fill

        Dim tb_buscar As New TextBox()
        tb_buscar = Funciones.crear_cuadro_herramienta(2, "tb_buscar", "", "Introduce el texto que quieres buscar", 1)
        tb_buscar.Multiline = True
        tb_buscar.Font = New Font("arial", 10, FontStyle.Regular)

        tlp_buscador.Controls.Add(tb_buscar, 0, 0)
        ' The text box spans columns 0 to 3, leaving columns 4 and 5 free; this method adds
        ' nothing there.
        tlp_buscador.SetColumnSpan(tb_buscar, 4)

        Return tlp_buscador

    End Function


    ''' <summary>
    ''' Click handler that clears the filter. It resets every TextBox next to the button, then
    ''' removes the "BTT" grid from the divisor and rebuilds it at the same cell from the unfiltered
    ''' query stored in the button's Tag. It then reattaches the per-GroupBox handlers and asks the
    ''' form to refill its data. The hosting form must be a Gestion_Isometricos or the DirectCast at
    ''' the end throws.
    ''' </summary>
    Public Sub limpiar_textbox(sender As Object, e As EventArgs)

        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim bt_b As New Button()
        bt_b = sender

        Dim tb As New TextBox()

        For Each ctrl As TextBox In Funciones.ObtenerControles(Of TextBox)(bt_b.Parent)
            ctrl.ResetText()
        Next

        Dim tlp_bt As New TableLayoutPanel
        Dim gb As New GroupBox
        gb = Funciones.gb_padre(bt_b)
        Dim tlp_divisor As New TableLayoutPanel
        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Name = "tlp_divisor" Then
                tlp_divisor = ctrl
                Exit For
            End If
        Next

        Dim bt_as_tlp_name As String = ""
        Dim col_btt As Integer
        Dim tamaño_alto_bt As Integer
        Dim scr As Integer = 1
        Dim Size As Integer = 1
        Dim col As Integer
        Dim row As Integer

        ' There is no Exit For, so each "BTT" panel in the GroupBox is removed, and the name,
        ' column count and cell of the last one found are used for the replacement.
        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Tag = "BTT" Then
                tlp_bt = ctrl
                col_btt = tlp_bt.ColumnCount
                bt_as_tlp_name = tlp_bt.Name
                ' The rebuilt grid always uses a minimum row height of 30, scrolling on and size
                ' 14; only the column count and the name carry over from the old grid.
                tamaño_alto_bt = 30
                scr = 1
                Size = 14
                col = tlp_divisor.GetPositionFromControl(tlp_bt).Column
                row = tlp_divisor.GetPositionFromControl(tlp_bt).Row
                tlp_divisor.Controls.Remove(tlp_divisor.GetControlFromPosition(col, row))
            End If
        Next

        Dim consulta As New List(Of String)
        consulta = Funciones.consulta_lista_string(bt_b.Tag)

        ' Built with crear_tlp_botones, so the new buttons get activar_boton and no dictionary
        ' handlers; they get no other handlers until agregar_eventos_button_btt runs below.
        tlp_bt = crear_tlp_botones(consulta, col_btt, bt_as_tlp_name, tamaño_alto_bt, scr, Size)

        tlp_divisor.Controls.Add(tlp_bt, col, row)
        tlp_divisor.SetColumnSpan(tlp_bt, tlp_divisor.ColumnCount)

        ' The new buttons carry none of the old grid's handlers, so the GroupBox-specific ones are
        ' attached again here.
        Dim useless As Integer = agregar_eventos_button_btt(gb)
        Dim Ensayos As New Gestion_Isometricos(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim form As Gestion_Isometricos = DirectCast(gb.FindForm(), Gestion_Isometricos)
        form.llenar_gb_datos_isometricos()

    End Sub

    ''' <summary>
    ''' Search click handler. The sender's Tag holds a query template. If the template contains
    ''' "XXX", that token is replaced with the text of the first TextBox beside the button, after
    ''' doubling backslashes and single quotes for use inside a quoted SQL literal; for example
    ''' a'b\c becomes a''b\\c. The "BTT" grid is then rebuilt in the same divisor cell from the
    ''' result.
    ''' </summary>
    Public Sub filtrar_botones(sender As Object, e As EventArgs) 'funciona básicamente igual que limpiar_textbox, pero en vez de filtrar con "",con la busqueda
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim bt_b As New Button()
        bt_b = sender

        Dim tb_buscar As New TextBox()
        ' The sender's original Tag is kept so it can be copied onto bt_buscar once the grid is
        ' rebuilt.
        Dim where As String = bt_b.Tag

        For Each ctrl As TextBox In Funciones.ObtenerControles(Of TextBox)(bt_b.Parent)
            tb_buscar = ctrl
            Exit For
        Next

        Dim tlp_bt As New TableLayoutPanel
        Dim gb As New GroupBox
        gb = Funciones.gb_padre(tb_buscar)
        Dim tlp_divisor As New TableLayoutPanel
        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Name = "tlp_divisor" Then
                tlp_divisor = ctrl
                Exit For
            End If
        Next

        Dim col_btt As Integer = 1
        Dim tamaño_alto_bt As Integer = 30
        Dim bt_as_tlp_name As String = ""
        Dim static_value_param_1 As Integer = 1
        Dim static_value_param_2 As Integer = 1

        Dim col As Integer
        Dim row As Integer

        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Tag = "BTT" Then
                tlp_bt = ctrl
                ' Keeps the old column count unless it is 0, in which case the default of 1
                ' stands.
                col_btt = IIf(tlp_bt.ColumnCount = 0, col_btt, tlp_bt.ColumnCount)
                bt_as_tlp_name = tlp_bt.Name
                tamaño_alto_bt = tamaño_alto_bt
                static_value_param_1 = 1
                static_value_param_2 = 14

                col = tlp_divisor.GetPositionFromControl(tlp_bt).Column
                row = tlp_divisor.GetPositionFromControl(tlp_bt).Row
                tlp_divisor.Controls.Remove(tlp_divisor.GetControlFromPosition(col, row))
                ' Unlike limpiar_textbox, only the first "BTT" panel is replaced.
                Exit For
            End If
        Next

        Dim consulta As New List(Of String)
        Dim consulta_with_param As String

        If bt_b.Tag.ToString.Contains("XXX") Then
            consulta_with_param = bt_b.Tag.ToString.Replace("XXX", tb_buscar.Text.Replace("\", "\\").Replace("'", "''"))
            consulta = Funciones.consulta_lista_string(consulta_with_param)

        Else
            consulta = Funciones.consulta_lista_string(bt_b.Tag)
        End If

        ' On an empty result, an empty one-row panel tagged "BTT" with the same name takes the
        ' grid's place, so the next search or reset still finds a "BTT" panel to replace. No
        ' handlers are attached because there are no buttons.
        If consulta.Count <> 0 Then
            tlp_bt = crear_tlp_botones(consulta, col_btt, bt_as_tlp_name, tamaño_alto_bt, static_value_param_1, static_value_param_2)

            tlp_divisor.Controls.Add(tlp_bt, col, row)
            tlp_divisor.SetColumnSpan(tlp_bt, tlp_divisor.ColumnCount)


            Dim useless As Integer = agregar_eventos_button_btt(gb)
        Else
            tlp_bt = crear_tlp(col_btt, 1, bt_as_tlp_name, 1)
            tlp_bt.Tag = "BTT"
            tlp_divisor.Controls.Add(tlp_bt, col, row)
            tlp_divisor.SetColumnSpan(tlp_bt, tlp_divisor.ColumnCount)
        End If
        Dim Ensayos As New Ensayos(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim Gestion_Isometricos As New Gestion_Isometricos(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim Gestion_Uniones As New Gestion_Uniones(Me._asunto, Me._auth_id, Me._id_cliente)

        ' Only the "gb_isometricos_iso" GroupBox triggers the form refill; any other name ends the
        ' rebuild here.
        Select Case gb.Name
            Case "gb_isometricos_iso"
                Dim form As Gestion_Isometricos = DirectCast(gb.FindForm(), Gestion_Isometricos)
                form.llenar_gb_datos_isometricos()
        End Select


        Dim lupa As New TableLayoutPanel
        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Tag = "LUPA" Then
                lupa = ctrl
                Exit For
            End If
        Next
        ' The bt_buscar button inside the "LUPA" panel receives the sender's original query
        ' template as its Tag.
        For Each ctrl As Control In Funciones.ObtenerControles(Of Button)(lupa)
            If ctrl.Name = "bt_buscar" Then
                ctrl.Tag = where
                Exit For
            End If
        Next


    End Sub
    ''' <summary>
    ''' Filter handler raised by a TextBox. The query template is read from the sender's
    ''' AccessibleName and the extra click handlers from its Tag. The grid at column 0, row 1 of the
    ''' divisor is rebuilt through crear_tlp_botones_gpt, so agregar_eventos_button_btt is not used
    ''' here.
    ''' </summary>
    Public Sub filtrar_botones2(sender As Object, e As EventArgs) 'funciona básicamente igual que limpiar_textbox, pero en vez de filtrar con "",con la busqueda

        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim tb_b As New TextBox()
        tb_b = sender

        Dim tlp_bt As New TableLayoutPanel
        Dim gb As New GroupBox
        gb = Funciones.gb_padre(tb_b)
        Dim tlp_divisor As New TableLayoutPanel
        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Name = "tlp_divisor" Then
                tlp_divisor = ctrl
                Exit For
            End If
        Next


        Dim col_btt As Integer = 1
        Dim tamaño_alto_bt As Integer = 30
        Dim bt_as_tlp_name As String = ""
        Dim static_value_param_1 As Integer = 1
        Dim static_value_param_2 As Integer = 1

        Dim col As Integer = 0
        ' The cell is fixed to column 0, row 1, the divisor's grid row, instead of being read from
        ' the old panel's position.
        Dim row As Integer = 1

        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Tag = "BTT" Then
                tlp_bt = ctrl
                col_btt = IIf(tlp_bt.ColumnCount = 0, col_btt, tlp_bt.ColumnCount)
                bt_as_tlp_name = tlp_bt.Name
                tamaño_alto_bt = tamaño_alto_bt
                static_value_param_1 = 1
                static_value_param_2 = 14

                ' Removes whatever control sits in that cell, which is the grid when the divisor
                ' was built by the generar_tlp_completo methods.
                tlp_divisor.Controls.Remove(tlp_divisor.GetControlFromPosition(col, row))
                Exit For
            End If
        Next

        Dim consulta As New List(Of String)

        Dim consulta_with_param As String = tb_b.AccessibleName.ToString.Replace("XXX", tb_b.Text.Replace("\", "\\").Replace("'", "''"))
        ' An empty search turns a template ending "HAVING cod LIKE '%XXX%';" into "HAVING cod LIKE
        ' '%%';", which is swapped for "LIMIT 50;" so at most 50 rows are returned instead of an
        ' unfiltered match. Only that exact text is replaced; any other spacing leaves the query
        ' unchanged.
        If tb_b.Text = "" Then
            consulta_with_param = consulta_with_param.Replace("HAVING cod LIKE '%%';", "LIMIT 50;")
        End If
        consulta = Funciones.consulta_lista_string(consulta_with_param)

        Dim eventosHandlers As New Dictionary(Of String, [Delegate])
        ' TryCast yields Nothing when the Tag is not this dictionary type, and then the empty
        ' dictionary is used and no extra handlers are attached.
        Dim eventos As Dictionary(Of String, [Delegate]) = TryCast(tb_b.Tag, Dictionary(Of String, [Delegate]))

        If eventos IsNot Nothing Then
            eventosHandlers = eventos
        End If

        If consulta.Count <> 0 Then
            tlp_bt = crear_tlp_botones_gpt(consulta, col_btt, bt_as_tlp_name, tamaño_alto_bt, static_value_param_1, static_value_param_2, eventosHandlers)

            tlp_divisor.Controls.Add(tlp_bt, col, row)
            tlp_divisor.SetColumnSpan(tlp_bt, tlp_divisor.ColumnCount)

        Else
            ' An empty result leaves an empty panel tagged "BTT" in the cell, as in
            ' filtrar_botones, so the next call finds a panel to replace.
            tlp_bt = crear_tlp(col_btt, 1, bt_as_tlp_name, 1)
            tlp_bt.Tag = "BTT"
            tlp_divisor.Controls.Add(tlp_bt, col, row)
            tlp_divisor.SetColumnSpan(tlp_bt, tlp_divisor.ColumnCount)
        End If
        Dim Ensayos As New Ensayos(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim Gestion_Isometricos As New Gestion_Isometricos(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim Gestion_Uniones As New Gestion_Uniones(Me._asunto, Me._auth_id, Me._id_cliente)

        Select Case gb.Name
            Case "gb_isometricos_iso"
                Dim form As Gestion_Isometricos = DirectCast(gb.FindForm(), Gestion_Isometricos)
                form.llenar_gb_datos_isometricos()
        End Select


    End Sub
    ''' <summary>
    ''' One-button strip ("bt_mas") tagged "MAS", with scrolling off; no Click handler is attached
    ''' in this method.
    ''' </summary>
    Public Function crear_tlp_bt_mas() As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim bt_mas As New TableLayoutPanel
        bt_mas = crear_tlp(1, 1, "tlp_bt_mas", 0)
        bt_mas.Tag = "MAS"

        Dim img As String
        Dim bt_more As New Button
        bt_more = Funciones.crear_cuadro_herramienta(5, "bt_mas", "", 0, 1)
        img = "mas1"
        bt_more.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_more.BackgroundImageLayout = ImageLayout.Zoom
        bt_more.TextImageRelation = TextImageRelation.ImageAboveText
        bt_more.BackColor = SystemColors.Control

        bt_mas.Controls.Add(bt_more, 0, 0)

        Return bt_mas
    End Function

    ''' <summary>
    ''' Three-button strip (F, X, Y) built directly rather than through crear_tlp; its Tag is the
    ''' integer 1, not a string marker. The percent weights are relative, so 100 / 3 per column
    ''' gives the same equal split as 1 / 3 would.
    ''' </summary>
    Public Function crear_tlp_botones_filtro_x_y() As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)


        Dim tlp As New TableLayoutPanel()

        tlp.Location = New Point(1, 1)  ' Ubicación del panel en el formulario
        tlp.Name = "tlp_filtro_x_y"  ' Nombre del panel
        tlp.ColumnCount = 3
        tlp.RowCount = 1
        tlp.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp.Tag = 1

        ' Agregar estilos de columna y fila
        For i As Integer = 0 To tlp.ColumnCount - 1
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0 / tlp.ColumnCount))
        Next
        For j As Integer = 0 To tlp.RowCount - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 1.0 / tlp.RowCount))
        Next

        tlp.Dock = DockStyle.Fill

        Dim bt_all As New Button
        bt_all = Funciones.crear_cuadro_herramienta(5, "bt_filtro", "F", 0, 1)
        bt_all.BackColor = SystemColors.Control
        AddHandler bt_all.Click, AddressOf todos_ninguno

        tlp.Controls.Add(bt_all, 0, 0)

        Dim bt_x As New Button
        bt_x = Funciones.crear_cuadro_herramienta(5, "bt_eje_x", "X", 0, 1)
        bt_x.BackColor = SystemColors.Control
        AddHandler bt_x.Click, AddressOf todos_ninguno

        tlp.Controls.Add(bt_x, 1, 0)

        Dim bt_y As New Button
        bt_y = Funciones.crear_cuadro_herramienta(5, "bt_eje_y", "Y", 0, 1)
        bt_y.BackColor = SystemColors.Control
        AddHandler bt_y.Click, AddressOf todos_ninguno

        tlp.Controls.Add(bt_y, 2, 0)


        Return tlp
    End Function

    ''' <summary>
    ''' Two-button strip ("bt_menos" and "bt_anular") tagged "MNS" with scrolling off; it sets
    ''' images and colours but attaches no handlers.
    ''' </summary>
    Function crear_tlp_bt_menos_anular() As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)


        Dim tlp_bt_menos_anular As New TableLayoutPanel
        tlp_bt_menos_anular = crear_tlp(2, 1, "tlp_bt_menos_anular", 0)
        tlp_bt_menos_anular.Tag = "MNS"

        Dim img As String

        Dim bt_minus As New Button
        bt_minus = Funciones.crear_cuadro_herramienta(5, "bt_menos", "", 0, 1)
        img = "menos1"
        bt_minus.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_minus.BackgroundImageLayout = ImageLayout.Zoom
        bt_minus.TextImageRelation = TextImageRelation.ImageAboveText
        bt_minus.BackColor = SystemColors.ControlLightLight

        Dim bt_annular As New Button
        bt_annular = Funciones.crear_cuadro_herramienta(5, "bt_anular", "", 0, 1)

        img = "salto_nulo"
        bt_annular.BackgroundImage = My.Resources.ResourceManager.GetObject(img)

        bt_annular.BackgroundImageLayout = ImageLayout.Zoom
        bt_annular.TextImageRelation = TextImageRelation.ImageAboveText
        bt_annular.BackColor = SystemColors.Control

        tlp_bt_menos_anular.Controls.Add(bt_minus, 0, 0)
        tlp_bt_menos_anular.Controls.Add(bt_annular, 1, 0)

        Return tlp_bt_menos_anular
    End Function

    ''' <summary>
    ''' Five-column strip tagged "RMD" with two labelled text boxes, "tb_de" and "tb_a"; column 0 is
    ''' left empty, so the pairs fill columns 1 to 4.
    ''' </summary>
    Public Function crear_tlp_rango_medida() As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim rango_medida As New TableLayoutPanel
        rango_medida = crear_tlp(5, 1, "tlp_rango_medida", 0)
        rango_medida.Tag = "RMD"

        Dim label_desde As New Label
        label_desde = Funciones.crear_cuadro_herramienta(4, "lb_de", "De", 0, 1)

        Dim label_a As New Label
        label_a = Funciones.crear_cuadro_herramienta(4, "lb_a", "A", 0, 1)

        Dim text_de As New TextBox
        text_de = Funciones.crear_cuadro_herramienta(2, "tb_de", "", 0, 1)

        Dim text_a As New TextBox
        text_a = Funciones.crear_cuadro_herramienta(2, "tb_a", "", 0, 1)

        rango_medida.Controls.Add(label_desde, 1, 0)
        rango_medida.Controls.Add(text_de, 2, 0)

        rango_medida.Controls.Add(label_a, 3, 0)
        rango_medida.Controls.Add(text_a, 4, 0)

        Return rango_medida
    End Function

    ''' <summary>
    ''' Assembles the divisor: the header widgets chosen by the digits in tipo go in row 0, and the
    ''' button grid built from the consulta query goes in row 1, spanning all col columns. It
    ''' follows the same column rules as the _gpt variant but builds the grid with
    ''' crear_tlp_botones, so the buttons get only activar_boton until other handlers are added.
    ''' </summary>
    Public Function generar_tlp_completo_sin_acciones(tipo As String, ancho_fila_0 As Integer, col As Integer, scroll_ As Integer, consulta As String, col_btt As Integer, nombre As String, alto_referencia As Integer, tamano_bt As Integer, consulta_filtro As String) As TableLayoutPanel
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)

        Dim divisor As New TableLayoutPanel
        Dim tlp_all_none As New TableLayoutPanel
        Dim tlp_numero As New TableLayoutPanel
        Dim tlp_filtro As New TableLayoutPanel
        Dim tlp_bt_mas As New TableLayoutPanel
        Dim tlp_botones As New TableLayoutPanel
        Dim tlp_bt_menos_anular As New TableLayoutPanel

        divisor = crear_tlp_divisor(ancho_fila_0, col)

        Dim ub_col As Integer = 0


        Dim todos_ninguno As Integer = 2
        Dim filtro As Integer = 6
        Dim mas As Integer = 2
        Dim clic_derecho As Integer = 1
        Dim menos_anular As Integer = 2

        If tipo.Contains("1") Then
            tlp_all_none = crear_tlp_botones_todos_ninguno
            divisor.Controls.Add(tlp_all_none, ub_col, 0)
            divisor.SetColumnSpan(tlp_all_none, todos_ninguno)
            ub_col += todos_ninguno
        End If
        ' "2" advances the column index by two without placing a control, leaving a gap in the
        ' header.
        If tipo.Contains("2") Then ub_col += mas
        If tipo.Contains("3") Then
            tlp_bt_mas = crear_tlp_bt_mas()
            divisor.Controls.Add(tlp_bt_mas, ub_col, 0)
            divisor.SetColumnSpan(tlp_bt_mas, clic_derecho)
            ub_col += clic_derecho
        End If
        If tipo.Contains("5") Then
            tlp_bt_menos_anular = crear_tlp_bt_menos_anular()
            divisor.Controls.Add(tlp_bt_menos_anular, ub_col, 0)
            divisor.SetColumnSpan(tlp_bt_menos_anular, menos_anular)
            ub_col += menos_anular
        End If
        If tipo.Contains("4") Then
            tlp_filtro = crear_tlp_buscador(consulta, consulta_filtro)
            divisor.Controls.Add(tlp_filtro, ub_col, 0)
            filtro = col - ub_col
            divisor.SetColumnSpan(tlp_filtro, filtro)
            ub_col += filtro
        End If

        Dim listaConsulta As New List(Of String)
        If consulta <> "" Then
            listaConsulta = Funciones.consulta_lista_string(consulta)
            tlp_botones = crear_tlp_botones(listaConsulta, col_btt, nombre, alto_referencia, scroll_, tamano_bt)
        End If


        divisor.Controls.Add(tlp_botones, 0, 1)
        divisor.SetColumnSpan(tlp_botones, col)

        Return divisor

    End Function
    ''' <summary>
    ''' Attaches click handlers to the buttons of the GroupBox's first "BTT" panel according to
    ''' gb.Name. The owning form from FindForm is converted implicitly to the form type each case
    ''' expects (Ensayos, Gestion_Isometricos or Gestion_Uniones), and a different form type throws
    ''' InvalidCastException. Calling it twice on the same buttons adds every handler twice. There
    ''' is no declared return type or Return, so it yields Nothing, which the callers' Integer
    ''' variables receive as 0.
    ''' </summary>
    Function agregar_eventos_button_btt(gb As GroupBox)
        Dim Funciones As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim Ensayos As New Ensayos(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim Gestion_Isometricos As New Gestion_Isometricos(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim Gestion_Uniones As New Gestion_Uniones(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim tlp_bt As New TableLayoutPanel
        For Each ctrl As Control In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctrl.Tag = "BTT" Then
                tlp_bt = ctrl
                Exit For
            End If
        Next

        Select Case gb.Name
            Case "gb_tipos_end"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.pintar_color_botones_uniones_desde_tipos_end
                Next
            Case "gb_unidad_contrato"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.crear_tlp_isometricos
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_tlp
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_groupbox
                Next
            Case "gb_linea"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.crear_tlp_isometricos
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_groupbox
                Next
            Case "gb_circuitos"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.crear_tlp_uniones
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.pintar_color_botones_uniones_desde_tipos_union
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_groupbox
                Next
            Case "gb_tipos_union"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.crear_tlp_uniones
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.pintar_color_botones_uniones_desde_tipos_union
                Next
            Case "gb_taller_campo"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.crear_tlp_uniones
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.pintar_color_botones_uniones_desde_tipos_union
                Next
            ' Handlers fire in the order added: single selection in the GroupBox first, then
            ' tramos, uniones and the colouring.
            Case "gb_isometricos"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_groupbox
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.crear_tlp_tramos
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.crear_tlp_uniones
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.pintar_color_botones_uniones_desde_tipos_union
                Next
            Case "gb_tramos"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.crear_tlp_uniones
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.pintar_color_botones_uniones_desde_tipos_union
                Next
            Case "gb_uniones"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim ensayos_ As Ensayos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf ensayos_.ejecutar_mostrar_datos_union
                Next

            ' This case uses the panel named "tlp_configurar" instead of the "BTT" grid. With no
            ' Exit For the last match wins, and with no match the "BTT" panel found earlier is
            ' kept.
            Case "gb_configurar"
                For Each ctrl As TableLayoutPanel In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
                    If ctrl.Name = "tlp_configurar" Then
                        tlp_bt = ctrl
                    End If
                Next
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim form As Gestion_Isometricos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf form.llenar_gb_valores
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_groupbox
                Next
            Case "gb_isometricos_iso"
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim form As Gestion_Isometricos = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf form.rellenar_localizacion_isometrico
                Next
            ' Buttons of "tlp_seleccionar_ubicación" only get the single-selection helper, so this
            ' case needs no form cast.
            Case "gb_seleccionar_ubicación"
                For Each ctrl As TableLayoutPanel In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
                    If ctrl.Name = "tlp_seleccionar_ubicación" Then
                        tlp_bt = ctrl
                    End If
                Next
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_groupbox
                Next
            Case "gb_configurar_uniones"
                For Each ctrl As TableLayoutPanel In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
                    If ctrl.Name = "tlp_configurar" Then
                        tlp_bt = ctrl
                    End If
                Next
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    Dim gu As Gestion_Uniones = gb.FindForm
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf gu.llenar_gb_valores
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_groupbox
                Next
            ' Visual Basic Case blocks do not fall through, so "gb_uniones_uni" attaches nothing
            ' and does not run the next case's code; "gb_tipos_ensayos" also attaches nothing.
            Case "gb_uniones_uni"
            Case "gb_seleccionar_ubicación_uniones"
                For Each ctrl As TableLayoutPanel In Funciones.ObtenerControles(Of TableLayoutPanel)(gb)
                    If ctrl.Name = "tlp_seleccionar_ubicación" Then
                        tlp_bt = ctrl
                    End If
                Next
                For Each ctrl As Button In Funciones.ObtenerControles(Of Button)(tlp_bt)
                    Dim bt As New Button
                    bt = ctrl
                    AddHandler DirectCast(bt, Button).Click, AddressOf Funciones.seleccionar_boton_unico_groupbox
                Next
            Case "gb_tipos_ensayos"
        End Select
    End Function
End Class
