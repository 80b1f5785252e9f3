' Builds the Ensayos form at load time. It creates the output folders, then fills each group box
' with a generated panel of selection buttons and a search box, and wires every button through a
' dictionary of named Click delegates. Search boxes get two Enter paths: the action passed to
' RegistrarTextBox, and a lookup in TextBoxEnterActions. The isometric list box gets the same pair
' of paths for Leave. Choosing a contract unit runs crear_tlp_isometricos, which disposes the
' drawing, span, joint and progress panels left from the previous choice and rebuilds the drawing
' panel for the new unit. The form fields asunto_, _auth_id and id_cliente_ are passed to every
' helper instance that is created.
Imports D = DocumentFormat.OpenXml
Imports System.Drawing.Imaging
Imports System.IO

Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Partial Public Class Ensayos
    Inherits System.Windows.Forms.Form

    Private Sub Ensayos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Set to -1 before carga_inicial runs, so the value is in place before any of the panels
        ' it builds exist.
        repetir_produccion = -1
        carga_inicial()
        ' Both calls create their folder, but the second assignment overwrites the first. After
        ' load, _ruta therefore holds the Informes path, and the Welding_Book call matters only
        ' because it creates that folder.
        _ruta = crear_directorio("C:\Solvirel_dodom\Control_Calidad\Welding_Book\")
        _ruta = crear_directorio("C:\Solvirel_dodom\Control_Calidad\Informes\")
    End Sub
    Private Function crear_directorio(ruta As String) As String
        ' CreateDirectory also creates any missing parent folders, so a missing C:\Solvirel_dodom
        ' tree is built in one call.
        If (Directory.Exists(ruta)) = False Then
            Directory.CreateDirectory(ruta)
        End If

        ' The returned path always gains one more backslash. For
        ' "C:\Solvirel_dodom\Control_Calidad\Informes\" the result ends in "Informes\\".
        Return ruta & "\"
    End Function
    '###############################################################################################
    '########
    '########    INICIO  ENTER TEXTBOX   ### 
    '########
    ''' <summary>
    ''' Each call adds another KeyDown handler, so registering the same box twice runs the action
    ''' twice per key press.
    ''' </summary>
    Public Sub RegistrarTextBox(tb As TextBox, accion As Action(Of Object, EventArgs))
        ' The lambda captures accion and passes it, with the sender and key arguments, to
        ' Funciones.leerEnter. The lambda is not kept anywhere, so it cannot later be detached
        ' with RemoveHandler.
        AddHandler tb.KeyDown, Sub(sender2 As Object, e2 As KeyEventArgs)
                                   Funciones.leerEnter(sender2, e2, accion)
                               End Sub

    End Sub

    ''' <summary>
    ''' This is the second Enter path beside RegistrarTextBox, and carga_inicial attaches both to
    ''' each search box. This one runs the parameterless action stored in TextBoxEnterActions under
    ''' that exact TextBox instance.
    ''' </summary>
    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        Dim modulo As New Funciones(Me.asunto_, Me._auth_id, Me.id_cliente_)

        ' Any other key passes straight through, so typing in the box is unaffected.
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True ' Evita el sonido de "windows beep" al presionar Enter

            Dim tb As TextBox = DirectCast(sender, TextBox)

            ' A box with no entry in the dictionary is ignored, so attaching this handler to a box
            ' that has no stored action does nothing.
            If TextBoxEnterActions.ContainsKey(tb) Then
                ' Ejecuta la acción asociada al TextBox
                TextBoxEnterActions(tb).Invoke()
            End If
        End If
    End Sub


    '########
    '########    Fin  ENTER TEXTBOX   ### 
    '########
    '###############################################################################################

    '###############################################################################################
    '########
    '########    INICIO  Leave LIST BOX   ### 
    '########

    Public Sub RegistrarListBox_leave(lbx As ListBox, accion As Action(Of Object, EventArgs))
        ' Same pattern as RegistrarTextBox, but on Leave. Funciones.LeerLeave receives the
        ' captured action together with the sender and arguments.
        AddHandler lbx.Leave, Sub(sender2 As Object, e2 As EventArgs)
                                  Funciones.LeerLeave(sender2, e2, accion)
                              End Sub


    End Sub

    ''' <summary>
    ''' Leave counterpart of TextBox_EnterPressed. There is no key test, because any loss of focus
    ''' counts. A list box without an entry in ListBoxLeaveActions is ignored.
    ''' </summary>
    Private Sub ListBox_leavePressed(sender As Object, e As EventArgs)
        Dim modulo As New Funciones(Me.asunto_, Me._auth_id, Me.id_cliente_)

        Dim lbx As ListBox = DirectCast(sender, ListBox)

        If ListBoxLeaveActions.ContainsKey(lbx) Then
            ' Ejecuta la acción asociada al ListBox
            ListBoxLeaveActions(lbx).Invoke()
        End If
    End Sub

    '########
    '########    Fin  leave LISTBOX   ### 
    '########
    '###############################################################################################
    '###############################################################################################
    '########
    '########    Inicio  CARGA INICIAL            ### 
    '########
    Sub carga_inicial()


        ' Called from Ensayos_Load. Each section below follows the same recipe. It fetches a query
        ' text (index 0) and a data text (index 1) from modulo. It builds a Dictionary of click
        ' handlers under the distinct keys Click, Click1, Click2…, because Dictionary.Add throws
        ' on a repeated key. It then passes all of these to generar_tlp_completo_sin_acciones_gpt.
        Dim modulo As New Funciones(Me.asunto_, Me._auth_id, Me.id_cliente_)
        Dim modulo_tlp As New Funciones_crear_tlp(Me.asunto_, Me._auth_id, Me.id_cliente_)

        Dim textos_consulta, textos_dato As String

        ' Every section reuses these two variables and never resets them between sections, so each
        ' one holds whatever the last assignment left.
        textos_consulta = ""
        textos_dato = ""
        '###############################################################################################
        '########
        '########    CARGAR    ESTILO             ### 
        '########
        Me.SetStyle(ControlStyles.AllPaintingInWmPaint _
Or ControlStyles.ResizeRedraw _
Or ControlStyles.SupportsTransparentBackColor _
Or ControlStyles.UserPaint, True)
        '#############################################################################################################
        '#######
        '#######   Obtener texto del asunto  ##
        '#######
        texto_asunto = modulo.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & Me.asunto_, "asunto")
        ' The form title is the fixed prefix followed by the subject name looked up by id_asunto.
        Me.Text = "Ensayos Asunto " & Me.texto_asunto
        '################################################################################################################
        '######
        '######    Fin   TITULO FORMULARIO     ##
        '######
        '###############################################################################################################
        '###############################################################################################################
        '####
        '####    INICIO  CARGAR  END          ##
        '####

        Dim tlp_consult_dato As New TableLayoutPanel

        textos_consulta = modulo.consulta_tipos_end(0)
        textos_dato = modulo.consulta_tipos_end(1)

        Dim dic_tb_click As New Dictionary(Of String, [Delegate])

        ' This dictionary has a single handler: clicking an END type button repaints the joint
        ' buttons from the type selection.
        dic_tb_click.Add("Click", New EventHandler(AddressOf pintar_color_botones_uniones_desde_tipos_end))

        tlp_consult_dato = modulo_tlp.generar_tlp_completo_sin_acciones_gpt("1,2,4", 35, 11, 1, textos_consulta, 4, "tlp_end", 30, 12, textos_dato, dic_tb_click)

        Me.gb_tipos_end.Controls.Add(tlp_consult_dato)

        Dim tb5 As New TextBox

        ' buscar_tb_en_tlp returns the panel's search box. The box stores the data text and the
        ' click dictionary, so a handler that receives only the box as sender can reach both.
        tb5 = modulo.buscar_tb_en_tlp(tlp_consult_dato)
        tb5.AccessibleName = textos_dato
        tb5.Tag = dic_tb_click


        ' Enter is therefore handled twice for this box: once through filtrar_botones2 via
        ' RegistrarTextBox, and once through TextBox_EnterPressed.
        RegistrarTextBox(tb5, AddressOf modulo_tlp.filtrar_botones2)
        AddHandler tb5.KeyDown, AddressOf TextBox_EnterPressed

        Dim tlp_botones As New TableLayoutPanel


        ' Keeps the last panel tagged BTT. The DVS search below overwrites tlp_botones whenever it
        ' finds a DVS panel, so this result only counts if there is none.
        For Each ctl In modulo.ObtenerControles(Of TableLayoutPanel)(Me.gb_tipos_end)

            If ctl.Tag = "BTT" Then
                tlp_botones = ctl
            End If
        Next

        Dim tlp As New TableLayoutPanel

        tlp = modulo.crear_tlp_botones_marcar_desmarcar()
        tlp.Dock = DockStyle.Fill

        ' Handlers run in the order they were added. The marking step finishes before the joint
        ' buttons are repainted: marcar_end_inicial for bt_desmarcar, marcar_end for the other
        ' buttons.
        For Each btn In modulo.ObtenerControles(Of Button)(tlp)
            Dim bt As New Button
            bt = btn
            If bt.Name = "bt_desmarcar" Then
                AddHandler bt.Click, AddressOf marcar_end_inicial
                AddHandler bt.Click, AddressOf pintar_color_botones_uniones_desde_tipos_union
            Else
                AddHandler bt.Click, AddressOf marcar_end
                AddHandler bt.Click, AddressOf pintar_color_botones_uniones_desde_tipos_union
            End If

        Next



        For Each ctl In modulo.ObtenerControles(Of TableLayoutPanel)(Me.gb_tipos_end)

            If ctl.Tag = "DVS" Then
                tlp_botones = ctl
            End If
        Next

        ' The mark/unmark panel sits at column 2, row 0, and spans columns 2 and 3.
        tlp_botones.Controls.Add(tlp, 2, 0)
        tlp_botones.SetColumnSpan(tlp, 2)

        '###################################################################################################################
        '######
        '######   Unidad contrato   #####
        '######
        '###################################################################################################################

        Dim tlpunidad As New TableLayoutPanel

        textos_consulta = modulo.texto_consulta_unidad(Me.asunto_, 0)
        textos_dato = modulo.texto_consulta_unidad(Me.asunto_, 1)

        Dim dic_tb_click_gb_unidad As New Dictionary(Of String, [Delegate])

        ' No search box is registered for the unit panel. Clicking a unit rebuilds the drawing
        ' panel and repaints; crear_tlp_isometricos gets the unit id from the clicked button's
        ' text.
        dic_tb_click_gb_unidad.Add("Click", New EventHandler(AddressOf crear_tlp_isometricos))
        dic_tb_click_gb_unidad.Add("Click1", New EventHandler(AddressOf pintar_color_botones_uniones_desde_tipos_union))

        tlpunidad = modulo_tlp.generar_tlp_completo_sin_acciones_gpt("", 1, 11, 1, textos_consulta, 1, "tlp_unidad", 30, 16, textos_dato, dic_tb_click_gb_unidad)

        Me.gb_unidad_contrato.Controls.Add(tlpunidad)


        '###################################################################################################################
        '######
        '######   circuitos
        '######
        '###################################################################################################################

        Dim tlp_circuitos As New TableLayoutPanel

        textos_consulta = modulo.texto_consulta_circuito(Me.asunto_, 0)
        textos_dato = modulo.texto_consulta_circuito(Me.asunto_, 1)

        Dim dic_tb_click_gb_circuitos As New Dictionary(Of String, [Delegate])

        ' A circuit click rebuilds the joints, repaints, and opens circuit management.
        dic_tb_click_gb_circuitos.Add("Click", New EventHandler(AddressOf crear_tlp_uniones))
        dic_tb_click_gb_circuitos.Add("Click1", New EventHandler(AddressOf pintar_color_botones_uniones_desde_tipos_union))
        dic_tb_click_gb_circuitos.Add("Click2", New EventHandler(AddressOf abrir_gestion_circuitos))


        tlp_circuitos = modulo_tlp.generar_tlp_completo_sin_acciones_gpt("1,3,4", 35, 11, 1, textos_consulta, 2, "tlp_circuitos", 30, 16, textos_dato, dic_tb_click_gb_circuitos)
        Me.gb_circuitos.Controls.Add(tlp_circuitos)

        tb5 = modulo.buscar_tb_en_tlp(tlp_circuitos)
        tb5.AccessibleName = textos_dato
        tb5.Tag = dic_tb_click_gb_circuitos
        ' The circuit search box gets the same double Enter wiring as the END search box, with the
        ' circuit dictionary on its Tag.
        RegistrarTextBox(tb5, AddressOf modulo_tlp.filtrar_botones2)
        AddHandler tb5.KeyDown, AddressOf TextBox_EnterPressed

        ' The last panel tagged MAS becomes tlp_botones, and each of its buttons also opens
        ' circuit management.
        For Each ctl In modulo.ObtenerControles(Of TableLayoutPanel)(Me.gb_circuitos)
            If ctl.Tag = "MAS" Then
                tlp_botones = ctl
            End If

        Next
        For Each ctl In modulo.ObtenerControles(Of Button)(tlp_botones)
            Dim btn As New Button
            btn = ctl
            AddHandler btn.Click, AddressOf abrir_gestion_circuitos
        Next

        '###################################################################################################################
        '######
        '######   Tipos de union tlp
        '######
        '###################################################################################################################

        Dim tlp_t_union As New TableLayoutPanel

        textos_consulta = modulo.consulta_tipos_union(0)
        textos_dato = modulo.consulta_tipos_union(1)

        Dim dic_tb_click_gb_t_union As New Dictionary(Of String, [Delegate])

        ' Joint types use the same pair of handlers as circuits, minus circuit management: rebuild
        ' the joints, then repaint.
        dic_tb_click_gb_t_union.Add("Click", New EventHandler(AddressOf crear_tlp_uniones))
        dic_tb_click_gb_t_union.Add("Click1", New EventHandler(AddressOf pintar_color_botones_uniones_desde_tipos_union))


        tlp_t_union = modulo_tlp.generar_tlp_completo_sin_acciones_gpt("1,3,4", 35, 11, 1, textos_consulta, 4, "tlp_t_union", 30, 12, textos_dato, dic_tb_click_gb_t_union)

        Me.gb_tipos_union.Controls.Add(tlp_t_union)

        'gb_tipos_union

        tb5 = modulo.buscar_tb_en_tlp(tlp_t_union)
        tb5.AccessibleName = textos_dato
        tb5.Tag = dic_tb_click_gb_t_union
        'agregar el über evento que también sirve para filtar
        RegistrarTextBox(tb5, AddressOf modulo_tlp.filtrar_botones2)
        AddHandler tb5.KeyDown, AddressOf TextBox_EnterPressed

        '###################################################################################################################
        '######
        '######   Taller campo
        '######
        '###################################################################################################################

        Dim tlp_taller_campo As New TableLayoutPanel

        textos_consulta = modulo.consulta_taller_campo(0)
        textos_dato = modulo.consulta_taller_campo(1)

        Dim dic_tb_click_gb_taller_campo As New Dictionary(Of String, [Delegate])

        ' Workshop/field buttons share the joint-type handlers, so either selection rebuilds and
        ' repaints the joints.
        dic_tb_click_gb_taller_campo.Add("Click", New EventHandler(AddressOf crear_tlp_uniones))
        dic_tb_click_gb_taller_campo.Add("Click1", New EventHandler(AddressOf pintar_color_botones_uniones_desde_tipos_union))


        tlp_taller_campo = modulo_tlp.generar_tlp_completo_sin_acciones_gpt("1,3,4", 35, 11, 1, textos_consulta, 3, "tlp_taller_campo", 15, 12, textos_dato, dic_tb_click_gb_taller_campo)

        Me.gb_taller_campo.Controls.Add(tlp_taller_campo)

        tb5 = modulo.buscar_tb_en_tlp(tlp_taller_campo)
        tb5.AccessibleName = textos_dato
        tb5.Tag = dic_tb_click_gb_taller_campo
        'agregar el über evento que también sirve para filtar
        RegistrarTextBox(tb5, AddressOf modulo_tlp.filtrar_botones2)
        AddHandler tb5.KeyDown, AddressOf TextBox_EnterPressed


        '###################################################################################################################
        '######
        '######   tlp weldingbook   #####
        '######
        '###################################################################################################################

        Dim tlp_weldingbook As New TableLayoutPanel
        ' A 4-column by 2-row panel. The two filter checkboxes go in row 0, columns 1 and 2, and
        ' the four report buttons fill row 1.
        tlp_weldingbook = modulo_tlp.crear_tlp(4, 2, "tlp_weldingbook", 0)

        Dim ck_solo_campo, ck_solvirel As New CheckBox
        ' Type code 6 yields a CheckBox here and code 5 a Button below, matching the variables
        ' they are assigned to.
        ck_solo_campo = modulo.crear_cuadro_herramienta(6, "ck_solo_campo", "Solo campo", 0, 1)
        ' Default filters for the welding book: field joints only on, Solvirel off.
        ck_solo_campo.Checked = True
        ck_solvirel = modulo.crear_cuadro_herramienta(6, "ck_solvirel", "Solvirel", 0, 1)
        ck_solvirel.Checked = False


        Dim bt_completo, bt_area, bt_reducido, bt_circuito As New Button

        ' All four buttons share generar_weldingbook. The distinct bt_wb_* names are what each
        ' sender carries to tell them apart.
        bt_completo = modulo.crear_cuadro_herramienta(5, "bt_wb_completo", "Completo", 0, 1)
        AddHandler bt_completo.Click, AddressOf generar_weldingbook
        bt_area = modulo.crear_cuadro_herramienta(5, "bt_wb_area", "Area", 1, 1)
        AddHandler bt_area.Click, AddressOf generar_weldingbook
        bt_reducido = modulo.crear_cuadro_herramienta(5, "bt_wb_reducido", "Reducido_iso", 2, 1)
        AddHandler bt_reducido.Click, AddressOf generar_weldingbook

        bt_circuito = modulo.crear_cuadro_herramienta(5, "bt_wb_circuito", "Circuito", 3, 1)
        AddHandler bt_circuito.Click, AddressOf generar_weldingbook


        tlp_weldingbook.Controls.Add(ck_solo_campo, 1, 0)
        tlp_weldingbook.Controls.Add(ck_solvirel, 2, 0)

        tlp_weldingbook.Controls.Add(bt_reducido, 0, 1)
        tlp_weldingbook.Controls.Add(bt_completo, 1, 1)
        tlp_weldingbook.Controls.Add(bt_area, 2, 1)
        tlp_weldingbook.Controls.Add(bt_circuito, 3, 1)


        gb_wb.Controls.Add(tlp_weldingbook)


        '###################################################################################################################
        '######
        '######   tlp buscar isometricos   #####
        '######
        '###################################################################################################################

        Dim tlpisometricos As New TableLayoutPanel

        tlpisometricos = modulo.cargar_tlp_iso()
        ' gb_buscar is emptied first, so the new panel is its only control.
        gb_buscar.Controls.Clear()
        gb_buscar.Controls.Add(tlpisometricos)

        Dim lbx As New ListBox
        ' Only the first ListBox is wired, because of Exit For. At this point textos_dato still
        ' holds the workshop/field data text and dic_tb_click is the END-types dictionary, so
        ' those are what this list box and the text box below receive.
        For Each ctl In modulo.ObtenerControles(Of ListBox)(tlpisometricos)
            lbx = ctl
            lbx.AccessibleName = textos_dato
            lbx.Tag = dic_tb_click

            ' Leaving the list runs buscar_area_isometrico1. The text box below runs
            ' buscar_area_isometrico on Enter instead.
            RegistrarListBox_leave(lbx, AddressOf Me.buscar_area_isometrico1)


            AddHandler lbx.Leave, AddressOf ListBox_leavePressed

            Exit For
        Next

        Dim tb_iso As New TextBox
        ' Likewise, only the first TextBox in the search panel is wired.
        For Each ctl In modulo.ObtenerControles(Of TextBox)(tlpisometricos)
            tb_iso = ctl
            tb_iso.AccessibleName = textos_dato
            tb_iso.Tag = dic_tb_click


            RegistrarTextBox(tb_iso, AddressOf buscar_area_isometrico)
            AddHandler tb_iso.KeyDown, AddressOf TextBox_EnterPressed

            Exit For
        Next


        '###################################################################################################################
        '######
        '######   tlp para remesas   #####
        '######
        '###################################################################################################################
        '

        Dim tlpremesas As New TableLayoutPanel

        tlpremesas = crear_tlp_remesas()

        ' Clearing first leaves the remesas panel as the group's only control.
        Me.gb_remesas.Controls.Clear()

        Me.gb_remesas.Controls.Add(tlpremesas)


        '###################################################################################################################
        '######
        '######   tlp para informes   #####
        '######
        '###################################################################################################################

        Dim tlp_informes As New TableLayoutPanel

        tlp_informes = crear_tlp_informes()
        ' Same clearing as above. cargar_informes is called only after the reports panel is inside
        ' gb_informes.
        Me.gb_informes.Controls.Clear()
        Me.gb_informes.Controls.Add(tlp_informes)
        cargar_informes()


        '###################################################################################################################
        '######
        '######   tlp para porcentaje end marcados   #####
        '######
        '###################################################################################################################

        Dim tlp_porcentaje_end As New TableLayoutPanel

        tlp_porcentaje_end = crear_tlp_porcentaje_end()


        ' Unlike remesas and informes, gb_porcentaje_end is not cleared before this panel is
        ' added.
        Me.gb_porcentaje_end.Controls.Add(tlp_porcentaje_end)

        ' The form is maximised last, after every group box has its panel.
        Me.WindowState = FormWindowState.Maximized
    End Sub
    '#############################################################################################


    '###    FIN CARGAR   END  
    '###############################################################################################

    Public Function crear_tlp_fila_0() As TableLayoutPanel
        ' Builds a 4-by-2 grid. Row 0 holds the labels %_Marc, %_Ensay, %_Liber and %_Rech, and
        ' row 1 holds an empty text box under each one, named txt_marcados, txt_ensayados,
        ' txt_liberados and txt_rechazados.
        Dim fun_form As New Funciones(Me.asunto_, Me._auth_id, Me.id_cliente_)
        Dim tlp_fila_0 As New TableLayoutPanel

        tlp_fila_0.Location = New System.Drawing.Point(1, 1)
        tlp_fila_0.Name = "tlp_fila_0"

        tlp_fila_0.ColumnCount = 4
        tlp_fila_0.RowCount = 2

        tlp_fila_0.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        tlp_fila_0.AutoSize = True
        tlp_fila_0.Tag = 0

        ' Percent sizes act as relative weights. Each column gets 1/4 = 0.25 and each row 1/2 =
        ' 0.5, so all columns and all rows share the space equally.
        For i As Integer = 0 To tlp_fila_0.ColumnCount - 1
            tlp_fila_0.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CSng(1.0 / tlp_fila_0.ColumnCount)))
        Next

        For i As Integer = 0 To tlp_fila_0.RowCount - 1
            tlp_fila_0.RowStyles.Add(New RowStyle(SizeType.Percent, CSng(1.0 / tlp_fila_0.RowCount)))
        Next

        tlp_fila_0.Dock = DockStyle.Fill

        Dim lb_1_marc, lb_2_ens, lb_3_lib, lb_4_rech As New Label

        ' Type code 4 yields a Label here, and code 2 a TextBox below, matching the variables they
        ' are assigned to.
        lb_1_marc = fun_form.crear_cuadro_herramienta(4, "lb_marcados", "%_Marc", 0, 1)
        tlp_fila_0.Controls.Add(lb_1_marc, 0, 0)

        lb_2_ens = fun_form.crear_cuadro_herramienta(4, "lb_ensayados", "%_Ensay", 0, 1)
        tlp_fila_0.Controls.Add(lb_2_ens, 1, 0)

        lb_3_lib = fun_form.crear_cuadro_herramienta(4, "lb_liberados", "%_Liber", 0, 1)
        tlp_fila_0.Controls.Add(lb_3_lib, 2, 0)

        lb_4_rech = fun_form.crear_cuadro_herramienta(4, "lb_rechazados", "%_Rech", 0, 1)
        tlp_fila_0.Controls.Add(lb_4_rech, 3, 0)

        Dim txt_1_marc, txt_2_ens, txt_3_lib, txt_4_rech As New TextBox

        txt_1_marc = fun_form.crear_cuadro_herramienta(2, "txt_marcados", "", 0, 1)
        tlp_fila_0.Controls.Add(txt_1_marc, 0, 1)

        txt_2_ens = fun_form.crear_cuadro_herramienta(2, "txt_ensayados", "", 0, 1)
        tlp_fila_0.Controls.Add(txt_2_ens, 1, 1)

        txt_3_lib = fun_form.crear_cuadro_herramienta(2, "txt_liberados", "", 0, 1)
        tlp_fila_0.Controls.Add(txt_3_lib, 2, 1)

        txt_4_rech = fun_form.crear_cuadro_herramienta(2, "txt_rechazados", "", 0, 1)
        tlp_fila_0.Controls.Add(txt_4_rech, 3, 1)

        Return tlp_fila_0
    End Function

    '##################################################################################################

    '######
    '######   INICIO  CARGAR   tlp isometricos 
    '######
    '################################################################


    Sub crear_tlp_isometricos(sender As Object, e As EventArgs)

        Dim fun_form As New Funciones(Me.asunto_, Me._auth_id, Me.id_cliente_)
        Dim fun_tlp As New Funciones_crear_tlp(Me.asunto_, Me._auth_id, Me.id_cliente_)
        Dim btn As New Button

        ' The assignment converts sender implicitly, so a sender that is not a Button raises
        ' InvalidCastException.
        btn = sender
        '#####################################################################
        '######
        '####### Borrar el posible tlp actual 

        Dim tlp_isometricos As New TableLayoutPanel

        ' Picking a new contract unit clears the dependent groups (drawings, spans, joints,
        ' progress) so nothing from the previous unit stays on screen. Only the first panel in
        ' each group is removed, and it is disposed after removal.
        For Each ctl In fun_form.ObtenerControles(Of TableLayoutPanel)(Me.gb_isometricos)
            tlp_isometricos = ctl
            Me.gb_isometricos.Controls.Remove(tlp_isometricos)
            tlp_isometricos.Dispose()
            Exit For
        Next

        Dim tlp_tramos As New TableLayoutPanel

        For Each ctl In fun_form.ObtenerControles(Of TableLayoutPanel)(Me.gb_tramos)

            tlp_tramos = ctl
            ' ResetText clears the group box caption. It happens only when a panel was found and
            ' removed, because the call is inside the loop.
            Me.gb_tramos.ResetText()
            Me.gb_tramos.Controls.Remove(tlp_tramos)
            tlp_tramos.Dispose()
            Exit For

        Next

        Dim tlp_uniones As New TableLayoutPanel

        For Each ctl In fun_form.ObtenerControles(Of TableLayoutPanel)(Me.gb_uniones)

            tlp_uniones = ctl
            Me.gb_uniones.ResetText()
            Me.gb_uniones.Controls.Remove(tlp_uniones)
            tlp_uniones.Dispose()
            Exit For

        Next
        '###################################################################################################################
        '######
        '######   Puntuación   ######
        '######
        '###################################################################################################################

        Dim tlp_marcados As New TableLayoutPanel

        ' The progress panel is cleared too, so the percentages of the previous unit do not
        ' remain.
        For Each ctl In fun_form.ObtenerControles(Of TableLayoutPanel)(Me.gb_avances_union)

            tlp_marcados = ctl

            Me.gb_avances_union.Controls.Remove(tlp_marcados)
            tlp_marcados.Dispose()
            Exit For

        Next
        '#########################################
        '#################################################################################
        '#################################################################################
        Dim id_padre, textos_consulta, textos_dato As String

        id_padre = ""
        textos_consulta = ""
        textos_dato = ""

        Dim gb_actual As New GroupBox

        ' gb_padre finds the group box that holds the clicked button. Only a button from
        ' gb_unidad_contrato fills the query texts; from any other group both stay empty, and the
        ' panel is built from empty texts.
        gb_actual = fun_form.gb_padre(btn)


        If gb_actual.Name = "gb_unidad_contrato" Then

            Dim tlp_unidad As New TableLayoutPanel

            Dim id_dato As Integer
            id_dato = -1
            ' The -1 is always overwritten here. Integer.Parse throws FormatException if the id
            ' that fun_form.id_dato derives from the button text is not a whole number.
            id_dato = Integer.Parse(fun_form.id_dato(btn.Text))

            textos_consulta = fun_form.texto_consulta_isometrico(Me.asunto_, id_dato, 0)

            textos_dato = fun_form.texto_consulta_isometrico(Me.asunto_, id_dato, 1)

        End If


        '########################################################
        '########################################################################
        '########################################################################


        Dim dic_tb_click_im As New Dictionary(Of String, [Delegate])


        ' A drawing click rebuilds the spans and joints, repaints, and refreshes the END
        ' percentages, which fill the groups that were cleared above.
        dic_tb_click_im.Add("Click", New EventHandler(AddressOf crear_tlp_tramos))
        dic_tb_click_im.Add("Click1", New EventHandler(AddressOf crear_tlp_uniones))
        dic_tb_click_im.Add("Click2", New EventHandler(AddressOf pintar_color_botones_uniones_desde_tipos_union))
        dic_tb_click_im.Add("Click3", New EventHandler(AddressOf valores_porcentaje_end))


        Dim tlp_consult_dato As New TableLayoutPanel

        tlp_consult_dato = fun_tlp.generar_tlp_completo_sin_acciones_gpt("1,3,4", 35, 11, 1, textos_consulta, 1, "tlp_isometricos", 30, 16, textos_dato, dic_tb_click_im)

        Dim tb5 As New TextBox

        ' The new drawing search box gets the same data text, dictionary Tag and double Enter
        ' wiring as the search boxes in carga_inicial.
        tb5 = fun_form.buscar_tb_en_tlp(tlp_consult_dato)
        tb5.AccessibleName = textos_dato
        tb5.Tag = dic_tb_click_im
        'agregar el über evento que también sirve para filtar
        RegistrarTextBox(tb5, AddressOf fun_tlp.filtrar_botones2)
        AddHandler tb5.KeyDown, AddressOf TextBox_EnterPressed


        Me.gb_isometricos.Controls.Add(tlp_consult_dato)

        Dim tlp_botones As New TableLayoutPanel

        ' Buttons of the MAS-tagged panel open drawing management. Each call wires the panel it
        ' has just built, since the previous panel in gb_isometricos was disposed above.
        For Each ctl In fun_form.ObtenerControles(Of TableLayoutPanel)(Me.gb_isometricos)

            If ctl.Tag = "MAS" Then
                tlp_botones = ctl
            End If
        Next

        For Each ctl In fun_form.ObtenerControles(Of Button)(tlp_botones)
            Dim bt As New Button
            bt = ctl
            AddHandler bt.Click, AddressOf abrir_gestion_isometricos
        Next

        '############################################################################################################################################

    End Sub

    '########################################################################################################################
    '######
    '######  FIN  CARGAR tlp isometricos  
    '######
    '########################################################################################

End Class
