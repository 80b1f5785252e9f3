' Loads welder rejection data in two stages on background tasks, lets the user filter the detail
' table locally, shows one of several summary sheets at a time, and exports both to an .xlsx file.
' OnGenerar first loads the detail into _dtFull, resets and applies the detail filters, then loads
' the summary source into _dtSrcResumen and builds the sheets in _hojasResumen from both tables.
' The filter controls only read _dtFull and rebuild the grid through ObtenerDetalleFiltradoUi, and
' export reuses that same filtered result. _syncFiltros is raised while code changes several
' filter controls at once, so their handlers skip refiltering until a single explicit call at the
' end.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.DataRowExtensions
Imports System.Drawing
Imports System.Globalization
Imports System.Linq
Imports System.Threading.Tasks
Imports System.Windows.Forms

Public Class RechazosSoldadoresForm
    Inherits Form

    Private ReadOnly _idAsunto As Integer
    Private ReadOnly _authId As String
    Private ReadOnly _idCliente As Integer
    ''' <summary>
    ''' Created once in the constructor and captured by the background lambdas in OnGenerar, and by
    ''' the fallback summary load in OnExportarExcel.
    ''' </summary>
    Private ReadOnly _funciones As Funciones

    ''' <summary>Tabla completa (detalle + resultados) para filtrar en UI y exportar.</summary>
    Private _dtFull As DataTable
    ''' <summary>
    ''' Raw summary source returned by CargarFuenteResumen. It is combined with _dtFull to build the
    ''' sheets, and it stays Nothing until the second stage of OnGenerar succeeds or the export
    ''' fallback loads it.
    ''' </summary>
    Private _dtSrcResumen As DataTable
    ''' <summary>
    ''' File id reported by the loads. A value of 0 means none, and the "WDUMP #" suffix in the
    ''' labels appears only when it is positive.
    ''' </summary>
    Private _idFicheroWdump As Long

    Private _dgvDetalle As DataGridView
    Private _dgvResumen As DataGridView
    Private _lblEstado As Label
    Private _chkFuenteWdump As CheckBox
    Private _chkFuenteBd As CheckBox
    Private _chkRej As CheckBox
    Private _chkAcc As CheckBox
    Private _chkOrigenRf As CheckBox
    Private _chkOrigenNa As CheckBox
    Private _chkOrigenCr As CheckBox
    ''' <summary>
    ''' The item lists are filled from the distinct values in _dtFull after each load, with every
    ''' item checked.
    ''' </summary>
    Private _clbTipo As CheckedListBox
    Private _clbAmbito As CheckedListBox
    Private _txtSoldador As TextBox
    Private _chkDesde As CheckBox
    Private _chkHasta As CheckBox
    Private _dtpDesde As DateTimePicker
    Private _dtpHasta As DateTimePicker
    Private _btnGenerar As Button
    Private _btnExcel As Button

    ''' <summary>
    ''' Its SelectedIndex is used directly as the position in _hojasResumen, so the item order is
    ''' what ties each name to a sheet.
    ''' </summary>
    Private _cboHojaResumen As ComboBox
    Private _lblResumenMeta As Label
    ''' <summary>
    ''' Nothing until RegenerarHojasResumen builds the sheets. The export falls back to building
    ''' them itself when this is empty.
    ''' </summary>
    Private _hojasResumen As List(Of DataTable)

    ''' <summary>Evita bucle al marcar/desmarcar todos programáticamente.</summary>
    Private _syncFiltros As Boolean

    ''' <summary>
    ''' A Nothing authId becomes an empty string, and the ids are formatted with the invariant
    ''' culture before they are handed to Funciones.
    ''' </summary>
    Public Sub New(ByVal idAsunto As Integer, ByVal authId As String, ByVal idCliente As Integer)
        MyBase.New()
        _idAsunto = idAsunto
        _authId = If(authId, "").Trim()
        _idCliente = idCliente
        _funciones = New Funciones(idAsunto.ToString(CultureInfo.InvariantCulture), _authId, idCliente.ToString(CultureInfo.InvariantCulture))
        ' Builds every control before the form is shown, so each field the handlers read already
        ' exists when the first event fires.
        InicializarUi()
    End Sub

    Private Sub InicializarUi()
        Me.Text = "Rechazos de soldadores"
        Me.Name = "RechazosSoldadoresForm"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.MinimumSize = New Size(1024, 640)
        Me.Size = New Size(1280, 780)
        Me.BackColor = SolvirelUi.FondoClaro
        Me.Font = SolvirelUi.FuenteUi(10.0F, False)
        ' Icon loading errors are swallowed so the form still opens without an icon.
        Try
            Me.Icon = SolvirelUi.IconoAplicacion()
        Catch
        End Try

        ' Two rows: a fixed 44 px action bar, and the rest of the height for the tabs.
        Dim layout As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(10)}
        layout.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
        layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        layout.Controls.Add(CrearBarraAcciones(), 0, 0)

        Dim tabs = New TabControl() With {.Dock = DockStyle.Fill}

        Dim tabDetalle As New TabPage("Detalle")
        Dim tabResumen As New TabPage("Resumen")

        ' Creating the panels assigns _dgvDetalle, _dgvResumen and all the filter fields used
        ' later by the handlers.
        tabDetalle.Controls.Add(CrearPanelDetalle())
        tabResumen.Controls.Add(CrearPanelResumen())

        tabs.TabPages.Add(tabDetalle)
        tabs.TabPages.Add(tabResumen)

        layout.Controls.Add(tabs, 0, 1)
        Me.Controls.Add(layout)
    End Sub

    Private Function CrearBarraAcciones() As Control
        Dim panelSuperior As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False}

        _btnGenerar = New Button() With {
            .Text = "Generar",
            .Width = 110,
            .Height = 32,
            .Margin = New Padding(0, 4, 10, 0)}
        SolvirelUi.EstiloBotonPrimario(_btnGenerar, 40)
        AddHandler _btnGenerar.Click, AddressOf OnGenerar

        ' Starts disabled. AplicarFiltrosDetalle and OnGenerar enable it only once some table has
        ' rows.
        _btnExcel = New Button() With {
            .Text = "Exportar Excel",
            .AutoSize = True,
            .Enabled = False,
            .Margin = New Padding(0, 4, 10, 0)}
        SolvirelUi.EstiloBotonSecundario(_btnExcel)
        AddHandler _btnExcel.Click, AddressOf OnExportarExcel

        ' Initial hint only. Loading, filtering and export overwrite it with status text.
        _lblEstado = New Label() With {
            .AutoSize = True,
            .ForeColor = SolvirelUi.TextoMuted,
            .Margin = New Padding(4, 12, 0, 0),
            .Text = "Generar: WDUMP siempre; BD solo desde " & RechazosSoldadoresConsultas.FechaCorteBdYWdump.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "."}

        panelSuperior.Controls.Add(_btnGenerar)
        panelSuperior.Controls.Add(_btnExcel)
        panelSuperior.Controls.Add(_lblEstado)

        Return panelSuperior
    End Function

    Private Function CrearPanelDetalle() As Control
        Dim panel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(4)}
        ' Fixed 190 px for the filter group. The grid takes the remaining height.
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 190))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        panel.Controls.Add(CrearBarraFiltrosDetalle(), 0, 0)
        _dgvDetalle = CrearGrid()
        panel.Controls.Add(_dgvDetalle, 0, 1)
        Return panel
    End Function

    Private Function CrearPanelResumen() As Control
        Dim panel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(4)}
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 72))
        panel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        ' Fixed bottom strip for _lblResumenMeta, which shows the sheet totals.
        panel.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        panel.Controls.Add(CrearBarraFiltrosResumen(), 0, 0)
        _dgvResumen = CrearGrid()
        panel.Controls.Add(_dgvResumen, 0, 1)
        _lblResumenMeta = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .ForeColor = SolvirelUi.TextoMuted,
            .Text = "Resumen Repair Rate (WDUMP) + REJ BD desde la fecha de corte."}
        panel.Controls.Add(_lblResumenMeta, 0, 2)
        Return panel
    End Function

    Private Function CrearBarraFiltrosDetalle() As Control
        Dim grpFiltros As New GroupBox() With {
            .Text = "Filtros detalle (WDUMP + BD desde " & RechazosSoldadoresConsultas.FechaCorteBdYWdump.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & ")",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8, 6, 8, 6)}
        ' Four columns: a 130 px caption column, then 40/30/30 percent for sources, dates and
        ' welder. The second row holds the two value lists.
        Dim grid = New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 2,
            .Margin = New Padding(0)}
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 130))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 40))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 30))
        grid.RowStyles.Add(New RowStyle(SizeType.Absolute, 52))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim panelFuenteResultado As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = True,
            .Margin = New Padding(0)}
        _chkFuenteWdump = New CheckBox() With {.Text = "WDUMP", .Checked = True, .AutoSize = True, .Margin = New Padding(0, 2, 8, 0)}
        _chkFuenteBd = New CheckBox() With {.Text = "BD", .Checked = True, .AutoSize = True, .Margin = New Padding(0, 2, 12, 0)}
        _chkRej = New CheckBox() With {.Text = "REJ", .Checked = True, .AutoSize = True, .Margin = New Padding(0, 2, 8, 0)}
        _chkAcc = New CheckBox() With {.Text = "ACC", .Checked = False, .AutoSize = True, .Margin = New Padding(0, 2, 12, 0), .Enabled = False}
        _chkOrigenRf = New CheckBox() With {.Text = "RF", .Checked = True, .AutoSize = True, .Margin = New Padding(0, 2, 8, 0)}
        _chkOrigenNa = New CheckBox() With {.Text = "N/A", .Checked = True, .AutoSize = True, .Margin = New Padding(0, 2, 8, 0)}
        _chkOrigenCr = New CheckBox() With {.Text = "Cadena", .Checked = True, .AutoSize = True, .Margin = New Padding(0, 2, 8, 0)}
        panelFuenteResultado.Controls.Add(_chkFuenteWdump)
        panelFuenteResultado.Controls.Add(_chkFuenteBd)
        panelFuenteResultado.Controls.Add(_chkRej)
        panelFuenteResultado.Controls.Add(_chkAcc)
        panelFuenteResultado.Controls.Add(_chkOrigenRf)
        panelFuenteResultado.Controls.Add(_chkOrigenNa)
        panelFuenteResultado.Controls.Add(_chkOrigenCr)

        Dim panelFechas As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Margin = New Padding(0)}
        _chkDesde = New CheckBox() With {
            .Text = "Desde",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(0, 4, 4, 0)}
        ' Defaults to three months before today, but the filter is inactive until _chkDesde is
        ' checked.
        _dtpDesde = New DateTimePicker() With {
            .Format = DateTimePickerFormat.Short,
            .Width = 100,
            .Value = Date.Today.AddMonths(-3),
            .Margin = New Padding(0, 2, 8, 0)}
        _chkHasta = New CheckBox() With {
            .Text = "Hasta",
            .AutoSize = True,
            .Checked = False,
            .Margin = New Padding(0, 4, 4, 0)}
        _dtpHasta = New DateTimePicker() With {
            .Format = DateTimePickerFormat.Short,
            .Width = 100,
            .Value = Date.Today,
            .Margin = New Padding(0, 2, 0, 0)}
        panelFechas.Controls.Add(_chkDesde)
        panelFechas.Controls.Add(_dtpDesde)
        panelFechas.Controls.Add(_chkHasta)
        panelFechas.Controls.Add(_dtpHasta)

        Dim panelSoldador As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Margin = New Padding(0)}
        panelSoldador.Controls.Add(New Label() With {
            .Text = "Soldador",
            .AutoSize = True,
            .Margin = New Padding(0, 6, 4, 0)})
        _txtSoldador = New TextBox() With {.Width = 140, .Margin = New Padding(0, 2, 0, 0)}
        panelSoldador.Controls.Add(_txtSoldador)

        grid.Controls.Add(New Label() With {
            .Text = "Fuente / tipo",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft}, 0, 0)
        grid.Controls.Add(panelFuenteResultado, 1, 0)
        grid.Controls.Add(panelFechas, 2, 0)
        grid.Controls.Add(panelSoldador, 3, 0)

        ' Both lists stay empty until RellenarListasFiltroDetalle fills them after a load. An
        ' empty list means no restriction in SeleccionClb.
        _clbTipo = CrearClbFiltro()
        _clbAmbito = CrearClbFiltro()

        grid.Controls.Add(CrearGrupoLista("BW/SW", _clbTipo), 1, 1)
        grid.Controls.Add(CrearGrupoLista("Ambito", _clbAmbito), 2, 1)

        Dim btnMarcarTodos As New Button() With {
            .Text = "Marcar todos",
            .Width = 110,
            .Height = 28,
            .Dock = DockStyle.Top}
        SolvirelUi.EstiloBotonSecundario(btnMarcarTodos)
        AddHandler btnMarcarTodos.Click, AddressOf OnMarcarTodosFiltrosDetalle
        ' Placed under the caption cell, in column 0 of the second row.
        grid.Controls.Add(btnMarcarTodos, 0, 1)

        ' Every checkbox and text handler refilters at once, unless a bulk update has raised
        ' _syncFiltros. The bulk routine or its caller then applies the filters once at the end.
        AddHandler _chkFuenteWdump.CheckedChanged, Sub()
                                                       If Not _syncFiltros Then AplicarFiltrosDetalle()
                                                   End Sub
        AddHandler _chkFuenteBd.CheckedChanged, Sub()
                                                    If Not _syncFiltros Then AplicarFiltrosDetalle()
                                                End Sub
        AddHandler _chkRej.CheckedChanged, Sub()
                                               If Not _syncFiltros Then AplicarFiltrosDetalle()
                                           End Sub
        AddHandler _chkAcc.CheckedChanged, Sub()
                                               If Not _syncFiltros Then AplicarFiltrosDetalle()
                                           End Sub
        AddHandler _chkOrigenRf.CheckedChanged, Sub()
                                                    If Not _syncFiltros Then AplicarFiltrosDetalle()
                                                End Sub
        AddHandler _chkOrigenNa.CheckedChanged, Sub()
                                                    If Not _syncFiltros Then AplicarFiltrosDetalle()
                                                End Sub
        AddHandler _chkOrigenCr.CheckedChanged, Sub()
                                                    If Not _syncFiltros Then AplicarFiltrosDetalle()
                                                End Sub
        AddHandler _txtSoldador.TextChanged, Sub()
                                                 If Not _syncFiltros Then AplicarFiltrosDetalle()
                                             End Sub
        AddHandler _chkDesde.CheckedChanged, Sub()
                                                 If Not _syncFiltros Then AplicarFiltrosDetalle()
                                             End Sub
        AddHandler _chkHasta.CheckedChanged, Sub()
                                                 If Not _syncFiltros Then AplicarFiltrosDetalle()
                                             End Sub
        ' A date change matters only while its checkbox is checked, so the filter is not
        ' recomputed otherwise.
        AddHandler _dtpDesde.ValueChanged, Sub()
                                               If Not _syncFiltros AndAlso _chkDesde.Checked Then AplicarFiltrosDetalle()
                                           End Sub
        AddHandler _dtpHasta.ValueChanged, Sub()
                                               If Not _syncFiltros AndAlso _chkHasta.Checked Then AplicarFiltrosDetalle()
                                           End Sub
        ' ItemCheck fires before the item's state changes, so both lists go through
        ' ClbDetalle_ItemCheck, which defers the refilter.
        AddHandler _clbTipo.ItemCheck, AddressOf ClbDetalle_ItemCheck
        AddHandler _clbAmbito.ItemCheck, AddressOf ClbDetalle_ItemCheck

        grpFiltros.Controls.Add(grid)
        Return grpFiltros
    End Function

    Private Function CrearBarraFiltrosResumen() As Control
        Dim grp As New GroupBox() With {
            .Text = "Resumen Repair Rate (WDUMP + REJ BD desde corte)",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8, 6, 8, 6)}
        Dim flow As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(4, 8, 0, 0)}
        flow.Controls.Add(New Label() With {.Text = "Hoja", .AutoSize = True, .Margin = New Padding(0, 6, 8, 0)})
        _cboHojaResumen = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 180, .Margin = New Padding(0, 2, 0, 0)}
        _cboHojaResumen.Items.AddRange(New Object() {"BW", "BW Obra", "BW Taller", "SW", "SW Obra", "SW Taller"})
        ' Set before the SelectedIndexChanged handler is attached, so this first selection does
        ' not try to show a sheet that does not exist yet.
        _cboHojaResumen.SelectedIndex = 0
        AddHandler _cboHojaResumen.SelectedIndexChanged, Sub()
                                                             If Not _syncFiltros Then MostrarHojaResumenSeleccionada()
                                                         End Sub
        flow.Controls.Add(_cboHojaResumen)
        grp.Controls.Add(flow)
        Return grp
    End Function

    ''' <summary>
    ''' CheckOnClick makes a single click toggle an item. IntegralHeight False lets the list fill
    ''' its group box exactly.
    ''' </summary>
    Private Shared Function CrearClbFiltro() As CheckedListBox
        Return New CheckedListBox() With {
            .Dock = DockStyle.Fill,
            .CheckOnClick = True,
            .IntegralHeight = False,
            .Margin = New Padding(0)}
    End Function

    Private Shared Function CrearGrupoLista(ByVal titulo As String, ByVal clb As CheckedListBox) As Control
        Dim grp As New GroupBox() With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .Padding = New Padding(4),
            .Margin = New Padding(2, 0, 2, 0)}
        grp.Controls.Add(clb)
        Return grp
    End Function

    ''' <summary>
    ''' Read-only with full-row multi-select. Column formatting is applied after each DataSource
    ''' assignment by ConfigurarColumnasGrid.
    ''' </summary>
    Private Shared Function CrearGrid() As DataGridView
        Dim dgv As New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = True,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
            .RowHeadersVisible = False}
        SolvirelUi.EstiloGrid(dgv)
        Return dgv
    End Function

    ''' <summary>
    ''' Runs after every rebind, because binding a new table regenerates the columns. It hides
    ''' columns whose name starts with "id_", renames known headers, and then picks one format
    ''' branch in order: date, percent, then numeric. For example, "fecha_soldado" gets the header
    ''' "fecha soldadura" and dd/MM/yyyy, while "pct_rej" gets 0.00.
    ''' </summary>
    Private Shared Sub ConfigurarColumnasGrid(ByVal dgv As DataGridView)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Return
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        For Each col As DataGridViewColumn In dgv.Columns
            ' An empty DataPropertyName is not Nothing, so If() keeps it. The next line catches
            ' that case and falls back to the column name.
            Dim dataProp As String = If(col.DataPropertyName, col.Name)
            If String.IsNullOrEmpty(dataProp) Then dataProp = col.Name
            Dim prop As String = dataProp.Trim().ToLowerInvariant()
            ' The name is compared after lower-casing, so "ID_SOLDADOR" and "id_soldador" are both
            ' hidden and skip all formatting.
            If prop.StartsWith("id_", StringComparison.Ordinal) Then
                col.Visible = False
                Continue For
            End If
            If prop = "fecha_soldado" Then col.HeaderText = "fecha soldadura"
            If prop = "nombre_soldador" Then col.HeaderText = "nombre soldador"
            If prop = "weld" Then col.HeaderText = "weld (rechazo)"
            If prop = "weld_sucesor" Then col.HeaderText = "weld sucesor"
            If prop = "rt_report" Then col.HeaderText = "RT Report"
            If prop = "tipo_bw_sw" Then col.HeaderText = "BW/SW"
            If prop = "end_cod" Then col.HeaderText = "END"
            If prop = "fuente" Then col.HeaderText = "fuente"
            If prop = "origen" Then col.HeaderText = "origen"
            ' The date branch wins first: any column whose name contains "fecha" gets the date
            ' format, even if its values are numbers.
            If prop.Contains("fecha") OrElse col.ValueType Is GetType(Date) OrElse col.ValueType Is GetType(DateTime) Then
                col.DefaultCellStyle.Format = "dd/MM/yyyy"
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ElseIf prop = "% rej" OrElse prop = "pct_rej" OrElse prop.StartsWith("%", StringComparison.Ordinal) Then
                col.DefaultCellStyle.Format = "0.00"
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            ElseIf RechazosSoldadoresForm.EsColumnaNumerica(col) Then
                col.DefaultCellStyle.Format = "N0"
                col.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
            End If
        Next
    End Sub

    ''' <summary>
    ''' Classifies by TypeCode. A Nothing ValueType, or a Nullable type (whose TypeCode is Object),
    ''' returns False.
    ''' </summary>
    Private Shared Function EsColumnaNumerica(ByVal col As DataGridViewColumn) As Boolean
        If col Is Nothing OrElse col.ValueType Is Nothing Then Return False
        Select Case Type.GetTypeCode(col.ValueType)
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, _
                TypeCode.Int64, TypeCode.UInt64, TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' ItemCheck is raised before CheckedItems reflects the new state. BeginInvoke queues the
    ''' refilter to run after the click is processed, so it sees the updated selection instead of
    ''' the old one.
    ''' </summary>
    Private Sub ClbDetalle_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs)
        If Not _syncFiltros Then BeginInvoke(New MethodInvoker(AddressOf AplicarFiltrosDetalle))
    End Sub

    ''' <summary>
    ''' A Nothing source clears the sheets and the grid. Otherwise the sheets are rebuilt from the
    ''' summary source plus the full detail, and the selected one is displayed.
    ''' </summary>
    Private Sub RegenerarHojasResumen()
        If _dtSrcResumen Is Nothing Then
            _hojasResumen = Nothing
            _dgvResumen.DataSource = Nothing
            Return
        End If
        _hojasResumen = RechazosSoldadoresConsultas.ConstruirHojasResumen(_dtSrcResumen, _dtFull)
        MostrarHojaResumenSeleccionada()
    End Sub

    Private Sub MostrarHojaResumenSeleccionada()
        If _hojasResumen Is Nothing OrElse _hojasResumen.Count = 0 Then
            _dgvResumen.DataSource = Nothing
            Return
        End If
        ' Falls back to the first sheet when nothing is selected. The next line also falls back
        ' when the combo offers more entries than there are sheets.
        Dim idx As Integer = If(_cboHojaResumen Is Nothing OrElse _cboHojaResumen.SelectedIndex < 0, 0, _cboHojaResumen.SelectedIndex)
        If idx >= _hojasResumen.Count Then idx = 0
        Dim dt As DataTable = _hojasResumen(idx)
        _dgvResumen.SuspendLayout()
        _dgvResumen.DataSource = dt
        ConfigurarColumnasGrid(_dgvResumen)
        _dgvResumen.ResumeLayout()
        ' Uses the combo text as the sheet name when available, otherwise the table's own name.
        Dim nombreHoja As String = If(_cboHojaResumen IsNot Nothing AndAlso _cboHojaResumen.SelectedItem IsNot Nothing, Convert.ToString(_cboHojaResumen.SelectedItem, CultureInfo.InvariantCulture), dt.TableName)
        ' Sums the non-null REJ cells. For example, rows with 2, DBNull and 3 give 5. A sheet
        ' without a REJ column reports 0.
        Dim totalRej As Integer = 0
        If dt.Columns.Contains("REJ") Then
            For Each r As DataRow In dt.Rows
                If Not IsDBNull(r("REJ")) Then totalRej += Convert.ToInt32(r("REJ"), CultureInfo.InvariantCulture)
            Next
        End If
        Dim wdumpTxt As String = If(_idFicheroWdump > 0, " · WDUMP #" & _idFicheroWdump.ToString(CultureInfo.InvariantCulture), "")
        _lblResumenMeta.Text = "Hoja " & nombreHoja & " · " & dt.Rows.Count.ToString(CultureInfo.InvariantCulture) & " soldadores · " & totalRej.ToString(CultureInfo.InvariantCulture) & " REJ · corte BD " & RechazosSoldadoresConsultas.FechaCorteBdYWdump.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & wdumpTxt
    End Sub

    ''' <summary>
    ''' Resets every detail filter to its default after new data arrives. _syncFiltros keeps each
    ''' assignment from refiltering, and OnGenerar applies the filters once afterwards. Finally
    ''' clears the flag even if filling the lists throws.
    ''' </summary>
    Private Sub RellenarListasFiltroDetalle()
        _syncFiltros = True
        Try
            ' Items are added checked, so with every item checked SeleccionClb returns Nothing and
            ' the lists do not restrict rows until the user unchecks something.
            RellenarClb(_clbTipo, ValoresDistintos("tipo_bw_sw"))
            RellenarClb(_clbAmbito, ValoresDistintos("ambito"))

            _chkFuenteWdump.Checked = True
            _chkFuenteBd.Checked = True
            _chkRej.Checked = True
            _chkAcc.Checked = False
            _chkOrigenRf.Checked = True
            _chkOrigenNa.Checked = True
            _chkOrigenCr.Checked = True
            _txtSoldador.Text = ""
            _chkDesde.Checked = False
            _chkHasta.Checked = False
        Finally
            _syncFiltros = False
        End Try
    End Sub

    ''' <summary>
    ''' Distinct values are collected in a case-insensitive sorted set, so "Obra" and "OBRA"
    ''' collapse into one entry. Blank or DBNull cells become "(vacio)", the same text ValorCol
    ''' returns, so that entry matches those rows when filtering.
    ''' </summary>
    Private Function ValoresDistintos(ByVal columna As String) As List(Of String)
        Dim [set] As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' A missing column yields an empty list, which later means no restriction on that field.
        If _dtFull Is Nothing OrElse Not _dtFull.Columns.Contains(columna) Then
            Return New List(Of String)()
        End If
        For Each r As DataRow In _dtFull.Rows
            Dim v As String = Convert.ToString(r(columna), CultureInfo.InvariantCulture).Trim()
            If v.Length = 0 Then v = "(vacio)"
            [set].Add(v)
        Next
        Return [set].ToList()
    End Function

    ''' <summary>
    ''' BeginUpdate and EndUpdate wrap the refill so the list repaints once. Finally keeps the list
    ''' from staying frozen on error.
    ''' </summary>
    Private Shared Sub RellenarClb(ByVal clb As CheckedListBox, ByVal valores As List(Of String))
        clb.BeginUpdate()
        Try
            clb.Items.Clear()
            For Each v As String In valores
                clb.Items.Add(v, True)
            Next
        Finally
            clb.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Checks every source, result, origin and list item, including the disabled ACC box, but
    ''' leaves the dates and the welder text as they are. The flag is raised while SetItemChecked
    ''' fires ItemCheck, so no deferred refilters are queued. One explicit apply follows.
    ''' </summary>
    Private Sub OnMarcarTodosFiltrosDetalle(ByVal sender As Object, ByVal e As EventArgs)
        _syncFiltros = True
        Try
            _chkFuenteWdump.Checked = True
            _chkFuenteBd.Checked = True
            _chkRej.Checked = True
            _chkAcc.Checked = True
            _chkOrigenRf.Checked = True
            _chkOrigenNa.Checked = True
            _chkOrigenCr.Checked = True
            MarcarTodosClb(_clbTipo, True)
            MarcarTodosClb(_clbAmbito, True)
        Finally
            _syncFiltros = False
        End Try
        AplicarFiltrosDetalle()
    End Sub

    Private Shared Sub MarcarTodosClb(ByVal clb As CheckedListBox, ByVal marcar As Boolean)
        For i As Integer = 0 To clb.Items.Count - 1
            clb.SetItemChecked(i, marcar)
        Next
    End Sub

    ''' <summary>
    ''' Builds a deferred chain of Where filters over _dtFull that is evaluated once at ToList. Each
    ''' unchecked box removes rows whose value equals that label, so a row whose fuente or origen is
    ''' some other value passes those checks whatever their state.
    ''' </summary>
    Private Function ObtenerDetalleFiltradoUi() As DataTable
        If _dtFull Is Nothing Then Return Nothing

        Dim rows As EnumerableRowCollection(Of DataRow) = _dtFull.AsEnumerable()
        If Not _chkFuenteWdump.Checked Then
            rows = rows.Where(Function(r) Not String.Equals(ValorCol(r, "fuente"), "WDUMP", StringComparison.OrdinalIgnoreCase))
        End If
        If Not _chkFuenteBd.Checked Then
            rows = rows.Where(Function(r) Not String.Equals(ValorCol(r, "fuente"), "BD", StringComparison.OrdinalIgnoreCase))
        End If
        If Not _chkRej.Checked Then rows = rows.Where(Function(r) Not EqResultado(r, "REJ"))
        If Not _chkAcc.Checked Then rows = rows.Where(Function(r) Not EqResultado(r, "ACC"))
        If Not _chkOrigenRf.Checked Then
            rows = rows.Where(Function(r) Not String.Equals(ValorCol(r, "origen"), "INFORME_RF", StringComparison.OrdinalIgnoreCase))
        End If
        If Not _chkOrigenNa.Checked Then
            rows = rows.Where(Function(r) Not String.Equals(ValorCol(r, "origen"), "NA_SIN_INFORME", StringComparison.OrdinalIgnoreCase))
        End If
        If Not _chkOrigenCr.Checked Then
            rows = rows.Where(Function(r) Not String.Equals(ValorCol(r, "origen"), "CADENA_CR", StringComparison.OrdinalIgnoreCase))
        End If

        ' A Nothing result means no restriction. An empty set means every item is unchecked, which
        ' removes all rows.
        Dim selTipo = SeleccionClb(_clbTipo)
        If selTipo IsNot Nothing Then
            rows = rows.Where(Function(r) selTipo.Contains(ValorCol(r, "tipo_bw_sw")))
        End If
        Dim selAmbito = SeleccionClb(_clbAmbito)
        If selAmbito IsNot Nothing Then
            rows = rows.Where(Function(r) selAmbito.Contains(ValorCol(r, "ambito")))
        End If
        Dim txtSold = If(_txtSoldador.Text, "").Trim()
        If txtSold.Length > 0 Then
            ' Case-insensitive substring match on either the welder code or the name. For example,
            ' "gar" matches "GARCIA".
            rows = rows.Where(Function(r) ValorCol(r, "soldador").IndexOf(txtSold, StringComparison.OrdinalIgnoreCase) >= 0 OrElse ValorCol(r, "nombre_soldador").IndexOf(txtSold, StringComparison.OrdinalIgnoreCase) >= 0)
        End If

        ' FechaSoldadura returns Date.MinValue for a missing or null date, so those rows are
        ' dropped by Desde but kept by Hasta.
        If _chkDesde.Checked Then
            Dim fd As Date = _dtpDesde.Value.Date
            rows = rows.Where(Function(r) FechaSoldadura(r) >= fd)
        End If
        If _chkHasta.Checked Then
            ' Hasta is inclusive. For a Hasta of 10/03, fh is 11/03 00:00, so a weld at 10/03
            ' 18:30 still passes the < test.
            Dim fh As Date = _dtpHasta.Value.Date.AddDays(1)
            rows = rows.Where(Function(r) FechaSoldadura(r) < fh)
        End If

        Dim lista = rows.ToList()
        ' CopyToDataTable throws on an empty sequence, so an empty clone with the same columns is
        ' returned instead.
        If lista.Count = 0 Then Return _dtFull.Clone()
        Return lista.CopyToDataTable()
    End Function

    ''' <summary>
    ''' Rebinds the detail grid to the current filter result and writes the counts to the status
    ''' label. It is called by every filter handler and after each load.
    ''' </summary>
    Private Sub AplicarFiltrosDetalle()
        If _dtFull Is Nothing Then
            _dgvDetalle.DataSource = Nothing
            Return
        End If

        Dim dtF = ObtenerDetalleFiltradoUi()
        _dgvDetalle.SuspendLayout()
        _dgvDetalle.DataSource = dtF
        ConfigurarColumnasGrid(_dgvDetalle)
        _dgvDetalle.ResumeLayout()

        ' Counts come from the filtered table, while the total is from _dtFull. For example, the
        ' label may read "Detalle 40 / 120 · WDUMP 30 · BD 10 · REJ 40 · ACC 0".
        Dim rejF As Integer = ContarResultado(dtF, "REJ")
        Dim accF As Integer = ContarResultado(dtF, "ACC")
        Dim fuenteWdump As Integer = ContarFuente(dtF, "WDUMP")
        Dim fuenteBd As Integer = ContarFuente(dtF, "BD")
        Dim wdumpTxt As String = If(_idFicheroWdump > 0, " · WDUMP #" & _idFicheroWdump.ToString(CultureInfo.InvariantCulture), "")
        _lblEstado.Text = "Detalle " & dtF.Rows.Count.ToString(CultureInfo.InvariantCulture) & " / " & _
            _dtFull.Rows.Count.ToString(CultureInfo.InvariantCulture) & "  ·  WDUMP " & _
            fuenteWdump.ToString(CultureInfo.InvariantCulture) & " · BD " & _
            fuenteBd.ToString(CultureInfo.InvariantCulture) & " · REJ " & _
            rejF.ToString(CultureInfo.InvariantCulture) & " · ACC " & _
            accF.ToString(CultureInfo.InvariantCulture) & wdumpTxt
        _lblEstado.ForeColor = SolvirelUi.TextoMuted

        ' Export stays possible while either the detail or the summary source has rows, even if
        ' the current filter shows nothing.
        _btnExcel.Enabled = (_dtFull.Rows.Count > 0 OrElse (_dtSrcResumen IsNot Nothing AndAlso _dtSrcResumen.Rows.Count > 0))
    End Sub

    ''' <summary>
    ''' Returns Nothing when the list is empty or fully checked, meaning no filter. It returns an
    ''' empty set when nothing is checked, and otherwise the checked texts compared
    ''' case-insensitively.
    ''' </summary>
    Private Shared Function SeleccionClb(ByVal clb As CheckedListBox) As HashSet(Of String)
        If clb.Items.Count = 0 Then Return Nothing
        If clb.CheckedItems.Count = 0 Then Return New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If clb.CheckedItems.Count = clb.Items.Count Then Return Nothing
        Dim h As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each item As Object In clb.CheckedItems
            h.Add(Convert.ToString(item, CultureInfo.InvariantCulture))
        Next
        Return h
    End Function

    ''' <summary>
    ''' A missing column, DBNull or whitespace all return "(vacio)", which matches the list entry
    ''' that ValoresDistintos creates for blanks.
    ''' </summary>
    Private Shared Function ValorCol(ByVal row As DataRow, ByVal col As String) As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(col) Then Return "(vacio)"
        Dim s As String = Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
        If s.Length = 0 Then Return "(vacio)"
        Return s
    End Function

    Private Shared Function EqResultado(ByVal row As DataRow, ByVal resultado As String) As Boolean
        Return String.Equals(ValorCol(row, "resultado"), resultado, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Non-null values are parsed by ParseFechaFlexible. Missing or null dates become
    ''' Date.MinValue, which the date filters rely on.
    ''' </summary>
    Private Shared Function FechaSoldadura(ByVal row As DataRow) As Date
        If row Is Nothing OrElse Not row.Table.Columns.Contains("fecha_soldado") OrElse IsDBNull(row("fecha_soldado")) Then
            Return Date.MinValue
        End If
        Return RechazosSoldadoresConsultas.ParseFechaFlexible(row("fecha_soldado"))
    End Function

    ''' <summary>
    ''' Counts rows whose resultado matches case-insensitively. A table without that column gives 0.
    ''' </summary>
    Private Shared Function ContarResultado(ByVal dt As DataTable, ByVal resultado As String) As Integer
        If dt Is Nothing OrElse Not dt.Columns.Contains("resultado") Then Return 0
        Dim n As Integer = 0
        For Each r As DataRow In dt.Rows
            If EqResultado(r, resultado) Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Same counting rule as ContarResultado, applied to the fuente column.
    ''' </summary>
    Private Shared Function ContarFuente(ByVal dt As DataTable, ByVal fuente As String) As Integer
        If dt Is Nothing OrElse Not dt.Columns.Contains("fuente") Then Return 0
        Dim n As Integer = 0
        For Each r As DataRow In dt.Rows
            If String.Equals(ValorCol(r, "fuente"), fuente, StringComparison.OrdinalIgnoreCase) Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' Replaces each Date column with a String column holding dd/MM/yyyy, under the same name and
    ''' at the same position. It changes the table it receives, so the export passes a copy. The
    ''' names are gathered first because columns cannot be added or removed while iterating
    ''' dt.Columns.
    ''' </summary>
    Private Shared Function NormalizarTablaFechasExcel(ByVal dt As DataTable) As DataTable
        If dt Is Nothing Then Return New DataTable()
        Dim cols As New List(Of String)()
        For Each col As DataColumn In dt.Columns
            If col.DataType Is GetType(Date) OrElse col.DataType Is GetType(DateTime) Then cols.Add(col.ColumnName)
        Next
        For Each nom As String In cols
            ' For example, "fecha_soldado" at ordinal 3 is copied into "fecha_soldado__txt", the
            ' original is removed, the copy is renamed back, and SetOrdinal returns it to position
            ' 3.
            Dim tmp As String = nom & "__txt"
            dt.Columns.Add(tmp, GetType(String))
            For Each r As DataRow In dt.Rows
                ' Null dates become empty text rather than DBNull in the exported sheet.
                If IsDBNull(r(nom)) Then
                    r(tmp) = ""
                Else
                    r(tmp) = Convert.ToDateTime(r(nom), CultureInfo.InvariantCulture).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
                End If
            Next
            Dim ord As Integer = dt.Columns(nom).Ordinal
            dt.Columns.Remove(nom)
            dt.Columns(tmp).ColumnName = nom
            dt.Columns(nom).SetOrdinal(ord)
        Next
        Return dt
    End Function

    ''' <summary>
    ''' Exports the currently filtered detail as a "Detalle" sheet, plus one sheet per summary
    ''' table, after the user picks a path. If no sheets exist yet, it loads and builds them on the
    ''' UI thread.
    ''' </summary>
    Private Sub OnExportarExcel(ByVal sender As Object, ByVal e As EventArgs)
        If _dtFull Is Nothing AndAlso _dtSrcResumen Is Nothing Then
            MessageBox.Show(Me, "Genere la consulta antes de exportar.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim dtDetalleFiltrado As DataTable = ObtenerDetalleFiltradoUi()
        ' When only the summary is loaded, _dtFull is Nothing and the filter returns Nothing, so
        ' the Detalle sheet is an empty table; with no detail at all, that table has no columns.
        If dtDetalleFiltrado Is Nothing Then dtDetalleFiltrado = (If(_dtFull, New DataTable())).Clone()

        Dim ruta As String = Nothing
        Using sfd As New SaveFileDialog()
            sfd.Title = "Exportar rechazos de soldadores (WDUMP)"
            sfd.Filter = "Excel (*.xlsx)|*.xlsx"
            sfd.DefaultExt = "xlsx"
            sfd.AddExtension = True
            ' The suggested name is the subject id followed by a timestamp to the minute, so
            ' repeated exports do not collide by default.
            sfd.FileName = _idAsunto.ToString(CultureInfo.InvariantCulture) & "_RechazosSoldadores_WDUMP_" & _
                DateTime.Now.ToString("yyyyMMdd_HHmm", CultureInfo.InvariantCulture)
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return
            ruta = sfd.FileName
        End Using

        If String.IsNullOrWhiteSpace(ruta) Then Return

        Try
            Dim ds As New DataSet()
            Dim detalle As DataTable = NormalizarTablaFechasExcel(dtDetalleFiltrado.Copy())
            detalle.TableName = "Detalle"
            ds.Tables.Add(detalle)

            Dim totalFilasResumen As Integer = 0
            Dim hojasRes As List(Of DataTable) = _hojasResumen
            ' Fallback path: if the summary source is also missing, it is loaded now and kept in
            ' _dtSrcResumen for later. A warning message is shown, but the export continues. The
            ' sheets built here are not stored in _hojasResumen, so the summary grid is not
            ' refreshed.
            If hojasRes Is Nothing OrElse hojasRes.Count = 0 Then
                If _dtSrcResumen Is Nothing Then
                    Dim msg As String = ""
                    Dim idFw As Long = 0
                    _dtSrcResumen = RechazosSoldadoresConsultas.CargarFuenteResumen(_funciones, _idAsunto, idFw, msg)
                    If msg.Length > 0 Then
                        MessageBox.Show(Me, msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
                hojasRes = RechazosSoldadoresConsultas.ConstruirHojasResumen(_dtSrcResumen, _dtFull)
            End If
            If hojasRes IsNot Nothing Then
                For Each hoja As DataTable In hojasRes
                    ' Each sheet is copied because a DataTable can belong to only one DataSet, and
                    ' the originals stay bound to the summary grid.
                    Dim res As DataTable = hoja.Copy()
                    res.TableName = hoja.TableName
                    totalFilasResumen += res.Rows.Count
                    ds.Tables.Add(res)
                Next
            End If

            Dim excel As New Formatos_Excel(_idAsunto.ToString(CultureInfo.InvariantCulture), _authId, _idCliente.ToString(CultureInfo.InvariantCulture))
            ' A False result shows a warning and leaves the status label unchanged.
            If Not excel.ExportarDataSetAExcel(ds, ruta) Then
                MessageBox.Show(Me, "No se pudo generar el Excel.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            _lblEstado.Text = "Excel: " & IO.Path.GetFileName(ruta) & _
                " (" & detalle.Rows.Count.ToString(CultureInfo.InvariantCulture) & " detalle · " & _
                totalFilasResumen.ToString(CultureInfo.InvariantCulture) & " filas resumen WDUMP)"
            ' UseShellExecute opens the saved file with whatever application is associated with
            ' .xlsx.
            Process.Start(New ProcessStartInfo() With {.FileName = ruta, .UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub handler that runs two sequential loads. The detail is shown as soon as it arrives,
    ''' and the summary is built afterwards.
    ''' </summary>
    Private Async Sub OnGenerar(ByVal sender As Object, ByVal e As EventArgs)
        ' Both buttons are off during loading. Generar comes back in Finally, while Excel depends
        ' on whether data arrived.
        _btnGenerar.Enabled = False
        _btnExcel.Enabled = False
        _lblEstado.Text = "Cargando WDUMP + BD (hibrido)…"
        _lblEstado.ForeColor = Color.DarkOrange
        Try
            ' Locals are captured by the background lambdas instead of the form fields.
            Dim idAsunto As Integer = _idAsunto
            Dim funciones As Funciones = _funciones
            ' Spanish formatting is used for the N0 group separators and the date in the status
            ' text.
            Dim ci As System.Globalization.CultureInfo = System.Globalization.CultureInfo.GetCultureInfo("es-ES")

            _lblEstado.Text = "Cargando detalle (WDUMP REJ + BD)…"
            ' The load runs on the thread pool. Await resumes on the UI thread, where the grid and
            ' labels are then updated. The id and message values left after the call are packed
            ' into the tuple.
            Dim resultado = Await Task.Run(Function()
                                               Dim msgD As String = ""
                                               Dim idFwD As Long = 0
                                               Dim dt As DataTable = RechazosSoldadoresConsultas.CargarDetalle(funciones, idAsunto, idFwD, msgD)
                                               Return Tuple.Create(dt, idFwD, msgD)
                                           End Function)
            Dim msg1 As String = If(resultado.Item3, "")
            ' A message aborts only when no detail rows came back. If rows exist, the message is
            ' ignored and the data is shown.
            If msg1.Length > 0 Then
                If resultado.Item1 Is Nothing OrElse resultado.Item1.Rows.Count = 0 Then
                    _lblEstado.Text = msg1
                    _lblEstado.ForeColor = Color.Firebrick
                    MessageBox.Show(Me, msg1, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            End If

            ' A Nothing table without a message becomes an empty table, so later code can read
            ' Rows.Count.
            _dtFull = If(resultado.Item1, New DataTable())
            _idFicheroWdump = resultado.Item2
            ' The lists must be refilled before applying the filters, so new values start checked.
            ' Otherwise stale list entries from a previous run would filter the new data.
            RellenarListasFiltroDetalle()
            AplicarFiltrosDetalle()
            ' Overrides the Excel state AplicarFiltrosDetalle just set, so a previous run's
            ' summary does not count while the new one loads.
            _btnExcel.Enabled = _dtFull.Rows.Count > 0

            ' Computed once here and reused in the final status message.
            Dim wr = ContarFuente(_dtFull, "WDUMP")
            Dim bdr = ContarFuente(_dtFull, "BD")
            _lblEstado.Text = String.Format(ci, "Detalle {0:N0} (WDUMP REJ {1:N0} + BD {2:N0} desde {3:dd/MM/yyyy}). Cargando resumen…", _
                _dtFull.Rows.Count, wr, bdr, RechazosSoldadoresConsultas.FechaCorteBdYWdump)
            _lblEstado.ForeColor = Color.DarkOrange

            Dim resRes = Await Task.Run(Function()
                                            Dim msgR As String = ""
                                            Dim idFwR As Long = 0
                                            Dim dtSrc As DataTable = RechazosSoldadoresConsultas.CargarFuenteResumen(funciones, idAsunto, idFwR, msgR)
                                            Return Tuple.Create(dtSrc, idFwR, msgR)
                                        End Function)
            Dim msg As String = If(resRes.Item3, "")
            ' A summary failure clears the old sheets and stops, but the detail already shown
            ' stays usable and exportable.
            If msg.Length > 0 AndAlso (resRes.Item1 Is Nothing OrElse resRes.Item1.Rows.Count = 0) Then
                _dtSrcResumen = Nothing
                RegenerarHojasResumen()
                _lblEstado.Text = msg
                _lblEstado.ForeColor = Color.Firebrick
                MessageBox.Show(Me, msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If

            _dtSrcResumen = If(resRes.Item1, New DataTable())
            ' The summary's id replaces the detail's id only when it is positive.
            If resRes.Item2 > 0 Then _idFicheroWdump = resRes.Item2
            RegenerarHojasResumen()
            _btnExcel.Enabled = (_dtFull.Rows.Count > 0 OrElse _dtSrcResumen.Rows.Count > 0)

            ' Reported as no data, in neutral color rather than as an error.
            If _dtFull.Rows.Count = 0 AndAlso _dtSrcResumen.Rows.Count = 0 Then
                _lblEstado.Text = "Sin datos (WDUMP / BD)."
                _lblEstado.ForeColor = SolvirelUi.TextoMuted
            Else
                _lblEstado.Text = String.Format(ci, "Detalle {0:N0} (WDUMP REJ {1:N0} + BD {2:N0} desde {3:dd/MM/yyyy}). Resumen listo. Fichero #{4}.", _
                    _dtFull.Rows.Count, wr, bdr, RechazosSoldadoresConsultas.FechaCorteBdYWdump, _idFicheroWdump)
                _lblEstado.ForeColor = Color.DarkGreen
            End If
        Catch ex As Exception
            _lblEstado.Text = "Error: " & ex.Message
            _lblEstado.ForeColor = Color.Firebrick
            MessageBox.Show(Me, ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Runs on every path, including the early Returns, so Generar is never left disabled.
            _btnGenerar.Enabled = True
        End Try
    End Sub

End Class
