' Sets the value axes of a report chart so column, line and stacked series fit a rounded scale,
' puts lines after columns so they paint on top, and supplies state colours and cell styling for
' the cascade grid. AjustarEjesASeries scans the series of the first chart area, sums stacked
' series per category and group through MaxSumaApiladaPorCategoria and MaxSumaApiladaUnGrupo, and
' passes the peaks to ConfigurarEjePresentacion or ConfigurarEjePresentacionConRango, which both
' round their ends with TechoEscalaPresentacion. RestablecerEjesPresentacion returns both Y axes
' to automatic scaling and hides the secondary axis. The nested item classes wrap values for combo
' boxes and display their Texto.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class Panel_Informes_Consulta
    Inherits Form

#Region "Presentacion chart y grids"

    ''' <summary>
    ''' Clears fixed limits and titles on both Y axes of the first chart area. It does nothing when
    ''' ChartVivo rejects the chart or there is no area.
    ''' </summary>
    Private Shared Sub RestablecerEjesPresentacion(ch As Chart)

        If Not ChartVivo(ch) OrElse ch.ChartAreas.Count = 0 Then
            Return
        End If

        Dim ca = ch.ChartAreas(0)
        ' NaN on Minimum, Maximum and Interval makes the chart compute that value automatically
        ' again.
        ca.AxisY.Minimum = Double.NaN
        ca.AxisY.Maximum = Double.NaN
        ca.AxisY.Interval = Double.NaN

        ca.AxisY2.Minimum = Double.NaN
        ca.AxisY2.Maximum = Double.NaN
        ca.AxisY2.Interval = Double.NaN
        ca.AxisY2.Enabled = AxisEnabled.False

        ca.AxisY.Title = ""
        ca.AxisY2.Title = ""
    End Sub

    ''' <summary>
    ''' The chart paints series in collection order, so series are re-added as bars and columns,
    ''' then other types, then lines, which leaves lines drawn on top. The relative order inside
    ''' each group is kept.
    ''' </summary>
    Private Shared Sub PonerLineasEncimaDeColumnas(ch As Chart)

        If ch Is Nothing OrElse ch.Series.Count < 2 Then Return

        Dim lCols As New List(Of Series)()
        Dim lLins As New List(Of Series)()
        Dim lOtras As New List(Of Series)()
        For Each s As Series In ch.Series
            Select Case s.ChartType
                Case SeriesChartType.Column, SeriesChartType.StackedColumn, _
                     SeriesChartType.Bar, SeriesChartType.StackedBar
                    lCols.Add(s)
                Case SeriesChartType.Line, SeriesChartType.Spline, SeriesChartType.StepLine, SeriesChartType.FastLine
                    lLins.Add(s)
                Case Else
                    lOtras.Add(s)
            End Select
        Next

        ' The collection is rebuilt only when both lines and columns exist. Otherwise the order is
        ' left untouched.
        If lLins.Count = 0 OrElse lCols.Count = 0 Then Return

        ch.Series.Clear()
        For Each c As Series In lCols
            ch.Series.Add(c)
        Next
        For Each o As Series In lOtras
            ch.Series.Add(o)
        Next
        For Each l As Series In lLins
            ch.Series.Add(l)
        Next
    End Sub

    ''' <summary>
    ''' Fits the primary and secondary Y axes of the first chart area to the data. Only the primary
    ''' axis needs a maximum, since it always starts at zero. The secondary axis also tracks its
    ''' minimum, so negative values there get a range that spans zero.
    ''' </summary>
    Private Shared Sub AjustarEjesASeries(ch As Chart)

        If ch Is Nothing OrElse ch.ChartAreas.Count = 0 Then Return

        Dim ca = ch.ChartAreas(0)
        ' min2 starts at 0 and is only ever lowered, so it stays 0 unless some secondary series
        ' has a negative value.
        Dim max1 As Double = 0, max2 As Double = 0
        Dim min2 As Double = 0
        Dim tiene1 As Boolean = False, tiene2 As Boolean = False, tieneNegativo2 As Boolean = False

        Dim stack1 As New List(Of Series)()
        Dim stack2 As New List(Of Series)()

        For Each ser In ch.Series
            If ser.Points.Count = 0 Then Continue For
            ' Stacked series are measured by their summed height per category, not by single
            ' points. The 100% kinds are drawn as percentages, so they need a 0..100 range.
            If ser.ChartType = SeriesChartType.StackedColumn100 OrElse ser.ChartType = SeriesChartType.StackedBar100 Then
                If ser.YAxisType = AxisType.Secondary Then
                    tiene2 = True
                    max2 = Math.Max(max2, 100.0)
                Else
                    tiene1 = True
                    max1 = Math.Max(max1, 100.0)
                End If
                Continue For
            End If
            ' Stacked series are collected per axis and measured later by their summed height
            ' rather than by their single points.
            If ser.ChartType = SeriesChartType.StackedColumn OrElse ser.ChartType = SeriesChartType.StackedColumn100 OrElse _
               ser.ChartType = SeriesChartType.StackedBar OrElse ser.ChartType = SeriesChartType.StackedBar100 Then
                If ser.YAxisType = AxisType.Secondary Then
                    stack2.Add(ser)
                    tiene2 = True
                Else
                    stack1.Add(ser)
                    tiene1 = True
                End If
                Continue For
            End If

            ' The first usable point sets both the running maximum and minimum. Empty points and
            ' points without Y values are skipped.
            Dim m As Double = 0, minY2 As Double = 0, visto As Boolean = True
            For Each dp In ser.Points
                If dp.IsEmpty OrElse dp.YValues Is Nothing OrElse dp.YValues.Length = 0 Then Continue For
                Dim v = dp.YValues(0)
                If visto Then
                    m = v
                    minY2 = v
                    visto = False
                Else
                    m = Math.Max(m, v)
                    minY2 = Math.Min(minY2, v)
                End If
            Next

            ' A series with no usable point leaves its axis untouched and does not mark that axis
            ' as having data.
            If Not visto Then
                If ser.YAxisType = AxisType.Secondary Then
                    tiene2 = True
                    max2 = Math.Max(max2, m)
                    min2 = Math.Min(min2, minY2)
                    If minY2 < 0 Then tieneNegativo2 = True
                Else
                    tiene1 = True
                    max1 = Math.Max(max1, m)
                End If
            End If
        Next

        ' Each axis gets the larger of its tallest single point and its tallest stacked total.
        max1 = Math.Max(max1, MaxSumaApiladaPorCategoria(stack1))
        max2 = Math.Max(max2, MaxSumaApiladaPorCategoria(stack2))
        ConfigurarEjePresentacion(ca.AxisY, tiene1, max1)

        If tiene2 Then
            ca.AxisY2.Enabled = AxisEnabled.True
            ' A negative secondary value needs an axis that extends below zero, with the crossing
            ' at 0. Otherwise the secondary axis starts at zero like the primary.
            If tieneNegativo2 OrElse min2 < 0 Then
                ConfigurarEjePresentacionConRango(ca.AxisY2, min2, max2)
            Else
                ConfigurarEjePresentacion(ca.AxisY2, True, max2)
            End If
            ca.AxisY2.MajorGrid.Enabled = False
            ca.AxisY2.LineColor = Color.FromArgb(160, 170, 185)
        Else
            ' With no secondary data, the secondary axis is hidden and returned to automatic
            ' limits.
            ca.AxisY2.Enabled = AxisEnabled.False
            ca.AxisY2.Minimum = Double.NaN
            ca.AxisY2.Maximum = Double.NaN
        End If
    End Sub

    ''' <summary>Maximo de la suma apilada por categoria: para series stacked agrupa por StackedGroupName y suma valor.</summary>
    Private Shared Function MaxSumaApiladaPorCategoria(stack As List(Of Series)) As Double
        If stack Is Nothing OrElse stack.Count = 0 Then Return 0.0
        ' Series are grouped by their StackedGroupName custom property, trimmed and compared
        ' ordinally. A missing property, or one that throws, puts the series in the "" group, so
        ' ungrouped series stack together. The result is the largest total of any group.
        Dim porGrupo As New Dictionary(Of String, List(Of Series))(StringComparer.Ordinal)
        For Each ser In stack
            Dim gn As String = ""
            Try
                Dim valGrupo As String = ser("StackedGroupName")
                If valGrupo IsNot Nothing Then gn = valGrupo.Trim()
            Catch
                gn = ""
            End Try
            Dim lst As List(Of Series) = Nothing
            If Not porGrupo.TryGetValue(gn, lst) Then
                lst = New List(Of Series)()
                porGrupo(gn) = lst
            End If
            lst.Add(ser)
        Next
        Dim maxGlobal As Double = 0.0
        For Each kv In porGrupo
            maxGlobal = Math.Max(maxGlobal, MaxSumaApiladaUnGrupo(kv.Value))
        Next
        Return maxGlobal
    End Function

    ''' <summary>
    ''' Sums the first Y value of every series at each point index and returns the largest sum.
    ''' Example: A = [3, 5] and B = [4] give sums 7 and 5, so the result is 7. Negative values
    ''' reduce a sum, and an all-negative group yields 0.
    ''' </summary>
    Private Shared Function MaxSumaApiladaUnGrupo(stack As List(Of Series)) As Double
        If stack Is Nothing OrElse stack.Count = 0 Then Return 0.0
        Dim nCats As Integer = 0
        For Each ser In stack
            nCats = Math.Max(nCats, ser.Points.Count)
        Next
        Dim maxSuma As Double = 0.0
        For i As Integer = 0 To nCats - 1
            Dim suma As Double = 0.0
            For Each ser In stack
                If i < ser.Points.Count Then
                    Dim dp = ser.Points(i)
                    If Not dp.IsEmpty AndAlso dp.YValues IsNot Nothing AndAlso dp.YValues.Length > 0 Then
                        suma += dp.YValues(0)
                    End If
                End If
            Next
            maxSuma = Math.Max(maxSuma, suma)
        Next
        Return maxSuma
    End Function

    ''' <summary>
    ''' Pins the axis minimum at 0 and rounds the maximum up. With no data or a non-positive
    ''' maximum, the axis falls back to 0..1 so that it still has a valid range.
    ''' </summary>
    Private Shared Sub ConfigurarEjePresentacion(ax As Axis, tieneDatos As Boolean, maxVal As Double)
        If ax Is Nothing Then Return
        ax.IsStartedFromZero = True
        ax.IsMarginVisible = False

        If Not tieneDatos OrElse maxVal <= 0 Then
            ax.Minimum = 0
            ax.Maximum = 1
            ax.Interval = Double.NaN
            Return
        End If

        ax.Minimum = 0
        ax.Maximum = TechoEscalaPresentacion(maxVal)
        ax.Interval = Double.NaN
    End Sub

    ''' <summary>
    ''' Builds an axis range that always includes zero. Each side that holds data gets padded by 8%
    ''' of the span (at least 1) before rounding. Example: min -5 and max 20 give a padding of 2, so
    ''' -7 and 22 are rounded to -8 and 25.
    ''' </summary>
    Private Shared Sub ConfigurarEjePresentacionConRango(ax As Axis, minVal As Double, maxVal As Double)
        If ax Is Nothing Then Return
        ax.IsStartedFromZero = False
        ax.IsMarginVisible = False

        Dim minReal = Math.Min(minVal, 0.0)
        Dim maxReal = Math.Max(maxVal, 0.0)
        ' A span of almost zero would give a degenerate axis, so it is widened to -1..1.
        If Math.Abs(maxReal - minReal) < 0.0001 Then
            minReal = -1.0
            maxReal = 1.0
        End If

        Dim rango = Math.Max(Math.Abs(maxReal - minReal) * 0.08, 1.0)
        Dim minVisible = minReal - If(minReal < 0, rango, 0.0)
        Dim maxVisible = maxReal + If(maxReal > 0, rango, 0.0)
        If minVisible < 0 Then
            ax.Minimum = -TechoEscalaPresentacion(Math.Abs(minVisible))
        Else
            ax.Minimum = 0
        End If

        If maxVisible > 0 Then
            ax.Maximum = TechoEscalaPresentacion(maxVisible)
        Else
            ax.Maximum = 0
        End If

        ' Guards against rounding that leaves no positive width.
        If ax.Minimum >= ax.Maximum Then
            ax.Minimum = -1.0
            ax.Maximum = 1.0
        End If

        ax.Interval = Double.NaN
        ' Crossing 0 puts the category axis at the zero line instead of at the bottom of the
        ' negative range.
        ax.Crossing = 0.0
    End Sub

    ''' <summary>
    ''' Adds 8% headroom, then rounds up to the next step of 1.2, 1.5, 2, 2.5, 3, 4, 5, 6, 8 or 10
    ''' times a power of ten. Example: 37 becomes 39.96, which is 3.996 × 10, so the result is 40.
    ''' Likewise, 100 becomes 108 and then 120. Any result below 1 is raised to 1.
    ''' </summary>
    Private Shared Function TechoEscalaPresentacion(maxVal As Double) As Double
        If maxVal <= 0 Then Return 1.0
        Dim techo = maxVal * 1.08
        If techo < 1 Then Return 1.0

        ' potencia is the power of ten at or below techo, so normalizado lies between 1 and 10.
        Dim potencia = Math.Pow(10, Math.Floor(Math.Log10(techo)))
        Dim normalizado = techo / potencia
        Dim escala As Double
        If normalizado <= 1.2 Then
            escala = 1.2
        ElseIf normalizado <= 1.5 Then
            escala = 1.5
        ElseIf normalizado <= 2 Then
            escala = 2
        ElseIf normalizado <= 2.5 Then
            escala = 2.5
        ElseIf normalizado <= 3 Then
            escala = 3
        ElseIf normalizado <= 4 Then
            escala = 4
        ElseIf normalizado <= 5 Then
            escala = 5
        ElseIf normalizado <= 6 Then
            escala = 6
        ElseIf normalizado <= 8 Then
            escala = 8
        Else
            escala = 10
        End If

        Return escala * potencia
    End Function

    ''' <summary>
    ''' Fill colour for a marking state. The state is matched after trimming and lower-casing, a
    ''' null state is treated as empty, and an unknown state gets the same blue as "req".
    ''' </summary>
    Private Shared Function ColorRellenoChartMarcaje(est As String) As Color
        Select Case If(est, "").Trim().ToLowerInvariant()
            Case "req", "marcado"
                Return Color.FromArgb(70, 130, 210)
            Case "ensayadas", "informe"
                Return Color.FromArgb(130, 100, 190)
            Case "remesa"
                Return Color.FromArgb(230, 150, 45)
            Case "pendientes", "sin_marcar"
                Return Color.FromArgb(155, 160, 170)
            Case "liberado"
                Return Color.FromArgb(55, 165, 95)
            Case Else
                Return Color.FromArgb(70, 130, 210)
        End Select
    End Function

    ''' <summary>
    ''' Darker line colour for the same states as the fill colours, with its own blue for unknown
    ''' states.
    ''' </summary>
    Private Shared Function ColorLineaChartMarcaje(est As String) As Color
        Select Case If(est, "").Trim().ToLowerInvariant()
            Case "req", "marcado"
                Return Color.FromArgb(25, 70, 150)
            Case "ensayadas", "informe"
                Return Color.FromArgb(90, 50, 160)
            Case "remesa"
                Return Color.FromArgb(160, 85, 10)
            Case "pendientes", "sin_marcar"
                Return Color.FromArgb(90, 95, 105)
            Case "liberado"
                Return Color.FromArgb(15, 110, 45)
            Case Else
                Return Color.FromArgb(40, 110, 210)
        End Select
    End Function

