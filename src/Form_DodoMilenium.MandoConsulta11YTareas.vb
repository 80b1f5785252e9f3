' Runs query 11 (END unions without production) behind a wait overlay, shows a preview with three
' counts, and, if the user confirms, exports the same table to a timestamped Excel file. The two
' task handlers open the task dialog for a new or selected task and reload the task list only when
' the dialog reports a change.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports DataGridViewAutoFilter
Imports System.Windows.Forms.VisualStyles.VisualStyleElement

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Exits before any UI change when permission for command 11 is denied; every exception is
    ''' caught inside, so none escapes this Async Sub.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_11(sender As Object, e As System.Windows.Forms.MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(11) Then Exit Sub
        Try
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True
            ' The query runs through the overlay and is awaited, so the form stays responsive
            ' while the marquee bar spins.
            Dim dt As DataTable = Await DodoWaitOverlay.RunFuncAsync(Me, "Consulta 11 · END sin producción…",
                Function() EjecutarConsulta_mando_ensayos_sin_produccion(), 2000)

            Dim datos As DataTable = dt
            ProgressBar1.Visible = False
            Application.DoEvents()
            ' A Nothing or empty result ends here with a message, so no preview or file is
            ' produced.
            If datos Is Nothing OrElse datos.Rows.Count = 0 Then
                MsgBox("No hay uniones END sin producción en el asunto.")
                Exit Sub
            End If

            ' The three counts are computed once and reused in both the preview and the
            ' confirmation prompt, so the two always agree.
            Dim nRealizados As Integer = ContarFilasEstadoEnd(datos, "con end realizados")
            Dim nMarcadas As Integer = ContarFilasEstadoEnd(datos, "marcada para end")
            Dim nRemesa As Integer = ContarFilasEnRemesa(datos)

            MostrarVistaPreviaConsulta11("Mando consulta 11 · END sin producción",
                datos, nRealizados, nMarcadas, nRemesa)

            ' Only an explicit Yes continues to the export; No or closing the box ends the
            ' command.
            If MsgBox($"La vista previa se ha cerrado.{Environment.NewLine}Uniones END sin producción: {datos.Rows.Count.ToString(CultureInfo.InvariantCulture)} (realizados: {nRealizados.ToString(CultureInfo.InvariantCulture)}, marcadas: {nMarcadas.ToString(CultureInfo.InvariantCulture)}, en remesa: {nRemesa.ToString(CultureInfo.InvariantCulture)}){Environment.NewLine}¿Quieres generar el Excel?", vbQuestion + vbYesNo, "Consulta 11 · END sin producción") <> vbYes Then
                Exit Sub
            End If

            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True
            Application.DoEvents()

            ' The name joins the asunto and a second-resolution timestamp, e.g.
            ' end_sin_produccion_<asunto>_<yyyyMMdd_HHmmss>.xlsx, so two runs in the same second
            ' target the same path.
            Dim ruta As String = Path.Combine(Asegurar_directorio_salida($"C:\Solvirel_dodom\consultas_mandos\"),
                            "end_sin_produccion_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" &
                            Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx")
            Dim formatosExcel As New Formatos_Excel(CStr(_asunto), _auth_id, _id_cliente)
            ' DataTable.Copy passes a separate table, leaving datos intact for the row count shown
            ' afterwards.
            Dim excelOK As Boolean = formatosExcel.ExportarDataTableAExcel(
                datos.Copy(),
                ruta,
                "END_sin_produccion",
                "tbl_end_sin_produccion")
            ProgressBar1.Visible = False
            Application.DoEvents()
            UiWait.PrepareForDialog()
            If excelOK Then
                MsgBox($"Excel generado correctamente:{Environment.NewLine}{ruta}{Environment.NewLine}Uniones: {datos.Rows.Count.ToString(CultureInfo.InvariantCulture)}")
            Else
                MsgBox("Se ha producido un error al generar el Excel.")
            End If
        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 11: " & ex.Message)
        Finally
            ' Runs on every exit path, including the early Exit Sub branches, so the bar never
            ' stays visible.
            ProgressBar1.Visible = False
        End Try
    End Sub

    '=================================================================================================================
    '  MI ACTIVIDAD · tareas + consultas.
    '=================================================================================================================

    Private Async Sub OnTareaNueva(sender As Object, e As EventArgs)
        ' A new task with origin type LIBRE.
        Dim ctx As New MiActividadTareasConsultas.ContextoNuevaTarea With {
            .OrigenTipo = "LIBRE"}
        Dim r As String = Await MiActividadDlgTarea.NuevaAsync(Me, FuncionesMiActividad(), _auth_id, _asunto, ctx)
        ' An empty string means no task was created, so the list is reloaded only otherwise.
        If r <> "" Then RecargarTareasMiActividad()
    End Sub

    Private Async Sub OnTareaEditar(sender As Object, e As EventArgs)
        Dim t As MiActividadTareasConsultas.TareaItem = TareaSeleccionada()
        ' Without a selection, the user gets an information message and no dialog opens.
        If t Is Nothing Then
            MessageBox.Show(Me, "Seleccione una tarea.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The list reloads only when the edit dialog returns True.
        If Await MiActividadDlgTarea.EditarAsync(Me, FuncionesMiActividad(), _auth_id, t) Then
            RecargarTareasMiActividad()
        End If
    End Sub

End Class
