<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Cronograma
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
        Me.tlp_cronograma = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_comparar = New System.Windows.Forms.Button()
        Me.bt_eliminar = New System.Windows.Forms.Button()
        Me.gb_opciones = New System.Windows.Forms.GroupBox()
        Me.SC_opciones = New System.Windows.Forms.SplitContainer()
        Me.tlp_opciones = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_porc_soportes = New System.Windows.Forms.Label()
        Me.lb_porc_spools = New System.Windows.Forms.Label()
        Me.lb_tipo_periodo = New System.Windows.Forms.Label()
        Me.lb_tipo_soporte = New System.Windows.Forms.Label()
        Me.lb_zona_liberada = New System.Windows.Forms.Label()
        Me.lb_soportes_tramo = New System.Windows.Forms.Label()
        Me.lb_continuidad = New System.Windows.Forms.Label()
        Me.lb_fin = New System.Windows.Forms.Label()
        Me.lb_inicio = New System.Windows.Forms.Label()
        Me.lb_periodo = New System.Windows.Forms.Label()
        Me.lb_opcion = New System.Windows.Forms.Label()
        Me.gb_restricciones_zona = New System.Windows.Forms.GroupBox()
        Me.tlp_restricciones_zona = New System.Windows.Forms.TableLayoutPanel()
        Me.ck_restricciones = New System.Windows.Forms.CheckBox()
        Me.gb_soportes = New System.Windows.Forms.GroupBox()
        Me.tlp_soportes = New System.Windows.Forms.TableLayoutPanel()
        Me.rb_secundarios = New System.Windows.Forms.RadioButton()
        Me.rb_primarios = New System.Windows.Forms.RadioButton()
        Me.rb_todos = New System.Windows.Forms.RadioButton()
        Me.bt_excel = New System.Windows.Forms.Button()
        Me.gb_avances = New System.Windows.Forms.GroupBox()
        Me.tlp_avances = New System.Windows.Forms.TableLayoutPanel()
        Me.ck_soporte_vinc = New System.Windows.Forms.CheckBox()
        Me.nud_soportes = New System.Windows.Forms.NumericUpDown()
        Me.lb_av_soportes = New System.Windows.Forms.Label()
        Me.lb_av_spools = New System.Windows.Forms.Label()
        Me.nud_spools = New System.Windows.Forms.NumericUpDown()
        Me.ck_continuidad = New System.Windows.Forms.CheckBox()
        Me.gb_fechas = New System.Windows.Forms.GroupBox()
        Me.tlp_periodo = New System.Windows.Forms.TableLayoutPanel()
        Me.ck_punto_fijo = New System.Windows.Forms.CheckBox()
        Me.dtp_fin = New System.Windows.Forms.DateTimePicker()
        Me.lb_f_inicio = New System.Windows.Forms.Label()
        Me.dtp_inicio = New System.Windows.Forms.DateTimePicker()
        Me.lb_f_fin = New System.Windows.Forms.Label()
        Me.rb_meses = New System.Windows.Forms.RadioButton()
        Me.rb_semana = New System.Windows.Forms.RadioButton()
        Me.rb_dia = New System.Windows.Forms.RadioButton()
        Me.gb_tablas_dataset = New System.Windows.Forms.GroupBox()
        Me.bt_calcular = New System.Windows.Forms.Button()
        Me.gb_crono_sop = New System.Windows.Forms.GroupBox()
        Me.gb_crono_tramos = New System.Windows.Forms.GroupBox()
        Me.gb_crono_conjunto = New System.Windows.Forms.GroupBox()
        Me.gb_estado_cruzado = New System.Windows.Forms.GroupBox()
        Me.tlp_cronograma.SuspendLayout()
        Me.gb_opciones.SuspendLayout()
        CType(Me.SC_opciones, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SC_opciones.Panel1.SuspendLayout()
        Me.SC_opciones.SuspendLayout()
        Me.tlp_opciones.SuspendLayout()
        Me.gb_restricciones_zona.SuspendLayout()
        Me.tlp_restricciones_zona.SuspendLayout()
        Me.gb_soportes.SuspendLayout()
        Me.tlp_soportes.SuspendLayout()
        Me.gb_avances.SuspendLayout()
        Me.tlp_avances.SuspendLayout()
        CType(Me.nud_soportes, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nud_spools, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gb_fechas.SuspendLayout()
        Me.tlp_periodo.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_cronograma
        '
        Me.tlp_cronograma.ColumnCount = 16
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Me.tlp_cronograma.Controls.Add(Me.bt_comparar, 5, 4)
        Me.tlp_cronograma.Controls.Add(Me.bt_eliminar, 6, 4)
        Me.tlp_cronograma.Controls.Add(Me.gb_opciones, 7, 0)
        Me.tlp_cronograma.Controls.Add(Me.gb_restricciones_zona, 3, 1)
        Me.tlp_cronograma.Controls.Add(Me.gb_soportes, 3, 0)
        Me.tlp_cronograma.Controls.Add(Me.bt_excel, 6, 2)
        Me.tlp_cronograma.Controls.Add(Me.gb_avances, 0, 2)
        Me.tlp_cronograma.Controls.Add(Me.gb_fechas, 0, 0)
        Me.tlp_cronograma.Controls.Add(Me.gb_tablas_dataset, 12, 0)
        Me.tlp_cronograma.Controls.Add(Me.bt_calcular, 6, 0)
        Me.tlp_cronograma.Controls.Add(Me.gb_crono_sop, 3, 2)
        Me.tlp_cronograma.Controls.Add(Me.gb_crono_tramos, 3, 3)
        Me.tlp_cronograma.Controls.Add(Me.gb_crono_conjunto, 4, 2)
        Me.tlp_cronograma.Controls.Add(Me.gb_estado_cruzado, 4, 3)
        Me.tlp_cronograma.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_cronograma.Location = New System.Drawing.Point(0, 0)
        Me.tlp_cronograma.Name = "tlp_cronograma"
        Me.tlp_cronograma.RowCount = 20
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cronograma.Size = New System.Drawing.Size(1269, 747)
        Me.tlp_cronograma.TabIndex = 0
        '
        'bt_comparar
        '
        Me.bt_comparar.BackgroundImage = My.Resources.Resources.duplicar
        Me.bt_comparar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_comparar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_comparar.Location = New System.Drawing.Point(398, 151)
        Me.bt_comparar.Name = "bt_comparar"
        Me.tlp_cronograma.SetRowSpan(Me.bt_comparar, 2)
        Me.bt_comparar.Size = New System.Drawing.Size(73, 68)
        Me.bt_comparar.TabIndex = 13
        Me.bt_comparar.UseVisualStyleBackColor = True
        '
        'bt_eliminar
        '
        Me.bt_eliminar.BackgroundImage = My.Resources.Resources.menos1
        Me.bt_eliminar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_eliminar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_eliminar.Location = New System.Drawing.Point(477, 151)
        Me.bt_eliminar.Name = "bt_eliminar"
        Me.tlp_cronograma.SetRowSpan(Me.bt_eliminar, 2)
        Me.bt_eliminar.Size = New System.Drawing.Size(73, 68)
        Me.bt_eliminar.TabIndex = 12
        Me.bt_eliminar.UseVisualStyleBackColor = True
        '
        'gb_opciones
        '
        Me.tlp_cronograma.SetColumnSpan(Me.gb_opciones, 5)
        Me.gb_opciones.Controls.Add(Me.SC_opciones)
        Me.gb_opciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_opciones.Location = New System.Drawing.Point(556, 3)
        Me.gb_opciones.Name = "gb_opciones"
        Me.tlp_cronograma.SetRowSpan(Me.gb_opciones, 6)
        Me.gb_opciones.Size = New System.Drawing.Size(389, 216)
        Me.gb_opciones.TabIndex = 11
        Me.gb_opciones.TabStop = False
        '
        'SC_opciones
        '
        Me.SC_opciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SC_opciones.Location = New System.Drawing.Point(3, 16)
        Me.SC_opciones.Name = "SC_opciones"
        '
        'SC_opciones.Panel1
        '
        Me.SC_opciones.Panel1.Controls.Add(Me.tlp_opciones)
        Me.SC_opciones.Size = New System.Drawing.Size(383, 197)
        Me.SC_opciones.SplitterDistance = 127
        Me.SC_opciones.TabIndex = 0
        '
        'tlp_opciones
        '
        Me.tlp_opciones.ColumnCount = 1
        Me.tlp_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_opciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_opciones.Controls.Add(Me.lb_porc_soportes, 0, 10)
        Me.tlp_opciones.Controls.Add(Me.lb_porc_spools, 0, 9)
        Me.tlp_opciones.Controls.Add(Me.lb_tipo_periodo, 0, 8)
        Me.tlp_opciones.Controls.Add(Me.lb_tipo_soporte, 0, 7)
        Me.tlp_opciones.Controls.Add(Me.lb_zona_liberada, 0, 6)
        Me.tlp_opciones.Controls.Add(Me.lb_soportes_tramo, 0, 5)
        Me.tlp_opciones.Controls.Add(Me.lb_continuidad, 0, 4)
        Me.tlp_opciones.Controls.Add(Me.lb_fin, 0, 3)
        Me.tlp_opciones.Controls.Add(Me.lb_inicio, 0, 2)
        Me.tlp_opciones.Controls.Add(Me.lb_periodo, 0, 1)
        Me.tlp_opciones.Controls.Add(Me.lb_opcion, 0, 0)
        Me.tlp_opciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_opciones.Location = New System.Drawing.Point(0, 0)
        Me.tlp_opciones.Name = "tlp_opciones"
        Me.tlp_opciones.RowCount = 11
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 9.090909!))
        Me.tlp_opciones.Size = New System.Drawing.Size(127, 197)
        Me.tlp_opciones.TabIndex = 0
        '
        'lb_porc_soportes
        '
        Me.lb_porc_soportes.AutoSize = True
        Me.lb_porc_soportes.Location = New System.Drawing.Point(3, 170)
        Me.lb_porc_soportes.Name = "lb_porc_soportes"
        Me.lb_porc_soportes.Size = New System.Drawing.Size(60, 13)
        Me.lb_porc_soportes.TabIndex = 12
        Me.lb_porc_soportes.Text = "% Soportes"
        '
        'lb_porc_spools
        '
        Me.lb_porc_spools.AutoSize = True
        Me.lb_porc_spools.Location = New System.Drawing.Point(3, 153)
        Me.lb_porc_spools.Name = "lb_porc_spools"
        Me.lb_porc_spools.Size = New System.Drawing.Size(50, 13)
        Me.lb_porc_spools.TabIndex = 11
        Me.lb_porc_spools.Text = "% Spools"
        '
        'lb_tipo_periodo
        '
        Me.lb_tipo_periodo.AutoSize = True
        Me.lb_tipo_periodo.Location = New System.Drawing.Point(3, 136)
        Me.lb_tipo_periodo.Name = "lb_tipo_periodo"
        Me.lb_tipo_periodo.Size = New System.Drawing.Size(99, 13)
        Me.lb_tipo_periodo.TabIndex = 10
        Me.lb_tipo_periodo.Text = "Tipo Periodo Salida"
        '
        'lb_tipo_soporte
        '
        Me.lb_tipo_soporte.AutoSize = True
        Me.lb_tipo_soporte.Location = New System.Drawing.Point(3, 119)
        Me.lb_tipo_soporte.Name = "lb_tipo_soporte"
        Me.lb_tipo_soporte.Size = New System.Drawing.Size(68, 13)
        Me.lb_tipo_soporte.TabIndex = 9
        Me.lb_tipo_soporte.Text = "Tipo Soporte"
        '
        'lb_zona_liberada
        '
        Me.lb_zona_liberada.AutoSize = True
        Me.lb_zona_liberada.Location = New System.Drawing.Point(3, 102)
        Me.lb_zona_liberada.Name = "lb_zona_liberada"
        Me.lb_zona_liberada.Size = New System.Drawing.Size(72, 13)
        Me.lb_zona_liberada.TabIndex = 8
        Me.lb_zona_liberada.Text = "Zona liberada"
        '
        'lb_soportes_tramo
        '
        Me.lb_soportes_tramo.AutoSize = True
        Me.lb_soportes_tramo.Location = New System.Drawing.Point(3, 85)
        Me.lb_soportes_tramo.Name = "lb_soportes_tramo"
        Me.lb_soportes_tramo.Size = New System.Drawing.Size(103, 13)
        Me.lb_soportes_tramo.TabIndex = 7
        Me.lb_soportes_tramo.Text = "Vinc. soportes-tramo"
        '
        'lb_continuidad
        '
        Me.lb_continuidad.AutoSize = True
        Me.lb_continuidad.Location = New System.Drawing.Point(3, 68)
        Me.lb_continuidad.Name = "lb_continuidad"
        Me.lb_continuidad.Size = New System.Drawing.Size(63, 13)
        Me.lb_continuidad.TabIndex = 6
        Me.lb_continuidad.Text = "Continuidad"
        '
        'lb_fin
        '
        Me.lb_fin.AutoSize = True
        Me.lb_fin.Location = New System.Drawing.Point(3, 51)
        Me.lb_fin.Name = "lb_fin"
        Me.lb_fin.Size = New System.Drawing.Size(21, 13)
        Me.lb_fin.TabIndex = 5
        Me.lb_fin.Text = "Fin"
        '
        'lb_inicio
        '
        Me.lb_inicio.AutoSize = True
        Me.lb_inicio.Location = New System.Drawing.Point(3, 34)
        Me.lb_inicio.Name = "lb_inicio"
        Me.lb_inicio.Size = New System.Drawing.Size(32, 13)
        Me.lb_inicio.TabIndex = 4
        Me.lb_inicio.Text = "Inicio"
        '
        'lb_periodo
        '
        Me.lb_periodo.AutoSize = True
        Me.lb_periodo.Location = New System.Drawing.Point(3, 17)
        Me.lb_periodo.Name = "lb_periodo"
        Me.lb_periodo.Size = New System.Drawing.Size(43, 13)
        Me.lb_periodo.TabIndex = 3
        Me.lb_periodo.Text = "Periodo"
        '
        'lb_opcion
        '
        Me.lb_opcion.AutoSize = True
        Me.lb_opcion.Location = New System.Drawing.Point(3, 0)
        Me.lb_opcion.Name = "lb_opcion"
        Me.lb_opcion.Size = New System.Drawing.Size(54, 13)
        Me.lb_opcion.TabIndex = 2
        Me.lb_opcion.Text = "Opción nº"
        '
        'gb_restricciones_zona
        '
        Me.tlp_cronograma.SetColumnSpan(Me.gb_restricciones_zona, 3)
        Me.gb_restricciones_zona.Controls.Add(Me.tlp_restricciones_zona)
        Me.gb_restricciones_zona.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_restricciones_zona.Location = New System.Drawing.Point(240, 40)
        Me.gb_restricciones_zona.Name = "gb_restricciones_zona"
        Me.gb_restricciones_zona.Size = New System.Drawing.Size(231, 31)
        Me.gb_restricciones_zona.TabIndex = 10
        Me.gb_restricciones_zona.TabStop = False
        Me.gb_restricciones_zona.Text = "Restricciones zona"
        '
        'tlp_restricciones_zona
        '
        Me.tlp_restricciones_zona.ColumnCount = 3
        Me.tlp_restricciones_zona.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33332!))
        Me.tlp_restricciones_zona.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_restricciones_zona.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_restricciones_zona.Controls.Add(Me.ck_restricciones, 0, 0)
        Me.tlp_restricciones_zona.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_restricciones_zona.Location = New System.Drawing.Point(3, 16)
        Me.tlp_restricciones_zona.Name = "tlp_restricciones_zona"
        Me.tlp_restricciones_zona.RowCount = 1
        Me.tlp_restricciones_zona.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_restricciones_zona.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 12.0!))
        Me.tlp_restricciones_zona.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 12.0!))
        Me.tlp_restricciones_zona.Size = New System.Drawing.Size(225, 12)
        Me.tlp_restricciones_zona.TabIndex = 1
        '
        'ck_restricciones
        '
        Me.ck_restricciones.AutoSize = True
        Me.ck_restricciones.Checked = True
        Me.ck_restricciones.CheckState = System.Windows.Forms.CheckState.Checked
        Me.tlp_restricciones_zona.SetColumnSpan(Me.ck_restricciones, 2)
        Me.ck_restricciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ck_restricciones.Location = New System.Drawing.Point(3, 3)
        Me.ck_restricciones.Name = "ck_restricciones"
        Me.ck_restricciones.Size = New System.Drawing.Size(143, 6)
        Me.ck_restricciones.TabIndex = 0
        Me.ck_restricciones.Text = "Aplicar restricciones de zonas"
        Me.ck_restricciones.UseVisualStyleBackColor = True
        '
        'gb_soportes
        '
        Me.tlp_cronograma.SetColumnSpan(Me.gb_soportes, 3)
        Me.gb_soportes.Controls.Add(Me.tlp_soportes)
        Me.gb_soportes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_soportes.Location = New System.Drawing.Point(240, 3)
        Me.gb_soportes.Name = "gb_soportes"
        Me.gb_soportes.Size = New System.Drawing.Size(231, 31)
        Me.gb_soportes.TabIndex = 9
        Me.gb_soportes.TabStop = False
        Me.gb_soportes.Text = "Seleccionar Tipo Soportes"
        '
        'tlp_soportes
        '
        Me.tlp_soportes.ColumnCount = 3
        Me.tlp_soportes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33332!))
        Me.tlp_soportes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_soportes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_soportes.Controls.Add(Me.rb_secundarios, 2, 0)
        Me.tlp_soportes.Controls.Add(Me.rb_primarios, 1, 0)
        Me.tlp_soportes.Controls.Add(Me.rb_todos, 0, 0)
        Me.tlp_soportes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_soportes.Location = New System.Drawing.Point(3, 16)
        Me.tlp_soportes.Name = "tlp_soportes"
        Me.tlp_soportes.RowCount = 1
        Me.tlp_soportes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_soportes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 12.0!))
        Me.tlp_soportes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 12.0!))
        Me.tlp_soportes.Size = New System.Drawing.Size(225, 12)
        Me.tlp_soportes.TabIndex = 1
        '
        'rb_secundarios
        '
        Me.rb_secundarios.AccessibleName = "S"
        Me.rb_secundarios.AutoSize = True
        Me.rb_secundarios.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_secundarios.Location = New System.Drawing.Point(152, 3)
        Me.rb_secundarios.Name = "rb_secundarios"
        Me.rb_secundarios.Size = New System.Drawing.Size(70, 6)
        Me.rb_secundarios.TabIndex = 4
        Me.rb_secundarios.Text = "Secundarios"
        Me.rb_secundarios.UseVisualStyleBackColor = True
        '
        'rb_primarios
        '
        Me.rb_primarios.AccessibleName = "P"
        Me.rb_primarios.AutoSize = True
        Me.rb_primarios.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_primarios.Location = New System.Drawing.Point(77, 3)
        Me.rb_primarios.Name = "rb_primarios"
        Me.rb_primarios.Size = New System.Drawing.Size(69, 6)
        Me.rb_primarios.TabIndex = 1
        Me.rb_primarios.Text = "Primarios"
        Me.rb_primarios.UseVisualStyleBackColor = True
        '
        'rb_todos
        '
        Me.rb_todos.AccessibleName = "T"
        Me.rb_todos.AutoSize = True
        Me.rb_todos.Checked = True
        Me.rb_todos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_todos.Location = New System.Drawing.Point(3, 3)
        Me.rb_todos.Name = "rb_todos"
        Me.rb_todos.Size = New System.Drawing.Size(68, 6)
        Me.rb_todos.TabIndex = 5
        Me.rb_todos.TabStop = True
        Me.rb_todos.Text = "Todos"
        Me.rb_todos.UseVisualStyleBackColor = True
        '
        'bt_excel
        '
        Me.bt_excel.BackgroundImage = My.Resources.Resources.excel
        Me.bt_excel.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_excel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_excel.Location = New System.Drawing.Point(477, 77)
        Me.bt_excel.Name = "bt_excel"
        Me.tlp_cronograma.SetRowSpan(Me.bt_excel, 2)
        Me.bt_excel.Size = New System.Drawing.Size(73, 68)
        Me.bt_excel.TabIndex = 5
        Me.bt_excel.UseVisualStyleBackColor = True
        '
        'gb_avances
        '
        Me.tlp_cronograma.SetColumnSpan(Me.gb_avances, 3)
        Me.gb_avances.Controls.Add(Me.tlp_avances)
        Me.gb_avances.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_avances.Location = New System.Drawing.Point(3, 77)
        Me.gb_avances.Name = "gb_avances"
        Me.tlp_cronograma.SetRowSpan(Me.gb_avances, 2)
        Me.gb_avances.Size = New System.Drawing.Size(231, 68)
        Me.gb_avances.TabIndex = 1
        Me.gb_avances.TabStop = False
        Me.gb_avances.Text = "Avances de disponibilidad"
        '
        'tlp_avances
        '
        Me.tlp_avances.ColumnCount = 4
        Me.tlp_avances.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_avances.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_avances.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_avances.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_avances.Controls.Add(Me.ck_soporte_vinc, 2, 2)
        Me.tlp_avances.Controls.Add(Me.nud_soportes, 2, 1)
        Me.tlp_avances.Controls.Add(Me.lb_av_soportes, 0, 1)
        Me.tlp_avances.Controls.Add(Me.lb_av_spools, 0, 0)
        Me.tlp_avances.Controls.Add(Me.nud_spools, 2, 0)
        Me.tlp_avances.Controls.Add(Me.ck_continuidad, 0, 2)
        Me.tlp_avances.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_avances.Location = New System.Drawing.Point(3, 16)
        Me.tlp_avances.Name = "tlp_avances"
        Me.tlp_avances.RowCount = 3
        Me.tlp_avances.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_avances.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_avances.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_avances.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_avances.Size = New System.Drawing.Size(225, 49)
        Me.tlp_avances.TabIndex = 1
        '
        'ck_soporte_vinc
        '
        Me.ck_soporte_vinc.AutoSize = True
        Me.tlp_avances.SetColumnSpan(Me.ck_soporte_vinc, 2)
        Me.ck_soporte_vinc.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ck_soporte_vinc.Location = New System.Drawing.Point(115, 35)
        Me.ck_soporte_vinc.Name = "ck_soporte_vinc"
        Me.ck_soporte_vinc.Size = New System.Drawing.Size(107, 11)
        Me.ck_soporte_vinc.TabIndex = 6
        Me.ck_soporte_vinc.Text = "Aplicar Vinculacion Soporte-tramo"
        Me.ck_soporte_vinc.UseVisualStyleBackColor = True
        '
        'nud_soportes
        '
        Me.nud_soportes.Location = New System.Drawing.Point(115, 19)
        Me.nud_soportes.Name = "nud_soportes"
        Me.nud_soportes.Size = New System.Drawing.Size(50, 20)
        Me.nud_soportes.TabIndex = 4
        '
        'lb_av_soportes
        '
        Me.lb_av_soportes.AutoSize = True
        Me.tlp_avances.SetColumnSpan(Me.lb_av_soportes, 2)
        Me.lb_av_soportes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_av_soportes.Location = New System.Drawing.Point(3, 16)
        Me.lb_av_soportes.Name = "lb_av_soportes"
        Me.lb_av_soportes.Size = New System.Drawing.Size(106, 16)
        Me.lb_av_soportes.TabIndex = 2
        Me.lb_av_soportes.Text = "% Avance Mín. Soportes"
        '
        'lb_av_spools
        '
        Me.lb_av_spools.AutoSize = True
        Me.tlp_avances.SetColumnSpan(Me.lb_av_spools, 2)
        Me.lb_av_spools.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_av_spools.Location = New System.Drawing.Point(3, 0)
        Me.lb_av_spools.Name = "lb_av_spools"
        Me.lb_av_spools.Size = New System.Drawing.Size(106, 16)
        Me.lb_av_spools.TabIndex = 1
        Me.lb_av_spools.Text = "% Avance Mín. Spools"
        '
        'nud_spools
        '
        Me.nud_spools.Location = New System.Drawing.Point(115, 3)
        Me.nud_spools.Name = "nud_spools"
        Me.nud_spools.Size = New System.Drawing.Size(50, 20)
        Me.nud_spools.TabIndex = 3
        '
        'ck_continuidad
        '
        Me.ck_continuidad.AutoSize = True
        Me.tlp_avances.SetColumnSpan(Me.ck_continuidad, 2)
        Me.ck_continuidad.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ck_continuidad.Location = New System.Drawing.Point(3, 35)
        Me.ck_continuidad.Name = "ck_continuidad"
        Me.ck_continuidad.Size = New System.Drawing.Size(106, 11)
        Me.ck_continuidad.TabIndex = 5
        Me.ck_continuidad.Text = "Aplicar Continuidad"
        Me.ck_continuidad.UseVisualStyleBackColor = True
        '
        'gb_fechas
        '
        Me.tlp_cronograma.SetColumnSpan(Me.gb_fechas, 3)
        Me.gb_fechas.Controls.Add(Me.tlp_periodo)
        Me.gb_fechas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_fechas.Location = New System.Drawing.Point(3, 3)
        Me.gb_fechas.Name = "gb_fechas"
        Me.tlp_cronograma.SetRowSpan(Me.gb_fechas, 2)
        Me.gb_fechas.Size = New System.Drawing.Size(231, 68)
        Me.gb_fechas.TabIndex = 0
        Me.gb_fechas.TabStop = False
        Me.gb_fechas.Text = "Periodo"
        '
        'tlp_periodo
        '
        Me.tlp_periodo.ColumnCount = 3
        Me.tlp_periodo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_periodo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_periodo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_periodo.Controls.Add(Me.ck_punto_fijo, 3, 0)
        Me.tlp_periodo.Controls.Add(Me.dtp_fin, 1, 1)
        Me.tlp_periodo.Controls.Add(Me.lb_f_inicio, 0, 0)
        Me.tlp_periodo.Controls.Add(Me.dtp_inicio, 1, 0)
        Me.tlp_periodo.Controls.Add(Me.lb_f_fin, 0, 1)
        Me.tlp_periodo.Controls.Add(Me.rb_meses, 2, 2)
        Me.tlp_periodo.Controls.Add(Me.rb_semana, 1, 2)
        Me.tlp_periodo.Controls.Add(Me.rb_dia, 0, 2)
        Me.tlp_periodo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_periodo.Location = New System.Drawing.Point(3, 16)
        Me.tlp_periodo.Name = "tlp_periodo"
        Me.tlp_periodo.RowCount = 3
        Me.tlp_periodo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_periodo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_periodo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_periodo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_periodo.Size = New System.Drawing.Size(225, 49)
        Me.tlp_periodo.TabIndex = 1
        '
        'ck_punto_fijo
        '
        Me.ck_punto_fijo.AutoSize = True
        Me.ck_punto_fijo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ck_punto_fijo.Location = New System.Drawing.Point(152, 3)
        Me.ck_punto_fijo.Name = "ck_punto_fijo"
        Me.ck_punto_fijo.Size = New System.Drawing.Size(70, 10)
        Me.ck_punto_fijo.TabIndex = 6
        Me.ck_punto_fijo.Text = "Punto Fijo"
        Me.ck_punto_fijo.UseVisualStyleBackColor = True
        '
        'dtp_fin
        '
        Me.dtp_fin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_fin.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_fin.Location = New System.Drawing.Point(77, 19)
        Me.dtp_fin.Name = "dtp_fin"
        Me.dtp_fin.Size = New System.Drawing.Size(69, 20)
        Me.dtp_fin.TabIndex = 3
        '
        'lb_f_inicio
        '
        Me.lb_f_inicio.AutoSize = True
        Me.lb_f_inicio.Location = New System.Drawing.Point(3, 0)
        Me.lb_f_inicio.Name = "lb_f_inicio"
        Me.lb_f_inicio.Size = New System.Drawing.Size(32, 13)
        Me.lb_f_inicio.TabIndex = 1
        Me.lb_f_inicio.Text = "Inicio"
        '
        'dtp_inicio
        '
        Me.dtp_inicio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dtp_inicio.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtp_inicio.Location = New System.Drawing.Point(77, 3)
        Me.dtp_inicio.Name = "dtp_inicio"
        Me.dtp_inicio.Size = New System.Drawing.Size(69, 20)
        Me.dtp_inicio.TabIndex = 1
        '
        'lb_f_fin
        '
        Me.lb_f_fin.AutoSize = True
        Me.lb_f_fin.Location = New System.Drawing.Point(3, 16)
        Me.lb_f_fin.Name = "lb_f_fin"
        Me.lb_f_fin.Size = New System.Drawing.Size(21, 13)
        Me.lb_f_fin.TabIndex = 2
        Me.lb_f_fin.Text = "Fin"
        '
        'rb_meses
        '
        Me.rb_meses.AccessibleName = "M"
        Me.rb_meses.AutoSize = True
        Me.rb_meses.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_meses.Location = New System.Drawing.Point(152, 35)
        Me.rb_meses.Name = "rb_meses"
        Me.rb_meses.Size = New System.Drawing.Size(70, 11)
        Me.rb_meses.TabIndex = 4
        Me.rb_meses.Text = "Meses"
        Me.rb_meses.UseVisualStyleBackColor = True
        '
        'rb_semana
        '
        Me.rb_semana.AccessibleName = "S"
        Me.rb_semana.AutoSize = True
        Me.rb_semana.Checked = True
        Me.rb_semana.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_semana.Location = New System.Drawing.Point(77, 35)
        Me.rb_semana.Name = "rb_semana"
        Me.rb_semana.Size = New System.Drawing.Size(69, 11)
        Me.rb_semana.TabIndex = 1
        Me.rb_semana.TabStop = True
        Me.rb_semana.Text = "Semanas"
        Me.rb_semana.UseVisualStyleBackColor = True
        '
        'rb_dia
        '
        Me.rb_dia.AccessibleName = "D"
        Me.rb_dia.AutoSize = True
        Me.rb_dia.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rb_dia.Location = New System.Drawing.Point(3, 35)
        Me.rb_dia.Name = "rb_dia"
        Me.rb_dia.Size = New System.Drawing.Size(68, 11)
        Me.rb_dia.TabIndex = 5
        Me.rb_dia.Text = "Días"
        Me.rb_dia.UseVisualStyleBackColor = True
        '
        'gb_tablas_dataset
        '
        Me.tlp_cronograma.SetColumnSpan(Me.gb_tablas_dataset, 4)
        Me.gb_tablas_dataset.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tablas_dataset.Location = New System.Drawing.Point(951, 3)
        Me.gb_tablas_dataset.Name = "gb_tablas_dataset"
        Me.tlp_cronograma.SetRowSpan(Me.gb_tablas_dataset, 6)
        Me.gb_tablas_dataset.Size = New System.Drawing.Size(315, 216)
        Me.gb_tablas_dataset.TabIndex = 3
        Me.gb_tablas_dataset.TabStop = False
        Me.gb_tablas_dataset.Text = "tablas por opción"
        '
        'bt_calcular
        '
        Me.bt_calcular.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_calcular.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_calcular.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_calcular.Location = New System.Drawing.Point(477, 3)
        Me.bt_calcular.Name = "bt_calcular"
        Me.tlp_cronograma.SetRowSpan(Me.bt_calcular, 2)
        Me.bt_calcular.Size = New System.Drawing.Size(73, 68)
        Me.bt_calcular.TabIndex = 4
        Me.bt_calcular.UseVisualStyleBackColor = True
        '
        'gb_crono_sop
        '
        Me.gb_crono_sop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_crono_sop.Location = New System.Drawing.Point(240, 77)
        Me.gb_crono_sop.Name = "gb_crono_sop"
        Me.gb_crono_sop.Size = New System.Drawing.Size(73, 31)
        Me.gb_crono_sop.TabIndex = 6
        Me.gb_crono_sop.TabStop = False
        Me.gb_crono_sop.Text = "Cronograma Soportes"
        Me.gb_crono_sop.Visible = False
        '
        'gb_crono_tramos
        '
        Me.gb_crono_tramos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_crono_tramos.Location = New System.Drawing.Point(240, 114)
        Me.gb_crono_tramos.Name = "gb_crono_tramos"
        Me.gb_crono_tramos.Size = New System.Drawing.Size(73, 31)
        Me.gb_crono_tramos.TabIndex = 2
        Me.gb_crono_tramos.TabStop = False
        Me.gb_crono_tramos.Text = "Cronograma Tramos"
        Me.gb_crono_tramos.Visible = False
        '
        'gb_crono_conjunto
        '
        Me.gb_crono_conjunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_crono_conjunto.Location = New System.Drawing.Point(319, 77)
        Me.gb_crono_conjunto.Name = "gb_crono_conjunto"
        Me.gb_crono_conjunto.Size = New System.Drawing.Size(73, 31)
        Me.gb_crono_conjunto.TabIndex = 7
        Me.gb_crono_conjunto.TabStop = False
        Me.gb_crono_conjunto.Text = "Cronograma Conjunto"
        Me.gb_crono_conjunto.Visible = False
        '
        'gb_estado_cruzado
        '
        Me.gb_estado_cruzado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_estado_cruzado.Location = New System.Drawing.Point(319, 114)
        Me.gb_estado_cruzado.Name = "gb_estado_cruzado"
        Me.gb_estado_cruzado.Size = New System.Drawing.Size(73, 31)
        Me.gb_estado_cruzado.TabIndex = 8
        Me.gb_estado_cruzado.TabStop = False
        Me.gb_estado_cruzado.Text = "Estado Isometricos cruzado"
        Me.gb_estado_cruzado.Visible = False
        '
        'Cronograma
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1269, 747)
        Me.Controls.Add(Me.tlp_cronograma)
        Me.Name = "Cronograma"
        Me.Text = "Cronograma"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_cronograma.ResumeLayout(False)
        Me.gb_opciones.ResumeLayout(False)
        Me.SC_opciones.Panel1.ResumeLayout(False)
        CType(Me.SC_opciones, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SC_opciones.ResumeLayout(False)
        Me.tlp_opciones.ResumeLayout(False)
        Me.tlp_opciones.PerformLayout()
        Me.gb_restricciones_zona.ResumeLayout(False)
        Me.tlp_restricciones_zona.ResumeLayout(False)
        Me.tlp_restricciones_zona.PerformLayout()
        Me.gb_soportes.ResumeLayout(False)
        Me.tlp_soportes.ResumeLayout(False)
        Me.tlp_soportes.PerformLayout()
        Me.gb_avances.ResumeLayout(False)
        Me.tlp_avances.ResumeLayout(False)
        Me.tlp_avances.PerformLayout()
        CType(Me.nud_soportes, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nud_spools, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gb_fechas.ResumeLayout(False)
        Me.tlp_periodo.ResumeLayout(False)
        Me.tlp_periodo.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_cronograma As TableLayoutPanel
    Friend WithEvents gb_fechas As GroupBox
    Friend WithEvents tlp_periodo As TableLayoutPanel
    Friend WithEvents lb_f_inicio As Label
    Friend WithEvents lb_f_fin As Label
    Friend WithEvents dtp_fin As DateTimePicker
    Friend WithEvents dtp_inicio As DateTimePicker
    Friend WithEvents rb_meses As RadioButton
    Friend WithEvents rb_semana As RadioButton
    Friend WithEvents rb_dia As RadioButton
    Friend WithEvents gb_avances As GroupBox
    Friend WithEvents tlp_avances As TableLayoutPanel
    Friend WithEvents lb_av_soportes As Label
    Friend WithEvents lb_av_spools As Label
    Friend WithEvents nud_spools As NumericUpDown
    Friend WithEvents nud_soportes As NumericUpDown
    Friend WithEvents bt_excel As Button
    Friend WithEvents gb_crono_tramos As GroupBox
    Friend WithEvents gb_tablas_dataset As GroupBox
    Friend WithEvents bt_calcular As Button
    Friend WithEvents gb_estado_cruzado As GroupBox
    Friend WithEvents gb_crono_conjunto As GroupBox
    Friend WithEvents gb_crono_sop As GroupBox
    Friend WithEvents gb_soportes As GroupBox
    Friend WithEvents tlp_soportes As TableLayoutPanel
    Friend WithEvents rb_secundarios As RadioButton
    Friend WithEvents gb_restricciones_zona As GroupBox
    Friend WithEvents tlp_restricciones_zona As TableLayoutPanel
    Friend WithEvents rb_primarios As RadioButton
    Friend WithEvents rb_todos As RadioButton
    Friend WithEvents ck_restricciones As CheckBox
    Friend WithEvents ck_punto_fijo As CheckBox
    Friend WithEvents ck_soporte_vinc As CheckBox
    Friend WithEvents ck_continuidad As CheckBox
    Friend WithEvents gb_opciones As GroupBox
    Friend WithEvents SC_opciones As SplitContainer
    Friend WithEvents tlp_opciones As TableLayoutPanel
    Friend WithEvents lb_periodo As Label
    Friend WithEvents lb_opcion As Label
    Friend WithEvents lb_porc_soportes As Label
    Friend WithEvents lb_porc_spools As Label
    Friend WithEvents lb_tipo_periodo As Label
    Friend WithEvents lb_tipo_soporte As Label
    Friend WithEvents lb_zona_liberada As Label
    Friend WithEvents lb_soportes_tramo As Label
    Friend WithEvents lb_continuidad As Label
    Friend WithEvents lb_fin As Label
    Friend WithEvents lb_inicio As Label
    Friend WithEvents bt_eliminar As Button
    Friend WithEvents bt_comparar As Button
End Class
