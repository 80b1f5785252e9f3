<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FormComparadorCronograma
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
        lblInfo = New Label()
        tlp_comparador_cronograma = New TableLayoutPanel()
        bt_comparar_cronograma = New Button()
        bt_comparar_fechas = New Button()
        bt_comparar_totales = New Button()
        dtg_comparador = New DataGridView()
        bt_exportar = New Button()
        cb_tablas = New ComboBox()
        cb_fecha = New ComboBox()
        cb_cod_isometrico = New ComboBox()
        lbl_fecha = New Label()
        lbl_cod_isometrico = New Label()
        tlp_comparador_cronograma.SuspendLayout()
        CType(dtg_comparador, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblInfo
        ' 
        lblInfo.AutoSize = True
        lblInfo.Location = New Point(3, 0)
        lblInfo.Name = "lblInfo"
        lblInfo.Size = New Size(39, 13)
        lblInfo.TabIndex = 0
        lblInfo.Text = "Label1"
        ' 
        ' tlp_comparador_cronograma
        ' 
        tlp_comparador_cronograma.ColumnCount = 10
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.Controls.Add(bt_comparar_cronograma, 6, 0)
        tlp_comparador_cronograma.Controls.Add(bt_comparar_fechas, 5, 0)
        tlp_comparador_cronograma.Controls.Add(bt_comparar_totales, 4, 0)
        tlp_comparador_cronograma.Controls.Add(lblInfo, 0, 0)
        tlp_comparador_cronograma.Controls.Add(dtg_comparador, 0, 1)
        tlp_comparador_cronograma.Controls.Add(bt_exportar, 7, 0)
        tlp_comparador_cronograma.Controls.Add(cb_tablas, 2, 0)
        tlp_comparador_cronograma.Controls.Add(cb_fecha, 8, 0)
        tlp_comparador_cronograma.Controls.Add(cb_cod_isometrico, 9, 0)
        tlp_comparador_cronograma.Controls.Add(lbl_fecha, 8, 1)
        tlp_comparador_cronograma.Controls.Add(lbl_cod_isometrico, 9, 1)
        tlp_comparador_cronograma.Dock = DockStyle.Fill
        tlp_comparador_cronograma.Location = New Point(0, 0)
        tlp_comparador_cronograma.Name = "tlp_comparador_cronograma"
        tlp_comparador_cronograma.RowCount = 10
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.RowStyles.Add(New RowStyle(SizeType.Percent, 10F))
        tlp_comparador_cronograma.Size = New Size(800, 450)
        tlp_comparador_cronograma.TabIndex = 1
        ' 
        ' bt_comparar_cronograma
        ' 
        bt_comparar_cronograma.Dock = DockStyle.Fill
        bt_comparar_cronograma.Location = New Point(483, 3)
        bt_comparar_cronograma.Name = "bt_comparar_cronograma"
        bt_comparar_cronograma.Size = New Size(74, 39)
        bt_comparar_cronograma.TabIndex = 5
        bt_comparar_cronograma.Text = "Comparar Cronograma"
        bt_comparar_cronograma.UseVisualStyleBackColor = True
        ' 
        ' bt_comparar_fechas
        ' 
        bt_comparar_fechas.Dock = DockStyle.Fill
        bt_comparar_fechas.Location = New Point(403, 3)
        bt_comparar_fechas.Name = "bt_comparar_fechas"
        bt_comparar_fechas.Size = New Size(74, 39)
        bt_comparar_fechas.TabIndex = 4
        bt_comparar_fechas.Text = "Comparar Fechas"
        bt_comparar_fechas.UseVisualStyleBackColor = True
        ' 
        ' bt_comparar_totales
        ' 
        bt_comparar_totales.Dock = DockStyle.Fill
        bt_comparar_totales.Location = New Point(323, 3)
        bt_comparar_totales.Name = "bt_comparar_totales"
        bt_comparar_totales.Size = New Size(74, 39)
        bt_comparar_totales.TabIndex = 3
        bt_comparar_totales.Text = "Comparar Totales"
        bt_comparar_totales.UseVisualStyleBackColor = True
        ' 
        ' dtg_comparador
        ' 
        dtg_comparador.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        tlp_comparador_cronograma.SetColumnSpan(dtg_comparador, 10)
        dtg_comparador.Dock = DockStyle.Fill
        dtg_comparador.Location = New Point(3, 48)
        dtg_comparador.Name = "dtg_comparador"
        tlp_comparador_cronograma.SetRowSpan(dtg_comparador, 9)
        dtg_comparador.Size = New Size(794, 399)
        dtg_comparador.TabIndex = 1
        ' 
        ' bt_exportar
        ' 
        bt_exportar.Dock = DockStyle.Fill
        bt_exportar.Location = New Point(563, 3)
        bt_exportar.Name = "bt_exportar"
        bt_exportar.Size = New Size(74, 39)
        bt_exportar.TabIndex = 2
        bt_exportar.Text = "Exportar"
        bt_exportar.UseVisualStyleBackColor = True
        ' 
        ' cb_tablas
        ' 
        tlp_comparador_cronograma.SetColumnSpan(cb_tablas, 2)
        cb_tablas.Dock = DockStyle.Fill
        cb_tablas.FormattingEnabled = True
        cb_tablas.Location = New Point(163, 3)
        cb_tablas.Name = "cb_tablas"
        cb_tablas.Size = New Size(154, 21)
        cb_tablas.TabIndex = 6
        ' 
        ' cb_fecha
        ' 
        cb_fecha.Dock = DockStyle.Fill
        cb_fecha.DropDownStyle = ComboBoxStyle.DropDownList
        cb_fecha.FormattingEnabled = True
        cb_fecha.Name = "cb_fecha"
        cb_fecha.Size = New Size(74, 21)
        cb_fecha.TabIndex = 7
        ' 
        ' cb_cod_isometrico
        ' 
        cb_cod_isometrico.Dock = DockStyle.Fill
        cb_cod_isometrico.DropDownStyle = ComboBoxStyle.DropDownList
        cb_cod_isometrico.FormattingEnabled = True
        cb_cod_isometrico.Name = "cb_cod_isometrico"
        cb_cod_isometrico.Size = New Size(74, 21)
        cb_cod_isometrico.TabIndex = 8
        ' 
        ' lbl_fecha
        ' 
        lbl_fecha.AutoSize = True
        lbl_fecha.Dock = DockStyle.Top
        lbl_fecha.Location = New Point(643, 45)
        lbl_fecha.Name = "lbl_fecha"
        lbl_fecha.Size = New Size(74, 13)
        lbl_fecha.TabIndex = 9
        lbl_fecha.Text = "Fecha"
        ' 
        ' lbl_cod_isometrico
        ' 
        lbl_cod_isometrico.AutoSize = True
        lbl_cod_isometrico.Dock = DockStyle.Top
        lbl_cod_isometrico.Location = New Point(723, 45)
        lbl_cod_isometrico.Name = "lbl_cod_isometrico"
        lbl_cod_isometrico.Size = New Size(74, 13)
        lbl_cod_isometrico.TabIndex = 10
        lbl_cod_isometrico.Text = "cod_isometrico"
        ' 
        ' FormComparadorCronograma
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Controls.Add(tlp_comparador_cronograma)
        Name = "FormComparadorCronograma"
        Text = "FormComparadorCronograma"
        tlp_comparador_cronograma.ResumeLayout(False)
        tlp_comparador_cronograma.PerformLayout()
        CType(dtg_comparador, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
    Friend WithEvents lblInfo As Label
    Friend WithEvents tlp_comparador_cronograma As TableLayoutPanel
    Friend WithEvents bt_comparar_cronograma As Button
    Friend WithEvents bt_comparar_fechas As Button
    Friend WithEvents bt_comparar_totales As Button
    Friend WithEvents dtg_comparador As DataGridView
    Friend WithEvents bt_exportar As Button
    Friend WithEvents cb_tablas As ComboBox
    Friend WithEvents cb_fecha As ComboBox
    Friend WithEvents cb_cod_isometrico As ComboBox
    Friend WithEvents lbl_fecha As Label
    Friend WithEvents lbl_cod_isometrico As Label
End Class
