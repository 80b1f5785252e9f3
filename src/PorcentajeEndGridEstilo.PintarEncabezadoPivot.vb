' Paints the two-band column headers of the pivot-style grids and supplies small helpers for
' widths and cell integers. PintarEncabezadoEndPivot takes over painting of each header cell. It
' fills an upper band with the group color and a lower band with the metric color, then writes the
' header text or the metric subtitle from SubtituloMetricaEndEnGrid. When it reaches the last
' column of a group, RectSuperiorGrupoEnd gives the rectangle covering every visible column of
' that group, so the group title is drawn once across the whole span.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Windows.Forms

Partial Public Module PorcentajeEndGridEstilo

    ''' <summary>
    ''' Returns the upper-band rectangle covering all visible columns of group pref, at height y
    ''' with height alto, or Rectangle.Empty when none match. In the detail-scope summary grid,
    ''' columns are matched through PrefResumenColumna against the codes read from the Tag. In other
    ''' grids the names are pref plus each metric suffix.
    ''' </summary>
    Private Function RectSuperiorGrupoEnd(dgv As DataGridView,
                                          pref As String,
                                          y As Integer,
                                          alto As Integer) As Rectangle
        ' A blank prefix means the column belongs to no group, so there is nothing to span.
        If String.IsNullOrWhiteSpace(pref) Then Return Rectangle.Empty

        Dim cols As New List(Of DataGridViewColumn)()
        If EsGridResumenAmbitoDetalle(dgv) Then
            ' "general" is a single total column, so its own rectangle is the span and no group
            ' matching is done.
            If String.Equals(pref, "general", StringComparison.OrdinalIgnoreCase) Then
                If dgv.Columns.Contains("general") AndAlso dgv.Columns("general").Visible Then
                    Dim rRes As Rectangle = dgv.GetColumnDisplayRectangle(dgv.Columns("general").Index, True)
                    If rRes.Width > 0 Then
                        Return New Rectangle(rRes.Left, y, rRes.Width, alto)
                    End If
                End If
                Return Rectangle.Empty
            End If
            Dim codsGrupo As IList(Of String) = ObtenerCodEndsDesdeTag(dgv)
            For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(x) x.DisplayIndex)
                If c.Visible AndAlso
                   String.Equals(PorcentajeEndMarcajeResumen.PrefResumenColumna(c.Name, codsGrupo), pref, StringComparison.OrdinalIgnoreCase) Then
                    cols.Add(c)
                End If
            Next
        Else
            ' For example, with suffixes "_req" and "_ok", pref "A" looks up "A_req" and "A_ok".
            ' Missing or hidden columns are simply skipped.
            Dim suf = SufijosMetricaEndEnGrid(dgv)
            For Each s In suf
                Dim name = pref & s
                If dgv.Columns.Contains(name) AndAlso dgv.Columns(name).Visible Then cols.Add(dgv.Columns(name))
            Next
        End If
        If cols.Count = 0 Then Return Rectangle.Empty

        ' The ends are picked by DisplayIndex, not Index, so a reordered grid still spans from the
        ' leftmost to the rightmost column on screen.
        Dim ordenadas = cols.OrderBy(Function(c) c.DisplayIndex).ToList()
        Dim colIni = ordenadas(0).Index
        Dim colFin = ordenadas(ordenadas.Count - 1).Index

        ' With cutOverflow True, a column scrolled out of view yields zero width, which the next
        ' check relies on.
        Dim r1 = dgv.GetColumnDisplayRectangle(colIni, True)
        Dim r2 = dgv.GetColumnDisplayRectangle(colFin, True)

        ' Both ends are on screen, so the span runs from the first column's left edge to the last
        ' one's right edge. For example, Left 100 and Right 340 give width 240. The width never
        ' drops below 1.
        If r1.Width > 0 AndAlso r2.Width > 0 Then
            Return New Rectangle(r1.Left, y, Math.Max(1, r2.Right - r1.Left), alto)
        End If

        ' At least one end is off screen. This walks the visible columns in display order from the
        ' row-header edge, shifted by the scroll offset, to find where the first group column
        ' starts; that start can be negative. The width is the sum of the group's column widths.
        Dim xLeft = dgv.RowHeadersWidth - dgv.HorizontalScrollingOffset
        For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(x) x.DisplayIndex)
            If Not c.Visible Then Continue For
            If c.Index = colIni Then
                Dim w As Integer = ordenadas.Sum(Function(c2) c2.Width)
                Return New Rectangle(xLeft, y, Math.Max(1, w), alto)
            End If
            xLeft += c.Width
        Next

        Return Rectangle.Empty
    End Function

    ''' <summary>
    ''' Sets Handled so the grid's default header drawing is skipped and everything below is drawn
    ''' by hand.
    ''' </summary>
    Private Sub PintarEncabezadoEndPivot(dgv As DataGridView, e As DataGridViewCellPaintingEventArgs)
        e.Handled = True
        e.PaintBackground(e.ClipBounds, False)

        Dim r = e.CellBounds
        Dim g = e.Graphics
        Dim fore = ColorCabeceraTexto
        ' The upper band is half the cell, but at least 20 px. A 50 px header splits 25/25, while
        ' a 30 px header splits 20/10.
        Dim altoSuperior As Integer = Math.Max(20, r.Height \ 2)
        Dim nombra As String = dgv.Columns(e.ColumnIndex).Name

        Dim rectSuperior As New Rectangle(r.X, r.Y, r.Width, altoSuperior)
        Dim rectInferior As New Rectangle(r.X, r.Y + altoSuperior, r.Width, r.Height - altoSuperior)

        Dim esMetrica As Boolean = EsColumnaMetricaEndEnGrid(dgv, nombra)
        ' Non-metric columns get index -1, so both bands fall back to the plain header color.
        Dim idxGrupo As Integer = If(esMetrica, IndiceGrupoEndColumna(dgv, nombra), -1)
        Dim colorSuperior As Color = If(idxGrupo >= 0, ColorFondoEndCabeceraIndice(idxGrupo), ColorCabecera)
        Dim colorInferior As Color = If(idxGrupo >= 0, ColorFondoEndGrupoIndice(idxGrupo), ColorCabecera)

        Using bSup As New SolidBrush(colorSuperior)
            g.FillRectangle(bSup, rectSuperior)
        End Using
        Using bInf As New SolidBrush(colorInferior)
            g.FillRectangle(bInf, rectInferior)
        End Using

        ' Metric columns get no full box. They draw a line at the band boundary in the upper
        ' color, a bottom border, and a right border on the lower band only for the group's last
        ' column. This way adjacent columns of a group read as one block.
        If esMetrica Then
            Using pSup As New Pen(colorSuperior)
                g.DrawLine(pSup, r.X, r.Y + altoSuperior, r.Right - 1, r.Y + altoSuperior)
            End Using
            Using p As New Pen(Color.FromArgb(180, 195, 215))
                g.DrawLine(p, r.X, r.Bottom - 1, r.Right - 1, r.Bottom - 1)
                If EsUltimaColumnaGrupoEnd(dgv, nombra) Then
                    g.DrawLine(p, r.Right - 1, r.Y + altoSuperior, r.Right - 1, r.Bottom - 1)
                End If
            End Using
        Else
            Using p As New Pen(Color.FromArgb(180, 195, 215))
                g.DrawRectangle(p, r.X, r.Y, r.Width - 1, r.Height - 1)
            End Using
        End If

        ' For the anchor column, the header text is used, or the column name if the header text is
        ' Nothing. With no rows, separators are also drawn from the header bottom down to the
        ' height given by AlturaInferiorGridEndPivot.
        Dim colAnclaVal As String = ColumnaAnclaEndPivot(dgv)
        If String.Equals(nombra, colAnclaVal, StringComparison.Ordinal) Then
            Dim textoAncla As String = If(dgv.Columns(colAnclaVal).HeaderText, colAnclaVal)
            TextRenderer.DrawText(g, textoAncla, FuenteCabecera, r, fore,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            If dgv.Rows.Count = 0 Then
                PintarSeparadoresEnRango(dgv, g, dgv.ColumnHeadersHeight,
                                         AlturaInferiorGridEndPivot(dgv, dgv.ColumnHeadersHeight))
            End If
            Return
        End If

        ' The unions total column always shows this fixed label, whatever its HeaderText.
        If String.Equals(nombra, "total_uniones", StringComparison.Ordinal) Then
            TextRenderer.DrawText(g, "Uniones", FuenteCabecera, r, fore,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            Return
        End If

        ' In detail, rules and lab-debt grids, non-metric columns show their HeaderText. If it is
        ' blank, control falls through, and since esMetrica is False nothing more is drawn: only
        ' the background and border remain.
        If EsGridDetallePivot(dgv) AndAlso Not esMetrica Then
            Dim tDet As String = dgv.Columns(nombra).HeaderText
            If Not String.IsNullOrWhiteSpace(tDet) Then
                TextRenderer.DrawText(g, tDet, FuenteCabecera, r, fore,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
                Return
            End If
        ElseIf EsGridReglasPivot(dgv) AndAlso Not esMetrica Then
            Dim tReg As String = dgv.Columns(nombra).HeaderText
            If Not String.IsNullOrWhiteSpace(tReg) Then
                TextRenderer.DrawText(g, tReg, FuenteCabecera, r, fore,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
                Return
            End If
        ElseIf EsGridDeudaLaboratorio(dgv) AndAlso Not esMetrica Then
            Dim tDeuda As String = dgv.Columns(nombra).HeaderText
            If Not String.IsNullOrWhiteSpace(tDeuda) Then
                TextRenderer.DrawText(g, tDeuda, FuenteCabecera, r, fore,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
                Return
            End If
        End If

        If esMetrica Then
            ' The subtitle goes in the lower band on a single line. An empty subtitle draws
            ' nothing there.
            Dim sub_ = SubtituloMetricaEndEnGrid(dgv, nombra)
            If Not String.IsNullOrEmpty(sub_) Then
                TextRenderer.DrawText(g, sub_, FuenteNormal, rectInferior, fore,
                                      TextFormatFlags.HorizontalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter)
            End If
            ' The group title is drawn only from the group's last column, over a rectangle that
            ' reaches past this cell. The clip is widened to that rectangle and then restored, so
            ' later drawing keeps the original clip.
            If EsUltimaColumnaGrupoEnd(dgv, nombra) Then
                Dim codsGrupo As IList(Of String) = ResolverCodEndsGrupoEnd(dgv)
                Dim prefGrupo As String = PrefEndColumna(nombra, codsGrupo)
                Dim tituloGrupo2 As String = TituloEndGrupo(prefGrupo, codsGrupo)
                Dim rGrupo As Rectangle = RectSuperiorGrupoEnd(dgv, prefGrupo, r.Y, altoSuperior)
                If rGrupo.Width > 0 AndAlso Not String.IsNullOrEmpty(tituloGrupo2) Then
                    Dim estado = g.Save()
                    g.SetClip(rGrupo)
                    TextRenderer.DrawText(g, tituloGrupo2, FuenteCabecera, rGrupo, fore,
                                          TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                                          TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis)
                    g.Restore(estado)
                End If
            End If

            ' Separator columns draw vertical separators over the header height. When the grid has
            ' no rows, they also continue below the header.
            If EsSeparadorGrupoEnd(dgv, nombra) Then
                PintarSeparadoresEnRango(dgv, g, r.Y, r.Bottom)
                If dgv.Rows.Count = 0 Then
                    PintarSeparadoresEnRango(dgv, g, r.Bottom, AlturaInferiorGridEndPivot(dgv, r.Bottom))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Picks the lower-band label by grid kind, checked in this order: summary, detail, rules, lab
    ''' debt, then the circuit fallback. Suffix tests are ordinal and case-sensitive. No match
    ''' returns "", which the painter treats as no subtitle. In the summary grid, "general" gives
    ''' "Total". Other columns give their parsed percentage key plus "%", or "" when they have no
    ''' key.
    ''' </summary>
    Private Function SubtituloMetricaEndEnGrid(dgv As DataGridView, nombreColumna As String) As String
        If EsGridResumenAmbitoDetalle(dgv) Then
            If String.Equals(nombreColumna, "general", StringComparison.Ordinal) Then Return "Total"
            Dim k As String = PorcentajeEndMarcajeResumen.PctKeyResumenColumna(nombreColumna, ObtenerCodEndsDesdeTag(dgv))
            If k = "" Then Return ""
            Return PorcentajeEndMarcajeResumen.ParsePctColKey(k) & "%"
        End If
        If EsGridDetallePivot(dgv) Then
            If nombreColumna.EndsWith("_pct", StringComparison.Ordinal) Then Return "%end"
            If nombreColumna.EndsWith("_req", StringComparison.Ordinal) Then Return "req"
            If nombreColumna.EndsWith("_estado", StringComparison.Ordinal) Then Return "estado"
            If nombreColumna.EndsWith("_confirmado", StringComparison.Ordinal) Then Return "confirmado"
            If nombreColumna.EndsWith("_batch", StringComparison.Ordinal) Then Return "batch"
            Return ""
        End If
        If EsGridReglasPivot(dgv) Then
            If nombreColumna.EndsWith("_pct", StringComparison.Ordinal) Then Return "%"
            Return ""
        End If
        If EsGridDeudaLaboratorio(dgv) Then
            If nombreColumna.EndsWith(SufijoRemesasDeudaLab, StringComparison.Ordinal) Then Return "remesas"
            If nombreColumna.EndsWith(SufijoUnionesDeudaLab, StringComparison.Ordinal) Then Return "uniones"
            Return ""
        End If
        Return SubtituloMetricaAmbitoCircuito(nombreColumna)
    End Function

    ''' <summary>
    ''' The fallback for circuit-scope grids maps the _req, _ok and _pte suffixes to short
    ''' capitalised labels.
    ''' </summary>
    Private Function SubtituloMetricaAmbitoCircuito(nombreColumna As String) As String
        If nombreColumna.EndsWith("_req", StringComparison.Ordinal) Then Return "Req"
        If nombreColumna.EndsWith("_ok", StringComparison.Ordinal) Then Return "Ok"
        If nombreColumna.EndsWith("_pte", StringComparison.Ordinal) Then Return "Pte"
        Return ""
    End Function

    ''' <summary>
    ''' Sums the on-screen widths of columns with Index colIni through colFin, inclusive.
    ''' Out-of-range indexes and columns not currently displayed add nothing. The result is at least
    ''' 1, so an empty or fully scrolled-out range returns 1 rather than 0.
    ''' </summary>
    Private Function AnchoColumnasDisplay(dgv As DataGridView, colIni As Integer, colFin As Integer) As Integer
        Dim w As Integer = 0
        For i As Integer = colIni To colFin
            If i < 0 OrElse i >= dgv.Columns.Count Then Continue For
            Dim r = dgv.GetColumnDisplayRectangle(i, True)
            If r.Width > 0 Then w += r.Width
        Next
        Return Math.Max(w, 1)
    End Function

    ''' <summary>
    ''' Nothing, DBNull and blank text give 0. The text is trimmed, then parsed as a plain integer
    ''' in the invariant culture and next in the current culture. Anything else, such as "12.5",
    ''' free text or a value outside the Integer range, also gives 0.
    ''' </summary>
    Private Function LeerEnteroCeldaGrid(valor As Object) As Integer
        If valor Is Nothing OrElse IsDBNull(valor) Then Return 0
        Dim s As String = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim()
        If s = "" Then Return 0
        Dim n As Integer
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
        If Integer.TryParse(s, n) Then Return n
        Return 0
    End Function

End Module
