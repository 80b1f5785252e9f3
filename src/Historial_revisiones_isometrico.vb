Imports Renci.SshNet
Imports Renci.SshNet.Sftp
Imports System.IO
''' <summary>
''' This form shows one row per revision of the isometric id_isometrico. It lets the user open or
''' attach the document of the selected revision.
''' </summary>
Public Class Historial_revisiones_isometrico
    'Propiedades que se usaran en toda la aplicacion recogidas en la conexion
    Public _id_cliente As String 'Identificador del cliente -> Significa de que cliente se tienen que sacar todos los datos
    Public _asunto As Integer 'Identificador del asunto -> significa en que asunto se va a realizar una accion
    Public _auth_id As String 'Identificado del usuario -> usado para comprobar permisos, asuntos para los que tiene acceso
    Public id_acceso As Integer 'Identificador acceso
    Public _permisos As ArrayList 'Identificador de permisos
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""

    Public formllamador As Form
    Public id_isometrico As Integer
    Public orden As Integer = 0

    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)

    Public cadena_busqueda As String = ""

    Private bt_seleccionados As List(Of String) = New List(Of String)
    Private ultimo_seleccionado As Integer
    Private hsh_elemento As New Hashtable()
    Private Sub Historial_revisiones_isometrico_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim funcionper As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)


        Dim cod_isometrico As String = ""
        cod_isometrico = funciones.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")

        ' The title must end with the code, because ver_documento takes its last word.
        Me.Text = "Resumen de Revisiones del Isometrico " & cod_isometrico

        'Ahora tomaremos los datos de las revisiones del isometrico y se las mostraremos al usuario en un data grid view
        Dim dt_revisiones As New DataTable
        ' Grouping by revision gives one row per revision number, carrying its live id_revision
        ' (the one that keeps the drawing when a revision is edited in place) or else its highest.
        ' The aliases id_revision and revision are read by name when a row is selected.
        dt_revisiones = funciones.Consulta_datatable("SELECT IFNULL(MAX(IF(f_eliminar IS NULL, id_revision, NULL)), MAX(id_revision)) as id_revision, CONCAT('Rev.- ', revision) as revision, fecha_revision as fecha, revision_texto as descripcion, 
observaciones, plano, IF(ISNULL(f_eliminar),'EN VIGOR', 'OBSOLETA') as Vigente FROM gstpr_wm_revision_isometrico WHERE id_isometrico = " & id_isometrico & " GROUP BY revision;")
        Dim dtg_revisiones_is As New DataGridView
        dtg_revisiones_is = funciones.crear_datagridview(dt_revisiones, "dtg_revisiones_isometrico", 21, "1")
        Dim ck_trameado As New CheckBox
        ck_trameado = funciones.crear_cuadro_herramienta(6, "ck_trameado", "Ver trameado", "Marcar para ver el isometrico trameado", 1)
        Dim bt_nueva_rev As New Button
        bt_nueva_rev = funciones.crear_cuadro_herramienta(5, "bt_subir_documento", "", "Adjuntar un documento al isometrico", 1)
        Dim nom As String = "mas1"
        bt_nueva_rev.BackgroundImage = DirectCast(My.Resources.ResourceManager.GetObject(nom), Image)
        bt_nueva_rev.BackgroundImageLayout = ImageLayout.Zoom
        bt_nueva_rev.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_nueva_rev.Click, AddressOf subir_documento_isometrico
        Dim bt_ver_doc As New Button
        bt_ver_doc = funciones.crear_cuadro_herramienta(5, "bt_ver_documento", "", "Ver documento seleccionado", 1)
        nom = "ojo"
        bt_ver_doc.BackgroundImage = DirectCast(My.Resources.ResourceManager.GetObject(nom), Image)
        bt_ver_doc.BackgroundImageLayout = ImageLayout.Zoom
        bt_ver_doc.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_ver_doc.Click, AddressOf ver_documento

        'Agregaremos todos los datos al tablelayoutpannel
        tlp_historial_revisiones.Controls.Add(dtg_revisiones_is, 0, 0)
        ' The grid takes the first nine columns and all 20 rows. The tools sit in column 9, two
        ' rows each.
        tlp_historial_revisiones.SetColumnSpan(dtg_revisiones_is, 9)
        tlp_historial_revisiones.SetRowSpan(dtg_revisiones_is, 20)

        tlp_historial_revisiones.Controls.Add(ck_trameado, 9, 0)
        tlp_historial_revisiones.SetRowSpan(ck_trameado, 2)

        tlp_historial_revisiones.Controls.Add(bt_nueva_rev, 9, 2)
        tlp_historial_revisiones.SetRowSpan(bt_nueva_rev, 2)

        tlp_historial_revisiones.Controls.Add(bt_ver_doc, 9, 4)
        tlp_historial_revisiones.SetRowSpan(bt_ver_doc, 2)
    End Sub
    Public Sub ver_documento(sender As Object, e As EventArgs)

        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        'Buscaremos la variable del id de la revsion que necesitamos para poder vincularla con su correspondiente documento en la tabla del gestor documental
        Dim id_revision As String = ""
        Dim revision As String = ""
        'Buscaremos que gestor_documental estamos usando
        Dim id_gestor_sum As Integer = -1
        Dim ck_trameado As New CheckBox
        ' The lookup goes by the name given in Load. If it is not found, the fresh CheckBox stays
        ' unchecked and the plain document is used.
        For Each ctrl As Control In funcion.ObtenerControles(Of CheckBox)(Me)
            If ctrl.Name = "ck_trameado" Then
                ck_trameado = ctrl
                Exit For
            End If

        Next

        ' Checked selects document manager 90, unchecked selects 49. subir_documento_isometrico
        ' uses the same pair, so both must change together.
        If ck_trameado.Checked Then
            id_gestor_sum = 90
        Else
            id_gestor_sum = 49
        End If

        Dim dtg_revisiones_is As New DataGridView
        ' Load adds only one grid to the panel, so the first one found is the revisions grid.
        For Each dtg As DataGridView In funcion.ObtenerControles(Of DataGridView)(tlp_historial_revisiones)
            dtg_revisiones_is = dtg
            Exit For
        Next

        'Sacamos las filas seleccionadas
        If dtg_revisiones_is.SelectedRows.Count <> 1 Then
            MsgBox("Seleccione una fila. Proceso canlelado")
            Return
        End If
        For Each row In dtg_revisiones_is.SelectedRows
            id_revision = dtg_revisiones_is.Rows(row.index).Cells("id_revision").Value
            revision = dtg_revisiones_is.Rows(row.index).Cells("revision").Value
        Next

        ' The form title ends with the isometric code set in Load, so its last word is prefixed
        ' here. Example: title "Resumen de Revisiones del Isometrico ISO12" and cell "Rev.- 3"
        ' give "ISO12 Rev.- 3". A code containing spaces would contribute only its last word.
        revision = Me.Text.Split(" ")(Me.Text.Split(" ").Count - 1) & " " & revision


        If ck_trameado.Checked Then
            revision = revision & " Trameado"
        End If

        Dim h_gestion_documental As New Hashtable
        h_gestion_documental = funcion.consulta_id_gestordocumental(id_gestor_sum)

        Dim id_gestordocumental As Integer
        Dim tabla_upload As String = ""
        Dim id_ruta As Integer
        For Each elemeto As DictionaryEntry In h_gestion_documental
            If elemeto.Key = "id_gestordocumental" Then
                id_gestordocumental = elemeto.Value
            ElseIf elemeto.Key = "tabla_upload" Then
                tabla_upload = elemeto.Value
            ElseIf elemeto.Key = "id_ruta" Then
                'Buscaremos la ruta
                id_ruta = elemeto.Value
            End If
        Next

        ' This is the remote SFTP directory that is listed below.
        Dim ruta As String = funcion.Consulta_string("SELECT ruta FROM rutas WHERE id_ruta = " & id_ruta, "ruta")

        Dim cod_campo As String = funcion.Consulta_string("SELECT cod_campo FROM gestorDocumental_gestion_upload_campos WHERE is_principal = '1' AND f_eliminar IS NULL 
AND id_gestordocumental = " & id_gestordocumental & " LIMIT 1;", "cod_campo")

        ' An empty id_revision means the selected row has no id to link a document to.
        If id_revision = "" Then
            MsgBox("No hay documentacion vinculada")
            Return
        End If

        ' The highest id_upload is the newest document linked to this revision. cod_campo is the
        ' main link column of the chosen document manager.
        Dim id_upload As String = funcion.Consulta_string("SELECT id_upload FROM " & tabla_upload & " WHERE f_eliminar IS NULL AND " & cod_campo & " = " & id_revision & " ORDER BY id_upload DESC  LIMIT 1;", "id_upload")

        If id_upload = "" Then
            MsgBox("No hay documentacion vinculada")
            Return
        Else
            'Vemos si existe la ruta de los archivos descargados
            Crear_directorio("C:\Gestor_Documental\Descargas\")

            Dim directorioDescarga As String = "C:\Gestor_Documental\Descargas\"
            Dim Fichero_solo As String = ""
            Dim extension As String = ""
            Dim sftp = New SftpClient(System.Configuration.ConfigurationManager.AppSettings("SFTP_HOST"), CInt(System.Configuration.ConfigurationManager.AppSettings("SFTP_PORT")), System.Configuration.ConfigurationManager.AppSettings("SFTP_USER"), System.Configuration.ConfigurationManager.AppSettings("SFTP_PASS"))
            sftp.Connect()
            Dim files = sftp.ListDirectory(ruta)

            For Each archivo In files
                ' A file matches when the text before its first dot equals id_upload, as in
                ' "1234.pdf". Names starting with a dot are skipped.
                If archivo.Name.Split(".")(0).Length > 0 Then

                    If archivo.Name.Split(".")(0) = id_upload Then
                        ' The extension is only the text between the first and second dot.
                        ' "1234.v2.pdf" gives "v2", so that file is downloaded but not opened.
                        extension = archivo.Name.ToString.Split(".")(1)
                        Fichero_solo = archivo.Name.ToString.Split(".")(0)
                        Dim fileStream = File.Create(Path.Combine(directorioDescarga, archivo.Name))
                        sftp.DownloadFile(archivo.FullName, fileStream)
                        fileStream.Close()
                        Exit For
                    End If
                End If
            Next
            sftp.Dispose()
            ' Only "pdf" or "PDF" is opened. Other extensions, or no match at all, end silently.
            If extension = "pdf" OrElse extension = "PDF" Then
                ' El fichero se abre donde se descargó (Path.Combine); sin visor asociado (Mono), se avisa.
                Try
                    Process.Start(Path.Combine(directorioDescarga, Fichero_solo & "." & extension))
                Catch ex As Exception
                    MsgBox("Documento descargado en " & Path.Combine(directorioDescarga, Fichero_solo & "." & extension) & ". No se pudo abrir: " & ex.Message)
                End Try
            End If

        End If
    End Sub


    Private Sub Historial_revisiones_isometrico_closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        ' Closing a form inside For Each over OpenForms changes the collection, so each pass
        ' closes at most one form whose name contains "Visor" and then restarts. The outer loop
        ' repeats the scan once per form that was open.
        For i = 0 To Application.OpenForms.Count - 1
            For Each frm As Form In Application.OpenForms()
                If frm.Name.Contains("Visor") Then
                    frm.Close()
                    Exit For
                End If

            Next
        Next
    End Sub
    Private Function Crear_directorio(ruta As String) As String
        If Not System.IO.Directory.Exists(ruta) Then
            System.IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta & "\"
    End Function

    ''' <summary>
    ''' This opens the document manager for the selected revision and reports whether the upload
    ''' went ahead.
    ''' </summary>
    Public Async Sub subir_documento_isometrico(sender As Button, e As EventArgs)
        'Funcion que abrira el gestor documental y la podremos usar para vincular un documento a un elemento mas
        'Primero llamamos al la funcion y le pasamos la tabla y el cuadro de herramienta
        'El id_gestor_sum es el identificador del tipo de documento que quiero sumar o subir
        'Dentro de la funcion se buscara el id_cripto
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)


        'Buscaremos para ver si esta seleccionado el trameado o no 
        'Si esta se multiplicara por 2 el tipo de documento
        'Buscaremos la variable del id de la revsion que necesitamos para poder vincularla con su correspondiente documento en la tabla del gestor documental
        Dim id_revision As String = ""
        'Buscaremos que gestor_documental estamos usando
        Dim id_gestor_sum As Integer = -1
        Dim ck_trameado As New CheckBox
        For Each ctrl As Control In funcion.ObtenerControles(Of CheckBox)(Me)
            If ctrl.Name = "ck_trameado" Then
                ck_trameado = ctrl
                Exit For
            End If

        Next
        If ck_trameado.Checked Then
            id_gestor_sum = 90
        Else
            id_gestor_sum = 49
        End If

        Dim dt_h_revisiones As New Hashtable
        Dim dtg_revisiones_is As New DataGridView
        For Each dtg As DataGridView In funcion.ObtenerControles(Of DataGridView)(tlp_historial_revisiones)
            dtg_revisiones_is = dtg
        Next
        'Sacamos las filas seleccionadas
        If dtg_revisiones_is.SelectedRows.Count <> 1 Then
            MsgBox("Seleccione una fila. Proceso canlelado")
            Return
        End If
        For Each row In dtg_revisiones_is.SelectedRows
            id_revision = dtg_revisiones_is.Rows(row.index).Cells("id_revision").Value
        Next

        'Nespues de haber rellenado los arreglos haremos la llamada a la funcion que abre el gestor documental 
        dt_h_revisiones.Add("id_revision", id_revision)

        Dim gestor As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_gestor_sum)
        ' Only -1 is treated as cancelled. Any other value is reported as uploaded.
        Dim continuar As Integer = gestor.subir_documento(dt_h_revisiones, 1)

        If continuar = -1 Then
            MsgBox("Proceso cancelado por el usuario.")
        Else
            MsgBox("Documento subido.")
        End If
    End Sub
End Class
