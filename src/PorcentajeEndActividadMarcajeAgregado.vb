' Turns a table of activity events into one of two views, chosen by a drill-down path of focus
' steps: a pivot that counts events per employee and process, or a filtered event detail sorted by
' date. ConstruirCuadroActividad builds the pivot when the path is empty and the detail otherwise,
' and TextoRutaActividad renders the same path as breadcrumb text. Each pivot process column is
' named from the normalized action type plus a prefix. TipoProcesoDesdeColumna and the column
' predicates reverse that naming, so a clicked pivot column can be turned back into a process
' value. The same pivot also feeds a stacked column chart of the busiest employees.
Imports System.Globalization
Imports System.Windows.Forms.DataVisualization.Charting

Public Module PorcentajeEndActividadMarcajeAgregado

    ''' <summary>
    ''' The employee code column is read from the input events and written again as the first pivot
    ''' column, so both tables share this name.
    ''' </summary>
    Public Const ColEmpleadoCod As String = "e_crear"
    Public Const ColEmpleadoNom As String = "nombre_empleado"
    Public Const ColTotal As String = "total_eventos"
    ''' <summary>
    ''' Every pivot process column starts with this prefix, which is how process columns are told
    ''' apart from the fixed ones.
    ''' </summary>
    Public Const PrefijoColProceso As String = "proc_"

    ''' <summary>
    ''' Focus keys are matched ignoring case by the two lookup functions below.
    ''' </summary>
    Public Const ClaveFocoEmpleado As String = "empleado"
    Public Const ClaveFocoProceso As String = "proceso"

    Public Enum VistaActividadMarcaje
        ResumenPivot = 0
        DetalleEventos = 1
    End Enum

    ''' <summary>
    ''' One step of the drill-down path: Clave picks the filter, Valor is what is matched, and
    ''' Titulo is only for display.
    ''' </summary>
    Public NotInheritable Class FocoActividadMarcaje
        Public Property Clave As String = ""
        Public Property Valor As String = ""
        Public Property Titulo As String = ""
    End Class

    ''' <summary>
    ''' Only the table that matches Vista is filled from data; the other keeps its empty schema.
    ''' </summary>
    Public NotInheritable Class CuadroResumenActividad
        Public Property Pivot As DataTable
        Public Property ProcesosColumna As List(Of String)
        Public Property DetalleFiltrado As DataTable
        Public Property Vista As VistaActividadMarcaje = VistaActividadMarcaje.ResumenPivot
    End Class

    Private NotInheritable Class PivotBuildResult
        Public Property Pivot As DataTable
        Public Property Procesos As List(Of String)
    End Class

    ''' <summary>
    ''' Null arguments become empty strings and all three are trimmed, so later comparisons never
    ''' see Nothing or padding.
    ''' </summary>
    Public Function CrearFoco(clave As String, valor As String, Optional titulo As String = "") As FocoActividadMarcaje
        Return New FocoActividadMarcaje With {
            .Clave = (If(clave, "")).Trim(),
            .Valor = (If(valor, "")).Trim(),
            .Titulo = (If(titulo, "")).Trim()
        }
    End Function

    ''' <summary>
    ''' Example: steps {Titulo "Ana"} and {Titulo "", Valor "P1"} give "Resumen › Ana › P1"; a step
    ''' whose title and value are both empty adds nothing.
    ''' </summary>
    Public Function TextoRutaActividad(focos As IList(Of FocoActividadMarcaje)) As String
        If focos Is Nothing OrElse focos.Count = 0 Then
            Return "Resumen por empleado y proceso — doble clic en fila/celda para detalle"
        End If

        Dim partes As New List(Of String)
        partes.Add("Resumen")

        For Each pasoFoco In focos
            Dim etiqueta As String = (If(pasoFoco.Titulo, "")).Trim()
            If etiqueta = "" Then etiqueta = pasoFoco.Valor
            If etiqueta <> "" Then partes.Add(etiqueta)
        Next

        Return String.Join(" › ", partes)
    End Function

    ''' <summary>
    ''' The first step with the employee key wins; any later steps with the same key are ignored.
    ''' </summary>
    Public Function CodEmpleadoDesdeFocos(focos As IList(Of FocoActividadMarcaje)) As String
        If focos Is Nothing Then Return ""
        For Each pasoFoco In focos
            If String.Equals(pasoFoco.Clave, ClaveFocoEmpleado, StringComparison.OrdinalIgnoreCase) Then
                Return (If(pasoFoco.Valor, "")).Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Same rule as the employee lookup: the first process step is used and "" means no process
    ''' filter.
    ''' </summary>
    Public Function TipoProcesoDesdeFocos(focos As IList(Of FocoActividadMarcaje)) As String
        If focos Is Nothing Then Return ""
        For Each pasoFoco In focos
            If String.Equals(pasoFoco.Clave, ClaveFocoProceso, StringComparison.OrdinalIgnoreCase) Then
                Return (If(pasoFoco.Valor, "")).Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' A null or empty base returns empty schemas with the default pivot view, whatever the focus
    ''' path holds.
    ''' </summary>
    Public Function ConstruirCuadroActividad(dtBase As DataTable, focos As IList(Of FocoActividadMarcaje)) As CuadroResumenActividad
        Dim resultado As New CuadroResumenActividad With {
            .ProcesosColumna = New List(Of String),
            .Pivot = CrearEsquemaPivotVacio(),
            .DetalleFiltrado = CrearDetalleVacio()
        }

        If dtBase Is Nothing OrElse dtBase.Rows.Count = 0 Then Return resultado

        If focos Is Nothing OrElse focos.Count = 0 Then
            resultado.Vista = VistaActividadMarcaje.ResumenPivot
            Dim pivotResultado As PivotBuildResult = ConstruirPivotEmpleadoProceso(dtBase)
            resultado.Pivot = pivotResultado.Pivot
            resultado.ProcesosColumna = pivotResultado.Procesos
            Return resultado
        End If

        resultado.Vista = VistaActividadMarcaje.DetalleEventos
        resultado.DetalleFiltrado = FiltrarDetalleActividad(dtBase, focos)
        Return resultado
    End Function

    ''' <summary>
    ''' Employee and process filters combine with AND, and an empty value skips that filter. The
    ''' base must have the e_crear, tipo_accion, fecha and id_evento columns.
    ''' </summary>
    Public Function FiltrarDetalleActividad(dtBase As DataTable, focos As IList(Of FocoActividadMarcaje)) As DataTable
        If dtBase Is Nothing Then Return CrearDetalleVacio()

        Dim codEmp As String = CodEmpleadoDesdeFocos(focos)
        Dim tipoProc As String = TipoProcesoDesdeFocos(focos)

        Dim filas = dtBase.AsEnumerable()

        If codEmp <> "" Then
            ' The stored code is trimmed and compared ignoring case; a DBNull code converts to ""
            ' and so never matches a non-empty focus code.
            filas = filas.Where(Function(r) String.Equals(Convert.ToString(r(ColEmpleadoCod), CultureInfo.InvariantCulture).Trim(), codEmp, StringComparison.OrdinalIgnoreCase))
        End If

        If tipoProc <> "" Then
            filas = filas.Where(Function(r)
                                    ' The row's action type goes through the same normalization as
                                    ' the pivot columns, so a value taken from a pivot column
                                    ' compares equal here.
                                    Dim etiquetaFila = PorcentajeEndActividadMarcajeConsultas.NormalizarTipoAccion(Convert.ToString(r("tipo_accion"), CultureInfo.InvariantCulture))
                                    Return String.Equals(etiquetaFila, tipoProc, StringComparison.OrdinalIgnoreCase)
                                End Function)
        End If

        ' Newest first, with a null date treated as the oldest. Ties are broken by the event id
        ' compared as text, so "9" sorts above "10".
        Dim filasOrdenadas = filas.OrderByDescending(Function(r) If(IsDBNull(r("fecha")), Date.MinValue, CDate(r("fecha")))).ThenByDescending(Function(r) Convert.ToString(r("id_evento"), CultureInfo.InvariantCulture))

        ' Clone copies only the schema; ImportRow then appends the rows in the sorted order.
        Dim dtDetalle As DataTable = dtBase.Clone()
        For Each fila In filasOrdenadas
            dtDetalle.ImportRow(fila)
        Next
        Return dtDetalle
    End Function

    ''' <summary>
    ''' Rows for excluded employees or with an empty normalized process are left out. Each kept row
    ''' adds one to its employee-and-process count, and every dictionary here ignores case.
    ''' </summary>
    Private Function ConstruirPivotEmpleadoProceso(dt As DataTable) As PivotBuildResult
        Dim setProcesos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim acumulados As New Dictionary(Of String, Dictionary(Of String, Integer))(StringComparer.OrdinalIgnoreCase)
        Dim nombresEmpleado As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each row As DataRow In dt.Rows
            Dim codEmp As String = Convert.ToString(row(ColEmpleadoCod), CultureInfo.InvariantCulture).Trim()

            ' Exclusion is checked on the raw code before blanks are renamed, so a blank code is
            ' tested as "".
            If PorcentajeEndActividadMarcajeConsultas.EsEmpleadoExcluidoActividad(codEmp) Then Continue For

            If codEmp = "" Then codEmp = "(sin empleado)"
            Dim proceso As String = PorcentajeEndActividadMarcajeConsultas.NormalizarTipoAccion(Convert.ToString(row("tipo_accion"), CultureInfo.InvariantCulture))
            If proceso = "" Then Continue For
            setProcesos.Add(proceso)

            If Not acumulados.ContainsKey(codEmp) Then
                acumulados(codEmp) = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            End If

            With acumulados(codEmp)
                If Not .ContainsKey(proceso) Then .Add(proceso, 0)
                .Item(proceso) += 1
            End With

            ' The display name comes from the first row seen for that employee and falls back to
            ' the code when the name column is missing or blank.
            If Not nombresEmpleado.ContainsKey(codEmp) Then
                Dim nombre As String = ""
                If dt.Columns.Contains(ColEmpleadoNom) Then
                    nombre = Convert.ToString(row(ColEmpleadoNom), CultureInfo.InvariantCulture).Trim()
                End If
                nombresEmpleado(codEmp) = If(nombre <> "", nombre, codEmp)
            End If
        Next

        Dim procesosOrdenados As List(Of String) = setProcesos.ToList()
        ' Columns are ordered by the process display label, not by the raw normalized key.
        procesosOrdenados.Sort(Function(a, b)
                                   Dim oa = PorcentajeEndActividadMarcajeConsultas.EtiquetaProceso(a)
                                   Dim ob = PorcentajeEndActividadMarcajeConsultas.EtiquetaProceso(b)
                                   Return String.Compare(oa, ob, StringComparison.OrdinalIgnoreCase)
                               End Function)

        Dim dtPivot As DataTable = CrearEsquemaPivotVacio()
        For Each proceso As String In procesosOrdenados
            Dim nombreColumna As String = NombreColumnaProceso(proceso)
            ' The guard stops an exception if two set entries yield the same column name after
            ' normalizing again.
            If Not dtPivot.Columns.Contains(nombreColumna) Then
                dtPivot.Columns.Add(nombreColumna, GetType(Integer))
            End If
        Next

        ' Pivot rows are ordered by display name, ignoring case.
        For Each entradaEmpleado In acumulados.OrderBy(Function(e) nombresEmpleado(e.Key), StringComparer.OrdinalIgnoreCase)
            Dim dr As DataRow = dtPivot.NewRow()
            dr(ColEmpleadoCod) = entradaEmpleado.Key
            dr(ColEmpleadoNom) = nombresEmpleado(entradaEmpleado.Key)
            ' Example: 3 events of P1 and 2 of P2 give P1=3, P2=2, other processes 0, total 5;
            ' missing processes are written as 0, not null.
            Dim totalFila As Integer = 0
            For Each proceso As String In procesosOrdenados
                Dim nombreColumna As String = NombreColumnaProceso(proceso)
                Dim valor As Integer = 0
                If entradaEmpleado.Value.ContainsKey(proceso) Then
                    valor = entradaEmpleado.Value.Item(proceso)
                End If
                dr(nombreColumna) = valor
                totalFila += valor
            Next
            dr(ColTotal) = totalFila
            dtPivot.Rows.Add(dr)
        Next

        Return New PivotBuildResult With {
            .Pivot = dtPivot,
            .Procesos = procesosOrdenados
        }
    End Function

    ''' <summary>
    ''' Normalizes first, so the same action type always maps to the same column name however it was
    ''' typed.
    ''' </summary>
    Public Function NombreColumnaProceso(tipo As String) As String
        Dim proceso As String = PorcentajeEndActividadMarcajeConsultas.NormalizarTipoAccion(tipo)
        Return PrefijoColProceso & proceso
    End Function

    ''' <summary>
    ''' Returns "" for any column without the prefix, such as the code, name or total columns.
    ''' </summary>
    Public Function TipoProcesoDesdeColumna(nombreColumna As String) As String
        Dim nombreLimpio As String = (If(nombreColumna, "")).Trim()
        If Not nombreLimpio.StartsWith(PrefijoColProceso, StringComparison.OrdinalIgnoreCase) Then Return ""
        Return PorcentajeEndActividadMarcajeConsultas.NormalizarTipoAccion(nombreLimpio.Substring(PrefijoColProceso.Length))
    End Function

    Public Function EsColumnaProcesoPivot(nombreColumna As String) As Boolean
        Return (If(nombreColumna, "")).StartsWith(PrefijoColProceso, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The name, total and process columns count as navigable; the employee code column does not.
    ''' </summary>
    Public Function EsColumnaNavegablePivot(nombreColumna As String) As Boolean
        Return EsColumnaProcesoPivot(nombreColumna) OrElse
               String.Equals(nombreColumna, ColTotal, StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(nombreColumna, ColEmpleadoNom, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Holds only the three fixed columns; process columns are added per build.
    ''' </summary>
    Private Function CrearEsquemaPivotVacio() As DataTable
        Dim dtEsquema As New DataTable()
        dtEsquema.Columns.Add(ColEmpleadoCod, GetType(String))
        dtEsquema.Columns.Add(ColEmpleadoNom, GetType(String))
        dtEsquema.Columns.Add(ColTotal, GetType(Integer))
        Return dtEsquema
    End Function

    Private Function CrearDetalleVacio() As DataTable
        Return PorcentajeEndActividadMarcajeConsultas.CrearEsquemaActividadPublico()
    End Function

    ''' <summary>
    ''' Series, areas and legends are cleared on every call. Titles are reset only on the no-data
    ''' path and after series are added, so the early return below keeps the previous title.
    ''' </summary>
    Public Sub ActualizarGraficoComparativoResumen(chart As Chart, dtBase As DataTable, Optional maxEmpleados As Integer = 12)
        If chart Is Nothing Then Return
        chart.Series.Clear()
        chart.ChartAreas.Clear()
        chart.Legends.Clear()

        If dtBase Is Nothing OrElse dtBase.Rows.Count = 0 Then
            chart.Titles.Clear()
            chart.Titles.Add("Sin datos para gráfico")
            Return
        End If

        Dim area As New ChartArea("main") With {
            .AxisX = New Axis With {.Interval = 1, .LabelStyle = New LabelStyle With {.Angle = -35}},
            .AxisY = New Axis With {.Title = "Eventos"}
        }
        chart.ChartAreas.Add(area)
        chart.Legends.Add(New Legend("leg") With {.Docking = Docking.Bottom})

        Dim pivotResultado As PivotBuildResult = ConstruirPivotEmpleadoProceso(dtBase)
        Dim dtPivot As DataTable = pivotResultado.Pivot
        Dim procesos As List(Of String) = pivotResultado.Procesos

        ' With nothing to plot, the axes and legend stay but no series are added.
        If dtPivot.Rows.Count = 0 OrElse procesos.Count = 0 Then Return

        ' Keeps the employees with the highest totals; a maxEmpleados below 1 is raised to 1, and
        ' fewer rows than the limit are all kept.
        Dim filasTop As List(Of DataRow) = dtPivot.AsEnumerable().OrderByDescending(Function(r) Convert.ToInt32(r(ColTotal), CultureInfo.InvariantCulture)).Take(Math.Max(1, maxEmpleados)).ToList()

        ' One stacked series per process. Each series adds a point for the same employees in the
        ' same order, so each employee's segments stack into one column.
        For Each proceso As String In procesos
            Dim serie As New Series(PorcentajeEndActividadMarcajeConsultas.EtiquetaProceso(proceso)) With {
                .ChartType = SeriesChartType.StackedColumn,
                .Legend = "leg",
                .ChartArea = "main"
            }
            For Each dr As DataRow In filasTop
                Dim etq As String = Convert.ToString(dr(ColEmpleadoNom), CultureInfo.InvariantCulture)
                Dim col As String = NombreColumnaProceso(proceso)
                Dim v As Integer = 0
                ' A null cell plots as 0 rather than failing the integer conversion.
                If Not dr.IsNull(col) Then v = Convert.ToInt32(dr(col), CultureInfo.InvariantCulture)
                serie.Points.AddXY(etq, v)
            Next
            chart.Series.Add(serie)
        Next

        chart.Titles.Clear()
        ' The title shows how many employees were actually plotted, which may be fewer than
        ' maxEmpleados.
        chart.Titles.Add("Comparativa por empleado (top " & filasTop.Count.ToString(CultureInfo.InvariantCulture) & ") — totales por proceso")
    End Sub

End Module
