' Lists shipments (remesas) with visual-inspection data for one matter, lets the user tick rows,
' and then either generates VT reports for them, queues their joints for the robot, or opens a
' copy of the report template. Recargar fills _filas from InformeVisualRemesaConsultas, and
' PintarGrid draws it, storing each row object in the row's Tag. FilasSeleccionadas reads the
' ticked rows back from those Tags, and every action starts from that list. The flags _generando
' and _lanzandoRobot make generation and robot launch exclude each other. Both actions end by
' calling Recargar, so the grid shows the new states.
Imports System.Globalization
Imports System.IO

''' <summary>
''' Form built entirely in code; the constructor calls InicializarUi, and the first load happens
''' when the form is first shown.
''' </summary>
Public Class InformeVisualRemesaForm
    Inherits Form

    Private ReadOnly _idAsunto As Integer
    Private ReadOnly _authId As String
    Private ReadOnly _idCliente As Integer
    ''' <summary>
    ''' Built once in the constructor from the matter, user and client ids, and passed to every
    ''' query, queue and generation call.
    ''' </summary>
    Private ReadOnly _funciones As Funciones

    Private _dgv As DataGridView
    Private _dtpDesde As DateTimePicker
    Private _dtpHasta As DateTimePicker
    Private _chkDesde As CheckBox
    Private _chkHasta As CheckBox
    Private _txtRemesa As TextBox
    Private _lblEstado As Label
    Private _btnGenerar As Button
    Private _btnRobot As Button
    ''' <summary>
    ''' Last loaded list; PintarGrid redraws from it, and the status counters are computed from it.
    ''' </summary>
    Private _filas As List(Of InformeVisualRemesaConsultas.FilaRemesaVisual)
    ''' <summary>
    ''' True while OnGenerarClick is running; OnLanzarRobotVisualClick exits at once while it is
    ''' set.
    ''' </summary>
    Private _generando As Boolean
    ''' <summary>
    ''' True while the robot is being queued and launched; OnGenerarClick exits at once while it is
    ''' set.
    ''' </summary>
    Private _lanzandoRobot As Boolean
    Private _tip As ToolTip

    Public Sub New(idAsunto As Integer, authId As String, Optional idCliente As Integer = 0)
        _idAsunto = idAsunto
        ' A null authId becomes an empty string, so the Trim and later parsing of it do not fail.
        _authId = If(authId, "").Trim()
        _idCliente = idCliente
        ' The ids are turned into strings with the invariant culture, so the digits do not change
        ' with the user's regional settings.
        _funciones = New Funciones(idAsunto.ToString(CultureInfo.InvariantCulture), _authId, idCliente.ToString(CultureInfo.InvariantCulture))
        InicializarUi()
    End Sub

    Private Sub InicializarUi()
        Text = "Informes Visual por remesa"
        Name = "InformeVisualRemesaForm"
        StartPosition = FormStartPosition.CenterScreen
        MinimumSize = New Size(960, 560)
        Size = New Size(1100, 680)
        ' Colours, fonts and button styles come from the shared UI helper class, so this form
        ' matches the rest of the application.
        BackColor = SolvirelUi.FondoClaro
        Font = SolvirelUi.FuenteUi(10.0F, False)
        ' If the application icon cannot be loaded, the failure is ignored and the form keeps its
        ' default icon.
        Try
            Icon = SolvirelUi.IconoAplicacion()
        Catch
        End Try

        Dim contenido As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .Padding = New Padding(10)
        }
        ' Three rows: the filter bar at a fixed 88 px, the grid taking all remaining height, and
        ' the action bar at a fixed 44 px.
        contenido.RowStyles.Add(New RowStyle(SizeType.Absolute, 88.0F))
        contenido.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        contenido.RowStyles.Add(New RowStyle(SizeType.Absolute, 44.0F))

        contenido.Controls.Add(CrearBarraFiltros(), 0, 0)

        _dgv = CrearGrid()
        contenido.Controls.Add(_dgv, 0, 1)

        contenido.Controls.Add(CrearBarraAcciones(), 0, 2)

        Controls.Add(contenido)

        ' The data loads on Shown rather than in the constructor, so the form is already visible
        ' while the first query runs.
        AddHandler Shown, Sub() Recargar()
    End Sub

    Private Function CrearBarraFiltros() As Control
        Dim grupo As New GroupBox With {
            .Text = "Filtros",
            .Dock = DockStyle.Fill,
            .Padding = New Padding(8, 4, 8, 4)
        }
        Dim panel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .WrapContents = True,
            .AutoSize = False
        }
        ' Each date bound only applies while its checkbox is ticked; by default the range covers
        ' the last 30 days up to today.
        _chkDesde = New CheckBox With {.Text = "Desde", .AutoSize = True, .Checked = True, .Margin = New Padding(0, 6, 4, 0)}
        _dtpDesde = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110, .Value = DateTime.Today.AddDays(-30), .Margin = New Padding(0, 4, 12, 0)}
        _chkHasta = New CheckBox With {.Text = "Hasta", .AutoSize = True, .Checked = True, .Margin = New Padding(0, 6, 4, 0)}
        _dtpHasta = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110, .Value = DateTime.Today, .Margin = New Padding(0, 4, 12, 0)}
        Dim lblRem As New Label With {.Text = "Remesa", .AutoSize = True, .Margin = New Padding(0, 8, 4, 0)}
        _txtRemesa = New TextBox With {.Width = 180, .Margin = New Padding(0, 4, 12, 0)}
        Dim btnFiltrar As New Button With {.Text = "Actualizar", .AutoSize = True, .Margin = New Padding(0, 2, 8, 0)}
        SolvirelUi.EstiloBotonPrimario(btnFiltrar, 40)
        ' The Actualizar button reloads with the current filters; the filters do not reload the
        ' grid on their own when changed.
        AddHandler btnFiltrar.Click, Sub() Recargar()

        panel.Controls.Add(_chkDesde)
        panel.Controls.Add(_dtpDesde)
        panel.Controls.Add(_chkHasta)
        panel.Controls.Add(_dtpHasta)
        panel.Controls.Add(lblRem)
        panel.Controls.Add(_txtRemesa)
        panel.Controls.Add(btnFiltrar)
        grupo.Controls.Add(panel)
        Return grupo
    End Function

    Private Function CrearGrid() As DataGridView
        ' The grid itself is editable so the tick column can change; every data column is then set
        ' to read-only one by one below.
        Dim dgv As New DataGridView With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = True,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill,
            .RowHeadersVisible = False,
            .EditMode = DataGridViewEditMode.EditOnEnter
        }
        SolvirelUi.EstiloGrid(dgv)

        ' The unnamed tick column "sel" is the only editable column; FilasSeleccionadas reads it
        ' by this name.
        Dim colSel As New DataGridViewCheckBoxColumn With {
            .Name = "sel",
            .HeaderText = "",
            .Width = 36,
            .FillWeight = 8,
            .ReadOnly = False
        }
        dgv.Columns.Add(colSel)

        ' Each entry is "name|header|fill weight"; for example "nota|Nota|28" gives a column named
        ' nota, headed Nota, with weight 28.
        Dim defs = {
            "id_remesa|Id|10",
            "cod_remesa|Remesa|22",
            "fecha|Fecha|12",
            "inspector|Inspector|18",
            "n_uniones|Uniones|10",
            "cod_informe|Informe|22",
            "estado|Estado|18",
            "nota|Nota|28",
            "prox_nombre|Nombre VT propuesto|18"
        }
        ' The order of these columns must match the order of values passed to Rows.Add in
        ' PintarGrid, after the leading tick value.
        For Each defn In defs
            Dim partes = defn.Split("|"c)
            Dim idx = dgv.Columns.Add(partes(0), partes(1))
            dgv.Columns(idx).ReadOnly = True
            ' The weight is parsed with the invariant culture, so a decimal point in a weight
            ' would not depend on locale.
            dgv.Columns(idx).FillWeight = Single.Parse(partes(2), CultureInfo.InvariantCulture)
        Next

        ' Handled so that a tick is committed the moment it is clicked.
        AddHandler dgv.CellContentClick, AddressOf Me.Dgv_CellContentClick
        Return dgv
    End Function

    Private Function CrearBarraAcciones() As Control
        Dim panel As New FlowLayoutPanel With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = False,
            .Padding = New Padding(0, 4, 0, 0)
        }

        Dim btnPreview As New Button With {.Text = "Vista previa plantilla", .AutoSize = True, .Margin = New Padding(0, 0, 8, 0)}

        _btnGenerar = New Button With {.Text = "Generar / regenerar…", .AutoSize = True, .Margin = New Padding(0, 0, 8, 0)}
        _btnRobot = New Button With {
            .Text = "Lanzar robot Visual…",
            .AutoSize = True,
            .Margin = New Padding(0, 0, 8, 0)
        }
        SolvirelUi.EstiloBotonPrimario(btnPreview, 40)
        SolvirelUi.EstiloBotonPrimario(_btnGenerar, 40)
        SolvirelUi.EstiloBotonSecundario(_btnRobot)
        ' Tooltips come from one lazily created ToolTip shared by both buttons.
        ToolTip1Ensure().SetToolTip(_btnGenerar, "Crear informe VT-Report, vincular uniones, aceptar, Excel + PDF y subir al gestor.")
        ToolTip1Ensure().SetToolTip(_btnRobot, "Encola uniones y lanza LorneRelRobot --canal weld. Nota: Progress Weld (PRFB_11) es fabricacion; falta confirmar donde LorneRel guarda el VT-Report.")

        _lblEstado = New Label With {.AutoSize = True, .Margin = New Padding(12, 8, 0, 0), .ForeColor = SolvirelUi.TextoMuted}

        AddHandler btnPreview.Click, Sub() VistaPrevia()
        AddHandler _btnGenerar.Click, AddressOf OnGenerarClick
        AddHandler _btnRobot.Click, AddressOf OnLanzarRobotVisualClick

        panel.Controls.Add(btnPreview)
        panel.Controls.Add(_btnGenerar)
        panel.Controls.Add(_btnRobot)
        panel.Controls.Add(_lblEstado)
        Return panel
    End Function

    ''' <summary>
    ''' Queues the joints of ticked, already generated rows, launches the robot, then shows the
    ''' outcome and reloads.
    ''' </summary>
    Private Sub OnLanzarRobotVisualClick(sender As Object, e As EventArgs)
        ' Also blocked while generation runs, because DoEvents below can let a second click arrive
        ' during the work.
        If _lanzandoRobot OrElse _generando Then Exit Sub
        Dim seleccionadas = FilasSeleccionadas()
        ' Only rows already in "Generado JalnoVio" with a created report (IdInforme > 0) are
        ' queued. Other checked rows are dropped without notice.
        Dim listas = seleccionadas.Where(Function(f) f.Estado = "Generado JalnoVio" AndAlso f.IdInforme > 0).ToList()
        If listas.Count = 0 Then
            MessageBox.Show(Me,
                            "Marque al menos una remesa en estado Generado JalnoVio (con informe VT creado).",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Checks that the queue table exists before anything is queued, and stops with a warning
        ' when it does not.
        If Not InformeVisualRemesaCola.TablaColaWeldExiste(_funciones) Then
            MessageBox.Show(Me,
                            "Falta la tabla DodoM_lornerel_cola_weld." & Environment.NewLine &
                            "Ejecute db/lornerel_cola_weld_pre.sql en PRE.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim aviso As String =
            "Se encolaran las uniones de " & listas.Count.ToString(CultureInfo.CurrentCulture) & " remesa(s) y se lanzara LorneRelRobot --canal weld." & Environment.NewLine &
            Environment.NewLine &
            "AVISO: la pantalla Progress Weld es de fabricacion (WeldDate/WPS/Welder), no de informe VT. Hasta confirmar la pantalla correcta las filas fallaran con ERROR claro." & Environment.NewLine &
            "¿Continuar igualmente?"
        ' Nothing is queued unless the user answers Yes to the warning.
        If MessageBox.Show(Me, aviso, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' The flag is set and the button disabled before the work starts; the Finally block resets
        ' both even when an early Exit Sub runs.
        _lanzandoRobot = True
        If _btnRobot IsNot Nothing Then _btnRobot.Enabled = False
        Cursor = Cursors.WaitCursor
        Dim res As InformeVisualRemesaCola.ResumenCola = Nothing
        Dim log As String = ""
        Try
            _lblEstado.Text = "Encolando cola Weld…"
            ' Lets the status label repaint before the blocking queue call runs on the UI thread.
            Application.DoEvents()
            res = InformeVisualRemesaCola.EncolarYAutorizarRemesas(_funciones, _idAsunto, _authId, listas)
            ' Treated as a total failure when nothing was queued, authorised or already present;
            ' the message shows res.Err if there is one.
            If res Is Nothing OrElse (res.Encolados = 0 AndAlso res.Autorizados = 0 AndAlso res.YaEstaban = 0) Then
                MessageBox.Show(Me,
                                If(res IsNot Nothing AndAlso Not String.IsNullOrEmpty(res.Err),
                                   res.Err, "No se pudo encolar ninguna union."),
                                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
            Dim idUser As Integer
            ' If _authId is not an integer, idUser stays 0 and is passed on as 0.
            Integer.TryParse(_authId, NumberStyles.Integer, CultureInfo.InvariantCulture, idUser)
            ' The count passed to the launcher is never below 5: 3 authorised gives Max(3,1)=3,
            ' then Max(3,5)=5, while 8 authorised gives 8.
            Dim nAut As Integer = Math.Max(res.Autorizados, 1)
            _lblEstado.Text = "Lanzando robot Weld…"
            Application.DoEvents()
            log = LorneRel_RobotLauncher.LanzarAutorizados(
                Math.Max(nAut, 5),
                False,
                idUser,
                idUser,
                Me,
                False,
                _idAsunto,
                False,
                True,
                False)
        Finally
            _lanzandoRobot = False
            If _btnRobot IsNot Nothing Then _btnRobot.Enabled = True
            Cursor = Cursors.Default
        End Try
        ' Counts are shown whatever the launch log says; res.Err is added to them when it is not
        ' empty.
        Dim msg = "Encolados: " & res.Encolados.ToString(CultureInfo.CurrentCulture) &
                  " · Autorizados: " & res.Autorizados.ToString(CultureInfo.CurrentCulture) &
                  " · Ya en cola: " & res.YaEstaban.ToString(CultureInfo.CurrentCulture)
        If Not String.IsNullOrEmpty(res.Err) Then msg &= Environment.NewLine & res.Err
        ' The Information icon is used only when the log begins with "Robot lanzado" and contains
        ' neither the accented nor the unaccented "terminó al instante"; any other log uses
        ' Warning.
        Dim ico As MessageBoxIcon = If(log.StartsWith("Robot lanzado", StringComparison.OrdinalIgnoreCase) AndAlso
                                         log.IndexOf("terminó al instante", StringComparison.OrdinalIgnoreCase) < 0 AndAlso
                                         log.IndexOf("termino al instante", StringComparison.OrdinalIgnoreCase) < 0,
                                         MessageBoxIcon.Information, MessageBoxIcon.Warning)
        LorneRel_UiDialogos.Mostrar(msg & Environment.NewLine & Environment.NewLine & log,
                                    "LorneRelRobot · Visual",
                                    MessageBoxButtons.OK,
                                    ico,
                                    Me)
        ' Reloads so the grid and the queue counters in the status line reflect the new queue
        ' entries.
        Recargar()
    End Sub

    ''' <summary>
    ''' Creates the ToolTip on first use and returns the same instance afterwards.
    ''' </summary>
    Private Function ToolTip1Ensure() As ToolTip
        If _tip Is Nothing Then _tip = New ToolTip()
        Return _tip
    End Function

    ''' <summary>
    ''' With EditOnEnter, a clicked checkbox stays in edit mode until the cell is left. Committing
    ''' here stores the tick at once, so FilasSeleccionadas sees it even if a button is pressed
    ''' next.
    ''' </summary>
    Private Sub Dgv_CellContentClick(sender As Object, e As DataGridViewCellEventArgs)
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso _dgv.Columns(e.ColumnIndex).Name = "sel" Then
            _dgv.CommitEdit(DataGridViewDataErrorContexts.Commit)
        End If
    End Sub

    ''' <summary>
    ''' Reads the filters, loads the list, redraws the grid, and builds the status line from the row
    ''' states and the queue counters.
    ''' </summary>
    Private Sub Recargar()
        Dim msg As String = ""
        Dim d As DateTime? = Nothing
        Dim h As DateTime? = Nothing
        ' An unticked bound is passed as Nothing; the time part is dropped, so whole days are
        ' compared.
        If _chkDesde.Checked Then d = _dtpDesde.Value.Date
        If _chkHasta.Checked Then h = _dtpHasta.Value.Date

        Cursor = Cursors.WaitCursor
        Try
            ' The remesa text is passed as typed. Any message left in msg by this call is shown as
            ' a warning only after the grid and status are updated.
            _filas = InformeVisualRemesaConsultas.CargarListado(
                _funciones,
                _idAsunto,
                d,
                h,
                0,
                _txtRemesa.Text,
                msg)
            PintarGrid()
            ' The three counts are exact matches on the state strings; rows in any other state,
            ' such as "Sin uniones", are only counted in the total.
            Dim nProd = _filas.Where(Function(f) f.Estado = "Generico produccion").Count()
            Dim nPend = _filas.Where(Function(f) f.Estado = "Pendiente generar").Count()
            Dim nVt = _filas.Where(Function(f) f.Estado = "Generado JalnoVio").Count()
            Dim cola As String = ""
            ' The queue suffix appears only when the counter lookup returns at least one entry;
            ' states it lacks are shown as 0.
            Dim contadores = InformeVisualRemesaCola.ContarPorEstado(_funciones, _idAsunto)
            If contadores.Count > 0 Then
                Dim a As Integer = 0, p As Integer = 0, s As Integer = 0
                contadores.TryGetValue("AUTORIZADO", a)
                contadores.TryGetValue("PENDIENTE", p)
                contadores.TryGetValue("SUBIDO", s)
                cola = String.Format(CultureInfo.CurrentCulture,
                                     " · cola Weld: {0} auth / {1} pend / {2} subido",
                                     a, p, s)
            End If
            _lblEstado.Text = String.Format(CultureInfo.CurrentCulture,
                                            "{0} remesas Visual · {1} pendientes · {2} Generico (reemplazar) · {3} VT JalnoVio{4}",
                                            _filas.Count, nPend, nProd, nVt, cola)
            If msg.Length > 0 Then
                MessageBox.Show(Me, msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Finally
            ' The cursor is restored even when the load or the drawing throws.
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds all grid rows from _filas, proposing a report name for each row that can still be
    ''' generated.
    ''' </summary>
    Private Sub PintarGrid()
        ' Rows are cleared first, so a null list leaves an empty grid and not stale rows.
        _dgv.Rows.Clear()
        If _filas Is Nothing Then Exit Sub
        ' The next ordinal is read once. Each eligible row then takes the next number, so the
        ' names are consecutive: with 7, three eligible rows get 7, 8 and 9.
        Dim siguienteOrden As Integer = InformeVisualRemesaConsultas.SiguienteOrdinalVt(_funciones, _idAsunto)
        Dim orden As Integer = 0
        For Each f In _filas
            Dim propuestoNombre As String = ""
            ' Only pending and generic rows take an ordinal; generated rows show their existing
            ' report code; all other rows get an empty name.
            If f.Estado = "Pendiente generar" OrElse f.Estado = "Generico produccion" Then
                propuestoNombre = InformeVisualRemesaConsultas.FormatoNombreVt(
                    f.EsTaller, siguienteOrden + orden, 0)
                orden += 1
            ElseIf f.Estado = "Generado JalnoVio" Then
                propuestoNombre = f.CodInforme
            End If
            Dim idx = _dgv.Rows.Add(
                False,
                f.IdRemesa,
                f.CodRemesa,
                If(f.FechaRemesa.HasValue, f.FechaRemesa.Value.ToString("d", CultureInfo.CurrentCulture), ""),
                f.NombreInspector,
                f.NUniones,
                f.CodInforme,
                f.Estado,
                f.Nota,
                propuestoNombre)
            Dim row = _dgv.Rows(idx)
            ' The row keeps its source object, which FilasSeleccionadas and both actions read back
            ' instead of the cell texts.
            row.Tag = f
            ' Row colours follow the state: yellow for generic, blue for pending and green for
            ' generated, while rows without joints get muted text.
            Select Case f.Estado
                Case "Generico produccion"
                    row.DefaultCellStyle.BackColor = Color.FromArgb(255, 243, 205)
                Case "Pendiente generar"
                    row.DefaultCellStyle.BackColor = Color.FromArgb(232, 240, 254)
                Case "Generado JalnoVio"
                    row.DefaultCellStyle.BackColor = Color.FromArgb(220, 245, 227)
                Case "Sin uniones"
                    row.DefaultCellStyle.ForeColor = SolvirelUi.TextoMuted
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Returns the source objects of the ticked rows, in grid order.
    ''' </summary>
    Private Function FilasSeleccionadas() As List(Of InformeVisualRemesaConsultas.FilaRemesaVisual)
        Dim res As New List(Of InformeVisualRemesaConsultas.FilaRemesaVisual)
        For Each row As DataGridViewRow In _dgv.Rows
            If row.IsNewRow Then Continue For
            Dim s As Boolean = False
            ' The cell value is converted to text and parsed, so an empty or null cell counts as
            ' unticked.
            Boolean.TryParse(Convert.ToString(row.Cells("sel").Value, CultureInfo.InvariantCulture), s)
            If Not s Then Continue For
            ' A row whose Tag is not a FilaRemesaVisual is skipped, even when it is ticked.
            Dim f = TryCast(row.Tag, InformeVisualRemesaConsultas.FilaRemesaVisual)
            If f IsNot Nothing Then res.Add(f)
        Next
        Return res
    End Function

    ''' <summary>
    ''' Opens a fresh copy of the report template and first shows a message about the current
    ''' selection.
    ''' </summary>
    Private Sub VistaPrevia()
        ' A missing template shows the same warning as in OnGenerarClick and stops before anything
        ' is copied.
        Dim plantilla = ResolverRutaPlantilla()
        If String.IsNullOrEmpty(plantilla) OrElse Not File.Exists(plantilla) Then
            MessageBox.Show(Me,
                            "No se encuentra la plantilla SELRIRA-VT-S-26-001.xlsx." & Environment.NewLine &
                            "Debe estar en docs\plantillas junto al ejecutable o en el repo.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim seleccionadas = FilasSeleccionadas()

        Dim carpetaTemp = Path.Combine(Path.GetTempPath(), "JalnoVio_VT_preview")
        Directory.CreateDirectory(carpetaTemp)
        ' Each preview gets a timestamped copy, so the template file itself is never opened; two
        ' previews in the same second overwrite the same copy.
        Dim stamp = DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture)
        Dim destino = Path.Combine(carpetaTemp, "preview_VT_" & stamp & ".xlsx")
        File.Copy(plantilla, destino, True)

        Dim info As String
        ' With exactly one ticked row, the proposed name comes from SiguienteCorrelativoNombreVt,
        ' which can differ from the grid's sequential proposal.
        If seleccionadas.Count = 1 Then
            Dim f = seleccionadas(0)
            Dim prox = InformeVisualRemesaConsultas.SiguienteCorrelativoNombreVt(_funciones, _idAsunto, f.EsTaller, 0)
            Dim zona = If(f.EsTaller, "Taller (S)", "Campo")
            info = "Plantilla base abierta (relleno de datos en fase 2)." & Environment.NewLine &
                   "Remesa: " & f.CodRemesa & Environment.NewLine &
                   "Zona: " & zona & Environment.NewLine &
                   "Inspector: " & f.NombreInspector & Environment.NewLine &
                   "Uniones: " & f.NUniones.ToString(CultureInfo.CurrentCulture) & Environment.NewLine &
                   "Nombre VT propuesto: " & prox & Environment.NewLine &
                   "Estado actual: " & f.Estado
        ElseIf seleccionadas.Count > 1 Then
            info = "Plantilla base abierta. Hay " & seleccionadas.Count.ToString(CultureInfo.CurrentCulture) &
                   " remesas seleccionadas; el relleno por remesa sera en fase 2."
        Else
            info = "Plantilla base abierta (sin remesa seleccionada). Marca una fila para ver el nombre VT propuesto."
        End If

        MessageBox.Show(Me, info, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Try
            ' UseShellExecute opens the copy with the program associated with .xlsx files; if that
            ' fails, an error message is shown and no exception is thrown.
            Process.Start(New ProcessStartInfo(destino) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo abrir el Excel: " & ex.Message, Text,
                            MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first candidate path that exists, or an empty string when none does.
    ''' </summary>
    Public Shared Function ResolverRutaPlantilla() As String
        Dim nombre As String = "SELRIRA-VT-S-26-001.xlsx"
        ' These three base candidates are always checked, even when the assembly folder cannot be
        ' found.
        Dim candidatos As New List(Of String) From {
            Path.Combine(Application.StartupPath, "docs", "plantillas", nombre),
            Path.Combine(Application.StartupPath, "plantillas", nombre),
            Path.Combine("C:\Solvirel_dodom\Control_Calidad\Inspeccion_Visual", nombre)
        }
        ' Any exception while reading the assembly location is ignored, and the base list is still
        ' searched.
        Try
            Dim exeDir = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location)
            If Not String.IsNullOrEmpty(exeDir) Then
                ' The docs\plantillas folder beside the assembly is checked first of all.
                candidatos.Insert(0, Path.Combine(exeDir, "docs", "plantillas", nombre))
                Dim dir As New DirectoryInfo(exeDir)
                ' Adds the assembly folder and up to four parent folders, stopping early at the
                ' root, so a template kept in the source tree is found when running from a build
                ' folder.
                For i As Integer = 1 To 5
                    If dir Is Nothing Then Exit For
                    candidatos.Add(Path.Combine(dir.FullName, "docs", "plantillas", nombre))
                    dir = dir.Parent
                Next
            End If
        Catch
        End Try
        For Each c In candidatos
            If File.Exists(c) Then Return c
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Generates reports one remesa at a time for the ticked pending or generic rows, then reloads
    ''' and shows a summary.
    ''' </summary>
    Private Async Sub OnGenerarClick(sender As Object, e As EventArgs)
        ' Also blocked while the robot launch runs, so the two actions never overlap.
        If _generando OrElse _lanzandoRobot Then Exit Sub
        Dim sel = FilasSeleccionadas()
        If sel.Count = 0 Then
            MessageBox.Show(Me, "Marque al menos una remesa Pendiente o Generico.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        ' Ticked rows in other states are dropped silently; the user is only told when none is
        ' left.
        Dim elegibles = sel.Where(Function(f) f.Estado = "Pendiente generar" OrElse f.Estado = "Generico produccion").ToList()
        If elegibles.Count = 0 Then
            MessageBox.Show(Me, "Ninguna remesa seleccionada admite generar (solo Pendiente o Generico produccion).", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Dim plantilla = ResolverRutaPlantilla()
        If String.IsNullOrEmpty(plantilla) OrElse Not File.Exists(plantilla) Then
            MessageBox.Show(Me,
                            "No se encuentra la plantilla SELRIRA-VT-S-26-001.xlsx." & Environment.NewLine &
                            "Debe estar en docs\plantillas junto al ejecutable o en el repo.",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        Dim msg As String = "Se generaran " & elegibles.Count.ToString(CultureInfo.CurrentCulture) &
                            " informe(s) VT-Report (crear + vincular + aceptar + PDF)." & Environment.NewLine &
                            "¿Continuar?"
        If MessageBox.Show(Me, msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        ' The flag and the disabled button stop a second click from starting a parallel run while
        ' the awaits yield to the UI.
        _generando = True
        If _btnGenerar IsNot Nothing Then _btnGenerar.Enabled = False
        Cursor = Cursors.WaitCursor
        Dim ok As Integer = 0
        ' Collects both failures and messages returned alongside a success.
        Dim errores As New List(Of String)
        Try
            For Each f In elegibles
                _lblEstado.Text = "Generando " & f.CodRemesa & "…"
                Application.DoEvents()
                ' Each remesa is awaited before the next one starts, so generations never run at
                ' the same time; the final argument is True only when one remesa is being
                ' generated.
                Dim r = Await InformeVisualRemesaGeneracion.GenerarRemesaAsync(
                    _funciones, _idAsunto, _authId, _idCliente, f, plantilla, elegibles.Count = 1)
                If r.Ok Then
                    ok += 1
                    ' A successful result can still carry a message, and it is listed without
                    ' being counted as a failure.
                    If Not String.IsNullOrWhiteSpace(r.Err) Then
                        errores.Add(f.CodRemesa & ": " & r.Err)
                    End If
                Else
                    errores.Add(f.CodRemesa & ": " & If(r.Err, "error"))
                End If
            Next
        Finally
            _generando = False
            If _btnGenerar IsNot Nothing Then _btnGenerar.Enabled = True
            Cursor = Cursors.Default
        End Try
        ' Runs after the Finally block, so the reload sees the flags already cleared and shows the
        ' new states.
        Recargar()
        ' For example, with 5 eligible and 3 successes the summary reads "3 de 5".
        Dim resumen = ok.ToString(CultureInfo.CurrentCulture) & " de " & elegibles.Count.ToString(CultureInfo.CurrentCulture) & " remesa(s) generadas."
        If errores.Count > 0 Then
            ' At most 12 messages are listed, so a large batch does not produce an oversized
            ' dialog.
            resumen &= Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, errores.Take(12))
            ' Warning is used when at least one succeeded, and Error when none did.
            MessageBox.Show(Me, resumen, Text, MessageBoxButtons.OK, If(ok > 0, MessageBoxIcon.Warning, MessageBoxIcon.Error))
        Else
            MessageBox.Show(Me, resumen, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub
End Class
