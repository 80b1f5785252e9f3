' Brings received isometric drawing files into the database and converts grid and table rows into
' Hashtables. crear_nuevo_isometrico_multiple and anadir_nuevas_revisiones_multiple take one
' Hashtable per received file and write, in order, isometrics and their states, revisions, upload
' links, and finally the handled flag in DodoM_mail_uids_email_hash_files, the table that
' existe_fichero_descargado looks up by hash. Both rely on the class's _asunto for scoping and
' _auth_id for authorship, and on its shared query and batch-write helpers. The other members turn
' DataGridView and DataTable rows into Hashtables, test the union types of a set of joints, reset
' the button panel of the unit and line group boxes, and detach event handlers.
Partial Public Class Funciones

    Public Function existe_fichero_descargado(hash As String) As Boolean
        existe_fichero_descargado = False

        ' The hash is quoted into the SQL with backslashes doubled and single quotes doubled, and
        ' Nothing is treated as an empty string. The result is True only when the lookup returns a
        ' numeric id.
        Dim valor As Boolean = IsNumeric(Consulta_string("SELECT id_hash_file FROM DodoM_mail_uids_email_hash_files WHERE hash_file = '" & If(hash, "").Replace("\", "\\").Replace("'", "''") & "'", "id_hash_file"))

        If valor = True Then
            existe_fichero_descargado = True
        End If

    End Function

    Public Function datos_cuenta_mail(id_cuenta_mail As Integer) As DataTable
        Dim dt As New DataTable
        ' At most one row comes back because of LIMIT 1. The filter on p.f_eliminar sits in WHERE
        ' rather than in the join, so an account with no password row still matches, with a null
        ' password.
        dt = Consulta_datatable("SELECT 
u.cuenta_mail_solvirel,
u.ruta_destino_ficheros,
u.ruta_previsualizar,
u.id_tipo_fichero, 
p.password
FROM DodoM_mail_configuracion_descarga as u
LEFT JOIN DodoM_mail_password as p on p.id_cuenta_mail_solvirel=u.id_cuenta_mail_solvirel
WHERE u.f_eliminar IS NULL AND u.id_cuenta_mail_solvirel = " & id_cuenta_mail & " AND p.f_eliminar IS NULL LIMIT 1;")

        Return dt
    End Function

    ''' <summary>
    ''' Adds a checkbox column whose header and name are both nombre, then sets that cell on every
    ''' existing row. activado = 1 checks the cell; any other value leaves it unchecked. The grid
    ''' passed in is changed in place and also returned.
    ''' </summary>
    Public Function crear_dtg_checkcolum(dtg As DataGridView, nombre As String, activado As Integer) As DataGridView
        Dim column As New DataGridViewCheckBoxColumn()

        column.TrueValue = True
        column.FalseValue = False

        column.HeaderText = nombre
        column.Name = nombre
        dtg.Columns.Add(column)
        For i = 0 To dtg.RowCount - 1
            Dim checkcell As DataGridViewCheckBoxCell = dtg.Rows(i).Cells(nombre)
            If activado = 1 Then
                checkcell.Value = column.TrueValue
            Else
                checkcell.Value = column.FalseValue
            End If
        Next

        Return dtg
    End Function

    ''' <summary>
    ''' Flow: collect the codes, skip those already live for _asunto, batch-insert the rest, add
    ''' their initial states, then insert one revision and one upload row for each input entry whose
    ''' code was newly created. The hash file of every input entry is marked as handled. Returns -1
    ''' when no code is new; otherwise it returns the count from the final update.
    ''' </summary>
    Public Function crear_nuevo_isometrico_multiple(list_nuevos_isometrico As List(Of Hashtable)) As Integer

        'COGEMOS TODOS LOS ISOMETRICOS 
        Dim list_isometricos_insert As New List(Of String)

        For Each hsh In list_nuevos_isometrico
            For Each de As DictionaryEntry In hsh
                ' Only the cod_isometrico key is collected here. The other keys of each entry are
                ' used further down when the revision and upload rows are built.
                If de.Key = "cod_isometrico" Then
                    list_isometricos_insert.Add(de.Value)
                End If
            Next
        Next


        Dim n_tabla As String = "gstpr_wm_isometricos"

        Dim list_ya_existentes As New List(Of String)
        Dim list_insert_isometricos As New List(Of Hashtable)
        For Each iso In list_isometricos_insert
            ' An existing code counts only if its row is not deleted and belongs to the current
            ' _asunto, so the same code under another asunto is still inserted.
            If existe_valor_en_tabla("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND cod_isometrico = '" & If(iso, "").Replace("\", "\\").Replace("'", "''") & "' AND id_asunto = " & _asunto & ";") = True Then
                list_ya_existentes.Add(iso)
                list_isometricos_insert.Remove(list_isometricos_insert.IndexOf(iso))
            Else
                ' Each new isometric stores the MD5 of its own code, together with the current
                ' asunto and the user and time of creation.
                Dim hash As New Hashtable From {
                    {"cod_isometrico", iso},
                    {"hash_cod_isometrico", CreateMD5string(iso)},
                    {"id_asunto", _asunto},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}}
                list_insert_isometricos.Add(hash)
            End If

        Next
        ' Returns early so that no states, revisions or uploads are written, and no hash files are
        ' marked, when every code already existed.
        If list_insert_isometricos.Count = 0 Then Return -1

        ' The new ids are read as the half-open range from the first id of the batch insert (its
        ' LAST_INSERT_ID, -1 when it fails) over as many rows as were inserted, as the rows of one
        ' multi-row insert take consecutive ids. For example, 120 and 5 rows gives ids 120 to 124.
        Dim primer_id_isometrico_nuevo As Integer = insert_multiple_tabla(list_insert_isometricos, n_tabla)

        Dim ultimo_id_isometrico_nuevo As Integer = If(primer_id_isometrico_nuevo = -1, -1, primer_id_isometrico_nuevo + list_insert_isometricos.Count)

        Dim list_id_isometricos_nuevos As New List(Of String)
        ' When the insert returns -1, both bounds are -1, so the loop runs zero times and the list
        ' of new ids stays empty.
        For i As Integer = primer_id_isometrico_nuevo To ultimo_id_isometrico_nuevo - 1
            list_id_isometricos_nuevos.Add(i)
        Next

        'CREAMOS EL ESTADO A TODOS LOS ISOMETRICOS INCORPORADOS
        añadir_estado_isometrico("insert", list_id_isometricos_nuevos, 1, "")

        Dim dt_nuevos_isometricos As New DataTable
        ' The codes are read back by id so that each input entry can be paired with the id of its
        ' new isometric by comparing codes.
        dt_nuevos_isometricos = Consulta_datatable("SELECT id_isometrico, cod_isometrico FROM " & n_tabla & " WHERE id_isometrico IN (" & String.Join(",", list_id_isometricos_nuevos) & ");")

        Dim list_multiple_insert_revisiones As New List(Of Hashtable)

        For Each hash In list_nuevos_isometrico
            Dim hsh As New Hashtable()
            ' Works on a clone so that the removals do not change the caller's entry, which is
            ' still needed for the upload and hash-file steps. The keys that are left become
            ' columns of the revision row.
            hsh = CType(hash.Clone(), Hashtable)
            hsh.Remove("cod_isometrico")
            hsh.Remove("id_upload")
            hsh.Remove("id_hash_file")

            ' The cod_isometrico entry (wherever the Hashtable yields it) decides: a revision is built
            ' only when its value matches a newly created isometric.
            For Each h As DictionaryEntry In hash
                If Not h.Key = "cod_isometrico" Then
                    Continue For
                End If

                For Each fila In dt_nuevos_isometricos.Rows
                    ' Only the first row with a matching code is used, and each entry yields at
                    ' most one revision.
                    If h.Value = fila("cod_isometrico") Then
                        hsh.Add("fecha_revision", Now.ToString("yyyy-MM-dd"))
                        hsh.Add("revision_texto", "")
                        hsh.Add("observaciones", "")
                        hsh.Add("plano", "")
                        hsh.Add("e_crear", _auth_id)
                        hsh.Add("f_crear", Now)
                        hsh.Add("id_isometrico", fila("id_isometrico"))

                        list_multiple_insert_revisiones.Add(hsh)

                        Exit For
                    End If
                Next

                ' Stops after the cod_isometrico entry, so the remaining keys of this Hashtable
                ' are not visited.
                Exit For
            Next
        Next

        If list_multiple_insert_revisiones.Count <> 0 Then
            insert_multiple_tabla(list_multiple_insert_revisiones, "gstpr_wm_revision_isometrico")
        End If


        'UPLOADS

        Dim dt_nuevos_revisiones As New DataTable
        n_tabla = "gstpr_wm_revision_isometrico"
        ' Revisions are read back joined to their isometric so that the uploads can be matched by
        ' code. Only live revisions of the isometrics created in this call are returned.
        dt_nuevos_revisiones = Consulta_datatable("SELECT r.id_revision, r.id_isometrico, i.cod_isometrico FROM " & n_tabla & " as r 
LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=r.id_isometrico
 WHERE r.f_eliminar IS NULL AND r.id_isometrico IN (" & String.Join(",", list_id_isometricos_nuevos) & ");")

        Dim list_multiple_insert_uploads As New List(Of Hashtable)

        For Each hashh In list_nuevos_isometrico
            Dim hsh As New Hashtable()
            ' The upload row keeps what is left of the entry after the code, revision data and
            ' hash-file keys are removed, such as id_upload, and gains the id of the matched
            ' revision.
            hsh = CType(hashh.Clone(), Hashtable)
            hsh.Remove("cod_isometrico")
            hsh.Remove("revision")
            hsh.Remove("id_hash_file")
            hsh.Remove("hash_revision")

            For Each h As DictionaryEntry In hashh
                If Not h.Key = "cod_isometrico" Then
                    Continue For
                End If

                For Each fila In dt_nuevos_revisiones.Rows
                    If h.Value = fila("cod_isometrico") Then
                        hsh.Add("e_crear", _auth_id)
                        hsh.Add("f_crear", Now)
                        hsh.Add("id_revision", fila("id_revision"))

                        list_multiple_insert_uploads.Add(hsh)

                        Exit For
                    End If
                Next

                Exit For
            Next
        Next

        If list_multiple_insert_uploads.Count <> 0 Then
            insert_multiple_tabla(list_multiple_insert_uploads, "wm_uploads_revision_isometrico")
        End If

        Dim list_hash_files As New List(Of String)

        ' Collects id_hash_file from every input entry, including entries whose code already
        ' existed and got no new revision.
        For Each hash In list_nuevos_isometrico
            For Each de As DictionaryEntry In hash
                If de.Key = "id_hash_file" Then
                    list_hash_files.Add(de.Value)
                End If
            Next
        Next

        'UPDATE hash_files
        Return ejecutar_update("UPDATE DodoM_mail_uids_email_hash_files SET is_gestionado = '1' WHERE id_hash_file IN (" & String.Join(",", list_hash_files) & ");")

    End Function

    ''' <summary>
    ''' accion selects the mode. "insert" creates one state row per isometric id with all three
    ''' states set to 1. "update" writes estado into the single state column named by tipo_estado
    ''' for each live state row of the given ids. Any other accion returns -1.
    ''' </summary>
    Public Function añadir_estado_isometrico(accion As String, ids As List(Of String), estado As Integer, tipo_estado As String) As Integer
        Dim n_tabla As String = ""
        Dim name_col_id As String = ""
        Dim name_col_f As String = ""

        Dim result As Integer = -1

        n_tabla = "gstpr_wm_datos_estados_isometrico"
        ' tipo_estado picks the pair of columns, an id and a date, that the update mode writes.
        ' The insert mode ignores it.
        If tipo_estado = "id_estado_activo" Then
            name_col_id = "id_estado_activo"
            name_col_f = "f_estado_activo"
        ElseIf tipo_estado = "id_estado_ensayo" Then
            name_col_id = "id_estado_ensayo"
            name_col_f = "f_estado_ensayo"
        ElseIf tipo_estado = "id_estado_fabricacion" Then
            name_col_id = "id_estado_fabricacion"
            name_col_f = "f_estado_fabricacion"
        End If


        Select Case accion
            Case "insert"
                Dim list_hash As New List(Of Hashtable)
                For Each id In ids
                    Dim hash As New Hashtable From {
                        {"id_isometrico", id},
                        {"id_estado_activo", 1},
                        {"f_estado_activo", Now},
                        {"id_estado_ensayo", 1},
                        {"f_estado_ensayo", Now},
                        {"id_estado_fabricacion", 1},
                        {"f_estado_fabricacion", Now},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                    list_hash.Add(hash)
                Next

                result = insert_multiple_tabla(list_hash, n_tabla)
            Case "update"
                Dim list_hash As New List(Of Hashtable)

                Dim texto_ids As String = String.Join(",", ids)
                Dim dt As New DataTable
                ' Each live state row of the given isometrics is read, so one isometric with
                ' several live rows yields several updates.
                dt = Consulta_datatable("SELECT id_estado_isometrico, id_isometrico, " & name_col_id & " FROM gstpr_wm_datos_estados_isometrico WHERE 
f_eliminar IS NULL AND id_isometrico IN (" & texto_ids & ");")

                ' Lista para almacenar los hashtables
                Dim lista_hash As New List(Of Hashtable)

                ' Recorrer el DataTable
                For Each row As DataRow In dt.Rows
                    ' Crear un Hashtable para cada fila
                    Dim hsh As New Hashtable From {
            {row("id_estado_isometrico"), row("id_isometrico")}
        }
                    ' Agregar el Hashtable a la lista
                    lista_hash.Add(hsh)
                Next

                For Each lista In lista_hash
                    For Each hsh As DictionaryEntry In lista
                        ' Each update row carries only the state row id, the chosen state column,
                        ' its date and the creation fields. update_insert_select_multiple_tabla
                        ' matches rows by id_estado_isometrico.
                        Dim hash As New Hashtable From {
                        {"id_estado_isometrico", hsh.Key},
                        {name_col_id, estado},
                        {name_col_f, Now},
                        {"e_crear", _auth_id},
                        {"f_crear", Now}
                    }
                        list_hash.Add(hash)
                    Next
                Next

                ' The result is whatever update_insert_select_multiple_tabla returns for the whole
                ' batch.
                result = update_insert_select_multiple_tabla(list_hash, n_tabla, "id_estado_isometrico")
        End Select

        Return result

    End Function


    ''' <summary>
    ''' Each input entry feeds three steps in order: the revision upsert keyed by id_revision (an
    ''' empty id_revision inserts the revision of its id_isometrico), the upload insert, then marking
    ''' its hash file as handled. The returned value is the count from the last step, and 0 when the
    ''' list is empty.
    ''' </summary>
    Public Function anadir_nuevas_revisiones_multiple(hsh_revision_update As List(Of Hashtable)) As Integer
        Dim filas_afectadas As Integer

        If hsh_revision_update.Count <> 0 Then
            Dim hsh_revision As New List(Of Hashtable)
            For Each hash In hsh_revision_update
                Dim hsh As New Hashtable()
                ' The clone loses id_upload and id_hash_file, so that only revision columns are
                ' sent to the revision table.
                hsh = CType(hash.Clone(), Hashtable)
                hsh.Remove("id_upload")
                hsh.Remove("id_hash_file")
                ' An entry with no id_revision is a drawing with no live revision: update_multiple_tabla
                ' inserts its row (there is no earlier revision to copy as removed) and gives back the
                ' new id, which the entry takes for its upload.
                If Convert.ToString(hash("id_revision")) = "" Then
                    ' The new id is written back into the caller's entry, not into the clone. That
                    ' is why the upload step further down, which clones the same entries, links
                    ' the upload to the revision created here.
                    hash("id_revision") = update_multiple_tabla(New List(Of Hashtable) From {hsh}, "gstpr_wm_revision_isometrico", "id_revision", Nothing)
                    ' These entries are left out of hsh_revision, so the batch upsert and the step
                    ' that moves earlier uploads skip them.
                    Continue For
                End If
                hsh_revision.Add(hsh)
            Next

            ' This count is later overwritten by the upload insert and the hash-file update.
            filas_afectadas = update_insert_select_multiple_tabla(hsh_revision, "gstpr_wm_revision_isometrico", "id_revision")

            ' Como guardar_revision de Gestion_Isometricos: los planos de la revisión anterior pasan a la
            ' copia eliminada que se acaba de escribir para su isométrico.
            Dim hsh_uploads_anteriores As New List(Of Hashtable)
            For Each hash In hsh_revision
                ' For each revision that was just upserted, lists its live uploads together with
                ' the highest deleted revision id of the same isometric. That is the copy the
                ' upsert has just written.
                For Each row As DataRow In Consulta_datatable_p("SELECT u.id_upload_isometrico, (SELECT MAX(c.id_revision) FROM gstpr_wm_revision_isometrico c WHERE c.f_eliminar IS NOT NULL AND c.id_isometrico = r.id_isometrico) AS id_revision " &
                        "FROM wm_uploads_revision_isometrico u INNER JOIN gstpr_wm_revision_isometrico r ON r.id_revision = u.id_revision WHERE u.f_eliminar IS NULL AND u.id_revision = @id_revision",
                        New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id_revision", hash("id_revision"))}).Rows
                    ' Each upload is rewritten with the id of that deleted copy, keyed by
                    ' id_upload_isometrico, so the earlier drawings stay attached to the earlier
                    ' revision.
                    hsh_uploads_anteriores.Add(New Hashtable From {{"id_upload_isometrico", row("id_upload_isometrico")}, {"id_revision", row("id_revision")}, {"f_crear", Now}, {"e_crear", _auth_id}})
                Next
            Next
            If hsh_uploads_anteriores.Count <> 0 Then update_insert_select_multiple_tabla(hsh_uploads_anteriores, "wm_uploads_revision_isometrico", "id_upload_isometrico")

            Dim hsh_uploads As New List(Of Hashtable)
            ' Built from the caller's entries, so it includes entries that got their id_revision
            ' from the insert above. Removing the revision columns leaves id_upload and
            ' id_revision, among other keys, as the upload row.
            For Each hash In hsh_revision_update
                Dim hsh As New Hashtable()
                hsh = CType(hash.Clone(), Hashtable)
                hsh.Remove("revision_texto")
                hsh.Remove("id_isometrico")
                hsh.Remove("id_hash_file")
                hsh.Remove("revision")
                hsh.Remove("observaciones")
                hsh.Remove("plano")
                hsh.Remove("pdf_plano")
                hsh.Remove("fecha_revision")
                hsh.Remove("hash_revision")
                hsh_uploads.Add(hsh)
            Next

            If hsh_uploads.Count <> 0 Then
                filas_afectadas = insert_multiple_tabla(hsh_uploads, "wm_uploads_revision_isometrico")
            End If

            Dim list_hash_files As New List(Of String)

            For Each hash In hsh_revision_update
                For Each de As DictionaryEntry In hash
                    If de.Key = "id_hash_file" Then
                        list_hash_files.Add(de.Value)
                    End If
                Next
            Next

            'UPDATE hash_files
            filas_afectadas = ejecutar_update("UPDATE DodoM_mail_uids_email_hash_files SET is_gestionado = '1' WHERE id_hash_file IN (" & String.Join(",", list_hash_files) & ");")

        End If


        Return filas_afectadas
    End Function

    ''' <summary>
    ''' Click handler for a button inside gb_unidad_contrato or gb_linea. It clears every button in
    ''' the panel tagged "BTT" of the other group box, setting Tag back to 0 and restoring the
    ''' default colour.
    ''' </summary>
    Public Sub crear_desmarcar_botones_unidad_y_linea(sender As Object, e As EventArgs)
        Dim fTlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim bt_activado As New Button()
        bt_activado = CType(sender, Button)

        Dim gb_del_bt_activado As New GroupBox()
        ' gb_padre supplies the group box that holds the clicked button, and the form that holds
        ' that group box is where the two named boxes are searched for.
        gb_del_bt_activado = gb_padre(bt_activado)

        Dim frm As New Form
        frm = gb_del_bt_activado.FindForm()

        Dim gb_cpy_uc As New GroupBox
        Dim gb_unidad_contrato As New GroupBox
        Dim gb_linea As New GroupBox

        For Each control As Control In Me.ObtenerControles(Of GroupBox)(frm)
            If control.Name = "gb_unidad_contrato" Then
                gb_unidad_contrato = CType(control, GroupBox)
                Exit For
            End If
        Next

        For Each control As Control In Me.ObtenerControles(Of GroupBox)(frm)
            If control.Name = "gb_linea" Then
                gb_linea = CType(control, GroupBox)
                Exit For
            End If
        Next

        ' If the button sits in neither named box, gb_cpy_uc stays a new empty GroupBox and no
        ' button is changed.
        If gb_del_bt_activado.Name = gb_unidad_contrato.Name Then
            gb_cpy_uc = gb_linea
        ElseIf gb_del_bt_activado.Name = gb_linea.Name Then
            gb_cpy_uc = gb_unidad_contrato
        End If

        Dim tbl As New TableLayoutPanel
        ' Without Exit For, the last panel tagged "BTT" is the one used.
        For Each control As Control In Me.ObtenerControles(Of TableLayoutPanel)(gb_cpy_uc)
            If control.Tag = "BTT" Then
                tbl = CType(control, TableLayoutPanel)
            End If
        Next

        For Each control As Control In Me.ObtenerControles(Of Button)(tbl)
            Dim bt_nuevo As New Button
            bt_nuevo = CType(control, Button)
            bt_nuevo.Tag = 0
            bt_nuevo.BackColor = SystemColors.Control
        Next


    End Sub

    ''' <summary>
    ''' One string column is created per grid column, named after its header text. Header texts must
    ''' differ, because DataTable does not accept two columns with the same name.
    ''' </summary>
    Public Function crear_datatable_desde_datagridview(ByVal dgv As DataGridView) As DataTable
        Dim dt As New DataTable()

        ' Crear columnas en el DataTable basadas en las del DataGridView
        For Each columna As DataGridViewColumn In dgv.Columns
            dt.Columns.Add(columna.HeaderText)
        Next

        ' Agregar las filas del DataGridView al DataTable
        For Each fila As DataGridViewRow In dgv.Rows
            If Not fila.IsNewRow Then ' Ignora la última fila vacía que DataGridView añade automáticamente
                Dim nuevaFila As DataRow = dt.NewRow()
                For i As Integer = 0 To dgv.Columns.Count - 1
                    ' Cells are copied by position, so column i of the table holds column i of the
                    ' grid.
                    nuevaFila(i) = fila.Cells(i).Value
                Next
                dt.Rows.Add(nuevaFila)
            End If
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Each row becomes a Hashtable keyed by header text. If two columns share a header, the later
    ''' column overwrites the earlier value.
    ''' </summary>
    Public Function crear_list_of_hashtable_desde_datagridview(ByVal dgv As DataGridView) As List(Of System.Collections.Hashtable)
        Dim listaHashtable As New List(Of Hashtable)

        ' Recorrer las filas del DataGridView
        For Each fila As DataGridViewRow In dgv.Rows
            If Not fila.IsNewRow Then ' Ignora la última fila vacía que DataGridView añade automáticamente
                ' Crear una Hashtable para almacenar los pares clave-valor de cada celda
                Dim hash As New Hashtable
                ' Iterar sobre las columnas del DataGridView.
                For Each colum As DataGridViewColumn In dgv.Columns
                    hash(colum.HeaderText) = fila.Cells(colum.Index).Value
                Next
                ' Añadir la Hashtable a la lista
                listaHashtable.Add(hash)
            End If
        Next

        Return listaHashtable
    End Function

    ''' <summary>
    ''' True only when every listed union is live and has a type with cuenta_roscadas = 1 or
    ''' tipo_union = 6. An empty or Nothing list gives False.
    ''' </summary>
    Public Function contiene_union_bridada(listado_id_union As List(Of String)) As Boolean
        Dim resultado As Boolean = False

        If listado_id_union Is Nothing OrElse listado_id_union.Count = 0 Then
            Return False
        End If

        Dim texto_ids As String = String.Join(",", listado_id_union)
        Dim sql As String = "SELECT COUNT(DISTINCT g.id_union) AS cnt FROM gstpr_wm_datos_caracteristicas_union_generales g INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union WHERE g.f_eliminar IS NULL AND g.id_union IN (" & texto_ids & ") AND (IFNULL(tu.cuenta_roscadas, 0) = 1 OR g.tipo_union = 6)"

        Dim dt As DataTable = Consulta_datatable(sql)
        If dt.Rows.Count > 0 AndAlso Not dt.Rows(0).IsNull("cnt") Then
            ' The distinct count must equal the list length. For example, ids 4 and 7 that both
            ' qualify give 2 = 2 and True, while a repeated id in the list makes the length larger
            ' than the count and gives False.
            resultado = Convert.ToInt32(dt.Rows(0)("cnt")) = listado_id_union.Count
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' True when none of the listed live unions has a type with cuenta_roscadas = 1, that is, when
    ''' the count is 0. An empty or Nothing list gives False.
    ''' </summary>
    Public Function no_contiene_union_bridada(listado_id_union As List(Of String)) As Boolean
        Dim resultado As Boolean = False

        If listado_id_union Is Nothing OrElse listado_id_union.Count = 0 Then
            Return False
        End If

        Dim texto_ids As String = String.Join(",", listado_id_union)
        Dim sql As String = "SELECT COUNT(DISTINCT g.id_union) AS cnt FROM gstpr_wm_datos_caracteristicas_union_generales g INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union WHERE g.f_eliminar IS NULL AND g.id_union IN (" & texto_ids & ") AND IFNULL(tu.cuenta_roscadas, 0) = 1"

        Dim dt As DataTable = Consulta_datatable(sql)
        If dt.Rows.Count > 0 AndAlso Not dt.Rows(0).IsNull("cnt") Then
            resultado = Convert.ToInt32(dt.Rows(0)("cnt")) = 0
        End If

        Return resultado
    End Function

    Public Function crear_list_of_hashtable_desde_datatable(ByVal dt As DataTable) As List(Of System.Collections.Hashtable)
        Dim listaHashtable As New List(Of Hashtable)

        ' Iterar a través de las filas del DataTable
        For Each fila As DataRow In dt.Rows
            ' Crear una Hashtable para almacenar los pares clave-valor de cada fila
            Dim hash As New Hashtable
            ' Iterar a través de las columnas del DataTable
            For Each columna As DataColumn In dt.Columns
                ' Every value is stored as a string. A DBNull becomes an empty string through
                ' ToString, so the type and nullness of the column are lost.
                hash(columna.ColumnName) = fila(columna).ToString()
            Next
            ' Añadir la Hashtable a la lista
            listaHashtable.Add(hash)
        Next

        Return listaHashtable
    End Function

    ''' <summary>
    ''' Detaches the handler from Click. The delegate must be an EventHandler, otherwise the cast
    ''' throws, and it must match the handler that was attached for the removal to have any effect.
    ''' </summary>
    Public Sub EliminarEvento(control As Windows.Forms.Control, evento As [Delegate])
        RemoveHandler control.Click, CType(evento, EventHandler)
    End Sub
    ''' <summary>
    ''' Same as EliminarEvento, for the TextChanged event.
    ''' </summary>
    Public Sub EliminarEvento_TextChanged(control As Windows.Forms.Control, evento As [Delegate])
        RemoveHandler control.TextChanged, CType(evento, EventHandler)
    End Sub
    ''' <summary>
    ''' Same as EliminarEvento, for the GotFocus event.
    ''' </summary>
    Public Sub EliminarEvento_GotFocus(control As Windows.Forms.Control, evento As [Delegate])
        RemoveHandler control.GotFocus, CType(evento, EventHandler)
    End Sub


End Class
