' Builds the whole report form in code: status, warning and breadcrumb labels, a two-row filter
' bar, a strip of six KPI cards, and a tab control holding the activity, spool, END analysis,
' per-END, remittance, rules, detail and no-rule pages. Each grid is styled through
' PorcentajeEndGridEstilo.PrepararGrid with its own layout key and wired to the class's event
' handlers. Order matters in two ways: fields a tab builder reads must exist before that builder
' runs, and controls are added to the form with the fill control first so the top-docked strips
' stack above it. The spool tab keeps a strip of pending-total text boxes that
' ActualizarTotalesSpool rebuilds and that is repositioned whenever the spool grid's layout
' changes.
Partial Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

    Private Sub ConstruirUi()


        ' Status line that reads "Iniciando..." at start; it is added to the form last, so it
        ' docks topmost.
        Me.lblEstado = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 22,
            .Padding = New Padding(8, 2, 0, 0),
            .ForeColor = Color.DimGray,
            .Text = "Iniciando..."
        }

        ' Orange warning line, hidden and empty at start, so it takes no height until something
        ' shows it.
        Me.lblAvisoSinRegla = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 22,
            .Padding = New Padding(8, 0, 0, 0),
            .ForeColor = Color.DarkOrange,
            .Visible = False,
            .Text = ""
        }

        ' Bold breadcrumb line, hidden at start like the filter bar and the KPI strip below.
        Me.lblRuta = New Label() With {
            .Dock = DockStyle.Top,
            .Height = 24,
            .Padding = New Padding(8, 4, 0, 0),
            .Font = New System.Drawing.Font(Me.Font.FontFamily, Me.Font.Size, System.Drawing.FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 70, 120),
            .Text = "Proyecto (total) — doble clic en cuadro o dimensiones para profundizar",
            .Visible = False
        }

        ' ----- Panel de filtros (dos filas apiladas para todo el ancho) -----
        Me.pnlFiltrosDashboard = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 68,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(4, 2, 0, 2),
            .Visible = False
        }
        ' Both rows get 50% of the 68 px panel. Each row holds a flow panel that does not wrap but
        ' scrolls, so a narrow window scrolls the combos sideways instead of pushing them into a
        ' third line.
        Me.pnlFiltrosDashboard.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        Me.pnlFiltrosDashboard.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))

        Dim flpFila1 As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}
        Dim flpFila2 As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .AutoScroll = True}

        Me.cmbArea = CrearComboFiltro(100)
        Me.cmbCircuito = CrearComboFiltro(90)
        Me.cmbLinea = CrearComboFiltro(80)
        Me.cmbIsometrico = CrearComboFiltro(110)
        Me.cmbTecnico = CrearComboFiltro(130)
        Me.cmbCampoTaller = CrearComboFiltro(80)
        Me.cmbEnd = CrearComboFiltro(65)
        Me.cmbEsp = CrearComboFiltro(75)
        Me.cmbTu = CrearComboFiltro(65)
        Me.cmbZona = CrearComboFiltro(65)
        Me.cmbDiametro = CrearComboFiltro(55)

        ' Both buttons get a 4 px left margin so they sit apart from the last combo in row 1.
        Me.btProyecto = New Button() With {.Text = "Proyecto", .Width = 72, .Height = 26, .Margin = New Padding(4, 0, 0, 0)}
        Me.btActualizar = New Button() With {.Text = "Actualizar", .Width = 82, .Height = 26, .Margin = New Padding(4, 0, 0, 0)}

        Dim ttActualizarFiltros As New ToolTip()
        ttActualizarFiltros.SetToolTip(Me.btActualizar, "Aplicar filtros desde memoria. Mayús+clic: recargar snapshot desde BD.")

        AddHandler Me.btActualizar.Click, AddressOf Me.OnActualizar
        AddHandler Me.btProyecto.Click, AddressOf Me.OnResetProyecto
        ' Only the four hierarchy combos (unit, circuit, line, isometric) get a change handler
        ' here; the other seven combos have no handler attached in this method.
        AddHandler Me.cmbArea.SelectedIndexChanged, AddressOf Me.OnFiltroCascadaChanged
        AddHandler Me.cmbCircuito.SelectedIndexChanged, AddressOf Me.OnFiltroCascadaChanged
        AddHandler Me.cmbLinea.SelectedIndexChanged, AddressOf Me.OnFiltroCascadaChanged
        AddHandler Me.cmbIsometrico.SelectedIndexChanged, AddressOf Me.OnFiltroCascadaChanged

        ' Each caption label gets a 6 px top margin so its text lines up with the combo beside it;
        ' the first label in each row has no left margin and the rest get 6 px of spacing.
        flpFila1.Controls.Add(New Label() With {.Text = "Unidad:", .AutoSize = True, .Margin = New Padding(0, 6, 0, 0)})
        flpFila1.Controls.Add(Me.cmbArea)
        flpFila1.Controls.Add(New Label() With {.Text = "Circuito:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila1.Controls.Add(Me.cmbCircuito)
        flpFila1.Controls.Add(New Label() With {.Text = "Linea:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila1.Controls.Add(Me.cmbLinea)
        flpFila1.Controls.Add(New Label() With {.Text = "Isometrico:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila1.Controls.Add(Me.cmbIsometrico)
        flpFila1.Controls.Add(New Label() With {.Text = "Tecnico:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila1.Controls.Add(Me.cmbTecnico)
        flpFila1.Controls.Add(New Label() With {.Text = "C/T:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila1.Controls.Add(Me.cmbCampoTaller)
        flpFila1.Controls.Add(Me.btProyecto)
        flpFila1.Controls.Add(Me.btActualizar)

        flpFila2.Controls.Add(New Label() With {.Text = "END:", .AutoSize = True, .Margin = New Padding(0, 6, 0, 0)})
        flpFila2.Controls.Add(Me.cmbEnd)
        flpFila2.Controls.Add(New Label() With {.Text = "Esp.:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila2.Controls.Add(Me.cmbEsp)
        flpFila2.Controls.Add(New Label() With {.Text = "TU:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila2.Controls.Add(Me.cmbTu)
        flpFila2.Controls.Add(New Label() With {.Text = "Zona:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila2.Controls.Add(Me.cmbZona)
        flpFila2.Controls.Add(New Label() With {.Text = "Diam.:", .AutoSize = True, .Margin = New Padding(6, 6, 0, 0)})
        flpFila2.Controls.Add(Me.cmbDiametro)

        ' Row 1 holds the hierarchy filters plus the two buttons, and row 2 holds the END, Esp.,
        ' TU, zone and diameter filters.
        Me.pnlFiltrosDashboard.Controls.Add(flpFila1, 0, 0)
        Me.pnlFiltrosDashboard.Controls.Add(flpFila2, 0, 1)

        ' ----- KPIs -----
        Me.pnlKpi = New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 72,
            .ColumnCount = 6,
            .RowCount = 1,
            .Padding = New Padding(8, 6, 8, 4)
        }
        ' Post-test loop: iKpiCol runs 0 through 5 before the check fails at 6, so it adds six
        ' column styles of 16.666666% each, about 100% in total, one per KPI card.
        Dim iKpiCol As Integer = 0
        Do
            Me.pnlKpi.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 16.666666F))
            iKpiCol += 1
        Loop While iKpiCol <= 5

        ' Each card is built from a caption, a starting value and a background colour; the no-rule
        ' card starts at "?" rather than "0".
        Me.lblKpiReq = CrearTarjetaKpi("Ensayos req.", "0", Color.FromArgb(235, 245, 255))
        Me.lblKpiOk = CrearTarjetaKpi("Ensayos ok", "0", Color.FromArgb(232, 248, 236))
        Me.lblKpiPte = CrearTarjetaKpi("Ensayos pend.", "0", Color.FromArgb(255, 243, 224))
        Me.lblKpiAvance = CrearTarjetaKpi("% avance", "0 %", Color.FromArgb(245, AnchoMinGraficosActividad, 255))
        Me.lblKpiUniones = CrearTarjetaKpi("Uniones alcance", "0", Color.FromArgb(AnchoMinGraficosActividad, 248, 255))
        Me.lblKpiSinRegla = CrearTarjetaKpi("Sin combinacion", "?", Color.FromArgb(255, 235, 235))

        ' Cards go in columns 0 to 5 of the single row, in the same order they were created.
        Me.pnlKpi.Controls.Add(Me.lblKpiReq, 0, 0)
        Me.pnlKpi.Controls.Add(Me.lblKpiOk, 1, 0)
        Me.pnlKpi.Controls.Add(Me.lblKpiPte, 2, 0)
        Me.pnlKpi.Controls.Add(Me.lblKpiAvance, 3, 0)
        Me.pnlKpi.Controls.Add(Me.lblKpiUniones, 4, 0)
        Me.pnlKpi.Controls.Add(Me.lblKpiSinRegla, 5, 0)
        Me.pnlKpi.Visible = False

        Me.tabPrincipal = New TabControl() With {.Dock = DockStyle.Fill}

        ' If the activity grid or its tab throws, the catch still adds a page named "Actividad"
        ' that shows the error text. The rest of the form keeps building, and the activity page
        ' stays first.
        Try
            Call Me.PrepararGridActividad()
            Me._tabActividad = Me.CrearTabActividad()
            Me.tabPrincipal.TabPages.Add(Me._tabActividad)
        Catch exTabAct As Exception
            Me._tabActividad = New TabPage("Actividad")
            Me._tabActividad.Controls.Add(New Label() With {
                .Dock = DockStyle.Fill,
                .ForeColor = Color.DarkRed,
                .Text = "No se pudo crear la pestaña Actividad: " & exTabAct.Message
            })
            Me.tabPrincipal.TabPages.Add(Me._tabActividad)
        End Try

        ' The spool grid and its empty-state label must exist before CrearTabSpool runs, because
        ' that builder docks and adds them without creating them.
        Me.dgvAnalisisSpool = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(Me.dgvAnalisisSpool, "pe_analisis_spool")
        Me.lblAnalisisSpoolVacio = CrearLabelVacio("Cargando liberacion por spool...")
        Me._tabSpool = CrearTabSpool()
        Me.tabPrincipal.TabPages.Add(Me._tabSpool)

        Me._tabAnalisis = CrearTabAnalisis()
        Me.tabPrincipal.TabPages.Add(Me._tabAnalisis)

        ' CrearTabConGrid receives the grid together with its empty-state label.
        Me.dgvPorEnd = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(Me.dgvPorEnd, "pe_resumen_end_liberacion")
        Me.lblPorEndVacio = CrearLabelVacio("Sin datos por tipo END.")
        Me._tabPorEnd = CrearTabConGrid("Por END", Me.dgvPorEnd, Me.lblPorEndVacio)
        Me.tabPrincipal.TabPages.Add(Me._tabPorEnd)

        Me._tabRemesas = CrearTabRemesas()
        Me.tabPrincipal.TabPages.Add(Me._tabRemesas)

        ' dgvCombinaciones and lblCombinacionesVacio are created here because
        ' CrearTabReglasPorcentaje reads both.
        Me.dgvCombinaciones = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(Me.dgvCombinaciones, "pe_informe_areas")
        Me.lblCombinacionesVacio = CrearLabelVacio("Sin reglas de % END en el alcance actual.")
        Me._tabCombinaciones = CrearTabReglasPorcentaje()
        Me.tabPrincipal.TabPages.Add(Me._tabCombinaciones)

        ' The detail grid is bound to the bsDetalle binding source rather than to a table
        ' directly, and it runs OnDetalleDataBindingComplete after each binding.
        Me.dgvDetalle = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(Me.dgvDetalle, "pe_detalle_liberacion")
        Me.dgvDetalle.DataSource = Me.bsDetalle
        AddHandler Me.dgvDetalle.DataBindingComplete, AddressOf Me.OnDetalleDataBindingComplete
        Me.lblDetalleVacio = CrearLabelVacio("Sin detalle union x END.")
        Me._tabDetalle = CrearTabConGrid("Detalle (filtros)", Me.dgvDetalle, Me.lblDetalleVacio)
        Me.tabPrincipal.TabPages.Add(Me._tabDetalle)

        ' The grid, the empty label and the checkbox are all created before CrearTabSinRegla,
        ' which only places them.
        Me.dgvSinRegla = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(Me.dgvSinRegla, "pe_informe_sin_regla")
        Me.lblSinReglaVacio = CrearLabelVacio("Pulse esta pestana para cargar uniones sin combinacion de % END.")

        ' Unchecked at start, so the no-rule view begins in the grouped mode that the checkbox
        ' text describes.
        Me.chkSinReglaDetalle = New CheckBox() With {
            .Text = "Detalle por union (desmarcado = agrupado por Esp / TU / Zona / Ø / Mat)",
            .AutoSize = True,
            .Dock = DockStyle.Top,
            .Padding = New Padding(8, 6, 0, 4)
        }
        AddHandler Me.chkSinReglaDetalle.CheckedChanged, AddressOf Me.OnSinReglaDetalleChanged

        Me._tabSinRegla = CrearTabSinRegla()
        Me.tabPrincipal.TabPages.Add(Me._tabSinRegla)
        ' The tab-change handler is attached only after every page is added, so adding pages
        ' during construction does not reach it.
        AddHandler Me.tabPrincipal.SelectedIndexChanged, AddressOf Me.OnTabPrincipalChanged

        ' WinForms docks controls in reverse order of addition. The fill tab control, added first,
        ' is laid out last and takes the space left over. The top strips, added last to first,
        ' stack from the top down: status, warning, breadcrumb, KPIs, filters.
        Me.Controls.Add(Me.tabPrincipal)
        Me.Controls.Add(Me.pnlFiltrosDashboard)
        Me.Controls.Add(Me.pnlKpi)
        Me.Controls.Add(Me.lblRuta)
        Me.Controls.Add(Me.lblAvisoSinRegla)
        Me.Controls.Add(Me.lblEstado)
    End Sub

    ''' <summary>
    ''' A centred grey message docked Fill, meant to share a container with a grid and occupy the
    ''' same area.
    ''' </summary>
    Private Shared Function CrearLabelVacio(texto As String) As Label
        Return New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .ForeColor = Color.Gray,
            .Text = texto
        }
    End Function

    ''' <summary>
    ''' Lays out the END analysis page in three rows: mode and navigation controls (30 px), the
    ''' focus/rest split (280 px) and the per-dimension tabs (the rest). At start only a loading
    ''' label covering all three rows is visible.
    ''' </summary>
    Private Function CrearTabAnalisis() As TabPage
        Dim tab As New TabPage("Analisis END")

        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(4)
        }
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 280.0F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Fila 0: controles Ejecucion | Prevision y navegacion
        Dim flpModo As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .AutoScroll = True
        }
        ' Both radios sit in the same flow panel, so they are mutually exclusive, with the
        ' forecast mode checked by default. The handlers are attached after Checked is set, so the
        ' initial state does not fire them. Each later switch raises CheckedChanged on both
        ' radios.
        Me.rdoAnalisisEjecucion = New RadioButton() With {.Text = "Ejecucion (producido)", .AutoSize = True, .Checked = False, .Margin = New Padding(0, 5, 8, 0)}
        Me.rdoAnalisisPrevision = New RadioButton() With {.Text = "Prevision obra (UT/Rx fiel)", .AutoSize = True, .Checked = True, .Margin = New Padding(0, 5, 16, 0)}
        AddHandler Me.rdoAnalisisEjecucion.CheckedChanged, AddressOf Me.OnAnalisisModoChanged
        AddHandler Me.rdoAnalisisPrevision.CheckedChanged, AddressOf Me.OnAnalisisModoChanged
        ' The breadcrumb for the analysis drill; its right margin and the checkbox's left margin
        ' both use EmpleadosEnGrafico as a pixel value.
        Me.lblAnalisisRuta = New Label() With {
            .AutoSize = True,
            .Margin = New Padding(0, 6, EmpleadosEnGrafico, 0),
            .Font = New System.Drawing.Font(Me.Font.FontFamily, Me.Font.Size, System.Drawing.FontStyle.Bold),
            .ForeColor = Color.FromArgb(40, 70, 120),
            .Text = "Proyecto — doble clic en fila/columna END para profundizar (zoom)"
        }
        Me.btAnalisisReset = New Button() With {.Text = "Proyecto", .Width = 72, .Height = 26, .Margin = New Padding(4, 0, 0, 0)}
        Me.btAnalisisAtras = New Button() With {.Text = "Atras", .Width = 58, .Height = 26, .Margin = New Padding(4, 0, 0, 0)}
        ' Checked by default, and its handler is attached afterwards, so building the control does
        ' not toggle the complement view.
        Me.chkAnalisisComplemento = New CheckBox() With {
            .Text = "Ver resto (complemento)",
            .AutoSize = True,
            .Checked = True,
            .Margin = New Padding(EmpleadosEnGrafico, 6, 0, 0)
        }
        AddHandler Me.btAnalisisReset.Click, AddressOf Me.OnAnalisisReset
        AddHandler Me.btAnalisisAtras.Click, AddressOf Me.OnAnalisisAtras
        AddHandler Me.chkAnalisisComplemento.CheckedChanged, AddressOf Me.OnAnalisisToggleComplemento
        flpModo.Controls.Add(Me.rdoAnalisisEjecucion)
        flpModo.Controls.Add(Me.rdoAnalisisPrevision)
        flpModo.Controls.Add(Me.lblAnalisisRuta)
        flpModo.Controls.Add(Me.btAnalisisReset)
        flpModo.Controls.Add(Me.btAnalisisAtras)
        flpModo.Controls.Add(Me.chkAnalisisComplemento)

        ' Fila 1: drill en SplitContainer con subtitulos "Foco" / "Resto"
        Me.splitAnalisisResumen = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .SplitterDistance = 520
        }
        Dim lblFoco As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 18,
            .Text = "FOCO (lo seleccionado)",
            .ForeColor = Color.SteelBlue
        }
        Dim lblResto As New Label() With {
            .Dock = DockStyle.Top,
            .Height = 18,
            .Text = "RESTO del alcance (complemento)",
            .ForeColor = Color.DarkOrange
        }
        ' The focus and rest grids share the same layout key and the same double-click handler, so
        ' a drill can start from either side.
        Me.dgvAnalisisResumen = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(Me.dgvAnalisisResumen, "pe_resumen_ambito_detalle")
        Me.dgvAnalisisResumen.Dock = DockStyle.Fill
        AddHandler Me.dgvAnalisisResumen.CellDoubleClick, AddressOf Me.OnAnalisisResumenDoubleClick

        Me.dgvAnalisisComplemento = New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(Me.dgvAnalisisComplemento, "pe_resumen_ambito_detalle")
        Me.dgvAnalisisComplemento.Dock = DockStyle.Fill
        AddHandler Me.dgvAnalisisComplemento.CellDoubleClick, AddressOf Me.OnAnalisisResumenDoubleClick

        ' In each split panel the grid is added before its caption label, so the label docks on
        ' top and the grid fills the rest. With vertical orientation, focus sits on the left and
        ' rest on the right, split at 520 px.
        Me.splitAnalisisResumen.Panel1.Controls.Add(Me.dgvAnalisisResumen)
        Me.splitAnalisisResumen.Panel1.Controls.Add(lblFoco)
        Me.splitAnalisisResumen.Panel2.Controls.Add(Me.dgvAnalisisComplemento)
        Me.splitAnalisisResumen.Panel2.Controls.Add(lblResto)

        ' Fila 2: pestañas por DIMENSION con un grid cada una
        Me.tabAnalisisDim = New TabControl() With {.Dock = DockStyle.Fill}
        ' Eight dimension grids, each on its own sub-tab; they pass Nothing as the empty label, so
        ' these tabs have no empty-state message.
        Me.dgvAnalisisUnidad = CrearGridAnalisisDimension()
        Me.dgvAnalisisTecnico = CrearGridAnalisisDimension()
        Me.dgvAnalisisZona = CrearGridAnalisisDimension()
        Me.dgvAnalisisCircuito = CrearGridAnalisisDimension()
        Me.dgvAnalisisEsp = CrearGridAnalisisDimension()
        Me.dgvAnalisisTu = CrearGridAnalisisDimension()
        Me.dgvAnalisisEnd = CrearGridAnalisisDimension()
        Me.dgvAnalisisCt = CrearGridAnalisisDimension()
        Me.tabAnalisisDim.TabPages.Add(CrearTabConGrid("Unidad", Me.dgvAnalisisUnidad, Nothing))
        Me.tabAnalisisDim.TabPages.Add(CrearTabConGrid("Tecnico", Me.dgvAnalisisTecnico, Nothing))
        Me.tabAnalisisDim.TabPages.Add(CrearTabConGrid("Zona", Me.dgvAnalisisZona, Nothing))
        Me.tabAnalisisDim.TabPages.Add(CrearTabConGrid("Circuito", Me.dgvAnalisisCircuito, Nothing))
        Me.tabAnalisisDim.TabPages.Add(CrearTabConGrid("Esp.", Me.dgvAnalisisEsp, Nothing))
        Me.tabAnalisisDim.TabPages.Add(CrearTabConGrid("TU", Me.dgvAnalisisTu, Nothing))
        Me.tabAnalisisDim.TabPages.Add(CrearTabConGrid("END", Me.dgvAnalisisEnd, Nothing))
        Me.tabAnalisisDim.TabPages.Add(CrearTabConGrid("Campo/Taller", Me.dgvAnalisisCt, Nothing))

        ' The loading message shown over the analysis tab at start.
        Me.lblAnalisisVacio = CrearLabelVacio("Cargando analisis END (uniones x END en memoria)...")
        Me.lblAnalisisVacio.Dock = DockStyle.Fill

        tlp.Controls.Add(flpModo, 0, 0)
        tlp.Controls.Add(Me.splitAnalisisResumen, 0, 1)
        tlp.Controls.Add(Me.tabAnalisisDim, 0, 2)
        ' Placed at cell (0,0) and spanning all three rows, so it can cover the whole tab while
        ' the other three rows start hidden.
        tlp.Controls.Add(Me.lblAnalisisVacio, 0, 0)
        Me.lblAnalisisVacio.Visible = True
        tlp.SetColumnSpan(Me.lblAnalisisVacio, 1)
        tlp.SetRowSpan(Me.lblAnalisisVacio, 3)
        Me.splitAnalisisResumen.Visible = False
        Me.tabAnalisisDim.Visible = False
        flpModo.Visible = False

        tab.Controls.Add(tlp)
        Return tab
    End Function

    ''' <summary>
    ''' Every dimension grid uses the "pe_analisis_dimension" layout and sends double-clicks to
    ''' OnAnalisisDimensionDoubleClick.
    ''' </summary>
    Private Function CrearGridAnalisisDimension() As DataGridView
        Dim dgv As New DataGridView()
        PorcentajeEndGridEstilo.PrepararGrid(dgv, "pe_analisis_dimension")
        AddHandler dgv.CellDoubleClick, AddressOf Me.OnAnalisisDimensionDoubleClick
        Return dgv
    End Function

    ''' <summary>
    ''' Expects dgvSinRegla to exist already, since it sets its Dock without a check. The grid is
    ''' added first and the checkbox last, so the checkbox docks at the top and the grid and empty
    ''' label fill the space below it.
    ''' </summary>
    Private Function CrearTabSinRegla() As TabPage
        Dim tab As New TabPage("Sin combinacion")
        Dim pnl As New Panel() With {.Dock = DockStyle.Fill}
        Me.dgvSinRegla.Dock = DockStyle.Fill
        pnl.Controls.Add(Me.dgvSinRegla)
        ' The label and checkbox are added only when they exist; without them the page shows just
        ' the grid.
        If Me.lblSinReglaVacio IsNot Nothing Then
            pnl.Controls.Add(Me.lblSinReglaVacio)
        End If
        If Me.chkSinReglaDetalle IsNot Nothing Then
            pnl.Controls.Add(Me.chkSinReglaDetalle)
        End If
        tab.Controls.Add(pnl)
        Return tab
    End Function

    ''' <summary>
    ''' Pestaña Reglas %: catalogo rapido + conteos bajo demanda + uniones por regla.
    ''' </summary>
    Private Function CrearTabReglasPorcentaje() As TabPage

        Dim tab As New TabPage("Reglas %")

        ' Horizontal orientation stacks the panels: the rules catalog goes on top with its
        ' splitter at 300 px, and the selected rule's joints go below.
        Me.splitReglas = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .SplitterDistance = 300
        }

        Dim pnlBarraReglas As New Panel() With {.Dock = DockStyle.Top, .Height = 36}
        ' Starts disabled, so counts cannot be requested from this button as the page is built.
        Me.btCalcularMetricasReglas = New Button() With {
            .Text = "Calcular conteos",
            .AutoSize = True,
            .Location = New Point(8, 6),
            .Enabled = False
        }
        ' Placed at a fixed x of 148 px so it sits to the right of the auto-sized button inside
        ' the 36 px bar.
        Me.lblHintReglas = New Label() With {
            .Text = "Catalogo al instante. Doble clic = uniones de la regla. " &
                    "«Calcular conteos» = metricas (una pasada por tipo END).",
            .AutoSize = True,
            .Location = New Point(148, 10),
            .ForeColor = Color.DimGray
        }
        pnlBarraReglas.Controls.Add(Me.btCalcularMetricasReglas)
        pnlBarraReglas.Controls.Add(Me.lblHintReglas)
        AddHandler Me.btCalcularMetricasReglas.Click, AddressOf Me.OnCalcularMetricasReglasClick

        Dim pnlGridReglas As New Panel() With {.Dock = DockStyle.Fill}
        Me.dgvCombinaciones.Dock = DockStyle.Fill
        pnlGridReglas.Controls.Add(Me.dgvCombinaciones)
        pnlGridReglas.Controls.Add(Me.lblCombinacionesVacio)
        AddHandler Me.dgvCombinaciones.CellDoubleClick, AddressOf Me.OnCombinacionesCellDoubleClick

        ' The grid panel is added before the button bar, so the bar docks at the top of the upper
        ' pane and the grid fills the rest.
        Me.splitReglas.Panel1.Controls.Add(pnlGridReglas)
        Me.splitReglas.Panel1.Controls.Add(pnlBarraReglas)

        ' Panel inferior: uniones de la regla seleccionada (alcance + dimensiones vigentes)
        Me.dgvUnionesRegla = New DataGridView()
        ' Uses the same layout key as the detail grid, so rule joints show in the same column
        ' layout as the filtered detail.
        PorcentajeEndGridEstilo.PrepararGrid(Me.dgvUnionesRegla, "pe_detalle_liberacion")
        Me.lblUnionesReglaVacio = CrearLabelVacio(
            "Doble clic en una regla para ver sus uniones en el alcance actual.")

        Dim pnlBottom As New Panel() With {.Dock = DockStyle.Fill}
        Me.dgvUnionesRegla.Dock = DockStyle.Fill
        pnlBottom.Controls.Add(Me.dgvUnionesRegla)
        pnlBottom.Controls.Add(Me.lblUnionesReglaVacio)

        Me.splitReglas.Panel2.Controls.Add(pnlBottom)

        tab.Controls.Add(Me.splitReglas)
        Return tab
    End Function

    ''' <summary>
    ''' Stacks the totals strip above the spool grid, and subscribes to every grid or strip event
    ''' that can move columns so that the total boxes get repositioned.
    ''' </summary>
    Private Function CrearTabSpool() As TabPage

        Dim tab As New TabPage("Spool")
        Dim pnl As New Panel() With {.Dock = DockStyle.Fill}

        ' A 23 px totals strip, hidden until ActualizarTotalesSpool finds totals to show.
        Me.pnlSpoolTotales = New Panel() With {
            .Dock = DockStyle.Top,
            .Height = 23,
            .BackColor = Color.FromArgb(245, 245, 245),
            .Visible = False
        }
        Me.dgvAnalisisSpool.Dock = DockStyle.Fill
        Me.dgvAnalisisSpool.Visible = True
        Me.lblAnalisisSpoolVacio.Dock = DockStyle.Fill

        pnl.Controls.Add(Me.dgvAnalisisSpool)
        pnl.Controls.Add(Me.lblAnalisisSpoolVacio)
        pnl.Controls.Add(Me.pnlSpoolTotales)
        ' The grid and the empty label are both docked Fill. Bringing the grid to the front draws
        ' it over the label and makes it the last control docked, so it fills what the totals
        ' strip leaves.
        Me.dgvAnalisisSpool.BringToFront()
        ' Scrolling, column width changes, resizes and layout passes on the grid, and resizes of
        ' the strip, all route to PosicionarTextBoxesTotalesSpool, so the total boxes stay lined
        ' up under their columns.
        AddHandler Me.dgvAnalisisSpool.Scroll, AddressOf Me.OnSpoolGridLayoutChanged
        AddHandler Me.dgvAnalisisSpool.ColumnWidthChanged, AddressOf Me.OnSpoolGridLayoutChanged
        AddHandler Me.dgvAnalisisSpool.ColumnDisplayIndexChanged, AddressOf Me.OnSpoolGridColumnStateChanged
        AddHandler Me.dgvAnalisisSpool.ColumnStateChanged, AddressOf Me.OnSpoolGridColumnStateChanged
        AddHandler Me.dgvAnalisisSpool.Resize, AddressOf Me.OnSpoolGridLayoutChanged
        AddHandler Me.dgvAnalisisSpool.Layout, AddressOf Me.OnSpoolGridLayoutChanged
        AddHandler Me.pnlSpoolTotales.Resize, AddressOf Me.OnSpoolGridLayoutChanged
        tab.Controls.Add(pnl)
        Return tab

    End Function

    ''' <summary>
    ''' Only repositions the existing total boxes; it does not rebuild them.
    ''' </summary>
    Private Sub OnSpoolGridLayoutChanged(sender As Object, e As EventArgs)
        Me.PosicionarTextBoxesTotalesSpool()
    End Sub

    ''' <summary>
    ''' Column reorders and state changes such as visibility also only reposition the boxes.
    ''' </summary>
    Private Sub OnSpoolGridColumnStateChanged(sender As Object, e As EventArgs)
        Me.PosicionarTextBoxesTotalesSpool()
    End Sub

    ''' <summary>
    ''' Rebuilds the pending-total boxes for the spool grid from dtGrid and the END codes in
    ''' codEnds. It hides the strip when there is nothing to show, otherwise shows it and lines the
    ''' boxes up with the grid columns.
    ''' </summary>
    Private Sub ActualizarTotalesSpool(dtGrid As DataTable, codEnds As IList(Of String))

        ' Guards a call made before ConstruirUi has created the strip.
        If Me.pnlSpoolTotales Is Nothing Then
            Return
        End If

        ' Layout is suspended while boxes are removed and created, so the strip is laid out once
        ' on resume instead of after each change.
        Me.pnlSpoolTotales.SuspendLayout()
        Try
            ' Old boxes are removed from the panel and from _txtTotalesSpool, so nothing left over
            ' from a previous set of END codes remains.
            Funciones.LimpiarYLiberarControles(Me.pnlSpoolTotales)
            Me._txtTotalesSpool.Clear()

            Dim totales As List(Of PorcentajeEndSpoolAnalisisGrid.TotalPendienteEndSpool) =
                PorcentajeEndSpoolAnalisisGrid.CalcularTotalesPendientesSpool(dtGrid, codEnds)
            ' A null or empty result hides the strip. The Finally block still resumes layout, but
            ' the final repositioning call is skipped.
            If totales Is Nothing OrElse totales.Count = 0 Then
                Me.pnlSpoolTotales.Visible = False
                Return
            End If

            ' Two boxes per END code: one keyed to the remittance ratio column (True) holding
            ' PendienteRemesa, and one keyed to the test ratio column (False) holding
            ' PendienteEnsayo. For example, three END codes produce six boxes.
            For Each tot As PorcentajeEndSpoolAnalisisGrid.TotalPendienteEndSpool In totales
                Me.CrearTextBoxPendienteSpool(
                    PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(tot.CodEnd, True),
                    tot.PendienteRemesa, True)
                Me.CrearTextBoxPendienteSpool(
                    PorcentajeEndSpoolAnalisisGrid.ClaveColumnaRatioSpool(tot.CodEnd, False),
                    tot.PendienteEnsayo, False)
            Next tot

            Me.pnlSpoolTotales.Visible = True

        Finally
            ' Resumes layout on every path, including the early return for empty totals.
            Me.pnlSpoolTotales.ResumeLayout()
        End Try

        ' Runs after layout resumes, so the boxes are placed against the grid's current column
        ' positions.
        Me.PosicionarTextBoxesTotalesSpool()

    End Sub

End Class
