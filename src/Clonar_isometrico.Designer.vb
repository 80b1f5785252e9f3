<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Clonar_isometrico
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
        tlp_clonar_isometrico = New System.Windows.Forms.TableLayoutPanel()
        gb_datos_origen = New System.Windows.Forms.GroupBox()
        gb_isometrico_destino = New System.Windows.Forms.GroupBox()
        gb_isometrico_origen = New System.Windows.Forms.GroupBox()
        bt_clonar = New System.Windows.Forms.Button()
        tlp_clonar_isometrico.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_clonar_isometrico
        '
        tlp_clonar_isometrico.ColumnCount = 10
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        tlp_clonar_isometrico.Controls.Add(gb_datos_origen, 0, 5)
        tlp_clonar_isometrico.Controls.Add(gb_isometrico_destino, 4, 0)
        tlp_clonar_isometrico.Controls.Add(gb_isometrico_origen, 0, 0)
        tlp_clonar_isometrico.Controls.Add(bt_clonar, 8, 0)
        tlp_clonar_isometrico.Dock = System.Windows.Forms.DockStyle.Fill
        tlp_clonar_isometrico.Location = New System.Drawing.Point(0, 0)
        tlp_clonar_isometrico.Name = "tlp_clonar_isometrico"
        tlp_clonar_isometrico.RowCount = 15
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667F))
        tlp_clonar_isometrico.Size = New System.Drawing.Size(1178, 583)
        tlp_clonar_isometrico.TabIndex = 0
        '
        'gb_datos_origen
        '
        tlp_clonar_isometrico.SetColumnSpan(gb_datos_origen, 10)
        gb_datos_origen.Dock = System.Windows.Forms.DockStyle.Fill
        gb_datos_origen.Location = New System.Drawing.Point(3, 193)
        gb_datos_origen.Name = "gb_datos_origen"
        tlp_clonar_isometrico.SetRowSpan(gb_datos_origen, 10)
        gb_datos_origen.Size = New System.Drawing.Size(1172, 387)
        gb_datos_origen.TabIndex = 2
        gb_datos_origen.TabStop = False
        gb_datos_origen.Text = "Datos Isometrico Origen"
        '
        'gb_isometrico_destino
        '
        tlp_clonar_isometrico.SetColumnSpan(gb_isometrico_destino, 4)
        gb_isometrico_destino.Dock = System.Windows.Forms.DockStyle.Fill
        gb_isometrico_destino.Location = New System.Drawing.Point(471, 3)
        gb_isometrico_destino.Name = "gb_isometrico_destino"
        tlp_clonar_isometrico.SetRowSpan(gb_isometrico_destino, 5)
        gb_isometrico_destino.Size = New System.Drawing.Size(462, 184)
        gb_isometrico_destino.TabIndex = 1
        gb_isometrico_destino.TabStop = False
        gb_isometrico_destino.Text = "Isométrico Destino"
        '
        'gb_isometrico_origen
        '
        tlp_clonar_isometrico.SetColumnSpan(gb_isometrico_origen, 4)
        gb_isometrico_origen.Dock = System.Windows.Forms.DockStyle.Fill
        gb_isometrico_origen.Location = New System.Drawing.Point(3, 3)
        gb_isometrico_origen.Name = "gb_isometrico_origen"
        tlp_clonar_isometrico.SetRowSpan(gb_isometrico_origen, 5)
        gb_isometrico_origen.Size = New System.Drawing.Size(462, 184)
        gb_isometrico_origen.TabIndex = 0
        gb_isometrico_origen.TabStop = False
        gb_isometrico_origen.Text = "Isométrico Origen"
        '
        'bt_clonar
        '
        bt_clonar.BackgroundImage = My.Resources.Resources.checkverde
        bt_clonar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        tlp_clonar_isometrico.SetColumnSpan(bt_clonar, 2)
        bt_clonar.Dock = System.Windows.Forms.DockStyle.Fill
        bt_clonar.Location = New System.Drawing.Point(939, 3)
        bt_clonar.Name = "bt_clonar"
        tlp_clonar_isometrico.SetRowSpan(bt_clonar, 5)
        bt_clonar.Size = New System.Drawing.Size(236, 184)
        bt_clonar.TabIndex = 3
        bt_clonar.UseVisualStyleBackColor = True
        '
        'Clonar_isometrico
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1178, 583)
        Me.Controls.Add(tlp_clonar_isometrico)
        Me.Name = "Clonar_isometrico"
        Me.Text = "Clonar_isometrico"
        tlp_clonar_isometrico.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_clonar_isometrico As TableLayoutPanel
    Friend WithEvents gb_isometrico_origen As GroupBox
    Friend WithEvents gb_isometrico_destino As GroupBox
    Friend WithEvents gb_datos_origen As GroupBox
    Friend WithEvents bt_clonar As Button
End Class
