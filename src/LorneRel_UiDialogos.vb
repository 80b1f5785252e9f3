''' <summary>
''' MessageBox con padre visible. Sin owner, Windows puede ocultar el aviso.
''' </summary>
Public Module LorneRel_UiDialogos

    ''' <summary>
    ''' Picks the first usable owner: the preferred form if alive with a handle, then the active
    ''' form, then the first visible unowned open form, then the first open form. Otherwise it
    ''' returns preferido unchanged, which may be Nothing or a non-Form window. Each step swallows
    ''' its own exceptions.
    ''' </summary>
    Public Function ResolverOwner(Optional ByVal preferido As IWin32Window = Nothing) As IWin32Window
        Try
            Dim f1 = TryCast(preferido, Form)
            If f1 IsNot Nothing AndAlso Not f1.IsDisposed AndAlso f1.IsHandleCreated Then
                Return f1
            End If
        Catch
        End Try
        Try
            Dim af = Form.ActiveForm
            If af IsNot Nothing AndAlso Not af.IsDisposed Then Return af
        Catch
        End Try
        Try
            For Each f As Form In Application.OpenForms
                If f IsNot Nothing AndAlso Not f.IsDisposed AndAlso f.Owner Is Nothing AndAlso f.Visible Then
                    Return f
                End If
            Next
            If Application.OpenForms.Count > 0 Then
                Dim ult = Application.OpenForms(0)
                If ult IsNot Nothing AndAlso Not ult.IsDisposed Then Return ult
            End If
        Catch
        End Try
        Return preferido
    End Function

    ''' <summary>
    ''' Restores a minimized owner and pumps messages with DoEvents, so the owner is on screen
    ''' before the dialog opens.
    ''' </summary>
    Public Sub AsegurarOwnerVisible(Optional ByVal owner As IWin32Window = Nothing)
        Dim f = TryCast(ResolverOwner(owner), Form)
        If f Is Nothing OrElse f.IsDisposed Then Exit Sub
        Try
            If f.WindowState = FormWindowState.Minimized Then
                f.WindowState = FormWindowState.Normal
            End If
            f.Show()
            f.BringToFront()
            f.Activate()
            Application.DoEvents()
        Catch
        End Try
    End Sub

    Public Function Mostrar(ByVal texto As String,
                            ByVal titulo As String,
                            ByVal botones As MessageBoxButtons,
                            ByVal icono As MessageBoxIcon,
                            Optional ByVal owner As IWin32Window = Nothing) As DialogResult
        Dim w = ResolverOwner(owner)
        AsegurarOwnerVisible(w)
        Try
            ' Falls back to an ownerless MessageBox when no owner was found or showing with it
            ' throws.
            If w IsNot Nothing Then
                Return MessageBox.Show(w, texto, titulo, botones, icono)
            End If
        Catch
        End Try
        Return MessageBox.Show(texto, titulo, botones, icono)
    End Function

End Module
