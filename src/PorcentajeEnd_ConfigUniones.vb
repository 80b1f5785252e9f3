' A joints configuration form that builds its own interface at Load time rather than in the
' constructor, which is why nearly every member checks its controls for Nothing. Load sets the
' window properties, creates the Funciones helper from the caller's context fields, builds the UI
' and attaches the copy/paste context menu. It then queues the catalog loading and the first query
' through BeginInvoke. A generic motive combo, whose first entry is a placeholder with id 0, must
' hold a real motive before creating joints, and it can be applied in bulk to the grid's selected
' joints, after which the grid is queried again. The remaining fields hold the controls, catalogs,
' filters, copy buffer, undo state and per-tab caches the form works with.
Imports System.Text.RegularExpressions

Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits Form

    ''' <summary>
    ''' The caller must set these context fields before the form loads, because Load passes _asunto,
    ''' _auth_id and _id_cliente to the Funciones constructor. _auth_id is also sent with each bulk
    ''' motive assignment.
    ''' </summary>
    Public _asunto As Integer
    Public _auth_id As String
    Public _id_cliente As Integer
    Public _permisos As ArrayList
    Public formllamador As Form

    ''' <summary>
    ''' Read only once, in Load, after ConstruirUi has run, so it has to be set before the form is
    ''' shown. The first query runs afterwards through BeginInvoke, so it already sees the filter.
    ''' </summary>
    Public Property FiltroIncompletosInicial As Boolean

    ''' <summary>
    ''' The constructor does no work, so every control field stays Nothing until the Load handler
    ''' builds the UI.
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property CodUnionBuscador As String
        Get
            ' Before the UI exists tbUnion is Nothing, so an empty string is passed to the parser
            ' instead of failing.
            Return PorcentajeEndConfigUnionesConsultas.CodUnionDesdeTextoBuscador(If(tbUnion Is Nothing, "", tbUnion.Text))
        End Get
    End Property

    ''' <summary>
    ''' If the checkbox has not been built yet, the query still runs, but without the
    ''' incomplete-only filter.
    ''' </summary>
    Public Sub AplicarFiltroIncompletosYConsultar()
        If chkIncompletos IsNot Nothing Then
            chkIncompletos.Checked = True
        End If
        Consultar()
    End Sub

    Private Sub PorcentajeEnd_ConfigUniones_Load(sender As Object, e As EventArgs) Handles Me.Load
        Name = "PorcentajeEnd_ConfigUniones"
        Text = "Configuración uniones"
        ShowInTaskbar = True
        MinimizeBox = True
        MaximizeBox = True
        WindowState = FormWindowState.Maximized

        ' This must come before ConstruirUi and the catalog loaders, which return early while
        ' _funcionesUi is Nothing.
        _funcionesUi = New Funciones(_asunto, _auth_id, _id_cliente)
        ConstruirUi()

        ' The checkbox can only exist once ConstruirUi has run, so the initial filter is applied
        ' after it.
        If FiltroIncompletosInicial AndAlso chkIncompletos IsNot Nothing Then
            chkIncompletos.Checked = True
        End If

        ' Copiar / pegar unión (menú contextual).
        Try
            ' A failure while attaching the copy/paste menu is swallowed, so the form still opens
            ' without that menu.
            DataGridViewMenuCopiar.AdjuntarEnContenedor(Me)
            AsegurarMenuCopiarPegarUnion()
        Catch
        End Try

        ' Queued on the message loop, so Load returns and the window appears before the catalog
        ' loads and the first query run.
        Me.BeginInvoke(New MethodInvoker(AddressOf IniciarCatalogosYConsulta))
    End Sub

    Private Sub IniciarCatalogosYConsulta()
        ' All catalogs are loaded before Consultar, so the query and the editor already have their
        ' lists filled.
        CargarCatalogoIso()
        CargarCatalogoMotivoNuevaUnion()
        AsegurarCatalogosEditor()
        AsegurarCatalogosElementos()
        Consultar()
    End Sub

    Private Sub CargarCatalogoMotivoNuevaUnion()
        If cboMotivoNuevaUnion Is Nothing OrElse _funcionesUi Is Nothing Then Return
        Dim items As List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) =
            PorcentajeEndConfigUnionesPersistencia.CargarCatalogoMotivoNuevaUnion(_funcionesUi)
        Dim lista As New List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat) From {
            New PorcentajeEndConfigUnionesPersistencia.ItemCat With {.Id = 0, .Cod = "(todos)"}
        }
        If items IsNot Nothing Then lista.AddRange(items)
        cboMotivoNuevaUnion.BeginUpdate()
        Try
            ' The DataSource is cleared first and then reassigned after setting DisplayMember and
            ' ValueMember, so the binding is rebuilt with those members in place.
            cboMotivoNuevaUnion.DataSource = Nothing
            cboMotivoNuevaUnion.DisplayMember = NameOf(PorcentajeEndConfigUnionesPersistencia.ItemCat.Cod)
            cboMotivoNuevaUnion.ValueMember = NameOf(PorcentajeEndConfigUnionesPersistencia.ItemCat.Id)
            cboMotivoNuevaUnion.DataSource = lista
            ' Selects the placeholder, so a fresh load always starts with motive id 0 and creation
            ' stays blocked until the user chooses one.
            If cboMotivoNuevaUnion.Items.Count > 0 Then cboMotivoNuevaUnion.SelectedIndex = 0
        Finally
            cboMotivoNuevaUnion.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 when nothing is selected, for the placeholder, or when the value is not an
    ''' integer. For example, a string "7" gives 7 and "abc" gives 0.
    ''' </summary>
    Private Function IdMotivoNuevaUnionSeleccionado() As Integer
        If cboMotivoNuevaUnion Is Nothing OrElse cboMotivoNuevaUnion.SelectedValue Is Nothing Then Return 0
        If TypeOf cboMotivoNuevaUnion.SelectedValue Is Integer Then
            Return CInt(cboMotivoNuevaUnion.SelectedValue)
        End If
        Dim n As Integer
        If Integer.TryParse(Convert.ToString(cboMotivoNuevaUnion.SelectedValue, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) Then
            Return n
        End If
        Return 0
    End Function

    Private Function TextoMotivoDetalle() As String
        If tbMotivoDetalle Is Nothing Then Return ""
        Return tbMotivoDetalle.Text.Trim()
    End Function

    ''' <summary>Valida el motivo genérico obligatorio para altas y devuelve su id; 0 si falta.</summary>
    Private Function ExigirMotivoNuevaUnionParaAlta() As Integer
        ' Callers treat the 0 return as a cancel. The message box and the focus move are the only
        ' feedback the user gets.
        Dim idMot As Integer = IdMotivoNuevaUnionSeleccionado()
        If idMot <= 0 Then
            MessageBox.Show(Me, "Seleccione un motivo genérico de nueva unión (panel Motivo) antes de crear, insertar o reemplazar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            If cboMotivoNuevaUnion IsNot Nothing Then cboMotivoNuevaUnion.Focus()
            Return 0
        End If
        Return idMot
    End Function

    ''' <summary>
    ''' A non-empty detail text overrides the context. For example, an empty detail with context "
    ''' Reemplazo " gives "Reemplazo", and a Nothing context gives "".
    ''' </summary>
    Private Function MotivoTextoParaAlta(contexto As String) As String
        Dim det As String = TextoMotivoDetalle()
        If det.Length > 0 Then Return det
        Return (If(contexto, "")).Trim()
    End Function

    ''' <summary>
    ''' Returns an empty list when the grid or its id_union column is missing. Otherwise it returns
    ''' distinct positive ids in row order.
    ''' </summary>
    Private Function IdsUnionesSeleccionadasGrid() As List(Of Integer)
        Dim ids As New List(Of Integer)
        If dgv Is Nothing OrElse Not dgv.Columns.Contains("id_union") Then Return ids
        Dim rows As IEnumerable(Of DataGridViewRow) =
            If(dgv.SelectedRows IsNot Nothing AndAlso dgv.SelectedRows.Count > 0,
               dgv.SelectedRows.Cast(Of DataGridViewRow)(),
               Enumerable.Empty(Of DataGridViewRow)())
        ' Una sola fila marcada (CurrentCell) a veces no aparece en SelectedRows.
        If Not rows.Any() AndAlso dgv.CurrentRow IsNot Nothing AndAlso Not dgv.CurrentRow.IsNewRow Then
            rows = New DataGridViewRow() {dgv.CurrentRow}
        End If
        For Each r As DataGridViewRow In rows
            If r Is Nothing OrElse r.IsNewRow Then Continue For
            Dim v As Object = r.Cells("id_union").Value
            Dim idU As Integer
            ' Nothing, DBNull, non-numeric values, values of 0 or less, and repeated ids are
            ' skipped. For example, rows holding 5, 5, DBNull and 9 give {5, 9}.
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso
               Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idU) AndAlso idU > 0 AndAlso
               Not ids.Contains(idU) Then
                ids.Add(idU)
            End If
        Next
        Return ids
    End Function

    Private Sub OnAplicarMotivoNuevaUnion(sender As Object, e As EventArgs)
        ' The checks run in a fixed order: a real motive, then at least one joint, then the user's
        ' confirmation. Any of them ends the action without writing anything.
        Dim idMot As Integer = IdMotivoNuevaUnionSeleccionado()
        If idMot <= 0 Then
            MessageBox.Show(Me, "Seleccione un motivo genérico (no «(todos)»).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim ids As List(Of Integer) = IdsUnionesSeleccionadasGrid()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Seleccione una o más uniones en el grid.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If MessageBox.Show(Me, "¿Asignar el motivo a " & ids.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " unión(es) seleccionada(s)?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        Try
            ' The message reports the count returned by persistence, not ids.Count. The optional
            ' detail text is sent along with the motive id.
            Dim n As Integer = PorcentajeEndConfigUnionesPersistencia.AsignarMotivoNuevaUnion(_funcionesUi, _auth_id, ids, idMot, TextoMotivoDetalle())
            MessageBox.Show(Me, "Motivo aplicado a " & n.ToString(Globalization.CultureInfo.InvariantCulture) & " unión(es).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' The grid is queried again only after a successful assignment. On an exception the
            ' error is shown and the grid keeps its current rows.
            Consultar()
        Catch ex As Exception
            MessageBox.Show(Me, "Error al aplicar motivo: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private lblEstado As Label
    Private rbTodo As RadioButton
    Private rbCampo As RadioButton
    Private rbTaller As RadioButton
    Private chkIncompletos As CheckBox
    Private chkSinOrden As CheckBox
    Private btConsultar As Button
    Private btSubir As Button
    Private btBajar As Button
    Private btAsignarOrden As Button
    Private btMarcarRevisada As Button
    Private lblConteo As Label
    Private lblHintUnion As Label
    Private lblResumenInferior As Label
    Private dgvEliminadas As DataGridView
    Private btRestaurarEliminada As Button
    Private btRefrescarEliminadas As Button
    Private lblEliminadasMeta As Label
    ' Motivo genérico obligatorio para altas (crear / insertar / reemplazar) + detalle opcional.
    Private cboMotivoNuevaUnion As ComboBox
    Private tbMotivoDetalle As TextBox
    Private btAplicarMotivo As Button
    Private dgv As DataGridView

    Private _consultando As Boolean
    Private tbIso As TextBox
    Private lbxIso As ListBox
    Private tbUnion As TextBox
    Private lbxUnion As ListBox
    Private _catalogoIso As New List(Of String)
    Private _catalogoUnion As New List(Of String)

    Private Shared ReadOnly ColorUnionBridada As Color = Color.FromArgb(0, 130, 55)
    Private Shared ReadOnly ColorUnionSoporte As Color = Color.FromArgb(25, 90, 180)
    Private Shared ReadOnly ColorUnionSoldada As Color = Color.FromArgb(30, 30, 30)
    ''' <summary>
    ''' A joint code must start with a letter or digit, followed by letters, digits, hyphen,
    ''' underscore, dot, slash or space. For example, "A-12/3" matches, while "-A" and the empty
    ''' string do not.
    ''' </summary>
    Private Shared ReadOnly PatronCodUnionValido As New Regex("^[0-9A-Za-z][0-9A-Za-z\-_./ ]*$", RegexOptions.Compiled)

    Private _idIsoFiltro As Integer
    Private _idUnionFiltro As Integer
    Private _funcionesUi As Funciones
    Private _suppressBuscadorText As Boolean
    ''' <summary>
    ''' Each form instance creates its own bold font.
    ''' </summary>
    Private ReadOnly _fontUnionNegrita As Font = New Font("Tahoma", 8.25!, FontStyle.Bold)

    ' Edicion (tabla UNIONES)
    Private pnlEditor As Panel
    Private lblEditorTitulo As Label
    Private lblValidacion As Label
    Private cboTipoUnion As ComboBox
    Private cboZona As ComboBox
    Private cboDiametro As ComboBox
    Private cboSchedule As ComboBox
    Private cboRating As ComboBox
    Private cboMaterial As ComboBox
    Private cboEspecificacion As ComboBox
    Private cboUnidadMedida As ComboBox
    Private cboUnionCritica As ComboBox
    Private cboTipoConexion As ComboBox
    Private cboNumPernos As ComboBox
    Private txtPeso As TextBox
    Private txtTieIn As TextBox
    Private chkTipoUnion As CheckBox
    Private chkZona As CheckBox
    Private chkDiametro As CheckBox
    Private chkSchedule As CheckBox
    Private chkRating As CheckBox
    Private chkMaterial As CheckBox
    Private chkEspecificacion As CheckBox
    Private chkUnidadMedida As CheckBox
    Private chkUnionCritica As CheckBox
    Private chkTipoConexion As CheckBox
    Private chkNumPernos As CheckBox
    Private chkPeso As CheckBox
    Private chkTieIn As CheckBox
    Private chkSpool As CheckBox
    Private chkCircuito As CheckBox
    Private _tmrSeleccion As Timer
    Private _idUnionPendiente As Integer
    Private cboSpool As ComboBox
    Private cboCircuito As ComboBox

    ' Pestaña Localización.
    Private tabLocalizacion As TabPage
    Private lblLocalizacionHint As Label
    Private _idIsoEditorLocalizacion As Integer
    Private _catalogoCircuitosCargado As Boolean

    ' Buffer del portapapeles interno (copiar/pegar unión), propio de cada ventana.
    Private _bufferCopiarUnion As PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas
    ''' <summary>
    ''' Tracks separately whether the per-window copy buffer has been filled. The buffer belongs to
    ''' each window, so copying in one window does not affect another.
    ''' </summary>
    Private _hayBufferCopiarUnion As Boolean
    ''' <summary>
    ''' These fixed item names are used for the joint copy/paste menu entries and their separator.
    ''' </summary>
    Private Const NombreMenuCopiarUnion As String = "cfgUniones_copiarUnion"
    Private Const NombreMenuPegarUnion As String = "cfgUniones_pegarUnion"
    Private Const NombreMenuSepUnion As String = "cfgUniones_sepUnion"
    Private btGuardar As Button
    Private btDeshacer As Button
    Private btChecksTodos As Button
    Private btChecksNinguno As Button
    Private btLimpiarCampos As Button
    Private _idUnionEditor As Integer
    Private _cargandoEditor As Boolean
    Private _catalogosCargados As Boolean
    Private _undoCaracteristicas As UndoCaracteristicasAccion
    Private _undoElementosIdUnion As Integer
    Private _undoElementosValores As PorcentajeEndConfigUnionesPersistencia.ValoresElementos
    Private Const EsperaSeleccionMs As Integer = 180

    ' Segundo nivel (cabecera -> detalle): los ELEMENTOS de la union (bloque 1 y 2).
    Private tabsEditor As TabControl
    Private tabCaracteristicas As TabPage
    Private tabElementos As TabPage
    Private cboElem1 As ComboBox
    Private cboDia1 As ComboBox
    Private cboRat1 As ComboBox
    Private cboCol1 As ComboBox
    Private cboElem2 As ComboBox
    Private cboDia2 As ComboBox
    Private cboRat2 As ComboBox
    Private cboCol2 As ComboBox
    Private cboMatBase As ComboBox
    Private selMaterial1 As SelectorMaterialExtremo
    Private selMaterial2 As SelectorMaterialExtremo
    Private txtDescMaterial1 As TextBox
    Private txtDescMaterial2 As TextBox
    Private txtEpGrupo1 As TextBox
    Private txtEpGrupo2 As TextBox
    Private _cargandoElementos As Boolean
    Private _tipElementos As ToolTip
    Private Const MargenFilaMaterial As Integer = 4

    Private _tlpElementos As TableLayoutPanel
    ''' <summary>
    ''' Both start at -1, which is not a valid row index, before any row is assigned to them.
    ''' </summary>
    Private _filaMaterial1 As Integer = -1
    Private _filaMaterial2 As Integer = -1
    Private _candMaterialUnion As List(Of PorcentajeEndConfigUnionesPersistencia.MaterialCandidato)
    Private ReadOnly _candMaterialSpool As New Dictionary(Of String, List(Of PorcentajeEndConfigUnionesPersistencia.MaterialCandidato))
    Private ReadOnly _claveSpoolUnion As New Dictionary(Of Integer, String)
    Private _candMaterialAsunto As List(Of PorcentajeEndConfigUnionesPersistencia.MaterialCandidato)
    Private _origenCandidatos As String = ""
    ''' <summary>
    ''' The bound (1) declares two elements, indexes 0 and 1, one for each end. The origin array
    ''' likewise starts with two empty entries.
    ''' </summary>
    Private ReadOnly _matGuardado(1) As Integer
    Private ReadOnly _origenGuardado As String() = {"", ""}
    Private _elementosCargados As PorcentajeEndConfigUnionesPersistencia.ValoresElementos

    Private lblCascada As Label
    Private btCascada As Button
    Private btPropagar As Button
    Private btNuevaUnion As Button
    Private btInsertarEntre As Button
    Private btReemplazar As Button
    Private btMaterialAuto As Button
    Private _catalogosElementosCargados As Boolean
    Private _ladoCascada As Integer
    Private _extremoCascada As PorcentajeEndConfigUnionesPersistencia.ExtremoElemento

    Private tabProduccion As TabPage
    Private tabAptitud As TabPage
    Private tabCalidad As TabPage
    ''' <summary>
    ''' Because this is a set, each tab page is recorded at most once.
    ''' </summary>
    Private ReadOnly _tabsUnionCargadas As New HashSet(Of TabPage)
    Private lblProdMeta As Label
    Private tlpProdBloques As TableLayoutPanel
    Private _cacheEp As DataRow
    Private _cacheProd As DataRow
    Private _cacheTecEfectiva As String = ""
    Private dgvAptitud As DataGridView
    Private dgvAptitudProcesos As DataGridView
    Private btAptitudRefresh As Button
    Private cboAptitudProceso As ComboBox
    Private lblAptitudMeta As Label
    Private lblTecAuto As Label
    Private lblTecEfectiva As Label
    Private cboTecOverride As ComboBox
    Private btGuardarTec As Button
    Private btLimpiarTec As Button
    Private dgvNotas As DataGridView
    Private txtEpTipoUnion As TextBox
    Private txtEpZona As TextBox
    Private txtEpDiametro As TextBox
    Private txtEpSchedule As TextBox
    Private txtEpMaterial As TextBox
    Private txtEpEspecificacion As TextBox
    Private lblEpCab As Label
    Private btEliminarUnion As Button
    Private btRenombrarUnion As Button

End Class
