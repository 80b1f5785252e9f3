' Runs the maintenance form for the laboratory reports of one matter (_asunto). At load it builds
' its whole interface in code inside one TableLayoutPanel, and every handler later finds the
' controls it needs again by Name through Funciones.ObtenerControles instead of keeping them in
' fields. The caller sets the public fields before the form is shown, and each method builds its
' own Funciones from _asunto, _auth_id and _id_cliente. Choosing a report in the id_end_informe
' box drives actualizar_datos_informe, which refills the date, laboratory, linked shipments and
' breakdown grid. The buttons create or rename reports, upload and view documents, and open a
' transmittal panel that turns mailed files into reports by parsing a code and date from each file
' name.
Option Infer On

Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports OpenPop.Mime

Public Class End_Informe
    ''' <summary>
    ''' _asunto, _auth_id and _id_cliente are expected to be set before Load. Every method builds a
    ''' new Funciones from them, and _asunto is concatenated straight into SQL text as the matter
    ''' id, so it has to hold a valid integer id.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' The permission lists are read only in listar_remesa. There _permisos is checked for the
    ''' End_Remesa form, and both lists are handed on to that form through
    ''' PermissionGuard.PropagarPermisos.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    ''' <summary>
    ''' Filled in Load with the folder returned by crear_directorio, which always ends in a
    ''' backslash.
    ''' </summary>
    Public _ruta As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0

    ''' <summary>
    ''' Text placed in the id_end_informe box when the box is built and whenever the form gets
    ''' focus. Once the TextChanged handlers are attached, a change of text triggers
    ''' actualizar_datos_informe.
    ''' </summary>
    Public texto_informe As String

    ''' <summary>
    ''' Position in the list cycled by boton_opciones_MouseWheel. It is kept between wheel events
    ''' and is a single value for the whole form, not one per button.
    ''' </summary>
    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)
    ''' <summary>
    ''' Rows returned by the id/cod query of the matter's non-deleted reports. crear_tlp_informes
    ''' and cargar_informes reload it and hand it to the Empleado autocomplete object.
    ''' </summary>
    Public todos_datos As List(Of String)

    Public cadena_busqueda As String = ""


    ''' <summary>
    ''' Load clears the form, builds the report grid and maximizes the window. The title shows the
    ''' matter name read from the asuntos table.
    ''' </summary>
    Private Sub End_Informe_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_informes As New TableLayoutPanel

        ' Clearing first leaves the code-built panel as the only content, so the later lookups by
        ' Name, such as "tlp_informes", have one candidate.
        Me.Controls.Clear()

        Dim asunto As String = funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Me.Text = "Informes Laboratorio Asunto " & asunto

        tlp_informes = crear_tlp_informes()

        Me.Controls.Add(tlp_informes)
        ' Makes sure the fixed report folder exists before anything writes to it. The returned
        ' path keeps a trailing separator.
        _ruta = crear_directorio("C:\Solvirel_dodom\Control_Calidad\Informes\")
        Dim txtb_id As New TextBox
        Dim lsb As New ListBox
        For Each c As Control In funciones.ObtenerControles(Of TextBox)(tlp_informes)
            If c.Name = "id_end_informe" Then
                txtb_id = c
                Exit For
            End If
        Next

        For Each ct As Control In funciones.ObtenerControles(Of ListBox)(tlp_informes)
            If ct.Name = "lbx_informe" Then
                lsb = ct
                Exit For
            End If
        Next
        Me.WindowState = FormWindowState.Maximized
    End Sub


    ''' <summary>
    ''' Creates the folder only when it is absent; Directory.CreateDirectory also creates any
    ''' missing parent folders. It then returns the input with a backslash appended, whatever the
    ''' input already ends with, so "C:\a" becomes "C:\a\".
    ''' </summary>
    Private Function crear_directorio(ruta As String) As String
        ' Verificar si el directorio existe
        If Not Directory.Exists(ruta) Then
            ' Si no existe, crearlo
            Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"
    End Function

    ''' <summary>
    ''' Builds the whole screen on a 10 x 10 grid. Controls are found later by Name ("tlp_informes",
    ''' "id_end_informe", "lbx_informe", "dtp_informe", "cb_laboratorio", "gb_remesas",
    ''' "tlp_trasmital", "dtg_desglose_informe"), so these names must not change.
    ''' </summary>
    Public Function crear_tlp_informes() As TableLayoutPanel
        'via objeto Funciones
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        'usamos los metori=dos de este formulario como base.
        Dim tlp As New TableLayoutPanel
        tlp.Location = New Point(1, 1)
        tlp.Name = "tlp_informes"
        tlp.ColumnCount = 10
        tlp.RowCount = 10
        tlp.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp.AutoSize = True
        tlp.Tag = 0
        'anexamos columnas y filas.
        For c As Integer = 0 To tlp.ColumnCount - 1
            ' Each of the 10 columns gets Percent 1/10 = 0.1. Percent sizes are relative to each
            ' other, so the columns share the width equally.
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp.ColumnCount))
        Next
        For r As Integer = 0 To tlp.RowCount - 1
            ' Rows 1 to 5 are fixed at 30 pixels and hold the report box, date, laboratory and
            ' side boxes. Rows 0 and 6 to 9 each get Percent 1/(10-5) = 0.2, so those five rows
            ' split the remaining height equally. The breakdown grid uses rows 6 to 9.
            If r > 0 And r < 6 Then
                tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            Else
                tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / (tlp.RowCount - 5)))
            End If
        Next

        tlp.Dock = DockStyle.Fill

        'creamos el tlp para meter los botones dentro.
        Dim tlp_botones As New TableLayoutPanel
        ' Toolbar panel of 8 cells in one row. It sits at cell (0,0), and its buttons occupy cells
        ' 0 to 6.
        tlp_botones = funciones.crear_tlp(8, 1, "tlp_botones", 0)


        '****Creamos los botones y los anexamos.
        Dim bt_informe As New Button
        bt_informe = funciones.crear_cuadro_herramienta(5, "bt_informe", "", 0, 1)
        bt_informe.Dock = DockStyle.Fill
        Dim imagen As String

        'indico el acceso a la tabla de recursos de la imagen.
        imagen = "mas1"
        ' ResourceManager.GetObject looks the image up by resource name and yields Nothing when no
        ' resource of that name exists, which leaves the button without a background.
        bt_informe.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_informe.BackgroundImageLayout = ImageLayout.Zoom
        bt_informe.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_informe.Click, AddressOf nuevo_informe
        Dim toolTip As New ToolTip
        toolTip.SetToolTip(bt_informe, "crear un informe")
        tlp_botones.Controls.Add(bt_informe, 0, 0)

        Dim bt_informe_eliminar As New Button
        bt_informe_eliminar = funciones.crear_cuadro_herramienta(5, "bt_informe_eliminar", "", 0, 1)
        bt_informe_eliminar.Dock = DockStyle.Fill

        'indico el acceso a la tabla de recursos de la imagen.
        imagen = "menos1"
        bt_informe_eliminar.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_informe_eliminar.BackgroundImageLayout = ImageLayout.Zoom
        bt_informe_eliminar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_informe_eliminar.Click, AddressOf eliminar_informe
        toolTip.SetToolTip(bt_informe_eliminar, "Eliminar informe seleccionado")
        tlp_botones.Controls.Add(bt_informe_eliminar, 1, 0)

        Dim bt_informe_actualizar As New Button
        bt_informe_actualizar = funciones.crear_cuadro_herramienta(5, "bt_informe_actualizar", "", 0, 1)
        bt_informe_actualizar.Dock = DockStyle.Fill
        imagen = "actualizar1"
        bt_informe_actualizar.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_informe_actualizar.BackgroundImageLayout = ImageLayout.Zoom
        bt_informe_actualizar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_informe_actualizar.Click, AddressOf actualizar_informe
        toolTip.SetToolTip(bt_informe_actualizar, "actualizar datos informe")
        tlp_botones.Controls.Add(bt_informe_actualizar, 2, 0)

        ' Document type passed to the upload and viewer buttons and to the GestorDocumental below.
        ' subir_documento_informe reads its type back from the clicked button's Tag.
        Dim id_tipo_file As Integer = 70
        Dim documento As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_tipo_file)


        Dim bt_informe_pdf As New Button
        bt_informe_pdf = funciones.crear_cuadro_herramienta(5, "bt_informe_pdf", "", id_tipo_file, 1)
        bt_informe_pdf.Dock = DockStyle.Fill
        imagen = "duplicar"
        bt_informe_pdf.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_informe_pdf.BackgroundImageLayout = ImageLayout.Zoom
        bt_informe_pdf.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_informe_pdf.Click, AddressOf subir_documento_informe
        toolTip.SetToolTip(bt_informe_pdf, "subir documento")
        tlp_botones.Controls.Add(bt_informe_pdf, 3, 0)

        Dim bt_informe_visor As New Button
        bt_informe_visor = funciones.crear_cuadro_herramienta(5, "bt_informe_visor", "", id_tipo_file, 1)
        bt_informe_visor.Dock = DockStyle.Fill
        imagen = "ojo"
        bt_informe_visor.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_informe_visor.BackgroundImageLayout = ImageLayout.Zoom
        bt_informe_visor.TextImageRelation = TextImageRelation.ImageAboveText
        ' The viewer click goes straight to this GestorDocumental instance, which stays alive
        ' through the delegate for as long as the button keeps the handler.
        AddHandler bt_informe_visor.Click, AddressOf documento.ver_documento
        toolTip.SetToolTip(bt_informe_visor, "ver documento")
        tlp_botones.Controls.Add(bt_informe_visor, 4, 0)

        Dim bt_email As New Button
        bt_email = funciones.crear_cuadro_herramienta(5, "bt_enviar_email", "", 0, 1)
        bt_email.Dock = DockStyle.Fill
        imagen = "email"
        bt_email.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_email.BackgroundImageLayout = ImageLayout.Zoom
        bt_email.TextImageRelation = TextImageRelation.ImageAboveText
        toolTip.SetToolTip(bt_email, "generar excel y enviar por email")
        tlp_botones.Controls.Add(bt_email, 5, 0)

        Dim bt_descargar_mail As New Button
        bt_descargar_mail = funciones.crear_cuadro_herramienta(5, "bt_descargar_mail", "", 0, 1)
        bt_descargar_mail.Dock = DockStyle.Fill
        imagen = "logo_pdf"
        bt_descargar_mail.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_descargar_mail.BackgroundImageLayout = ImageLayout.Zoom
        bt_descargar_mail.TextImageRelation = TextImageRelation.ImageAboveText
        ' Opens the transmittal workflow in gb_trasmital, which lists the mailed report files
        ' still waiting to become reports.
        AddHandler bt_descargar_mail.Click, AddressOf trasmital_informes_end
        toolTip.SetToolTip(bt_descargar_mail, "crear los informes del laboratorio y guardarlos en pdf desde un email.")
        tlp_botones.Controls.Add(bt_descargar_mail, 6, 0)

        tlp.Controls.Add(tlp_botones, 0, 0)
        ' Spanning six columns keeps the toolbar clear of gb_trasmital, which occupies columns 6
        ' to 9 of rows 0 to 5.
        tlp.SetColumnSpan(tlp_botones, 6)

        '****Fin de creacion de botones y los anexamos.****'

        'creamos el label para fechas
        Dim lb_fecha As New Label
        lb_fecha = funciones.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tlp.Controls.Add(lb_fecha, 3, 1)

        'Creamos el DateTimePicker para la fecha.
        Dim dtp_informe As New DateTimePicker
        ' The picker's value becomes the report date, formatted yyyy-MM-dd, in nuevo_informe and
        ' actualizar_informe. actualizar_datos_informe sets it from the stored date.
        dtp_informe = funciones.crear_cuadro_herramienta(3, "dtp_informe", "", 1, 1)
        tlp.Controls.Add(dtp_informe, 4, 1)

        'Creamos el label laboratorio
        Dim lb_laboratorio As New Label
        lb_laboratorio = funciones.crear_cuadro_herramienta(4, "lb_laboratorio", "LAB", 0, 1)
        tlp.Controls.Add(lb_laboratorio, 3, 2)
        'creamos el combo laboratorio
        Dim cb_laboratorio As New ComboBox
        cb_laboratorio = funciones.crear_cuadro_herramienta(1, "cb_laboratorio", "", 0, 1)
        Dim tabla_laboratorios As New DataTable
        tabla_laboratorios = funciones.Consulta_datatable("SELECT * FROM gstpr_calidad_laboratorios")

        ' The combo shows the laboratorio column and uses id_laboratorio as its value.
        ' SelectedValue is therefore the lab id read by nuevo_informe, actualizar_informe and
        ' tabla_asignar_pdf_isometrico.
        funciones.cargar_combobox2(cb_laboratorio, tabla_laboratorios, "laboratorio", "id_laboratorio")
        tlp.Controls.Add(cb_laboratorio, 4, 2)
        tlp.SetColumnSpan(cb_laboratorio, 2)
        'comprobamos si hay end_informes en el asunto para cargarlos al abrir.....y lo incluimos en el formulario.

        Dim tb_id_informe As New TextBox
        Dim lbx_informe As New ListBox
        tb_id_informe = funciones.crear_cuadro_herramienta(2, "id_end_informe", "", 0, 1)
        ' The text is set before the TextChanged handlers are attached further down, so this
        ' assignment fires neither the autocomplete nor actualizar_datos_informe.
        tb_id_informe.Text = texto_informe
        tb_id_informe.Font = New Font("arial", 15, FontStyle.Bold)

        tlp.Controls.Add(tb_id_informe, 0, 1)
        tlp.SetColumnSpan(tb_id_informe, 3)

        lbx_informe.Name = "lbx_informe"
        lbx_informe.Dock = DockStyle.Fill
        ' Hidden list under the report box, in rows 2 to 5 of columns 0 to 2, that the Empleado
        ' handlers below work with.
        lbx_informe.Visible = False
        tlp.Controls.Add(lbx_informe, 0, 2)
        tlp.SetRowSpan(lbx_informe, 4)
        tlp.SetColumnSpan(lbx_informe, 3)




        'creamos el autocompletar.
        Dim consulta_datos As String = "SELECT id_end_informe as id, cod_end_informe as cod FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        ' Only reports of this matter without a deletion date (f_eliminar IS NULL) are offered.
        ' The id and cod columns are the data handed to Empleado.
        todos_datos = funciones.consulta_lista_string(consulta_datos)
        Dim auto As New Empleado(_asunto, todos_datos, Now)

        ' Both handlers run on each text change, in the order they were attached: the autocomplete
        ' first, then actualizar_datos_informe. The second one only acts once the text contains
        ' ')' and yields a numeric id.
        AddHandler tb_id_informe.TextChanged, AddressOf auto.tb_TextChanged
        AddHandler tb_id_informe.TextChanged, AddressOf actualizar_datos_informe
        AddHandler tb_id_informe.Click, AddressOf auto.input_Click
        AddHandler lbx_informe.KeyUp, AddressOf auto.lista_autocomplete_KeyUp

        'comprobamos si hay end_desglose_informe reevstidos en la tabla de gstpr_wm_end_requeridos_r_i
        Dim mostrar_desglose As Integer

        'construir la consulta para comprobar que esten rellenos los end_requeridos y que se haya completado por desgloses, hay que crearla cada vez que se cambia el end y el asunto o se crea uno nuevo.

        Dim dtg_desglose_informe As New DataGridView
        Dim dt_desglose_informe As New DataTable

        If mostrar_desglose Then
            dt_desglose_informe = funciones.Consulta_datatable(ConsultaInforme(_asunto, funciones.id_dato(tb_id_informe.Text)))
            dtg_desglose_informe = funciones.crear_datagridview(dt_desglose_informe, "dtg_desglose_informe", 2, 0)
            tlp.Controls.Add(dtg_desglose_informe, 0, 6)
            tlp.SetColumnSpan(dtg_desglose_informe, 10)
            tlp.SetRowSpan(dtg_desglose_informe, 4)
        End If

        Dim gb_desglose_button As New GroupBox
        gb_desglose_button.Name = "gb_desglose_button"
        gb_desglose_button.Text = "Acciones sobre Listado"
        gb_desglose_button.Tag = "0"
        gb_desglose_button.Margin = New Padding(3)
        gb_desglose_button.FlatStyle = FlatStyle.Standard
        gb_desglose_button.Dock = DockStyle.Fill

        Dim tlp_desglose_button As New TableLayoutPanel
        tlp_desglose_button = tlp_desglose_button_informe()

        gb_desglose_button.Controls.Add(tlp_desglose_button)

        ' The grid actions box sits at (3,4) and spans columns 3-4 and rows 4-5, below the date
        ' and laboratory controls.
        tlp.Controls.Add(gb_desglose_button, 3, 4)
        tlp.SetColumnSpan(gb_desglose_button, 2)
        tlp.SetRowSpan(gb_desglose_button, 2)

        ' actualizar_datos_informe fills this box with the shipments linked to the chosen report.
        Dim gb_remesas As New GroupBox
        gb_remesas.Name = "gb_remesas"
        gb_remesas.Text = "Remesas vinculadas"
        gb_remesas.Dock = DockStyle.Fill

        ' Shipments box in column 5, rows 3 to 5. Its content is replaced each time a report is
        ' chosen.
        tlp.Controls.Add(gb_remesas, 5, 3)
        tlp.SetRowSpan(gb_remesas, 3)

        Dim gb_trasmital As New GroupBox
        gb_trasmital.Name = "gb_trasmital"
        gb_trasmital.Text = "Trasmital informes"
        gb_trasmital.Tag = "1"
        gb_trasmital.Margin = New Padding(3)
        gb_trasmital.FlatStyle = FlatStyle.Standard
        gb_trasmital.Dock = DockStyle.Fill

        Dim tlp_trasmital As New TableLayoutPanel
        ' The 5 x 5 inner panel is left empty here. trasmital_informes_end clears and fills it,
        ' and the transmittal handlers find it by the name tlp_trasmital.
        tlp_trasmital = funciones.crear_tlp(5, 5, "tlp_trasmital", 0)

        gb_trasmital.Controls.Add(tlp_trasmital)

        ' Occupies columns 6-9 and rows 0-5 on the right side of the form.
        tlp.Controls.Add(gb_trasmital, 6, 0)
        tlp.SetColumnSpan(gb_trasmital, 4)
        tlp.SetRowSpan(gb_trasmital, 6)
        Return tlp
    End Function

    ''' <summary>
    ''' Replaces the report box and its list with new controls so the autocomplete source is queried
    ''' again, which makes a report just created or renamed appear. The box's previous text is
    ''' written back at the end.
    ''' </summary>
    Public Sub cargar_informes(ByVal txtb As TextBox, ByVal lstbx As ListBox)
        'via objeto Funciones
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_informe As String = ""
        ' The text is saved before the old box is removed. An empty box leaves id_informe empty.
        If txtb.TextLength > 0 Then
            id_informe = txtb.Text


        End If


        Dim tlp_informes As New TableLayoutPanel


        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_informes" Then
                tlp_informes = c
                Exit For
            End If
        Next

        'usamos los metori=dos de este formulario como base.

        'eliminamos el textbox y el listbox
        tlp_informes.Controls.Remove(txtb)
        tlp_informes.Controls.Remove(lstbx)

        'para colocar en su sitio tendriamos que saber la row y column

        Dim id_end_informe As New TextBox
        ' The old box and list have left the panel without being disposed, so after this only the
        ' new controls carry the names id_end_informe and lbx_informe.
        id_end_informe = funciones.crear_cuadro_herramienta(2, "id_end_informe", "", 0, 1)
        id_end_informe.Font = New Font("arial", 15, FontStyle.Bold)
        id_end_informe.Text = texto_informe

        ' Uses the same cell and span as in crear_tlp_informes, so the layout does not shift.
        tlp_informes.Controls.Add(id_end_informe, 0, 1)
        tlp_informes.SetColumnSpan(id_end_informe, 3)


        Dim lbx_informe As New ListBox
        lbx_informe.Name = "lbx_informe"
        lbx_informe.Dock = DockStyle.Fill
        lbx_informe.Visible = False

        tlp_informes.Controls.Add(lbx_informe, 0, 2)

        tlp_informes.SetRowSpan(lbx_informe, 4)
        tlp_informes.SetColumnSpan(lbx_informe, 3)

        'creamos el autocompletar.
        Dim consulta_datos As String = "SELECT id_end_informe as id, cod_end_informe as cod FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        todos_datos = funciones.consulta_lista_string(consulta_datos)
        Dim auto As New Empleado(_asunto, todos_datos, Now)
        AddHandler id_end_informe.TextChanged, AddressOf auto.tb_TextChanged
        AddHandler id_end_informe.TextChanged, AddressOf actualizar_datos_informe
        AddHandler id_end_informe.Click, AddressOf auto.input_Click
        AddHandler lbx_informe.KeyUp, AddressOf auto.lista_autocomplete_KeyUp
        ' The handlers are attached by now, so restoring the saved text fires the autocomplete and
        ' actualizar_datos_informe. That reloads the date, laboratory, shipments and grid for the
        ' report.
        id_end_informe.ResetText()
        id_end_informe.Text = id_informe

    End Sub

    ''' <summary>
    ''' Cycles the button's text through the rows returned by the SQL held in its Tag, one step per
    ''' wheel event. Each entry has to contain ')' because the part after it is drawn as the button
    ''' image; otherwise texto(1) is out of range.
    ''' </summary>
    Sub boton_opciones_MouseWheel(sender As Object, e As MouseEventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_check As Button
        bt_check = sender
        Dim lista_check As List(Of String)
        ' The query runs again on every wheel event, so the list follows the current data.
        lista_check = funciones.consulta_lista_string(bt_check.Tag)


        If lista_check.Count <> 0 Then
            ' Wheel up (positive Delta) moves backwards and wraps from the first entry to the
            ' last. With 3 entries and orden 0, orden becomes -1 and then 2.
            If e.Delta > 0 Then
                orden -= 1
                orden = IIf(orden < 0, lista_check.Count - 1, orden)
                ' Reachable here only when orden was already past the end, for example when the
                ' list got shorter since the last event. It then restarts at entry 0.
                If orden > lista_check.Count - 1 Then
                    bt_check.Text = lista_check(0)
                    Dim texto() As String = bt_check.Text.Split(")")
                    Dim bm As Bitmap
                    bm = funciones.convertir_texto_imagen(texto(1), 0, 20)
                    bt_check.BackgroundImage = bm
                    bt_check.BackgroundImageLayout = ImageLayout.Center
                    bt_check.TextImageRelation = TextImageRelation.ImageAboveText
                    ' The text colour is transparent so only the image drawn from the text after
                    ' ')' shows. The full entry stays in Text.
                    bt_check.ForeColor = Color.Transparent
                    bt_check.TextAlign = ContentAlignment.BottomLeft
                    orden = 0
                Else
                    bt_check.Text = lista_check(orden)
                    Dim texto() As String = bt_check.Text.Split(")")
                    Dim bm As Bitmap
                    bm = funciones.convertir_texto_imagen(texto(1), 0, 20)
                    bt_check.BackgroundImage = bm
                    bt_check.BackgroundImageLayout = ImageLayout.Center
                    bt_check.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_check.ForeColor = Color.Transparent
                    bt_check.TextAlign = ContentAlignment.BottomLeft
                End If
            Else
                ' Wheel down moves forwards, and passing the last entry shows entry 0 and resets
                ' orden. With 3 entries, orden 2 becomes 3, so entry 0 is shown and orden is set
                ' to 0.
                orden += 1
                orden = IIf(orden < 0, lista_check.Count - 1, orden)
                If orden > lista_check.Count - 1 Then
                    bt_check.Text = lista_check(0)
                    Dim texto() As String = bt_check.Text.Split(")")
                    Dim bm As Bitmap
                    bm = funciones.convertir_texto_imagen(texto(1), 0, 20)
                    bt_check.BackgroundImage = bm
                    bt_check.BackgroundImageLayout = ImageLayout.Center
                    bt_check.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_check.ForeColor = Color.Transparent
                    bt_check.TextAlign = ContentAlignment.BottomLeft
                    orden = 0

                Else
                    bt_check.Text = lista_check(orden)
                    Dim texto() As String = bt_check.Text.Split(")")
                    Dim bm As Bitmap
                    bm = funciones.convertir_texto_imagen(texto(1), 0, 20)
                    bt_check.BackgroundImage = bm
                    bt_check.BackgroundImageLayout = ImageLayout.Center
                    bt_check.TextImageRelation = TextImageRelation.ImageAboveText
                    bt_check.ForeColor = Color.Transparent
                    bt_check.TextAlign = ContentAlignment.BottomLeft
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reloads every dependent control for the report named in the box. Nothing happens until the
    ''' text contains ')' and id_dato gives a numeric id, so partial typing leaves the screen
    ''' unchanged.
    ''' </summary>
    Public Sub actualizar_datos_informe(ByVal sender As TextBox, e As EventArgs)
        ' Layout is suspended while controls are removed and added, and resumed once at the end,
        ' including on the paths where nothing changed.
        Me.SuspendLayout()

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tb_end_informe As New TextBox
        tb_end_informe = sender

        If tb_end_informe.Text.Contains(")") Then
            Dim id_end_informe As String = funciones.id_dato(tb_end_informe.Text)
            If IsNumeric(id_end_informe) Then
                Dim h_end_informe As New Hashtable
                ' datos_end_informe returns a Hashtable, of which only the Laboratorio and
                ' Fecha_informe entries are used. An empty table skips the whole refresh.
                h_end_informe = funciones.datos_end_informe(CInt(id_end_informe))
                If h_end_informe.Count Then
                    Dim f_informe As String = ""
                    Dim laboratorio As Integer = -1
                    Dim enumerador As IDictionaryEnumerator = h_end_informe.GetEnumerator()
                    While enumerador.MoveNext()
                        Dim d As DictionaryEntry = enumerador.Current
                        If d.Key = "Laboratorio" Then
                            laboratorio = d.Value
                        ElseIf d.Key = "Fecha_informe" Then
                            ' The date is normalised to yyyy-MM-dd with the invariant culture and
                            ' parsed back the same way for the picker. If there is no
                            ' Fecha_informe entry, f_informe stays empty and ParseExact throws a
                            ' FormatException.
                            f_informe = CDate(d.Value).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                        End If
                    End While

                    Dim tlp_informes As New TableLayoutPanel

                    ' There is no Exit For here, so the last panel with that name wins;
                    ' crear_tlp_informes creates only one.
                    For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
                        If c.Name = "tlp_informes" Then
                            tlp_informes = c
                        End If
                    Next
                    For Each c As Control In funciones.ObtenerControles(Of DateTimePicker)(tlp_informes)
                        If c.Name = "dtp_informe" Then
                            Dim dtp As New DateTimePicker
                            dtp = c
                            dtp.ResetText()
                            dtp.Value = DateTime.ParseExact(f_informe, "yyyy-MM-dd", CultureInfo.InvariantCulture)
                        End If
                    Next

                    For Each c As Control In funciones.ObtenerControles(Of ComboBox)(tlp_informes)
                        If c.Name = "cb_laboratorio" Then
                            Dim cb As New ComboBox
                            cb = c
                            ' The selection is cleared first, then set by lab id. laboratorio
                            ' stays -1 when the hashtable had no Laboratorio entry.
                            cb.SelectedIndex = -1
                            cb.SelectedValue = laboratorio
                        End If
                    Next
                    '*** Externalizar la siguiente actualizacion de datos de remesas_vinculados.
                    Dim gb_remesas As New GroupBox
                    For Each c As Control In funciones.ObtenerControles(Of GroupBox)(tlp_informes)
                        If c.Name = "gb_remesas" Then
                            gb_remesas = c
                            ' The shipments box is emptied, then refilled below with a fresh
                            ' remesas_vinculados panel for this report id.
                            gb_remesas.Controls.Clear()
                        End If
                    Next
                    Dim tlp_remesas_vinculados As New TableLayoutPanel
                    tlp_remesas_vinculados = remesas_vinculados(CInt(id_end_informe))
                    gb_remesas.Controls.Add(tlp_remesas_vinculados)

                    'Obtenemos los datos desglosados
                    Dim dtg_desglose_informe As New DataGridView
                    For Each c As Control In funciones.ObtenerControles(Of DataGridView)(tlp_informes)
                        If c.Name = "dtg_desglose_informe" Then
                            dtg_desglose_informe = c
                            ' Any existing breakdown grid is removed and disposed so it can be
                            ' rebuilt with this report's columns. The columns differ per report
                            ' because ConsultaInforme pivots on the report's END codes.
                            tlp_informes.Controls.Remove(dtg_desglose_informe)
                            dtg_desglose_informe.Dispose()
                        End If
                    Next

                    'revisamos si existe el datagridview anexo a la lista.
                    'entonces prodcemos a actualizarla con los datos del end.
                    Dim d_sql As New DataTable

                    ' Counts the distinct END codes linked to the report through non-deleted
                    ' links. The same subquery feeds the column list in ConsultaInforme, so the
                    ' grid is built only when at least one code exists and the pivot has columns.
                    d_sql = funciones.Consulta_datatable("SET @informe = " & id_end_informe & "; SELECT DISTINCT e.cod_end FROM gstpr_wm_end_requeridos_r_i as ri " & vbCrLf &
                                    "LEFT JOIN gstpr_wm_end_requeridos as r on r.id_end_requerido=ri.id_end_requerido and r.f_eliminar IS NULL" & vbCrLf &
                                    "LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end WHERE ri.id_end_informe= @informe AND ri.f_eliminar IS NULL ORDER BY e.orden ASC")

                    If d_sql.Rows.Count Then
                        'iniciamos la creacion del datagridview
                        Dim dt As New DataTable

                        dt = funciones.Consulta_datatable(ConsultaInforme(_asunto, CInt(funciones.id_dato(id_end_informe))))
                        dtg_desglose_informe = funciones.crear_datagridview(dt, "dtg_desglose_informe", 2, 0)
                        tlp_informes.Controls.Add(dtg_desglose_informe, 0, 6)
                        tlp_informes.SetColumnSpan(dtg_desglose_informe, 10)
                        tlp_informes.SetRowSpan(dtg_desglose_informe, 4)
                    End If

                End If
            End If
        End If
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Builds a three-column panel with one button per distinct shipment linked to the report
    ''' through non-deleted links. Each button opens its shipment through listar_remesa.
    ''' </summary>
    Public Function remesas_vinculados(id_end_informe As Integer) As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        'Creamos el espacio y la interface
        Dim tlp_remesas_vinculados As New TableLayoutPanel

        Dim dt_remesas As New DataTable
        dt_remesas = funciones.Consulta_datatable("SELECT DISTINCT r.cod_end_remesa as cod, r.id_end_remesa as id FROM gstpr_wm_end_requeridos_r_i as ri LEFT JOIN gstpr_wm_end_remesas as r on r.id_end_remesa=ri.id_end_remesa " & vbNewLine &
                                                  "WHERE ri.f_eliminar IS NULL AND r.id_end_remesa IS NOT NULL AND ri.id_end_informe = " & id_end_informe)

        'vamos a anexar buttones con cada uno de los codigos encontrados en la consulta anterior.
        'buscamos el numero de filas necesarios
        Dim nr As Integer = dt_remesas.Rows.Count

        ' Works out the rows needed at three buttons per row, rounded up. 7 shipments give 7 Mod 3
        ' = 1, so 7 \ 3 + 1 = 3 rows; 6 shipments give exactly 2.
        Dim nfr As Integer = IIf(nr Mod 3 <> 0, (nr \ 3) + 1, nr \ 3)

        ' Adds one row beyond nfr, and every row is fixed at 35 pixels. With no shipments the
        ' panel is a single empty row.
        tlp_remesas_vinculados = funciones.crear_tlp(3, nfr + 1, "tlp_remesas_vinculados", 0)

        For r As Integer = 0 To tlp_remesas_vinculados.RowCount - 1
            tlp_remesas_vinculados.RowStyles.Add(New RowStyle(SizeType.Absolute, 35))
        Next
        If nr Then
            Dim fila As Integer = 0
            Dim columna As Integer = 0
            For Each dtr As DataRow In dt_remesas.Rows
                'anexamos el datatow
                Dim bt_remesa As New Button
                ' The button's Name is the shipment id and its Text is the shipment code.
                ' listar_remesa passes the Text on as texto_remesa.
                bt_remesa = funciones.crear_cuadro_herramienta(5, dtr("id"), dtr("cod"), 0, 1)
                bt_remesa.Dock = DockStyle.Fill
                AddHandler bt_remesa.MouseClick, AddressOf listar_remesa

                tlp_remesas_vinculados.Controls.Add(bt_remesa, columna, fila)
                ' Fills left to right. After column 2 the next button goes to column 0 of the next
                ' row, so the fourth shipment lands at (0,1).
                If columna >= 2 Then
                    columna = 0
                    fila += 1
                Else
                    columna += 1
                End If

            Next


        End If



        'Creamos la tabla tlp_remesa_vinculados y anexamos los botones con las end_remesas incluidas en el end_informes.
        Return tlp_remesas_vinculados

    End Function

    ''' <summary>
    ''' Four-column action panel for the breakdown grid, each column at Percent 1/4 = 0.25. Only
    ''' cell (0,0) holds a button, the delete-test button wired to eliminar_end_de_informe.
    ''' </summary>
    Public Function tlp_desglose_button_informe() As TableLayoutPanel
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_desglose_button As New TableLayoutPanel
        tlp_desglose_button = funciones.crear_tlp(4, 1, "tlp_desglose_button", 0)
        'añadimos las columnas
        For c As Integer = 0 To tlp_desglose_button.ColumnCount - 1
            tlp_desglose_button.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_desglose_button.ColumnCount))
        Next

        Dim imagen As String
        Dim toolTip As New ToolTip
        'anexamos un boton para eliminar el ensayo seleccionado.
        Dim bt_eliminar As New Button
        bt_eliminar = funciones.crear_cuadro_herramienta(5, "bt_eliminar", "", 0, 1)
        bt_eliminar.Dock = DockStyle.Fill
        imagen = "menos1"
        bt_eliminar.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_eliminar.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_eliminar.MouseClick, AddressOf eliminar_end_de_informe
        toolTip.SetToolTip(bt_eliminar, "eliminar ensayo seleccionado")
        tlp_desglose_button.Controls.Add(bt_eliminar, 0, 0)


        Return (tlp_desglose_button)

    End Function

    ''' <summary>
    ''' Creates a report from the chosen laboratory, the picker date and a name typed by the user.
    ''' It writes one row to gstpr_wm_end_informes, then the report's three characteristic rows, and
    ''' finally cargar_informes refreshes the report box.
    ''' </summary>
    Public Sub nuevo_informe(sender As Button, e As EventArgs)
        'via objeto Funciones
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim existe As Boolean
        Dim id_informe As Integer = -1
        Dim f_informe As String = ""
        Dim laboratorio As String = ""
        Dim laboratorio_final As String = ""
        Dim id_laboratorio As Integer
        Dim end_informe As String
        Dim id_laboratorio_final As Integer = -1
        Dim id_asunto As Integer
        Dim informe As String = ""


        Dim tlp_informes As New TableLayoutPanel


        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_informes" Then
                tlp_informes = c
                Exit For
            End If
        Next
        Dim tb_end_informe As New TextBox
        Dim lbx_informe As New ListBox
        Dim dtp_informe As New DateTimePicker
        Dim cb_laboratorio As New ComboBox

        For Each c As Control In funciones.ObtenerControles(Of TextBox)(tlp_informes)
            If c.Name = "id_end_informe" Then
                tb_end_informe = c

                'Extraemos el id_end_informe si es que existe.


                If tb_end_informe.Text.Contains("(") Then
                    id_informe = CInt(funciones.id_dato(tb_end_informe.Text))
                End If
                Exit For
            End If
        Next

        For Each c As Control In funciones.ObtenerControles(Of ListBox)(tlp_informes)
            If c.Name = "lbx_informe" Then
                lbx_informe = c
                Exit For
            End If
        Next


        For Each c As Control In funciones.ObtenerControles(Of DateTimePicker)(tlp_informes)
            If c.Name = "dtp_informe" Then
                dtp_informe = c
                Exit For
            End If
        Next


        For Each c As Control In funciones.ObtenerControles(Of ComboBox)(tlp_informes)
            If c.Name = "cb_laboratorio" Then
                cb_laboratorio = c
                Exit For
            End If
        Next

        f_informe = dtp_informe.Value.ToString("yyyy-MM-dd")
        ' With no laboratory chosen, SelectedValue is Nothing, which converts to 0 and is rejected
        ' by the check below.
        id_laboratorio_final = cb_laboratorio.SelectedValue
        laboratorio = cb_laboratorio.Text

        ' InputBox returns an empty string when the user cancels, so cancelling ends in the same
        ' "Datos incorrectos" message.
        informe = InputBox("Introduce el nombre de la nueva informe", "CREAR informe", "")
        If id_laboratorio_final <= 0 Or f_informe.Trim = "" Or informe.Trim = "" Then
            MsgBox("Datos incorrectos")
            Exit Sub
        End If

        'comprobamos si existe un informe con el mismo nombre
        existe = funciones.existe_end_informe(informe, -1)

        ' Name uniqueness is checked by existe_end_informe with -1 as its second argument. A
        ' duplicate name stops the process before any row is written.
        If existe = False Then
            'creamos el end si no exite y tenemos su id
            Dim dt_end_informe As New DataTable
            dt_end_informe.Columns.Add("cod_end_informe")
            dt_end_informe.Columns.Add("id_asunto")
            dt_end_informe.Columns.Add("e_crear")
            dt_end_informe.Columns.Add("f_crear")
            ' Values are added in the column order above: code, matter, creating user, creation
            ' time.
            dt_end_informe.Rows.Add(informe, _asunto, _auth_id, Now)
            ' The value returned by insert_tabla is taken as the new report id and stored with
            ' each characteristic row.
            id_informe = funciones.insert_tabla(dt_end_informe, "gstpr_wm_end_informes")

            '*** Creamos los datos para la tabla: gstpr_wm_datos_caracteristicas_end_informe
            Dim dt_carac_valor As New DataTable
            dt_carac_valor.Columns.Add("id_end_informe")
            dt_carac_valor.Columns.Add("id_caracteristica")
            dt_carac_valor.Columns.Add("id_valor")
            dt_carac_valor.Columns.Add("valor")
            dt_carac_valor.Columns.Add("e_crear")
            dt_carac_valor.Columns.Add("f_crear")

            Dim cc, iv As Integer
            Dim v As String

            ' Characteristics 89, 90 and 91 hold the name, laboratory and date, and
            ' actualizar_informe later compares against the same three ids. The table is cleared
            ' on each pass, so every insert_tabla call receives exactly one row.
            For cc = 89 To 91
                dt_carac_valor.Rows.Clear()
                Select Case cc
                    'nombre del informe
                    Case Is = 89
                        iv = id_informe
                        v = informe
                        ' For the name, id_valor repeats the report id. actualizar_informe reads
                        ' the report id back from this field.
                        dt_carac_valor.Rows.Add(id_informe, cc, iv, v, _auth_id, Now)
                        funciones.insert_tabla(dt_carac_valor, "gstpr_wm_datos_caracteristicas_end_informe")
                        'id laboratorio
                    Case Is = 90
                        iv = id_laboratorio_final
                        v = laboratorio
                        dt_carac_valor.Rows.Add(id_informe, cc, iv, v, _auth_id, Now)
                        funciones.insert_tabla(dt_carac_valor, "gstpr_wm_datos_caracteristicas_end_informe")
                        'F_informes
                    Case Is = 91
                        ' The date has no id, so id_valor is 0 and the yyyy-MM-dd text goes in
                        ' valor.
                        iv = 0
                        v = f_informe
                        dt_carac_valor.Rows.Add(id_informe, cc, iv, v, _auth_id, Now)
                        funciones.insert_tabla(dt_carac_valor, "gstpr_wm_datos_caracteristicas_end_informe")

                End Select
            Next


            'Si todo va bien, terminamos el proceso actualizando el listado de informes creados
            cargar_informes(tb_end_informe, lbx_informe)
            MsgBox("Se ha creado el informe " & informe)

        Else
            MsgBox("Existe un informe con el mismo nombre. Proceso cancelado")
        End If

    End Sub

    ''' <summary>
    ''' Always refuses: it only shows the message and returns, and touches no data.
    ''' </summary>
    Public Sub eliminar_informe(sender As Button, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        MsgBox("Actualmente no se pueden eliminar informes, pues no es posible revertir el estado de las uniones incluidas en el informe")
        Return

    End Sub
    Public Function ConsultaInforme(asunto As Integer, informe As Integer) As String
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)


        '*************************************************consulta:
        Dim sql As String = "SET @sql =NULL;
