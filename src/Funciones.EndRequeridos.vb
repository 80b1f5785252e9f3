' Reads and writes the gstpr_wm_end_requeridos rows that pair a union with an end, the r_i rows
' that tie each of them to a remesa and an informe, and the per-sector results in
' gstpr_wm_end_sectores, and builds a 3x3 label grid for numbered values. end_requeridos and
' end_requeridos_r_i work as a chain: the first adds id_end_requerido to each row hashtable, and
' the second reads that key to add the r_i, informe and remesa ids. The write methods set
' liberado, cerrado, the informe link and sector results, and anular_ensayo_de_informe sets them
' back. Every query skips rows with f_eliminar set, and every DataTable written carries e_crear
' and f_crear filled with _auth_id and Now.
Partial Public Class Funciones

    ''' <summary>
    ''' Returns one clone per input hashtable, in input order, each with an added id_end_requerido
    ''' taken from a live gstpr_wm_end_requeridos row, or Nothing when no row has that exact
    ''' union/end pair. Inputs must not already hold id_end_requerido, since Hashtable.Add rejects
    ''' an existing key.
    ''' </summary>
    Public Function end_requeridos(lista As List(Of Hashtable)) As List(Of Hashtable)
        Dim lista_requeridos As New List(Of Hashtable)
        ' The distinct union and end values gathered here become the two IN lists of a single
        ' query, so the table is read once for the whole list rather than once per element.
        Dim lista_unions As New List(Of String)
        Dim lista_ends As New List(Of String)
        For Each temp As Hashtable In lista
            Dim ensayos As System.Collections.IDictionaryEnumerator = temp.GetEnumerator()
            While ensayos.MoveNext()
                Dim elemento As DictionaryEntry = ensayos.Current
                If elemento.Key = "union" Then
                    If Not lista_unions.Contains(elemento.Value) Then
                        lista_unions.Add(elemento.Value)
                    End If
                End If
                If elemento.Key = "end" Then
                    If Not lista_ends.Contains(elemento.Value) Then
                        lista_ends.Add(elemento.Value)
                    End If
                End If
            End While
        Next
        Dim dt_requeridos_ri As New DataTable
        ' With either list empty no query runs; dt_requeridos_ri stays an empty table, so every
        ' element later receives Nothing.
        If lista_unions.Count > 0 AndAlso lista_ends.Count > 0 Then
            ' The two IN filters return every cross combination of the collected values, not only
            ' the pairs present in the input; the exact pair is checked in the loop below.
            dt_requeridos_ri = Consulta_datatable("SELECT id_end_requerido, id_union, id_end FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL 
AND id_union IN (" & String.Join(",", lista_unions) & ") AND id_end IN (" & String.Join(",", lista_ends) & ");")
        End If
        Dim existe As Boolean = False
        For Each temp As Hashtable In lista
            Dim requerido As New Hashtable
            ' Hashtable.Clone makes a shallow copy, so the new key goes on the copy and the
            ' caller's hashtable keeps its original keys.
            requerido = temp.Clone
            existe = False
            For Each row As DataRow In dt_requeridos_ri.Rows
                ' Takes the first row whose pair matches this element exactly. Example: inputs
                ' (union 5, end 2) and (union 7, end 3) query union IN (5,7) AND end IN (2,3); a
                ' returned row (5,3) matches neither element and is passed over.
                If row("id_union") = temp("union") And row("id_end") = temp("end") Then
                    requerido.Add("id_end_requerido", row("id_end_requerido"))
                    lista_requeridos.Add(requerido)
                    existe = True
                    Exit For
                End If
            Next
            If existe = False Then
                requerido.Add("id_end_requerido", Nothing)
                lista_requeridos.Add(requerido)
                existe = False
            End If
        Next

        Return lista_requeridos
    End Function

    ''' <summary>
    ''' Takes the output of end_requeridos and returns a clone of each hashtable that has an
    ''' id_end_requerido key, with id_end_requerido_r_i, id_end_informe and id_end_remesa added from
    ''' the first matching r_i row. Hashtables lacking that key are left out of the result.
    ''' </summary>
    Public Function end_requeridos_r_i(lista_req As List(Of Hashtable)) As List(Of Hashtable)
        Dim lista_requeridos As New List(Of Hashtable)
        Dim lista_req_id As New List(Of String)
        For Each temp As Hashtable In lista_req
            Dim ensayos As System.Collections.IDictionaryEnumerator = temp.GetEnumerator()
            While ensayos.MoveNext()
                Dim elemento As DictionaryEntry = ensayos.Current
                ' Only non-null ids go into the IN list; elements whose id is Nothing get three
                ' Nothing values further down without needing the query.
                If elemento.Key = "id_end_requerido" And Not IsNothing(elemento.Value) Then
                    lista_req_id.Add(elemento.Value)
                End If
            End While
        Next
        Dim dt_requeridos_ri As New DataTable
        If lista_req_id.Count <> 0 Then
            ' The f_eliminar filters for remesas and informes sit in the LEFT JOIN conditions, so
            ' an r_i row whose remesa or informe is soft-deleted is still returned, with DBNull in
            ' that column, which the loop turns into Nothing.
            dt_requeridos_ri = Consulta_datatable("SELECT ri.id_end_requerido_r_i, ri.id_end_requerido, i.id_end_informe, m.id_end_remesa 
FROM gstpr_wm_end_requeridos_r_i as ri LEFT JOIN gstpr_wm_end_remesas as m on m.id_end_remesa=ri.id_end_remesa and m.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes as i on i.id_end_informe=ri.id_end_informe and i.f_eliminar IS NULL WHERE ri.f_eliminar IS NULL AND ri.id_end_requerido IN (" & String.Join(",", lista_req_id) & ");")
        End If
        For Each temp As Hashtable In lista_req
            Dim ensayos As System.Collections.IDictionaryEnumerator = temp.GetEnumerator()
            While ensayos.MoveNext()
                Dim elemento As DictionaryEntry = ensayos.Current
                If elemento.Key = "id_end_requerido" Then
                    Dim requerido As New Hashtable
                    requerido = temp.Clone
                    ' A non-null id with no matching r_i row still yields a clone, but without the
                    ' three added keys, so callers cannot assume they are present.
                    If Not IsNothing(elemento.Value) Then
                        For Each row As DataRow In dt_requeridos_ri.Rows
                            If row("id_end_requerido") = elemento.Value Then
                                requerido.Add("id_end_requerido_r_i", row("id_end_requerido_r_i"))
                                If Not IsDBNull(row("id_end_informe")) Then
                                    requerido.Add("id_end_informe", row("id_end_informe"))
                                Else
                                    requerido.Add("id_end_informe", Nothing)
                                End If
                                If Not IsDBNull(row("id_end_remesa")) Then
                                    requerido.Add("id_end_remesa", row("id_end_remesa"))
                                Else
                                    requerido.Add("id_end_remesa", Nothing)
                                End If
                                Exit For
                            End If
                        Next
                    Else
                        requerido.Add("id_end_requerido_r_i", Nothing)
                        requerido.Add("id_end_informe", Nothing)
                        requerido.Add("id_end_remesa", Nothing)
                    End If
                    lista_requeridos.Add(requerido)
                End If
            End While
        Next
        Return lista_requeridos
    End Function

    ''' <summary>
    ''' True when the live characteristics row of the union gives a diameter text that parses as an
    ''' integer; otherwise False.
    ''' </summary>
    Public Function existe_diametro_union(id_union As Integer) As Boolean
        Dim resultado As Boolean = False
        Dim result As String = Consulta_string("SELECT diametro FROM gstpr_wm_datos_caracteristicas_union_generales WHERE f_eliminar IS NULL AND id_union = " & id_union, "diametro")
        If result <> "" AndAlso IsNumeric(Integer.Parse(result)) Then
            resultado = True
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the id of the live requirement for the union/end pair, or -1 when the lookup yields
    ''' no value.
    ''' </summary>
    Public Function id_end_requerido(id_union As Integer, id_end As Integer) As Integer
        Dim resultado As Integer = -1
        Dim result As String = Consulta_string("SELECT id_end_requerido FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_union = " & id_union & " AND id_end = " & id_end, "id_end_requerido")
        If result <> "" AndAlso IsNumeric(Integer.Parse(result)) Then
            resultado = result
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' The parameter has no declared type and is concatenated into the SQL as given; the result is
    ''' -1 when no live r_i row comes back.
    ''' </summary>
    Public Function obtener_id_end_requerido_r_i(id_end_requerido) As Integer
        Dim resultado As Integer = -1
        Dim result As String = Consulta_string("SELECT id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i WHERE f_eliminar IS NULL AND id_end_requerido = " & id_end_requerido, "id_end_requerido_r_i")
        If result <> "" AndAlso IsNumeric(Integer.Parse(result)) Then
            resultado = result
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Returns one hashtable per union/end pair among the given union ids, with r_i and sector ids
    ''' from LEFT JOINs that are null in the query result when no link exists. GROUP BY id_union,
    ''' id_end keeps a single row per pair even when a requirement has several r_i or sector rows;
    ''' no rows gives an empty list.
    ''' </summary>
    Public Function union_requerido_end_req_ri(id_union As List(Of String)) As List(Of Hashtable)
        Dim lista As New List(Of Hashtable)
        Dim sql As String = "SELECT r.id_union, r.id_end_requerido, ri.id_end_requerido_r_i, r.id_end, s.id_end_sector FROM gstpr_wm_end_requeridos as r 
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido and ri.f_eliminar is null 
LEFT JOIN gstpr_wm_end_sectores as s on s.id_end_requerido=r.id_end_requerido and s.f_eliminar is null 
WHERE r.f_eliminar is null and r.id_union IN (" & String.Join(",", id_union) & ") GROUP BY id_union, id_end;"
        Dim dt As New DataTable
        dt = Consulta_datatable(sql)
        If dt.Rows.Count > 0 Then
            For Each row As DataRow In dt.Rows
                lista = crear_list_of_hashtable_desde_datatable(dt)
            Next
        End If
        Return lista
    End Function

    ''' <summary>
    ''' r_i chooses the filter: 0 needs a remesa and no informe, 1 needs cerrado '1', 2 needs
    ''' cerrado '0' plus a remesa and no informe; any other value adds no filter, so any live r_i
    ''' row of the requirement counts.
    ''' </summary>
    Public Function existe_end_requerido_r_i(r_i As Integer, id_end_requerido As Integer) As Boolean
        Dim resultado As Boolean = False
        Dim filtro As String = ""
        If r_i = 0 Then
            filtro = " AND id_end_remesa IS NOT NULL AND id_end_informe IS NULL"
        ElseIf r_i = 1 Then
            filtro = " AND cerrado = '1' "
        ElseIf r_i = 2 Then
            filtro = " AND cerrado = '0' AND id_end_remesa IS NOT NULL AND id_end_informe IS NULL"
        End If
        Dim result As String = Consulta_string("SELECT id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i WHERE f_eliminar IS NULL AND id_end_requerido = " & id_end_requerido & filtro, "id_end_requerido_r_i")
        If result <> "" AndAlso IsNumeric(Integer.Parse(result)) Then
            resultado = True
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' True when a live sector row with resultado 1 exists for this requirement, r_i id and sector;
    ''' here r_i is matched against id_end_requerido_r_i rather than used as a mode as in
    ''' existe_end_requerido_r_i.
    ''' </summary>
    Public Function existe_end_sectores(r_i As Integer, id_end_requerido As Integer, id_sector_rx As Integer) As Boolean
        Dim resultado As Boolean = False
        Dim result As String = Consulta_string("SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL AND resultado = 1 AND id_end_requerido = " & id_end_requerido & " AND id_end_requerido_r_i = " & r_i & " AND id_sector_rx = " & id_sector_rx, "id_end_sector")
        If result <> "" AndAlso IsNumeric(Integer.Parse(result)) Then
            resultado = True
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Finds the requirement's r_i row that has no informe yet, which update_informe_requerido_r_i
    ''' then links; -1 when none is returned.
    ''' </summary>
    Public Function calculo_id_end_requerido_r_i(id_end_requerido As Integer) As Integer
        Dim resultado As Integer = -1
        Dim result As String = Consulta_string("SELECT id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i WHERE f_eliminar IS NULL AND id_end_requerido = " & id_end_requerido & " AND id_end_informe IS NULL ", "id_end_requerido_r_i")
        If result <> "" AndAlso IsNumeric(Integer.Parse(result)) Then
            resultado = result
        End If
        Return resultado
    End Function

    ''' <summary>
    ''' Sets liberado to "1" on the given requirement row and returns the id reported by
    ''' update_insert_select_tabla.
    ''' </summary>
    Public Function update_requerido(id_requerido As Integer) As Integer

        Dim dt_requeridos As New DataTable
        dt_requeridos.Columns.Add("liberado")
        dt_requeridos.Columns.Add("e_crear")
        dt_requeridos.Columns.Add("f_crear")
        dt_requeridos.Rows.Add("1", _auth_id, Now)
        id_requerido = update_insert_select_tabla(dt_requeridos, "gstpr_wm_end_requeridos", "id_end_requerido", id_requerido)

        Return id_requerido
    End Function

    ''' <summary>
    ''' Links an informe to the requirement's r_i row and closes it. If an r_i row already points at
    ''' this informe, its highest id is returned and nothing is written, so repeating a call with
    ''' the same pair writes only once.
    ''' </summary>
    Public Function update_informe_requerido_r_i(id_requerido As Integer, id_informe As Integer) As Integer
        Dim id_requerido_ri As Integer
        Dim result As String = Consulta_string("SELECT MAX(id_end_requerido_r_i) as id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i WHERE f_eliminar IS NULL AND id_end_requerido = " & id_requerido & " AND id_end_informe = " & id_informe, "id_end_requerido_r_i")
        If result = "" Then
            id_requerido_ri = -1
        Else
            id_requerido_ri = Integer.Parse(result)
        End If
        If id_requerido_ri = -1 Then
            ' Otherwise the r_i row still without an informe is the one given the informe id and
            ' cerrado "1".
            id_requerido_ri = calculo_id_end_requerido_r_i(id_requerido)
            Dim dt_requeridos As New DataTable
            dt_requeridos.Columns.Add("id_end_informe")
            dt_requeridos.Columns.Add("cerrado")
            dt_requeridos.Columns.Add("e_crear")
            dt_requeridos.Columns.Add("f_crear")
            dt_requeridos.Rows.Add(id_informe, "1", _auth_id, Now)
            id_requerido_ri = update_insert_select_tabla(dt_requeridos, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", id_requerido_ri)
        End If
        Return id_requerido_ri
    End Function

    ''' <summary>
    ''' Creates a sector row with resultado "0" for the requirement and sector; update_sectores and
    ''' end_liberado later read these rows.
    ''' </summary>
    Public Function insert_sectores(id_requerido As Integer, id_sector_rx As Integer) As Integer
        Dim dt As New DataTable
        dt.Columns.Add("id_end_requerido")
        dt.Columns.Add("id_sector_rx")
        dt.Columns.Add("resultado")
        dt.Columns.Add("e_crear")
        dt.Columns.Add("f_crear")
        dt.Rows.Add(id_requerido, id_sector_rx, "0", _auth_id, Now)
        Return insert_tabla(dt, "gstpr_wm_end_sectores")
    End Function

    Public Function update_sectores(id_requerido As Integer, id_end_requerido_r_i As Integer, resultado As Integer, id_sector_rx As Integer, todos As Integer) As Integer
        Dim id_sectores As Integer
        If todos = 0 Then
            id_sectores = Consulta_string("SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL 
AND id_sector_rx = " & id_sector_rx & " AND id_end_requerido = " & id_requerido, "id_end_sector")
        End If
        Dim dt_sectores As New DataTable
        dt_sectores.Columns.Add("id_end_requerido_r_i")
        dt_sectores.Columns.Add("resultado")
        dt_sectores.Columns.Add("e_crear")
        dt_sectores.Columns.Add("f_crear")

        dt_sectores.Rows.Add(id_end_requerido_r_i, resultado, _auth_id, Now)

        If todos = 0 Then
            id_sectores = update_insert_select_tabla(dt_sectores, "gstpr_wm_end_sectores", "id_end_sector", id_sectores)
        ElseIf todos = 1 Then
            Dim dt_select As New DataTable
            dt_select = Consulta_datatable("SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL AND resultado = 0 AND id_end_requerido = " & id_requerido)
            For Each row As DataRow In dt_select.Rows
                id_sectores = update_insert_select_tabla(dt_sectores, "gstpr_wm_end_sectores", "id_end_sector", row("id_end_sector"))
            Next
        End If

        Return id_sectores
    End Function

    ''' <summary>
    ''' Returns 1 when every sector of the requirement has passed, else 0; a requirement with no
    ''' sector rows gives 0.
    ''' </summary>
    Public Function end_liberado(id_requerido As Integer) As Integer

        Dim liberado As Integer = 0
        Dim dt_resultados As New DataTable
        ' The window MAX per id_sector_rx plus DISTINCT leaves one row per sector holding its best
        ' result, so a sector counts as passed if any of its rows has resultado 1. Example: sector
        ' 10 with rows 0 and 1 and sector 11 with row 0 give maxes 1 and 0; suma is 1 of 2, so
        ' liberado stays 0.
        dt_resultados = Consulta_datatable("SELECT DISTINCT id_sector_rx, MAX(resultado) over w as resultado FROM gstpr_wm_end_sectores
WHERE f_eliminar IS NULL AND id_end_requerido = " & id_requerido & " window w as (PARTITION BY id_sector_rx)")
        Dim suma As Integer = 0
        If dt_resultados.Rows.Count <> 0 Then
            For Each row As DataRow In dt_resultados.Rows
                If row("resultado") = 1 Then
                    suma += 1
                End If
            Next
            If suma = dt_resultados.Rows.Count Then
                liberado = 1
            Else
                liberado = 0
            End If
        End If

        Return liberado
    End Function

    ''' <summary>
    ''' Undoes an informe on a requirement in three writes: liberado back to 0, the r_i row reopened
    ''' with cerrado 0 and its informe cleared, and its sectors reset to resultado 0 and detached
    ''' from the r_i row. Every step runs even after an earlier one returns 0; any such 0 makes the
    ''' result False.
    ''' </summary>
    Public Function anular_ensayo_de_informe(id_end_requerido As Integer, id_end_requerido_ri As Integer) As Boolean

        Dim resul As Boolean = True

        ' UPDATE REQUERIDO
        Dim dt_requeridos As New DataTable
        dt_requeridos.Columns.Add("liberado")
        dt_requeridos.Columns.Add("e_crear")
        dt_requeridos.Columns.Add("f_crear")
        dt_requeridos.Rows.Add(0, _auth_id, Now)
        id_end_requerido = update_insert_select_tabla(dt_requeridos, "gstpr_wm_end_requeridos", "id_end_requerido", id_end_requerido)
        If id_end_requerido = 0 Then
            resul = False
        End If

        ' UPDATE REQUERIDO REMESA INFORME
        Dim dt_req_ri As New DataTable
        dt_req_ri.Columns.Add("cerrado")
        dt_req_ri.Columns.Add("id_end_informe")
        dt_req_ri.Columns.Add("e_crear")
        dt_req_ri.Columns.Add("f_crear")
        dt_req_ri.Rows.Add(0, "Null", _auth_id, Now)
        id_end_requerido_ri = update_insert_select_tabla(dt_req_ri, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i", id_end_requerido_ri)
        If id_end_requerido_ri = 0 Then
            resul = False
        End If

        ' UPDATE SECTORES 
        Dim dt_sectores As New DataTable
        ' Sectors are found through the r_i id returned by the previous write, and selected before
        ' the loop clears their id_end_requerido_r_i, after which this filter would no longer
        ' match them.
        dt_sectores = Consulta_datatable("SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL AND id_end_requerido_r_i = " & id_end_requerido_ri)
        If dt_sectores.Rows.Count > 0 Then
            For Each row As DataRow In dt_sectores.Rows
                Dim id_sector As Integer = row("id_end_sector")
                Dim dt_sects As New DataTable
                dt_sects.Columns.Add("resultado")
                dt_sects.Columns.Add("id_end_requerido_r_i")
                dt_sects.Columns.Add("e_crear")
                dt_sects.Columns.Add("f_crear")
                dt_sects.Rows.Add(0, "Null", _auth_id, Now)
                id_sector = update_insert_select_tabla(dt_sects, "gstpr_wm_end_sectores", "id_end_sector", id_sector)
                If id_sector = 0 Then
                    resul = False
                End If
            Next
        End If

        Return resul

    End Function

    ''' <summary>
    ''' Builds a 3x3 TableLayoutPanel of labels numbered 1 to 9 row by row, each filled from
    ''' hsh_valores by its number and named nombre plus "_" plus that number.
    ''' </summary>
    Public Function crear_tlp_datos(hsh_valores As Hashtable, nombre As String) As TableLayoutPanel
        Dim tlp As New TableLayoutPanel
        tlp.Location = New Point(1, 1)
        tlp.Name = "tlp_datos"
        tlp.ColumnCount = 3
        tlp.RowCount = 3
        tlp.AutoSizeMode = AutoSizeMode.GrowAndShrink
        tlp.BackColor = SystemColors.Window
        tlp.AutoSize = True
        tlp.Tag = 0
        Dim contador As Integer
        ' Fixed 25-pixel columns and rows together with AutoSize and GrowAndShrink let the cells
        ' set the panel's size.
        For i As Integer = 0 To tlp.ColumnCount - 1
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 25))
        Next
        For i As Integer = 0 To tlp.RowCount - 1
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Next
        tlp.Dock = DockStyle.Fill
        tlp.BorderStyle = BorderStyle.Fixed3D
        contador = 1
        For fila As Integer = 0 To 2
            For columna As Integer = 0 To 2
                ' -1 marks a number absent from hsh_valores, so a stored value of -1 also shows as
                ' an empty cell.
                Dim valor As Integer = -1
                Dim lbl As New Label
                Dim texto_tooltip As String
                Dim valores As System.Collections.IDictionaryEnumerator = hsh_valores.GetEnumerator()
                ' Scans for the key equal to contador. Example: hsh_valores {2: 7} puts "7" in row
                ' 0, column 1, in a label named nombre & "_2", and leaves the other eight cells
                ' empty.
                While valores.MoveNext()
                    Dim elemento As DictionaryEntry = valores.Current
                    If elemento.Key = contador Then
                        valor = elemento.Value
                        Exit While
                    End If
                End While
                lbl = crear_cuadro_herramienta(4, nombre & "_" & contador, IIf(valor = -1, "", valor), contador, 1)
                ' Each label gets its own ToolTip with the text for its position and a Click
                ' handler wired to desglose_tlps_de_datos.
                Dim tt As New ToolTip
                texto_tooltip = tooltip_orden_tlp_datos(contador)
                tt.SetToolTip(lbl, texto_tooltip)
                lbl.Padding = New Padding(0)
                AddHandler lbl.Click, AddressOf desglose_tlps_de_datos
                tlp.Controls.Add(lbl, columna, fila)
                contador += 1
            Next
        Next
        Return tlp
    End Function

End Class
