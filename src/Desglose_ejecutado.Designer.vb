<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Desglose_ejecutado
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
        Me.tlp_desglose_ejecutado = New System.Windows.Forms.TableLayoutPanel()
        Me.SuspendLayout()
        '
        'tlp_desglose_ejecutado
        '
        Me.tlp_desglose_ejecutado.ColumnCount = 5
        Me.tlp_desglose_ejecutado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_desglose_ejecutado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_desglose_ejecutado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_desglose_ejecutado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_desglose_ejecutado.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_desglose_ejecutado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_desglose_ejecutado.Location = New System.Drawing.Point(0, 0)
        Me.tlp_desglose_ejecutado.Name = "tlp_desglose_ejecutado"
        Me.tlp_desglose_ejecutado.RowCount = 9
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 11.11111!))
        Me.tlp_desglose_ejecutado.Size = New System.Drawing.Size(1453, 545)
        Me.tlp_desglose_ejecutado.TabIndex = 0
        '
        'Desglose_ejecutado
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1453, 545)
        Me.Controls.Add(Me.tlp_desglose_ejecutado)
        Me.Name = "Desglose_ejecutado"
        Me.Text = "Desglose_ejecutado"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_desglose_ejecutado As TableLayoutPanel
End Class
