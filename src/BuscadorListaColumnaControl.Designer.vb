<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class BuscadorListaColumnaControl
    Inherits System.Windows.Forms.UserControl

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing Then
                CerrarPopupLista()
                If components IsNot Nothing Then components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tb = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'tb
        '
        Me.tb.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tb.Location = New System.Drawing.Point(0, 0)
        Me.tb.Margin = New System.Windows.Forms.Padding(0)
        Me.tb.Name = "tb"
        Me.tb.Size = New System.Drawing.Size(200, 22)
        Me.tb.TabIndex = 0
        '
        'BuscadorListaColumnaControl
        '
        Me.AutoSize = False
        Me.Controls.Add(Me.tb)
        Me.Margin = New System.Windows.Forms.Padding(0)
        Me.MinimumSize = New System.Drawing.Size(160, 28)
        Me.Name = "BuscadorListaColumnaControl"
        Me.Size = New System.Drawing.Size(200, 28)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents tb As System.Windows.Forms.TextBox
End Class
