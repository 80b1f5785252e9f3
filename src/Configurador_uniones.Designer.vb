<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Configurador_uniones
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
        Me.tlp_configurador_uniones = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_schedule = New System.Windows.Forms.GroupBox()
        Me.gb_material = New System.Windows.Forms.GroupBox()
        Me.gb_resumen = New System.Windows.Forms.GroupBox()
        Me.gb_coladas = New System.Windows.Forms.GroupBox()
        Me.gb_reducciones = New System.Windows.Forms.GroupBox()
        Me.gb_diametros = New System.Windows.Forms.GroupBox()
        Me.gb_rating = New System.Windows.Forms.GroupBox()
        Me.gb_elementos = New System.Windows.Forms.GroupBox()
        Me.gb_elemento2 = New System.Windows.Forms.GroupBox()
        Me.gb_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_elemento1 = New System.Windows.Forms.GroupBox()
        Me.gb_material_aporte = New System.Windows.Forms.GroupBox()
        Me.tlp_configurador_uniones.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_configurador_uniones
        '
        Me.tlp_configurador_uniones.ColumnCount = 20
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_schedule, 16, 5)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_material, 16, 8)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_resumen, 0, 12)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_coladas, 12, 5)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_reducciones, 8, 5)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_diametros, 4, 5)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_rating, 8, 8)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_elementos, 12, 0)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_elemento2, 9, 1)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_uniones, 0, 3)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_elemento1, 6, 1)
        Me.tlp_configurador_uniones.Controls.Add(Me.gb_material_aporte, 4, 1)
        Me.tlp_configurador_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_configurador_uniones.Location = New System.Drawing.Point(0, 0)
        Me.tlp_configurador_uniones.Name = "tlp_configurador_uniones"
        Me.tlp_configurador_uniones.RowCount = 20
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador_uniones.Size = New System.Drawing.Size(1311, 615)
        Me.tlp_configurador_uniones.TabIndex = 0
        '
        'gb_schedule
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_schedule, 4)
        Me.gb_schedule.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_schedule.Location = New System.Drawing.Point(1043, 153)
        Me.gb_schedule.Name = "gb_schedule"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_schedule, 3)
        Me.gb_schedule.Size = New System.Drawing.Size(265, 84)
        Me.gb_schedule.TabIndex = 12
        Me.gb_schedule.TabStop = False
        Me.gb_schedule.Text = "Seleccionar schedule"
        '
        'gb_material
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_material, 4)
        Me.gb_material.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_material.Location = New System.Drawing.Point(1043, 243)
        Me.gb_material.Name = "gb_material"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_material, 4)
        Me.gb_material.Size = New System.Drawing.Size(265, 114)
        Me.gb_material.TabIndex = 11
        Me.gb_material.TabStop = False
        Me.gb_material.Text = "Seleccionar Material"
        '
        'gb_resumen
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_resumen, 20)
        Me.gb_resumen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_resumen.Location = New System.Drawing.Point(3, 363)
        Me.gb_resumen.Name = "gb_resumen"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_resumen, 8)
        Me.gb_resumen.Size = New System.Drawing.Size(1305, 249)
        Me.gb_resumen.TabIndex = 9
        Me.gb_resumen.TabStop = False
        Me.gb_resumen.Text = "Resumen uniones"
        '
        'gb_coladas
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_coladas, 4)
        Me.gb_coladas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_coladas.Location = New System.Drawing.Point(783, 153)
        Me.gb_coladas.Name = "gb_coladas"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_coladas, 7)
        Me.gb_coladas.Size = New System.Drawing.Size(254, 204)
        Me.gb_coladas.TabIndex = 8
        Me.gb_coladas.TabStop = False
        Me.gb_coladas.Text = "Seleccionar coladas"
        '
        'gb_reducciones
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_reducciones, 4)
        Me.gb_reducciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_reducciones.Location = New System.Drawing.Point(523, 153)
        Me.gb_reducciones.Name = "gb_reducciones"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_reducciones, 3)
        Me.gb_reducciones.Size = New System.Drawing.Size(254, 84)
        Me.gb_reducciones.TabIndex = 7
        Me.gb_reducciones.TabStop = False
        Me.gb_reducciones.Text = "Seleccionar reducción"
        '
        'gb_diametros
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_diametros, 4)
        Me.gb_diametros.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_diametros.Location = New System.Drawing.Point(263, 153)
        Me.gb_diametros.Name = "gb_diametros"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_diametros, 7)
        Me.gb_diametros.Size = New System.Drawing.Size(254, 204)
        Me.gb_diametros.TabIndex = 6
        Me.gb_diametros.TabStop = False
        Me.gb_diametros.Text = "Seleccionar Diámetro"
        '
        'gb_rating
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_rating, 4)
        Me.gb_rating.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_rating.Location = New System.Drawing.Point(523, 243)
        Me.gb_rating.Name = "gb_rating"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_rating, 4)
        Me.gb_rating.Size = New System.Drawing.Size(254, 114)
        Me.gb_rating.TabIndex = 5
        Me.gb_rating.TabStop = False
        Me.gb_rating.Text = "Seleccionar Rating"
        '
        'gb_elementos
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_elementos, 8)
        Me.gb_elementos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_elementos.Location = New System.Drawing.Point(783, 3)
        Me.gb_elementos.Name = "gb_elementos"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_elementos, 5)
        Me.gb_elementos.Size = New System.Drawing.Size(525, 144)
        Me.gb_elementos.TabIndex = 4
        Me.gb_elementos.TabStop = False
        Me.gb_elementos.Text = "Seleccionar Elemento"
        '
        'gb_elemento2
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_elemento2, 3)
        Me.gb_elemento2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_elemento2.Location = New System.Drawing.Point(588, 33)
        Me.gb_elemento2.Name = "gb_elemento2"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_elemento2, 3)
        Me.gb_elemento2.Size = New System.Drawing.Size(189, 84)
        Me.gb_elemento2.TabIndex = 3
        Me.gb_elemento2.TabStop = False
        '
        'gb_uniones
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_uniones, 4)
        Me.gb_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones.Location = New System.Drawing.Point(3, 93)
        Me.gb_uniones.Name = "gb_uniones"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_uniones, 9)
        Me.gb_uniones.Size = New System.Drawing.Size(254, 264)
        Me.gb_uniones.TabIndex = 1
        Me.gb_uniones.TabStop = False
        Me.gb_uniones.Text = "Seleccionar Uniones"
        '
        'gb_elemento1
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_elemento1, 3)
        Me.gb_elemento1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_elemento1.Location = New System.Drawing.Point(393, 33)
        Me.gb_elemento1.Name = "gb_elemento1"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_elemento1, 3)
        Me.gb_elemento1.Size = New System.Drawing.Size(189, 84)
        Me.gb_elemento1.TabIndex = 2
        Me.gb_elemento1.TabStop = False
        '
        'gb_material_aporte
        '
        Me.tlp_configurador_uniones.SetColumnSpan(Me.gb_material_aporte, 2)
        Me.gb_material_aporte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_material_aporte.Location = New System.Drawing.Point(263, 33)
        Me.gb_material_aporte.Name = "gb_material_aporte"
        Me.tlp_configurador_uniones.SetRowSpan(Me.gb_material_aporte, 4)
        Me.gb_material_aporte.Size = New System.Drawing.Size(124, 114)
        Me.gb_material_aporte.TabIndex = 10
        Me.gb_material_aporte.TabStop = False
        Me.gb_material_aporte.Text = "Material Aporte"
        '
        'Configurador_uniones
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1311, 615)
        Me.Controls.Add(Me.tlp_configurador_uniones)
        Me.Name = "Configurador_uniones"
        Me.Text = "Configurador_uniones"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_configurador_uniones.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_configurador_uniones As TableLayoutPanel
    Friend WithEvents gb_uniones As GroupBox
    Friend WithEvents gb_elemento1 As GroupBox
    Friend WithEvents gb_reducciones As GroupBox
    Friend WithEvents gb_diametros As GroupBox
    Friend WithEvents gb_rating As GroupBox
    Friend WithEvents gb_elementos As GroupBox
    Friend WithEvents gb_elemento2 As GroupBox
    Friend WithEvents gb_resumen As GroupBox
    Friend WithEvents gb_coladas As GroupBox
    Friend WithEvents gb_material_aporte As GroupBox
    Friend WithEvents gb_schedule As GroupBox
    Friend WithEvents gb_material As GroupBox
End Class
