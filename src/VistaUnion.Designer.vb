<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VistaUnion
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_union = New System.Windows.Forms.Button()
        Me.gb_fabricacion = New System.Windows.Forms.GroupBox()
        Me.gb_datos_union = New System.Windows.Forms.GroupBox()
        Me.gb_ensayos = New System.Windows.Forms.GroupBox()
        Me.gb_uniones_bridadas = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 10
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.gb_uniones_bridadas, 2, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.gb_datos_union, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.bt_union, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.gb_fabricacion, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.gb_ensayos, 2, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 10
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1142, 524)
        Me.TableLayoutPanel1.TabIndex = 0
        '
        'bt_union
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.bt_union, 2)
        Me.bt_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_union.Location = New System.Drawing.Point(3, 3)
        Me.bt_union.Name = "bt_union"
        Me.bt_union.Size = New System.Drawing.Size(222, 46)
        Me.bt_union.TabIndex = 0
        Me.bt_union.Text = "union"
        Me.bt_union.UseVisualStyleBackColor = True
        '
        'gb_fabricacion
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.gb_fabricacion, 8)
        Me.gb_fabricacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_fabricacion.Location = New System.Drawing.Point(231, 3)
        Me.gb_fabricacion.Name = "gb_fabricacion"
        Me.TableLayoutPanel1.SetRowSpan(Me.gb_fabricacion, 2)
        Me.gb_fabricacion.Size = New System.Drawing.Size(908, 98)
        Me.gb_fabricacion.TabIndex = 1
        Me.gb_fabricacion.TabStop = False
        Me.gb_fabricacion.Text = "Datos Fabricacion"
        '
        'gb_datos_union
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.gb_datos_union, 2)
        Me.gb_datos_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_union.Location = New System.Drawing.Point(3, 55)
        Me.gb_datos_union.Name = "gb_datos_union"
        Me.TableLayoutPanel1.SetRowSpan(Me.gb_datos_union, 9)
        Me.gb_datos_union.Size = New System.Drawing.Size(222, 466)
        Me.gb_datos_union.TabIndex = 2
        Me.gb_datos_union.TabStop = False
        Me.gb_datos_union.Text = "Datos Union"
        '
        'gb_ensayos
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.gb_ensayos, 8)
        Me.gb_ensayos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ensayos.Location = New System.Drawing.Point(231, 107)
        Me.gb_ensayos.Name = "gb_ensayos"
        Me.TableLayoutPanel1.SetRowSpan(Me.gb_ensayos, 5)
        Me.gb_ensayos.Size = New System.Drawing.Size(908, 254)
        Me.gb_ensayos.TabIndex = 3
        Me.gb_ensayos.TabStop = False
        Me.gb_ensayos.Text = "Datos Ensayos"
        '
        'gb_uniones_bridadas
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.gb_uniones_bridadas, 8)
        Me.gb_uniones_bridadas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones_bridadas.Location = New System.Drawing.Point(231, 367)
        Me.gb_uniones_bridadas.Name = "gb_uniones_bridadas"
        Me.TableLayoutPanel1.SetRowSpan(Me.gb_uniones_bridadas, 3)
        Me.gb_uniones_bridadas.Size = New System.Drawing.Size(908, 154)
        Me.gb_uniones_bridadas.TabIndex = 4
        Me.gb_uniones_bridadas.TabStop = False
        Me.gb_uniones_bridadas.Text = "Datos Uniones Bridadas"
        '
        'VistaUnion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1142, 524)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "VistaUnion"
        Me.Text = "VistaUnion"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents gb_uniones_bridadas As GroupBox
    Friend WithEvents gb_datos_union As GroupBox
    Friend WithEvents bt_union As Button
    Friend WithEvents gb_fabricacion As GroupBox
    Friend WithEvents gb_ensayos As GroupBox
End Class
