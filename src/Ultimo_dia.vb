' Sends HTML email through an authenticated SMTP server with SSL on port 587, from a form that on
' load makes sure a fixed output folder exists and stores its path in _ruta. The three-argument
' constructor stores a subject code, auth id and client id. enviar_mail passes those to Funciones
' and puts the auth id in its error-log row. enviar_mail builds the recipients, copies, sender and
' attachments, sends, and returns 1. On any exception it shows the message, logs it and returns 0.
Imports JalnoVio.Funciones
Imports System.Net.Mail
Imports System.Net
Imports System.IO

Public Class Ultimo_dia
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    Public id_isometrico As Integer
    Public id_union As Integer
    Public orden As Integer = 0
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    Public Sub New(ByVal asunto As String, ByVal auth_id As String, ByVal id_cliente As String)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
    End Sub

    Private Sub Ultimo_dia_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' _ruta is set only here, so it stays empty until the form's Load event has run.
        _ruta = crear_directorio("C:\Solvirel_calvetix\Partes_trabajo\Ultimo_dia\")

    End Sub
    ''' <summary>
    ''' Creates the folder and any missing parent folders when absent, then returns the given path
    ''' with a backslash appended whether or not it already existed.
    ''' </summary>
    Private Function crear_directorio(ByVal ruta As String) As String
        ' Verificamos si exist el directorio
        If Not Directory.Exists(ruta) Then
            ' Si no existe lo creamos
            Directory.CreateDirectory(ruta)

        End If
        Return ruta & "\"
    End Function
    Public Function enviar_mail(ByVal asunto As String, ByVal para As String, ByVal concopia As List(Of String), ByVal adjuntos As List(Of String), ByVal texto As String, ByVal dt As DataTable, ByVal body As Integer) As Long
        ' Built before the Try so the Catch block can use it to write the log row.
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim enviado As Long = 0
        Try
            ' Using disposes the client and the message even when building or sending throws.
            Using SmtpClient As New SmtpClient("mail.solvirel-e.com", 587), mail As New MailMessage()
                Dim separados() As String
                Dim i As Integer
                ' Every part of the split is trimmed; empty parts are skipped.
                If para.Contains(";") = True Then
                    separados = para.Split(";")
                    For Each correo As String In separados
                        If correo.Trim() <> "" Then
                            Dim mail1 As New MailAddress(correo.Trim())
                            mail.[To].Add(mail1)
                        End If
                    Next
                Else
                    ' Without a semicolon the address is used untrimmed, and MailAddress throws on
                    ' an empty or malformed string, which ends in the Catch with a result of 0.
                    Dim mail1 As New MailAddress(para)
                    mail.[To].Add(mail1)
                End If
                'variables concopia
                Dim lista_concopia As String = ""
                Dim arra_concopia() As String
                If concopia.Count <> 0 Then
                    For Each copia As String In concopia
                        ' Each copy is prepended, so for {"a","b"} the string grows "a;" then
                        ' "b;a;", and after the trailing semicolon is cut it splits to b and a,
                        ' added as CC in reverse order; an entry that itself holds semicolons
                        ' becomes several addresses.
                        lista_concopia = copia & ";" & lista_concopia
                    Next
                    lista_concopia = lista_concopia.Substring(0, lista_concopia.Length - 1)
                    arra_concopia = lista_concopia.Split(";")
                    If arra_concopia.Count > 0 Then
                        For Each copia As String In arra_concopia
                            Dim cc As New MailAddress(copia)
                            mail.CC.Add(cc)
                        Next
                    End If
                End If
                ' Sender and login credentials are both built from Panel_Inicio.usuario plus the
                ' same domain, so the sender matches the account that authenticates.
                mail.From = New MailAddress(Panel_Inicio.usuario & "@solvirel-e.com")
                mail.IsBodyHtml = True

                mail.Subject = asunto
                mail.IsBodyHtml = True
                If adjuntos.Count <> 0 Then
                    For Each adjunto As String In adjuntos
                        ' Paths longer than 254 characters are copied under their file name to a
                        ' second folder; File.Copy overwrites that file if it already exists.
                        If adjunto.Length > 254 Then
                            ' For "C:\a\b\f.pdf" the split gives four parts, last index 3, so
                            ' "f.pdf" is copied to C:\FacturacionFiles\f.pdf and attached from
                            ' there.
                            Dim cont_arch As Integer = adjunto.Split("\").Count - 1
                            Dim nuevo_arch As String
                            Dim nombre_arch As String
                            nombre_arch = adjunto.Split("\")(cont_arch)
                            nuevo_arch = "C:\FacturacionFiles\" & nombre_arch
                            File.Copy(adjunto, nuevo_arch, True)
                            adjunto = nuevo_arch
                        End If
                        Dim oAttch As New Attachment(adjunto)

                        mail.Attachments.Add(oAttch)
                    Next
                End If


                ' The HTML text goes only into an alternate view typed text/html; the message Body
                ' is never set.
                Dim vista As AlternateView = AlternateView.CreateAlternateViewFromString(texto, Nothing, "text/html")
                mail.AlternateViews.Add(vista)
                SmtpClient.Credentials = New NetworkCredential(Panel_Inicio.usuario & "@solvirel-e.com", Panel_Inicio.contraseña)
                SmtpClient.EnableSsl = True
                SmtpClient.Send(mail)
                enviado = 1
                ' Attachments are disposed right after a successful send to release the attached
                ' files.
                For Each oAttch As Attachment In mail.Attachments
                    oAttch.Dispose()

                Next
                mail.Attachments.Clear()
            End Using
        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            ' In the log row, single quotes are doubled in the recipient and subject and turned
            ' into double quotes in the exception message, while _auth_id is inserted without
            ' quotes.
            funciones.ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('enviado = 0, " & Replace(para, "'", "''") & ", " & Replace(asunto, "'", "''") & "', '" & ex.Message.Replace("'", """") & "', " & _auth_id & ", Now())")

            enviado = 0
        End Try
        Return enviado
    End Function

End Class
