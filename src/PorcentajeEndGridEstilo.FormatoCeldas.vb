' Formats cells of a DataGridView as they are painted, choosing the shown text, font, alignment
' and colours for each cell. OnGridCellFormatting reads the grid's mode and sends each cell down
' one branch. The pivot detail branch works out requirement markers, state colours and
' confirmation codes from sibling columns in the same row that share a column prefix. The other
' modes give END group colours to metric columns and an even/odd stripe elsewhere. Spool analysis
' cells go to FormatearCeldaAnalisisSpool, and rules pivot "_pct" cells get
' MarcarCeldaReglaValidada.
Imports System.Globalization
Imports System.Windows.Forms

Partial Public Module PorcentajeEndGridEstilo

    ''' <summary>
    ''' Blended with weight 0.55 into the row stripe for spool analysis rows whose spool_color cell
    ''' reads 1; ColorUiFondoSpoolEnd is used the same way for the value 2.
    ''' </summary>
    Public ReadOnly ColorUiFondoSpoolRemesa As Color
    Public ReadOnly ColorUiFondoSpoolEnd As Color
    ''' <summary>
    ''' Background for odd-indexed rows (1, 3, 5…), paired with ColorFilaPar for even rows in every
    ''' stripe assignment below.
    ''' </summary>
    Private ReadOnly ColorFilaImpar As Color

    ''' <summary>
    ''' Runs once per painted cell, so each call works everything out again from the row's own cells
    ''' and carries nothing between cells. The grid's mode picks one branch, and the estado_end
    ''' translation at the end then runs for every mode.
    ''' </summary>
    Private Sub OnGridCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        ' Header cells arrive with index -1 and keep the grid's default styling.
        If dgv Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return

        Dim modo = ObtenerModoGrid(dgv)
        ' Row index 0 counts as even, so the first data row gets the even stripe and row 1 gets
        ' the odd one.
        Dim par = (e.RowIndex Mod 2 = 0)
        ' Computed once per call; the branches compare e.ColumnIndex with it to give the leftmost
        ' visible column bold, left-aligned text.
        Dim colPrimera = PrimeraColumnaVisibleIndex(dgv)

        If String.Equals(modo, ModoDetalle, StringComparison.Ordinal) Then
            Dim colName As String = dgv.Columns(e.ColumnIndex).Name

            ' Only pivot metric columns take this path; every other detail column falls through to
            ' the general row formatting in the Else below.
            If EsGridDetallePivot(dgv) AndAlso EsColumnaMetricaDetallePivot(colName) Then
                Dim idxGrp As Integer = IndiceGrupoEndColumna(dgv, colName)
                Dim prfx As String = ResolverPrefijoEndColumnaDetallePivot(colName)
                ' Used only for non-"_req" metric columns: bold is kept for "_batch" columns on
                ' rows marked as suggested for this prefix.
                Dim esSugeridaBatch = colName.EndsWith("_batch", StringComparison.Ordinal) AndAlso
                                      EsSugeridaEndEnFila(dgv, e.RowIndex, prfx)
                ' True when the END for this prefix is under UT/RX mutual exclusion and the row's
                ' UT/RX does not select it. Together with the sampling state, this decides whether
                ' the cell is greyed out.
                Dim esConsolidadoCubiertoMutuoEx = PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(prfx) AndAlso Not UtRxAplicaEnFilaPivot(dgv, e.RowIndex, prfx)

                ' Estado de muestreo de la fila para este END (cubierto / consolidado / cumplido / activo).
                ' Para END con exclusión mutua UT/RX que no aplica en la fila y sin estado de muestreo: celda gris.
                Dim estadoMuestreoPivot As String = ""
                ' Sibling columns share the prefix: for prefix "X" this reads "X_rol_muestreo"
                ' from the same row. A missing column or a null value leaves the state empty, and
                ' that case falls to the Case Else below.
                Dim rolKeyPivot As String = prfx & "_rol_muestreo"
                If dgv.Columns.Contains(rolKeyPivot) Then
                    Dim rv = dgv.Rows(e.RowIndex).Cells(rolKeyPivot).Value
                    If rv IsNot Nothing AndAlso Not IsDBNull(rv) Then estadoMuestreoPivot = Convert.ToString(rv, CultureInfo.InvariantCulture).Trim()
                End If
                ' The comparison is exact and case-sensitive after Trim, so "Activo" does not
                ' count as one of the four states.
                Dim muestreoCeldaCumpleSem = (estadoMuestreoPivot = "cubierto" OrElse estadoMuestreoPivot = "consolidado" OrElse
                                              estadoMuestreoPivot = "cumplido" OrElse estadoMuestreoPivot = "activo")

                If colName.EndsWith("_req", StringComparison.Ordinal) Then
                    ' Requerimiento: vacío si la unión no tiene porcentaje END ni END requerido.
                    Dim pctPivot As String = prfx & "_pct"
                    Dim tienePct As Boolean = False
                    ' A percent of 0 or less counts as no percent, and so do a null value and a
                    ' missing column.
                    If dgv.Columns.Contains(pctPivot) Then
                        Dim vP = dgv.Rows(e.RowIndex).Cells(pctPivot).Value
                        If vP IsNot Nothing AndAlso Not IsDBNull(vP) Then tienePct = (Convert.ToDecimal(vP, CultureInfo.InvariantCulture) > 0)
                    End If
                    ' Only the presence of a non-null value is checked, not what the value is.
                    Dim tieneSpoolReq As Boolean = dgv.Columns.Contains(prfx & "_id_end_requerido") AndAlso
                                                   dgv.Rows(e.RowIndex).Cells(prfx & "_id_end_requerido").Value IsNot Nothing AndAlso
                                                   Not IsDBNull(dgv.Rows(e.RowIndex).Cells(prfx & "_id_end_requerido").Value)

                    ' The cell is blanked only when both tests fail. The early Return skips the
                    ' group colouring, state and confirmation steps below, so this branch sets a
                    ' complete style of its own.
                    If Not tienePct AndAlso Not tieneSpoolReq Then
                        ' Sin requerimiento: celda vacía con el color del grupo.
                        e.Value = ""
                        e.FormattingApplied = True
                        e.CellStyle.Font = FuenteNormal
                        e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        ' The group index and the row parity together pick the shade, so the
                        ' stripe keeps alternating inside an END group.
                        e.CellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idxGrp, par)
                        e.CellStyle.ForeColor = Color.Black
                        e.CellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxGrp)
                        e.CellStyle.SelectionForeColor = Color.Black
                        Return
                    End If

                    ' Even when the exclusion applies, any of the four sampling states overrides
                    ' the grey. For example, state "cubierto" goes to the Select below and shows G
                    ' instead of U/R.
                    If esConsolidadoCubiertoMutuoEx AndAlso Not muestreoCeldaCumpleSem Then
                        ' END no aplica en la fila: se muestra la metodología (U / R) en gris.
                        Dim utrxRaw = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_efectivo")
                        Dim cnst = PorcentajeEndLiberacionConsultas.ResolverCodReqColumnaNoAplica(prfx, utrxRaw)
                        e.Value = cnst
                        e.FormattingApplied = True
                        ' Only "U" and "R" get bold dark grey; any other code keeps the normal
                        ' font and gets its colour from the group block below.
                        If cnst = "U" OrElse cnst = "R" Then
                            e.CellStyle.Font = FuenteNegrita
                            e.CellStyle.ForeColor = Color.FromArgb(90, 90, 90)
                        Else
                            e.CellStyle.Font = FuenteNormal
                        End If
                    Else
                        ' Each case replaces e.Value. The ForeColor set here survives, because the
                        ' group colouring below forces black only on non-"_req" columns.
                        Select Case estadoMuestreoPivot
                            Case "cumplido"
                                ' Cumplido: ✓ si UT/RX aplica muestreo en el pivot; si no, G en gris.
                                Dim utAutoRx = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_auto")
                                Dim utEfRx = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_efectivo")
                                ' The third argument is True only when the row's
                                ' is_tratamiento_termico cell reads as the integer 1.
                                Dim esTtEfectivoRx = TtEfectivoUtRxFilaPivotGrid(dgv, e.RowIndex,
                                    LeerEnteroCeldaGrid(ValorCeldaTexto(dgv, e.RowIndex, "is_tratamiento_termico")) = 1)
                                If PorcentajeEndLiberacionConsultas.EndUtRxAplicaMuestreoEnPivotPrefTexto(utAutoRx, utEfRx, prfx, esTtEfectivoRx) Then
                                    e.Value = "✓"
                                    e.FormattingApplied = True
                                    e.CellStyle.Font = FuenteNegrita
                                    e.CellStyle.ForeColor = Color.FromArgb(0, 120, 60)
                                Else
                                    e.Value = "G"
                                    e.FormattingApplied = True
                                    e.CellStyle.Font = FuenteNormal
                                    e.CellStyle.ForeColor = Color.FromArgb(120, 120, 120)
                                End If
                            Case "activo"
                                ' Activo: 1 en negrita si UT/RX aplica muestreo en el pivot; si no, G en gris.
                                Dim utAutoA = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_auto")
                                Dim utEfA = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_efectivo")
                                Dim esTtEfectivoRxA = TtEfectivoUtRxFilaPivotGrid(dgv, e.RowIndex,
                                    LeerEnteroCeldaGrid(ValorCeldaTexto(dgv, e.RowIndex, "is_tratamiento_termico")) = 1)
                                If PorcentajeEndLiberacionConsultas.EndUtRxAplicaMuestreoEnPivotPrefTexto(utAutoA, utEfA, prfx, esTtEfectivoRxA) Then
                                    e.Value = "1"
                                    e.FormattingApplied = True
                                    e.CellStyle.Font = FuenteNegrita
                                    e.CellStyle.ForeColor = Color.Black
                                Else
                                    e.Value = "G"
                                    e.FormattingApplied = True
                                    e.CellStyle.Font = FuenteNormal
                                    e.CellStyle.ForeColor = Color.FromArgb(120, 120, 120)
                                End If
                            Case "cubierto"
                                e.Value = "G"
                                e.FormattingApplied = True
                                e.CellStyle.Font = FuenteNormal
                                e.CellStyle.ForeColor = Color.FromArgb(120, 120, 120)
                            Case "consolidado"
                                e.Value = "C"
                                e.FormattingApplied = True
                                e.CellStyle.Font = FuenteNormal
                                e.CellStyle.ForeColor = Color.FromArgb(100, 100, 160)
                            ' Example: with no sampling state, a row whose incoming value is 2
                            ' shows a bold "1" even when it is not suggested, while a value of 0
                            ' on a row that is not suggested shows empty.
                            Case Else
                                ' Sin estado de muestreo: 1 si la fila es sugerida y UT/RX aplica, o si el valor
                                ' ya es mayor que cero; si no, vacío.
                                Dim utAutoD = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_auto")
                                Dim utEfD = ValorCeldaTexto(dgv, e.RowIndex, "end_ut_rx_efectivo")
                                Dim esTtEfectivoRxD = TtEfectivoUtRxFilaPivotGrid(dgv, e.RowIndex,
                                    LeerEnteroCeldaGrid(ValorCeldaTexto(dgv, e.RowIndex, "is_tratamiento_termico")) = 1)
                                Dim utrxEnFilaD = sugeridaEnFila(dgv, e.RowIndex) AndAlso
                                    PorcentajeEndLiberacionConsultas.EndUtRxAplicaMuestreoEnPivotPrefTexto(utAutoD, utEfD, prfx, esTtEfectivoRxD)
                                ' Read before e.Value is overwritten, so it holds the value the
                                ' grid supplied for the cell.
                                Dim valActual As Integer = LeerEnteroCeldaGrid(e.Value)
                                If utrxEnFilaD OrElse valActual > 0 Then
                                    e.Value = "1"
                                    e.FormattingApplied = True
                                    e.CellStyle.Font = FuenteNegrita
                                    e.CellStyle.ForeColor = Color.Black
                                Else
                                    e.Value = ""
                                    e.FormattingApplied = True
                                    e.CellStyle.Font = FuenteNormal
                                End If
                        End Select
                    End If
                Else
                    ' Non-"_req" metric columns keep their value; only their font is chosen here.
                    e.CellStyle.Font = If(esSugeridaBatch, FuenteNegrita, FuenteNormal)
                End If
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

                ' Color de fila END (grupo)
                Dim txtReqGris As String = Convert.ToString(e.Value, CultureInfo.InvariantCulture)
                Dim esReqUtRxGris As Boolean = colName.EndsWith("_req", StringComparison.Ordinal) AndAlso
                                               (txtReqGris = "U" OrElse txtReqGris = "R")
                ' Same condition as the U/R branch. The cell is greyed either inside its group
                ' colour or on a flat grey, depending on whether the prefix keeps its block
                ' colour.
                If esConsolidadoCubiertoMutuoEx AndAlso Not muestreoCeldaCumpleSem Then
                    If PorcentajeEndLiberacionConsultas.EndNoAplicaConservaColorBloque(prfx) Then
                        e.CellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idxGrp, par)
                        e.CellStyle.ForeColor = If(esReqUtRxGris, Color.FromArgb(90, 90, 90), Color.FromArgb(150, 150, 150))
                        e.CellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxGrp)
                        e.CellStyle.SelectionForeColor = Color.FromArgb(110, 110, 110)
                    Else
                        e.CellStyle.BackColor = Color.FromArgb(228, 228, 228)
                        e.CellStyle.ForeColor = If(esReqUtRxGris, Color.FromArgb(90, 90, 90), Color.FromArgb(150, 150, 150))
                        e.CellStyle.SelectionBackColor = Color.FromArgb(200, 200, 200)
                        e.CellStyle.SelectionForeColor = Color.FromArgb(100, 100, 100)
                    End If
                Else
                    e.CellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idxGrp, par)
                    ' "_req" cells keep the foreground chosen above (green ✓, grey G and so on).
                    If Not colName.EndsWith("_req", StringComparison.Ordinal) Then e.CellStyle.ForeColor = Color.Black
                    e.CellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxGrp)
                    e.CellStyle.SelectionForeColor = Color.Black
                End If

                ' Color de estado: gris si el muestreo está cubierto o consolidado; si no, color y negrita
                ' según el código de estado (ok_sin_informe / n_a_sin_informe se muestran vacíos).
                If colName.EndsWith("_estado", StringComparison.Ordinal) Then
                    ' Greyed-out cells skip state colouring entirely and keep the grey set above.
                    If Not esConsolidadoCubiertoMutuoEx OrElse muestreoCeldaCumpleSem Then
                        Dim estadoSemLiberar As String = estadoMuestreoPivot
                        ' Con exclusión mutua UT/RX, un muestreo activo se muestra como cubierto.
                        If esConsolidadoCubiertoMutuoEx AndAlso estadoSemLiberar = "activo" Then estadoSemLiberar = "cubierto"
                        If estadoSemLiberar = "cubierto" OrElse estadoSemLiberar = "consolidado" Then
                            e.CellStyle.ForeColor = Color.FromArgb(120, 120, 120)
                            e.CellStyle.SelectionForeColor = Color.FromArgb(100, 100, 100)
                            e.CellStyle.Font = FuenteNormal
                        Else
                            Dim estadoCod As String = ResolverCodigoEstadoDetallePivot(dgv, e.RowIndex, prfx)
                            ' The text is cleared but the code is not empty, so the state colour
                            ' and bold below still apply to the blank cell.
                            If estadoCod = "ok_sin_informe" OrElse estadoCod = "n_a_sin_informe" Then
                                e.Value = ""
                                e.FormattingApplied = True
                            End If
                            If estadoCod <> "" AndAlso estadoCod <> "sin_marcar" Then
                                e.CellStyle.ForeColor = ColorFrenteEstado(estadoCod)
                                e.CellStyle.SelectionForeColor = ColorFrenteEstado(estadoCod)
                                e.CellStyle.Font = FuenteNegrita
                            End If
                        End If
                    End If
                End If

                ' Placed after all state colouring, so nothing in this branch overwrites what it
                ' sets on e.
                If colName.EndsWith("_estado", StringComparison.Ordinal) Then
                    AplicarAvisoNotaEnCeldaEstado(dgv, e, LeerIdEndCeldaDetalle(dgv, e.RowIndex, prfx))
                End If

                ' Códigos de confirmación (A / N/A). Si vienen vacíos y no hay informe activo ni rechazo:
                '   N/A — hay fecha N/A o el estado es n_a_sin_informe.
                '   A   — hay fecha de V°B° OK o el estado es ok_sin_informe.
                If colName.EndsWith("_confirmado", StringComparison.Ordinal) AndAlso Not esConsolidadoCubiertoMutuoEx Then
                    Dim valConf As String = ValorCeldaTexto(dgv, e.RowIndex, colName)
                    If valConf = "" Then
                        Dim estadoPrev As String = ValorCeldaTexto(dgv, e.RowIndex, prfx & "_estado_cod").ToLowerInvariant()
                        Dim informeV As String = ValorCeldaTexto(dgv, e.RowIndex, prfx & "_informe")
                        ' An informe of "0" counts as no report. Any other non-empty text, or a
                        ' state code of "informe" or "liberado", blocks the inference.
                        Dim esInformeRechazoActivo As Boolean = (informeV <> "" AndAlso Not String.Equals(informeV, "0", StringComparison.Ordinal)) OrElse
                                                                 estadoPrev = "informe" OrElse estadoPrev = "liberado"
                        Dim esNaSinInforme As Boolean = estadoPrev = "n_a_sin_informe"
                        Dim esAprobadoNa As Boolean = estadoPrev = "informe_rechazado" OrElse estadoPrev = "rechazado"
                        Dim esFallidoNa As Boolean = esInformeRechazoActivo OrElse esAprobadoNa
                        ' Example: an empty confirmation with code "n_a_sin_informe" and informe
                        ' "0" shows "N/A", while the same row with informe "15" stays empty and
                        ' uncoloured. N/A is tested first, so a row with both dates shows N/A.
                        If Not esFallidoNa Then
                            If TieneFechaValidaCelda(dgv, e.RowIndex, prfx & "_n_a") OrElse esNaSinInforme Then
                                e.Value = "N/A"
                                e.FormattingApplied = True
                                valConf = "N/A"
                            ElseIf TieneFechaValidaCelda(dgv, e.RowIndex, prfx & "_v_b_ok") OrElse estadoPrev = "ok_sin_informe" Then
                                e.Value = "A"
                                e.FormattingApplied = True
                                valConf = "A"
                            End If
                        End If
                    End If
                    ' The match ignores case, so a stored "a" or "n/a" gets the same colours as
                    ' the inferred values.
                    If String.Equals(valConf, "A", StringComparison.OrdinalIgnoreCase) Then
                        e.CellStyle.ForeColor = Color.FromArgb(20, 90, 40)
                        e.CellStyle.SelectionForeColor = Color.FromArgb(20, 90, 40)
                        e.CellStyle.Font = FuenteNegrita
                    ElseIf String.Equals(valConf, "N/A", StringComparison.OrdinalIgnoreCase) Then
                        e.CellStyle.ForeColor = Color.FromArgb(90, 90, 90)
                        e.CellStyle.SelectionForeColor = Color.FromArgb(90, 90, 90)
                    End If
                End If
            Else
                ' The font and alignment set at the end of this branch override whatever the
                ' helpers above set.
                FormatearFilaDetalle(dgv, e, par)

                If String.Equals(colName, "cod_spool", StringComparison.OrdinalIgnoreCase) Then
                    AplicarColorSpoolLiberacionEnCelda(dgv, e)
                End If

                If String.Equals(colName, "estado_end", StringComparison.OrdinalIgnoreCase) Then
                    AplicarAvisoNotaEnCeldaEstado(dgv, e, LeerIdEndCeldaDetalle(dgv, e.RowIndex, ""))
                End If

                If String.Equals(colName, "end_ut_rx_efectivo", StringComparison.Ordinal) Then
                    FormatearCeldaUtRxEfectivo(dgv, e, par)
                End If

                If e.ColumnIndex = colPrimera Then
                    e.CellStyle.Font = FuenteNegrita
                    e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                Else
                    e.CellStyle.Font = FuenteNormal
                End If
            End If
        ElseIf String.Equals(modo, ModoAmbitoCircuito, StringComparison.Ordinal) OrElse String.Equals(modo, ModoAmbitoIsometrico, StringComparison.Ordinal) OrElse
               String.Equals(modo, ModoAmbitoArea, StringComparison.Ordinal) OrElse String.Equals(modo, ModoAmbitoLinea, StringComparison.Ordinal) Then
            Dim colName As String = dgv.Columns(e.ColumnIndex).Name

            ' The four scope modes share this layout: group colour on metric columns and the
            ' stripe elsewhere.
            If EsColumnaMetricaAmbitoCircuito(colName) Then
                ' Métricas: color de fila END + centrado
                Dim idxGrp As Integer = IndiceGrupoEndColumna(dgv, colName)
                e.CellStyle.Font = FuenteNormal
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                e.CellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idxGrp, par)
                e.CellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxGrp)
                e.CellStyle.SelectionForeColor = Color.Black
            ElseIf e.ColumnIndex = colPrimera Then
                e.CellStyle.Font = FuenteNegrita
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
            Else
                e.CellStyle.Font = FuenteNormal
                e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
            End If
        ElseIf String.Equals(modo, ModoResumenAmbitoDetalle, StringComparison.Ordinal) Then
            Dim colName As String = dgv.Columns(e.ColumnIndex).Name

            If EsColumnaMetricaEndEnGrid(dgv, colName) Then
                Dim idxGrp As Integer = IndiceGrupoEndColumna(dgv, colName)
                e.CellStyle.Font = FuenteNormal
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                ' A negative group index falls back to the stripe and the shared selection colour
                ' instead of a group colour.
                If idxGrp >= 0 Then
                    e.CellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idxGrp, par)
                    e.CellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxGrp)
                Else
                    e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
                    e.CellStyle.SelectionBackColor = ColorSeleccion
                End If
                e.CellStyle.SelectionForeColor = Color.Black
            ElseIf e.ColumnIndex = colPrimera Then
                e.CellStyle.Font = FuenteNegrita
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
            Else
                e.CellStyle.Font = FuenteNormal
                e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
            End If
        ElseIf String.Equals(modo, ModoReglasPivotEnd, StringComparison.Ordinal) OrElse String.Equals(modo, ModoDeudaLaboratorio, StringComparison.Ordinal) Then
            Dim colName As String = dgv.Columns(e.ColumnIndex).Name

            ' Both modes share this layout; only the rules pivot mode adds the validation mark on
            ' "_pct" columns.
            If EsColumnaMetricaEndEnGrid(dgv, colName) Then
                Dim idxGrp As Integer = IndiceGrupoEndColumna(dgv, colName)
                e.CellStyle.Font = FuenteNormal
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                e.CellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idxGrp, par)
                e.CellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxGrp)
                e.CellStyle.SelectionForeColor = Color.Black

                ' En Reglas Pivot: la columna _pct lleva ✓ cuando "<prefijo>_validado" = 1
                If String.Equals(modo, ModoReglasPivotEnd, StringComparison.Ordinal) AndAlso colName.EndsWith("_pct", StringComparison.Ordinal) Then
                    MarcarCeldaReglaValidada(dgv, e, colName)
                End If
            ElseIf e.ColumnIndex = colPrimera Then
                e.CellStyle.Font = FuenteNegrita
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
            Else
                e.CellStyle.Font = FuenteNormal
                e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
            End If
        ElseIf String.Equals(modo, ModoResumenBatchTotal, StringComparison.Ordinal) Then
            Dim colName As String = dgv.Columns(e.ColumnIndex).Name

            If EsColumnaEndResumenBatch(colName) Then
                ' Uses a batch-specific lookup for the group index instead of
                ' IndiceGrupoEndColumna.
                Dim idxGrp As Integer = IndiceEndResumenBatchColumna(dgv, colName)
                e.CellStyle.Font = FuenteNormal
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                e.CellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idxGrp, par)
                e.CellStyle.SelectionBackColor = ColorSeleccionEndIndice(idxGrp)
                e.CellStyle.SelectionForeColor = Color.Black
            ElseIf e.ColumnIndex = colPrimera Then
                e.CellStyle.Font = FuenteNegrita
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
            Else
                ' Unlike the other modes, non-first columns here are centred as well.
                e.CellStyle.Font = FuenteNormal
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
            End If
        ElseIf String.Equals(modo, ModoAnalisisSpool, StringComparison.Ordinal) Then
            FormatearCeldaAnalisisSpool(dgv, e, par)
        Else
            If e.ColumnIndex = colPrimera Then
                e.CellStyle.Font = FuenteNegrita
                e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            Else
                e.CellStyle.Font = FuenteNormal
            End If
            e.CellStyle.BackColor = If(par, ColorFilaPar, ColorFilaImpar)
        End If

        ' Valor mostrado con acento para el código interno del estado
        If dgv.Columns(e.ColumnIndex).Name = "estado_end" AndAlso e.Value IsNot Nothing Then
            e.Value = TextoEstadoEnd(Convert.ToString(e.Value, CultureInfo.InvariantCulture))
        End If
    End Sub

    ''' <summary>
    ''' Expects colPct to end in "_pct". The mark depends on the sibling column, not on the
    ''' percentage itself.
    ''' </summary>
    Private Sub MarcarCeldaReglaValidada(dgv As DataGridView, e As DataGridViewCellFormattingEventArgs, colPct As String)
        ' Solo para colPct = "<prefijo>_pct". Resuelve el validado vía "<prefijo>_validado".
        If dgv Is Nothing OrElse e Is Nothing OrElse e.RowIndex < 0 _
           OrElse String.IsNullOrWhiteSpace(colPct) OrElse
           Not colPct.EndsWith("_pct", StringComparison.Ordinal) Then Return

        ' Strips the four characters of "_pct", so "ut_pct" becomes "ut_validado".
        Dim colVal As String = colPct.Substring(0, colPct.Length - 4) & "_validado"
        If Not dgv.Columns.Contains(colVal) Then Return

        Dim v = dgv.Rows(e.RowIndex).Cells(colVal).Value
        Dim valI As Integer
        ' Only a value that parses as the integer 1 marks the cell; "1.0", "true" and 2 do not.
        If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso
           Integer.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture),
                            NumberStyles.Integer, CultureInfo.InvariantCulture, valI) AndAlso
           valI = 1 Then
            e.CellStyle.ForeColor = Color.DarkGreen
            e.CellStyle.Font = FuenteNegrita
            If e.Value IsNot Nothing AndAlso Not IsDBNull(e.Value) Then
                Dim pct = Convert.ToDecimal(e.Value, CultureInfo.InvariantCulture)
                ' "0.##" drops trailing zeros: 12.50 shows as "12.5 ✓" and 100 shows as "100 ✓".
                e.Value = pct.ToString("0.##", CultureInfo.InvariantCulture) & " ✓"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets centred defaults on the stripe background first. Each recognised column then overrides
    ''' part of them and returns, so only one column rule applies to a cell.
    ''' </summary>
    Private Sub FormatearCeldaAnalisisSpool(dgv As DataGridView, e As DataGridViewCellFormattingEventArgs, par As Boolean)
        If dgv Is Nothing OrElse e Is Nothing Then Return
        Dim colName As String = dgv.Columns(e.ColumnIndex).Name
        Dim colorBase As Color = If(par, ColorFilaPar, ColorFilaImpar)

        e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        e.CellStyle.BackColor = colorBase
        e.CellStyle.SelectionBackColor = ColorSeleccion
        e.CellStyle.SelectionForeColor = Color.Black
        e.CellStyle.Font = FuenteNormal

        ' Every grid in this mode must have a spool_color column. A value of 1 tints with the
        ' remesa colour, 2 with the END colour, and anything else keeps the stripe. Mono formats
        ' cells while it is still adding the bound columns one by one, before spool_color exists.
        If Not dgv.Columns.Contains("spool_color") Then Return
        ' Values other than 1 or 2, including unreadable ones, leave bgSpool equal to the stripe.
        Dim estadoSpool As Integer = LeerEnteroCeldaGrid(dgv.Rows(e.RowIndex).Cells("spool_color").Value)
        Dim bgSpool As Color = colorBase
        Select Case estadoSpool
            Case 1 : bgSpool = MezclarColor(colorBase, ColorUiFondoSpoolRemesa, 0.55F)
            Case 2 : bgSpool = MezclarColor(colorBase, ColorUiFondoSpoolEnd, 0.55F)
        End Select

        ' Columnas de identificación: negrita y fondo del spool.
        If String.Equals(colName, "cod_isometrico", StringComparison.OrdinalIgnoreCase) Then
            e.CellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            e.CellStyle.Font = FuenteNegrita
            e.CellStyle.BackColor = bgSpool
            e.CellStyle.ForeColor = Color.FromArgb(30, 55, 95)
            Return
        End If
        If String.Equals(colName, "cod_spool", StringComparison.OrdinalIgnoreCase) Then
            e.CellStyle.Font = FuenteNegrita
            e.CellStyle.BackColor = bgSpool
            Return
        End If

        If String.Equals(colName, "estado_liberacion", StringComparison.OrdinalIgnoreCase) Then
            ' Estado de liberación: verde END, naranja remesa, rojizo sin producción, gris resto.
            e.CellStyle.BackColor = bgSpool
            Dim txtLib As String = Convert.ToString(e.Value, CultureInfo.InvariantCulture).Trim()
            ' Prefix match ignoring case, so longer texts that begin with these words take the
            ' colour too.
            If txtLib.StartsWith("END OK", StringComparison.OrdinalIgnoreCase) Then
                e.CellStyle.ForeColor = Color.FromArgb(18, 110, 48)
                e.CellStyle.Font = FuenteNegrita
            ElseIf txtLib.StartsWith("Remesa OK", StringComparison.OrdinalIgnoreCase) Then
                e.CellStyle.ForeColor = Color.FromArgb(175, 95, 10)
                e.CellStyle.Font = FuenteNegrita
            ElseIf txtLib.StartsWith("Sin produccion", StringComparison.OrdinalIgnoreCase) Then
                e.CellStyle.ForeColor = Color.FromArgb(170, 55, 0)
                e.CellStyle.Font = FuenteNegrita
            Else
                e.CellStyle.ForeColor = Color.FromArgb(75, 75, 75)
            End If
            Return
        End If

        Dim esAvanceRemesa As Boolean = String.Equals(colName, "avance_remesa", StringComparison.OrdinalIgnoreCase)
        Dim esAvanceEnsayo As Boolean = String.Equals(colName, "avance_ensayo", StringComparison.OrdinalIgnoreCase)

        ' Both progress columns share one helper; the boolean picks remesa (True) or ensayo
        ' (False).
        If esAvanceRemesa Then
            AplicarFormatoAvanceSpool(e, bgSpool, True)
            Return
        End If

        If esAvanceEnsayo Then
            AplicarFormatoAvanceSpool(e, bgSpool, False)
            Return
        End If

        ' Campo / taller: solo el fondo del spool.
        If String.Equals(colName, "campo_taller", StringComparison.OrdinalIgnoreCase) Then
            e.CellStyle.BackColor = bgSpool
            Return
        End If

        If String.Equals(colName, "uniones_sin_produccion", StringComparison.OrdinalIgnoreCase) Then
            e.CellStyle.BackColor = bgSpool
            If LeerEnteroCeldaGrid(e.Value) > 0 Then
                e.CellStyle.ForeColor = Color.FromArgb(170, 90, 0)
                e.CellStyle.Font = FuenteNegrita
            End If
            Return
        End If

        Dim valCelda As String = Convert.ToString(e.Value, CultureInfo.InvariantCulture).Trim()
        ' Empty or "-" cells get only the spool background, before any attempt to parse a ratio.
        If valCelda = "" OrElse valCelda = "-" Then
            e.CellStyle.BackColor = bgSpool
            Return
        End If

        Dim nOk As Integer = 0, nTot As Integer = 0
        ' When parsing succeeds, nOk and nTot are filled in.
        Dim esRatioSpool As Boolean = PorcentajeEndSpoolAnalisisGrid.ParsearRatioSpool(valCelda, nOk, nTot)
        Dim esColRatioRem As Boolean = colName.StartsWith("rem_", StringComparison.OrdinalIgnoreCase)
        Dim esColRatioEns As Boolean = colName.StartsWith("ens_", StringComparison.OrdinalIgnoreCase)

        If esRatioSpool Then
            ' "rem_" columns use the first tint; every other column, "ens_" included, uses the
            ' second.
            Dim tintMax As Color = If(esColRatioRem,
                Color.FromArgb(255, 228, 190),
                Color.FromArgb(210, 238, 210))
            ' Example: nOk=3 and nTot=4 give 0.75, and scaling by 0.85 gives a blend weight of
            ' 0.6375 toward the tint. Math.Min caps the weight at 1 when nOk is large enough
            ' relative to nTot.
            Dim ratioVal As Single = CSng(nOk) / CSng(nTot)
            e.CellStyle.BackColor = MezclarColor(bgSpool, tintMax, Math.Min(1.0F, ratioVal * 0.85F))
            ' Full or over-full ratios get bold text coloured by column family; partial ratios get
            ' dark grey text in the normal font.
            If nOk >= nTot Then
                If esColRatioRem Then
                    e.CellStyle.ForeColor = Color.FromArgb(150, 80, 5)
                Else
                    e.CellStyle.ForeColor = Color.FromArgb(18, 110, 48)
                End If
                e.CellStyle.Font = FuenteNegrita
            Else
                e.CellStyle.ForeColor = Color.FromArgb(55, 55, 55)
            End If
        ElseIf PorcentajeEndSpoolAnalisisGrid.RatioSpoolCompleto(valCelda) Then
            If esColRatioRem Then
                e.CellStyle.ForeColor = Color.FromArgb(180, 95, 15)
            ElseIf esColRatioEns Then
                e.CellStyle.ForeColor = Color.FromArgb(22, 120, 55)
            End If
            e.CellStyle.Font = FuenteNegrita
            e.CellStyle.BackColor = bgSpool
        Else
            e.CellStyle.BackColor = bgSpool
        End If
    End Sub

End Module
