' Builds a Windows Forms screen for querying UI latency records in the DodoM_telemetria_ui table,
' with a filter bar, a status line, a per-action summary grid and a grid of individual events. The
' Shown event and the Actualizar button both call CargarDatosAsync. It reads the filters on the UI
' thread, runs ConsultarResumen and ConsultarDetalle on a background task, stores the results in
' _dtResumen and _dtDetalle and binds them to the grids. Both queries share one WHERE clause from
' ConstruirWhere, whose placeholders are filled by AnadirParametrosFiltro, so those two methods
' must stay in step. Double-clicking a summary row narrows the detail to that action, and the
' export button writes whichever stored tables have rows to .xlsx files.
Imports System.Globalization
Imports System.IO
Imports MySqlConnector

''' <summary>
''' Consulta de latencias agrupadas y detalladas de <c>DodoM_telemetria_ui</c>,
''' con filtros simples, resumen agrupado y detalle.
''' </summary>
Public Partial Class Telemetria_Consulta

    ''' <summary>
    ''' These public values are set from outside and are only read here to construct the
    ''' Formatos_Excel helper when exporting.
    ''' </summary>
    Public _asunto As Integer
    Public _auth_id As String
    Public _id_cliente As String

    ''' <summary>Límite de filas del detalle para evitar consultas pesadas por accidente.</summary>
    Private Const MaxFilasDetalle As Integer = 2000

    ''' <summary>Última tabla de resumen cargada.</summary>
    Private _dtResumen As DataTable

    ''' <summary>Última tabla de detalle cargada.</summary>
    Private _dtDetalle As DataTable

    ''' <summary>Indica si el combo de acciones ya tiene valores distintos cargados.</summary>
    Private _accionesCargadas As Boolean

    ''' <summary>Prepara la consulta por defecto con filtro temporal de la última semana.</summary>
    Public Sub New()
        ' No data is queried here; the first load happens when the form is shown, through the
        ' Shown handler that ConstruirUi registers last.
        ConstruirUi()
    End Sub

    ''' <summary>
    ''' Construye en código los controles de filtros y vincula las rejillas.
    ''' </summary>
    Private Sub ConstruirUi()
        Me.Text = "Telemetría UI · Consulta de latencias"
        Me.Name = "Telemetria_Consulta"
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.WindowState = FormWindowState.Maximized
        Me.Font = New Drawing.Font("Tahoma", 8.25F, FontStyle.Regular)

        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        ' The filter row autosizes so wrapped filter controls stay visible, the status row is
        ' fixed at 28 pixels, and the remaining height is split 40/60 between summary and detail.
        tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))                 ' filtros
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))             ' estado
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 40))              ' resumen
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 60))              ' detalle

        ' --- Barra de filtros ---
        Dim flpFiltros As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .AutoSize = True,
            .WrapContents = True,
            .Padding = New Padding(6, 6, 6, 2)
        }

        dtpDesde.Format = DateTimePickerFormat.Short
        dtpDesde.Width = 100
        ' The default range covers the last seven days plus today, because CargarDatosAsync makes
        ' the Hasta day inclusive.
        dtpDesde.Value = Date.Today.AddDays(-7)

        dtpHasta.Format = DateTimePickerFormat.Short
        dtpHasta.Width = 100
        dtpHasta.Value = Date.Today

        ' DropDown style lets the user type free text rather than only pick list entries, which
        ' suits the substring LIKE match applied to the action.
        cboAccion.DropDownStyle = ComboBoxStyle.DropDown
        cboAccion.Width = 220
        cboAccion.AutoCompleteMode = AutoCompleteMode.SuggestAppend
        cboAccion.AutoCompleteSource = AutoCompleteSource.ListItems

        txtUsuario.Width = 90
        txtAsunto.Width = 80

        btnActualizar.Text = "Actualizar"
        btnActualizar.AutoSize = True
        AddHandler btnActualizar.Click, AddressOf OnActualizarClick

        btnExportar.Text = "Exportar Excel"
        btnExportar.AutoSize = True
        AddHandler btnExportar.Click, AddressOf OnExportarClick

        flpFiltros.Controls.Add(CrearEtiquetaFiltro("Desde:"))
        flpFiltros.Controls.Add(dtpDesde)
        flpFiltros.Controls.Add(CrearEtiquetaFiltro("Hasta:"))
        flpFiltros.Controls.Add(dtpHasta)
        flpFiltros.Controls.Add(CrearEtiquetaFiltro("Acción:"))
        flpFiltros.Controls.Add(cboAccion)
        flpFiltros.Controls.Add(CrearEtiquetaFiltro("Usuario:"))
        flpFiltros.Controls.Add(txtUsuario)
        flpFiltros.Controls.Add(CrearEtiquetaFiltro("Asunto:"))
        flpFiltros.Controls.Add(txtAsunto)
        flpFiltros.Controls.Add(btnActualizar)
        flpFiltros.Controls.Add(btnExportar)

        ' --- Estado ---
        lblEstado.Dock = DockStyle.Fill
        lblEstado.TextAlign = ContentAlignment.MiddleLeft
        lblEstado.Font = New Drawing.Font("Tahoma", 8.25F, FontStyle.Bold)
        lblEstado.ForeColor = Drawing.Color.FromArgb(60, 60, 60)
        lblEstado.Padding = New Padding(8, 0, 0, 0)
        lblEstado.Text = "Sin datos. Pulsa «Actualizar»."

        ' --- Resumen ---
        Dim grpResumen As New GroupBox() With {
            .Dock = DockStyle.Fill,
            .Text = "Resumen por acción (doble clic → filtra el detalle)",
            .Padding = New Padding(6)
        }
        PorcentajeEndGridEstilo.PrepararGrid(dgvResumen, "pe_clasif")
        AddHandler dgvResumen.CellDoubleClick, AddressOf OnResumenDobleClick
        grpResumen.Controls.Add(dgvResumen)

        ' --- Detalle ---
        Dim grpDetalle As New GroupBox() With {
            .Dock = DockStyle.Fill,
            .Text = "Detalle de eventos (ordenados por duración desc, máx. " & MaxFilasDetalle.ToString(CultureInfo.InvariantCulture) & " filas)",
            .Padding = New Padding(6)
        }
        PorcentajeEndGridEstilo.PrepararGrid(dgvDetalle, "pe_clasif")
        grpDetalle.Controls.Add(dgvDetalle)

        tlp.Controls.Add(flpFiltros, 0, 0)
        tlp.Controls.Add(lblEstado, 0, 1)
        tlp.Controls.Add(grpResumen, 0, 2)
        tlp.Controls.Add(grpDetalle, 0, 3)

        Me.Controls.Add(tlp)

        ' Registering Shown last means the first query runs only after every control exists and is
        ' laid out.
        AddHandler Me.Shown, AddressOf OnFormShown
    End Sub

    Private Function CrearEtiquetaFiltro(texto As String) As Label
        Return New Label() With {
            .Text = texto,
            .AutoSize = True,
            .Margin = New Padding(8, 7, 2, 0)
        }
    End Function

    ''' <summary>
    ''' Construye el WHERE común a resumen y detalle. Los filtros son siempre
    ''' parametrizados: cada valor de usuario llega siempre por parámetro.
    ''' </summary>
    Private Function ConstruirWhere(accion As String, usuario As String, asuntoFiltro As Integer?) As String
        ' Each optional condition is added only for a non-blank or present value, using exactly
        ' the same tests as AnadirParametrosFiltro, so every placeholder emitted here gets a
        ' matching parameter. The date bounds are always present, with the upper bound exclusive.
        Dim sql As String = " WHERE t.f_crear >= @f_desde" & vbCrLf &
                            "   AND t.f_crear < @f_hasta" & vbCrLf
        If Not String.IsNullOrWhiteSpace(accion) Then
            sql &= "   AND t.accion LIKE @accion" & vbCrLf
        End If
        If Not String.IsNullOrWhiteSpace(usuario) Then
            sql &= "   AND t.usuario LIKE @usuario" & vbCrLf
        End If
        If asuntoFiltro.HasValue Then
            sql &= "   AND t.id_asunto = @id_asunto" & vbCrLf
        End If
        Return sql
    End Function

    ''' <summary>
    ''' Text filters are wrapped in % on both sides, so they match anywhere in the column. For
    ''' example, an action of "Guardar" also matches "GuardarTodo". The asunto filter is an exact
    ''' match.
    ''' </summary>
    Private Sub AnadirParametrosFiltro(cmd As MySqlCommand, desde As Date, hastaExclusiva As Date, accion As String, usuario As String, asuntoFiltro As Integer?)
        cmd.Parameters.AddWithValue("@f_desde", desde)
        cmd.Parameters.AddWithValue("@f_hasta", hastaExclusiva)
        If Not String.IsNullOrWhiteSpace(accion) Then cmd.Parameters.AddWithValue("@accion", "%" & accion & "%")
        If Not String.IsNullOrWhiteSpace(usuario) Then cmd.Parameters.AddWithValue("@usuario", "%" & usuario & "%")
        If asuntoFiltro.HasValue Then cmd.Parameters.AddWithValue("@id_asunto", asuntoFiltro.Value)
    End Sub

    ''' <summary>
    ''' Lee acción, ejecuciones, media/p95/máx de <c>ms_total</c> y el porcentaje
    ''' que representa la SQL (<c>ms_sql</c> / <c>ms_total</c>), agrupando solo las
    ''' filas del rango <paramref name="desde"/>..<paramref name="hastaExclusiva"/>
    ''' y los filtros recibidos. El p95 se calcula en MySQL con
    ''' <c>GROUP_CONCAT</c> ordenado y un <c>SUBSTRING_INDEX</c> sobre el percentil,
    ''' sin usar funciones de ventana, más simple y compatible con versiones antiguas.
    ''' </summary>
    Private Function ConsultarResumen(desde As Date, hastaExclusiva As Date, accion As String,
                                      usuario As String, asuntoFiltro As Integer?) As DataTable
        Dim dt As New DataTable()
        Dim Conex As New Conexion(Nothing)
        Try
            If Not Conex.IsOpen() Then Conex.AbrirConexion(True)
            If Not Conex.IsOpen() Then Throw New InvalidOperationException("No hay conexión con la base de datos.")
            ' Called before the session setting below, whose effect applies only while the
            ' following SELECT runs on the same connection object.
            Conex.SuspenderAutoCierreConexion()

            ' GROUP_CONCAT output is capped by this session variable, and the p95 expression needs
            ' the ordered list to reach at least the 95th-percentile position to pick the right
            ' value.
            Using cmdConcat As New MySqlCommand("SET SESSION group_concat_max_len = 1000000;", Conex.conexion)
                cmdConcat.ExecuteNonQuery()
            End Using

            ' For p95, the inner SUBSTRING_INDEX keeps the first CEIL(n·0.95) values of the
            ' ascending list and the outer one takes the last of those. With 20 rows,
            ' CEIL(19.0)=19, giving the 19th smallest; with one row it gives that single value. In
            ' pct_sql, NULLIF turns a zero average total into NULL instead of dividing by zero; an
            ' average of 30 ms SQL over 120 ms total yields 25.
            Dim sql As String = "SELECT" & vbCrLf &
                                "    t.accion," & vbCrLf &
                                "    COUNT(*)                                           AS ejecuciones," & vbCrLf &
                                "    ROUND(AVG(t.ms_total))                             AS media_ms," & vbCrLf &
                                "    CAST(SUBSTRING_INDEX(SUBSTRING_INDEX(" & vbCrLf &
                                "        GROUP_CONCAT(t.ms_total ORDER BY t.ms_total SEPARATOR ',')," & vbCrLf &
                                "        ',', CEIL(COUNT(*) * 0.95)), ',', -1) AS UNSIGNED)  AS p95_ms," & vbCrLf &
                                "    MAX(t.ms_total)                                    AS max_ms," & vbCrLf &
                                "    ROUND(AVG(t.ms_sql))                               AS media_sql_ms," & vbCrLf &
                                "    ROUND(100 * AVG(t.ms_sql) / NULLIF(AVG(t.ms_total), 0)) AS pct_sql" & vbCrLf &
                                "FROM DodoM_telemetria_ui t" & vbCrLf &
                                ConstruirWhere(accion, usuario, asuntoFiltro) &
                                "GROUP BY t.accion" & vbCrLf &
                                "ORDER BY p95_ms DESC;"

            Using mCmd As New MySqlCommand(sql, Conex.conexion)
                AnadirParametrosFiltro(mCmd, desde, hastaExclusiva, accion, usuario, asuntoFiltro)
                mCmd.CommandTimeout = 120
                Using mAdapter As New MySqlDataAdapter(mCmd)
                    mAdapter.Fill(dt)
                End Using
            End Using
        Finally
            ' Runs whether the fill succeeds or throws, so the connection is closed before the
            ' exception reaches CargarDatosAsync.
            Conex.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Devuelve las filas crudas entre fechas, ordenadas por <c>ms_total</c>
    ''' descendente y limitadas a <see cref="MaxFilasDetalle"/>. Las columnas
    ''' <c>contexto</c> y <c>entorno</c> se incluyen para permitir auditar
    ''' casos problemáticos sin abrir cada registro.
    ''' </summary>
    Private Function ConsultarDetalle(desde As Date, hastaExclusiva As Date, accion As String,
                                      usuario As String, asuntoFiltro As Integer?) As DataTable
        Dim dt As New DataTable()
        Dim Conex As New Conexion(Nothing)
        Try
            If Not Conex.IsOpen() Then Conex.AbrirConexion(True)
            If Not Conex.IsOpen() Then Throw New InvalidOperationException("No hay conexión con la base de datos.")

            ' Sorting by ms_total descending before LIMIT means the grid holds the slowest events
            ' in the range, not the most recent ones.
            Dim sql As String = "SELECT" & vbCrLf &
                                "    t.f_crear," & vbCrLf &
                                "    t.accion," & vbCrLf &
                                "    t.ms_total," & vbCrLf &
                                "    t.ms_sql," & vbCrLf &
                                "    t.ms_cpu," & vbCrLf &
                                "    t.filas," & vbCrLf &
                                "    t.usuario," & vbCrLf &
                                "    t.id_asunto," & vbCrLf &
                                "    t.version_app," & vbCrLf &
                                "    t.entorno," & vbCrLf &
                                "    t.contexto" & vbCrLf &
                                "FROM DodoM_telemetria_ui t" & vbCrLf &
                                ConstruirWhere(accion, usuario, asuntoFiltro) &
                                "ORDER BY t.ms_total DESC" & vbCrLf &
                                "LIMIT " & MaxFilasDetalle.ToString(CultureInfo.InvariantCulture) & ";"

            Using mCmd As New MySqlCommand(sql, Conex.conexion)
                AnadirParametrosFiltro(mCmd, desde, hastaExclusiva, accion, usuario, asuntoFiltro)
                mCmd.CommandTimeout = 120
                Using mAdapter As New MySqlDataAdapter(mCmd)
                    mAdapter.Fill(dt)
                End Using
            End Using
        Finally
            Conex.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Rellena el ComboBox de acciones con los valores distintos vistos en los
    ''' últimos 30 días, para orientar al usuario en la búsqueda. Se hace una
    ''' vez por sesión.
    ''' </summary>
    Private Sub CargarComboAcciones()
        Try
            Dim dtAcciones As New DataTable()
            Dim Conex As New Conexion(Nothing)
            Try
                ' Unlike the two main queries, a failed open here does not throw. The method just
                ' returns, _accionesCargadas stays False, and the next load tries again.
                If Not Conex.IsOpen() Then Conex.AbrirConexion(False)
                If Not Conex.IsOpen() Then Exit Sub

                ' The 30-day window is fixed relative to the server date and ignores the date
                ' pickers, so the list can contain actions with no rows in the current range.
                Dim sql As String = "SELECT DISTINCT t.accion " &
                                    "FROM DodoM_telemetria_ui t " &
                                    "WHERE t.f_crear >= DATE_SUB(CURDATE(), INTERVAL 30 DAY) " &
                                    "ORDER BY t.accion;"

                Using mCmd As New MySqlCommand(sql, Conex.conexion)
                    mCmd.CommandTimeout = 60
                    Using mAdapter As New MySqlDataAdapter(mCmd)
                        mAdapter.Fill(dtAcciones)
                    End Using
                End Using
            Finally
                Conex.CerrarConexion()
            End Try

            ' Clearing Items would wipe typed text, so the current filter is saved and restored;
            ' the leading empty item lets the user clear the action filter from the list.
            Dim textoActual As String = cboAccion.Text
            cboAccion.Items.Clear()
            cboAccion.Items.Add("")
            For Each dr As DataRow In dtAcciones.Rows
                cboAccion.Items.Add(Convert.ToString(dr("accion")))
            Next
            cboAccion.Text = textoActual

            _accionesCargadas = True
        Catch
        End Try
    End Sub

    ''' <summary>Exporta el resumen y el detalle actuales a Excel usando el helper estándar.</summary>
    Private Sub OnExportarClick(sender As Object, e As EventArgs)
        Try
            ' Export is refused only when both tables are missing or empty. If only one has rows,
            ' only that one is written.
            If (_dtResumen Is Nothing OrElse _dtResumen.Rows.Count = 0) _
               AndAlso (_dtDetalle Is Nothing OrElse _dtDetalle.Rows.Count = 0) Then
                MsgBox("No hay datos que exportar. Pulsa antes «Actualizar».",
                       MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
                Exit Sub
            End If

            Dim rutaDestino As String = "C:\Solvirel_dodom\consultas_mandos\"
            If Not Directory.Exists(rutaDestino) Then Directory.CreateDirectory(rutaDestino)

            ' One timestamp is shared by both files so the summary and detail from one click can
            ' be paired by name.
            Dim sello As String = Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture)
            Dim excel As New Formatos_Excel(CStr(_asunto), _auth_id, _id_cliente)
            Dim generados As New List(Of String)()

            If _dtResumen IsNot Nothing AndAlso _dtResumen.Rows.Count > 0 Then
                Dim rutaResumen As String = Path.Combine(rutaDestino, "telemetria_ui_resumen_" & sello & ".xlsx")
                ' Copies are passed so the helper works on tables separate from those bound to the
                ' grids.
                If excel.ExportarDataTableAExcel(_dtResumen.Copy(), rutaResumen, "Resumen", "tbl_telemetria_resumen") Then
                    generados.Add(rutaResumen)
                End If
            End If

            If _dtDetalle IsNot Nothing AndAlso _dtDetalle.Rows.Count > 0 Then
                Dim rutaDetalle As String = Path.Combine(rutaDestino, "telemetria_ui_detalle_" & sello & ".xlsx")
                If excel.ExportarDataTableAExcel(_dtDetalle.Copy(), rutaDetalle, "Detalle", "tbl_telemetria_detalle") Then
                    generados.Add(rutaDetalle)
                End If
            End If

            ' generados is empty when the helper returned False for every table it was given,
            ' which is reported as a generic failure.
            If generados.Count > 0 Then
                MsgBox("Excel generado correctamente:" & vbCrLf & String.Join(vbCrLf, generados),
                       MsgBoxStyle.Information + MsgBoxStyle.OkOnly, Me.Text)
            Else
                MsgBox("Se ha producido un error al generar el Excel.",
                       MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
            End If
        Catch ex As Exception
            MsgBox("Error exportando a Excel: " & ex.Message,
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub is needed for an event handler; CargarDatosAsync catches its own errors, so
    ''' nothing escapes here.
    ''' </summary>
    Private Async Sub OnFormShown(sender As Object, e As EventArgs)
        Await CargarDatosAsync(False)
    End Sub

    Private Async Sub OnActualizarClick(sender As Object, e As EventArgs)
        Await CargarDatosAsync(False)
    End Sub

    ''' <summary>
    ''' Al hacer doble clic sobre el resumen, fija el filtro de acción con la
    ''' fila seleccionada y refresca el detalle. No re-consulta el resumen.
    ''' </summary>
    Private Async Sub OnResumenDobleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' RowIndex is -1 for the column header row, which has no action value.
        If e.RowIndex < 0 Then Exit Sub
        ' A load in progress keeps the buttons off; the double click is ignored until it ends.
        If Not btnActualizar.Enabled Then Exit Sub
        ' A DBNull or missing value becomes an empty string and is rejected on the next line.
        Dim accion As String = Convert.ToString(If(dgvResumen.Rows(e.RowIndex).Cells("accion").Value, ""))
        If String.IsNullOrWhiteSpace(accion) Then Exit Sub
        cboAccion.Text = accion
        ' Only the detail is refreshed, so the summary keeps reflecting the previous filters while
        ' the detail now uses this action, matched as a substring.
        Await CargarDatosAsync(True)
    End Sub

    ''' <summary>
    ''' Consulta el resumen y el detalle en una tarea de fondo. Si
    ''' <paramref name="soloDetalle"/> es <c>True</c> solo refresca la rejilla de
    ''' detalle (usado tras el doble clic en el resumen para no repetir la
    ''' agregación).
    ''' </summary>
    Private Async Function CargarDatosAsync(soloDetalle As Boolean) As Task
        ' Disabling the buttons prevents a second overlapping load. The double-click handler also
        ' checks this state, and the Finally block always re-enables both buttons.
        btnActualizar.Enabled = False
        btnExportar.Enabled = False
        lblEstado.Text = "Consultando telemetría..."

        Try
            Dim valorAsunto As Integer
            ' All control values are read here on the UI thread, because the background task below
            ' must not touch controls.
            Dim desde As Date = dtpDesde.Value.Date
            ' Adding one day turns the picked end date into an exclusive bound: choosing the 10th
            ' gives f_crear < the 11th at 00:00, which includes the whole 10th.
            Dim hastaExclusiva As Date = dtpHasta.Value.Date.AddDays(1)
            Dim accion As String = cboAccion.Text.Trim()
            Dim usuario As String = txtUsuario.Text.Trim()
            Dim asuntoFiltro As Integer? = Nothing
            ' Empty or non-numeric asunto text leaves asuntoFiltro as Nothing, so the filter is
            ' silently dropped rather than reported.
            If Integer.TryParse(txtAsunto.Text.Trim(), NumberStyles.Integer,
                                CultureInfo.InvariantCulture, valorAsunto) Then
                asuntoFiltro = valorAsunto
            End If
            ' Starting from the stored summary means a detail-only load keeps the previous summary
            ' table when the fields are reassigned below.
            Dim resumen As DataTable = _dtResumen
            Dim detalle As DataTable = Nothing

            ' Both queries run one after the other inside a single background task, and the code
            ' after Await resumes on the UI thread, where the grids can be updated.
            Await Task.Run(Sub()
                               If Not soloDetalle Then
                                   resumen = ConsultarResumen(desde, hastaExclusiva, accion, usuario, asuntoFiltro)
                               End If
                               detalle = ConsultarDetalle(desde, hastaExclusiva, accion, usuario, asuntoFiltro)
                           End Sub)

            ' These assignments are reached only when both queries succeed; on an exception the
            ' previous tables and grid bindings stay as they were.
            _dtResumen = resumen
            _dtDetalle = detalle

            If Not soloDetalle Then
                dgvResumen.DataSource = _dtResumen
            End If
            dgvDetalle.DataSource = _dtDetalle

            Dim filasResumen As Integer = If(_dtResumen Is Nothing, 0, _dtResumen.Rows.Count)
            Dim filasDetalle As Integer = If(_dtDetalle Is Nothing, 0, _dtDetalle.Rows.Count)
            ' With LIMIT equal to MaxFilasDetalle, reaching that count means more matching rows
            ' may exist, so the label marks the detail as possibly truncated.
            lblEstado.Text = "Acciones en resumen: " & filasResumen.ToString(CultureInfo.InvariantCulture) &
                             "  |  Eventos en detalle: " & filasDetalle.ToString(CultureInfo.InvariantCulture) &
                             If(filasDetalle >= MaxFilasDetalle, "  (detalle truncado al máximo)", "")

            ' Runs synchronously on the UI thread after the first successful load; it repeats only
            ' if that attempt did not set the flag.
            If Not _accionesCargadas Then CargarComboAcciones()
        Catch ex As Exception
            lblEstado.Text = "Error consultando telemetría."
            MsgBox("Error consultando la telemetría UI: " & ex.Message,
                   MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, Me.Text)
        Finally
            btnActualizar.Enabled = True
            btnExportar.Enabled = True
        End Try
    End Function

End Class
