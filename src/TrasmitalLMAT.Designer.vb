<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrasmitalLMAT
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tlp_trasmitallmat = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_lmat_gestion = New System.Windows.Forms.GroupBox()
        Me.gb_revisiones = New System.Windows.Forms.GroupBox()
        Me.gb_lmat_pendientes = New System.Windows.Forms.GroupBox()
        Me.gb_opciones_lmat = New System.Windows.Forms.GroupBox()
        Me.gb_filtro_isometricos = New System.Windows.Forms.GroupBox()
        Me.gb_contadores = New System.Windows.Forms.GroupBox()
        Me.tlp_trasmitallmat.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_trasmitallmat
        '
        Me.tlp_trasmitallmat.ColumnCount = 20
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.Controls.Add(Me.gb_lmat_gestion, 6, 4)
        Me.tlp_trasmitallmat.Controls.Add(Me.gb_revisiones, 3, 5)
        Me.tlp_trasmitallmat.Controls.Add(Me.gb_lmat_pendientes, 0, 0)
        Me.tlp_trasmitallmat.Controls.Add(Me.gb_opciones_lmat, 15, 0)
        Me.tlp_trasmitallmat.Controls.Add(Me.gb_filtro_isometricos, 0, 5)
        Me.tlp_trasmitallmat.Controls.Add(Me.gb_contadores, 6, 2)
        Me.tlp_trasmitallmat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_trasmitallmat.Location = New System.Drawing.Point(0, 0)
        Me.tlp_trasmitallmat.Name = "tlp_trasmitallmat"
        Me.tlp_trasmitallmat.RowCount = 20
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_trasmitallmat.Size = New System.Drawing.Size(1304, 601)
        Me.tlp_trasmitallmat.TabIndex = 1
        '
        'gb_lmat_gestion
        '
        Me.tlp_trasmitallmat.SetColumnSpan(Me.gb_lmat_gestion, 14)
        Me.gb_lmat_gestion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_lmat_gestion.Location = New System.Drawing.Point(393, 123)
        Me.gb_lmat_gestion.Name = "gb_lmat_gestion"
        Me.tlp_trasmitallmat.SetRowSpan(Me.gb_lmat_gestion, 16)
        Me.gb_lmat_gestion.Size = New System.Drawing.Size(908, 475)
        Me.gb_lmat_gestion.TabIndex = 4
        Me.gb_lmat_gestion.TabStop = False
        Me.gb_lmat_gestion.Text = "L_MAT gestión"
        '
        'gb_revisiones
        '
        Me.tlp_trasmitallmat.SetColumnSpan(Me.gb_revisiones, 3)
        Me.gb_revisiones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_revisiones.Location = New System.Drawing.Point(198, 153)
        Me.gb_revisiones.Name = "gb_revisiones"
        Me.tlp_trasmitallmat.SetRowSpan(Me.gb_revisiones, 15)
        Me.gb_revisiones.Size = New System.Drawing.Size(189, 445)
        Me.gb_revisiones.TabIndex = 3
        Me.gb_revisiones.TabStop = False
        Me.gb_revisiones.Text = "Gestionar Revisiones"
        '
        'gb_lmat_pendientes
        '
        Me.tlp_trasmitallmat.SetColumnSpan(Me.gb_lmat_pendientes, 6)
        Me.gb_lmat_pendientes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_lmat_pendientes.Location = New System.Drawing.Point(3, 3)
        Me.gb_lmat_pendientes.Name = "gb_lmat_pendientes"
        Me.tlp_trasmitallmat.SetRowSpan(Me.gb_lmat_pendientes, 5)
        Me.gb_lmat_pendientes.Size = New System.Drawing.Size(384, 144)
        Me.gb_lmat_pendientes.TabIndex = 0
        Me.gb_lmat_pendientes.TabStop = False
        Me.gb_lmat_pendientes.Text = "L_MAT's Pendientes de Descargar"
        '
        'gb_opciones_lmat
        '
        Me.tlp_trasmitallmat.SetColumnSpan(Me.gb_opciones_lmat, 5)
        Me.gb_opciones_lmat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_opciones_lmat.Location = New System.Drawing.Point(978, 3)
        Me.gb_opciones_lmat.Name = "gb_opciones_lmat"
        Me.tlp_trasmitallmat.SetRowSpan(Me.gb_opciones_lmat, 4)
        Me.gb_opciones_lmat.Size = New System.Drawing.Size(323, 114)
        Me.gb_opciones_lmat.TabIndex = 1
        Me.gb_opciones_lmat.TabStop = False
        Me.gb_opciones_lmat.Text = "Configurar descarga L_MAT"
        '
        'gb_filtro_isometricos
        '
        Me.tlp_trasmitallmat.SetColumnSpan(Me.gb_filtro_isometricos, 3)
        Me.gb_filtro_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_filtro_isometricos.Location = New System.Drawing.Point(3, 153)
        Me.gb_filtro_isometricos.Name = "gb_filtro_isometricos"
        Me.tlp_trasmitallmat.SetRowSpan(Me.gb_filtro_isometricos, 15)
        Me.gb_filtro_isometricos.Size = New System.Drawing.Size(189, 445)
        Me.gb_filtro_isometricos.TabIndex = 2
        Me.gb_filtro_isometricos.TabStop = False
        Me.gb_filtro_isometricos.Text = "Gestionar Isométricos"
        '
        'gb_contadores
        '
        Me.tlp_trasmitallmat.SetColumnSpan(Me.gb_contadores, 9)
        Me.gb_contadores.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_contadores.Location = New System.Drawing.Point(393, 63)
        Me.gb_contadores.Name = "gb_contadores"
        Me.tlp_trasmitallmat.SetRowSpan(Me.gb_contadores, 2)
        Me.gb_contadores.Size = New System.Drawing.Size(579, 54)
        Me.gb_contadores.TabIndex = 5
        Me.gb_contadores.TabStop = False
        Me.gb_contadores.Text = "Contadores"
        '
        'TrasmitalLMAT
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1304, 601)
        Me.Controls.Add(Me.tlp_trasmitallmat)
        Me.Name = "TrasmitalLMAT"
        Me.Text = "TrasmitalLMAT"
        Me.tlp_trasmitallmat.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tlp_trasmitallmat As TableLayoutPanel
    Friend WithEvents gb_lmat_gestion As GroupBox
    Friend WithEvents gb_revisiones As GroupBox
    Friend WithEvents gb_lmat_pendientes As GroupBox
    Friend WithEvents gb_opciones_lmat As GroupBox
    Friend WithEvents gb_filtro_isometricos As GroupBox
    Friend WithEvents gb_contadores As GroupBox
End Class
