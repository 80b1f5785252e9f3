' Builds and wires the project summary dashboard when the form loads. The load handler maximizes
' the form, builds every control, reads the matter's week-start day into the combo, fills the
' filter combos, applies the user's settings, and refreshes all data once the form is shown. The
' interface has a filter strip docked at the top and a container holding two alternative layouts.
' One is an overview grid of six summary group boxes; the other is a focused layout with a large
' summary, mini summaries and a chart group with two stacked charts. Each box's overview cell is
' recorded in _posicionResumen, and EnlazarSeleccionGrafico ties each box to a chart context.
Partial Public Class Panel_Resumen_Proyecto
    Inherits Form

    ''' <summary>
    ''' Colour palette choices for the summary chart.
    ''' </summary>
    Private Enum PaletaGraficoResumen
        Estandar
        Corporativo
        Pastel
        Contraste
        Tierra
    End Enum

    ''' <summary>
    ''' Identifies which summary feeds the chart. The first six values are bound below to the six
    ''' summary boxes; Global is not bound to any box here.
    ''' </summary>
    Private Enum ContextoGraficoResumen
        ProdDia
        ProdSemana
        ProdProyecto
        Wdump
        Spools
        Soportes
        [Global]
    End Enum

    ''' <summary>
    ''' The order matters: every control field is created by ConstruirInterfaz, so nothing before
    ''' that call may touch cbInicioSemana, the filter combos or the panels.
    ''' </summary>
    Private Sub Panel_Resumen_Proyecto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.WindowState = FormWindowState.Maximized
        If Not String.IsNullOrWhiteSpace(texto_asunto) Then
            Me.Text = "Panel resumen · " & texto_asunto
        End If
        ConstruirInterfaz()
        _diaInicioSemana = ResumenProyectoConsultas.ObtenerDiaInicioSemanaAsunto(_asunto)
        ' The combo exists only after ConstruirInterfaz. Its change event is suppressed here, so
        ' it does not save the defaults over the user's settings before CargarConfiguracionUsuario
        ' reads them. It matches only if NombreDia returns exactly one of the listed day strings.
        _suprimirEventosGrafico = True
        cbInicioSemana.SelectedItem = NombreDia(_diaInicioSemana)
        _suprimirEventosGrafico = False
        ' The filter combos are filled before the user's settings are applied, so both run only
        ' after the week-start combo has been set quietly.
        CargarCombosFiltro()
        CargarConfiguracionUsuario()
        ' When the dashboard closes, it also closes the floating chart window if that window still
        ' exists. The IsDisposed check skips a window the user has already closed.
        AddHandler Me.FormClosing, Sub(s, ev)
                                      If _formGraficoFlotante IsNot Nothing AndAlso Not _formGraficoFlotante.IsDisposed Then
                                          _formGraficoFlotante.Close()
                                      End If
                                  End Sub
        ' Data is loaded on Shown rather than in Load, so the maximized form appears first and the
        ' refresh runs afterwards.
        AddHandler Me.Shown, Async Sub(s, ev) Await RefrescarTodoAsync()
    End Sub

    ''' <summary>
    ''' Creates every control and layout once, stores them in the form's fields and attaches their
    ''' handlers, then docks the container and filter strip onto the form.
    ''' </summary>
    Private Sub ConstruirInterfaz()
        panelFiltros = New FlowLayoutPanel With {
            .Dock = DockStyle.Top,
            .AutoSize = True,
            .WrapContents = True,
            .Padding = New Padding(8)
        }

        cbInicioSemana = CrearCombo({"Domingo", "Lunes", "Martes", "Miércoles", "Jueves", "Viernes", "Sábado"}, 100)
        cbTipoUnion = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 140}
        cbMaterial = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
        cbArea = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
        ' The breakdown combo starts disabled on "(ninguno)". Its index is set before its handler
        ' is attached further down, so this initial selection raises no filter change.
        cbDesglose = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 110, .Enabled = False}
        cbDesglose.Items.AddRange({"(ninguno)", "Material", "Tipo unión"})
        cbDesglose.SelectedIndex = 0
        dtpRef = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 100, .Value = Date.Today}
        btRefrescar = New Button With {.Text = "Actualizar", .AutoSize = True}
        btGuardarSemana = New Button With {.Text = "Guardar inicio semana", .AutoSize = True}
        ' This button, the active-summary label and combo, and the floating-chart button all start
        ' hidden, as does panelEnfocado, so the form opens in the overview layout.
        btVerTodosResumenes = New Button With {
            .Text = "Ver todos los resúmenes",
            .AutoSize = True,
            .Visible = False,
            .Font = FuenteGridNegrita
        }
        btGraficoFlotante = New Button With {
            .Text = "Gráfico en ventana",
            .AutoSize = True,
            .Visible = False
        }
        lblResumenActivo = Etiqueta("Resumen activo:")
        lblResumenActivo.Visible = False
        cbResumenActivo = New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 220, .Visible = False}
        ' These items are in the same order as the six summary boxes and the first six
        ' ContextoGraficoResumen values (ProdDia through Soportes).
        cbResumenActivo.Items.AddRange({
            "Producción · último día",
            "Producción · última semana",
            "Producción · total proyecto",
            "Diferencias WDUMP",
            "Spools por área",
            "Soportes kg por área"
        })

        AddHandler cbResumenActivo.SelectedIndexChanged, AddressOf OnResumenActivoChanged
        AddHandler btRefrescar.Click, Async Sub(s, ev) Await RefrescarTodoAsync()
        AddHandler btGuardarSemana.Click, Sub(s, ev) GuardarConfigSemana()
        ' The filter handlers are shared in pairs: union type and material go to one handler, area
        ' and breakdown to another, and the reference date and week start to a third.
        AddHandler cbTipoUnion.SelectedIndexChanged, AddressOf OnFiltrosDatosChanged
        AddHandler cbMaterial.SelectedIndexChanged, AddressOf OnFiltrosDatosChanged
        AddHandler cbArea.SelectedIndexChanged, AddressOf OnFiltrosAreaODesgloseChanged
        AddHandler cbDesglose.SelectedIndexChanged, AddressOf OnFiltrosAreaODesgloseChanged
        AddHandler dtpRef.ValueChanged, AddressOf OnFechaReferenciaChanged
        AddHandler cbInicioSemana.SelectedIndexChanged, AddressOf OnFechaReferenciaChanged
        AddHandler btVerTodosResumenes.Click, Sub(s, ev) ActivarModoPanorama()
        ' Acts as a toggle: if the floating chart window is open it is closed, otherwise a new one
        ' is opened.
        AddHandler btGraficoFlotante.Click, Sub(s, ev)
                                                 If _formGraficoFlotante IsNot Nothing AndAlso Not _formGraficoFlotante.IsDisposed Then
                                                     _formGraficoFlotante.Close()
                                                 Else
                                                     AbrirGraficoFlotante()
                                                 End If
                                             End Sub

        ' A FlowLayoutPanel places controls in the order they are added and wraps them to new
        ' lines, so this sequence is the on-screen order of the filter strip.
        panelFiltros.Controls.Add(Etiqueta("Fecha ref.:"))
        panelFiltros.Controls.Add(dtpRef)
        panelFiltros.Controls.Add(Etiqueta("Inicio semana:"))
        panelFiltros.Controls.Add(cbInicioSemana)
        panelFiltros.Controls.Add(btGuardarSemana)
        panelFiltros.Controls.Add(Etiqueta("Tipo unión:"))
        panelFiltros.Controls.Add(cbTipoUnion)
        panelFiltros.Controls.Add(Etiqueta("Material:"))
        panelFiltros.Controls.Add(cbMaterial)
        panelFiltros.Controls.Add(Etiqueta("Área:"))
        panelFiltros.Controls.Add(cbArea)
        panelFiltros.Controls.Add(Etiqueta("Desglose:"))
        panelFiltros.Controls.Add(cbDesglose)
        panelFiltros.Controls.Add(Etiqueta("(pulse un resumen: amplía arriba-izq., resto abajo)"))
        panelFiltros.Controls.Add(lblResumenActivo)
        panelFiltros.Controls.Add(cbResumenActivo)
        panelFiltros.Controls.Add(btVerTodosResumenes)
        panelFiltros.Controls.Add(btGraficoFlotante)
        panelFiltros.Controls.Add(btRefrescar)

        panelContenedor = New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4)
        }

        panelPanorama = New Panel With {
            .Dock = DockStyle.Fill
        }

        ' Three columns of 33.33% and two rows of 50% give six equal cells, one per summary box.
        tlpPanorama = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 2,
            .Padding = New Padding(4)
        }
        For i = 0 To 2
            tlpPanorama.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        Next
        tlpPanorama.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        tlpPanorama.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        panelEnfocado = New Panel With {
            .Dock = DockStyle.Fill,
            .Visible = False
        }

        ' The focused layout splits the width 50/50: summaries on the left, the chart group on the
        ' right.
        tlpEnfocado = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(4)
        }
        tlpEnfocado.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlpEnfocado.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))

        ' The left half is stacked: panelResumenGrande fills the top row, and a 3x2 grid of mini
        ' summaries fills the bottom row.
        tlpIzquierdaEnfocado = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(2)
        }
        tlpIzquierdaEnfocado.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        tlpIzquierdaEnfocado.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        panelResumenGrande = New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(2)
        }

        tlpMiniResumenes = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 2,
            .Padding = New Padding(1)
        }
        For i = 0 To 2
            tlpMiniResumenes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        Next
        tlpMiniResumenes.RowStyles.Add(New RowStyle(SizeType.Percent, 50))
        tlpMiniResumenes.RowStyles.Add(New RowStyle(SizeType.Percent, 50))

        tlpIzquierdaEnfocado.Controls.Add(panelResumenGrande, 0, 0)
        tlpIzquierdaEnfocado.Controls.Add(tlpMiniResumenes, 0, 1)

        dgvProdDia = CrearGrid()
        dgvProdSemana = CrearGrid()
        dgvProdProyecto = CrearGrid()
        ' The three production grids are tagged alike and share a custom column-header painter,
        ' which the WDUMP, spools and supports grids do not get.
        For Each dgvProd In {dgvProdDia, dgvProdSemana, dgvProdProyecto}
            dgvProd.Tag = "grid_produccion"
            AddHandler dgvProd.CellPainting, AddressOf OnProduccionGridColumnHeaderPaint
        Next
        dgvWdump = CrearGrid()
        dgvSpools = CrearGrid()
        dgvSoportes = CrearGrid()
        chartProd = CrearChart("MainA", "L_A")
        chartProdB = CrearChart("MainB", "L_B")

        lblChartTituloA = CrearEtiquetaChart("Periodo A")
        lblChartTituloB = CrearEtiquetaChart("Periodo B")
        panelChartA = CrearPanelChart(lblChartTituloA, chartProd)
        panelChartB = CrearPanelChart(lblChartTituloB, chartProdB)

        ' Row 0 takes 100% of the height and row 1 has an absolute height of 0, so chart B takes
        ' no space and is also hidden. Showing the second chart needs both its row height and its
        ' visibility changed.
        tlpChartsDual = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(0)
        }
        tlpChartsDual.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlpChartsDual.RowStyles.Add(New RowStyle(SizeType.Absolute, 0))
        tlpChartsDual.Controls.Add(panelChartA, 0, 0)
        tlpChartsDual.Controls.Add(panelChartB, 0, 1)
        panelChartB.Visible = False

        gbProdDia = CrearGroupBoxResumen("Producción · último día", dgvProdDia)
        gbProdSemana = CrearGroupBoxResumen("Producción · última semana", dgvProdSemana)
        gbProdProyecto = CrearGroupBoxResumen("Producción · total proyecto", dgvProdProyecto)
        gbWdump = CrearGroupBoxResumen("Diferencias último WDUMP (por área)", dgvWdump)
        gbSpools = CrearGroupBoxResumen("Spools por área", dgvSpools)
        gbSoportes = CrearGroupBoxResumen("Soportes kg por área", dgvSoportes)

        ' Links each group box and its grid to a chart context, so a click on either one can
        ' select that summary for the chart.
        EnlazarSeleccionGrafico(gbProdDia, dgvProdDia, ContextoGraficoResumen.ProdDia)
        EnlazarSeleccionGrafico(gbProdSemana, dgvProdSemana, ContextoGraficoResumen.ProdSemana)
        EnlazarSeleccionGrafico(gbProdProyecto, dgvProdProyecto, ContextoGraficoResumen.ProdProyecto)
        EnlazarSeleccionGrafico(gbWdump, dgvWdump, ContextoGraficoResumen.Wdump)
        EnlazarSeleccionGrafico(gbSpools, dgvSpools, ContextoGraficoResumen.Spools)
        EnlazarSeleccionGrafico(gbSoportes, dgvSoportes, ContextoGraficoResumen.Soportes)

        ' Each Point holds the box's overview cell as (column, row) and matches the
        ' tlpPanorama.Controls.Add calls below. Keep the two in step when moving a box.
        _posicionResumen(gbProdDia) = New Point(0, 0)
        _posicionResumen(gbProdSemana) = New Point(1, 0)
        _posicionResumen(gbProdProyecto) = New Point(2, 0)
        _posicionResumen(gbWdump) = New Point(0, 1)
        _posicionResumen(gbSpools) = New Point(1, 1)
        _posicionResumen(gbSoportes) = New Point(2, 1)

        tlpPanorama.Controls.Add(gbProdDia, 0, 0)
        tlpPanorama.Controls.Add(gbProdSemana, 1, 0)
        tlpPanorama.Controls.Add(gbProdProyecto, 2, 0)
        tlpPanorama.Controls.Add(gbWdump, 0, 1)
        tlpPanorama.Controls.Add(gbSpools, 1, 1)
        tlpPanorama.Controls.Add(gbSoportes, 2, 1)
        panelPanorama.Controls.Add(tlpPanorama)

        gbChart = New GroupBox With {
            .Text = "Gráfico · seleccione un resumen",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4),
            .Font = FuenteGridNegrita
        }

        ' The chart configurator sits in a fixed 215-pixel column to the left of the charts, which
        ' take the rest of the width.
        panelConfigGrafico = CrearPanelConfiguradorGrafico()

        tlpChartInner = New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(0)
        }
        tlpChartInner.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 215))
        tlpChartInner.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlpChartInner.Controls.Add(panelConfigGrafico, 0, 0)
        tlpChartInner.Controls.Add(tlpChartsDual, 1, 0)
        gbChart.Controls.Add(tlpChartInner)

        tlpEnfocado.Controls.Add(tlpIzquierdaEnfocado, 0, 0)
        tlpEnfocado.Controls.Add(gbChart, 1, 0)
        panelEnfocado.Controls.Add(tlpEnfocado)

        ' Both layouts fill the same container. Only panelPanorama is visible at start, so
        ' switching views means toggling their visibility.
        panelContenedor.Controls.Add(panelPanorama)
        panelContenedor.Controls.Add(panelEnfocado)

        ' The chart option controls are synchronized only after every chart-related control
        ' exists.
        SincronizarControlesOpcionesGrafico()
        ActualizarControlesConfigGrafico()
        ' WinForms docks the last-added control first. Adding the Fill container before the Top
        ' filter strip lets the strip take the top edge and the container fill what is left.
        ' Reversing these two lines would put the container under the strip.
        Me.Controls.Add(panelContenedor)
        Me.Controls.Add(panelFiltros)
    End Sub

End Class
