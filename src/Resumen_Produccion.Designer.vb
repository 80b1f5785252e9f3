<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Resumen_Produccion
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tlp_resumen_produccion = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_tipos_equipos = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_contrato = New System.Windows.Forms.GroupBox()
        Me.gb_zonas = New System.Windows.Forms.GroupBox()
        Me.gb_asuntos = New System.Windows.Forms.GroupBox()
        Me.gb_funciones = New System.Windows.Forms.GroupBox()
        Me.tlp_resumen_produccion.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_resumen_produccion
        '
        Me.tlp_resumen_produccion.ColumnCount = 10
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.Controls.Add(Me.gb_asuntos, 0, 0)
        Me.tlp_resumen_produccion.Controls.Add(Me.gb_tipos_equipos, 6, 0)
        Me.tlp_resumen_produccion.Controls.Add(Me.gb_unidad_contrato, 2, 0)
        Me.tlp_resumen_produccion.Controls.Add(Me.gb_zonas, 4, 0)
        Me.tlp_resumen_produccion.Controls.Add(Me.gb_funciones, 9, 0)
        Me.tlp_resumen_produccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_resumen_produccion.Location = New System.Drawing.Point(0, 0)
        Me.tlp_resumen_produccion.Name = "tlp_resumen_produccion"
        Me.tlp_resumen_produccion.RowCount = 10
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_resumen_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_resumen_produccion.Size = New System.Drawing.Size(1466, 626)
        Me.tlp_resumen_produccion.TabIndex = 2
        '
        'gb_tipos_equipos
        '
        Me.tlp_resumen_produccion.SetColumnSpan(Me.gb_tipos_equipos, 3)
        Me.gb_tipos_equipos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_equipos.Location = New System.Drawing.Point(879, 3)
        Me.gb_tipos_equipos.Name = "gb_tipos_equipos"
        Me.tlp_resumen_produccion.SetRowSpan(Me.gb_tipos_equipos, 3)
        Me.gb_tipos_equipos.Size = New System.Drawing.Size(432, 180)
        Me.gb_tipos_equipos.TabIndex = 10
        Me.gb_tipos_equipos.TabStop = False
        Me.gb_tipos_equipos.Text = "Tipos de Equipo"
        '
        'gb_unidad_contrato
        '
        Me.tlp_resumen_produccion.SetColumnSpan(Me.gb_unidad_contrato, 2)
        Me.gb_unidad_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_contrato.Location = New System.Drawing.Point(295, 3)
        Me.gb_unidad_contrato.Name = "gb_unidad_contrato"
        Me.tlp_resumen_produccion.SetRowSpan(Me.gb_unidad_contrato, 3)
        Me.gb_unidad_contrato.Size = New System.Drawing.Size(286, 180)
        Me.gb_unidad_contrato.TabIndex = 9
        Me.gb_unidad_contrato.TabStop = False
        Me.gb_unidad_contrato.Text = "Unidades del Contrato"
        '
        'gb_zonas
        '
        Me.tlp_resumen_produccion.SetColumnSpan(Me.gb_zonas, 2)
        Me.gb_zonas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_zonas.Location = New System.Drawing.Point(587, 3)
        Me.gb_zonas.Name = "gb_zonas"
        Me.tlp_resumen_produccion.SetRowSpan(Me.gb_zonas, 3)
        Me.gb_zonas.Size = New System.Drawing.Size(286, 180)
        Me.gb_zonas.TabIndex = 11
        Me.gb_zonas.TabStop = False
        Me.gb_zonas.Text = "Zonas"
        '
        'gb_asuntos
        '
        Me.tlp_resumen_produccion.SetColumnSpan(Me.gb_asuntos, 2)
        Me.gb_asuntos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_asuntos.Location = New System.Drawing.Point(3, 3)
        Me.gb_asuntos.Name = "gb_asuntos"
        Me.tlp_resumen_produccion.SetRowSpan(Me.gb_asuntos, 3)
        Me.gb_asuntos.Size = New System.Drawing.Size(286, 180)
        Me.gb_asuntos.TabIndex = 12
        Me.gb_asuntos.TabStop = False
        Me.gb_asuntos.Text = "Asuntos"
        '
        'gb_funciones
        '
        Me.gb_funciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_funciones.Location = New System.Drawing.Point(1317, 3)
        Me.gb_funciones.Name = "gb_funciones"
        Me.tlp_resumen_produccion.SetRowSpan(Me.gb_funciones, 3)
        Me.gb_funciones.Size = New System.Drawing.Size(146, 180)
        Me.gb_funciones.TabIndex = 13
        Me.gb_funciones.TabStop = False
        Me.gb_funciones.Text = "Funciones"
        '
        'Resumen_Produccion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1466, 626)
        Me.Controls.Add(Me.tlp_resumen_produccion)
        Me.Name = "Resumen_Produccion"
        Me.Text = "Resumen_Produccion"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_resumen_produccion.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_resumen_produccion As TableLayoutPanel
    Friend WithEvents gb_tipos_equipos As GroupBox
    Friend WithEvents gb_unidad_contrato As GroupBox
    Friend WithEvents gb_zonas As GroupBox
    Friend WithEvents gb_asuntos As GroupBox
    Friend WithEvents gb_funciones As GroupBox
End Class
