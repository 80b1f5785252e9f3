' Lays out a maximized form as a grid of group boxes on a table layout panel that fills the
' window, and holds the public fields a caller sets before showing it. The constructor runs the
' designer routine, which creates each control, places each box by column, row and span, and then
' resumes layout. Other fields keep per-combo-box tables and flags, batch union data and per-union
' WPS choices. Queries go through one helper with a fixed timeout.
Imports System.ComponentModel

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DesgloseProduccionInversiones
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes the base Dispose run even if disposing the component list throws.
        Try
            ' disposing is False when the finalizer calls this, and then the managed components
            ' must not be touched; components stays Nothing if no designer component needed a
            ' container.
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
        Me.tlp_produccion_equipos = New System.Windows.Forms.TableLayoutPanel()
        Me.gb_taller_campo = New System.Windows.Forms.GroupBox()
        Me.gb_tipos_union = New System.Windows.Forms.GroupBox()
        Me.gb_tramos = New System.Windows.Forms.GroupBox()
        Me.gb_tareas = New System.Windows.Forms.GroupBox()
        Me.gb_avance_iso = New System.Windows.Forms.GroupBox()
        Me.gb_uniones = New System.Windows.Forms.GroupBox()
        Me.gb_isometricos = New System.Windows.Forms.GroupBox()
        Me.gb_avances_union = New System.Windows.Forms.GroupBox()
        Me.gb_avances = New System.Windows.Forms.GroupBox()
        Me.gb_equipos = New System.Windows.Forms.GroupBox()
        Me.gb_tipos_equipos = New System.Windows.Forms.GroupBox()
        Me.gb_unidad_contrato = New System.Windows.Forms.GroupBox()
        Me.gb_empleados = New System.Windows.Forms.GroupBox()
        Me.Cargar_empleados_worker = New System.ComponentModel.BackgroundWorker()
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
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_taller_campo, 16, 1)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_tipos_union, 11, 1)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_tramos, 7, 2)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_tareas, 0, 0)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_avance_iso, 0, 14)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_uniones, 11, 4)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_isometricos, 0, 2)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_avances_union, 3, 7)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_avances, 0, 1)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_equipos, 6, 0)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_tipos_equipos, 10, 0)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_unidad_contrato, 13, 0)
        Me.tlp_produccion_equipos.Controls.Add(Me.gb_empleados, 17, 4)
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
        Me.tlp_produccion_equipos.Size = New System.Drawing.Size(1474, 597)
        Me.tlp_produccion_equipos.TabIndex = 1
        '
        'gb_taller_campo
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_taller_campo, 2)
        Me.gb_taller_campo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_taller_campo.Location = New System.Drawing.Point(1317, 42)
        Me.gb_taller_campo.Name = "gb_taller_campo"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_taller_campo, 2)
        Me.gb_taller_campo.Size = New System.Drawing.Size(154, 72)
        Me.gb_taller_campo.TabIndex = 14
        Me.gb_taller_campo.TabStop = False
        Me.gb_taller_campo.Text = "Campo / Taller"
        '
        'gb_tipos_union
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_tipos_union, 7)
        Me.gb_tipos_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_union.Location = New System.Drawing.Point(806, 42)
        Me.gb_tipos_union.Name = "gb_tipos_union"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_tipos_union, 2)
        Me.gb_tipos_union.Size = New System.Drawing.Size(505, 72)
        Me.gb_tipos_union.TabIndex = 13
        Me.gb_tipos_union.TabStop = False
        Me.gb_tipos_union.Text = "Tipos de Unión"
        '
        'gb_tramos
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_tramos, 4)
        Me.gb_tramos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tramos.Location = New System.Drawing.Point(514, 81)
        Me.gb_tramos.Name = "gb_tramos"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_tramos, 6)
        Me.gb_tramos.Size = New System.Drawing.Size(286, 228)
        Me.gb_tramos.TabIndex = 12
        Me.gb_tramos.TabStop = False
        Me.gb_tramos.Text = "Spool"
        '
        'gb_tareas
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_tareas, 6)
        Me.gb_tareas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tareas.Location = New System.Drawing.Point(3, 3)
        Me.gb_tareas.Name = "gb_tareas"
        Me.gb_tareas.Size = New System.Drawing.Size(432, 33)
        Me.gb_tareas.TabIndex = 11
        Me.gb_tareas.TabStop = False
        Me.gb_tareas.Text = "Tarea del equipo"
        '
        'gb_avance_iso
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_avance_iso, 20)
        Me.gb_avance_iso.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_avance_iso.Location = New System.Drawing.Point(3, 549)
        Me.gb_avance_iso.Name = "gb_avance_iso"
        Me.gb_avance_iso.Size = New System.Drawing.Size(1468, 45)
        Me.gb_avance_iso.TabIndex = 10
        Me.gb_avance_iso.TabStop = False
        Me.gb_avance_iso.Text = "Avances Isométrico"
        '
        'gb_uniones
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_uniones, 6)
        Me.gb_uniones.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_uniones.Location = New System.Drawing.Point(806, 159)
        Me.gb_uniones.Name = "gb_uniones"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_uniones, 4)
        Me.gb_uniones.Size = New System.Drawing.Size(432, 150)
        Me.gb_uniones.TabIndex = 9
        Me.gb_uniones.TabStop = False
        Me.gb_uniones.Text = "Uniones"
        '
        'gb_isometricos
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_isometricos, 7)
        Me.gb_isometricos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_isometricos.Location = New System.Drawing.Point(3, 81)
        Me.gb_isometricos.Name = "gb_isometricos"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_isometricos, 6)
        Me.gb_isometricos.Size = New System.Drawing.Size(505, 228)
        Me.gb_isometricos.TabIndex = 8
        Me.gb_isometricos.TabStop = False
        Me.gb_isometricos.Text = "Isometricos"
        '
        'gb_avances_union
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_avances_union, 20)
        Me.gb_avances_union.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_avances_union.Location = New System.Drawing.Point(3, 315)
        Me.gb_avances_union.Name = "gb_avances_union"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_avances_union, 6)
        Me.gb_avances_union.Size = New System.Drawing.Size(1468, 228)
        Me.gb_avances_union.TabIndex = 5
        Me.gb_avances_union.TabStop = False
        Me.gb_avances_union.Text = "Uniones"
        '
        'gb_avances
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_avances, 6)
        Me.gb_avances.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_avances.Location = New System.Drawing.Point(3, 42)
        Me.gb_avances.Name = "gb_avances"
        Me.gb_avances.Size = New System.Drawing.Size(432, 33)
        Me.gb_avances.TabIndex = 4
        Me.gb_avances.TabStop = False
        Me.gb_avances.Text = "Gestión de Avances"
        '
        'gb_equipos
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_equipos, 4)
        Me.gb_equipos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_equipos.Location = New System.Drawing.Point(441, 3)
        Me.gb_equipos.Name = "gb_equipos"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_equipos, 2)
        Me.gb_equipos.Size = New System.Drawing.Size(286, 72)
        Me.gb_equipos.TabIndex = 2
        Me.gb_equipos.TabStop = False
        Me.gb_equipos.Text = "Equipo del contrato"
        '
        'gb_tipos_equipos
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_tipos_equipos, 3)
        Me.gb_tipos_equipos.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_tipos_equipos.Location = New System.Drawing.Point(733, 3)
        Me.gb_tipos_equipos.Name = "gb_tipos_equipos"
        Me.gb_tipos_equipos.Size = New System.Drawing.Size(213, 33)
        Me.gb_tipos_equipos.TabIndex = 1
        Me.gb_tipos_equipos.TabStop = False
        Me.gb_tipos_equipos.Text = "Tipo de Equipo"
        '
        'gb_unidad_contrato
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_unidad_contrato, 3)
        Me.gb_unidad_contrato.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_unidad_contrato.Location = New System.Drawing.Point(952, 3)
        Me.gb_unidad_contrato.Name = "gb_unidad_contrato"
        Me.gb_unidad_contrato.Size = New System.Drawing.Size(213, 33)
        Me.gb_unidad_contrato.TabIndex = 0
        Me.gb_unidad_contrato.TabStop = False
        Me.gb_unidad_contrato.Text = "Unidad del Contrato"
        '
        'gb_empleados
        '
        Me.tlp_produccion_equipos.SetColumnSpan(Me.gb_empleados, 3)
        Me.gb_empleados.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gb_empleados.Location = New System.Drawing.Point(1244, 159)
        Me.gb_empleados.Name = "gb_empleados"
        Me.tlp_produccion_equipos.SetRowSpan(Me.gb_empleados, 4)
        Me.gb_empleados.Size = New System.Drawing.Size(227, 150)
        Me.gb_empleados.TabIndex = 15
        Me.gb_empleados.TabStop = False
        Me.gb_empleados.Text = "Empleados"
        '
        'DesgloseProduccionInversiones
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1474, 597)
        Me.Controls.Add(Me.tlp_produccion_equipos)
        Me.Name = "DesgloseProduccionInversiones"
        Me.Text = "DesgloseProduccionInversiones"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.tlp_produccion_equipos.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    ''' <summary>
    ''' The panel docks to fill the form, with 20 columns of 5% each and rows of 6.666667%, so box
    ''' sizes follow from spans: gb_avances_union spans all 20 columns and 6 rows, about 40% of the
    ''' height.
    ''' </summary>
    Friend WithEvents tlp_produccion_equipos As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents gb_avances_union As System.Windows.Forms.GroupBox
    Friend WithEvents gb_avances As System.Windows.Forms.GroupBox
    Friend WithEvents gb_equipos As System.Windows.Forms.GroupBox
    Friend WithEvents gb_tipos_equipos As System.Windows.Forms.GroupBox
    Friend WithEvents gb_unidad_contrato As System.Windows.Forms.GroupBox
    Friend WithEvents gb_isometricos As System.Windows.Forms.GroupBox
    Friend WithEvents gb_uniones As System.Windows.Forms.GroupBox
    Friend WithEvents gb_avance_iso As System.Windows.Forms.GroupBox
    Friend WithEvents gb_tareas As System.Windows.Forms.GroupBox
    Private Sub tlp_produccion_equipos_Paint(sender As Object, e As PaintEventArgs) Handles tlp_produccion_equipos.Paint

    End Sub
    Friend WithEvents gb_tramos As GroupBox
    Friend WithEvents gb_tipos_union As GroupBox
    Friend WithEvents gb_taller_campo As System.Windows.Forms.GroupBox
    Friend WithEvents Cargar_empleados_worker As BackgroundWorker
    Friend WithEvents gb_empleados As GroupBox

    ''' <summary>
    ''' In a VB declarator list the type binds back, so _id_cliente and _auth_id are both String,
    ''' and _asunto and id_acceso are both Integer.
    ''' </summary>
    Public _id_cliente, _auth_id As String, _ruta As String = "", texto_asunto As String = "", _asunto As Integer, id_acceso As Integer
    Public _permisos, _permisos_cptcn As ArrayList
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    ''' <summary>
    ''' All four are Integer and stay 0 until a caller sets them.
    ''' </summary>
    Public id_tipificado_tarea, id_unidad_equipo, id_tipo_equipo, id_contrato_unidad As Integer
    ''' <summary>
    ''' These lists are Nothing until assigned, so code reading them must expect Nothing.
    ''' </summary>
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    ''' <summary>
    ''' Every query sent through this helper gets ConsultaSqlTimeoutSeg as its timeout, not a
    ''' per-call value.
    ''' </summary>
    Private Function ConsultaDt(funciones As Funciones, sql As String) As DataTable
        ' A query that runs past the timeout fails inside Consulta_datatable rather than blocking
        ' the form indefinitely.
        Return funciones.Consulta_datatable(sql, ConsultaSqlTimeoutSeg)
    End Function
    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' Keyed by the ComboBox instance itself, so each box holds at most one stored table here and
    ''' one flag in filteringFlags.
    ''' </summary>
    Dim originalTables As New Dictionary(Of ComboBox, DataTable)
    Dim filteringFlags As New Dictionary(Of ComboBox, Boolean)
    ''' <summary>
    ''' Created with the form; ReadOnly fixes the reference, so the same ToolTip serves for the
    ''' form's whole life.
    ''' </summary>
    Private ReadOnly _toolTipEmpleados As New ToolTip()
    Public ModoSeleccionTarea As Boolean = False
    Private _pendienteSeleccionTarea As Boolean = False
    Public ModoLoteConsulta3 As Boolean = False
    ''' <summary>
    ''' Starts as Nothing, unlike the ReadOnly collections below, so readers must check it before
    ''' use.
    ''' </summary>
    Public LoteIdsUnion As List(Of Integer) = Nothing
    ''' <summary>
    ''' Not initialized here, so this and _loteIsometricos stay Nothing until code assigns them.
    ''' </summary>
    Private _loteUnionPorIsometrico As Dictionary(Of Integer, List(Of Integer))
    Private _loteIsometricos As DataTable
    ''' <summary>
    ''' 600 seconds, i.e. ten minutes, for each query run through ConsultaDt.
    ''' </summary>
    Private Const ConsultaSqlTimeoutSeg As Integer = 600
    ''' <summary>
    ''' ReadOnly fixes only the references; entries can still be added and removed, and each Integer
    ''' key appears at most once in each of these three collections.
    ''' </summary>
    Private ReadOnly _wpsIdPorUnion As New Dictionary(Of Integer, Integer)
    Private ReadOnly _wpsOpcionesPorUnion As New Dictionary(Of Integer, List(Of WpsOpcionItem))
    Private ReadOnly _wpsRequiereSeleccionManualUnion As New HashSet(Of Integer)

    ''' <summary>
    ''' Controls are created only here, so no member can touch them before InitializeComponent
    ''' returns.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
