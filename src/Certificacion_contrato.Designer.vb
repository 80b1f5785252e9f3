<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Certificacion_contrato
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
        Me.tlp_certificacion_contrato = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_resumen_avances_certificacion = New System.Windows.Forms.GroupBox()
        Me.gb_acciones = New System.Windows.Forms.GroupBox()
        Me.gb_selector = New System.Windows.Forms.GroupBox()
        Me.gb_datos_certificacion = New System.Windows.Forms.GroupBox()
        Me.gb_desglose_contrato = New System.Windows.Forms.GroupBox()
        Me.gb_importes = New System.Windows.Forms.GroupBox()
        Me.gb_desglose = New System.Windows.Forms.GroupBox()
        Me.gb_clasificar_unidades = New System.Windows.Forms.GroupBox()
        Me.gb_lineas_certificacion = New System.Windows.Forms.GroupBox()
        Me.gb_total_asunto = New System.Windows.Forms.GroupBox()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.gb_lineas_revision_n_1 = New System.Windows.Forms.GroupBox()
        Me.tlp_certificacion_contrato.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_certificacion_contrato
        '
        Me.tlp_certificacion_contrato.ColumnCount = 20
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_lineas_revision_n_1, 10, 14)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_resumen_avances_certificacion, 11, 2)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_acciones, 2, 0)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_selector, 9, 0)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_datos_certificacion, 0, 0)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_desglose_contrato, 0, 3)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_importes, 0, 7)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_desglose, 3, 7)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_clasificar_unidades, 5, 0)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_lineas_certificacion, 0, 14)
        Me.tlp_certificacion_contrato.Controls.Add(Me.gb_total_asunto, 11, 0)
        Me.tlp_certificacion_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_certificacion_contrato.Location = New System.Drawing.Point(0, 0)
        Me.tlp_certificacion_contrato.Name = "tlp_certificacion_contrato"
        Me.tlp_certificacion_contrato.RowCount = 20
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certificacion_contrato.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_certificacion_contrato.Size = New System.Drawing.Size(1409, 617)
        Me.tlp_certificacion_contrato.TabIndex = 1
        '
        'gb_resumen_avances_certificacion
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_resumen_avances_certificacion, 9)
        Me.gb_resumen_avances_certificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_resumen_avances_certificacion.Location = New System.Drawing.Point(770, 60)
        Me.gb_resumen_avances_certificacion.Margin = New System.Windows.Forms.Padding(0)
        Me.gb_resumen_avances_certificacion.Name = "gb_resumen_avances_certificacion"
        Me.gb_resumen_avances_certificacion.Padding = New System.Windows.Forms.Padding(0)
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_resumen_avances_certificacion, 5)
        Me.gb_resumen_avances_certificacion.Size = New System.Drawing.Size(639, 150)
        Me.gb_resumen_avances_certificacion.TabIndex = 9
        Me.gb_resumen_avances_certificacion.TabStop = False
        '
        'gb_acciones
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_acciones, 3)
        Me.gb_acciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_acciones.Location = New System.Drawing.Point(143, 3)
        Me.gb_acciones.Name = "gb_acciones"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_acciones, 3)
        Me.gb_acciones.Size = New System.Drawing.Size(204, 84)
        Me.gb_acciones.TabIndex = 8
        Me.gb_acciones.TabStop = False
        Me.gb_acciones.Text = "Acciones"
        '
        'gb_selector
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_selector, 2)
        Me.gb_selector.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_selector.Location = New System.Drawing.Point(633, 3)
        Me.gb_selector.Name = "gb_selector"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_selector, 3)
        Me.gb_selector.Size = New System.Drawing.Size(134, 84)
        Me.gb_selector.TabIndex = 7
        Me.gb_selector.TabStop = False
        Me.gb_selector.Text = "Seleccionar"
        '
        'gb_datos_certificacion
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_datos_certificacion, 2)
        Me.gb_datos_certificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_certificacion.Location = New System.Drawing.Point(3, 3)
        Me.gb_datos_certificacion.Name = "gb_datos_certificacion"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_datos_certificacion, 3)
        Me.gb_datos_certificacion.Size = New System.Drawing.Size(134, 84)
        Me.gb_datos_certificacion.TabIndex = 0
        Me.gb_datos_certificacion.TabStop = False
        Me.gb_datos_certificacion.Text = "Datos Certificación"
        '
        'gb_desglose_contrato
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_desglose_contrato, 11)
        Me.gb_desglose_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_desglose_contrato.Location = New System.Drawing.Point(3, 93)
        Me.gb_desglose_contrato.Name = "gb_desglose_contrato"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_desglose_contrato, 4)
        Me.gb_desglose_contrato.Size = New System.Drawing.Size(764, 114)
        Me.gb_desglose_contrato.TabIndex = 1
        Me.gb_desglose_contrato.TabStop = False
        Me.gb_desglose_contrato.Text = "Desglose Contrato"
        '
        'gb_importes
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_importes, 3)
        Me.gb_importes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_importes.Location = New System.Drawing.Point(3, 213)
        Me.gb_importes.Name = "gb_importes"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_importes, 7)
        Me.gb_importes.Size = New System.Drawing.Size(204, 204)
        Me.gb_importes.TabIndex = 2
        Me.gb_importes.TabStop = False
        Me.gb_importes.Text = "Importes Certificación"
        '
        'gb_desglose
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_desglose, 17)
        Me.gb_desglose.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_desglose.Location = New System.Drawing.Point(213, 213)
        Me.gb_desglose.Name = "gb_desglose"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_desglose, 7)
        Me.gb_desglose.Size = New System.Drawing.Size(1193, 204)
        Me.gb_desglose.TabIndex = 3
        Me.gb_desglose.TabStop = False
        Me.gb_desglose.Text = "Desglose Preciario (PA)"
        '
        'gb_clasificar_unidades
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_clasificar_unidades, 4)
        Me.gb_clasificar_unidades.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_clasificar_unidades.Location = New System.Drawing.Point(353, 3)
        Me.gb_clasificar_unidades.Name = "gb_clasificar_unidades"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_clasificar_unidades, 3)
        Me.gb_clasificar_unidades.Size = New System.Drawing.Size(274, 84)
        Me.gb_clasificar_unidades.TabIndex = 4
        Me.gb_clasificar_unidades.TabStop = False
        Me.gb_clasificar_unidades.Text = "Clasificar Unidades"
        '
        'gb_lineas_certificacion
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_lineas_certificacion, 10)
        Me.gb_lineas_certificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_lineas_certificacion.Location = New System.Drawing.Point(3, 423)
        Me.gb_lineas_certificacion.Name = "gb_lineas_certificacion"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_lineas_certificacion, 6)
        Me.gb_lineas_certificacion.Size = New System.Drawing.Size(694, 191)
        Me.gb_lineas_certificacion.TabIndex = 5
        Me.gb_lineas_certificacion.TabStop = False
        Me.gb_lineas_certificacion.Text = "Lineas de Certificación n "
        '
        'gb_total_asunto
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_total_asunto, 9)
        Me.gb_total_asunto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_total_asunto.Location = New System.Drawing.Point(773, 3)
        Me.gb_total_asunto.Name = "gb_total_asunto"
        Me.gb_total_asunto.Padding = New System.Windows.Forms.Padding(0)
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_total_asunto, 2)
        Me.gb_total_asunto.Size = New System.Drawing.Size(633, 54)
        Me.gb_total_asunto.TabIndex = 10
        Me.gb_total_asunto.TabStop = False
        Me.gb_total_asunto.Text = "Total Asunto"
        '
        'gb_lineas_revision_n_1
        '
        Me.tlp_certificacion_contrato.SetColumnSpan(Me.gb_lineas_revision_n_1, 10)
        Me.gb_lineas_revision_n_1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_lineas_revision_n_1.Location = New System.Drawing.Point(703, 423)
        Me.gb_lineas_revision_n_1.Name = "gb_lineas_revision_n_1"
        Me.tlp_certificacion_contrato.SetRowSpan(Me.gb_lineas_revision_n_1, 6)
        Me.gb_lineas_revision_n_1.Size = New System.Drawing.Size(703, 191)
        Me.gb_lineas_revision_n_1.TabIndex = 11
        Me.gb_lineas_revision_n_1.TabStop = False
        Me.gb_lineas_revision_n_1.Text = "Lineas de Certificación n - 1"
        '
        'Certificacion_contrato
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1409, 617)
        Me.Controls.Add(Me.tlp_certificacion_contrato)
        Me.Name = "Certificacion_contrato"
        Me.Text = "Certificacion_contrato"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_certificacion_contrato.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_certificacion_contrato As TableLayoutPanel
    Friend WithEvents gb_importes As GroupBox
    Friend WithEvents gb_desglose_contrato As GroupBox
    Friend WithEvents gb_datos_certificacion As GroupBox
    Friend WithEvents gb_desglose As GroupBox
    Friend WithEvents gb_clasificar_unidades As GroupBox
    Friend WithEvents gb_lineas_certificacion As GroupBox
    Friend WithEvents gb_selector As GroupBox
    Friend WithEvents gb_acciones As GroupBox
    Friend WithEvents gb_resumen_avances_certificacion As GroupBox
    Friend WithEvents gb_total_asunto As GroupBox
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents gb_lineas_revision_n_1 As GroupBox
End Class
