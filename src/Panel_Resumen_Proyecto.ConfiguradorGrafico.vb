' Builds the chart-settings side panel, a 16-row label-plus-control grid, and keeps it in step
' with the shared `_opcionesGrafico` and `_filtros` state. A user edit goes through
' `OnOpcionGraficoChanged`, which copies every control into that state, re-decides which controls
' apply, then calls `ActualizarGrafico` and `GuardarConfiguracionUsuario`. The opposite direction,
' state to controls, runs in `SincronizarControlesOpcionesGrafico` while `_suprimirEventosGrafico`
' is set, so pushing values does not loop back through the handler. Visibility depends on
' `EsContextoProduccion` and on whether a pie type is chosen: production contexts get separate
' inch and kg series types, and other contexts get one global type. The remaining helpers fill the
' type combos, set axis titles, export PNGs and return the palette colours.
Imports System.Globalization
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing.Drawing2D

Partial Public Class Panel_Resumen_Proyecto
    Inherits System.Windows.Forms.Form

#Region "Estado"

    ' Controles extendidos de configuración de gráficos

#End Region

#Region "Configurador de gráfico"

    ''' <summary>
    ''' Creates every configuration control, stores it in the form's fields, lays it out and wires
    ''' its events. Event handlers are attached only at the very end, so the initial
    ''' `SelectedIndex`, `Text` and `Checked` values set here do not trigger a redraw or a save.
    ''' </summary>
    Private Function CrearPanelConfiguradorGrafico() As Panel
        Dim pnl As New Panel With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4, 2, 4, 2),
            .BackColor = Color.FromArgb(248, 250, 253)
        }

        Dim gb As New GroupBox With {
            .Text = "Configuración gráfico",
            .Dock = DockStyle.Fill,
            .Font = FuenteGridNegrita,
            .Padding = New Padding(8, 6, 8, 8)
        }

        ' Un TableLayoutPanel 2 columnas (etiqueta + control) escala bien en
        ' cualquier ancho y permite añadir controles sin recolocarlos a mano.
        Dim tlp As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 16,
            .Padding = New Padding(0)
        }
        ' The first column is a fixed 88 px for labels, and the second takes all the remaining
        ' width. Fifteen 26 px rows hold the settings and a final 32 px row holds the two buttons,
        ' giving 16 rows, which matches `RowCount`.
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 88))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        For i As Integer = 0 To 14
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        Next
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32)) ' fila de botones

        Dim fila As Integer

        ' ── Fila 0: Tipo de gráfico (global) ────────────────────────────────
        lblTipoGrafico = EtiquetaConfig("Tipo:")
        cbTipoGrafico = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' Only this global combo offers "Circular" (Pie). The inch and kg combos below leave it
        ' out.
        RellenarItemsTipoGrafico(cbTipoGrafico, incluirCircular:=True)
        cbTipoGrafico.SelectedIndex = 0
        ' ── Fila 1 (solo producción semanal/proyecto): Tipo pulgadas ───────
        lblTipoPulgadas = EtiquetaConfig("Tipo pulg.:")
        cbTipoGraficoPulgadas = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        RellenarItemsTipoGrafico(cbTipoGraficoPulgadas, incluirCircular:=False)
        cbTipoGraficoPulgadas.SelectedIndex = 0

        ' ── Fila 2: Tipo kg ──────────────────────────────────────────────────
        lblTipoKg = EtiquetaConfig("Tipo kg:")
        cbTipoGraficoKg = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        RellenarItemsTipoGrafico(cbTipoGraficoKg, incluirCircular:=False)
        ' The kg series defaults to a line. If `Line` were missing from the list,
        ' `SeleccionarTipoEnCombo` would fall back to the first item.
        SeleccionarTipoEnCombo(cbTipoGraficoKg, DataVisualization.Charting.SeriesChartType.Line)

        ' ── Fila 3: Etiqueta eje pulgadas ───────────────────────────────────
        lblTituloEjePulgadas = EtiquetaConfig("Eje pulg.:")
        txtTituloEjePulgadas = New TextBox With {
            .Dock = DockStyle.Fill,
            .Text = "Pulgadas"
        }

        ' ── Fila 4: Etiqueta eje kg ──────────────────────────────────────────
        lblTituloEjeKg = EtiquetaConfig("Eje kg:")
        txtTituloEjeKg = New TextBox With {
            .Dock = DockStyle.Fill,
            .Text = "Kg soportes"
        }

        ' ── Fila: Estilo / Paleta ────────────────────────────────────────────
        cbEstiloGrafico = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' The item order matters: `LeerOpcionesGraficoDesdeUi` casts the selected index straight
        ' to `PaletaGraficoResumen`, and `SincronizarControlesOpcionesGrafico` casts back the
        ' other way.
        cbEstiloGrafico.Items.AddRange(New Object() {
            "Estándar", "Corporativo", "Pastel", "Contraste", "Tierra"})
        cbEstiloGrafico.SelectedIndex = 0

        ' ── Fila: Granularidad / Periodo ────────────────────────────────────
        lblGranularidadGrafico = EtiquetaConfig("Periodo:")
        cbGranularidadGrafico = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' The selected index is cast to `ResumenProyectoConsultas.GranularidadGrafico`, so these
        ' three items must stay in that enum's order. Index 1, "Semana", is the default.
        cbGranularidadGrafico.Items.AddRange(New Object() {"Día", "Semana", "Mes"})
        cbGranularidadGrafico.SelectedIndex = 1

        lblModoComparacion = EtiquetaConfig("Comparar:")
        cbModoComparacion = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }
        ' The five entries map by index to `ResumenProyectoConsultas.ModoComparacionPeriodo`.
        ' Index 1, "Auto", is the default.
        cbModoComparacion.Items.AddRange(New Object() {
            "Sin comparación",
            "Auto (según resumen)",
            "Hoy vs ayer",
            "Semana vs sem. anterior",
            "Mes vs mes anterior"
        })
        cbModoComparacion.SelectedIndex = 1

        ' ── Fila: Medida circular (solo contexto producción) ─────────────────
        lblMedidaCircular = EtiquetaConfig("Medida circular:")
        ' This combo starts empty. `RellenarComboMedidaCircular` fills it from the current table
        ' labels only when a pie is shown outside production.
        cbMedidaCircular = New ComboBox With {
            .Dock = DockStyle.Fill,
            .DropDownStyle = ComboBoxStyle.DropDownList
        }

        ' ── Toggles ──────────────────────────────────────────────────────────
        chkLeyendaGrafico = CheckBoxConfig("Leyenda", marcado:=True)
        chkEtiquetasGrafico = CheckBoxConfig("Etiquetas de valor", marcado:=False)
        chk3DGrafico = CheckBoxConfig("Efecto 3D", marcado:=False)
        chkCuadriculaGrafico = CheckBoxConfig("Cuadrícula", marcado:=True)
        chkEjeSecundarioGrafico = CheckBoxConfig("Eje kg (secundario)", marcado:=True)

        ' ── Ángulo de etiquetas X ────────────────────────────────────────────
        numAnguloXGrafico = New NumericUpDown With {
            .Dock = DockStyle.Left,
            .Width = 60,
            .Minimum = -90,
            .Maximum = 90,
            .Value = -35,
            .Increment = 5
        }

        Dim btnRestablecer As New Button With {
            .Text = "Restablecer",
            .Dock = DockStyle.Fill,
            .Height = 28
        }
        Dim btnExportar As New Button With {
            .Text = "Exportar PNG…",
            .Dock = DockStyle.Fill,
            .Height = 28
        }

        ' Rows are assigned in order, and `fila` ends at 15, the button row. Check-box rows span
        ' both columns because they carry their own text and need no label.
        fila = 0
        tlp.Controls.Add(lblTipoGrafico, 0, fila) : tlp.Controls.Add(cbTipoGrafico, 1, fila) : fila += 1
        tlp.Controls.Add(lblTipoPulgadas, 0, fila) : tlp.Controls.Add(cbTipoGraficoPulgadas, 1, fila) : fila += 1
        tlp.Controls.Add(lblTipoKg, 0, fila) : tlp.Controls.Add(cbTipoGraficoKg, 1, fila) : fila += 1
        tlp.Controls.Add(lblTituloEjePulgadas, 0, fila) : tlp.Controls.Add(txtTituloEjePulgadas, 1, fila) : fila += 1
        tlp.Controls.Add(lblTituloEjeKg, 0, fila) : tlp.Controls.Add(txtTituloEjeKg, 1, fila) : fila += 1
        tlp.Controls.Add(EtiquetaConfig("Estilo:"), 0, fila) : tlp.Controls.Add(cbEstiloGrafico, 1, fila) : fila += 1
        tlp.Controls.Add(lblGranularidadGrafico, 0, fila) : tlp.Controls.Add(cbGranularidadGrafico, 1, fila) : fila += 1
        tlp.Controls.Add(lblModoComparacion, 0, fila) : tlp.Controls.Add(cbModoComparacion, 1, fila) : fila += 1
        tlp.Controls.Add(lblMedidaCircular, 0, fila) : tlp.Controls.Add(cbMedidaCircular, 1, fila) : fila += 1
        tlp.Controls.Add(chkLeyendaGrafico, 0, fila) : tlp.SetColumnSpan(chkLeyendaGrafico, 2) : fila += 1
        tlp.Controls.Add(chkEtiquetasGrafico, 0, fila) : tlp.SetColumnSpan(chkEtiquetasGrafico, 2) : fila += 1
        tlp.Controls.Add(chk3DGrafico, 0, fila) : tlp.SetColumnSpan(chk3DGrafico, 2) : fila += 1
        tlp.Controls.Add(chkCuadriculaGrafico, 0, fila) : tlp.SetColumnSpan(chkCuadriculaGrafico, 2) : fila += 1
        tlp.Controls.Add(chkEjeSecundarioGrafico, 0, fila) : tlp.SetColumnSpan(chkEjeSecundarioGrafico, 2) : fila += 1
        tlp.Controls.Add(EtiquetaConfig("Rotación X:"), 0, fila) : tlp.Controls.Add(numAnguloXGrafico, 1, fila) : fila += 1
        tlp.Controls.Add(btnRestablecer, 0, fila) : tlp.Controls.Add(btnExportar, 1, fila)

        AddHandler cbTipoGrafico.SelectedIndexChanged, AddressOf OnOpcionGraficoChanged
        AddHandler cbTipoGraficoPulgadas.SelectedIndexChanged, AddressOf OnOpcionGraficoChanged
        AddHandler cbTipoGraficoKg.SelectedIndexChanged, AddressOf OnOpcionGraficoChanged
        AddHandler txtTituloEjePulgadas.TextChanged, AddressOf OnOpcionGraficoChanged
        AddHandler txtTituloEjeKg.TextChanged, AddressOf OnOpcionGraficoChanged
        AddHandler cbEstiloGrafico.SelectedIndexChanged, AddressOf OnOpcionGraficoChanged
        AddHandler cbGranularidadGrafico.SelectedIndexChanged, AddressOf OnOpcionGraficoChanged
        AddHandler cbModoComparacion.SelectedIndexChanged, AddressOf OnOpcionGraficoChanged
        AddHandler cbMedidaCircular.SelectedIndexChanged, AddressOf OnOpcionGraficoChanged
        AddHandler chkLeyendaGrafico.CheckedChanged, AddressOf OnOpcionGraficoChanged
        AddHandler chkEtiquetasGrafico.CheckedChanged, AddressOf OnOpcionGraficoChanged
        AddHandler chk3DGrafico.CheckedChanged, AddressOf OnOpcionGraficoChanged
        AddHandler chkCuadriculaGrafico.CheckedChanged, AddressOf OnOpcionGraficoChanged
        AddHandler chkEjeSecundarioGrafico.CheckedChanged, AddressOf OnOpcionGraficoChanged
        AddHandler numAnguloXGrafico.ValueChanged, AddressOf OnOpcionGraficoChanged

        ' Reset and export are wired to their own handlers, not to `OnOpcionGraficoChanged`.
        AddHandler btnRestablecer.Click, AddressOf RestablecerOpcionesGrafico
        AddHandler btnExportar.Click, AddressOf ExportarGraficoPng

        gb.Controls.Add(tlp)
        pnl.Controls.Add(gb)
        Return pnl
    End Function

    ''' <summary>
    ''' Shared so it can be used while controls are still being built. Docking fill with middle-left
    ''' alignment keeps labels vertically centred in their fixed-height row.
    ''' </summary>
    Private Shared Function EtiquetaConfig(texto As String) As Label
        Return New Label With {
            .Text = texto,
            .AutoSize = False,
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = FuenteGridNormal
        }
    End Function

    Private Shared Function CheckBoxConfig(texto As String, marcado As Boolean) As CheckBox
        Return New CheckBox With {
            .Text = texto,
            .Checked = marcado,
            .AutoSize = True,
            .Dock = DockStyle.Fill,
            .Font = FuenteGridNormal
        }
    End Function

    ''' <summary>
    ''' While `SincronizarControlesOpcionesGrafico` is writing values, this returns at once, so a
    ''' half-synchronised UI is never read back into the options. Otherwise the order is: read the
    ''' UI, then recompute visibility from the new options, then redraw, then persist.
    ''' </summary>
    Private Sub OnOpcionGraficoChanged(sender As Object, e As EventArgs)
        If _suprimirEventosGrafico Then Return
        LeerOpcionesGraficoDesdeUi()
        ActualizarControlesConfigGrafico()
        ActualizarGrafico()
        GuardarConfiguracionUsuario()
    End Sub

    ''' <summary>
    ''' Resets the options object, then pushes it to the controls with events suppressed, and only
    ''' then redraws and saves once. Without the suppression, every control change would trigger its
    ''' own redraw and save.
    ''' </summary>
    Private Sub RestablecerOpcionesGrafico(sender As Object, e As EventArgs)
        _opcionesGrafico.Restablecer()
        SincronizarControlesOpcionesGrafico()
        ActualizarControlesConfigGrafico()
        ActualizarGrafico()
        GuardarConfiguracionUsuario()
    End Sub

    Private Sub ExportarGraficoPng(sender As Object, e As EventArgs)
        Using dialogo As New SaveFileDialog()
            dialogo.Filter = "Imagen PNG (*.png)|*.png"
            ' The timestamp uses the invariant culture so the suggested name has the same digit
            ' format on any locale, e.g. "grafico_resumen_yyyyMMdd_HHmm.png" with the current
            ' values.
            Dim nombreBase As String = "grafico_resumen_" & DateTime.Now.ToString("yyyyMMdd_HHmm", CultureInfo.InvariantCulture)
            dialogo.FileName = nombreBase & ".png"
            If dialogo.ShowDialog(Me) <> DialogResult.OK Then Return

            GuardarGraficoPng(chartProd, dialogo.FileName)
            ' When the second chart is visible, it is saved next to the first file with "_B" added
            ' to the base name, e.g. "informe.png" also produces "informe_B.png" in the same
            ' folder.
            If panelChartB.Visible Then
                Dim ruta As String = Path.Combine(Path.GetDirectoryName(dialogo.FileName),
                                                  Path.GetFileNameWithoutExtension(dialogo.FileName) & "_B.png")
                GuardarGraficoPng(chartProdB, ruta)
                MessageBox.Show("Gráficos exportados:" & vbCrLf & dialogo.FileName & vbCrLf & ruta, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("Gráfico exportado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End Using
    End Sub

    ''' <summary>Guarda el gráfico en PNG; donde la librería no implementa SaveImage (Mono), se guarda el control tal como se ve.</summary>
    Private Shared Sub GuardarGraficoPng(ch As DataVisualization.Charting.Chart, ruta As String)
        ' Only `NotImplementedException` triggers the fallback. Any other error from `SaveImage`
        ' propagates to the caller.
        Try
            ch.SaveImage(ruta, DataVisualization.Charting.ChartImageFormat.Png)
        Catch ex As NotImplementedException
            ' The size is clamped to at least 1×1 because a `Bitmap` cannot be created with zero
            ' width or height, which a collapsed chart could report.
            Using bmp As New Bitmap(Math.Max(1, ch.Width), Math.Max(1, ch.Height))
                ch.DrawToBitmap(bmp, New Rectangle(Point.Empty, bmp.Size))
                bmp.Save(ruta, Imaging.ImageFormat.Png)
            End Using
        End Try
    End Sub

    ''' <summary>
    ''' Copies every control into `_opcionesGrafico`, plus granularity into `_filtros`. Type combos
    ''' are read only when something is selected, so an empty selection keeps the previous type.
    ''' </summary>
    Private Sub LeerOpcionesGraficoDesdeUi()
        If cbTipoGrafico.SelectedItem IsNot Nothing Then
            _opcionesGrafico.TipoGrafico = DirectCast(cbTipoGrafico.SelectedItem, ItemTipoGrafico).Tipo
        End If
        If cbTipoGraficoPulgadas.SelectedItem IsNot Nothing Then
            _opcionesGrafico.TipoGraficoPulgadas = DirectCast(cbTipoGraficoPulgadas.SelectedItem, ItemTipoGrafico).Tipo
        End If
        If cbTipoGraficoKg.SelectedItem IsNot Nothing Then
            _opcionesGrafico.TipoGraficoKg = DirectCast(cbTipoGraficoKg.SelectedItem, ItemTipoGrafico).Tipo
        End If
        ' A blank or whitespace-only title stores the default ("Pulgadas" or "Kg soportes") while
        ' the text box itself stays empty. Non-blank text is stored trimmed.
        _opcionesGrafico.TituloEjePulgadas = If(String.IsNullOrWhiteSpace(txtTituloEjePulgadas.Text), "Pulgadas", txtTituloEjePulgadas.Text.Trim())
        _opcionesGrafico.TituloEjeKg = If(String.IsNullOrWhiteSpace(txtTituloEjeKg.Text), "Kg soportes", txtTituloEjeKg.Text.Trim())
        ' `Math.Max(0, …)` turns "no selection" (−1) into the first palette, and likewise below
        ' for the pie measure index.
        _opcionesGrafico.Paleta = CType(Math.Max(0, cbEstiloGrafico.SelectedIndex), PaletaGraficoResumen)
        _opcionesGrafico.MostrarLeyenda = chkLeyendaGrafico.Checked
        _opcionesGrafico.MostrarEtiquetas = chkEtiquetasGrafico.Checked
        _opcionesGrafico.Efecto3D = chk3DGrafico.Checked
        _opcionesGrafico.MostrarCuadricula = chkCuadriculaGrafico.Checked
        _opcionesGrafico.EjeSecundarioKg = chkEjeSecundarioGrafico.Checked
        _opcionesGrafico.AnguloEtiquetasX = CInt(numAnguloXGrafico.Value)
        _opcionesGrafico.IndiceMedidaCircular = Math.Max(0, cbMedidaCircular.SelectedIndex)
        If cbGranularidadGrafico.SelectedIndex >= 0 Then
            ' Granularity is a query filter, not a drawing option, which is why it goes into
            ' `_filtros` rather than `_opcionesGrafico`.
            _filtros.Granularidad = CType(cbGranularidadGrafico.SelectedIndex, ResumenProyectoConsultas.GranularidadGrafico)
        End If
        If cbModoComparacion IsNot Nothing AndAlso cbModoComparacion.SelectedIndex >= 0 Then
            _opcionesGrafico.ModoComparacion = CType(cbModoComparacion.SelectedIndex, ResumenProyectoConsultas.ModoComparacionPeriodo)
        End If
    End Sub

    ''' <summary>
    ''' Writes the stored options into the controls with `_suprimirEventosGrafico` raised. The
    ''' `Finally` lowers the flag even if an assignment throws, so events are not left silenced for
    ''' good.
    ''' </summary>
    Private Sub SincronizarControlesOpcionesGrafico()
        _suprimirEventosGrafico = True
        Try
            SeleccionarTipoEnCombo(cbTipoGrafico, _opcionesGrafico.TipoGrafico)
            SeleccionarTipoEnCombo(cbTipoGraficoPulgadas, _opcionesGrafico.TipoGraficoPulgadas)
            SeleccionarTipoEnCombo(cbTipoGraficoKg, _opcionesGrafico.TipoGraficoKg)
            txtTituloEjePulgadas.Text = _opcionesGrafico.TituloEjePulgadas
            txtTituloEjeKg.Text = _opcionesGrafico.TituloEjeKg
            cbEstiloGrafico.SelectedIndex = CInt(_opcionesGrafico.Paleta)
            chkLeyendaGrafico.Checked = _opcionesGrafico.MostrarLeyenda
            chkEtiquetasGrafico.Checked = _opcionesGrafico.MostrarEtiquetas
            chk3DGrafico.Checked = _opcionesGrafico.Efecto3D
            chkCuadriculaGrafico.Checked = _opcionesGrafico.MostrarCuadricula
            chkEjeSecundarioGrafico.Checked = _opcionesGrafico.EjeSecundarioKg
            ' `NumericUpDown.Value` throws when set outside `Minimum` and `Maximum`, so the stored
            ' angle is clamped first: a saved 120 becomes 90, and a saved −100 becomes −90.
            numAnguloXGrafico.Value = Math.Max(numAnguloXGrafico.Minimum, Math.Min(numAnguloXGrafico.Maximum, CDec(_opcionesGrafico.AnguloEtiquetasX)))
            cbGranularidadGrafico.SelectedIndex = CInt(_filtros.Granularidad)
            If cbModoComparacion IsNot Nothing Then
                ' The index is clamped to the combo's range: a stored value of 7 with five items
                ' selects index 4.
                cbModoComparacion.SelectedIndex = Math.Max(0, Math.Min(cbModoComparacion.Items.Count - 1, CInt(_opcionesGrafico.ModoComparacion)))
            End If
        Finally
            _suprimirEventosGrafico = False
        End Try
    End Sub

    ''' <summary>
    ''' Decides which settings apply to the current context and chart type. Example: in `ProdSemana`
    ''' with inch type Column, `modoDual` is true, so the inch and kg combos show, the global one
    ''' hides, and the kg rows show only while the secondary-axis box is ticked.
    ''' </summary>
    Private Sub ActualizarControlesConfigGrafico()
        Dim produccion As Boolean = EsContextoProduccion()
        ' A pie counts if chosen in the global combo, or, in production only, as the inch type. In
        ' production, a global Pie also turns dual mode off and brings the global combo back.
        Dim tipoCircular As Boolean = _opcionesGrafico.TipoGrafico = DataVisualization.Charting.SeriesChartType.Pie OrElse
            (produccion AndAlso _opcionesGrafico.TipoGraficoPulgadas = DataVisualization.Charting.SeriesChartType.Pie)
        Dim modoDual As Boolean = produccion AndAlso Not tipoCircular
        ' Global: solo Kaizen/Proveedores. Modo dual: solo Producción semanal/proyecto.
        lblTipoGrafico.Visible = Not modoDual
        cbTipoGrafico.Visible = Not modoDual
        lblTipoPulgadas.Visible = modoDual
        cbTipoGraficoPulgadas.Visible = modoDual
        lblTipoKg.Visible = modoDual AndAlso _opcionesGrafico.EjeSecundarioKg
        cbTipoGraficoKg.Visible = modoDual AndAlso _opcionesGrafico.EjeSecundarioKg
        lblTituloEjePulgadas.Visible = modoDual
        txtTituloEjePulgadas.Visible = modoDual
        lblTituloEjeKg.Visible = modoDual AndAlso _opcionesGrafico.EjeSecundarioKg
        txtTituloEjeKg.Visible = modoDual AndAlso _opcionesGrafico.EjeSecundarioKg
        ' Granularity and the secondary-axis toggle stay visible but are disabled when they do not
        ' apply, whereas the type and title rows are hidden outright.
        lblGranularidadGrafico.Enabled = produccion AndAlso Not tipoCircular
        cbGranularidadGrafico.Enabled = produccion AndAlso Not tipoCircular
        lblMedidaCircular.Visible = tipoCircular AndAlso Not produccion
        cbMedidaCircular.Visible = tipoCircular AndAlso Not produccion
        chkEjeSecundarioGrafico.Enabled = produccion AndAlso Not tipoCircular
        lblModoComparacion.Enabled = ComparacionDisponibleParaContexto()
        cbModoComparacion.Enabled = ComparacionDisponibleParaContexto()
        ' The pie measure list is refilled only when it is actually shown, from the labels of the
        ' current table.
        If tipoCircular AndAlso Not produccion Then RellenarComboMedidaCircular()
    End Sub

    ''' <summary>
    ''' Every item is an `ItemTipoGrafico`, which `SeleccionarTipoEnCombo` and
    ''' `LeerOpcionesGraficoDesdeUi` rely on when they `DirectCast` items. Clearing first makes
    ''' repeated calls rebuild the list, not append to it.
    ''' </summary>
    Private Shared Sub RellenarItemsTipoGrafico(cb As ComboBox, incluirCircular As Boolean)
        If cb Is Nothing Then Return
        cb.Items.Clear()
        cb.Items.Add(New ItemTipoGrafico("Columnas", DataVisualization.Charting.SeriesChartType.Column, False))
        cb.Items.Add(New ItemTipoGrafico("Columnas apiladas", DataVisualization.Charting.SeriesChartType.StackedColumn, False))
        cb.Items.Add(New ItemTipoGrafico("Barras", DataVisualization.Charting.SeriesChartType.Bar, False))
        cb.Items.Add(New ItemTipoGrafico("Barras apiladas", DataVisualization.Charting.SeriesChartType.StackedBar, False))
        cb.Items.Add(New ItemTipoGrafico("Líneas", DataVisualization.Charting.SeriesChartType.Line, False))
        cb.Items.Add(New ItemTipoGrafico("Líneas suaves", DataVisualization.Charting.SeriesChartType.Spline, False))
        cb.Items.Add(New ItemTipoGrafico("Área", DataVisualization.Charting.SeriesChartType.Area, False))
        If incluirCircular Then cb.Items.Add(New ItemTipoGrafico("Circular", DataVisualization.Charting.SeriesChartType.Pie, False))
        If cb.Items.Count > 0 AndAlso cb.SelectedIndex < 0 Then cb.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Selects the first item whose `Tipo` matches. If none matches, it falls back to index 0
    ''' (Columnas): asking the inch combo, which has no Pie, for Pie selects Columnas.
    ''' </summary>
    Private Shared Sub SeleccionarTipoEnCombo(cb As ComboBox, tipo As DataVisualization.Charting.SeriesChartType)
        If cb Is Nothing OrElse cb.Items.Count = 0 Then Return
        For i As Integer = 0 To cb.Items.Count - 1
            If DirectCast(cb.Items(i), ItemTipoGrafico).Tipo = tipo Then
                cb.SelectedIndex = i
                Return
            End If
        Next
        cb.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Per-series types apply only in production, when the inch type is not Pie and the chart
    ''' actually contains a "Kg soportes" series.
    ''' </summary>
    Private Function UsarTiposDualesProduccion(ch As DataVisualization.Charting.Chart) As Boolean
        Return EsContextoProduccion() AndAlso
               _opcionesGrafico.TipoGraficoPulgadas <> DataVisualization.Charting.SeriesChartType.Pie AndAlso
               ch IsNot Nothing AndAlso ch.Series.IndexOf("Kg soportes") >= 0
    End Function

    ''' <summary>
    ''' Case-insensitive, so "kg soportes" also gets the kg type. Every other series name gets the
    ''' inch type.
    ''' </summary>
    Private Function TipoGraficoParaSerie(nombreSerie As String) As DataVisualization.Charting.SeriesChartType
        If String.Equals(nombreSerie, "Kg soportes", StringComparison.OrdinalIgnoreCase) Then
            Return _opcionesGrafico.TipoGraficoKg
        End If
        Return _opcionesGrafico.TipoGraficoPulgadas
    End Function

    ''' <summary>
    ''' Both Y titles are cleared first, so switching to a pie or to a non-production context leaves
    ''' no stale titles. Each early return below keeps them empty.
    ''' </summary>
    Private Sub AplicarTitulosEjes(ch As DataVisualization.Charting.Chart, area As DataVisualization.Charting.ChartArea)
        If area Is Nothing Then Return
        area.AxisY.Title = ""
        area.AxisY2.Title = ""
        If ch Is Nothing Then Return
        If _opcionesGrafico.TipoGrafico = DataVisualization.Charting.SeriesChartType.Pie Then Return
        If Not EsContextoProduccion() Then Return
        If _opcionesGrafico.TipoGraficoPulgadas = DataVisualization.Charting.SeriesChartType.Pie Then Return
        area.AxisY.Title = _opcionesGrafico.TituloEjePulgadas
        area.AxisY.TitleFont = FuenteGridNormal
        area.AxisY.TitleAlignment = StringAlignment.Center
        ' The kg title is set only when the secondary axis option is on, the kg series exists and
        ' `AxisY2` is explicitly `True`. An axis set to `Auto` gets no title.
        If _opcionesGrafico.EjeSecundarioKg AndAlso ch.Series.IndexOf("Kg soportes") >= 0 _
           AndAlso area.AxisY2.Enabled = DataVisualization.Charting.AxisEnabled.True Then
            area.AxisY2.Title = _opcionesGrafico.TituloEjeKg
            area.AxisY2.TitleFont = FuenteGridNormal
            area.AxisY2.TitleAlignment = StringAlignment.Center
        End If
    End Sub

    ''' <summary>
    ''' With no current labels, it returns without touching the list, so earlier items remain.
    ''' Otherwise it rebuilds the list and keeps the previous index when still in range, else
    ''' selects the first label: index 5 with only three labels becomes 0.
    ''' </summary>
    Private Sub RellenarComboMedidaCircular()
        If _etiquetasTablaActual Is Nothing OrElse _etiquetasTablaActual.Length = 0 Then Return
        Dim indice As Integer = cbMedidaCircular.SelectedIndex
        cbMedidaCircular.Items.Clear()
        cbMedidaCircular.Items.AddRange(_etiquetasTablaActual.Cast(Of Object)().ToArray())
        If indice >= 0 AndAlso indice < cbMedidaCircular.Items.Count Then
            cbMedidaCircular.SelectedIndex = indice
        ElseIf cbMedidaCircular.Items.Count > 0 Then
            cbMedidaCircular.SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' `Global` counts as production here along with the two production contexts, so it also gets
    ''' dual inch/kg types.
    ''' </summary>
    Private Function EsContextoProduccion() As Boolean
        Return _contextoGrafico = ContextoGraficoResumen.Global OrElse
               _contextoGrafico = ContextoGraficoResumen.ProdSemana OrElse
               _contextoGrafico = ContextoGraficoResumen.ProdProyecto
    End Function

    ''' <summary>
    ''' Each palette returns a new six-colour array. `Case Else` covers "Estándar" and any value
    ''' outside the named palettes.
    ''' </summary>
    Private Shared Function ObtenerPaletaColores(paleta As PaletaGraficoResumen) As Color()
        Select Case paleta
            Case PaletaGraficoResumen.Corporativo
                Return New Color() {
                    Color.FromArgb(0, 82, 147),
                    Color.FromArgb(0, 130, 180),
                    Color.FromArgb(100, 160, 200),
                    Color.FromArgb(60, 100, 140),
                    Color.FromArgb(140, 170, 200),
                    Color.FromArgb(30, 60, 100)}
            Case PaletaGraficoResumen.Pastel
                Return New Color() {
                    Color.FromArgb(174, 214, 241),
                    Color.FromArgb(250, 190, 150),
                    Color.FromArgb(180, 220, 180),
                    Color.FromArgb(230, 180, 180),
                    Color.FromArgb(210, 200, 230),
                    Color.FromArgb(240, 220, 160)}
            Case PaletaGraficoResumen.Contraste
                Return New Color() {
                    Color.FromArgb(220, 50, 50),
                    Color.FromArgb(30, 120, 220),
                    Color.FromArgb(40, 160, 60),
                    Color.FromArgb(240, 140, 20),
                    Color.FromArgb(120, 40, 160),
                    Color.FromArgb(20, 20, 20)}
            Case PaletaGraficoResumen.Tierra
                Return New Color() {
                    Color.FromArgb(140, 90, 50),
                    Color.FromArgb(190, 130, 70),
                    Color.FromArgb(100, 130, 70),
                    Color.FromArgb(160, 110, 80),
                    Color.FromArgb(120, 100, 60),
                    Color.FromArgb(180, 150, 100)}
            Case Else
                Return New Color() {
                    Color.FromArgb(70, 130, 200),
                    Color.FromArgb(220, 120, 60),
                    Color.FromArgb(90, 160, 90),
                    Color.FromArgb(180, 80, 80),
                    Color.FromArgb(140, 100, 180),
                    Color.FromArgb(200, 170, 60)}
        End Select
    End Function

#End Region

End Class