SET @informe = " & informe & ";
SET @asunto =" & asunto & ";
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.cod_end = ""', a.cod_end, '"" THEN b.estado_end ELSE NULL END) AS ""', a.cod_end, '""' )) 

INTO @sql
FROM
	( SELECT DISTINCT e.cod_end FROM gstpr_wm_end_requeridos_r_i as ri 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_end_requerido=ri.id_end_requerido and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end WHERE ri.id_end_informe= @informe AND ri.f_eliminar IS NULL ORDER BY e.orden ASC) AS a;

	SET @sql = CONCAT( 'SELECT b.id_union, b.id_isometrico, b.id_end_requerido, b.id_end_requerido_r_i, b.asunto, b.cod_isometrico as Línea, b.cod_union as " & Chr(96) & "Nº Unión" & Chr(96) & ", 
b.Tamaño, b.tipo_union, b.cod_ubicacion, ', @sql, ' FROM (SELECT DISTINCT u.id_union, i.id_isometrico, r.id_end_requerido, i.cod_isometrico, ri.id_end_requerido_r_i, 
a.asunto, u.cod_union, d.diametro_pulgadas as Tamaño, t.tipo_union, z.cod_ubicacion, m.material, e.cod_end, 
IF(r.liberado=1, \'LIBERADO\', \'RECHAZADO\') AS estado_end 
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
LEFT JOIN gstpr_wm_ubicacion as z on z.id_ubicacion =g.zona_trabajo
LEFT JOIN gstpr_iso_material as me on me.id_material=g.material
LEFT JOIN gstpr_iso_materiales_end as m on m.id_materiales_porcentaje_end=me.id_material_end
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union = u.id_union 
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end
LEFT JOIN gstpr_wm_end_sectores as s on s.id_end_requerido=r.id_end_requerido
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido and ri.f_eliminar IS NULL
LEFT JOIN asuntos as a on a.id_asunto=i.id_asunto
WHERE u.f_eliminar IS NULL and i.f_eliminar IS NULL AND g.f_eliminar IS NULL AND u.id_isometrico IN (SELECT id_isometrico FROM gstpr_wm_isometricos WHERE id_asunto = @asunto) and ri.id_end_informe = @informe) as b GROUP BY b.id_end_requerido ORDER BY b.id_isometrico, b.id_union');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

        ' With codes A and B linked, the result gets columns A and B, each holding LIBERADO or
        ' RECHAZADO from that row's r.liberado. In the VB text, doubled quotes become the quotes
        ' around the generated aliases, and Chr(96) puts backticks around the Nº Unión alias. With
        ' no linked code, @sql stays NULL and CONCAT yields NULL; actualizar_datos_informe calls
        ' this only after finding a code.
        Return sql
    End Function

    ''' <summary>
    ''' Removes the tests of the selected grid rows from the report. Each row is confirmed
    ''' separately and cancelled through anular_ensayo_de_informe. The unions of the successful rows
    ''' then get a state update of type 3, and the grid is queried again.
    ''' </summary>
    Public Sub eliminar_end_de_informe(sender As Button, e As MouseEventArgs)
        'via objeto Funciones
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim tlp_informes As New TableLayoutPanel
        Dim tb_end_informe As New TextBox
        Dim id_end_informe As Integer
        Dim dtg_desglose_informe As New DataGridView


        For Each c0 As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c0.Name = "tlp_informes" Then
                tlp_informes = c0
            End If
        Next

        For Each c1 As Control In funciones.ObtenerControles(Of TextBox)(tlp_informes)
            If c1.Name = "id_end_informe" Then
                tb_end_informe = c1
                id_end_informe = funciones.id_dato(tb_end_informe.Text)
            End If
        Next

        For Each dg As Control In funciones.ObtenerControles(Of DataGridView)(tlp_informes)
            If dg.Name = "dtg_desglose_informe" Then
                dtg_desglose_informe = dg
            End If
        Next

        Dim d As Integer = 0
        Dim ids_para_bloque As New List(Of String)
        ' No and Cancel skip only that row, and the loop carries on with the next selected row.
        ' When no grid exists, the lookup leaves a fresh empty DataGridView with no selection,
        ' which ends in "No hay nada que eliminar".
        For Each dtgr As DataGridViewRow In dtg_desglose_informe.SelectedRows
            ' DataBoundItem is the row's DataRowView, so the indexes follow ConsultaInforme's
            ' column order: 0 is id_union, 2 is id_end_requerido and 3 is id_end_requerido_r_i.
            Dim id_r_i As Integer = dtg_desglose_informe.Rows(dtgr.Index).DataBoundItem(0).ToString
            If MsgBox("Este proceso puede alterar gravemente el control del asunto, ¿realmente quiere eliminar el ensayo indicado?", MsgBoxStyle.YesNoCancel) = MsgBoxResult.Yes Then

                Dim id_requerido As Integer = dtg_desglose_informe.Rows(dtgr.Index).DataBoundItem(2).ToString
                Dim id_requerido_r_i As Integer = dtg_desglose_informe.Rows(dtgr.Index).DataBoundItem(3).ToString
                If funciones.anular_ensayo_de_informe(id_requerido, id_requerido_r_i) = False Then
                    MsgBox("No se ha completado la eliminacion del ensayo")

                Else
                    d += 1
                    ids_para_bloque.Add(CStr(id_r_i))
                End If
            End If
        Next

        ' d counts the successful removals. Only those unions go to desbloqueo_estado, whose
        ' returned list feeds añadir_estado_uniones for the same state type 3.
        If d Then
            Dim id_tipo_estado As Integer = 3
            Dim nuevos_estados As New List(Of String)
            nuevos_estados = funciones.desbloqueo_estado("gstpr_wm_estados_ensayos", id_tipo_estado, ids_para_bloque)
            funciones.añadir_estado_uniones("update", nuevos_estados, id_tipo_estado, "id_estado_ensayo", Now)
            MsgBox("Se han eliminado " & d & " ensayos del informe " & tb_end_informe.Text)

            Dim dt_desglose_informe As New DataTable

            dt_desglose_informe = funciones.Consulta_datatable(ConsultaInforme(_asunto, id_end_informe))
            ' A new BindingSource over the re-queried table replaces the grid's data while the
            ' same control stays in place.
            Dim bs As New BindingSource
            bs.DataSource = dt_desglose_informe
            dtg_desglose_informe.DataSource = bs
        Else
            MsgBox("No hay nada que eliminar")
        End If

    End Sub

    ''' <summary>
    ''' Opens the shipment behind the clicked button in End_Remesa. An End_Remesa that is already
    ''' open is only focused and does not receive this button's code.
    ''' </summary>
    Public Sub listar_remesa(sender As Button, e As MouseEventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_remesa As New Button
        bt_remesa = sender

        'Buscamos si ya existe el formulario de remesa.
        Dim remesa As New End_Remesa
        Dim es_abierta As Boolean = False
        For Each f1 As Form In Application.OpenForms()
            If f1.Name = "End_Remesa" Then
                es_abierta = True
                remesa = f1
            End If
        Next
        If es_abierta Then
            remesa.Focus()
        Else
            ' A new form requires the acceso_form_end_remesa permission. It gets the session
            ' fields and permissions copied over and the shipment code as texto_remesa before
            ' Show.
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_end_remesa", Me) Then
                remesa = New End_Remesa
                remesa._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(remesa, _permisos, _permisos_cptcn)
                remesa._asunto = _asunto
                remesa._id_cliente = _id_cliente
                remesa.texto_remesa = bt_remesa.Text
                remesa.Show()
                remesa.Focus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes texto_informe back into the report box on focus. When that differs from the current
    ''' text, the TextChanged handlers reload the screen for it.
    ''' </summary>
    Private Sub End_Informe_GotFocus(sender As Object, e As EventArgs) Handles Me.GotFocus

        'via objeto Funciones
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        'posicionamos el texto anterior en el id_end_informe
        Dim tlp_informes As New TableLayoutPanel

        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_informes" Then
                tlp_informes = c
            End If
        Next
        Dim tb_end_informe As New TextBox

        For Each c As Control In funciones.ObtenerControles(Of TextBox)(tlp_informes)
            If c.Name = "id_end_informe" Then
                tb_end_informe = c
            End If
        Next

        tb_end_informe.Text = texto_informe
    End Sub

    ''' <summary>
    ''' Rebuilds the transmittal panel. Every cell is emptied, then a checkbox grid of unmanaged
    ''' mailed report files is added along with three buttons: re-parse in column 2, do-not-link in
    ''' column 3 and save-as-reports in column 4.
    ''' </summary>
    Private Sub trasmital_informes_end(sender As Object, e As EventArgs)
        'via objeto Funciones
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        'usamos los metori=dos de este formulario como base.
        Dim f_c As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim bt_historico As New Button
        Dim bt_informer As Button = sender

        Dim tlp_trasmital As New TableLayoutPanel


        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_trasmital" Then
                tlp_trasmital = c
                ' Walks every row and column cell and removes whatever control sits there, so each
                ' click starts from an empty panel.
                For c1 As Integer = 0 To tlp_trasmital.RowCount - 1
                    For c2 As Integer = 0 To tlp_trasmital.ColumnCount - 1
                        tlp_trasmital.Controls.Remove(tlp_trasmital.GetControlFromPosition(c2, c1))
                    Next
                Next
                Exit For
            End If
        Next

        Dim dtg_ficheros As New DataGridView
        Dim tabla_ficheros_trasmital As New DataTable
        tabla_ficheros_trasmital = tabla_asignar_pdf_isometrico(_asunto)

        ' The grid is built from tabla_asignar_pdf_isometrico's table, whose new_informe column
        ' starts as True for every file. Clicks on checkbox cells go to
        ' activar_checkbox_trasmital.
        dtg_ficheros = funciones.crear_datagridview_con_chekboxcolum(tabla_ficheros_trasmital, "dtg_ficheros", 22, 1)

        AddHandler dtg_ficheros.CellClick, AddressOf activar_checkbox_trasmital

        Dim bt_actualizar As New Button
        bt_actualizar = funciones.crear_cuadro_herramienta(5, "bt_gestionar", "", 1, 1)
        Dim imagen As String = "duplicar"
        bt_actualizar.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_actualizar.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_actualizar.Click, AddressOf guardar_nuevo_informe

        Dim bt_no_vincular As New Button
        bt_no_vincular = funciones.crear_cuadro_herramienta(5, "bt_no_vincular", "", 1, 1)
        imagen = "menos1"
        bt_no_vincular.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_no_vincular.BackgroundImageLayout = ImageLayout.Zoom
        bt_no_vincular.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_no_vincular.Click, AddressOf informe_no_vincular

        Dim bt_corregir As New Button
        bt_corregir = funciones.crear_cuadro_herramienta(5, "bt_corregir", "", 1, 1)
        imagen = "actualizar1"
        bt_corregir.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_corregir.BackgroundImageLayout = ImageLayout.Zoom
        bt_corregir.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_corregir.Click, AddressOf corregir_datos_informe

        tlp_trasmital.Controls.Add(bt_corregir, 2, 0)

        tlp_trasmital.Controls.Add(dtg_ficheros, 0, 1)
        tlp_trasmital.SetColumnSpan(dtg_ficheros, 5)
        tlp_trasmital.SetRowSpan(dtg_ficheros, 4)

        tlp_trasmital.Controls.Add(bt_actualizar, 4, 0)
        tlp_trasmital.SetColumnSpan(bt_actualizar, 1)
        tlp_trasmital.SetRowSpan(bt_actualizar, 1)

        tlp_trasmital.Controls.Add(bt_no_vincular, 3, 0)
        tlp_trasmital.SetColumnSpan(bt_no_vincular, 1)
        tlp_trasmital.SetRowSpan(bt_no_vincular, 1)


    End Sub

    ''' <summary>
    ''' Lists the files of the fixed document type received by mail for this matter that are not yet
    ''' managed (is_gestionado '0'). Each row carries the report code and date parsed from the file
    ''' name and the laboratory currently chosen in the combo. The result feeds the transmittal grid
    ''' and, through it, guardar_nuevo_informe.
    ''' </summary>
    Public Function tabla_asignar_pdf_isometrico(id_asunto As Integer) As DataTable
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_c As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        'traemos el id_laboratorio
        Dim id_laboraorio As Integer
        Dim cb_laboratorio As New ComboBox
        Dim lab_txt As String
        Dim tlp_informes As New TableLayoutPanel


        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_informes" Then
                tlp_informes = c
                Exit For
            End If
        Next

        For Each cb As Control In funciones.ObtenerControles(Of ComboBox)(tlp_informes)
            If cb.Name = "cb_laboratorio" Then
                cb_laboratorio = cb
                Exit For
            End If
        Next

        Dim tlp_trsamital As New TableLayoutPanel
        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_trasmital" Then
                tlp_trsamital = c
                Exit For
            End If
        Next

        ' Every file gets the same laboratory. With none chosen, SelectedValue is Nothing and CInt
        ' gives 0.
        id_laboraorio = CInt(cb_laboratorio.SelectedValue)
        lab_txt = cb_laboratorio.Text

        Dim datos_asignacion_informes As New DataTable

        'Traigos todos los informes del asunto que no esten gestionados
        Dim dt_informes_asunto As New DataTable
        Dim id_tipo_file As Integer = 70
        dt_informes_asunto = funciones.Consulta_datatable("SELECT h.id_hash_file, h.nombre_file, id_upload" & vbNewLine &
                                             "FROM DodoM_mail_uids_email_hash_files as h" & vbNewLine &
                                             "LEFT JOIN DodoM_mail_uids_email_descargados as m on m.id_list_uid=h.id_list_uid" & vbNewLine &
                                             "LEFT JOIN DodoM_mail_configuracion_descarga as d on d.id_cuenta_mail_solvirel=m.id_cuenta_mail_solvirel" & vbNewLine &
                                             "WHERE h.id_tipo_fichero = " & id_tipo_file & " AND h.is_gestionado = '0' AND d.id_asunto = " & id_asunto & ";")

        'creamos las columnas en el datatable
        If dt_informes_asunto.Rows.Count Then
            ' Columns are added only when files exist, so an empty result returns a table with no
            ' columns at all. Columns added without a type are String columns, so bn is stored as
            ' the text True, which the checkbox toggle and guardar_nuevo_informe compare as text.
            datos_asignacion_informes.Columns.Add("id_hash_file")
            datos_asignacion_informes.Columns.Add("id_upload")
            datos_asignacion_informes.Columns.Add("id_laboratorio")
            datos_asignacion_informes.Columns.Add("nombre_file")
            datos_asignacion_informes.Columns.Add("cod_end_informe")
            datos_asignacion_informes.Columns.Add("f_informe")
            datos_asignacion_informes.Columns.Add("laboratorio")
            datos_asignacion_informes.Columns.Add("new_informe")

            For Each drw In dt_informes_asunto.Rows
                Dim bn As Boolean = True
                Dim n_file As String = ""
                Dim cod_informe As String = ""
                Dim f_informe As String = ""
                Dim id_hash_file As Integer = -1
                Dim id_upload As Integer = -1

                n_file = drw("nombre_file").ToString
                id_hash_file = drw("id_hash_file")
                id_upload = drw("id_upload")
                'Extraemos el num_informe y la f_informe del nombre del fichero
                ExtraerCodigoYFechaInformeDesdeNombre(n_file, cod_informe, f_informe)
                ' When parsing finds no date, f_informe stays empty and guardar_nuevo_informe
                ' skips the row until the name is fixed and re-parsed.
                datos_asignacion_informes.Rows.Add(id_hash_file, id_upload, id_laboraorio, n_file, cod_informe, f_informe, lab_txt, bn)
            Next
        End If
        Return datos_asignacion_informes

    End Function

    ''' <summary>
    ''' Toggles the clicked checkbox cell by hand, only for columns whose header contains "new".
    ''' Header clicks (row -1) and row-header clicks (column -1) are ignored.
    ''' </summary>
    Private Sub activar_checkbox_trasmital(sender As DataGridView, e As DataGridViewCellEventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView
        dtg = sender
        Dim list_dtg As New List(Of String)


        Dim c As Integer
        If e.ColumnIndex() <> -1 AndAlso e.RowIndex >= 0 Then
            If TypeOf dtg.Item(e.ColumnIndex, e.RowIndex) Is DataGridViewCheckBoxCell Then
                For Each col As DataGridViewColumn In dtg.Columns
                    ' Column indexes are stored as strings, so the membership test and the
                    ' comparison below go through string/integer conversion.
                    If col.HeaderText.Contains("new") Then
                        list_dtg.Add(col.Index)
                    End If
                Next
                c = e.ColumnIndex
                Dim ch_box = CType(dtg.Item(e.ColumnIndex, e.RowIndex), DataGridViewCheckBoxCell)

                Dim a As String = CStr(ch_box.Value)

                ' Anything other than the text True, including an empty or Nothing value, becomes
                ' True, and True becomes False. A new_informe cell holding True therefore becomes
                ' False on the first click.
                If a = "True" Then
                    a = "False"
                Else
                    a = "True"
                End If

                If list_dtg.Contains(CStr(c)) Then
                    For Each lst_dtg In list_dtg
                        ch_box = CType(dtg.Item(Integer.Parse(lst_dtg), e.RowIndex), DataGridViewCheckBoxCell)
                        If lst_dtg = c Then
                            ch_box.Value = a
                        End If
                    Next
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns the checked transmittal rows into reports through crear_nuevo_informe_end_multiple. It
    ''' then shows the correct button and leaves nombre_file editable while the grid still has rows.
    ''' </summary>
    Private Sub guardar_nuevo_informe(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        '0- creamos un datagriedview con estrca anatomia y recibimos a la lista correcta:
        Dim dtg As New DataGridView
        Dim tlp_trasmital As New TableLayoutPanel

        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_trasmital" Then
                tlp_trasmital = c
                Exit For
            End If
        Next
        For Each c As Control In funciones.ObtenerControles(Of DataGridView)(tlp_trasmital)
            If c.Name = "dtg_ficheros" Then
                dtg = c
                Exit For
            End If
        Next

        ' 2- Crear la lista
        Dim lista_informes As New List(Of Hashtable)

        ' 3 - Insertar 
        ' 2- tratamiento de las filas
        ' seleccionadas del dtg
        For Each row In dtg.Rows
            ' A row is taken when its new_informe cell is not DBNull and not the text False, and
            ' both the parsed code and date are non-empty. Rows whose name gave no date are left
            ' out without a message.
            If Not IsDBNull(dtg.Rows.Item(row.index).Cells("new_informe").Value) AndAlso CStr(dtg.Rows.Item(row.index).Cells("new_informe").Value) <> "False" Then
                If Not (dtg.Rows.Item(row.index).Cells("cod_end_informe").Value = "" Or dtg.Rows.Item(row.index).Cells("f_informe").Value = "") Then
                    ' 2a - Cración del hastable
                    Dim h_end As New Hashtable From {
        {"id_hash_file", dtg.Rows.Item(row.index).Cells("id_hash_file").Value},
        {"id_upload", dtg.Rows.Item(row.index).Cells("id_upload").Value},
        {"id_laboratorio", dtg.Rows.Item(row.index).Cells("id_laboratorio").Value},
        {"nombre_file", dtg.Rows.Item(row.index).Cells("nombre_file").Value},
        {"cod_end_informe", dtg.Rows.Item(row.index).Cells("cod_end_informe").Value},
        {"f_informe", dtg.Rows.Item(row.index).Cells("f_informe").Value},
        {"laboratorio", dtg.Rows.Item(row.index).Cells("laboratorio").Value}
        }
                    ' 2b - adicion del hastable a la lista
                    lista_informes.Add(h_end)
                End If
            End If
        Next

        ' 3 - Guardado de los datos en tablas: gstpr_wm_end_informes y  gstpr_wm_datos_caracteristicas_end_informe
        funciones.crear_nuevo_informe_end_multiple(lista_informes, True)
        Dim bt_end_corregir As New Button
        For Each c As Control In funciones.ObtenerControles(Of Button)(tlp_trasmital)
            If c.Name = "bt_corregir" Then
                bt_end_corregir = c
                Exit For
            End If
        Next
        'permitimos la modificacion del nombre del fichero en caso de error
        If dtg.RowCount = 0 Then
            bt_end_corregir.Visible = False
        Else
            ' bt_corregir stays visible while rows remain, so file names can be edited in the grid
            ' and re-parsed by corregir_datos_informe.
            bt_end_corregir.Visible = True
            For Each c As DataGridViewColumn In dtg.Columns
                If c.Name = "nombre_file" Then
                    c.ReadOnly = True
                End If
            Next
            ' The net result is that the nombre_file column is editable, while the other columns
            ' keep whatever ReadOnly setting they had.
            dtg.Columns("nombre_file").ReadOnly = False
        End If
    End Sub

    ''' <summary>
    ''' Sends the highlighted (selected) rows, not the checked ones, to
    ''' marcar_ficheros_para_no_volcar. The grid is not rebuilt afterwards, so the marked files stay
    ''' listed until the panel is opened again.
    ''' </summary>
    Private Sub informe_no_vincular(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)


        Dim dtg As New DataGridView
        Dim tlp_trasmital As New TableLayoutPanel

        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_trasmital" Then
                tlp_trasmital = c
                Exit For
            End If
        Next
        For Each c As Control In funciones.ObtenerControles(Of DataGridView)(tlp_trasmital)
            If c.Name = "dtg_ficheros" Then
                dtg = c
                Exit For
            End If
        Next


        ' 2- Crear la lista
        Dim lista_informes As New List(Of Hashtable)

        ' 2- tratamiento de las filas
        ' seleccionadas del dtg
        For Each row In dtg.selectedRows
            ' 2a - Cración del hastable
            Dim h_end As New Hashtable From {
{"id_hash_file", dtg.Rows.Item(row.index).Cells("id_hash_file").Value},
{"id_upload", dtg.Rows.Item(row.index).Cells("id_upload").Value},
{"id_laboratorio", dtg.Rows.Item(row.index).Cells("id_laboratorio").Value},
{"nombre_file", dtg.Rows.Item(row.index).Cells("nombre_file").Value},
{"cod_end_informe", dtg.Rows.Item(row.index).Cells("cod_end_informe").Value},
{"f_informe", dtg.Rows.Item(row.index).Cells("f_informe").Value},
{"laboratorio", dtg.Rows.Item(row.index).Cells("laboratorio").Value}
}
            ' 2b - adicion del hastable a la lista
            lista_informes.Add(h_end)
        Next

        ' 3 - Marcamos los ficheros para que no se vuelquen
        funciones.marcar_ficheros_para_no_volcar(lista_informes)

    End Sub

    ''' <summary>
    ''' Splits a report file name into a report code and a yyyy-MM-dd date. The rules are tried in
    ''' turn: last dash part as yyyyMMdd, last three dash parts as yyyy-MM-dd, eight trailing
    ''' digits, then a trailing yyyy-MM-dd. Both outputs are cleared first and stay empty for a
    ''' blank name. Without a valid date, the date stays empty and the code is everything before the
    ''' last dash, or the whole name.
    ''' </summary>
    Private Shared Sub ExtraerCodigoYFechaInformeDesdeNombre(
    nombreFile As String,
    ByRef codEndInforme As String,
    ByRef fInforme As String
)
        codEndInforme = ""
        fInforme = ""

        If String.IsNullOrWhiteSpace(nombreFile) Then
            Return
        End If

        Dim nombreNormalizado As String = nombreFile.Trim()
        ' Only the text before the first space is kept, so "ABC-20240315 firmado.pdf" becomes
        ' "ABC-20240315". The .pdf ending is dropped next, ignoring case.
        Dim posicionEspacio As Integer = nombreNormalizado.IndexOf(" "c)

        If posicionEspacio > 0 Then
            nombreNormalizado = nombreNormalizado.Substring(0, posicionEspacio)
        End If

        If nombreNormalizado.EndsWith(".pdf", StringComparison.OrdinalIgnoreCase) Then
            nombreNormalizado = nombreNormalizado.Substring(0, nombreNormalizado.Length - 4)
        End If

        nombreNormalizado = nombreNormalizado.Trim()

        If nombreNormalizado.Length = 0 Then
            Return
        End If

        Dim partes() As String = nombreNormalizado.Split("-"c)
        Dim fechaInformeDate As Date

        ' "ABC-12-20240315" splits into ABC, 12 and 20240315. The last part is a valid yyyyMMdd,
        ' giving the date 2024-03-15 and the code ABC-12. An impossible date such as 20241399
        ' fails TryParseExact and falls through to the next rule.
        If partes.Length >= 2 Then
            Dim fechaCompacta As String = partes(partes.Length - 1).Trim()

            If fechaCompacta.Length = 8 AndAlso Date.TryParseExact(
                fechaCompacta,
                "yyyyMMdd",
                CultureInfo.InvariantCulture,
                DateTimeStyles.None,
                fechaInformeDate
            ) Then
                fInforme = fechaInformeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                codEndInforme = String.Join("-", partes, 0, partes.Length - 1)
                Return
            End If
        End If

        ' At least four parts are needed so that a code part remains: "ABC-2024-03-15" gives the
        ' code ABC and the date 2024-03-15.
        If partes.Length >= 4 Then
            Dim fecha3Partes As String =
            partes(partes.Length - 3) & "-" &
            partes(partes.Length - 2) & "-" &
            partes(partes.Length - 1)

            If Date.TryParseExact(
            fecha3Partes,
            "yyyy-MM-dd",
            CultureInfo.InvariantCulture,
            DateTimeStyles.None,
            fechaInformeDate
        ) Then
                fInforme = fechaInformeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                codEndInforme = String.Join("-", partes, 0, partes.Length - 3)
                Return
            End If
        End If

        ' Digits joined to the code, as in "ABC20240315", give the code ABC, with trailing dashes
        ' and spaces trimmed from the code. A name made only of the date gives an empty code.
        Dim fechaCompactaFinal = Regex.Match(nombreNormalizado, "(\d{8})$")

        If fechaCompactaFinal.Success AndAlso Date.TryParseExact(
        fechaCompactaFinal.Groups(1).Value,
        "yyyyMMdd",
        CultureInfo.InvariantCulture,
        DateTimeStyles.None,
        fechaInformeDate
    ) Then
            fInforme = fechaInformeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            codEndInforme = nombreNormalizado.Substring(0, nombreNormalizado.Length - 8).TrimEnd("-"c, " "c)
            Return
        End If

        ' Reached when the date follows the code without a dash, as in "ABC_2024-03-15". Splitting
        ' gives ABC_2024, 03 and 15, which the rules above reject, and this match yields the code
        ' ABC_ and the date 2024-03-15.
        Dim fechaSeparada = Regex.Match(nombreNormalizado, "(\d{4}-\d{2}-\d{2})$")

        If fechaSeparada.Success AndAlso Date.TryParseExact(
        fechaSeparada.Groups(1).Value,
        "yyyy-MM-dd",
        CultureInfo.InvariantCulture,
        DateTimeStyles.None,
        fechaInformeDate
    ) Then
            fInforme = fechaInformeDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            codEndInforme = nombreNormalizado.Substring(0, nombreNormalizado.Length - fechaSeparada.Groups(1).Value.Length).TrimEnd("-"c, " "c)
            Return
        End If

        ' No date was found. "ABC-12" gives the code ABC and an empty date, and a name without
        ' dashes is kept whole as the code.
        If partes.Length >= 2 Then
            codEndInforme = String.Join("-", partes, 0, partes.Length - 1)
        Else
            codEndInforme = nombreNormalizado
        End If
    End Sub

    ''' <summary>
    ''' Re-parses the file name of each selected row and overwrites that row's code and date cells,
    ''' which picks up edits made to nombre_file. An unparseable name empties the date.
    ''' </summary>
    Private Sub corregir_datos_informe(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        'hay que preguntar el dtgcrid corespondiente
        Dim dtg As New DataGridView

        Dim tlp_trasmital As New TableLayoutPanel()

        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_trasmital" Then
                tlp_trasmital = c
                Exit For
            End If
        Next

        For Each c As Control In funciones.ObtenerControles(Of DataGridView)(tlp_trasmital)
            If c.Name = "dtg_ficheros" Then
                dtg = c
                Exit For
            End If
        Next

        ' 2- Crear la lista
        Dim lista_informes As New List(Of Hashtable)

        For Each row In dtg.SelectedRows
            'creamos una funcion para corregir los datos

            Dim cod_end_informe As String = ""
            Dim f_informe As String = ""
            ExtraerCodigoYFechaInformeDesdeNombre(
                dtg.Rows.Item(row.index).Cells("nombre_file").Value,
                cod_end_informe,
                f_informe
            )
            dtg.Rows.Item(row.index).Cells("cod_end_informe").Value = cod_end_informe
            dtg.Rows.Item(row.index).Cells("f_informe").Value = f_informe
        Next
    End Sub

    ''' <summary>
    ''' Renames a report or changes its laboratory or date. The current characteristic rows 89, 90
    ''' and 91 are compared with the typed name, the combo and the picker, and only the differing
    ''' ones are sent to ActualizarListaConHistoricoAsync. A name change also updates
    ''' cod_end_informe in gstpr_wm_end_informes.
    ''' </summary>
    Public Async Sub actualizar_informe(sender As Button, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_informe As Integer = -1
        Dim f_informe As String = ""
        Dim laboratorio As String = ""
        Dim laboratorio_final As String = ""
        Dim id_laboratorio As Integer
        Dim end_informe As String
        Dim id_laboratorio_final As Integer = -1
        Dim id_asunto As Integer
        Dim informe As String = ""


        Dim tlp_informes As New TableLayoutPanel


        For Each c As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_informes" Then
                tlp_informes = c
                Exit For
            End If
        Next
        Dim tb_end_informe As New TextBox
        Dim lbx_informe As New ListBox
        Dim dtp_informe As New DateTimePicker
        Dim cb_laboratorio As New ComboBox

        For Each c As Control In funciones.ObtenerControles(Of TextBox)(tlp_informes)
            If c.Name = "id_end_informe" Then
                tb_end_informe = c
                id_informe = CInt(funciones.id_dato(tb_end_informe.Text))
                Exit For
            End If
        Next

        For Each c As Control In funciones.ObtenerControles(Of ListBox)(tlp_informes)
            If c.Name = "lbx_informe" Then
                lbx_informe = c
                Exit For
            End If
        Next


        For Each c As Control In funciones.ObtenerControles(Of DateTimePicker)(tlp_informes)
            If c.Name = "dtp_informe" Then
                dtp_informe = c
                f_informe = dtp_informe.Value.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next


        For Each c As Control In funciones.ObtenerControles(Of ComboBox)(tlp_informes)
            If c.Name = "cb_laboratorio" Then
                cb_laboratorio = c
                id_laboratorio_final = CInt(cb_laboratorio.SelectedValue)
                laboratorio = cb_laboratorio.Text
                Exit For
            End If
        Next

        'Quitamos el informe para solo ver el nombre.
        Dim n_end = tb_end_informe.Text
        ' The InputBox default is the box text after its first space, or the whole text when it
        ' has no space.
        Dim p = n_end.IndexOf(" ")
        If p <> -1 Then
            n_end = n_end.Substring(p + 1)
        End If

        'modificamos el end existente
        informe = InputBox("Si quiere modificar el nombre del informe introduce el nuevo nombre, en caso contrario deja el existente", "CREAR INFORME", n_end)
        ' Cancel returns an empty name, which is rejected here like the other invalid inputs.
        If id_laboratorio_final <= 0 Or f_informe.Trim = "" Or informe.Trim = "" Or laboratorio.Trim = "" Then
            MsgBox("Datos incorrectos")
            Exit Sub
        Else
            Dim dt_originales As New DataTable
            ' Only non-deleted characteristic rows are compared. A report without any gives no
            ' change and ends in the "No hay datos que modificar" message.
            dt_originales = funciones.Consulta_datatable("SELECT * FROM gstpr_wm_datos_caracteristicas_end_informe WHERE id_end_informe = " & id_informe & " And f_eliminar Is NULL;")
            'creamos una lista para tratar todos los datos que se hayan modificado y añadir el registro en el array de cambios.
            Dim lista_cambios_valor As New List(Of Hashtable)
            Dim lista_cambios_end As New List(Of Hashtable)


            For Each dtr As DataRow In dt_originales.Rows
                Dim h_c_v As New Hashtable
                Dim h_c_e As New Hashtable
                Dim valor_ini As String = ""
                Dim id_valor As Integer = -1
                Dim id_datos_carac_end_informe As Integer = CInt(dtr("id_datos_caracteristicas_end_informe"))

                Dim key = dtr("id_caracteristica")

                Select Case key

                    Case 89 'revisamos el nombre del informe
                        ' id_informe is taken from the name row's id_valor, which nuevo_informe
                        ' fills with the report id. It keys the update of gstpr_wm_end_informes.
                        id_informe = CInt(dtr("id_valor"))
                        valor_ini = IIf(IsDBNull(dtr("valor")), "", dtr("valor"))
                        If informe <> valor_ini Then
                            'construimos la lista para añadirlos ordenadamente id_end_requerido,id_caracteristica,id_valor, valor, e_crear, f_crear
                            h_c_v.Add("id_datos_caracteristicas_end_informe", id_datos_carac_end_informe)
                            h_c_v.Add("id_valor", id_informe)
                            h_c_v.Add("valor", informe)
                            h_c_v.Add("e_crear", _auth_id)
                            h_c_v.Add("f_crear", Now)
                            lista_cambios_valor.Add(h_c_v)

                            h_c_e.Add("id_end_informe", id_informe)
                            h_c_e.Add("cod_end_informe", informe)
                            h_c_e.Add("e_crear", _auth_id)
                            h_c_e.Add("f_crear", Now)
                            lista_cambios_end.Add(h_c_e)
                        End If

                    Case 90 'revisamos el id_laboratorio
                        id_valor = CInt(dtr("id_valor"))
                        valor_ini = IIf(IsDBNull(dtr("valor")), "", dtr("valor"))
                        ' The laboratory is compared by id only, so a lab whose name changed while
                        ' its id stayed the same is not rewritten.
                        If id_laboratorio_final <> id_valor Then
                            'construimos la lista para añadirlos ordenadamente id_end_requerido,id_caracteristica,id_valor, valor, e_crear, f_crear
                            h_c_v.Add("id_datos_caracteristicas_end_informe", id_datos_carac_end_informe)
                            h_c_v.Add("id_valor", id_laboratorio_final)
                            h_c_v.Add("valor", laboratorio)
                            h_c_v.Add("e_crear", _auth_id)
                            h_c_v.Add("f_crear", Now)
                            lista_cambios_valor.Add(h_c_v)
                        End If
                    Case 91 'revisamos la fecha
                        Dim ve As Boolean = IsDBNull(dtr("valor"))
                        ' A missing stored date is replaced by today's short date text for the
                        ' comparison. It therefore counts as changed unless that text equals the
                        ' picker's yyyy-MM-dd value.
                        valor_ini = IIf(ve, Now.ToShortDateString, dtr("valor"))
                        If f_informe <> valor_ini Then
                            'construimos la lista para añadirlos ordenadamente id_end_requerido,id_caracteristica,id_valor, valor, e_crear, f_crear
                            h_c_v.Add("id_datos_caracteristicas_end_informe", id_datos_carac_end_informe)
                            h_c_v.Add("id_valor", "0")
                            h_c_v.Add("valor", f_informe)
                            h_c_v.Add("e_crear", _auth_id)
                            h_c_v.Add("f_crear", Now)
                            lista_cambios_valor.Add(h_c_v)
                        End If
                End Select
            Next


            If lista_cambios_valor.Count Then

                Dim num_hastable As Integer = lista_cambios_valor.Count
                'guardamos los cambios
                Dim error_ As String = Await PorcentajeEndMarcajeAcciones.ActualizarListaConHistoricoAsync(funciones, lista_cambios_valor, "gstpr_wm_datos_caracteristicas_end_informe", "id_datos_caracteristicas_end_informe", "actualizar_informe_end")

                ' A non-empty error string stops the process before the report table is touched.
                ' The name in gstpr_wm_end_informes therefore changes only after its
                ' characteristic row was saved.
                If error_.Length Then
                    MsgBox("Error al guardar el informe: " & error_)

                Else
                    'si el end_informe y el end_id_informe han cambiado hay que actualizar la tebla de gstpr_wm_end_informes
                    If lista_cambios_end.Count Then
                        Dim err_ As String = Await PorcentajeEndMarcajeAcciones.ActualizarListaConHistoricoAsync(funciones, lista_cambios_end, "gstpr_wm_end_informes", "id_end_informe", "actualizar_informe_end")
                        If err_.Length Then
                            MsgBox("Error al guardar el nombre del informe: " & err_)
                            Exit Sub
                        End If
                    End If
                    MsgBox("Se ha modificado el infomre " & informe)
                    ' cargar_informes rebuilds the report box so the autocomplete offers the new
                    ' name.
                    cargar_informes(tb_end_informe, lbx_informe)

                End If
            Else
                MsgBox("No hay datos que modificar ")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uploads a document for the report in the box through GestorDocumental. It uses the document
    ''' type stored in the clicked button's Tag and passes the report id in a one-entry Hashtable.
    ''' </summary>
    Public Async Sub subir_documento_informe(sender As Button, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_informe As New Button
        Dim id_tipo_file As Integer = CInt(sender.Tag)

        Dim h_informe As New Hashtable
        Dim tlp_informes As New TableLayoutPanel
        Dim tb_end_informe As New TextBox
        Dim id_end_informe As Integer

        For Each c0 As Control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If c0.Name = "tlp_informes" Then
                tlp_informes = c0
            End If
        Next

        For Each c1 As Control In funciones.ObtenerControles(Of TextBox)(tlp_informes)
            If c1.Name = "id_end_informe" Then
                tb_end_informe = c1
                ' The id is taken from the box text through id_dato and sent under the single key
                ' id_end_informe.
                id_end_informe = funciones.id_dato(tb_end_informe.Text)
            End If
        Next

        h_informe.Add("id_end_informe", id_end_informe)

        Dim documento As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_tipo_file)

        ' subir_documento returns -1 when the user cancels. Any other result is reported as a
        ' successful upload.
        If documento.subir_documento(h_informe, 1) = -1 Then
            MsgBox("Proceso cancelado por el usuario.")
            Exit Sub
        Else
            MsgBox("Documento subido.")

        End If
    End Sub
End Class
