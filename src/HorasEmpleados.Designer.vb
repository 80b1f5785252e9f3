Partial Class HorasEmpleados
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HorasEmpleados))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.Cargar_empleados_worker = New System.ComponentModel.BackgroundWorker()
        Me.gb_jefeequipo = New System.Windows.Forms.GroupBox()
        Me.tb_jefe_equipo = New System.Windows.Forms.TextBox()
        Me.tlp_horas_empleados = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_duplicar_parte = New System.Windows.Forms.Button()
        Me.bt_añadir_empleado_a_parte_existente = New System.Windows.Forms.Button()
        Me.bt_guardar = New System.Windows.Forms.Button()
        Me.gb_parte_trabajo = New System.Windows.Forms.GroupBox()
        Me.tlp_parte_trabajo = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_cambiar_fecha_parte = New System.Windows.Forms.Button()
        Me.bt_eliminar_parte = New System.Windows.Forms.Button()
        Me.bt_ver_parte = New System.Windows.Forms.Button()
        Me.gb_multiempleados = New System.Windows.Forms.GroupBox()
        Me.spc_multiempleados = New System.Windows.Forms.SplitContainer()
        Me.tlp_multiempleados_opciones = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_empleado_parte_seleccionado = New System.Windows.Forms.Button()
        Me.gb_grabar_si = New System.Windows.Forms.GroupBox()
        Me.tb_grabar_si = New System.Windows.Forms.TextBox()
        Me.gb_Empl_Selec = New System.Windows.Forms.GroupBox()
        Me.tb_Empl_Selec = New System.Windows.Forms.TextBox()
        Me.gb_total_empl = New System.Windows.Forms.GroupBox()
        Me.tb_total_empl = New System.Windows.Forms.TextBox()
        Me.gb_eliminar_empleado = New System.Windows.Forms.GroupBox()
        Me.tlp_eliminar_empleado = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_eliminar_empleado = New System.Windows.Forms.Button()
        Me.gb_activar_empleados = New System.Windows.Forms.GroupBox()
        Me.tlp_activar_empleados = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_activar_empleados_ninguno = New System.Windows.Forms.Button()
        Me.bt_activar_empleados_todos = New System.Windows.Forms.Button()
        Me.tlp_nombre_empleados = New System.Windows.Forms.TableLayoutPanel()
        Me.tlp_seleccionar = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_sel_empleado = New System.Windows.Forms.Button()
        Me.bt_sel_jefe_equipo = New System.Windows.Forms.Button()
        Me.gb_orden_trabajo = New System.Windows.Forms.GroupBox()
        Me.tlp_orden_trabajo = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_incidencias = New System.Windows.Forms.GroupBox()
        Me.tlp_ausencias = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_horas_cantidad = New System.Windows.Forms.GroupBox()
        Me.tlp_control_horas = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_cambio_asunto = New System.Windows.Forms.GroupBox()
        Me.tb_cambio_asunto = New System.Windows.Forms.TextBox()
        Me.bt_id_parte = New System.Windows.Forms.Button()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.tb_observaciones = New System.Windows.Forms.TextBox()
        Me.gb_firma_permisos = New System.Windows.Forms.GroupBox()
        Me.tlp_resumen_hr_hcl = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_precio_hr_ejecutado = New System.Windows.Forms.Label()
        Me.lb_hr = New System.Windows.Forms.Label()
        Me.lb_precio_hr_comprometido = New System.Windows.Forms.Label()
        Me.lb_precio_hcl_comprometido = New System.Windows.Forms.Label()
        Me.lb_hcl = New System.Windows.Forms.Label()
        Me.lb_precio_hcl_ejecutado = New System.Windows.Forms.Label()
        Me.bt_desglose_ot = New System.Windows.Forms.Button()
        Me.gb_tipos_especiales = New System.Windows.Forms.GroupBox()
        Me.tlp_tipos_especiales = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_plus = New System.Windows.Forms.Button()
        Me.bt_festiva = New System.Windows.Forms.Button()
        Me.bt_reten = New System.Windows.Forms.Button()
        Me.bt_nocturna = New System.Windows.Forms.Button()
        Me.bt_taller = New System.Windows.Forms.Button()
        Me.bt_administracion = New System.Windows.Forms.Button()
        Me.gb_improductivos = New System.Windows.Forms.GroupBox()
        Me.tlp_improductivos = New System.Windows.Forms.TableLayoutPanel()
        Me.nud_e_improductivos = New System.Windows.Forms.NumericUpDown()
        Me.bt_e_improductivos = New System.Windows.Forms.Button()
        Me.bt_n_improductivos = New System.Windows.Forms.Button()
        Me.nud_n_improductivos = New System.Windows.Forms.NumericUpDown()
        Me.cb_improductivos = New System.Windows.Forms.ComboBox()
        Me.tlp_horas_reales = New System.Windows.Forms.TableLayoutPanel()
        Me.nud_e = New System.Windows.Forms.NumericUpDown()
        Me.bt_impr = New System.Windows.Forms.Button()
        Me.bt_cliente = New System.Windows.Forms.Button()
        Me.bt_hcl = New System.Windows.Forms.Button()
        Me.bt_hr = New System.Windows.Forms.Button()
        Me.nud_n = New System.Windows.Forms.NumericUpDown()
        Me.tlp_tipo_hora_cliente = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_tipo_hora_cliente = New System.Windows.Forms.Button()
        Me.cb_tipo_hora_cliente = New System.Windows.Forms.ComboBox()
        Me.gb_hcl = New System.Windows.Forms.GroupBox()
        Me.tlp_hcl = New System.Windows.Forms.TableLayoutPanel()
        Me.nud_e_hcl = New System.Windows.Forms.NumericUpDown()
        Me.bt_e_hcl = New System.Windows.Forms.Button()
        Me.bt_n_hcl = New System.Windows.Forms.Button()
        Me.nud_n_hcl = New System.Windows.Forms.NumericUpDown()
        Me.gb_subasuntos = New System.Windows.Forms.GroupBox()
        Me.gb_empleado = New System.Windows.Forms.GroupBox()
        Me.tlp_empleado = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_empleado = New System.Windows.Forms.TextBox()
        Me.lbx_empleado = New System.Windows.Forms.ListBox()
        Me.dgv_resumen = New System.Windows.Forms.DataGridView()
        Me.lb_fecha = New System.Windows.Forms.Label()
        Me.dtp_fecha = New System.Windows.Forms.DateTimePicker()
        Me.bt_aprobar_cerrar = New System.Windows.Forms.Button()
        Me.gb_botones_modificar = New System.Windows.Forms.GroupBox()
        Me.tlp_botones_modificar = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_modificar_tipo_hora_cliente = New System.Windows.Forms.Button()
        Me.bt_modificar_tipo_hora = New System.Windows.Forms.Button()
        Me.bt_modificar_ot = New System.Windows.Forms.Button()
        Me.bt_modificar_subasunto = New System.Windows.Forms.Button()
        Me.bt_modificar_horas = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.ListBox1 = New System.Windows.Forms.ListBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.gb_jefeequipo.SuspendLayout()
        Me.tlp_horas_empleados.SuspendLayout()
        Me.gb_parte_trabajo.SuspendLayout()
        Me.tlp_parte_trabajo.SuspendLayout()
        Me.gb_multiempleados.SuspendLayout()
        CType(Me.spc_multiempleados, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.spc_multiempleados.Panel1.SuspendLayout()
        Me.spc_multiempleados.Panel2.SuspendLayout()
        Me.spc_multiempleados.SuspendLayout()
        Me.tlp_multiempleados_opciones.SuspendLayout()
        Me.gb_grabar_si.SuspendLayout()
        Me.gb_Empl_Selec.SuspendLayout()
        Me.gb_total_empl.SuspendLayout()
        Me.gb_eliminar_empleado.SuspendLayout()
        Me.tlp_eliminar_empleado.SuspendLayout()
        Me.gb_activar_empleados.SuspendLayout()
        Me.tlp_activar_empleados.SuspendLayout()
        Me.tlp_seleccionar.SuspendLayout()
        Me.gb_orden_trabajo.SuspendLayout()
        Me.gb_incidencias.SuspendLayout()
        Me.gb_horas_cantidad.SuspendLayout()
        Me.tlp_control_horas.SuspendLayout()
        Me.gb_cambio_asunto.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.gb_firma_permisos.SuspendLayout()
        Me.tlp_resumen_hr_hcl.SuspendLayout()
        Me.gb_tipos_especiales.SuspendLayout()
        Me.tlp_tipos_especiales.SuspendLayout()
        Me.gb_improductivos.SuspendLayout()
        Me.tlp_improductivos.SuspendLayout()
        CType(Me.nud_e_improductivos, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud_n_improductivos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlp_horas_reales.SuspendLayout()
        CType(Me.nud_e, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud_n, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlp_tipo_hora_cliente.SuspendLayout()
        Me.gb_hcl.SuspendLayout()
        Me.tlp_hcl.SuspendLayout()
        CType(Me.nud_e_hcl, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud_n_hcl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gb_empleado.SuspendLayout()
        Me.tlp_empleado.SuspendLayout()
        CType(Me.dgv_resumen, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gb_botones_modificar.SuspendLayout()
        Me.tlp_botones_modificar.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'gb_jefeequipo
        '
        Me.tlp_horas_empleados.SetColumnSpan(Me.gb_jefeequipo, 2)
        Me.gb_jefeequipo.Controls.Add(Me.tb_jefe_equipo)
        Me.gb_jefeequipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_jefeequipo.Location = New System.Drawing.Point(142, 165)
        Me.gb_jefeequipo.Name = "gb_jefeequipo"
        Me.tlp_horas_empleados.SetRowSpan(Me.gb_jefeequipo, 2)
        Me.gb_jefeequipo.Size = New System.Drawing.Size(272, 48)
        Me.gb_jefeequipo.TabIndex = 7
        Me.gb_jefeequipo.TabStop = False
        Me.gb_jefeequipo.Text = "Jefe de Equipo / Responsable"
        '
        'tb_jefe_equipo
        '
        Me.tb_jefe_equipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_jefe_equipo.Enabled = False
        Me.tb_jefe_equipo.Location = New System.Drawing.Point(3, 16)
        Me.tb_jefe_equipo.Margin = New System.Windows.Forms.Padding(1)
        Me.tb_jefe_equipo.Name = "tb_jefe_equipo"
        Me.tb_jefe_equipo.Size = New System.Drawing.Size(266, 20)
        Me.tb_jefe_equipo.TabIndex = 4
        '
        'tlp_horas_empleados
        '
        Me.tlp_horas_empleados.ColumnCount = 10
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_horas_empleados.Controls.Add(Me.bt_duplicar_parte, 8, 10)
        Me.tlp_horas_empleados.Controls.Add(Me.bt_añadir_empleado_a_parte_existente, 5, 10)
        Me.tlp_horas_empleados.Controls.Add(Me.bt_guardar, 4, 10)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_parte_trabajo, 1, 0)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_multiempleados, 0, 8)
        Me.tlp_horas_empleados.Controls.Add(Me.tlp_seleccionar, 3, 6)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_orden_trabajo, 0, 2)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_incidencias, 8, 0)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_horas_cantidad, 4, 0)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_subasuntos, 0, 20)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_empleado, 2, 0)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_jefeequipo, 1, 6)
        Me.tlp_horas_empleados.Controls.Add(Me.dgv_resumen, 4, 11)
        Me.tlp_horas_empleados.Controls.Add(Me.lb_fecha, 0, 0)
        Me.tlp_horas_empleados.Controls.Add(Me.dtp_fecha, 0, 1)
        Me.tlp_horas_empleados.Controls.Add(Me.bt_aprobar_cerrar, 9, 10)
        Me.tlp_horas_empleados.Controls.Add(Me.gb_botones_modificar, 6, 10)
        Me.tlp_horas_empleados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_horas_empleados.Location = New System.Drawing.Point(0, 0)
        Me.tlp_horas_empleados.Name = "tlp_horas_empleados"
        Me.tlp_horas_empleados.RowCount = 25
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_empleados.Size = New System.Drawing.Size(1394, 697)
        Me.tlp_horas_empleados.TabIndex = 0
        '
        'bt_duplicar_parte
        '
        Me.bt_duplicar_parte.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_duplicar_parte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_duplicar_parte.Location = New System.Drawing.Point(1114, 270)
        Me.bt_duplicar_parte.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.bt_duplicar_parte.Name = "bt_duplicar_parte"
        Me.bt_duplicar_parte.Size = New System.Drawing.Size(135, 27)
        Me.bt_duplicar_parte.TabIndex = 24
        Me.bt_duplicar_parte.Text = "Duplicar Parte"
        Me.bt_duplicar_parte.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_duplicar_parte.UseVisualStyleBackColor = True
        '
        'bt_añadir_empleado_a_parte_existente
        '
        Me.bt_añadir_empleado_a_parte_existente.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_añadir_empleado_a_parte_existente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_añadir_empleado_a_parte_existente.Location = New System.Drawing.Point(697, 270)
        Me.bt_añadir_empleado_a_parte_existente.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.bt_añadir_empleado_a_parte_existente.Name = "bt_añadir_empleado_a_parte_existente"
        Me.bt_añadir_empleado_a_parte_existente.Size = New System.Drawing.Size(135, 27)
        Me.bt_añadir_empleado_a_parte_existente.TabIndex = 21
        Me.bt_añadir_empleado_a_parte_existente.Text = "Seleccionar parte Existente"
        Me.bt_añadir_empleado_a_parte_existente.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_añadir_empleado_a_parte_existente.UseVisualStyleBackColor = True
        '
        'bt_guardar
        '
        Me.bt_guardar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_guardar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar.Location = New System.Drawing.Point(558, 270)
        Me.bt_guardar.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.bt_guardar.Name = "bt_guardar"
        Me.bt_guardar.Size = New System.Drawing.Size(135, 27)
        Me.bt_guardar.TabIndex = 20
        Me.bt_guardar.Text = "Guardar"
        Me.bt_guardar.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_guardar.UseVisualStyleBackColor = True
        '
        'gb_parte_trabajo
        '
        Me.gb_parte_trabajo.Controls.Add(Me.tlp_parte_trabajo)
        Me.gb_parte_trabajo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_parte_trabajo.Location = New System.Drawing.Point(142, 3)
        Me.gb_parte_trabajo.Name = "gb_parte_trabajo"
        Me.tlp_horas_empleados.SetRowSpan(Me.gb_parte_trabajo, 6)
        Me.gb_parte_trabajo.Size = New System.Drawing.Size(133, 156)
        Me.gb_parte_trabajo.TabIndex = 19
        Me.gb_parte_trabajo.TabStop = False
        Me.gb_parte_trabajo.Text = "Parte de Trabajo"
        '
        'tlp_parte_trabajo
        '
        Me.tlp_parte_trabajo.ColumnCount = 3
        Me.tlp_parte_trabajo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_parte_trabajo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_parte_trabajo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_parte_trabajo.Controls.Add(Me.bt_cambiar_fecha_parte, 2, 0)
        Me.tlp_parte_trabajo.Controls.Add(Me.bt_eliminar_parte, 1, 0)
        Me.tlp_parte_trabajo.Controls.Add(Me.bt_ver_parte, 0, 0)
        Me.tlp_parte_trabajo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_parte_trabajo.Location = New System.Drawing.Point(3, 16)
        Me.tlp_parte_trabajo.Margin = New System.Windows.Forms.Padding(1)
        Me.tlp_parte_trabajo.Name = "tlp_parte_trabajo"
        Me.tlp_parte_trabajo.RowCount = 3
        Me.tlp_parte_trabajo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 35.0!))
        Me.tlp_parte_trabajo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlp_parte_trabajo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_parte_trabajo.Size = New System.Drawing.Size(127, 137)
        Me.tlp_parte_trabajo.TabIndex = 8
        '
        'bt_cambiar_fecha_parte
        '
        Me.bt_cambiar_fecha_parte.BackgroundImage = My.Resources.Resources.calendario
        Me.bt_cambiar_fecha_parte.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_cambiar_fecha_parte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cambiar_fecha_parte.Location = New System.Drawing.Point(86, 0)
        Me.bt_cambiar_fecha_parte.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.bt_cambiar_fecha_parte.Name = "bt_cambiar_fecha_parte"
        Me.bt_cambiar_fecha_parte.Size = New System.Drawing.Size(39, 35)
        Me.bt_cambiar_fecha_parte.TabIndex = 24
        Me.bt_cambiar_fecha_parte.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_cambiar_fecha_parte.UseVisualStyleBackColor = True
        '
        'bt_eliminar_parte
        '
        Me.bt_eliminar_parte.BackgroundImage = My.Resources.Resources.menos1
        Me.bt_eliminar_parte.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_eliminar_parte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_eliminar_parte.Location = New System.Drawing.Point(44, 0)
        Me.bt_eliminar_parte.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.bt_eliminar_parte.Name = "bt_eliminar_parte"
        Me.bt_eliminar_parte.Size = New System.Drawing.Size(38, 35)
        Me.bt_eliminar_parte.TabIndex = 23
        Me.bt_eliminar_parte.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_eliminar_parte.UseVisualStyleBackColor = True
        '
        'bt_ver_parte
        '
        Me.bt_ver_parte.BackgroundImage = My.Resources.Resources.ojo
        Me.bt_ver_parte.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_ver_parte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_ver_parte.Location = New System.Drawing.Point(2, 0)
        Me.bt_ver_parte.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.bt_ver_parte.Name = "bt_ver_parte"
        Me.bt_ver_parte.Size = New System.Drawing.Size(38, 35)
        Me.bt_ver_parte.TabIndex = 22
        Me.bt_ver_parte.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_ver_parte.UseVisualStyleBackColor = True
        '
        'gb_multiempleados
        '
        Me.tlp_horas_empleados.SetColumnSpan(Me.gb_multiempleados, 4)
        Me.gb_multiempleados.Controls.Add(Me.spc_multiempleados)
        Me.gb_multiempleados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_multiempleados.Location = New System.Drawing.Point(3, 219)
        Me.gb_multiempleados.Name = "gb_multiempleados"
        Me.tlp_horas_empleados.SetRowSpan(Me.gb_multiempleados, 12)
        Me.gb_multiempleados.Size = New System.Drawing.Size(550, 318)
        Me.gb_multiempleados.TabIndex = 18
        Me.gb_multiempleados.TabStop = False
        Me.gb_multiempleados.Text = "MultiEmpleados"
        '
        'spc_multiempleados
        '
        Me.spc_multiempleados.Cursor = System.Windows.Forms.Cursors.HSplit
        Me.spc_multiempleados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.spc_multiempleados.Location = New System.Drawing.Point(3, 16)
        Me.spc_multiempleados.Name = "spc_multiempleados"
        Me.spc_multiempleados.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'spc_multiempleados.Panel1
        '
        Me.spc_multiempleados.Panel1.Controls.Add(Me.tlp_multiempleados_opciones)
        '
        'spc_multiempleados.Panel2
        '
        Me.spc_multiempleados.Panel2.Controls.Add(Me.tlp_nombre_empleados)
        Me.spc_multiempleados.Size = New System.Drawing.Size(544, 299)
        Me.spc_multiempleados.SplitterDistance = 58
        Me.spc_multiempleados.SplitterWidth = 3
        Me.spc_multiempleados.TabIndex = 0
        '
        'tlp_multiempleados_opciones
        '
        Me.tlp_multiempleados_opciones.ColumnCount = 7
        Me.tlp_multiempleados_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_multiempleados_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_multiempleados_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_multiempleados_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_multiempleados_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_multiempleados_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_multiempleados_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 14.28571!))
        Me.tlp_multiempleados_opciones.Controls.Add(Me.bt_empleado_parte_seleccionado, 2, 0)
        Me.tlp_multiempleados_opciones.Controls.Add(Me.gb_grabar_si, 4, 0)
        Me.tlp_multiempleados_opciones.Controls.Add(Me.gb_Empl_Selec, 3, 0)
        Me.tlp_multiempleados_opciones.Controls.Add(Me.gb_total_empl, 6, 0)
        Me.tlp_multiempleados_opciones.Controls.Add(Me.gb_eliminar_empleado, 0, 0)
        Me.tlp_multiempleados_opciones.Controls.Add(Me.gb_activar_empleados, 5, 0)
        Me.tlp_multiempleados_opciones.Cursor = System.Windows.Forms.Cursors.Default
        Me.tlp_multiempleados_opciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_multiempleados_opciones.Location = New System.Drawing.Point(0, 0)
        Me.tlp_multiempleados_opciones.Name = "tlp_multiempleados_opciones"
        Me.tlp_multiempleados_opciones.RowCount = 1
        Me.tlp_multiempleados_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_multiempleados_opciones.Size = New System.Drawing.Size(544, 58)
        Me.tlp_multiempleados_opciones.TabIndex = 0
        '
        'bt_empleado_parte_seleccionado
        '
        Me.bt_empleado_parte_seleccionado.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_empleado_parte_seleccionado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_empleado_parte_seleccionado.Location = New System.Drawing.Point(156, 0)
        Me.bt_empleado_parte_seleccionado.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.bt_empleado_parte_seleccionado.Name = "bt_empleado_parte_seleccionado"
        Me.bt_empleado_parte_seleccionado.Size = New System.Drawing.Size(73, 58)
        Me.bt_empleado_parte_seleccionado.TabIndex = 21
        Me.bt_empleado_parte_seleccionado.Text = "Recuperar empleados"
        Me.bt_empleado_parte_seleccionado.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_empleado_parte_seleccionado.UseVisualStyleBackColor = True
        '
        'gb_grabar_si
        '
        Me.gb_grabar_si.Controls.Add(Me.tb_grabar_si)
        Me.gb_grabar_si.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_grabar_si.Location = New System.Drawing.Point(309, 1)
        Me.gb_grabar_si.Margin = New System.Windows.Forms.Padding(1)
        Me.gb_grabar_si.Name = "gb_grabar_si"
        Me.gb_grabar_si.Size = New System.Drawing.Size(75, 56)
        Me.gb_grabar_si.TabIndex = 12
        Me.gb_grabar_si.TabStop = False
        Me.gb_grabar_si.Text = "Grabar Sí"
        '
        'tb_grabar_si
        '
        Me.tb_grabar_si.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_grabar_si.Enabled = False
        Me.tb_grabar_si.Location = New System.Drawing.Point(3, 16)
        Me.tb_grabar_si.Name = "tb_grabar_si"
        Me.tb_grabar_si.Size = New System.Drawing.Size(69, 20)
        Me.tb_grabar_si.TabIndex = 0
        Me.tb_grabar_si.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'gb_Empl_Selec
        '
        Me.gb_Empl_Selec.Controls.Add(Me.tb_Empl_Selec)
        Me.gb_Empl_Selec.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_Empl_Selec.Location = New System.Drawing.Point(232, 1)
        Me.gb_Empl_Selec.Margin = New System.Windows.Forms.Padding(1)
        Me.gb_Empl_Selec.Name = "gb_Empl_Selec"
        Me.gb_Empl_Selec.Size = New System.Drawing.Size(75, 56)
        Me.gb_Empl_Selec.TabIndex = 11
        Me.gb_Empl_Selec.TabStop = False
        Me.gb_Empl_Selec.Text = "Empl Selec"
        '
        'tb_Empl_Selec
        '
        Me.tb_Empl_Selec.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_Empl_Selec.Enabled = False
        Me.tb_Empl_Selec.Location = New System.Drawing.Point(3, 16)
        Me.tb_Empl_Selec.Name = "tb_Empl_Selec"
        Me.tb_Empl_Selec.Size = New System.Drawing.Size(69, 20)
        Me.tb_Empl_Selec.TabIndex = 0
        Me.tb_Empl_Selec.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'gb_total_empl
        '
        Me.gb_total_empl.Controls.Add(Me.tb_total_empl)
        Me.gb_total_empl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_total_empl.Location = New System.Drawing.Point(463, 1)
        Me.gb_total_empl.Margin = New System.Windows.Forms.Padding(1)
        Me.gb_total_empl.Name = "gb_total_empl"
        Me.gb_total_empl.Size = New System.Drawing.Size(80, 56)
        Me.gb_total_empl.TabIndex = 10
        Me.gb_total_empl.TabStop = False
        Me.gb_total_empl.Text = "Total Empl"
        '
        'tb_total_empl
        '
        Me.tb_total_empl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_total_empl.Enabled = False
        Me.tb_total_empl.Location = New System.Drawing.Point(3, 16)
        Me.tb_total_empl.Name = "tb_total_empl"
        Me.tb_total_empl.Size = New System.Drawing.Size(74, 20)
        Me.tb_total_empl.TabIndex = 0
        Me.tb_total_empl.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'gb_eliminar_empleado
        '
        Me.gb_eliminar_empleado.Controls.Add(Me.tlp_eliminar_empleado)
        Me.gb_eliminar_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_eliminar_empleado.Location = New System.Drawing.Point(1, 1)
        Me.gb_eliminar_empleado.Margin = New System.Windows.Forms.Padding(1)
        Me.gb_eliminar_empleado.Name = "gb_eliminar_empleado"
        Me.gb_eliminar_empleado.Size = New System.Drawing.Size(75, 56)
        Me.gb_eliminar_empleado.TabIndex = 9
        Me.gb_eliminar_empleado.TabStop = False
        Me.gb_eliminar_empleado.Text = "Eliminar"
        '
        'tlp_eliminar_empleado
        '
        Me.tlp_eliminar_empleado.ColumnCount = 2
        Me.tlp_eliminar_empleado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_eliminar_empleado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_eliminar_empleado.Controls.Add(Me.bt_eliminar_empleado, 0, 0)
        Me.tlp_eliminar_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_eliminar_empleado.Location = New System.Drawing.Point(3, 16)
        Me.tlp_eliminar_empleado.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_eliminar_empleado.Name = "tlp_eliminar_empleado"
        Me.tlp_eliminar_empleado.RowCount = 1
        Me.tlp_eliminar_empleado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_eliminar_empleado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.tlp_eliminar_empleado.Size = New System.Drawing.Size(69, 37)
        Me.tlp_eliminar_empleado.TabIndex = 0
        '
        'bt_eliminar_empleado
        '
        Me.bt_eliminar_empleado.BackgroundImage = My.Resources.Resources.menos1
        Me.bt_eliminar_empleado.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.tlp_eliminar_empleado.SetColumnSpan(Me.bt_eliminar_empleado, 2)
        Me.bt_eliminar_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_eliminar_empleado.Location = New System.Drawing.Point(3, 3)
        Me.bt_eliminar_empleado.Name = "bt_eliminar_empleado"
        Me.bt_eliminar_empleado.Size = New System.Drawing.Size(63, 31)
        Me.bt_eliminar_empleado.TabIndex = 0
        Me.bt_eliminar_empleado.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_eliminar_empleado.UseVisualStyleBackColor = True
        '
        'gb_activar_empleados
        '
        Me.gb_activar_empleados.Controls.Add(Me.tlp_activar_empleados)
        Me.gb_activar_empleados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_activar_empleados.Location = New System.Drawing.Point(386, 1)
        Me.gb_activar_empleados.Margin = New System.Windows.Forms.Padding(1)
        Me.gb_activar_empleados.Name = "gb_activar_empleados"
        Me.gb_activar_empleados.Size = New System.Drawing.Size(75, 56)
        Me.gb_activar_empleados.TabIndex = 8
        Me.gb_activar_empleados.TabStop = False
        Me.gb_activar_empleados.Text = "Activar"
        '
        'tlp_activar_empleados
        '
        Me.tlp_activar_empleados.ColumnCount = 2
        Me.tlp_activar_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_activar_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_activar_empleados.Controls.Add(Me.bt_activar_empleados_ninguno, 1, 0)
        Me.tlp_activar_empleados.Controls.Add(Me.bt_activar_empleados_todos, 0, 0)
        Me.tlp_activar_empleados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_activar_empleados.Location = New System.Drawing.Point(3, 16)
        Me.tlp_activar_empleados.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_activar_empleados.Name = "tlp_activar_empleados"
        Me.tlp_activar_empleados.RowCount = 1
        Me.tlp_activar_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_activar_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 37.0!))
        Me.tlp_activar_empleados.Size = New System.Drawing.Size(69, 37)
        Me.tlp_activar_empleados.TabIndex = 0
        '
        'bt_activar_empleados_ninguno
        '
        Me.bt_activar_empleados_ninguno.BackgroundImage = My.Resources.Resources.ninguno
        Me.bt_activar_empleados_ninguno.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_activar_empleados_ninguno.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_activar_empleados_ninguno.Location = New System.Drawing.Point(37, 3)
        Me.bt_activar_empleados_ninguno.Name = "bt_activar_empleados_ninguno"
        Me.bt_activar_empleados_ninguno.Size = New System.Drawing.Size(29, 31)
        Me.bt_activar_empleados_ninguno.TabIndex = 1
        Me.bt_activar_empleados_ninguno.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_activar_empleados_ninguno.UseVisualStyleBackColor = True
        '
        'bt_activar_empleados_todos
        '
        Me.bt_activar_empleados_todos.BackgroundImage = My.Resources.Resources.todos
        Me.bt_activar_empleados_todos.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_activar_empleados_todos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_activar_empleados_todos.Location = New System.Drawing.Point(3, 3)
        Me.bt_activar_empleados_todos.Name = "bt_activar_empleados_todos"
        Me.bt_activar_empleados_todos.Size = New System.Drawing.Size(28, 31)
        Me.bt_activar_empleados_todos.TabIndex = 0
        Me.bt_activar_empleados_todos.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_activar_empleados_todos.UseVisualStyleBackColor = True
        '
        'tlp_nombre_empleados
        '
        Me.tlp_nombre_empleados.AutoScroll = True
        Me.tlp_nombre_empleados.AutoScrollMargin = New System.Drawing.Size(3, 3)
        Me.tlp_nombre_empleados.ColumnCount = 1
        Me.tlp_nombre_empleados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_nombre_empleados.Cursor = System.Windows.Forms.Cursors.Default
        Me.tlp_nombre_empleados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_nombre_empleados.Location = New System.Drawing.Point(0, 0)
        Me.tlp_nombre_empleados.Name = "tlp_nombre_empleados"
        Me.tlp_nombre_empleados.RowCount = 5
        Me.tlp_nombre_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 43.0!))
        Me.tlp_nombre_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 43.0!))
        Me.tlp_nombre_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 43.0!))
        Me.tlp_nombre_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 43.0!))
        Me.tlp_nombre_empleados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 43.0!))
        Me.tlp_nombre_empleados.Size = New System.Drawing.Size(544, 238)
        Me.tlp_nombre_empleados.TabIndex = 0
        '
        'tlp_seleccionar
        '
        Me.tlp_seleccionar.ColumnCount = 2
        Me.tlp_seleccionar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_seleccionar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_seleccionar.Controls.Add(Me.bt_sel_empleado, 1, 0)
        Me.tlp_seleccionar.Controls.Add(Me.bt_sel_jefe_equipo, 0, 0)
        Me.tlp_seleccionar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_seleccionar.Location = New System.Drawing.Point(417, 162)
        Me.tlp_seleccionar.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_seleccionar.Name = "tlp_seleccionar"
        Me.tlp_seleccionar.RowCount = 1
        Me.tlp_horas_empleados.SetRowSpan(Me.tlp_seleccionar, 2)
        Me.tlp_seleccionar.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_seleccionar.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 54.0!))
        Me.tlp_seleccionar.Size = New System.Drawing.Size(139, 54)
        Me.tlp_seleccionar.TabIndex = 17
        '
        'bt_sel_empleado
        '
        Me.bt_sel_empleado.BackgroundImage = CType(resources.GetObject("bt_sel_empleado.BackgroundImage"), System.Drawing.Image)
        Me.bt_sel_empleado.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_sel_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_sel_empleado.Location = New System.Drawing.Point(72, 3)
        Me.bt_sel_empleado.Name = "bt_sel_empleado"
        Me.bt_sel_empleado.Padding = New System.Windows.Forms.Padding(1)
        Me.bt_sel_empleado.Size = New System.Drawing.Size(64, 48)
        Me.bt_sel_empleado.TabIndex = 1
        Me.bt_sel_empleado.UseVisualStyleBackColor = True
        '
        'bt_sel_jefe_equipo
        '
        Me.bt_sel_jefe_equipo.BackgroundImage = My.Resources.Resources.supervisor
        Me.bt_sel_jefe_equipo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.bt_sel_jefe_equipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_sel_jefe_equipo.Location = New System.Drawing.Point(3, 3)
        Me.bt_sel_jefe_equipo.Name = "bt_sel_jefe_equipo"
        Me.bt_sel_jefe_equipo.Padding = New System.Windows.Forms.Padding(1)
        Me.bt_sel_jefe_equipo.Size = New System.Drawing.Size(63, 48)
        Me.bt_sel_jefe_equipo.TabIndex = 0
        Me.bt_sel_jefe_equipo.UseVisualStyleBackColor = True
        '
        'gb_orden_trabajo
        '
        Me.gb_orden_trabajo.Controls.Add(Me.tlp_orden_trabajo)
        Me.gb_orden_trabajo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_orden_trabajo.Location = New System.Drawing.Point(3, 57)
        Me.gb_orden_trabajo.Name = "gb_orden_trabajo"
        Me.tlp_horas_empleados.SetRowSpan(Me.gb_orden_trabajo, 6)
        Me.gb_orden_trabajo.Size = New System.Drawing.Size(133, 156)
        Me.gb_orden_trabajo.TabIndex = 14
        Me.gb_orden_trabajo.TabStop = False
        Me.gb_orden_trabajo.Text = "Orden de Trabajo"
        '
        'tlp_orden_trabajo
        '
        Me.tlp_orden_trabajo.ColumnCount = 1
        Me.tlp_orden_trabajo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_orden_trabajo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_orden_trabajo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_orden_trabajo.Location = New System.Drawing.Point(3, 16)
        Me.tlp_orden_trabajo.Margin = New System.Windows.Forms.Padding(1)
        Me.tlp_orden_trabajo.Name = "tlp_orden_trabajo"
        Me.tlp_orden_trabajo.RowCount = 2
        Me.tlp_orden_trabajo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlp_orden_trabajo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_orden_trabajo.Size = New System.Drawing.Size(127, 137)
        Me.tlp_orden_trabajo.TabIndex = 8
        '
        'gb_incidencias
        '
        Me.tlp_horas_empleados.SetColumnSpan(Me.gb_incidencias, 2)
        Me.gb_incidencias.Controls.Add(Me.tlp_ausencias)
        Me.gb_incidencias.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_incidencias.Location = New System.Drawing.Point(1115, 3)
        Me.gb_incidencias.Name = "gb_incidencias"
        Me.tlp_horas_empleados.SetRowSpan(Me.gb_incidencias, 10)
        Me.gb_incidencias.Size = New System.Drawing.Size(276, 264)
        Me.gb_incidencias.TabIndex = 12
        Me.gb_incidencias.TabStop = False
        Me.gb_incidencias.Text = "Incidencias"
        '
        'tlp_ausencias
        '
        Me.tlp_ausencias.ColumnCount = 2
        Me.tlp_ausencias.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_ausencias.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_ausencias.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_ausencias.Location = New System.Drawing.Point(3, 16)
        Me.tlp_ausencias.Name = "tlp_ausencias"
        Me.tlp_ausencias.RowCount = 2
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_ausencias.Size = New System.Drawing.Size(270, 245)
        Me.tlp_ausencias.TabIndex = 0
        '
        'gb_horas_cantidad
        '
        Me.tlp_horas_empleados.SetColumnSpan(Me.gb_horas_cantidad, 4)
        Me.gb_horas_cantidad.Controls.Add(Me.tlp_control_horas)
        Me.gb_horas_cantidad.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_horas_cantidad.Location = New System.Drawing.Point(559, 3)
        Me.gb_horas_cantidad.Name = "gb_horas_cantidad"
        Me.tlp_horas_empleados.SetRowSpan(Me.gb_horas_cantidad, 10)
        Me.gb_horas_cantidad.Size = New System.Drawing.Size(550, 264)
        Me.gb_horas_cantidad.TabIndex = 11
        Me.gb_horas_cantidad.TabStop = False
        Me.gb_horas_cantidad.Text = "Control de Horas"
        '
        'tlp_control_horas
        '
        Me.tlp_control_horas.ColumnCount = 3
        Me.tlp_control_horas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_control_horas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_horas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_control_horas.Controls.Add(Me.gb_cambio_asunto, 2, 2)
        Me.tlp_control_horas.Controls.Add(Me.bt_id_parte, 2, 0)
        Me.tlp_control_horas.Controls.Add(Me.GroupBox2, 0, 4)
        Me.tlp_control_horas.Controls.Add(Me.gb_firma_permisos, 0, 3)
        Me.tlp_control_horas.Controls.Add(Me.gb_tipos_especiales, 0, 2)
        Me.tlp_control_horas.Controls.Add(Me.gb_improductivos, 1, 1)
        Me.tlp_control_horas.Controls.Add(Me.tlp_horas_reales, 0, 0)
        Me.tlp_control_horas.Controls.Add(Me.tlp_tipo_hora_cliente, 0, 1)
        Me.tlp_control_horas.Controls.Add(Me.gb_hcl, 1, 0)
        Me.tlp_control_horas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_control_horas.Location = New System.Drawing.Point(3, 16)
        Me.tlp_control_horas.Name = "tlp_control_horas"
        Me.tlp_control_horas.RowCount = 5
        Me.tlp_control_horas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_control_horas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_control_horas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_control_horas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_control_horas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_control_horas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_control_horas.Size = New System.Drawing.Size(544, 245)
        Me.tlp_control_horas.TabIndex = 0
        '
        'gb_cambio_asunto
        '
        Me.gb_cambio_asunto.Controls.Add(Me.tb_cambio_asunto)
        Me.gb_cambio_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_cambio_asunto.Location = New System.Drawing.Point(409, 99)
        Me.gb_cambio_asunto.Margin = New System.Windows.Forms.Padding(1)
        Me.gb_cambio_asunto.Name = "gb_cambio_asunto"
        Me.gb_cambio_asunto.Size = New System.Drawing.Size(134, 47)
        Me.gb_cambio_asunto.TabIndex = 13
        Me.gb_cambio_asunto.TabStop = False
        Me.gb_cambio_asunto.Text = "Cambio_asunto"
        '
        'tb_cambio_asunto
        '
        Me.tb_cambio_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_cambio_asunto.Font = New System.Drawing.Font("Segoe UI", 18.0!, System.Drawing.FontStyle.Bold)
        Me.tb_cambio_asunto.ForeColor = System.Drawing.Color.Red
        Me.tb_cambio_asunto.Location = New System.Drawing.Point(3, 16)
        Me.tb_cambio_asunto.Name = "tb_cambio_asunto"
        Me.tb_cambio_asunto.Size = New System.Drawing.Size(128, 39)
        Me.tb_cambio_asunto.TabIndex = 3
        Me.tb_cambio_asunto.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'bt_id_parte
        '
        Me.bt_id_parte.BackColor = System.Drawing.Color.PaleGreen
        Me.bt_id_parte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_id_parte.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_id_parte.Location = New System.Drawing.Point(411, 3)
        Me.bt_id_parte.Name = "bt_id_parte"
        Me.bt_id_parte.Size = New System.Drawing.Size(130, 43)
        Me.bt_id_parte.TabIndex = 12
        Me.bt_id_parte.Text = "Nuevo Parte"
        Me.bt_id_parte.UseVisualStyleBackColor = False
        '
        'GroupBox2
        '
        Me.tlp_control_horas.SetColumnSpan(Me.GroupBox2, 3)
        Me.GroupBox2.Controls.Add(Me.tb_observaciones)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox2.Location = New System.Drawing.Point(0, 196)
        Me.GroupBox2.Margin = New System.Windows.Forms.Padding(0)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(544, 49)
        Me.GroupBox2.TabIndex = 11
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Observaciones Parte"
        '
        'tb_observaciones
        '
        Me.tb_observaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_observaciones.Location = New System.Drawing.Point(3, 16)
        Me.tb_observaciones.Multiline = True
        Me.tb_observaciones.Name = "tb_observaciones"
        Me.tb_observaciones.Size = New System.Drawing.Size(538, 30)
        Me.tb_observaciones.TabIndex = 0
        '
        'gb_firma_permisos
        '
        Me.tlp_control_horas.SetColumnSpan(Me.gb_firma_permisos, 3)
        Me.gb_firma_permisos.Controls.Add(Me.tlp_resumen_hr_hcl)
        Me.gb_firma_permisos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_firma_permisos.Location = New System.Drawing.Point(0, 147)
        Me.gb_firma_permisos.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_firma_permisos.Name = "gb_firma_permisos"
        Me.gb_firma_permisos.Size = New System.Drawing.Size(544, 49)
        Me.gb_firma_permisos.TabIndex = 10
        Me.gb_firma_permisos.TabStop = False
        Me.gb_firma_permisos.Text = "Hora firma permisos"
        '
        'tlp_resumen_hr_hcl
        '
        Me.tlp_resumen_hr_hcl.ColumnCount = 8
        Me.tlp_resumen_hr_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_resumen_hr_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_resumen_hr_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_resumen_hr_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_resumen_hr_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_resumen_hr_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_resumen_hr_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_resumen_hr_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_resumen_hr_hcl.Controls.Add(Me.lb_precio_hr_ejecutado, 2, 0)
        Me.tlp_resumen_hr_hcl.Controls.Add(Me.lb_hr, 1, 0)
        Me.tlp_resumen_hr_hcl.Controls.Add(Me.lb_precio_hr_comprometido, 0, 0)
        Me.tlp_resumen_hr_hcl.Controls.Add(Me.lb_precio_hcl_comprometido, 0, 1)
        Me.tlp_resumen_hr_hcl.Controls.Add(Me.lb_hcl, 1, 1)
        Me.tlp_resumen_hr_hcl.Controls.Add(Me.lb_precio_hcl_ejecutado, 2, 1)
        Me.tlp_resumen_hr_hcl.Controls.Add(Me.bt_desglose_ot, 7, 0)
        Me.tlp_resumen_hr_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_resumen_hr_hcl.Location = New System.Drawing.Point(3, 16)
        Me.tlp_resumen_hr_hcl.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_resumen_hr_hcl.Name = "tlp_resumen_hr_hcl"
        Me.tlp_resumen_hr_hcl.RowCount = 2
        Me.tlp_resumen_hr_hcl.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_resumen_hr_hcl.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_resumen_hr_hcl.Size = New System.Drawing.Size(538, 30)
        Me.tlp_resumen_hr_hcl.TabIndex = 1
        '
        'lb_precio_hr_ejecutado
        '
        Me.lb_precio_hr_ejecutado.AutoSize = True
        Me.lb_precio_hr_ejecutado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_precio_hr_ejecutado.Location = New System.Drawing.Point(137, 0)
        Me.lb_precio_hr_ejecutado.Name = "lb_precio_hr_ejecutado"
        Me.lb_precio_hr_ejecutado.Size = New System.Drawing.Size(61, 15)
        Me.lb_precio_hr_ejecutado.TabIndex = 4
        Me.lb_precio_hr_ejecutado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_hr
        '
        Me.lb_hr.AutoSize = True
        Me.lb_hr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_hr.Location = New System.Drawing.Point(70, 0)
        Me.lb_hr.Name = "lb_hr"
        Me.lb_hr.Size = New System.Drawing.Size(61, 15)
        Me.lb_hr.TabIndex = 1
        Me.lb_hr.Text = "HR"
        '
        'lb_precio_hr_comprometido
        '
        Me.lb_precio_hr_comprometido.AutoSize = True
        Me.lb_precio_hr_comprometido.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_precio_hr_comprometido.Location = New System.Drawing.Point(3, 0)
        Me.lb_precio_hr_comprometido.Name = "lb_precio_hr_comprometido"
        Me.lb_precio_hr_comprometido.Size = New System.Drawing.Size(61, 15)
        Me.lb_precio_hr_comprometido.TabIndex = 0
        Me.lb_precio_hr_comprometido.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_precio_hcl_comprometido
        '
        Me.lb_precio_hcl_comprometido.AutoSize = True
        Me.lb_precio_hcl_comprometido.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_precio_hcl_comprometido.Location = New System.Drawing.Point(3, 15)
        Me.lb_precio_hcl_comprometido.Name = "lb_precio_hcl_comprometido"
        Me.lb_precio_hcl_comprometido.Size = New System.Drawing.Size(61, 15)
        Me.lb_precio_hcl_comprometido.TabIndex = 2
        Me.lb_precio_hcl_comprometido.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_hcl
        '
        Me.lb_hcl.AutoSize = True
        Me.lb_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_hcl.Location = New System.Drawing.Point(70, 15)
        Me.lb_hcl.Name = "lb_hcl"
        Me.lb_hcl.Size = New System.Drawing.Size(61, 15)
        Me.lb_hcl.TabIndex = 3
        Me.lb_hcl.Text = "HCL"
        '
        'lb_precio_hcl_ejecutado
        '
        Me.lb_precio_hcl_ejecutado.AutoSize = True
        Me.lb_precio_hcl_ejecutado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_precio_hcl_ejecutado.Location = New System.Drawing.Point(137, 15)
        Me.lb_precio_hcl_ejecutado.Name = "lb_precio_hcl_ejecutado"
        Me.lb_precio_hcl_ejecutado.Size = New System.Drawing.Size(61, 15)
        Me.lb_precio_hcl_ejecutado.TabIndex = 5
        Me.lb_precio_hcl_ejecutado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bt_desglose_ot
        '
        Me.bt_desglose_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_desglose_ot.Location = New System.Drawing.Point(472, 3)
        Me.bt_desglose_ot.Name = "bt_desglose_ot"
        Me.tlp_resumen_hr_hcl.SetRowSpan(Me.bt_desglose_ot, 2)
        Me.bt_desglose_ot.Size = New System.Drawing.Size(63, 24)
        Me.bt_desglose_ot.TabIndex = 6
        Me.bt_desglose_ot.Text = "Desglose Ot"
        Me.bt_desglose_ot.UseVisualStyleBackColor = True
        '
        'gb_tipos_especiales
        '
        Me.tlp_control_horas.SetColumnSpan(Me.gb_tipos_especiales, 2)
        Me.gb_tipos_especiales.Controls.Add(Me.tlp_tipos_especiales)
        Me.gb_tipos_especiales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_especiales.Location = New System.Drawing.Point(0, 98)
        Me.gb_tipos_especiales.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_tipos_especiales.Name = "gb_tipos_especiales"
        Me.gb_tipos_especiales.Size = New System.Drawing.Size(408, 49)
        Me.gb_tipos_especiales.TabIndex = 9
        Me.gb_tipos_especiales.TabStop = False
        Me.gb_tipos_especiales.Text = "Tipos especiales de horas"
        '
        'tlp_tipos_especiales
        '
        Me.tlp_tipos_especiales.ColumnCount = 6
        Me.tlp_tipos_especiales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipos_especiales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipos_especiales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipos_especiales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipos_especiales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipos_especiales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipos_especiales.Controls.Add(Me.bt_plus, 5, 0)
        Me.tlp_tipos_especiales.Controls.Add(Me.bt_festiva, 0, 0)
        Me.tlp_tipos_especiales.Controls.Add(Me.bt_reten, 0, 0)
        Me.tlp_tipos_especiales.Controls.Add(Me.bt_nocturna, 0, 0)
        Me.tlp_tipos_especiales.Controls.Add(Me.bt_taller, 0, 0)
        Me.tlp_tipos_especiales.Controls.Add(Me.bt_administracion, 0, 0)
        Me.tlp_tipos_especiales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_tipos_especiales.Location = New System.Drawing.Point(3, 16)
        Me.tlp_tipos_especiales.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_tipos_especiales.Name = "tlp_tipos_especiales"
        Me.tlp_tipos_especiales.RowCount = 1
        Me.tlp_tipos_especiales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_tipos_especiales.Size = New System.Drawing.Size(402, 30)
        Me.tlp_tipos_especiales.TabIndex = 1
        '
        'bt_plus
        '
        Me.bt_plus.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_plus.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_plus.Location = New System.Drawing.Point(338, 3)
        Me.bt_plus.Name = "bt_plus"
        Me.bt_plus.Size = New System.Drawing.Size(61, 24)
        Me.bt_plus.TabIndex = 9
        Me.bt_plus.Text = "Plus"
        Me.bt_plus.UseVisualStyleBackColor = True
        '
        'bt_festiva
        '
        Me.bt_festiva.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_festiva.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_festiva.Location = New System.Drawing.Point(271, 3)
        Me.bt_festiva.Name = "bt_festiva"
        Me.bt_festiva.Size = New System.Drawing.Size(61, 24)
        Me.bt_festiva.TabIndex = 8
        Me.bt_festiva.Text = "Festiva"
        Me.bt_festiva.UseVisualStyleBackColor = True
        '
        'bt_reten
        '
        Me.bt_reten.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_reten.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_reten.Location = New System.Drawing.Point(204, 3)
        Me.bt_reten.Name = "bt_reten"
        Me.bt_reten.Size = New System.Drawing.Size(61, 24)
        Me.bt_reten.TabIndex = 7
        Me.bt_reten.Text = "Reten"
        Me.bt_reten.UseVisualStyleBackColor = True
        '
        'bt_nocturna
        '
        Me.bt_nocturna.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_nocturna.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_nocturna.Location = New System.Drawing.Point(3, 3)
        Me.bt_nocturna.Name = "bt_nocturna"
        Me.bt_nocturna.Size = New System.Drawing.Size(61, 24)
        Me.bt_nocturna.TabIndex = 6
        Me.bt_nocturna.Text = "Nocturna"
        Me.bt_nocturna.UseVisualStyleBackColor = True
        '
        'bt_taller
        '
        Me.bt_taller.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_taller.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_taller.Location = New System.Drawing.Point(70, 3)
        Me.bt_taller.Name = "bt_taller"
        Me.bt_taller.Size = New System.Drawing.Size(61, 24)
        Me.bt_taller.TabIndex = 5
        Me.bt_taller.Text = "Taller"
        Me.bt_taller.UseVisualStyleBackColor = True
        '
        'bt_administracion
        '
        Me.bt_administracion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_administracion.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_administracion.Location = New System.Drawing.Point(137, 3)
        Me.bt_administracion.Name = "bt_administracion"
        Me.bt_administracion.Size = New System.Drawing.Size(61, 24)
        Me.bt_administracion.TabIndex = 4
        Me.bt_administracion.Text = "Administr."
        Me.bt_administracion.UseVisualStyleBackColor = True
        '
        'gb_improductivos
        '
        Me.tlp_control_horas.SetColumnSpan(Me.gb_improductivos, 2)
        Me.gb_improductivos.Controls.Add(Me.tlp_improductivos)
        Me.gb_improductivos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_improductivos.Location = New System.Drawing.Point(272, 49)
        Me.gb_improductivos.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_improductivos.Name = "gb_improductivos"
        Me.gb_improductivos.Size = New System.Drawing.Size(272, 49)
        Me.gb_improductivos.TabIndex = 8
        Me.gb_improductivos.TabStop = False
        Me.gb_improductivos.Text = "Improductividad"
        Me.gb_improductivos.Visible = False
        '
        'tlp_improductivos
        '
        Me.tlp_improductivos.ColumnCount = 4
        Me.tlp_improductivos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_improductivos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_improductivos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_improductivos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_improductivos.Controls.Add(Me.nud_e_improductivos, 3, 0)
        Me.tlp_improductivos.Controls.Add(Me.bt_e_improductivos, 2, 0)
        Me.tlp_improductivos.Controls.Add(Me.bt_n_improductivos, 0, 0)
        Me.tlp_improductivos.Controls.Add(Me.nud_n_improductivos, 1, 0)
        Me.tlp_improductivos.Controls.Add(Me.cb_improductivos, 0, 1)
        Me.tlp_improductivos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_improductivos.Location = New System.Drawing.Point(3, 16)
        Me.tlp_improductivos.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_improductivos.Name = "tlp_improductivos"
        Me.tlp_improductivos.RowCount = 2
        Me.tlp_improductivos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_improductivos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_improductivos.Size = New System.Drawing.Size(266, 30)
        Me.tlp_improductivos.TabIndex = 1
        '
        'nud_e_improductivos
        '
        Me.nud_e_improductivos.DecimalPlaces = 2
        Me.nud_e_improductivos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nud_e_improductivos.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.nud_e_improductivos.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nud_e_improductivos.Location = New System.Drawing.Point(199, 1)
        Me.nud_e_improductivos.Margin = New System.Windows.Forms.Padding(1)
        Me.nud_e_improductivos.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.nud_e_improductivos.Name = "nud_e_improductivos"
        Me.nud_e_improductivos.Size = New System.Drawing.Size(66, 21)
        Me.nud_e_improductivos.TabIndex = 6
        Me.nud_e_improductivos.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'bt_e_improductivos
        '
        Me.bt_e_improductivos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_e_improductivos.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold)
        Me.bt_e_improductivos.Location = New System.Drawing.Point(132, 0)
        Me.bt_e_improductivos.Margin = New System.Windows.Forms.Padding(0)
        Me.bt_e_improductivos.Name = "bt_e_improductivos"
        Me.bt_e_improductivos.Size = New System.Drawing.Size(66, 15)
        Me.bt_e_improductivos.TabIndex = 1
        Me.bt_e_improductivos.Text = "E"
        Me.bt_e_improductivos.UseVisualStyleBackColor = True
        '
        'bt_n_improductivos
        '
        Me.bt_n_improductivos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_n_improductivos.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold)
        Me.bt_n_improductivos.Location = New System.Drawing.Point(0, 0)
        Me.bt_n_improductivos.Margin = New System.Windows.Forms.Padding(0)
        Me.bt_n_improductivos.Name = "bt_n_improductivos"
        Me.bt_n_improductivos.Size = New System.Drawing.Size(66, 15)
        Me.bt_n_improductivos.TabIndex = 0
        Me.bt_n_improductivos.Text = "N"
        Me.bt_n_improductivos.UseVisualStyleBackColor = True
        '
        'nud_n_improductivos
        '
        Me.nud_n_improductivos.DecimalPlaces = 2
        Me.nud_n_improductivos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nud_n_improductivos.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.nud_n_improductivos.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nud_n_improductivos.Location = New System.Drawing.Point(67, 1)
        Me.nud_n_improductivos.Margin = New System.Windows.Forms.Padding(1)
        Me.nud_n_improductivos.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.nud_n_improductivos.Name = "nud_n_improductivos"
        Me.nud_n_improductivos.Size = New System.Drawing.Size(64, 21)
        Me.nud_n_improductivos.TabIndex = 5
        Me.nud_n_improductivos.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'cb_improductivos
        '
        Me.tlp_improductivos.SetColumnSpan(Me.cb_improductivos, 4)
        Me.cb_improductivos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cb_improductivos.FormattingEnabled = True
        Me.cb_improductivos.Location = New System.Drawing.Point(1, 16)
        Me.cb_improductivos.Margin = New System.Windows.Forms.Padding(1)
        Me.cb_improductivos.Name = "cb_improductivos"
        Me.cb_improductivos.Size = New System.Drawing.Size(264, 21)
        Me.cb_improductivos.TabIndex = 8
        '
        'tlp_horas_reales
        '
        Me.tlp_horas_reales.ColumnCount = 3
        Me.tlp_horas_reales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_horas_reales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_horas_reales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_horas_reales.Controls.Add(Me.nud_e, 1, 1)
        Me.tlp_horas_reales.Controls.Add(Me.bt_impr, 2, 0)
        Me.tlp_horas_reales.Controls.Add(Me.bt_cliente, 2, 1)
        Me.tlp_horas_reales.Controls.Add(Me.bt_hcl, 1, 0)
        Me.tlp_horas_reales.Controls.Add(Me.bt_hr, 0, 0)
        Me.tlp_horas_reales.Controls.Add(Me.nud_n, 0, 1)
        Me.tlp_horas_reales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_horas_reales.Location = New System.Drawing.Point(3, 3)
        Me.tlp_horas_reales.Name = "tlp_horas_reales"
        Me.tlp_horas_reales.RowCount = 2
        Me.tlp_horas_reales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.00001!))
        Me.tlp_horas_reales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_horas_reales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_horas_reales.Size = New System.Drawing.Size(266, 43)
        Me.tlp_horas_reales.TabIndex = 0
        '
        'nud_e
        '
        Me.nud_e.DecimalPlaces = 2
        Me.nud_e.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nud_e.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.nud_e.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nud_e.Location = New System.Drawing.Point(91, 24)
        Me.nud_e.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.nud_e.Name = "nud_e"
        Me.nud_e.Size = New System.Drawing.Size(82, 21)
        Me.nud_e.TabIndex = 6
        Me.nud_e.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'bt_impr
        '
        Me.bt_impr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_impr.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_impr.Location = New System.Drawing.Point(179, 3)
        Me.bt_impr.Name = "bt_impr"
        Me.bt_impr.Size = New System.Drawing.Size(84, 15)
        Me.bt_impr.TabIndex = 3
        Me.bt_impr.Text = "IMPR"
        Me.bt_impr.UseVisualStyleBackColor = True
        '
        'bt_cliente
        '
        Me.bt_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cliente.Enabled = False
        Me.bt_cliente.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_cliente.Location = New System.Drawing.Point(179, 24)
        Me.bt_cliente.Name = "bt_cliente"
        Me.bt_cliente.Size = New System.Drawing.Size(84, 16)
        Me.bt_cliente.TabIndex = 2
        Me.bt_cliente.Text = "HCL"
        Me.bt_cliente.UseVisualStyleBackColor = True
        Me.bt_cliente.Visible = False
        '
        'bt_hcl
        '
        Me.bt_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_hcl.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold)
        Me.bt_hcl.Location = New System.Drawing.Point(91, 3)
        Me.bt_hcl.Name = "bt_hcl"
        Me.bt_hcl.Size = New System.Drawing.Size(82, 15)
        Me.bt_hcl.TabIndex = 1
        Me.bt_hcl.Text = "Hcl"
        Me.bt_hcl.UseVisualStyleBackColor = True
        '
        'bt_hr
        '
        Me.bt_hr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_hr.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold)
        Me.bt_hr.Location = New System.Drawing.Point(3, 3)
        Me.bt_hr.Name = "bt_hr"
        Me.bt_hr.Size = New System.Drawing.Size(82, 15)
        Me.bt_hr.TabIndex = 0
        Me.bt_hr.Text = "Hr"
        Me.bt_hr.UseVisualStyleBackColor = True
        '
        'nud_n
        '
        Me.nud_n.DecimalPlaces = 2
        Me.nud_n.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nud_n.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.nud_n.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nud_n.Location = New System.Drawing.Point(3, 24)
        Me.nud_n.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.nud_n.Name = "nud_n"
        Me.nud_n.Size = New System.Drawing.Size(82, 21)
        Me.nud_n.TabIndex = 5
        Me.nud_n.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'tlp_tipo_hora_cliente
        '
        Me.tlp_tipo_hora_cliente.ColumnCount = 1
        Me.tlp_tipo_hora_cliente.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_tipo_hora_cliente.Controls.Add(Me.bt_tipo_hora_cliente, 0, 0)
        Me.tlp_tipo_hora_cliente.Controls.Add(Me.cb_tipo_hora_cliente, 0, 1)
        Me.tlp_tipo_hora_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_tipo_hora_cliente.Location = New System.Drawing.Point(3, 52)
        Me.tlp_tipo_hora_cliente.Name = "tlp_tipo_hora_cliente"
        Me.tlp_tipo_hora_cliente.RowCount = 2
        Me.tlp_tipo_hora_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_tipo_hora_cliente.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlp_tipo_hora_cliente.Size = New System.Drawing.Size(266, 43)
        Me.tlp_tipo_hora_cliente.TabIndex = 6
        '
        'bt_tipo_hora_cliente
        '
        Me.bt_tipo_hora_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_tipo_hora_cliente.Font = New System.Drawing.Font("Segoe UI", 11.25!)
        Me.bt_tipo_hora_cliente.Location = New System.Drawing.Point(3, 3)
        Me.bt_tipo_hora_cliente.Name = "bt_tipo_hora_cliente"
        Me.bt_tipo_hora_cliente.Size = New System.Drawing.Size(260, 11)
        Me.bt_tipo_hora_cliente.TabIndex = 6
        Me.bt_tipo_hora_cliente.Text = "Tipo Hora Cliente"
        Me.bt_tipo_hora_cliente.UseVisualStyleBackColor = True
        '
        'cb_tipo_hora_cliente
        '
        Me.cb_tipo_hora_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cb_tipo_hora_cliente.FormattingEnabled = True
        Me.cb_tipo_hora_cliente.Location = New System.Drawing.Point(3, 20)
        Me.cb_tipo_hora_cliente.Name = "cb_tipo_hora_cliente"
        Me.cb_tipo_hora_cliente.Size = New System.Drawing.Size(260, 21)
        Me.cb_tipo_hora_cliente.TabIndex = 7
        '
        'gb_hcl
        '
        Me.gb_hcl.Controls.Add(Me.tlp_hcl)
        Me.gb_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_hcl.Location = New System.Drawing.Point(272, 0)
        Me.gb_hcl.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_hcl.Name = "gb_hcl"
        Me.gb_hcl.Size = New System.Drawing.Size(136, 49)
        Me.gb_hcl.TabIndex = 7
        Me.gb_hcl.TabStop = False
        Me.gb_hcl.Text = "HCL"
        Me.gb_hcl.Visible = False
        '
        'tlp_hcl
        '
        Me.tlp_hcl.ColumnCount = 2
        Me.tlp_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_hcl.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_hcl.Controls.Add(Me.nud_e_hcl, 1, 1)
        Me.tlp_hcl.Controls.Add(Me.bt_e_hcl, 1, 0)
        Me.tlp_hcl.Controls.Add(Me.bt_n_hcl, 0, 0)
        Me.tlp_hcl.Controls.Add(Me.nud_n_hcl, 0, 1)
        Me.tlp_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_hcl.Location = New System.Drawing.Point(3, 16)
        Me.tlp_hcl.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_hcl.Name = "tlp_hcl"
        Me.tlp_hcl.RowCount = 2
        Me.tlp_hcl.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_hcl.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_hcl.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_hcl.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_hcl.Size = New System.Drawing.Size(130, 30)
        Me.tlp_hcl.TabIndex = 1
        '
        'nud_e_hcl
        '
        Me.nud_e_hcl.DecimalPlaces = 2
        Me.nud_e_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nud_e_hcl.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.nud_e_hcl.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nud_e_hcl.Location = New System.Drawing.Point(66, 16)
        Me.nud_e_hcl.Margin = New System.Windows.Forms.Padding(1)
        Me.nud_e_hcl.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.nud_e_hcl.Name = "nud_e_hcl"
        Me.nud_e_hcl.Size = New System.Drawing.Size(63, 21)
        Me.nud_e_hcl.TabIndex = 6
        Me.nud_e_hcl.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'bt_e_hcl
        '
        Me.bt_e_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_e_hcl.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold)
        Me.bt_e_hcl.Location = New System.Drawing.Point(66, 1)
        Me.bt_e_hcl.Margin = New System.Windows.Forms.Padding(1)
        Me.bt_e_hcl.Name = "bt_e_hcl"
        Me.bt_e_hcl.Size = New System.Drawing.Size(63, 13)
        Me.bt_e_hcl.TabIndex = 1
        Me.bt_e_hcl.Text = "E"
        Me.bt_e_hcl.UseVisualStyleBackColor = True
        '
        'bt_n_hcl
        '
        Me.bt_n_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_n_hcl.Font = New System.Drawing.Font("Segoe UI", 11.25!, System.Drawing.FontStyle.Bold)
        Me.bt_n_hcl.Location = New System.Drawing.Point(1, 1)
        Me.bt_n_hcl.Margin = New System.Windows.Forms.Padding(1)
        Me.bt_n_hcl.Name = "bt_n_hcl"
        Me.bt_n_hcl.Size = New System.Drawing.Size(63, 13)
        Me.bt_n_hcl.TabIndex = 0
        Me.bt_n_hcl.Text = "N"
        Me.bt_n_hcl.UseVisualStyleBackColor = True
        '
        'nud_n_hcl
        '
        Me.nud_n_hcl.DecimalPlaces = 2
        Me.nud_n_hcl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nud_n_hcl.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.nud_n_hcl.Increment = New Decimal(New Integer() {5, 0, 0, 65536})
        Me.nud_n_hcl.Location = New System.Drawing.Point(1, 16)
        Me.nud_n_hcl.Margin = New System.Windows.Forms.Padding(1)
        Me.nud_n_hcl.Maximum = New Decimal(New Integer() {24, 0, 0, 0})
        Me.nud_n_hcl.Name = "nud_n_hcl"
        Me.nud_n_hcl.Size = New System.Drawing.Size(63, 21)
        Me.nud_n_hcl.TabIndex = 5
        Me.nud_n_hcl.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'gb_subasuntos
        '
        Me.tlp_horas_empleados.SetColumnSpan(Me.gb_subasuntos, 4)
        Me.gb_subasuntos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_subasuntos.Location = New System.Drawing.Point(3, 543)
        Me.gb_subasuntos.Name = "gb_subasuntos"
        Me.tlp_horas_empleados.SetRowSpan(Me.gb_subasuntos, 5)
        Me.gb_subasuntos.Size = New System.Drawing.Size(550, 151)
        Me.gb_subasuntos.TabIndex = 10
        Me.gb_subasuntos.TabStop = False
        Me.gb_subasuntos.Text = "Subasuntos"
        '
        'gb_empleado
        '
        Me.tlp_horas_empleados.SetColumnSpan(Me.gb_empleado, 2)
        Me.gb_empleado.Controls.Add(Me.tlp_empleado)
        Me.gb_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_empleado.Location = New System.Drawing.Point(281, 3)
        Me.gb_empleado.Name = "gb_empleado"
        Me.tlp_horas_empleados.SetRowSpan(Me.gb_empleado, 6)
        Me.gb_empleado.Size = New System.Drawing.Size(272, 156)
        Me.gb_empleado.TabIndex = 8
        Me.gb_empleado.TabStop = False
        Me.gb_empleado.Text = "Empleado"
        '
        'tlp_empleado
        '
        Me.tlp_empleado.ColumnCount = 1
        Me.tlp_empleado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_empleado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlp_empleado.Controls.Add(Me.tb_empleado, 0, 0)
        Me.tlp_empleado.Controls.Add(Me.lbx_empleado, 0, 1)
        Me.tlp_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_empleado.Location = New System.Drawing.Point(3, 16)
        Me.tlp_empleado.Margin = New System.Windows.Forms.Padding(1)
        Me.tlp_empleado.Name = "tlp_empleado"
        Me.tlp_empleado.RowCount = 2
        Me.tlp_empleado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlp_empleado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_empleado.Size = New System.Drawing.Size(266, 137)
        Me.tlp_empleado.TabIndex = 8
        '
        'tb_empleado
        '
        Me.tb_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_empleado.Location = New System.Drawing.Point(1, 1)
        Me.tb_empleado.Margin = New System.Windows.Forms.Padding(1)
        Me.tb_empleado.Name = "tb_empleado"
        Me.tb_empleado.Size = New System.Drawing.Size(264, 20)
        Me.tb_empleado.TabIndex = 3
        '
        'lbx_empleado
        '
        Me.lbx_empleado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbx_empleado.FormattingEnabled = True
        Me.lbx_empleado.Location = New System.Drawing.Point(1, 27)
        Me.lbx_empleado.Margin = New System.Windows.Forms.Padding(1)
        Me.lbx_empleado.Name = "lbx_empleado"
        Me.lbx_empleado.Size = New System.Drawing.Size(264, 109)
        Me.lbx_empleado.TabIndex = 4
        Me.lbx_empleado.Visible = False
        '
        'dgv_resumen
        '
        Me.dgv_resumen.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.AllCells
        Me.dgv_resumen.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableAlwaysIncludeHeaderText
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_resumen.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.dgv_resumen.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.tlp_horas_empleados.SetColumnSpan(Me.dgv_resumen, 6)
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgv_resumen.DefaultCellStyle = DataGridViewCellStyle2
        Me.dgv_resumen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv_resumen.Location = New System.Drawing.Point(559, 300)
        Me.dgv_resumen.Name = "dgv_resumen"
        Me.dgv_resumen.ReadOnly = True
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgv_resumen.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.tlp_horas_empleados.SetRowSpan(Me.dgv_resumen, 14)
        Me.dgv_resumen.RowTemplate.Height = 25
        Me.dgv_resumen.Size = New System.Drawing.Size(832, 394)
        Me.dgv_resumen.TabIndex = 13
        '
        'lb_fecha
        '
        Me.lb_fecha.AutoSize = True
        Me.lb_fecha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fecha.Location = New System.Drawing.Point(3, 0)
        Me.lb_fecha.Name = "lb_fecha"
        Me.lb_fecha.Size = New System.Drawing.Size(133, 27)
        Me.lb_fecha.TabIndex = 16
        Me.lb_fecha.Text = "Fecha"
        Me.lb_fecha.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dtp_fecha
        '
        Me.dtp_fecha.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_fecha.Location = New System.Drawing.Point(3, 30)
        Me.dtp_fecha.Name = "dtp_fecha"
        Me.dtp_fecha.Size = New System.Drawing.Size(106, 20)
        Me.dtp_fecha.TabIndex = 15
        '
        'bt_aprobar_cerrar
        '
        Me.bt_aprobar_cerrar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_aprobar_cerrar.Location = New System.Drawing.Point(1254, 273)
        Me.bt_aprobar_cerrar.Name = "bt_aprobar_cerrar"
        Me.bt_aprobar_cerrar.Size = New System.Drawing.Size(137, 21)
        Me.bt_aprobar_cerrar.TabIndex = 23
        Me.bt_aprobar_cerrar.Text = "Aprobar / Cerrar"
        Me.bt_aprobar_cerrar.UseVisualStyleBackColor = True
        '
        'gb_botones_modificar
        '
        Me.tlp_horas_empleados.SetColumnSpan(Me.gb_botones_modificar, 2)
        Me.gb_botones_modificar.Controls.Add(Me.tlp_botones_modificar)
        Me.gb_botones_modificar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_botones_modificar.Location = New System.Drawing.Point(834, 270)
        Me.gb_botones_modificar.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_botones_modificar.Name = "gb_botones_modificar"
        Me.gb_botones_modificar.Padding = New System.Windows.Forms.Padding(0)
        Me.gb_botones_modificar.Size = New System.Drawing.Size(278, 27)
        Me.gb_botones_modificar.TabIndex = 1
        Me.gb_botones_modificar.TabStop = False
        Me.gb_botones_modificar.Text = "Modificar Partes"
        '
        'tlp_botones_modificar
        '
        Me.tlp_botones_modificar.ColumnCount = 5
        Me.tlp_botones_modificar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_botones_modificar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_botones_modificar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_botones_modificar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_botones_modificar.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_botones_modificar.Controls.Add(Me.bt_modificar_tipo_hora_cliente, 4, 0)
        Me.tlp_botones_modificar.Controls.Add(Me.bt_modificar_tipo_hora, 3, 0)
        Me.tlp_botones_modificar.Controls.Add(Me.bt_modificar_ot, 2, 0)
        Me.tlp_botones_modificar.Controls.Add(Me.bt_modificar_subasunto, 0, 0)
        Me.tlp_botones_modificar.Controls.Add(Me.bt_modificar_horas, 1, 0)
        Me.tlp_botones_modificar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_botones_modificar.Location = New System.Drawing.Point(0, 13)
        Me.tlp_botones_modificar.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_botones_modificar.Name = "tlp_botones_modificar"
        Me.tlp_botones_modificar.RowCount = 1
        Me.tlp_botones_modificar.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_botones_modificar.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 14.0!))
        Me.tlp_botones_modificar.Size = New System.Drawing.Size(278, 14)
        Me.tlp_botones_modificar.TabIndex = 0
        '
        'bt_modificar_tipo_hora_cliente
        '
        Me.bt_modificar_tipo_hora_cliente.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_modificar_tipo_hora_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_modificar_tipo_hora_cliente.Location = New System.Drawing.Point(220, 0)
        Me.bt_modificar_tipo_hora_cliente.Margin = New System.Windows.Forms.Padding(0)
        Me.bt_modificar_tipo_hora_cliente.Name = "bt_modificar_tipo_hora_cliente"
        Me.bt_modificar_tipo_hora_cliente.Size = New System.Drawing.Size(58, 14)
        Me.bt_modificar_tipo_hora_cliente.TabIndex = 5
        Me.bt_modificar_tipo_hora_cliente.Text = "T. H. Cliente"
        Me.bt_modificar_tipo_hora_cliente.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_modificar_tipo_hora_cliente.UseVisualStyleBackColor = True
        '
        'bt_modificar_tipo_hora
        '
        Me.bt_modificar_tipo_hora.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_modificar_tipo_hora.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_modificar_tipo_hora.Location = New System.Drawing.Point(165, 0)
        Me.bt_modificar_tipo_hora.Margin = New System.Windows.Forms.Padding(0)
        Me.bt_modificar_tipo_hora.Name = "bt_modificar_tipo_hora"
        Me.bt_modificar_tipo_hora.Size = New System.Drawing.Size(55, 14)
        Me.bt_modificar_tipo_hora.TabIndex = 4
        Me.bt_modificar_tipo_hora.Text = "Tipo Hora"
        Me.bt_modificar_tipo_hora.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_modificar_tipo_hora.UseVisualStyleBackColor = True
        '
        'bt_modificar_ot
        '
        Me.bt_modificar_ot.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_modificar_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_modificar_ot.Location = New System.Drawing.Point(110, 0)
        Me.bt_modificar_ot.Margin = New System.Windows.Forms.Padding(0)
        Me.bt_modificar_ot.Name = "bt_modificar_ot"
        Me.bt_modificar_ot.Size = New System.Drawing.Size(55, 14)
        Me.bt_modificar_ot.TabIndex = 3
        Me.bt_modificar_ot.Text = "OT"
        Me.bt_modificar_ot.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_modificar_ot.UseVisualStyleBackColor = True
        '
        'bt_modificar_subasunto
        '
        Me.bt_modificar_subasunto.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_modificar_subasunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_modificar_subasunto.Location = New System.Drawing.Point(0, 0)
        Me.bt_modificar_subasunto.Margin = New System.Windows.Forms.Padding(0)
        Me.bt_modificar_subasunto.Name = "bt_modificar_subasunto"
        Me.bt_modificar_subasunto.Size = New System.Drawing.Size(55, 14)
        Me.bt_modificar_subasunto.TabIndex = 2
        Me.bt_modificar_subasunto.Text = "Subasunto"
        Me.bt_modificar_subasunto.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_modificar_subasunto.UseVisualStyleBackColor = True
        '
        'bt_modificar_horas
        '
        Me.bt_modificar_horas.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_modificar_horas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_modificar_horas.Location = New System.Drawing.Point(55, 0)
        Me.bt_modificar_horas.Margin = New System.Windows.Forms.Padding(0)
        Me.bt_modificar_horas.Name = "bt_modificar_horas"
        Me.bt_modificar_horas.Size = New System.Drawing.Size(55, 14)
        Me.bt_modificar_horas.TabIndex = 1
        Me.bt_modificar_horas.Text = "Horas"
        Me.bt_modificar_horas.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageAboveText
        Me.bt_modificar_horas.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(200, 100)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.ListBox1, 0, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(200, 100)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'ListBox1
        '
        Me.ListBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListBox1.FormattingEnabled = True
        Me.ListBox1.Location = New System.Drawing.Point(3, 3)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(194, 94)
        Me.ListBox1.TabIndex = 4
        '
        'TextBox1
        '
        Me.TextBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox1.Location = New System.Drawing.Point(3, 3)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(194, 20)
        Me.TextBox1.TabIndex = 3
        '
        'GroupBox3
        '
        Me.GroupBox3.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(200, 100)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 2
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.Button3, 1, 0)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel3.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 1
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(200, 100)
        Me.TableLayoutPanel3.TabIndex = 0
        '
        'Button3
        '
        Me.Button3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button3.Location = New System.Drawing.Point(103, 3)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(94, 94)
        Me.Button3.TabIndex = 1
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button4.Location = New System.Drawing.Point(3, 3)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(94, 94)
        Me.Button4.TabIndex = 0
        Me.Button4.UseVisualStyleBackColor = True
        '
        'HorasEmpleados
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1394, 697)
        Me.Controls.Add(Me.tlp_horas_empleados)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Name = "HorasEmpleados"
        Me.Text = "HorasEmpleados (asunto)"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.gb_jefeequipo.ResumeLayout(False)
        Me.gb_jefeequipo.PerformLayout()
        Me.tlp_horas_empleados.ResumeLayout(False)
        Me.tlp_horas_empleados.PerformLayout()
        Me.gb_parte_trabajo.ResumeLayout(False)
        Me.tlp_parte_trabajo.ResumeLayout(False)
        Me.gb_multiempleados.ResumeLayout(False)
        Me.spc_multiempleados.Panel1.ResumeLayout(False)
        Me.spc_multiempleados.Panel2.ResumeLayout(False)
        CType(Me.spc_multiempleados, System.ComponentModel.ISupportInitialize).EndInit()
        Me.spc_multiempleados.ResumeLayout(False)
        Me.tlp_multiempleados_opciones.ResumeLayout(False)
        Me.gb_grabar_si.ResumeLayout(False)
        Me.gb_grabar_si.PerformLayout()
        Me.gb_Empl_Selec.ResumeLayout(False)
        Me.gb_Empl_Selec.PerformLayout()
        Me.gb_total_empl.ResumeLayout(False)
        Me.gb_total_empl.PerformLayout()
        Me.gb_eliminar_empleado.ResumeLayout(False)
        Me.tlp_eliminar_empleado.ResumeLayout(False)
        Me.gb_activar_empleados.ResumeLayout(False)
        Me.tlp_activar_empleados.ResumeLayout(False)
        Me.tlp_seleccionar.ResumeLayout(False)
        Me.gb_orden_trabajo.ResumeLayout(False)
        Me.gb_incidencias.ResumeLayout(False)
        Me.gb_horas_cantidad.ResumeLayout(False)
        Me.tlp_control_horas.ResumeLayout(False)
        Me.gb_cambio_asunto.ResumeLayout(False)
        Me.gb_cambio_asunto.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.gb_firma_permisos.ResumeLayout(False)
        Me.tlp_resumen_hr_hcl.ResumeLayout(False)
        Me.tlp_resumen_hr_hcl.PerformLayout()
        Me.gb_tipos_especiales.ResumeLayout(False)
        Me.tlp_tipos_especiales.ResumeLayout(False)
        Me.gb_improductivos.ResumeLayout(False)
        Me.tlp_improductivos.ResumeLayout(False)
        CType(Me.nud_e_improductivos, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud_n_improductivos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlp_horas_reales.ResumeLayout(False)
        CType(Me.nud_e, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud_n, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlp_tipo_hora_cliente.ResumeLayout(False)
        Me.gb_hcl.ResumeLayout(False)
        Me.tlp_hcl.ResumeLayout(False)
        CType(Me.nud_e_hcl, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud_n_hcl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gb_empleado.ResumeLayout(False)
        Me.tlp_empleado.ResumeLayout(False)
        Me.tlp_empleado.PerformLayout()
        CType(Me.dgv_resumen, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gb_botones_modificar.ResumeLayout(False)
        Me.tlp_botones_modificar.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
