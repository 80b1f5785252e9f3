Partial Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tlp_root = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_subtitulo = New System.Windows.Forms.Label()
        Me.lb_pie = New System.Windows.Forms.Label()
        Me.lb_hint_circuitos = New System.Windows.Forms.Label()
        Me.tlp_barra = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_fecha = New System.Windows.Forms.Label()
        Me.dtp_fecha_circuitos = New System.Windows.Forms.DateTimePicker()
        Me.lb_circuito = New System.Windows.Forms.Label()
        Me.lb_circuito_ficha = New System.Windows.Forms.Label()
        Me.ck_circ_area = New System.Windows.Forms.CheckBox()
        Me.split_medio = New System.Windows.Forms.SplitContainer()
        Me.tlp_zona_sup = New System.Windows.Forms.TableLayoutPanel()
        Me.split_superior = New System.Windows.Forms.SplitContainer()
        Me.tlp_seleccion = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_ubicacion = New System.Windows.Forms.GroupBox()
        Me.gb_circuitos = New System.Windows.Forms.GroupBox()
        Me.tab_circuito = New System.Windows.Forms.TabControl()
        Me.tp_circuito = New System.Windows.Forms.TabPage()
        Me.tlp_tab_circuito = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_p_hidraulica = New System.Windows.Forms.GroupBox()
        Me.gb_fechas = New System.Windows.Forms.GroupBox()
        Me.gb_entrega_cliente = New System.Windows.Forms.GroupBox()
        Me.tp_isometricos = New System.Windows.Forms.TabPage()
        Me.tlp_tab_isometricos = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_configurar = New System.Windows.Forms.GroupBox()
        Me.gb_isometricos = New System.Windows.Forms.GroupBox()
        Me.gb_huerfanas = New System.Windows.Forms.GroupBox()
        Me.tp_faltas = New System.Windows.Forms.TabPage()
        Me.gb_faltas = New System.Windows.Forms.GroupBox()
        Me.tp_ddcc = New System.Windows.Forms.TabPage()
        Me.tlp_tab_ddcc = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_ddcc_lista = New System.Windows.Forms.GroupBox()
        Me.gb_ddcc_acciones = New System.Windows.Forms.GroupBox()
        Me.gb_ddcc_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_documentacion = New System.Windows.Forms.GroupBox()
        Me.tp_dosier_config = New System.Windows.Forms.TabPage()
        Me.gb_dosier_config = New System.Windows.Forms.GroupBox()
        Me.split_inferior = New System.Windows.Forms.SplitContainer()
        Me.tab_resumen = New System.Windows.Forms.TabControl()
        Me.tp_resumen_global = New System.Windows.Forms.TabPage()
        Me.tp_resumen_circuito = New System.Windows.Forms.TabPage()
        Me.gb_datos_circuitos = New System.Windows.Forms.GroupBox()
        Me.tlp_root.SuspendLayout()
        Me.tlp_barra.SuspendLayout()
        CType(Me.split_medio, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.split_medio.Panel1.SuspendLayout()
        Me.split_medio.Panel2.SuspendLayout()
        Me.split_medio.SuspendLayout()
        Me.tlp_zona_sup.SuspendLayout()
        CType(Me.split_superior, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.split_superior.Panel1.SuspendLayout()
        Me.split_superior.Panel2.SuspendLayout()
        Me.split_superior.SuspendLayout()
        Me.tlp_seleccion.SuspendLayout()
        Me.tab_circuito.SuspendLayout()
        Me.tp_circuito.SuspendLayout()
        Me.tlp_tab_circuito.SuspendLayout()
        Me.tp_isometricos.SuspendLayout()
        Me.tlp_tab_isometricos.SuspendLayout()
        Me.tp_faltas.SuspendLayout()
        Me.tp_ddcc.SuspendLayout()
        Me.tlp_tab_ddcc.SuspendLayout()
        Me.tp_dosier_config.SuspendLayout()
        CType(Me.split_inferior, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.split_inferior.Panel1.SuspendLayout()
        Me.split_inferior.Panel2.SuspendLayout()
        Me.split_inferior.SuspendLayout()
        Me.tab_resumen.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_root
        '
        Me.tlp_root.ColumnCount = 1
        Me.tlp_root.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_root.Controls.Add(Me.lb_subtitulo, 0, 0)
        Me.tlp_root.Controls.Add(Me.tlp_barra, 0, 1)
        Me.tlp_root.Controls.Add(Me.split_medio, 0, 2)
        Me.tlp_root.Controls.Add(Me.lb_pie, 0, 3)
        Me.tlp_root.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_root.Location = New System.Drawing.Point(0, 0)
        Me.tlp_root.Name = "tlp_root"
        Me.tlp_root.RowCount = 4
        Me.tlp_root.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlp_root.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 44.0!))
        Me.tlp_root.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_root.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlp_root.Size = New System.Drawing.Size(1488, 595)
        Me.tlp_root.TabIndex = 0
        '
        'lb_subtitulo
        '
        Me.lb_subtitulo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_subtitulo.Location = New System.Drawing.Point(3, 0)
        Me.lb_subtitulo.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lb_subtitulo.Name = "lb_subtitulo"
        Me.lb_subtitulo.Size = New System.Drawing.Size(1482, 26)
        Me.lb_subtitulo.TabIndex = 0
        Me.lb_subtitulo.Text = "Cargando circuitos..."
        Me.lb_subtitulo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lb_pie
        '
        Me.lb_pie.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_pie.Location = New System.Drawing.Point(0, 569)
        Me.lb_pie.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_pie.Name = "lb_pie"
        Me.lb_pie.Size = New System.Drawing.Size(1488, 26)
        Me.lb_pie.TabIndex = 3
        Me.lb_pie.Text = "Resumen · seleccione un circuito"
        Me.lb_pie.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tlp_barra
        '
        Me.tlp_barra.ColumnCount = 5
        Me.tlp_barra.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 55.0!))
        Me.tlp_barra.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150.0!))
        Me.tlp_barra.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.AutoSize))
        Me.tlp_barra.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_barra.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 150.0!))
        Me.tlp_barra.Controls.Add(Me.lb_fecha, 0, 0)
        Me.tlp_barra.Controls.Add(Me.dtp_fecha_circuitos, 1, 0)
        Me.tlp_barra.Controls.Add(Me.lb_circuito, 2, 0)
        Me.tlp_barra.Controls.Add(Me.lb_circuito_ficha, 3, 0)
        Me.tlp_barra.Controls.Add(Me.ck_circ_area, 4, 0)
        Me.tlp_barra.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_barra.Location = New System.Drawing.Point(0, 0)
        Me.tlp_barra.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_barra.Name = "tlp_barra"
        Me.tlp_barra.Padding = New System.Windows.Forms.Padding(6, 0, 6, 0)
        Me.tlp_barra.RowCount = 1
        Me.tlp_barra.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_barra.Size = New System.Drawing.Size(1488, 44)
        Me.tlp_barra.TabIndex = 0
        '
        'lb_fecha
        '
        Me.lb_fecha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha.Location = New System.Drawing.Point(9, 0)
        Me.lb_fecha.Name = "lb_fecha"
        Me.lb_fecha.Size = New System.Drawing.Size(49, 38)
        Me.lb_fecha.TabIndex = 0
        Me.lb_fecha.Text = "Fecha"
        Me.lb_fecha.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dtp_fecha_circuitos
        '
        Me.dtp_fecha_circuitos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_fecha_circuitos.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_fecha_circuitos.Location = New System.Drawing.Point(64, 3)
        Me.dtp_fecha_circuitos.Name = "dtp_fecha_circuitos"
        Me.dtp_fecha_circuitos.Size = New System.Drawing.Size(144, 20)
        Me.dtp_fecha_circuitos.TabIndex = 1
        '
        'lb_circuito
        '
        Me.lb_circuito.AutoSize = True
        Me.lb_circuito.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_circuito.Location = New System.Drawing.Point(214, 0)
        Me.lb_circuito.Name = "lb_circuito"
        Me.lb_circuito.Size = New System.Drawing.Size(160, 44)
        Me.lb_circuito.TabIndex = 2
        Me.lb_circuito.Text = "Sin circuito seleccionado"
        Me.lb_circuito.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lb_circuito_ficha
        '
        Me.lb_circuito_ficha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_circuito_ficha.Location = New System.Drawing.Point(380, 0)
        Me.lb_circuito_ficha.Margin = New System.Windows.Forms.Padding(12, 0, 3, 0)
        Me.lb_circuito_ficha.Name = "lb_circuito_ficha"
        Me.lb_circuito_ficha.Size = New System.Drawing.Size(940, 44)
        Me.lb_circuito_ficha.TabIndex = 4
        Me.lb_circuito_ficha.Text = ""
        Me.lb_circuito_ficha.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ck_circ_area
        '
        Me.ck_circ_area.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ck_circ_area.Location = New System.Drawing.Point(1335, 3)
        Me.ck_circ_area.Name = "ck_circ_area"
        Me.ck_circ_area.Size = New System.Drawing.Size(144, 32)
        Me.ck_circ_area.TabIndex = 3
        Me.ck_circ_area.Text = "Circuito-Area"
        Me.ck_circ_area.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ck_circ_area.UseVisualStyleBackColor = True
        '
        'split_medio
        '
        Me.split_medio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.split_medio.Location = New System.Drawing.Point(0, 38)
        Me.split_medio.Margin = New System.Windows.Forms.Padding(0)
        Me.split_medio.Name = "split_medio"
        Me.split_medio.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'split_medio.Panel1
        '
        Me.split_medio.Panel1.Controls.Add(Me.tlp_zona_sup)
        Me.split_medio.Panel1MinSize = 200
        '
        'split_medio.Panel2
        '
        Me.split_medio.Panel2.Controls.Add(Me.split_inferior)
        Me.split_medio.Panel2MinSize = 150
        Me.split_medio.Size = New System.Drawing.Size(1488, 557)
        Me.split_medio.SplitterDistance = 290
        Me.split_medio.SplitterWidth = 6
        Me.split_medio.TabIndex = 1
        '
        'tlp_zona_sup
        '
        Me.tlp_zona_sup.ColumnCount = 1
        Me.tlp_zona_sup.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_zona_sup.Controls.Add(Me.split_superior, 0, 0)
        Me.tlp_zona_sup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_zona_sup.Location = New System.Drawing.Point(0, 0)
        Me.tlp_zona_sup.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_zona_sup.Name = "tlp_zona_sup"
        Me.tlp_zona_sup.RowCount = 1
        Me.tlp_zona_sup.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_zona_sup.Size = New System.Drawing.Size(1488, 290)
        Me.tlp_zona_sup.TabIndex = 0
        '
        'split_superior
        '
        Me.split_superior.Dock = System.Windows.Forms.DockStyle.Fill
        Me.split_superior.Location = New System.Drawing.Point(0, 0)
        Me.split_superior.Margin = New System.Windows.Forms.Padding(0)
        Me.split_superior.Name = "split_superior"
        '
        'split_superior.Panel1
        '
        Me.split_superior.Panel1.Controls.Add(Me.tlp_seleccion)
        Me.split_superior.Panel1MinSize = 240
        '
        'split_superior.Panel2
        '
        Me.split_superior.Panel2.Controls.Add(Me.tab_circuito)
        Me.split_superior.Panel2MinSize = 500
        Me.split_superior.Size = New System.Drawing.Size(1488, 290)
        Me.split_superior.SplitterDistance = 300
        Me.split_superior.SplitterWidth = 6
        Me.split_superior.TabIndex = 0
        '
        'tlp_seleccion
        '
        Me.tlp_seleccion.ColumnCount = 1
        Me.tlp_seleccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_seleccion.Controls.Add(Me.gb_ubicacion, 0, 0)
        Me.tlp_seleccion.Controls.Add(Me.gb_circuitos, 0, 1)
        Me.tlp_seleccion.Controls.Add(Me.lb_hint_circuitos, 0, 2)
        Me.tlp_seleccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_seleccion.Location = New System.Drawing.Point(0, 0)
        Me.tlp_seleccion.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_seleccion.Name = "tlp_seleccion"
        Me.tlp_seleccion.RowCount = 3
        Me.tlp_seleccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 128.0!))
        Me.tlp_seleccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_seleccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.tlp_seleccion.Size = New System.Drawing.Size(300, 260)
        Me.tlp_seleccion.TabIndex = 0
        '
        'lb_hint_circuitos
        '
        Me.lb_hint_circuitos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_hint_circuitos.Location = New System.Drawing.Point(3, 242)
        Me.lb_hint_circuitos.Margin = New System.Windows.Forms.Padding(3, 0, 3, 0)
        Me.lb_hint_circuitos.Name = "lb_hint_circuitos"
        Me.lb_hint_circuitos.Size = New System.Drawing.Size(294, 18)
        Me.lb_hint_circuitos.TabIndex = 2
        Me.lb_hint_circuitos.Text = "Nombre: ver circuito · casilla: incluir en las acciones"
        Me.lb_hint_circuitos.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'gb_ubicacion
        '
        Me.gb_ubicacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ubicacion.Location = New System.Drawing.Point(3, 3)
        Me.gb_ubicacion.Name = "gb_ubicacion"
        Me.gb_ubicacion.Size = New System.Drawing.Size(294, 134)
        Me.gb_ubicacion.TabIndex = 0
        Me.gb_ubicacion.TabStop = False
        Me.gb_ubicacion.Text = "Ubicacion del circuito"
        '
        'gb_circuitos
        '
        Me.gb_circuitos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_circuitos.Location = New System.Drawing.Point(3, 143)
        Me.gb_circuitos.Name = "gb_circuitos"
        Me.gb_circuitos.Size = New System.Drawing.Size(294, 114)
        Me.gb_circuitos.TabIndex = 1
        Me.gb_circuitos.TabStop = False
        Me.gb_circuitos.Text = "Circuitos"
        '
        'tab_circuito
        '
        Me.tab_circuito.Controls.Add(Me.tp_circuito)
        Me.tab_circuito.Controls.Add(Me.tp_isometricos)
        Me.tab_circuito.Controls.Add(Me.tp_faltas)
        Me.tab_circuito.Controls.Add(Me.tp_ddcc)
        Me.tab_circuito.Controls.Add(Me.tp_dosier_config)
        Me.tab_circuito.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tab_circuito.Location = New System.Drawing.Point(0, 0)
        Me.tab_circuito.Margin = New System.Windows.Forms.Padding(0)
        Me.tab_circuito.Name = "tab_circuito"
        Me.tab_circuito.SelectedIndex = 0
        Me.tab_circuito.Size = New System.Drawing.Size(1182, 260)
        Me.tab_circuito.TabIndex = 0
        '
        'tp_circuito
        '
        Me.tp_circuito.Controls.Add(Me.tlp_tab_circuito)
        Me.tp_circuito.Location = New System.Drawing.Point(4, 22)
        Me.tp_circuito.Name = "tp_circuito"
        Me.tp_circuito.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_circuito.Size = New System.Drawing.Size(1174, 234)
        Me.tp_circuito.TabIndex = 0
        Me.tp_circuito.Text = "Circuito"
        Me.tp_circuito.UseVisualStyleBackColor = True
        '
        'tlp_tab_circuito
        '
        Me.tlp_tab_circuito.ColumnCount = 3
        Me.tlp_tab_circuito.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 36.0!))
        Me.tlp_tab_circuito.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 30.0!))
        Me.tlp_tab_circuito.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 34.0!))
        Me.tlp_tab_circuito.Controls.Add(Me.gb_p_hidraulica, 0, 0)
        Me.tlp_tab_circuito.Controls.Add(Me.gb_fechas, 1, 0)
        Me.tlp_tab_circuito.Controls.Add(Me.gb_entrega_cliente, 2, 0)
        Me.tlp_tab_circuito.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_tab_circuito.Location = New System.Drawing.Point(3, 3)
        Me.tlp_tab_circuito.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_tab_circuito.Name = "tlp_tab_circuito"
        Me.tlp_tab_circuito.RowCount = 1
        Me.tlp_tab_circuito.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_tab_circuito.Size = New System.Drawing.Size(1168, 228)
        Me.tlp_tab_circuito.TabIndex = 0
        '
        'gb_p_hidraulica
        '
        Me.gb_p_hidraulica.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_p_hidraulica.Location = New System.Drawing.Point(3, 3)
        Me.gb_p_hidraulica.Name = "gb_p_hidraulica"
        Me.gb_p_hidraulica.Size = New System.Drawing.Size(460, 222)
        Me.gb_p_hidraulica.TabIndex = 0
        Me.gb_p_hidraulica.TabStop = False
        Me.gb_p_hidraulica.Text = "Definicion del circuito"
        '
        'gb_fechas
        '
        Me.gb_fechas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_fechas.Location = New System.Drawing.Point(469, 3)
        Me.gb_fechas.Name = "gb_fechas"
        Me.gb_fechas.Size = New System.Drawing.Size(309, 222)
        Me.gb_fechas.TabIndex = 1
        Me.gb_fechas.TabStop = False
        Me.gb_fechas.Text = "Fechas de control"
        '
        'gb_entrega_cliente
        '
        Me.gb_entrega_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_entrega_cliente.Location = New System.Drawing.Point(784, 3)
        Me.gb_entrega_cliente.Name = "gb_entrega_cliente"
        Me.gb_entrega_cliente.Size = New System.Drawing.Size(381, 222)
        Me.gb_entrega_cliente.TabIndex = 2
        Me.gb_entrega_cliente.TabStop = False
        Me.gb_entrega_cliente.Text = "Notas y actividad"
        '
        'tp_isometricos
        '
        Me.tp_isometricos.Controls.Add(Me.tlp_tab_isometricos)
        Me.tp_isometricos.Location = New System.Drawing.Point(4, 22)
        Me.tp_isometricos.Name = "tp_isometricos"
        Me.tp_isometricos.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_isometricos.Size = New System.Drawing.Size(1174, 234)
        Me.tp_isometricos.TabIndex = 1
        Me.tp_isometricos.Text = "Isométricos"
        Me.tp_isometricos.UseVisualStyleBackColor = True
        '
        'tlp_tab_isometricos
        '
        Me.tlp_tab_isometricos.ColumnCount = 3
        Me.tlp_tab_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 29.0!))
        Me.tlp_tab_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 42.0!))
        Me.tlp_tab_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 29.0!))
        Me.tlp_tab_isometricos.Controls.Add(Me.gb_isometricos, 0, 0)
        Me.tlp_tab_isometricos.Controls.Add(Me.gb_configurar, 1, 0)
        Me.tlp_tab_isometricos.Controls.Add(Me.gb_huerfanas, 2, 0)
        Me.tlp_tab_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_tab_isometricos.Location = New System.Drawing.Point(3, 3)
        Me.tlp_tab_isometricos.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_tab_isometricos.Name = "tlp_tab_isometricos"
        Me.tlp_tab_isometricos.RowCount = 1
        Me.tlp_tab_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_tab_isometricos.Size = New System.Drawing.Size(1168, 228)
        Me.tlp_tab_isometricos.TabIndex = 0
        '
        'gb_isometricos
        '
        Me.gb_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_isometricos.Location = New System.Drawing.Point(0, 0)
        Me.gb_isometricos.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.gb_isometricos.Name = "gb_isometricos"
        Me.gb_isometricos.Size = New System.Drawing.Size(335, 228)
        Me.gb_isometricos.TabIndex = 0
        Me.gb_isometricos.TabStop = False
        Me.gb_isometricos.Text = "Isométricos del circuito"
        '
        'gb_configurar
        '
        Me.gb_configurar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_configurar.Location = New System.Drawing.Point(338, 0)
        Me.gb_configurar.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.gb_configurar.Name = "gb_configurar"
        Me.gb_configurar.Size = New System.Drawing.Size(487, 228)
        Me.gb_configurar.TabIndex = 1
        Me.gb_configurar.TabStop = False
        Me.gb_configurar.Text = "Añadir y quitar alcance del circuito"
        '
        'gb_huerfanas
        '
        Me.gb_huerfanas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_huerfanas.Location = New System.Drawing.Point(828, 0)
        Me.gb_huerfanas.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_huerfanas.Name = "gb_huerfanas"
        Me.gb_huerfanas.Size = New System.Drawing.Size(340, 228)
        Me.gb_huerfanas.TabIndex = 2
        Me.gb_huerfanas.TabStop = False
        Me.gb_huerfanas.Text = "Uniones sin circuito"
        '
        'tp_faltas
        '
        Me.tp_faltas.Controls.Add(Me.gb_faltas)
        Me.tp_faltas.Location = New System.Drawing.Point(4, 22)
        Me.tp_faltas.Name = "tp_faltas"
        Me.tp_faltas.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_faltas.Size = New System.Drawing.Size(1174, 234)
        Me.tp_faltas.TabIndex = 2
        Me.tp_faltas.Text = "Faltas"
        Me.tp_faltas.UseVisualStyleBackColor = True
        '
        'gb_faltas
        '
        Me.gb_faltas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_faltas.Location = New System.Drawing.Point(3, 3)
        Me.gb_faltas.Name = "gb_faltas"
        Me.gb_faltas.Size = New System.Drawing.Size(1168, 228)
        Me.gb_faltas.TabIndex = 0
        Me.gb_faltas.TabStop = False
        Me.gb_faltas.Text = ""
        '
        'tp_ddcc
        '
        Me.tp_ddcc.Controls.Add(Me.tlp_tab_ddcc)
        Me.tp_ddcc.Location = New System.Drawing.Point(4, 22)
        Me.tp_ddcc.Name = "tp_ddcc"
        Me.tp_ddcc.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_ddcc.Size = New System.Drawing.Size(1174, 234)
        Me.tp_ddcc.TabIndex = 3
        Me.tp_ddcc.Text = "Discos ciegos"
        Me.tp_ddcc.UseVisualStyleBackColor = True
        '
        'tlp_tab_ddcc
        '
        Me.tlp_tab_ddcc.ColumnCount = 3
        Me.tlp_tab_ddcc.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 32.0!))
        Me.tlp_tab_ddcc.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 28.0!))
        Me.tlp_tab_ddcc.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, AltoFilaBotones))
        Me.tlp_tab_ddcc.Controls.Add(Me.gb_ddcc_lista, 0, 0)
        Me.tlp_tab_ddcc.Controls.Add(Me.gb_ddcc_acciones, 1, 0)
        Me.tlp_tab_ddcc.Controls.Add(Me.gb_ddcc_uniones, 2, 0)
        Me.tlp_tab_ddcc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_tab_ddcc.Location = New System.Drawing.Point(3, 3)
        Me.tlp_tab_ddcc.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_tab_ddcc.Name = "tlp_tab_ddcc"
        Me.tlp_tab_ddcc.RowCount = 1
        Me.tlp_tab_ddcc.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_tab_ddcc.Size = New System.Drawing.Size(1168, 228)
        Me.tlp_tab_ddcc.TabIndex = 0
        '
        'gb_ddcc_lista
        '
        Me.gb_ddcc_lista.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ddcc_lista.Location = New System.Drawing.Point(0, 0)
        Me.gb_ddcc_lista.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.gb_ddcc_lista.Name = "gb_ddcc_lista"
        Me.gb_ddcc_lista.Size = New System.Drawing.Size(370, 228)
        Me.gb_ddcc_lista.TabIndex = 0
        Me.gb_ddcc_lista.TabStop = False
        Me.gb_ddcc_lista.Text = "Discos ciegos del circuito"
        '
        'gb_ddcc_acciones
        '
        Me.gb_ddcc_acciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ddcc_acciones.Location = New System.Drawing.Point(373, 0)
        Me.gb_ddcc_acciones.Margin = New System.Windows.Forms.Padding(0, 0, 3, 0)
        Me.gb_ddcc_acciones.Name = "gb_ddcc_acciones"
        Me.gb_ddcc_acciones.Size = New System.Drawing.Size(323, 228)
        Me.gb_ddcc_acciones.TabIndex = 1
        Me.gb_ddcc_acciones.TabStop = False
        Me.gb_ddcc_acciones.Text = "Añadir, quitar y vincular"
        '
        'gb_ddcc_uniones
        '
        Me.gb_ddcc_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ddcc_uniones.Location = New System.Drawing.Point(699, 0)
        Me.gb_ddcc_uniones.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_ddcc_uniones.Name = "gb_ddcc_uniones"
        Me.gb_ddcc_uniones.Size = New System.Drawing.Size(469, 228)
        Me.gb_ddcc_uniones.TabIndex = 2
        Me.gb_ddcc_uniones.TabStop = False
        Me.gb_ddcc_uniones.Text = "Uniones bridadas del circuito"
        '
        'gb_documentacion
        '
        Me.gb_documentacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_documentacion.Location = New System.Drawing.Point(0, 0)
        Me.gb_documentacion.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_documentacion.Name = "gb_documentacion"
        Me.gb_documentacion.Size = New System.Drawing.Size(1168, 52)
        Me.gb_documentacion.TabIndex = 0
        Me.gb_documentacion.TabStop = False
        Me.gb_documentacion.Text = "Documentación"
        '
        'tp_dosier_config
        '
        Me.tp_dosier_config.Controls.Add(Me.gb_dosier_config)
        Me.tp_dosier_config.Location = New System.Drawing.Point(4, 22)
        Me.tp_dosier_config.Name = "tp_dosier_config"
        Me.tp_dosier_config.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_dosier_config.Size = New System.Drawing.Size(1174, 234)
        Me.tp_dosier_config.TabIndex = 4
        Me.tp_dosier_config.Text = "Configuración y Documentación"
        Me.tp_dosier_config.UseVisualStyleBackColor = True
        '
        'gb_dosier_config
        '
        Me.gb_dosier_config.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_dosier_config.Location = New System.Drawing.Point(3, 3)
        Me.gb_dosier_config.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_dosier_config.Name = "gb_dosier_config"
        Me.gb_dosier_config.Size = New System.Drawing.Size(1168, 228)
        Me.gb_dosier_config.TabIndex = 0
        Me.gb_dosier_config.TabStop = False
        Me.gb_dosier_config.Text = ""
        '
        'split_inferior
        '
        Me.split_inferior.Dock = System.Windows.Forms.DockStyle.Fill
        Me.split_inferior.Location = New System.Drawing.Point(0, 0)
        Me.split_inferior.Margin = New System.Windows.Forms.Padding(0)
        Me.split_inferior.Name = "split_inferior"
        '
        'split_inferior.Panel1
        '
        Me.split_inferior.Panel1.Controls.Add(Me.tab_resumen)
        Me.split_inferior.Panel1MinSize = 240
        '
        'split_inferior.Panel2
        '
        Me.split_inferior.Panel2.Controls.Add(Me.gb_datos_circuitos)
        Me.split_inferior.Panel2MinSize = 400
        Me.split_inferior.Size = New System.Drawing.Size(1488, 231)
        Me.split_inferior.SplitterDistance = 300
        Me.split_inferior.SplitterWidth = 6
        Me.split_inferior.TabIndex = 0
        '
        'tab_resumen
        '
        Me.tab_resumen.Controls.Add(Me.tp_resumen_global)
        Me.tab_resumen.Controls.Add(Me.tp_resumen_circuito)
        Me.tab_resumen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tab_resumen.Location = New System.Drawing.Point(0, 0)
        Me.tab_resumen.Margin = New System.Windows.Forms.Padding(0)
        Me.tab_resumen.Name = "tab_resumen"
        Me.tab_resumen.SelectedIndex = 0
        Me.tab_resumen.Size = New System.Drawing.Size(300, 231)
        Me.tab_resumen.TabIndex = 0
        '
        'tp_resumen_global
        '
        Me.tp_resumen_global.Location = New System.Drawing.Point(4, 22)
        Me.tp_resumen_global.Name = "tp_resumen_global"
        Me.tp_resumen_global.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_resumen_global.Size = New System.Drawing.Size(292, 205)
        Me.tp_resumen_global.TabIndex = 0
        Me.tp_resumen_global.Text = "Resumen global"
        Me.tp_resumen_global.UseVisualStyleBackColor = True
        '
        'tp_resumen_circuito
        '
        Me.tp_resumen_circuito.Location = New System.Drawing.Point(4, 22)
        Me.tp_resumen_circuito.Name = "tp_resumen_circuito"
        Me.tp_resumen_circuito.Padding = New System.Windows.Forms.Padding(3)
        Me.tp_resumen_circuito.Size = New System.Drawing.Size(292, 205)
        Me.tp_resumen_circuito.TabIndex = 1
        Me.tp_resumen_circuito.Text = "Circuito"
        Me.tp_resumen_circuito.UseVisualStyleBackColor = True
        '
        'gb_datos_circuitos
        '
        Me.gb_datos_circuitos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_circuitos.Location = New System.Drawing.Point(0, 0)
        Me.gb_datos_circuitos.Name = "gb_datos_circuitos"
        Me.gb_datos_circuitos.Size = New System.Drawing.Size(1182, 231)
        Me.gb_datos_circuitos.TabIndex = 0
        Me.gb_datos_circuitos.TabStop = False
        Me.gb_datos_circuitos.Text = "Datos Circuitos"
        '
        'Gestion_Circuitos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1488, 595)
        Me.Controls.Add(Me.tlp_root)
        Me.Name = "Gestion_Circuitos"
        Me.Text = "Gestion_Circuitos"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_root.ResumeLayout(False)
        Me.tlp_barra.ResumeLayout(False)
        Me.split_medio.Panel1.ResumeLayout(False)
        Me.split_medio.Panel2.ResumeLayout(False)
        CType(Me.split_medio, System.ComponentModel.ISupportInitialize).EndInit()
        Me.split_medio.ResumeLayout(False)
        Me.tlp_zona_sup.ResumeLayout(False)
        Me.split_superior.Panel1.ResumeLayout(False)
        Me.split_superior.Panel2.ResumeLayout(False)
        CType(Me.split_superior, System.ComponentModel.ISupportInitialize).EndInit()
        Me.split_superior.ResumeLayout(False)
        Me.tlp_seleccion.ResumeLayout(False)
        Me.tab_circuito.ResumeLayout(False)
        Me.tp_circuito.ResumeLayout(False)
        Me.tlp_tab_circuito.ResumeLayout(False)
        Me.tp_isometricos.ResumeLayout(False)
        Me.tlp_tab_isometricos.ResumeLayout(False)
        Me.tp_faltas.ResumeLayout(False)
        Me.tp_ddcc.ResumeLayout(False)
        Me.tlp_tab_ddcc.ResumeLayout(False)
        Me.tp_dosier_config.ResumeLayout(False)
        Me.split_inferior.Panel1.ResumeLayout(False)
        Me.split_inferior.Panel2.ResumeLayout(False)
        CType(Me.split_inferior, System.ComponentModel.ISupportInitialize).EndInit()
        Me.split_inferior.ResumeLayout(False)
        Me.tab_resumen.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
