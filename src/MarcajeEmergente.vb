''' <summary>
''' Avisos emergentes del marcaje END sobre un control (p. ej. el grid de detalle): el mensaje
''' se muestra modal sobre el formulario que contiene el control.
''' </summary>
Public Module MarcajeEmergente

    Public Sub MostrarError(control As Control, mensaje As String)
        Dim texto = If(String.IsNullOrWhiteSpace(mensaje), "Error.", mensaje)
        Dim owner As IWin32Window = Nothing
        Dim titulo = "Marcaje END"
        If control IsNot Nothing AndAlso Not control.IsDisposed Then
            Dim frm = control.FindForm()
            If frm IsNot Nothing AndAlso Not frm.IsDisposed Then
                owner = frm
                If Not String.IsNullOrWhiteSpace(frm.Text) Then titulo = frm.Text
            End If
        End If
        If owner Is Nothing Then
            MessageBox.Show(texto, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show(owner, texto, titulo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Module
