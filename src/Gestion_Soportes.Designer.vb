<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Gestion_Soportes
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
        Me.tlp_gestion_soportes = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_buscar = New System.Windows.Forms.GroupBox()
        Me.gb_buscar_soporte = New System.Windows.Forms.GroupBox()
        Me.gb_soportes = New System.Windows.Forms.GroupBox()
        Me.gb_tramos = New System.Windows.Forms.GroupBox()
        Me.gb_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_despiece = New System.Windows.Forms.GroupBox()
        Me.tlp_despiece = New System.Windows.Forms.TableLayoutPanel()
        Me.lb_soporte_sel = New System.Windows.Forms.Label()
        Me.dgv_despiece = New System.Windows.Forms.DataGridView()
        Me.tlp_acciones_despiece = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_guardar_despiece = New System.Windows.Forms.Button()
        Me.bt_añadir_pieza = New System.Windows.Forms.Button()
        Me.bt_eliminar_pieza = New System.Windows.Forms.Button()
        Me.gb_produccion = New System.Windows.Forms.GroupBox()
        Me.tlp_produccion = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_vinculacion = New System.Windows.Forms.GroupBox()
        Me.tlp_acciones_union = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_asignar_union = New System.Windows.Forms.Button()
        Me.bt_quitar_union = New System.Windows.Forms.Button()
        Me.bt_auto_casar = New System.Windows.Forms.Button()
        Me.bt_sugerencias = New System.Windows.Forms.Button()
        Me.gb_casadas = New System.Windows.Forms.GroupBox()
        Me.tlp_casadas = New System.Windows.Forms.TableLayoutPanel()
        Me.dgv_casadas = New System.Windows.Forms.DataGridView()
        Me.lbx_sugerencias = New System.Windows.Forms.ListBox()
        Me.lb_resumen = New System.Windows.Forms.Label()
        Me.tlp_gestion_soportes.SuspendLayout()
        Me.gb_despiece.SuspendLayout()
        Me.tlp_despiece.SuspendLayout()
        CType(Me.dgv_despiece, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tlp_acciones_despiece.SuspendLayout()
        Me.gb_produccion.SuspendLayout()
        Me.tlp_produccion.SuspendLayout()
        Me.gb_vinculacion.SuspendLayout()
        Me.tlp_acciones_union.SuspendLayout()
        Me.gb_casadas.SuspendLayout()
        Me.tlp_casadas.SuspendLayout()
        CType(Me.dgv_casadas, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tlp_gestion_soportes
        '
        Me.tlp_gestion_soportes.ColumnCount = 16
        For i As Integer = 0 To 15
            Me.tlp_gestion_soportes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 6.25!))
        Next
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_buscar, 0, 0)
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_buscar_soporte, 0, 4)
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_soportes, 0, 7)
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_tramos, 4, 0)
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_uniones, 10, 0)
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_despiece, 4, 7)
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_vinculacion, 10, 7)
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_casadas, 10, 8)
        Me.tlp_gestion_soportes.Controls.Add(Me.gb_produccion, 4, 14)
        Me.tlp_gestion_soportes.Controls.Add(Me.lb_resumen, 4, 17)
        Me.tlp_gestion_soportes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_gestion_soportes.Location = New System.Drawing.Point(0, 0)
        Me.tlp_gestion_soportes.Name = "tlp_gestion_soportes"
        Me.tlp_gestion_soportes.RowCount = 20
        For i As Integer = 0 To 19
            Me.tlp_gestion_soportes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Next
        Me.tlp_gestion_soportes.Size = New System.Drawing.Size(1184, 661)
        Me.tlp_gestion_soportes.TabIndex = 0
        '
        'gb_buscar
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_buscar, 4)
        Me.gb_buscar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_buscar.Location = New System.Drawing.Point(3, 3)
        Me.gb_buscar.Name = "gb_buscar"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_buscar, 4)
        Me.gb_buscar.TabIndex = 0
        Me.gb_buscar.TabStop = False
        Me.gb_buscar.Text = "Buscar línea"
        '
        'gb_buscar_soporte
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_buscar_soporte, 4)
        Me.gb_buscar_soporte.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_buscar_soporte.Location = New System.Drawing.Point(3, 130)
        Me.gb_buscar_soporte.Name = "gb_buscar_soporte"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_buscar_soporte, 3)
        Me.gb_buscar_soporte.TabIndex = 9
        Me.gb_buscar_soporte.TabStop = False
        Me.gb_buscar_soporte.Text = "Buscar soportes"
        '
        'gb_soportes
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_soportes, 4)
        Me.gb_soportes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_soportes.Location = New System.Drawing.Point(3, 223)
        Me.gb_soportes.Name = "gb_soportes"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_soportes, 13)
        Me.gb_soportes.TabIndex = 1
        Me.gb_soportes.TabStop = False
        Me.gb_soportes.Text = "Soportes"
        '
        'gb_tramos
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_tramos, 6)
        Me.gb_tramos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tramos.Location = New System.Drawing.Point(299, 3)
        Me.gb_tramos.Name = "gb_tramos"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_tramos, 7)
        Me.gb_tramos.TabIndex = 2
        Me.gb_tramos.TabStop = False
        Me.gb_tramos.Text = "Spool"
        '
        'gb_uniones
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_uniones, 6)
        Me.gb_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones.Location = New System.Drawing.Point(739, 3)
        Me.gb_uniones.Name = "gb_uniones"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_uniones, 7)
        Me.gb_uniones.TabIndex = 3
        Me.gb_uniones.TabStop = False
        Me.gb_uniones.Text = "Seleccionar uniones"
        '
        'gb_despiece
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_despiece, 6)
        Me.gb_despiece.Controls.Add(Me.tlp_despiece)
        Me.gb_despiece.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_despiece.Location = New System.Drawing.Point(299, 223)
        Me.gb_despiece.Name = "gb_despiece"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_despiece, 7)
        Me.gb_despiece.TabIndex = 4
        Me.gb_despiece.TabStop = False
        Me.gb_despiece.Text = "Despiece"
        '
        'tlp_despiece
        '
        Me.tlp_despiece.ColumnCount = 1
        Me.tlp_despiece.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_despiece.Controls.Add(Me.lb_soporte_sel, 0, 0)
        Me.tlp_despiece.Controls.Add(Me.dgv_despiece, 0, 1)
        Me.tlp_despiece.Controls.Add(Me.tlp_acciones_despiece, 0, 2)
        Me.tlp_despiece.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_despiece.Location = New System.Drawing.Point(3, 16)
        Me.tlp_despiece.Name = "tlp_despiece"
        Me.tlp_despiece.RowCount = 3
        Me.tlp_despiece.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tlp_despiece.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_despiece.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 38.0!))
        Me.tlp_despiece.Size = New System.Drawing.Size(434, 192)
        Me.tlp_despiece.TabIndex = 0
        '
        'lb_soporte_sel
        '
        Me.lb_soporte_sel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_soporte_sel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.lb_soporte_sel.Location = New System.Drawing.Point(3, 0)
        Me.lb_soporte_sel.Name = "lb_soporte_sel"
        Me.lb_soporte_sel.Size = New System.Drawing.Size(428, 24)
        Me.lb_soporte_sel.TabIndex = 0
        Me.lb_soporte_sel.Text = "Seleccione un soporte"
        Me.lb_soporte_sel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dgv_despiece
        '
        Me.dgv_despiece.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv_despiece.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv_despiece.Location = New System.Drawing.Point(3, 27)
        Me.dgv_despiece.Name = "dgv_despiece"
        Me.dgv_despiece.Size = New System.Drawing.Size(428, 124)
        Me.dgv_despiece.TabIndex = 1
        '
        'tlp_acciones_despiece
        '
        Me.tlp_acciones_despiece.ColumnCount = 3
        Me.tlp_acciones_despiece.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_acciones_despiece.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_acciones_despiece.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tlp_acciones_despiece.Controls.Add(Me.bt_guardar_despiece, 0, 0)
        Me.tlp_acciones_despiece.Controls.Add(Me.bt_añadir_pieza, 1, 0)
        Me.tlp_acciones_despiece.Controls.Add(Me.bt_eliminar_pieza, 2, 0)
        Me.tlp_acciones_despiece.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_acciones_despiece.Location = New System.Drawing.Point(3, 157)
        Me.tlp_acciones_despiece.Name = "tlp_acciones_despiece"
        Me.tlp_acciones_despiece.RowCount = 1
        Me.tlp_acciones_despiece.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_acciones_despiece.Size = New System.Drawing.Size(428, 32)
        Me.tlp_acciones_despiece.TabIndex = 2
        '
        'bt_guardar_despiece
        '
        Me.bt_guardar_despiece.BackgroundImage = My.Resources.Resources.checkverde
        Me.bt_guardar_despiece.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_guardar_despiece.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_guardar_despiece.Location = New System.Drawing.Point(3, 3)
        Me.bt_guardar_despiece.Name = "bt_guardar_despiece"
        Me.bt_guardar_despiece.Size = New System.Drawing.Size(136, 26)
        Me.bt_guardar_despiece.TabIndex = 0
        Me.bt_guardar_despiece.UseVisualStyleBackColor = True
        '
        'bt_añadir_pieza
        '
        Me.bt_añadir_pieza.BackgroundImage = My.Resources.Resources.mas1
        Me.bt_añadir_pieza.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_añadir_pieza.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_añadir_pieza.Location = New System.Drawing.Point(145, 3)
        Me.bt_añadir_pieza.Name = "bt_añadir_pieza"
        Me.bt_añadir_pieza.Size = New System.Drawing.Size(136, 26)
        Me.bt_añadir_pieza.TabIndex = 1
        Me.bt_añadir_pieza.UseVisualStyleBackColor = True
        '
        'bt_eliminar_pieza
        '
        Me.bt_eliminar_pieza.BackgroundImage = My.Resources.Resources.menos1
        Me.bt_eliminar_pieza.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.bt_eliminar_pieza.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_eliminar_pieza.Location = New System.Drawing.Point(287, 3)
        Me.bt_eliminar_pieza.Name = "bt_eliminar_pieza"
        Me.bt_eliminar_pieza.Size = New System.Drawing.Size(138, 26)
        Me.bt_eliminar_pieza.TabIndex = 2
        Me.bt_eliminar_pieza.UseVisualStyleBackColor = True
        '
        'gb_produccion
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_produccion, 6)
        Me.gb_produccion.Controls.Add(Me.tlp_produccion)
        Me.gb_produccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_produccion.Location = New System.Drawing.Point(299, 553)
        Me.gb_produccion.Name = "gb_produccion"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_produccion, 2)
        Me.gb_produccion.TabIndex = 5
        Me.gb_produccion.TabStop = False
        Me.gb_produccion.Text = "Producción"
        '
        'tlp_produccion
        '
        Me.tlp_produccion.ColumnCount = 1
        Me.tlp_produccion.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_produccion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_produccion.Location = New System.Drawing.Point(3, 16)
        Me.tlp_produccion.Name = "tlp_produccion"
        Me.tlp_produccion.RowCount = 1
        Me.tlp_produccion.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_produccion.Size = New System.Drawing.Size(874, 81)
        Me.tlp_produccion.TabIndex = 0
        '
        'gb_vinculacion
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_vinculacion, 6)
        Me.gb_vinculacion.Controls.Add(Me.tlp_acciones_union)
        Me.gb_vinculacion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_vinculacion.Location = New System.Drawing.Point(739, 223)
        Me.gb_vinculacion.Name = "gb_vinculacion"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_vinculacion, 1)
        Me.gb_vinculacion.TabIndex = 6
        Me.gb_vinculacion.TabStop = False
        Me.gb_vinculacion.Text = "Vinculación"
        '
        'tlp_acciones_union
        '
        Me.tlp_acciones_union.ColumnCount = 4
        Me.tlp_acciones_union.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_acciones_union.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_acciones_union.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_acciones_union.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tlp_acciones_union.Controls.Add(Me.bt_asignar_union, 0, 0)
        Me.tlp_acciones_union.Controls.Add(Me.bt_quitar_union, 1, 0)
        Me.tlp_acciones_union.Controls.Add(Me.bt_auto_casar, 2, 0)
        Me.tlp_acciones_union.Controls.Add(Me.bt_sugerencias, 3, 0)
        Me.tlp_acciones_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_acciones_union.Location = New System.Drawing.Point(3, 16)
        Me.tlp_acciones_union.Name = "tlp_acciones_union"
        Me.tlp_acciones_union.RowCount = 1
        Me.tlp_acciones_union.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_acciones_union.Size = New System.Drawing.Size(434, 30)
        Me.tlp_acciones_union.TabIndex = 0
        '
        'bt_asignar_union
        '
        Me.bt_asignar_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_asignar_union.Location = New System.Drawing.Point(3, 3)
        Me.bt_asignar_union.Name = "bt_asignar_union"
        Me.bt_asignar_union.Size = New System.Drawing.Size(102, 24)
        Me.bt_asignar_union.TabIndex = 0
        Me.bt_asignar_union.Text = "Vincular"
        Me.bt_asignar_union.UseVisualStyleBackColor = True
        '
        'bt_quitar_union
        '
        Me.bt_quitar_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_quitar_union.Location = New System.Drawing.Point(111, 3)
        Me.bt_quitar_union.Name = "bt_quitar_union"
        Me.bt_quitar_union.Size = New System.Drawing.Size(102, 24)
        Me.bt_quitar_union.TabIndex = 1
        Me.bt_quitar_union.Text = "Quitar"
        Me.bt_quitar_union.UseVisualStyleBackColor = True
        '
        'bt_auto_casar
        '
        Me.bt_auto_casar.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_auto_casar.Location = New System.Drawing.Point(219, 3)
        Me.bt_auto_casar.Name = "bt_auto_casar"
        Me.bt_auto_casar.Size = New System.Drawing.Size(102, 24)
        Me.bt_auto_casar.TabIndex = 2
        Me.bt_auto_casar.Text = "Auto 1:1"
        Me.bt_auto_casar.UseVisualStyleBackColor = True
        '
        'bt_sugerencias
        '
        Me.bt_sugerencias.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_sugerencias.Location = New System.Drawing.Point(327, 3)
        Me.bt_sugerencias.Name = "bt_sugerencias"
        Me.bt_sugerencias.Size = New System.Drawing.Size(104, 24)
        Me.bt_sugerencias.TabIndex = 3
        Me.bt_sugerencias.Text = "Sugerir"
        Me.bt_sugerencias.UseVisualStyleBackColor = True
        '
        'gb_casadas
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.gb_casadas, 6)
        Me.gb_casadas.Controls.Add(Me.tlp_casadas)
        Me.gb_casadas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_casadas.Location = New System.Drawing.Point(739, 278)
        Me.gb_casadas.Name = "gb_casadas"
        Me.tlp_gestion_soportes.SetRowSpan(Me.gb_casadas, 6)
        Me.gb_casadas.TabIndex = 7
        Me.gb_casadas.TabStop = False
        Me.gb_casadas.Text = "Soportes ↔ uniones"
        '
        'tlp_casadas
        '
        Me.tlp_casadas.ColumnCount = 1
        Me.tlp_casadas.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_casadas.Controls.Add(Me.dgv_casadas, 0, 0)
        Me.tlp_casadas.Controls.Add(Me.lbx_sugerencias, 0, 1)
        Me.tlp_casadas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_casadas.Location = New System.Drawing.Point(3, 16)
        Me.tlp_casadas.Name = "tlp_casadas"
        Me.tlp_casadas.RowCount = 2
        Me.tlp_casadas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlp_casadas.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 70.0!))
        Me.tlp_casadas.Size = New System.Drawing.Size(434, 137)
        Me.tlp_casadas.TabIndex = 0
        '
        'dgv_casadas
        '
        Me.dgv_casadas.AllowUserToAddRows = False
        Me.dgv_casadas.AllowUserToDeleteRows = False
        Me.dgv_casadas.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgv_casadas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgv_casadas.Location = New System.Drawing.Point(3, 3)
        Me.dgv_casadas.Name = "dgv_casadas"
        Me.dgv_casadas.ReadOnly = True
        Me.dgv_casadas.RowHeadersVisible = False
        Me.dgv_casadas.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgv_casadas.Size = New System.Drawing.Size(428, 61)
        Me.dgv_casadas.TabIndex = 0
        '
        'lbx_sugerencias
        '
        Me.lbx_sugerencias.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lbx_sugerencias.FormattingEnabled = True
        Me.lbx_sugerencias.Location = New System.Drawing.Point(3, 70)
        Me.lbx_sugerencias.Name = "lbx_sugerencias"
        Me.lbx_sugerencias.Size = New System.Drawing.Size(428, 64)
        Me.lbx_sugerencias.TabIndex = 1
        Me.lbx_sugerencias.Visible = False
        '
        'lb_resumen
        '
        Me.tlp_gestion_soportes.SetColumnSpan(Me.lb_resumen, 4)
        Me.lb_resumen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lb_resumen.Location = New System.Drawing.Point(3, 553)
        Me.lb_resumen.Name = "lb_resumen"
        Me.tlp_gestion_soportes.SetRowSpan(Me.lb_resumen, 3)
        Me.lb_resumen.Size = New System.Drawing.Size(290, 105)
        Me.lb_resumen.TabIndex = 8
        Me.lb_resumen.Text = "Resumen"
        Me.lb_resumen.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Gestion_Soportes
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1184, 661)
        Me.Controls.Add(Me.tlp_gestion_soportes)
        Me.Name = "Gestion_Soportes"
        Me.Text = "Gestión Soportes"
        Me.tlp_gestion_soportes.ResumeLayout(False)
        Me.gb_despiece.ResumeLayout(False)
        Me.tlp_despiece.ResumeLayout(False)
        CType(Me.dgv_despiece, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tlp_acciones_despiece.ResumeLayout(False)
        Me.gb_produccion.ResumeLayout(False)
        Me.tlp_produccion.ResumeLayout(False)
        Me.gb_vinculacion.ResumeLayout(False)
        Me.tlp_acciones_union.ResumeLayout(False)
        Me.gb_casadas.ResumeLayout(False)
        Me.tlp_casadas.ResumeLayout(False)
        CType(Me.dgv_casadas, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_gestion_soportes As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents gb_buscar As System.Windows.Forms.GroupBox
    Friend WithEvents gb_buscar_soporte As System.Windows.Forms.GroupBox
    Friend WithEvents gb_soportes As System.Windows.Forms.GroupBox
    Friend WithEvents gb_tramos As System.Windows.Forms.GroupBox
    Friend WithEvents gb_uniones As System.Windows.Forms.GroupBox
    Friend WithEvents gb_despiece As System.Windows.Forms.GroupBox
    Friend WithEvents tlp_despiece As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lb_soporte_sel As System.Windows.Forms.Label
    Friend WithEvents dgv_despiece As System.Windows.Forms.DataGridView
    Friend WithEvents tlp_acciones_despiece As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents bt_guardar_despiece As System.Windows.Forms.Button
    Friend WithEvents bt_añadir_pieza As System.Windows.Forms.Button
    Friend WithEvents bt_eliminar_pieza As System.Windows.Forms.Button
    Friend WithEvents gb_produccion As System.Windows.Forms.GroupBox
    Friend WithEvents tlp_produccion As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents gb_vinculacion As System.Windows.Forms.GroupBox
    Friend WithEvents tlp_acciones_union As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents bt_asignar_union As System.Windows.Forms.Button
    Friend WithEvents bt_quitar_union As System.Windows.Forms.Button
    Friend WithEvents bt_auto_casar As System.Windows.Forms.Button
    Friend WithEvents bt_sugerencias As System.Windows.Forms.Button
    Friend WithEvents gb_casadas As System.Windows.Forms.GroupBox
    Friend WithEvents tlp_casadas As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents dgv_casadas As System.Windows.Forms.DataGridView
    Friend WithEvents lbx_sugerencias As System.Windows.Forms.ListBox
    Friend WithEvents lb_resumen As System.Windows.Forms.Label
End Class
