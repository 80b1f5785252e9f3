' Builds a maximised materials-control screen entirely in code: a row of eight filters, an action
' bar, a summary band and six result tabs, each holding a grid. After Load lays out the controls,
' the initial load runs through the message loop. The filter catalogs are read on a worker thread
' and poured into the filter controls on the UI thread, and then ConsultarNucleo runs every query
' with a filter built from the current control state and binds the results. Filter changes, the
' search box and the buttons all lead into ConsultarAsync or EjecutarAccion, which share the
' _cargando flag so that one load, query or save runs at a time while the buttons stay disabled.
' Filter column widths are measured from their content and shrunk in proportion when space is
' short, and the nested BuscadorLista class provides the type-to-search single-choice boxes for
' unit and isometric.
Imports System.Globalization
Imports System.Linq
Imports System.Threading.Tasks
Imports System.Windows.Forms

Partial Public Class Control_Materiales_Panel
    Inherits System.Windows.Forms.Form

    ' Parámetros del asunto, fijados por el formulario que abre esta pantalla.
    Public _asunto As Integer
    ''' <summary>
    ''' _auth_id is passed to the close-lines and assign-destination calls, and it is copied with
    ''' the other public fields into the earlier screen when that screen is opened.
    ''' </summary>
    Public _auth_id As String
    Public _id_cliente As String
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public formllamador As Form

    ' Modo de cada grid, para su formateo (PorcentajeEndGridEstilo.PrepararGrid).
    Private Const ModoGridLineas As String = "cm_lineas"
    Private Const ModoGridResumen As String = "cm_resumen"

    '————————————————————————————————————————————————————————————————————————————————————————————————————
    ' Estado
    '————————————————————————————————————————————————————————————————————————————————————————————————————

#Region "Estado"

    ''' <summary>
    ''' Index 3 is the only column given a percent style, and AplicarAnchosFiltros skips it, so it
    ''' takes whatever width the other seven leave.
    ''' </summary>
    Private Const ColMaterial As Integer = 3 ' columna del filtro de material en la fila de filtros
    ''' <summary>
    ''' Pixel bounds for the measured widths. The three search boxes are clamped between MinBuscador
    ''' and MaxBuscador and the four check lists between MinClb and MaxClb. MinMaterial is the width
    ''' held back for the material column before the others are shrunk.
    ''' </summary>
    Private Const MinBuscador As Integer = 84
    Private Const MaxBuscador As Integer = 250
    Private Const MinClb As Integer = 100
    Private Const MaxClb As Integer = 210
    Private Const MinMaterial As Integer = 380

    ' Ancho medido de cada una de las ocho columnas de la fila de filtros.
    Private ReadOnly _anchoFiltro(7) As Integer
    ''' <summary>
    ''' Set by the first RefrescarConteos, so the check lists are measured once more after their
    ''' items have been re-added with counts; later queries leave those widths alone.
    ''' </summary>
    Private _listasMedidas As Boolean

    Private buscUnidad As BuscadorLista
    Private buscIsometrico As BuscadorLista
    Private selSpool As SelectorLista
    ''' <summary>
    ''' Id of the isometric whose spools the selector currently holds. The value -1 means none is
    ''' loaded yet and is distinct from 0 (no isometric), so the first RecargarSpools always loads,
    ''' and a failed load sets it back to -1 so the next call tries again.
    ''' </summary>
    Private _isoSpoolsCargados As Integer = -1

    ' Catálogo de materiales del asunto, enlazado a la rejilla de selección de material.
    Private _dtMateriales As DataTable

    ' Catálogos de la fila de filtros (rellenados en la carga de catálogos).
    Private _catUnidad As List(Of ControlMaterialesConsultas.ItemFiltro)
    Private _catIsometrico As List(Of ControlMaterialesConsultas.ItemFiltro)
    Private _catTipoPieza As List(Of ControlMaterialesConsultas.ItemFiltro)
    Private _catClase As List(Of ControlMaterialesConsultas.ItemFiltro)
    Private _catUd As List(Of ControlMaterialesConsultas.ItemFiltro)
    Private _catEstado As List(Of ControlMaterialesConsultas.ItemFiltro)

    ''' <summary>
    ''' True while the initial load, a query or a save is running. ConsultarAsync and EjecutarAccion
    ''' return at once when it is set, so requests raised during that time are dropped, not queued,
    ''' and ActualizarBotonesContexto keeps the edit buttons off.
    ''' </summary>
    Private _cargando As Boolean

    ' Fuente en negrita de las celdas «completo», creada una sola vez.
    Private _fuenteCompleto As Font

    Private Const AnchoBotonesFiltro As Integer = 86

    ' Título de la cabecera de cada columna. Las que no están aquí conservan el nombre del enlace.
    Private Shared ReadOnly TitulosColumna As New Dictionary(Of String, String)(StringComparer.Ordinal) From {
        {"unidad_obra", "Unidad de obra"},
        {"isometrico", "Isométrico"},
        {"spool", "Spool"},
        {"material", "Material"},
        {"descripcion", "Descripción"},
        {"tipo_pieza", "Tipo de pieza"},
        {"clase", "Clase"},
        {"familia", "Familia"},
        {"diametro", "Diámetro"},
        {"dn_menor", "Diám. menor"},
        {"sch", "Schedule"},
        {"rating", "Rating"},
        {"ud", "Ud"},
        {"necesario", "Necesario"},
        {"servido", "Servido"},
        {"pendiente", "Pendiente"},
        {"aplicado", "Aplicado"},
        {"consumido", "Consumido"},
        {"estado", "Suministro"},
        {"lineas", "Líneas"},
        {"cerrada", "Cerrada a mano"},
        {"motivo_cierre", "Motivo del cierre"},
        {"f_decision", "Asignado"},
        {"spools", "Spools"},
        {"completas", "Completas"},
        {"parciales", "Parciales"},
        {"pendientes", "Pendientes"},
        {"pct_completo", "% completo"},
        {"motivo", "Motivo"},
        {"soporte", "Soporte"},
        {"tipo", "Tipo"},
        {"cantidad", "Cantidad"},
        {"piezas", "Piezas"},
        {"peso_kg", "Peso (kg)"},
        {"documento", "Documento"},
        {"reparto", "Reparto"},
        {"tag", "Tag de cliente"},
        {"fichero", "Fichero"},
        {"revision", "Revisión"},
        {"f_documento", "Fecha documento"},
        {"f_importacion", "Importado"},
        {"filas_fichero", "Filas del fichero"},
        {"filas_importadas", "Importadas"},
        {"filas_resueltas", "Resueltas"},
        {"filas_excepcion", "Excepciones"},
        {"observaciones", "Observaciones"}
    }

#End Region

    Private Sub Control_Materiales_Panel_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Name = "Control_Materiales_Panel"
        Text = "Control de Materiales"
        ShowInTaskbar = True
        MinimizeBox = True
        MaximizeBox = True
        WindowState = FormWindowState.Maximized
        ' ConstruirUi creates every control field used later, so it must run before anything that
        ' reads them, including the deferred initial load.
        ConstruirUi()
        Try
            ' A failure while attaching the copy menu is swallowed, so the screen still opens
            ' without that menu.
            DataGridViewMenuCopiar.AdjuntarEnContenedor(Me)
        Catch
        End Try
        ' BeginInvoke posts the initial load to the message loop, so Load returns first and the
        ' load starts only when the posted call is handled.
        Me.BeginInvoke(New MethodInvoker(AddressOf IniciarCargaInicial))
    End Sub

    '————————————————————————————————————————————————————————————————————————————————————————————————————
    ' Carga de catálogos y volcado
    '————————————————————————————————————————————————————————————————————————————————————————————————————

#Region "Carga de catálogos y volcado"

    ''' <summary>
    ''' Runs on a worker thread from IniciarCargaInicial, so it only fills fields and touches no
    ''' control; VolcarCatalogos later copies the results into the controls on the UI thread.
    ''' </summary>
    Private Sub CargarCatalogos()
        _catUnidad = ControlMaterialesConsultas.CargarUnidades(_asunto)
        _catIsometrico = ControlMaterialesConsultas.CargarIsometricos(_asunto)
        _catTipoPieza = ControlMaterialesConsultas.CargarTiposPieza(_asunto)
        _catClase = ControlMaterialesConsultas.CargarClases(_asunto)
        _catUd = ControlMaterialesConsultas.CargarUnidadesMedida(_asunto)
        _catEstado = ControlMaterialesConsultas.CargarEstados()
        ' Lista de materiales del asunto para la rejilla de selección de material.
        _dtMateriales = ControlMaterialesConsultas.ConsultarCatalogoMateriales(_asunto)
    End Sub

    ''' <summary>
    ''' Must run on the UI thread after CargarCatalogos has filled the catalog fields. It reloads
    ''' every filter control and then measures the filter-row widths again for the new content.
    ''' </summary>
    Private Sub VolcarCatalogos()
        VolcarClb(clbTipoPieza, _catTipoPieza)
        VolcarClb(clbClase, _catClase)
        VolcarClb(clbUd, _catUd)
        VolcarClb(clbEstado, _catEstado)
        buscUnidad.Cargar(_catUnidad)
        buscIsometrico.Cargar(_catIsometrico)
        ' La selección de filas de la rejilla de material es lo que acota la consulta.
        EnlazarGrid(dgvMateriales, _dtMateriales, "id_material")
        dgvMateriales.ClearSelection()
        ActualizarEtiquetaMaterial()
        ' El ancho de las cajas se adapta al contenido una vez cargadas.
        MedirAnchosBuscadores()
        MedirAnchosListas()
    End Sub

    Private Shared Sub VolcarClb(clb As CheckedListBox, cat As List(Of ControlMaterialesConsultas.ItemFiltro))
        If clb Is Nothing Then Return
        clb.BeginUpdate()
        clb.Items.Clear()
        If cat IsNot Nothing Then
            For Each item In cat
                clb.Items.Add(item, True)
            Next
        End If
        clb.EndUpdate()
    End Sub

    ' Etiqueta que cuenta la selección de material (cabecera de la caja de la fila de filtros).
    Private Sub ActualizarEtiquetaMaterial()
        If lblMaterialSel Is Nothing Then Return
        Dim n As Integer = If(dgvMateriales Is Nothing, 0, dgvMateriales.SelectedRows.Count)
        If n = 0 Then
            lblMaterialSel.Text = "todos"
            lblMaterialSel.ForeColor = Color.FromArgb(60, 60, 60)
            Return
        End If
        lblMaterialSel.Text = n.ToString(CultureInfo.InvariantCulture) & " seleccionados"
        lblMaterialSel.ForeColor = Color.FromArgb(30, 50, 80)
    End Sub

    ' Texto de estado tras la consulta: asunto, líneas cerradas a mano, excepciones y líneas fuera de ámbito.
    Private Function TextoEstado(met As ControlMaterialesConsultas.Metricas, excepciones As Integer) As String
        ' Each optional part is appended only when its count is above zero. For asunto 15 with 2
        ' closed lines and no exceptions, the text is "Asunto 15 · necesidad y servido por
        ' isométrico, spool y material · 2 cerradas a mano". Counts use the current culture's N0
        ' grouping.
        Dim sb As New System.Text.StringBuilder
        sb.Append("Asunto ").Append(_asunto.ToString(CultureInfo.InvariantCulture))
        sb.Append(" · necesidad y servido por isométrico, spool y material")
        ' met can be Nothing; then only the exception count can add a part.
        If met IsNot Nothing AndAlso met.LineasCerradas > 0 Then
            sb.Append(" · ").Append(met.LineasCerradas.ToString("N0", CultureInfo.CurrentCulture))
            sb.Append(" cerradas a mano")
        End If
        If excepciones > 0 Then
            sb.Append(" · ").Append(excepciones.ToString("N0", CultureInfo.CurrentCulture))
            sb.Append(" pendientes de asignar destino")
        End If
        If met IsNot Nothing AndAlso met.LineasFueraAmbito > 0 Then
            sb.Append(" · ").Append(met.LineasFueraAmbito.ToString("N0", CultureInfo.CurrentCulture))
            sb.Append(" líneas del documento son de isométricos que no son nuestros")
        End If
        Return sb.ToString
    End Function

#End Region

#Region "Filtro"

    ''' <summary>
    ''' Reads the live controls, so it must run on the UI thread; ConsultarNucleo calls it before
    ''' switching to the worker. Each search box adds at most one id, and the spool and material
    ''' lists add whatever is marked or selected, which may be nothing.
    ''' </summary>
    Private Function ConstruirFiltro() As ControlMaterialesConsultas.FiltroMateriales
        Dim f As New ControlMaterialesConsultas.FiltroMateriales With {
            .IdAsunto = _asunto,
            .Texto = txtBuscar.Text
        }
        If buscUnidad.Seleccion IsNot Nothing Then f.Unidades.Add(buscUnidad.Seleccion.Id)
        If buscIsometrico.Seleccion IsNot Nothing Then f.Isometricos.Add(buscIsometrico.Seleccion.Id)
        f.Spools.AddRange(SpoolsMarcados())
        f.Materiales.AddRange(MaterialesSeleccionados())
        ' Con todas las casillas marcadas no se filtra.
        If Not TodosMarcados(clbTipoPieza) Then f.TiposPieza.AddRange(CodsMarcados(clbTipoPieza))
        If Not TodosMarcados(clbClase) Then f.Clases.AddRange(CodsMarcados(clbClase))
        If Not TodosMarcados(clbUd) Then f.UnidadesMedida.AddRange(CodsMarcados(clbUd))
        f.Estados.AddRange(CodsMarcados(clbEstado))
        Return f
    End Function

    ' Ids de los spools marcados en el selector.
    Private Function SpoolsMarcados() As List(Of Integer)
        ' Before ConstruirFilaFiltros has created the selector, this returns an empty list.
        If selSpool Is Nothing Then Return New List(Of Integer)
        Return selSpool.Marcados().Select(Function(x) x.Id).ToList()
    End Function

    ' «Todo marcado» no es criterio de filtro.
    Private Shared Function TodosMarcados(clb As CheckedListBox) As Boolean
        ' A missing or empty list counts as fully checked, so it never adds a criterion.
        If clb Is Nothing OrElse clb.Items.Count = 0 Then Return True
        Return clb.CheckedItems.Count = clb.Items.Count
    End Function

    ' Ids de los materiales seleccionados en la rejilla de material (columna «id_material»), sin repetidos.
    Private Function MaterialesSeleccionados() As List(Of Integer)
        Dim ids As New List(Of Integer)
        ' Until the material grid is bound there is no id_material column, so the result is empty.
        If dgvMateriales Is Nothing OrElse Not dgvMateriales.Columns.Contains("id_material") Then Return ids
        For Each fila As DataGridViewRow In dgvMateriales.SelectedRows
            Dim v As Object = fila.Cells("id_material").Value
            ' Null cells are skipped, and ids of zero or below and repeats are dropped, so
            ' selected rows holding 12, 12 and 0 give only 12.
            If v Is Nothing OrElse IsDBNull(v) Then Continue For
            Dim id As Integer = Convert.ToInt32(v, CultureInfo.InvariantCulture)
            If id > 0 AndAlso Not ids.Contains(id) Then ids.Add(id)
        Next
        Return ids
    End Function

    ' Filtra el catálogo de materiales por código o descripción.
    Private Sub OnFiltrarMateriales(sender As Object, e As EventArgs)
        ' Nothing is filtered before the catalog has loaded.
        If _dtMateriales Is Nothing Then Return
        ' The text is passed through Funciones.EscaparComodinesLike and then has its single quotes
        ' doubled, because it is inserted into a quoted RowFilter literal; the Replace step turns
        ' the quote in O'RING into two quotes in the expression.
        Dim txt As String = Funciones.EscaparComodinesLike(txtMaterial.Text.Trim()).Replace("'", "''")
        Dim v As New DataView(_dtMateriales)
        ' Empty text leaves the view unfiltered, so the whole catalog is shown.
        If txt <> "" Then
            v.RowFilter = "material LIKE '%" & txt & "%' OR descripcion LIKE '%" & txt & "%'"
        End If
        EnlazarGrid(dgvMateriales, v, "id_material")
        dgvMateriales.ClearSelection()
        ActualizarEtiquetaMaterial()
    End Sub

    Private Sub OnCambioSeleccionMaterial(sender As Object, e As EventArgs)
        ActualizarEtiquetaMaterial()
    End Sub

    ''' <summary>
    ''' Only ItemFiltro entries with a non-empty code are collected, so a checked entry without a
    ''' code adds nothing to the filter.
    ''' </summary>
    Private Shared Function CodsMarcados(clb As CheckedListBox) As List(Of String)
        Dim r As New List(Of String)
        If clb Is Nothing Then Return r
        For Each x In clb.CheckedItems
            Dim it = TryCast(x, ControlMaterialesConsultas.ItemFiltro)
            If it IsNot Nothing AndAlso it.Cod <> "" Then r.Add(it.Cod)
        Next
        Return r
    End Function

