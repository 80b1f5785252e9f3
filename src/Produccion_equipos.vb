' Defines the layout of a maximized window for tracking equipment production. A table-layout panel
' docked to fill the form holds group boxes for contract units, zones, equipment types, equipment,
' phases, progress management, configuration and search, plus four buttons. Public fields hold
' per-instance context that other code can read and write, such as client, subject, permission
' lists, route and search text. InitializeComponent must run before any control field is touched,
' and Dispose releases the component container before disposing the base form.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports JalnoVio.Produccion_equipos

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' Both permission lists, like the two string lists below, have no initializer and stay Nothing
    ''' until other code assigns them.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    'Cache del panel de equipos
    Private Const AltoFilaTlpEquipos As Single = 30
    ''' <summary>
    ''' Starts as Nothing, so any code that reads the cache must handle the empty case.
    ''' </summary>
    Private _equiposPanelCache As EquiposPanelCache = Nothing
    ''' <summary>
    ''' Shared by every instance of this form, so one instance must not dispose it while others may
    ''' still draw with it.
    ''' </summary>
    Private Shared ReadOnly FuenteEquipoFiltrado As New Font("Arial", 8, FontStyle.Bold)

    ''' <summary>
    ''' Controls exist only after InitializeComponent runs, so any setup that touches them must
    ''' follow this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally ensures the base form is disposed even if disposing the component container
        ' throws.
        Try
            ' When called from the finalizer (disposing False), managed components are left alone.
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
        Me.tlp_produccion_equipos = New System.Windows.Forms.TableLayoutPanel()
        Me.bt_pulgadas_soldadas = New System.Windows.Forms.Button()
        Me.bt_vincular_equipo = New System.Windows.Forms.Button()
        Me.gb_buscador = New System.Windows.Forms.GroupBox()
        Me.bt_tareas_equipo = New System.Windows.Forms.Button()
        Me.gb_configuracion = New System.Windows.Forms.GroupBox()
        Me.gb_multifuncional = New System.Windows.Forms.GroupBox()
        Me.gb_estado_avances = New System.Windows.Forms.GroupBox()
        Me.gb_avances = New System.Windows.Forms.GroupBox()
        Me.gb_fases = New System.Windows.Forms.GroupBox()
        Me.gb_equipos = New System.Windows.Forms.GroupBox()
        Me.gb_tipos_equipos = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_contrato = New System.Windows.Forms.GroupBox()
        Me.gb_zonas = New System.Windows.Forms.GroupBox()
        Me.bt_resumen_avances = New System.Windows.Forms.Button()
        Me.tlp_produccion_equipos.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlp_produccion_equipos
        '
        Me.tlp_produccion_equipos.ColumnCount = 20
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 5.0!))
        Me.tlp_produccion_equipos.Controls.Add(Me.bt_pulgadas_soldadas, 9, 3)
        Me.tlp_produccion_equipos.Controls.Add(Me.bt_vincular_equipo, 9, 2)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_buscador, 0, 5)
        Me.tlp_produccion_equipos.Controls.Add(Me.bt_tareas_equipo, 9, 1)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_configuracion, 0, 4)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_multifuncional, 10, 0)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_estado_avances, 6, 4)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_avances, 0, 3)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_fases, 3, 6)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_equipos, 0, 6)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_tipos_equipos, 6, 0)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_unidad_contrato, 0, 0)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_zonas, 3, 0)
        Me.tlp_produccion_equipos.Controls.Add(Me.bt_resumen_avances, 9, 0)
        Me.tlp_produccion_equipos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlp_produccion_equipos.Location = New System.Drawing.Point(0, 0)
        Me.tlp_produccion_equipos.Name = "tlp_produccion_equipos"
        Me.tlp_produccion_equipos.RowCount = 15
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 6.666667!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlp_produccion_equipos.Size = New System.Drawing.Size(1442, 622)
        Me.tlp_produccion_equipos.TabIndex = 0
        '
        'bt_pulgadas_soldadas
        '
        Me.bt_pulgadas_soldadas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_pulgadas_soldadas.Location = New System.Drawing.Point(651, 126)
        Me.bt_pulgadas_soldadas.Name = "bt_pulgadas_soldadas"
        Me.bt_pulgadas_soldadas.Size = New System.Drawing.Size(66, 35)
        Me.bt_pulgadas_soldadas.TabIndex = 13
        Me.bt_pulgadas_soldadas.Text = "Pulg Soldadas"
        Me.bt_pulgadas_soldadas.UseVisualStyleBackColor = True
        '
        'bt_vincular_equipo
        '
        Me.bt_vincular_equipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_vincular_equipo.Location = New System.Drawing.Point(651, 85)
        Me.bt_vincular_equipo.Name = "bt_vincular_equipo"
        Me.bt_vincular_equipo.Size = New System.Drawing.Size(66, 35)
        Me.bt_vincular_equipo.TabIndex = 12
        Me.bt_vincular_equipo.Text = "Vincular Equipo"
        Me.bt_vincular_equipo.UseVisualStyleBackColor = True
        '
        'gb_buscador
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_buscador, 6)
        Me.gb_buscador.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_buscador.Location = New System.Drawing.Point(3, 208)
        Me.gb_buscador.Name = "gb_buscador"
        Me.gb_buscador.Size = New System.Drawing.Size(426, 35)
        Me.gb_buscador.TabIndex = 11
        Me.gb_buscador.TabStop = False
        Me.gb_buscador.Text = "Buscador_equipos"
        '
        'bt_tareas_equipo
        '
        Me.bt_tareas_equipo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_tareas_equipo.Location = New System.Drawing.Point(651, 44)
        Me.bt_tareas_equipo.Name = "bt_tareas_equipo"
        Me.bt_tareas_equipo.Size = New System.Drawing.Size(66, 35)
        Me.bt_tareas_equipo.TabIndex = 10
        Me.bt_tareas_equipo.Text = "Tareas Equipo"
        Me.bt_tareas_equipo.UseVisualStyleBackColor = True
        '
        'gb_configuracion
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_configuracion, 6)
        Me.gb_configuracion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_configuracion.Location = New System.Drawing.Point(3, 167)
        Me.gb_configuracion.Name = "gb_configuracion"
        Me.gb_configuracion.Size = New System.Drawing.Size(426, 35)
        Me.gb_configuracion.TabIndex = 7
        Me.gb_configuracion.TabStop = False
        Me.gb_configuracion.Text = "Configurar Nuevo Equipo"
        '
        'gb_multifuncional
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_multifuncional, 10)
        Me.gb_multifuncional.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_multifuncional.Location = New System.Drawing.Point(723, 3)
        Me.gb_multifuncional.Name = "gb_multifuncional"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_multifuncional, 4)
        Me.gb_multifuncional.Size = New System.Drawing.Size(716, 158)
        Me.gb_multifuncional.TabIndex = 6
        Me.gb_multifuncional.TabStop = False
        Me.gb_multifuncional.Text = "Group Box Multifiuncional"
        '
        'gb_estado_avances
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_estado_avances, 14)
        Me.gb_estado_avances.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_estado_avances.Location = New System.Drawing.Point(435, 167)
        Me.gb_estado_avances.Name = "gb_estado_avances"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_estado_avances, 11)
        Me.gb_estado_avances.Size = New System.Drawing.Size(1004, 452)
        Me.gb_estado_avances.TabIndex = 5
        Me.gb_estado_avances.TabStop = False
        Me.gb_estado_avances.Text = "Estado de avance de los equipos"
        '
        'gb_avances
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_avances, 6)
        Me.gb_avances.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_avances.Location = New System.Drawing.Point(3, 126)
        Me.gb_avances.Name = "gb_avances"
        Me.gb_avances.Size = New System.Drawing.Size(426, 35)
        Me.gb_avances.TabIndex = 4
        Me.gb_avances.TabStop = False
        Me.gb_avances.Text = "Gestión de Avances"
        '
        'gb_fases
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_fases, 3)
        Me.gb_fases.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_fases.Location = New System.Drawing.Point(219, 249)
        Me.gb_fases.Name = "gb_fases"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_fases, 9)
        Me.gb_fases.Size = New System.Drawing.Size(210, 370)
        Me.gb_fases.TabIndex = 3
        Me.gb_fases.TabStop = False
        Me.gb_fases.Text = "Fases de producción"
        '
        'gb_equipos
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_equipos, 3)
        Me.gb_equipos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_equipos.Location = New System.Drawing.Point(3, 249)
        Me.gb_equipos.Name = "gb_equipos"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_equipos, 9)
        Me.gb_equipos.Size = New System.Drawing.Size(210, 370)
        Me.gb_equipos.TabIndex = 2
        Me.gb_equipos.TabStop = False
        Me.gb_equipos.Text = "Equipos del contrato"
        '
        'gb_tipos_equipos
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_tipos_equipos, 3)
        Me.gb_tipos_equipos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_equipos.Location = New System.Drawing.Point(435, 3)
        Me.gb_tipos_equipos.Name = "gb_tipos_equipos"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_tipos_equipos, 4)
        Me.gb_tipos_equipos.Size = New System.Drawing.Size(210, 158)
        Me.gb_tipos_equipos.TabIndex = 1
        Me.gb_tipos_equipos.TabStop = False
        Me.gb_tipos_equipos.Text = "Tipos de Equipo"
        '
        'gb_unidad_contrato
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_unidad_contrato, 3)
        Me.gb_unidad_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_contrato.Location = New System.Drawing.Point(3, 3)
        Me.gb_unidad_contrato.Name = "gb_unidad_contrato"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_unidad_contrato, 3)
        Me.gb_unidad_contrato.Size = New System.Drawing.Size(210, 117)
        Me.gb_unidad_contrato.TabIndex = 0
        Me.gb_unidad_contrato.TabStop = False
        Me.gb_unidad_contrato.Text = "Unidades del Contrato"
        '
        'gb_zonas
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_zonas, 3)
        Me.gb_zonas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_zonas.Location = New System.Drawing.Point(219, 3)
        Me.gb_zonas.Name = "gb_zonas"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_zonas, 3)
        Me.gb_zonas.Size = New System.Drawing.Size(210, 117)
        Me.gb_zonas.TabIndex = 8
        Me.gb_zonas.TabStop = False
        Me.gb_zonas.Text = "Zonas"
        '
        'bt_resumen_avances
        '
        Me.bt_resumen_avances.AccessibleName = "Todos"
        Me.bt_resumen_avances.Dock = System.Windows.Forms.DockStyle.Fill
        Me.bt_resumen_avances.Location = New System.Drawing.Point(651, 3)
        Me.bt_resumen_avances.Name = "bt_resumen_avances"
        Me.bt_resumen_avances.Size = New System.Drawing.Size(66, 35)
        Me.bt_resumen_avances.TabIndex = 9
        Me.bt_resumen_avances.Text = "Resumen Avances"
        Me.bt_resumen_avances.UseVisualStyleBackColor = True
        '
        'Produccion_equipos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1442, 622)
        Me.Controls.Add(Me.tlp_produccion_equipos)
        Me.Name = "Produccion_equipos"
        Me.Text = "Produccion_equipos"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_produccion_equipos.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' WithEvents lets handlers bind to these controls through Handles clauses.
    ''' </summary>
    Friend WithEvents tlp_produccion_equipos As TableLayoutPanel
    ''' <summary>
    ''' InitializeComponent fixes each box to a grid cell; for example, gb_equipos sits at column 0,
    ''' row 6 and spans 3 columns by 9 rows, with gb_fases beside it at column 3.
    ''' </summary>
    Friend WithEvents gb_equipos As GroupBox
    Friend WithEvents gb_tipos_equipos As GroupBox
    Friend WithEvents gb_unidad_contrato As GroupBox
    Friend WithEvents gb_fases As GroupBox
    Friend WithEvents gb_avances As GroupBox
    Friend WithEvents gb_multifuncional As GroupBox
    Friend WithEvents gb_estado_avances As GroupBox
    Friend WithEvents gb_configuracion As GroupBox
    Friend WithEvents gb_zonas As GroupBox
    ''' <summary>
    ''' The four buttons stack in column 9: bt_resumen_avances at row 0, bt_tareas_equipo at row 1,
    ''' bt_vincular_equipo at row 2 and bt_pulgadas_soldadas at row 3.
    ''' </summary>
    Friend WithEvents bt_tareas_equipo As Button
    Friend WithEvents bt_resumen_avances As Button
    Friend WithEvents gb_buscador As GroupBox
    Friend WithEvents bt_pulgadas_soldadas As Button
    Friend WithEvents bt_vincular_equipo As Button
End Class
