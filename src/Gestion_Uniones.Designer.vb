<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Gestion_Uniones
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
        Me.tlp_gestion_uniones = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_seleccionar_ubicación_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_localizacion = New System.Windows.Forms.GroupBox()
        Me.gb_uniones_uni = New System.Windows.Forms.GroupBox()
        Me.gb_configurar_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_valores = New System.Windows.Forms.GroupBox()
        Me.bt_guardar_valores = New System.Windows.Forms.Button()
        Me.gb_datos_uniones = New System.Windows.Forms.GroupBox()
        Me.tlp_botones = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_sacar_produccion = New System.Windows.Forms.Button()
        Me.bt_cambiar_nombre = New System.Windows.Forms.Button()
        Me.bt_sacar_weldingbook = New System.Windows.Forms.Button()
        Me.bt_pegar = New System.Windows.Forms.Button()
        Me.bt_copiar = New System.Windows.Forms.Button()
        Me.bt_configurador = New System.Windows.Forms.Button()
        Me.bt_guardar_ubicacion = New System.Windows.Forms.Button()
        Me.bt_eliminar_opciones = New System.Windows.Forms.Button()
        Me.gb_nueva_union = New System.Windows.Forms.GroupBox()
        Me.tlp_gestion_uniones.SuspendLayout()
        Me.tlp_botones.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_gestion_uniones
        '
        Me.tlp_gestion_uniones.ColumnCount = 8
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_gestion_uniones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_gestion_uniones.Controls.Add(Me.gb_seleccionar_ubicación_uniones, 2, 0)
        Me.tlp_gestion_uniones.Controls.Add(Me.gb_localizacion, 0, 0)
        Me.tlp_gestion_uniones.Controls.Add(Me.gb_uniones_uni, 0, 1)
        Me.tlp_gestion_uniones.Controls.Add(Me.gb_configurar_uniones, 2, 1)
        Me.tlp_gestion_uniones.Controls.Add(Me.gb_valores, 2, 2)
        Me.tlp_gestion_uniones.Controls.Add(Me.bt_guardar_valores, 6, 2)
        Me.tlp_gestion_uniones.Controls.Add(Me.gb_datos_uniones, 0, 4)
        Me.tlp_gestion_uniones.Controls.Add(Me.tlp_botones, 6, 0)
        Me.tlp_gestion_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_gestion_uniones.Location = New System.Drawing.Point(0, 0)
        Me.tlp_gestion_uniones.Name = "tlp_gestion_uniones"
        Me.tlp_gestion_uniones.RowCount = 8
        Me.tlp_gestion_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tlp_gestion_uniones.Size = New System.Drawing.Size(1013, 489)
        Me.tlp_gestion_uniones.TabIndex = 0
        '
        'gb_seleccionar_ubicación_uniones
        '
        Me.tlp_gestion_uniones.SetColumnSpan(Me.gb_seleccionar_ubicación_uniones, 4)
        Me.gb_seleccionar_ubicación_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_seleccionar_ubicación_uniones.Location = New System.Drawing.Point(255, 3)
        Me.gb_seleccionar_ubicación_uniones.Name = "gb_seleccionar_ubicación_uniones"
        Me.gb_seleccionar_ubicación_uniones.Size = New System.Drawing.Size(498, 55)
        Me.gb_seleccionar_ubicación_uniones.TabIndex = 2
        Me.gb_seleccionar_ubicación_uniones.TabStop = False
        Me.gb_seleccionar_ubicación_uniones.Text = "Seleccionar Ubicación"
        '
        'gb_localizacion
        '
        Me.tlp_gestion_uniones.SetColumnSpan(Me.gb_localizacion, 2)
        Me.gb_localizacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_localizacion.Location = New System.Drawing.Point(3, 3)
        Me.gb_localizacion.Name = "gb_localizacion"
        Me.gb_localizacion.Size = New System.Drawing.Size(246, 55)
        Me.gb_localizacion.TabIndex = 1
        Me.gb_localizacion.TabStop = False
        Me.gb_localizacion.Text = "Localización de la unión"
        '
        'gb_uniones_uni
        '
        Me.tlp_gestion_uniones.SetColumnSpan(Me.gb_uniones_uni, 2)
        Me.gb_uniones_uni.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones_uni.Location = New System.Drawing.Point(3, 64)
        Me.gb_uniones_uni.Name = "gb_uniones_uni"
        Me.tlp_gestion_uniones.SetRowSpan(Me.gb_uniones_uni, 3)
        Me.gb_uniones_uni.Size = New System.Drawing.Size(246, 177)
        Me.gb_uniones_uni.TabIndex = 0
        Me.gb_uniones_uni.TabStop = False
        Me.gb_uniones_uni.Text = "Seleccionar Uniones"
        '
        'gb_configurar_uniones
        '
        Me.tlp_gestion_uniones.SetColumnSpan(Me.gb_configurar_uniones, 4)
        Me.gb_configurar_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_configurar_uniones.Location = New System.Drawing.Point(255, 64)
        Me.gb_configurar_uniones.Name = "gb_configurar_uniones"
        Me.gb_configurar_uniones.Size = New System.Drawing.Size(498, 55)
        Me.gb_configurar_uniones.TabIndex = 3
        Me.gb_configurar_uniones.TabStop = False
        Me.gb_configurar_uniones.Text = "Configurar Unión/es"
        '
        'gb_valores
        '
        Me.tlp_gestion_uniones.SetColumnSpan(Me.gb_valores, 4)
        Me.gb_valores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_valores.Location = New System.Drawing.Point(255, 125)
        Me.gb_valores.Name = "gb_valores"
        Me.tlp_gestion_uniones.SetRowSpan(Me.gb_valores, 2)
        Me.gb_valores.Size = New System.Drawing.Size(498, 116)
        Me.gb_valores.TabIndex = 4
        Me.gb_valores.TabStop = False
        Me.gb_valores.Text = "Valores seleccionables"
        '
        'bt_guardar_valores
        '
        Me.bt_guardar_valores.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_guardar_valores.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.tlp_gestion_uniones.SetColumnSpan(Me.bt_guardar_valores, 2)
        Me.bt_guardar_valores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar_valores.Location = New System.Drawing.Point(759, 125)
        Me.bt_guardar_valores.Name = "bt_guardar_valores"
        Me.tlp_gestion_uniones.SetRowSpan(Me.bt_guardar_valores, 2)
        Me.bt_guardar_valores.Size = New System.Drawing.Size(251, 116)
        Me.bt_guardar_valores.TabIndex = 5
        Me.bt_guardar_valores.UseVisualStyleBackColor = True
        '
        'gb_datos_uniones
        '
        Me.tlp_gestion_uniones.SetColumnSpan(Me.gb_datos_uniones, 8)
        Me.gb_datos_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_uniones.Location = New System.Drawing.Point(3, 247)
        Me.gb_datos_uniones.Name = "gb_datos_uniones"
        Me.tlp_gestion_uniones.SetRowSpan(Me.gb_datos_uniones, 4)
        Me.gb_datos_uniones.Size = New System.Drawing.Size(1007, 239)
        Me.gb_datos_uniones.TabIndex = 6
        Me.gb_datos_uniones.TabStop = False
        Me.gb_datos_uniones.Text = "Datos Uniones del Isométrico"
        '
        'tlp_botones
        '
        Me.tlp_botones.ColumnCount = 4
        Me.tlp_gestion_uniones.SetColumnSpan(Me.tlp_botones, 2)
        Me.tlp_botones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_botones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_botones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_botones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_botones.Controls.Add(Me.bt_sacar_produccion, 2, 1)
        Me.tlp_botones.Controls.Add(Me.bt_cambiar_nombre, 2, 0)
        Me.tlp_botones.Controls.Add(Me.bt_sacar_weldingbook, 1, 1)
        Me.tlp_botones.Controls.Add(Me.bt_pegar, 3, 1)
        Me.tlp_botones.Controls.Add(Me.bt_copiar, 3, 0)
        Me.tlp_botones.Controls.Add(Me.bt_configurador, 1, 0)
        Me.tlp_botones.Controls.Add(Me.bt_guardar_ubicacion, 0, 0)
        Me.tlp_botones.Controls.Add(Me.bt_eliminar_opciones, 0, 1)
        Me.tlp_botones.Controls.Add(Me.gb_nueva_union, 0, 2)
        Me.tlp_botones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_botones.Location = New System.Drawing.Point(759, 3)
        Me.tlp_botones.Name = "tlp_botones"
        Me.tlp_botones.RowCount = 3
        Me.tlp_gestion_uniones.SetRowSpan(Me.tlp_botones, 2)
        Me.tlp_botones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_botones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_botones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_botones.Size = New System.Drawing.Size(251, 116)
        Me.tlp_botones.TabIndex = 9
        '
        'bt_sacar_produccion
        '
        Me.bt_sacar_produccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_sacar_produccion.Location = New System.Drawing.Point(127, 41)
        Me.bt_sacar_produccion.Name = "bt_sacar_produccion"
        Me.bt_sacar_produccion.Size = New System.Drawing.Size(56, 32)
        Me.bt_sacar_produccion.TabIndex = 14
        Me.bt_sacar_produccion.Text = "Sacar de Producción"
        Me.bt_sacar_produccion.UseVisualStyleBackColor = True
        '
        'bt_cambiar_nombre
        '
        Me.bt_cambiar_nombre.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_cambiar_nombre.Location = New System.Drawing.Point(127, 3)
        Me.bt_cambiar_nombre.Name = "bt_cambiar_nombre"
        Me.bt_cambiar_nombre.Size = New System.Drawing.Size(56, 32)
        Me.bt_cambiar_nombre.TabIndex = 15
        Me.bt_cambiar_nombre.Text = "Modificar Nombre"
        Me.bt_cambiar_nombre.UseVisualStyleBackColor = True
        '
        'bt_sacar_weldingbook
        '
        Me.bt_sacar_weldingbook.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_sacar_weldingbook.Location = New System.Drawing.Point(65, 41)
        Me.bt_sacar_weldingbook.Name = "bt_sacar_weldingbook"
        Me.bt_sacar_weldingbook.Size = New System.Drawing.Size(56, 32)
        Me.bt_sacar_weldingbook.TabIndex = 13
        Me.bt_sacar_weldingbook.Text = "Sacar de Welding"
        Me.bt_sacar_weldingbook.UseVisualStyleBackColor = True
        '
        'bt_pegar
        '
        Me.bt_pegar.BackgroundImage = My.Resources.Resources.todos
        Me.bt_pegar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_pegar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_pegar.Location = New System.Drawing.Point(189, 41)
        Me.bt_pegar.Name = "bt_pegar"
        Me.bt_pegar.Size = New System.Drawing.Size(59, 32)
        Me.bt_pegar.TabIndex = 11
        Me.bt_pegar.UseVisualStyleBackColor = True
        '
        'bt_copiar
        '
        Me.bt_copiar.BackgroundImage = My.Resources.Resources.duplicar
        Me.bt_copiar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_copiar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_copiar.Location = New System.Drawing.Point(189, 3)
        Me.bt_copiar.Name = "bt_copiar"
        Me.bt_copiar.Size = New System.Drawing.Size(59, 32)
        Me.bt_copiar.TabIndex = 10
        Me.bt_copiar.UseVisualStyleBackColor = True
        '
        'bt_configurador
        '
        Me.bt_configurador.BackgroundImage = My.Resources.Resources.soldador1
        Me.bt_configurador.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_configurador.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_configurador.Location = New System.Drawing.Point(65, 3)
        Me.bt_configurador.Name = "bt_configurador"
        Me.bt_configurador.Size = New System.Drawing.Size(56, 32)
        Me.bt_configurador.TabIndex = 8
        Me.bt_configurador.UseVisualStyleBackColor = True
        '
        'bt_guardar_ubicacion
        '
        Me.bt_guardar_ubicacion.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_guardar_ubicacion.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_guardar_ubicacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar_ubicacion.Location = New System.Drawing.Point(3, 3)
        Me.bt_guardar_ubicacion.Name = "bt_guardar_ubicacion"
        Me.bt_guardar_ubicacion.Size = New System.Drawing.Size(56, 32)
        Me.bt_guardar_ubicacion.TabIndex = 7
        Me.bt_guardar_ubicacion.UseVisualStyleBackColor = True
        '
        'bt_eliminar_opciones
        '
        Me.bt_eliminar_opciones.BackgroundImage = My.Resources.Resources.menos1
        Me.bt_eliminar_opciones.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_eliminar_opciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_eliminar_opciones.Location = New System.Drawing.Point(3, 41)
        Me.bt_eliminar_opciones.Name = "bt_eliminar_opciones"
        Me.bt_eliminar_opciones.Size = New System.Drawing.Size(56, 32)
        Me.bt_eliminar_opciones.TabIndex = 9
        Me.bt_eliminar_opciones.UseVisualStyleBackColor = True
        '
        'gb_nueva_union
        '
        Me.tlp_botones.SetColumnSpan(Me.gb_nueva_union, 4)
        Me.gb_nueva_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_nueva_union.Location = New System.Drawing.Point(3, 79)
        Me.gb_nueva_union.Name = "gb_nueva_union"
        Me.gb_nueva_union.Size = New System.Drawing.Size(245, 34)
        Me.gb_nueva_union.TabIndex = 12
        Me.gb_nueva_union.TabStop = False
        Me.gb_nueva_union.Text = "Indicar motivo para uniones generadas durante la fabricación"
        '
        'Gestion_Uniones
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1013, 489)
        Me.Controls.Add(Me.tlp_gestion_uniones)
        Me.Name = "Gestion_Uniones"
        Me.Text = "Gestion_Uniones"
        Me.tlp_gestion_uniones.ResumeLayout(False)
        Me.tlp_botones.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_gestion_uniones As TableLayoutPanel
    Friend WithEvents gb_uniones_uni As GroupBox
    Friend WithEvents gb_seleccionar_ubicación_uniones As GroupBox
    Friend WithEvents gb_localizacion As GroupBox
    Friend WithEvents gb_configurar_uniones As GroupBox
    Friend WithEvents gb_valores As GroupBox
    Friend WithEvents bt_guardar_valores As Button
    Friend WithEvents gb_datos_uniones As GroupBox
    Friend WithEvents bt_guardar_ubicacion As Button
    Friend WithEvents bt_configurador As Button
    Friend WithEvents tlp_botones As TableLayoutPanel
    Friend WithEvents bt_eliminar_opciones As Button
    Friend WithEvents bt_copiar As Button
    Friend WithEvents bt_pegar As Button
    Friend WithEvents gb_nueva_union As GroupBox
    Friend WithEvents bt_sacar_weldingbook As Button
    Friend WithEvents bt_sacar_produccion As Button
    Friend WithEvents bt_cambiar_nombre As Button
End Class