#End Region

#Region "Consultas y edición"

    ''' <summary>
    ''' With activo False every listed control is switched off. With True they are all switched on,
    ''' and then ActualizarBotonesContexto limits the three edit buttons to those that fit the
    ''' current tab. The earlier-screen button is never changed here.
    ''' </summary>
    Private Sub HabilitarAcciones(activo As Boolean)
        btConsultar.Enabled = activo
        btExcel.Enabled = activo
        txtBuscar.Enabled = activo
        btCerrar.Enabled = activo
        btReabrir.Enabled = activo
        btAsignar.Enabled = activo
        If activo Then ActualizarBotonesContexto()
    End Sub

    ' Cerrar y reabrir solo se habilitan en la pestaña de líneas; asignar destino, en la de excepciones.
    Private Sub ActualizarBotonesContexto()
        If btCerrar Is Nothing OrElse tabs Is Nothing Then Return
        ' Tab index 0 is "Líneas de material" and index 4 is "Excepciones", following the order in
        ' ConstruirPestanas; GridActivo and the tab titles in ConsultarNucleo depend on the same
        ' order.
        Dim enLineas As Boolean = (tabs.SelectedIndex = 0)
        Dim enExcepciones As Boolean = (tabs.SelectedIndex = 4)
        ' _cargando is checked here as well because changing tabs calls this method even while a
        ' query is running.
        btCerrar.Enabled = enLineas AndAlso Not _cargando
        btReabrir.Enabled = enLineas AndAlso Not _cargando
        btAsignar.Enabled = enExcepciones AndAlso Not _cargando
    End Sub

    ' Enlaza el origen al grid, oculta las columnas indicadas y da formato a las cabeceras.
    Private Sub EnlazarGrid(dgv As DataGridView, origen As Object, ParamArray columnasOcultas() As String)
        ' Clearing DataSource first makes the grid drop the columns of the previous source before
        ' the new one is bound. Hidden-column names that the source lacks are ignored. The styling
        ' steps then run in a fixed order, with titles set before columns are sized to their text.
        If dgv Is Nothing Then Return
        dgv.DataSource = Nothing
        dgv.DataSource = origen
        For Each c In columnasOcultas
            If dgv.Columns.Contains(c) Then dgv.Columns(c).Visible = False
        Next
        PorcentajeEndGridEstilo.OcultarColumnasId(dgv)
        TitularColumnas(dgv)
        PorcentajeEndGridEstilo.PrimeraColumnaVisibleNegrita(dgv)
        PorcentajeEndGridEstilo.AjustarColumnasATexto(dgv, 340, True)
    End Sub

    ' Pone a cada columna su título y alinea a la derecha las numéricas.
    Private Shared Sub TitularColumnas(dgv As DataGridView)
        ' Columns not found in TitulosColumna keep their bound name as the header. The
        ' right-alignment list is separate from the titles, so a numeric column is aligned even
        ' without a title.
        For Each col As DataGridViewColumn In dgv.Columns
            Dim titulo As String = Nothing
            If TitulosColumna.TryGetValue(col.Name, titulo) Then col.HeaderText = titulo
            Select Case col.Name
                Case "necesario", "servido", "pendiente", "aplicado", "consumido",
                     "cantidad", "peso_kg", "pct_completo",
                     "lineas", "spools", "completas", "parciales", "pendientes", "piezas",
                     "filas_fichero", "filas_importadas", "filas_resueltas", "filas_excepcion"
                    col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End Select
        Next
    End Sub

    ' Colorea la celda de estado de suministro y el porcentaje completado.
    Private Sub OnFormatearCeldaEstado(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Every grid made by CrearGrid routes here, so these colours apply to any grid that has an
        ' "estado" or "pct_completo" column; header cells, whose row or column index is below
        ' zero, are skipped.
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim nombre As String = dgv.Columns(e.ColumnIndex).Name
        If String.Equals(nombre, "estado", StringComparison.Ordinal) Then
            Select Case Convert.ToString(e.Value, CultureInfo.InvariantCulture)
                Case "completo"
                    e.CellStyle.ForeColor = Color.FromArgb(20, 90, 40)
                    ' The bold font is created from the first grid that shows a "completo" cell
                    ' and is then reused for all grids.
                    If _fuenteCompleto Is Nothing Then _fuenteCompleto = New Font(dgv.Font, FontStyle.Bold)
                    e.CellStyle.Font = _fuenteCompleto
                Case "parcial"
                    e.CellStyle.ForeColor = Color.FromArgb(130, 75, 10)
                Case Else
                    e.CellStyle.ForeColor = Color.FromArgb(90, 90, 90)
            End Select
            ' This Return keeps an "estado" cell from also reaching the percentage test.
            Return
        End If
        If String.Equals(nombre, "pct_completo", StringComparison.Ordinal) _
           AndAlso e.Value IsNot Nothing AndAlso Not IsDBNull(e.Value) Then
            Dim pct As Decimal = Convert.ToDecimal(e.Value, CultureInfo.InvariantCulture)
            ' A value of 100 or more turns green and 0 or less turns grey; a value such as 45.5
            ' keeps the grid's default colour, and null cells are left unchanged.
            If pct >= 100D Then
                e.CellStyle.ForeColor = Color.FromArgb(20, 90, 40)
            ElseIf pct <= 0D Then
                e.CellStyle.ForeColor = Color.FromArgb(90, 90, 90)
            End If
        End If
    End Sub

    ' Pinta el cuadro de avance.
    Private Sub VolcarMetricas(met As ControlMaterialesConsultas.Metricas)
        ' With no metrics, the labels keep the values from the previous query.
        If met Is Nothing Then Return
        lblMetLineas.Text = met.Lineas.ToString("N0", CultureInfo.CurrentCulture)
        lblMetCompletas.Text = met.LineasCompletas.ToString("N0", CultureInfo.CurrentCulture)
        lblMetParciales.Text = met.LineasParciales.ToString("N0", CultureInfo.CurrentCulture)
        lblMetPendientes.Text = met.LineasPendientes.ToString("N0", CultureInfo.CurrentCulture)
        lblMetIsos.Text = met.Isometricos.ToString("N0", CultureInfo.CurrentCulture) _
                          & " (" & met.IsometricosCompletos.ToString("N0", CultureInfo.CurrentCulture) & " completos)"
        lblMetMateriales.Text = met.Materiales.ToString("N0", CultureInfo.CurrentCulture)
        lblMetNecesario.Text = met.CantNecesaria.ToString("N2", CultureInfo.CurrentCulture)
        lblMetServido.Text = met.CantServida.ToString("N2", CultureInfo.CurrentCulture)
        lblMetAplicado.Text = met.CantAplicada.ToString("N0", CultureInfo.CurrentCulture)
        lblMetConsumido.Text = met.CantConsumida.ToString("N2", CultureInfo.CurrentCulture)
        lblAvance.Text = "Avance " & met.PctLineas.ToString("0.0", CultureInfo.CurrentCulture) & " %"
        ' The bar width is rounded to a whole percent with Math.Round's default round-to-even
        ' rule, so 67.5 paints 68 and 66.5 paints 66, while the label above keeps one decimal.
        PintarBarraProgreso(pnlAvance, CInt(Math.Round(met.PctLineas)), Color.MediumSeaGreen)
    End Sub

    ' Conteos de filas de la consulta en cada elemento de las listas de filtro.
    Private Sub RefrescarConteos(dt As DataTable)
        ' Counts are taken from the lines table only, so the other tabs have no effect on them.
        If dt Is Nothing Then Return
        ActualizarConteo(clbTipoPieza, ConteoTexto(dt, "tipo_pieza"))
        ActualizarConteo(clbClase, ConteoTexto(dt, "clase"))
        ActualizarConteo(clbUd, ConteoTexto(dt, "ud"))
        ActualizarConteo(clbEstado, ConteoTexto(dt, "estado"))
        If Not _listasMedidas Then
            _listasMedidas = True
            MedirAnchosListas()
        End If
    End Sub

    Private Shared Function ConteoTexto(dt As DataTable, col As String) As Dictionary(Of String, Integer)
        Dim d As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        If Not dt.Columns.Contains(col) Then Return d
        For Each r As DataRow In dt.Rows
            ' Values are trimmed, and empty or null values are counted under "(sin valor)". Rows
            ' with clase "A", "A" and null give A=2 and (sin valor)=1, and a list item whose code
            ' is not in the dictionary gets 0.
            Dim s As String = If(r.IsNull(col), "", Convert.ToString(r(col), CultureInfo.InvariantCulture).Trim())
            If s = "" Then s = "(sin valor)"
            d(s) = If(d.ContainsKey(s), d(s), 0) + 1
        Next
        Return d
    End Function

    ''' <summary>
    ''' Writes each item's Cuenta from the dictionary and re-adds all items so the list redraws
    ''' them, keeping every check state and the scroll position. If any entry is not an ItemFiltro,
    ''' the method returns before the list is cleared.
    ''' </summary>
    Private Shared Sub ActualizarConteo(clb As CheckedListBox, conteo As Dictionary(Of String, Integer))
        If clb Is Nothing OrElse clb.Items.Count = 0 Then Return
        Dim items As New List(Of ControlMaterialesConsultas.ItemFiltro)
        Dim marcas As New List(Of Boolean)
        For i As Integer = 0 To clb.Items.Count - 1
            Dim it As ControlMaterialesConsultas.ItemFiltro = TryCast(clb.Items(i), ControlMaterialesConsultas.ItemFiltro)
            If it Is Nothing Then Return
            Dim n As Integer = 0
            conteo.TryGetValue(it.Cod, n)
            it.Cuenta = n
            items.Add(it)
            marcas.Add(clb.GetItemChecked(i))
        Next
        Dim tope As Integer = clb.TopIndex
        clb.BeginUpdate()
        clb.Items.Clear()
        For i As Integer = 0 To items.Count - 1
            clb.Items.Add(items(i), marcas(i))
        Next
        ' TopIndex is clamped to the last item in case the list is now shorter than before.
        clb.TopIndex = Math.Min(tope, Math.Max(0, clb.Items.Count - 1))
        clb.EndUpdate()
    End Sub

    ''' <summary>
    ''' Requires selected rows in the lines grid, and cancelling the reason prompt stops the
    ''' handler. The keys and the reason are captured by the lambda that EjecutarAccion runs on a
    ''' worker thread.
    ''' </summary>
    Private Async Sub OnCerrarLineas(sender As Object, e As EventArgs)
        Dim claves As List(Of ControlMaterialesConsultas.ClaveLinea) = ClavesSeleccionadas()
        If claves.Count = 0 Then
            MessageBox.Show("Selecciona en la rejilla las líneas que quieres dar por suministradas.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim motivo As String = ""
        If Not PedirMotivo("Cerrar " & claves.Count.ToString("N0", CultureInfo.CurrentCulture) & " líneas a mano", motivo) Then Return
        Await EjecutarAccion("Cerrando líneas…",
                             Sub() ControlMaterialesConsultas.CerrarLineas(_asunto, claves, motivo, _auth_id),
                             claves.Count.ToString("N0", CultureInfo.CurrentCulture) & " líneas cerradas a mano")
    End Sub

    ''' <summary>
    ''' Reopening asks for no reason and sends only the asunto and the keys.
    ''' </summary>
    Private Async Sub OnReabrirLineas(sender As Object, e As EventArgs)
        Dim claves As List(Of ControlMaterialesConsultas.ClaveLinea) = ClavesSeleccionadas()
        If claves.Count = 0 Then
            MessageBox.Show("Selecciona en la rejilla las líneas que quieres reabrir.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Await EjecutarAccion("Reabriendo líneas…",
                             Sub() ControlMaterialesConsultas.ReabrirLineas(_asunto, claves),
                             claves.Count.ToString("N0", CultureInfo.CurrentCulture) & " líneas reabiertas")
    End Sub

    ''' <summary>
    ''' Only exception rows with a usable client tag count here. The isometric list is loaded on a
    ''' worker thread before the dialog opens, and a load failure ends the handler with a warning.
    ''' </summary>
    Private Async Sub OnAsignarDestino(sender As Object, e As EventArgs)
        Dim tags As List(Of String) = TagsSeleccionados()
        If tags.Count = 0 Then
            MessageBox.Show("Selecciona en excepciones las entregas que quieres asignar." & vbCrLf & "Solo se pueden asignar las que traen tag del cliente.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim isos As List(Of ControlMaterialesConsultas.ItemFiltro) = Nothing
        Try
            isos = Await Task.Run(Function() ControlMaterialesConsultas.CargarIsometricosAsunto(_asunto))
        Catch ex As Exception
            MessageBox.Show("No se pudieron cargar los isométricos: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try
        Dim spools As List(Of Integer) = SpoolsMarcados()
        ' The dialog is preset with the isometric chosen in the filter row, and with a spool only
        ' when exactly one spool is marked; otherwise 0 is passed for each.
        Using dlg As New ControlMaterialesAsignarDestino(tags, FilasSeleccionadas(dgvExcepciones), isos,
                                                         If(buscIsometrico.Seleccion Is Nothing, 0, buscIsometrico.Seleccion.Id),
                                                         If(spools.Count = 1, spools(0), 0))
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            ' The dialog's choices are copied into locals so the worker-thread lambda uses plain
            ' values and does not read the dialog.
            Dim idIsometrico As Integer = dlg.IdIsometrico
            Dim idSpool As Integer = dlg.IdSpool
            Dim motivo As String = dlg.Motivo
            Await EjecutarAccion("Asignando destino y reconsolidando…",
                                 Sub()
                                     ControlMaterialesConsultas.AsignarDestinoPorTag(_asunto, tags, idIsometrico, idSpool, motivo, _auth_id)
                                     ControlMaterialesConsultas.Reconsolidar(_asunto)
                                 End Sub,
                                 tags.Count.ToString("N0", CultureInfo.CurrentCulture) & " tags asignados")
        End Using
    End Sub

    ' Ejecuta una acción de guardado en segundo plano y vuelve a consultar.
    Private Async Function EjecutarAccion(mensaje As String, accion As Action, hecho As String) As Task
        ' While another load, query or save is running, the call returns at once and nothing is
        ' saved.
        If _cargando Then Return
        _cargando = True
        HabilitarAcciones(False)
        lblEstado.ForeColor = Color.SteelBlue
        lblEstado.Text = mensaje
        Try
            ' The action runs on a worker thread, and then ConsultarNucleo refreshes every tab on
            ' the UI thread so the grids show the saved state.
            Await Task.Run(accion)
            Await ConsultarNucleo()
            lblEstado.ForeColor = Color.FromArgb(20, 90, 40)
            ' ConsultarNucleo has just written TextoEstado into the label, so the result reads
            ' like "3 líneas cerradas a mano · Asunto 15 · …".
            lblEstado.Text = hecho & " · " & lblEstado.Text
        Catch ex As Exception
            ' An exception from either the save or the query that follows ends up here and is
            ' reported as a failed save.
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = "No se pudo guardar: " & ex.Message
            MessageBox.Show("No se pudo guardar el cambio: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' The flag is cleared before HabilitarAcciones, so ActualizarBotonesContexto sees it
            ' off and can enable the edit buttons.
            _cargando = False
            HabilitarAcciones(True)
        End Try
    End Function

    ''' <summary>
    ''' Spools are reloaded first so that the query built afterwards sees the new isometric's spool
    ''' list. ConsultarAsync is not awaited and returns at once if another operation is running.
    ''' </summary>
    Private Async Sub OnCambioIsometrico()
        Await RecargarSpools()
        ConsultarAsync()
    End Sub

    ' Recarga los spools del isométrico elegido, solo si ha cambiado.
    Private Async Function RecargarSpools() As Task
        If selSpool Is Nothing Then Return
        ' No selection maps to id 0, which results in an empty spool list.
        Dim idIso As Integer = If(buscIsometrico.Seleccion Is Nothing, 0, buscIsometrico.Seleccion.Id)
        ' Only a change of isometric causes a reload, so repeated notifications for the same one
        ' do no work.
        If idIso = _isoSpoolsCargados Then Return
        ' The id is recorded before the await, so a second call for the same isometric during the
        ' load returns early.
        _isoSpoolsCargados = idIso
        Dim spools As List(Of ControlMaterialesConsultas.ItemFiltro) = Nothing
        If idIso > 0 Then
            Try
                spools = Await Task.Run(Function() ControlMaterialesConsultas.CargarSpools(idIso))
            Catch ex As Exception
                ' Resetting to -1 makes the next call try again; the selector is still reloaded,
                ' with an empty list.
                _isoSpoolsCargados = -1
                MessageBox.Show("No se pudieron cargar los spools: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End If
        ' A failed or skipped load falls back to an empty list; each catalog item is converted to
        ' a selector item made of its id and code.
        selSpool.Cargar(If(spools, New List(Of ControlMaterialesConsultas.ItemFiltro)).Select(Function(x) New SelectorLista.Item(x.Id, x.Cod)).ToList())
        ' Spool codes change the selector's content width, so the search-box columns are measured
        ' again.
        MedirAnchosBuscadores()
    End Function

    Private Async Sub IniciarCargaInicial()
        ' The flag is raised before the catalogs are loaded into the controls, so any
        ' ConsultarAsync started by those controls in the meantime returns at once, and the one
        ' query at the end runs with the loaded catalogs.
        _cargando = True
        HabilitarAcciones(False)
        lblEstado.Text = "Cargando catálogos de filtro…"
        Try
            Await Task.Run(Sub() CargarCatalogos())
            VolcarCatalogos()
            Await ConsultarNucleo()
        Catch ex As Exception
            ' A failure in loading or querying is shown only in the status label, with no dialog.
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = "Error al cargar: " & ex.Message
        Finally
            _cargando = False
            HabilitarAcciones(True)
        End Try
    End Sub

    ''' <summary>
    ''' Entry point for every filter change, the Consultar button and Enter in the search box. As an
    ''' Async Sub it is not awaited, so every error is caught here and shown in the status label.
    ''' </summary>
    Private Async Sub ConsultarAsync()
        If _cargando Then Return
        _cargando = True
        HabilitarAcciones(False)
        Try
            Await ConsultarNucleo()
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = "Error en la consulta: " & ex.Message
        Finally
            _cargando = False
            HabilitarAcciones(True)
        End Try
    End Sub

    ' Consulta todas las pestañas con el filtro vigente y vuelca los resultados.
    Private Async Function ConsultarNucleo() As Task
        ' This method does not set _cargando; ConsultarAsync, EjecutarAccion and
        ' IniciarCargaInicial set and clear the flag around each call.
        lblEstado.ForeColor = Color.SteelBlue
        lblEstado.Text = "Consultando material…"
        ' The filter is built on the UI thread because it reads controls; the worker thread
        ' receives only this object.
        Dim filtro As ControlMaterialesConsultas.FiltroMateriales = ConstruirFiltro()
        Dim lineas As DataTable = Nothing
        Dim porIsometrico As DataTable = Nothing
        Dim soportes As DataTable = Nothing
        Dim importaciones As DataTable = Nothing
        Dim excepciones As DataTable = Nothing
        Dim asignaciones As DataTable = Nothing
        Dim met As ControlMaterialesConsultas.Metricas = Nothing
        ' The seven queries run one after another on a single worker thread and write into locals,
        ' and binding happens after the await on the UI thread. Imports and assignments are
        ' queried by asunto only and ignore the rest of the filter.
        Await Task.Run(Sub()
                           lineas = ControlMaterialesConsultas.ConsultarLineas(filtro)
                           porIsometrico = ControlMaterialesConsultas.ConsultarPorIsometrico(filtro)
                           soportes = ControlMaterialesConsultas.ConsultarSoportes(filtro)
                           importaciones = ControlMaterialesConsultas.ConsultarImportaciones(filtro.IdAsunto)
                           excepciones = ControlMaterialesConsultas.ConsultarExcepciones(filtro)
                           asignaciones = ControlMaterialesConsultas.ConsultarAsignaciones(filtro.IdAsunto)
                           met = ControlMaterialesConsultas.ConsultarMetricas(filtro)
                       End Sub)
        EnlazarGrid(dgvLineas, lineas, "id_linea", "id_isometrico", "id_spool", "id_material")
        EnlazarGrid(dgvResumen, porIsometrico, "id_isometrico")
        EnlazarGrid(dgvSoportes, soportes, "id_soporte")
        EnlazarGrid(dgvImportaciones, importaciones, "id_importacion")
        EnlazarGrid(dgvExcepciones, excepciones, "id_linea")
        EnlazarGrid(dgvAsignaciones, asignaciones)
        VolcarMetricas(met)
        RefrescarConteos(lineas)
        ' Tab indices 2, 4 and 5 are Soportes, Excepciones and Asignaciones, in the order
        ' ConstruirPestanas adds them; each title gets its row count, for example "Excepciones
        ' (7)".
        tabs.TabPages(2).Text = "Soportes (" & soportes.Rows.Count.ToString(CultureInfo.InvariantCulture) & ")"
        tabs.TabPages(4).Text = "Excepciones (" & excepciones.Rows.Count.ToString(CultureInfo.InvariantCulture) & ")"
        tabs.TabPages(5).Text = "Asignaciones (" & asignaciones.Rows.Count.ToString(CultureInfo.InvariantCulture) & ")"
        ' The spool count comes from the metrics, with 0 when there are no metrics; with a culture
        ' that groups thousands with dots, the label reads like "1.204 líneas · 37 isométricos ·
        ' 96 spools".
        lblConteo.Text = lineas.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) & " líneas · " &
                         porIsometrico.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) & " isométricos · " &
                         If(met Is Nothing, 0, met.Spools).ToString("N0", CultureInfo.CurrentCulture) & " spools"
        lblEstado.ForeColor = Color.SteelBlue
        lblEstado.Text = TextoEstado(met, excepciones.Rows.Count)
        ' Runs last, once the new tab counts and results are in place, so the edit buttons match
        ' the current tab.
        ActualizarBotonesContexto()
    End Function

#End Region

#Region "Edición"

    ''' <summary>
    ''' A line key is the isometric, spool and material ids of a selected row. Rows without a
    ''' positive material id are skipped, and missing or null isometric and spool cells give 0.
    ''' </summary>
    Private Function ClavesSeleccionadas() As List(Of ControlMaterialesConsultas.ClaveLinea)
        Dim r As New List(Of ControlMaterialesConsultas.ClaveLinea)
        If dgvLineas Is Nothing OrElse Not dgvLineas.Columns.Contains("id_material") Then Return r
        For Each fila As DataGridViewRow In dgvLineas.SelectedRows
            Dim idMat As Integer = ValorEntero(fila, "id_material")
            If idMat > 0 Then
                r.Add(New ControlMaterialesConsultas.ClaveLinea With {
                    .IdIsometrico = ValorEntero(fila, "id_isometrico"),
                    .IdSpool = ValorEntero(fila, "id_spool"),
                    .IdMaterial = idMat
                })
            End If
        Next
        Return r
    End Function

    ' Tags de cliente de las excepciones seleccionadas, sin repetidos y sin los vacíos o «---».
    Private Function TagsSeleccionados() As List(Of String)
        Dim r As New List(Of String)
        If dgvExcepciones Is Nothing OrElse Not dgvExcepciones.Columns.Contains("tag") Then Return r
        For Each fila As DataGridViewRow In dgvExcepciones.SelectedRows
            Dim v As Object = fila.Cells("tag").Value
            If v Is Nothing OrElse IsDBNull(v) Then Continue For
            Dim tag As String = Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
            ' Matching ignores case, so the first spelling is kept: selected tags "ab-1" and "AB-1
            ' " give one entry, "ab-1".
            If tag <> "" AndAlso tag <> "---" AndAlso Not r.Contains(tag, StringComparer.OrdinalIgnoreCase) Then
                r.Add(tag)
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' Returns 0 when the grid does not exist.
    ''' </summary>
    Private Shared Function FilasSeleccionadas(dgv As DataGridView) As Integer
        If dgv Is Nothing Then Return 0
        Return dgv.SelectedRows.Count
    End Function

    ''' <summary>
    ''' A missing column or a null cell gives 0; any other value goes through Convert.ToInt32, which
    ''' throws when the value cannot be converted to an integer.
    ''' </summary>
    Private Shared Function ValorEntero(fila As DataGridViewRow, columna As String) As Integer
        If Not fila.DataGridView.Columns.Contains(columna) Then Return 0
        Dim v As Object = fila.Cells(columna).Value
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Return Convert.ToInt32(v, CultureInfo.InvariantCulture)
    End Function

    ' Pide el motivo del cierre; devuelve False si se cancela.
    Private Function PedirMotivo(titulo As String, ByRef motivo As String) As Boolean
        ' InputBox gives "" on Cancel, so the box starts with a space: OK left as is gives " ".
        Dim r As String = InputBox("Motivo del cierre (opcional):", titulo, " ")
        ' The accepted text is trimmed, so the preset space and any spaces the user adds around
        ' the reason are not passed on.
        If r = "" Then Return False
        motivo = r.Trim()
        Return True
    End Function

#End Region

#Region "Exportación"

    ' Exporta a Excel las columnas visibles de la pestaña activa.
    Private Sub OnExportarExcel(sender As Object, e As EventArgs)
        Dim dgv As DataGridView = GridActivo()
        Dim origen As Object = If(dgv Is Nothing, Nothing, dgv.DataSource)
        Dim dt As DataTable = TryCast(origen, DataTable)
        Dim dv As DataView = TryCast(origen, DataView)
        If dt Is Nothing AndAlso dv IsNot Nothing Then dt = dv.ToTable()
        ' Export stops with a message when the active grid has no table source or no rows.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("La pestaña activa no tiene datos que exportar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Using sfd As New SaveFileDialog
            sfd.Filter = "Excel (*.xlsx)|*.xlsx"
            ' The suggested file name includes the asunto, for example Control_materiales_15.xlsx.
            sfd.FileName = "Control_materiales_" & _asunto.ToString(CultureInfo.InvariantCulture) & ".xlsx"
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Try
                ' ExportarDataTable reports failure by returning False, which is shown as a
                ' warning; an exception gets its own message with the error text.
                If ExcelOpenXmlExport.ExportarDataTable(TablaVisible(dgv, dt), sfd.FileName, "Materiales") Then
                    lblEstado.ForeColor = Color.SteelBlue
                    lblEstado.Text = "Exportado a " & sfd.FileName
                Else
                    MessageBox.Show("No se pudo generar el Excel.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            Catch x As Exception
                MessageBox.Show("No se pudo exportar: " & x.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End Try
        End Using
    End Sub

    ' Copia de la tabla con solo las columnas visibles del grid, tituladas como en pantalla.
    ' Sin columnas visibles sale la tabla entera.
    Private Shared Function TablaVisible(dgv As DataGridView, dt As DataTable) As DataTable
        Dim res As New DataTable
        Dim nombres As New List(Of String)
        For Each col As DataGridViewColumn In dgv.Columns
            If col.Visible AndAlso dt.Columns.Contains(col.Name) Then
                nombres.Add(col.Name)
                ' Columns are named by their on-screen header and keep the source column's type,
                ' so visible "material" and "necesario" become "Material" and "Necesario".
                res.Columns.Add(col.HeaderText, dt.Columns(col.Name).DataType)
            End If
        Next
        ' In that case the original table is returned, hidden id columns included, not a copy.
        If nombres.Count = 0 Then Return dt
        For Each row As DataRow In dt.Rows
            ' Each row copies its values in the order the columns were collected, which follows
            ' the grid's column order.
            res.Rows.Add(nombres.Select(Function(c) row(c)).ToArray())
        Next
        Return res
    End Function

    ' Grid de la pestaña activa.
    Private Function GridActivo() As DataGridView
        ' Without a tab control or a selected tab, the lines grid is used.
        If tabs Is Nothing OrElse tabs.SelectedTab Is Nothing Then Return dgvLineas
        ' The case numbers follow the tab order built in ConstruirPestanas.
        Select Case tabs.SelectedIndex
            Case 0 : Return dgvLineas
            Case 1 : Return dgvResumen
            Case 2 : Return dgvSoportes
            Case 3 : Return dgvImportaciones
            Case 4 : Return dgvExcepciones
            Case 5 : Return dgvAsignaciones
            Case Else : Return dgvLineas
        End Select
    End Function

#End Region

    '————————————————————————————————————————————————————————————————————————————————————————————————————
    ' Pantalla anterior
    '————————————————————————————————————————————————————————————————————————————————————————————————————

    Private Sub OnAbrirPantallaAnterior(sender As Object, e As EventArgs)
        Try
            ' An open form named "Control_Materiales" is brought to the front so no second copy
            ' opens; this form names itself "Control_Materiales_Panel" in Load, so it never
            ' matches itself.
            For Each ff As Form In Application.OpenForms
                If String.Equals(ff.Name, "Control_Materiales", StringComparison.Ordinal) Then
                    ff.Activate()
                    Exit Sub
                End If
            Next
            ' The new instance receives the same asunto, session and permission fields, with this
            ' form as its caller.
            Dim pantalla As New Control_Materiales()
            pantalla._asunto = _asunto
            pantalla._auth_id = _auth_id
            pantalla._id_cliente = _id_cliente
            pantalla._permisos = _permisos
            pantalla._permisos_cptcn = _permisos_cptcn
            pantalla.formllamador = Me
            pantalla.Show()
        Catch ex As Exception
            MessageBox.Show("No se pudo abrir la pantalla anterior: " & ex.Message, Me.Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    '————————————————————————————————————————————————————————————————————————————————————————————————————
    ' Construcción de la pantalla
    '————————————————————————————————————————————————————————————————————————————————————————————————————

#Region "Construcción de la pantalla"

    ' Todos los controles se crean y maquetan por código.
    Private Sub ConstruirUi()
        ' Five rows: fixed heights for the status line, the filter row, the action bar and the
        ' summary band, and the tab area takes all remaining height. Each builder below is added
        ' to the row with the same index.
        Dim layout As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 5}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))    ' estado
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 208.0F))   ' filtros
        ' acciones
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 64.0F))    ' banda del resumen
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))    ' rejilla

        lblEstado = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                    .Font = New Font("Tahoma", 8.25F, FontStyle.Italic),
                                    .ForeColor = Color.SteelBlue, .Text = "Cargando catálogos…"}
        layout.Controls.Add(lblEstado, 0, 0)
        layout.Controls.Add(ConstruirFilaFiltros(), 0, 1)
        layout.Controls.Add(ConstruirBarraAcciones(), 0, 2)
        layout.Controls.Add(ConstruirBandaResumen(), 0, 3)
        layout.Controls.Add(ConstruirPestanas(), 0, 4)

        Me.Controls.Add(layout)
    End Sub

    ' Fila de ocho filtros; la columna del material absorbe el ancho sobrante.
    Private Function ConstruirFilaFiltros() As Control
        ' The four check lists and three search boxes are created before the table that holds
        ' them. Their events are wired so a unit choice or a spool mark starts a query, and an
        ' isometric choice first reloads the spools.
        clbTipoPieza = CrearClbFiltro()
        clbClase = CrearClbFiltro()
        clbUd = CrearClbFiltro()
        clbEstado = CrearClbFiltro()
        buscUnidad = New BuscadorLista("Unidad de obra", "Escribe para buscar unidad…")
        buscIsometrico = New BuscadorLista("Isométrico", "Escribe parte del isométrico…")
        AddHandler buscUnidad.SeleccionCambiada, Sub() ConsultarAsync()
        AddHandler buscIsometrico.SeleccionCambiada, Sub() OnCambioIsometrico()
        selSpool = New SelectorLista("Spools del isométrico", "Escribe parte del spool…", "spools", True, 0, True, False)
        AddHandler selSpool.MarcadosCambiados, Sub() ConsultarAsync()

        _filaFiltros = New TableLayoutPanel With {.Dock = DockStyle.Fill, .RowCount = 1, .ColumnCount = 8, .Margin = New Padding(0)}
        For i As Integer = 0 To 7
            ' Column 3 gets the only percent style and so takes the leftover width; the other
            ' seven start at 120 pixels until their content is measured.
            _filaFiltros.ColumnStyles.Add(If(i = ColMaterial,
                                             New ColumnStyle(SizeType.Percent, 100.0F),
                                             New ColumnStyle(SizeType.Absolute, 120.0F)))
        Next
        _filaFiltros.Controls.Add(buscUnidad.Contenedor, 0, 0)
        _filaFiltros.Controls.Add(buscIsometrico.Contenedor, 1, 0)
        _filaFiltros.Controls.Add(selSpool.Contenedor, 2, 0)
        _filaFiltros.Controls.Add(ConstruirSelectorMaterial(), 3, 0)
        _filaFiltros.Controls.Add(EnvolverControlFiltro("Tipo de pieza", clbTipoPieza), 4, 0)
        _filaFiltros.Controls.Add(EnvolverControlFiltro("Clase", clbClase), 5, 0)
        _filaFiltros.Controls.Add(EnvolverControlFiltro("Ud", clbUd), 6, 0)
        _filaFiltros.Controls.Add(EnvolverControlFiltro("Suministro", clbEstado), 7, 0)
        ' Resizing the row reapplies the measured widths, so columns shrink or grow with the
        ' window.
        AddHandler _filaFiltros.SizeChanged, Sub() AplicarAnchosFiltros()
        Return _filaFiltros
    End Function

    ''' <summary>
    ''' Covers columns 0 to 2; called after the catalogs are loaded and after every spool reload.
    ''' </summary>
    Private Sub MedirAnchosBuscadores()
        If _filaFiltros Is Nothing Then Return
        FijarAncho(0, buscUnidad.AnchoContenido(), MinBuscador, MaxBuscador)
        FijarAncho(1, buscIsometrico.AnchoContenido(), MinBuscador, MaxBuscador)
        FijarAncho(2, selSpool.AnchoContenido(), MinBuscador, MaxBuscador)
        AplicarAnchosFiltros()
    End Sub

    ''' <summary>
    ''' Covers columns 4 to 7; called after the catalogs are loaded and once more after the first
    ''' counts.
    ''' </summary>
    Private Sub MedirAnchosListas()
        If _filaFiltros Is Nothing Then Return
        FijarAncho(4, AnchoDeseadoClb(clbTipoPieza), MinClb, MaxClb)
        FijarAncho(5, AnchoDeseadoClb(clbClase), MinClb, MaxClb)
        FijarAncho(6, AnchoDeseadoClb(clbUd), MinClb, MaxClb)
        FijarAncho(7, AnchoDeseadoClb(clbEstado), MinClb, MaxClb)
        AplicarAnchosFiltros()
    End Sub

    Private Sub FijarAncho(col As Integer, medido As Integer, minimo As Integer, maximo As Integer)
        ' The measured width is clamped and then raised to the box title's width so the title is
        ' not cut. A search box measuring 300 is clamped to 250, and one measuring 50 rises to 84,
        ' or to its title width if that is larger.
        _anchoFiltro(col) = Math.Max(Acotar(medido, minimo, maximo), AnchoTitulo(col))
    End Sub

    ' Ancho del título de la caja de la columna, para que no se corte.
    Private Function AnchoTitulo(col As Integer) As Integer
        ' When the cell does not hold a GroupBox, the title adds no minimum.
        Dim caja As GroupBox = TryCast(_filaFiltros.GetControlFromPosition(col, 0), GroupBox)
        If caja Is Nothing Then Return 0
        Return TextRenderer.MeasureText(caja.Text, caja.Font).Width + 16
    End Function

    ' Reparte los anchos medidos; si no caben junto al mínimo del material, se reducen en proporción.
    Private Sub AplicarAnchosFiltros()
        If _filaFiltros Is Nothing OrElse _filaFiltros.ColumnStyles.Count < 8 Then Return
        ' Column 3 is never measured, so its entry stays 0 and adds nothing to the total.
        Dim total As Integer = _anchoFiltro.Sum()
        If total <= 0 Then Return
        ' When the measured widths exceed the client width minus MinMaterial, they are scaled down
        ' together. A total of 1000 in a 1280-pixel row leaves 900, so the factor is 0.9 and a 250
        ' column becomes 225. When no room is left at all, the factor stays 1.
        Dim disponible As Integer = _filaFiltros.ClientSize.Width - MinMaterial
        Dim factor As Single = If(disponible > 0 AndAlso total > disponible, CSng(disponible) / CSng(total), 1.0F)
        For i As Integer = 0 To 7
            If i <> ColMaterial Then
                ' No column drops below 60 pixels after scaling.
                _filaFiltros.ColumnStyles(i).Width = Math.Max(60, CInt(_anchoFiltro(i) * factor))
            End If
        Next
    End Sub

    Private Shared Function AnchoDeseadoClb(clb As CheckedListBox) As Integer
        If clb Is Nothing Then Return MinClb
        ' Uses whatever ToString returns for each item, plus fixed padding and the width of the
        ' vertical scrollbar.
        Return SelectorLista.AnchoTextos(clb.Items.Cast(Of Object)().Select(Function(x) x.ToString()), clb.Font) _
               + 18 + SystemInformation.VerticalScrollBarWidth + 6 + 12
    End Function

    Private Shared Function Acotar(valor As Integer, minimo As Integer, maximo As Integer) As Integer
        ' If the minimum is above the maximum, the maximum is returned.
        Return Math.Min(Math.Max(valor, minimo), maximo)
    End Function

    ' Caja del material: búsqueda por texto y rejilla de selección múltiple.
    Private Function ConstruirSelectorMaterial() As Control
        Dim grupo As New GroupBox With {.Text = "Material", .Dock = DockStyle.Fill, .Padding = New Padding(4, 2, 4, 4),
                                        .Margin = New Padding(1, 0, 1, 0), .Font = New Font("Tahoma", 8.0F)}
        Dim tabla As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2,
                                                .Padding = New Padding(0), .Margin = New Padding(0)}
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 150.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 25.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        ' Typing filters the catalog shown in the grid through OnFiltrarMateriales, which also
        ' clears the selection.
        txtMaterial = New TextBox With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8.25F), .Margin = New Padding(0, 1, 3, 2)}
        AddHandler txtMaterial.TextChanged, AddressOf OnFiltrarMateriales
        tabla.Controls.Add(txtMaterial, 0, 0)

        lblMaterialSel = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleRight,
                                         .Font = New Font("Tahoma", 7.5F), .ForeColor = Color.FromArgb(60, 60, 60), .Text = "todos"}
        tabla.Controls.Add(lblMaterialSel, 1, 0)

        ' The material grid allows several rows at once, and its selection is the material
        ' criterion read by MaterialesSeleccionados; a selection change only refreshes the label
        ' and starts no query.
        dgvMateriales = CrearGrid(ModoGridResumen)
        dgvMateriales.MultiSelect = True
        AddHandler dgvMateriales.SelectionChanged, AddressOf OnCambioSeleccionMaterial
        tabla.Controls.Add(dgvMateriales, 0, 1)
        tabla.SetColumnSpan(dgvMateriales, 2)

        grupo.Controls.Add(tabla)
        Dim ayuda As New ToolTip
        ayuda.SetToolTip(txtMaterial, "Filtra el catálogo por código o descripción.")
        Return grupo
    End Function

    Private Function ConstruirBarraAcciones() As Control
        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
                                               .WrapContents = False, .Padding = New Padding(0, 5, 0, 0)}
        barra.Controls.Add(New Label With {.Text = "Buscar:", .AutoSize = False, .Width = 46, .Height = 26,
                                           .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font("Tahoma", 8.25F),
                                           .Margin = New Padding(0, 0, 2, 0)})
        txtBuscar = New TextBox With {.Width = 190, .Height = 26, .Font = New Font("Tahoma", 8.25F), .Margin = New Padding(0, 2, 8, 0)}
        AddHandler txtBuscar.KeyDown, Sub(s As Object, ev As KeyEventArgs)
                                          ' Enter in the search box starts a query;
                                          ' SuppressKeyPress stops the key from reaching the text
                                          ' box.
                                          If ev.KeyCode = Keys.Enter Then
                                              ev.SuppressKeyPress = True
                                              ConsultarAsync()
                                          End If
                                      End Sub
        barra.Controls.Add(txtBuscar)

        ' Buttons are created, wired and added in this order, which is their left-to-right order
        ' in the bar.
        btConsultar = CrearBotonAccion("Consultar", 80)
        AddHandler btConsultar.Click, Sub() ConsultarAsync()
        barra.Controls.Add(btConsultar)

        btExcel = CrearBotonAccion("Excel", 62)
        AddHandler btExcel.Click, AddressOf OnExportarExcel
        barra.Controls.Add(btExcel)

        btCerrar = CrearBotonAccion("Cerrar a mano", 96)
        AddHandler btCerrar.Click, AddressOf OnCerrarLineas
        barra.Controls.Add(btCerrar)

        btReabrir = CrearBotonAccion("Reabrir", 66)
        AddHandler btReabrir.Click, AddressOf OnReabrirLineas
        barra.Controls.Add(btReabrir)

        btAsignar = CrearBotonAccion("Asignar destino…", 116)
        AddHandler btAsignar.Click, AddressOf OnAsignarDestino
        barra.Controls.Add(btAsignar)

        btPantallaAnterior = CrearBotonAccion("Pantalla anterior", 108)
        AddHandler btPantallaAnterior.Click, AddressOf OnAbrirPantallaAnterior
        barra.Controls.Add(btPantallaAnterior)

        Dim ayuda As New ToolTip
        ayuda.SetToolTip(btCerrar, "Da por suministradas las líneas seleccionadas aunque lo servido no llegue" & vbCrLf &
                                   "a lo necesario. La decisión sobrevive a las importaciones siguientes.")
        ayuda.SetToolTip(btReabrir, "Deshace el cierre a mano de las líneas seleccionadas.")
        ayuda.SetToolTip(btAsignar, "En la pestaña de excepciones: da isométrico y spool a las entregas que el" & vbCrLf &
                                    "documento identifica solo con el tag del cliente (soportes y equipos).")
        ayuda.SetToolTip(btPantallaAnterior, "Abre el control de materiales anterior, con el modelo MTO / L-MAT." & vbCrLf &
                                             "Sigue siendo el único sitio donde se importan transmitales.")
        ayuda.SetToolTip(txtBuscar, "Filtra por isométrico, código de material o descripción. Intro consulta.")

        lblConteo = New Label With {.AutoSize = False, .Width = 300, .Height = 26, .TextAlign = ContentAlignment.MiddleLeft,
                                    .Font = New Font("Tahoma", 8.25F), .ForeColor = Color.FromArgb(60, 60, 60),
                                    .Margin = New Padding(10, 0, 0, 0)}
        barra.Controls.Add(lblConteo)
        Return barra
    End Function

    Private Shared Function CrearBotonAccion(texto As String, ancho As Integer) As Button
        Return New Button With {.Text = texto, .Width = ancho, .Height = 26, .Font = New Font("Tahoma", 8.25F),
                                .Margin = New Padding(0, 1, 3, 0)}
    End Function

    Private Function ConstruirBandaResumen() As Control
        ' The ten metric labels are created first because VolcarMetricas writes into these fields;
        ' each starts by showing a dash.
        lblMetLineas = CrearMetricaLabel(9.0F, FontStyle.Bold)
        lblMetCompletas = CrearMetricaLabel(8.25F, FontStyle.Regular)
        lblMetParciales = CrearMetricaLabel(8.25F, FontStyle.Regular)
        lblMetPendientes = CrearMetricaLabel(8.25F, FontStyle.Regular)
        lblMetIsos = CrearMetricaLabel(8.25F, FontStyle.Regular)
        lblMetMateriales = CrearMetricaLabel(8.25F, FontStyle.Regular)
        lblMetNecesario = CrearMetricaLabel(8.25F, FontStyle.Regular)
        lblMetServido = CrearMetricaLabel(8.25F, FontStyle.Regular)
        lblMetAplicado = CrearMetricaLabel(8.25F, FontStyle.Regular)
        lblMetConsumido = CrearMetricaLabel(8.25F, FontStyle.Regular)

        Dim grupo As New GroupBox With {.Text = "Resumen de suministro", .Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8.25F),
                                        .Padding = New Padding(6, 0, 6, 2), .Margin = New Padding(1, 0, 1, 2)}
        Dim tabla As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 6, .RowCount = 1}
        ' Six percent columns that add up to 100: five label blocks, with the progress block in
        ' the last column.
        Dim anchos() As Single = {16.0F, 16.0F, 18.0F, 18.0F, 16.0F, 16.0F}
        For Each ancho As Single In anchos
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, ancho))
        Next
        tabla.Controls.Add(CrearBloqueMetricas({Tuple.Create("Líneas", lblMetLineas), Tuple.Create("Completas", lblMetCompletas)}), 0, 0)
        tabla.Controls.Add(CrearBloqueMetricas({Tuple.Create("Parciales", lblMetParciales), Tuple.Create("Pendientes", lblMetPendientes)}), 1, 0)
        tabla.Controls.Add(CrearBloqueMetricas({Tuple.Create("Isométricos", lblMetIsos), Tuple.Create("Materiales", lblMetMateriales)}), 2, 0)
        tabla.Controls.Add(CrearBloqueMetricas({Tuple.Create("Necesario", lblMetNecesario), Tuple.Create("Servido", lblMetServido)}), 3, 0)
        tabla.Controls.Add(CrearBloqueMetricas({Tuple.Create("Aplicado", lblMetAplicado), Tuple.Create("Consumido", lblMetConsumido)}), 4, 0)

        Dim bloqueAvance As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        bloqueAvance.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        bloqueAvance.RowStyles.Add(New RowStyle(SizeType.Percent, 50.0F))
        lblAvance = New Label With {.Text = "Avance", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                    .Font = New Font("Tahoma", 8.25F), .ForeColor = Color.FromArgb(60, 60, 60)}
        ' pnlAvance is the container that PintarBarraProgreso fills with the coloured bar.
        pnlAvance = New Panel With {.Dock = DockStyle.Fill, .BorderStyle = BorderStyle.FixedSingle, .Margin = New Padding(0, 2, 0, 4)}
        bloqueAvance.Controls.Add(lblAvance, 0, 0)
        bloqueAvance.Controls.Add(pnlAvance, 0, 1)
        tabla.Controls.Add(bloqueAvance, 5, 0)
        grupo.Controls.Add(tabla)
        Return grupo
    End Function

    Private Function ConstruirPestanas() As Control
        ' Pages are added in a fixed order whose indices ActualizarBotonesContexto, GridActivo and
        ' ConsultarNucleo depend on; changing tabs re-evaluates the edit buttons.
        tabs = New TabControl With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8.25F)}
        dgvLineas = CrearGrid(ModoGridLineas)
        dgvResumen = CrearGrid(ModoGridResumen)
        dgvSoportes = CrearGrid(ModoGridLineas)
        dgvImportaciones = CrearGrid(ModoGridResumen)
        dgvExcepciones = CrearGrid(ModoGridLineas)
        dgvAsignaciones = CrearGrid(ModoGridResumen)
        tabs.TabPages.Add(CrearPestana("Líneas de material", dgvLineas))
        tabs.TabPages.Add(CrearPestana("Por isométrico", dgvResumen))
        tabs.TabPages.Add(CrearPestana("Soportes", dgvSoportes))
        tabs.TabPages.Add(CrearPestana("Importaciones", dgvImportaciones))
        tabs.TabPages.Add(CrearPestana("Excepciones", dgvExcepciones))
        tabs.TabPages.Add(CrearPestana("Asignaciones", dgvAsignaciones))
        AddHandler tabs.SelectedIndexChanged, Sub() ActualizarBotonesContexto()
        Return tabs
    End Function

    Private Shared Function CrearPestana(titulo As String, dgv As DataGridView) As TabPage
        Dim pagina As New TabPage(titulo) With {.Padding = New Padding(2)}
        pagina.Controls.Add(dgv)
        Return pagina
    End Function

    Private Function CrearGrid(modo As String) As DataGridView
        Dim dgv As New DataGridView
        ' Every grid is styled by the shared helper in the given mode and gets the handler that
        ' colours supply state and percentage.
        PorcentajeEndGridEstilo.PrepararGrid(dgv, modo)
        AddHandler dgv.CellFormatting, AddressOf OnFormatearCeldaEstado
        Return dgv
    End Function

    Private Shared Function CrearClbFiltro() As CheckedListBox
        ' CheckOnClick toggles a box with one click, without selecting the item first.
        Return New CheckedListBox With {.Dock = DockStyle.Fill, .CheckOnClick = True, .IntegralHeight = False,
                                        .Font = New Font("Tahoma", 8.0F), .BorderStyle = BorderStyle.FixedSingle}
    End Function

    ' Caja con título, botones «Todas» / «Ning.» y la lista de casillas.
    Private Shared Function EnvolverControlFiltro(titulo As String, clb As CheckedListBox) As Control
        Dim grupo As New GroupBox With {.Text = titulo, .Dock = DockStyle.Fill, .Padding = New Padding(4, 2, 4, 4),
                                        .Margin = New Padding(1, 0, 1, 0), .Font = New Font("Tahoma", 8.0F)}
        Dim tabla As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2,
                                                .Padding = New Padding(0), .Margin = New Padding(0)}
        tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 23.0F))
        tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        tabla.Controls.Add(CrearBotonesTodasNinguna(clb), 0, 0)
        tabla.Controls.Add(clb, 0, 1)
        grupo.Controls.Add(tabla)
        Return grupo
    End Function

    ''' <summary>
    ''' The buttons only change the check marks and start no query, so the change takes effect on
    ''' the next query.
    ''' </summary>
    Private Shared Function CrearBotonesTodasNinguna(clb As CheckedListBox) As Control
        Dim panel As New FlowLayoutPanel With {.FlowDirection = FlowDirection.LeftToRight, .WrapContents = False,
                                               .AutoSize = True, .AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink,
                                               .Anchor = AnchorStyles.None, .Padding = New Padding(0), .Margin = New Padding(0)}
        Dim btTodas As New Button With {.Text = "Todas", .Width = 42, .Height = 21, .Margin = New Padding(0, 0, 2, 0),
                                        .Font = New Font("Tahoma", 7.5F)}
        Dim btNinguna As New Button With {.Text = "Ning.", .Width = 36, .Height = 21, .Margin = New Padding(0),
                                          .Font = New Font("Tahoma", 7.5F)}
        AddHandler btTodas.Click, Sub() MarcarTodos(clb, True)
        AddHandler btNinguna.Click, Sub() MarcarTodos(clb, False)
        panel.Controls.Add(btTodas)
        panel.Controls.Add(btNinguna)
        Return panel
    End Function

    Private Shared Sub MarcarTodos(clb As CheckedListBox, marcar As Boolean)
        If clb Is Nothing Then Return
        clb.BeginUpdate()
        For i As Integer = 0 To clb.Items.Count - 1
            clb.SetItemChecked(i, marcar)
        Next
        clb.EndUpdate()
    End Sub

    Private Shared Function CrearMetricaLabel(tam As Single, estilo As FontStyle) As Label
        Return New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                               .Font = New Font("Tahoma", tam, estilo), .Text = "—", .AutoEllipsis = True}
    End Function

    Private Shared Function CrearBloqueMetricas(pares() As Tuple(Of String, Label)) As TableLayoutPanel
        ' Each row gets an equal share of the height, 50 percent each for the usual two pairs; the
        ' caption goes in column 0 and the value label in column 1.
        Dim filas As Integer = Math.Max(1, pares.Length)
        Dim tabla As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = filas,
                                                .Padding = New Padding(0, 0, 4, 0)}
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 46.0F))
        tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 54.0F))
        For i As Integer = 0 To filas - 1
            ' Each RowStyle gets 100 divided by the row count, so the rows always add up to the
            ' full height.
            tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F / filas))
            tabla.Controls.Add(New Label With {.Text = pares(i).Item1, .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
                                               .Font = New Font("Tahoma", 8.25F, FontStyle.Regular),
                                               .ForeColor = Color.FromArgb(60, 60, 60)}, 0, i)
            tabla.Controls.Add(pares(i).Item2, 1, i)
        Next
        Return tabla
    End Function

    Private Shared Sub PintarBarraProgreso(contenedor As Panel, pct As Integer, color As Color)
        If contenedor Is Nothing Then Return
        ' Earlier bar panels are removed through Funciones.LimpiarYLiberarControles before a new
        ' one is added, so repeated queries do not stack bars.
        Funciones.LimpiarYLiberarControles(contenedor)
        ' The percentage is clamped to 0..100, and the bar fills that share of the inner width
        ' inside a one-pixel border: in a panel 202 pixels wide, 50 percent gives 100 pixels, and
        ' 0 percent still draws 1 pixel.
        pct = Math.Max(0, Math.Min(100, pct))
        Dim barra As New Panel With {.Height = Math.Max(1, contenedor.ClientSize.Height - 2),
                                     .Width = Math.Max(1, CInt((contenedor.ClientSize.Width - 2) * pct / 100.0)),
                                     .BackColor = color, .Location = New Point(1, 1)}
        contenedor.Controls.Add(barra)
    End Sub

