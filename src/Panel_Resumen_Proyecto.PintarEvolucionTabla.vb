' Draws the project summary's main chart and refreshes the data behind it. There are two kinds of
' chart: one shows how Zone 1 inches, Zone 2 inches and support kg change over a date range, and
' the other plots the table of whichever summary grid is selected. RefrescarTodoAsync loads the
' data in parallel and stores the filtered tables in _detalleBase and _soportesGrafico, and it
' must finish before GraficoEvolucionProduccion builds the period slots and hands off to
' PintarEvolucionEnChart. Both painters take the chart type from TipoGraficoEfectivo and the
' options in _opcionesGrafico. Ranges are (start, exclusive end) tuples, and a range is applied
' only when both ends have values.
Imports System.Globalization

Partial Public Class Panel_Resumen_Proyecto
    Inherits System.Windows.Forms.Form

    '------------- EVOLUCIÓN (intra-chart) ----------------------------------------
    '
    'Versión sencilla para el chart principal (chartProd).

    Private Sub PintarEvolucionEnChart(ch As DataVisualization.Charting.Chart, rango As Tuple(Of Date?, Date?), Optional slotsComparacion As IList(Of String) = Nothing)

        ' Quietly does nothing when there is no chart or no chart area, so the existing series are
        ' left as they are.
        If ch Is Nothing OrElse ch.ChartAreas.Count = 0 Then Return

        Dim chartAreaName As String = ch.ChartAreas(0).Name
        Dim legendName As String = ch.Legends(0).Name
        ' Series are cleared before either the pie branch or the series branch runs, so series
        ' from an earlier render never stay on the chart.
        ch.Series.Clear()

        ' 1. Tabla base filtrada al rango del eje X.
        Dim detalleRango As DataTable = _detalleBase
        ' Filtering happens only when both ends of the range are set; otherwise the whole
        ' _detalleBase is used.
        If rango IsNot Nothing AndAlso rango.Item1.HasValue AndAlso rango.Item2.HasValue Then
            detalleRango = ResumenProyectoConsultas.FiltrarDetallePorActividadEnRango(_detalleBase, rango.Item1, rango.Item2)
        End If

        ' 2. Soportes en el mismo rango y del área elegida.
        Dim soportesRango As DataTable = _soportesGrafico
        If rango IsNot Nothing AndAlso rango.Item1.HasValue AndAlso rango.Item2.HasValue AndAlso _soportesGrafico IsNot Nothing Then
            soportesRango = FiltrarSoportesPorRango(_soportesGrafico, rango.Item1.Value, rango.Item2.Value)
        End If
        ' The area filter runs whether or not the range filter ran, so support kg always follow
        ' the selected area.
        soportesRango = ResumenProyectoConsultas.FiltrarTablaResumenPorArea(soportesRango, _filtros.CodArea)

        ' Only the granularity is copied. The other filters from _filtros were already applied
        ' when _detalleBase was built in RefrescarTodoAsync or OnFiltrosAreaODesgloseChanged.
        Dim filtrosGrafico As New ResumenProyectoConsultas.FiltrosResumen With {
            .Granularidad = _filtros.Granularidad
        }

        ' Returns one row per period slot, with the columns periodo, pulgadas_f, pulgadas_s and
        ' kg_soportes that are read below.
        Dim seriesTabla As DataTable = ResumenProyectoConsultas.ConstruirSeriesGrafico(
            detalleRango, soportesRango, filtrosGrafico, _diaInicioSemana, _zonasPulgadas, rango, slotsComparacion)

        Dim nomP1 As String = EtiquetaSeriePulgadasZona1()
        Dim nomP2 As String = EtiquetaSeriePulgadasZona2()

        ' 3. Tarta de TOTALES (pulgadas Zona 1, Zona 2 y Kg soportes del periodo).
        '    Los totales se suman recorriendo las filas en lugar de usar DataTable.Compute.
        If TipoGraficoEfectivo() = DataVisualization.Charting.SeriesChartType.Pie Then
            ' The three accumulators are totals over every period; for example, pulgadas_f values
            ' of 10 and 5 give a Zone 1 slice of 15.
            Dim tp As Decimal = 0D
            Dim ts As Decimal = 0D
            Dim tk As Decimal = 0D
            For Each fila As DataRow In seriesTabla.Rows
                tp += Convert.ToDecimal(fila("pulgadas_f"), CultureInfo.InvariantCulture)
                ts += Convert.ToDecimal(fila("pulgadas_s"), CultureInfo.InvariantCulture)
                tk += Convert.ToDecimal(fila("kg_soportes"), CultureInfo.InvariantCulture)
            Next
            Dim sPie As New DataVisualization.Charting.Series("Totales") With {
                .ChartType = DataVisualization.Charting.SeriesChartType.Pie,
                .ChartArea = chartAreaName,
                .Legend = legendName,
                .XValueType = DataVisualization.Charting.ChartValueType.String
            }
            ' Slices use the same names as the non-pie series, so the legend stays the same when
            ' the chart type changes.
            sPie.Points.AddXY(nomP1, tp)
            sPie.Points.AddXY(nomP2, ts)
            sPie.Points.AddXY("Kg soportes", tk)
            ch.Series.Add(sPie)
            ' The pie view ends here, and the per-period series below are never built.
            Return
        End If

        ' 4. Una serie por medida (Zona 1, Zona 2, Kg). Pulgadas y soportes van
        '    alineadas porque comparten el mismo eje X (slots = periodos del rango).
        Dim tipoLinea As DataVisualization.Charting.SeriesChartType = _opcionesGrafico.TipoGraficoPulgadas
        Dim tipoKg As DataVisualization.Charting.SeriesChartType = _opcionesGrafico.TipoGraficoKg
        For Each nombreSerie As String In {nomP1, nomP2, "Kg soportes"}
            ' The kg series is the only one that uses the kg chart type; the two inch series share
            ' the inches type.
            Dim usaTipoKg As Boolean = String.Equals(nombreSerie, "Kg soportes", StringComparison.OrdinalIgnoreCase)
            Dim tipoSerie As DataVisualization.Charting.SeriesChartType = If(usaTipoKg, tipoKg, tipoLinea)
            Dim serie As New DataVisualization.Charting.Series(nombreSerie) With {
                .ChartType = tipoSerie,
                .ChartArea = chartAreaName,
                .Legend = legendName,
                .XValueType = DataVisualization.Charting.ChartValueType.String
            }
            ' Putting kg on the secondary Y axis lets it scale on its own instead of being
            ' flattened next to the inch values.
            If nombreSerie = "Kg soportes" AndAlso _opcionesGrafico.EjeSecundarioKg Then
                serie.YAxisType = DataVisualization.Charting.AxisType.Secondary
            End If
            ch.Series.Add(serie)
        Next

        ' Each row adds one point to each of the three series, so all three share the same X
        ' labels in the same order.
        For Each fila As DataRow In seriesTabla.Rows
            Dim etiqueta As String = Convert.ToString(fila("periodo"), CultureInfo.InvariantCulture)
            ch.Series(nomP1).Points.AddXY(etiqueta, Convert.ToDecimal(fila("pulgadas_f"), CultureInfo.InvariantCulture))
            ch.Series(nomP2).Points.AddXY(etiqueta, Convert.ToDecimal(fila("pulgadas_s"), CultureInfo.InvariantCulture))
            ch.Series("Kg soportes").Points.AddXY(etiqueta, Convert.ToDecimal(fila("kg_soportes"), CultureInfo.InvariantCulture))

        Next
    End Sub

    ''' <summary>
    ''' Keeps the supports whose weld date falls in [desde, hastaExclusiva), and returns a new table
    ''' with the same schema.
    ''' </summary>
    Private Shared Function FiltrarSoportesPorRango(soportes As DataTable, desde As Date, hastaExclusiva As Date) As DataTable
        ' A null input passes straight through as Nothing.
        If soportes Is Nothing Then Return Nothing
        ' Clone copies only the schema, so the result starts empty and receives only the matching
        ' rows.
        Dim resultado As DataTable = soportes.Clone()
        For Each row As DataRow In soportes.Rows
            ' Rows with no weld date can't be placed in any period, so they are dropped.
            If row Is Nothing OrElse row.IsNull("fecha_soldado") Then Continue For
            ' The time part is dropped, so a support welded late on the last included day still
            ' passes; desde is compared as given, with no truncation.
            Dim fechaSoldado As Date = Convert.ToDateTime(row("fecha_soldado"), CultureInfo.InvariantCulture).Date
            If fechaSoldado < desde OrElse fechaSoldado >= hastaExclusiva Then Continue For
            resultado.ImportRow(row)
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Plots a summary grid's table; nombresColumnas and etiquetas are parallel arrays, and index i
    ''' names the data column and the series label for the same measure.
    ''' </summary>
    Private Sub PintarTablaEnChart(ch As DataVisualization.Charting.Chart, dt As DataTable, nombresColumnas As String(), etiquetas As String())

        If ch Is Nothing OrElse ch.ChartAreas.Count = 0 Then Return

        Dim chartAreaName As String = ch.ChartAreas(0).Name
        Dim legendName As String = ch.Legends(0).Name
        ch.Series.Clear()

        ' With no table or no rows, the chart stays empty after Clear.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return

        Dim tipo As DataVisualization.Charting.SeriesChartType = TipoGraficoEfectivo()

        ' The check uses the same effective type that GraficoDesdeTablaResumen checks afterwards
        ' to decide whether to fill the measure combo.
        If tipo = DataVisualization.Charting.SeriesChartType.Pie Then
            ' En Pie solo se pinta UNA columna de la tabla, elegida por el usuario
            ' desde el combo de medidas. Cada fila = un punto (etiqueta X=nombre de la
            ' fila; valor Y=la medida elegida). Filas TOTAL y filas con valor 0/null
            ' se omiten porque no añaden información útil en una tarta.
            Dim indice As Integer = Math.Max(0, Math.Min(_opcionesGrafico.IndiceMedidaCircular, etiquetas.Length - 1))
            ' The index is clamped to the range of the labels; for example, a stored index of 5
            ' with three measures picks 2, and -1 picks 0.
            Dim nombreColumna As String = nombresColumnas(indice)
            Dim etiquetaMedida As String = etiquetas(indice)

            Dim serie As New DataVisualization.Charting.Series(etiquetaMedida) With {
                .ChartType = DataVisualization.Charting.SeriesChartType.Pie,
                .ChartArea = chartAreaName,
                .Legend = legendName,
                .XValueType = DataVisualization.Charting.ChartValueType.String
            }

            For Each fila As DataRow In dt.Rows
                ' The first column holds the row's name, which becomes the slice label.
                Dim nombreFila As String = Convert.ToString(fila(0), CultureInfo.InvariantCulture)
                If String.Equals(nombreFila, "TOTAL", StringComparison.OrdinalIgnoreCase) Then Continue For

                ' If the chosen column isn't in this table, no row adds a point, and the pie ends
                ' up with no slices.
                If Not dt.Columns.Contains(nombreColumna) Then Continue For

                Dim valor As Decimal
                If fila.IsNull(nombreColumna) Then
                    valor = 0D
                Else
                    valor = Convert.ToDecimal(fila(nombreColumna), CultureInfo.InvariantCulture)
                End If

                ' Null values were turned into zero above, so they are skipped here along with
                ' negative values, which a pie can't show.
                If valor <= 0D Then Continue For
                serie.Points.AddXY(nombreFila, valor)
            Next

            ch.Series.Add(serie)

        Else
            ' One series per label is created up front so the row loop can look each one up by its
            ' label.
            For i As Integer = 0 To etiquetas.Length - 1
                Dim serie As New DataVisualization.Charting.Series(etiquetas(i)) With {
                    .ChartType = tipo,
                    .ChartArea = chartAreaName,
                    .Legend = legendName,
                    .XValueType = DataVisualization.Charting.ChartValueType.String
                }
                ch.Series.Add(serie)
            Next

            For Each fila As DataRow In dt.Rows
                Dim etiquetaFila As String = Convert.ToString(fila(0), CultureInfo.InvariantCulture)
                ' The TOTAL row is skipped in every view so it doesn't swamp the per-row values.
                If String.Equals(etiquetaFila, "TOTAL", StringComparison.OrdinalIgnoreCase) Then Continue For

                For i As Integer = 0 To nombresColumnas.Length - 1
                    ' A column missing from this table is skipped for every row, which leaves that
                    ' series with no points.
                    If Not dt.Columns.Contains(nombresColumnas(i)) Then Continue For

                    Dim valor As Decimal
                    ' In these views a null becomes a zero point instead of being skipped, so
                    ' every series keeps one point per row.
                    If fila.IsNull(nombresColumnas(i)) Then
                        valor = 0D
                    Else
                        valor = Convert.ToDecimal(fila(nombresColumnas(i)), CultureInfo.InvariantCulture)
                    End If

                    ch.Series(etiquetas(i)).Points.AddXY(etiquetaFila, valor)
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Both painting methods and GraficoDesdeTablaResumen call this, so they all agree on the chart
    ''' type.
    ''' </summary>
    Private Function TipoGraficoEfectivo() As DataVisualization.Charting.SeriesChartType
        ' En el contexto de producción se aplica el tipo de pulgadas;
        ' en el resto de contextos, el tipo general.
        If EsContextoProduccion() Then
            Return _opcionesGrafico.TipoGraficoPulgadas
        End If
        Return _opcionesGrafico.TipoGrafico
    End Function

    ''' <summary>
    ''' Sets up and draws the evolution chart for a range, then applies the visual options and the
    ''' axis scales.
    ''' </summary>
    Private Sub GraficoEvolucionProduccion(rango As Tuple(Of Date?, Date?), titulo As String)

        Dim tituloEfectivo As String = TituloConRangoFechas(titulo, rango)
        gbChart.Text = tituloEfectivo
        ' Switches off the dual comparison layout, so only chart A and its title label are shown.
        MostrarComparacionDual(False)
        lblChartTituloA.Text = tituloEfectivo

        Dim slots As IList(Of String) = Nothing
        If rango IsNot Nothing AndAlso rango.Item1.HasValue AndAlso rango.Item2.HasValue Then
            ' The same range is passed as both arguments, so the slots cover just that one range
            ' at the current granularity and week start.
            Dim todos As List(Of String) = ResumenProyectoConsultas.GenerarSlotsComparacionUnificados(
                rango, rango, _filtros.Granularidad, _diaInicioSemana)
            ' The slot list is passed on only when it holds more than one slot; otherwise Nothing
            ' goes through and the series builder decides the X axis itself.
            If todos IsNot Nothing AndAlso todos.Count > 1 Then slots = todos
        End If
        PintarEvolucionEnChart(chartProd, rango, slots)

        ' Runs after painting so the styling and scales work on the series just created.
        AplicarOpcionesVisualesChart(chartProd)
        ConfigurarEscalasChart(chartProd)
    End Sub

    ''' <summary>
    ''' Añade al título las fechas del rango mostrado (inicio/fin inclusivo para el usuario).
    ''' </summary>
    Private Shared Function TituloConRangoFechas(titulo As String, rango As Tuple(Of Date?, Date?)) As String

        ' Without both ends of the range, the title is returned unchanged.
        If rango Is Nothing OrElse Not rango.Item1.HasValue OrElse Not rango.Item2.HasValue Then Return titulo

        Dim desde As Date = rango.Item1.Value.Date
        Dim hastaExclusiva As Date = rango.Item2.Value.Date
        ' The stored end is exclusive, so one day is subtracted for display; a range from a Monday
        ' to the next Monday shows Monday to Sunday.
        Dim hastaInclusiva As Date = hastaExclusiva.AddDays(-1)
        ' An empty or reversed range is clamped to show a single day and never an end before the
        ' start.
        If hastaInclusiva < desde Then hastaInclusiva = desde

        Dim sufijo As String
        ' A one-day range shows a single date instead of a range with the same date twice.
        If desde = hastaInclusiva Then
            ' InvariantCulture together with an explicit pattern keeps the separators fixed
            ' whatever the machine's locale.
            sufijo = desde.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        Else
            sufijo = desde.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " – " & hastaInclusiva.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End If

        Return titulo & " · " & sufijo

    End Function

    ''' <summary>
    ''' Draws the table of the given grid and remembers its columns and labels in _seriesTablaActual
    ''' and _etiquetasTablaActual for later redraws.
    ''' </summary>
    Private Sub GraficoDesdeTablaResumen(dgv As DataGridView, titulo As String, nombresColumnas As String(), etiquetas As String())
        gbChart.Text = titulo
        _seriesTablaActual = nombresColumnas
        _etiquetasTablaActual = etiquetas
        MostrarComparacionDual(False)
        lblChartTituloA.Text = titulo

        ' TryCast gives Nothing when the grid isn't bound to a DataTable, and PintarTablaEnChart
        ' then just clears the chart.
        Dim dt As DataTable = TryCast(dgv.DataSource, DataTable)
        PintarTablaEnChart(chartProd, dt, nombresColumnas, etiquetas)

        If TipoGraficoEfectivo() = DataVisualization.Charting.SeriesChartType.Pie Then
            ' The measure combo is filled only for pie charts, because only that view plots a
            ' single chosen column.
            RellenarComboMedidaCircular()
        End If

        AplicarOpcionesVisualesChart(chartProd)
        ConfigurarEscalasChart(chartProd)
    End Sub

    ''' <summary>
    ''' Turns a weekday into its Spanish name; every value not matched, Sunday included, gives
    ''' Domingo.
    ''' </summary>
    Private Shared Function NombreDia(d As DayOfWeek) As String
        Select Case d
            Case DayOfWeek.Monday
                Return "Lunes"
            Case DayOfWeek.Tuesday
                Return "Martes"
            Case DayOfWeek.Wednesday
                Return "Miércoles"
            Case DayOfWeek.Thursday
                Return "Jueves"
            Case DayOfWeek.Friday
                Return "Viernes"
            Case DayOfWeek.Saturday
                Return "Sábado"
            Case Else
                Return "Domingo"
        End Select
    End Function

    ''' <summary>
    ''' Does the reverse of NombreDia: the seven names round-trip, and any other input, including
    ''' Nothing, gives Sunday.
    ''' </summary>
    Private Shared Function ParseDia(selected As Object) As DayOfWeek
        Select Case Convert.ToString(selected, CultureInfo.InvariantCulture)
            Case "Lunes"
                Return DayOfWeek.Monday
            Case "Martes"
                Return DayOfWeek.Tuesday
            Case "Miércoles"
                Return DayOfWeek.Wednesday
            Case "Jueves"
                Return DayOfWeek.Thursday
            Case "Viernes"
                Return DayOfWeek.Friday
            Case "Sábado"
                Return DayOfWeek.Saturday
            Case Else
                Return DayOfWeek.Sunday
        End Select
    End Function

    ''' <summary>
    ''' Holds the user's chart settings, which the painting methods read through _opcionesGrafico.
    ''' </summary>
    Private NotInheritable Class OpcionesGraficoResumen
        Public TipoGrafico As DataVisualization.Charting.SeriesChartType = DataVisualization.Charting.SeriesChartType.Column
        Public TipoGraficoPulgadas As DataVisualization.Charting.SeriesChartType = DataVisualization.Charting.SeriesChartType.Column
        Public TipoGraficoKg As DataVisualization.Charting.SeriesChartType = DataVisualization.Charting.SeriesChartType.Line
        Public TituloEjePulgadas As String = "Pulgadas"
        Public TituloEjeKg As String = "Kg soportes"
        Public Paleta As PaletaGraficoResumen = PaletaGraficoResumen.Estandar
        Public MostrarLeyenda As Boolean = True
        Public MostrarEtiquetas As Boolean = False
        Public Efecto3D As Boolean = False
        Public MostrarCuadricula As Boolean = True
        ''' <summary>
        ''' The X axis labels are tilted by -35 degrees by default.
        ''' </summary>
        Public AnguloEtiquetasX As Integer = -35
        ''' <summary>
        ''' When this is True, PintarEvolucionEnChart moves the kg series onto the secondary Y axis.
        ''' </summary>
        Public EjeSecundarioKg As Boolean = True
        ''' <summary>
        ''' Stores the pie measure index; PintarTablaEnChart clamps it, so an out-of-range value is
        ''' never used as is.
        ''' </summary>
        Public IndiceMedidaCircular As Integer = 0
        Public ModoComparacion As ResumenProyectoConsultas.ModoComparacionPeriodo = ResumenProyectoConsultas.ModoComparacionPeriodo.AutoSegunContexto

        ''' <summary>
        ''' Must set the same values as the field initializers above, so any new option needs a
        ''' default in both places.
        ''' </summary>
        Public Sub Restablecer()
            TipoGrafico = DataVisualization.Charting.SeriesChartType.Column
            TipoGraficoPulgadas = DataVisualization.Charting.SeriesChartType.Column
            TipoGraficoKg = DataVisualization.Charting.SeriesChartType.Line
            TituloEjePulgadas = "Pulgadas"
            TituloEjeKg = "Kg soportes"
            Paleta = PaletaGraficoResumen.Estandar
            MostrarLeyenda = True
            MostrarEtiquetas = False
            Efecto3D = False
            MostrarCuadricula = True
            AnguloEtiquetasX = -35
            EjeSecundarioKg = True
            IndiceMedidaCircular = 0
            ModoComparacion = ResumenProyectoConsultas.ModoComparacionPeriodo.AutoSegunContexto
        End Sub
    End Class

    ''' <summary>
    ''' Par (etiqueta, tipo de MS Chart) que se usa sólo como items del cmbGrafico.
    ''' Mantiene el tipo configurado para que el render del gráfico elija el
    ''' SeriesChartType adecuado.
    ''' </summary>
    Private NotInheritable Class ItemTipoGrafico
        ''' <summary>
        ''' The text shown in the combo, because ToString returns it.
        ''' </summary>
        Public ReadOnly Property Texto As String
        Public ReadOnly Property Tipo As DataVisualization.Charting.SeriesChartType
        Public ReadOnly Property SoloTabular As Boolean
        ''' <summary>
        ''' The read-only auto-properties are set through their hidden backing fields, so they can
        ''' be assigned only here.
        ''' </summary>
        Public Sub New(texto As String, tipo As DataVisualization.Charting.SeriesChartType, Optional soloTabular As Boolean = False)
            Me._Texto = texto
            Me._Tipo = tipo
            Me._SoloTabular = soloTabular
        End Sub
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

    ''' <summary>
    ''' Item genérico del combo para mostrar etiqueta + id interno + dato
    ''' auxiliar (área/zona).
    ''' </summary>
    Private NotInheritable Class ComboItem
        ''' <summary>
        ''' Either Id or TextoExtra holds the meaningful value, depending on which constructor was
        ''' used.
        ''' </summary>
        Public ReadOnly Property Texto As String
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property TextoExtra As Object
        ''' <summary>
        ''' A call with an Integer second argument matches this overload exactly, and TextoExtra
        ''' stays Nothing.
        ''' </summary>
        Public Sub New(texto As String, id As Integer)
            Me._Texto = texto
            Me._Id = id
            Me._TextoExtra = Nothing
        End Sub
        Public Sub New(texto As String, extra As Object)
            Me._Texto = texto
            Me._TextoExtra = extra
            ' Id is set to -1 to mark an item built from extra data and not from a numeric id.
            Me._Id = -1
        End Sub
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

    '--------------------- REFRESCAR TODO (async) ---------------------------------
    '
    ' Las consultas pesadas se ejecutan en Task.Run para que su acceso a la base
    ' de datos ocurra en el thread-pool. Los resultados se asignan a los
    ' DataGridView sólo después de que el Await devuelva el control al hilo UI.

    Private Async Function RefrescarTodoAsync() As Task

        ' The wait cursor and the disabled button stop a second refresh until the Finally block
        ' re-enables them, and they are restored even when an error occurs.
        Me.UseWaitCursor = True
        Me.btRefrescar.Enabled = False

        Try
            ' The filters are read on the UI thread before any query starts, so every filtered
            ' table below uses the same filter values.
            LeerFiltrosUi()

            ' This query runs synchronously, before the parallel loads, so the zones are ready
            ' when painting starts.
            _zonasPulgadas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(_asunto)

            ' The five independent queries run together on the thread pool, so the wait is about
            ' as long as the slowest one.
            Dim tcProd = Task.Run(Function() ResumenProyectoConsultas.CargarDetalleProduccionUniones(_asunto, Nothing, Nothing, False))
            Dim tcTabla = Task.Run(Function() ResumenProyectoConsultas.CargarResumenSpoolsPorArea(_asunto))
            Dim tcSoportes = Task.Run(Function() ResumenProyectoConsultas.CargarResumenSoportesKg(_asunto))
            Dim tcWdumpDiff = Task.Run(Function() ResumenProyectoConsultas.CargarResumenWdumpDiff(_asunto))
            Dim tcSoportesGrafico = Task.Run(Function() ResumenProyectoConsultas.CargarDetalleSoportesGrafico(_asunto))

            ' If any query fails, this Await throws and the Catch runs before any field is
            ' reassigned, so the previously loaded data stays in place.
            Await Task.WhenAll(tcProd, tcTabla, tcSoportes, tcWdumpDiff, tcSoportesGrafico)

            _detalleCrudo = tcProd.Result
            ' Both tables come from the same raw detail and differ only in the Boolean passed to
            ' the filter; the chart uses _detalleBase.
            _detalleBase = ResumenProyectoConsultas.FiltrarDetalleProduccion(_detalleCrudo, _filtros, True)
            _detalleResumen = ResumenProyectoConsultas.FiltrarDetalleProduccion(_detalleCrudo, _filtros, False)
            _soportesGrafico = tcSoportesGrafico.Result

            ' This runs only after both filtered tables are set, because the summaries are built
            ' from them.
            RefrescarResumenesProduccion()

            dgvWdump.DataSource = tcWdumpDiff.Result
            dgvSpools.DataSource = tcTabla.Result
            dgvSoportes.DataSource = tcSoportes.Result

            ' Headers are set after the DataSource is bound, since binding creates the columns
            ' they rename.
            FormatearEncabezadosGrid(dgvWdump, New String() {
                "Área", "Coherente", "BD sin sold.", "WDUMP sin weld",
                "Fecha dist.", "Total"})
            FormatearEncabezadosGrid(dgvSpools, New String() {
                "Área", "Pendientes", "Erected", "Welded bolt", "Supported", "Total welded"})
            gbSpools.Text = "Spools por área · " & ResumenProyectoConsultas.LeyendaSpoolsResumen()
            FormatearEncabezadosGrid(dgvSoportes, New String() {
                "Área", "Soportes", "Kg despiece", "Kg punteado", "Kg soldado", "Kg pendiente", "Sop. pend."})

            ' This is a one-time request: the flag is cleared before it is used, so later
            ' refreshes don't restore the focused mode again.
            If _restaurarModoEnfocadoTrasCarga Then
                _restaurarModoEnfocadoTrasCarga = False
                ' If the saved context has no matching group box, nothing is restored.
                Dim gbRestaurar As GroupBox = ResumenActivoGroupBox(_contextoRestaurarTrasCarga)
                If gbRestaurar IsNot Nothing Then
                    _contextoGrafico = _contextoRestaurarTrasCarga
                    ActivarModoEnfocado(gbRestaurar)
                    ResaltarGroupBoxActivo(gbRestaurar)
                    ActualizarGrafico()
                    GuardarConfiguracionUsuario()
                End If
            ElseIf _modoEnfocado AndAlso _gbResumenPrincipal IsNot Nothing Then
                LayoutResumenesEnfocado(_gbResumenPrincipal)
                ResaltarGroupBoxActivo(_gbResumenPrincipal)
                ActualizarGrafico()
            ElseIf _modoEnfocado Then
                ActualizarGrafico()
            End If

        Catch ex As Exception
            ' Any failure, from the queries or from binding, is shown to the user instead of
            ' propagating out of this async method.
            MessageBox.Show("Error al refrescar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Me.btRefrescar.Enabled = True
            Me.UseWaitCursor = False
        End Try

    End Function

End Class
