<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Uniones_circuito_prueba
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
        Me.tlp_uniones_circuito_prueba = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_cancelar = New System.Windows.Forms.Button()
        Me.bt_guardar = New System.Windows.Forms.Button()
        Me.bt_quitar_de_circ = New System.Windows.Forms.Button()
        Me.tlp_uniones_circuito_prueba.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_uniones_circuito_prueba
        '
        Me.tlp_uniones_circuito_prueba.ColumnCount = 5
        Me.tlp_uniones_circuito_prueba.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_uniones_circuito_prueba.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_uniones_circuito_prueba.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_uniones_circuito_prueba.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_uniones_circuito_prueba.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 20.0!))
        Me.tlp_uniones_circuito_prueba.Controls.Add(Me.bt_quitar_de_circ, 2, 9)
        Me.tlp_uniones_circuito_prueba.Controls.Add(Me.bt_cancelar, 4, 9)
        Me.tlp_uniones_circuito_prueba.Controls.Add(Me.bt_guardar, 0, 9)
        Me.tlp_uniones_circuito_prueba.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_uniones_circuito_prueba.Location = New System.Drawing.Point(0, 0)
        Me.tlp_uniones_circuito_prueba.Name = "tlp_uniones_circuito_prueba"
        Me.tlp_uniones_circuito_prueba.RowCount = 10
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_uniones_circuito_prueba.Size = New System.Drawing.Size(508, 338)
        Me.tlp_uniones_circuito_prueba.TabIndex = 0
        '
        'bt_cancelar
        '
        Me.bt_cancelar.BackgroundImage = My.Resources.Resources.cerrar
        Me.bt_cancelar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_cancelar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cancelar.Location = New System.Drawing.Point(407, 300)
        Me.bt_cancelar.Name = "bt_cancelar"
        Me.bt_cancelar.Size = New System.Drawing.Size(98, 35)
        Me.bt_cancelar.TabIndex = 1
        Me.bt_cancelar.UseVisualStyleBackColor = True
        '
        'bt_guardar
        '
        Me.bt_guardar.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_guardar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_guardar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar.Location = New System.Drawing.Point(3, 300)
        Me.bt_guardar.Name = "bt_guardar"
        Me.bt_guardar.Size = New System.Drawing.Size(95, 35)
        Me.bt_guardar.TabIndex = 0
        Me.bt_guardar.UseVisualStyleBackColor = True
        '
        'bt_quitar_de_circ
        '
        Me.bt_quitar_de_circ.BackgroundImage = My.Resources.Resources.menos1
        Me.bt_quitar_de_circ.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_quitar_de_circ.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_quitar_de_circ.Location = New System.Drawing.Point(205, 300)
        Me.bt_quitar_de_circ.Name = "bt_quitar_de_circ"
        Me.bt_quitar_de_circ.Size = New System.Drawing.Size(95, 35)
        Me.bt_quitar_de_circ.TabIndex = 2
        Me.bt_quitar_de_circ.UseVisualStyleBackColor = True
        '
        'Uniones_circuito_prueba
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(508, 338)
        Me.Controls.Add(Me.tlp_uniones_circuito_prueba)
        Me.Name = "Uniones_circuito_prueba"
        Me.Text = "Uniones_circuito_prueba"
        Me.tlp_uniones_circuito_prueba.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_uniones_circuito_prueba As TableLayoutPanel
    Friend WithEvents bt_guardar As Button
    Friend WithEvents bt_cancelar As Button
    Friend WithEvents bt_quitar_de_circ As Button
End Class
