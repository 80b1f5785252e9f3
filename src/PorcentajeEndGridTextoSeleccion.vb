' Lets the user drag across the text of one DataGridView cell to highlight part of it, paints that
' highlight, and copies text to the clipboard. Mouse handlers keep a cell and a character range in
' shared fields; EstablecerSeleccion clamps the range and invalidates the cell; OnCellPainting
' draws the highlight from those fields. Ctrl+C and the public copy methods choose a source in a
' fixed order: the highlighted range, then the selected rows as TSV, then the whole text of the
' right-clicked or current cell. Pixel-to-character mapping and painting share the same padding,
' alignment flags and text measurement, so the highlight lines up with the characters that are
' hit.
Imports System.Text

Friend NotInheritable Class PorcentajeEndGridTextoSeleccion
    Private ReadOnly _dgv As DataGridView

    ''' <summary>
    ''' Cell that holds the text selection; -1 means none. The range fields below always refer to
    ''' this cell.
    ''' </summary>
    Private _row As Integer = -1
    Private _col As Integer = -1

    ' Celda sobre la que se hizo clic derecho (menú contextual).
    Private _celdaCtxRow As Integer = -1
    Private _celdaCtxCol As Integer = -1

    ''' <summary>
    ''' _anchor is the character index where the left button went down. _selStart and _selLen are
    ''' the normalised range built from the anchor and the current pointer, so _selStart is always
    ''' the lower end.
    ''' </summary>
    Private _anchor As Integer = 0
    Private _selStart As Integer = 0
    Private _selLen As Integer = 0
    Private _arrastrando As Boolean = False
    ''' <summary>
    ''' Set by any move inside the pressed cell while dragging; mouse-up uses it to tell a plain
    ''' click from a drag.
    ''' </summary>
    Private _huboArrastre As Boolean = False

    ''' <summary>
    ''' Alpha 200 of 255 lets the cell background show faintly through the highlight.
    ''' </summary>
    Private Shared ReadOnly ColorFondoSeleccion As Color = Color.FromArgb(200, 173, 214, 255)

    Public Sub New(dgv As DataGridView)
        _dgv = dgv
        ' With the grid's own copy disabled, Ctrl+C is left to OnKeyDown, so only the text or TSV
        ' built here reaches the clipboard.
        _dgv.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable

        AddHandler _dgv.CellMouseDown, AddressOf OnCellMouseDown
        AddHandler _dgv.CellMouseMove, AddressOf OnCellMouseMove
        AddHandler _dgv.CellMouseUp, AddressOf OnCellMouseUp
        AddHandler _dgv.CellPainting, AddressOf OnCellPainting
        ' Scrolling or rebinding drops the selection, because the stored indices and the measured
        ' range may no longer match what is shown.
        AddHandler _dgv.Scroll, AddressOf OnLimpiarSeleccion
        AddHandler _dgv.DataBindingComplete, AddressOf OnLimpiarSeleccion
        ' KeyDown en AÑADIR (no sustituir): Ctrl+C sin selección de texto copia
        ' las filas marcadas y, si no las hay, el texto apuntado.
        AddHandler _dgv.KeyDown, AddressOf OnKeyDown
    End Sub

    ' ----------- API pública para que el host decida el menú contextual -----------

    ''' <summary>Registra la celda del clic derecho para que "Copiar" actúe sobre ella
    ''' aunque no se haya seleccionado texto antes con el ratón.</summary>
    Public Sub NotificarClicDerecho(rowIndex As Integer, columnIndex As Integer)
        ' The indices are stored as given and checked only when ObtenerTextoCopiar reads them.
        ' They stay in effect until the next call.
        _celdaCtxRow = rowIndex
        _celdaCtxCol = columnIndex
    End Sub

    ''' <summary>Hay un tramo de texto seleccionado dentro de una celda (arrastre o
    ''' doble clic). En ese caso el copiado sin formato aplica sobre la selección.</summary>
    Public Function TieneSeleccionParcial() As Boolean
        ' A plain click leaves a zero-length range, so this is True only after a drag that covered
        ' at least one character.
        Return _selLen > 0
    End Function

    ''' <summary>Hay texto apuntado (por selección parcial o por clic derecho) que copiar.</summary>
    Public Function TieneTextoParaCopiar() As Boolean
        ' Runs the full fallback chain of ObtenerTextoCopiar, so it can be True with no partial
        ' selection if the right-clicked or current cell has text.
        Return ObtenerTextoCopiar() <> ""
    End Function

    ''' <summary>Hay filas seleccionadas y visibles que copiar.</summary>
    Public Function TieneFilasParaCopiar() As Boolean
        Return ContarFilasSeleccionadasVisibles() > 0
    End Function

    ''' <summary>Hay filas visibles en el grid para copiar.</summary>
    Public Function TieneGridVisibleParaCopiar() As Boolean
        Return ContarFilasGridVisibles() > 0
    End Function

    ''' <summary>Copia al portapapeles el tramo de texto seleccionado o, si no hay
    ''' selección parcial, el valor de la celda apuntada. Devuelve True si había
    ''' texto para copiar y se pudo escribir en el portapapeles.</summary>
    Public Function CopiarAlPortapapeles() As Boolean
        Dim texto As String = ObtenerTextoCopiar()
        If texto = "" Then Return False
        Return EstablecerPortapapelesTexto(texto)
    End Function

    ''' <summary>Copia al portapapeles todas las filas visibles seleccionadas en formato
    ''' TSV, para pegar ordenadamente en Excel/Word/Editor. Si no hay filas seleccionadas,
    ''' devuelve False y no toca el portapapeles.</summary>
    Public Function CopiarFilasSeleccionadasAlPortapapeles() As Boolean
        ' The header row is always included. The rows come from FilasSeleccionadasVisibles,
        ' already in grid order.
        Dim filas As List(Of DataGridViewRow) = FilasSeleccionadasVisibles()
        If filas.Count = 0 Then Return False

        Dim tsv As String = ConstruirTsv(filas, True)
        Return EstablecerPortapapelesTexto(tsv)
    End Function

    ''' <summary>
    ''' Same as the selected-rows copy, but over every visible row apart from the new-row
    ''' placeholder.
    ''' </summary>
    Public Function CopiarGridVisibleAlPortapapeles() As Boolean
        Dim filas As List(Of DataGridViewRow) = FilasGridVisibles()
        If filas.Count = 0 Then Return False

        Dim tsv As String = ConstruirTsv(filas, True)
        Return EstablecerPortapapelesTexto(tsv)
    End Function

    ''' <summary>Devuelve el texto a copiar: el tramo seleccionado si hay selección
    ''' parcial, o el contenido entero de la celda del clic derecho si no.</summary>
    Public Function ObtenerTextoCopiar() As String
        ' Selección parcial dentro de una celda (arrastre o doble clic)
        If _selLen > 0 AndAlso CeldaValida(_row, _col) Then
            Dim t = TextoCelda(_row, _col)
            ' The range was measured when the selection was made. If the cell text has since
            ' become shorter, the range no longer fits and the code falls through to the
            ' whole-cell copy.
            If _selStart >= 0 AndAlso _selStart + _selLen <= t.Length Then
                Return t.Substring(_selStart, _selLen)
            End If
        End If

        ' Sin selección: la celda apuntada por el clic derecho (o la celda actual)
        Dim r As Integer = _celdaCtxRow
        Dim c As Integer = _celdaCtxCol
        ' Fallback order: the right-clicked cell, then the grid's current cell. If neither is
        ' valid the result is an empty string.
        If Not CeldaValida(r, c) AndAlso _dgv.CurrentCell IsNot Nothing Then
            r = _dgv.CurrentCell.RowIndex
            c = _dgv.CurrentCell.ColumnIndex
        End If
        If CeldaValida(r, c) Then Return TextoCelda(r, c)
        Return ""
    End Function

    ' ----------- Eventos de ratón -----------

    Private Sub OnCellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Only the left button on a data cell starts a selection; header clicks have index -1 and
        ' are ignored.
        If e.Button <> MouseButtons.Left OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        _arrastrando = True
        _huboArrastre = False
        ' Invalidating before _row and _col change repaints the previous cell, so its highlight
        ' goes away.
        InvalidarCeldaActiva()
        _row = e.RowIndex
        _col = e.ColumnIndex

        Using g = _dgv.CreateGraphics()
            ' e.X is relative to the cell, which matches the cell-local text area that
            ' IndiceCaracterEnX builds.
            _anchor = IndiceCaracterEnX(g, _row, _col, e.X)
        End Using
        ' Anchor to anchor gives a length of zero, so nothing is highlighted until the pointer
        ' moves.
        EstablecerSeleccion(_anchor, _anchor)
    End Sub

    Private Sub OnCellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' The range grows only while the pointer stays in the pressed cell. Moves over other cells
        ' leave the last range as it is.
        If Not (_arrastrando AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso
                e.RowIndex = _row AndAlso e.ColumnIndex = _col) Then Return

        _huboArrastre = True
        Using g = _dgv.CreateGraphics()
            Dim pos As Integer = IndiceCaracterEnX(g, _row, _col, e.X)
            EstablecerSeleccion(_anchor, pos)
        End Using
    End Sub

    Private Sub OnCellMouseUp(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.Button <> MouseButtons.Left Then Return

        _arrastrando = False

        ' A release with no movement collapses the range to the anchor, which turns a click into a
        ' caret with no selection.
        If Not _huboArrastre AndAlso e.RowIndex = _row AndAlso e.ColumnIndex = _col Then
            EstablecerSeleccion(_anchor, _anchor)
        End If
    End Sub

    Private Sub OnCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Custom painting applies only to the cell that holds a non-empty range; every other cell
        ' paints normally.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse
           e.RowIndex <> _row OrElse e.ColumnIndex <> _col OrElse
           _selLen <= 0 Then Return

        ' The cell is painted in full first and the highlight is laid over it. Setting Handled
        ' stops the grid from painting over the overlay.
        e.Paint(e.ClipBounds, DataGridViewPaintParts.All)
        Dim texto = TextoCelda(_row, _col)
        If texto <> "" Then
            Dim estilo = e.CellStyle
            Dim bounds = e.CellBounds
            Dim g = e.Graphics
            PintarSeleccionTexto(g, bounds, estilo, texto, _selStart, _selLen)
        End If
        e.Handled = True
    End Sub

    ''' <summary>Ctrl+C: copia el texto apuntado, o si no hay, las filas marcadas del grid.</summary>
    Private Sub OnKeyDown(sender As Object, e As KeyEventArgs)
        If Not (e.Control AndAlso e.KeyCode = Keys.C) Then Return

        Dim copiado As Boolean
        ' Priority: highlighted text, then marked rows as TSV, then the whole text of the
        ' right-clicked or current cell.
        If TieneSeleccionParcial() Then
            ' Si hay texto apuntado (arrastre/clic derecho), copiamos el texto.
            copiado = CopiarAlPortapapeles()
        Else
            ' Si no hay selección de texto, copiamos las filas marcadas en el grid.
            copiado = CopiarFilasSeleccionadasAlPortapapeles()
            ' Si no había filas marcadas, hacemos el fallback original de copiar el texto apuntado (o la celda del clic derecho/actual).
            If Not copiado Then
                copiado = CopiarAlPortapapeles()
            End If
        End If

        If copiado Then
            ' The key is consumed only when something was written, so an empty or failed copy
            ' leaves Ctrl+C to other handlers.
            e.Handled = True
            e.SuppressKeyPress = True
        End If
    End Sub

    ' ------------- Copiado ordenado del grid -------------

    Private Function FilasSeleccionadasVisibles() As List(Of DataGridViewRow)
        Dim filas As New List(Of DataGridViewRow)
        For Each fila As DataGridViewRow In _dgv.SelectedRows
            ' The new-row placeholder and hidden rows are skipped.
            If fila IsNot Nothing AndAlso Not fila.IsNewRow AndAlso fila.Visible Then
                filas.Add(fila)
            End If
        Next

        ' Sorting by Index makes the copied lines follow grid position, whatever order
        ' SelectedRows lists them in.
        filas.Sort(Function(a, b) a.Index.CompareTo(b.Index))
        Return filas
    End Function

    Private Function FilasGridVisibles() As List(Of DataGridViewRow)
        Dim filas As New List(Of DataGridViewRow)
        ' Rows enumerates in index order, so no sort is needed here.
        For Each fila As DataGridViewRow In _dgv.Rows
            If fila IsNot Nothing AndAlso Not fila.IsNewRow AndAlso fila.Visible Then
                filas.Add(fila)
            End If
        Next
        Return filas
    End Function

    Private Function ContarFilasSeleccionadasVisibles() As Integer
        Return FilasSeleccionadasVisibles().Count
    End Function

    Private Function ContarFilasGridVisibles() As Integer
        Dim cuenta As Integer = 0
        ' Same filter as FilasGridVisibles, but it counts without building a list.
        For Each fila As DataGridViewRow In _dgv.Rows
            If fila IsNot Nothing AndAlso Not fila.IsNewRow AndAlso fila.Visible Then
                cuenta += 1
            End If
        Next
        Return cuenta
    End Function

    Private Function ColumnasVisiblesOrdenadas() As List(Of DataGridViewColumn)
        Dim columnas As New List(Of DataGridViewColumn)
        For Each columna As DataGridViewColumn In _dgv.Columns
            If columna IsNot Nothing AndAlso columna.Visible Then
                columnas.Add(columna)
            End If
        Next

        ' DisplayIndex order matches the column order on screen after the user reorders columns,
        ' rather than the order of the Columns collection.
        columnas.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))
        Return columnas
    End Function

    Private Function ConstruirTsv(filas As IList(Of DataGridViewRow), incluirCabecera As Boolean) As String
        Dim columnas As List(Of DataGridViewColumn) = ColumnasVisiblesOrdenadas()
        ' An empty result makes EstablecerPortapapelesTexto return False, so the clipboard is left
        ' untouched.
        If columnas.Count = 0 OrElse filas Is Nothing OrElse filas.Count = 0 Then Return ""

        Dim sb As New StringBuilder()

        ' Example: visible columns "Nombre" and "Pct" with one row give
        ' "Nombre<TAB>Pct<CRLF>Ana<TAB>12,5<CRLF>". Every line, including the last, ends in CRLF.
        If incluirCabecera Then
            For i As Integer = 0 To columnas.Count - 1
                If i > 0 Then sb.Append(vbTab)
                sb.Append(EscaparCampoTsv(columnas(i).HeaderText))
            Next
            sb.Append(vbCrLf)
        End If

        For Each fila As DataGridViewRow In filas
            For i As Integer = 0 To columnas.Count - 1
                If i > 0 Then sb.Append(vbTab)
                ' Uses the cell's formatted text, so values are copied as the grid shows them.
                sb.Append(EscaparCampoTsv(TextoCelda(fila.Index, columnas(i).Index)))
            Next
            sb.Append(vbCrLf)
        Next

        Return sb.ToString()
    End Function

    Private Shared Function EscaparCampoTsv(valor As String) As String
        If valor Is Nothing Then Return ""

        ' Fields with a tab, a line break or a quote are wrapped in quotes, with inner quotes
        ' doubled. For example, 5" tubo becomes "5"" tubo". Other fields pass through unchanged.
        If valor.IndexOfAny(New Char() {ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, """"c}) < 0 Then Return valor
        Return """" & valor.Replace("""", """""") & """"
    End Function

    Private Shared Function EstablecerPortapapelesTexto(texto As String) As Boolean
        ' Empty text is never written, so callers get False and the clipboard keeps its current
        ' content.
        If String.IsNullOrEmpty(texto) Then Return False

        Try
            ' SetText throws when another process holds the clipboard. The second attempt uses
            ' SetDataObject with copy set to True, which keeps the data after the application
            ' exits. False is returned only if both attempts throw.
            Clipboard.SetText(texto, TextDataFormat.UnicodeText)
            Return True
        Catch
            Try
                Clipboard.SetDataObject(CObj(texto), True)
                Return True
            Catch
                Return False
            End Try
        End Try
    End Function

    ' ------------- Selección y repintado -------------

    Private Sub OnLimpiarSeleccion(sender As Object, e As EventArgs)
        LimpiarSeleccion()
    End Sub

    Private Sub LimpiarSeleccion()
        ' Does nothing when no cell is tracked and nothing is selected, which avoids a repaint.
        ' Otherwise it resets all selection and drag state.
        If _selLen > 0 OrElse _row >= 0 Then
            InvalidarCeldaActiva()
            _row = -1 : _col = -1
            _selStart = 0 : _selLen = 0 : _anchor = 0
            _arrastrando = False : _huboArrastre = False
        End If
    End Sub

    Private Sub EstablecerSeleccion(inicio As Integer, fin As Integer)
        ' Both ends are clamped to the text length, then ordered. For "Hola mundo" (length 10), an
        ' anchor of 7 dragged back to 2 gives start 2 and length 5 ("la mu"); a drag past the end
        ' to 12 is clamped to 10.
        Dim longitud As Integer = If(CeldaValida(_row, _col), TextoCelda(_row, _col).Length, 0)
        inicio = Math.Max(0, Math.Min(inicio, longitud))
        fin = Math.Max(0, Math.Min(fin, longitud))

        Dim nuevoInicio As Integer = Math.Min(inicio, fin)
        Dim nuevaLongitud As Integer = Math.Abs(fin - inicio)
        ' An unchanged range skips the repaint, so moves that land on the same character cost
        ' nothing.
        If nuevoInicio = _selStart AndAlso nuevaLongitud = _selLen Then Return

        InvalidarCeldaActiva()
        _selStart = nuevoInicio
        _selLen = nuevaLongitud
        InvalidarCeldaActiva()
    End Sub

    Private Sub InvalidarCeldaActiva()
        ' InvalidateCell takes the column index first, then the row index.
        If CeldaValida(_row, _col) Then _dgv.InvalidateCell(_col, _row)
    End Sub

    Private Function CeldaValida(rowIndex As Integer, columnIndex As Integer) As Boolean
        ' Rows.Count includes the new-row placeholder when adding is allowed. It is excluded here,
        ' so it never becomes a selection or copy source.
        Return rowIndex >= 0 AndAlso columnIndex >= 0 _
            AndAlso rowIndex < _dgv.Rows.Count _
            AndAlso columnIndex < _dgv.Columns.Count _
            AndAlso Not _dgv.Rows(rowIndex).IsNewRow
    End Function

    Private Function TextoCelda(rowIndex As Integer, columnIndex As Integer) As String
        If Not CeldaValida(rowIndex, columnIndex) Then Return ""

        ' FormattedValue is the text after the cell's format is applied, which is what the ranges
        ' and pixel positions are measured against.
        Dim valor As Object = _dgv.Rows(rowIndex).Cells(columnIndex).FormattedValue
        If valor Is Nothing Then Return ""
        Return Convert.ToString(valor, System.Globalization.CultureInfo.CurrentCulture)
    End Function

    ' ------------- Medida y pintado del texto -------------

    Private Function IndiceCaracterEnX(g As Graphics, rowIndex As Integer, columnIndex As Integer, xCelda As Integer) As Integer
        Dim texto As String = TextoCelda(rowIndex, columnIndex)
        If texto = "" Then Return 0

        ' The display rectangle is moved to Point.Empty, so positions are cell-relative, like the
        ' mouse X coordinate.
        Dim estilo = _dgv.Rows(rowIndex).Cells(columnIndex).InheritedStyle
        Dim area = AreaTexto(New Rectangle(Point.Empty, _dgv.GetCellDisplayRectangle(columnIndex, rowIndex, False).Size), estilo)
        Dim flags As TextFormatFlags = FlagsTexto(estilo.Alignment)

        Dim xInicio As Integer = XInicioTexto(g, texto, estilo.Font, area, flags)
        Dim xRelativo = xCelda - xInicio
        ' A click left of where the text starts maps to index 0.
        If xRelativo <= 0 Then Return 0

        ' Encuentra hasta cuántos caracteres caben en el ancho clickado
        Dim resultado As Integer = 0
        ' Counts the prefixes whose measured width still fits. With prefix widths 7, 14, 21 and
        ' xRelativo 15, the result is 2.
        For i As Integer = 1 To texto.Length
            Dim ancho = TextRenderer.MeasureText(g, texto.Substring(0, i), estilo.Font,
                                                 New Size(Integer.MaxValue, area.Height), flags).Width
            If ancho > xRelativo Then Exit For
            resultado = i
        Next
        Return resultado
    End Function

    Private Shared Function AreaTexto(bounds As Rectangle, estilo As DataGridViewCellStyle) As Rectangle
        ' Math.Max(1, ...) keeps the size positive when the padding is wider or taller than the
        ' cell.
        Return New Rectangle(bounds.Left + estilo.Padding.Left, bounds.Top + estilo.Padding.Top,
                             Math.Max(1, bounds.Width - estilo.Padding.Horizontal),
                             Math.Max(1, bounds.Height - estilo.Padding.Vertical))
    End Function

    Private Shared Function FlagsTexto(alineacion As DataGridViewContentAlignment) As TextFormatFlags
        ' Only the style's horizontal alignment is honoured; every case centres vertically.
        ' Default adds no bits, so the left and fallback cases stay left-aligned. NoPadding keeps
        ' measured widths equal to where characters are drawn.
        Dim flags As TextFormatFlags = TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.NoPadding
        Select Case alineacion
            Case DataGridViewContentAlignment.TopLeft, DataGridViewContentAlignment.MiddleLeft, DataGridViewContentAlignment.BottomLeft
                flags = flags Or TextFormatFlags.Default Or TextFormatFlags.VerticalCenter
            Case DataGridViewContentAlignment.TopCenter, DataGridViewContentAlignment.MiddleCenter, DataGridViewContentAlignment.BottomCenter
                flags = flags Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter
            Case DataGridViewContentAlignment.TopRight, DataGridViewContentAlignment.MiddleRight, DataGridViewContentAlignment.BottomRight
                flags = flags Or TextFormatFlags.Right Or TextFormatFlags.VerticalCenter
            Case Else
                flags = flags Or TextFormatFlags.Default Or TextFormatFlags.VerticalCenter
        End Select
        Return flags
    End Function

    Private Shared Function XInicioTexto(g As Graphics, texto As String,
                                          font As Font, area As Rectangle, flags As TextFormatFlags) As Integer
        ' A width limit of Integer.MaxValue keeps the measurement on one unwrapped line.
        Dim tam As Size = TextRenderer.MeasureText(g, texto, font,
                                                   New Size(Integer.MaxValue, area.Height), flags)
        If (flags And TextFormatFlags.HorizontalCenter) = TextFormatFlags.HorizontalCenter Then
            ' Example: area.Left 3, width 100, text width 40 gives 3 + 30 = 33 when centred;
            ' right-aligned, area.Right 103 gives 63.
            Return area.Left + Math.Max(0, (area.Width - tam.Width) \ 2)
        ElseIf (flags And TextFormatFlags.Right) = TextFormatFlags.Right Then
            Return area.Right - tam.Width
        End If
        Return area.Left
    End Function

    Private Shared Sub PintarSeleccionTexto(g As Graphics, bounds As Rectangle,
                                            estilo As DataGridViewCellStyle, texto As String,
                                            selStart As Integer, selLen As Integer)
        ' Skips painting when the range no longer fits the current text.
        If selLen <= 0 OrElse selStart < 0 OrElse selStart + selLen > texto.Length Then Return

        Dim flags As TextFormatFlags = FlagsTexto(estilo.Alignment)
        Dim area = AreaTexto(bounds, estilo)

        Dim antes = texto.Substring(0, selStart)
        Dim sel = texto.Substring(selStart, selLen)

        Dim xInicio = XInicioTexto(g, texto, estilo.Font, area, flags)
        Dim anchoAntes = TextRenderer.MeasureText(g, antes, estilo.Font,
                                                  New Size(Integer.MaxValue, area.Height), flags).Width
        Dim anchoSel = TextRenderer.MeasureText(g, sel, estilo.Font,
                                                New Size(Integer.MaxValue, area.Height), flags).Width
        ' Measuring "Ag" gives a line height that covers ascenders and descenders, whatever
        ' characters are selected.
        Dim altura = TextRenderer.MeasureText(g, "Ag", estilo.Font,
                                              New Size(Integer.MaxValue, area.Height), flags).Height
        Dim yTexto = area.Top + Math.Max(0, (area.Height - altura) \ 2)

        Using br As New SolidBrush(ColorFondoSeleccion)
            ' The highlight starts at the text origin plus the width of the characters before the
            ' selection.
            g.FillRectangle(br, xInicio + anchoAntes, yTexto, Math.Max(1, anchoSel), altura)
        End Using

        ' The selected substring is redrawn on top of the fill in the cell's ForeColor, so it
        ' stays readable over the highlight.
        TextRenderer.DrawText(g, sel, estilo.Font,
                              New Rectangle(xInicio + anchoAntes, yTexto, Math.Max(1, anchoSel), altura),
                              estilo.ForeColor, flags)
    End Sub
End Class