#End Region

    '————————————————————————————————————————————————————————————————————————————————————————————————————
    ' Buscador con cuadro de texto y lista de resultados
    '————————————————————————————————————————————————————————————————————————————————————————————————————

    Private NotInheritable Class BuscadorLista
        ''' <summary>
        ''' Single-choice search box: typing filters the catalog codes into the list, Enter or
        ''' double-click confirms the highlighted item into Seleccion, and Escape or the × button
        ''' clears it. SeleccionCambiada is raised only when a confirm picks a different id or a
        ''' clear removes an existing choice.
        ''' </summary>
        Public ReadOnly Contenedor As GroupBox
        Public Property Seleccion As ControlMaterialesConsultas.ItemFiltro
        Public Event SeleccionCambiada As EventHandler

        Private ReadOnly _tb As TextBox
        Private ReadOnly _lbx As ListBox
        Private ReadOnly _placeholder As String
        Private _catalogo As List(Of ControlMaterialesConsultas.ItemFiltro)
        ''' <summary>
        ''' Set around every text change made by code, so OnTextoCambiado does not treat the
        ''' placeholder or a confirmed code as typing.
        ''' </summary>
        Private _suprimirTexto As Boolean
        ''' <summary>
        ''' The list shows at most this many matches.
        ''' </summary>
        Private Const MaxItemsLista As Integer = 400

        Public Sub New(titulo As String, placeholder As String)
            _placeholder = placeholder
            _catalogo = New List(Of ControlMaterialesConsultas.ItemFiltro)
            _tb = New TextBox With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8.25F), .Margin = New Padding(0, 1, 2, 2),
                                    .ForeColor = Color.Gray, .Text = placeholder}
            AddHandler _tb.TextChanged, AddressOf OnTextoCambiado
            AddHandler _tb.Enter, AddressOf OnEntrarEnCuadro
            AddHandler _tb.KeyDown, AddressOf OnTeclaCuadro
            _lbx = New ListBox With {.Dock = DockStyle.Fill, .Font = New Font("Tahoma", 8.0F),
                                     .BorderStyle = BorderStyle.FixedSingle, .IntegralHeight = False}
            AddHandler _lbx.DoubleClick, AddressOf OnConfirmarDesdeLista
            AddHandler _lbx.KeyDown, AddressOf OnTeclaLista
            Dim btQuitar As New Button With {.Text = "×", .Width = 22, .Height = 21,
                                             .Font = New Font("Tahoma", 8.25F, FontStyle.Bold), .Margin = New Padding(0, 1, 0, 2)}
            ' × clears the box and notifies, so removing the filter starts a new query in the
            ' form.
            AddHandler btQuitar.Click, Sub() Limpiar(True)
            Dim tabla As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2,
                                                    .Padding = New Padding(0), .Margin = New Padding(0)}
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            tabla.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 24.0F))
            tabla.RowStyles.Add(New RowStyle(SizeType.Absolute, 25.0F))
            tabla.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            tabla.Controls.Add(_tb, 0, 0)
            tabla.Controls.Add(btQuitar, 1, 0)
            tabla.Controls.Add(_lbx, 0, 1)
            tabla.SetColumnSpan(_lbx, 2)
            Contenedor = New GroupBox With {.Text = titulo, .Dock = DockStyle.Fill, .Padding = New Padding(4, 2, 4, 4),
                                            .Margin = New Padding(1, 0, 1, 0), .Font = New Font("Tahoma", 8.0F)}
            Contenedor.Controls.Add(tabla)
            Dim ayuda As New ToolTip
            ayuda.SetToolTip(btQuitar, "Quitar el filtro (todos)")
        End Sub

        Public Sub Cargar(catalogo As List(Of ControlMaterialesConsultas.ItemFiltro))
            ' Replacing the catalog clears the choice without notifying, so loading never starts a
            ' query; Nothing is treated as an empty catalog.
            _catalogo = If(catalogo, New List(Of ControlMaterialesConsultas.ItemFiltro))
            Limpiar(False)
        End Sub

        Public Function AnchoContenido() As Integer
            ' The widest code in the list font, plus the scrollbar, fixed padding and the 24-pixel
            ' column of the × button.
            Return SelectorLista.AnchoTextos(_catalogo.Select(Function(x) x.Cod), _lbx.Font) _
                   + SystemInformation.VerticalScrollBarWidth + 6 + 12 + 24
        End Function

        Public Sub Limpiar(notificar As Boolean)
            ' habia records whether there was a choice, so clearing an empty box raises nothing.
            Dim habia As Boolean = Seleccion IsNot Nothing
            Seleccion = Nothing
            _suprimirTexto = True
            ' The placeholder is real gray text in the box, written while _suprimirTexto is set so
            ' it does not filter the list.
            _tb.ForeColor = Color.Gray
            _tb.Text = _placeholder
            _suprimirTexto = False
            Rellenar(_catalogo)
            If notificar AndAlso habia Then
                RaiseEvent SeleccionCambiada(Me, EventArgs.Empty)
            End If
        End Sub

        Private Sub OnEntrarEnCuadro(sender As Object, e As EventArgs)
            ' With a choice or typed text present, the box selects everything so typing replaces
            ' it; only the placeholder is cleared, and the text turns black for the user's input.
            If Seleccion IsNot Nothing OrElse Not EsPlaceholder() Then
                _tb.SelectAll()
                Return
            End If
            _suprimirTexto = True
            _tb.Text = ""
            _tb.ForeColor = Color.Black
            _suprimirTexto = False
        End Sub

        Private Function EsPlaceholder() As Boolean
            Return String.Equals(_tb.Text, _placeholder, StringComparison.Ordinal)
        End Function

        ' Filtra el catálogo: cada palabra escrita debe aparecer en el código.
        Private Sub OnTextoCambiado(sender As Object, e As EventArgs)
            If _suprimirTexto Then Return
            _tb.ForeColor = Color.Black
            Dim texto As String = _tb.Text.Trim()
            ' Editing the text away from the chosen code drops the choice without raising
            ' SeleccionCambiada, so the form keeps its previous results until another query runs.
            If Seleccion IsNot Nothing AndAlso Not String.Equals(texto, Seleccion.Cod, StringComparison.Ordinal) Then
                Seleccion = Nothing
            End If
            If texto = "" Then
                Rellenar(_catalogo)
                Return
            End If
            ' Every word must appear in the code, in any order and regardless of case: "12 b"
            ' matches "B-012" but not "B-013".
            Dim palabras() As String = texto.ToUpperInvariant().Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim consulta As IEnumerable(Of ControlMaterialesConsultas.ItemFiltro) = _catalogo.AsEnumerable()
            For Each palabra As String In palabras
                consulta = consulta.Where(Function(x) x.Cod.ToUpperInvariant().Contains(palabra))
            Next
            Rellenar(consulta.ToList())
        End Sub

        Private Sub Rellenar(items As List(Of ControlMaterialesConsultas.ItemFiltro))
            _lbx.BeginUpdate()
            _lbx.Items.Clear()
            ' Only the first MaxItemsLista matches are listed.
            For Each it In items.Take(MaxItemsLista)
                _lbx.Items.Add(it)
            Next
            _lbx.EndUpdate()
            ' The first match is highlighted so Enter in the text box confirms it at once.
            If _lbx.Items.Count > 0 Then _lbx.SelectedIndex = 0
        End Sub

        Private Sub OnTeclaCuadro(sender As Object, e As KeyEventArgs)
            Select Case e.KeyCode
                Case Keys.Enter
                    e.SuppressKeyPress = True
                    Confirmar()
                Case Keys.Down
                    e.SuppressKeyPress = True
                    ' Down moves focus into the list only when the list has something to choose.
                    If _lbx.Items.Count > 0 Then _lbx.Focus()
                Case Keys.Escape
                    e.SuppressKeyPress = True
                    Limpiar(True)
            End Select
        End Sub

        Private Sub OnTeclaLista(sender As Object, e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                e.SuppressKeyPress = True
                Confirmar()
            End If
        End Sub

        Private Sub OnConfirmarDesdeLista(sender As Object, e As EventArgs)
            Confirmar()
        End Sub

        Private Sub Confirmar()
            Dim it = TryCast(_lbx.SelectedItem, ControlMaterialesConsultas.ItemFiltro)
            If it Is Nothing Then Return
            ' Confirming the item already chosen does nothing and raises no event.
            If Seleccion IsNot Nothing AndAlso Seleccion.Id = it.Id Then Return
            Seleccion = it
            _suprimirTexto = True
            _tb.ForeColor = Color.Black
            ' The chosen code is written while _suprimirTexto is set, so the list keeps its
            ' matches and the new choice is not dropped by OnTextoCambiado.
            _tb.Text = it.Cod
            _suprimirTexto = False
            RaiseEvent SeleccionCambiada(Me, EventArgs.Empty)
        End Sub
    End Class

End Class
