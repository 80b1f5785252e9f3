' Partial form code for a LorneRel import summary screen. It shows a modal dialog where each
' file-vs-database conflict is resolved by a checkbox, and it exports a DataTable as CSV. It
' redraws the summary text, the three-step status line, the DML operations grid and the enabled
' state of the phase buttons from the shared `_res`, `_imp` and `_planes` state. It keeps a
' timestamped, colour-coded phase-2 log that can be written from any thread. It also saves the
' last generated control-IDs SQL under the project's docs folder and opens that folder.
Imports System.Globalization
Imports System.IO
Imports System.Text

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form


    ''' <summary>
    ''' Edits a copy of the conflicts table in a modal dialog and returns True only when "Guardar y
    ''' aplicar" succeeds. Closing the dialog or pressing Escape returns False, and the caller's
    ''' table is left untouched either way.
    ''' </summary>
    Private Function MostrarDialogoConflictosTemporales(dtConflictos As DataTable, idFichero As Long) As Boolean
        ' `DataTable.Copy` takes both structure and rows, so the checkbox column added below and
        ' every user edit stay on the copy `dt`.
        Dim dt = dtConflictos.Copy()
        ' A table that already has `usar_valor_fichero` keeps its stored decisions, which lets a
        ' partial save be resumed. Only a newly added column is preset to True (file wins) on
        ' every row.
        If Not dt.Columns.Contains("usar_valor_fichero") Then
            dt.Columns.Add("usar_valor_fichero", GetType(Boolean))
            For Each rw As DataRow In dt.Rows
                rw("usar_valor_fichero") = True
            Next
        End If
        Using dlg As New Form()
            dlg.Text = "Resolver conflictos temporales (id_fichero=" & idFichero.ToString(CultureInfo.InvariantCulture) & ")"
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.Width = 1200
            dlg.Height = 720
            dlg.MinimumSize = New Size(960, 620)

            Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3}
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 56))
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 46))

            Dim lblAviso As New Label() With {
                .Dock = DockStyle.Fill,
                .Padding = New Padding(8, 8, 8, 0),
                .Text = "Checklist por campo: marcado = gana valor del fichero, desmarcado = gana valor de BD." & Environment.NewLine &
                        "Puedes guardar parcial y reanudar más tarde con este mismo fichero."
            }

            Dim dgvConf As New DataGridView() With {
                .Dock = DockStyle.Fill,
                .ReadOnly = False,
                .AutoGenerateColumns = False,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False,
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                .RowHeadersVisible = False,
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            }
            dgvConf.Columns.Clear()
            ' This is the only grid column not created read-only, and the loop below keeps it that
            ' way. So the checkbox is the one cell the user can change.
            dgvConf.Columns.Add(New DataGridViewCheckBoxColumn() With {.DataPropertyName = "usar_valor_fichero", .HeaderText = "Gana fichero", .Width = 90})
            dgvConf.Columns.Add(New DataGridViewTextBoxColumn() With {.DataPropertyName = "num_linea_fichero", .HeaderText = "Línea", .Width = 60, .ReadOnly = True})
            dgvConf.Columns.Add(New DataGridViewTextBoxColumn() With {.DataPropertyName = "tabla_destino", .HeaderText = "Tabla", .Width = 180, .ReadOnly = True})
            dgvConf.Columns.Add(New DataGridViewTextBoxColumn() With {.DataPropertyName = "columna_destino", .HeaderText = "Campo", .Width = 140, .ReadOnly = True})
            dgvConf.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "valor_fichero", .DataPropertyName = "valor_fichero", .HeaderText = "Valor fichero", .Width = 260, .ReadOnly = True})
            dgvConf.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "valor_bbdd", .DataPropertyName = "valor_bbdd", .HeaderText = "Valor BBDD", .Width = 260, .ReadOnly = True})
            dgvConf.Columns.Add(New DataGridViewTextBoxColumn() With {.DataPropertyName = "fecha_fichero", .HeaderText = "Fecha fichero", .Width = 120, .ReadOnly = True})
            dgvConf.Columns.Add(New DataGridViewTextBoxColumn() With {.DataPropertyName = "fecha_mod_bbdd", .HeaderText = "Fecha mod. BBDD", .Width = 130, .ReadOnly = True})

            ' The grid is bound through a DataView over `dt`. Checkbox edits and the bulk buttons
            ' therefore change the same rows that are later passed to the save.
            Dim dv As New DataView(dt)
            dgvConf.DataSource = dv
            For Each col As DataGridViewColumn In dgvConf.Columns
                If Not String.Equals(col.DataPropertyName, "usar_valor_fichero", StringComparison.OrdinalIgnoreCase) Then
                    col.ReadOnly = True
                End If
            Next
            ' Both value columns share the leftover width, because long file and database values
            ' are what the user has to compare.
            If dgvConf.Columns.Contains("valor_fichero") Then dgvConf.Columns("valor_fichero").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            If dgvConf.Columns.Contains("valor_bbdd") Then dgvConf.Columns("valor_bbdd").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            Dim pnlBtns As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(0, 8, 8, 0)}
            Dim btnGuardarParcial As New Button() With {.Text = "Guardar y aplicar", .AutoSize = True}
            ' A `Cancel` DialogResult closes the modal form without a handler. `ShowDialog` then
            ' returns `Cancel`, so the function returns False.
            Dim btnCancelar As New Button() With {.Text = "Cerrar", .AutoSize = True, .DialogResult = DialogResult.Cancel}
            Dim btnTodoFichero As New Button() With {.Text = "Marcar todo (fichero)", .AutoSize = True}
            Dim btnTodoBd As New Button() With {.Text = "Desmarcar todo (BD)", .AutoSize = True}
            ' The bulk handlers write straight to the DataRows, and the bound view shows the
            ' change at once.
            AddHandler btnTodoFichero.Click, Sub()
                                                 For Each rw As DataRow In dt.Rows
                                                     rw("usar_valor_fichero") = True
                                                 Next
                                             End Sub
            AddHandler btnTodoBd.Click, Sub()
                                            For Each rw As DataRow In dt.Rows
                                                rw("usar_valor_fichero") = False
                                            Next
                                        End Sub
            AddHandler btnGuardarParcial.Click,
                Sub()
                    ' Commits a checkbox that is still being edited. Without this, the user's last
                    ' click could be missing from `dt` when it is saved.
                    dgvConf.EndEdit()
                    ' Counts as saved when at least one row is reported saved. A return of 0 also
                    ' counts as saved if `_imp.UltimoError` is empty. Any other result keeps the
                    ' dialog open and shows a warning.
                    Dim guardado = _imp.GuardarDecisionesConflictosTemporales(idFichero, dt, _imp._auth_id) > 0 OrElse String.IsNullOrEmpty(_imp.UltimoError)
                    If guardado Then
                        dlg.DialogResult = DialogResult.OK
                        dlg.Close()
                    Else
                        MostrarMensajePrimerPlano("No se pudieron aplicar las decisiones de conflicto. Revisa el log.", "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
                    End If
                End Sub

            pnlBtns.Controls.Add(btnGuardarParcial)
            pnlBtns.Controls.Add(btnCancelar)
            pnlBtns.Controls.Add(btnTodoFichero)
            pnlBtns.Controls.Add(btnTodoBd)

            tlp.Controls.Add(lblAviso, 0, 0)
            tlp.Controls.Add(dgvConf, 0, 1)
            tlp.Controls.Add(pnlBtns, 0, 2)
            dlg.Controls.Add(tlp)
            ' Makes the Escape key act like "Cerrar".
            dlg.CancelButton = btnCancelar
            Return dlg.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Writes a header row of column names, then one line per DataRow. Fields are separated by
    ''' commas and every field is quoted. Values are formatted with InvariantCulture, DBNull becomes
    ''' an empty field, and the file is overwritten as UTF-8 with a byte-order mark.
    ''' </summary>
    Private Shared Sub GuardarDataTableComoCsv(dt As DataTable, ruta As String)
        Dim sb As New StringBuilder()
        For c As Integer = 0 To dt.Columns.Count - 1
            If c > 0 Then sb.Append(","c)
            sb.Append(EscapeCsv(dt.Columns(c).ColumnName))
        Next
        sb.AppendLine()
        For Each rw As DataRow In dt.Rows
            For c As Integer = 0 To dt.Columns.Count - 1
                If c > 0 Then sb.Append(","c)
                Dim txt As String = ""
                Dim v = rw(c)
                If v IsNot Nothing AndAlso v IsNot DBNull.Value Then txt = Convert.ToString(v, CultureInfo.InvariantCulture)
                sb.Append(EscapeCsv(txt))
            Next
            sb.AppendLine()
        Next
        File.WriteAllText(ruta, sb.ToString(), New UTF8Encoding(True))
    End Sub

    Private Shared Function EscapeCsv(valor As String) As String
        ' Nothing becomes a quoted empty field, the same output as an empty string.
        If valor Is Nothing Then Return """"""
        ' Embedded quotes are doubled before wrapping. For example, `a"b` is written as `"a""b"`.
        Dim q = valor.Replace("""", """""")
        Return """" & q & """"
    End Function

    ''' <summary>
    ''' Does nothing once the import UI is inactive. Otherwise it creates an empty summary if needed
    ''' so every later step has one. It then refreshes the text, file label, status line, grid and
    ''' buttons, in that order.
    ''' </summary>
    Private Sub ActualizarVista()
        If Not UiImportacionActiva() Then Return
        If _res Is Nothing Then _res = New LorneRelResumenImportacion()
        txtResumen.Text = ConstruirTextoResumen(_res)
        lblRutaFichero.Text = "Fichero: " & If(String.IsNullOrEmpty(_res.RutaFicheroCompleta),
                                               "(ninguno en esta sesión)",
                                               _res.RutaFicheroCompleta)
        ActualizarSemaforoImportacion()
        RefrescarGrid()
        ActualizarBotonesFases()
    End Sub

    Private Sub ActualizarSemaforoImportacion()
        If lblSemaforoImportacion Is Nothing OrElse _imp Is Nothing Then Return
        lblSemaforoImportacion.Text = ConstruirTextoSemaforoImportacion()
    End Sub

    ''' <summary>
    ''' Builds one status line from three independent sections.
    ''' </summary>
    Private Function ConstruirTextoSemaforoImportacion() As String
        If _imp Is Nothing Then Return "Semáforo importación: —"

        ' Step 1 is "—" without an active file id. It is "OK" when phase 1 succeeded or the
        ' post-phase-1 ID control passed, and "PARCIAL" otherwise. For example, id 12 with neither
        ' flag set gives "PARCIAL".
        Dim idFichero As Long = ResolverIdFicheroActivo()
        Dim seccionCasamiento As String
        If idFichero <= 0 Then
            seccionCasamiento = "—"
        ElseIf (_res IsNot Nothing AndAlso _res.Fase1Ok) OrElse _imp.UltimoControlIdsTrasFase1Ok Then
            seccionCasamiento = "OK"
        Else
            seccionCasamiento = "PARCIAL"
        End If

        Dim seccionMaestros As String
        ' Checked in priority order. A successful masters insert shows "OK" even if the pending
        ' flag is also set. "FALTA" needs both an active file and the masters insert postponed
        ' until conflicts are resolved.
        If _imp.UltimoInsertMaestrosControlIdsOk Then
            seccionMaestros = "OK"
        ElseIf _imp.InsertMaestrosControlIdsPendiente Then
            seccionMaestros = "PENDIENTE"
        ElseIf idFichero > 0 AndAlso _imp.PosponerInsertMaestrosControlIdsHastaConflictos Then
            seccionMaestros = "FALTA"
        Else
            seccionMaestros = "—"
        End If

        Dim seccionDml As String
        ' "ERROR" means the write ran but did not succeed. "LISTO" or "ANÁLISIS" apply only while
        ' plans exist and the write has not run, chosen by whether the pre-DML review was
        ' completed.
        If _res IsNot Nothing AndAlso _res.FaseEscrituraDmlOk Then
            seccionDml = "OK"
        ElseIf _res IsNot Nothing AndAlso _res.FaseEscrituraDmlEjecutada AndAlso Not _res.FaseEscrituraDmlOk Then
            seccionDml = "ERROR"
        ElseIf _planes IsNot Nothing AndAlso (_res Is Nothing OrElse Not _res.FaseEscrituraDmlEjecutada) Then
            seccionDml = If(_revisionPreDmlCompletada, "LISTO", "ANÁLISIS")
        Else
            seccionDml = "—"
        End If

        ' A typical result is `Semáforo: Paso 1 casamiento OK | Paso 2 maestros PENDIENTE | Paso 3
        ' DML ANÁLISIS`.
        Return "Semáforo: Paso 1 casamiento " & seccionCasamiento &
               " | Paso 2 maestros " & seccionMaestros &
               " | Paso 3 DML " & seccionDml
    End Function

    ''' <summary>
    ''' Callers that already hold preview counts can pass them in to skip recomputing them. Any
    ''' value left as Nothing is fetched from `_imp` using the current plans. All stored counters
    ''' are floored at 0.
    ''' </summary>
    Private Sub ActualizarContadoresDmlResumenDesdePlanes(Optional totalCandidatas As Integer? = Nothing,
                                                          Optional conteosPreview As Tuple(Of Integer, Integer) = Nothing,
                                                          Optional resumenCambios As Tuple(Of Integer, Integer, Integer) = Nothing)
        If _imp Is Nothing OrElse _res Is Nothing OrElse _planes Is Nothing Then Return

        Dim conteos = If(conteosPreview, _imp.ObtenerConteosOperacionesPreview(_planes))
        Dim cambios = If(resumenCambios, _imp.ObtenerResumenModificacionesPreview(_planes))

        ' An explicit candidate total always replaces the stored one. Otherwise the total is only
        ' filled while still ≤ 0, as raw executables plus unchanged plus warnings. For example, 40
        ' + 10 + 2 = 52.
        If totalCandidatas.HasValue Then
            _res.ContadorDmlCandidatasClasificacion = Math.Max(0, totalCandidatas.Value)
        ElseIf _res.ContadorDmlCandidatasClasificacion <= 0 Then
            _res.ContadorDmlCandidatasClasificacion = Math.Max(0, conteos.Item1 + _res.ContadorSinCambios + _res.ContadorAvisos)
        End If

        ' From the changes summary, `Item2` is used as inserts and `Item3` as updates. `Item1` is
        ' not read here.
        _res.ContadorDmlEjecutablesCrudo = Math.Max(0, conteos.Item1)
        _res.ContadorDmlEjecutablesConsolidadas = Math.Max(0, conteos.Item2)
        _res.ContadorInsert = Math.Max(0, cambios.Item2)
        _res.ContadorUpdate = Math.Max(0, cambios.Item3)
    End Sub

    Private Sub AgregarLogAvisoCeldasDescartadasUtf8Mb4(r As LorneRelResumenImportacion)
        ' The message text contains "AVISO", so `AgregarLogFase2` tags it `[WARN]` in orange.
        If r Is Nothing OrElse r.CeldasDescartadasEncodingInvalido <= 0 Then Return
        AgregarLogFase2("AVISO: " & r.CeldasDescartadasEncodingInvalido.ToString(CultureInfo.InvariantCulture) &
            " celda(s) descartada(s) por encoding no válido utf8mb4 (registradas como NULL en staging).")
    End Sub

    ''' <summary>
    ''' Blank messages are ignored. Calls from a worker thread are re-posted to the UI thread
    ''' through `BeginInvoke`, which runs this same method again there.
    ''' </summary>
    Private Sub AgregarLogFase2(msg As String)
        If String.IsNullOrWhiteSpace(msg) Then Return
        If Not UiImportacionActiva() Then Return

        If Me.InvokeRequired Then
            Try
                ' Checked again right before posting, so nothing is queued to a form already
                ' closing.
                If Not UiImportacionActiva() Then Return
                Me.BeginInvoke(New Action(Of String)(AddressOf AgregarLogFase2), msg)
            Catch ex As ObjectDisposedException
                ' El formulario ya se cerró; no agregamos log.
            End Try
            Return
        End If

        Dim ahora = DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
        Dim linea = ahora & " - " & msg.Trim()
        ' The in-memory history holds at most 500 lines, with the oldest dropped first. The
        ' history stores lines without the `[INFO]`/`[WARN]`/`[ERROR]` prefix.
        _logFase2.Add(linea)
        If _logFase2.Count > 500 Then _logFase2.RemoveAt(0)

        If txtLogImportacion Is Nothing Then Return

        Dim colorLinea = Color.FromArgb(35, 35, 35)
        ' Classification is a case-insensitive substring test, and ERROR is tested first. So
        ' "aviso: error de red" is shown as `[ERROR]` in red.
        Dim texto = msg.ToUpperInvariant()
        Dim prefijo = "[INFO]"
        If texto.Contains("ERROR") Then
            colorLinea = Color.Firebrick
            prefijo = "[ERROR]"
        ElseIf texto.Contains("AVISO") OrElse texto.Contains("WARN") Then
            colorLinea = Color.DarkOrange
            prefijo = "[WARN]"
        End If

        ' The caret is moved to the end before setting the colour, so only the appended line is
        ' coloured. The colour is reset afterwards and the box scrolls to the newest line.
        txtLogImportacion.SelectionStart = txtLogImportacion.TextLength
        txtLogImportacion.SelectionColor = colorLinea
        txtLogImportacion.AppendText(prefijo & " " & linea & Environment.NewLine)
        txtLogImportacion.SelectionColor = txtLogImportacion.ForeColor
        txtLogImportacion.SelectionStart = txtLogImportacion.TextLength
        txtLogImportacion.ScrollToCaret()
    End Sub

    Private Sub btnAbrirCarpetaSqlControlIds_Click(sender As Object, e As EventArgs) Handles btnAbrirCarpetaSqlControlIds.Click
        Try
            ' The folder is created first, so opening it never fails only because it does not
            ' exist yet. `UseShellExecute` lets the shell open a folder path. Any failure is shown
            ' to the user instead of being thrown.
            Dim carpeta = Path.Combine(ResolverDirectorioProyectoParaSalidaSql(), "docs", "sql_generadas_control_ids")
            Directory.CreateDirectory(carpeta)
            Dim psi As New ProcessStartInfo With {
                .FileName = carpeta,
                .UseShellExecute = True
            }
            Process.Start(psi)
        Catch ex As Exception
            MostrarMensajePrimerPlano("No se pudo abrir la carpeta de SQL: " & ex.Message, "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the path of the fixed-name copy, or "" when there is no SQL or writing fails.
    ''' Failures are only logged.
    ''' </summary>
    Private Function GuardarUltimaSqlControlIdsSiDisponible() As String
        If _imp Is Nothing Then Return ""
        Dim sql As String = If(_imp.UltimoSqlControlIdsGenerado, "")
        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Try
            Dim carpeta = Path.Combine(ResolverDirectorioProyectoParaSalidaSql(), "docs", "sql_generadas_control_ids")
            Directory.CreateDirectory(carpeta)
            ' The file id comes from the summary's generated id, falling back to
            ' `_imp.UltimoIdFichero` when that is ≤ 0. It can still be 0, which then appears in
            ' the file name.
            Dim idFichero As Long = 0
            If _res IsNot Nothing Then idFichero = _res.IdFicheroGenerado
            If idFichero <= 0 Then idFichero = _imp.UltimoIdFichero
            ' For example, asunto 7 and file 120 give
            ' `control_ids_asunto_7_idf_120_<yyyyMMdd_HHmmss>.sql`, so each run keeps its own
            ' file.
            Dim nombre As String = "control_ids_asunto_" & _imp._asunto.ToString(CultureInfo.InvariantCulture) &
                "_idf_" & idFichero.ToString(CultureInfo.InvariantCulture) &
                "_" & DateTime.Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".sql"
            Dim rutaCompleta = Path.Combine(carpeta, nombre)
            File.WriteAllText(rutaCompleta, sql, New UTF8Encoding(True))
            ' The same SQL is also written to `control_ids_ultimo.sql`, which each run overwrites.
            ' It always holds the latest script.
            Dim rutaAlias = Path.Combine(carpeta, "control_ids_ultimo.sql")
            File.WriteAllText(rutaAlias, sql, New UTF8Encoding(True))
            Return rutaAlias
        Catch ex As Exception
            AgregarLogFase2("No se pudo guardar SQL de control IDs: " & ex.Message)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Walks up two, three and four levels from the startup folder looking for JalnoVio.vbproj; the
    ''' first match wins. When run from bin\Debug, two levels up is the usual hit. If nothing
    ''' matches, the startup folder is used.
    ''' </summary>
    Private Shared Function ResolverDirectorioProyectoParaSalidaSql() As String
        ' The startup folder itself is tried last, so a vbproj placed directly beside the
        ' executable is also accepted before the fallback.
        Dim candidatos As String() = {
            Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..")),
            Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..")),
            Path.GetFullPath(Path.Combine(Application.StartupPath, "..", "..", "..", "..")),
            Application.StartupPath
        }

        For Each candidato In candidatos
            If String.IsNullOrWhiteSpace(candidato) Then Continue For
            If File.Exists(Path.Combine(candidato, "JalnoVio.vbproj")) Then
                Return candidato
            End If
        Next

        Return Application.StartupPath
    End Function

    ''' <summary>
    ''' Recomputes the enabled and visible state of the phase buttons from `_imp`, `_res` and
    ''' `_planes`. It does nothing without an importer.
    ''' </summary>
    Private Sub ActualizarBotonesFases()
        If _imp Is Nothing Then Return
        btnFase2AplicarDml.Visible = True
        Dim idFicheroActivo As Long = ResolverIdFicheroActivo()
        Dim hayDmlPendiente As Boolean = (_planes IsNot Nothing OrElse idFicheroActivo > 0)
        Dim dmlYaAplicadaCorrectamente As Boolean = (_res IsNot Nothing AndAlso _res.FaseEscrituraDmlEjecutada AndAlso _res.FaseEscrituraDmlOk)
        ' Apply DML needs plans or an active file, and the DML must not already be applied
        ' successfully. It is also blocked in SQL-only mode and while the masters insert is
        ' pending. When the masters insert is postponed, it must already have succeeded.
        btnFase2AplicarDml.Enabled = hayDmlPendiente AndAlso
                                     Not dmlYaAplicadaCorrectamente AndAlso
                                     Not _imp.SoloGenerarSqlControlIdsTrasFase1 AndAlso
                                     Not _imp.InsertMaestrosControlIdsPendiente AndAlso
                                     (_imp.UltimoInsertMaestrosControlIdsOk OrElse
                                      Not _imp.PosponerInsertMaestrosControlIdsHastaConflictos)
        If btnReejecutarInsertMaestros IsNot Nothing Then
            ' Re-running the masters insert is offered only in postponed mode, with an active
            ' file, outside SQL-only mode and before a successful DML write.
            btnReejecutarInsertMaestros.Enabled = idFicheroActivo > 0 AndAlso
                                                  Not dmlYaAplicadaCorrectamente AndAlso
                                                  Not _imp.SoloGenerarSqlControlIdsTrasFase1 AndAlso
                                                  _imp.PosponerInsertMaestrosControlIdsHastaConflictos
        End If
        If btnAuditoriaBdVsFichero IsNot Nothing Then
            ' The audit needs a reference id from the active import, or failing that from the
            ' client reference. The button is hidden entirely in the fast control-IDs process.
            Dim idRefVisibleAud As Long = ResolverIdFicheroImportacionActivo()
            If idRefVisibleAud <= 0 Then idRefVisibleAud = ObtenerIdFicheroRefCliente()
            btnAuditoriaBdVsFichero.Visible = Not _imp.UsarNuevoProcesoControlIdsRapido
            btnAuditoriaBdVsFichero.Enabled = Not _imp.UsarNuevoProcesoControlIdsRapido AndAlso idRefVisibleAud > 0
        End If
        If btnResolverConflictosTemporales IsNot Nothing Then
            ' Conflict resolution uses the summary's generated id or the last import id, not
            ' `ResolverIdFicheroActivo`. It also requires plans to exist.
            Dim idFichero As Long = 0
            If _res IsNot Nothing Then idFichero = _res.IdFicheroGenerado
            If idFichero <= 0 Then idFichero = _imp.UltimoIdFichero
            btnResolverConflictosTemporales.Enabled = (_planes IsNot Nothing AndAlso idFichero > 0)
        End If
        ' After a successful DML write, the companion conflicts button and both file-selection
        ' controls are locked. The selection controls are only updated when
        ' `btnCompaneroConflictos` exists.
        If btnCompaneroConflictos IsNot Nothing Then
            btnCompaneroConflictos.Enabled = idFicheroActivo > 0 AndAlso Not dmlYaAplicadaCorrectamente
            If btnSeleccionarFicheroImportacion IsNot Nothing Then
                btnSeleccionarFicheroImportacion.Enabled = Not dmlYaAplicadaCorrectamente
            End If
            If cboFicheroImportacionSesion IsNot Nothing Then
                cboFicheroImportacionSesion.Enabled = Not dmlYaAplicadaCorrectamente
            End If
        End If
    End Sub

    Private Sub ConfigurarColumnasGrid()
        ' With auto-generation off, only these eight columns are shown. Each column binds by
        ' property name to the operation objects, and the values column takes the remaining width.
        dgvOps.AutoGenerateColumns = False
        dgvOps.Columns.Clear()
        dgvOps.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colLinea", .HeaderText = "Línea", .DataPropertyName = "NumLineaFichero", .Width = 55})
        dgvOps.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colIdDes", .HeaderText = "Id desglose", .DataPropertyName = "IdDesglose", .Width = 85})
        dgvOps.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colTabla", .HeaderText = "Tabla", .DataPropertyName = "TablaDestino", .Width = 140})
        dgvOps.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colOp", .HeaderText = "Operación", .DataPropertyName = "ClaseOperacion", .Width = 95})
        dgvOps.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colClave", .HeaderText = "Col. clave", .DataPropertyName = "ColumnaClave", .Width = 90})
        dgvOps.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colValClave", .HeaderText = "Valor clave", .DataPropertyName = "ValorClaveResumido", .Width = 100})
        Dim colDet = New DataGridViewTextBoxColumn() With {.Name = "colDet", .HeaderText = "Valores (mapeados)", .DataPropertyName = "DetalleValores", .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill, .MinimumWidth = 120}
        dgvOps.Columns.Add(colDet)
        dgvOps.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "colCom", .HeaderText = "Comentario", .DataPropertyName = "Comentario", .Width = 220})
    End Sub

    Private Sub RefrescarGrid()
        ' Index 0 (the first entry) or -1 (no selection) means no filter. Any other entry keeps
        ' only operations whose `ClaseOperacion` equals the item's text exactly, case included.
        Dim etiquetaFiltro As String = If(cmbFiltro.SelectedIndex <= 0,
            Nothing,
            Convert.ToString(cmbFiltro.SelectedItem, CultureInfo.InvariantCulture))
        Dim mostrar = New List(Of LorneRelResumenOperacionDmlVista)()
        If _res IsNot Nothing AndAlso _res.OperacionesDml IsNot Nothing Then
            For Each o In _res.OperacionesDml
                If etiquetaFiltro Is Nothing OrElse String.Equals(o.ClaseOperacion, etiquetaFiltro, StringComparison.Ordinal) Then
                    mostrar.Add(o)
                End If
            Next
        End If
        ' Clearing the source first makes the grid rebind to the new list. A plain List raises no
        ' change notifications of its own.
        dgvOps.DataSource = Nothing
        dgvOps.DataSource = mostrar
    End Sub

    ''' <summary>
    ''' Builds the multi-section summary text for the file, phase 1 staging, phase 2 DML analysis
    ''' and phase 3 write. A missing summary yields a single placeholder line.
    ''' </summary>
    Private Shared Function ConstruirTextoResumen(r As LorneRelResumenImportacion) As String
        Dim sb As New System.Text.StringBuilder()
        If r Is Nothing Then Return "(Sin datos de resumen.)"
        sb.AppendLine("Este formulario unifica 2 zonas:")
        sb.AppendLine("  1) Importación LorneRel a BD (fase 1/2).")
        sb.AppendLine("  2) Control envío cliente (baseline/rechazadas/checklist, sin importar a BD).")
        sb.AppendLine("  Nota: en control cliente puedes elegir id_fichero_ref para comparar BD↔fichero y dataset de envío.")
        sb.AppendLine()
        sb.AppendLine("─── Fichero ───")
        sb.AppendLine("Nombre: " & r.NombreFichero)
        sb.AppendLine("Ruta: " & r.RutaFicheroCompleta)
        sb.AppendLine("SHA-256: " & r.HashSha256)
        sb.AppendLine("Tamaño: " & r.TamanoBytes.ToString(CultureInfo.InvariantCulture) & " bytes")
        sb.AppendLine("id_asunto (LorneRel): " & r.IdAsunto.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("Limpieza previa desglose/valores del asunto: " & If(r.LimpiarDesglosePrevio, "Sí", "No"))
        sb.AppendLine("Líneas de datos no vacías en fichero: " & r.LineasDatosNoVacias.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine()
        sb.AppendLine("─── Fase 1: carga en staging (desglose / valores CSV) ───")
        sb.AppendLine("Estado: " & If(r.Fase1Ok, "OK", "Error o incompleto"))
        If Not String.IsNullOrEmpty(r.MensajeFase1) Then
            sb.AppendLine("Mensaje: " & r.MensajeFase1)
        End If
        sb.AppendLine("id_fichero generado: " & r.IdFicheroGenerado.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("Filas insertadas en staging: " & r.FilasStagingInsertadas.ToString(CultureInfo.InvariantCulture))
        If r.CeldasDescartadasEncodingInvalido > 0 Then
            sb.AppendLine("Celdas descartadas (encoding utf8mb4 inválido → NULL): " & r.CeldasDescartadasEncodingInvalido.ToString(CultureInfo.InvariantCulture))
        End If
        If Not String.IsNullOrWhiteSpace(r.ResumenConciliacionControlIds) Then
            sb.AppendLine()
            sb.AppendLine(r.ResumenConciliacionControlIds.Trim())
        End If
        sb.AppendLine()
        AppendLineLista(sb, "Campos nuevos en catálogo LorneRel_campos_fichero_csv", r.CamposCatalogoNuevos)
        AppendLineLista(sb, "Columnas nuevas en LorneRel_desglose_fichero_csv (+ valores)", r.ColumnasNuevasDesglose)
        AppendLineLista(sb, "Columnas nuevas solo en LorneRel_desglose_valores_csv", r.ColumnasNuevasSoloTablaValores)
        sb.AppendLine()
        sb.AppendLine("─── Fase 2: análisis DML (previsto; no escrito aún hasta pulsar botón 2) ───")
        If r.OperacionesDml Is Nothing OrElse r.OperacionesDml.Count = 0 Then
            sb.AppendLine("(Sin operaciones: ejecute la fase 1 con un fichero o revise el mapeo en catálogo.)")
        Else
            ' Real changes are inserts plus updates. The rest of the candidates, floored at 0, are
            ' reported as unchanged or warnings. For example, 52 candidates with 30 inserts and 8
            ' updates gives 38 and 14.
            Dim cambiosReales As Integer = r.ContadorInsert + r.ContadorUpdate
            Dim sinCambiosOAviso As Integer = Math.Max(0, r.ContadorDmlCandidatasClasificacion - cambiosReales)
            ' The candidate and executable lines are printed only when their counters are
            ' positive. The totals lines are always printed once operations exist.
            If r.ContadorDmlCandidatasClasificacion > 0 Then
                sb.AppendLine("Candidatas revisadas (clasificación): " & r.ContadorDmlCandidatasClasificacion.ToString(CultureInfo.InvariantCulture))
            End If
            If r.ContadorDmlEjecutablesCrudo > 0 OrElse r.ContadorDmlEjecutablesConsolidadas > 0 Then
                sb.AppendLine("Ejecutables detectadas (crudo/consolidado): " & r.ContadorDmlEjecutablesCrudo.ToString(CultureInfo.InvariantCulture) & " / " & r.ContadorDmlEjecutablesConsolidadas.ToString(CultureInfo.InvariantCulture))
            End If
            sb.AppendLine("Cambios reales: " & cambiosReales.ToString(CultureInfo.InvariantCulture) &
                          "   Sin cambios o aviso: " & sinCambiosOAviso.ToString(CultureInfo.InvariantCulture))
            sb.AppendLine("INSERT: " & r.ContadorInsert.ToString(CultureInfo.InvariantCulture) &
                          "   UPDATE: " & r.ContadorUpdate.ToString(CultureInfo.InvariantCulture) &
                          "   Sin cambios: " & r.ContadorSinCambios.ToString(CultureInfo.InvariantCulture) &
                          "   Avisos / pendientes: " & r.ContadorAvisos.ToString(CultureInfo.InvariantCulture))
        End If
        sb.AppendLine()
        sb.AppendLine("─── Fase 3: escritura en tablas destino ───")
        If r.FaseEscrituraDmlEjecutada = False Then
            sb.AppendLine("(Aún no ejecutada.)")
        Else
            sb.AppendLine("Resultado: " & If(r.FaseEscrituraDmlOk, "OK", "Error"))
            If Not String.IsNullOrEmpty(r.MensajeEscrituraDml) Then
                sb.AppendLine("Detalle: " & r.MensajeEscrituraDml)
            End If
        End If
        ' Trims the trailing newline left by the last `AppendLine`.
        Return sb.ToString().TrimEnd()
    End Function
End Class
