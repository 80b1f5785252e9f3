' Loads the filter catalogs, saves and restores the per-user chart settings, and rebuilds the day,
' week and whole-project production grids and their chart. Data flows from the UI controls into
' _filtros and _opcionesGrafico through LeerFiltrosUi and LeerOpcionesGraficoDesdeUi, then into
' ResumenProyectoConsultas aggregations and finally into the grids and charts.
' RefrescarResumenesProduccion drives the refresh: it reads the filters, computes _rangoDia and
' _rangoSem, rebinds the three grids and ends by calling ActualizarGrafico, which picks a drawing
' routine from _contextoGrafico. _zonasPulgadas, set in CargarCombosFiltro, supplies the zone
' codes used in the grid headers, the custom header painting and the series labels, so it must be
' loaded before those run.
Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Panel_Resumen_Proyecto
    Inherits Form

#Region "Estado"

#End Region

#Region "Controles"
#End Region

#Region "Combos de filtro"

#End Region

#Region "Fuentes"
#End Region

    ''' <summary>
    ''' Each combo gets a leading "all" entry (id -1, or an empty code for areas) followed by one
    ''' item per catalog row; Item1, Item2 and Item3 of the catalog tuple hold the union types,
    ''' materials and areas.
    ''' </summary>
    Private Sub CargarCombosFiltro()
        _zonasPulgadas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(_asunto)

        Dim catalogos = ResumenProyectoConsultas.CargarCatalogosFiltro(_asunto)

        ' The flag stays raised while the items are replaced and selected, and the Finally lowers
        ' it even when a row conversion throws, so a bad catalog row cannot leave it set.
        _suprimirEventosGrafico = True
        Try
            cbTipoUnion.Items.Clear()
            cbTipoUnion.Items.Add(New ComboItem("(todos)", -1))
            For Each r As DataRow In catalogos.Item1.Rows
                cbTipoUnion.Items.Add(New ComboItem(
                    Convert.ToString(r("tipo_union")),
                    Convert.ToInt32(r("id_tipo_union"), Globalization.CultureInfo.InvariantCulture)))
            Next
            cbTipoUnion.SelectedIndex = 0

            cbMaterial.Items.Clear()
            cbMaterial.Items.Add(New ComboItem("(todos)", -1))
            For Each r As DataRow In catalogos.Item2.Rows
                cbMaterial.Items.Add(New ComboItem(
                    Convert.ToString(r("material")),
                    Convert.ToInt32(r("id_material"), Globalization.CultureInfo.InvariantCulture)))
            Next
            cbMaterial.SelectedIndex = 0

            cbArea.Items.Clear()
            ' Area items use the code as both the text and the extra value, which is what
            ' LeerFiltrosUi reads back into _filtros.CodArea; the "(todas)" entry gives an empty
            ' code.
            cbArea.Items.Add(New ComboItem("(todas)", String.Empty))
            For Each r As DataRow In catalogos.Item3.Rows
                Dim cod = Convert.ToString(r("area"))
                cbArea.Items.Add(New ComboItem(cod, cod))
            Next
            cbArea.SelectedIndex = 0
        Finally
            _suprimirEventosGrafico = False
        End Try
    End Sub

    Private Sub GuardarConfigSemana()
        ' The parsed day is kept in _diaInicioSemana, which RefrescarResumenesProduccion uses for
        ' the day and week ranges, and is then saved for the current asunto together with the user
        ' id.
        _diaInicioSemana = ParseDia(cbInicioSemana.SelectedItem)
        ResumenProyectoConsultas.GuardarDiaInicioSemanaAsunto(_asunto, _diaInicioSemana, _auth_id)
        MessageBox.Show("Inicio de semana guardado para el asunto " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & ".", Me.Text)
    End Sub

    ''' <summary>
    ''' Restores the stored options with clamping: Paleta and ModoComparacion are limited to 0..4,
    ''' Granularidad to 0..2 and IndiceMedidaCircular to 0 or more. For example, a stored palette of
    ''' 7 becomes 4 and -2 becomes 0. The chart type text goes through ParseTipoGrafico.
    ''' </summary>
    Private Sub CargarConfiguracionUsuario()
        Dim cfg = ResumenProyectoConsultas.CargarConfigGraficoUsuario(_auth_id)
        _opcionesGrafico.TipoGrafico = ParseTipoGrafico(cfg.TipoGraficoCodigo)
        _opcionesGrafico.Paleta = CType(Math.Max(0, Math.Min(4, cfg.Paleta)), PaletaGraficoResumen)
        _opcionesGrafico.MostrarLeyenda = cfg.MostrarLeyenda
        _opcionesGrafico.MostrarEtiquetas = cfg.MostrarEtiquetas
        _opcionesGrafico.Efecto3D = cfg.Efecto3D
        _opcionesGrafico.MostrarCuadricula = cfg.MostrarCuadricula
        _opcionesGrafico.AnguloEtiquetasX = cfg.AnguloEtiquetasX
        _opcionesGrafico.EjeSecundarioKg = cfg.EjeSecundarioKg
        _opcionesGrafico.IndiceMedidaCircular = Math.Max(0, cfg.IndiceMedidaCircular)
        _opcionesGrafico.ModoComparacion = CType(Math.Max(0, Math.Min(4, cfg.ModoComparacion)), ResumenProyectoConsultas.ModoComparacionPeriodo)
        _filtros.Granularidad = CType(
            Math.Max(0, Math.Min(2, cfg.Granularidad)), ResumenProyectoConsultas.GranularidadGrafico)

        ' A stored context outside 0..5 is ignored and the current _contextoGrafico is kept; a
        ' valid one is applied now and also kept for the restore after loading.
        If cfg.UltimoContexto >= 0 AndAlso cfg.UltimoContexto <= 5 Then
            _contextoRestaurarTrasCarga = CType(cfg.UltimoContexto, ContextoGraficoResumen)
            _contextoGrafico = _contextoRestaurarTrasCarga
        End If
        _restaurarModoEnfocadoTrasCarga = cfg.ModoEnfocado

        AplicarFiltrosDesdeConfig(cfg)

        ' Si la UI del gráfico ya está montada (reset), refrescamos combos.
        If cbTipoGrafico IsNot Nothing Then
            SincronizarControlesOpcionesGrafico()
            ActualizarControlesConfigGrafico()
        End If
    End Sub

    ''' <summary>
    ''' Nothing is saved without a user id. The UI is read first, so the saved snapshot matches what
    ''' is on screen rather than stale field values.
    ''' </summary>
    Private Sub GuardarConfiguracionUsuario()
        If String.IsNullOrWhiteSpace(_auth_id) Then Return

        LeerFiltrosUi()
        LeerOpcionesGraficoDesdeUi()

        ' In focused mode the saved context is the index of the summary shown in the main group,
        ' cast to the context enum, so the focused summary is the one restored on the next load.
        Dim contextoActual As ContextoGraficoResumen = _contextoGrafico
        If _modoEnfocado AndAlso _gbResumenPrincipal IsNot Nothing Then
            contextoActual = CType(ResumenActivoIndice(_gbResumenPrincipal), ContextoGraficoResumen)
        End If

        Dim cfg As New ResumenProyectoConsultas.ConfigGraficoUsuarioPersist() With {
            .TipoGraficoCodigo = _opcionesGrafico.TipoGrafico.ToString(),
            .Paleta = CInt(_opcionesGrafico.Paleta),
            .MostrarLeyenda = _opcionesGrafico.MostrarLeyenda,
            .MostrarEtiquetas = _opcionesGrafico.MostrarEtiquetas,
            .Efecto3D = _opcionesGrafico.Efecto3D,
            .MostrarCuadricula = _opcionesGrafico.MostrarCuadricula,
            .AnguloEtiquetasX = _opcionesGrafico.AnguloEtiquetasX,
            .EjeSecundarioKg = _opcionesGrafico.EjeSecundarioKg,
            .Granularidad = CInt(_filtros.Granularidad),
            .IndiceMedidaCircular = _opcionesGrafico.IndiceMedidaCircular,
            .ModoComparacion = CInt(_opcionesGrafico.ModoComparacion),
            .IdTipoUnion = _filtros.IdTipoUnion,
            .IdMaterial = _filtros.IdMaterial,
            .CodArea = If(_filtros.CodArea, String.Empty),
            .FechaReferencia = _filtros.FechaReferencia,
            .UltimoContexto = CInt(contextoActual),
            .ModoEnfocado = _modoEnfocado
        }

        ' Fallback for a negative index from ResumenActivoIndice, which saves the plain chart
        ' context instead.
        If cfg.UltimoContexto < 0 Then cfg.UltimoContexto = CInt(_contextoGrafico)
        ResumenProyectoConsultas.GuardarConfigGraficoUsuario(_auth_id, cfg)
    End Sub

    ''' <summary>
    ''' Compares the trimmed code with every enum name, ignoring case, which matches the ToString
    ''' value that GuardarConfiguracionUsuario stores. For example, " pie " gives Pie, while null,
    ''' empty or unknown text gives Column.
    ''' </summary>
    Private Shared Function ParseTipoGrafico(codigo As String) As SeriesChartType
        Dim s As String = If(codigo, "").Trim()
        For Each ct As SeriesChartType In System.[Enum].GetValues(GetType(SeriesChartType))
            If String.Equals(ct.ToString(), s, StringComparison.OrdinalIgnoreCase) Then Return ct
        Next
        Return SeriesChartType.Column
    End Function

    ''' <summary>
    ''' Copies the UI into _filtros: the date is cut to the day, a missing combo item becomes -1 or
    ''' an empty area, and the metric is always Totales. Granularity comes from the combo index,
    ''' which is assumed to follow the enum order, and only when the combo exists and has a
    ''' selection.
    ''' </summary>
    Private Sub LeerFiltrosUi()
        _filtros.FechaReferencia = dtpRef.Value.Date

        AsegurarSeleccionCombo(cbTipoUnion)
        AsegurarSeleccionCombo(cbMaterial)
        AsegurarSeleccionCombo(cbArea)

        Dim itTU = ObtenerComboItemSeleccionado(cbTipoUnion)
        Dim itMat = ObtenerComboItemSeleccionado(cbMaterial)
        Dim itArea = ObtenerComboItemSeleccionado(cbArea)
        _filtros.IdTipoUnion = If(itTU IsNot Nothing, itTU.Id, -1)
        _filtros.IdMaterial = If(itMat IsNot Nothing, itMat.Id, -1)
        _filtros.CodArea = If(itArea IsNot Nothing AndAlso itArea.TextoExtra IsNot Nothing,
                              Convert.ToString(itArea.TextoExtra, Globalization.CultureInfo.InvariantCulture),
                              String.Empty)
        _filtros.Metrica = ResumenProyectoConsultas.MetricaProduccion.Totales

        _diaInicioSemana = ParseDia(cbInicioSemana.SelectedItem)

        If cbGranularidadGrafico IsNot Nothing AndAlso cbGranularidadGrafico.SelectedIndex >= 0 Then
            _filtros.Granularidad = CType(
                cbGranularidadGrafico.SelectedIndex, ResumenProyectoConsultas.GranularidadGrafico)
        End If
    End Sub

    ''' <summary>
    ''' The filters are read before anything else because the ranges, the titles and all three grids
    ''' depend on them. The day range uses the UltimoDia period, and the week is the last complete
    ''' week before the reference date for the chosen start day.
    ''' </summary>
    Private Sub RefrescarResumenesProduccion()
        LeerFiltrosUi()
        SincronizarEstadoDesgloseUi()

        Dim refDate As Date = _filtros.FechaReferencia
        _rangoDia = ResumenProyectoConsultas.CalcularRangoPeriodo(
            New ResumenProyectoConsultas.FiltrosResumen() With {
                .Periodo = ResumenProyectoConsultas.PeriodoResumen.UltimoDia,
                .FechaReferencia = refDate},
            _diaInicioSemana)
        _rangoSem = ResumenProyectoConsultas.CalcularUltimaSemanaCompleta(
            refDate, _diaInicioSemana)

        ' Los títulos se actualizan aquí porque dependen de los filtros (fecha, área, ...).
        Dim sufijo = SufijoTituloProduccion()
        gbProdDia.Text = "Producción · día ref. (" & refDate.ToString("dd/MM/yyyy") & ")" & sufijo
        ' Item2 of the week range is shown minus one day, so the title treats the end as
        ' exclusive: a range from day 3 to day 10 is shown as 03 – 09. Both ends must have values,
        ' or .Value throws.
        gbProdSemana.Text = "Producción · semana " &
                            _rangoSem.Item1.Value.ToString("dd/MM") & " – " &
                            _rangoSem.Item2.Value.AddDays(-1).ToString("dd/MM/yyyy") & sufijo
        gbProdProyecto.Text = "Producción · total proyecto (acumulado)" & sufijo

        Dim dtProdDetalle = ObtenerDetalleTablaProduccion()
        ' With no detail table, the grids keep their old data and the chart is not redrawn.
        If dtProdDetalle Is Nothing Then Return

        Dim desgloseAct As ResumenProyectoConsultas.DesgloseProduccionResumen = DesgloseProduccionActual()
        dgvProdDia.DataSource = ResumenProyectoConsultas.AgregarResumenProduccionPorArea(
            dtProdDetalle, _rangoDia.Item1, _rangoDia.Item2, _zonasPulgadas, desgloseAct)
        dgvProdSemana.DataSource = ResumenProyectoConsultas.AgregarResumenProduccionPorArea(
            dtProdDetalle, _rangoSem.Item1, _rangoSem.Item2, _zonasPulgadas, desgloseAct)
        ' Null bounds aggregate every date, which gives the project total. All three grids share
        ' the same detail table and breakdown, so they differ only in range.
        dgvProdProyecto.DataSource = ResumenProyectoConsultas.AgregarResumenProduccionPorArea(
            dtProdDetalle, Nothing, Nothing, _zonasPulgadas, desgloseAct)

        ' Las tablas de resumen siempre exponen las 3 pulgadas de totales (proyecto / campo / taller);
        ' la columna de agrupación cambia de título según el desglose seleccionado.
        ConfigurarEncabezadosProduccionGrid(dgvProdDia)
        ConfigurarEncabezadosProduccionGrid(dgvProdSemana)
        ConfigurarEncabezadosProduccionGrid(dgvProdProyecto)

        ActualizarGrafico()
    End Sub

    ''' <summary>
    ''' Sets the 11 titles, where column 0 depends on the breakdown and column 6 reads "Soportes"
    ''' only on the project grid. Decimal columns from index 2 on use "0.##", so 12.50 shows "12.5"
    ''' and 3.00 shows "3". Invalidate forces the custom header painting to run again with the new
    ''' titles.
    ''' </summary>
    Private Sub ConfigurarEncabezadosProduccionGrid(ByVal dgv As DataGridView)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return

        ' Se deshabilita el autoajuste de altura de la cabecera.
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing

        Dim codZ1 As String = _zonasPulgadas.CodZona1
        Dim codZ2 As String = _zonasPulgadas.CodZona2
        Dim etSop As String = If(dgv Is dgvProdProyecto, "Soportes", "Sop. soldados")

        ' Cabecera de 11 columnas; la primera cambia de título según el desglose seleccionado.
        Dim etColArea As String = ResumenProyectoConsultas.TituloColumnaAgrupacionProduccion(DesgloseProduccionActual())
        FormatearEncabezadosGrid(dgv, New String() {
            etColArea, "Uniones",
            "Tot. pulg. campo (" & codZ1 & ")", "Tot. pulg. tubería (" & codZ2 & ")",
            "Punt. no sold.", "Tub. soldada",
            etSop, "Punt. no sold.", "Tub. soldada", "Ros./brid.", "Pulg. soldadas"})

        ' Formato numérico compacto para las columnas decimales.
        For ci As Integer = 2 To dgv.Columns.Count - 1
            If dgv.Columns(ci).ValueType Is GetType(Decimal) Then
                dgv.Columns(ci).DefaultCellStyle.Format = "0.##"
            End If
        Next

        dgv.Invalidate()
    End Sub

    ''' <summary>
    ''' Pinta manualmente las 2 filas de cabecera del grid de producción:
    '''  · Fila superior: cada celda del grupo pinta su parte del texto del grupo.
    '''  · Fila inferior: pinta el texto de cada columna.
    ''' Las columnas singulares (0, 1, 9 y 10) se pintan con la cabecera a toda la altura.
    ''' </summary>
    Private Sub OnProduccionGridColumnHeaderPaint(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Only header cells of real columns are painted here; the row-header corner (-1) keeps
        ' default painting. The tag and the exact count of 11 ensure that the column indices below
        ' match the layout set by ConfigurarEncabezadosProduccionGrid.
        If e.RowIndex <> -1 OrElse e.ColumnIndex < 0 Then Return
        Dim dgv As DataGridView = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse Not Object.Equals(dgv.Tag, "grid_produccion") OrElse dgv.Columns.Count <> 11 Then Return

        ' Marking the event handled suppresses the default header drawing, so everything visible
        ' in the header comes from this method.
        e.Handled = True
        Dim r As Rectangle = e.CellBounds
        Dim g As Graphics = e.Graphics
        Dim clrFondoCab As Color = Color.FromArgb(218, 228, 242)
        Dim clrTextoCab As Color = Color.FromArgb(30, 50, 80)
        ' Compact grids, with a row template of 16 px or less, use the mini fonts for both header
        ' rows.
        Dim fuCab As Font = If(dgv.RowTemplate.Height <= 16, FuenteResumenMiniTitulo, FuenteCabecera)
        Dim fuSub As Font = If(dgv.RowTemplate.Height <= 16, FuenteResumenMini, FuenteGridNormal)

        ' Altura por fila = mitad de la cabecera.
        Dim hr As Integer = Math.Max(14, r.Height \ 2)

        ' Fondo de toda la celda.
        Using brush As New SolidBrush(clrFondoCab)
            g.FillRectangle(brush, r)
        End Using

        ' Borde fino para separar cada columna de cabecera.
        Using pen As New Pen(Color.FromArgb(180, 195, 215))
            g.DrawRectangle(pen, r.X, r.Y, r.Width - 1, r.Height - 1)
        End Using

        Dim col As Integer = e.ColumnIndex
        Dim titulo As String = dgv.Columns(col).HeaderText
        ' hr is half the header height, at least 14 px: a 40 px header gives hr 20, so the sub-row
        ' rectangle starts 20 px down and is 20 px high.
        Dim rSub As Rectangle = New Rectangle(r.X, r.Y + hr, r.Width, r.Height - hr)

        ' Columnas singulares (0, 1, 9 y 10): cabecera a 2 filas de altura centrada.
        If col <= 1 OrElse col = 9 OrElse col = 10 Then
            TextRenderer.DrawText(g, titulo, fuCab, r,
                clrTextoCab, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            Return
        End If

        ' Fila inferior: nombre de la columna.
        TextRenderer.DrawText(g, titulo, fuSub, rSub,
            clrTextoCab, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)

        ' Fila superior: cada celda del grupo pinta su parte del título del grupo, que ocupa
        ' el ancho de todas las columnas del grupo.
        Dim textoGrupo As String = Nothing
        Dim rangoIni As Integer = col
        Dim rangoFin As Integer = col
        Dim sufZona As String = If(dgv Is dgvProdProyecto, "acumulado", "en periodo")

        ' The group title is laid out over the combined width of the group and each column draws
        ' the part inside its own cell. For example, columns 2–3, 4–6 and 7–8 form the groups.
        If col = 2 OrElse col = 3 Then
            textoGrupo = "Totales proyecto" : rangoIni = 2 : rangoFin = 3
        ElseIf col >= 4 AndAlso col <= 6 Then
            textoGrupo = "Zona campo (" & _zonasPulgadas.CodZona1 & ") · " & sufZona : rangoIni = 4 : rangoFin = 6
        ElseIf col = 7 OrElse col = 8 Then
            textoGrupo = "Zona taller (" & _zonasPulgadas.CodZona2 & ") · " & sufZona : rangoIni = 7 : rangoFin = 8
        End If

        If textoGrupo IsNot Nothing Then
            ' xGrupo starts at this cell and moves left by the width of each visible group column
            ' before it, landing on the group's left edge; anchoGrupo adds up every visible width.
            ' For example, for column 5 in group 4–6 with widths 80, 60 and 70, xGrupo is r.X−80
            ' and the width is 210.
            Dim xGrupo As Integer = r.X
            Dim anchoGrupo As Integer = 0
            For i As Integer = rangoIni To rangoFin
                If Not dgv.Columns(i).Visible Then Continue For
                If i < col Then xGrupo -= dgv.Columns(i).Width
                anchoGrupo += dgv.Columns(i).Width
            Next
            ' The width is kept at least 1 in case every column in the group is hidden.
            Dim rArriba As Rectangle = New Rectangle(xGrupo, r.Y, Math.Max(anchoGrupo, 1), hr)
            ' Clipping to this cell lets each cell draw only its own slice of the centred group
            ' title, and the slices join into one label. The previous clip is restored and its
            ' Region disposed so the rest of the painting is unaffected.
            Dim clipPrevio As Region = g.Clip
            g.SetClip(r, CombineMode.Intersect)
            TextRenderer.DrawText(g, textoGrupo, fuCab, rArriba,
                clrTextoCab, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak Or TextFormatFlags.PreserveGraphicsClipping)
            g.Clip = clipPrevio
            clipPrevio.Dispose()
        End If
    End Sub

    ''' <summary>Suma los anchos visuales (respetando ocultación) de una subcolección de columnas.</summary>
    Private Shared Function AnchoColumnasDisplay(ByVal dgv As DataGridView, ByVal colIni As Integer, ByVal colFin As Integer) As Integer
        ' Uses the displayed rectangles with cutOverflow true, so a partly scrolled column counts
        ' only its visible part. Indices out of range are skipped, and the result is at least 1.
        Dim acc As Integer = 0
        For i As Integer = colIni To colFin
            If i < 0 OrElse i >= dgv.Columns.Count Then Continue For
            Dim rc As Rectangle = dgv.GetColumnDisplayRectangle(i, True)
            If rc.Width > 0 Then acc += rc.Width
        Next
        Return Math.Max(acc, 1)
    End Function

    Private Function EtiquetaSeriePulgadasZona1() As String
        Return "Pulgadas " & _zonasPulgadas.CodZona1
    End Function

    Private Function EtiquetaSeriePulgadasZona2() As String
        Return "Pulgadas " & _zonasPulgadas.CodZona2
    End Function

    Private Shared Sub FormatearEncabezadosGrid(ByVal dgv As DataGridView, ByVal titulos As String())
        ' Titles are applied up to the shorter length; extra columns keep their titles, and a grid
        ' with no columns or a null array is left unchanged.
        If dgv.Columns.Count = 0 OrElse titulos Is Nothing Then Return
        Dim n As Integer = Math.Min(dgv.Columns.Count, titulos.Length)
        For i As Integer = 0 To n - 1
            dgv.Columns(i).HeaderText = titulos(i)
        Next
    End Sub

    ''' <summary>Redibuja el gráfico (y su dual en modo comparación) respetando el contexto activo.</summary>
    Private Sub ActualizarGrafico()
        ' Options are read from the UI first so every drawing routine uses the current settings.
        If chartProd Is Nothing OrElse chartProd.ChartAreas.Count = 0 Then Return
        LeerOpcionesGraficoDesdeUi()

        Dim pareja = ObtenerParejaComparacionActiva()
        ' Comparison is drawn only when the pair is active and ComparacionDisponibleParaContexto
        ' allows it; WDUMP and spools always turn dual mode off.
        Dim compararPosible As Boolean = pareja.Activa AndAlso ComparacionDisponibleParaContexto()

        Select Case _contextoGrafico
            Case ContextoGraficoResumen.ProdDia
                If compararPosible Then
                    GraficoComparacionProduccion(pareja, "Gráfico · producción (comparación)")
                Else
                    GraficoEvolucionProduccion(_rangoDia, "Gráfico · producción · día ref.")
                End If
            Case ContextoGraficoResumen.ProdSemana
                If compararPosible Then
                    GraficoComparacionProduccion(pareja, "Gráfico · producción (comparación)")
                Else
                    GraficoEvolucionProduccion(_rangoSem, "Gráfico · producción · semana ref.")
                End If
            Case ContextoGraficoResumen.ProdProyecto
                If compararPosible Then
                    GraficoComparacionProduccion(pareja, "Gráfico · producción (comparación)")
                Else
                    ' A pair of null dates asks for the whole-project evolution.
                    GraficoEvolucionProduccion(
                        Tuple.Create(Of Date?, Date?)(Nothing, Nothing), "Gráfico · producción total proyecto")
                End If
            Case ContextoGraficoResumen.Wdump
                MostrarComparacionDual(False)
                ' The column names and display labels are parallel arrays: the n-th column is
                ' shown with the n-th label.
                GraficoDesdeTablaResumen(dgvWdump, "Gráfico · diferencias WDUMP por área",
                    New String() {"coherente", "bd_sin_soldado", "wdump_sin_weld", "fecha_distinta"},
                    New String() {"Coherente", "BD sin sold.", "WDUMP sin weld", "Fecha dist."})
            Case ContextoGraficoResumen.Spools
                MostrarComparacionDual(False)
                GraficoSpoolsPorArea()
            Case ContextoGraficoResumen.Soportes
                If compararPosible Then
                    GraficoComparacionSoportes(pareja, "Gráfico · soportes kg (comparación)")
                Else
                    GraficoDesdeTablaResumen(dgvSoportes, "Gráfico · soportes kg por área",
                        New String() {"kg_punteado", "kg_soldado", "kg_pendiente"},
                        New String() {"Kg punteado", "Kg soldado", "Kg pendiente"})
                End If
        End Select
    End Sub

    Private Sub GraficoSpoolsPorArea()
        gbChart.Text = "Gráfico · spools por área (embudo: pendientes → supported)"
        ' La etiqueta superior del bloque del chart muestra la leyenda de spools.
        lblChartTituloA.Text = ResumenProyectoConsultas.LeyendaSpoolsResumen()

        ' The data comes from the spools grid; if its DataSource is not a DataTable, TryCast gives
        ' Nothing and the chart ends up with no series.
        PintarSpoolsEnChart(chartProd, TryCast(dgvSpools.DataSource, DataTable))

        AplicarOpcionesVisualesChart(chartProd)
        ConfigurarEscalasChart(chartProd)
    End Sub

    Private Sub PintarSpoolsEnChart(ByVal ch As DataVisualization.Charting.Chart, ByVal dt As DataTable)
        ' Only the first chart area and legend are used. The series are cleared before the
        ' empty-data check, so old series disappear when there is no data.
        If ch Is Nothing OrElse ch.ChartAreas.Count = 0 Then Return
        Dim caName As String = ch.ChartAreas(0).Name
        Dim legName As String = ch.Legends(0).Name

        ch.Series.Clear()

        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        ' Categorías del embudo.
        Dim cats() As Tuple(Of String, String) = {
            Tuple.Create(Of String, String)("pendientes", "Pendientes"),
            Tuple.Create(Of String, String)("erected", "Erected"),
            Tuple.Create(Of String, String)("welded_bolt", "Welded bolt"),
            Tuple.Create(Of String, String)("supported", "Supported")}

        Dim tipo As SeriesChartType = TipoGraficoEfectivo()

        ' In pie mode a single series is built from the TOTAL row, or the first row if none
        ' exists. Missing columns are skipped, and zero or null values are left out: TOTAL values
        ' of 5, 0, 0 and 3 give two slices.
        If tipo = SeriesChartType.Pie Then
            ' Modo circular: una sola serie con las categorías de la fila "TOTAL"
            ' (o de la primera fila si no existe).
            Dim rowTotal As DataRow = Nothing
            For Each r0 As DataRow In dt.Rows
                If String.Equals(Convert.ToString(r0("area"), Globalization.CultureInfo.InvariantCulture),
                                 "TOTAL", StringComparison.OrdinalIgnoreCase) Then
                    rowTotal = r0 : Exit For
                End If
            Next
            If rowTotal Is Nothing Then rowTotal = dt.Rows(0)

            Dim s As New Series("Spools") With {
                .ChartType = SeriesChartType.Pie,
                .ChartArea = caName, .Legend = legName,
                .XValueType = ChartValueType.String}
            For Each cat In cats
                If Not dt.Columns.Contains(cat.Item1) Then Continue For
                Dim v As Decimal = If(rowTotal.IsNull(cat.Item1), 0D, Convert.ToDecimal(rowTotal(cat.Item1), Globalization.CultureInfo.InvariantCulture))
                If v > 0D Then s.Points.AddXY(cat.Item2, v)
            Next
            ch.Series.Add(s)
            Return
        End If

        ' Modos lineales / columnas apiladas: una serie por categoría, cada fila una X (área).
        Dim tipoBarra As SeriesChartType = If(tipo = SeriesChartType.Line OrElse tipo = SeriesChartType.Spline OrElse tipo = SeriesChartType.Area, tipo, SeriesChartType.StackedColumn)
        For Each cat In cats
            Dim s As New Series(cat.Item2) With {
                .ChartType = tipoBarra,
                .ChartArea = caName, .Legend = legName,
                .XValueType = ChartValueType.String}
            ch.Series.Add(s)
        Next

        For Each rRow As DataRow In dt.Rows
            If rRow Is Nothing Then Continue For
            Dim area As String = Convert.ToString(rRow("area"), Globalization.CultureInfo.InvariantCulture)
            If String.Equals(area, "TOTAL", StringComparison.OrdinalIgnoreCase) Then Continue For
            For Each cat In cats
                If Not dt.Columns.Contains(cat.Item1) Then Continue For
                Dim v As Decimal = If(rRow.IsNull(cat.Item1), 0D, Convert.ToDecimal(rRow(cat.Item1), Globalization.CultureInfo.InvariantCulture))
                ' Series are looked up by display label, which is the name they were created with
                ' above; null values are drawn as 0.
                ch.Series(cat.Item2).Points.AddXY(area, v)
            Next
        Next
    End Sub

    ''' <summary>Comparativa dual para el bloque Producción.</summary>
    Private Sub GraficoComparacionProduccion(ByVal pareja As ResumenProyectoConsultas.ParejaPeriodoComparacion, ByVal titulo As String)
        ' Both charts use the same slot list so their X categories line up. A list of one slot or
        ' fewer is replaced with Nothing and PintarEvolucionEnChart gets no shared slots.
        gbChart.Text = titulo
        MostrarComparacionDual(True)
        lblChartTituloA.Text = pareja.EtiquetaA
        lblChartTituloB.Text = pareja.EtiquetaB
        LeerOpcionesGraficoDesdeUi()

        ' Slots unificados compartidos por los dos gráficos de la comparación.
        Dim slots = ResumenProyectoConsultas.GenerarSlotsComparacionUnificados(
            pareja.RangoA, pareja.RangoB, _filtros.Granularidad, _diaInicioSemana)
        Dim slotsValidos As List(Of String) = If(slots IsNot Nothing AndAlso slots.Count > 1, slots, Nothing)

        ' Chart A gets range A and chart B gets range B; equalising the scales afterwards makes
        ' the bar heights comparable.
        PintarEvolucionEnChart(chartProd, pareja.RangoA, slotsValidos)
        PintarEvolucionEnChart(chartProdB, pareja.RangoB, slotsValidos)

        AplicarOpcionesVisualesAmbosCharts()
        IgualarEscalasComparativas(chartProd, chartProdB)
    End Sub

    Private Sub GraficoComparacionSoportes(ByVal pareja As ResumenProyectoConsultas.ParejaPeriodoComparacion, ByVal titulo As String)
        gbChart.Text = titulo
        MostrarComparacionDual(True)
        lblChartTituloA.Text = pareja.EtiquetaA
        lblChartTituloB.Text = pareja.EtiquetaB

        ' Both ranges must have both bounds, or .Value throws; each table aggregates
        ' _soportesGrafico over its own range.
        Dim dtA = ResumenProyectoConsultas.AgregarResumenSoportesKgEnRango(
            _soportesGrafico, pareja.RangoA.Item1.Value, pareja.RangoA.Item2.Value)
        Dim dtB = ResumenProyectoConsultas.AgregarResumenSoportesKgEnRango(
            _soportesGrafico, pareja.RangoB.Item1.Value, pareja.RangoB.Item2.Value)

        PintarTablaEnChart(chartProd, dtA,
            New String() {"kg_punteado", "kg_soldado", "kg_pendiente"},
            New String() {"Kg punteado", "Kg soldado", "Kg pendiente"})
        PintarTablaEnChart(chartProdB, dtB,
            New String() {"kg_punteado", "kg_soldado", "kg_pendiente"},
            New String() {"Kg punteado", "Kg soldado", "Kg pendiente"})

        ' Visual options are applied before the scales are matched, so the shared axis limits are
        ' set on the charts as they will be shown.
        AplicarOpcionesVisualesAmbosCharts()
        IgualarEscalasComparativas(chartProd, chartProdB)
    End Sub

End Class
