Imports System.Globalization

Partial Public Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

    ' Criterio de la pestaña Actividad.

    ' Anchos mínimos de la tabla y de los gráficos en Actividad.

    ' Controles de la pestaña Actividad:
    '   - splitActContenido : SplitContainer con dos paneles
    '   - chartActEmbudo    : Chart para el gráfico-embudo
    '   - dgvActividad      : DataGridView para el detalle y los drill-down
    '   - lblActividadVacio : Label de estado vacío en el panel de datos


#Region "Actividad"

    ' Estado de la pestaña "Actividad": el resumen cargado, los filtros y el
    ' nivel de detalle en el que se encuentra la tabla.

    ' Embudo de Actividad: un Chart con cada etapa como columna, en un orden
    ' fijo. Cada valor sale del resumen, acotado al empleado elegido.
    Private Sub PintarEmbudoActividad(res As ActividadOperativaConsultas.ResumenActividad)
        If Not ChartActividadVivo(Me.chartActEmbudo) Then Return
        Me.chartActEmbudo.Series.Clear()
        ' (etiqueta, valor, rojo) en orden fijo: alcances, remesas, informes y,
        ' a continuación, el ciclo de vida del fichero que ya ha salido.
        Dim etapas As New List(Of Tuple(Of String, Integer, Boolean)) From {
            New Tuple(Of String, Integer, Boolean)("En alcance", res.Valor("alc_uniones", _actEmpleado), False),
            New Tuple(Of String, Integer, Boolean)("A remesa", res.Valor("rem_add", _actEmpleado), False),
            New Tuple(Of String, Integer, Boolean)("A informe", res.Valor("inf_add", _actEmpleado), False),
            New Tuple(Of String, Integer, Boolean)("PDF", res.Valor("inf_pdf", _actEmpleado), False),
            New Tuple(Of String, Integer, Boolean)("Encolado", res.Valor("ep_encolados", _actEmpleado), False),
            New Tuple(Of String, Integer, Boolean)("Subido", res.Valor("ep_subidos", _actEmpleado), False),
            New Tuple(Of String, Integer, Boolean)("Pendiente", res.Valor("ep_pend", _actEmpleado), True),
            New Tuple(Of String, Integer, Boolean)("Error", res.Valor("ep_error", _actEmpleado), True)}
        ' When every stage is zero the series stays cleared, so the chart shows nothing.
        If etapas.All(Function(t) t.Item2 = 0) Then Return
        Dim serie As New System.Windows.Forms.DataVisualization.Charting.Series("etapas") With {
            .ChartType = System.Windows.Forms.DataVisualization.Charting.SeriesChartType.Column,
            .BorderWidth = 0
        }
        For Each e In etapas
            Dim idx As Integer = serie.Points.AddXY(CObj(e.Item1), CObj(e.Item2))
            ' Stages flagged with Item3 (Pendiente and Error) are painted red, and the rest blue.
            serie.Points(idx).Color = If(e.Item3, Color.FromArgb(200, 70, 70), Color.FromArgb(70, 110, 170))
            ' Zero-valued columns carry no label.
            serie.Points(idx).Label = If(e.Item2 > 0, e.Item2.ToString(CultureInfo.InvariantCulture), "")
            serie.Points(idx).Font = New Font("Segoe UI", 7)
        Next
        Me.chartActEmbudo.Series.Add(serie)
        ' The chart must already contain a legend named "leyenda", or this lookup throws.
        Me.chartActEmbudo.Legends("leyenda").Enabled = False
    End Sub

    Private Function GruposActividadVisibles() As List(Of String)
        Dim todos As New List(Of String) From {"ALCANCES", "REMESAS", "INFORMES", "LORNEREL"}
        ' In Visual Basic, Nothing compares equal to "", so a missing group also shows all four.
        ' An unrecognised group gives an empty list.
        If _actGrupo = "" Then Return todos
        Return todos.Where(Function(g) String.Equals(g, _actGrupo, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    Private Shared Function ColorGrupoActividad(grupo As String) As Color
        ' A group of Nothing or an unknown group falls to gray.
        Select Case (If(grupo, "")).ToUpperInvariant()
            Case "ALCANCES" : Return Color.FromArgb(70, 110, 170)
            Case "REMESAS" : Return Color.FromArgb(95, 160, 120)
            Case "INFORMES" : Return Color.FromArgb(220, 160, 60)
            Case "LORNEREL" : Return Color.FromArgb(150, 110, 180)
            Case Else : Return Color.Gray
        End Select
    End Function

    ' True si el Chart está vivo (no nulo y no descartado), para poder usarlo.
    Private Shared Function ChartActividadVivo(ch As System.Windows.Forms.DataVisualization.Charting.Chart) As Boolean
        Return ch IsNot Nothing AndAlso Not ch.IsDisposed AndAlso ch.ChartAreas.Count > 0
    End Function

    Private Sub OnActividadCeldaClicSimple(sender As Object, e As DataGridViewCellMouseEventArgs)

        ' Only a left click on a data cell at level 0 in the total or an employee column is passed
        ' on. At deeper levels a single click does nothing here.
        If e.Button <> MouseButtons.Left OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse _actNivel <> 0 Then Return
        Dim nom As String = dgvActividad.Columns(e.ColumnIndex).Name
        If nom <> "total" AndAlso Not nom.StartsWith("emp_", StringComparison.Ordinal) Then Return
        OnActividadCelda(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub

    ' Clic en una celda de Actividad. Nivel 0: si la columna es el total o una
    ' columna de empleado y hay registros, abre el detalle de esa etapa, acotado
    ' a ese empleado. En el nivel 1 baja a las uniones del registro.
    Private Sub OnActividadCelda(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim fila As DataGridViewRow = dgvActividad.Rows(e.RowIndex)
        If _actNivel = 0 Then
            ' Fila de etapa. Si la tabla está desglosada por empleados (columnas
            ' "emp_XXX"), cada columna de empleado tiene su propio valor y filtra
            ' por ese empleado; la columna "Total" usa el filtro de empleado general.
            Dim nom As String = dgvActividad.Columns(e.ColumnIndex).Name
            Dim porEmp As Boolean = nom.StartsWith("emp_", StringComparison.Ordinal)
            ' An "emp_" column filters by its own employee, while "Total" uses the general
            ' employee filter, which may be empty.
            Dim codEmp As String = If(porEmp, CodigoEmpleadoDeColumna(nom), _actEmpleado)
            Dim valorCol As Integer = EnteroCeldaActividad(fila, If(porEmp, nom, "total"))
            ' Stages with zero or non-numeric counts do not open a detail.
            If valorCol <= 0 Then Return
            Dim clave As String = TextoCeldaActividad(fila, "clave")
            If clave = "" Then Return
            MostrarDetalleActividad(clave, TextoCeldaActividad(fila, "grupo") & " · " & TextoCeldaActividad(fila, "concepto"), codEmp)
        ElseIf _actNivel = 1 AndAlso ActividadOperativaConsultas.TieneUniones(_actClave) Then
            Dim id As Integer = EnteroCeldaActividad(fila, "id")
            If id > 0 Then MostrarUnionesActividad(id, DescripcionFilaActividad(fila))
        End If
    End Sub

    ' Baja al nivel 1: los registros de la etapa elegida en el periodo,
    ' acotados al empleado si lo hay.
    Private Sub MostrarDetalleActividad(clave As String, titulo As String, codEmpleado As String)
        Dim f As New ActividadOperativaConsultas.FiltroActividad() With {
            .IdAsunto = _asunto,
            .Desde = dtpActDesde.Value.Date,
            .Hasta = dtpActHasta.Value.Date,
            .CodEmpleado = If(codEmpleado, ""),
            .IncluirFicherosProduccion = False
        }
        Dim dt As DataTable
        Try
            ' The cursor is restored even if the load throws, and the exception still propagates.
            Me.Cursor = Cursors.WaitCursor
            dt = ActividadOperativaConsultas.CargarDetalle(_funciones, f, clave)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        If dt Is Nothing Then
            lblActResumen.ForeColor = Color.DarkRed : lblActResumen.Text = "No se pudo leer el detalle." : Return
        End If
        ' The navigation state changes only after the load succeeds, so a failed read leaves the
        ' level, stage and employee as they were.
        _actNivel = 1 : _actClave = clave : _actTitulo = titulo : _actEmpleadoFoco = If(codEmpleado, "")
        MostrarTablaActividad(dt)
        Dim nomEmp As String = NombreEmpleadoActividad(_actEmpleadoFoco)
        lblActRuta.Text = titulo & If(nomEmp = "", "", "  ·  " & nomEmp)
        lblActResumen.ForeColor = Color.DimGray
        lblActResumen.Text = dt.Rows.Count.ToString(CultureInfo.InvariantCulture) & " registros" &
            If(ActividadOperativaConsultas.TieneUniones(clave), "  ·  doble clic para ver sus uniones", "")
    End Sub

    ' Baja al nivel 2: las uniones de un registro concreto (el nivel más hondo).
    Private Sub MostrarUnionesActividad(id As Integer, descripcion As String)
        Dim dt As DataTable
        Try
            Me.Cursor = Cursors.WaitCursor
            dt = ActividadOperativaConsultas.CargarUnionesDeRegistro(_funciones, _actClave, id)
        Finally
            Me.Cursor = Cursors.Default
        End Try
        ' A failed load returns silently and the table stays at level 1.
        If dt Is Nothing Then Return
        _actNivel = 2
        MostrarTablaActividad(dt)
        lblActRuta.Text = _actTitulo & "  ›  " & descripcion
        lblActResumen.ForeColor = Color.DimGray
        lblActResumen.Text = dt.Rows.Count.ToString(CultureInfo.InvariantCulture) & " uniones"
    End Sub

    ' En "Actividad" el mínimo de la tabla va a 260 px y el de los gráficos a 240,
    ' sólo si el split tiene sitio para ambos (500) más el separador.
    Private Sub AjustarMinimosSplitActividad()
        ' Setting the minimum sizes is skipped when they are already applied or the split is too
        ' narrow. Both panels need 260 + 240 = 500 px plus the separator, so with a 4 px splitter
        ' the width must reach 504. Any exception from the assignment is swallowed so the current
        ' layout stays.
        If splitActContenido Is Nothing OrElse splitActContenido.Panel1MinSize = AnchoMinTablaActividad _
           OrElse splitActContenido.Width < 500 + splitActContenido.SplitterWidth Then Return
        Try
            splitActContenido.Panel1MinSize = AnchoMinTablaActividad
            splitActContenido.Panel2MinSize = AnchoMinGraficosActividad
        Catch
        End Try
    End Sub

    ' El detalle en Actividad va sin gráficos: se colapsa su panel y damos todo
    ' el ancho a la tabla. Al volver a sacarlos, se reparte el ancho como al arrancar.
    Private Sub MostrarGraficosActividad(visibles As Boolean)
        If splitActContenido Is Nothing Then Return
        ' The chart panel is collapsed or restored before any sizing, so the width read below is
        ' the split's current width.
        splitActContenido.Panel2Collapsed = Not visibles
        If visibles Then
            AjustarMinimosSplitActividad()
            ' The table gets about 55% of the width, clamped between its minimum and what is left
            ' after the chart panel. Width 1000, splitter 4 and chart minimum 240 give libre 756
            ' and ideal 550, so the distance is 550. Width 520 gives libre 276 and ideal 286, so
            ' the distance is 276.
            Dim libre As Integer = splitActContenido.Width - splitActContenido.Panel2MinSize - splitActContenido.SplitterWidth
            If libre >= splitActContenido.Panel1MinSize Then
                Dim ideal As Integer = CInt(splitActContenido.Width * 0.55)
                Try : splitActContenido.SplitterDistance = Math.Min(libre, Math.Max(splitActContenido.Panel1MinSize, ideal)) : Catch : End Try
            End If
        End If
    End Sub

    ' Carga una tabla del detalle de Actividad: oculta los gráficos, pone
    ' cabeceras legibles y muestra el aviso si no hay registros.
    Private Sub MostrarTablaActividad(dt As DataTable)
        MostrarGraficosActividad(False)
        ' Unbinding and clearing the columns first stops columns from the previous level's table
        ' surviving into the new one.
        dgvActividad.DataSource = Nothing
        dgvActividad.Columns.Clear()
        dgvActividad.DataSource = dt
        For Each c As DataGridViewColumn In dgvActividad.Columns
            c.HeaderText = CabeceraActividad(c.Name)
            If String.Equals(c.Name, "id", StringComparison.OrdinalIgnoreCase) Then c.Visible = False
            ' Cabecera legible para el empleado: el código se traduce a nombre.
            If String.Equals(c.Name, "empleado_cod", StringComparison.OrdinalIgnoreCase) Then c.HeaderText = "Empleado"
        Next
        AplicarNombresEmpleadoDetalle(dt)
        PorcentajeEndGridEstilo.AjustarColumnasATexto(dgvActividad, 300, False)
        Dim hay As Boolean = dt.Rows.Count > 0
        dgvActividad.Visible = hay
        lblActividadVacio.Visible = Not hay
        If hay Then dgvActividad.BringToFront() Else lblActividadVacio.Text = "Sin registros." : lblActividadVacio.BringToFront()
        ' The back button is shown at every detail level.
        If btActVolver IsNot Nothing Then btActVolver.Visible = True
    End Sub

    ' En el detalle de Actividad la columna "empleado_cod" viene con el código;
    ' se sustituye por el nombre usando el mapa que ya trae el resumen. No se
    ' toca si no hay resumen.
    Private Sub AplicarNombresEmpleadoDetalle(dt As DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains("empleado_cod") OrElse _actResumen Is Nothing Then Return
        For Each r As DataRow In dt.Rows
            Dim cod As String = Convert.ToString(r("empleado_cod"), CultureInfo.InvariantCulture).Trim()
            Dim nom As String = NombreEmpleadoActividad(cod)
            ' The table is changed in place, so from here on this column holds names and no longer
            ' codes.
            If nom <> "" Then r("empleado_cod") = nom
        Next
    End Sub

    ' Nombre del empleado con ese código según el mapa que trae el resumen; el
    ' propio código si no aparece y vacío si no hay código o resumen.
    Private Function NombreEmpleadoActividad(cod As String) As String
        ' Nothing also matches "" here, so a missing code returns empty.
        If cod = "" OrElse _actResumen Is Nothing Then Return ""
        Dim emp = _actResumen.Empleados.FirstOrDefault(Function(e) e.Codigo = cod)
        ' An unknown code comes back unchanged. The match is exact and case-sensitive, which is
        ' why callers trim first.
        Return If(emp Is Nothing, cod, emp.Nombre)
    End Function

    ' Pone cabecera legible a las columnas del detalle de Actividad: nombres
    ' propios para las comunes y, si no conoce una, el nombre de la columna.
    Private Shared Function CabeceraActividad(nombre As String) As String
        Select Case (If(nombre, "")).ToLowerInvariant()
            Case "isometrico" : Return "Isométrico"
            Case "union_cod" : Return "Unión"
            Case "cod_end" : Return "END"
            Case "tramo" : Return "Spool"
            Case "informe" : Return "Informe"
            Case "remesa" : Return "Remesa"
            Case "alcance" : Return "Alcance"
            Case "tecnico" : Return "Técnico"
            Case "tecnica" : Return "Técnica"
            Case "uniones" : Return "Uniones"
            Case "pdf" : Return "PDF"
            Case "hora" : Return "Hora"
            Case "estado" : Return "Estado"
            Case "resultado" : Return "Resultado subida"
            Case "intentos" : Return "Int."
            Case "fichero" : Return "Fichero"
            Case "ext" : Return "Tipo"
            Case "kb" : Return "KB"
            Case "modo" : Return "Modo"
            Case "filas" : Return "Filas"
            Case "pares" : Return "Pares"
            Case "dwir" : Return "DWIR"
            Case "accion" : Return "Acción"
            Case "anadida" : Return "Añadida"
            Case "asignada" : Return "Asignada"
            ' The "general" column is shown with an empty header.
            Case "general" : Return ""
            Case Else : Return nombre
        End Select
    End Function
    ' Descripción legible de una fila de detalle para el subtítulo del nivel 2.
    Private Function DescripcionFilaActividad(fila As DataGridViewRow) As String
        ' This order sets the preference: alcance first, then remesa, informe and fichero.
        For Each nom As String In {"alcance", "remesa", "informe", "fichero"}
            Dim t As String = TextoCeldaActividad(fila, nom)
            If t <> "" Then Return t
        Next
        Return "registro"
    End Function

    ' Lee una celda de la tabla del detalle por nombre de columna (sin el riesgo
    ' de fallar por columna inexistente). Devuelve texto vacío si no está.
    Private Function TextoCeldaActividad(fila As DataGridViewRow, nombre As String) As String
        ' Checking the column first avoids the exception that Cells(nombre) throws for a missing
        ' column.
        If fila Is Nothing OrElse Not dgvActividad.Columns.Contains(nombre) Then Return ""
        Dim v = fila.Cells(nombre).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        Return Convert.ToString(v, CultureInfo.CurrentCulture).Trim()
    End Function

    ' Mismo acceso, convertido a entero (0 si no es numérico).
    Private Function EnteroCeldaActividad(fila As DataGridViewRow, nombre As String) As Integer
        Dim t As String = TextoCeldaActividad(fila, nombre)
        If t = "" Then Return 0
        Dim n As Integer
        ' NumberStyles.Integer allows a sign and surrounding spaces but no separators or decimals,
        ' so "12,5" gives 0.
        Return If(Integer.TryParse(t, Globalization.NumberStyles.Integer, Globalization.CultureInfo.CurrentCulture, n), n, 0)
    End Function

#End Region

End Class
