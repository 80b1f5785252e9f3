Partial Public Module PorcentajeEndGridEstilo

    Public Const ModoDetalle As String = "pe_detalle"
    Public Const ModoAmbito As String = "pe_ambito"
    Public Const ModoAmbitoPorEnd As String = "pe_ambito_end"
    Public Const ModoAmbitoCircuito As String = "pe_ambito_circuito"
    Public Const ModoAmbitoIsometrico As String = "pe_ambito_isometrico"
    Public Const ModoAmbitoArea As String = "pe_ambito_area"
    Public Const ModoAmbitoLinea As String = "pe_ambito_linea"
    Public Const ModoClasif As String = "pe_clasif"

    Public Const ModoBatchAmbito As String = "pe_batch_ambito"

    Public Const ModoResumenBatchTotal As String = "pe_resumen_batch_total"

    '''<summary>Resumen de ámbito por criterio: ámbito (col 0) + un grupo general + bloque
    ''' acotado por cada END, con REQ/%/OK/NOK, más un detalle opcional de rechazos.</summary>
    Public Const ModoResumenAmbitoDetalle As String = "pe_resumen_ambito_detalle"

    '''<summary>Primera columna del vistazo batch: Batch + Panel (Spool) + Isométrico, con
    ''' barra ordenar/filtrar sin la fila combo-fusiones.</summary>
    Public Const ModoBatchDetallePanel As String = "pe_batch_detalle_panel"

    '''<summary>Listado de batches por fecha de última revisión (PorcentajeEndListadoBatchDatos):
    ''' columnas fijas estándar + una por cada END, todas alineadas al centro.</summary>
    Public Const ModoListadoBatch As String = "pe_listado_batch"

    '''<summary>Detalle de partidas de liberación por END (PorcentajeEndLiberacionDetallePartidas)
    ''' o por grupo de partidas (PorcentajeEndLiberacionResumen/Panel, filtrando por codigo).
    ''' Columnas fijas con la última revisión de marcaje del spool y bloque por END con
    ''' OK/NOK, revisiones y últimas revisiones. Con zoom al contenido, cabecera doble (etapa + métrica).</summary>
    Public Const ModoDetalleLiberacion As String = "pe_detalle_liberacion"

    '''<summary>Resumen de liberación por END (PorcentajeEndLiberacionResumenEnd/Detalle).
    ''' Las columnas de cada END llevan la etapa de liberación como cabecera y las métricas
    ''' OK/NOK/totales como subcabecera: cabecera doble con alturas ajustadas al contenido, sin zoom.</summary>
    Public Const ModoResumenEndLiberacion As String = "pe_resumen_end_liberacion"

    '''<summary>Área/proveedor → END con porcentaje (PorcentajeEndAreasEnd/Detalle). Grid
    ''' no editable, ajustado al contenido.</summary>
    Public Const ModoInformeAreas As String = "pe_informe_areas"

    '''<summary>Informes de actividad de marcaje (pestañas marcar/revisar de ActMarcajeSpool):
    ''' grid NO editable.</summary>
    Public Const ModoActividadMarcaje As String = "pe_actividad_marcaje"

    '''<summary>Informe de revisiones de operarios NO vinculadas a ninguna regla de porcentaje:
    ''' cada END con sus revisiones, último aspecto y valores.</summary>
    Public Const ModoInformeSinRegla As String = "pe_informe_sin_regla"

    '''<summary>Cuadro "Aspectos por alcance de reglas" (multiselección pais/obra/fase/spool;
    ''' PorcentajeEndAnalisisAlcance.EjecutarCargaPorcentajeEndAnalisisAlcanceAsync): columnas
    ''' predefinidas fase/obra/k_nombre/total marcajes + bloque por END con aspectos marcados,
    ''' NOK y desviación % de su valor mínimo.</summary>
    Public Const ModoAnalisisAlcance As String = "pe_analisis_alcance"

    '''<summary>Cuadro "Análisis de aspectos" (aspectos combinados o resueltos de una agrupación de
    ''' reglas; PorcentajeEndAnalisisDimension.EjecutarCargaPorcentajeEndAnalisisDimensionAsync):
    ''' columnas predefinidas Aspectos/Cuantos/OK/NOK/Que falta/% faltante + bloque por END
    ''' seleccionado o para todas (OK, NOK, falta e iso).</summary>
    Public Const ModoAnalisisDimension As String = "pe_analisis_dimension"

    '''<summary>Cabecera de la tabla resumen por END de la pestaña reglas del módulo porcentaje_end
    ''' (PorcentajeEndReglasDatos.EjecutarCargaPorcentajeEndReglasPivotAsync): un bloque principal con
    ''' las columnas de los filtros de regla y un bloque por cada END con NOK/totales/%.</summary>
    Public Const ModoReglasPivotEnd As String = "pe_reglas_pivot_end"

    ''' <summary>
    ''' Number of active suppressions of the detail-mode DataBindingComplete reformat. Only zero or
    ''' less lets the reformat run.
    ''' </summary>
    Private _suprimirFormatoDetalleBindingComplete As Integer

    ''' <summary>Reaplica el formato del detalle espejo MARCAJE desde la tabla actual del grid,
    ''' cuando columnas extra de la vista de etapa reordenan su valor base: el enlazado directo solo
    ''' reaplica el estilo en DataBindingComplete, que ya no corre por este camino.</summary>
    Public Sub ReaplicarFormatoDetalleMarcaje(dgv As DataGridView, dt As DataTable,
                                              Optional codEnds As IList(Of String) = Nothing)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return
        Dim ends As IList(Of String) = codEnds
        ' An empty list counts as no list, so the Tag ends are used instead.
        If ends Is Nothing OrElse ends.Count = 0 Then ends = ObtenerCodEndsDesdeTag(dgv)
        If EsTablaDetallePivot(dt) Then
            ' The pivot check comes first. Only a non-pivot table with data gets the flat detail
            ' layout.
            ConfigurarGridDetallePivot(dgv, dt, ends)
        ElseIf dt IsNot Nothing Then
            ConfigurarGridDetalle(dgv, dt)
        End If
        ' Repaint runs even when no layout was applied, so the grid shows the current state.
        dgv.Refresh()
        dgv.Invalidate(True)
        ' Runs after the repaint request, once columns are laid out for either path.
        RefrescarFormatoEstadoDetallePivot(dgv)
    End Sub

    ''' <summary>
    ''' The Tag is either a plain mode string or an Object() laid out as {mode, ends, criteria}.
    ''' Anything else, including Nothing, becomes "" and matches no Case, so the grid keeps its
    ''' current layout.
    ''' </summary>
    Private Sub OnGridDataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return
        Dim modo As String = ""
        Dim ends As IEnumerable(Of String) = Nothing
        Dim tag As Object = dgv.Tag
        Dim auxAmbitoCircuito As Object()
        If TypeOf tag Is Object() Then
            auxAmbitoCircuito = CType(tag, Object())
            ' InvariantCulture keeps the mode string independent of the user's locale. A null
            ' element converts to "".
            If auxAmbitoCircuito.Length > 0 Then modo = Convert.ToString(auxAmbitoCircuito(0), System.Globalization.CultureInfo.InvariantCulture)
            If auxAmbitoCircuito.Length > 1 Then ends = TryCast(auxAmbitoCircuito(1), IEnumerable(Of String))
        Else
            modo = Convert.ToString(tag, System.Globalization.CultureInfo.InvariantCulture)
        End If
        ' Mode strings match exactly and case-sensitively against the constants above.
        Select Case modo
            ' Both modes share one layout.
            Case ModoAmbito, ModoAmbitoPorEnd : ConfigurarGridAmbitoPorEnd(dgv)
            Case ModoAmbitoCircuito : ConfigurarGridAmbitoCircuito(dgv, ends)
            Case ModoAmbitoIsometrico : ConfigurarGridAmbitoIsometrico(dgv, ends)
            Case ModoAmbitoArea : ConfigurarGridAmbitoArea(dgv, ends)
            Case ModoAmbitoLinea : ConfigurarGridAmbitoLinea(dgv, ends)
            Case ModoClasif : ConfigurarGridClasificacion(dgv)
            Case ModoBatchAmbito : ConfigurarGridBatchAmbito(dgv)
            Case ModoResumenBatchTotal : ConfigurarGridResumenBatchTotal(dgv)
            Case ModoListadoBatch : ConfigurarGridListadoBatch(dgv)
            Case ModoInformeAreas : ConfigurarGridInformeAreas(dgv)
            Case ModoActividadMarcaje : ConfigurarGridActividadMarcaje(dgv)
            Case ModoInformeSinRegla : ConfigurarGridInformeSinRegla(dgv)
            Case ModoAnalisisAlcance : ConfigurarGridAnalisisAlcance(dgv)
            Case ModoAnalisisDimension : ConfigurarGridAnalisisDimension(dgv)
            ' This mode reads ends through ObtenerCodEndsDesdeTag, which needs an IList(Of
            ' String), while "ends" above accepts any IEnumerable(Of String). A tag holding a lazy
            ' sequence reaches the ámbito handlers but gives Nothing here. A String() array
            ' satisfies both.
            Case ModoAnalisisSpool : ConfigurarGridAnalisisSpool(dgv, ObtenerCodEndsDesdeTag(dgv))
            Case ModoDetalleLiberacion : ConfigurarGridDetalleLiberacion(dgv)
            Case ModoResumenEndLiberacion : ConfigurarGridResumenEndLiberacion(dgv)
            Case ModoBatchDetallePanel : ConfigurarGridBatchDetallePanel(dgv)
            Case ModoResumenAmbitoDetalle
                ' La tabla cruda no guarda la cabecera doble del agregado: se reconstruye desde el tag.
                Dim codEnds As IList(Of String) = ObtenerCodEndsDesdeTag(dgv)
                ConfigurarGridResumenAmbitoDetalle(dgv, TryCast(dgv.DataSource, DataTable), codEnds)
            Case ModoReglasPivotEnd
                ' La tabla enlazada no guarda ends reales: el tag trae codEnds y los criterios.
                ConfigurarGridReglasPivot(dgv, TryCast(dgv.DataSource, DataTable), ObtenerCodEndsDesdeTag(dgv), ObtenerCriteriosReglasDesdeTag(dgv))
            Case ModoDeudaLaboratorio : ConfigurarGridDeudaLaboratorios(dgv, ObtenerCodEndsDesdeTag(dgv))
            Case ModoDetalle
                ' The counter is compared with "<= 0", not read as a flag, so detail-mode
                ' reformatting stays off while any holder keeps it above zero. Every increment
                ' therefore needs a matching decrement, or later bindings of detail grids stop
                ' being reformatted.
                If _suprimirFormatoDetalleBindingComplete <= 0 Then
                    ReaplicarFormatoDetalleMarcaje(dgv, ObtenerDataTableEnlazado(dgv), ObtenerCodEndsDesdeTag(dgv))
                End If
        End Select
    End Sub

    ''' <summary>Lista de END almacenada en el Tag del grid (posición 1); Nothing si no aplica.</summary>
    Private Function ObtenerCodEndsDesdeTag(dgv As DataGridView) As IList(Of String)
        ' Tag positions: 0 is the mode, 1 is the END list, 2 is the rule criteria. A shorter array
        ' or a non-array Tag gives Nothing.
        If dgv Is Nothing OrElse Not TypeOf dgv.Tag Is Object() Then Return Nothing
        Dim aux As Object() = CType(dgv.Tag, Object())
        If aux.Length < 2 Then Return Nothing
        Return TryCast(aux(1), IList(Of String))
    End Function

    ''' <summary>Criterios de las reglas guardados en el Tag del grid (posición 2), para reconstruir la
    ''' cabecera doble desde el DataSource; Nothing si no aplica.</summary>
    Private Function ObtenerCriteriosReglasDesdeTag(dgv As DataGridView) As IList(Of PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd)
        ' Position 2 is only present in the rules pivot Tag. Shorter arrays give Nothing.
        If dgv Is Nothing OrElse Not TypeOf dgv.Tag Is Object() Then Return Nothing
        Dim aux As Object() = CType(dgv.Tag, Object())
        If aux.Length < 3 Then Return Nothing
        Return TryCast(aux(2), IList(Of PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd))
    End Function

    'Pinta a mano la cabecera de los grids pivotados por END.
    Private Sub OnGridCellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs)
        ' Index -1 is the row-header column, so the top-left corner cell is skipped as well.
        If e.ColumnIndex < 0 Then Return
        Dim dgv = TryCast(sender, DataGridView)
        ' Only column-header cells (RowIndex -1) of END pivot grids are painted by hand.
        ' Everything else keeps default painting.
        If dgv Is Nothing OrElse Not EsModoGridEndPivot(dgv) OrElse e.RowIndex <> -1 Then Return
        PintarEncabezadoEndPivot(dgv, e)
    End Sub

    '''<summary>Indica si la columna es la primera de cada grupo de END (la que lleva el título
    ''' del grupo en la fila superior de la cabecera doble); el resto de columnas del mismo END
    ''' va con el título vacío.</summary>
    Private Function EsSeparadorGrupoEnd(dgv As DataGridView, nombreColumna As String) As Boolean
        ' Order matters. The ámbito-summary check runs first because its blocks are found by
        ' prefix, not by suffix. The pivot, rules and debt checks each test one suffix, and "_uni"
        ' is the default for every other grid.
        If EsGridResumenAmbitoDetalle(dgv) Then
            If String.Equals(nombreColumna, "general", StringComparison.Ordinal) Then Return True
            Dim ends = ObtenerCodEndsDesdeTag(dgv)
            Dim pref As String = PorcentajeEndMarcajeResumen.PrefResumenColumna(nombreColumna, ends)
            If pref = "" Then Return False
            'Primera columna visible del bloque del END.
            Dim primera As DataGridViewColumn = Nothing
            ' DisplayIndex order, not collection order, so the leftmost block column on screen
            ' gets the title even after columns are moved. Hidden columns are skipped.
            For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(x) x.DisplayIndex)
                If c.Visible AndAlso String.Equals(PorcentajeEndMarcajeResumen.PrefResumenColumna(c.Name, ends), pref,
                                                   StringComparison.OrdinalIgnoreCase) Then
                    primera = c : Exit For
                End If
            Next
            ' A column whose prefix has no visible first column, or is not that column, gets an
            ' empty title.
            Return primera IsNot Nothing AndAlso String.Equals(primera.Name, nombreColumna, StringComparison.Ordinal)
        End If
        If EsGridDetallePivot(dgv) Then Return nombreColumna.EndsWith("_pct", StringComparison.Ordinal)
        If EsGridReglasPivot(dgv) Then
            'Cabecera doble de la tabla resumen por END de reglas: la columna _pct de cada
            'bloque de END lleva el título del END en la fila superior.
            Return nombreColumna.EndsWith("_pct", StringComparison.Ordinal)
        End If
        'Cabecera doble de la tabla de deuda remesas / en-laboratorio: la columna del bloque
        'de cada END acabada en _remesas_pte lleva el título del END en la fila superior.
        If EsGridDeudaLaboratorio(dgv) Then Return nombreColumna.EndsWith(SufijoRemesasDeudaLab, StringComparison.Ordinal)
        Return nombreColumna.EndsWith("_uni", StringComparison.Ordinal)
    End Function

    '''<summary>Prefijos de END (código corto) representados por las columnas visibles de un grid
    ''' con cabecera doble: los del Tag y, si no hay, los deducidos de sus columnas.</summary>
    Private Function ResolverCodEndsGrupoEnd(dgv As DataGridView) As IList(Of String)
        ' Ends from the Tag win. Columns are only scanned when the Tag has none.
        Dim ends As IList(Of String) = ObtenerCodEndsDesdeTag(dgv)
        If ends IsNot Nothing AndAlso ends.Count > 0 Then Return ends
        If EsGridDetallePivot(dgv) Then
            Dim lista As New List(Of String)
            Dim yaBuscados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(x) x.DisplayIndex)
                If c.Visible AndAlso c.Name.EndsWith("_pct", StringComparison.Ordinal) Then
                    ' Removing the 4-character "_pct" suffix gives the prefix, e.g. "RIG_pct"
                    ' becomes "RIG". Duplicates are compared without case, and the first in
                    ' display order is kept.
                    Dim pref As String = c.Name.Substring(0, c.Name.Length - 4)
                    If Not String.IsNullOrWhiteSpace(pref) AndAlso Not yaBuscados.Contains(pref) Then
                        yaBuscados.Add(pref)
                        lista.Add(pref)
                    End If
                End If
            Next
            Return lista
        End If
        If EsGridReglasPivot(dgv) Then
            'Tabla resumen por END de reglas: sin codEnds, fallback desde sus columnas _pct, una por END.
            Dim lista As New List(Of String)
            Dim yaBuscados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(x) x.DisplayIndex)
                If c.Visible AndAlso c.Name.EndsWith("_pct", StringComparison.Ordinal) Then
                    Dim pref As String = c.Name.Substring(0, c.Name.Length - 4)
                    If Not String.IsNullOrWhiteSpace(pref) AndAlso Not yaBuscados.Contains(pref) Then
                        yaBuscados.Add(pref)
                        lista.Add(pref)
                    End If
                End If
            Next
            Return lista
        End If
        ' Every other double-header grid resolves its ends the ámbito-circuit way.
        Return ResolverCodEndsAmbitoCircuito(dgv)
    End Function

    '''<summary>Prefijos de END del cuadro pivote por ámbito_circuito: codEnds del grid con fallback
    ''' a las columnas *_req visibles.</summary>
    Private Function ResolverCodEndsAmbitoCircuito(dgv As DataGridView) As IList(Of String)
        Dim codEnds As IList(Of String) = ObtenerCodEndsAmbitoCircuito(dgv)
        If codEnds IsNot Nothing AndAlso codEnds.Count > 0 Then Return codEnds
        Dim lista As New List(Of String)
        Dim yaBuscados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(x) x.DisplayIndex)
            ' The prefix comes from "_req" columns, e.g. "UT_req" becomes "UT".
            If c.Visible AndAlso c.Name.EndsWith("_req", StringComparison.Ordinal) Then
                Dim pref As String = c.Name.Substring(0, c.Name.Length - 4)
                If Not String.IsNullOrWhiteSpace(pref) AndAlso Not yaBuscados.Contains(pref) Then
                    yaBuscados.Add(pref)
                    lista.Add(pref)
                End If
            End If
        Next
        Return lista
    End Function

    '''<summary>Prefijo de END al que pertenece una columna ("RIG_uni" -> "RIG"; "general" para la
    ''' columna general); cadena vacía si no casa con ninguno. Si un END casa por prefijo con la
    ''' columna gana ese; si no, lo que precede al último "_".</summary>
    Private Function PrefEndColumna(nombreColumna As String, codEnds As IList(Of String)) As String
        ' Matched without case here, while EsSeparadorGrupoEnd matches "general" by exact case.
        If String.Equals(nombreColumna, "general", StringComparison.OrdinalIgnoreCase) Then Return "general"
        ' The last-underscore fallback below only runs when codEnds is not Nothing. An empty list
        ' still reaches it: "RIG_NDT_uni" with no ends gives "RIG_NDT".
        If codEnds Is Nothing OrElse String.IsNullOrWhiteSpace(nombreColumna) Then Return ""
        'Agregado de marcaje por criterio: su prefijo de resumen gana a los ends del tag.
        Dim prefResumen As String = PorcentajeEndMarcajeResumen.PrefResumenColumna(nombreColumna, codEnds)
        If prefResumen <> "" Then Return prefResumen
        ' The first entry of codEnds whose column-safe form plus "_" starts the name wins. When
        ' one code is a prefix of another, list order decides which block the column joins.
        For Each c In codEnds
            Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(c)
            If nombreColumna.StartsWith(pref & "_", StringComparison.Ordinal) Then Return pref
        Next
        Dim i As Integer = nombreColumna.LastIndexOf("_"c)
        ' No underscore, or one only at position 0, gives "". That marks the column as outside any
        ' END block.
        If i <= 0 Then Return ""
        Return nombreColumna.Substring(0, i)
    End Function

    '''<summary>Título del grupo de cabecera de un bloque de END (fila superior de la cabecera doble).</summary>
    Private Function TituloEndGrupo(pref As String, codEnds As IList(Of String)) As String
        ' The general block is titled independently of the END list.
        If String.Equals(pref, "general", StringComparison.OrdinalIgnoreCase) Then Return "General"
        If String.IsNullOrWhiteSpace(pref) Then Return ""
        If codEnds IsNot Nothing Then
            For Each c In codEnds
                ' The title comes from the original code, not the column-safe prefix, when one of
                ' them maps to pref.
                If String.Equals(PorcentajeEndLiberacionConsultas.SafeCodEndCol(c), pref, StringComparison.OrdinalIgnoreCase) Then
                    Return PorcentajeEndTecnicaRx.TituloPivoteDeuda(c)
                End If
            Next
        End If
        ' With no matching code, the prefix itself is passed to the title builder.
        Return PorcentajeEndTecnicaRx.TituloPivoteDeuda(pref)
    End Function

    '''<summary>Cabecera a plasmar en el portapapeles para un grid con los estilos de
    ''' porcentaje_end aplicados. La cabecera doble se exporta íntegra (la fila superior lleva
    ''' los títulos de los bloques de END); el resto de grids, la plana. Sin DataGridView devuelve
    ''' una lista vacía.</summary>
    Public Function CabecerasVisiblesParaPortapapeles(dgv As DataGridView) As List(Of String())
        Dim res As New List(Of String())
        If dgv Is Nothing Then Return res
        'Columnas visibles en orden de visualización.
        Dim cols As List(Of DataGridViewColumn) = dgv.Columns.Cast(Of DataGridViewColumn).
            Where(Function(c) c IsNot Nothing AndAlso c.Visible).OrderBy(Function(c) c.DisplayIndex).ToList()
        ' With no visible columns the result is an empty list, not a row with no cells.
        If cols.Count = 0 Then Return res
        If Not EsGridConCabeceraDobleEnd(dgv) Then
            ' Flat export: one row, and a null header becomes "".
            res.Add(cols.Select(Function(c) If(c.HeaderText, "")).ToArray())
            Return res
        End If
        ' Both rows get exactly one cell per visible column, so they stay aligned when pasted.
        Dim filaSup As New List(Of String)
        Dim filaInf As New List(Of String)
        ' Ends are resolved once for the whole export.
        Dim codEnds As IList(Of String) = ResolverCodEndsGrupoEnd(dgv)
        For Each c In cols
            If EsColumnaMetricaEndEnGrid(dgv, c.Name) Then
                ' Título del END solo en la primera columna de su bloque; la métrica va debajo.
                Dim titGrupo As String = TituloEndGrupo(PrefEndColumna(c.Name, codEnds), codEnds)
                ' Only the first visible column of each block carries the END title, which mirrors
                ' the painted header.
                filaSup.Add(If(EsPrimeraColumnaGrupoEnd(dgv, c.Name), titGrupo, ""))
                filaInf.Add(If(SubtituloMetricaEndEnGrid(dgv, c.Name), ""))
            Else
                ' Columnas fijas: su título arriba y la fila inferior vacía.
                filaSup.Add(If(c.HeaderText, ""))
                filaInf.Add("")
            End If
        Next
        res.Add(filaSup.ToArray())
        res.Add(filaInf.ToArray())
        Return res
    End Function

    '''<summary>Indica que el grid lleva la cabecera doble por END (END arriba + métricas abajo).</summary>
    Private Function EsGridConCabeceraDobleEnd(dgv As DataGridView) As Boolean
        If dgv Is Nothing Then Return False
        ' Only these grids export two header rows. All others export the flat header.
        Return EsGridDeudaLaboratorio(dgv) OrElse EsGridDetallePivot(dgv) OrElse EsGridReglasPivot(dgv) OrElse
               EsGridAmbitoPivotCompacto(dgv) OrElse EsGridResumenAmbitoDetalle(dgv)
    End Function

    '''<summary>Indica si la columna visible es la primera del bloque de métricas de su END (la que
    ''' lleva el título de cabecera doble); el resto va con el título de grupo vacío.</summary>
    Private Function EsPrimeraColumnaGrupoEnd(dgv As DataGridView, nombreColumna As String) As Boolean
        If dgv Is Nothing OrElse String.IsNullOrWhiteSpace(nombreColumna) Then Return False
        Dim ends As IList(Of String) = ResolverCodEndsGrupoEnd(dgv)
        Dim pref As String = PrefEndColumna(nombreColumna, ends)
        ' A column with no END prefix is never the first of a block.
        If pref = "" Then Return False
        ' The first visible column in display order that shares the prefix decides the answer. The
        ' names are then compared by exact case.
        For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn).OrderBy(Function(x) x.DisplayIndex)
            If c.Visible AndAlso String.Equals(PrefEndColumna(c.Name, ends), pref, StringComparison.OrdinalIgnoreCase) Then
                Return String.Equals(c.Name, nombreColumna, StringComparison.Ordinal)
            End If
        Next
        Return False
    End Function

End Module
