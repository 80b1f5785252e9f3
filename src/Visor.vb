' Shows one uploaded document fetched over SFTP. On load the form maximizes and calls
' abrir_documento_upload with _id_upload and _directory_tipo, so both must be set before the form
' is shown. That method connects with the SFTP_HOST, SFTP_PORT, SFTP_USER and SFTP_PASS
' application settings and downloads the first remote file whose name before the first dot equals
' the id. It saves that file to a fixed local folder, opens PDFs with the system's default program
' and shows images in a PictureBox that fills the form. Closing the form deletes the files in that
' local folder.
Imports System.ComponentModel
Imports MySqlConnector
Imports System.IO
Imports Renci.SshNet
Imports System.Net.Mail
Imports System.IO.Compression


Public Class Visor
    Public _ruta As String = ""
    Public _auth_id As String
    Public id_acceso As Integer
    Public _id_upload As Integer
    Public _directory_tipo As String
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public asunto_ As String
    Public id_asunto_ As Integer
    Public cliente_ As String
    Public id_cliente_ As Integer
    ''' <summary>
    ''' Stores the subject, auth id, client id and permission list only. The upload id and remote
    ''' folder must still be assigned by the caller.
    ''' </summary>
    Public Sub New(asunto As String, _auth_id As String, id_cliente As String, permisos_cptcn As ArrayList)

        asunto_ = asunto
        Me._auth_id = _auth_id
        id_cliente_ = id_cliente
        _permisos_cptcn = permisos_cptcn

    End Sub
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub
    ''' <summary>
    ''' Runs once when the form loads: the lookup, download and display.
    ''' </summary>
    Private Sub Visor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim a As New Object
        Me.WindowState = FormWindowState.Maximized
        a = abrir_documento_upload(_id_upload, _directory_tipo)
        Me.Controls.Add(a)
    End Sub
    Public Function abrir_documento_upload(id_upload As Integer, directory_tipo As String)
        Crear_directorio("C:\Gestor_Documental\Descargas\")
        Dim ruta As String = "C:\Gestor_Documental\Descargas\"
        Dim ext As String = ""
        Dim name_file As String = ""
        For Each ctrl As Control In Me.Controls
            Me.Controls.Remove(ctrl)
        Next
        Dim server_email As New SftpClient(System.Configuration.ConfigurationManager.AppSettings("SFTP_HOST"), CInt(System.Configuration.ConfigurationManager.AppSettings("SFTP_PORT")), System.Configuration.ConfigurationManager.AppSettings("SFTP_USER"), System.Configuration.ConfigurationManager.AppSettings("SFTP_PASS"))
        server_email.Connect()
        Dim list_emails_temp = server_email.ListDirectory(directory_tipo)
        For Each archivo In list_emails_temp
            ' Names are split on dots. For example, "42.pdf" gives "42" and "pdf", which matches
            ' id 42 with extension "pdf", and "42.tar.gz" gives extension "tar". Names beginning
            ' with a dot have an empty first part and are skipped.
            If archivo.Name.Split(".")(0).Length > 0 Then
                If archivo.Name.Split(".")(0) = id_upload.ToString Then
                    ext = archivo.Name.ToString.Split(".")(1)
                    name_file = archivo.Name.ToString.Split(".")(0)
                    ' File.Create overwrites any local file of the same name. Exit For below means
                    ' only the first match is downloaded.
                    Dim fs = File.Create(Path.Combine(ruta, archivo.Name))
                    server_email.DownloadFile(archivo.FullName, fs)
                    fs.Close()
                    Exit For
                End If
            End If
        Next
        server_email.Dispose()
        ' Matching is case-sensitive apart from "PDF", so "JPG" or "Pdf" runs no branch. If no
        ' file matched, ext is still empty and nothing is shown. For the other listed extensions
        ' the file is downloaded but no branch action runs.
        Select Case ext
            Case "pdf", "PDF"
                ' Passing a file path starts the program associated with the extension.
                System.Diagnostics.Process.Start(ruta + name_file + "." + ext)
            Case "xls"
            Case "xlsx"
            Case "xlsm"
            Case "xml"
            Case "jpg", "png", "jpeg", "bmp"
                Dim pb = New PictureBox()
                pb.Dock = DockStyle.Fill
                pb.SizeMode = PictureBoxSizeMode.Zoom
                Me.Controls.Add(pb)
                Using img = Image.FromFile(ruta + name_file + "." + ext)
                    ' Copying into a new Bitmap lets the Using block release the lock
                    ' Image.FromFile holds on the file, so the closing handler can delete it.
                    pb.Image = New Bitmap(img)
                End Using
            Case "txt"
            Case "docx"
            Case "docm"
            Case "doc"
            Case "dat"
            Case "htm"
            Case "html"
        End Select
        Return Nothing
    End Function
    Private Function Crear_directorio(ruta As String) As String
        If Not Directory.Exists(ruta) Then
            Dim di = Directory.CreateDirectory(ruta)
        Else
        End If
        Return ruta + "\"
    End Function
    Private Sub Visor_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Deletes every file directly in the folder, not only those this form downloaded.
        ' Subfolders are left alone, and so is a file still open in another application.
        Dim directory As New System.IO.DirectoryInfo("C:\Gestor_Documental\Descargas\")
        Dim file As System.IO.FileInfo() = directory.GetFiles()
        Dim x As System.IO.FileInfo

        For Each x In file
            Try
                x.Delete()
            Catch ex As IOException
            End Try
        Next

        Me.Controls.Clear()

    End Sub
End Class
