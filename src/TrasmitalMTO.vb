''' <summary>
''' Loads a client's material take-off spreadsheet from the document store into a row-per-cell
''' table, shows its rows matched against client materials, isometrics and revisions, and saves the
''' matched rows into the management and movements tables. Load builds a pending-files grid, the
''' download and save buttons, an isometric selector panel, a counters panel and two start-position
''' text boxes. descargar_mto2 then parses the selected file, writes it in batches and fills
''' gb_mto_gestion through dtg_mto_gestion2, which pivots and matches the rows in SQL.
''' casar_isometrico and casar_revision let the user complete unmatched rows by rewriting that grid,
''' and guardar_mto2 reads the same grid to insert, update, log movements and flag the source rows,
''' so the grid in gb_mto_gestion is the state the handlers share and must exist before counting,
''' matching or saving. The list-of-Hashtable helpers join and flag rows by key, working on clones
''' so their input lists are not changed.
''' </summary>
Public Class TrasmitalMTO
    Public _id_cliente As String
    ''' <summary>
    ''' _asunto is concatenated into almost every query and passed, with _auth_id and _id_cliente,
    ''' to each helper object the methods create.
    ''' </summary>
    Public _asunto As Integer
    ''' <summary>
    ''' _auth_id is written as e_crear on saved rows; descargar_mto2 converts it with CInt, so it
    ''' must hold numeric text there.
    ''' </summary>
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    Public delegacion_auth_id As String = ""

    Public id_isometrico As Integer
    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""

    Private bt_seleccionados As New List(Of String)
    Private ultimo_seleccionado As Integer
    Private hsh_elemento As New Hashtable
    Private ruta_previsualizar As String
    Private ruta_destino_ficheros As String
    Private cuenta_mail As String
    Private pass As String
    Private id_cuenta_mail_solvirel As Integer
    ''' <summary>
    ''' id_tipo_fichero filters the pending-files query, selects the document-store configuration in
    ''' both download methods and is passed to GestorDocumental.
    ''' </summary>
    Private id_tipo_fichero As Integer = 67
    Private pg As New ProgressBar
    Private cuenta_pg As Integer = 0
    ''' <summary>
    ''' Procedimiento que se cargará al iniciar TrasmitalMTO.vb. Este contiene:
    ''' 1) DataGridView con los mto's pendientes de descarga.
    ''' 2) Crea los botones de descargar MTO (descargar_mto2) y guardar MTO (guardar_mto2).
    ''' 3) Crea el panel para seleccionar los isométricos.
    ''' 4) Crea el panel de los contadores.
    ''' 5) TextBox para indicar la fila por la que empiezan los titulos.
    ''' 6) TextBox para indicar la columna por la que empiezan los datos de las filas.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub TrasmitalMTO_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        'creamos la tabla con los ficheros pendientes de descargar
        Dim dtg_ficheros_mto As New DataGridView
        Dim dt_ficheros As New DataTable
        ' The pending table has five text columns, or no columns at all when nothing is pending,
        ' and is handed as is to crear_datagridview_con_chekboxcolum.
        dt_ficheros = tabla_mto_pendiente_descarga(_asunto)
        dtg_ficheros_mto = f.crear_datagridview_con_chekboxcolum(dt_ficheros, "dtg_ficheros", 25, 1)
        '--------------------------------------------------------------

        'creamos los botones de descargar/guardar mto
        Dim bt_descargar_mto As New Button
        ' The result is assigned to a Button under late binding, so crear_cuadro_herramienta with
        ' type 5 must yield a Button; the background image is taken from the resources by name and
        ' zoomed to fill the cell.
        bt_descargar_mto = f.crear_cuadro_herramienta(5, "bt_descargar_mto", "", 0, 1)
        bt_descargar_mto.Dock = DockStyle.Fill
        Dim nam_res As String = "todos"
        bt_descargar_mto.BackgroundImage = My.Resources.ResourceManager.GetObject(nam_res)
        bt_descargar_mto.BackgroundImageLayout = ImageLayout.Zoom
        bt_descargar_mto.TextImageRelation = TextImageRelation.ImageAboveText
        ' The download button runs descargar_mto2; guardar_mto later finds this button by the name
        ' bt_descargar_mto and clicks it, so the name must stay.
        AddHandler bt_descargar_mto.Click, AddressOf descargar_mto2

        Dim bt_guardar_mto As New Button
        bt_guardar_mto = f.crear_cuadro_herramienta(5, "bt_guardar_mto", "", 0, 1)
        bt_guardar_mto.Dock = DockStyle.Fill
        nam_res = "checkverde"
        bt_guardar_mto.BackgroundImage = My.Resources.ResourceManager.GetObject(nam_res)
        bt_guardar_mto.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_mto.TextImageRelation = TextImageRelation.ImageAboveText
        ' The save button runs guardar_mto2, which reads the grid that descargar_mto2 places in
        ' gb_mto_gestion.
        AddHandler bt_guardar_mto.Click, AddressOf guardar_mto2
        '--------------------------------------------------------------

        'creamos el arbol de los isométricos
        Dim tlp_isos As New TableLayoutPanel
        ' crear_tlp_isometricos also attaches casar_isometrico and evento_crear_tlp_revision to
        ' the buttons of its "MAS" sub-panel.
        tlp_isos = crear_tlp_isometricos()
        '--------------------------------------------------------------

        'creamos los contadores
        Dim tlp_contadores As New TableLayoutPanel
        ' An empty counters panel holds the place until crear_tlp_contadores replaces it after a
        ' download.
        tlp_contadores = f_t.crear_tlp(7, 4, "tlp_contadores", 1)
        '--------------------------------------------------------------

        'Creamos los TextBox para indicar los titulos y datos por donde empiezan a tomarse los datos del Excel original
        Dim lb_fila_titulos As New Label
        lb_fila_titulos = f.crear_cuadro_herramienta(4, "lb_fila_titulos", "Fila Títulos", 0, 1)

        Dim txtBox_fila_titulos As New TextBox
        ' Both download methods find these boxes again by the names tb_fila_titulos and
        ' tb_col_inicial; both default to 1, and descargar_mto2 keeps 1 when the text is not
        ' numeric.
        txtBox_fila_titulos = f.crear_cuadro_herramienta(2, "tb_fila_titulos", "1", 0, 1)

        Dim lb_col_inicial As New Label
        lb_col_inicial = f.crear_cuadro_herramienta(4, "lb_col_inicial", "Columna inicial", 0, 1)

        Dim txtBox_col_inicial As New TextBox
        txtBox_col_inicial = f.crear_cuadro_herramienta(2, "tb_col_inicial", "1", 0, 1)
        '------------------------------------------------------------------

        'Añadimos todos los controles al formulario
        gb_filtro_isometricos.Controls.Add(tlp_isos)
        gb_mto_pendientes.Controls.Add(dtg_ficheros_mto)
        gb_contadores.Controls.Add(tlp_contadores)
        ' Positions are (column, row) cells of tlp_trasmitalmto: the buttons sit in columns 10 and
        ' 12 of row 1, and each label sits in column 7 beside its text box in column 8.
        tlp_trasmitalmto.Controls.Add(bt_descargar_mto, 10, 1)
        tlp_trasmitalmto.Controls.Add(bt_guardar_mto, 12, 1)
        tlp_trasmitalmto.Controls.Add(lb_fila_titulos, 7, 0)
        tlp_trasmitalmto.Controls.Add(txtBox_fila_titulos, 8, 0)
        tlp_trasmitalmto.Controls.Add(lb_col_inicial, 7, 1)
        tlp_trasmitalmto.Controls.Add(txtBox_col_inicial, 8, 1)

    End Sub

    ''' <summary>
    ''' Returns the files offered for download for one asunto. The first branch of the query keeps
    ''' files of type id_tipo_fichero that arrived through a mail account configured for this asunto
    ''' and are not yet flagged is_gestionado; the second branch brings back files already loaded
    ''' into the original table whose rows are all still unmanaged, by keeping only ids where the
    ''' count of is_gestionado = 0 rows equals the total count. A file with 40 loaded rows and none
    ''' managed reappears; with one managed it does not.
    ''' </summary>
    Public Function tabla_mto_pendiente_descarga(ByVal id_asunto As Integer) As DataTable
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim dt_ficheros As New DataTable
        Dim dt_pendientes As New DataTable
        Dim cadena_consulta_pendientes As String = "SELECT DISTINCT h.id_hash_file, h.nombre_file, h.id_upload, m.f_mail " &
            "FROM DodoM_mail_uids_email_hash_files AS h " &
            "LEFT JOIN DodoM_mail_uids_email_descargados AS m ON m.id_list_uid = h.id_list_uid " &
            "LEFT JOIN DodoM_mail_configuracion_descarga AS d ON d.id_cuenta_mail_solvirel = m.id_cuenta_mail_solvirel " &
            "WHERE (h.id_tipo_fichero = " & id_tipo_fichero & " AND d.id_asunto = " & id_asunto & " AND h.is_gestionado = '0')" &
            "    OR h.id_hash_file IN (" &
            "       SELECT IF(a.cuenta_0 = a.cuenta_total, a.id_hash_file, NULL) AS id_hash_file " &
            "       FROM (" &
            "           SELECT o.id_hash_file, " &
            "                  COUNT(IF(o.is_gestionado = 0, 1, NULL)) AS cuenta_0," &
            "                   COUNT(o.id_hash_file) AS cuenta_total " &
            "           FROM DodoM_control_materiales_MTO_original_cliente AS o" &
            "            LEFT JOIN DodoM_mail_uids_email_hash_files AS h ON h.id_hash_file = o.id_hash_file" &
            "            LEFT JOIN DodoM_mail_uids_email_descargados AS m ON m.id_list_uid = h.id_list_uid" &
            "            LEFT JOIN DodoM_mail_configuracion_descarga AS d ON d.id_cuenta_mail_solvirel = m.id_cuenta_mail_solvirel" &
            "            WHERE d.id_asunto = " & id_asunto &
            "            GROUP BY o.id_hash_file" &
            "       ) AS a" &
            "   );"
        dt_pendientes = f.Consulta_datatable(cadena_consulta_pendientes)

        ' With no pending rows the method returns a table without columns.
        If dt_pendientes.Rows.Count <> 0 Then
            dt_ficheros.Columns.Add("id_hash_file")
            dt_ficheros.Columns.Add("id_upload")
            dt_ficheros.Columns.Add("nombre_file")
            dt_ficheros.Columns.Add("extension")
            dt_ficheros.Columns.Add("f_mail")

            For Each f_p In dt_pendientes.Rows
                Dim nombre_file As String = ""
                Dim extension As String = ""
                Dim fecha_subida_mail As String = ""
                Dim id_hash_file As Integer = -1
                Dim id_upload As Integer = -1

                Dim dt As New DataTable

                ' Values are read by column name, so the query aliases must keep these names.
                nombre_file = f_p.Item("nombre_file").ToString
                id_hash_file = f_p.Item("id_hash_file")
                id_upload = f_p.Item("id_upload")
                fecha_subida_mail = f_p.Item("f_mail")

                ' The extension is the text after the last dot with a dot put back in front:
                ' "plano.rev.xlsx" splits into three parts and gives ".xlsx", while a name with no
                ' dot gives the whole name, as in ".datos".
                extension = "." & nombre_file.Split(".")(nombre_file.Split(".").Count - 1)
                dt_ficheros.Rows.Add(id_hash_file, id_upload, nombre_file, extension, fecha_subida_mail)
            Next
        End If

        Return dt_ficheros

    End Function

    ''' <summary>
    ''' PROCEDIMIENSTO OBSOLETO. Descarga el fichero de materiales mto del gestor documental transformado en lista de Hashtable, creando
    ''' el original del cliente en la tabla DodoM_control_materiales_MTO_original_cliente.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub descargar_mto(sender As Object, e As EventArgs)

        ' Two paths: if the selected file has no rows yet in the original table it is downloaded,
        ' parsed and stored one record per cell while a gestion list is built in memory; if it
        ' already has rows, the unmanaged ones are regrouped by id_referencia into that list.
        ' Either way the list feeds dtg_mto_gestion and the counters are rebuilt.
        Dim fe As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt As New Button
        bt = CType(sender, Button)
        Dim dt_campos_tabla As New DataTable

        ' Configured fields of the asunto in their set order; is_unico marks the fields whose
        ' values form hash_iso_material, and campo lists the columns kept in the gestion rows.
        dt_campos_tabla = f.Consulta_datatable("SELECT c.campo, c.is_unico FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='mto' AND c.id_asunto = " & _asunto & " ORDER BY orden;")

        'Comprobamos cuantos registros hay marcados en gb_mto_pendientes. Solo uno.
        Dim dtg_ficheros_mto As New DataGridView

        ' The last DataGridView found in gb_mto_pendientes is the one checked, so the group box is
        ' expected to hold only the pending-files grid.
        For Each c In f.ObtenerControles(Of DataGridView)(gb_mto_pendientes)
            dtg_ficheros_mto = CType(c, DataGridView)
        Next
        ' Exactly one selected row is required; zero or several cancel before anything is read or
        ' written.
        If dtg_ficheros_mto.SelectedRows.Count <> 1 Then
            MsgBox("Para realizar el proceso solo tiene que haber seleccionado un MTO pendiente. Proceso cancelado")
            Exit Sub
        End If

        Dim id_hash_file As Integer = -1
        Dim id_upload As Integer = -1

        ' Runs once, since exactly one row is selected; id_hash_file identifies the file in the
        ' original table and id_upload in the document store.
        For Each row In dtg_ficheros_mto.SelectedRows
            id_hash_file = CInt(dtg_ficheros_mto.Rows(row.index).Cells("id_hash_file").Value)
            id_upload = CInt(dtg_ficheros_mto.Rows(row.index).Cells("id_upload").Value)
        Next

        ' The result chooses between loading the file for the first time and rebuilding the
        ' gestion list from rows already stored.
        Dim existe_id_hash_file = f.existe_fichero_mto_original_cliente(id_hash_file)

        Dim lista_hash_insertar_original As New List(Of Hashtable)
        Dim lista_hash_insertar_gestion As New List(Of Hashtable)

        'si no existe el fichero ya en el original lo añadimos
        If Not existe_id_hash_file Then

            Dim hsh As New Hashtable
            Dim clase_gd As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_tipo_fichero)
            Dim id_ruta As Integer
            ' Only id_ruta is kept from the document-store configuration; it selects the storage
            ' directory read from the rutas table.
            For Each row As DictionaryEntry In f.consulta_id_gestordocumental(id_tipo_fichero)
                Select Case row.Key
                    Case "id_gestordocumental"
                        Dim id_gestordocumental = CInt(row.Value)
                    Case "tabla_upload"
                        Dim nombre_tabla_upload = CStr(row.Value)
                    Case "id_ruta"
                        id_ruta = CInt(row.Value)
                End Select
            Next

            'obtenemos el directorio de almacenamiento del gestor documental.
            Dim ruta As String = f.Consulta_string("SELECT ruta FROM rutas WHERE id_ruta = " & id_ruta, "ruta")

            'Obtenemos la ruta donde está el formato original MTO del cliente.
            Dim ruta_destino As String = clase_gd.descargar_documento_upload(id_upload, ruta)

            'AQUI MARCAMOS EL ROW INICIAL DEL EXCEL (ADVERTENCIA: PUEDE CONTENER CELDAS VACIAS AL ORIGEN)
            'Leemos los TextBox que indican los titulos y datos por donde empiezan a tomarse los datos del Excel original
            Dim txtBox_fila_titulos As New TextBox
            Dim fila_titulos As Integer = 1
            Dim txtBox_col_inicial As New TextBox
            Dim col_inicial As Integer = 1

            ' Each text box is located by name inside tlp_trasmitalmto; fila_titulos and
            ' col_inicial stay at 1 unless the matching box is found.
            For Each c In f.ObtenerControles(Of TextBox)(tlp_trasmitalmto)
                If c.Name = "tb_fila_titulos" Then
                    txtBox_fila_titulos = CType(c, TextBox)
                    If IsNumeric(Int32.Parse(txtBox_fila_titulos.Text.Trim)) Then
                        fila_titulos = Int32.Parse(txtBox_fila_titulos.Text.Trim)
                    End If
                ElseIf c.Name = "tb_col_inicial" Then
                    txtBox_col_inicial = CType(c, TextBox)
                    If IsNumeric(Int32.Parse(txtBox_col_inicial.Text.Trim)) Then
                        col_inicial = Int32.Parse(txtBox_col_inicial.Text.Trim)
                    End If
                End If
            Next

            'pasamos el fichero excel a una lista de hashtable
            Dim dt_mto_original As New List(Of Hashtable)

            ' The parsed sheet arrives as one Hashtable per row; each key and value of it becomes
            ' one stored record below.
            dt_mto_original = fe.descarga_mto(ruta_destino, fila_titulos, col_inicial)

            'buscamos de la DB el id_referencia que corresponde al id que debemos calcular como consecutivo
            Dim id_referencia_vector As String = f.Consulta_string("SELECT MAX(id_referencia) as id_referencia FROM DodoM_control_materiales_MTO_original_cliente", "id_referencia")
            Dim id_vector As Integer = 1
            If id_referencia_vector <> "" Then
                id_vector = Int32.Parse(id_referencia_vector) + 1
            End If

            'recorremos las filas para añadirlas a DodoM_control_materiales_MTO_original_cliente y a la lista de gestión
            For Each h As Hashtable In dt_mto_original

                Dim hsh_c As New Hashtable
                hsh_c = h

                'obtenemos los campos únicos que forman parte de la cadena de creación de los hash_iso_material
                Dim lista_campos_unicos As New List(Of String)

                ' The unique-field list is rebuilt for every row from dt_campos_tabla in
                ' configured order, so the concatenation order is the same for all rows.
                For Each f_t In dt_campos_tabla.Rows
                    If f_t.Item("is_unico") = 1 Then
                        lista_campos_unicos.Add(f_t.Item("campo"))
                    End If
                Next

                ' Unique-field values are appended without separator in field order and
                ' CreateMD5string turns the text into hash_iso_material; with unique fields
                ' holding "L-1" and "M9" the hashed text is "L-1M9", so rows with equal unique
                ' values share one hash.
                Dim cadena_conjunta As String = ""
                For Each c_u As String In lista_campos_unicos
                    For Each r As DictionaryEntry In hsh_c
                        If r.Key = c_u Then
                            cadena_conjunta &= r.Value
                        End If
                    Next
                Next

                Dim hash_material As String = f.CreateMD5string(cadena_conjunta)

                ' One record per cell: a sheet row with 12 columns yields 12 records sharing
                ' id_hash_file, id_referencia and hash_iso_material and differing in
                ' titulo_columna and valor.
                For Each r As DictionaryEntry In hsh_c

                    Dim nuevo_registro As New Hashtable From {
                                                {"id_hash_file", id_hash_file},
                                                {"id_referencia", id_vector},
                                                {"titulo_columna", r.Key},
                                                {"valor", r.Value},
                                                {"hash_iso_material", hash_material},
                                                {"e_crear", _auth_id},
                                                {"f_crear", Now()}
                                            }
                    lista_hash_insertar_original.Add(nuevo_registro)

                Next

                'pasamos la información desde el original a la lista de gestión
                Dim lista_columnas_trasnmital_gestion As New List(Of String)
                For Each f_t In dt_campos_tabla.Rows
                    'añadimos el orden de los campos
                    lista_columnas_trasnmital_gestion.Add(f_t.Item("campo"))
                Next

                ' The gestion row keeps only configured fields plus creator, time, id_referencia
                ' and hash, the keys dtg_mto_gestion joins on.
                Dim nueva_columna_gestion As New Hashtable

                For Each r As DictionaryEntry In hsh_c
                    If lista_columnas_trasnmital_gestion.Contains(r.Key) Then
                        nueva_columna_gestion.Add(r.Key, r.Value)
                    End If
                Next

                nueva_columna_gestion.Add("e_crear", _auth_id)
                nueva_columna_gestion.Add("f_crear", Now())
                nueva_columna_gestion.Add("id_referencia", id_vector)
                nueva_columna_gestion.Add("hash_iso_material", hash_material)
                lista_hash_insertar_gestion.Add(nueva_columna_gestion)

                ' id_referencia advances once per sheet row, not per cell.
                id_vector += 1

            Next

            'insertamos todas las columnas del original con el id del fichero al que pertenecen en la DodoM_control_materiales_MTO_original_cliente
            f.insert_multiple_tabla(lista_hash_insertar_original, "DodoM_control_materiales_MTO_original_cliente")

            'limpiamos la carpeta de descargas del gestor documental
            Dim DI1 As New IO.DirectoryInfo("C:\Gestor_Documental\Descargas\")
            ' Once the original rows are inserted, every file directly inside the fixed downloads
            ' folder is deleted; subfolders are not touched.
            Dim aryFI1() As IO.FileInfo = DI1.GetFiles
            Dim fi1 As IO.FileInfo

            For Each fi1 In aryFI1
                fi1.Delete()
            Next

            ' Flagging the file in the mail hash table takes it out of the first branch of the
            ' pending query; it can still come back through the second branch while none of its
            ' rows are managed.
            f.ejecutar_update("UPDATE DodoM_mail_uids_email_hash_files SET is_gestionado = '1' WHERE id_hash_file = " & id_hash_file & ";")

        Else

            Dim dt_trasmital_gestion As New DataTable

            ' Only unmanaged rows of the file are used, and the grouping below expects rows of one
            ' id_referencia to arrive next to each other.
            dt_trasmital_gestion = f.Consulta_datatable("SELECT * FROM DodoM_control_materiales_MTO_original_cliente WHERE  is_gestionado = '0' AND id_hash_file = " & id_hash_file)

            'Si no encontramos nada que mostrar cancelamos el proceso
            If dt_trasmital_gestion.Rows.Count = 0 Then
                ' With nothing to show the current gestion grid is cleared before cancelling.
                For Each c As Control In gb_mto_gestion.Controls
                    gb_mto_gestion.Controls.Remove(c)
                Next
                MsgBox("No hay datos para mostrar. Proceso cancelado")
                Exit Sub
            End If

            'obtenemos el orden que deben de tener los campos del material:
            Dim lista_titulo_columnas_gestionable As New List(Of String)

            For Each f_t In dt_campos_tabla.Rows
                lista_titulo_columnas_gestionable.Add(f_t.Item("campo"))
            Next

            'extraemos el hash_iso_material y el id_referencia
            Dim id_referencia As Integer = CInt(dt_trasmital_gestion.Rows(0).Item("id_referencia"))
            Dim hash_iso_material As String = CStr(dt_trasmital_gestion.Rows(0).Item("hash_iso_material"))

            'creamos un hash con la informacion para la lista de gestion:
            Dim hsh_del_original_a_gestion As New Hashtable
            For Each f_g In dt_trasmital_gestion.Rows

                'mismo id_referencia: seguimos acumulando columnas
                If id_referencia = f_g.Item("id_referencia") Then
                    Dim titulo_col As String = f_g.Item("titulo_columna")
                    Dim valor_col As String = IIf(IsDBNull(f_g.Item("valor")), "", f_g.Item("valor"))

                    If lista_titulo_columnas_gestionable.Contains(titulo_col) Then
                        hsh_del_original_a_gestion.Add(titulo_col, valor_col)
                    End If

                    ' Closing on the last row appends the same four trailing keys as the change
                    ' branch below.
                    If dt_trasmital_gestion.Rows.IndexOf(f_g) = dt_trasmital_gestion.Rows.Count - 1 Then
                        hsh_del_original_a_gestion.Add("e_crear", _auth_id)
                        hsh_del_original_a_gestion.Add("f_crear", Now())
                        hsh_del_original_a_gestion.Add("id_referencia", id_referencia)
                        hsh_del_original_a_gestion.Add("hash_iso_material", hash_iso_material)

                        'clonamos el hash para que apunte a memoria distinta y meterlo en la lista de hashtables
                        Dim hashEntradaGestion As New Hashtable
                        ' The clone is needed because the working table is cleared right after;
                        ' adding the table itself would leave an emptied entry in the list.
                        hashEntradaGestion = CType(hsh_del_original_a_gestion.Clone(), Hashtable)
                        lista_hash_insertar_gestion.Add(hashEntradaGestion)
                        hsh_del_original_a_gestion.Clear()
                    End If

                    'nuevo id_referencia: cerramos el anterior y empezamos el siguiente
                Else

                    'cerramos el hash con toda la información del componente de material
                    hsh_del_original_a_gestion.Add("e_crear", _auth_id)
                    hsh_del_original_a_gestion.Add("f_crear", Now())
                    hsh_del_original_a_gestion.Add("id_referencia", id_referencia)
                    hsh_del_original_a_gestion.Add("hash_iso_material", hash_iso_material)

                    'clonamos el hash para meterlo en la lista de hashtables
                    Dim hashEntradaGestion As New Hashtable
                    hashEntradaGestion = CType(hsh_del_original_a_gestion.Clone(), Hashtable)
                    lista_hash_insertar_gestion.Add(hashEntradaGestion)

                    'limpiamos el hash
                    hsh_del_original_a_gestion.Clear()

                    'y lo disponemos para añadir el siguiente id_referencia
                    id_referencia = CInt(f_g.Item("id_referencia"))
                    hash_iso_material = CStr(f_g.Item("hash_iso_material"))

                    Dim titulo_col As String = f_g.Item("titulo_columna")
                    Dim valor_col As String = IIf(IsDBNull(f_g.Item("valor")), "", f_g.Item("valor"))

                    If lista_titulo_columnas_gestionable.Contains(titulo_col) Then
                        hsh_del_original_a_gestion.Add(titulo_col, valor_col)
                    End If

                End If

            Next

        End If


        ' Both group boxes are emptied before the new grid and counters go in, so later lookups by
        ' position find the new controls.
        For Each c As Control In gb_mto_gestion.Controls
            gb_mto_gestion.Controls.Remove(c)
        Next

        For Each c As Control In gb_contadores.Controls
            gb_contadores.Controls.Remove(c)
        Next


        'Añadimos el datagridview
        Dim dtg_mto_gestion As New DataGridView
        ' Me.dtg_mto_gestion calls the function of that name, not this local variable, which only
        ' receives its result.
        dtg_mto_gestion = Me.dtg_mto_gestion(lista_hash_insertar_gestion)
        gb_mto_gestion.Controls.Add(dtg_mto_gestion)
        '-------------------------------------------------------------------------------------------

        'Añadimos el tablelayoutpanel con los contadores al groupbox correspondiente:
        Dim tlp_contadores As New TableLayoutPanel
        ' -1 and an empty line give only the overall totals; crear_tlp_contadores reads the grid
        ' added just above, so this call must come after that Add.
        tlp_contadores = crear_tlp_contadores(-1, "")
        gb_contadores.Controls.Add(tlp_contadores)
        '-------------------------------------------------------------------------------------------

    End Sub

    ''' <summary>
    ''' PROCEDIMIENTO NUEVO DE DESCARGA QUE SUSTITUYE AL ANTERIOR
    ''' Descarga el fichero de materiales mto del gestor documental y lo guarda por lotes
    ''' en la tabla DodoM_control_materiales_MTO_original_cliente.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub descargar_mto2(sender As Object, e As EventArgs)
        ' Loads a file only when it has no rows yet in the original table; in both cases it then
        ' rebuilds the gestion grid through dtg_mto_gestion2 and the counters, so clicking again
        ' on a loaded file just refreshes the view.
        Dim fe As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt As New Button
        bt = CType(sender, Button)
        Dim dt_campos_tabla As New DataTable
        dt_campos_tabla = f.Consulta_datatable("SELECT c.campo, c.is_unico FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='mto' AND c.id_asunto = " & _asunto & " ORDER BY orden;")

        Dim dtg_ficheros_mto As New DataGridView

        'Comprobamos cuantos registros hay marcados en gb_mto_pendientes. Solo uno.
        For Each c In f.ObtenerControles(Of DataGridView)(gb_mto_pendientes)
            dtg_ficheros_mto = CType(c, DataGridView)
        Next
        ' Cancelling here leaves the current gestion grid as it is.
        If dtg_ficheros_mto.SelectedRows.Count <> 1 Then
            MsgBox("Para realizar el proceso solo tiene que haber seleccionado un MTO pendiente. Proceso cancelado")
            Exit Sub
        End If

        Dim id_hash_file As Integer = -1
        Dim id_upload As Integer = -1

        For Each row In dtg_ficheros_mto.SelectedRows
            id_hash_file = CInt(dtg_ficheros_mto.Rows(row.index).Cells("id_hash_file").Value)
            id_upload = CInt(dtg_ficheros_mto.Rows(row.index).Cells("id_upload").Value)
        Next

        ' An already loaded file only shows a message and then falls through to the grid refresh
        ' at the end.
        If f.existe_fichero_mto_original_cliente(id_hash_file) Then
            MsgBox("El fichero ya se ha subido anteriormente.")
        Else

            Dim lista_hash_insertar_original As New List(Of Hashtable)

            Dim hsh As New Hashtable
            Dim clase_gd As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_tipo_fichero)
            Dim id_ruta As Integer
            For Each row As DictionaryEntry In f.consulta_id_gestordocumental(id_tipo_fichero)
                Select Case row.Key
                    Case "id_gestordocumental"
                        Dim id_gestordocumental = CInt(row.Value)
                    Case "tabla_upload"
                        Dim nombre_tabla_upload = CStr(row.Value)
                    Case "id_ruta"
                        id_ruta = CInt(row.Value)
                End Select
            Next

            'obtenemos el directorio de almacenamiento del gestor documental.
            Dim ruta As String = f.Consulta_string("SELECT ruta FROM rutas WHERE id_ruta = " & id_ruta, "ruta")

            'Obtenemos la ruta donde está el formato original MTO del cliente.
            Dim ruta_destino As String = clase_gd.descargar_documento_upload(id_upload, ruta)

            'AQUI MARCAMOS EL ROW INICIAL DEL EXCEL (ADVERTENCIA: PUEDE CONTENER CELDAS VACIAS AL ORIGEN)
            'Leemos los TextBox que indican los titulos y datos por donde empiezan a tomarse los datos del Excel original
            Dim txtBox_fila_titulos As New TextBox
            Dim fila_titulos As Integer = 1
            Dim txtBox_col_inicial As New TextBox
            Dim col_inicial As Integer = 1

            For Each c In f.ObtenerControles(Of TextBox)(tlp_trasmitalmto)
                If c.Name = "tb_fila_titulos" Then
                    txtBox_fila_titulos = CType(c, TextBox)
                    ' IsNumeric is checked before Int32.Parse, so empty text or text such as "abc"
                    ' keeps the default 1.
                    If IsNumeric(txtBox_fila_titulos.Text.Trim) Then
                        fila_titulos = Int32.Parse(txtBox_fila_titulos.Text.Trim)
                    End If
                ElseIf c.Name = "tb_col_inicial" Then
                    txtBox_col_inicial = CType(c, TextBox)
                    If IsNumeric(txtBox_col_inicial.Text.Trim) Then
                        col_inicial = Int32.Parse(txtBox_col_inicial.Text.Trim)
                    End If
                End If
            Next

            'Recuperamos en lista de string para usar posteriormente
            Dim lista_campos_tabla As New List(Of String)
            ' The configured field names, in order, go to descarga_mto2 together with the start
            ' row and column.
            For Each f_t As DataRow In dt_campos_tabla.Rows
                lista_campos_tabla.Add(f_t.Item("campo").ToString)
            Next

            'Pasamos el fichero excel cliente a una lista de hashtable (originalMTO)
            Dim dt_mto_original As List(Of Hashtable)
            ' Each Hashtable in the result is one sheet row keyed by column title; each of its
            ' entries becomes one stored record below.
            dt_mto_original = fe.descarga_mto2(ruta_destino, fila_titulos, col_inicial, lista_campos_tabla)

            'buscamos de la DB el id_referencia que corresponde al id que debemos calcular como consecutivo
            Dim id_referencia_vector As String = f.Consulta_string("SELECT MAX(id_referencia) as id_referencia FROM DodoM_control_materiales_MTO_original_cliente", "id_referencia")
            ' A maximum id_referencia of 120 makes this load start at 121; an empty result starts
            ' at 1.
            Dim id_vector As Integer = 1
            If id_referencia_vector <> "" Then
                id_vector = Int32.Parse(id_referencia_vector) + 1
            End If

            'añadimos las filas en el original
            Dim batchSize As Integer = 500
            Dim rowCount As Integer = 0
            Dim listHashOrig As New List(Of Hashtable)
            ' One timestamp and one numeric user id are taken before the loop, so every record of
            ' this load carries the same f_crear and e_crear; CInt needs _auth_id to be numeric
            ' text.
            Dim fechaCrear As DateTime = Now()
            Dim usuario As Integer = CInt(_auth_id)

            'Obtenemos las columnas únicas del analítico del MTO
            Dim lista_campos_unicos As New List(Of String)
            ' Fields flagged is_unico are gathered once, in configured order, for the material
            ' hash.
            For Each f_t In dt_campos_tabla.Rows
                If f_t.Item("is_unico") = 1 Then
                    lista_campos_unicos.Add(f_t.Item("campo"))
                End If
            Next

            'Creamos los registros para el ORIGINAL
            For Each dr As Hashtable In dt_mto_original
                Dim sb As New Text.StringBuilder()

                'Obtenemos el hash de las columnas únicas del analítico. Este será el identificador único del material
                For Each col In lista_campos_unicos
                    ' Unique fields missing from a row are skipped, so the hash uses only those
                    ' present; values join without separator, so "L-1" and "M9" hash the text
                    ' "L-1M9".
                    If dr.ContainsKey(col) Then sb.Append(dr(col))
                Next
                Dim hash_material As String = f.CreateMD5string(sb.ToString())

                ' Every cell of the row gets the same id_referencia and hash, which lets
                ' dtg_mto_gestion2 pivot the cells back into one row per id_referencia.
                For Each r As DictionaryEntry In dr
                    'ponemos el mismo hash en cada fila para cada material
                    Dim nuevo_registro As New Hashtable From {
                                                 {"id_hash_file", id_hash_file},
                                                 {"id_referencia", id_vector},
                                                 {"titulo_columna", r.Key},
                                                 {"valor", r.Value},
                                                 {"hash_iso_material", hash_material},
                                                 {"e_crear", usuario},
                                                 {"f_crear", fechaCrear}
                                             }
                    listHashOrig.Add(nuevo_registro)
                Next

                id_vector += 1
                ' The batch counts sheet rows, not records: every 500 rows the accumulated records
                ' are written at once, so with 20 columns each insert carries 10000 records; the
                ' list is then emptied and a garbage collection is forced.
                rowCount += 1

                ' Cuando alcance batchSize, insertamos y limpiamos la memoria
                If rowCount Mod batchSize = 0 Then
                    f.insert_multiple_tabla(listHashOrig, "DodoM_control_materiales_MTO_original_cliente")
                    listHashOrig.Clear()
                    GC.Collect()
                End If
            Next

            ' Insertar lo que quede
            If listHashOrig.Count > 0 Then
                ' Writes the remainder after the last full batch: 1203 rows give two inserts of
                ' 500 inside the loop and one of 203 here.
                f.insert_multiple_tabla(listHashOrig, "DodoM_control_materiales_MTO_original_cliente")
            End If

            'limpiamos la carpeta de descargas del gestor documental
            Dim DI1 As New IO.DirectoryInfo("C:\Gestor_Documental\Descargas\")
            ' Every file directly inside the fixed downloads folder is deleted after the original
            ' rows are stored.
            Dim aryFI1() As IO.FileInfo = DI1.GetFiles
            Dim fi1 As IO.FileInfo
            For Each fi1 In aryFI1
                fi1.Delete()
            Next

            f.ejecutar_update("UPDATE DodoM_mail_uids_email_hash_files SET is_gestionado = '1' WHERE id_hash_file = " & id_hash_file & ";")

        End If

        For Each c As Control In gb_mto_gestion.Controls
            gb_mto_gestion.Controls.Remove(c)
        Next

        For Each c As Control In gb_contadores.Controls
            gb_contadores.Controls.Remove(c)
        Next


        'Añadimos el datagridview
        Dim dtg_mto_gestion As New DataGridView
        ' dtg_mto_gestion2 reads the stored rows of this file, so it must run after the inserts;
        ' for an already loaded file it shows whichever of its rows remain unmanaged.
        dtg_mto_gestion = Me.dtg_mto_gestion2(id_hash_file)
        gb_mto_gestion.Controls.Add(dtg_mto_gestion)
        '-------------------------------------------------------------------------------------------

        'Añadimos el tablelayoutpanel con los contadores al groupbox correspondiente:
        Dim tlp_contadores As New TableLayoutPanel
        ' Counters are computed from the grid just placed in gb_mto_gestion.
        tlp_contadores = crear_tlp_contadores(-1, "")
        gb_contadores.Controls.Add(tlp_contadores)
        '-------------------------------------------------------------------------------------------
        MsgBox("Proceso realizado")
    End Sub

    ''' <summary>
    ''' Crea el DataGridView de gestión cruzando la lista del original con lo ya gestionado, los materiales y los isométricos.
    ''' </summary>
    Public Function dtg_mto_gestion(ByVal lista_tabla_mto_gestion As List(Of Hashtable)) As DataGridView

        ' Builds the gestion grid in memory: the given rows are joined with existing gestion
        ' records by hash_iso_material, with client materials by the configured material-code
        ' field and with isometrics by code parts, and each row ends with an OK flag that is "1"
        ' only when id_material, id_isometrico and id_ult_rev are all filled.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim d_t As New DataGridView

        'obtenemos lo ya gestionado del asunto
        Dim lista_gestion_db As New List(Of Hashtable)
        Dim dt_gestion As New DataTable
        ' Existing gestion rows of the asunto's non-deleted isometrics, each with its isometric's
        ' highest non-deleted revision as id_ult_rev.
        dt_gestion = f.Consulta_datatable("SELECT DISTINCT m.id_mto_gestion, m.id_isometrico, m.id_material, m.hash_iso_material, r.id_revision AS id_ult_rev, r.revision, cod_isometrico FROM DodoM_control_materiales_MTO_gestion AS m LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = m.id_isometrico LEFT JOIN gstpr_wm_revision_isometrico AS r ON r.id_isometrico = m.id_isometrico AND r.id_revision IN (SELECT MAX(id_revision) AS id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL GROUP BY id_isometrico) WHERE m.f_eliminar IS NULL AND m.id_isometrico IN (SELECT i.id_isometrico FROM gstpr_wm_isometricos AS i WHERE i.f_eliminar IS NULL AND i.id_asunto = " & _asunto & ");")

        If dt_gestion.Rows.Count > 0 Then
            For Each fila In dt_gestion.Rows
                Dim hsh As New Hashtable From {
                    {"id_mto_gestion", fila.Item("id_mto_gestion")},
                    {"id_material", fila.Item("id_material")},
                    {"id_isometrico", fila.Item("id_isometrico")},
                    {"hash_iso_material", fila.Item("hash_iso_material")},
                    {"id_ult_rev", fila.Item("id_ult_rev")},
                    {"revision", fila.Item("revision")},
                    {"cod_isometrico", fila.Item("cod_isometrico")}
                }
                lista_gestion_db.Add(hsh)
            Next
        End If

        'añadimos a la lista del original los datos de lo ya gestionado
        Dim lista_con_gestion As New List(Of Hashtable)
        Dim lista_sin_gestion As New List(Of Hashtable)
        Dim lista_keys_gestion As New List(Of String) From {"id_mto_gestion", "id_material", "id_isometrico", "id_ult_rev", "revision", "cod_isometrico"}
        ' Managed rows gain id_mto_gestion, id_material, id_isometrico, id_ult_rev, revision and
        ' cod_isometrico with OK "1"; the rest gain empty strings for those keys and OK "0".
        lista_con_gestion = añadir_key_a_list_of_Hashtable(1, lista_tabla_mto_gestion, lista_gestion_db, "hash_iso_material", lista_keys_gestion)
        lista_sin_gestion = añadir_key_a_list_of_Hashtable(2, lista_tabla_mto_gestion, lista_gestion_db, "hash_iso_material", lista_keys_gestion)

        'casamos los materiales del cliente
        Dim lista_materiales As New List(Of Hashtable)
        Dim dt_materiales As New DataTable
        dt_materiales = f.Consulta_datatable("SELECT m.id_material as id, m.cod_material_cliente, m.descripcion as cod FROM gstpr_prod_list_material_cliente as m")

        If dt_materiales.Rows.Count > 0 Then
            For Each fila In dt_materiales.Rows
                Dim hsh As New Hashtable From {
                    {"id_material", fila.Item("id")},
                    {"cod_material_cliente", fila.Item("cod_material_cliente")},
                    {"descripcion", fila.Item("cod")}
                }
                lista_materiales.Add(hsh)
            Next
        End If

        Dim campo_codigo_material As String = f.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='mto' AND c.is_codigo_material = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")
        ' Only rows at OK "0" look up their material, comparing the field flagged
        ' is_codigo_material with cod_material_cliente; a hit copies id_material and sets OK to
        ' "1".
        lista_con_gestion = añadir_valor_a_key_de_list_of_Hashtable_filtrado(1, lista_con_gestion, lista_materiales, "id_material", "OK", campo_codigo_material, "cod_material_cliente")
        lista_sin_gestion = añadir_valor_a_key_de_list_of_Hashtable_filtrado(2, lista_sin_gestion, lista_materiales, "id_material", "OK", "Codigo", "cod_material_cliente")

        Dim lista_campos_ok As New List(Of String) From {"id_material", "id_isometrico", "id_ult_rev"}
        ' OK is recomputed from the three id fields, so a material match alone falls back to "0"
        ' until an isometric and a revision are also set.
        lista_con_gestion = comprobar_ok_list_of_Hashtable(lista_con_gestion, "OK", lista_campos_ok)

        'casamos los isométricos del asunto
        Dim lista_isometricos As New List(Of Hashtable)
        Dim dt_isometricos As New DataTable
        ' Every non-deleted isometric of the asunto with its latest non-deleted revision and its
        ' line; the line comes through two left joins and can be DBNull.
        dt_isometricos = f.Consulta_datatable("SELECT l.linea, i.id_isometrico AS id, i.cod_isometrico AS cod, r.id_revision AS id_ult_rev, r.revision FROM gstpr_wm_isometricos AS i LEFT JOIN gstpr_wm_revision_isometrico AS r ON r.id_isometrico = i.id_isometrico AND r.id_revision IN (SELECT MAX(id_revision) AS id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL GROUP BY id_isometrico) LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales AS c ON c.id_isometrico = i.id_isometrico LEFT JOIN gstpr_iso_linea AS l ON l.id_linea = c.linea WHERE i.id_asunto = " & _asunto & " AND i.f_eliminar IS NULL")

        If dt_isometricos.Rows.Count > 0 Then
            For Each fila In dt_isometricos.Rows
                Dim hsh As New Hashtable From {
                    {"linea", fila.Item("linea")},
                    {"id_isometrico", fila.Item("id")},
                    {"cod_isometrico", fila.Item("cod")},
                    {"id_ult_rev", fila.Item("id_ult_rev")},
                    {"revision", fila.Item("revision")}
                }
                lista_isometricos.Add(hsh)
            Next
        End If

        Dim lista_campos_iso As New List(Of String)
        lista_campos_iso.Add("id_isometrico")
        lista_campos_iso.Add("id_ult_rev")

        Dim campo_cod_isometrico As String = f.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='mto' AND c.is_cod_isometrico = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")
        Dim campo_revision_isometrico As String = f.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='mto' AND c.is_revision_isometrico = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")

        ' Isometric codes are matched part by part on "-" using the field flagged
        ' is_cod_isometrico; a hit copies id_isometrico and id_ult_rev, then OK is recomputed.
        lista_con_gestion = casar_por_match_dos_list_of_Hashtable(lista_con_gestion, lista_isometricos, lista_campos_iso, campo_cod_isometrico, "cod_isometrico")
        lista_con_gestion = comprobar_ok_list_of_Hashtable(lista_con_gestion, "OK", lista_campos_ok)

        'pasamos la lista a DataTable y creamos el DataGridView
        Dim dt As New DataTable

        ' Columns come from the keys of the first row, so all rows must carry the same keys;
        ' Hashtable key order is not defined, so column order can differ from the configured
        ' order.
        If lista_con_gestion.Count = 0 Then
            MsgBox("No hay datos que mostrar. Proceso cancelado")
        Else
            Dim hsh_primero As Hashtable = lista_con_gestion(0)
            For Each key As String In hsh_primero.Keys
                dt.Columns.Add(key)
            Next

            For Each hsh As Hashtable In lista_con_gestion
                Dim fila_nueva As DataRow = dt.NewRow
                For Each key In hsh.Keys
                    fila_nueva(key) = hsh(key)
                Next
                dt.Rows.Add(fila_nueva)
            Next

            ' Assigning to the function name sets the new grid as the return value.
            dtg_mto_gestion = f.crear_datagridview(dt, "dtg_mto_ampliado", 26, 1)
        End If

    End Function

    ''' <summary>
    ''' Añade a cada Hashtable de list_principal las claves de lista_key del Hashtable de list_secundario que casa por campo_casar.
    ''' accion = 1 devuelve todos los registros, accion = 2 solo los que no casan.
    ''' </summary>
    Public Function añadir_key_a_list_of_Hashtable(ByVal accion As Integer, ByVal list_principal As List(Of Hashtable), ByVal list_secundario As List(Of Hashtable), ByVal campo_casar As String, ByVal lista_key As List(Of String)) As List(Of Hashtable)

        ' Example: a principal row with hash "h1" and a secondary row with hash "h1" and
        ' id_material 9 give a clone with id_material 9 and OK "1"; a principal row with hash "h2"
        ' and no match gives a clone with id_material "" and OK "0". Only the first matching
        ' secondary row is used.
        Dim lista_resultado As New List(Of Hashtable)
        Dim lista_sin_casar As New List(Of Hashtable)

        For Each h_p As Hashtable In list_principal
            Dim encontrado As Integer = 0
            Dim h_nuevo As New Hashtable
            h_nuevo = CType(h_p.Clone(), Hashtable)

            For Each h_s As Hashtable In list_secundario
                If h_s(campo_casar) = h_p(campo_casar) Then
                    For Each r As DictionaryEntry In h_s
                        If lista_key.Contains(r.Key) Then
                            ' Hashtable.Add throws if the principal row already holds one of the
                            ' copied keys, so principal rows must not carry them beforehand.
                            h_nuevo.Add(r.Key, r.Value)
                        End If
                    Next
                    h_nuevo.Add("OK", "1")
                    lista_resultado.Add(h_nuevo)
                    encontrado = 1
                    Exit For
                End If
            Next

            If encontrado = 0 Then
                ' lista_sin_casar receives the principal Hashtable itself, not the clone, so its
                ' rows lack the empty keys and the OK flag.
                lista_sin_casar.Add(h_p)
                For Each key As String In lista_key
                    If Not h_nuevo.ContainsKey(key) Then
                        h_nuevo.Add(key, "")
                    End If
                Next
                h_nuevo("OK") = "0"
                lista_resultado.Add(h_nuevo)
            End If
        Next

        ' Any accion other than 1 or 2 leaves the return value as Nothing.
        If accion = 1 Then
            añadir_key_a_list_of_Hashtable = lista_resultado
        ElseIf accion = 2 Then
            añadir_key_a_list_of_Hashtable = lista_sin_casar
        End If

    End Function

    ''' <summary>
    ''' Para los registros con campo_filtro = "0" busca en list_secundario el valor de campo_valor.
    ''' accion = 1 devuelve todos los registros, accion = 2 solo los que no casan.
    ''' </summary>
    Public Function añadir_valor_a_key_de_list_of_Hashtable_filtrado(ByVal accion As Integer, ByVal list_principal As List(Of Hashtable), ByVal list_secundario As List(Of Hashtable), ByVal campo_valor As String, ByVal campo_filtro As String, ByVal key_comparar_princ As String, ByVal key_comparar_secund As String) As List(Of Hashtable)

        ' Rows whose campo_filtro is anything but "0" pass through unchanged; rows at "0" take the
        ' first secondary row whose key_comparar_secund equals their key_comparar_princ. With
        ' accion 1 every row comes back in input order; with accion 2 only rows at "0" that found
        ' no match.
        Dim lista_resultado As New List(Of Hashtable)
        Dim lista_sin_casar As New List(Of Hashtable)

        For Each h_p As Hashtable In list_principal
            Dim encontrado As Integer = 0
            Dim h_nuevo As New Hashtable
            h_nuevo = CType(h_p.Clone(), Hashtable)

            If h_nuevo(campo_filtro) = "0" Then
                For Each h_s As Hashtable In list_secundario
                    If h_s(key_comparar_secund) = h_nuevo(key_comparar_princ) Then
                        ' Example: a row with OK "0" and code "AB-12" meets a material with
                        ' cod_material_cliente "AB-12" and id_material 31, so it leaves with
                        ' id_material 31 and OK "1".
                        h_nuevo(campo_valor) = h_s(campo_valor)
                        h_nuevo("OK") = "1"
                        encontrado = 1
                        lista_resultado.Add(h_nuevo)
                        Exit For
                    End If
                Next

                If encontrado = 0 Then
                    lista_resultado.Add(h_nuevo)
                    lista_sin_casar.Add(h_nuevo)
                End If
            Else
                lista_resultado.Add(h_nuevo)
            End If
        Next

        If accion = 1 Then
            añadir_valor_a_key_de_list_of_Hashtable_filtrado = lista_resultado
        ElseIf accion = 2 Then
            añadir_valor_a_key_de_list_of_Hashtable_filtrado = lista_sin_casar
        End If

    End Function

    ''' <summary>
    ''' Casa los registros de list_principal con los de list_secundario comparando las partes separadas por "-" de sus códigos.
    ''' </summary>
    Public Function casar_por_match_dos_list_of_Hashtable(ByVal list_principal As List(Of Hashtable), ByVal list_secundario As List(Of Hashtable), ByVal campos_valor As List(Of String), ByVal key_comparar_princ As String, ByVal key_comparar_secund As String) As List(Of Hashtable)

        ' Each principal code is split on "-" and compared with each non-empty secondary code:
        ' equal part pairs are counted for that secondary row, and when the count reaches 2 the
        ' campos_valor are copied from it and the search stops. "L-100-A" against "X-100-A"
        ' matches "100" and "A" and is copied; against "L-200-B" it reaches only 1. Each principal
        ' row appears once in the result, matched or not.
        Dim lista_resultado As New List(Of Hashtable)

        For Each h_p As Hashtable In list_principal
            Dim h_nuevo As New Hashtable
            h_nuevo = CType(h_p.Clone(), Hashtable)
            Dim coincidencias As Integer = 0
            Dim cod_principal As String = h_nuevo(key_comparar_princ)
            ' A code without "-" has a single part and can still reach 2 by equalling two parts of
            ' a secondary code, as "100" against "100-100".
            Dim ultima_parte As Integer = cod_principal.Split("-").Count - 1
            Dim parte As Integer = 0

            For Each h_s As Hashtable In list_secundario
                Dim cod_secundario As String = IIf(IsDBNull(h_s(key_comparar_secund)), "", h_s(key_comparar_secund))
                If cod_secundario <> "" Then
                    ' The count restarts for every secondary row, so matches from different
                    ' candidates never add up.
                    coincidencias = 0
                    parte = 0
                    Do While parte <= ultima_parte
                        For m = 0 To cod_secundario.Split("-").Count - 1
                            If cod_principal.Split("-")(parte) = cod_secundario.Split("-")(m) Then
                                coincidencias += 1
                            End If
                            If coincidencias = 2 AndAlso h_nuevo(key_comparar_princ) = cod_principal Then
                                For Each campo As String In campos_valor
                                    If Not IsDBNull(h_s(key_comparar_secund)) AndAlso h_s(key_comparar_secund) = cod_secundario Then
                                        h_nuevo(campo) = h_s(campo)
                                    End If
                                Next
                                lista_resultado.Add(h_nuevo)
                                Exit Do
                            End If
                        Next
                        parte += 1
                    Loop
                    If coincidencias = 2 Then Exit For
                End If
            Next

            If coincidencias <> 2 Then
                lista_resultado.Add(h_nuevo)
            End If
        Next

        Return lista_resultado

    End Function

    ''' <summary>
    ''' Marca campo_ok = "1" si ninguno de los campos a comprobar está vacío, es nulo o vale "0".
    ''' </summary>
    Public Function comprobar_ok_list_of_Hashtable(ByVal list_principal As List(Of Hashtable), ByVal campo_ok As String, ByVal lista_campos_comprobar As List(Of String)) As List(Of Hashtable)

        ' Example: id_material "15", id_isometrico "" and id_ult_rev "3" give OK "0" because of
        ' the empty id_isometrico. Listed keys absent from a row are not checked, since only the
        ' row's own entries are scanned.
        Dim lista_resultado As New List(Of Hashtable)

        For Each h_p As Hashtable In list_principal
            Dim h_nuevo As New Hashtable
            h_nuevo = CType(h_p.Clone(), Hashtable)
            Dim is_ok As Boolean = True

            For Each r As DictionaryEntry In h_nuevo
                If lista_campos_comprobar.Contains(r.Key) AndAlso (IsDBNull(r.Value) Or r.Value.ToString = "0" Or r.Value.ToString = "") Then
                    is_ok = False
                End If
            Next

            If is_ok Then
                h_nuevo(campo_ok) = "1"
            Else
                h_nuevo(campo_ok) = "0"
            End If
            lista_resultado.Add(h_nuevo)
        Next

        Return lista_resultado

    End Function

    ''' <summary>
    ''' Marca campo_ok = "1" si todos los campos a comprobar tienen el mismo valor y la fila no está ya
    ''' incompleta (campo_ok "0"); si no, "0".
    ''' </summary>
    Public Function comprobar_misma_revision_list_of_Hashtable(ByVal list_principal As List(Of Hashtable), ByVal campo_ok As String, ByVal lista_campos_comprobar As List(Of String)) As List(Of Hashtable)

        ' The first listed field sets the reference value and each later field is compared with
        ' it; one difference, or an incoming campo_ok of "0", gives "0". iso_rev "B" with revision
        ' "B" keeps "1"; "B" with "C" gives "0". "#" marks that no value has been read yet.
        Dim lista_resultado As New List(Of Hashtable)

        For Each h_p As Hashtable In list_principal
            Dim h_nuevo As New Hashtable
            h_nuevo = CType(h_p.Clone(), Hashtable)
            Dim is_ok As Boolean = h_nuevo(campo_ok) <> "0"
            Dim valor_anterior As String = "#"

            For Each campo As String In lista_campos_comprobar
                If valor_anterior <> "#" Then
                    If Not h_nuevo(campo) = valor_anterior Then
                        is_ok = False
                        valor_anterior = h_nuevo(campo)
                    End If
                Else
                    valor_anterior = h_nuevo(campo)
                End If
            Next

            If is_ok Then
                h_nuevo(campo_ok) = "1"
            Else
                h_nuevo(campo_ok) = "0"
            End If
            lista_resultado.Add(h_nuevo)
        Next

        Return lista_resultado

    End Function

    ''' <summary>
    ''' Rellena campo_valor en los registros que lo tienen vacío buscándolo en list_secundario.
    ''' </summary>
    Public Function añadir_valor_a_key_de_list_of_Hashtable(ByVal list_principal As List(Of Hashtable), ByVal list_secundario As List(Of Hashtable), ByVal campo_valor As String, ByVal key_comparar_princ As String, ByVal key_comparar_secund As String) As List(Of Hashtable)

        ' Rows whose campo_valor is already filled pass through; empty ones take the value from
        ' the first secondary row with an equal comparison key. An empty row with no match goes
        ' only to lista_sin_casar and so is absent from the returned list.
        Dim lista_resultado As New List(Of Hashtable)
        Dim lista_sin_casar As New List(Of Hashtable)

        For Each h_p As Hashtable In list_principal
            Dim encontrado As Integer = 0
            Dim h_nuevo As New Hashtable
            h_nuevo = CType(h_p.Clone(), Hashtable)

            If h_nuevo(campo_valor) = "" Then
                For Each h_s As Hashtable In list_secundario
                    If h_s(key_comparar_secund) = h_nuevo(key_comparar_princ) Then
                        h_nuevo(campo_valor) = h_s(campo_valor)
                        encontrado = 1
                        lista_resultado.Add(h_nuevo)
                        Exit For
                    End If
                Next

                If encontrado = 0 Then
                    lista_sin_casar.Add(h_nuevo)
                End If
            Else
                lista_resultado.Add(h_nuevo)
            End If
        Next

        Return lista_resultado

    End Function

    ''' <summary>
    ''' Toggles a checkbox only in columns whose header contains "new": those column indexes are
    ''' gathered, the clicked cell's value flips from "True" to "False" or from anything else to
    ''' "True", and only the clicked cell receives it. Clicks in other checkbox columns change
    ''' nothing.
    ''' </summary>
    Private Sub activar_checkbox_trasmital(sender As DataGridView, e As DataGridViewCellEventArgs)

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView
        dtg = sender
        Dim lista_columnas_new As New List(Of String)
        Dim col_index As Integer
        Dim celda As DataGridViewCheckBoxCell
        Dim valor As String

        If TypeOf dtg(e.ColumnIndex, e.RowIndex) Is DataGridViewCheckBoxCell Then
            For Each col As DataGridViewColumn In dtg.Columns
                If col.HeaderText.Contains("new") Then
                    lista_columnas_new.Add(col.Index)
                End If
            Next

            col_index = e.ColumnIndex
            celda = CType(dtg(e.ColumnIndex, e.RowIndex), DataGridViewCheckBoxCell)
            valor = celda.Value
            If valor = "True" Then
                valor = "False"
            Else
                valor = "True"
            End If

            If lista_columnas_new.Contains(col_index) Then
                For Each indice As String In lista_columnas_new
                    celda = CType(dtg(Int32.Parse(indice), e.RowIndex), DataGridViewCheckBoxCell)
                    If indice = col_index Then
                        celda.Value = valor
                    End If
                Next
            End If
        End If

    End Sub

    Public Function crear_tlp_isometricos() As TableLayoutPanel

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_anterior As New TableLayoutPanel

        ' Only the first TableLayoutPanel in gb_filtro_isometricos is inspected, and it is removed
        ' when named tlp_isometricos before the new panel is built.
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_filtro_isometricos)
            If c.Name = "tlp_isometricos" Then
                tlp_anterior = CType(c, TableLayoutPanel)
            End If
            gb_filtro_isometricos.Controls.Remove(tlp_anterior)
            Exit For
        Next

        Dim consulta_botones As String = ""
        Dim consulta_filtro As String = ""
        ' Both queries list the non-deleted isometrics of the asunto as id and cod and go to
        ' generar_tlp_completo_sin_acciones as the button and filter queries with the LIKE pattern
        ' as written.
        consulta_botones = "SELECT id_isometrico AS id, cod_isometrico AS cod FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " HAVING cod LIKE '%XXX%';"
        consulta_filtro = "SELECT id_isometrico AS id, cod_isometrico AS cod FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " HAVING cod LIKE '%XXX%';"

        Dim tlp_isometricos As New TableLayoutPanel
        tlp_isometricos = f_t.generar_tlp_completo_sin_acciones("3,4", 35, 11, 1, consulta_botones, 1, "tlp_isometricos", 30, 16, consulta_filtro)

        Dim tlp_mas As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(tlp_isometricos)
            ' Buttons in the sub-panel tagged "MAS" get two click handlers that run in the order
            ' attached: casar_isometrico first tries to write the chosen isometric into the grid,
            ' then evento_crear_tlp_revision rebuilds revisions and counters for it.
            If c.Tag = "MAS" Then
                tlp_mas = CType(c, TableLayoutPanel)
                For Each b As Button In f.ObtenerControles(Of Button)(tlp_mas)
                    Dim bt As New Button
                    bt = CType(b, Button)
                    AddHandler bt.Click, AddressOf casar_isometrico
                    AddHandler bt.Click, AddressOf evento_crear_tlp_revision
                Next
            End If
        Next

        Return tlp_isometricos

    End Function

    Private Sub evento_crear_tlp_revision(sender As Object, e As EventArgs)

        ' The chosen isometric is the button with Tag 1 in the "BTT" panel of the clicked button's
        ' group box, its id taken from the button text by id_dato; with no such button id_iso
        ' stays -1 and the counters show only totals.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = CType(sender, Button)
        Dim gb As New GroupBox
        gb = f.gb_padre(bt)

        Dim tlp_btt As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb)
            If c.Tag = "BTT" Then
                tlp_btt = CType(c, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim bt_seleccionado As New Button
        Dim id_iso As Integer = -1
        For Each c As Control In f.ObtenerControles(Of Button)(tlp_btt)
            If c.Tag = 1 Then
                bt_seleccionado = CType(c, Button)
                id_iso = f.id_dato(bt_seleccionado.Text)
                Exit For
            End If
        Next

        ' The revisions and counters group boxes are found by name across the whole form and
        ' emptied of panels before the new ones are added.
        Dim frm As New Form
        frm = bt.FindForm()

        Dim gb_rev As New GroupBox
        For Each c As Control In f.ObtenerControles(Of GroupBox)(frm)
            If c.Name = "gb_revisiones" Then
                gb_rev = CType(c, GroupBox)
                For Each c_t As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_rev)
                    gb_rev.Controls.Remove(c_t)
                Next
            End If
        Next

        Dim gb_cont As New GroupBox
        For Each c As Control In f.ObtenerControles(Of GroupBox)(frm)
            If c.Name = "gb_contadores" Then
                gb_cont = CType(c, GroupBox)
                For Each c_t As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_cont)
                    gb_cont.Controls.Remove(c_t)
                Next
            End If
        Next

        Dim tlp_rev As New TableLayoutPanel
        tlp_rev = crear_tlp_revisiones(id_iso)
        Dim tlp_cont As New TableLayoutPanel
        ' Counters filter on id_isometrico here, so the third counter shows how many grid rows
        ' already carry this isometric.
        tlp_cont = crear_tlp_contadores(id_iso, "")
        gb_rev.Controls.Add(tlp_rev)
        gb_cont.Controls.Add(tlp_cont)

    End Sub

    ''' <summary>
    ''' Recomputes the counters for the line of the clicked grid row, so the grid must have a "Line"
    ''' column; only the first panel in gb_contadores is examined and removed before the new one is
    ''' added.
    ''' </summary>
    Private Sub contadores_desde_dtg(sender As DataGridView, e As DataGridViewCellEventArgs)

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim dtg As New DataGridView
        Dim linea As String = sender.Rows(e.RowIndex).Cells("Line").Value

        Dim tlp_contadores As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_contadores)
            If c.Name = "tlp_contadores" Then
                tlp_contadores = CType(c, TableLayoutPanel)
            End If
            gb_contadores.Controls.Remove(tlp_contadores)
            Exit For
        Next

        tlp_contadores = crear_tlp_contadores(-1, linea)
        gb_contadores.Controls.Add(tlp_contadores)

    End Sub

    ''' <summary>
    ''' Counts rows of the first grid in gb_mto_gestion: all rows, the distinct values of the filter
    ''' column and, when an isometric id or a line is given, the rows holding that value. The filter
    ''' column is id_isometrico unless line_ is not empty, in which case Line is used even if an id
    ''' is also given.
    ''' </summary>
    Public Function crear_tlp_contadores(ByVal id_isometrico As Integer, ByVal line_ As String) As TableLayoutPanel

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim columna_filtro As String = "id_isometrico"
        ' The Integer becomes text by implicit conversion, so -1 turns into "-1" and is compared
        ' as text with the grid values.
        Dim valor_filtro As String = id_isometrico
        If line_ <> "" Then
            columna_filtro = "Line"
            valor_filtro = line_
        End If

        Dim dtg As New DataGridView
        For Each c As Control In f.ObtenerControles(Of DataGridView)(gb_mto_gestion)
            dtg = CType(c, DataGridView)
            Exit For
        Next

        Dim dt As New DataTable
        dt = f.crear_datatable_desde_datagridview(dtg)

        Dim total_registros As Integer = -1
        Dim total_isos As Integer = -1
        Dim total_registros_iso As Integer = -1
        total_registros = dt.Rows.Count

        Dim hs_valores As New HashSet(Of String)
        Dim dic_cuenta As New Dictionary(Of String, Integer)

        ' Example: id_isometrico values 5, 5 and 7 give a total of 3, two distinct values and, for
        ' id 5, a selected count of 2. With a line filter the second counter counts distinct
        ' lines, though its label still speaks of isometrics.
        For Each fila In dt.Rows
            hs_valores.Add(fila.Item(columna_filtro).ToString)
            Dim valor As String = fila.Item(columna_filtro).ToString
            If dic_cuenta.ContainsKey(valor) Then
                dic_cuenta(valor) += 1
            Else
                dic_cuenta.Add(valor, 1)
            End If
        Next

        total_isos = hs_valores.Count

        Dim tlp_contadores As New TableLayoutPanel
        tlp_contadores = f_t.crear_tlp(7, 4, "tlp_contadores", 1)

        Dim lb_total_registros As New Label
        lb_total_registros = f.crear_cuadro_herramienta(4, "lb_total_registros", "Total Registros", 0, 1)
        Dim tb_total_registros As New TextBox
        tb_total_registros = f.crear_cuadro_herramienta(2, "tb_total_registros", total_registros, 0, 0)
        Dim lb_total_isos As New Label
        lb_total_isos = f.crear_cuadro_herramienta(4, "lb_total_isos", "Total Isométricos", 0, 1)
        Dim tb_total_isos As New TextBox
        tb_total_isos = f.crear_cuadro_herramienta(2, "tb_total_isos", total_isos, 0, 0)

        tlp_contadores.Controls.Add(lb_total_registros, 0, 0)
        tlp_contadores.Controls.Add(tb_total_registros, 0, 1)
        tlp_contadores.Controls.Add(lb_total_isos, 1, 0)
        tlp_contadores.Controls.Add(tb_total_isos, 1, 1)

        ' A value absent from the grid leaves the selected count at -1, which is shown as is.
        If Not id_isometrico = -1 Or line_ <> "" Then
            For Each kv As KeyValuePair(Of String, Integer) In dic_cuenta
                If kv.Key = valor_filtro Then
                    total_registros_iso = kv.Value
                    Exit For
                End If
            Next

            Dim lb_total_registros_iso As New Label
            lb_total_registros_iso = f.crear_cuadro_herramienta(4, "lb_total_registros_iso", "Total Registros Iso_Select", 0, 1)
            Dim tb_total_registros_iso As New TextBox
            tb_total_registros_iso = f.crear_cuadro_herramienta(2, "tb_total_registros_iso", total_registros_iso, 0, 0)

            ' The selected count spans two columns from column 3, leaving column 2 empty.
            tlp_contadores.Controls.Add(lb_total_registros_iso, 3, 0)
            tlp_contadores.SetColumnSpan(lb_total_registros_iso, 2)
            tlp_contadores.Controls.Add(tb_total_registros_iso, 3, 1)
            tlp_contadores.SetColumnSpan(tb_total_registros_iso, 2)
        End If

        Return tlp_contadores

    End Function

    Public Function crear_tlp_revisiones(ByVal id_isometrico As Integer) As TableLayoutPanel

        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_revisiones As New TableLayoutPanel

        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_revisiones)
            If c.Name = "tlp_revisiones" Then
                tlp_revisiones = CType(c, TableLayoutPanel)
            End If
            gb_revisiones.Controls.Remove(tlp_revisiones)
            Exit For
        Next

        Dim consulta_botones As String = ""
        Dim consulta_filtro As String = ""
        ' Every revision row of the isometric becomes a button; the query carries no f_eliminar
        ' condition.
        consulta_botones = "SELECT id_revision AS id, revision AS cod FROM gstpr_wm_revision_isometrico WHERE id_isometrico = " & id_isometrico & ";"
        consulta_filtro = "SELECT id_revision AS id, revision AS cod FROM gstpr_wm_revision_isometrico WHERE id_isometrico = " & id_isometrico & ";"

        tlp_revisiones = f_t.generar_tlp_completo_sin_acciones("3", 35, 11, 1, consulta_botones, 1, "tlp_revisiones", 30, 16, consulta_filtro)

        Dim tlp_mas As New TableLayoutPanel
        ' The loop keeps the last panel tagged "MAS"; with none, no button gets casar_revision.
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(tlp_revisiones)
            If c.Tag = "MAS" Then
                tlp_mas = CType(c, TableLayoutPanel)
            End If
        Next

        For Each b As Button In f.ObtenerControles(Of Button)(tlp_mas)
            Dim bt As New Button
            bt = CType(b, Button)
            AddHandler bt.Click, AddressOf casar_revision
        Next

        Return tlp_revisiones

    End Function

    Public Sub casar_isometrico(sender As Object, e As EventArgs)

        ' Needs exactly one selected grid row and a selected isometric button, then copies that
        ' isometric's id, code, latest non-deleted revision id and revision text into every row
        ' sharing the selected row's Line and iso_rev, recomputes OK and the revision check, and
        ' rebuilds the grid.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = CType(sender, Button)
        Dim gb As New GroupBox
        gb = f.gb_padre(bt)

        Dim tlp_btt As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb)
            If c.Tag = "BTT" Then
                tlp_btt = CType(c, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim bt_seleccionado As New Button
        Dim id_iso As Integer = -1
        For Each c As Control In f.ObtenerControles(Of Button)(tlp_btt)
            If c.Tag = 1 Then
                bt_seleccionado = CType(c, Button)
                id_iso = f.id_dato(bt_seleccionado.Text)
                Exit For
            End If
        Next

        Dim tb_filtro As New TextBox
        ' The filter text is the first TextBox in gb_filtro_isometricos; both the button text and
        ' each affected row's Line must contain it.
        For Each c As Control In f.ObtenerControles(Of TextBox)(gb_filtro_isometricos)
            tb_filtro = CType(c, TextBox)
            Exit For
        Next

        Dim dtg As New DataGridView
        For Each c As Control In f.ObtenerControles(Of DataGridView)(gb_mto_gestion)
            dtg = CType(c, DataGridView)
            Exit For
        Next

        If dtg.SelectedRows.Count <> 1 Then
            MsgBox("Solo puede seleccionar una fila. Proceso cancelado")
            Exit Sub
        End If

        If id_iso = -1 Then
            MsgBox("Seleccione un boton con código de isometrico. Proceso cancelado")
            Exit Sub
        End If

        Dim linea As String = ""
        Dim iso_rev As String = ""

        If dtg.SelectedRows.Count <> 1 Then
            MsgBox("Solo puede haber una fila seleccionada. Proceso cancelado")
            Exit Sub
        End If

        For Each row In dtg.SelectedRows
            linea = dtg.Rows(row.index).Cells("Line").Value
            iso_rev = dtg.Rows(row.index).Cells("iso_rev").Value
        Next

        Dim hsh_iso As New Hashtable
        Dim dt_iso As New DataTable
        ' LIMIT 1 and the latest-revision subquery give at most one row; an isometric without a
        ' non-deleted revision brings DBNull as id_ult_rev, which keeps OK at "0".
        dt_iso = f.Consulta_datatable("SELECT r.revision, i.id_isometrico AS id, i.cod_isometrico AS cod, r.id_revision AS id_ult_rev FROM gstpr_wm_isometricos AS i LEFT JOIN gstpr_wm_revision_isometrico AS r ON r.id_isometrico = i.id_isometrico AND r.id_revision IN (SELECT MAX(id_revision) AS id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL GROUP BY id_isometrico) LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales AS c ON c.id_isometrico = i.id_isometrico LEFT JOIN gstpr_iso_linea AS l ON l.id_linea = c.linea WHERE i.id_isometrico = " & id_iso & " AND i.f_eliminar IS NULL LIMIT 1")

        If dt_iso.Rows.Count > 0 Then
            For Each fila In dt_iso.Rows
                hsh_iso.Add("id_isometrico", fila.Item("id"))
                hsh_iso.Add("cod_isometrico", fila.Item("cod"))
                hsh_iso.Add("id_ult_rev", fila.Item("id_ult_rev"))
                hsh_iso.Add("revision", fila.Item("revision"))
            Next
        End If

        For i = 0 To dtg.Rows.Count - 1
            ' Rows are selected by the pair Line and iso_rev: with "L-100" and "B" selected, every
            ' row with those two values is updated, while a row with "L-100" and "C" is left
            ' alone.
            If dtg.Rows(i).Cells("Line").Value = linea And dtg.Rows(i).Cells("iso_rev").Value = iso_rev Then
                ' With an empty filter box Contains("") is true and this check always passes.
                If Not bt_seleccionado.Text.Contains(tb_filtro.Text) Or Not dtg.Rows(i).Cells("Line").Value.ToString.Contains(tb_filtro.Text) Then
                    MsgBox("Los datos no coinciden. Proceso cancelado")
                    Exit Sub
                End If
                dtg.Rows(i).Cells("id_isometrico").Value = hsh_iso("id_isometrico")
                dtg.Rows(i).Cells("cod_isometrico").Value = hsh_iso("cod_isometrico")
                dtg.Rows(i).Cells("id_ult_rev").Value = hsh_iso("id_ult_rev")
                dtg.Rows(i).Cells("revision").Value = hsh_iso("revision")
            End If
        Next

        Dim lista_campos_ok As New List(Of String) From {"id_material", "id_isometrico", "id_ult_rev"}
        Dim lista_hsh As New List(Of Hashtable)
        lista_hsh = f.crear_list_of_hashtable_desde_datagridview(dtg)
        ' OK needs id_material, id_isometrico and id_ult_rev filled; the revision check then sets
        ' "0" on rows whose iso_rev differs from revision, so a row matched to an isometric whose
        ' latest revision differs from the client's revision stays at "0".
        lista_hsh = comprobar_ok_list_of_Hashtable(lista_hsh, "OK", lista_campos_ok)
        Dim lista_campos_rev As New List(Of String) From {"iso_rev", "revision"}
        lista_hsh = comprobar_misma_revision_list_of_Hashtable(lista_hsh, "OK", lista_campos_rev)

        Dim dt As New DataTable
        ' The grid is rebuilt from a new DataTable whose columns follow the first row's keys; the
        ' old grid is removed and the new one gets the same name, so later lookups in
        ' gb_mto_gestion find it.
        Dim hsh_primero As Hashtable = lista_hsh(0)
        For Each key As String In hsh_primero.Keys
            dt.Columns.Add(key)
        Next

        For Each hsh As Hashtable In lista_hsh
            Dim fila_nueva As DataRow = dt.NewRow
            For Each key In hsh.Keys
                fila_nueva(key) = hsh(key)
            Next
            dt.Rows.Add(fila_nueva)
        Next

        For Each c As Control In gb_mto_gestion.Controls
            gb_mto_gestion.Controls.Remove(c)
        Next

        Dim dtg_nuevo As New DataGridView
        dtg_nuevo = f.crear_datagridview(dt, "dtg_mto_ampliado", 26, 1)
        gb_mto_gestion.Controls.Add(dtg_nuevo)

    End Sub

    Public Sub casar_revision(sender As Object, e As EventArgs)

        ' Sets the revision chosen in the clicked button's group box on every grid row whose
        ' id_isometrico equals the isometric chosen in the filter panel, then recomputes OK
        ' without the revision-equality check and rebuilds the grid.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = CType(sender, Button)
        Dim gb As New GroupBox
        gb = f.gb_padre(bt)

        Dim tlp_btt As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb)
            If c.Tag = "BTT" Then
                tlp_btt = CType(c, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim bt_seleccionado As New Button
        Dim id_rev As Integer = -1
        Dim revision As String = ""
        For Each c As Control In f.ObtenerControles(Of Button)(tlp_btt)
            If c.Tag = 1 Then
                bt_seleccionado = CType(c, Button)
                id_rev = f.id_dato(bt_seleccionado.Text)
                ' The revision text is read by id so the grid shows it next to id_ult_rev.
                revision = f.Consulta_string("SELECT revision FROM gstpr_wm_revision_isometrico WHERE id_revision = " & id_rev & ";", "revision")
                Exit For
            End If
        Next

        Dim tb_filtro As New TextBox
        For Each c As Control In f.ObtenerControles(Of TextBox)(gb)
            tb_filtro = CType(c, TextBox)
            Exit For
        Next

        Dim dtg As New DataGridView
        For Each c As Control In f.ObtenerControles(Of DataGridView)(gb_mto_gestion)
            dtg = CType(c, DataGridView)
            Exit For
        Next

        If dtg.SelectedRows.Count <> 1 Then
            MsgBox("Solo puede seleccionar una fila. Proceso cancelado")
            Exit Sub
        End If

        If id_rev = -1 Then
            MsgBox("Seleccione un boton con código de revision. Proceso cancelado")
            Exit Sub
        End If

        Dim tlp_btt_iso As New TableLayoutPanel
        For Each c As Control In f.ObtenerControles(Of TableLayoutPanel)(gb_filtro_isometricos)
            If c.Tag = "BTT" Then
                tlp_btt_iso = CType(c, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim bt_iso As New Button
        Dim id_iso As Integer = -1
        For Each c As Control In f.ObtenerControles(Of Button)(tlp_btt_iso)
            If c.Tag = 1 Then
                bt_iso = CType(c, Button)
                id_iso = f.id_dato(bt_iso.Text)
                Exit For
            End If
        Next

        Dim id_iso_tabla As String = ""

        If dtg.SelectedRows.Count <> 1 Then
            MsgBox("Solo puede haber una fila seleccionada. Proceso cancelado")
            Exit Sub
        End If

        For Each row In dtg.SelectedRows
            id_iso_tabla = Convert.ToString(dtg.Rows(row.index).Cells("id_isometrico").Value)
            Dim iso_rev As String = dtg.Rows(row.index).Cells("iso_rev").Value
        Next

        ' The selected row must already carry the chosen isometric: an empty id_isometrico, or a
        ' different one such as 41 against 42, cancels; the grid text is compared as a number.
        If id_iso_tabla = "" OrElse id_iso <> id_iso_tabla Then
            MsgBox("El isometrico seleccionado no coincide con el indicado en la tabla. Proceso cancelado")
            Exit Sub
        End If

        For i = 0 To dtg.Rows.Count - 1
            ' Rows with an empty id_isometrico are skipped before the numeric comparison.
            If dtg.Rows(i).Cells("id_isometrico").Value.ToString.Length <> 0 AndAlso dtg.Rows(i).Cells("id_isometrico").Value = id_iso Then
                dtg.Rows(i).Cells("id_ult_rev").Value = id_rev
                dtg.Rows(i).Cells("revision").Value = revision
            End If
        Next

        Dim lista_campos_ok As New List(Of String) From {"id_material", "id_isometrico", "id_ult_rev"}
        Dim lista_hsh As New List(Of Hashtable)
        lista_hsh = f.crear_list_of_hashtable_desde_datagridview(dtg)
        lista_hsh = comprobar_ok_list_of_Hashtable(lista_hsh, "OK", lista_campos_ok)

        Dim dt As New DataTable
        Dim hsh_primero As Hashtable = lista_hsh(0)
        For Each key As String In hsh_primero.Keys
            dt.Columns.Add(key)
        Next

        For Each hsh As Hashtable In lista_hsh
            Dim fila_nueva As DataRow = dt.NewRow
            For Each key In hsh.Keys
                fila_nueva(key) = hsh(key)
            Next
            dt.Rows.Add(fila_nueva)
        Next

        For Each c As Control In gb_mto_gestion.Controls
            gb_mto_gestion.Controls.Remove(c)
        Next

        Dim dtg_nuevo As New DataGridView
        dtg_nuevo = f.crear_datagridview(dt, "dtg_mto_ampliado", 26, 1)
        gb_mto_gestion.Controls.Add(dtg_nuevo)

    End Sub

    ''' <summary>
    ''' Guarda el MTO gestionado: inserta las nuevas incorporaciones, actualiza las modificaciones,
    ''' registra los movimientos y marca como gestionado el original del cliente.
    ''' </summary>
    Public Sub guardar_mto(ByVal sender As Object, ByVal e As EventArgs)

        ' Splits the grid's rows into new gestion rows and updates of existing ones, builds a
        ' movement for each, inserts the new rows and recovers their ids, applies the updates,
        ' inserts the movements and flags the source rows by id_referencia, then clicks the
        ' download button to reload.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim f_t As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button
        bt = CType(sender, Button)
        Dim dtg_mto_gestion As New DataGridView

        For Each c In f.ObtenerControles(Of DataGridView)(gb_mto_gestion)
            dtg_mto_gestion = CType(c, DataGridView)
            Exit For
        Next

        'fecha de corte para distinguir el original de las nuevas incorporaciones
        Dim fecha_par As Date = "2025-02-20"

        'pasamos el DataGridView a Lista de hash
        Dim lista_material_gestion As New List(Of Hashtable)
        lista_material_gestion = f.crear_list_of_hashtable_desde_datagridview(dtg_mto_gestion)

        '1) las nuevas incorporaciones y los movimientos.
        Dim nvos_val_orig_gestion As New List(Of Hashtable)
        Dim val_orig_gestion As New List(Of Hashtable)

        '2) las modificaciones de la tabla DodoM_control_materiales_MTO_gestion
        Dim mod_val_gestion As New List(Of Hashtable)
        Dim mod_val_orig_gestion As New List(Of Hashtable)

        'Creamos una lista para guardar que filas se han gestionado del original para marcar el flag como gestionado
        Dim lista_ref_material_orig_gestionado As New List(Of String)

        'obtenemos los nombres de las columnas de cantidad y unidad en los mto's originales del cliente.
        Dim campo_suma As String = f.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='mto' AND c.is_cantidad = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")
        Dim campo_unidad As String = f.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='mto' AND c.is_unidad = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")

        Dim lista_id_mto_gestion_nuevos As List(Of Hashtable)

        ' Rows whose OK is not 1 are ignored entirely: no gestion row, no movement and no flag on
        ' the source row.
        For Each h In lista_material_gestion
            ' Recorrer y agregar claves del HASH a los hash de cada lista correspondiente.
            If h("OK") = 1 Then

                ' The quantity and unit columns are those flagged is_cantidad and is_unidad in the
                ' configuration; the quantity's decimal comma becomes a dot, so "2,5" is saved as
                ' "2.5".
                Dim h_mto_gestion As New Hashtable
                Dim h_movimientos_aux As New Hashtable
                Dim h_mto_gestion_movimientos As New Hashtable

                '1) obtenemos el contenido de las columnas fijas a añadir en la tabla de gestión y en la de movimientos.
                Dim cantidad As String = h(campo_suma).ToString.Replace(",", ".")
                Dim unidad As String = h(campo_unidad)
                Dim id_ult_rev As String = h("id_ult_rev")

                ' An empty id_mto_gestion means the row was never managed and is inserted; any
                ' other value updates that record and flags it is_modificado.
                If h("id_mto_gestion") = "" Then
                    Dim campos_necesarios_gestion As New List(Of String)
                    campos_necesarios_gestion.Add("id_isometrico")
                    campos_necesarios_gestion.Add("id_material")
                    campos_necesarios_gestion.Add("hash_iso_material")
                    campos_necesarios_gestion.Add("e_crear")
                    campos_necesarios_gestion.Add("f_crear")

                    For Each col As DictionaryEntry In h
                        If campos_necesarios_gestion.Contains(col.Key) Then
                            h_mto_gestion.Add(col.Key, col.Value)
                        End If
                    Next

                    h_mto_gestion.Add("cantidad", cantidad)
                    h_mto_gestion.Add("unidad", unidad)
                    h_mto_gestion.Add("is_completo", "0")
                    h_mto_gestion.Add("is_modificado", "0")
                    nvos_val_orig_gestion.Add(h_mto_gestion)
                Else
                    Dim campos_necesarios_gestion_movimientos As New List(Of String)
                    campos_necesarios_gestion_movimientos.Add("id_mto_gestion")
                    campos_necesarios_gestion_movimientos.Add("id_isometrico")
                    campos_necesarios_gestion_movimientos.Add("id_material")
                    campos_necesarios_gestion_movimientos.Add("hash_iso_material")
                    campos_necesarios_gestion_movimientos.Add("e_crear")
                    campos_necesarios_gestion_movimientos.Add("f_crear")

                    For Each col As DictionaryEntry In h
                        If campos_necesarios_gestion_movimientos.Contains(col.Key) Then
                            h_mto_gestion.Add(col.Key, col.Value)
                        End If
                    Next

                    h_mto_gestion.Add("cantidad", cantidad)
                    h_mto_gestion.Add("unidad", unidad)
                    h_mto_gestion.Add("is_modificado", "1")
                    mod_val_gestion.Add(h_mto_gestion)
                End If

                '2) datos para la tabla DodoM_control_materiales_MTO_gestion_movimientos
                Dim campos_necesarios_gestion_mov As New List(Of String)
                campos_necesarios_gestion_mov.Add("id_mto_gestion")
                campos_necesarios_gestion_mov.Add("id_referencia")
                campos_necesarios_gestion_mov.Add("hash_iso_material")
                campos_necesarios_gestion_mov.Add("e_crear")
                campos_necesarios_gestion_mov.Add("f_crear")

                For Each col As DictionaryEntry In h
                    If campos_necesarios_gestion_mov.Contains(col.Key) Then
                        h_movimientos_aux.Add(col.Key, col.Value)
                    End If
                Next

                h_movimientos_aux.Add("cantidad", cantidad)
                h_movimientos_aux.Add("id_revision", id_ult_rev)

                'antes de la fecha de corte es original; a partir de ella es nueva incorporación
                If DateDiff(DateInterval.Day, Now, fecha_par) > 0 Then
                    ' DateDiff in days from now to the cut-off is positive only before the cut-off
                    ' day, so movements saved earlier count as original and later ones as new
                    ' additions.
                    h_movimientos_aux.Add("is_original", "1")
                    h_movimientos_aux.Add("is_nueva_incorporacion", "0")
                Else
                    h_movimientos_aux.Add("is_original", "0")
                    h_movimientos_aux.Add("is_nueva_incorporacion", "1")
                End If

                val_orig_gestion.Add(h_movimientos_aux)
                ' id_referencia is kept for every saved row so the source rows can be flagged
                ' afterwards.
                lista_ref_material_orig_gestionado.Add(h("id_referencia"))

            End If

        Next

        lista_id_mto_gestion_nuevos = New List(Of Hashtable)

        'insertamos las nuevas incorporaciones y recuperamos los id_mto_gestion generados
        If nvos_val_orig_gestion.Count > 0 Then

            Dim dt_totalIncorpored As New DataTable

            ' New ids are taken as the range between MAX+1 before and after the insert: 100 before
            ' and 103 after gives ids 101 to 103. This holds only when ids are assigned
            ' consecutively and no other insert reaches the table between the two reads.
            Dim initTotalIncorpored As Integer = CInt(f.Consulta_string("SELECT IFNULL(MAX(id_mto_gestion), 0) + 1 AS auto_increment FROM DodoM_control_materiales_MTO_gestion", "auto_increment"))

            f.insert_multiple_tabla(nvos_val_orig_gestion, "DodoM_control_materiales_MTO_gestion")

            Dim fin_totalIncorpored As Integer = CInt(f.Consulta_string("SELECT IFNULL(MAX(id_mto_gestion), 0) + 1 AS auto_increment FROM DodoM_control_materiales_MTO_gestion", "auto_increment"))

            'generamos un vector con los ids de insert en el tramo que nos interesa
            Dim list_aux_ids As New List(Of String)

            For index = initTotalIncorpored To fin_totalIncorpored - 1
                list_aux_ids.Add(index)
            Next index

            Dim dt_ids_nuevos As New DataTable
            dt_ids_nuevos = f.Consulta_datatable("SELECT id_mto_gestion, hash_iso_material FROM DodoM_control_materiales_MTO_gestion WHERE id_mto_gestion IN (" & String.Join(",", list_aux_ids) & ");")
            lista_id_mto_gestion_nuevos = f.crear_list_of_hashtable_desde_datatable(dt_ids_nuevos)
        End If

        'actualizamos las modificaciones
        If mod_val_gestion.Count > 0 Then
            Dim dt_update As New DataTable
            f.update_multiple_tabla(mod_val_gestion, "DodoM_control_materiales_MTO_gestion", "id_mto_gestion", dt_update)
        End If

        'insertamos los movimientos con su id_mto_gestion
        If val_orig_gestion.Count > 0 Then
            ' Movements of new rows still have an empty id_mto_gestion and take it from the
            ' recovered row with the same hash_iso_material; a movement that finds none is left
            ' out, so nothing is written for it.
            val_orig_gestion = añadir_valor_a_key_de_list_of_Hashtable(val_orig_gestion, lista_id_mto_gestion_nuevos, "id_mto_gestion", "hash_iso_material", "hash_iso_material")
            f.insert_multiple_tabla(val_orig_gestion, "DodoM_control_materiales_MTO_gestion_movimientos")
        End If

        'marcamos como gestionado el original del cliente
        If lista_ref_material_orig_gestionado.Count > 0 Then
            ' Every collected id_referencia gets is_gestionado set to 1 in the original table.
            f.update_multiple_campo_definido(lista_ref_material_orig_gestionado, "DodoM_control_materiales_MTO_original_cliente", "is_gestionado", "id_referencia", "1")
        End If

        MsgBox("Proceso concluido")

        Dim bt_new As New Button

        ' Clicking bt_descargar_mto runs descargar_mto2 again, which needs one selected pending
        ' row to refresh the grid.
        For Each c As Control In f.ObtenerControles(Of Button)(Me)
            If c.Name = "bt_descargar_mto" Then
                bt_new = CType(c, Button)
                bt_new.PerformClick()
            End If
        Next

    End Sub


    Public Function dtg_mto_gestion2(ByVal id_hash_file As Integer) As DataGridView

        ' Builds the gestion grid for one file in SQL: the file's stored cells are pivoted back
        ' into one row per id_referencia, matched to isometrics, latest revisions, client
        ' materials and existing gestion records, and rows sharing a material and an isometric are
        ' merged with their quantities summed.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim d_t As New DataGridView
        Dim dt As New DataTable

        ' The material-code and isometric-code field names are read from the configuration and
        ' spliced into the SQL as join columns of the pivoted table.
        Dim nombre_campo_mtm_material As String = f.Consulta_string("SELECT campo FROM DodoM_control_materiales_campos_tabla WHERE is_codigo_material = '1' AND id_asunto = " & _asunto, "campo")
        Dim nombre_campo_mtm_isometrico As String = f.Consulta_string("SELECT campo FROM DodoM_control_materiales_campos_tabla WHERE is_cod_isometrico = '1' AND id_asunto = " & _asunto, "campo")

        ' Step 1 turns each configured field into a GROUP_CONCAT over matching titulo_columna, so
        ' cells (ref 7, Line, "L-1") and (ref 7, Qty, "2") become one row for ref 7 with Line
        ' "L-1" and Qty "2"; only unmanaged, non-deleted cells of this file enter the temporary
        ' table. Only the final prepared SELECT produces rows; the earlier statements set
        ' variables and build that table.
        Dim consulta_sql_por_lista As String = "DROP TABLE IF EXISTS tmp_mto_cliente;
SET @id_asunto=" & _asunto & ";
SET @id_hash_file=" & id_hash_file & ";
SET @campo_material='" & nombre_campo_mtm_material & "';
SET @campo_isometrico='" & nombre_campo_mtm_isometrico & "';

-- 1) Construir expresiones pivot (para CREATE TEMPORARY TABLE)
SELECT 
  GROUP_CONCAT(
    DISTINCT CONCAT(
      ' GROUP_CONCAT(CASE WHEN b.titulo_columna = ''', c.campo, ''' THEN b.valor ELSE NULL END) AS ', c.campo
    ) SEPARATOR ', '
  ) INTO @pivot_expr
FROM DodoM_control_materiales_campos_tabla c
WHERE c.id_asunto = @id_asunto
  AND c.tabla = 'mto';

-- 1b) Construir lista de nombres de campos (metadata) con backticks
SELECT 
  GROUP_CONCAT(
    DISTINCT c.campo SEPARATOR ','
  ) INTO @campos_list
FROM DodoM_control_materiales_campos_tabla c
WHERE c.id_asunto = @id_asunto
  AND c.tabla = 'mto';

-- 2) Crear la tabla temporal pivotada (usa @pivot_expr)
SET @sql = CONCAT(
  'CREATE TEMPORARY TABLE tmp_mto_cliente AS ', 'SELECT b.id_hash_file, b.id_referencia, b.hash_iso_material',
  IF(@pivot_expr IS NULL OR @pivot_expr = '', '', CONCAT(', ', @pivot_expr)),
  ' FROM (SELECT o.* FROM DodoM_control_materiales_MTO_original_cliente o ',
  'WHERE o.f_eliminar IS NULL AND o.is_gestionado = \'0\' AND o.id_hash_file = ', @id_hash_file, ' ) AS b GROUP BY b.id_referencia;'
);

PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;

-- 3) Obtener el campo que es cantidad (is_cantidad = 1)
SELECT campo INTO @campo_suma
FROM DodoM_control_materiales_campos_tabla
WHERE tabla = 'mto'
  AND is_cantidad = '1'
  AND id_asunto = @id_asunto
LIMIT 1;

-- 4) Construir lista de columnas prefijadas con c.
SET @campos_pref = IF(@campos_list IS NOT NULL AND CHAR_LENGTH(@campos_list) > 0,
                      CONCAT('c.', REPLACE(@campos_list, ',', ', c.')),
                      NULL);

-- 5) Lista completa inicial con columnas fijas
SET @cols_all = CONCAT('c.id_hash_file, c.id_referencia, c.hash_iso_material',
                       IF(@campos_pref IS NULL OR @campos_pref = '', '', CONCAT(', ', @campos_pref))
                      );

-- 6) Eliminar (string) de la columna suma si existe
SET @cols_step1 = REPLACE(@cols_all, CONCAT(', c.', @campo_suma, ''), '');
SET @cols_step2 = REPLACE(@cols_step1, CONCAT('c.', @campo_suma, ', '), '');
SET @cols_sin_campo_suma = REPLACE(@cols_step2, ', ,', ', ');

-- 7) Construir SQL final
SET @sql = CONCAT(
  'SELECT ',
  @cols_sin_campo_suma, ', ',
  'SUM(CAST(CASE WHEN c.', @campo_suma, ' IS NULL OR c.', @campo_suma, ' = '''' THEN 0 ELSE REPLACE(c.', @campo_suma, ','','',''.'') END AS DECIMAL(18,4))) AS ', @campo_suma, ', ',
  'm.id_material, i.id_isometrico, g.id_mto_gestion, v.id_revision AS id_ult_rev ',
  'FROM tmp_mto_cliente c ',
  ' LEFT JOIN gstpr_wm_isometricos i ON (i.cod_isometrico = c.', @campo_isometrico, ' OR i.cod_ingenieria = c.', @campo_isometrico, ') ',
  ' LEFT JOIN gstpr_wm_revision_isometrico v ON v.id_isometrico = i.id_isometrico AND v.id_revision = (SELECT MAX(x.id_revision) FROM gstpr_wm_revision_isometrico x WHERE x.id_isometrico = i.id_isometrico AND x.f_eliminar IS NULL) ',
  ' LEFT JOIN gstpr_prod_list_material_cliente m ON m.cod_material_cliente = c.', @campo_material,
  ' LEFT JOIN DodoM_control_materiales_MTO_gestion g ON g.id_isometrico = i.id_isometrico AND g.id_material = m.id_material ',
  ' GROUP BY m.id_material, i.id_isometrico, IF(m.id_material IS NULL OR i.id_isometrico IS NULL, c.id_referencia, NULL);'
);

