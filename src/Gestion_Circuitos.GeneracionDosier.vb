' Builds the document dossier for each checked circuit, and uploads one document for a circuit.
' GeneracionDosier.ObtenerDatosCircuitos reads the marked circuit ids from the form and queries
' one summary row per circuit. For each circuit it has Formatos_Word produce a base document, then
' collects uploaded and freshly generated files into numbered slots and asks Formatos_Word to
' insert them as PDFs into a final document. SubidaDocumentoCircuito runs an upload on a separate
' STA thread and waits for it, then updates or leaves the circuit's upload table depending on
' whether a row already existed. DatosCircuito only carries the helper, circuit id and owning
' form.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.ComponentModel.Design
Imports System.Net.Security
Imports System.Threading
Imports iTextSharp.xmp.XMPMetaFactory
Imports DataGridViewAutoFilter
Imports MySqlConnector

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class GeneracionDosier
        ''' <summary>
        ''' Runs synchronously from start to finish because it contains no Await. Every query below
        ''' splices the marked circuit ids, joined with commas, into an IN list, so an empty
        ''' selection is stopped first by the count check.
        ''' </summary>
        Friend Async Function ObtenerDatosCircuitos() As Task
            Dim circuitos As New List(Of String)
            circuitos.AddRange(formulario.CircuitosMarcados())

            If circuitos.Count = 0 Then
                ' Esto corre en Task.Run: los avisos se abren en el hilo de la ventana.
                formulario.Invoke(New MethodInvoker(Sub() MsgBox("No hay circuitos seleccionados. Proceso cancelado")))
            Else
                Dim resumen_dosieres As String = ""
                Dim c_r As New DataTable
                ' CONCAT_WS puts '_rev' between the nomenclature and the revision ordinal and
                ' skips NULLs. For example, "X" with revision 2 gives "X_rev2", while "X" with no
                ' revision gives just "X". GROUP BY id_circuito keeps one row per circuit.
                c_r = func.Consulta_datatable("SELECT d.id_circ_dosier, d.id_circuito, d.f_crear, CONCAT_WS('_rev', c.nomenclatura, r.ordinal) as nomenclatura FROM DodoM_circuitos_dossier_generado as d 
LEFT JOIN gstpr_wm_circuitos AS c ON c.id_circuito=d.id_circuito AND c.f_eliminar IS NULL
LEFT JOIN DodoM_circuitos_revisiones AS r ON r.id_circuito=c.id_circuito AND r.f_eliminar IS NULL
WHERE d.f_eliminar IS NULL AND d.id_circuito IN (" & String.Join(",", circuitos) & ") GROUP BY c.id_circuito;")
                For Each row In c_r.Rows
                    ' Builds one line per circuit from its nomenclature and creation date, each
                    ' line preceded by a newline.
                    resumen_dosieres = resumen_dosieres & Environment.NewLine & row("nomenclatura") & " " & row("f_crear")
                Next

                ' Returns one row per circuit. The GROUP_CONCAT columns come back as
                ' comma-separated lists that are split further down. SUBSTRING from position 4
                ' drops the first three characters of cod_circuito, so "ABC123" becomes "123". The
                ' inserted InnerJoinUnionesSpool text has to define alias u, because the isometric
                ' join reads u.id_isometrico.
                Dim consulta As String = "SELECT DISTINCT
c.id_circuito
, f.f_etapa as Fecha
, CONCAT('PM24_044-', c.nomenclatura, '_rev', v.ordinal) as Nombre_fichero
, v.ordinal
, SUBSTRING(c.cod_circuito,4,LENGTH(c.cod_circuito)) as N_circuito
, c.nomenclatura as Nomenclatura
, GROUP_CONCAT(DISTINCT l.linea) AS L_lineas
, GROUP_CONCAT(DISTINCT nl.cod_n_linea) AS L_n_lineas
, GROUP_CONCAT(DISTINCT el.cod_especificacion) AS L_esp_lineas
, GROUP_CONCAT(DISTINCT r.abreviatura) AS Zona
, GROUP_CONCAT(DISTINCT gi.linea) AS id_lineas
, cc.descripcion as Proyecto
, tp.nombre_prueba as T_prueba
, d.presion_prueba as Presion
, tf.cod_tipo_fluido_prueba_circuito AS Medio
, ct.categoria as Categoria
FROM gstpr_wm_circuitos as c
" & InnerJoinUnionesSpool & "
LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico and i.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales as gi on gi.id_isometrico=i.id_isometrico and gi.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_circuito_generales as g on g.id_circuito=c.id_circuito and g.f_eliminar IS NULL
LEFT JOIN DodoM_circuitos_datos_pruebas as d on d.id_circuito=c.id_circuito and d.f_eliminar IS NULL
LEFT JOIN gstpr_wm_circuitos_tipo_pruebas as tp on tp.id_prueba=d.id_prueba
LEFT JOIN DodoM_circuitos_fechas_datos as f on f.id_circuito=c.id_circuito AND f.f_eliminar IS NULL AND f.id_circ_fechas = 1
LEFT JOIN DodoM_circuitos_categoria as ct on ct.id_circ_categoria=d.id_circ_categoria
LEFT JOIN gstpr_iso_linea as l on l.id_linea=gi.linea
LEFT JOIN DodoM_circuitos_revisiones AS v ON v.id_circuito=c.id_circuito AND v.f_eliminar IS NULL
LEFT JOIN DodoM_lineaswm_numero_linea as nl on nl.id_n_linea=l.id_n_linea
LEFT JOIN gstpr_wm_uniones_especificacion as el on el.id_especificacion=l.id_especificacion
LEFT JOIN asuntos as a on a.id_asunto=c.id_asunto
LEFT JOIN DodoM_contrato_cliente as cc on cc.id_asunto=c.id_asunto
LEFT JOIN DodoM_norravex_contrato_unidad AS cu ON cu.id_contrato_unidad=i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad AS r ON r.id_unidad = cu.id_unidad AND r.f_eliminar IS NULL
LEFT JOIN DodoM_circuitos_tipo_fluido_prueba_circuito as tf on tf.id_tipo_fluido_prueba_circuito=d.id_tipo_fluido_prueba_circuito
WHERE c.f_eliminar IS NULL AND c.id_circuito IN (" & String.Join(",", circuitos) & ") GROUP BY c.id_circuito;"
                Dim datos As New DataTable
                datos = func.Consulta_datatable(consulta)
                For Each CRow In datos.Rows
                    Dim datos_path_fichero As New Dictionary(Of String, String)
                    For Each _col As DataColumn In datos.Columns
                        ' Every column of the row is copied as text, with NULL stored as an empty
                        ' string. This gives Generar_Dosier_circuito_base a complete key set.
                        datos_path_fichero.Add(_col.ColumnName, IIf(IsDBNull(CRow(_col)), "", CRow(_col)))
                        If _col.ColumnName = "Nombre_fichero" Then
                            ' Only the dictionary copy gets the suffix: "PM24_044-X_rev2" becomes
                            ' "PM24_044-X_rev2_base". CRow keeps the plain name, which is used
                            ' later for the generated Excel and PDF files. The suffix is stripped
                            ' again when the final path is built.
                            datos_path_fichero.Item("Nombre_fichero") = datos_path_fichero.Item("Nombre_fichero") + "_base"
                        End If
                    Next

                    ' obtengo los paths de los documentos del dossier y los agrego a la hashtablecompletar el path de destino en el dictionary
                    Dim formato_word As New Formatos_Word(formulario._asunto, formulario._auth_id, formulario._id_cliente)
                    Dim path_cp_wr As New Hashtable
                    ' The returned Hashtable is read by key, not by position. "msgbox" supplies
                    ' the per-circuit message and "ruta_destino" supplies the path of the base
                    ' document.
                    path_cp_wr = formato_word.Generar_Dosier_circuito_base(datos_path_fichero, True)
                    Dim M_box As String = ""
                    Dim L_n_lineas As New List(Of String)
                    Dim L_especificaciones As New List(Of String)
                    Dim L_lineas As New List(Of String)

                    ' A NULL list turns into "" and still splits into one element, so the IsDBNull
                    ' check is what stops an empty entry from being added. "A1,B2" adds two
                    ' entries.
                    For _int = 0 To CRow("L_n_lineas").ToString.Split(","c).Count - 1
                        If Not IsDBNull(CRow("L_n_lineas")) Then
                            L_n_lineas.Add(CRow("L_n_lineas").ToString.Split(","c)(_int))
                        End If
                    Next

                    For _int = 0 To CRow("L_esp_lineas").ToString.Split(","c).Count - 1
                        If Not IsDBNull(CRow("L_esp_lineas")) Then
                            L_especificaciones.Add(CRow("L_esp_lineas").ToString.Split(","c)(_int))
                        End If
                    Next

                    For _int = 0 To CRow("id_lineas").ToString.Split(","c).Count - 1
                        If Not IsDBNull(CRow("id_lineas")) Then
                            L_lineas.Add(CRow("id_lineas").ToString.Split(","c)(_int))
                        End If
                    Next


                    ' recorremos los elementos, buscamos los ficheros para introducirlos en el documento final
                    For Each dr In path_cp_wr
                        ' Hashtable enumeration order is not defined. Each key is therefore tested
                        ' on its own rather than relying on "msgbox" coming first.
                        Dim de As DictionaryEntry = dr
                        If de.Key = "msgbox" Then
                            M_box = de.Value
                        End If

                        If de.Key = "ruta_destino" Then
                            ' generar los excels requeridos PT, Protocolo pruebas, lista faltas y weldingbook
                            Dim id_circuito As Integer = Integer.Parse(CRow("id_circuito"))
                            Dim diccionary_path_excels As New Dictionary(Of Integer, String)
                            Dim upload_ce As New DataTable
                            ' The session variable @id_circuito is set once, and the six-part
                            ' UNION then tags each upload with a fixed id_tipo_fichero. This lets
                            ' the loops below sort them without running separate queries.
                            upload_ce = func.Consulta_datatable("SET @id_circuito=" & id_circuito & ";
SELECT 
92 as id_tipo_fichero 
, id_upload
FROM wm_uploads_circuitos_p_id
WHERE f_eliminar IS NULL AND id_circuito = @id_circuito

UNION

SELECT 
93 as id_tipo_fichero 
, id_upload
FROM wm_uploads_circuitos_isometrico_ddcc
WHERE f_eliminar IS NULL AND id_circuito = @id_circuito

UNION

SELECT 
94 as id_tipo_fichero 
, id_upload
FROM wm_uploads_circuitos_protocolo_pruebas
WHERE f_eliminar IS NULL AND id_circuito = @id_circuito

UNION

SELECT 
95 as id_tipo_fichero 
, id_upload
FROM wm_uploads_circuitos_listado_faltas
WHERE f_eliminar IS NULL AND id_circuito = @id_circuito

UNION

SELECT 
64 as id_tipo_fichero 
, id_upload
FROM wm_uploads_circuitos_check_list_ddcc
WHERE f_eliminar IS NULL AND id_circuito = @id_circuito

UNION

SELECT 
96 as id_tipo_fichero 
, id_upload
FROM wm_uploads_punto_llenado_venteo
WHERE f_eliminar IS NULL AND id_circuito = @id_circuito")
                            Dim _PID As Boolean = False
                            Dim _P_faltas As Boolean = False
                            ' A first pass is needed because slot 3 depends on whether any type-96
                            ' row exists. That has to be known before the second pass chooses
                            ' between type 96 and type 92.
                            For Each _R In upload_ce.Rows
                                If _R("id_tipo_fichero") = 96 Then
                                    _PID = True
                                End If
                                If _R("id_tipo_fichero") = 94 Then
                                    _P_faltas = True
                                End If
                            Next
                            For Each _R In upload_ce.Rows
                                If _R("id_tipo_fichero") = 93 Then
                                    ' The slot keys used here (5, 9, 10, 8 and 3) are what
                                    ' InsertarPDFs receives. Dictionary.Add raises an error on a
                                    ' repeated key, so each file type must appear at most once per
                                    ' circuit.
                                    diccionary_path_excels.Add(5, _R("id_upload"))
                                End If
                                If _R("id_tipo_fichero") = 94 Then
                                    diccionary_path_excels.Add(9, _R("id_upload"))
                                End If
                                If _R("id_tipo_fichero") = 95 Then
                                    diccionary_path_excels.Add(10, _R("id_upload"))
                                End If
                                If _R("id_tipo_fichero") = 64 Then
                                    diccionary_path_excels.Add(8, _R("id_upload"))
                                End If
                                If _PID Then
                                    If _R("id_tipo_fichero") = 96 Then
                                        diccionary_path_excels.Add(3, _R("id_upload"))
                                    End If
                                Else
                                    If _R("id_tipo_fichero") = 92 Then
                                        diccionary_path_excels.Add(3, _R("id_upload"))
                                    End If
                                End If
                            Next
                            ' Generar excels
                            Dim s_e_l As String = New Formatos_Excel(formulario._asunto, formulario._auth_id, formulario._id_cliente).excel_filtrar_lineas_norravex(L_n_lineas, L_especificaciones, CRow("Nombre_fichero"))
                            ' A helper result that contains "Error" counts as a failure, and that
                            ' slot is left out. The same test is used for the welding book, the
                            ' protocol and the merged PDF.
                            If Not s_e_l.Contains("Error") Then
                                diccionary_path_excels.Add(4, s_e_l)
                            End If
                            ' Generar Welding (el formulario de apoyo también se crea en el hilo de la ventana)
                            Dim ensayos_e As Ensayos = formulario.Invoke(New Func(Of Ensayos)(Function() New Ensayos(formulario._asunto,
                                    formulario._auth_id,
                                    formulario._id_cliente)))
                            ' Gets the welding book for this circuit and puts it in slot 6 unless
                            ' the helper reports an error.
                            Dim s_welding_book As String = ensayos_e.Generar_weldingbook_para_dosier(3, id_circuito, False, False)
                            If Not s_welding_book.Contains("Error") Then
                                diccionary_path_excels.Add(6, s_welding_book)
                            End If
                            ' The protocol is generated only when no type-94 upload filled slot 9.
                            ' Otherwise the Add to key 9 would repeat a key.
                            If Not _P_faltas Then
                                ' Generar Protocolo peubas
                                Dim s_pp As String = formulario.generar_Excel_protocolo_pruebas_circuitos(id_circuito, String.Join(",", L_lineas), CRow("Nombre_fichero"))
                                If Not s_pp.Contains("Error") Then
                                    diccionary_path_excels.Add(9, s_pp)
                                End If
                            End If
                            ' generar lista de faltas
                            Dim filtro_ll As String = ""
                            If Not L_lineas.Count = 0 Then
                                filtro_ll = " OR gi.linea IN (" & String.Join(",", L_lineas) & ")"
                                filtro_ll = ""
                            End If
                            Dim l_p_uniones As New List(Of String)
                            ' Each result is built from the route of the first type-70 upload,
                            ' then "/", the report's id_upload and ".pdf". For example, a route
                            ' "R" and id 15 give "R/15.pdf". DISTINCT avoids the same report being
                            ' listed twice when it covers several joints.
                            l_p_uniones = func.consulta_lista_string_campo_definido("SELECT DISTINCT
    CONCAT(
        (
            SELECT t.ruta
            FROM gestorDocumental_gestion_upload g
            INNER JOIN rutas t ON t.id_ruta = g.id_ruta
            WHERE g.id_tipo_fichero = 70
            LIMIT 1
        ),
        '/',
        l.id_upload,
        '.pdf'
    ) AS cod
FROM wm_uploads_informes_laboratorio l

INNER JOIN gstpr_wm_end_requeridos_r_i ri 
        ON ri.id_end_informe = l.id_end_informe
       AND ri.f_eliminar IS NULL

INNER JOIN gstpr_wm_end_requeridos r 
        ON r.id_end_requerido = ri.id_end_requerido
       AND r.f_eliminar IS NULL

WHERE l.f_eliminar IS NULL
  AND r.id_union IN (
        SELECT u.id_union
        FROM gstpr_wm_uniones u
        " & CircuitoSpoolAsignacion.SqlPrefijoTramoUnion(formulario._asunto, "trm") & "
        LEFT JOIN gstpr_wm_isometricos i 
               ON i.id_isometrico = u.id_isometrico
              AND i.f_eliminar IS NULL
        LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi 
               ON gi.id_isometrico = i.id_isometrico
              AND gi.f_eliminar IS NULL
        WHERE u.f_eliminar IS NULL AND (" & CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(id_circuito.ToString(), formulario._asunto, "trm") & filtro_ll & "))", "cod")
                            ' All laboratory report PDFs found above are merged on the server into
                            ' one file named after the circuit, which goes into slot 7.
                            Dim s_lf As String = New GestorDocumental(formulario._asunto,
                                    formulario._auth_id,
                                    formulario._id_cliente, 1).unir_ficheros_pdf_en_servidor(l_p_uniones, CRow("Nombre_fichero"))
                            If Not s_lf.Contains("Error") Then
                                diccionary_path_excels.Add(7, s_lf)
                            End If

                            ' Slot 10 always has an entry. When nothing was uploaded, a fixed file
                            ' name takes its place.
                            If Not diccionary_path_excels.ContainsKey(10) Then
                                diccionary_path_excels.Add(10, "DI-A.01 r3 LISTA DE FALTAS.PDF")
                            End If
                            ' de.Value is the "_base" document. The output path is the same path
                            ' with "_base" removed, which matches the suffix added earlier.
                            formato_word.InsertarPDFs(de.Value, diccionary_path_excels, de.Value.replace("_base", ""))
                        End If

                    Next
                    ' Each circuit adds its Word-generation message on its own line, and the
                    ' accumulated text is shown once after all circuits.
                    resumen = resumen & System.Environment.NewLine & M_box
                Next

                ' The final summary is shown through Invoke so the message box opens on the
                ' window's thread.
                formulario.Invoke(New MethodInvoker(Sub() MsgBox(resumen)))
            End If
        End Function

    End Class

    ''' <summary>
    ''' The caller sets every public field before calling SubirDocumento, because the worker thread
    ''' reads them all directly.
    ''' </summary>
    Friend NotInheritable Class SubidaDocumentoCircuito
        Public func As Funciones
        Public id_tipo_fichero As Integer
        Public circ_sel As Integer
        ''' <summary>
        ''' This field is only ever set to True in this class. A True left over from an earlier call
        ''' therefore stays in effect.
        ''' </summary>
        Public existPic_sp As Boolean
        ''' <summary>
        ''' Holds the upload parameters for GestorDocumental. SubirDocumento adds "id_circuito" to
        ''' it.
        ''' </summary>
        Public var As Hashtable
        Public formulario As Gestion_Circuitos

        ''' <summary>
        ''' Blocks the caller until the upload thread finishes, because of the Join call. Callers
        ''' therefore see the upload as synchronous.
        ''' </summary>
        Friend Sub SubirDocumento()
            Dim nuevoHilo = New Thread(Sub()
                                           ' The name of the target table is read from the
                                           ' document-management setup for this file type, so the
                                           ' same code works for any per-circuit upload table.
                                           Dim tabla_upload As String = func.Consulta_string("SELECT tabla_upload FROM gestorDocumental_gestion_upload WHERE id_tipo_fichero = " & id_tipo_fichero, "tabla_upload")
                                           ' A numeric id_upload means the circuit already has a
                                           ' live row in that table.
                                           If IsNumeric(func.Consulta_string("SELECT id_upload FROM " & tabla_upload & " WHERE f_eliminar IS NULL AND id_circuito = " & circ_sel, "id_upload")) Then
                                               existPic_sp = True
                                           End If

                                           ' si ya existe el id_upload y es igual a 1, le pasamos el insert en 0 y efectuamos un update, si no creamos uno nuevo
                                           Dim tipo_insxupd As Integer = 1
                                           If existPic_sp Then
                                               tipo_insxupd = 0
                                           End If
                                           ' Hashtable.Add raises an error if "id_circuito" is
                                           ' already present. The same var cannot be reused for a
                                           ' second call unless that key is removed first.
                                           var.Add("id_circuito", circ_sel)
                                           Dim g_d As New GestorDocumental(formulario._asunto, formulario._auth_id, formulario._id_cliente, id_tipo_fichero)
                                           ' A result of -1 means the upload was cancelled. Any
                                           ' other value is the id of the new upload.
                                           Dim d_path_id_upload As Integer = g_d.subir_documento(var, tipo_insxupd)
                                           If Not d_path_id_upload = -1 Then
                                               ' insertamos o actualizamos el nuevo path en la tabla designada a id_upload, si esta esta declina que es update. 
                                               If existPic_sp Then
                                                   ' The UPDATE runs only when a row already existed.
                                                   ' For a new row, no statement is run here, and
                                                   ' tipo_insxupd = 1 is passed to subir_documento
                                                   ' instead.
                                                   func.ejecutar_update("UPDATE " & tabla_upload & " SET id_upload = " & d_path_id_upload & " WHERE f_eliminar IS NULL AND id_circuito = " & circ_sel)
                                               End If
                                               MsgBox("Documento subido.")
                                           Else
                                               MsgBox("Proceso cancelado por el usuario.")
                                           End If

                                       End Sub)
            ' Establecer el estado del hilo a STA
            nuevoHilo.SetApartmentState(ApartmentState.STA)
            ' The thread is set to STA before Start because the apartment state cannot be changed
            ' once the thread is running. This lets COM-based UI, such as file dialogs and message
            ' boxes, run on this thread.
            nuevoHilo.Start()
            ' Esperar a que el hilo termine antes de continuar
            nuevoHilo.Join()
        End Sub
    End Class

    Partial Friend NotInheritable Class DatosCircuito
        ''' <summary>
        ''' Helper used to run queries for the circuit identified by id_circuito.
        ''' </summary>
        Public func As Funciones
        Public id_circuito As Integer
        Public formulario As Gestion_Circuitos
    End Class

End Class
