Partial Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tlp_DodoMilenium = New System.Windows.Forms.TableLayoutPanel()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.Cargar_empleados_worker = New System.ComponentModel.BackgroundWorker()
        Me.spc_DodoMilenium = New System.Windows.Forms.SplitContainer()
        Me.Tlp_encabezado = New System.Windows.Forms.TableLayoutPanel()
        Me.tlp_subasuntos = New System.Windows.Forms.TableLayoutPanel()
        Me.lbx_subasuntos = New System.Windows.Forms.ListBox()
        Me.tb_subasunto = New System.Windows.Forms.TextBox()
        Me.lb_subasuntos = New System.Windows.Forms.Label()
        Me.tlp_asuntos = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_asunto = New System.Windows.Forms.TextBox()
        Me.lb_asunto = New System.Windows.Forms.Label()
        Me.lbx_asuntos = New System.Windows.Forms.ListBox()
        Me.lb_nombre_empleado = New System.Windows.Forms.Label()
        Me.lb_cod_empleado = New System.Windows.Forms.Label()
        Me.dtp_fecha = New System.Windows.Forms.DateTimePicker()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.bt_cliente = New System.Windows.Forms.Button()
        Me.bt_configurar = New System.Windows.Forms.Button()
        Me.Bt_leer_excel = New System.Windows.Forms.Button()
        Me.tlp_DodoMilenium.SuspendLayout()
        CType(Me.spc_DodoMilenium, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spc_DodoMilenium.Panel1.SuspendLayout()
        Me.spc_DodoMilenium.Panel2.SuspendLayout()
        Me.spc_DodoMilenium.SuspendLayout()
        Me.Tlp_encabezado.SuspendLayout()
        Me.tlp_subasuntos.SuspendLayout()
        Me.tlp_asuntos.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_DodoMilenium
        '
        Me.tlp_DodoMilenium.ColumnCount = 6
        Me.tlp_DodoMilenium.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66668!))
        Me.tlp_DodoMilenium.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_DodoMilenium.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_DodoMilenium.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_DodoMilenium.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_DodoMilenium.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_DodoMilenium.Controls.Add(Me.ProgressBar1, 4, 1)
        Me.tlp_DodoMilenium.Cursor = System.Windows.Forms.Cursors.Default
        Me.tlp_DodoMilenium.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_DodoMilenium.Location = New System.Drawing.Point(0, 0)
        Me.tlp_DodoMilenium.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.tlp_DodoMilenium.Name = "tlp_DodoMilenium"
        Me.tlp_DodoMilenium.RowCount = 4
        Me.tlp_DodoMilenium.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_DodoMilenium.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_DodoMilenium.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_DodoMilenium.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_DodoMilenium.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_DodoMilenium.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_DodoMilenium.Size = New System.Drawing.Size(1370, 541)
        Me.tlp_DodoMilenium.TabIndex = 0
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(915, 138)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(222, 23)
        Me.ProgressBar1.TabIndex = 0
        '
        'Cargar_empleados_worker
        '
        '
        'spc_DodoMilenium
        '
        Me.spc_DodoMilenium.Cursor = System.Windows.Forms.Cursors.HSplit
        Me.spc_DodoMilenium.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spc_DodoMilenium.Location = New System.Drawing.Point(0, 0)
        Me.spc_DodoMilenium.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.spc_DodoMilenium.Name = "spc_DodoMilenium"
        Me.spc_DodoMilenium.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spc_DodoMilenium.Panel1
        '
        Me.spc_DodoMilenium.Panel1.Controls.Add(Me.Tlp_encabezado)
        '
        'spc_DodoMilenium.Panel2
        '
        Me.spc_DodoMilenium.Panel2.Controls.Add(Me.tlp_DodoMilenium)
        Me.spc_DodoMilenium.Size = New System.Drawing.Size(1370, 606)
        Me.spc_DodoMilenium.SplitterDistance = 78
        Me.spc_DodoMilenium.SplitterWidth = 3
        Me.spc_DodoMilenium.TabIndex = 1
        '
        'Tlp_encabezado
        '
        Me.Tlp_encabezado.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.Tlp_encabezado.ColumnCount = 10
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.Tlp_encabezado.Controls.Add(Me.tlp_subasuntos, 5, 0)
        Me.Tlp_encabezado.Controls.Add(Me.tlp_asuntos, 3, 0)
        Me.Tlp_encabezado.Controls.Add(Me.lb_nombre_empleado, 8, 0)
        Me.Tlp_encabezado.Controls.Add(Me.lb_cod_empleado, 9, 1)
        Me.Tlp_encabezado.Controls.Add(Me.dtp_fecha, 1, 1)
        Me.Tlp_encabezado.Controls.Add(Me.Label1, 1, 0)
        Me.Tlp_encabezado.Controls.Add(Me.bt_cliente, 8, 2)
        Me.Tlp_encabezado.Controls.Add(Me.bt_configurar, 2, 0)
        Me.Tlp_encabezado.Controls.Add(Me.Bt_leer_excel, 2, 2)
        Me.Tlp_encabezado.Cursor = System.Windows.Forms.Cursors.Default
        Me.Tlp_encabezado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Tlp_encabezado.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.Tlp_encabezado.Location = New System.Drawing.Point(0, 0)
        Me.Tlp_encabezado.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Tlp_encabezado.Name = "Tlp_encabezado"
        Me.Tlp_encabezado.RowCount = 3
        Me.Tlp_encabezado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.Tlp_encabezado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.Tlp_encabezado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.Tlp_encabezado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.Tlp_encabezado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.Tlp_encabezado.Size = New System.Drawing.Size(1370, 78)
        Me.Tlp_encabezado.TabIndex = 0
        '
        'tlp_subasuntos
        '
        Me.tlp_subasuntos.ColumnCount = 2
        Me.Tlp_encabezado.SetColumnSpan(Me.tlp_subasuntos, 3)
        Me.tlp_subasuntos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_subasuntos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 75.0!))
        Me.tlp_subasuntos.Controls.Add(Me.lbx_subasuntos, 1, 1)
        Me.tlp_subasuntos.Controls.Add(Me.tb_subasunto, 1, 0)
        Me.tlp_subasuntos.Controls.Add(Me.lb_subasuntos, 0, 0)
        Me.tlp_subasuntos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_subasuntos.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.tlp_subasuntos.Location = New System.Drawing.Point(685, 0)
        Me.tlp_subasuntos.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_subasuntos.Name = "tlp_subasuntos"
        Me.tlp_subasuntos.RowCount = 2
        Me.Tlp_encabezado.SetRowSpan(Me.tlp_subasuntos, 3)
        Me.tlp_subasuntos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.tlp_subasuntos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_subasuntos.Size = New System.Drawing.Size(411, 62)
        Me.tlp_subasuntos.TabIndex = 10
        '
        'lbx_subasuntos
        '
        Me.lbx_subasuntos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbx_subasuntos.FormattingEnabled = True
        Me.lbx_subasuntos.Location = New System.Drawing.Point(106, 21)
        Me.lbx_subasuntos.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lbx_subasuntos.Name = "lbx_subasuntos"
        Me.lbx_subasuntos.Size = New System.Drawing.Size(301, 38)
        Me.lbx_subasuntos.TabIndex = 13
        Me.lbx_subasuntos.Visible = False
        '
        'tb_subasunto
        '
        Me.tb_subasunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_subasunto.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold)
        Me.tb_subasunto.Location = New System.Drawing.Point(106, 3)
        Me.tb_subasunto.Margin = New System.Windows.Forms.Padding(2, 2, 4, 2)
        Me.tb_subasunto.Multiline = False
        Me.tb_subasunto.Name = "tb_subasunto"
        Me.tb_subasunto.Size = New System.Drawing.Size(301, 24)
        Me.tb_subasunto.TabIndex = 12
        '
        'lb_subasuntos
        '
        Me.lb_subasuntos.AutoSize = True
        Me.lb_subasuntos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_subasuntos.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold)
        Me.lb_subasuntos.Location = New System.Drawing.Point(4, 0)
        Me.lb_subasuntos.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lb_subasuntos.Name = "lb_subasuntos"
        Me.lb_subasuntos.Size = New System.Drawing.Size(94, 18)
        Me.lb_subasuntos.TabIndex = 11
        Me.lb_subasuntos.Text = "SubAsunto"
        Me.lb_subasuntos.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_asuntos
        '
        Me.tlp_asuntos.ColumnCount = 2
        Me.Tlp_encabezado.SetColumnSpan(Me.tlp_asuntos, 2)
        Me.tlp_asuntos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 78.0!))
        Me.tlp_asuntos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_asuntos.Controls.Add(Me.tb_asunto, 1, 0)
        Me.tlp_asuntos.Controls.Add(Me.lb_asunto, 0, 0)
        Me.tlp_asuntos.Controls.Add(Me.lbx_asuntos, 1, 1)
        Me.tlp_asuntos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_asuntos.Location = New System.Drawing.Point(411, 0)
        Me.tlp_asuntos.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_asuntos.Name = "tlp_asuntos"
        Me.tlp_asuntos.RowCount = 2
        Me.Tlp_encabezado.SetRowSpan(Me.tlp_asuntos, 3)
        Me.tlp_asuntos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.tlp_asuntos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_asuntos.Size = New System.Drawing.Size(274, 62)
        Me.tlp_asuntos.TabIndex = 0
        '
        'tb_asunto
        '
        Me.tb_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_asunto.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold)
        Me.tb_asunto.Location = New System.Drawing.Point(99, 3)
        Me.tb_asunto.Margin = New System.Windows.Forms.Padding(2, 2, 4, 2)
        Me.tb_asunto.Multiline = False
        Me.tb_asunto.Name = "tb_asunto"
        Me.tb_asunto.Size = New System.Drawing.Size(171, 24)
        Me.tb_asunto.TabIndex = 10
        '
        'lb_asunto
        '
        Me.lb_asunto.AutoSize = True
        Me.lb_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_asunto.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold)
        Me.lb_asunto.Location = New System.Drawing.Point(4, 0)
        Me.lb_asunto.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lb_asunto.Name = "lb_asunto"
        Me.lb_asunto.Size = New System.Drawing.Size(87, 18)
        Me.lb_asunto.TabIndex = 9
        Me.lb_asunto.Text = "Asunto"
        Me.lb_asunto.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lbx_asuntos
        '
        Me.lbx_asuntos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbx_asuntos.FormattingEnabled = True
        Me.lbx_asuntos.Location = New System.Drawing.Point(99, 21)
        Me.lbx_asuntos.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.lbx_asuntos.Name = "lbx_asuntos"
        Me.lbx_asuntos.Size = New System.Drawing.Size(171, 38)
        Me.lbx_asuntos.TabIndex = 8
        Me.lbx_asuntos.Visible = False
        '
        'lb_nombre_empleado
        '
        Me.lb_nombre_empleado.AutoSize = True
        Me.Tlp_encabezado.SetColumnSpan(Me.lb_nombre_empleado, 2)
        Me.lb_nombre_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_nombre_empleado.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.lb_nombre_empleado.Location = New System.Drawing.Point(1100, 0)
        Me.lb_nombre_empleado.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lb_nombre_empleado.Name = "lb_nombre_empleado"
        Me.lb_nombre_empleado.Size = New System.Drawing.Size(266, 20)
        Me.lb_nombre_empleado.TabIndex = 2
        Me.lb_nombre_empleado.Text = "Label2"
        Me.lb_nombre_empleado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_cod_empleado
        '
        Me.lb_cod_empleado.AutoSize = True
        Me.lb_cod_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_cod_empleado.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!)
        Me.lb_cod_empleado.Location = New System.Drawing.Point(1237, 20)
        Me.lb_cod_empleado.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.lb_cod_empleado.Name = "lb_cod_empleado"
        Me.lb_cod_empleado.Size = New System.Drawing.Size(129, 20)
        Me.lb_cod_empleado.TabIndex = 1
        Me.lb_cod_empleado.Text = "Label1"
        Me.lb_cod_empleado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lb_cod_empleado.Visible = False
        '
        'dtp_fecha
        '
        Me.dtp_fecha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_fecha.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold)
        Me.dtp_fecha.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_fecha.Location = New System.Drawing.Point(141, 23)
        Me.dtp_fecha.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.dtp_fecha.Name = "dtp_fecha"
        Me.dtp_fecha.Size = New System.Drawing.Size(129, 26)
        Me.dtp_fecha.TabIndex = 8
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold)
        Me.Label1.Location = New System.Drawing.Point(141, 0)
        Me.Label1.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(129, 20)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "Fecha"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bt_cliente
        '
        Me.Tlp_encabezado.SetColumnSpan(Me.bt_cliente, 2)
        Me.bt_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cliente.Location = New System.Drawing.Point(1099, 43)
        Me.bt_cliente.Name = "bt_cliente"
        Me.bt_cliente.Size = New System.Drawing.Size(268, 16)
        Me.bt_cliente.TabIndex = 11
        Me.bt_cliente.Text = "Button1"
        Me.bt_cliente.UseVisualStyleBackColor = True
        Me.bt_cliente.Visible = False
        '
        'bt_configurar
        '
        Me.bt_configurar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_configurar.Location = New System.Drawing.Point(277, 3)
        Me.bt_configurar.Name = "bt_configurar"
        Me.Tlp_encabezado.SetRowSpan(Me.bt_configurar, 2)
        Me.bt_configurar.Size = New System.Drawing.Size(131, 34)
        Me.bt_configurar.TabIndex = 12
        Me.bt_configurar.Text = "Configurar Asunto"
        Me.bt_configurar.UseVisualStyleBackColor = True
        '
        'Bt_leer_excel
        '
        Me.Bt_leer_excel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Bt_leer_excel.Enabled = False
        Me.Bt_leer_excel.Location = New System.Drawing.Point(277, 43)
        Me.Bt_leer_excel.Name = "Bt_leer_excel"
        Me.Bt_leer_excel.Size = New System.Drawing.Size(131, 16)
        Me.Bt_leer_excel.TabIndex = 13
        Me.Bt_leer_excel.Text = "Leer Excel"
        Me.Bt_leer_excel.UseVisualStyleBackColor = True
        '
        'Form_DodoMilenium
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1370, 606)
        Me.Controls.Add(Me.spc_DodoMilenium)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        Me.Margin = New System.Windows.Forms.Padding(4, 3, 4, 3)
        Me.Name = "Form_DodoMilenium"
        Me.Tag = "no_cerrar"
        Me.Text = "DodoMilenium"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_DodoMilenium.ResumeLayout(False)
        Me.spc_DodoMilenium.Panel1.ResumeLayout(False)
        Me.spc_DodoMilenium.Panel2.ResumeLayout(False)
        CType(Me.spc_DodoMilenium, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spc_DodoMilenium.ResumeLayout(False)
        Me.Tlp_encabezado.ResumeLayout(False)
        Me.Tlp_encabezado.PerformLayout()
        Me.tlp_subasuntos.ResumeLayout(False)
        Me.tlp_subasuntos.PerformLayout()
        Me.tlp_asuntos.ResumeLayout(False)
        Me.tlp_asuntos.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_DodoMilenium As TableLayoutPanel
    Friend WithEvents Cargar_empleados_worker As System.ComponentModel.BackgroundWorker
    Friend WithEvents spc_DodoMilenium As SplitContainer
    Friend WithEvents Tlp_encabezado As TableLayoutPanel
    Friend WithEvents ptb_logo As PictureBox
    Friend WithEvents lb_nombre_empleado As Label
    Friend WithEvents lb_cod_empleado As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents dtp_fecha As DateTimePicker
    Friend WithEvents tlp_asuntos As TableLayoutPanel
    Friend WithEvents tb_asunto As TextBox
    Friend WithEvents lb_asunto As Label
    Friend WithEvents lbx_asuntos As ListBox
    Friend WithEvents tlp_subasuntos As TableLayoutPanel
    Friend WithEvents lbx_subasuntos As ListBox
    Friend WithEvents tb_subasunto As TextBox
    Friend WithEvents lb_subasuntos As Label
    Friend WithEvents bt_cliente As Button
    Friend WithEvents bt_configurar As Button
    Friend WithEvents Bt_leer_excel As Button
    Friend WithEvents ProgressBar1 As ProgressBar
End Class
