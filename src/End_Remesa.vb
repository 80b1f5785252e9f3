' Builds and runs a Windows Forms screen for test batches (remesas) of one matter. Load clears the
' form, composes a root grid of toolbar buttons, batch date, laboratory and window editors, a
' batch search box and a report panel, then rebinds the report and batch autocomplete boxes.
' Handlers find the controls they need by Name through Funciones.ObtenerControles, so the names
' the builders set are what links the parts. A batch chosen in the id_end_remesa box fires
' actualizar_datos_remesa, which refills the editors and rebuilds the pivot grid from
' ConsultaRemesa's dynamic SQL. Other handlers read that grid's selection to remove tests, record
' report results or move tests between batches.
Imports System.Globalization
Public Class End_Remesa
    Inherits System.Windows.Forms.Form

    'definimos variables del formulario 
    Public _id_cliente As String
    ''' <summary>
    ''' Concatenated into the SQL text of the matter-scoped queries built here and passed to each
    ''' Funciones, Ensayos and Formatos_Excel instance, so it must be set before the form is shown.
    ''' </summary>
    Public _asunto As Integer 'tomaremos el id_asunto del formulario principal
    ''' <summary>
    ''' Written as e_crear or e_eliminar in the writes this form issues directly. The batch delete
    ''' statement concatenates it unquoted, so it has to be plain numeric text.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' Checked through PermissionGuard before the report form and the change-batch form open, and
    ''' passed on to those forms together with _permisos_cptcn.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList

    Public _ruta As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    ''' <summary>
    ''' Text shown in the batch selector box. The code expects an id part that id_dato can extract
    ''' and, after the first space, the batch code, which crear_tlp_remesas checks with
    ''' existe_end_remesa before it places the breakdown grid. The GotFocus handler writes this text
    ''' back into the box.
    ''' </summary>
    Public texto_remesa As String
    ''' <summary>
    ''' Position in the list cycled by boton_opciones_MouseWheel.
    ''' </summary>
    Public orden As Integer = 0
    ''' <summary>
    ''' Starts at -1. Once informe_end has sent a union back to production it stores that union id
    ''' here, and while the value is non-negative later rejections on this form no longer ask the
    ''' production question.
    ''' </summary>
    Public repetir_produccion As Integer = -1
    Public todosEmpleados As List(Of String)
    ''' <summary>
    ''' Overwritten on every selector rebind with the id/code pairs of live batches or reports, and
    ''' handed to the Empleado helper built in the same call. On load the order is build,
    ''' cargar_informes, then cargar_remesas, so batches are left in it.
    ''' </summary>
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = "" 'donde almacenaremos la cadena de busqueda sobre los inputs clientes
    ''' <summary>
    ''' Load rebuilds the whole form content, then cargar_informes and cargar_remesas rebind both
    ''' autocomplete boxes against freshly read lists.
    ''' </summary>
    Private Sub End_Remesa_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente) ' funciones que continen los metodos

        'definimos los variables de los paneles a usar en el formulario
        Dim tlp_remesas As New TableLayoutPanel

        ' Removes every control already on the form, so only the panel built below remains.
        Me.Controls.Clear()
        ' The matter name read here is used only for the window title.
        Dim nombre_asunto As String = funcion.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Me.Text = "Remesas Laboratorio Asunto " & nombre_asunto

        tlp_remesas = crear_tlp_remesas()
        Me.Controls.Add(tlp_remesas)


        ' Makes sure the batch folder exists each time the form loads; _ruta keeps the path that
        ' crear_directorio returns.
        _ruta = crear_directorio("C:\Solvirel_dodom\Control_Calidad\Remesas\")

        ' The two loops below pick the live controls that the builder named id_end_remesa and
        ' lbx_remesa. cargar_remesas removes and disposes whatever it is given, so it must receive
        ' these exact instances.
        Dim txtb_id_remesa As New TextBox
        Dim lbx_remesa As New ListBox

        For Each txtb As TextBox In funcion.ObtenerControles(Of TextBox)(tlp_remesas)
            If txtb.Name = "id_end_remesa" Then
                txtb_id_remesa = txtb
                Exit For
            End If
        Next
        For Each lst As ListBox In funcion.ObtenerControles(Of ListBox)(tlp_remesas)
            If lst.Name = "lbx_remesa" Then
                lbx_remesa = lst
                Exit For
            End If
        Next
        ' cargar_informes and cargar_remesas find tlp_informes and tlp_seleccionar_remesas by
        ' searching Me. They have to run after tlp_remesas has been added to the form.
        cargar_informes()
        ' The rebind writes the box's current text (texto_remesa) into the new box after the
        ' handlers are attached, so the reload chain runs once and fills the editors.
        cargar_remesas(txtb_id_remesa, lbx_remesa)


    End Sub
    ''' <summary>
    ''' Creates the folder when it does not exist; Directory.CreateDirectory also creates any absent
    ''' parent folders. It returns the given path with one backslash appended, whatever the path
    ''' already ends with.
    ''' </summary>
    Private Function crear_directorio(ruta As String) As String

        If Not System.IO.Directory.Exists(ruta) Then
            System.IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"

    End Function
    ''' <summary>
    ''' Builds the 11-column, 10-row root panel. Row 0 holds toolbar buttons in columns 0–5. Rows
    ''' 1–5 hold the batch selector, the change-batch button, the date, lab and window editors and
    ''' the list-action group. Rows 6–9 host the breakdown grid across ten columns, and the report
    ''' panel fills columns 6–10 of rows 0–5. Handlers are wired and the first grid query runs here,
    ''' so _asunto and texto_remesa must be set beforehand.
    ''' </summary>
    Public Function crear_tlp_remesas() As TableLayoutPanel
        'definimos nuestro objeto funciones
        Dim fcn As New Funciones(_asunto, _auth_id, _id_cliente) 'funciones
        Dim tlp_remesas As New TableLayoutPanel

        tlp_remesas.Location = New Point(1, 1)
        tlp_remesas.Name = "tlp_remesas"
        tlp_remesas.ColumnCount = 11
        tlp_remesas.RowCount = 10
        tlp_remesas.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_remesas.AutoSize = True
        tlp_remesas.Tag = 0

        For i = 0 To tlp_remesas.ColumnCount - 1 '
            ' Percent sizes act as relative weights, so eleven equal values of 1/11 share the
            ' width evenly.
            tlp_remesas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_remesas.ColumnCount))
        Next
        For i = 0 To tlp_remesas.RowCount - 1 '
            ' Rows 1–5 are fixed at 30 pixels. The other five rows (row 0 and rows 6–9) each get a
            ' weight of 1/(10−5) = 0.2 of the height left over.
            If (i > 0) And (i < 6) Then
                tlp_remesas.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp_remesas.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / (tlp_remesas.RowCount - 5)))
            End If

        Next

        tlp_remesas.Dock = DockStyle.Fill

        Dim bt_remesa As New Button
        ' Judging by the variable each result is assigned to in this class,
        ' crear_cuadro_herramienta's first argument selects the control kind: 5 for buttons, 4 for
        ' labels, 3 for date pickers, 2 for text boxes and 1 for combo boxes.
        bt_remesa = fcn.crear_cuadro_herramienta(5, "bt_remesa", "", 0, 1)
        bt_remesa.Dock = DockStyle.Fill
        Dim namimage As String

        namimage = "mas1"
        ' The image is looked up by key in the project resources. An unknown key gives Nothing and
        ' the button keeps no background image.
        bt_remesa.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_remesa.BackgroundImageLayout = ImageLayout.Zoom
        bt_remesa.TextImageRelation = TextImageRelation.ImageAboveText

        ' Opens the batch creation dialog; a created batch is then added to the selector's
        ' suggestions.
        AddHandler bt_remesa.Click, AddressOf nueva_remesa

        Dim crear_remesa As New ToolTip
        crear_remesa.SetToolTip(bt_remesa, "crear una remesa")
        tlp_remesas.Controls.Add(bt_remesa, 0, 0)

        Dim bt_remesa_buscar As New Button
        bt_remesa_buscar = fcn.crear_cuadro_herramienta(5, "bt_remesa_buscar", "", 0, 1)
        bt_remesa_buscar.Dock = DockStyle.Fill

        namimage = "menos1"
        bt_remesa_buscar.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_remesa_buscar.BackgroundImageLayout = ImageLayout.Zoom
        bt_remesa_buscar.TextImageRelation = TextImageRelation.ImageAboveText

        ' Despite the variable name and its "Listar remesa" tooltip, this button soft-deletes the
        ' selected batch through eliminar_remesa.
        AddHandler bt_remesa_buscar.Click, AddressOf eliminar_remesa

        crear_remesa.SetToolTip(bt_remesa_buscar, "Listar remesa")
        tlp_remesas.Controls.Add(bt_remesa_buscar, 1, 0)

        Dim bt_remesa_actualizar As New Button
        bt_remesa_actualizar = fcn.crear_cuadro_herramienta(5, "bt_remesa_actualizar", "", 0, 1)
        bt_remesa_actualizar.Dock = DockStyle.Fill

        namimage = "actualizar1"
        bt_remesa_actualizar.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_remesa_actualizar.BackgroundImageLayout = ImageLayout.Zoom
        bt_remesa_actualizar.TextImageRelation = TextImageRelation.ImageAboveText

        AddHandler bt_remesa_actualizar.Click, AddressOf actualizar_remesa

        crear_remesa.SetToolTip(bt_remesa_actualizar, "actualizar datos remesa")
        tlp_remesas.Controls.Add(bt_remesa_actualizar, 2, 0)

        Dim valor As Integer = 65
        ' The same value, 65, goes to this GestorDocumental instance and is the fourth argument of
        ' the spreadsheet and viewer buttons. The viewer click is served by this instance, and the
        ' handler keeps it reachable after the method returns.
        Dim nueva_instancia As New GestorDocumental(_asunto, _auth_id, _id_cliente, valor)


        Dim bt_remesa_pdf As New Button
        bt_remesa_pdf = fcn.crear_cuadro_herramienta(5, "bt_remesa_pdf", "", valor, 1)
        bt_remesa_pdf.Dock = DockStyle.Fill

        namimage = "excel"
        bt_remesa_pdf.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_remesa_pdf.BackgroundImageLayout = ImageLayout.Zoom
        bt_remesa_pdf.TextImageRelation = TextImageRelation.ImageAboveText

        ' Generates the spreadsheet of the selected batch, detail plus per-union summary, through
        ' subir_documento_remesa.
        AddHandler bt_remesa_pdf.Click, AddressOf subir_documento_remesa

        crear_remesa.SetToolTip(bt_remesa_pdf, "crear documento en formato excel")
        tlp_remesas.Controls.Add(bt_remesa_pdf, 3, 0)

        Dim bt_remesa_visor As New Button
        bt_remesa_visor = fcn.crear_cuadro_herramienta(5, "bt_remesa_visor", "", valor, 1)
        bt_remesa_visor.Dock = DockStyle.Fill

        namimage = "ojo"
        bt_remesa_visor.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_remesa_visor.BackgroundImageLayout = ImageLayout.Zoom
        bt_remesa_visor.TextImageRelation = TextImageRelation.ImageAboveText

        AddHandler bt_remesa_visor.Click, AddressOf nueva_instancia.ver_documento

        crear_remesa.SetToolTip(bt_remesa_visor, "ver documento")
        tlp_remesas.Controls.Add(bt_remesa_visor, 4, 0)

        Dim bt_enviar_email As New Button
        bt_enviar_email = fcn.crear_cuadro_herramienta(5, "bt_enviar_email", "", 0, 1)
        bt_enviar_email.Dock = DockStyle.Fill

        namimage = "email"
        bt_enviar_email.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_enviar_email.BackgroundImageLayout = ImageLayout.Zoom
        bt_enviar_email.TextImageRelation = TextImageRelation.ImageAboveText

        crear_remesa.SetToolTip(bt_enviar_email, "generar excel y enviar por email")

        tlp_remesas.Controls.Add(bt_enviar_email, 5, 0)

        Dim bt_cambiar_de_remesa As New Button
        bt_cambiar_de_remesa = fcn.crear_cuadro_herramienta(5, "bt_cambiar_de_remesa", "", 0, 1)
        bt_cambiar_de_remesa.Dock = DockStyle.Fill
        namimage = "duplicar"
        bt_cambiar_de_remesa.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_cambiar_de_remesa.BackgroundImageLayout = ImageLayout.Zoom
        bt_cambiar_de_remesa.TextImageRelation = TextImageRelation.ImageAboveText

        AddHandler bt_cambiar_de_remesa.Click, AddressOf abrir_cambiar_remesa

        crear_remesa.SetToolTip(bt_cambiar_de_remesa, "cambia los ensayos seleccionados de remesa")

        ' The change-batch button sits in column 2 and spans rows 1–5, next to the selector group
        ' in columns 0–1.
        tlp_remesas.Controls.Add(bt_cambiar_de_remesa, 2, 1)
        tlp_remesas.SetRowSpan(bt_cambiar_de_remesa, 5)


        Dim lb_fecha_remesa As New Label
        lb_fecha_remesa = fcn.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tlp_remesas.Controls.Add(lb_fecha_remesa, 3, 1)

        Dim dtp_remesa As New DateTimePicker
        dtp_remesa = fcn.crear_cuadro_herramienta(3, "dtp_remesa", "", 1, 1)
        tlp_remesas.Controls.Add(dtp_remesa, 4, 1)

        Dim lb_laboratorio As New Label
        lb_laboratorio = fcn.crear_cuadro_herramienta(4, "lb_laboratorio", "LAB", 0, 1)
        tlp_remesas.Controls.Add(lb_laboratorio, 3, 2)

        Dim lb_ventana As New Label
        lb_ventana = fcn.crear_cuadro_herramienta(4, "lb_ventana", "VENTANA", 0, 1)
        tlp_remesas.Controls.Add(lb_ventana, 3, 3)

        Dim cb_laboratorio As New ComboBox
        cb_laboratorio = fcn.crear_cuadro_herramienta(1, "cb_laboratorio", "", 0, 1)
        Dim dt_lab As New DataTable
        dt_lab = fcn.Consulta_datatable("SELECT * FROM gstpr_calidad_laboratorios")
        ' The combo shows laboratorio and carries id_laboratorio as its value.
        ' actualizar_datos_remesa selects by that id, and actualizar_remesa reads it back through
        ' SelectedValue.
        fcn.cargar_combobox2(cb_laboratorio, dt_lab, "laboratorio", "id_laboratorio")
        tlp_remesas.Controls.Add(cb_laboratorio, 4, 2)
        tlp_remesas.SetColumnSpan(cb_laboratorio, 2)

        Dim cb_ventana As New ComboBox
        cb_ventana = fcn.crear_cuadro_herramienta(1, "cb_ventana", "", 0, 1)
        Dim dt_ventana As New DataTable
        dt_ventana = fcn.Consulta_datatable("SELECT * FROM gstpr_wm_end_ventanas")
        ' Same pattern for the window list: ventana_end is shown, and id_ventana_end is the value
        ' compared against characteristic 88 when saving.
        fcn.cargar_combobox2(cb_ventana, dt_ventana, "ventana_end", "id_ventana_end")
        tlp_remesas.Controls.Add(cb_ventana, 4, 3)
        tlp_remesas.SetColumnSpan(cb_ventana, 2)


        Dim gb_seleccionar_remesas As New GroupBox
        gb_seleccionar_remesas = fcn.crear_groupbox_generico("gb_seleccionar_remesas", "", "0")
        Dim tlp_seleccionar_remesas As New TableLayoutPanel
        ' One-column, two-row panel. Row 0 is a fixed 30-pixel row for the search box, and row 1
        ' takes the remaining height for the suggestion list.
        tlp_seleccionar_remesas = fcn.crear_tlp(1, 2, "tlp_seleccionar_remesas", 0)
        tlp_seleccionar_remesas.RowStyles.Clear()

        For i = 0 To tlp_seleccionar_remesas.RowCount - 1 '
            If i = 0 Then
                tlp_seleccionar_remesas.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp_seleccionar_remesas.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            End If

        Next

        Dim id_end_remesa As New TextBox
        Dim lbx_remesa As New ListBox

        id_end_remesa = fcn.crear_cuadro_herramienta(2, "id_end_remesa", "", 0, 1)
        ' The text is set before any handler is attached, so building the form does not trigger a
        ' reload through actualizar_datos_remesa.
        id_end_remesa.Text = texto_remesa

        id_end_remesa.Font = New Font("arial", 15, FontStyle.Bold)
        tlp_seleccionar_remesas.Controls.Add(id_end_remesa, 0, 0)

        lbx_remesa.Name = "lbx_remesa"
        lbx_remesa.Dock = DockStyle.Fill
        ' The list starts hidden. Its KeyUp goes to the Empleado helper, which works over the same
        ' id/code list as the box.
        lbx_remesa.Visible = False
        tlp_seleccionar_remesas.Controls.Add(lbx_remesa, 0, 1)

        gb_seleccionar_remesas.Controls.Add(tlp_seleccionar_remesas)

        tlp_remesas.Controls.Add(gb_seleccionar_remesas, 0, 1)
        tlp_remesas.SetColumnSpan(gb_seleccionar_remesas, 2)
        tlp_remesas.SetRowSpan(gb_seleccionar_remesas, 5)

        ' Only live batches of this matter (f_eliminar IS NULL) are offered, each as an id and
        ' code pair for the autocomplete helper.
        Dim consulta_datos As String = "SELECT id_end_remesa as id, cod_end_remesa as cod FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = fcn.consulta_lista_string(consulta_datos) 'todos_empleados

        Dim instra_emp As New Empleado(_asunto.ToString, todos_datos, Now)

        AddHandler id_end_remesa.TextChanged, AddressOf instra_emp.tb_TextChanged
        ' Handlers run in the order they were added, so the Empleado helper sees each change
        ' before actualizar_datos_remesa reloads the editors and grid.
        AddHandler id_end_remesa.TextChanged, AddressOf actualizar_datos_remesa

        AddHandler id_end_remesa.Click, AddressOf instra_emp.input_Click
        AddHandler lbx_remesa.KeyUp, AddressOf instra_emp.lista_autocomplete_KeyUp


        Dim existe_end_remesa As Boolean = False
        ' The breakdown grid is placed only when the word after the first space names an existing
        ' batch. For example, "7) ABC" splits into "7)" and "ABC", and existe_end_remesa is asked
        ' about "ABC" with -1. Text without a space leaves the grid out.
        If texto_remesa.Split(" "c).Count > 1 Then
            existe_end_remesa = fcn.existe_end_remesa(texto_remesa.Split(" "c)(1), -1)
        End If
        Dim dtg_desglose_remesa As New DataGridView
        Dim dt_endplantilla As New DataTable
        If existe_end_remesa Then
            ' The grid query uses the id part of the box text, which at this point equals
            ' texto_remesa.
            dt_endplantilla = fcn.Consulta_datatable(ConsultaRemesa(_asunto, fcn.id_dato(id_end_remesa.Text)))
            dtg_desglose_remesa = fcn.crear_datagridview(dt_endplantilla, "dtg_desglose_remesa", 2, 0)
            ' Row 6, spanning ten columns and four rows, is the slot that actualizar_datos_remesa
            ' later clears and refills.
            tlp_remesas.Controls.Add(dtg_desglose_remesa, 0, 6)
            tlp_remesas.SetColumnSpan(dtg_desglose_remesa, 10)
            tlp_remesas.SetRowSpan(dtg_desglose_remesa, 4)

        End If

        Dim tlp_informes As New TableLayoutPanel
        tlp_informes = crear_informes_en_remesas()
        tlp_remesas.Controls.Add(tlp_informes, 6, 0)
        tlp_remesas.SetColumnSpan(tlp_informes, 5)
        tlp_remesas.SetRowSpan(tlp_informes, 6)

        Dim gb_desglose_button = New System.Windows.Forms.GroupBox
        gb_desglose_button.Name = "gb_desglose_button"
        gb_desglose_button.Text = "Acciones sobre Listado"
        gb_desglose_button.Tag = "0"
        gb_desglose_button.Margin = New Padding(3)
        gb_desglose_button.FlatStyle = FlatStyle.Standard
        gb_desglose_button.Dock = DockStyle.Fill

        Dim tlp_desglose_button As New TableLayoutPanel
        ' The grid action strip (remove tests, history export, item codes) sits in columns 3–4 of
        ' rows 4–5, under the lab and window editors.
        tlp_desglose_button = tlp_desglose_button_remesa()

        gb_desglose_button.Controls.Add(tlp_desglose_button)
        tlp_remesas.Controls.Add(gb_desglose_button, 3, 4)
        tlp_remesas.SetColumnSpan(gb_desglose_button, 2)
        tlp_remesas.SetRowSpan(gb_desglose_button, 2)

        Return tlp_remesas

    End Function
    ''' <summary>
    ''' Rebinds the batch selector. The given box and list are taken out of tlp_seleccionar_remesas
    ''' and disposed, which drops every handler on them. New controls with the same names take rows
    ''' 0 and 1, with a fresh Empleado helper over a newly read list of live batches. The old box's
    ''' text is written back last, after the handlers are attached, so the reload chain runs on the
    ''' new box. The panel is found by searching the form, so the root panel must already be on it.
    ''' </summary>
    Public Sub cargar_remesas(txtb As TextBox, lstbx As ListBox)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fecha As String = ""
        ' Saves the box text so it can be restored after the rebuild; an empty box restores
        ' nothing.
        If (txtb.TextLength > 0) Then
            fecha = txtb.Text
        End If

        Dim tlp_seleccionar_remesas As New TableLayoutPanel

        For Each tlp As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If tlp.Name = "tlp_seleccionar_remesas" Then
                tlp_seleccionar_remesas = tlp
                Exit For
            End If
        Next

        ' The old controls are removed and disposed so that later lookups by name find only the
        ' new ones.
        tlp_seleccionar_remesas.Controls.Remove(txtb)
        tlp_seleccionar_remesas.Controls.Remove(lstbx)
        txtb.Dispose()
        lstbx.Dispose()

        Dim id_end_remesa As New TextBox

        id_end_remesa = funciones.crear_cuadro_herramienta(2, "id_end_remesa", "", 0, 1)
        id_end_remesa.Font = New Font("arial", 15, FontStyle.Bold)
        id_end_remesa.Text = texto_remesa
        tlp_seleccionar_remesas.Controls.Add(id_end_remesa, 0, 0)


        Dim lbx_remesa As New ListBox
        lbx_remesa.Name = "lbx_remesa"
        lbx_remesa.Dock = DockStyle.Fill
        lbx_remesa.Visible = False
        tlp_seleccionar_remesas.Controls.Add(lbx_remesa, 0, 1)

        ' Re-read on each rebind, so batches created, renamed or deleted since the last call show
        ' up correctly in the suggestions.
        Dim consulta_datos As String = "SELECT id_end_remesa as id, cod_end_remesa as cod FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = funciones.consulta_lista_string(consulta_datos) 'todos_empleados

        Dim instra_emp As New Empleado(_asunto.ToString, todos_datos, Now)

        AddHandler id_end_remesa.TextChanged, AddressOf instra_emp.tb_TextChanged
        AddHandler id_end_remesa.TextChanged, AddressOf actualizar_datos_remesa

        AddHandler id_end_remesa.Click, AddressOf instra_emp.input_Click
        AddHandler lbx_remesa.KeyUp, AddressOf instra_emp.lista_autocomplete_KeyUp

        ' ResetText clears the texto_remesa set above, and the next assignment puts the saved text
        ' back. Each change raises TextChanged with the new handlers attached, but only text
        ' holding ")" with a numeric id reloads the editors.
        id_end_remesa.ResetText()
        id_end_remesa.Text = fecha

    End Sub
    ''' <summary>
    ''' Wheel handler that cycles a button through the rows of the SQL query held in its Tag.
    ''' Scrolling up (Delta &gt; 0) steps back and wraps from the first row to the last; scrolling
    ''' down steps forward and wraps from the last row to the first. The orden field is shared by
    ''' every button using this handler, so an index left over from a longer list is reset to row 0.
    ''' The part of each row after the first ")" is drawn as the background image, and the button
    ''' text is made transparent. An empty result leaves the button unchanged.
    ''' </summary>
    Public Sub boton_opciones_MouseWheel(sender As System.Object, e As System.Windows.Forms.MouseEventArgs)
        Dim func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_cambio_laboratorio As Button

        bt_cambio_laboratorio = sender
        Dim lista_lab As List(Of String) = func.consulta_lista_string(bt_cambio_laboratorio.Tag)

        If lista_lab.Count <> 0 Then
            If e.Delta > 0 Then
                orden = orden - 1
                ' Example with three rows: orden 0 becomes -1 and wraps to 2, so the third row is
                ' shown; the next step up goes from 2 to 1.
                orden = IIf(orden < 0, lista_lab.Count - 1, orden)

                ' Reached only when orden, shared with other buttons, was already past the end of
                ' this list. The first row is shown and orden restarts at 0.
                If orden > lista_lab.Count - 1 Then
                    bt_cambio_laboratorio.Text = lista_lab(0)
                    ' Split(")")(1) is the segment between the first and second ")"; for example
                    ' "4) Lab A" gives " Lab A", which is rendered as the image.
                    Dim s_texto_lab As String = bt_cambio_laboratorio.Text.Split(")"c)(1)
                    Dim texto_carga_lab As Bitmap = func.convertir_texto_imagen(s_texto_lab, 0, 20)
                    bt_cambio_laboratorio.BackgroundImage = texto_carga_lab
                    bt_cambio_laboratorio.BackgroundImageLayout = ImageLayout.Center
                    bt_cambio_laboratorio.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_cambio_laboratorio.ForeColor = Color.Transparent
                    bt_cambio_laboratorio.TextAlign = ContentAlignment.BottomLeft
                    orden = 0
                    Return
                End If
                bt_cambio_laboratorio.Text = lista_lab(orden)
                Dim s_texto_lab_2_ As String = bt_cambio_laboratorio.Text.Split(")"c)(1)
                Dim texto_carga_lab_2_ As Bitmap = func.convertir_texto_imagen(s_texto_lab_2_, 0, 20)
                bt_cambio_laboratorio.BackgroundImage = texto_carga_lab_2_
                bt_cambio_laboratorio.BackgroundImageLayout = ImageLayout.Center
                bt_cambio_laboratorio.TextImageRelation = TextImageRelation.ImageAboveText
                bt_cambio_laboratorio.ForeColor = Color.Transparent
                bt_cambio_laboratorio.TextAlign = ContentAlignment.BottomLeft
                Exit Sub
            Else
                orden = orden + 1
                ' Stepping forward from the last row, for example orden 2 with three rows, gives
                ' 3, which the check below turns back into row 0.
                orden = IIf(orden < 0, lista_lab.Count - 1, orden)
                If orden > lista_lab.Count - 1 Then
                    bt_cambio_laboratorio.Text = lista_lab(0)
                    Dim s_texto_lab_3_ As String = bt_cambio_laboratorio.Text.Split(")"c)(1)
                    Dim texto_carga_lab_3_ As Bitmap = func.convertir_texto_imagen(s_texto_lab_3_, 0, 20)
                    bt_cambio_laboratorio.BackgroundImage = texto_carga_lab_3_
                    bt_cambio_laboratorio.BackgroundImageLayout = ImageLayout.Center
                    bt_cambio_laboratorio.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_cambio_laboratorio.ForeColor = Color.Transparent
                    bt_cambio_laboratorio.TextAlign = ContentAlignment.BottomLeft

                    orden = 0
                    Exit Sub
                End If
                bt_cambio_laboratorio.Text = lista_lab(orden)
                Dim s_texto_lab_4_ As String = bt_cambio_laboratorio.Text.Split(")"c)(1)
                Dim texto_carga_lab_4_ As Bitmap = func.convertir_texto_imagen(s_texto_lab_4_, 0, 20)
                bt_cambio_laboratorio.BackgroundImage = texto_carga_lab_4_
                bt_cambio_laboratorio.BackgroundImageLayout = ImageLayout.Center
                bt_cambio_laboratorio.TextImageRelation = TextImageRelation.ImageAboveText
                bt_cambio_laboratorio.ForeColor = Color.Transparent
                bt_cambio_laboratorio.TextAlign = ContentAlignment.BottomLeft
                Exit Sub
            End If
        End If

    End Sub
    ''' <summary>
    ''' Runs on every text change of the batch box and reloads only when the text contains ")" and
    ''' its id_dato part is numeric. It copies the batch's Laboratorio, Fecha_end and Ventana values
    ''' from datos_end_remesa into the combo boxes and the date picker. It then removes the current
    ''' breakdown grid and adds a rebuilt one only when the batch still has live test links, so a
    ''' batch emptied of tests shows no grid. Layout is suspended for the whole refresh so the root
    ''' panel lays out once.
    ''' </summary>
    Public Sub actualizar_datos_remesa(sender As TextBox, e As EventArgs)
        Me.SuspendLayout()
        Dim fcn As New Funciones(_asunto, _auth_id, _id_cliente) 'funciones
        Dim txtb_id_remesa As New TextBox
        txtb_id_remesa = sender
        If txtb_id_remesa.Text.Contains(")") = True Then

            ' Text that contains ")" but has a non-numeric id part is ignored, so typing in the
            ' box leaves the editors as they are.
            Dim id_end_remesa As String = fcn.id_dato(txtb_id_remesa.Text)

            If IsNumeric(id_end_remesa) = True Then
                Dim datos_remesa As New Hashtable
                datos_remesa = fcn.datos_end_remesa(CInt(id_end_remesa))

                Dim fecha_str As String = ""

                ' -1 remains when datos_end_remesa has no entry for that key.
                Dim cb_laboratorio As Integer = -1
                Dim cb_ventana As Integer = -1


                For Each par_clave_valor_modulo As DictionaryEntry In datos_remesa
                    If par_clave_valor_modulo.Key = "Laboratorio" Then
                        cb_laboratorio = par_clave_valor_modulo.Value
                    ElseIf par_clave_valor_modulo.Key = "Fecha_end" Then
                        ' FormatearFechaCaracteristicaRemesa turns the stored date, in whatever
                        ' form it was saved, into dd-MM-yyyy, or into empty text when it cannot be
                        ' read. The picker parse below relies on exactly that pattern.
                        fecha_str = FormatearFechaCaracteristicaRemesa(par_clave_valor_modulo.Value)
                    ElseIf par_clave_valor_modulo.Key = "Ventana" Then
                        cb_ventana = par_clave_valor_modulo.Value
                    End If
                Next

                Dim tlp_remesas As New TableLayoutPanel
                For Each tlp As TableLayoutPanel In fcn.ObtenerControles(Of TableLayoutPanel)(Me)
                    If tlp.Name = "tlp_remesas" Then
                        tlp_remesas = tlp
                    End If
                Next
                For Each txtb As DateTimePicker In fcn.ObtenerControles(Of DateTimePicker)(tlp_remesas)
                    If txtb.Name = "dtp_remesa" Then
                        Dim txtb_fecha_remesa As New DateTimePicker
                        txtb_fecha_remesa = txtb
                        ' The picker is reset first and receives the stored date only when it
                        ' parses as dd-MM-yyyy. A batch without a readable date therefore keeps
                        ' the reset value rather than the previous batch's date.
                        txtb_fecha_remesa.ResetText()
                        Dim fechaDateTime As Date
                        If fecha_str <> "" Then
                            If Date.TryParseExact(fecha_str, "dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fechaDateTime) Then
                                txtb_fecha_remesa.Value = fechaDateTime
                            End If
                        End If

                    End If

                Next

                For Each cb As ComboBox In fcn.ObtenerControles(Of ComboBox)(tlp_remesas)
                    If cb.Name = "cb_laboratorio" Then
                        Dim cb_laboratorio_end As New ComboBox
                        cb_laboratorio_end = cb
                        cb_laboratorio_end.SelectedIndex = -1
                        cb_laboratorio_end.SelectedValue = cb_laboratorio

                    End If
                Next

                For Each cb As ComboBox In fcn.ObtenerControles(Of ComboBox)(tlp_remesas)
                    If cb.Name = "cb_ventana" Then
                        Dim cb_ventana_end As New ComboBox
                        cb_ventana_end = cb
                        cb_ventana_end.SelectedIndex = -1
                        cb_ventana_end.SelectedValue = cb_ventana
                    End If
                Next
                Dim tlp_desglose_remesa As New TableLayoutPanel
                Dim dtg_desglose_remesa As New DataGridView
                For Each dtg As DataGridView In fcn.ObtenerControles(Of DataGridView)(tlp_remesas)
                    If dtg.Name = "dtg_desglose_remesa" Then
                        dtg_desglose_remesa = dtg
                        ' The old grid is taken off the panel before the probe below, so a batch
                        ' without tests leaves rows 6–9 empty.
                        tlp_remesas.Controls.Remove(dtg_desglose_remesa)
                    End If
                Next

                Dim dt_endplantilla As New DataTable
                ' Existence probe: lists the distinct test codes of the batch's live links.
                ' ConsultaRemesa uses the same subquery to create its pivot columns, so zero rows
                ' means there would be no test column to show.
                dt_endplantilla = fcn.Consulta_datatable("SET @id_end_remesa = " & id_end_remesa & ";  SELECT DISTINCT e.cod_end FROM gstpr_wm_end_requeridos_r_i as ri 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_end_requerido=ri.id_end_requerido and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end WHERE ri.id_end_remesa= @id_end_remesa AND ri.f_eliminar IS NULL ORDER BY e.orden ASC")
                If dt_endplantilla.Rows.Count <> 0 Then

                    dt_endplantilla = New DataTable
                    dt_endplantilla = fcn.Consulta_datatable(ConsultaRemesa(_asunto, fcn.id_dato(id_end_remesa)))

                    ' The new grid gets the same name and cell as the one built at load, so every
                    ' handler that searches for dtg_desglose_remesa finds it.
                    dtg_desglose_remesa = fcn.crear_datagridview(dt_endplantilla, "dtg_desglose_remesa", 2, 0)
                    tlp_remesas.Controls.Add(dtg_desglose_remesa, 0, 6)
                    tlp_remesas.SetColumnSpan(dtg_desglose_remesa, 10)
                    tlp_remesas.SetRowSpan(dtg_desglose_remesa, 4)
                End If
            End If
        End If
        Me.ResumeLayout()


    End Sub
    Public Function informes_vinculados(id_end_remesa As Integer) As TableLayoutPanel

    End Function
    ''' <summary>
    ''' Builds the five-column action strip for the breakdown grid. Columns 0–2 hold the buttons
    ''' that remove selected tests, export the matter-wide history and edit item codes; the last two
    ''' columns stay empty.
    ''' </summary>
    Public Function tlp_desglose_button_remesa() As TableLayoutPanel
        Dim fcn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ensayo As New Ensayos(_asunto, _auth_id, _id_cliente)
        Dim tlp_desglose_button As New TableLayoutPanel

        tlp_desglose_button = fcn.crear_tlp(5, 1, "tlp_desglose_button", 0)

        For i = 0 To tlp_desglose_button.ColumnCount - 1
            tlp_desglose_button.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_desglose_button.ColumnCount))
        Next

        Dim namimage As String

        Dim tltp As New ToolTip

        Dim _key_image_eliminar_end As String = "menos1"
        Dim bt_eliminar As New Button
        bt_eliminar = fcn.crear_cuadro_herramienta(5, "bt_eliminar", "", 0, 1)
        bt_eliminar.Dock = DockStyle.Fill

        namimage = _key_image_eliminar_end
        bt_eliminar.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_eliminar.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar.TextImageRelation = TextImageRelation.ImageAboveText

        ' Wired to MouseClick because eliminar_end_de_remesa takes MouseEventArgs.
        AddHandler bt_eliminar.MouseClick, AddressOf eliminar_end_de_remesa
        tltp.SetToolTip(bt_eliminar, "eliminar ensayo seleccionado")

        Dim _key_image_historico_end As String = "descripcion"
        Dim bt_historico As New Button
        bt_historico = fcn.crear_cuadro_herramienta(5, "bt_historico", "", 0, 1)
        bt_historico.Dock = DockStyle.Fill

        namimage = _key_image_historico_end
        bt_historico.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_historico.BackgroundImageLayout = ImageLayout.Zoom
        bt_historico.TextImageRelation = TextImageRelation.ImageAboveText

        ' The history export covers every batch of the matter, not only the one in the box.
        AddHandler bt_historico.MouseClick, AddressOf generar_excel_resumen_end_remesas_informes_historico
        tltp.SetToolTip(bt_historico, "imprime un historico de las remesas anteriores de las uniones de la remesa filtrada")


        Dim _key_image_codigo As String = "duplicar"
        Dim bt_codigo_item As New Button
        bt_codigo_item = fcn.crear_cuadro_herramienta(5, "bt_cod_item", "ITEM", 0, 1)
        bt_codigo_item.Dock = DockStyle.Fill

        namimage = _key_image_codigo
        bt_codigo_item.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_codigo_item.BackgroundImageLayout = ImageLayout.Zoom
        bt_codigo_item.TextImageRelation = TextImageRelation.ImageAboveText

        ' The item-code dialog opens only when a batch id greater than zero can be read from the
        ' box.
        AddHandler bt_codigo_item.MouseClick, AddressOf AbrirAsignarCodItemRemesa
        tltp.SetToolTip(bt_codigo_item, "asignar / editar ITEM alfanumérico (cod_item) de los ensayos de la remesa")

        tlp_desglose_button.Controls.Add(bt_eliminar, 0, 0)
        tlp_desglose_button.Controls.Add(bt_historico, 1, 0)
        tlp_desglose_button.Controls.Add(bt_codigo_item, 2, 0)

        Return tlp_desglose_button

    End Function
    Public Sub nueva_remesa(sender As Button, e As EventArgs)

        Dim fcn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_remesas As New TableLayoutPanel
        Dim txtb_id_remesa As New TextBox
        Dim lb_remesa As New ListBox
        ' The three lookups stop at the first match. cargar_remesas needs the live selector box
        ' and list so it can dispose them.
        For Each tlp As TableLayoutPanel In fcn.ObtenerControles(Of TableLayoutPanel)(Me)
            If tlp.Name = "tlp_remesas" Then
                tlp_remesas = tlp
                Exit For
            End If
        Next
        For Each txtb As TextBox In fcn.ObtenerControles(Of TextBox)(tlp_remesas)
            If txtb.Name = "id_end_remesa" Then
                txtb_id_remesa = txtb
                Exit For
            End If
        Next
        For Each lbx As ListBox In fcn.ObtenerControles(Of ListBox)(tlp_remesas)
            If lbx.Name = "lbx_remesa" Then
                lb_remesa = lbx
                Exit For
            End If
        Next
        Dim ctx As New PorcentajeEndDlgRemesa.ContextoRemesa With {.PermitirElegirEnd = True}
        Dim res = PorcentajeEndDlgRemesa.Mostrar(Me, _asunto, fcn, ctx, 0)
        If res IsNot Nothing AndAlso Not res.Cancelado Then
            cargar_remesas(txtb_id_remesa, lb_remesa)
            MsgBox("Remesa: " & res.CodRemesa)
        End If
    End Sub

    ''' <summary>
    ''' Condition on the production row p of union u: the row kept by the union's live remesa link
    ''' (filtroEnlace narrows the link, e.g. to @id_end_remesa), or else the live row. A joint sent
    ''' back to production keeps the welder of the tested weld.
    ''' </summary>
    Private Shared Function SqlProduccionDelEnlace(filtroEnlace As String) As String
        ' IFNULL falls back to the live-row test only when the subquery returns NULL, that is,
        ' when no live link of the union's requirements (after filtroEnlace) stores a production
        ' row. Example: if the link stores production row 40, only row 40 matches, even when row
        ' 40 itself is soft-deleted; with no stored row, the row with f_eliminar IS NULL matches.
        ' filtroEnlace is appended inside the subquery's WHERE, so it must start with " AND". The
        ' outer query must alias the production table as p and the union as u.
        Return "IFNULL(p.id_datos_produccion_union = (SELECT MAX(ri2.id_datos_produccion_union) FROM gstpr_wm_end_requeridos_r_i as ri2 INNER JOIN gstpr_wm_end_requeridos as r2 on r2.id_end_requerido=ri2.id_end_requerido WHERE r2.id_union=u.id_union AND ri2.f_eliminar IS NULL" & filtroEnlace & "), p.f_eliminar IS NULL)"
    End Function

    Public Function ConsultaRemesa(asunto As Integer, remesa As Integer) As String
        Dim fcn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The fixed leading columns are id_union, id_isometrico, id_end_requerido,
        ' id_end_requerido_r_i and asunto, in that order. eliminar_end_de_remesa reads the union
        ' id as column 0 of the bound row, and ensayos_uniones reads it by name. There is one row
        ' per union of the matter that has a test code in the batch, ordered by unit, line and
        ' item. The inner text sits inside a single-quoted CONCAT, which is why its quotes are
        ' escaped and the item label comes from SqlExprItemRequeridoParaConcat.
        Dim consulta_remesa As String = "SET @sql =NULL;
SET @id_end_remesa = " & remesa & ";
SET @id_asunto =" & asunto & ";
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.cod_end = ""', a.cod_end, '"" THEN if(ISNULL(b.cod_end_informe), ""_X_"", b.cod_end_informe) ELSE NULL END) AS ""', a.cod_end, '""' )) 

