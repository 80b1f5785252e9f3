Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Validación de usuario contra el directorio LDAP (Zimbra) mediante un bind simple LDAP v3.
''' El DN de bind se construye desde el correo al estilo Zimbra:
''' "usuario@dominio.es" → "uid=usuario,ou=people,dc=dominio,dc=es"; si el directorio rechaza ese
''' DN se reintenta con el propio correo como nombre de bind (UPN).
''' Con LDAPS:// la conexión va cifrada desde el inicio; con LDAP:// se pide StartTLS y, si el
''' servidor no lo ofrece, el bind se hace en claro (queda marcado en <see cref="UltimoBindLdapNoSeguro"/>).
''' Si el endpoint LDAPS no responde se prueba el mismo host por LDAP:// en el puerto 389.
''' El protocolo se habla directamente (BER) sobre TCP para que funcione igual en .NET Framework y en Mono.
''' </summary>
Public Class autenticarLDAP

    ''' <summary>Empleado autenticado (cod_empleado) con el que se cargan los permisos de la sesión.</summary>
    Public id_empleado_auth As Integer
    ''' <summary>Una línea por intento: endpoint, nombre de bind y resultado.</summary>
    Public UltimoResumenIntentos As String = ""
    ''' <summary>Endpoint (protocolo://host:puerto) del último bind correcto.</summary>
    Public UltimoEndpointUsado As String = ""
    ''' <summary>Motivo del último fallo, legible para el usuario.</summary>
    Public UltimoDetalleError As String = ""
    ''' <summary>True si el último bind correcto viajó sin SSL/TLS.</summary>
    Public UltimoBindLdapNoSeguro As Boolean

    Private Const PuertoLdap As Integer = 389
    Private Const PuertoLdaps As Integer = 636
    Private Const TimeoutMs As Integer = 15000
    Private Const OidStartTls As String = "1.3.6.1.4.1.1466.20037"
    Private Const ResultadoCredencialesInvalidas As Integer = 49

    Public Function autenticarUsuarioLDAP(protocolo As String, hostPort As String, email As String, password As String, mostrarMensajes As Boolean) As Boolean
        UltimoResumenIntentos = ""
        UltimoEndpointUsado = ""
        UltimoDetalleError = ""
        UltimoBindLdapNoSeguro = False

        Dim correo = If(email, "").Trim()
        If correo.Length = 0 OrElse String.IsNullOrEmpty(password) Then
            ' Un bind simple con contraseña vacía es un bind anónimo: nunca vale como autenticación.
            UltimoDetalleError = "Usuario o contraseña vacíos."
            Return Finalizar(False, mostrarMensajes)
        End If

        Dim ssl = If(protocolo, "").Trim().StartsWith("LDAPS", StringComparison.OrdinalIgnoreCase)
        Dim host As String = If(hostPort, "").Trim()
        Dim puerto As Integer = If(ssl, PuertoLdaps, PuertoLdap)
        Dim pos = host.LastIndexOf(":"c)
        If pos > 0 Then
            Integer.TryParse(host.Substring(pos + 1), puerto)
            host = host.Substring(0, pos)
        End If

        Dim endpoints As New List(Of Tuple(Of Boolean, Integer)) From {Tuple.Create(ssl, puerto)}
        If ssl Then endpoints.Add(Tuple.Create(False, PuertoLdap))

        Dim nombresBind As New List(Of String)
        Dim dnZimbra = ConstruirDnDesdeEmail(correo)
        If dnZimbra <> "" Then nombresBind.Add(dnZimbra)
        nombresBind.Add(correo)

        Dim resumen As New StringBuilder()
        Dim respondio As Boolean = False
        For Each ep In endpoints
            Dim endpoint = If(ep.Item1, "LDAPS://", "LDAP://") & host & ":" & ep.Item2.ToString()
            For Each nombre In nombresBind
                Dim cifrado As Boolean
                Dim codigo As Integer
                Dim mensaje As String = ""
                Try
                    codigo = IntentarBind(host, ep.Item2, ep.Item1, nombre, password, cifrado, mensaje)
                Catch ex As Exception
                    ' Fallo de red/TLS: este endpoint no sirve; se pasa al siguiente.
                    resumen.AppendLine(endpoint & " [" & nombre & "] error de conexión: " & ex.GetBaseException().Message)
                    If Not respondio Then UltimoDetalleError = "No se pudo conectar con el servidor LDAP " & endpoint & ": " & ex.GetBaseException().Message
                    Exit For
                End Try
                resumen.AppendLine(endpoint & " [" & nombre & "] " & If(cifrado, "cifrado", "sin cifrar") & " resultado=" & codigo.ToString() & If(mensaje <> "", " " & mensaje, ""))
                If codigo = 0 Then
                    UltimoEndpointUsado = endpoint
                    UltimoBindLdapNoSeguro = Not cifrado
                    UltimoDetalleError = ""
                    UltimoResumenIntentos = resumen.ToString().TrimEnd()
                    Return Finalizar(True, mostrarMensajes)
                End If
                ' Prevalece "credenciales incorrectas" sobre otros rechazos (p. ej. DN no válido para el servidor).
                If codigo = ResultadoCredencialesInvalidas Then
                    UltimoDetalleError = "Usuario o contraseña incorrectos."
                ElseIf Not respondio Then
                    UltimoDetalleError = "El servidor LDAP rechazó el acceso (código " & codigo.ToString() & If(mensaje <> "", ": " & mensaje, "") & ")."
                End If
                respondio = True
            Next
            ' Con respuesta del servidor (credenciales rechazadas) no se prueban más endpoints.
            If respondio Then Exit For
        Next
        UltimoResumenIntentos = resumen.ToString().TrimEnd()
        Return Finalizar(False, mostrarMensajes)
    End Function

    Private Function Finalizar(ok As Boolean, mostrarMensajes As Boolean) As Boolean
        If Not ok AndAlso mostrarMensajes Then
            MessageBox.Show(If(UltimoDetalleError = "", "No se pudo validar el usuario contra LDAP.", UltimoDetalleError),
                            "Autenticación LDAP", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Return ok
    End Function

    ''' <summary>"ana.lopez@empresa.es" → "uid=ana.lopez,ou=people,dc=empresa,dc=es" (cuentas Zimbra).</summary>
    Public Shared Function ConstruirDnDesdeEmail(email As String) As String
        Dim pos = email.LastIndexOf("@"c)
        If pos <= 0 OrElse pos >= email.Length - 1 Then Return ""
        Dim dominio = email.Substring(pos + 1).Split("."c).Where(Function(p) p <> "").Select(Function(p) "dc=" & p)
        Return "uid=" & email.Substring(0, pos) & ",ou=people," & String.Join(",", dominio)
    End Function

    ''' <summary>
    ''' Abre la conexión, negocia TLS (LDAPS o StartTLS), envía el BindRequest simple y devuelve el
    ''' resultCode de la respuesta (0 = correcto). Lanza excepción si no hay conexión.
    ''' </summary>
    Private Shared Function IntentarBind(host As String, puerto As Integer, ssl As Boolean, nombre As String, password As String, ByRef cifrado As Boolean, ByRef mensaje As String) As Integer
        Using cliente As New TcpClient()
            Dim conectar = cliente.ConnectAsync(host, puerto)
            If Not conectar.Wait(TimeoutMs) Then Throw New TimeoutException("tiempo de conexión agotado")
            cliente.ReceiveTimeout = TimeoutMs
            cliente.SendTimeout = TimeoutMs
            Dim flujo As Stream = cliente.GetStream()
            Dim idMensaje As Integer = 1
            cifrado = False
            If ssl Then
                flujo = AbrirTls(flujo, host)
                cifrado = True
            Else
                ' ExtendedRequest StartTLS: [APPLICATION 23] { [0] OID }
                Escribir(flujo, MensajeLdap(idMensaje, &H77, Tlv(&H80, Encoding.ASCII.GetBytes(OidStartTls))))
                Dim resTls = LeerResultado(flujo, &H78, Nothing)
                idMensaje += 1
                If resTls = 0 Then
                    flujo = AbrirTls(flujo, host)
                    cifrado = True
                End If
            End If
            ' BindRequest: [APPLICATION 0] { version 3, name, simple [0] password }
            Dim cuerpo = Concatenar(Tlv(&H2, {3}), Tlv(&H4, Encoding.UTF8.GetBytes(nombre)), Tlv(&H80, Encoding.UTF8.GetBytes(password)))
            Escribir(flujo, MensajeLdap(idMensaje, &H60, cuerpo))
            Dim codigo = LeerResultado(flujo, &H61, mensaje)
            ' UnbindRequest [APPLICATION 2] NULL
            Try : Escribir(flujo, MensajeLdap(idMensaje + 1, &H42, New Byte() {})) : Catch : End Try
            Return codigo
        End Using
    End Function

    Private Shared Function AbrirTls(flujo As Stream, host As String) As Stream
        Dim tls As New SslStream(flujo, False)
        tls.AuthenticateAsClient(host)
        Return tls
    End Function

    Private Shared Sub Escribir(flujo As Stream, datos As Byte())
        flujo.Write(datos, 0, datos.Length)
        flujo.Flush()
    End Sub

    ''' <summary>LDAPMessage { messageID, protocolOp }</summary>
    Private Shared Function MensajeLdap(id As Integer, etiquetaOp As Byte, cuerpo As Byte()) As Byte()
        Return Tlv(&H30, Concatenar(Tlv(&H2, EnteroBer(id)), Tlv(etiquetaOp, cuerpo)))
    End Function

    Private Shared Function EnteroBer(valor As Integer) As Byte()
        Dim bytes As New List(Of Byte)
        Do
            bytes.Insert(0, CByte(valor And &HFF))
            valor >>= 8
        Loop While valor > 0
        If (bytes(0) And &H80) <> 0 Then bytes.Insert(0, 0)
        Return bytes.ToArray()
    End Function

    Private Shared Function Tlv(etiqueta As Byte, valor As Byte()) As Byte()
        Dim res As New List(Of Byte) From {etiqueta}
        If valor.Length < &H80 Then
            res.Add(CByte(valor.Length))
        Else
            Dim largo = EnteroBer(valor.Length).SkipWhile(Function(b) b = 0).ToArray()
            res.Add(CByte(&H80 Or largo.Length))
            res.AddRange(largo)
        End If
        res.AddRange(valor)
        Return res.ToArray()
    End Function

    Private Shared Function Concatenar(ParamArray partes As Byte()()) As Byte()
        Return partes.SelectMany(Function(p) p).ToArray()
    End Function

    ''' <summary>
    ''' Lee un LDAPMessage y devuelve el resultCode de la respuesta esperada
    ''' (BindResponse/ExtendedResponse: { resultCode ENUMERATED, matchedDN, diagnosticMessage, … }).
    ''' </summary>
    Private Shared Function LeerResultado(flujo As Stream, etiquetaEsperada As Byte, ByRef diagnostico As String) As Integer
        Dim sobre = LeerTlv(flujo)
        If sobre.Item1 <> &H30 Then Throw New InvalidDataException("respuesta LDAP no válida")
        Dim datos = sobre.Item2
        Dim p As Integer = 0
        LeerTlvDe(datos, p)                        ' messageID
        Dim etiquetaOp = datos(p)
        Dim op = LeerTlvDe(datos, p)
        If etiquetaOp <> etiquetaEsperada Then Throw New InvalidDataException("respuesta LDAP inesperada (0x" & etiquetaOp.ToString("X2") & ")")
        Dim q As Integer = 0
        Dim codigoTlv = LeerTlvDe(op, q)
        Dim resultado As Integer = 0
        For Each b In codigoTlv
            resultado = (resultado << 8) Or b
        Next
        LeerTlvDe(op, q)                           ' matchedDN
        If q < op.Length Then diagnostico = Encoding.UTF8.GetString(LeerTlvDe(op, q))
        Return resultado
    End Function

    Private Shared Function LeerTlv(flujo As Stream) As Tuple(Of Byte, Byte())
        Dim etiqueta = LeerByte(flujo)
        Dim largo As Integer = LeerByte(flujo)
        If (largo And &H80) <> 0 Then
            Dim n = largo And &H7F
            largo = 0
            For i = 1 To n
                largo = (largo << 8) Or LeerByte(flujo)
            Next
        End If
        Dim valor(largo - 1) As Byte
        Dim leidos As Integer = 0
        While leidos < largo
            Dim r = flujo.Read(valor, leidos, largo - leidos)
            If r <= 0 Then Throw New EndOfStreamException("el servidor LDAP cerró la conexión")
            leidos += r
        End While
        Return Tuple.Create(CByte(etiqueta), valor)
    End Function

    Private Shared Function LeerByte(flujo As Stream) As Integer
        Dim b = flujo.ReadByte()
        If b < 0 Then Throw New EndOfStreamException("el servidor LDAP cerró la conexión")
        Return b
    End Function

    Private Shared Function LeerTlvDe(datos As Byte(), ByRef p As Integer) As Byte()
        p += 1
        Dim largo As Integer = datos(p) : p += 1
        If (largo And &H80) <> 0 Then
            Dim n = largo And &H7F
            largo = 0
            For i = 1 To n
                largo = (largo << 8) Or datos(p) : p += 1
            Next
        End If
        Dim valor = datos.Skip(p).Take(largo).ToArray()
        p += largo
        Return valor
    End Function

End Class
