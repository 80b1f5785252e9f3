' Sets up the porcentaje_end grids and answers questions about them: it applies the shared skin,
' stores the grid's mode in its Tag, attaches the formatting, painting, tooltip and scroll
' handlers, and configures the long-detail, pivoted-detail and rules grids through the column
' helpers. The Tag is the shared state. PrepararGrid and EnlazarDataGridView may store a plain
' mode string there. The Configurar routines for the pivoted grids store an Object() array of the
' mode, the END list and, for rules, the criteria. EsGridDetallePivot, ObtenerModoGrid and the
' custom header painter all read that Tag. The Configurar routines only act on columns that
' already exist, so they run after the table is bound.
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' Piel común de los grids de porcentaje_end: colores, fuentes, preparación y enlace de grids,
''' utilidades de columnas (títulos, orden, fijas, ids) y consultas del modo guardado en el Tag.
''' </summary>
Partial Public Module PorcentajeEndGridEstilo

    ' Fondos de los paneles de la UI de marcaje (cabeceras de filtros, notas, remesa, informe...).
    Public ReadOnly ColorUiFondoAlcance As Color = Color.FromArgb(236, 244, 252)
    Public ReadOnly ColorUiFondoBatch As Color = Color.FromArgb(240, 248, 240)
    Public ReadOnly ColorUiFondoInforme As Color = Color.FromArgb(243, 240, 252)
    Public ReadOnly ColorUiFondoRemesa As Color = Color.FromArgb(253, 244, 232)
    Public ReadOnly ColorUiFondoNotaCircuito As Color = Color.FromArgb(255, 250, 225)
    Public ReadOnly ColorUiFondoNotaIsometrico As Color = Color.FromArgb(250, 246, 230)
    Public ReadOnly ColorUiFondoNotaUnion As Color = Color.FromArgb(255, 243, 224)

    ''' <summary>Valores de los campos ReadOnly de la piel (fuentes, colores y paletas por END).</summary>
    Sub New()
        ' A module's Sub New is its shared constructor. It runs once, before any member of the
        ' module is first used, so these ReadOnly fonts and colours are set before any grid is
        ' skinned. The bold and header fonts have the same settings but are separate Font objects.
        FuenteNormal = New Font("Segoe UI", 8.25F, FontStyle.Regular)
        FuenteNegrita = New Font("Segoe UI", 8.25F, FontStyle.Bold)
        FuenteCabecera = New Font("Segoe UI", 8.25F, FontStyle.Bold)
        ColorFilaPar = Color.White
        ColorFilaImpar = Color.FromArgb(246, 248, 251)
        ColorCabecera = Color.FromArgb(224, 232, 242)
        ColorCabeceraTexto = Color.FromArgb(30, 45, 70)
        ColorSeparadorGrupo = Color.FromArgb(120, 140, 170)
        ColorSeleccion = Color.FromArgb(204, 224, 248)
        ColorUiFondoSpoolRemesa = Color.FromArgb(255, 214, 160)
        ColorUiFondoSpoolEnd = Color.FromArgb(176, 226, 184)
        ' The two palettes have six entries each and are paired by position. The first gives the
        ' light background of an END's cells and lower header band. The second gives the stronger
        ' colour of that END's top header band.
        PaletaFondoEndGrupo = New Color() {
            Color.FromArgb(226, 238, 250), Color.FromArgb(232, 245, 228), Color.FromArgb(252, 238, 224),
            Color.FromArgb(240, 232, 250), Color.FromArgb(250, 246, 220), Color.FromArgb(226, 244, 244)}
        PaletaFondoEndCabecera = New Color() {
            Color.FromArgb(184, 208, 236), Color.FromArgb(192, 224, 184), Color.FromArgb(244, 204, 170),
            Color.FromArgb(212, 196, 236), Color.FromArgb(236, 224, 160), Color.FromArgb(176, 222, 222)}
    End Sub

#Region "Piel y preparación"

    ''' <summary>Piel base de cualquier grid: fuentes, colores de cabecera, filas alternas y
    ''' selección, sin fila de nuevo registro ni cabeceras de fila.</summary>
    Public Sub AplicarPielGrid(dgv As DataGridView)
        If dgv Is Nothing Then Return
        ' Turning on double buffering first means that the skin changes below, and later custom
        ' painting, are drawn off-screen.
        ActivarDobleBuffer(dgv)
        dgv.BackgroundColor = Color.White
        dgv.BorderStyle = BorderStyle.None
        ' Header visual styles must be turned off, or the column-header BackColor and ForeColor
        ' set below are ignored and the system theme is drawn instead.
        dgv.EnableHeadersVisualStyles = False
        dgv.RowHeadersVisible = False
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToResizeRows = False
        dgv.GridColor = Color.FromArgb(220, 226, 234)
        dgv.DefaultCellStyle.Font = FuenteNormal
        dgv.DefaultCellStyle.SelectionBackColor = ColorSeleccion
        dgv.DefaultCellStyle.SelectionForeColor = Color.Black
        dgv.RowsDefaultCellStyle.BackColor = ColorFilaPar
        dgv.AlternatingRowsDefaultCellStyle.BackColor = ColorFilaImpar
        dgv.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
        dgv.ColumnHeadersDefaultCellStyle.BackColor = ColorCabecera
        dgv.ColumnHeadersDefaultCellStyle.ForeColor = ColorCabeceraTexto
        dgv.ColumnHeadersDefaultCellStyle.Font = FuenteCabecera
        dgv.ColumnHeadersDefaultCellStyle.SelectionBackColor = ColorCabecera
        dgv.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
    End Sub

    ''' <summary>Activa el doble buffer (propiedad protegida) para evitar parpadeo al pintar.</summary>
    Private Sub ActivarDobleBuffer(dgv As DataGridView)
        Try
            ' DoubleBuffered is a protected property, so it can only be set from outside through
            ' reflection on the non-public instance property. If the property cannot be found or
            ' set, the empty Catch leaves the grid working without buffering.
            Dim pi = GetType(DataGridView).GetProperty("DoubleBuffered", BindingFlags.Instance Or BindingFlags.NonPublic)
            If pi IsNot Nothing Then pi.SetValue(dgv, True, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>Deja el grid listo para un modo de porcentaje_end: piel, modo en el Tag (si el
    ''' Tag no lleva ya el modo) y los manejadores de formato, cabecera y tooltips.</summary>
    Public Sub PrepararGrid(dgv As DataGridView, modo As String)
        If dgv Is Nothing Then Return
        AplicarPielGrid(dgv)
        ' La rejilla ocupa su contenedor (pestaña o diálogo) salvo que el llamador la acople de otra forma.
        dgv.Dock = DockStyle.Fill
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.MultiSelect = True
        dgv.ReadOnly = True
        ' An Object() Tag that already carries the same mode is kept, which preserves the END list
        ' and criteria stored there by a Configurar routine. A string Tag, or an array with a
        ' different mode, is replaced by the plain mode string.
        If Not TypeOf dgv.Tag Is Object() OrElse Not String.Equals(ObtenerModoGrid(dgv), modo, StringComparison.Ordinal) Then
            dgv.Tag = modo
        End If
        ' Each handler is removed before it is added, so calling PrepararGrid again on the same
        ' grid never attaches a handler twice. Removing a handler that is not attached does
        ' nothing.
        RemoveHandler dgv.DataBindingComplete, AddressOf OnGridDataBindingComplete
        AddHandler dgv.DataBindingComplete, AddressOf OnGridDataBindingComplete
        RemoveHandler dgv.CellFormatting, AddressOf OnGridCellFormatting
        AddHandler dgv.CellFormatting, AddressOf OnGridCellFormatting
        RemoveHandler dgv.CellPainting, AddressOf OnGridCellPainting
        AddHandler dgv.CellPainting, AddressOf OnGridCellPainting
        RemoveHandler dgv.CellToolTipTextNeeded, AddressOf OnGridCellToolTipTextNeeded
        AddHandler dgv.CellToolTipTextNeeded, AddressOf OnGridCellToolTipTextNeeded
    End Sub

    ''' <summary>Tooltips de las celdas del detalle de marcaje: fecha de informe, portador del
    ''' batch, rol de muestreo y nota operativa de la unión/END.</summary>
    Private Sub OnGridCellToolTipTextNeeded(sender As Object, e As DataGridViewCellToolTipTextNeededEventArgs)
        ' Tooltips exist only for data cells (row and column index 0 or more) of detail-mode
        ' grids. Other grids keep whatever tooltip the grid supplies.
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        If Not String.Equals(ObtenerModoGrid(dgv), ModoDetalle, StringComparison.Ordinal) Then Return
        Dim colName As String = dgv.Columns(e.ColumnIndex).Name
        If EsGridDetallePivot(dgv) Then
            ' In the pivoted detail the END prefix comes from the column name. A column that
            ' resolves to no prefix gets no tooltip.
            Dim pref As String = ResolverPrefijoEndColumnaDetallePivot(colName)
            If pref = "" Then Return
            ' The status cell combines the report-date tip and the open-note tip for this row's
            ' union and END. The batch cell combines the text stored in the hidden pref_batch_tip
            ' column with the carrier tip.
            If colName.EndsWith("_estado", StringComparison.Ordinal) Then
                e.ToolTipText = CombinarToolTips(ToolTipFechaInformeDetallePivot(dgv, e.RowIndex, pref),
                                                 ToolTipNotaUnionEndMarcaje(dgv, e.RowIndex, LeerIdEndCeldaDetalle(dgv, e.RowIndex, pref)))
            ElseIf colName.EndsWith("_batch", StringComparison.Ordinal) Then
                Dim tipBatch As String = ValorCeldaTexto(dgv, e.RowIndex, pref & "_batch_tip")
                e.ToolTipText = CombinarToolTips(tipBatch, ToolTipPortadorEstadoEndPivot(dgv, e.RowIndex, pref))
            ElseIf colName.EndsWith("_req", StringComparison.Ordinal) Then
                e.ToolTipText = ToolTipMuestreoCasadoPivot(dgv, e.RowIndex, pref)
            End If
        ElseIf String.Equals(colName, "estado_end", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(colName, "informe", StringComparison.OrdinalIgnoreCase) Then
            ' The long detail has one END per row, so its status and report columns pass an empty
            ' prefix to read that row's END id.
            e.ToolTipText = CombinarToolTips(ToolTipFechaInformeDetalleLong(dgv, e.RowIndex),
                                             ToolTipNotaUnionEndMarcaje(dgv, e.RowIndex, LeerIdEndCeldaDetalle(dgv, e.RowIndex, "")))
        End If
    End Sub

    ''' <summary>Engancha (una sola vez) los eventos de tamaño, scroll, pintado de separadores y
    ''' popup de spool de los grids pivotados por END.</summary>
    Public Sub EngancharEventosEndPivot(dgv As DataGridView)
        If dgv Is Nothing Then Return
        ' The same remove-then-add pattern as PrepararGrid. CellPainting is attached here too, and
        ' because both places remove it first, the grid keeps a single subscription to
        ' OnGridCellPainting whichever routine runs first.
        RemoveHandler dgv.SizeChanged, AddressOf OnGridAmbitoCircuitoResize
        AddHandler dgv.SizeChanged, AddressOf OnGridAmbitoCircuitoResize
        RemoveHandler dgv.Scroll, AddressOf OnGridAmbitoCircuitoScroll
        AddHandler dgv.Scroll, AddressOf OnGridAmbitoCircuitoScroll
        RemoveHandler dgv.RowPostPaint, AddressOf OnGridAmbitoCircuitoRowPostPaint
        AddHandler dgv.RowPostPaint, AddressOf OnGridAmbitoCircuitoRowPostPaint
        RemoveHandler dgv.CellPainting, AddressOf OnGridCellPainting
        AddHandler dgv.CellPainting, AddressOf OnGridCellPainting
        RemoveHandler dgv.CellMouseEnter, AddressOf OnGridDetalleSpoolTooltipEnter
        AddHandler dgv.CellMouseEnter, AddressOf OnGridDetalleSpoolTooltipEnter
        RemoveHandler dgv.MouseLeave, AddressOf OnGridDetalleSpoolTooltipLeave
        AddHandler dgv.MouseLeave, AddressOf OnGridDetalleSpoolTooltipLeave
    End Sub

    ''' <summary>Enlaza la tabla al grid a través del BindingSource y, en el detalle de marcaje,
    ''' aplica el formato (el DataBindingComplete puede estar suprimido por el llamador).</summary>
    Public Sub EnlazarDataGridView(dgv As DataGridView, bs As BindingSource, dt As DataTable, modo As String)
        ' A missing Tag is filled with the mode. An existing Tag, including the Object() array of
        ' a pivoted grid, is left untouched.
        If dgv Is Nothing OrElse bs Is Nothing Then Return
        If dgv.Tag Is Nothing Then dgv.Tag = modo
        bs.DataSource = dt
        ' Assigning the same BindingSource again would not rebind. When the grid is already bound
        ' to bs, ResetBindings(True) tells listeners that the schema changed, so the columns of
        ' the new table are regenerated.
        If dgv.DataSource IsNot bs Then
            dgv.DataSource = bs
        Else
            bs.ResetBindings(True)
        End If
        ' The detail format is reapplied directly here because the DataBindingComplete handler may
        ' be suppressed while this runs inside EjecutarSinFormatoDetalleBindingComplete.
        If String.Equals(modo, ModoDetalle, StringComparison.Ordinal) Then
            ReaplicarFormatoDetalleMarcaje(dgv, dt, ObtenerCodEndsDesdeTag(dgv))
        End If
    End Sub

    ''' <summary>Ejecuta la acción sin que el DataBindingComplete del detalle reformatee el grid.</summary>
    Public Sub EjecutarSinFormatoDetalleBindingComplete(accion As Action)
        If accion Is Nothing Then Return
        ' A counter is used instead of a flag, so nested calls work: the counter stays above zero
        ' until the outermost action ends. The Finally block decrements it even if the action
        ' throws.
        Threading.Interlocked.Increment(_suprimirFormatoDetalleBindingComplete)
        Try
            accion()
        Finally
            Threading.Interlocked.Decrement(_suprimirFormatoDetalleBindingComplete)
        End Try
    End Sub

    ''' <summary>Asunto para los tooltips de fecha de informe y portador (0 los desactiva).</summary>
    Public Sub EstablecerAsuntoTooltipMarcaje(idAsunto As Integer)
        ' The value is stored in a module-wide field, so it applies to every grid that shows these
        ' tooltips, not to a single grid.
        _idAsuntoTooltipMarcaje = idAsunto
    End Sub

    ''' <summary>Índice de claves unión/END con nota abierta y sus textos, para el aviso "*".</summary>
    Public Sub EstablecerIndiceNotasUnionEndMarcaje(indice As HashSet(Of String), textos As Dictionary(Of String, String))
        ' Both collections are stored by reference as passed, not copied. If the caller later
        ' changes them, the next repaint or tooltip shows that change.
        _indiceNotasUnionEndMarcaje = indice
        _textoNotasUnionEndMarcaje = textos
    End Sub

    ''' <summary>Repinta las celdas de estado para reflejar el índice de notas actual; con
    ''' completo repinta el grid entero.</summary>
    Public Sub RefrescarAvisoNotasEnDetalleMarcaje(dgv As DataGridView, completo As Boolean)
        If dgv Is Nothing OrElse dgv.IsDisposed Then Return
        ' With completo, the whole grid is invalidated. Otherwise only visible status columns are
        ' repainted: the pivoted pref_estado columns and the long detail's estado_end.
        If completo Then
            dgv.Invalidate()
            Return
        End If
        For Each c As DataGridViewColumn In dgv.Columns
            If c.Visible AndAlso (EsColumnaEstadoDetallePivot(c.Name) OrElse String.Equals(c.Name, "estado_end", StringComparison.Ordinal)) Then
                dgv.InvalidateColumn(c.Index)
            End If
        Next
    End Sub

    ''' <summary>Repinta la columna cod_spool (el color sale del índice de spools); con ids solo
    ''' las filas de esas uniones.</summary>
    Public Sub RefrescarColorSpoolDetalleMarcaje(dgv As DataGridView, idsUnion As IEnumerable(Of Integer))
        ' Nothing is repainted if the grid has no cod_spool column.
        If dgv Is Nothing OrElse dgv.IsDisposed OrElse Not dgv.Columns.Contains("cod_spool") Then Return
        Dim idxCol As Integer = dgv.Columns("cod_spool").Index
        ' A null id list, or a grid with no id_union column to match against, repaints the whole
        ' cod_spool column. An empty id list repaints nothing, because no row matches.
        If idsUnion Is Nothing OrElse Not dgv.Columns.Contains("id_union") Then
            dgv.InvalidateColumn(idxCol)
            Return
        End If
        Dim setIds As New HashSet(Of Integer)(idsUnion)
        For Each row As DataGridViewRow In dgv.Rows
            ' Ids are read with LeerEnteroCeldaGrid, so a row whose id_union is empty or not a
            ' number reads as 0. Those rows match only if 0 is among the ids.
            If setIds.Contains(LeerEnteroCeldaGrid(row.Cells("id_union").Value)) Then dgv.InvalidateCell(idxCol, row.Index)
        Next
    End Sub

    ''' <summary>Repinta las columnas de estado/confirmado del detalle pivotado.</summary>
    Public Sub RefrescarFormatoEstadoDetallePivot(dgv As DataGridView)
        If dgv Is Nothing OrElse Not EsGridDetallePivot(dgv) Then Return
        For Each c As DataGridViewColumn In dgv.Columns
            If c.Visible AndAlso (c.Name.EndsWith("_estado", StringComparison.Ordinal) OrElse c.Name.EndsWith("_confirmado", StringComparison.Ordinal)) Then
                dgv.InvalidateColumn(c.Index)
            End If
        Next
    End Sub

    ''' <summary>Color de fondo de la celda cod_spool según la liberación del segmento de spool
    ''' (remesa completa o END completo), mezclado con el fondo de la fila.</summary>
    Public Sub AplicarColorSpoolLiberacionEnCelda(dgv As DataGridView, e As DataGridViewCellFormattingEventArgs)
        If dgv Is Nothing OrElse e Is Nothing OrElse e.RowIndex < 0 Then Return
        Dim codSpool As String = ValorCeldaTexto(dgv, e.RowIndex, "cod_spool")
        If codSpool = "" Then Return
        ' Production defaults to True when the row is not a DataRowView, for example an unbound
        ' row. Only rows bound to a DataRow are checked.
        Dim tieneProduccion As Boolean = True
        Dim drv = TryCast(dgv.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If drv IsNot Nothing Then tieneProduccion = PorcentajeEndSpoolLiberacion.TieneProduccionFilaPivot(drv.Row)
        Dim estado As Integer = PorcentajeEndSpoolLiberacion.ResolverColorFondoSpool(codSpool,
            ValorCeldaTexto(dgv, e.RowIndex, "campo_taller"), tieneProduccion,
            ValorCeldaTexto(dgv, e.RowIndex, "cod_isometrico"),
            LeerEnteroCeldaGrid(If(dgv.Columns.Contains("id_union"), dgv.Rows(e.RowIndex).Cells("id_union").Value, Nothing)))
        ' Only the two liberation states recolour the cell. Any other returned value leaves the
        ' row's alternating background as it is. The blend keeps some of the row colour, so odd
        ' and even rows stay distinct.
        Select Case estado
            Case PorcentajeEndSpoolLiberacion.ColorFondoSpoolRemesa
                e.CellStyle.BackColor = MezclarColor(e.CellStyle.BackColor, ColorUiFondoSpoolRemesa, 0.55F)
            Case PorcentajeEndSpoolLiberacion.ColorFondoSpoolEnd
                e.CellStyle.BackColor = MezclarColor(e.CellStyle.BackColor, ColorUiFondoSpoolEnd, 0.55F)
        End Select
    End Sub

#End Region

#Region "Columnas"

    ''' <summary>Oculta las columnas de identificadores (id, id_*, *_id).</summary>
    Public Sub OcultarColumnasId(dgv As DataGridView)
        If dgv Is Nothing Then Return
        For Each c As DataGridViewColumn In dgv.Columns
            ' A Nothing name is treated as empty. For example, "id", "id_union" and "union_id" are
            ' hidden, but "idx" or "valid" are not.
            Dim n As String = If(c.Name, "")
            If String.Equals(n, "id", StringComparison.OrdinalIgnoreCase) OrElse
               n.StartsWith("id_", StringComparison.OrdinalIgnoreCase) OrElse
               n.EndsWith("_id", StringComparison.OrdinalIgnoreCase) Then
                c.Visible = False
            End If
        Next
    End Sub

    Public Sub AplicarTitulos(dgv As DataGridView, titulos As IDictionary(Of String, String))
        If dgv Is Nothing OrElse titulos Is Nothing Then Return
        For Each kv In titulos
            If dgv.Columns.Contains(kv.Key) Then dgv.Columns(kv.Key).HeaderText = kv.Value
        Next
    End Sub

    ''' <summary>Coloca delante, en ese orden, las columnas indicadas que existan; el resto queda
    ''' detrás en su orden actual.</summary>
    Public Sub OrdenarColumnas(dgv As DataGridView, orden As IEnumerable(Of String))
        If dgv Is Nothing OrElse orden Is Nothing Then Return
        Dim idx As Integer = 0
        Dim usados As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each nombre In orden
            ' Names that are blank, missing from the grid, or repeated (case-insensitive, through
            ' usados) are skipped and do not use up a position.
            If String.IsNullOrEmpty(nombre) OrElse Not dgv.Columns.Contains(nombre) OrElse Not usados.Add(nombre) Then Continue For
            ' Setting DisplayIndex moves the column to that position and shifts the others, so
            ' after the loop the listed columns hold positions 0, 1, 2… and the rest follow in the
            ' relative order they already had.
            dgv.Columns(nombre).DisplayIndex = idx
            idx += 1
        Next
    End Sub

    Public Sub PrimeraColumnaVisibleNegrita(dgv As DataGridView)
        If dgv Is Nothing Then Return
        ' The first visible column is found by DisplayIndex, not by Index, so it is the leftmost
        ' column on screen even after reordering.
        Dim c = dgv.Columns.Cast(Of DataGridViewColumn)().Where(Function(x) x.Visible).OrderBy(Function(x) x.DisplayIndex).FirstOrDefault()
        If c IsNot Nothing Then c.DefaultCellStyle.Font = FuenteNegrita
    End Sub

    Public Sub LimpiarColumnasFijas(dgv As DataGridView)
        If dgv Is Nothing Then Return
        For Each c As DataGridViewColumn In dgv.Columns
            c.Frozen = False
        Next
    End Sub

    Public Sub FijarPrimeraColumnaVisible(dgv As DataGridView)
        If dgv Is Nothing Then Return
        ' Freezing is cleared first so that only the first visible column, and nothing to its
        ' right, stays frozen.
        LimpiarColumnasFijas(dgv)
        Dim c = dgv.Columns.Cast(Of DataGridViewColumn)().Where(Function(x) x.Visible).OrderBy(Function(x) x.DisplayIndex).FirstOrDefault()
        If c IsNot Nothing Then c.Frozen = True
    End Sub

    ''' <summary>Fija todas las columnas hasta la indicada (incluida) en orden de visualización.</summary>
    Public Sub FijarColumnasVisiblesHasta(dgv As DataGridView, nombreColumna As String)
        If dgv Is Nothing Then Return
        LimpiarColumnasFijas(dgv)
        ' An unknown column name falls back to freezing just the first visible column.
        If Not dgv.Columns.Contains(nombreColumna) Then
            FijarPrimeraColumnaVisible(dgv)
            Return
        End If
        ' A frozen DataGridView column also freezes every column to its left in display order, so
        ' this single assignment fixes the whole range up to and including the named column.
        dgv.Columns(nombreColumna).Frozen = True
    End Sub

    ''' <summary>Ajusta cada columna visible al ancho de su texto (muestra de filas), sin pasar
    ''' de anchoMaximo; con incluirCabecera también cabe el título.</summary>
    Public Sub AjustarColumnasATexto(dgv As DataGridView, anchoMaximo As Integer, incluirCabecera As Boolean)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return
        ' The grid-wide auto-size mode is switched off, and each column's AutoSizeMode is set to
        ' NotSet, so the widths assigned below stay as set.
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        Dim colPrimera As Integer = PrimeraColumnaVisibleIndex(dgv)
        For Each c As DataGridViewColumn In dgv.Columns
            If Not c.Visible Then Continue For
            c.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
            Dim fuente As Font = If(c.Index = colPrimera, FuenteNegrita, FuenteNormal)
            ' The first visible column is measured in bold because PrimeraColumnaVisibleNegrita
            ' draws it in bold. This keeps its text from being cut off.
            Dim ancho As Integer = AnchoMaximoCeldaColumna(dgv, c.Name, fuente, 14, 40, anchoMaximo, False, Nothing, Nothing)
            If incluirCabecera Then
                ' The header width is capped by anchoMaximo, or left uncapped when anchoMaximo is
                ' 0 or less. It then replaces the content width only if it is larger. For example,
                ' with a cap of 260, content measured at 120 and a header at 300, the header
                ' becomes 260 and the column 260 wide.
                ancho = System.Math.Max(ancho, System.Math.Min(If(anchoMaximo > 0, anchoMaximo, Integer.MaxValue), MedirTextoCelda(If(c.HeaderText, ""), FuenteCabecera, 18)))
            End If
            c.Width = ancho
        Next
    End Sub

    ''' <summary>Si las columnas no llenan el ancho del grid, la primera columna visible toma el
    ''' hueco sobrante.</summary>
    Public Sub RellenarAnchoGridEndPivot(dgv As DataGridView)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return
        Dim visibles = dgv.Columns.Cast(Of DataGridViewColumn)().Where(Function(x) x.Visible).OrderBy(Function(x) x.DisplayIndex).ToList()
        If visibles.Count = 0 Then Return
        ' The space left for columns is the client width minus any row headers, minus 2, minus the
        ' scrollbar width when a vertical scrollbar is visible. For example, 800 − 0 − 2 − 17 =
        ' 781.
        Dim disponible As Integer = dgv.ClientSize.Width - If(dgv.RowHeadersVisible, dgv.RowHeadersWidth, 0) - 2
        If dgv.Controls.OfType(Of VScrollBar)().Any(Function(s) s.Visible) Then disponible -= SystemInformation.VerticalScrollBarWidth
        Dim total As Integer = visibles.Sum(Function(c) c.Width)
        ' Columns totalling 600 in that 781 px space make the first visible column 181 px wider.
        ' When the columns already fill or overflow the space, nothing changes.
        If total < disponible Then visibles(0).Width += disponible - total
    End Sub

    ''' <summary>Ancho de las columnas del detalle pivotado: columnas base según su contenido y
    ''' métricas de cada END estrechas.</summary>
    Public Sub AjustarAnchoColumnasDetallePivot(dgv As DataGridView, codEnds As IList(Of String), dtFuente As DataTable)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        For Each c As DataGridViewColumn In dgv.Columns
            If Not c.Visible Then Continue For
            If EsColumnaMetricaDetallePivot(c.Name) Then
                ' Status and batch columns may grow to 150 px; the other metric columns stop at
                ' 70.
                Dim maxMetrica As Integer = If(c.Name.EndsWith("_estado", StringComparison.Ordinal) OrElse c.Name.EndsWith("_batch", StringComparison.Ordinal), 150, 70)
                ' The column's subtitle is passed as extra text to measure, so a narrow metric
                ' column is still wide enough for the lower-band label that
                ' PintarEncabezadoEndPivot draws.
                c.Width = AnchoMaximoCeldaColumna(dgv, c.Name, FuenteNormal, 12, 34, maxMetrica, False, New String() {SubtituloMetricaEndEnGrid(dgv, c.Name)}, dtFuente)
            Else
                ' Base columns may grow to 280 px. The first visible one is measured in bold to
                ' match PrimeraColumnaVisibleNegrita.
                c.Width = AnchoMaximoCeldaColumna(dgv, c.Name, If(c.Index = PrimeraColumnaVisibleIndex(dgv), FuenteNegrita, FuenteNormal), 12, 44, 280, True, Nothing, dtFuente)
            End If
        Next
    End Sub

    ''' <summary>Ancho de la tabla resumen por END de reglas: criterios según su texto y la
    ''' columna % de cada END estrecha.</summary>
    Public Sub AjustarAnchoColumnasReglasPivot(dgv As DataGridView, criterios As IList(Of PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd), codEnds As IList(Of String))
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        For Each c As DataGridViewColumn In dgv.Columns
            If Not c.Visible Then Continue For
            If EsColumnaMetricaEndEnGrid(dgv, c.Name) Then
                ' The metric column is sized to fit its END's group title followed by a check
                ' mark, so the title painted in the top band fits a single-column group.
                Dim titulo As String = TituloEndGrupo(PrefEndColumna(c.Name, ResolverCodEndsGrupoEnd(dgv)), ResolverCodEndsGrupoEnd(dgv))
                c.Width = AnchoMaximoCeldaColumna(dgv, c.Name, FuenteNormal, 12, 48, 120, False, New String() {titulo & " ✓"})
            Else
                c.Width = AnchoMaximoCeldaColumna(dgv, c.Name, FuenteNormal, 14, 60, 260, True)
            End If
        Next
    End Sub

#End Region

#Region "Configuración de los grids de detalle y reglas"

    ''' <summary>Detalle largo (una fila por unión y END).</summary>
    Public Sub ConfigurarGridDetalle(dgv As DataGridView, dt As DataTable)
        If dgv Is Nothing Then Return
        OcultarColumnasId(dgv)
        ' id_union is hidden again by name even though OcultarColumnasId already matches it, so it
        ' stays hidden however that helper's rules change.
        If dgv.Columns.Contains("id_union") Then dgv.Columns("id_union").Visible = False
        For Each oculta In {"sugerida", "sugerida_fila", "aviso_produccion", "end_ut_rx_auto", "end_ut_rx_override", "is_tratamiento_termico", "estado_end_cod"}
            If dgv.Columns.Contains(oculta) Then dgv.Columns(oculta).Visible = False
        Next
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"cod_area", "Área"}, {"cod_circuito", "Circuito"}, {"cod_isometrico", "Isométrico"},
            {"cod_spool", "Spool"}, {"cod_union", "Unión"}, {"campo_taller", "C/T"},
            {"cod_end", "END"}, {"porcentaje", "%"}, {"estado_end", "Estado"},
            {"batch_no_ep", "Batch"}, {"remesa", "Remesa"}, {"informe", "Informe"},
            {"soldador", "Soldador"}, {"wps", "WPS"}, {"fecha_soldado", "F. soldadura"},
            {"end_ut_rx_efectivo", "UT/RX"}})
        ' Dates use dd/MM/yyyy, the same form ExtraerTextoFiltroColumna produces for date columns,
        ' so shown text and filter text agree.
        If dgv.Columns.Contains("fecha_soldado") Then dgv.Columns("fecha_soldado").DefaultCellStyle.Format = "dd/MM/yyyy"
        If dgv.Columns.Contains("porcentaje") Then dgv.Columns("porcentaje").DefaultCellStyle.Format = "0.##"
        LimpiarColumnasFijas(dgv)
        ' The long detail uses normal headers, so their height follows the wrapped header text,
        ' unlike the pivoted grids' fixed 48 px.
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        ' Widths are set before the first column is frozen. AjustarColumnasATexto already measures
        ' that column in bold, ahead of PrimeraColumnaVisibleNegrita applying the bold font.
        AjustarColumnasATexto(dgv, 260, True)
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
    End Sub

    ''' <summary>Detalle pivotado (una fila por unión, un bloque de columnas por END con
    ''' %/req/estado/confirmado/batch); el resto de columnas de cada END quedan ocultas.</summary>
    Public Sub ConfigurarGridDetallePivot(dgv As DataGridView, dt As DataTable, codEnds As IList(Of String))
        If dgv Is Nothing Then Return
        ' The END list comes from the caller, or when that is Nothing, from the table's
        ' pref_estado_cod columns. It is then reduced to the canonical order without duplicates or
        ' blanks.
        Dim ends As List(Of String) = ListaEndsCanonica(If(codEnds, DeducirEndsTablaPivot(dt)))
        ' An Object() Tag is what makes EsGridDetallePivot true. The END list stored here is what
        ' the header painter and the metric-column queries later read.
        dgv.Tag = New Object() {ModoDetalle, ends}
        OcultarColumnasId(dgv)
        For Each oculta In {"sugerida", "sugerida_fila", "aviso_produccion", "end_ut_rx_auto", "end_ut_rx_override", "is_tratamiento_termico"}
            If dgv.Columns.Contains(oculta) Then dgv.Columns(oculta).Visible = False
        Next
        AplicarTitulos(dgv, New Dictionary(Of String, String) From {
            {"cod_area", "Área"}, {"cod_circuito", "Circuito"}, {"cod_isometrico", "Isométrico"},
            {"cod_spool", "Spool"}, {"cod_union", "Unión"}, {"campo_taller", "C/T"},
            {"soldador", "Soldador"}, {"wps", "WPS"}, {"fecha_soldado", "F. soldadura"},
            {"end_ut_rx_efectivo", "UT/RX"}})
        If dgv.Columns.Contains("fecha_soldado") Then dgv.Columns("fecha_soldado").DefaultCellStyle.Format = "dd/MM/yyyy"

        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Only horizontal cell borders are drawn. The vertical dividers between END blocks come
        ' from the custom separator painting.
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        ' A fixed 48 px header with resizing disabled gives PintarEncabezadoEndPivot two bands of
        ' 24 px: Math.Max(20, 48 \ 2) = 24 for the top, leaving 24 below.
        dgv.ColumnHeadersHeight = 48

        ' Columnas base (las que no son de ningún END) en su orden, luego cada bloque de END.
        Dim prefijos As New List(Of String)(ends.Select(Function(c) PorcentajeEndLiberacionConsultas.SafeCodEndCol(c)))
        Dim orden As New List(Of String)
        ' Base columns are any column whose name does not begin with some END prefix followed by
        ' "_". They keep their current display order at the front.
        For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(x) x.DisplayIndex)
            If Not prefijos.Any(Function(p) c.Name.StartsWith(p & "_", StringComparison.Ordinal)) Then orden.Add(c.Name)
        Next
        For Each codEnd In ends
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            Dim idx = IndicePaletaCodEnd(codEnd)
            For Each suf In {"_pct", "_req", "_estado", "_confirmado", "_batch"}
                Dim colName = pref & suf
                ' Each END's five metric names are added in a fixed order even if a column is
                ' missing. OrdenarColumnas skips names the grid does not contain.
                orden.Add(colName)
                If dgv.Columns.Contains(colName) Then
                    With dgv.Columns(colName)
                        .Visible = True
                        ' The header text is cleared because the header painter draws the subtitle
                        ' and the group title itself. Leaving the text would also affect width
                        ' measurement.
                        .HeaderText = ""
                        .SortMode = DataGridViewColumnSortMode.Automatic
                        .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        ' Every column in an END block shares that END's palette background and
                        ' selection colour, keyed by the END's global order index. The block
                        ' therefore reads as one coloured band in any grid.
                        .DefaultCellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idx, True)
                        .DefaultCellStyle.SelectionBackColor = ColorSeleccionEndIndice(idx)
                    End With
                    If suf = "_pct" Then dgv.Columns(colName).DefaultCellStyle.Format = "0.##"
                End If
            Next
            ' Any other column carrying this END's prefix is hidden, for example pref_estado_cod
            ' or pref_batch_tip. These columns stay in the table for tooltips and formatting but
            ' are not shown.
            For Each c As DataGridViewColumn In dgv.Columns
                If c.Name.StartsWith(pref & "_", StringComparison.Ordinal) AndAlso Not EsColumnaMetricaDetallePivot(c.Name) Then c.Visible = False
            Next
        Next
        ' The ordering, widths, events and freezing come after visibility is settled, because
        ' width measurement and "first visible column" depend on which columns are visible.
        OrdenarColumnas(dgv, orden)
        AjustarAnchoColumnasDetallePivot(dgv, ends, dt)
        EngancharEventosEndPivot(dgv)
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
    End Sub

    Private Function DeducirEndsTablaPivot(dt As DataTable) As List(Of String)
        Dim lista As New List(Of String)
        If dt Is Nothing Then Return lista
        For Each c As DataColumn In dt.Columns
            ' For example, a column named X_estado_cod yields the END X. The suffix is removed by
            ' length, so the prefix keeps its original spelling.
            If c.ColumnName.EndsWith("_estado_cod", StringComparison.Ordinal) Then lista.Add(c.ColumnName.Substring(0, c.ColumnName.Length - "_estado_cod".Length))
        Next
        Return lista
    End Function

    ''' <summary>Tabla resumen por END de reglas: columnas de criterios con su etiqueta y un
    ''' bloque (%) por END con cabecera doble; el validado y las ids quedan ocultos.</summary>
    Public Sub ConfigurarGridReglasPivot(dgv As DataGridView, dt As DataTable, codEnds As IList(Of String),
                                         criterios As IList(Of PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd))
        If dgv Is Nothing Then Return
        ' Nothing for codEnds becomes an empty list, so the loop below and the Tag always hold a
        ' list.
        Dim ends As IList(Of String) = If(codEnds, CType(New List(Of String)(), IList(Of String)))
        ' The Tag holds the mode, the END list and the criteria. EsGridReglasPivot and the header
        ' painter read the mode from element 0.
        dgv.Tag = New Object() {ModoReglasPivotEnd, ends, criterios}
        OcultarColumnasId(dgv)
        If criterios IsNot Nothing Then
            For Each c In criterios
                If Not String.IsNullOrWhiteSpace(c.ColumnaCod) AndAlso dgv.Columns.Contains(c.ColumnaCod) Then
                    ' A criterion's column header uses its label, or its code when the label is
                    ' blank. Criteria whose column is absent are skipped.
                    dgv.Columns(c.ColumnaCod).HeaderText = If(String.IsNullOrWhiteSpace(c.Etiqueta), c.Codigo, c.Etiqueta)
                End If
            Next
        End If
        If dgv.Columns.Contains(PorcentajeEndAsuntoConsultas.ColIdsReglasCombinacion) Then dgv.Columns(PorcentajeEndAsuntoConsultas.ColIdsReglasCombinacion).Visible = False
        dgv.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        dgv.ColumnHeadersHeight = 48
        For Each codEnd In ends
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            Dim idx = IndicePaletaCodEnd(codEnd)
            ' Each END's validated column is hidden, so only its pref_pct column remains in the
            ' END's block.
            If dgv.Columns.Contains(pref & PorcentajeEndAsuntoConsultas.SufijoValidadoPivot) Then dgv.Columns(pref & PorcentajeEndAsuntoConsultas.SufijoValidadoPivot).Visible = False
            If dgv.Columns.Contains(pref & "_pct") Then
                With dgv.Columns(pref & "_pct")
                    .HeaderText = ""
                    .DefaultCellStyle.Format = "0.##"
                    .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    .DefaultCellStyle.BackColor = ColorFondoEndGrupoIndiceFila(idx, True)
                    .DefaultCellStyle.SelectionBackColor = ColorSeleccionEndIndice(idx)
                End With
            End If
        Next
        AjustarAnchoColumnasReglasPivot(dgv, criterios, ends)
        RellenarAnchoGridEndPivot(dgv)
        EngancharEventosEndPivot(dgv)
        PrimeraColumnaVisibleNegrita(dgv)
        FijarPrimeraColumnaVisible(dgv)
        ' A final Invalidate repaints the hand-drawn headers and separators with the new layout.
        dgv.Invalidate()
    End Sub

    ''' <summary>Muestra u oculta los bloques de métricas de cada END del detalle pivotado según
    ''' la lista de END ocultos (comparación sin mayúsculas).</summary>
    Public Sub AplicarVisibilidadBloquesEndDetallePivot(dgv As DataGridView, codEnds As IList(Of String), ocultos As ICollection(Of String))
        If dgv Is Nothing OrElse codEnds Is Nothing Then Return
        ' A null list of hidden ENDs becomes empty, so every block is shown. Matching ignores
        ' case.
        Dim setOcultos As New HashSet(Of String)(If(ocultos, CType(New List(Of String)(), ICollection(Of String))), StringComparer.OrdinalIgnoreCase)
        For Each codEnd In codEnds
            ' An END is hidden if either its code or its column prefix appears in the hidden list,
            ' so callers may pass either form.
            Dim visible As Boolean = Not setOcultos.Contains(codEnd) AndAlso Not setOcultos.Contains(PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd))
            Dim pref = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
            For Each suf In {"_pct", "_req", "_estado", "_confirmado", "_batch"}
                If dgv.Columns.Contains(pref & suf) Then dgv.Columns(pref & suf).Visible = visible
            Next
        Next
        ' The whole grid is invalidated because group titles and separators span several columns
        ' and must be redrawn once visibility changes.
        dgv.Invalidate()
    End Sub

    ''' <summary>Refresco parcial del detalle: las filas de las uniones afectadas toman los
    ''' valores de la tabla nueva; las que ya no vienen se quitan y las nuevas se añaden.</summary>
    Public Sub AplicarRefreshParcial(dgv As DataGridView, dtGrid As DataTable, dtNuevo As DataTable, idsAfectadas As IEnumerable(Of Integer))
        If dtGrid Is Nothing OrElse dtNuevo Is Nothing OrElse Not dtGrid.Columns.Contains("id_union") OrElse Not dtNuevo.Columns.Contains("id_union") Then Return
        ' Affected ids default to an empty set when none are given.
        Dim ids As New HashSet(Of Integer)(If(idsAfectadas, Enumerable.Empty(Of Integer)()))
        Dim nuevas As New Dictionary(Of Integer, DataRow)
        For Each r As DataRow In dtNuevo.Rows
            If r.IsNull("id_union") Then Continue For
            Dim id = Convert.ToInt32(r("id_union"), CultureInfo.InvariantCulture)
            If Not nuevas.ContainsKey(id) Then nuevas(id) = r
        Next
        ' An empty set of affected ids means every union in the new table is affected. Grid rows
        ' whose id is not in the new table are then left alone, not removed.
        If ids.Count = 0 Then ids.UnionWith(nuevas.Keys)
        ' Only columns present in both tables, not ReadOnly and with no Expression are copied.
        ' Computed and read-only columns cannot be assigned and would throw.
        Dim comunes = dtGrid.Columns.Cast(Of DataColumn)().Where(Function(c) dtNuevo.Columns.Contains(c.ColumnName) AndAlso Not c.ReadOnly AndAlso c.Expression = "").Select(Function(c) c.ColumnName).ToList()
        Dim vistos As New HashSet(Of Integer)
        ' BeginLoadData suspends notifications, index maintenance and constraints while rows are
        ' changed. The Finally block turns them back on even if a step throws.
        dtGrid.BeginLoadData()
        Try
            ' The loop walks backwards so that RemoveAt(i) does not shift the rows still to be
            ' visited.
            For i As Integer = dtGrid.Rows.Count - 1 To 0 Step -1
                Dim fila = dtGrid.Rows(i)
                ' Deleted rows are skipped because reading their current values throws. Rows with
                ' a null id cannot be matched.
                If fila.RowState = DataRowState.Deleted OrElse fila.IsNull("id_union") Then Continue For
                Dim id = Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)
                If Not ids.Contains(id) Then Continue For
                Dim nueva As DataRow = Nothing
                ' vistos lets only the first grid row met for an id, counting from the end, be
                ' updated. Any other grid row with the same id, and any affected row with no match
                ' in the new table, is removed.
                If nuevas.TryGetValue(id, nueva) AndAlso vistos.Add(id) Then
                    For Each col In comunes
                        fila(col) = nueva(col)
                    Next
                Else
                    dtGrid.Rows.RemoveAt(i)
                End If
            Next
            ' New-table rows are added only for affected ids that matched no grid row. For
            ' example, with ids {5, 7}, where the grid has 5 and the new table has 5 and 7, row 5
            ' is updated and row 7 is added.
            For Each kv In nuevas
                If Not ids.Contains(kv.Key) OrElse vistos.Contains(kv.Key) Then Continue For
                Dim fila = dtGrid.NewRow()
                For Each col In comunes
                    fila(col) = kv.Value(col)
                Next
                dtGrid.Rows.Add(fila)
            Next
        Finally
            dtGrid.EndLoadData()
        End Try
        If dgv IsNot Nothing Then dgv.Invalidate()
    End Sub

