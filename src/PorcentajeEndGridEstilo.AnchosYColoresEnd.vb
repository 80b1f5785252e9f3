' Sizes, colours and configures the report grids. Column widths come from measuring a capped
' sample of cell texts, and each width is clamped to a minimum and maximum. Each END code gets a
' palette index that picks the background, header and selection colours of its columns. Group
' separators are drawn as vertical lines. The ámbito-circuito event handlers forward to the END
' pivot ones, so both grids behave alike. The shared colours, palettes and fonts are read-only
' module state. The public Configurar* routines hide id columns, set titles, order, alignment and
' number formats.
Partial Public Module PorcentajeEndGridEstilo

    ''' <summary>
    ''' Caps how many non-empty values are measured per column; rows with null or blank text are
    ''' skipped and do not count towards this limit.
    ''' </summary>
    Private Const MaxFilasMuestreoAnchoColumna As Integer = 200

    Private ReadOnly ColorFilaPar As Color
    Private ReadOnly ColorCabecera As Color
    Private ReadOnly ColorCabeceraTexto As Color
    Private ReadOnly ColorSeparadorGrupo As Color
    Private ReadOnly ColorSeleccion As Color
    ''' <summary>
    ''' Indexed by the END palette index modulo its length, so any non-negative index wraps around
    ''' onto an existing colour.
    ''' </summary>
    Private ReadOnly PaletaFondoEndGrupo As Color()
    ''' <summary>
    ''' Header counterpart of the group palette; it is also reused as the selection colour of END
    ''' columns.
    ''' </summary>
    Private ReadOnly PaletaFondoEndCabecera As Color()
    Private ReadOnly FuenteCabecera As Font

    ' =========================================================================
    '   ANCHO AUTOMÁTICO DE COLUMNAS EN AMBITOS (cod_isometrico / cod_circuito)
    '
    '   Calcula el ancho de cada columna a partir de los datos del grid,
    '   recorriendo sólo una muestra de filas (MaxFilasMuestreoAnchoColumna)
    '   y limitando el ancho máximo para que un valor muy largo no deje sin
    '   espacio al resto del grid.
    ' =========================================================================

    Private Sub AjustarAnchoColumnasAmbitoIsometrico(ByVal dgv As System.Windows.Forms.DataGridView, ByVal codEnds As System.Collections.Generic.IList(Of String))

        ' A null grid or a grid without columns is left untouched.
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Exit Sub

        If dgv.Columns.Contains("cod_isometrico") Then
            ' Measured with the bold font, padding 12 and clamped to 90–520 px; for example, a
            ' code measuring 600 px gets 520, and a 40 px code gets 90.
            Dim anchoIso As Integer = AnchoMaximoCeldaColumna(dgv, "cod_isometrico", FuenteNegrita, 12, 90, 520)
            dgv.Columns("cod_isometrico").Width = anchoIso
        End If

        If dgv.Columns.Contains("total_uniones") Then
            ' The header and the extra word "Uniones" are measured too, so the column is never
            ' narrower than that word, and it stays within 52–90 px.
            dgv.Columns("total_uniones").Width = AnchoMaximoCeldaColumna(dgv, "total_uniones", FuenteNormal, 12, 52, 90, True, New String() {"Uniones"})
        End If

        If codEnds IsNot Nothing Then
            For Each ce As String In codEnds
                ' Each END yields up to three metric columns named from SafeCodEndCol plus _req,
                ' _ok or _pte; combinations not present in the grid are skipped.
                Dim safe As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(ce)
                For Each sufijo As String In New String() {"_req", "_ok", "_pte"}
                    Dim colName As String = safe & sufijo
                    ' Metric columns hold short values, so they are clamped to the narrow range
                    ' 28–120 px.
                    If dgv.Columns.Contains(colName) Then dgv.Columns(colName).Width = AnchoMaximoCeldaColumna(dgv, colName, FuenteNormal, 12, 28, 120)
                Next
            Next
        End If

    End Sub

    Private Sub OnGridAmbitoCircuitoResize(ByVal sender As Object, ByVal e As EventArgs)
        ' The circuit grid reuses the pivot grid's resize behaviour unchanged.
        OnGridEndPivotResize(sender, e)
    End Sub

    Private Sub RellenarAnchoGridAmbitoCircuito(ByVal dgv As System.Windows.Forms.DataGridView)
        ' Delegates width filling to the pivot grid logic so both grids fill the available width
        ' in the same way.
        RellenarAnchoGridEndPivot(dgv)
    End Sub

    Private Sub OnGridAmbitoCircuitoRowPostPaint(ByVal sender As Object, ByVal e As DataGridViewRowPostPaintEventArgs)
        ' Row post-painting, including the group separators, is shared with the pivot grid.
        OnGridEndPivotRowPostPaint(sender, e)
    End Sub

    Private Function AlturaInferiorGridAmbitoCircuito(ByVal dgv As System.Windows.Forms.DataGridView, ByVal yDesde As Integer) As Integer
        ' The bottom-height calculation is the pivot grid's, applied from yDesde.
        Return AlturaInferiorGridEndPivot(dgv, yDesde)
    End Function

    Private Function AlturaScrollHorizontal(ByVal dgv As System.Windows.Forms.DataGridView) As Integer

        ' El scroll horizontal (HScrollBar) es un control hijo del propio
        ' DataGridView; si está visible se devuelve su altura.
        If dgv Is Nothing Then Return 0

        ' The first visible HScrollBar among the grid's child controls gives the height; a hidden
        ' scroll bar, or none, yields 0.
        For Each ctrl As System.Windows.Forms.Control In dgv.Controls
            If TypeOf ctrl Is System.Windows.Forms.HScrollBar AndAlso ctrl.Visible Then
                Return ctrl.Height
            End If
        Next

        Return 0

    End Function

    Private Function ColorFondoEndGrupoIndice(ByVal indice As Integer) As Color
        ' A negative index means the column belongs to no END group, so the plain even-row colour
        ' is used.
        If indice < 0 Then
            Return ColorFilaPar
        End If
        ' Example: with a palette of 4 colours, index 6 maps to entry 2.
        Return PaletaFondoEndGrupo(indice Mod PaletaFondoEndGrupo.Length)
    End Function

    Private Function ColorFondoEndCabeceraIndice(ByVal indice As Integer) As Color
        ' Non-group columns fall back to the standard header colour.
        If indice < 0 Then
            Return ColorCabecera
        End If
        Return PaletaFondoEndCabecera(indice Mod PaletaFondoEndCabecera.Length)
    End Function

    ''' <summary>
    ''' Even rows are lightened by 10 per channel, capped at 255, and odd rows darkened by 14,
    ''' floored at 0. For example, (250,100,5) becomes (255,110,15) when par and (236,86,0)
    ''' otherwise. FromArgb with three channels yields a fully opaque colour.
    ''' </summary>
    Private Function AjustarTonoFilaEnd(ByVal base As Color, ByVal par As Boolean) As Color
        If par Then
            Return Color.FromArgb(Math.Min(255, base.R + 10), Math.Min(255, base.G + 10), Math.Min(255, base.B + 10))
        Else
            Return Color.FromArgb(Math.Max(0, base.R - 14), Math.Max(0, base.G - 14), Math.Max(0, base.B - 14))
        End If
    End Function

    Private Function ColorFondoEndGrupoIndiceFila(ByVal indice As Integer, ByVal par As Boolean) As Color
        ' Combines the group colour lookup with the even/odd tone shift; a negative index shifts
        ' ColorFilaPar.
        Return AjustarTonoFilaEnd(ColorFondoEndGrupoIndice(indice), par)
    End Function

    Private Function ColorSeleccionEndIndice(ByVal indice As Integer) As Color
        ' Without a group the standard selection colour applies; with one, the selection uses the
        ' group's header colour so selected cells match their header.
        If indice < 0 Then
            Return ColorSeleccion
        End If
        Return ColorFondoEndCabeceraIndice(indice)
    End Function

    Private Function EsColumnaEndResumenBatch(ByVal nombreColumna As String) As Boolean
        ' Any column is treated as an END column except grupo, orden, Total and names starting
        ' with id_; comparisons are ordinal and therefore case-sensitive.
        Return Not String.Equals(nombreColumna, "grupo", StringComparison.Ordinal) AndAlso _
               Not String.Equals(nombreColumna, "orden", StringComparison.Ordinal) AndAlso _
               Not String.Equals(nombreColumna, "Total", StringComparison.Ordinal) AndAlso _
               Not nombreColumna.StartsWith("id_", StringComparison.Ordinal)
    End Function

    Private Function ResolverCodEndsResumenBatch(ByVal dgv As System.Windows.Forms.DataGridView) As System.Collections.Generic.IList(Of String)
        Dim codEnds As New List(Of String)
        If dgv Is Nothing Then Return codEnds

        ' Columns are walked in DisplayIndex order so the resulting list follows on-screen order,
        ' and hidden columns are left out.
        For Each col As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(c) c.DisplayIndex)
            If col.Visible AndAlso EsColumnaEndResumenBatch(col.Name) Then
                codEnds.Add(col.Name)
            End If
        Next

        Return codEnds
    End Function

    Private Function IndiceEndResumenBatchColumna(ByVal dgv As System.Windows.Forms.DataGridView, ByVal nombreColumna As String) As Integer
        ' Non-END columns get -1, which the colour helpers map to the default colours.
        If Not EsColumnaEndResumenBatch(nombreColumna) Then Return -1

        Return IndicePaletaCodEnd(nombreColumna)
    End Function

    Private Sub AplicarEstiloEndResumenBatch(ByVal dgv As System.Windows.Forms.DataGridView, ByVal codEnds As System.Collections.Generic.IList(Of String))

        ' Nothing is styled unless both the grid and the END list are present.
        If dgv Is Nothing OrElse codEnds Is Nothing Then Exit Sub

        ' Iterates the list as returned by ListaEndsCanonica; ENDs with no matching column are
        ' skipped.
        For Each codEnd As String In ListaEndsCanonica(codEnds)

            Dim indice As Integer = IndicePaletaCodEnd(codEnd)
            Dim ce As String = codEnd

            If Not dgv.Columns.Contains(ce) Then Continue For

            With dgv.Columns(ce)

                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                ' Cells use the lightened (par) tone of the group colour, while the header takes
                ' the unshifted palette colour.
                .DefaultCellStyle.BackColor = ColorFondoEndGrupoIndiceFila(indice, True)
                .DefaultCellStyle.SelectionBackColor = ColorSeleccionEndIndice(indice)
                .DefaultCellStyle.SelectionForeColor = Color.Black
                .HeaderCell.Style.BackColor = ColorFondoEndCabeceraIndice(indice)
                .HeaderCell.Style.ForeColor = ColorCabeceraTexto
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .HeaderCell.Style.Font = FuenteCabecera

            End With

        Next

        ' Total and grupo keep the neutral header colour rather than a palette colour, which sets
        ' them apart from the END columns.
        If dgv.Columns.Contains("Total") Then
            With dgv.Columns("Total")
                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                .HeaderCell.Style.BackColor = ColorCabecera
                .HeaderCell.Style.ForeColor = ColorCabeceraTexto
                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                .HeaderCell.Style.Font = FuenteCabecera
            End With
        End If

        If dgv.Columns.Contains("grupo") Then
            With dgv.Columns("grupo")
                .HeaderCell.Style.BackColor = ColorCabecera
                .HeaderCell.Style.ForeColor = ColorCabeceraTexto
                .HeaderCell.Style.Font = FuenteCabecera
            End With
        End If

    End Sub

    Private Function IndiceGrupoEndColumna(ByVal dgv As System.Windows.Forms.DataGridView, ByVal nombreColumna As String) As Integer

        ' Returns -1 when the column is not an END metric, when no ENDs can be resolved, or when
        ' no prefix matches. Otherwise it returns the palette index of the END resolved from the
        ' column's prefix.
        If Not EsColumnaMetricaEndEnGrid(dgv, nombreColumna) Then Return -1

        Dim codEnds As System.Collections.Generic.IList(Of String) = ResolverCodEndsGrupoEnd(dgv)
        If codEnds Is Nothing OrElse codEnds.Count = 0 Then Return -1

        Dim pref As String = PrefEndColumna(nombreColumna, codEnds)
        If String.IsNullOrWhiteSpace(pref) Then Return -1

        Return IndicePaletaCodEnd(ResolverCodEndDesdePref(pref, codEnds))

    End Function

    Private Sub OnGridAmbitoCircuitoScroll(ByVal sender As Object, ByVal e As ScrollEventArgs)
        OnGridEndPivotScroll(sender, e)
    End Sub

    Private Sub PintarSeparadoresEnRango(ByVal dgv As System.Windows.Forms.DataGridView, ByVal g As Graphics, ByVal yTop As Integer, ByVal yBottom As Integer)

        ' An empty or inverted vertical range draws nothing.
        If yBottom <= yTop Then Exit Sub

        ' Only visible columns that EsSeparadorGrupoEnd marks as group starts receive a line.
        For Each col As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(c) c.DisplayIndex)

            If Not col.Visible Then Continue For
            If Not PorcentajeEndGridEstilo.EsSeparadorGrupoEnd(dgv, col.Name) Then Continue For

            ' With cutOverflow True the rectangle covers only the visible part of the column, so a
            ' column scrolled out of view has zero width and is skipped.
            Dim rectCelda As Rectangle = dgv.GetColumnDisplayRectangle(col.Index, True)
            If rectCelda.Width <= 0 Then Continue For

            ' A 3 px line is drawn just inside the column's left edge, from yTop to yBottom-1, so
            ' the bottom bound is exclusive.
            Dim x As Integer = rectCelda.Left + 1
            ' A pen is created per separator and disposed at once by the Using block.
            Using pen As New Pen(ColorSeparadorGrupo, 3)
                g.DrawLine(pen, x, yTop, x, yBottom - 1)
            End Using

        Next

    End Sub

    Private Function EsColumnaMetricaAmbitoCircuito(ByVal nombreColumna As String) As Boolean
        ' A metric column is one whose name ends in _req, _ok or _pte, matched ordinally.
        Return nombreColumna.EndsWith("_req", StringComparison.Ordinal) OrElse _
               nombreColumna.EndsWith("_ok", StringComparison.Ordinal) OrElse _
               nombreColumna.EndsWith("_pte", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Mirrors the isométrico sizing, with cod_circuito as the bold key column clamped to 90–520
    ''' px.
    ''' </summary>
    Private Sub AjustarAnchoColumnasAmbitoCircuito(ByVal dgv As System.Windows.Forms.DataGridView, ByVal codEnds As System.Collections.Generic.IList(Of String))

        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Exit Sub

        If dgv.Columns.Contains("cod_circuito") Then
            Dim anchoCircuito As Integer = AnchoMaximoCeldaColumna(dgv, "cod_circuito", FuenteNegrita, 12, 90, 520)
            dgv.Columns("cod_circuito").Width = anchoCircuito
        End If

        If dgv.Columns.Contains("total_uniones") Then
            dgv.Columns("total_uniones").Width = AnchoMaximoCeldaColumna(dgv, "total_uniones", FuenteNormal, 12, 52, 90, True, New String() {"Uniones"})
        End If

        If codEnds IsNot Nothing Then
            For Each ce As String In codEnds
                Dim safe As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(ce)
                For Each sufijo As String In New String() {"_req", "_ok", "_pte"}
                    Dim colName As String = safe & sufijo
                    If dgv.Columns.Contains(colName) Then dgv.Columns(colName).Width = AnchoMaximoCeldaColumna(dgv, colName, FuenteNormal, 12, 28, 120)
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' The width starts at minAncho and grows to the widest measured text among the header
    ''' (optional), the extra texts and a sample of values. It is then clamped to maxAncho when that
    ''' is positive. Values come from dtFuente when it has the column, otherwise from the grid rows.
    ''' </summary>
    Private Function AnchoMaximoCeldaColumna(ByVal dgv As System.Windows.Forms.DataGridView, _
                                             ByVal nombreColumna As String, _
                                             ByVal fuente As System.Drawing.Font, _
                                             ByVal pad As Integer, _
                                             ByVal minAncho As Integer, _
                                             ByVal maxAncho As Integer, _
                                             Optional ByVal incluirCabecera As Boolean = False, _
                                             Optional ByVal textosExtra As System.Collections.Generic.IEnumerable(Of String) = Nothing, _
                                             Optional ByVal dtFuente As System.Data.DataTable = Nothing) As Integer

        ' Ancho de una columna del grid.
        ' Incluye opcionalmente la cabecera, los textos extra indicados y una
        ' muestra de valores (del DataTable fuente si se pasa, si no del grid),
        ' con un tope máximo para que un texto aislado muy largo no deje sin
        ' espacio al resto del grid.

        Dim ancho As Integer = minAncho

        ' Incluir cabecera
        If incluirCabecera AndAlso dgv.Columns.Contains(nombreColumna) Then
            ' A null header text is treated as empty, and whitespace-only headers are not
            ' measured.
            Dim hdr As String = (If(dgv.Columns(nombreColumna).HeaderText, "")).Trim()
            If hdr <> "" Then
                ancho = Math.Max(ancho, MedirTextoCelda(hdr, fuente, pad))
            End If
        End If

        ' Incluir textos extra
        If textosExtra IsNot Nothing Then
            For Each ext As String In textosExtra
                Dim trimExt As String = (If(ext, "")).Trim()
                If trimExt <> "" Then
                    ancho = Math.Max(ancho, MedirTextoCelda(trimExt, fuente, pad))
                End If
            Next
        End If

        ' Medir desde el DataTable fuente si se pasa, analizando sólo una
        ' muestra de filas.
        If dtFuente IsNot Nothing AndAlso dtFuente.Columns.Contains(nombreColumna) Then
            ' Only non-null, non-blank values count, so up to 200 values are measured even if more
            ' rows are scanned.
            Dim contMuestraFielTable As Integer = 0
            For Each row As DataRow In dtFuente.Rows
                If row.IsNull(nombreColumna) Then Continue For
                ' Values are converted with the invariant culture, so numbers and dates may be
                ' measured in a form different from what the grid displays.
                Dim txtFielTable As String = Convert.ToString(row(nombreColumna), System.Globalization.CultureInfo.InvariantCulture).Trim()
                If txtFielTable = "" Then Continue For
                ancho = Math.Max(ancho, MedirTextoCelda(txtFielTable, fuente, pad))
                contMuestraFielTable += 1
                If contMuestraFielTable >= MaxFilasMuestreoAnchoColumna Then Exit For
            Next
        Else
            ' Si no hay DataTable, leemos desde el grid.
            Dim contMuestra As Integer = 0
            For Each fila As DataGridViewRow In dgv.Rows
                If fila.IsNewRow Then Continue For
                ' If the column is missing, every row is skipped and the width comes only from
                ' minAncho and the extra texts.
                If Not dgv.Columns.Contains(nombreColumna) Then Continue For
                Dim celda As DataGridViewCell = fila.Cells(nombreColumna)
                Dim txtGrid As String = ""
                Try
                    ' FormattedValue reflects the column's Format; if reading it throws, the raw
                    ' Value is measured instead.
                    Dim fv As Object = celda.FormattedValue
                    If fv IsNot Nothing AndAlso Not IsDBNull(fv) Then
                        txtGrid = Convert.ToString(fv, System.Globalization.CultureInfo.InvariantCulture).Trim()
                    End If
                Catch
                    Dim v As Object = celda.Value
                    If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                        txtGrid = Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture).Trim()
                    End If
                End Try
                If txtGrid = "" Then Continue For
                ancho = Math.Max(ancho, MedirTextoCelda(txtGrid, fuente, pad))
                contMuestra += 1
                If contMuestra >= MaxFilasMuestreoAnchoColumna Then Exit For
            Next
        End If

        ' A maxAncho of 0 or less means no upper bound. Example: min 28, max 120 and a measured
        ' 150 give 120. If maxAncho is below minAncho, minAncho wins.
        If maxAncho > 0 Then
            Return Math.Max(minAncho, Math.Min(maxAncho, ancho))
        End If
        Return Math.Max(minAncho, ancho)

    End Function

    Private Function MedirTextoCelda(ByVal texto As String, ByVal fuente As System.Drawing.Font, ByVal pad As Integer) As Integer

        ' The text is measured on a single line with no internal padding and no size limit, and
        ' pad is added afterwards; for example, a text measuring 45 px with pad 12 returns 57.
        Return System.Windows.Forms.TextRenderer.MeasureText(texto, fuente, New System.Drawing.Size(Integer.MaxValue, Integer.MaxValue), System.Windows.Forms.TextFormatFlags.SingleLine Or System.Windows.Forms.TextFormatFlags.NoPadding).Width + pad

    End Function

    ''' <summary>
    ''' Classification grid: hides id columns, applies short titles, formats the percentage column,
    ''' orders the columns and bolds the first visible one.
    ''' </summary>
    Public Sub ConfigurarGridClasificacion(ByVal dgv As System.Windows.Forms.DataGridView)

        OcultarColumnasId(dgv)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From { _
            {"especificacion", "Esp."}, _
            {"material", "Material"}, _
            {"tipo_union", "TU"}, _
            {"zona", "Zona"}, _
            {"diametro", "Ø"}, _
            {"cod_end", "END"}, _
            {"porcentaje", "%"}, _
            {"uniones", "Uniones"}, _
            {"end_requeridos", "Ensayos req."}, _
            {"end_realizados", "Ensayos ok"}})

        If dgv.Columns.Contains("porcentaje") Then
            ' "0.##" shows up to two decimals and drops trailing zeros: 12.5 shows as 12.5, and
            ' 12.0 shows as 12.
            dgv.Columns("porcentaje").DefaultCellStyle.Format = "0.##"
        End If

        ' material has a title but is not in the order list.
        OrdenarColumnas(dgv, New String() {"especificacion", "tipo_union", "zona", "diametro", "cod_end", "porcentaje", "uniones", "end_requeridos", "end_realizados"})
        PrimeraColumnaVisibleNegrita(dgv)

    End Sub

    ''' <summary>
    ''' Report of joints without a rule: titles, right-aligned counts, a filling hint column, then
    ''' column order and autosizing.
    ''' </summary>
    Public Sub ConfigurarGridInformeSinRegla(ByVal dgv As System.Windows.Forms.DataGridView)

        OcultarColumnasId(dgv)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From { _
            {"alcance", "Alcance"}, _
            {"cod_area", "Área"}, _
            {"cod_circuito", "Circuito"}, _
            {"cod_isometrico", "Isométrico"}, _
            {"cod_union", "Unión"}, _
            {"cod_linea", "Línea"}, _
            {"tecnico_calidad", "Téc. calidad"}, _
            {"campo_taller", "Campo/Taller"}, _
            {"especificacion", "Esp."}, _
            {"material", "Material"}, _
            {"tipo_union", "TU"}, _
            {"zona", "Zona"}, _
            {"diametro", "Ø"}, _
            {"uniones", "Uniones"}, _
            {"producida", "Soldada"}, _
            {"pista", "Qué falta / pista"}, _
            {"id_union_ejemplo", "Ej. id_union"}})

        For Each colName As String In New String() {"uniones", "producida", "id_union_ejemplo"}
            If dgv.Columns.Contains(colName) Then
                dgv.Columns(colName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        If dgv.Columns.Contains("pista") Then
            ' The hint column takes the remaining width but never goes below 280 px; its own Fill
            ' mode takes precedence over the grid-wide mode set further down.
            dgv.Columns("pista").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgv.Columns("pista").MinimumWidth = 280
        End If

        OrdenarColumnas(dgv, New String() {"alcance", "cod_area", "cod_circuito", "cod_isometrico", "cod_union", "cod_linea", "campo_taller", "especificacion", "tipo_union", "zona", "diametro", "material", "uniones", "producida", "pista", "id_union_ejemplo"})
        ' The other columns size to their displayed cells, so widths follow the visible rows only.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        PrimeraColumnaVisibleNegrita(dgv)

    End Sub

    ''' <summary>
    ''' Scope analysis grid with three columns; the orden column is hidden as well as the id
    ''' columns.
    ''' </summary>
    Public Sub ConfigurarGridAnalisisAlcance(ByVal dgv As System.Windows.Forms.DataGridView)

        OcultarColumnasId(dgv)

        If dgv.Columns.Contains("orden") Then
            dgv.Columns("orden").Visible = False
        End If

        AplicarTitulos(dgv, New Dictionary(Of String, String) From { _
            {"metrica", "Metrica"}, _
            {"valor", "Valor"}, _
            {"pct", "% / nota"}})

        OrdenarColumnas(dgv, New String() {"metrica", "valor", "pct"})

        If dgv.Columns.Contains("valor") Then
            dgv.Columns("valor").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If

        If dgv.Columns.Contains("pct") Then
            dgv.Columns("pct").DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End If

        If dgv.Columns.Contains("metrica") Then
            dgv.Columns("metrica").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgv.Columns("metrica").MinimumWidth = 220
        End If

        ' Grid-wide autosizing is turned off, so only metrica (Fill, minimum 220 px) adapts, and
        ' the other columns keep their widths.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        PrimeraColumnaVisibleNegrita(dgv)

    End Sub

    ''' <summary>
    ''' Per-dimension analysis: titles, order, right alignment for every numeric column and
    ''' one-decimal percentages.
    ''' </summary>
    Public Sub ConfigurarGridAnalisisDimension(ByVal dgv As System.Windows.Forms.DataGridView)

        OcultarColumnasId(dgv)
        AplicarTitulos(dgv, New Dictionary(Of String, String) From { _
            {"dimension", "Criterio"}, _
            {"uniones", "Uniones"}, _
            {"req", "Req."}, _
            {"marcadas", "Marcadas"}, _
            {"pct_marcadas", "% marc."}, _
            {"remesa", "Remesa"}, _
            {"ok_sin_informe", "Ok s/inf."}, _
            {"informe_liberadas", "Informe/ok"}, _
            {"rechazados", "Rechaz."}, _
            {"pendientes", "Pend."}, _
            {"pct_pendientes", "% pend."}, _
            {"sin_marcar", "Sin marcar"}, _
            {"pct_sin_marcar", "% s/marc."}, _
            {"pte_remesa", "Pte remesa"}, _
            {"pte_resultado", "Pte resultado"}})

        OrdenarColumnas(dgv, New String() {"dimension", "uniones", "req", "marcadas", "pct_marcadas", "remesa", "ok_sin_informe", "informe_liberadas", "rechazados", "pendientes", "pct_pendientes", "sin_marcar", "pct_sin_marcar", "pte_remesa", "pte_resultado"})

        For Each colName As String In New String() {"uniones", "req", "marcadas", "pct_marcadas", "remesa", "ok_sin_informe", "informe_liberadas", "rechazados", "pendientes", "pct_pendientes", "sin_marcar", "pct_sin_marcar", "pte_remesa", "pte_resultado"}
            If dgv.Columns.Contains(colName) Then
                dgv.Columns(colName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next

        For Each colPct As String In New String() {"pct_marcadas", "pct_pendientes", "pct_sin_marcar"}
            If dgv.Columns.Contains(colPct) Then
                ' "0.#" keeps at most one decimal, so 33.333 displays as 33.3, and 50 displays as
                ' 50.
                dgv.Columns(colPct).DefaultCellStyle.Format = "0.#"
            End If
        Next

        If dgv.Columns.Contains("dimension") Then
            ' The criterion column fills the free width with a 90 px minimum.
            dgv.Columns("dimension").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            dgv.Columns("dimension").MinimumWidth = 90
        End If

        ' Columns without their own mode size to their displayed cells.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        PrimeraColumnaVisibleNegrita(dgv)

    End Sub

End Module
