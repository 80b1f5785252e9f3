<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Produccion_wm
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
        tlp_produccion = New TableLayoutPanel()
        SuspendLayout()
        ' 
        ' tlp_produccion
        ' 
        tlp_produccion.ColumnCount = 4
        tlp_produccion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 20F))
        tlp_produccion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
        tlp_produccion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 12F))
        tlp_produccion.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 18F))
        tlp_produccion.Dock = DockStyle.Fill
        tlp_produccion.Location = New Point(0, 0)
        tlp_produccion.Name = "tlp_produccion"
        tlp_produccion.RowCount = 3
        tlp_produccion.RowStyles.Add(New RowStyle(SizeType.Percent, 18F))
        tlp_produccion.RowStyles.Add(New RowStyle(SizeType.Percent, 42F))
        tlp_produccion.RowStyles.Add(New RowStyle(SizeType.Percent, 40F))
        tlp_produccion.Size = New Size(1164, 563)
        tlp_produccion.TabIndex = 3
        ' 
        ' Produccion_wm
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        BackColor = Color.FromArgb(CByte(255), CByte(192), CByte(192))
        ClientSize = New Size(1164, 563)
        Controls.Add(tlp_produccion)
        Name = "Produccion_wm"
        Text = "Produccion_wm"
        ResumeLayout(False)
    End Sub

    Friend WithEvents tlp_produccion As TableLayoutPanel
End Class
