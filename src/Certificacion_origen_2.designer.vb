Partial Class Certificacion_origen_2
    Inherits System.Windows.Forms.Form

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tlp_certif_origen = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_totales = New System.Windows.Forms.GroupBox()
        Me.tlp_totales = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_vista_estimado = New System.Windows.Forms.TextBox()
        Me.tb_proy_estimado = New System.Windows.Forms.TextBox()
        Me.lb_total_estimado = New System.Windows.Forms.Label()
        Me.tb_vista_a_cobrar = New System.Windows.Forms.TextBox()
        Me.tb_vista_ejecutado = New System.Windows.Forms.TextBox()
        Me.tb_vista_certificado = New System.Windows.Forms.TextBox()
        Me.tb_vista_cert_anterior = New System.Windows.Forms.TextBox()
        Me.tb_vista_periodo = New System.Windows.Forms.TextBox()
        Me.tb_vista_anticipo = New System.Windows.Forms.TextBox()
        Me.tb_vista_amortizado = New System.Windows.Forms.TextBox()
        Me.tb_proy_amortizado = New System.Windows.Forms.TextBox()
        Me.tb_proy_cert_anterior = New System.Windows.Forms.TextBox()
        Me.tb_proy_anticipo = New System.Windows.Forms.TextBox()
        Me.tb_proy_certificado = New System.Windows.Forms.TextBox()
        Me.tb_proy_periodo = New System.Windows.Forms.TextBox()
        Me.tb_proy_a_cobrar = New System.Windows.Forms.TextBox()
        Me.tb_proy_ejecutado = New System.Windows.Forms.TextBox()
        Me.lb_vista = New System.Windows.Forms.Label()
        Me.lb_proyecto = New System.Windows.Forms.Label()
        Me.lb_total_a_cobrar = New System.Windows.Forms.Label()
        Me.lb_amortizado = New System.Windows.Forms.Label()
        Me.lb_anticipo = New System.Windows.Forms.Label()
        Me.lb_importe_periodo = New System.Windows.Forms.Label()
        Me.lb_certificado_anterior = New System.Windows.Forms.Label()
        Me.lb_total_certificado = New System.Windows.Forms.Label()
        Me.lb_total_ejecutado = New System.Windows.Forms.Label()
        Me.gb_buscar_linea = New System.Windows.Forms.GroupBox()
        Me.gb_porc_avance = New System.Windows.Forms.GroupBox()
        Me.tlp_modificar_avance = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_anadir_porc = New System.Windows.Forms.Button()
        Me.bt_limpiar_porc = New System.Windows.Forms.Button()
        Me.lb_porcentaje_porc = New System.Windows.Forms.Label()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.nud_porc = New System.Windows.Forms.NumericUpDown()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.gb_revisiones = New System.Windows.Forms.GroupBox()
        Me.tlp_revisiones = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_estado_rev = New System.Windows.Forms.Label()
        Me.bt_actualizar_revision = New System.Windows.Forms.Button()
        Me.bt_eliminar_revision = New System.Windows.Forms.Button()
        Me.bt_anadir_revision = New System.Windows.Forms.Button()
        Me.lb_observ_revision = New System.Windows.Forms.Label()
        Me.tb_observ_revision = New System.Windows.Forms.TextBox()
        Me.lb_f_revision = New System.Windows.Forms.Label()
        Me.dtp_f_revision = New System.Windows.Forms.DateTimePicker()
        Me.gb_botones = New System.Windows.Forms.GroupBox()
        Me.bt_enviada = New System.Windows.Forms.Button()
        Me.bt_aprobada = New System.Windows.Forms.Button()
        Me.bt_anulada = New System.Windows.Forms.Button()
        Me.gb_certificacion = New System.Windows.Forms.GroupBox()
        Me.tlp_certificaciones = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_cert_menos1 = New System.Windows.Forms.Label()
        Me.bt_datos_cert = New System.Windows.Forms.Button()
        Me.bt_generar_excel = New System.Windows.Forms.Button()
        Me.bt_actualizar_certif = New System.Windows.Forms.Button()
        Me.bt_eliminar_certif = New System.Windows.Forms.Button()
        Me.lb_observaciones = New System.Windows.Forms.Label()
        Me.tb_observaciones = New System.Windows.Forms.TextBox()
        Me.dtp_f_cierre = New System.Windows.Forms.DateTimePicker()
        Me.lb_f_certif = New System.Windows.Forms.Label()
        Me.lb_f_cierre = New System.Windows.Forms.Label()
        Me.lb_mes = New System.Windows.Forms.Label()
        Me.tb_mes = New System.Windows.Forms.TextBox()
        Me.lb_cod_clietne = New System.Windows.Forms.Label()
        Me.tb_cod_cliente = New System.Windows.Forms.TextBox()
        Me.tlp_lista_certificaciones = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_certificaciones = New System.Windows.Forms.TextBox()
        Me.lbx_certificaciones = New System.Windows.Forms.ListBox()
        Me.dtp_f_certif = New System.Windows.Forms.DateTimePicker()
        Me.bt_anadir_certif = New System.Windows.Forms.Button()
        Me.lb_certificacion = New System.Windows.Forms.Label()
        Me.lb_revison = New System.Windows.Forms.Label()
        Me.gb_datos = New System.Windows.Forms.GroupBox()
        Me.gb_cantidad = New System.Windows.Forms.GroupBox()
        Me.tlp_modificar_cantidad = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_anadir_avance = New System.Windows.Forms.Button()
        Me.bt_limpiar_avance = New System.Windows.Forms.Button()
        Me.lb_porcentaje_avance = New System.Windows.Forms.Label()
        Me.rb_med_inicial = New System.Windows.Forms.RadioButton()
        Me.nud_avance = New System.Windows.Forms.NumericUpDown()
        Me.rb_med_real = New System.Windows.Forms.RadioButton()
        Me.bt_guardar_revision = New System.Windows.Forms.Button()
        Me.gb_unidad_contrato = New System.Windows.Forms.GroupBox()
        Me.gb_capitulos = New System.Windows.Forms.GroupBox()
        Me.tlp_certif_origen.SuspendLayout()
        Me.gb_totales.SuspendLayout()
        Me.tlp_totales.SuspendLayout()
        Me.gb_porc_avance.SuspendLayout()
        Me.tlp_modificar_avance.SuspendLayout()
        Me.gb_revisiones.SuspendLayout()
        Me.tlp_revisiones.SuspendLayout()
        Me.gb_certificacion.SuspendLayout()
        Me.tlp_certificaciones.SuspendLayout()
        Me.tlp_lista_certificaciones.SuspendLayout()
        Me.gb_cantidad.SuspendLayout()
        Me.tlp_modificar_cantidad.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_certif_origen
        '
        Me.tlp_certif_origen.ColumnCount = 25
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.Controls.Add(Me.gb_totales, 20, 4)
        Me.tlp_certif_origen.Controls.Add(Me.gb_buscar_linea, 10, 5)
        Me.tlp_certif_origen.Controls.Add(Me.gb_porc_avance, 20, 2)
        Me.tlp_certif_origen.Controls.Add(Me.gb_revisiones, 10, 0)
        Me.tlp_certif_origen.Controls.Add(Me.gb_certificacion, 0, 0)
        Me.tlp_certif_origen.Controls.Add(Me.gb_datos, 0, 10)
        Me.tlp_certif_origen.Controls.Add(Me.gb_cantidad, 20, 0)
        Me.tlp_certif_origen.Controls.Add(Me.bt_guardar_revision, 23, 0)
        Me.tlp_certif_origen.Controls.Add(Me.gb_unidad_contrato, 0, 5)
        Me.tlp_certif_origen.Controls.Add(Me.gb_capitulos, 5, 5)
        Me.tlp_certif_origen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_certif_origen.Location = New System.Drawing.Point(0, 0)
        Me.tlp_certif_origen.Name = "tlp_certif_origen"
        Me.tlp_certif_origen.RowCount = 25
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certif_origen.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certif_origen.Size = New System.Drawing.Size(1533, 699)
        Me.tlp_certif_origen.TabIndex = 0
        '
        'gb_totales
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_totales, 5)
        Me.gb_totales.Controls.Add(Me.tlp_totales)
        Me.gb_totales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_totales.Location = New System.Drawing.Point(1223, 111)
        Me.gb_totales.Name = "gb_totales"
        Me.tlp_certif_origen.SetRowSpan(Me.gb_totales, 6)
        Me.gb_totales.Size = New System.Drawing.Size(307, 156)
        Me.gb_totales.TabIndex = 22
        Me.gb_totales.TabStop = False
        '
        'tlp_totales
        '
        Me.tlp_totales.ColumnCount = 3
        Me.tlp_totales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_totales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_totales.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_totales.Controls.Add(Me.tb_vista_estimado, 2, 8)
        Me.tlp_totales.Controls.Add(Me.tb_proy_estimado, 1, 8)
        Me.tlp_totales.Controls.Add(Me.lb_total_estimado, 0, 8)
        Me.tlp_totales.Controls.Add(Me.tb_vista_a_cobrar, 2, 7)
        Me.tlp_totales.Controls.Add(Me.tb_vista_ejecutado, 2, 1)
        Me.tlp_totales.Controls.Add(Me.tb_vista_certificado, 2, 2)
        Me.tlp_totales.Controls.Add(Me.tb_vista_cert_anterior, 2, 3)
        Me.tlp_totales.Controls.Add(Me.tb_vista_periodo, 2, 4)
        Me.tlp_totales.Controls.Add(Me.tb_vista_anticipo, 2, 5)
        Me.tlp_totales.Controls.Add(Me.tb_vista_amortizado, 2, 6)
        Me.tlp_totales.Controls.Add(Me.tb_proy_amortizado, 1, 6)
        Me.tlp_totales.Controls.Add(Me.tb_proy_cert_anterior, 1, 3)
        Me.tlp_totales.Controls.Add(Me.tb_proy_anticipo, 1, 5)
        Me.tlp_totales.Controls.Add(Me.tb_proy_certificado, 1, 2)
        Me.tlp_totales.Controls.Add(Me.tb_proy_periodo, 1, 4)
        Me.tlp_totales.Controls.Add(Me.tb_proy_a_cobrar, 1, 7)
        Me.tlp_totales.Controls.Add(Me.tb_proy_ejecutado, 1, 1)
        Me.tlp_totales.Controls.Add(Me.lb_vista, 2, 0)
        Me.tlp_totales.Controls.Add(Me.lb_proyecto, 1, 0)
        Me.tlp_totales.Controls.Add(Me.lb_total_a_cobrar, 0, 7)
        Me.tlp_totales.Controls.Add(Me.lb_amortizado, 0, 6)
        Me.tlp_totales.Controls.Add(Me.lb_anticipo, 0, 5)
        Me.tlp_totales.Controls.Add(Me.lb_importe_periodo, 0, 4)
        Me.tlp_totales.Controls.Add(Me.lb_certificado_anterior, 0, 3)
        Me.tlp_totales.Controls.Add(Me.lb_total_certificado, 0, 2)
        Me.tlp_totales.Controls.Add(Me.lb_total_ejecutado, 0, 1)
        Me.tlp_totales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_totales.Location = New System.Drawing.Point(3, 16)
        Me.tlp_totales.Name = "tlp_totales"
        Me.tlp_totales.RowCount = 9
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_totales.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_totales.Size = New System.Drawing.Size(301, 137)
        Me.tlp_totales.TabIndex = 0
        '
        'tb_vista_estimado
        '
        Me.tb_vista_estimado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_vista_estimado.Enabled = False
        Me.tb_vista_estimado.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_vista_estimado.Location = New System.Drawing.Point(203, 123)
        Me.tb_vista_estimado.Name = "tb_vista_estimado"
        Me.tb_vista_estimado.Size = New System.Drawing.Size(95, 21)
        Me.tb_vista_estimado.TabIndex = 27
        Me.tb_vista_estimado.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_proy_estimado
        '
        Me.tb_proy_estimado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_proy_estimado.Enabled = False
        Me.tb_proy_estimado.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_proy_estimado.Location = New System.Drawing.Point(103, 123)
        Me.tb_proy_estimado.Name = "tb_proy_estimado"
        Me.tb_proy_estimado.Size = New System.Drawing.Size(94, 21)
        Me.tb_proy_estimado.TabIndex = 24
        Me.tb_proy_estimado.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lb_total_estimado
        '
        Me.lb_total_estimado.AutoSize = True
        Me.lb_total_estimado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_total_estimado.Location = New System.Drawing.Point(3, 120)
        Me.lb_total_estimado.Name = "lb_total_estimado"
        Me.lb_total_estimado.Size = New System.Drawing.Size(94, 17)
        Me.lb_total_estimado.TabIndex = 23
        Me.lb_total_estimado.Text = "Total Estimado"
        Me.lb_total_estimado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tb_vista_a_cobrar
        '
        Me.tb_vista_a_cobrar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_vista_a_cobrar.Enabled = False
        Me.tb_vista_a_cobrar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_vista_a_cobrar.Location = New System.Drawing.Point(203, 108)
        Me.tb_vista_a_cobrar.Name = "tb_vista_a_cobrar"
        Me.tb_vista_a_cobrar.Size = New System.Drawing.Size(95, 21)
        Me.tb_vista_a_cobrar.TabIndex = 25
        Me.tb_vista_a_cobrar.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_vista_ejecutado
        '
        Me.tb_vista_ejecutado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_vista_ejecutado.Enabled = False
        Me.tb_vista_ejecutado.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_vista_ejecutado.Location = New System.Drawing.Point(203, 18)
        Me.tb_vista_ejecutado.Name = "tb_vista_ejecutado"
        Me.tb_vista_ejecutado.Size = New System.Drawing.Size(95, 21)
        Me.tb_vista_ejecutado.TabIndex = 24
        Me.tb_vista_ejecutado.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_vista_certificado
        '
        Me.tb_vista_certificado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_vista_certificado.Enabled = False
        Me.tb_vista_certificado.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_vista_certificado.Location = New System.Drawing.Point(203, 33)
        Me.tb_vista_certificado.Name = "tb_vista_certificado"
        Me.tb_vista_certificado.Size = New System.Drawing.Size(95, 21)
        Me.tb_vista_certificado.TabIndex = 23
        Me.tb_vista_certificado.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_vista_cert_anterior
        '
        Me.tb_vista_cert_anterior.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_vista_cert_anterior.Enabled = False
        Me.tb_vista_cert_anterior.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_vista_cert_anterior.Location = New System.Drawing.Point(203, 48)
        Me.tb_vista_cert_anterior.Name = "tb_vista_cert_anterior"
        Me.tb_vista_cert_anterior.Size = New System.Drawing.Size(95, 21)
        Me.tb_vista_cert_anterior.TabIndex = 22
        Me.tb_vista_cert_anterior.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_vista_periodo
        '
        Me.tb_vista_periodo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_vista_periodo.Enabled = False
        Me.tb_vista_periodo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_vista_periodo.Location = New System.Drawing.Point(203, 63)
        Me.tb_vista_periodo.Name = "tb_vista_periodo"
        Me.tb_vista_periodo.Size = New System.Drawing.Size(95, 21)
        Me.tb_vista_periodo.TabIndex = 21
        Me.tb_vista_periodo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_vista_anticipo
        '
        Me.tb_vista_anticipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_vista_anticipo.Enabled = False
        Me.tb_vista_anticipo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_vista_anticipo.Location = New System.Drawing.Point(203, 78)
        Me.tb_vista_anticipo.Name = "tb_vista_anticipo"
        Me.tb_vista_anticipo.Size = New System.Drawing.Size(95, 21)
        Me.tb_vista_anticipo.TabIndex = 20
        Me.tb_vista_anticipo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_vista_amortizado
        '
        Me.tb_vista_amortizado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_vista_amortizado.Enabled = False
        Me.tb_vista_amortizado.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_vista_amortizado.Location = New System.Drawing.Point(203, 93)
        Me.tb_vista_amortizado.Name = "tb_vista_amortizado"
        Me.tb_vista_amortizado.Size = New System.Drawing.Size(95, 21)
        Me.tb_vista_amortizado.TabIndex = 19
        Me.tb_vista_amortizado.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_proy_amortizado
        '
        Me.tb_proy_amortizado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_proy_amortizado.Enabled = False
        Me.tb_proy_amortizado.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_proy_amortizado.Location = New System.Drawing.Point(103, 93)
        Me.tb_proy_amortizado.Name = "tb_proy_amortizado"
        Me.tb_proy_amortizado.Size = New System.Drawing.Size(94, 21)
        Me.tb_proy_amortizado.TabIndex = 18
        Me.tb_proy_amortizado.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_proy_cert_anterior
        '
        Me.tb_proy_cert_anterior.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_proy_cert_anterior.Enabled = False
        Me.tb_proy_cert_anterior.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_proy_cert_anterior.Location = New System.Drawing.Point(103, 48)
        Me.tb_proy_cert_anterior.Name = "tb_proy_cert_anterior"
        Me.tb_proy_cert_anterior.Size = New System.Drawing.Size(94, 21)
        Me.tb_proy_cert_anterior.TabIndex = 17
        Me.tb_proy_cert_anterior.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_proy_anticipo
        '
        Me.tb_proy_anticipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_proy_anticipo.Enabled = False
        Me.tb_proy_anticipo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_proy_anticipo.Location = New System.Drawing.Point(103, 78)
        Me.tb_proy_anticipo.Name = "tb_proy_anticipo"
        Me.tb_proy_anticipo.Size = New System.Drawing.Size(94, 21)
        Me.tb_proy_anticipo.TabIndex = 16
        Me.tb_proy_anticipo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_proy_certificado
        '
        Me.tb_proy_certificado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_proy_certificado.Enabled = False
        Me.tb_proy_certificado.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_proy_certificado.Location = New System.Drawing.Point(103, 33)
        Me.tb_proy_certificado.Name = "tb_proy_certificado"
        Me.tb_proy_certificado.Size = New System.Drawing.Size(94, 21)
        Me.tb_proy_certificado.TabIndex = 15
        Me.tb_proy_certificado.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_proy_periodo
        '
        Me.tb_proy_periodo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_proy_periodo.Enabled = False
        Me.tb_proy_periodo.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_proy_periodo.Location = New System.Drawing.Point(103, 63)
        Me.tb_proy_periodo.Name = "tb_proy_periodo"
        Me.tb_proy_periodo.Size = New System.Drawing.Size(94, 21)
        Me.tb_proy_periodo.TabIndex = 14
        Me.tb_proy_periodo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_proy_a_cobrar
        '
        Me.tb_proy_a_cobrar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_proy_a_cobrar.Enabled = False
        Me.tb_proy_a_cobrar.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_proy_a_cobrar.Location = New System.Drawing.Point(103, 108)
        Me.tb_proy_a_cobrar.Name = "tb_proy_a_cobrar"
        Me.tb_proy_a_cobrar.Size = New System.Drawing.Size(94, 21)
        Me.tb_proy_a_cobrar.TabIndex = 13
        Me.tb_proy_a_cobrar.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'tb_proy_ejecutado
        '
        Me.tb_proy_ejecutado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_proy_ejecutado.Enabled = False
        Me.tb_proy_ejecutado.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_proy_ejecutado.Location = New System.Drawing.Point(103, 18)
        Me.tb_proy_ejecutado.Name = "tb_proy_ejecutado"
        Me.tb_proy_ejecutado.Size = New System.Drawing.Size(94, 21)
        Me.tb_proy_ejecutado.TabIndex = 12
        Me.tb_proy_ejecutado.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        '
        'lb_vista
        '
        Me.lb_vista.AutoSize = True
        Me.lb_vista.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_vista.Location = New System.Drawing.Point(203, 0)
        Me.lb_vista.Name = "lb_vista"
        Me.lb_vista.Size = New System.Drawing.Size(95, 15)
        Me.lb_vista.TabIndex = 11
        Me.lb_vista.Text = "Vista"
        Me.lb_vista.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_proyecto
        '
        Me.lb_proyecto.AutoSize = True
        Me.lb_proyecto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_proyecto.Location = New System.Drawing.Point(103, 0)
        Me.lb_proyecto.Name = "lb_proyecto"
        Me.lb_proyecto.Size = New System.Drawing.Size(94, 15)
        Me.lb_proyecto.TabIndex = 10
        Me.lb_proyecto.Text = "Proyecto"
        Me.lb_proyecto.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_total_a_cobrar
        '
        Me.lb_total_a_cobrar.AutoSize = True
        Me.lb_total_a_cobrar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_total_a_cobrar.Location = New System.Drawing.Point(3, 105)
        Me.lb_total_a_cobrar.Name = "lb_total_a_cobrar"
        Me.lb_total_a_cobrar.Size = New System.Drawing.Size(94, 15)
        Me.lb_total_a_cobrar.TabIndex = 9
        Me.lb_total_a_cobrar.Text = "Total A Cobrar"
        Me.lb_total_a_cobrar.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_amortizado
        '
        Me.lb_amortizado.AutoSize = True
        Me.lb_amortizado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_amortizado.Location = New System.Drawing.Point(3, 90)
        Me.lb_amortizado.Name = "lb_amortizado"
        Me.lb_amortizado.Size = New System.Drawing.Size(94, 15)
        Me.lb_amortizado.TabIndex = 8
        Me.lb_amortizado.Text = "Anticipo Amortizado"
        Me.lb_amortizado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_anticipo
        '
        Me.lb_anticipo.AutoSize = True
        Me.lb_anticipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_anticipo.Location = New System.Drawing.Point(3, 75)
        Me.lb_anticipo.Name = "lb_anticipo"
        Me.lb_anticipo.Size = New System.Drawing.Size(94, 15)
        Me.lb_anticipo.TabIndex = 7
        Me.lb_anticipo.Text = "Total Anticipo"
        Me.lb_anticipo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_importe_periodo
        '
        Me.lb_importe_periodo.AutoSize = True
        Me.lb_importe_periodo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_importe_periodo.Location = New System.Drawing.Point(3, 60)
        Me.lb_importe_periodo.Name = "lb_importe_periodo"
        Me.lb_importe_periodo.Size = New System.Drawing.Size(94, 15)
        Me.lb_importe_periodo.TabIndex = 6
        Me.lb_importe_periodo.Text = "Importe Periodo"
        Me.lb_importe_periodo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_certificado_anterior
        '
        Me.lb_certificado_anterior.AutoSize = True
        Me.lb_certificado_anterior.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_certificado_anterior.Location = New System.Drawing.Point(3, 45)
        Me.lb_certificado_anterior.Name = "lb_certificado_anterior"
        Me.lb_certificado_anterior.Size = New System.Drawing.Size(94, 15)
        Me.lb_certificado_anterior.TabIndex = 5
        Me.lb_certificado_anterior.Text = "Certificado Anterior"
        Me.lb_certificado_anterior.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_total_certificado
        '
        Me.lb_total_certificado.AutoSize = True
        Me.lb_total_certificado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_total_certificado.Location = New System.Drawing.Point(3, 30)
        Me.lb_total_certificado.Name = "lb_total_certificado"
        Me.lb_total_certificado.Size = New System.Drawing.Size(94, 15)
        Me.lb_total_certificado.TabIndex = 4
        Me.lb_total_certificado.Text = "Total Certificado"
        Me.lb_total_certificado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_total_ejecutado
        '
        Me.lb_total_ejecutado.AutoSize = True
        Me.lb_total_ejecutado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_total_ejecutado.Location = New System.Drawing.Point(3, 15)
        Me.lb_total_ejecutado.Name = "lb_total_ejecutado"
        Me.lb_total_ejecutado.Size = New System.Drawing.Size(94, 15)
        Me.lb_total_ejecutado.TabIndex = 3
        Me.lb_total_ejecutado.Text = "Total Ejecutado"
        Me.lb_total_ejecutado.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'gb_buscar_linea
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_buscar_linea, 4)
        Me.gb_buscar_linea.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_buscar_linea.Location = New System.Drawing.Point(613, 138)
        Me.gb_buscar_linea.Name = "gb_buscar_linea"
        Me.tlp_certif_origen.SetRowSpan(Me.gb_buscar_linea, 4)
        Me.gb_buscar_linea.Size = New System.Drawing.Size(238, 102)
        Me.gb_buscar_linea.TabIndex = 18
        Me.gb_buscar_linea.TabStop = False
        Me.gb_buscar_linea.Text = "Buscar línea"
        '
        'gb_porc_avance
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_porc_avance, 3)
        Me.gb_porc_avance.Controls.Add(Me.tlp_modificar_avance)
        Me.gb_porc_avance.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_porc_avance.Location = New System.Drawing.Point(1223, 57)
        Me.gb_porc_avance.Name = "gb_porc_avance"
        Me.tlp_certif_origen.SetRowSpan(Me.gb_porc_avance, 2)
        Me.gb_porc_avance.Size = New System.Drawing.Size(177, 48)
        Me.gb_porc_avance.TabIndex = 17
        Me.gb_porc_avance.TabStop = False
        Me.gb_porc_avance.Text = "Modificar Porc Avance"
        '
        'tlp_modificar_avance
        '
        Me.tlp_modificar_avance.ColumnCount = 4
        Me.tlp_modificar_avance.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_modificar_avance.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_modificar_avance.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_modificar_avance.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_modificar_avance.Controls.Add(Me.bt_anadir_porc, 3, 1)
        Me.tlp_modificar_avance.Controls.Add(Me.bt_limpiar_porc, 3, 0)
        Me.tlp_modificar_avance.Controls.Add(Me.lb_porcentaje_porc, 0, 0)
        Me.tlp_modificar_avance.Controls.Add(Me.RadioButton1, 1, 0)
        Me.tlp_modificar_avance.Controls.Add(Me.nud_porc, 0, 1)
        Me.tlp_modificar_avance.Controls.Add(Me.RadioButton2, 1, 1)
        Me.tlp_modificar_avance.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_modificar_avance.Location = New System.Drawing.Point(3, 16)
        Me.tlp_modificar_avance.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_modificar_avance.Name = "tlp_modificar_avance"
        Me.tlp_modificar_avance.Padding = New System.Windows.Forms.Padding(1)
        Me.tlp_modificar_avance.RowCount = 1
        Me.tlp_modificar_avance.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_modificar_avance.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_modificar_avance.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_modificar_avance.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_modificar_avance.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_modificar_avance.Size = New System.Drawing.Size(171, 29)
        Me.tlp_modificar_avance.TabIndex = 1
        '
        'bt_anadir_porc
        '
        Me.bt_anadir_porc.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_anadir_porc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_anadir_porc.Location = New System.Drawing.Point(130, 17)
        Me.bt_anadir_porc.Name = "bt_anadir_porc"
        Me.bt_anadir_porc.Size = New System.Drawing.Size(37, 8)
        Me.bt_anadir_porc.TabIndex = 22
        Me.bt_anadir_porc.UseVisualStyleBackColor = True
        '
        'bt_limpiar_porc
        '
        Me.bt_limpiar_porc.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_limpiar_porc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_limpiar_porc.Location = New System.Drawing.Point(130, 4)
        Me.bt_limpiar_porc.Name = "bt_limpiar_porc"
        Me.bt_limpiar_porc.Size = New System.Drawing.Size(37, 7)
        Me.bt_limpiar_porc.TabIndex = 21
        Me.bt_limpiar_porc.UseVisualStyleBackColor = True
        '
        'lb_porcentaje_porc
        '
        Me.lb_porcentaje_porc.AutoSize = True
        Me.lb_porcentaje_porc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_porcentaje_porc.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_porcentaje_porc.Location = New System.Drawing.Point(4, 1)
        Me.lb_porcentaje_porc.Name = "lb_porcentaje_porc"
        Me.lb_porcentaje_porc.Size = New System.Drawing.Size(36, 13)
        Me.lb_porcentaje_porc.TabIndex = 16
        Me.lb_porcentaje_porc.Text = "%"
        Me.lb_porcentaje_porc.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'RadioButton1
        '
        Me.RadioButton1.AutoSize = True
        Me.tlp_modificar_avance.SetColumnSpan(Me.RadioButton1, 2)
        Me.RadioButton1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton1.Location = New System.Drawing.Point(46, 4)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(78, 7)
        Me.RadioButton1.TabIndex = 0
        Me.RadioButton1.Text = "Medición Inicial"
        Me.RadioButton1.UseVisualStyleBackColor = True
        '
        'RadioButton2
        '
        Me.RadioButton2.AutoSize = True
        Me.RadioButton2.Checked = True
        Me.tlp_modificar_avance.SetColumnSpan(Me.RadioButton2, 2)
        Me.RadioButton2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RadioButton2.Location = New System.Drawing.Point(46, 17)
        Me.RadioButton2.Name = "RadioButton2"
        Me.RadioButton2.Size = New System.Drawing.Size(78, 8)
        Me.RadioButton2.TabIndex = 1
        Me.RadioButton2.TabStop = True
        Me.RadioButton2.Text = "Medición Real"
        Me.RadioButton2.UseVisualStyleBackColor = True
        '
        'gb_revisiones
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_revisiones, 10)
        Me.gb_revisiones.Controls.Add(Me.tlp_revisiones)
        Me.gb_revisiones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_revisiones.Location = New System.Drawing.Point(613, 3)
        Me.gb_revisiones.Name = "gb_revisiones"
        Me.tlp_certif_origen.SetRowSpan(Me.gb_revisiones, 5)
        Me.gb_revisiones.Size = New System.Drawing.Size(604, 129)
        Me.gb_revisiones.TabIndex = 1
        Me.gb_revisiones.TabStop = False
        Me.gb_revisiones.Text = "Revisiones"
        '
        'tlp_revisiones
        '
        Me.tlp_revisiones.ColumnCount = 10
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_revisiones.Controls.Add(Me.lb_estado_rev, 3, 0)
        Me.tlp_revisiones.Controls.Add(Me.bt_actualizar_revision, 2, 0)
        Me.tlp_revisiones.Controls.Add(Me.bt_eliminar_revision, 1, 0)
        Me.tlp_revisiones.Controls.Add(Me.bt_anadir_revision, 0, 0)
        Me.tlp_revisiones.Controls.Add(Me.lb_observ_revision, 2, 2)
        Me.tlp_revisiones.Controls.Add(Me.tb_observ_revision, 2, 3)
        Me.tlp_revisiones.Controls.Add(Me.lb_f_revision, 4, 2)
        Me.tlp_revisiones.Controls.Add(Me.dtp_f_revision, 5, 2)
        Me.tlp_revisiones.Controls.Add(Me.gb_botones, 7, 0)
        Me.tlp_revisiones.Controls.Add(Me.bt_enviada, 0, 3)
        Me.tlp_revisiones.Controls.Add(Me.bt_aprobada, 0, 4)
        Me.tlp_revisiones.Controls.Add(Me.bt_anulada, 0, 5)
        Me.tlp_revisiones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_revisiones.Location = New System.Drawing.Point(3, 16)
        Me.tlp_revisiones.Name = "tlp_revisiones"
        Me.tlp_revisiones.RowCount = 6
        Me.tlp_revisiones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_revisiones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_revisiones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_revisiones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_revisiones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_revisiones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_revisiones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_revisiones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_revisiones.Size = New System.Drawing.Size(598, 110)
        Me.tlp_revisiones.TabIndex = 0
        '
        'lb_estado_rev
        '
        Me.lb_estado_rev.AutoSize = True
        Me.tlp_revisiones.SetColumnSpan(Me.lb_estado_rev, 4)
        Me.lb_estado_rev.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_estado_rev.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_estado_rev.Location = New System.Drawing.Point(180, 0)
        Me.lb_estado_rev.Name = "lb_estado_rev"
        Me.tlp_revisiones.SetRowSpan(Me.lb_estado_rev, 2)
        Me.lb_estado_rev.Size = New System.Drawing.Size(230, 36)
        Me.lb_estado_rev.TabIndex = 23
        Me.lb_estado_rev.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bt_actualizar_revision
        '
        Me.bt_actualizar_revision.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_actualizar_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_actualizar_revision.Location = New System.Drawing.Point(121, 3)
        Me.bt_actualizar_revision.Name = "bt_actualizar_revision"
        Me.tlp_revisiones.SetRowSpan(Me.bt_actualizar_revision, 2)
        Me.bt_actualizar_revision.Size = New System.Drawing.Size(53, 30)
        Me.bt_actualizar_revision.TabIndex = 18
        Me.bt_actualizar_revision.UseVisualStyleBackColor = True
        '
        'bt_eliminar_revision
        '
        Me.bt_eliminar_revision.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_eliminar_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_eliminar_revision.Location = New System.Drawing.Point(62, 3)
        Me.bt_eliminar_revision.Name = "bt_eliminar_revision"
        Me.tlp_revisiones.SetRowSpan(Me.bt_eliminar_revision, 2)
        Me.bt_eliminar_revision.Size = New System.Drawing.Size(53, 30)
        Me.bt_eliminar_revision.TabIndex = 17
        Me.bt_eliminar_revision.UseVisualStyleBackColor = True
        '
        'bt_anadir_revision
        '
        Me.bt_anadir_revision.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_anadir_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_anadir_revision.Location = New System.Drawing.Point(3, 3)
        Me.bt_anadir_revision.Name = "bt_anadir_revision"
        Me.tlp_revisiones.SetRowSpan(Me.bt_anadir_revision, 2)
        Me.bt_anadir_revision.Size = New System.Drawing.Size(53, 30)
        Me.bt_anadir_revision.TabIndex = 16
        Me.bt_anadir_revision.UseVisualStyleBackColor = True
        '
        'lb_observ_revision
        '
        Me.lb_observ_revision.AutoSize = True
        Me.tlp_revisiones.SetColumnSpan(Me.lb_observ_revision, 2)
        Me.lb_observ_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_observ_revision.Location = New System.Drawing.Point(121, 36)
        Me.lb_observ_revision.Name = "lb_observ_revision"
        Me.lb_observ_revision.Size = New System.Drawing.Size(112, 18)
        Me.lb_observ_revision.TabIndex = 15
        Me.lb_observ_revision.Text = "Observaciones"
        Me.lb_observ_revision.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tb_observ_revision
        '
        Me.tlp_revisiones.SetColumnSpan(Me.tb_observ_revision, 5)
        Me.tb_observ_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_observ_revision.Location = New System.Drawing.Point(121, 57)
        Me.tb_observ_revision.Multiline = True
        Me.tb_observ_revision.Name = "tb_observ_revision"
        Me.tlp_revisiones.SetRowSpan(Me.tb_observ_revision, 3)
        Me.tb_observ_revision.Size = New System.Drawing.Size(289, 50)
        Me.tb_observ_revision.TabIndex = 14
        '
        'lb_f_revision
        '
        Me.lb_f_revision.AutoSize = True
        Me.lb_f_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_f_revision.Location = New System.Drawing.Point(239, 36)
        Me.lb_f_revision.Name = "lb_f_revision"
        Me.lb_f_revision.Size = New System.Drawing.Size(53, 18)
        Me.lb_f_revision.TabIndex = 12
        Me.lb_f_revision.Text = "F. Revisión"
        Me.lb_f_revision.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'dtp_f_revision
        '
        Me.tlp_revisiones.SetColumnSpan(Me.dtp_f_revision, 2)
        Me.dtp_f_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_f_revision.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_f_revision.Location = New System.Drawing.Point(298, 39)
        Me.dtp_f_revision.Name = "dtp_f_revision"
        Me.dtp_f_revision.Size = New System.Drawing.Size(112, 20)
        Me.dtp_f_revision.TabIndex = 13
        '
        'gb_botones
        '
        Me.tlp_revisiones.SetColumnSpan(Me.gb_botones, 3)
        Me.gb_botones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_botones.Location = New System.Drawing.Point(416, 3)
        Me.gb_botones.Name = "gb_botones"
        Me.tlp_revisiones.SetRowSpan(Me.gb_botones, 6)
        Me.gb_botones.Size = New System.Drawing.Size(179, 104)
        Me.gb_botones.TabIndex = 19
        Me.gb_botones.TabStop = False
        '
        'bt_enviada
        '
        Me.tlp_revisiones.SetColumnSpan(Me.bt_enviada, 2)
        Me.bt_enviada.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_enviada.Location = New System.Drawing.Point(3, 57)
        Me.bt_enviada.Name = "bt_enviada"
        Me.bt_enviada.Size = New System.Drawing.Size(112, 12)
        Me.bt_enviada.TabIndex = 20
        Me.bt_enviada.Text = "Enviada"
        Me.bt_enviada.UseVisualStyleBackColor = True
        '
        'bt_aprobada
        '
        Me.tlp_revisiones.SetColumnSpan(Me.bt_aprobada, 2)
        Me.bt_aprobada.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_aprobada.Location = New System.Drawing.Point(3, 75)
        Me.bt_aprobada.Name = "bt_aprobada"
        Me.bt_aprobada.Size = New System.Drawing.Size(112, 12)
        Me.bt_aprobada.TabIndex = 21
        Me.bt_aprobada.Text = "Aprobada"
        Me.bt_aprobada.UseVisualStyleBackColor = True
        '
        'bt_anulada
        '
        Me.tlp_revisiones.SetColumnSpan(Me.bt_anulada, 2)
        Me.bt_anulada.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_anulada.Location = New System.Drawing.Point(3, 93)
        Me.bt_anulada.Name = "bt_anulada"
        Me.bt_anulada.Size = New System.Drawing.Size(112, 14)
        Me.bt_anulada.TabIndex = 22
        Me.bt_anulada.Text = "Anulada"
        Me.bt_anulada.UseVisualStyleBackColor = True
        '
        'gb_certificacion
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_certificacion, 10)
        Me.gb_certificacion.Controls.Add(Me.tlp_certificaciones)
        Me.gb_certificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_certificacion.Location = New System.Drawing.Point(3, 3)
        Me.gb_certificacion.Name = "gb_certificacion"
        Me.tlp_certif_origen.SetRowSpan(Me.gb_certificacion, 5)
        Me.gb_certificacion.Size = New System.Drawing.Size(604, 129)
        Me.gb_certificacion.TabIndex = 0
        Me.gb_certificacion.TabStop = False
        Me.gb_certificacion.Text = "Certificaciones"
        '
        'tlp_certificaciones
        '
        Me.tlp_certificaciones.ColumnCount = 15
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_certificaciones.Controls.Add(Me.lb_cert_menos1, 11, 2)
        Me.tlp_certificaciones.Controls.Add(Me.bt_datos_cert, 7, 0)
        Me.tlp_certificaciones.Controls.Add(Me.bt_generar_excel, 6, 0)
        Me.tlp_certificaciones.Controls.Add(Me.bt_actualizar_certif, 5, 0)
        Me.tlp_certificaciones.Controls.Add(Me.bt_eliminar_certif, 4, 0)
        Me.tlp_certificaciones.Controls.Add(Me.lb_observaciones, 8, 2)
        Me.tlp_certificaciones.Controls.Add(Me.tb_observaciones, 8, 3)
        Me.tlp_certificaciones.Controls.Add(Me.dtp_f_cierre, 5, 4)
        Me.tlp_certificaciones.Controls.Add(Me.lb_f_certif, 3, 2)
        Me.tlp_certificaciones.Controls.Add(Me.lb_f_cierre, 3, 4)
        Me.tlp_certificaciones.Controls.Add(Me.lb_mes, 3, 5)
        Me.tlp_certificaciones.Controls.Add(Me.tb_mes, 5, 5)
        Me.tlp_certificaciones.Controls.Add(Me.lb_cod_clietne, 3, 3)
        Me.tlp_certificaciones.Controls.Add(Me.tb_cod_cliente, 5, 3)
        Me.tlp_certificaciones.Controls.Add(Me.tlp_lista_certificaciones, 0, 0)
        Me.tlp_certificaciones.Controls.Add(Me.dtp_f_certif, 5, 2)
        Me.tlp_certificaciones.Controls.Add(Me.bt_anadir_certif, 3, 0)
        Me.tlp_certificaciones.Controls.Add(Me.lb_certificacion, 8, 0)
        Me.tlp_certificaciones.Controls.Add(Me.lb_revison, 13, 0)
        Me.tlp_certificaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_certificaciones.Location = New System.Drawing.Point(3, 16)
        Me.tlp_certificaciones.Name = "tlp_certificaciones"
        Me.tlp_certificaciones.RowCount = 6
        Me.tlp_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_certificaciones.Size = New System.Drawing.Size(598, 110)
        Me.tlp_certificaciones.TabIndex = 0
        '
        'lb_cert_menos1
        '
        Me.lb_cert_menos1.AutoSize = True
        Me.tlp_certificaciones.SetColumnSpan(Me.lb_cert_menos1, 4)
        Me.lb_cert_menos1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_cert_menos1.Location = New System.Drawing.Point(432, 36)
        Me.lb_cert_menos1.Name = "lb_cert_menos1"
        Me.lb_cert_menos1.Size = New System.Drawing.Size(163, 18)
        Me.lb_cert_menos1.TabIndex = 25
        Me.lb_cert_menos1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'bt_datos_cert
        '
        Me.bt_datos_cert.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_datos_cert.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_datos_cert.Location = New System.Drawing.Point(276, 3)
        Me.bt_datos_cert.Name = "bt_datos_cert"
        Me.tlp_certificaciones.SetRowSpan(Me.bt_datos_cert, 2)
        Me.bt_datos_cert.Size = New System.Drawing.Size(33, 30)
        Me.bt_datos_cert.TabIndex = 24
        Me.bt_datos_cert.UseVisualStyleBackColor = True
        '
        'bt_generar_excel
        '
        Me.bt_generar_excel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_generar_excel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_generar_excel.Location = New System.Drawing.Point(237, 3)
        Me.bt_generar_excel.Name = "bt_generar_excel"
        Me.tlp_certificaciones.SetRowSpan(Me.bt_generar_excel, 2)
        Me.bt_generar_excel.Size = New System.Drawing.Size(33, 30)
        Me.bt_generar_excel.TabIndex = 23
        Me.bt_generar_excel.UseVisualStyleBackColor = True
        '
        'bt_actualizar_certif
        '
        Me.bt_actualizar_certif.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_actualizar_certif.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_actualizar_certif.Location = New System.Drawing.Point(198, 3)
        Me.bt_actualizar_certif.Name = "bt_actualizar_certif"
        Me.tlp_certificaciones.SetRowSpan(Me.bt_actualizar_certif, 2)
        Me.bt_actualizar_certif.Size = New System.Drawing.Size(33, 30)
        Me.bt_actualizar_certif.TabIndex = 14
        Me.bt_actualizar_certif.UseVisualStyleBackColor = True
        '
        'bt_eliminar_certif
        '
        Me.bt_eliminar_certif.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_eliminar_certif.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_eliminar_certif.Location = New System.Drawing.Point(159, 3)
        Me.bt_eliminar_certif.Name = "bt_eliminar_certif"
        Me.tlp_certificaciones.SetRowSpan(Me.bt_eliminar_certif, 2)
        Me.bt_eliminar_certif.Size = New System.Drawing.Size(33, 30)
        Me.bt_eliminar_certif.TabIndex = 13
        Me.bt_eliminar_certif.UseVisualStyleBackColor = True
        '
        'lb_observaciones
        '
        Me.lb_observaciones.AutoSize = True
        Me.tlp_certificaciones.SetColumnSpan(Me.lb_observaciones, 3)
        Me.lb_observaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_observaciones.Location = New System.Drawing.Point(315, 36)
        Me.lb_observaciones.Name = "lb_observaciones"
        Me.lb_observaciones.Size = New System.Drawing.Size(111, 18)
        Me.lb_observaciones.TabIndex = 11
        Me.lb_observaciones.Text = "Observaciones"
        Me.lb_observaciones.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tb_observaciones
        '
        Me.tlp_certificaciones.SetColumnSpan(Me.tb_observaciones, 7)
        Me.tb_observaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_observaciones.Location = New System.Drawing.Point(315, 57)
        Me.tb_observaciones.Multiline = True
        Me.tb_observaciones.Name = "tb_observaciones"
        Me.tlp_certificaciones.SetRowSpan(Me.tb_observaciones, 3)
        Me.tb_observaciones.Size = New System.Drawing.Size(280, 50)
        Me.tb_observaciones.TabIndex = 10
        '
        'dtp_f_cierre
        '
        Me.tlp_certificaciones.SetColumnSpan(Me.dtp_f_cierre, 3)
        Me.dtp_f_cierre.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_f_cierre.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_f_cierre.Location = New System.Drawing.Point(198, 75)
        Me.dtp_f_cierre.Name = "dtp_f_cierre"
        Me.dtp_f_cierre.Size = New System.Drawing.Size(111, 20)
        Me.dtp_f_cierre.TabIndex = 9
        '
        'lb_f_certif
        '
        Me.lb_f_certif.AutoSize = True
        Me.tlp_certificaciones.SetColumnSpan(Me.lb_f_certif, 2)
        Me.lb_f_certif.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_f_certif.Location = New System.Drawing.Point(120, 36)
        Me.lb_f_certif.Name = "lb_f_certif"
        Me.lb_f_certif.Size = New System.Drawing.Size(72, 18)
        Me.lb_f_certif.TabIndex = 7
        Me.lb_f_certif.Text = "F. Certif."
        Me.lb_f_certif.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_f_cierre
        '
        Me.lb_f_cierre.AutoSize = True
        Me.tlp_certificaciones.SetColumnSpan(Me.lb_f_cierre, 2)
        Me.lb_f_cierre.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_f_cierre.Location = New System.Drawing.Point(120, 72)
        Me.lb_f_cierre.Name = "lb_f_cierre"
        Me.lb_f_cierre.Size = New System.Drawing.Size(72, 18)
        Me.lb_f_cierre.TabIndex = 6
        Me.lb_f_cierre.Text = "F. Cierre"
        Me.lb_f_cierre.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_mes
        '
        Me.lb_mes.AutoSize = True
        Me.tlp_certificaciones.SetColumnSpan(Me.lb_mes, 2)
        Me.lb_mes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_mes.Location = New System.Drawing.Point(120, 90)
        Me.lb_mes.Name = "lb_mes"
        Me.lb_mes.Size = New System.Drawing.Size(72, 20)
        Me.lb_mes.TabIndex = 4
        Me.lb_mes.Text = "Mes_cert."
        Me.lb_mes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tb_mes
        '
        Me.tlp_certificaciones.SetColumnSpan(Me.tb_mes, 3)
        Me.tb_mes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_mes.Location = New System.Drawing.Point(198, 93)
        Me.tb_mes.Name = "tb_mes"
        Me.tb_mes.Size = New System.Drawing.Size(111, 20)
        Me.tb_mes.TabIndex = 5
        '
        'lb_cod_clietne
        '
        Me.lb_cod_clietne.AutoSize = True
        Me.tlp_certificaciones.SetColumnSpan(Me.lb_cod_clietne, 2)
        Me.lb_cod_clietne.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_cod_clietne.Location = New System.Drawing.Point(120, 54)
        Me.lb_cod_clietne.Name = "lb_cod_clietne"
        Me.lb_cod_clietne.Size = New System.Drawing.Size(72, 18)
        Me.lb_cod_clietne.TabIndex = 2
        Me.lb_cod_clietne.Text = "Cod_cliente"
        Me.lb_cod_clietne.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tb_cod_cliente
        '
        Me.tlp_certificaciones.SetColumnSpan(Me.tb_cod_cliente, 3)
        Me.tb_cod_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_cod_cliente.Location = New System.Drawing.Point(198, 57)
        Me.tb_cod_cliente.Name = "tb_cod_cliente"
        Me.tb_cod_cliente.Size = New System.Drawing.Size(111, 20)
        Me.tb_cod_cliente.TabIndex = 3
        '
        'tlp_lista_certificaciones
        '
        Me.tlp_lista_certificaciones.ColumnCount = 1
        Me.tlp_certificaciones.SetColumnSpan(Me.tlp_lista_certificaciones, 3)
        Me.tlp_lista_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_lista_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_lista_certificaciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_lista_certificaciones.Controls.Add(Me.tb_certificaciones, 0, 0)
        Me.tlp_lista_certificaciones.Controls.Add(Me.lbx_certificaciones, 0, 1)
        Me.tlp_lista_certificaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_lista_certificaciones.Location = New System.Drawing.Point(3, 3)
        Me.tlp_lista_certificaciones.Name = "tlp_lista_certificaciones"
        Me.tlp_lista_certificaciones.RowCount = 2
        Me.tlp_certificaciones.SetRowSpan(Me.tlp_lista_certificaciones, 6)
        Me.tlp_lista_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_lista_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 75.0!))
        Me.tlp_lista_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_lista_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_lista_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_lista_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_lista_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_lista_certificaciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_lista_certificaciones.Size = New System.Drawing.Size(111, 104)
        Me.tlp_lista_certificaciones.TabIndex = 22
        '
        'tb_certificaciones
        '
        Me.tb_certificaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_certificaciones.Location = New System.Drawing.Point(3, 3)
        Me.tb_certificaciones.Name = "tb_certificaciones"
        Me.tb_certificaciones.Size = New System.Drawing.Size(105, 20)
        Me.tb_certificaciones.TabIndex = 0
        '
        'lbx_certificaciones
        '
        Me.lbx_certificaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbx_certificaciones.FormattingEnabled = True
        Me.lbx_certificaciones.Location = New System.Drawing.Point(3, 29)
        Me.lbx_certificaciones.Name = "lbx_certificaciones"
        Me.lbx_certificaciones.Size = New System.Drawing.Size(105, 72)
        Me.lbx_certificaciones.TabIndex = 1
        Me.lbx_certificaciones.Visible = False
        '
        'dtp_f_certif
        '
        Me.tlp_certificaciones.SetColumnSpan(Me.dtp_f_certif, 3)
        Me.dtp_f_certif.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_f_certif.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_f_certif.Location = New System.Drawing.Point(198, 39)
        Me.dtp_f_certif.Name = "dtp_f_certif"
        Me.dtp_f_certif.Size = New System.Drawing.Size(111, 20)
        Me.dtp_f_certif.TabIndex = 8
        '
        'bt_anadir_certif
        '
        Me.bt_anadir_certif.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_anadir_certif.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_anadir_certif.Location = New System.Drawing.Point(120, 3)
        Me.bt_anadir_certif.Name = "bt_anadir_certif"
        Me.tlp_certificaciones.SetRowSpan(Me.bt_anadir_certif, 2)
        Me.bt_anadir_certif.Size = New System.Drawing.Size(33, 30)
        Me.bt_anadir_certif.TabIndex = 12
        Me.bt_anadir_certif.UseVisualStyleBackColor = True
        '
        'lb_certificacion
        '
        Me.lb_certificacion.AutoSize = True
        Me.tlp_certificaciones.SetColumnSpan(Me.lb_certificacion, 5)
        Me.lb_certificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_certificacion.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_certificacion.Location = New System.Drawing.Point(315, 0)
        Me.lb_certificacion.Name = "lb_certificacion"
        Me.tlp_certificaciones.SetRowSpan(Me.lb_certificacion, 2)
        Me.lb_certificacion.Size = New System.Drawing.Size(189, 36)
        Me.lb_certificacion.TabIndex = 15
        Me.lb_certificacion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_revison
        '
        Me.lb_revison.AutoSize = True
        Me.tlp_certificaciones.SetColumnSpan(Me.lb_revison, 2)
        Me.lb_revison.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_revison.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_revison.Location = New System.Drawing.Point(510, 0)
        Me.lb_revison.Name = "lb_revison"
        Me.tlp_certificaciones.SetRowSpan(Me.lb_revison, 2)
        Me.lb_revison.Size = New System.Drawing.Size(85, 36)
        Me.lb_revison.TabIndex = 16
        Me.lb_revison.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'gb_datos
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_datos, 25)
        Me.gb_datos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos.Location = New System.Drawing.Point(3, 273)
        Me.gb_datos.Name = "gb_datos"
        Me.tlp_certif_origen.SetRowSpan(Me.gb_datos, 15)
        Me.gb_datos.Size = New System.Drawing.Size(1527, 423)
        Me.gb_datos.TabIndex = 2
        Me.gb_datos.TabStop = False
        '
        'gb_cantidad
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_cantidad, 3)
        Me.gb_cantidad.Controls.Add(Me.tlp_modificar_cantidad)
        Me.gb_cantidad.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_cantidad.Location = New System.Drawing.Point(1220, 0)
        Me.gb_cantidad.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_cantidad.Name = "gb_cantidad"
        Me.gb_cantidad.Padding = New System.Windows.Forms.Padding(2)
        Me.tlp_certif_origen.SetRowSpan(Me.gb_cantidad, 2)
        Me.gb_cantidad.Size = New System.Drawing.Size(183, 54)
        Me.gb_cantidad.TabIndex = 3
        Me.gb_cantidad.TabStop = False
        Me.gb_cantidad.Text = "Modificar cantidad"
        '
        'tlp_modificar_cantidad
        '
        Me.tlp_modificar_cantidad.ColumnCount = 4
        Me.tlp_modificar_cantidad.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_modificar_cantidad.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_modificar_cantidad.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_modificar_cantidad.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_modificar_cantidad.Controls.Add(Me.bt_anadir_avance, 3, 1)
        Me.tlp_modificar_cantidad.Controls.Add(Me.bt_limpiar_avance, 3, 0)
        Me.tlp_modificar_cantidad.Controls.Add(Me.lb_porcentaje_avance, 0, 0)
        Me.tlp_modificar_cantidad.Controls.Add(Me.rb_med_inicial, 1, 0)
        Me.tlp_modificar_cantidad.Controls.Add(Me.nud_avance, 0, 1)
        Me.tlp_modificar_cantidad.Controls.Add(Me.rb_med_real, 1, 1)
        Me.tlp_modificar_cantidad.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_modificar_cantidad.Location = New System.Drawing.Point(2, 15)
        Me.tlp_modificar_cantidad.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_modificar_cantidad.Name = "tlp_modificar_cantidad"
        Me.tlp_modificar_cantidad.Padding = New System.Windows.Forms.Padding(1)
        Me.tlp_modificar_cantidad.RowCount = 1
        Me.tlp_modificar_cantidad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_modificar_cantidad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_modificar_cantidad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_modificar_cantidad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_modificar_cantidad.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_modificar_cantidad.Size = New System.Drawing.Size(179, 37)
        Me.tlp_modificar_cantidad.TabIndex = 0
        '
        'bt_anadir_avance
        '
        Me.bt_anadir_avance.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_anadir_avance.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_anadir_avance.Location = New System.Drawing.Point(136, 21)
        Me.bt_anadir_avance.Name = "bt_anadir_avance"
        Me.bt_anadir_avance.Size = New System.Drawing.Size(39, 12)
        Me.bt_anadir_avance.TabIndex = 22
        Me.bt_anadir_avance.UseVisualStyleBackColor = True
        '
        'bt_limpiar_avance
        '
        Me.bt_limpiar_avance.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_limpiar_avance.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_limpiar_avance.Location = New System.Drawing.Point(136, 4)
        Me.bt_limpiar_avance.Name = "bt_limpiar_avance"
        Me.bt_limpiar_avance.Size = New System.Drawing.Size(39, 11)
        Me.bt_limpiar_avance.TabIndex = 21
        Me.bt_limpiar_avance.UseVisualStyleBackColor = True
        '
        'lb_porcentaje_avance
        '
        Me.lb_porcentaje_avance.AutoSize = True
        Me.lb_porcentaje_avance.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_porcentaje_avance.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lb_porcentaje_avance.Location = New System.Drawing.Point(4, 1)
        Me.lb_porcentaje_avance.Name = "lb_porcentaje_avance"
        Me.lb_porcentaje_avance.Size = New System.Drawing.Size(38, 17)
        Me.lb_porcentaje_avance.TabIndex = 16
        Me.lb_porcentaje_avance.Text = "%"
        Me.lb_porcentaje_avance.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'rb_med_inicial
        '
        Me.rb_med_inicial.AutoSize = True
        Me.tlp_modificar_cantidad.SetColumnSpan(Me.rb_med_inicial, 2)
        Me.rb_med_inicial.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_med_inicial.Location = New System.Drawing.Point(48, 4)
        Me.rb_med_inicial.Name = "rb_med_inicial"
        Me.rb_med_inicial.Size = New System.Drawing.Size(82, 11)
        Me.rb_med_inicial.TabIndex = 0
        Me.rb_med_inicial.Text = "Medición Inicial"
        Me.rb_med_inicial.UseVisualStyleBackColor = True
        '
        'rb_med_real
        '
        Me.rb_med_real.AutoSize = True
        Me.rb_med_real.Checked = True
        Me.tlp_modificar_cantidad.SetColumnSpan(Me.rb_med_real, 2)
        Me.rb_med_real.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_med_real.Location = New System.Drawing.Point(48, 21)
        Me.rb_med_real.Name = "rb_med_real"
        Me.rb_med_real.Size = New System.Drawing.Size(82, 12)
        Me.rb_med_real.TabIndex = 1
        Me.rb_med_real.TabStop = True
        Me.rb_med_real.Text = "Medición Real"
        Me.rb_med_real.UseVisualStyleBackColor = True
        '
        'bt_guardar_revision
        '
        Me.bt_guardar_revision.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.tlp_certif_origen.SetColumnSpan(Me.bt_guardar_revision, 2)
        Me.bt_guardar_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar_revision.Enabled = False
        Me.bt_guardar_revision.Location = New System.Drawing.Point(1406, 3)
        Me.bt_guardar_revision.Name = "bt_guardar_revision"
        Me.tlp_certif_origen.SetRowSpan(Me.bt_guardar_revision, 4)
        Me.bt_guardar_revision.Size = New System.Drawing.Size(124, 102)
        Me.bt_guardar_revision.TabIndex = 19
        Me.bt_guardar_revision.UseVisualStyleBackColor = True
        '
        'gb_unidad_contrato
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_unidad_contrato, 5)
        Me.gb_unidad_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_contrato.Location = New System.Drawing.Point(3, 138)
        Me.gb_unidad_contrato.Name = "gb_unidad_contrato"
        Me.tlp_certif_origen.SetRowSpan(Me.gb_unidad_contrato, 4)
        Me.gb_unidad_contrato.Size = New System.Drawing.Size(299, 102)
        Me.gb_unidad_contrato.TabIndex = 20
        Me.gb_unidad_contrato.TabStop = False
        Me.gb_unidad_contrato.Text = "Unidad"
        '
        'gb_capitulos
        '
        Me.tlp_certif_origen.SetColumnSpan(Me.gb_capitulos, 5)
        Me.gb_capitulos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_capitulos.Location = New System.Drawing.Point(308, 138)
        Me.gb_capitulos.Name = "gb_capitulos"
        Me.tlp_certif_origen.SetRowSpan(Me.gb_capitulos, 4)
        Me.gb_capitulos.Size = New System.Drawing.Size(299, 102)
        Me.gb_capitulos.TabIndex = 21
        Me.gb_capitulos.TabStop = False
        Me.gb_capitulos.Text = "Capítulos"
        '
        'Certificacion_origen_2
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1533, 699)
        Me.Controls.Add(Me.tlp_certif_origen)
        Me.Name = "Certificacion_origen_2"
        Me.Text = "Certificacion_origen_2"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_certif_origen.ResumeLayout(False)
        Me.gb_totales.ResumeLayout(False)
        Me.tlp_totales.ResumeLayout(False)
        Me.tlp_totales.PerformLayout()
        Me.gb_porc_avance.ResumeLayout(False)
        Me.tlp_modificar_avance.ResumeLayout(False)
        Me.tlp_modificar_avance.PerformLayout()
        Me.gb_revisiones.ResumeLayout(False)
        Me.tlp_revisiones.ResumeLayout(False)
        Me.tlp_revisiones.PerformLayout()
        Me.gb_certificacion.ResumeLayout(False)
        Me.tlp_certificaciones.ResumeLayout(False)
        Me.tlp_certificaciones.PerformLayout()
        Me.tlp_lista_certificaciones.ResumeLayout(False)
        Me.tlp_lista_certificaciones.PerformLayout()
        Me.gb_cantidad.ResumeLayout(False)
        Me.tlp_modificar_cantidad.ResumeLayout(False)
        Me.tlp_modificar_cantidad.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
End Class
