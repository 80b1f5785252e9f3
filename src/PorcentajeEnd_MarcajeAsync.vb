' Asynchronous actions for the marking form. Three menu handlers save a UT/Rx override choice
' through one shared method. One helper stores an additional-test note for a union and then
' reloads the operational notes. Another decides how a sampled row that is covered by another
' union's carrier is handled: either it confirms an additional test, or it moves the carrier role
' to the row's union. A context-menu handler opens the pending-task dialog. Every method reads the
' shared `_funciones`, `_asunto` and `_auth_id` state.
Imports JalnoVio.MiActividadEventosWriter
Imports JalnoVio.TrackingConsultas
Imports JalnoVio.UnionesConsultas

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    ''' <summary>
    ''' Each override handler passes a fixed code to `GuardarUtRxOverrideSeleccionAsync`: the empty
    ''' string for automatic, "PAUT" for UT and "Rx" for Rx.
    ''' </summary>
    Private Async Sub OnUtRxOverrideAutomatico(sender As Object, e As EventArgs)
        Await GuardarUtRxOverrideSeleccionAsync("")
    End Sub

    Private Async Sub OnUtRxOverrideUt(sender As Object, e As EventArgs)
        Await GuardarUtRxOverrideSeleccionAsync("PAUT")
    End Sub

    Private Async Sub OnUtRxOverrideRx(sender As Object, e As EventArgs)
        Await GuardarUtRxOverrideSeleccionAsync("Rx")
    End Sub

    ''' <summary>
    ''' Returns the error text from the save. The result is empty both when the inputs are rejected
    ''' and when the note is saved.
    ''' </summary>
    Private Async Function GuardarNotaEnsayoAdicionalUnionEndAsync(idUnion As Integer, idEnd As Integer, notaUsuario As String) As Task(Of String)
        Dim Usuario As String = (If(notaUsuario, "")).Trim()
        Dim cadena As String

        ' A blank note, missing `_funciones`, or a non-positive subject, union or test id skips
        ' the save without a message.
        If Usuario = "" OrElse _funciones Is Nothing OrElse _asunto <= 0 OrElse idUnion <= 0 OrElse idEnd <= 0 Then
            Return ""
        End If

        cadena = PrefijoNotaEnsayoAdicional & Usuario

        Dim amb = ResolverCodigosAmbitoNotaUnion(idUnion)

        ' The scope codes resolved for the union go in as the last two arguments. Item2 of the
        ' result holds any error text.
        Dim RXNota = Await PorcentajeEndNotaOperativaConsultas.GuardarNuevaAsync(_funciones, _auth_id, _asunto, "UNION", cadena, 2, Nothing, idUnion, idEnd, 0, 0, amb.Item1, amb.Item2)
        If RXNota.Item2 <> "" Then
            Return RXNota.Item2
        End If

        ' The notes are reloaded only after a successful save, so the new note shows in the list.
        Await CargarNotasOperativasAsync()

        Return RXNota.Item2
    End Function

    ''' <summary>
    ''' Returns ok, a message, the union ids to refresh, whether the carrier changed, whether an
    ''' additional test was chosen, and its code. Rows that are not covered by sampling return ok
    ''' with an empty list.
    ''' </summary>
    Private Async Function AsegurarPortadorMuestreoFilaAsync(row As DataGridViewRow, idUnion As Integer, idEnd As Integer, pref As String,
                                                      Optional pedirConfirmacion As Boolean = True,
                                                      Optional codIso As String = "", Optional codEnd As String = "") As Task(Of (ok As Boolean, texto As String, idUnionExtra As List(Of Integer), cambiado As Boolean, ensayoAdicional As Boolean, codEnsayoAdicional As String))
        If Not EsFilaMuestreoCubierta(row, pref) Then Return (True, "", New List(Of Integer)(), False, False, "")

        Dim cod = CodUnionPortadorMuestreoFila(row, pref)
        If cod = "" Then Return (False, "No se identificó la unión portadora del grupo de muestreo.", Nothing, False, False, "")

        ' An empty isometric code is filled from the row's "cod_isometrico" cell. An empty test
        ' code is derived from `pref` when `pref` is not blank.
        If codIso = "" Then codIso = Convert.ToString(row.Cells("cod_isometrico").Value, Globalization.CultureInfo.InvariantCulture)
        If codEnd = "" AndAlso Not String.IsNullOrWhiteSpace(pref) Then codEnd = CodEndDesdePref(pref)
        Dim codUnion = CodUnionFilaDetalle(row)

        Dim idPortador = PorcentajeEndMarcajeAcciones.ConsultarIdUnionPorCodAsunto(_funciones, _asunto, cod)
        If idPortador <= 0 Then Return (False, "No se encontró la unión portadora «" & cod & "» en el asunto.", Nothing, False, False, "")

        ' When the carrier needs an additional test, the call fails with a message if confirmation
        ' is disabled. If the user cancels the dialog, it fails with empty text so that the caller
        ' shows nothing.
        If PorcentajeEndMarcajeAcciones.PortadorRequiereEnsayoAdicional(_funciones, idPortador, idEnd, codEnd) Then
            If Not pedirConfirmacion Then Return (False, "La portadora «" & cod & "» ya tiene ensayo en remesa o liberado; requiere confirmación de ensayo adicional.", Nothing, False, False, "")
            Dim est = PorcentajeEndMarcajeAcciones.ResolverEstadoPortadorMuestreo(_funciones, idPortador, idEnd, codEnd)
            Dim macEns = ConfirmarEnsayoAdicionalGrupo(codIso, codUnion, codEnd, cod, est.Item1, est.Item2)
            If Not macEns.Item1 Then Return (False, "", Nothing, False, False, "")
            Return (True, "", New List(Of Integer) From {idUnion}, False, True, macEns.Item2)
        End If

        ' In every other case the user must accept making this union the new carrier. Declining
        ' returns failure with no message.
        If pedirConfirmacion AndAlso MessageBox.Show("Esta unión está cubierta por la portadora «" & cod & "» del mismo grupo/batch." & vbCrLf & vbCrLf & "¿Marcarla como nueva portadora del ensayo?" & vbCrLf & "La unión «" & cod & "» se desmarcará automáticamente.", "Cambiar portadora del grupo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return (False, "", Nothing, False, False, "")

        Dim r = Await PorcentajeEndMarcajeAcciones.CambiarPortadorMuestreoBatchAsync(_funciones, _auth_id, _asunto, idUnion, idEnd, cod, 0)
        If Not r.Item1 Then Return (False, r.Item2, Nothing, False, False, "")

        Dim lista As New List(Of Integer) From {idUnion}
        ' A positive third result that differs from `idUnion` is also refreshed. For example,
        ' union 10 with a returned 7 gives the list {10, 7}.
        If r.Item3 > 0 AndAlso r.Item3 <> idUnion Then lista.Add(r.Item3)
        Return (True, "", lista, True, False, "")
    End Function

    '   Ene2026 - 06:09 - Se copia ena lhoja end no electrico la funcion de anadir tareas Pendientes para poder acceder a los .List correspondient ya que en el funciones se actualiza y podemos acceder a los .list de todas las hojas del asunto
    Private Async Sub OnAnadirTareaPendienteContextual(sender As Object, e As EventArgs)
        ' The task targets are built from the detail row under the context menu. The status label
        ' changes only when the dialog returns a message.
        Dim destinosText = ConstruirDestinosTareaMarcaje(FilaDetalleDelMenuContextual())
        Dim msg = Await MiActividadDlgTarea.NuevaAsync(Me, _funciones, _auth_id, _asunto, destinosText)

        If msg <> "" AndAlso Not lblEstado Is Nothing Then
            lblEstado.Text = msg
        End If
    End Sub

End Class
