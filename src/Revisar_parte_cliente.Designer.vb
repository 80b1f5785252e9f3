<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Revisar_parte_cliente
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tlp_revisar_parte_cliente = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_opciones_revisar_parte_cliente = New System.Windows.Forms.GroupBox()
        Me.tlp_opciones_revision = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_partes_cliente = New System.Windows.Forms.GroupBox()
        Me.tlp_partes_cliente = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_ot = New System.Windows.Forms.GroupBox()
        Me.tlp_ot = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_ot = New System.Windows.Forms.TextBox()
        Me.lbx_ot = New System.Windows.Forms.ListBox()
        Me.rb_fecha = New System.Windows.Forms.RadioButton()
        Me.rb_ot = New System.Windows.Forms.RadioButton()
        Me.bt_generar_parte = New System.Windows.Forms.Button()
        Me.dtp_fecha = New System.Windows.Forms.DateTimePicker()
        Me.rb_supervisor = New System.Windows.Forms.RadioButton()
        Me.gb_supervisor = New System.Windows.Forms.GroupBox()
        Me.tlp_supervisores = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_supervisor = New System.Windows.Forms.TextBox()
        Me.lbx_supervisor = New System.Windows.Forms.ListBox()
        Me.tlp_revisar_parte_cliente.SuspendLayout()
        Me.gb_opciones_revisar_parte_cliente.SuspendLayout()
        Me.tlp_opciones_revision.SuspendLayout()
        Me.gb_partes_cliente.SuspendLayout()
        Me.tlp_partes_cliente.SuspendLayout()
        Me.gb_ot.SuspendLayout()
        Me.tlp_ot.SuspendLayout()
        Me.gb_supervisor.SuspendLayout()
        Me.tlp_supervisores.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_revisar_parte_cliente
        '
        Me.tlp_revisar_parte_cliente.ColumnCount = 20
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_revisar_parte_cliente.Controls.Add(Me.gb_opciones_revisar_parte_cliente, 0, 0)
        Me.tlp_revisar_parte_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_revisar_parte_cliente.Location = New System.Drawing.Point(0, 0)
        Me.tlp_revisar_parte_cliente.Name = "tlp_revisar_parte_cliente"
        Me.tlp_revisar_parte_cliente.RowCount = 15
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_revisar_parte_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_revisar_parte_cliente.Size = New System.Drawing.Size(1384, 640)
        Me.tlp_revisar_parte_cliente.TabIndex = 0
        '
        'gb_opciones_revisar_parte_cliente
        '
        Me.tlp_revisar_parte_cliente.SetColumnSpan(Me.gb_opciones_revisar_parte_cliente, 20)
        Me.gb_opciones_revisar_parte_cliente.Controls.Add(Me.tlp_opciones_revision)
        Me.gb_opciones_revisar_parte_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_opciones_revisar_parte_cliente.Location = New System.Drawing.Point(3, 3)
        Me.gb_opciones_revisar_parte_cliente.Name = "gb_opciones_revisar_parte_cliente"
        Me.tlp_revisar_parte_cliente.SetRowSpan(Me.gb_opciones_revisar_parte_cliente, 3)
        Me.gb_opciones_revisar_parte_cliente.Size = New System.Drawing.Size(1378, 120)
        Me.gb_opciones_revisar_parte_cliente.TabIndex = 0
        Me.gb_opciones_revisar_parte_cliente.TabStop = False
        '
        'tlp_opciones_revision
        '
        Me.tlp_opciones_revision.ColumnCount = 15
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_opciones_revision.Controls.Add(Me.gb_partes_cliente, 10, 0)
        Me.tlp_opciones_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_opciones_revision.Location = New System.Drawing.Point(3, 16)
        Me.tlp_opciones_revision.Name = "tlp_opciones_revision"
        Me.tlp_opciones_revision.RowCount = 5
        Me.tlp_opciones_revision.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_opciones_revision.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_opciones_revision.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_opciones_revision.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_opciones_revision.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_opciones_revision.Size = New System.Drawing.Size(1372, 101)
        Me.tlp_opciones_revision.TabIndex = 0
        '
        'gb_partes_cliente
        '
        Me.tlp_opciones_revision.SetColumnSpan(Me.gb_partes_cliente, 5)
        Me.gb_partes_cliente.Controls.Add(Me.tlp_partes_cliente)
        Me.gb_partes_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_partes_cliente.Location = New System.Drawing.Point(913, 3)
        Me.gb_partes_cliente.Name = "gb_partes_cliente"
        Me.tlp_opciones_revision.SetRowSpan(Me.gb_partes_cliente, 4)
        Me.gb_partes_cliente.Size = New System.Drawing.Size(456, 74)
        Me.gb_partes_cliente.TabIndex = 11
        Me.gb_partes_cliente.TabStop = False
        Me.gb_partes_cliente.Text = "Partes Cliente"
        '
        'tlp_partes_cliente
        '
        Me.tlp_partes_cliente.ColumnCount = 5
        Me.tlp_partes_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_partes_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_partes_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_partes_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_partes_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_partes_cliente.Controls.Add(Me.gb_ot, 4, 0)
        Me.tlp_partes_cliente.Controls.Add(Me.rb_fecha, 0, 1)
        Me.tlp_partes_cliente.Controls.Add(Me.rb_ot, 3, 0)
        Me.tlp_partes_cliente.Controls.Add(Me.bt_generar_parte, 3, 1)
        Me.tlp_partes_cliente.Controls.Add(Me.dtp_fecha, 0, 2)
        Me.tlp_partes_cliente.Controls.Add(Me.rb_supervisor, 0, 0)
        Me.tlp_partes_cliente.Controls.Add(Me.gb_supervisor, 1, 0)
        Me.tlp_partes_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_partes_cliente.Location = New System.Drawing.Point(3, 16)
        Me.tlp_partes_cliente.Name = "tlp_partes_cliente"
        Me.tlp_partes_cliente.RowCount = 3
        Me.tlp_partes_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_partes_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_partes_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_partes_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_partes_cliente.Size = New System.Drawing.Size(450, 55)
        Me.tlp_partes_cliente.TabIndex = 0
        '
        'gb_ot
        '
        Me.gb_ot.Controls.Add(Me.tlp_ot)
        Me.gb_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ot.Location = New System.Drawing.Point(360, 0)
        Me.gb_ot.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_ot.Name = "gb_ot"
        Me.gb_ot.Padding = New System.Windows.Forms.Padding(0)
        Me.tlp_partes_cliente.SetRowSpan(Me.gb_ot, 3)
        Me.gb_ot.Size = New System.Drawing.Size(90, 55)
        Me.gb_ot.TabIndex = 18
        Me.gb_ot.TabStop = False
        '
        'tlp_ot
        '
        Me.tlp_ot.ColumnCount = 1
        Me.tlp_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_ot.Controls.Add(Me.tb_ot, 0, 0)
        Me.tlp_ot.Controls.Add(Me.lbx_ot, 0, 1)
        Me.tlp_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_ot.Location = New System.Drawing.Point(0, 13)
        Me.tlp_ot.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_ot.Name = "tlp_ot"
        Me.tlp_ot.RowCount = 2
        Me.tlp_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_ot.Size = New System.Drawing.Size(90, 42)
        Me.tlp_ot.TabIndex = 0
        '
        'tb_ot
        '
        Me.tb_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_ot.Location = New System.Drawing.Point(3, 3)
        Me.tb_ot.Name = "tb_ot"
        Me.tb_ot.Size = New System.Drawing.Size(84, 20)
        Me.tb_ot.TabIndex = 10
        '
        'lbx_ot
        '
        Me.lbx_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbx_ot.FormattingEnabled = True
        Me.lbx_ot.Location = New System.Drawing.Point(3, 23)
        Me.lbx_ot.Name = "lbx_ot"
        Me.lbx_ot.Size = New System.Drawing.Size(84, 16)
        Me.lbx_ot.TabIndex = 13
        Me.lbx_ot.Visible = False
        '
        'rb_fecha
        '
        Me.rb_fecha.AutoSize = True
        Me.rb_fecha.Checked = True
        Me.rb_fecha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_fecha.Location = New System.Drawing.Point(3, 21)
        Me.rb_fecha.Name = "rb_fecha"
        Me.rb_fecha.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.rb_fecha.Size = New System.Drawing.Size(84, 12)
        Me.rb_fecha.TabIndex = 17
        Me.rb_fecha.TabStop = True
        Me.rb_fecha.Tag = "F"
        Me.rb_fecha.Text = "Fecha"
        Me.rb_fecha.UseVisualStyleBackColor = True
        '
        'rb_ot
        '
        Me.rb_ot.AutoSize = True
        Me.rb_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_ot.Location = New System.Drawing.Point(273, 3)
        Me.rb_ot.Name = "rb_ot"
        Me.rb_ot.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.rb_ot.Size = New System.Drawing.Size(84, 12)
        Me.rb_ot.TabIndex = 16
        Me.rb_ot.Tag = "FTS"
        Me.rb_ot.Text = "Ot"
        Me.rb_ot.UseVisualStyleBackColor = True
        '
        'bt_generar_parte
        '
        Me.bt_generar_parte.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_generar_parte.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_generar_parte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_generar_parte.Location = New System.Drawing.Point(273, 21)
        Me.bt_generar_parte.Name = "bt_generar_parte"
        Me.tlp_partes_cliente.SetRowSpan(Me.bt_generar_parte, 2)
        Me.bt_generar_parte.Size = New System.Drawing.Size(84, 31)
        Me.bt_generar_parte.TabIndex = 14
        Me.bt_generar_parte.UseVisualStyleBackColor = True
        '
        'dtp_fecha
        '
        Me.dtp_fecha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_fecha.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.dtp_fecha.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_fecha.Location = New System.Drawing.Point(3, 39)
        Me.dtp_fecha.Name = "dtp_fecha"
        Me.dtp_fecha.Size = New System.Drawing.Size(84, 21)
        Me.dtp_fecha.TabIndex = 9
        '
        'rb_supervisor
        '
        Me.rb_supervisor.AutoSize = True
        Me.rb_supervisor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_supervisor.Location = New System.Drawing.Point(3, 3)
        Me.rb_supervisor.Name = "rb_supervisor"
        Me.rb_supervisor.RightToLeft = System.Windows.Forms.RightToLeft.Yes
        Me.rb_supervisor.Size = New System.Drawing.Size(84, 12)
        Me.rb_supervisor.TabIndex = 15
        Me.rb_supervisor.Tag = "FS"
        Me.rb_supervisor.Text = "Supervisor"
        Me.rb_supervisor.UseVisualStyleBackColor = True
        '
        'gb_supervisor
        '
        Me.tlp_partes_cliente.SetColumnSpan(Me.gb_supervisor, 2)
        Me.gb_supervisor.Controls.Add(Me.tlp_supervisores)
        Me.gb_supervisor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_supervisor.Location = New System.Drawing.Point(90, 0)
        Me.gb_supervisor.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_supervisor.Name = "gb_supervisor"
        Me.gb_supervisor.Padding = New System.Windows.Forms.Padding(0)
        Me.tlp_partes_cliente.SetRowSpan(Me.gb_supervisor, 3)
        Me.gb_supervisor.Size = New System.Drawing.Size(180, 55)
        Me.gb_supervisor.TabIndex = 11
        Me.gb_supervisor.TabStop = False
        '
        'tlp_supervisores
        '
        Me.tlp_supervisores.ColumnCount = 1
        Me.tlp_supervisores.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_supervisores.Controls.Add(Me.tb_supervisor, 0, 0)
        Me.tlp_supervisores.Controls.Add(Me.lbx_supervisor, 0, 1)
        Me.tlp_supervisores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_supervisores.Location = New System.Drawing.Point(0, 13)
        Me.tlp_supervisores.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_supervisores.Name = "tlp_supervisores"
        Me.tlp_supervisores.RowCount = 2
        Me.tlp_supervisores.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_supervisores.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_supervisores.Size = New System.Drawing.Size(180, 42)
        Me.tlp_supervisores.TabIndex = 0
        '
        'tb_supervisor
        '
        Me.tlp_supervisores.SetColumnSpan(Me.tb_supervisor, 2)
        Me.tb_supervisor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_supervisor.Location = New System.Drawing.Point(1, 1)
        Me.tb_supervisor.Margin = New System.Windows.Forms.Padding(1)
        Me.tb_supervisor.Name = "tb_supervisor"
        Me.tb_supervisor.Size = New System.Drawing.Size(178, 20)
        Me.tb_supervisor.TabIndex = 14
        '
        'lbx_supervisor
        '
        Me.tlp_supervisores.SetColumnSpan(Me.lbx_supervisor, 2)
        Me.lbx_supervisor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbx_supervisor.FormattingEnabled = True
        Me.lbx_supervisor.Location = New System.Drawing.Point(1, 21)
        Me.lbx_supervisor.Margin = New System.Windows.Forms.Padding(1)
        Me.lbx_supervisor.Name = "lbx_supervisor"
        Me.lbx_supervisor.Size = New System.Drawing.Size(178, 20)
        Me.lbx_supervisor.TabIndex = 13
        Me.lbx_supervisor.Visible = False
        '
        'Revisar_parte_cliente
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1384, 640)
        Me.Controls.Add(Me.tlp_revisar_parte_cliente)
        Me.Name = "Revisar_parte_cliente"
        Me.Text = "Revisar_parte_cliente"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_revisar_parte_cliente.ResumeLayout(False)
        Me.gb_opciones_revisar_parte_cliente.ResumeLayout(False)
        Me.tlp_opciones_revision.ResumeLayout(False)
        Me.gb_partes_cliente.ResumeLayout(False)
        Me.tlp_partes_cliente.ResumeLayout(False)
        Me.tlp_partes_cliente.PerformLayout()
        Me.gb_ot.ResumeLayout(False)
        Me.tlp_ot.ResumeLayout(False)
        Me.tlp_ot.PerformLayout()
        Me.gb_supervisor.ResumeLayout(False)
        Me.tlp_supervisores.ResumeLayout(False)
        Me.tlp_supervisores.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_revisar_parte_cliente As TableLayoutPanel
    Friend WithEvents gb_opciones_revisar_parte_cliente As GroupBox
    Friend WithEvents tlp_opciones_revision As TableLayoutPanel
    Friend WithEvents gb_partes_cliente As GroupBox
    Friend WithEvents tlp_partes_cliente As TableLayoutPanel
    Friend WithEvents gb_ot As GroupBox
    Friend WithEvents tlp_ot As TableLayoutPanel
    Friend WithEvents tb_ot As TextBox
    Friend WithEvents lbx_ot As ListBox
    Friend WithEvents rb_fecha As RadioButton
    Friend WithEvents rb_ot As RadioButton
    Friend WithEvents bt_generar_parte As Button
    Friend WithEvents dtp_fecha As DateTimePicker
    Friend WithEvents rb_supervisor As RadioButton
    Friend WithEvents gb_supervisor As GroupBox
    Friend WithEvents tlp_supervisores As TableLayoutPanel
    Friend WithEvents tb_supervisor As TextBox
    Friend WithEvents lbx_supervisor As ListBox
End Class
