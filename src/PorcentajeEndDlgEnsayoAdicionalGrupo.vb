' Asks the user whether to mark an extra test on a joint whose group or batch is already covered
' by a carrier joint that is planned for testing or already tested, and collects a mandatory
' operational note. Mostrar normalizes the inputs, builds a modal dialog and runs it through
' EjecutarEnUi so it is shown on the owner's UI thread. The Marcar click handler and the dialog's
' close result both write into the one Resultado that Mostrar returns. TextoEstadoLegible supplies
' the state text when the caller passes no visible state. Nothing is stored here; the caller acts
' on the returned note.
Option Strict On
Option Explicit On

''' <summary>
''' Ensayo adicional sobre una unión que ya pertenece a un grupo/batch con unión portadora ensayada
''' (previsto o ya ensayado). No modifica la portadora: solo informa y pide nota operativa.
''' </summary>
Public NotInheritable Class PorcentajeEndDlgEnsayoAdicionalGrupo

    ''' <summary>
    ''' Defaults to Cancelado = True with an empty note, so any path that never reaches the Marcar
    ''' handler reads as a cancellation.
    ''' </summary>
    Public NotInheritable Class Resultado
        Public Property Cancelado As Boolean = True
        Public Property Nota As String = ""
    End Class

    Public Shared Function Mostrar(owner As Form, codIso As String, codUnion As String, codEnd As String,
                                   codPortador As String, estadoPortadorCod As String,
                                   estadoPortadorVisible As String) As Resultado

        Dim res As New Resultado
        ' Each input is turned from Nothing into an empty string and trimmed, so the message never
        ' contains Nothing; the state code is also lower-cased to match the keys in
        ' TextoEstadoLegible.
        Dim codIsoL As String = (If(codIso, "")).Trim()
        Dim codUnionL As String = (If(codUnion, "")).Trim()
        Dim codEndL As String = (If(codEnd, "")).Trim()
        Dim codPortL As String = (If(codPortador, "")).Trim()
        Dim estCod As String = (If(estadoPortadorCod, "")).Trim().ToLowerInvariant()
        Dim estVis As String = (If(estadoPortadorVisible, "")).Trim()
        ' Falls back to the readable text of the code: code "informe_rechazado" gives "Con
        ' informe". An empty code gives an empty text, which later drops the "(estado: …)" part
        ' from the message.
        If estVis = "" Then estVis = TextoEstadoLegible(estCod)

        ' Control.Invoke is synchronous, so res is fully set when Mostrar returns, even when it is
        ' called from a worker thread.
        EjecutarEnUi(owner,
            Sub()
                Using dlg As New Form()
                    dlg.Text = "Ensayo adicional en unión del grupo"
                    dlg.FormBorderStyle = FormBorderStyle.FixedDialog
                    dlg.StartPosition = FormStartPosition.CenterParent
                    dlg.MinimizeBox = False
                    dlg.MaximizeBox = False
                    dlg.ClientSize = New Size(520, 300)
                    If owner IsNot Nothing Then dlg.Owner = owner

                    Dim lblInfo As New Label With {
                        .Left = 12, .Top = 12, .Width = 496, .Height = 118,
                        .Text = codIsoL & " · unión " & codUnionL & " · END " & codEndL & vbCrLf & vbCrLf &
                                "Esta unión pertenece a un grupo/batch que ya está previsto para ensayo o ya ensayado por la unión portadora «" &
                                codPortL & "»" &
                                If(estVis <> "", " (estado: " & estVis & ")", "") & "." &
                                vbCrLf & vbCrLf &
                                "¿Desea marcar un ensayo adicional en esta unión?" & vbCrLf &
                                "La unión portadora no se modificará."
                    }

                    Dim lblNota As New Label With {.Left = 12, .Top = 138, .Width = 496,
                                                    .Text = "Nota operativa (obligatoria, unión/END):"}
                    ' Evaluates to 172, the maximum note length the box accepts.
                    Dim maxNota As Integer = Math.Max(20, 172)
                    Dim txtNota As New TextBox With {
                        .Left = 12, .Top = 158, .Width = 496, .Height = 72, .Multiline = True,
                        .ScrollBars = ScrollBars.Vertical, .MaxLength = maxNota
                    }

                    ' DialogResult.None keeps the button from closing the dialog by itself, so the
                    ' click handler can reject an empty note and leave the dialog open.
                    Dim btnMarcar As New Button With {
                        .Text = "Marcar ensayo adicional", .Left = 288, .Top = 248, .Width = 130,
                        .DialogResult = DialogResult.None
                    }

                    Dim btnCancelar As New Button With {
                        .Text = "Cancelar", .Left = 426, .Top = 248, .Width = 82,
                        .DialogResult = DialogResult.Cancel
                    }

                    AddHandler btnMarcar.Click,
                        Sub()
                            ' A note of only whitespace counts as empty, and the stored note is
                            ' the trimmed text.
                            Dim notaIn As String = txtNota.Text.Trim()
                            If notaIn = "" Then
                                MessageBox.Show(dlg, "Indique una nota operativa para el ensayo adicional.",
                                                dlg.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                txtNota.Focus()
                                Return
                            End If
                            res.Cancelado = False
                            res.Nota = notaIn
                            dlg.DialogResult = DialogResult.OK
                            dlg.Close()
                        End Sub

                    dlg.Controls.AddRange(New Control() {lblInfo, lblNota, txtNota, btnMarcar, btnCancelar})
                    dlg.CancelButton = btnCancelar
                    ' The multiline box does not take Return, so pressing Enter runs the same
                    ' validation as clicking Marcar.
                    dlg.AcceptButton = btnMarcar
                    txtNota.Focus()

                    ' Cancelar, Escape (through CancelButton) and closing the window all give
                    ' Cancel. The result is reset here, so only the OK path from the Marcar
                    ' handler reports a note.
                    If dlg.ShowDialog(owner) = DialogResult.Cancel Then
                        res.Cancelado = True
                        res.Nota = ""
                    End If
                End Using
            End Sub)
        Return res
    End Function

    ''' <summary>
    ''' Runs the action on the owner's thread when called from another thread; with no owner, or
    ''' when already on the UI thread, it runs directly.
    ''' </summary>
    Private Shared Sub EjecutarEnUi(owner As Form, accion As Action)
        If owner IsNot Nothing AndAlso owner.InvokeRequired Then
            owner.Invoke(accion)
        Else
            accion.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Maps a state code to display text. Several report-related codes share "Con informe", and
    ''' unknown codes are returned as passed.
    ''' </summary>
    Private Shared Function TextoEstadoLegible(estadoCod As String) As String
        Dim c As String = (If(estadoCod, "")).Trim().ToLowerInvariant()
        Select Case c
            Case "remesa" : Return "En remesa"
            Case "liberado" : Return "Liberado"
            Case "informe", "informe_rechazado", "rechazado" : Return "Con informe"
            Case "ok_sin_informe" : Return "OK sin informe"
            Case "n_a_sin_informe" : Return "N/A sin informe"
            Case "marcado" : Return "Marcado"
            Case "sin_marcar" : Return "Sin marcar"
            Case Else : Return estadoCod
        End Select
    End Function

End Class
