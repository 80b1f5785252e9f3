<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Configurar_ot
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
        Me.tlp_configurar_ot = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_documentacion = New System.Windows.Forms.GroupBox()
        Me.gb_datos_economicos = New System.Windows.Forms.GroupBox()
        Me.gb_tnp = New System.Windows.Forms.GroupBox()
        Me.gb_datos_requeridos = New System.Windows.Forms.GroupBox()
        Me.gb_fechas_ot = New System.Windows.Forms.GroupBox()
        Me.gb_ot = New System.Windows.Forms.GroupBox()
        Me.tlp_configurar_ot.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_configurar_ot
        '
        Me.tlp_configurar_ot.ColumnCount = 25
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 4.0!))
        Me.tlp_configurar_ot.Controls.Add(Me.gb_documentacion, 19, 0)
        Me.tlp_configurar_ot.Controls.Add(Me.gb_datos_economicos, 14, 1)
        Me.tlp_configurar_ot.Controls.Add(Me.gb_tnp, 14, 0)
        Me.tlp_configurar_ot.Controls.Add(Me.gb_datos_requeridos, 6, 0)
        Me.tlp_configurar_ot.Controls.Add(Me.gb_fechas_ot, 3, 0)
        Me.tlp_configurar_ot.Controls.Add(Me.gb_ot, 0, 0)
        Me.tlp_configurar_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_configurar_ot.Location = New System.Drawing.Point(0, 0)
        Me.tlp_configurar_ot.Name = "tlp_configurar_ot"
        Me.tlp_configurar_ot.RowCount = 15
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.843135!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.843136!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 7.843136!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.372548!))
        Me.tlp_configurar_ot.Size = New System.Drawing.Size(1235, 572)
        Me.tlp_configurar_ot.TabIndex = 0
        '
        'gb_documentacion
        '
        Me.tlp_configurar_ot.SetColumnSpan(Me.gb_documentacion, 6)
        Me.gb_documentacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_documentacion.Location = New System.Drawing.Point(934, 3)
        Me.gb_documentacion.Name = "gb_documentacion"
        Me.tlp_configurar_ot.SetRowSpan(Me.gb_documentacion, 3)
        Me.gb_documentacion.Size = New System.Drawing.Size(298, 108)
        Me.gb_documentacion.TabIndex = 5
        Me.gb_documentacion.TabStop = False
        Me.gb_documentacion.Text = "Documentos Adjuntos"
        '
        'gb_datos_economicos
        '
        Me.tlp_configurar_ot.SetColumnSpan(Me.gb_datos_economicos, 5)
        Me.gb_datos_economicos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_economicos.Location = New System.Drawing.Point(689, 41)
        Me.gb_datos_economicos.Name = "gb_datos_economicos"
        Me.tlp_configurar_ot.SetRowSpan(Me.gb_datos_economicos, 2)
        Me.gb_datos_economicos.Size = New System.Drawing.Size(239, 70)
        Me.gb_datos_economicos.TabIndex = 4
        Me.gb_datos_economicos.TabStop = False
        Me.gb_datos_economicos.Text = "Datos Economicos"
        '
        'gb_tnp
        '
        Me.tlp_configurar_ot.SetColumnSpan(Me.gb_tnp, 5)
        Me.gb_tnp.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tnp.Location = New System.Drawing.Point(689, 3)
        Me.gb_tnp.Name = "gb_tnp"
        Me.gb_tnp.Size = New System.Drawing.Size(239, 32)
        Me.gb_tnp.TabIndex = 3
        Me.gb_tnp.TabStop = False
        Me.gb_tnp.Text = "Datos Tnp"
        '
        'gb_datos_requeridos
        '
        Me.tlp_configurar_ot.SetColumnSpan(Me.gb_datos_requeridos, 8)
        Me.gb_datos_requeridos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_requeridos.Location = New System.Drawing.Point(297, 3)
        Me.gb_datos_requeridos.Name = "gb_datos_requeridos"
        Me.tlp_configurar_ot.SetRowSpan(Me.gb_datos_requeridos, 3)
        Me.gb_datos_requeridos.Size = New System.Drawing.Size(386, 108)
        Me.gb_datos_requeridos.TabIndex = 2
        Me.gb_datos_requeridos.TabStop = False
        Me.gb_datos_requeridos.Text = "Datos del cliente Requeridos"
        '
        'gb_fechas_ot
        '
        Me.tlp_configurar_ot.SetColumnSpan(Me.gb_fechas_ot, 3)
        Me.gb_fechas_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_fechas_ot.Location = New System.Drawing.Point(150, 3)
        Me.gb_fechas_ot.Name = "gb_fechas_ot"
        Me.tlp_configurar_ot.SetRowSpan(Me.gb_fechas_ot, 3)
        Me.gb_fechas_ot.Size = New System.Drawing.Size(141, 108)
        Me.gb_fechas_ot.TabIndex = 1
        Me.gb_fechas_ot.TabStop = False
        Me.gb_fechas_ot.Text = "Fechas"
        '
        'gb_ot
        '
        Me.tlp_configurar_ot.SetColumnSpan(Me.gb_ot, 3)
        Me.gb_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ot.Location = New System.Drawing.Point(3, 3)
        Me.gb_ot.Name = "gb_ot"
        Me.tlp_configurar_ot.SetRowSpan(Me.gb_ot, 3)
        Me.gb_ot.Size = New System.Drawing.Size(141, 108)
        Me.gb_ot.TabIndex = 0
        Me.gb_ot.TabStop = False
        Me.gb_ot.Text = "Orden de Trabajo"
        '
        'Configurar_ot
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1235, 572)
        Me.Controls.Add(Me.tlp_configurar_ot)
        Me.Name = "Configurar_ot"
        Me.Text = "Configurar_ot"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_configurar_ot.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_configurar_ot As TableLayoutPanel
    Friend WithEvents gb_datos_requeridos As GroupBox
    Friend WithEvents gb_fechas_ot As GroupBox
    Friend WithEvents gb_ot As GroupBox
    Friend WithEvents gb_tnp As GroupBox
    Friend WithEvents gb_datos_economicos As GroupBox
    Friend WithEvents gb_documentacion As GroupBox
End Class
