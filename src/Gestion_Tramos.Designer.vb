<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Gestion_Tramos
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
        Me.tlp_gestion_tramos = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_pintura = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.tb_ral = New System.Windows.Forms.TextBox()
        Me.bt_pintura = New System.Windows.Forms.Button()
        Me.gb_tt = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_tt = New System.Windows.Forms.Button()
        Me.gb_revision = New System.Windows.Forms.GroupBox()
        Me.tlp_revision = New System.Windows.Forms.TableLayoutPanel()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.bt_rev_actual = New System.Windows.Forms.Button()
        Me.gb_union_de_conexion = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.gb_datos_tramos = New System.Windows.Forms.GroupBox()
        Me.gb_liberaciones = New System.Windows.Forms.GroupBox()
        Me.gb_datos_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_tramos = New System.Windows.Forms.GroupBox()
        Me.gb_localizacion = New System.Windows.Forms.GroupBox()
        Me.gb_cambiar_orden = New System.Windows.Forms.GroupBox()
        Me.tlp_cambiar_orden = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_cambiar_orden = New System.Windows.Forms.Button()
        Me.nud_cambiar_orden = New System.Windows.Forms.NumericUpDown()
        Me.gb_asignar_union = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_quitar = New System.Windows.Forms.Button()
        Me.bt_asignar = New System.Windows.Forms.Button()
        Me.gb_estados = New System.Windows.Forms.GroupBox()
        Me.gb_esquema_tramo = New System.Windows.Forms.GroupBox()
        Me.tlp_gestion_tramos.SuspendLayout()
        Me.gb_pintura.SuspendLayout()
        Me.TableLayoutPanel4.SuspendLayout()
        Me.gb_tt.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.gb_revision.SuspendLayout()
        Me.tlp_revision.SuspendLayout()
        Me.gb_union_de_conexion.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.gb_cambiar_orden.SuspendLayout()
        Me.tlp_cambiar_orden.SuspendLayout()
        CType(Me.nud_cambiar_orden, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gb_asignar_union.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_gestion_tramos
        '
        Me.tlp_gestion_tramos.ColumnCount = 20
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_pintura, 6, 9)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_tt, 6, 7)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_revision, 4, 5)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_union_de_conexion, 5, 9)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_datos_tramos, 0, 11)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_liberaciones, 14, 0)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_datos_uniones, 8, 0)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_uniones, 3, 0)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_tramos, 0, 5)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_localizacion, 0, 0)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_cambiar_orden, 4, 9)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_asignar_union, 4, 7)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_estados, 7, 7)
        Me.tlp_gestion_tramos.Controls.Add(Me.gb_esquema_tramo, 14, 7)
        Me.tlp_gestion_tramos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_gestion_tramos.Location = New System.Drawing.Point(0, 0)
        Me.tlp_gestion_tramos.Name = "tlp_gestion_tramos"
        Me.tlp_gestion_tramos.RowCount = 20
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_gestion_tramos.Size = New System.Drawing.Size(1441, 592)
        Me.tlp_gestion_tramos.TabIndex = 1
        '
        'gb_pintura
        '
        Me.gb_pintura.Controls.Add(Me.TableLayoutPanel4)
        Me.gb_pintura.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_pintura.Location = New System.Drawing.Point(435, 264)
        Me.gb_pintura.Name = "gb_pintura"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_pintura, 2)
        Me.gb_pintura.Size = New System.Drawing.Size(66, 52)
        Me.gb_pintura.TabIndex = 30
        Me.gb_pintura.TabStop = False
        Me.gb_pintura.Text = "Pintura"
        '
        'TableLayoutPanel4
        '
        Me.TableLayoutPanel4.ColumnCount = 1
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel4.Controls.Add(Me.tb_ral, 0, 1)
        Me.TableLayoutPanel4.Controls.Add(Me.bt_pintura, 0, 0)
        Me.TableLayoutPanel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel4.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel4.Name = "TableLayoutPanel4"
        Me.TableLayoutPanel4.RowCount = 2
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel4.Size = New System.Drawing.Size(60, 33)
        Me.TableLayoutPanel4.TabIndex = 0
        '
        'tb_ral
        '
        Me.tb_ral.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb_ral.Location = New System.Drawing.Point(3, 19)
        Me.tb_ral.Name = "tb_ral"
        Me.tb_ral.Size = New System.Drawing.Size(54, 20)
        Me.tb_ral.TabIndex = 4
        '
        'bt_pintura
        '
        Me.bt_pintura.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_pintura.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_pintura.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_pintura.Location = New System.Drawing.Point(3, 3)
        Me.bt_pintura.Name = "bt_pintura"
        Me.bt_pintura.Size = New System.Drawing.Size(54, 10)
        Me.bt_pintura.TabIndex = 1
        Me.bt_pintura.UseVisualStyleBackColor = True
        '
        'gb_tt
        '
        Me.gb_tt.Controls.Add(Me.TableLayoutPanel3)
        Me.gb_tt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tt.Location = New System.Drawing.Point(435, 206)
        Me.gb_tt.Name = "gb_tt"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_tt, 2)
        Me.gb_tt.Size = New System.Drawing.Size(66, 52)
        Me.gb_tt.TabIndex = 29
        Me.gb_tt.TabStop = False
        Me.gb_tt.Text = "Trat_Term"
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.ColumnCount = 1
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel3.Controls.Add(Me.bt_tt, 0, 0)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(60, 33)
        Me.TableLayoutPanel3.TabIndex = 0
        '
        'bt_tt
        '
        Me.bt_tt.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_tt.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_tt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_tt.Location = New System.Drawing.Point(3, 3)
        Me.bt_tt.Name = "bt_tt"
        Me.TableLayoutPanel3.SetRowSpan(Me.bt_tt, 2)
        Me.bt_tt.Size = New System.Drawing.Size(54, 27)
        Me.bt_tt.TabIndex = 1
        Me.bt_tt.UseVisualStyleBackColor = True
        '
        'gb_revision
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_revision, 4)
        Me.gb_revision.Controls.Add(Me.tlp_revision)
        Me.gb_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_revision.Location = New System.Drawing.Point(291, 148)
        Me.gb_revision.Name = "gb_revision"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_revision, 2)
        Me.gb_revision.Size = New System.Drawing.Size(282, 52)
        Me.gb_revision.TabIndex = 28
        Me.gb_revision.TabStop = False
        Me.gb_revision.Text = "Revisión Tramo"
        '
        'tlp_revision
        '
        Me.tlp_revision.ColumnCount = 4
        Me.tlp_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_revision.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_revision.Controls.Add(Me.Button3, 3, 0)
        Me.tlp_revision.Controls.Add(Me.TextBox1, 0, 1)
        Me.tlp_revision.Controls.Add(Me.TextBox2, 2, 0)
        Me.tlp_revision.Controls.Add(Me.bt_rev_actual, 0, 0)
        Me.tlp_revision.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_revision.Location = New System.Drawing.Point(3, 16)
        Me.tlp_revision.Name = "tlp_revision"
        Me.tlp_revision.RowCount = 2
        Me.tlp_revision.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_revision.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_revision.Size = New System.Drawing.Size(276, 33)
        Me.tlp_revision.TabIndex = 0
        '
        'Button3
        '
        Me.Button3.BackgroundImage = My.Resources.Resources.mas1
        Me.Button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Button3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button3.Location = New System.Drawing.Point(210, 3)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(63, 10)
        Me.Button3.TabIndex = 1
        Me.Button3.UseVisualStyleBackColor = True
        '
        'TextBox1
        '
        Me.tlp_revision.SetColumnSpan(Me.TextBox1, 4)
        Me.TextBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox1.Location = New System.Drawing.Point(3, 19)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(270, 11)
        Me.TextBox1.TabIndex = 2
        '
        'TextBox2
        '
        Me.TextBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox2.Location = New System.Drawing.Point(141, 3)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(63, 20)
        Me.TextBox2.TabIndex = 3
        '
        'bt_rev_actual
        '
        Me.bt_rev_actual.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_rev_actual.Location = New System.Drawing.Point(3, 3)
        Me.bt_rev_actual.Name = "bt_rev_actual"
        Me.bt_rev_actual.Size = New System.Drawing.Size(63, 10)
        Me.bt_rev_actual.TabIndex = 4
        Me.bt_rev_actual.UseVisualStyleBackColor = True
        '
        'gb_union_de_conexion
        '
        Me.gb_union_de_conexion.Controls.Add(Me.TableLayoutPanel2)
        Me.gb_union_de_conexion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_union_de_conexion.Location = New System.Drawing.Point(363, 264)
        Me.gb_union_de_conexion.Name = "gb_union_de_conexion"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_union_de_conexion, 2)
        Me.gb_union_de_conexion.Size = New System.Drawing.Size(66, 52)
        Me.gb_union_de_conexion.TabIndex = 27
        Me.gb_union_de_conexion.TabStop = False
        Me.gb_union_de_conexion.Text = "U. Conex."
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 1
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.Button1, 0, 0)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(60, 33)
        Me.TableLayoutPanel2.TabIndex = 0
        '
        'Button1
        '
        Me.Button1.BackgroundImage = My.Resources.Resources.actualizar1
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.Button1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button1.Location = New System.Drawing.Point(3, 3)
        Me.Button1.Name = "Button1"
        Me.TableLayoutPanel2.SetRowSpan(Me.Button1, 2)
        Me.Button1.Size = New System.Drawing.Size(54, 27)
        Me.Button1.TabIndex = 1
        Me.Button1.UseVisualStyleBackColor = True
        '
        'gb_datos_tramos
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_datos_tramos, 20)
        Me.gb_datos_tramos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_tramos.Location = New System.Drawing.Point(3, 322)
        Me.gb_datos_tramos.Name = "gb_datos_tramos"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_datos_tramos, 9)
        Me.gb_datos_tramos.Size = New System.Drawing.Size(1435, 267)
        Me.gb_datos_tramos.TabIndex = 25
        Me.gb_datos_tramos.TabStop = False
        Me.gb_datos_tramos.Text = "Datos Tramos"
        '
        'gb_liberaciones
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_liberaciones, 6)
        Me.gb_liberaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_liberaciones.Location = New System.Drawing.Point(1011, 3)
        Me.gb_liberaciones.Name = "gb_liberaciones"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_liberaciones, 7)
        Me.gb_liberaciones.Size = New System.Drawing.Size(427, 197)
        Me.gb_liberaciones.TabIndex = 24
        Me.gb_liberaciones.TabStop = False
        Me.gb_liberaciones.Text = "Liberación de End's"
        '
        'gb_datos_uniones
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_datos_uniones, 6)
        Me.gb_datos_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_uniones.Location = New System.Drawing.Point(579, 3)
        Me.gb_datos_uniones.Name = "gb_datos_uniones"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_datos_uniones, 7)
        Me.gb_datos_uniones.Size = New System.Drawing.Size(426, 197)
        Me.gb_datos_uniones.TabIndex = 23
        Me.gb_datos_uniones.TabStop = False
        Me.gb_datos_uniones.Text = "Estado Fabricación y End Uniones Tramo"
        '
        'gb_uniones
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_uniones, 5)
        Me.gb_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones.Location = New System.Drawing.Point(219, 3)
        Me.gb_uniones.Name = "gb_uniones"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_uniones, 5)
        Me.gb_uniones.Size = New System.Drawing.Size(354, 139)
        Me.gb_uniones.TabIndex = 19
        Me.gb_uniones.TabStop = False
        Me.gb_uniones.Text = "Seleccionar Uniones"
        '
        'gb_tramos
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_tramos, 4)
        Me.gb_tramos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tramos.Location = New System.Drawing.Point(3, 148)
        Me.gb_tramos.Name = "gb_tramos"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_tramos, 6)
        Me.gb_tramos.Size = New System.Drawing.Size(282, 168)
        Me.gb_tramos.TabIndex = 18
        Me.gb_tramos.TabStop = False
        Me.gb_tramos.Text = "Spool"
        '
        'gb_localizacion
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_localizacion, 3)
        Me.gb_localizacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_localizacion.Location = New System.Drawing.Point(3, 3)
        Me.gb_localizacion.Name = "gb_localizacion"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_localizacion, 5)
        Me.gb_localizacion.Size = New System.Drawing.Size(210, 139)
        Me.gb_localizacion.TabIndex = 17
        Me.gb_localizacion.TabStop = False
        Me.gb_localizacion.Text = "Localización del Tramo"
        '
        'gb_cambiar_orden
        '
        Me.gb_cambiar_orden.Controls.Add(Me.tlp_cambiar_orden)
        Me.gb_cambiar_orden.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_cambiar_orden.Location = New System.Drawing.Point(291, 264)
        Me.gb_cambiar_orden.Name = "gb_cambiar_orden"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_cambiar_orden, 2)
        Me.gb_cambiar_orden.Size = New System.Drawing.Size(66, 52)
        Me.gb_cambiar_orden.TabIndex = 20
        Me.gb_cambiar_orden.TabStop = False
        Me.gb_cambiar_orden.Text = "Posición Tramo"
        '
        'tlp_cambiar_orden
        '
        Me.tlp_cambiar_orden.ColumnCount = 1
        Me.tlp_cambiar_orden.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_cambiar_orden.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_cambiar_orden.Controls.Add(Me.bt_cambiar_orden, 0, 1)
        Me.tlp_cambiar_orden.Controls.Add(Me.nud_cambiar_orden, 0, 0)
        Me.tlp_cambiar_orden.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_cambiar_orden.Location = New System.Drawing.Point(3, 16)
        Me.tlp_cambiar_orden.Name = "tlp_cambiar_orden"
        Me.tlp_cambiar_orden.RowCount = 2
        Me.tlp_cambiar_orden.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_cambiar_orden.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_cambiar_orden.Size = New System.Drawing.Size(60, 33)
        Me.tlp_cambiar_orden.TabIndex = 0
        '
        'bt_cambiar_orden
        '
        Me.bt_cambiar_orden.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_cambiar_orden.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_cambiar_orden.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cambiar_orden.Location = New System.Drawing.Point(3, 19)
        Me.bt_cambiar_orden.Name = "bt_cambiar_orden"
        Me.bt_cambiar_orden.Size = New System.Drawing.Size(54, 11)
        Me.bt_cambiar_orden.TabIndex = 1
        Me.bt_cambiar_orden.UseVisualStyleBackColor = True
        '
        'nud_cambiar_orden
        '
        Me.nud_cambiar_orden.Dock = System.Windows.Forms.DockStyle.Fill
        Me.nud_cambiar_orden.Location = New System.Drawing.Point(3, 3)
        Me.nud_cambiar_orden.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nud_cambiar_orden.Name = "nud_cambiar_orden"
        Me.nud_cambiar_orden.Size = New System.Drawing.Size(54, 20)
        Me.nud_cambiar_orden.TabIndex = 2
        Me.nud_cambiar_orden.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.nud_cambiar_orden.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'gb_asignar_union
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_asignar_union, 2)
        Me.gb_asignar_union.Controls.Add(Me.TableLayoutPanel1)
        Me.gb_asignar_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_asignar_union.Location = New System.Drawing.Point(291, 206)
        Me.gb_asignar_union.Name = "gb_asignar_union"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_asignar_union, 2)
        Me.gb_asignar_union.Size = New System.Drawing.Size(138, 52)
        Me.gb_asignar_union.TabIndex = 21
        Me.gb_asignar_union.TabStop = False
        Me.gb_asignar_union.Text = "Asignar Unión"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.bt_quitar, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.bt_asignar, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(3, 16)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(132, 33)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'bt_quitar
        '
        Me.bt_quitar.BackgroundImage = My.Resources.Resources.menos1
        Me.bt_quitar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_quitar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_quitar.Location = New System.Drawing.Point(69, 3)
        Me.bt_quitar.Name = "bt_quitar"
        Me.bt_quitar.Size = New System.Drawing.Size(60, 27)
        Me.bt_quitar.TabIndex = 2
        Me.bt_quitar.UseVisualStyleBackColor = True
        '
        'bt_asignar
        '
        Me.bt_asignar.BackgroundImage = My.Resources.Resources.mas1
        Me.bt_asignar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_asignar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_asignar.Location = New System.Drawing.Point(3, 3)
        Me.bt_asignar.Name = "bt_asignar"
        Me.bt_asignar.Size = New System.Drawing.Size(60, 27)
        Me.bt_asignar.TabIndex = 1
        Me.bt_asignar.UseVisualStyleBackColor = True
        '
        'gb_estados
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_estados, 7)
        Me.gb_estados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_estados.Location = New System.Drawing.Point(507, 206)
        Me.gb_estados.Name = "gb_estados"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_estados, 4)
        Me.gb_estados.Size = New System.Drawing.Size(498, 110)
        Me.gb_estados.TabIndex = 22
        Me.gb_estados.TabStop = False
        Me.gb_estados.Text = "Fechas/Cambio Estados Tramo"
        '
        'gb_esquema_tramo
        '
        Me.tlp_gestion_tramos.SetColumnSpan(Me.gb_esquema_tramo, 6)
        Me.gb_esquema_tramo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_esquema_tramo.Location = New System.Drawing.Point(1011, 206)
        Me.gb_esquema_tramo.Name = "gb_esquema_tramo"
        Me.tlp_gestion_tramos.SetRowSpan(Me.gb_esquema_tramo, 4)
        Me.gb_esquema_tramo.Size = New System.Drawing.Size(427, 110)
        Me.gb_esquema_tramo.TabIndex = 26
        Me.gb_esquema_tramo.TabStop = False
        Me.gb_esquema_tramo.Text = "Esquema tramo"
        '
        'Gestion_Tramos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1441, 592)
        Me.Controls.Add(Me.tlp_gestion_tramos)
        Me.Name = "Gestion_Tramos"
        Me.Text = "Gestion_Tramos"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_gestion_tramos.ResumeLayout(False)
        Me.gb_pintura.ResumeLayout(False)
        Me.TableLayoutPanel4.ResumeLayout(False)
        Me.TableLayoutPanel4.PerformLayout()
        Me.gb_tt.ResumeLayout(False)
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.gb_revision.ResumeLayout(False)
        Me.tlp_revision.ResumeLayout(False)
        Me.tlp_revision.PerformLayout()
        Me.gb_union_de_conexion.ResumeLayout(False)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.gb_cambiar_orden.ResumeLayout(False)
        Me.tlp_cambiar_orden.ResumeLayout(False)
        CType(Me.nud_cambiar_orden, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gb_asignar_union.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_gestion_tramos As TableLayoutPanel
    Friend WithEvents gb_localizacion As GroupBox
    Friend WithEvents gb_tramos As GroupBox
    Friend WithEvents gb_uniones As GroupBox
    Friend WithEvents gb_cambiar_orden As GroupBox
    Friend WithEvents tlp_cambiar_orden As TableLayoutPanel
    Friend WithEvents bt_cambiar_orden As Button
    Friend WithEvents nud_cambiar_orden As NumericUpDown
    Friend WithEvents gb_asignar_union As GroupBox
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents bt_quitar As Button
    Friend WithEvents bt_asignar As Button
    Friend WithEvents gb_estados As GroupBox
    Friend WithEvents gb_datos_uniones As GroupBox
    Friend WithEvents gb_liberaciones As GroupBox
    Friend WithEvents gb_datos_tramos As GroupBox
    Friend WithEvents gb_esquema_tramo As GroupBox
    Friend WithEvents gb_union_de_conexion As GroupBox
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents Button1 As Button
    Friend WithEvents gb_revision As GroupBox
    Friend WithEvents tlp_revision As TableLayoutPanel
    Friend WithEvents Button3 As Button
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents TextBox2 As TextBox
    Friend WithEvents bt_rev_actual As Button
    Friend WithEvents gb_pintura As GroupBox
    Friend WithEvents TableLayoutPanel4 As TableLayoutPanel
    Friend WithEvents tb_ral As TextBox
    Friend WithEvents bt_pintura As Button
    Friend WithEvents gb_tt As GroupBox
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
    Friend WithEvents bt_tt As Button
End Class
