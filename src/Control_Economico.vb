' Designer half of a maximized form whose client area is filled by a 20-by-20 table layout holding
' three bold group boxes: two narrow boxes side by side in the top rows and a full-width box
' beneath them. The public fields hold caller-supplied context, such as ids, permission lists and
' a calling form, which no code here reads.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form

    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public _ruta1 As String = ""
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    ''' <summary>
    ''' These lists and the permission lists start as Nothing; only the string fields default to
    ''' empty.
    ''' </summary>
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""

    ''' <summary>
    ''' The group boxes and grid exist only after InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' InitializeComponent never assigns components, so it stays Nothing and this check
            ' avoids a null reference.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Kept in Finally so the base form is still disposed if disposing components throws.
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
        Me.tlp_control_economico = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_control_economico = New System.Windows.Forms.GroupBox()
        Me.gb_seleccionar_equipos = New System.Windows.Forms.GroupBox()
        Me.gb_ots = New System.Windows.Forms.GroupBox()
        Me.tlp_control_economico.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_control_economico
        '
        Me.tlp_control_economico.ColumnCount = 20
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.Controls.Add(Me.gb_control_economico, 0, 5)
        Me.tlp_control_economico.Controls.Add(Me.gb_seleccionar_equipos, 6, 0)
        Me.tlp_control_economico.Controls.Add(Me.gb_ots, 4, 0)
        Me.tlp_control_economico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_control_economico.Location = New System.Drawing.Point(0, 0)
        Me.tlp_control_economico.Name = "tlp_control_economico"
        Me.tlp_control_economico.RowCount = 20
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_control_economico.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_control_economico.Size = New System.Drawing.Size(1455, 618)
        Me.tlp_control_economico.TabIndex = 0
        '
        'gb_control_economico
        '
        Me.tlp_control_economico.SetColumnSpan(Me.gb_control_economico, 20)
        Me.gb_control_economico.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_control_economico.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gb_control_economico.Location = New System.Drawing.Point(3, 153)
        Me.gb_control_economico.Name = "gb_control_economico"
        Me.tlp_control_economico.SetRowSpan(Me.gb_control_economico, 15)
        Me.gb_control_economico.Size = New System.Drawing.Size(1449, 462)
        Me.gb_control_economico.TabIndex = 4
        Me.gb_control_economico.TabStop = False
        Me.gb_control_economico.Text = "Control Económico"
        '
        'gb_seleccionar_equipos
        '
        Me.tlp_control_economico.SetColumnSpan(Me.gb_seleccionar_equipos, 2)
        Me.gb_seleccionar_equipos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_seleccionar_equipos.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gb_seleccionar_equipos.Location = New System.Drawing.Point(435, 3)
        Me.gb_seleccionar_equipos.Name = "gb_seleccionar_equipos"
        Me.tlp_control_economico.SetRowSpan(Me.gb_seleccionar_equipos, 5)
        Me.gb_seleccionar_equipos.Size = New System.Drawing.Size(138, 144)
        Me.gb_seleccionar_equipos.TabIndex = 3
        Me.gb_seleccionar_equipos.TabStop = False
        Me.gb_seleccionar_equipos.Text = "Seleccionar por Equipos"
        '
        'gb_ots
        '
        Me.tlp_control_economico.SetColumnSpan(Me.gb_ots, 2)
        Me.gb_ots.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_ots.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.gb_ots.Location = New System.Drawing.Point(291, 3)
        Me.gb_ots.Name = "gb_ots"
        Me.tlp_control_economico.SetRowSpan(Me.gb_ots, 5)
        Me.gb_ots.Size = New System.Drawing.Size(138, 144)
        Me.gb_ots.TabIndex = 1
        Me.gb_ots.TabStop = False
        Me.gb_ots.Text = "Ots"
        '
        'Control_Economico
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1455, 618)
        Me.Controls.Add(Me.tlp_control_economico)
        Me.Name = "Control_Economico"
        Me.Text = "Control_Economico"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_control_economico.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' Each of the 20 columns gets 5 percent of the width, so at the 1455-pixel design size a
    ''' two-column box gets about 145 pixels, close to its 138-pixel size.
    ''' </summary>
    Friend WithEvents tlp_control_economico As TableLayoutPanel
    Friend WithEvents gb_ots As GroupBox
    ''' <summary>
    ''' Placed at column 0, row 5, it spans 20 columns and 15 rows, filling the full width below the
    ''' first five rows used by the two smaller boxes.
    ''' </summary>
    Friend WithEvents gb_control_economico As GroupBox
    Friend WithEvents gb_seleccionar_equipos As GroupBox
End Class
