Imports System.Windows.Forms.DataVisualization.Charting


Partial Public Class PorcentajeEnd_InformeAreas
    Inherits Form

    Private Function CrearChartActividad(titulo As String) As DataVisualization.Charting.Chart
        Dim c As New DataVisualization.Charting.Chart() With {.Dock = DockStyle.Fill, .BackColor = Color.White}
        ' Mono no implementa las colecciones del gráfico (Titles es Nothing y Add lanza
        ' NotImplementedException): el gráfico queda sin área, no se pinta y la pestaña se abre.
        Try
        c.Titles.Add(New DataVisualization.Charting.Title(titulo, DataVisualization.Charting.Docking.Top,
                                                          New Font("Segoe UI", 8.5F, FontStyle.Bold),
                                                          Color.FromArgb(40, 70, 120)))
        Dim a As New DataVisualization.Charting.ChartArea("area")
        a.AxisX.MajorGrid.Enabled = False
        a.AxisY.MajorGrid.LineColor = Color.Gainsboro
        a.AxisX.LabelStyle.Font = New Font("Segoe UI", 7.0F)
        a.AxisY.LabelStyle.Font = New Font("Segoe UI", 7.0F)
        c.ChartAreas.Add(a)
        ' The legend starts disabled and is switched on after painting, only when there is more
        ' than one series. The name "leyenda" is how the painters look it up.
        Dim leyenda As New DataVisualization.Charting.Legend("leyenda") With {
            .Docking = DataVisualization.Charting.Docking.Bottom,
            .Alignment = StringAlignment.Center,
            .Font = New Font("Segoe UI", 7.0F),
            .Enabled = False}
        c.Legends.Add(leyenda)
        Catch ex As Exception When TypeOf ex Is NotImplementedException OrElse TypeOf ex Is NullReferenceException
        End Try
        Return c
    End Function

    '========================== HANDLERS DE ACTIVIDAD =============================

    ' Botones de periodo rápido: fija el rango y dispara la recarga.
    Private Function CrearBotonActividad(texto As String, ancho As Integer, accion As Action) As Button
        ' A width of 0 or less lets the button size itself to its text.
        Dim b As New Button() With {.Text = texto, .Height = 26, .AutoSize = (ancho <= 0), .Margin = New Padding(0, 3, 6, 0)}
        If ancho > 0 Then b.Width = ancho
        AddHandler b.Click, Sub() accion()
        Return b
    End Function

    Private Sub FijarRangoActividad(diasAtras As Integer)
        dtpActHasta.Value = Date.Today
        ' Math.Abs makes a negative argument count the same as a positive one, so the range always
        ' ends today.
        dtpActDesde.Value = Date.Today.AddDays(-Math.Abs(diasAtras))
        ' Carga sin "Espera" y no bloqueante: se lee de fondo y la pantalla queda libre.
        CargarActividadAsync()
    End Sub

    Private Sub CambiarGrupoActividad(grupo As String)
        ' Nothing is treated as "", meaning all groups.
        _actGrupo = If(grupo, "")
        VolverResumenActividad()
    End Sub

    Private Sub OnActividadEmpleadoCambiado(sender As Object, e As EventArgs)
        If _actCambiandoCombo Then Return
        Dim emp = TryCast(cmbActEmpleado.SelectedItem, ActividadOperativaConsultas.EmpleadoActividad)
        _actEmpleado = If(emp Is Nothing, "", emp.Codigo)
        VolverResumenActividad()
    End Sub

    ' Vuelve al resumen: borra el nivel de detalle y repinta.
    Private Sub VolverResumenActividad()
        _actNivel = 0
        _actClave = ""
        _actTitulo = ""
        _actEmpleadoFoco = ""
        PintarActividad()
    End Sub

    ' ESC o Retroceso: en el detalle, vuelve a la lista anterior; en el resumen, no hace nada.
    Private Sub RetrocederActividad()
        ' From level 2 or deeper, this returns to the level-1 list rebuilt from the saved key,
        ' title and focus employee. Any other level repaints the summary.
        If _actNivel >= 2 Then
            MostrarDetalleActividad(_actClave, _actTitulo, _actEmpleadoFoco)
        Else
            VolverResumenActividad()
        End If
    End Sub

    Private Sub RellenarComboEmpleadosActividad()
        If cmbActEmpleado Is Nothing Then Return
        ' Refilling the combo raises its selection-change event. The flag makes
        ' OnActividadEmpleadoCambiado ignore it, and Finally clears the flag even if the refill
        ' throws.
        _actCambiandoCombo = True
        Try
            cmbActEmpleado.Items.Clear()
            ' This sentinel item has an empty code, which is the same value _actEmpleado uses to
            ' mean "no employee filter".
            cmbActEmpleado.Items.Add(New ActividadOperativaConsultas.EmpleadoActividad() With {.Codigo = "", .Nombre = "(Todos los empleados)"})
            If _actResumen IsNot Nothing Then
                For Each emp In _actResumen.Empleados
                    cmbActEmpleado.Items.Add(emp)
                Next
            End If
            Dim idx As Integer = 0
            For i As Integer = 0 To cmbActEmpleado.Items.Count - 1
                ' Every item is cast to EmpleadoActividad, so the combo must hold nothing else.
                If String.Equals(CType(cmbActEmpleado.Items(i), ActividadOperativaConsultas.EmpleadoActividad).Codigo, _actEmpleado, StringComparison.OrdinalIgnoreCase) Then
                    idx = i : Exit For
                End If
            Next
            cmbActEmpleado.SelectedIndex = idx
            _actEmpleado = CType(cmbActEmpleado.SelectedItem, ActividadOperativaConsultas.EmpleadoActividad).Codigo
        Finally
            _actCambiandoCombo = False
        End Try
    End Sub

    Private Sub PintarActividad()
        ResaltarGruposActividad()
        MostrarGraficosActividad(True)
        If btActVolver IsNot Nothing Then btActVolver.Visible = False
        Dim res = _actResumen

        ' A null result means nothing has been read yet. A result with Leido false means the read
        ' failed. Each case gets its own message.
        If res Is Nothing OrElse Not res.Leido Then
            dgvActividad.DataSource = Nothing
            lblActividadVacio.Text = If(res Is Nothing, "Pulse Actualizar para leer la actividad del periodo.",
                                        "No se pudo leer la actividad del periodo.")
            lblActividadVacio.Visible = True
            lblActividadVacio.BringToFront()
            Return
        End If

        Dim contadores = ContadoresVisiblesActividad(res)
        ' The grid is unbound and its columns cleared first, because the per-employee columns
        ' change with the data and the filter. Otherwise columns from the previous binding would
        ' remain.
        dgvActividad.DataSource = Nothing
        dgvActividad.Columns.Clear()
        dgvActividad.DataSource = TablaResumenActividad(res, contadores)
        ConfigurarColumnasResumenActividad(res)

        ' Whether there is activity depends on both filters. If every visible value is 0, the grid
        ' is hidden and the empty message is shown instead.
        Dim hay = contadores.Any(Function(c) ValorActividad(c) > 0)
        lblActividadVacio.Visible = Not hay
        dgvActividad.Visible = hay
        If hay Then
            dgvActividad.BringToFront()
        Else
            lblActividadVacio.Text = "Sin actividad en el periodo seleccionado."
            lblActividadVacio.BringToFront()
        End If
        lblActRuta.Text = "Doble clic en una cifra para ver qué hay detrás."

        lblActResumen.ForeColor = Color.DimGray
        lblActResumen.Text = TextoResumenActividad(res, contadores)
        If _tabActividad IsNot Nothing Then
            ' This total covers every group, ignoring the group filter, and respects only the
            ' employee filter. With a group selected it can differ from the figure in
            ' lblActResumen.
            _tabActividad.Text = "Actividad (" & TotalVisibleActividad(res).ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End If
        PintarGraficosActividad(res)
    End Sub

    ' Contadores a pintar según el filtro de grupo.
    Private Function ContadoresVisiblesActividad(res As ActividadOperativaConsultas.ResumenActividad) As List(Of ActividadOperativaConsultas.ContadorActividad)
        ' With no group filter, this returns res.Contadores itself, not a copy.
        If _actGrupo = "" Then Return res.Contadores
        Return res.Contadores.Where(Function(c) String.Equals(c.Grupo, _actGrupo, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ' Valor de un contador según el filtro de empleado (total o el de uno solo).
    Private Function ValorActividad(c As ActividadOperativaConsultas.ContadorActividad) As Integer
        If _actEmpleado = "" Then Return c.Valor
        Return c.ValorDe(_actEmpleado)
    End Function

    ' Suma de todos los contadores según el filtro de empleado: lo que aparece en el título de la pestaña.
    Private Function TotalVisibleActividad(res As ActividadOperativaConsultas.ResumenActividad) As Integer
        Return res.Contadores.Sum(Function(c) ValorActividad(c))
    End Function

    Private Function TextoResumenActividad(res As ActividadOperativaConsultas.ResumenActividad, contadores As List(Of ActividadOperativaConsultas.ContadorActividad)) As String
        Dim partes As New List(Of String)
        partes.Add(contadores.Sum(Function(c) ValorActividad(c)).ToString(Globalization.CultureInfo.InvariantCulture) & " movimientos")
        If _actEmpleado = "" Then partes.Add(res.Empleados.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " personas con actividad")
        ' Pending and error counts are read for the employee filter only, whatever group is
        ' selected.
        Dim pend = res.Valor("ep_pend", _actEmpleado)
        Dim err = res.Valor("ep_error", _actEmpleado)
        If pend > 0 Then partes.Add(pend.ToString(Globalization.CultureInfo.InvariantCulture) & " pendientes de subir")
        If err > 0 Then partes.Add(err.ToString(Globalization.CultureInfo.InvariantCulture) & " con error de subida")
        Return String.Join("  ·  ", partes)
    End Function

    ' Tabla visible del resumen: un contador por fila; las columnas son el total y —si el
    ' filtro de empleado está en "Todos"— una por persona, para cruzar a simple vista.
    Private Function TablaResumenActividad(res As ActividadOperativaConsultas.ResumenActividad, contadores As List(Of ActividadOperativaConsultas.ContadorActividad)) As DataTable
        Dim dt As New DataTable("actividad")
        dt.Columns.Add("clave", GetType(String))
        dt.Columns.Add("grupo", GetType(String))
        dt.Columns.Add("concepto", GetType(String))
        dt.Columns.Add("total", GetType(Integer))
        Dim empleadosCol = EmpleadosColumnaActividad(res)
        For Each emp In empleadosCol
            dt.Columns.Add(NombreColumnaEmpleado(emp.Codigo), GetType(Integer))
        Next
        For Each c In contadores
            Dim fila = dt.NewRow()
            fila("clave") = c.Clave
            fila("grupo") = ActividadOperativaConsultas.EtiquetaGrupo(c.Grupo)
            fila("concepto") = c.Concepto
            fila("total") = ValorActividad(c)
            For Each emp In empleadosCol
                fila(NombreColumnaEmpleado(emp.Codigo)) = c.ValorDe(emp.Codigo)
            Next
            dt.Rows.Add(fila)
        Next
        Return dt
    End Function

    ' Columnas de persona: una por empleado con actividad, salvo que el filtro ya acote a uno.
    Private Function EmpleadosColumnaActividad(res As ActividadOperativaConsultas.ResumenActividad) As List(Of ActividadOperativaConsultas.EmpleadoActividad)
        ' When a single employee is selected, no per-person columns are added, and "total" already
        ' holds that person's value.
        If _actEmpleado <> "" Then Return New List(Of ActividadOperativaConsultas.EmpleadoActividad)()
        Return res.Empleados
    End Function

    Private Shared Function NombreColumnaEmpleado(cod As String) As String
        ' Prefixing keeps employee columns apart from the fixed columns. For example, code "clave"
        ' becomes "emp_clave" and does not collide.
        Return "emp_" & cod
    End Function

    Private Shared Function CodigoEmpleadoDeColumna(nombre As String) As String
        ' Column names without the prefix, including Nothing, give "". For example, "emp_123"
        ' gives "123".
        If Not If(nombre, "").StartsWith("emp_", StringComparison.Ordinal) Then Return ""
        Return nombre.Substring(4)
    End Function

    ' Apellidos (lo que va antes de la coma), acortados para cabeceras estrechas.
    Private Shared Function NombreCortoEmpleado(emp As ActividadOperativaConsultas.EmpleadoActividad) As String
        Dim nom = (If(emp.Nombre, "")).Trim()
        ' An empty name falls back to the employee code, so the header is never blank.
        If nom = "" Then Return emp.Codigo
        Dim i = nom.IndexOf(","c)
        ' A comma at position 0 is ignored, so the whole name is kept.
        If i > 0 Then nom = nom.Substring(0, i)
        ' Names are cut to 14 characters plus ".", so a 20-character surname becomes 15
        ' characters.
        If nom.Length > 14 Then nom = nom.Substring(0, 14) & "."
        Return nom
    End Function

    Private Sub ConfigurarColumnasResumenActividad(res As ActividadOperativaConsultas.ResumenActividad)
        If dgvActividad Is Nothing OrElse dgvActividad.Columns.Count = 0 Then Return
        If dgvActividad.Columns.Contains("clave") Then dgvActividad.Columns("clave").Visible = False
        If dgvActividad.Columns.Contains("grupo") Then dgvActividad.Columns("grupo").HeaderText = "Grupo"
        If dgvActividad.Columns.Contains("concepto") Then dgvActividad.Columns("concepto").HeaderText = "Concepto"
        If dgvActividad.Columns.Contains("total") Then
            ' In single-employee mode the total column holds one person's count, hence the "Nº"
            ' header.
            dgvActividad.Columns("total").HeaderText = If(_actEmpleado = "", "Total", "Nº")
            dgvActividad.Columns("total").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If
        For Each emp In EmpleadosColumnaActividad(res)
            Dim nombreCol = NombreColumnaEmpleado(emp.Codigo)
            If dgvActividad.Columns.Contains(nombreCol) Then
                Dim col = dgvActividad.Columns(nombreCol)
                col.HeaderText = NombreCortoEmpleado(emp)
                col.ToolTipText = emp.Nombre
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
        PorcentajeEndGridEstilo.AjustarColumnasATexto(dgvActividad, AnchoMinTablaActividad, False)
    End Sub

    ' Fuentes creadas aquí para los botones de grupo (las únicas que se liberan al cambiarlas).
    Private ReadOnly _fuentesGrupoAct As New HashSet(Of Font)()
    ' Fuente en negrita de la columna "total", creada una sola vez.
    Private _fuenteTotalAct As Font

    ' Resalta en negrita el botón del grupo activo.
    Private Sub ResaltarGruposActividad()
        If botonesGrupoAct Is Nothing Then Return
        For Each b In botonesGrupoAct
            Dim activo = String.Equals(Convert.ToString(b.Tag, Globalization.CultureInfo.InvariantCulture), _actGrupo, StringComparison.OrdinalIgnoreCase)
            ' A new Font is built from the current one only when the style changes.
            Dim estilo = If(activo, FontStyle.Bold, FontStyle.Regular)
            If b.Font.Style <> estilo Then
                Dim anterior = b.Font
                b.Font = New Font(anterior, estilo)
                _fuentesGrupoAct.Add(b.Font)
                If _fuentesGrupoAct.Remove(anterior) Then anterior.Dispose()
            End If
        Next
    End Sub

    ' Resalta por color las cifras con actividad (azules), como en el resto de informes.
    Private Sub OnActividadFormato(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Only summary cells are coloured. Detail levels and header cells (index -1) are left as
        ' they are.
        If _actNivel <> 0 OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim nombre = dgvActividad.Columns(e.ColumnIndex).Name
        ' The "emp_" prefix must match NombreColumnaEmpleado, or employee columns lose their
        ' colouring.
        If nombre <> "total" AndAlso Not nombre.StartsWith("emp_", StringComparison.Ordinal) Then Return
        Dim v As Integer = 0
        ' If parsing fails, for example on an empty or DBNull cell, v stays 0 and the cell is
        ' greyed.
        Integer.TryParse(Convert.ToString(e.Value, Globalization.CultureInfo.CurrentCulture), v)
        If v > 0 Then
            e.CellStyle.ForeColor = Color.FromArgb(40, 70, 120)
            If nombre = "total" Then
                If _fuenteTotalAct Is Nothing Then _fuenteTotalAct = New Font(dgvActividad.Font, FontStyle.Bold)
                e.CellStyle.Font = _fuenteTotalAct
            End If
        Else
            e.CellStyle.ForeColor = Color.Silver
        End If
    End Sub

    '------------------- GRÁFICOS DE ACTIVIDAD --------------------------------

    ' Pinta los tres gráficos a la vez: evolución, reparto por empleado y embudo.
    Private Sub PintarGraficosActividad(res As ActividadOperativaConsultas.ResumenActividad)
        PintarEvolucionActividad(res)
        PintarRepartoEmpleadosActividad(res)
        PintarEmbudoActividad(res)
    End Sub

    ' Evolución diaria: barras apiladas con un bloque por grupo, ordenadas de colores críticos
    ' abajo (gruesos) a informativos arriba. Si el periodo es largo, muestra solo un día de
    ' cada N para que las etiquetas del eje X no se amontonen.
    Private Sub PintarEvolucionActividad(res As ActividadOperativaConsultas.ResumenActividad)
        If Not ChartActividadVivo(chartActEvolucion) Then Return
        chartActEvolucion.Series.Clear()

        ' The employee filter is applied first and then the group filter, matching what the table
        ' shows.
        Dim puntos = res.Dias _
        .Where(Function(p) _actEmpleado = "" OrElse String.Equals(p.Empleado, _actEmpleado, StringComparison.OrdinalIgnoreCase)) _
        .ToList()
        If _actGrupo <> "" Then
            puntos = puntos.Where(Function(p) String.Equals(p.Grupo, _actGrupo, StringComparison.OrdinalIgnoreCase)).ToList()
        End If
        ' With no points, the cleared chart stays empty and its legend is turned off.
        If puntos.Count = 0 Then
            chartActEvolucion.Legends("leyenda").Enabled = False
            Return
        End If

        Dim dias = puntos.Select(Function(p) p.Dia).Distinct().OrderBy(Function(d) d).ToList()
        For Each grupo In GruposActividadVisibles()
            Dim serie As New DataVisualization.Charting.Series(ActividadOperativaConsultas.EtiquetaGrupo(grupo)) With {
                .ChartType = DataVisualization.Charting.SeriesChartType.StackedColumn,
                .Color = ColorGrupoActividad(grupo),
                .BorderWidth = 0}
            Dim algo As Boolean = False
            For Each d In dias
                Dim g = grupo
                Dim total = puntos.Where(Function(p) p.Dia = d AndAlso String.Equals(p.Grupo, g, StringComparison.OrdinalIgnoreCase)).Sum(Function(p) p.Valor)
                ' Every day gets a point, even when the value is 0, so all stacked series share
                ' the same X positions and the blocks line up.
                serie.Points.AddXY(d.ToString("dd/MM", Globalization.CultureInfo.CurrentCulture), total)
                If total > 0 Then algo = True
            Next
            ' Groups whose values are all zero get no series, so the legend lists only groups that
            ' actually appear.
            If algo Then chartActEvolucion.Series.Add(serie)
        Next

        ' The legend is shown only when more than one group is stacked.
        chartActEvolucion.Legends("leyenda").Enabled = chartActEvolucion.Series.Count > 1
        ' This shows one X label every N days, where N is days/12 rounded up. For 30 days that is
        ' 3, and for 12 days or fewer it is 1.
        chartActEvolucion.ChartAreas(0).AxisX.Interval = Math.Max(1, CInt(Math.Ceiling(dias.Count / 12.0)))
    End Sub

    ' Reparto por empleado: una barra por persona (un segmento por grupo), ordenadas de mayor
    ' a menor y acotadas a las que más pesan. Si el filtro de empleado está activo, las demás
    ' salen apagadas, para ver de un vistazo dónde encaja ese empleado.
    Private Sub PintarRepartoEmpleadosActividad(res As ActividadOperativaConsultas.ResumenActividad)
        If Not ChartActividadVivo(chartActEmpleados) Then Return
        chartActEmpleados.Series.Clear()

        Dim contadoresGrupo = ContadoresVisiblesActividad(res)
        ' Bars are ranked by the employee's total over the group-filtered counters. Only the top
        ' EmpleadosEnGrafico are kept, then the order is reversed: a bar chart draws its first
        ' point at the bottom, so the largest ends up on top.
        Dim empleados = res.Empleados _
        .Select(Function(e) New With {
            .Emp = e,
            .Total = contadoresGrupo.Sum(Function(c) c.ValorDe(e.Codigo))}) _
        .Where(Function(x) x.Total > 0) _
        .OrderByDescending(Function(x) x.Total) _
        .Take(EmpleadosEnGrafico) _
        .Reverse() _
        .ToList()
        If empleados.Count = 0 Then
            chartActEmpleados.Legends("leyenda").Enabled = False
            Return
        End If

        For Each grupo In GruposActividadVisibles()
            Dim g = grupo
            Dim cs = contadoresGrupo.Where(Function(c) String.Equals(c.Grupo, g, StringComparison.OrdinalIgnoreCase)).ToList()
            ' Groups with no visible counters are skipped before any points are built.
            If cs.Count = 0 Then Continue For
            Dim serie As New DataVisualization.Charting.Series(ActividadOperativaConsultas.EtiquetaGrupo(grupo)) With {
                .ChartType = DataVisualization.Charting.SeriesChartType.StackedBar,
                .Color = ColorGrupoActividad(grupo),
                .BorderWidth = 0}
            Dim algo As Boolean = False
            For Each x In empleados
                Dim v = cs.Sum(Function(c) c.ValorDe(x.Emp.Codigo))
                Dim i = serie.Points.AddXY(NombreCortoEmpleado(x.Emp), v)
                ' #VALY is the chart keyword that is replaced by the point's Y value in the
                ' tooltip.
                serie.Points(i).ToolTip = x.Emp.Nombre & ": #VALY"
                If _actEmpleado <> "" AndAlso Not String.Equals(x.Emp.Codigo, _actEmpleado, StringComparison.OrdinalIgnoreCase) Then
                    ' An alpha of 60 out of 255 dims everyone except the filtered employee, while
                    ' keeping their bars visible for comparison.
                    serie.Points(i).Color = Color.FromArgb(60, ColorGrupoActividad(grupo))
                End If
                If v > 0 Then algo = True
            Next
            If algo Then chartActEmpleados.Series.Add(serie)
        Next

        chartActEmpleados.Legends("leyenda").Enabled = chartActEmpleados.Series.Count > 1
    End Sub

End Class
