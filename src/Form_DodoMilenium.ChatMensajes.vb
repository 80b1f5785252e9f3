' Runs the form's chat pane. Selecting a conversation in the list makes it active, and
' RefrescarMensajesChat then loads its messages, repaints the panel through PintarMensajesChat and
' marks the conversation read. For each message the panel gets a header label and a bubble label,
' with a day separator before the first message of each new day, all sized from
' AnchoBurbujaDisponible, so AjustarAnchoBurbujas can later re-fit only the labels tagged as
' bubbles. _idConversacionActiva chooses what is loaded, and _ultimoMensajePintado lets a refresh
' in novelty-only mode skip repainting. Leaving a conversation resets both fields and empties the
' panel.
Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    'Requerido por el Diseñador de Windows Forms


    Private Sub OnConversacionSeleccionada(sender As Object, e As EventArgs)
        Dim item = TryCast(_lstConversaciones.SelectedItem, MiActividadChatConsultas.ConversacionItem)
        If item Is Nothing Then Exit Sub
        ' The painted marker is reset only when the conversation changes, so the next refresh
        ' treats every message as new. Reselecting the same conversation keeps the marker, and the
        ' refresh below still repaints because it does not ask for novelties only.
        If item.Id <> _idConversacionActiva Then
            _idConversacionActiva = item.Id
            _ultimoMensajePintado = 0
        End If
        If _lblChatTitulo IsNot Nothing Then
            _lblChatTitulo.Text = item.Nombre & If(item.EsGrupo AndAlso item.Otros <> "", "  ·  " & item.Otros, "")
        End If
        If _txtMensaje IsNot Nothing Then _txtMensaje.Enabled = True
        RefrescarMensajesChat(False)
    End Sub

    Private Sub RefrescarMensajesChat(soloSiHayNovedad As Boolean)
        ' An Id of zero or less means no conversation is active, which is the state left after
        ' leaving one.
        If _pnlMensajes Is Nothing OrElse _pnlMensajes.IsDisposed OrElse _idConversacionActiva <= 0 Then Exit Sub
        Dim mensajes As List(Of MiActividadChatConsultas.MensajeItem)
        Try
            mensajes = MiActividadChatConsultas.CargarMensajes(FuncionesMiActividad(), _idConversacionActiva, _auth_id, 300)
        Catch ex As Exception
            ' In novelty-only mode a failed read is silent and simply waits for the next refresh.
            ' A full refresh shows the error to the user.
            If Not soloSiHayNovedad Then MessageBox.Show(Me, "No se pudieron leer los mensajes: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End Try
        Dim ultimo As Integer = 0
        If mensajes.Count > 0 Then ultimo = mensajes(mensajes.Count - 1).Id
        ' Change is detected only by the Id of the last message in the list. If the newest Id
        ' still matches what was painted, nothing is redrawn and the conversation is not marked
        ' read again. An empty list gives 0, so an empty conversation repaints once and then stays
        ' quiet.
        If soloSiHayNovedad AndAlso ultimo = _ultimoMensajePintado Then Exit Sub
        _ultimoMensajePintado = ultimo
        PintarMensajesChat(mensajes)
        ' Marking read comes after painting, so it happens only once the messages are on screen.
        MiActividadChatConsultas.MarcarLeida(FuncionesMiActividad(), _idConversacionActiva, _auth_id)
    End Sub

    Private Sub PintarMensajesChat(mensajes As List(Of MiActividadChatConsultas.MensajeItem))
        _pnlMensajes.SuspendLayout()
        ' Controls.Clear does not dispose the removed labels, so the helper disposes them too.
        Funciones.LimpiarYLiberarControles(_pnlMensajes)
        Dim ancho = AnchoBurbujaDisponible()
        Dim diaPintado As Date? = Nothing
        For Each m In mensajes
            Dim diaM As Date? = If(m.FCrear.HasValue, m.FCrear.Value.Date, CType(Nothing, Date?))
            ' Messages without a creation date get no separator and do not change the remembered
            ' day. A dated message that follows them is compared with the last dated one.
            If diaM.HasValue AndAlso (Not diaPintado.HasValue OrElse diaPintado.Value <> diaM.Value) Then
                diaPintado = diaM.Value
                _pnlMensajes.Controls.Add(CrearSeparadorDiaChat(diaPintado.Value, ancho))
            End If
            _pnlMensajes.Controls.Add(CrearCabeceraMensajeChat(m, ancho))
            _pnlMensajes.Controls.Add(CrearBurbujaMensajeChat(m, ancho))
        Next
        _pnlMensajes.ResumeLayout(True)
        If _pnlMensajes.Controls.Count > 0 Then
            _pnlMensajes.ScrollControlIntoView(_pnlMensajes.Controls(_pnlMensajes.Controls.Count - 1))
        End If
    End Sub

    Private Function AnchoBurbujaDisponible() As Integer
        ' Example: a client width of 500 gives 460, which is then capped by AnchoMaximoBurbuja. A
        ' width of 180 gives 140, which is raised to the floor of 200.
        Dim ancho = _pnlMensajes.ClientSize.Width - 40
        If ancho < 200 Then ancho = 200
        Return Math.Min(ancho, AnchoMaximoBurbuja)
    End Function

    Private Function CrearSeparadorDiaChat(dia As Date, ancho As Integer) As Control
        Return New Label With {
            .Text = dia.ToString("dddd d 'de' MMMM", Globalization.CultureInfo.CurrentCulture),
            .AutoSize = True,
            .ForeColor = SolvirelUi.TextoMuted,
            .Margin = New Padding(Math.Max(0, ancho \ 3), 10, 0, 2)
        }
    End Function

    Private Function CrearCabeceraMensajeChat(m As MiActividadChatConsultas.MensajeItem, ancho As Integer) As Control
        Dim sHora = If(m.FCrear.HasValue, m.FCrear.Value.ToString("HH:mm", Globalization.CultureInfo.InvariantCulture), "")
        Dim texto = If(m.Propio, "Tú", m.NombreEmisor) & If(sHora <> "", "  ·  " & sHora, "")
        If m.Referencia <> "" Then texto &= "  ·  " & m.Referencia
        Dim fuente = New Font(Me.Font.FontFamily, Me.Font.Size - 1.0F)
        Dim lbl = New Label With {
            .Text = texto,
            .AutoSize = True,
            .ForeColor = SolvirelUi.TextoMuted,
            .Font = fuente,
            .Margin = New Padding(If(m.Propio, SangriaPropio(ancho), 2), 6, 2, 0)
        }
        ' The smaller font is created per header, so it is disposed together with its label rather
        ' than left to the form.
        AddHandler lbl.Disposed, Sub(s, ev) fuente.Dispose()
        Return lbl
    End Function

    Private Function CrearBurbujaMensajeChat(m As MiActividadChatConsultas.MensajeItem, ancho As Integer) As Control
        Return New Label With {
            .Text = m.Texto,
            .AutoSize = True,
            .MaximumSize = New Size(ancho, 0),
            .BackColor = If(m.Propio, SolvirelUi.FondoHoverClaro, Color.WhiteSmoke),
            .ForeColor = Color.Black,
            .Padding = New Padding(8, 6, 8, 6),
            .Margin = New Padding(If(m.Propio, SangriaPropio(ancho), 2), 0, 2, 2),
            .Tag = "burbuja"
        }
    End Function

    Private Function SangriaPropio(ancho As Integer) As Integer
        ' Pushes the user's own messages toward the right edge. A width of 500 with a bubble width
        ' of 460 gives 10. When the floor of 200 makes the bubble wider than the panel, the result
        ' goes negative and the minimum of 2 applies.
        Return Math.Max(2, _pnlMensajes.ClientSize.Width - ancho - 30)
    End Function

    Private Sub AjustarAnchoBurbujas()
        If _pnlMensajes Is Nothing OrElse _pnlMensajes.IsDisposed Then Exit Sub
        Dim ancho = AnchoBurbujaDisponible()
        For Each ctl As Control In _pnlMensajes.Controls
            Dim b = TryCast(ctl, Label)
            If b IsNot Nothing AndAlso Convert.ToString(b.Tag, Globalization.CultureInfo.InvariantCulture) = "burbuja" Then
                b.MaximumSize = New Size(ancho, 0)
            End If
        Next
    End Sub

    Private Sub OnTeclaMensaje(sender As Object, e As KeyEventArgs)
        ' Enter sends the message and the key press is suppressed so it is not typed into the box.
        ' Shift+Enter is left to the text box.
        If e.KeyCode = Keys.Enter AndAlso Not e.Shift Then
            e.SuppressKeyPress = True
            e.Handled = True
            OnEnviarMensaje()
        End If
    End Sub


    Private Sub OnAbandonarConversacion()
        If _idConversacionActiva <= 0 Then Exit Sub
        Dim conv = TryCast(_lstConversaciones.SelectedItem, MiActividadChatConsultas.ConversacionItem)
        Dim nombre = If(conv Is Nothing, "esta conversación", conv.Nombre)
        If MessageBox.Show(Me, "¿Salir de " & nombre & "? Dejará de recibir sus mensajes.", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Dim error_ As String = MiActividadChatConsultas.AbandonarConversacion(FuncionesMiActividad(), _idConversacionActiva, _auth_id)
        If error_ <> "" Then
            MessageBox.Show(Me, "No se pudo salir: " & error_, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        ' This clears the same state that a fresh selection sets, and disables typing until
        ' another conversation is chosen. It only happens after the server call reports no error.
        _idConversacionActiva = 0
        _ultimoMensajePintado = 0
        If _pnlMensajes IsNot Nothing Then Funciones.LimpiarYLiberarControles(_pnlMensajes)
        If _lblChatTitulo IsNot Nothing Then _lblChatTitulo.Text = "Elija una conversación"
        If _txtMensaje IsNot Nothing Then _txtMensaje.Enabled = False
        RecargarConversacionesChat(False, False)
    End Sub

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
