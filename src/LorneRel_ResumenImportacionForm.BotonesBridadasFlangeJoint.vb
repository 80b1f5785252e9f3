' Two button handlers run the client's flange joint exchange in two steps. The first builds a
' request workbook of tightened flange joints that are not yet in the last downloaded dump. The
' second fills a progress workbook returned by the client with tightening data from the database.
' Both follow the same sequence: confirm or pick the input, lock the client buttons and show the
' wait cursor, run loading and file work through Task.Run, show a preview the user can cancel,
' then write the file and report to the phase-2 log and the client summary.
Imports System.IO
Imports System.Globalization

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

#Region "Flange Joint: solicitud de bridadas y rellenado del fichero"

    ''' <summary>
    ''' Fase 2 del flujo FlangeJoint del cliente. Paso 1: construye y muestra el fichero 1
    ''' (GenerateTemplateThroughExcel) con las uniones bridadas con fecha de apriete en BD cuyo
    ''' Joint Date aún NO figura en el último FJDUMP descargado. SPOOL NO y WELD NO van vacíos;
    ''' FLANGE NO = BT No. de la unión.
    ''' </summary>
    Private Async Sub btnClienteGenerarSolicitudBridadas_Click(sender As Object, e As EventArgs) Handles btnClienteGenerarSolicitudBridadas.Click
        ' With no import context there is nothing to query, so the handler leaves before any
        ' button is locked or any cursor is changed.
        If Me._imp Is Nothing Then Return
        ' Only an explicit Yes continues; choosing No or closing the dialog leaves the form
        ' untouched.
        If MostrarMensajePrimerPlano("Se generará el fichero 1 (GenerateTemplateThroughExcel) con las uniones bridadas con fecha de apriete en BD cuyo Joint Date aún NO figura en el último FJDUMP descargado de LorneRel." & vbCrLf &
                                     "SPOOL NO y WELD NO irán vacíos; FLANGE NO = BT No. de la unión." & vbCrLf & vbCrLf &
                                     "¿Continuar?", "Solicitud bridadas LorneRel", MessageBoxButtons.YesNo, MessageBoxIcon.Question, Me) <> DialogResult.Yes Then
            Return
        End If

        Try
            ' This is called with False here and with True in Finally, so the pair brackets all
            ' the work below.
            DeshabilitarBotonesControlCliente(False)
            Me.UseWaitCursor = True
            AgregarLogFase2("Flange Joint: generando preview solicitud bridadas (aprietes vs último FJDUMP)...")
            ' The dataset loads on a worker thread, and the Await resumes on the form's thread, so
            ' the later log, dialog and summary calls run there.
            Dim resultado = Await Task.Run(AddressOf CargarDatasetSolicitudBridadas)
            ' A missing dataset is treated as a failure and goes to Catch, unlike an empty
            ' dataset, which is a normal outcome handled below.
            If resultado.Dataset Is Nothing Then
                Throw New InvalidOperationException("El procedimiento no devolvió el dataset de solicitud de bridadas.")
            End If

            ' The dump id is logged because it is the baseline the pending joints were compared
            ' against.
            AgregarLogFase2("Flange Joint: uniones a solicitar=" & resultado.Total.ToString(CultureInfo.InvariantCulture) &
                            " (último FJDUMP id=" & resultado.IdFicheroFjdump.ToString(CultureInfo.InvariantCulture) & ")")

            ' With zero rows no preview or file is produced; Finally still restores the cursor and
            ' buttons after this Return.
            If resultado.Dataset.Rows.Count = 0 Then
                MostrarMensajePrimerPlano("No hay uniones bridadas con apriete pendientes de informar a LorneRel respecto al último FJDUMP descargado.",
                                          "Solicitud bridadas", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                ActualizarResumenCliente("Solicitud bridadas: 0 uniones")
                Return
            End If

            ' A False result means the user declined after seeing the rows, so the summary records
            ' a preview with nothing generated.
            If Not MostrarPreviewSolicitudBridadas(resultado.Dataset, resultado.Total) Then
                AgregarLogFase2("Flange Joint: solicitud cancelada por usuario tras previsualización.")
                ActualizarResumenCliente("Solicitud bridadas previsualizada (sin generar)")
                Return
            End If

            ' The workbook is written off the form's thread; the returned path is logged and shown
            ' so the user can upload that file.
            Dim rutaFichero = Await Task.Run(Function() GuardarSolicitudBridadasEnExcel(resultado.Dataset))
            AgregarLogFase2("Flange Joint: fichero 1 generado -> " & rutaFichero)
            MostrarMensajePrimerPlano("Fichero 1 generado:" & vbCrLf & rutaFichero &
                                      vbCrLf & vbCrLf & "Uniones solicitadas: " &
                                      resultado.Dataset.Rows.Count.ToString(CultureInfo.InvariantCulture) &
                                      vbCrLf & "Suba este fichero a LorneRel y, cuando devuelva el FlangeJointProgress, use el botón 2.",
                                      "Solicitud bridadas", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            ActualizarResumenCliente("Solicitud bridadas generada (" & resultado.Dataset.Rows.Count.ToString(CultureInfo.InvariantCulture) & " uniones)")
        Catch ex As Exception
            AgregarLogFase2("ERROR solicitud bridadas: " & ex.Message)
            MostrarMensajePrimerPlano("No se pudo generar la solicitud de bridadas: " & ex.Message, "Solicitud bridadas", MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
            ActualizarResumenCliente("Solicitud bridadas ERROR")
        Finally
            ' This runs after every exit from the Try, including the early Returns, so the form
            ' never stays locked.
            Me.UseWaitCursor = False
            DeshabilitarBotonesControlCliente(True)
        End Try
    End Sub

    ''' <summary>
    ''' Fase 2 del flujo FlangeJoint del cliente. Paso 2: completa el fichero FlangeJointProgress
    ''' descargado de LorneRel (emparejado por Iso Number + BT No.) con los datos de las uniones
    ''' bridadas con fecha de apriete en BD.
    ''' </summary>
    Private Async Sub btnClienteRellenarFlangeJoint_Click(sender As Object, e As EventArgs) Handles btnClienteRellenarFlangeJoint.Click
        If Me._imp Is Nothing Then Return

        ' The Try sits inside the Using, so the dialog is disposed only after all the awaited work
        ' has finished.
        Using dlg As New OpenFileDialog()
            dlg.Title = "Fichero FlangeJointProgress descargado de LorneRel"
            ' ZIP is offered alongside Excel because the downloaded progress file may arrive
            ' compressed.
            dlg.Filter = "LorneRel (*.xlsx;*.xls;*.zip)|*.xlsx;*.xls;*.zip|Excel (*.xlsx;*.xls)|*.xlsx;*.xls|ZIP (*.zip)|*.zip|Todos (*.*)|*.*"
            dlg.InitialDirectory = ObtenerCarpetaFlangeJointProgress()
            ' Cancelling the picker returns before any button, cursor or log changes.
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim rutaOriginal = dlg.FileName

            Try
                DeshabilitarBotonesControlCliente(False)
                Me.UseWaitCursor = True
                ' Si el fichero descargado es un .zip se trabaja con el libro Excel interior.
                Dim rutaFichero = Await Task.Run(Function() ResolverRutaPlantillaErectionProgress(rutaOriginal))
                ' The inner name is appended only when path resolution changed the path (compared
                ' case-insensitively), for example "progress.zip -> progress.xlsx".
                AgregarLogFase2("Flange Joint: procesando fichero " & Path.GetFileName(rutaOriginal) &
                                If(String.Equals(rutaFichero, rutaOriginal, StringComparison.OrdinalIgnoreCase), "",
                                   " -> " & Path.GetFileName(rutaFichero)) & "...")
                Dim plantilla = Await Task.Run(Function() FlangeJointXlsxReader.LeerPlantilla(rutaFichero))
                ' Columns are checked before the database is queried, so a wrong file fails early
                ' into Catch without loading joint data.
                ValidarColumnasRellenoFlangeJoint(plantilla)

                Dim datosBD = Await Task.Run(AddressOf CargarDatasetRellenoBridadas)
                AgregarLogFase2("Flange Joint: filas en fichero=" & plantilla.Filas.Count.ToString(CultureInfo.InvariantCulture) &
                                " | uniones BD con apriete=" & datosBD.Count.ToString(CultureInfo.InvariantCulture))

                ' With no tightened joints there is nothing to fill; the message tells the user
                ' how to register tightening before retrying.
                If datosBD.Count = 0 Then
                    MostrarMensajePrimerPlano("No hay ninguna unión bridada con fecha de apriete en BD para este asunto: no hay nada que rellenar." & vbCrLf & vbCrLf &
                                              "Registre primero la producción de apriete desde el Check List de bridadas (par de apriete + dinamométrica y checkbox 'Pasar producción') y vuelva a intentarlo.",
                                              "Flange Joint Progress", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                    ActualizarResumenCliente("Flange Joint: sin aprietes en BD")
                    Return
                End If

                ' The same dictionary is passed to both the preview and the writer, so the rows
                ' written match the rows previewed as MATCH.
                Dim diccionario = ConstruirDiccionarioRellenoBridadas(datosBD)
                Dim dtPreview = ConstruirPreviewRellenoFlangeJoint(plantilla, diccionario, datosBD)
                ' Rows are counted by state text; a row in any other state falls into none of the
                ' three counts. For example, a 10-row file could give 6 MATCH, 3 SIN_MATCH_BD and
                ' 1 AMBIGUA.
                Dim filasMatch = dtPreview.Select("estado = 'MATCH'").Length
                Dim filasSinMatch = dtPreview.Select("estado = 'SIN_MATCH_BD'").Length
                Dim filasAmbiguas = dtPreview.Select("estado = 'AMBIGUA'").Length
                ' Matched union ids are collected into a set, so an id matched by several file
                ' rows counts only once.
                Dim idsEmparejados As New HashSet(Of Integer)
                For Each rowMatch As DataRow In dtPreview.Rows
                    If Convert.ToString(rowMatch("estado"), CultureInfo.InvariantCulture) = "MATCH" Then
                        idsEmparejados.Add(Convert.ToInt32(rowMatch("id_union"), CultureInfo.InvariantCulture))
                    End If
                Next
                ' For example, 8 database joints with 6 distinct matched ids leave 2 joints that
                ' have no row in the file.
                Dim ubdSinFilaEnFichero = datosBD.Where(Function(d) Not idsEmparejados.Contains(d.IdUnion)).Count()

                ' The preview is shown even when nothing matched, so the user can see why before
                ' the warning below.
                If Not MostrarPreviewRellenoFlangeJoint(dtPreview, plantilla.Filas.Count,
                                                        filasMatch, filasSinMatch, filasAmbiguas, ubdSinFilaEnFichero) Then
                    AgregarLogFase2("Flange Joint: relleno cancelado por usuario tras previsualización.")
                    ActualizarResumenCliente("Flange Joint previsualizado (sin rellenar)")
                    Return
                End If

                ' This check comes after the preview; with no matches the file is not written at
                ' all.
                If filasMatch = 0 Then
                    MostrarMensajePrimerPlano("Hay " & datosBD.Count.ToString(CultureInfo.InvariantCulture) &
                                              " unión(es) bridada(s) con fecha de apriete en BD, pero ninguna casa con las filas del fichero (Iso Number + BT No.). " &
                                              "Revise que el fichero corresponde a este asunto y que las juntas solicitadas están listadas en él.",
                                              "Flange Joint Progress", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
                    ActualizarResumenCliente("Flange Joint: 0 filas emparejadas")
                    Return
                End If

                ' Writing runs on a worker thread, and the result reports both the output path and
                ' the number of rows actually written.
                Dim resultadoRelleno = Await Task.Run(Function() EscribirRellenoFlangeJoint(rutaFichero, plantilla, diccionario))
                AgregarLogFase2("Flange Joint: fichero relleno -> " & resultadoRelleno.RutaSalida &
                                " | filas escritas=" & resultadoRelleno.FilasEscritas.ToString(CultureInfo.InvariantCulture))

                ' The final report lists file rows, written rows, unmatched file rows and database
                ' joints without a row; the ambiguous count appears only in the preview.
                MostrarMensajePrimerPlano("Fichero rellenado:" & vbCrLf & resultadoRelleno.RutaSalida &
                                          vbCrLf & vbCrLf & "Filas en fichero: " &
                                          plantilla.Filas.Count.ToString(CultureInfo.InvariantCulture) &
                                          vbCrLf & "Filas emparejadas y escritas: " &
                                          resultadoRelleno.FilasEscritas.ToString(CultureInfo.InvariantCulture) &
                                          vbCrLf & "Filas del fichero sin match en BD: " & filasSinMatch.ToString(CultureInfo.InvariantCulture) &
                                          vbCrLf & "Uniones BD con apriete sin fila en fichero: " & ubdSinFilaEnFichero.ToString(CultureInfo.InvariantCulture),
                                          "Flange Joint Progress", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                ActualizarResumenCliente("Flange Joint relleno OK (" & resultadoRelleno.FilasEscritas.ToString(CultureInfo.InvariantCulture) & " filas)")
            Catch ex As Exception
                AgregarLogFase2("ERROR relleno Flange Joint: " & ex.Message)
                MostrarMensajePrimerPlano("No se pudo rellenar el fichero: " & ex.Message, "Flange Joint Progress", MessageBoxButtons.OK, MessageBoxIcon.Error, Me)
                ActualizarResumenCliente("Flange Joint relleno ERROR")
            Finally
                ' Restoring here covers every Return inside the Try, such as the empty-database
                ' and zero-match cases.
                Me.UseWaitCursor = False
                DeshabilitarBotonesControlCliente(True)
            End Try
        End Using
    End Sub

#End Region
End Class
