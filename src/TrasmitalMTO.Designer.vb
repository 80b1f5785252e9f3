<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrasmitalMTO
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
        Me.tlp_trasmitalmto = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_mto_gestion = New System.Windows.Forms.GroupBox()
        Me.gb_revisiones = New System.Windows.Forms.GroupBox()
        Me.gb_mto_pendientes = New System.Windows.Forms.GroupBox()
        Me.gb_opciones_mto = New System.Windows.Forms.GroupBox()
        Me.gb_filtro_isometricos = New System.Windows.Forms.GroupBox()
        Me.gb_contadores = New System.Windows.Forms.GroupBox()
        Me.tlp_trasmitalmto.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_trasmitalmto
        '
        Me.tlp_trasmitalmto.ColumnCount = 20
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.Controls.Add(Me.gb_mto_gestion, 6, 4)
        Me.tlp_trasmitalmto.Controls.Add(Me.gb_revisiones, 3, 5)
        Me.tlp_trasmitalmto.Controls.Add(Me.gb_mto_pendientes, 0, 0)
        Me.tlp_trasmitalmto.Controls.Add(Me.gb_opciones_mto, 15, 0)
        Me.tlp_trasmitalmto.Controls.Add(Me.gb_filtro_isometricos, 0, 5)
        Me.tlp_trasmitalmto.Controls.Add(Me.gb_contadores, 6, 2)
        Me.tlp_trasmitalmto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_trasmitalmto.Location = New System.Drawing.Point(0, 0)
        Me.tlp_trasmitalmto.Name = "tlp_trasmitalmto"
        Me.tlp_trasmitalmto.RowCount = 20
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitalmto.Size = New System.Drawing.Size(1481, 618)
        Me.tlp_trasmitalmto.TabIndex = 0
        '
        'gb_mto_gestion
        '
        Me.tlp_trasmitalmto.SetColumnSpan(Me.gb_mto_gestion, 14)
        Me.gb_mto_gestion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_mto_gestion.Location = New System.Drawing.Point(447, 123)
        Me.gb_mto_gestion.Name = "gb_mto_gestion"
        Me.tlp_trasmitalmto.SetRowSpan(Me.gb_mto_gestion, 16)
        Me.gb_mto_gestion.Size = New System.Drawing.Size(1031, 492)
        Me.gb_mto_gestion.TabIndex = 4
        Me.gb_mto_gestion.TabStop = False
        Me.gb_mto_gestion.Text = "MTO gestión"
        '
        'gb_revisiones
        '
        Me.tlp_trasmitalmto.SetColumnSpan(Me.gb_revisiones, 3)
        Me.gb_revisiones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_revisiones.Location = New System.Drawing.Point(225, 153)
        Me.gb_revisiones.Name = "gb_revisiones"
        Me.tlp_trasmitalmto.SetRowSpan(Me.gb_revisiones, 15)
        Me.gb_revisiones.Size = New System.Drawing.Size(216, 462)
        Me.gb_revisiones.TabIndex = 3
        Me.gb_revisiones.TabStop = False
        Me.gb_revisiones.Text = "Gestionar Revisiones"
        '
        'gb_mto_pendientes
        '
        Me.tlp_trasmitalmto.SetColumnSpan(Me.gb_mto_pendientes, 6)
        Me.gb_mto_pendientes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_mto_pendientes.Location = New System.Drawing.Point(3, 3)
        Me.gb_mto_pendientes.Name = "gb_mto_pendientes"
        Me.tlp_trasmitalmto.SetRowSpan(Me.gb_mto_pendientes, 5)
        Me.gb_mto_pendientes.Size = New System.Drawing.Size(438, 144)
        Me.gb_mto_pendientes.TabIndex = 0
        Me.gb_mto_pendientes.TabStop = False
        Me.gb_mto_pendientes.Text = "MTO's Pendientes de Descargar"
        '
        'gb_opciones_mto
        '
        Me.tlp_trasmitalmto.SetColumnSpan(Me.gb_opciones_mto, 5)
        Me.gb_opciones_mto.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_opciones_mto.Location = New System.Drawing.Point(1113, 3)
        Me.gb_opciones_mto.Name = "gb_opciones_mto"
        Me.tlp_trasmitalmto.SetRowSpan(Me.gb_opciones_mto, 4)
        Me.gb_opciones_mto.Size = New System.Drawing.Size(365, 114)
        Me.gb_opciones_mto.TabIndex = 1
        Me.gb_opciones_mto.TabStop = False
        Me.gb_opciones_mto.Text = "Configurar descarga MTO"
        '
        'gb_filtro_isometricos
        '
        Me.tlp_trasmitalmto.SetColumnSpan(Me.gb_filtro_isometricos, 3)
        Me.gb_filtro_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_filtro_isometricos.Location = New System.Drawing.Point(3, 153)
        Me.gb_filtro_isometricos.Name = "gb_filtro_isometricos"
        Me.tlp_trasmitalmto.SetRowSpan(Me.gb_filtro_isometricos, 15)
        Me.gb_filtro_isometricos.Size = New System.Drawing.Size(216, 462)
        Me.gb_filtro_isometricos.TabIndex = 2
        Me.gb_filtro_isometricos.TabStop = False
        Me.gb_filtro_isometricos.Text = "Gestionar Isométricos"
        '
        'gb_contadores
        '
        Me.tlp_trasmitalmto.SetColumnSpan(Me.gb_contadores, 9)
        Me.gb_contadores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_contadores.Location = New System.Drawing.Point(447, 63)
        Me.gb_contadores.Name = "gb_contadores"
        Me.tlp_trasmitalmto.SetRowSpan(Me.gb_contadores, 2)
        Me.gb_contadores.Size = New System.Drawing.Size(660, 54)
        Me.gb_contadores.TabIndex = 5
        Me.gb_contadores.TabStop = False
        Me.gb_contadores.Text = "Contadores"
        '
        'TrasmitalMTO
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1481, 618)
        Me.Controls.Add(Me.tlp_trasmitalmto)
        Me.Name = "TrasmitalMTO"
        Me.Text = "TrasmitalMTO"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_trasmitalmto.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tlp_trasmitalmto As TableLayoutPanel
    Friend WithEvents gb_mto_pendientes As GroupBox
    Friend WithEvents gb_opciones_mto As GroupBox
    Friend WithEvents gb_mto_gestion As GroupBox
    Friend WithEvents gb_revisiones As GroupBox
    Friend WithEvents gb_filtro_isometricos As GroupBox
    Friend WithEvents gb_contadores As GroupBox
End Class
