<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Ensayos_liberados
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
        Me.tlp_ensayos_liberados = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_iso_linea = New System.Windows.Forms.GroupBox()
        Me.gb_botones = New System.Windows.Forms.GroupBox()
        Me.gb_filtrar = New System.Windows.Forms.GroupBox()
        Me.gb_buscar = New System.Windows.Forms.GroupBox()
        Me.gb_desglose_isométrico = New System.Windows.Forms.GroupBox()
        Me.gb_listado_isometricos = New System.Windows.Forms.GroupBox()
        Me.gb_resumen = New System.Windows.Forms.GroupBox()
        Me.gb_datos_especificacion = New System.Windows.Forms.GroupBox()
        Me.gb_isometrico = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_contrato = New System.Windows.Forms.GroupBox()
        Me.tlp_ensayos_liberados.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_ensayos_liberados
        '
        Me.tlp_ensayos_liberados.ColumnCount = 20
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_iso_linea, 6, 3)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_botones, 4, 3)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_filtrar, 4, 2)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_buscar, 4, 0)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_desglose_isométrico, 13, 4)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_listado_isometricos, 0, 4)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_resumen, 17, 0)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_datos_especificacion, 10, 0)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_isometrico, 7, 0)
        Me.tlp_ensayos_liberados.Controls.Add(Me.gb_unidad_contrato, 0, 0)
        Me.tlp_ensayos_liberados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_ensayos_liberados.Location = New System.Drawing.Point(0, 0)
        Me.tlp_ensayos_liberados.Name = "tlp_ensayos_liberados"
        Me.tlp_ensayos_liberados.RowCount = 20
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_ensayos_liberados.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_ensayos_liberados.Size = New System.Drawing.Size(1483, 621)
        Me.tlp_ensayos_liberados.TabIndex = 0
        '
        'gb_iso_linea
        '
        Me.gb_iso_linea.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_iso_linea.Location = New System.Drawing.Point(447, 96)
        Me.gb_iso_linea.Name = "gb_iso_linea"
        Me.gb_iso_linea.Size = New System.Drawing.Size(68, 25)
        Me.gb_iso_linea.TabIndex = 20
        Me.gb_iso_linea.TabStop = False
        Me.gb_iso_linea.Text = "Iso-Línea"
        '
        'gb_botones
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_botones, 2)
        Me.gb_botones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_botones.Location = New System.Drawing.Point(299, 96)
        Me.gb_botones.Name = "gb_botones"
        Me.gb_botones.Size = New System.Drawing.Size(142, 25)
        Me.gb_botones.TabIndex = 19
        Me.gb_botones.TabStop = False
        Me.gb_botones.Text = "Seleccionar Ubicación"
        '
        'gb_filtrar
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_filtrar, 3)
        Me.gb_filtrar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_filtrar.Location = New System.Drawing.Point(299, 65)
        Me.gb_filtrar.Name = "gb_filtrar"
        Me.gb_filtrar.Size = New System.Drawing.Size(216, 25)
        Me.gb_filtrar.TabIndex = 18
        Me.gb_filtrar.TabStop = False
        Me.gb_filtrar.Text = "Filtrar_isométrico"
        '
        'gb_buscar
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_buscar, 3)
        Me.gb_buscar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_buscar.Location = New System.Drawing.Point(299, 3)
        Me.gb_buscar.Name = "gb_buscar"
        Me.tlp_ensayos_liberados.SetRowSpan(Me.gb_buscar, 2)
        Me.gb_buscar.Size = New System.Drawing.Size(216, 56)
        Me.gb_buscar.TabIndex = 17
        Me.gb_buscar.TabStop = False
        Me.gb_buscar.Text = "Buscar Isométrico"
        '
        'gb_desglose_isométrico
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_desglose_isométrico, 7)
        Me.gb_desglose_isométrico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_desglose_isométrico.Location = New System.Drawing.Point(965, 127)
        Me.gb_desglose_isométrico.Name = "gb_desglose_isométrico"
        Me.tlp_ensayos_liberados.SetRowSpan(Me.gb_desglose_isométrico, 16)
        Me.gb_desglose_isométrico.Size = New System.Drawing.Size(515, 491)
        Me.gb_desglose_isométrico.TabIndex = 6
        Me.gb_desglose_isométrico.TabStop = False
        Me.gb_desglose_isométrico.Text = "Desglose Isométrico"
        '
        'gb_listado_isometricos
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_listado_isometricos, 13)
        Me.gb_listado_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_listado_isometricos.Location = New System.Drawing.Point(3, 127)
        Me.gb_listado_isometricos.Name = "gb_listado_isometricos"
        Me.tlp_ensayos_liberados.SetRowSpan(Me.gb_listado_isometricos, 16)
        Me.gb_listado_isometricos.Size = New System.Drawing.Size(956, 491)
        Me.gb_listado_isometricos.TabIndex = 5
        Me.gb_listado_isometricos.TabStop = False
        Me.gb_listado_isometricos.Text = "Listado Isométricos"
        '
        'gb_resumen
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_resumen, 3)
        Me.gb_resumen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_resumen.Location = New System.Drawing.Point(1261, 3)
        Me.gb_resumen.Name = "gb_resumen"
        Me.tlp_ensayos_liberados.SetRowSpan(Me.gb_resumen, 4)
        Me.gb_resumen.Size = New System.Drawing.Size(219, 118)
        Me.gb_resumen.TabIndex = 4
        Me.gb_resumen.TabStop = False
        Me.gb_resumen.Text = "Resumen isometricos liberados por unidad"
        '
        'gb_datos_especificacion
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_datos_especificacion, 7)
        Me.gb_datos_especificacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_especificacion.Location = New System.Drawing.Point(743, 3)
        Me.gb_datos_especificacion.Name = "gb_datos_especificacion"
        Me.tlp_ensayos_liberados.SetRowSpan(Me.gb_datos_especificacion, 4)
        Me.gb_datos_especificacion.Size = New System.Drawing.Size(512, 118)
        Me.gb_datos_especificacion.TabIndex = 3
        Me.gb_datos_especificacion.TabStop = False
        Me.gb_datos_especificacion.Text = "Datos Especificación"
        '
        'gb_isometrico
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_isometrico, 3)
        Me.gb_isometrico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_isometrico.Location = New System.Drawing.Point(521, 3)
        Me.gb_isometrico.Name = "gb_isometrico"
        Me.tlp_ensayos_liberados.SetRowSpan(Me.gb_isometrico, 4)
        Me.gb_isometrico.Size = New System.Drawing.Size(216, 118)
        Me.gb_isometrico.TabIndex = 2
        Me.gb_isometrico.TabStop = False
        Me.gb_isometrico.Text = "Isometrico Seleccionado"
        '
        'gb_unidad_contrato
        '
        Me.tlp_ensayos_liberados.SetColumnSpan(Me.gb_unidad_contrato, 4)
        Me.gb_unidad_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_contrato.Location = New System.Drawing.Point(3, 3)
        Me.gb_unidad_contrato.Name = "gb_unidad_contrato"
        Me.tlp_ensayos_liberados.SetRowSpan(Me.gb_unidad_contrato, 4)
        Me.gb_unidad_contrato.Size = New System.Drawing.Size(290, 118)
        Me.gb_unidad_contrato.TabIndex = 1
        Me.gb_unidad_contrato.TabStop = False
        Me.gb_unidad_contrato.Text = "Unidades del Contrato"
        '
        'Ensayos_liberados
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1483, 621)
        Me.Controls.Add(Me.tlp_ensayos_liberados)
        Me.Name = "Ensayos_liberados"
        Me.Text = "Ensayos_liberados"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_ensayos_liberados.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_ensayos_liberados As TableLayoutPanel
    Friend WithEvents gb_unidad_contrato As GroupBox
    Friend WithEvents gb_datos_especificacion As GroupBox
    Friend WithEvents gb_isometrico As GroupBox
    Friend WithEvents gb_desglose_isométrico As GroupBox
    Friend WithEvents gb_listado_isometricos As GroupBox
    Friend WithEvents gb_resumen As GroupBox
    Friend WithEvents gb_filtrar As GroupBox
    Friend WithEvents gb_buscar As GroupBox
    Friend WithEvents gb_botones As GroupBox
    Friend WithEvents gb_iso_linea As GroupBox
    Public WithEvents bt_eventos As Button
End Class
