''' <summary>
''' Builds, when the form loads, a certification screen for one asunto out of table layout panels
''' filled with generated buttons. It then lets the user filter contract lines, propose progress
''' percentages and record them as certification revisions in the database. Filter state lives in
''' the controls themselves: a selected button has Tag = 1 and a PaleGreen back colour, and
''' filtros_para_certificaciones reads those tags to produce SQL fragments that
''' Consulta_Certificacion and Consulta_Certificacion_importes_totales splice into their queries.
''' The grid built from that query in gb_desglose is what certificar reads to merge quantities into
''' the revision shown on bt_numero_revision. bt_orden_certificacion must run after the panels are
''' attached, because it finds its buttons by name among the form's controls, and it drives
''' bt_orden_revision so that both number buttons show the latest certification and its latest
''' revision.
''' </summary>
Public Class Certificacion_contrato
    ''' <summary>
    ''' Client id passed to every Funciones, Consultas and Formatos_Excel helper. It is concatenated
    ''' without quotes into the contract lookup in crear_certifcacion, so it must hold numeric text
    ''' before the form loads.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    ''' <summary>
    ''' Written as e_crear on every certification, revision, state and line row this form inserts,
    ''' and handed to every helper constructor.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    ''' <summary>
    ''' Holds the folder last returned by crear_directorio in imprimir_certificacion, always ending
    ''' in a backslash. The Excel file is written into the folder it finally holds.
    ''' </summary>
    Public _ruta1 As String = ""
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""

    Private Sub Certificacion_contrato_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Each method builds its own Funciones and Consultas helpers from the same three ids; no
        ' helper instance is shared between methods.
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        ' The asunto column of the row matching _asunto is appended after a space to the existing
        ' caption, so the window title names the asunto being certified.
        Dim asunto As String = mis_funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")
        Me.Text = Me.Text & " " & asunto
        Dim tlp_datos_certificacion As New TableLayoutPanel
        tlp_datos_certificacion = crear_tlp_datos_certificacion()
        Dim tlp_desglose_equipos As New TableLayoutPanel
        tlp_desglose_equipos = crear_tlp_desglose_equipos()
        Dim tlp_importes As New TableLayoutPanel
        tlp_importes = crear_tlp_importes()
        Dim tlp_clasificar_unidades As New TableLayoutPanel
        tlp_clasificar_unidades = crear_tlp_clasificar_unidades()
        Dim tlp_selector As New TableLayoutPanel
        tlp_selector = crear_tlp_selector()
        Dim tlp_acciones As New TableLayoutPanel
        tlp_acciones = crear_tlp_acciones()
        Dim tlp_totales_asunto As New TableLayoutPanel
        tlp_totales_asunto = crear_tlp_totales_asunto()
        '--agrupar
        gb_desglose_contrato.Controls.Add(tlp_desglose_equipos)
        ' Each built panel goes into its own group box. Later code finds the panels and their
        ' controls by searching inside these boxes (gb_clasificar_unidades, gb_selector,
        ' gb_desglose_contrato, gb_datos_certificacion), so moving a panel to another box breaks
        ' those lookups.
        gb_importes.Controls.Add(tlp_importes)
        gb_datos_certificacion.Controls.Add(tlp_datos_certificacion)
        gb_clasificar_unidades.Controls.Add(tlp_clasificar_unidades)
        gb_selector.Controls.Add(tlp_selector)
        gb_acciones.Controls.Add(tlp_acciones)
        ' Runs after all panels are attached. It shows the latest certification and, through
        ' bt_orden_revision, its latest revision.
        gb_total_asunto.Controls.Add(tlp_totales_asunto)
        '--eventos
        bt_orden_certificacion()
    End Sub

    ''' <summary>
    ''' Builds the selection area: on the left one toggle button per live contract unit of the
    ''' asunto, on the right one per equipment type. Each button's text has the form "(id) code",
    ''' and filtros_para_certificaciones later passes that text to id_dato to build the IN (...)
    ''' filters. That text format is therefore shared by the two methods and must not change on one
    ''' side only.
    ''' </summary>
    Public Function crear_tlp_desglose_equipos() As TableLayoutPanel
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_funciones_crear_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        '---------------------------------DESGLOSE EQUIPOS-------------------------
        '-----------------------Parte izda: por unidades----------------------------
        Dim tlp_desglose_equipos As New TableLayoutPanel, consulta As String, i As Integer
        ' An 8 by 7 grid. The units box later spans columns 0–1 and the types box columns 2–7,
        ' both across all 7 rows.
        tlp_desglose_equipos = mis_funciones.crear_tlp(8, 7, "tlp_desglose_equipos", 1)
        Dim gb_unidad_contrato, gb_tipos_equipos As New GroupBox
        gb_unidad_contrato = mis_funciones.crear_groupbox_generico("gb_unidad_contrato", "Unidades de contrato", 1)
        gb_tipos_equipos = mis_funciones.crear_groupbox_generico("gb_tipos_equipos", "Tipos de Equipo", 1)

        '---------------------tlp_unidad_contrato***
        consulta = "SELECT c.id_contrato_unidad, UPPER(u.cod_unidad) as cod_unidad FROM DodoM_norravex_contrato_unidad as c 
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_contrato_cliente=c.id_contrato_cliente 
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad WHERE c.f_eliminar IS NULL AND cc.id_asunto = " & _asunto & ";"
        ' Only live contract units (f_eliminar IS NULL) of contracts attached to this asunto are
        ' listed; the code is upper-cased for the label.
        Dim tabla_unidad_contrato As DataTable = mis_funciones.Consulta_datatable(consulta)

        '--------------------divisor---> tlp_divisor//
        'tlp padre: tlp_divisor
        Dim tlp_divisor As New TableLayoutPanel
        'datos
        tlp_divisor.Location = New Point(1, 1)
        ' tlp_divisor stacks two rows: a fixed 25-pixel strip for the all/none buttons and a row
        ' that takes the remaining height for the unit buttons.
        tlp_divisor.Name = "tlp_divisor"
        tlp_divisor.ColumnCount = 1
        tlp_divisor.RowCount = 2
        tlp_divisor.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_divisor.AutoSize = AutoSize
        tlp_divisor.Tag = ""
        For i = 0 To tlp_divisor.ColumnCount - 1
            ' With one column the weight is 1/1. TableLayoutPanel distributes percent styles in
            ' proportion to their values, so small equal weights still share the space evenly.
            tlp_divisor.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_divisor.ColumnCount))
        Next
        For i = 0 To tlp_divisor.RowCount - 1
            If i = 0 Then
                tlp_divisor.RowStyles.Add(New RowStyle(SizeType.Absolute, 25)) 'porcentaje de altura
            Else
                tlp_divisor.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) 'porcentaje de altura
            End If
        Next
        tlp_divisor.Dock = DockStyle.Fill
        'tlp hijo 1: tlp_unidades 
        Dim tlp_unidad As New TableLayoutPanel
        'datos
        tlp_unidad.Location = New Point(1, 1)
        tlp_unidad.Name = "tlp_unidad"
        tlp_unidad.ColumnCount = 2
        ' Rows are 1 plus the integer part of count/2. Five units give 1 + Int(2.5) = 3 rows (two
        ' full, one half full). Four units also give 3 rows, which leaves the last row empty. No
        ' units give one empty row.
        tlp_unidad.RowCount = 1 + Int(tabla_unidad_contrato.Rows.Count / tlp_unidad.ColumnCount) 'filas x columnas
        tlp_unidad.AutoSize = True
        tlp_unidad.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_unidad.RowCount - 1
            ' Each row gets weight 1/RowCount, for example 1/3 each for three rows, so all rows
            ' share the height equally.
            tlp_unidad.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_unidad.RowCount)) 'porcentaje de altura
        Next
        For i = 0 To tlp_unidad.ColumnCount - 1
            tlp_unidad.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_unidad.ColumnCount))
        Next
        tlp_unidad.Dock = DockStyle.Fill

        ' fila and columna walk the grid left to right and top to bottom, placing buttons in the
        ' order the query returns them.
        Dim fila As Integer = 0
        Dim columna As Integer = 0
        For Each dr In tabla_unidad_contrato.Rows
            Dim bt As New Button
            ' Kind 5 yields a Button, since the result is assigned to one. The name is "bt_" plus
            ' the unit code, and the text is "(id) code", for example "(12) U01". The filter later
            ' reads the text, not the name.
            bt = mis_funciones.crear_cuadro_herramienta(5, "bt_" & dr("cod_unidad"), "(" & dr("id_contrato_unidad") & ") " & dr("cod_unidad"), 0, 1)
            ' Toggle behaviour: each click flips the button between selected (PaleGreen, Tag 1)
            ' and cleared (Tag 0), so any number of units can be chosen together.
            AddHandler bt.Click, AddressOf seleccionar_boton
            tlp_unidad.Controls.Add(bt, columna, fila)
            tlp_unidad.SetColumnSpan(bt, 1)
            columna += 1
            ' After the second button of a row, columna wraps to 0 and fila moves down one row.
            If columna = tlp_unidad.ColumnCount Then
                fila += 1
                columna = 0
            End If
        Next

        '--Botones todos ningunos
        Dim tlp_botones_todos_ninguno As New TableLayoutPanel
        tlp_botones_todos_ninguno = mis_funciones_crear_tlp.crear_tlp_botones_todos_ninguno()
        tlp_botones_todos_ninguno.Dock = DockStyle.Fill

        ' The all/none strip is placed only when at least one unit exists. The unit grid always
        ' goes into row 1, even when it is empty.
        If tabla_unidad_contrato.Rows.Count > 0 Then
            tlp_divisor.Controls.Add(tlp_botones_todos_ninguno, 0, 0)
        End If
        tlp_divisor.Controls.Add(tlp_unidad, 0, 1)
        gb_unidad_contrato.Controls.Add(tlp_divisor)
        '---------------------------Fin unidades----------------------------------------

        'tooltip
        Dim t As New ToolTip
        ' Every button in the box gets a tooltip that repeats its text, so a code cut off in a
        ' narrow cell can still be read.
        For Each b As Button In mis_funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim b2 As New Button
            b2 = b
            t.SetToolTip(b2, b2.Text)
        Next

        '-----------------------Parte dcha: por tipos de equipo ------------------

        '---------------------tlp_tipos_equipo---
        consulta = "SELECT t.id_tipo_equipo, t.cod_tipo_equipo FROM DodoM_norravex_tipo_equipo as t WHERE t.f_eliminar IS NULL;"
        ' All live equipment types are loaded, not only those used by this asunto, so the
        ' right-hand grid can show types that no unit of the contract uses.
        Dim tabla_tipo_equipo As DataTable = mis_funciones.Consulta_datatable(consulta)
        'Divisor tlp_divisor2....................................
        'tlp padre: tlp_divisor2
        Dim tlp_divisor2 As New TableLayoutPanel
        'datos
        tlp_divisor2.Location = New Point(1, 1)
        tlp_divisor2.Name = "tlp_divisor2"
        tlp_divisor2.ColumnCount = 1
        tlp_divisor2.RowCount = 2
        tlp_divisor2.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp_divisor2.AutoSize = AutoSize
        tlp_divisor2.Tag = ""
        For i = 0 To tlp_divisor2.ColumnCount - 1
            tlp_divisor2.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_divisor2.ColumnCount))
        Next
        For i = 0 To tlp_divisor2.RowCount - 1
            If i = 0 Then
                tlp_divisor2.RowStyles.Add(New RowStyle(SizeType.Absolute, 25)) 'porcentaje de altura
            Else
                tlp_divisor2.RowStyles.Add(New RowStyle(SizeType.Percent, 100)) 'porcentaje de altura
            End If
        Next
        tlp_divisor2.Dock = DockStyle.Fill

        '----------tlp_tipo_equipo... hijo 2
        Dim tlp_tipo_equipo As New TableLayoutPanel
        'datos
        tlp_tipo_equipo.Location = New Point(1, 1)
        tlp_tipo_equipo.Name = "tlp_tipos_equipos"
        ' Four columns: 9 types give 1 + Int(9/4) = 3 rows, and 8 types also give 3 rows with the
        ' last one empty.
        tlp_tipo_equipo.ColumnCount = 4
        tlp_tipo_equipo.RowCount = 1 + Int(tabla_tipo_equipo.Rows.Count / tlp_tipo_equipo.ColumnCount) 'filas x columnas
        tlp_tipo_equipo.AutoSize = True
        tlp_tipo_equipo.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i = 0 To tlp_tipo_equipo.RowCount - 1
            tlp_tipo_equipo.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_tipo_equipo.RowCount)) 'porcentaje de altura
        Next
        For i = 0 To tlp_tipo_equipo.ColumnCount - 1
            tlp_tipo_equipo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tipo_equipo.ColumnCount))
        Next
        tlp_tipo_equipo.Dock = DockStyle.Fill

        fila = 0
        columna = 0
        For Each dr In tabla_tipo_equipo.Rows
            Dim bt As New Button
            ' Unlike the unit buttons, the name is the bare type code with no "bt_" prefix. The
            ' text again has the "(id) code" form that the filter reads.
            bt = mis_funciones.crear_cuadro_herramienta(5, dr("cod_tipo_equipo"), "(" & dr("id_tipo_equipo") & ") " & dr("cod_tipo_equipo"), 0, 1)
            AddHandler bt.Click, AddressOf seleccionar_boton
            tlp_tipo_equipo.Controls.Add(bt, columna, fila)
            columna += 1
            If columna = tlp_tipo_equipo.ColumnCount Then
                fila += 1
                columna = 0
            End If
        Next

        '--Botones todos ningunos
        Dim tlp_botones_todos_ninguno2 As New TableLayoutPanel
        tlp_botones_todos_ninguno2 = mis_funciones_crear_tlp.crear_tlp_botones_todos_ninguno()
        tlp_botones_todos_ninguno2.Dock = DockStyle.Fill

        ' As for units, the all/none strip appears only when there is at least one type.
        If tabla_tipo_equipo.Rows.Count > 0 Then
            tlp_divisor2.Controls.Add(tlp_botones_todos_ninguno2, 0, 0)
        End If
        tlp_divisor2.Controls.Add(tlp_tipo_equipo, 0, 1)
        gb_tipos_equipos.Controls.Add(tlp_divisor2)

        '-tooltip
        For Each b As Button In mis_funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim b2 As New Button
            b2 = b
            t.SetToolTip(b2, b2.Text)
        Next
        '------------------------Fin de Equipos------------------
        tlp_desglose_equipos.Controls.Add(gb_unidad_contrato, 0, 0)
        ' Both boxes fill all seven rows, and their spans of 2 and 6 columns cover all eight
        ' columns of the grid.
        tlp_desglose_equipos.SetRowSpan(gb_unidad_contrato, 7)
        tlp_desglose_equipos.SetColumnSpan(gb_unidad_contrato, 2)

        tlp_desglose_equipos.Controls.Add(gb_tipos_equipos, 2, 0)
        tlp_desglose_equipos.SetRowSpan(gb_tipos_equipos, 7)
        tlp_desglose_equipos.SetColumnSpan(gb_tipos_equipos, 6)
        Return tlp_desglose_equipos
    End Function

    ''' <summary>
    ''' Creates the folder when it is missing and returns the path with a trailing backslash, so
    ''' callers can append the next level or a file name. An existing folder is left as it is.
    ''' Directory.CreateDirectory also creates any missing parent folders.
    ''' </summary>
    Private Function crear_directorio(ByVal ruta As String) As String

        If Not System.IO.Directory.Exists(ruta) Then
            System.IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"
    End Function

    ''' <summary>
    ''' Builds the progress-mode selector: three mutually exclusive mode buttons, the fixed
    ''' percentage box and the "all PA lines" check box. filtros_para_certificaciones finds these
    ''' controls by type inside gb_selector, so adding another Button, NumericUpDown or CheckBox to
    ''' this panel changes what it reads.
    ''' </summary>
    Public Function crear_tlp_selector() As TableLayoutPanel
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        '----------tlp_selector
        Dim tlp_selector1 As New TableLayoutPanel
        ' A 2 by 4 grid: the two full-width mode buttons, the fixed-percentage button beside its
        ' NumericUpDown, and the check box on the last row.
        tlp_selector1 = mis_funciones.crear_tlp(2, 4, "tlp_selector1", 1)
        Dim bt_avance_real As New Button
        bt_avance_real = mis_funciones.crear_cuadro_herramienta(5, "bt_avance_real", "Avance Real", 0, 1)
        ' Handlers run in the order they were added. The button is first marked as the only
        ' selected one in this panel, then the lines grid is rebuilt, and finally the summary
        ' panel is rebuilt. Both rebuilds therefore already see the new mode through the Tag.
        AddHandler bt_avance_real.Click, AddressOf Me.seleccionar_boton_unico
        AddHandler bt_avance_real.Click, AddressOf Me.seleccionar_datagrid_lineas_contrato
        AddHandler bt_avance_real.Click, AddressOf crear_tlp_avances_produccion
        Dim bt_redondear_a_la_baja As New Button
        bt_redondear_a_la_baja = mis_funciones.crear_cuadro_herramienta(5, "bt_redondear_a_la_baja", "redondear baja", 0, 1)
        AddHandler bt_redondear_a_la_baja.Click, AddressOf Me.seleccionar_boton_unico
        AddHandler bt_redondear_a_la_baja.Click, AddressOf Me.seleccionar_datagrid_lineas_contrato
        AddHandler bt_redondear_a_la_baja.Click, AddressOf crear_tlp_avances_produccion
        Dim bt_porcentaje_fijo As New Button
        bt_porcentaje_fijo = mis_funciones.crear_cuadro_herramienta(5, "bt_porcentaje_fijo", "% Fijo", 0, 1)
        AddHandler bt_porcentaje_fijo.Click, AddressOf Me.seleccionar_boton_unico
        AddHandler bt_porcentaje_fijo.Click, AddressOf Me.seleccionar_datagrid_lineas_contrato
        AddHandler bt_porcentaje_fijo.Click, AddressOf crear_tlp_avances_produccion
        Dim ck_todas_lineas_pa As New CheckBox
        ck_todas_lineas_pa = mis_funciones.crear_cuadro_herramienta(6, "ck_todas_lineas_pa", "Todas Líneas PA", 0, 1)
        Dim lb_porcentaje_a_certificar As New Label
        lb_porcentaje_a_certificar = mis_funciones.crear_cuadro_herramienta(4, "lb_porcentaje_a_certificar", "% a Certificar", 0, 1)
        Dim nud_porcentaje As New NumericUpDown
        ' Kind 8 gives the NumericUpDown. Two decimal places allow values such as 12.50, which
        ' filtros_para_certificaciones writes into SQL with any comma replaced by a dot.
        nud_porcentaje = mis_funciones.crear_cuadro_herramienta(8, "nud_porcentaje", "", "0", 1)
        nud_porcentaje.DecimalPlaces = 2
        nud_porcentaje.Font = New Font("arial", 16, FontStyle.Bold)
        tlp_selector1.Controls.Add(bt_avance_real, 0, 0)
        tlp_selector1.SetColumnSpan(bt_avance_real, 2)
        tlp_selector1.Controls.Add(bt_redondear_a_la_baja, 0, 1)
        tlp_selector1.SetColumnSpan(bt_redondear_a_la_baja, 2)
        tlp_selector1.Controls.Add(bt_porcentaje_fijo, 0, 2)
        tlp_selector1.Controls.Add(nud_porcentaje, 1, 2)
        tlp_selector1.Controls.Add(ck_todas_lineas_pa, 0, 3)
        tlp_selector1.SetColumnSpan(ck_todas_lineas_pa, 2)
        Return tlp_selector1
    End Function
    ''' <summary>
    ''' Builds the add and print areas. The two radio buttons in tlp_añadir are created with 1 and 2
    ''' as their fourth argument. These are the values certificar compares the checked radio
    ''' button's Tag against when it chooses between all lines with an amount and the rows selected
    ''' in the grid.
    ''' </summary>
    Public Function crear_tlp_acciones() As TableLayoutPanel
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        'Declaración de Objetos y propiedades TLPS
        Dim tlp_acciones As New TableLayoutPanel
        tlp_acciones = mis_funciones.crear_tlp(4, 1, "tlp_selector1", 1)
        Dim tlp_añadir As New TableLayoutPanel
        tlp_añadir = mis_funciones.crear_tlp(1, 5, "tlp_añadir", 1)
        'tlp_añadir
        Dim bt_anadir_a_certificacion As New Button
        bt_anadir_a_certificacion = mis_funciones.crear_cuadro_herramienta(5, "bt_anadir_a_certificacion", "Añadir", 0, 1)
        Dim nombre_imagen As String = "checkverde"
        ' The image is fetched from the resources by name. GetObject returns Nothing for a name it
        ' does not know, which would leave the button with no background image.
        bt_anadir_a_certificacion.BackgroundImage = My.Resources.ResourceManager.GetObject(nombre_imagen)
        bt_anadir_a_certificacion.BackgroundImageLayout = ImageLayout.Zoom
        bt_anadir_a_certificacion.TextImageRelation = TextImageRelation.ImageAboveText
        bt_anadir_a_certificacion.TextAlign = ContentAlignment.BottomCenter
        ' Clicking Añadir runs certificar. certificar looks for the checked radio button in
        ' bt.Parent, so the radio buttons must stay in the same panel as this button.
        AddHandler bt_anadir_a_certificacion.Click, AddressOf certificar
        Dim rb_con_importe As New RadioButton
        rb_con_importe = mis_funciones.crear_cuadro_herramienta(11, "rb_con_importe", "Líneas con importe", 1, 1)
        ' Líneas con importe starts checked, so certificar finds a checked radio button in this
        ' panel from the first click.
        rb_con_importe.Checked = True
        Dim rb_seleccion As New RadioButton
        rb_seleccion = mis_funciones.crear_cuadro_herramienta(11, "rb_seleccion", "L. Seleccionadas", 2, 1)
        'Meter controles en su sitio
        tlp_añadir.Controls.Add(rb_con_importe, 0, 0)
        tlp_añadir.Controls.Add(rb_seleccion, 0, 1)
        tlp_añadir.Controls.Add(bt_anadir_a_certificacion, 0, 3)
        tlp_añadir.SetColumnSpan(bt_anadir_a_certificacion, 2)
        tlp_añadir.SetRowSpan(bt_anadir_a_certificacion, 2)
        'tlp_imprimir
        Dim tlp_imprimir As New TableLayoutPanel
        tlp_imprimir = mis_funciones.crear_tlp(1, 5, "tlp_imprimir", 1)
        Dim bt_imprimir_certificacion As New Button
        bt_imprimir_certificacion = mis_funciones.crear_cuadro_herramienta(5, "bt_imprimir_certificacion", "Imprimir", 0, 1)
        ' imprimir_certificacion is a Function with no parameters. VB still accepts it as a Click
        ' handler through relaxed delegate conversion, and its return value is discarded.
        AddHandler bt_imprimir_certificacion.Click, AddressOf imprimir_certificacion
        Dim rb_cert_actual As New RadioButton
        rb_cert_actual = mis_funciones.crear_cuadro_herramienta(11, "rb_cert_actual", "Solo Ult. Valor.", 0, 1)
        Dim rb_cert_a_origen_comparada As New RadioButton
        rb_cert_a_origen_comparada = mis_funciones.crear_cuadro_herramienta(11, "rb_cert_a_origen_comparada", "Origen Comparado", 0, 1)
        Dim rb_cert_a_origen_sin_comparar As New RadioButton
        rb_cert_a_origen_sin_comparar = mis_funciones.crear_cuadro_herramienta(11, "rb_cert_a_origen_sin_comparar", "Origen No Compar", 0, 1)
        tlp_imprimir.Controls.Add(rb_cert_actual, 2, 0)
        tlp_imprimir.Controls.Add(rb_cert_a_origen_comparada, 2, 1)
        tlp_imprimir.Controls.Add(rb_cert_a_origen_sin_comparar, 2, 2)
        tlp_imprimir.Controls.Add(bt_imprimir_certificacion, 2, 3)
        tlp_imprimir.SetColumnSpan(bt_imprimir_certificacion, 2)
        tlp_imprimir.SetRowSpan(bt_imprimir_certificacion, 2)
        'Meter los tablelayoutpanels en su sitio y cerrar el modificador de la tabla 
        tlp_acciones.Controls.Add(tlp_añadir, 0, 0)
        tlp_acciones.SetColumnSpan(tlp_añadir, 2)
        tlp_acciones.Controls.Add(tlp_imprimir, 2, 0)
        tlp_acciones.SetColumnSpan(tlp_imprimir, 2)
        Return tlp_acciones
    End Function
    ''' <summary>
    ''' Rebuilds the summary table in gb_resumen_avances_certificacion. It shows one row per
    ''' contract unit, followed by one indented row per equipment type of that unit, each giving
    ''' total, progress, pending, proposed amount and already certified. The values arrive as
    ''' preformatted text from Consulta_Certificacion_importes_totales, run with the current
    ''' filters, so the table follows the mode and toggles chosen on screen. Each mode click calls
    ''' it after the grid has been rebuilt.
    ''' </summary>
    Public Sub crear_tlp_avances_produccion()
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tlp_avances_produccion As New TableLayoutPanel
        '------------------------------Indico tabla tlp_avance_produccion que ya existe y lo borro---------
        For Each tlp As TableLayoutPanel In mis_funciones.ObtenerControles(Of TableLayoutPanel)(gb_resumen_avances_certificacion)
            If tlp.Name = "tlp_avances_produccion" Then
                tlp_avances_produccion = tlp
                gb_resumen_avances_certificacion.Controls.Remove(tlp_avances_produccion)
            End If

        Next
        '--Montamos la tabla que pintará los resultados--'
        tlp_avances_produccion = mis_funciones.crear_tlp(30, 4, "tlp_avances_produccion", 1)
        '-----------------------------tlp_fila_producción -------------------------------------------
        'Producción
        'Consulta para obtener los datos de la fase y ponerlos en las filas del dtg_avances. Hay dos fases Lineas Precio Alzado y Lineas Precio Unitario
        'Consulta y carga de datatable. Para ello defino previamente los filtros
        ''Declaración de objetos para los filtros incluidos los a propuesta de la napp
        Dim filtros As New Hashtable, partida, avance_propuesto, avance_a_certificar As String
        Dim filtro_avance, filtro_partida, filtro_tipos_equipos, filtro_unidades_contrato, filtro_clasificacion As String
        ' The dictionary holds the seven keys read below. Each value is an SQL fragment or an
        ' empty string.
        filtros = filtros_para_certificaciones()
        filtro_avance = ""
        avance_propuesto = ""
        avance_a_certificar = ""
        filtro_partida = ""
        filtro_tipos_equipos = ""
        filtro_unidades_contrato = ""
        filtro_clasificacion = ""
        ' Copies each fragment into the variable of the same name. They are then passed in the
        ' order in which Consulta_Certificacion_importes_totales declares its parameters.
        For Each elemento As DictionaryEntry In filtros
            If elemento.Key = "filtro_avance" Then
                filtro_avance = elemento.Value
            ElseIf elemento.Key = "avance_propuesto" Then
                avance_propuesto = elemento.Value
            ElseIf elemento.Key = "avance_a_certificar" Then
                avance_a_certificar = elemento.Value
            ElseIf elemento.Key = "filtro_partida" Then
                filtro_partida = elemento.Value
            ElseIf elemento.Key = "filtro_tipos_equipos" Then
                filtro_tipos_equipos = elemento.Value
            ElseIf elemento.Key = "filtro_unidades_contrato" Then
                filtro_unidades_contrato = elemento.Value
            ElseIf elemento.Key = "filtro_clasificacion" Then
                filtro_clasificacion = elemento.Value
            End If
        Next
        'Consulta general.
        Dim consulta As String = Consulta_Certificacion_importes_totales(filtro_avance, avance_propuesto, avance_a_certificar, filtro_partida, filtro_tipos_equipos, filtro_unidades_contrato, filtro_clasificacion)
        Dim tb_avance_produccion_lineas As New DataTable
        ' The result has one row per equipment and price-list line, with the unit-level and
        ' type-level totals repeated on every row through window functions. The loop below reduces
        ' these rows to one entry per unit and one per unit and type.
        tb_avance_produccion_lineas = mis_funciones.Consulta_datatable(consulta)
        'Creamos listas donde meteremos los datos de la tabla resultante, listas en la que under en cada posición la información para pintar la tabla. Incluye lineas serie y lineas pa, ei es una unidad
        Dim lista_datos_unidades, lista_datos_tipo_equipo As New List(Of Hashtable)
        'Declaramos las variables que controlarán los cambios en cod_apoyo, cod_equipo y cod_ot/pretested. tb
        Dim cod_unidad, cod_tipo_equipo As String
        cod_unidad = ""
        cod_tipo_equipo = ""
        Dim datos_unidades, datos_tipo_equipo As New Hashtable
        'Generamos la fila

        For Each fila In tb_avance_produccion_lineas.Rows
            'Si cambia de cod_apoyo creamos la fila del total del apoyo
            '--unidades
            If Not fila("cod_unidad") = cod_unidad Then 'cuando cambia el código del apoyo o la OT/Pretested, inluimos la linea de datos
                ' The query's HAVING NOT ISNULL(cod_unidad) keeps nulls out of this comparison.
                ' Duplicate entries are dropped by comparing each new entry only with the one kept
                ' from the previous row. Consecutive rows of one unit carry identical unit totals,
                ' so only the first of them is added.
                Dim nuevos_datos_unidades As New Hashtable From {
                  {"unidad", fila("cod_unidad")},
                  {"total", fila("total_por_unidad")},
                  {"avance", fila("total_avance_unidad")},
                  {"pendiente", fila("total_pte_certif_unidad")},
                  {"importe", fila("importe_unidad")},
                  {"certificado", fila("total_certificado_unidad")}
               }
                ' CompareHashtables compares the new entry with the previous one. Only a change in
                ' any value adds a new entry to the list.
                If Not mis_funciones.CompareHashtables(datos_unidades, nuevos_datos_unidades) Then
                    lista_datos_unidades.Add(nuevos_datos_unidades)
                End If
                datos_unidades = nuevos_datos_unidades
            End If
            If fila("id_tipo_equipo").ToString <> cod_tipo_equipo Then '
                ' Type entries also keep the unit code, which lets the drawing loop place each
                ' type under its unit. Consecutive rows with the same unit and type carry
                ' identical window totals, so they collapse to one entry.
                Dim nuevos_datos_tipo_equipo As New Hashtable From {
                  {"unidad", fila("cod_unidad")},
                  {"tipo_equipo", fila("tipo_equipo")},
                  {"total_e", fila("total_por_tipo_equipo")},
                  {"avance_e", fila("total_avance_tipo_equipo")},
                  {"pendiente_e", fila("total_pte_certif_tipo_equipo")},
                  {"importe_e", fila("importe_tipo_equipo")},
                  {"certificado_e", fila("total_certificado_tipo_equipo")}
               }
                If Not mis_funciones.CompareHashtables(datos_tipo_equipo, nuevos_datos_tipo_equipo) Then
                    lista_datos_tipo_equipo.Add(nuevos_datos_tipo_equipo)
                End If
                datos_tipo_equipo = nuevos_datos_tipo_equipo
            End If
            'Cerramos el bucle
        Next
        Dim numero_linas As Integer = lista_datos_unidades.Count + lista_datos_tipo_equipo.Count
        '-------------creación de las filas
        'Borrar las filas y columnas que estuviera la tabla reutilizada
        tlp_avances_produccion.RowStyles.Clear()
        'Definición de filas y columnas
        tlp_avances_produccion.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Dim i As Integer = 0
        ' Each unit entry becomes one row, and its type entries follow at once, so i counts drawn
        ' rows across both levels. For example, unit A with types T1 and T2 and unit B with T1
        ' give row 0 A, 1 A/T1, 2 A/T2, 3 B, 4 B/T1.
        For Each fila As Hashtable In lista_datos_unidades
            Dim cod_apoyo, total, avance, pendiente, importe, certificado As String
            cod_apoyo = ""
            total = ""
            avance = ""
            pendiente = ""
            importe = ""
            certificado = ""
            For Each campo_fila As DictionaryEntry In fila
                If campo_fila.Key = "unidad" Then
                    ' IIf turns DBNull into an empty string. IIf evaluates both branches, which
                    ' causes no harm here because neither branch has side effects.
                    cod_unidad = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")
                ElseIf campo_fila.Key = "total" Then
                    total = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                ElseIf campo_fila.Key = "avance" Then
                    avance = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                ElseIf campo_fila.Key = "pendiente" Then
                    pendiente = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                ElseIf campo_fila.Key = "importe" Then
                    importe = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                ElseIf campo_fila.Key = "certificado" Then
                    certificado = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                End If
            Next
            ' cod_apoyo is reset to "" for each unit entry, so this branch runs for every unit
            ' with a non-empty code. A unit whose code came back empty is not drawn.
            If cod_apoyo <> cod_unidad Then
                Dim bt_unidad As New Button
                Dim bt_total As New Button
                Dim bt_avance As New Button
                Dim bt_pte_certificar As New Button
                Dim bt_importe_propuesto As New Button
                Dim bt_certificado As New Button
                Dim bt_en_acta As New Button
                ' Cell names join a column word to the unit code, for example "total_U01", and the
                ' cell texts are the formatted amounts from the query.
                bt_unidad = mis_funciones.crear_cuadro_herramienta(5, cod_unidad, cod_unidad, 0, 0)
                bt_total = mis_funciones.crear_cuadro_herramienta(5, "total_" + cod_unidad, total, 0, 0)
                bt_avance = mis_funciones.crear_cuadro_herramienta(5, "avance_" + cod_unidad, avance, 0, 0)
                bt_pte_certificar = mis_funciones.crear_cuadro_herramienta(5, "ptecertificar_" + cod_unidad, pendiente, 0, 0)
                bt_importe_propuesto = mis_funciones.crear_cuadro_herramienta(5, "importepropuesto_" + cod_unidad, importe, 0, 0)
                bt_certificado = mis_funciones.crear_cuadro_herramienta(5, "certificado_" + cod_unidad, certificado, 0, 0)
                ' The "en acta" cell is always created with no text.
                bt_en_acta = mis_funciones.crear_cuadro_herramienta(5, "enacta_" + cod_unidad, "", 0, 0)
                ' The table has 30 columns: the unit code spans 6 and each of the six value cells
                ' spans 4, and 6 + 6 × 4 = 30. Value columns start at 6, 10, 14, 18, 22 and 26.
                tlp_avances_produccion.Controls.Add(bt_unidad, 0, i)
                tlp_avances_produccion.SetColumnSpan(bt_unidad, 6)
                tlp_avances_produccion.Controls.Add(bt_total, 6, i)
                tlp_avances_produccion.SetColumnSpan(bt_total, 4)
                tlp_avances_produccion.Controls.Add(bt_avance, 10, i)
                tlp_avances_produccion.SetColumnSpan(bt_avance, 4)
                tlp_avances_produccion.Controls.Add(bt_pte_certificar, 14, i)
                tlp_avances_produccion.SetColumnSpan(bt_pte_certificar, 4)
                tlp_avances_produccion.Controls.Add(bt_importe_propuesto, 18, i)
                tlp_avances_produccion.SetColumnSpan(bt_importe_propuesto, 4)
                tlp_avances_produccion.Controls.Add(bt_certificado, 22, i)
                tlp_avances_produccion.SetColumnSpan(bt_certificado, 4)
                tlp_avances_produccion.Controls.Add(bt_en_acta, 26, i)
                tlp_avances_produccion.SetColumnSpan(bt_en_acta, 4)
                i += 1
                cod_apoyo = cod_unidad

                ' The whole type list is scanned for each unit, and only entries whose stored unit
                ' code equals the current one are drawn. The types under a unit therefore keep the
                ' order of lista_datos_tipo_equipo.
                For Each fila2 As Hashtable In lista_datos_tipo_equipo
                    Dim cod_unidad2, total_e, avance_e, pendiente_e, importe_e, certificado_e As String
                    cod_unidad2 = ""
                    total_e = ""
                    avance_e = ""
                    pendiente_e = ""
                    importe_e = ""
                    certificado_e = ""
                    For Each campo_fila As DictionaryEntry In fila2
                        If campo_fila.Key = "unidad" Then
                            ' This field has no DBNull guard. The unit code is non-null because of
                            ' the HAVING clause in the totals query.
                            cod_unidad2 = campo_fila.Value
                        ElseIf campo_fila.Key = "tipo_equipo" Then
                            cod_tipo_equipo = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                        ElseIf campo_fila.Key = "total_e" Then
                            total_e = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                        ElseIf campo_fila.Key = "avance_e" Then
                            avance_e = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                        ElseIf campo_fila.Key = "pendiente_e" Then
                            pendiente_e = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                        ElseIf campo_fila.Key = "importe_e" Then
                            importe_e = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                        ElseIf campo_fila.Key = "certificado_e" Then
                            certificado_e = IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value, "")

                        End If
                    Next
                    ' Only types belonging to the unit just drawn are added, and each one advances
                    ' i by one row.
                    If cod_unidad2 = cod_unidad Then
                        Dim bt_cod_tipo_equipo As New Button
                        Dim bt_total_e As New Button
                        Dim bt_avance_e As New Button
                        Dim bt_pte_certificar_e As New Button
                        Dim bt_importe_propuesto_e As New Button
                        Dim bt_certificado_e As New Button
                        Dim bt_en_acta_e As New Button
                        bt_cod_tipo_equipo = mis_funciones.crear_cuadro_herramienta(5, cod_tipo_equipo, cod_tipo_equipo, 0, 0)
                        bt_total_e = mis_funciones.crear_cuadro_herramienta(5, "total_" + cod_tipo_equipo, total_e, 0, 0)
                        bt_avance_e = mis_funciones.crear_cuadro_herramienta(5, "avance_" + cod_tipo_equipo, avance_e, 0, 0)
                        bt_pte_certificar_e = mis_funciones.crear_cuadro_herramienta(5, "ptecertificar_" + cod_tipo_equipo, pendiente_e, 0, 0)
                        bt_importe_propuesto_e = mis_funciones.crear_cuadro_herramienta(5, "importepropuesto_" + cod_tipo_equipo, importe_e, 0, 0)
                        bt_certificado_e = mis_funciones.crear_cuadro_herramienta(5, "certificado_" + cod_tipo_equipo, certificado_e, 0, 0)
                        bt_en_acta_e = mis_funciones.crear_cuadro_herramienta(5, "enacta_" + cod_tipo_equipo, "", 0, 0)
                        ' Type rows start at column 1 with a span of 5, instead of column 0 with a
                        ' span of 6. This indents them one column under their unit, while the
                        ' value columns stay aligned at 6, 10, 14, 18, 22 and 26.
                        tlp_avances_produccion.Controls.Add(bt_cod_tipo_equipo, 1, i)
                        tlp_avances_produccion.SetColumnSpan(bt_cod_tipo_equipo, 5)
                        tlp_avances_produccion.Controls.Add(bt_total_e, 6, i)
                        tlp_avances_produccion.SetColumnSpan(bt_total_e, 4)
                        tlp_avances_produccion.Controls.Add(bt_avance_e, 10, i)
                        tlp_avances_produccion.SetColumnSpan(bt_avance_e, 4)
                        tlp_avances_produccion.Controls.Add(bt_pte_certificar_e, 14, i)
                        tlp_avances_produccion.SetColumnSpan(bt_pte_certificar_e, 4)
                        tlp_avances_produccion.Controls.Add(bt_importe_propuesto_e, 18, i)
                        tlp_avances_produccion.SetColumnSpan(bt_importe_propuesto_e, 4)
                        tlp_avances_produccion.Controls.Add(bt_certificado_e, 22, i)
                        tlp_avances_produccion.SetColumnSpan(bt_certificado_e, 4)
                        tlp_avances_produccion.Controls.Add(bt_en_acta_e, 26, i)
                        tlp_avances_produccion.SetColumnSpan(bt_en_acta_e, 4)
                        i += 1
                    End If
                Next

            End If

        Next
        ' The finished table is attached only after every row has been placed.
        gb_resumen_avances_certificacion.Controls.Add(tlp_avances_produccion)
    End Sub
    ''' <summary>
    ''' Lays out four caption buttons (contract, unit, zone and equipment type totals) in column 0
    ''' of a 3 by 9 grid, each with a multiline text box beside it in column 1.
    ''' </summary>
    Public Function crear_tlp_importes() As TableLayoutPanel
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        '----------tlp_importes
        Dim tlp_importes As New TableLayoutPanel
        tlp_importes = mis_funciones.crear_tlp(3, 9, "tlp_importes", 1)
        'Datos de certificación
        Dim bt_importe_contrato As New Button
        bt_importe_contrato = mis_funciones.crear_cuadro_herramienta(5, "bt_importe_contrato", "Total Contrato", 0, 1)
        Dim bt_importe_unidad As New Button
        bt_importe_unidad = mis_funciones.crear_cuadro_herramienta(5, "bt_importe_unidad", "Total Unidad", 0, 1)
        Dim bt_importe_zona As New Button
        bt_importe_zona = mis_funciones.crear_cuadro_herramienta(5, "bt_importe_zona", "Total Zona", 0, 1)
        Dim bt_importe_tipo_equipo As New Button
        bt_importe_tipo_equipo = mis_funciones.crear_cuadro_herramienta(5, "bt_importe_tipo_equipo", "Total Tipo Equipo", 0, 1)
        Dim tb_importe_contrato As New TextBox
        tb_importe_contrato = mis_funciones.crear_cuadro_herramienta(2, "tb_importe_contrato", "", 0, 0)
        tb_importe_contrato.Multiline = True
        Dim tb_importe_unidad As New TextBox
        tb_importe_unidad = mis_funciones.crear_cuadro_herramienta(2, "tb_importe_unidad", "", 0, 0)
        tb_importe_unidad.Multiline = True
        Dim tb_importe_zona As New TextBox
        tb_importe_zona = mis_funciones.crear_cuadro_herramienta(2, "tb_importe_zona", "", 0, 0)
        tb_importe_zona.Multiline = True
        Dim tb_importe_tipo_equipo As New TextBox
        tb_importe_tipo_equipo = mis_funciones.crear_cuadro_herramienta(2, "tb_importe_tipo_equipo", "", 0, 0)
        tb_importe_tipo_equipo.Multiline = True
        'Meter controles en su sitio
        tlp_importes.Controls.Add(bt_importe_contrato, 0, 0)
        tlp_importes.Controls.Add(bt_importe_unidad, 0, 1)
        tlp_importes.Controls.Add(bt_importe_zona, 0, 2)
        tlp_importes.Controls.Add(bt_importe_tipo_equipo, 0, 3)
        tlp_importes.Controls.Add(tb_importe_contrato, 1, 0)
        tlp_importes.Controls.Add(tb_importe_unidad, 1, 1)
        tlp_importes.Controls.Add(tb_importe_zona, 1, 2)
        tlp_importes.Controls.Add(tb_importe_tipo_equipo, 1, 3)
        Return tlp_importes
    End Function
    ''' <summary>
    ''' Builds the classification filters. Todas, PA, PU and the two "Seleccionar" buttons use
    ''' seleccionar_boton_unico, which clears every button in this same panel, including the OTS,
    ''' TNPS, AV. 0% and Sin Líneas toggles. Those four toggles use seleccionar_boton and can be
    ''' combined with each other. contadores finds the four labels beside them by name and writes
    ''' its counts into them.
    ''' </summary>
    Public Function crear_tlp_clasificar_unidades() As TableLayoutPanel
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        '----------tlp_clasificar_unidades
        Dim tlp_clasificar_unidades As New TableLayoutPanel
        ' A 6 by 5 grid: row 0 holds Todas, PA and PU, column 4 holds the four toggles, and column
        ' 5 holds their count labels.
        tlp_clasificar_unidades = mis_funciones.crear_tlp(6, 5, "tlp_clasificar_unidades", 1)
        '--------------partida_alzada-------------------
        Dim bt_todas As New Button
        bt_todas = mis_funciones.crear_cuadro_herramienta(5, "bt_todas", "Todas", 0, 1)
        AddHandler bt_todas.Click, AddressOf Me.seleccionar_boton_unico
        Dim bt_partida_alzada As New Button
        bt_partida_alzada = mis_funciones.crear_cuadro_herramienta(5, "bt_partida_alzada", "PA", 0, 1)
        AddHandler bt_partida_alzada.Click, AddressOf Me.seleccionar_boton_unico
        Dim bt_precio_unitario As New Button
        bt_precio_unitario = mis_funciones.crear_cuadro_herramienta(5, "bt_precio_unitario", "PU", 0, 1)
        AddHandler bt_precio_unitario.Click, AddressOf Me.seleccionar_boton_unico
        Dim bt_sin_lineas_preciario As New Button
        bt_sin_lineas_preciario = mis_funciones.crear_cuadro_herramienta(5, "bt_sin_lineas_preciario", "Sin Líneas", 0, 1)
        AddHandler bt_sin_lineas_preciario.Click, AddressOf Me.seleccionar_boton
        Dim bt_avance_cero As New Button
        bt_avance_cero = mis_funciones.crear_cuadro_herramienta(5, "bt_avance_cero", "AV. 0%", 0, 1)
        AddHandler bt_avance_cero.Click, AddressOf Me.seleccionar_boton
        Dim bt_tnp As New Button
        bt_tnp = mis_funciones.crear_cuadro_herramienta(5, "bt_tnp", "TNPS", 0, 1)
        AddHandler bt_tnp.Click, AddressOf Me.seleccionar_boton
        Dim bt_ot As New Button
        bt_ot = mis_funciones.crear_cuadro_herramienta(5, "bt_ot", "OTS", 0, 1)
        AddHandler bt_ot.Click, AddressOf Me.seleccionar_boton
        'Labels de info
        Dim lb_sin_lineas_preciario As New Label
        lb_sin_lineas_preciario = mis_funciones.crear_cuadro_herramienta(4, "lb_sin_lineas_preciario", "", 0, 1)
        Dim lb_avance_cero As New Label
        lb_avance_cero = mis_funciones.crear_cuadro_herramienta(4, "lb_avance_cero", "", 0, 1)
        Dim lb_tnp As New Label
        lb_tnp = mis_funciones.crear_cuadro_herramienta(4, "lb_tnp", "", 0, 1)
        Dim lb_ot As New Label
        lb_ot = mis_funciones.crear_cuadro_herramienta(4, "lb_ot", "", 0, 1)
        '--------------ot------------------------------------
        Dim bt_texto_ot As New Button
        bt_texto_ot = mis_funciones.crear_cuadro_herramienta(5, "bt_texto_ot", "Seleccionar Ot", 0, 1)
        AddHandler bt_texto_ot.Click, AddressOf Me.seleccionar_boton_unico
        '----tlpt_textos_ot_equipos-----
        Dim bt_texto_equipo As New Button
        bt_texto_equipo = mis_funciones.crear_cuadro_herramienta(5, "bt_texto_equipo", "Seleccionar Equipo", 0, 1)
        AddHandler bt_texto_equipo.Click, AddressOf Me.seleccionar_boton_unico
        '--------------------------------------------------------------------------
        Dim tlp_textos_ot_equipos As New TableLayoutPanel
        ' cargar_tlp_ot supplies a ready-made panel. It is placed under the two selection buttons,
        ' spanning two columns and three rows.
        tlp_textos_ot_equipos = mis_funciones.cargar_tlp_ot()

        'Acomodamos los controles a sus sitios
        tlp_clasificar_unidades.Controls.Add(bt_todas, 0, 0)
        ' PA and PU sit next to Todas. Only their Tag and text are read when the partida filter is
        ' built.
        tlp_clasificar_unidades.Controls.Add(bt_partida_alzada, 1, 0)
        tlp_clasificar_unidades.Controls.Add(bt_precio_unitario, 2, 0)
        tlp_clasificar_unidades.Controls.Add(bt_ot, 4, 0)
        tlp_clasificar_unidades.Controls.Add(bt_tnp, 4, 1)
        tlp_clasificar_unidades.Controls.Add(bt_avance_cero, 4, 2)
        tlp_clasificar_unidades.Controls.Add(bt_sin_lineas_preciario, 4, 3)
        tlp_clasificar_unidades.Controls.Add(lb_ot, 5, 0)
        tlp_clasificar_unidades.Controls.Add(lb_tnp, 5, 1)
        tlp_clasificar_unidades.Controls.Add(lb_avance_cero, 5, 2)
        tlp_clasificar_unidades.Controls.Add(lb_sin_lineas_preciario, 5, 3)
        ' Sin Líneas spans two rows, covering rows 3 and 4 of the five-row grid.
        tlp_clasificar_unidades.SetRowSpan(bt_sin_lineas_preciario, 2)
        tlp_clasificar_unidades.Controls.Add(bt_texto_ot, 0, 1)
        tlp_clasificar_unidades.SetColumnSpan(bt_texto_ot, 2)
        tlp_clasificar_unidades.Controls.Add(bt_texto_equipo, 2, 1)
        tlp_clasificar_unidades.SetColumnSpan(bt_texto_equipo, 2)
        tlp_clasificar_unidades.Controls.Add(tlp_textos_ot_equipos, 0, 2)
        tlp_clasificar_unidades.SetColumnSpan(tlp_textos_ot_equipos, 2)
        tlp_clasificar_unidades.SetRowSpan(tlp_textos_ot_equipos, 3)
        Return tlp_clasificar_unidades
    End Function
    ''' <summary>
    ''' Builds the certification header: a button that creates a new certification, the button
    ''' showing the current certification, a button that creates a revision, and the button showing
    ''' the current revision. The two number buttons start with no text. bt_orden_certificacion and
    ''' bt_orden_revision fill them, and certificar, crear_revision and imprimir_certificacion read
    ''' the ids back from their text.
    ''' </summary>
    Public Function crear_tlp_datos_certificacion() As TableLayoutPanel
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        '----------tlp_datos_certificacion
        Dim tlp_datos_certificacion As New TableLayoutPanel
        tlp_datos_certificacion = mis_funciones.crear_tlp(3, 4, "tlp_datos_certificacion", 1)
        'Botones importes
        Dim bt_certificacion As New Button
        bt_certificacion = mis_funciones.crear_cuadro_herramienta(5, "bt_certificacion", "Certificacion", 0, 1)
        AddHandler bt_certificacion.Click, AddressOf crear_certifcacion
        ' Any change to the Certificacion button's own text runs bt_orden_certificacion again.
        ' Relaxed delegates let that parameterless Sub act as the handler.
        AddHandler bt_certificacion.TextChanged, AddressOf bt_orden_certificacion
        Dim bt_numero_certificacion As New Button
        bt_numero_certificacion = mis_funciones.crear_cuadro_herramienta(5, "bt_numero_certificacion", "", 0, 1)
        ' The mouse-wheel handler belongs to the local Funciones instance. The delegate keeps that
        ' instance alive for as long as the button holds the handler.
        AddHandler bt_numero_certificacion.MouseWheel, AddressOf mis_funciones.boton_opciones_MouseWheel
        ' Clicking the certification number reloads, into bt_numero_revision, the latest revision
        ' of the certification whose id is in this button's text.
        AddHandler bt_numero_certificacion.Click, AddressOf bt_orden_revision
        Dim bt_revision As New Button
        bt_revision = mis_funciones.crear_cuadro_herramienta(5, "bt_revision", "Rev.", 0, 1)
        AddHandler bt_revision.Click, AddressOf crear_revision
        Dim bt_numero_revision As New Button
        bt_numero_revision = mis_funciones.crear_cuadro_herramienta(5, "bt_numero_revision", "", 0, 1)
        bt_numero_revision.Margin = New Padding(3)
        bt_numero_revision.Padding = New Padding(3)
        AddHandler bt_numero_revision.MouseWheel, AddressOf mis_funciones.boton_opciones_MouseWheel
        ' Clicking the revision number shows that revision's stored lines in
        ' gb_lineas_certificacion.
        AddHandler bt_numero_revision.Click, AddressOf Me.seleccionar_revision
        Dim bt_limpiar As New Button
        bt_limpiar = mis_funciones.crear_cuadro_herramienta(5, "bt_limpiar", "limpiar", 0, 1)
        'Labels, textbox de importes
        Dim tb_importe_contrato As New TextBox
        tb_importe_contrato = mis_funciones.crear_cuadro_herramienta(2, "tb_importe_contrato", "", 0, 0)
        tb_importe_contrato.Multiline = True
        Dim lb_total_lineas_filtradas As New Label
        lb_total_lineas_filtradas = mis_funciones.crear_cuadro_herramienta(4, "lb_total_lineas_filtradas", "Total Líneas", 0, 1)
        Dim lb_lineas_seleccionadas As New Label
        lb_lineas_seleccionadas = mis_funciones.crear_cuadro_herramienta(4, "lb_lineas_seleccionadas", "Líneas Seleccionadas", 0, 1)
        Dim lb_valor_total_lineas_filtradas As New Label
        lb_valor_total_lineas_filtradas = mis_funciones.crear_cuadro_herramienta(4, "lb_valor_total_lineas_filtradas", "", 0, 1)
        Dim lb_valor_lineas_seleccionadas As New Label
        lb_valor_lineas_seleccionadas = mis_funciones.crear_cuadro_herramienta(4, "lb_valor_lineas_seleccionadas", "", 0, 1)
        'meter
        tlp_datos_certificacion.Controls.Add(bt_certificacion, 0, 0)
        ' Certificacion and Rev. span two columns, with their number buttons in column 2 of the
        ' same rows.
        tlp_datos_certificacion.SetColumnSpan(bt_certificacion, 2)
        tlp_datos_certificacion.Controls.Add(bt_numero_certificacion, 2, 0)
        tlp_datos_certificacion.Controls.Add(bt_revision, 0, 1)
        tlp_datos_certificacion.SetColumnSpan(bt_revision, 2)
        tlp_datos_certificacion.Controls.Add(bt_numero_revision, 2, 1)
        tlp_datos_certificacion.Controls.Add(bt_limpiar, 0, 3)
        Return tlp_datos_certificacion
    End Function
    ''' <summary>
    ''' Single-choice selection within one container. Every Button in the sender's parent is reset
    ''' to the default colour with Tag 0, and then the sender is marked PaleGreen with Tag 1. Tag =
    ''' 1 is the only state the filter code reads; the colour only shows it to the user.
    ''' </summary>
    Private Sub seleccionar_boton_unico(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        For Each ctrl In mis_funciones.ObtenerControles(Of Button)(bt.Parent)
            Dim b As New Button
            b = ctrl
            b.BackColor = SystemColors.Control
            b.Tag = 0
        Next
        ' sender is typed Object, so these two assignments are late-bound. They work because the
        ' sender is always a Button.
        sender.BackColor = Color.PaleGreen
        sender.Tag = 1
    End Sub

    ''' <summary>
    ''' Toggles one button without touching its siblings. The current colour decides the new state,
    ''' so the colour and Tag must always be changed together.
    ''' </summary>
    Private Sub seleccionar_boton(ByVal sender As Button, ByVal e As System.EventArgs)
        Dim bt As New Button
        bt = sender
        If bt.BackColor = Color.PaleGreen Then
            bt.BackColor = SystemColors.Control
            bt.Tag = 0
        Else
            bt.BackColor = Color.PaleGreen
            bt.Tag = 1
        End If
    End Sub

    ''' <summary>
    ''' Replaces the lines grid in gb_desglose. Every grid there is removed, the on-screen filters
    ''' are turned into a query by Consulta_Certificacion, and the resulting table is shown as
    ''' dtg_lineas_desglose. contadores then refreshes the four count labels from the same table.
    ''' certificar later finds this grid by name and reads columns such as "a certificar (Ud)" by
    ''' their query aliases.
    ''' </summary>
    Private Sub seleccionar_datagrid_lineas_contrato(ByVal sender As Object, ByVal e As System.EventArgs)
        'eliminamos el informe que hubiera
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        ' Every grid in gb_desglose is removed, including a dtg_lineas_certificacion left there by
        ' certificar, so only the new grid remains.
        For Each dtg As DataGridView In mis_funciones.ObtenerControles(Of DataGridView)(gb_desglose)
            Dim dtg_a_eliminar As New DataGridView
            dtg_a_eliminar = dtg
            gb_desglose.Controls.Remove(dtg_a_eliminar)
        Next
        '-----------------------------------
        Dim partida, avance_propuesto, avance_a_certificar As String
        partida = ""
        avance_propuesto = "0"
        'Recogemos el avance mínimo. Este puede ser un 0 por defecto o el marcado por el usuario en caso de que se marque alguno de los botones
        Dim filtros As New Hashtable
        filtros = filtros_para_certificaciones()
        Dim filtro_avance, filtro_partida, filtro_tipos_equipos, filtro_unidades_contrato, filtro_clasificacion As String
        filtro_avance = ""
        avance_a_certificar = ""
        filtro_partida = ""
        filtro_tipos_equipos = ""
        filtro_unidades_contrato = ""
        filtro_clasificacion = ""
        For Each elemento As DictionaryEntry In filtros
            If elemento.Key = "filtro_avance" Then
                avance_propuesto = elemento.Value
            ElseIf elemento.Key = "avance_propuesto" Then
                filtro_avance = elemento.Value
            ElseIf elemento.Key = "avance_a_certificar" Then
                avance_a_certificar = elemento.Value
            ElseIf elemento.Key = "filtro_partida" Then
                filtro_partida = elemento.Value
            ElseIf elemento.Key = "filtro_tipos_equipos" Then
                filtro_tipos_equipos = elemento.Value
            ElseIf elemento.Key = "filtro_unidades_contrato" Then
                filtro_unidades_contrato = elemento.Value
            ElseIf elemento.Key = "filtro_clasificacion" Then
                filtro_clasificacion = elemento.Value
            End If
        Next
        ' The query text begins with a SET statement, so Consulta_datatable must run several
        ' statements in one command.
        partida = Consulta_Certificacion(avance_propuesto, filtro_avance, avance_a_certificar, filtro_partida, filtro_tipos_equipos, filtro_unidades_contrato, filtro_clasificacion)

        Dim tabla_lineas_preciario As DataTable
        tabla_lineas_preciario = mis_funciones.Consulta_datatable(partida)
        Dim dtg_lineas_desglose As New DataGridView
        ' The grid is named dtg_lineas_desglose, which is the name certificar searches for.
        dtg_lineas_desglose = mis_funciones.crear_datagridview(tabla_lineas_preciario, "dtg_lineas_desglose", 10, 1)
        gb_desglose.Controls.Add(dtg_lineas_desglose)

        'Definimos variables para recoger los datos que xontrolaran los labels del panel de acciones
        contadores(tabla_lineas_preciario)

    End Sub

    ''' <summary>
    ''' Over the rows of the lines table, counts the distinct work orders marked "Ot", the distinct
    ''' ones marked "Tnp", the rows whose real progress is 0, and the rows without a price-list
    ''' line. It writes the four numbers into the labels of tlp_clasificar_unidades and always
    ''' returns True. For example, rows (ot 5 Ot), (ot 5 Ot) and (ot 9 Tnp, progress 0) give OTS 1,
    ''' TNPS 1 and AV. 0% 1.
    ''' </summary>
    Public Function contadores(ByVal dt As DataTable) As Boolean
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        'Pintamos las unidades, el tlp que quitamos antes es el mismo que el que ahora consultamos, como ya no existe ese tlp, lo conultamos
        'y pintamos los labels
        Dim lista_ot As New List(Of String)
        Dim lista_tnp As New List(Of String)
        Dim num_avance_cero, num_sin_preciario As Integer
        num_avance_cero = 0
        num_sin_preciario = 0
        For Each dr In dt.Rows
            'Ot/Tnp
            If Not IsDBNull(dr("id_ot")) Then
                ' Rows without an id_ot count as neither Ot nor Tnp, and any other ot_tnp value is
                ' ignored. The lists make each work order count once, however many lines it has.
                If dr("ot_tnp") = "Ot" Then
                    If Not lista_ot.Contains(dr("id_ot")) Then
                        lista_ot.Add(dr("id_ot"))
                    End If
                ElseIf dr("ot_tnp") = "Tnp" Then
                    If Not lista_tnp.Contains(dr("id_ot")) Then
                        lista_tnp.Add(dr("id_ot"))
                    End If
                End If
            End If
            'avance_cero
            If dr("avance real (%)") = 0 Then
                ' The column names are the aliases from Consulta_Certificacion, including spaces
                ' and the "(%)" suffix.
                num_avance_cero += 1
            End If
            'Sin jornadas
            If IsDBNull(dr("linea")) Then
                ' A null linea comes from the LEFT JOIN chain to the price list finding no line
                ' for that work order.
                num_sin_preciario += 1
            End If
        Next
        'Labels
        Dim tlp_clasificar_unidades As New TableLayoutPanel
        ' The labels are reached through the panel named tlp_clasificar_unidades inside
        ' gb_clasificar_unidades. If that panel were renamed, the search below would run over the
        ' empty New panel and no label would change.
        For Each objeto As TableLayoutPanel In mis_funciones.ObtenerControles(Of TableLayoutPanel)(gb_clasificar_unidades)
            If objeto.Name = "tlp_clasificar_unidades" Then
                tlp_clasificar_unidades = objeto
                Exit For
            End If
        Next
        Dim lb_sin_lineas_preciario, lb_avance_cero, lb_tnp, lb_ot As New Label
        For Each objeto As Label In mis_funciones.ObtenerControles(Of Label)(tlp_clasificar_unidades)
            Select Case objeto.Name
                Case "lb_sin_lineas_preciario"
                    Dim etiqueta As Label = objeto
                    etiqueta.ResetText()
                    ' The counts are converted to text implicitly when assigned to Text.
                    etiqueta.Text = num_sin_preciario
                Case "lb_avance_cero"
                    Dim etiqueta As Label = objeto
                    etiqueta.ResetText()
                    etiqueta.Text = num_avance_cero
                Case "lb_tnp"
                    Dim etiqueta As Label = objeto
                    etiqueta.ResetText()
                    etiqueta.Text = lista_tnp.Count
                Case "lb_ot"
                    Dim etiqueta As Label = objeto
                    etiqueta.ResetText()
                    etiqueta.Text = lista_ot.Count
            End Select
        Next
        Return True
    End Function

    ''' <summary>
    ''' Reads the on-screen selections and returns seven SQL fragments keyed by name. filtro_avance
    ''' is always "0", the minimum real progress. avance_propuesto and avance_a_certificar are the
    ''' expressions for proposed progress and for the units still to certify. The rest are
    ''' filtro_partida, filtro_clasificacion, filtro_unidades_contrato and filtro_tipos_equipos.
    ''' Each filter fragment is either empty or starts with AND, so callers can append it to an
    ''' existing WHERE or HAVING clause.
    ''' </summary>
    Public Function filtros_para_certificaciones() As Hashtable
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        'Montamos los filtros que se van a poner en la consulta dando valor a las strings. Si es pa, el filtro por línea...
        'Declarar...
        Dim partida As String
        Dim avance_propuesto, avance_a_certificar As String
        Dim filtros As New Hashtable
        'Recogemos el avance mínimo. Este puede ser un 0 por defecto o el marcado por el usuario en caso de que se marque alguno de los botones
        Dim filtro_avance_real As String = "0"
        'Consulta para comprobar si hemos marcado el filtro de pa o pu
        partida = ""
        Dim bt_partida As New Button
        ' PA and PU are selected through seleccionar_boton_unico, so at most one of them has Tag
        ' 1. Both texts contain "P", giving for example " AND p.partida = 'PA'". With Todas
        ' selected, or neither, no partida filter is added.
        For Each ctrl In mis_funciones.ObtenerControles(Of Button)(gb_clasificar_unidades)
            If (ctrl.Tag = 1) And (ctrl.Name = "bt_partida_alzada" Or ctrl.Name = "bt_precio_unitario") Then
                bt_partida = ctrl
                If bt_partida.Text.Contains("P") Then
                    partida = " AND p.partida = '" & bt_partida.Text & "'"
                End If
            End If
        Next
        'Consultas para comprobar si ha marcado la opción de ot o pretested
        'Declararbotones

        Dim filtro_clasificacion As String = ""
        Dim bt_ot, bt_tnp, bt_avance_cero, bt_sin_lineas As New Button
        ' These four toggles can be combined, and each adds its own AND condition. Selecting OTS
        ' and AV. 0% gives " AND o.ot_tnp = 'Ot'  AND av.avance_real = 0 ".
        For Each ctrl In mis_funciones.ObtenerControles(Of Button)(gb_clasificar_unidades)
            If ctrl.Tag = 1 Then
                If ctrl.Name = "bt_ot" Then
                    filtro_clasificacion &= " AND o.ot_tnp = 'Ot' "
                End If
                If ctrl.Name = "bt_tnp" Then
                    filtro_clasificacion &= " AND o.ot_tnp = 'Tnp' "
                End If
                If ctrl.Name = "bt_avance_cero" Then
                    filtro_clasificacion &= " AND av.avance_real = 0 "
                End If
                If ctrl.Name = "bt_sin_lineas_preciario" Then
                    filtro_clasificacion &= " AND p.linea IS NULL "
                End If
            End If
        Next
        '------------------selector de avance---
        Dim nud_porcentaje As New NumericUpDown
        ' If gb_selector held several NumericUpDown controls, the last one found would be used.
        ' crear_tlp_selector creates exactly one.
        For Each objeto As NumericUpDown In mis_funciones.ObtenerControles(Of NumericUpDown)(gb_selector)
            nud_porcentaje = CType(objeto, NumericUpDown)
        Next
        Dim tlp_selector As New TableLayoutPanel
        For Each objeto As TableLayoutPanel In mis_funciones.ObtenerControles(Of TableLayoutPanel)(gb_selector)
            tlp_selector = CType(objeto, TableLayoutPanel)
        Next
        '-----Seleccionamos avance real desde porcentaje fijo a certificar la parte
        Dim filtro_avance As String = ""
        Dim bt_avance_real As New Button
        ' The mode button with Tag 1 gives the mode. With none selected, filtro_avance stays empty
        ' and the real-progress expressions below are used.
        For Each objeto As Button In mis_funciones.ObtenerControles(Of Button)(tlp_selector)
            If objeto.Tag = 1 Then
                filtro_avance = CType(objeto, Button).Name
            End If
        Next
        'Pasamos el valor de avance que habría que incluir en la certificacion y el valor de avance que se certificaría
        avance_propuesto = ""
        avance_a_certificar = ""
        ' Avance Real and "nothing selected" both take the Else branch. The two other modes build
        ' their own expressions.
        If filtro_avance <> "bt_avance_real" And filtro_avance <> "" Then

            If filtro_avance = "bt_redondear_a_la_baja" Then
                ' Rounds real progress down to a multiple of 5 and then subtracts 5; anything
                ' under 10 gives 0. For example, 37 gives floor(0.37 × 20) = 7, then 7/20 × 100 =
                ' 35, then 35 − 5 = 30. 100 gives 95, and 9 gives 0. The units to certify subtract
                ' what is already certified and divide by 100, so 30 − 20 gives 0.10 units.
                avance_propuesto = " IF(av.avance_real < 10, 0, (floor((av.avance_real / 100) * 20) / 20 * 100) - 5) "
                avance_a_certificar = " IF(av.avance_real < 10, 0, (floor((av.avance_real / 100) * 20) / 20 * 100) - 5  - IFNULL(c.avance, 0)) / 100 "
            ElseIf filtro_avance = "bt_porcentaje_fijo" Then
                'Miramos si está marcado el checkbox de todos los avances PA o algún avance, si no hay PU da error
                Dim ck_todas_lineas_pa As New CheckBox
                For Each objeto As CheckBox In mis_funciones.ObtenerControles(Of CheckBox)(tlp_selector)
                    If objeto.Checked = True Then
                        ' With "Todas Líneas PA" checked, only PA lines get the fixed percentage,
                        ' whatever their real progress. Otherwise every line with some real
                        ' progress gets it. The decimal comma is replaced, so 12,50 becomes 12.50
                        ' in SQL. For example, 40 with 25 already certified gives (40 − 25)/100 =
                        ' 0.15 units.
                        avance_propuesto = " IF (p.partida = 'PA', " & nud_porcentaje.Value.ToString().Replace(",", ".") & ", 0) "
                        avance_a_certificar = " IF (p.partida = 'PA', " & nud_porcentaje.Value.ToString().Replace(",", ".") & " - IFNULL(c.avance, 0), 0) / 100 "
                    Else
                        avance_propuesto = " IF (av.avance_real > 0, " & nud_porcentaje.Value.ToString().Replace(",", ".") & ", 0) "
                        avance_a_certificar = " IF (av.avance_real > 0, " & nud_porcentaje.Value.ToString().Replace(",", ".") & " - IFNULL(c.avance, 0), 0) / 100 "
                    End If

                Next

            End If
        Else
            ' Default mode: propose the real progress and certify the part not yet certified. For
            ' example, real 60 and certified 45 give (60 − 45)/100 = 0.15 units.
            avance_propuesto = " av.avance_real "
            avance_a_certificar = " (av.avance_real - IFNULL(c.avance, 0)) / 100 "
        End If
        '-----Añadimos dos filtros más estos sobre las tablas dónde se encuentren, estos son el id_contrato_unidad y id_tipo_equipo, esto e apoya en la montaña de checkbox 
        '-----que estaba diseñada anteriomente, es probable que esto se cambiara en un futuro y se modificiarían en la consulta
        'Consultamos la posición del groupbox
        Dim gb_unidad_contrato, gb_zonas, gb_tipos_equipos As New GroupBox
        ' The unit and type boxes are found by name inside gb_desglose_contrato, using the names
        ' given in crear_tlp_desglose_equipos.
        For Each objeto As GroupBox In mis_funciones.ObtenerControles(Of GroupBox)(gb_desglose_contrato)
            If objeto.Name = "gb_unidad_contrato" Then
                gb_unidad_contrato = CType(objeto, GroupBox)
            ElseIf objeto.Name = "gb_zonas" Then
                gb_zonas = CType(objeto, GroupBox)
            ElseIf objeto.Name = "gb_tipos_equipos" Then
                gb_tipos_equipos = CType(objeto, GroupBox)
            End If
        Next
        Dim filtro_unidades_contrato As String
        Dim lista_unidades_contrato As New List(Of String)
        For Each objeto As Button In mis_funciones.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim bt As New Button
            bt = objeto
            If bt.Tag = 1 Then
                ' id_dato is given the selected button's "(id) code" text, for example "(12) U01",
                ' and its result goes into the IN list.
                lista_unidades_contrato.Add(mis_funciones.id_dato(bt.Text))
            End If
        Next
        Dim filtro_tipos_equipos As String
        Dim lista_tipos_equipos As New List(Of String)
        For Each objeto As Button In mis_funciones.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim bt As New Button
            bt = objeto
            If bt.Tag = 1 Then
                lista_tipos_equipos.Add(mis_funciones.id_dato(bt.Text))
            End If
        Next

        'Unificamos la lista para poder meterla en el filtro
        filtro_unidades_contrato = ""
        Dim text_id_unidades_contrato = ""
        If lista_unidades_contrato.Count > 0 Then
            ' Ids are joined with commas into the IN list: ids 3 and 7 give " AND
            ' av.id_contrato_unidad IN (3,7) ". With no unit selected the filter stays empty, so
            ' every unit is included.
            text_id_unidades_contrato = String.Join(",", lista_unidades_contrato)
            filtro_unidades_contrato = " AND av.id_contrato_unidad IN (" & text_id_unidades_contrato & ") "
        End If
        filtro_tipos_equipos = ""
        Dim text_id_tipos_equipos = ""
        If lista_tipos_equipos.Count > 0 Then
            text_id_tipos_equipos = String.Join(",", lista_tipos_equipos)
            ' Types follow the same rule: ids 2 and 5 give " AND av.id_tipo_equipo IN (2,5) ".
            ' With none selected there is no type filter.
            filtro_tipos_equipos = " AND av.id_tipo_equipo IN (" & text_id_tipos_equipos & ") "
        End If
        '
        filtros.Add("filtro_avance", filtro_avance_real)
        filtros.Add("avance_propuesto", avance_propuesto)
        filtros.Add("avance_a_certificar", avance_a_certificar)
        filtros.Add("filtro_partida", partida)
        filtros.Add("filtro_tipos_equipos", filtro_tipos_equipos)
        filtros.Add("filtro_unidades_contrato", filtro_unidades_contrato)
        filtros.Add("filtro_clasificacion", filtro_clasificacion)
        ' The key filtro_avance carries the numeric minimum for @min_avance, not the mode name
        ' held in the local variable filtro_avance.
        Return filtros
    End Function

    Public Function Consulta_Certificacion(ByVal filtro_avance As String, ByVal avance_propuesto As String, ByVal avance_a_certificar As String, ByVal filtro_partida As String, ByVal filtro_tipos_equipos As String, ByVal filtro_unidades_contrato As String, ByVal filtro_clasificacion As String) As String
        ' Quantities fall back to 1 for PA lines and 0 for PU lines when the work-order line has
        ' none. A negative amount to certify is shown as 0. The importe column multiplies
        ' quantity, unit price and the units to certify, and FORMAT with 'es_ES' gives text such
        ' as "1.234,56 €".
        Dim consulta As String
        ' The av CTE gives each equipment a weighted progress: each phase's progress times its
        ' weight, divided by the equipment's total weight, then summed. For example, phases
        ' weighted 0.4 and 0.6 at 100% and 50% give 100 × 40/100 + 50 × 60/100 = 40 + 30 = 70. The
        ' c CTE sums certified quantities per work order and price-list line and multiplies by
        ' 100, so 0.3 units becomes 30 and can be compared directly with a percentage. The orden
        ' column pads line numbers, so "12.3" becomes "012003" and "45" becomes "000045".
        consulta = "SET @min_avance = " & filtro_avance & ", @asunto=" & _asunto & ";
				WITH av as (SELECT
				e.id_unidad_equipo
				, e.cod_equipo
				, e.id_tipo_equipo
				, e.id_contrato_unidad
				, IFNULL(SUM(e.avance_equipo), 0) as avance_real
				FROM (
				SELECT 
								e.id_unidad_equipo
								, re.id_tipo_equipo
								, cu.id_contrato_unidad
								, re.cod_equipo
								, u.cod_unidad
								, LPAD(fe.orden, 2, '0') as orden
								, CONCAT('[', LPAD(fe.orden, 2, '0'), ']', char(10), f.cod_fase) as cod_fase
								, a.avance
								, fe.peso * 100 as peso
								, SUM(fe.peso * 100) over w2 as peso_equipo
								, ROUND(a.avance * fe.peso * 100 / SUM(fe.peso * 100) over w2 , 3) as avance_equipo
								
								FROM DodoM_norravex_unidad_equipo as e 
				LEFT JOIN DodoM_norravex_equipos as re on re.id_equipo= e.id_equipo AND re.f_eliminar IS NULL 
				LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_unidad_equipo=e.id_unidad_equipo and fa.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_avances_equipos as a on a.id_fase_aplicada=fa.id_fase_aplicada and a.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo
				LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase
				LEFT JOIN DodoM_norravex_contrato_unidad as cu on cu.id_contrato_unidad=e.id_contrato_unidad and cu.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=cu.id_unidad and u.f_eliminar IS NULL
				WHERE e.f_eliminar IS NULL AND e.f_anular IS NULL AND fe.id_asunto = " & _asunto & "
              AND e.id_contrato_unidad IN (SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad 
              WHERE id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @asunto)) 
				-- AND fa.id_fase_aplicada IN (SELECT id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL)
				GROUP BY e.id_unidad_equipo, f.cod_fase
				window w2 as (PARTITION BY e.id_unidad_equipo)
        ORDER BY e.id_unidad_equipo, orden
				)	as e
				GROUP BY e.id_unidad_equipo), 
				c as (SELECT l.id_ot, l.id_preciario, SUM(l.cantidad*100) as avance, CONCAT('C-', c.numero, ' Rev. ', r.numero) as cert FROM DodoM_certificacion_lineas as l LEFT JOIN DodoM_certificacion_revisiones as r on r.id_cert_revision=l.id_cert_revision LEFT JOIN DodoM_certificacion_a_origen as c on c.id_certificacion=r.id_certificacion WHERE l.id_preciario IN (SELECT id_preciario FROM gstpr_prod_preciario WHERE id_asunto = @asunto) AND l.f_eliminar IS NULL GROUP BY l.id_ot, l.id_preciario)
				SELECT
				av.id_unidad_equipo
                , av.id_contrato_unidad
				, p.partida
				, o.id_ot
				, p.id_preciario 
				, o.cod_ot
				, o.ot_tnp
				, av.cod_equipo
				, lpad(p.linea,4,0) as linea
				, p.descripcion
				, c.cert as `Ultima Certificación`
				, IFNULL(lp.cantidad, IF(p.partida='PA', 1, IF(p.partida='PU', 0, p.cantidad))) as cantidad
				, ROUND(av.avance_real, 2) as `avance real (%)`
				, ROUND(" & avance_propuesto & ", 2) as `avance propuesto (%)` 
				, IFNULL(c.avance, 0) as `certificado anterior (%)`
				, IF(ROUND(" & avance_a_certificar & ", 4) < 0, 0, ROUND(" & avance_a_certificar & ", 4))  as `a certificar (Ud)`
				, CONCAT(FORMAT(ROUND(p.precio_unitario, 2), 2, 'es_ES'), ' €') as `precio unitario`
				, CONCAT(FORMAT(ROUND(IFNULL(lp.cantidad, IF(p.partida='PA', 1, IF(p.partida='PU', 0, p.cantidad))) * p.precio_unitario * ((" & avance_a_certificar & ")), 2), 2, 'es_ES'), ' €') as importe
				-- , p.M_O_D
				-- , p.M_O_I
				, if(p.linea LIKE('%.%'), lpad(REPLACE(p.linea,'.','00'),6,0), lpad(p.linea,6,0)) as orden				
				FROM DodoM_norravex_unidad_equipo as ue
				LEFT JOIN av on av.id_unidad_equipo=ue.id_unidad_equipo AND av.avance_real >= @min_avance
				LEFT JOIN DodoM_norravex_equipos_ots_produccion as eo on eo.id_unidad_equipo=av.id_unidad_equipo and eo.f_eliminar IS NULL
				LEFT JOIN DodoM_ots_lineas_preciario as lp on lp.id_ot=eo.id_ot and lp.f_eliminar IS NULL
				LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=lp.id_preciario
				INNER JOIN DodoM_ots as o on o.id_ot=eo.id_ot AND o.f_eliminar IS NULL
				LEFT JOIN c on c.id_preciario=p.id_preciario AND c.id_ot =lp.id_ot 
				WHERE o.f_anular IS NULL AND ue.f_eliminar IS NULL AND ue.f_anular IS NULL AND ue.id_unidad_equipo IN (SELECT id_unidad_equipo FROM DodoM_norravex_unidad_equipo WHERE id_contrato_unidad 
                IN (SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad WHERE id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE 
                id_asunto = @asunto))) " & filtro_clasificacion & " " & filtro_partida & " " & filtro_tipos_equipos & " " & filtro_unidades_contrato & " ORDER BY ue.id_unidad_equipo, LPAD(p.linea, 4, 0);"
        ' The script has two statements, SET and then the query, so the caller must run multiple
        ' statements in one command.
        Return consulta
    End Function
    ''' <summary>
    ''' Wraps a variant of the lines query in an outer SELECT that adds window totals per unit (w1)
    ''' and per unit and equipment type (w2). The totals cover total value, real progress, pending,
    ''' proposed amount and certified amount, each formatted with es_ES separators and a " €"
    ''' suffix. In this query the partida, type and unit filters go into a HAVING clause of the
    ''' inner query, while filtro_clasificacion goes into its WHERE clause.
    ''' </summary>
    Public Function Consulta_Certificacion_importes_totales(ByVal filtro_avance As String, ByVal avance_propuesto As String, ByVal avance_a_certificar As String, ByVal filtro_partida As String, ByVal filtro_tipos_equipos As String, ByVal filtro_unidades_contrato As String, ByVal filtro_clasificacion As String) As String
        Dim consulta As String
        consulta = "SET @min_avance = " & filtro_avance & ", @asunto=" & _asunto & ";
				SELECT DISTINCT
				a.cod_unidad
                , @asunto as id_asunto
				, a.id_tipo_equipo
                , a.cod_tipo_equipo as tipo_equipo
				, CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario`) over w1, 2), 2, 'es_ES'), ' €') as  total_por_unidad
				, CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario`) over w2, 2), 2, 'es_ES'), ' €') as total_por_tipo_equipo
				, CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario` * a.`avance real (%)` / 100) over w1, 2), 2, 'es_ES'), ' €') as total_avance_unidad
				, CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario` * a.`avance real (%)` / 100) over w2, 2), 2, 'es_ES'), ' €') as total_avance_tipo_equipo
                , CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario` * (a.`avance real (%)` - ifnull(a.`certificado anterior (%)`, 0)) / 100) over w1, 2), 2, 'es_ES'), ' €') as total_pte_certif_unidad
				, CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario` *  (a.`avance real (%)` - ifnull(a.`certificado anterior (%)`, 0)) / 100) over w2, 2), 2, 'es_ES'), ' €') as total_pte_certif_tipo_equipo
                , CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario` * (a.`avance propuesto (%)` - ifnull(a.`certificado anterior (%)`, 0)) / 100) over w1, 2), 2, 'es_ES'), ' €') as importe_unidad
				, CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario` *  (a.`avance propuesto (%)` - ifnull(a.`certificado anterior (%)`, 0)) / 100) over w2, 2), 2, 'es_ES'), ' €') as importe_tipo_equipo
                , CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario` * a.`certificado anterior (%)` / 100) over w1, 2), 2, 'es_ES'), ' €') as total_certificado_unidad
				, CONCAT(FORMAT(ROUND(SUM(a.cantidad * a.`precio unitario` * a.`certificado anterior (%)` / 100) over w2, 2), 2, 'es_ES'), ' €') as total_certificado_tipo_equipo
				FROM
				(WITH av as (SELECT
				e.id_unidad_equipo
				, e.cod_equipo
                , e.cod_tipo_equipo
				, e.cod_unidad
				, e.id_tipo_equipo
				, e.id_contrato_unidad
				, IFNULL(SUM(e.avance_equipo), 0) as avance_real
				FROM (
				SELECT 
								e.id_unidad_equipo
								, cu.id_contrato_unidad
								, re.cod_equipo
								, re.id_tipo_equipo
                                , te.cod_tipo_equipo
								, u.cod_unidad
								, LPAD(fe.orden, 2, '0') as orden
								, CONCAT('[', LPAD(fe.orden, 2, '0'), ']', char(10), f.cod_fase) as cod_fase
								, a.avance
								, fe.peso * 100 as peso
								, SUM(fe.peso * 100) over w2 as peso_equipo
								, ROUND(a.avance * fe.peso * 100 / SUM(fe.peso * 100) over w2 , 3) as avance_equipo
								
								FROM DodoM_norravex_unidad_equipo as e 
				LEFT JOIN DodoM_norravex_equipos as re on re.id_equipo= e.id_equipo AND re.f_eliminar IS NULL 
				LEFT JOIN DodoM_norravex_fases_aplicadas as fa on fa.id_unidad_equipo=e.id_unidad_equipo and fa.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_avances_equipos as a on a.id_fase_aplicada=fa.id_fase_aplicada and a.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=fa.id_fase_tipo_equipo
				LEFT JOIN DodoM_norravex_fases as f on f.id_fase=fe.id_fase
				LEFT JOIN DodoM_norravex_contrato_unidad as cu on cu.id_contrato_unidad=e.id_contrato_unidad and cu.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=cu.id_unidad and u.f_eliminar IS NULL
				LEFT JOIN DodoM_norravex_tipo_equipo as te on te.id_tipo_equipo=re.id_tipo_equipo and te.f_eliminar IS NULL
                WHERE e.f_eliminar IS NULL AND e.f_anular IS NULL AND fe.id_asunto = " & _asunto & "
				AND e.id_contrato_unidad IN (SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad 
                    WHERE id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = @asunto)) 
				AND fa.id_fase_aplicada IN (SELECT id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL)
				GROUP BY e.id_unidad_equipo, f.cod_fase
				window w2 as (PARTITION BY e.id_unidad_equipo)
				ORDER BY e.id_equipo, orden
				)	as e
				GROUP BY e.id_unidad_equipo), 
				c as (SELECT l.id_ot, l.id_preciario, SUM(l.cantidad*100) as avance, CONCAT('C-', c.numero, ' Rev. ', r.numero) as cert FROM DodoM_certificacion_lineas as l LEFT JOIN DodoM_certificacion_revisiones as r on r.id_cert_revision=l.id_cert_revision LEFT JOIN DodoM_certificacion_a_origen as c on c.id_certificacion=r.id_certificacion WHERE l.id_preciario IN (SELECT id_preciario FROM gstpr_prod_preciario WHERE id_asunto = @asunto) AND l.f_eliminar IS NULL  GROUP BY l.id_ot, l.id_preciario)
				SELECT
				p.id_asunto
                , p.partida
				, av.cod_unidad
				, av.id_tipo_equipo
				, av.id_unidad_equipo
                , av.id_contrato_unidad
                , av.cod_tipo_equipo
				, o.id_ot
				, p.id_preciario 
				, o.cod_ot
				, av.cod_equipo
				, p.linea
				, p.descripcion
				, c.cert as `Ultima Certificación`
				, IFNULL(lp.cantidad, IF(p.partida='PA', 1, IF(p.partida='PU', 0, p.cantidad))) as cantidad
				, ROUND(av.avance_real, 2) as `avance real (%)`
				, ROUND(" & avance_propuesto & ", 2) as `avance propuesto (%)` 
				, c.avance as `certificado anterior (%)`
				, IF(ROUND(" & avance_a_certificar & ", 4) < 0, 0, ROUND(" & avance_a_certificar & ", 4))  as `a certificar (Ud)`
				, ROUND(p.precio_unitario, 2) as `precio unitario`
				, CONCAT(FORMAT(ROUND(IFNULL(lp.cantidad, IF(p.partida='PA', 1, IF(p.partida='PU', 0, p.cantidad))) * p.precio_unitario * ((" & avance_a_certificar & ")), 2), 2, 'es_ES'), ' €') as importe
				-- , p.M_O_D
				-- , p.M_O_I
				, if(p.linea LIKE('%.%'), lpad(REPLACE(p.linea,'.','00'),6,0), lpad(p.linea,6,0)) as orden				
				FROM DodoM_norravex_unidad_equipo as ue
                LEFT JOIN av on av.id_unidad_equipo=ue.id_unidad_equipo AND av.avance_real >= @min_avance
                LEFT JOIN DodoM_norravex_equipos_ots_produccion as eo on eo.id_unidad_equipo=av.id_unidad_equipo and eo.f_eliminar IS NULL
                LEFT JOIN DodoM_ots_lineas_preciario as lp on lp.id_ot=eo.id_ot and lp.f_eliminar IS NULL
                LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=lp.id_preciario
                INNER JOIN DodoM_ots as o on o.id_ot=eo.id_ot AND o.f_eliminar IS NULL
                LEFT JOIN c on c.id_preciario=p.id_preciario AND c.id_ot =lp.id_ot 
                WHERE o.f_anular IS NULL AND ue.f_eliminar IS NULL AND ue.f_anular IS NULL AND ue.id_unidad_equipo IN (SELECT id_unidad_equipo FROM DodoM_norravex_unidad_equipo WHERE id_contrato_unidad 
                IN (SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad WHERE id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE 
                id_asunto = @asunto))) " & filtro_clasificacion & "
				HAVING NOT ISNULL(cod_unidad) " & filtro_partida & " " & filtro_tipos_equipos & " " & filtro_unidades_contrato & " ORDER BY ue.id_unidad_equipo) as a
                GROUP BY a.id_unidad_equipo, a.id_preciario
                window w1 as (PARTITION BY a.cod_unidad) 
                , w2 as (PARTITION BY a.cod_unidad, a.id_tipo_equipo)
                ORDER BY a.cod_unidad, a.id_unidad_equipo;"
        Return consulta
    End Function

    ''' <summary>
    ''' Builds the asunto-wide totals strip: a header row and one row holding the sum of every
    ''' unit's totals. It runs the totals query with no filters and with real progress, so it does
    ''' not follow the on-screen selections. Only the form's Load handler builds it.
    ''' </summary>
    Public Function crear_tlp_totales_asunto() As TableLayoutPanel
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tlp_totales_avances_produccion As New TableLayoutPanel
        tlp_totales_avances_produccion = mis_funciones.crear_tlp(30, 2, "tlp_totales_avances_produccion", 1)
        tlp_totales_avances_produccion.VerticalScroll.Visible = True
        ' These arguments reproduce the default mode of filtros_para_certificaciones: minimum 0,
        ' proposed progress equal to real progress, units to certify equal to real minus certified
        ' over 100, and no filters.
        Dim consulta As String = Consulta_Certificacion_importes_totales("0", " av.avance_real ", " (av.avance_real - IFNULL(c.avance, 0)) / 100 ", "", "", "", "")
        Dim total, avance, pendiente, importe, certificado As Decimal
        total = 0
        avance = 0
        pendiente = 0
        importe = 0
        certificado = 0
        Dim tabla As New DataTable
        tabla = mis_funciones.Consulta_datatable(consulta)
        Dim cod_unidad As String
        cod_unidad = ""
        Dim datos_unidades As New Hashtable
        Dim lista_datos_unidades As New List(Of Hashtable)
        '--pintando
        For Each fila In tabla.Rows
            'Si cambia de la unidad creamos la fila del total del apoyo
            '--unidad
            If Not fila("cod_unidad") = cod_unidad Then 'cuando cambia el código del apoyo o la OT/Pretested, inluimos la linea de datos
                ' Keeps one entry per unit, as in crear_tlp_avances_produccion. The unit totals
                ' repeat on every row of a unit, so comparing with the previous entry drops the
                ' repeats.
                Dim nuevos_datos_unidades As New Hashtable From {
                  {"unidad", fila("cod_unidad")},
                  {"total", fila("total_por_unidad")},
                  {"avance", fila("total_avance_unidad")},
                  {"pendiente", fila("total_pte_certif_unidad")},
                  {"importe", fila("importe_unidad")},
                  {"certificado", fila("total_certificado_unidad")}
               }
                If Not mis_funciones.CompareHashtables(datos_unidades, nuevos_datos_unidades) Then
                    lista_datos_unidades.Add(nuevos_datos_unidades)
                End If
                datos_unidades = nuevos_datos_unidades
            End If
        Next
        '------------------creamos la primera cabecera
        Dim bt_total As New Button
        ' The header labels sit in the same columns (6, 10, 14, 18, 22, 26), with the same
        ' 4-column spans, as the value cells of the summary table.
        bt_total = mis_funciones.crear_cuadro_herramienta(5, "bt_total", "TOTAL", 0, 0)
        Dim bt_avance As New Button
        bt_avance = mis_funciones.crear_cuadro_herramienta(5, "bt_avance", "AVANCE", 0, 0)
        Dim bt_pte_certificar As New Button
        bt_pte_certificar = mis_funciones.crear_cuadro_herramienta(5, "bt_pte_certificar", "PTE. CERTIF.", 0, 0)
        Dim bt_importe_propuesto As New Button
        bt_importe_propuesto = mis_funciones.crear_cuadro_herramienta(5, "bt_importe_propuesto", "IMP. PROPUESTO", 0, 0)
        Dim bt_certificado As New Button
        bt_certificado = mis_funciones.crear_cuadro_herramienta(5, "bt_certificado", "CERTIFICADO", 0, 0)
        Dim bt_en_acta As New Button
        bt_en_acta = mis_funciones.crear_cuadro_herramienta(5, "bt_en_acta", "EN ACTA", 0, 0)
        tlp_totales_avances_produccion.Controls.Add(bt_total, 6, 0)
        tlp_totales_avances_produccion.SetColumnSpan(bt_total, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_avance, 10, 0)
        tlp_totales_avances_produccion.SetColumnSpan(bt_avance, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_pte_certificar, 14, 0)
        tlp_totales_avances_produccion.SetColumnSpan(bt_pte_certificar, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_importe_propuesto, 18, 0)
        tlp_totales_avances_produccion.SetColumnSpan(bt_importe_propuesto, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_certificado, 22, 0)
        tlp_totales_avances_produccion.SetColumnSpan(bt_certificado, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_en_acta, 26, 0)
        tlp_totales_avances_produccion.SetColumnSpan(bt_en_acta, 4)
        '--sumamos los totales de las unidades
        Dim fila_totales As Integer = 1
        ' Adds the five amounts of each unit entry into the asunto totals.
        For Each datos As Hashtable In lista_datos_unidades
            For Each campo_fila As DictionaryEntry In datos
                If campo_fila.Key = "total" Then
                    ' Each value is formatted text such as "1.234,56 €". The part before the space
                    ' is parsed with Decimal.Parse under the current culture, so the sum is
                    ' 1234.56 only when that culture reads "." as the group separator and "," as
                    ' the decimal separator. A DBNull adds 0.
                    total += Decimal.Parse(IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value.ToString().Split(" "c)(0), 0))
                ElseIf campo_fila.Key = "avance" Then
                    avance += Decimal.Parse(IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value.ToString().Split(" "c)(0), 0))
                ElseIf campo_fila.Key = "pendiente" Then
                    pendiente += Decimal.Parse(IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value.ToString().Split(" "c)(0), 0))
                ElseIf campo_fila.Key = "importe" Then
                    importe += Decimal.Parse(IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value.ToString().Split(" "c)(0), 0))
                ElseIf campo_fila.Key = "certificado" Then
                    certificado += Decimal.Parse(IIf(Not IsDBNull(campo_fila.Value), campo_fila.Value.ToString().Split(" "c)(0), 0))
                End If
            Next
        Next

        Dim bt_total_asunto As New Button
        ' Format "N2" also uses the current culture; 1234.5 becomes "1.234,50" under es-ES. The "
        ' €" suffix matches the unit cells.
        bt_total_asunto = mis_funciones.crear_cuadro_herramienta(5, "total_" & _asunto, Format(total, "N2") & " €", 0, 0)
        Dim bt_avance_asunto As New Button
        bt_avance_asunto = mis_funciones.crear_cuadro_herramienta(5, "avance_" & _asunto, Format(avance, "N2") & " €", 0, 0)
        Dim bt_pte_certif_asunto As New Button
        bt_pte_certif_asunto = mis_funciones.crear_cuadro_herramienta(5, "ptecertificar_" & _asunto, Format(pendiente, "N2") & " €", 0, 0)
        Dim importepropuesto As New Button
        importepropuesto = mis_funciones.crear_cuadro_herramienta(5, "importepropuesto_" & _asunto, Format(importe, "N2") & " €", 0, 0)
        Dim bt_certif_asunto As New Button
        bt_certif_asunto = mis_funciones.crear_cuadro_herramienta(5, "certificado_" & _asunto, Format(certificado, "N2") & " €", 0, 0)
        Dim bt_enacta_asunto As New Button
        ' The "en acta" total shows only the currency sign.
        bt_enacta_asunto = mis_funciones.crear_cuadro_herramienta(5, "enacta_" & _asunto, " €", 0, 0)
        ' The totals sit in row 1, directly under the header row 0.
        tlp_totales_avances_produccion.Controls.Add(bt_total_asunto, 6, fila_totales)
        tlp_totales_avances_produccion.SetColumnSpan(bt_total_asunto, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_avance_asunto, 10, fila_totales)
        tlp_totales_avances_produccion.SetColumnSpan(bt_avance_asunto, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_pte_certif_asunto, 14, fila_totales)
        tlp_totales_avances_produccion.SetColumnSpan(bt_pte_certif_asunto, 4)
        tlp_totales_avances_produccion.Controls.Add(importepropuesto, 18, fila_totales)
        tlp_totales_avances_produccion.SetColumnSpan(importepropuesto, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_certif_asunto, 22, fila_totales)
        tlp_totales_avances_produccion.SetColumnSpan(bt_certif_asunto, 4)
        tlp_totales_avances_produccion.Controls.Add(bt_enacta_asunto, 26, fila_totales)
        tlp_totales_avances_produccion.SetColumnSpan(bt_enacta_asunto, 4)
        Return tlp_totales_avances_produccion
    End Function

    'Pintamos y ordenamos los botones del selector. bt_tabla_ot_tnps los ordenamos cuando seleccionamos una ot 
    Private Sub crear_certifcacion(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_certificacion As New Button
        bt_certificacion = sender
        'Creamos una certificacion. Cada vez que se cree se hará una comparación con la anterior.Con las lineas seleccionadas. Las que no tengan valores no se guardan. 
        'En la comparación se intenta buscar la linea en la certificacion anterior en caso de existir se compara con la nueva. Si el valor es menor o igual que el de la anterior el 
        'se deja el valor de la linea en la certificacion anterior y será la que ante lance a incluir en la nueva y sólo se incluirán aquellas lineas cuya avance sea mayor, en caso contrario solo se 
        'tulizará la linea de la certificacion original, quedando esta sin opción de progresar. 

        'Al crearla se ordenan los botones y se definen las rev primero y en caso de haber se borrará la anterior
        '---Creación de una nueva certificación
        '1º Antes de crear la certificación se comprueba que no hay ninguna CERTIFICACION vacia. 
        '2º Si no hay se procede a crearla. 
        '3º Se podría certificar directamente desde el primer momento. No se comprueban las rev para crear la certificación podría haber revisiones sin certificación.
        'Damos un aviso
        Dim respuesta As MsgBoxResult = MsgBox("Ha seleccionado crear una nueva certificación, si es correcto pulse continuar, si lo que desea es crear una revisión de la certificacion actual pulse cancelar", MsgBoxStyle.OkCancel)
        ' Cancel on the OkCancel box returns the value vbCancel stands for, so Cancel stops here
        ' and OK carries on.
        If respuesta = vbCancel Then
            Exit Sub
        End If
        'Si ha pulsado que si, procedemos a la creación
        'datos y ver_datos.id_contrato_cliente 
        Dim id_contrato_cliente As String = mis_funciones.Consulta_string("SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & " AND id_cliente = " & _id_cliente, "id_contrato_cliente")
        ' Gets the id of the live certification with the highest number for this contract. The
        ' comparison with "" below skips the emptiness check when no certification is found.
        Dim id_certificacion_hueco = mis_funciones.Consulta_string("SELECT id_certificacion FROM DodoM_certificacion_a_origen WHERE f_eliminar IS NULL AND numero = (SELECT max(numero) FROM DodoM_certificacion_a_origen WHERE f_eliminar IS NULL AND id_contrato_cliente = " & id_contrato_cliente & ") AND id_contrato_cliente = " & id_contrato_cliente, "id_certificacion")
        If id_certificacion_hueco <> "" Then
            ' A result of 0 from the comparison of the latest certification ends the process with
            ' a message, before anything is inserted.
            If mis_funciones.tabla_comparar_dos_certificaciones(id_certificacion_hueco) = 0 Then
                MsgBox("Ya tiene una certificacion sin rellenar.Proceso cancelado")
                Exit Sub
            End If
        End If

        ' IFNULL makes the first certification number 1; otherwise it is max + 1, so 3 existing
        ' certifications give 4. Deleted certifications (f_eliminar set) are not counted.
        Dim num_certificacion As String = mis_funciones.Consulta_string("SELECT IFNULL(max(numero) + 1, 1) as numero FROM DodoM_certificacion_a_origen WHERE f_eliminar IS NULL AND id_contrato_cliente = " & id_contrato_cliente, "numero")
        Dim tabla_certificacion As New DataTable()
        tabla_certificacion.Columns.Add("id_contrato_cliente")
        tabla_certificacion.Columns.Add("numero")
        tabla_certificacion.Columns.Add("e_crear")
        tabla_certificacion.Columns.Add("f_crear")
        tabla_certificacion.Rows.Add(id_contrato_cliente, num_certificacion, _auth_id, Now)
        ' The value insert_tabla returns is used as id_certificacion in the revision row below.
        Dim id_certificacion As String = mis_funciones.insert_tabla(tabla_certificacion, "DodoM_certificacion_a_origen")
        'Insertamos el primer número de revision
        Dim tabla_rev As New DataTable
        tabla_rev.Columns.Add("numero")
        tabla_rev.Columns.Add("id_certificacion")
        tabla_rev.Columns.Add("id_cert_tipo_estado")
        tabla_rev.Columns.Add("f_rev")
        tabla_rev.Columns.Add("e_crear")
        tabla_rev.Columns.Add("f_crear")
        ' Every certification starts with revision number 0 in state 1. bt_orden_revision relies
        ' on this, because it reads the highest revision and needs at least one to exist.
        tabla_rev.Rows.Add(0, id_certificacion, 1, Now, _auth_id, Now)
        Dim id_certificacion_rev As String = mis_funciones.insert_tabla(tabla_rev, "DodoM_certificacion_revisiones")
        Dim tabla_estado_rev As New DataTable
        tabla_estado_rev.Columns.Add("id_cert_revision")
        tabla_estado_rev.Columns.Add("id_cert_tipo_estado")
        tabla_estado_rev.Columns.Add("e_crear")
        tabla_estado_rev.Columns.Add("f_crear")
        tabla_estado_rev.Rows.Add(id_certificacion_rev, 1, _auth_id, Now)
        ' The state row ties state 1 to the new revision through its returned id.
        Dim id_cert_estado As String = mis_funciones.insert_tabla(tabla_estado_rev, "DodoM_certificacion_estados")
        Dim bt_numero_certificacion As New Button
        ' Writes the new number into bt_numero_certificacion and then calls
        ' bt_orden_certificacion. That call replaces the text with the latest certification's
        ' entry and loads its revision.
        For Each objeto_form As Control In mis_funciones.ObtenerControles(Of Button)(bt_certificacion.Parent)
            If objeto_form.Name = "bt_numero_certificacion" Then
                Dim orden As Button = objeto_form
                orden.Text = num_certificacion 'iniciamso el orden en el último,es decir, la última revision y desendemos hacía la primera, es decir al cliclar una vez sube 1 la revisión hasta alcanzar a la anterior
                bt_orden_certificacion()
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds a revision to the certification shown on bt_numero_certificacion after the user
    ''' confirms. The two latest revisions are compared, and the process stops when
    ''' comparar_dos_revision_certificacion returns True. Otherwise revision number max + 1 is
    ''' inserted, together with a state row of type 1.
    ''' </summary>
    Private Sub crear_revision()
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        'Creamos una revisión de una certificacion reforzando los comentarios. Esta implica crear su preservacion en datos. La lógica es que cada vez que se ejecute 
        'se cree una revisión vacía que se progresará con las lineas seleccionadas. Las que no tengan valores no se guardan. En la comparación se intenta buscar la linea en 
        'la revisión anterior en caso de existir se compara con la nueva. Si el valor es menor o igual que el de la anterior la rev. anterior será la que ante lance a incluir 
        'en la nueva y sólo se incluirán aquellas lineas cuya avance sea mayor. Se creará una rev cada día o siempre que se le ordene, es decir, se podrán crear varias revisiones
        'iguales pero insertadas en el mismo día.
        '---Creación de una nueva rev. de una certificación
        '1º Antes de crear la rev se comprueba que no existe ya una última rev sin nada rellenar. Esta se rellena con datos para una certificación total.
        '2º Si no hay se procede a crearla. 
        Dim respuesta As MsgBoxResult = MsgBox("Ha seleccionado crear una nueva revision de la certificación, si es correcto pulse continuar, en caso contrario pulse cancelar", MsgBoxStyle.OkCancel)
        If respuesta = vbCancel Then
            Exit Sub
        End If
        'tabla_ultima_rev_certificacion
        Dim tabla_todas_rev As New DataTable
        ' The last two revisions of the certification shown in bt_numero_certificacion.
        tabla_todas_rev = mis_funciones.Consulta_datatable_p("SELECT id_cert_revision FROM DodoM_certificacion_revisiones WHERE f_eliminar IS NULL AND id_certificacion = @id ORDER BY numero DESC LIMIT 2", New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id", mis_funciones.id_dato(gb_datos_certificacion.Controls.Find("bt_numero_certificacion", True)(0).Text))})
        ' Ids of the newest and second-newest revisions, newest first. The list holds two ids at
        ' most.
        Dim lista_id_certificacion_rev As New List(Of String)
        For Each fila As DataRow In tabla_todas_rev.Rows
            lista_id_certificacion_rev.Add(fila("id_cert_revision").ToString)
        Next
        ' No revision at all means there is nothing to revise. With exactly one revision, a
        ' one-item list is passed to the comparison.
        If lista_id_certificacion_rev.Count = 0 Then
            MsgBox("No hay Certificación para revisar.Proceso cancelado")
            Exit Sub
        End If
        Dim tabla_ordenada As New DataTable
        ' The ordered table built from those ids is what comparar_dos_revision_certificacion
        ' examines.
        tabla_ordenada = mis_funciones.tabla_comparar_dos_revisiones_de_certificacion(lista_id_certificacion_rev)
        Dim orden As Boolean = mis_funciones.comparar_dos_revision_certificacion(tabla_ordenada)

        If orden = True Then
            MsgBox("Ya tiene última revisión pendiente de modificar.Proceso cancelado")
            Exit Sub
        End If
        'Buscamos el id de la certificación al que viene referido el boton de rev
        Dim id_certificacion As String = ""
        ' The certification id is read again from the button text, the same value used as @id in
        ' the revisions query above.
        For Each objeto_form As Control In mis_funciones.ObtenerControles(Of Button)(gb_datos_certificacion)
            If objeto_form.Name = "bt_numero_certificacion" Then
                Dim bt_numero_certificacion As New Button
                bt_numero_certificacion = objeto_form
                id_certificacion = mis_funciones.id_dato(bt_numero_certificacion.Text)
                Exit For
            End If
        Next

        'Buscamos un numero para asignar a la revisión.. este es simplemente un orden
        Dim num_rev As String = mis_funciones.Consulta_string("SELECT max(numero) + 1 as numero FROM DodoM_certificacion_revisiones WHERE f_eliminar IS NULL AND id_certificacion = " & id_certificacion, "numero")
        'Creamos la revisión
        Dim tabla_rev As New DataTable
        tabla_rev.Columns.Add("numero")
        tabla_rev.Columns.Add("id_certificacion")
        tabla_rev.Columns.Add("f_rev")
        tabla_rev.Columns.Add("e_crear")
        tabla_rev.Columns.Add("f_crear")
        ' num_rev is max + 1 over the live revisions, and the count check above guarantees at
        ' least one exists; revisions 0 and 1 give 2. Unlike revision 0, this row is written
        ' without an id_cert_tipo_estado column, so the state is kept only in the state row below.
        tabla_rev.Rows.Add(num_rev, id_certificacion, Now, _auth_id, Now)
        Dim id_rev As String = mis_funciones.insert_tabla(tabla_rev, "DodoM_certificacion_revisiones")
        'Definimos el estado de la revision.Nos aseguramos que esté en pendiente de envio
        Dim tabla_estado_rev As New DataTable
        tabla_estado_rev.Columns.Add("id_cert_revision")
        tabla_estado_rev.Columns.Add("id_cert_tipo_estado")
        tabla_estado_rev.Columns.Add("e_crear")
        tabla_estado_rev.Columns.Add("f_crear")
        ' State 1 is the same initial state crear_certifcacion gives revision 0.
        tabla_estado_rev.Rows.Add(id_rev, 1, _auth_id, Now)
        Dim id_estado = mis_funciones.insert_tabla(tabla_estado_rev, "DodoM_certificacion_estados")

    End Sub
    ''' <summary>
    ''' Builds a grid of the stored lines of one revision, joined to the price list and work orders
    ''' for line, price, amount (price × quantity) and description. An existing
    ''' dtg_lineas_certificacion in the given box is removed first. The new grid is returned, not
    ''' added, so the caller must place it.
    ''' </summary>
    Public Function crear_dtg_lineas_revision(ByVal gb As System.Windows.Forms.GroupBox, ByVal id_revision As String) As DataGridView
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        'Buscamos el id de la certificación al que viene referido el boton de rev
        Dim dtg_lineas_certificacion As New DataGridView
        'Miramos si hay tlp con información, se buscará según el id del boton de la barra de la ot a mostrar es el nombre del objeto a consultar que contiene la info. 
        'Si el objeto existe se borra para volver a crearlo o no se encontrará con la nueva vista

        For Each objeto_form As Control In mis_funciones.ObtenerControles(Of DataGridView)(gb)
            ' Only the first grid with this name is removed, which is enough as long as callers
            ' add at most one.
            If objeto_form.Name = "dtg_lineas_certificacion" Then
                dtg_lineas_certificacion = objeto_form
                gb.Controls.Remove(dtg_lineas_certificacion)
                Exit For
            End If
        Next
        Dim consulta As String
        Dim tabla_lineas_rev As New DataTable
        ' id_revision becomes @id_cert_revision through a SET at the start of the script, so it
        ' must be numeric text. Lines are ordered by their line number padded to 4 digits.
        consulta = "SET @id_cert_revision=" & id_revision & ";
SELECT
 l.id_cert_revision
, l.id_ot
, l.id_preciario
,  CONCAT('C-', c.numero, ' Rev. ', r.numero) as cert 
, p.partida
, o.cod_ot
, p.linea
, l.cantidad
, p.precio_unitario
, (p.precio_unitario * l.cantidad) as importe
, p.descripcion
FROM DodoM_certificacion_lineas as l 
LEFT JOIN DodoM_certificacion_revisiones as r on r.id_cert_revision=l.id_cert_revision 
LEFT JOIN DodoM_certificacion_a_origen as c on c.id_certificacion=r.id_certificacion 
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=l.id_preciario 
LEFT JOIN DodoM_ots as o on o.id_ot=l.id_ot AND o.f_eliminar IS NULL
WHERE l.f_eliminar IS NULL AND l.id_cert_revision = @id_cert_revision 
GROUP BY l.id_ot, l.id_preciario 
ORDER BY LPAD(p.linea, 4, 0)"
        tabla_lineas_rev = mis_funciones.Consulta_datatable(consulta)
        dtg_lineas_certificacion = mis_funciones.crear_datagridview(tabla_lineas_rev, "dtg_lineas_certificacion", 10, 1)
        Return dtg_lineas_certificacion
    End Function

    ''' <summary>
    ''' Shows, in gb_lineas_certificacion, the lines of the revision whose id is in the clicked
    ''' button's text. A grid of the same name shown before is replaced.
    ''' </summary>
    Private Sub seleccionar_revision(sender As Object, e As EventArgs)
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_seleccionado As New Button
        bt_seleccionado = sender
        ' The button text is the one bt_orden_revision wrote; id_dato reads the revision id from
        ' it.
        Dim id_revision As String = mis_funciones.id_dato(bt_seleccionado.Text)
        Dim dtd_linesa_revision = New DataGridView
        dtd_linesa_revision = crear_dtg_lineas_revision(gb_lineas_certificacion, id_revision)
        gb_lineas_certificacion.Controls.Add(dtd_linesa_revision)
    End Sub

    ''' <summary>
    ''' Sets bt_numero_certificacion to the highest-numbered certification of the asunto's contract
    ''' and loads its latest revision. Nothing changes when the contract has no certification.
    ''' </summary>
    Private Sub bt_orden_certificacion()
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_numero_certificacion As New Button
        ' Searches the whole form by control name, so this only works once the panel from
        ' crear_tlp_datos_certificacion is attached. Until then the New Button above is used and
        ' nothing visible changes.
        For Each ctrl In mis_funciones.ObtenerControles(Of Button)(Me)
            If ctrl.Name = "bt_numero_certificacion" Then
                bt_numero_certificacion = DirectCast(ctrl, Button)
                Exit For
            End If
        Next
        'Generamos la consulta de la lista de rev que tendrán esta cert.
        Dim consulta As String
        consulta = "SELECT numero as cod, id_certificacion as id FROM DodoM_certificacion_a_origen " & vbCrLf & "WHERE f_eliminar IS NULL AND id_contrato_cliente = (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & ") ORDER BY numero DESC;"
        ' Tag keeps the query that lists every live certification of the contract, newest first.
        ' Only the highest number is loaded into the text here.
        bt_numero_certificacion.Tag = consulta
        Dim lista_revisiones As List(Of String)
        ' Finds the contract through a subquery on the asunto. The list holds the entry with the
        ' highest live number, or nothing when the contract has no certification.
        lista_revisiones = mis_funciones.consulta_lista_string("SELECT numero as cod, id_certificacion as id FROM DodoM_certificacion_a_origen " & vbCrLf & "WHERE f_eliminar IS NULL AND id_contrato_cliente = (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & ") " & vbCrLf & " AND numero IN ( SELECT MAX(numero) " & vbCrLf & "FROM DodoM_certificacion_a_origen WHERE f_eliminar IS NULL AND id_contrato_cliente = (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto & "))" & ";")
        ' With no certification the button keeps its current text and no revision is loaded.
        If lista_revisiones.Count <> 0 Then
            bt_numero_certificacion.Text = lista_revisiones.Item(0)
            'Pintamos el boton con el número de la revisón 
            Dim text_orden As String = bt_numero_certificacion.Text.Split(")"c)(1)
            ' The text must contain ")". The part after the first ")" is drawn as the image, so a
            ' text such as "(15) 3" gives " 3".
            Dim imagen_orden As Bitmap = mis_funciones.convertir_texto_imagen(text_orden, 0, 12)
            bt_numero_certificacion.BackgroundImage = imagen_orden
            bt_numero_certificacion.BackgroundImageLayout = ImageLayout.Center
            bt_numero_certificacion.TextImageRelation = TextImageRelation.ImageAboveText
            bt_numero_certificacion.ForeColor = Color.Transparent
            bt_numero_certificacion.TextAlign = ContentAlignment.BottomLeft
            ' The real text is shrunk to a 3-point transparent font so the user sees the drawn
            ' number, while the full text stays on the button for id_dato to read.
            bt_numero_certificacion.Font = New Font("arial", 3, FontStyle.Regular)
            ' Calling bt_orden_revision directly keeps the revision shown in step with the
            ' certification shown.
            bt_orden_revision(bt_numero_certificacion, EventArgs.Empty)
        End If
    End Sub
    ''' <summary>
    ''' Loads the latest live revision of the certification whose id is in the sender's text into
    ''' bt_numero_revision, and draws its number as the button image the same way
    ''' bt_orden_certificacion draws the certification number. Item(0) needs at least one revision
    ''' to exist; certifications created by crear_certifcacion always have revision 0.
    ''' </summary>
    Private Sub bt_orden_revision(sender As Object, e As EventArgs)
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_numero_revision As New Button
        Dim bt As New Button
        bt = sender
        ' The sender is bt_numero_certificacion, whether from its Click event or from the direct
        ' call in bt_orden_certificacion.
        Dim id_certificacion As String = mis_funciones.id_dato(bt.Text)
        For Each ctrl In mis_funciones.ObtenerControles(Of Button)(Me)
            If ctrl.Name = "bt_numero_revision" Then
                bt_numero_revision = DirectCast(ctrl, Button)
                Exit For
            End If
        Next
        'Generamos la consulta de la lista de rev que tendrán esta cert.
        Dim consulta As String
        ' As with the certification button, Tag holds the full newest-first revision query, and
        ' only the highest number is loaded here.
        consulta = "SELECT numero as cod, id_cert_revision as id FROM DodoM_certificacion_revisiones " & vbCrLf & "WHERE f_eliminar IS NULL AND id_certificacion = " & id_certificacion & " ORDER BY numero DESC;"
        bt_numero_revision.Tag = consulta
        Dim lista_revisiones As List(Of String)
        lista_revisiones = mis_funciones.consulta_lista_string("SELECT numero as cod, id_cert_revision as id FROM DodoM_certificacion_revisiones " & vbCrLf & "WHERE f_eliminar IS NULL AND id_certificacion = " & id_certificacion & " AND numero IN ( SELECT MAX(numero) " & vbCrLf & "FROM DodoM_certificacion_revisiones WHERE f_eliminar IS NULL AND id_certificacion = " & id_certificacion & ");")
        bt_numero_revision.Text = lista_revisiones.Item(0)
        'Pintamos el boton con el número de la revisón 
        Dim text_orden As String = bt_numero_revision.Text.Split(")"c)(1)
        ' The part of the text after the first ")" is drawn as the revision image, just as for the
        ' certification number.
        Dim imagen_orden As Bitmap = mis_funciones.convertir_texto_imagen(text_orden, 0, 12)
        bt_numero_revision.BackgroundImage = imagen_orden
        bt_numero_revision.BackgroundImageLayout = ImageLayout.Center
        bt_numero_revision.TextImageRelation = TextImageRelation.ImageAboveText
        bt_numero_revision.ForeColor = Color.Transparent
        bt_numero_revision.TextAlign = ContentAlignment.BottomLeft
        bt_numero_revision.Font = New Font("arial", 3, FontStyle.Regular)

    End Sub

    ''' <summary>
    ''' Merges the chosen grid lines into the revision shown. Existing ot/price-list pairs get their
    ''' quantity increased by the chosen amount and new pairs are inserted. Pairs stored but not chosen are left as they
    ''' are, and nothing is deleted.
    ''' </summary>
    Private Sub certificar(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        ' -1 stays when no bt_numero_revision is found. certificacion_editable then decides
        ' whether that id may receive lines.
        Dim id_revision_a_certificar As Integer = -1
        'Buscamos la revisión sobre la que se va a crear la certificación
        For Each form_control As Control In mis_funciones.ObtenerControles(Of Button)(gb_datos_certificacion)
            Dim bt_rev As New Button
            If form_control.Name = "bt_numero_revision" Then
                bt_rev = CType(form_control, Button)
                id_revision_a_certificar = mis_funciones.id_dato(bt_rev.Text)
                Exit For
            End If
        Next
        ' The editability check comes before any data is read, so a revision that cannot be edited
        ' is left untouched.
        If mis_funciones.certificacion_editable(id_revision_a_certificar) = False Then
            MsgBox("La revision no es editable. Proceso Cancelado")
            Exit Sub
        End If
        'Primero buscamos las lineas de la certificacion seleccionada que son las que se revisarán. La idea es modificar sus valores en función de las lineas seleccionadas 
        'de la nueva certificación, si han mejorado o no en avance respecto a lo que ya habíamos cojido previamente. Luego borramos todas las lineas que tuviera en su definición 
        'vigente y guardamos con los valores en bruto la definición, en esta se incluirán todas las lineas.
        'Formulamos un lista en la que se encuentran todas las lineas de un id_ot/Preciario. asi controlamos cuales pertenecen a un criterio de líneas sleccionardo o no.
        'Declaramos lista de id_ot_id_preciario
        Dim lista_ot_preciario As New List(Of String)
        Dim lista_rev_ot_preciario As New List(Of Hashtable)
        Dim lista_rev_ot_preciario_modificadas As New List(Of Hashtable)
        Dim id_cert_linea_rev As Integer = -1
        Dim id_ot_rev As Integer = -1
        Dim id_preciario_rev As Integer = -1
        Dim avance_rev As Decimal = Nothing
        'Consulta para carga todos los ot/preci de la revision que se va a certificar
        Dim tabla_rev As New DataTable
        tabla_rev = mis_funciones.Consulta_datatable("SELECT id_cert_linea, id_ot, id_preciario, cantidad FROM DodoM_certificacion_lineas WHERE f_eliminar IS NULL and id_cert_revision = " & id_revision_a_certificar)
        For Each dr_rev In tabla_rev.Rows
            id_cert_linea_rev = dr_rev("id_cert_linea")
            id_ot_rev = dr_rev("id_ot")
            id_preciario_rev = dr_rev("id_preciario")
            avance_rev = dr_rev("cantidad")
            'Cargamos la Hashtable con los datos de la revisión que se va a modificar
            Dim hastable_ot_preciario_rev As New Hashtable From {
                {"id_cert_linea", id_cert_linea_rev},
                {"id_ot", id_ot_rev},
                {"id_preciario", id_preciario_rev},
                {"cantidad", avance_rev}
             }
            lista_rev_ot_preciario.Add(hastable_ot_preciario_rev)
            ' lista_ot_preciario holds each pair once, whether it comes from the stored lines or
            ' the chosen ones, so each pair is reconciled a single time below.
            If Not lista_ot_preciario.Contains(id_ot_rev & "_" & id_preciario_rev) Then
                lista_ot_preciario.Add(id_ot_rev & "_" & id_preciario_rev)
            End If
        Next
        'Con la lista recogemos todas las líneas de la rev original de una lista_ot-preciario. Esta lista de ot marca las líneas que se incluyen y se excluyen en la 
        'certificación.
        Dim id_ot_next As Integer = -1
        Dim id_preciario_next As Integer = -1
        Dim avance_next As Decimal = Nothing
        Dim dtg_lineas_desglose As New DataGridView
        ' The grid is found by name. If seleccionar_datagrid_lineas_contrato has not run, the
        ' empty New DataGridView above is used and no line is chosen.
        For Each objeto_form As Control In mis_funciones.ObtenerControles(Of DataGridView)(gb_desglose)
            If objeto_form.Name = "dtg_lineas_desglose" Then
                dtg_lineas_desglose = CType(objeto_form, DataGridView)
                Exit For
            End If
        Next
        'Solo dejo la opción de todas o la seleccionada. 
        Dim rb_con_importe As New RadioButton
        ' The checked radio button in the same panel as Añadir decides the source: 1 reads every
        ' grid row, 2 only the selected rows.
        Dim filtro As Object = bt.Parent.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked).Tag
        If filtro = 1 Then
            'todas las lineas
            For i = 0 To dtg_lineas_desglose.RowCount - 1

                ' Only rows with a work order, a price-list line and a positive "a certificar
                ' (Ud)" are taken. That value is a fraction of a unit, for example 0.15, computed
                ' by the avance_a_certificar expression in the query.
                If Not IsNothing(dtg_lineas_desglose.Rows(i).Cells("id_ot").Value) And Not IsDBNull(dtg_lineas_desglose.Rows(i).Cells("id_preciario").Value) And Not IsNothing(dtg_lineas_desglose.Rows(i).Cells("a certificar (Ud)").Value) Then
                    If dtg_lineas_desglose.Rows(i).Cells("a certificar (Ud)").Value > 0 Then
                        id_ot_next = dtg_lineas_desglose.Rows(i).Cells("id_ot").Value
                        id_preciario_next = dtg_lineas_desglose.Rows(i).Cells("id_preciario").Value
                        avance_next = dtg_lineas_desglose.Rows(i).Cells("a certificar (Ud)").Value
                        Dim hastable_ot_preciario_next As New Hashtable From {
                              {"id_ot", id_ot_next},
                              {"id_preciario", id_preciario_next},
                              {"cantidad", avance_next}
                           }
                        lista_rev_ot_preciario_modificadas.Add(hastable_ot_preciario_next)
                        'Creamos lista de las ot y el preci a  modificar que se utilizará en que ot-preciario comprobar si se intruducen nuevas lienas 
                        'o actualizamos las ya existentes
                        If Not lista_ot_preciario.Contains(id_ot_next & "_" & id_preciario_next) Then
                            lista_ot_preciario.Add(id_ot_next & "_" & id_preciario_next)
                        End If
                    End If
                End If
            Next
        ElseIf filtro = 2 Then
            'Sólo Líneas selecionadas drg
            For Each dg_row As DataGridViewRow In dtg_lineas_desglose.SelectedRows

                ' Selected rows go through the same checks. With nothing selected, nothing is
                ' added.
                If Not IsDBNull(dg_row.Cells("id_ot").Value) And Not IsDBNull(dg_row.Cells("id_preciario").Value) And Not IsDBNull(dg_row.Cells("a certificar (Ud)").Value) Then
                    If dg_row.Cells("a certificar (Ud)").Value > 0 Then
                        id_ot_next = dg_row.Cells("id_ot").Value
                        id_preciario_next = dg_row.Cells("id_preciario").Value
                        avance_next = dg_row.Cells("a certificar (Ud)").Value
                        Dim hastable_ot_preciario_next As New Hashtable From {
                              {"id_ot", id_ot_next},
                              {"id_preciario", id_preciario_next},
                              {"cantidad", avance_next}
                           }
                        lista_rev_ot_preciario_modificadas.Add(hastable_ot_preciario_next)
                        'Creamos lista de las ot y el preci a  modificar que se utilizará en que ot-preciario comprobar si se intruducen nuevas lienas 
                        'o actualizamos las ya existentes
                        If Not lista_ot_preciario.Contains(id_ot_next & "_" & id_preciario_next) Then
                            lista_ot_preciario.Add(id_ot_next & "_" & id_preciario_next)
                        End If
                    End If
                End If
            Next
        End If
        'Recorremos la lista con la que teníamos las rev que vimos en la certificación y la de las modificadas para comprobar si se modifican o se añaden lineas
        'Pasamos la variable controladora a 0. 
        id_cert_linea_rev = 0
        ' These values are reset before matching; the loop below overwrites them for each pair.
        id_ot_next = 0
        id_preciario_next = 0
        avance_next = Nothing
        Dim lista_update_nueva_rev, lista_update_rev, lista_insert_nueva_rev As New List(Of Hashtable)
        'Comparamos y modificamos las líneas
        For Each cadena_buscada As String In lista_ot_preciario
            'Variables de control para aquellas lineas que se sustituyen o que se añaden
            Dim en_rev As Boolean = False
            ' For each pair, the stored lines are scanned until one matches, and then the chosen
            ' lines likewise. After Exit For the variables hold the matching line's values,
            ' including id_cert_linea.
            Dim en_nueva_cert_marcada As Boolean = False
            Dim id_ot_rev_no_gt As Integer = Nothing
            Dim id_preciario_rev_no_gt As Integer = Nothing
            Dim avance_rev_no_gt As Decimal = Nothing
            For Each Hashtable_linea As Hashtable In lista_rev_ot_preciario
                For Each obj_campo_tablehash As DictionaryEntry In Hashtable_linea
                    If obj_campo_tablehash.Key = "id_ot" Then
                        id_ot_rev_no_gt = obj_campo_tablehash.Value
                    ElseIf obj_campo_tablehash.Key = "id_preciario" Then
                        id_preciario_rev_no_gt = obj_campo_tablehash.Value
                    ElseIf obj_campo_tablehash.Key = "cantidad" Then
                        avance_rev_no_gt = obj_campo_tablehash.Value
                    ElseIf obj_campo_tablehash.Key = "id_cert_linea" Then
                        id_cert_linea_rev = obj_campo_tablehash.Value
                    End If
                Next
                ' Keys are compared as "ot_preciario" strings such as "7_3", built the same way as
                ' the entries of lista_ot_preciario.
                If cadena_buscada = id_ot_rev_no_gt & "_" & id_preciario_rev_no_gt Then
                    en_rev = True
                    Exit For
                End If

            Next
            For Each Hashtable_linea As Hashtable In lista_rev_ot_preciario_modificadas
                For Each obj_campo_tablehash As DictionaryEntry In Hashtable_linea
                    If obj_campo_tablehash.Key = "id_ot" Then
                        id_ot_next = obj_campo_tablehash.Value
                    ElseIf obj_campo_tablehash.Key = "id_preciario" Then
                        id_preciario_next = obj_campo_tablehash.Value
                    ElseIf obj_campo_tablehash.Key = "cantidad" Then
                        avance_next = obj_campo_tablehash.Value
                    End If
                Next
                ' A match here leaves avance_next holding the chosen quantity for this pair.
                If cadena_buscada = id_ot_next & "_" & id_preciario_next Then
                    en_nueva_cert_marcada = True
                    Exit For
                End If

            Next
            ' Both present: update the stored line, adding the new quantity to the stored one.
            ' Only chosen: insert a new line in this revision. Only stored: no change.
            Dim nueva_linea_rev As New Hashtable
            If en_rev And en_nueva_cert_marcada Then
                '2.1.Si está en las dos se tiene que hacer upadate del avance de la nueva revisión e introducir las lineas nuevas 
                'a) llamar a la revision que se va a crear o revisar luego informar  avance
                'Tiene que informar el campo updatet lo tenemos hacer con tabla tipo nuevo.
                'updatet, tabla, idcampo
                '###    c) Cargamos lista de hashtable a updatar
                nueva_linea_rev.Add("id_cert_linea", id_cert_linea_rev)
                ' For example, 0.20 units stored and 0.10 chosen give 0.30.
                nueva_linea_rev.Add("cantidad", avance_rev_no_gt + avance_next)
                nueva_linea_rev.Add("e_crear", _auth_id)
                nueva_linea_rev.Add("f_crear", Now)
                lista_update_nueva_rev.Add(nueva_linea_rev)
            ElseIf Not en_rev And en_nueva_cert_marcada Then
                'Si no está en la rev si en la nueva las insertamos en la bd con datos de la nueva
                'a)  se crea array de hastables con los datos que se van a insettar
                nueva_linea_rev.Add("id_ot", id_ot_next)
                nueva_linea_rev.Add("id_preciario", id_preciario_next)
                ' New lines are tied to the revision being certified, the one read from
                ' bt_numero_revision.
                nueva_linea_rev.Add("id_cert_revision", id_revision_a_certificar)
                nueva_linea_rev.Add("cantidad", avance_next)
                nueva_linea_rev.Add("e_crear", _auth_id)
                nueva_linea_rev.Add("f_crear", Now)
                lista_insert_nueva_rev.Add(nueva_linea_rev)
            End If
        Next
        If lista_update_nueva_rev.Count <> 0 Then
            ' Updates are keyed by id_cert_linea and run before the inserts below.
            mis_funciones.update_insert_select_multiple_tabla(lista_update_nueva_rev, "DodoM_certificacion_lineas", "id_cert_linea")
        End If
        'Certificamos o modificamos la nueva revisión
        If lista_update_rev.Count <> 0 Then
            Dim tabla_prueba As New DataTable
            mis_funciones.update_multiple_tabla(lista_update_rev, "DodoM_certificacion_lineas", "id_cert_linea", tabla_prueba)
        End If
        If lista_insert_nueva_rev.Count <> 0 Then
            mis_funciones.insert_multiple_tabla(lista_insert_nueva_rev, "DodoM_certificacion_lineas")
        End If
        'Cargamos la info con la certificación ya hecha
        Dim consulta_final_rev As String
        ' The refreshed lines of the revision are shown as dtg_lineas_certificacion in
        ' gb_desglose, next to the lines grid. The next call to
        ' seleccionar_datagrid_lineas_contrato removes it along with the other grids.
        consulta_final_rev = "SELECT l.id_cert_linea, l.id_ot, l.id_preciario, l.cantidad FROM DodoM_certificacion_lineas as l WHERE l.f_eliminar IS NULL and l.id_cert_revision = " & id_revision_a_certificar
        Dim dtg_lineas_rev As New DataTable
        dtg_lineas_rev = mis_funciones.Consulta_datatable(consulta_final_rev)
        Dim tabla_vacia As New DataGridView
        tabla_vacia = mis_funciones.crear_datagridview(dtg_lineas_rev, "dtg_lineas_certificacion", 10, 1)
        gb_desglose.Controls.Add(tabla_vacia)

    End Sub

    'exportar informe
    Public Function imprimir_certificacion() As Object
        ' Exports the revision shown on bt_numero_revision to an Excel file. It gathers header
        ' data from the certification and contract and splits the revision lines into pages of 25.
        ' Formatos_Excel writes the file into one folder per contract and one per certification
        ' under the certifications root. The function also serves as the Print button's click
        ' handler.
        Dim mis_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim mis_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        'Recogemos el id_revision que queremos imprimir y ver el numero.
        Dim id_rev As String
        For Each objeto_form As Control In mis_funciones.ObtenerControles(Of Button)(gb_datos_certificacion)
            Dim bt_revision As New Button
            If objeto_form.Name = "bt_numero_revision" Then
                bt_revision = CType(objeto_form, Button)
                id_rev = mis_funciones.id_dato(bt_revision.Text)
                Exit For
            End If
        Next
        ' A revision id that is not positive stops the export with a message.
        If Integer.Parse(id_rev) <= 0 Then
            MsgBox("No hay Certificación para imprimir.Proceso cancelado")
        Else
            'Cargamos las razones para pintar
            '1.1.Datos de origen
            Dim ver_datos As New Hashtable

            Dim tabla_cert As New DataTable
            ' LIMIT 1 keeps one header row for the revision, and the loop below copies it into
            ' ver_datos.
            Dim consulta As String = "SET @id_cert_revision=" & id_rev & ", @asunto=" & _asunto & ";
SELECT
c.id_contrato_cliente
, c.cod_contrato
, c.descripcion
, c.id_proceso_seleccion
, r.f_rev
, CONCAT('C-', co.numero, ' Rev. ', r.numero) as cert 

FROM DodoM_certificacion_a_origen as co
LEFT JOIN DodoM_certificacion_revisiones as r on r.id_certificacion = co.id_certificacion and r.f_eliminar IS NULL
LEFT JOIN DodoM_contrato_cliente as c on c.id_contrato_cliente=co.id_contrato_cliente and c.f_eliminar IS NULL
WHERE co.f_eliminar IS NULL AND c.id_asunto = @asunto AND r.id_cert_revision= @id_cert_revision LIMIT 1"
            tabla_cert = mis_funciones.Consulta_datatable(consulta)
            Dim cod_contrato As String = ""
            For Each dr_cert In tabla_cert.Rows
                ' "/" in the contract code becomes "_" so that the code can be used as a folder
                ' name.
                cod_contrato = dr_cert("cod_contrato").ToString().Replace("/", "_")
                Dim hash_origen As New Hashtable
                ' A fixed value handed to the Excel template under the key cod_contratista.
                hash_origen.Add("cod_contratista", "4308")
                hash_origen.Add("contrato", cod_contrato)
                hash_origen.Add("descripcion", dr_cert("descripcion"))
                hash_origen.Add("id_proceso_seleccion", dr_cert("id_proceso_seleccion"))
                hash_origen.Add("cert", dr_cert("cert"))
                hash_origen.Add("f_rev", dr_cert("f_rev"))

                ' ver_datos ends as the last header row read, which with LIMIT 1 is the only one.
                ver_datos = hash_origen
            Next
            '2.Creamos la tabla de lineas de rev
            Dim consulta_final_rev As String = "SET @id_cert_revision=" & id_rev & ";
SELECT
 l.id_cert_revision
, l.id_ot
, l.id_preciario
, CONCAT('C-', c.numero, ' Rev. ', r.numero) as cert 
, p.partida
, o.cod_ot
, p.linea
, l.cantidad
, p.precio_unitario
, (p.precio_unitario * l.cantidad) as importe
, p.descripcion
FROM DodoM_certificacion_lineas as l 
LEFT JOIN DodoM_certificacion_revisiones as r on r.id_cert_revision=l.id_cert_revision 
LEFT JOIN DodoM_certificacion_a_origen as c on c.id_certificacion=r.id_certificacion 
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=l.id_preciario 
LEFT JOIN DodoM_ots as o on o.id_ot=l.id_ot AND o.f_eliminar IS NULL
WHERE l.f_eliminar IS NULL AND l.id_cert_revision = @id_cert_revision 
GROUP BY l.id_ot, l.id_preciario 
ORDER BY LPAD(p.linea, 4, 0)"
            'Definimos cuantas paginas se creara y el total de lineas que llevara
            Dim linea_por_pagina As Integer = 25 ' ca,biar si se cambia en la plantilla
            'Variable que controlara la llamada a las paginas
            Dim lista_ot_preciario As New List(Of List(Of Hashtable))
            Dim contador_linea As Integer = 0
            Dim tabla_rev_linea As New DataTable
            tabla_rev_linea = mis_funciones.Consulta_datatable(consulta_final_rev)
            Dim total_lineas As Integer = tabla_rev_linea.Rows.Count
            ' Pages are the whole pages plus one for any remainder. 60 lines give 60 \ 25 = 2 and
            ' 60 Mod 25 = 10, so 3 pages at offsets 0, 25 and 50. 50 lines give exactly 2 pages,
            ' and 0 lines give 0 pages and an empty list. linea_por_pagina and the literal 25 in
            ' the Mod must stay equal.
            Dim numero_paginas As Integer = total_lineas \ linea_por_pagina
            If (total_lineas Mod 25) <> 0 Then
                numero_paginas += 1
            End If
            Dim dato_final As Integer = 0
            For contador_pagina = 1 To numero_paginas
                Dim consulta_pagina As String
                consulta_pagina = " LIMIT " & linea_por_pagina & " OFFSET " & dato_final
                Dim tabla_rev_linea_pagina As New DataTable
                ' Each page runs the same query again with LIMIT and OFFSET appended. Its ORDER BY
                ' makes page k hold rows 25(k−1)+1 to 25k of the full list.
                tabla_rev_linea_pagina = mis_funciones.Consulta_datatable(consulta_final_rev & consulta_pagina)
                Dim lista_lineas_estadillo As New List(Of Hashtable)
                For Each linea_rev In tabla_rev_linea_pagina.Rows
                    Dim hash_lineas_rev As New Hashtable
                    hash_lineas_rev.Add("cod_ot", linea_rev("cod_ot"))
                    hash_lineas_rev.Add("linea", linea_rev("linea"))
                    hash_lineas_rev.Add("cantidad", linea_rev("cantidad"))
                    hash_lineas_rev.Add("precio_unitario", linea_rev("precio_unitario"))
                    hash_lineas_rev.Add("importe", linea_rev("importe"))
                    hash_lineas_rev.Add("descripcion", linea_rev("descripcion"))
                    lista_lineas_estadillo.Add(hash_lineas_rev)
                Next
                ' The offset moves on by one page after each query.
                dato_final += linea_por_pagina
                lista_ot_preciario.Add(lista_lineas_estadillo)
            Next
            Dim cert As String = ""
            For Each elemento_hash As DictionaryEntry In ver_datos
                If elemento_hash.Key = "cert" Then
                    ' "." becomes "_" in the certification label, so "C-3 Rev. 1" becomes "C-3
                    ' Rev_ 1" before it names a folder.
                    cert = elemento_hash.Value.ToString().Replace(".", "_")
                End If
            Next
            Dim ruta_certificaciones As String = "C:\Solvirel_dodom\Certificaciones"
            ' Creates, in turn, the root folder, the contract folder and the certification folder.
            ' _ruta1 ends as root\contract\certification\ with a trailing backslash.
            _ruta1 = crear_directorio(ruta_certificaciones)
            If Not System.IO.Directory.Exists(ruta_certificaciones & "\" & cod_contrato.Replace("/", "_")) Then
                _ruta1 = crear_directorio(ruta_certificaciones & "\" & cod_contrato.Replace("/", "_"))
            End If
            _ruta1 = crear_directorio(ruta_certificaciones & "\" & cod_contrato.Replace("/", "_"))
            If Not System.IO.Directory.Exists(ruta_certificaciones & "\" & cod_contrato.Replace("/", "_") & "\" & cert.Replace("/", "_")) Then
                _ruta1 = crear_directorio(ruta_certificaciones & "\" & cod_contrato.Replace("/", "_") & "\" & cert.Replace("/", "_"))
            End If
            _ruta1 = crear_directorio(ruta_certificaciones & "\" & cod_contrato.Replace("/", "_") & "\" & cert.Replace("/", "_"))
            ' An empty page list means the revision has no lines. The folders have already been
            ' created by this point.
            If lista_ot_preciario.Count = 0 Then
                MsgBox("No hay lineas para certificar. Proceso cancelado")
            Else
                ' The template receives the folder, the header hashtable and one inner list of up
                ' to 25 line hashtables per page.
                Dim excel_nuevo As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
                'Necesitamos un datatable
                excel_nuevo.generar_certificacion_zalreto(_ruta1, ver_datos, lista_ot_preciario)
                MsgBox("Excel generado correctamente")
            End If

        End If
    End Function
End Class
