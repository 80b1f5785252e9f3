' Two button handlers drive the LorneRel spool exchange: the first builds the spool request Excel
' ("fichero 1") and the second fills the Erection Progress template that comes back for a batch.
' The request runs EjecutarSolicitudSpoolsCliente twice. The first run (False) is only previewed.
' The second run (True) supplies the rows written to Excel and the batch id kept in
' _ultimoIdEnvioLoteSpool. The filling path resolves a batch id, turns the chosen ZIP or Excel
' into a template path, loads the export dates and batch detail, analyses the template, fills it
' and then refreshes the batch states. Both handlers do their slow work on background tasks,
' restore the controls in Finally, and report through the log, a dialog and the client summary.
Imports System.Globalization
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports MySqlConnector
Imports System.Windows.Forms.DataVisualization.Charting


Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

#Region " Fase 2 LorneRel — solicitud spools + Erection Progress"

    ''' <summary>
    ''' Fichero 1: solicitud de los spools pendientes respecto al último SDUMP.
    ''' Registra el lote de spools y guarda su id para el relleno de Erection Progress.
    ''' </summary>
    Private Async Sub btnClienteGenerarSolicitudSpools_Click(sender As Object, e As EventArgs) Handles btnClienteGenerarSolicitudSpools.Click

        ' Without _imp the handler returns silently, before any prompt is shown.
        If _imp Is Nothing Then Exit Sub

        ' The date is taken once, so the preview, the confirmed run and the Excel all use the same
        ' day even if midnight passes in between.
        Dim fechaSolicitud As Date = Date.Today

        ' Any answer other than Yes leaves before the Try, so no controls are disabled and nothing
        ' needs restoring.
        If MostrarMensajePrimerPlano(
            "Se generará el fichero 1 (GenerateTemplateThroughExcel) con los spools cuya situación " &
            "(FABRICATED / TO SITE / ERECTED / WELDED_BOLT / SUPPORTED / SHIPMENT DATE) está en BD o " &
            "cumple criterio de producción (F/S) y aún NO figura en el último SDUMP descargado." & vbCrLf &
            "No se filtra por fecha del calendario. WELD NO y FLANGE NO irán vacíos." & vbCrLf & vbCrLf &
            "¿Continuar?",
            "Solicitud spools LorneRel",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            Me) <> DialogResult.Yes Then
            Exit Sub
        End If

        Try
            ' This call is paired with the call passing True in Finally, so the controls come back
            ' on every path, including the Exit Sub after the preview.
            DeshabilitarBotonesControlCliente(False)
            UseWaitCursor = True
            AgregarLogFase2("Spools EP: generando preview solicitud (pendientes vs último SDUMP)...")

            ' The first run passes False and is used only for the preview. Task.Run keeps the UI
            ' responsive, and Await resumes on the UI thread, so form controls can be touched
            ' afterwards.
            Dim analisis = Await Task.Run(Function() EjecutarSolicitudSpoolsCliente(fechaSolicitud, False))

            Dim dtSolicitud = ObtenerTablaSolicitudSpools(analisis.Tablas)
            ' A missing table and an empty table both throw. The Catch then logs the error, shows
            ' it and sets the summary to ERROR.
            If dtSolicitud Is Nothing Then
                Throw New InvalidOperationException("El procedimiento no devolvió el dataset de solicitud spools.")
            End If

            If dtSolicitud.Rows.Count = 0 Then
                Throw New InvalidOperationException("No hay spools pendientes de informar a LorneRel respecto al último SDUMP descargado.")
            End If

            MostrarVistaPreviaSolicitudSpools(dtSolicitud, fechaSolicitud, analisis.TotalSpools, 0)
            ' Declining here exits after the preview and before the confirming run, so no Excel is
            ' written.
            If MostrarMensajePrimerPlano(
                "Previsualización completada." & vbCrLf &
                "Spools a solicitar: " & dtSolicitud.Rows.Count.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                "¿Generar Excel y registrar lote?",
                "Solicitud spools",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question,
                Me) <> DialogResult.Yes Then Exit Sub


            ' The confirmed run is executed again rather than reusing the preview result. Its row
            ' count can therefore differ from the number shown in the preview, and an empty result
            ' is treated as a failure.
            Dim analisisConfirmado = Await Task.Run(Function() EjecutarSolicitudSpoolsCliente(fechaSolicitud, True))

            Dim dtConfirmado = ObtenerTablaSolicitudSpools(analisisConfirmado.Tablas)
            If dtConfirmado Is Nothing OrElse dtConfirmado.Rows.Count = 0 Then
                Throw New InvalidOperationException("No se pudo confirmar el dataset de solicitud.")
            End If

            ' The Excel is saved before the batch id is stored. If saving throws,
            ' _ultimoIdEnvioLoteSpool keeps its previous value.
            Dim rutaSalida As String = GuardarSolicitudSpoolsEnExcel(dtConfirmado, fechaSolicitud)
            _ultimoIdEnvioLoteSpool = analisisConfirmado.IdEnvioLoteSpool

            AgregarLogFase2("Spools EP: fichero 1 generado → " & rutaSalida &
                            " (lote=" & analisisConfirmado.IdEnvioLoteSpool.ToString(CultureInfo.InvariantCulture) & ")")
            MostrarMensajePrimerPlano(
                "Fichero 1 generado:" & vbCrLf &
                rutaSalida & vbCrLf & vbCrLf &
                "Lote spools: " & analisisConfirmado.IdEnvioLoteSpool.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                "Suba este fichero a LorneRel y, cuando devuelva la plantilla Erection Progress, use el botón 2.",
                "Solicitud spools",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information,
                Me)

            ActualizarResumenCliente("Solicitud spools generada (lote " &
                                    analisisConfirmado.IdEnvioLoteSpool.ToString(CultureInfo.InvariantCulture) & ")")

        Catch ex As Exception
            ' Only ex.Message reaches the log and the dialog; the stack trace is not shown.
            AgregarLogFase2("ERROR solicitud spools: " & ex.Message)
            MostrarMensajePrimerPlano(
                "No se pudo generar la solicitud de spools: " & ex.Message,
                "Solicitud spools",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error,
                Me)
            ActualizarResumenCliente("Solicitud spools ERROR")
        Finally
            UseWaitCursor = False
            DeshabilitarBotonesControlCliente(True)
        End Try
    End Sub

    ''' <summary>
    ''' Rellena la plantilla Erection Progress devuelta por LorneRel (ZIP o Excel) con las fechas de los spools del lote.
    ''' </summary>
    Private Async Sub btnClienteRellenarErectionProgress_Click(sender As Object, e As EventArgs) Handles btnClienteRellenarErectionProgress.Click

        If _imp Is Nothing Then Exit Sub

        ' This runs before any button is disabled or the wait cursor is shown. A result of zero or
        ' less means no batch is in the SOLICITUD_GENERADA state. A failed query is reported like
        ' the errors below.
        Dim idEnvioLoteSpool As Long
        Try
            idEnvioLoteSpool = Await Task.Run(AddressOf ResolverIdEnvioLoteSpoolsActivo)
        Catch ex As Exception
            InformarErrorErectionProgress(ex)
            Exit Sub
        End Try

        ' With no open batch the user is told and asked for an id. A manual value of zero or less
        ' ends the handler without opening the file dialog.
        If idEnvioLoteSpool <= 0 Then
            MostrarMensajePrimerPlano(
                "No hay lote de solicitud spools abierto (estado SOLICITUD_GENERADA)." & vbCrLf &
                "Genere primero el fichero 1 o indique el id de lote manualmente en el cuadro de diálogo siguiente.",
                "Erection Progress",
                MessageBoxButtons.OK,
                MessageBoxIcon.Information,
                Me)
            idEnvioLoteSpool = SolicitarIdEnvioLoteSpoolManual()
            If idEnvioLoteSpool <= 0 Then Exit Sub
        End If

        Using ofd As New OpenFileDialog()
            ofd.Title = "Plantilla Erection Progress devuelta por LorneRel"
            ofd.Filter = "LorneRel (*.zip;*.xlsx;*.xls)|*.zip;*.xlsx;*.xls|ZIP (*.zip)|*.zip|Excel (*.xlsx;*.xls)|*.xlsx;*.xls|Todos (*.*)|*.*"
            ' The file dialog opens in the folder given by ObtenerCarpetaErectionProgress.
            ofd.InitialDirectory = ObtenerCarpetaErectionProgress()

            ' Cancelling the file dialog exits before any control is disabled.
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Exit Sub

            ' The Try sits inside the Using block, so Finally restores the controls before the
            ' dialog is disposed.
            Try
                Dim rutaEntrada As String = ofd.FileName
                DeshabilitarBotonesControlCliente(False)
                UseWaitCursor = True

                ' The selected file may be a ZIP or an Excel file and is resolved to an Excel
                ' template path. The log adds the resolved name only when it differs from the
                ' input, compared without regard to case.
                Dim rutaPlantillaExcel As String = Await Task.Run(Function() ResolverRutaPlantillaErectionProgress(rutaEntrada))

                AgregarLogFase2("Spools EP: procesando plantilla " & Path.GetFileName(rutaEntrada) &
                                If(String.Equals(rutaPlantillaExcel, rutaEntrada, StringComparison.OrdinalIgnoreCase),
                                   "",
                                   " → " & Path.GetFileName(rutaPlantillaExcel)) &
                                " (lote=" & idEnvioLoteSpool.ToString(CultureInfo.InvariantCulture) & ")...")

                ' The three loads are awaited one after another. The export date cache and the
                ' batch detail feed the analysis, and the cache is passed again to the filling
                ' step.
                Dim cacheFechasExport = Await Task.Run(AddressOf CargarFechasSpoolsExportBd)
                Dim dtSpoolsSolicitados = Await Task.Run(Function() CargarDetalleLoteSpools(idEnvioLoteSpool))
                Dim analisis = Await Task.Run(Function() AnalizarPlantillaErectionProgress(rutaPlantillaExcel, cacheFechasExport, dtSpoolsSolicitados, idEnvioLoteSpool))

                ' The review dialog appears only when some requested spools are missing from the
                ' template. Answering false cancels before anything is filled.
                If analisis.NoDevueltos IsNot Nothing AndAlso analisis.NoDevueltos.Rows.Count > 0 Then
                    If Not MostrarDialogoSpoolsNoDevueltos(analisis.NoDevueltos, idEnvioLoteSpool) Then
                        AgregarLogFase2("Spools EP: cancelado tras revisión de no devueltos.")
                        Exit Sub
                    End If
                End If

                ' Filling receives the originally chosen path, not the resolved Excel path,
                ' together with the analysis and the cache.
                Dim resultado = Await Task.Run(Function() RellenarPlantillaErection(rutaEntrada, idEnvioLoteSpool, analisis, cacheFechasExport))

                AgregarLogFase2("Spools EP: plantilla rellena → " & resultado.RutaSalida &
                                " | filas rellenadas=" & resultado.FilasRellenadas.ToString(CultureInfo.InvariantCulture) &
                                " | no devueltos=" & resultado.TotalNoDevueltos.ToString(CultureInfo.InvariantCulture))

                ' Batch states are refreshed after filling and before the result message. If the
                ' refresh throws, the Catch reports an error even though the output file was
                ' already written.
                Await Task.Run(AddressOf RefrescarEstadoLotesSpool)

                ' Rows in the template, filled date cells and spools not returned are three
                ' separate counts, so they need not add up.
                MostrarMensajePrimerPlano(
                    "Plantilla rellenada:" & vbCrLf &
                    resultado.RutaSalida & vbCrLf & vbCrLf &
                    "Filas en plantilla: " & resultado.TotalEnPlantilla.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                    "Celdas de fecha rellenadas: " & resultado.FilasRellenadas.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                    "Spools solicitados no devueltos: " & resultado.TotalNoDevueltos.ToString(CultureInfo.InvariantCulture),
                    "Erection Progress",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Information,
                    Me)

                ActualizarResumenCliente("Erection Progress relleno OK (lote " &
                                         idEnvioLoteSpool.ToString(CultureInfo.InvariantCulture) & ")")

            Catch ex As Exception
                InformarErrorErectionProgress(ex)
            Finally
                UseWaitCursor = False
                DeshabilitarBotonesControlCliente(True)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Un fallo del botón Erection Progress: queda en el log, se muestra y se resume.
    ''' </summary>
    Private Sub InformarErrorErectionProgress(ex As Exception)
        ' The same three outlets are used for every failure of the Erection Progress button,
        ' whether it comes from resolving the batch id or from the filling path.
        AgregarLogFase2("ERROR Erection Progress: " & ex.Message)
        MostrarMensajePrimerPlano(
            "No se pudo rellenar la plantilla: " & ex.Message,
            "Erection Progress",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error,
            Me)
        ActualizarResumenCliente("Erection Progress ERROR")
    End Sub

#End Region

End Class
