' Prepares the remesa grids for display and loads the dashboard in the background. Three
' configuration routines each pick a grid, then call shared helpers that hide, rename, date-format
' and right-align columns by data name, skipping any column the bound data lacks. Each routine
' ends by auto-sizing the widths, and the rightmost visible column fills the leftover space. The
' async loader runs the snapshot, combo and summary loads in sequence, raising its ready flags
' only as each step completes. It reports elapsed time once timing has started, even on failure.
Partial Public Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Immutable holder pairing a numeric id and a code with display text, for filling list
    ''' controls.
    ''' </summary>
    Private NotInheritable Class ComboItem
        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Texto As String
        Public ReadOnly Property Codigo As String

        Public Sub New(id As Integer, texto As String, codigo As String)
            Me.Id = id
            Me.Texto = texto
            Me.Codigo = codigo
        End Sub

        ''' <summary>
        ''' List controls with no DisplayMember show an item through ToString, so the user sees
        ''' Texto while Id and Codigo stay available on the selected item.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Texto
        End Function
    End Class
    ''' <summary>
    ''' Applies the summary layout: the internal id is hidden, headers become readable labels, both
    ''' date columns get formats, and count columns are right-aligned.
    ''' </summary>
    Private Sub ConfigurarColumnasRemesasResumen()
        Dim dgv = dgvRemesasResumen
        If dgv Is Nothing Then Exit Sub

        OcultarColumnaRemesas(dgv, "id_end_remesa")
        RenombrarColumnaRemesas(dgv, "cod_end_remesa", "Remesa")
        RenombrarColumnaRemesas(dgv, "tipo_remesa", "Tipo")
        RenombrarColumnaRemesas(dgv, "cod_end", "END")
        RenombrarColumnaRemesas(dgv, "fecha_remesa", "Fecha remesa")
        RenombrarColumnaRemesas(dgv, "laboratorio", "Laboratorio")
        RenombrarColumnaRemesas(dgv, "cuenta_uniones", "Uniones")
        RenombrarColumnaRemesas(dgv, "cuenta_requeridos", "Ensayos req.")
        RenombrarColumnaRemesas(dgv, "con_informe", "Con informe")
        RenombrarColumnaRemesas(dgv, "pend_informe", "Pend. informe")
        RenombrarColumnaRemesas(dgv, "n_tipos_end", "Nº END")
        RenombrarColumnaRemesas(dgv, "f_crear_remesa", "Creada")

        FormatearColumnaFechaRemesas(dgv, "fecha_remesa", "dd/MM/yyyy")
        FormatearColumnaFechaRemesas(dgv, "f_crear_remesa", "dd/MM/yyyy HH:mm")
        AlinearDerechaRemesas(dgv, "cuenta_uniones", "cuenta_requeridos", "con_informe", "pend_informe", "n_tipos_end")
        AutoAjustarAnchoColumnasRemesas(dgv)
    End Sub
    ''' <summary>
    ''' Detail layout is like the summary one, but without the "n_tipos_end" and "f_crear_remesa"
    ''' columns.
    ''' </summary>
    Private Sub ConfigurarColumnasRemesasDetalle()
        Dim dgv = dgvRemesasDetalle
        If dgv Is Nothing Then Exit Sub

        OcultarColumnaRemesas(dgv, "id_end_remesa")
        RenombrarColumnaRemesas(dgv, "cod_end_remesa", "Remesa")
        RenombrarColumnaRemesas(dgv, "tipo_remesa", "Tipo")
        RenombrarColumnaRemesas(dgv, "fecha_remesa", "Fecha remesa")
        RenombrarColumnaRemesas(dgv, "laboratorio", "Laboratorio")
        RenombrarColumnaRemesas(dgv, "cod_end", "END")
        RenombrarColumnaRemesas(dgv, "cuenta_uniones", "Uniones")
        RenombrarColumnaRemesas(dgv, "cuenta_requeridos", "Ensayos req.")
        RenombrarColumnaRemesas(dgv, "con_informe", "Con informe")
        RenombrarColumnaRemesas(dgv, "pend_informe", "Pend. informe")

        FormatearColumnaFechaRemesas(dgv, "fecha_remesa", "dd/MM/yyyy")
        AlinearDerechaRemesas(dgv, "cuenta_uniones", "cuenta_requeridos", "con_informe", "pend_informe")
        AutoAjustarAnchoColumnasRemesas(dgv)
    End Sub

    ''' <summary>
    ''' Targets the same detail grid as the detail layout, using the aggregated column names it
    ''' holds when bound to totals; no id column is hidden here.
    ''' </summary>
    Private Sub ConfigurarColumnasRemesasTotales()
        Dim dgv = dgvRemesasDetalle
        If dgv Is Nothing Then Exit Sub

        RenombrarColumnaRemesas(dgv, "cod_end", "END")
        RenombrarColumnaRemesas(dgv, "remesas", "Remesas")
        RenombrarColumnaRemesas(dgv, "uniones", "Uniones")
        RenombrarColumnaRemesas(dgv, "uniones_general", "Marcadas (general)")
        RenombrarColumnaRemesas(dgv, "uniones_laboratorio", "En laboratorio")
        RenombrarColumnaRemesas(dgv, "remesas_general", "Remesas general")
        RenombrarColumnaRemesas(dgv, "remesas_laboratorio", "Remesas laboratorio")
        RenombrarColumnaRemesas(dgv, "ensayos_requeridos", "Ensayos req.")
        RenombrarColumnaRemesas(dgv, "con_informe", "Con informe")
        RenombrarColumnaRemesas(dgv, "pend_informe", "Pend. informe")

        AlinearDerechaRemesas(dgv, "remesas", "uniones", "uniones_general", "uniones_laboratorio", "remesas_general", "remesas_laboratorio", "ensayos_requeridos", "con_informe", "pend_informe")
        AutoAjustarAnchoColumnasRemesas(dgv)
    End Sub

    Private Shared Sub AutoAjustarAnchoColumnasRemesas(dgv As DataGridView)
        ' Without columns or a bound source there is nothing to measure, so widths are left alone.
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 OrElse dgv.DataSource Is Nothing Then Exit Sub

        dgv.SuspendLayout()
        Try
            Dim columnaRelleno As DataGridViewColumn = Nothing
            For Each col As DataGridViewColumn In dgv.Columns
                ' Clearing each column's own mode first keeps a Fill left by an earlier call from
                ' overriding the cell-based resize below.
                col.AutoSizeMode = DataGridViewAutoSizeColumnMode.NotSet
                If Not col.Visible Then Continue For
                ' Keeps the visible column with the highest DisplayIndex, which is the rightmost
                ' one on screen; with visible indexes 0, 3 and 5 it picks 5.
                If columnaRelleno Is Nothing OrElse col.DisplayIndex > columnaRelleno.DisplayIndex Then
                    columnaRelleno = col
                End If
            Next

            dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            ' Sizes every column once to fit its header and cell contents.
            dgv.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)

            If columnaRelleno IsNot Nothing Then
                ' Raising the minimum to the measured width stops Fill from shrinking the column
                ' below its content; a minimum of 5 and a measured 120 gives 120.
                columnaRelleno.MinimumWidth = Math.Max(columnaRelleno.MinimumWidth, columnaRelleno.Width)
                columnaRelleno.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End If
        Finally
            dgv.ResumeLayout()
        End Try
    End Sub
    Private Shared Sub OcultarColumnaRemesas(dgv As DataGridView, nombre As String)
        ' These helpers look up columns by name and do nothing when the name is absent, so one
        ' routine can serve data sources with different columns.
        If dgv.Columns.Contains(nombre) Then dgv.Columns(nombre).Visible = False
    End Sub

    Private Shared Sub RenombrarColumnaRemesas(dgv As DataGridView, nombre As String, titulo As String)
        If dgv.Columns.Contains(nombre) Then dgv.Columns(nombre).HeaderText = titulo
    End Sub

    Private Shared Sub FormatearColumnaFechaRemesas(dgv As DataGridView, nombre As String, formato As String)
        If dgv.Columns.Contains(nombre) Then dgv.Columns(nombre).DefaultCellStyle.Format = formato
    End Sub

    ''' <summary>
    ''' Accepts any number of column names and right-aligns each one that exists.
    ''' </summary>
    Private Shared Sub AlinearDerechaRemesas(dgv As DataGridView, ParamArray nombres As String())
        For Each nombre In nombres
            If dgv.Columns.Contains(nombre) Then
                dgv.Columns(nombre).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            End If
        Next
    End Sub

    ''' <summary>Carga en segundo plano el snapshot y combos sin bloquear la UI.</summary>
    Private Async Function CargarDashboardEnSegundoPlanoAsync() As Task
        Dim sw As Stopwatch = Nothing
        Try
            ' Defers the work by half a second; the stopwatch starts afterwards, so the delay is
            ' not timed.
            Await Task.Delay(500)
            sw = Stopwatch.StartNew()
            lblEstado.ForeColor = Color.DimGray
            lblEstado.Text = "Preparando análisis del dashboard en segundo plano..."
            ' Steps run strictly in order, and an exception in any step skips the rest.
            Await CargarSnapshotProyectoAsync(False)
            Await CargarCombosFiltroAsync()
            ' Set only after the combos load without error.
            _combosCargados = True
            Await CargarCuadroAsync(False, False, True)
            ' Marked ready only when all three loads have finished; on an exception this flag is
            ' not set.
            _dashboardSegundoPlanoListo = True
            MostrarPanelDashboardTrasCarga()
            lblEstado.Text = "Dashboard listo (pestañas analíticas disponibles)."
        Catch ex As Exception
            lblEstado.ForeColor = Color.DarkRed
            ' Failures show the exception message in red in the status label instead of
            ' propagating.
            lblEstado.Text = "Dashboard en segundo plano: " & ex.Message
        Finally
            ' The stopwatch is null if the delay failed, so timing is recorded only when
            ' measurement actually began.
            If sw IsNot Nothing Then
                sw.Stop()
                TelemetriaUi.Registrar("dashboard.carga", CInt(sw.ElapsedMilliseconds), Nothing, Nothing, Nothing, _asunto, Nothing, Nothing)
            End If
        End Try
    End Function

End Class
