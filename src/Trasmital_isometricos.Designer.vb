<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Trasmital_isometricos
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
        Me.tlp_trasmital_isometricos = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_trasmital = New System.Windows.Forms.GroupBox()
        Me.gb_buscador = New System.Windows.Forms.GroupBox()
        Me.tlp_trasmital_isometricos.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_trasmital_isometricos
        '
        Me.tlp_trasmital_isometricos.ColumnCount = 20
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.Controls.Add(Me.gb_trasmital, 0, 0)
        Me.tlp_trasmital_isometricos.Controls.Add(Me.gb_buscador, 0, 3)
        Me.tlp_trasmital_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_trasmital_isometricos.Location = New System.Drawing.Point(0, 0)
        Me.tlp_trasmital_isometricos.Name = "tlp_trasmital_isometricos"
        Me.tlp_trasmital_isometricos.RowCount = 20
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmital_isometricos.Size = New System.Drawing.Size(1380, 571)
        Me.tlp_trasmital_isometricos.TabIndex = 0
        '
        'gb_trasmital
        '
        Me.tlp_trasmital_isometricos.SetColumnSpan(Me.gb_trasmital, 4)
        Me.gb_trasmital.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_trasmital.Location = New System.Drawing.Point(3, 3)
        Me.gb_trasmital.Name = "gb_trasmital"
        Me.tlp_trasmital_isometricos.SetRowSpan(Me.gb_trasmital, 3)
        Me.gb_trasmital.Size = New System.Drawing.Size(270, 78)
        Me.gb_trasmital.TabIndex = 0
        Me.gb_trasmital.TabStop = False
        Me.gb_trasmital.Text = "Trasmital"
        '
        'gb_buscador
        '
        Me.tlp_trasmital_isometricos.SetColumnSpan(Me.gb_buscador, 4)
        Me.gb_buscador.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_buscador.Location = New System.Drawing.Point(3, 87)
        Me.gb_buscador.Name = "gb_buscador"
        Me.tlp_trasmital_isometricos.SetRowSpan(Me.gb_buscador, 10)
        Me.gb_buscador.Size = New System.Drawing.Size(270, 274)
        Me.gb_buscador.TabIndex = 1
        Me.gb_buscador.TabStop = False
        Me.gb_buscador.Text = "Buscar Isometricos"
        '
        'Trasmital_isometricos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1380, 571)
        Me.Controls.Add(Me.tlp_trasmital_isometricos)
        Me.Name = "Trasmital_isometricos"
        Me.Text = "Trasmital_isometricos"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_trasmital_isometricos.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_trasmital_isometricos As TableLayoutPanel
    Friend WithEvents gb_trasmital As GroupBox
    Friend WithEvents gb_buscador As GroupBox
End Class
