Partial Class Formato_tnp
    Inherits System.Windows.Forms.Form

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Formato_tnp))
        Me.tlp_formato_tnp = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_imprimir = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_imprimir_excel = New System.Windows.Forms.Button()
        Me.bt_imprimir_pdf = New System.Windows.Forms.Button()
        Me.gb_estado_tnp = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_cliente_aceptado = New System.Windows.Forms.Button()
        Me.bt_cliente_firmado = New System.Windows.Forms.Button()
        Me.bt_cliente_rechazado = New System.Windows.Forms.Button()
        Me.tlp_lineas = New System.Windows.Forms.TableLayoutPanel()
        Me.tlp_instrucciones = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_instrucciones2 = New System.Windows.Forms.Label()
        Me.lb_instrucciones3 = New System.Windows.Forms.Label()
        Me.lb_instrucciones4 = New System.Windows.Forms.Label()
        Me.lb_instrucciones_5 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.tlp_justificacion = New System.Windows.Forms.TableLayoutPanel()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.tb_justificacion = New System.Windows.Forms.TextBox()
        Me.tlp_resumen = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_no_tocar = New System.Windows.Forms.Label()
        Me.tlp_firmas = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_fecha_firma_jefeparada = New System.Windows.Forms.Label()
        Me.lb_fecha_firma_tecnico = New System.Windows.Forms.Label()
        Me.lb_fecha_firma_supervisor = New System.Windows.Forms.Label()
        Me.tb_firma_jefeparada = New System.Windows.Forms.TextBox()
        Me.tb_firma_tecnico = New System.Windows.Forms.TextBox()
        Me.tb_firma_supervisor = New System.Windows.Forms.TextBox()
        Me.lb_jefe_parada = New System.Windows.Forms.Label()
        Me.lb_tecnico = New System.Windows.Forms.Label()
        Me.lb_supervisor = New System.Windows.Forms.Label()
        Me.lb_firmas = New System.Windows.Forms.Label()
        Me.tlp_importes = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_total_importe = New System.Windows.Forms.TextBox()
        Me.tb_precios_unitarios = New System.Windows.Forms.TextBox()
        Me.tb_medios_elevacion = New System.Windows.Forms.TextBox()
        Me.tb_materiales = New System.Windows.Forms.TextBox()
        Me.tb_horas = New System.Windows.Forms.TextBox()
        Me.lb_horas_trabajo = New System.Windows.Forms.Label()
        Me.lb_total_importe = New System.Windows.Forms.Label()
        Me.lb_precios_unitarios = New System.Windows.Forms.Label()
        Me.lb_medios_elevacion = New System.Windows.Forms.Label()
        Me.lb_materiales = New System.Windows.Forms.Label()
        Me.lb_titulo_importes = New System.Windows.Forms.Label()
        Me.lb_titulo_horas = New System.Windows.Forms.Label()
        Me.tlp_encabezado_lineas = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_importe = New System.Windows.Forms.Label()
        Me.lb_precio_unitario = New System.Windows.Forms.Label()
        Me.lb_cantidad = New System.Windows.Forms.Label()
        Me.lb_ud = New System.Windows.Forms.Label()
        Me.lb_denominacion = New System.Windows.Forms.Label()
        Me.lb_desglose = New System.Windows.Forms.Label()
        Me.lb_linea = New System.Windows.Forms.Label()
        Me.tlp_descripcion = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_descripcion = New System.Windows.Forms.TextBox()
        Me.lb_descripcion = New System.Windows.Forms.Label()
        Me.tlp_contrato = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_ot_tnp = New System.Windows.Forms.TextBox()
        Me.tb_contratista = New System.Windows.Forms.TextBox()
        Me.tb_contrato = New System.Windows.Forms.TextBox()
        Me.lb_ot = New System.Windows.Forms.Label()
        Me.lb_contratista = New System.Windows.Forms.Label()
        Me.lb_contrato = New System.Windows.Forms.Label()
        Me.ptb_logo_norravex = New System.Windows.Forms.PictureBox()
        Me.bt_titulo = New System.Windows.Forms.Button()
        Me.tlp_num_tnp = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_fecha_trabaj = New System.Windows.Forms.TextBox()
        Me.lb_fecha = New System.Windows.Forms.Label()
        Me.lb_num_tnp = New System.Windows.Forms.Label()
        Me.tb_num_tnp = New System.Windows.Forms.TextBox()
        Me.gb_clasificacion = New System.Windows.Forms.GroupBox()
        Me.RadioButton20 = New System.Windows.Forms.RadioButton()
        Me.RadioButton19 = New System.Windows.Forms.RadioButton()
        Me.RadioButton21 = New System.Windows.Forms.RadioButton()
        Me.bt_guardar_tnp = New System.Windows.Forms.Button()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.linea = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.denominacion = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.unidad = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cantidad = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.precio_unitario = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.importe = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.id_linea = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.id_clasif_linea = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.tlp_formato_tnp.SuspendLayout()
        Me.gb_imprimir.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.gb_estado_tnp.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.tlp_instrucciones.SuspendLayout()
        Me.tlp_justificacion.SuspendLayout()
        Me.tlp_resumen.SuspendLayout()
        Me.tlp_firmas.SuspendLayout()
        Me.tlp_importes.SuspendLayout()
        Me.tlp_encabezado_lineas.SuspendLayout()
        Me.tlp_descripcion.SuspendLayout()
        Me.tlp_contrato.SuspendLayout()
        CType(Me.ptb_logo_norravex, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlp_num_tnp.SuspendLayout()
        Me.gb_clasificacion.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tlp_formato_tnp
        '
        Me.tlp_formato_tnp.ColumnCount = 20
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.Controls.Add(Me.gb_imprimir, 8, 0)
        Me.tlp_formato_tnp.Controls.Add(Me.gb_estado_tnp, 9, 0)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_lineas, 10, 2)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_instrucciones, 10, 23)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_justificacion, 10, 20)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_resumen, 10, 18)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_firmas, 10, 14)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_importes, 10, 11)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_encabezado_lineas, 10, 5)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_descripcion, 10, 3)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_contrato, 16, 1)
        Me.tlp_formato_tnp.Controls.Add(Me.ptb_logo_norravex, 10, 0)
        Me.tlp_formato_tnp.Controls.Add(Me.bt_titulo, 13, 0)
        Me.tlp_formato_tnp.Controls.Add(Me.tlp_num_tnp, 10, 1)
        Me.tlp_formato_tnp.Controls.Add(Me.gb_clasificacion, 9, 6)
        Me.tlp_formato_tnp.Controls.Add(Me.bt_guardar_tnp, 7, 0)
        Me.tlp_formato_tnp.Controls.Add(Me.DataGridView1, 10, 6)
        Me.tlp_formato_tnp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_formato_tnp.Location = New System.Drawing.Point(0, 0)
        Me.tlp_formato_tnp.Name = "tlp_formato_tnp"
        Me.tlp_formato_tnp.Padding = New System.Windows.Forms.Padding(2)
        Me.tlp_formato_tnp.RowCount = 26
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_formato_tnp.Size = New System.Drawing.Size(1395, 679)
        Me.tlp_formato_tnp.TabIndex = 0
        '
        'gb_imprimir
        '
        Me.gb_imprimir.Controls.Add(Me.TableLayoutPanel3)
        Me.gb_imprimir.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_imprimir.Location = New System.Drawing.Point(669, 5)
        Me.gb_imprimir.Name = "gb_imprimir"
        Me.tlp_formato_tnp.SetRowSpan(Me.gb_imprimir, 6)
        Me.gb_imprimir.Size = New System.Drawing.Size(77, 150)
        Me.gb_imprimir.TabIndex = 23
        Me.gb_imprimir.TabStop = False
        Me.gb_imprimir.Text = "Imprimir"
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 1
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.bt_imprimir_excel, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.bt_imprimir_pdf, 0, 1)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 3
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(71, 131)
        Me.TableLayoutPanel3.TabIndex = 0
        '
        'bt_imprimir_excel
        '
        Me.bt_imprimir_excel.BackgroundImage = Global.JalnoVio.My.Resources.Resources.excel
        Me.bt_imprimir_excel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_imprimir_excel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_imprimir_excel.Location = New System.Drawing.Point(3, 3)
        Me.bt_imprimir_excel.Name = "bt_imprimir_excel"
        Me.bt_imprimir_excel.Size = New System.Drawing.Size(65, 37)
        Me.bt_imprimir_excel.TabIndex = 21
        Me.bt_imprimir_excel.UseVisualStyleBackColor = True
        '
        'bt_imprimir_pdf
        '
        Me.bt_imprimir_pdf.BackgroundImage = CType(resources.GetObject("bt_imprimir_pdf.BackgroundImage"), System.Drawing.Image)
        Me.bt_imprimir_pdf.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_imprimir_pdf.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_imprimir_pdf.Location = New System.Drawing.Point(3, 46)
        Me.bt_imprimir_pdf.Name = "bt_imprimir_pdf"
        Me.bt_imprimir_pdf.Size = New System.Drawing.Size(65, 37)
        Me.bt_imprimir_pdf.TabIndex = 19
        Me.bt_imprimir_pdf.UseVisualStyleBackColor = True
        '
        'gb_estado_tnp
        '
        Me.gb_estado_tnp.Controls.Add(Me.TableLayoutPanel2)
        Me.gb_estado_tnp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_estado_tnp.Location = New System.Drawing.Point(752, 5)
        Me.gb_estado_tnp.Name = "gb_estado_tnp"
        Me.tlp_formato_tnp.SetRowSpan(Me.gb_estado_tnp, 6)
        Me.gb_estado_tnp.Size = New System.Drawing.Size(77, 150)
        Me.gb_estado_tnp.TabIndex = 22
        Me.gb_estado_tnp.TabStop = False
        Me.gb_estado_tnp.Text = "Estado Tnp"
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.bt_cliente_aceptado, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.bt_cliente_firmado, 0, 2)
        Me.TableLayoutPanel2.Controls.Add(Me.bt_cliente_rechazado, 0, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 3
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(71, 131)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'bt_cliente_aceptado
        '
        Me.bt_cliente_aceptado.BackgroundImage = Global.JalnoVio.My.Resources.Resources.checkverde
        Me.bt_cliente_aceptado.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_cliente_aceptado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cliente_aceptado.Location = New System.Drawing.Point(3, 3)
        Me.bt_cliente_aceptado.Name = "bt_cliente_aceptado"
        Me.bt_cliente_aceptado.Size = New System.Drawing.Size(65, 37)
        Me.bt_cliente_aceptado.TabIndex = 21
        Me.bt_cliente_aceptado.UseVisualStyleBackColor = True
        '
        'bt_cliente_firmado
        '
        Me.bt_cliente_firmado.BackgroundImage = CType(resources.GetObject("bt_cliente_firmado.BackgroundImage"), System.Drawing.Image)
        Me.bt_cliente_firmado.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_cliente_firmado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cliente_firmado.Location = New System.Drawing.Point(3, 89)
        Me.bt_cliente_firmado.Name = "bt_cliente_firmado"
        Me.bt_cliente_firmado.Size = New System.Drawing.Size(65, 39)
        Me.bt_cliente_firmado.TabIndex = 20
        Me.bt_cliente_firmado.UseVisualStyleBackColor = True
        '
        'bt_cliente_rechazado
        '
        Me.bt_cliente_rechazado.BackgroundImage = Global.JalnoVio.My.Resources.Resources.boton_0
        Me.bt_cliente_rechazado.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_cliente_rechazado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cliente_rechazado.Location = New System.Drawing.Point(3, 46)
        Me.bt_cliente_rechazado.Name = "bt_cliente_rechazado"
        Me.bt_cliente_rechazado.Size = New System.Drawing.Size(65, 37)
        Me.bt_cliente_rechazado.TabIndex = 19
        Me.bt_cliente_rechazado.UseVisualStyleBackColor = True
        '
        'tlp_lineas
        '
        Me.tlp_lineas.AutoScroll = True
        Me.tlp_lineas.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_lineas.ColumnCount = 6
        Me.tlp_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.0!))
        Me.tlp_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.tlp_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.0!))
        Me.tlp_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.0!))
        Me.tlp_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.tlp_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.tlp_lineas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_lineas.Location = New System.Drawing.Point(832, 54)
        Me.tlp_lineas.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_lineas.Name = "tlp_lineas"
        Me.tlp_lineas.RowCount = 10
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_lineas.Size = New System.Drawing.Size(55, 26)
        Me.tlp_lineas.TabIndex = 19
        '
        'tlp_instrucciones
        '
        Me.tlp_instrucciones.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_instrucciones.ColumnCount = 1
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_instrucciones, 10)
        Me.tlp_instrucciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_instrucciones.Controls.Add(Me.lb_instrucciones2, 0, 1)
        Me.tlp_instrucciones.Controls.Add(Me.lb_instrucciones3, 0, 2)
        Me.tlp_instrucciones.Controls.Add(Me.lb_instrucciones4, 0, 3)
        Me.tlp_instrucciones.Controls.Add(Me.lb_instrucciones_5, 0, 4)
        Me.tlp_instrucciones.Controls.Add(Me.Label1, 0, 0)
        Me.tlp_instrucciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_instrucciones.Location = New System.Drawing.Point(832, 600)
        Me.tlp_instrucciones.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_instrucciones.Name = "tlp_instrucciones"
        Me.tlp_instrucciones.RowCount = 5
        Me.tlp_formato_tnp.SetRowSpan(Me.tlp_instrucciones, 2)
        Me.tlp_instrucciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_instrucciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_instrucciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_instrucciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_instrucciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_instrucciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_instrucciones.Size = New System.Drawing.Size(561, 52)
        Me.tlp_instrucciones.TabIndex = 10
        '
        'lb_instrucciones2
        '
        Me.lb_instrucciones2.AutoSize = True
        Me.lb_instrucciones2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_instrucciones2.Location = New System.Drawing.Point(2, 12)
        Me.lb_instrucciones2.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_instrucciones2.Name = "lb_instrucciones2"
        Me.lb_instrucciones2.Size = New System.Drawing.Size(557, 8)
        Me.lb_instrucciones2.TabIndex = 9
        Me.lb_instrucciones2.Text = "** Importe inferior a 500 €"
        Me.lb_instrucciones2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lb_instrucciones3
        '
        Me.lb_instrucciones3.AutoSize = True
        Me.lb_instrucciones3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_instrucciones3.Location = New System.Drawing.Point(2, 22)
        Me.lb_instrucciones3.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_instrucciones3.Name = "lb_instrucciones3"
        Me.lb_instrucciones3.Size = New System.Drawing.Size(557, 8)
        Me.lb_instrucciones3.TabIndex = 8
        Me.lb_instrucciones3.Text = "** Importe entre 500 € y 2.000 € firma del técnico"
        Me.lb_instrucciones3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lb_instrucciones4
        '
        Me.lb_instrucciones4.AutoSize = True
        Me.lb_instrucciones4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_instrucciones4.Location = New System.Drawing.Point(2, 32)
        Me.lb_instrucciones4.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_instrucciones4.Name = "lb_instrucciones4"
        Me.lb_instrucciones4.Size = New System.Drawing.Size(557, 8)
        Me.lb_instrucciones4.TabIndex = 7
        Me.lb_instrucciones4.Text = "*> Importe superior a 2.000 € tendrá ademas la firma del Jefe de Parada"
        Me.lb_instrucciones4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lb_instrucciones_5
        '
        Me.lb_instrucciones_5.AutoSize = True
        Me.lb_instrucciones_5.BackColor = System.Drawing.Color.LightGray
        Me.lb_instrucciones_5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_instrucciones_5.Location = New System.Drawing.Point(2, 42)
        Me.lb_instrucciones_5.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_instrucciones_5.Name = "lb_instrucciones_5"
        Me.lb_instrucciones_5.Size = New System.Drawing.Size(557, 8)
        Me.lb_instrucciones_5.TabIndex = 6
        Me.lb_instrucciones_5.Text = "SOLO RELLENAR CELDAS EN GRIS"
        Me.lb_instrucciones_5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Red
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.White
        Me.Label1.Location = New System.Drawing.Point(2, 2)
        Me.Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(557, 8)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "INSTRUCCIONES"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_justificacion
        '
        Me.tlp_justificacion.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_justificacion.ColumnCount = 1
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_justificacion, 10)
        Me.tlp_justificacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_justificacion.Controls.Add(Me.Label2, 0, 0)
        Me.tlp_justificacion.Controls.Add(Me.tb_justificacion, 0, 1)
        Me.tlp_justificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_justificacion.Location = New System.Drawing.Point(832, 522)
        Me.tlp_justificacion.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_justificacion.Name = "tlp_justificacion"
        Me.tlp_justificacion.RowCount = 2
        Me.tlp_formato_tnp.SetRowSpan(Me.tlp_justificacion, 3)
        Me.tlp_justificacion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_justificacion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 75.0!))
        Me.tlp_justificacion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_justificacion.Size = New System.Drawing.Size(561, 78)
        Me.tlp_justificacion.TabIndex = 9
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.White
        Me.Label2.Location = New System.Drawing.Point(2, 2)
        Me.Label2.Margin = New System.Windows.Forms.Padding(0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(557, 18)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "JUSTIFICACION"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tb_justificacion
        '
        Me.tb_justificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_justificacion.Location = New System.Drawing.Point(2, 22)
        Me.tb_justificacion.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_justificacion.Multiline = True
        Me.tb_justificacion.Name = "tb_justificacion"
        Me.tb_justificacion.Size = New System.Drawing.Size(557, 54)
        Me.tb_justificacion.TabIndex = 6
        '
        'tlp_resumen
        '
        Me.tlp_resumen.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_resumen.ColumnCount = 1
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_resumen, 10)
        Me.tlp_resumen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_resumen.Controls.Add(Me.lb_no_tocar, 0, 0)
        Me.tlp_resumen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_resumen.Location = New System.Drawing.Point(832, 470)
        Me.tlp_resumen.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_resumen.Name = "tlp_resumen"
        Me.tlp_resumen.RowCount = 3
        Me.tlp_formato_tnp.SetRowSpan(Me.tlp_resumen, 2)
        Me.tlp_resumen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_resumen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_resumen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_resumen.Size = New System.Drawing.Size(561, 52)
        Me.tlp_resumen.TabIndex = 8
        '
        'lb_no_tocar
        '
        Me.lb_no_tocar.AutoSize = True
        Me.lb_no_tocar.BackColor = System.Drawing.Color.Black
        Me.lb_no_tocar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_no_tocar.ForeColor = System.Drawing.Color.White
        Me.lb_no_tocar.Location = New System.Drawing.Point(2, 2)
        Me.lb_no_tocar.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_no_tocar.Name = "lb_no_tocar"
        Me.lb_no_tocar.Size = New System.Drawing.Size(557, 14)
        Me.lb_no_tocar.TabIndex = 5
        Me.lb_no_tocar.Text = "Resumen OT - PARADAS - NO TOCAR"
        Me.lb_no_tocar.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_firmas
        '
        Me.tlp_firmas.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_firmas.ColumnCount = 6
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_firmas, 10)
        Me.tlp_firmas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.001!))
        Me.tlp_firmas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 23.33233!))
        Me.tlp_firmas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.001!))
        Me.tlp_firmas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 23.33233!))
        Me.tlp_firmas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.001!))
        Me.tlp_firmas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 23.33233!))
        Me.tlp_firmas.Controls.Add(Me.lb_fecha_firma_jefeparada, 5, 6)
        Me.tlp_firmas.Controls.Add(Me.lb_fecha_firma_tecnico, 3, 6)
        Me.tlp_firmas.Controls.Add(Me.lb_fecha_firma_supervisor, 1, 6)
        Me.tlp_firmas.Controls.Add(Me.tb_firma_jefeparada, 5, 2)
        Me.tlp_firmas.Controls.Add(Me.tb_firma_tecnico, 3, 2)
        Me.tlp_firmas.Controls.Add(Me.tb_firma_supervisor, 1, 2)
        Me.tlp_firmas.Controls.Add(Me.lb_jefe_parada, 5, 1)
        Me.tlp_firmas.Controls.Add(Me.lb_tecnico, 3, 1)
        Me.tlp_firmas.Controls.Add(Me.lb_supervisor, 1, 1)
        Me.tlp_firmas.Controls.Add(Me.lb_firmas, 0, 0)
        Me.tlp_firmas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_firmas.Location = New System.Drawing.Point(832, 366)
        Me.tlp_firmas.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_firmas.Name = "tlp_firmas"
        Me.tlp_firmas.RowCount = 7
        Me.tlp_formato_tnp.SetRowSpan(Me.tlp_firmas, 4)
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_firmas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_firmas.Size = New System.Drawing.Size(561, 104)
        Me.tlp_firmas.TabIndex = 7
        '
        'lb_fecha_firma_jefeparada
        '
        Me.lb_fecha_firma_jefeparada.AutoSize = True
        Me.lb_fecha_firma_jefeparada.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha_firma_jefeparada.Location = New System.Drawing.Point(428, 86)
        Me.lb_fecha_firma_jefeparada.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_fecha_firma_jefeparada.Name = "lb_fecha_firma_jefeparada"
        Me.lb_fecha_firma_jefeparada.Size = New System.Drawing.Size(131, 16)
        Me.lb_fecha_firma_jefeparada.TabIndex = 12
        Me.lb_fecha_firma_jefeparada.Text = "Fecha:"
        Me.lb_fecha_firma_jefeparada.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lb_fecha_firma_tecnico
        '
        Me.lb_fecha_firma_tecnico.AutoSize = True
        Me.lb_fecha_firma_tecnico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha_firma_tecnico.Location = New System.Drawing.Point(243, 86)
        Me.lb_fecha_firma_tecnico.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_fecha_firma_tecnico.Name = "lb_fecha_firma_tecnico"
        Me.lb_fecha_firma_tecnico.Size = New System.Drawing.Size(127, 16)
        Me.lb_fecha_firma_tecnico.TabIndex = 11
        Me.lb_fecha_firma_tecnico.Text = "Fecha:"
        Me.lb_fecha_firma_tecnico.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lb_fecha_firma_supervisor
        '
        Me.lb_fecha_firma_supervisor.AutoSize = True
        Me.lb_fecha_firma_supervisor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha_firma_supervisor.Location = New System.Drawing.Point(58, 86)
        Me.lb_fecha_firma_supervisor.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_fecha_firma_supervisor.Name = "lb_fecha_firma_supervisor"
        Me.lb_fecha_firma_supervisor.Size = New System.Drawing.Size(127, 16)
        Me.lb_fecha_firma_supervisor.TabIndex = 10
        Me.lb_fecha_firma_supervisor.Text = "Fecha:"
        Me.lb_fecha_firma_supervisor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tb_firma_jefeparada
        '
        Me.tb_firma_jefeparada.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_firma_jefeparada.Enabled = False
        Me.tb_firma_jefeparada.Location = New System.Drawing.Point(428, 30)
        Me.tb_firma_jefeparada.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_firma_jefeparada.Multiline = True
        Me.tb_firma_jefeparada.Name = "tb_firma_jefeparada"
        Me.tlp_firmas.SetRowSpan(Me.tb_firma_jefeparada, 4)
        Me.tb_firma_jefeparada.Size = New System.Drawing.Size(131, 54)
        Me.tb_firma_jefeparada.TabIndex = 9
        '
        'tb_firma_tecnico
        '
        Me.tb_firma_tecnico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_firma_tecnico.Enabled = False
        Me.tb_firma_tecnico.Location = New System.Drawing.Point(243, 30)
        Me.tb_firma_tecnico.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_firma_tecnico.Multiline = True
        Me.tb_firma_tecnico.Name = "tb_firma_tecnico"
        Me.tlp_firmas.SetRowSpan(Me.tb_firma_tecnico, 4)
        Me.tb_firma_tecnico.Size = New System.Drawing.Size(127, 54)
        Me.tb_firma_tecnico.TabIndex = 8
        '
        'tb_firma_supervisor
        '
        Me.tb_firma_supervisor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_firma_supervisor.Enabled = False
        Me.tb_firma_supervisor.Location = New System.Drawing.Point(58, 30)
        Me.tb_firma_supervisor.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_firma_supervisor.Multiline = True
        Me.tb_firma_supervisor.Name = "tb_firma_supervisor"
        Me.tlp_firmas.SetRowSpan(Me.tb_firma_supervisor, 4)
        Me.tb_firma_supervisor.Size = New System.Drawing.Size(127, 54)
        Me.tb_firma_supervisor.TabIndex = 7
        '
        'lb_jefe_parada
        '
        Me.lb_jefe_parada.AutoSize = True
        Me.lb_jefe_parada.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_jefe_parada.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_jefe_parada.Location = New System.Drawing.Point(428, 16)
        Me.lb_jefe_parada.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_jefe_parada.Name = "lb_jefe_parada"
        Me.lb_jefe_parada.Size = New System.Drawing.Size(131, 12)
        Me.lb_jefe_parada.TabIndex = 6
        Me.lb_jefe_parada.Text = "Jefe Parada *>"
        Me.lb_jefe_parada.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_tecnico
        '
        Me.lb_tecnico.AutoSize = True
        Me.lb_tecnico.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_tecnico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_tecnico.Location = New System.Drawing.Point(243, 16)
        Me.lb_tecnico.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_tecnico.Name = "lb_tecnico"
        Me.lb_tecnico.Size = New System.Drawing.Size(127, 12)
        Me.lb_tecnico.TabIndex = 5
        Me.lb_tecnico.Text = "Técnico/Planificador **"
        Me.lb_tecnico.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_supervisor
        '
        Me.lb_supervisor.AutoSize = True
        Me.lb_supervisor.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_supervisor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_supervisor.Location = New System.Drawing.Point(58, 16)
        Me.lb_supervisor.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_supervisor.Name = "lb_supervisor"
        Me.lb_supervisor.Size = New System.Drawing.Size(127, 12)
        Me.lb_supervisor.TabIndex = 4
        Me.lb_supervisor.Text = "Supervisor"
        Me.lb_supervisor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_firmas
        '
        Me.lb_firmas.AutoSize = True
        Me.lb_firmas.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.tlp_firmas.SetColumnSpan(Me.lb_firmas, 6)
        Me.lb_firmas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_firmas.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_firmas.ForeColor = System.Drawing.Color.White
        Me.lb_firmas.Location = New System.Drawing.Point(2, 2)
        Me.lb_firmas.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_firmas.Name = "lb_firmas"
        Me.lb_firmas.Size = New System.Drawing.Size(557, 12)
        Me.lb_firmas.TabIndex = 3
        Me.lb_firmas.Text = "FIRMAS"
        Me.lb_firmas.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_importes
        '
        Me.tlp_importes.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.tlp_importes.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_importes.ColumnCount = 5
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_importes, 10)
        Me.tlp_importes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.tlp_importes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_importes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_importes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.tlp_importes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_importes.Controls.Add(Me.tb_total_importe, 4, 6)
        Me.tlp_importes.Controls.Add(Me.tb_precios_unitarios, 4, 4)
        Me.tlp_importes.Controls.Add(Me.tb_medios_elevacion, 4, 3)
        Me.tlp_importes.Controls.Add(Me.tb_materiales, 4, 2)
        Me.tlp_importes.Controls.Add(Me.tb_horas, 1, 2)
        Me.tlp_importes.Controls.Add(Me.lb_horas_trabajo, 0, 2)
        Me.tlp_importes.Controls.Add(Me.lb_total_importe, 3, 6)
        Me.tlp_importes.Controls.Add(Me.lb_precios_unitarios, 3, 4)
        Me.tlp_importes.Controls.Add(Me.lb_medios_elevacion, 3, 3)
        Me.tlp_importes.Controls.Add(Me.lb_materiales, 3, 2)
        Me.tlp_importes.Controls.Add(Me.lb_titulo_importes, 3, 0)
        Me.tlp_importes.Controls.Add(Me.lb_titulo_horas, 0, 0)
        Me.tlp_importes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_importes.Location = New System.Drawing.Point(832, 288)
        Me.tlp_importes.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_importes.Name = "tlp_importes"
        Me.tlp_importes.RowCount = 7
        Me.tlp_formato_tnp.SetRowSpan(Me.tlp_importes, 3)
        Me.tlp_importes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.0!))
        Me.tlp_importes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_importes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.0!))
        Me.tlp_importes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.0!))
        Me.tlp_importes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.0!))
        Me.tlp_importes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_importes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 18.0!))
        Me.tlp_importes.Size = New System.Drawing.Size(561, 78)
        Me.tlp_importes.TabIndex = 6
        '
        'tb_total_importe
        '
        Me.tb_total_importe.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_total_importe.Enabled = False
        Me.tb_total_importe.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_total_importe.Location = New System.Drawing.Point(420, 64)
        Me.tb_total_importe.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_total_importe.Name = "tb_total_importe"
        Me.tb_total_importe.Size = New System.Drawing.Size(139, 18)
        Me.tb_total_importe.TabIndex = 12
        '
        'tb_precios_unitarios
        '
        Me.tb_precios_unitarios.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_precios_unitarios.Enabled = False
        Me.tb_precios_unitarios.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_precios_unitarios.Location = New System.Drawing.Point(420, 46)
        Me.tb_precios_unitarios.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_precios_unitarios.Name = "tb_precios_unitarios"
        Me.tb_precios_unitarios.Size = New System.Drawing.Size(139, 18)
        Me.tb_precios_unitarios.TabIndex = 11
        '
        'tb_medios_elevacion
        '
        Me.tb_medios_elevacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_medios_elevacion.Enabled = False
        Me.tb_medios_elevacion.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_medios_elevacion.Location = New System.Drawing.Point(420, 33)
        Me.tb_medios_elevacion.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_medios_elevacion.Name = "tb_medios_elevacion"
        Me.tb_medios_elevacion.Size = New System.Drawing.Size(139, 18)
        Me.tb_medios_elevacion.TabIndex = 10
        '
        'tb_materiales
        '
        Me.tb_materiales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_materiales.Enabled = False
        Me.tb_materiales.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_materiales.Location = New System.Drawing.Point(420, 20)
        Me.tb_materiales.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_materiales.Name = "tb_materiales"
        Me.tb_materiales.Size = New System.Drawing.Size(139, 18)
        Me.tb_materiales.TabIndex = 9
        '
        'tb_horas
        '
        Me.tb_horas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_horas.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_horas.Location = New System.Drawing.Point(196, 20)
        Me.tb_horas.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_horas.Name = "tb_horas"
        Me.tb_horas.Size = New System.Drawing.Size(27, 18)
        Me.tb_horas.TabIndex = 8
        '
        'lb_horas_trabajo
        '
        Me.lb_horas_trabajo.AutoSize = True
        Me.lb_horas_trabajo.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_horas_trabajo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_horas_trabajo.Location = New System.Drawing.Point(2, 20)
        Me.lb_horas_trabajo.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_horas_trabajo.Name = "lb_horas_trabajo"
        Me.lb_horas_trabajo.Size = New System.Drawing.Size(192, 11)
        Me.lb_horas_trabajo.TabIndex = 7
        Me.lb_horas_trabajo.Text = "Horas de Trabajo"
        Me.lb_horas_trabajo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_total_importe
        '
        Me.lb_total_importe.AutoSize = True
        Me.lb_total_importe.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_total_importe.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_total_importe.Location = New System.Drawing.Point(336, 64)
        Me.lb_total_importe.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_total_importe.Name = "lb_total_importe"
        Me.lb_total_importe.Size = New System.Drawing.Size(82, 12)
        Me.lb_total_importe.TabIndex = 6
        Me.lb_total_importe.Text = "Total Importe"
        Me.lb_total_importe.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_precios_unitarios
        '
        Me.lb_precios_unitarios.AutoSize = True
        Me.lb_precios_unitarios.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_precios_unitarios.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_precios_unitarios.Location = New System.Drawing.Point(336, 46)
        Me.lb_precios_unitarios.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_precios_unitarios.Name = "lb_precios_unitarios"
        Me.lb_precios_unitarios.Size = New System.Drawing.Size(82, 11)
        Me.lb_precios_unitarios.TabIndex = 5
        Me.lb_precios_unitarios.Text = "Precios Unitarios"
        Me.lb_precios_unitarios.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_medios_elevacion
        '
        Me.lb_medios_elevacion.AutoSize = True
        Me.lb_medios_elevacion.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_medios_elevacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_medios_elevacion.Location = New System.Drawing.Point(336, 33)
        Me.lb_medios_elevacion.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_medios_elevacion.Name = "lb_medios_elevacion"
        Me.lb_medios_elevacion.Size = New System.Drawing.Size(82, 11)
        Me.lb_medios_elevacion.TabIndex = 4
        Me.lb_medios_elevacion.Text = "Medios Elevación"
        Me.lb_medios_elevacion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_materiales
        '
        Me.lb_materiales.AutoSize = True
        Me.lb_materiales.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_materiales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_materiales.Location = New System.Drawing.Point(336, 20)
        Me.lb_materiales.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_materiales.Name = "lb_materiales"
        Me.lb_materiales.Size = New System.Drawing.Size(82, 11)
        Me.lb_materiales.TabIndex = 3
        Me.lb_materiales.Text = "Materiales"
        Me.lb_materiales.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_titulo_importes
        '
        Me.lb_titulo_importes.AutoSize = True
        Me.lb_titulo_importes.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.tlp_importes.SetColumnSpan(Me.lb_titulo_importes, 2)
        Me.lb_titulo_importes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_titulo_importes.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_titulo_importes.ForeColor = System.Drawing.Color.White
        Me.lb_titulo_importes.Location = New System.Drawing.Point(336, 2)
        Me.lb_titulo_importes.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_titulo_importes.Name = "lb_titulo_importes"
        Me.lb_titulo_importes.Size = New System.Drawing.Size(223, 11)
        Me.lb_titulo_importes.TabIndex = 2
        Me.lb_titulo_importes.Text = "IMPORTES"
        Me.lb_titulo_importes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_titulo_horas
        '
        Me.lb_titulo_horas.AutoSize = True
        Me.lb_titulo_horas.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.tlp_importes.SetColumnSpan(Me.lb_titulo_horas, 2)
        Me.lb_titulo_horas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_titulo_horas.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_titulo_horas.ForeColor = System.Drawing.Color.White
        Me.lb_titulo_horas.Location = New System.Drawing.Point(2, 2)
        Me.lb_titulo_horas.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_titulo_horas.Name = "lb_titulo_horas"
        Me.lb_titulo_horas.Size = New System.Drawing.Size(221, 11)
        Me.lb_titulo_horas.TabIndex = 1
        Me.lb_titulo_horas.Text = "HORAS"
        Me.lb_titulo_horas.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_encabezado_lineas
        '
        Me.tlp_encabezado_lineas.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_encabezado_lineas.ColumnCount = 6
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_encabezado_lineas, 10)
        Me.tlp_encabezado_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.0!))
        Me.tlp_encabezado_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 46.0!))
        Me.tlp_encabezado_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.0!))
        Me.tlp_encabezado_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.0!))
        Me.tlp_encabezado_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.tlp_encabezado_lineas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.tlp_encabezado_lineas.Controls.Add(Me.lb_importe, 5, 1)
        Me.tlp_encabezado_lineas.Controls.Add(Me.lb_precio_unitario, 4, 1)
        Me.tlp_encabezado_lineas.Controls.Add(Me.lb_cantidad, 3, 1)
        Me.tlp_encabezado_lineas.Controls.Add(Me.lb_ud, 2, 1)
        Me.tlp_encabezado_lineas.Controls.Add(Me.lb_denominacion, 1, 1)
        Me.tlp_encabezado_lineas.Controls.Add(Me.lb_desglose, 0, 0)
        Me.tlp_encabezado_lineas.Controls.Add(Me.lb_linea, 0, 1)
        Me.tlp_encabezado_lineas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_encabezado_lineas.Location = New System.Drawing.Point(832, 132)
        Me.tlp_encabezado_lineas.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_encabezado_lineas.Name = "tlp_encabezado_lineas"
        Me.tlp_encabezado_lineas.RowCount = 2
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_encabezado_lineas.Size = New System.Drawing.Size(561, 26)
        Me.tlp_encabezado_lineas.TabIndex = 5
        '
        'lb_importe
        '
        Me.lb_importe.AutoSize = True
        Me.lb_importe.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_importe.Location = New System.Drawing.Point(477, 24)
        Me.lb_importe.Name = "lb_importe"
        Me.lb_importe.Size = New System.Drawing.Size(79, 1)
        Me.lb_importe.TabIndex = 7
        Me.lb_importe.Text = "Importe"
        Me.lb_importe.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_precio_unitario
        '
        Me.lb_precio_unitario.AutoSize = True
        Me.lb_precio_unitario.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_precio_unitario.Location = New System.Drawing.Point(393, 24)
        Me.lb_precio_unitario.Name = "lb_precio_unitario"
        Me.lb_precio_unitario.Size = New System.Drawing.Size(76, 1)
        Me.lb_precio_unitario.TabIndex = 6
        Me.lb_precio_unitario.Text = "Precio Unitario"
        Me.lb_precio_unitario.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_cantidad
        '
        Me.lb_cantidad.AutoSize = True
        Me.lb_cantidad.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_cantidad.Location = New System.Drawing.Point(348, 24)
        Me.lb_cantidad.Name = "lb_cantidad"
        Me.lb_cantidad.Size = New System.Drawing.Size(37, 1)
        Me.lb_cantidad.TabIndex = 5
        Me.lb_cantidad.Text = "Cantidad"
        Me.lb_cantidad.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_ud
        '
        Me.lb_ud.AutoSize = True
        Me.lb_ud.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_ud.Location = New System.Drawing.Point(303, 24)
        Me.lb_ud.Name = "lb_ud"
        Me.lb_ud.Size = New System.Drawing.Size(37, 1)
        Me.lb_ud.TabIndex = 4
        Me.lb_ud.Text = "Unidad de Medida"
        Me.lb_ud.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_denominacion
        '
        Me.lb_denominacion.AutoSize = True
        Me.lb_denominacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_denominacion.Location = New System.Drawing.Point(50, 24)
        Me.lb_denominacion.Name = "lb_denominacion"
        Me.lb_denominacion.Size = New System.Drawing.Size(245, 1)
        Me.lb_denominacion.TabIndex = 3
        Me.lb_denominacion.Text = "Denominación"
        Me.lb_denominacion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_desglose
        '
        Me.lb_desglose.AutoSize = True
        Me.lb_desglose.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.tlp_encabezado_lineas.SetColumnSpan(Me.lb_desglose, 6)
        Me.lb_desglose.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_desglose.ForeColor = System.Drawing.Color.White
        Me.lb_desglose.Location = New System.Drawing.Point(2, 2)
        Me.lb_desglose.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_desglose.Name = "lb_desglose"
        Me.lb_desglose.Size = New System.Drawing.Size(190, 13)
        Me.lb_desglose.TabIndex = 1
        Me.lb_desglose.Text = "DESGLOSE DE LOS TRABAJOS"
        Me.lb_desglose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_linea
        '
        Me.lb_linea.AutoSize = True
        Me.lb_linea.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_linea.Location = New System.Drawing.Point(5, 24)
        Me.lb_linea.Name = "lb_linea"
        Me.lb_linea.Size = New System.Drawing.Size(37, 1)
        Me.lb_linea.TabIndex = 2
        Me.lb_linea.Text = "Línea"
        Me.lb_linea.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_descripcion
        '
        Me.tlp_descripcion.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_descripcion.ColumnCount = 1
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_descripcion, 10)
        Me.tlp_descripcion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_descripcion.Controls.Add(Me.tb_descripcion, 0, 1)
        Me.tlp_descripcion.Controls.Add(Me.lb_descripcion, 0, 0)
        Me.tlp_descripcion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_descripcion.Location = New System.Drawing.Point(832, 80)
        Me.tlp_descripcion.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_descripcion.Name = "tlp_descripcion"
        Me.tlp_descripcion.RowCount = 2
        Me.tlp_formato_tnp.SetRowSpan(Me.tlp_descripcion, 2)
        Me.tlp_descripcion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_descripcion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 75.0!))
        Me.tlp_descripcion.Size = New System.Drawing.Size(561, 52)
        Me.tlp_descripcion.TabIndex = 4
        '
        'tb_descripcion
        '
        Me.tb_descripcion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_descripcion.Location = New System.Drawing.Point(2, 15)
        Me.tb_descripcion.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_descripcion.Multiline = True
        Me.tb_descripcion.Name = "tb_descripcion"
        Me.tb_descripcion.Size = New System.Drawing.Size(557, 35)
        Me.tb_descripcion.TabIndex = 3
        '
        'lb_descripcion
        '
        Me.lb_descripcion.AutoSize = True
        Me.lb_descripcion.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.lb_descripcion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_descripcion.ForeColor = System.Drawing.Color.White
        Me.lb_descripcion.Location = New System.Drawing.Point(2, 2)
        Me.lb_descripcion.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_descripcion.Name = "lb_descripcion"
        Me.lb_descripcion.Size = New System.Drawing.Size(91, 11)
        Me.lb_descripcion.TabIndex = 1
        Me.lb_descripcion.Text = "DESCRIPCION"
        Me.lb_descripcion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_contrato
        '
        Me.tlp_contrato.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_contrato.ColumnCount = 2
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_contrato, 4)
        Me.tlp_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.tlp_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
        Me.tlp_contrato.Controls.Add(Me.tb_ot_tnp, 1, 2)
        Me.tlp_contrato.Controls.Add(Me.tb_contratista, 1, 1)
        Me.tlp_contrato.Controls.Add(Me.tb_contrato, 1, 0)
        Me.tlp_contrato.Controls.Add(Me.lb_ot, 0, 2)
        Me.tlp_contrato.Controls.Add(Me.lb_contratista, 0, 1)
        Me.tlp_contrato.Controls.Add(Me.lb_contrato, 0, 0)
        Me.tlp_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_contrato.Location = New System.Drawing.Point(1162, 28)
        Me.tlp_contrato.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_contrato.Name = "tlp_contrato"
        Me.tlp_contrato.RowCount = 4
        Me.tlp_formato_tnp.SetRowSpan(Me.tlp_contrato, 2)
        Me.tlp_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_contrato.Size = New System.Drawing.Size(231, 52)
        Me.tlp_contrato.TabIndex = 3
        '
        'tb_ot_tnp
        '
        Me.tb_ot_tnp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_ot_tnp.Enabled = False
        Me.tb_ot_tnp.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_ot_tnp.Location = New System.Drawing.Point(82, 26)
        Me.tb_ot_tnp.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_ot_tnp.Name = "tb_ot_tnp"
        Me.tb_ot_tnp.Size = New System.Drawing.Size(147, 18)
        Me.tb_ot_tnp.TabIndex = 6
        '
        'tb_contratista
        '
        Me.tb_contratista.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_contratista.Enabled = False
        Me.tb_contratista.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_contratista.Location = New System.Drawing.Point(82, 14)
        Me.tb_contratista.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_contratista.Name = "tb_contratista"
        Me.tb_contratista.Size = New System.Drawing.Size(147, 18)
        Me.tb_contratista.TabIndex = 5
        Me.tb_contratista.Text = "SOLVIREL"
        '
        'tb_contrato
        '
        Me.tb_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_contrato.Enabled = False
        Me.tb_contrato.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_contrato.Location = New System.Drawing.Point(82, 2)
        Me.tb_contrato.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_contrato.Name = "tb_contrato"
        Me.tb_contrato.Size = New System.Drawing.Size(147, 18)
        Me.tb_contrato.TabIndex = 4
        '
        'lb_ot
        '
        Me.lb_ot.AutoSize = True
        Me.lb_ot.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_ot.Location = New System.Drawing.Point(2, 26)
        Me.lb_ot.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_ot.Name = "lb_ot"
        Me.lb_ot.Size = New System.Drawing.Size(78, 10)
        Me.lb_ot.TabIndex = 3
        Me.lb_ot.Text = "OT"
        Me.lb_ot.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_contratista
        '
        Me.lb_contratista.AutoSize = True
        Me.lb_contratista.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_contratista.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_contratista.Location = New System.Drawing.Point(2, 14)
        Me.lb_contratista.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_contratista.Name = "lb_contratista"
        Me.lb_contratista.Size = New System.Drawing.Size(78, 10)
        Me.lb_contratista.TabIndex = 2
        Me.lb_contratista.Text = "Contratista"
        Me.lb_contratista.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_contrato
        '
        Me.lb_contrato.AutoSize = True
        Me.lb_contrato.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_contrato.Location = New System.Drawing.Point(2, 2)
        Me.lb_contrato.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_contrato.Name = "lb_contrato"
        Me.lb_contrato.Size = New System.Drawing.Size(78, 10)
        Me.lb_contrato.TabIndex = 1
        Me.lb_contrato.Text = "Contrato"
        Me.lb_contrato.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ptb_logo_norravex
        '
        Me.ptb_logo_norravex.BackgroundImage = Global.JalnoVio.My.Resources.Resources.logo_solvirel
        Me.ptb_logo_norravex.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.ptb_logo_norravex.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ptb_logo_norravex.Location = New System.Drawing.Point(832, 2)
        Me.ptb_logo_norravex.Margin = New System.Windows.Forms.Padding(0)
        Me.ptb_logo_norravex.Name = "ptb_logo_norravex"
        Me.ptb_logo_norravex.Size = New System.Drawing.Size(55, 26)
        Me.ptb_logo_norravex.TabIndex = 0
        Me.ptb_logo_norravex.TabStop = False
        '
        'bt_titulo
        '
        Me.bt_titulo.BackColor = System.Drawing.Color.DeepSkyBlue
        Me.tlp_formato_tnp.SetColumnSpan(Me.bt_titulo, 7)
        Me.bt_titulo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_titulo.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.bt_titulo.ForeColor = System.Drawing.Color.White
        Me.bt_titulo.Location = New System.Drawing.Point(997, 2)
        Me.bt_titulo.Margin = New System.Windows.Forms.Padding(0)
        Me.bt_titulo.Name = "bt_titulo"
        Me.bt_titulo.Size = New System.Drawing.Size(396, 26)
        Me.bt_titulo.TabIndex = 1
        Me.bt_titulo.Text = "TRABAJO NO PLANIFICADO"
        Me.bt_titulo.UseVisualStyleBackColor = False
        '
        'tlp_num_tnp
        '
        Me.tlp_num_tnp.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tlp_num_tnp.ColumnCount = 2
        Me.tlp_formato_tnp.SetColumnSpan(Me.tlp_num_tnp, 4)
        Me.tlp_num_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 80.0!))
        Me.tlp_num_tnp.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_num_tnp.Controls.Add(Me.tb_fecha_trabaj, 1, 1)
        Me.tlp_num_tnp.Controls.Add(Me.lb_fecha, 0, 1)
        Me.tlp_num_tnp.Controls.Add(Me.lb_num_tnp, 0, 0)
        Me.tlp_num_tnp.Controls.Add(Me.tb_num_tnp, 1, 0)
        Me.tlp_num_tnp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_num_tnp.Location = New System.Drawing.Point(832, 28)
        Me.tlp_num_tnp.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_num_tnp.Name = "tlp_num_tnp"
        Me.tlp_num_tnp.RowCount = 2
        Me.tlp_num_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_num_tnp.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_num_tnp.Size = New System.Drawing.Size(220, 26)
        Me.tlp_num_tnp.TabIndex = 2
        '
        'tb_fecha_trabaj
        '
        Me.tb_fecha_trabaj.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_fecha_trabaj.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_fecha_trabaj.Location = New System.Drawing.Point(175, 14)
        Me.tb_fecha_trabaj.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_fecha_trabaj.Name = "tb_fecha_trabaj"
        Me.tb_fecha_trabaj.Size = New System.Drawing.Size(43, 18)
        Me.tb_fecha_trabaj.TabIndex = 3
        '
        'lb_fecha
        '
        Me.lb_fecha.AutoSize = True
        Me.lb_fecha.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_fecha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha.Location = New System.Drawing.Point(2, 14)
        Me.lb_fecha.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_fecha.Name = "lb_fecha"
        Me.lb_fecha.Size = New System.Drawing.Size(171, 10)
        Me.lb_fecha.TabIndex = 1
        Me.lb_fecha.Text = "Fecha Trabajo"
        Me.lb_fecha.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_num_tnp
        '
        Me.lb_num_tnp.AutoSize = True
        Me.lb_num_tnp.BackColor = System.Drawing.Color.DodgerBlue
        Me.lb_num_tnp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_num_tnp.Location = New System.Drawing.Point(2, 2)
        Me.lb_num_tnp.Margin = New System.Windows.Forms.Padding(0)
        Me.lb_num_tnp.Name = "lb_num_tnp"
        Me.lb_num_tnp.Size = New System.Drawing.Size(171, 10)
        Me.lb_num_tnp.TabIndex = 0
        Me.lb_num_tnp.Text = "Nº TNP"
        Me.lb_num_tnp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tb_num_tnp
        '
        Me.tb_num_tnp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_num_tnp.Enabled = False
        Me.tb_num_tnp.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_num_tnp.Location = New System.Drawing.Point(175, 2)
        Me.tb_num_tnp.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_num_tnp.Name = "tb_num_tnp"
        Me.tb_num_tnp.Size = New System.Drawing.Size(43, 18)
        Me.tb_num_tnp.TabIndex = 2
        '
        'gb_clasificacion
        '
        Me.gb_clasificacion.Controls.Add(Me.RadioButton20)
        Me.gb_clasificacion.Controls.Add(Me.RadioButton19)
        Me.gb_clasificacion.Controls.Add(Me.RadioButton21)
        Me.gb_clasificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_clasificacion.Location = New System.Drawing.Point(752, 161)
        Me.gb_clasificacion.Name = "gb_clasificacion"
        Me.tlp_formato_tnp.SetRowSpan(Me.gb_clasificacion, 4)
        Me.gb_clasificacion.Size = New System.Drawing.Size(77, 98)
        Me.gb_clasificacion.TabIndex = 12
        Me.gb_clasificacion.TabStop = False
        Me.gb_clasificacion.Text = "Clasificacion de Lineas"
        '
        'RadioButton20
        '
        Me.RadioButton20.AutoSize = True
        Me.RadioButton20.Checked = True
        Me.RadioButton20.Location = New System.Drawing.Point(20, 22)
        Me.RadioButton20.Name = "RadioButton20"
        Me.RadioButton20.Size = New System.Drawing.Size(104, 17)
        Me.RadioButton20.TabIndex = 93
        Me.RadioButton20.TabStop = True
        Me.RadioButton20.Tag = "PU"
        Me.RadioButton20.Text = "Precios Unitarios"
        Me.RadioButton20.UseVisualStyleBackColor = True
        '
        'RadioButton19
        '
        Me.RadioButton19.AutoSize = True
        Me.RadioButton19.Location = New System.Drawing.Point(20, 45)
        Me.RadioButton19.Name = "RadioButton19"
        Me.RadioButton19.Size = New System.Drawing.Size(73, 17)
        Me.RadioButton19.TabIndex = 94
        Me.RadioButton19.Tag = "Mt"
        Me.RadioButton19.Text = "Materiales"
        Me.RadioButton19.UseVisualStyleBackColor = True
        '
        'RadioButton21
        '
        Me.RadioButton21.AutoSize = True
        Me.RadioButton21.Location = New System.Drawing.Point(20, 68)
        Me.RadioButton21.Name = "RadioButton21"
        Me.RadioButton21.Size = New System.Drawing.Size(109, 17)
        Me.RadioButton21.TabIndex = 95
        Me.RadioButton21.Tag = "ME"
        Me.RadioButton21.Text = "Medios Elevación"
        Me.RadioButton21.UseVisualStyleBackColor = True
        '
        'bt_guardar_tnp
        '
        Me.bt_guardar_tnp.BackgroundImage = Global.JalnoVio.My.Resources.Resources.guardar2
        Me.bt_guardar_tnp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_guardar_tnp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar_tnp.Location = New System.Drawing.Point(586, 5)
        Me.bt_guardar_tnp.Name = "bt_guardar_tnp"
        Me.tlp_formato_tnp.SetRowSpan(Me.bt_guardar_tnp, 2)
        Me.bt_guardar_tnp.Size = New System.Drawing.Size(77, 46)
        Me.bt_guardar_tnp.TabIndex = 18
        Me.bt_guardar_tnp.UseVisualStyleBackColor = True
        '
        'DataGridView1
        '
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.ColumnHeadersVisible = False
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.linea, Me.denominacion, Me.unidad, Me.cantidad, Me.precio_unitario, Me.importe, Me.id_linea, Me.id_clasif_linea})
        Me.tlp_formato_tnp.SetColumnSpan(Me.DataGridView1, 10)
        Me.DataGridView1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataGridView1.Location = New System.Drawing.Point(835, 161)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.RowHeadersVisible = False
        Me.tlp_formato_tnp.SetRowSpan(Me.DataGridView1, 5)
        Me.DataGridView1.Size = New System.Drawing.Size(555, 124)
        Me.DataGridView1.TabIndex = 21
        '
        'linea
        '
        Me.linea.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.linea.FillWeight = 98.0!
        Me.linea.HeaderText = "Línea"
        Me.linea.Name = "linea"
        Me.linea.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'denominacion
        '
        Me.denominacion.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.denominacion.FillWeight = 575.0!
        Me.denominacion.HeaderText = "Denominación"
        Me.denominacion.Name = "denominacion"
        Me.denominacion.ReadOnly = True
        Me.denominacion.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'unidad
        '
        Me.unidad.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.unidad.HeaderText = "Unidad"
        Me.unidad.Name = "unidad"
        Me.unidad.ReadOnly = True
        Me.unidad.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'cantidad
        '
        Me.cantidad.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.cantidad.HeaderText = "Cantidad"
        Me.cantidad.Name = "cantidad"
        Me.cantidad.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'precio_unitario
        '
        Me.precio_unitario.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.precio_unitario.FillWeight = 187.5!
        Me.precio_unitario.HeaderText = "Precio Unitaria"
        Me.precio_unitario.Name = "precio_unitario"
        Me.precio_unitario.ReadOnly = True
        Me.precio_unitario.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'importe
        '
        Me.importe.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.importe.FillWeight = 187.5!
        Me.importe.HeaderText = "Importe"
        Me.importe.Name = "importe"
        Me.importe.ReadOnly = True
        Me.importe.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        '
        'id_linea
        '
        Me.id_linea.HeaderText = "id_linea"
        Me.id_linea.Name = "id_linea"
        Me.id_linea.ReadOnly = True
        Me.id_linea.Visible = False
        '
        'id_clasif_linea
        '
        Me.id_clasif_linea.HeaderText = "Clasificación Línea"
        Me.id_clasif_linea.Name = "id_clasif_linea"
        Me.id_clasif_linea.ReadOnly = True
        Me.id_clasif_linea.Visible = False
        '
        'Formato_tnp
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1395, 679)
        Me.Controls.Add(Me.tlp_formato_tnp)
        Me.Name = "Formato_tnp"
        Me.Text = "Formato_tnp"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_formato_tnp.ResumeLayout(False)
        Me.gb_imprimir.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.gb_estado_tnp.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.tlp_instrucciones.ResumeLayout(False)
        Me.tlp_instrucciones.PerformLayout()
        Me.tlp_justificacion.ResumeLayout(False)
        Me.tlp_justificacion.PerformLayout()
        Me.tlp_resumen.ResumeLayout(False)
        Me.tlp_resumen.PerformLayout()
        Me.tlp_firmas.ResumeLayout(False)
        Me.tlp_firmas.PerformLayout()
        Me.tlp_importes.ResumeLayout(False)
        Me.tlp_importes.PerformLayout()
        Me.tlp_encabezado_lineas.ResumeLayout(False)
        Me.tlp_encabezado_lineas.PerformLayout()
        Me.tlp_descripcion.ResumeLayout(False)
        Me.tlp_descripcion.PerformLayout()
        Me.tlp_contrato.ResumeLayout(False)
        Me.tlp_contrato.PerformLayout()
        CType(Me.ptb_logo_norravex, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlp_num_tnp.ResumeLayout(False)
        Me.tlp_num_tnp.PerformLayout()
        Me.gb_clasificacion.ResumeLayout(False)
        Me.gb_clasificacion.PerformLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
