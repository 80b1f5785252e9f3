' Mouse handlers on the main form run the "mando" queries 10, 3, 4, 5 and 7. Each one checks
' permission, shows ProgressBar1 as a marquee, awaits its query through DodoWaitOverlay, hides the
' bar and opens a preview. If the user goes on, it writes an .xlsx file into
' C:\Solvirel_dodom\consultas_mandos, named after _asunto and a timestamp. Query 10 calls the
' exporter itself and reports the result, while the others pass an export function and a message
' function to EjecutarExportacionExcelMando. All of them share ProgressBar1 and the _asunto,
' _auth_id and _id_cliente fields, and any exception ends in a message box.
Imports System.IO
Imports System.Globalization

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Query 10 (flanged production). Unlike the other handlers, it asks a Yes/No question after
    ''' the preview and runs the export and result message itself instead of using
    ''' EjecutarExportacionExcelMando.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_10(sender As Object, e As MouseEventArgs)
        ' The permission check runs before any UI change, so a denied user never sees the bar or
        ' overlay.
        If Not ValidarPermisoMandosConsulta(10) Then Exit Sub
        Try
            ' Modo barra indeterminada + visible mientras se ejecuta consulta/exportación
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ' MarqueeAnimationSpeed is in milliseconds per animation update, so 30 gives a fast,
            ' steady marquee.
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True

            ' Awaiting here hands control back to the message loop until the query's DataTable
            ' comes back. The label is the overlay text, and 2000 is passed through as given.
            Dim dtBridadas As DataTable = Await DodoWaitOverlay.RunFuncAsync(Of DataTable)(Me, "Consulta 10 · Producción bridadas…", Function() EjecutarConsulta_mando_datos_genericos_produccion_bridada(), 2000)

            ' Ocultar barra al terminar consulta (se muestra durante exportación)
            ProgressBar1.Visible = False
            ' DoEvents lets the hidden bar repaint before any message box or preview opens.
            Application.DoEvents()

            ' A null result and an empty result end the same way, with one message and no export
            ' offered.
            If dtBridadas Is Nothing OrElse dtBridadas.Rows.Count = 0 Then
                MsgBox("No se encontraron uniones bridadas para el asunto.")
                Exit Sub
            End If

            ' Mostramos vista previa y preguntamos si quiere generar el Excel
            MostrarVistaPreviaConsultaBridadas("Mando consulta 10 · Producción bridadas", dtBridadas)
            ' The preview's return value is not checked, so this prompt appears however the
            ' preview was closed, and it shows the row count of the unchanged dtBridadas.
            Dim respuestaExcel = MsgBox("La vista previa se ha cerrado." & vbCrLf &
                                        "Uniones bridadas encontradas: " & dtBridadas.Rows.Count.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                                        "¿Quieres generar el Excel?",
                                        MsgBoxStyle.YesNo Or MsgBoxStyle.Question,
                                        "Consulta 10 · Producción bridadas")

            ' Only an explicit Yes continues, and No ends without creating any file.
            If respuestaExcel <> MsgBoxResult.Yes Then Exit Sub

            ' Generar Excel en C:\Solvirel_dodom\consultas_mandos
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True
            ' The export below is called synchronously on the UI thread, so DoEvents gives the bar
            ' one chance to appear before the thread is busy.
            Application.DoEvents()

            ' The file name uses second resolution. For example, _asunto 1234 gives
            ' datos_genericos_produccion_bridadas_1234_yyyyMMdd_HHmmss.xlsx, so two exports within
            ' the same second would get the same name.
            Dim rutaExcel As String = Path.Combine(Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\"),
                                                  "datos_genericos_produccion_bridadas_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" & Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx")

            Dim exporter As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            ' DataTable.Copy hands the exporter its own table, and dtBridadas is still read
            ' afterwards for the row count in the success message.
            Dim okExportBridadas As Boolean = exporter.ExportarDataTableAExcel(dtBridadas.Copy(), rutaExcel, "Produccion_bridadas", "tbl_produccion_bridadas")

            ' Ocultar barra tras la exportación
            ProgressBar1.Visible = False
            Application.DoEvents()

            ' PrepareForDialog is called on every path just before a final message box, here and
            ' in each Catch.
            UiWait.PrepareForDialog()

            ' Export failure comes back as False rather than an exception, and the flag picks
            ' between the path-plus-count message and a generic error.
            If okExportBridadas Then
                MsgBox("Excel generado correctamente:" & vbCrLf & rutaExcel &
                       vbCrLf & "Uniones bridadas: " & dtBridadas.Rows.Count.ToString(CultureInfo.InvariantCulture))
            Else
                MsgBox("Se ha producido un error al generar el Excel.")
            End If
        Catch ex As Exception
            ' The Catch hides the bar before showing the exception text, so the message box does
            ' not appear over an animated marquee.
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 10: " & ex.Message)
        Finally
            ' Finally also runs on each Exit Sub inside the Try, so every early return leaves the
            ' bar hidden.
            ProgressBar1.Visible = False
        End Try

    End Sub
    ''' <summary>
    ''' Query 3 (pending welds). The preview returns a tuple: Item2 says whether to go on, and Item1
    ''' holds the joints to export. The query result is not null-checked here and goes straight to
    ''' the preview.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_3(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(3) Then Exit Sub
        Try
            ' Modo barra indeterminada + visible mientras se ejecuta la consulta
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True

            Dim dtPendientes As DataTable = Await DodoWaitOverlay.RunFuncAsync(Of DataTable)(Me, "Consulta 3 · Pendientes de soldar…", Function() EjecutarConsulta_mando_datos_genericos_pendientes_soldar(), 2000)

            ' Ocultar barra al terminar consulta (se muestra durante exportación)
            ProgressBar1.Visible = False
            Application.DoEvents()

            UiWait.PrepareForDialog()
            Dim resVp3 = MostrarVistaPreviaConsultaPendientesSoldarConMemoria("Mando consulta 3 · Datos genéricos · Pendientes de soldar", dtPendientes)
            ' When Item2 is False, Item1 is ignored and nothing is exported.
            If Not resVp3.Item2 Then Exit Sub
            Dim quitarUniones As DataTable = resVp3.Item1
            ' A null or empty selection ends silently, without a message.
            If quitarUniones Is Nothing OrElse quitarUniones.Rows.Count = 0 Then
                Exit Sub
            End If

            ' Exportar a Excel en C:\Solvirel_dodom\consultas_mandos
            Dim rutaSalida = Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\")
            ' For example, _asunto 1234 gives
            ' datos_genericos_pendientes_soldar_1234_yyyyMMdd_HHmmss.xlsx inside the folder
            ' returned by Asegurar_directorio_salida.
            Dim rutaExcel As String = Path.Combine(rutaSalida, "datos_genericos_pendientes_soldar_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" & Now.ToString("yyyyMMdd_HHmmss", System.Globalization.CultureInfo.InvariantCulture) & ".xlsx")

            Dim exportador As New Formatos_Excel(_asunto, _auth_id, _id_cliente)

            ' Both lambdas capture rutaExcel and quitarUniones. The export only happens when
            ' EjecutarExportacionExcelMando calls the first lambda, and the second builds the text
            ' for the no-data case.
            EjecutarExportacionExcelMando(
                Function() exportador.ExportarDataTableAExcel(quitarUniones.Copy(), rutaExcel, "Pendientes_soldar", "tbl_datos_genericos_pendientes_soldar"),
                Function() "No se encontraron uniones para quitar de datos_genericos." & " Fichero Excel generado en:" & vbCrLf & rutaExcel
            )

        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 3: " & ex.Message)
        Finally
            ProgressBar1.Visible = False
        End Try

    End Sub
    ''' <summary>
    ''' Query 4 (welded in WDUMP, missing from the database). A null result is rejected before the
    ''' preview, and the preview's Boolean decides whether to continue.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_4(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(4) Then Exit Sub
        Try
            ' Modo barra indeterminada + visible mientras se ejecuta la consulta
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True

            Dim datos As DataTable = Await DodoWaitOverlay.RunFuncAsync(Of DataTable)(Me, "Consulta 4 · WDUMP soldado sin BD…", Function() EjecutarConsulta_mando_wdump_soldado_sin_bd(), 2000)

            ' Ocultar barra al terminar consulta (se muestra durante exportación)
            ProgressBar1.Visible = False
            Application.DoEvents()

            UiWait.PrepareForDialog()
            If datos Is Nothing Then
                MsgBox("No se pudo obtener datos para la consulta 4.")
                Exit Sub
            End If

            If Not MostrarVistaPreviaConsulta4ConVolcadoBd("Mando consulta 4 · Soldado en WDUMP, ausente en BD", datos) Then Exit Sub

            ' The row count is checked only after the preview accepts, so an empty result is still
            ' shown before the handler ends without a file.
            If datos.Rows.Count = 0 Then Exit Sub

            ' Exportar a Excel en C:\Solvirel_dodom\consultas_mandos
            Dim rutaSalida = Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\")
            Dim rutaExcel As String = Path.Combine(rutaSalida, "wdump_soldado_sin_bd_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" & Now.ToString("yyyyMMdd_HHmmss", System.Globalization.CultureInfo.InvariantCulture) & ".xlsx")
            Dim exportador As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            ' datos is exported without Copy, so the exporter receives the same DataTable instance
            ' the preview displayed.
            EjecutarExportacionExcelMando(
                Function() exportador.ExportarDataTableAExcel(datos, rutaExcel, "wdump_soldado_sin_bd", "consulta 4 wdump soldado sin bd"),
                Function() "No se encontraron uniones que quitar de wdump." & " Fichero Excel generado en:" & vbCrLf & rutaExcel
                )

        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 4: " & ex.Message)
        Finally
            ProgressBar1.Visible = False
        End Try

    End Sub
    ''' <summary>
    ''' Query 5 (database production missing from the latest WDUMP). It follows query 4's order:
    ''' null check, preview, empty check, export.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_5(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(5) Then Exit Sub
        Try
            ' Modo barra indeterminada + visible mientras se ejecuta la consulta
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True

            Dim dtConsulta5 As DataTable = Await DodoWaitOverlay.RunFuncAsync(Of DataTable)(Me, "Consulta 5 · BD sin WDUMP…", Function() EjecutarConsulta_mando_bd_produccion_ausente_wdump(), 2000)

            ' Ocultar barra al terminar consulta (se muestra durante exportación)
            ProgressBar1.Visible = False
            Application.DoEvents()

            UiWait.PrepareForDialog()
            If dtConsulta5 Is Nothing Then
                MsgBox("No se pudo obtener datos para la consulta 5.")
                Exit Sub
            End If
            If Not MostrarVistaPreviaConsultaBdProduccionSinWdump("Mando consulta 5 · Producción en BD, ausente en último WDUMP (formato LorneRel)", dtConsulta5) Then Exit Sub

            If dtConsulta5.Rows.Count = 0 Then Exit Sub

            ' Exportar a Excel en C:\Solvirel_dodom\consultas_mandos
            Dim rutaSalida As String = Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\")
            ' The prefix bd_produccion_ausente_wdump_ plus _asunto and the timestamp gives the
            ' workbook name, the same pattern as the other queries.
            Dim rutaExcel As String = Path.Combine(rutaSalida, "bd_produccion_ausente_wdump_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" & Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx")
            ' The exported table is reshaped for the LorneRel layout, so the workbook differs from
            ' what the preview showed.
            Dim dtParaExcel As DataTable = PrepararDataTableExportacionLorneRelConsulta5(dtConsulta5)
            Dim exportador As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            ' The lambda captures dtParaExcel, the reshaped table, not dtConsulta5.
            EjecutarExportacionExcelMando(
                Function() exportador.ExportarDataTableAExcel(dtParaExcel, rutaExcel, "bd_produccion_ausente_wdump", "produccion_bd_sin_wdump"),
                Function() "No se encontraron datos para exportar en la consulta 5." & vbCrLf & rutaExcel
                )
        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 5: " & ex.Message)
        Finally
            ProgressBar1.Visible = False
        End Try

    End Sub
    ''' <summary>
    ''' Query 7 (joint characteristics). It runs two queries under one overlay, filters the first
    ''' result twice by mode and shows a two-phase preview. All three tables then go into a single
    ''' master workbook.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_7(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(7) Then Exit Sub
        Try
            ' Modo barra indeterminada + visible mientras se ejecuta la consulta
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True

            ' These locals are filled inside the async lambda and read only after the awaited
            ' RunAsync call returns.
            Dim datosBase As DataTable = Nothing
            Dim dtDefinicionOriginalSoldadas As DataTable = Nothing

            Await DodoWaitOverlay.RunAsync(Me, "Consulta 7 · Características unión…",
                Async Function()
                    ' Each query runs through Task.Run and is awaited in turn, so the second query
                    ' starts only after the first has finished.
                    datosBase = Await Task.Run(Function() EjecutarConsulta_mando_wdump_caracteristicas_bd_completa())
                    dtDefinicionOriginalSoldadas = Await Task.Run(Function() EjecutarConsulta_mando_uniones_datos_incompletos())
                End Function, 2000)

            ' Ocultar barra al terminar consultas (se muestra durante exportación)
            ProgressBar1.Visible = False
            Application.DoEvents()

            UiWait.PrepareForDialog()
            ' Both modes filter the same datosBase. The null check below tests the filtered
            ' outputs, not datosBase itself.
            Dim dtResumen As DataTable = FiltrarConsulta7PorModo(datosBase, Form_DodoMilenium.Consulta7Modo.Faltantes)
            Dim dtDetalleConsulta7 As DataTable = FiltrarConsulta7PorModo(datosBase, Form_DodoMilenium.Consulta7Modo.Distintos)

            If dtResumen Is Nothing OrElse dtDetalleConsulta7 Is Nothing OrElse dtDefinicionOriginalSoldadas Is Nothing Then
                MsgBox("No se pudo obtener datos para la consulta 7.")
                Exit Sub
            End If

            ' A False from the two-phase preview ends the handler before any file is named or
            ' written.
            If Not MostrarVistaPreviaConsulta7DosFases(dtResumen, dtDetalleConsulta7, dtDefinicionOriginalSoldadas) Then Exit Sub

            ' EXPORTACIÓN EXCEL EN C:\Solvirel_dodom\consultas_mandos
            ' - Consulta 7 maestro → datos_genericos_estado_unidades_faltantes_*.xlsx
            If dtResumen.Rows.Count = 0 AndAlso
               dtDetalleConsulta7.Rows.Count = 0 AndAlso
               dtDefinicionOriginalSoldadas.Rows.Count = 0 Then
                ' The export is skipped only when all three tables are empty, so one non-empty
                ' table is enough to write the workbook.
                Exit Sub
            End If

            Dim rutaSalidaMaestro As String = Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\")
            ' The timestamp is taken once, before the export lambda exists, so the file name
            ' reflects the moment before the export starts.
            Dim fechaMarcaMandos = Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture)

            Dim exportadorMaestro As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            Dim resumenExportacion As New List(Of String)()

            ' These are reference copies of the same DataTables, held in separate locals that the
            ' lambda captures.
            Dim dtResumenExportacion As DataTable = dtResumen
            Dim dtDetalleExportacion As DataTable = dtDetalleConsulta7
            Dim dtOriginalExportacion As DataTable = dtDefinicionOriginalSoldadas
            Dim asuntoExportacion = _asunto

            EjecutarExportacionExcelMando(
                Function()
                    Dim rutaExcelMaestro As String = Path.Combine(
                        rutaSalidaMaestro,
                        "datos_genericos_estado_unidades_faltantes_" & asuntoExportacion.ToString(CultureInfo.InvariantCulture) & "_" & fechaMarcaMandos & ".xlsx"
                    )
                    ' All three tables go into one workbook through a dedicated exporter method,
                    ' with "consulta_7_maestro" as its last argument.
                    Dim okMaestro As Boolean = exportadorMaestro.ExportarDatosMaestrosConsulta7ConHistoricoAExcel(
                        dtResumenExportacion,
                        dtDetalleExportacion,
                        dtOriginalExportacion,
                        rutaExcelMaestro,
                        "consulta_7_maestro"
                    )
                    ' The path is recorded only on success. The message lambda joins this list, so
                    ' it lists the file only when okMaestro was True.
                    If okMaestro Then resumenExportacion.Add(rutaExcelMaestro)
                    Return okMaestro
                End Function,
                Function() "No se encontraron uniones que quitar de datos_genericos (consulta 7 maestro)," &
                       " ni quedan uniones disponibles para añadir desde el histórico original." & vbCrLf & String.Join(vbCrLf, resumenExportacion)
            )

        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 7: " & ex.Message)
        Finally
            ProgressBar1.Visible = False
        End Try

    End Sub
End Class
