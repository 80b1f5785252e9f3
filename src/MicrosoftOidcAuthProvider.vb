' Signs a user in to Microsoft identity through MSAL with one interactive login in the system
' browser, hinted with the given email and bounded by a timeout. Authenticate checks the client
' id, builds a public client with a localhost redirect and delegates to TryEjecutarLoginMsal,
' which reports failures as text from FormatearErrorMsal. On success the token's username and
' tenant replace the input email and fill the tenant. The password argument is not used, and
' failures come back as unsuccessful results carrying a message.
Imports Microsoft.Identity.Client

Public Class MicrosoftOidcAuthProvider
    Implements IAuthProvider

    Public Function Authenticate(config As AuthDomainConfig, normalizedEmail As String, password As String) As AuthProviderResult Implements IAuthProvider.Authenticate
        ' A missing config or a blank client id fails at once, before any MSAL object is created.
        Dim clientId = (If(config Is Nothing, "", config.OidcClientId)).Trim()
        If String.IsNullOrWhiteSpace(clientId) Then
            Return New AuthProviderResult() With {
                .IsSuccess = False,
                .ErrorMessage = "Proveedor Microsoft sin ClientId configurado en auth_proveedores."
            }
        End If

        ' A blank authority defaults to the multi-tenant common endpoint.
        Dim authority = If(String.IsNullOrWhiteSpace(config.OidcAuthority), "https://login.microsoftonline.com/common", config.OidcAuthority.Trim())
        ' The timeout is at least 45 seconds: a configured 30 becomes 45, while 120 stays 120.
        Dim timeoutSegundos = Math.Max(45, If(config Is Nothing, 45, config.TimeoutSeconds))

        Try
            ' Twelve hex characters of a fresh GUID tag this attempt's log lines.
            Dim trace = Guid.NewGuid().ToString("N").Substring(0, 12)
            AuthDiagnostics.LogAuth(trace, "info", $"MSAL init. authority={authority}, loginHint={normalizedEmail}, timeout={timeoutSegundos}")

            ' The True argument turns on authority validation, and the localhost redirect lets the
            ' system browser hand the result back to a local listener.
            Dim app As IPublicClientApplication = PublicClientApplicationBuilder _
                .Create(clientId) _
                .WithAuthority(authority, True) _
                .WithRedirectUri("http://localhost") _
                .Build()

            Dim scopes = {"User.Read"}
            Dim tokenResult As AuthenticationResult = Nothing
            Dim errorInteractivoNavegador As String = ""
            AuthDiagnostics.LogAuth(trace, "info", "MSAL intento 1 (preferente): navegador del sistema (http://localhost).")
            ' False selects the system browser instead of an embedded web view; on failure the
            ' detailed reason is appended to the returned message.
            If Not TryEjecutarLoginMsal(app, scopes, normalizedEmail, False, timeoutSegundos, tokenResult, errorInteractivoNavegador) Then
                AuthDiagnostics.LogAuth(trace, "warn", $"MSAL intento navegador del sistema fallido: {errorInteractivoNavegador}")
                Return New AuthProviderResult() With {
                    .IsSuccess = False,
                    .ErrorMessage = "No se pudo completar el inicio de sesión Microsoft. " & errorInteractivoNavegador
                }
            End If
            AuthDiagnostics.LogAuth(trace, "info", "MSAL OK con navegador del sistema.")

            Dim normalized = normalizedEmail
            Dim tenantAutenticado = ""
            ' The signed-in account's username, lowercased, replaces the requested email, so
            ' whichever account was chosen in the browser is the one reported.
            If tokenResult IsNot Nothing AndAlso tokenResult.Account IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(tokenResult.Account.Username) Then
                normalized = tokenResult.Account.Username.Trim().ToLowerInvariant()
            End If
            If tokenResult IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(tokenResult.TenantId) Then
                tenantAutenticado = tokenResult.TenantId.Trim()
            End If
            AuthDiagnostics.LogAuth(trace, "info", $"MSAL OK. tenant={tenantAutenticado}")

            Return New AuthProviderResult() With {
                .IsSuccess = True,
                .NormalizedEmail = normalized,
                .AuthenticatedTenantId = tenantAutenticado
            }
        Catch ex As Exception
            ' Exceptions raised while building the client or logging end here as a failed result.
            Return New AuthProviderResult() With {
                .IsSuccess = False,
                .ErrorMessage = "No se pudo completar el inicio de sesión Microsoft: " & ex.Message
            }
        End Try
    End Function

    ''' <summary>
    ''' Runs one interactive token request and blocks the caller until the timeout. It returns True
    ''' only with a non-null result and otherwise leaves the reason in errorDetallado.
    ''' </summary>
    Private Shared Function TryEjecutarLoginMsal(app As IPublicClientApplication,
                                                 scopes() As String,
                                                 loginHint As String,
                                                 useEmbeddedWebView As Boolean,
                                                 timeoutSegundos As Integer,
                                                 ByRef tokenResult As AuthenticationResult,
                                                 ByRef errorDetallado As String) As Boolean
        Try
            Dim tarea As Task(Of AuthenticationResult) =
                app.AcquireTokenInteractive(scopes) _
                    .WithLoginHint(loginHint) _
                    .WithUseEmbeddedWebView(useEmbeddedWebView) _
                    .ExecuteAsync()

            If Not tarea.Wait(TimeSpan.FromSeconds(timeoutSegundos)) Then
                errorDetallado = $"Timeout de {timeoutSegundos} segundos."
                Return False
            End If

            tokenResult = tarea.Result
            Return tokenResult IsNot Nothing
        Catch ae As AggregateException
            Dim ex = ae.GetBaseException()
            errorDetallado = FormatearErrorMsal(ex)
            Return False
        Catch ex As Exception
            errorDetallado = FormatearErrorMsal(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks the message for the redirect-URI error code first, then the MSAL exception types,
    ''' then cancellation, and falls back to the type name and message.
    ''' </summary>
    Private Shared Function FormatearErrorMsal(ex As Exception) As String
        If ex Is Nothing Then Return "Error MSAL no especificado."

        If ex.Message IsNot Nothing AndAlso ex.Message.IndexOf("AADSTS50011", StringComparison.OrdinalIgnoreCase) >= 0 Then
            Return "AADSTS50011 (redirect URI no configurada). Añada en Azure App Registration la URI ""http://localhost"" para la app cliente de escritorio."
        End If

        If TypeOf ex Is MsalClientException Then
            Dim mce = DirectCast(ex, MsalClientException)
            Return $"MsalClientException ({mce.ErrorCode}): {mce.Message}"
        End If

        If TypeOf ex Is MsalServiceException Then
            Dim mse = DirectCast(ex, MsalServiceException)
            Return $"MsalServiceException ({mse.ErrorCode}): {mse.Message}"
        End If

        If TypeOf ex Is MsalUiRequiredException Then
            Dim mue = DirectCast(ex, MsalUiRequiredException)
            Return $"MsalUiRequiredException ({mue.ErrorCode}): {mue.Message}"
        End If

        ' TaskCanceledException derives from OperationCanceledException, so it is also reported as
        ' a user cancellation.
        If TypeOf ex Is OperationCanceledException Then
            Return "Operación cancelada por el usuario."
        End If

        Return $"{ex.GetType().Name}: {ex.Message}"
    End Function
End Class
