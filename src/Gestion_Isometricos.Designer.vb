<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Gestion_Isometricos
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
        Me.tlp_gestion_isometricos = New System.Windows.Forms.TableLayoutPanel()
        Me.tlp_botonera = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_clonar_isometrico = New System.Windows.Forms.Button()
        Me.bt_transmital = New System.Windows.Forms.Button()
        Me.bt_cambiar_nombre = New System.Windows.Forms.Button()
        Me.bt_sacar_weldingbook = New System.Windows.Forms.Button()
        Me.gb_seleccionar_ubicación = New System.Windows.Forms.GroupBox()
        Me.gb_localizacion = New System.Windows.Forms.GroupBox()
        Me.gb_isometricos_iso = New System.Windows.Forms.GroupBox()
        Me.gb_configurar = New System.Windows.Forms.GroupBox()
        Me.gb_valores = New System.Windows.Forms.GroupBox()
        Me.bt_guardar_valores = New System.Windows.Forms.Button()
        Me.gb_datos_isometricos = New System.Windows.Forms.GroupBox()
        Me.bt_guardar_ubicacion = New System.Windows.Forms.Button()
        Me.tlp_gestion_isometricos.SuspendLayout()
        Me.tlp_botonera.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_gestion_isometricos
        '
        Me.tlp_gestion_isometricos.ColumnCount = 5
        Me.tlp_gestion_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_gestion_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_gestion_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_gestion_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15.0!))
        Me.tlp_gestion_isometricos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10.0!))
        Me.tlp_gestion_isometricos.Controls.Add(Me.tlp_botonera, 4, 0)
        Me.tlp_gestion_isometricos.Controls.Add(Me.gb_seleccionar_ubicación, 1, 0)
        Me.tlp_gestion_isometricos.Controls.Add(Me.gb_localizacion, 0, 0)
        Me.tlp_gestion_isometricos.Controls.Add(Me.gb_isometricos_iso, 0, 1)
        Me.tlp_gestion_isometricos.Controls.Add(Me.gb_configurar, 1, 1)
        Me.tlp_gestion_isometricos.Controls.Add(Me.gb_valores, 1, 2)
        Me.tlp_gestion_isometricos.Controls.Add(Me.bt_guardar_valores, 3, 2)
        Me.tlp_gestion_isometricos.Controls.Add(Me.gb_datos_isometricos, 0, 4)
        Me.tlp_gestion_isometricos.Controls.Add(Me.bt_guardar_ubicacion, 3, 0)
        Me.tlp_gestion_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_gestion_isometricos.Location = New System.Drawing.Point(0, 0)
        Me.tlp_gestion_isometricos.Name = "tlp_gestion_isometricos"
        Me.tlp_gestion_isometricos.RowCount = 8
        Me.tlp_gestion_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_isometricos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_isometricos.Size = New System.Drawing.Size(1168, 623)
        Me.tlp_gestion_isometricos.TabIndex = 1
        '
        'tlp_botonera
        '
        Me.tlp_botonera.ColumnCount = 2
        Me.tlp_botonera.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_botonera.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlp_botonera.Controls.Add(Me.bt_clonar_isometrico, 1, 1)
        Me.tlp_botonera.Controls.Add(Me.bt_transmital, 0, 0)
        Me.tlp_botonera.Controls.Add(Me.bt_cambiar_nombre, 0, 1)
        Me.tlp_botonera.Controls.Add(Me.bt_sacar_weldingbook, 1, 0)
        Me.tlp_botonera.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_botonera.Location = New System.Drawing.Point(1054, 3)
        Me.tlp_botonera.Name = "tlp_botonera"
        Me.tlp_botonera.RowCount = 3
        Me.tlp_gestion_isometricos.SetRowSpan(Me.tlp_botonera, 2)
        Me.tlp_botonera.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_botonera.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_botonera.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_botonera.Size = New System.Drawing.Size(111, 148)
        Me.tlp_botonera.TabIndex = 0
        '
        'bt_clonar_isometrico
        '
        Me.bt_clonar_isometrico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_clonar_isometrico.Location = New System.Drawing.Point(58, 52)
        Me.bt_clonar_isometrico.Name = "bt_clonar_isometrico"
        Me.bt_clonar_isometrico.Size = New System.Drawing.Size(50, 43)
        Me.bt_clonar_isometrico.TabIndex = 11
        Me.bt_clonar_isometrico.Text = "Clonar isométrico"
        Me.bt_clonar_isometrico.UseVisualStyleBackColor = True
        '
        'bt_transmital
        '
        Me.bt_transmital.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_transmital.Location = New System.Drawing.Point(3, 3)
        Me.bt_transmital.Name = "bt_transmital"
        Me.bt_transmital.Size = New System.Drawing.Size(49, 43)
        Me.bt_transmital.TabIndex = 8
        Me.bt_transmital.Text = "Transmital"
        Me.bt_transmital.UseVisualStyleBackColor = True
        '
        'bt_cambiar_nombre
        '
        Me.bt_cambiar_nombre.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cambiar_nombre.Location = New System.Drawing.Point(3, 52)
        Me.bt_cambiar_nombre.Name = "bt_cambiar_nombre"
        Me.bt_cambiar_nombre.Size = New System.Drawing.Size(49, 43)
        Me.bt_cambiar_nombre.TabIndex = 9
        Me.bt_cambiar_nombre.Text = "Cambiar nombre isométrico"
        Me.bt_cambiar_nombre.UseVisualStyleBackColor = True
        '
        'bt_sacar_weldingbook
        '
        Me.bt_sacar_weldingbook.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_sacar_weldingbook.Location = New System.Drawing.Point(58, 3)
        Me.bt_sacar_weldingbook.Name = "bt_sacar_weldingbook"
        Me.bt_sacar_weldingbook.Size = New System.Drawing.Size(50, 43)
        Me.bt_sacar_weldingbook.TabIndex = 10
        Me.bt_sacar_weldingbook.Text = "Sacar de Welding"
        Me.bt_sacar_weldingbook.UseVisualStyleBackColor = True
        '
        'gb_seleccionar_ubicación
        '
        Me.tlp_gestion_isometricos.SetColumnSpan(Me.gb_seleccionar_ubicación, 2)
        Me.gb_seleccionar_ubicación.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_seleccionar_ubicación.Location = New System.Drawing.Point(295, 3)
        Me.gb_seleccionar_ubicación.Name = "gb_seleccionar_ubicación"
        Me.gb_seleccionar_ubicación.Size = New System.Drawing.Size(578, 71)
        Me.gb_seleccionar_ubicación.TabIndex = 2
        Me.gb_seleccionar_ubicación.TabStop = False
        Me.gb_seleccionar_ubicación.Text = "Seleccionar Ubicación"
        '
        'gb_localizacion
        '
        Me.gb_localizacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_localizacion.Location = New System.Drawing.Point(3, 3)
        Me.gb_localizacion.Name = "gb_localizacion"
        Me.gb_localizacion.Size = New System.Drawing.Size(286, 71)
        Me.gb_localizacion.TabIndex = 1
        Me.gb_localizacion.TabStop = False
        Me.gb_localizacion.Text = "Localización del Isometrico"
        '
        'gb_isometricos_iso
        '
        Me.gb_isometricos_iso.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_isometricos_iso.Location = New System.Drawing.Point(3, 80)
        Me.gb_isometricos_iso.Name = "gb_isometricos_iso"
        Me.tlp_gestion_isometricos.SetRowSpan(Me.gb_isometricos_iso, 3)
        Me.gb_isometricos_iso.Size = New System.Drawing.Size(286, 225)
        Me.gb_isometricos_iso.TabIndex = 0
        Me.gb_isometricos_iso.TabStop = False
        Me.gb_isometricos_iso.Text = "Seleccionar Isométricos"
        '
        'gb_configurar
        '
        Me.tlp_gestion_isometricos.SetColumnSpan(Me.gb_configurar, 3)
        Me.gb_configurar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_configurar.Location = New System.Drawing.Point(295, 80)
        Me.gb_configurar.Name = "gb_configurar"
        Me.gb_configurar.Size = New System.Drawing.Size(753, 71)
        Me.gb_configurar.TabIndex = 3
        Me.gb_configurar.TabStop = False
        Me.gb_configurar.Text = "Configurar Unión/es"
        '
        'gb_valores
        '
        Me.tlp_gestion_isometricos.SetColumnSpan(Me.gb_valores, 2)
        Me.gb_valores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_valores.Location = New System.Drawing.Point(295, 157)
        Me.gb_valores.Name = "gb_valores"
        Me.tlp_gestion_isometricos.SetRowSpan(Me.gb_valores, 2)
        Me.gb_valores.Size = New System.Drawing.Size(578, 148)
        Me.gb_valores.TabIndex = 4
        Me.gb_valores.TabStop = False
        Me.gb_valores.Text = "Valores seleccionables"
        '
        'bt_guardar_valores
        '
        Me.bt_guardar_valores.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_guardar_valores.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.tlp_gestion_isometricos.SetColumnSpan(Me.bt_guardar_valores, 2)
        Me.bt_guardar_valores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar_valores.Location = New System.Drawing.Point(879, 157)
        Me.bt_guardar_valores.Name = "bt_guardar_valores"
        Me.tlp_gestion_isometricos.SetRowSpan(Me.bt_guardar_valores, 2)
        Me.bt_guardar_valores.Size = New System.Drawing.Size(286, 148)
        Me.bt_guardar_valores.TabIndex = 5
        Me.bt_guardar_valores.UseVisualStyleBackColor = True
        '
        'gb_datos_isometricos
        '
        Me.tlp_gestion_isometricos.SetColumnSpan(Me.gb_datos_isometricos, 5)
        Me.gb_datos_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_isometricos.Location = New System.Drawing.Point(3, 311)
        Me.gb_datos_isometricos.Name = "gb_datos_isometricos"
        Me.tlp_gestion_isometricos.SetRowSpan(Me.gb_datos_isometricos, 4)
        Me.gb_datos_isometricos.Size = New System.Drawing.Size(1162, 309)
        Me.gb_datos_isometricos.TabIndex = 6
        Me.gb_datos_isometricos.TabStop = False
        Me.gb_datos_isometricos.Text = "Datos Uniones del Isométrico"
        '
        'bt_guardar_ubicacion
        '
        Me.bt_guardar_ubicacion.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_guardar_ubicacion.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_guardar_ubicacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar_ubicacion.Location = New System.Drawing.Point(879, 3)
        Me.bt_guardar_ubicacion.Name = "bt_guardar_ubicacion"
        Me.bt_guardar_ubicacion.Size = New System.Drawing.Size(169, 71)
        Me.bt_guardar_ubicacion.TabIndex = 7
        Me.bt_guardar_ubicacion.UseVisualStyleBackColor = True
        '
        'Gestion_Isometricos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1168, 623)
        Me.Controls.Add(Me.tlp_gestion_isometricos)
        Me.Name = "Gestion_Isometricos"
        Me.Text = "Gestion_Isometricos"
        Me.tlp_gestion_isometricos.ResumeLayout(False)
        Me.tlp_botonera.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_gestion_isometricos As TableLayoutPanel
    Friend WithEvents gb_seleccionar_ubicación As GroupBox
    Friend WithEvents gb_localizacion As GroupBox
    Friend WithEvents gb_isometricos_iso As GroupBox
    Friend WithEvents gb_configurar As GroupBox
    Friend WithEvents gb_valores As GroupBox
    Friend WithEvents bt_guardar_valores As Button
    Friend WithEvents gb_datos_isometricos As GroupBox
    Friend WithEvents bt_guardar_ubicacion As Button
    Friend WithEvents bt_transmital As Button
    Friend WithEvents bt_cambiar_nombre As Button
    Friend WithEvents tlp_botonera As TableLayoutPanel
    Friend WithEvents bt_sacar_weldingbook As Button
    Friend WithEvents bt_clonar_isometrico As Button
End Class
