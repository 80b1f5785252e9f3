' Windows Forms screen for one asunto's END percentage rules and the settings around them. The
' caller sets _asunto, _auth_id, _id_cliente, _permisos and ModoMarcaje before the form loads, and
' the layout is chosen once from ModoMarcaje. Each active criterion gets a searchable
' CheckedListBox. Those selections drive both filtering of the rule grid and bulk creation of
' rules. _dtReglasCompleto keeps the unfiltered rule table, _marcadosPersistidos keeps checks that
' a search hides, and _cargandoChecks stops change handlers from saving while values are loaded.
' Below the grid, three tabs hold the union rules, each edited through a modal dialog built in
' code.
Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing
Imports System.Globalization
Imports System.Linq
Imports System.Windows.Forms

Partial Public Class Configurar_Porcentaje_End
    Inherits Form

    ''' <summary>
    ''' Key for every query and save on the screen. It must be greater than zero before Load runs,
    ''' or the form warns and closes before building anything.
    ''' </summary>
    Public _asunto As Integer
    Public _auth_id As String = ""
    Public _id_cliente As String = ""
    ''' <summary>
    ''' Permission list passed to PermissionGuard.TienePermiso, checked against SlugPermisoEditar
    ''' and SlugPermisoValidar once during Load; later changes to it have no effect on the open
    ''' form.
    ''' </summary>
    Public _permisos As ArrayList
    ''' <summary>
    ''' Must be set before Load, because ConstruirUi and CrearPanelInferior read it once to pick the
    ''' layout. When True, the batch options and technician zone grid are never created, so every
    ''' method touching them checks for Nothing first, and the rule grid shows the pivoted view.
    ''' </summary>
    Public ModoMarcaje As Boolean = False

    Public Const SlugPermisoEditar As String = "editar_especificacion_end"
    Public Const SlugPermisoValidar As String = "validar_especificacion_end"
    Private _funciones As Funciones
    ''' <summary>
    ''' Live list of criteria for the asunto. OnCheckConfigCriterio changes Activo on these objects
    ''' and saves the whole list, and OnRecargar replaces it with a fresh load; the checkboxes and
    ''' filter panels are always rebuilt from it.
    ''' </summary>
    Private _criterios As List(Of PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd)
    ''' <summary>
    ''' Configuration checkbox per IdCriterio, rebuilt by ConstruirChecksConfiguracion;
    ''' AplicarPermisoEdicion walks its values to disable them for read-only users.
    ''' </summary>
    Private _checksConfig As New Dictionary(Of Integer, CheckBox)
    ''' <summary>
    ''' CheckedListBox per active IdCriterio. This dictionary, _catalogosClb and
    ''' _marcadosPersistidos are cleared and refilled together in ReconstruirPanelesCriterios, so
    ''' the three always describe the same set of criteria.
    ''' </summary>
    Private _checkedLists As New Dictionary(Of Integer, CheckedListBox)
    ''' <summary>
    ''' Full catalogue per criterion, loaded once per panel rebuild so typing in the search box
    ''' filters locally instead of querying again.
    ''' </summary>
    Private _catalogosClb As New Dictionary(Of Integer, List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo))
    ''' <summary>
    ''' Ids checked per criterion, including items the current search text hides. Without it, a
    ''' check on an item filtered out of view would be lost when the list is refilled.
    ''' </summary>
    Private _marcadosPersistidos As New Dictionary(Of Integer, HashSet(Of Integer))
    ''' <summary>
    ''' Last unfiltered result of CargarReglasAsunto. Filtering and pivoting build new tables from
    ''' it, so it is never changed in place and can be reused after the filter is removed.
    ''' </summary>
    Private _dtReglasCompleto As DataTable
    ''' <summary>
    ''' True only after Filtrar found at least one dimension with a selection; AplicarVistaReglas
    ''' reads it on every rebind, so the filter survives reloads until removed or a dimension is
    ''' toggled.
    ''' </summary>
    Private _filtroGridActivo As Boolean
    Private lblAsunto As Label
    Private lblFiltroEstado As Label
    Private gbConfigCriterios As GroupBox
    Private flpConfigChecks As FlowLayoutPanel
    Private pnlFiltrosCriterios As TableLayoutPanel
    Private gbOpcionesBatch As GroupBox
    Private chkBatchSoldador As CheckBox
    Private chkBatchWps As CheckBox
    Private cmbAmbitoLiberacion As ComboBox
    Private chkCampoTallerSeparado As CheckBox
    Private nudPorcentaje As NumericUpDown
    Private dgvReglas As DataGridView
    Private btFiltrar As Button
    Private btQuitarFiltro As Button
    Private btAnadir As Button
    Private btModificarPct As Button
    Private btEliminar As Button
    Private btValidar As Button
    Private btQuitarValidacion As Button
    Private btRecargar As Button
    Private lblValidacionEstado As Label
    Private dgvZonasTecnico As DataGridView
    Private btAnadirZonaTecnico As Button
    Private btEliminarZonaTecnico As Button
    Private splitReglasUnion As SplitContainer
    Private dgvUtRxReglas As DataGridView
    Private btUtRxAnadir As Button
    Private btUtRxEditar As Button
    Private btUtRxEliminar As Button
    Private btUtRxSubir As Button
    Private btUtRxBajar As Button
    Private btUtRxRestaurar As Button
    ''' <summary>
    ''' Cached lists behind the three union-rule grids. The selection lookups resolve grid ids
    ''' against these, so each grid must be rebound together with its list.
    ''' </summary>
    Private _reglasUtRx As List(Of PorcentajeEndUtRxReglas.ReglaUtRxAsunto)
    Private _reglasEndAplica As List(Of PorcentajeEndEndUnionReglas.ReglaEndAplica)
    Private _reglasEndComplemento As List(Of PorcentajeEndEndUnionReglas.ReglaEndComplemento)
    ''' <summary>
    ''' Shared guard for programmatic value changes in the configuration checkboxes and the
    ''' batch/liberation options; while True, their change handlers return without saving.
    ''' </summary>
    Private _cargandoChecks As Boolean
    ''' <summary>
    ''' Every control that edits data registers here while the UI is built; AplicarPermisoEdicion
    ''' disables the whole set for users without the edit permission.
    ''' </summary>
    Private ReadOnly _controlesEdicion As New List(Of Control)
    ''' <summary>
    ''' Defaults only; Load replaces both flags from the permission list before any control is
    ''' built.
    ''' </summary>
    Private _puedeEditar As Boolean = True
    Private _puedeValidar As Boolean = False

    ''' <summary>
    ''' Shared reminder appended to or shown after changes that affect the figures, telling the user
    ''' to recalculate in Marcaje END.
    ''' </summary>
    Private Const MsgRecalcMarcajeEnd As String =
        "Ejecute «Recalcular ahora» en Marcaje END para actualizar cifras y rollup."

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Order matters here: permissions and criteria are read before ConstruirUi, controls exist
    ''' before anything is bound, and permissions are applied last so every edit control has already
    ''' registered in _controlesEdicion.
    ''' </summary>
    Private Sub Configurar_Porcentaje_End_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' A non-positive asunto would make every query meaningless, so the form closes before
        ' creating any controls or helpers.
        If _asunto <= 0 Then
            MessageBox.Show("Seleccione un asunto válido.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Return
        End If

        ' Helper kept for later use by MostrarDialogoZonaTecnico to fill the area combo.
        _funciones = New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        _puedeEditar = PermissionGuard.TienePermiso(_permisos, SlugPermisoEditar)
        ' Validation needs both the permission and the database columns; without the columns the
        ' buttons are hidden rather than just disabled.
        _puedeValidar = PermissionGuard.TienePermiso(_permisos, SlugPermisoValidar) AndAlso
                        PorcentajeEndAsuntoConsultas.EsquemaValidacionReglaDisponible()
        _criterios = PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(_asunto)
        Me.WindowState = FormWindowState.Maximized

        ConstruirUi()

        Dim idGrupoTu As Integer? = PorcentajeEndAsuntoConsultas.ObtenerIdGrupoTuAsunto(_asunto)
        ' Example: asunto 42 outside marcaje mode gives "Porcentajes END · <name> (42)". The id is
        ' formatted with the invariant culture so the title looks the same on every machine.
        Me.Text = If(ModoMarcaje, "Especificación END", "Porcentajes END") & " · " &
                  PorcentajeEndAsuntoConsultas.NombreAsunto(_asunto) &
                  " (" & _asunto.ToString(CultureInfo.InvariantCulture) & ")"
        ' Title label repeats the window text and, when the asunto has a TU group, appends it;
        ' AplicarPermisoEdicion later adds the read-only notice to this same text, so it must run
        ' after this line.
        lblAsunto.Text = Me.Text & If(idGrupoTu.HasValue, " · grupo TU " & idGrupoTu.Value.ToString(CultureInfo.InvariantCulture), "")

        ' Checkboxes and filter panels come before EnlazarGridReglas because AplicarVistaReglas
        ' reads the active criteria and their selections to shape the grid.
        ConstruirChecksConfiguracion()
        ReconstruirPanelesCriterios()
        If Not ModoMarcaje Then
            CargarOpcionesBatch()
            EnlazarGridZonasTecnico()
        End If
        EnlazarGridReglas()
        EnlazarGridUtRxReglas()
        EnlazarGridEndAplica()
        EnlazarGridEndComplemento()
        AplicarPermisoEdicion()
        AplicarPermisoValidacion()
        ActualizarResumenValidacion()
    End Sub

    ''' <summary>
    ''' The splitter can only be placed once the container has a handle and its real maximized
    ''' height, which is not yet true during Load.
    ''' </summary>
    Private Sub Configurar_Porcentaje_End_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        AjustarSplitReglasUnion()
    End Sub

    ''' <summary>
    ''' Does nothing for users who may edit. Otherwise it disables only registered edit controls and
    ''' configuration checkboxes. The filter lists, Filtrar, Quitar filtro and Recargar stay usable,
    ''' so read-only users can still browse and filter.
    ''' </summary>
    Private Sub AplicarPermisoEdicion()
        If _puedeEditar Then
            Return
        End If
        For Each ctrl In _controlesEdicion
            If ctrl IsNot Nothing Then
                ctrl.Enabled = False
            End If
        Next
        For Each chk In _checksConfig.Values
            If chk IsNot Nothing Then
                chk.Enabled = False
            End If
        Next
        If gbConfigCriterios IsNot Nothing Then
            gbConfigCriterios.Text = "Dimensiones de regla (solo lectura)"
        End If
        If lblAsunto IsNot Nothing Then
            lblAsunto.Text &= "   ·   SOLO LECTURA (sin permiso «editar_especificacion_end»)"
            lblAsunto.ForeColor = Color.Firebrick
        End If
        If lblFiltroEstado IsNot Nothing Then
            lblFiltroEstado.Text = "Solo lectura · puede consultar y filtrar; los cambios los hace un técnico de calidad elevado"
        End If
    End Sub

    ''' <summary>
    ''' Guard for edit handlers reachable by double-clicking a grid row, which stays possible even
    ''' when the edit buttons are disabled.
    ''' </summary>
    Private Function EdicionPermitida() As Boolean
        If _puedeEditar Then
            Return True
        End If
        MessageBox.Show(Me, "No tiene permiso «editar_especificacion_end»: la pantalla está en solo lectura.",
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    ''' <summary>
    ''' Without the schema, the validation buttons and label are hidden. With it, they are shown but
    ''' enabled only for users holding the validation permission.
    ''' </summary>
    Private Sub AplicarPermisoValidacion()
        Dim esquema = PorcentajeEndAsuntoConsultas.EsquemaValidacionReglaDisponible()
        If btValidar IsNot Nothing Then
            btValidar.Enabled = _puedeValidar AndAlso esquema
        End If
        If btQuitarValidacion IsNot Nothing Then
            btQuitarValidacion.Enabled = _puedeValidar AndAlso esquema
        End If
        If btValidar IsNot Nothing Then
            btValidar.Visible = esquema
        End If
        If btQuitarValidacion IsNot Nothing Then
            btQuitarValidacion.Visible = esquema
        End If
        If lblValidacionEstado IsNot Nothing Then
            lblValidacionEstado.Visible = esquema
        End If
    End Sub

    ''' <summary>
    ''' The schema check comes first, so a missing column is reported even to users who also lack
    ''' the permission.
    ''' </summary>
    Private Function ValidacionPermitida() As Boolean
        If Not PorcentajeEndAsuntoConsultas.EsquemaValidacionReglaDisponible() Then
            MessageBox.Show(Me, "Las columnas de validación aún no están en la base de datos.",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If _puedeValidar Then
            Return True
        End If
        MessageBox.Show(Me, "No tiene permiso «validar_especificacion_end».",
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return False
    End Function

    ''' <summary>
    ''' Counts rules from the loaded table when it carries f_validar, otherwise asks the database
    ''' for (total, validated). Example: 10 rules with 4 non-null f_validar gives "Validación: 4 /
    ''' 10 reglas" in orange; 0 validated is red, 10 is green, and no rules shows grey "sin reglas".
    ''' </summary>
    Private Sub ActualizarResumenValidacion()
        If lblValidacionEstado Is Nothing Then
            Return
        End If
        If Not PorcentajeEndAsuntoConsultas.EsquemaValidacionReglaDisponible() Then
            lblValidacionEstado.Text = ""
            Return
        End If
        Dim total As Integer = 0
        Dim validadas As Integer = 0
        If _dtReglasCompleto IsNot Nothing AndAlso _dtReglasCompleto.Columns.Contains("f_validar") Then
            total = _dtReglasCompleto.Rows.Count
            For Each dr As DataRow In _dtReglasCompleto.Rows
                If Not dr.IsNull("f_validar") Then
                    validadas += 1
                End If
            Next
        Else
            Dim tot = PorcentajeEndAsuntoConsultas.ContarValidacionReglasAsunto(_asunto)
            total = tot.Item1
            validadas = tot.Item2
        End If
        If total <= 0 Then
            lblValidacionEstado.Text = "Validación: sin reglas"
            lblValidacionEstado.ForeColor = Color.DimGray
            Return
        End If
        lblValidacionEstado.Text = "Validación: " & validadas.ToString(CultureInfo.InvariantCulture) &
                                   " / " & total.ToString(CultureInfo.InvariantCulture) & " reglas" &
                                   If(_puedeValidar, "", " · sin permiso «validar_especificacion_end»")
        If validadas = 0 Then
            lblValidacionEstado.ForeColor = Color.Firebrick
        ElseIf validadas >= total Then
            lblValidacionEstado.ForeColor = Color.DarkGreen
        Else
            lblValidacionEstado.ForeColor = Color.DarkOrange
        End If
    End Sub

    ''' <summary>
    ''' Builds the whole form in code: a 28-pixel title row, then 34% for filter lists beside config
    ''' and actions (60/40), then 66% for the lower area, whose contents depend on ModoMarcaje.
    ''' </summary>
    Private Sub ConstruirUi()
        lblAsunto = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 9, FontStyle.Bold)
        }

        ' Read-only, because all changes go through the buttons; MultiSelect lets modify, delete
        ' and validate act on several rows at once.
        dgvReglas = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoGenerateColumns = True,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = True
        }
        AddHandler dgvReglas.DataError, AddressOf OnGridDataError
        ' Selecting a single row copies its percentage into the numeric box, so Modificar % starts
        ' from the current value.
        AddHandler dgvReglas.SelectionChanged, AddressOf OnReglasSelectionChanged

        Dim pnlSuperior As New TableLayoutPanel() With {
        .Dock = DockStyle.Fill,
        .ColumnCount = 1,
        .RowCount = 3,
        .Padding = New Padding(4)
        }
        pnlSuperior.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        pnlSuperior.RowStyles.Add(New RowStyle(SizeType.Percent, 34))
        pnlSuperior.RowStyles.Add(New RowStyle(SizeType.Percent, 66))

        Dim pnlFiltroYAcciones As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        pnlFiltroYAcciones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 60))
        pnlFiltroYAcciones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))

        Dim gbFiltros As New GroupBox() With {
            .Text = "Filtros / selección de valores (CheckedList)",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4)
        }
        pnlFiltrosCriterios = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 1,
            .Padding = New Padding(2)
        }
        pnlFiltrosCriterios.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        gbFiltros.Controls.Add(pnlFiltrosCriterios)

        Dim pnlConfigYAcciones As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        pnlConfigYAcciones.RowStyles.Add(New RowStyle(SizeType.Absolute, 78))
        pnlConfigYAcciones.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        gbConfigCriterios = New GroupBox() With {
            .Text = "Dimensiones de regla (activar / desactivar)",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6, 4, 6, 2)
        }
        flpConfigChecks = New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoScroll = True,
            .WrapContents = True,
            .Padding = New Padding(0)
        }
        gbConfigCriterios.Controls.Add(flpConfigChecks)
        pnlConfigYAcciones.Controls.Add(gbConfigCriterios, 0, 0)
        pnlConfigYAcciones.Controls.Add(CrearPanelAcciones(), 0, 1)

        pnlFiltroYAcciones.Controls.Add(gbFiltros, 0, 0)
        pnlFiltroYAcciones.Controls.Add(pnlConfigYAcciones, 1, 0)

        pnlSuperior.Controls.Add(lblAsunto, 0, 0)
        pnlSuperior.Controls.Add(pnlFiltroYAcciones, 0, 1)
        pnlSuperior.Controls.Add(CrearPanelInferior(), 0, 2)

        Me.Controls.Add(pnlSuperior)
    End Sub

    ''' <summary>
    ''' Four rows: grid filter buttons, rule actions, filter status and validation status. The two
    ''' status labels are kept in fields so handlers can update their text and colour.
    ''' </summary>
    Private Function CrearPanelAcciones() As Control
        Dim gb As New GroupBox() With {
            .Text = "Filtrar · crear · modificar % · validar",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4)
        }
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4
        }
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))

        ' Fila 1: acciones de grid (no necesitan permiso de edición de criterios)
        Dim flpGrid As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False, .Padding = New Padding(2)
        }
        btFiltrar = New Button() With {.Text = "Filtrar grid", .Width = 100, .Height = 26}
        btQuitarFiltro = New Button() With {.Text = "Quitar filtro", .Width = 100, .Height = 26}
        AddHandler btFiltrar.Click, AddressOf OnFiltrarGrid
        AddHandler btQuitarFiltro.Click, AddressOf OnQuitarFiltroGrid
        flpGrid.Controls.AddRange({btFiltrar, btQuitarFiltro})

        ' Fila 2: % + crear/modificar + validar
        Dim flpReglas As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True, .Padding = New Padding(2)
        }
        flpReglas.Controls.Add(New Label() With {.Text = "% END:", .AutoSize = True, .Margin = New Padding(2, 6, 0, 0)})
        ' Accepts 0 to 100 with two decimals and starts at 10; OnReglasSelectionChanged only
        ' copies values within this range into it.
        nudPorcentaje = New NumericUpDown() With {
            .Minimum = 0, .Maximum = 100, .DecimalPlaces = 2,
            .Increment = 1, .Value = 10, .Width = 70, .Height = 24
        }
        btAnadir = New Button() With {.Text = "Añadir combinaciones", .Width = 140, .Height = 26}
        btModificarPct = New Button() With {.Text = "Modificar %", .Width = 100, .Height = 26}
        btEliminar = New Button() With {.Text = "Eliminar selección", .Width = 120, .Height = 26}
        btValidar = New Button() With {.Text = "Validar selección", .Width = 120, .Height = 26}
        btQuitarValidacion = New Button() With {.Text = "Quitar validación", .Width = 120, .Height = 26}
        btRecargar = New Button() With {.Text = "Recargar", .Width = 80, .Height = 26}
        AddHandler btAnadir.Click, AddressOf OnAnadirCombinaciones
        AddHandler btModificarPct.Click, AddressOf OnModificarPorcentaje
        AddHandler btEliminar.Click, AddressOf OnEliminarReglas
        AddHandler btValidar.Click, AddressOf OnValidarReglas
        AddHandler btQuitarValidacion.Click, AddressOf OnQuitarValidacionReglas
        AddHandler btRecargar.Click, AddressOf OnRecargar
        flpReglas.Controls.AddRange({nudPorcentaje, btAnadir, btModificarPct, btEliminar, btValidar, btQuitarValidacion, btRecargar})
        ' Only the percentage box and add/modify/delete are registered as edit controls.
        ' Validation buttons follow their own permission, and Recargar stays available to
        ' everyone.
        _controlesEdicion.AddRange({nudPorcentaje, btAnadir, btModificarPct, btEliminar})

        lblFiltroEstado = New Label() With {
            .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.DimGray, .Text = "Sin filtro · marque especificación y/o tipo END (u otras dims) y pulse Filtrar"
        }

        lblValidacionEstado = New Label() With {
            .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = Color.DimGray, .Text = "Validación: —"
        }

        tlp.Controls.Add(flpGrid, 0, 0)
        tlp.Controls.Add(flpReglas, 0, 1)
        tlp.Controls.Add(lblFiltroEstado, 0, 2)
        tlp.Controls.Add(lblValidacionEstado, 0, 3)
        gb.Controls.Add(tlp)
        Return gb
    End Function

    ''' <summary>
    ''' Sizes for the split between the rule grid and the union tabs. See AjustarSplitReglasUnion
    ''' for how they combine.
    ''' </summary>
    Private Const AltoPanelReglasUnion As Integer = 300
    Private Const AltoMinGridReglas As Integer = 140
    Private Const AltoMinReglasUnion As Integer = 170

    ''' <summary>
    ''' Panel2 is fixed, so when the window resizes the union tabs keep their height and the rule
    ''' grid above absorbs the change.
    ''' </summary>
    Private Function ApilarConReglasUnion(principal As Control) As Control
        splitReglasUnion = New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal,
            .FixedPanel = FixedPanel.Panel2,
            .SplitterWidth = 6
        }
        splitReglasUnion.Panel1.Controls.Add(principal)
        splitReglasUnion.Panel2.Controls.Add(CrearPanelReglasUnionTabs())
        Return splitReglasUnion
    End Function

    ''' <summary>
    ''' Example: usable height 600 (606 minus the 6-pixel splitter) is at least 140+170. The
    ''' splitter goes to 600 − min(300, 460) = 300, giving the tabs 300. With 400 usable, it goes to
    ''' 400 − min(300, 260) = 140, so the grid keeps its minimum. Below 310 usable, nothing is
    ''' changed, so minimums are only set when both fit.
    ''' </summary>
    Private Sub AjustarSplitReglasUnion()
        If splitReglasUnion IsNot Nothing AndAlso splitReglasUnion.IsHandleCreated Then
            Dim altoUtil = splitReglasUnion.Height - splitReglasUnion.SplitterWidth
            If altoUtil >= AltoMinGridReglas + AltoMinReglasUnion Then
                splitReglasUnion.Panel1MinSize = AltoMinGridReglas
                splitReglasUnion.Panel2MinSize = AltoMinReglasUnion
                splitReglasUnion.SplitterDistance = altoUtil - Math.Min(AltoPanelReglasUnion, altoUtil - AltoMinGridReglas)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same group box in both modes; only the caption differs, describing the pivoted layout in
    ''' marcaje mode.
    ''' </summary>
    Private Function EnvolverGridReglas() As Control
        Dim gb As New GroupBox() With {
            .Text = If(ModoMarcaje, "Especificación · END · % (una fila por combinación, una columna por tipo de END)", "Reglas de % END del asunto"),
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4)
        }
        gb.Controls.Add(dgvReglas)
        Return gb
    End Function

    ''' <summary>
    ''' In marcaje mode the grid is styled under key "pe_reglas_pivot_end", the same key
    ''' AplicarVistaReglas stores first in dgvReglas.Tag. Otherwise the lower area gets batch
    ''' options and technician zones on the left (28%) beside the rule grid (72%).
    ''' </summary>
    Private Function CrearPanelInferior() As Control
        If ModoMarcaje Then
            PorcentajeEndGridEstilo.PrepararGrid(dgvReglas, "pe_reglas_pivot_end")
            Return ApilarConReglasUnion(EnvolverGridReglas())
        End If

        gbOpcionesBatch = New GroupBox() With {
            .Text = "Liberación END (ámbito, campo/taller y batch)",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8)
        }
        Dim tlpBatch As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 4
        }
        tlpBatch.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 42))
        tlpBatch.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 58))
        tlpBatch.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        tlpBatch.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
        tlpBatch.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tlpBatch.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        cmbAmbitoLiberacion = New ComboBox() With {.Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList}
        ' CargarOpcionesBatch selects one of these by matching the stored text exactly and falls
        ' back to index 0 when no item matches.
        cmbAmbitoLiberacion.Items.AddRange(New Object() {"AREA", "ISOMETRICO", "LINEA", "CIRCUITO"})
        AddHandler cmbAmbitoLiberacion.SelectedIndexChanged, AddressOf OnAmbitoLiberacionChanged
        chkCampoTallerSeparado = New CheckBox() With {
            .Text = "Conteo campo / taller separado",
            .AutoSize = True,
            .Dock = DockStyle.Fill
        }
        AddHandler chkCampoTallerSeparado.CheckedChanged, AddressOf OnCampoTallerSeparadoChanged
        chkBatchSoldador = New CheckBox() With {.Text = "Tener en cuenta soldador", .AutoSize = True, .Dock = DockStyle.Fill}
        ' Starts disabled; the WPS option only makes sense on top of the welder option, so it is
        ' enabled only while chkBatchSoldador is checked.
        chkBatchWps = New CheckBox() With {.Text = "Tener en cuenta WPS", .AutoSize = True, .Dock = DockStyle.Fill, .Enabled = False}
        AddHandler chkBatchSoldador.CheckedChanged, AddressOf OnOpcionesBatchChanged
        AddHandler chkBatchWps.CheckedChanged, AddressOf OnOpcionesBatchChanged
        _controlesEdicion.AddRange({cmbAmbitoLiberacion, chkCampoTallerSeparado, chkBatchSoldador, chkBatchWps})
        tlpBatch.Controls.Add(New Label() With {.Text = "Ámbito liberación:", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        tlpBatch.Controls.Add(cmbAmbitoLiberacion, 1, 0)
        tlpBatch.Controls.Add(chkCampoTallerSeparado, 0, 1)
        tlpBatch.SetColumnSpan(chkCampoTallerSeparado, 2)
        tlpBatch.Controls.Add(chkBatchSoldador, 0, 2)
        tlpBatch.Controls.Add(chkBatchWps, 0, 3)
        tlpBatch.Controls.Add(New Label() With {
            .Text = "Clave operativa batch (soldador / soldador+WPS). No afecta a las reglas de %.",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft
        }, 1, 2)
        ' Looks up the explanatory label just added at column 1, row 2, and stretches it over the
        ' two checkbox rows.
        tlpBatch.SetRowSpan(tlpBatch.GetControlFromPosition(1, 2), 2)
        gbOpcionesBatch.Controls.Add(tlpBatch)

        Dim gbTecnico As New GroupBox() With {
            .Text = "Técnico END por área (empleado Solvirel asignado a la zona del proyecto)",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6)
        }
        Dim tlpTecnico As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        tlpTecnico.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlpTecnico.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        ' Single selection, because the add/edit and finish handlers only read SelectedRows(0).
        dgvZonasTecnico = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoGenerateColumns = True,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False
        }
        AddHandler dgvZonasTecnico.DataError, AddressOf OnGridDataError
        Dim flpTecnico As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight}
        btAnadirZonaTecnico = New Button() With {.Text = "Añadir / editar asignación", .Width = 150, .Height = 26}
        btEliminarZonaTecnico = New Button() With {.Text = "Finalizar asignación", .Width = 130, .Height = 26}
        AddHandler btAnadirZonaTecnico.Click, AddressOf OnAnadirZonaTecnico
        AddHandler btEliminarZonaTecnico.Click, AddressOf OnEliminarZonaTecnico
        flpTecnico.Controls.AddRange({btAnadirZonaTecnico, btEliminarZonaTecnico})
        _controlesEdicion.AddRange({btAnadirZonaTecnico, btEliminarZonaTecnico})
        tlpTecnico.Controls.Add(dgvZonasTecnico, 0, 0)
        tlpTecnico.Controls.Add(flpTecnico, 0, 1)
        gbTecnico.Controls.Add(tlpTecnico)

        Dim panelOpciones As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        panelOpciones.RowStyles.Add(New RowStyle(SizeType.Percent, 36))
        panelOpciones.RowStyles.Add(New RowStyle(SizeType.Percent, 64))
        panelOpciones.Controls.Add(gbOpcionesBatch, 0, 0)
        panelOpciones.Controls.Add(gbTecnico, 0, 1)

        Dim pnlInferior As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1
        }
        pnlInferior.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 28))
        pnlInferior.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 72))
        pnlInferior.Controls.Add(panelOpciones, 0, 0)
        pnlInferior.Controls.Add(EnvolverGridReglas(), 1, 0)
        Return ApilarConReglasUnion(pnlInferior)
    End Function

    ''' <summary>
    ''' Rebuilds one checkbox per criterion, with the IdCriterio in Tag for OnCheckConfigCriterio.
    ''' Mandatory criteria are forced checked and disabled. The handler is attached after the
    ''' initial state is set, and the guard flag covers the build, so loading never saves.
    ''' </summary>
    Private Sub ConstruirChecksConfiguracion()
        flpConfigChecks.Controls.Clear()
        _checksConfig.Clear()
        _cargandoChecks = True
        Try
            For Each c In PorcentajeEndAsuntoConsultas.CriteriosReglaUi(_criterios)
                Dim chk As New CheckBox() With {
                    .Text = c.Etiqueta,
                    .AutoSize = True,
                    .Checked = c.Activo,
                    .Enabled = _puedeEditar,
                    .Tag = c.IdCriterio,
                    .Margin = New Padding(8, 4, 8, 4)
                }
                If c.Obligatorio Then
                    chk.Checked = True
                    chk.Enabled = False
                End If
                AddHandler chk.CheckedChanged, AddressOf OnCheckConfigCriterio
                flpConfigChecks.Controls.Add(chk)
                _checksConfig(c.IdCriterio) = chk
            Next
        Finally
            _cargandoChecks = False
        End Try
    End Sub

    ''' <summary>
    ''' Every rebuild drops search text and all checked values, because the three dictionaries are
    ''' cleared. With no active criterion a hint label replaces the lists. Otherwise each criterion
    ''' gets an equal share of width: 3 active gives about 33.33% each.
    ''' </summary>
    Private Sub ReconstruirPanelesCriterios()
        If pnlFiltrosCriterios Is Nothing Then
            Return
        End If

        ' Layout is suspended while columns and controls are replaced, and resumed in Finally so
        ' an exception cannot leave the panel frozen.
        pnlFiltrosCriterios.SuspendLayout()
        Try
            pnlFiltrosCriterios.Controls.Clear()
            pnlFiltrosCriterios.ColumnStyles.Clear()
            pnlFiltrosCriterios.RowStyles.Clear()
            _checkedLists.Clear()
            _catalogosClb.Clear()
            _marcadosPersistidos.Clear()

            Dim activos = PorcentajeEndAsuntoConsultas.CriteriosReglaActivos(_criterios)
            If activos.Count = 0 Then
                pnlFiltrosCriterios.ColumnCount = 1
                pnlFiltrosCriterios.RowCount = 1
                pnlFiltrosCriterios.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
                pnlFiltrosCriterios.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                pnlFiltrosCriterios.Controls.Add(New Label() With {
                    .Text = "Active al menos una dimensión de regla.",
                    .Dock = DockStyle.Fill,
                    .TextAlign = ContentAlignment.MiddleCenter,
                    .ForeColor = Color.DimGray
                }, 0, 0)
                Return
            End If

            pnlFiltrosCriterios.ColumnCount = activos.Count
            pnlFiltrosCriterios.RowCount = 1
            Dim pct As Single = 100.0F / activos.Count
            For i = 0 To activos.Count - 1
                pnlFiltrosCriterios.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, pct))
            Next
            pnlFiltrosCriterios.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            For i = 0 To activos.Count - 1
                Dim c = activos(i)
                pnlFiltrosCriterios.Controls.Add(CrearPanelClbCriterio(c), i, 0)
            Next
        Finally
            pnlFiltrosCriterios.ResumeLayout()
        End Try
    End Sub

    Private Function CrearPanelClbCriterio(c As PorcentajeEndAsuntoConsultas.CriterioPorcentajeEnd) As Control
        Dim gb As New GroupBox() With {
            .Text = c.Etiqueta,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(3),
            .Margin = New Padding(2)
        }
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))

        Dim txtBuscar As New TextBox() With {
            .Dock = DockStyle.Fill,
            .Tag = c.IdCriterio
        }
        AddHandler txtBuscar.TextChanged, AddressOf OnBuscarCatalogoCriterio

        Dim clb As New CheckedListBox() With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .IntegralHeight = False,
            .HorizontalScrollbar = True,
            .Tag = c.IdCriterio
        }

        Dim flpBot As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0)
        }
        Dim btTodos As New Button() With {.Text = "Todos", .Width = 52, .Height = 22, .Tag = clb, .Margin = New Padding(0, 1, 2, 0)}
        Dim btNinguno As New Button() With {.Text = "Ninguno", .Width = 58, .Height = 22, .Tag = clb, .Margin = New Padding(0, 1, 0, 0)}
        AddHandler btTodos.Click, AddressOf OnMarcarTodosClb
        AddHandler btNinguno.Click, AddressOf OnMarcarNingunoClb
        flpBot.Controls.AddRange({btTodos, btNinguno})

        ' Catalogue loaded once per rebuild and cached in _catalogosClb; the persisted set starts
        ' empty, so the list shows every item unchecked.
        Dim catalogo As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo) =
            PorcentajeEndAsuntoConsultas.CargarItemsCatalogoCriterio(c, _asunto)
        _catalogosClb(c.IdCriterio) = catalogo
        _marcadosPersistidos(c.IdCriterio) = New HashSet(Of Integer)()
        RellenarClbCriterio(clb, catalogo, Nothing, "")
        _checkedLists(c.IdCriterio) = clb

        tlp.Controls.Add(txtBuscar, 0, 0)
        tlp.Controls.Add(clb, 0, 1)
        tlp.Controls.Add(flpBot, 0, 2)
        gb.Controls.Add(tlp)
        Return gb
    End Function

    ''' <summary>
    ''' Refills the list from the catalogue, skipping Nothing items and ids ≤ 0. A non-blank filter
    ''' keeps items whose Cod contains it, ignoring case: "a1" matches "A10" and "XA1". Items with
    ''' no Cod are hidden while filtering. Shared because it uses no form state.
    ''' </summary>
    Private Shared Sub RellenarClbCriterio(clb As CheckedListBox,
                                           catalogo As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo),
                                           marcados As HashSet(Of Integer),
                                           filtroTexto As String)
        If clb Is Nothing Then
            Return
        End If
        ' Nothing and whitespace-only text both become "", which shows the whole catalogue.
        Dim f As String = (If(filtroTexto, "")).Trim()
        clb.BeginUpdate()
        Try
            clb.Items.Clear()
            If catalogo Is Nothing Then
                Return
            End If
            For Each it In catalogo
                If it Is Nothing OrElse it.Id <= 0 Then
                    Continue For
                End If
                If f <> "" AndAlso
                   (it.Cod Is Nothing OrElse it.Cod.IndexOf(f, StringComparison.OrdinalIgnoreCase) < 0) Then
                    Continue For
                End If
                Dim check As Boolean = marcados IsNot Nothing AndAlso marcados.Contains(it.Id)
                clb.Items.Add(it, check)
            Next
        Finally
            clb.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Only reads checked items currently in the list, so ids hidden by a search are not included;
    ''' callers add those from _marcadosPersistidos.
    ''' </summary>
    Private Function IdsMarcadosClb(clb As CheckedListBox) As HashSet(Of Integer)
        Dim r As New HashSet(Of Integer)()
        If clb Is Nothing Then
            Return r
        End If
        For i = 0 To clb.Items.Count - 1
            If clb.GetItemChecked(i) Then
                Dim it = TryCast(clb.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
                If it IsNot Nothing AndAlso it.Id > 0 Then
                    r.Add(it.Id)
                End If
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' Before the list is refilled, the visible check state is written into the persisted set.
    ''' Example: id 5 checked, then a search hides it; 5 stays in the set and reappears checked once
    ''' the search is cleared. Unchecked visible items are removed from the set.
    ''' </summary>
    Private Sub OnBuscarCatalogoCriterio(sender As Object, e As EventArgs)
        Dim tb = TryCast(sender, TextBox)
        If tb Is Nothing OrElse tb.Tag Is Nothing Then
            Return
        End If
        Dim idCrit As Integer = Convert.ToInt32(tb.Tag, CultureInfo.InvariantCulture)
        Dim clb As CheckedListBox = Nothing
        If Not _checkedLists.TryGetValue(idCrit, clb) OrElse clb Is Nothing Then
            Return
        End If
        Dim catalogo As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo) = Nothing
        If Not _catalogosClb.TryGetValue(idCrit, catalogo) Then
            Return
        End If

        Dim persist As HashSet(Of Integer) = Nothing
        If Not _marcadosPersistidos.TryGetValue(idCrit, persist) OrElse persist Is Nothing Then
            persist = New HashSet(Of Integer)()
            _marcadosPersistidos(idCrit) = persist
        End If
        For i = 0 To clb.Items.Count - 1
            Dim it = TryCast(clb.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
            If it Is Nothing Then
                Continue For
            End If
            If clb.GetItemChecked(i) Then
                persist.Add(it.Id)
            Else
                persist.Remove(it.Id)
            End If
        Next

        RellenarClbCriterio(clb, catalogo, persist, tb.Text)
    End Sub

    ''' <summary>
    ''' Checks only the items visible under the current search and adds them to the persisted set;
    ''' hidden items keep whatever state they had.
    ''' </summary>
    Private Sub OnMarcarTodosClb(sender As Object, e As EventArgs)
        Dim clb = TryCast(DirectCast(sender, Button).Tag, CheckedListBox)
        If clb Is Nothing Then
            Return
        End If
        For i = 0 To clb.Items.Count - 1
            clb.SetItemChecked(i, True)
        Next
        Dim idCrit = Convert.ToInt32(clb.Tag, CultureInfo.InvariantCulture)
        Dim persist As HashSet(Of Integer) = Nothing
        If Not _marcadosPersistidos.TryGetValue(idCrit, persist) OrElse persist Is Nothing Then
            persist = New HashSet(Of Integer)()
            _marcadosPersistidos(idCrit) = persist
        End If
        For i = 0 To clb.Items.Count - 1
            Dim it = TryCast(clb.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
            If it IsNot Nothing Then
                persist.Add(it.Id)
            End If
        Next
    End Sub

    Private Sub OnMarcarNingunoClb(sender As Object, e As EventArgs)
        Dim clb = TryCast(DirectCast(sender, Button).Tag, CheckedListBox)
        If clb Is Nothing Then
            Return
        End If
        For i = 0 To clb.Items.Count - 1
            clb.SetItemChecked(i, False)
        Next
        Dim idCrit = Convert.ToInt32(clb.Tag, CultureInfo.InvariantCulture)
        Dim persist As HashSet(Of Integer) = Nothing
        If _marcadosPersistidos.TryGetValue(idCrit, persist) AndAlso persist IsNot Nothing Then
            For i = 0 To clb.Items.Count - 1
                Dim it = TryCast(clb.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
                If it IsNot Nothing Then
                    persist.Remove(it.Id)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns visible checked ids plus persisted hidden ones, after syncing visible state into the
    ''' persisted set so a visible uncheck wins. The result never contains Nothing and is empty when
    ''' the criterion has no list or nothing is checked.
    ''' </summary>
    Private Function IdsSeleccionadosCriterio(idCriterio As Integer) As List(Of Integer?)
        Dim r As New List(Of Integer?)()
        Dim clb As CheckedListBox = Nothing
        If Not _checkedLists.TryGetValue(idCriterio, clb) OrElse clb Is Nothing Then
            Return r
        End If

        Dim marcadosVisibles As New HashSet(Of Integer)(IdsMarcadosClb(clb))
        Dim persist As HashSet(Of Integer) = Nothing
        If _marcadosPersistidos.TryGetValue(idCriterio, persist) AndAlso persist IsNot Nothing Then
            For i = 0 To clb.Items.Count - 1
                Dim it = TryCast(clb.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
                If it Is Nothing Then
                    Continue For
                End If
                If clb.GetItemChecked(i) Then
                    persist.Add(it.Id)
                Else
                    persist.Remove(it.Id)
                End If
            Next
            For Each idV In persist
                marcadosVisibles.Add(idV)
            Next
        End If

        For Each id In marcadosVisibles
            r.Add(id)
        Next
        Return r
    End Function

    ''' <summary>
    ''' An empty selection becomes a one-element list holding Nothing. Every active dimension
    ''' therefore appears in the dictionary with at least one value, and OnAnadirCombinaciones can
    ''' detect an END list holding only Nothing.
    ''' </summary>
    Private Shared Function IdsParaCombinacion(ids As List(Of Integer?)) As List(Of Integer?)
        If ids Is Nothing OrElse ids.Count = 0 Then
            Return New List(Of Integer?) From {Nothing}
        End If
        Return ids
    End Function

    ''' <summary>
    ''' Builds one value list per active criterion, keyed by the criterion's rule column, and
    ''' refuses to save unless the "id_end" list contains a real id. The numeric box value becomes
    ''' the percentage of every new rule.
    ''' </summary>
    Private Sub OnAnadirCombinaciones(sender As Object, e As EventArgs)
        Dim selecciones As New Dictionary(Of String, List(Of Integer?))()
        For Each c In PorcentajeEndAsuntoConsultas.CriteriosReglaActivos(_criterios)
            selecciones(c.ColumnaRegla) = IdsParaCombinacion(IdsSeleccionadosCriterio(c.IdCriterio))
        Next
        If Not selecciones.ContainsKey("id_end") OrElse
            selecciones("id_end").All(Function(x) Not x.HasValue) Then
            MessageBox.Show("Seleccione al menos un tipo END.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Returns the count of rules actually added; zero or less is reported as combinations that
        ' already existed.
        Dim n As Integer = PorcentajeEndAsuntoConsultas.GuardarReglasMasivasDinamico(_asunto, nudPorcentaje.Value, selecciones, _auth_id)
        If n <= 0 Then
            MessageBox.Show("No se añadieron reglas nuevas (combinaciones ya existentes).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Only the dashboard is notified here, and the recalculation reminder is folded into the
        ' success message, so the user sees one dialog instead of two.
        NotificarCambioConfigEndAlDashboard()
        MessageBox.Show(n.ToString(CultureInfo.InvariantCulture) & " regla(s) añadida(s)." & Environment.NewLine &
                        Environment.NewLine & MsgRecalcMarcajeEnd,
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        EnlazarGridReglas()
    End Sub

    ''' <summary>
    ''' Counts dimensions with at least one checked value; the filter is active only when that count
    ''' is positive. The row count shown comes from the grid's DataSource and is 0 whenever that
    ''' source is not a DataTable.
    ''' </summary>
    Private Sub OnFiltrarGrid(sender As Object, e As EventArgs)
        Dim nDimensiones As Integer = 0
        For Each c In PorcentajeEndAsuntoConsultas.CriteriosReglaActivos(_criterios)
            If IdsSeleccionadosCriterio(c.IdCriterio).Count > 0 Then
                nDimensiones += 1
            End If
        Next
        _filtroGridActivo = nDimensiones > 0
        AplicarVistaReglas()
        If lblFiltroEstado IsNot Nothing Then
            If Not _filtroGridActivo Then
                lblFiltroEstado.Text = "Sin filtro · marque valores y pulse Filtrar (esp y END juntos o por separado)"
                lblFiltroEstado.ForeColor = Color.DimGray
            Else
                Dim nf As Integer = If(dgvReglas.DataSource Is Nothing, 0,
                    (If(TypeOf dgvReglas.DataSource Is DataTable, DirectCast(dgvReglas.DataSource, DataTable).Rows.Count, 0)))
                lblFiltroEstado.Text = "Filtro activo (" & nDimensiones.ToString(CultureInfo.InvariantCulture) & " dimensión/es) · " & nf.ToString(CultureInfo.InvariantCulture) & " fila(s)"
                lblFiltroEstado.ForeColor = Color.DarkBlue
            End If
        End If
    End Sub

    Private Sub OnQuitarFiltroGrid(sender As Object, e As EventArgs)
        _filtroGridActivo = False
        AplicarVistaReglas()
        If lblFiltroEstado IsNot Nothing Then
            lblFiltroEstado.Text = "Sin filtro · marque especificación y/o tipo END (u otras dims) y pulse Filtrar"
            lblFiltroEstado.ForeColor = Color.DimGray
        End If
    End Sub

    ''' <summary>
    ''' Works on the ids from IdsReglasSeleccionParaEdicion, which may narrow pivot rows to the
    ''' checked END types. The confirmation formats the value with "0.##", so 12.50 reads as 12.5.
    ''' </summary>
    Private Sub OnModificarPorcentaje(sender As Object, e As EventArgs)
        If dgvReglas.SelectedRows.Count = 0 Then
            MessageBox.Show("Seleccione al menos una fila del grid.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        Dim ids = IdsReglasSeleccionParaEdicion()
        If ids.Count = 0 Then
            MessageBox.Show("No se encontraron reglas editables en la selección.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show("¿Asignar " & nudPorcentaje.Value.ToString("0.##", CultureInfo.InvariantCulture) &
                           "% a " & ids.Count.ToString(CultureInfo.InvariantCulture) & " regla(s)?",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        ' A result of zero or less means no rule changed, so nothing is notified and the grid is
        ' not reloaded.
        If PorcentajeEndAsuntoConsultas.ActualizarPorcentajeReglas(_asunto, ids, nudPorcentaje.Value, _auth_id) <= 0 Then
            MessageBox.Show("No se actualizó ninguna regla.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        NotificarReglasEndCambiadas()
        EnlazarGridReglas()
    End Sub

    ''' <summary>
    ''' Validation only records who validated and when, so unlike percentage changes it triggers no
    ''' dashboard notice or recalculation reminder; rebinding refreshes the summary label.
    ''' </summary>
    Private Sub OnValidarReglas(sender As Object, e As EventArgs)
        If Not ValidacionPermitida() Then
            Return
        End If
        Dim ids = IdsReglasSeleccionParaEdicion()
        If ids.Count = 0 Then
            MessageBox.Show("Seleccione al menos una fila del grid.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show("¿Validar " & ids.Count.ToString(CultureInfo.InvariantCulture) &
                           " regla(s)? Quedará registrado el empleado y la fecha (solo informativo).",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        If PorcentajeEndAsuntoConsultas.ValidarReglas(_asunto, ids, _auth_id) <= 0 Then
            MessageBox.Show("No se validó ninguna regla.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        EnlazarGridReglas()
    End Sub

    Private Sub OnQuitarValidacionReglas(sender As Object, e As EventArgs)
        If Not ValidacionPermitida() Then
            Return
        End If
        Dim ids = IdsReglasSeleccionParaEdicion()
        If ids.Count = 0 Then
            MessageBox.Show("Seleccione al menos una fila del grid.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If MessageBox.Show("¿Quitar la validación de " & ids.Count.ToString(CultureInfo.InvariantCulture) &
                           " regla(s)?",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        If PorcentajeEndAsuntoConsultas.QuitarValidacionReglas(_asunto, ids, _auth_id) <= 0 Then
            MessageBox.Show("No se quitó ninguna validación.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        EnlazarGridReglas()
    End Sub

    ''' <summary>
    ''' Acts only when exactly one row is selected and the grid has a "porcentaje" column with a
    ''' value. Values outside 0–100 are ignored because NumericUpDown rejects them.
    ''' </summary>
    Private Sub OnReglasSelectionChanged(sender As Object, e As EventArgs)
        If dgvReglas Is Nothing OrElse nudPorcentaje Is Nothing OrElse dgvReglas.SelectedRows.Count <> 1 Then
            Return
        End If
        Dim row = dgvReglas.SelectedRows(0)
        If row.IsNewRow OrElse Not dgvReglas.Columns.Contains("porcentaje") Then
            Return
        End If
        Dim v = row.Cells("porcentaje").Value
        If v Is Nothing OrElse IsDBNull(v) Then
            Return
        End If
        Dim pct As Decimal = Convert.ToDecimal(v, CultureInfo.InvariantCulture)
        If pct >= nudPorcentaje.Minimum AndAlso pct <= nudPorcentaje.Maximum Then
            nudPorcentaje.Value = pct
        End If
    End Sub

    ''' <summary>
    ''' Collects ids from the selected rows; a pivot row may list several. Ids ≤ 0 and duplicates
    ''' are dropped. If END values are checked, it keeps only rules whose id_end is among them.
    ''' Example: row ids 11,12,13 with id_end 1,2,3 and END {2} gives [12]. If nothing matches, all
    ''' ids are returned.
    ''' </summary>
    Private Function IdsReglasSeleccionParaEdicion() As List(Of Long)
        Dim allIds As New List(Of Long)()
        For Each row As DataGridViewRow In dgvReglas.SelectedRows
            If row.IsNewRow Then
                Continue For
            End If
            allIds.AddRange(IdsReglasDeFila(row))
        Next
        allIds = allIds.Where(Function(x) x > 0).Distinct().ToList()
        If allIds.Count = 0 OrElse _dtReglasCompleto Is Nothing Then
            Return allIds
        End If

        ' Narrowing only happens when the active criteria include one coded "end", compared
        ' ignoring case; otherwise every collected id is used.
        Dim critEnd = PorcentajeEndAsuntoConsultas.CriteriosReglaActivos(_criterios).
            FirstOrDefault(Function(c) String.Equals(c.Codigo, "end", StringComparison.OrdinalIgnoreCase))
        If critEnd Is Nothing Then
            Return allIds
        End If

        Dim idsEndFiltro = IdsSeleccionadosCriterio(critEnd.IdCriterio).
            Where(Function(x) x.HasValue).
            Select(Function(x) x.Value).ToList()
        If idsEndFiltro.Count = 0 Then
            Return allIds
        End If
        ' Without both columns in the loaded table, there is no way to map rule ids to END types,
        ' so the unnarrowed list is returned.
        If Not _dtReglasCompleto.Columns.Contains("id_end") OrElse
           Not _dtReglasCompleto.Columns.Contains("id_especificacion_porc_end") Then
            Return allIds
        End If

        Dim endOk As New HashSet(Of Integer)(idsEndFiltro)
        Dim idsSeleccionados As New HashSet(Of Long)(allIds)
        Dim idsFinales As New List(Of Long)()
        For Each dr As DataRow In _dtReglasCompleto.Rows
            If dr.IsNull("id_especificacion_porc_end") Then
                Continue For
            End If
            Dim idSpe As Long = Convert.ToInt64(dr("id_especificacion_porc_end"), CultureInfo.InvariantCulture)
            If Not idsSeleccionados.Contains(idSpe) Then
                Continue For
            End If
            If dr.IsNull("id_end") Then
                Continue For
            End If
            Dim idEnd As Integer = Convert.ToInt32(dr("id_end"), CultureInfo.InvariantCulture)
            If endOk.Contains(idEnd) Then
                idsFinales.Add(idSpe)
            End If
        Next
        If idsFinales.Count > 0 Then
            Return idsFinales
        End If
        Return allIds
    End Function

    ''' <summary>
    ''' Reloads from the database, then reapplies the current filter state and refreshes the
    ''' validation summary; every save path ends here so the grid matches the stored rules.
    ''' </summary>
    Private Sub EnlazarGridReglas()
        _dtReglasCompleto = PorcentajeEndAsuntoConsultas.CargarReglasAsunto(_asunto)
        AplicarVistaReglas()
        ActualizarResumenValidacion()
    End Sub

    ''' <summary>
    ''' The variable holds either the filtered table or the full one, and an empty table when
    ''' nothing is loaded. In marcaje mode the pivot result's first item becomes the data source.
    ''' Its style key, second item and the criteria list are stored in Tag for the grid styling.
    ''' </summary>
    Private Sub AplicarVistaReglas()
        Dim sinFiltro = If(_filtroGridActivo, FiltrarTablaReglas(_dtReglasCompleto), _dtReglasCompleto)
        If sinFiltro Is Nothing Then
            sinFiltro = New DataTable()
        End If
        Dim criteriosGrid = PorcentajeEndAsuntoConsultas.CriteriosReglaActivos(_criterios)
        If ModoMarcaje Then
            Dim pivotada = PorcentajeEndAsuntoConsultas.PivotReglasPorEnd(_asunto, sinFiltro, criteriosGrid)
            dgvReglas.Tag = New Object() {"pe_reglas_pivot_end", pivotada.Item2, criteriosGrid}
            dgvReglas.DataSource = pivotada.Item1
        Else
            dgvReglas.DataSource = sinFiltro
            PorcentajeEndAsuntoConsultas.ConfigurarColumnasGridReglas(dgvReglas, criteriosGrid)
        End If
    End Sub

    ''' <summary>
    ''' Keeps rows matching every dimension that has a selection, where any checked value of a
    ''' dimension counts. Example: specification {5}, END {2,3}: row (5,2) stays, (5,4) and (null,2)
    ''' go. Dimensions missing from the table are ignored, and with no selection the source itself
    ''' is returned uncopied.
    ''' </summary>
    Private Function FiltrarTablaReglas(src As DataTable) As DataTable
        If src Is Nothing Then
            Return New DataTable()
        End If
        Dim sel As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.OrdinalIgnoreCase)
        For Each c In PorcentajeEndAsuntoConsultas.CriteriosReglaActivos(_criterios)
            Dim ids = IdsSeleccionadosCriterio(c.IdCriterio).
                Where(Function(x) x.HasValue).
                Select(Function(x) x.Value).ToList()
            If ids.Count = 0 OrElse String.IsNullOrWhiteSpace(c.ColumnaRegla) Then
                Continue For
            End If
            sel(c.ColumnaRegla) = New HashSet(Of Integer)(ids)
        Next
        If sel.Count = 0 Then
            Return src
        End If
        ' Clone copies only the schema, so the result starts empty and the original table is never
        ' changed.
        Dim dt As DataTable = src.Clone()
        For Each dr As DataRow In src.Rows
            Dim coincide As Boolean = True
            For Each par In sel
                If src.Columns.Contains(par.Key) Then
                    If dr.IsNull(par.Key) Then
                        coincide = False
                        Exit For
                    End If
                    Dim v As Integer = Convert.ToInt32(dr(par.Key), CultureInfo.InvariantCulture)
                    If Not par.Value.Contains(v) Then
                        coincide = False
                        Exit For
                    End If
                End If
            Next
            If coincide Then
                dt.ImportRow(dr)
            End If
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Ignores changes made while loading. A mandatory criterion that gets unchecked is re-checked
    ''' under the guard, so the handler does not run again. Otherwise the new state is saved for the
    ''' whole list. The filter is reset because rebuilding the panels clears every selection, and
    ''' the grid is rebound with the new dimensions.
    ''' </summary>
    Private Sub OnCheckConfigCriterio(sender As Object, e As EventArgs)
        If _cargandoChecks Then
            Return
        End If
        Dim chk = DirectCast(sender, CheckBox)
        Dim idCriterio = Convert.ToInt32(chk.Tag, CultureInfo.InvariantCulture)
        Dim c = _criterios.FirstOrDefault(Function(x) x.IdCriterio = idCriterio)
        If c Is Nothing Then
            Return
        End If
        If c.Obligatorio AndAlso Not chk.Checked Then
            _cargandoChecks = True
            chk.Checked = True
            _cargandoChecks = False
            Return
        End If
        c.Activo = chk.Checked
        PorcentajeEndAsuntoConsultas.GuardarCriteriosAsunto(_asunto, _criterios, _auth_id)
        _filtroGridActivo = False
        ReconstruirPanelesCriterios()
        NotificarReglasEndCambiadas()
        EnlazarGridReglas()
        If lblFiltroEstado IsNot Nothing Then
            lblFiltroEstado.Text = "Sin filtro · marque especificación y/o tipo END (u otras dims) y pulse Filtrar"
            lblFiltroEstado.ForeColor = Color.DimGray
        End If
    End Sub

    ''' <summary>
    ''' Loads stored options under the guard, so setting them does not save them back. Stored mode
    ''' "SOLDADOR_WPS" checks both boxes, "SOLDADOR" only the first, and anything else neither. The
    ''' scope falls back to the first item when the stored text is not listed. Campo/taller is
    ''' checked only for "SEPARADO", ignoring case.
    ''' </summary>
    Private Sub CargarOpcionesBatch()
        If chkBatchSoldador Is Nothing OrElse chkBatchWps Is Nothing Then
            Return
        End If
        _cargandoChecks = True
        Try
            Dim modo As String = PorcentajeEndAsuntoConsultas.CargarModoBatch(_asunto)
            Select Case modo
                Case "SOLDADOR_WPS"
                    chkBatchSoldador.Checked = True
                    chkBatchWps.Checked = True
                Case "SOLDADOR"
                    chkBatchSoldador.Checked = True
                    chkBatchWps.Checked = False
                Case Else
                    chkBatchSoldador.Checked = False
                    chkBatchWps.Checked = False
            End Select
            chkBatchWps.Enabled = chkBatchSoldador.Checked AndAlso _puedeEditar
            If cmbAmbitoLiberacion IsNot Nothing Then
                Dim cfgLib = PorcentajeEndAsuntoConsultas.CargarConfigLiberacionEnd(_asunto)
                Dim ix As Integer = cmbAmbitoLiberacion.Items.IndexOf(cfgLib.Ambito)
                cmbAmbitoLiberacion.SelectedIndex = If(ix >= 0, ix, 0)
                If chkCampoTallerSeparado IsNot Nothing Then
                    chkCampoTallerSeparado.Checked = String.Equals(cfgLib.AmbitoCampoTaller, "SEPARADO", StringComparison.OrdinalIgnoreCase)
                End If
            End If
        Finally
            _cargandoChecks = False
        End Try
    End Sub

    ''' <summary>
    ''' Reads the current configuration, changes only the scope and saves it, so the campo/taller
    ''' setting stored alongside is kept.
    ''' </summary>
    Private Sub OnAmbitoLiberacionChanged(sender As Object, e As EventArgs)
        If _cargandoChecks OrElse cmbAmbitoLiberacion Is Nothing Then
            Return
        End If
        Dim cfg = PorcentajeEndAsuntoConsultas.CargarConfigLiberacionEnd(_asunto)
        cfg.Ambito = Convert.ToString(cmbAmbitoLiberacion.SelectedItem, CultureInfo.InvariantCulture)
        PorcentajeEndAsuntoConsultas.GuardarConfigLiberacionEnd(_asunto, cfg, _auth_id)
    End Sub

    ''' <summary>
    ''' Same read-change-save pattern as the scope, storing "SEPARADO" or "UNIFICADO" and leaving
    ''' the scope untouched.
    ''' </summary>
    Private Sub OnCampoTallerSeparadoChanged(sender As Object, e As EventArgs)
        If _cargandoChecks OrElse chkCampoTallerSeparado Is Nothing Then
            Return
        End If
        Dim cfg = PorcentajeEndAsuntoConsultas.CargarConfigLiberacionEnd(_asunto)
        cfg.AmbitoCampoTaller = If(chkCampoTallerSeparado.Checked, "SEPARADO", "UNIFICADO")
        PorcentajeEndAsuntoConsultas.GuardarConfigLiberacionEnd(_asunto, cfg, _auth_id)
    End Sub

    ''' <summary>
    ''' Mode is NINGUNO without welder, SOLDADOR_WPS with both, and SOLDADOR with welder only.
    ''' Unchecking the welder box also clears WPS. That raises this handler again for chkBatchWps,
    ''' which saves NINGUNO before the outer call saves the same value.
    ''' </summary>
    Private Sub OnOpcionesBatchChanged(sender As Object, e As EventArgs)
        If _cargandoChecks Then
            Return
        End If
        If sender Is chkBatchSoldador Then
            If Not chkBatchSoldador.Checked Then
                chkBatchWps.Checked = False
            End If
        End If
        chkBatchWps.Enabled = chkBatchSoldador.Checked
        Dim modo As String
        If Not chkBatchSoldador.Checked Then
            modo = "NINGUNO"
        ElseIf chkBatchWps.Checked Then
            modo = "SOLDADOR_WPS"
        Else
            modo = "SOLDADOR"
        End If
        PorcentajeEndAsuntoConsultas.GuardarModoBatch(_asunto, modo, _auth_id)
    End Sub

    ''' <summary>
    ''' Id and helper columns are hidden but must remain in the data, because OnAnadirZonaTecnico
    ''' reads them from the selected row's cells.
    ''' </summary>
    Private Sub EnlazarGridZonasTecnico()
        If dgvZonasTecnico Is Nothing Then
            Return
        End If
        dgvZonasTecnico.DataSource = PorcentajeEndAsuntoConsultas.CargarZonasTecnicoAsunto(_asunto)
        If dgvZonasTecnico.Columns.Contains("id_zona_tecnico") Then
            dgvZonasTecnico.Columns("id_zona_tecnico").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("id_contrato_unidad") Then
            dgvZonasTecnico.Columns("id_contrato_unidad").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("cod_empleado") Then
            dgvZonasTecnico.Columns("cod_empleado").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("nombre_tecnico") Then
            dgvZonasTecnico.Columns("nombre_tecnico").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("id_laboratorio") Then
            dgvZonasTecnico.Columns("id_laboratorio").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("laboratorio") Then
            dgvZonasTecnico.Columns("laboratorio").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("id_ventana_end") Then
            dgvZonasTecnico.Columns("id_ventana_end").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("ventana_end") Then
            dgvZonasTecnico.Columns("ventana_end").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("activo") Then
            dgvZonasTecnico.Columns("activo").Visible = False
        End If
        If dgvZonasTecnico.Columns.Contains("cod_unidad") Then
            dgvZonasTecnico.Columns("cod_unidad").HeaderText = "Área"
        End If
        If dgvZonasTecnico.Columns.Contains("nombre_empleado") Then
            dgvZonasTecnico.Columns("nombre_empleado").HeaderText = "Técnico"
        End If
        If dgvZonasTecnico.Columns.Contains("f_inicio") Then
            dgvZonasTecnico.Columns("f_inicio").HeaderText = "Inicio"
        End If
        If dgvZonasTecnico.Columns.Contains("f_fin") Then
            dgvZonasTecnico.Columns("f_fin").HeaderText = "Fin"
        End If
    End Sub

    ''' <summary>
    ''' With a row selected, the dialog opens pre-filled from that row's cells, dates truncated to
    ''' the day. Without one, it opens empty for a new assignment. The grid is reloaded only when
    ''' the dialog returns a zone.
    ''' </summary>
    Private Sub OnAnadirZonaTecnico(sender As Object, e As EventArgs)
        Dim existente As PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd = Nothing
        If dgvZonasTecnico.SelectedRows.Count > 0 Then
            Dim row = dgvZonasTecnico.SelectedRows(0)
            existente = New PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd() With {
                .IdZonaTecnico = Convert.ToInt32(row.Cells("id_zona_tecnico").Value, CultureInfo.InvariantCulture),
                .IdContratoUnidad = Convert.ToInt32(row.Cells("id_contrato_unidad").Value, CultureInfo.InvariantCulture),
                .CodUnidad = Convert.ToString(row.Cells("cod_unidad").Value, CultureInfo.InvariantCulture),
                .NombreEmpleado = Convert.ToString(row.Cells("nombre_empleado").Value, CultureInfo.InvariantCulture),
                .NombreTecnico = Convert.ToString(row.Cells("nombre_tecnico").Value, CultureInfo.InvariantCulture)
            }
            If row.Cells("cod_empleado").Value IsNot Nothing AndAlso
               Not IsDBNull(row.Cells("cod_empleado").Value) Then
                existente.CodEmpleado = Convert.ToInt32(row.Cells("cod_empleado").Value, CultureInfo.InvariantCulture)
            End If
            If row.Cells("f_inicio").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("f_inicio").Value) Then
                existente.FInicio = Convert.ToDateTime(row.Cells("f_inicio").Value, CultureInfo.InvariantCulture).Date
            End If
            If row.Cells("f_fin").Value IsNot Nothing AndAlso Not IsDBNull(row.Cells("f_fin").Value) Then
                existente.FFin = Convert.ToDateTime(row.Cells("f_fin").Value, CultureInfo.InvariantCulture).Date
            End If
        End If
        Dim zona = MostrarDialogoZonaTecnico(existente)
        If zona Is Nothing Then
            Return
        End If
        PorcentajeEndAsuntoConsultas.GuardarZonaTecnico(_asunto, zona, _auth_id)
        EnlazarGridZonasTecnico()
    End Sub

    ''' <summary>
    ''' Builds a modal dialog and returns the zone, or Nothing on cancel. Guardar has no
    ''' DialogResult of its own. Its handler validates area, employee and any conflict, fills the
    ''' outer resultado variable and only then sets OK, so a failed check keeps the dialog open.
    ''' </summary>
    Private Function MostrarDialogoZonaTecnico(editar As PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd) _
        As PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd
        Dim resultado As PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd = Nothing
        Dim areas = PorcentajeEndAsuntoConsultas.CargarAreasContratoAsunto(_asunto)
        Dim empleados = PorcentajeEndAsuntoConsultas.CargarCatalogoEmpleadosTecnicoEnd()
        Using dlg As New Form()
            dlg.Text = If(editar Is Nothing, "Asignar técnico END a área", "Editar asignación · " & editar.CodUnidad)
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.Width = 520
            dlg.Height = 400
            dlg.Owner = Me

            Dim tlp As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 6,
                .Padding = New Padding(10)
            }
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 110))
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 45))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))

            Dim cboArea As New ComboBox() With {
                .DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill
            }
            ' Area combo is filled through the form's helper with "cod" as display and "id" as
            ' value. When editing, it is fixed to the existing area and locked, so only technician
            ' and dates can change.
            _funciones.cargar_combobox2(cboArea, areas, "cod", "id")
            If editar IsNot Nothing AndAlso editar.IdContratoUnidad > 0 Then
                cboArea.SelectedValue = editar.IdContratoUnidad
                cboArea.Enabled = False
            End If

            Dim empUi = EmpleadoBuscadorEndUi.Crear(_funciones, empleados, _auth_id, dlg, True)
            Dim pnlEmp = empUi.Panel
            Dim txtEmp = empUi.TextBox
            Dim lstEmp = empUi.ListBox
            If editar IsNot Nothing Then
                If editar.CodEmpleado.HasValue AndAlso editar.CodEmpleado.Value > 0 Then
                    empUi.EstablecerPorCodigo(editar.CodEmpleado.Value)
                ElseIf Not String.IsNullOrWhiteSpace(editar.NombreEmpleado) Then
                    empUi.EstablecerPorTexto(editar.NombreEmpleado)
                End If
            End If

            ' Start date defaults to today when there is no stored start. The end picker's
            ' checkbox marks whether an end date exists: unchecked means the assignment is
            ' current.
            Dim dtpInicio As New DateTimePicker() With {
                .Format = DateTimePickerFormat.Short, .Dock = DockStyle.Left, .Width = 120,
                .Value = If(editar?.FInicio, Date.Today)
            }
            Dim dtpFin As New DateTimePicker() With {
                .Format = DateTimePickerFormat.Short, .Dock = DockStyle.Left, .Width = 120,
                .ShowCheckBox = True, .Checked = editar IsNot Nothing AndAlso editar.FFin.HasValue
            }
            If editar IsNot Nothing AndAlso editar.FFin.HasValue Then
                dtpFin.Value = editar.FFin.Value
            End If

            tlp.Controls.Add(New Label() With {.Text = "Área", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
            tlp.Controls.Add(cboArea, 1, 0)
            tlp.Controls.Add(New Label() With {.Text = "Técnico", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.TopLeft}, 0, 1)
            tlp.Controls.Add(pnlEmp, 1, 1)
            tlp.Controls.Add(New Label() With {.Text = "Inicio", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 2)
            tlp.Controls.Add(dtpInicio, 1, 2)
            tlp.Controls.Add(New Label() With {.Text = "Fin", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft}, 0, 3)
            tlp.Controls.Add(dtpFin, 1, 3)
            tlp.Controls.Add(New Label() With {.Text = "Fin opcional: desmarcado = vigente. Laboratorio y remesa se eligen al crear la remesa.", .Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.DimGray}, 0, 4)
            tlp.SetColumnSpan(tlp.GetControlFromPosition(0, 4), 2)

            Dim flpBtns As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft}
            Dim btnOk As New Button() With {.Text = "Guardar", .Width = 90}
            Dim btnCancel As New Button() With {.Text = "Cancelar", .Width = 90, .DialogResult = DialogResult.Cancel}
            flpBtns.Controls.Add(btnOk)
            flpBtns.Controls.Add(btnCancel)
            tlp.Controls.Add(flpBtns, 0, 5)
            tlp.SetColumnSpan(flpBtns, 2)

            AddHandler btnOk.Click,
                Sub(s, ev)
                    Dim idArea As Integer = 0
                    If cboArea.SelectedValue IsNot Nothing AndAlso Not IsDBNull(cboArea.SelectedValue) Then
                        idArea = Convert.ToInt32(cboArea.SelectedValue, CultureInfo.InvariantCulture)
                    End If
                    If idArea <= 0 Then
                        MessageBox.Show(dlg, "Seleccione un área.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    Dim codEmp As Integer = empUi.CodEmpleadoSeleccionado()
                    If codEmp <= 0 Then
                        MessageBox.Show(dlg, "Seleccione un técnico de la lista de empleados.", dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                    Dim codArea = ""
                    If cboArea.SelectedItem IsNot Nothing Then
                        Dim drv = TryCast(cboArea.SelectedItem, DataRowView)
                        If drv IsNot Nothing Then
                            codArea = Convert.ToString(drv("cod"), CultureInfo.InvariantCulture)
                        End If
                    End If
                    ' Lists other active areas for the same employee, excluding the chosen one. A
                    ' non-empty list asks for confirmation, so assigning one technician to several
                    ' areas is allowed but deliberate.
                    Dim zonasConflict = PorcentajeEndAsuntoConsultas.ListarAreasActivasDeEmpleado(_asunto, codEmp, idArea)
                    If zonasConflict.Count > 0 Then
                        Dim msgConfl = "El empleado ya está asignado al área: " & String.Join(", ", zonasConflict) & "." &
                                       Environment.NewLine & "¿Desea asignarlo también al área " & codArea & "?"
                        If MessageBox.Show(dlg, msgConfl, dlg.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                            Return
                        End If
                    End If
                    Dim fFin As Date? = Nothing
                    If dtpFin.Checked Then
                        fFin = dtpFin.Value.Date
                    End If
                    ' The employee name is taken from the search box text, while the code comes
                    ' from the search helper's selection.
                    resultado = New PorcentajeEndAsuntoConsultas.ZonaTecnicoEnd() With {
                        .IdContratoUnidad = idArea, .CodUnidad = codArea, .CodEmpleado = codEmp, .NombreEmpleado = txtEmp.Text.Trim(),
                        .FInicio = dtpInicio.Value.Date, .FFin = fFin
                    }
                    dlg.DialogResult = DialogResult.OK
                End Sub

            dlg.Controls.Add(tlp)
            dlg.CancelButton = btnCancel
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Return resultado
            End If
        End Using
        Return Nothing
    End Function

    ''' <summary>
    ''' Sends the selected zone id for finishing; the confirmation text says the end date becomes
    ''' today.
    ''' </summary>
    Private Sub OnEliminarZonaTecnico(sender As Object, e As EventArgs)
        If dgvZonasTecnico.SelectedRows.Count = 0 Then
            Return
        End If
        If MessageBox.Show("¿Finalizar la asignación seleccionada (fecha fin = hoy)?", Me.Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        Dim idZona = Convert.ToInt32(dgvZonasTecnico.SelectedRows(0).Cells("id_zona_tecnico").Value, CultureInfo.InvariantCulture)
        PorcentajeEndAsuntoConsultas.EliminarZonaTecnico(_asunto, idZona, _auth_id)
        EnlazarGridZonasTecnico()
    End Sub

    ''' <summary>
    ''' Unlike modify and validate, deletion uses every id listed in the selected rows without END
    ''' narrowing, so deleting a pivot row removes all rules it combines.
    ''' </summary>
    Private Sub OnEliminarReglas(sender As Object, e As EventArgs)
        If dgvReglas.SelectedRows.Count = 0 Then
            Return
        End If
        If MessageBox.Show("¿Eliminar las reglas seleccionadas?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        Dim ids As New List(Of Long)()
        For Each row As DataGridViewRow In dgvReglas.SelectedRows
            If Not row.IsNewRow Then
                ids.AddRange(IdsReglasDeFila(row))
            End If
        Next
        If ids.Count = 0 Then
            Return
        End If
        PorcentajeEndAsuntoConsultas.EliminarReglas(_asunto, ids, _auth_id)
        NotificarReglasEndCambiadas()
        EnlazarGridReglas()
    End Sub

    ''' <summary>
    ''' Pivoted grids list rule ids comma-separated in id_reglas_combinacion: "11, 12,x,0" yields
    ''' [11, 12], since parts that fail to parse or are ≤ 0 are dropped. Otherwise the single id
    ''' column is read. With neither column the list is empty.
    ''' </summary>
    Private Function IdsReglasDeFila(r As DataGridViewRow) As List(Of Long)
        Dim ids As New List(Of Long)()
        Dim colComp As String = "id_reglas_combinacion"
        Dim colId As String = "id_especificacion_porc_end"
        If dgvReglas.Columns.Contains(colComp) Then
            For Each parte In Convert.ToString(r.Cells(colComp).Value, CultureInfo.InvariantCulture).Split(","c)
                Dim n As Long
                If Long.TryParse(parte.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, n) AndAlso n > 0 Then
                    ids.Add(n)
                End If
            Next
        ElseIf dgvReglas.Columns.Contains(colId) Then
            Dim v = r.Cells(colId).Value
            If v IsNot Nothing AndAlso Not IsDBNull(v) Then
                Dim n As Long = Convert.ToInt64(v, CultureInfo.InvariantCulture)
                If n > 0 Then
                    ids.Add(n)
                End If
            End If
        End If
        Return ids
    End Function

    ''' <summary>
    ''' Repeats the Load bindings without rebuilding the UI. Panels are rebuilt, so selections are
    ''' cleared. _filtroGridActivo keeps its value, but FiltrarTablaReglas then finds no selection
    ''' and returns the full table, so the grid shows every rule.
    ''' </summary>
    Private Sub OnRecargar(sender As Object, e As EventArgs)
        _criterios = PorcentajeEndAsuntoConsultas.CargarCatalogoCriterios(_asunto)
        ConstruirChecksConfiguracion()
        ReconstruirPanelesCriterios()
        If Not ModoMarcaje Then
            CargarOpcionesBatch()
            EnlazarGridZonasTecnico()
        End If
        EnlazarGridReglas()
        EnlazarGridUtRxReglas()
        EnlazarGridEndAplica()
        EnlazarGridEndComplemento()
    End Sub

    ''' <summary>
    ''' Shared by every grid here; formatting and parsing errors in read-only cells are swallowed
    ''' instead of raising an exception.
    ''' </summary>
    Private Sub OnGridDataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.ThrowException = False
    End Sub

    ''' <summary>
    ''' Three tabs, each with its own grid and buttons; the grid fields are assigned here, so this
    ''' must run before the matching Enlazar methods bind them.
    ''' </summary>
    Private Function CrearPanelReglasUnionTabs() As GroupBox
        Dim gb As New GroupBox() With {
            .Text = "Reglas por unión (técnica Rx/PAUT, aplicabilidad END, complementos)",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(6)
        }
        tabReglasUnion = New TabControl() With {.Dock = DockStyle.Fill}
        tabReglasUnion.TabPages.Add(New TabPage("Técnica Rx/PAUT") With {.Padding = New Padding(4)})
        tabReglasUnion.TabPages.Add(New TabPage("Aplicabilidad END") With {.Padding = New Padding(4)})
        tabReglasUnion.TabPages.Add(New TabPage("Complementos") With {.Padding = New Padding(4)})
        tabReglasUnion.TabPages(0).Controls.Add(CrearPanelUtRxReglasInterno())
        tabReglasUnion.TabPages(1).Controls.Add(CrearPanelEndAplica())
        tabReglasUnion.TabPages(2).Controls.Add(CrearPanelEndComplemento())
        gb.Controls.Add(tabReglasUnion)
        Return gb
    End Function

    ''' <summary>Pestaña Técnica Rx/PAUT: quién decide radiografía (no es un END de la batería).</summary>
    Private Function CrearPanelUtRxReglasInterno() As Control
        ' The tab's buttons register as edit controls. Double-clicking the grid still opens the
        ' editor, and OnUtRxEditar checks EdicionPermitida for that path.
        Dim pnl As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3
        }
        pnl.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        pnl.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        pnl.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        Dim lbl As New Label() With {
            .Dock = DockStyle.Fill,
            .Text = "Deciden la técnica de radiografía (Rx o PAUT). UT es un END aparte, solo por % de especificación.",
            .AutoEllipsis = True
        }
        dgvUtRxReglas = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoGenerateColumns = True,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False
        }
        AddHandler dgvUtRxReglas.DataError, AddressOf OnGridDataError
        AddHandler dgvUtRxReglas.DoubleClick, AddressOf OnUtRxEditar
        Dim flp As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        btUtRxAnadir = New Button() With {.Text = "Añadir", .Width = 72, .Height = 26}
        btUtRxEditar = New Button() With {.Text = "Editar", .Width = 72, .Height = 26}
        btUtRxEliminar = New Button() With {.Text = "Eliminar", .Width = 72, .Height = 26}
        btUtRxSubir = New Button() With {.Text = "Subir", .Width = 60, .Height = 26}
        btUtRxBajar = New Button() With {.Text = "Bajar", .Width = 60, .Height = 26}
        btUtRxRestaurar = New Button() With {.Text = "Restaurar Rx/PAUT", .Width = 120, .Height = 26}
        AddHandler btUtRxAnadir.Click, AddressOf OnUtRxAnadir
        AddHandler btUtRxEditar.Click, AddressOf OnUtRxEditar
        AddHandler btUtRxEliminar.Click, AddressOf OnUtRxEliminar
        AddHandler btUtRxSubir.Click, AddressOf OnUtRxSubir
        AddHandler btUtRxBajar.Click, AddressOf OnUtRxBajar
        AddHandler btUtRxRestaurar.Click, AddressOf OnUtRxRestaurar
        flp.Controls.AddRange({btUtRxAnadir, btUtRxEditar, btUtRxEliminar, btUtRxSubir, btUtRxBajar, btUtRxRestaurar})
        _controlesEdicion.AddRange({btUtRxAnadir, btUtRxEditar, btUtRxEliminar, btUtRxSubir, btUtRxBajar, btUtRxRestaurar})
        pnl.Controls.Add(lbl, 0, 0)
        pnl.Controls.Add(dgvUtRxReglas, 0, 1)
        pnl.Controls.Add(flp, 0, 2)
        Return pnl
    End Function

    ''' <summary>
    ''' Aplicabilidad tab: grid plus add/edit/delete/restore buttons, all registered for read-only
    ''' disabling; double-click reaches the same guarded editor as Editar.
    ''' </summary>
    Private Function CrearPanelEndAplica() As Control
        Dim pnl As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        pnl.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        pnl.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        dgvEndAplica = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoGenerateColumns = True,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False
        }
        AddHandler dgvEndAplica.DataError, AddressOf OnGridDataError
        AddHandler dgvEndAplica.DoubleClick, AddressOf OnEndAplicaEditar
        Dim flp As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        Dim btnA As New Button() With {.Text = "Añadir", .Width = 72, .Height = 26}
        Dim btnE As New Button() With {.Text = "Editar", .Width = 72, .Height = 26}
        Dim btnD As New Button() With {.Text = "Eliminar", .Width = 72, .Height = 26}
        Dim btnR As New Button() With {.Text = "Restaurar predeterminadas", .Width = 160, .Height = 26}
        AddHandler btnA.Click, AddressOf OnEndAplicaAnadir
        AddHandler btnE.Click, AddressOf OnEndAplicaEditar
        AddHandler btnD.Click, AddressOf OnEndAplicaEliminar
        AddHandler btnR.Click, AddressOf OnEndAplicaRestaurar
        flp.Controls.AddRange({btnA, btnE, btnD, btnR})
        _controlesEdicion.AddRange({btnA, btnE, btnD, btnR})
        pnl.Controls.Add(dgvEndAplica, 0, 0)
        pnl.Controls.Add(flp, 0, 1)
        Return pnl
    End Function

    ''' <summary>
    ''' Complementos tab: same layout as aplicabilidad but without a restore button.
    ''' </summary>
    Private Function CrearPanelEndComplemento() As Control
        Dim pnl As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2
        }
        pnl.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        pnl.RowStyles.Add(New RowStyle(SizeType.Absolute, 32))
        dgvEndComplemento = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AutoGenerateColumns = True,
            .RowHeadersVisible = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = False
        }
        AddHandler dgvEndComplemento.DataError, AddressOf OnGridDataError
        AddHandler dgvEndComplemento.DoubleClick, AddressOf OnEndComplementoEditar
        Dim flp As New FlowLayoutPanel() With {.Dock = DockStyle.Fill}
        Dim btnA As New Button() With {.Text = "Añadir", .Width = 72, .Height = 26}
        Dim btnE As New Button() With {.Text = "Editar", .Width = 72, .Height = 26}
        Dim btnD As New Button() With {.Text = "Eliminar", .Width = 72, .Height = 26}
        AddHandler btnA.Click, AddressOf OnEndComplementoAnadir
        AddHandler btnE.Click, AddressOf OnEndComplementoEditar
        AddHandler btnD.Click, AddressOf OnEndComplementoEliminar
        flp.Controls.AddRange({btnA, btnE, btnD})
        _controlesEdicion.AddRange({btnA, btnE, btnD})
        pnl.Controls.Add(dgvEndComplemento, 0, 0)
        pnl.Controls.Add(flp, 0, 1)
        Return pnl
    End Function

    ''' <summary>
    ''' Shows an empty grid when the schema is missing. Otherwise defaults are ensured on every bind
    ''' before loading. Conditions become text: an empty technique condition shows "—", and the
    ''' radiography flag shows "Sí" for 1, "No" for any other value and "—" when unset.
    ''' </summary>
    Private Sub EnlazarGridEndAplica()
        If dgvEndAplica Is Nothing Then
            Return
        End If
        If Not PorcentajeEndEndUnionReglas.EndUnionEsquemaDisponible() Then
            dgvEndAplica.DataSource = Nothing
            Return
        End If
        PorcentajeEndEndUnionReglas.AsegurarReglasPredeterminadas(_asunto, _auth_id)
        _reglasEndAplica = PorcentajeEndEndUnionReglas.CargarReglasAplica(_asunto, False)
        Dim dt As New DataTable()
        dt.Columns.Add("id_end_aplica", GetType(Integer))
        dt.Columns.Add("orden", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("activo", GetType(String))
        dt.Columns.Add("ut_rx", GetType(String))
        dt.Columns.Add("tt", GetType(String))
        dt.Columns.Add("tipo_pieza", GetType(String))
        dt.Columns.Add("rad_union", GetType(String))
        For Each r In _reglasEndAplica
            dt.Rows.Add(r.IdRegla, r.Orden, r.Etiqueta, r.CodEnd,
                If(r.Activo, "Sí", "No"),
                If(String.IsNullOrWhiteSpace(r.CondUtRx), "—", r.CondUtRx),
                TextoCondTt(r.CondTt),
                PorcentajeEndEndUnionReglas.TextoTipoPieza(r.CondTipoPieza),
                If(Not r.CondRadUnion.HasValue, "—", If(r.CondRadUnion.Value = 1, "Sí", "No")))
        Next
        dgvEndAplica.DataSource = dt
        If dgvEndAplica.Columns.Contains("id_end_aplica") Then
            dgvEndAplica.Columns("id_end_aplica").Visible = False
        End If
        If dgvEndAplica.Columns.Contains("ut_rx") Then
            dgvEndAplica.Columns("ut_rx").HeaderText = "Cond. técnica"
        End If
    End Sub

    ''' <summary>
    ''' Same schema guard and default seeding as the aplicabilidad grid. Technique and piece
    ''' conditions are converted to text by PorcentajeEndEndUnionReglas.
    ''' </summary>
    Private Sub EnlazarGridEndComplemento()
        If dgvEndComplemento Is Nothing Then
            Return
        End If
        If Not PorcentajeEndEndUnionReglas.EndUnionEsquemaDisponible() Then
            dgvEndComplemento.DataSource = Nothing
            Return
        End If
        PorcentajeEndEndUnionReglas.AsegurarReglasPredeterminadas(_asunto, _auth_id)
        _reglasEndComplemento = PorcentajeEndEndUnionReglas.CargarReglasComplemento(_asunto, False)
        Dim dt As New DataTable()
        dt.Columns.Add("id_end_complemento", GetType(Integer))
        dt.Columns.Add("orden", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        dt.Columns.Add("disparador", GetType(String))
        dt.Columns.Add("complemento", GetType(String))
        dt.Columns.Add("activo", GetType(String))
        dt.Columns.Add("modo_pct", GetType(String))
        dt.Columns.Add("tt", GetType(String))
        dt.Columns.Add("tecnica", GetType(String))
        dt.Columns.Add("tipo_pieza", GetType(String))
        For Each r In _reglasEndComplemento
            dt.Rows.Add(r.IdRegla, r.Orden, r.Etiqueta, r.DisparadorEnd, r.CodEndComplemento,
                If(r.Activo, "Sí", "No"), r.ModoPct, TextoCondTt(r.CondTt),
                PorcentajeEndEndUnionReglas.TextoCondTecnica(r.CondTecnicaRx),
                PorcentajeEndEndUnionReglas.TextoTipoPieza(r.CondTipoPieza))
        Next
        dgvEndComplemento.DataSource = dt
        If dgvEndComplemento.Columns.Contains("id_end_complemento") Then
            dgvEndComplemento.Columns("id_end_complemento").Visible = False
        End If
        If dgvEndComplemento.Columns.Contains("tecnica") Then
            dgvEndComplemento.Columns("tecnica").HeaderText = "Técnica Rx/PAUT"
        End If
    End Sub

    ''' <summary>
    ''' Nothing shows "—", 1 shows "Con TT" and every other value, not just 0, shows "Sin TT".
    ''' </summary>
    Private Shared Function TextoCondTt(v As Integer?) As String
        If Not v.HasValue Then
            Return "—"
        End If
        Return If(v.Value = 1, "Con TT", "Sin TT")
    End Function

    ' --- END asociados a unión ---
    Private Sub OnEndAplicaAnadir()
        ' New rules go 10 after the highest order: orders 10, 20, 35 give 45, and an empty list
        ' gives 10. The handler has no parameters, which Visual Basic accepts for Click through
        ' relaxed delegate conversion.
        Dim maxOrden As Integer = If(_reglasEndAplica IsNot Nothing AndAlso _reglasEndAplica.Count > 0,
            _reglasEndAplica.Max(Function(x) x.Orden), 0)
        Dim nueva As New PorcentajeEndEndUnionReglas.ReglaEndAplica() With {
            .IdAsunto = _asunto,
            .Orden = maxOrden + 10,
            .Etiqueta = "Nueva regla",
            .CodEnd = "UT",
            .Activo = True
        }
        If MostrarDialogoEndAplica(nueva) Then
            NotificarReglasUnionEndCambiadas()
            EnlazarGridEndAplica()
        End If
    End Sub

    ''' <summary>
    ''' Editing works on a copy because the dialog writes into the object it receives, keeping the
    ''' cached list unchanged; the grid is rebuilt from the database after saving.
    ''' </summary>
    Private Sub OnEndAplicaEditar()
        If Not EdicionPermitida() Then
            Return
        End If
        Dim r = ReglaEndAplicaSeleccionada()
        If r Is Nothing Then
            Return
        End If
        Dim edit As PorcentajeEndEndUnionReglas.ReglaEndAplica = ClonarReglaAplica(r)
        If MostrarDialogoEndAplica(edit) Then
            NotificarReglasUnionEndCambiadas()
            EnlazarGridEndAplica()
        End If
    End Sub

    Private Sub OnEndAplicaEliminar()
        Dim r = ReglaEndAplicaSeleccionada()
        If r Is Nothing Then
            Return
        End If
        If MessageBox.Show("¿Eliminar regla de aplicabilidad?", Me.Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        PorcentajeEndEndUnionReglas.EliminarReglaAplica(_asunto, r.IdRegla, _auth_id)
        NotificarReglasUnionEndCambiadas()
        EnlazarGridEndAplica()
    End Sub

    ''' <summary>
    ''' Deletes every aplicabilidad rule, then lets AsegurarReglasPredeterminadas seed the defaults
    ''' again. The complement grid is rebound too, since the same call serves both rule kinds.
    ''' </summary>
    Private Sub OnEndAplicaRestaurar()
        If MessageBox.Show("¿Restaurar reglas de aplicabilidad predeterminadas?", Me.Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        For Each r In PorcentajeEndEndUnionReglas.CargarReglasAplica(_asunto, False)
            PorcentajeEndEndUnionReglas.EliminarReglaAplica(_asunto, r.IdRegla, _auth_id)
        Next
        PorcentajeEndEndUnionReglas.AsegurarReglasPredeterminadas(_asunto, _auth_id)
        NotificarReglasUnionEndCambiadas()
        EnlazarGridEndAplica()
        EnlazarGridEndComplemento()
    End Sub

    ''' <summary>
    ''' New complement rules start from RX_FAMILIA, PM and IGUAL_DISPARADOR, with the order 10 past
    ''' the current highest.
    ''' </summary>
    Private Sub OnEndComplementoAnadir()
        Dim maxOrden As Integer = If(_reglasEndComplemento IsNot Nothing AndAlso _reglasEndComplemento.Count > 0,
            _reglasEndComplemento.Max(Function(x) x.Orden), 0)
        Dim nueva As New PorcentajeEndEndUnionReglas.ReglaEndComplemento() With {
            .IdAsunto = _asunto,
            .Orden = maxOrden + 10,
            .Etiqueta = "Nueva regla",
            .DisparadorEnd = "RX_FAMILIA",
            .CodEndComplemento = "PM",
            .ModoPct = "IGUAL_DISPARADOR",
            .Activo = True
        }
        If MostrarDialogoEndComplemento(nueva) Then
            NotificarReglasUnionEndCambiadas()
            EnlazarGridEndComplemento()
        End If
    End Sub

    Private Sub OnEndComplementoEditar()
        If Not EdicionPermitida() Then
            Return
        End If
        Dim r = ReglaEndComplementoSeleccionada()
        If r Is Nothing Then
            Return
        End If
        Dim edit As PorcentajeEndEndUnionReglas.ReglaEndComplemento = ClonarReglaComplemento(r)
        If MostrarDialogoEndComplemento(edit) Then
            NotificarReglasUnionEndCambiadas()
            EnlazarGridEndComplemento()
        End If
    End Sub

    Private Sub OnEndComplementoEliminar()
        Dim r = ReglaEndComplementoSeleccionada()
        If r Is Nothing Then
            Return
        End If
        If MessageBox.Show("¿Eliminar regla complementaria?", Me.Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        PorcentajeEndEndUnionReglas.EliminarReglaComplemento(_asunto, r.IdRegla, _auth_id)
        NotificarReglasUnionEndCambiadas()
        EnlazarGridEndComplemento()
    End Sub

    ''' <summary>
    ''' Reads the hidden id of the selected row and looks it up in the cached list; returns Nothing
    ''' when the id is no longer present there.
    ''' </summary>
    Private Function ReglaEndAplicaSeleccionada() As PorcentajeEndEndUnionReglas.ReglaEndAplica
        If dgvEndAplica Is Nothing OrElse dgvEndAplica.SelectedRows.Count = 0 Then
            Return Nothing
        End If
        Dim idA As Integer = Convert.ToInt32(dgvEndAplica.SelectedRows(0).Cells("id_end_aplica").Value, CultureInfo.InvariantCulture)
        Return _reglasEndAplica.FirstOrDefault(Function(x) x.IdRegla = idA)
    End Function

    Private Function ReglaEndComplementoSeleccionada() As PorcentajeEndEndUnionReglas.ReglaEndComplemento
        If dgvEndComplemento Is Nothing OrElse dgvEndComplemento.SelectedRows.Count = 0 Then
            Return Nothing
        End If
        Dim idC As Integer = Convert.ToInt32(dgvEndComplemento.SelectedRows(0).Cells("id_end_complemento").Value, CultureInfo.InvariantCulture)
        Return _reglasEndComplemento.FirstOrDefault(Function(x) x.IdRegla = idC)
    End Function

    ''' <summary>
    ''' Field-by-field copy for the editor. A property added to the rule type must also be copied
    ''' here, or editing would save it empty.
    ''' </summary>
    Private Shared Function ClonarReglaAplica(r As PorcentajeEndEndUnionReglas.ReglaEndAplica) As PorcentajeEndEndUnionReglas.ReglaEndAplica
        Return New PorcentajeEndEndUnionReglas.ReglaEndAplica() With {
            .IdRegla = r.IdRegla, .IdAsunto = r.IdAsunto, .Orden = r.Orden, .Etiqueta = r.Etiqueta,
            .CodEnd = r.CodEnd, .Activo = r.Activo, .CondUtRx = r.CondUtRx, .CondTt = r.CondTt,
            .CondTipoPieza = r.CondTipoPieza, .CondRadUnion = r.CondRadUnion
        }
    End Function

    ''' <summary>
    ''' Same copy for complement rules; every field the dialog does not edit passes through
    ''' unchanged only because it is copied here.
    ''' </summary>
    Private Shared Function ClonarReglaComplemento(r As PorcentajeEndEndUnionReglas.ReglaEndComplemento) As PorcentajeEndEndUnionReglas.ReglaEndComplemento
        Return New PorcentajeEndEndUnionReglas.ReglaEndComplemento() With {
            .IdRegla = r.IdRegla, .IdAsunto = r.IdAsunto, .Orden = r.Orden, .Etiqueta = r.Etiqueta,
            .DisparadorEnd = r.DisparadorEnd, .CodEndComplemento = r.CodEndComplemento, .Activo = r.Activo,
            .CondTt = r.CondTt, .CondTecnicaRx = r.CondTecnicaRx, .CondTipoPieza = r.CondTipoPieza, .ModoPct = r.ModoPct
        }
    End Function

    ''' <summary>
    ''' Cancel leaves the rule untouched and returns False. OK writes every field back and saves.
    ''' The END falls back to "UT" when the stored code is not in the catalogue. The radiography
    ''' checkbox stores 1 or Nothing, so a stored 0 shows unchecked and is saved back as Nothing.
    ''' </summary>
    Private Function MostrarDialogoEndAplica(regla As PorcentajeEndEndUnionReglas.ReglaEndAplica) As Boolean
        Using dlg As New Form()
            dlg.Text = "Aplicabilidad END"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(420, 280)
            Dim tlp = CrearTlpDialogo2Col()
            Dim txtEt As New TextBox() With {.Text = regla.Etiqueta, .Dock = DockStyle.Fill}
            Dim cboEnd As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            For Each c In PorcentajeEndEndUnionReglas.CargarCatalogoEndsMarcaje()
                cboEnd.Items.Add(c)
            Next
            cboEnd.SelectedItem = If(cboEnd.Items.Contains(regla.CodEnd), regla.CodEnd, "UT")
            Dim cboCondUt = CrearComboCondUtRx(regla.CondUtRx)
            Dim cboTt = CrearComboCondTt(regla.CondTt)
            Dim cboPieza = CrearComboTipoPieza(regla.CondTipoPieza)
            Dim chkRad As New CheckBox() With {
                .Text = "Requiere radiografía en la unión",
                .AutoSize = True,
                .Checked = regla.CondRadUnion.HasValue AndAlso regla.CondRadUnion.Value = 1
            }
            Dim chkAct As New CheckBox() With {.Text = "Activa", .Checked = regla.Activo, .AutoSize = True}
            AnadirFilaDialogo(tlp, 0, "Etiqueta", txtEt)
            AnadirFilaDialogo(tlp, 1, "END", cboEnd)
            AnadirFilaDialogo(tlp, 2, "Condición técnica", cboCondUt)
            AnadirFilaDialogo(tlp, 3, "Trat. térmico", cboTt)
            AnadirFilaDialogo(tlp, 4, "Tipo piezas", cboPieza)
            AnadirFilaDialogo(tlp, 5, "", chkRad)
            AnadirFilaDialogo(tlp, 6, "", chkAct)
            If Not MostrarDialogoConBotones(dlg, tlp) Then
                Return False
            End If
            regla.Etiqueta = txtEt.Text.Trim()
            regla.CodEnd = Convert.ToString(cboEnd.SelectedItem, CultureInfo.InvariantCulture)
            regla.CondUtRx = LeerCondUtRx(cboCondUt)
            regla.CondTt = LeerCondTt(cboTt)
            regla.CondTipoPieza = LeerTipoPieza(cboPieza)
            regla.CondRadUnion = If(chkRad.Checked, CType(1, Integer?), Nothing)
            regla.Activo = chkAct.Checked
            regla.IdAsunto = _asunto
            PorcentajeEndEndUnionReglas.GuardarReglaAplica(regla, _auth_id)
            Return True
        End Using
    End Function

    ''' <summary>
    ''' The trigger list is fixed in code, while the complement END comes from the marcaje
    ''' catalogue. Unknown stored values fall back to RX_FAMILIA and PM, and a blank percentage mode
    ''' to IGUAL_DISPARADOR.
    ''' </summary>
    Private Function MostrarDialogoEndComplemento(regla As PorcentajeEndEndUnionReglas.ReglaEndComplemento) As Boolean
        Using dlg As New Form()
            dlg.Text = "END complementario"
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.ClientSize = New Size(440, 290)
            Dim tlp = CrearTlpDialogo2Col()
            Dim txtEt As New TextBox() With {.Text = regla.Etiqueta, .Dock = DockStyle.Fill}
            Dim cboDis As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            For Each d In {"UT", "Rx", "RX_FAMILIA", "RxATT", "RxDTT"}
                cboDis.Items.Add(d)
            Next
            cboDis.SelectedItem = If(cboDis.Items.Contains(regla.DisparadorEnd), regla.DisparadorEnd, "RX_FAMILIA")
            Dim cboEndC As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            For Each c In PorcentajeEndEndUnionReglas.CargarCatalogoEndsMarcaje()
                cboEndC.Items.Add(c)
            Next
            cboEndC.SelectedItem = If(cboEndC.Items.Contains(regla.CodEndComplemento), regla.CodEndComplemento, "PM")
            Dim cboModo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            cboModo.Items.AddRange(New Object() {"IGUAL_DISPARADOR", "CIEN", "HEREDAR"})
            cboModo.SelectedItem = If(String.IsNullOrWhiteSpace(regla.ModoPct), "IGUAL_DISPARADOR", regla.ModoPct)
            Dim cboTt = CrearComboCondTt(regla.CondTt)
            Dim cboRx = CrearComboCondTecnica(regla.CondTecnicaRx)
            Dim cboPieza = CrearComboTipoPieza(regla.CondTipoPieza)
            Dim chkAct As New CheckBox() With {.Text = "Activa", .Checked = regla.Activo, .AutoSize = True}
            AnadirFilaDialogo(tlp, 0, "Etiqueta", txtEt)
            AnadirFilaDialogo(tlp, 1, "Si aplica", cboDis)
            AnadirFilaDialogo(tlp, 2, "Añadir END", cboEndC)
            AnadirFilaDialogo(tlp, 3, "Modo %", cboModo)
            AnadirFilaDialogo(tlp, 4, "Trat. térmico", cboTt)
            AnadirFilaDialogo(tlp, 5, "Técnica Rx/PAUT", cboRx)
            AnadirFilaDialogo(tlp, 6, "Tipo piezas", cboPieza)
            AnadirFilaDialogo(tlp, 7, "", chkAct)
            If Not MostrarDialogoConBotones(dlg, tlp) Then
                Return False
            End If
            regla.Etiqueta = txtEt.Text.Trim()
            regla.DisparadorEnd = Convert.ToString(cboDis.SelectedItem, CultureInfo.InvariantCulture)
            regla.CodEndComplemento = Convert.ToString(cboEndC.SelectedItem, CultureInfo.InvariantCulture)
            regla.ModoPct = Convert.ToString(cboModo.SelectedItem, CultureInfo.InvariantCulture)
            regla.CondTt = LeerCondTt(cboTt)
            regla.CondTecnicaRx = LeerCondTecnica(cboRx)
            regla.CondTipoPieza = LeerTipoPieza(cboPieza)
            regla.Activo = chkAct.Checked
            regla.IdAsunto = _asunto
            PorcentajeEndEndUnionReglas.GuardarReglaComplemento(regla, _auth_id)
            Return True
        End Using
    End Function

    ''' <summary>
    ''' Two columns, a fixed 120-pixel label column and a stretching editor column; rows are added
    ''' later by AnadirFilaDialogo.
    ''' </summary>
    Private Shared Function CrearTlpDialogo2Col() As TableLayoutPanel
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(8)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        Return tlp
    End Function

    ''' <summary>
    ''' Adds one AutoSize row style per call, so callers pass fila 0, 1, 2… in order to keep styles
    ''' and controls aligned. An empty label leaves column 0 blank, as used for checkboxes.
    ''' </summary>
    Private Shared Sub AnadirFilaDialogo(tlp As TableLayoutPanel, fila As Integer, etiqueta As String, ctrl As Control)
        tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
        If etiqueta <> "" Then
            tlp.Controls.Add(New Label() With {.Text = etiqueta, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, fila)
        End If
        tlp.Controls.Add(ctrl, 1, fila)
    End Sub

    ''' <summary>
    ''' The table goes in before the bottom-docked button bar, so the bar takes its strip and the
    ''' table fills the rest. Enter means Guardar and Esc means Cancelar.
    ''' </summary>
    Private Function MostrarDialogoConBotones(dlg As Form, tlp As TableLayoutPanel) As Boolean
        Dim botones As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
        Dim btnOk As New Button() With {.Text = "Guardar", .DialogResult = DialogResult.OK}
        Dim btnNo As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}
        botones.Controls.AddRange({btnOk, btnNo})
        dlg.Controls.Add(tlp)
        dlg.Controls.Add(botones)
        dlg.AcceptButton = btnOk
        dlg.CancelButton = btnNo
        Return dlg.ShowDialog(Me) = DialogResult.OK
    End Function

    ''' <summary>
    ''' Maps the stored condition to an index, ignoring case and spaces: "ut" → 1, "rx" → 2,
    ''' anything else → 0. LeerCondUtRx reverses it to "UT", "RX" or "", so saving normalises the
    ''' case.
    ''' </summary>
    Private Shared Function CrearComboCondUtRx(valor As String) As ComboBox
        Dim cbo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cbo.Items.AddRange(New Object() {"(indiferente)", "Solo cupo UT (legacy)", "Radiografía (Rx/PAUT)"})
        Select Case (If(valor, "")).Trim().ToUpperInvariant()
            Case "UT"
                cbo.SelectedIndex = 1
            Case "RX"
                cbo.SelectedIndex = 2
            Case Else
                cbo.SelectedIndex = 0
        End Select
        Return cbo
    End Function

    ''' <summary>
    ''' Nothing selects index 0, 1 selects "Con TT" and 0 selects "Sin TT". Any other stored number
    ''' leaves no selection, which LeerCondTt reads back as Nothing.
    ''' </summary>
    Private Shared Function CrearComboCondTt(valor As Integer?) As ComboBox
        Dim cbo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cbo.Items.AddRange(New Object() {"(indiferente)", "Con TT", "Sin TT"})
        If Not valor.HasValue Then
            cbo.SelectedIndex = 0
        End If
        If valor.HasValue AndAlso valor.Value = 1 Then
            cbo.SelectedIndex = 1
        End If
        If valor.HasValue AndAlso valor.Value = 0 Then
            cbo.SelectedIndex = 2
        End If
        Return cbo
    End Function

    ''' <summary>
    ''' Relies on NormalizarCondTecnica returning exactly "Rx" or "PAUT"; any other result selects
    ''' "(indiferente)".
    ''' </summary>
    Private Shared Function CrearComboCondTecnica(valor As String) As ComboBox
        Dim cbo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cbo.Items.AddRange(New Object() {"(indiferente)", "Solo Rx", "Solo PAUT"})
        Select Case PorcentajeEndEndUnionReglas.NormalizarCondTecnica(valor)
            Case "Rx"
                cbo.SelectedIndex = 1
            Case "PAUT"
                cbo.SelectedIndex = 2
            Case Else
                cbo.SelectedIndex = 0
        End Select
        Return cbo
    End Function

    ''' <summary>
    ''' Codes are compared after trimming and upper-casing, and unknown codes select
    ''' "(indiferente)"; LeerTipoPieza writes back the canonical upper-case code.
    ''' </summary>
    Private Shared Function CrearComboTipoPieza(valor As String) As ComboBox
        Dim cbo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
        cbo.Items.AddRange(New Object() {"(indiferente)", "Pipe-pipe", "Pipe + otro", "Resto + resto"})
        Select Case (If(valor, "")).Trim().ToUpperInvariant()
            Case "PIPE_PIPE"
                cbo.SelectedIndex = 1
            Case "PIPE_RESTO"
                cbo.SelectedIndex = 2
            Case "RESTO_RESTO"
                cbo.SelectedIndex = 3
            Case Else
                cbo.SelectedIndex = 0
        End Select
        Return cbo
    End Function

    ''' <summary>
    ''' Inverse of CrearComboCondUtRx; index 0 or no selection gives "".
    ''' </summary>
    Private Shared Function LeerCondUtRx(cb As ComboBox) As String
        Select Case cb.SelectedIndex
            Case 1 : Return "UT"
            Case 2 : Return "RX"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Inverse of CrearComboCondTt; index 0 or no selection gives Nothing, meaning no TT condition.
    ''' </summary>
    Private Shared Function LeerCondTt(cb As ComboBox) As Integer?
        Select Case cb.SelectedIndex
            Case 1 : Return 1
            Case 2 : Return 0
            Case Else : Return Nothing
        End Select
    End Function

    Private Shared Function LeerCondTecnica(cb As ComboBox) As String
        Select Case cb.SelectedIndex
            Case 1 : Return "Rx"
            Case 2 : Return "PAUT"
            Case Else : Return ""
        End Select
    End Function

    Private Shared Function LeerTipoPieza(cb As ComboBox) As String
        Select Case cb.SelectedIndex
            Case 1 : Return "PIPE_PIPE"
            Case 2 : Return "PIPE_RESTO"
            Case 3 : Return "RESTO_RESTO"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Single entry point for telling the liberation session that this asunto's END configuration
    ''' changed.
    ''' </summary>
    Private Sub NotificarCambioConfigEndAlDashboard()
        PorcentajeEndLiberacionSesion.NotificarConfigEndCambiada(_asunto)
    End Sub

    Private Sub AvisarRecalcMarcajeEnd()
        MessageBox.Show(MsgRecalcMarcajeEnd, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Every call in this form uses the default, so rule changes always end with the recalculation
    ''' reminder dialog.
    ''' </summary>
    Private Sub NotificarReglasEndCambiadas(Optional avisarRecalc As Boolean = True)
        NotificarCambioConfigEndAlDashboard()
        If avisarRecalc Then
            AvisarRecalcMarcajeEnd()
        End If
    End Sub

    ''' <summary>
    ''' Union-rule changes also queue a recalculation for the asunto, tagged "reglas_union_ui",
    ''' before the usual notice and reminder.
    ''' </summary>
    Private Sub NotificarReglasUnionEndCambiadas()
        PorcentajeEndAsuntoConsultas.EncolarRecalcPorReglas(_asunto, _auth_id, "reglas_union_ui")
        NotificarReglasEndCambiadas()
    End Sub

    ''' <summary>
    ''' Unlike the other two tabs there is no schema check; defaults are ensured on each bind. Piece
    ''' text prefers TipoPiezaUnion, else EsPipePipe 1 gives "Pipe-pipe", another value "No
    ''' pipe-pipe" and Nothing "—". A diameter of 2.5000 shows as "2.5".
    ''' </summary>
    Private Sub EnlazarGridUtRxReglas()
        If dgvUtRxReglas Is Nothing Then
            Return
        End If
        PorcentajeEndUtRxReglas.AsegurarReglasPredeterminadas(_asunto, _auth_id)
        _reglasUtRx = PorcentajeEndUtRxReglas.CargarReglasUtRxAsunto(_asunto, False)
        Dim dt As New DataTable()
        dt.Columns.Add("id_ut_rx_regla", GetType(Integer))
        dt.Columns.Add("orden", GetType(Integer))
        dt.Columns.Add("etiqueta", GetType(String))
        dt.Columns.Add("resultado", GetType(String))
        dt.Columns.Add("activo", GetType(String))
        dt.Columns.Add("tipo_pieza", GetType(String))
        dt.Columns.Add("tt", GetType(String))
        dt.Columns.Add("material", GetType(String))
        dt.Columns.Add("tipo_union", GetType(String))
        dt.Columns.Add("diam_max", GetType(String))
        dt.Columns.Add("end_accesorio", GetType(String))
        dt.Columns.Add("pct_accesorio", GetType(String))
        For Each r In _reglasUtRx
            Dim pieza As String = If(Not String.IsNullOrWhiteSpace(r.TipoPiezaUnion),
                PorcentajeEndEndUnionReglas.TextoTipoPieza(r.TipoPiezaUnion),
                If(Not r.EsPipePipe.HasValue, "—", If(r.EsPipePipe.Value = 1, "Pipe-pipe", "No pipe-pipe")))
            Dim material As String = If(String.IsNullOrWhiteSpace(r.MaterialTexto), "—", r.MaterialTexto)
            Dim tipoUnion As String = If(String.IsNullOrWhiteSpace(r.CodTipoUnion), "—", r.CodTipoUnion)
            Dim diamMax As String = If(r.DiametroMaxPulgadas.HasValue, r.DiametroMaxPulgadas.Value.ToString("0.####", CultureInfo.InvariantCulture), "—")
            Dim endAcc As String = If(String.IsNullOrWhiteSpace(r.CodEndAccesorio), "—", r.CodEndAccesorio.Trim())
            Dim pctAcc As String = If(String.IsNullOrWhiteSpace(r.ModoPctAccesorio), "—", r.ModoPctAccesorio.Trim())
            ' The stored mode IGUAL_UT_RX is shown as IGUAL_TECNICA; the dialog turns it back into
            ' IGUAL_UT_RX when saving.
            If String.Equals(pctAcc, "IGUAL_UT_RX", StringComparison.OrdinalIgnoreCase) Then
                pctAcc = "IGUAL_TECNICA"
            End If
            dt.Rows.Add(r.IdRegla, r.Orden, r.Etiqueta, r.Resultado, If(r.Activo, "Sí", "No"),
                pieza, TextoCondTt(r.RequiereTt), material, tipoUnion, diamMax, endAcc, pctAcc)
        Next
        dgvUtRxReglas.DataSource = dt
        If dgvUtRxReglas.Columns.Contains("id_ut_rx_regla") Then
            dgvUtRxReglas.Columns("id_ut_rx_regla").Visible = False
        End If
        If dgvUtRxReglas.Columns.Contains("resultado") Then
            dgvUtRxReglas.Columns("resultado").HeaderText = "Técnica"
        End If
        If dgvUtRxReglas.Columns.Contains("etiqueta") Then
            dgvUtRxReglas.Columns("etiqueta").HeaderText = "Etiqueta"
        End If
        If dgvUtRxReglas.Columns.Contains("orden") Then
            dgvUtRxReglas.Columns("orden").HeaderText = "Orden"
        End If
        If dgvUtRxReglas.Columns.Contains("activo") Then
            dgvUtRxReglas.Columns("activo").HeaderText = "Activa"
        End If
        If dgvUtRxReglas.Columns.Contains("tipo_pieza") Then
            dgvUtRxReglas.Columns("tipo_pieza").HeaderText = "Tipo piezas"
        End If
        If dgvUtRxReglas.Columns.Contains("tt") Then
            dgvUtRxReglas.Columns("tt").HeaderText = "TT"
        End If
    End Sub

    ''' <summary>
    ''' Resolves the selected row's hidden id against the cached list; Nothing when no row is
    ''' selected or the id is missing.
    ''' </summary>
    Private Function ReglaUtRxSeleccionada() As PorcentajeEndUtRxReglas.ReglaUtRxAsunto
        If dgvUtRxReglas Is Nothing OrElse dgvUtRxReglas.SelectedRows.Count = 0 Then
            Return Nothing
        End If
        Dim idR As Integer = Convert.ToInt32(dgvUtRxReglas.SelectedRows(0).Cells("id_ut_rx_regla").Value, CultureInfo.InvariantCulture)
        Return _reglasUtRx.FirstOrDefault(Function(x) x.IdRegla = idR)
    End Function

    ''' <summary>
    ''' New rules default to Rx and go 10 past the highest order, so they are placed last.
    ''' </summary>
    Private Sub OnUtRxAnadir(sender As Object, e As EventArgs)
        Dim maxOrden As Integer = If(_reglasUtRx IsNot Nothing AndAlso _reglasUtRx.Count > 0,
            _reglasUtRx.Max(Function(x) x.Orden), 0)
        Dim nueva As New PorcentajeEndUtRxReglas.ReglaUtRxAsunto() With {
            .IdAsunto = _asunto,
            .Orden = maxOrden + 10,
            .Etiqueta = "Nueva regla",
            .Resultado = "Rx",
            .Activo = True
        }
        If MostrarDialogoUtRxRegla(nueva) Then
            NotificarReglasUnionEndCambiadas()
            EnlazarGridUtRxReglas()
        End If
    End Sub

    Private Sub OnUtRxEditar(sender As Object, e As EventArgs)
        If Not EdicionPermitida() Then
            Return
        End If
        Dim r = ReglaUtRxSeleccionada()
        If r Is Nothing Then
            Return
        End If
        ' Copy for the dialog. DiametroMinPulgadas has no editor in the dialog and is saved
        ' unchanged only because it is copied here.
        Dim edit As New PorcentajeEndUtRxReglas.ReglaUtRxAsunto() With {
            .IdRegla = r.IdRegla, .IdAsunto = r.IdAsunto, .Orden = r.Orden, .Etiqueta = r.Etiqueta,
            .Resultado = r.Resultado, .Activo = r.Activo, .EsPipePipe = r.EsPipePipe, .TipoPiezaUnion = r.TipoPiezaUnion,
            .RequiereTt = r.RequiereTt, .IdMaterial = r.IdMaterial, .CodTipoUnion = r.CodTipoUnion,
            .DiametroMaxPulgadas = r.DiametroMaxPulgadas, .DiametroMinPulgadas = r.DiametroMinPulgadas,
            .MaterialTexto = r.MaterialTexto, .CodEndAccesorio = r.CodEndAccesorio, .ModoPctAccesorio = r.ModoPctAccesorio
        }
        If MostrarDialogoUtRxRegla(edit) Then
            NotificarReglasUnionEndCambiadas()
            EnlazarGridUtRxReglas()
        End If
    End Sub

    Private Sub OnUtRxEliminar(sender As Object, e As EventArgs)
        Dim r = ReglaUtRxSeleccionada()
        If r Is Nothing Then
            Return
        End If
        If MessageBox.Show("¿Eliminar la regla de técnica Rx/PAUT seleccionada?", Me.Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        PorcentajeEndUtRxReglas.EliminarReglaUtRx(_asunto, r.IdRegla, _auth_id)
        NotificarReglasUnionEndCambiadas()
        EnlazarGridUtRxReglas()
    End Sub

    Private Sub OnUtRxSubir(sender As Object, e As EventArgs)
        MoverReglaUtRx(-1)
    End Sub

    Private Sub OnUtRxBajar(sender As Object, e As EventArgs)
        MoverReglaUtRx(1)
    End Sub

    ''' <summary>
    ''' Swaps order with the neighbour in Orden order. Example: orders 10, 20, 30 with 20 selected
    ''' and delta −1 swaps with the rule at 10. The first rule moving up or the last moving down
    ''' does nothing.
    ''' </summary>
    Private Sub MoverReglaUtRx(delta As Integer)
        Dim sel = ReglaUtRxSeleccionada()
        If sel Is Nothing OrElse _reglasUtRx Is Nothing Then
            Return
        End If
        Dim ordenadas = _reglasUtRx.OrderBy(Function(x) x.Orden).ToList()
        Dim ix As Integer = ordenadas.FindIndex(Function(x) x.IdRegla = sel.IdRegla)
        Dim destino As Integer = ix + delta
        If ix >= 0 AndAlso destino >= 0 AndAlso destino < ordenadas.Count Then
            PorcentajeEndUtRxReglas.IntercambiarOrdenReglasUtRx(_asunto, sel.IdRegla, ordenadas(destino).IdRegla, _auth_id)
            NotificarReglasUnionEndCambiadas()
            EnlazarGridUtRxReglas()
        End If
    End Sub

    ''' <summary>
    ''' Deletes every technique rule of the asunto and then re-seeds the defaults, as the
    ''' confirmation text warns.
    ''' </summary>
    Private Sub OnUtRxRestaurar(sender As Object, e As EventArgs)
        If MessageBox.Show("¿Eliminar todas las reglas de técnica Rx/PAUT del asunto y cargar las predeterminadas?", Me.Text,
                           MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If
        For Each r In PorcentajeEndUtRxReglas.CargarReglasUtRxAsunto(_asunto, False)
            PorcentajeEndUtRxReglas.EliminarReglaUtRx(_asunto, r.IdRegla, _auth_id)
        Next
        PorcentajeEndUtRxReglas.AsegurarReglasPredeterminadas(_asunto, _auth_id)
        NotificarReglasUnionEndCambiadas()
        EnlazarGridUtRxReglas()
    End Sub

    ''' <summary>
    ''' Returns False without touching the rule when cancelled. Otherwise it writes all fields back
    ''' and saves. Stored values missing from a catalogue are added or mapped so the dialog can
    ''' still show them.
    ''' </summary>
    Private Function MostrarDialogoUtRxRegla(regla As PorcentajeEndUtRxReglas.ReglaUtRxAsunto) As Boolean
        Dim idGrupoTu As Integer? = PorcentajeEndAsuntoConsultas.ObtenerIdGrupoTuAsunto(_asunto)
        Using dlg As New Form()
            dlg.Text = "Regla técnica Rx/PAUT" &
                If(Not idGrupoTu.HasValue, "", " · grupo TU " & idGrupoTu.Value.ToString(CultureInfo.InvariantCulture))
            dlg.FormBorderStyle = FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ClientSize = New Size(420, 420)
            Dim tlp As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill, .ColumnCount = 2, .Padding = New Padding(8)
            }
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 120))
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))

            Dim txtEt As New TextBox() With {.Text = regla.Etiqueta, .Dock = DockStyle.Fill}
            Dim cboTecnica As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            cboTecnica.Items.AddRange(New Object() {"Rx", "PAUT"})
            ' The stored result is normalised before selection; a value that does not normalise to
            ' "Rx" or "PAUT" leaves the combo without a selection.
            Dim tecnica As String = PorcentajeEndTecnicaRx.NormalizarTecnica(regla.Resultado)
            cboTecnica.SelectedItem = tecnica
            Dim tip As New ToolTip()
            ' The tooltip is not a child control, so it is disposed explicitly when the dialog is.
            AddHandler dlg.Disposed, Sub(s, ev) tip.Dispose()
            tip.SetToolTip(cboTecnica, "Técnica de ejecución de la radiografía (no es un tipo END). UT sigue siendo END por %.")
            Dim chkAct As New CheckBox() With {.Text = "Activa", .Checked = regla.Activo, .AutoSize = True}

            ' When TipoPiezaUnion is blank, EsPipePipe 1 is shown as PIPE_PIPE; 0 or Nothing is
            ' shown as "(indiferente)".
            Dim piezaInicial As String = If(String.IsNullOrWhiteSpace(regla.TipoPiezaUnion),
                If(regla.EsPipePipe.HasValue AndAlso regla.EsPipePipe.Value = 1, "PIPE_PIPE", ""),
                regla.TipoPiezaUnion)
            Dim cboPieza = CrearComboTipoPieza(piezaInicial)
            Dim cboTt = CrearComboCondTt(regla.RequiereTt)

            Dim cboMaterial As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            cboMaterial.DisplayMember = "cod"
            cboMaterial.ValueMember = "id"
            ' Bound with "cod" shown and "id" as value. Id 0 means no material condition.
            cboMaterial.DataSource = PorcentajeEndUtRxReglas.CargarCatalogoMaterialesUtRx(_asunto)
            Dim idMaterial As Integer = If(regla.IdMaterial.HasValue AndAlso regla.IdMaterial.Value > 0, regla.IdMaterial.Value, 0)
            cboMaterial.SelectedValue = idMaterial
            If idMaterial > 0 Then
                ' If the stored material is not in the catalogue, a row is appended, assuming id
                ' is the first column and cod the second. The label uses MaterialTexto or
                ' "Material 7" for id 7, so the current value stays selectable.
                If cboMaterial.SelectedValue Is Nothing OrElse
                   Convert.ToInt32(cboMaterial.SelectedValue, CultureInfo.InvariantCulture) <> idMaterial Then
                    Dim dtMat = TryCast(cboMaterial.DataSource, DataTable)
                    If dtMat IsNot Nothing Then
                        dtMat.Rows.Add(idMaterial, If(regla.MaterialTexto, "Material " & idMaterial.ToString(CultureInfo.InvariantCulture)))
                    End If
                    cboMaterial.SelectedValue = idMaterial
                End If
            End If

            Dim cboTipoUnion As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            cboTipoUnion.Items.Add("(cualquiera)")
            For Each tu In PorcentajeEndUtRxReglas.CargarCatalogoTiposUnionUtRx(_asunto)
                If tu <> "" Then
                    cboTipoUnion.Items.Add(tu)
                End If
            Next
            Dim codUnion As String = If(String.IsNullOrWhiteSpace(regla.CodTipoUnion), "", regla.CodTipoUnion.Trim())
            ' A stored union type missing from the catalogue is added, so opening and saving does
            ' not silently drop it.
            If codUnion <> "" AndAlso Not cboTipoUnion.Items.Contains(codUnion) Then
                cboTipoUnion.Items.Add(codUnion)
            End If
            cboTipoUnion.SelectedItem = If(codUnion = "", "(cualquiera)", codUnion)

            Dim nudDiam As New NumericUpDown() With {.DecimalPlaces = 4, .Maximum = 999, .Minimum = 0, .Width = 90}
            Dim chkDiam As New CheckBox() With {
                .Text = "Máx. pulgadas",
                .AutoSize = True,
                .Checked = regla.DiametroMaxPulgadas.HasValue
            }
            ' The checkbox controls whether a maximum applies. Values above 999 are shown, and
            ' saved if confirmed, as 999.
            If regla.DiametroMaxPulgadas.HasValue Then
                nudDiam.Value = Math.Min(nudDiam.Maximum, regla.DiametroMaxPulgadas.Value)
            End If
            Dim pnlDiam As New Panel() With {.Dock = DockStyle.Fill, .Height = 28}
            pnlDiam.Controls.Add(chkDiam)
            nudDiam.Left = 130
            nudDiam.Top = 2
            pnlDiam.Controls.Add(nudDiam)

            Dim cboEndAcc As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            cboEndAcc.Items.Add("(ninguno)")
            For Each codEnd In PorcentajeEndEndUnionReglas.CargarCatalogoEndsMarcaje()
                ' Technique codes UT, Rx, RxATT and RxDTT cannot be chosen as the accessory END. A
                ' stored code not in the list shows "(ninguno)" and is saved as "" if confirmed.
                If codEnd <> "UT" AndAlso codEnd <> "Rx" AndAlso codEnd <> "RxATT" AndAlso codEnd <> "RxDTT" Then
                    cboEndAcc.Items.Add(codEnd)
                End If
            Next
            Dim endAcc As String = If(String.IsNullOrWhiteSpace(regla.CodEndAccesorio), "", regla.CodEndAccesorio.Trim())
            cboEndAcc.SelectedItem = If(endAcc = "" OrElse Not cboEndAcc.Items.Contains(endAcc), "(ninguno)", endAcc)

            Dim cboModoAcc As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Dock = DockStyle.Fill}
            cboModoAcc.Items.AddRange(New Object() {"CIEN", "HEREDAR", "IGUAL_TECNICA"})
            ' Blank or unknown modes default to HEREDAR, and the stored IGUAL_UT_RX appears under
            ' its display name IGUAL_TECNICA.
            Dim modoAcc As String = If(String.IsNullOrWhiteSpace(regla.ModoPctAccesorio), "HEREDAR", regla.ModoPctAccesorio.Trim())
            If String.Equals(modoAcc, "IGUAL_UT_RX", StringComparison.OrdinalIgnoreCase) Then
                modoAcc = "IGUAL_TECNICA"
            End If
            cboModoAcc.SelectedItem = If(cboModoAcc.Items.Contains(modoAcc), modoAcc, "HEREDAR")

            Dim fila As Integer = 0
            ' One label per row. The third is empty because that row holds the Activa checkbox.
            For Each etiqueta In {"Etiqueta", "Técnica", "", "Tipo piezas", "Trat. térmico", "Material", "Tipo unión", "Diámetro", "END accesorio", "Modo % acc."}
                tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
                tlp.Controls.Add(New Label() With {.Text = etiqueta, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, fila)
                fila += 1
            Next
            tlp.Controls.Add(txtEt, 1, 0)
            tlp.Controls.Add(cboTecnica, 1, 1)
            tlp.Controls.Add(chkAct, 1, 2)
            tlp.Controls.Add(cboPieza, 1, 3)
            tlp.Controls.Add(cboTt, 1, 4)
            tlp.Controls.Add(cboMaterial, 1, 5)
            tlp.Controls.Add(cboTipoUnion, 1, 6)
            tlp.Controls.Add(pnlDiam, 1, 7)
            tlp.Controls.Add(cboEndAcc, 1, 8)
            tlp.Controls.Add(cboModoAcc, 1, 9)

            Dim botones As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 40, .FlowDirection = FlowDirection.RightToLeft}
            Dim btnOk As New Button() With {.Text = "Guardar", .DialogResult = DialogResult.OK}
            Dim btnNo As New Button() With {.Text = "Cancelar", .DialogResult = DialogResult.Cancel}
            botones.Controls.AddRange({btnOk, btnNo})
            dlg.Controls.Add(tlp)
            dlg.Controls.Add(botones)
            dlg.AcceptButton = btnOk
            dlg.CancelButton = btnNo
            If dlg.ShowDialog(Me) <> DialogResult.OK Then
                Return False
            End If

            regla.Etiqueta = txtEt.Text.Trim()
            regla.Resultado = PorcentajeEndTecnicaRx.NormalizarTecnica(Convert.ToString(cboTecnica.SelectedItem, CultureInfo.InvariantCulture))
            regla.Activo = chkAct.Checked
            regla.TipoPiezaUnion = LeerTipoPieza(cboPieza)
            ' Derived from the chosen piece type: PIPE_PIPE stores 1, "(indiferente)" stores
            ' Nothing and any other type stores 0, e.g. PIPE_RESTO → 0.
            regla.EsPipePipe = If(regla.TipoPiezaUnion = "PIPE_PIPE", CType(1, Integer?),
                If(regla.TipoPiezaUnion = "", Nothing, CType(0, Integer?)))
            regla.RequiereTt = LeerCondTt(cboTt)
            ' No selection converts to 0, which is stored as Nothing, meaning no material
            ' condition.
            Dim idMatSel As Integer = Convert.ToInt32(cboMaterial.SelectedValue, CultureInfo.InvariantCulture)
            regla.IdMaterial = If(idMatSel <= 0, Nothing, CType(idMatSel, Integer?))
            Dim tipoUnionSel As String = Convert.ToString(cboTipoUnion.SelectedItem, CultureInfo.InvariantCulture)
            regla.CodTipoUnion = If(tipoUnionSel = "(cualquiera)", "", tipoUnionSel)
            regla.DiametroMaxPulgadas = If(chkDiam.Checked, CType(nudDiam.Value, Decimal?), Nothing)
            Dim endAccSel As String = Convert.ToString(cboEndAcc.SelectedItem, CultureInfo.InvariantCulture)
            regla.CodEndAccesorio = If(endAccSel = "(ninguno)", "", endAccSel)
            Dim modoAccSel As String = Convert.ToString(cboModoAcc.SelectedItem, CultureInfo.InvariantCulture)
            ' Translated back to the stored name, reversing the mapping applied when the dialog
            ' opened.
            If String.Equals(modoAccSel, "IGUAL_TECNICA", StringComparison.OrdinalIgnoreCase) Then
                modoAccSel = "IGUAL_UT_RX"
            End If
            ' Without an accessory END the mode is stored empty, whatever the combo showed.
            regla.ModoPctAccesorio = If(regla.CodEndAccesorio = "", "", modoAccSel)
            regla.IdAsunto = _asunto
            PorcentajeEndUtRxReglas.GuardarReglaUtRx(regla, _auth_id)
            Return True
        End Using
    End Function
End Class
