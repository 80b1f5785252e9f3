' Builds and shows the flanged-union production report for the current asunto. One query method
' reads the non-deleted flanged unions with their specification, bolting and production dates, and
' can limit them to a half-open date window. A modal preview lets the user pick a day, week or
' month, re-run that query and filter the grid by its headers. Helpers supply the year list, map
' the Spanish weekday labels to DayOfWeek and turn a year and week number into the [start, end)
' range the preview passes to the query. The preview keeps its state in locals captured by lambdas
' and hands the confirmed table and a loaded flag back on close. A separate helper builds a SQL
' expression that parses text dates in several formats.
Imports System.Globalization
Imports System.Windows.Forms.DataVisualization.Charting


Imports System.ComponentModel
Imports System.Net.Mail
Imports Renci.SshNet
Imports System.IO
Imports MySqlConnector
Imports DocumentFormat.OpenXml.Bibliography
Imports System.Deployment.Internal

Partial Public Class Form_DodoMilenium
    Inherits Form

    'Produccion
    Private Function EjecutarConsulta_mando_datos_genericos_produccion_bridada(
        Optional fechaDesde As Date? = Nothing,
        Optional fechaHastaExclusiva As Date? = Nothing) As DataTable

        Dim dt As New DataTable()
        Dim conex As New Conexion()

        ' Opens the connection only when the helper reports it closed. The Finally closes it
        ' whether the query succeeds or throws, and with no Catch any exception reaches the
        ' caller.
        Try
            If Not conex.IsOpen() Then conex.AbrirConexion(True)

            ' A union is kept only if its isometric belongs to the current asunto and is not
            ' soft-deleted (inner join i) and it has a live flanged-characteristics row (inner
            ' join b). The other joins are LEFT, so missing spec, diameter or rating data become
            ' empty strings through IFNULL. The alias pa, used for bolt diameter and count, is not
            ' declared in this literal and must come from the spliced BridasParAprieteConsultas
            ' fragment. When either bound is NULL the WHERE applies no date filter. Otherwise a
            ' union passes if its flanging or tightening date lies in [@f_desde, @f_hasta), so
            ' unions without production dates drop out.
            Dim q As String =
"SELECT
    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area,
    i.cod_isometrico,
    IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS cod_tramo,
    u.cod_union,
    u.id_union,
    IFNULL(esp.cod_especificacion, '') AS cod_especificacion,
    IFNULL(CAST(dia.diametro_pulgadas AS CHAR), '') AS diametro,
    IFNULL(rt.rating, '') AS rating,
    IFNULL(tj.nombre_corto, '') AS tipo_junta,
    b.id_serie AS serie,
    IFNULL(CAST(dp.diametro_pulgadas AS CHAR), '') AS diametro_perno,
    IFNULL(CAST(pa.n_pernos AS CHAR), '') AS n_pernos,
    IFNULL(esp.calidad_perno, '') AS calidad_perno,
    IFNULL(cb.material_base, '') AS material_base,
    b.par_apriete,
    IFNULL(ub.cod_ubicacion, '') AS zona_trabajo,
    p.fecha_embridado,
    p.fecha_apriete,
    IFNULL(CAST(p.montador1 AS CHAR), '') AS montador_embridado,
    IFNULL(CAST(p.mont_apriete1 AS CHAR), '') AS montador_apriete1,
    IFNULL(CAST(p.mont_apriete2 AS CHAR), '') AS montador_apriete2
FROM gstpr_wm_uniones u
INNER JOIN gstpr_wm_isometricos i
        ON i.id_isometrico = u.id_isometrico
       AND i.f_eliminar IS NULL
       AND i.id_asunto = @id_asunto
LEFT JOIN gstpr_wm_tramos t
       ON t.id_tramo = u.id_tramo
      AND t.f_eliminar IS NULL
LEFT JOIN gstpr_wm_tramos t_ref
       ON t_ref.id_tramo = u.id_tramo
LEFT JOIN gstpr_wm_datos_produccion_union p
       ON p.id_union = u.id_union
      AND p.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g
       ON g.id_union = u.id_union
      AND g.f_eliminar IS NULL
