' Stores, finds and fetches documents whose details live in database tables and whose bytes live
' on an SFTP server. An upload first inserts a row into uploads to get an id. It then sends the
' file to the SFTP folder set for the file type, named "<id>.<extension>", and can also insert a
' row in a per-type table whose columns are read from information_schema and filled from a
' caller-supplied Hashtable. Viewing reverses this: the type's settings give the table, folder and
' principal field, the newest id_upload is looked up, and the matching remote file is downloaded
' to a fixed local folder and opened. All database work goes through Funciones objects built from
' the same three instance fields, and each SFTP operation opens its own connection.
Imports System.IO
Imports System.Security.Cryptography

Public Class GestorDocumental
    ''' <summary>
    ''' _auth_id is written into inserts as the uploading or creating employee. Together with
    ''' _asunto and _id_cliente it builds every Funciones instance in this class.
    ''' </summary>
    Public _auth_id As String
    Public _permisos As ArrayList
    Public _asunto As Integer
    Public _id_cliente As Integer
    ''' <summary>
    ''' Picks the SFTP route for uploads through gestorDocumental_gestion_upload, and is stored as
    ''' the file type of new uploads.
    ''' </summary>
    Public _id_tipo_fichero As Integer

    ''' <summary>
    ''' These settings are read when each instance is created. Integer.Parse throws there if
    ''' SFTP_PORT is missing or not a whole number, so construction fails before any transfer
    ''' starts.
    ''' </summary>
    Private ReadOnly SftpHost As String = System.Configuration.ConfigurationManager.AppSettings("SFTP_HOST")
    Private ReadOnly SftpPort As Integer = Integer.Parse(System.Configuration.ConfigurationManager.AppSettings("SFTP_PORT"))
    Private ReadOnly SftpUser As String = System.Configuration.ConfigurationManager.AppSettings("SFTP_USER")
    Private ReadOnly SftpPassword As String = System.Configuration.ConfigurationManager.AppSettings("SFTP_PASS")


    ''' <summary>
    ''' The string arguments are converted to Integer when assigned to the fields. A non-numeric
    ''' value throws InvalidCastException here.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String, id_tipo_fichero As String)
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
        _id_tipo_fichero = id_tipo_fichero
    End Sub


    'Función que abre el explorador de archivos para subir el documento.
    Public Function subir_documento(hsh_row As Hashtable, ByVal insert_tabla_ As Integer) As Integer
        ' Returns -1 when the dialog is cancelled. Otherwise the chosen path goes to
        ' subir_documento_archivo, which does all the database and SFTP work.
        Dim bbddintranet = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fichero As Integer = -1
        Dim file_path As String
        Using openFileDialog1 = New OpenFileDialog()
            ' Only PDF files can be chosen in the dialog, although subir_documento_archivo itself
            ' accepts any extension.
            openFileDialog1.Filter = "PDF (*.pdf)|*.pdf"
            If openFileDialog1.ShowDialog() = DialogResult.OK Then
                file_path = openFileDialog1.FileName

            Else
                Return fichero
            End If
        End Using

        Return subir_documento_archivo(file_path, hsh_row, insert_tabla_)
    End Function

    'Funcion que sube el documento una vez obtenido y comprobado la ruta del mismo.
    Public Function subir_documento_archivo(archivo As String, hsh_row As Hashtable, ByVal insert_tabla_ As Integer) As Integer
        Dim bbddintranet = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fichero As Integer = -1
        ' A blank or non-existent path returns -1 before any database row or remote file is
        ' created.
        If String.IsNullOrWhiteSpace(archivo) Then Return fichero
        If Not File.Exists(archivo) Then Return fichero
        ' The remote folder comes from the rutas row linked to this instance's file type. If no
        ' row matches, the upload step receives whatever Consulta_string returns for an empty
        ' result.
        Dim ruta_sftp = bbddintranet.Consulta_string($"SELECT r.ruta FROM rutas as r LEFT JOIN gestorDocumental_gestion_upload as g on g.id_ruta=r.id_ruta WHERE g.id_tipo_fichero = {_id_tipo_fichero}", "ruta")

        Dim ruta_archivo = archivo
        ' The extension is the text after the last dot: "C:\docs\acta.v2.pdf" gives "pdf". A path
        ' with no dot gives the whole path.
        Dim extension = ruta_archivo.Split(".")(ruta_archivo.Split(".").Count - 1)

        Dim _tamano_ As Long
        Dim _hash_ As String
        Dim Lista_archivos As New List(Of Hashtable)
        _tamano_ = FileLen(ruta_archivo) 'tamano en bytes
        _hash_ = CreateMD5Sum(ruta_archivo)

        Dim _fila_file_ As Hashtable = New Hashtable
        _fila_file_.Add("archivo", archivo)
        _fila_file_.Add("hsh_row", hsh_row)
        _fila_file_.Add("ruta_archivo", ruta_archivo)
        _fila_file_.Add("tamano", _tamano_)
        _fila_file_.Add("hash", _hash_)
        _fila_file_.Add("extension", extension)
        ' The list always holds exactly one entry, so the loop below runs once per call.
        Lista_archivos.Add(_fila_file_)

        If Lista_archivos.Count <> 0 Then
            For i As Integer = 0 To Lista_archivos.Count - 1 Step 1

                Dim _rgstr_upl_ As Hashtable = Lista_archivos(i)

                ' 1. Insertamos el registro en la tabla uploads y nos de vuelve el numero de upload
                fichero = Me.tabla_uploads(_rgstr_upl_, _id_tipo_fichero)

                ' 2. Subimos el archivo por sftp con el id del upload
                fichero = Me.Subir_archivo_sftp(_rgstr_upl_, ruta_sftp, fichero)

                ' 3. Guardar la tabla personalizada con su registro la cual debe de tener el id del upload
                Dim regis_tabla_gestor_doc As New Hashtable
                ' The entries are copied first, because the same Hashtable is cleared and refilled
                ' while the copy is enumerated. In the rebuilt table, "archivo" holds the new
                ' upload id instead of the local path, and tabla_tipo_fichero reads it back under
                ' that key.
                Dim hashtable_ As Hashtable = _rgstr_upl_.Clone
                _rgstr_upl_.Clear()
                For Each item As DictionaryEntry In hashtable_
                    If item.Key = "archivo" Then
                        _rgstr_upl_.Add("archivo", fichero)
                    Else
                        _rgstr_upl_.Add(item.Key, item.Value)
                    End If
                Next

                ' Hashtable.Add throws ArgumentException if hsh_row contains a key already
                ' present, such as "hash", "tamano" or "extension".
                For Each item As DictionaryEntry In hsh_row
                    _rgstr_upl_.Add(item.Key, item.Value)
                Next

                ' Only 1 writes the per-type row. Any other value leaves only the uploads row and
                ' the remote file.
                If insert_tabla_ = 1 Then
                    Dim fich_ins = Me.tabla_tipo_fichero(_rgstr_upl_, _id_tipo_fichero)
                End If

            Next
        End If
        ' Returns the uploads id, which Subir_archivo_sftp passes through unchanged.
        Return fichero
    End Function


    Private Function CreateMD5Sum(MiArchivo As String) As String
        Using proveedor_md5 = MD5.Create()
            Using stream As FileStream = File.OpenRead(MiArchivo)
                ' Returns the 16-byte MD5 digest as 32 uppercase hex characters without
                ' separators. For example, bytes 0A 1B become "0A1B" after the dashes from
                ' BitConverter are removed.
                CreateMD5Sum = BitConverter.ToString(proveedor_md5.ComputeHash(stream)).Replace("-", String.Empty)
            End Using
        End Using
    End Function

    Public Function existe_upload(ruta As String) As Boolean
        Dim funciones_ = New Funciones(_asunto, _auth_id, _id_cliente)
        existe_upload = False
        ' Reads the whole local file to hash it. A duplicate is detected by content, not by name.
        Dim _hash_ = CreateMD5Sum(ruta)

        Dim _dt_ As String = funciones_.Consulta_string($"SELECT id_upload FROM uploads WHERE hash = '{_hash_}'", "id_upload")
        ' Any numeric id means some earlier upload has the same MD5. A non-numeric result counts
        ' as "not present".
        If IsNumeric(_dt_) Then
            existe_upload = True
        End If
    End Function
    Public Function consulta_campos_requeridos(id_tipo_fichero As Integer) As String
        ' Only builds the SQL text without running it. The caller executes it and gets visible
        ' required fields of live configurations, principal fields first.
        Dim consulta As String = $"SELECT c.*, u.id_ruta FROM gestorDocumental_gestion_upload_campos AS c LEFT JOIN gestorDocumental_gestion_upload AS u ON u.id_gestordocumental = c.id_gestordocumental AND u.f_eliminar IS NULL WHERE u.id_tipo_fichero = {id_tipo_fichero} AND c.f_eliminar IS NULL AND c.is_visible_campo_requerido = '1' ORDER BY is_principal DESC"
        Return consulta
    End Function

    'Registro en la tabla de uploads.
    Public Function tabla_uploads(lect_hsh As Hashtable, ByVal id_tipo_archivo As Integer) As Integer

        'añadir el id de empleado como subidor del archivo
        Dim _ruta_archivo_ As String = ""
        Dim _tamano_ As Long
        Dim _hash_ As String = ""
        Dim retorno
        ' Keys that are absent keep their defaults: an empty path and hash, and a size of 0.
        For Each item As DictionaryEntry In lect_hsh
            If item.Key = "ruta_archivo" Then
                _ruta_archivo_ = CStr(item.Value)
            ElseIf item.Key = "tamano" Then
                _tamano_ = item.Value
            ElseIf item.Key = "hash" Then
                _hash_ = item.Value
            End If
        Next
        'Insertar nuevo uplaod
        retorno = Me.Registro_tabla_uploads(_ruta_archivo_, id_tipo_archivo, _tamano_, _hash_)


        Return retorno
    End Function

    Public Function Registro_tabla_uploads(ruta As String, id_tipo_fichero As Integer, tam_bytes As Integer, hash As String) As Integer
        Dim bbddintranet = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim _id_upload_ As Integer = -1

        Dim tipo_fichero As String = ""
        Dim valor_tipo_fichero As String = ""

        ' Passing -1 leaves id_tipo_fichero out of both the column list and the value list.
        If id_tipo_fichero <> -1 Then
            tipo_fichero = ", id_tipo_fichero"
            valor_tipo_fichero = ", " & id_tipo_fichero
        End If

        Dim extension As String = ruta.Split(".")(ruta.Split(".").Count - 1)
        ' The stored name is the last "\" segment up to its first dot: "C:\docs\acta.v2.pdf" gives
        ' "acta", while the extension above gives "pdf".
        Dim nombre_fichero As String = ruta.Split("\")(ruta.Split("\").Count - 1).Split(".")(0)
        ruta = ruta.Substring(0, ruta.Length - nombre_fichero.Length)

        ' Single quotes in the name and extension are doubled and backslashes escaped. The hash is
        ' hex, and the size and employee id go in unquoted.
        Dim query_insert_upload_ As String = $"INSERT INTO uploads (nombre_fichero, extension, id_estado, id_empleado_upload, fh_upload, tam_bytes, hash{tipo_fichero}) VALUES ('{nombre_fichero.Replace("\", "\\").Replace("'", "''")}', '{extension.Replace("\", "\\").Replace("'", "''")}', 3, {_auth_id}, Now(), {tam_bytes}, '{hash}'
{valor_tipo_fichero})"

        ' ponemos el estado de ejecucion 3 = insert
        _id_upload_ = bbddintranet.ejecutar_insert(query_insert_upload_)

        ' Returns what ejecutar_insert returns for the new row, which callers treat as the upload
        ' id.
        Return _id_upload_
    End Function

    'Registro en el SFTP
    Public Function Subir_archivo_sftp(lect_hsh As Hashtable, ruta_destino As String, id_upload As Integer) As Integer

        Dim archivo As String = ""
        Dim extension As String = ""
        ' The local path and extension are read back from the keys added in
        ' subir_documento_archivo or subir_documento_solo_uploads.
        For Each item As DictionaryEntry In lect_hsh
            If item.Key = "ruta_archivo" Then
                archivo = CStr(item.Value)
            ElseIf item.Key = "extension" Then
                extension = item.Value
            End If
        Next

        Using client As New Renci.SshNet.SftpClient(SftpHost, SftpPort, SftpUser, SftpPassword)

            client.Connect()

            ' Buscar si existe ese directorio, si no existe, se crea.
            If Not client.Exists(ruta_destino) Then
                client.CreateDirectory(ruta_destino)
            End If

            client.ChangeDirectory(ruta_destino)
            Using fs As New FileStream(archivo, FileMode.Open, FileAccess.Read)
                client.BufferSize = 4 * 1024 ' bypass Payload error large files
                ' The remote name is the upload id plus the local extension: id 57 and "pdf" give
                ' "57.pdf". The download methods find files by this id-based name. An existing
                ' file with that name is replaced.
                client.UploadFile(fs, id_upload.ToString & "." & extension, CType(Nothing, Action(Of ULong)))
            End Using
        End Using

        Return id_upload
    End Function


    Public Function tabla_tipo_fichero(lect_hsh As Hashtable, id_tipo_archivo As Integer) As Integer
        Dim id_upload = ""
        Dim hsh_row As New Hashtable
        For Each item As DictionaryEntry In lect_hsh
            If item.Key = "hsh_row" Then

                ' "archivo" must already hold the upload id, as set by the rebuild loop in
                ' subir_documento_archivo. It is converted to Integer when passed on below.
                hsh_row = item.Value
            ElseIf item.Key = "archivo" Then
                id_upload = CStr(item.Value)
            End If
        Next

        'Crear el registro en la tabla corrspondiente del tipo de fichero
        Dim id_vuelta As Integer
        id_vuelta = registro_tabla_upload_personalizada(id_upload, hsh_row, id_tipo_archivo)


        'Update del tipo de fichero correspondiente en la tabla uploads
        update_tabla_uploads_poner_tipo_fichero(id_upload, id_tipo_archivo)

        Return id_vuelta
    End Function

    'Registro en la tabla personalizada
    Public Function registro_tabla_upload_personalizada(id_upload As Integer, hsh As Hashtable, id_tipo_archivo As Integer) As Integer
        Dim bbddintranet = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim id_vuelta As Integer = -1

        ' Preguntar por los datos de esta tabla y trear la tabla para poder rellenarla despues.
        Dim id_gestordocumental As Hashtable = New Hashtable()
        ' The configuration Hashtable supplies the per-type table name under "tabla_upload". The
        ' other two keys are read but not used later in this method.
        id_gestordocumental = bbddintranet.consulta_id_gestordocumental(id_tipo_archivo)
        Dim tabla_upload As String = ""

        For Each item As DictionaryEntry In id_gestordocumental
            If item.Key = "id_gestordocumental" Then
                Dim id_gestor_doc As Integer = CInt(item.Value)
            ElseIf item.Key = "tabla_upload" Then
                tabla_upload = CStr(item.Value)
            ElseIf item.Key = "id_ruta" Then
                Dim id_ruta As Integer = CInt(item.Value)
            End If
        Next

        'Traer la tabla en concreto
        Dim dt As New DataTable
        ' Gets every column of the target table and its MySQL data type. An unknown or empty table
        ' name returns no rows, so nothing is inserted.
        dt = bbddintranet.Consulta_datatable($"SELECT COLUMN_NAME, DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='intranet' and TABLE_NAME = '{tabla_upload}'")

        Dim hsh_pm_tabla As New Hashtable
        Dim dr As DataRow
        For Each dr In dt.Rows
            ' Column names become keys, so enumeration order follows Hashtable hashing, not the
            ' table's column order.
            hsh_pm_tabla.Add(dr("COLUMN_NAME"), dr("DATA_TYPE"))
        Next


        Dim consulta As String
        Dim valores_consulta As String

        Dim si_valores As Boolean = False
        Dim tipo_dato As String = ""
        'recorremos la tabla que vamos a rellenar campo por campo
        consulta = ""
        valores_consulta = ""
        tipo_dato = ""
        For Each item_tb As DictionaryEntry In hsh_pm_tabla
            tipo_dato = CStr(item_tb.Value)
            Dim valor As String = ""
            Dim _enter_ As Boolean = False

            'buscamos el valor
            If item_tb.Key = "id_upload" Then
                valor = id_upload
            ElseIf item_tb.Key = "f_crear" Or item_tb.Key = "fh_creacion" Then
                valor = Now.ToString("yyyy-MM-dd HH:mm:ss")
            ElseIf item_tb.Key = "e_crear" Or item_tb.Key = "id_empleado_creacion" Then
                valor = _auth_id
            Else
                For Each item_hsh As DictionaryEntry In hsh
                    If item_hsh.Key = item_tb.Key Then
                        valor = item_hsh.Value
                        Exit For
                    End If
                Next
            End If

            ' Nothing, "" and "-1" all count as "no value". The column's own name is then written
            ' into the value list below, so both lists keep the same number of items.
            If IsNothing(valor) Or valor = "-1" Or valor = "" Then
                'Buscar el valor entre los posibles conjuntos
                _enter_ = False
            Else

                ' posible tipado del dato
                If valor.Trim = "" Then
                    ' Only a value made entirely of whitespace reaches this branch. It becomes SQL
                    ' Null but does not set si_valores on its own.
                    valores_consulta = "Null, " & valores_consulta
                Else
                    ' Apostrophes become backticks before any formatting, so "O'Neil" is stored as
                    ' "O`Neil".
                    valor = valor.Replace("'", "`")
                    Select Case tipo_dato
                        'numericos
                        Case "int"
                            valor = literal_numero_sql(valor)
                        Case "bigint"
                            valor = literal_numero_sql(valor)
                        Case "bit"
                            valor = literal_numero_sql(valor)
                        'string
                        Case "binary"
                            valor = literal_texto_sql(valor)
                        Case "longblob"
                            valor = literal_texto_sql(valor)
                        Case "decimal" 'importe
                            ' Decimal inputs may use a comma: "12,50" becomes "12.50" and then
                            ' stays unquoted because it parses as a number.
                            valor = literal_numero_sql(valor.Replace(",", "."))
                        Case "double"
                            valor = literal_numero_sql(valor)
                        Case "enum"
                            valor = literal_texto_sql(valor)
                        Case "float"
                            valor = literal_texto_sql(valor)
                        Case "varchar"
                            valor = literal_texto_sql(valor)
                        Case "char"
                            valor = literal_texto_sql(valor)
                        Case "longtext"
                            valor = literal_texto_sql(valor)
                        Case "text" 'observaciones
                            valor = literal_texto_sql(valor)
                        Case "blob"
                            valor = literal_texto_sql(valor)
                        'fechas
                        Case "timestamp"
                            ' CDate parses using the current culture. Text that cannot be read as
                            ' a date throws, which ends the whole insert.
                            valor = "'" & CDate(valor).ToString("yyyy-MM-dd HH:mm:ss") & "'"
                        Case "time"
                            valor = "'" & CDate(valor).ToString("HH:mm:ss") & "'"
                        Case "date"
                            valor = "'" & CDate(valor).ToString("yyyy-MM-dd") & "'"
                        Case "datetime"
                            valor = "'" & CDate(valor).ToString("yyyy-MM-dd HH:mm:ss") & "'"
                        Case Else
                            valor = literal_texto_sql(valor)
                    End Select
                    ' Values and column names are both prepended in the same iteration, so they
                    ' stay aligned. For columns a then b the lists read "b, a, ".
                    valores_consulta = valor & ", " & valores_consulta
                    si_valores = True
                End If


                _enter_ = True
            End If


            consulta = item_tb.Key & ", " & consulta
            If _enter_ = False Then
                valores_consulta = item_tb.Key & ", " & valores_consulta
            End If

        Next

        ' Both lists lose their trailing ", " (two characters): "b, a, " becomes "b, a". No insert
        ' happens if no column got a formatted value.
        If si_valores = True Then
            consulta = consulta.Substring(0, consulta.Length - 2)
            valores_consulta = valores_consulta.Substring(0, valores_consulta.Length - 2)
            Try
                id_vuelta = bbddintranet.ejecutar_insert($"INSERT INTO {tabla_upload} ({consulta}) VALUES ({valores_consulta})")
            Catch ex As Exception
                ' The exception is rethrown unchanged to the caller.
                Throw
            End Try

        End If

        ' Returns ejecutar_insert's result, or -1 when no insert ran.
        Return id_vuelta
    End Function


    Private Shared Function literal_texto_sql(valor As String) As String
        ' Backslashes are doubled and single quotes doubled before wrapping in quotes: a\b'c
        ' becomes 'a\\b''c'.
        Return "'" & valor.Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    Private Shared Function literal_numero_sql(valor As String) As String
        Dim numero As Decimal
        ' Invariant culture with Float style accepts forms like "12.5", "-3" and "1e3", which are
        ' returned trimmed and unquoted. Anything else, such as "12,5" or "abc", falls back to a
        ' quoted text literal.
        If Decimal.TryParse(valor.Trim(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, numero) Then
            Return valor.Trim()
        End If
        Return literal_texto_sql(valor)
    End Function

    Public Function update_tabla_uploads_poner_tipo_fichero(id_upload As Integer, id_tipo_fichero As Integer) As Integer
        Dim bbddintranet = New Funciones(_asunto, _auth_id, _id_cliente)

        Dim query As String = $"UPDATE uploads SET id_tipo_fichero = {id_tipo_fichero} WHERE id_upload = {id_upload}"

        ' The parameter is reused to hold and return whatever ejecutar_update returns.
        id_upload = bbddintranet.ejecutar_update(query)

        Return id_upload
    End Function
    ''' <summary>
    ''' A button click handler. The button's Tag must hold the file type id, and the form containing
    ''' the button must have a TextBox named after that type's principal field.
    ''' </summary>
    Public Sub ver_documento(sender As System.Windows.Forms.Button, e As EventArgs)
        Try

            Dim Bbddintranet As New Funciones(_asunto, _auth_id, _id_cliente)
            Dim btn As Button = sender
            Dim id_tipo_fichero As Integer = btn.Tag ' ID obtenido desde el Tag
            Dim padre As Form = btn.FindForm()
            Dim datos_gestordoc As Hashtable = Bbddintranet.consulta_id_gestordocumental(id_tipo_fichero)

            ' If() treats missing keys as 0 or "", so missing configuration shows up later as an
            ' empty or failed lookup.
            Dim id_gestor_doc As Integer = CInt(If(datos_gestordoc.Item("id_gestordocumental"), 0))
            Dim tabla_upload As String = CStr(If(datos_gestordoc.Item("tabla_upload"), ""))
            Dim id_ruta As Integer = CInt(If(datos_gestordoc.Item("id_ruta"), 0))
            Dim ruta As String = Bbddintranet.Consulta_string($"SELECT ruta FROM rutas WHERE id_ruta = {id_ruta}", "ruta")
            Dim cod_campo As String = Bbddintranet.Consulta_string($"SELECT cod_campo FROM gestorDocumental_gestion_upload_campos 
            WHERE is_principal = '1' AND f_eliminar IS NULL AND id_gestordocumental = {id_gestor_doc} LIMIT 1;", "cod_campo")

            ' Looks up the principal field's TextBox by Name among the parent form's TextBox
            ' controls. The first match wins.
            Dim textbox_campo = Bbddintranet.ObtenerControles(Of TextBox)(padre).FirstOrDefault(Function(c) c.Name = cod_campo)

            If IsNothing(textbox_campo) OrElse String.IsNullOrWhiteSpace(textbox_campo.Text) Then
                MsgBox("No hay documentación vinculada.")
                Return
            End If

            ' The TextBox text is converted through id_dato, and an empty result counts as no
            ' linked document.
            Dim dato_actual As String = Bbddintranet.id_dato(textbox_campo.Text)
            If dato_actual = "" Then
                MsgBox("No hay documentación vinculada.")
                Return
            End If

            ' The highest id_upload for the record is the most recent upload, so only the newest
            ' document is shown.
            Dim consulta As String = $"SELECT id_upload FROM {tabla_upload} WHERE {cod_campo} = {dato_actual} ORDER BY id_upload DESC LIMIT 1;"

            Dim id_uploadd As String = Bbddintranet.Consulta_string(consulta, "id_upload")
            If String.IsNullOrWhiteSpace(id_uploadd) Then
                MsgBox("No hay documentación vinculada.")
                Return
            End If

            Dim local_download_base_folder = "C:\Gestor_Documental\Descargas\"
            Crear_directorio(local_download_base_folder)

            ' A null or blank result means the folder or file was missing or the transfer failed.
            ' DescargarArchivoDesdeSFTP has already shown its own message for most of these cases.
            Dim rutaLocal = DescargarArchivoDesdeSFTP(ruta, id_uploadd, local_download_base_folder)

            If String.IsNullOrWhiteSpace(rutaLocal) Then
                MsgBox("No se pudo descargar el documento.")
                Return
            End If

            If Not AbrirArchivoConAplicacionPredeterminada(rutaLocal) Then
                ' Reached for an extension outside the supported list. A file with no extension
                ' fails silently.
                Dim ext As String = IO.Path.GetExtension(rutaLocal).ToLower()
                If ext <> "" Then
                    MsgBox("Formato no soportado: " & ext)
                End If
            End If

        Catch ex As Exception
            ' Every failure in the handler ends in a message box instead of propagating to the
            ' form.
            MsgBox("Error en ver_documento: " & ex.Message)
        End Try
    End Sub

    Private Shared Function AbrirArchivoConAplicacionPredeterminada(rutaLocal As String) As Boolean
        If String.IsNullOrWhiteSpace(rutaLocal) OrElse Not IO.File.Exists(rutaLocal) Then
            Return False
        End If

        Dim extension As String = IO.Path.GetExtension(rutaLocal).ToLowerInvariant()

        Select Case extension
            ' Only these extensions are opened. Any other extension returns False so callers can
            ' report an unsupported format.
            Case ".pdf", ".doc", ".docx", ".xls", ".xlsx", ".xlsm", ".xlsb", ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".htm", ".html", ".txt"
                ' UseShellExecute lets Windows open the file with the application registered for
                ' its type. This setting is needed because the .NET Core default is False.
                Process.Start(New ProcessStartInfo() With {.FileName = rutaLocal, .UseShellExecute = True})
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Same lookup as ver_documento, but the record id comes in as an argument and soft-deleted
    ''' rows (f_eliminar set) are excluded. Every path returns Nothing, and results reach the user
    ''' only through message boxes and the opened file.
    ''' </summary>
    Function funcion_ver_documento(id As String, id_tipo_fichero As Integer) As Form
        Try
            If String.IsNullOrWhiteSpace(id) Then
                MessageBox.Show("No hay documentación vinculada.")
                Return Nothing
            End If

            Dim Bbddintranet As New Funciones(_asunto, _auth_id, _id_cliente)

            Dim datos_gestordoc As Hashtable = Bbddintranet.consulta_id_gestordocumental(id_tipo_fichero)
            Dim id_gestor_doc As Integer = CInt(If(datos_gestordoc.Item("id_gestordocumental"), 0))
            Dim tabla_upload As String = CStr(If(datos_gestordoc.Item("tabla_upload"), ""))
            Dim id_ruta As Integer = CInt(If(datos_gestordoc.Item("id_ruta"), 0))
            ' Any zero or empty configuration value stops the method before any query uses it.
            If id_gestor_doc = 0 OrElse tabla_upload = "" OrElse id_ruta = 0 Then
                MessageBox.Show("No se pudo obtener la configuración del gestor documental.")
                Return Nothing
            End If

            Dim ruta As String = Bbddintranet.Consulta_string($"SELECT ruta FROM rutas WHERE id_ruta = {id_ruta}", "ruta")
            Dim cod_campo As String = Bbddintranet.Consulta_string($"SELECT cod_campo FROM gestorDocumental_gestion_upload_campos WHERE is_principal = '1' AND f_eliminar IS NULL AND id_gestordocumental = {id_gestor_doc} LIMIT 1;", "cod_campo")

            ' id is inserted unquoted, so it must be a literal that fits the principal field's
            ' column type.
            Dim consulta As String = $"SELECT id_upload FROM {tabla_upload} WHERE f_eliminar IS NULL AND {cod_campo} = {id} ORDER BY id_upload DESC LIMIT 1;"

            Dim id_upload As String = Bbddintranet.Consulta_string(consulta, "id_upload")
            If String.IsNullOrWhiteSpace(id_upload) Then
                MessageBox.Show("No hay documentación vinculada.")
                Return Nothing
            End If

            Dim local_download_base_folder = "C:\Gestor_Documental\Descargas\"
            Crear_directorio(local_download_base_folder)
            Dim rutaLocal = DescargarArchivoDesdeSFTP(ruta, id_upload, local_download_base_folder)
            If String.IsNullOrWhiteSpace(rutaLocal) Then
                MessageBox.Show("No se encontró el archivo en el servidor.")
                Return Nothing
            End If

            If Not AbrirArchivoConAplicacionPredeterminada(rutaLocal) Then
                Dim ext As String = IO.Path.GetExtension(rutaLocal).ToLower()
                If ext <> "" Then MessageBox.Show("Formato no soportado: " & ext)
            End If

            Return Nothing

        Catch ex As Exception
            MessageBox.Show("Error en funcion_ver_documento: " & ex.Message)
            Return Nothing
        End Try
    End Function



    Public Function DescargarArchivoDesdeSFTP(remotePath As String, id_upload As String, localFolder As String) As String
        ' These argument checks run outside the Try, so the ArgumentException reaches the caller
        ' instead of becoming a message box.
        If String.IsNullOrWhiteSpace(remotePath) Then Throw New ArgumentException("remotePath")
        If String.IsNullOrWhiteSpace(id_upload) Then Throw New ArgumentException("id_upload")
        If String.IsNullOrWhiteSpace(localFolder) Then Throw New ArgumentException("localFolder")

        Try
            Directory.CreateDirectory(localFolder)

            Using sftp As New Renci.SshNet.SftpClient(SftpHost, SftpPort, SftpUser, SftpPassword)
                sftp.Connect()

                If Not sftp.Exists(remotePath) Then
                    MessageBox.Show($"El directorio remoto no existe: {remotePath}")
                    Return Nothing
                End If

                ' Takes the first regular file whose name without extension equals the id,
                ' ignoring case. For id "57", "57.pdf" matches but "157.pdf" does not.
                For Each archivo_remoto In sftp.ListDirectory(remotePath)
                    If archivo_remoto.IsRegularFile AndAlso String.Equals(IO.Path.GetFileNameWithoutExtension(archivo_remoto.Name), id_upload, StringComparison.OrdinalIgnoreCase) Then
                        Dim localPath = IO.Path.Combine(localFolder, archivo_remoto.Name)

                        ' File.Create replaces any earlier download with the same name in the
                        ' local folder.
                        Using fileStream = File.Create(localPath)
                            sftp.DownloadFile(archivo_remoto.FullName, fileStream)
                        End Using

                        Return localPath
                    End If
                Next

                ' Returns Nothing without a message when the folder has no file for this id.
                Return Nothing
            End Using

        Catch ex As Renci.SshNet.Common.SshConnectionException
            ' The more specific SSH.NET exceptions are caught before Exception so they show their
            ' own messages. In every failure case the method returns Nothing.
            MessageBox.Show("Error de conexión SFTP: " & ex.Message)
        Catch ex As Renci.SshNet.Common.SftpPathNotFoundException
            MessageBox.Show("Ruta SFTP no encontrada: " & ex.Message)
        Catch ex As Exception
            MessageBox.Show("Error al descargar desde SFTP: " & ex.Message)
        End Try

        Return Nothing
    End Function

    Public Function subir_documento_solo_uploads(archivo As String) As Integer
        Dim bbddintranet = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_vuelta As Integer = -1
        ' Performs the uploads insert and the SFTP transfer of subir_documento_archivo, but never
        ' writes the per-type table. The path is not checked first, so a bad path throws in
        ' FileLen or CreateMD5Sum.
        Dim ruta_sftp = bbddintranet.Consulta_string($"SELECT r.ruta FROM rutas as r LEFT JOIN gestorDocumental_gestion_upload as g on g.id_ruta=r.id_ruta WHERE g.id_tipo_fichero = {_id_tipo_fichero}", "ruta")

        Dim ruta_archivo = archivo
        Dim extension = ruta_archivo.Split(".")(ruta_archivo.Split(".").Count - 1)

        Dim _tamano_ As Long
        Dim _hash_ As String
        Dim Lista_archivos As New List(Of Hashtable)
        _tamano_ = FileLen(ruta_archivo) 'tamano en bytes
        _hash_ = CreateMD5Sum(ruta_archivo)

        Dim _fila_file_ As Hashtable = New Hashtable
        _fila_file_.Add("archivo", archivo)
        _fila_file_.Add("ruta_archivo", ruta_archivo)
        _fila_file_.Add("tamano", _tamano_)
        _fila_file_.Add("hash", _hash_)
        _fila_file_.Add("extension", extension)
        Lista_archivos.Add(_fila_file_)

        If Lista_archivos.Count <> 0 Then
            For i As Integer = 0 To Lista_archivos.Count - 1 Step 1

                Dim _rgstr_upl_ As Hashtable = Lista_archivos(i)

                ' 1. Insertamos el registro en la tabla uploads y nos de vuelve el numero de upload
                id_vuelta = Me.tabla_uploads(_rgstr_upl_, _id_tipo_fichero)

                ' 2. Subimos el archivo por sftp con el id del upload
                id_vuelta = Me.Subir_archivo_sftp(_rgstr_upl_, ruta_sftp, id_vuelta)

            Next
        End If
        ' Returns the upload id, or -1 if the single-entry loop did not run.
        Return id_vuelta
    End Function
    ''' <summary>
    ''' directory_tipo is the remote folder to search. The return value is the expected local path.
    ''' </summary>
    Public Function descargar_documento_upload(id_upload As Integer, directory_tipo As String) As String
        Crear_directorio("C:\Gestor_Documental\Descargas\")
        Dim local_download_base_folder = "C:\Gestor_Documental\Descargas\"
        Dim extension As String = ""
        Dim id_upl As String = ""

        Dim client As New Renci.SshNet.SftpClient(SftpHost, SftpPort, SftpUser, SftpPassword)
        client.Connect()

        For Each archivo_remoto In client.ListDirectory(directory_tipo)
            ' Matches on the text before the first dot and takes the second dot segment as the
            ' extension. "57.pdf" gives id "57" and extension "pdf".
            If archivo_remoto.Name.Split(".")(0).Length > 0 Then
                If archivo_remoto.Name.Split(".")(0) = id_upload.ToString Then
                    extension = archivo_remoto.Name.ToString.Split(".")(1)
                    id_upl = archivo_remoto.Name.ToString.Split(".")(0)
                    Dim fileStream As FileStream = File.Create(Path.Combine(local_download_base_folder, archivo_remoto.Name))
                    client.DownloadFile(archivo_remoto.FullName, fileStream)
                    fileStream.Close()
                    Exit For
                End If
            End If
        Next

        client.Disconnect()
        ' If nothing matched, id_upl and extension stay empty, so the returned path ends in "\."
        ' and points to no downloaded file.
        Return Path.Combine(local_download_base_folder, id_upl & "." & extension)
    End Function

    ''' <summary>
    ''' rutas are full remote file paths. The pages are merged in list order into a local PDF, and
    ''' only its file name is returned.
    ''' </summary>
    Public Function unir_ficheros_pdf_en_servidor(rutas As List(Of String), nombre_fichero As String) As String
        ' nombre_fichero "12" gives "inform_circuito_12.pdf".
        Dim nombre_archivo_ins As String = "inform_circuito_" & nombre_fichero & ".pdf"
        Dim ruta_local As String = "C:\Gestor_Documental\Descargas\" & "inform_circuito_" & nombre_fichero & ".pdf"
        Dim lista_archivos As New List(Of String)

        ' An empty list returns "Error.pdf" without connecting to the server or writing a file.
        If rutas.Count = 0 Then
            nombre_archivo_ins = "Error.pdf"
            Return nombre_archivo_ins
        End If

        Dim pdfReaders As New List(Of iTextSharp.text.pdf.PdfReader)

        Using client As New Renci.SshNet.SftpClient(SftpHost, SftpPort, SftpUser, SftpPassword)
            client.Connect()
            For Each ruta_remota As String In rutas
                ' Paths that do not exist on the server are skipped silently, so the result can
                ' have fewer documents than requested.
                If client.Exists(ruta_remota) Then
                    Using memStream As New MemoryStream()
                        client.DownloadFile(ruta_remota, memStream)
                        ' The stream is rewound after the download so PdfReader reads it from the
                        ' first byte.
                        memStream.Position = 0
                        Dim reader As New iTextSharp.text.pdf.PdfReader(memStream)
                        pdfReaders.Add(reader)
                    End Using
                End If
            Next
            client.Disconnect()
        End Using
        ' Unir PDFs
        Crear_directorio("C:\Gestor_Documental\Descargas\")
        Using fs As New FileStream(ruta_local, FileMode.Create)
            Using doc As New iTextSharp.text.Document()
                Using pdfCopy As New iTextSharp.text.pdf.PdfCopy(doc, fs)
                    ' The Document must be open before PdfCopy accepts pages.
                    doc.Open()
                    For Each reader In pdfReaders
                        ' iTextSharp numbers pages from 1, so the loop covers pages 1 through
                        ' NumberOfPages.
                        For i As Integer = 1 To reader.NumberOfPages
                            pdfCopy.AddPage(pdfCopy.GetImportedPage(reader, i))
                        Next
                        reader.Close()
                    Next
                End Using
            End Using
        End Using

        Return nombre_archivo_ins
    End Function

    Private Function Crear_directorio(ruta As String) As String
        ' CreateDirectory also creates any missing parent folders. The returned path has "\"
        ' appended even if it already ends with one.
        If Not IO.Directory.Exists(ruta) Then IO.Directory.CreateDirectory(ruta)
        Return ruta & "\"
    End Function
End Class
