<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Mediciones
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
        Me.tlp_mediciones = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_valores = New System.Windows.Forms.GroupBox()
        Me.tlp_tipo_datos = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_estado = New System.Windows.Forms.Button()
        Me.bt_mixto = New System.Windows.Forms.Button()
        Me.bt_subasuntos = New System.Windows.Forms.Button()
        Me.bt_horas = New System.Windows.Forms.Button()
        Me.bt_líneas_contrato = New System.Windows.Forms.Button()
        Me.bt_calidad = New System.Windows.Forms.Button()
        Me.bt_produccion = New System.Windows.Forms.Button()
        Me.bt_actualizar = New System.Windows.Forms.Button()
        Me.gb_tipo_union = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_medida = New System.Windows.Forms.GroupBox()
        Me.gb_resultados = New System.Windows.Forms.GroupBox()
        Me.dgvPivot = New System.Windows.Forms.DataGridView()
        Me.gb_ubicacion = New System.Windows.Forms.GroupBox()
        Me.gb_organizar_datos = New System.Windows.Forms.GroupBox()
        Me.tlp_organizar_datos = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_valor = New System.Windows.Forms.Label()
        Me.lb_columna = New System.Windows.Forms.Label()
        Me.cbValor = New System.Windows.Forms.ComboBox()
        Me.cbFila = New System.Windows.Forms.ComboBox()
        Me.cbColumna = New System.Windows.Forms.ComboBox()
        Me.lb_fila = New System.Windows.Forms.Label()
        Me.gb_tipo_equipo = New System.Windows.Forms.GroupBox()
        Me.trw_mediciones = New System.Windows.Forms.TreeView()
        Me.tlp_mediciones.SuspendLayout()
        Me.gb_valores.SuspendLayout()
        Me.tlp_tipo_datos.SuspendLayout()
        Me.gb_resultados.SuspendLayout()
        Me.gb_organizar_datos.SuspendLayout()
        Me.tlp_organizar_datos.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_mediciones
        '
        Me.tlp_mediciones.ColumnCount = 20
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.Controls.Add(Me.gb_valores, 12, 0)
        Me.tlp_mediciones.Controls.Add(Me.gb_tipo_union, 9, 0)
        Me.tlp_mediciones.Controls.Add(Me.gb_unidad_medida, 6, 2)
        Me.tlp_mediciones.Controls.Add(Me.gb_resultados, 3, 4)
        Me.tlp_mediciones.Controls.Add(Me.gb_ubicacion, 6, 0)
        Me.tlp_mediciones.Controls.Add(Me.gb_organizar_datos, 15, 0)
        Me.tlp_mediciones.Controls.Add(Me.gb_tipo_equipo, 3, 0)
        Me.tlp_mediciones.Controls.Add(Me.trw_mediciones, 0, 0)
        Me.tlp_mediciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_mediciones.Location = New System.Drawing.Point(0, 0)
        Me.tlp_mediciones.Name = "tlp_mediciones"
        Me.tlp_mediciones.RowCount = 20
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_mediciones.Size = New System.Drawing.Size(1446, 586)
        Me.tlp_mediciones.TabIndex = 0
        '
        'gb_valores
        '
        Me.tlp_mediciones.SetColumnSpan(Me.gb_valores, 3)
        Me.gb_valores.Controls.Add(Me.tlp_tipo_datos)
        Me.gb_valores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_valores.Location = New System.Drawing.Point(867, 3)
        Me.gb_valores.Name = "gb_valores"
        Me.tlp_mediciones.SetRowSpan(Me.gb_valores, 4)
        Me.gb_valores.Size = New System.Drawing.Size(210, 110)
        Me.gb_valores.TabIndex = 8
        Me.gb_valores.TabStop = False
        Me.gb_valores.Text = "Datos a mostrar"
        '
        'tlp_tipo_datos
        '
        Me.tlp_tipo_datos.ColumnCount = 3
        Me.tlp_tipo_datos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_tipo_datos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_tipo_datos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33334!))
        Me.tlp_tipo_datos.Controls.Add(Me.bt_estado, 0, 2)
        Me.tlp_tipo_datos.Controls.Add(Me.bt_mixto, 2, 1)
        Me.tlp_tipo_datos.Controls.Add(Me.bt_subasuntos, 1, 1)
        Me.tlp_tipo_datos.Controls.Add(Me.bt_horas, 0, 1)
        Me.tlp_tipo_datos.Controls.Add(Me.bt_líneas_contrato, 2, 0)
        Me.tlp_tipo_datos.Controls.Add(Me.bt_calidad, 1, 0)
        Me.tlp_tipo_datos.Controls.Add(Me.bt_produccion, 0, 0)
        Me.tlp_tipo_datos.Controls.Add(Me.bt_actualizar, 2, 4)
        Me.tlp_tipo_datos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_tipo_datos.Location = New System.Drawing.Point(3, 16)
        Me.tlp_tipo_datos.Name = "tlp_tipo_datos"
        Me.tlp_tipo_datos.RowCount = 6
        Me.tlp_tipo_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipo_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipo_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipo_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipo_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipo_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 16.66667!))
        Me.tlp_tipo_datos.Size = New System.Drawing.Size(204, 91)
        Me.tlp_tipo_datos.TabIndex = 0
        '
        'bt_estado
        '
        Me.bt_estado.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_estado.Location = New System.Drawing.Point(3, 33)
        Me.bt_estado.Name = "bt_estado"
        Me.bt_estado.Size = New System.Drawing.Size(61, 9)
        Me.bt_estado.TabIndex = 6
        Me.bt_estado.Text = "Estados"
        Me.bt_estado.UseVisualStyleBackColor = True
        '
        'bt_mixto
        '
        Me.bt_mixto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_mixto.Location = New System.Drawing.Point(138, 18)
        Me.bt_mixto.Name = "bt_mixto"
        Me.bt_mixto.Size = New System.Drawing.Size(63, 9)
        Me.bt_mixto.TabIndex = 5
        Me.bt_mixto.Text = "Produccion Calidad"
        Me.bt_mixto.UseVisualStyleBackColor = True
        '
        'bt_subasuntos
        '
        Me.bt_subasuntos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_subasuntos.Location = New System.Drawing.Point(70, 18)
        Me.bt_subasuntos.Name = "bt_subasuntos"
        Me.bt_subasuntos.Size = New System.Drawing.Size(62, 9)
        Me.bt_subasuntos.TabIndex = 4
        Me.bt_subasuntos.Text = "Subasuntos"
        Me.bt_subasuntos.UseVisualStyleBackColor = True
        '
        'bt_horas
        '
        Me.bt_horas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_horas.Location = New System.Drawing.Point(3, 18)
        Me.bt_horas.Name = "bt_horas"
        Me.bt_horas.Size = New System.Drawing.Size(61, 9)
        Me.bt_horas.TabIndex = 3
        Me.bt_horas.Text = "Horas Hombre"
        Me.bt_horas.UseVisualStyleBackColor = True
        '
        'bt_líneas_contrato
        '
        Me.bt_líneas_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_líneas_contrato.Location = New System.Drawing.Point(138, 3)
        Me.bt_líneas_contrato.Name = "bt_líneas_contrato"
        Me.bt_líneas_contrato.Size = New System.Drawing.Size(63, 9)
        Me.bt_líneas_contrato.TabIndex = 2
        Me.bt_líneas_contrato.Text = "Líneas_contrato"
        Me.bt_líneas_contrato.UseVisualStyleBackColor = True
        '
        'bt_calidad
        '
        Me.bt_calidad.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_calidad.Location = New System.Drawing.Point(70, 3)
        Me.bt_calidad.Name = "bt_calidad"
        Me.bt_calidad.Size = New System.Drawing.Size(62, 9)
        Me.bt_calidad.TabIndex = 1
        Me.bt_calidad.Text = "Calidad"
        Me.bt_calidad.UseVisualStyleBackColor = True
        '
        'bt_produccion
        '
        Me.bt_produccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_produccion.Location = New System.Drawing.Point(3, 3)
        Me.bt_produccion.Name = "bt_produccion"
        Me.bt_produccion.Size = New System.Drawing.Size(61, 9)
        Me.bt_produccion.TabIndex = 0
        Me.bt_produccion.Text = "Producción"
        Me.bt_produccion.UseVisualStyleBackColor = True
        '
        'bt_actualizar
        '
        Me.bt_actualizar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_actualizar.Location = New System.Drawing.Point(138, 63)
        Me.bt_actualizar.Name = "bt_actualizar"
        Me.tlp_tipo_datos.SetRowSpan(Me.bt_actualizar, 2)
        Me.bt_actualizar.Size = New System.Drawing.Size(63, 25)
        Me.bt_actualizar.TabIndex = 0
        Me.bt_actualizar.Text = "Actualizar"
        Me.bt_actualizar.UseVisualStyleBackColor = True
        '
        'gb_tipo_union
        '
        Me.tlp_mediciones.SetColumnSpan(Me.gb_tipo_union, 3)
        Me.gb_tipo_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipo_union.Location = New System.Drawing.Point(651, 3)
        Me.gb_tipo_union.Name = "gb_tipo_union"
        Me.tlp_mediciones.SetRowSpan(Me.gb_tipo_union, 4)
        Me.gb_tipo_union.Size = New System.Drawing.Size(210, 110)
        Me.gb_tipo_union.TabIndex = 7
        Me.gb_tipo_union.TabStop = False
        Me.gb_tipo_union.Text = "Tipos de Unión"
        '
        'gb_unidad_medida
        '
        Me.tlp_mediciones.SetColumnSpan(Me.gb_unidad_medida, 3)
        Me.gb_unidad_medida.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_medida.Location = New System.Drawing.Point(435, 61)
        Me.gb_unidad_medida.Name = "gb_unidad_medida"
        Me.tlp_mediciones.SetRowSpan(Me.gb_unidad_medida, 2)
        Me.gb_unidad_medida.Size = New System.Drawing.Size(210, 52)
        Me.gb_unidad_medida.TabIndex = 6
        Me.gb_unidad_medida.TabStop = False
        Me.gb_unidad_medida.Text = "Unidad Medida"
        '
        'gb_resultados
        '
        Me.tlp_mediciones.SetColumnSpan(Me.gb_resultados, 17)
        Me.gb_resultados.Controls.Add(Me.dgvPivot)
        Me.gb_resultados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_resultados.Location = New System.Drawing.Point(219, 119)
        Me.gb_resultados.Name = "gb_resultados"
        Me.tlp_mediciones.SetRowSpan(Me.gb_resultados, 16)
        Me.gb_resultados.Size = New System.Drawing.Size(1224, 464)
        Me.gb_resultados.TabIndex = 5
        Me.gb_resultados.TabStop = False
        Me.gb_resultados.Text = "Resumen de resultados"
        '
        'gb_ubicacion
        '
        Me.tlp_mediciones.SetColumnSpan(Me.gb_ubicacion, 3)
        Me.gb_ubicacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ubicacion.Location = New System.Drawing.Point(435, 3)
        Me.gb_ubicacion.Name = "gb_ubicacion"
        Me.tlp_mediciones.SetRowSpan(Me.gb_ubicacion, 2)
        Me.gb_ubicacion.Size = New System.Drawing.Size(210, 52)
        Me.gb_ubicacion.TabIndex = 4
        Me.gb_ubicacion.TabStop = False
        Me.gb_ubicacion.Text = "Ubicacion"
        '
        'gb_organizar_datos
        '
        Me.tlp_mediciones.SetColumnSpan(Me.gb_organizar_datos, 5)
        Me.gb_organizar_datos.Controls.Add(Me.tlp_organizar_datos)
        Me.gb_organizar_datos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_organizar_datos.Location = New System.Drawing.Point(1083, 3)
        Me.gb_organizar_datos.Name = "gb_organizar_datos"
        Me.tlp_mediciones.SetRowSpan(Me.gb_organizar_datos, 4)
        Me.gb_organizar_datos.Size = New System.Drawing.Size(360, 110)
        Me.gb_organizar_datos.TabIndex = 3
        Me.gb_organizar_datos.TabStop = False
        Me.gb_organizar_datos.Text = "Organizar datos"
        '
        'tlp_organizar_datos
        '
        Me.tlp_organizar_datos.ColumnCount = 3
        Me.tlp_organizar_datos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_organizar_datos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_organizar_datos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_organizar_datos.Controls.Add(Me.lb_valor, 2, 0)
        Me.tlp_organizar_datos.Controls.Add(Me.lb_columna, 1, 0)
        Me.tlp_organizar_datos.Controls.Add(Me.cbValor, 2, 1)
        Me.tlp_organizar_datos.Controls.Add(Me.cbFila, 0, 1)
        Me.tlp_organizar_datos.Controls.Add(Me.cbColumna, 1, 1)
        Me.tlp_organizar_datos.Controls.Add(Me.lb_fila, 0, 0)
        Me.tlp_organizar_datos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_organizar_datos.Location = New System.Drawing.Point(3, 16)
        Me.tlp_organizar_datos.Name = "tlp_organizar_datos"
        Me.tlp_organizar_datos.RowCount = 4
        Me.tlp_organizar_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_organizar_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_organizar_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_organizar_datos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_organizar_datos.Size = New System.Drawing.Size(354, 91)
        Me.tlp_organizar_datos.TabIndex = 1
        '
        'lb_valor
        '
        Me.lb_valor.AutoSize = True
        Me.lb_valor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_valor.Location = New System.Drawing.Point(239, 0)
        Me.lb_valor.Name = "lb_valor"
        Me.lb_valor.Size = New System.Drawing.Size(112, 22)
        Me.lb_valor.TabIndex = 3
        Me.lb_valor.Text = "Valores"
        Me.lb_valor.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lb_columna
        '
        Me.lb_columna.AutoSize = True
        Me.lb_columna.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_columna.Location = New System.Drawing.Point(121, 0)
        Me.lb_columna.Name = "lb_columna"
        Me.lb_columna.Size = New System.Drawing.Size(112, 22)
        Me.lb_columna.TabIndex = 2
        Me.lb_columna.Text = "Columnas"
        Me.lb_columna.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'cbValor
        '
        Me.cbValor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbValor.FormattingEnabled = True
        Me.cbValor.Location = New System.Drawing.Point(239, 25)
        Me.cbValor.Name = "cbValor"
        Me.cbValor.Size = New System.Drawing.Size(112, 21)
        Me.cbValor.TabIndex = 0
        '
        'cbFila
        '
        Me.cbFila.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbFila.FormattingEnabled = True
        Me.cbFila.Location = New System.Drawing.Point(3, 25)
        Me.cbFila.Name = "cbFila"
        Me.cbFila.Size = New System.Drawing.Size(112, 21)
        Me.cbFila.TabIndex = 0
        '
        'cbColumna
        '
        Me.cbColumna.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cbColumna.FormattingEnabled = True
        Me.cbColumna.Location = New System.Drawing.Point(121, 25)
        Me.cbColumna.Name = "cbColumna"
        Me.cbColumna.Size = New System.Drawing.Size(112, 21)
        Me.cbColumna.TabIndex = 0
        '
        'lb_fila
        '
        Me.lb_fila.AutoSize = True
        Me.lb_fila.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_fila.Location = New System.Drawing.Point(3, 0)
        Me.lb_fila.Name = "lb_fila"
        Me.lb_fila.Size = New System.Drawing.Size(112, 22)
        Me.lb_fila.TabIndex = 1
        Me.lb_fila.Text = "Filas"
        Me.lb_fila.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'gb_tipo_equipo
        '
        Me.tlp_mediciones.SetColumnSpan(Me.gb_tipo_equipo, 3)
        Me.gb_tipo_equipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipo_equipo.Location = New System.Drawing.Point(219, 3)
        Me.gb_tipo_equipo.Name = "gb_tipo_equipo"
        Me.tlp_mediciones.SetRowSpan(Me.gb_tipo_equipo, 4)
        Me.gb_tipo_equipo.Size = New System.Drawing.Size(210, 110)
        Me.gb_tipo_equipo.TabIndex = 2
        Me.gb_tipo_equipo.TabStop = False
        Me.gb_tipo_equipo.Text = "Tipos de Equipo"
        '
        'trw_mediciones
        '
        Me.tlp_mediciones.SetColumnSpan(Me.trw_mediciones, 3)
        Me.trw_mediciones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.trw_mediciones.Location = New System.Drawing.Point(3, 3)
        Me.trw_mediciones.Name = "trw_mediciones"
        Me.tlp_mediciones.SetRowSpan(Me.trw_mediciones, 20)
        Me.trw_mediciones.Size = New System.Drawing.Size(210, 580)
        Me.trw_mediciones.TabIndex = 1
        '
        'Mediciones
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1446, 586)
        Me.Controls.Add(Me.tlp_mediciones)
        Me.Name = "Mediciones"
        Me.Text = "Mediciones"
        Me.tlp_mediciones.ResumeLayout(False)
        Me.gb_valores.ResumeLayout(False)
        Me.tlp_tipo_datos.ResumeLayout(False)
        Me.gb_resultados.ResumeLayout(False)
        Me.gb_organizar_datos.ResumeLayout(False)
        Me.tlp_organizar_datos.ResumeLayout(False)
        Me.tlp_organizar_datos.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_mediciones As TableLayoutPanel
    Friend WithEvents trw_mediciones As TreeView
    Friend WithEvents gb_ubicacion As GroupBox
    Friend WithEvents gb_organizar_datos As GroupBox
    Friend WithEvents gb_tipo_equipo As GroupBox
    Friend WithEvents gb_resultados As GroupBox
    Friend WithEvents gb_unidad_medida As GroupBox
    Friend WithEvents gb_tipo_union As GroupBox
    Friend WithEvents gb_valores As GroupBox
    Friend WithEvents cbFila As ComboBox
    Friend WithEvents cbColumna As ComboBox
    Friend WithEvents cbValor As ComboBox
    Friend WithEvents dgvPivot As DataGridView
    Friend WithEvents bt_actualizar As Button
    Friend WithEvents tlp_tipo_datos As TableLayoutPanel
    Friend WithEvents tlp_organizar_datos As TableLayoutPanel
    Friend WithEvents lb_valor As Label
    Friend WithEvents lb_columna As Label
    Friend WithEvents lb_fila As Label
    Friend WithEvents bt_estado As Button
    Friend WithEvents bt_mixto As Button
    Friend WithEvents bt_subasuntos As Button
    Friend WithEvents bt_horas As Button
    Friend WithEvents bt_líneas_contrato As Button
    Friend WithEvents bt_calidad As Button
    Friend WithEvents bt_produccion As Button
End Class
