' Formats cells of DataGridView grids that track END marking per union and spool, working inside
' CellFormatting handlers through the event arguments. Pivot grids hold one block of columns per
' END, named "<prefix>_<suffix>". ResolverPrefijoEndColumnaDetallePivot recovers the prefix from a
' column name, and the readers then fetch sibling values such as state code, report, remittance
' and dates. ResolverCodigoEstadoDetallePivot combines those values into one state code, which
' ColorFrenteEstado and TextoEstadoEnd turn into a colour and a label. The readers return "",
' False or 0 when a grid or column is missing. The only shared state is the note key set: while it
' is Nothing or empty, no cell gets the note asterisk.
Partial Public Module PorcentajeEndGridEstilo

    ''' <summary>
    ''' Keys built with PorcentajeEndNotaOperativaConsultas.ClaveNotaUnionEnd for union/END pairs
    ''' that have a note; this code only reads the set.
    ''' </summary>
    Private _indiceNotasUnionEndMarcaje As HashSet(Of String)


    ''' <summary>
    ''' Paints a spool progress cell whose text ParsearRatioSpool reads as marked and total counts.
    ''' The background blends from the row tint toward green, or toward orange for remittance
    ''' columns, in proportion to progress.
    ''' </summary>
    Private Sub AplicarFormatoAvanceSpool(e As DataGridViewCellFormattingEventArgs,
                                          tintaFila As Color,
                                          esRemesa As Boolean)
        Dim txt As String = Convert.ToString(e.Value, System.Globalization.CultureInfo.InvariantCulture).Trim()

        ' Blank or "-" means no data, so the cell keeps the row tint with gray text and no parsing
        ' is tried.
        If txt = "" OrElse txt = "-" Then
            e.CellStyle.BackColor = tintaFila
            e.CellStyle.ForeColor = Color.Gray
            Exit Sub
        End If

        Dim marcados As Integer, total As Integer
        If PorcentajeEndSpoolAnalisisGrid.ParsearRatioSpool(txt, marcados, total) Then
            Dim coloresBarra As Color = If(esRemesa,
            Color.FromArgb(255, 228, 190),
            Color.FromArgb(210, 238, 210))

            ' The 0.9 factor keeps some row tint even when the spool is complete; ratios above 1
            ' are capped by Math.Min. Example: 3 of 4 gives 0.75 * 0.9 = 0.675 tint weight, and 5
            ' of 4 gives 1.125, capped to 1.
            Dim porcentaje As Single = CSng(marcados) / CSng(total)
            e.CellStyle.BackColor = MezclarColor(tintaFila, coloresBarra, Math.Min(1.0F, porcentaje * 0.9F))
            ' A cell counts as complete when marked >= total; it is drawn bold with dark green or
            ' dark orange text, otherwise in normal weight and dark gray.
            e.CellStyle.Font = If(marcados >= total, FuenteNegrita, FuenteNormal)
            e.CellStyle.ForeColor = If(marcados >= total,
                If(esRemesa, Color.FromArgb(150, 80, 5), Color.FromArgb(18, 110, 48)),
                Color.FromArgb(55, 55, 55))
        Else
            ' Text that cannot be parsed keeps only the row tint; font and text colour stay as
            ' inherited.
            e.CellStyle.BackColor = tintaFila
        End If
    End Sub

    ''' <summary>
    ''' Interpolates each RGB channel linearly with the weight clamped to [0,1], and forces alpha to
    ''' opaque. Example: base 255, tint 210, weight 0.5 gives 232.5, which CInt rounds half to even
    ''' to 232.
    ''' </summary>
    Private Function MezclarColor(baseColor As Color, tinte As Color, pesoTinte As Single) As Color
        Dim peso As Single = Math.Max(0.0F, Math.Min(1.0F, pesoTinte))
        Dim remanso As Single = 1.0F - peso
        Return Color.FromArgb(255,
            CInt(baseColor.R * remanso + tinte.R * peso),
            CInt(baseColor.G * remanso + tinte.G * peso),
            CInt(baseColor.B * remanso + tinte.B * peso))
    End Function

    ''' <summary>
    ''' Decides in this order. A row without heat treatment gives False. A bound DataRowView
    ''' delegates to EsUnionTratamientoTermicoEfectivoUtRx. Otherwise a non-null PWHT required END
    ''' id gives True, then a PWHT pct column decides by pct &gt; 0. With neither column the result
    ''' is isTt, which is True at that point.
    ''' </summary>
    Private Function TtEfectivoUtRxFilaPivotGrid(dgv As DataGridView, rowIndex As Integer, isTt As Boolean) As Boolean
        If Not isTt Then Return False

        Dim drv = TryCast(dgv.Rows(rowIndex).DataBoundItem, DataRowView)
        If drv IsNot Nothing Then
            Return PorcentajeEndLiberacionConsultas.EsUnionTratamientoTermicoEfectivoUtRx(drv.Row)
        End If

        ' Column names reuse the prefix that SafeCodEndCol produces for "PWHT", so they match the
        ' pivot block for that END.
        Dim pwhtPref = PorcentajeEndLiberacionConsultas.SafeCodEndCol("PWHT")
        Dim colIdEnd = pwhtPref & "_id_end_requerido"
        If dgv.Columns.Contains(colIdEnd) Then
            Dim idEnd = dgv.Rows(rowIndex).Cells(colIdEnd).Value
            If idEnd IsNot Nothing AndAlso Not IsDBNull(idEnd) Then
                Return True
            End If
        End If

        Dim colPct = pwhtPref & "_pct"
        If dgv.Columns.Contains(colPct) Then
            Dim pct = dgv.Rows(rowIndex).Cells(colPct).Value
            If pct IsNot Nothing AndAlso Not IsDBNull(pct) Then
                Return Convert.ToDecimal(pct, Globalization.CultureInfo.InvariantCulture) > 0
            End If
            ' A pct column that is present but empty counts as not effective, while a missing
            ' column falls through to True.
            Return False
        End If

        Return isTt
    End Function

    ''' <summary>
    ''' Defaults to True whenever the flag cannot be read: no grid, a negative row, a blank prefix,
    ''' a missing column, or a null value. Only an explicit 0 switches UT/Rx off.
    ''' </summary>
    Private Function UtRxAplicaEnFilaPivot(dgv As DataGridView, rowIndex As Integer, pref As String) As Boolean
        If dgv Is Nothing OrElse rowIndex < 0 OrElse String.IsNullOrWhiteSpace(pref) Then Return True

        Dim col = pref & "_aplica_ut_rx"
        If Not dgv.Columns.Contains(col) Then Return True

        Dim v = dgv.Rows(rowIndex).Cells(col).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return True

        Return Convert.ToInt32(v, Globalization.CultureInfo.InvariantCulture) <> 0
    End Function

    ''' <summary>
    ''' Formats the effective Rx technique cell. Rows without an Rx family quota show a gray dash.
    ''' Otherwise the cell shows the effective value, with an asterisk and bold type when an
    ''' override is set, and a tooltip lists the automatic and forced values.
    ''' </summary>
    Private Sub FormatearCeldaUtRxEfectivo(dgv As DataGridView,
                                           e As DataGridViewCellFormattingEventArgs,
                                           par As Boolean)
        e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        e.CellStyle.Font = FuenteNormal
        e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)

        Dim row = dgv.Rows(e.RowIndex)
        Dim auto = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_auto")
        Dim ovr = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_override")

        ' This returns before the effective and override handling, so unavailable rows never show
        ' a technique. The dash stays gray while selected too.
        If Not PorcentajeEndLiberacionConsultas.UnionTieneCupoFamiliaRxEnGridRow(dgv, row) Then
            e.Value = "—"
            e.CellStyle.ForeColor = Color.FromArgb(140, 140, 140)
            e.CellStyle.SelectionForeColor = Color.FromArgb(140, 140, 140)
            dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = "Sin END de radiografía aplicable en catálogo"
            Return
        End If

        Dim efectivo = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_efectivo")
        ' An empty effective value leaves the bound e.Value untouched.
        If efectivo <> "" Then
            e.Value = If(String.IsNullOrWhiteSpace(ovr), efectivo, efectivo & "*")
            e.CellStyle.Font = If(String.IsNullOrWhiteSpace(ovr), FuenteNormal, FuenteNegrita)
        End If

        Dim tip As String = "Técnica radiografía (Rx o PAUT). " &
                            "Automático: " & If(auto = "", "—", auto)
        If Not String.IsNullOrWhiteSpace(ovr) Then
            tip &= vbCrLf & "Forzado: " & ovr.Trim()
        End If
        tip &= vbCrLf & "UT es END aparte (solo % especificación)."
        dgv.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = tip
    End Sub

    ''' <summary>
    ''' Only an integer value of exactly 1 in "&lt;prefix&gt;_sugerida" counts; a missing column or
    ''' a null value gives False.
    ''' </summary>
    Private Function EsSugeridaEndEnFila(dgv As DataGridView, rowIndex As Integer, pref As String) As Boolean
        If dgv Is Nothing OrElse String.IsNullOrWhiteSpace(pref) Then Return False
        If Not dgv.Columns.Contains(pref & "_sugerida") Then Return False
        Dim val = dgv.Rows(rowIndex).Cells(pref & "_sugerida").Value
        Return val IsNot Nothing AndAlso Not IsDBNull(val) AndAlso Convert.ToInt32(val, Globalization.CultureInfo.InvariantCulture) = 1
    End Function

    ''' <summary>
    ''' Both ids must be positive before the lookup, so unset ids never match a key.
    ''' </summary>
    Private Function TieneNotaUnionEndMarcaje(idUnion As Integer, idEnd As Integer) As Boolean
        If _indiceNotasUnionEndMarcaje Is Nothing OrElse _indiceNotasUnionEndMarcaje.Count = 0 Then Return False
        If idUnion <= 0 OrElse idEnd <= 0 Then Return False
        Return _indiceNotasUnionEndMarcaje.Contains(PorcentajeEndNotaOperativaConsultas.ClaveNotaUnionEnd(idUnion, idEnd))
    End Function

    ''' <summary>
    ''' Moves a note asterisk to the front: "OK*" becomes "*OK", "*OK" stays as is, and "" becomes
    ''' "*". Text already starting with "*" is returned unchanged, so a second call never doubles
    ''' the marker.
    ''' </summary>
    Private Function TextoEstadoConAvisoNota(texto As String) As String
        Dim b As String = (If(texto, "")).Trim()
        If b.StartsWith("*", StringComparison.Ordinal) Then Return b
        If b.EndsWith("*", StringComparison.Ordinal) Then b = b.Substring(0, b.Length - 1).TrimEnd()
        If b = "" Then Return "*"
        Return "*" & b
    End Function

    ''' <summary>
    ''' Adds the note marker to a state cell when its union/END pair has a note. The source text is
    ''' the value an earlier step formatted when FormattingApplied is set, and otherwise the raw
    ''' text of this column.
    ''' </summary>
    Private Sub AplicarAvisoNotaEnCeldaEstado(dgv As DataGridView, e As DataGridViewCellFormattingEventArgs, idEnd As Integer)
        If dgv Is Nothing OrElse e Is Nothing OrElse idEnd <= 0 Then Return
        If Not dgv.Columns.Contains("id_union") Then Return

        Dim idUnion = LeerEnteroCeldaGrid(dgv.Rows(e.RowIndex).Cells("id_union").Value)
        If idUnion <= 0 Then Return
        If Not TieneNotaUnionEndMarcaje(idUnion, idEnd) Then Return

        Dim bruto As String = ""
        If e.FormattingApplied AndAlso e.Value IsNot Nothing AndAlso Not IsDBNull(e.Value) Then
            bruto = Convert.ToString(e.Value, Globalization.CultureInfo.InvariantCulture)
        Else
            bruto = ValorCeldaTexto(dgv, e.RowIndex, dgv.Columns(e.ColumnIndex).Name)
        End If

        e.Value = TextoEstadoConAvisoNota(bruto)
        ' Setting FormattingApplied makes the grid display the marked string as given, without
        ' further conversion.
        e.FormattingApplied = True
        ' A note on an empty state shows just "*", so it is drawn bold and dark orange to stay
        ' visible.
        If String.IsNullOrWhiteSpace(bruto) Then
            e.CellStyle.ForeColor = Color.DarkOrange
            e.CellStyle.SelectionForeColor = Color.FromArgb(180, 90, 0)
            e.CellStyle.Font = FuenteNegrita
        End If
    End Sub

    ''' <summary>
    ''' Looks up "&lt;prefix&gt;_id_end" first when the prefix is not blank, then the shared
    ''' "id_end", else returns 0. If the prefixed column exists its value is returned even when it
    ''' reads 0.
    ''' </summary>
    Private Function LeerIdEndCeldaDetalle(dgv As DataGridView, rowIndex As Integer, pref As String) As Integer
        If dgv Is Nothing OrElse rowIndex < 0 Then Return 0
        If Not String.IsNullOrWhiteSpace(pref) Then
            Dim colIdEnd = pref & "_id_end"
            If dgv.Columns.Contains(colIdEnd) Then
                Return LeerEnteroCeldaGrid(dgv.Rows(rowIndex).Cells(colIdEnd).Value)
            End If
        End If
        If dgv.Columns.Contains("id_end") Then
            Return LeerEnteroCeldaGrid(dgv.Rows(rowIndex).Cells("id_end").Value)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Common reader: gives "" for a missing grid, a missing column, Nothing or DBNull, and
    ''' otherwise a trimmed invariant string. Callers treat "" as absent.
    ''' </summary>
    Friend Function ValorCeldaTexto(dgv As DataGridView, rowIndex As Integer, nombreColumna As String) As String
        If dgv Is Nothing OrElse Not dgv.Columns.Contains(nombreColumna) Then Return ""
        Dim val = dgv.Rows(rowIndex).Cells(nombreColumna).Value
        If val Is Nothing OrElse IsDBNull(val) Then Return ""
        Return Convert.ToString(val, Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Year &gt; 1 rejects DateTime.MinValue as an empty date, and any value that cannot be
    ''' converted is caught and gives False.
    ''' </summary>
    Friend Function TieneFechaValidaCelda(dgv As DataGridView, rowIndex As Integer, nombreColumna As String) As Boolean
        If dgv Is Nothing OrElse Not dgv.Columns.Contains(nombreColumna) Then Return False
        Dim val = dgv.Rows(rowIndex).Cells(nombreColumna).Value
        If val Is Nothing OrElse IsDBNull(val) Then Return False
        Try
            Return Convert.ToDateTime(val, Globalization.CultureInfo.InvariantCulture).Year > 1
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Combines the sibling columns of one END block into a single state code. Example: code
    ''' "marcado" with remittance "R12" and state text "R12" resolves to "remesa" before the code
    ''' itself is checked.
    ''' </summary>
    Private Function ResolverCodigoEstadoDetallePivot(dgv As DataGridView, rowIndex As Integer, pref As String) As String
        If dgv Is Nothing OrElse rowIndex < 0 OrElse String.IsNullOrWhiteSpace(pref) Then Return ""

        Dim codEstado = ValorCeldaTexto(dgv, rowIndex, pref & "_estado_cod").ToLowerInvariant()
        Dim informe = ValorCeldaTexto(dgv, rowIndex, pref & "_informe")
        Dim remesa = ValorCeldaTexto(dgv, rowIndex, pref & "_remesa")
        Dim estadoTexto = ValorCeldaTexto(dgv, rowIndex, pref & "_estado")

        ' Rejection text or any sector list wins over every other column, even a "liberado" code.
        If String.Equals(estadoTexto, "informe_rechazado", StringComparison.OrdinalIgnoreCase) Then
            Return "informe_rechazado"
        End If

        Dim sectores = ValorCeldaTexto(dgv, rowIndex, pref & "_sectores")
        If sectores.Trim() <> "" Then
            Return "informe_rechazado"
        End If

        If codEstado = "liberado" Then Return "liberado"
        If codEstado = "informe_rechazado" OrElse codEstado = "rechazado" Then Return codEstado

        ' A report value of "0" counts as no report. With a real report, any code other than
        ' rejected or liberado resolves to "informe".
        If informe <> "" AndAlso informe <> "0" Then
            If codEstado = "informe_rechazado" OrElse codEstado = "rechazado" Then Return codEstado
            If estadoTexto <> "" AndAlso String.Equals(estadoTexto.Trim(), informe, StringComparison.OrdinalIgnoreCase) Then Return "informe"
            If codEstado = "informe" OrElse codEstado = "liberado" Then Return codEstado
            Return "informe"
        End If

        If codEstado = "informe" OrElse codEstado = "liberado" Then Return codEstado

        If remesa <> "" AndAlso estadoTexto <> "" AndAlso String.Equals(estadoTexto.Trim(), remesa, StringComparison.OrdinalIgnoreCase) Then
            Return "remesa"
        End If
        If codEstado = "remesa" OrElse codEstado = "marcado" Then Return codEstado

        ' A remittance value still wins over leftover codes such as "sin_marcar", because those
        ' were not returned above.
        If remesa <> "" Then Return "remesa"

        ' The N/A and OK dates are checked before the "Marcado" state text, so a dated row never
        ' shows as merely marked.
        If TieneFechaValidaCelda(dgv, rowIndex, pref & "_n_a") OrElse codEstado = "n_a_sin_informe" Then
            Return "n_a_sin_informe"
        End If
        If TieneFechaValidaCelda(dgv, rowIndex, pref & "_v_b_ok") OrElse codEstado = "ok_sin_informe" Then
            Return "ok_sin_informe"
        End If
        If estadoTexto <> "" AndAlso String.Equals(estadoTexto, "Marcado", StringComparison.OrdinalIgnoreCase) Then
            Return "marcado"
        End If

        ' Unknown codes pass through unchanged; "sin_marcar" is returned only when no code is
        ' present at all.
        If codEstado <> "" Then Return codEstado
        Return "sin_marcar"
    End Function

    ''' <summary>
    ''' "sugerida_fila" takes priority; when that column exists, "sugerida" is not consulted. Only
    ''' the value 1 counts.
    ''' </summary>
    Private Function sugeridaEnFila(dgv As DataGridView, rowIndex As Integer) As Boolean
        If dgv.Columns.Contains("sugerida_fila") Then
            Dim v = dgv.Rows(rowIndex).Cells("sugerida_fila").Value
            Return v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso Convert.ToInt32(v, Globalization.CultureInfo.InvariantCulture) = 1
        End If

        If dgv.Columns.Contains("sugerida") Then
            Dim v2 = dgv.Rows(rowIndex).Cells("sugerida").Value
            Return v2 IsNot Nothing AndAlso Not IsDBNull(v2) AndAlso Convert.ToInt32(v2, Globalization.CultureInfo.InvariantCulture) = 1
        End If

        Return False
    End Function

    ''' <summary>
    ''' Strips the first suffix in the list that the name ends with, compared ordinally. Example:
    ''' "RX_estado_cod" gives "RX", and a name with no listed suffix gives "".
    ''' </summary>
    Public Function ResolverPrefijoEndColumnaDetallePivot(nombreColumna As String) As String
        If String.IsNullOrWhiteSpace(nombreColumna) Then Return ""

        For Each sufijo In New String() {
            "_batch_tip",
            "_id_end_requerido",
            "_estado_cod",
            "_id_end",
            "_remesa",
            "_informe",
            "_v_b_ok",
            "_n_a",
            "_sugerida",
            "_pct",
            "_req",
            "_estado",
            "_confirmado",
            "_batch"}

            If nombreColumna.EndsWith(sufijo, StringComparison.Ordinal) Then
                Return nombreColumna.Substring(0, nombreColumna.Length - sufijo.Length)
            End If
        Next

        Return ""
    End Function

    ''' <summary>
    ''' Matches any column ending in "_estado" except the overall "estado_end" column.
    ''' </summary>
    Public Function EsColumnaEstadoDetallePivot(nombreColumna As String) As Boolean
        Return nombreColumna.EndsWith("_estado", StringComparison.Ordinal) AndAlso
               Not String.Equals(nombreColumna, "estado_end", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Applies the row-level style of the detail grid. A production warning, read from
    ''' "aviso_produccion" before "aviso_union", tints the row MistyRose or Linen. Only the
    ''' estado_end cell gets the bold state colour, and never when the state is sin_marcar.
    ''' </summary>
    Private Sub FormatearFilaDetalle(dgv As DataGridView, e As DataGridViewCellFormattingEventArgs, par As Boolean)
        Dim row = dgv.Rows(e.RowIndex)
        Dim estado As String = ""

        If dgv.Columns.Contains("estado_end") Then
            ' Convert.ToString turns DBNull or Nothing into "", so an empty state keeps black
            ' text.
            estado = Convert.ToString(row.Cells("estado_end").Value, Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
        End If

        Dim obsProduccion As String = ""
        If dgv.Columns.Contains("aviso_produccion") Then
            obsProduccion = Convert.ToString(row.Cells("aviso_produccion").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        ElseIf dgv.Columns.Contains("aviso_union") Then
            obsProduccion = Convert.ToString(row.Cells("aviso_union").Value, Globalization.CultureInfo.InvariantCulture).Trim()
        End If

        Dim backBase = If(par, ColorFilaPar, ColorFilaImpar)
        If Not String.IsNullOrWhiteSpace(obsProduccion) Then
            backBase = If(par, Color.MistyRose, Color.Linen)
        End If

        e.CellStyle.BackColor = backBase
        e.CellStyle.ForeColor = Color.Black
        If String.Equals(dgv.Columns(e.ColumnIndex).Name, "estado_end", StringComparison.OrdinalIgnoreCase) AndAlso
           estado <> "" AndAlso estado <> "sin_marcar" Then
            e.CellStyle.ForeColor = ColorFrenteEstado(estado)
            e.CellStyle.Font = FuenteNegrita
        End If
    End Sub

    ''' <summary>
    ''' True only when estado_end reads "sin_marcar" after trimming and case folding; a missing
    ''' column gives False.
    ''' </summary>
    Private Function EstadoSinMarcar(dgv As DataGridView, rowIndex As Integer) As Boolean
        If Not dgv.Columns.Contains("estado_end") Then Return False
        Return Convert.ToString(dgv.Rows(rowIndex).Cells("estado_end").Value, Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant() = "sin_marcar"
    End Function

    ''' <summary>
    ''' Normalises the state first, because ColorFrenteEstado compares exact lowercase codes.
    ''' </summary>
    Public Function ColorEstadoMarcaje(estado As String) As Color
        Return ColorFrenteEstado((If(estado, "")).Trim().ToLowerInvariant())
    End Function

    Public Function TextoEstadoMarcaje(estado As String) As String
        Return TextoEstadoEnd(If(estado, ""))
    End Function

    ''' <summary>
    ''' Expects a normalised code; unknown or empty codes give black. The OK and N/A states without
    ''' a report share the green used for liberado.
    ''' </summary>
    Private Function ColorFrenteEstado(estado As String) As Color
        Select Case estado
            Case "liberado"
                Return Color.FromArgb(20, 90, 40)
            Case "informe"
                Return Color.FromArgb(55, 40, 110)
            Case "informe_rechazado", "rechazado"
                Return Color.FromArgb(140, 20, 20)
            Case "remesa"
                Return Color.FromArgb(130, 75, 10)
            Case "marcado"
                Return Color.FromArgb(25, 60, 120)
            Case "ok_sin_informe", "n_a_sin_informe"
                Return Color.FromArgb(20, 90, 40)
            Case Else
                Return Color.Black
        End Select
    End Function

    ''' <summary>
    ''' Matching trims and ignores case, but Case Else returns the argument unchanged, untrimmed, as
    ''' the label.
    ''' </summary>
    Private Function TextoEstadoEnd(estado As String) As String
        Select Case estado.Trim().ToLowerInvariant()
            Case "sin_marcar"
                Return "Sin marcar"
            Case "marcado"
                Return "Marcado"
            Case "remesa"
                Return "En remesa"
            Case "informe"
                Return "En informe"
            Case "informe_rechazado"
                Return "Informe con partes sin aceptar"
            Case "rechazado"
                Return "Rechazado"
            Case "liberado"
                Return "Liberado"
            Case "ok_sin_informe"
                Return "OK sin informe"
            Case "n_a_sin_informe"
                Return "N/A sin informe"
            Case Else
                Return estado
        End Select
    End Function

    ''' <summary>
    ''' Returns 0 when no column is visible, even if column 0 is hidden or the grid has no columns.
    ''' </summary>
    Private Function PrimeraColumnaVisibleIndex(dgv As DataGridView) As Integer
        Dim c = dgv.Columns.Cast(Of DataGridViewColumn).FirstOrDefault(Function(col) col.Visible)
        If c IsNot Nothing Then Return c.Index
        Return 0
    End Function

End Module
