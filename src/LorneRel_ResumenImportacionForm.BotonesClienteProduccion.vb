' Handles three client-control buttons on the import summary form, each of which does nothing when
' `_imp` is Nothing. The first runs a fixed SQL script with the case's `id_asunto` as its only
' parameter. The second compares the client submission against a chosen `id_fichero_ref` and shows
' the returned result sets. The third builds the production dataset for a date, shows it as a
' preview with row counts, asks for confirmation, and then re-runs the procedure to write an Excel
' file. The long handlers share the same pattern: confirm first, call
' `DeshabilitarBotonesControlCliente(False)`, run the query off the UI thread, log through
' `AgregarLogFase2`, and restore the buttons with `True` in `Finally`.
Partial Public Class LorneRel_ResumenImportacionForm
    Inherits Form

    ' --- btnClienteAplicarRechazadas_Click ---
    Private Async Sub btnClienteAplicarRechazadas_Click(sender As Object, e As EventArgs) Handles btnClienteAplicarRechazadas.Click
        ' With no import loaded there is no `_asunto` to send, so the click is ignored without any
        ' message.
        If _imp Is Nothing Then
            Return
        End If

        Try
            ' The dictionary ignores key case, so the script helper can look up `id_asunto` under
            ' any casing. The id is formatted with the invariant culture so no locale grouping or
            ' separators reach the SQL text.
            Dim parametros As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
                {"id_asunto", _imp._asunto.ToString(Globalization.CultureInfo.InvariantCulture)}
            }
            ' Unlike the other two handlers, this one neither changes the button state nor sets
            ' the wait cursor here; any of that is left to `EjecutarScriptControlClienteAsync`.
            Await EjecutarScriptControlClienteAsync("aplicar_rechazadas_por_fichero_pre.sql", "Control cliente · Aplicar rechazadas", parametros)
        Catch ex As Exception
            ' Any exception from the script run, including one raised after the await, ends up in
            ' this dialog instead of escaping the `Async Sub`, where it would be unobserved.
            MostrarMensajePrimerPlano("Error al aplicar rechazadas: " & ex.Message,
                                      "Control cliente",
                                      MessageBoxButtons.OK,
                                      MessageBoxIcon.Error,
                                      Me)
        End Try
    End Sub

    ' --- btnClienteCompararEnvio_Click ---
    Private Async Sub btnClienteCompararEnvio_Click(sender As Object, e As EventArgs) Handles btnClienteCompararEnvio.Click
        If _imp Is Nothing Then
            Return
        End If

        ' Zero or a negative value is treated as "no reference given". The check below rejects
        ' both before anything is confirmed or executed.
        Dim idFichero As Long = ObtenerIdFicheroRefCliente()
        If idFichero <= 0L Then
            MostrarMensajePrimerPlano("Indique un id_fichero_ref válido para comparar envío cliente.", "Control cliente", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            Return
        End If

        Dim continuar = MostrarMensajePrimerPlano(
            "Se comparará el envío cliente contra id_fichero_ref=" & idFichero.ToString(Globalization.CultureInfo.InvariantCulture) & "." & vbCrLf &
            "Esta acción genera un lote técnico de comparación para obtener el dataset." & vbCrLf &
            "¿Continuar?",
            "Comparar datos a enviar",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            Me)

        ' Anything other than Yes, including closing the dialog, aborts before the buttons are
        ' touched, so there is nothing to restore.
        If continuar <> DialogResult.Yes Then Return

        Try
            ' Called with False before the work and with True in `Finally`. Keep this pairing if
            ' you add early exits inside the `Try`.
            DeshabilitarBotonesControlCliente(False)
            UseWaitCursor = True
            AgregarLogFase2("Control cliente: comparando dataset de envío (id_fichero_ref=" & idFichero.ToString(Globalization.CultureInfo.InvariantCulture) & ")...")

            ' The comparison runs on a pool thread so the form stays responsive. Its exceptions
            ' are rethrown at the `Await` and handled by the `Catch` below.
            Dim resultadosSql = Await Task.Run(Function() EjecutarComparacionEnvioCliente(idFichero))

            ' `resultadosSql` is a collection of result sets. Its `Count` is logged before the
            ' dialog displays them.
            AgregarLogFase2("Control cliente: comparación de envío completada. Resultsets: " & resultadosSql.Count.ToString(Globalization.CultureInfo.InvariantCulture))
            MostrarDialogoResultadosSql("Control cliente · Comparación datos a enviar", resultadosSql)
            ActualizarResumenCliente("Comparación envío cliente OK")

        Catch ex As Exception
            AgregarLogFase2("ERROR comparación envío cliente: " & ex.Message)
            MostrarMensajePrimerPlano("No se pudo comparar el dataset de envío: " & ex.Message,
                                      "Control cliente",
                                      MessageBoxButtons.OK,
                                      MessageBoxIcon.Error,
                                      Me)
            ActualizarResumenCliente("Comparación envío cliente ERROR")
        Finally
            ' `Finally` runs after success, after an error and after any `Return`, so the cursor
            ' and buttons are always restored.
            UseWaitCursor = False
            DeshabilitarBotonesControlCliente(True)
        End Try
    End Sub

    ' --- btnClienteGenerarProduccionFecha_Click ---
    Private Async Sub btnClienteGenerarProduccionFecha_Click(sender As Object, e As EventArgs) Handles btnClienteGenerarProduccionFecha.Click
        If _imp Is Nothing Then
            Return
        End If

        ' Only the date part is kept, so a picker value of 14:30 on a given day becomes midnight
        ' of that day. If the picker does not exist, today is used.
        Dim fechaProduccion As Date = If(dtpFechaProduccionCliente Is Nothing, Date.Today, dtpFechaProduccionCliente.Value.Date)
        Dim esAtrasada As Boolean = (chkProduccionAtrasada IsNot Nothing AndAlso chkProduccionAtrasada.Checked)
        ' The capture date differs from the production date only when the backlog box is checked
        ' and its own picker exists. Otherwise both dates are identical.
        Dim fechaCaptura As Date = If(esAtrasada AndAlso dtpFechaCapturaProduccion IsNot Nothing,
                                      dtpFechaCapturaProduccion.Value.Date,
                                      fechaProduccion)
        ' Rows missing from the WDUMP are included by default: a missing checkbox counts as
        ' checked.
        Dim incluirSinWdump As Boolean = (chkIncluirSinWdump Is Nothing OrElse chkIncluirSinWdump.Checked)

        ' The wording depends on the mode. Backlog mode shows both dates, because the excluded
        ' production date and the `f_crear` capture date can differ.
        Dim mensajeConfirmacion As String
        If esAtrasada Then
            mensajeConfirmacion = "Se generará el fichero de producción atrasada." & vbCrLf &
                                  "Fecha exclusión producción: " & fechaProduccion.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                                  "Fecha captura (f_crear): " & fechaCaptura.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                                  "¿Continuar?"
        Else
            mensajeConfirmacion = "Se generará el fichero de envío cliente para la producción del día " & fechaProduccion.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & "." & vbCrLf &
                                  "¿Continuar?"
        End If

        Dim continuar = MostrarMensajePrimerPlano(
            mensajeConfirmacion,
            If(esAtrasada, "Generar fichero producción atrasada", "Generar fichero producción"),
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question,
            Me)

        ' If the user declines, nothing has run yet, so the handler returns before the `Try`.
        If continuar <> DialogResult.Yes Then Return

        Try
            DeshabilitarBotonesControlCliente(False)
            UseWaitCursor = True
            If esAtrasada Then
                AgregarLogFase2("Control cliente: generando dataset producción atrasada (excluye prod=" & fechaProduccion.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & ", captura=" & fechaCaptura.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & ")...")
            Else
                AgregarLogFase2("Control cliente: generando dataset de producción por fecha (" & fechaProduccion.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture) & ")...")
            End If

            ' First pass, for preview only. The second argument is False here and True in the
            ' final call below; all other arguments are the same.
            Dim resultado = Await Task.Run(Function() EjecutarDatasetProduccionClientePorFecha(fechaProduccion, False, True, esAtrasada, fechaCaptura))

            ' The envío table is picked out of all the tables the procedure returned. If it is
            ' missing, the method fails through the `Catch`.
            Dim datasetOriginal = ObtenerTablaDatasetEnvioCliente(resultado.Tablas)
            If datasetOriginal Is Nothing Then
                Throw New InvalidOperationException("El procedimiento no devolvió el dataset de envío.")
            End If

            ' The non-importable count depends on `incluirSinWdump`, while the no-WDUMP count is
            ' taken regardless of that setting.
            Dim filasNoImportables = ContarFilasNoImportablesProduccion(datasetOriginal, incluirSinWdump)
            Dim filasSinWdump = ContarFilasSinWdumpProduccion(datasetOriginal)
            ' Example: 120 rows with 8 non-importable gives 112 exportable rows.
            Dim filasExportables = datasetOriginal.Rows.Count - filasNoImportables

            ' The preview is shown before the zero-rows check, so the user still sees the grid
            ' (including the non-importable rows) even when nothing can be exported.
            MostrarVistaPreviaProduccionClientePorFecha(
                datasetOriginal,
                fechaProduccion,
                resultado.DwirPrefijo,
                resultado.DwirPropuesto,
                resultado.DwirUltimoUsado,
                filasNoImportables,
                filasExportables,
                resultado.TotalSinColadaTrace1,
                resultado.TotalSinColadaTrace2,
                esAtrasada,
                fechaCaptura,
                filasSinWdump,
                incluirSinWdump)

            ' Raised after the preview, so the error message appears on top of a grid that
            ' explains it.
            If filasExportables <= 0 Then
                Throw New InvalidOperationException("No hay filas exportables tras excluir las uniones no importables.")
            End If

            ' Missing `TRACE1`/`TRACE2` heats only produce a warning line. The text stays empty
            ' when both totals are zero, so the line disappears from the message.
            Dim textoAvisoColadas As String = ""
            If resultado.TotalSinColadaTrace1 > 0 OrElse resultado.TotalSinColadaTrace2 > 0 Then
                textoAvisoColadas = "Aviso coladas: sin TRACE1=" & resultado.TotalSinColadaTrace1.ToString(Globalization.CultureInfo.InvariantCulture) &
                                    ", sin TRACE2=" & resultado.TotalSinColadaTrace2.ToString(Globalization.CultureInfo.InvariantCulture) &
                                    " (se exportan igualmente)." & vbCrLf
            End If
            ' As with the heat warning, this line is added only when at least one row is missing
            ' from the WDUMP. Its suffix depends on whether those rows are included.
            Dim textoAvisoSinWdump As String = ""
            If filasSinWdump > 0 Then
                textoAvisoSinWdump = "Uniones que no están en el WDUMP: " & filasSinWdump.ToString(Globalization.CultureInfo.InvariantCulture) &
                                     If(incluirSinWdump, " (se incluyen en el envío).", " (se excluyen del envío).") & vbCrLf
            End If

            ' The summary shows the proposed DWIR from the preview pass. A blank value is shown as
            ' "(sin soldado en el día)".
            Dim respuestaExport = MostrarMensajePrimerPlano(
                "Previsualización completada." & vbCrLf &
                "Filas totales en grid: " & datasetOriginal.Rows.Count.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                "Filas no exportables: " & filasNoImportables.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                "Filas a exportar: " & filasExportables.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf &
                textoAvisoSinWdump &
                textoAvisoColadas &
                "DWIR previsto (por zona): " & If(String.IsNullOrWhiteSpace(resultado.DwirPropuesto), "(sin soldado en el día)", resultado.DwirPropuesto) & vbCrLf &
                "Reutilización automática si ya existe DWIR para esa zona y fecha de soldado." & vbCrLf &
                "¿Generar fichero Excel?",
                "Producción por fecha",
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Question,
                Me)

            ' Declining here leaves only the preview pass executed. `Return` still goes through
            ' `Finally`, which restores the UI.
            If respuestaExport <> DialogResult.Yes Then
                AgregarLogFase2("Control cliente: exportación cancelada por usuario tras previsualización.")
                ActualizarResumenCliente("Producción por fecha previsualizada (sin exportar)")
                Return
            End If

            ' The procedure is run again instead of reusing the preview result. Everything
            ' exported and logged from here on comes from `resultadoFinal`, not from the preview.
            Dim resultadoFinal = Await Task.Run(Function() EjecutarDatasetProduccionClientePorFecha(fechaProduccion, True, True, esAtrasada, fechaCaptura))

            Dim datasetOriginalFinal = ObtenerTablaDatasetEnvioCliente(resultadoFinal.Tablas)
            If datasetOriginalFinal Is Nothing Then
                Throw New InvalidOperationException("El procedimiento no devolvió el dataset final de envío.")
            End If
            ' The counts are recalculated on the final dataset because it comes from a separate
            ' execution and may not match the preview.
            Dim filasNoImportablesFinal = ContarFilasNoImportablesProduccion(datasetOriginalFinal, incluirSinWdump)
            Dim filasSinWdumpFinal = ContarFilasSinWdumpProduccion(datasetOriginalFinal)
            ' The second argument is the inverse of the backlog flag, so normal and backlog runs
            ' build the exportable table differently. Non-importable rows stay in the grid only;
            ' they are not exported.
            Dim datasetExportable = ConstruirDatasetExportableProduccion(datasetOriginalFinal, Not esAtrasada, incluirSinWdump)
            If datasetExportable Is Nothing Then
                Throw New InvalidOperationException("No se pudo preparar el dataset exportable.")
            End If
            ' These two log lines report the final counts, not the preview ones.
            If filasNoImportablesFinal > 0 Then
                AgregarLogFase2("Control cliente: detectadas " & filasNoImportablesFinal.ToString(Globalization.CultureInfo.InvariantCulture) & " uniones no importables (solo visibles en grid, excluidas del Excel).")
            End If
            If filasSinWdumpFinal > 0 Then
                AgregarLogFase2("Control cliente: " & filasSinWdumpFinal.ToString(Globalization.CultureInfo.InvariantCulture) & " unión(es) no figuran en el último WDUMP y " & If(incluirSinWdump, "SE INCLUYEN en el envío (aviso interno no volcado al Excel).", "se excluyen del envío."))
            End If
            ' This is a second guard, on the built export table, because it may end up empty even
            ' if the preview had exportable rows.
            If datasetExportable.Rows.Count = 0 Then
                Throw New InvalidOperationException("No hay filas exportables tras excluir las uniones no importables.")
            End If

            ' The Excel file is written only after every check has passed. Its name or contents
            ' may depend on the mode and both dates passed in.
            Dim rutaFichero = GuardarDatasetProduccionClienteEnExcel(datasetExportable, fechaProduccion, esAtrasada, fechaCaptura)

            AgregarLogFase2("Control cliente: DWIR asignado -> " & If(String.IsNullOrWhiteSpace(resultadoFinal.DwirPropuesto), "(vacío)", resultadoFinal.DwirPropuesto))
            ' A batch id of 0 or less is treated as "not registered", and no log line is written
            ' for it.
            If resultadoFinal.IdEnvioLote > 0L Then
                AgregarLogFase2("Control cliente: lote registrado id_envio_lote=" & resultadoFinal.IdEnvioLote.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
            AgregarLogFase2("Control cliente: fichero generado -> " & rutaFichero)
            MostrarMensajePrimerPlano("Fichero generado correctamente:" & vbCrLf &
                                      "DWIR: " & If(String.IsNullOrWhiteSpace(resultadoFinal.DwirPropuesto), "(vacío)", resultadoFinal.DwirPropuesto) & vbCrLf &
                                      rutaFichero,
                                      "Control cliente",
                                      MessageBoxButtons.OK,
                                      MessageBoxIcon.Information,
                                      Me)
            ' The summary text records the capture date for backlog runs and the production date
            ' for normal runs.
            If esAtrasada Then
                ActualizarResumenCliente("Producción atrasada OK (captura " & fechaCaptura.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & ")")
            Else
                ActualizarResumenCliente("Producción por fecha OK (" & fechaProduccion.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & ")")
            End If

        Catch ex As Exception
            ' Any failure from either pass, a guard or the Excel write is logged, shown to the
            ' user and marked as an error in the client summary.
            AgregarLogFase2("ERROR generación producción por fecha: " & ex.Message)
            MostrarMensajePrimerPlano("No se pudo generar el fichero de producción por fecha: " & ex.Message,
                                      "Control cliente",
                                      MessageBoxButtons.OK,
                                      MessageBoxIcon.Error,
                                      Me)
            ActualizarResumenCliente("Producción por fecha ERROR")
        Finally
            ' This runs after the success path, the cancel `Return` and the `Catch`, so the
            ' buttons are always re-enabled with `True`.
            UseWaitCursor = False
            DeshabilitarBotonesControlCliente(True)
        End Try
    End Sub

End Class
