' Loads a client TXT/CSV file through the importer held in `_imp` and shows control-ID
' reconciliation for an imported file. Both handlers run the database work on a background task
' and return to the UI thread to report results. They share state with the rest of the form:
' `_imp`, the summary `_res`, the DML plans `_planes`, `_ultimoPreflight` and the re-entry flag
' `_fase1EnEjecucion`. The phase-1 handler goes through staging, master conflicts, then either the
' control-IDs-only path or preflight check, DML analysis, conflict review, temporal conflicts and
' the preflight dialog. Each stage can stop the sequence.
Imports System.Globalization

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    ''' <summary>
    ''' Reconciliation is fetched for one file id and then shown in a dialog; the dialog opens even
    ''' when loading reported an error.
    ''' </summary>
    Private Async Sub btnVerConciliacionControlIds_Click(sender As Object, e As EventArgs) Handles btnVerConciliacionControlIds.Click
        If _imp Is Nothing Then Return

        ' The target id comes from the last summary's generated file id, falling back to the
        ' importer's last file id. For example, with `IdFicheroGenerado` = 0 and `UltimoIdFichero`
        ' = 42, the target becomes 42.
        Dim idFicheroObjetivo As Long = 0
        If _res IsNot Nothing AndAlso _res.IdFicheroGenerado > 0 Then
            idFicheroObjetivo = _res.IdFicheroGenerado
        End If
        If idFicheroObjetivo <= 0 Then
            idFicheroObjetivo = _imp.UltimoIdFichero
        End If
        If idFicheroObjetivo <= 0 Then
            Me.MostrarMensajePrimerPlano("No hay id_fichero disponible para mostrar conciliación.", "Control IDs", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            Return
        End If

        ' When the guard refuses, nothing has been disabled yet, so the handler can return
        ' directly. Once it succeeds, the Finally below must release it with
        ' `FinalizarOperacionDbImportador`, including on the early Return after a warning.
        If Not IntentarIniciarOperacionDbImportador("Ya hay una operación de conciliación/conflictos en curso. Espere a que termine.") Then
            Return
        End If

        Dim conciliacion As DataTable = Nothing
        Dim infoConflictos As LorneRelResumenConflictosControlIds = Nothing
        btnVerConciliacionControlIds.Enabled = False
        Try
            ' Both queries run off the UI thread and write into the captured locals, which are
            ' read only after the Await.
            Await System.Threading.Tasks.Task.Run(Sub()
                                                      conciliacion = _imp.ObtenerConciliacionControlIds(idFicheroObjetivo)
                                                      infoConflictos = _imp.ObtenerUltimoResumenConflictosControlIds(idFicheroObjetivo)
                                                  End Sub)
            ' The importer signals failure through `UltimoError` rather than by throwing, so the
            ' text is checked after the task completes.
            If Not String.IsNullOrWhiteSpace(_imp.UltimoError) Then
                Me.MostrarMensajePrimerPlano(_imp.UltimoError, "Control IDs", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
                Return
            End If
        Catch ex As Exception
            Me.MostrarMensajePrimerPlano("No se pudo cargar la conciliación: " & ex.Message, "Control IDs", MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
        Finally
            btnVerConciliacionControlIds.Enabled = True
            FinalizarOperacionDbImportador()
        End Try

        ' Passes Nothing as the detail when no conflict summary was returned.
        MostrarDialogoConciliacionControlIds(conciliacion, infoConflictos?.Detalle, idFicheroObjetivo)
    End Sub

    Private Async Sub btnFase1Cargar_Click(sender As Object, e As EventArgs) Handles btnFase1Cargar.Click
        ' An Async Sub returns to the message loop at its first Await, so this flag is what stops
        ' a second click from starting a parallel import.
        If _imp Is Nothing OrElse _fase1EnEjecucion Then Exit Sub

        ' Applied before the dialog so its title shows the file type currently selected in the UI.
        AplicarTipoFicheroImportacionDesdeUi()

        Using dlg As New OpenFileDialog()
            dlg.Title = "Fichero cliente TXT/CSV — tipo activo: " & _imp.CodTipoFicheroImportacion & " (separador , o ;)"
            dlg.Filter = "Texto o CSV (*.txt;*.csv)|*.txt;*.csv|Todos los archivos|*.*"
            dlg.CheckFileExists = True

            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Dim rutaFichero = dlg.FileName
            If Not ConfirmarTipoFicheroAntesFase1TxtCsv(rutaFichero) Then Exit Sub

            ' The log and buttons are reset before the Try; `RestaurarUiTrasFase1` in the Finally
            ' re-enables the UI on every exit path inside the Try.
            _logFase2.Clear()
            _ultimaEtapaProgresoLog = ""
            If txtLogImportacion IsNot Nothing Then txtLogImportacion.Clear()
            btnFase1Cargar.Enabled = False
            btnFase2AplicarDml.Enabled = False
            _fase1EnEjecucion = True
            Me.Cursor = Cursors.AppStarting
            AgregarLogFase2("Inicio importación: " & rutaFichero)

            Try
                _planes = Nothing
                _revisionPreDmlCompletada = False
                ' Either checkbox turns on control-IDs-only mode, and each is null-checked. The
                ' importer reads the flag during phase 1.
                Dim soloControlIds As Boolean = (chkSoloGenerarSqlControlIds IsNot Nothing AndAlso chkSoloGenerarSqlControlIds.Checked) _
                                                OrElse (chkSoloGenerarSqlControlIdsRuntime IsNot Nothing AndAlso chkSoloGenerarSqlControlIdsRuntime.Checked)
                _imp.SoloGenerarSqlControlIdsTrasFase1 = soloControlIds

                ' `Progress(Of T)` captures the UI synchronization context here, so background
                ' reports reach `AplicarProgresoFase1Directo` on the UI thread.
                Dim progreso As New Progress(Of LorneRelProgresoFilas)(AddressOf AplicarProgresoFase1Directo)
                pnlProgresoFase1.Visible = True
                progressFilas.Style = ProgressBarStyle.Continuous
                progressFilas.Value = 0
                lblProgresoFilas.Text = "Iniciando importación en segundo plano..."

                Dim res1 = Await System.Threading.Tasks.Task.Run(Function() As ResultadoFase1SegundoPlano
                                                                     ' --- Fase 1: staging: solo TXT/CSV -> staging (limpieza, inserción, control IDs, conciliación). ---
                                                                     Return EjecutarFase1EnSegundoPlano(rutaFichero, False, progreso)
                                                                 End Function)

                ' --- Seguridad tras await: abortar si la UI de importación ya no está activa. ---
                If Not UiImportacionActiva() Then Exit Sub
                ' Keeps the previous summary if the importer produced none.
                _res = If(_imp.UltimoResumen, _res)
                If Not res1.Ok Then
                    AgregarLogFase2("ERROR fase 1: " & If(res1.MensajeError, "Error en importación a staging."))
                    ' --- Fase 1 falló: informar salvo que ya se haya mostrado modal. ---
                    If Not res1.UsuarioYaAvisado Then
                        MostrarMensajePrimerPlano(If(res1.MensajeError, "Error en importación a staging."),
                                                  "LorneRel — fase 1", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
                    End If
                    ActualizarVista()
                    Exit Sub
                End If
                ' Reached only after phase 1 succeeded.
                AgregarLogAvisoCeldasDescartadasUtf8Mb4(_res)
                SeleccionarFicheroImportacionEnCombo(_imp.UltimoIdFichero)

                ' --- Post-fase 1: conflictos maestros; si cancela, salir sin borrar datos ya escritos en staging. ---
                If Not ResolverConflictosAntesInsertMaestrosControlIds() Then
                    ActualizarVista()
                    Exit Sub
                End If

                ' In control-IDs-only mode, the DML analysis is skipped. The generated SQL is
                ' saved if present, and the summary is marked as having no DML write.
                If res1.OmitirFase2 Then
                    _planes = Nothing
                    If _imp.UsarNuevoProcesoControlIdsRapido Then
                        AgregarLogFase2("Modo control IDs rápido: se omite análisis DML (fase 2 legacy).")
                    Else
                        AgregarLogFase2("Modo control IDs: se omite análisis DML (fase 2).")
                    End If
                    If Not String.IsNullOrWhiteSpace(_imp.UltimoSqlControlIdsGenerado) Then
                        AgregarLogFase2("SQL de control IDs generada correctamente.")
                        Dim pathSql As String = GuardarUltimaSqlControlIdsSiDisponible()
                        If Not String.IsNullOrWhiteSpace(pathSql) Then
                            AgregarLogFase2("SQL de control IDs guardada en: " & pathSql)
                        End If
                    End If
                    If _res IsNot Nothing Then
                        _res.FaseEscrituraDmlEjecutada = False
                        _res.FaseEscrituraDmlOk = False
                        _res.MensajeEscrituraDml = If(_imp.UsarNuevoProcesoControlIdsRapido,
                                                      "Modo control IDs rápido activo (sin análisis/escritura DML legacy).",
                                                      "Modo solo control IDs activo (sin análisis/escritura DML).")
                        _res.ResumenConciliacionControlIds = res1.ResumenConciliacionControlIds
                        If Not String.IsNullOrWhiteSpace(res1.ResumenConciliacionControlIds) Then
                            AgregarLogFase2("Conciliación control IDs calculada.")
                        End If
                    End If
                Else
                    ' === SEGUNDA FASE: preflight + análisis DML (staging ya cargado por fase 1). ===
                    _ultimoPreflight = res1.Preflight

                    ' --- Preflight: comprobar antes de permitir análisis o ejecutar DML. ---
                    If _ultimoPreflight Is Nothing OrElse Not _ultimoPreflight.Ok Then
                        ' The background result's message is reused as the preflight error when
                        ' available.
                        Dim errorPre = If(res1.MensajeError, "No se pudo ejecutar sp_preflight_importacion.")
                        AgregarLogFase2("ERROR preflight: " & errorPre)
                        MostrarMensajePrimerPlano(errorPre, "LorneRel — preflight", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
                        _res = If(_imp.UltimoResumen, _res)
                        ActualizarVista()
                        Exit Sub
                    End If

                    ' --- Segunda fase (análisis) en segundo plano. ---
                    Dim analisisFase2 = Await System.Threading.Tasks.Task.Run(Function() As ResultadoFase2SegundoPlano
                                                                                   Return EjecutarAnalisisFase2EnSegundoPlano(progreso)
                                                                               End Function)
                    ' Rechecked because the form may have changed state during the second Await.
                    If Not UiImportacionActiva() Then Exit Sub
                    If Not analisisFase2.Ok Then
                        AgregarLogFase2("ERROR fase 2 (análisis): " & If(analisisFase2.MensajeError, "No se pudo completar el análisis DML de fase 2."))
                        ' Phase 1 results are kept, so the user can rerun only the analysis.
                        AgregarLogFase2("La fase 1 (staging + control IDs) ya quedó completada: puede reanudar con el botón «Continuar» (reanálisis fase 2) sin repetir la fase 1; el mismo fichero se reutiliza por hash.")
                        MostrarMensajePrimerPlano(If(analisisFase2.MensajeError, "No se pudo completar el análisis DML de fase 2."),
                                                  "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
                        Exit Sub
                    End If

                    ' --- Tras análisis: revisar conflictos pendientes antes del preflight. ---
                    Dim continuarTrasConflictos As Boolean = Await RevisarConflictosTrasAnalisisFase2()
                    If Not continuarTrasConflictos Then
                        If _res IsNot Nothing Then
                            _res.FaseEscrituraDmlEjecutada = False
                            _res.FaseEscrituraDmlOk = False
                            _res.MensajeEscrituraDml = "Pendiente: revisión de diferencias cancelada antes de preflight/SQL."
                        End If
                        Exit Sub
                    End If

                    ' --- Conflictos temporales: revisión automática salvo volumen excesivo. ---
                    Dim idFicheroPreflight As Long = If(_res Is Nothing, 0, _res.IdFicheroGenerado)
                    If idFicheroPreflight <= 0 Then idFicheroPreflight = _imp.UltimoIdFichero
                    If idFicheroPreflight > 0 Then
                        ' The candidate count comes from the summary; when it is zero, the
                        ' operations across all plans are summed instead, skipping null plans. For
                        ' example, plans with 20000 and 16000 operations give 36000, which exceeds
                        ' 35000 and skips the automatic temporal-conflict review.
                        Dim estimadoCandidatasFase2 As Integer = If(_res Is Nothing, 0, _res.ContadorDmlCandidatasClasificacion)
                        If estimadoCandidatasFase2 <= 0 AndAlso _planes IsNot Nothing Then
                            For Each plan In _planes
                                If plan?.Operaciones IsNot Nothing Then
                                    estimadoCandidatasFase2 += plan.Operaciones.Count
                                End If
                            Next
                        End If
                        If estimadoCandidatasFase2 > 35000 Then
                            AgregarLogFase2("Conflictos temporales: revisión automática omitida por volumen (" & estimadoCandidatasFase2.ToString(CultureInfo.InvariantCulture) & " candidatas). Usa el botón 'Resolver conflictos temporales' tras preflight si lo necesitas.")
                            ' Jumps past the automatic review straight to the preflight
                            ' confirmation.
                            GoTo ContinuarTrasPreFlight
                        End If

                        Await RevisarYResolverConflictosTemporalesAsync(idFicheroPreflight, False)
                    End If

ContinuarTrasPreFlight:
                    ' --- Preflight: se confirma al final con el diálogo. ---
                    If Not MostrarDialogoPreflightImportacion(_ultimoPreflight) Then
                        AgregarLogFase2("Preflight: cancelado por usuario. Se mantiene fase 2 disponible para ejecución manual.")
                        If _res IsNot Nothing Then
                            _res.FaseEscrituraDmlEjecutada = False
                            _res.FaseEscrituraDmlOk = False
                            _res.MensajeEscrituraDml = "Pendiente: preflight cancelado; puede ejecutar fase 2 manualmente con el botón 'Continuar'."
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any exception from phase 1 or the later stages is logged and shown; the Finally
                ' still restores the UI.
                AgregarLogFase2("ERROR importación fase 1: " & ex.Message)
                MostrarMensajePrimerPlano("Error en importación LorneRel: " & ex.Message, "LorneRel — fase 1", MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
            Finally
                ' This also runs for every Exit Sub inside the Try, and the Using then disposes
                ' the dialog.
                RestaurarUiTrasFase1()
            End Try
        End Using

        ' Reached only when no Exit Sub was taken, and only while the import UI is still active.
        If UiImportacionActiva() Then
            ActualizarVista()
        End If
    End Sub

End Class