#End Region

#Region "Consultas de modo y de columnas"

    Public Function ObtenerModoGrid(dgv As DataGridView) As String
        If dgv Is Nothing OrElse dgv.Tag Is Nothing Then Return ""
        ' A pivoted grid keeps its mode in element 0 of an Object() Tag. Any other Tag is turned
        ' into text, so a string Tag is the mode itself. An empty array gives "".
        If TypeOf dgv.Tag Is Object() Then
            Dim aux = CType(dgv.Tag, Object())
            If aux.Length = 0 Then Return ""
            Return Convert.ToString(aux(0), CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(dgv.Tag, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Tabla enlazada al grid (directa, vía BindingSource o DataView).</summary>
    Public Function ObtenerDataTableEnlazado(dgv As DataGridView) As DataTable
        If dgv Is Nothing Then Return Nothing
        Dim src As Object = dgv.DataSource
        Dim bs = TryCast(src, BindingSource)
        ' BindingSources can be nested, so the loop follows DataSource until it reaches something
        ' that is not a BindingSource.
        While bs IsNot Nothing
            src = bs.DataSource
            bs = TryCast(src, BindingSource)
        End While
        If TypeOf src Is DataTable Then Return CType(src, DataTable)
        If TypeOf src Is DataView Then Return CType(src, DataView).Table
        ' For a DataSet only the first table is returned; any DataMember set on the source is not
        ' consulted.
        If TypeOf src Is DataSet AndAlso CType(src, DataSet).Tables.Count > 0 Then Return CType(src, DataSet).Tables(0)
        Return Nothing
    End Function

    ''' <summary>Tabla de detalle pivotado: columnas por END (pref_pct y pref_estado_cod) y sin la
    ''' columna estado_end del detalle largo.</summary>
    Public Function EsTablaDetallePivot(dt As DataTable) As Boolean
        ' A table with estado_end is the long detail, never the pivoted one. Otherwise, some END X
        ' must have both X_estado_cod and X_pct.
        If dt Is Nothing OrElse dt.Columns.Contains("estado_end") Then Return False
        For Each c As DataColumn In dt.Columns
            If c.ColumnName.EndsWith("_estado_cod", StringComparison.Ordinal) Then
                Dim pref = c.ColumnName.Substring(0, c.ColumnName.Length - "_estado_cod".Length)
                If dt.Columns.Contains(pref & "_pct") Then Return True
            End If
        Next
        Return False
    End Function

    Public Function EsGridDetallePivot(dgv As DataGridView) As Boolean
        If dgv Is Nothing Then Return False
        ' Both detail grids use ModoDetalle, so the Object() Tag check is what tells the pivoted
        ' detail from the long detail, whose Tag is a plain string.
        Return String.Equals(ObtenerModoGrid(dgv), ModoDetalle, StringComparison.Ordinal) AndAlso TypeOf dgv.Tag Is Object()
    End Function

    Public Function EsGridReglasPivot(dgv As DataGridView) As Boolean
        Return String.Equals(ObtenerModoGrid(dgv), ModoReglasPivotEnd, StringComparison.Ordinal)
    End Function

    Public Function EsGridDeudaLaboratorio(dgv As DataGridView) As Boolean
        Return String.Equals(ObtenerModoGrid(dgv), ModoDeudaLaboratorio, StringComparison.Ordinal)
    End Function

    Public Function EsGridResumenAmbitoDetalle(dgv As DataGridView) As Boolean
        Return String.Equals(ObtenerModoGrid(dgv), ModoResumenAmbitoDetalle, StringComparison.Ordinal)
    End Function

    ''' <summary>Pivotes de ámbito con bloque req/ok/pte por END (circuito, isométrico, área, línea).</summary>
    Public Function EsGridAmbitoPivotCompacto(dgv As DataGridView) As Boolean
        Dim modo = ObtenerModoGrid(dgv)
        Return modo = ModoAmbitoCircuito OrElse modo = ModoAmbitoIsometrico OrElse modo = ModoAmbitoArea OrElse modo = ModoAmbitoLinea
    End Function

    ''' <summary>Grid con cabecera doble por END pintada a mano.</summary>
    Public Function EsModoGridEndPivot(dgv As DataGridView) As Boolean
        Return EsGridConCabeceraDobleEnd(dgv)
    End Function

    Public Function EsColumnaMetricaDetallePivot(nombreColumna As String) As Boolean
        If String.IsNullOrEmpty(nombreColumna) Then Return False
        For Each suf In {"_pct", "_req", "_estado", "_confirmado", "_batch"}
            ' The name must be longer than the suffix, so a column named exactly "_pct" is not
            ' treated as a metric.
            If nombreColumna.EndsWith(suf, StringComparison.Ordinal) AndAlso nombreColumna.Length > suf.Length Then Return True
        Next
        Return False
    End Function

    ''' <summary>Sufijos de las columnas de métrica de cada END según el tipo de grid.</summary>
    Public Function SufijosMetricaEndEnGrid(dgv As DataGridView) As String()
        If EsGridDetallePivot(dgv) Then Return New String() {"_pct", "_req", "_estado", "_confirmado", "_batch"}
        If EsGridReglasPivot(dgv) Then Return New String() {"_pct"}
        If EsGridDeudaLaboratorio(dgv) Then Return New String() {SufijoRemesasDeudaLab, SufijoUnionesDeudaLab}
        ' Any grid that is not the pivoted detail, the rules pivot or the lab-debt grid falls back
        ' to the req/ok/pte suffixes of the area pivots.
        Return New String() {"_req", "_ok", "_pte"}
    End Function

    Public Function EsColumnaMetricaEndEnGrid(dgv As DataGridView, nombreColumna As String) As Boolean
        If dgv Is Nothing OrElse String.IsNullOrWhiteSpace(nombreColumna) Then Return False
        ' The summary grid is checked first: its "general" column, and any column the summary
        ' module maps to a prefix, are metrics, whatever their suffix.
        If EsGridResumenAmbitoDetalle(dgv) Then
            Return String.Equals(nombreColumna, "general", StringComparison.Ordinal) OrElse
                   PorcentajeEndMarcajeResumen.PrefResumenColumna(nombreColumna, ObtenerCodEndsDesdeTag(dgv)) <> ""
        End If
        ' The pivoted detail and the compact area pivots have their own tests. Only the remaining
        ' grids fall through to the suffix list.
        If EsGridDetallePivot(dgv) Then Return EsColumnaMetricaDetallePivot(nombreColumna)
        If EsGridAmbitoPivotCompacto(dgv) Then Return EsColumnaMetricaAmbitoCircuito(nombreColumna)
        For Each suf In SufijosMetricaEndEnGrid(dgv)
            If nombreColumna.EndsWith(suf, StringComparison.Ordinal) AndAlso nombreColumna.Length > suf.Length Then Return True
        Next
        Return False
    End Function

    ''' <summary>Última columna visible (orden de visualización) del bloque de su END.</summary>
    Public Function EsUltimaColumnaGrupoEnd(dgv As DataGridView, nombreColumna As String) As Boolean
        If dgv Is Nothing OrElse String.IsNullOrWhiteSpace(nombreColumna) Then Return False
        If EsGridResumenAmbitoDetalle(dgv) Then Return EsUltimaColumnaGrupoEndResumen(dgv, nombreColumna)
        Dim ends As IList(Of String) = ResolverCodEndsGrupoEnd(dgv)
        Dim pref As String = PrefEndColumna(nombreColumna, ends)
        If pref = "" Then Return False
        Dim ultima As DataGridViewColumn = Nothing
        For Each c As DataGridViewColumn In dgv.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(x) x.DisplayIndex)
            ' The loop keeps overwriting ultima, so after the scan it holds the visible metric
            ' column with this prefix that has the highest DisplayIndex.
            If c.Visible AndAlso EsColumnaMetricaEndEnGrid(dgv, c.Name) AndAlso
               String.Equals(PrefEndColumna(c.Name, ends), pref, StringComparison.OrdinalIgnoreCase) Then ultima = c
        Next
        ' For example, if an END block shows X_pct, X_req and X_estado with X_confirmado hidden,
        ' only X_estado answers True. The header painter therefore draws the group title and right
        ' border once, at the block's right edge.
        Return ultima IsNot Nothing AndAlso String.Equals(ultima.Name, nombreColumna, StringComparison.Ordinal)
    End Function

    ''' <summary>Columna fija que lleva su título en toda la altura de la cabecera doble: la
    ''' primera visible.</summary>
    Public Function ColumnaAnclaEndPivot(dgv As DataGridView) As String
        If dgv Is Nothing Then Return ""
        ' The anchor is the leftmost visible column in display order. The header painter draws its
        ' title over the full header height and, when there are no rows, draws the separators from
        ' it.
        Dim c = dgv.Columns.Cast(Of DataGridViewColumn)().Where(Function(x) x.Visible).OrderBy(Function(x) x.DisplayIndex).FirstOrDefault()
        Return If(c Is Nothing, "", c.Name)
    End Function

    ''' <summary>END del pivote por ámbito guardados en el Tag del grid.</summary>
    Public Function ObtenerCodEndsAmbitoCircuito(dgv As DataGridView) As IList(Of String)
        Return ObtenerCodEndsDesdeTag(dgv)
    End Function

    ''' <summary>Lista de END sin duplicados ni vacíos, en orden canónico (tabla gstpr_wm_end).</summary>
    Public Function ListaEndsCanonica(codEnds As IEnumerable(Of String)) As List(Of String)
        Return PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(codEnds)
    End Function

    ''' <summary>END de la tabla de deuda de laboratorio, en orden canónico.</summary>
    Public Function ListaEndsDeuda(codEnds As IEnumerable(Of String)) As List(Of String)
        ' Nothing is turned into an empty sequence before ordering, so the result is always a
        ' list.
        Return ListaEndsCanonica(If(codEnds, Enumerable.Empty(Of String)()))
    End Function

    ''' <summary>Índice de paleta de un END: su posición en el orden global, -1 si no hay código.</summary>
    Public Function IndicePaletaCodEnd(codEnd As String) As Integer
        ' Blank codes get -1 without consulting the global order.
        If String.IsNullOrWhiteSpace(codEnd) Then Return -1
        Return PorcentajeEndLiberacionConsultas.IndiceOrdenGlobalCodEnd(codEnd)
    End Function

    ''' <summary>Código de END cuyo prefijo de columna es pref; si ninguno, el propio prefijo.</summary>
    Public Function ResolverCodEndDesdePref(pref As String, codEnds As IEnumerable(Of String)) As String
        If String.IsNullOrWhiteSpace(pref) Then Return ""
        If codEnds IsNot Nothing Then
            For Each c In codEnds
                ' The comparison ignores case. For example, with ENDs whose column prefixes are A
                ' and B, the prefix "a" returns the first code. A prefix that matches none is
                ' returned as given.
                If String.Equals(PorcentajeEndLiberacionConsultas.SafeCodEndCol(c), pref, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
        End If
        Return pref
    End Function

    ''' <summary>Texto de una celda tal como se filtra en el grid (fechas dd/MM/yyyy).</summary>
    Public Function ExtraerTextoFiltroColumna(r As DataRow, col As String, column As DataColumn) As String
        If r Is Nothing OrElse String.IsNullOrEmpty(col) Then Return ""
        Dim v As Object = r(col)
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        ' Date columns are written as dd/MM/yyyy in the invariant culture, matching the display
        ' format set on fecha_soldado.
        If column IsNot Nothing AndAlso column.DataType Is GetType(DateTime) Then
            Return CDate(v).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End If
        ' Other values use the current culture and are trimmed, so filter text matches what the
        ' grid shows for numbers.
        Return Convert.ToString(v, CultureInfo.CurrentCulture).Trim()
    End Function

#End Region

End Module
