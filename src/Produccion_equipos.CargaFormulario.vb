' Builds the form's controls at load time by querying the database for this asunto's contract
' units and zones, plus every equipment type, and turning each row into a button inside a
' TableLayoutPanel docked in the matching group box. Every data button runs a chain of click
' handlers in the order they were attached, ending in contar_equipos_Click, and type buttons also
' run seleccionar_tipo_equipo. Fixed panels for saving progress, configuring equipment and
' searching are then built the same way and wired to the form's other handlers. A single ToolTip
' serves all groups, and tips are assigned only after each panel is inside its group box.
Imports MySqlConnector
Imports DataGridViewAutoFilter
Imports DocumentFormat.OpenXml.VariantTypes
Imports System.Security.Cryptography



Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs once when the form loads and needs _asunto, _auth_id and _id_cliente set beforehand.
    ''' Both helper objects are built from them, and every asunto-filtered query inserts _asunto
    ''' directly into its SQL text.
    ''' </summary>
    Private Sub Produccion_equipos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim fun As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim cons As New Consultas(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim sql As String
        ' Reads the asunto's name for the current id and appends it after a space to the title set
        ' in the designer, so each window shows which asunto it belongs to.
        Dim asunto As String = fun.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & Me._asunto, "asunto")
        Me.Text = Me.Text & " " & asunto

        Dim datatable_q_muestro As DataTable
        'primero unidades
        sql = "SELECT c.id_contrato_unidad, UPPER(u.cod_unidad) as cod_unidad " _
      & "FROM DodoM_norravex_contrato_unidad as c " & vbCrLf _
      & "LEFT JOIN DodoM_contrato_cliente as cc on cc.id_contrato_cliente=c.id_contrato_cliente " & vbCrLf _
      & "LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad " _
      & "WHERE c.f_eliminar IS NULL AND cc.id_asunto = " & Me._asunto & ";"
        ' The query above returns the non-deleted contract units whose client contract belongs to
        ' this asunto. The WHERE on cc.id_asunto drops any unit the LEFT JOIN left without a
        ' contract, and cod_unidad comes back upper-cased for the button labels.
        datatable_q_muestro = fun.Consulta_datatable(sql)

        Dim tlp_unidad As New TableLayoutPanel()
        tlp_unidad.Location = New Point(1, 1)
        tlp_unidad.Name = "tlp_unidad"
        tlp_unidad.ColumnCount = 1
        ' Int rounds down, so one row is always added on top of the quotient: with 7 units and one
        ' column this gives 1 + 7 = 8 rows, the last one empty, and an empty result still gives 1
        ' row.
        tlp_unidad.RowCount = 1 + Int(datatable_q_muestro.Rows.Count / tlp_unidad.ColumnCount)
        tlp_unidad.AutoSize = True
        tlp_unidad.AutoSizeMode = AutoSizeMode.GrowAndShrink
        ' Agregar las filas y columnas
        For j As Integer = 0 To tlp_unidad.RowCount - 1
            ' Height here is the panel's size before it is docked or laid out, so the 30 minimum
            ' is what keeps every row tall enough for a button.
            Dim h As Integer = Math.Round(tlp_unidad.Height / tlp_unidad.RowCount)
            If (h < 30) Then
                h = 30
            End If
            tlp_unidad.RowStyles.Add(New RowStyle(SizeType.Absolute, h))
        Next
        For i As Integer = 0 To tlp_unidad.ColumnCount - 1
            ' Every column gets the same percent weight, so the columns share the width equally
            ' whatever the count.
            tlp_unidad.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_unidad.ColumnCount))
        Next
        ' Hacer que el TableLayoutPanel se rellene automáticamente con el espacio disponible en el Form
        tlp_unidad.Dock = DockStyle.Fill

        ' Row heights are absolute, so a long unit list grows past the group box and needs
        ' scrolling instead of shrinking.
        tlp_unidad.AutoScroll = True

        Dim r As Integer = 0
        Dim c As Integer = 0

        ' Places buttons left to right and wraps to a new row when the column counter reaches
        ' ColumnCount; r and c are reused and reset by the zone and type loops further down.
        For Each row In datatable_q_muestro.Rows
            Dim bt As New Button
            ' The button is named "bt_" plus the unit code, and its text shows the contract-unit
            ' id in brackets before the code, for example "(12) U1".
            bt = CType(fun.crear_cuadro_herramienta(5, "bt_" & row("cod_unidad"), "(" & row("id_contrato_unidad") & ") " & row("cod_unidad"), 0, 1), Button)
            ' Click handlers run in the order they are attached, so selection is applied first,
            ' then equipment and grid refresh, and counting runs last on the updated state.
            AddHandler bt.Click, AddressOf seleccionar_boton_unico
            AddHandler bt.Click, AddressOf seleccionar_equipos
            AddHandler bt.Click, AddressOf seleccionar_datagrid_equipos
            AddHandler bt.Click, AddressOf contar_equipos_Click
            ' The column and row given here decide the cell, so the counters must be advanced
            ' after each Add.
            tlp_unidad.Controls.Add(bt, c, r)
            tlp_unidad.SetColumnSpan(bt, 1)
            c += 1 'pasas al siguiente campo
            'ahora recalculas la fila y la columna
            If (c = tlp_unidad.ColumnCount) Then
                ' With a single column this branch runs after every button, stacking the units
                ' vertically one per row.
                r += 1
                c = 0
            End If

        Next row

        'ay añades el tlp al groupbox
        gb_unidad_contrato.Controls.Add(tlp_unidad)

        ' One ToolTip instance is shared by the buttons of all the group boxes built in this
        ' method.
        Dim t As New ToolTip()
        ' Called only after the panel has been added to gb_unidad_contrato, so the new buttons can
        ' be reached from the group box.
        Dim btn_list_unidad = fun.ObtenerControles(Of Button)(gb_unidad_contrato)

        For Each aux In btn_list_unidad
            Dim btn As New Button
            btn = aux
            ' Unit buttons use their visible text as the tip, which shows a full label when the
            ' button is too narrow to display it.
            t.SetToolTip(btn, btn.Text)
        Next
        'zonas

        sql = "SELECT z.id_zona_solvirel, UPPER(z.cod_zona_solvirel) as cod_zona " _
      & "FROM DodoM_norravex_zona_solvirel as z " & vbCrLf _
      & "WHERE z.f_eliminar IS NULL AND z.id_proceso_seleccion IN (SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & Me._asunto & ");"
        ' Zones are not linked to the asunto directly. The query keeps the non-deleted zones whose
        ' selection process belongs to any client contract of this asunto.
        Dim datatable_q_muestro2 As DataTable = fun.Consulta_datatable(sql)

        Dim tlp_zonas As New TableLayoutPanel()
        tlp_zonas.Location = New Point(1, 1)
        tlp_zonas.Name = "tlp_zonas"
        tlp_zonas.ColumnCount = 2
        ' With two columns, 5 zones give 1 + Int(2.5) = 3 rows and are placed at (0,0), (1,0),
        ' (0,1), (1,1), (0,2).
        tlp_zonas.RowCount = 1 + Int(datatable_q_muestro2.Rows.Count / tlp_zonas.ColumnCount)
        tlp_zonas.AutoSize = True
        tlp_zonas.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' Agregar las filas y columnas
        For j As Integer = 0 To tlp_zonas.RowCount - 1
            ' Zone rows use equal percent heights with no minimum and no AutoScroll, so they share
            ' whatever height the group box gives them.
            tlp_zonas.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_zonas.RowCount))
        Next
        For i As Integer = 0 To tlp_zonas.ColumnCount - 1
            tlp_zonas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_zonas.ColumnCount))
        Next
        ' Hacer que el TableLayoutPanel se rellene automáticamente con el espacio disponible en el Form
        tlp_zonas.Dock = DockStyle.Fill
        r = 0
        c = 0
        For Each row In datatable_q_muestro2.Rows
            Dim bt As New Button
            ' Zone buttons are named with the bare zone id, without the "bt_" prefix used for
            ' units, and their text is "(id) code".
            bt = CType(fun.crear_cuadro_herramienta(5, row("id_zona_solvirel"), "(" & row("id_zona_solvirel") & ") " & row("cod_zona"), 0, 1), Button)
            AddHandler bt.Click, AddressOf seleccionar_boton_unico
            AddHandler bt.Click, AddressOf seleccionar_equipos
            AddHandler bt.Click, AddressOf seleccionar_datagrid_equipos
            AddHandler bt.Click, AddressOf contar_equipos_Click
            tlp_zonas.Controls.Add(bt, c, r)
            tlp_zonas.SetColumnSpan(bt, 1)
            c += 1 'pasas al siguiente campo
            'ahora recalculas la fila y la columna
            If (c = tlp_zonas.ColumnCount) Then
                r += 1
                c = 0
            End If
        Next row
        'ay añades el tlp al groupbox
        gb_zonas.Controls.Add(tlp_zonas)
        Dim btn_list_zona = fun.ObtenerControles(Of Button)(gb_zonas)

        For Each aux In btn_list_zona
            Dim btn As New Button
            btn = aux
            t.SetToolTip(btn, btn.Text)
        Next

        'Tipo_equipos
        sql = "SELECT t.id_tipo_equipo, t.cod_tipo_equipo FROM DodoM_norravex_tipo_equipo as t WHERE t.f_eliminar IS NULL;"
        ' Equipment types are not filtered by asunto; every non-deleted type gets a button.
        Dim datatable_q_muestro3 As DataTable = fun.Consulta_datatable(sql)

        Dim tlp_tipos_equipos As New TableLayoutPanel()
        tlp_tipos_equipos.Location = New Point(1, 1)
        tlp_tipos_equipos.Name = "tlp_tipos_equipos"
        tlp_tipos_equipos.ColumnCount = 1
        tlp_tipos_equipos.RowCount = 1 + Int(datatable_q_muestro3.Rows.Count / tlp_tipos_equipos.ColumnCount)
        tlp_tipos_equipos.AutoSize = True
        tlp_tipos_equipos.AutoSizeMode = AutoSizeMode.GrowAndShrink

        For i As Integer = 0 To tlp_tipos_equipos.ColumnCount - 1
            tlp_tipos_equipos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_tipos_equipos.ColumnCount))
        Next
        ' Clearing first guarantees the row styles are exactly the ones computed below, one per
        ' row.
        tlp_tipos_equipos.RowStyles.Clear()
        For j As Integer = 0 To tlp_tipos_equipos.RowCount - 1
            Dim h As Integer = Math.Round(tlp_tipos_equipos.Height / tlp_tipos_equipos.RowCount)
            If (h < 30) Then
                h = 30
            End If
            tlp_tipos_equipos.RowStyles.Add(New RowStyle(SizeType.Absolute, h))
        Next
        ' Hacer que el TableLayoutPanel se rellene automáticamente con el espacio disponible en el Form
        tlp_tipos_equipos.Dock = DockStyle.Fill
        tlp_tipos_equipos.AutoScroll = True
        r = 0
        c = 0
        For Each row In datatable_q_muestro3.Rows
            Dim bt As New Button

            ' Type buttons are named with the raw type code, and their text puts the type id in
            ' brackets before the code.
            bt = CType(fun.crear_cuadro_herramienta(5, row("cod_tipo_equipo"), "(" & row("id_tipo_equipo") & ") " & row("cod_tipo_equipo"), 0, 1), Button)
            ' seleccionar_tipo_equipo is attached second, so it runs after the single-selection
            ' handler and before the equipment and grid refresh.
            AddHandler bt.Click, AddressOf seleccionar_boton_unico
            AddHandler bt.Click, AddressOf seleccionar_tipo_equipo
            AddHandler bt.Click, AddressOf seleccionar_equipos
            AddHandler bt.Click, AddressOf seleccionar_datagrid_equipos
            AddHandler bt.Click, AddressOf contar_equipos_Click
            tlp_tipos_equipos.Controls.Add(bt, c, r)

            c += 1 'pasas al siguiente campo
            'ahora recalculas la fila y la columna
            If (c = tlp_tipos_equipos.ColumnCount) Then
                r += 1
                c = 0
            End If
        Next row

        'ay añades el tlp al groupbox
        gb_tipos_equipos.Controls.Add(tlp_tipos_equipos)
        Dim btn_list_tipo_equipo = fun.ObtenerControles(Of Button)(gb_tipos_equipos)

        For Each aux In btn_list_tipo_equipo
            Dim btn As New Button
            btn = aux
            t.SetToolTip(btn, btn.Text)
        Next
        'Avances
        Dim tlp_avances As New TableLayoutPanel()
        tlp_avances.Location = New Point(1, 1)
        tlp_avances.Name = "tlp_avances"
        ' One row of ten equal columns: the campo/taller check, the inches save, the number box
        ' spanning two cells, the generic save, and the five fixed-percentage buttons.
        tlp_avances.ColumnCount = 10
        tlp_avances.RowCount = 1
        tlp_avances.AutoSize = True
        tlp_avances.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' Agregar las filas y columnas
        For j As Integer = 0 To tlp_avances.RowCount - 1
            tlp_avances.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_avances.RowCount))
        Next
        For i As Integer = 0 To tlp_avances.ColumnCount - 1
            tlp_avances.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_avances.ColumnCount))
        Next
        ' Hacer que el TableLayoutPanel se rellene automáticamente con el espacio disponible en el Form
        tlp_avances.Dock = DockStyle.Fill
        Dim nud_avance As New NumericUpDown()

        ' Two decimal places let the box hold fractional values typed for the generic or inches
        ' save.
        nud_avance = CType(fun.crear_cuadro_herramienta(8, "nud_avance", "", 0, 1), NumericUpDown)
        nud_avance.DecimalPlaces = 2
        nud_avance.Font = New Font("arial", 16, FontStyle.Bold)


        Dim bt_guardar_avance_pu As New Button
        ' This is the only button here that goes to guardar_avances_equipo_desde_tareas; all the
        ' others share guardar_avances_equipo.
        bt_guardar_avance_pu = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_avance_pulgadas", "", "Guardar avances en pulgadas", 1), Button)
        Dim imagen As String = "soldador1"
        bt_guardar_avance_pu.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_guardar_avance_pu.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_avance_pu.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_guardar_avance_pu.Click, AddressOf guardar_avances_equipo_desde_tareas

        Dim bt_guardar_avance As New Button
        bt_guardar_avance = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_avance", "", "Guardar avances", 1), Button)
        imagen = "checkverde"
        bt_guardar_avance.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_guardar_avance.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_avance.TextImageRelation = TextImageRelation.ImageAboveText
        ' Six buttons share guardar_avances_equipo. The handler gets the clicked button as sender,
        ' and the fixed-value buttons carry the percentage in their names, padded to three digits
        ' from 000 to 100.
        AddHandler bt_guardar_avance.Click, AddressOf guardar_avances_equipo

        Dim bt_guardar_avance_0 As New Button
        bt_guardar_avance_0 = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_avance_000", "0 %", "Guardar avances al 0 %", 1), Button)
        AddHandler bt_guardar_avance_0.Click, AddressOf guardar_avances_equipo

        Dim bt_guardar_avance_25 As New Button
        bt_guardar_avance_25 = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_avance_025", "25 %", "Guardar avances al 25 %", 1), Button)
        AddHandler bt_guardar_avance_25.Click, AddressOf guardar_avances_equipo

        Dim bt_guardar_avance_50 As New Button
        bt_guardar_avance_50 = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_avance_050", "50 %", "Guardar avances al 50 %", 1), Button)
        AddHandler bt_guardar_avance_50.Click, AddressOf guardar_avances_equipo

        Dim bt_guardar_avance_75 As New Button
        bt_guardar_avance_75 = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_avance_075", "75 %", "Guardar avances al 75 %", 1), Button)
        AddHandler bt_guardar_avance_75.Click, AddressOf guardar_avances_equipo

        Dim bt_guardar_avance_100 As New Button
        bt_guardar_avance_100 = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_avance_100", "100 %", "Guardar avances al 100 %", 1), Button)
        AddHandler bt_guardar_avance_100.Click, AddressOf guardar_avances_equipo

        Dim ck_campo_taller As New CheckBox
        ck_campo_taller = CType(fun.crear_cuadro_herramienta(6, "ck_campo_taller", "C", "Indica si es soldado en campo o en taller", 1), CheckBox)
        ' Starts checked with the text "C". It only chooses campo or taller for the inches save.
        ck_campo_taller.Checked = True

        ' The column indices match the layout above: the number box takes columns 2 and 3 through
        ' its span, so the generic save button starts at column 4.
        tlp_avances.Controls.Add(ck_campo_taller, 0, 0)
        tlp_avances.Controls.Add(bt_guardar_avance_pu, 1, 0)
        tlp_avances.Controls.Add(nud_avance, 2, 0)
        tlp_avances.SetColumnSpan(nud_avance, 2)
        tlp_avances.Controls.Add(bt_guardar_avance, 4, 0)
        tlp_avances.Controls.Add(bt_guardar_avance_0, 5, 0)
        tlp_avances.Controls.Add(bt_guardar_avance_25, 6, 0)
        tlp_avances.Controls.Add(bt_guardar_avance_50, 7, 0)
        tlp_avances.Controls.Add(bt_guardar_avance_75, 8, 0)
        tlp_avances.Controls.Add(bt_guardar_avance_100, 9, 0)

        gb_avances.Controls.Add(tlp_avances)
        Dim btn_list_avance = fun.ObtenerControles(Of Button)(gb_avances)
        For Each aux In btn_list_avance
            Dim btn As New Button
            btn = aux
            ' Progress and configuration buttons mostly have empty or very short text, so their
            ' tips read the Tag instead of the visible text.
            t.SetToolTip(btn, btn.Tag)
        Next

        'configuracion
        Dim tlp_nuevo_equipo As New TableLayoutPanel()
        tlp_nuevo_equipo.Location = New Point(1, 1)
        tlp_nuevo_equipo.Name = "tlp_nuevo_equipo"
        ' Eleven columns by two rows. Most controls span both rows, and the two mode radio buttons
        ' stack in columns 7 and 8, one per row.
        tlp_nuevo_equipo.ColumnCount = 11
        tlp_nuevo_equipo.RowCount = 2
        tlp_nuevo_equipo.AutoSize = True
        tlp_nuevo_equipo.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' Agregar las filas y columnas
        For j As Integer = 0 To tlp_nuevo_equipo.RowCount - 1
            tlp_nuevo_equipo.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_nuevo_equipo.RowCount))
        Next
        For i As Integer = 0 To tlp_nuevo_equipo.ColumnCount - 1
            tlp_nuevo_equipo.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_nuevo_equipo.ColumnCount))
        Next
        ' Hacer que el TableLayoutPanel se rellene automáticamente con el espacio disponible en el Form
        tlp_nuevo_equipo.Dock = DockStyle.Fill


        Dim tb_nuevo_equipo As New TextBox()
        tb_nuevo_equipo = CType(fun.crear_cuadro_herramienta(2, "tb_nuevo_equipo", "", "Introduce el nuevo equipo a crear", 1), TextBox)
        tb_nuevo_equipo.Multiline = True
        tb_nuevo_equipo.Font = New Font("arial", 14, FontStyle.Bold)
        ' The text box and every editing button start disabled, so nothing can be created, removed
        ' or edited until the mode or selection handlers enable them.
        tb_nuevo_equipo.Enabled = False


        Dim bt_eliminar_equipo As New Button
        bt_eliminar_equipo = CType(fun.crear_cuadro_herramienta(5, "bt_eliminar_equipo", "Eq", "Anular el equipo seleccionado", 1), Button)
        imagen = "menos1"
        bt_eliminar_equipo.TextAlign = ContentAlignment.BottomCenter
        bt_eliminar_equipo.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_eliminar_equipo.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_equipo.TextImageRelation = TextImageRelation.ImageAboveText
        bt_eliminar_equipo.Enabled = False
        AddHandler bt_eliminar_equipo.Click, AddressOf anular_equipo

        Dim bt_guardar_nuevo_equipo As New Button
        bt_guardar_nuevo_equipo = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_nuevo_equipo", "", "Crear un equipo nuevo en la unidad seleccionada y del tipo seleccionado", 1), Button)
        imagen = "checkverde"
        bt_guardar_nuevo_equipo.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_guardar_nuevo_equipo.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_nuevo_equipo.TextImageRelation = TextImageRelation.ImageAboveText
        bt_guardar_nuevo_equipo.Enabled = False
        AddHandler bt_guardar_nuevo_equipo.Click, AddressOf guardar_nuevo_equipo

        Dim bt_guardar_fases_equipo As New Button
        bt_guardar_fases_equipo = CType(fun.crear_cuadro_herramienta(5, "bt_guardar_fases_equipo", "", "Añadir las fases que le son de aplicacion al equipo seleccionado", 1), Button)
        imagen = "mas1"
        bt_guardar_fases_equipo.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_guardar_fases_equipo.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_fases_equipo.TextImageRelation = TextImageRelation.ImageAboveText
        bt_guardar_fases_equipo.Enabled = False
        AddHandler bt_guardar_fases_equipo.Click, AddressOf guardar_fases_equipo

        Dim bt_eliminar_fases_equipo As New Button
        bt_eliminar_fases_equipo = CType(fun.crear_cuadro_herramienta(5, "bt_eliminar_fases_equipo", "Fs", "Eliminar las fases que se han marcado al equipo seleccionado", 1), Button)
        imagen = "menos1"
        bt_eliminar_fases_equipo.TextAlign = ContentAlignment.BottomCenter
        bt_eliminar_fases_equipo.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_eliminar_fases_equipo.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_fases_equipo.TextImageRelation = TextImageRelation.ImageAboveText
        bt_eliminar_fases_equipo.Enabled = False
        ' Adding and removing phases share guardar_fases_equipo, so the handler gets the clicked
        ' button as sender to know which one was pressed.
        AddHandler bt_eliminar_fases_equipo.Click, AddressOf guardar_fases_equipo

        Dim bt_limpiar_equipo As New Button
        bt_limpiar_equipo = CType(fun.crear_cuadro_herramienta(5, "bt_limpiar_equipo", "", "Limpia el cuadro de texto", 1), Button)
        imagen = "limpiar"
        bt_limpiar_equipo.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_limpiar_equipo.BackgroundImageLayout = ImageLayout.Zoom
        bt_limpiar_equipo.TextImageRelation = TextImageRelation.ImageAboveText
        bt_limpiar_equipo.Enabled = False
        AddHandler bt_limpiar_equipo.Click, AddressOf limpiar_textbox

        Dim rb_configurar_equipos As New RadioButton
        Dim rb_avance_equipos As New RadioButton
        rb_configurar_equipos = CType(fun.crear_cuadro_herramienta(11, "rb_configurar", "Modo Configur.", "0", 1), RadioButton)
        rb_avance_equipos = CType(fun.crear_cuadro_herramienta(11, "rb_avances", "Modo Avances", "1", 1), RadioButton)
        ' Both radio buttons report to the same handler, so it runs once for the button being
        ' unchecked and once for the one being checked.
        AddHandler rb_configurar_equipos.CheckedChanged, AddressOf cambiar_modo_configuracon_avance
        AddHandler rb_avance_equipos.CheckedChanged, AddressOf cambiar_modo_configuracon_avance

        ' Handlers are already attached, so this line runs cambiar_modo_configuracon_avance during
        ' load, before the panel is placed in gb_configuracion.
        rb_avance_equipos.Checked = True

        ' Column 0 holds the equipment delete button, columns 1 to 4 the text box, 5 the create
        ' button, 6 the clear button, 7 and 8 the modes, and 9 and 10 the phase buttons.
        tlp_nuevo_equipo.Controls.Add(bt_eliminar_equipo, 0, 0)
        tlp_nuevo_equipo.SetRowSpan(bt_eliminar_equipo, 2)
        tlp_nuevo_equipo.Controls.Add(tb_nuevo_equipo, 1, 0)
        tlp_nuevo_equipo.SetColumnSpan(tb_nuevo_equipo, 4)
        tlp_nuevo_equipo.SetRowSpan(tb_nuevo_equipo, 2)
        tlp_nuevo_equipo.Controls.Add(bt_guardar_nuevo_equipo, 5, 0)
        tlp_nuevo_equipo.SetRowSpan(bt_guardar_nuevo_equipo, 2)
        tlp_nuevo_equipo.Controls.Add(bt_limpiar_equipo, 6, 0)
        tlp_nuevo_equipo.SetRowSpan(bt_limpiar_equipo, 2)
        tlp_nuevo_equipo.Controls.Add(bt_guardar_fases_equipo, 9, 0)
        tlp_nuevo_equipo.SetRowSpan(bt_guardar_fases_equipo, 2)
        tlp_nuevo_equipo.Controls.Add(bt_eliminar_fases_equipo, 10, 0)
        tlp_nuevo_equipo.SetRowSpan(bt_eliminar_fases_equipo, 2)
        tlp_nuevo_equipo.Controls.Add(rb_configurar_equipos, 7, 0)
        tlp_nuevo_equipo.SetColumnSpan(rb_configurar_equipos, 2)
        tlp_nuevo_equipo.Controls.Add(rb_avance_equipos, 7, 1)
        tlp_nuevo_equipo.SetColumnSpan(rb_avance_equipos, 2)

        gb_configuracion.Controls.Add(tlp_nuevo_equipo)
        Dim btn_list_configuracion = fun.ObtenerControles(Of Button)(gb_configuracion)
        For Each aux In btn_list_configuracion
            Dim btn As New Button
            btn = aux
            t.SetToolTip(btn, btn.Tag)
        Next

        'buscador
        Dim tlp_buscador As New TableLayoutPanel()
        tlp_buscador.Location = New Point(1, 1)
        tlp_buscador.Name = "tlp_buscador"
        tlp_buscador.ColumnCount = 10
        tlp_buscador.RowCount = 2
        tlp_buscador.AutoSize = True
        tlp_buscador.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' Agregar las filas y columnas
        For j As Integer = 0 To tlp_buscador.RowCount - 1
            tlp_buscador.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_buscador.RowCount))
        Next
        For i As Integer = 0 To tlp_buscador.ColumnCount - 1
            tlp_buscador.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_buscador.ColumnCount))
        Next
        ' Hacer que el TableLayoutPanel se rellene automáticamente con el espacio disponible en el Form
        tlp_buscador.Dock = DockStyle.Fill


        Dim tb_equipo_buscar As New TextBox()
        ' Multiline lets the search box grow to the full height of its two-row span instead of
        ' keeping a single-line height.
        tb_equipo_buscar = CType(fun.crear_cuadro_herramienta(2, "tb_equipo_buscar", "", "Introduce el equipo que quieres buscar", 1), TextBox)
        tb_equipo_buscar.Multiline = True
        tb_equipo_buscar.Font = New Font("arial", 14, FontStyle.Bold)


        Dim bt_seleccionar_equipo As New Button
        bt_seleccionar_equipo = CType(fun.crear_cuadro_herramienta(5, "bt_seleccionar_equipo", "", "Filtra el panel de equipos (texto vacío = mostrar todos)", 1), Button)
        imagen = "lupa"
        bt_seleccionar_equipo.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_seleccionar_equipo.BackgroundImageLayout = ImageLayout.Zoom
        bt_seleccionar_equipo.TextImageRelation = TextImageRelation.ImageAboveText
        ' The filter handler is attached before the counter, so the counts are recomputed on the
        ' already-filtered panel; the deselect button uses the same order.
        AddHandler bt_seleccionar_equipo.Click, AddressOf seleccionar_equipo_Click
        AddHandler bt_seleccionar_equipo.Click, AddressOf contar_equipos_Click

        Dim bt_deseleccionar_equipo As New Button
        bt_deseleccionar_equipo = CType(fun.crear_cuadro_herramienta(5, "bt_deseleccionar_equipo", "", "Añadir las fases que le son de aplicacion al equipo seleccionado", 1), Button)
        imagen = "menos1"
        bt_deseleccionar_equipo.BackgroundImage = My.Resources.ResourceManager.GetObject(imagen)
        bt_deseleccionar_equipo.BackgroundImageLayout = ImageLayout.Zoom
        bt_deseleccionar_equipo.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_deseleccionar_equipo.Click, AddressOf deseleccionar_equipo_Click
        AddHandler bt_deseleccionar_equipo.Click, AddressOf contar_equipos_Click

        Dim lb_total_equipos As New Label()
        lb_total_equipos = CType(fun.crear_cuadro_herramienta(4, "lb_total_equipos", "Total", "", 1), Label)

        Dim lb_equipos_seleccionados As New Label()
        lb_equipos_seleccionados = CType(fun.crear_cuadro_herramienta(4, "lb_equipos_seleccionados", "Seleccionados", "", 1), Label)

        Dim lb_total_equipos_valor As New Label()
        ' The two value labels start empty, and nothing in this method writes them after creation.
        lb_total_equipos_valor = CType(fun.crear_cuadro_herramienta(4, "lb_total_equipos_valor", "", "", 1), Label)

        Dim lb_equipos_seleccionados_valor As New Label()
        lb_equipos_seleccionados_valor = CType(fun.crear_cuadro_herramienta(4, "lb_equipos_seleccionados_valor", "", "", 1), Label)

        ' The search box fills columns 0 to 3 over both rows, and the buttons take columns 4 and
        ' 5. Column 6 stays empty as a gap, the captions span 7 and 8, and the values sit in
        ' column 9.
        tlp_buscador.Controls.Add(tb_equipo_buscar, 0, 0)
        tlp_buscador.SetColumnSpan(tb_equipo_buscar, 4)
        tlp_buscador.SetRowSpan(tb_equipo_buscar, 2)
        tlp_buscador.Controls.Add(bt_seleccionar_equipo, 4, 0)
        tlp_buscador.SetRowSpan(bt_seleccionar_equipo, 2)
        tlp_buscador.Controls.Add(bt_deseleccionar_equipo, 5, 0)
        tlp_buscador.SetRowSpan(bt_deseleccionar_equipo, 2)
        tlp_buscador.Controls.Add(lb_total_equipos, 7, 0)
        tlp_buscador.SetColumnSpan(lb_total_equipos, 2)
        tlp_buscador.Controls.Add(lb_equipos_seleccionados, 7, 1)
        tlp_buscador.SetColumnSpan(lb_equipos_seleccionados, 2)
        tlp_buscador.Controls.Add(lb_total_equipos_valor, 9, 0)
        tlp_buscador.Controls.Add(lb_equipos_seleccionados_valor, 9, 1)

        gb_buscador.Controls.Add(tlp_buscador)
        Dim btn_list_buscador = fun.ObtenerControles(Of Button)(gb_buscador)
        For Each aux In btn_list_buscador
            Dim btn As New Button
            btn = aux
            ' As with the other fixed panels, the search buttons take their tip from Tag because
            ' they show only an image.
            t.SetToolTip(btn, btn.Tag)
        Next

    End Sub


End Class
