' Holds the END release dashboard for one project, identified by _asunto, with tabs for activity,
' spool, analysis, percentage per END, combinations, detail, rows without a rule and shipments.
' The caller sets the public fields before showing the form. Load checks the project, loads its
' configuration and active criteria, builds the interface and fills the field/workshop filter.
' Shown hides the filter and KPI panels, then starts the dashboard and activity loads. The many
' Boolean flags and version counters record which views are loaded or loading, so each tab can
' tell when its data is out of date.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Data
Imports System.Timers
Imports System.Windows.Forms.DataVisualization.Charting

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Project id. Load closes the form at once when this is zero or negative, so it must be set to
    ''' a positive value before the form is shown.
    ''' </summary>
    Public _asunto As Integer
    ''' <summary>
    ''' Passed to Funciones and copied to TelemetriaUi.Usuario during Load.
    ''' </summary>
    Public _auth_id As String = ""
    ''' <summary>
    ''' Converted to an invariant-culture string for the Funciones constructor.
    ''' </summary>
    Public _id_cliente As Integer
    Public formllamador As Form

    Private Const TabActividad As Integer = 0
    Private Const TabSpool As Integer = 1
    Private Const TabAnalisis As Integer = 2
    Private Const TabPorEnd As Integer = 3
    Private Const TabCombinaciones As Integer = 4
    Private Const TabDetalle As Integer = 5
    Private Const TabSinRegla As Integer = 6

    Private _tabActividad As TabPage
    Private _tabSpool As TabPage
    Private _tabAnalisis As TabPage
    Private _tabPorEnd As TabPage
    Private _tabCombinaciones As TabPage
    Private _tabDetalle As TabPage
    Private _tabSinRegla As TabPage

    Private lblEstado As Label
    Private lblRuta As Label
    Private lblAvisoSinRegla As Label
    Private pnlFiltrosDashboard As TableLayoutPanel
    Private pnlKpi As TableLayoutPanel
    Private lblKpiReq As Label
    Private lblKpiOk As Label
    Private lblKpiPte As Label
    Private lblKpiAvance As Label
    Private lblKpiUniones As Label
    Private lblKpiSinRegla As Label
    Private cmbArea As ComboBox
    Private cmbCircuito As ComboBox
    Private cmbLinea As ComboBox
    Private cmbIsometrico As ComboBox
    Private cmbTecnico As ComboBox
    Private cmbCampoTaller As ComboBox
    Private cmbEnd As ComboBox
    Private cmbEsp As ComboBox
    Private cmbTu As ComboBox
    Private cmbZona As ComboBox
    Private cmbDiametro As ComboBox
    Private btActualizar As Button
    Private btProyecto As Button
    Private tabPrincipal As TabControl
    Private dgvPorEnd As DataGridView
    Private dgvCombinaciones As DataGridView
    Private dgvUnionesRegla As DataGridView
    Private splitReglas As SplitContainer
    Private btCalcularMetricasReglas As Button
    Private lblHintReglas As Label
    Private dgvDetalle As DataGridView
    Private dgvSinRegla As DataGridView
    Private chkSinReglaDetalle As CheckBox
    Private dgvAnalisisResumen As DataGridView
    Private dgvAnalisisComplemento As DataGridView
    Private splitAnalisisResumen As SplitContainer
    Private lblAnalisisRuta As Label
    Private btAnalisisReset As Button
    Private btAnalisisAtras As Button
    Private chkAnalisisComplemento As CheckBox
    Private rdoAnalisisEjecucion As RadioButton
    Private rdoAnalisisPrevision As RadioButton
    Private tabAnalisisDim As TabControl
    Private dgvAnalisisUnidad As DataGridView
    Private dgvAnalisisTecnico As DataGridView
    Private dgvAnalisisZona As DataGridView
    Private dgvAnalisisCircuito As DataGridView
    Private dgvAnalisisEsp As DataGridView
    Private dgvAnalisisTu As DataGridView
    Private dgvAnalisisEnd As DataGridView
    Private dgvAnalisisCt As DataGridView
    Private dgvAnalisisSpool As DataGridView
    Private lblAnalisisSpoolVacio As Label
    Private pnlSpoolTotales As Panel
    ''' <summary>
    ''' Keyed case-insensitively, so "Total" and "TOTAL" find the same spool total box.
    ''' </summary>
    Private ReadOnly _txtTotalesSpool As New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase)
    Private lblAnalisisVacio As Label
    Private lblPorEndVacio As Label
    Private lblCombinacionesVacio As Label
    Private lblUnionesReglaVacio As Label
    Private lblDetalleVacio As Label
    Private lblSinReglaVacio As Label

    Private _funciones As Funciones
    Private bsDetalle As BindingSource
    Private _autoFilterDetalle As Boolean
    Private _cargando As Boolean
    Private _cargandoAnalisis As Boolean
    Private _config As PorcentajeEndAsuntoConsultas.ConfigLiberacionEnd
    Private _criteriosActivos As List(Of PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd)
    Private _filtroActual As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
    Private _resumenActual As PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd
    Private _codEndsActual As List(Of String)
    Private _sinReglaDetalleCargado As Boolean
    Private _analisisActual As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd
    Private _analisisComplemento As PorcentajeEndLiberacionAnalisis.CuadroAnalisisEnd
    Private _analisisCargado As Boolean
    Private _analisisPrecargado As Boolean
    Private _detalleCargado As Boolean
    Private _combinacionesCargado As Boolean
    Private _combinacionesMetricasCargadas As Boolean
    Private _cargandoMetricasReglas As Boolean
    Private _analisisFilasAgregado As DataTable
    Private _analisisUnionesPorArea As Dictionary(Of String, Integer)
    Private _analisisCodEnds As List(Of String)
    Private _analisisPcts As Dictionary(Of String, List(Of Decimal))
    Private _analisisFocos As New List(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd)
    Private _spoolAnalisisCargado As Boolean
    Private _cargandoSpoolAnalisis As Boolean
    Private _spoolCargaToken As Integer
    Private _dtPivotSpoolProyecto As DataTable
    Private _codEndsPivotSpool As List(Of String)
    Private _pivotSpoolCacheKey As String = ""
    ''' <summary>
    ''' The analysis starts in the forecast mode, not the execution mode.
    ''' </summary>
    Private _modoAnalisis As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra
    Private _lookups As PorcentajeEndAsuntoConsultas.LookupsPorcentajeEnd
    Private _suprimirCascadaFiltros As Boolean
    Private _combosCargados As Boolean
    Private _sesion As PorcentajeEndLiberacionSesion

    ''' <summary>
    ''' Current filter version; it starts at 0 while each per-view version below starts at -1.
    ''' </summary>
    Private _versionFiltrosVigentes As Integer
    ''' <summary>
    ''' Starting at -1 means no view's stored version equals the current version 0 when the form
    ''' opens.
    ''' </summary>
    Private _versionFiltrosCuadro As Integer = -1
    Private _versionFiltrosAnalisis As Integer = -1
    Private _versionFiltrosSpool As Integer = -1
    Private _versionFiltrosDetalle As Integer = -1
    Private _versionFiltrosCombinaciones As Integer = -1
    Private _versionFiltrosSinRegla As Integer = -1
    Private _versionFiltrosRemesas As Integer = -1
    Private _dashboardSegundoPlanoListo As Boolean
    Private Const EmpleadosEnGrafico As Integer = 12
    Private dtpActDesde As DateTimePicker
    Private dtpActHasta As DateTimePicker
    Private cmbActEmpleado As ComboBox
    Private btActCargar As Button
    Private lblActResumen As Label
    Private lblActRuta As Label
    Private btActVolver As Button
    Private botonesGrupoAct As List(Of Button)
    Private Const AnchoMinTablaActividad As Integer = 260
    Private Const AnchoMinGraficosActividad As Integer = 240
    Private splitActContenido As SplitContainer
    Private pnlActGraficos As TableLayoutPanel
    Private chartActEvolucion As Chart
    Private chartActEmpleados As Chart
    Private chartActEmbudo As Chart
    Private dgvActividad As DataGridView
    Private lblActividadVacio As Label
    Private _actResumen As ActividadOperativaConsultas.ResumenActividad
    Private _actGrupo As String = ""
    Private _actEmpleado As String = ""
    Private _actNivel As Integer
    Private _actClave As String = ""
    Private _actTitulo As String = ""
    Private _actEmpleadoFoco As String = ""
    Private _actCambiandoCombo As Boolean

    ' ========= Pestaña REMESAS / ENVÍOS =========
    Private _tabRemesas As TabPage
    Private dtpRemesasDesde As DateTimePicker
    Private dtpRemesasHasta As DateTimePicker
    Private cmbRemesasTipo As ComboBox
    Private btRemesasResumen As Button
    Private btRemesasDetalleEnd As Button
    Private btRemesasTotalesEnd As Button
    Private btRemesasExcel As Button
    Private lblRemesasFiltros As Label
    Private splitRemesas As SplitContainer
    Private dgvRemesasResumen As DataGridView
    Private dgvRemesasDetalle As DataGridView
    Private lblRemesasResumenVacio As Label
    Private lblRemesasDetalleVacio As Label
    Private lblRemesasDetalleTitulo As Label
    Private chartRemesasTotal As Chart
    Private chartRemesasSeleccion As Chart
    Private _remesasResumenCargado As Boolean
    Private _cargandoRemesas As Boolean
    Private _remesasDetalleModo As String = ""
    Private _dtRemesasDesgloseUltimo As DataTable
    Private _remesasDesgloseTitulo As String = ""

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes the base Dispose run even if disposing the component container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' PorcentajeEnd_InformeAreas
        ' 
        AutoScaleDimensions = New SizeF(8.0F, 16.0F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(1280, 720)
        Name = "PorcentajeEnd_InformeAreas"
        StartPosition = FormStartPosition.CenterScreen
        Text = "Cuadro liberación END"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' Only applies the designer settings of 1280x720, centred and with a fixed title; the real
    ''' controls are built later, in Load.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters: the project guard runs first, then Funciones, configuration and criteria,
    ''' then the interface, then the combo that depends on it.
    ''' </summary>
    Private Sub PorcentajeEnd_InformeAreas_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A zero or negative project warns the user and closes the form; Return stops the rest of
        ' Load from running.
        If _asunto <= 0 Then
            MessageBox.Show("Seleccione un asunto valido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Close()
            Return
        End If
        ' Ids are formatted with the invariant culture, so no locale-specific formatting reaches
        ' Funciones.
        _funciones = New Funciones(_asunto.ToString(CultureInfo.InvariantCulture), _auth_id, _id_cliente.ToString(CultureInfo.InvariantCulture))
        TelemetriaUi.Usuario = _auth_id
        ' Configuration and active criteria are loaded before ConstruirUi, so they are available
        ' while the interface is built.
        _config = PorcentajeEndInformeConsultas.CargarConfig(_asunto)
        _criteriosActivos = PorcentajeEndInformeConsultas.CargarCriteriosActivos(_asunto)
        bsDetalle = New BindingSource()
        ' Must run before InicializarCombosCampoTaller, which uses cmbCampoTaller without a null
        ' check.
        ConstruirUi()
        InicializarCombosCampoTaller()
        WindowState = FormWindowState.Maximized
        ' The title combines the project name, its id and the scope taken from the loaded
        ' configuration.
        Text = "Dashboard liberacion END - " & PorcentajeEndAsuntoConsultas.NombreAsunto(_asunto) & " (" & _asunto.ToString(CultureInfo.InvariantCulture) & ") - ambito " & _config.Ambito
        If tabPrincipal IsNot Nothing AndAlso _tabActividad IsNot Nothing Then
            tabPrincipal.SelectedTab = _tabActividad
        End If
    End Sub

    ''' <summary>
    ''' Public entry point so other forms can bring the activity tab to the front.
    ''' </summary>
    Public Sub SeleccionarTabActividadPublico()
        SeleccionarTabActividad()
    End Sub

    Private Sub SeleccionarTabActividad()
        If tabPrincipal IsNot Nothing AndAlso _tabActividad IsNot Nothing Then
            tabPrincipal.SelectedTab = _tabActividad
        End If
    End Sub

    ''' <summary>
    ''' True only when both the tab and the tab control exist and the tab is still one of its pages;
    ''' a removed tab gives False.
    ''' </summary>
    Public Function PestanaActividadDisponible() As Boolean
        Return _tabActividad IsNot Nothing AndAlso tabPrincipal IsNot Nothing AndAlso tabPrincipal.TabPages.Contains(_tabActividad)
    End Function

    ''' <summary>
    ''' False when either the tab or the tab control is Nothing, so callers need no null checks of
    ''' their own.
    ''' </summary>
    Private Function EsTabActiva(tab As TabPage) As Boolean
        Return tab IsNot Nothing AndAlso tabPrincipal IsNot Nothing AndAlso tabPrincipal.SelectedTab Is tab
    End Function

    Private Sub EstablecerTextoTab(tab As TabPage, texto As String)
        If tab IsNot Nothing Then
            tab.Text = texto
        End If
    End Sub

    ''' <summary>
    ''' Selects the activity tab and hides the dashboard panels first, so the status text shows
    ''' while the dashboard and activity loads start.
    ''' </summary>
    Private Sub PorcentajeEnd_InformeAreas_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        SeleccionarTabActividad()
        OcultarPanelDashboardHastaCarga()
        lblEstado.Text = "Cargando actividad..."
        CargarDashboardEnSegundoPlanoAsync()
        CargarActividadAsync()
    End Sub

    ''' <summary>
    ''' Hides the filters, KPIs and route label; MostrarPanelDashboardTrasCarga is the matching call
    ''' that shows them again.
    ''' </summary>
    Private Sub OcultarPanelDashboardHastaCarga()
        ' Each control is checked for Nothing, so these calls are harmless if the interface has
        ' not been built.
        If pnlFiltrosDashboard IsNot Nothing Then
            pnlFiltrosDashboard.Visible = False
        End If
        If pnlKpi IsNot Nothing Then
            pnlKpi.Visible = False
        End If
        If lblRuta IsNot Nothing Then
            lblRuta.Visible = False
        End If
    End Sub

    Private Sub MostrarPanelDashboardTrasCarga()
        If pnlFiltrosDashboard IsNot Nothing Then
            pnlFiltrosDashboard.Visible = True
        End If
        If pnlKpi IsNot Nothing Then
            pnlKpi.Visible = True
        End If
        If lblRuta IsNot Nothing Then
            lblRuta.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' Can be called from any thread: off the UI thread it re-queues itself through BeginInvoke and
    ''' returns. On the UI thread it sets the status label.
    ''' </summary>
    Private Sub ReportarProgresoAnalisisUi(mensaje As String)
        ' A blank or whitespace message is ignored, so an empty progress report never clears the
        ' status text.
        If Not String.IsNullOrWhiteSpace(mensaje) Then
            ' Any exception, for example BeginInvoke on a form whose handle is gone, is swallowed
            ' so progress reporting does not stop the caller.
            Try
                If Me.InvokeRequired Then
                    Me.BeginInvoke(Sub() ReportarProgresoAnalisisUi(mensaje))
                    Return
                End If
                lblEstado.ForeColor = Color.DimGray
                lblEstado.Text = mensaje
                ' The empty-analysis label is updated only while it is visible, so a loaded
                ' analysis grid is not overwritten.
                If lblAnalisisVacio IsNot Nothing AndAlso lblAnalisisVacio.Visible Then
                    lblAnalisisVacio.Text = mensaje
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub InicializarCombosCampoTaller()
        cmbCampoTaller.Items.Clear()
        cmbCampoTaller.Items.Add(New ComboItem(0, "Todos", ""))
        cmbCampoTaller.Items.Add(New ComboItem(0, "Campo", "C"))
        cmbCampoTaller.Items.Add(New ComboItem(0, "Taller", "T"))
        cmbCampoTaller.DisplayMember = "Texto"
        SeleccionarComboPrimero(cmbCampoTaller)
        AplicarVisibilidadCriteriosFiltro()
    End Sub

    ''' <summary>
    ''' Until the combos are loaded, the filter covers the whole project; afterwards it is built
    ''' from the combo selections.
    ''' </summary>
    Private Function ResolverFiltroCarga() As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
        Dim filtro As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
        If Not _combosCargados Then
            filtro = FiltroProyectoCompleto()
        Else
            filtro = ConstruirFiltro()
        End If
        Return filtro
    End Function

    ''' <summary>
    ''' Sets only the project id and the field/workshop scope. The scope defaults to "SEPARADO" when
    ''' there is no configuration or its AmbitoCampoTaller is blank, e.g. a value of "  " still
    ''' gives "SEPARADO".
    ''' </summary>
    Private Function FiltroProyectoCompleto() As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
        Dim ambito As String = "SEPARADO"
        If _config IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_config.AmbitoCampoTaller) Then
            ambito = _config.AmbitoCampoTaller
        End If
        Return New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas() With {.IdAsunto = _asunto, .AmbitoCampoTaller = ambito}
    End Function
End Class
