' Handlers behind the circuit form's punch-list export and dossier actions. The punch-list export
' builds a CircuitoPunchListDoc from the form's asunto, auth and client ids and generates it off
' the UI thread. It then reports the row count and opens the output folder. Each dossier handler
' validates its selection and then calls EjecutarEmisionDosierAsync with a section list (Nothing
' for complete) and a mode label. EjecutarConsulta loads the asunto's non-deleted faults into a
' DataTable.
Imports MySqlConnector

Partial Public Class Gestion_Circuitos
    Inherits Form

    Private Async Sub imprimir_excel_lista_faltas(ByVal sender As Object, ByVal e As EventArgs)
        ' Evaluated on the UI thread before the task starts, so the background lambda only
        ' captures the resulting value.
        Dim resultado = Me.SoloClienteImpresionFaltas()
        Dim asunto As Integer = Me._asunto
        Dim doc As New CircuitoPunchListDoc(asunto, CInt(Me._auth_id), CInt(Me._id_cliente))

        ' The cursor is reset in Finally, so an exception from generation still restores it before
        ' propagating out of the Async Sub.
        Me.Cursor = Cursors.WaitCursor
        Dim res As CircuitoPunchListDoc.Resultado = Nothing
        Try
            res = Await Task.Run(Function() doc.GenerarPunchList(resultado))
        Finally
            Me.Cursor = Cursors.Default
        End Try

        ' A Nothing result or an empty path counts as failure. The generator's Aviso is shown when
        ' present, otherwise a generic message.
        If res Is Nothing OrElse res.RutaXlsx = "" Then
            MsgBox(If(res IsNot Nothing AndAlso res.Aviso <> "", res.Aviso, "No se pudo generar el punch list."))
            Return
        End If
        ' Filas uses "N0" in the current culture, e.g. 1234 becomes "1,234" under en-US.
        Dim msg As String = "Punch list generado: " & IO.Path.GetFileName(res.RutaXlsx) &
        " (" & res.Filas.ToString("N0", Globalization.CultureInfo.CurrentCulture) & " faltas)"
        If res.Aviso <> "" Then msg &= vbCrLf & res.Aviso
        ' Abrir la carpeta, no el fichero.
        Try
            ' Any failure launching Explorer is swallowed so the summary message below is still
            ' shown.
            Process.Start("explorer.exe",
        IO.Path.GetDirectoryName(res.RutaXlsx))
        Catch
        End Try
        MsgBox(msg)
    End Sub


    ' Carga el DataTable con las faltas del asunto ordenadas por circuito.
    Private Async Function EjecutarConsulta() As Task(Of DataTable)
        Dim fDatos As New Funciones(Me._asunto, Me._auth_id, Me._id_cliente)
        Dim dt As New DataTable
        ' Nothing in this function awaits, so despite Async it runs synchronously on the calling
        ' thread.
        Dim conexion As String = (New Conexion(Nothing)).ConnectionStringCompleta
        Using cn As New MySqlConnection(conexion)
            cn.Open()
            ' Filtering on c.id_asunto after the LEFT JOIN drops faults whose circuit is missing
            ' or deleted. GROUP BY on the fault id keeps one row per fault if the joins multiply
            ' rows.
            Dim sql As String =
    "SELECT f.id_circ_faltas
