<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Check_list_bridas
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
        Me.gb_isometricos = New System.Windows.Forms.GroupBox()
        Me.gb_spools = New System.Windows.Forms.GroupBox()
        Me.gb_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_check_list = New System.Windows.Forms.GroupBox()
        Me.tlp_check_list = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_datos_bridas = New System.Windows.Forms.GroupBox()
        Me.gb_acciones_check_list = New System.Windows.Forms.GroupBox()
        Me.tlp_check_list.SuspendLayout()
        Me.SuspendLayout()
        '
        'gb_isometricos
        '
        Me.gb_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_isometricos.Location = New System.Drawing.Point(3, 3)
        Me.gb_isometricos.Name = "gb_isometricos"
        Me.tlp_check_list.SetRowSpan(Me.gb_isometricos, 2)
        Me.gb_isometricos.Size = New System.Drawing.Size(358, 116)
        Me.gb_isometricos.TabIndex = 0
        Me.gb_isometricos.TabStop = False
        Me.gb_isometricos.Text = "Buscar isométrico"
        '
        'gb_spools
        '
        Me.gb_spools.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_spools.Location = New System.Drawing.Point(3, 125)
        Me.gb_spools.Name = "gb_spools"
        Me.gb_spools.Size = New System.Drawing.Size(358, 55)
        Me.gb_spools.TabIndex = 1
        Me.gb_spools.TabStop = False
        Me.gb_spools.Text = "Buscar spool"
        '
        'gb_uniones
        '
        Me.gb_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones.Location = New System.Drawing.Point(367, 3)
        Me.gb_uniones.Name = "gb_uniones"
        Me.tlp_check_list.SetRowSpan(Me.gb_uniones, 3)
        Me.gb_uniones.Size = New System.Drawing.Size(358, 177)
        Me.gb_uniones.TabIndex = 5
        Me.gb_uniones.TabStop = False
        Me.gb_uniones.Text = "Seleccionar Uniones"
        '
        'gb_check_list
        '
        Me.tlp_check_list.SetColumnSpan(Me.gb_check_list, 4)
        Me.gb_check_list.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_check_list.Location = New System.Drawing.Point(3, 247)
        Me.gb_check_list.Name = "gb_check_list"
        Me.tlp_check_list.SetRowSpan(Me.gb_check_list, 6)
        Me.gb_check_list.Size = New System.Drawing.Size(1452, 366)
        Me.gb_check_list.TabIndex = 10
        Me.gb_check_list.TabStop = False
        Me.gb_check_list.Text = "Check_list"
        '
        'tlp_check_list
        '
        Me.tlp_check_list.ColumnCount = 4
        Me.tlp_check_list.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_check_list.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_check_list.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_check_list.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_check_list.Controls.Add(Me.gb_datos_bridas, 2, 0)
        Me.tlp_check_list.Controls.Add(Me.gb_isometricos, 0, 0)
        Me.tlp_check_list.Controls.Add(Me.gb_spools, 0, 2)
        Me.tlp_check_list.Controls.Add(Me.gb_uniones, 1, 0)
        Me.tlp_check_list.Controls.Add(Me.gb_check_list, 0, 4)
        Me.tlp_check_list.Controls.Add(Me.gb_acciones_check_list, 0, 3)
        Me.tlp_check_list.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_check_list.Location = New System.Drawing.Point(0, 0)
        Me.tlp_check_list.Name = "tlp_check_list"
        Me.tlp_check_list.RowCount = 10
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_check_list.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_check_list.Size = New System.Drawing.Size(1458, 616)
        Me.tlp_check_list.TabIndex = 4
        '
        'gb_datos_bridas
        '
        Me.tlp_check_list.SetColumnSpan(Me.gb_datos_bridas, 2)
        Me.gb_datos_bridas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_bridas.Location = New System.Drawing.Point(731, 3)
        Me.gb_datos_bridas.Name = "gb_datos_bridas"
        Me.tlp_check_list.SetRowSpan(Me.gb_datos_bridas, 3)
        Me.gb_datos_bridas.Size = New System.Drawing.Size(724, 177)
        Me.gb_datos_bridas.TabIndex = 17
        Me.gb_datos_bridas.TabStop = False
        Me.gb_datos_bridas.Text = "Datos_uniones_bridadas"
        '
        'gb_acciones_check_list
        '
        Me.tlp_check_list.SetColumnSpan(Me.gb_acciones_check_list, 4)
        Me.gb_acciones_check_list.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_acciones_check_list.Location = New System.Drawing.Point(3, 186)
        Me.gb_acciones_check_list.Name = "gb_acciones_check_list"
        Me.gb_acciones_check_list.Size = New System.Drawing.Size(1452, 55)
        Me.gb_acciones_check_list.TabIndex = 18
        Me.gb_acciones_check_list.TabStop = False
        Me.gb_acciones_check_list.Text = "Opciones"
        '
        'Check_list_bridas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1458, 616)
        Me.Controls.Add(Me.tlp_check_list)
        Me.Name = "Check_list_bridas"
        Me.Text = "Check_list_bridas"
        Me.tlp_check_list.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_check_list As TableLayoutPanel
    Friend WithEvents gb_datos_bridas As GroupBox
    Friend WithEvents gb_uniones As GroupBox
    Friend WithEvents gb_isometricos As GroupBox
    Friend WithEvents gb_spools As GroupBox
    Friend WithEvents gb_check_list As GroupBox
    Friend WithEvents gb_acciones_check_list As GroupBox
End Class
