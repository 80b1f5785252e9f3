<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Configurar_Asunto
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
        Me.tlp_configurar_asunto = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_vincular_produccion = New System.Windows.Forms.GroupBox()
        Me.gb_vincular_fase_end = New System.Windows.Forms.GroupBox()
        Me.gb_tipos_ensayos = New System.Windows.Forms.GroupBox()
        Me.gb_fases_generales = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_contrato_asunto = New System.Windows.Forms.GroupBox()
        Me.gb_fases = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_contrato_generales = New System.Windows.Forms.GroupBox()
        Me.gb_proceso_seleccion = New System.Windows.Forms.GroupBox()
        Me.gb_cliente = New System.Windows.Forms.GroupBox()
        Me.gb_contrato = New System.Windows.Forms.GroupBox()
        Me.bt_guardar = New System.Windows.Forms.Button()
        Me.gb_pluses = New System.Windows.Forms.GroupBox()
        Me.gb_asunto = New System.Windows.Forms.GroupBox()
        Me.gb_tipos_equipos = New System.Windows.Forms.GroupBox()
        Me.tlp_configurar_asunto.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_configurar_asunto
        '
        Me.tlp_configurar_asunto.ColumnCount = 20
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_vincular_produccion, 15, 0)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_vincular_fase_end, 15, 7)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_tipos_ensayos, 15, 4)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_fases_generales, 0, 10)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_unidad_contrato_asunto, 4, 4)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_fases, 4, 10)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_unidad_contrato_generales, 0, 4)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_proceso_seleccion, 4, 2)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_cliente, 2, 0)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_contrato, 4, 0)
        Me.tlp_configurar_asunto.Controls.Add(Me.bt_guardar, 10, 2)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_pluses, 7, 2)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_asunto, 0, 0)
        Me.tlp_configurar_asunto.Controls.Add(Me.gb_tipos_equipos, 8, 4)
        Me.tlp_configurar_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_configurar_asunto.Location = New System.Drawing.Point(0, 0)
        Me.tlp_configurar_asunto.Name = "tlp_configurar_asunto"
        Me.tlp_configurar_asunto.RowCount = 20
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurar_asunto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurar_asunto.Size = New System.Drawing.Size(1481, 618)
        Me.tlp_configurar_asunto.TabIndex = 0
        '
        'gb_vincular_produccion
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_vincular_produccion, 5)
        Me.gb_vincular_produccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_vincular_produccion.Location = New System.Drawing.Point(1113, 3)
        Me.gb_vincular_produccion.Name = "gb_vincular_produccion"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_vincular_produccion, 3)
        Me.gb_vincular_produccion.Size = New System.Drawing.Size(365, 84)
        Me.gb_vincular_produccion.TabIndex = 31
        Me.gb_vincular_produccion.TabStop = False
        Me.gb_vincular_produccion.Text = "Vincular PRODUCCION con FASE"
        '
        'gb_vincular_fase_end
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_vincular_fase_end, 5)
        Me.gb_vincular_fase_end.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_vincular_fase_end.Location = New System.Drawing.Point(1113, 213)
        Me.gb_vincular_fase_end.Name = "gb_vincular_fase_end"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_vincular_fase_end, 3)
        Me.gb_vincular_fase_end.Size = New System.Drawing.Size(365, 84)
        Me.gb_vincular_fase_end.TabIndex = 30
        Me.gb_vincular_fase_end.TabStop = False
        Me.gb_vincular_fase_end.Text = "Vincular END´s con FASE"
        '
        'gb_tipos_ensayos
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_tipos_ensayos, 5)
        Me.gb_tipos_ensayos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_ensayos.Location = New System.Drawing.Point(1113, 123)
        Me.gb_tipos_ensayos.Name = "gb_tipos_ensayos"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_tipos_ensayos, 3)
        Me.gb_tipos_ensayos.Size = New System.Drawing.Size(365, 84)
        Me.gb_tipos_ensayos.TabIndex = 29
        Me.gb_tipos_ensayos.TabStop = False
        Me.gb_tipos_ensayos.Text = "Tipos de Ensayos"
        '
        'gb_fases_generales
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_fases_generales, 4)
        Me.gb_fases_generales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_fases_generales.Location = New System.Drawing.Point(3, 303)
        Me.gb_fases_generales.Name = "gb_fases_generales"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_fases_generales, 10)
        Me.gb_fases_generales.Size = New System.Drawing.Size(290, 312)
        Me.gb_fases_generales.TabIndex = 28
        Me.gb_fases_generales.TabStop = False
        Me.gb_fases_generales.Text = "Fases Generales"
        '
        'gb_unidad_contrato_asunto
        '
        Me.gb_unidad_contrato_asunto.BackColor = System.Drawing.Color.Moccasin
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_unidad_contrato_asunto, 4)
        Me.gb_unidad_contrato_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_contrato_asunto.Location = New System.Drawing.Point(299, 123)
        Me.gb_unidad_contrato_asunto.Name = "gb_unidad_contrato_asunto"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_unidad_contrato_asunto, 6)
        Me.gb_unidad_contrato_asunto.Size = New System.Drawing.Size(290, 174)
        Me.gb_unidad_contrato_asunto.TabIndex = 27
        Me.gb_unidad_contrato_asunto.TabStop = False
        Me.gb_unidad_contrato_asunto.Text = "Unidad Contrato Asunto"
        '
        'gb_fases
        '
        Me.gb_fases.BackColor = System.Drawing.Color.Wheat
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_fases, 16)
        Me.gb_fases.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_fases.Location = New System.Drawing.Point(299, 303)
        Me.gb_fases.Name = "gb_fases"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_fases, 10)
        Me.gb_fases.Size = New System.Drawing.Size(1179, 312)
        Me.gb_fases.TabIndex = 26
        Me.gb_fases.TabStop = False
        Me.gb_fases.Text = "Fases Tipo Equipo Asunto"
        '
        'gb_unidad_contrato_generales
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_unidad_contrato_generales, 4)
        Me.gb_unidad_contrato_generales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_contrato_generales.Location = New System.Drawing.Point(3, 123)
        Me.gb_unidad_contrato_generales.Name = "gb_unidad_contrato_generales"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_unidad_contrato_generales, 6)
        Me.gb_unidad_contrato_generales.Size = New System.Drawing.Size(290, 174)
        Me.gb_unidad_contrato_generales.TabIndex = 24
        Me.gb_unidad_contrato_generales.TabStop = False
        Me.gb_unidad_contrato_generales.Text = "Unidad Contrato Generales"
        '
        'gb_proceso_seleccion
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_proceso_seleccion, 3)
        Me.gb_proceso_seleccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_proceso_seleccion.Location = New System.Drawing.Point(299, 63)
        Me.gb_proceso_seleccion.Name = "gb_proceso_seleccion"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_proceso_seleccion, 2)
        Me.gb_proceso_seleccion.Size = New System.Drawing.Size(216, 54)
        Me.gb_proceso_seleccion.TabIndex = 23
        Me.gb_proceso_seleccion.TabStop = False
        Me.gb_proceso_seleccion.Text = "Proceso Selección Vinculado"
        '
        'gb_cliente
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_cliente, 2)
        Me.gb_cliente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_cliente.Location = New System.Drawing.Point(151, 3)
        Me.gb_cliente.Name = "gb_cliente"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_cliente, 4)
        Me.gb_cliente.Size = New System.Drawing.Size(142, 114)
        Me.gb_cliente.TabIndex = 22
        Me.gb_cliente.TabStop = False
        Me.gb_cliente.Text = "Cliente"
        '
        'gb_contrato
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_contrato, 6)
        Me.gb_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_contrato.Location = New System.Drawing.Point(299, 3)
        Me.gb_contrato.Name = "gb_contrato"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_contrato, 2)
        Me.gb_contrato.Size = New System.Drawing.Size(438, 54)
        Me.gb_contrato.TabIndex = 14
        Me.gb_contrato.TabStop = False
        Me.gb_contrato.Text = "Contrato Cliente Asociado"
        '
        'bt_guardar
        '
        Me.bt_guardar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar.Location = New System.Drawing.Point(743, 63)
        Me.bt_guardar.Name = "bt_guardar"
        Me.tlp_configurar_asunto.SetRowSpan(Me.bt_guardar, 2)
        Me.bt_guardar.Size = New System.Drawing.Size(68, 54)
        Me.bt_guardar.TabIndex = 9
        Me.bt_guardar.Text = "Guardar"
        Me.bt_guardar.UseVisualStyleBackColor = True
        '
        'gb_pluses
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_pluses, 3)
        Me.gb_pluses.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_pluses.Location = New System.Drawing.Point(521, 63)
        Me.gb_pluses.Name = "gb_pluses"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_pluses, 2)
        Me.gb_pluses.Size = New System.Drawing.Size(216, 54)
        Me.gb_pluses.TabIndex = 10
        Me.gb_pluses.TabStop = False
        Me.gb_pluses.Text = "Pluses"
        '
        'gb_asunto
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_asunto, 2)
        Me.gb_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_asunto.Location = New System.Drawing.Point(3, 3)
        Me.gb_asunto.Name = "gb_asunto"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_asunto, 4)
        Me.gb_asunto.Size = New System.Drawing.Size(142, 114)
        Me.gb_asunto.TabIndex = 21
        Me.gb_asunto.TabStop = False
        Me.gb_asunto.Text = "Asunto"
        '
        'gb_tipos_equipos
        '
        Me.tlp_configurar_asunto.SetColumnSpan(Me.gb_tipos_equipos, 7)
        Me.gb_tipos_equipos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_equipos.Location = New System.Drawing.Point(595, 123)
        Me.gb_tipos_equipos.Name = "gb_tipos_equipos"
        Me.tlp_configurar_asunto.SetRowSpan(Me.gb_tipos_equipos, 6)
        Me.gb_tipos_equipos.Size = New System.Drawing.Size(512, 174)
        Me.gb_tipos_equipos.TabIndex = 25
        Me.gb_tipos_equipos.TabStop = False
        Me.gb_tipos_equipos.Text = "Tipos de Equipos"
        '
        'Configurar_Asunto
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1481, 618)
        Me.Controls.Add(Me.tlp_configurar_asunto)
        Me.Name = "Configurar_Asunto"
        Me.Text = "Configurar_Asunto"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_configurar_asunto.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_configurar_asunto As TableLayoutPanel
    Friend WithEvents bt_guardar As Button
    Friend WithEvents gb_pluses As GroupBox
    Friend WithEvents gb_contrato As GroupBox
    Friend WithEvents gb_cliente As GroupBox
    Friend WithEvents gb_asunto As GroupBox
    Friend WithEvents gb_proceso_seleccion As GroupBox
    Friend WithEvents gb_unidad_contrato_generales As GroupBox
    Friend WithEvents gb_tipos_equipos As GroupBox
    Friend WithEvents gb_fases As GroupBox
    Friend WithEvents gb_fases_generales As GroupBox
    Friend WithEvents gb_unidad_contrato_asunto As GroupBox
    Friend WithEvents gb_tipos_ensayos As GroupBox
    Friend WithEvents gb_vincular_fase_end As GroupBox
    Friend WithEvents gb_vincular_produccion As GroupBox
End Class
