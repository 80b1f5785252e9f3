' Loads the circuit form's tab pages on demand, builds composite dossiers for the marked circuits,
' and uploads circuit documents from per-type buttons. A tab loads only if the load generation and
' active circuit still match the request, and it is then flagged as loaded. Dossier generation
' takes one of two paths, depending on whether the generator has a template. Without one, it falls
' back to the older data-gathering routine. Heavy work runs through Task.Run, and the results come
' back to the UI thread for messages and refreshes.
Imports System.IO
Imports System.Net.Mail
Imports iTextSharp.text.pdf
Imports NPOI.SS.UserModel
Imports MySql.Data.MySqlClient
Partial Public Class Gestion_Circuitos
    Inherits Form

    Private Async Function CargarPestanaSiPendienteAsync(tp As TabPage, idCircuito As Integer, gen As Integer, Optional origen As String = "clic") As Task
        ' Returns when the request is stale: the generation counter moved on or another circuit
        ' became active. It also returns when the tab is already loaded, so repeated tab clicks do
        ' no work.
        If tp Is Nothing OrElse idCircuito <= 0 OrElse gen <> _cargaCircuitoGen OrElse CircuitoActivoId() <> idCircuito OrElse PestanaYaCargada(tp) Then Return

        If Object.ReferenceEquals(tp, tp_circuito) Then
            ' The steps are awaited one after another in this fixed order, each timed under its
            ' own label together with the origin. If any step throws, the steps after it are
            ' skipped.
            Await MedirPasoCargaCircuitoAsync("circuito.paso.alias", idCircuito, origen, Function() CargarPestanaAliasCircuitoAsync(idCircuito))
            Await MedirPasoCargaCircuitoAsync("circuito.paso.fechas", idCircuito, origen, Function() CargarPestanaFechasCircuitoAsync(idCircuito))
            Await MedirPasoCargaCircuitoAsync("circuito.paso.pruebas", idCircuito, origen, Function() CargarPestanaPruebasCircuitoAsync(idCircuito))
            Await MedirPasoCargaCircuitoAsync("circuito.paso.documentos", idCircuito, origen, Function() CargarPestanaDocumentosCircuitoAsync(idCircuito))
            Await MedirPasoCargaCircuitoAsync("circuito.paso.notas", idCircuito, origen, Function() CargarPestanaNotasCircuitoAsync())
            Await MedirPasoCargaCircuitoAsync("circuito.paso.log", idCircuito, origen, Function() CargarPestanaLogCircuitoAsync())
            ' The flag is set only after all six steps finish, so a failed load leaves the tab
            ' unflagged and a later call retries it.
            _tabCircuitoCargada = True
        ElseIf Object.ReferenceEquals(tp, tp_isometricos) Then
            Await MedirPasoCargaCircuitoAsync("circuito.refrescar_isos", idCircuito, origen, Function() RefrescarIsometricosAsync(idCircuito))
            _tabIsosCargada = True
        ElseIf Object.ReferenceEquals(tp, tp_faltas) Then
            Await MedirPasoCargaCircuitoAsync("circuito.paso.faltas", idCircuito, origen, Function() RefrescarFaltasImpresionAsync(idCircuito))
            _tabFaltasCargada = True
        ElseIf Object.ReferenceEquals(tp, tp_ddcc) Then
            Await MedirPasoCargaCircuitoAsync("circuito.paso.ddcc", idCircuito, origen, Function() RefrescarLineasBaseAsync(idCircuito))
            _tabDdccCargada = True
        ElseIf Object.ReferenceEquals(tp, tp_dosier_config) Then
            Await MedirPasoCargaCircuitoAsync("circuito.paso.dosier", idCircuito, origen, Function() RefrescarConfigDosierAsync(idCircuito))
            _tabDosierCargada = True
        Else
            Return
        End If
    End Function
    'DOSIER COMPUESTO

    Private Async Function generar_dosier_compuesto_async(generador As CircuitoDosierCompuesto) As Task
        Dim seleccion = CircuitosMarcados()
        If seleccion.Count = 0 Then
            MsgBox("No hay circuitos seleccionados. Proceso cancelado")
            Return
        End If

        ' Parsing uses the invariant culture. An entry that is not an integer throws here, before
        ' any circuit is processed and outside the per-circuit error handling.
        Dim ids As New List(Of Integer)
        For Each s In seleccion
            ids.Add(Integer.Parse(s, System.Globalization.CultureInfo.InvariantCulture))
        Next

        Dim soloVisibles = SeleccionarAlcanceFaltasImpresion()
        ' Nothing means the user cancelled the choice of scope, so generation is abandoned without
        ' a message.
        If soloVisibles Is Nothing Then Return

        Dim generados As New List(Of String)
        Dim avisos As New List(Of String)
        Dim dirSalida As String = ""

        Cursor = Cursors.WaitCursor
        Try
            ' Circuits are generated one at a time on the thread pool. An exception for one
            ' circuit becomes a warning line, and the loop continues with the next.
            For Each id In ids
                Try
                    Dim res = Await Task.Run(Function() generador.Generar(id, soloVisibles))
                    ' An empty path means no PDF was produced. dirSalida keeps the folder of the
                    ' last PDF produced: if circuits 5 and 7 both succeed, Explorer opens the
                    ' folder of circuit 7's file.
                    If res.RutaPdf <> "" Then
                        generados.Add(Path.GetFileName(res.RutaPdf) & " (" & res.SeccionesOk & " secciones)")
                        dirSalida = Path.GetDirectoryName(res.RutaPdf)
                    End If
                    If res.Avisos IsNot Nothing AndAlso res.Avisos.Count > 0 Then
                        avisos.AddRange(res.Avisos.Select(Function(a) "Circ " & id & ": " & a))
                    End If
                Catch ex As Exception
                    avisos.Add("Circ " & id & ": " & ex.Message)
                End Try
            Next
        Finally
            Cursor = Cursors.Default
        End Try

        Dim resumen As String = ""
        If generados.Count > 0 Then
            resumen = "Dosier compuesto generado (" & generados.Count & "):" & vbCrLf & String.Join(vbCrLf, generados)
            Try
                ' Any failure to open Explorer is ignored, so the summary is still shown.
                Process.Start("explorer.exe", dirSalida)
            Catch
            End Try
        End If
        If avisos.Count > 0 Then
            ' Warnings are deduplicated and appended after a blank line when the summary already
            ' lists generated files.
            resumen &= If(resumen <> "", vbCrLf & vbCrLf, "") & String.Join(vbCrLf, avisos.Distinct())
        End If
        If resumen = "" Then resumen = "No se generó ningún dosier."
        MsgBox(resumen)
    End Function

    Private Async Sub generar_dosier_calidad(sender As Object, e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim snrf As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim inner As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", _asunto, "trm")
        Dim btn As New Button
        btn = sender
        'DDCC leídas desde BD (circuitos_lineas_base), una página por sección.
        Dim generador As New CircuitoDosierCompuesto(_asunto, CInt(_auth_id), CInt(_id_cliente))
        ' With a template, the composite per-circuit generator is used. Otherwise the older bulk
        ' routine runs on a background thread, and its errors are shown in a message box.
        If generador.TienePlantilla() Then
            Await generar_dosier_compuesto_async(generador)
        Else
            'Sin plantilla (el signatario no ha generado aún): comportamiento anterior
            Dim doc As String = ""
            Try
                Await Task.Run(Async Function()
                                   Await New GeneracionDosier With {.formulario = Me, .func = fn, .InnerJoinUnionesSpool = inner}.ObtenerDatosCircuitos()
                               End Function)
            Catch ex As Exception
                MessageBox.Show(doc & ": " & ex.Message)
            End Try
        End If
    End Sub

    Public Async Sub subir_documento_circuito(sender As Button, e As MouseEventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = sender
        ' The button's Tag carries the document type id passed to the upload.
        Dim id As Integer = bt.Tag
        Dim visibilidades As New Hashtable
        Dim sel_ensayo As Integer = -1
        ' The upload and the refresh after it both target the circuit active when the click
        ' happened.
        sel_ensayo = CircuitoActivoId()

        Dim clic_derecho = False
        If e.Button = MouseButtons.Left Then
            Try
                Await Task.Run(Sub()
                                   Dim subida As New SubidaDocumentoCircuito With {.func = fn, .id_tipo_fichero = id, .circ_sel = sel_ensayo, .var = visibilidades, .formulario = Me}
                                   subida.SubirDocumento()
                               End Sub)
                ' Runs back on the UI thread after the background upload completes, reloading the
                ' document list of that circuit.
                datos_circuitos_individuales_documentos(sel_ensayo)
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        ElseIf e.Button = MouseButtons.Right Then
            ' Only the button whose Tag is 94 offers a right-click menu, which triggers document
            ' generation.
            If bt.Tag = 94 Then
                Dim cms As New ContextMenuStrip
                Dim crear_documento_menu As New ToolStripMenuItem("Generar Documento")
                cms.Items.Add(crear_documento_menu)
                cms.Show(bt, 0, bt.Height)
                AddHandler crear_documento_menu.Click, AddressOf opciones_documentos_protocolo
                ' Disposal is queued with BeginInvoke so that the menu is released only after its
                ' Closed event has finished processing.
                AddHandler cms.Closed, Sub() Me.BeginInvoke(New MethodInvoker(AddressOf cms.Dispose))
            End If
        End If
    End Sub

End Class
