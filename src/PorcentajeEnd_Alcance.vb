' Shows a grid of unions for one asunto, with a command bar, a filter panel above the grid and a
' live row count below it. Loading the form builds the layout, attaches the shared copy menu and
' this form's own context-menu entries, and then starts the asynchronous catalog load. The
' right-click entry for added unions reads batch, END and carrier keys from the selected row. Keys
' the row lacks are filled from query lookups, and the result opens in a dialog. If the carrier
' changes there, the query is re-run. Row readers prefer the bound DataRowView and fall back to
' cell values, returning "" or 0 when nothing is found.
Imports System.ComponentModel
Imports System.Globalization
Imports DataGridViewAutoFilter

Partial Public Class PorcentajeEnd_Alcance
    Inherits Form

    ' ===== contexto del form =====
    Public _asunto As Integer
    ''' <summary>
    ''' _asunto is the first argument of every query made here; _auth_id and _id_cliente are only
    ''' passed on to the added-unions dialog.
    ''' </summary>
    Public _auth_id As String
    Public _id_cliente As Integer
    Public _permisos As ArrayList
    Public formllamador As Form

    ' ───────────────────────────────── campos de la UI ─────────────────────────────────
    Private chkVerCubiertas As CheckBox
    Private chkEndSinRx As CheckBox
    Private chkSoloTt As CheckBox
    Private chkGenerarSeleccion As CheckBox
    ''' <summary>
    ''' One shared ToolTip instance serves every control that gets a hint.
    ''' </summary>
    Private ReadOnly _toolTip As New ToolTip()

    Private _modoPendienteTecnico As Boolean
    Private btEliminarAlcance As Button
    Private btLimpiarFiltros As Button
    Private cboAlcancesGuardados As ComboBox
    Private lblEstado As Label
    Private lblConteoGrid As Label
    ''' <summary>
    ''' Created in ConstruirUi; handlers also run from deferred BeginInvoke callbacks, so most of
    ''' them check it for Nothing or IsDisposed first.
    ''' </summary>
    Private dgv As DataGridView
    Private _syncDiametroClase As Boolean
    Private _syncEspecTt As Boolean
    Private _deseadosFiltro() As Integer
    Private _ajustandoAnchos As Boolean

    ' Catálogos del asunto para los filtros.
    Private _catArea As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _catCircuitos As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _catIsometricos As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _catMaterial As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _catDiametro As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _catSchedule As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _catEspecificacion As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _catTipoUnion As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)

    ' --- Facetas ---
    Private _facetasFilas As List(Of Integer())
    Private _facetasNotas As Dictionary(Of Integer, String())
    Private _facetasEndsCandidato As Dictionary(Of Integer, Integer())
    Private _facetasEndsPendiente As Dictionary(Of Integer, Integer())
    Private _facetasEndsRequerido As Dictionary(Of Integer, Integer())
    Private _actualizandoFacetas As Boolean
    Private _facetasPendiente As Boolean

    Private _tecnicaRxConsulta As String = ""
    Private _syncYoCoincidencias As Boolean
    Private _dtConsulta As DataTable
    ''' <summary>
    ''' ResolverIdEndMuestreoDesdeFila reads _endsConsulta and uses _endsColumnasConsulta only when
    ''' the first list is Nothing, not when it is empty.
    ''' </summary>
    Private _endsConsulta As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _endsColumnasConsulta As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
    Private _idAlcanceActual As Integer
    Private _nombreManual As Boolean

    ' constantes internas
    Private Const AnchoBotonesFiltro As Integer = 86
    Private Const TagFiltroMitad As String = "filtro_mitad"
    ''' <summary>
    ''' Filter column indices run from 0 to 8, so NumColumnasFiltro (9) is their count.
    ''' </summary>
    Private Const ColFiltroArea = 0
    Private Const ColFiltroCircuito = 1
    Private Const ColFiltroIsometrico = 2
    Private Const ColFiltroNotas = 3
    Private Const ColFiltroMaterial = 4
    Private Const ColFiltroDiametro = 5
    Private Const ColFiltroSchedule = 6
    Private Const ColFiltroEspecificacion = 7
    Private Const ColFiltroTipoUnion = 8
    Private Const NumColumnasFiltro = 9
    ''' <summary>
    ''' Widths in pixels: plain filter columns range from 100 to 340, while searchable ones get a
    ''' larger minimum (148) but a smaller maximum (200).
    ''' </summary>
    Private Const AnchoMinFiltro = 100
    Private Const AnchoMinFiltroBuscable = 148
    Private Const AnchoMaxFiltro = 340
    Private Const AnchoMaxFiltroBuscable = 200

    ' Constantes para las facetas.
    Private Const FacetaArea = 1
    Private Const FacetaCircuito = 2
    Private Const FacetaMaterial = 3
    Private Const FacetaDiametro = 4
    Private Const FacetaSchedule = 5
    Private Const FacetaEspecificacion = 6
    Private Const FacetaTipoUnion = 7
    Private Const FacetaUbicacion = 8
    Private Const FacetaIsometrico = 9
    ''' <summary>
    ''' FacetaMax equals the highest facet code (FacetaIsometrico), so facet codes span 1 to 9.
    ''' </summary>
    Private Const FacetaMax = 9

    Private _consultaEnCurso As Boolean

    ''' <summary>
    ''' Nothing is built here; the whole layout is created by ConstruirUi from the Load handler.
    ''' </summary>
    Public Sub New()
    End Sub

    ' ================================================================================
    '  Carga del form
    ' ================================================================================

    ' Construye la UI y después lanza la carga asíncrona de los catálogos del asunto.
    Private Sub PorcentajeEnd_Alcance_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Name = "PorcentajeEnd_Alcance"
        Me.Text = "Alcance END"
        Me.ShowInTaskbar = True
        Me.MinimizeBox = True
        Me.MaximizeBox = True
        Me.WindowState = FormWindowState.Maximized
        ' Must run before the menu hooks, because AsegurarMenuContextualAlcance returns at once
        ' while dgv is still Nothing.
        ConstruirUi()
        ' Menú de copia: base compartida y enganche explícito del contenedor con el grid.
        Try : DataGridViewMenuCopiar.AdjuntarEnContenedor(Me) : Catch : End Try
        ' The call is idempotent through its name check, so the second call inside the deferred
        ' block only adds entries again if the grid's menu was replaced in between.
        AsegurarMenuContextualAlcance()
        ' BeginInvoke posts this block to the message queue, so it runs after Load returns; a
        ' failure in Adjuntar is swallowed and does not stop the catalog load.
        BeginInvoke(New MethodInvoker(Sub()
                                          Try : DataGridViewMenuCopiar.Adjuntar(dgv) : Catch : End Try
                                          AsegurarMenuContextualAlcance()
                                          IniciarCargaCatalogosAsync()
                                      End Sub))
    End Sub

    ''' <summary>
    ''' Garantiza que el menú contextual del grid tenga las entradas «Añadir tarea pendiente…»
    ''' y «Ver agregadas del grupo / cambiar portadora…», aunque otro flujo haya creado el menú antes.
    ''' </summary>
    Private Sub AsegurarMenuContextualAlcance()
        If dgv Is Nothing OrElse dgv.IsDisposed Then Return
        Dim cms As ContextMenuStrip = dgv.ContextMenuStrip
        If cms Is Nothing Then
            cms = New ContextMenuStrip()
            dgv.ContextMenuStrip = cms
        End If
        ' Only the "ver agregadas" item name is checked; when it is present, both custom entries
        ' are taken to exist already.
        For Each it As ToolStripItem In cms.Items
            If String.Equals(it.Name, "pe_alcance_ver_agregadas", StringComparison.Ordinal) Then Return
        Next
        Dim mi As New ToolStripMenuItem("Añadir tarea pendiente…") With {.Name = "pe_alcance_nueva_tarea"}
        AddHandler mi.Click, AddressOf OnAnadirTareaPendienteAlcance
        ' Inserting at index 0 twice leaves "Ver agregadas…" first and "Añadir tarea pendiente…"
        ' second, ahead of any items that were already in the menu.
        cms.Items.Insert(0, mi)
        Dim miAgr As New ToolStripMenuItem("Ver agregadas del grupo / cambiar portadora…") With {.Name = "pe_alcance_ver_agregadas"}
        AddHandler miAgr.Click, AddressOf OnVerAgregadasGrupo
        cms.Items.Insert(0, miAgr)
        ' Separador único entre "extras propias" y los items estándar del helper.
        If cms.Items.Count > 2 AndAlso Not TypeOf cms.Items(2) Is ToolStripSeparator Then
            cms.Items.Insert(2, New ToolStripSeparator())
        End If
    End Sub

    ''' <summary>Clic derecho en el grid de alcance: selecciona la fila bajo el cursor.</summary>
    Private Sub OnAlcanceCellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Only right clicks on data rows are handled; header clicks arrive with RowIndex -1.
        If e.Button <> Windows.Forms.MouseButtons.Right OrElse e.RowIndex < 0 OrElse dgv Is Nothing Then Return
        Try
            dgv.ClearSelection()
            dgv.Rows(e.RowIndex).Selected = True
            ' A click on the row header gives ColumnIndex -1, so the first visible column is used
            ' instead. Setting CurrentCell makes CurrentRow the clicked row, and
            ' OnVerAgregadasGrupo reads that row.
            dgv.CurrentCell = dgv.Rows(e.RowIndex).Cells(If(e.ColumnIndex >= 0, e.ColumnIndex, PrimeraColumnaVisible(dgv)))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Walks Columns in collection order, not display order, and falls back to 0 when the grid is
    ''' Nothing or no column is visible.
    ''' </summary>
    Private Shared Function PrimeraColumnaVisible(grid As DataGridView) As Integer
        If grid Is Nothing Then Return 0
        For Each col As DataGridViewColumn In grid.Columns
            If col IsNot Nothing AndAlso col.Visible Then Return col.Index
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Abre el popup con las uniones agregadas al grupo de la unión seleccionada
    ''' y permite cambiar la portadora del batch de muestreo.
    ''' </summary>
    Private Sub OnVerAgregadasGrupo(sender As Object, e As EventArgs)
        If dgv Is Nothing OrElse dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.IsNewRow Then
            MsgBox("Seleccione una fila del grid.", vbInformation)
            Return
        End If
        ' Missing or unparsable columns yield 0 or "", and the steps below treat those values as
        ' unknown keys to fill.
        Dim row As DataGridViewRow = dgv.CurrentRow
        Dim idUnion As Integer = LeerEnteroFila(row, "id_union")
        Dim idBatch As Integer = LeerEnteroFila(row, "id_batch")
        Dim idEnd As Integer = LeerEnteroFila(row, "id_end_muestreo")
        Dim idUnionEnsayo As Integer = LeerEnteroFila(row, "id_union_ensayo")
        Dim batchNoEp As String = LeerTextoFila(row, "batch_no_ep")
        Dim codPortadoraUi As String = LeerTextoFila(row, "cod_portadora")
        Dim unionesGrupo As String = LeerTextoFila(row, "uniones")
        Dim esMuestreoPortadora As Boolean

        ' A row counts as carrier sampling when its muestreo text contains "Portadora", compared
        ' without regard to case.
        esMuestreoPortadora = LeerTextoFila(row, "muestreo").IndexOf("Portadora", StringComparison.OrdinalIgnoreCase) >= 0

        ' A carrier-sampled row without id_union_ensayo is its own carrier. For example, id_union
        ' 57 with an empty id_union_ensayo and muestreo "Portadora" gives idUnionEnsayo 57, and
        ' the group's "uniones" text stands in for the carrier code.
        If idUnionEnsayo <= 0 AndAlso idUnion > 0 Then
            If esMuestreoPortadora Then
                idUnionEnsayo = idUnion
                If String.IsNullOrWhiteSpace(codPortadoraUi) Then codPortadoraUi = unionesGrupo
            End If
        End If

        ' First fallback: look up the batch from the carrier union. A positive ok is the batch id,
        ' and only values still empty are overwritten.
        If idBatch <= 0 AndAlso idUnionEnsayo > 0 Then
            Dim rPort As (ok As Integer, idEnd As Integer, batchNoEp As String, codPortadora As String) =
                PorcentajeEndAlcanceConsultas.ResolverBatchDesdePortadora(_asunto, idUnionEnsayo, idEnd)
            If rPort.ok > 0 Then
                idBatch = rPort.ok
                If idEnd <= 0 Then idEnd = rPort.idEnd
                If String.IsNullOrWhiteSpace(batchNoEp) Then batchNoEp = rPort.batchNoEp
                If String.IsNullOrWhiteSpace(codPortadoraUi) Then codPortadoraUi = rPort.codPortadora
            End If
        End If

        ' Second fallback, by batch_no_ep text, tried only when the carrier lookup found no batch.
        If idBatch <= 0 AndAlso Not String.IsNullOrWhiteSpace(batchNoEp) Then
            Dim rB As (ok As Integer, idEnd As Integer, idUnionEnsayo As Integer, batchNoEp As String, codPortadora As String) =
                PorcentajeEndAlcanceConsultas.ResolverBatchDesdeBatchNoEp(_asunto, batchNoEp, idUnion, idEnd, idUnionEnsayo)
            If rB.ok > 0 Then
                idBatch = rB.ok
                If idEnd <= 0 Then idEnd = rB.idEnd
                If idUnionEnsayo <= 0 Then idUnionEnsayo = rB.idUnionEnsayo
                If String.IsNullOrWhiteSpace(codPortadoraUi) Then codPortadoraUi = rB.codPortadora
            End If
        End If

        ' When no END id has been found yet, it is taken from the row's END columns.
        If idEnd <= 0 Then
            idEnd = ResolverIdEndMuestreoDesdeFila(row)
        End If

        ' The handler stops only when all three keys are missing; a batch_no_ep or a carrier union
        ' alone is enough to try the listing.
        If idBatch <= 0 AndAlso String.IsNullOrWhiteSpace(batchNoEp) AndAlso idUnionEnsayo <= 0 Then
            MsgBox("Esta unión no tiene batch de muestreo (portadora). En END al 100% no hay agregadas.", vbInformation)
            Return
        End If

        Try
            Me.Cursor = Cursors.WaitCursor
            ' The wait cursor is reset in Finally, which also runs on the early Return just below.
            Dim dt As DataTable = PorcentajeEndAlcanceConsultas.ListarAgregadasGrupoAlcance(_asunto, idBatch, batchNoEp, idEnd, idUnionEnsayo)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                MsgBox("No se encontraron uniones en el batch" & If(Not String.IsNullOrWhiteSpace(batchNoEp), " «" & batchNoEp & "»", "") & ".", vbInformation)
                Return
            End If

            ' Keys still unknown are completed from the first row of the listing before the dialog
            ' opens.
            If idEnd <= 0 AndAlso dt.Columns.Contains("id_end") Then
                Integer.TryParse(Convert.ToString(dt.Rows(0)("id_end"), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, idEnd)
            End If
            If idUnionEnsayo <= 0 AndAlso dt.Columns.Contains("id_union_ensayo") Then
                Integer.TryParse(Convert.ToString(dt.Rows(0)("id_union_ensayo"), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, idUnionEnsayo)
            End If
            If String.IsNullOrWhiteSpace(codPortadoraUi) AndAlso dt.Columns.Contains("cod_portadora") Then
                codPortadoraUi = Convert.ToString(dt.Rows(0)("cod_portadora"), CultureInfo.InvariantCulture).Trim()
            End If

            ' Using disposes the dialog once it closes.
            Using dlg As New FormAgregadasAlcance(dt, _asunto, _auth_id, _id_cliente,
                                                 idUnion, idEnd, idUnionEnsayo, codPortadoraUi, unionesGrupo)
                ' The query is re-run only when the dialog returns OK and reports that the carrier
                ' changed.
                If dlg.ShowDialog(Me) = DialogResult.OK AndAlso dlg.PortadoraCambiada Then
                    ' Re-pintar grid y facetas tras el cambio de portadora.
                    BeginInvoke(New MethodInvoker(Sub()
                        If Not IsDisposed AndAlso btConsultar IsNot Nothing Then
                            OnConsultar(btConsultar, EventArgs.Empty)
                        End If
                    End Sub))
                End If
            End Using
        Catch ex As Exception
            MsgBox("Error al listar agregadas: " & ex.Message, vbExclamation)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Parses with the invariant culture and integer style only, so "", "abc" or "12.0" all give 0.
    ''' </summary>
    Private Shared Function LeerEnteroFila(row As DataGridViewRow, col As String) As Integer
        Dim s As String = LeerTextoFila(row, col)
        Dim n As Integer = 0
        Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n)
        Return n
    End Function

    ''' <summary>
    ''' The bound DataRowView is read first, so hidden or non-displayed table columns still work;
    ''' DBNull gives "". If that read fails or the column is absent, the grid cell with the same
    ''' name is used, and the result is always trimmed.
    ''' </summary>
    Private Shared Function LeerTextoFila(row As DataGridViewRow, col As String) As String
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(col) Then Return ""
        Try
            Dim drv As DataRowView = TryCast(row.DataBoundItem, DataRowView)
            If drv IsNot Nothing AndAlso drv.Row IsNot Nothing AndAlso drv.Row.Table.Columns.Contains(col) Then
                If drv.Row.IsNull(col) Then Return ""
                Return Convert.ToString(drv.Row(col), CultureInfo.InvariantCulture).Trim()
            End If
        Catch
        End Try
        If row.DataGridView IsNot Nothing AndAlso row.DataGridView.Columns.Contains(col) Then
            Dim v As Object = row.Cells(col).Value
            If v Is Nothing OrElse IsDBNull(v) Then Return ""
            Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Alias of LeerEnteroFila with identical behaviour.
    ''' </summary>
    Private Shared Function LeerEnteroCelda(row As DataGridViewRow, col As String) As Integer
        Return LeerEnteroFila(row, col)
    End Function

    ''' <summary>
    ''' Alias of LeerTextoFila with identical behaviour.
    ''' </summary>
    Private Shared Function LeerTextoCelda(row As DataGridViewRow, col As String) As String
        Return LeerTextoFila(row, col)
    End Function

    ''' <summary>
    ''' Para muestreo distinto a portadora puede no haber batch: localiza la columna END con «X» en la fila.
    ''' </summary>
    Private Function ResolverIdEndMuestreoDesdeFila(row As DataGridViewRow) As Integer
        ' Catalog items with Id <= 0 or an empty Cod are skipped; each column name comes from
        ' SanitizarNombreColumna applied to Cod.
        Dim cat = If(_endsConsulta, _endsColumnasConsulta)
        If cat Is Nothing OrElse row Is Nothing Then Return 0
        Dim primerEnd As Integer = 0
        For Each item In cat
            If item Is Nothing OrElse item.Id <= 0 OrElse String.IsNullOrWhiteSpace(item.Cod) Then Continue For
            Dim col As String = PorcentajeEndAlcanceConsultas.SanitizarNombreColumna(item.Cod)
            If row.DataGridView Is Nothing OrElse Not row.DataGridView.Columns.Contains(col) Then Continue For
            Dim cell As String = Convert.ToString(row.Cells(col).Value, CultureInfo.InvariantCulture).Trim()
            ' An exact uppercase "X" wins at once. Otherwise the first END column with any text is
            ' kept. For example, with A="", B="✓", C="X" the result is C, and with C empty it is
            ' B.
            If String.Equals(cell, "X", StringComparison.Ordinal) Then
                Return item.Id
            End If
            If cell.Length > 0 AndAlso primerEnd = 0 Then primerEnd = item.Id
        Next
        If primerEnd > 0 Then Return primerEnd
        ' Last resort when no END column has text: the first catalog item's Id, whether or not
        ' that column exists in the grid.
        If cat.Count > 0 AndAlso cat(0) IsNot Nothing Then Return cat(0).Id
        Return 0
    End Function

    ''' <summary>
    ''' Pinta de gris las celdas con ✓.
    ''' </summary>
    Private Sub OnGridCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Only string values that are exactly "✓" are greyed; header cells (index -1) are ignored.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim s As String = TryCast(e.Value, String)
        If s IsNot Nothing AndAlso String.Equals(s, "✓", StringComparison.Ordinal) Then
            e.CellStyle.ForeColor = Color.Gray
        End If
    End Sub

    ''' <summary>
    ''' Construye la UI principal: barra de comandos, panel de filtros y grid con el conteo de filas.
    ''' </summary>
    Private Sub ConstruirUi()
        Dim contenedor As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(8)
        }
        ' A fixed 32 px command row sits on top, and the rest of the height is split 27/73 between
        ' the filters and the grid.
        contenedor.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        contenedor.RowStyles.Add(New RowStyle(SizeType.Percent, 27))
        contenedor.RowStyles.Add(New RowStyle(SizeType.Percent, 73))

        Dim panelComandos As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 5,
            .RowCount = 1,
            .Padding = New Padding(0)
        }
        ' Command bar columns are 108, fill, 72, 430 and 78 px, so the status label in column 1
        ' takes whatever width is left.
        panelComandos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 108))
        panelComandos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        panelComandos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))
        panelComandos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 430))
        panelComandos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 78))

        ' Zona izquierda: limpiar filtros.
        btLimpiarFiltros = New Button() With {
            .Text = "Limpiar filtros", .Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8F),
            .Margin = New Padding(0, 2, 6, 2)
        }
        _toolTip.SetToolTip(btLimpiarFiltros, "Deja todos los filtros como al abrir el formulario. No borra el resultado que se está viendo.")
        AddHandler btLimpiarFiltros.Click, AddressOf OnLimpiarFiltros

        ' Franja central de estado: una sola línea visible.
        lblEstado = New Label With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Regular),
            .Text = "Alcance · seleccione filtros y pulse Consultar"
        }

        ' Lo guardado: primero la etiqueta y luego el desplegable.
        Dim lblGuardados As New Label With {
            .Text = "Guardados",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleRight,
            .Font = New Font("Tahoma", 8F),
            .Padding = New Padding(0, 0, 4, 0)
        }
        cboAlcancesGuardados = New ComboBox With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25F),
            .DropDownWidth = 560
        }
        _toolTip.SetToolTip(cboAlcancesGuardados, "Alcances guardados del asunto (nombre · técnico).")
        AddHandler cboAlcancesGuardados.SelectedIndexChanged, AddressOf OnAlcanceGuardadoChanged
        btEliminarAlcance = New Button() With {
            .Text = "Eliminar", .Dock = DockStyle.Fill, .Margin = New Padding(4, 2, 0, 2)
        }
        AddHandler btEliminarAlcance.Click, AddressOf OnEliminarAlcance

        panelComandos.Controls.Add(btLimpiarFiltros, 0, 0)
        panelComandos.Controls.Add(lblEstado, 1, 0)
        panelComandos.Controls.Add(lblGuardados, 2, 0)
        panelComandos.Controls.Add(cboAlcancesGuardados, 3, 0)
        panelComandos.Controls.Add(btEliminarAlcance, 4, 0)

        Dim contenedorFiltros As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(0)
        }
        contenedorFiltros.Controls.Add(ConstruirPanelFiltros())

        Dim contenedorGrid As New Panel() With {
            .Dock = DockStyle.Fill,
            .Padding = New Padding(0)
        }
        lblConteoGrid = New Label With {
            .Dock = DockStyle.Bottom,
            .Height = 22,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Regular),
            .ForeColor = Color.FromArgb(50, 50, 50),
            .Padding = New Padding(2, 0, 0, 0),
            .Text = "Filas: 0 · Seleccionadas: 0"
        }
        dgv = New DataGridView
        Dim gv As DataGridView = dgv
        PorcentajeEndGridEstilo.PrepararGrid(gv, "pe_alcance_form")
        gv.Dock = DockStyle.Fill
        ' DisplayedCells sizes columns only from the rows currently on screen, so widths can
        ' change as the user scrolls.
        gv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        gv.MultiSelect = True
        AddHandler gv.SelectionChanged, AddressOf OnGridSelectionChanged
        AddHandler gv.DataBindingComplete, AddressOf OnGridDataBindingComplete
        AddHandler gv.CellMouseDown, AddressOf OnAlcanceCellMouseDown
        ' This handler is added first, so it runs before PintarEndsAjenosAlAlcance, and that
        ' handler sees the same CellStyle afterwards.
        AddHandler gv.CellFormatting, AddressOf OnGridCellFormatting
        AddHandler gv.CellFormatting, AddressOf PintarEndsAjenosAlAlcance
        ' Docking is applied in reverse z-order. Adding the grid before the label lets the
        ' bottom-docked label claim its 22 px first, so the filling grid does not cover it.
        contenedorGrid.Controls.Add(gv)
        contenedorGrid.Controls.Add(lblConteoGrid)

        contenedor.Controls.Add(panelComandos, 0, 0)
        contenedor.Controls.Add(contenedorFiltros, 0, 1)
        contenedor.Controls.Add(contenedorGrid, 0, 2)

        Me.Controls.Add(contenedor)
    End Sub

    Private Sub OnGridSelectionChanged(sender As Object, e As EventArgs)
        ActualizarConteoGrid()
    End Sub

    Private Sub OnGridDataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ActualizarConteoGrid()
    End Sub

    Private Sub ActualizarConteoGrid()
        If lblConteoGrid Is Nothing Then Return
        Dim filasVisibles As Integer = 0
        If dgv IsNot Nothing AndAlso Not dgv.IsDisposed Then
            filasVisibles = dgv.Rows.Count
            ' The placeholder new row is not counted as data.
            If dgv.AllowUserToAddRows AndAlso filasVisibles > 0 Then filasVisibles -= 1
        ElseIf _dtConsulta IsNot Nothing Then
            filasVisibles = _dtConsulta.Rows.Count
        End If
        Dim filasSel As Integer = 0
        ' SelectedRows counts only fully selected rows; selecting single cells leaves this number
        ' at 0.
        If dgv IsNot Nothing AndAlso Not dgv.IsDisposed Then filasSel = dgv.SelectedRows.Count
        lblConteoGrid.Text = "Filas: " & filasVisibles.ToString(CultureInfo.InvariantCulture) & " · Seleccionadas: " & filasSel.ToString(CultureInfo.InvariantCulture)
    End Sub

    ''' <summary>
    ''' Example: union 57 and column "RT" give the key "57|RT".
    ''' </summary>
    Private Shared Function ClaveCeldaAlcance(idUnion As Integer, columna As String) As String
        Return idUnion.ToString(CultureInfo.InvariantCulture) & "|" & columna
    End Function

    ''' <summary>
    ''' Returns one key per selected cell whose row has a positive id_union; the ordinal set merges
    ''' duplicates. Without an id_union column the set is empty.
    ''' </summary>
    Private Function ClavesCeldasSeleccionadasAlcance() As HashSet(Of String)
        Dim res As New HashSet(Of String)(StringComparer.Ordinal)
        If dgv Is Nothing OrElse dgv.IsDisposed OrElse Not dgv.Columns.Contains("id_union") Then Return res
        For Each cell As DataGridViewCell In dgv.SelectedCells
            If cell Is Nothing OrElse cell.RowIndex < 0 OrElse cell.OwningColumn Is Nothing Then Continue For
            Dim r As DataGridViewRow = dgv.Rows(cell.RowIndex)
            If r Is Nothing OrElse r.IsNewRow Then Continue For
            Dim idU As Integer = 0
            Integer.TryParse(Convert.ToString(r.Cells("id_union").Value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, idU)
            If idU > 0 Then res.Add(ClaveCeldaAlcance(idU, cell.OwningColumn.Name))
        Next
        Return res
    End Function

End Class
