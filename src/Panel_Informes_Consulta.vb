' Builds a Windows Forms report view for an END backlog "cascade" entirely in code, and keeps the
' view's filter state, caches and chart-enlargement state in private fields. The constructor only
' runs InitializeComponent, which sets the form's size and title. ConstruirInterfaz clears the
' form and lays out a status row with Actualizar/Recargar buttons above a summary column and a
' right-hand panel. It calls ConstruirControlesFiltro before CrearPanelResumen, because the
' summary panel places the filter controls that call creates. The Resolver* helpers turn the radio
' and combo state into the filter strings the query layer expects.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Windows.Forms.DataVisualization.Charting

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Panel_Informes_Consulta
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds designer-owned components; Dispose releases it only when disposing explicitly and the
    ''' container was actually created.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Public fields with defaults, so the form has usable values even if the caller never assigns
    ''' them; note the client id defaults to the string "0", not an empty string.
    ''' </summary>
    Public _asunto As Integer
    Public _auth_id As String = ""
    Public _id_cliente As String = "0"
    Public texto_asunto As String = ""

    ''' <summary>
    ''' Control references below are assigned when the interface is built in code, so they stay
    ''' Nothing until ConstruirInterfaz/ConstruirControlesFiltro has run.
    ''' </summary>
    Private lblEstado As Label
    Private cbModoPeriodo As ComboBox
    Private dtpDia As DateTimePicker
    Private cbSemana As ComboBox
    Private cbAnio As ComboBox
    Private cbMes As ComboBox
    Private cbInicioSemana As ComboBox
    Private dtpDesde As DateTimePicker
    Private dtpHasta As DateTimePicker
    Private chkRangoLibre As CheckBox
    Private chkIncluirVisual As CheckBox
    Private chkIncluirRxAtt As CheckBox
    Private rbCampoTodo As RadioButton
    Private rbCampo As RadioButton
    Private rbTaller As RadioButton
    Private cbNivel As ComboBox
    Private cbEnd As ComboBox
    Private cbTecnicaRx As ComboBox
    Private cbModoMetrica As ComboBox
    Private nudSemanas As NumericUpDown
    Private lblSemanas As Label
    Private flFiltrosCharts As FlowLayoutPanel
    Private btActualizar As Button
    Private btRecargar As Button
    ' Label KPI de metricas
    Private lblMetEndDeMas As Label
    ' Estado de metrica (uniones vs pulgadas)
    Private _modoMetrica As InformesPorDiaConsultas.ModoMetricaBacklog = InformesPorDiaConsultas.ModoMetricaBacklog.Uniones
    ' Ultimo dashboard calculado
    Private _ultimoDash As InformesPorDiaConsultas.DashboardCascadaEnd
    ''' <summary>
    ''' Value labels of the two metric blocks; CrearPanelResumen creates them and places each beside
    ''' its caption.
    ''' </summary>
    Private lblMetTotal As Label
    Private lblMetReq As Label
    Private lblMetEnsayadas As Label
    Private lblMetRemesa As Label
    Private lblMetPend As Label
    Private lblMetLib As Label
    Private lblMetCob As Label
    Private pnlAvance As Panel
    Private lblAvance As Label
    ''' <summary>
    ''' Summary grid, created and styled in CrearPanelResumen as the last row of the summary column.
    ''' </summary>
    Private dgvResumen As DataGridView
    Private dgvDetalle As DataGridView
    Private gbResumen As GroupBox
    Private gbDetalle As GroupBox
    Private gbCharts As GroupBox
    Private chartCascada As DataVisualization.Charting.Chart
    Private chartPeriodo As DataVisualization.Charting.Chart
    Private chartEnd As DataVisualization.Charting.Chart
    Private chartJerarquia As DataVisualization.Charting.Chart
    Private chartDual As DataVisualization.Charting.Chart
    Private chartEvoWdump As DataVisualization.Charting.Chart
    Private dgvComparativa As DataGridView
    Private dgvGaps As DataGridView
    Private lblCruzado As Label

    ' TabControl detalle (Comparativa / Gaps)
    Private tabsDetalle As TabControl

    ' Contenedor del grid de charts
    Private tlpChartsHost As TableLayoutPanel

    ' Placeholder en el grid para el chart ampliado
    Private pnlChartAmpliado As Panel

    ' Referencia al chart ampliado y sus props originales para restaurar al desampliar
    Private _chartAmpliado As DataVisualization.Charting.Chart
    Private _chartAmpliadoParent As Control
    Private _chartAmpliadoDock As DockStyle
    Private _chartAmpliadoTitle As String

    Private _cargando As Boolean
    ''' <summary>
    ''' Week start used to compute the current project week and the initial cbInicioSemana
    ''' selection, so it must hold its intended value before ConstruirControlesFiltro runs.
    ''' </summary>
    Private _diaInicioSemana As DayOfWeek = DayOfWeek.Monday

    '--- Cache para los filtros
    Private _cachePorCampo As Dictionary(Of String, InformesPorDiaConsultas.SnapshotCacheBacklogEnd)
    Private _cacheResumenCt As Dictionary(Of String, InformesPorDiaConsultas.SnapshotCacheBacklogEnd)
    ''' <summary>
    ''' Subject the caches were built for, kept apart from _asunto so the two can be compared.
    ''' </summary>
    Private _asuntoCache As Integer

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' The try/finally makes sure the base form is disposed even if disposing the component
            ' container throws.
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Panel_Informes_Consulta
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1280, 720)
        Me.Name = "Panel_Informes_Consulta"
        Me.Text = "Backlog END"
        Me.ResumeLayout(False)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ConstruirInterfaz()
        SuspendLayout()
        BackColor = Color.FromArgb(245, 248, 252)
        ' Clearing Controls discards whatever InitializeComponent or an earlier build added, so
        ' calling this again rebuilds the whole view and replaces every control field with new
        ' instances.
        Controls.Clear()

        Dim tlRaiz As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(8)
        }
        ' Row 0 is a fixed 36 px status/button strip; row 1 takes all remaining height for the
        ' summary and charts.
        tlRaiz.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        tlRaiz.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        '========================================================
        '   FILA 1: Estado + Botones Actualizar / Recargar
        '========================================================
        Dim tlFila1 As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        tlFila1.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' 220 px fits the two 100 px buttons plus Actualizar's 8 px right margin (208 px), leaving
        ' 12 px of slack; the status label absorbs all other width.
        tlFila1.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 220))

        lblEstado = New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.FromArgb(60, 60, 60),
            .Font = New Font("Tahoma", 8),
            .Text = "Listo."
        }
        tlFila1.Controls.Add(lblEstado, 0, 0)

        Dim flBotones As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .FlowDirection = FlowDirection.LeftToRight,
            .Padding = New Padding(0, 2, 0, 0),
            .Margin = New Padding(0)
        }

        btActualizar = New Button With {
            .Text = "Actualizar",
            .Width = 100,
            .Height = 28,
            .FlatStyle = FlatStyle.System,
            .Margin = New Padding(0, 0, 8, 0)
        }
        ' Buttons are wired here, so their handlers only exist on controls created by this build.
        AddHandler btActualizar.Click, AddressOf BtActualizar_Click
        flBotones.Controls.Add(btActualizar)

        btRecargar = New Button With {
            .Text = "Recargar",
            .Width = 100,
            .Height = 28,
            .FlatStyle = FlatStyle.System,
            .Margin = New Padding(0)
        }
        AddHandler btRecargar.Click, AddressOf BtRecargar_Click
        flBotones.Controls.Add(btRecargar)

        ' One ToolTip instance serves both buttons.
        Dim ttIndicador As New ToolTip()
        ttIndicador.SetToolTip(btActualizar, "Aplica filtros sobre la caché en memoria.")
        ttIndicador.SetToolTip(btRecargar, "Recálculo completo desde BD (invalida caché).")

        tlFila1.Controls.Add(flBotones, 1, 0)

        tlRaiz.Controls.Add(tlFila1, 0, 0)

        '========================================================
        '   FILA 2: resumen | panel derecho
        '========================================================

        ConstruirControlesFiltro()

        Dim tlResumenGraficas As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        ' Summary column gets a third of the width and the right-hand panel two thirds.
        tlResumenGraficas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33))
        tlResumenGraficas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 67))

        tlResumenGraficas.Controls.Add(CrearPanelResumen(), 0, 0)
        tlResumenGraficas.Controls.Add(CrearPanelDerecha(), 1, 0)

        tlRaiz.Controls.Add(tlResumenGraficas, 0, 1)

        Controls.Add(tlRaiz)
        ResumeLayout()

        ' Called after layout resumes so the initial period controls match cbModoPeriodo (Semana)
        ' and chkRangoLibre, the same routine those two controls call when they change.
        ActualizarVisibilidadPeriodo()
    End Sub

    Private Sub ConstruirControlesFiltro()
        cbModoMetrica = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 150,
            .Margin = New Padding(2, 2, 8, 0)
        }
        cbModoMetrica.Items.Add(New ItemModoMetrica("Cuenta de uniones", InformesPorDiaConsultas.ModoMetricaBacklog.Uniones))
        cbModoMetrica.Items.Add(New ItemModoMetrica("Suma de pulgadas", InformesPorDiaConsultas.ModoMetricaBacklog.Pulgadas))
        ' SelectedIndex is set before AddHandler, so the initial selection does not raise
        ' ModoMetrica_Changed; the same order is kept for cbTecnicaRx and cbModoPeriodo.
        cbModoMetrica.SelectedIndex = 0
        AddHandler cbModoMetrica.SelectedIndexChanged, AddressOf ModoMetrica_Changed

        rbCampoTodo = New RadioButton With {
            .Text = "Todo",
            .AutoSize = True,
            .Checked = True,
            .Margin = New Padding(0, 4, 8, 0)
        }
        rbCampo = New RadioButton With {
            .Text = "Campo",
            .AutoSize = True,
            .Margin = New Padding(0, 4, 8, 0)
        }
        rbTaller = New RadioButton With {
            .Text = "Taller",
            .AutoSize = True,
            .Margin = New Padding(0, 4, 0, 0)
        }
        ' All three radios share one handler; since switching selection unchecks one radio and
        ' checks another, the handler can run twice per click.
        AddHandler rbCampoTodo.CheckedChanged, AddressOf FiltroCampoTaller_CheckedChanged
        AddHandler rbCampo.CheckedChanged, AddressOf FiltroCampoTaller_CheckedChanged
        AddHandler rbTaller.CheckedChanged, AddressOf FiltroCampoTaller_CheckedChanged

        chkIncluirVisual = New CheckBox With {
            .Text = "Incluir Visual",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(2, 4, 8, 0)
        }
        ' Both optional-END checkboxes share one handler and start unchecked.
        AddHandler chkIncluirVisual.CheckedChanged, AddressOf ChkEndsOpcionales_CheckedChanged

        chkIncluirRxAtt = New CheckBox With {
            .Text = "Incluir RxAtt",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(2, 4, 8, 0)
        }
        AddHandler chkIncluirRxAtt.CheckedChanged, AddressOf ChkEndsOpcionales_CheckedChanged

        cbEnd = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 120,
            .Margin = New Padding(2, 2, 4, 0)
        }

        cbTecnicaRx = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 90,
            .Margin = New Padding(2, 2, 4, 0)
        }
        ' The "(todas)" entry carries an empty value, which ResolverTecnicaRxFiltro passes through
        ' NormalizarFiltroTecnicaRx like any other value.
        cbTecnicaRx.Items.Add(New ItemTecnicaRx("", "(todas)"))
        cbTecnicaRx.Items.Add(New ItemTecnicaRx("Rx", "Rx"))
        cbTecnicaRx.Items.Add(New ItemTecnicaRx("PAUT", "PAUT"))
        cbTecnicaRx.SelectedIndex = 0
        AddHandler cbTecnicaRx.SelectedIndexChanged, AddressOf FiltroTecnicaRx_Changed

        cbModoPeriodo = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 90
        }
        cbModoPeriodo.Items.AddRange(New Object() {"Día", "Semana", "Mes"})
        cbModoPeriodo.SelectedIndex = 1
        AddHandler cbModoPeriodo.SelectedIndexChanged, Sub() ActualizarVisibilidadPeriodo()

        dtpDia = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 105, .Value = Date.Today}

        cbSemana = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 60
        }
        ' Items are the strings "1" to "53" in invariant culture, so item index = week - 1.
        For i As Integer = 1 To 53
            cbSemana.Items.Add(i.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        Dim semAct As Integer = ResumenProyectoConsultas.NumeroSemanaProyecto(Date.Today, _diaInicioSemana)
        ' Clamps the current week into the list's range: week 10 selects index 9 ("10"); week 0 or
        ' less selects index 0; week 54 or more selects index 52 ("53").
        cbSemana.SelectedIndex = Math.Max(0, Math.Min(52, semAct - 1))

        cbInicioSemana = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 100
        }
        ' The list starts with Monday, whereas DayOfWeek numbers Sunday as 0, so
        ' IndiceInicioSemana has to map between the two orders.
        cbInicioSemana.Items.AddRange(New Object() {"Lunes", "Martes", "Miércoles", "Jueves", "Viernes", "Sábado", "Domingo"})
        cbInicioSemana.SelectedIndex = IndiceInicioSemana(_diaInicioSemana)

        cbMes = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 110
        }
        For m As Integer = 1 To 12
            ' Month names come from the es-ES culture whatever the machine culture is; year 2000
            ' is only a carrier for the month, and index m - 1 is month m.
            cbMes.Items.Add(New Date(2000, m, 1).ToString("MMMM", Globalization.CultureInfo.GetCultureInfo("es-ES")))
        Next
        ' Today's month selects index Month - 1, e.g. March selects index 2.
        cbMes.SelectedIndex = Date.Today.Month - 1

        cbAnio = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 70
        }
        ' Seven years from five back to one ahead; in year Y the list is Y-5 … Y+1.
        For y As Integer = Date.Today.Year - 5 To Date.Today.Year + 1
            cbAnio.Items.Add(y.ToString(Globalization.CultureInfo.InvariantCulture))
        Next
        ' Selects by the same invariant string form used for the items, so the match is exact.
        cbAnio.SelectedItem = Date.Today.Year.ToString(Globalization.CultureInfo.InvariantCulture)

        chkRangoLibre = New CheckBox With {
            .Text = "Rango libre",
            .AutoSize = True,
            .Margin = New Padding(8, 6, 4, 0)
        }
        AddHandler chkRangoLibre.CheckedChanged, Sub() ActualizarVisibilidadPeriodo()

        ' Free range defaults to the last 30 days ending today.
        dtpDesde = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 105, .Value = Date.Today.AddDays(-30)}
        dtpHasta = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 105, .Value = Date.Today}

        cbNivel = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Width = 110
        }
        cbNivel.Items.Add(New ItemNivel("Área", InformesPorDiaConsultas.NivelJerarquia.Area))
        cbNivel.Items.Add(New ItemNivel("Zona", InformesPorDiaConsultas.NivelJerarquia.Zona))
        cbNivel.Items.Add(New ItemNivel("Circuito", InformesPorDiaConsultas.NivelJerarquia.Circuito))
        cbNivel.Items.Add(New ItemNivel("Isométrico", InformesPorDiaConsultas.NivelJerarquia.Isometrico))
        cbNivel.Items.Add(New ItemNivel("Tramo", InformesPorDiaConsultas.NivelJerarquia.Tramo))
        ' Hierarchy levels run from the broadest (Área) to the finest (Tramo); Área is selected
        ' first.
        cbNivel.SelectedIndex = 0

        lblSemanas = NuevaEtiqueta("Semanas")
        ' Week count is limited to 4–52, whole numbers only, defaulting to 12.
        nudSemanas = New NumericUpDown With {
            .Minimum = 4,
            .Maximum = 52,
            .Value = 12,
            .Width = 52,
            .DecimalPlaces = 0,
            .Increment = 1,
            .Margin = New Padding(2, 4, 4, 0)
        }

    End Sub

    ''' <summary>Un radio sin check equivale a &quot;Todo&quot;.</summary>
    Private Function ResolverCampoTallerFiltro() As String
        If rbCampo IsNot Nothing AndAlso rbCampo.Checked Then Return "C"
        If rbTaller IsNot Nothing AndAlso rbTaller.Checked Then Return "T"
        Return ""
    End Function

    Private Function ResolverTecnicaRxFiltro() As String
        ' Returns "" when the combo has not been created, nothing is selected, or the selection is
        ' not an ItemTecnicaRx.
        Dim it As ItemTecnicaRx = TryCast(If(cbTecnicaRx Is Nothing, Nothing, cbTecnicaRx.SelectedItem), ItemTecnicaRx)
        If it Is Nothing Then Return ""
        Return InformesPorDiaConsultas.NormalizarFiltroTecnicaRx(it.Valor)
    End Function

    Private Function CrearPanelResumen() As Control
        gbResumen = New GroupBox With {
            .Text = "Cascada END (stock actual)",
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Bold),
            .Padding = New Padding(6),
            .BackColor = Color.White
        }

        Dim tlResumen As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4
        }
        ' The 25/75 split only affects the Avance row; the other three rows span both columns.
        tlResumen.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 25))
        tlResumen.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 75))
        ' Rows: 64 px filter bar (two 32 px flow rows), 100 px metric blocks, 24 px progress line,
        ' and the grid filling the rest.
        tlResumen.RowStyles.Add(New RowStyle(SizeType.Absolute, 64))
        tlResumen.RowStyles.Add(New RowStyle(SizeType.Absolute, 100))
        tlResumen.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        tlResumen.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' --- Barra de filtros compacta (2 filas: métrica + scope/op-opc/END) ---
        Dim tlFiltros As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0)
        }
        tlFiltros.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        tlFiltros.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        Dim flFila1 As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        flFila1.Controls.Add(NuevaEtiquetaCompacta("Métrica"))
        flFila1.Controls.Add(cbModoMetrica)
        flFila1.Controls.Add(NuevaEtiquetaCompacta("Campo/Taller"))
        ' Putting the three radios in their own panel makes them one exclusive group, separate
        ' from any other radio in flFila1.
        Dim flScope As New FlowLayoutPanel With {
            .AutoSize = True,
            .WrapContents = False,
            .Margin = New Padding(0, 0, 0, 0),
            .Padding = New Padding(0)
        }
        flScope.Controls.Add(rbCampoTodo)
        flScope.Controls.Add(rbCampo)
        flScope.Controls.Add(rbTaller)
        flFila1.Controls.Add(flScope)

        Dim flFila2 As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Padding = New Padding(0),
            .Margin = New Padding(0)
        }
        flFila2.Controls.Add(chkIncluirVisual)
        flFila2.Controls.Add(chkIncluirRxAtt)
        flFila2.Controls.Add(NuevaEtiquetaCompacta("END"))
        ' cbEnd is placed here without items; nothing in this build adds entries to it.
        flFila2.Controls.Add(cbEnd)
        flFila2.Controls.Add(NuevaEtiquetaCompacta("Técnica"))
        flFila2.Controls.Add(cbTecnicaRx)

        tlFiltros.Controls.Add(flFila1, 0, 0)
        tlFiltros.Controls.Add(flFila2, 0, 1)
        tlResumen.Controls.Add(tlFiltros, 0, 0)
        tlResumen.SetColumnSpan(tlFiltros, 2)

        ' --- Métricas derivadas (dos bloques) ---
        lblMetTotal = CrearMetricaValor()
        lblMetReq = CrearMetricaValor()
        lblMetEnsayadas = CrearMetricaValor()
        lblMetRemesa = CrearMetricaValor()
        lblMetPend = CrearMetricaValor()
        lblMetLib = CrearMetricaValor()
        lblMetCob = CrearMetricaValor()
        lblMetEndDeMas = CrearMetricaValor()

        ' Each tuple pairs a caption with its value label, so the order of the array is the order
        ' shown in the block.
        Dim bloqueConta As TableLayoutPanel = CrearBloqueMetricas(New Tuple(Of String, Label)() {
            Tuple.Create("Producidas", lblMetTotal),
            Tuple.Create("Requeridas", lblMetReq),
            Tuple.Create("Ensayadas", lblMetEnsayadas),
            Tuple.Create("Remesa s/inf.", lblMetRemesa)
        })
        ' Operational block: pending, released, END over requirement and coverage.
        Dim bloqueOp As TableLayoutPanel = CrearBloqueMetricas(New Tuple(Of String, Label)() {
            Tuple.Create("Pendientes", lblMetPend),
            Tuple.Create("Liberadas", lblMetLib),
            Tuple.Create("END de más", lblMetEndDeMas),
            Tuple.Create("Cubre × (ámbito/req)", lblMetCob)
        })

        Dim tlBloquesMetricas As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        tlBloquesMetricas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlBloquesMetricas.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlBloquesMetricas.Controls.Add(bloqueConta, 0, 0)
        tlBloquesMetricas.Controls.Add(bloqueOp, 1, 0)
        tlResumen.Controls.Add(tlBloquesMetricas, 0, 1)
        tlResumen.SetColumnSpan(tlBloquesMetricas, 2)

        ' --- Avance ---
        lblAvance = New Label With {
            .Text = "Avance liberadas vs req",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F),
            .ForeColor = Color.FromArgb(60, 60, 60)
        }
        ' Progress panel sits beside the Avance label in the 24 px row, with 4 px top and bottom
        ' margins inside that height.
        pnlAvance = New Panel With {
            .Dock = DockStyle.Fill,
            .BorderStyle = BorderStyle.FixedSingle,
            .BackColor = Color.White,
            .Margin = New Padding(0, 4, 0, 4)
        }

        tlResumen.Controls.Add(lblAvance, 0, 2)
        tlResumen.Controls.Add(pnlAvance, 1, 2)

        dgvResumen = New DataGridView()
        ' Shared grid styling under the key "pe_cascada_end" is applied first, then the compact
        ' per-END column setup, and Dock is set last.
        PorcentajeEndGridEstilo.PrepararGrid(dgvResumen, "pe_cascada_end")
        ConfigurarGridCascadaPorEndCompacto(dgvResumen)
        dgvResumen.Dock = DockStyle.Fill
        ' Cell formatting and post-binding handlers are attached once here; rebuilding the
        ' interface attaches them to the new grid instance.
        AddHandler dgvResumen.CellFormatting, AddressOf DgvCascada_CellFormatting
        AddHandler dgvResumen.DataBindingComplete, AddressOf DgvResumenCascada_DataBindingComplete
        tlResumen.Controls.Add(dgvResumen, 0, 3)
        ' Spans both columns so the grid uses the full summary width in the row that takes the
        ' remaining height.
        tlResumen.SetColumnSpan(dgvResumen, 2)

        gbResumen.Controls.Add(tlResumen)
        Return gbResumen
    End Function

End Class
