' Implements the client-control buttons of the import summary form, all of which need `_imp`
' loaded and return silently otherwise. The homologated-resend handler counts pending joins on a
' worker thread and asks for confirmation. It then runs the dataset procedure twice, first as a
' preview and then for the real export, filtering out non-importable rows before saving the Excel
' file. The other handlers run a SQL script with the matter id as a variable or query the upload
' queue. During long work the wait cursor is shown and the control buttons are disabled, and both
' are restored in a `Finally` block.
Imports System.Data.OleDb
Imports System.IO
Imports JalnoVio.LorneRelDbManager
Imports WinForms = System.Windows.Forms               ' Tu código espera WinForms.Control
Imports System.Text
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Identity.Client
Imports JalnoVio.LorneRel_GraphHelper
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports OpenPop.Pop3
Imports OpenPop.Mime
Imports ICSharpCode.SharpZipLib.Zip
Imports Renci.SshNet
Imports System.Threading.Tasks
Imports System.Windows.Forms.DataVisualization.Charting
Imports JalnoVio.LorneRel_DwirExcel
Imports System.Globalization
Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    ' --- Control cliente: handler del botón dedicado "Reenvío homologadas" (fase 1).
    Private Async Sub btnClienteGenerarReenvioHomologadas_Click(sender As Object, e As EventArgs) _
        Handles btnClienteGenerarReenvioHomologadas.Click
        If _imp Is Nothing Then Return

        ' Solo pregunta si hay pendientes, para evitar una pop-up innecesaria.
        Dim pendientes As Integer
        Try
            ' The count runs on the thread pool so the form stays responsive; `Await` resumes on
            ' the UI thread, so the message boxes below are shown from it.
            pendientes = Await Task.Run(Function() ContarPendientesReenvioHomologadasCliente())
        Catch ex As Exception
            MostrarMensajePrimerPlano(
                "No se pudo consultar las uniones pendientes de reenvío: " & ex.Message,
                "Control cliente", MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
            ' This return happens before the buttons are disabled, so there is nothing to restore
            ' on this path.
            Return
        End Try

        ' Zero or any negative count is treated as nothing pending, and no confirmation is asked.
        If pendientes <= 0 Then
            MostrarMensajePrimerPlano(
                "No hay uniones en estado PENDIENTE_REENVIO / RESUELTA_PARA_REENVIO para este asunto.",
                "Control cliente", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            Return
        End If

        Dim aviso As String =
            "Se generará el fichero de reenvío para " & pendientes.ToString(CultureInfo.InvariantCulture) & " uniones homologadas pendientes de reenvío." & vbCrLf &
            "Misma plantilla que producción diaria (DWIR, coladas, Rev No., etc.)." & vbCrLf &
            "La previsualización no registra lote; el Excel sí (marca ENVIADA)." & vbCrLf &
            "¿Continuar?"
        ' Any answer other than Yes aborts before the UI is locked.
        If MostrarMensajePrimerPlano(aviso, "Generar reenvío homologadas", MessageBoxButtons.YesNo, MessageBoxIcon.Question, Me) <> DialogResult.Yes Then Return

        Try
            ' The buttons are called with False here and True in `Finally`, so they come back on
            ' every exit: success, cancellation via `Exit Try`, or exception.
            DeshabilitarBotonesControlCliente(False)
            Me.UseWaitCursor = True
            AgregarLogFase2("Control cliente: previsualizando reenvío homologadas (" & pendientes.ToString(CultureInfo.InvariantCulture) & " pendientes)...")

            ' The preview run passes False as its first argument, and the export run below passes
            ' True; per the confirmation text, only the Excel run registers a batch and marks
            ' joins ENVIADA.
            Dim pv = Await Task.Run(Function() EjecutarDatasetReenvioHomologadasCliente(False, True))
            ' Picks the dispatch table out of the returned result sets; a missing table is
            ' reported as an error just below.
            Dim tablaDataset = ObtenerTablaDatasetEnvioCliente(pv.Tablas)

            If tablaDataset Is Nothing Then
                Throw New InvalidOperationException("El procedimiento no devolvió el dataset de envío.")
            End If

            If tablaDataset.Rows.Count = 0 Then
                Throw New InvalidOperationException(
                    "El procedimiento devolvió 0 filas. Aplique db/dwir_secuencia_produccion_cliente_pre.sql en PRE y compruebe que hay uniones PENDIENTE_REENVIO.")
            End If

            Dim noImportables As Integer = ContarFilasNoImportablesProduccion(tablaDataset, False)
            ' Example: 40 dataset rows with 3 non-importable give 37 exportable rows.
            Dim filasExportablesPrevias = tablaDataset.Rows.Count - noImportables

            ' The preview is shown before the exportable count is checked, so the user sees the
            ' rows even when none can be exported.
            MostrarVistaPreviaProduccionClientePorFecha(
                tablaDataset,
                DateTime.Today,
                pv.DwirPrefijo,
                pv.DwirPropuesto,
                pv.DwirUltimoUsado,
                noImportables,
                filasExportablesPrevias,
                pv.TotalSinColadaTrace1,
                pv.TotalSinColadaTrace2,
                False,
                Nothing,
                0,
                False)

            ' This check is made after the preview on purpose, so the error only follows the user
            ' having seen why nothing is exportable.
            If filasExportablesPrevias <= 0 Then
                Throw New InvalidOperationException("No hay filas exportables tras excluir las uniones no importables.")
            End If

            Dim detalleAvisoColadas As String = ""
            ' Missing TRACE1/TRACE2 casts only add a warning line; those rows are still exported.
            If pv.TotalSinColadaTrace1 > 0 OrElse pv.TotalSinColadaTrace2 > 0 Then
                detalleAvisoColadas = "Aviso coladas: sin TRACE1=" & pv.TotalSinColadaTrace1.ToString(CultureInfo.InvariantCulture) &
                                      ", sin TRACE2=" & pv.TotalSinColadaTrace2.ToString(CultureInfo.InvariantCulture) &
                                      " (se exportan igualmente)." & vbCrLf
            End If

            ' A blank proposed DWIR is shown as "(sin soldado)".
            Dim previewAviso =
                "Previsualización reenvío homologadas." & vbCrLf &
                "Pendientes control: " & pendientes.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                "Filas dataset: " & tablaDataset.Rows.Count.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                "No exportables: " & noImportables.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                "A exportar: " & filasExportablesPrevias.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                detalleAvisoColadas &
                "DWIR previsto (por zona): " & If(String.IsNullOrWhiteSpace(pv.DwirPropuesto), "(sin soldado)", pv.DwirPropuesto) & vbCrLf &
                "Reutilización automática por zona y fecha de soldado." & vbCrLf &
                "¿Generar fichero Excel y registrar lote?"

            If MostrarMensajePrimerPlano(previewAviso, "Reenvío homologadas",
                                         MessageBoxButtons.YesNo, MessageBoxIcon.Question, Me) <> DialogResult.Yes Then
                AgregarLogFase2("Control cliente: exportación reenvío homologadas cancelada por usuario tras previsualización.")
                ActualizarResumenCliente("Reenvío homologadas previsualizado (sin exportar)")
                ' `Exit Try` skips the export but still runs `Finally`, so the cursor and buttons
                ' are restored; the summary records a preview without export.
                Exit Try
            End If

            ' The exported rows come from this second run, not from the preview table, so the
            ' preview counts are not reused.
            Dim produccion = Await Task.Run(Function() EjecutarDatasetReenvioHomologadasCliente(True, True))
            Dim tablaFinal = ObtenerTablaDatasetEnvioCliente(produccion.Tablas)

            If tablaFinal Is Nothing Then
                Throw New InvalidOperationException("El procedimiento no devolvió el dataset final de envío.")
            End If

            Dim noImportablesFinal As Integer = ContarFilasNoImportablesProduccion(tablaFinal, False)
            ' `noImportablesFinal` is only logged; the actual exclusion of rows happens inside the
            ' exportable-dataset builder.
            Dim dsExportable = ConstruirDatasetExportableProduccion(tablaFinal, True, False)

            ' An empty exportable dataset is treated as a failure, which routes to the error
            ' message and an ERROR summary.
            If dsExportable Is Nothing OrElse dsExportable.Rows.Count = 0 Then
                Throw New InvalidOperationException("No se pudo preparar el dataset exportable.")
            End If

            If noImportablesFinal > 0 Then
                AgregarLogFase2("Control cliente: detectadas " & noImportablesFinal.ToString(CultureInfo.InvariantCulture) &
                                " uniones no importables (excluidas del Excel).")
            End If

            ' The output name is built from the file name returned by the procedure; the returned
            ' path is what gets logged and shown to the user.
            Dim nombreSalida = GuardarDatasetClienteEnExcel(dsExportable, produccion.NombreFichero)
            AgregarLogFase2("Control cliente: DWIR asignado -> " & If(String.IsNullOrWhiteSpace(produccion.DwirPropuesto), "(vacío)", produccion.DwirPropuesto))
            ' The batch id is logged only when positive, but the final message always shows it,
            ' for example "Lote: 0".
            If produccion.IdEnvioLote > 0L Then
                AgregarLogFase2("Control cliente: lote registrado id_envio_lote=" & produccion.IdEnvioLote.ToString(CultureInfo.InvariantCulture))
            End If
            AgregarLogFase2("Control cliente: fichero reenvío homologadas -> " & nombreSalida)
            MostrarMensajePrimerPlano("Fichero generado correctamente:" & vbCrLf &
                                      "DWIR: " & If(String.IsNullOrWhiteSpace(produccion.DwirPropuesto), "(vacío)", produccion.DwirPropuesto) & vbCrLf &
                                      "Lote: " & produccion.IdEnvioLote.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                                      nombreSalida,
                                      "Control cliente", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            ActualizarResumenCliente("Reenvío homologadas OK (" & dsExportable.Rows.Count.ToString(CultureInfo.InvariantCulture) & " filas)")

        Catch ex As Exception
            ' This also catches the `InvalidOperationException`s thrown above for validation, so
            ' their texts reach the user the same way as database errors.
            AgregarLogFase2("ERROR generación reenvío homologadas: " & ex.Message)
            MostrarMensajePrimerPlano(
                "No se pudo generar el fichero de reenvío homologadas: " & ex.Message,
                "Control cliente", MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
            ActualizarResumenCliente("Reenvío homologadas ERROR")
        Finally
            Me.UseWaitCursor = False
            DeshabilitarBotonesControlCliente(True)
        End Try
    End Sub

    ' ============================================================================
    '                   HANDLERS BOTONES NUEVOS Control cliente
    ' ============================================================================

    Private Async Sub btnClienteChecklistSemaforo_Click(sender As Object, e As EventArgs) _
        Handles btnClienteChecklistSemaforo.Click
        If _imp Is Nothing Then Return
        ' The dictionary keys compare case-insensitively, so "ID_ASUNTO" would find the same
        ' entry; the matter id is formatted with invariant culture.
        Dim vars = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
            {"id_asunto", _imp._asunto.ToString(CultureInfo.InvariantCulture)}
        }
        ' The generic runner handles its own errors, so this `Async Sub` does not need a `Try`.
        Await EjecutarScriptControlClienteAsync(
            "checklist_cierre_diario_semaforo_pre.sql",
            "Control cliente · Checklist semáforo",
            vars)
    End Sub
    Private Async Sub btnClienteEstadoColaSubida_Click(sender As Object, e As EventArgs) _
        Handles btnClienteEstadoColaSubida.Click
        If _imp Is Nothing Then Return
        ' Unlike the other actions, this one only sets the wait cursor and leaves the control
        ' buttons enabled.
        Try
            Me.UseWaitCursor = True
            ' `_imp._asunto` is read inside the lambda on the worker thread; the returned summary
            ' text is both logged and shown.
            Dim resumen = Await Task.Run(Function() ConsultarEstadoColaSubidaControlCliente(_imp._asunto))
            AgregarLogFase2("Cola subida LorneRel: " & resumen)
            MostrarMensajePrimerPlano(
                "Cola de subida LorneRel (asunto " & _imp._asunto.ToString(CultureInfo.InvariantCulture) & "): " & vbCrLf & resumen,
                "Cola subida LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
        Catch ex As Exception
            ' A failed query is shown as a warning, not an error, and nothing is written to the
            ' log.
            MostrarMensajePrimerPlano(
                "No se pudo consultar la cola de subida: " & ex.Message,
                "Cola subida LorneRel", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
        Finally
            Me.UseWaitCursor = False
        End Try
    End Sub
    ' --- Asíncrono genérico: ejecuta un script en DB PRE y muestra sus resultsets.
    Private Async Function EjecutarScriptControlClienteAsync(nombreScript As String, titulo As String, variables As IDictionary(Of String, String)) As Task
        ' A blank path or a missing file shows a warning and returns before the UI is locked, so
        ' `Finally` has nothing to undo.
        Dim ruta = ObtenerRutaScriptDb(nombreScript)
        If String.IsNullOrWhiteSpace(ruta) OrElse Not File.Exists(ruta) Then
            MostrarMensajePrimerPlano("No se encontró el script: " & nombreScript,
                                      "LorneRel — control cliente", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
            Return
        End If
        Try
            DeshabilitarBotonesControlCliente(False)
            Me.UseWaitCursor = True
            AgregarLogFase2("Control cliente: ejecutando " & nombreScript & "...")
            ' The script is read as UTF-8 on the UI thread, then its variables are substituted,
            ' and only the execution is moved to the thread pool.
            Dim sqlRaw = File.ReadAllText(ruta, Encoding.UTF8)
            Dim sql = AplicarVariablesSetSql(sqlRaw, variables)
            Dim tablas = Await Task.Run(Function() EjecutarSqlMultiplesResultados(sql))
            ' The number of result sets returned is logged before they are displayed.
            AgregarLogFase2("Control cliente: " & nombreScript & " ejecutado. Resultsets devueltos: " & tablas.Count.ToString(CultureInfo.InvariantCulture))
            ' Runs after the `Await`, back on the UI thread, so the results dialog is owned by the
            ' form's thread.
            MostrarDialogoResultadosSql(titulo, tablas)
            ActualizarResumenCliente(nombreScript & " OK")
        Catch ex As Exception
            AgregarLogFase2("ERROR control cliente (" & nombreScript & "): " & ex.Message)
            MostrarMensajePrimerPlano("Error al ejecutar " & nombreScript & ": " & ex.Message,
                                      "LorneRel — control cliente", MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
            ' The summary records the script name followed by "ERROR", in the same pattern as the
            ' success case.
            ActualizarResumenCliente(nombreScript & " ERROR")
        Finally
            Me.UseWaitCursor = False
            DeshabilitarBotonesControlCliente(True)
        End Try
    End Function

End Class
