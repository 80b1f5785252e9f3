<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Uniones_incompletas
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
        Me.tlp_uniones_incompletas = New System.Windows.Forms.TableLayoutPanel
        Me.bt_actualizar = New System.Windows.Forms.Button
        Me.lb_cuenta_total = New System.Windows.Forms.Label
        Me.tlp_uniones_incompletas.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_uniones_incompletas
        '
        Me.tlp_uniones_incompletas.ColumnCount = 10
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.Controls.Add(Me.bt_actualizar, 0, 0)
        Me.tlp_uniones_incompletas.Controls.Add(Me.lb_cuenta_total, 2, 0)
        Me.tlp_uniones_incompletas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_uniones_incompletas.Location = New System.Drawing.Point(0, 0)
        Me.tlp_uniones_incompletas.Name = "tlp_uniones_incompletas"
        Me.tlp_uniones_incompletas.RowCount = 10
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_incompletas.Size = New System.Drawing.Size(1327, 536)
        Me.tlp_uniones_incompletas.TabIndex = 0
        '
        'bt_actualizar
        '
        Me.bt_actualizar.BackgroundImage = Global.JalnoVio.My.Resources.Resources.actualizar1
        Me.bt_actualizar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_actualizar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_actualizar.Location = New System.Drawing.Point(3, 3)
        Me.bt_actualizar.Name = "bt_actualizar"
        Me.bt_actualizar.Size = New System.Drawing.Size(126, 47)
        Me.bt_actualizar.TabIndex = 1
        Me.bt_actualizar.UseVisualStyleBackColor = True
        '
        'lb_cuenta_total
        '
        Me.lb_cuenta_total.AutoSize = True
        Me.tlp_uniones_incompletas.SetColumnSpan(Me.lb_cuenta_total, 2)
        Me.lb_cuenta_total.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_cuenta_total.Location = New System.Drawing.Point(267, 0)
        Me.lb_cuenta_total.Name = "lb_cuenta_total"
        Me.lb_cuenta_total.Size = New System.Drawing.Size(258, 53)
        Me.lb_cuenta_total.TabIndex = 2
        '
        'Uniones_incompletas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1327, 536)
        Me.Controls.Add(Me.tlp_uniones_incompletas)
        Me.Name = "Uniones_incompletas"
        Me.Text = "Uniones_incompletas"
        Me.tlp_uniones_incompletas.ResumeLayout(False)
        Me.tlp_uniones_incompletas.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_uniones_incompletas As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents bt_actualizar As System.Windows.Forms.Button
    Friend WithEvents lb_cuenta_total As System.Windows.Forms.Label
End Class
