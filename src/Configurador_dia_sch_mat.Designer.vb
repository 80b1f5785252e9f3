<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Configurador_dia_sch_mat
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
        Me.tlp_configurador = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_tarea_tipo = New System.Windows.Forms.GroupBox()
        Me.gb_combinaciones = New System.Windows.Forms.GroupBox()
        Me.gb_tipo_pieza = New System.Windows.Forms.GroupBox()
        Me.gb_rating = New System.Windows.Forms.GroupBox()
        Me.gb_tipo_equipo = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_medida = New System.Windows.Forms.GroupBox()
        Me.gb_grupos_unidad_medida = New System.Windows.Forms.GroupBox()
        Me.gb_ubicacion = New System.Windows.Forms.GroupBox()
        Me.gb_tipo_union = New System.Windows.Forms.GroupBox()
        Me.gb_preciario = New System.Windows.Forms.GroupBox()
        Me.gb_coeficiente = New System.Windows.Forms.GroupBox()
        Me.gb_diametro = New System.Windows.Forms.GroupBox()
        Me.gb_schedule = New System.Windows.Forms.GroupBox()
        Me.gb_materiales = New System.Windows.Forms.GroupBox()
        Me.gb_datos_preciario = New System.Windows.Forms.GroupBox()
        Me.tlp_configurador.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_configurador
        '
        Me.tlp_configurador.ColumnCount = 20
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_configurador.Controls.Add(Me.gb_datos_preciario, 0, 15)
        Me.tlp_configurador.Controls.Add(Me.gb_tarea_tipo, 12, 0)
        Me.tlp_configurador.Controls.Add(Me.gb_combinaciones, 0, 5)
        Me.tlp_configurador.Controls.Add(Me.gb_tipo_pieza, 18, 5)
        Me.tlp_configurador.Controls.Add(Me.gb_rating, 14, 5)
        Me.tlp_configurador.Controls.Add(Me.gb_tipo_equipo, 9, 0)
        Me.tlp_configurador.Controls.Add(Me.gb_unidad_medida, 15, 0)
        Me.tlp_configurador.Controls.Add(Me.gb_grupos_unidad_medida, 17, 0)
        Me.tlp_configurador.Controls.Add(Me.gb_ubicacion, 8, 5)
        Me.tlp_configurador.Controls.Add(Me.gb_tipo_union, 6, 5)
        Me.tlp_configurador.Controls.Add(Me.gb_preciario, 0, 0)
        Me.tlp_configurador.Controls.Add(Me.gb_coeficiente, 15, 4)
        Me.tlp_configurador.Controls.Add(Me.gb_diametro, 10, 5)
        Me.tlp_configurador.Controls.Add(Me.gb_schedule, 12, 5)
        Me.tlp_configurador.Controls.Add(Me.gb_materiales, 16, 5)
        Me.tlp_configurador.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_configurador.Location = New System.Drawing.Point(0, 0)
        Me.tlp_configurador.Name = "tlp_configurador"
        Me.tlp_configurador.RowCount = 21
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 4.761905!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_configurador.Size = New System.Drawing.Size(1487, 608)
        Me.tlp_configurador.TabIndex = 0
        '
        'gb_tarea_tipo
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_tarea_tipo, 3)
        Me.gb_tarea_tipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tarea_tipo.Location = New System.Drawing.Point(891, 3)
        Me.gb_tarea_tipo.Name = "gb_tarea_tipo"
        Me.tlp_configurador.SetRowSpan(Me.gb_tarea_tipo, 5)
        Me.gb_tarea_tipo.Size = New System.Drawing.Size(216, 134)
        Me.gb_tarea_tipo.TabIndex = 19
        Me.gb_tarea_tipo.TabStop = False
        Me.gb_tarea_tipo.Text = "Seleccionar Tarea Tipo"
        '
        'gb_combinaciones
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_combinaciones, 6)
        Me.gb_combinaciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_combinaciones.Location = New System.Drawing.Point(3, 143)
        Me.gb_combinaciones.Name = "gb_combinaciones"
        Me.tlp_configurador.SetRowSpan(Me.gb_combinaciones, 10)
        Me.gb_combinaciones.Size = New System.Drawing.Size(438, 274)
        Me.gb_combinaciones.TabIndex = 18
        Me.gb_combinaciones.TabStop = False
        Me.gb_combinaciones.Text = "Clasificacion de mediciones del Asunto"
        '
        'gb_tipo_pieza
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_tipo_pieza, 2)
        Me.gb_tipo_pieza.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipo_pieza.Location = New System.Drawing.Point(1335, 143)
        Me.gb_tipo_pieza.Name = "gb_tipo_pieza"
        Me.tlp_configurador.SetRowSpan(Me.gb_tipo_pieza, 10)
        Me.gb_tipo_pieza.Size = New System.Drawing.Size(149, 274)
        Me.gb_tipo_pieza.TabIndex = 17
        Me.gb_tipo_pieza.TabStop = False
        Me.gb_tipo_pieza.Text = "Seleccionar tipo de pieza"
        '
        'gb_rating
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_rating, 2)
        Me.gb_rating.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_rating.Location = New System.Drawing.Point(1039, 143)
        Me.gb_rating.Name = "gb_rating"
        Me.tlp_configurador.SetRowSpan(Me.gb_rating, 10)
        Me.gb_rating.Size = New System.Drawing.Size(142, 274)
        Me.gb_rating.TabIndex = 15
        Me.gb_rating.TabStop = False
        Me.gb_rating.Text = "Seleccionar Rating"
        '
        'gb_tipo_equipo
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_tipo_equipo, 3)
        Me.gb_tipo_equipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipo_equipo.Location = New System.Drawing.Point(669, 3)
        Me.gb_tipo_equipo.Name = "gb_tipo_equipo"
        Me.tlp_configurador.SetRowSpan(Me.gb_tipo_equipo, 5)
        Me.gb_tipo_equipo.Size = New System.Drawing.Size(216, 134)
        Me.gb_tipo_equipo.TabIndex = 13
        Me.gb_tipo_equipo.TabStop = False
        Me.gb_tipo_equipo.Text = "Seleccionar Tipo equipo"
        '
        'gb_unidad_medida
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_unidad_medida, 2)
        Me.gb_unidad_medida.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_medida.Location = New System.Drawing.Point(1113, 3)
        Me.gb_unidad_medida.Name = "gb_unidad_medida"
        Me.tlp_configurador.SetRowSpan(Me.gb_unidad_medida, 4)
        Me.gb_unidad_medida.Size = New System.Drawing.Size(142, 106)
        Me.gb_unidad_medida.TabIndex = 12
        Me.gb_unidad_medida.TabStop = False
        Me.gb_unidad_medida.Text = "Unidad Medida"
        '
        'gb_grupos_unidad_medida
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_grupos_unidad_medida, 3)
        Me.gb_grupos_unidad_medida.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_grupos_unidad_medida.Location = New System.Drawing.Point(1261, 3)
        Me.gb_grupos_unidad_medida.Name = "gb_grupos_unidad_medida"
        Me.tlp_configurador.SetRowSpan(Me.gb_grupos_unidad_medida, 4)
        Me.gb_grupos_unidad_medida.Size = New System.Drawing.Size(223, 106)
        Me.gb_grupos_unidad_medida.TabIndex = 11
        Me.gb_grupos_unidad_medida.TabStop = False
        Me.gb_grupos_unidad_medida.Text = "Agrupaciones Unidad Medida"
        '
        'gb_ubicacion
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_ubicacion, 2)
        Me.gb_ubicacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ubicacion.Location = New System.Drawing.Point(595, 143)
        Me.gb_ubicacion.Name = "gb_ubicacion"
        Me.tlp_configurador.SetRowSpan(Me.gb_ubicacion, 10)
        Me.gb_ubicacion.Size = New System.Drawing.Size(142, 274)
        Me.gb_ubicacion.TabIndex = 10
        Me.gb_ubicacion.TabStop = False
        Me.gb_ubicacion.Text = "Seleccionar ubicación"
        '
        'gb_tipo_union
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_tipo_union, 2)
        Me.gb_tipo_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipo_union.Location = New System.Drawing.Point(447, 143)
        Me.gb_tipo_union.Name = "gb_tipo_union"
        Me.tlp_configurador.SetRowSpan(Me.gb_tipo_union, 10)
        Me.gb_tipo_union.Size = New System.Drawing.Size(142, 274)
        Me.gb_tipo_union.TabIndex = 8
        Me.gb_tipo_union.TabStop = False
        Me.gb_tipo_union.Text = "Seleccionar Tipo unión"
        '
        'gb_preciario
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_preciario, 9)
        Me.gb_preciario.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_preciario.Location = New System.Drawing.Point(3, 3)
        Me.gb_preciario.Name = "gb_preciario"
        Me.tlp_configurador.SetRowSpan(Me.gb_preciario, 5)
        Me.gb_preciario.Size = New System.Drawing.Size(660, 134)
        Me.gb_preciario.TabIndex = 7
        Me.gb_preciario.TabStop = False
        Me.gb_preciario.Text = "Preciario"
        '
        'gb_coeficiente
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_coeficiente, 5)
        Me.gb_coeficiente.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_coeficiente.Location = New System.Drawing.Point(1113, 115)
        Me.gb_coeficiente.Name = "gb_coeficiente"
        Me.gb_coeficiente.Size = New System.Drawing.Size(371, 22)
        Me.gb_coeficiente.TabIndex = 6
        Me.gb_coeficiente.TabStop = False
        Me.gb_coeficiente.Text = "Coeficientes correctores sobre línea de contrato"
        '
        'gb_diametro
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_diametro, 2)
        Me.gb_diametro.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_diametro.Location = New System.Drawing.Point(743, 143)
        Me.gb_diametro.Name = "gb_diametro"
        Me.tlp_configurador.SetRowSpan(Me.gb_diametro, 10)
        Me.gb_diametro.Size = New System.Drawing.Size(142, 274)
        Me.gb_diametro.TabIndex = 0
        Me.gb_diametro.TabStop = False
        Me.gb_diametro.Text = "Seleccionar Diametros"
        '
        'gb_schedule
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_schedule, 2)
        Me.gb_schedule.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_schedule.Location = New System.Drawing.Point(891, 143)
        Me.gb_schedule.Name = "gb_schedule"
        Me.tlp_configurador.SetRowSpan(Me.gb_schedule, 10)
        Me.gb_schedule.Size = New System.Drawing.Size(142, 274)
        Me.gb_schedule.TabIndex = 1
        Me.gb_schedule.TabStop = False
        Me.gb_schedule.Text = "Seleccionar Schedule"
        '
        'gb_materiales
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_materiales, 2)
        Me.gb_materiales.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_materiales.Location = New System.Drawing.Point(1187, 143)
        Me.gb_materiales.Name = "gb_materiales"
        Me.tlp_configurador.SetRowSpan(Me.gb_materiales, 10)
        Me.gb_materiales.Size = New System.Drawing.Size(142, 274)
        Me.gb_materiales.TabIndex = 2
        Me.gb_materiales.TabStop = False
        Me.gb_materiales.Text = "Seleccionar Material"
        '
        'gb_datos_preciario
        '
        Me.tlp_configurador.SetColumnSpan(Me.gb_datos_preciario, 20)
        Me.gb_datos_preciario.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_datos_preciario.Location = New System.Drawing.Point(3, 423)
        Me.gb_datos_preciario.Name = "gb_datos_preciario"
        Me.tlp_configurador.SetRowSpan(Me.gb_datos_preciario, 6)
        Me.gb_datos_preciario.Size = New System.Drawing.Size(1481, 182)
        Me.gb_datos_preciario.TabIndex = 20
        Me.gb_datos_preciario.TabStop = False
        Me.gb_datos_preciario.Text = "Datos de la linea de preciario seleccionada"
        '
        'Configurador_dia_sch_mat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1487, 608)
        Me.Controls.Add(Me.tlp_configurador)
        Me.Name = "Configurador_dia_sch_mat"
        Me.Text = "Configurador_dia_sch_mat"
        Me.tlp_configurador.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_configurador As TableLayoutPanel
    Friend WithEvents gb_diametro As GroupBox
    Friend WithEvents gb_schedule As GroupBox
    Friend WithEvents gb_materiales As GroupBox
    Friend WithEvents gb_coeficiente As GroupBox
    Friend WithEvents gb_preciario As GroupBox
    Friend WithEvents gb_tipo_union As GroupBox
    Friend WithEvents gb_grupos_unidad_medida As GroupBox
    Friend WithEvents gb_ubicacion As GroupBox
    Friend WithEvents gb_unidad_medida As GroupBox
    Friend WithEvents gb_tipo_equipo As GroupBox
    Friend WithEvents gb_rating As GroupBox
    Friend WithEvents gb_tipo_pieza As GroupBox
    Friend WithEvents gb_tarea_tipo As GroupBox
    Friend WithEvents gb_combinaciones As GroupBox
    Friend WithEvents gb_datos_preciario As GroupBox
End Class
