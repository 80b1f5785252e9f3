' Runs phase 1 of a file import from the button: the operator picks an Excel or TXT/CSV file, the
' load runs on a background task with progress on the form, and then, unless control-ID mode skips
' it, the code checks the preflight result, runs the phase 2 DML analysis in the background,
' reviews file-versus-database differences and shows the preflight dialog. Form fields such as
' _planes, _res, _ultimoPreflight and _revisionPreDmlCompletada are cleared at the start and
' filled in step by step. Each step runs only if the one before it succeeded and the form is still
' active. RevisarConflictosTrasAnalisisFase2 depends on the _planes that phase 2 produces and
' updates them from the operator's decisions.
Imports System.IO
Imports MySqlConnector
Imports DataGridViewAutoFilter
Imports JalnoVio.LorneRel_Importacion

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    Private Async Sub btnFase1Excel_Click(sender As Object, e As EventArgs) Handles btnFase1Excel.Click
        ' Guards against re-entry: the flag is set before the first Await, so a second click
        ' during background work returns here.
        If _imp Is Nothing OrElse _fase1EnEjecucion Then Return
        ' The file type has to be read from the UI first, because the dialog title and the phase 1
        ' run both use it.
        AplicarTipoFicheroImportacionDesdeUi()
        Using ofd As New OpenFileDialog
            ofd.Title = $"{If(_imp.EsTipoFicheroSdumpImportacion(), "Excel SDUMP (opcional)", "Excel WDUMP (opcional)")}" &
                        $" — tipo activo: {_imp.CodTipoFicheroImportacion}"
            ofd.Filter = "Excel (*.xlsx)|*.xlsx|Texto o CSV (*.txt;*.csv)|*.txt;*.csv|Todos|*.*"
            ofd.CheckFileExists = True
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            Dim rutaElegida = ofd.FileName
            ' The extension is lowercased, so "Datos.CSV" gives ".csv" and takes the text path;
            ' any other extension, or none, takes the Excel path.
            Dim extNorm = Path.GetExtension(rutaElegida).Trim().ToLowerInvariant()
            Dim esTxt As Boolean = extNorm = ".txt" OrElse extNorm = ".csv"
            ' If the operator declines, the Sub returns before the log is cleared or any button is
            ' disabled.
            If esTxt AndAlso Not ConfirmarTipoFicheroAntesFase1TxtCsv(rutaElegida) Then Return

            ' From here the buttons and the flag are changed; the Finally below calls
            ' RestaurarUiTrasFase1 on every exit from the Try.
            _logFase2.Clear()
            _ultimaEtapaProgresoLog = ""
            If txtLogImportacion IsNot Nothing Then txtLogImportacion.Clear()
            btnFase1Cargar.Enabled = False
            btnFase1Excel.Enabled = False
            btnFase2AplicarDml.Enabled = False
            _fase1EnEjecucion = True
            Me.Cursor = Cursors.AppStarting
            AgregarLogFase2(If(esTxt, "Inicio importación TXT/CSV: ", "Inicio importación Excel: ") & rutaElegida)

            Try
                ' Clearing plans and the review flag keeps a failure partway through from leaving
                ' results of a previous file usable.
                _planes = Nothing
                _revisionPreDmlCompletada = False
                ' Either checkbox turns the mode on, and the runtime checkbox may not exist. The
                ' value is set on the importer before the background run starts.
                Dim soloControlIds As Boolean = chkSoloGenerarSqlControlIds.Checked OrElse
                                                (chkSoloGenerarSqlControlIdsRuntime IsNot Nothing AndAlso
                                                 chkSoloGenerarSqlControlIdsRuntime.Checked)
                _imp.SoloGenerarSqlControlIdsTrasFase1 = soloControlIds

                ' Progress(Of T) created on the UI thread posts reports back to it, so
                ' AplicarProgresoFase1Directo can update controls even though reports come from
                ' Task.Run.
                Dim prog As New Progress(Of LorneRelProgresoFilas)(AddressOf AplicarProgresoFase1Directo)
                pnlProgresoFase1.Visible = True
                progressFilas.Style = ProgressBarStyle.Continuous
                progressFilas.Value = 0
                lblProgresoFilas.Text = If(esTxt,
                                           "Importando TXT/CSV en segundo plano...",
                                           "Importando Excel en segundo plano...")

                Dim resFase1 As ResultadoFase1SegundoPlano
                ' Text/CSV and Excel go through different fase 1 entry points.
                If esTxt Then
                    resFase1 = Await Task.Run(Function()
                                                  Return EjecutarFase1EnSegundoPlano(rutaElegida, False, prog)
                                              End Function)
                Else
                    resFase1 = Await Task.Run(Function()
                                                  Return EjecutarFase1ExcelEnSegundoPlano(rutaElegida, False, prog)
                                              End Function)
                End If

                ' After each Await the form may have been closed, so controls are touched only if
                ' the import UI is still active.
                If Not UiImportacionActiva() Then Return
                ' If the importer has no summary, the previous one is kept.
                _res = If(_imp.UltimoResumen, _res)
                If Not resFase1.Ok Then
                    AgregarLogFase2("ERROR fase 1: " & If(resFase1.MensajeError, "Error en importación."))
                    ' Skips a second message box when the background code has already shown one.
                    If Not resFase1.UsuarioYaAvisado Then
                        MostrarMensajePrimerPlano(If(resFase1.MensajeError, "Error en importación."), "LorneRel — fase 1",
                                                  MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
                    End If
                    ActualizarVista()
                    Return
                End If

                AgregarLogAvisoCeldasDescartadasUtf8Mb4(_res)
                SeleccionarFicheroImportacionEnCombo(_imp.UltimoIdFichero)

                ' Conflicts must be settled before the master and control-ID inserts; a false
                ' result stops the flow here.
                If Not ResolverConflictosAntesInsertMaestrosControlIds() Then
                    ActualizarVista()
                    Return
                End If

                ' Exit Try, unlike the Return statements, still reaches the view refresh after the
                ' Using block.
                If resFase1.OmitirFase2 Then
                    _planes = Nothing
                    AgregarLogFase2("Modo control IDs: se omite análisis DML (fase 2).")
                    Exit Try
                End If

                _ultimoPreflight = resFase1.Preflight
                ' A missing preflight counts as a failure, the same as one that is not Ok.
                If _ultimoPreflight Is Nothing OrElse Not _ultimoPreflight.Ok Then
                    Dim msg As String = If(resFase1.MensajeError, "No se pudo ejecutar sp_preflight_importacion.")
                    AgregarLogFase2("ERROR preflight: " & msg)
                    MostrarMensajePrimerPlano(msg, "LorneRel — preflight", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
                    ActualizarVista()
                    Return
                End If

                ' The same progress object is reused, so phase 2 reports into the same bar and
                ' label.
                Dim resFase2 As ResultadoFase2SegundoPlano = Await Task.Run(Function()
                                              Return EjecutarAnalisisFase2EnSegundoPlano(prog)
                                          End Function)

                If Not UiImportacionActiva() Then Return
                If Not resFase2.Ok Then
                    AgregarLogFase2("ERROR fase 2 (análisis): " & If(resFase2.MensajeError, "No se pudo completar el análisis DML."))
                    MostrarMensajePrimerPlano(If(resFase2.MensajeError, "No se pudo completar el análisis DML."),
                                                  "LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, Me)
                    Return
                End If

                ' False comes only from the operator cancelling the difference review.
                If Not Await RevisarConflictosTrasAnalisisFase2() Then
                    AgregarLogFase2("Preflight/SQL omitidos: revisión de diferencias cancelada.")
                    Return
                End If
                AgregarLogFase2("Fase 2 completada. Revise preflight/SQL preview si lo necesita antes del botón 2.")

                If Not UiImportacionActiva() Then Return
                ' Cancelling the preflight dialog is only logged; the plans and the review flag
                ' stay as they are.
                If Not MostrarDialogoPreflightImportacion(_ultimoPreflight) Then
                    AgregarLogFase2("Preflight: cancelado por usuario.")
                End If

            Catch ex As Exception
                AgregarLogFase2("ERROR importación fase 1 (Excel): " & ex.Message)
                MostrarMensajePrimerPlano("Error en importación LorneRel: " & ex.Message,
                                          "LorneRel — fase 1", MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
            Finally
                ' Runs on every path, including the Returns, so the buttons and the cursor are
                ' restored even after an error or a cancel.
                RestaurarUiTrasFase1()
            End Try
        End Using
        ' Reached only after normal completion, Exit Try or a caught exception; the Returns leave
        ' the Sub before this line.
        If UiImportacionActiva() Then ActualizarVista()
    End Sub

    ''' <summary>
    ''' Returns True when there is nothing to review or the operator accepts, and False only on
    ''' cancel. The two early exits return True without marking the review as completed.
    ''' </summary>
    Private Async Function RevisarConflictosTrasAnalisisFase2() As Task(Of Boolean)
        If _imp Is Nothing OrElse _planes Is Nothing Then Return True
        Dim idFicheroRev As Long = ResolverIdFicheroActivo()
        ' A file id of zero or less means no active file, so the review is skipped.
        If idFicheroRev <= 0 Then Return True

        AgregarLogFase2("Revisión pre-SQL: detectando diferencias fichero vs BD (campos importables)...")
        Dim nDiferencias As Integer = 0
        Dim nConcurrencia As Integer = 0
        Dim diferenciasBd As DataTable = Nothing
        Dim resumenBloqueoFase1 As DataTable = Nothing
        Dim resumenActualizadoRev As String = ""
        ' The lambda writes the captured locals through the ByRef outputs, and their values can be
        ' read once the Await completes.
        Await Task.Run(Sub()
                           nDiferencias = _imp.DetectarActualizarDiferenciasPreInsert(idFicheroRev, nConcurrencia,
                                                                                     diferenciasBd,
                                                                                     resumenBloqueoFase1,
                                                                                     resumenActualizadoRev, _planes)
                       End Sub)
        ' Only a non-empty summary is logged, together with where the detail is stored and how to
        ' resume.
        If Not String.IsNullOrWhiteSpace(resumenActualizadoRev) Then
            AgregarLogFase2("AVISO detección diferencias: " & resumenActualizadoRev)
            AgregarLogFase2("Detalle técnico registrado en DodoM_import_log (id_fichero=" &
                            idFicheroRev.ToString(Globalization.CultureInfo.InvariantCulture) &
                            "). No hace falta repetir la fase 1: puede reanudar con el botón «Continuar» " &
                            "(análisis fase 2) usando el mismo fichero.")
        End If

        Dim nDmlPendientesRev As Integer = _imp.ContarRevisionDmlFase2Pendiente(diferenciasBd)
        AgregarLogFase2("Diferencias detectadas=" & nDiferencias.
                        ToString(Globalization.CultureInfo.InvariantCulture) &
                        ", fase1 pendientes=" & nConcurrencia.ToString(Globalization.CultureInfo.InvariantCulture) &
                        ", DML fase2 pendientes=" & nDmlPendientesRev.
                        ToString(Globalization.CultureInfo.InvariantCulture) & ".")
        ' With fase1 pendientes=0 and DML pendientes=0 the review is complete with no dialog; with
        ' 0 and 3 the dialog opens.
        If nConcurrencia <= 0 AndAlso nDmlPendientesRev <= 0 Then
            _revisionPreDmlCompletada = True
            Return True
        End If

        Dim operarioAceptaCambios As Boolean =
             LorneRel_CompaneroConflictosForm.MostrarPreDml(_imp, idFicheroRev, _planes, Me, resumenBloqueoFase1,
                                                           diferenciasBd)
        If Not operarioAceptaCambios Then Return False

        ' After acceptance, the summary is rebuilt from _planes and the DML counters are
        ' refreshed, so the view matches the plans that phase 2 applies.
        _imp.CompletarResumenConPlanes(_planes)
        _res = _imp.UltimoResumen
        ActualizarContadoresDmlResumenDesdePlanes()
        _revisionPreDmlCompletada = True
        AgregarLogFase2("Decisiones pre-SQL confirmadas; planes DML actualizados.")
        Return True
    End Function
End Class
