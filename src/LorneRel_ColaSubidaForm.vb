' Shows one asunto's rows of DodoM_lornerel_cola_subida in a filterable grid and lets the operator
' move them between states. On Load the form synchronizes the queue through
' LorneRelColaSincronizacion and fills the END and creator combos. CargarGridGestion then turns
' the filter controls and the caller's visibility scope into a WHERE clause, fills a DataTable,
' derives conflict columns and rebinds it while keeping the per-column quick-filter text.
' Authorize, unauthorize and authorize-first-N reuse the same ownership filter in their UPDATE
' statements, reload the grid and may offer to start the robot through LorneRel_RobotLauncher. The
' overwrite path validates the selection, writes a snapshot row plus a state change in one
' transaction, and offers a separate robot pass; the parsed numeric user id, the permission flags
' fixed in the constructor and the tracked creator id feed nearly every query builder.
Imports System.Text.RegularExpressions
Imports MySqlConnector

''' <summary>
''' UI operador: gestiona la cola LorneRel DodoM_lornerel_cola_subida (lectura, autorizar PENDIENTE -&gt; AUTORIZADO).
''' AUTORIZADO es el contrato con el robot tecnico: si hay sesion viva sube a LorneRel, si no espera en MySQL
''' hasta el siguiente lanzamiento. Al autorizar se ofrece lanzar el LorneRelRobot (y el 15 min, si lo activan, lo cubre en
''' silencio). A planta/calidad se le promete el proceso, no el momento: el operador solo gestiona la cola.
''' </summary>
Public Class LorneRel_ColaSubidaForm

    Private ReadOnly _idAsunto As Integer
    ''' <summary>
    ''' Raw user id as received, with Nothing turned into an empty string. It is echoed in messages
    ''' as e_autorizar=…, handed to the credentials and task dialogs, and embedded in the title for
    ''' the ordinary-user scope text.
    ''' </summary>
    Private ReadOnly _authId As String
    ''' <summary>
    ''' Numeric form of _authId. When parsing fails, TryParse leaves 0. That makes the 15-minute
    ''' preference methods return early and makes the authorize updates store NULL in e_autorizar
    ''' instead of an id.
    ''' </summary>
    Private ReadOnly _authIdInt As Integer
    ''' <summary>
    ''' Permission flags resolved once in the constructor. They decide whether the overwrite and
    ''' END100 buttons are created at all, and both click handlers check them again before acting.
    ''' </summary>
    Private ReadOnly _puedeSobrescribir As Boolean
    Private ReadOnly _puedeLanzarNde100 As Boolean
    ''' <summary>
    ''' Read once from LorneRel_Credenciales for the numeric id. It widens the ownership filter to
    ''' every RI creator, but only for users other than the hard-coded special employee, whose check
    ''' comes first in every branch that reads this flag.
    ''' </summary>
    Private ReadOnly _veTodaCola As Boolean

    ''' <summary>
    ''' Permission slugs looked up in the permisos list by PermissionGuard.TienePermiso. They are
    ''' declared Friend, so the rest of the assembly can see them.
    ''' </summary>
    Friend Const SlugPermisoSobrescribir As String = "acceso_lornerel_sobrescribir_informe"
    Friend Const SlugPermisoLanzarNde100 As String = "acceso_lornerel_lanzar_nde100"

    ''' <summary>
    ''' Lifetime of an overwrite authorization, in hours. The same value goes to the confirmation
    ''' dialog, into DATE_ADD for f_caducidad on the snapshot row, and into the follow-up message.
    ''' </summary>
    Private Const HorasValidezSobrescritura As Integer = 48

    ''' <summary>
    ''' Convenience overload that passes Nothing as the permission list, so both permission-gated
    ''' buttons depend on what PermissionGuard.TienePermiso answers for Nothing.
    ''' </summary>
    Public Sub New(idAsunto As Integer, authId As String)
        Me.New(idAsunto, authId, Nothing)
    End Sub

    Public Sub New(idAsunto As Integer, authId As String, permisos As ArrayList)
        _idAsunto = idAsunto
        _authId = If(authId, "")
        ' The id must be parsed before the next lines because _veTodaCola is derived from it.
        ' InicializarUi must run last because ConstruirPanelGestion reads the permission flags and
        ' the numeric id to decide which controls exist.
        Integer.TryParse(_authId, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, _authIdInt)
        _veTodaCola = LorneRel_Credenciales.EmpleadoVeTodaColaLorneRel(_authIdInt)
        _puedeSobrescribir = PermissionGuard.TienePermiso(permisos, SlugPermisoSobrescribir)
        _puedeLanzarNde100 = PermissionGuard.TienePermiso(permisos, SlugPermisoLanzarNde100)
        InicializarUi()
    End Sub

    ''' <summary>
    ''' Sets the window size and title and builds the whole control tree. The sync, combo fills and
    ''' first grid load are left to the Load handler attached at the end.
    ''' </summary>
    Private Sub InicializarUi()
        Text = "Cola LorneRel · asunto " & _idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.Sizable
        MinimizeBox = True
        MaximizeBox = True
        ShowInTaskbar = True
        Width = 1280
        Height = 720
        MinimumSize = New Size(980, 580)

        Dim ctrl As Control = ConstruirPanelGestion()
        Controls.Add(ctrl)

        AddHandler Load, AddressOf FormLoad
    End Sub

    ''' <summary>
    ''' Status text from the last sync attempt: either the result's Texto() or an error message.
    ''' CargarGridGestion appends it to the summary label when it is not empty.
    ''' </summary>
    Private _ultimaSincronizacion As String = ""

    ''' <summary>
    ''' Set while LimpiarFiltrosRapidosGestionClick resets the error-type combo. It stops the
    ''' SelectedIndexChanged handler from starting a second grid load before the one that method
    ''' runs itself.
    ''' </summary>
    Private _suprimirCargaTipoError As Boolean
    ''' <summary>
    ''' Quick-filter text boxes keyed case-insensitively by column name.
    ''' CrearPanelGridConFiltroRapido fills it, and the filter, positioning and rebinding helpers
    ''' all iterate it.
    ''' </summary>
    Private ReadOnly _txtFiltroRapidoGestion As New Dictionary(Of String, TextBox)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Debounce timer created with a 250 ms interval. Each keystroke restarts it, so the row filter
    ''' is applied once typing pauses.
    ''' </summary>
    Private _timerFiltroGestion As Timer
    ''' <summary>
    ''' Raised while code writes into the quick-filter boxes, whether clearing or restoring them, so
    ''' those TextChanged events do not restart the debounce timer.
    ''' </summary>
    Private _suprimirFiltroGestion As Boolean

    ''' <summary>
    ''' Row cap for the grid query's LIMIT. When the returned count reaches it, the summary label
    ''' adds the limit, since more matching rows may exist.
    ''' </summary>
    Private Const MaxFilasGrid As Integer = 5000
    ''' <summary>
    ''' Command timeout in seconds, applied to every MySqlCommand in this form.
    ''' </summary>
    Private Const TimeoutSeg As Integer = 300
    ''' <summary>
    ''' Columns that get a quick-filter box. The names must match the SELECT aliases or the columns
    ''' added by EnriquecerColumnasConflictoInforme; a name absent from the grid just keeps its box
    ''' hidden.
    ''' </summary>
    Private Shared ReadOnly ColumnasFiltroRapidoGestion() As String = {
        "estado", "aviso_informe", "cod_isometrico", "cod_tramo", "cod_union", "cod_end",
        "cod_batch", "cod_informe", "rep_lornerel", "fecha_lornerel", "fecha_informe",
        "resultado", "soldador", "producida_jalnovio",
        "e_crear", "e_autorizar", "intentos", "resultado_subida", "f_subida"}

    Private Const EmpleadoCarlosLorneRel As Integer = 5647
    Private _seguimientoECrear As Integer = 0
    ''' <summary>
    ''' Cutoff on ri.f_crear. It is already quoted so it can be concatenated straight into SQL;
    ''' SqlCondRiAliasFCrearCorte decides whether rows must fall before or after it.
    ''' </summary>
    Private Const SqlLiteralCorteRiFCrear As String = "'2026-07-20 00:00:00'"
    Private Const CodEndVisual As String = "Visual"

    Private Function ConstruirPanelGestion() As Control
        ' The extra row height holds the additional combo and button that only
        ' EmpleadoCarlosLorneRel gets, which wrap onto another line.
        Dim filtrosH As Single = If(_authIdInt = EmpleadoCarlosLorneRel, 96.0!, 68.0!)
        ' Four rows: the filter strip with its computed height, a 28-pixel summary label, the grid
        ' taking all remaining space, and a 72-pixel action strip.
        Dim tlp As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4}
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, filtrosH))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))

        Dim flFiltros As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True, .Padding = New Padding(6, 6, 0, 0)}
        flFiltros.Controls.Add(New Label With {.Text = "Estado:", .AutoSize = True, .Padding = New Padding(0, 6, 0, 0)})
        cboGestionEstado = New ComboBox With {.Width = 130, .DropDownStyle = ComboBoxStyle.DropDownList}
        cboGestionEstado.Items.AddRange(New Object() {"PENDIENTE", "AUTORIZADO", "EN_PROCESO", "SUBIDO", "ERROR", "SIN_LORNEREL", "NOMBRE_DISTINTO", "NO_SELECCIONADO", "(todos)"})
        cboGestionEstado.SelectedIndex = 0
        flFiltros.Controls.Add(cboGestionEstado)

        flFiltros.Controls.Add(New Label With {.Text = "END:", .AutoSize = True, .Padding = New Padding(10, 6, 0, 0)})
        cboGestionEnd = New ComboBox With {.Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
        flFiltros.Controls.Add(cboGestionEnd)

        flFiltros.Controls.Add(New Label With {.Text = "Batch:", .AutoSize = True, .Padding = New Padding(10, 6, 0, 0)})
        txtGestionBatch = New TextBox With {.Width = 100}
        flFiltros.Controls.Add(txtGestionBatch)

        chkGestionFechaDesde = New CheckBox With {.Text = "Informe desde:", .AutoSize = True, .Padding = New Padding(10, 4, 0, 0)}
        flFiltros.Controls.Add(chkGestionFechaDesde)
        ' The date pickers start disabled and SqlWhereGestion reads them only while their checkbox
        ' is ticked. The start date defaults to three months before today.
        dtpGestionFechaDesde = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 105, .Enabled = False, .Value = Date.Today.AddMonths(-3)}
        flFiltros.Controls.Add(dtpGestionFechaDesde)
        chkGestionFechaHasta = New CheckBox With {.Text = "hasta:", .AutoSize = True, .Padding = New Padding(6, 4, 0, 0)}
        flFiltros.Controls.Add(chkGestionFechaHasta)
        dtpGestionFechaHasta = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 105, .Enabled = False, .Value = Date.Today}
        flFiltros.Controls.Add(dtpGestionFechaHasta)

        ' Unchecked by default, so SqlWhereGestion adds SqlCondColaExcluirVisual to each query
        ' until it is ticked.
        chkGestionIncluirVisual = New CheckBox With {.Text = "Incluir Visual", .AutoSize = True, .Padding = New Padding(14, 4, 0, 0), .Checked = False}
        flFiltros.Controls.Add(chkGestionIncluirVisual)

        flFiltros.Controls.Add(New Label With {.Text = "Tipo error:", .AutoSize = True, .Padding = New Padding(14, 6, 0, 0)})
        cboGestionTipoError = New ComboBox With {.Width = 200, .DropDownStyle = ComboBoxStyle.DropDownList, .Margin = New Padding(4, 2, 0, 0)}
        ' The error-type catalogue is static, so it is filled here rather than in Load. Its
        ' SelectedIndexChanged handler is attached further down, so this initial selection does
        ' not trigger a load.
        RellenarComboTipoErrorResultado(cboGestionTipoError)
        flFiltros.Controls.Add(cboGestionTipoError)

        ' Only the special employee gets the creator combo and the Ver cola button. The other
        ' methods test cboGestionSeguimientoECrear for Nothing or re-check the id before touching
        ' them.
        If _authIdInt = EmpleadoCarlosLorneRel Then
            flFiltros.Controls.Add(New Label With {.Text = "Cola de (ri):", .AutoSize = True, .Padding = New Padding(14, 6, 0, 0)})
            cboGestionSeguimientoECrear = New ComboBox With {.Width = 220, .DropDownStyle = ComboBoxStyle.DropDownList, .Margin = New Padding(4, 2, 0, 0)}
            flFiltros.Controls.Add(cboGestionSeguimientoECrear)
            btnGestionVerCola = New Button With {.Text = "Ver cola", .AutoSize = True, .Margin = New Padding(8, 2, 0, 0)}
            flFiltros.Controls.Add(btnGestionVerCola)
            AddHandler btnGestionVerCola.Click, AddressOf VerColaSeguimientoClick
        End If

        ' Forces the sync and shows any error in a dialog. The grid is reloaded only when the sync
        ' succeeds.
        btnSincronizar = New Button With {.Text = "Actualizar con WDUMP", .AutoSize = True, .Margin = New Padding(14, 2, 0, 0)}
        Dim ttSync As New ToolTip()
        ttSync.SetToolTip(btnSincronizar,
            "Recalcula la cola comparando los informes aceptados con el último WDUMP importado." & vbCrLf &
            "Se hace solo al abrir y al importar un WDUMP; este botón es para forzarlo.")
        flFiltros.Controls.Add(btnSincronizar)
        AddHandler btnSincronizar.Click, AddressOf SincronizarColaClick

        btnGestionRefrescar = New Button With {.Text = "Refrescar", .AutoSize = True, .Margin = New Padding(8, 2, 0, 0)}
        flFiltros.Controls.Add(btnGestionRefrescar)
        Dim btnGestionLimpiarFiltros As New Button With {.Text = "Limpiar filtros", .AutoSize = True, .Margin = New Padding(8, 2, 0, 0)}
        flFiltros.Controls.Add(btnGestionLimpiarFiltros)

        AddHandler chkGestionFechaDesde.CheckedChanged, Sub() dtpGestionFechaDesde.Enabled = chkGestionFechaDesde.Checked
        AddHandler chkGestionFechaHasta.CheckedChanged, Sub() dtpGestionFechaHasta.Enabled = chkGestionFechaHasta.Checked
        ' Refrescar reloads with the current filters but does not sync first.
        AddHandler btnGestionRefrescar.Click, Sub() CargarGridGestion()
        AddHandler btnGestionLimpiarFiltros.Click, AddressOf LimpiarFiltrosRapidosGestionClick
        AddHandler cboGestionTipoError.SelectedIndexChanged, AddressOf GestionTipoErrorChanged

        lblGestionResumen = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(8, 0, 0, 0), .Text = "Cola: (pulse Refrescar)"}

        bsGestion = New BindingSource()
        ' Columns are generated from whatever the DataTable holds, so the SELECT aliases plus the
        ' enrichment columns define what appears. FullRowSelect with MultiSelect is what the
        ' selection-based actions read through SelectedRows.
        dgvGestion = New DataGridView With {
            .Dock = DockStyle.Fill, .ReadOnly = True, .AutoGenerateColumns = True,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = True,
            .RowHeadersVisible = False, .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells}
        AddHandler dgvGestion.CellFormatting, AddressOf GestionCellFormatting
        AddHandler dgvGestion.DataBindingComplete, AddressOf GestionDataBindingComplete
        ' Called before the grid panel is built, so the context menu and the right-click selection
        ' handler are in place from the start.
        AsegurarMenuTareaGestion()
        ' Assigns pnlFiltroRapidoGestion and _timerFiltroGestion through ByRef, binds the grid to
        ' bsGestion, and returns the grid stacked under its quick-filter strip.
        Dim pnlGrid = CrearPanelGridConFiltroRapido(dgvGestion, bsGestion, ColumnasFiltroRapidoGestion,
                                                   pnlFiltroRapidoGestion, _txtFiltroRapidoGestion,
                                                   _timerFiltroGestion,
                                                   AddressOf OnTxtFiltroRapidoGestionChanged,
                                                   AddressOf OnTimerFiltroGestionTick,
                                                   AddressOf OnLayoutFiltroRapidoGestion)

        Dim flAcciones As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = True, .Padding = New Padding(6, 4, 0, 0)}
        btnAutorizarSeleccion = New Button With {.Text = "Autorizar selección", .AutoSize = True}
        btnQuitarAutorizacion = New Button With {.Text = "Quitar autorización", .AutoSize = True, .Margin = New Padding(8, 0, 0, 0)}
        flAcciones.Controls.Add(btnAutorizarSeleccion)
        flAcciones.Controls.Add(btnQuitarAutorizacion)
        flAcciones.Controls.Add(New Label With {.Text = "Autorizar N primeras:", .AutoSize = True, .Padding = New Padding(12, 6, 0, 0)})
        ' Upper bound of the N used by AutorizarPrimeras, which puts the value straight into the
        ' UPDATE's LIMIT.
        nudAutorizarPrimeras = New NumericUpDown With {.Minimum = 1, .Maximum = 100000, .Value = 5, .Width = 70}
        flAcciones.Controls.Add(nudAutorizarPrimeras)
        btnAutorizarPrimeras = New Button With {.Text = "Autorizar N", .AutoSize = True, .Margin = New Padding(6, 0, 0, 0)}
        flAcciones.Controls.Add(btnAutorizarPrimeras)
        ' Created only with the overwrite permission; SobrescribirSeleccion still re-checks
        ' _puedeSobrescribir.
        If _puedeSobrescribir Then
            btnSobrescribir = New Button With {
                .Text = "Sobrescribir en LorneRel…", .AutoSize = True,
                .Margin = New Padding(12, 0, 0, 0)}
            flAcciones.Controls.Add(btnSobrescribir)
            AddHandler btnSobrescribir.Click, AddressOf SobrescribirSeleccion
        End If
        btnLanzarRobot = New Button With {.Text = "Lanzar robot", .AutoSize = True, .Margin = New Padding(12, 0, 0, 0)}
        flAcciones.Controls.Add(btnLanzarRobot)
        If _puedeLanzarNde100 Then
            btnLanzarEnd100 = New Button With {
                .Text = "Lanzar END100…", .AutoSize = True,
                .Margin = New Padding(8, 0, 0, 0)}
            flAcciones.Controls.Add(btnLanzarEnd100)
            AddHandler btnLanzarEnd100.Click, AddressOf LanzarEnd100Click
        End If
        btnCredencialesEp = New Button With {.Text = "Credenciales LorneRel…", .AutoSize = True, .Margin = New Padding(8, 0, 0, 0)}
        flAcciones.Controls.Add(btnCredencialesEp)
        Dim btnInstalarRobot As New Button With {.Text = "Instalar robot…", .AutoSize = True, .Margin = New Padding(8, 0, 0, 0)}
        flAcciones.Controls.Add(btnInstalarRobot)
        ' Its state is loaded from the stored credentials during Load and saved back on each
        ' change by Auto15Changed.
        chkAuto15Min = New CheckBox With {.Text = "Autorización automática cada 15 min", .AutoSize = True, .Margin = New Padding(12, 4, 0, 0)}
        flAcciones.Controls.Add(chkAuto15Min)

        AddHandler btnAutorizarSeleccion.Click, AddressOf AutorizarSeleccion
        AddHandler btnQuitarAutorizacion.Click, AddressOf QuitarAutorizacionSeleccion
        AddHandler btnAutorizarPrimeras.Click, AddressOf AutorizarPrimeras
        AddHandler btnLanzarRobot.Click, AddressOf LanzarRobotClick
        AddHandler btnCredencialesEp.Click, AddressOf AbrirCredencialesClick
        AddHandler btnInstalarRobot.Click, AddressOf AbrirInstalarRobotClick
        AddHandler chkAuto15Min.CheckedChanged, AddressOf Auto15Changed
        Dim btnCerrar As New Button With {.Text = "Cerrar", .AutoSize = True, .Margin = New Padding(16, 0, 0, 0)}
        flAcciones.Controls.Add(btnCerrar)

        AddHandler btnCerrar.Click, Sub() Me.Close()

        tlp.Controls.Add(flFiltros, 0, 0)
        tlp.Controls.Add(lblGestionResumen, 0, 1)
        tlp.Controls.Add(pnlGrid, 0, 2)
        tlp.Controls.Add(flAcciones, 0, 3)
        Return tlp
    End Function

    ''' <summary>
    ''' Creates one hidden text box per filter column, tagged and keyed by its column name, on a
    ''' 24-pixel strip docked above the grid. Grid scrolling, column resizing, rebinding and strip
    ''' resizing all call onLayout, which places each box over its column. The grid is added to the
    ''' panel before the strip, so the Top strip is docked first and the Fill grid takes what is
    ''' left.
    ''' </summary>
    Private Function CrearPanelGridConFiltroRapido(dgvTarget As DataGridView, bs As BindingSource,
                                                   columnas() As String,
                                                   ByRef pnlFiltro As Panel,
                                                   dictTxt As Dictionary(Of String, TextBox),
                                                   ByRef timerFiltro As Timer,
                                                   onTxtChanged As EventHandler,
                                                   onTimerTick As EventHandler,
                                                   onLayout As EventHandler) As Panel
        pnlFiltro = New Panel With {.Dock = DockStyle.Top, .Height = 24, .BackColor = Color.FromArgb(245, 245, 245)}
        ' Clearing first means that calling this again replaces the previous boxes instead of
        ' hitting duplicate keys.
        dictTxt.Clear()
        For Each col In columnas
            Dim txt As New TextBox With {
                .BorderStyle = BorderStyle.FixedSingle,
                .Font = New Font("Tahoma", 8.25!),
                .Visible = False,
                .Tag = col}
            AddHandler txt.TextChanged, onTxtChanged
            dictTxt(col) = txt
            pnlFiltro.Controls.Add(txt)
        Next

        timerFiltro = New Timer With {.Interval = 250}
        AddHandler timerFiltro.Tick, onTimerTick
        ' The grid events use their own delegate types (column, scroll, binding-complete), so
        ' lambdas adapt them to the single EventHandler.
        AddHandler dgvTarget.ColumnWidthChanged, Sub(s, ev) onLayout(s, ev)
        AddHandler dgvTarget.Scroll, Sub(s, ev) onLayout(s, ev)
        AddHandler dgvTarget.DataBindingComplete, Sub(s, ev) onLayout(s, ev)
        AddHandler pnlFiltro.Resize, onLayout
        dgvTarget.DataSource = bs

        Dim pnl As New Panel With {.Dock = DockStyle.Fill}
        pnl.Controls.Add(dgvTarget)
        pnl.Controls.Add(pnlFiltro)
        Return pnl
    End Function

    ''' <summary>
    ''' Restarting the timer on each change delays filtering until 250 ms after the last keystroke.
    ''' Suppression skips this while code itself is writing the boxes.
    ''' </summary>
    Private Sub OnTxtFiltroRapidoGestionChanged(sender As Object, e As EventArgs)
        If _suprimirFiltroGestion OrElse _timerFiltroGestion Is Nothing Then Return
        _timerFiltroGestion.Stop()
        _timerFiltroGestion.Start()
    End Sub

    ''' <summary>
    ''' Stopping first makes each burst of typing apply the filter exactly once.
    ''' </summary>
    Private Sub OnTimerFiltroGestionTick(sender As Object, e As EventArgs)
        If _timerFiltroGestion IsNot Nothing Then _timerFiltroGestion.Stop()
        AplicarFiltroRapido(bsGestion, _txtFiltroRapidoGestion)
    End Sub

    Private Sub OnLayoutFiltroRapidoGestion(sender As Object, e As EventArgs)
        PosicionarFiltroRapido(dgvGestion, pnlFiltroRapidoGestion, _txtFiltroRapidoGestion)
    End Sub

    ''' <summary>
    ''' Hides the whole strip when the grid is hidden, unbound or has no columns. Otherwise each box
    ''' is placed over its column's visible rectangle. With a 24-pixel strip, h is 22, and a column
    ''' shown at X 120 with width 80 gets a box at 120 with width 79.
    ''' </summary>
    Private Shared Sub PosicionarFiltroRapido(dgvTarget As DataGridView, pnlFiltro As Panel,
                                              dictTxt As Dictionary(Of String, TextBox))
        If dgvTarget Is Nothing OrElse pnlFiltro Is Nothing OrElse Not dgvTarget.Visible Then
            If pnlFiltro IsNot Nothing Then pnlFiltro.Visible = False
            Return
        End If
        If dgvTarget.Columns.Count = 0 OrElse dgvTarget.DataSource Is Nothing Then
            pnlFiltro.Visible = False
            Return
        End If
        pnlFiltro.Visible = True
        Dim h As Integer = Math.Max(20, pnlFiltro.ClientSize.Height - 2)
        For Each kvp In dictTxt
            Dim txt As TextBox = kvp.Value
            ' Boxes for columns that are missing or hidden, such as those
            ' ConfigurarCabecerasGestion hides, stay invisible.
            If Not dgvTarget.Columns.Contains(kvp.Key) OrElse Not dgvTarget.Columns(kvp.Key).Visible Then
                txt.Visible = False
                Continue For
            End If
            Dim col As DataGridViewColumn = dgvTarget.Columns(kvp.Key)
            Dim rect = dgvTarget.GetColumnDisplayRectangle(col.Index, True)
            ' With cutOverflow True, the rectangle is empty for a column scrolled out of view, so
            ' narrow or off-screen columns hide their box instead of drawing a sliver.
            If rect.Width <= 4 Then
                txt.Visible = False
                Continue For
            End If
            txt.Visible = True
            txt.SetBounds(Math.Max(0, rect.X), 1, Math.Max(18, rect.Width - 1), h)
        Next
    End Sub

    ''' <summary>
    ''' Escapes text for a DataView LIKE pattern. A quote is doubled, and [, * and % are wrapped in
    ''' brackets so they match literally; for example, 50%*a'b becomes 50[%][*]a''b.
    ''' </summary>
    Private Shared Function EscaparRowFilterLike(valor As String) As String
        If valor Is Nothing Then Return ""
        Return valor.Replace("'", "''").Replace("[", "[[]").Replace("*", "[*]").Replace("%", "[%]")
    End Function

    ''' <summary>
    ''' Builds one condition per non-blank box whose column exists, converting the value to text so
    ''' numbers and dates can match too, and joins them with AND. Boxes estado = err and cod_batch =
    ''' B1 give Convert([estado], 'System.String') LIKE '%err%' AND Convert([cod_batch],
    ''' 'System.String') LIKE '%B1%'. With no conditions the filter is cleared.
    ''' </summary>
    Private Shared Sub AplicarFiltroRapido(bs As BindingSource,
                                           dictTxt As Dictionary(Of String, TextBox))
        If bs Is Nothing Then Return
        Dim dt As DataTable = TryCast(bs.DataSource, DataTable)
        If dt Is Nothing Then Return
        Dim conds As New List(Of String)
        For Each kvp In dictTxt
            Dim valor As String = If(kvp.Value?.Text, "").Trim()
            If valor.Length = 0 OrElse Not dt.Columns.Contains(kvp.Key) Then Continue For
            conds.Add("Convert([" & kvp.Key & "], 'System.String') LIKE '%" & EscaparRowFilterLike(valor) & "%'")
        Next
        ' If the DataView rejects the expression, the filter is dropped entirely, so the grid
        ' shows every row instead of raising an error.
        Try
            bs.Filter = If(conds.Count = 0, Nothing, String.Join(" AND ", conds))
        Catch
            bs.RemoveFilter()
        End Try
    End Sub

    ''' <summary>
    ''' Stops any pending debounce, blanks the boxes under suppression so no tick is scheduled, then
    ''' removes the filter once. The Finally releases suppression even if a TextChanged handler
    ''' throws.
    ''' </summary>
    Private Shared Sub LimpiarFiltroRapido(bs As BindingSource,
                                           dictTxt As Dictionary(Of String, TextBox),
                                           ByRef suprimir As Boolean,
                                           timerFiltro As Timer)
        If timerFiltro IsNot Nothing Then timerFiltro.Stop()
        suprimir = True
        Try
            For Each kvp In dictTxt
                If kvp.Value IsNot Nothing AndAlso kvp.Value.Text.Length > 0 Then
                    kvp.Value.Text = ""
                End If
            Next
        Finally
            suprimir = False
        End Try
        If bs IsNot Nothing Then
            Try : bs.RemoveFilter() : Catch : End Try
        End If
    End Sub

    Private Sub LimpiarFiltrosRapidosGestionClick(sender As Object, e As EventArgs)
        LimpiarFiltroRapido(bsGestion, _txtFiltroRapidoGestion, _suprimirFiltroGestion, _timerFiltroGestion)
        If cboGestionTipoError IsNot Nothing Then
            Dim itemTipo = TryCast(cboGestionTipoError.SelectedItem, ItemTipoErrorResultado)
            ' A Nothing item or a non-empty Clave means an error-type filter was in effect.
            If itemTipo Is Nothing OrElse Not String.IsNullOrEmpty(itemTipo.Clave) Then
                _suprimirCargaTipoError = True
                Try
                    cboGestionTipoError.SelectedIndex = 0
                Finally
                    _suprimirCargaTipoError = False
                End Try
                CargarGridGestion()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each pick reloads from the database, because AppendFiltroTipoErrorResultado puts the choice
    ''' into the SQL.
    ''' </summary>
    Private Sub GestionTipoErrorChanged(sender As Object, e As EventArgs)
        If _suprimirCargaTipoError Then Return
        CargarGridGestion()
    End Sub

    ''' <summary>
    ''' Returns the first rep='…' value from the robot's result text, trimmed, or an empty string.
    ''' For "… rep='X12' fecha='…'" the result is X12. The match ignores case, so REP='x' is found
    ''' too.
    ''' </summary>
    Private Shared Function ExtraerRepLorneRelDeResultado(resultadoSubida As String) As String
        If String.IsNullOrWhiteSpace(resultadoSubida) Then Return ""
        Dim m As Match = Regex.Match(resultadoSubida, "rep='([^']*)'", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        If Not m.Success Then Return ""
        Return m.Groups(1).Value.Trim()
    End Function

    ''' <summary>
    ''' Case-insensitive substring test for DISTINTO anywhere in the text; empty or whitespace text
    ''' gives False.
    ''' </summary>
    Private Shared Function EsResultadoDistinto(resultadoSubida As String) As Boolean
        If String.IsNullOrWhiteSpace(resultadoSubida) Then Return False
        Return resultadoSubida.IndexOf("DISTINTO", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Same extraction as ExtraerRepLorneRelDeResultado, but for the fecha='…' field. The value is
    ''' returned as raw text and is not parsed as a date.
    ''' </summary>
    Private Shared Function ExtraerFechaLorneRelDeResultado(resultadoSubida As String) As String
        If String.IsNullOrWhiteSpace(resultadoSubida) Then Return ""
        Dim m As Match = Regex.Match(resultadoSubida, "fecha='([^']*)'", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)
        If Not m.Success Then Return ""
        Return m.Groups(1).Value.Trim()
    End Function

    ''' <summary>
    ''' Adds four derived string columns and fills them row by row from the robot result and the
    ''' WDUMP columns. If resultado_subida or cod_informe is missing, the columns are still added
    ''' but stay empty, so the grid layout and the quick filters can still find them.
    ''' </summary>
    Private Shared Sub EnriquecerColumnasConflictoInforme(dt As DataTable)
        If dt Is Nothing Then Return
        If Not dt.Columns.Contains("aviso_informe") Then dt.Columns.Add("aviso_informe", GetType(String))
        If Not dt.Columns.Contains("rep_lornerel") Then dt.Columns.Add("rep_lornerel", GetType(String))
        If Not dt.Columns.Contains("fecha_lornerel") Then dt.Columns.Add("fecha_lornerel", GetType(String))
        If Not dt.Columns.Contains("origen_rep_lornerel") Then dt.Columns.Add("origen_rep_lornerel", GetType(String))
        If Not dt.Columns.Contains("resultado_subida") OrElse Not dt.Columns.Contains("cod_informe") Then Return
        For Each dr As DataRow In dt.Rows
            Dim resultado As String = If(dr.IsNull("resultado_subida"), "", Convert.ToString(dr("resultado_subida"), Globalization.CultureInfo.InvariantCulture))
            Dim rep As String = ExtraerRepLorneRelDeResultado(resultado)
            Dim fechaEp As String = ExtraerFechaLorneRelDeResultado(resultado)
            ' The robot result takes precedence. For example, a result containing rep='X12' gives
            ' rep_lornerel X12 with origin ROBOT. Only when it has no rep= does the WDUMP value
            ' apply. In that case the date is also taken from WDUMP, even when that date is empty.
            Dim origen As String = If(rep.Length > 0, "ROBOT", "")
            If rep.Length = 0 AndAlso dt.Columns.Contains("rep_lornerel_wdump") Then
                rep = If(dr.IsNull("rep_lornerel_wdump"), "", Convert.ToString(dr("rep_lornerel_wdump"), Globalization.CultureInfo.InvariantCulture).Trim())
                If rep.Length > 0 Then
                    origen = "WDUMP"
                    If dt.Columns.Contains("fecha_lornerel_wdump") Then
                        fechaEp = If(dr.IsNull("fecha_lornerel_wdump"), "", Convert.ToString(dr("fecha_lornerel_wdump"), Globalization.CultureInfo.InvariantCulture).Trim())
                    End If
                End If
            End If
            ' cod is trimmed here and rep was trimmed by the extractors or the WDUMP read.
            ' Surrounding spaces therefore never cause a mismatch, and the comparison ignores
            ' case.
            Dim cod As String = If(dr.IsNull("cod_informe"), "", Convert.ToString(dr("cod_informe"), Globalization.CultureInfo.InvariantCulture).Trim())
            dr("rep_lornerel") = rep
            dr("fecha_lornerel") = fechaEp
            dr("origen_rep_lornerel") = origen
            ' DISTINTO in the robot text wins over the code comparison. Otherwise a differing code
            ' sets the second warning: rep R-1 against cod r-1 stays blank, while R-1 against R-2
            ' is flagged. An empty rep or cod leaves the warning blank.
            If EsResultadoDistinto(resultado) Then
                dr("aviso_informe") = "DISTINTO · no tocar EP"
            ElseIf rep.Length > 0 AndAlso cod.Length > 0 AndAlso Not String.Equals(rep, cod, StringComparison.OrdinalIgnoreCase) Then
                dr("aviso_informe") = "JalnoVio ≠ LorneRel"
            Else
                dr("aviso_informe") = ""
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reapplies headers, hidden columns and column order after every rebinding of the grid.
    ''' </summary>
    Private Sub GestionDataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        If dgvGestion Is Nothing Then Return
        ConfigurarCabecerasGestion(dgvGestion)
    End Sub

    ''' <summary>
    ''' This runs both on DataBindingComplete and explicitly after binding. Hidden columns stay in
    ''' the table, because selection and tasks read id_cola, id_union and id_informe. The three
    ''' moves run in order, so fecha_lornerel lands after rep_lornerel's new position. Math.Min
    ''' keeps each index inside the column range.
    ''' </summary>
    Private Shared Sub ConfigurarCabecerasGestion(dgvTarget As DataGridView)
        If dgvTarget Is Nothing Then Return
        SetHeaderIfExists(dgvTarget, "cod_informe", "informe JalnoVio")
        SetHeaderIfExists(dgvTarget, "rep_lornerel", "informe LorneRel")
        SetHeaderIfExists(dgvTarget, "fecha_lornerel", "fecha LorneRel")
        SetHeaderIfExists(dgvTarget, "aviso_informe", "aviso")
        SetHeaderIfExists(dgvTarget, "resultado_subida", "resultado_subida (robot)")
        For Each col In New String() {"id_cola", "id_union", "id_informe", "rep_lornerel_wdump", "fecha_lornerel_wdump", "origen_rep_lornerel"}
            If dgvTarget.Columns.Contains(col) Then dgvTarget.Columns(col).Visible = False
        Next
        If dgvTarget.Columns.Contains("aviso_informe") AndAlso dgvTarget.Columns.Contains("estado") Then
            dgvTarget.Columns("aviso_informe").DisplayIndex = Math.Min(dgvTarget.Columns("estado").DisplayIndex + 1, dgvTarget.Columns.Count - 1)
        End If
        If dgvTarget.Columns.Contains("rep_lornerel") AndAlso dgvTarget.Columns.Contains("cod_informe") Then
            dgvTarget.Columns("rep_lornerel").DisplayIndex = Math.Min(dgvTarget.Columns("cod_informe").DisplayIndex + 1, dgvTarget.Columns.Count - 1)
        End If
        If dgvTarget.Columns.Contains("fecha_lornerel") AndAlso dgvTarget.Columns.Contains("rep_lornerel") Then
            dgvTarget.Columns("fecha_lornerel").DisplayIndex = Math.Min(dgvTarget.Columns("rep_lornerel").DisplayIndex + 1, dgvTarget.Columns.Count - 1)
        End If
    End Sub

    Private Shared Sub SetHeaderIfExists(dgvTarget As DataGridView, colName As String, header As String)
        If dgvTarget.Columns.Contains(colName) Then dgvTarget.Columns(colName).HeaderText = header
    End Sub

    ''' <summary>
    ''' Colors every cell of a row whose aviso_informe is not empty. The value is read from the
    ''' bound DataRowView, so it follows sorting and filtering rather than grid indexes.
    ''' </summary>
    Private Sub GestionCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse dgvGestion Is Nothing Then Return
        Dim drv = TryCast(dgvGestion.Rows(e.RowIndex).DataBoundItem, DataRowView)
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains("aviso_informe") Then Return
        Dim aviso As String = Convert.ToString(drv("aviso_informe"), Globalization.CultureInfo.InvariantCulture)
        If String.IsNullOrEmpty(aviso) Then Return
        e.CellStyle.BackColor = Color.FromArgb(255, 243, 205)
        e.CellStyle.SelectionBackColor = Color.FromArgb(230, 190, 90)
    End Sub

    ''' <summary>
    ''' Error categories for the Tipo error combo. The entry with an empty Clave means no filter;
    ''' the rest carry SQL LIKE patterns that are ORed, so any one match selects the row. Some
    ''' categories list several wordings of the same error.
    ''' </summary>
    Private Shared Function CatalogoTipoErrorResultado() As ItemTipoErrorResultado()
        Return New ItemTipoErrorResultado() {
            New ItemTipoErrorResultado("", "(todos)"),
            New ItemTipoErrorResultado("weld_no_encontrada", "weld no encontrada", "%weld no encontrada%", "%weld no aparece%"),
            New ItemTipoErrorResultado("informe_distinto", "informe DISTINTO", "%DISTINTO%"),
            New ItemTipoErrorResultado("excepcion_timeout", "excepción Timeout", "%Timeout%", "%timeout%"),
            New ItemTipoErrorResultado("chk_deshabilitado", "chk deshabilitado", "%deshabilitado%"),
            New ItemTipoErrorResultado("excepcion_robot", "excepción del robot", "%excepción del robot%"),
            New ItemTipoErrorResultado("preparacion_previa", "preparación previa", "%preparación previa%", "%modo NDE100%", "%matriz de Batch%", "%batch preparado%"),
            New ItemTipoErrorResultado("sin_confirmacion_save", "sin confirmación de guardado", "%sin confirmación de guardado%", "%Save de batch sin confirmación%"),
            New ItemTipoErrorResultado("payload_incompleto", "payload incompleto", "%payload incompleto%"),
            New ItemTipoErrorResultado("fila_bloqueada", "fila bloqueada", "%sigue bloqueada%"),
            New ItemTipoErrorResultado("ya_wdump", "Ya registrado WDUMP", "%Ya registrado en LorneRel segun WDUMP%"),
            New ItemTipoErrorResultado("sin_produccion", "SIN PRODUCCION JalnoVio", "%SIN PRODUCCION JalnoVio%"),
            New ItemTipoErrorResultado("invalid_regex", "Invalid regular expression", "%Invalid regular expression%")
        }
    End Function

    Private Shared Sub RellenarComboTipoErrorResultado(cbo As ComboBox)
        If cbo Is Nothing Then Return
        cbo.Items.Clear()
        For Each it In CatalogoTipoErrorResultado()
            cbo.Items.Add(it)
        Next
        cbo.SelectedIndex = 0
    End Sub

    Private Shared Sub AppendFiltroTipoErrorResultado(sb As Text.StringBuilder, cmd As MySqlCommand, item As ItemTipoErrorResultado)
        If item Is Nothing OrElse String.IsNullOrEmpty(item.Clave) OrElse item.PatronesLike Is Nothing OrElse item.PatronesLike.Length = 0 Then Return
        sb.Append(" AND (")
        For i As Integer = 0 To item.PatronesLike.Length - 1
            If i > 0 Then sb.Append(" OR ")
            Dim pname As String = "@f_tipo_err_" & i.ToString(Globalization.CultureInfo.InvariantCulture)
            sb.Append("c.resultado_subida LIKE CONVERT(").Append(pname).Append(" USING latin1)")
            cmd.Parameters.AddWithValue(pname, item.PatronesLike(i))
        Next
        sb.Append(")")
    End Sub

    ''' <summary>
    ''' Rebinds a fresh DataTable while keeping the quick-filter text. The text is saved first and
    ''' the old filter removed before the source is swapped. Afterwards the text is restored under
    ''' suppression and the filter is applied once.
    ''' </summary>
    Private Shared Sub EnlazarTablaConFiltro(bs As BindingSource, dgvTarget As DataGridView, dt As DataTable,
                                             dictTxt As Dictionary(Of String, TextBox),
                                             ByRef suprimir As Boolean)
        Dim savedFilters As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each kvp In dictTxt
            savedFilters(kvp.Key) = If(kvp.Value?.Text, "")
        Next
        bs.RemoveFilter()
        ' Mono no regenera las columnas si se reasigna el mismo BindingSource: se suelta antes.
        dgvTarget.DataSource = Nothing
        bs.DataSource = dt
        dgvTarget.DataSource = bs
        ' When every box was empty, restoring is skipped and no filter pass runs.
        If savedFilters.Values.Any(Function(v) Not String.IsNullOrEmpty(v)) Then
            suprimir = True
            Try
                For Each kvp In dictTxt
                    Dim valor As String = Nothing
                    If savedFilters.TryGetValue(kvp.Key, valor) AndAlso kvp.Value IsNot Nothing Then
                        kvp.Value.Text = If(valor, "")
                    End If
                Next
            Finally
                suprimir = False
            End Try
            AplicarFiltroRapido(bs, dictTxt)
        End If
    End Sub

    ''' <summary>
    ''' Steps run in order: robot presence check, END combo (which SqlWhereGestion reads), creator
    ''' combo, the 15-minute preference, the scope text in the title, a silent sync, and the first
    ''' grid load. An exception from any of the earlier steps skips the rest and shows a single
    ''' warning.
    ''' </summary>
    Private Sub FormLoad(sender As Object, e As EventArgs)
        Try
            LorneRel_RobotLauncher.AvisarRobotFaltanteConOpcionInstalar(Me, False)
            CargarCombosEnd()
            CargarCombosSeguimientoECrear()
            CargarPreferenciaAuto15()
            Dim ambito As String
            If _authIdInt = EmpleadoCarlosLorneRel Then
                ambito = "Alcance: RI anteriores al 20/07 (todas); «Ver cola» = técnico desde el 20"
            ElseIf _veTodaCola Then
                ambito = "Alcance: TODA la cola desde 20/07 (admin / calidad_jefe)"
            Else
                ambito = "Alcance: mi cola RI (e_crear=" & _authId & ") desde 20/07"
            End If
            Text = Text & " · " & ambito
            ' Sync failures are not shown here. Their text reaches the summary label through
            ' _ultimaSincronizacion in the grid load that follows.
            SincronizarCola(False)
            CargarGridGestion()
        Catch ex As Exception
            MessageBox.Show(Me, "Error al inicializar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Sub SincronizarColaClick(sender As Object, e As EventArgs)
        If SincronizarCola(True) Then CargarGridGestion()
    End Sub

    ''' <summary>
    ''' Stores the message and returns False on any exception, showing a dialog only when asked. The
    ''' previous cursor is restored in Finally whatever the outcome.
    ''' </summary>
    Private Function SincronizarCola(avisarSiFalla As Boolean) As Boolean
        Dim cursorAntes As Cursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Try
            _ultimaSincronizacion = LorneRelColaSincronizacion.Sincronizar(_idAsunto, _authIdInt).Texto()
            Return True
        Catch ex As Exception
            _ultimaSincronizacion = "No se pudo actualizar la cola con el WDUMP: " & ex.Message
            If avisarSiFalla Then
                MessageBox.Show(Me, _ultimaSincronizacion, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            Return False
        Finally
            Me.Cursor = cursorAntes
        End Try
    End Function

    ''' <summary>
    ''' Mirrors the stored auto-authorize flag into the checkbox. The handler is detached while
    ''' Checked is set; otherwise loading the flag would immediately save it back through
    ''' Auto15Changed. Any failure, or no stored credentials, leaves the checkbox as it was.
    ''' </summary>
    Private Sub CargarPreferenciaAuto15()
        If chkAuto15Min Is Nothing OrElse _authIdInt <= 0 Then Return
        Try
            Dim cred = LorneRel_Credenciales.Cargar(_authIdInt, Nothing)
            If cred IsNot Nothing Then
                RemoveHandler chkAuto15Min.CheckedChanged, AddressOf Auto15Changed
                chkAuto15Min.Checked = cred.AutoAutorizar15Min
                AddHandler chkAuto15Min.CheckedChanged, AddressOf Auto15Changed
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Persists each toggle for the numeric user. If saving fails, the failure is reported but the
    ''' checkbox keeps its new state.
    ''' </summary>
    Private Sub Auto15Changed(sender As Object, e As EventArgs)
        If _authIdInt <= 0 OrElse chkAuto15Min Is Nothing Then Return
        Try
            LorneRel_Credenciales.GuardarSoloAutoFlag(_authIdInt, chkAuto15Min.Checked, Nothing)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo guardar el flag 15 min (¿credenciales LorneRel creadas?): " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Re-reads the flag after the dialog closes, so the checkbox reflects what is stored.
    ''' </summary>
    Private Sub AbrirCredencialesClick(sender As Object, e As EventArgs)
        Using dlg As New LorneRel_CredencialesForm(_authId)
            dlg.ShowDialog(Me)
            CargarPreferenciaAuto15()
        End Using
    End Sub

    Private Sub AbrirInstalarRobotClick(sender As Object, e As EventArgs)
        LorneRel_RobotLauncher.GuiarInstalacionRobot(Me)
    End Sub

    ''' <summary>
    ''' Starts the robot for this asunto and shows its outcome text. The icon is Information only
    ''' when the text starts with "Robot lanzado" and does not contain "terminó al instante"; any
    ''' other outcome gets a warning icon.
    ''' </summary>
    Private Sub LanzarRobotClick(sender As Object, e As EventArgs)
        Cursor.Current = Cursors.WaitCursor
        Dim outcome As String
        Try
            outcome = LorneRel_RobotLauncher.LanzarAutorizados(20, False, _authIdInt, _authIdInt, Me, False, _idAsunto, False, False, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
        Dim ico As MessageBoxIcon = If(outcome.StartsWith("Robot lanzado", StringComparison.OrdinalIgnoreCase) AndAlso
            outcome.IndexOf("terminó al instante", StringComparison.OrdinalIgnoreCase) < 0,
            MessageBoxIcon.Information, MessageBoxIcon.Warning)
        LorneRel_UiDialogos.Mostrar(outcome, "Lanzar LorneRelRobot", MessageBoxButtons.OK, ico, Me)
    End Sub

    ''' <summary>
    ''' Asks for confirmation, then calls the same launcher with 0 in place of the asunto and True
    ''' in the eighth argument, unlike the normal launch. For the icon, an outcome containing
    ''' "terminó (exit 0)" also counts as success here.
    ''' </summary>
    Private Sub LanzarEnd100Click(sender As Object, e As EventArgs)
        If Not _puedeLanzarNde100 Then Return
        Dim ans As DialogResult = MessageBox.Show(Me,
            "Se lanzará el robot solo para la rutina END100 / NDE100 en LorneRel:" & vbCrLf &
            "Preparation → NDE100 → Search sin filtros → activar welds elegibles." & vbCrLf & vbCrLf &
            "No sube la cola AUTORIZADO. Puede pedir MFA." & vbCrLf &
            "¿Continuar?",
            "Lanzar END100",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question)
        If ans <> DialogResult.Yes Then Return
        Cursor.Current = Cursors.WaitCursor
        Dim outcome As String
        Try
            outcome = LorneRel_RobotLauncher.LanzarAutorizados(20, False, _authIdInt, _authIdInt, Me, False, 0, True, False, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
        Dim ico As MessageBoxIcon = If((outcome.StartsWith("Robot lanzado", StringComparison.OrdinalIgnoreCase) AndAlso outcome.IndexOf("terminó al instante", StringComparison.OrdinalIgnoreCase) < 0) OrElse outcome.IndexOf("terminó (exit 0)", StringComparison.OrdinalIgnoreCase) >= 0,
            MessageBoxIcon.Information, MessageBoxIcon.Warning)
        LorneRel_UiDialogos.Mostrar(outcome, "Lanzar END100", MessageBoxButtons.OK, ico, Me)
    End Sub

    ''' <summary>
    ''' Builds a SQL boolean for whether a union counts as produced. When the flange row
    ''' (aliasBridada) exists, the production row needs a real fecha_embridado or fecha_apriete;
    ''' otherwise it needs a real fecha_soldado and soldador1 above 0. YEAR(...) &gt; 1 drops zero
    ''' dates, and a welded union with fecha_soldado set but soldador1 = 0 yields false.
    ''' </summary>
    Friend Shared Function SqlExprUnionProducida(aliasProd As String, aliasBridada As String) As String
        Return "(CASE WHEN " & aliasBridada & ".id_union IS NOT NULL THEN" & vbCrLf &
               "            (" & aliasProd & ".id_union IS NOT NULL AND (" & vbCrLf &
               "                   (" & aliasProd & ".fecha_embridado IS NOT NULL AND YEAR(IFNULL(" & aliasProd & ".fecha_embridado, '1900-01-01')) > 1)" & vbCrLf &
               "                OR (" & aliasProd & ".fecha_apriete   IS NOT NULL AND YEAR(IFNULL(" & aliasProd & ".fecha_apriete,   '1900-01-01')) > 1)))" & vbCrLf &
               "        ELSE" & vbCrLf &
               "            (" & aliasProd & ".id_union IS NOT NULL" & vbCrLf &
               "             AND " & aliasProd & ".fecha_soldado IS NOT NULL" & vbCrLf &
               "             AND YEAR(IFNULL(" & aliasProd & ".fecha_soldado, '1900-01-01')) > 1" & vbCrLf &
               "             AND IFNULL(" & aliasProd & ".soldador1, 0) > 0)" & vbCrLf &
               "        END)"
    End Function

    ''' <summary>
    ''' Scalar subquery for the report date stored as characteristic 91. Each value is trimmed and
    ''' parsed as a yyyy-mm-dd prefix, d/m/yyyy or d-m-yyyy; any other shape becomes NULL. Deleted,
    ''' blank, unparseable rows and rows with a year of 1 or less are skipped. The row with the
    ''' highest id wins, and with no such row the result is NULL.
    ''' </summary>
    Friend Shared Function SqlExprFechaInformeCar91(exprIdInforme As String) As String
        Return "(SELECT (CASE WHEN TRIM(d.valor) REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}' THEN STR_TO_DATE(TRIM(d.valor), '%Y-%m-%d') WHEN TRIM(d.valor) REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4}$' THEN STR_TO_DATE(TRIM(d.valor), '%d/%m/%Y') WHEN TRIM(d.valor) REGEXP '^[0-9]{1,2}-[0-9]{1,2}-[0-9]{4}$' THEN STR_TO_DATE(TRIM(d.valor), '%d-%m-%Y') ELSE NULL END) FROM gstpr_wm_datos_caracteristicas_end_informe d WHERE d.f_eliminar IS NULL AND d.id_caracteristica = 91 AND d.id_end_informe = (" & exprIdInforme & ") AND NULLIF(TRIM(d.valor), '') IS NOT NULL AND (CASE WHEN TRIM(d.valor) REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}' THEN STR_TO_DATE(TRIM(d.valor), '%Y-%m-%d') WHEN TRIM(d.valor) REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4}$' THEN STR_TO_DATE(TRIM(d.valor), '%d/%m/%Y') WHEN TRIM(d.valor) REGEXP '^[0-9]{1,2}-[0-9]{1,2}-[0-9]{4}$' THEN STR_TO_DATE(TRIM(d.valor), '%d-%m-%Y') ELSE NULL END) IS NOT NULL AND YEAR((CASE WHEN TRIM(d.valor) REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}' THEN STR_TO_DATE(TRIM(d.valor), '%Y-%m-%d') WHEN TRIM(d.valor) REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4}$' THEN STR_TO_DATE(TRIM(d.valor), '%d/%m/%Y') WHEN TRIM(d.valor) REGEXP '^[0-9]{1,2}-[0-9]{1,2}-[0-9]{4}$' THEN STR_TO_DATE(TRIM(d.valor), '%d-%m-%Y') ELSE NULL END)) > 1 ORDER BY d.id_datos_caracteristicas_end_informe DESC LIMIT 1)"
    End Function

    ''' <summary>
    ''' Returns an AND EXISTS fragment that keeps rows whose END has a live mapping row with
    ''' flg_subible = 1. aliasEnd must expose id_end.
    ''' </summary>
    Friend Shared Function SqlCondCodEndSubibleLorneRel(aliasEnd As String) As String
        Return " AND EXISTS (SELECT 1 FROM DodoM_lornerel_end_mapeo ep_m WHERE ep_m.id_end = " & aliasEnd & ".id_end AND ep_m.f_eliminar IS NULL AND ep_m.flg_subible = 1)"
    End Function

    ''' <summary>
    ''' Excludes id_end 1 and cod_end Visual. IFNULL lets a NULL id_end pass the first test. A NULL
    ''' cod_end makes the second comparison NULL, so such a row is excluded too.
    ''' </summary>
    Friend Shared Function SqlCondColaExcluirVisual(aliasCola As String) As String
        Return " AND IFNULL(" & aliasCola & ".id_end, 0) <> 1 AND CONVERT(" & aliasCola & ".cod_end USING latin1) <> 'Visual'"
    End Function

    ''' <summary>
    ''' Opens a connection with automatic closing suspended, so several commands or a transaction
    ''' can share it. If it cannot open, it throws with the last open failure or a generic hint.
    ''' Callers pair it with CerrarConexionOperativa in a Finally.
    ''' </summary>
    Private Shared Function AbrirConexionOperativa() As Conexion
        Dim cnx As New Conexion(Nothing)
        cnx.SuspenderAutoCierreConexion()
        If Not cnx.IsOpen() Then
            cnx.AbrirConexion(False)
        End If
        If cnx.conexion Is Nothing OrElse Not cnx.IsOpen() Then
            Throw New InvalidOperationException("Sin conexión a BD. " &
                                                If(String.IsNullOrWhiteSpace(cnx.UltimoFalloAbrirConexion),
                                                   "Compruebe el entorno.", cnx.UltimoFalloAbrirConexion))
        End If
        Return cnx
    End Function

    ''' <summary>
    ''' Resumes automatic closing, then closes. It accepts Nothing, so callers can invoke it from
    ''' Finally even when opening threw.
    ''' </summary>
    Private Shared Sub CerrarConexionOperativa(cnx As Conexion)
        If cnx IsNot Nothing Then
            cnx.ReanudarAutoCierreConexion()
            cnx.CerrarConexion()
        End If
    End Sub

    Private Sub CargarCombosEnd()
        Dim cnx As Conexion = Nothing
        Try
            cnx = AbrirConexionOperativa()
            Dim dt As New DataTable
            Using cmd As New MySqlCommand("SELECT e.id_end, CONVERT(e.cod_end USING latin1) AS cod_end FROM DodoM_lornerel_end_mapeo m INNER JOIN gstpr_wm_end e ON e.id_end = m.id_end AND e.f_eliminar IS NULL WHERE m.f_eliminar IS NULL AND m.flg_subible = 1 ORDER BY CAST(IFNULL(e.orden,'0') AS UNSIGNED), e.cod_end", cnx.conexion)
                cmd.CommandTimeout = TimeoutSeg
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            cboGestionEnd.Items.Clear()
            cboGestionEnd.Items.Add("(todos)")
            For Each dr As DataRow In dt.Rows
                Dim idEnd As Integer = Convert.ToInt32(dr("id_end"), Globalization.CultureInfo.InvariantCulture)
                Dim codEnd As String = Convert.ToString(dr("cod_end"), Globalization.CultureInfo.InvariantCulture)
                cboGestionEnd.Items.Add(New ItemEndCatalogo(idEnd, codEnd))
            Next
            cboGestionEnd.SelectedIndex = 0
        Finally
            CerrarConexionOperativa(cnx)
        End Try
    End Sub

    ''' <summary>
    ''' Special employee only. Lists the distinct RI creators for this asunto whose RI rows are on
    ''' or after the cutoff and already have a report, falling back to "empleado N" when the name is
    ''' blank. Item 0 (id 0) is the default view, and the current tracked id is then reselected so a
    ''' refill keeps it.
    ''' </summary>
    Private Sub CargarCombosSeguimientoECrear()
        If _authIdInt <> EmpleadoCarlosLorneRel OrElse cboGestionSeguimientoECrear Is Nothing Then Return
        Dim cnx As Conexion = Nothing
        Try
            cnx = AbrirConexionOperativa()
            Dim dt As New DataTable
            Using cmd As New MySqlCommand(
                    "SELECT DISTINCT ri.e_crear AS e_crear, " &
                    "IFNULL(NULLIF(TRIM(CONVERT(e.nombre_completo USING latin1)), ''), " &
                    "  CONCAT('empleado ', CAST(ri.e_crear AS CHAR))) AS nombre " &
                    "FROM gstpr_wm_end_requeridos_r_i ri " &
                    "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido " &
                    "  AND rq.f_eliminar IS NULL " &
                    "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union " &
                    "  AND u.f_eliminar IS NULL AND u.f_anular IS NULL " &
                    "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
                    "  AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
                    "LEFT JOIN empleados e ON e.cod_empleado = ri.e_crear " &
                    "WHERE ri.f_eliminar IS NULL AND ri.id_end_informe IS NOT NULL " &
                    "  AND ri.e_crear IS NOT NULL AND ri.e_crear > 0 " &
                    "  AND ri.f_crear >= '2026-07-20 00:00:00' " &
                    "ORDER BY nombre, e_crear",
                    cnx.conexion)
                cmd.CommandTimeout = TimeoutSeg
                cmd.Parameters.AddWithValue("@a", _idAsunto)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            Dim items As New List(Of ItemSeguimientoECrear)
            items.Add(New ItemSeguimientoECrear(0, "(anteriores al 20/07)"))
            For Each dr As DataRow In dt.Rows
                Dim idEcrear As Integer = Convert.ToInt32(dr("e_crear"), Globalization.CultureInfo.InvariantCulture)
                Dim nombre As String = Convert.ToString(dr("nombre"), Globalization.CultureInfo.InvariantCulture).Trim()
                items.Add(New ItemSeguimientoECrear(idEcrear, idEcrear.ToString(Globalization.CultureInfo.InvariantCulture) & " — " & nombre))
            Next
            RellenarComboSeguimiento(cboGestionSeguimientoECrear, items)
            SeleccionarEnCombosSeguimiento(_seguimientoECrear)
        Finally
            CerrarConexionOperativa(cnx)
        End Try
    End Sub

    Private Shared Sub RellenarComboSeguimiento(cbo As ComboBox, items As List(Of ItemSeguimientoECrear))
        If cbo Is Nothing Then Return
        cbo.Items.Clear()
        For Each it In items
            cbo.Items.Add(it)
        Next
        If cbo.Items.Count > 0 Then cbo.SelectedIndex = 0
    End Sub

    Private Sub SeleccionarEnCombosSeguimiento(eCrear As Integer)
        SeleccionarComboSeguimiento(cboGestionSeguimientoECrear, eCrear)
    End Sub

    ''' <summary>
    ''' Selects the item whose Id equals eCrear, or falls back to index 0 when none matches.
    ''' </summary>
    Private Shared Sub SeleccionarComboSeguimiento(cbo As ComboBox, eCrear As Integer)
        If cbo Is Nothing OrElse cbo.Items.Count = 0 Then Return
        For i As Integer = 0 To cbo.Items.Count - 1
            Dim item As ItemSeguimientoECrear = TryCast(cbo.Items(i), ItemSeguimientoECrear)
            If item IsNot Nothing AndAlso item.Id = eCrear Then
                cbo.SelectedIndex = i
                Return
            End If
        Next
        cbo.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Copies the chosen creator id into _seguimientoECrear (0 when nothing is selected), reselects
    ''' it to normalize the combo, and reloads. The query builders read the field, not the combo, so
    ''' a new choice only takes effect after Ver cola.
    ''' </summary>
    Private Sub VerColaSeguimientoClick(sender As Object, e As EventArgs)
        If _authIdInt <> EmpleadoCarlosLorneRel Then Return
        Dim item As ItemSeguimientoECrear = TryCast(cboGestionSeguimientoECrear?.SelectedItem, ItemSeguimientoECrear)
        _seguimientoECrear = If(item Is Nothing, 0, item.Id)
        SeleccionarEnCombosSeguimiento(_seguimientoECrear)
        CargarGridGestion()
    End Sub

    ''' <summary>
    ''' The EmpleadoCarlosLorneRel user with no tracked creator sees RI rows created before
    ''' SqlLiteralCorteRiFCrear. Everyone else, including that user while tracking a creator, sees
    ''' rows created on or after it.
    ''' </summary>
    Private Function SqlCondRiAliasFCrearCorte(aliasRi As String) As String
        If _authIdInt = EmpleadoCarlosLorneRel AndAlso _seguimientoECrear <= 0 Then
            Return vbLf &
                   "    AND " & aliasRi & ".f_crear < " & SqlLiteralCorteRiFCrear
        End If
        Return vbLf &
               "    AND " & aliasRi & ".f_crear >= " & SqlLiteralCorteRiFCrear
    End Function

    Private Function SqlFiltroPropietarioPorInforme(aliasOTablaCola As String) As String
        Dim aliasInforme As String = aliasOTablaCola
        Dim condRiCorte As String = SqlCondRiAliasFCrearCorte("ri_vis")
        Dim base As String =
            " AND EXISTS (" &
            "SELECT 1 FROM gstpr_wm_end_requeridos rq_vis " &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri_vis ON ri_vis.id_end_requerido = rq_vis.id_end_requerido " &
            "  AND ri_vis.f_eliminar IS NULL AND ri_vis.id_end_informe IS NOT NULL " &
            "INNER JOIN gstpr_wm_end_informes inf_vis ON inf_vis.id_end_informe = ri_vis.id_end_informe " &
            "  AND inf_vis.f_eliminar IS NULL " &
            "WHERE rq_vis.id_union = " & aliasInforme & ".id_union AND rq_vis.f_eliminar IS NULL " &
            "  AND ri_vis.id_end_informe = " & aliasInforme & ".id_informe" & condRiCorte
        If _authIdInt = EmpleadoCarlosLorneRel AndAlso _seguimientoECrear > 0 Then
            Return base & " AND ri_vis.e_crear = @auth_cola)"
        End If
        If _authIdInt = EmpleadoCarlosLorneRel Then Return base & ")"
        If _veTodaCola Then Return base & ")"
        Return base & " AND ri_vis.e_crear = @auth_cola)"
    End Function

    ''' <summary>
    ''' While EmpleadoCarlosLorneRel tracks a creator, the creator's e_crear replaces the user's own
    ''' id in the ownership filter.
    ''' </summary>
    Private Function AuthColaParametro() As Integer
        If _authIdInt = EmpleadoCarlosLorneRel AndAlso _seguimientoECrear > 0 Then Return _seguimientoECrear
        Return _authIdInt
    End Function

    ''' <summary>
    ''' This must stay in step with SqlFiltroPropietarioPorInforme. The parameter is needed for the
    ''' tracked-creator mode and for users who do not see the whole queue. It is not needed for the
    ''' EmpleadoCarlosLorneRel default view or when _veTodaCola is set.
    ''' </summary>
    Private Function RequiereParamAuthCola() As Boolean
        If _authIdInt = EmpleadoCarlosLorneRel AndAlso _seguimientoECrear > 0 Then Return True
        If _authIdInt = EmpleadoCarlosLorneRel Then Return False
        Return Not _veTodaCola
    End Function

    ''' <summary>
    ''' Builds the WHERE clause and adds each parameter to cmd as its condition is appended, so it
    ''' must be called once per fresh command. ignorarEstado lets AutorizarPrimeras supply its own
    ''' estado test.
    ''' </summary>
    Private Function SqlWhereGestion(cmd As MySqlCommand, Optional ignorarEstado As Boolean = False) As String
        Dim w As New Text.StringBuilder(" WHERE c.id_asunto = @a AND c.f_eliminar IS NULL")
        cmd.Parameters.AddWithValue("@a", _idAsunto)

        Dim condPropietario As String = SqlFiltroPropietarioPorInforme("c")
        If Not String.IsNullOrEmpty(condPropietario) Then
            w.Append(condPropietario)
        End If
        ' Binding follows RequiereParamAuthCola, which matches the cases where the ownership
        ' fragment refers to @auth_cola.
        If RequiereParamAuthCola() Then
            cmd.Parameters.AddWithValue("@auth_cola", AuthColaParametro())
        End If
        Dim estadoSel As String = Convert.ToString(cboGestionEstado.SelectedItem, Globalization.CultureInfo.InvariantCulture)
        If Not ignorarEstado AndAlso Not String.IsNullOrWhiteSpace(estadoSel) AndAlso estadoSel <> "(todos)" Then
            w.Append(" AND c.estado = @f_estado") : cmd.Parameters.AddWithValue("@f_estado", estadoSel)
        End If
        If cboGestionEnd IsNot Nothing AndAlso cboGestionEnd.SelectedIndex > 0 Then
            Dim itemEnd As ItemEndCatalogo = TryCast(cboGestionEnd.SelectedItem, ItemEndCatalogo)
            If itemEnd IsNot Nothing AndAlso itemEnd.IdEnd > 0 Then
                w.Append(" AND c.id_end = @f_id_end") : cmd.Parameters.AddWithValue("@f_id_end", itemEnd.IdEnd)
            Else
                w.Append(" AND c.cod_end = CONVERT(@f_end USING latin1)") : cmd.Parameters.AddWithValue("@f_end", Convert.ToString(cboGestionEnd.SelectedItem, Globalization.CultureInfo.InvariantCulture))
            End If
        End If
        ' Batch is an exact match on the trimmed text, unlike the grid's substring quick filters.
        If Not String.IsNullOrWhiteSpace(txtGestionBatch.Text) Then
            w.Append(" AND c.cod_batch = CONVERT(@f_batch USING latin1)") : cmd.Parameters.AddWithValue("@f_batch", txtGestionBatch.Text.Trim())
        End If
        ' This is the same expression the SELECT shows as fecha_informe, so the date range filters
        ' the dates the user sees. The picker values are passed with their time part removed.
        Dim exprFechaInforme As String = "IFNULL(" & SqlExprFechaInformeCar91("c.id_informe") & ", c.fecha_informe)"
        If chkGestionFechaDesde.Checked Then
            w.Append(" AND " & exprFechaInforme & " >= @f_desde") : cmd.Parameters.AddWithValue("@f_desde", dtpGestionFechaDesde.Value.Date)
        End If
        If chkGestionFechaHasta.Checked Then
            w.Append(" AND " & exprFechaInforme & " <= @f_hasta") : cmd.Parameters.AddWithValue("@f_hasta", dtpGestionFechaHasta.Value.Date)
        End If
        ' Visual rows are excluded unless the checkbox is ticked.
        If Not (If(chkGestionIncluirVisual Is Nothing, False, chkGestionIncluirVisual.Checked)) Then
            w.Append(SqlCondColaExcluirVisual("c"))
        End If
        Dim itemErr = TryCast(If(cboGestionTipoError IsNot Nothing, cboGestionTipoError.SelectedItem, Nothing), ItemTipoErrorResultado)
        AppendFiltroTipoErrorResultado(w, cmd, itemErr)
        Return w.ToString()
    End Function

    ''' <summary>
    ''' Builds the filtered SELECT on a fresh command, fills a DataTable, adds the derived conflict
    ''' columns, and rebinds while keeping the quick filters. It then reapplies headers and box
    ''' positions and writes the summary label. Errors are shown in a dialog, and an error before
    ''' rebinding leaves the previous rows bound. The connection and wait cursor are released in
    ''' Finally.
    ''' </summary>
    Private Sub CargarGridGestion()
        Dim cnx As Conexion = Nothing
        Me.UseWaitCursor = True
        Try
            cnx = AbrirConexionOperativa()
            Dim dt As New DataTable
            Using cmd As New MySqlCommand
                cmd.Connection = cnx.conexion
                cmd.CommandTimeout = TimeoutSeg
                ' Called before CommandText is set because it adds parameters to cmd; its text is
                ' spliced in after the joins below.
                Dim sqlWhere As String = SqlWhereGestion(cmd)
                ' cod_informe falls back to the report table's code when the queue value is empty.
                ' rep_lornerel_wdump and fecha_lornerel_wdump feed
                ' EnriquecerColumnasConflictoInforme and are then hidden.
                cmd.CommandText = "SELECT c.id_cola, c.estado, c.cod_isometrico, c.cod_tramo, c.cod_union, c.cod_end, c.cod_batch," &
                    " IFNULL(NULLIF(CONVERT(c.cod_informe USING latin1), '')," &
                    "   (SELECT CONVERT(inf.cod_end_informe USING latin1) FROM gstpr_wm_end_informes inf" &
                    "    WHERE inf.id_end_informe = c.id_informe AND inf.f_eliminar IS NULL LIMIT 1)) AS cod_informe," &
                    " IFNULL(" & SqlExprFechaInformeCar91("c.id_informe") & ", c.fecha_informe) AS fecha_informe," &
                    " c.resultado," &
                    " IFNULL(CAST(emp_sold.cod_soldador_Portugal AS CHAR), '') AS soldador," &
                    " " & SqlExprUnionProducida("p", "bg") & " AS producida_jalnovio," &
                    " c.e_crear, c.e_autorizar, c.intentos, c.resultado_subida, c.f_subida," &
                    " c.id_union, c.id_informe," &
                    " IFNULL(CONVERT(c.rep_lornerel USING latin1), '') AS rep_lornerel_wdump," &
                    " IFNULL(CONVERT(c.fecha_lornerel USING latin1), '') AS fecha_lornerel_wdump" &
                    " FROM DodoM_lornerel_cola_subida c" &
                    " LEFT JOIN gstpr_wm_uniones u ON u.id_union = c.id_union AND u.f_eliminar IS NULL" &
                    " LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = c.id_union AND p.f_eliminar IS NULL" &
                    " LEFT JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales bg" &
                    "   ON bg.id_union = c.id_union AND bg.f_eliminar IS NULL" &
                    " LEFT JOIN empleados emp_sold ON emp_sold.cod_empleado = p.soldador1" &
                    sqlWhere &
                    " AND u.id_union IS NOT NULL" &
                    " ORDER BY c.id_cola LIMIT " & MaxFilasGrid.ToString(Globalization.CultureInfo.InvariantCulture)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            ' Enrichment runs before binding so the added columns get grid columns. Header setup
            ' and box placement run after binding.
            EnriquecerColumnasConflictoInforme(dt)
            EnlazarTablaConFiltro(bsGestion, dgvGestion, dt, _txtFiltroRapidoGestion, _suprimirFiltroGestion)
            ConfigurarCabecerasGestion(dgvGestion)
            PosicionarFiltroRapido(dgvGestion, pnlFiltroRapidoGestion, _txtFiltroRapidoGestion)
            Dim modoVer As String
            If _authIdInt = EmpleadoCarlosLorneRel AndAlso _seguimientoECrear > 0 Then
                modoVer = "[seguimiento ri.e_crear=" & _seguimientoECrear.ToString(Globalization.CultureInfo.InvariantCulture) & " ≥20/07] "
            ElseIf _authIdInt = EmpleadoCarlosLorneRel Then
                modoVer = "[RI < 20/07, todas] "
            ElseIf _veTodaCola Then
                modoVer = "[toda la cola ≥20/07] "
            Else
                modoVer = "[mi cola RI ≥20/07] "
            End If
            ' Composed inside the Try because ConsultarResumenCola reuses cnx, which Finally
            ' closes. The label combines the scope tag, the filtered count, the asunto-wide state
            ' counts and the last sync text.
            lblGestionResumen.Text = modoVer &
                "Filtro actual: " & dt.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " filas mostradas" &
                    If(dt.Rows.Count >= MaxFilasGrid, " (límite " & MaxFilasGrid.ToString(Globalization.CultureInfo.InvariantCulture) & ")", "") & " · " &
                "Cola del asunto: " & ConsultarResumenCola(cnx, _idAsunto) &
                    If(String.IsNullOrEmpty(_ultimaSincronizacion), "", " · " & _ultimaSincronizacion)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar la cola: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            CerrarConexionOperativa(cnx)
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>
    ''' Returns early when an item named ep_cola_nueva_tarea already exists, so the menu item and
    ''' the CellMouseDown handler are added once per menu. The new item goes first, followed by a
    ''' separator when other items exist.
    ''' </summary>
    Private Sub AsegurarMenuTareaGestion()
        If dgvGestion Is Nothing OrElse dgvGestion.IsDisposed Then Return
        Dim menu = dgvGestion.ContextMenuStrip
        If menu Is Nothing Then
            menu = New ContextMenuStrip()
            dgvGestion.ContextMenuStrip = menu
        End If
        For Each it In menu.Items
            If String.Equals(DirectCast(it, ToolStripItem).Name, "ep_cola_nueva_tarea", StringComparison.Ordinal) Then Return
        Next
        Dim mnuNueva As New ToolStripMenuItem("Añadir tarea pendiente…") With {.Name = "ep_cola_nueva_tarea"}
        AddHandler mnuNueva.Click, AddressOf OnAnadirTareaPendienteCola
        menu.Items.Insert(0, mnuNueva)
        If menu.Items.Count > 1 AndAlso Not (TypeOf menu.Items(1) Is ToolStripSeparator) Then
            menu.Items.Insert(1, New ToolStripSeparator())
        End If
        AddHandler dgvGestion.CellMouseDown, AddressOf OnGestionCellMouseDown
    End Sub

    ''' <summary>
    ''' A right-click on a row that is not selected replaces the selection with that row, so the
    ''' menu acts on what was clicked. A right-click inside an existing multi-row selection keeps
    ''' that selection.
    ''' </summary>
    Private Sub OnGestionCellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs)
        If e.Button = MouseButtons.Right AndAlso e.RowIndex >= 0 AndAlso dgvGestion IsNot Nothing AndAlso
            Not dgvGestion.Rows(e.RowIndex).Selected Then
            Try
                dgvGestion.ClearSelection()
                dgvGestion.Rows(e.RowIndex).Selected = True
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Trimmed text of a column, or an empty string when the row, the column or the value is
    ''' missing.
    ''' </summary>
    Private Shared Function TextoColaFila(drv As DataRowView, col As String) As String
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains(col) OrElse drv.Row.IsNull(col) Then Return ""
        Return Convert.ToString(drv(col), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Parses a column as Long with invariant rules; missing, NULL or unparseable values give 0.
    ''' </summary>
    Private Shared Function EnteroColaFila(drv As DataRowView, col As String) As Long
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains(col) OrElse drv.Row.IsNull(col) Then Return 0
        Dim v As Long
        Long.TryParse(Convert.ToString(drv(col), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>
    ''' Opens the task dialog for the current row. It always passes a LORNEREL context (union,
    ''' report, queue id and a readable reference) and, when the row has a report id, a second
    ''' INFORME context. The dialog is awaited, and a non-empty result replaces the summary label
    ''' text.
    ''' </summary>
    Private Async Sub OnAnadirTareaPendienteCola(sender As Object, e As EventArgs)
        If dgvGestion Is Nothing OrElse dgvGestion.CurrentRow Is Nothing Then
            MessageBox.Show("Seleccione una fila de la cola.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim drv = TryCast(dgvGestion.CurrentRow.DataBoundItem, DataRowView)
        If drv Is Nothing Then Return
        Dim codIso As String = TextoColaFila(drv, "cod_isometrico")
        Dim codInf As String = TextoColaFila(drv, "cod_informe")
        Dim idInf As Integer = CInt(EnteroColaFila(drv, "id_informe"))
        Dim defs As New List(Of MiActividadTareasConsultas.ContextoNuevaTarea) From {
            New MiActividadTareasConsultas.ContextoNuevaTarea With {
                .OrigenTipo = "LORNEREL",
                .IdUnion = CInt(EnteroColaFila(drv, "id_union")),
                .IdEndInforme = idInf,
                .IdColaLorneRel = EnteroColaFila(drv, "id_cola"),
                .CodIsometrico = codIso,
                .Referencia = MiActividadTareasConsultas.ReferenciaUnion(codIso, TextoColaFila(drv, "cod_union"), TextoColaFila(drv, "cod_end")) &
                    " · " & MiActividadTareasConsultas.ReferenciaInforme(codInf) &
                    " · " & TextoColaFila(drv, "estado")}}
        ' A report id of 0 means no linked report, so only the queue context is offered.
        If idInf > 0 Then
            defs.Add(New MiActividadTareasConsultas.ContextoNuevaTarea With {
                .OrigenTipo = "INFORME", .IdEndInforme = idInf,
                .Referencia = MiActividadTareasConsultas.ReferenciaInforme(codInf)})
        End If
        Dim fz As New Funciones(_idAsunto.ToString(Globalization.CultureInfo.InvariantCulture), _authId, "")
        Dim resultado As String = Await MiActividadDlgTarea.NuevaAsync(Me, fz, _authId, _idAsunto, defs)
        If resultado <> "" AndAlso lblGestionResumen IsNot Nothing Then lblGestionResumen.Text = resultado
    End Sub

    ''' <summary>
    ''' Collects id_cola from selected rows whose loaded estado is one of the given states, ignoring
    ''' case. That estado can be stale, so the UPDATE checks it again in SQL.
    ''' </summary>
    Private Function IdsSeleccionPorEstado(ParamArray estados() As String) As List(Of Long)
        Dim ids As New List(Of Long)
        If dgvGestion Is Nothing OrElse dgvGestion.SelectedRows.Count = 0 Then Return ids
        For Each dgvRow As DataGridViewRow In dgvGestion.SelectedRows
            Dim drv As DataRowView = TryCast(dgvRow.DataBoundItem, DataRowView)
            If drv Is Nothing Then Continue For
            Dim est As String = Convert.ToString(drv("estado"), Globalization.CultureInfo.InvariantCulture)
            If estados.Contains(est, StringComparer.OrdinalIgnoreCase) Then
                ids.Add(Convert.ToInt64(drv("id_cola"), Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        Return ids
    End Function

    Private Function CambiarEstadoPorIds(ids As IList(Of Long), estadoOrigen As String, estadoDestino As String) As Integer
        If ids Is Nothing OrElse ids.Count = 0 Then Return 0
        Dim cnx As Conexion = Nothing
        Try
            cnx = AbrirConexionOperativa()
            Dim lista As String = String.Join(",", ids.Select(Function(i) i.ToString(Globalization.CultureInfo.InvariantCulture)))
            Dim extraSet As String = ""
            ' Moving to AUTORIZADO records who authorized and moving to PENDIENTE clears it; any
            ' other target leaves e_autorizar unchanged.
            If String.Equals(estadoDestino, "AUTORIZADO", StringComparison.OrdinalIgnoreCase) Then
                extraSet = ", e_autorizar = @e_aut"
            ElseIf String.Equals(estadoDestino, "PENDIENTE", StringComparison.OrdinalIgnoreCase) Then
                extraSet = ", e_autorizar = NULL"
            End If
            ' The UPDATE has no alias, so the table name itself fills the place where the fragment
            ' expects the queue's id_union and id_informe.
            Dim condPropietario As String = SqlFiltroPropietarioPorInforme("DodoM_lornerel_cola_subida")
            Using cmd As New MySqlCommand("UPDATE DodoM_lornerel_cola_subida" &
                " SET estado = @destino" & extraSet &
                " WHERE id_asunto = @a AND f_eliminar IS NULL AND estado = @origen AND id_cola IN (" & lista & ")" &
                condPropietario, cnx.conexion)
                cmd.CommandTimeout = TimeoutSeg
                cmd.Parameters.AddWithValue("@a", _idAsunto)
                cmd.Parameters.AddWithValue("@origen", estadoOrigen)
                cmd.Parameters.AddWithValue("@destino", estadoDestino)
                If extraSet.Contains("@e_aut") Then
                    ' An unparsed user id stores NULL rather than 0.
                    If _authIdInt > 0 Then
                        cmd.Parameters.AddWithValue("@e_aut", _authIdInt)
                    Else
                        cmd.Parameters.AddWithValue("@e_aut", DBNull.Value)
                    End If
                End If
                If RequiereParamAuthCola() Then
                    cmd.Parameters.AddWithValue("@auth_cola", AuthColaParametro())
                End If
                Return cmd.ExecuteNonQuery()
            End Using
        Finally
            CerrarConexionOperativa(cnx)
        End Try
    End Function

    ''' <summary>
    ''' Offers a robot launch only when at least one row was authorized. The first argument is at
    ''' least 5: 2 authorized rows pass 5, while 30 pass 30.
    ''' </summary>
    Private Sub TrasAutorizarLanzarRobot(nAutorizadas As Integer)
        If nAutorizadas <= 0 Then Return
        If MessageBox.Show(Me,
            "Se autorizaron " & nAutorizadas.ToString(Globalization.CultureInfo.InvariantCulture) & " fila(s)." & vbCrLf &
            "¿Lanzar LorneRelRobot ahora? (MFA en el móvil si la sesión Chromium está caducada)",
            "Lanzar robot", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Cursor.Current = Cursors.WaitCursor
            Dim outcome As String
            Try
                outcome = LorneRel_RobotLauncher.LanzarAutorizados(Math.Max(nAutorizadas, 5), False, _authIdInt, _authIdInt, Me, False, _idAsunto, False, False, False)
            Finally
                Cursor.Current = Cursors.Default
            End Try
            Dim ico As MessageBoxIcon = If(outcome.StartsWith("Robot lanzado", StringComparison.OrdinalIgnoreCase) AndAlso
                outcome.IndexOf("terminó al instante", StringComparison.OrdinalIgnoreCase) < 0,
                MessageBoxIcon.Information, MessageBoxIcon.Warning)
            LorneRel_UiDialogos.Mostrar(outcome, "LorneRelRobot", MessageBoxButtons.OK, ico, Me)
        End If
    End Sub

    ''' <summary>
    ''' Splits the selected ERROR rows by whether resultado_subida mentions DISTINTO. With
    ''' soloDistinto True it returns the rows that do; with False it returns the rest. Rows in any
    ''' other state are left out of both.
    ''' </summary>
    Private Function IdsSeleccionErrorPorDistinto(soloDistinto As Boolean) As List(Of Long)
        Dim ids As New List(Of Long)
        If dgvGestion Is Nothing OrElse dgvGestion.SelectedRows.Count = 0 Then Return ids
        For Each dgvRow As DataGridViewRow In dgvGestion.SelectedRows
            Dim drv As DataRowView = TryCast(dgvRow.DataBoundItem, DataRowView)
            If drv Is Nothing Then Continue For
            Dim est As String = Convert.ToString(drv("estado"), Globalization.CultureInfo.InvariantCulture)
            If Not String.Equals(est, "ERROR", StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim resultado As String = ""
            If drv.Row.Table.Columns.Contains("resultado_subida") AndAlso Not drv.Row.IsNull("resultado_subida") Then
                resultado = Convert.ToString(drv("resultado_subida"), Globalization.CultureInfo.InvariantCulture)
            End If
            Dim esDistinto As Boolean = EsResultadoDistinto(resultado)
            If soloDistinto = esDistinto Then ids.Add(Convert.ToInt64(drv("id_cola"), Globalization.CultureInfo.InvariantCulture))
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Gathers three selections: PENDIENTE rows, recoverable ERROR rows and DISTINTO ERROR rows.
    ''' Each ERROR group gets its own prompt, where Cancel aborts everything and No skips only that
    ''' group; the DISTINTO prompt defaults to No. Unless cancelled, PENDIENTE rows are authorized,
    ''' the grid reloads, and the robot is offered for the total.
    ''' </summary>
    Private Sub AutorizarSeleccion(sender As Object, e As EventArgs)
        Dim idsPendientes As List(Of Long) = IdsSeleccionPorEstado("PENDIENTE")
        Dim idsError As List(Of Long) = IdsSeleccionErrorPorDistinto(soloDistinto:=False)
        Dim idsDistinto As List(Of Long) = IdsSeleccionErrorPorDistinto(soloDistinto:=True)
        If idsPendientes.Count = 0 AndAlso idsError.Count = 0 AndAlso idsDistinto.Count = 0 Then
            MessageBox.Show(Me, "Seleccione filas en estado PENDIENTE (o ERROR para reintento).", "Autorizar selección", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim autErrorSel As Boolean = False
        Dim autDistintoSel As Boolean = False
        If idsError.Count > 0 Then
            Dim ansErr As DialogResult = MessageBox.Show(Me,
                "La selección incluye " & idsError.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " fila(s) en ERROR recuperable (no DISTINTO)." & vbCrLf &
                "¿Reautorizarlas para reintento (ERROR → AUTORIZADO)?",
                "Reautorizar filas en ERROR",
                MessageBoxButtons.YesNoCancel,
                MessageBoxIcon.Question)
            If ansErr = DialogResult.Cancel Then Return
            autErrorSel = (ansErr = DialogResult.Yes)
        End If

        If idsDistinto.Count > 0 Then
            Dim ansDist As DialogResult = MessageBox.Show(Me,
                "Hay " & idsDistinto.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " fila(s) DISTINTO: LorneRel ya tiene OTRO informe (ver columna «informe LorneRel» / resultado_subida)." & vbCrLf &
                "El robot NUNCA sobrescribe Rep/Fecha/Acc en esos casos (vuelve a ERROR «no se toca»)." & vbCrLf &
                "No se recomienda reautorizarlas. ¿Reautorizar DISTINTO de todos modos?",
                "DISTINTO — no sobrescribir LorneRel",
                MessageBoxButtons.YesNoCancel,
                MessageBoxIcon.Warning,
                MessageBoxDefaultButton.Button2)
            If ansDist = DialogResult.Cancel Then Return
            autDistintoSel = (ansDist = DialogResult.Yes)
        End If

        Try
            ' Each call is its own statement on its own connection with no shared transaction, so
            ' a failure in a later call does not undo the earlier ones.
            Dim nAut As Integer = CambiarEstadoPorIds(idsPendientes, "PENDIENTE", "AUTORIZADO")
            Dim nReautError As Integer = 0
            If autErrorSel Then nReautError += CambiarEstadoPorIds(idsError, "ERROR", "AUTORIZADO")
            If autDistintoSel Then nReautError += CambiarEstadoPorIds(idsDistinto, "ERROR", "AUTORIZADO")
            Dim nTotalAut As Integer = nAut + nReautError
            MessageBox.Show(Me,
                "Autorizadas: " & nAut.ToString(Globalization.CultureInfo.InvariantCulture) & " desde PENDIENTE" &
                    If(nReautError > 0, " · " & nReautError.ToString(Globalization.CultureInfo.InvariantCulture) & " reautorizadas desde ERROR", "") &
                    If(idsDistinto.Count > 0 AndAlso Not autDistintoSel, " · " & idsDistinto.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " DISTINTO omitidas (web intacta)", "") &
                    " · e_autorizar=" & _authId & ".",
                "Autorizar selección", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CargarGridGestion()
            TrasAutorizarLanzarRobot(nTotalAut)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al autorizar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reverts selected AUTORIZADO rows to PENDIENTE and clears e_autorizar. Rows in any other
    ''' state are ignored, and no robot launch is offered.
    ''' </summary>
    Private Sub QuitarAutorizacionSeleccion(sender As Object, e As EventArgs)
        Dim ids As List(Of Long) = IdsSeleccionPorEstado("AUTORIZADO")
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Seleccione filas en estado AUTORIZADO.", "Quitar autorización", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            Dim n As Integer = CambiarEstadoPorIds(ids, "AUTORIZADO", "PENDIENTE")
            MessageBox.Show(Me, "Autorización retirada a " & n.ToString(Globalization.CultureInfo.InvariantCulture) & " fila(s).", "Quitar autorización", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CargarGridGestion()
        Catch ex As Exception
            MessageBox.Show(Me, "Error al quitar autorización: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Authorizes the N PENDIENTE rows with the lowest id_cola that match the current server-side
    ''' filters, ignoring the estado combo. With 12 matching PENDIENTE rows and N = 5, the five
    ''' smallest ids change. The client-side quick filters are not part of this SQL, so they do not
    ''' narrow it.
    ''' </summary>
    Private Sub AutorizarPrimeras(sender As Object, e As EventArgs)
        Dim n As Integer = CInt(nudAutorizarPrimeras.Value)
        Dim msg As String =
            "Se autorizarán las " & n.ToString(Globalization.CultureInfo.InvariantCulture) & " filas PENDIENTE más antiguas del filtro actual (PENDIENTE → AUTORIZADO)." & vbCrLf &
            "e_autorizar = " & _authId & vbCrLf &
            "¿Continuar?"
        If MessageBox.Show(Me, msg, "Autorizar N primeras", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Dim cnx As Conexion = Nothing
        Try
            cnx = AbrirConexionOperativa()
            Dim afectadas As Integer
            Using cmd As New MySqlCommand()
                cmd.Connection = cnx.conexion
                cmd.CommandTimeout = TimeoutSeg
                Dim sqlWhere As String = SqlWhereGestion(cmd, ignorarEstado:=True)
                ' MySQL accepts ORDER BY and LIMIT on a single-table UPDATE. The alias c is
                ' required because the WHERE text refers to c.
                cmd.CommandText = "UPDATE DodoM_lornerel_cola_subida c" &
                    " SET c.estado = 'AUTORIZADO', c.e_autorizar = @e_aut" &
                    sqlWhere & " AND c.estado = 'PENDIENTE'" &
                    " ORDER BY c.id_cola LIMIT " & n.ToString(Globalization.CultureInfo.InvariantCulture)
                If _authIdInt > 0 Then
                    cmd.Parameters.AddWithValue("@e_aut", _authIdInt)
                Else
                    cmd.Parameters.AddWithValue("@e_aut", DBNull.Value)
                End If
                afectadas = cmd.ExecuteNonQuery()
            End Using
            MessageBox.Show(Me, "Autorizadas " & afectadas.ToString(Globalization.CultureInfo.InvariantCulture) & " fila(s).", "Autorizar N primeras", MessageBoxButtons.OK, MessageBoxIcon.Information)
            CargarGridGestion()
            TrasAutorizarLanzarRobot(afectadas)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al autorizar N primeras: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            CerrarConexionOperativa(cnx)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the asunto's live rows per state with SUM over boolean expressions, plus a control
    ''' group whose states come from LorneRelColaSincronizacion.EstadosControl. SUM over no rows is
    ''' NULL, which is read as 0. A result might read "3 pendientes / 1 autorizados / 0 subidos / 2
    ''' error (1 en proceso)"; the in-process and control parts appear only when above 0.
    ''' </summary>
    Public Shared Function ConsultarResumenCola(cnx As Conexion, idAsunto As Integer) As String
        Using cmd As New MySqlCommand("SELECT" &
            " SUM(estado = 'PENDIENTE') AS pendientes," &
            " SUM(estado = 'AUTORIZADO') AS autorizados," &
            " SUM(estado = 'EN_PROCESO') AS en_proceso," &
            " SUM(estado = 'SUBIDO') AS subidos," &
            " SUM(estado = 'ERROR') AS con_error," &
            " SUM(estado IN ('" & String.Join("','", LorneRelColaSincronizacion.EstadosControl) & "')) AS control" &
            " FROM DodoM_lornerel_cola_subida WHERE id_asunto = @a AND f_eliminar IS NULL", cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            Using rd As MySqlDataReader = cmd.ExecuteReader()
                ' An aggregate query returns one row even for an empty asunto, so this fallback
                ' only covers a reader that yields no row at all.
                If Not rd.Read() Then Return "0 pendientes / 0 autorizados / 0 subidos / 0 error"
                Dim pendientes As Integer = If(rd.IsDBNull(0), 0, Convert.ToInt32(rd.GetValue(0), Globalization.CultureInfo.InvariantCulture))
                Dim autorizados As Integer = If(rd.IsDBNull(1), 0, Convert.ToInt32(rd.GetValue(1), Globalization.CultureInfo.InvariantCulture))
                Dim enProceso As Integer = If(rd.IsDBNull(2), 0, Convert.ToInt32(rd.GetValue(2), Globalization.CultureInfo.InvariantCulture))
                Dim subidos As Integer = If(rd.IsDBNull(3), 0, Convert.ToInt32(rd.GetValue(3), Globalization.CultureInfo.InvariantCulture))
                Dim errores As Integer = If(rd.IsDBNull(4), 0, Convert.ToInt32(rd.GetValue(4), Globalization.CultureInfo.InvariantCulture))
                Dim control As Integer = If(rd.IsDBNull(5), 0, Convert.ToInt32(rd.GetValue(5), Globalization.CultureInfo.InvariantCulture))
                Return pendientes.ToString(Globalization.CultureInfo.InvariantCulture) & " pendientes / " &
                    autorizados.ToString(Globalization.CultureInfo.InvariantCulture) & " autorizados / " &
                    subidos.ToString(Globalization.CultureInfo.InvariantCulture) & " subidos / " &
                    errores.ToString(Globalization.CultureInfo.InvariantCulture) & " error" &
                    If(enProceso > 0, " (" & enProceso.ToString(Globalization.CultureInfo.InvariantCulture) & " en proceso)", "") &
                    If(control > 0, " · " & control.ToString(Globalization.CultureInfo.InvariantCulture) & " en control", "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Validates the selection, then shows LorneRelDlgSobrescritura with the first candidate's
    ''' values standing for the whole group. A confirmed dialog writes the snapshots and state
    ''' changes and reloads the grid. It then offers an overwrite-mode robot pass with No as the
    ''' default button.
    ''' </summary>
    Private Sub SobrescribirSeleccion(sender As Object, e As EventArgs)
        If Not _puedeSobrescribir Then Return

        ' The checks below run in a fixed order: no candidates, multi-report cells, missing
        ' JalnoVio data, then mixed groups. Each failed check shows one message and aborts before
        ' anything is written.
        Dim candidatos As List(Of CandidatoSobrescritura) = LeerCandidatosSobrescritura()
        If candidatos.Count = 0 Then
            MessageBox.Show(Me,
                "Seleccione filas en las que LorneRel ya tenga OTRO informe: estado ERROR «DISTINTO» o NOMBRE_DISTINTO, con la columna «informe LorneRel» rellena." & vbCrLf & vbCrLf &
                "Si esa columna está vacía no sabemos contra qué se compara, y sin eso no se autoriza nada.",
                "Sobrescribir en LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' A "/" in the LorneRel cell means more than one report is stored there. Rows like this
        ' are refused as a whole; they are not partially replaced.
        Dim conComas = candidatos.Where(Function(c) c.RepLorneRel.Contains("/")).ToList()
        If conComas.Count > 0 Then
            MessageBox.Show(Me,
                conComas.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
                " fila(s) tienen varios informes en la misma celda de LorneRel (separados por «/»)." & vbCrLf &
                "Ejemplo: " & conComas(0).RepLorneRel & vbCrLf & vbCrLf &
                "Sobrescribirlas borraría referencias que no son nuestras, así que no se permite. " &
                "Quítelas de la selección.",
                "Sobrescribir en LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' A candidate needs both a JalnoVio report code and a parsed report date. FechaNueva is
        ' Nothing when fecha_informe is missing, NULL or fails to parse, so those rows stop here.
        Dim sinDatosNew = candidatos.Where(Function(c) c.RepNuevo.Length = 0 OrElse Not c.FechaNueva.HasValue).ToList()
        If sinDatosNew.Count > 0 Then
            MessageBox.Show(Me,
                sinDatosNew.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
                " fila(s) no tienen informe o fecha en JalnoVio: no hay nada con lo que sustituir." & vbCrLf &
                "Primera: " & sinDatosNew(0).Etiqueta,
                "Sobrescribir en LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' ClaveGrupo joins the LorneRel report, the LorneRel date, the new report and the new
        ' date, each trimmed and upper-cased, and compares them case-insensitively. For example,
        ' "r1", "", "n2" and no date give "R1||N2|". Rows that differ in any of the four parts
        ' fall into separate groups, and the dialog below only shows candidates(0)'s values.
        Dim grupos = candidatos.GroupBy(Function(c) c.ClaveGrupo).ToList()
        If grupos.Count > 1 Then
            MessageBox.Show(Me,
                "La selección mezcla " & grupos.Count.ToString(Globalization.CultureInfo.InvariantCulture) &
                " sustituciones distintas." & vbCrLf & vbCrLf &
                "Solo se autorizan juntas las filas que cambian el MISMO valor de LorneRel por el MISMO valor de JalnoVio, " &
                "para que un único motivo las explique todas." & vbCrLf &
                "Seleccione un grupo cada vez.",
                "Sobrescribir en LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim lista = candidatos.Select(Function(c) c.Etiqueta).ToList()
        Using dlg As New LorneRelDlgSobrescritura(lista,
                                                  candidatos(0).RepLorneRel, candidatos(0).FechaLorneRel,
                                                  candidatos(0).OrigenValor, candidatos(0).RepNuevo,
                                                  candidatos(0).FechaNueva,
                                                  HorasValidezSobrescritura)
            ' Closing the dialog without OK writes nothing.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return

            Try
                ' The returned count can be lower than the number of candidates when rows changed
                ' state after the grid was loaded.
                Dim n As Integer = GuardarSobrescrituras(candidatos, dlg.Motivo)
                CargarGridGestion()

                Dim pedirRobot As DialogResult = MessageBox.Show(Me,
                    n.ToString(Globalization.CultureInfo.InvariantCulture) & " fila(s) pasan a SOBRESCRIBIR." & vbCrLf &
                    "Caduca en " & HorasValidezSobrescritura.ToString(Globalization.CultureInfo.InvariantCulture) & " h si no se ejecuta." & vbCrLf & vbCrLf &
                    "El robot solo las tocará en una pasada aparte, y solo si LorneRel sigue teniendo «" &
                    candidatos(0).RepLorneRel & "»." & vbCrLf & vbCrLf &
                    "¿Lanzar ahora el robot en modo sobrescritura?",
                    "Sobrescribir en LorneRel", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2)
                If pedirRobot = DialogResult.Yes Then
                    LanzarRobotSobrescritura()
                End If
            Catch ex As Exception
                MessageBox.Show(Me, "No se pudo autorizar la sobrescritura: " & ex.Message, Me.Text,
                                MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Keeps selected rows that are either ERROR with a DISTINTO result or NOMBRE_DISTINTO, and
    ''' that have a non-empty rep_lornerel. The new report code comes from cod_informe, which the
    ''' SELECT already falls back to the report table for, and the old values come from the derived
    ''' columns. The origin defaults to WDUMP when origen_rep_lornerel is blank.
    ''' </summary>
    Private Function LeerCandidatosSobrescritura() As List(Of CandidatoSobrescritura)
        Dim lista As New List(Of CandidatoSobrescritura)
        If dgvGestion Is Nothing OrElse dgvGestion.SelectedRows.Count = 0 Then Return lista

        For Each dgvRow As DataGridViewRow In dgvGestion.SelectedRows
            Dim drv As DataRowView = TryCast(dgvRow.DataBoundItem, DataRowView)
            If drv Is Nothing Then Continue For

            Dim est As String = TextoCelda(drv, "estado")
            Dim distinto As Boolean = String.Equals(est, "ERROR", StringComparison.OrdinalIgnoreCase) _
                                      AndAlso EsResultadoDistinto(TextoCelda(drv, "resultado_subida"))
            Dim nombreDistinto As Boolean = String.Equals(est, "NOMBRE_DISTINTO", StringComparison.OrdinalIgnoreCase)
            If Not (distinto OrElse nombreDistinto) Then Continue For

            ' La columna que se reemplaza es la de LorneRel, la que dice el
            ' resultado del robot. Si ahi no hay referencia, no hay nada que comparar.
            Dim repEasy As String = TextoCelda(drv, "rep_lornerel")
            If repEasy.Length = 0 Then Continue For

            ' fecha_informe is read back through its invariant text form, which invariant TryParse
            ' accepts. A parse failure leaves FechaNueva as Nothing, and SobrescribirSeleccion
            ' then refuses the row.
            Dim fechaNew As Date? = Nothing
            Dim fechaDt As Date
            If drv.Row.Table.Columns.Contains("fecha_informe") AndAlso
               Not drv.Row.IsNull("fecha_informe") AndAlso
               Date.TryParse(Convert.ToString(drv("fecha_informe"), Globalization.CultureInfo.InvariantCulture),
                             Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fechaDt) Then
                fechaNew = fechaDt
            End If

            lista.Add(New CandidatoSobrescritura With {
                .IdCola = Convert.ToInt64(drv("id_cola"), Globalization.CultureInfo.InvariantCulture),
                .CodIsometrico = TextoCelda(drv, "cod_isometrico"),
                .CodTramo = TextoCelda(drv, "cod_tramo"),
                .CodUnion = TextoCelda(drv, "cod_union"),
                .CodEnd = TextoCelda(drv, "cod_end"),
                .RepLorneRel = repEasy,
                .FechaLorneRel = TextoCelda(drv, "fecha_lornerel"),
                .OrigenValor = If(TextoCelda(drv, "origen_rep_lornerel").Length > 0, TextoCelda(drv, "origen_rep_lornerel"), "WDUMP"),
                .RepNuevo = TextoCelda(drv, "cod_informe"),
                .FechaNueva = fechaNew})
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Same contract as TextoColaFila: trimmed text, or an empty string for a missing row, a
    ''' missing column or a NULL value.
    ''' </summary>
    Private Shared Function TextoCelda(drv As DataRowView, columna As String) As String
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains(columna) Then Return ""
        If drv.Row.IsNull(columna) Then Return ""
        Return Convert.ToString(drv(columna), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Writes all candidates in one transaction. For each candidate, a snapshot row is inserted
    ''' from the live queue row only while that row is still ERROR or NOMBRE_DISTINTO; if nothing
    ''' was inserted, the state change is skipped. The return value counts updated queue rows. An
    ''' exception before Commit leaves the transaction uncommitted, and disposing it discards the
    ''' inserts.
    ''' </summary>
    Private Function GuardarSobrescrituras(candidatos As IList(Of CandidatoSobrescritura),
                                           motivo As String) As Integer
        If candidatos Is Nothing OrElse candidatos.Count = 0 Then Return 0
        Dim cnx As Conexion = Nothing
        Try
            cnx = AbrirConexionOperativa()
            Using tr As MySqlTransaction = cnx.conexion.BeginTransaction()
                Dim act As Integer = 0
                For Each c As CandidatoSobrescritura In candidatos
                    ' Instantanea: se copia el estado de trabajo que ENTONCES
                    ' había en la cola. Es el documento que el robot comprueba
                    ' al tocar LorneRel: si LorneRel ya no tiene esto, no se toca.
                    Using cmdSnap As New MySqlCommand(
                            "INSERT INTO DodoM_lornerel_sobrescritura" &
                            " (id_cola, id_asunto, id_union, id_informe, cod_isometrico, cod_tramo," &
                            " cod_union, cod_end," &
                            "  rep_esperado, fecha_esperada, origen_valor, f_valor," &
                            " rep_nuevo, fecha_nueva, motivo," &
                            "  estado, e_autorizar, f_autorizar, f_caducidad)" &
                            " SELECT c.id_cola, c.id_asunto, c.id_union, c.id_informe, c.cod_isometrico, c.cod_tramo," &
                            "        c.cod_union, c.cod_end, @rep_esp, NULLIF(@fecha_esp,''), @origen," &
                            "        IF(@origen = 'ROBOT', c.f_subida, NOW()), @rep_nue, @fecha_nue, @motivo," &
                            "        'AUTORIZADA', @e, NOW(3), DATE_ADD(NOW(), INTERVAL @horas HOUR)" &
                            " FROM DodoM_lornerel_cola_subida c WHERE c.id_cola = @id AND c.f_eliminar IS NULL" &
                            "   AND c.estado IN ('ERROR', 'NOMBRE_DISTINTO')", cnx.conexion, tr)
                        cmdSnap.CommandTimeout = TimeoutSeg
                        cmdSnap.Parameters.AddWithValue("@id", c.IdCola)
                        cmdSnap.Parameters.AddWithValue("@rep_esp", c.RepLorneRel)
                        cmdSnap.Parameters.AddWithValue("@fecha_esp", c.FechaLorneRel)
                        ' @origen also picks f_valor in the INSERT: ROBOT keeps the queue's
                        ' f_subida, and any other origin takes NOW().
                        cmdSnap.Parameters.AddWithValue("@origen", c.OrigenValor)
                        cmdSnap.Parameters.AddWithValue("@rep_nue", c.RepNuevo)
                        ' The new date is stored without its time part, or as NULL when absent. An
                        ' empty @fecha_esp becomes NULL through NULLIF in the SQL.
                        cmdSnap.Parameters.AddWithValue("@fecha_nue", If(c.FechaNueva.HasValue, CObj(c.FechaNueva.Value.Date), DBNull.Value))
                        cmdSnap.Parameters.AddWithValue("@motivo", motivo)
                        cmdSnap.Parameters.AddWithValue("@e", _authIdInt)
                        cmdSnap.Parameters.AddWithValue("@horas", HorasValidezSobrescritura)
                        ' Zero means the row was deleted or left those states after loading, so it
                        ' is neither updated nor counted.
                        If cmdSnap.ExecuteNonQuery() = 0 Then Continue For
                    End Using

                    Using cmdUpd As New MySqlCommand(
                            "UPDATE DodoM_lornerel_cola_subida SET estado = 'SOBRESCRIBIR', e_autorizar = @e," &
                            "     resultado_subida = @txt WHERE id_cola = @id AND f_eliminar IS NULL" &
                            "   AND estado IN ('ERROR', 'NOMBRE_DISTINTO')", cnx.conexion, tr)
                        cmdUpd.CommandTimeout = TimeoutSeg
                        cmdUpd.Parameters.AddWithValue("@id", c.IdCola)
                        cmdUpd.Parameters.AddWithValue("@e", _authIdInt)
                        ' For user 42 replacing R1 with N2, the text reads "Sobrescritura
                        ' autorizada por 42: sustituir 'R1' por 'N2'. Motivo:" followed by the
                        ' reason.
                        cmdUpd.Parameters.AddWithValue("@txt",
                            "Sobrescritura autorizada por " & _authIdInt.ToString(Globalization.CultureInfo.InvariantCulture) &
                            ": sustituir '" & c.RepLorneRel & "' por '" & c.RepNuevo & "'. Motivo: " & motivo)
                        act += cmdUpd.ExecuteNonQuery()
                    End Using
                Next
                tr.Commit()
                Return act
            End Using
        Finally
            CerrarConexionOperativa(cnx)
        End Try
    End Function

    ''' <summary>
    ''' Same launcher call as the normal launch, but with True in the sixth argument. The outcome is
    ''' always shown with the Information icon.
    ''' </summary>
    Private Sub LanzarRobotSobrescritura()
        Cursor.Current = Cursors.WaitCursor
        Dim outcome As String
        Try
            outcome = LorneRel_RobotLauncher.LanzarAutorizados(20, False, _authIdInt, _authIdInt, Me, True, _idAsunto, False, False, False)
        Finally
            Cursor.Current = Cursors.Default
        End Try
        LorneRel_UiDialogos.Mostrar(outcome, "Robot · modo sobrescritura", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
    End Sub

    ''' <summary>
    ''' Combo item for an END. ToString supplies the displayed cod_end; when IdEnd is 0 or less,
    ''' SqlWhereGestion filters on that text instead of the id.
    ''' </summary>
    Private NotInheritable Class ItemEndCatalogo
        Public ReadOnly Property IdEnd As Integer
        Public ReadOnly Property CodEnd As String
        Public Sub New(idEnd As Integer, codEnd As String)
            Me.IdEnd = idEnd : Me.CodEnd = codEnd
        End Sub
        Public Overrides Function ToString() As String
            Return CodEnd
        End Function
    End Class

    ''' <summary>
    ''' Combo item for the creator follow-up. Id 0 stands for the default view rather than for a
    ''' creator.
    ''' </summary>
    Private NotInheritable Class ItemSeguimientoECrear
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Texto As String
        Public Sub New(id As Integer, texto As String)
            Me.Id = id : Me.Texto = texto
        End Sub
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

    ''' <summary>
    ''' Error-type combo item. A ParamArray call with no patterns yields an empty array, and an
    ''' explicit Nothing is replaced by one, so PatronesLike is never Nothing.
    ''' </summary>
    Private NotInheritable Class ItemTipoErrorResultado
        Public ReadOnly Property Clave As String
        Public ReadOnly Property Texto As String
        Public ReadOnly Property PatronesLike As String()
        Public Sub New(clave As String, texto As String, ParamArray patronesLike() As String)
            Me.Clave = clave
            Me.Texto = texto
            Me.PatronesLike = If(patronesLike Is Nothing, New String() {}, patronesLike)
        End Sub
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class

    ''' <summary>
    ''' Overwrite candidate built from one grid row. The string properties start empty, so Etiqueta
    ''' and ClaveGrupo can concatenate, trim and upper-case them without null checks.
    ''' </summary>
    Private NotInheritable Class CandidatoSobrescritura
        Public Property IdCola As Long
        Public Property CodIsometrico As String = ""
        Public Property CodTramo As String = ""
        Public Property CodUnion As String = ""
        Public Property CodEnd As String = ""
        Public Property RepLorneRel As String = ""
        Public Property FechaLorneRel As String = ""
        Public Property OrigenValor As String = ""
        Public Property RepNuevo As String = ""
        Public Property FechaNueva As Date?

        ''' <summary>
        ''' Label used in lists and messages. Codes ISO-1, T2, 15 and RT give "ISO-1 T2 u.15 · RT".
        ''' </summary>
        Public ReadOnly Property Etiqueta As String
            Get
                Return CodIsometrico & " " & CodTramo & " u." & CodUnion & " · " & CodEnd
            End Get
        End Property

        Public ReadOnly Property ClaveGrupo As String
            Get
                Return String.Join("|", New String() {
                    RepLorneRel.Trim().ToUpperInvariant(),
                    FechaLorneRel.Trim().ToUpperInvariant(),
                    RepNuevo.Trim().ToUpperInvariant(),
                    If(FechaNueva.HasValue, FechaNueva.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), "")})
            End Get
        End Property
    End Class

End Class
