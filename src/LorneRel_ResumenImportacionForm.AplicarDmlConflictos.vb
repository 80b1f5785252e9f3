' Applies the planned import DML to the destination tables and lets the user review temporal
' conflicts between the file and the database. The apply handler first checks the master-insert
' state held by _imp. If _planes is missing, it rebuilds the analysis in the background. It then
' confirms the INSERT/UPDATE counts from _res and runs the pre-DML review once. Finally it runs
' EjecutarPlanesImportacionDml on a worker thread and records the outcome on _res. The conflict
' path detects conflicts off the UI thread, shows a dialog, writes the decisions back into _planes
' and refreshes _res, counters and view.
Imports System.Globalization

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    Private Async Sub btnFase2AplicarDml_Click(sender As Object, e As EventArgs) Handles btnFase2AplicarDml.Click
        If _imp Is Nothing Then
            Exit Sub
        End If
        ' A pending master insert blocks the write entirely, before any plan or id checks run.
        If _imp.InsertMaestrosControlIdsPendiente Then
            MostrarMensajePrimerPlano(
                "Debe revisar diferencias fichero vs BD y confirmar INSERT maestros (2/7-7/7)." & Environment.NewLine & Environment.NewLine &
                "Use el botón «Revisar diferencias fichero vs BD» o «Re-ejecutar INSERT maestros (2/7-7/7)».",
                "LorneRel — INSERT maestros pendiente",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information,
                Me)
            Exit Sub
        End If
        ' Blocks only when both hold: the last master insert did not succeed, and it was postponed
        ' until conflict review.
        If Not _imp.UltimoInsertMaestrosControlIdsOk AndAlso _imp.PosponerInsertMaestrosControlIdsHastaConflictos Then
            MostrarMensajePrimerPlano(
                "INSERT maestros (2/7-7/7) no completado. Ejecútelo antes del DML de datos (paso 3)." & Environment.NewLine & Environment.NewLine &
                "Use «Revisar diferencias fichero vs BD» o «Re-ejecutar INSERT maestros (2/7-7/7)».",
                "LorneRel — INSERT maestros obligatorio",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning,
                Me)
            Exit Sub
        End If

        ' Tras cancelar la escritura DML, el usuario pulsa «Aplicar DML» de nuevo: basta con tener análisis en
        ' memoria.
        If _planes Is Nothing Then
            ' The analysis is missing, so it is rebuilt from the active id_fichero; a value of
            ' zero or less means there is nothing to resume from.
            Dim idFichero As Long = ResolverIdFicheroActivo()
            If idFichero <= 0 Then
                MostrarMensajePrimerPlano(
                    "No hay id_fichero disponible para reanudar la fase 2. Seleccione un id_fichero_ref o ejecute fase 1.",
                    "LorneRel — fase 2",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning,
                    Me)
                Exit Sub
            End If

            ' The resolved id is stored on _imp before the background analysis starts, and the
            ' later DML call reads it back from there.
            _imp.UltimoIdFichero = idFichero
            btnFase2AplicarDml.Enabled = False
            btnFase1Cargar.Enabled = False
            UseWaitCursor = True
            pnlProgresoFase1.Visible = True
            ' Marquee style is used because the resumed analysis gives no known total to show as a
            ' percentage.
            progressFilas.Style = ProgressBarStyle.Marquee
            progressFilas.MarqueeAnimationSpeed = 30
            lblProgresoFilas.Text = "Reanudando análisis de fase 2..."
            Try
                AgregarLogFase2($"Fase 2: reanudando análisis desde id_fichero={idFichero.ToString(CultureInfo.InvariantCulture)}...")
                ' The Progress instance is created on the UI thread, so its reports are posted
                ' back to the form's context while the work runs in Task.Run.
                Dim progressUi As New Progress(Of LorneRelProgresoFilas)(AddressOf AplicarProgresoFase1Directo)
                Dim resultadoReanudacion As ResultadoFase2SegundoPlano = Await Task.Run(
                    Function()
                        Return EjecutarAnalisisFase2EnSegundoPlano(progressUi)
                    End Function)
                ' The analysis is expected to fill _planes; a reported success that still leaves
                ' it Nothing is treated as a failure.
                If resultadoReanudacion Is Nothing OrElse Not resultadoReanudacion.Ok OrElse _planes Is Nothing Then
                    MostrarMensajePrimerPlano(
                        If(resultadoReanudacion?.MensajeError, "No se pudo reanudar el análisis de fase 2."),
                        "LorneRel — fase 2",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Warning,
                        Me)
                    ' Exit Sub inside the Try still runs the Finally block, so the cursor, panel
                    ' and progress bar are always restored.
                    Exit Sub
                End If
                AgregarLogFase2($"Fase 2: análisis reanudado correctamente para id_fichero={idFichero.ToString(CultureInfo.InvariantCulture)}.")
                ActualizarVista()
            Catch ex As Exception
                AgregarLogFase2($"ERROR fase 2 (reanálisis): {ex.Message}")
                MostrarMensajePrimerPlano(
                    $"No se pudo reanudar el análisis de fase 2: {ex.Message}",
                    "LorneRel — fase 2",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error,
                    Me)
            Finally
                UseWaitCursor = False
                btnFase1Cargar.Enabled = True
                pnlProgresoFase1.Visible = False
                progressFilas.Style = ProgressBarStyle.Continuous
                progressFilas.Value = 0
                lblProgresoFilas.Text = ""
                ' The Finally block re-enables only the phase 1 button directly and leaves the
                ' apply button to ActualizarBotonesFases.
                ActualizarBotonesFases()
            End Try
        End If

        ' Returns silently without a message when there are no plans, no summary, or phase 1 did
        ' not succeed.
        If _planes Is Nothing OrElse _res Is Nothing OrElse Not _res.Fase1Ok Then
            Return
        End If

        ' Stops the same plans from being written twice in one session once a write has succeeded;
        ' a failed write can be retried.
        If _res.FaseEscrituraDmlEjecutada AndAlso _res.FaseEscrituraDmlOk Then
            MostrarMensajePrimerPlano(
                "Los cambios ya se aplicaron correctamente en esta sesión. Use la fase 1 de nuevo con otro fichero si necesita otra importación.",
                "LorneRel",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information,
                Me)
            Exit Sub
        End If

        ' The counts are read before the pre-DML review below, so the confirmation shows the
        ' figures as they were before that review. For example, 12 inserts, 3 updates and 5
        ' warnings give a prompt listing INSERT: 12, UPDATE: 3 and 5 skipped warnings.
        Dim nIns As Integer = _res.ContadorInsert
        Dim nUpd As Integer = _res.ContadorUpdate
        Dim nAv As Integer = _res.ContadorAvisos
        Dim msgConfirm As String =
            $"Se ejecutarán en la base de datos:{Environment.NewLine}" &
            $"  • INSERT: {nIns.ToString(CultureInfo.InvariantCulture)}{Environment.NewLine}" &
            $"  • UPDATE: {nUpd.ToString(CultureInfo.InvariantCulture)}{Environment.NewLine}" &
            $"No se escribirán filas marcadas como SIN_CAMBIOS ni los AVISOS ({nAv.ToString(CultureInfo.InvariantCulture)}).{Environment.NewLine}{Environment.NewLine}¿Desea continuar?"
        ' Any answer other than Yes cancels, and no UI state has been changed at that point.
        If MostrarMensajePrimerPlano(msgConfirm, "Confirmar escritura DML", MessageBoxButtons.YesNo, MessageBoxIcon.Question, Me) <> DialogResult.Yes Then
            Return
        End If

        Dim idRev As Long = ResolverIdFicheroActivo()
        ' The review runs only once per form session and only when an id can be resolved; the flag
        ' is set only after the user confirms.
        If idRev > 0 AndAlso Not _revisionPreDmlCompletada Then
            Dim preDmlOk As Boolean = LorneRel_CompaneroConflictosForm.MostrarPreDml(_imp, idRev, _planes, Me, Nothing, Nothing)
            If Not preDmlOk Then
                AgregarLogFase2("DML cancelado: diferencias fichero vs BD no confirmadas.")
                Exit Sub
            End If
            ' The review can change the plans, so the summary is rebuilt from them and _res is
            ' swapped for the new instance before the counters are refreshed.
            _imp.CompletarResumenConPlanes(_planes)
            _res = _imp.UltimoResumen
            ActualizarContadoresDmlResumenDesdePlanes(Nothing, Nothing, Nothing)
            _revisionPreDmlCompletada = True
        End If

        ' The buttons are disabled before the await, so a second click cannot start another write;
        ' the Finally below re-enables only btnFase1Cargar.
        btnFase2AplicarDml.Enabled = False
        btnFase1Cargar.Enabled = False
        UseWaitCursor = True
        pnlProgresoFase1.Visible = True
        progressFilas.Style = ProgressBarStyle.Continuous
        progressFilas.Value = 0
        Dim progressDmlUi As New Progress(Of LorneRelProgresoFilas)(AddressOf AplicarProgresoFase1Directo)
        Try
            AgregarLogFase2("Fase 2: iniciando escritura DML en tablas destino...")
            Dim idFicheroDml As Long = _imp.UltimoIdFichero
            ' Falls back to the id generated in phase 1 when _imp holds no positive id.
            If idFicheroDml <= 0 AndAlso _res IsNot Nothing Then idFicheroDml = _res.IdFicheroGenerado
            Dim okDml As Boolean = Await Task.Run(
                Function()
                    ' The log callback is passed so the worker can write progress lines to the
                    ' phase 2 log as it goes.
                    Return _imp.EjecutarPlanesImportacionDml(_planes, Nothing, progressDmlUi, AddressOf AgregarLogFase2, idFicheroDml)
                End Function)
            ' The outcome is stored on the summary rather than in locals, so the message section
            ' after the Finally reads a single source for both the success and exception paths.
            _res.FaseEscrituraDmlEjecutada = True
            _res.FaseEscrituraDmlOk = okDml
            ' When the write fails and UltimoError is Nothing, the generic text is used instead.
            _res.MensajeEscrituraDml = If(okDml, "Escritura DML completada correctamente.", If(_imp.UltimoError, "Error desconocido."))
        Catch ex As Exception
            AgregarLogFase2($"ERROR fase 2 (escritura DML): {ex.Message}")
            MostrarMensajePrimerPlano(
                $"Error al aplicar DML: {ex.Message}",
                "LorneRel — fase 2",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error,
                Me)
            ' Records the failure so the message section below reports it as an error.
            If _res IsNot Nothing Then
                _res.FaseEscrituraDmlEjecutada = True
                _res.FaseEscrituraDmlOk = False
                _res.MensajeEscrituraDml = ex.Message
            End If
        Finally
            UseWaitCursor = False
            btnFase1Cargar.Enabled = True
            pnlProgresoFase1.Visible = False
            ' Reset para no dejarlo marcado como 100% en el siguiente análisis.
            progressFilas.Value = 0
            lblProgresoFilas.Text = ""
        End Try
        ' The view is refreshed after the Finally, so it reflects the flags set in either the
        ' success or the exception branch.
        ActualizarVista()
        If _res.FaseEscrituraDmlOk Then
            AgregarLogFase2("Fase 2 escritura DML completada correctamente.")
            MostrarMensajePrimerPlano(
                _res.MensajeEscrituraDml,
                "LorneRel — fase 2",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information,
                Me)
        Else
            AgregarLogFase2($"ERROR fase 2 escritura DML: {If(_res.MensajeEscrituraDml, "Error desconocido.")}")
            MostrarMensajePrimerPlano(
                _res.MensajeEscrituraDml,
                "LorneRel — error DML",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error,
                Me)
        End If
    End Sub

    ''' <summary>
    ''' Requires both the importer and the in-memory plans, because conflict detection compares
    ''' against _planes.
    ''' </summary>
    Private Async Sub btnResolverConflictosTemporales_Click(sender As Object, e As EventArgs) Handles btnResolverConflictosTemporales.Click
        If _imp Is Nothing OrElse _planes Is Nothing Then
            MostrarMensajePrimerPlano(
                "Ejecute primero fase 1 y análisis de fase 2 para detectar conflictos.",
                "Conflictos temporales",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information,
                Me)
            Return
        End If

        ' Prefers the id generated in the summary and falls back to the importer's last id; this
        ' is the reverse of the order used by the DML path.
        Dim idFichero As Long = 0
        If _res IsNot Nothing Then idFichero = _res.IdFicheroGenerado
        If idFichero <= 0 Then idFichero = _imp.UltimoIdFichero
        If idFichero <= 0 Then
            MostrarMensajePrimerPlano(
                "No hay id_fichero para revisar conflictos temporales.",
                "Conflictos temporales",
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning,
                Me)
            Return
        End If

        Try
            ' Passes True so the user is told explicitly when no conflicts are found.
            Await RevisarYResolverConflictosTemporalesAsync(idFichero, True)
        Catch ex As Exception
            MostrarMensajePrimerPlano(
                "No se pudieron revisar los conflictos temporales: " & ex.Message,
                "Conflictos temporales",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error,
                Me)
        End Try
    End Sub

    Private Async Function RevisarYResolverConflictosTemporalesAsync(idFichero As Long, Optional mostrarSiVacio As Boolean = False) As Task
        ' Shares a guard with other importer database operations; if one is already running, this
        ' call returns without doing anything.
        If Not IntentarIniciarOperacionDbImportador("Ya hay una revisión de conciliación/conflictos en curso. Espere a que termine.") Then
            Return
        End If

        Try
            Dim dtConflictos As DataTable = Await Task.Run(
                Function()
                    Return _imp.DetectarConflictosTemporalesPorCampo(idFichero, _planes)
                End Function)

            ' Detection errors are read from UltimoError rather than from the returned table, and
            ' any non-blank text aborts before the result is stored.
            If Not String.IsNullOrWhiteSpace(_imp.UltimoError) Then
                MostrarMensajePrimerPlano(
                    _imp.UltimoError,
                    "Conflictos temporales",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Warning,
                    Me)
                Return
            End If

            ' The result is kept even when empty, so _ultimosConflictosTemporales never holds a
            ' stale list from an earlier run.
            _ultimosConflictosTemporales = dtConflictos
            If dtConflictos Is Nothing OrElse dtConflictos.Rows.Count = 0 Then
                If mostrarSiVacio Then
                    MostrarMensajePrimerPlano(
                        "No hay conflictos temporales pendientes (BD no está modificada después de la fecha del fichero en los campos evaluados).",
                        "Conflictos temporales",
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information,
                        Me)
                End If
                Return
            End If

            ' If the dialog returns False, the plans, summary and counters stay unchanged.
            If Not MostrarDialogoConflictosTemporales(dtConflictos, idFichero) Then Return

            ' The decisions are applied to _planes in the background, and the summary is then
            ' re-read from the importer so the counters match the changed plans.
            Await Task.Run(Sub() _imp.AplicarDecisionesConflictosTemporalesAPlanes(idFichero, _planes))
            _res = _imp.UltimoResumen
            ActualizarContadoresDmlResumenDesdePlanes(Nothing, Nothing, Nothing)
            ActualizarVista()
        Catch ex As Exception
            MostrarMensajePrimerPlano(
                "No se pudieron resolver conflictos temporales: " & ex.Message,
                "Conflictos temporales",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error,
                Me)
        Finally
            ' Runs on every exit, including the early Returns, so the shared guard is always
            ' released.
            FinalizarOperacionDbImportador()
        End Try
    End Function

End Class
