Imports System.IO
Imports System.Windows.Forms
Imports ICSharpCode.SharpZipLib.Zip
Imports MySqlConnector

''' <summary>
''' Form that lists the pending emails of the selected mailbox account and their attachments, and
''' records each email as downloaded or discarded in the DodoM_mail_* tables. Downloaded files are
''' deduplicated by MD5.
''' </summary>
Public Class Panel_descargas
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form

    Public delegacion_auth_id As String = ""
    Public id_isometrico As Integer
    Public orden As Integer = 0
    'variables necesarias para el filtrado
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)

    'variable necesaria para filtrar
    Public cadena_busqueda As String = ""

    'Variables para la previsualizacion del PDF
    Dim bt_seleccionados As New List(Of String)
    Dim ultimo_seleccionado As Integer
    Dim hsh_elemento As New Hashtable
    Dim ruta_previsualizar As String

    'Variable para la ruta de descarga de loos ficheros
    Dim ruta_destino_ficheros As String
    Dim cuenta_mail As String
    Dim pass As String
    Dim id_cuenta_mail_solvirel As Integer
    Dim id_tipo_fichero As Integer
    ''' <summary>
    ''' One ProgressBar is shared by preview and download. Each run adds it to tlp_correo at its own
    ''' cell.
    ''' </summary>
    Dim pg As New ProgressBar
    Dim cuenta_pg As Integer = 0
    Private Sub Panel_descargas_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim Fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fntlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        '-------------------------------------------------
        '-- MAXIMIZAR FORMULARIO
        '-------------------------------------------------
        Me.WindowState = FormWindowState.Maximized

        '-------------------------------------------------
        '---- CONFIGURAR PANEL DE OPCIONES DE DESCARGAS
        '-------------------------------------------------
        Dim gb_descargas_correo As New GroupBox
        ' The form grid is 20 by 20 cells at 5% each. This box takes columns 13-14, after
        ' gb_correo (columns 0-6) and gb_buscador (columns 7-12).
        tlp_panel_descargas.Controls.Add(gb_descargas_correo, 13, 0)
        Me.tlp_panel_descargas.SetColumnSpan(gb_descargas_correo, 2)
        Me.tlp_panel_descargas.SetRowSpan(gb_descargas_correo, 3)

        '.....................................................
        'Panel de opciones: credenciales y descarga manual
        '.....................................................
        Dim tlp_opciones As New TableLayoutPanel
        tlp_opciones = fntlp.crear_tlp(5, 5, "tlp_correo", 1)

        'Asunto del correo
        Dim lb_mail As New Label
        lb_mail = Fn.crear_cuadro_herramienta(4, "lb_mail", "Mail", 0, 1)

        'Actualizar contraseña
        Dim bt_password As New Button
        bt_password = Fn.crear_cuadro_herramienta(5, "bt_password", "Actualizar Password", 0, 1)

        Dim bt_previsualizar As New Button
        bt_previsualizar = Fn.crear_cuadro_herramienta(5, "bt_previsualizar", "Previsualizar", 0, 1)
        AddHandler bt_previsualizar.Click, AddressOf bt_previsualizar_Click

        'Botón para descargar los adjuntos
        Dim bt_descargar As New Button
        bt_descargar = Fn.crear_cuadro_herramienta(5, "bt_descargar", "Descargar", 0, 0)
        AddHandler bt_descargar.Click, AddressOf bt_descargar_Click

        Dim bt_no_descargar As New Button
        bt_no_descargar = Fn.crear_cuadro_herramienta(5, "bt_no_descargar", "No Descargar", 0, 0)
        AddHandler bt_no_descargar.Click, AddressOf bt_no_descargar_Click

        'Seleccionar cuenta de correo
        Dim cb_cuenta_mail As New ComboBox
        cb_cuenta_mail = Fn.crear_cuadro_herramienta(1, "cb_cuenta_mail", "", 0, 1)
        Dim dt_cuenta_mail As New DataTable
        ' Only accounts whose f_eliminar is NULL are offered.
        Dim sql_dt_cuenta_mail As String = "SELECT id_cuenta_mail_solvirel as codigo, cuenta_mail_solvirel as nombre " &
                                            "FROM DodoM_mail_configuracion_descarga " &
                                            "WHERE f_eliminar IS NULL;"
        dt_cuenta_mail = Fn.Consulta_datatable(sql_dt_cuenta_mail)
        Fn.cargar_combobox(cb_cuenta_mail, dt_cuenta_mail)

        '-------Colocar los controles
        tlp_opciones.Controls.Add(lb_mail, 0, 0)
        tlp_opciones.Controls.Add(bt_password, 0, 1)   'columnas, filas

        tlp_opciones.Controls.Add(cb_cuenta_mail, 1, 0)
        tlp_opciones.SetColumnSpan(cb_cuenta_mail, 2)

        tlp_opciones.Controls.Add(bt_previsualizar, 4, 0)
        tlp_opciones.Controls.Add(bt_descargar, 4, 1)
        tlp_opciones.Controls.Add(bt_no_descargar, 4, 2)

        '-----Colocar el panel en el primer GB
        gb_correo.Controls.Add(tlp_opciones)

        '.....................................................
        'Eventos
        '.....................................................
        AddHandler cb_cuenta_mail.SelectedIndexChanged, AddressOf cb_cuenta_mail_SelectedIndexChanged

        '.....................................................
        'Valores INICIALES
        '.....................................................
        'Seleccionar el índice inicial 
        cb_cuenta_mail.SelectedValue = 1
        ' The SelectedIndexChanged handler attached above may already have run when SelectedValue
        ' was set. The loop below overwrites its values, and here "yyyy" in ruta_destino_ficheros
        ' is replaced with the current year as well.
        id_cuenta_mail_solvirel = cb_cuenta_mail.SelectedValue

        'seleccionar los datos iniciales de la cuenta de correo
        Dim dt_datos_cuenta_correo As New DataTable
        dt_datos_cuenta_correo = Fn.datos_cuenta_mail(id_cuenta_mail_solvirel)

        ' If the query returns several rows, the last one wins. With no rows, the fields keep
        ' their previous values.
        For Each row In dt_datos_cuenta_correo.Rows
            cuenta_mail = row("cuenta_mail_solvirel")
            ' A NULL password is treated as an empty string.
            pass = IIf(IsDBNull(row("password")), "", row("password"))

            ' Files are written as this folder followed directly by the file name, so the stored
            ' path must end with a backslash.
            ruta_destino_ficheros = row("ruta_destino_ficheros").Replace("yyyy", Int(DateAndTime.Year(Now)))
            ruta_previsualizar = row("ruta_previsualizar")

            id_tipo_fichero = row("id_tipo_fichero")
        Next

        'Crear ruta destino de ficheros
        Crear_directorio(ruta_destino_ficheros)

    End Sub
    ''' <summary>
    ''' Creates the folder and any missing parents. The returned path always ends with a backslash.
    ''' </summary>
    Private Function Crear_directorio(ruta As String) As String
        If Not Directory.Exists(ruta) Then Directory.CreateDirectory(ruta)
        Return ruta & "\"
    End Function
    Private Sub bt_descargar_Click(sender As Object, e As EventArgs)
        Dim bt_descargarAdjunto As New Button
        bt_descargarAdjunto = sender

        '1.Descargar los adjuntos de correos y los qye son repeetidos se actualiza su estado en la tabla de DodoM_mail_uids_email 
        Dim id_cuenta_mail As Integer = 1
        ' The mailbox and folders used are the ones in cuenta_mail, pass and the path fields,
        ' filled from cb_cuenta_mail.
        gb_correo.Enabled = False
        Try
            descargar_adjuntos(id_cuenta_mail)
        Finally
            gb_correo.Enabled = True
        End Try

        ' The button stays disabled until a later Previsualizar finds messages on the server
        ' again.
        bt_descargarAdjunto.Enabled = False
    End Sub
    Private Sub bt_no_descargar_Click(sender As Object, e As EventArgs)
        Dim Fn As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim id_cuenta_mail As Integer = 1

        no_descargar_adjuntos(id_cuenta_mail)
        Dim btn As Button = CType(sender, Button)
        ' The discard button disables itself and Previsualizar is enabled, so the list is rebuilt
        ' before the next action.
        btn.Enabled = False

        For Each ctrl As Button In Fn.ObtenerControles(Of Button)(gb_correo)
            If ctrl.Name = "bt_previsualizar" Then
                CType(ctrl, Button).Enabled = True
            End If
        Next
    End Sub
    Private Sub bt_previsualizar_Click(sender As Object, e As EventArgs)
        Dim bt_previsualizar As New Button
        bt_previsualizar = sender

        Dim Fn As New Funciones(_asunto, _auth_id, _id_cliente)

        'Borrar el groupbox
        Dim gb_borrar As GroupBox
        ' Each preview adds new gb_email and gb_ficheros boxes at the same cells. The old boxes
        ' are removed first so the name lookups for "dtg_email" in the download and discard
        ' handlers reach the current grid.
        For Each ctrl As GroupBox In Fn.ObtenerControles(Of GroupBox)(tlp_zona_trabajo)
            gb_borrar = New GroupBox
            gb_borrar = ctrl
            tlp_zona_trabajo.Controls.Remove(gb_borrar)
        Next

        '2.Actualizar el grid de mail_uids_no_descargados

        If CInt(listar_correos_sin_descargar()) <> 0 Then
            ' The value tested is the number of messages on the server, not the number pending, so
            ' the buttons are enabled whenever the mailbox is not empty.
            For Each ctrl As Button In Fn.ObtenerControles(Of Button)(gb_correo)
                If ctrl.Name = "bt_descargar" Or ctrl.Name = "bt_no_descargar" Then
                    CType(ctrl, Button).Enabled = True
                End If
            Next
        End If

    End Sub

    Function descargar_adjuntos(ByVal id_cuenta_mail As Integer)
        '------------------------------------------------------------------------------------------------
        '-- DESCARGAR FICHEROS ADJUNTOS Y ACTUALIZAR TABLAS DE UIDS y FICHEROS
        '-- TABLAS_______ DodoM_mail_configuracion_descarga, DodoM_mail_uids_email, DodoM_mail_uids_aviso, DodoM_mail_uids_email_descargados
        '------------------------------------------------------------------------------------------------
        'Extensiones aceptadas
        '1.  PDF(".pdf")
        '2.  EXCEL (".xls", ".xlsx")
        '------------------------------------------------------------------------------------------------

        Dim cons As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim Fn As New Funciones(_asunto, _auth_id, _id_cliente)

        '1.-Seleccionar los datos de configuración del cclientetcp seleccionado
        Dim tlp_correo As New TableLayoutPanel
        For Each ctrl As TableLayoutPanel In Fn.ObtenerControles(Of TableLayoutPanel)(gb_correo)
            If ctrl.Name = "tlp_correo" Then
                tlp_correo = ctrl
                Exit For
            End If
        Next

        '1.1 Comprobar si tieen datos
        Dim dtg_email As New DataGridView
        For Each ctrl As DataGridView In Fn.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_email" Then
                dtg_email = ctrl
                Exit For
            End If
        Next

        ' dtg_email is built by listar_correos_sin_descargar. When none exists yet, the lookup
        ' leaves an empty new grid and the function returns Nothing, so Previsualizar must have
        ' run first.
        If dtg_email.RowCount = 0 Then Exit Function
        '---------------------------------------------------------------------------

        Dim pop_mail As New OpenPop.Pop3.Pop3Client
        Try

        ' Port 995 with the SSL flag set is POP3 over TLS. The host is fixed; only the account
        ' changes with the combo.
        pop_mail.Connect("mail.empresa.example", 995, True) ' Server name, Port, Usar SSL - Verdadero o falso
        pop_mail.Authenticate(cuenta_mail, pass) 'Usuario y Contraseña

        'Configurar la ruta para modificar
        Dim ficheros_repetidos As Integer


        Dim numerocorreos As Integer = pop_mail.GetMessageCount
        Dim ruta_destino As String = ruta_destino_ficheros & "_IMPORTADOS_PREVIAMENTE_\"
        Dim hash_file As String = ""

        '---------------------------------------------------------------
        '2-- OBTENER LOS MENSAJES DE CORREO YA IMPORTADOS PREVIAMENTE
        '----------------------------------------------------------------

        Dim lista_uids As New List(Of String)
        ' UIDs come back in message-number order, which the i + 1 lookup below relies on.
        lista_uids = pop_mail.GetMessageUids

        Dim lista_uids_email_descargados As New List(Of String)
        ' The whole table is read on every run and searched with Contains for each server message.
        lista_uids_email_descargados = cons.consulta_lista_string_campo_definido("SELECT cod_list_uid FROM DodoM_mail_uids_email_descargados", "cod_list_uid")

        Dim lista_uids_no_descargados As New List(Of String)
        lista_uids_no_descargados = cons.consulta_lista_string_campo_definido("SELECT cod_list_uid FROM DodoM_mail_uids_email_no_descargados", "cod_list_uid")

        '--------------------------------------------------------------------------------------------
        '3.- OBTENER LOS ADJUNTOS DE LOS MENSAJES Y EN FUNCIÓN DE LA CUENTA DE CORREO DESCARGAR LOS FICHEROS
        '--------------------------------------------------------------------------------------------
        pg.Maximum = Math.Max(lista_uids.Count - 1, 0)
        tlp_correo.Controls.Add(pg, 3, 2)
        tlp_correo.SetColumnSpan(pg, 2)
        pg.BringToFront()
        pg.Width = 180
        cuenta_pg = 0


        For i = 0 To lista_uids.Count - 1 'numerocorreos - 1


            ' The grid selection is not read here. Every server message whose UID is neither in
            ' DodoM_mail_uids_email_descargados nor in DodoM_mail_uids_email_no_descargados is
            ' fetched.
            If Not (lista_uids_email_descargados.Contains(lista_uids.Item(i)) Or lista_uids_no_descargados.Contains(lista_uids.Item(i))) Then

                ' POP3 message numbers start at 1 while lista_uids is 0-based, so the UID at index
                ' i belongs to message i + 1 of the same session.
                Dim message As OpenPop.Mime.Message = pop_mail.GetMessage(i + 1)

                Dim from_ As String = message.Headers.From.ToString
                Dim from_limpio As String = Fn.normalizar_nombre_fichero(Fn.from_limpio(from_), 0)
                Dim f_mail As Date = message.Headers.DateSent 'fecha de envio
                Dim f_mailstring As String = f_mail.ToString("yyyy-MM-dd HH:mm:ss")
                Dim subject As String = message.Headers.Subject.ToLower


                'Insert de la tabla DodoM_mail_uids_email_descargados
                Dim dt_mail_uid_email_descargado As New DataTable
                dt_mail_uid_email_descargado.Columns.Add("cod_list_uid")
                dt_mail_uid_email_descargado.Columns.Add("from_")
                dt_mail_uid_email_descargado.Columns.Add("from_limpio")
                dt_mail_uid_email_descargado.Columns.Add("f_mail")
                dt_mail_uid_email_descargado.Columns.Add("subject")
                dt_mail_uid_email_descargado.Columns.Add("is_completo")
                dt_mail_uid_email_descargado.Columns.Add("id_cuenta_mail_solvirel")
                dt_mail_uid_email_descargado.Columns.Add("e_crear")
                dt_mail_uid_email_descargado.Columns.Add("f_crear")
                ' The message row is inserted with is_completo 0 and no UID before any attachment
                ' is handled. Its UID is stored once every attachment is handled, so a message that
                ' fails partway is not skipped by later runs.
                dt_mail_uid_email_descargado.Rows.Add(DBNull.Value, from_, from_limpio, f_mailstring, subject, 0, id_cuenta_mail_solvirel, _auth_id, Now)

                ' The returned value is stored as id_list_uid in every file row and is the key of
                ' the final is_completo update.
                Dim id_list_uid As Integer = Fn.insert_tabla(dt_mail_uid_email_descargado, "DodoM_mail_uids_email_descargados")

                '------Bucle para descargar cada fichero
                Dim msg_descargada As Integer = 0

                For Each adjunto As OpenPop.Mime.MessagePart In message.FindAllAttachments
                    Dim from_message As String = from_
                    ' Any directory part of the attachment name is dropped, so the name is only
                    ' ever joined to the configured folders. '*' is replaced first because it is
                    ' not allowed in Windows file names.
                    Dim nombre_Fichero_original As String = Path.GetFileName(Fn.normalizar_nombre_fichero(adjunto.FileName.Replace("*", "_"), 1))

                    '- Generar la ruta del fichero en formato MD5
                    If adjunto.FileName.ToLower.EndsWith(".pdf") Or adjunto.FileName.ToLower.EndsWith(".xls") Or adjunto.FileName.ToLower.EndsWith(".xlsx") Then
                        '---------------------------------------------------------------
                        ' GENERAR EL NOMBRE DEL FICHERO PARA GURDARLO  (calcular longitudes que superen 255 caract)
                        '---------------------------------------------------------------
                        Dim longitud_ruta_destino As Integer = ruta_destino.Length
                        Dim longitud_nombre_fichero_original As Integer = nombre_Fichero_original.Length
                        ' The limit is measured against ruta_destino, the _IMPORTADOS_PREVIAMENTE_
                        ' path, although the file is written under ruta_previsualizar and
                        ' ruta_destino_ficheros.
                        Dim longitud_maxima_restante = 255 - longitud_ruta_destino
                        ' Takes the last dot-separated part in lower case. The filter above
                        ' guarantees it is pdf, xls or xlsx.
                        Dim extension As String = nombre_Fichero_original.Split(".")(nombre_Fichero_original.Split(".").Count - 1).ToLower

                        ' Example: a 200-character path and a 70-character name give 270 > 255.
                        ' That leaves 55, so the name becomes its first 51 characters plus ".pdf".
                        If longitud_nombre_fichero_original + longitud_ruta_destino > 255 Then
                            nombre_Fichero_original = (nombre_Fichero_original.Substring(0, longitud_maxima_restante - 4)) & "." & extension
                        End If


                        ' The attachment is first written to the preview folder only so it can be
                        ' hashed. The copy in ruta_destino_ficheros and the upload happen only for
                        ' content whose MD5 is not yet recorded, so a file sent in several emails
                        ' is stored once.
                        File.WriteAllBytes(ruta_previsualizar & nombre_Fichero_original, adjunto.Body)
                        hash_file = Fn.CreateMD5Sum(ruta_previsualizar & nombre_Fichero_original) 'Hascode del fichero

                        If Not Fn.existe_fichero_descargado(hash_file) Then

                            'Levantar el fichero si no existe en DODO
                            File.WriteAllBytes(ruta_destino_ficheros & nombre_Fichero_original, adjunto.Body)

                            '.---------------- GESTOR DOCUMENTAL ------------------
                            Dim gf As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_tipo_fichero)
                            Dim id_upload As Integer = gf.subir_documento_solo_uploads(ruta_destino_ficheros & nombre_Fichero_original)

                            '-----------------------------------------------------
                            ' Insert tabla
                            '-----------------------------------------------------
                            Dim is_descargado As String = "1"
                            ' The file row is inserted whether or not the upload worked. An
                            ' id_upload of -1 is recorded with is_descargado 0.
                            If id_upload = -1 Then
                                is_descargado = "0"
                            End If

                            'Datos del fichero descargado
                            Dim dt_file_descargado As New DataTable
                            dt_file_descargado.Columns.Add("hash_file")
                            dt_file_descargado.Columns.Add("id_list_uid")
                            dt_file_descargado.Columns.Add("nombre_file")
                            dt_file_descargado.Columns.Add("id_tipo_fichero")
                            dt_file_descargado.Columns.Add("extension")
                            dt_file_descargado.Columns.Add("is_descargado")
                            dt_file_descargado.Columns.Add("id_upload")
                            dt_file_descargado.Columns.Add("e_crear")
                            dt_file_descargado.Columns.Add("f_crear")
                            dt_file_descargado.Rows.Add(hash_file, id_list_uid, nombre_Fichero_original, id_tipo_fichero, extension, is_descargado, id_upload, _auth_id, Now)

                            '5.2.Insert de la tabla DodoM_mail_uids_email_hash_files
                            Dim id_list_uid_descargado As Integer = Fn.insert_tabla(dt_file_descargado, "DodoM_mail_uids_email_hash_files")

                            ' msg_descargada counts only files that are new by hash. After the
                            ' loop the message is set to is_completo = 1 only when this is above
                            ' zero, so a message whose attachments were all duplicates stays at 0.
                            msg_descargada = msg_descargada + 1
                            hash_file = ""
                        End If




                        '--------------Ficheros comprimidos-----------------
                        '.ZIP. no hay que filtrar
                        '------------------------------------------------

                        If adjunto.FileName.EndsWith(".zip") Then

                            Dim from_file As String = adjunto.FileName
                            Dim empfile As ZipInputStream = New ZipInputStream(File.OpenRead(ruta_destino_ficheros & nombre_Fichero_original))
                            Dim entradazip As ZipEntry

                            Do
                                entradazip = empfile.GetNextEntry
                                If entradazip Is Nothing Then Exit Do

                                'Filtrar dentro de los ficheros comprimidos
                                'Obliga a tenerlo en el nombre del fichero

                                Dim nombre_Fichero_original_zip As String = Path.GetFileName(Fn.normalizar_nombre_fichero(Path.GetFileName("From (" & from_message & ")_" & entradazip.Name), 1))
                                Dim nombre_temporal_para_hashcode As String = ruta_destino_ficheros & nombre_Fichero_original_zip

                                Dim hash_file_zip As String
                                Dim fileoutputstream As FileStream
                                Dim filezip As FileStream
                                Dim readZip As Integer

                                'Si la dirección provoca error la crea
                                Try
                                    fileoutputstream = File.Create(ruta_previsualizar & nombre_Fichero_original_zip)
                                    filezip = File.Create(nombre_temporal_para_hashcode)
                                Catch excep As DirectoryNotFoundException
                                    Directory.CreateDirectory(Path.GetDirectoryName(nombre_temporal_para_hashcode))
                                    fileoutputstream = File.Create(ruta_previsualizar & nombre_Fichero_original_zip)
                                    filezip = File.Create(nombre_temporal_para_hashcode)
                                End Try

                                Dim archivo(2048) As Byte
                                Do
                                    readZip = empfile.Read(archivo, 0, archivo.Length)
                                    If readZip > 0 Then
                                        fileoutputstream.Write(archivo, 0, readZip)
                                        hash_file_zip = Fn.CreateMD5Sum(ruta_previsualizar & nombre_Fichero_original_zip)
                                        File.Delete(ruta_previsualizar & nombre_Fichero_original_zip)

                                        If Not Fn.existe_fichero_descargado(hash_file_zip) Then
                                            filezip.Write(archivo, 0, readZip)

                                            Dim dt_file_file_zip_descargado As New DataTable
                                            dt_file_file_zip_descargado.Columns.Add("hash_file")
                                            dt_file_file_zip_descargado.Columns.Add("id_list_uid")
                                            dt_file_file_zip_descargado.Columns.Add("nombre_file")
                                            dt_file_file_zip_descargado.Columns.Add("e_crear")
                                            dt_file_file_zip_descargado.Columns.Add("f_crear")
                                            dt_file_file_zip_descargado.Rows.Add(hash_file_zip, id_list_uid, nombre_Fichero_original_zip, _auth_id, Now)

                                            '5.2.Insert de la tabla DodoM_mail_uids_email_hash_files
                                            Dim id_file_file_zip_descargado As Integer = Fn.insert_tabla(dt_file_file_zip_descargado, "DodoM_mail_uids_email_hash_files")
                                        End If

                                    Else
                                        Exit Do
                                    End If

                                Loop
                                fileoutputstream.Close()
                                filezip.Close()
                            Loop
                            empfile.Close()
                        End If

                        '---------Fin de los ficheros comprimidos-----------------
                    End If


                Next
                Fn.Consulta_datatable_p("UPDATE DodoM_mail_uids_email_descargados SET cod_list_uid = @uid WHERE id_list_uid = @id", New List(Of MySqlParameter) From {New MySqlParameter("@uid", lista_uids.Item(i)), New MySqlParameter("@id", id_list_uid)})

                'Actualizar estado del mensaje
                If msg_descargada > 0 Then
                    'Actualizamos el estado en la base de datos
                    id_list_uid = Fn.ejecutar_update("UPDATE DodoM_mail_uids_email_descargados SET is_completo = 1 WHERE id_list_uid = " & id_list_uid)  'CADENA SQL
                End If

            End If 'Si el mensaje no ha sido leido

            cuenta_pg = cuenta_pg + 1
            ' DoEvents repaints the bar and also runs any pending clicks or other UI events before
            ' the loop continues.
            Application.DoEvents()

            ' cuenta_pg counts every UID, skipped ones too, and the cap keeps Value within
            ' Maximum.
            If cuenta_pg <= pg.Maximum Then
                pg.Value = cuenta_pg
            End If

        Next
        tlp_correo.Controls.Remove(pg)


        pop_mail.Disconnect()

        ' Returns the server message count, not the number of messages or files stored.
        Return numerocorreos
        Finally
            pop_mail.Dispose()
        End Try

    End Function
    Public Function listar_correos_sin_descargar()
        '-------------------------------------------------------------------------------------
        'DESECHA: 

        '  1. Los que ya han sido previamente importados
        '  2. Los que ya no se van a importar nunca
        '-------------------------------------------------------------------------------------

        Dim cons As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim Fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim fntlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        '1.-Seleccionar los datos de configuración del cclientetcp seleccionado
        Dim tlp_correo As New TableLayoutPanel
        For Each ctrl As TableLayoutPanel In Fn.ObtenerControles(Of TableLayoutPanel)(gb_correo)
            If ctrl.Name = "tlp_correo" Then
                tlp_correo = ctrl
                Exit For
            End If
        Next


        Dim pop_mail As New OpenPop.Pop3.Pop3Client
        Try

        pop_mail.Connect("mail.empresa.example", 995, True) ' Server name, Port, Usar SSL - Verdadero o falso

        'Seleccionar cada cuenta de mail configurada en la tabla DodoM_mail_configuracion_descarga
        pop_mail.Authenticate(cuenta_mail, pass) 'Usuario y Contraseña

        'Configurar la ruta para modificar
        Dim ficheros_repetidos As Integer


        Dim numerocorreos As Integer = pop_mail.GetMessageCount
        Dim ruta_destino As String = ruta_destino_ficheros & "_IMPORTADOS_PREVIAMENTE_\"
        Dim hash_file As String = ""

        '---------------------------------------------------------------
        '2-- OBTENER LISTADO DE UIDS PARA PODER FILTRAR
        '----------------------------------------------------------------

        '2.1.- Obtener lista de UIDS de los mensajes de correo electrónico del servidor de correo
        Dim lista_uids As New List(Of String)
        lista_uids = pop_mail.GetMessageUids

        '2.2.- Obtener los UIDS YA DESCARGADOS Y DESECHADOS
        Dim lista_uids_email_descargados As New List(Of String)
        lista_uids_email_descargados = cons.consulta_lista_string_campo_definido("SELECT cod_list_uid FROM DodoM_mail_uids_email_descargados", "cod_list_uid")

        Dim lista_uids_no_descargados As New List(Of String)
        lista_uids_no_descargados = cons.consulta_lista_string_campo_definido("SELECT cod_list_uid FROM DodoM_mail_uids_email_no_descargados", "cod_list_uid")
        '-------------------------------------------------------------------------------------------
        '-- OBTENER LISTADO DE UIDS PENDIENTES DE DESCARGA (QUE NO ESTE EN LAS DOS LISTAS DESCARGADO
        Dim dt_mail_uids_email_descargar As New DataTable
        dt_mail_uids_email_descargar.Columns.Add("cod_list_uid")
        dt_mail_uids_email_descargar.Columns.Add("from_")
        dt_mail_uids_email_descargar.Columns.Add("f_mail")
        dt_mail_uids_email_descargar.Columns.Add("subject")
        dt_mail_uids_email_descargar.Columns.Add("total_ficheros_adjuntos")
        dt_mail_uids_email_descargar.Columns.Add("ficheros_importables")

        Dim dt_ficheros_mail_uids_email_descargar As New DataTable
        dt_ficheros_mail_uids_email_descargar.Columns.Add("cod_list_uid")
        dt_ficheros_mail_uids_email_descargar.Columns.Add("hash_file")
        dt_ficheros_mail_uids_email_descargar.Columns.Add("from_")
        dt_ficheros_mail_uids_email_descargar.Columns.Add("nombre_file")


        '3.- Formato Barra de progreso
        If lista_uids.Count = 0 Then
            pg.Maximum = 0
        Else
            pg.Maximum = lista_uids.Count - 1
        End If
        tlp_correo.Controls.Add(pg, 3, 0)
        pg.BringToFront()
        pg.Width = 180
        cuenta_pg = 0

        For i = 0 To lista_uids.Count - 1
            ' Messages already downloaded or discarded are neither fetched nor listed.
            If Not (lista_uids_email_descargados.Contains(lista_uids.Item(i)) Or lista_uids_no_descargados.Contains(lista_uids.Item(i))) Then

                ' As in descargar_adjuntos, the UID at index i belongs to POP3 message number i +
                ' 1.
                Dim message As OpenPop.Mime.Message = pop_mail.GetMessage(i + 1)

                Dim from_ As String = message.Headers.From.ToString
                Dim from_limpio As String = Fn.normalizar_nombre_fichero(Fn.from_limpio(from_), 0)
                Dim f_mail As Date = message.Headers.DateSent 'fecha de envio
                Dim f_mailstring As String = f_mail.ToString("yyyy-MM-dd HH:mm:ss")
                ' total_ficheros_adjuntos counts every attachment; the importable count takes only
                ' .pdf, .xls and .xlsx, in any case.
                Dim total_ficheros_adjuntos As Integer = 0
                Dim ficheros_adjuntos_importables As Integer = 0
                Dim subject As String = message.Headers.Subject.ToLower

                '------Bucle para descargar cada fichero
                For Each fichero_adjunto As OpenPop.Mime.MessagePart In message.FindAllAttachments

                    total_ficheros_adjuntos = total_ficheros_adjuntos + 1

                    If fichero_adjunto.FileName.ToLower.EndsWith(".pdf") Or fichero_adjunto.FileName.ToLower.EndsWith(".xls") Or fichero_adjunto.FileName.ToLower.EndsWith(".xlsx") Then
                        ficheros_adjuntos_importables = ficheros_adjuntos_importables + 1
                    End If

                    Dim nombre_Fichero_original As String = Path.GetFileName(Fn.normalizar_nombre_fichero(fichero_adjunto.FileName.Replace("*", "_"), 1))

                    '---------------------------------------------------------------
                    ' GENERAR EL NOMBRE DEL FICHERO PARA GURDARLO  (calcular longitudes que superen 255 caract)
                    '---------------------------------------------------------------
                    Dim longitud_ruta_destino As Integer = ruta_destino.Length
                    Dim longitud_nombre_fichero_original As Integer = nombre_Fichero_original.Length
                    Dim longitud_maxima_restante_para_el_fichero = 255 - longitud_ruta_destino

                    '---------------------------------------------------------------
                    ' RECUPERAR LA EXTENSIÓN
                    '---------------------------------------------------------------
                    Dim extension As String = System.IO.Path.GetExtension(nombre_Fichero_original).ToLowerInvariant()

                    If longitud_nombre_fichero_original + longitud_ruta_destino > 255 Then
                        ' Only the base name is cut and the extension keeps its dot. Example: a
                        ' 200-character path and a name ending in ".pdf" leave 55, so 51 base
                        ' characters plus ".pdf".
                        nombre_Fichero_original = (System.IO.Path.GetFileNameWithoutExtension(nombre_Fichero_original).Substring(0, longitud_maxima_restante_para_el_fichero - 4)) & extension
                    End If

                    ' This check uses the same extensions as the count above, in any case.
                    If nombre_Fichero_original.ToLower.EndsWith(".pdf") Or
                       nombre_Fichero_original.ToLower.EndsWith(".xls") Or
                       nombre_Fichero_original.ToLower.EndsWith(".xlsx") Then

                        '-------Escribe el fichero en la localización original
                        File.WriteAllBytes(ruta_previsualizar & nombre_Fichero_original, fichero_adjunto.Body)

                        '-------Cambia de nombre el fichero por el hashCode
                        hash_file = Fn.CreateMD5Sum(ruta_previsualizar & nombre_Fichero_original) 'Hascode del fichero



                        ' The preview copy is renamed to "<md5>_<name>". If that name already
                        ' exists, the same content with the same name was previewed before, so the
                        ' new copy is deleted and one copy per hash and name is kept.
                        If Not IO.File.Exists(ruta_previsualizar & hash_file & "_" & nombre_Fichero_original) Then
                            Rename(ruta_previsualizar & nombre_Fichero_original, ruta_previsualizar & hash_file & "_" & nombre_Fichero_original)
                        Else
                            File.Delete(ruta_previsualizar & nombre_Fichero_original)
                        End If

                        'Comprbar si existe el fichero
                        Fn.existe_fichero_descargado(hash_file)

                        ' The grid shows the possibly shortened name, without the hash prefix used
                        ' on disk.
                        dt_ficheros_mail_uids_email_descargar.Rows.Add(lista_uids.Item(i), hash_file, from_, nombre_Fichero_original)
                        hash_file = ""

                    End If

                Next

                ' A row is added for every pending message, including those without attachments.
                dt_mail_uids_email_descargar.Rows.Add(lista_uids.Item(i), from_, f_mailstring, subject, total_ficheros_adjuntos, ficheros_adjuntos_importables)

            End If

            cuenta_pg = cuenta_pg + 1
            System.Windows.Forms.Application.DoEvents()

            ' Same cap as in descargar_adjuntos: skipped UIDs also advance the bar, and Value
            ' never exceeds Maximum.
            If cuenta_pg <= pg.Maximum Then
                pg.Value = cuenta_pg
            End If

        Next

        '5.- Configurar las variables de total correos pendientes de descargar y las de ficheros importables
        Dim total_mensajes_pendientes_descargar As Integer = dt_mail_uids_email_descargar.Rows.Count
        ' Counts the file rows that passed the second check, not the sum of the
        ' ficheros_importables column.
        Dim total_ficheros_importables As Integer = dt_ficheros_mail_uids_email_descargar.Rows.Count


        '------------------------------------------------------------------------------------------------
        '-- MOSTRAR LOS RESULTADOS OBTENIDOS
        '------------------------------------------------------------------------------------------------
        '1.- Cacuadro de correo (TOTAL, TOTAL_SELECCIONADOS)
        '2.- Cuadro de ficheros (TOTAL, TOTAL_SELECCIONADOS)
        '3.- CUadro de EMAIL
        '4.- Cuadro de FICHEROS
        '------------------------------------------------------------------------------------------------

        '--------------SECCIÓN PARA MOSTRAR GROUPBOX DE EMAIL Y FICHEROS
        '1.- CONTENEDOR GENERAL
        Dim gb_email_ficheros As New GroupBox
        gb_email_ficheros = Fn.crear_groupbox_generico("gb_email", "Email pendientes de descargar", "")

        '2.- CONTENEDOR EMAIL
        Dim tlp_email_ficheros As New TableLayoutPanel
        tlp_email_ficheros = fntlp.crear_tlp(6, 15, "tlp_email", 1)  'columnas, filas, nombre, borde

        'Cuadro para mostrar el TOTAL_EMAIL
        Dim lb_cuenta_email As New Label
        lb_cuenta_email = Fn.crear_cuadro_herramienta(4, "lb_cuenta_email", "Total Email", 1, 1)

        'Cuadro para mostrar el TOTAL_EMAIL_SELECCIONADOS
        Dim lb_email_seleccionados As New Label
        lb_email_seleccionados = Fn.crear_cuadro_herramienta(4, "lb_email_seleccionados", "Total Email Seleccionados", 1, 1)

        ''Cuadro para mostrar el TOTAL_EMAIL
        Dim tb_cuenta_email As New TextBox
        tb_cuenta_email = Fn.crear_cuadro_herramienta(2, "tb_cuenta_email", "", 1, 1)

        'Cuadro para mostrar el TOTAL_EMAIL_SELECCIONADOS
        Dim tb_email_seleccionados As New TextBox
        tb_email_seleccionados = Fn.crear_cuadro_herramienta(2, "tb_email_seleccionados", "", 1, 1)

        '3.- CONTENEDOR FICHEROS
        Dim gb_ficheros_descargar As New GroupBox
        gb_ficheros_descargar = Fn.crear_groupbox_generico("gb_ficheros", "Ficheros pendientes de descargar", "")

        '2.- CONTENEDOR FICHEROS
        Dim tlp_ficheros_descargar As New TableLayoutPanel
        tlp_ficheros_descargar = fntlp.crear_tlp(6, 15, "tlp_ficheros", 1)  'columnas, filas, nombre, borde

        'Cuadro para mostrar el TOTAL_FICHEROS
        Dim lb_cuenta_ficheros As New Label
        lb_cuenta_ficheros = Fn.crear_cuadro_herramienta(4, "lb_cuenta_ficheros", "Total ficheros", 1, 1)

        'Cuadro para mostrar el TOTAL_FICHEROS SELECCIONADOS
        Dim lb_ficheros_seleccionados As New Label
        lb_ficheros_seleccionados = Fn.crear_cuadro_herramienta(4, "lb_ficheros_seleccionados", "Total ficheros Seleccionados", 1, 1)

        ''Cuadro para mostrar el TOTAL_FICHEROS
        Dim tb_cuenta_ficheros As New TextBox
        tb_cuenta_ficheros = Fn.crear_cuadro_herramienta(2, "tb_cuenta_ficheros", "", 1, 1)

        'Cuadro para mostrar el TOTAL_FICHEROS SELECCIONADOS
        Dim tb_ficheros_seleccionados As New TextBox
        tb_ficheros_seleccionados = Fn.crear_cuadro_herramienta(2, "tb_ficheros_seleccionados", "", 1, 1)


        'Cuadro datagridview cliente
        tb_cuenta_email.Text = total_mensajes_pendientes_descargar
        ' The "selected" counters start equal to the totals.
        tb_email_seleccionados.Text = total_mensajes_pendientes_descargar


        tb_cuenta_ficheros.Text = total_ficheros_importables
        tb_ficheros_seleccionados.Text = total_ficheros_importables

        '3.- DATAGRIDVIEW DE EMAIL
        Dim dtg_email As New DataGridView
        ' The name "dtg_email" is searched for by descargar_adjuntos and no_descargar_adjuntos.
        ' The latter also reads the columns cod_list_uid, from_, f_mail and subject by name, so
        ' renaming any of them breaks those lookups.
        dtg_email = Fn.crear_datagridview(dt_mail_uids_email_descargar, "dtg_email", 1, 1)
        Fn.crear_dtg_checkcolum(dtg_email, "importar", 1)

        '4.-DATAGRIDVIEW DE FICHEROS
        Dim dtg_ficheros As New DataGridView
        dtg_ficheros = Fn.crear_datagridview(dt_ficheros_mail_uids_email_descargar, "dtg_ficheros", 2, 1)
        Fn.crear_dtg_checkcolum(dtg_ficheros, "importar", 1)


        '-------COLOCAR CONTROLES QUE REPRESENTAN EL CUADRO DE EMAIL
        tlp_email_ficheros.Controls.Add(lb_cuenta_email, 0, 0)
        tlp_email_ficheros.Controls.Add(tb_cuenta_email, 0, 1)

        tlp_email_ficheros.Controls.Add(lb_email_seleccionados, 1, 0)
        tlp_email_ficheros.Controls.Add(tb_email_seleccionados, 1, 1)

        tlp_email_ficheros.Controls.Add(dtg_email, 0, 2)
        tlp_email_ficheros.SetColumnSpan(dtg_email, 6)
        tlp_email_ficheros.SetRowSpan(dtg_email, 13)

        '-------COLOCAR CONTROLES QUE REPRESENTAN EL CUADRO DE FICHEROS
        tlp_ficheros_descargar.Controls.Add(lb_cuenta_ficheros, 0, 0)
        tlp_ficheros_descargar.Controls.Add(tb_cuenta_ficheros, 0, 1)

        tlp_ficheros_descargar.Controls.Add(lb_ficheros_seleccionados, 1, 0)
        tlp_ficheros_descargar.Controls.Add(tb_ficheros_seleccionados, 1, 1)

        tlp_ficheros_descargar.Controls.Add(dtg_ficheros, 0, 2)
        tlp_ficheros_descargar.SetColumnSpan(dtg_ficheros, 6)
        tlp_ficheros_descargar.SetRowSpan(dtg_ficheros, 13)

        ''----EMPAQUETAMIENTO FINAL
        gb_email_ficheros.Controls.Add(tlp_email_ficheros)
        gb_ficheros_descargar.Controls.Add(tlp_ficheros_descargar)
        ' The email box fills rows 0-9 and the file box rows 10-19, both across columns 0-8 of the
        ' 20-column work area.
        tlp_zona_trabajo.Controls.Add(gb_email_ficheros, 0, 0)
        Me.tlp_zona_trabajo.SetColumnSpan(gb_email_ficheros, 9)
        Me.tlp_zona_trabajo.SetRowSpan(gb_email_ficheros, 10)

        tlp_zona_trabajo.Controls.Add(gb_ficheros_descargar, 0, 10)           'PASO 5
        Me.tlp_zona_trabajo.SetColumnSpan(gb_ficheros_descargar, 9)
        Me.tlp_zona_trabajo.SetRowSpan(gb_ficheros_descargar, 10)

        '----------------------------------------------------------
        ' Desconectar e Actualizar las barras de progreso
        '----------------------------------------------------------
        pop_mail.Disconnect()
        ' The bar is removed only after the grids are in place.
        tlp_correo.Controls.Remove(pg)


        ' Returns the server message count, which bt_previsualizar_Click uses to decide whether to
        ' enable the buttons.
        Return numerocorreos
        Finally
            pop_mail.Dispose()
        End Try
    End Function


    Private Sub cb_cuenta_mail_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim cons As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim Fn As New Funciones(_asunto, _auth_id, _id_cliente)


        '1.- Obtener el id_cuenta mail mediante el combobox
        Dim cb_cuenta_mail As New ComboBox
        For Each ctrl As ComboBox In Fn.ObtenerControles(Of ComboBox)(gb_correo)
            If ctrl.Name = "cb_cuenta_mail" Then
                cb_cuenta_mail = ctrl
                id_cuenta_mail_solvirel = cb_cuenta_mail.SelectedValue
                Exit For
            End If
        Next

        'seleccionar los datos iniciales de la cuenta de correo
        Dim dt_datos_cuenta_correo As New DataTable
        dt_datos_cuenta_correo = Fn.datos_cuenta_mail(id_cuenta_mail_solvirel)

        ' Same rule as in Load: the last row wins, and no rows leaves the previous account data in
        ' place.
        For Each row In dt_datos_cuenta_correo.Rows
            cuenta_mail = row("cuenta_mail_solvirel")
            pass = IIf(IsDBNull(row("password")), "", row("password"))

            ' The "yyyy" placeholder in the stored path is replaced with the current four-digit
            ' year. Load reads the same column with this replacement.
            ruta_destino_ficheros = row("ruta_destino_ficheros").Replace("yyyy", Int(DateAndTime.Year(Now)))

            ruta_previsualizar = row("ruta_previsualizar")

            id_tipo_fichero = row("id_tipo_fichero")
        Next

    End Sub

    Public Function crear_gb_asuntos() As GroupBox
        Dim Fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cons = New Consultas(_asunto, _auth_id, _id_cliente)

        Dim gb_asuntos As New GroupBox
        gb_asuntos = Fn.crear_groupbox_generico("gb_asuntos", "Asuntos", "Selecciona el asunto para ver o crear un Tnp")

        Dim tlp_asuntos As New TableLayoutPanel
        ' a TableLayoutPanel pointer
        tlp_asuntos.Location = New Point(1, 1)      'punto de inicio
        tlp_asuntos.Name = "tlp_asuntos"             ' a Name property
        tlp_asuntos.ColumnCount = 2                ' create 2 columns
        tlp_asuntos.RowCount = 2                    ' create 2 rows
        tlp_asuntos.AutoSize = True
        tlp_asuntos.AutoSizeMode = AutoSizeMode.GrowAndShrink

        For i = 0 To tlp_asuntos.RowCount - 1       'End of row so add another row style
            If i = 0 Then
                ' Percent styles act as relative weights, so 0.25 and 0.75 give row 0 a quarter of
                ' the height and row 1 three quarters.
                tlp_asuntos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.25))
            Else
                tlp_asuntos.RowStyles.Add(New RowStyle(SizeType.Percent, 0.75))
            End If
        Next

        For i = 0 To tlp_asuntos.ColumnCount - 1    'End of row so add another column style
            If i = 0 Then
                ' Column 0 takes all the width left after the fixed 40-pixel column 1.
                tlp_asuntos.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1.0F))
            Else
                tlp_asuntos.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 40.0F))
            End If
        Next

        tlp_asuntos.Dock = DockStyle.Fill            ' four corners

        '.............................Creacion de controles....................'
        Dim tb_cod As New TextBox
        Dim lbx_cod As New ListBox

        tb_cod = Fn.crear_cuadro_herramienta(2, "tb_asuntos", "", "", 1)
        lbx_cod = Fn.crear_cuadro_herramienta(9, "lbx_asuntos", "", "", 1)
        lbx_cod.Visible = False

        tlp_asuntos.Controls.Add(tb_cod, 0, 0)
        tlp_asuntos.Controls.Add(lbx_cod, 0, 1)


        '............................Eventos..................................
        'Generar datos necesarios para filtrar y escribir
        Dim sql_cadena As String = "SELECT DISTINCT id_asunto as id, asunto as cod " &
        "FROM asuntos " &
        "WHERE estado_asunto_libro IN ('Abierto') " &
        "GROUP BY cod HAVING cod is NOT NULL;"
        ' The subject list is read once, when the box is built, and handed to Empleado together
        ' with the handlers below.
        Dim todo As List(Of String) = Fn.consulta_lista_string(sql_cadena)
        Dim asuntos As New Empleado(_auth_id, todo, Now)

        AddHandler tb_cod.TextChanged, AddressOf asuntos.tb_TextChanged
        AddHandler tb_cod.Click, AddressOf asuntos.input_Click
        AddHandler lbx_cod.KeyUp, AddressOf asuntos.lista_autocomplete_KeyUp ' Esto es para el lbx
        gb_asuntos.Controls.Add(tlp_asuntos)
        Return gb_asuntos

    End Function

    Function no_descargar_adjuntos(ByVal id_cuenta_mail As Integer)
        '------------------------------------------------------------------------------------------------
        '-- NO DESCARGAR FICHEROS ADJUNTOS PERO SI ACTUALIZAR LAS TABLAS DE UIDS y FICHEROS
        '-- TABLAS_______ DodoM_mail_configuracion_descarga, DodoM_mail_uids_email, DodoM_mail_uids_aviso, DodoM_mail_uids_descargados
        '------------------------------------------------------------------------------------------------
        '------------------------------------------------------------------------------------------------

        '1.- Actualizar si se selecciona no_descargar tabla mail_uids_email_no_descargados
        Dim cons As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim Fn As New Funciones(_asunto, _auth_id, _id_cliente)

        '1.1 Comprobar si tieen datos
        Dim dtg_email As New DataGridView
        For Each ctrl As DataGridView In Fn.ObtenerControles(Of DataGridView)(Me)
            If ctrl.Name = "dtg_email" Then
                dtg_email = ctrl
                Exit For
            End If
        Next

        ' Same precondition as in descargar_adjuntos: without a loaded dtg_email, nothing is
        ' recorded and Nothing is returned.
        If dtg_email.RowCount = 0 Then Exit Function
        '---------------------------------------------------------------------------

        '1.- Obtener el id_cuenta mail mediante el combobox
        Dim cb_cuenta_mail As New ComboBox
        For Each ctrl As ComboBox In Fn.ObtenerControles(Of ComboBox)(Me)
            If ctrl.Name = "cb_cuenta_mail" Then
                cb_cuenta_mail = ctrl
                Exit For
            End If
        Next

        '2.- Generar el datatable a insertar en la tabla DodoM_mail_uids_email_no_descargados
        Dim dt_mail_descartado As New DataTable
        dt_mail_descartado.Columns.Add("cod_list_uid")
        dt_mail_descartado.Columns.Add("from_")
        dt_mail_descartado.Columns.Add("from_limpio")
        dt_mail_descartado.Columns.Add("f_mail")
        dt_mail_descartado.Columns.Add("subject")
        dt_mail_descartado.Columns.Add("is_completo") 'No está completo
        dt_mail_descartado.Columns.Add("id_cuenta_mail_solvirel")
        dt_mail_descartado.Columns.Add("e_crear")
        dt_mail_descartado.Columns.Add("f_crear")


        '3.-Cargar datos a importar
        Dim totalcorreos As Integer = dtg_email.SelectedRows.Count
        ' Only rows in SelectedRows are recorded. With no row selected, the table stays empty and
        ' 0 is returned.
        If totalcorreos > 0 Then

            For Each fila In dtg_email.SelectedRows

                '3.1 Almacenar los datos del mail y llevarlo a grid qe contiene los uids sin descargar
                Dim uid_cod_list_uid As String = dtg_email.Rows(fila.index).Cells("cod_list_uid").Value
                Dim uid_from_ As String = dtg_email.Rows(fila.index).Cells("from_").Value
                ' Here the raw sender text is normalized directly, while the download path runs
                ' Fn.from_limpio first, so the stored from_limpio can differ for the same sender.
                Dim uid_from_limpio As String = Fn.normalizar_nombre_fichero(uid_from_, 0)
                Dim uid_f_mail As String = dtg_email.Rows(fila.index).Cells("f_mail").Value
                Dim uid_subject As String = dtg_email.Rows(fila.index).Cells("subject").Value

                ' UIDs recorded here are left out by listar_correos_sin_descargar on later
                ' previews.
                dt_mail_descartado.Rows.Add(uid_cod_list_uid, uid_from_, uid_from_limpio, uid_f_mail, uid_subject, 0, id_cuenta_mail_solvirel, _auth_id, Now)

            Next

        End If

        '3.2 insertar en la tabla  DodoM_mail_uids_email_no_descargados
        Fn.insert_tabla(dt_mail_descartado, "DodoM_mail_uids_email_no_descargados")

        ' Returns the number of selected rows, not the number of rows inserted.
        no_descargar_adjuntos = totalcorreos

    End Function

End Class
