' Builds a Windows Forms window for welder qualifications with three tabs and, in this part,
' constructs the first tab in full. That tab has a filterable list of qualifications on top, a
' split area below with a step-by-step assistant on the left and the capabilities panel on the
' right, and a blue guide footer. The constructor stores the subject, auth and client ids and
' creates the Funciones helper before any control is built, because every group box is made
' through that helper. Small factory helpers give labels, text boxes, date pickers, check boxes,
' buttons and grids a shared SolvirelUi style. Every grid made by CrearDgv re-hides its "id_"
' columns after each data binding. Buttons, key presses, grid selection, splitter resizing and tab
' changes are wired to handler methods such as CargarHomologaciones, GuardarCabecera and
' AlTambiarPestaña, which read the controls, dictionaries and flags held in the fields.
Partial Public Class HomologacionSoldadoresForm
    Inherits Form

    ''' <summary>
    ''' Set only in the constructor, where it is also passed to Funciones as text.
    ''' </summary>
    Private ReadOnly _idAsunto As Integer
    ''' <summary>
    ''' Never Nothing after construction: the constructor turns a Nothing argument into "0".
    ''' </summary>
    Private ReadOnly _authId As String
    ''' <summary>
    ''' Never Nothing after construction: the constructor turns a Nothing argument into an empty
    ''' string.
    ''' </summary>
    Private ReadOnly _idCliente As String
    Private ReadOnly _funciones As Funciones

    Private tabMain As TabControl
    Private dgvHomolog As DataGridView
    Private dgvCapacidades As DataGridView
    Private txtFiltroHomolog As TextBox
    Private chkSoloVigentes As CheckBox
    ''' <summary>
    ''' These four text boxes are created hidden and zero-sized in CrearTabMantenimiento and placed
    ''' in an invisible panel. The last three send LostFocus to WpsIdLostFocus,
    ''' WpsProcedimientoLostFocus and WpsPortugalLostFocus.
    ''' </summary>
    Private txtCodEmpleadoCab As TextBox
    Private txtIdWpsCab As TextBox
    Private txtWpsCab As TextBox
    Private txtWpsPortugalCab As TextBox
    Private _syncWpsEnCurso As Boolean
    Private dtpFHomolog As DateTimePicker
    Private dtpFCaducidad As DateTimePicker
    Private chkIsVigenteCab As CheckBox
    Private lblCabeceraId As Label
    Private lblInfoEmpleado As Label
    Private lblPieHomolog As Label
    Private lblPasoIndicador As Label
    Private lblEstadoWpsHomolog As Label
    Private lblResumenWps As Label
    Private btnPrepararWps As Button
    Private btnGuardarHomolog As Button
    ''' <summary>
    ''' Its Panel1 holds the assistant and its Panel2 the capabilities panel. Both minimum sizes are
    ''' 0, and size changes go to HomologSplit_SizeChanged.
    ''' </summary>
    Private _splitHomolog As SplitContainer
    Private _splitHomologAjustado As Boolean

    ' Consulta rápida
    Private cboConsultaTipo As ComboBox
    Private lblConsultaClave As Label
    Private txtConsultaClave As TextBox
    Private lblConsultaEmpleado As Label
    Private txtConsultaEmpleado As TextBox
    Private lblConsultaFecha As Label
    Private dtpConsultaFecha As DateTimePicker
    Private lblConsultaProceso As Label
    Private cboConsultaProceso As ComboBox
    Private btnConsultar As Button
    Private lblPieConsulta As Label
    Private lblConsultaMsg As Label
    Private pnlConsultaEmp As Panel
    Private pnlConsultaUnion As Panel
    Private pnlConsultaIso As Panel
    Private pnlConsultaProbar As Panel
    Private dgvProbarResult As DataGridView

    Private dgvEmpCap As DataGridView
    Private dgvUnionProcesos As DataGridView
    Private dgvUnionSoldadores As DataGridView

    Private txtIdIsometrico As TextBox
    Private dgvIsoUniones As DataGridView

    Private txtIdWpsCat As TextBox
    Private txtWpsCat As TextBox
    Private txtWpsPortugalCat As TextBox
    Private txtAporteVarilla As TextBox
    Private txtAporteElectrodo As TextBox
    Private txtEsp1Cat As TextBox
    Private txtEsp2Cat As TextBox
    Private chkTodosEspesores As CheckBox
    Private lblPieWpsCat As Label
    Private btnGuardarGenerarWps As Button
    Private btnVolverHomologar As Button

    Private dgvHashWps As DataGridView

    Private _syncWpsCatEnCurso As Boolean

    ' ==============================================================
    ' Pestaña "Nueva homologación soldador" — Asistente (con selectores)
    ' ==============================================================
    Private selSoldadorAsist As SelectorLista
    Private selWpsAsist As SelectorLista
    ''' <summary>
    ''' Integer-keyed text lookups, created empty with the form. ReadOnly only fixes the dictionary
    ''' instance; entries can still be added or removed.
    ''' </summary>
    Private ReadOnly _asistWpsNombre As New Dictionary(Of Integer, String)
    Private ReadOnly _asistWpsPortugal As New Dictionary(Of Integer, String)
    Private ReadOnly _asistEmpDetalle As New Dictionary(Of Integer, String)
    Private _syncAsistenteEnCurso As Boolean

    Private dgvWpsCat As DataGridView

    Private selVarilla As SelectorLista
    Private selElectrodo As SelectorLista
    Private btnGuardarDatosWps As Button
    Private btnCancelarDatosWps As Button

    Private selHashProceso As SelectorLista
    Private selHashEspec As SelectorLista
    Private selHashTipo As SelectorLista
    Private selHashMaterial As SelectorLista
    Private btnHashNuevaInline As Button
    Private btnHashGuardarInline As Button
    Private btnHashCancelarInline As Button
    Private lblEstadoHashDatos As Label
    Private _hashEditando As Boolean
    ''' <summary>
    ''' Nullable, so "no value" (Nothing) is kept apart from 0. All three start as Nothing.
    ''' </summary>
    Private _hashIdEspecOrig As Integer?
    Private _hashIdTipoOrig As Integer?
    Private _hashIdMatOrig As Integer?
    Private _hashProcesoOrig As String

    Private selIsoHash As SelectorLista
    Private selUnionHash As SelectorLista
    Private cboProcDesdeUnion As ComboBox
    Private lblPreviewDesdeUnion As Label
    Private btnCrearDesdeUnion As Button
    Private btnCancelarDesdeUnion As Button

    Private _cargandoUnionesHash As Boolean

    ' ==============================================================
    ' Pestaña "Capacidades" — CRUD inline estilo CRM
    ' ==============================================================
    Private selCapProceso As SelectorLista
    Private selCapTipoAporte As SelectorLista
    Private selCapOrigen As SelectorLista
    Private selCapTipoLimite As SelectorLista
    ''' <summary>
    ''' Text-to-integer lookups compared with OrdinalIgnoreCase, so "Abc" and "ABC" find the same
    ''' entry. A second Add with only a case difference throws, as it counts as a duplicate key.
    ''' </summary>
    Private ReadOnly _capMapProceso As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _capMapTipoAporte As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _capMapOrigen As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _capMapTipoLimite As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private txtCapPNumber As TextBox
    Private txtCapFNumber As TextBox
    Private txtCapEspMin As TextBox
    Private txtCapEspMax As TextBox
    Private txtCapEspExacto As TextBox
    Private txtCapComentario As TextBox
    Private chkCapActiva As CheckBox
    Private btnCapNuevaInline As Button
    Private btnCapGuardarInline As Button
    Private btnCapCancelarInline As Button
    Private btnCapBajaInline As Button
    Private _capIdEditando As Long
    Private _capSyncEnCurso As Boolean
    Private _capCatalogosCargados As Boolean


    ''' <summary>
    ''' The integer subject id reaches Funciones as its decimal string. The two string arguments are
    ''' normalised before use so that later code never sees Nothing from them.
    ''' </summary>
    Public Sub New(ByVal idAsunto As Integer, ByVal authId As String, ByVal idCliente As String)
        _idAsunto = idAsunto
        ' The If operator returns the second operand only when authId is Nothing.
        _authId = If(authId, "0")
        _idCliente = If(idCliente, "")
        ' _funciones must exist before InicializarUi runs, because every group box is built
        ' through _funciones.crear_groupbox_generico; moving this line below the UI build would
        ' fail on the first CrearGroupBoxSolvirel call.
        _funciones = New Funciones(idAsunto.ToString(), _authId, _idCliente)

        ' Runs last, so the three ids and _funciones are already set when the tab builders run.
        InicializarUi()
    End Sub

    ''' <summary>
    ''' Sets a 1280x780 window centred on screen that cannot shrink below 960x600. It then adds the
    ''' three tabs and attaches the Load and tab-change handlers after the controls exist.
    ''' </summary>
    Private Sub InicializarUi()
        Me.Name = "HomologacionSoldadoresForm"
        Me.Text = "Homologación de soldadores"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.Width = 1280
        Me.Height = 780
        Me.MinimumSize = New Size(960, 600)
        Me.BackColor = SolvirelUi.FondoClaro

        tabMain = New TabControl()
        tabMain.Dock = DockStyle.Fill
        tabMain.Font = SolvirelUi.FuenteUi(9.5F, True)
        tabMain.Padding = New Point(14, 6)
        ' Tab order fixes the indexes: homologation is 0, WPS catalogue is 1 and query is 2.
        tabMain.TabPages.Add(CrearTabMantenimiento())
        tabMain.TabPages.Add(CrearTabCatalogoWps())
        tabMain.TabPages.Add(CrearTabConsultar())
        Me.Controls.Add(tabMain)
        AddHandler Me.Load, AddressOf FormLoad
        ' The lambda drops sender and event args, so AlTambiarPestaña is called with no arguments
        ' on every tab switch.
        AddHandler tabMain.SelectedIndexChanged,
            Sub() AlTambiarPestaña()

    End Sub

