' Wires the remesa, informe and batch actions of the END marking form to dialogs, exports and
' database helpers. PDF upload analyses the chosen file, asks the user to confirm the extracted
' data, uploads it, records the result for learning and then tries to open it. The project-wide
' Excel detail and Welding Book exports run on Task.Run; each is guarded by an in-progress flag
' set with Interlocked and reports back through BeginInvoke, checking _cerrando and IsDisposed
' first. The batch summary grid shows one of three views, and a stack of earlier view states lets
' the back button return to them.
Imports System.Data
Imports System.Data.DataView
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Drawing.Printing
Imports System.IO
Imports System.Threading
Imports System.Threading.Tasks


Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form


    ''' <summary>
    ''' Runs analysis and confirmation before the upload, so a cancelled confirmation leaves the
    ''' server untouched. The main END id of the informe is looked up once and reused by both the
    ''' analysis and the learning record.
    ''' </summary>
    Private Sub OnSubirPdfInformeSeleccionado(ByVal sender As Object, ByVal e As EventArgs)
        Dim idInforme = IdInformeSeleccionado()
        If idInforme <= 0 Then
            MessageBox.Show("Seleccione un informe válido en el combo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim rutaPdf = PorcentajeEndInformePdfScan.SeleccionarRutaPdf(Me)
        ' An empty path returns without doing anything further.
        If rutaPdf = "" Then Return
        Dim idEndPrincipalInforme = PorcentajeEndMarcajeAcciones.IdEndPrincipalInforme(_funciones, idInforme)
        Dim analisis = PorcentajeEndInformePdfScan.Analizar(rutaPdf, _funciones, _asunto, idEndPrincipalInforme)
        Dim textoPdfInforme = PorcentajeEndInformePdfScan.LeerTextoPdf(rutaPdf, 2)
        ' The returned tuple supplies the first three values shown in the confirmation dialog.
        Dim valsIniciales = PorcentajeEndMarcajeAcciones.ResolverValoresInicialesConfirmarPdf(_funciones, analisis, idInforme)
        Dim dtLabs = PorcentajeEndAsuntoConsultas.CargarLaboratoriosEnd()
        ' Aquí SÍ se confirman los datos a asignar al informe.
        Dim confirm = PorcentajeEndDlgConfirmarPdf.Mostrar(Me, "Confirmar datos del PDF", analisis, valsIniciales.Item1, valsIniciales.Item2, valsIniciales.Item3, dtLabs, _funciones, False)
        If Not confirm.Aceptado Then Return
        Dim subida = PorcentajeEndMarcajeAcciones.SubirPdfInformeEndDesdeRuta(_asunto, _auth_id, _id_cliente, idInforme, rutaPdf)
        ' A non-blank Item2 is treated as the upload error and stops the flow before anything is
        ' recorded.
        If Not String.IsNullOrWhiteSpace(subida.Item2) Then
            MessageBox.Show(subida.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Learning, the success message and the auto-open only happen when Item1 is positive;
        ' Item1 is passed to both follow-up calls.
        If subida.Item1 > 0 Then
            Dim codIns As String = confirm.CodInforme

            ' --- Aprendizaje por asunto (solo registros; no se asignan en pantalla) ---
            PorcentajeEndInformePdfAprendizaje.RegistrarSubida(_funciones, _auth_id, _asunto, idEndPrincipalInforme,
                idInforme, subida.Item1, rutaPdf, analisis, codIns,
                confirm.IdLaboratorio, confirm.FechaInforme, textoPdfInforme)

            MessageBox.Show("PDF subido correctamente.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Dim errAbrir = PorcentajeEndMarcajeAcciones.AbrirPdfInformeEnd(_asunto, _auth_id, _id_cliente, _funciones, idInforme, False, subida.Item1, Me)
            If Not String.IsNullOrWhiteSpace(errAbrir) Then
                ' The icon is chosen by searching the error text: a "no tiene PDF subido" message
                ' is shown as information, and any other error as a warning.
                Dim iconoAbrir As MessageBoxIcon = If(errAbrir.IndexOf("no tiene PDF subido", StringComparison.OrdinalIgnoreCase) >= 0, MessageBoxIcon.Information, MessageBoxIcon.Warning)
                MessageBox.Show("El PDF se subió pero no se pudo abrir automáticamente:" & vbCrLf & vbCrLf & errAbrir & vbCrLf & vbCrLf & "Use «Ver PDF» para intentarlo de nuevo.", Text, MessageBoxButtons.OK, iconoAbrir)
            End If
        End If
    End Sub

    Private Sub OnExcelRemesaSeleccionada(ByVal sender As Object, ByVal e As EventArgs)
        Dim idRemesa = IdRemesaSeleccionada()
        If idRemesa <= 0 Then
            MessageBox.Show("Seleccione una remesa válida en el combo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The text of the selected remesa in busRemesa is passed along with its id; a non-blank
        ' return is shown as a warning.
        Dim err = PorcentajeEndMarcajeAcciones.GenerarExcelRemesaEnd(_asunto, _auth_id, _id_cliente, idRemesa, busRemesa.TextoSeleccionado)
        If Not String.IsNullOrWhiteSpace(err) Then
            MessageBox.Show(err, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
    End Sub

    Private Sub OnAbrirItemRemesaSeleccionada(ByVal sender As Object, ByVal e As EventArgs)
        Dim idRemesa = IdRemesaSeleccionada()
        If idRemesa <= 0 Then
            MessageBox.Show("Seleccione una remesa válida en el buscador.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        EndRemesaCodItemDialogo.Mostrar(Me, _funciones, idRemesa, busRemesa.TextoSeleccionado)
    End Sub

    ''' <summary>
    ''' Uses the same permission as the Welding Book action.
    ''' </summary>
    Private Sub OnExcelDetalleProyecto(ByVal sender As Object, ByVal e As EventArgs)
        If PermissionGuard.ValidarPermisoFormulario(_permisos, PermisoExcelDetalleProyecto, Me) = False Then Return
        If _asunto <= 0 Then
            MessageBox.Show("Asunto no válido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Only one background export may run at a time; _excelDetalleProyectoEnCurso is 1 while it
        ' is active.
        If Volatile.Read(_excelDetalleProyectoEnCurso) <> 0 Then
            MessageBox.Show("Ya hay una exportación Excel detalle en segundo plano." & vbCrLf & "Espere a que termine o pulse «Detener».", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' No is the default button, so pressing Enter does not start a long export.
        If MessageBox.Show("Se exportará el detalle de uniones de TODO el proyecto (asunto " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & ") en segundo plano." & vbCrLf & vbCrLf & "Puede seguir trabajando; en asuntos grandes puede tardar varios minutos. ¿Continuar?", "Excel detalle · proyecto completo", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then Return
        Dim archivoDestino As String = Nothing
        Using dlg As New SaveFileDialog()
            dlg.Title = "Guardar Excel detalle Marcaje END"
            dlg.Filter = "Excel (*.xlsx)|*.xlsx|Excel 97-2003 (*.xls)|*.xls"
            dlg.DefaultExt = "xlsx"
            dlg.AddExtension = True
            dlg.FileName = "Marcaje_detalle_" & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & "_" & DateTime.Now.ToString("yyyyMMdd_HHmm", Globalization.CultureInfo.InvariantCulture)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            archivoDestino = dlg.FileName
        End Using
        If String.IsNullOrWhiteSpace(archivoDestino) Then Return

        ' When _detalleEndsOcultos is Nothing an empty set is used. The next line copies it into a
        ' new case-insensitive set, so the worker thread reads a snapshot the UI cannot change
        ' during the export.
        Dim visibles As HashSet(Of String) = If(_detalleEndsOcultos, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
        Dim ocultos = New HashSet(Of String)(visibles, StringComparer.OrdinalIgnoreCase)
        ' Form fields and Text are copied into locals on the UI thread. The worker then uses the
        ' values from the moment of the click, and it never reads Text off the UI thread.
        Dim asunto = _asunto
        Dim authId = _auth_id
        Dim idCliente = _id_cliente
        Dim tituloVentana = Text
        ' Each start takes a new token. Any later increment of _excelDetalleProyectoToken makes
        ' ExcelDetalleProyectoCancelado(token) return True, and that is how this run is cancelled.
        Dim token = Interlocked.Increment(_excelDetalleProyectoToken)
        Interlocked.Exchange(_excelDetalleProyectoEnCurso, 1)
        If btExcelDetalleProyecto IsNot Nothing Then btExcelDetalleProyecto.Enabled = False
        If lblEstado IsNot Nothing Then
            lblEstado.Text = "Excel detalle: consulta en segundo plano… (puede seguir trabajando)"
            lblEstado.ForeColor = Color.DarkOrange
        End If
        ActualizarBotonDetener()
        Task.Run(Sub()
            Try
                ' Checked before any work, in case cancellation or closing happened between the
                ' click and the task starting.
                If ExcelDetalleProyectoCancelado(token) OrElse _cerrando Then Return
                ' Progress text from the exporter is posted to the UI thread with BeginInvoke,
                ' because lblEstado must not be touched from the worker thread.
                PorcentajeEndDetalleProyectoExcel.SetMensajeEstadoBg =
                    Sub(txt)
                        If _cerrando Then Return
                        Me.BeginInvoke(CType(Sub() ActualizarEstadoExcelDetalleBg(txt), MethodInvoker))
                    End Sub
                Dim errSalida As String = Nothing
                ' The cancellation lambda is passed so the exporter can poll it during long
                ' queries; it closes over this run's token.
                PorcentajeEndDetalleProyectoExcel.ExportarDetalleAsuntoCompletoXlsx(asunto, authId, idCliente, archivoDestino, Function() ExcelDetalleProyectoCancelado(token), errSalida, ocultos, True)
            Catch ex As Exception
                ' The message is copied before the UI call so that the closure does not capture
                ' the exception object.
                Dim msgEx = ex.Message
                If Not _cerrando AndAlso Not Me.IsDisposed Then
                    Me.BeginInvoke(CType(Sub() MostrarAdvertenciaCarga("El Excel detalle (proyecto) no se pudo completar." & vbCrLf & vbCrLf & msgEx & vbCrLf & "Asunto: " & asunto.ToString(Globalization.CultureInfo.InvariantCulture), tituloVentana, MessageBoxIcon.Warning), MethodInvoker))
                End If
            Finally
                ' The callback is cleared even on failure, so the exporter stops posting to this
                ' form; any error while clearing is ignored so that the flag reset below still
                ' runs.
                Try
                    PorcentajeEndDetalleProyectoExcel.SetMensajeEstadoBg = Nothing
                Catch
                End Try
                ' Resets the flag only if it is still 1, which re-enables new exports whatever way
                ' the task ended.
                Interlocked.CompareExchange(_excelDetalleProyectoEnCurso, 0, 1)
                If Not _cerrando AndAlso Not Me.IsDisposed Then
                    Me.BeginInvoke(CType(Sub()
                        If btExcelDetalleProyecto IsNot Nothing Then btExcelDetalleProyecto.Enabled = True
                        ActualizarBotonDetener()
                        If lblEstado IsNot Nothing Then
                            lblEstado.Text = "Excel detalle: finalizado o cancelado."
                            lblEstado.ForeColor = If(_cerrando, Color.Gray, Color.DarkGreen)
                        End If
                    End Sub, MethodInvoker))
                End If
            End Try
        End Sub)
    End Sub

    ''' <summary>
    ''' True when a newer token has been issued, the form is closing, or it is disposed. For
    ''' example, run 3 sees True as soon as the shared token becomes 4.
    ''' </summary>
    Private Function ExcelDetalleProyectoCancelado(token As Integer) As Boolean
        Return token <> Volatile.Read(_excelDetalleProyectoToken) OrElse _cerrando OrElse Me.IsDisposed
    End Function

    ''' <summary>
    ''' Follows the same pattern as the Excel detail export, with its own _weldingBookEnCurso flag
    ''' but no token, so the only stop conditions are closing or disposal.
    ''' </summary>
    Private Sub OnWeldingBookRapido(ByVal sender As Object, ByVal e As EventArgs)
        If PermissionGuard.ValidarPermisoFormulario(_permisos, PermisoExcelDetalleProyecto, Me) = False Then Return
        If _asunto <= 0 Then
            MessageBox.Show("Asunto no válido.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        If Volatile.Read(_weldingBookEnCurso) <> 0 Then
            MessageBox.Show("Ya hay una generación de Welding Book en segundo plano.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim archivoDestino As String = Nothing
        Using dlg As New SaveFileDialog()
            dlg.Title = "Guardar Welding Book completo"
            dlg.Filter = "Excel (*.xlsx)|*.xlsx"
            dlg.DefaultExt = "xlsx"
            dlg.AddExtension = True
            dlg.FileName = _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & "_WeldingBook_" & DateTime.Now.ToString("yyyyMMdd_HHmm", Globalization.CultureInfo.InvariantCulture)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            archivoDestino = dlg.FileName
        End Using

        If String.IsNullOrWhiteSpace(archivoDestino) Then Return

        Dim asunto = _asunto
        Dim authId = _auth_id
        Dim idCliente = _id_cliente
        Dim tituloVentana = Text
        Dim nombreBase = System.IO.Path.GetFileNameWithoutExtension(archivoDestino)
        Dim carpeta = System.IO.Path.GetDirectoryName(archivoDestino)
        ' The repair-rate workbook is written next to the chosen file with a fixed suffix:
        ' "D:\out\Libro.xlsx" gives "D:\out\Libro_SelriraRepairRate.xlsx".
        Dim archivoRepairRate = System.IO.Path.Combine(carpeta, nombreBase & "_SelriraRepairRate.xlsx")

        Interlocked.Exchange(_weldingBookEnCurso, 1)
        If btWeldingBook IsNot Nothing Then btWeldingBook.Enabled = False
        If lblEstado IsNot Nothing Then
            lblEstado.Text = "Welding Book: generando en segundo plano… (puede seguir trabajando)"
            lblEstado.ForeColor = Color.DarkOrange
        End If
        Task.Run(Sub()
            Try
                If _cerrando OrElse Me.IsDisposed Then Return
                Dim errSalida As String = Nothing
                PorcentajeEndMarcajeAcciones.ExportarWeldingBookCompletoCapturas(asunto, authId, idCliente, archivoDestino, archivoRepairRate, errSalida)
            Catch ex As Exception
                Dim msgEx = ex.Message
                If Not _cerrando AndAlso Not Me.IsDisposed Then
                    Me.BeginInvoke(CType(Sub() MostrarAdvertenciaCarga("El Welding Book no se pudo completar." & vbCrLf & vbCrLf & msgEx & vbCrLf & "Asunto: " & asunto.ToString(Globalization.CultureInfo.InvariantCulture), tituloVentana, MessageBoxIcon.Warning), MethodInvoker))
                End If
            Finally
                ' Clears the in-progress flag only if it is still 1, so a new Welding Book can
                ' start after success or failure.
                Interlocked.CompareExchange(_weldingBookEnCurso, 0, 1)
                If Not _cerrando AndAlso Not Me.IsDisposed Then
                    Me.BeginInvoke(CType(Sub()
                        If btWeldingBook IsNot Nothing Then btWeldingBook.Enabled = True
                        If lblEstado IsNot Nothing Then
                            lblEstado.Text = "Welding Book: finalizado."
                            lblEstado.ForeColor = If(_cerrando, Color.Gray, Color.DarkGreen)
                        End If
                    End Sub, MethodInvoker))
                End If
            End Try
        End Sub)
    End Sub
    ''' <summary>
    ''' A null or blank text falls back to the default in-progress message; the label is always
    ''' orange while this runs.
    ''' </summary>
    Private Sub ActualizarEstadoExcelDetalleBg(texto As String)
        EjecutarEnUi(Sub()
                         If lblEstado Is Nothing Then Exit Sub
                         Dim t = If(texto, "")
                         If String.IsNullOrWhiteSpace(t) Then t = "Excel detalle: consulta en segundo plano… (puede seguir trabajando)"
                         lblEstado.Text = t
                         lblEstado.ForeColor = Color.DarkOrange
                     End Sub)
    End Sub


    Private Sub OnEditarRemesaSeleccionada(ByVal sender As Object, ByVal e As EventArgs)
        Dim idRemesa = IdRemesaSeleccionada()
        If idRemesa <= 0 Then
            MessageBox.Show("Seleccione una remesa en el buscador para editarla.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The combo is refreshed with the same id so the edited remesa stays selected with its new
        ' data.
        Dim res = PorcentajeEndDlgEditarRemesa.Mostrar(Me, _funciones, _auth_id, idRemesa)
        If res.Guardado Then
            RefrescarComboRemesaMarcaje(idRemesa)
            MessageBox.Show("Remesa actualizada: " & res.CodRemesa, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Ignored while the form is loading, and refused unless the inspector-per-test schema exists
    ''' in the database.
    ''' </summary>
    Private Sub OnAsignarInspectorRemesa(ByVal sender As Object, ByVal e As EventArgs)
        If _cargando Then Return
        If Not PorcentajeEndRemesaInspectores.EsquemaInspectorEnRiDisponible() Then
            MessageBox.Show("El modelo de inspector por ensayo no está desplegado en BD.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim idRemesa = IdRemesaSeleccionada()
        If idRemesa <= 0 Then
            MessageBox.Show("Seleccione una remesa en el buscador.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Stays Nothing when no grid rows are selected, or when neither lookup below returns ids;
        ' in that case Nothing is passed on to the assignment.
        Dim soloIdsRi As List(Of Long) = Nothing
        If dgvDetalle IsNot Nothing AndAlso dgvDetalle.SelectedRows.Count > 0 Then
            Dim idEndRef = IdEndPct100Seleccionado()
            Dim prefRef = PrefEndDesdeCodEndSeleccionado()
            Dim paresSeleccion As New List(Of (Integer, Integer))()
            ' Rows are sorted by grid index because SelectedRows follows selection order, not
            ' display order.
            For Each row As DataGridViewRow In dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().OrderBy(Function(r) r.Index)
                Dim idUnion = EnteroCelda(row, "id_union")
                Dim idEnd = EnteroCelda(row, "id_end")
                ' In the pivot layout the END id is read from a prefixed column: a prefix "RX"
                ' reads "RX_id_end". If that column gives zero or less, the id of the selected END
                ' reference is used instead.
                If EsDetallePivotGrid() Then
                    idEnd = EnteroCelda(row, (prefRef & "_id_end"))
                    If idEnd <= 0 Then idEnd = idEndRef
                ElseIf idEnd <= 0 Then
                    idEnd = idEndRef
                End If
                ' Pairs with a non-positive union or END id are dropped.
                If idUnion > 0 AndAlso idEnd > 0 Then paresSeleccion.Add((idUnion, idEnd))
            Next
            ' The lookup with True is tried first; if it returns ids, only those tests are
            ' assigned.
            Dim sinAsignar = PorcentajeEndRemesaInspectores.IdsRiDeParesEnRemesa(idRemesa, paresSeleccion, True)
            If sinAsignar.Count > 0 Then
                soloIdsRi = sinAsignar
            Else
                ' Otherwise the lookup with False is used, and the user must confirm before those
                ' tests are reassigned.
                Dim conOtroInspector = PorcentajeEndRemesaInspectores.IdsRiDeParesEnRemesa(idRemesa, paresSeleccion, False)
                If conOtroInspector.Count > 0 Then
                    If MessageBox.Show(Me, "Las filas seleccionadas ya tienen inspector o no están sin asignar." & vbCrLf & _
                        "¿Reasignar inspector a " & conOtroInspector.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " ensayo(s)?", _
                        "Asignar inspector", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                    soloIdsRi = conOtroInspector
                End If
            End If
        End If
        Dim upd = PorcentajeEndRemesaInspectores.AsignarInspectorHistoricoUi(Me, idRemesa, soloIdsRi, _auth_id)
        ' A True Item3 returns with no message at all; a non-blank Item2 is shown as a warning;
        ' otherwise Item1 is the count of updated tests.
        If upd.Item3 Then Return
        If Not String.IsNullOrWhiteSpace(upd.Item2) Then
            MessageBox.Show(upd.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        MessageBox.Show(upd.Item1.ToString(Globalization.CultureInfo.InvariantCulture) & " ensayo(s) actualizados con inspector.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub
    Private Sub OnEditarInformeSeleccionado(ByVal sender As Object, ByVal e As EventArgs)
        Dim idInforme = IdInformeSeleccionado()
        If idInforme <= 0 Then
            MessageBox.Show("Seleccione un informe en el buscador para editarlo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim res = PorcentajeEndDlgEditarInforme.Mostrar(Me, _funciones, _auth_id, idInforme)
        If res.Guardado Then
            ' Re-selects the same informe in the combo after saving so the grid reflects the edit.
            RefrescarComboInformeMarcaje(idInforme)
            MessageBox.Show("Informe actualizado: " & res.CodInforme, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' The button is hidden, not disabled, when the user lacks the revert-rejection permission.
    ''' </summary>
    Private Sub AplicarVisibilidadRevertirRechazo()
        If btRevertirRechazo IsNot Nothing Then btRevertirRechazo.Visible = PermissionGuard.TienePermiso(_permisos, PermisoRevertirRechazo)
    End Sub

    ''' <summary>
    ''' Nothing entries are skipped. Buttons must have UseVisualStyleBackColor turned off, or the
    ''' theme draws over the assigned BackColor; the same applies in the two helpers below.
    ''' </summary>
    Private Shared Sub AplicarEstiloGrupoRemesa(ParamArray ctrls() As Control)
        For Each c In ctrls
            If c IsNot Nothing Then
                c.BackColor = PorcentajeEndGridEstilo.ColorUiFondoRemesa
                If TypeOf c Is Button Then DirectCast(c, Button).UseVisualStyleBackColor = False
            End If
        Next
    End Sub

    Private Shared Sub AplicarEstiloGrupoInforme(ParamArray ctrls() As Control)
        For Each c In ctrls
            If c IsNot Nothing Then
                c.BackColor = PorcentajeEndGridEstilo.ColorUiFondoInforme
                If TypeOf c Is Button Then DirectCast(c, Button).UseVisualStyleBackColor = False
            End If
        Next
    End Sub

    Private Shared Sub AplicarEstiloGrupoBatch(ParamArray ctrls() As Control)
        For Each c In ctrls
            If c IsNot Nothing Then
                c.BackColor = PorcentajeEndGridEstilo.ColorUiFondoBatch
                If TypeOf c Is Button Then DirectCast(c, Button).UseVisualStyleBackColor = False
            End If
        Next
    End Sub


    ''' <summary>
    ''' An open informe-areas window is reused only if its activity tab is available. Otherwise it
    ''' is closed and a new one is opened.
    ''' </summary>
    Private Sub OnAbrirInformeAreas(ByVal sender As Object, ByVal e As EventArgs)
        If Not PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_porcentajeend_informeareas", Me) Then Return
        For Each frm As Form In Application.OpenForms
            If frm.Name = "PorcentajeEnd_InformeAreas" Then
                Dim ia = TryCast(frm, PorcentajeEnd_InformeAreas)
                If ia IsNot Nothing AndAlso ia.PestanaActividadDisponible() Then
                    frm.Activate()
                    ia.RefrescarDesdeMarcaje()
                    ia.SeleccionarTabActividadPublico()
                    Return
                Else
                    frm.Close()
                    ' The loop stops right after Close because closing a form changes
                    ' Application.OpenForms while it is being enumerated.
                    Exit For
                End If
            End If
        Next
        ' formllamador lets the new window call back into this form, for example through
        ' ObtenerFiltroInformeAreas.
        Dim f As New PorcentajeEnd_InformeAreas With {._asunto = _asunto, ._auth_id = _auth_id, ._id_cliente = _id_cliente, .formllamador = Me}
        f.Show()
    End Sub

    ''' <summary>
    ''' Builds the filter from the current UI detail filters, with an empty third argument, and
    ''' takes AmbitoCampoTaller from the asunto's liberation configuration, which is loaded on each
    ''' call.
    ''' </summary>
    Public Function ObtenerFiltroInformeAreas() As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
        Dim filtroMarc = ConstruirFiltroMarcajeDesdeUi(_filtroIsoDetalle, _filtroEndDetalle, "", _filtroCircuitoDetalle)
        Dim cfgLib = PorcentajeEndAsuntoConsultas.CargarConfigLiberacionEnd(_asunto)
        Return New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas With {
            .IdAsunto = _asunto,
            .IdContratoUnidad = filtroMarc.IdContratoUnidad,
            .NombreTecnico = filtroMarc.NombreTecnico,
            .CampoTaller = filtroMarc.CampoTaller,
            .CodIsometrico = filtroMarc.CodIsometrico,
            .CodCircuito = filtroMarc.CodCircuito,
            .CodEnd = filtroMarc.CodEnd,
            .AmbitoCampoTaller = cfgLib.AmbitoCampoTaller
        }
    End Function

    ''' <summary>
    ''' Finds an open window by Name "Ensayos" and focuses it. Only a newly created one receives the
    ''' asunto, the user, the client and the permissions.
    ''' </summary>
    Private Sub OnAbrirEnsayos(ByVal sender As Object, ByVal e As EventArgs)
        Dim ens As Ensayos = Nothing
        For Each frm As Form In Application.OpenForms
            If frm.Name = "Ensayos" Then
                ens = CType(frm, Ensayos)
                Exit For
            End If
        Next
        If ens Is Nothing Then
            ens = New Ensayos
            ens.asunto_ = _asunto
            ens._auth_id = _auth_id
            ens.id_cliente_ = _id_cliente
            PermissionGuard.PropagarPermisos(ens, _permisos, _permisos_cptcn)
            ens.Show()
        Else
            ens.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Binds the top-level view. It does not change _resumenBatchVista, so the back button reflects
    ''' whatever view state the caller set.
    ''' </summary>
    Private Sub MostrarResumenBatchTotal(ByVal dt As DataTable)
        gbResumenBatchAmbito.Text = "Resumen batches (clic en celda · desglosa por tipo END)"
        dgvResumenBatchAmbito.Tag = "pe_resumen_batch_total"
        dgvResumenBatchAmbito.DataSource = dt
        ActualizarBotonVolverResumenBatch()
    End Sub

    ''' <summary>
    ''' When pushPila is True, the current view, group, batch and END are saved first so the back
    ''' button can restore them. The batch number is cleared because a list has no single batch.
    ''' </summary>
    Private Sub MostrarListadoBatchGrupo(ByVal grupo As String, ByVal codEnd As String, ByVal dt As DataTable, ByVal pushPila As Boolean)
        If pushPila Then
            _pilaResumenBatch.Push(New ResumenBatchPilaItem With {
                .Vista = _resumenBatchVista,
                .Grupo = _resumenBatchGrupoActivo,
                .BatchNo = _resumenBatchNoActivo,
                .CodEnd = _resumenBatchEndActivo
            })
        End If
        _resumenBatchVista = "listado"
        _resumenBatchGrupoActivo = grupo
        _resumenBatchNoActivo = ""
        _resumenBatchEndActivo = codEnd
        ' The END part is omitted when codEnd is blank: group "A" with END "RX" gives "Batches · A
        ' · RX", and with no END it gives "Batches · A".
        gbResumenBatchAmbito.Text = "Batches · " & grupo & If(String.IsNullOrWhiteSpace(codEnd), "", " · " & codEnd)
        dgvResumenBatchAmbito.Tag = "pe_listado_batch"
        dgvResumenBatchAmbito.DataSource = dt
        ActualizarBotonVolverResumenBatch()
    End Sub

    ''' <summary>
    ''' Does not push to the stack and keeps the active group, so going back returns to the list of
    ''' that group.
    ''' </summary>
    Private Sub MostrarDetalleBatchResumen(ByVal batchNo As String, ByVal codEnd As String, ByVal dt As DataTable)
        _resumenBatchVista = "detalle"
        _resumenBatchNoActivo = batchNo
        _resumenBatchEndActivo = codEnd
        gbResumenBatchAmbito.Text = "Uniones batch " & batchNo & If(String.IsNullOrWhiteSpace(codEnd), "", " · " & codEnd)
        dgvResumenBatchAmbito.Tag = "pe_batch_detalle_panel"
        dgvResumenBatchAmbito.DataSource = dt
        ActualizarBotonVolverResumenBatch()
    End Sub

    ''' <summary>
    ''' "detalle" shows the batch, plus " · END" when one is set; "listado" shows a return to the
    ''' summary; any other value hides the button.
    ''' </summary>
    Private Sub ActualizarBotonVolverResumenBatch()
        Select Case _resumenBatchVista
            Case "detalle"
                btVolverResumenBatch.Visible = True
                Dim t = _resumenBatchNoActivo
                If Not String.IsNullOrWhiteSpace(_resumenBatchEndActivo) Then
                    t &= " · " & _resumenBatchEndActivo
                End If
                btVolverResumenBatch.Text = "← " & t
            Case "listado"
                btVolverResumenBatch.Visible = True
                btVolverResumenBatch.Text = "← Resumen"
            Case Else
                btVolverResumenBatch.Visible = False
                btVolverResumenBatch.Text = "← Resumen"
        End Select
    End Sub

    Private Sub EnlazarGridClasificacion(ByVal dgv As DataGridView, ByVal dt As DataTable, ByVal tieneDatos As Boolean)
        ' The grid is cleared when there is no data or the table is Nothing, so old rows never
        ' stay visible.
        dgv.DataSource = If(tieneDatos AndAlso dt IsNot Nothing, dt, Nothing)
    End Sub

    ''' <summary>
    ''' An empty or missing table gives "—". Otherwise each distinct formatted percentage is shown
    ''' once, joined by " · ". They are sorted as text, not by number, so "10" comes before "5".
    ''' </summary>
    Private Shared Function TextoPorcentajes(ByVal dtClasif As DataTable) As String
        If dtClasif Is Nothing OrElse dtClasif.Rows.Count = 0 Then Return "—"
        Dim nums = dtClasif.AsEnumerable().Select(Function(r) FormatearPorcentaje(r("porcentaje"))).Distinct().OrderBy(Function(x) x).ToList()
        Return String.Join(" · ", nums)
    End Function

End Class
