' Drives four actions of the END marking form: reloading, recalculating, bulk uploading a folder
' of report PDFs, and reverting a rejected report. Recalculation and the PDF upload run their slow
' work through Task.Run and then continue on the UI thread. Recalculation then reloads the summary
' panel and grids. The upload counts the PDFs, asks for confirmation and shows progress in a
' modeless dialog that the worker updates through BeginInvoke. The revert path logs the reverted
' items before refreshing only the unions it touched.
Imports System.Data.OleDb
Imports System.Globalization
Imports System.IO
Imports MySqlConnector

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    Private Async Sub OnRecargar(sender As Object, e As EventArgs)
        _sinLimiteGrids = False
        Await CargarPanelResumenBatchAsync()
        Await RecargarTodoAsync()
    End Sub

    Private Async Sub OnRecalcular(sender As Object, e As EventArgs)
        ' The button stays disabled for the whole run and is re-enabled in Finally, so repeated
        ' clicks cannot overlap and an exception still leaves it usable.
        btRecalcular.Enabled = False
        Try
            ' The comment is fetched on a worker thread. A non-blank result is only shown as a
            ' warning and does not stop the reload that follows.
            Dim comentario As String = Await Task.Run(AddressOf ObtenerComentarioRevisionHoras)
            If Not String.IsNullOrWhiteSpace(comentario) Then
                MessageBox.Show(comentario, "Recalcular END", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
            Await CargarPanelResumenBatchAsync()
            Await RecargarTodoAsync()
        Finally
            btRecalcular.Enabled = True
        End Try
    End Sub

    Private Async Sub OnSubirPdfCarpetaMasivo(sender As Object, e As EventArgs)
        ' The upload is ignored while a load is in progress. _asunto must be positive because it
        ' is passed to every upload.
        If _cargando Then Return
        If _asunto <= 0 Then
            MessageBox.Show("Asunto no válido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim carpeta As String
        Using dlg As New FolderBrowserDialog()
            dlg.Description = "Carpeta con PDFs de informes (nombre de fichero = código de informe)"
            dlg.ShowNewFolderButton = False
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            carpeta = dlg.SelectedPath
        End Using

        Dim total As Integer
        Try
            ' Only top-level *.pdf files are counted. The same count sizes the progress dialog and
            ' appears in the confirmation. An unreadable folder aborts with its exception message.
            total = Directory.GetFiles(carpeta, "*.pdf", SearchOption.TopDirectoryOnly).Length
        Catch ex As Exception
            MessageBox.Show("No se pudo leer la carpeta: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End Try
        If total = 0 Then
            MessageBox.Show("La carpeta no contiene ficheros PDF.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The default button is No, so pressing Enter cancels the upload.
        If MessageBox.Show(
               "Se procesarán " & total.ToString(CultureInfo.InvariantCulture) & " PDF de:" & ControlChars.CrLf & carpeta & ControlChars.CrLf & ControlChars.CrLf &
               "Cada fichero se vinculará al informe cuyo código coincida con su nombre. Los PDF idénticos ya subidos se omiten; si el contenido cambió se sube como nueva revisión. ¿Continuar?",
               "Subida masiva de PDFs", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return

        btSubirPdfInforme.Enabled = False
        Dim frmProgreso = PorcentajeEndInformePdfMasivo.CrearDialogoProgreso(total)
        frmProgreso.Show(Me)
        Try
            ' The callback runs on the worker thread, so each progress update is marshalled onto
            ' the dialog's thread with BeginInvoke instead of touching its controls directly.
            Dim resultados = Await Task.Run(Function()
                Return PorcentajeEndInformePdfMasivo.SubirCarpeta(_asunto, _auth_id, _id_cliente, carpeta,
                    Sub(actual, t, nombre) frmProgreso.BeginInvoke(Sub() PorcentajeEndInformePdfMasivo.ActualizarProgreso(frmProgreso, actual, t, nombre)))
            End Function)
            ' Close is repeated in the Catch so the dialog disappears on both paths, while Dispose
            ' and re-enabling the button sit in Finally.
            frmProgreso.Close()
            PorcentajeEndInformePdfMasivo.MostrarResultados(Me, carpeta, resultados)
        Catch ex As Exception
            frmProgreso.Close()
            MessageBox.Show("Error en la subida masiva: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Finally
            frmProgreso.Dispose()
            btSubirPdfInforme.Enabled = True
        End Try
    End Sub

    Private Async Sub OnRevertirRechazoInforme(sender As Object, e As EventArgs)
        If Not PermissionGuard.ValidarPermisoFormulario(_permisos, PermisoRevertirRechazo, Me) Then Return
        If _cargando Then Return
        Dim idInforme As Integer = IdInformeSeleccionado()
        If idInforme <= 0 Then
            MessageBox.Show("Seleccione un informe en el buscador para revertir su rechazo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim etiquetaInforme As String = busInforme.TextoSeleccionado
        ' The label falls back to the numeric id when the search box shows no text, so the log
        ' entry and the final message always carry one.
        If etiquetaInforme = "" Then etiquetaInforme = idInforme.ToString(CultureInfo.InvariantCulture)

        Dim resultado = PorcentajeEndDlgRevertirRechazo.Mostrar(Me, _funciones, _auth_id, idInforme, etiquetaInforme)
        ' When nothing was reverted, the handler leaves without logging or refreshing.
        If resultado.Revertidos = 0 Then Return

        ' Each returned item is mapped to a MarcajeItemInforme carrying its required END, union
        ' and END ids. All of them are logged in one bulk call tagged with the report id and
        ' label.
        PorcentajeEndActividadMarcajeRegistro.RegistrarAccionesBulk(_funciones, _auth_id, _asunto, "revertir_rechazo", "DIALOGO", "revertir_rechazo_pe", "gstpr_wm_end_sectores",
            resultado.Items.Select(Function(x) New PorcentajeEndMarcajeAcciones.MarcajeItemInforme With {
                .IdEndRequerido = x.IdEndRequerido, .IdUnion = x.IdUnion, .IdEnd = x.IdEnd}),
            "Rechazo revertido a aceptado", "", 0, "", idInforme, etiquetaInforme)

        _telAccionActual = "marcaje_end.revertir_rechazo"
        ' Only the unions returned by the dialog are refreshed.
        Await RefrescarTrasAccionMarcajeAsync(resultado.IdUniones, False)

        Dim msg As String = resultado.Revertidos.ToString(CultureInfo.InvariantCulture) & " ensayo(s) del informe " & etiquetaInforme & " han quedado aceptados y liberados."
        ' For example, 3 reverted and 1 cancelled re-test gives a two-line message. With 0
        ' cancelled, only the first line appears.
        If resultado.ReensayosAnulados > 0 Then
            msg &= ControlChars.CrLf & resultado.ReensayosAnulados.ToString(CultureInfo.InvariantCulture) & " reensayo(s) en remesa dados de baja."
        End If
        MessageBox.Show(msg, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

End Class
