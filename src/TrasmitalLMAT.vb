Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Net.Mail
Imports iTextSharp.text.pdf

Public Class TrasmitalLMAT
    ''' <summary>
    ''' _asunto, _auth_id and _id_cliente are passed to each Funciones, Funciones_crear_tlp,
    ''' Formatos_Excel and GestorDocumental object the methods create. _asunto is also concatenated
    ''' into every asunto-scoped query, and _auth_id is written as e_crear on the rows this form
    ''' builds for insertion.
    ''' </summary>
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos, _permisos_cptcn As Collections.ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public id_isometrico As Integer, orden As Integer = 0
    Public todosEmpleados, todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    Private bt_seleccionados As New List(Of String)
    Dim ultimo_seleccionado As Integer
    Dim hsh_elemento As New Hashtable
    Dim ruta_previsualizar, ruta_destino_ficheros, cuenta_mail, pass As String
    ''' <summary>
    ''' id_tipo_fichero selects which attachments count as L_MAT files in the pending query. It is
    ''' also handed to GestorDocumental and consulta_id_gestordocumental to locate the storage
    ''' folder of those files.
    ''' </summary>
    Dim id_cuenta_mail_solvirel As Integer, id_tipo_fichero As Integer = 61
    Dim pg As New ProgressBar
    Dim cuenta_pg As Integer = 0
    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Builds the controls that are created at run time rather than in the designer, and places
    ''' them in the designer's group boxes and in tlp_trasmitallmat. Later handlers find these
    ''' controls by type or by the names given here, so a renamed control stops being found.
    ''' </summary>
    Private Sub TrasmitalLMAT_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tablas As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim dtg_lmat_pendiente As New DataGridView
        Dim dt_lmat_pendiente As New DataTable
        ' Pending files come from tabla_lmat_pendiente_descarga. The grid built from them gets a
        ' checkbox column, but descargar_lmat acts on the selected row and does not read the
        ' checkboxes.
        dt_lmat_pendiente = tabla_lmat_pendiente_descarga(_asunto)
        dtg_lmat_pendiente = obj_funciones.crear_datagridview_con_chekboxcolum(dt_lmat_pendiente, "dtg_ficheros", 25, 1)

        Dim bt_descargar_l_mat As New Button

        ' bt_descargar_l_mat is the name guardar_l_mat searches for when it clicks this button
        ' again to refresh the view after saving.
        bt_descargar_l_mat = obj_funciones.crear_cuadro_herramienta(Controles.Button, "bt_descargar_l_mat", "", 0, 1)
        bt_descargar_l_mat.Dock = DockStyle.Fill
        Dim img As String = "todos"
        ' The background image is looked up in the project resources by name; a name with no
        ' matching resource leaves the image empty.
        bt_descargar_l_mat.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_descargar_l_mat.BackgroundImageLayout = ImageLayout.Zoom
        bt_descargar_l_mat.TextImageRelation = TextImageRelation.ImageAboveText

        ' The click handler is attached with AddHandler because the button exists only at run
        ' time; PerformClick from guardar_l_mat goes through this same handler.
        AddHandler bt_descargar_l_mat.Click, AddressOf descargar_lmat

        Dim bt_guardar_l_mat As New Button

        bt_guardar_l_mat = obj_funciones.crear_cuadro_herramienta(Controles.Button, "bt_guardar_l_mat", "", 0, 1)
        bt_guardar_l_mat.Dock = DockStyle.Fill
        img = "checkverde"
        bt_guardar_l_mat.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_guardar_l_mat.BackgroundImageLayout = ImageLayout.Zoom
        bt_guardar_l_mat.TextImageRelation = TextImageRelation.ImageAboveText

        ' Saving writes the rows of the grid in gb_lmat_gestion, so it only has data after a
        ' download has built that grid.
        AddHandler bt_guardar_l_mat.Click, AddressOf guardar_l_mat

        Dim tlp_listado_isometricos_filtro As New TableLayoutPanel
        ' crear_tlp_isometricos also wires the isometric buttons to casar_isometrico and
        ' evento_crear_tlp_revision.
        tlp_listado_isometricos_filtro = crear_tlp_isometricos()

        Dim tlp_contadores As New TableLayoutPanel

        ' Empty counters panel, shown until a download fills gb_contadores. Its name
        ' tlp_contadores is what contadores_desde_dtg looks for when replacing it.
        tlp_contadores = obj_tablas.crear_tlp(7, 4, "tlp_contadores", 1)

        Dim lb_fila_titulos As New Label
        lb_fila_titulos = obj_funciones.crear_cuadro_herramienta(Controles.Label, "lb_fila_titulos", "Fila Títulos", 0, 1)
        ' Both boxes start at 1. descargar_lmat finds them by name and passes their values to
        ' descarga_l_mat as the title row and the first column of the sheet; a non-numeric entry
        ' is read as 0.
        Dim tb_fila_titulos As New TextBox
        tb_fila_titulos = obj_funciones.crear_cuadro_herramienta(Controles.TextBox, "tb_fila_titulos", "1", 0, 0)

        Dim lb_col_inicial As New Label
        lb_col_inicial = obj_funciones.crear_cuadro_herramienta(Controles.Label, "lb_col_inicial", "Columna inicial", 0, 1)
        Dim tb_col_inicial As New TextBox
        tb_col_inicial = obj_funciones.crear_cuadro_herramienta(Controles.TextBox, "tb_col_inicial", "1", 0, 0)


        Me.WindowState = FormWindowState.Maximized
        gb_filtro_isometricos.Controls.Add(tlp_listado_isometricos_filtro)

        gb_lmat_pendientes.Controls.Add(dtg_lmat_pendiente)
        gb_contadores.Controls.Add(tlp_contadores)

        ' Cell positions in tlp_trasmitallmat: download at column 10 and save at column 12 of row
        ' 1; the labels go in column 7 and the boxes in column 8 of rows 0 and 1.
        tlp_trasmitallmat.Controls.Add(bt_descargar_l_mat, 10, 1)
        tlp_trasmitallmat.Controls.Add(bt_guardar_l_mat, 12, 1)


        tlp_trasmitallmat.Controls.Add(lb_fila_titulos, 7, 0)
        tlp_trasmitallmat.Controls.Add(tb_fila_titulos, 8, 0)
        tlp_trasmitallmat.Controls.Add(lb_col_inicial, 7, 1)
        tlp_trasmitallmat.Controls.Add(tb_col_inicial, 8, 1)
    End Sub

    ''' <summary>
    ''' Reshapes the pending-file query into a table with the columns id_hash_file, id_upload,
    ''' nombre_file, extension and f_mail, one row per result row. When the query returns nothing,
    ''' the returned table has no columns at all. After descargar_lmat imports a file it sets
    ''' is_gestionado on the attachment. From then on the file stays listed only through the second
    ''' branch, and only while guardar_l_mat has saved none of its imported rows.
    ''' </summary>
    Function tabla_lmat_pendiente_descarga(ByVal id_asunto As Integer) As DataTable
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tablas As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim dt_lmat_pendiente_descarga, dt_lmat_historico As New DataTable
        ' Lists files of type id_tipo_fichero not yet managed (is_gestionado = 0) attached to mails
        ' whose download setup belongs to this asunto. It also lists any file all of whose client
        ' rows still have is_gestionado = 0. Example: a file with 10 rows, all at 0, qualifies
        ' through the second branch; with 3 of them at 1 it does not. The NULLs the IF returns for
        ' the others never match IN.
        dt_lmat_historico = obj_funciones.Consulta_datatable("SELECT DISTINCT h.id_hash_file, h.nombre_file, h.id_upload, m.f_mail " &
                                        "FROM DodoM_mail_uids_email_hash_files AS h " &
                                        "LEFT JOIN DodoM_mail_uids_email_descargados AS m ON m.id_list_uid = h.id_list_uid " &
                                        "LEFT JOIN DodoM_mail_configuracion_descarga AS d ON d.id_cuenta_mail_solvirel = m.id_cuenta_mail_solvirel " &
                                        "WHERE (h.id_tipo_fichero = " & id_tipo_fichero & " AND d.id_asunto = " & id_asunto & " AND h.is_gestionado = '0') " &
                                        "   OR h.id_hash_file IN ( " &
                                        "      SELECT IF(a.cuenta_0 = a.cuenta_total, a.id_hash_file, NULL) AS id_hash_file " &
                                        "       FROM ( " &
                                        "           SELECT o.id_hash_file, " &
                                        "                  COUNT(IF(o.is_gestionado = 0, 1, NULL)) AS cuenta_0, " &
                                        "                  COUNT(o.id_hash_file) AS cuenta_total " &
                                        "           FROM DodoM_control_materiales_L_MAT_original_cliente AS o " &
                                        "           GROUP BY o.id_hash_file " &
                                        "       ) AS a " &
                                        "  );")

        Dim row As DataRow
        If dt_lmat_historico.Rows.Count <> 0 Then
            dt_lmat_pendiente_descarga.Columns.Add("id_hash_file")
            dt_lmat_pendiente_descarga.Columns.Add("id_upload")
            dt_lmat_pendiente_descarga.Columns.Add("nombre_file")
            dt_lmat_pendiente_descarga.Columns.Add("extension")
            dt_lmat_pendiente_descarga.Columns.Add("f_mail")
            Dim nombre_fichero, extension, f_mail As String
            Dim id_hash_file, id_upload As Integer
            For Each row In dt_lmat_historico.Rows
                nombre_fichero = ""
                extension = ""
                f_mail = ""
                id_hash_file = -1
                id_upload = -1
                Dim linea = New DataTable
                nombre_fichero = row("nombre_file").ToString
                id_hash_file = row("id_hash_file")
                id_upload = row("id_upload")
                f_mail = row("f_mail")
                ' The extension is the text after the last dot, with the dot put back:
                ' lista.v2.xlsx gives .xlsx, and a name without any dot gives a dot followed by
                ' the whole name.
                extension = "." & nombre_fichero.Split(".")(nombre_fichero.Split(".").Count - 1)
                dt_lmat_pendiente_descarga.Rows.Add(id_hash_file, id_upload, nombre_fichero, extension, f_mail)
            Next
        End If
        Return dt_lmat_pendiente_descarga
    End Function

    ''' <summary>
    ''' Loads the single selected pending file into the management grid. If the file has no stored
    ''' rows yet, it is downloaded, parsed and stored cell by cell. Otherwise its stored cells that
    ''' are still unmanaged are regrouped into one row per sheet line. Either way the rows go
    ''' through dtg_l_mat_gestion and the counters are rebuilt.
    ''' </summary>
    Private Sub descargar_lmat(sender As Object, e As EventArgs)
        Dim obj_Formatos_excel As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim Boton_descarga As New Button
        Boton_descarga = sender

        Dim dt_campos_lmat As New DataTable
        ' Configured columns of the lmat table for this asunto, in their orden. is_unico marks the
        ' columns whose values make up hash_iso_material, and the full list decides which sheet
        ' columns reach the management grid.
        dt_campos_lmat = obj_funciones.Consulta_datatable("SELECT c.campo, c.is_unico FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='lmat' AND c.id_asunto = " & _asunto & " ORDER BY orden;")

        Dim dtg_l_mat_pendiente As New DataGridView

        ' The loop keeps the last DataGridView found in gb_lmat_pendientes. If none is found, the
        ' new empty grid has no selection and the count check below stops the process.
        For Each elemento As DataGridView In obj_funciones.ObtenerControles(Of DataGridView)(gb_lmat_pendientes)
            dtg_l_mat_pendiente = elemento
        Next

        ' Exactly one selected row is required; the loop below then reads id_hash_file and
        ' id_upload from that row by its index.
        If dtg_l_mat_pendiente.SelectedRows.Count <> 1 Then
            MsgBox("Para realizar el proceso solo tiene que haber seleccionado una L_MAT pendiente. Proceso cancelado")
            Exit Sub
        End If
        'Verifica el excel original del cliente LMAT incluido en el repositorio, si no está incluido genera un error y detiene el proceso
        Dim id_hash_file As Integer = -1
        Dim id_upload As Integer = -1
        For Each row In dtg_l_mat_pendiente.SelectedRows
            id_hash_file = dtg_l_mat_pendiente.Rows(row.index).Cells("id_hash_file").Value
            id_upload = dtg_l_mat_pendiente.Rows(row.index).Cells("id_upload").Value
        Next

        ' A False result leads to downloading, parsing and storing the file. True means its cells
        ' are already stored, and only the unmanaged ones are reloaded.
        Dim resultado_condicion As Boolean = obj_funciones.existe_fichero_l_mat_original_cliente(id_hash_file)
        Dim lis_materiales_inventario, lis_materiales_plano As New List(Of Hashtable)

        If resultado_condicion = False Then 'AQUI INTRODUCE LOS DATOS O GESTIONA LOS ERRORES POR NO HABER LMAT SOLO SI NO EXISTE

            Dim datos_insert As New Hashtable()
            Dim obj_gestor_documental As New GestorDocumental(_asunto, _auth_id, _id_cliente, id_tipo_fichero)
            Dim ruta_con_subruta_file, ruta_file As String
            Dim fila_titulos, col_inicial As Integer
            'OBTERNER LA RUTA PARA LA DESCARGA DEL FICHERO LMAT ORIGINAL
            Dim id_ruta As Integer
            ' The id_ruta entry of the Hashtable returned by consulta_id_gestordocumental picks
            ' the row of rutas whose ruta is the folder passed to descargar_documento_upload. The
            ' result of that call, ruta_file, is what gets parsed as the sheet.
            For Each row As DictionaryEntry In obj_funciones.consulta_id_gestordocumental(id_tipo_fichero)
                If row.Key = "id_gestordocumental" Then
                    Dim id_gestordocumental As Integer = row.Value
                ElseIf row.Key = "tabla_upload" Then
                    Dim nombretabla As String = row.Value
                ElseIf row.Key = "id_ruta" Then
                    id_ruta = row.Value
                End If
            Next
            ruta_con_subruta_file = obj_funciones.Consulta_string("SELECT ruta FROM rutas WHERE id_ruta = " & id_ruta, "ruta")
            ruta_file = obj_gestor_documental.descargar_documento_upload(id_upload, ruta_con_subruta_file)

            Dim tb_fila_titulos As New TextBox
            ' Both values default to 0 and stay 0 when the box is not found or its trimmed text is
            ' not numeric.
            fila_titulos = 0
            Dim tb_col_inicial As New TextBox
            col_inicial = 0
            For Each elemento As TextBox In obj_funciones.ObtenerControles(Of TextBox)(tlp_trasmitallmat)
                If elemento.Name = "tb_fila_titulos" Then
                    tb_fila_titulos = elemento
                    If IsNumeric(tb_fila_titulos.Text.Trim) Then
                        fila_titulos = Integer.Parse(tb_fila_titulos.Text.Trim)
                    End If
                ElseIf elemento.Name = "tb_col_inicial" Then
                    tb_col_inicial = elemento
                    If IsNumeric(tb_col_inicial.Text.Trim) Then
                        col_inicial = Integer.Parse(tb_col_inicial.Text.Trim)
                    End If
                End If
            Next

            Dim lista_lmat_control_inicial As New List(Of Hashtable)
            ' Each Hashtable in the result is one sheet line keyed by column title; those keys are
            ' later matched against the configured campo names.
            lista_lmat_control_inicial = obj_Formatos_excel.descarga_l_mat(ruta_file, fila_titulos, col_inicial)

            ' id_referencia numbers sheet lines across the whole table. An empty MAX, as in an
            ' empty table, starts at 1; a MAX of 57 makes the first line of this file 58, the next
            ' 59, and so on. This number ties each line's cell rows to its flat row.
            Dim id_referencia_ultimo_insert_materiales As String = obj_funciones.Consulta_string("SELECT MAX(id_referencia) as id_referencia FROM DodoM_control_materiales_L_MAT_original_cliente", "id_referencia")

            Dim id_ref As Integer = 1
            If id_referencia_ultimo_insert_materiales <> "" Then
                id_ref = Integer.Parse(id_referencia_ultimo_insert_materiales) + 1
            End If

            For Each row_orig As Hashtable In lista_lmat_control_inicial

                Dim fila As New Hashtable
                fila = row_orig
                Dim lista_campos_hash As New List(Of String)
                For Each fila_campos As DataRow In dt_campos_lmat.Rows
                    If fila_campos("is_unico") = 1 Then
                        lista_campos_hash.Add(fila_campos("campo"))
                    End If
                Next
                Dim campos_his_iso_material As String = ""

                ' Values are concatenated in the configured order of the is_unico columns, not in
                ' the Hashtable's order, so the same line always yields the same text. For
                ' example, columns A then B holding X1 and 20 give X120, whose MD5 becomes
                ' hash_iso_material. A configured column missing from the line adds nothing.
                For Each elemento_hash As String In lista_campos_hash
                    For Each item2 As DictionaryEntry In fila

                        If item2.Key = elemento_hash Then
                            campos_his_iso_material = campos_his_iso_material & item2.Value
                        End If
                    Next
                Next
                campos_his_iso_material = obj_funciones.CreateMD5string(campos_his_iso_material)
                ' One inventory row per cell of the line, every sheet column included. All of them
                ' share the line's id_referencia and hash, and these are the rows the else branch
                ' later regroups.
                For Each item As DictionaryEntry In fila
                    Dim hs_insert As New Hashtable From {
                        {"id_hash_file", id_hash_file},
                        {"id_referencia", id_ref},
                        {"titulo_columna", item.Key},
                        {"valor", item.Value},
                         {"hash_iso_material", campos_his_iso_material},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    lis_materiales_inventario.Add(hs_insert)
                Next

                Dim lista_lmat_control_materiales_campos_tabla As New List(Of String)
                For Each fila_campos As DataRow In dt_campos_lmat.Rows
                    lista_lmat_control_materiales_campos_tabla.Add(fila_campos("campo"))
                Next

                ' The flat row keeps only the configured columns plus creator, date, id_referencia
                ' and hash. It is not stored here; it is passed to dtg_l_mat_gestion for display
                ' and matching.
                Dim hs_lista_titulos_insert_control_inicial_plano As New Hashtable
                For Each item2 As DictionaryEntry In fila
                    If lista_lmat_control_materiales_campos_tabla.Contains(item2.Key) Then
                        hs_lista_titulos_insert_control_inicial_plano.Add(item2.Key, item2.Value)
                    End If
                Next
                hs_lista_titulos_insert_control_inicial_plano.Add("e_crear", _auth_id)
                hs_lista_titulos_insert_control_inicial_plano.Add("f_crear", Now)
                hs_lista_titulos_insert_control_inicial_plano.Add("id_referencia", id_ref)
                hs_lista_titulos_insert_control_inicial_plano.Add("hash_iso_material", campos_his_iso_material)
                lis_materiales_plano.Add(hs_lista_titulos_insert_control_inicial_plano)
                ' The next sheet line gets the next reference number.
                id_ref = id_ref + 1
            Next

            ' Only the cell rows are inserted. The flat rows live in memory until guardar_l_mat
            ' saves the OK ones.
            obj_funciones.insert_multiple_tabla(lis_materiales_inventario, "DodoM_control_materiales_L_MAT_original_cliente")
            ' Every file in this fixed local folder is deleted once the cells are stored.
            Dim di As New IO.DirectoryInfo("C:\Gestor_Documental\Descargas\")
            Dim aryFi As IO.FileInfo() = di.GetFiles()
            Dim fi As IO.FileInfo
            For Each fi In aryFi
                fi.Delete()
            Next fi
            ' Marking the attachment managed removes it from the first branch of the pending
            ' query.
            obj_funciones.ejecutar_update("UPDATE DodoM_mail_uids_email_hash_files SET is_gestionado = '1' WHERE id_hash_file = " & id_hash_file & ";")
        Else
            Dim dt_materiales_inventario_de_nuevo As New DataTable
            ' Stored cells of this file that are still unmanaged. Cells whose reference
            ' guardar_l_mat already saved carry is_gestionado 1 and are not read.
            dt_materiales_inventario_de_nuevo = obj_funciones.Consulta_datatable("SELECT * FROM DodoM_control_materiales_L_MAT_original_cliente WHERE  is_gestionado = '0' AND id_hash_file = " & id_hash_file)
            If dt_materiales_inventario_de_nuevo.Rows.Count = 0 Then
                ' With nothing left to reload, the management grid is cleared and the process
                ' stops before dtg_l_mat_gestion runs.
                For Each elemento2 As Control In gb_lmat_gestion.Controls
                    gb_lmat_gestion.Controls.Remove(elemento2)
                Next
                MsgBox("No hay datos para mostrar. Proceso cancelado")
                Exit Sub
            End If

            'NO TIENE MAS INFORMACION
            ' Primero creamos una lista de los campos del control inicial lmat que necesitan guardar valores (no descriptivos)
            Dim lista_hash_control_isometricos_campos_tabla As New List(Of String)

            For Each fila_campos As DataRow In dt_campos_lmat.Rows
                lista_hash_control_isometricos_campos_tabla.Add(fila_campos("campo"))
            Next

            ' The cells are regrouped by id_referencia, starting from the first row's reference
            ' and hash. Cells of one reference must arrive one after another, because a change of
            ' reference closes the group being built.
            Dim id_referencia_aux As Integer = dt_materiales_inventario_de_nuevo.Rows(0)("id_referencia")
            Dim hash_iso_material_aux As String = dt_materiales_inventario_de_nuevo.Rows(0)("hash_iso_material")

            Dim lmat_hash_insert_manual As New Hashtable

            ' For the same reference, the cell is added when its titulo_columna is a configured
            ' column, and the final row of the table closes the group. For a new reference, the
            ' current group is closed with creator, date, reference and hash and added, and a new
            ' group starts with this cell. With references 5,5,6,6, the third cell closes group 5
            ' and the fourth, being the last, closes group 6, giving two flat rows.
            For Each fila_nuevo_lmat As DataRow In dt_materiales_inventario_de_nuevo.Rows
                If id_referencia_aux = fila_nuevo_lmat("id_referencia") Then
                    Dim titulo_nuevo_lmat As String = fila_nuevo_lmat("titulo_columna")
                    ' A NULL valor becomes an empty string, so the flat row holds only text.
                    Dim valor_nuevo_lmat As String = IIf(IsDBNull(fila_nuevo_lmat("valor")), "", fila_nuevo_lmat("valor"))
                    If lista_hash_control_isometricos_campos_tabla.Contains(titulo_nuevo_lmat) Then
                        lmat_hash_insert_manual.Add(titulo_nuevo_lmat, valor_nuevo_lmat)
                    End If
                    If dt_materiales_inventario_de_nuevo.Rows.IndexOf(fila_nuevo_lmat) = dt_materiales_inventario_de_nuevo.Rows.Count - 1 Then

                        lmat_hash_insert_manual.Add("e_crear", _auth_id)
                        lmat_hash_insert_manual.Add("f_crear", Now)
                        lmat_hash_insert_manual.Add("id_referencia", id_referencia_aux)
                        lmat_hash_insert_manual.Add("hash_iso_material", hash_iso_material_aux)
                        Dim lmat_hash_insert_manual_final As New Hashtable
                        ' A clone is stored because lmat_hash_insert_manual is cleared and reused
                        ' for the next group; adding it directly would empty the stored row as
                        ' well.
                        lmat_hash_insert_manual_final = CType(lmat_hash_insert_manual.Clone, Hashtable)

                        lis_materiales_plano.Add(lmat_hash_insert_manual_final)
                        lmat_hash_insert_manual.Clear()
                    End If
                Else
                    lmat_hash_insert_manual.Add("e_crear", _auth_id)
                    lmat_hash_insert_manual.Add("f_crear", Now)
                    lmat_hash_insert_manual.Add("id_referencia", id_referencia_aux)
                    lmat_hash_insert_manual.Add("hash_iso_material", hash_iso_material_aux)
                    Dim lmat_hash_insert_manual_final As New Hashtable
                    lmat_hash_insert_manual_final = CType(lmat_hash_insert_manual.Clone, Hashtable)

                    lis_materiales_plano.Add(lmat_hash_insert_manual_final)
                    lmat_hash_insert_manual.Clear()

                    id_referencia_aux = fila_nuevo_lmat("id_referencia")
                    hash_iso_material_aux = fila_nuevo_lmat("hash_iso_material")
                    Dim titulo_nuevo_lmat As String = fila_nuevo_lmat("titulo_columna")
                    Dim valor_nuevo_lmat As String = IIf(IsDBNull(fila_nuevo_lmat("valor")), "", fila_nuevo_lmat("valor"))
                    If lista_hash_control_isometricos_campos_tabla.Contains(titulo_nuevo_lmat) Then
                        lmat_hash_insert_manual.Add(titulo_nuevo_lmat, valor_nuevo_lmat)
                    End If
                End If
            Next
        End If

        ' Necesitamos tratar los datos del plano y los de inventario para obtener el cod correcto del material y añadirlo al hash a mostrar en el dtg_l_mat_pendiente

        For Each elemento As Control In gb_lmat_gestion.Controls
            gb_lmat_gestion.Controls.Remove(elemento)
        Next

        For Each elemento_contador As Control In gb_contadores.Controls
            gb_contadores.Controls.Remove(elemento_contador)
        Next

        ' The management grid is rebuilt from the flat rows by dtg_l_mat_gestion and placed in
        ' gb_lmat_gestion. The matching, counting and saving methods take the first DataGridView
        ' they find there.
        Dim dtg_gestion_lmat As New DataGridView
        dtg_gestion_lmat = dtg_l_mat_gestion(lis_materiales_plano)
        gb_lmat_gestion.Controls.Add(dtg_gestion_lmat)

        Dim tlp_totales As New TableLayoutPanel
        ' With -1 and an empty line there is no selection, so only total rows and distinct
        ' isometrics are shown.
        tlp_totales = crear_tlp_contadores(-1, "")
        gb_contadores.Controls.Add(tlp_totales)


    End Sub

    ''' <summary>
    ''' Turns flat sheet rows into the management grid in stages over lists of Hashtables. First,
    ''' rows are matched by hash_iso_material to existing management rows of this asunto and take
    ''' their ids. Next, rows still at OK 0 get id_material from the catalogue through the
    ''' configured material-code column. Then every row is matched by its configured isometric-code
    ''' column to an isometric of the asunto, for id_isometrico and the latest id_ult_rev. OK is
    ''' recomputed after each step from id_material, id_isometrico and id_ult_rev.
    ''' </summary>
    Function dtg_l_mat_gestion(ByVal lista_tabla_l_mat_gestion As List(Of Hashtable)) As DataGridView
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim dgv_l_mat_gestion As New DataGridView
        Dim lista_tabla_lmat_gestion As New List(Of Hashtable)
        Dim dt_tabla_lmat_gestion As New DataTable
        ' Existing management rows of the asunto's non-deleted isometrics, each joined to the
        ' isometric's highest non-deleted id_revision, which is returned as id_ult_rev.
        dt_tabla_lmat_gestion = obj_funciones.Consulta_datatable("SELECT DISTINCT m.id_lmat_gestion, m.id_isometrico, m.id_material, m.id_lista_material, m.hash_iso_material, r.id_revision AS id_ult_rev, r.revision, cod_isometrico FROM DodoM_control_materiales_L_MAT_gestion AS m " &
                                                                 "LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = m.id_isometrico " &
                                                                 "LEFT JOIN gstpr_wm_revision_isometrico AS r ON r.id_isometrico = m.id_isometrico AND r.id_revision IN (SELECT MAX(id_revision) AS id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL GROUP BY id_isometrico) " &
                                                                 "WHERE m.f_eliminar IS NULL " &
                                                                 "AND m.id_isometrico IN (SELECT i.id_isometrico FROM gstpr_wm_isometricos AS i WHERE i.f_eliminar IS NULL AND i.id_asunto = " & _asunto & ");")
        Dim lista_tabla_lmat_PARCIAL_gestion As New List(Of Hashtable)
        If dt_tabla_lmat_gestion.Rows.Count > 0 Then
            For Each fila As DataRow In dt_tabla_lmat_gestion.Rows
                Dim fila_lmat As New Hashtable
                fila_lmat.Add("id_lmat_gestion", fila("id_lmat_gestion"))
                fila_lmat.Add("id_material", fila("id_material"))
                fila_lmat.Add("id_isometrico", fila("id_isometrico"))
                fila_lmat.Add("id_lista_material", fila("id_lista_material"))
                fila_lmat.Add("hash_iso_material", fila("hash_iso_material"))
                fila_lmat.Add("id_ult_rev", fila("id_ult_rev"))
                fila_lmat.Add("revision", fila("revision"))
                fila_lmat.Add("cod_isometrico", fila("cod_isometrico"))
                Dim fila_lmat_Hashtable = fila_lmat
                lista_tabla_lmat_gestion.Add(fila_lmat_Hashtable)
            Next
        End If
        'hasta aquí compatible
        Dim lista_tabla_lmat_PARCIAL_gestion_auxiliar As New List(Of Hashtable)
        ' These are the keys copied from a matching management row; id_lista_material and
        ' hash_iso_material are read into the rows but are not among them.
        Dim clave_primaria_auxiliar As New List(Of String) From {"id_lmat_gestion", "id_material", "id_isometrico", "id_ult_rev", "revision", "cod_isometrico"}
        ' Action 1 returns every flat row. A hash match adds the listed keys and OK 1; no match
        ' adds the missing keys as empty strings and OK 0.
        lista_tabla_lmat_PARCIAL_gestion = añadir_key_a_list_of_Hashtable(1, lista_tabla_l_mat_gestion, lista_tabla_lmat_gestion, "hash_iso_material", clave_primaria_auxiliar)
        ' Action 2 returns only the flat rows with no hash match, as they were before the keys
        ' were added.
        lista_tabla_lmat_PARCIAL_gestion_auxiliar = añadir_key_a_list_of_Hashtable(2, lista_tabla_l_mat_gestion, lista_tabla_lmat_gestion, "hash_iso_material", clave_primaria_auxiliar)

        'barremos la lista de gestion para ver los que faltan por el hash
        Dim lista_tabla_lmat_PARCIAL_material As New List(Of Hashtable)
        Dim dt_lista_tabla_tabla_lmat_PARCIAL_material As New DataTable
        ' The whole material catalogue as id_material, cod_material_cliente and descripcion; the
        ' query applies no asunto or client filter.
        dt_lista_tabla_tabla_lmat_PARCIAL_material = obj_funciones.Consulta_datatable("SELECT m.id_material as id, m.cod_material_cliente, m.descripcion as cod FROM gstpr_prod_list_material_cliente as m")
        If dt_lista_tabla_tabla_lmat_PARCIAL_material.Rows.Count > 0 Then
            For Each fila As DataRow In dt_lista_tabla_tabla_lmat_PARCIAL_material.Rows
                Dim fila_materiales As New Hashtable
                fila_materiales.Add("id_material", fila("id"))
                fila_materiales.Add("cod_material_cliente", fila("cod_material_cliente"))
                fila_materiales.Add("descripcion", fila("cod"))
                Dim fila_materiales_Hashtable = fila_materiales
                lista_tabla_lmat_PARCIAL_material.Add(fila_materiales_Hashtable)
            Next
        End If
        ' Name of the sheet column flagged as the client material code; its value is looked up in
        ' the catalogue's cod_material_cliente.
        Dim campo_codigo_material As String = obj_funciones.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='lmat' AND c.is_codigo_material = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")
        ' Only rows whose OK is 0 are looked up. A row whose material-code value equals a
        ' catalogue cod_material_cliente takes that id_material and OK 1; for example, a value of
        ' ABC and a catalogue entry ABC with id 17 gives id_material 17.
        lista_tabla_lmat_PARCIAL_gestion = añadir_valor_a_key_de_list_of_Hashtable_filtrado(1, lista_tabla_lmat_PARCIAL_gestion, lista_tabla_lmat_PARCIAL_material, "id_material", "OK", campo_codigo_material, "cod_material_cliente")
        lista_tabla_lmat_PARCIAL_gestion_auxiliar = añadir_valor_a_key_de_list_of_Hashtable_filtrado(2, lista_tabla_lmat_PARCIAL_gestion, lista_tabla_lmat_PARCIAL_material, "id_material", "OK", campo_codigo_material, "cod_material_cliente")
        ' CAMPOS PRIMARIOS PARA DECLARAR SI O SI LA REFERENCIA COMO OK
        lista_tabla_lmat_PARCIAL_gestion = comprobar_ok_list_of_Hashtable(lista_tabla_lmat_PARCIAL_gestion, "OK", {"id_material", "id_isometrico", "id_ult_rev"}.ToList)
        'casar revision con isometrico
        Dim dt_lista_tabla_lmat_isos_revs As New DataTable
        Dim lista_tabla_lmat_iso_rev As New List(Of Hashtable)
        ' Isometrics of the asunto with their latest non-deleted revision and their line, used for
        ' matching by isometric code.
        dt_lista_tabla_lmat_isos_revs = obj_funciones.Consulta_datatable("SELECT l.linea, i.id_isometrico AS id, i.cod_isometrico AS cod, r.id_revision AS id_ult_rev, r.revision FROM gstpr_wm_isometricos AS i " &
                                                                             "LEFT JOIN gstpr_wm_revision_isometrico AS r ON r.id_isometrico = i.id_isometrico " &
                                                                             "AND r.id_revision IN (SELECT MAX(id_revision) AS id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL GROUP BY id_isometrico) " &
                                                                             "LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales AS c ON c.id_isometrico = i.id_isometrico " &
                                                                             "LEFT JOIN gstpr_iso_linea AS l ON l.id_linea = c.linea " &
                                                                             "WHERE i.id_asunto = " & _asunto & " AND i.f_eliminar IS NULL")
        If dt_lista_tabla_lmat_isos_revs.Rows.Count > 0 Then
            For Each fila As DataRow In dt_lista_tabla_lmat_isos_revs.Rows
                Dim fila_lmat_iso_rev As New Hashtable
                fila_lmat_iso_rev.Add("linea", fila("linea"))
                fila_lmat_iso_rev.Add("id_isometrico", fila("id"))
                fila_lmat_iso_rev.Add("cod_isometrico", fila("cod"))
                fila_lmat_iso_rev.Add("id_ult_rev", fila("id_ult_rev"))
                fila_lmat_iso_rev.Add("revision", fila("revision"))
                Dim fila_lmat_iso_rev_Hashtable = fila_lmat_iso_rev
                lista_tabla_lmat_iso_rev.Add(fila_lmat_iso_rev_Hashtable)
            Next
        End If
        'definimos los campos para el match y los sacamos del control
        Dim campo_match_revision As New List(Of String)
        ' Fields copied from the matching isometric onto the row.
        campo_match_revision.Add("id_isometrico")
        campo_match_revision.Add("id_ult_rev")
        ' Sheet column holding the isometric code, compared below with cod_isometrico.
        Dim campo_cod_isometrico As String = obj_funciones.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='lmat' AND c.is_cod_isometrico = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")
        Dim campo_revision As String = obj_funciones.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='lmat' AND c.is_revision_isometrico = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")
        'Llamamos a la función del match valores por código de uno a dos listados con su hash y la lista con los campos a traerse
        lista_tabla_lmat_PARCIAL_gestion = casar_por_match_dos_list_of_Hashtable(lista_tabla_lmat_PARCIAL_gestion, lista_tabla_lmat_iso_rev, campo_match_revision, campo_cod_isometrico, "cod_isometrico")
        'sea cual sea el resultado, llamamos a la función que nos determina si el dato está completo (todo OK) ó por el contrario tenemos campos que nos faltan (con lo que le indicamos en la función, estaría incompleto)
        lista_tabla_lmat_PARCIAL_gestion = comprobar_ok_list_of_Hashtable(lista_tabla_lmat_PARCIAL_gestion, "OK", {"id_material", "id_isometrico", "id_ult_rev"}.ToList)


        Dim dt_tabla_final_lmat_gestion As New DataTable
        ' When no row is left after matching, the user is told and the function returns Nothing.
        If lista_tabla_lmat_PARCIAL_gestion.Count = 0 Then
            MsgBox("No hay datos que mostrar. Proceso cancelado")
            Exit Function
        End If

        ' Columns come from the keys of the first row. Every other row must use only those keys,
        ' since setting a column the DataTable lacks throws.
        Dim item = lista_tabla_lmat_PARCIAL_gestion.Item(0)
        For Each val As Object In item.Keys
            dt_tabla_final_lmat_gestion.Columns.Add(val)
        Next

        For Each fila_hash In lista_tabla_lmat_PARCIAL_gestion

            Dim nueva_fila As DataRow = dt_tabla_final_lmat_gestion.NewRow()
            For Each clave In fila_hash.Keys
                nueva_fila(clave) = fila_hash(clave)
            Next
            dt_tabla_final_lmat_gestion.Rows.Add(nueva_fila)
        Next
        dgv_l_mat_gestion = obj_funciones.crear_datagridview(dt_tabla_final_lmat_gestion, "dtg_lmat_ampliado", 26, 1)

        Return dgv_l_mat_gestion
    End Function
    ''' <summary>
    ''' Joins two lists of Hashtables on campo_casar. Each principal row is cloned. The first
    ''' secondary row with an equal campo_casar adds the lista_key entries it holds and OK 1; with
    ''' no match, each missing lista_key entry is added as an empty string, with OK 0. Hashtable.Add
    ''' throws if a copied key already exists in the principal row. accion 1 returns all the
    ''' enriched rows, 2 the unmatched original rows, and any other value Nothing.
    ''' </summary>
    Function añadir_key_a_list_of_Hashtable(ByVal accion As Integer, ByVal list_principal As List(Of Hashtable), ByVal list_secundario As List(Of Hashtable), ByVal campo_casar As String, ByVal lista_key As List(Of String)) As List(Of Hashtable)
        Dim result_with_new_ok As New List(Of Hashtable)
        Dim result_with_new_out As New List(Of Hashtable)

        For Each item As Hashtable In list_principal
            Dim comprobador As Integer = 0
            Dim hsh_result As New Hashtable
            hsh_result = CType(item.Clone, Hashtable)
            For Each sec_item As Hashtable In list_secundario
                If sec_item.Item(campo_casar) = item.Item(campo_casar) Then
                    For Each item2 As DictionaryEntry In sec_item
                        If lista_key.Contains(item2.Key) Then
                            hsh_result.Add(item2.Key, item2.Value)

                        End If
                    Next
                    hsh_result.Add("OK", "1")
                    result_with_new_ok.Add(hsh_result)
                    comprobador = 1
                    Exit For
                End If
            Next
            If comprobador = 0 Then
                result_with_new_out.Add(item)
                For Each keys In lista_key
                    If hsh_result.ContainsKey(keys) = False Then
                        hsh_result.Add(keys, "")
                    End If
                Next
                hsh_result("OK") = "0"
                result_with_new_ok.Add(hsh_result)

            End If
        Next
        If accion = 1 Then
            Return result_with_new_ok
        ElseIf accion = 2 Then
            Return result_with_new_out
        End If

    End Function
    ''' <summary>
    ''' Fills campo_valor from list_secundario for rows whose campo_filtro is "0". The first
    ''' secondary row whose key_comparar_secund equals the row's key_comparar_princ supplies the
    ''' value and sets the key named OK to "1", whatever campo_filtro names. Rows not looked up, or
    ''' looked up without a match, are kept as they are. accion 1 returns all rows; 2 returns only
    ''' the looked-up rows that found no match.
    ''' </summary>
    Function añadir_valor_a_key_de_list_of_Hashtable_filtrado(ByVal accion As Integer, ByVal list_principal As List(Of Hashtable), ByVal list_secundario As List(Of Hashtable), ByVal campo_valor As String, ByVal campo_filtro As String, ByVal key_comparar_princ As String, ByVal key_comparar_secund As String) As List(Of Hashtable)
        Dim result_with_new_ok As New List(Of Hashtable)
        Dim result_with_new_out As New List(Of Hashtable)

        For Each item As Hashtable In list_principal
            Dim comprobador As Integer = 0
            Dim hsh_result As New Hashtable
            hsh_result = CType(item.Clone, Hashtable)
            If hsh_result(campo_filtro) = "0" Then
                For Each sec_item As Hashtable In list_secundario
                    If sec_item.Item(key_comparar_secund) = hsh_result.Item(key_comparar_princ) Then

                        hsh_result.Item(campo_valor) = sec_item(campo_valor)
                        hsh_result.Item("OK") = "1"
                        comprobador = 1
                        result_with_new_ok.Add(hsh_result)
                        Exit For
                    End If
                Next
                If comprobador = 0 Then
                    result_with_new_out.Add(hsh_result)
                    result_with_new_ok.Add(hsh_result)
                End If
            Else
                result_with_new_ok.Add(hsh_result)
            End If
        Next
        If accion = 1 Then
            Return result_with_new_ok
        ElseIf accion = 2 Then
            Return result_with_new_out
        End If

    End Function
    ''' <summary>
    ''' Copies each campos_valor entry from the first secondary row whose key_comparar_secund is not
    ''' an empty string and equals the principal row's key_comparar_princ. Principal rows are cloned
    ''' and only matched ones are returned, so the result can be shorter than list_principal.
    ''' </summary>
    Function casar_por_match_dos_list_of_Hashtable(ByVal list_principal As List(Of Hashtable), ByVal list_secundario As List(Of Hashtable), ByVal campos_valor As List(Of String), ByVal key_comparar_princ As String, ByVal key_comparar_secund As String) As List(Of Hashtable)
        Dim result_with_new_ok As New List(Of Hashtable)

        For Each item As Hashtable In list_principal
            Dim hsh_result As New Hashtable
            hsh_result = CType(item.Clone, Hashtable)
            For Each sec_item As Hashtable In list_secundario

                If Not sec_item.Item(key_comparar_secund) = "" Then

                    If hsh_result.Item(key_comparar_princ) = sec_item.Item(key_comparar_secund) Then

                        For Each campo_valor As String In campos_valor
                            If Not IsDBNull(sec_item.Item(key_comparar_secund)) Then
                                hsh_result.Item(campo_valor) = sec_item(campo_valor)
                            End If
                        Next
                        result_with_new_ok.Add(hsh_result)
                        Exit For
                    End If
                End If
            Next
        Next
        Return result_with_new_ok
    End Function
    ''' <summary>
    ''' Sets campo_ok on a clone of each row. It becomes "1" unless a listed key present in the row
    ''' holds DBNull, "0" or an empty string; listed keys absent from the row are not checked.
    ''' Example: id_material 17, id_isometrico empty and id_ult_rev 3 gives "0".
    ''' </summary>
    Function comprobar_ok_list_of_Hashtable(ByVal list_principal As List(Of Hashtable), ByVal campo_ok As String, ByVal lista_campos_comprobar As List(Of String)) As List(Of Hashtable)
        Dim result_with_new_ok As New List(Of Hashtable)

        For Each item As Hashtable In list_principal
            Dim hsh_result As New Hashtable
            hsh_result = CType(item.Clone, Hashtable)

            Dim isitem As Boolean = True

            For Each item2 As DictionaryEntry In hsh_result
                If lista_campos_comprobar.Contains(item2.Key) Then

                    If IsDBNull(item2.Value) Or item2.Value.ToString = "0" Or item2.Value.ToString = "" Then
                        isitem = False
                    End If
                End If
            Next
            If isitem Then
                hsh_result(campo_ok) = "1"
            Else
                hsh_result(campo_ok) = "0"
            End If

            result_with_new_ok.Add(hsh_result)
        Next
        Return result_with_new_ok
    End Function
    ''' <summary>
    ''' Sets campo_ok to "1" when every listed field equals the first listed field and campo_ok is not
    ''' already "0" (an incomplete row), "0" otherwise. "#" marks that no value has been taken yet.
    ''' </summary>
    Function comprobar_misma_revision_list_of_Hashtable(ByVal list_principal As List(Of Hashtable), ByVal campo_ok As String, ByVal lista_campos_comprobar As List(Of String)) As List(Of Hashtable)
        Dim result_with_new_ok As New List(Of Hashtable)

        For Each item As Hashtable In list_principal
            Dim hsh_result As New Hashtable
            hsh_result = CType(item.Clone, Hashtable)

            ' A row already marked "0" stays "0"; only a row not marked "0" can end as "1".
            Dim isitem As Boolean = hsh_result(campo_ok) <> "0"

            Dim val_compara As String = "#"

            For Each val_campocompar As String In lista_campos_comprobar
                If val_compara <> "#" Then
                    ' After a mismatch, the compared value moves to the new field, so later fields
                    ' are compared with it.
                    If Not hsh_result.Item(val_campocompar) = val_compara Then
                        isitem = False
                        val_compara = hsh_result.Item(val_campocompar)
                    End If
                Else
                    val_compara = hsh_result.Item(val_campocompar)
                End If
            Next

            If isitem Then
                hsh_result(campo_ok) = "1"
            Else
                hsh_result(campo_ok) = "0"
            End If

            result_with_new_ok.Add(hsh_result)
        Next
        Return result_with_new_ok
    End Function
    ''' <summary>
    ''' Fills campo_valor from list_secundario only for rows where it is an empty string; the first
    ''' secondary row whose key_comparar_secund equals the row's key_comparar_princ supplies it.
    ''' Rows that already had a value are returned unchanged. Rows with an empty value and no match
    ''' are left out of the returned list.
    ''' </summary>
    Function añadir_valor_a_key_de_list_of_Hashtable(ByVal list_principal As List(Of Hashtable), ByVal list_secundario As List(Of Hashtable), ByVal campo_valor As String, ByVal key_comparar_princ As String, ByVal key_comparar_secund As String) As List(Of Hashtable)
        Dim result_with_new_ok As New List(Of Hashtable)
        Dim result_with_new_out As New List(Of Hashtable)

        For Each item As Hashtable In list_principal
            Dim comprobador As Integer = 0
            Dim hsh_result As New Hashtable
            hsh_result = CType(item.Clone, Hashtable)
            If hsh_result.Item(campo_valor) = "" Then
                For Each sec_item As Hashtable In list_secundario
                    If sec_item.Item(key_comparar_secund) = hsh_result.Item(key_comparar_princ) Then

                        hsh_result.Item(campo_valor) = sec_item.Item(campo_valor)
                        comprobador = 1
                        result_with_new_ok.Add(hsh_result)
                        Exit For
                    End If
                Next
                If comprobador = 0 Then
                    result_with_new_out.Add(hsh_result)
                End If
            Else
                result_with_new_ok.Add(hsh_result)
            End If
        Next
        Return result_with_new_ok
    End Function
    ''' <summary>
    ''' When a checkbox cell is clicked, collects the indexes of the columns whose header text
    ''' contains new. If the clicked column is one of them, it flips that cell's value between True
    ''' and False; the other new columns of the row are not changed.
    ''' </summary>
    Private Sub activar_checkbox_trasmital(ByVal sender As System.Windows.Forms.DataGridView, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs)

        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim elemento_dtg As New DataGridView
        elemento_dtg = sender
        Dim ColumnasCheckbox As New List(Of String)
        If TypeOf (elemento_dtg(e.ColumnIndex, e.RowIndex)) Is DataGridViewCheckBoxCell Then ' Es de tipo Checkbox
            For Each columna As DataGridViewColumn In elemento_dtg.Columns
                If columna.HeaderText.Contains("new") Then
                    ColumnasCheckbox.Add(columna.Index)
                End If
            Next
            Dim columnaSeleccionada = e.ColumnIndex
            Dim celdillaSeleccionada = CType(elemento_dtg(e.ColumnIndex, e.RowIndex), DataGridViewCheckBoxCell)
            ' The value is read as text, so any value other than True flips to True.
            Dim valueCellActual As String = celdillaSeleccionada.Value
            If valueCellActual = "True" Then
                valueCellActual = "False"
            Else
                valueCellActual = "True"
            End If
            If ColumnasCheckbox.Contains(columnaSeleccionada) Then
                For Each celda As String In ColumnasCheckbox
                    celdillaSeleccionada = CType(elemento_dtg(Integer.Parse(celda), e.RowIndex), DataGridViewCheckBoxCell)
                    If celda = columnaSeleccionada Then
                        celdillaSeleccionada.Value = valueCellActual
                    End If
                Next
            End If

        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the isometric filter panel for gb_filtro_isometricos from the asunto's non-deleted
    ''' isometrics. Buttons inside the panels tagged MAS get two click handlers. Since handlers run
    ''' in the order they were added, casar_isometrico updates the grid before
    ''' evento_crear_tlp_revision rebuilds the revisions and counters.
    ''' </summary>
    Public Function crear_tlp_isometricos() As TableLayoutPanel
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_isometricos As New TableLayoutPanel
        ' Only the first TableLayoutPanel found is examined before the loop exits.
        For Each control As Control In obj_funciones.ObtenerControles(Of TableLayoutPanel)(gb_filtro_isometricos)
            If control.Name = "tlp_isometricos" Then
                tlp_isometricos = control
            End If
            gb_filtro_isometricos.Controls.Remove(tlp_isometricos)
            Exit For
        Next

        Dim parm_sql_titulos As String = ""
        Dim parm_sql_botones As String = ""
        ' Titles and buttons use the same query text, which returns the columns id and cod.
        parm_sql_titulos = "SELECT id_isometrico as id, cod_isometrico as cod FROM gstpr_wm_isometricos 
    WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " HAVING cod LIKE '%XXX%';"
        parm_sql_botones = "SELECT id_isometrico as id, cod_isometrico as cod FROM gstpr_wm_isometricos 
    WHERE f_eliminar IS NULL AND id_asunto = " & _asunto & " HAVING cod LIKE '%XXX%';"
        Dim tlp_isometricos_retorno As New TableLayoutPanel
        tlp_isometricos_retorno = obj_tlp.generar_tlp_completo_sin_acciones("3,4", 35, 11, 1, parm_sql_titulos, 1, "tlp_isometricos", 30, 16, parm_sql_botones)

        Dim tlp_boton As New TableLayoutPanel
        For Each boton_modif As Control In obj_funciones.ObtenerControles(Of TableLayoutPanel)(tlp_isometricos_retorno)
            If boton_modif.Tag = "MAS" Then
                'BUSCAR control boton de desplegar
                tlp_boton = boton_modif
                For Each btn_delegar As Control In obj_funciones.ObtenerControles(Of Button)(tlp_boton)
                    Dim bt_multiple As New Button
                    bt_multiple = btn_delegar
                    AddHandler bt_multiple.Click, AddressOf casar_isometrico
                    AddHandler bt_multiple.Click, AddressOf evento_crear_tlp_revision
                Next
            End If
        Next
        Return tlp_isometricos_retorno
    End Function

    ''' <summary>
    ''' Shows the revisions and counters for the isometric chosen in the clicked button's group box.
    ''' The chosen one is the button with Tag 1 inside the panel tagged BTT, and id_dato turns its
    ''' text into id_iso, which stays -1 when no button has that tag. Existing panels in
    ''' gb_revisiones and gb_contadores are removed, and new ones for id_iso are added.
    ''' </summary>
    Private Sub evento_crear_tlp_revision(sender As Object, e As EventArgs)
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim boton_seleccionado As New Button
        boton_seleccionado = sender
        Dim gb_padre_seleccionado As New GroupBox
        gb_padre_seleccionado = obj_funciones.gb_padre(boton_seleccionado)
        Dim tlp_botones As New TableLayoutPanel
        For Each control_buscado In obj_funciones.ObtenerControles(Of TableLayoutPanel)(gb_padre_seleccionado)
            If control_buscado.Tag = "BTT" Then
                tlp_botones = control_buscado
                Exit For
            End If
        Next
        Dim bt_iso_selecc As New Button
        Dim id_iso As Integer = -1
        For Each btn_buscado In obj_funciones.ObtenerControles(Of Button)(tlp_botones)
            If btn_buscado.Tag = 1 Then
                bt_iso_selecc = btn_buscado
                id_iso = obj_funciones.id_dato(bt_iso_selecc.Text)
                Exit For
            End If
        Next
        Dim form_lmat As New Form
        form_lmat = boton_seleccionado.FindForm()
        Dim layout_boton As New GroupBox
        ' The group boxes are looked up by name through the button's form.
        For Each control_buscado In obj_funciones.ObtenerControles(Of GroupBox)(form_lmat)
            If control_buscado.Name = "gb_revisiones" Then
                layout_boton = control_buscado
                For Each control_tlp In obj_funciones.ObtenerControles(Of TableLayoutPanel)(layout_boton)
                    layout_boton.Controls.Remove(control_tlp)
                Next
            End If
        Next

        Dim layout_boton_contadores As New GroupBox
        For Each control_buscado In obj_funciones.ObtenerControles(Of GroupBox)(form_lmat)
            If control_buscado.Name = "gb_contadores" Then
                layout_boton_contadores = control_buscado
                For Each control_tlp_cont In obj_funciones.ObtenerControles(Of TableLayoutPanel)(layout_boton_contadores)
                    layout_boton_contadores.Controls.Remove(control_tlp_cont)
                Next
            End If
        Next

        Dim tlp_revis_x_iso As New TableLayoutPanel
        tlp_revis_x_iso = crear_tlp_revisiones(id_iso)

        Dim tlp_contadores As New TableLayoutPanel
        tlp_contadores = crear_tlp_contadores(id_iso, "")

        'añadimos
        layout_boton.Controls.Add(tlp_revis_x_iso)
        layout_boton_contadores.Controls.Add(tlp_contadores)
    End Sub

    ''' <summary>
    ''' Replaces the counters with ones for the Line value of the clicked grid row, so the grid must
    ''' have a Line column. Only the first TableLayoutPanel in gb_contadores is considered for
    ''' removal.
    ''' </summary>
    Private Sub contadores_desde_dtg(sender As DataGridView, e As DataGridViewCellEventArgs)
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim dtg_seleccionado As New DataGridView

        Dim line As String = sender.Rows(e.RowIndex).Cells("Line").Value

        Dim tlp_contadores As New TableLayoutPanel
        For Each control As Control In obj_funciones.ObtenerControles(Of TableLayoutPanel)(gb_contadores)
            If control.Name = "tlp_contadores" Then
                tlp_contadores = control
            End If
            gb_contadores.Controls.Remove(tlp_contadores)
            Exit For
        Next

        tlp_contadores = crear_tlp_contadores(-1, line)

        gb_contadores.Controls.Add(tlp_contadores)
    End Sub

    ''' <summary>
    ''' Counts the rows of the first grid in gb_lmat_gestion, grouped by id_isometrico, or by Line
    ''' when line_ is given, which takes precedence over the id. The panel always shows total rows
    ''' and the number of distinct group values. For a given id or line it also shows that value's
    ''' row count, or -1 when the value does not occur. Example: ids 4, 4 and 9 with id 4 give 3
    ''' rows, 2 isometrics and 2 selected.
    ''' </summary>
    Function crear_tlp_contadores(ByVal id_isometrico As Integer, ByVal line_ As String) As TableLayoutPanel
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tablas As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)

        Dim columna_busqueda As String = "id_isometrico"
        ' The id is turned into text so it compares with the grid values, which are read as text.
        Dim valor_busqueda As String = id_isometrico
        If line_ <> "" Then
            columna_busqueda = "Line"
            valor_busqueda = line_
        End If

        'Seleccionamos el datagrid para utilizar con los contadores
        Dim dtg_seleccionado As New DataGridView
        For Each rec As Control In obj_funciones.ObtenerControles(Of DataGridView)(gb_lmat_gestion)
            dtg_seleccionado = rec
            Exit For
        Next
        Dim dt_dtg_to_contadores As New DataTable
        ' The grid is copied into a DataTable. The column named by columna_busqueda must exist
        ' there, or reading it throws.
        dt_dtg_to_contadores = obj_funciones.crear_datatable_desde_datagridview(dtg_seleccionado)
        Dim total_registros As Integer = -1
        Dim total_isos As Integer = -1
        Dim total_registros_iso As Integer = -1

        total_registros = dt_dtg_to_contadores.Rows.Count

        Dim Hs_distinct_iso_plano As New HashSet(Of String)
        Dim Dic_distinct_repetidos As New Dictionary(Of String, Integer)

        For Each fila As DataRow In dt_dtg_to_contadores.Rows
            ' Rows with an empty value form one group of their own and count as one more distinct
            ' value.
            Hs_distinct_iso_plano.Add(fila(columna_busqueda).ToString)

            Dim buscarvalor As String = fila(columna_busqueda).ToString

            If Dic_distinct_repetidos.ContainsKey(buscarvalor) Then
                Dic_distinct_repetidos(buscarvalor) += 1
            Else
                Dic_distinct_repetidos.Add(buscarvalor, 1)
            End If

        Next

        total_isos = Hs_distinct_iso_plano.Count

        Dim tlp_cantidades As New TableLayoutPanel
        tlp_cantidades = obj_tablas.crear_tlp(7, 4, "tlp_contadores", 1)

        Dim lb_total_registros As New Label
        lb_total_registros = obj_funciones.crear_cuadro_herramienta(Controles.Label, "lb_total_registros", "Total Registros", 0, 1)
        Dim tb_total_registros As New TextBox
        tb_total_registros = obj_funciones.crear_cuadro_herramienta(Controles.TextBox, "tb_total_registros", total_registros, 0, 0)
        Dim lb_total_isos As New Label
        lb_total_isos = obj_funciones.crear_cuadro_herramienta(Controles.Label, "lb_total_isos", "Total Isométricos", 0, 1)
        Dim tb_total_isos As New TextBox
        tb_total_isos = obj_funciones.crear_cuadro_herramienta(Controles.TextBox, "tb_total_isos", total_isos, 0, 0)

        tlp_cantidades.Controls.Add(lb_total_registros, 0, 0)
        tlp_cantidades.Controls.Add(tb_total_registros, 0, 1)
        tlp_cantidades.Controls.Add(lb_total_isos, 1, 0)
        tlp_cantidades.Controls.Add(tb_total_isos, 1, 1)


        ' Not binds tighter than Or here, so the block runs when an id other than -1 is given or
        ' when a line is given.
        If Not id_isometrico = -1 Or line_ <> "" Then

            For Each item As KeyValuePair(Of String, Integer) In Dic_distinct_repetidos
                If item.Key = valor_busqueda Then
                    total_registros_iso = item.Value
                    Exit For
                End If
            Next

            Dim lb_total_registros_iso As New Label
            lb_total_registros_iso = obj_funciones.crear_cuadro_herramienta(Controles.Label, "lb_total_registros_iso", "Total Registros Iso_Select", 0, 1)
            Dim tb_total_registros_iso As New TextBox
            tb_total_registros_iso = obj_funciones.crear_cuadro_herramienta(Controles.TextBox, "tb_total_registros_iso", total_registros_iso, 0, 0)

            tlp_cantidades.Controls.Add(lb_total_registros_iso, 3, 0)
            tlp_cantidades.SetColumnSpan(lb_total_registros_iso, 2)
            tlp_cantidades.Controls.Add(tb_total_registros_iso, 3, 1)
            tlp_cantidades.SetColumnSpan(tb_total_registros_iso, 2)


        End If

        Return tlp_cantidades


    End Function
    ''' <summary>
    ''' Rebuilds the revisions panel in gb_revisiones with all revision rows stored for the given
    ''' isometric, and wires its buttons to casar_revision.
    ''' </summary>
    Public Function crear_tlp_revisiones(ByVal id_isometrico As Integer) As TableLayoutPanel
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim tlp_revisiones As New TableLayoutPanel
        For Each control As Control In obj_funciones.ObtenerControles(Of TableLayoutPanel)(gb_revisiones)
            If control.Name = "tlp_revisiones" Then
                tlp_revisiones = control
            End If
            gb_revisiones.Controls.Remove(tlp_revisiones)
            Exit For
        Next

        Dim parm_sql_titulos As String = ""
        Dim parm_sql_botones As String = ""
        parm_sql_titulos = "SELECT id_revision as id, revision as cod FROM gstpr_wm_revision_isometrico 
    WHERE id_isometrico = " & id_isometrico & ";"
        parm_sql_botones = "SELECT id_revision as id, revision as cod FROM gstpr_wm_revision_isometrico 
    WHERE id_isometrico = " & id_isometrico & ";"
        tlp_revisiones = obj_tlp.generar_tlp_completo_sin_acciones("3", 35, 11, 1, parm_sql_titulos, 1, "tlp_revisiones", 30, 16, parm_sql_botones)

        Dim tlp_boton As New TableLayoutPanel
        ' tlp_boton ends as the last panel tagged MAS; if none exists, it stays an empty panel and
        ' no button gets a handler.
        For Each boton_modif As Control In obj_funciones.ObtenerControles(Of TableLayoutPanel)(tlp_revisiones)
            If boton_modif.Tag = "MAS" Then
                'BUSCAR control boton de desplegar
                tlp_boton = boton_modif
            End If
        Next
        For Each btn_delegar As Control In obj_funciones.ObtenerControles(Of Button)(tlp_boton)
            Dim bt_rev_multiple As New Button
            bt_rev_multiple = btn_delegar
            AddHandler bt_rev_multiple.Click, AddressOf casar_revision
        Next
        Return tlp_revisiones
    End Function
    ''' <summary>
    ''' Assigns the isometric chosen in the clicked button's group box to the selected grid row and
    ''' to every row sharing its cod_isometrico and revision. The chosen isometric's id, code,
    ''' latest revision id and revision text overwrite those four cells. The grid is then rebuilt
    ''' with OK recomputed.
    ''' </summary>
    Sub casar_isometrico(sender As Object, e As EventArgs)
        'Buscamos el control que delega el evento

        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim boton_seleccionado As New Button
        boton_seleccionado = sender
        Dim gb_padre_seleccionado As New GroupBox
        gb_padre_seleccionado = obj_funciones.gb_padre(boton_seleccionado)
        Dim tlp_botones As New TableLayoutPanel
        For Each control_buscado In obj_funciones.ObtenerControles(Of TableLayoutPanel)(gb_padre_seleccionado)
            If control_buscado.Tag = "BTT" Then
                tlp_botones = control_buscado
                Exit For
            End If
        Next
        'PARA EL BOTON PADRE
        Dim bt_codigo_selecc As New Button
        Dim id_codigo_a_modificar As Integer = -1

        For Each btn_buscado In obj_funciones.ObtenerControles(Of Button)(tlp_botones)
            If btn_buscado.Tag = 1 Then
                bt_codigo_selecc = btn_buscado
                id_codigo_a_modificar = obj_funciones.id_dato(bt_codigo_selecc.Text)
                Exit For
            End If
        Next

        'AHORA PARA EL TEXTBOX DE FILTRO
        Dim tb_filtro As New TextBox

        ' The filter box is the first TextBox in gb_filtro_isometricos.
        For Each textbox_busc As TextBox In obj_funciones.ObtenerControles(Of TextBox)(gb_filtro_isometricos)
            tb_filtro = textbox_busc
            Exit For
        Next

        Dim dtg_isometricos_lmat As New DataGridView

        For Each dtg_buscado As DataGridView In obj_funciones.ObtenerControles(Of DataGridView)(gb_lmat_gestion)
            dtg_isometricos_lmat = dtg_buscado
            Exit For
        Next

        ' One selected grid row and a button with Tag 1 are both required before anything changes.
        If dtg_isometricos_lmat.SelectedRows.Count <> 1 Then
            MsgBox("Solo puede seleccionar una fila. Proceso cancelado")
            Exit Sub
        End If

        If id_codigo_a_modificar = -1 Then
            MsgBox("Seleccione un boton con código de isometrico. Proceso cancelado")
            Exit Sub
        End If

        Dim cod_barco_lmat As String = ""
        Dim cod_rev_lmat As String = ""
        If dtg_isometricos_lmat.SelectedRows.Count <> 1 Then
            MsgBox("Solo puede haber una fila seleccionada. Proceso cancelado")
            Exit Sub
        Else
            ' The code and revision text of the selected row decide which rows receive the chosen
            ' isometric.
            For Each fila As Object In dtg_isometricos_lmat.SelectedRows
                cod_barco_lmat = dtg_isometricos_lmat.Rows(fila.index).Cells("cod_isometrico").Value
                cod_rev_lmat = dtg_isometricos_lmat.Rows(fila.index).Cells("revision").Value
            Next

        End If

        Dim hash_isometrico As New Hashtable
        Dim dt_id_isometrico As New DataTable
        ' Reads the chosen isometric with its highest non-deleted revision; LIMIT 1 keeps a single
        ' row. If none is found, the Hashtable stays empty and the cells below are set to Nothing.
        dt_id_isometrico = obj_funciones.Consulta_datatable("SELECT r.revision, i.id_isometrico AS id, i.cod_isometrico AS cod, r.id_revision AS id_ult_rev FROM gstpr_wm_isometricos AS i " &
                                                            "LEFT JOIN gstpr_wm_revision_isometrico AS r ON r.id_isometrico = i.id_isometrico " &
                                                            "AND r.id_revision IN (SELECT MAX(id_revision) AS id_revision FROM gstpr_wm_revision_isometrico WHERE f_eliminar IS NULL GROUP BY id_isometrico) " &
                                                            "LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales AS c ON c.id_isometrico = i.id_isometrico " &
                                                            "LEFT JOIN gstpr_iso_linea AS l ON l.id_linea = c.linea " &
                                                            "WHERE i.id_isometrico = " & id_codigo_a_modificar & " AND i.f_eliminar IS NULL LIMIT 1")
        If dt_id_isometrico.Rows.Count > 0 Then
            For Each fila As DataRow In dt_id_isometrico.Rows
                hash_isometrico.Add("id_isometrico", fila("id"))
                hash_isometrico.Add("cod_isometrico", fila("cod"))
                hash_isometrico.Add("id_ult_rev", fila("id_ult_rev"))
                hash_isometrico.Add("revision", fila("revision"))
            Next
        End If

        ' Rows are changed only while both the chosen button's text and the row's code contain the
        ' filter text, and an empty filter always passes. Example: filter 12, button ISO-123 and
        ' row code ISO-120 pass. On the first failing row the process stops, and rows changed
        ' before it keep their new values in the grid.
        For i As Integer = 0 To dtg_isometricos_lmat.Rows.Count - 1
            If dtg_isometricos_lmat.Rows(i).Cells("cod_isometrico").Value = cod_barco_lmat And dtg_isometricos_lmat.Rows(i).Cells("revision").Value = cod_rev_lmat Then

                If Not (bt_codigo_selecc.Text.Contains(tb_filtro.Text) = False Or dtg_isometricos_lmat.Rows(i).Cells("cod_isometrico").Value.ToString.Contains(tb_filtro.Text) = False) Then
                    dtg_isometricos_lmat.Rows(i).Cells("id_isometrico").Value = hash_isometrico(("id_isometrico"))
                    dtg_isometricos_lmat.Rows(i).Cells("cod_isometrico").Value = hash_isometrico(("cod_isometrico"))
                    dtg_isometricos_lmat.Rows(i).Cells("id_ult_rev").Value = hash_isometrico(("id_ult_rev"))
                    dtg_isometricos_lmat.Rows(i).Cells("revision").Value = hash_isometrico(("revision"))
                Else
                    MsgBox("Los datos no coinciden. Proceso cancelado")
                    Exit Sub
                End If
            End If

        Next

        'INICIAMOS PROCESO DE LA COMPROBACIÓN DEL OK EN LISTA DE MATERIALES

        'definimos los campos para que compruebe que no nos falta ninguno

        Dim campos_a_revisar As New List(Of String) From {"id_material", "id_isometrico", "id_ult_rev"}

        Dim lista_tabla_lmat_PARCIAL_gestion As New List(Of Hashtable)
        'Creamos la lista de hash desde el datagridview
        lista_tabla_lmat_PARCIAL_gestion = obj_funciones.crear_list_of_hashtable_desde_datagridview(dtg_isometricos_lmat)

        'sea cual sea el resultado, llamamos a la función que nos determina si el dato está completo (todo OK) ó por el contrario tenemos campos que nos faltan (con lo que le indicamos en la función, estaría incompleto)
        lista_tabla_lmat_PARCIAL_gestion = comprobar_ok_list_of_Hashtable(lista_tabla_lmat_PARCIAL_gestion, "OK", campos_a_revisar)

        'ahora vamos a asegurarnos que todos coincidan con la misma revision
        Dim campos_a_revisar_misma_rev As New List(Of String) From {"revision", "revision"}
        ' Both listed fields are revision, so each is compared with itself and this step keeps the
        ' OK from the previous step.
        lista_tabla_lmat_PARCIAL_gestion = comprobar_misma_revision_list_of_Hashtable(lista_tabla_lmat_PARCIAL_gestion, "OK", campos_a_revisar_misma_rev)

        ' The grid is rebuilt from the list in the same way as in dtg_l_mat_gestion and replaces
        ' the old one in gb_lmat_gestion.
        Dim dt_tabla_final_lmat_gestion As New DataTable
        Dim item = lista_tabla_lmat_PARCIAL_gestion.Item(0)
        For Each val As Object In item.Keys
            dt_tabla_final_lmat_gestion.Columns.Add(val)
        Next
        For Each fila_hash In lista_tabla_lmat_PARCIAL_gestion

            Dim nueva_fila As DataRow = dt_tabla_final_lmat_gestion.NewRow()
            For Each clave In fila_hash.Keys
                nueva_fila(clave) = fila_hash(clave)
            Next
            dt_tabla_final_lmat_gestion.Rows.Add(nueva_fila)
        Next

        For Each elemento As Control In gb_lmat_gestion.Controls
            gb_lmat_gestion.Controls.Remove(elemento)
        Next

        Dim dtg_l_mat_gestion As New DataGridView
        dtg_l_mat_gestion = obj_funciones.crear_datagridview(dt_tabla_final_lmat_gestion, "dtg_l_mat_ampliado", 26, 1)
        gb_lmat_gestion.Controls.Add(dtg_l_mat_gestion)

    End Sub

    ''' <summary>
    ''' Assigns the revision chosen in the clicked button's group box to every grid row of the
    ''' isometric chosen in gb_filtro_isometricos. The selected grid row must already carry that
    ''' isometric's id. Then id_ult_rev and revision are overwritten on all of that isometric's
    ''' rows, and OK is recomputed.
    ''' </summary>
    Sub casar_revision(sender As Object, e As EventArgs)
        'Buscamos el control que delega el evento

        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim boton_seleccionado As New Button
        boton_seleccionado = sender
        Dim gb_padre_seleccionado As New GroupBox
        gb_padre_seleccionado = obj_funciones.gb_padre(boton_seleccionado)
        Dim tlp_botones As New TableLayoutPanel
        For Each control_buscado In obj_funciones.ObtenerControles(Of TableLayoutPanel)(gb_padre_seleccionado)
            If control_buscado.Tag = "BTT" Then
                tlp_botones = control_buscado
                Exit For
            End If
        Next
        'PARA EL BOTON PADRE(REVISION)
        Dim bt_rev_selecc As New Button
        Dim id_rev_a_modificar As Integer = -1
        Dim cod_rev_a_modificar As String = ""
        For Each btn_buscado In obj_funciones.ObtenerControles(Of Button)(tlp_botones)
            If btn_buscado.Tag = 1 Then
                bt_rev_selecc = btn_buscado
                id_rev_a_modificar = obj_funciones.id_dato(bt_rev_selecc.Text)
                ' The revision text is read from the database by id, not taken from the button.
                cod_rev_a_modificar = obj_funciones.Consulta_string("SELECT revision FROM gstpr_wm_revision_isometrico WHERE id_revision = " & id_rev_a_modificar & ";", "revision")
                Exit For
            End If
        Next

        'AHORA PARA EL TEXTBOX DE FILTRO
        Dim tb_filtro As New TextBox

        For Each textbox_busc As TextBox In obj_funciones.ObtenerControles(Of TextBox)(gb_padre_seleccionado)
            tb_filtro = textbox_busc
            Exit For
        Next


        Dim dtg_isometricos_lmat As New DataGridView

        For Each dtg_buscado As DataGridView In obj_funciones.ObtenerControles(Of DataGridView)(gb_lmat_gestion)
            dtg_isometricos_lmat = dtg_buscado
            Exit For
        Next

        ' One selected grid row and a revision button with Tag 1 are both required.
        If dtg_isometricos_lmat.SelectedRows.Count <> 1 Then
            MsgBox("Solo puede seleccionar una fila. Proceso cancelado")
            Exit Sub
        End If

        If id_rev_a_modificar = -1 Then
            MsgBox("Seleccione un boton con código de revision. Proceso cancelado")
            Exit Sub
        End If

        'SEGUNDO PARA EL ISOMETRICO
        Dim bt_iso_selecc As New Button
        Dim id_iso_a_modificar As Integer = -1
        Dim tlp_buscado As New TableLayoutPanel

        ' The chosen isometric is taken from the filter panel, through its panel tagged BTT and
        ' its button with Tag 1, as in casar_isometrico.
        For Each tlp_filtro As Control In obj_funciones.ObtenerControles(Of TableLayoutPanel)(gb_filtro_isometricos)
            If tlp_filtro.Tag = "BTT" Then
                tlp_buscado = tlp_filtro
                Exit For
            End If
        Next

        For Each btn_buscado In obj_funciones.ObtenerControles(Of Button)(tlp_buscado)
            If btn_buscado.Tag = 1 Then
                bt_iso_selecc = btn_buscado
                id_iso_a_modificar = obj_funciones.id_dato(bt_iso_selecc.Text)
                Exit For
            End If
        Next
        'obtenemos el código del barco..

        Dim cod_barco_lmat As String = ""
        If dtg_isometricos_lmat.SelectedRows.Count <> 1 Then
            MsgBox("Solo puede haber una fila seleccionada. Proceso cancelado")
            Exit Sub
        Else
            For Each fila As Object In dtg_isometricos_lmat.SelectedRows
                ' cod_barco_lmat receives the row's id_isometrico here, not a code.
                cod_barco_lmat = Convert.ToString(dtg_isometricos_lmat.Rows(fila.index).Cells("id_isometrico").Value)
                Dim cod_rev_lmat As String = dtg_isometricos_lmat.Rows(fila.index).Cells("revision").Value
            Next

        End If

        ' The comparison converts between number and text: a row id of 42 matches a chosen 42,
        ' while an empty id stops the process.
        If cod_barco_lmat = "" OrElse Not id_iso_a_modificar = cod_barco_lmat Then
            MsgBox("El isometrico seleccionado no coincide con el indicado en la tabla. Proceso cancelado")
            Exit Sub
        End If

        For i As Integer = 0 To dtg_isometricos_lmat.Rows.Count - 1
            ' Rows with an empty or NULL id_isometrico are skipped, as both read as an empty
            ' string.
            If Not dtg_isometricos_lmat.Rows(i).Cells("id_isometrico").Value.ToString.Length = 0 Then
                If dtg_isometricos_lmat.Rows(i).Cells("id_isometrico").Value = id_iso_a_modificar Then
                    dtg_isometricos_lmat.Rows(i).Cells("id_ult_rev").Value = id_rev_a_modificar
                    dtg_isometricos_lmat.Rows(i).Cells("revision").Value = cod_rev_a_modificar
                End If
            End If
        Next

        'INICIAMOS PROCESO DE LA COMPROBACIÓN DEL OK EN LISTA DE MATERIALES

        'definimos los campos para que compruebe que no nos falta ninguno

        Dim campos_a_revisar As New List(Of String) From {"id_material", "id_isometrico", "id_ult_rev"}

        Dim lista_tabla_lmat_PARCIAL_gestion As New List(Of Hashtable)
        'Creamos la lista de hash desde el datagridview
        lista_tabla_lmat_PARCIAL_gestion = obj_funciones.crear_list_of_hashtable_desde_datagridview(dtg_isometricos_lmat)


        'sea cual sea el resultado, llamamos a la función que nos determina si el dato está completo (todo OK) ó por el contrario tenemos campos que nos faltan (con lo que le indicamos en la función, estaría incompleto)
        lista_tabla_lmat_PARCIAL_gestion = comprobar_ok_list_of_Hashtable(lista_tabla_lmat_PARCIAL_gestion, "OK", campos_a_revisar)

        Dim dt_tabla_final_lmat_gestion As New DataTable
        Dim item = lista_tabla_lmat_PARCIAL_gestion.Item(0)
        For Each val As Object In item.Keys
            dt_tabla_final_lmat_gestion.Columns.Add(val)
        Next
        For Each fila_hash In lista_tabla_lmat_PARCIAL_gestion

            Dim nueva_fila As DataRow = dt_tabla_final_lmat_gestion.NewRow()
            For Each clave In fila_hash.Keys
                nueva_fila(clave) = fila_hash(clave)
            Next
            dt_tabla_final_lmat_gestion.Rows.Add(nueva_fila)
        Next

        For Each elemento As Control In gb_lmat_gestion.Controls
            gb_lmat_gestion.Controls.Remove(elemento)
        Next

        Dim dtg_l_mat_gestion As New DataGridView
        dtg_l_mat_gestion = obj_funciones.crear_datagridview(dt_tabla_final_lmat_gestion, "dtg_l_mat_ampliado", 26, 1)
        gb_lmat_gestion.Controls.Add(dtg_l_mat_gestion)

    End Sub

    ''' <summary>
    ''' Saves the OK rows of the management grid. Rows without id_lmat_gestion are inserted as new
    ''' management rows; the others are updated with is_modificado 1. Every OK row also adds a
    ''' movement, and its id_referencia is marked managed in the original client table. Finally the
    ''' download button is clicked again to reload the grid.
    ''' </summary>
    Public Sub guardar_l_mat(ByVal sender As Object, ByVal e As EventArgs)
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_tablas As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim boton_inferior As New Button
        boton_inferior = sender
        Dim dtg_lmat_gestion As New DataGridView

        For Each elemento As DataGridView In obj_funciones.ObtenerControles(Of DataGridView)(gb_lmat_gestion)
            dtg_lmat_gestion = elemento
            Exit For
        Next
        Dim fecha_corte As Date = "2025-02-20"

        'Pasamos a tabla temporal lo que está en el datagridview para saber cuales son los nuevos
        Dim lista_hash As New List(Of Hashtable)
        ' Rows come from the grid cells, so edits made by casar_isometrico and casar_revision are
        ' included.
        lista_hash = obj_funciones.crear_list_of_hashtable_desde_datagridview(dtg_lmat_gestion) 'utilizamos la función para crear la lista de hash desde el datagridview

        'limpiamos las tablas que vamos a utilizar

        Dim lmat_control_materiales_L_MAT_gestion_insert As New List(Of Hashtable)
        Dim lmat_control_materiales_L_MAT_gestion_movimientos_insert As New List(Of Hashtable)
        Dim lmat_control_materiales_L_MAT_gestion_update As New List(Of Hashtable)
        Dim lmat_control_materiales_L_MAT_gestion_insert_out As New List(Of Hashtable)

        Dim lista_id_referencia As New List(Of String)
        ' Sheet columns flagged as quantity and unit for this asunto; their values are copied into
        ' cantidad and unidad.
        Dim campo_cantidad As String = obj_funciones.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='lmat' AND c.is_cantidad = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")
        Dim campo_unidad As String = obj_funciones.Consulta_string("SELECT c.campo FROM DodoM_control_materiales_campos_tabla as c WHERE c.tabla='lmat' AND c.is_unidad = '1' AND c.id_asunto = " & _asunto & " ORDER BY orden;", "campo")
        For Each linea As Hashtable In lista_hash
            ' Rows with OK 0 write nothing, and their references stay unmanaged.
            If linea("OK") = 1 Then
                Dim hash_insert_gestion As New Hashtable
                Dim hash_insert_gestion_movimientos As New Hashtable
                Dim hash_update_gestion As New Hashtable

                ' A decimal comma becomes a point, so 12,5 is written as 12.5.
                Dim cantidad_gestion As String = linea(campo_cantidad).ToString.Replace(",", ".")
                Dim unidad_gestion As String = linea(campo_unidad)
                ' id_ref holds the row's id_ult_rev and is written as the movement's id_revision.
                Dim id_ref As String = linea("id_ult_rev")
                ' An empty id_lmat_gestion marks a row that matched no existing management row in
                ' dtg_l_mat_gestion.
                If linea("id_lmat_gestion") = "" Then 'si es insert manual
                    Dim lista_campos_fijos_insert As New List(Of String) From {"id_isometrico", "id_material", "hash_iso_material", "e_crear", "f_crear"}
                    For Each item As DictionaryEntry In linea
                        If lista_campos_fijos_insert.Contains(item.Key) Then
                            hash_insert_gestion.Add(item.Key, item.Value)
                        End If
                    Next
                    hash_insert_gestion.Add("cantidad", cantidad_gestion)
                    hash_insert_gestion.Add("unidad", unidad_gestion)
                    hash_insert_gestion.Add("is_completo", "0")
                    hash_insert_gestion.Add("is_modificado", "0")
                    lmat_control_materiales_L_MAT_gestion_insert.Add(hash_insert_gestion)
                Else
                    ' The update list keeps id_lmat_gestion, which update_multiple_tabla receives
                    ' below as the key column.
                    Dim lista_campos_fijos_update As New List(Of String) From {"id_lmat_gestion", "id_isometrico", "id_material", "hash_iso_material", "e_crear", "f_crear"}
                    For Each item As DictionaryEntry In linea
                        If lista_campos_fijos_update.Contains(item.Key) Then
                            hash_insert_gestion.Add(item.Key, item.Value)
                        End If
                    Next
                    hash_insert_gestion.Add("cantidad", cantidad_gestion)
                    hash_insert_gestion.Add("unidad", unidad_gestion)
                    hash_insert_gestion.Add("is_modificado", "1")
                    lmat_control_materiales_L_MAT_gestion_update.Add(hash_insert_gestion)
                End If
                ' For new rows, id_lmat_gestion is empty here and is filled in after their insert.
                Dim lista_campos_fijos_insert_movimientos As New List(Of String) From {"id_lmat_gestion", "id_referencia", "hash_iso_material", "e_crear", "f_crear"}
                For Each item As DictionaryEntry In linea
                    If lista_campos_fijos_insert_movimientos.Contains(item.Key) Then
                        hash_insert_gestion_movimientos.Add(item.Key, item.Value)
                    End If
                Next
                hash_insert_gestion_movimientos.Add("cantidad", cantidad_gestion)
                hash_insert_gestion_movimientos.Add("id_revision", id_ref)
                ' Day count from today to the cut-off date. Before the cut-off it is positive and the
                ' movement is marked is_original = 1. From the cut-off on it is marked
                ' is_nueva_incorporacion = 1.
                If DateDiff(DateInterval.Day, Now, fecha_corte) > 0 Then
                    hash_insert_gestion_movimientos.Add("is_original", "1")
                    hash_insert_gestion_movimientos.Add("is_nueva_incorporacion", "0")

                Else
                    hash_insert_gestion_movimientos.Add("is_original", "0")
                    hash_insert_gestion_movimientos.Add("is_nueva_incorporacion", "1")

                End If
                lmat_control_materiales_L_MAT_gestion_movimientos_insert.Add(hash_insert_gestion_movimientos)
                ' The collected references are marked is_gestionado 1 at the end, which removes
                ' their cells from later reloads.
                lista_id_referencia.Add(linea("id_referencia"))
            End If

        Next
        Dim lmat_materiales_gestion_gestion_referenciado As New List(Of Hashtable)
        If Not lmat_control_materiales_L_MAT_gestion_insert.Count = 0 Then
            Dim dt_lmat_control_materiales_L_MAT_gestion_insert_out As New DataTable
            ' The highest id plus one is read before and after the bulk insert, and every id in
            ' between is taken as a row of this insert. With start 120 and end 125 the ids are 120
            ' to 124. This holds only while nothing else inserts into the table between the two reads.
            Dim auto_increment_start As Integer = obj_funciones.Consulta_string("SELECT IFNULL(MAX(id_lmat_gestion), 0) + 1 AS auto_increment FROM DodoM_control_materiales_L_MAT_gestion", "auto_increment")

            obj_funciones.insert_multiple_tabla(lmat_control_materiales_L_MAT_gestion_insert, "DodoM_control_materiales_L_MAT_gestion")
            Dim auto_increment_end As Integer = obj_funciones.Consulta_string("SELECT IFNULL(MAX(id_lmat_gestion), 0) + 1 AS auto_increment FROM DodoM_control_materiales_L_MAT_gestion", "auto_increment")


            Dim id_references As New List(Of String)
            For i As Integer = auto_increment_start To auto_increment_end - 1
                id_references.Add(i)
            Next
            Dim lmat_control_materiales_L_MAT_gestion_out As New DataTable
            ' The inserted rows are read back as id and hash pairs, which supply id_lmat_gestion
            ' to the movements.
            lmat_control_materiales_L_MAT_gestion_out = obj_funciones.Consulta_datatable("SELECT id_lmat_gestion, hash_iso_material FROM DodoM_control_materiales_L_MAT_gestion WHERE id_lmat_gestion IN (" & String.Join(",", id_references) & ");")
            lmat_materiales_gestion_gestion_referenciado = obj_funciones.crear_list_of_hashtable_desde_datatable(lmat_control_materiales_L_MAT_gestion_out)

        End If

        If Not lmat_control_materiales_L_MAT_gestion_update.Count = 0 Then
            Dim dt_lmat_control_materiales_L_MAT_gestion_insert_out As New DataTable
            obj_funciones.update_multiple_tabla(lmat_control_materiales_L_MAT_gestion_update, "DodoM_control_materiales_L_MAT_gestion", "id_lmat_gestion", dt_lmat_control_materiales_L_MAT_gestion_insert_out)
        End If

        If Not lmat_control_materiales_L_MAT_gestion_movimientos_insert.Count = 0 Then
            ' Movements of new lines get their id_lmat_gestion from the rows inserted above,
            ' matched on hash_iso_material. Movements of updated lines already carry theirs.
            lmat_control_materiales_L_MAT_gestion_movimientos_insert = añadir_valor_a_key_de_list_of_Hashtable(lmat_control_materiales_L_MAT_gestion_movimientos_insert, lmat_materiales_gestion_gestion_referenciado, "id_lmat_gestion", "hash_iso_material", "hash_iso_material")
            ' A new line's movement whose hash is not among the rows read back is left out of this
            ' insert. If two new lines share a hash, both movements take the first id found.
            obj_funciones.insert_multiple_tabla(lmat_control_materiales_L_MAT_gestion_movimientos_insert, "DodoM_control_materiales_L_MAT_gestion_movimientos")
        End If
        If Not lista_id_referencia.Count = 0 Then
            ' Sets is_gestionado to 1 on every original-client cell of the saved references.
            ' Reloading the file then shows only unsaved lines, and the file leaves the pending
            ' list.
            obj_funciones.update_multiple_campo_definido(lista_id_referencia, "DodoM_control_materiales_L_MAT_original_cliente", "is_gestionado", "id_referencia", "1")
        End If


        MsgBox("Proceso concluido")

        Dim bt_actualizar_lmat As New Button

        ' Clicking the download button runs descargar_lmat again with the pending row still
        ' selected. It shows only the stored cells not yet managed, or clears the grid when none
        ' remain.
        For Each boton_comparte_evento As Control In obj_funciones.ObtenerControles(Of Button)(Me)
            If boton_comparte_evento.Name = "bt_descargar_l_mat" Then
                CType(boton_comparte_evento, Button).PerformClick()
            End If
        Next
    End Sub


End Class
