<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Ultimo_dia
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tlp_ultimo_dia = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_mensaje = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_asunto = New System.Windows.Forms.TextBox()
        Me.lb_body = New System.Windows.Forms.Label()
        Me.tb_body = New System.Windows.Forms.TextBox()
        Me.lb_asunto = New System.Windows.Forms.Label()
        Me.gb_valores = New System.Windows.Forms.GroupBox()
        Me.tlp_valores = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_empleado = New System.Windows.Forms.Label()
        Me.lbx_empleado = New System.Windows.Forms.ListBox()
        Me.tb_empleado = New System.Windows.Forms.TextBox()
        Me.lb_fecha = New System.Windows.Forms.Label()
        Me.dtp_fecha = New System.Windows.Forms.DateTimePicker()
        Me.tlp_ultimo_dia.SuspendLayout()
        Me.gb_mensaje.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.gb_valores.SuspendLayout()
        Me.tlp_valores.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_ultimo_dia
        '
        Me.tlp_ultimo_dia.ColumnCount = 20
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.Controls.Add(Me.gb_mensaje, 4, 0)
        Me.tlp_ultimo_dia.Controls.Add(Me.gb_valores, 0, 0)
        Me.tlp_ultimo_dia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_ultimo_dia.Location = New System.Drawing.Point(0, 0)
        Me.tlp_ultimo_dia.Name = "tlp_ultimo_dia"
        Me.tlp_ultimo_dia.RowCount = 20
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ultimo_dia.Size = New System.Drawing.Size(1146, 520)
        Me.tlp_ultimo_dia.TabIndex = 0
        '
        'gb_mensaje
        '
        Me.tlp_ultimo_dia.SetColumnSpan(Me.gb_mensaje, 4)
        Me.gb_mensaje.Controls.Add(Me.TableLayoutPanel1)
        Me.gb_mensaje.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_mensaje.Location = New System.Drawing.Point(231, 3)
        Me.gb_mensaje.Name = "gb_mensaje"
        Me.tlp_ultimo_dia.SetRowSpan(Me.gb_mensaje, 4)
        Me.gb_mensaje.Size = New System.Drawing.Size(222, 98)
        Me.gb_mensaje.TabIndex = 1
        Me.gb_mensaje.TabStop = False
        Me.gb_mensaje.Text = "Datos del Mensaje"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 7
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.TableLayoutPanel1.Controls.Add(Me.tb_asunto, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lb_body, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.tb_body, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lb_asunto, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 5
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(216, 79)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'tb_asunto
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_asunto, 5)
        Me.tb_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_asunto.Location = New System.Drawing.Point(63, 3)
        Me.tb_asunto.Multiline = True
        Me.tb_asunto.Name = "tb_asunto"
        Me.tb_asunto.Size = New System.Drawing.Size(150, 9)
        Me.tb_asunto.TabIndex = 4
        '
        'lb_body
        '
        Me.lb_body.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.lb_body, 2)
        Me.lb_body.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_body.Location = New System.Drawing.Point(3, 15)
        Me.lb_body.Name = "lb_body"
        Me.lb_body.Size = New System.Drawing.Size(54, 15)
        Me.lb_body.TabIndex = 3
        Me.lb_body.Text = "Body"
        '
        'tb_body
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.tb_body, 5)
        Me.tb_body.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_body.Location = New System.Drawing.Point(63, 18)
        Me.tb_body.Multiline = True
        Me.tb_body.Name = "tb_body"
        Me.TableLayoutPanel1.SetRowSpan(Me.tb_body, 4)
        Me.tb_body.Size = New System.Drawing.Size(150, 58)
        Me.tb_body.TabIndex = 1
        '
        'lb_asunto
        '
        Me.lb_asunto.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.lb_asunto, 2)
        Me.lb_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_asunto.Location = New System.Drawing.Point(3, 0)
        Me.lb_asunto.Name = "lb_asunto"
        Me.lb_asunto.Size = New System.Drawing.Size(54, 15)
        Me.lb_asunto.TabIndex = 1
        Me.lb_asunto.Text = "Asunto"
        '
        'gb_valores
        '
        Me.tlp_ultimo_dia.SetColumnSpan(Me.gb_valores, 4)
        Me.gb_valores.Controls.Add(Me.tlp_valores)
        Me.gb_valores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_valores.Location = New System.Drawing.Point(3, 3)
        Me.gb_valores.Name = "gb_valores"
        Me.tlp_ultimo_dia.SetRowSpan(Me.gb_valores, 4)
        Me.gb_valores.Size = New System.Drawing.Size(222, 98)
        Me.gb_valores.TabIndex = 0
        Me.gb_valores.TabStop = False
        Me.gb_valores.Text = "Valores"
        '
        'tlp_valores
        '
        Me.tlp_valores.ColumnCount = 7
        Me.tlp_valores.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_valores.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.tlp_valores.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.tlp_valores.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.tlp_valores.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.tlp_valores.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.tlp_valores.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28572!))
        Me.tlp_valores.Controls.Add(Me.lb_empleado, 3, 0)
        Me.tlp_valores.Controls.Add(Me.lbx_empleado, 3, 2)
        Me.tlp_valores.Controls.Add(Me.tb_empleado, 3, 1)
        Me.tlp_valores.Controls.Add(Me.lb_fecha, 0, 0)
        Me.tlp_valores.Controls.Add(Me.dtp_fecha, 0, 1)
        Me.tlp_valores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_valores.Location = New System.Drawing.Point(3, 16)
        Me.tlp_valores.Name = "tlp_valores"
        Me.tlp_valores.RowCount = 5
        Me.tlp_valores.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_valores.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_valores.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_valores.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_valores.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_valores.Size = New System.Drawing.Size(216, 79)
        Me.tlp_valores.TabIndex = 1
        '
        'lb_empleado
        '
        Me.lb_empleado.AutoSize = True
        Me.tlp_valores.SetColumnSpan(Me.lb_empleado, 4)
        Me.lb_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_empleado.Location = New System.Drawing.Point(93, 0)
        Me.lb_empleado.Name = "lb_empleado"
        Me.lb_empleado.Size = New System.Drawing.Size(120, 15)
        Me.lb_empleado.TabIndex = 3
        Me.lb_empleado.Text = "Seleccionar Empleado"
        '
        'lbx_empleado
        '
        Me.tlp_valores.SetColumnSpan(Me.lbx_empleado, 4)
        Me.lbx_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbx_empleado.FormattingEnabled = True
        Me.lbx_empleado.Location = New System.Drawing.Point(93, 33)
        Me.lbx_empleado.Name = "lbx_empleado"
        Me.tlp_valores.SetRowSpan(Me.lbx_empleado, 3)
        Me.lbx_empleado.Size = New System.Drawing.Size(120, 43)
        Me.lbx_empleado.TabIndex = 1
        '
        'tb_empleado
        '
        Me.tlp_valores.SetColumnSpan(Me.tb_empleado, 4)
        Me.tb_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_empleado.Location = New System.Drawing.Point(93, 18)
        Me.tb_empleado.Name = "tb_empleado"
        Me.tb_empleado.Size = New System.Drawing.Size(120, 20)
        Me.tb_empleado.TabIndex = 1
        '
        'lb_fecha
        '
        Me.lb_fecha.AutoSize = True
        Me.tlp_valores.SetColumnSpan(Me.lb_fecha, 2)
        Me.lb_fecha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha.Location = New System.Drawing.Point(3, 0)
        Me.lb_fecha.Name = "lb_fecha"
        Me.lb_fecha.Size = New System.Drawing.Size(54, 15)
        Me.lb_fecha.TabIndex = 1
        Me.lb_fecha.Text = "Último dia"
        '
        'dtp_fecha
        '
        Me.tlp_valores.SetColumnSpan(Me.dtp_fecha, 2)
        Me.dtp_fecha.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_fecha.Location = New System.Drawing.Point(3, 18)
        Me.dtp_fecha.Name = "dtp_fecha"
        Me.dtp_fecha.Size = New System.Drawing.Size(54, 20)
        Me.dtp_fecha.TabIndex = 2
        '
        'Ultimo_dia
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1146, 520)
        Me.Controls.Add(Me.tlp_ultimo_dia)
        Me.Name = "Ultimo_dia"
        Me.Text = "Ultimo_dia"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_ultimo_dia.ResumeLayout(False)
        Me.gb_mensaje.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.gb_valores.ResumeLayout(False)
        Me.tlp_valores.ResumeLayout(False)
        Me.tlp_valores.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_ultimo_dia As Windows.Forms.TableLayoutPanel
    Friend WithEvents gb_valores As Windows.Forms.GroupBox
    Friend WithEvents tlp_valores As Windows.Forms.TableLayoutPanel
    Friend WithEvents lb_fecha As Windows.Forms.Label
    Friend WithEvents dtp_fecha As Windows.Forms.DateTimePicker
    Friend WithEvents lb_empleado As Windows.Forms.Label
    Friend WithEvents lbx_empleado As Windows.Forms.ListBox
    Friend WithEvents tb_empleado As Windows.Forms.TextBox
    Friend WithEvents gb_mensaje As Windows.Forms.GroupBox
    Friend WithEvents TableLayoutPanel1 As Windows.Forms.TableLayoutPanel
    Friend WithEvents tb_asunto As Windows.Forms.TextBox
    Friend WithEvents lb_body As Windows.Forms.Label
    Friend WithEvents tb_body As Windows.Forms.TextBox
    Friend WithEvents lb_asunto As Windows.Forms.Label
End Class