INNER JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales b
       ON b.id_union = u.id_union
      AND b.f_eliminar IS NULL
" & BridasParAprieteConsultas.SqlJoinParAprieteUnion(_asunto) & "
LEFT JOIN gstpr_wm_uniones_especificacion esp
       ON esp.id_especificacion = g.cod_especificacion
LEFT JOIN gstpr_iso_diametros dia
       ON dia.id_diametro = g.diametro
LEFT JOIN gstpr_iso_rating rt
       ON rt.id_rating = g.rating
LEFT JOIN gstpr_iso_material mat
       ON mat.id_material = g.material
LEFT JOIN gstpr_calidad_material_base cb
       ON cb.id_material_base = mat.material_junta
LEFT JOIN gstpr_wm_bridas_tipos_juntas tj
       ON tj.id_tipo_junta = b.id_tipo_junta
LEFT JOIN gstpr_iso_diametros dp
       ON dp.id_diametro = pa.id_diametro_perno
LEFT JOIN gstpr_wm_ubicacion ub
       ON ub.id_ubicacion = g.zona_trabajo
LEFT JOIN DodoM_norravex_contrato_unidad cu
       ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru
       ON ru.id_unidad = cu.id_unidad
      AND ru.f_eliminar IS NULL
WHERE u.f_eliminar IS NULL
  AND (
        @f_desde IS NULL OR @f_hasta IS NULL
        OR (
              (p.fecha_embridado IS NOT NULL AND p.fecha_embridado >= @f_desde AND p.fecha_embridado < @f_hasta)
           OR (p.fecha_apriete   IS NOT NULL AND p.fecha_apriete   >= @f_desde AND p.fecha_apriete   < @f_hasta)
           )
      )
