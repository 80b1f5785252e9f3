<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AprobarPartes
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

    'NOTA: El Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tlp_aprobar_partes = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_todos = New System.Windows.Forms.Button()
        Me.bt_cerrar = New System.Windows.Forms.Button()
        Me.gb_parte = New System.Windows.Forms.GroupBox()
        Me.gb_partes_ptes = New System.Windows.Forms.GroupBox()
        Me.bt_aprobar = New System.Windows.Forms.Button()
        Me.tlp_fecha_parte_visible = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_fecha_parte_visible = New System.Windows.Forms.Label()
        Me.lb_fecha_parte_visible_dato = New System.Windows.Forms.Label()
        Me.tlp_responsable_parte_visible = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_responsable_parte_visible = New System.Windows.Forms.Label()
        Me.lb_responsable_parte_visible_dato = New System.Windows.Forms.Label()
        Me.tlp_id_parte_visible = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_id_parte_visible = New System.Windows.Forms.Label()
        Me.lb_id_parte_visible_dato = New System.Windows.Forms.Label()
        Me.gb_control_presencia = New System.Windows.Forms.GroupBox()
        Me.tlp_control_presencia = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_origen = New System.Windows.Forms.GroupBox()
        Me.tlp_origen = New System.Windows.Forms.TableLayoutPanel()
        Me.rb_nobita = New System.Windows.Forms.RadioButton()
        Me.rb_dodo = New System.Windows.Forms.RadioButton()
        Me.bt_presencia = New System.Windows.Forms.Button()
        Me.lb_f_inicio = New System.Windows.Forms.Label()
        Me.lb_f_fin = New System.Windows.Forms.Label()
        Me.dtp_inicio = New System.Windows.Forms.DateTimePicker()
        Me.dtp_fin = New System.Windows.Forms.DateTimePicker()
        Me.gb_tipo_horas = New System.Windows.Forms.GroupBox()
        Me.tlp_tipo_horas = New System.Windows.Forms.TableLayoutPanel()
        Me.rb_hcl = New System.Windows.Forms.RadioButton()
        Me.rb_hr = New System.Windows.Forms.RadioButton()
        Me.tlp_aprobar_partes.SuspendLayout()
        Me.tlp_fecha_parte_visible.SuspendLayout()
        Me.tlp_responsable_parte_visible.SuspendLayout()
        Me.tlp_id_parte_visible.SuspendLayout()
        Me.gb_control_presencia.SuspendLayout()
        Me.tlp_control_presencia.SuspendLayout()
        Me.gb_origen.SuspendLayout()
        Me.tlp_origen.SuspendLayout()
        Me.gb_tipo_horas.SuspendLayout()
        Me.tlp_tipo_horas.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_aprobar_partes
        '
        Me.tlp_aprobar_partes.ColumnCount = 12
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 8.333333!))
        Me.tlp_aprobar_partes.Controls.Add(Me.bt_todos, 2, 0)
        Me.tlp_aprobar_partes.Controls.Add(Me.bt_cerrar, 1, 0)
        Me.tlp_aprobar_partes.Controls.Add(Me.gb_parte, 2, 2)
        Me.tlp_aprobar_partes.Controls.Add(Me.gb_partes_ptes, 0, 2)
        Me.tlp_aprobar_partes.Controls.Add(Me.bt_aprobar, 0, 0)
        Me.tlp_aprobar_partes.Controls.Add(Me.tlp_fecha_parte_visible, 3, 1)
        Me.tlp_aprobar_partes.Controls.Add(Me.tlp_responsable_parte_visible, 0, 1)
        Me.tlp_aprobar_partes.Controls.Add(Me.tlp_id_parte_visible, 2, 1)
        Me.tlp_aprobar_partes.Controls.Add(Me.gb_control_presencia, 9, 0)
        Me.tlp_aprobar_partes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_aprobar_partes.Location = New System.Drawing.Point(0, 0)
        Me.tlp_aprobar_partes.Name = "tlp_aprobar_partes"
        Me.tlp_aprobar_partes.RowCount = 3
        Me.tlp_aprobar_partes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 60.0!))
        Me.tlp_aprobar_partes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 60.0!))
        Me.tlp_aprobar_partes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_aprobar_partes.Size = New System.Drawing.Size(1455, 525)
        Me.tlp_aprobar_partes.TabIndex = 0
        '
        'bt_todos
        '
        Me.bt_todos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_todos.Location = New System.Drawing.Point(245, 3)
        Me.bt_todos.Name = "bt_todos"
        Me.bt_todos.Size = New System.Drawing.Size(115, 54)
        Me.bt_todos.TabIndex = 4
        Me.bt_todos.Text = "Ver todos"
        Me.bt_todos.UseVisualStyleBackColor = True
        '
        'bt_cerrar
        '
        Me.bt_cerrar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cerrar.Location = New System.Drawing.Point(124, 3)
        Me.bt_cerrar.Name = "bt_cerrar"
        Me.bt_cerrar.Size = New System.Drawing.Size(115, 54)
        Me.bt_cerrar.TabIndex = 3
        Me.bt_cerrar.Text = "CERRAR"
        Me.bt_cerrar.UseVisualStyleBackColor = True
        '
        'gb_parte
        '
        Me.tlp_aprobar_partes.SetColumnSpan(Me.gb_parte, 8)
        Me.gb_parte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_parte.Location = New System.Drawing.Point(245, 123)
        Me.gb_parte.Name = "gb_parte"
        Me.gb_parte.Size = New System.Drawing.Size(962, 399)
        Me.gb_parte.TabIndex = 1
        Me.gb_parte.TabStop = False
        Me.gb_parte.Text = "Parte"
        '
        'gb_partes_ptes
        '
        Me.tlp_aprobar_partes.SetColumnSpan(Me.gb_partes_ptes, 2)
        Me.gb_partes_ptes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_partes_ptes.Location = New System.Drawing.Point(3, 123)
        Me.gb_partes_ptes.Name = "gb_partes_ptes"
        Me.gb_partes_ptes.Size = New System.Drawing.Size(236, 399)
        Me.gb_partes_ptes.TabIndex = 0
        Me.gb_partes_ptes.TabStop = False
        Me.gb_partes_ptes.Text = "Partes_pendientes de aprobar/cerrar"
        '
        'bt_aprobar
        '
        Me.bt_aprobar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_aprobar.Location = New System.Drawing.Point(3, 3)
        Me.bt_aprobar.Name = "bt_aprobar"
        Me.bt_aprobar.Size = New System.Drawing.Size(115, 54)
        Me.bt_aprobar.TabIndex = 2
        Me.bt_aprobar.Text = "APROBAR"
        Me.bt_aprobar.UseVisualStyleBackColor = True
        '
        'tlp_fecha_parte_visible
        '
        Me.tlp_fecha_parte_visible.ColumnCount = 1
        Me.tlp_fecha_parte_visible.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_fecha_parte_visible.Controls.Add(Me.lb_fecha_parte_visible, 0, 0)
        Me.tlp_fecha_parte_visible.Controls.Add(Me.lb_fecha_parte_visible_dato, 0, 1)
        Me.tlp_fecha_parte_visible.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_fecha_parte_visible.Location = New System.Drawing.Point(366, 63)
        Me.tlp_fecha_parte_visible.Name = "tlp_fecha_parte_visible"
        Me.tlp_fecha_parte_visible.RowCount = 2
        Me.tlp_fecha_parte_visible.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_fecha_parte_visible.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_fecha_parte_visible.Size = New System.Drawing.Size(115, 54)
        Me.tlp_fecha_parte_visible.TabIndex = 6
        '
        'lb_fecha_parte_visible
        '
        Me.lb_fecha_parte_visible.AutoSize = True
        Me.lb_fecha_parte_visible.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha_parte_visible.Location = New System.Drawing.Point(3, 0)
        Me.lb_fecha_parte_visible.Name = "lb_fecha_parte_visible"
        Me.lb_fecha_parte_visible.Size = New System.Drawing.Size(109, 34)
        Me.lb_fecha_parte_visible.TabIndex = 0
        Me.lb_fecha_parte_visible.Text = "Fecha"
        Me.lb_fecha_parte_visible.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_fecha_parte_visible_dato
        '
        Me.lb_fecha_parte_visible_dato.AutoSize = True
        Me.lb_fecha_parte_visible_dato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha_parte_visible_dato.Location = New System.Drawing.Point(3, 34)
        Me.lb_fecha_parte_visible_dato.Name = "lb_fecha_parte_visible_dato"
        Me.lb_fecha_parte_visible_dato.Size = New System.Drawing.Size(109, 20)
        Me.lb_fecha_parte_visible_dato.TabIndex = 1
        Me.lb_fecha_parte_visible_dato.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_responsable_parte_visible
        '
        Me.tlp_responsable_parte_visible.ColumnCount = 1
        Me.tlp_aprobar_partes.SetColumnSpan(Me.tlp_responsable_parte_visible, 2)
        Me.tlp_responsable_parte_visible.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_responsable_parte_visible.Controls.Add(Me.lb_responsable_parte_visible, 0, 0)
        Me.tlp_responsable_parte_visible.Controls.Add(Me.lb_responsable_parte_visible_dato, 0, 1)
        Me.tlp_responsable_parte_visible.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_responsable_parte_visible.Location = New System.Drawing.Point(3, 63)
        Me.tlp_responsable_parte_visible.Name = "tlp_responsable_parte_visible"
        Me.tlp_responsable_parte_visible.RowCount = 2
        Me.tlp_responsable_parte_visible.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_responsable_parte_visible.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_responsable_parte_visible.Size = New System.Drawing.Size(236, 54)
        Me.tlp_responsable_parte_visible.TabIndex = 8
        '
        'lb_responsable_parte_visible
        '
        Me.lb_responsable_parte_visible.AutoSize = True
        Me.lb_responsable_parte_visible.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_responsable_parte_visible.Location = New System.Drawing.Point(3, 0)
        Me.lb_responsable_parte_visible.Name = "lb_responsable_parte_visible"
        Me.lb_responsable_parte_visible.Size = New System.Drawing.Size(230, 34)
        Me.lb_responsable_parte_visible.TabIndex = 0
        Me.lb_responsable_parte_visible.Text = "Responsable"
        Me.lb_responsable_parte_visible.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_responsable_parte_visible_dato
        '
        Me.lb_responsable_parte_visible_dato.AutoSize = True
        Me.lb_responsable_parte_visible_dato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_responsable_parte_visible_dato.Location = New System.Drawing.Point(3, 34)
        Me.lb_responsable_parte_visible_dato.Name = "lb_responsable_parte_visible_dato"
        Me.lb_responsable_parte_visible_dato.Size = New System.Drawing.Size(230, 20)
        Me.lb_responsable_parte_visible_dato.TabIndex = 1
        Me.lb_responsable_parte_visible_dato.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tlp_id_parte_visible
        '
        Me.tlp_id_parte_visible.ColumnCount = 1
        Me.tlp_id_parte_visible.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_id_parte_visible.Controls.Add(Me.lb_id_parte_visible, 0, 0)
        Me.tlp_id_parte_visible.Controls.Add(Me.lb_id_parte_visible_dato, 0, 1)
        Me.tlp_id_parte_visible.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_id_parte_visible.Location = New System.Drawing.Point(245, 63)
        Me.tlp_id_parte_visible.Name = "tlp_id_parte_visible"
        Me.tlp_id_parte_visible.RowCount = 2
        Me.tlp_id_parte_visible.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_id_parte_visible.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_id_parte_visible.Size = New System.Drawing.Size(115, 54)
        Me.tlp_id_parte_visible.TabIndex = 7
        '
        'lb_id_parte_visible
        '
        Me.lb_id_parte_visible.AutoSize = True
        Me.lb_id_parte_visible.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_id_parte_visible.Location = New System.Drawing.Point(3, 0)
        Me.lb_id_parte_visible.Name = "lb_id_parte_visible"
        Me.lb_id_parte_visible.Size = New System.Drawing.Size(109, 34)
        Me.lb_id_parte_visible.TabIndex = 0
        Me.lb_id_parte_visible.Text = "Número"
        Me.lb_id_parte_visible.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_id_parte_visible_dato
        '
        Me.lb_id_parte_visible_dato.AutoSize = True
        Me.lb_id_parte_visible_dato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_id_parte_visible_dato.Location = New System.Drawing.Point(3, 34)
        Me.lb_id_parte_visible_dato.Name = "lb_id_parte_visible_dato"
        Me.lb_id_parte_visible_dato.Size = New System.Drawing.Size(109, 20)
        Me.lb_id_parte_visible_dato.TabIndex = 1
        Me.lb_id_parte_visible_dato.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'gb_control_presencia
        '
        Me.tlp_aprobar_partes.SetColumnSpan(Me.gb_control_presencia, 2)
        Me.gb_control_presencia.Controls.Add(Me.tlp_control_presencia)
        Me.gb_control_presencia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_control_presencia.Location = New System.Drawing.Point(1092, 3)
        Me.gb_control_presencia.Name = "gb_control_presencia"
        Me.tlp_aprobar_partes.SetRowSpan(Me.gb_control_presencia, 2)
        Me.gb_control_presencia.Size = New System.Drawing.Size(236, 114)
        Me.gb_control_presencia.TabIndex = 11
        Me.gb_control_presencia.TabStop = False
        Me.gb_control_presencia.Text = "Control de presencia"
        '
        'tlp_control_presencia
        '
        Me.tlp_control_presencia.ColumnCount = 4
        Me.tlp_control_presencia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_presencia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_presencia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_presencia.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_presencia.Controls.Add(Me.gb_origen, 2, 2)
        Me.tlp_control_presencia.Controls.Add(Me.bt_presencia, 3, 0)
        Me.tlp_control_presencia.Controls.Add(Me.lb_f_inicio, 0, 0)
        Me.tlp_control_presencia.Controls.Add(Me.lb_f_fin, 0, 1)
        Me.tlp_control_presencia.Controls.Add(Me.dtp_inicio, 1, 0)
        Me.tlp_control_presencia.Controls.Add(Me.dtp_fin, 1, 1)
        Me.tlp_control_presencia.Controls.Add(Me.gb_tipo_horas, 0, 2)
        Me.tlp_control_presencia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_control_presencia.Location = New System.Drawing.Point(3, 16)
        Me.tlp_control_presencia.Name = "tlp_control_presencia"
        Me.tlp_control_presencia.RowCount = 4
        Me.tlp_control_presencia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_presencia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_presencia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_presencia.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_presencia.Size = New System.Drawing.Size(230, 95)
        Me.tlp_control_presencia.TabIndex = 0
        '
        'gb_origen
        '
        Me.tlp_control_presencia.SetColumnSpan(Me.gb_origen, 2)
        Me.gb_origen.Controls.Add(Me.tlp_origen)
        Me.gb_origen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_origen.Location = New System.Drawing.Point(117, 49)
        Me.gb_origen.Name = "gb_origen"
        Me.tlp_control_presencia.SetRowSpan(Me.gb_origen, 2)
        Me.gb_origen.Size = New System.Drawing.Size(110, 43)
        Me.gb_origen.TabIndex = 15
        Me.gb_origen.TabStop = False
        Me.gb_origen.Text = "Origen datos"
        '
        'tlp_origen
        '
        Me.tlp_origen.ColumnCount = 2
        Me.tlp_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_origen.Controls.Add(Me.rb_nobita, 1, 0)
        Me.tlp_origen.Controls.Add(Me.rb_dodo, 0, 0)
        Me.tlp_origen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_origen.Location = New System.Drawing.Point(3, 16)
        Me.tlp_origen.Name = "tlp_origen"
        Me.tlp_origen.RowCount = 1
        Me.tlp_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_origen.Size = New System.Drawing.Size(104, 24)
        Me.tlp_origen.TabIndex = 12
        '
        'rb_nobita
        '
        Me.rb_nobita.AccessibleDescription = "Nobita"
        Me.rb_nobita.AutoSize = True
        Me.rb_nobita.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_nobita.Location = New System.Drawing.Point(55, 3)
        Me.rb_nobita.Name = "rb_nobita"
        Me.rb_nobita.Size = New System.Drawing.Size(46, 18)
        Me.rb_nobita.TabIndex = 13
        Me.rb_nobita.Text = "Nobita"
        Me.rb_nobita.UseVisualStyleBackColor = True
        Me.rb_nobita.Visible = False
        '
        'rb_dodo
        '
        Me.rb_dodo.AccessibleDescription = "DodoM"
        Me.rb_dodo.AutoSize = True
        Me.rb_dodo.Checked = True
        Me.rb_dodo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_dodo.Location = New System.Drawing.Point(3, 3)
        Me.rb_dodo.Name = "rb_dodo"
        Me.rb_dodo.Size = New System.Drawing.Size(46, 18)
        Me.rb_dodo.TabIndex = 12
        Me.rb_dodo.TabStop = True
        Me.rb_dodo.Text = "JalnoVio"
        Me.rb_dodo.UseVisualStyleBackColor = True
        '
        'bt_presencia
        '
        Me.bt_presencia.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_presencia.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_presencia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_presencia.Location = New System.Drawing.Point(174, 3)
        Me.bt_presencia.Name = "bt_presencia"
        Me.tlp_control_presencia.SetRowSpan(Me.bt_presencia, 2)
        Me.bt_presencia.Size = New System.Drawing.Size(53, 40)
        Me.bt_presencia.TabIndex = 11
        Me.bt_presencia.UseVisualStyleBackColor = True
        '
        'lb_f_inicio
        '
        Me.lb_f_inicio.AutoSize = True
        Me.lb_f_inicio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_f_inicio.Location = New System.Drawing.Point(3, 0)
        Me.lb_f_inicio.Name = "lb_f_inicio"
        Me.lb_f_inicio.Size = New System.Drawing.Size(51, 23)
        Me.lb_f_inicio.TabIndex = 0
        Me.lb_f_inicio.Text = "F. Inicio"
        Me.lb_f_inicio.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_f_fin
        '
        Me.lb_f_fin.AutoSize = True
        Me.lb_f_fin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_f_fin.Location = New System.Drawing.Point(3, 23)
        Me.lb_f_fin.Name = "lb_f_fin"
        Me.lb_f_fin.Size = New System.Drawing.Size(51, 23)
        Me.lb_f_fin.TabIndex = 1
        Me.lb_f_fin.Text = "F. Fin"
        Me.lb_f_fin.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dtp_inicio
        '
        Me.tlp_control_presencia.SetColumnSpan(Me.dtp_inicio, 2)
        Me.dtp_inicio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_inicio.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_inicio.Location = New System.Drawing.Point(60, 3)
        Me.dtp_inicio.Name = "dtp_inicio"
        Me.dtp_inicio.Size = New System.Drawing.Size(108, 20)
        Me.dtp_inicio.TabIndex = 9
        '
        'dtp_fin
        '
        Me.tlp_control_presencia.SetColumnSpan(Me.dtp_fin, 2)
        Me.dtp_fin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_fin.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_fin.Location = New System.Drawing.Point(60, 26)
        Me.dtp_fin.Name = "dtp_fin"
        Me.dtp_fin.Size = New System.Drawing.Size(108, 20)
        Me.dtp_fin.TabIndex = 10
        '
        'gb_tipo_horas
        '
        Me.tlp_control_presencia.SetColumnSpan(Me.gb_tipo_horas, 2)
        Me.gb_tipo_horas.Controls.Add(Me.tlp_tipo_horas)
        Me.gb_tipo_horas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipo_horas.Location = New System.Drawing.Point(3, 49)
        Me.gb_tipo_horas.Name = "gb_tipo_horas"
        Me.tlp_control_presencia.SetRowSpan(Me.gb_tipo_horas, 2)
        Me.gb_tipo_horas.Size = New System.Drawing.Size(108, 43)
        Me.gb_tipo_horas.TabIndex = 14
        Me.gb_tipo_horas.TabStop = False
        Me.gb_tipo_horas.Text = "Hr/Hcl"
        '
        'tlp_tipo_horas
        '
        Me.tlp_tipo_horas.ColumnCount = 2
        Me.tlp_tipo_horas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_tipo_horas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_tipo_horas.Controls.Add(Me.rb_hcl, 1, 0)
        Me.tlp_tipo_horas.Controls.Add(Me.rb_hr, 0, 0)
        Me.tlp_tipo_horas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_tipo_horas.Location = New System.Drawing.Point(3, 16)
        Me.tlp_tipo_horas.Name = "tlp_tipo_horas"
        Me.tlp_tipo_horas.RowCount = 1
        Me.tlp_tipo_horas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_tipo_horas.Size = New System.Drawing.Size(102, 24)
        Me.tlp_tipo_horas.TabIndex = 12
        '
        'rb_hcl
        '
        Me.rb_hcl.AccessibleDescription = "hcl"
        Me.rb_hcl.AutoSize = True
        Me.rb_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_hcl.Location = New System.Drawing.Point(54, 3)
        Me.rb_hcl.Name = "rb_hcl"
        Me.rb_hcl.Size = New System.Drawing.Size(45, 18)
        Me.rb_hcl.TabIndex = 13
        Me.rb_hcl.Text = "Hcl"
        Me.rb_hcl.UseVisualStyleBackColor = True
        '
        'rb_hr
        '
        Me.rb_hr.AccessibleDescription = "hr"
        Me.rb_hr.AutoSize = True
        Me.rb_hr.Checked = True
        Me.rb_hr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_hr.Location = New System.Drawing.Point(3, 3)
        Me.rb_hr.Name = "rb_hr"
        Me.rb_hr.Size = New System.Drawing.Size(45, 18)
        Me.rb_hr.TabIndex = 12
        Me.rb_hr.TabStop = True
        Me.rb_hr.Text = "Hr"
        Me.rb_hr.UseVisualStyleBackColor = True
        '
        'AprobarPartes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1455, 525)
        Me.Controls.Add(Me.tlp_aprobar_partes)
        Me.Name = "AprobarPartes"
        Me.Text = "AprobarPartes(Asunto)"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_aprobar_partes.ResumeLayout(False)
        Me.tlp_fecha_parte_visible.ResumeLayout(False)
        Me.tlp_fecha_parte_visible.PerformLayout()
        Me.tlp_responsable_parte_visible.ResumeLayout(False)
        Me.tlp_responsable_parte_visible.PerformLayout()
        Me.tlp_id_parte_visible.ResumeLayout(False)
        Me.tlp_id_parte_visible.PerformLayout()
        Me.gb_control_presencia.ResumeLayout(False)
        Me.tlp_control_presencia.ResumeLayout(False)
        Me.tlp_control_presencia.PerformLayout()
        Me.gb_origen.ResumeLayout(False)
        Me.tlp_origen.ResumeLayout(False)
        Me.tlp_origen.PerformLayout()
        Me.gb_tipo_horas.ResumeLayout(False)
        Me.tlp_tipo_horas.ResumeLayout(False)
        Me.tlp_tipo_horas.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_aprobar_partes As TableLayoutPanel
    Friend WithEvents gb_partes_ptes As GroupBox
    Friend WithEvents bt_todos As Button
    Friend WithEvents bt_cerrar As Button
    Friend WithEvents gb_parte As GroupBox
    Friend WithEvents bt_aprobar As Button
    Friend WithEvents dgv_parte As DataGridView
    Friend WithEvents tlp_fecha_parte_visible As TableLayoutPanel
    Friend WithEvents lb_fecha_parte_visible As Label
    Friend WithEvents lb_fecha_parte_visible_dato As Label
    Friend WithEvents tlp_responsable_parte_visible As TableLayoutPanel
    Friend WithEvents lb_responsable_parte_visible As Label
    Friend WithEvents lb_responsable_parte_visible_dato As Label
    Friend WithEvents tlp_id_parte_visible As TableLayoutPanel
    Friend WithEvents lb_id_parte_visible As Label
    Friend WithEvents lb_id_parte_visible_dato As Label

    Friend WithEvents dtp_inicio As DateTimePicker
    Friend WithEvents dtp_fin As DateTimePicker
    Friend WithEvents gb_control_presencia As GroupBox
    Friend WithEvents tlp_control_presencia As TableLayoutPanel
    Friend WithEvents bt_presencia As Button
    Private WithEvents lb_f_inicio As Label
    Friend WithEvents lb_f_fin As Label
    Friend WithEvents rb_hr As RadioButton
    Friend WithEvents rb_hcl As RadioButton
    Friend WithEvents gb_origen As GroupBox
    Friend WithEvents rb_dodo As RadioButton
    Friend WithEvents rb_nobita As RadioButton
    Friend WithEvents gb_tipo_horas As GroupBox
    Friend WithEvents tlp_origen As TableLayoutPanel
    Friend WithEvents tlp_tipo_horas As TableLayoutPanel
End Class
