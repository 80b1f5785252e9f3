<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Casar_horas_ot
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
        Me.tlp_casar_horas_ot = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_horas = New System.Windows.Forms.GroupBox()
        Me.gb_ots = New System.Windows.Forms.GroupBox()
        Me.tlp_casar_horas_ot.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_casar_horas_ot
        '
        Me.tlp_casar_horas_ot.ColumnCount = 20
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_casar_horas_ot.Controls.Add(Me.gb_horas, 10, 0)
        Me.tlp_casar_horas_ot.Controls.Add(Me.gb_ots, 0, 0)
        Me.tlp_casar_horas_ot.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_casar_horas_ot.Location = New System.Drawing.Point(0, 0)
        Me.tlp_casar_horas_ot.Name = "tlp_casar_horas_ot"
        Me.tlp_casar_horas_ot.RowCount = 15
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_casar_horas_ot.Size = New System.Drawing.Size(1425, 625)
        Me.tlp_casar_horas_ot.TabIndex = 1
        '
        'gb_horas
        '
        Me.tlp_casar_horas_ot.SetColumnSpan(Me.gb_horas, 10)
        Me.gb_horas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_horas.Location = New System.Drawing.Point(713, 3)
        Me.gb_horas.Name = "gb_horas"
        Me.tlp_casar_horas_ot.SetRowSpan(Me.gb_horas, 3)
        Me.gb_horas.Size = New System.Drawing.Size(709, 117)
        Me.gb_horas.TabIndex = 1
        Me.gb_horas.TabStop = False
        Me.gb_horas.Text = "Horas Pendientes de Asignación"
        '
        'gb_ots
        '
        Me.tlp_casar_horas_ot.SetColumnSpan(Me.gb_ots, 10)
        Me.gb_ots.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ots.Location = New System.Drawing.Point(3, 3)
        Me.gb_ots.Name = "gb_ots"
        Me.tlp_casar_horas_ot.SetRowSpan(Me.gb_ots, 3)
        Me.gb_ots.Size = New System.Drawing.Size(704, 117)
        Me.gb_ots.TabIndex = 0
        Me.gb_ots.TabStop = False
        Me.gb_ots.Text = "Orden de Trabajo"
        '
        'Casar_horas_ot
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1425, 625)
        Me.Controls.Add(Me.tlp_casar_horas_ot)
        Me.Name = "Casar_horas_ot"
        Me.Text = "Casar_horas_ot"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_casar_horas_ot.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_casar_horas_ot As TableLayoutPanel
    Friend WithEvents gb_horas As GroupBox
    Friend WithEvents gb_ots As GroupBox
End Class