PREPARE stmt2 FROM @sql;
EXECUTE stmt2;
DEALLOCATE PREPARE stmt2;"

        ' Steps 4 to 6 drop the quantity column from the plain list, so "c.id_hash_file,
        ' c.id_referencia, c.hash_iso_material, c.Line, c.Qty" with Qty becomes "... c.Line", and
        ' sum it apart: NULL or empty counts 0 and "1,5" reads as 1.5, so merged rows with "1,5"
        ' and "2" give 3.5000. Isometrics match by cod_isometrico or cod_ingenieria, and a row
        ' missing a material or an isometric keeps its own group through id_referencia.
        dt = f.Consulta_datatable(consulta_sql_por_lista)
        ' The grid gets the name dtg_mto_ampliado, the same name the matching handlers give when
        ' they rebuild it.
        d_t = f.crear_datagridview(dt, "dtg_mto_ampliado", 26, 1)

        Return d_t


    End Function

    Public Sub guardar_mto2(sender As Object, e As EventArgs)

        ' Saves the grid from dtg_mto_gestion2 with hand-built SQL: rows with both ids are split
        ' into inserts and updates, new rows go in batches of 500, updates run as one batch
        ' through Conexion.EjecutarLote, new ids are recovered through a temporary pairs table,
        ' movements for both kinds go in batches of 500 and source rows are flagged in batches of
        ' 1000.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        ' Parámetros
        Dim batchSize As Integer = 500

        ' The cut-off is parsed once and sets the movement flags of both updated and new rows.
        Dim fechacorte As DateTime = DateTime.Parse("2025-02-20")
        Dim usuarioStr As String = _auth_id.ToString()

        ' Obtener DataGridView del MTO
        Dim dtg As DataGridView = Nothing
        For Each c As DataGridView In f.ObtenerControles(Of DataGridView)(gb_mto_gestion)
            dtg = CType(c, DataGridView)
            Exit For
        Next
        If dtg Is Nothing Then
            MsgBox("No se encontró el grid MTO.")
            Exit Sub
        End If

        ' ---- Convertir DataGridView a DataTable
        Dim dt As DataTable
        ' A grid bound to a DataTable is used directly; otherwise every cell is copied as text,
        ' with null cells becoming DBNull.
        If TypeOf dtg.DataSource Is DataTable Then
            dt = CType(dtg.DataSource, DataTable)
        Else
            dt = New DataTable()
            For Each col As DataGridViewColumn In dtg.Columns
                dt.Columns.Add(col.Name, GetType(String))
            Next
            For Each row As DataGridViewRow In dtg.Rows
                If Not row.IsNewRow Then
                    Dim arr(dt.Columns.Count - 1) As Object
                    For i As Integer = 0 To dt.Columns.Count - 1
                        arr(i) = If(row.Cells(i).Value, DBNull.Value)
                    Next
                    dt.Rows.Add(arr)
                End If
            Next
        End If

        ' ---- Filtrar filas con material e isométrico casados
        Dim filasOK() As DataRow = dt.Select("id_material <> '' AND id_isometrico <> ''")

        ' Rows where id_material or id_isometrico is empty text or DBNull are left out of the
        ' filter, so only rows with both ids are saved or flagged.
        If filasOK.Length = 0 Then
            MsgBox("No hay filas marcadas como OK para guardar.")
            Exit Sub
        End If

        ' ---- Cargar metadatos: obtener campos de cantidad y unidad desde la tabla de campos del asunto
        ' Identificar columna de suma (cantidad):
        Dim campoCantidad As String = f.Consulta_string("SELECT campo FROM DodoM_control_materiales_campos_tabla WHERE tabla='mto' AND is_cantidad='1' AND id_asunto=" & _asunto, "campo")

        'Identificar columna de unidad:
        Dim campoUnidad As String = f.Consulta_string("SELECT campo FROM DodoM_control_materiales_campos_tabla WHERE tabla='mto' AND is_unidad='1' AND id_asunto=" & _asunto, "campo")

        ' ---- PASO 1: preparar inserts, updates y movimientos
        Dim lista_val_orig_gestion As New List(Of String)
        Dim lista_val_orig_gestion_update As New List(Of String)
        Dim lista_val_orig_gestion_vinculado_md As New List(Of String)
        Dim lista_ref_material_orig_gestionado As New List(Of String)
        'Pares de los nuevos registros para recuperar despues su id_mto_gestion
        Dim lista_hash_ins_ref_vinculado As New List(Of Hashtable)

        For Each dr As DataRow In filasOK

            ' Missing id_mto_gestion and id_referencia become empty text, while missing isometric,
            ' material and revision ids become the SQL word NULL so they can be written without
            ' quotes.
            Dim idMto As String = If(IsDBNull(dr("id_mto_gestion")), "", dr("id_mto_gestion").ToString())
            Dim idRef As String = If(IsDBNull(dr("id_referencia")), "", dr("id_referencia").ToString())
            ' Backslashes and single quotes are doubled before the text goes between quotes in the
            ' SQL, so a unit written d'x reaches the server as d''x.
            Dim hash As String = If(IsDBNull(dr("hash_iso_material")), "", dr("hash_iso_material").ToString().Replace("\", "\\").Replace("'", "''"))
            ' A DBNull quantity becomes 0, and the decimal comma becomes a dot so "2,5" is written
            ' as 2.5.
            Dim cantidad As String = If(IsDBNull(dr(campoCantidad)), "0", dr(campoCantidad).ToString().Replace(",", "."))
            Dim unidad As String = If(IsDBNull(dr(campoUnidad)), "", dr(campoUnidad).ToString().Replace("\", "\\").Replace("'", "''"))

            Dim idIso As String = If(IsDBNull(dr("id_isometrico")), "NULL", dr("id_isometrico").ToString())
            Dim idMat As String = If(IsDBNull(dr("id_material")), "NULL", dr("id_material").ToString())
            Dim idUltRev As String = If(IsDBNull(dr("id_ult_rev")), "NULL", dr("id_ult_rev").ToString())

            ' A new row becomes a VALUES tuple in the column order of the insert below, with
            ' is_completo and is_modificado at '0'; its isometric, material and id_referencia are
            ' kept to find its generated id later.
            If idMto = "" Then
                'Nuevo registro en la tabla de gestión
                lista_val_orig_gestion.Add("(" & idIso & "," & idMat & ",'" & hash & "'," & cantidad & ",'" & unidad & "','0','0'," & usuarioStr & ",NOW())")
                Dim new_add_hash As New Hashtable
                new_add_hash.Add("id_isometrico", idIso)
                new_add_hash.Add("id_material", idMat)
                new_add_hash.Add("id_referencia", idRef)

                lista_hash_ins_ref_vinculado.Add(new_add_hash)
            Else
                'Registro ya gestionado: actualizamos y registramos su movimiento
                lista_val_orig_gestion_update.Add("UPDATE DodoM_control_materiales_MTO_gestion SET id_isometrico=" & idIso & ", id_material=" & idMat & ", hash_iso_material='" & hash & "', cantidad=" & cantidad & ", unidad='" & unidad & "', is_modificado='1' WHERE id_mto_gestion=" & idMto & ";")
                ' An existing row is rewritten with the grid values and is_modificado '1', and its
                ' movement is built now since its id is known. The two flags are complementary:
                ' before the cut-off is_original is '1' and is_nueva_incorporacion '0', from the
                ' cut-off on the reverse.
                Dim time_hash As String = If(DateDiff(DateInterval.Day, Now, fechacorte) > 0, "'1'", "'0'")
                Dim time_hash_not As String = If(time_hash = "'1'", "'0'", "'1'")
                lista_val_orig_gestion_vinculado_md.Add("(" & idMto & ",'" & hash & "'," & idUltRev & "," & cantidad & "," & time_hash & "," & time_hash_not & "," & usuarioStr & ",NOW(),'" & idRef & "')")
            End If

            ' Guardamos idRef para marcar en DB como gestionado="1"
            If idRef <> "" Then
                lista_ref_material_orig_gestionado.Add(idRef)
            End If

        Next

        Try

            ' Insert por lotes en la tabla DodoM_control_materiales_MTO_gestion
            If lista_val_orig_gestion.Count > 0 Then
                ' Math.Ceiling gives the batch count: 1201 tuples make three inserts of 500, 500
                ' and 201.
                For indexLot As Integer = 0 To Math.Ceiling(lista_val_orig_gestion.Count / batchSize) - 1

                    'Obtenemos el lote
                    Dim valores = lista_val_orig_gestion.Skip(indexLot * batchSize).Take(batchSize)

                    Dim sqlInsertMassive = "INSERT INTO DodoM_control_materiales_MTO_gestion " & "(id_isometrico,id_material,hash_iso_material,cantidad,unidad,is_completo,is_modificado,e_crear,f_crear) " & "VALUES " & String.Join(",", valores)

                    f.ejecutar_insert(sqlInsertMassive)

                Next
            End If

            'Ejecutamos los UPDATE por lote
            Dim conexion_update As New Conexion(Nothing)
            ' EjecutarLote receives the whole UPDATE list at once, even when it is empty; its
            ' Boolean result only chooses the message and does not stop the later steps.
            If conexion_update.EjecutarLote(lista_val_orig_gestion_update) Then
                MessageBox.Show("Lote ejecutado correctamente.", "Éxito", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("No se pudieron ejecutar todas las actualizaciones.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

            'recuperamos los id_mto_gestion de los nuevos registros mediante una tabla temporal de pares
            Dim dt_pares As New DataTable
            Dim list_hash_edit_pares As New List(Of String)
            ' Each new row contributes an (id_isometrico, id_material, id_referencia) tuple for
            ' the temporary table.
            For Each hsh As Hashtable In lista_hash_ins_ref_vinculado
                Dim id_iso_par = hsh("id_isometrico")
                Dim id_mat_par = hsh("id_material")
                Dim id_ref_par = hsh("id_referencia")
                list_hash_edit_pares.Add("(" & id_iso_par & "," & id_mat_par & "," & id_ref_par & ")")
            Next

            Dim pares_ids As String = String.Join(",", list_hash_edit_pares)
            If list_hash_edit_pares.Count > 0 Then
                ' For each pair the query takes the highest id_mto_gestion with that isometric and
                ' material, the row just inserted unless a later one exists, and the isometric's
                ' highest non-deleted revision; through the inner join, a new row whose isometric
                ' has no such revision gets no movement.
                dt_pares = f.Consulta_datatable("DROP TEMPORARY TABLE IF EXISTS tmp_pairs; CREATE TEMPORARY TABLE tmp_pairs (id_isometrico INT, id_material INT, id_referencia INT); INSERT INTO tmp_pairs VALUES " & pares_ids & "; SELECT g.id_mto_gestion, g.hash_iso_material, r.id_revision, g.cantidad, t.id_isometrico, t.id_material, t.id_referencia FROM DodoM_control_materiales_MTO_gestion g JOIN tmp_pairs t ON t.id_isometrico = g.id_isometrico AND t.id_material = g.id_material AND g.id_mto_gestion = (SELECT MAX(g2.id_mto_gestion) FROM DodoM_control_materiales_MTO_gestion g2 WHERE g2.id_isometrico = t.id_isometrico AND g2.id_material = t.id_material) JOIN gstpr_wm_revision_isometrico r ON r.id_isometrico = g.id_isometrico AND r.id_revision = (SELECT MAX(r2.id_revision) FROM gstpr_wm_revision_isometrico r2 WHERE r2.id_isometrico = g.id_isometrico AND r2.f_eliminar IS NULL);")
            End If

            Dim time_hash_nuevos As String = If(DateDiff(DateInterval.Day, Now, fechacorte) > 0, "'1'", "'0'")
            Dim time_hash_not_nuevos As String = If(time_hash_nuevos = "'1'", "'0'", "'1'")

            ' dt_pares stays an empty table when there were no new rows, so this loop then adds
            ' nothing.
            For Each r In dt_pares.Rows
                lista_val_orig_gestion_vinculado_md.Add("(" & r.Item("id_mto_gestion").ToString & ",'" & r.Item("hash_iso_material").ToString & "'," & r.Item("id_revision").ToString & "," & r.Item("cantidad").ToString.Replace(",", ".") & "," & time_hash_nuevos & "," & time_hash_not_nuevos & "," & usuarioStr & ",NOW(),'" & r.Item("id_referencia").ToString & "')")
            Next

            ' ---- Insert por lotes en la tabla DodoM_control_materiales_MTO_gestion_movimientos
            If lista_val_orig_gestion_vinculado_md.Count > 0 Then
                For indexLot As Integer = 0 To Math.Ceiling(lista_val_orig_gestion_vinculado_md.Count / batchSize) - 1
                    Dim valores = lista_val_orig_gestion_vinculado_md.Skip(indexLot * batchSize).Take(batchSize)

                    Dim sqlGestionMovimientos As String = "INSERT INTO DodoM_control_materiales_MTO_gestion_movimientos (id_mto_gestion, hash_iso_material,id_revision,cantidad,is_original,is_nueva_incorporacion,e_crear,f_crear,id_referencia) VALUES " & String.Join(",", valores)

                    f.ejecutar_insert(sqlGestionMovimientos)
                Next
            End If

            'marcamos como gestionado el original del cliente en lotes de 1000
            If lista_ref_material_orig_gestionado.Count > 0 Then
                ' Ids are flagged 1000 at a time in an IN list: 2500 ids give three updates of
                ' 1000, 1000 and 500.
                For indexLot As Integer = 0 To Math.Ceiling(lista_ref_material_orig_gestionado.Count / 1000) - 1
                    Dim batchListByLot As IEnumerable(Of String) = lista_ref_material_orig_gestionado.Skip(indexLot * 1000).Take(1000)
                    Dim update_is_gestionado As String = "UPDATE DodoM_control_materiales_MTO_original_cliente SET is_gestionado='1' WHERE id_referencia IN (" & String.Join(",", batchListByLot) & ");"
                    f.ejecutar_update(update_is_gestionado)
                Next
            End If

            MsgBox("✅ Proceso completado correctamente.", MsgBoxStyle.Information)

        Catch ex As Exception
            ' Any exception stops the remaining steps and is shown; statements already executed
            ' stay applied.
            MsgBox("❌ Error al guardar MTO: " & ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub


End Class