#Region "Helpers UI"

    ''' <summary>
    ''' A right-aligned caption that fills its layout cell. AutoEllipsis cuts long text with "…"
    ''' instead of wrapping.
    ''' </summary>
    Private Function CrearLabelCampo(ByVal texto As String) As Label
        Dim l As New Label()
        l.Text = texto
        l.Dock = DockStyle.Fill
        l.TextAlign = ContentAlignment.MiddleRight
        l.Font = SolvirelUi.FuenteUi(9.0F, False)
        l.ForeColor = SolvirelUi.TextoMuted
        l.AutoEllipsis = True
        Return l
    End Function

    ' Etiqueta del asistente: alineada a la izquierda y con margen derecho.
    Private Function CrearLabelAsistente(ByVal texto As String) As Label
        Dim l As New Label()
        l.Text = texto
        l.Dock = DockStyle.Fill
        l.TextAlign = ContentAlignment.MiddleLeft
        l.Font = SolvirelUi.FuenteUi(9.0F, False)
        l.ForeColor = SolvirelUi.TextoMuted
        l.AutoEllipsis = True
        l.Margin = New Padding(0, 0, 2, 0)
        Return l
    End Function

    ''' <summary>
    ''' The Name is set so the box can be found through the Name property. A 1-pixel margin keeps
    ''' stacked fields tight inside table cells.
    ''' </summary>
    Private Function CrearTxt(ByVal nombre As String) As TextBox
        Dim t As New TextBox()
        t.Name = nombre
        t.Dock = DockStyle.Fill
        t.Margin = New Padding(1)
        SolvirelUi.EstiloCampo(t)
        Return t
    End Function

    ''' <summary>
    ''' Short format shows the date only, without time.
    ''' </summary>
    Private Function CrearDtp(ByVal nombre As String) As DateTimePicker
        Dim d As New DateTimePicker()
        d.Name = nombre
        d.Dock = DockStyle.Fill
        d.Format = DateTimePickerFormat.Short
        d.Font = SolvirelUi.FuenteUi(9.5F, False)
        d.CalendarForeColor = SolvirelUi.Azul
        Return d
    End Function

    ''' <summary>
    ''' Checked only when activo is exactly 1. For example, 0, 2 or -1 all give an unchecked box.
    ''' </summary>
    Private Function CrearChk(ByVal texto As String, Optional ByVal activo As Integer = 1) As CheckBox
        Dim chk As New CheckBox()
        chk.Text = texto
        chk.Checked = (activo = 1)
        chk.Dock = DockStyle.Fill
        chk.Font = SolvirelUi.FuenteUi(9.0F, False)
        chk.ForeColor = SolvirelUi.Azul
        chk.AutoSize = True
        Return chk
    End Function

    ''' <summary>
    ''' AutoSize lets the width follow the text, while MinimumSize keeps the height at no less than
    ''' 28 pixels even when AutoSize would shrink it.
    ''' </summary>
    Private Function CrearBtn(ByVal texto As String) As Button
        Dim b As New Button()
        b.Text = texto
        b.AutoSize = True
        b.Height = 28
        b.Margin = New Padding(2)
        b.MinimumSize = New Size(0, 28)
        SolvirelUi.EstiloBotonSecundarioCompacto(b)
        Return b
    End Function

    ''' <summary>
    ''' Grids from here are read-only and select one full row at a time. Columns are generated from
    ''' whatever DataTable is bound. Every such grid gets Dgv_DataBindingComplete, which is what
    ''' hides the id columns again after each rebinding.
    ''' </summary>
    Private Function CrearDgv() As DataGridView
        Dim d As New DataGridView()
        d.Dock = DockStyle.Fill
        d.ReadOnly = True
        d.AutoGenerateColumns = True
        d.AllowUserToAddRows = False
        d.AllowUserToDeleteRows = False
        d.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        d.MultiSelect = False
        d.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        SolvirelUi.EstiloGrid(d)
        AddHandler d.DataBindingComplete, AddressOf Dgv_DataBindingComplete
        Return d
    End Function

    ''' <summary>
    ''' The third argument to crear_groupbox_generico is an empty string. SolvirelUi styling is
    ''' applied after Funciones has built the box.
    ''' </summary>
    Private Function CrearGroupBoxSolvirel(ByVal nombre As String, ByVal titulo As String) As GroupBox
        Dim gb As GroupBox = _funciones.crear_groupbox_generico(nombre, titulo, "")
        SolvirelUi.EstiloGroupBox(gb)
        Return gb
    End Function

    ' Pie azul de guía de la página.
    Private Function CrearPieGuia(ByVal texto As String) As Label
        Dim l As New Label()
        l.Dock = DockStyle.Fill
        l.TextAlign = ContentAlignment.MiddleLeft
        l.BackColor = SolvirelUi.Azul
        l.ForeColor = Color.White
        l.Padding = New Padding(10, 0, 10, 0)
        l.Font = SolvirelUi.FuenteUi(9.0F, True)
        l.Text = texto
        Return l
    End Function

    ''' <summary>
    ''' Shared by every grid from CrearDgv. DirectCast throws if sender is not a DataGridView. The
    ''' extra hiding applies only when sender is the very same instance as dgvHomolog.
    ''' </summary>
    Private Sub Dgv_DataBindingComplete(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs)
        Dim dgv As DataGridView = DirectCast(sender, DataGridView)
        OcultarColumnasId(dgv)
        If dgv Is dgvHomolog Then
            OcultarColumnasHomologExtra(dgv)
        End If

    End Sub

    ''' <summary>
    ''' Names are lowercased before comparing, so "F_CREAR" and "f_crear" are both hidden. The
    ''' columns stay bound; only Visible changes.
    ''' </summary>
    Private Sub OcultarColumnasHomologExtra(ByVal dgv As DataGridView)
        If dgv Is Nothing Then Return
        For Each col As DataGridViewColumn In dgv.Columns
            Dim n As String = col.Name.ToLowerInvariant()
            If n = "procedimiento_wps" OrElse n = "f_crear" OrElse n = "num_capacidades_activas" Then
                col.Visible = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only the prefix counts. For example, "ID_EMPLEADO" becomes "id_empleado" and is hidden,
    ''' while "empleado_id" stays visible.
    ''' </summary>
    Private Sub OcultarColumnasId(ByVal dgv As DataGridView)
        If dgv Is Nothing Then
            Return
        End If
        For Each col As DataGridViewColumn In dgv.Columns
            If col.Name.ToLowerInvariant().StartsWith("id_") Then
                col.Visible = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Hides id columns right after binding, even on a grid that lacks the DataBindingComplete
    ''' handler. Running the hide twice does no harm, since it only sets Visible to False.
    ''' </summary>
    Private Sub EnlazarGrid(ByVal dgv As DataGridView, ByVal dt As DataTable)
        dgv.DataSource = dt
        OcultarColumnasId(dgv)
    End Sub

#End Region


#Region "Mantenimiento — homologaciones y capacidades"

    ''' <summary>
    ''' Lays out the tab in three rows: 32% for the list, 68% for the assistant/capabilities split
    ''' and a fixed 28-pixel footer.
    ''' </summary>
    Private Function CrearTabMantenimiento() As TabPage
        Dim tab As New TabPage("Homologar soldador")

        Dim main As New TableLayoutPanel()
        main.Dock = DockStyle.Fill
        main.ColumnCount = 1
        main.RowCount = 3
        main.Padding = New Padding(6)
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 32.0F))
        main.RowStyles.Add(New RowStyle(SizeType.Percent, 68.0F))
        main.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))

        Dim gbHome As GroupBox = CrearGroupBoxSolvirel("gb_homolog_listado", "1) Listado — elija una o pulse Nueva")
        Dim loHome As New TableLayoutPanel()
        loHome.Dock = DockStyle.Fill
        loHome.ColumnCount = 1
        loHome.RowCount = 2
        loHome.Padding = New Padding(2)
        loHome.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        loHome.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

        txtFiltroHomolog = CrearTxt("txtFiltroHomolog")
        chkSoloVigentes = CrearChk("Solo vigentes", 1)
        chkSoloVigentes.Checked = True

        Dim btnRefrescarHom As Button = CrearBtn("Refrescar")
        Dim btnNuevaHom As Button = CrearBtn("Nueva homologación")
        Dim btnBajaHom As Button = CrearBtn("Dar de baja")
        SolvirelUi.EstiloBotonSecundarioCompacto(btnRefrescarHom)
        SolvirelUi.EstiloBotonSecundarioCompacto(btnNuevaHom)
        SolvirelUi.EstiloBotonSecundarioCompacto(btnBajaHom)

        ' Each lambda ignores the event arguments and calls its handler with none.
        AddHandler btnRefrescarHom.Click, Sub() CargarHomologaciones()
        AddHandler btnNuevaHom.Click, Sub() NuevaHomologacion()
        AddHandler btnBajaHom.Click, Sub() DarDeBajaHomologacion()
        AddHandler txtFiltroHomolog.KeyDown,
            Sub(s, ev)
                ' SuppressKeyPress stops Enter from reaching the text box, so Enter only reloads
                ' the list.
                If ev.KeyCode = Keys.Enter Then
                    ev.SuppressKeyPress = True : CargarHomologaciones()
                End If
            End Sub

        ' Six columns: a 48-pixel caption, the filter box, a 110-pixel check box and three
        ' auto-sized buttons. The filter is the only percent column, so its 40% takes all the
        ' width left over.
        Dim loFiltros As New TableLayoutPanel()
        loFiltros.Dock = DockStyle.Fill
        loFiltros.ColumnCount = 6
        loFiltros.RowCount = 1
        loFiltros.Margin = New Padding(0)
        loFiltros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 48.0F))
        loFiltros.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40.0F))
        loFiltros.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110.0F))
        loFiltros.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        loFiltros.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        loFiltros.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))

        loFiltros.Controls.Add(CrearLabelCampo("Filtro"), 0, 0)
        loFiltros.Controls.Add(txtFiltroHomolog, 1, 0)
        loFiltros.Controls.Add(chkSoloVigentes, 2, 0)
        loFiltros.Controls.Add(btnRefrescarHom, 3, 0)
        loFiltros.Controls.Add(btnNuevaHom, 4, 0)
        loFiltros.Controls.Add(btnBajaHom, 5, 0)

        dgvHomolog = CrearDgv()
        ' Any change of selected row goes to HomologSelectionChanged.
        AddHandler dgvHomolog.SelectionChanged, AddressOf HomologSelectionChanged

        loHome.Controls.Add(loFiltros, 0, 0)
        loHome.Controls.Add(dgvHomolog, 0, 1)
        gbHome.Controls.Add(loHome)
        main.Controls.Add(gbHome, 0, 0)

        _splitHomolog = New SplitContainer()
        _splitHomolog.Dock = DockStyle.Fill
        ' Vertical orientation places Panel1 left and Panel2 right. Minimum sizes of 0 let the
        ' splitter reach either edge.
        _splitHomolog.Orientation = Orientation.Vertical
        _splitHomolog.Panel1MinSize = 0
        _splitHomolog.Panel2MinSize = 0
        AddHandler _splitHomolog.SizeChanged, AddressOf HomologSplit_SizeChanged

        ' --- Columna izquierda: Asistente (soldador + WPS + fechas + botones)
        Dim gbAsist As GroupBox = CrearGroupBoxSolvirel("gb_homolog_asistente", "2) Asistente")
        ' The fixed rows add up to 576 pixels, plus 12 pixels of padding. When the group box is
        ' shorter than that, AutoScroll adds a scroll bar instead of squeezing rows.
        Dim loAsist As New TableLayoutPanel()
        loAsist.Dock = DockStyle.Fill
        loAsist.ColumnCount = 1
        loAsist.RowCount = 12
        loAsist.Padding = New Padding(6)
        loAsist.AutoScroll = True
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 24.0F)) ' 0 cabecera homolog
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 18.0F)) ' 1 paso A indicador
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 150.0F)) ' 2 soldador
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F)) ' 3 info empleado
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 150.0F)) ' 4 WPS
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 40.0F)) ' 5 resumen + estado WPS
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F)) ' 6 preparar WPS
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F)) ' 7 fecha homol (una línea)
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 30.0F)) ' 8 fecha caduc + vigente (misma línea)
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 42.0F)) ' 9 guardar homolog
        loAsist.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F)) ' 10 regenerar capacidades
        loAsist.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F)) ' 11 resto

        lblCabeceraId = New Label()
        ' Initial header text, shown until another qualification is loaded.
        lblCabeceraId.Text = "Homologación: (nueva)"
        lblCabeceraId.Dock = DockStyle.Fill
        lblCabeceraId.TextAlign = ContentAlignment.MiddleLeft
        lblCabeceraId.Font = SolvirelUi.FuenteUi(10.0F, True)
        lblCabeceraId.ForeColor = SolvirelUi.Azul
        lblCabeceraId.AutoEllipsis = True

        lblPasoIndicador = New Label()
        lblPasoIndicador.Text = "Paso A · Soldador"
        lblPasoIndicador.Dock = DockStyle.Fill
        lblPasoIndicador.TextAlign = ContentAlignment.MiddleLeft
        lblPasoIndicador.Font = SolvirelUi.FuenteUi(8.5F, True)
        lblPasoIndicador.ForeColor = SolvirelUi.TextoMuted

        loAsist.Controls.Add(lblCabeceraId, 0, 0)
        loAsist.Controls.Add(lblPasoIndicador, 0, 1)

        ' IDs ocultos
        txtCodEmpleadoCab = CrearTxt("txtCodEmpleadoCab")
        txtIdWpsCab = CrearTxt("txtIdWpsCab")
        txtWpsCab = CrearTxt("txtWpsCab")
        txtWpsPortugalCab = CrearTxt("txtWpsPortugalCab")
        ' Zero size, hidden and TabStop False, so the user can neither see them nor tab into them.
        For Each cb As TextBox In New TextBox() {txtCodEmpleadoCab, txtIdWpsCab, txtWpsCab, txtWpsPortugalCab}
            cb.Visible = False
            cb.Width = 0 : cb.Height = 0 : cb.TabStop = False
        Next
        AddHandler txtIdWpsCab.LostFocus, AddressOf WpsIdLostFocus
        AddHandler txtWpsCab.LostFocus, AddressOf WpsProcedimientoLostFocus
        AddHandler txtWpsPortugalCab.LostFocus, AddressOf WpsPortugalLostFocus

        ' Selectores de soldador (fila 2) y WPS (fila 4).
        CrearSelectoresAsistente(loAsist, 2, 4)

        lblInfoEmpleado = New Label()
        lblInfoEmpleado.Dock = DockStyle.Fill
        lblInfoEmpleado.TextAlign = ContentAlignment.TopLeft
        lblInfoEmpleado.Font = SolvirelUi.FuenteUi(8.5F, False)
        lblInfoEmpleado.ForeColor = SolvirelUi.TextoMuted
        lblInfoEmpleado.AutoEllipsis = True
        lblInfoEmpleado.Text = "Escriba parte del nombre o código del soldador."
        loAsist.Controls.Add(lblInfoEmpleado, 0, 3)

        ' Resumen y estado del WPS seleccionado (fila 5).
        lblResumenWps = New Label()
        ' Docked to the top with a fixed 16-pixel height. The status label below fills the rest of
        ' the 40-pixel row.
        lblResumenWps.Dock = DockStyle.Top
        lblResumenWps.Height = 16
        lblResumenWps.TextAlign = ContentAlignment.MiddleLeft
        lblResumenWps.Font = SolvirelUi.FuenteUi(8.5F, True)
        lblResumenWps.AutoEllipsis = True
        lblResumenWps.Text = "Ningún WPS seleccionado."

        lblEstadoWpsHomolog = New Label()
        lblEstadoWpsHomolog.Dock = DockStyle.Fill
        lblEstadoWpsHomolog.TextAlign = ContentAlignment.TopLeft
        lblEstadoWpsHomolog.ForeColor = SolvirelUi.TextoMuted
        lblEstadoWpsHomolog.AutoEllipsis = True
        lblEstadoWpsHomolog.Text = ""

        Dim panelInfoWps As New Panel()
        panelInfoWps.Dock = DockStyle.Fill
        panelInfoWps.Margin = New Padding(0)
        ' Docking runs in reverse order of addition. lblResumenWps is added last, so it claims the
        ' top strip first, and lblEstadoWpsHomolog fills what remains.
        panelInfoWps.Controls.Add(lblEstadoWpsHomolog)
        panelInfoWps.Controls.Add(lblResumenWps)
        loAsist.Controls.Add(panelInfoWps, 0, 5)

        ' Botón "Preparar este WPS…" (fila 6).
        btnPrepararWps = CrearBtn("Preparar este WPS…")
        SolvirelUi.EstiloBotonSecundarioCompacto(btnPrepararWps)
        btnPrepararWps.Dock = DockStyle.Fill
        ' Starts hidden. Clicking it calls IrAPrepararWpsSeleccionado.
        btnPrepararWps.Visible = False
        AddHandler btnPrepararWps.Click, Sub() IrAPrepararWpsSeleccionado()
        loAsist.Controls.Add(btnPrepararWps, 0, 6)

        dtpFHomolog = CrearDtp("dtpFHomolog")
        dtpFHomolog.Dock = DockStyle.Fill
        dtpFCaducidad = CrearDtp("dtpFCaducidad")
        ' The expiry picker is disabled and always follows the qualification date plus three
        ' years. AddYears keeps the day and month, but a leap-day start gives the last day of
        ' February.
        dtpFCaducidad.ShowCheckBox = False : dtpFCaducidad.Enabled = False
        dtpFCaducidad.Dock = DockStyle.Fill
        ' Set once here, because the ValueChanged handler below fires only on later changes.
        dtpFCaducidad.Value = dtpFHomolog.Value.AddYears(3)
        AddHandler dtpFHomolog.ValueChanged, Sub() dtpFCaducidad.Value = dtpFHomolog.Value.AddYears(3)

        ' Shown checked and disabled, so the user cannot toggle the vigente state from this box.
        chkIsVigenteCab = CrearChk("Vigente", 0)
        chkIsVigenteCab.Checked = True
        chkIsVigenteCab.Enabled = False
        chkIsVigenteCab.Dock = DockStyle.Fill

        ' F.homol en su propia línea.
        Dim loFHomol As New TableLayoutPanel()
        loFHomol.Dock = DockStyle.Fill
        loFHomol.ColumnCount = 2
        loFHomol.RowCount = 1
        loFHomol.Margin = New Padding(0)
        ' The same 58-pixel caption width is used in loFCad, so the two date pickers line up
        ' vertically.
        loFHomol.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58.0F))
        loFHomol.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        loFHomol.Controls.Add(CrearLabelAsistente("F.homol"), 0, 0)
        loFHomol.Controls.Add(dtpFHomolog, 1, 0)
        loAsist.Controls.Add(loFHomol, 0, 7)

        ' F.cad y vigente quedan juntos en la siguiente línea
        Dim loFCad As New TableLayoutPanel()
        loFCad.Dock = DockStyle.Fill
        loFCad.ColumnCount = 3
        loFCad.RowCount = 1
        loFCad.Margin = New Padding(0)
        loFCad.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 58.0F))
        loFCad.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
        ' A fixed 70-pixel column holds the Vigente check box beside the expiry date.
        loFCad.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70.0F))
        loFCad.Controls.Add(CrearLabelAsistente("F.cad"), 0, 0)
        loFCad.Controls.Add(dtpFCaducidad, 1, 0)
        loFCad.Controls.Add(chkIsVigenteCab, 2, 0)
        loAsist.Controls.Add(loFCad, 0, 8)

        btnGuardarHomolog = CrearBtn("Guardar homologación")
        ' Primary style marks saving as the main action of the assistant. The click calls
        ' GuardarCabecera with no arguments.
        SolvirelUi.EstiloBotonPrimarioCompacto(btnGuardarHomolog)
        btnGuardarHomolog.Dock = DockStyle.Fill
        btnGuardarHomolog.Height = 36
        AddHandler btnGuardarHomolog.Click, Sub() GuardarCabecera()
        loAsist.Controls.Add(btnGuardarHomolog, 0, 9)

        ' Botón "Regenerar capacidades" debajo del guardar.
        Dim btnRegenCap As Button = CrearBtn("Regenerar capacidades")
        SolvirelUi.EstiloBotonSecundarioCompacto(btnRegenCap)
        btnRegenCap.Dock = DockStyle.Fill
        ' The click calls RegenerarCapacidades with no arguments.
        AddHandler btnRegenCap.Click, Sub() RegenerarCapacidades()
        loAsist.Controls.Add(btnRegenCap, 0, 10)
        ' A hidden zero-size panel in the last (percent) row gives the four hidden id boxes a
        ' parent inside the form.
        Dim contIds As New Panel() : contIds.Visible = False : contIds.Size = New Size(0, 0)
        contIds.Controls.Add(txtCodEmpleadoCab)
        contIds.Controls.Add(txtIdWpsCab)
        contIds.Controls.Add(txtWpsCab)
        contIds.Controls.Add(txtWpsPortugalCab)
        loAsist.Controls.Add(contIds, 0, 11)

        gbAsist.Controls.Add(loAsist)
        _splitHomolog.Panel1.Controls.Add(gbAsist)

        ' The right side of the split gets whatever CrearPanelCapacidades builds.
        _splitHomolog.Panel2.Controls.Add(CrearPanelCapacidades())

        ' Asistente y capacidades abajo; pie de guía al final.
        main.Controls.Add(_splitHomolog, 0, 1)
        ' The footer starts by pointing to step A, searching for the welder.
        lblPieHomolog = CrearPieGuia("Siguiente: busque el soldador (paso A).")
        main.Controls.Add(lblPieHomolog, 0, 2)
        tab.Controls.Add(main)
        Return tab
    End Function


#End Region

End Class