#End Region

#Region "Cascada"

    ''' <summary>
    ''' One shared instance is reused for every formatted cell instead of creating a font per cell.
    ''' </summary>
    Private Shared ReadOnly FuenteCascadaNegrita As New Font("Tahoma", 8.25!, FontStyle.Bold)

    ''' <summary>
    ''' Styles cascade cells by column name, compared without regard to case. The first matching
    ''' rule returns, so each cell gets at most one style. Count columns are highlighted only when
    ''' their value parses as an integer above 0.
    ''' </summary>
    Private Sub DgvCascada_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)

        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        Dim colName = dgv.Columns(e.ColumnIndex).Name.ToLowerInvariant()

        If colName = "cod_end" OrElse colName = "dimension" Then
            e.CellStyle.ForeColor = Color.FromArgb(25, 60, 120)
            e.CellStyle.Font = FuenteCascadaNegrita
            Return
        End If

        ' A value that is not an integer string, such as "3.5", parses to 0 here and so stays
        ' unstyled.
        If colName = "liberadas" AndAlso ToIntSafe(e.Value) > 0 Then
            e.CellStyle.ForeColor = PorcentajeEndGridEstilo.ColorEstadoMarcaje("liberado")
            e.CellStyle.Font = FuenteCascadaNegrita
            Return
        End If

        If colName = "remesa_sin_ensayo" AndAlso ToIntSafe(e.Value) > 0 Then
            e.CellStyle.ForeColor = PorcentajeEndGridEstilo.ColorEstadoMarcaje("remesa")
            e.CellStyle.Font = FuenteCascadaNegrita
            Return
        End If

        If colName = "pendientes" AndAlso ToIntSafe(e.Value) > 0 Then
            e.CellStyle.ForeColor = PorcentajeEndGridEstilo.ColorEstadoMarcaje("sin_marcar")
            Return
        End If

        If colName = "ensayadas" AndAlso ToIntSafe(e.Value) > 0 Then
            e.CellStyle.ForeColor = PorcentajeEndGridEstilo.ColorEstadoMarcaje("informe")
            Return
        End If

        If colName = "cobertura" AndAlso e.Value IsNot Nothing Then
            e.CellStyle.ForeColor = Color.FromArgb(20, 90, 60)
            Return
        End If

    End Sub

    ''' <summary>
    ''' Returns 0 when the value is Nothing or does not parse as an invariant-culture integer,
    ''' because res keeps its zero.
    ''' </summary>
    Private Shared Function ToIntSafe(v As Object) As Integer
        Dim res As Integer = 0
        Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture),
                         Globalization.NumberStyles.Integer,
                         Globalization.CultureInfo.InvariantCulture,
                         res)
        Return res
    End Function

