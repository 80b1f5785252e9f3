' Reads and writes business data for work orders (OTs) through the helper queries
' Consulta_datatable, Consulta_string and ejecutar_insert, and writes the results into controls of
' the open "Configurar_ot" form. recuperar_datos_economicos and recuperar_documentacion each find
' that form by name, then look up named controls inside it and fill them. The existe_* functions
' are existence checks, each reporting whether a non-deleted row matches the given keys.
' insert_multiple_tabla and update_multiple_tabla turn a list of field/value hashtables into one
' multi-row MySQL INSERT or upsert; column types come from data_type_schema and the formatted
' values come from valores_after.
Imports System.IO
Imports System.Text

Partial Public Class Funciones

    ''' <summary>
    ''' Totals the estimated, committed and executed cost of one OT and its two hour sums, then
    ''' shows them in five text boxes; it returns True on every path that completes.
    ''' </summary>
    Public Function recuperar_datos_economicos(id_ot As Integer) As Boolean
        Dim todo_bien As Boolean = True
        Dim dt As New DataTable
        ' Each cost CTE sums quantity × unit price over non-deleted rows, and the LEFT JOIN to the
        ' price list makes a line with no price add nothing, because SUM skips NULL. The outer
        ' LEFT JOINs still return the OT row when a CTE has no rows; those columns come back NULL.
        dt = Consulta_datatable("SET @id_ot= " & id_ot & ";
WITH e as (SELECT e.id_ot, SUM(e.c_estimado*p.precio_unitario) as estimado
FROM DodoM_norravex_ce_estimado as e
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=e.id_preciario
WHERE e.f_eliminar IS NULL AND e.id_ot = @id_ot GROUP BY e.id_ot),
c as (SELECT c.id_ot, SUM(c.c_comprometido*p.precio_unitario) as comprometido
FROM DodoM_norravex_ce_comprometido as c
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=c.id_preciario
WHERE c.f_eliminar IS NULL AND c.id_ot = @id_ot GROUP BY c.id_ot),
j as (SELECT j.id_ot, SUM(j.c_ejecutado*p.precio_unitario) as ejecutado
FROM DodoM_norravex_ce_ejecutado as j
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=j.id_preciario
WHERE j.f_eliminar IS NULL AND j.id_ot = @id_ot GROUP BY j.id_ot),
h as (SELECT id_ot, SUM(hr) as hr, SUM(hcl) as hcl
FROM DodoM_partes_horas_datos 
WHERE f_eliminar IS NULL AND id_ot = @id_ot GROUP BY id_ot)
SELECT o.id_ot, e.estimado, c.comprometido, j.ejecutado, h.hr, h.hcl
FROM DodoM_ots as o 
LEFT JOIN e on e.id_ot=o.id_ot
LEFT JOIN c on c.id_ot=o.id_ot
LEFT JOIN j on j.id_ot=o.id_ot
LEFT JOIN h on h.id_ot=o.id_ot
WHERE o.id_ot=@id_ot
GROUP BY o.id_ot;")
        Dim estimado As String = ""
        Dim comprometido As String = ""
        Dim ejecutado As String = ""
        Dim hr As String = ""
        Dim hcl As String = ""
        ' A NULL column leaves its string empty, so the matching box is cleared instead of showing
        ' 0. Non-null values are formatted with two decimals and grouping, for example 1234.5
        ' becomes "1,234.50" (the separators follow the current culture).
        For Each row In dt.Rows
            If Not IsDBNull(row("estimado")) Then
                estimado = Format(CDec(row("estimado")), "##,##0.00")
            End If
            If Not IsDBNull(row("comprometido")) Then
                comprometido = Format(CDec(row("comprometido")), "##,##0.00")
            End If
            If Not IsDBNull(row("ejecutado")) Then
                ejecutado = Format(CDec(row("ejecutado")), "##,##0.00")
            End If
            If Not IsDBNull(row("hr")) Then
                hr = Format(CDec(row("hr")), "##,##0.00")
            End If
            If Not IsDBNull(row("hcl")) Then
                hcl = Format(CDec(row("hcl")), "##,##0.00")
            End If
        Next

        ' If no open form is named "Configurar_ot", f_principal stays a new empty Form, none of
        ' the searches below match, and no box is written.
        Dim f_principal As New Form
        For Each f As Form In Application.OpenForms
            If f.Name = "Configurar_ot" Then
                f_principal = f
                Exit For
            End If
        Next

        Dim tb As New TextBox
        ' Each of the five loops scans the controls that ObtenerControles returns for the form and
        ' writes only the box with the matching name; ResetText runs before the new text is
        ' assigned.
        For Each tb2 In ObtenerControles(Of TextBox)(f_principal)
            If tb2.Name = "tb_estimado" Then
                With (CType(tb2, TextBox))
                    .ResetText()
                    .Text = estimado
                End With
            End If
        Next

        Dim cb As New TextBox
        For Each tb2 In ObtenerControles(Of TextBox)(f_principal)
            If tb2.Name = "tb_comprometido" Then
                With (CType(tb2, TextBox))
                    .ResetText()
                    .Text = comprometido
                End With
            End If
        Next

        Dim ej As New TextBox
        For Each tb2 In ObtenerControles(Of TextBox)(f_principal)
            If tb2.Name = "tb_ejecutado" Then
                With (CType(tb2, TextBox))
                    .ResetText()
                    .Text = ejecutado
                End With
            End If
        Next

        Dim hr1 As New TextBox
        For Each tb2 In ObtenerControles(Of TextBox)(f_principal)
            If tb2.Name = "tb_hr" Then
                With (CType(tb2, TextBox))
                    .ResetText()
                    .Text = hr
                End With
            End If
        Next

        Dim hcl1 As New TextBox
        For Each tb2 In ObtenerControles(Of TextBox)(f_principal)
            If tb2.Name = "tb_hcl" Then
                With (CType(tb2, TextBox))
                    .ResetText()
                    .Text = hcl
                End With
            End If
        Next

        Return todo_bien
    End Function

    ''' <summary>
    ''' Rebuilds the documentation grid of the OT inside the tlp_documentacion layout of the
    ''' gb_documentacion group box; it always returns True.
    ''' </summary>
    Public Function recuperar_documentacion(id_ot As Integer) As Boolean
        Dim todo_bien As Boolean = True

        Dim f_principal As New Form
        For Each f As Form In Application.OpenForms
            If f.Name = "Configurar_ot" Then
                f_principal = f
                Exit For
            End If
        Next

        Dim gb_documentacion As New GroupBox
        For Each g In ObtenerControles(Of GroupBox)(f_principal)
            If g.Name = "gb_documentacion" Then
                gb_documentacion = CType(g, GroupBox)
                Exit For
            End If
        Next
        Dim tlp As New TableLayoutPanel
        For Each t In ObtenerControles(Of TableLayoutPanel)(gb_documentacion)
            If t.Name = "tlp_documentacion" Then
                tlp = CType(t, TableLayoutPanel)
                ' The control already at column 1, row 0 is removed first, so the grid built below
                ' can take that cell when this method runs again for another OT.
                tlp.Controls.Remove(tlp.GetControlFromPosition(1, 0))
                Exit For
            End If
        Next

        Dim dt_documentacion As New DataTable
        dt_documentacion = Consulta_datatable("SET @id_ot= " & id_ot & ";
SELECT id_documento, cod_documento as documento, observaciones
FROM DodoM_norravex_documentacion WHERE id_ot = @id_ot")
        Dim dtg_documentacion As New DataGridView
        ' The grid is built from the query result; the extra arguments are passed unchanged to
        ' crear_datagridview.
        dtg_documentacion = crear_datagridview(dt_documentacion, "dtg_documentacion", 7, "1")
        tlp.Controls.Add(dtg_documentacion, 1, 0)
        ' The new grid starts at column 1, row 0 and spans 4 columns and 3 rows. If no panel
        ' matched, tlp is the new unattached panel, and the grid is never shown.
        tlp.SetColumnSpan(dtg_documentacion, 4)
        tlp.SetRowSpan(dtg_documentacion, 3)
        Return todo_bien
    End Function

    ''' <summary>
    ''' Returns False when any non-deleted client-data row of the OT lacks a description, a tag or a
    ''' supervisor. An OT with no such rows passes as True.
    ''' </summary>
    Public Function datos_necesarios_ot(id_ot As Integer) As Boolean
        Dim todo_bien As Boolean = True
        Dim dt As New DataTable
        ' With no matching supervisor, MySQL CONCAT_WS skips both NULL parts and returns an empty
        ' string, which the "" check below catches.
        dt = Consulta_datatable("SELECT c.*, concat_WS(', ', s.cod_supervisor, s.supervisor) as supervisor FROM DodoM_ots_datos_cliente as c 
LEFT JOIN gstpr_prod_supervisores as s on s.id_supervisor=c.id_supervisor WHERE c.f_eliminar IS NULL AND c.id_ot = " & id_ot & ";")
        For Each row In dt.Rows
            If IsDBNull(row("descripcion")) OrElse row("descripcion") = "" Then
                todo_bien = False
            End If
            If IsDBNull(row("tag")) OrElse row("tag") = "" Then
                todo_bien = False
            End If
            If IsDBNull(row("supervisor")) OrElse row("supervisor") = "" Then
                todo_bien = False
            End If
        Next

        Return todo_bien
    End Function

    ''' <summary>
    ''' Every existe_* function follows one pattern: Consulta_string returns the named column of the
    ''' first match, and a non-empty result means a matching row exists. This one also filters by
    ''' the client id held in _id_cliente.
    ''' </summary>
    Public Function existe_equipo_produccion(cod_equipo As String, id_tipo_equipo As Integer) As Boolean
        Dim todo_bien As Boolean = False
        ' Text codes pass through literal_sql before they are placed in quotes; integer keys are
        ' concatenated directly.
        Dim _id_equipo As String = Consulta_string("SELECT id_equipo FROM DodoM_norravex_equipos WHERE f_eliminar IS NULL AND id_cliente = " & _id_cliente & " AND id_tipo_equipo = " & id_tipo_equipo & " AND cod_equipo = '" & literal_sql(cod_equipo) & "';", "id_equipo")
        If Not _id_equipo = "" Then
            todo_bien = True
        End If
        Return todo_bien
    End Function
    Public Function existe_unidad_contrato(cod_unidad As String) As Boolean
        Dim todo_bien As Boolean = False
        Dim _id_unidad As String = Consulta_string("SELECT id_unidad FROM DodoM_norravex_unidad WHERE f_eliminar IS NULL AND cod_unidad = '" & literal_sql(cod_unidad) & "';", "id_unidad")
        If Not _id_unidad = "" Then
            todo_bien = True
        End If
        Return todo_bien
    End Function
    ''' <summary>
    ''' Checks whether the unit is linked to the given client contract.
    ''' </summary>
    Public Function existe_unidad_contrato_asunto(id_contrato_cliente As Integer, id_unidad As Integer) As Boolean
        Dim todo_bien As Boolean = False
        Dim _id_unidad_contrato As String = Consulta_string("SELECT cu.id_contrato_unidad FROM DodoM_norravex_contrato_unidad as cu
WHERE cu.f_eliminar IS NULL AND cu.id_contrato_cliente = " & id_contrato_cliente & " and cu.id_unidad = " & id_unidad & ";", "id_contrato_unidad")
        If Not _id_unidad_contrato = "" Then
            todo_bien = True
        End If
        Return todo_bien
    End Function
    Public Function existe_fase(cod_fase As String) As Boolean
        Dim todo_bien As Boolean = False
        Dim _id_unidad_contrato As String = Consulta_string("SELECT id_fase FROM DodoM_norravex_fases WHERE f_eliminar IS NULL AND cod_fase = '" & literal_sql(cod_fase) & "';", "id_fase")
        If Not _id_unidad_contrato = "" Then
            todo_bien = True
        End If
        Return todo_bien
    End Function
    ''' <summary>
    ''' A phase counts as available for an equipment type only within the given asunto; all three
    ''' keys must match the same row.
    ''' </summary>
    Public Function existe_fase_tipo_equipo_asunto(id_tipo_equipo As Integer, id_fase As Integer, id_asunto As Integer) As Boolean
        Dim todo_bien As Boolean = False
        Dim _id_fase_tipo_equipo As String = Consulta_string("SELECT id_fase_tipo_equipo FROM DodoM_norravex_fases_tipo_equipo WHERE f_eliminar IS NULL 
AND id_tipo_equipo = " & id_tipo_equipo & " AND id_fase = " & id_fase & " AND id_asunto = " & id_asunto & ";", "id_fase_tipo_equipo")
        If Not _id_fase_tipo_equipo = "" Then
            todo_bien = True
        End If
        Return todo_bien
    End Function
    ''' <summary>
    ''' Checks whether the equipment is already assigned to the contract unit.
    ''' </summary>
    Public Function existe_unidad_equipo_produccion(id_contrato_unidad As Integer, id_equipo As Integer) As Boolean
        Dim todo_bien As Boolean = False
        Dim _id_unidad_equipo As String = Consulta_string("SELECT id_unidad_equipo FROM DodoM_norravex_unidad_equipo WHERE f_eliminar IS NULL 
AND id_contrato_unidad = " & id_contrato_unidad & " AND id_equipo = " & id_equipo & ";", "id_unidad_equipo")
        If Not _id_unidad_equipo = "" Then
            todo_bien = True
        End If
        Return todo_bien
    End Function
    ''' <summary>
    ''' Checks whether the phase has already been applied to that unit-equipment assignment.
    ''' </summary>
    Public Function existe_fase_aplicada_equipo(id_unidad_equipo As Integer, id_fase_tipo_equipo As Integer) As Boolean
        Dim todo_bien As Boolean = False
        Dim _id_fase_aplicada As String = Consulta_string("SELECT id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL AND id_unidad_equipo = " & id_unidad_equipo & " AND id_fase_tipo_equipo = " & id_fase_tipo_equipo & ";", "id_fase_aplicada")
        If Not _id_fase_aplicada = "" Then
            todo_bien = True
        End If
        Return todo_bien
    End Function
    ''' <summary>
    ''' True once at least one non-deleted progress row exists for the applied phase.
    ''' </summary>
    Public Function existe_avance_equipo(id_fase_aplicada As Integer) As Boolean
        Dim todo_bien As Boolean = False
        Dim _id_avance_equipo As String = Consulta_string("SELECT id_avance_equipo FROM DodoM_norravex_avances_equipos WHERE f_eliminar IS NULL AND id_fase_aplicada = " & id_fase_aplicada & ";", "id_avance_equipo")
        If Not _id_avance_equipo = "" Then
            todo_bien = True
        End If
        Return todo_bien
    End Function

    ''' <summary>
    ''' Doubles backslashes first and then single quotes, so "O'Brien" becomes "O''Brien" and "a\b"
    ''' becomes "a\\b". Nothing becomes an empty string.
    ''' </summary>
    Private Shared Function literal_sql(valor As String) As String
        If valor Is Nothing Then Return ""
        Return valor.Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' Walks up the Parent chain from obj and returns the first GroupBox found, which can be obj
    ''' itself. It checks at most 101 levels and returns a new empty GroupBox if none matches.
    ''' </summary>
    Function gb_padre(obj As Object) As GroupBox
        Dim bloque As New GroupBox
        Dim tp As Object = Type.GetTypeCode(obj.GetType())
        Dim i As Integer = 0
        Do
            If TypeOf (obj) Is GroupBox Then
                bloque = obj
                Exit Do
            Else
                obj = CTypeDynamic(obj, obj.GetType)
                ' Parent is read late-bound, so obj may be any control type that exposes it.
                obj = obj.parent
            End If
            i += 1
        Loop While i <= 100

        Return bloque
    End Function

    ''' <summary>
    ''' Builds one INSERT with a VALUES tuple per hashtable in lista_hsh. The list must hold at
    ''' least one row, because the trimming below assumes the text has already been built.
    ''' </summary>
    Public Function insert_multiple_tabla(lista_hsh As List(Of Hashtable), tabla As String) As Integer
        Dim id_nuevo As Integer
        Dim x_hash As New Hashtable
        Dim csc_hsh As New Hashtable
        Dim valores_insert As New List(Of Hashtable)
        x_hash = data_type_schema(tabla)

        Dim _sql_insert As String = Nothing
        Dim campos As String = Nothing
        Dim campo As String = Nothing
        Dim valor As String = Nothing
        Dim arr_insert_valores As New List(Of String)
        Dim valores As String = Nothing
        For i = 0 To lista_hsh.Count - 1
            Dim lista_campos As New Hashtable
            lista_campos = lista_hsh(i)
            ' valores_after returns one hashtable per field, holding its name under "campo" and
            ' its ready-to-insert text under "new"; that text goes into the SQL exactly as given.
            valores_insert = valores_after(x_hash, csc_hsh, lista_campos, "insert")
            ' Column names are taken from the first row only, so every row must yield the same
            ' fields in the same order.
            If i = 0 Then
                For j = 0 To valores_insert.Count - 1
                    Dim val_hsh As New Hashtable
                    val_hsh = valores_insert(j)
                    campo = Nothing
                    For Each dtentry As DictionaryEntry In val_hsh
                        If dtentry.Key = "campo" Then
                            campo = dtentry.Value
                        End If

                    Next
                    ' Columns and values are both built by prepending, so the two lists come out
                    ' in the same reversed order. For fields a, b, c with values 1, 2, 3, this
                    ' gives "`c`, `b`, `a`" and "(3, 2, 1)".
                    campos = "`" & campo & "`, " & campos
                Next
            End If
            For j = 0 To valores_insert.Count - 1
                Dim val_hsh As New Hashtable
                val_hsh = valores_insert(j)
                valor = Nothing
                For Each dtentry As DictionaryEntry In val_hsh

                    If dtentry.Key = "new" Then
                        valor = dtentry.Value
                    End If

                Next
                valores = valor & ", " & valores
            Next
            ' Drops the trailing ", " before wrapping the row in parentheses. The ", " added after
            ' the tuple separates it from the next row, and the last one is trimmed after the
            ' loop.
            valores = "(" & valores.Substring(0, valores.Length - 2) & "), "
            arr_insert_valores.Add(valores)
            valores = Nothing
        Next
        campos = campos.Substring(0, campos.Length - 2)
        valores = ""
        For Each va In arr_insert_valores
            valores = valores & va
        Next
        valores = valores.Substring(0, valores.Length - 2)

        ' Set before the Try block, so a failed insert returns -1.
        id_nuevo = -1
        Dim error_code As New Integer
        Dim esTablaIsometricos As Boolean = tabla.Equals("gstpr_wm_isometricos", StringComparison.OrdinalIgnoreCase) OrElse tabla.Equals("gstpr_wm_revision_isometrico", StringComparison.OrdinalIgnoreCase)
        Try

            _sql_insert = "INSERT INTO " & tabla & " (" & campos & ") VALUES " & valores & ";"
            If esTablaIsometricos Then
                RegistrarTrazaSqlIsometricos(tabla, _sql_insert)
            End If


            ' A single row goes through ejecutar_insert and several rows go through
            ' ejecutar_insert_para_multiples; the value each returns becomes the result.
            If lista_hsh.Count = 1 Then
                id_nuevo = ejecutar_insert(_sql_insert)
            Else
                id_nuevo = ejecutar_insert_para_multiples(_sql_insert)
            End If
        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            ' Records the failed statement and the exception message in cptcn_log under the
            ' current user id. Single quotes are turned into double quotes so both texts fit
            ' inside the quoted literals.
            ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & _sql_insert.Replace("'", """") & "', '" & ex.Message.Replace("'", """") & "', " & _auth_id & ", Now())")
        End Try
        Return id_nuevo
    End Function

    ''' <summary>
    ''' Appends one timestamped line per statement to a log file in a fixed local folder, creating
    ''' the folder if needed. Line breaks inside the SQL are flattened to spaces so each statement
    ''' stays on one line.
    ''' </summary>
    Private Sub RegistrarTrazaSqlIsometricos(tabla As String, sql As String)
        Try
            Dim _dir As String = "C:\Solvirel_dodom\logs"
            If Not Directory.Exists(_dir) Then Directory.CreateDirectory(_dir)

            Dim _path_traza As String = Path.Combine(_dir, "debug_sql_isometricos.log")
            Dim _sql_linea As String = sql.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ")
            Dim _linea As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " | " & tabla & " | " & _sql_linea
            File.AppendAllText(_path_traza, _linea & Environment.NewLine, Encoding.UTF8)
        Catch
            'No interrumpir flujo operativo por fallo de log.
        End Try
    End Sub

    ''' <summary>
    ''' Inserts all rows in one statement; when a row hits an existing unique or primary key, it
    ''' updates that row instead. The result is whatever ejecutar_insert returns, or 0 if an
    ''' exception is caught.
    ''' </summary>
    Public Function update_multiple_tabla(lista_hsh As List(Of Hashtable), tabla As String, campo_id As String, tabla_vbu As DataTable) As Integer
        Dim chosen_id As Integer
        Dim sql As String = ""
        Try
            Dim x_hash As New Hashtable
            Dim csc_hsh As New Hashtable
            Dim valores_update As New List(Of Hashtable)
            x_hash = data_type_schema(tabla)


            Dim i_hsh As New Hashtable
            Dim arr_update_campos As New List(Of String)
            Dim campos_update As String = ""
            Dim arr_update_duplicates As New List(Of String)
            Dim duplicate_update As String = ""
            Dim arr_update_valores As New List(Of String)
            Dim valores_update_dup As String = ""
            Dim arr_union_valores As New List(Of String)

            For i = 0 To lista_hsh.Count - 1
                i_hsh = lista_hsh(i)
                valores_update = valores_after(x_hash, csc_hsh, i_hsh, "update")

                ' As in insert_multiple_tabla, the first row alone fixes the column list and its
                ' matching "col = VALUES(col)" assignments. Here the order is kept as returned
                ' rather than reversed.
                If i = 0 Then
                    For j = 0 To valores_update.Count - 1
                        Dim hsh_new As New Hashtable
                        hsh_new = valores_update(j)
                        For Each dtentry As DictionaryEntry In hsh_new
                            If dtentry.Key = "campo" Then
                                arr_update_campos.Add("`" & dtentry.Value & "`")
                                arr_update_duplicates.Add(" `" & dtentry.Value & "` = VALUES(`" & dtentry.Value & "`)")
                            End If

                        Next
                    Next
                    campos_update = String.Join(", ", arr_update_campos)
                    duplicate_update = String.Join(", ", arr_update_duplicates)
                End If
                For j = 0 To valores_update.Count - 1
                    Dim hsh_new As New Hashtable
                    hsh_new = valores_update(j)
                    For Each dtentry As DictionaryEntry In hsh_new

                        If dtentry.Key = "new" Then
                            arr_update_valores.Add(dtentry.Value)
                        End If

                    Next
                Next
                ' Each row becomes " (v1,v2,…)"; the list is cleared after each row so its values
                ' do not carry into the next tuple.
                valores_update_dup = " (" & String.Join(",", arr_update_valores) & ")"
                arr_union_valores.Add(valores_update_dup)
                arr_update_valores.Clear()
            Next

            ' Setting campo_id to LAST_INSERT_ID(campo_id) on a duplicate makes MySQL's
            ' LAST_INSERT_ID report the key of the existing row instead of leaving it unchanged.
            ' For example, with fields id and nombre this produces "... (`id`, `nombre`) VALUES
            ' (1,'a'),(2,'b') ON DUPLICATE KEY UPDATE `id` = LAST_INSERT_ID(`id`),  `id` =
            ' VALUES(`id`),  `nombre` = VALUES(`nombre`);".
            sql = "INSERT IGNORE INTO " & tabla & " (" & campos_update & ") VALUES " & String.Join(",", arr_union_valores) & " ON DUPLICATE KEY UPDATE `" & campo_id & "` = LAST_INSERT_ID(`" & campo_id & "`), " & duplicate_update & ";"
            chosen_id = ejecutar_insert(sql)

        Catch ex As Exception
            MsgBox("Excepcion: " & ex.Message)
            ' Logs the failed statement the same way as insert_multiple_tabla; if the failure
            ' happened before sql was built, an empty description is stored.
            Dim _sql_insert As String = "INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & sql.Replace("'", """") & "', '" & ex.Message.Replace("'", """") & "', " & _auth_id & ", Now())"
            ejecutar_insert(_sql_insert)

        End Try
        Return chosen_id
    End Function

End Class
