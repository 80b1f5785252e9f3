<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Configurar_Porcentaje_End
    Inherits System.Windows.Forms.Form

    Private tabReglasUnion As System.Windows.Forms.TabControl
    Private dgvEndAplica As System.Windows.Forms.DataGridView
    Private dgvEndComplemento As System.Windows.Forms.DataGridView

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
        SuspendLayout()
        ' 
        ' Configurar_Porcentaje_End
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(1100, 650)
        Name = "Configurar_Porcentaje_End"
        Text = "Porcentajes END por asunto"
        WindowState = FormWindowState.Maximized
        ResumeLayout(False)
    End Sub
End Class