, f.id_circuito
, " & CircuitoReferencia.SqlReferenciaInterna("c") & " AS cod_circuito
, f.f_falta
, f.tipo_falta as tipo
, f.origen
, " & CircuitoReferencia.SqlExprAbiertaPorFalta("f", "cc", "e1") & " as abierta_por
, f.descripcion
, CONCAT(e2.apellidos, ', ', e2.nombre) as resp_cierre
, f.f_cierre
, f.ok_calidad
FROM DodoM_circuitos_faltas as f
LEFT JOIN gstpr_wm_circuitos as c on c.id_circuito=f.id_circuito AND c.f_eliminar IS NULL
" & CircuitoReferencia.SqlLeftJoinContratoClienteAsunto("c", "cc") & "
LEFT JOIN empleados as e1 on e1.cod_empleado=f.abierta_por
LEFT JOIN empleados as e2 on e2.cod_empleado=f.resp_cierre
WHERE f.f_eliminar IS NULL AND c.id_asunto = @id_asunto
GROUP BY f.id_circ_faltas ORDER BY cod_circuito, origen, tipo"

            Dim cmd As New MySqlConnector.MySqlCommand(sql, cn)
            ' Only the asunto is bound as a parameter; the CircuitoReferencia fragments are
            ' concatenated into the SQL text.
            cmd.Parameters.AddWithValue("@id_asunto", Me._asunto)
            Using da As MySqlConnector.MySqlDataReader = cmd.ExecuteReader()
                dt.Load(da)
            End Using
        End Using
        Return dt
    End Function

    Private Async Sub OnDosierAccionDetalle(sender As Object, e As EventArgs)
        ' A Tag of Nothing becomes "", which like any unknown value falls to Case Else and does
        ' nothing.
        Dim accion As String = Convert.ToString(Me._btDetalleAccion.Tag)
        Select Case accion
            Case "MAPEO" : Me.OnDosierMapeoCover(sender, e)
            Case "UPLOAD" : Await Me.OnDosierUploadInternoAsync()
            Case "GENERAR" : Await Me.OnDosierGenerarIndividualAsync()
            Case Else
        End Select
    End Sub

    Private Async Sub OnDosierGenerarCompleto(sender As Object, e As EventArgs)
        If Not Me.ConfirmarPuedeEmitir() Then Exit Sub
        ' Nothing as the section list distinguishes complete emission from the partial and
        ' individual paths.
        Await Me.EjecutarEmisionDosierAsync(Nothing, "COMPLETO")
    End Sub

    Private Async Sub OnDosierGenerarParcial(sender As Object, e As EventArgs)
        Dim codigos = Me.CodigosSeccionesMarcadas()
        If codigos.Count = 0 Then
            MsgBox("Marque al menos un documento (ademas del Cover) para la emision parcial.")
            Exit Sub
        End If
        Await Me.EjecutarEmisionDosierAsync(codigos, "PARCIAL")
    End Sub


    ' Emitir UNA SOLA seccion de la fila activa.
    Private Async Function OnDosierGenerarIndividualAsync() As Task
        Dim codSeccion = Me.CodigoSeccionFilaActiva()
        ' The comparison ignores case, so "cover" is rejected just like "COVER".
        If String.IsNullOrWhiteSpace(codSeccion) OrElse
            String.Equals(codSeccion, "COVER", StringComparison.OrdinalIgnoreCase) Then
            MsgBox("Seleccione un documento generable.")
            Exit Function
        End If
        Await Me.EjecutarEmisionDosierAsync(New List(Of String) From {codSeccion}, "INDIVIDUAL")
    End Function


    ' Sube el fichero al gestor interno sobre el tipo de fichero de la seccion
    ' y recarga el panel del dosier.
    Private Async Function OnDosierUploadInternoAsync() As Task
        Dim fila = Me.FilaSeccionActiva()
        If fila Is Nothing Then
            MsgBox("Seleccione una seccion de tipo UPLOAD.")
            Exit Function
        End If
        If Not String.Equals(Convert.ToString(fila("origen")),
        "UPLOAD", StringComparison.OrdinalIgnoreCase) Then
            MsgBox("Esta seccion no es de upload.")
            Exit Function
        End If
        Dim idTipoFichero As Integer = 0
        ' TryParse leaves 0 on a missing or non-numeric value, which the check below then rejects.
        Integer.TryParse(Convert.ToString(fila("id_tipo_fichero")), idTipoFichero)
        If idTipoFichero <= 0 Then
            MsgBox("La seccion no tiene tipo de fichero de gestor.")
            Exit Function
        End If
        ' A throwaway Button carries the file type id in Tag, with a left-click MouseEventArgs, so
        ' the existing upload handler can be reused.
        Dim sender As New Button()
        sender.Tag = idTipoFichero
        Me.subir_documento_circuito(sender, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        ' The upload handler is not awaited. This fixed 300 ms pause is the only gap before the
        ' panel is reloaded.
        Await Task.Delay(300)
        Me.CargarPanelDosierConfig(Me.CircuitoActivoId())
    End Function


End Class