#End Region

#Region "Items de combos"

    ''' <summary>
    ''' Combo item for an END; ToString makes the combo display Texto.
    ''' </summary>
    Private NotInheritable Class ItemEnd
        Public ReadOnly Property IdEnd As Integer
        Public ReadOnly Property CodEnd As String
        Public ReadOnly Property Texto As String

        Public Sub New(idEnd As Integer, codEnd As String, texto As String)
            _IdEnd = idEnd
            ' A null code is stored as empty, while Texto is kept as given and may be Nothing.
            _CodEnd = If(codEnd, "")
            _Texto = texto
        End Sub

        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

    Private NotInheritable Class ItemNivel
        Public ReadOnly Property Texto As String
        Public ReadOnly Property Nivel As InformesPorDiaConsultas.NivelJerarquia

        Public Sub New(texto As String, nivel As InformesPorDiaConsultas.NivelJerarquia)
            _Texto = texto
            _Nivel = nivel
        End Sub

        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

    Private NotInheritable Class ItemModoMetrica
        Public ReadOnly Property Texto As String
        Public ReadOnly Property Modo As InformesPorDiaConsultas.ModoMetricaBacklog

        Public Sub New(texto As String, modo As InformesPorDiaConsultas.ModoMetricaBacklog)
            _Texto = texto
            _Modo = modo
        End Sub

        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

    ''' <summary>
    ''' Both Valor and Texto are stored as empty when passed null, so they are never Nothing.
    ''' </summary>
    Private NotInheritable Class ItemTecnicaRx
        Public ReadOnly Property Valor As String
        Public ReadOnly Property Texto As String

        Public Sub New(valor As String, texto As String)
            _Valor = If(valor, "")
            _Texto = If(texto, "")
        End Sub

        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

#End Region

End Class
