<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Spools_circuito_prueba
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
        tlp_spools_circuito_prueba = New TableLayoutPanel()
        bt_cancelar = New Button()
        bt_guardar = New Button()
        bt_quitar_de_circ = New Button()
        tlp_spools_circuito_prueba.SuspendLayout()
        Me.SuspendLayout()
        ' 
        ' tlp_spools_circuito_prueba
        ' 
        tlp_spools_circuito_prueba.ColumnCount = 5
        tlp_spools_circuito_prueba.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        tlp_spools_circuito_prueba.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        tlp_spools_circuito_prueba.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        tlp_spools_circuito_prueba.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        tlp_spools_circuito_prueba.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        tlp_spools_circuito_prueba.Controls.Add(bt_quitar_de_circ, 2, 9)
        tlp_spools_circuito_prueba.Controls.Add(bt_cancelar, 4, 9)
        tlp_spools_circuito_prueba.Controls.Add(bt_guardar, 0, 9)
        tlp_spools_circuito_prueba.Dock = DockStyle.Fill
        tlp_spools_circuito_prueba.Location = New Point(0, 0)
        tlp_spools_circuito_prueba.Name = "tlp_spools_circuito_prueba"
        tlp_spools_circuito_prueba.RowCount = 10
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_spools_circuito_prueba.Size = New Size(508, 338)
        tlp_spools_circuito_prueba.TabIndex = 0
        ' 
        ' bt_cancelar
        ' 
        bt_cancelar.BackgroundImage = My.Resources.Resources.cerrar
        bt_cancelar.BackgroundImageLayout = ImageLayout.Zoom
        bt_cancelar.Dock = DockStyle.Fill
        bt_cancelar.Location = New Point(407, 300)
        bt_cancelar.Name = "bt_cancelar"
        bt_cancelar.Size = New Size(98, 35)
        bt_cancelar.TabIndex = 1
        bt_cancelar.UseVisualStyleBackColor = True
        ' 
        ' bt_guardar
        ' 
        bt_guardar.BackgroundImage = My.Resources.Resources.checkverde
        bt_guardar.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar.Dock = DockStyle.Fill
        bt_guardar.Location = New Point(3, 300)
        bt_guardar.Name = "bt_guardar"
        bt_guardar.Size = New Size(95, 35)
        bt_guardar.TabIndex = 0
        bt_guardar.UseVisualStyleBackColor = True
        ' 
        ' bt_quitar_de_circ
        ' 
        bt_quitar_de_circ.BackgroundImage = My.Resources.Resources.menos1
        bt_quitar_de_circ.BackgroundImageLayout = ImageLayout.Zoom
        bt_quitar_de_circ.Dock = DockStyle.Fill
        bt_quitar_de_circ.Location = New Point(205, 300)
        bt_quitar_de_circ.Name = "bt_quitar_de_circ"
        bt_quitar_de_circ.Size = New Size(95, 35)
        bt_quitar_de_circ.TabIndex = 2
        bt_quitar_de_circ.UseVisualStyleBackColor = True
        ' 
        ' Spools_circuito_prueba
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(508, 338)
        Controls.Add(tlp_spools_circuito_prueba)
        Name = "Spools_circuito_prueba"
        Text = "Spools_circuito_prueba"
        tlp_spools_circuito_prueba.ResumeLayout(False)
        ResumeLayout(False)
    End Sub

    Friend WithEvents tlp_spools_circuito_prueba As TableLayoutPanel
    Friend WithEvents bt_guardar As Button

    Friend WithEvents bt_cancelar As Button
    Friend WithEvents bt_quitar_de_circ As Button
End Class
