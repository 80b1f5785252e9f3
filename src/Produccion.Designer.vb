<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Produccion
    Inherits System.Windows.Forms.Form

    'Form invalida a Dispose para limpiar la lista de componentes.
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
        Me.tlp_produccion = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_tipos_union = New System.Windows.Forms.GroupBox()
        Me.gb_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_isometrico = New System.Windows.Forms.GroupBox()
        Me.tlp_gestion_fabricacion = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_planing = New System.Windows.Forms.GroupBox()
        Me.tlp_planing = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_orden_fabricacion = New System.Windows.Forms.GroupBox()
        Me.gb_montaje = New System.Windows.Forms.GroupBox()
        Me.gb_fabricacion = New System.Windows.Forms.GroupBox()
        Me.tlp_funciones_orden_fabricacion = New System.Windows.Forms.TableLayoutPanel()
        Me.Button6 = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.bt_marcar_of = New System.Windows.Forms.Button()
        Me.ckb_activar_orden_fabricacion = New System.Windows.Forms.CheckBox()
        Me.bt_fabricar = New System.Windows.Forms.Button()
        Me.gb_soldador = New System.Windows.Forms.GroupBox()
        Me.gb_montador = New System.Windows.Forms.GroupBox()
        Me.tlp_gestion_mixta = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_materiales = New System.Windows.Forms.GroupBox()
        Me.gb_coladas = New System.Windows.Forms.GroupBox()
        Me.gb_material_aporte = New System.Windows.Forms.GroupBox()
        Me.gb_procedimientos = New System.Windows.Forms.GroupBox()
        Me.BackgroundWorker_uniones = New System.ComponentModel.BackgroundWorker()
        Me.tlp_produccion.SuspendLayout()
        Me.tlp_gestion_fabricacion.SuspendLayout()
        Me.gb_planing.SuspendLayout()
        Me.tlp_planing.SuspendLayout()
        Me.tlp_funciones_orden_fabricacion.SuspendLayout()
        Me.tlp_gestion_mixta.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_produccion
        '
        Me.tlp_produccion.ColumnCount = 5
        Me.tlp_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_produccion.Controls.Add(Me.gb_tipos_union, 0, 1)
        Me.tlp_produccion.Controls.Add(Me.gb_uniones, 0, 2)
        Me.tlp_produccion.Controls.Add(Me.gb_isometrico, 0, 0)
        Me.tlp_produccion.Controls.Add(Me.tlp_gestion_fabricacion, 1, 1)
        Me.tlp_produccion.Controls.Add(Me.tlp_gestion_mixta, 1, 0)
        Me.tlp_produccion.Controls.Add(Me.gb_planing, 1, 2)
        Me.tlp_produccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_produccion.Location = New System.Drawing.Point(0, 0)
        Me.tlp_produccion.Name = "tlp_produccion"
        Me.tlp_produccion.RowCount = 4
        Me.tlp_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion.Size = New System.Drawing.Size(1546, 747)
        Me.tlp_produccion.TabIndex = 4
        '
        'gb_tipos_union
        '
        Me.gb_tipos_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_union.Location = New System.Drawing.Point(3, 184)
        Me.gb_tipos_union.Name = "gb_tipos_union"
        Me.gb_tipos_union.Size = New System.Drawing.Size(303, 175)
        Me.gb_tipos_union.TabIndex = 7
        Me.gb_tipos_union.TabStop = False
        Me.gb_tipos_union.Text = "Seleccionar Tipo Union"
        '
        'gb_uniones
        '
        Me.gb_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones.Location = New System.Drawing.Point(3, 365)
        Me.gb_uniones.Name = "gb_uniones"
        Me.tlp_produccion.SetRowSpan(Me.gb_uniones, 2)
        Me.gb_uniones.Size = New System.Drawing.Size(303, 356)
        Me.gb_uniones.TabIndex = 5
        Me.gb_uniones.TabStop = False
        Me.gb_uniones.Text = "Seleccionar Uniones"
        '
        'gb_isometrico
        '
        Me.gb_isometrico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_isometrico.Location = New System.Drawing.Point(3, 3)
        Me.gb_isometrico.Name = "gb_isometrico"
        Me.gb_isometrico.Size = New System.Drawing.Size(303, 175)
        Me.gb_isometrico.TabIndex = 0
        Me.gb_isometrico.TabStop = False
        Me.gb_isometrico.Text = "Seleccionar Isométrico"
        '
        'tlp_gestion_fabricacion
        '
        Me.tlp_gestion_fabricacion.ColumnCount = 2
        Me.tlp_produccion.SetColumnSpan(Me.tlp_gestion_fabricacion, 2)
        Me.tlp_gestion_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_gestion_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_gestion_fabricacion.Controls.Add(Me.gb_soldador, 1, 0)
        Me.tlp_gestion_fabricacion.Controls.Add(Me.gb_montador, 0, 0)
        Me.tlp_gestion_fabricacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_gestion_fabricacion.Location = New System.Drawing.Point(312, 184)
        Me.tlp_gestion_fabricacion.Name = "tlp_gestion_fabricacion"
        Me.tlp_gestion_fabricacion.RowCount = 1
        Me.tlp_gestion_fabricacion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_gestion_fabricacion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_gestion_fabricacion.Size = New System.Drawing.Size(612, 175)
        Me.tlp_gestion_fabricacion.TabIndex = 8
        '
        'gb_planing
        '
        Me.tlp_produccion.SetColumnSpan(Me.gb_planing, 4)
        Me.gb_planing.Controls.Add(Me.tlp_planing)
        Me.gb_planing.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_planing.Location = New System.Drawing.Point(312, 365)
        Me.gb_planing.Name = "gb_planing"
        Me.tlp_produccion.SetRowSpan(Me.gb_planing, 3)
        Me.gb_planing.Size = New System.Drawing.Size(1231, 379)
        Me.gb_planing.TabIndex = 7
        Me.gb_planing.TabStop = False
        Me.gb_planing.Text = "Ordenes de Fabricación y Planing"
        '
        'tlp_planing
        '
        Me.tlp_planing.ColumnCount = 4
        Me.tlp_planing.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_planing.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_planing.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_planing.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_planing.Controls.Add(Me.gb_orden_fabricacion, 0, 1)
        Me.tlp_planing.Controls.Add(Me.gb_montaje, 1, 1)
        Me.tlp_planing.Controls.Add(Me.gb_fabricacion, 1, 2)
        Me.tlp_planing.Controls.Add(Me.tlp_funciones_orden_fabricacion, 0, 0)
        Me.tlp_planing.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_planing.Location = New System.Drawing.Point(3, 16)
        Me.tlp_planing.Name = "tlp_planing"
        Me.tlp_planing.RowCount = 4
        Me.tlp_planing.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tlp_planing.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 17.5!))
        Me.tlp_planing.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 17.5!))
        Me.tlp_planing.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
        Me.tlp_planing.Size = New System.Drawing.Size(1225, 360)
        Me.tlp_planing.TabIndex = 0
        '
        'gb_orden_fabricacion
        '
        Me.gb_orden_fabricacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_orden_fabricacion.Enabled = False
        Me.gb_orden_fabricacion.Location = New System.Drawing.Point(3, 33)
        Me.gb_orden_fabricacion.Name = "gb_orden_fabricacion"
        Me.tlp_planing.SetRowSpan(Me.gb_orden_fabricacion, 2)
        Me.gb_orden_fabricacion.Size = New System.Drawing.Size(300, 108)
        Me.gb_orden_fabricacion.TabIndex = 0
        Me.gb_orden_fabricacion.TabStop = False
        Me.gb_orden_fabricacion.Text = "O. Fabricación"
        '
        'gb_montaje
        '
        Me.gb_montaje.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_montaje.Enabled = False
        Me.gb_montaje.Location = New System.Drawing.Point(309, 33)
        Me.gb_montaje.Name = "gb_montaje"
        Me.gb_montaje.Size = New System.Drawing.Size(300, 51)
        Me.gb_montaje.TabIndex = 1
        Me.gb_montaje.TabStop = False
        Me.gb_montaje.Text = "Montaje"
        '
        'gb_fabricacion
        '
        Me.gb_fabricacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_fabricacion.Enabled = False
        Me.gb_fabricacion.Location = New System.Drawing.Point(309, 90)
        Me.gb_fabricacion.Name = "gb_fabricacion"
        Me.gb_fabricacion.Size = New System.Drawing.Size(300, 51)
        Me.gb_fabricacion.TabIndex = 2
        Me.gb_fabricacion.TabStop = False
        Me.gb_fabricacion.Text = "Fabricación"
        '
        'tlp_funciones_orden_fabricacion
        '
        Me.tlp_funciones_orden_fabricacion.ColumnCount = 7
        Me.tlp_planing.SetColumnSpan(Me.tlp_funciones_orden_fabricacion, 2)
        Me.tlp_funciones_orden_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 28.0!))
        Me.tlp_funciones_orden_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.0!))
        Me.tlp_funciones_orden_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.0!))
        Me.tlp_funciones_orden_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.0!))
        Me.tlp_funciones_orden_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.0!))
        Me.tlp_funciones_orden_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.0!))
        Me.tlp_funciones_orden_fabricacion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.0!))
        Me.tlp_funciones_orden_fabricacion.Controls.Add(Me.Button6, 6, 0)
        Me.tlp_funciones_orden_fabricacion.Controls.Add(Me.Button5, 5, 0)
        Me.tlp_funciones_orden_fabricacion.Controls.Add(Me.Button4, 4, 0)
        Me.tlp_funciones_orden_fabricacion.Controls.Add(Me.Button3, 3, 0)
        Me.tlp_funciones_orden_fabricacion.Controls.Add(Me.bt_marcar_of, 2, 0)
        Me.tlp_funciones_orden_fabricacion.Controls.Add(Me.ckb_activar_orden_fabricacion, 0, 0)
        Me.tlp_funciones_orden_fabricacion.Controls.Add(Me.bt_fabricar, 1, 0)
        Me.tlp_funciones_orden_fabricacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_funciones_orden_fabricacion.Location = New System.Drawing.Point(0, 0)
        Me.tlp_funciones_orden_fabricacion.Margin = New System.Windows.Forms.Padding(0)
        Me.tlp_funciones_orden_fabricacion.Name = "tlp_funciones_orden_fabricacion"
        Me.tlp_funciones_orden_fabricacion.RowCount = 1
        Me.tlp_funciones_orden_fabricacion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_funciones_orden_fabricacion.Size = New System.Drawing.Size(612, 30)
        Me.tlp_funciones_orden_fabricacion.TabIndex = 3
        '
        'Button6
        '
        Me.Button6.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button6.Enabled = False
        Me.Button6.Location = New System.Drawing.Point(539, 3)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(70, 24)
        Me.Button6.TabIndex = 9
        Me.Button6.Text = "Button6"
        Me.Button6.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button5.Enabled = False
        Me.Button5.Location = New System.Drawing.Point(466, 3)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(67, 24)
        Me.Button5.TabIndex = 8
        Me.Button5.Text = "Button5"
        Me.Button5.UseVisualStyleBackColor = True
        '
        'Button4
        '
        Me.Button4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button4.Enabled = False
        Me.Button4.Location = New System.Drawing.Point(393, 3)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(67, 24)
        Me.Button4.TabIndex = 7
        Me.Button4.Text = "Button4"
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Button3.Enabled = False
        Me.Button3.Location = New System.Drawing.Point(320, 3)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(67, 24)
        Me.Button3.TabIndex = 6
        Me.Button3.Text = "Button3"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'bt_marcar_of
        '
        Me.bt_marcar_of.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_marcar_of.Enabled = False
        Me.bt_marcar_of.Location = New System.Drawing.Point(247, 3)
        Me.bt_marcar_of.Name = "bt_marcar_of"
        Me.bt_marcar_of.Size = New System.Drawing.Size(67, 24)
        Me.bt_marcar_of.TabIndex = 5
        Me.bt_marcar_of.Text = "Marcar O.F."
        Me.bt_marcar_of.UseVisualStyleBackColor = True
        '
        'ckb_activar_orden_fabricacion
        '
        Me.ckb_activar_orden_fabricacion.AutoSize = True
        Me.ckb_activar_orden_fabricacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ckb_activar_orden_fabricacion.Location = New System.Drawing.Point(3, 3)
        Me.ckb_activar_orden_fabricacion.Name = "ckb_activar_orden_fabricacion"
        Me.ckb_activar_orden_fabricacion.Size = New System.Drawing.Size(165, 24)
        Me.ckb_activar_orden_fabricacion.TabIndex = 3
        Me.ckb_activar_orden_fabricacion.Text = "Activar Orden de Fabricacón"
        Me.ckb_activar_orden_fabricacion.UseVisualStyleBackColor = True
        '
        'bt_fabricar
        '
        Me.bt_fabricar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_fabricar.Enabled = False
        Me.bt_fabricar.Location = New System.Drawing.Point(174, 3)
        Me.bt_fabricar.Name = "bt_fabricar"
        Me.bt_fabricar.Size = New System.Drawing.Size(67, 24)
        Me.bt_fabricar.TabIndex = 4
        Me.bt_fabricar.Text = "Fabricar"
        Me.bt_fabricar.UseVisualStyleBackColor = True
        '
        'gb_soldador
        '
        Me.gb_soldador.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_soldador.Location = New System.Drawing.Point(309, 3)
        Me.gb_soldador.Name = "gb_soldador"
        Me.gb_soldador.Size = New System.Drawing.Size(300, 169)
        Me.gb_soldador.TabIndex = 6
        Me.gb_soldador.TabStop = False
        Me.gb_soldador.Text = "Soldadores"
        '
        'gb_montador
        '
        Me.gb_montador.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_montador.Location = New System.Drawing.Point(3, 3)
        Me.gb_montador.Name = "gb_montador"
        Me.gb_montador.Size = New System.Drawing.Size(300, 169)
        Me.gb_montador.TabIndex = 3
        Me.gb_montador.TabStop = False
        Me.gb_montador.Text = "Montadores"
        '
        'tlp_gestion_mixta
        '
        Me.tlp_gestion_mixta.ColumnCount = 2
        Me.tlp_produccion.SetColumnSpan(Me.tlp_gestion_mixta, 2)
        Me.tlp_gestion_mixta.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_gestion_mixta.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_gestion_mixta.Controls.Add(Me.gb_materiales, 0, 0)
        Me.tlp_gestion_mixta.Controls.Add(Me.gb_coladas, 1, 0)
        Me.tlp_gestion_mixta.Controls.Add(Me.gb_material_aporte, 1, 1)
        Me.tlp_gestion_mixta.Controls.Add(Me.gb_procedimientos, 0, 1)
        Me.tlp_gestion_mixta.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_gestion_mixta.Location = New System.Drawing.Point(312, 3)
        Me.tlp_gestion_mixta.Name = "tlp_gestion_mixta"
        Me.tlp_gestion_mixta.RowCount = 2
        Me.tlp_gestion_mixta.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_gestion_mixta.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_gestion_mixta.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_gestion_mixta.Size = New System.Drawing.Size(612, 175)
        Me.tlp_gestion_mixta.TabIndex = 9
        '
        'gb_materiales
        '
        Me.gb_materiales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_materiales.Location = New System.Drawing.Point(3, 3)
        Me.gb_materiales.Name = "gb_materiales"
        Me.gb_materiales.Size = New System.Drawing.Size(300, 81)
        Me.gb_materiales.TabIndex = 9
        Me.gb_materiales.TabStop = False
        Me.gb_materiales.Text = "Materiales Unión"
        '
        'gb_coladas
        '
        Me.gb_coladas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_coladas.Location = New System.Drawing.Point(309, 3)
        Me.gb_coladas.Name = "gb_coladas"
        Me.gb_coladas.Size = New System.Drawing.Size(300, 81)
        Me.gb_coladas.TabIndex = 8
        Me.gb_coladas.TabStop = False
        Me.gb_coladas.Text = "Coladas"
        '
        'gb_material_aporte
        '
        Me.gb_material_aporte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_material_aporte.Location = New System.Drawing.Point(309, 90)
        Me.gb_material_aporte.Name = "gb_material_aporte"
        Me.gb_material_aporte.Size = New System.Drawing.Size(300, 82)
        Me.gb_material_aporte.TabIndex = 3
        Me.gb_material_aporte.TabStop = False
        Me.gb_material_aporte.Text = "Material de aporte"
        '
        'gb_procedimientos
        '
        Me.gb_procedimientos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_procedimientos.Location = New System.Drawing.Point(3, 90)
        Me.gb_procedimientos.Name = "gb_procedimientos"
        Me.gb_procedimientos.Size = New System.Drawing.Size(300, 82)
        Me.gb_procedimientos.TabIndex = 2
        Me.gb_procedimientos.TabStop = False
        Me.gb_procedimientos.Text = "Procedimiento de soldadura"
        '
        'BackgroundWorker_uniones
        '
        '
        'Produccion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1546, 747)
        Me.Controls.Add(Me.tlp_produccion)
        Me.Name = "Produccion"
        Me.Text = "Produccion"
        Me.tlp_produccion.ResumeLayout(False)
        Me.tlp_gestion_fabricacion.ResumeLayout(False)
        Me.gb_planing.ResumeLayout(False)
        Me.tlp_planing.ResumeLayout(False)
        Me.tlp_funciones_orden_fabricacion.ResumeLayout(False)
        Me.tlp_funciones_orden_fabricacion.PerformLayout()
        Me.tlp_gestion_mixta.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_produccion As TableLayoutPanel
    Friend WithEvents gb_tipos_union As GroupBox
    Friend WithEvents gb_soldador As GroupBox
    Friend WithEvents gb_uniones As GroupBox
    Friend WithEvents gb_montador As GroupBox
    Friend WithEvents gb_isometrico As GroupBox
    Friend WithEvents tlp_gestion_fabricacion As TableLayoutPanel
    Friend WithEvents BackgroundWorker_uniones As ComponentModel.BackgroundWorker
    Friend WithEvents tlp_gestion_mixta As TableLayoutPanel
    Friend WithEvents gb_material_aporte As GroupBox
    Friend WithEvents gb_procedimientos As GroupBox
    Friend WithEvents gb_materiales As GroupBox
    Friend WithEvents gb_coladas As GroupBox
    Friend WithEvents gb_planing As GroupBox
    Friend WithEvents tlp_planing As TableLayoutPanel
    Friend WithEvents gb_orden_fabricacion As GroupBox
    Friend WithEvents gb_montaje As GroupBox
    Friend WithEvents gb_fabricacion As GroupBox
    Friend WithEvents ckb_activar_orden_fabricacion As CheckBox
    Friend WithEvents tlp_funciones_orden_fabricacion As TableLayoutPanel
    Friend WithEvents Button6 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents bt_marcar_of As Button
    Friend WithEvents bt_fabricar As Button
End Class
