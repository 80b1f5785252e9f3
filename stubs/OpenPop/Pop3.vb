' Stand-in for OpenPop.NET (OpenPop.Pop3 / OpenPop.Mime), which no registry serves: the members
' Panel_descargas calls, handing on to MailKit's POP3 client and MimeKit messages.
Imports MailKit.Net.Pop3
Imports MailKit.Security
Imports MimeKit

Namespace OpenPop.Pop3

    Public Class Pop3Client
        Implements IDisposable
        Private ReadOnly _cliente As New MailKit.Net.Pop3.Pop3Client()

        Public Sub Connect(hostname As String, port As Integer, useSsl As Boolean)
            _cliente.Connect(hostname, port, If(useSsl, SecureSocketOptions.SslOnConnect, SecureSocketOptions.None))
        End Sub

        Public Sub Authenticate(username As String, password As String)
            _cliente.Authenticate(username, password)
        End Sub

        Public Function GetMessageCount() As Integer
            Return _cliente.Count
        End Function

        Public Function GetMessageUids() As List(Of String)
            Return _cliente.GetMessageUids().ToList()
        End Function

        ''' <summary>Mensaje por número POP3 (desde 1).</summary>
        Public Function GetMessage(messageNumber As Integer) As OpenPop.Mime.Message
            Return New OpenPop.Mime.Message(_cliente.GetMessage(messageNumber - 1))
        End Function

        Public Sub Disconnect()
            If _cliente.IsConnected Then _cliente.Disconnect(True)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _cliente.Dispose()
        End Sub
    End Class

End Namespace

Namespace OpenPop.Mime

    Public Class Message
        Private ReadOnly _m As MimeMessage

        Friend Sub New(m As MimeMessage)
            _m = m
            Headers = New Header.MessageHeader(m)
        End Sub

        Public ReadOnly Property Headers As Header.MessageHeader

        ''' <summary>Partes adjuntas (con disposición de adjunto o con nombre de fichero).</summary>
        Public Function FindAllAttachments() As List(Of MessagePart)
            Return _m.BodyParts.OfType(Of MimePart)().
                Where(Function(p) p.IsAttachment OrElse Not String.IsNullOrEmpty(p.FileName)).
                Select(Function(p) New MessagePart(p)).ToList()
        End Function
    End Class

    Public Class MessagePart
        Private ReadOnly _p As MimePart

        Friend Sub New(p As MimePart)
            _p = p
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return If(_p.FileName, "(no name)")
            End Get
        End Property

        ''' <summary>Contenido ya decodificado (base64 / quoted-printable).</summary>
        Public ReadOnly Property Body As Byte()
            Get
                Using ms As New MemoryStream()
                    _p.Content?.DecodeTo(ms)
                    Return ms.ToArray()
                End Using
            End Get
        End Property
    End Class

End Namespace

Namespace OpenPop.Mime.Header

    Public Class MessageHeader
        Private ReadOnly _m As MimeMessage

        Friend Sub New(m As MimeMessage)
            _m = m
        End Sub

        Public ReadOnly Property From As RfcMailAddress
            Get
                Return New RfcMailAddress(_m.From.Mailboxes.FirstOrDefault())
            End Get
        End Property

        ''' <summary>Fecha de envío en UTC.</summary>
        Public ReadOnly Property DateSent As DateTime
            Get
                Return _m.Date.UtcDateTime
            End Get
        End Property

        Public ReadOnly Property Subject As String
            Get
                Return If(_m.Subject, "")
            End Get
        End Property
    End Class

    Public Class RfcMailAddress
        Private ReadOnly _d As MailboxAddress

        Friend Sub New(d As MailboxAddress)
            _d = d
        End Sub

        ''' <summary>"Nombre" &lt;correo&gt;, o solo el correo si no hay nombre.</summary>
        Public Overrides Function ToString() As String
            If _d Is Nothing Then Return ""
            Return If(String.IsNullOrEmpty(_d.Name), _d.Address, """" & _d.Name & """ <" & _d.Address & ">")
        End Function
    End Class

End Namespace