INTO @sql
FROM
	( SELECT DISTINCT e.cod_end FROM gstpr_wm_end_requeridos_r_i as ri 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_end_requerido=ri.id_end_requerido and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end WHERE ri.id_end_remesa= @id_end_remesa AND ri.f_eliminar IS NULL ORDER BY e.orden ASC) AS a;

	SET @sql = CONCAT( 'SELECT b.id_union, b.id_isometrico, b.id_end_requerido, b.id_end_requerido_r_i, b.asunto, b.cod_isometrico as `Línea`, b.etiqueta as item, b.cod_union as `Nº Unión`, 
b.diametro_pulgadas as `Tamaño`, b.Soldador, b.tipo_union, b.cod_ubicacion, b.fecha_end, b.cod_unidad, b.`schedule`, b.material, ',@sql, ' FROM (
SELECT u.id_union, u.id_isometrico, r.id_end_requerido, r.id_end_requerido_r_i, m.fecha_end, i.asunto, i.cod_isometrico, u.cod_union, d.diametro_pulgadas, d.tipo_union, d.cod_ubicacion, r.cod_end, p.weld1 as Soldador, i.cod_unidad, d.`schedule`, d.material, r.cod_end_informe, r.etiqueta
FROM gstpr_wm_uniones as u
LEFT JOIN 
(SELECT 
r.id_union
, r.id_end_requerido
, ri.id_end_requerido_r_i
, e.cod_end
, IF(r.liberado=1, \'liberado\', IF(ISNULL(ri.id_end_remesa), \'marcado\', IF(ISNULL(ri.id_end_informe), \'remesa\', \'rechazado\'))) as estado
, ri.id_end_remesa
, i.cod_end_informe
, " & End_Remesa.SqlExprItemRequeridoParaConcat("r") & " as etiqueta
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar is null
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end 
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido and ri.f_eliminar is null -- AND ri.f_crear IN (SELECT MAX(z.f_crear) FROM gstpr_wm_end_requeridos_r_i as z WHERE z.id_end_requerido=r.id_end_requerido and z.id_end_remesa=@id_end_remesa) 
LEFT JOIN gstpr_wm_end_informes as i on i.id_end_informe=ri.id_end_informe and i.f_eliminar is null
WHERE u.f_eliminar IS NULL and ri.id_end_remesa=@id_end_remesa AND r.id_end=e.id_end) as r on r.id_union=u.id_union
LEFT JOIN 
(SELECT id_end_remesa
, GROUP_CONCAT(IF(id_caracteristica=86, id_valor, NULL)) as id_laboratorio
, GROUP_CONCAT(if(id_caracteristica=87, valor, NULL)) as fecha_end
, GROUP_CONCAT(if(id_caracteristica=88, id_valor, NULL)) as id_ventana_end 
FROM gstpr_wm_datos_caracteristicas_end_remesa WHERE id_end_remesa = @id_end_remesa and f_eliminar IS NULL) as m ON m.id_end_remesa=r.id_end_remesa
LEFT JOIN 
(SELECT DISTINCT
u.id_union
, d.diametro_pulgadas
, b.cod_ubicacion
, t.tipo_union
, s.`schedule`
, m.material
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_estados_union as st on st.id_union=u.id_union and st.f_eliminar IS NULL
LEFT JOIN gstpr_wm_estados_fabricacion as ee on ee.id_estado_fabricacion=st.id_estado_fabricacion
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion =g.zona_trabajo
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.schedule
LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
WHERE u.f_eliminar IS NULL AND u.id_union IN (SELECT r.id_union FROM gstpr_wm_end_requeridos as r LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido WHERE r.f_eliminar IS NULL AND ri.id_end_remesa = @id_end_remesa)) as d on d.id_union=u.id_union
LEFT JOIN 
(SELECT 
a.id_asunto
, i.id_isometrico
, a.asunto
, i.cod_isometrico
, r.revision
, c.id_contrato_unidad
, u.cod_unidad 
FROM gstpr_wm_isometricos as i LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL 
LEFT JOIN asuntos as a on a.id_asunto=i.id_asunto 
LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_contrato_unidad=i.id_contrato_unidad 
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad and u.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND i.id_asunto=@id_asunto) as i on i.id_isometrico=u.id_isometrico

LEFT JOIN 
(SELECT 
u.id_union
, p.wps
, IFNULL(p.fecha_soldado, p.fecha_embridado) as `date`
, " & EndRemesaPlantillaConsultas.SqlCodSoldadorRemesa(asunto, "e") & " as weld1
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_produccion_union as p on p.id_union=u.id_union AND " & SqlProduccionDelEnlace(" AND ri2.id_end_remesa = @id_end_remesa") & " 
LEFT JOIN empleados as e on e.cod_empleado=p.soldador1
WHERE u.f_eliminar IS NULL AND u.id_union IN (SELECT r.id_union FROM gstpr_wm_end_requeridos as r 
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido and ri.f_eliminar IS NULL 
WHERE r.f_eliminar IS NULL AND ri.id_end_remesa = @id_end_remesa) GROUP BY id_union) as p on p.id_union=u.id_union
WHERE i.id_asunto=@id_asunto and r.cod_end IS NOT NULL
) as b GROUP BY b.id_union ORDER BY b.cod_unidad ASC, `Línea` ASC, b.etiqueta ASC');	
-- ejecutamos la consulta (IFNULL evita PREPARE FROM NULL → error cerca de NULL)
SET @sql = IFNULL(@sql, 'SELECT NULL AS id_union LIMIT 0');
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"
        Return consulta_remesa
    End Function
    ''' <summary>
    ''' Flat export query for the default template: one row per live test link of the batch, ordered
    ''' by unit, isometric and item. Each row carries union, isometric, unit, location, item label,
    ''' test code and abbreviation, size, schedule, material, specification, welder, laboratory name
    ''' and batch code. Observations join sector codes with the union's tie_in. The sector codes are
    ''' those of Rx sectors with result 0, and they are kept only when at least one sector result is
    ''' non-zero. Example: results 0, 1 and 0 give a count of 1, so the two result-0 codes are
    ''' listed.
    ''' </summary>
    Public Function ConsultaRemesa_para_excel(asunto As Integer, remesa As Integer) As String
        Dim fcn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' The laboratory name comes from the first live characteristic 86 row of the batch, and
        ' the batch code from its live header row. The unit column here holds the unit
        ' abbreviation.
        Dim consulta_remesa As String = "SET @id_end_remesa = " & remesa & ";
SET @id_asunto =" & asunto & ";
SELECT u.id_union, u.id_isometrico, r.id_end_requerido, r.id_end_requerido_r_i, m.fecha_end, i.asunto, d.cod_ubicacion, 
r.etiqueta, i.cod_unidad, '' as Num_OT, i.cod_isometrico, r.cod_end, u.cod_union, d.tipo_union, 
d.diametro_pulgadas as diametro, d.`schedule`, d.material, p.weld1 as Soldador, CONCAT(r.observaciones, ' - ', d.tie_in) as observaciones,
d.cod_especificacion, lab.laboratorio, r.end_abreviatura, rem_hdr.cod_end_remesa
FROM gstpr_wm_uniones as u
LEFT JOIN 
(SELECT 
z.id_union
, z.etiqueta
, z.id_end_requerido
, z.id_end_requerido_r_i
, z.cod_end
, z.estado
, z.id_end_remesa
, IF(z.cuenta > 0, z.sectores_rz, '') as observaciones
, z.f_crear
, z.end_abreviatura
FROM
(SELECT 
r.id_union
, " & SqlExprItemRequerido("r") & " as etiqueta
, r.id_end_requerido
, ri.id_end_requerido_r_i
, e.cod_end
, MAX(e.abreviatura) as end_abreviatura
, IF(r.liberado=1, 'liberado', IF(ISNULL(ri.id_end_remesa), 'marcado', IF(ISNULL(ri.id_end_informe), 'remesa', 'rechazado'))) as estado
, ri.id_end_remesa
, COUNT(s.resultado) - sum(if(s.resultado=0,1,0)) as cuenta
, GROUP_CONCAT(DISTINCT if(s.resultado=0 and e.cod_end='Rx'  , x.cod_sector_rx, '')) as sectores_rz
, ri.f_crear
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido and ri.f_eliminar IS NULL -- AND ri.f_crear IN (SELECT MAX(z.f_crear) FROM gstpr_wm_end_requeridos_r_i as z WHERE z.id_end_requerido=r.id_end_requerido) 
LEFT JOIN gstpr_wm_end_sectores as s on s.id_end_requerido=r.id_end_requerido and s.f_eliminar IS NULL
LEFT JOIN gstpr_wm_sectores_rx as x on x.id_sector_rx=s.id_sector_rx 
WHERE u.f_eliminar IS NULL AND r.f_eliminar IS NULL and ri.id_end_remesa=@id_end_remesa AND ri.f_eliminar IS NULL AND r.id_end=e.id_end
GROUP BY r.id_end_requerido) as z) as r on r.id_union=u.id_union
LEFT JOIN 
(SELECT id_end_remesa
, GROUP_CONCAT(IF(id_caracteristica=86, id_valor, NULL)) as id_laboratorio
, GROUP_CONCAT(if(id_caracteristica=87, valor, NULL)) as fecha_end
, GROUP_CONCAT(if(id_caracteristica=88, id_valor, NULL)) as id_ventana_end 
FROM gstpr_wm_datos_caracteristicas_end_remesa WHERE id_end_remesa = @id_end_remesa and f_eliminar IS NULL) as m ON m.id_end_remesa=r.id_end_remesa
LEFT JOIN 
(SELECT DISTINCT
u.id_union
, d.diametro_pulgadas
, b.cod_ubicacion
, t.tipo_union
, s.`schedule`
, m.material
, g.tie_in
, ue.cod_especificacion
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_estados_union as st on st.id_union=u.id_union and st.f_eliminar is null
LEFT JOIN gstpr_wm_estados_fabricacion as ee on ee.id_estado_fabricacion=st.id_estado_fabricacion
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL
LEFT JOIN gstpr_wm_uniones_especificacion as ue on ue.id_especificacion=g.cod_especificacion
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion =g.zona_trabajo
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.schedule
LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
WHERE u.f_eliminar IS NULL AND st.f_eliminar IS NULL AND u.id_union IN (SELECT r.id_union FROM gstpr_wm_end_requeridos as r 
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido 
WHERE r.f_eliminar IS NULL AND ri.id_end_remesa = @id_end_remesa)) as d on d.id_union=u.id_union
LEFT JOIN 
(SELECT 
a.id_asunto
, i.id_isometrico
, a.asunto
, i.cod_isometrico
, r.revision
, c.id_contrato_unidad
, u.abreviatura as cod_unidad 
FROM gstpr_wm_isometricos as i LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL 
LEFT JOIN asuntos as a on a.id_asunto=i.id_asunto LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_contrato_unidad=i.id_contrato_unidad 
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad 
WHERE i.f_eliminar IS NULL AND i.id_asunto=@id_asunto) as i on i.id_isometrico=u.id_isometrico

LEFT JOIN 
(SELECT 
u.id_union
, p.wps
, IFNULL(p.fecha_soldado, p.fecha_embridado) as `date`
, " & EndRemesaPlantillaConsultas.SqlCodSoldadorRemesa(asunto, "e") & " as weld1
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_produccion_union as p on p.id_union=u.id_union
LEFT JOIN empleados as e on e.cod_empleado=p.soldador1
WHERE u.f_eliminar IS NULL AND " & SqlProduccionDelEnlace(" AND ri2.id_end_remesa = @id_end_remesa") & " AND u.id_union IN (SELECT r.id_union FROM gstpr_wm_end_requeridos as r 
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido 
WHERE r.f_eliminar IS NULL AND ri.id_end_remesa = @id_end_remesa) GROUP BY id_union) as p on p.id_union=u.id_union
LEFT JOIN gstpr_wm_end_remesas rem_hdr ON rem_hdr.id_end_remesa = @id_end_remesa AND rem_hdr.f_eliminar IS NULL
LEFT JOIN gstpr_calidad_laboratorios lab ON lab.id_laboratorio = (
  SELECT dc.id_valor FROM gstpr_wm_datos_caracteristicas_end_remesa dc
  WHERE dc.id_end_remesa = @id_end_remesa AND dc.id_caracteristica = 86 AND dc.f_eliminar IS NULL LIMIT 1)
WHERE i.id_asunto=@id_asunto and r.cod_end IS NOT NULL ORDER BY i.cod_unidad ASC, u.id_isometrico ASC, r.etiqueta ASC;"
        Return consulta_remesa
    End Function
    ''' <summary>
    ''' Export variant for the template that EsPlantillaHvoPt recognises. It returns one row per
    ''' union of the batch, pinned to the union's lowest id_end_requerido among live links. Each row
    ''' adds the spool code, the diameter followed by a space and a double quote, the name of the
    ''' employee who created the batch, the latest non-blank value of characteristic 92, and
    ''' inspector names. Dimension columns are reduced with MAX per union. Rows are ordered by unit,
    ''' isometric, spool and union code.
    ''' </summary>
    Public Function ConsultaRemesa_para_excel_hvo_pt(asunto As Integer, remesa As Integer) As String
        ' The characteristic whose newest non-blank valor becomes the second technician-name
        ' column. It is written with the invariant culture so the SQL gets plain digits.
        Const id_caracteristica_tecnico As Integer = 92
        ' When the inspector column on links is not available, the query still returns
        ' id_inspector and nombre_inspector_union, as a typed NULL and an empty latin1 string, so
        ' the column set is the same either way.
        Dim hay_inspector_en_ri As Boolean = PorcentajeEndRemesaInspectores.EsquemaInspectorEnRiDisponible()
        Dim columna_inspector As String = If(hay_inspector_en_ri, ", MAX(ri.id_inspector) AS id_inspector", ", CAST(NULL AS UNSIGNED) AS id_inspector")
        Dim nombre_inspector_union As String = If(hay_inspector_en_ri, "IFNULL((SELECT CONVERT(i.nombre USING latin1) FROM DodoM_laboratorio_inspector i WHERE i.id_inspector = r.id_inspector AND i.f_eliminar IS NULL LIMIT 1), '')", "CONVERT('' USING latin1)")
        ' The uni subquery limits output to unions with a live link in the batch. Because r is
        ' joined by id_end_requerido, a union with several tests in the batch contributes only its
        ' lowest requirement.
        Dim consulta_remesa As String = "SET @id_end_remesa = " & remesa & ";
SET @id_asunto =" & asunto & ";
SELECT u.id_union, u.id_isometrico, r.id_end_requerido, r.id_end_requerido_r_i, m.fecha_end, i.asunto, d.cod_ubicacion, 
r.etiqueta AS item, r.etiqueta, i.cod_unidad, '' as Num_OT, i.cod_isometrico,
IFNULL(CONVERT(tr.cod_tramo USING latin1), '') AS cod_spool,
r.cod_end, u.cod_union, d.tipo_union, 
CONCAT(d.diametro_pulgadas, ' ""') as diametro, d.`schedule`, d.material, p.weld1 as Soldador, CONCAT(r.observaciones, ' - ', d.tie_in) as observaciones,
d.cod_especificacion, lab.laboratorio, r.end_abreviatura, rem_hdr.id_end_remesa, rem_hdr.cod_end_remesa,
IF(emp_rem.cod_empleado IS NULL,
   CONVERT('' USING latin1),
   CONVERT(TRIM(CONCAT(IFNULL(emp_rem.apellidos, ''), ', ', IFNULL(emp_rem.nombre, ''))) USING latin1)
) AS nombre_tecnico_remesa,
IFNULL((
  SELECT CONVERT(NULLIF(TRIM(dc92.valor), '') USING latin1)
  FROM gstpr_wm_datos_caracteristicas_end_remesa dc92
  WHERE dc92.id_end_remesa = @id_end_remesa AND dc92.f_eliminar IS NULL
    AND dc92.id_caracteristica = " & id_caracteristica_tecnico.ToString(CultureInfo.InvariantCulture) & "
    AND NULLIF(TRIM(dc92.valor), '') IS NOT NULL
  ORDER BY dc92.id_datos_caracteristicas_end_remesa DESC LIMIT 1
), '') AS nombre_tecnico_solvirel,
" & PorcentajeEndRemesaInspectores.SqlExprNombresInspectoresRemesa("@id_end_remesa") & " AS nombres_inspectores_remesa,
" & nombre_inspector_union & " AS nombre_inspector_union
FROM (
  SELECT r0.id_union, MIN(r0.id_end_requerido) AS id_end_requerido
  FROM gstpr_wm_end_requeridos r0
  INNER JOIN gstpr_wm_end_requeridos_r_i ri0 ON ri0.id_end_requerido = r0.id_end_requerido AND ri0.f_eliminar IS NULL
  WHERE r0.f_eliminar IS NULL AND ri0.id_end_remesa = @id_end_remesa
  GROUP BY r0.id_union
) AS uni
INNER JOIN gstpr_wm_uniones AS u ON u.id_union = uni.id_union AND u.f_eliminar IS NULL
LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL
INNER JOIN 
(SELECT 
z.id_union
, z.etiqueta
, z.id_end_requerido
, z.id_end_requerido_r_i
, z.cod_end
, z.estado
, z.id_end_remesa
, z.id_inspector
, IF(z.cuenta > 0, z.sectores_rz, '') as observaciones
, z.f_crear
, z.end_abreviatura
FROM
(SELECT 
r.id_union
, " & SqlExprItemRequerido("r") & " as etiqueta
, r.id_end_requerido
, ri.id_end_requerido_r_i
, e.cod_end
, MAX(e.abreviatura) as end_abreviatura
, IF(r.liberado=1, 'liberado', IF(ISNULL(ri.id_end_remesa), 'marcado', IF(ISNULL(ri.id_end_informe), 'remesa', 'rechazado'))) as estado
, ri.id_end_remesa
" & columna_inspector & "
, COUNT(s.resultado) - sum(if(s.resultado=0,1,0)) as cuenta
, GROUP_CONCAT(DISTINCT if(s.resultado=0 and e.cod_end='Rx'  , x.cod_sector_rx, '')) as sectores_rz
, ri.f_crear
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido and ri.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_sectores as s on s.id_end_requerido=r.id_end_requerido and s.f_eliminar IS NULL
LEFT JOIN gstpr_wm_sectores_rx as x on x.id_sector_rx=s.id_sector_rx 
WHERE u.f_eliminar IS NULL AND r.f_eliminar IS NULL and ri.id_end_remesa=@id_end_remesa AND ri.f_eliminar IS NULL AND r.id_end=e.id_end
GROUP BY r.id_end_requerido) as z) as r on r.id_end_requerido = uni.id_end_requerido
LEFT JOIN 
(SELECT id_end_remesa
, GROUP_CONCAT(IF(id_caracteristica=86, id_valor, NULL)) as id_laboratorio
, GROUP_CONCAT(if(id_caracteristica=87, valor, NULL)) as fecha_end
, GROUP_CONCAT(if(id_caracteristica=88, id_valor, NULL)) as id_ventana_end 
FROM gstpr_wm_datos_caracteristicas_end_remesa WHERE id_end_remesa = @id_end_remesa and f_eliminar IS NULL) as m ON m.id_end_remesa=r.id_end_remesa
LEFT JOIN 
(SELECT 
u.id_union
, MAX(d.diametro_pulgadas) as diametro_pulgadas
, MAX(b.cod_ubicacion) as cod_ubicacion
, MAX(t.tipo_union) as tipo_union
, MAX(s.`schedule`) as `schedule`
, MAX(m.material) as material
, MAX(g.tie_in) as tie_in
, MAX(ue.cod_especificacion) as cod_especificacion
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_estados_union as st on st.id_union=u.id_union and st.f_eliminar is null
LEFT JOIN gstpr_wm_estados_fabricacion as ee on ee.id_estado_fabricacion=st.id_estado_fabricacion
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL
LEFT JOIN gstpr_wm_uniones_especificacion as ue on ue.id_especificacion=g.cod_especificacion
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion =g.zona_trabajo
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.schedule
LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
WHERE u.f_eliminar IS NULL AND st.f_eliminar IS NULL AND u.id_union IN (SELECT r.id_union FROM gstpr_wm_end_requeridos as r 
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido 
WHERE r.f_eliminar IS NULL AND ri.id_end_remesa = @id_end_remesa)
GROUP BY u.id_union) as d on d.id_union=u.id_union
LEFT JOIN 
(SELECT 
a.id_asunto
, i.id_isometrico
, a.asunto
, i.cod_isometrico
, c.id_contrato_unidad
, u.abreviatura as cod_unidad 
FROM gstpr_wm_isometricos AS i 
LEFT JOIN asuntos AS a ON a.id_asunto = i.id_asunto 
LEFT JOIN DodoM_norravex_contrato_unidad AS c ON c.id_contrato_unidad = i.id_contrato_unidad 
LEFT JOIN DodoM_norravex_unidad AS u ON u.id_unidad = c.id_unidad 
WHERE i.f_eliminar IS NULL AND i.id_asunto = @id_asunto) AS i ON i.id_isometrico = u.id_isometrico
LEFT JOIN 
(SELECT 
u.id_union
, p.wps
, IFNULL(p.fecha_soldado, p.fecha_embridado) as `date`
, " & EndRemesaPlantillaConsultas.SqlCodSoldadorRemesa(asunto, "e") & " as weld1
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_produccion_union as p on p.id_union=u.id_union
LEFT JOIN empleados as e on e.cod_empleado=p.soldador1
WHERE u.f_eliminar IS NULL AND " & SqlProduccionDelEnlace(" AND ri2.id_end_remesa = @id_end_remesa") & " AND u.id_union IN (SELECT r.id_union FROM gstpr_wm_end_requeridos as r 
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido 
WHERE r.f_eliminar IS NULL AND ri.id_end_remesa = @id_end_remesa) GROUP BY id_union) as p on p.id_union=u.id_union
LEFT JOIN gstpr_wm_end_remesas rem_hdr ON rem_hdr.id_end_remesa = @id_end_remesa AND rem_hdr.f_eliminar IS NULL
LEFT JOIN empleados emp_rem ON emp_rem.cod_empleado = rem_hdr.e_crear
LEFT JOIN gstpr_calidad_laboratorios lab ON lab.id_laboratorio = (
  SELECT dc.id_valor FROM gstpr_wm_datos_caracteristicas_end_remesa dc
  WHERE dc.id_end_remesa = @id_end_remesa AND dc.id_caracteristica = 86 AND dc.f_eliminar IS NULL LIMIT 1)
WHERE i.id_asunto=@id_asunto ORDER BY i.cod_unidad ASC, u.id_isometrico ASC, tr.cod_tramo ASC, u.cod_union ASC;"
        Return consulta_remesa
    End Function
    ''' <summary>
    ''' Chooses the export query by the matter's template code: the one-row-per-union variant when
    ''' EsPlantillaHvoPt accepts the code from ObtenerCodPlantilla, otherwise the one-row-per-link
    ''' query.
    ''' </summary>
    Public Function ConsultaRemesa_para_excel_segun_plantilla(asunto As Integer, remesa As Integer, funciones As Funciones) As String
        Dim consulta As String
        If EndRemesaPlantillaConsultas.EsPlantillaHvoPt(EndRemesaPlantillaConsultas.ObtenerCodPlantilla(funciones, asunto)) Then
            consulta = ConsultaRemesa_para_excel_hvo_pt(asunto, remesa)
        Else
            consulta = ConsultaRemesa_para_excel(asunto, remesa)
        End If
        Return consulta
    End Function
    ''' <summary>
    ''' Summary query: one row per union of the matter that holds a test code in the batch, where
    ''' cta_ensayos counts the union's live links in the batch. Example: a union with three tests in
    ''' the batch gives cta_ensayos 3.
    ''' </summary>
    Public Function ConsultaRemesa_para_excel_resumida(asunto As Integer, remesa As Integer) As String
        Dim fcn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim consulta_remesa As String = "SET @id_end_remesa = " & remesa & ";
SET @id_asunto =" & asunto & ";
SELECT u.id_union, u.id_isometrico, m.fecha_end, i.asunto, i.cod_unidad, i.cod_isometrico, u.cod_union, count(r.id_end_requerido_r_i) as cta_ensayos 
FROM gstpr_wm_uniones as u
LEFT JOIN 
(SELECT 
z.id_union
, z.etiqueta
, z.id_end_requerido
, z.id_end_requerido_r_i
, z.cod_end
, z.estado
, z.id_end_remesa
, IF(z.cuenta > 0, z.sectores_rz, '') as observaciones
, z.f_crear 
FROM
(SELECT 
r.id_union
, r.etiqueta
, r.id_end_requerido
, ri.id_end_requerido_r_i
, e.cod_end
, IF(r.liberado=1, 'liberado', IF(ISNULL(ri.id_end_remesa), 'marcado', IF(ISNULL(ri.id_end_informe), 'remesa', 'rechazado'))) as estado
, ri.id_end_remesa
, COUNT(s.resultado) - sum(if(s.resultado=0,1,0)) as cuenta
, GROUP_CONCAT(DISTINCT if(s.resultado=0 and e.cod_end='Rx'  , x.cod_sector_rx, '')) as sectores_rz
, ri.f_crear
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido and ri.f_eliminar IS NULL -- AND ri.f_crear IN (SELECT MAX(z.f_crear) FROM gstpr_wm_end_requeridos_r_i as z WHERE z.id_end_requerido=r.id_end_requerido) 
LEFT JOIN gstpr_wm_end_sectores as s on s.id_end_requerido=r.id_end_requerido and s.f_eliminar IS NULL
LEFT JOIN gstpr_wm_sectores_rx as x on x.id_sector_rx=s.id_sector_rx 
WHERE u.f_eliminar IS NULL AND r.f_eliminar IS NULL and ri.id_end_remesa=@id_end_remesa AND ri.f_eliminar IS NULL AND r.id_end=e.id_end
GROUP BY r.id_end_requerido) as z) as r on r.id_union=u.id_union
LEFT JOIN 
(SELECT id_end_remesa
, GROUP_CONCAT(IF(id_caracteristica=86, id_valor, NULL)) as id_laboratorio
, GROUP_CONCAT(if(id_caracteristica=87, valor, NULL)) as fecha_end
, GROUP_CONCAT(if(id_caracteristica=88, id_valor, NULL)) as id_ventana_end 
FROM gstpr_wm_datos_caracteristicas_end_remesa WHERE id_end_remesa = @id_end_remesa and f_eliminar IS NULL) as m ON m.id_end_remesa=r.id_end_remesa
LEFT JOIN 
(SELECT 
a.id_asunto
, i.id_isometrico
, a.asunto
, i.cod_isometrico
, r.revision
, c.id_contrato_unidad
, u.cod_unidad 
FROM gstpr_wm_isometricos as i LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL LEFT JOIN asuntos as a on a.id_asunto=i.id_asunto LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_contrato_unidad=i.id_contrato_unidad LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad WHERE i.f_eliminar IS NULL AND i.id_asunto=@id_asunto) as i on i.id_isometrico=u.id_isometrico

WHERE i.id_asunto=@id_asunto and r.cod_end IS NOT NULL GROUP BY u.id_union ORDER BY i.cod_unidad ASC, u.id_isometrico, r.etiqueta ASC;"
        Return consulta_remesa
    End Function
    ''' <summary>ItemE asignado al requerido; si no hay cod_item, queda la etiqueta numérica.</summary>
    Public Shared Function SqlExprItemRequerido(aliasRq As String) As String
        ' A blank alias falls back to r. Example: cod_item "  A1 " gives "A1". A NULL or all-blank
        ' cod_item becomes NULL through NULLIF, so IFNULL falls back to etiqueta; for instance 12
        ' gives "12".
        Dim a = If(String.IsNullOrWhiteSpace(aliasRq), "r", aliasRq.Trim())
        ' ItemE editado a mano puede tener otra codificación que la columna etiqueta; mezclar collations en IFNULL rompe la comparación.
        Return "IFNULL(NULLIF(TRIM(CONVERT(IFNULL(" & a & ".cod_item, '') USING latin1)), CONVERT('' USING latin1)), CONVERT(CAST(" & a & ".etiqueta AS CHAR) USING latin1))"
    End Function

    ''' <summary>Para GROUP_CONCAT(DISTINCT CONCAT(' ... \"X\"' )) en la consulta dinámica de la remesa.</summary>
    Public Shared Function SqlExprItemRequeridoParaConcat(aliasRq As String) As String
        ' Makes the same choice of label, written without any quote character so it can be spliced
        ' into the single-quoted CONCAT text of ConsultaRemesa. CHAR_LENGTH of a NULL cod_item is
        ' NULL and IFNULL turns it into 0, so NULL and blank values both fall back to etiqueta.
        Dim a = If(String.IsNullOrWhiteSpace(aliasRq), "r", aliasRq.Trim())
        Return "IF(IFNULL(CHAR_LENGTH(TRIM(" & a & ".cod_item)), 0) = 0, " &
               "CONVERT(CAST(" & a & ".etiqueta AS CHAR) USING latin1), " &
               "CONVERT(TRIM(" & a & ".cod_item) USING latin1))"
    End Function

    ''' <summary>
    ''' Normalises a stored date value to dd-MM-yyyy text, and returns an empty string for Nothing,
    ''' DBNull, blank or unreadable input. Date values are formatted directly. Strings are tried
    ''' against the fixed list of year-first and day-first patterns with the invariant culture, then
    ''' loosely parsed with the current culture, then with the invariant culture. A slash string
    ''' with a two-digit day and month matches dd/MM/yyyy in the list, so it is read day-first
    ''' before the current culture is consulted.
    ''' </summary>
    Friend Shared Function FormatearFechaCaracteristicaRemesa(valor As Object) As String
        If valor Is Nothing OrElse IsDBNull(valor) Then
            Return ""
        End If
        If TypeOf valor Is DateTime OrElse TypeOf valor Is Date Then
            Return CDate(Convert.ChangeType(valor, GetType(Date), Globalization.CultureInfo.InvariantCulture)).ToString("dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture)
        End If
        Dim raw As String = Convert.ToString(valor, Globalization.CultureInfo.InvariantCulture).Trim()
        If raw.Length = 0 Then
            Return ""
        End If
        ' A value stored by actualizar_remesa as yyyy-MM-dd matches the first pattern. Times are
        ' accepted only in the three listed shapes that include seconds.
        Dim formatos = {"yyyy-MM-dd", "yyyy/MM/dd", "dd-MM-yyyy", "dd/MM/yyyy", "yyyy-MM-dd HH:mm:ss", "dd/MM/yyyy HH:mm:ss", "dd-MM-yyyy HH:mm:ss"}
        Dim dt As Date
        If Date.TryParseExact(raw, formatos, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
            Return dt.ToString("dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture)
        End If
        If Date.TryParse(raw, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dt) Then
            Return dt.ToString("dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture)
        End If
        If Date.TryParse(raw, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
            Return dt.ToString("dd-MM-yyyy", Globalization.CultureInfo.InvariantCulture)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Opens the item-code editor for the batch in the box, passing texto_remesa as the display
    ''' text. Without a readable id the user is asked to select a batch and nothing opens.
    ''' </summary>
    Private Sub AbrirAsignarCodItemRemesa(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim idRemesa As Integer = IdRemesaSeleccionadaUi(funciones)
        If idRemesa <= 0 Then
            MessageBox.Show(Me, "Seleccione una remesa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        EndRemesaCodItemDialogo.Mostrar(Me, funciones, idRemesa, texto_remesa)
    End Sub

    ''' <summary>
    ''' Returns the id parsed from the first text box named id_end_remesa anywhere on the form, or 0
    ''' when no such box exists or its id part is not an integer. Callers treat anything not above 0
    ''' as no selection.
    ''' </summary>
    Private Function IdRemesaSeleccionadaUi(funciones As Funciones) As Integer
        For Each txt As TextBox In funciones.ObtenerControles(Of TextBox)(Me)
            If txt.Name = "id_end_remesa" Then
                Dim n As Integer
                If Integer.TryParse(funciones.id_dato(txt.Text), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
                    Return n
                End If
                Return 0
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Soft-deletes the selected batch after confirmation. The header row gets f_eliminar and
    ''' e_eliminar; then every live link of the batch is rewritten through
    ''' update_manteniendo_historico with id_end_remesa "Null" and cerrado 0. Its tests thus leave
    ''' the batch while history rows are kept, and the selector is rebound.
    ''' </summary>
    Public Async Sub eliminar_remesa(sender As Button, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_remesa As Integer = -1
        Dim tlp_remesas As New TableLayoutPanel
        Dim gb_informe As New GroupBox
        Dim tlp_informes_vinculados As New TableLayoutPanel

        For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(Me) 'obtenemos el tablelayoutpanel del formulario
            If tlp.Name = "tlp_remesas" Then
                tlp_remesas = tlp
            End If
        Next
        Dim txtb_id_remesa As New TextBox
        For Each txtb As TextBox In funcion.ObtenerControles(Of TextBox)(tlp_remesas)
            If txtb.Name = "id_end_remesa" Then
                txtb_id_remesa = txtb
                id_remesa = funcion.id_dato(txtb_id_remesa.Text)
            End If

        Next
        Dim lbx_remesa As New ListBox
        For Each lbx As ListBox In funcion.ObtenerControles(Of ListBox)(tlp_remesas)
            If lbx.Name = "lbx_remesa" Then
                lbx_remesa = lbx
            End If
        Next
        For Each gb As GroupBox In funcion.ObtenerControles(Of GroupBox)(tlp_remesas)
            If gb.Name = "gb_informes" Then
                gb_informe = gb
            End If
        Next
        For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(tlp_remesas)
            If tlp.Name = "tlp_informes_vinculados" Then
                tlp_informes_vinculados = tlp
            End If
        Next
        ' Counts the batch's live links that already carry a report. COUNT(*) always returns one
        ' row, so Rows(0)(0) exists even for an unknown id.
        Dim contador_tlp_informe As Integer = funcion.Consulta_datatable_p("SELECT COUNT(*) FROM gstpr_wm_end_requeridos_r_i WHERE f_eliminar IS NULL AND id_end_informe IS NOT NULL AND id_end_remesa = @id", New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id", id_remesa)}).Rows(0)(0)

        ' Characteristic 87 holds the batch date, and dias counts the days from that stored date
        ' to now.
        Dim fecha_remesa As String = funcion.Consulta_string("SELECT valor FROM gstpr_wm_datos_caracteristicas_end_remesa WHERE f_eliminar IS NULL AND id_caracteristica = 87 AND id_end_remesa = " & id_remesa, "valor")
        Dim dias As Integer = DateDiff(DateInterval.Day, Date.Parse(fecha_remesa), Date.Parse(Now))


        ' Deletion goes ahead when no live link of the batch carries a report, or when the batch
        ' date is not in the past. Example: a batch dated three days ago with a linked report
        ' is refused; one dated today is allowed either way.
        If (contador_tlp_informe <= 0) Or dias <= 0 Then
            If MsgBox("Está seguro de eliminar la remesa indicada", vbYesNo) = vbYes Then
                Dim consulta_update As String = "UPDATE gstpr_wm_end_remesas SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE id_end_remesa = " & id_remesa
                id_remesa = funcion.ejecutar_update(consulta_update)
                Dim consulta_datos As New List(Of String)
                Dim dms As New DataSet

                ' The update call above overwrote id_remesa with its return value, so the batch id
                ' is read again from the box before the link query.
                id_remesa = funcion.id_dato(txtb_id_remesa.Text)
                ' Collects only links still pointing at the batch. The header is already marked
                ' deleted, but its links stay untouched until the history update below.
                consulta_datos = funcion.consulta_lista_string_campo_definido("SELECT ri.id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i as ri 
WHERE ri.f_eliminar IS NULL AND ri.id_end_remesa = " & id_remesa, "id_end_requerido_r_i")
                ' Each hashtable becomes one historised update keyed by id_end_requerido_r_i: the
                ' link is detached from the batch, reopened with cerrado 0 and stamped with the
                ' current user and time.
                Dim ListaValores As New List(Of Hashtable)(From i In consulta_datos Select New Hashtable From {{"e_crear", _auth_id},
{"f_crear", Now},
{"id_end_requerido_r_i", i},
{"id_end_remesa", "Null"},
{"cerrado", 0}
    })

                ' With no links, the history update is skipped and only the header deletion
                ' stands.
                If ListaValores.Count > 0 Then
                    dms = Await funcion.update_manteniendo_historico(ListaValores, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", "marcar_end")
                End If

                ' The rebind reloads the suggestion list, which no longer includes the deleted
                ' batch.
                cargar_remesas(txtb_id_remesa, lbx_remesa)
                MsgBox("Se ha eliminado la remesa indicada")
            End If
        Else
            MsgBox("La remesa no se puede eliminar porque ya se ha ensayado y/o tiene informes vinculados. Proceso cancelado")
        End If
    End Sub

    ''' <summary>
    ''' Saves edits to the selected batch. The date (as yyyy-MM-dd), laboratory and window come from
    ''' the editors, and the name from an input box prefilled with the text after the first space of
    ''' the selector. Each live characteristic row of the batch (85 name, 86 laboratory, 87 date, 88
    ''' window) is compared with its new value, and only changed rows are written through
    ''' ActualizarListaConHistoricoAsync. A name change also rewrites cod_end_remesa of the header.
    ''' An error text from either write stops the method before the later write and the rebind.
    ''' </summary>
    Public Async Sub actualizar_remesa(sender As Button, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_remesa As Integer = -1
        Dim fecha_remesa As String = ""
        Dim lab As String = ""
        Dim vent As String = ""
        Dim id_end_laboratorio As Integer = -1
        Dim id_end_ventana As Integer = -1
        Dim nueva_remesa As String = ""

        Dim tlp_remesas As New TableLayoutPanel

        For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(Me)
            If tlp.Name = "tlp_remesas" Then
                tlp_remesas = tlp
                Exit For

            End If
        Next
        Dim txtb_id_remesa As New TextBox
        For Each txtb As TextBox In funcion.ObtenerControles(Of TextBox)(tlp_remesas)
            If txtb.Name = "id_end_remesa" Then
                txtb_id_remesa = txtb
                id_remesa = funcion.id_dato(txtb_id_remesa.Text)
                Exit For
            End If
        Next

        Dim lbx_remesa As New ListBox
        For Each lbx As ListBox In funcion.ObtenerControles(Of ListBox)(tlp_remesas)
            If lbx.Name = "lbx_remesa" Then
                lbx_remesa = lbx
                Exit For
            End If
        Next

        For Each dtp As DateTimePicker In funcion.ObtenerControles(Of DateTimePicker)(tlp_remesas)
            If dtp.Name = "dtp_remesa" Then
                Dim dtp_remesa As New DateTimePicker
                dtp_remesa = dtp
                Dim fechaDateTime As Date = dtp_remesa.Value
                ' The date is kept as yyyy-MM-dd, the format compared against the stored
                ' characteristic 87 value below.
                fecha_remesa = fechaDateTime.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next

        For Each cb As ComboBox In funcion.ObtenerControles(Of ComboBox)(tlp_remesas)
            If cb.Name = "cb_laboratorio" Then
                Dim cb_laboratorio_end As New ComboBox
                cb_laboratorio_end = cb
                ' With nothing selected, SelectedValue is Nothing, which converts to 0 here, so
                ' the check below reports "Datos incorrectos".
                id_end_laboratorio = cb_laboratorio_end.SelectedValue
                lab = cb_laboratorio_end.Text
            End If
        Next

        For Each cb As ComboBox In funcion.ObtenerControles(Of ComboBox)(tlp_remesas)
            If cb.Name = "cb_ventana" Then
                Dim cb_ventana_end As New ComboBox
                cb_ventana_end = cb
                id_end_ventana = cb_ventana_end.SelectedValue
                vent = cb_ventana_end.Text
            End If
        Next

        ' Example: "7) NAME" offers "NAME" as the input box default; text without a space is
        ' offered whole.
        nueva_remesa = txtb_id_remesa.Text
        Dim indice_separador As Integer = nueva_remesa.IndexOf(" ")
        If indice_separador <> -1 Then
            nueva_remesa = nueva_remesa.Substring(indice_separador + 1)
        End If

        'Consultamos los datos de laboratorio ventana fecha nombre y modificamos en caso necesario
        nueva_remesa = InputBox("Si quiere modificar el nombre de la remesa introduce el nuevo nombre, en caso contrario deja el existente", "CREAR REMESA", nueva_remesa)
        ' Cancelling the input box returns an empty string, which ends the method without saving.
        If nueva_remesa = "" Then
            Return
        End If
        ' Exigir el formato de creación del sistema para poder detectar y renombrar ficheros luego
        If Not PorcentajeEndMarcajeAcciones.EsCodRemesaCnd(nueva_remesa) AndAlso
           Not PorcentajeEndMarcajeAcciones.EsCodRemesaExentoCnd(nueva_remesa) Then
            MsgBox("El nombre debe seguir el formato CND_correlativo_END_LAB_fecha (ej. CND_1259_RX_TUV_290726). Proceso cancelado")
            Return
        End If
        ' Or evaluates every condition; any absent editor value shows "Datos incorrectos" and
        ' nothing is written.
        If id_end_ventana <= 0 Or id_end_laboratorio <= 0 Or fecha_remesa.Trim = "" Or lab.Trim = "" Or vent.Trim = "" Then
            MsgBox("Datos incorrectos")
        Else
            Dim dt_caracteristicas_isometrico As New DataTable
            ' Only existing live characteristic rows are compared; a characteristic the batch has
            ' no row for is not created here.
            dt_caracteristicas_isometrico = funcion.Consulta_datatable("SELECT * FROM gstpr_wm_datos_caracteristicas_end_remesa WHERE id_end_remesa = " & id_remesa & " and f_eliminar IS NULL;")
            Dim ListaValoresUpdate As New List(Of Hashtable)
            Dim ListaValoresUpdate_end As New List(Of Hashtable)

            For Each row In dt_caracteristicas_isometrico.Rows 'recorremos el datatable
                Dim HtValores As New Hashtable

                Dim HtValores_end_remesa As New Hashtable
                Dim fecha As String = ""
                Dim fecha_valor As String = ""
                Dim id_end_remesa As Integer = -1
                Dim id_ventana As Integer = -1

                Dim id_datos_caracteristicas_end_remesa As Integer = row("id_datos_caracteristicas_end_remesa")

                ' For characteristic 85, id_valor is read into id_remesa, which is used for the
                ' header row, and valor is the stored name. A different new name queues both the
                ' characteristic update and a cod_end_remesa update of the header.
                If row("id_caracteristica") = 85 Then 'si es el identificador del proyecto
                    id_remesa = row("id_valor")
                    fecha = IIf(IsDBNull(row("valor")), "", row("valor"))
                    If nueva_remesa <> fecha Then
                        HtValores.Add("id_datos_caracteristicas_end_remesa", id_datos_caracteristicas_end_remesa)
                        HtValores.Add("id_valor", id_remesa)
                        HtValores.Add("valor", nueva_remesa)
                        HtValores.Add("e_crear", _auth_id)
                        HtValores.Add("f_crear", Date.Now)
                        ListaValoresUpdate.Add(HtValores)

                        HtValores_end_remesa.Add("id_end_remesa", id_remesa)
                        HtValores_end_remesa.Add("cod_end_remesa", nueva_remesa)
                        HtValores_end_remesa.Add("e_crear", _auth_id)
                        HtValores_end_remesa.Add("f_crear", Now)
                        ListaValoresUpdate_end.Add(HtValores_end_remesa)
                    End If

                ElseIf row("id_caracteristica") = 86 Then 'si es el id_end_laboratorio
                    ' For characteristic 86, the stored id_valor is the laboratory id. The row is
                    ' rewritten with the new id and laboratory name when the ids differ.
                    id_end_remesa = row("id_valor")
                    fecha = IIf(IsDBNull(row("valor")), "", row("valor"))
                    If id_end_laboratorio <> id_end_remesa Then
                        HtValores.Add("id_datos_caracteristicas_end_remesa", id_datos_caracteristicas_end_remesa)
                        HtValores.Add("id_valor", id_end_laboratorio)
                        HtValores.Add("valor", lab)
                        HtValores.Add("e_crear", _auth_id)
                        HtValores.Add("f_crear", Date.Now)
                        ListaValoresUpdate.Add(HtValores)
                    End If
                ElseIf row("id_caracteristica") = 87 Then 'si es la fecha 
                    ' The stored date is compared as text with the picker's yyyy-MM-dd value, so a
                    ' date stored in another format counts as changed and is rewritten as
                    ' yyyy-MM-dd. A NULL valor is compared as today's short date text.
                    If IsDBNull(row("valor")) Then
                        fecha_valor = Now.ToShortDateString
                    Else
                        fecha_valor = row("valor")
                    End If
                    fecha = IIf(IsDBNull(row("valor")), fecha_valor, row("valor"))
                    If fecha_remesa <> fecha Then
                        HtValores.Add("id_datos_caracteristicas_end_remesa", id_datos_caracteristicas_end_remesa)
                        HtValores.Add("id_valor", "0")
                        HtValores.Add("valor", fecha_remesa)
                        HtValores.Add("e_crear", _auth_id)
                        HtValores.Add("f_crear", Date.Now)
                        ListaValoresUpdate.Add(HtValores)

                    End If
                ElseIf row("id_caracteristica") = 88 Then ' ventana
                    ' For the window only id_valor is updated; the stored valor of that row stays
                    ' as it was.
                    id_ventana = row("id_valor")
                    fecha = IIf(IsDBNull(row("valor")), "", row("valor"))
                    If id_end_ventana <> id_ventana Then
                        HtValores.Add("id_datos_caracteristicas_end_remesa", id_datos_caracteristicas_end_remesa)
                        HtValores.Add("id_valor", id_end_ventana)
                        HtValores.Add("e_crear", _auth_id)
                        HtValores.Add("f_crear", Date.Now)
                        ListaValoresUpdate.Add(HtValores)
                    End If
                End If

            Next
            ' Characteristic rows are written first and the header rename second; nothing is
            ' written when every row already matches.
            If ListaValoresUpdate.Count > 0 Then

                Dim txt As String = Await PorcentajeEndMarcajeAcciones.ActualizarListaConHistoricoAsync(funcion, ListaValoresUpdate, "gstpr_wm_datos_caracteristicas_end_remesa", "id_datos_caracteristicas_end_remesa", "actualizar_remesa_end")
                If txt.Length > 0 Then
                    MsgBox("Error al guardar la remesa: " & txt)
                    Exit Sub
                End If
                Dim contador As Integer = ListaValoresUpdate.Count
                If ListaValoresUpdate_end.Count > 0 Then
                    Dim txte As String = Await PorcentajeEndMarcajeAcciones.ActualizarListaConHistoricoAsync(funcion, ListaValoresUpdate_end, "gstpr_wm_end_remesas", "id_end_remesa", "actualizar_remesa_end")
                    If txte.Length > 0 Then
                        MsgBox("Error al guardar el nombre de remesa: " & txte)
                        Exit Sub
                    End If
                End If
                MsgBox("Se ha modificado la remesa " & nueva_remesa)
                cargar_remesas(txtb_id_remesa, lbx_remesa)
            Else
                MsgBox("No hay datos que modificar ")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes from the batch the tests picked as cells of the breakdown grid. Each selected cell
    ''' whose text contains _X_, meaning a link without a report, yields a pair of the row's union
    ''' id and the column name, which is the test code. Cells holding a report code are skipped, and
    ''' repeated pairs collapse into one. After a non-zero removal, the affected unions get test
    ''' state 2, and the grid is rebound to a fresh ConsultaRemesa result through a BindingSource.
    ''' </summary>
    Public Async Sub eliminar_end_de_remesa(sender As Button, e As MouseEventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim tlp_remesas As New TableLayoutPanel
        Dim txtb_id_end_remesa As New TextBox

        For Each tlp As TableLayoutPanel In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If tlp.Name = "tlp_remesas" Then
                tlp_remesas = tlp
                Exit For
            End If
        Next

        For Each txtb As TextBox In funciones.ObtenerControles(Of TextBox)(tlp_remesas)
            If txtb.Name = "id_end_remesa" Then
                txtb_id_end_remesa = txtb
                Exit For
            End If
        Next

        Dim dtg_desglose_remesa As New DataGridView
        For Each dtg As DataGridView In funciones.ObtenerControles(Of DataGridView)(tlp_remesas)
            If dtg.Name = "dtg_desglose_remesa" Then
                dtg_desglose_remesa = dtg
                Exit For
            End If
        Next

        Dim id_remesa As Integer = funciones.id_dato(txtb_id_end_remesa.Text)

        Dim targets As New List(Of (UnionId As Integer, EndCode As String))()
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each cel As DataGridViewCell In dtg_desglose_remesa.SelectedCells
            Dim fila As Integer = cel.RowIndex
            Dim columna As Integer = cel.ColumnIndex
            Dim cod_end As String = dtg_desglose_remesa.Columns(columna).Name.ToString
            ' Column 0 of the bound row is id_union, because of how ConsultaRemesa orders its
            ' leading columns.
            Dim id_union As Integer = dtg_desglose_remesa.Rows(fila).DataBoundItem(0)

            Dim valor = If(cel.Value, String.Empty).ToString()
            If valor.Contains("_X_") Then
                ' The key joins union and test code, as in "15|Rx". The set ignores case, so
                ' "15|RX" counts as the same target.
                Dim clave = id_union.ToString() & "|" & cod_end
                If vistos.Add(clave) Then targets.Add((id_union, cod_end))
            End If
        Next

        If targets.Count = 0 Then
            MsgBox("No hay nada que eliminar")
            Return
        End If

        ' Returns the number of removed tests, the ids of the affected unions and an error text. A
        ' non-empty error aborts before any state change.
        Dim resultado_bulk = PorcentajeEndMarcajeAcciones.EliminarEnsayosDeRemesaBulk(funciones, _auth_id, id_remesa, targets)
        Dim contados As Integer = resultado_bulk.Item1
        Dim uniones As List(Of String) = resultado_bulk.Item2
        Dim errorBulk As String = resultado_bulk.Item3

        If errorBulk.Length > 0 Then
            MsgBox("Error al eliminar ensayos: " & errorBulk)
            Return
        End If

        If contados <> 0 Then
            Dim id_nuevo_estado_ensayo As Integer = 2
            ' desbloqueo_estado receives the affected union ids and state 2, and returns the list
            ' that añadir_estado_uniones then writes as id_estado_ensayo with the current time.
            Dim lista_estados As List(Of String) = funciones.desbloqueo_estado("gstpr_wm_estados_ensayos", id_nuevo_estado_ensayo, uniones)
            funciones.añadir_estado_uniones("update", lista_estados, id_nuevo_estado_ensayo, "id_estado_ensayo", Now)
            MsgBox("Se han eliminado " & contados.ToString() & " ensayos de la remesa " & txtb_id_end_remesa.Text)
            Dim dt_datos_desglose_remesa As New DataTable
            ' The grid is rebound in place rather than recreated, so its name and cell stay the
            ' same.
            dt_datos_desglose_remesa = funciones.Consulta_datatable(ConsultaRemesa(_asunto, id_remesa))
            Dim bs As New BindingSource
            bs.DataSource = dt_datos_desglose_remesa
            dtg_desglose_remesa.DataSource = bs
        Else
            MsgBox("No hay nada que eliminar")
        End If
    End Sub

    Public Async Sub informe_end(sender As Button, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim boton_estado As Button = sender
        Dim end_liberar As Integer = -1
        ' Any answer other than Yes, including Cancel, ends the method before the button is
        ' disabled.
        If Not boton_estado Is Nothing AndAlso
           MsgBox("¿Quiere marcar los ensayos indicados para las uniones marcadas como " & boton_estado.Text & "?",
                  vbYesNoCancel) <> vbYes Then
            Return
        End If
        If boton_estado Is Nothing Then Return
        boton_estado.Enabled = False
        Try
            Dim id_tipo_resultado As Integer = boton_estado.Tag
            Dim id_sector_placa As Integer = -1
            If boton_estado.AccessibleName <> "Todos" Then
                id_sector_placa = CInt(boton_estado.Name.Split("_"c)(0))
            End If

            Dim gb_informe As New GroupBox
            For Each gb As GroupBox In funcion.ObtenerControles(Of GroupBox)(Me)
                If gb.Name = "gb_informes" Then
                    gb_informe = gb
                    Exit For

                End If
            Next
            Dim gb_resultados As New GroupBox
            For Each gb0 As GroupBox In funcion.ObtenerControles(Of GroupBox)(Me)
                If gb0.Name = "gb_resultado" Then
                    gb_resultados = gb0
                    Exit For
                End If
            Next
            Dim txtb_id_informe As New TextBox

            ' Takes the last text box in the report group, which contains only the id_end_informe
            ' box built by cargar_informes.
            For Each txtb As TextBox In funcion.ObtenerControles(Of TextBox)(gb_informe)
                txtb_id_informe = txtb
            Next
            Dim id_end_informe As Integer = funcion.id_dato(txtb_id_informe.Text)

            ' Without a chosen report nothing is saved, and any sector panels shown are removed.
            If id_end_informe <= 0 Then
                MsgBox("No ha seleccionado ningún informe. Proceso cancelado")
                'eliminamos los sectores mostrados
                For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(gb_resultados)
                    Dim tlp_resultado_sectores As New TableLayoutPanel
                    tlp_resultado_sectores = tlp
                    For Each tlp_eliminar As Control In funcion.ObtenerControles(Of TableLayoutPanel)(tlp_resultado_sectores)
                        If tlp_eliminar.Name = "tlp_resultado_sectores" Then
                            tlp_resultado_sectores.Controls.Remove(tlp_eliminar)
                        End If
                    Next
                Next
                Exit Sub
            End If
            Dim lista_uve As New List(Of Hashtable)
            lista_uve = ensayos_uniones()
            Dim lista_dos As New List(Of String)
            ' end_liberar keeps the test id of the last pair, and lista_dos gets every union,
            ' repeated once per test. Example: tests 3 and 5 with rows for unions 10 and 11 give
            ' unions 10, 11, 10, 11 and end_liberar 5.
            For Each fila As Hashtable In lista_uve
                For Each par_clave_valor_lista As DictionaryEntry In fila
                    If par_clave_valor_lista.Key = "union" Then
                        lista_dos.Add(par_clave_valor_lista.Value.ToString) 'cargamos la lista de uniones
                    End If
                    If par_clave_valor_lista.Key = "end" Then 'cargamos el end a liberar
                        end_liberar = par_clave_valor_lista.Value
                    End If
                Next
            Next
            ' Guarda el resultado del informe y libera el ensayo si corresponde
            Dim gs = Await PorcentajeEndMarcajeAcciones.GuardarResultadoInformeEndRemesaAsync(funcion, _auth_id,
                                                                                              id_end_informe,
                                                                                              end_liberar, lista_dos, id_tipo_resultado, id_sector_placa)
            ' Item2 of the result is an error text; a non-empty one stops the method before the
            ' production question.
            If gs.Item2.Length > 0 Then
                MsgBox("Error al guardar el informe: " & gs.Item2)
                Exit Sub
            End If

            ' Asked only for a result type other than 1, with at least one pair, and while
            ' repetir_produccion is still negative. The first union of the list is the one sent
            ' back.
            If lista_uve.Count > 0 AndAlso id_tipo_resultado <> 1 AndAlso repetir_produccion < 0 Then
                'si es un end nuevo para una union que ya tiene ensayos
                Dim id_union As Integer = CInt(lista_dos(0))  ' debería ser el mismo para todos los ensayos
                If MsgBox("Este rechazo, ¿supone volver a pasar por produccion la union rechazada?", vbYesNo) = vbYes Then
                    'ponemos el campo de eliminar = Now para eliminar la repeticion y dejar pendiente el reinicio 
                    Dim id_datos_produccion_union As Integer = funcion.existe_produccion_union(id_union)
                    Dim dt_datos As New DataTable
                    dt_datos.Columns.Add("e_eliminar")
                    dt_datos.Columns.Add("f_eliminar")
                    dt_datos.Rows.Add(_auth_id, Date.Now)
                    funcion.update_tabla(dt_datos, "gstpr_wm_datos_produccion_union", "id_datos_produccion_union", id_datos_produccion_union)
                    repetir_produccion = id_union
                End If
            End If
            ' Removes every panel named tlp_resultado_sectores inside the results group, so the
            ' sector buttons disappear after each save.
            For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(gb_resultados)
                Dim tlp_resultado_sectores As New TableLayoutPanel
                tlp_resultado_sectores = tlp
                For Each tlp_eliminar As Control In funcion.ObtenerControles(Of TableLayoutPanel)(tlp_resultado_sectores)
                    If tlp_eliminar.Name = "tlp_resultado_sectores" Then
                        tlp_resultado_sectores.Controls.Remove(tlp_eliminar)
                    End If
                Next
            Next
            ' Item1 is true when the save released the whole test.
            If gs.Item1 Then
                MsgBox("Se han guardado los resultados indicados y se ha liberado el ensayo completo")
            Else
                MsgBox("Se han guardado los resultados indicados pero quedan sectores del ensayo por liberar")
            End If
        Catch ex As Exception
            MsgBox("Error al guardar el informe: " & ex.Message)
        Finally
            ' Siempre reactiva el botón y el cursor, con guardado OK, error o early-exit
            If boton_estado IsNot Nothing Then boton_estado.Enabled = True
            Me.UseWaitCursor = False
            Me.Cursor = Cursors.Default
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Exports every test link of the matter to a spreadsheet, including deleted links because the
    ''' link join has no f_eliminar filter, with batch code, date and state plus report code. Rows
    ''' are kept when either a batch code or a report code exists. The welder comes from
    ''' SqlProduccionDelEnlace with an empty filter, so the production row stored by any live link
    ''' of the union counts, not only one batch's. The query and export run inside Task.Run, and
    ''' exito carries the outcome back.
    ''' </summary>
    Public Async Sub generar_excel_resumen_end_remesas_informes_historico(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim resultado As New DataTable
        Dim exito As Boolean
        Await Task.Run(
        Async Function()

            resultado = Await funciones.Consulta_datatableAsync("SET @id_asunto=" & _asunto & ";
SELECT 
-- r.id_union, d.id_isometrico, r.id_end_requerido, r.id_end_requerido_r_i, 
i.asunto, i.cod_unidad, i.cod_isometrico, r.cod_union, d.diametro_pulgadas, d.tipo_union, d.cod_ubicacion, p.weld1 as Soldador, d.`schedule`, d.material, r.item, m.cod_end_remesa, m.fecha_end, r.cod_end, r.cod_end_informe, r.f_crear, r.f_eliminar, IF(ISNULL(m.f_eliminar),'Remesa activa','Remesa eliminada') as estado_remesa FROM
(SELECT 
r.id_union
, u.cod_union
, r.id_end_requerido
, ri.id_end_requerido_r_i
, e.cod_end
, IF(r.liberado=1, 'liberado', IF(ISNULL(ri.id_end_remesa), 'marcado', IF(ISNULL(ri.id_end_informe), 'remesa', 'rechazado'))) as estado
, ri.id_end_remesa
, i.cod_end_informe
, ri.f_crear
, ri.f_eliminar
, " & SqlExprItemRequerido("r") & " as item
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido -- and ri.f_eliminar IS NULL -- AND ri.f_crear IN (SELECT MAX(z.f_crear) FROM gstpr_wm_end_requeridos_r_i as z WHERE z.id_end_requerido=r.id_end_requerido ) 
LEFT JOIN gstpr_wm_end_informes as i on i.id_end_informe=ri.id_end_informe
WHERE  u.f_eliminar IS NULL AND r.id_end=e.id_end) as r 
LEFT JOIN 
(SELECT r.id_end_remesa
, r.cod_end_remesa
, GROUP_CONCAT(IF(id_caracteristica=86, id_valor, NULL)) as id_laboratorio
, GROUP_CONCAT(if(id_caracteristica=87, valor, NULL)) as fecha_end
, GROUP_CONCAT(if(id_caracteristica=88, id_valor, NULL)) as id_ventana_end
, r.f_eliminar 
FROM gstpr_wm_end_remesas as r  
LEFT JOIN gstpr_wm_datos_caracteristicas_end_remesa as c on c.id_end_remesa=r.id_end_remesa AND c.f_eliminar IS NULL 
WHERE r.id_asunto=@id_asunto GROUP BY id_end_remesa) as m ON m.id_end_remesa=r.id_end_remesa
LEFT JOIN 
(SELECT 
u.id_union
, u.id_isometrico
, d.diametro_pulgadas
, b.cod_ubicacion
, t.tipo_union
, s.`schedule`
, m.material
, ee.cod_estado_fabricacion
FROM gstpr_wm_uniones as u
INNER JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_estados_union as st on st.id_union=u.id_union 
LEFT JOIN gstpr_wm_estados_fabricacion as ee on ee.id_estado_fabricacion=st.id_estado_fabricacion
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion =g.zona_trabajo
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.schedule
LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
WHERE u.f_eliminar IS NULL AND st.f_eliminar IS NULL GROUP BY u.id_union) as d on d.id_union=r.id_union
LEFT JOIN 
(SELECT 
a.id_asunto
, i.id_isometrico
, a.asunto
, i.cod_isometrico
, r.revision
, c.id_contrato_unidad
, u.cod_unidad 
FROM gstpr_wm_isometricos as i 
LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL 
LEFT JOIN asuntos as a on a.id_asunto=i.id_asunto 
LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_contrato_unidad=i.id_contrato_unidad AND c.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad AND u.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND i.id_asunto=@id_asunto) as i on i.id_isometrico=d.id_isometrico

LEFT JOIN 
(SELECT 
u.id_union
, p.wps
, IFNULL(p.fecha_soldado, p.fecha_embridado) as `date`
, " & EndRemesaPlantillaConsultas.SqlCodSoldadorRemesa(_asunto, "e") & " as weld1
FROM gstpr_wm_uniones as u
INNER JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL 
LEFT JOIN gstpr_wm_datos_produccion_union as p on p.id_union=u.id_union AND " & SqlProduccionDelEnlace("") & " 
LEFT JOIN empleados as e on e.cod_empleado=p.soldador1
WHERE u.f_eliminar IS NULL GROUP BY id_union) as p on p.id_union=r.id_union
WHERE i.id_asunto=@id_asunto and r.cod_end IS NOT NULL HAVING cod_end_remesa IS NOT NULL OR cod_end_informe IS NOT NULL;")

            ' The file name carries only the current day, so two exports on the same day target
            ' the same path.
            Dim ruta As String = "C:\Solvirel_dodom\Control_Calidad\Informes\Resumen_end_" & Now.ToString("yyyy-MM-dd") & "_historico" & ".xlsx"

            Dim formato_excel As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            exito = formato_excel.ExportarDataTableAExcel(resultado, ruta, "Resumen_END", "End_completo")
        End Function)
        ' El aviso se abre de vuelta en el hilo de la ventana, no en el de Task.Run.
        If exito Then
            MsgBox("Proceso terminado")
        Else
            MsgBox("Se ha producido un error.proceso cancelado")
        End If
    End Sub

    Public Sub historico_remesas_cambiadas(sender As Button, e As MouseEventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

    End Sub
    ''' <summary>
    ''' Builds the two-table dataset for excel_remesa_end: the detail query chosen by the matter's
    ''' template and the per-union summary, both for the batch in the box. The box text is passed
    ''' along with them.
    ''' </summary>
    Public Sub subir_documento_remesa(sender As Button, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_cargar_documento As New Button
        Dim id_documento As Integer = sender.Tag
        Dim ht_documentos As New Hashtable
        Dim tlp_remesas As New TableLayoutPanel
        Dim txtb As New TextBox
        Dim id_end_remesa As Integer

        For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(Me)
            If tlp.Name = "tlp_remesas" Then
                tlp_remesas = tlp
            End If
        Next
        For Each txt As TextBox In funcion.ObtenerControles(Of TextBox)(tlp_remesas)
            If txt.Name = "id_end_remesa" Then
                txtb = txt
                ' Without a box named id_end_remesa the id stays 0, and both queries run for batch
                ' 0.
                id_end_remesa = funcion.id_dato(txtb.Text)
            End If
        Next

        Dim consulta_documento As New DataTable
        consulta_documento = funcion.Consulta_datatable(ConsultaRemesa_para_excel_segun_plantilla(_asunto, id_end_remesa, funcion))

        Dim informe_end As New DataTable
        informe_end = funcion.Consulta_datatable(ConsultaRemesa_para_excel_resumida(_asunto, id_end_remesa))

        Dim dataset_informe As New DataSet
        dataset_informe.Tables.Add(consulta_documento)
        ' The detail becomes table 0 of the dataset and the summary table 1.
        dataset_informe.Tables.Add(informe_end)
        Dim formato_Excel As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        formato_Excel.excel_remesa_end(txtb.Text, dataset_informe)


    End Sub
    ''' <summary>
    ''' Focuses the report form if one named End_Informe is already open. Otherwise, when
    ''' PermissionGuard allows it, opens a new one with this form's user, matter, client and
    ''' permissions, passing the clicked button's text as texto_informe.
    ''' </summary>
    Public Sub listar_informe(sender As Button, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_informe_end As New Button
        bt_informe_end = sender
        Dim frm_informe As New End_Informe
        Dim informe_abierto As Boolean = False

        For Each frm As Form In Application.OpenForms
            If frm.Name = "End_Informe" Then
                informe_abierto = True
                frm_informe = frm
            End If
        Next
        If informe_abierto Then
            frm_informe.Focus()
        Else
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_end_informe", Me) Then
                frm_informe = New End_Informe
                frm_informe._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(frm_informe, _permisos, _permisos_cptcn)
                frm_informe._asunto = _asunto
                frm_informe._id_cliente = _id_cliente
                frm_informe.texto_informe = bt_informe_end.Text
                frm_informe.Show()
                frm_informe.Focus()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Puts texto_remesa back into the selector box whenever the form gets focus. The assignment
    ''' raises TextChanged only when the text actually differs, and in that case the editors and
    ''' grid reload for that batch.
    ''' </summary>
    Private Sub End_Remesa_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus

        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        'obtenemos el tablelayoutpanel del formulario
        Dim tlp_remesas As New TableLayoutPanel

        For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(Me)
            If tlp.Name = "tlp_remesas" Then
                tlp_remesas = tlp
            End If
        Next
        'recuperamos la caja de la remesa y le devolvemos el texto de la remesa
        Dim txtb_id_remesa As New TextBox
        For Each txtb As TextBox In funcion.ObtenerControles(Of TextBox)(tlp_remesas)
            If txtb.Name = "id_end_remesa" Then
                txtb_id_remesa = txtb
            End If
        Next
        txtb_id_remesa.Text = texto_remesa
    End Sub

    ''' <summary>
    ''' Builds the 2×2 right-hand panel: row 0 holds the test-type buttons across both columns, and
    ''' row 1 holds the report group in column 0 and the results group in column 1. The test-type
    ''' panel comes from generar_tlp_completo_sin_acciones, built with the two queries from
    ''' consulta_tipos_end. ensayos_uniones later reads the chosen tests from those buttons' Tag.
    ''' </summary>
    Public Function crear_informes_en_remesas() As TableLayoutPanel
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funcion_producto = New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_completo As New TableLayoutPanel

        tlp_completo = funcion.crear_tlp(2, 2, "tlp_completo", 0)

        Dim gb_informe As New GroupBox 'añadimos el grupbox que contiene los informes de remesa
        gb_informe = funcion.crear_groupbox_generico("gb_informes", "Informes END's", "0")
        Dim tlp_informe As New TableLayoutPanel 'creamos el tablelayoutpanel que contendrá los informes
        tlp_informe = crear_tlp_informes()
        Dim bt_remesa_informe As New Button
        gb_informe.Controls.Add(tlp_informe)
        tlp_completo.Controls.Add(gb_informe, 0, 1)

        Dim gb_resultado As New GroupBox 'añadimos el grupbox que contiene los resultados
        gb_resultado = funcion.crear_groupbox_generico("gb_resultado", "Resultados END's", "0")
        tlp_completo.Controls.Add(gb_resultado, 1, 1)

        Dim gb_tipos_end As New GroupBox 'agrupbox que contiene los Ends incluidos en los departamentos
        gb_tipos_end = funcion.crear_groupbox_generico("gb_tipos_end", "END's", "0")

        Dim txt_tipo As String = funcion.consulta_tipos_end(0)
        Dim txt_ins As String = funcion.consulta_tipos_end(1)

        Dim tlp_tipos_end As New TableLayoutPanel

        tlp_tipos_end = funcion_producto.generar_tlp_completo_sin_acciones("", 35, 11, 1, txt_tipo, 4, "tlp_end", 30, 12, txt_ins)
        gb_tipos_end.Controls.Add(tlp_tipos_end)
        Dim tlp_botones_end As New TableLayoutPanel

        For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(tlp_tipos_end)
            ' The panel tagged "BTT" is taken as the one holding the test-type buttons;
            ' ensayos_uniones searches by the same tag.
            If tlp.Tag = "BTT" Then
                tlp_botones_end = tlp
            End If
        Next

        For Each bt As Button In funcion.ObtenerControles(Of Button)(tlp_botones_end)
            Dim bt_end As New Button
            bt_end = bt
            ' activar_boton is removed before seleccionar_boton_unico_tlp is added, so a click
            ' does not run both handlers.
            funcion.EliminarEvento(bt_end, New EventHandler(AddressOf funcion.activar_boton))
            AddHandler bt_end.Click, AddressOf funcion.seleccionar_boton_unico_tlp

        Next

        tlp_completo.Controls.Add(gb_tipos_end, 0, 0)
        tlp_completo.SetColumnSpan(gb_tipos_end, 2)


        Return tlp_completo
    End Function

    ''' <summary>
    ''' Builds the report panel. Row 0 has the report search box across columns 0–2 and the create,
    ''' refresh and show-results buttons in columns 3–5. Rows 1–3 hold the hidden suggestion list on
    ''' the left and the date and laboratory displays on the right, and the last row takes the
    ''' remaining height. The date and laboratory displays are Buttons that actualizar_datos_informe
    ''' fills with text.
    ''' </summary>
    Public Function crear_tlp_informes() As TableLayoutPanel
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_informes As New TableLayoutPanel

        tlp_informes.Location = New Point(1, 1)
        tlp_informes.Name = "tlp_informes"
        tlp_informes.ColumnCount = 6
        tlp_informes.RowCount = 5
        tlp_informes.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_informes.AutoSize = True
        tlp_informes.Tag = 0

        For i = 0 To tlp_informes.ColumnCount '
            tlp_informes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_informes.ColumnCount))
        Next
        For i = 0 To tlp_informes.RowCount - 1 '
            If i = 0 Then
                tlp_informes.RowStyles.Add(New RowStyle(SizeType.Absolute, tlp_informes.Width / tlp_informes.ColumnCount - 1))
            ElseIf i = tlp_informes.RowCount - 1 Then
                tlp_informes.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            Else
                tlp_informes.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            End If
        Next

        tlp_informes.Dock = DockStyle.Fill


        Dim bt_informes_informe As New Button
        bt_informes_informe = funcion.crear_cuadro_herramienta(5, "bt_informe", "", 0, 1)
        bt_informes_informe.Dock = DockStyle.Fill
        Dim namimage As String

        namimage = "mas1"
        bt_informes_informe.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_informes_informe.BackgroundImageLayout = ImageLayout.Zoom
        bt_informes_informe.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_informes_informe.Click, AddressOf listar_informe

        Dim crear_informes As New ToolTip
        crear_informes.SetToolTip(bt_informes_informe, "Crear Informe Ends")
        tlp_informes.Controls.Add(bt_informes_informe, 3, 0)

        Dim bt_actualizar_informes As New Button
        bt_actualizar_informes = funcion.crear_cuadro_herramienta(5, "bt_actualizar_informe", "", 0, 1)
        bt_actualizar_informes.Dock = DockStyle.Fill


        namimage = "actualizar1"
        bt_actualizar_informes.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_actualizar_informes.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_informes.TextImageRelation = TextImageRelation.ImageAboveText
        ' cargar_informes takes no parameters; Visual Basic's relaxed delegate conversion lets it
        ' serve as the Click handler.
        AddHandler bt_actualizar_informes.Click, AddressOf cargar_informes

        crear_informes.SetToolTip(bt_actualizar_informes, "refresca el listado de informes")
        tlp_informes.Controls.Add(bt_actualizar_informes, 4, 0)

        Dim bt_añadir_resultados As New Button
        bt_añadir_resultados = funcion.crear_cuadro_herramienta(5, "bt_añadir_resultado", "", 0, 1)
        bt_añadir_resultados.Dock = DockStyle.Fill

        namimage = "checkverde"
        bt_añadir_resultados.BackgroundImage = CType(My.Resources.ResourceManager.GetObject(namimage), System.Drawing.Image)
        bt_añadir_resultados.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_resultados.TextImageRelation = TextImageRelation.ImageAboveText

        AddHandler bt_añadir_resultados.Click, AddressOf mostrar_resultados_informe

        crear_informes.SetToolTip(bt_añadir_resultados, "Activa los botones de resultados")
        tlp_informes.Controls.Add(bt_añadir_resultados, 5, 0)

        Dim lb_fecha_revision As New Label
        lb_fecha_revision = funcion.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tlp_informes.Controls.Add(lb_fecha_revision, 3, 1)

        Dim dtp_informe As New Button
        dtp_informe = funcion.crear_cuadro_herramienta(5, "dtp_informe", "", 1, 1)
        tlp_informes.Controls.Add(dtp_informe, 4, 1)
        tlp_informes.SetColumnSpan(dtp_informe, 2)

        Dim lb_laboratorio As New Label
        lb_laboratorio = funcion.crear_cuadro_herramienta(4, "lb_laboratorio", "LAB", 0, 1)
        tlp_informes.Controls.Add(lb_laboratorio, 3, 2)

        Dim cb_laboratorio As New Button
        ' This button shares the name cb_laboratorio with the batch combo box. Lookups stay apart
        ' because each search filters by control type, Button or ComboBox.
        cb_laboratorio = funcion.crear_cuadro_herramienta(5, "cb_laboratorio", "", 0, 1)
        tlp_informes.Controls.Add(cb_laboratorio, 4, 2)
        tlp_informes.SetColumnSpan(cb_laboratorio, 2)

        Dim id_end_informe As New TextBox
        id_end_informe = funcion.crear_cuadro_herramienta(2, "id_end_informe", "", 0, 1)
        tlp_informes.Controls.Add(id_end_informe, 0, 0)
        tlp_informes.SetColumnSpan(id_end_informe, 3)

        Dim lbx_informe As New ListBox
        lbx_informe.Name = "lbx_informe"
        lbx_informe.Dock = DockStyle.Fill
        lbx_informe.Visible = False

        tlp_informes.Controls.Add(lbx_informe, 0, 1)
        tlp_informes.SetRowSpan(lbx_informe, 3)
        tlp_informes.SetColumnSpan(lbx_informe, 3)

        Return tlp_informes

    End Function
    ''' <summary>
    ''' Rebinds the report selector the same way cargar_remesas rebinds the batch selector. The box
    ''' and list are replaced by new ones with the same names, a fresh list of live reports feeds a
    ''' new Empleado helper, and actualizar_datos_informe follows the helper on TextChanged. Unlike
    ''' cargar_remesas, it does not restore the previous text, so the box comes back empty. It runs
    ''' on load and from the refresh button, and it finds tlp_informes by searching the form.
    ''' </summary>
    Public Sub cargar_informes()
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim ensayo As New Ensayos(_asunto, _auth_id, _id_cliente)

        Dim tlp_informes As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(Me)
            If tlp.Name = "tlp_informes" Then
                tlp_informes = tlp
                Exit For
            End If
        Next
        Dim id_end_informe As New TextBox
        Dim lbx_informe As New ListBox
        For Each txtb As TextBox In funcion.ObtenerControles(Of TextBox)(tlp_informes)
            If txtb.Name = "id_end_informe" Then
                id_end_informe = txtb
            End If
        Next
        For Each lbx As Control In funcion.ObtenerControles(Of ListBox)(tlp_informes)
            If TypeOf lbx Is ListBox Then
                lbx_informe = lbx
                lbx_informe.Items.Clear()
            End If
        Next
        tlp_informes.Controls.Remove(id_end_informe)
        tlp_informes.Controls.Remove(lbx_informe)
        id_end_informe.Dispose()
        lbx_informe.Dispose()


        id_end_informe = funcion.crear_cuadro_herramienta(2, "id_end_informe", "", 0, 1)
        tlp_informes.Controls.Add(id_end_informe, 0, 0)
        tlp_informes.SetColumnSpan(id_end_informe, 3)


        lbx_informe = New ListBox
        lbx_informe.Name = "lbx_informe"
        lbx_informe.Dock = DockStyle.Fill
        lbx_informe.Visible = False
        tlp_informes.Controls.Add(lbx_informe, 0, 1)
        tlp_informes.SetRowSpan(lbx_informe, 3)
        tlp_informes.SetColumnSpan(lbx_informe, 3)


        ' Only live reports of this matter are offered, as id and code pairs.
        Dim consulta_datos As String = "SELECT id_end_informe as id, cod_end_informe as cod FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = funcion.consulta_lista_string(consulta_datos) 'todos_empleados

        Dim instra_emp As New Empleado(_asunto.ToString, todos_datos, Now)

        AddHandler id_end_informe.TextChanged, AddressOf instra_emp.tb_TextChanged
        AddHandler id_end_informe.TextChanged, AddressOf actualizar_datos_informe

        AddHandler id_end_informe.Click, AddressOf instra_emp.input_Click
        AddHandler lbx_informe.KeyUp, AddressOf instra_emp.lista_autocomplete_KeyUp

    End Sub
    ''' <summary>
    ''' Shows the chosen report's date as dd-MM-yyyy and its laboratory name on the two display
    ''' buttons of the report group. Text whose id part is not numeric changes nothing.
    ''' </summary>
    Public Sub actualizar_datos_informe(sender As TextBox, e As EventArgs)
        Dim fcn As New Funciones(_asunto, _auth_id, _id_cliente) 'funciones
        Dim txtb_id_informe As New TextBox
        txtb_id_informe = sender
        Dim id_end_informe As String = fcn.id_dato(txtb_id_informe.Text)
        If IsNumeric(id_end_informe) = True Then
            Dim datos_informe As New Hashtable
            datos_informe = fcn.datos_end_informe(CInt(id_end_informe))

            Dim dtp_remesa As String = ""

            Dim cb_laboratorio As Integer = -1


            For Each par_clave_valor_modulo As DictionaryEntry In datos_informe
                If par_clave_valor_modulo.Key = "Laboratorio" Then
                    cb_laboratorio = par_clave_valor_modulo.Value
                ElseIf par_clave_valor_modulo.Key = "Fecha_informe" Then
                    ' CDate reads a string value with the current culture, and the result is then
                    ' formatted day-first.
                    dtp_remesa = Format(CDate(par_clave_valor_modulo.Value), "dd-MM-yyyy")
                End If
            Next

            Dim gb_informe As New GroupBox
            For Each gb As GroupBox In fcn.ObtenerControles(Of GroupBox)(Me)
                If gb.Name = "gb_informes" Then
                    gb_informe = gb
                    Exit For
                End If
            Next
            For Each btn As Button In fcn.ObtenerControles(Of Button)(gb_informe)
                Dim dtp_informe_end As New Button
                If btn.Name = "dtp_informe" Then
                    dtp_informe_end = btn
                    dtp_informe_end.Text = dtp_remesa
                End If
                If btn.Name = "cb_laboratorio" Then
                    Dim cb_laboratorio_end As New Button
                    cb_laboratorio_end = btn
                    Dim laboratorio As String = fcn.Consulta_string("SELECT laboratorio FROM gstpr_calidad_laboratorios WHERE id_laboratorio = " & cb_laboratorio, "laboratorio")
                    cb_laboratorio_end.Text = laboratorio
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' Replaces the content of the results group with a fresh ACEPTADO/RECHAZADO panel on each
    ''' click; LimpiarYLiberarControles clears the group first.
    ''' </summary>
    Public Sub mostrar_resultados_informe(sender As Button, e As EventArgs)

        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim tlp_resultado As New TableLayoutPanel
        tlp_resultado = crear_tlp_resultado()

        Dim gb_resultado As New GroupBox
        For Each gb As GroupBox In funcion.ObtenerControles(Of GroupBox)(Me)
            If gb.Name = "gb_resultado" Then
                gb_resultado = gb
                Exit For
            End If
        Next

        Funciones.LimpiarYLiberarControles(gb_resultado)
        gb_resultado.Controls.Add(tlp_resultado)

    End Sub
    Public Function crear_tlp_resultado() As TableLayoutPanel
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_resultado As New TableLayoutPanel

        tlp_resultado.Location = New Point(1, 1)
        tlp_resultado.Name = "tlp_resultado"
        tlp_resultado.ColumnCount = 6
        tlp_resultado.RowCount = 2
        tlp_resultado.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_resultado.AutoSize = True
        tlp_resultado.Tag = 0

        For i = 0 To tlp_resultado.ColumnCount '
            tlp_resultado.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_resultado.ColumnCount))
        Next
        For i = 0 To tlp_resultado.RowCount - 1 '
            If i = 0 Then
                tlp_resultado.RowStyles.Add(New RowStyle(SizeType.Absolute, tlp_resultado.Width / tlp_resultado.ColumnCount - 1))
            Else
                tlp_resultado.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            End If
        Next

        tlp_resultado.Dock = DockStyle.Fill

        Dim bt_ceptado As New Button
        bt_ceptado = funcion.crear_cuadro_herramienta(5, "bt_ceptado", "ACEPTADO", 1, 1)
        bt_ceptado.AccessibleName = "Todos"
        bt_ceptado.Dock = DockStyle.Fill

        AddHandler bt_ceptado.Click, AddressOf informe_end

        Dim mostrar_end As New ToolTip
        ' The tooltip is disposed together with the panel, so replacing the panel through
        ' mostrar_resultados_informe leaves no tooltips behind.
        AddHandler tlp_resultado.Disposed, Sub(s, ev) mostrar_end.Dispose()
        mostrar_end.SetToolTip(bt_ceptado, "Informe favorable para todas las uniones marcadas y Ends seleccionados")


        tlp_resultado.Controls.Add(bt_ceptado, 0, 0)
        tlp_resultado.SetColumnSpan(bt_ceptado, 3)

        Dim bt_rechazado As New Button
        bt_rechazado = funcion.crear_cuadro_herramienta(5, "bt_rechazado", "RECHAZADO", 0, 1)
        bt_rechazado.Dock = DockStyle.Fill

        AddHandler bt_rechazado.Click, AddressOf mostrar_resultados_sectores

        mostrar_end.SetToolTip(bt_rechazado, "Abre los sectores para añadir resustados por separado")

        tlp_resultado.Controls.Add(bt_rechazado, 3, 0)
        tlp_resultado.SetColumnSpan(bt_rechazado, 3)

        Return tlp_resultado

    End Function

    ''' <summary>
    ''' Shows per-sector result buttons for the first union/test pair from ensayos_uniones only. The
    ''' requirement id comes from id_end_requerido, and calculo_sectores lists its sectors as
    ''' hashtables with "sector" and "nombre" keys. After earlier panels are removed, the new sector
    ''' panel goes into row 1 of the panel that holds the RECHAZADO button. With no selected pair,
    ''' nothing changes after the initial message.
    ''' </summary>
    Public Sub mostrar_resultados_sectores(sender As Button, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        MsgBox("Solo se aplica a la union y ensayo")
        Dim bt_rechazo_sector As New Button
        bt_rechazo_sector = sender
        Dim ensayo_seleccionado As New List(Of Hashtable)
        ensayo_seleccionado = ensayos_uniones()
        If ensayo_seleccionado.Count > 0 Then
            Dim dt_uniones As New Hashtable
            Dim _union As Integer

            Dim _end As Integer
            For Each par_clave_valor As DictionaryEntry In ensayo_seleccionado(0)
                If par_clave_valor.Key = "union" Then
                    _union = par_clave_valor.Value
                ElseIf par_clave_valor.Key = "end" Then
                    _end = par_clave_valor.Value
                End If
            Next

            Dim id_end_requerido As Integer = funcion.id_end_requerido(_union, _end)

            Dim lista_sectores_del_ensayo As New List(Of Hashtable)
            lista_sectores_del_ensayo = funcion.calculo_sectores(_union, _end, id_end_requerido)

            Dim tlp_resultados As New TableLayoutPanel
            ' The results panel is the clicked button's parent, so the sector panel lands beside
            ' the ACEPTADO and RECHAZADO buttons.
            tlp_resultados = bt_rechazo_sector.Parent
            For Each ctrl As Control In funcion.ObtenerControles(Of TableLayoutPanel)(tlp_resultados)
                tlp_resultados.Controls.Remove(ctrl)
            Next

            Dim tlp_sectores As New TableLayoutPanel
            tlp_sectores = tlp_resultado_sectores(lista_sectores_del_ensayo)
            tlp_resultados.AutoScroll = True
            tlp_resultados.Controls.Add(tlp_sectores, 0, 1)
            tlp_resultados.SetColumnSpan(tlp_sectores, 6)
            tlp_resultados.SetRowSpan(tlp_sectores, 3)
        End If

    End Sub
    ''' <summary>
    ''' Builds a five-column grid with one 30-pixel row per sector and at least four rows. The
    ''' sector name spans columns 0–1, and the A, RF and NA buttons fill columns 2–4, each named
    ''' with the sector id and a suffix so informe_end can read the id back. Example: two sectors
    ''' give four rows, the last two empty; six sectors give six rows. The fourth build argument is
    ''' 1 for A, 2 for RF and 0 for NA, and informe_end reads the button Tag as the result type.
    ''' </summary>
    Public Function tlp_resultado_sectores(lista_sctr As List(Of Hashtable)) As TableLayoutPanel
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_sectores As New TableLayoutPanel

        Dim contador As Integer = lista_sctr.Count

        tlp_sectores.Location = New Point(1, 1)
        tlp_sectores.Name = "tlp_resultado_sectores"
        tlp_sectores.ColumnCount = 5
        tlp_sectores.RowCount = IIf(contador > 4, contador, 4)
        tlp_sectores.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_sectores.AutoSize = True
        tlp_sectores.Tag = 0

        For i = 0 To tlp_sectores.ColumnCount '
            tlp_sectores.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_sectores.ColumnCount))
        Next
        For i = 0 To tlp_sectores.RowCount - 1 '
            tlp_sectores.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        Next

        tlp_sectores.Dock = DockStyle.Fill

        Dim a As Integer = 0
        For i = 0 To lista_sctr.Count - 1
            Dim nombre_sector As String = ""
            Dim id_sector As Integer
            For Each par_clave_valor As DictionaryEntry In lista_sctr(i)
                If par_clave_valor.Key = "sector" Then
                    id_sector = par_clave_valor.Value
                ElseIf par_clave_valor.Key = "nombre" Then
                    nombre_sector = par_clave_valor.Value
                End If
            Next

            Dim mostrar_end As New ToolTip
            Dim bt_sector_informe As New Button
            bt_sector_informe = funcion.crear_cuadro_herramienta(5, "bt_sector", nombre_sector, 0, 1)
            bt_sector_informe.Dock = DockStyle.Fill

            tlp_sectores.Controls.Add(bt_sector_informe, 0, a)
            tlp_sectores.SetColumnSpan(bt_sector_informe, 2)

            Dim bt_sector_infomde_a As New Button
            ' Example: sector 17 gives buttons named 17_a, 17_rf and 17_na.
            bt_sector_infomde_a = funcion.crear_cuadro_herramienta(5, id_sector & "_a", "A", 1, 1)
            bt_sector_infomde_a.Dock = DockStyle.Fill

            AddHandler bt_sector_infomde_a.Click, AddressOf informe_end
            mostrar_end.SetToolTip(bt_sector_infomde_a, "Aceptar Sector")

            tlp_sectores.Controls.Add(bt_sector_infomde_a, 2, a)

            Dim bt_sector_informe_rf As New Button
            bt_sector_informe_rf = funcion.crear_cuadro_herramienta(5, id_sector & "_rf", "RF", 2, 1)
            bt_sector_informe_rf.Dock = DockStyle.Fill
            AddHandler bt_sector_informe_rf.Click, AddressOf informe_end
            mostrar_end.SetToolTip(bt_sector_informe_rf, "Sector RF")
            tlp_sectores.Controls.Add(bt_sector_informe_rf, 3, a)

            Dim bt_sector_informe_na As New Button
            bt_sector_informe_na = funcion.crear_cuadro_herramienta(5, id_sector & "_na", "NA", 0, 1)
            bt_sector_informe_na.Dock = DockStyle.Fill

            AddHandler bt_sector_informe_na.Click, AddressOf informe_end

            mostrar_end.SetToolTip(bt_sector_informe_na, "Rechazar Sector")
            tlp_sectores.Controls.Add(bt_sector_informe_na, 4, a)

            a = a + 1

        Next


        Return tlp_sectores
    End Function
    ''' <summary>
    ''' Returns every pairing of a chosen test type with a selected grid row. Test ids come from
    ''' id_dato applied to the text of test-type buttons whose Tag is 1; union ids come from the
    ''' id_union cell of each selected row. Example: tests 3 and 5 with rows for unions 10 and 11
    ''' give union 10/test 3, union 11/test 3, union 10/test 5 and union 11/test 5. No chosen test
    ''' or no selected row gives an empty list. This reads selected rows, while
    ''' eliminar_end_de_remesa reads selected cells.
    ''' </summary>
    Public Function ensayos_uniones() As List(Of Hashtable)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim lista_uniones As New List(Of String)
        Dim lista_end As New List(Of String)

        Dim gb_informe As New GroupBox
        Dim tlp_end_desglosado As New TableLayoutPanel
        Dim dtg_desglose_remesa As New DataGridView

        For Each dtg As DataGridView In funcion.ObtenerControles(Of DataGridView)(Me)
            If dtg.Name = "dtg_desglose_remesa" Then
                dtg_desglose_remesa = dtg
                Exit For
            End If
        Next


        Dim gb_tipos_end As New GroupBox
        For Each gb As GroupBox In funcion.ObtenerControles(Of GroupBox)(Me)
            If gb.Name = "gb_tipos_end" Then
                gb_tipos_end = gb
            End If
        Next

        Dim tlp_tipos_end As New TableLayoutPanel
        For Each tlp As TableLayoutPanel In funcion.ObtenerControles(Of TableLayoutPanel)(gb_tipos_end)
            If tlp.Tag = "BTT" Then
                tlp_tipos_end = tlp
            End If
        Next

        For Each bt As Button In funcion.ObtenerControles(Of Button)(tlp_tipos_end)
            Dim bt_end_desglosado As New Button
            If bt.Tag = 1 Then 'si esta activado, contiene el tag 1
                bt_end_desglosado = bt
                lista_end.Add(funcion.id_dato(bt_end_desglosado.Text))
            End If
        Next

        For Each row In dtg_desglose_remesa.SelectedRows
            Dim id_union As Integer = dtg_desglose_remesa.Rows(row.index).cells("id_union").value
            ' The integer id is stored as text in the list, and both values of each pair are kept
            ' as strings.
            lista_uniones.Add(id_union)
        Next

        Dim lista_rechazados As New List(Of Hashtable)

        For Each end_malo As String In lista_end
            For Each union As String In lista_uniones
                Dim datos As New Hashtable From {{"union", union}, {"end", end_malo}}
                lista_rechazados.Add(datos)
            Next
        Next
        Return lista_rechazados

    End Function

    ''' <summary>
    ''' Passes the current union/test pairs to the change-batch form. An already open form named
    ''' Cambiar_remesa only gets its lista replaced and is focused. A new form opens only when
    ''' PermissionGuard allows it, and it receives user, permissions, matter and pairs before it is
    ''' shown.
    ''' </summary>
    Public Sub abrir_cambiar_remesa(sender As Object, e As EventArgs)

        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim frm_remesa As New Cambiar_remesa

        Dim hoja_abierta As Boolean = False

        For Each frm As Form In Application.OpenForms
            If frm.Name = "Cambiar_remesa" Then
                hoja_abierta = True
                frm_remesa = frm

            End If
        Next
        If hoja_abierta = True Then
            frm_remesa.lista = ensayos_uniones()
            frm_remesa.Focus()
        Else
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_cambiar_remesa", Me) Then
                frm_remesa = New Cambiar_remesa
                frm_remesa._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(frm_remesa, _permisos, _permisos_cptcn)

                frm_remesa._asunto = _asunto
                frm_remesa.lista = ensayos_uniones()
                frm_remesa.Show()
                frm_remesa.Focus()
            End If
        End If

    End Sub

End Class