ORDER BY area, i.cod_isometrico, cod_tramo, u.cod_union;"

            Using cmd As New MySqlCommand(q, conex.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                ' A missing bound is sent as DBNull so the query's IS NULL test switches the date
                ' filter off; for example, fechaDesde set with fechaHastaExclusiva omitted still
                ' returns every date.
                If fechaDesde.HasValue Then
                    cmd.Parameters.AddWithValue("@f_desde", fechaDesde.Value)
                Else
                    cmd.Parameters.AddWithValue("@f_desde", DBNull.Value)
                End If
                If fechaHastaExclusiva.HasValue Then
                    cmd.Parameters.AddWithValue("@f_hasta", fechaHastaExclusiva.Value)
                Else
                    cmd.Parameters.AddWithValue("@f_hasta", DBNull.Value)
                End If
                ' Timeout in seconds for the whole fill, including the asunto-wide run when both
                ' bounds are null.
                cmd.CommandTimeout = 300
                Using da As New MySqlDataAdapter(cmd)
                    ' Fill creates one column per SELECT alias from the result schema, so the
                    ' table has its columns even when no rows match.
                    da.Fill(dt)
                End Using
            End Using

        Finally
            conex.CerrarConexion()
        End Try

        ' Returns the table, which may be empty, when the query succeeds; failures surface as
        ' exceptions rather than as Nothing.
        Return dt
    End Function

    ''' <summary>
    ''' Runs the modal preview and returns a copy of whichever table was last confirmed (initial
    ''' data, a period query or a reset) together with whether a period query is loaded. All state
    ''' lives in locals captured by the event lambdas, which run while ShowDialog blocks.
    ''' </summary>
    Private Function MostrarVistaPreviaConsultaProduccionConFiltros(
        titulo As String,
        datosIniciales As DataTable,
        Optional periodoInicialCargado As Boolean = False) As Tuple(Of DataTable, Boolean)

        ' Vista previa del resultado con grid autosize, filtros de cabecera y consulta por rango.
        Dim datosGridPreviewActual As DataTable = Nothing
        ' A Nothing input is replaced by an empty table so the grid and the reset button always
        ' have a table to bind.
        Dim datosBase As DataTable = If(datosIniciales, New DataTable())
        ' Starts as the base data; Ejecutar replaces it with period results and Reset puts the
        ' base back.
        Dim datosConfirmadosPreview As DataTable = datosBase
        Dim periodoConsultaCargado As Boolean = False
        ' Used only for the optional in-memory tightening-date filter in the Ejecutar handler.
        Dim fun As New Funciones(CStr(_asunto), _auth_id, _id_cliente)

        Using frmPreview As New Form()
            frmPreview.Text = titulo
            frmPreview.StartPosition = FormStartPosition.CenterParent
            frmPreview.WindowState = FormWindowState.Maximized

            Dim layoutPreview As New TableLayoutPanel()
            layoutPreview.Dock = DockStyle.Fill
            layoutPreview.ColumnCount = 1
            layoutPreview.RowCount = 2
            layoutPreview.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            layoutPreview.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layoutPreview.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim panelFiltros As New FlowLayoutPanel()
            panelFiltros.Dock = DockStyle.Fill
            panelFiltros.AutoSize = True
            panelFiltros.WrapContents = True
            panelFiltros.Padding = New Padding(8, 6, 8, 6)

            Dim lblEstadoPeriodo As New Label()
            lblEstadoPeriodo.AutoSize = True
            lblEstadoPeriodo.Font = New Font("Tahoma", 9.0!, FontStyle.Bold)
            lblEstadoPeriodo.Margin = New Padding(0, 8, 12, 0)

            Dim lblFiltro As New Label()
            lblFiltro.Text = "Filtro:"
            lblFiltro.AutoSize = True
            lblFiltro.Margin = New Padding(0, 10, 4, 0)
            Dim cmbPeriodoTipo As New ComboBox()
            cmbPeriodoTipo.DropDownStyle = ComboBoxStyle.DropDownList
            cmbPeriodoTipo.Width = 90
            cmbPeriodoTipo.Items.AddRange(New Object() {"Dia", "Semana", "Mes"})
            ' Index 2 is Mes, so the window opens in month mode. The handlers below test the
            ' indexes 0, 1 and 2, not the item text.
            cmbPeriodoTipo.SelectedIndex = 2

            Dim dtpPeriodoDia As New DateTimePicker()
            dtpPeriodoDia.Format = DateTimePickerFormat.[Short]
            dtpPeriodoDia.Width = 105

            Dim cmbPeriodoNumeroSemana As New ComboBox()
            cmbPeriodoNumeroSemana.DropDownStyle = ComboBoxStyle.DropDownList
            cmbPeriodoNumeroSemana.Width = 70
            ' Week numbers run to 53. ObtenerRangoSemanaPersonalizada simply counts 7-day blocks,
            ' so a high week number can fall into the next year.
            For numeroSemana As Integer = 1 To 53
                cmbPeriodoNumeroSemana.Items.Add(numeroSemana.ToString(CultureInfo.InvariantCulture))
            Next
            cmbPeriodoNumeroSemana.SelectedIndex = 0

            Dim cmbPeriodoAnio As New ComboBox()
            cmbPeriodoAnio.DropDownStyle = ComboBoxStyle.DropDownList
            cmbPeriodoAnio.Width = 85

            Dim cmbPeriodoMes As New ComboBox()
            cmbPeriodoMes.DropDownStyle = ComboBoxStyle.DropDownList
            cmbPeriodoMes.Width = 130
            For mes As Integer = 1 To 12
                ' Month names come from the es-ES culture, and the year 2000 only anchors the date
                ' being formatted. The handlers read SelectedIndex + 1, not Id.
                cmbPeriodoMes.Items.Add(New With {
                    .Id = mes,
                    .Texto = New DateTime(2000, mes, 1).ToString("MMMM", CultureInfo.GetCultureInfo("es-ES"))})
            Next
            cmbPeriodoMes.DisplayMember = "Texto"
            cmbPeriodoMes.ValueMember = "Id"
            ' Preselects the current month; January is index 0.
            cmbPeriodoMes.SelectedIndex = DateTime.Today.Month - 1

            Dim cmbPeriodoInicioSemana As New ComboBox()
            cmbPeriodoInicioSemana.DropDownStyle = ComboBoxStyle.DropDownList
            cmbPeriodoInicioSemana.Width = 115
            ' These labels must match the Case strings in ConvertirInicioSemanaDia exactly,
            ' accents included, or the week falls back to starting on Monday.
            cmbPeriodoInicioSemana.Items.AddRange(New Object() {
                "Lunes",
                "Martes",
                "Miércoles",
                "Jueves",
                "Viernes",
                "Sábado",
                "Domingo"})
            cmbPeriodoInicioSemana.SelectedIndex = 0

            Dim chkSoloFechaSoldado As New CheckBox()
            chkSoloFechaSoldado.Name = "chk_solo_fecha_soldado"
            chkSoloFechaSoldado.Text = "Solo fecha soldado"
            chkSoloFechaSoldado.AutoSize = True
            chkSoloFechaSoldado.Margin = New Padding(8, 10, 8, 0)
            ' The loaded state starts as the caller reports it.
            periodoConsultaCargado = periodoInicialCargado

            Dim btnConsultar As New Button()
            btnConsultar.Text = "Ejecutar"
            btnConsultar.AutoSize = True
            Dim btnResetProyecto As New Button()
            btnResetProyecto.Text = "Reset proyecto"
            btnResetProyecto.AutoSize = True
            btnResetProyecto.Margin = New Padding(8, 6, 0, 0)

            Dim lblNotaFiltros As New Label()
            lblNotaFiltros.Text = "Filtros en cabeceras del grid · al cerrar (X) se preguntará si exportar Excel"
            lblNotaFiltros.AutoSize = True
            lblNotaFiltros.Margin = New Padding(12, 10, 0, 0)
            lblNotaFiltros.Font = New Font("Tahoma", 8.0!, FontStyle.Italic)

            ' Eight years: five back, the current one and two ahead.
            Dim rangoAnios As Tuple(Of Integer, Integer) = ObtenerRangoAniosParaConsultaProduccion()
            For anio As Integer = rangoAnios.Item1 To rangoAnios.Item2
                cmbPeriodoAnio.Items.Add(anio.ToString(CultureInfo.InvariantCulture))
            Next
            Dim anioActual As String = DateTime.Today.Year.ToString(CultureInfo.InvariantCulture)
            ' The current year falls inside the range built above. The fallback still keeps some
            ' year selected for the week and month paths, which read CInt(SelectedItem).
            If cmbPeriodoAnio.Items.Contains(anioActual) Then
                cmbPeriodoAnio.SelectedItem = anioActual
            ElseIf cmbPeriodoAnio.Items.Count > 0 Then
                cmbPeriodoAnio.SelectedIndex = 0
            End If

            Dim bsPreview As New BindingSource()
            ' Reentrancy guard for actualizarEstadoPeriodo.
            Dim actualizandoEstadoPeriodo As Boolean = False
            ' Label of the last loaded period. Nothing means the next status update takes it from
            ' the current selectors.
            Dim etiquetaPeriodoCargado As String = Nothing
            Dim dgvPreview As New DataGridView()
            dgvPreview.Name = "dgv_preview_consulta_produccion"
            dgvPreview.Dock = DockStyle.Fill
            dgvPreview.ReadOnly = True
            dgvPreview.AllowUserToAddRows = False
            dgvPreview.AllowUserToDeleteRows = False
            ' Configures the grid before any data is bound to it.
            PrepararGridPreviewMando(dgvPreview)

            Dim actualizarDatosGridPreviewActual As Action =
                Sub()
                    ' Al aplicar filtros en cabecera, el resultado actual son las filas visibles del grid.
                    Dim vista As DataView = TryCast(bsPreview.List, DataView)
                    ' ToTable copies only the rows the view currently exposes, so after a header
                    ' filter this snapshot is what the close prompt exports.
                    If vista IsNot Nothing Then datosGridPreviewActual = vista.ToTable()
                End Sub
            AddHandler frmPreview.FormClosing,
            Sub(sender, e)
                ' Solo pregunta si hay consulta y se cerró con la X.
                Dim frm As Form = DirectCast(sender, Form)
                ' No prompt appears when the form closes for another reason, or when no period was
                ' ever loaded, even if initial data is shown.
                If e.CloseReason = CloseReason.UserClosing AndAlso periodoConsultaCargado AndAlso (datosConfirmadosPreview IsNot Nothing) Then
                    If MessageBox.Show(frm, "¿Desea exportar este resultado actual a Excel antes de salir?", frm.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                        ' Prefers the grid's filtered snapshot and falls back to the whole
                        ' confirmed table.
                        Dim datosExportar As DataTable = If(datosGridPreviewActual, datosConfirmadosPreview)
                        If datosExportar Is Nothing OrElse datosExportar.Rows.Count = 0 Then
                            MessageBox.Show(frm, "No hay resultados para exportar.", frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Else
                            ExportarResultadoProduccion(datosExportar, "Resultado_Consultas_Campo_Produccion")
                        End If
                    End If
                End If
            End Sub

            Dim actualizarLayoutPreview As Action =
                Sub()
                    ' Ajusta el ancho de las columnas al contenido del grid.
                    If dgvPreview.Columns.Count = 0 Then Return
                    ' AllCells measures every row, so the cost grows with the result size; it runs
                    ' after each bind and each explicit refresh.
                    dgvPreview.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
                End Sub

            Dim actualizarVistaFiltrada As Action =
                Sub()
                    Dim dtFiltrado As DataTable = datosConfirmadosPreview
                    ' The snapshot is first reset to the full table. Binding then raises
                    ' ListChanged, which replaces it with the view's rows.
                    datosGridPreviewActual = dtFiltrado
                    ' The BindingSource is attached to the grid only once; later calls just swap
                    ' its DataSource.
                    If dgvPreview.DataSource Is Nothing Then dgvPreview.DataSource = bsPreview
                    bsPreview.DataSource = dtFiltrado
                    actualizarLayoutPreview()
                End Sub

            AddHandler dgvPreview.DataBindingComplete,
                Sub(sender, e)
                    actualizarLayoutPreview()
                End Sub
            ' Any list change, such as a sort or a header filter, refreshes the export snapshot.
            AddHandler bsPreview.ListChanged,
                Sub(sender, e)
                    actualizarDatosGridPreviewActual()
                End Sub

            Dim actualizarEstadoPeriodo As Action =
                Sub()
                    ' Changing Visible or the selectors can raise further events. The flag stops
                    ' nested runs, and the Finally releases it even on error.
                    If actualizandoEstadoPeriodo Then Return

                    actualizandoEstadoPeriodo = True
                    Try
                        ' SelectedIndex 0 is Dia and 1 is Semana; anything else is Mes. The year
                        ' selector shows for both week and month.
                        Dim usarDia As Boolean = CInt(cmbPeriodoTipo.SelectedIndex) = 0
                        Dim usarSemana As Boolean = CInt(cmbPeriodoTipo.SelectedIndex) = 1

                        dtpPeriodoDia.Visible = usarDia
                        cmbPeriodoNumeroSemana.Visible = usarSemana
                        cmbPeriodoInicioSemana.Visible = usarSemana
                        cmbPeriodoAnio.Visible = Not usarDia
                        cmbPeriodoMes.Visible = CInt(cmbPeriodoTipo.SelectedIndex) = 2

                        Dim periodoEtiqueta As String

                        If usarDia Then
                            periodoEtiqueta = "Día " & CDate(dtpPeriodoDia.Value).ToString("dd/MM/yyyy")
                        ElseIf usarSemana Then
                            Dim rangoSemana = ObtenerRangoSemanaPersonalizada(
                                    CInt(cmbPeriodoAnio.SelectedItem),
                                    CInt(cmbPeriodoNumeroSemana.SelectedItem),
                                    ConvertirInicioSemanaDia(cmbPeriodoInicioSemana.SelectedItem)
                                )
                            ' The range end is exclusive, so the label shows the day before it as
                            ' the last day: a week running from one Monday to the next displays
                            ' Monday to Sunday.
                            Dim finSemana As DateTime = rangoSemana.Item2.AddDays(-1)
                            periodoEtiqueta = "Semana " & CInt(cmbPeriodoNumeroSemana.SelectedItem).ToString(CultureInfo.InvariantCulture) &
                                          " · " &
                                          rangoSemana.Item1.ToString("dd/MM/yyyy") & " - " & finSemana.ToString("dd/MM/yyyy")
                        Else
                            Dim mes As Integer = cmbPeriodoMes.SelectedIndex + 1
                            ' Only the month is named here; the selected year is not part of the
                            ' label.
                            periodoEtiqueta = "Mes " & New DateTime(2000, mes, 1).ToString("MMMM", CultureInfo.GetCultureInfo("es-ES"))
                        End If

                        ' A loaded period's label is captured once, so later type changes alter
                        ' the selectors but not the label until Ejecutar clears it. Only type
                        ' changes call this update, so editing the day, week, year or month alone
                        ' leaves the label as it was.
                        If periodoConsultaCargado AndAlso etiquetaPeriodoCargado Is Nothing Then etiquetaPeriodoCargado = periodoEtiqueta
                        lblEstadoPeriodo.Text = If(periodoConsultaCargado, "Periodo: " & etiquetaPeriodoCargado, "Periodo: Completo")

                    Finally
                        actualizandoEstadoPeriodo = False
                    End Try
                End Sub

            AddHandler cmbPeriodoTipo.SelectedIndexChanged, Sub() actualizarEstadoPeriodo()
            ' Runs once now so visibility and label match the initial Mes selection before the
            ' form shows.
            actualizarEstadoPeriodo()

            AddHandler btnConsultar.Click,
                Sub(sender, e)
                    Dim rangoConsultaPeriodo As Tuple(Of Date, Date)
                    ' Each branch builds a half-open range that matches the query's >= and <
                    ' tests. Day mode gives [day, next day), and month index 1 gives [1 February,
                    ' 1 March) of the selected year.
                    Select Case cmbPeriodoTipo.SelectedIndex
                        Case 0
                            rangoConsultaPeriodo = Tuple.Create(dtpPeriodoDia.Value.Date, dtpPeriodoDia.Value.Date.AddDays(1))
                        Case 1
                            rangoConsultaPeriodo = ObtenerRangoSemanaPersonalizada(
                                CInt(cmbPeriodoAnio.SelectedItem),
                                CInt(cmbPeriodoNumeroSemana.SelectedItem),
                                ConvertirInicioSemanaDia(cmbPeriodoInicioSemana.SelectedItem))
                        Case Else
                            Dim inicioMes As New DateTime(CInt(cmbPeriodoAnio.SelectedItem), cmbPeriodoMes.SelectedIndex + 1, 1)
                            rangoConsultaPeriodo = Tuple.Create(inicioMes, inicioMes.AddMonths(1))
                    End Select

                    Dim dtConsultaPeriodo As DataTable = EjecutarConsulta_mando_datos_genericos_produccion_bridada(
                        rangoConsultaPeriodo.Item1,
                        rangoConsultaPeriodo.Item2)

                    If dtConsultaPeriodo Is Nothing Then Return

                    Dim datosFiltradosPorRango As DataTable = dtConsultaPeriodo
                    ' The SQL accepts a union if either date is in range. This narrows the rows to
                    ' those whose fecha_apriete lies in the same range, using parameter names that
                    ' match the filter expression.
                    If chkSoloFechaSoldado.Checked Then
                        Dim parametros As New Dictionary(Of String, Object) From {
                                {"@f_desde", rangoConsultaPeriodo.Item1},
                                {"@f_hasta", rangoConsultaPeriodo.Item2}
                            }

                        datosFiltradosPorRango = fun.FiltrarDataTableGestionPoab(
                                dtConsultaPeriodo,
                                "fecha_apriete >= @f_desde AND fecha_apriete < @f_hasta",
                                parametros,
                                False)
                    End If

                    ' The loaded flag and cleared label must be set before actualizarEstadoPeriodo
                    ' so it records the current selection as the loaded period; the grid is
                    ' rebound afterwards.
                    datosConfirmadosPreview = datosFiltradosPorRango
                    periodoConsultaCargado = True
                    etiquetaPeriodoCargado = Nothing
                    actualizarEstadoPeriodo()
                    actualizarVistaFiltrada()
                End Sub

            AddHandler btnResetProyecto.Click,
                Sub(sender, e)
                    ' Restores the data passed in (or its empty replacement) and marks no period
                    ' loaded, so the label reads Completo and closing with X no longer offers the
                    ' export.
                    datosConfirmadosPreview = datosBase
                    periodoConsultaCargado = False
                    actualizarEstadoPeriodo()
                    actualizarVistaFiltrada()
                    Dim frm As Form = DirectCast(sender, Control).FindForm()
                    MessageBox.Show(frm, "Proyecto reseteado, puede editar y filtrar a gusto la consulta general del proyecto.", frm.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End Sub

            ' Binds the base data once before the controls are added and the dialog is shown.
            actualizarVistaFiltrada()

            ' Controls flow left to right in this order and wrap when the window is narrow.
            panelFiltros.Controls.Add(lblEstadoPeriodo)
            panelFiltros.Controls.Add(lblFiltro)
            panelFiltros.Controls.Add(cmbPeriodoTipo)
            panelFiltros.Controls.Add(dtpPeriodoDia)
            panelFiltros.Controls.Add(cmbPeriodoNumeroSemana)
            panelFiltros.Controls.Add(cmbPeriodoAnio)
            panelFiltros.Controls.Add(cmbPeriodoMes)
            panelFiltros.Controls.Add(cmbPeriodoInicioSemana)
            panelFiltros.Controls.Add(chkSoloFechaSoldado)
            panelFiltros.Controls.Add(btnConsultar)
            panelFiltros.Controls.Add(btnResetProyecto)
            panelFiltros.Controls.Add(lblNotaFiltros)

            layoutPreview.Controls.Add(panelFiltros, 0, 0)
            layoutPreview.Controls.Add(dgvPreview, 0, 1)
            frmPreview.Controls.Add(layoutPreview)
            ' Blocks until the user closes the window while the handlers above do the work; Using
            ' then disposes the form and its controls.
            frmPreview.ShowDialog(Me)
        End Using

        ' Copy gives the caller a table separate from the disposed grid's binding. The flag tells
        ' whether that table is a period result or the base data.
        Return Tuple.Create(If(datosConfirmadosPreview Is Nothing, New DataTable(), datosConfirmadosPreview.Copy()), periodoConsultaCargado)
    End Function
    ''' <summary>
    ''' Fills the year selector: for current year Y it yields Y-5 through Y+2 inclusive.
    ''' </summary>
    Private Function ObtenerRangoAniosParaConsultaProduccion() As Tuple(Of Integer, Integer)
        ' Devuelve un rango de años estable para los selectores de periodo por año.
        Dim anioActual As Integer = DateTime.Today.Year
        Return Tuple.Create(anioActual - 5, anioActual + 2)
    End Function

    ''' <summary>
    ''' Both Nothing and unrecognised text map to Monday, the same as the first selector item.
    ''' </summary>
    Private Shared Function ConvertirInicioSemanaDia(selectedItem As Object) As DayOfWeek
        ' Traduce la etiqueta elegida en el selector al valor nativo de semana usado en la consulta.
        Dim inicioSemanaTexto As String = If(selectedItem Is Nothing, "Lunes", Convert.ToString(selectedItem, CultureInfo.InvariantCulture))

        Select Case inicioSemanaTexto
            Case "Lunes"
                Return DayOfWeek.Monday
            Case "Martes"
                Return DayOfWeek.Tuesday
            Case "Miércoles"
                Return DayOfWeek.Wednesday
            Case "Jueves"
                Return DayOfWeek.Thursday
            Case "Viernes"
                Return DayOfWeek.Friday
            Case "Sábado"
                Return DayOfWeek.Saturday
            Case "Domingo"
                Return DayOfWeek.Sunday
            Case Else
                Return DayOfWeek.Monday
        End Select
    End Function

    Private Shared Function ObtenerRangoSemanaPersonalizada(
        anio As Integer,
        numeroSemana As Integer,
        inicioSemana As DayOfWeek) As Tuple(Of Date, Date)

        ' Calcula el rango [desde, hasta) de una semana personalizada usando el año y el número de semana seleccionados.
        Dim primerDiaAnio As DateTime = New DateTime(anio, 1, 1)
        ' Offset is the number of days 1 January lies after the most recent chosen week start. For
        ' example, 1 January on a Wednesday (3) with weeks starting Monday (1) gives (7 + 3 - 1)
        ' Mod 7 = 2, so week 1 starts two days before 1 January. The added 7 keeps the result
        ' non-negative.
        Dim desplazamiento As Integer = (7 + CInt(primerDiaAnio.DayOfWeek) - CInt(inicioSemana)) Mod 7
        Dim inicioPrimeraSemana As DateTime = primerDiaAnio.AddDays(-desplazamiento)

        ' Week numbers below 1 count as week 1, and week n starts (n - 1) * 7 days after week 1,
        ' so week 3 starts 14 days after it. There is no upper bound.
        Dim desde As DateTime = inicioPrimeraSemana.AddDays((Math.Max(1, numeroSemana) - 1) * 7)
        Dim hastaExclusiva As DateTime = desde.AddDays(7)

        Return Tuple.Create(desde, hastaExclusiva)
    End Function

    ''' <summary>
    ''' Returns a SQL fragment, not a value: a DATE() expression over column campoCsv of the table
    ''' aliased o, which the calling query must provide.
    ''' </summary>
    Private Shared Function ExprParsearFechaWdumpSql(campoCsv As String) As String
        ' Convierte el texto de una columna de fechas en varios formatos en DATE() o NULL para poder filtrar.
        Dim f As String = "`" & If(campoCsv, "").Replace("`", "``") & "`"
        ' COALESCE takes the first CASE whose pattern matches, in this order: yyyy-mm-dd hh:mm:ss,
        ' yyyy-mm-dd, dd/mm/yyyy, dd-mm-yyyy and dd-Mon-yyyy. For the last form, characters 8-11
        ' give the year, 4-6 the English month abbreviation mapped to 01-12 and 1-2 the day,
        ' rebuilt as yyyy-mm-dd. An unknown abbreviation, a text matching no pattern or an
        ' unparsable match yields NULL. DATE() drops any time part.
        Return "DATE(COALESCE(" &
            "CASE WHEN o." & f & " REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2} [0-9]{2}:[0-9]{2}:[0-9]{2}$' " &
            "THEN STR_TO_DATE(o." & f & ", '%Y-%m-%d %H:%i:%s') END," &
            "CASE WHEN o." & f & " REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}$' " &
            "THEN STR_TO_DATE(o." & f & ", '%Y-%m-%d') END," &
            "CASE WHEN o." & f & " REGEXP '^[0-9]{2}/[0-9]{2}/[0-9]{4}$' " &
            "THEN STR_TO_DATE(o." & f & ", '%d/%m/%Y') END," &
            "CASE WHEN o." & f & " REGEXP '^[0-9]{2}-[0-9]{2}-[0-9]{4}$' " &
            "THEN STR_TO_DATE(o." & f & ", '%d-%m-%Y') END," &
            "CASE WHEN o." & f & " REGEXP '^[0-9]{2}-[A-Za-z]{3}-[0-9]{4}$' " &
            "THEN STR_TO_DATE(" &
            "CONCAT(SUBSTRING(o." & f & ", 8, 4), '-'," &
            "CASE UPPER(SUBSTRING(o." & f & ", 4, 3))" &
            " WHEN 'JAN' THEN '01' WHEN 'FEB' THEN '02' WHEN 'MAR' THEN '03'" &
            " WHEN 'APR' THEN '04' WHEN 'MAY' THEN '05' WHEN 'JUN' THEN '06'" &
            " WHEN 'JUL' THEN '07' WHEN 'AUG' THEN '08' WHEN 'SEP' THEN '09'" &
            " WHEN 'OCT' THEN '10' WHEN 'NOV' THEN '11' WHEN 'DEC' THEN '12'" &
            "END, '-', SUBSTRING(o." & f & ", 1, 2)), '%Y-%m-%d') END))"
    End Function


End Class
