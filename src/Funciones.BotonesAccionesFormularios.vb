' Builds the button panels shown on the main window and opens the management forms those buttons
' lead to. crear_acciones reads an element's label from the database and wraps the action panel
' that crear_tlp_botones_acciones builds from the gstpr_wm_button_acciones rows. Every button in
' that panel goes through asignar_evento_dinamico_button_tag, which calls by name the member
' stored in the button's Tag. crear_tlp_botones_genericos builds a fixed row of a search box and
' six icon buttons, and wires the update button to one abrir_gestion_* method chosen by element
' id. The abrir_* handlers share one pattern: focus an open form with that name, or else check a
' permission, pass on _auth_id, _asunto, client and permissions, and show a new form, several of
' them after reading the selected isometric from the window named Form_DodoMilenium.
Imports System.Data.OleDb
Imports System.Net.Mail

Partial Public Class Funciones
#Region "--------------------------- VARIABLES -----------------------------"
#End Region
#Region "--------------------------- FUNCIONES BUTTON TAG -----------------------------"
    ''' <summary>
    ''' Builds the generic toolbar row for one element type: a text box in column 0, then add,
    ''' delete, annul, duplicate, update and unlock buttons in columns 1 to 6. The element id goes
    ''' into the panel's Name suffix and Tag, and it picks which form the update button opens.
    ''' </summary>
    Public Function crear_tlp_botones_genericos(id_elemento_general As Integer) As TableLayoutPanel
        'Elemento generico a usar para cada elemento en la tabla
        Dim tlp_text_button As New TableLayoutPanel
        'Configuracion del tlp
        tlp_text_button.Location = New System.Drawing.Point(1, 1)
        ' Name is "tlp_" plus the id, so id 3 gives "tlp_3". crear_tlp_botones_acciones uses the
        ' same pattern, so both panels built for one element get the same name.
        tlp_text_button.Name = "tlp_" & id_elemento_general
        tlp_text_button.ColumnCount = 7
        tlp_text_button.RowCount = 1
        tlp_text_button.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_text_button.AutoSize = True
        tlp_text_button.Tag = id_elemento_general
        'Configut. estilos
        Dim ruta_imagen As String
        ' Percent column styles work as relative weights. Against a total of 1.0 (0.4 plus six
        ' times 0.1), the text box column is four times as wide as each button column.
        For index_col As Integer = 0 To tlp_text_button.ColumnCount - 1
            If index_col = 0 Then
                tlp_text_button.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.4))
            Else
                tlp_text_button.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 0.1))
            End If
        Next
        ' With a single row this is 1 / 1, so the row takes the full height.
        tlp_text_button.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_text_button.RowCount))
        tlp_text_button.Dock = DockStyle.Fill
        'Textbox busqueda
        Dim tbx_text As New TextBox
        ' The code pairs kind 2 with the TextBox here and kind 5 with each Button below, and uses
        ' each result as that control type.
        tbx_text = crear_cuadro_herramienta(2, "txt", "", 0, 1)
        tlp_text_button.Controls.Add(tbx_text, 0, 0)
        'Botones genericos
        'Añadir
        Dim bt_add As New Button
        bt_add = crear_cuadro_herramienta(5, "bt_añadir", "", 0, 1)
        ruta_imagen = "mas1"
        ' Icons are looked up by name in the project resources. A name with no matching resource
        ' returns Nothing, and the button then shows no image.
        bt_add.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_imagen)
        bt_add.BackgroundImageLayout = ImageLayout.Zoom
        bt_add.TextImageRelation = TextImageRelation.ImageAboveText
        ' In this method only the add, delete and update buttons get Click handlers. The annul,
        ' duplicate and unlock buttons are placed without one.
        AddHandler bt_add.Click, AddressOf insert
        tlp_text_button.Controls.Add(bt_add, 1, 0)
        'Eliminar
        Dim bt_del As New Button
        bt_del = crear_cuadro_herramienta(5, "bt_eliminar", "", 0, 1)
        ruta_imagen = "menos1"
        bt_del.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_imagen)
        bt_del.BackgroundImageLayout = ImageLayout.Zoom
        bt_del.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_del.Click, AddressOf eliminar
        tlp_text_button.Controls.Add(bt_del, 2, 0)
        'Anular
        Dim bt_annul As New Button
        bt_annul = crear_cuadro_herramienta(5, "bt_anular", "", 0, 1)
        ruta_imagen = "salto_nulo"
        bt_annul.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_imagen)
        bt_annul.BackgroundImageLayout = ImageLayout.Zoom
        bt_annul.TextImageRelation = TextImageRelation.ImageAboveText
        tlp_text_button.Controls.Add(bt_annul, 3, 0)
        'Duplicar
        Dim bt_duplicate As New Button
        bt_duplicate = crear_cuadro_herramienta(5, "bt_duplicar", "", 0, 1)
        ruta_imagen = "duplicar"
        bt_duplicate.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_imagen)
        bt_duplicate.BackgroundImageLayout = ImageLayout.Zoom
        bt_duplicate.TextImageRelation = TextImageRelation.ImageAboveText
        tlp_text_button.Controls.Add(bt_duplicate, 4, 0)
        'Actualizar
        Dim bt_upd As New Button
        ' Unlike the other buttons, this one passes "abrir_actualizar_elemento" as the fourth
        ' argument. That is the same position that carries the addhandler value in
        ' crear_tlp_botones_acciones.
        bt_upd = crear_cuadro_herramienta(5, "bt_actualizar", "", "abrir_actualizar_elemento", 1)
        ruta_imagen = "actualizar1"
        bt_upd.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_imagen)
        bt_upd.BackgroundImageLayout = ImageLayout.Zoom
        bt_upd.TextImageRelation = TextImageRelation.ImageAboveText
        ' Element id 1 wires abrir_gestion_isometricos, 2 wires abrir_gestion_circuitos, 3 wires
        ' abrir_gestion_uniones and 9 wires abrir_gestion_tramos. Any other id leaves the update
        ' button with no Click handler.
        Select Case id_elemento_general
            Case 1
                AddHandler bt_upd.Click, AddressOf abrir_gestion_isometricos

            Case 2
                AddHandler bt_upd.Click, AddressOf abrir_gestion_circuitos

            Case 3
                AddHandler bt_upd.Click, AddressOf abrir_gestion_uniones
            Case 9
                AddHandler bt_upd.Click, AddressOf abrir_gestion_tramos

        End Select
        tlp_text_button.Controls.Add(bt_upd, 5, 0)
        'Desbloquear
        Dim bt_unlock As New Button
        bt_unlock = crear_cuadro_herramienta(5, "bt_desbloquear", "", 0, 1)
        ruta_imagen = "candado_abierto"
        bt_unlock.BackgroundImage = My.Resources.ResourceManager.GetObject(ruta_imagen)
        bt_unlock.BackgroundImageLayout = ImageLayout.Zoom
        bt_unlock.TextImageRelation = TextImageRelation.ImageAboveText
        tlp_text_button.Controls.Add(bt_unlock, 6, 0)
        ' The caller must add the panel to a container; once added, it docks to fill that
        ' container.
        Return tlp_text_button
    End Function
#End Region

#Region "--------------------------- FUNCIONES BUTTON ACCIONES -----------------------------"

    ''' <summary>
    ''' Returns a group box titled "ACCIONES " plus the element's tag_texto, holding that element's
    ''' action button panel. If the query returns no rows, the box comes back with no name, text,
    ''' tag or panel.
    ''' </summary>
    Public Function crear_acciones(id_elemento_genereal As Integer) As GroupBox
        Dim dt As New DataTable
        ' The id is concatenated into the SQL text. DISTINCT plus a filter on one id normally
        ' yields one row. If tag_texto differs between rows, each row overwrites the box's
        ' properties and adds another panel.
        dt = Consulta_datatable("SELECT DISTINCT e.id_elemento_general, e.tag_texto FROM gstpr_wm_elementos_generales as e WHERE e.id_elemento_general = " & id_elemento_genereal)
        Dim gb_accion As New GroupBox
        For Each columna As DataRow In dt.Rows
            ' key and name both hold the id as text. Name and Tag of the box keep it that way, and
            ' name is converted back to Integer when passed to crear_tlp_botones_acciones.
            Dim key As String = columna("id_elemento_general")
            Dim name As String = columna("id_elemento_general")
            Dim text As String = "ACCIONES " & columna("tag_texto")
            gb_accion.Name = key
            gb_accion.Text = text
            gb_accion.Tag = name
            gb_accion.Dock = DockStyle.Fill
            gb_accion.FlatStyle = FlatStyle.System
            Dim tlp_button As New TableLayoutPanel
            tlp_button = crear_tlp_botones_acciones(name)
            gb_accion.Controls.Add(tlp_button)
        Next
        Return gb_accion
    End Function
    ''' <summary>
    ''' Builds a two-column grid of action buttons from the rows for one element. Each button is
    ''' placed at the fila and columna stored in its row, and every click goes to
    ''' asignar_evento_dinamico_button_tag.
    ''' </summary>
    Public Function crear_tlp_botones_acciones(id_elemento_general As Integer) As TableLayoutPanel
        Dim dt As New DataTable
        dt = Consulta_datatable("SELECT * FROM gstpr_wm_button_acciones WHERE id_elemento_general = " & id_elemento_general)
        Dim tlp_text_button As New TableLayoutPanel
        tlp_text_button.Location = New System.Drawing.Point(1, 1)
        tlp_text_button.Name = "tlp_" & id_elemento_general
        tlp_text_button.ColumnCount = 2
        ' dt.Rows.Count / 2 is zero only for an empty table, which gives zero rows. Otherwise the
        ' row count is floor(n / 2) + 2: 5 buttons give 2 + 2 = 4 rows, and 4 buttons also give 4.
        ' IIf evaluates both branches before choosing one.
        tlp_text_button.RowCount = IIf(dt.Rows.Count / 2 = 0, Math.Floor(dt.Rows.Count / 2), Math.Floor(dt.Rows.Count / 2) + 2)
        tlp_text_button.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_text_button.AutoSize = True
        tlp_text_button.Tag = id_elemento_general
        For index_col As Integer = 0 To tlp_text_button.ColumnCount - 1
            ' Each of the two columns gets an equal weight of 0.5.
            tlp_text_button.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_text_button.ColumnCount))
        Next
        For index_row As Integer = 0 To tlp_text_button.RowCount - 1
            ' The panel has not been laid out yet, so Height is still its initial size. The
            ' quotient is rounded to Integer and raised to at least 30, so no row is shorter than
            ' 30 pixels. With zero rows the loop never runs, so there is no division by zero.
            Dim row_heigth As Integer = tlp_text_button.Height / tlp_text_button.RowCount
            If row_heigth < 30 Then
                row_heigth = 30
            End If
            tlp_text_button.RowStyles.Add(New RowStyle(SizeType.Absolute, row_heigth))
        Next
        tlp_text_button.Dock = DockStyle.Fill
        ' AutoScroll lets the grid scroll when the buttons need more room than the container
        ' gives.
        tlp_text_button.AutoScroll = True
        Dim cod_button As String
        Dim name_button As String
        Dim addhandler_new As String
        Dim row, col As Integer
        For Each dr As DataRow In dt.Rows
            cod_button = dr("cod_button")
            name_button = dr("name_button")
            ' A null addhandler column becomes "0" before being passed on. cod_button,
            ' name_button, fila and columna are read with no null check, so they must hold values.
            addhandler_new = IIf(IsDBNull(dr("addhandler")), "0", dr("addhandler"))
            row = dr("fila")
            col = dr("columna")
            Dim bt_text_acciones As New Button
            bt_text_acciones = crear_cuadro_herramienta(5, name_button, cod_button, addhandler_new, 1)
            AddHandler bt_text_acciones.Click, AddressOf asignar_evento_dinamico_button_tag
            ' The Controls.Add overload takes the column first, then the row.
            tlp_text_button.Controls.Add(bt_text_acciones, col, row)
        Next
        Return tlp_text_button
    End Function

#End Region

#Region "--------------------------- FUNCIONES FORMULARIOS -----------------------------"

    ''' <summary>
    ''' Shared click handler for the database-driven buttons. The button's Tag must name a public
    ''' member of this class that accepts (sender, e), such as the abrir_* methods below. CallByName
    ''' looks the member up on this instance only at run time, so a tag that names no member fails
    ''' only when the button is clicked.
    ''' </summary>
    Public Sub asignar_evento_dinamico_button_tag(sender As Object, e As EventArgs)
        Dim funcion_nombre As String = CType(sender, Button).Tag
        CallByName(Me, funcion_nombre, CallType.Get, sender, e)
    End Sub

    ''' <summary>
    ''' Opens Produccion for the isometric currently selected in the main window. If a Produccion
    ''' form is already open, it is reused instead of opening a second one.
    ''' </summary>
    Public Sub abrir_montar_union(sender As Object, e As EventArgs)
        Dim form_produccion As New Produccion
        form_produccion._auth_id = _auth_id
        'Comprobacion de existencia en la dodo
        Dim form_dodo_milenium As New Form
        For Each form As Form In Application.OpenForms
            If form.Name = "Form_DodoMilenium" Then
                form_dodo_milenium = form
                Exit For
            End If
        Next
        Dim id_isometrico_select As Integer = -1
        ' Only the group box tagged 1 is examined, and only its first text box counts. If that box
        ' is empty, the whole action is cancelled with a message. Otherwise its Name, which must
        ' be numeric text, becomes the isometric id.
        For Each gb As Control In Me.ObtenerControles(Of GroupBox)(form_dodo_milenium)
            If gb.Tag = 1 Then
                For Each textbox As Control In Me.ObtenerControles(Of TextBox)(gb)
                    If textbox.Text = "" Then
                        MsgBox("Seleccione un isometrico. Proceso cancelado")
                        Exit Sub
                    Else
                        id_isometrico_select = textbox.Name
                        Exit For
                    End If
                Next
            End If
        Next
        ' There is no Exit For here, so if several open forms share the name, the last one found
        ' is used.
        Dim ya_existe_produccion As Boolean = False
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Produccion" Then
                ya_existe_produccion = True
                form_produccion = Form
            End If
        Next
        ' An already open Produccion is only focused. Its id_isometrico is not updated, and no
        ' permission check runs.
        If ya_existe_produccion = True Then
            form_produccion.Focus()
        Else
            ' A new form is shown only when acceso_form_produccion is granted; otherwise this
            ' method opens nothing.
            If ValidarPermisoFormulario(_permisos, "acceso_form_produccion", Nothing) = True Then
                form_produccion.id_isometrico = id_isometrico_select
                PropagarPermisos(form_produccion, _permisos, _permisos_cptcn)
                form_produccion.id_asunto_ = _asunto
                form_produccion.Show()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Opens or focuses Ensayos and reads no isometric selection. Here the permission check wraps
    ''' both branches, so without acceso_form_ensayos even an open Ensayos form is not focused.
    ''' </summary>
    Public Sub abrir_ensayar_union(sender As Object, e As EventArgs)
        Dim form_ensayos As New Ensayos
        form_ensayos._auth_id = _auth_id
        'Comprobacion de existencia en la dodo
        Dim form_dodo_milenium As New Form
        For Each form As Form In Application.OpenForms
            If form.Name = "Form_DodoMilenium" Then
                form_dodo_milenium = form
                Exit For
            End If
        Next
        Dim ya_existe_ensayos As Boolean = False
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Ensayos" Then
                ya_existe_ensayos = True
                form_ensayos = Form
            End If
        Next
        If ValidarPermisoFormulario(_permisos, "acceso_form_ensayos", Nothing) = True Then
            If ya_existe_ensayos = True Then
                form_ensayos.Focus()
            Else
                PropagarPermisos(form_ensayos, _permisos, _permisos_cptcn)
                ' Ensayos receives the subject through asunto_, while Produccion and the forms
                ' below use id_asunto_ or _asunto.
                form_ensayos.asunto_ = _asunto
                form_ensayos.Show()
            End If
        End If

    End Sub
    ''' <summary>
    ''' Opens or focuses Ensayos_liberados. It needs no isometric selection and gives a new instance
    ''' the subject, client and permissions.
    ''' </summary>
    Public Sub abrir_ensayos_liberados(sender As Object, e As EventArgs)
        Dim funciones_comandos As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim form_ensayos_liberados As New Ensayos_liberados
        Dim ya_existe As Boolean = False
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Ensayos_liberados" Then
                ya_existe = True
                form_ensayos_liberados = Form
            End If
        Next
        Dim form_dodo_milenium As New Form
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Form_DodoMilenium" Then
                form_dodo_milenium = Form
                Exit For
            End If
        Next
        If ya_existe = True Then
            form_ensayos_liberados.Focus()
        Else
            If ValidarPermisoFormulario(_permisos, "acceso_form_ensayos_liberados", Nothing) = True Then

                ' A fresh instance is built after the permission check and gets _auth_id,
                ' permissions, subject and client before Show. Calling Focus after Show brings it
                ' to the front.
                form_ensayos_liberados = New Ensayos_liberados
                form_ensayos_liberados._auth_id = _auth_id
                PropagarPermisos(form_ensayos_liberados, _permisos, _permisos_cptcn)
                form_ensayos_liberados.id_asunto_ = _asunto
                form_ensayos_liberados.id_cliente_ = _id_cliente
                form_ensayos_liberados.Show()
                form_ensayos_liberados.Focus()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Uses the same focus-or-create pattern for Gestion_Isometricos, guarded by
    ''' acceso_form_gestion_isometricos. A new form gets _auth_id, permissions, subject and client.
    ''' </summary>
    Public Sub abrir_gestion_isometricos(sender As Object, e As EventArgs)
        Dim funciones_comandos As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim form_gestion_isometricos As New Gestion_Isometricos
        Dim ya_existe As Boolean = False
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Gestion_Isometricos" Then
                ya_existe = True
                form_gestion_isometricos = Form
            End If
        Next
        If ya_existe = True Then
            form_gestion_isometricos.Focus()
        Else
            If ValidarPermisoFormulario(_permisos, "acceso_form_gestion_isometricos", Nothing) = True Then

                form_gestion_isometricos = New Gestion_Isometricos
                form_gestion_isometricos._auth_id = _auth_id
                PropagarPermisos(form_gestion_isometricos, _permisos, _permisos_cptcn)
                form_gestion_isometricos._asunto = _asunto
                form_gestion_isometricos._id_cliente = _id_cliente
                form_gestion_isometricos.Show()
                form_gestion_isometricos.Focus()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Same pattern for Gestion_Circuitos, guarded by acceso_form_gestion_circuitos and with the
    ''' same values handed over.
    ''' </summary>
    Public Sub abrir_gestion_circuitos(sender As Object, e As EventArgs)
        Dim funciones_comandos As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim form_gestion_circuitos As New Gestion_Circuitos
        Dim ya_existe As Boolean = False
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Gestion_Circuitos" Then
                ya_existe = True
                form_gestion_circuitos = Form
            End If
        Next
        If ya_existe = True Then
            form_gestion_circuitos.Focus()
        Else
            If ValidarPermisoFormulario(_permisos, "acceso_form_gestion_circuitos", Nothing) = True Then

                form_gestion_circuitos = New Gestion_Circuitos
                form_gestion_circuitos._auth_id = _auth_id
                PropagarPermisos(form_gestion_circuitos, _permisos, _permisos_cptcn)
                form_gestion_circuitos._asunto = _asunto
                form_gestion_circuitos._id_cliente = _id_cliente
                form_gestion_circuitos.Show()
                form_gestion_circuitos.Focus()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Opens Gestion_Tramos for the selected isometric. The selection is checked before looking for
    ''' an open form, so an empty selection cancels even when Gestion_Tramos is already open.
    ''' </summary>
    Public Sub abrir_gestion_tramos(sender As Object, e As EventArgs)
        Dim funciones_comandos As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim form_gestion_tramos As New Gestion_Tramos
        'Comprobacion de existencia en la dodo
        Dim form_dodo_milenium As New Form
        For Each form As Form In Application.OpenForms
            If form.Name = "Form_DodoMilenium" Then
                form_dodo_milenium = form
                Exit For
            End If
        Next
        Dim id_isometrico_select As Integer = -1
        For Each gb As Control In Me.ObtenerControles(Of GroupBox)(form_dodo_milenium)
            If gb.Tag = 1 Then
                For Each textbox As Control In Me.ObtenerControles(Of TextBox)(gb)
                    If textbox.Text = "" Then
                        MsgBox("Seleccione un isometrico. Proceso cancelado")
                        Exit Sub
                    Else
                        id_isometrico_select = textbox.Name
                        Exit For
                    End If
                Next
            End If
        Next
        Dim ya_existe As Boolean = False
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Gestion_Tramos" Then
                ya_existe = True
                form_gestion_tramos = Form
            End If
        Next
        If ya_existe = True Then
            ' An open Gestion_Tramos keeps the isometric it was opened with. The current selection
            ' is used only for a new instance.
            form_gestion_tramos.Focus()
        Else
            If ValidarPermisoFormulario(_permisos, "acceso_form_gestion_tramos", Nothing) = True Then
                form_gestion_tramos = New Gestion_Tramos
                form_gestion_tramos._auth_id = _auth_id
                PropagarPermisos(form_gestion_tramos, _permisos, _permisos_cptcn)
                form_gestion_tramos.id_asunto_ = _asunto
                ' When no main window or group box tagged 1 is found, -1 is passed as
                ' id_isometrico_.
                form_gestion_tramos.id_isometrico_ = id_isometrico_select
                form_gestion_tramos.id_cliente_ = _id_cliente
                form_gestion_tramos.Show()
                form_gestion_tramos.Focus()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Opens Gestion_Uniones for the selected isometric. The open-form check runs first, but the
    ''' selection check runs before its result is used, so an empty selection cancels even when the
    ''' form is already open.
    ''' </summary>
    Public Sub abrir_gestion_uniones(sender As Object, e As EventArgs)
        Dim funciones_comandos As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim form_gestion_uniones As New Gestion_Uniones
        Dim ya_existe As Boolean = False
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Gestion_Uniones" Then
                ya_existe = True
                form_gestion_uniones = Form
            End If
        Next

        Dim form_dodo_milenium As New Form
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Form_DodoMilenium" Then
                form_dodo_milenium = Form
                Exit For
            End If
        Next
        Dim id_isometrico_select As Integer = -1
        For Each gb As Control In Me.ObtenerControles(Of GroupBox)(form_dodo_milenium)
            If gb.Tag = 1 Then
                For Each textbox As Control In Me.ObtenerControles(Of TextBox)(gb)
                    If textbox.Text = "" Then
                        MsgBox("Seleccione un isometrico. Proceso cancelado")
                        Exit Sub
                    Else
                        id_isometrico_select = textbox.Name
                        Exit For
                    End If
                Next
            End If
        Next
        If ya_existe = True Then
            form_gestion_uniones.Focus()
        Else
            If ValidarPermisoFormulario(_permisos, "acceso_form_gestion_uniones", Nothing) = True Then

                form_gestion_uniones = New Gestion_Uniones
                form_gestion_uniones._auth_id = _auth_id
                PropagarPermisos(form_gestion_uniones, _permisos, _permisos_cptcn)
                form_gestion_uniones._asunto = _asunto
                ' The isometric goes in through id_isometrico, while Gestion_Tramos uses
                ' id_isometrico_. Its value is -1 when no selection source was found.
                form_gestion_uniones.id_isometrico = id_isometrico_select
                form_gestion_uniones._id_cliente = _id_cliente
                form_gestion_uniones.Show()
                form_gestion_uniones.Focus()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Opens or focuses Gestion_Soportes. It reads nothing from Form_DodoMilenium and passes
    ''' subject, client and permissions only to a new instance.
    ''' </summary>
    Public Sub abrir_gestion_soportes(sender As Object, e As EventArgs)
        Dim form_gestion_soportes As New Gestion_Soportes
        Dim ya_existe As Boolean = False
        For Each Form As Form In Application.OpenForms
            If Form.Name = "Gestion_Soportes" Then
                ya_existe = True
                form_gestion_soportes = Form
            End If
        Next
        If ya_existe = True Then
            form_gestion_soportes.Focus()
        Else
            If ValidarPermisoFormulario(_permisos, "acceso_form_gestion_soportes", Nothing) = True Then

                form_gestion_soportes = New Gestion_Soportes
                form_gestion_soportes._auth_id = _auth_id
                PropagarPermisos(form_gestion_soportes, _permisos, _permisos_cptcn)
                form_gestion_soportes._asunto = _asunto
                form_gestion_soportes._id_cliente = _id_cliente
                form_gestion_soportes.Show()
                form_gestion_soportes.Focus()
            End If

        End If
    End Sub
#End Region
End Class
