' Builds SQL column and value lists from a table's schema, detects which columns of a new record
' differ from the stored row, renders values as SQL literal text, and copies a record with INSERT
' ... SELECT; it also builds WinForms table panels, a red-bordered group box paint handler and a
' three-button toolbar. In duplicar_registro_tabla, column types from data_type_schema, the stored
' row from valores_before_update and the new row from valores_news feed valores_after, whose
' per-column entries decide whether anything is inserted. Column lists built by prepending come
' out in reverse schema order, and each value list pairs with its field list only because both are
' built the same way. string_campos_schema shares a per-table cache guarded by _schemaCacheLock.
Imports System.Data.OleDb
Imports System.Collections
Imports System.Runtime.InteropServices
Imports System.Globalization

Partial Public Class Funciones

    '-----------------------------------------------
    Public Function string_campos_schema(tabla As String, campo_id As String) As String
        ' The cache key combines table and excluded column, so the same table asked with a
        ' different id column gets its own entry.
        Dim clave As String = tabla & "|" & campo_id

        Dim text_campos As String
        ' The lock is held only for the lookup and later for the store, not during the query, so
        ' two callers missing at once both query and both write the same key.
        SyncLock _schemaCacheLock
            Dim cached As String = Nothing
            If _cacheStringCamposSchema.TryGetValue(clave, cached) Then
                Return cached
            End If
        End SyncLock
        Dim dt_campos As New DataTable
        dt_campos = Consulta_datatable("SELECT COLUMN_NAME, DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='intranet' and IS_GENERATED = 'NEVER' AND TABLE_NAME = '" & tabla & "'")
        If dt_campos Is Nothing Then Return ""
        text_campos = ""
        ' Each name is prepended with its closing and next opening backtick, so the order is
        ' reversed: with columns a, b and the id excluded, the text grows from "a`, `" to "b`,
        ' `a`, `".
        For Each row As DataRow In dt_campos.Rows
            If Not row.Item("COLUMN_NAME") = campo_id Then
                text_campos = row.Item("COLUMN_NAME") & "`, `" & text_campos
            End If
        Next
        ' Cutting the last three characters removes ", `" and leaves "b`, `a`"; the leading
        ' backtick added next gives "`b`, `a`".
        text_campos = text_campos.Substring(0, text_campos.Length - 3)
        text_campos = "`" & text_campos
        SyncLock _schemaCacheLock
            _cacheStringCamposSchema(clave) = text_campos
        End SyncLock
        Return text_campos
    End Function

    ''' <summary>
    ''' Same column list without backticks or caching, joined by ", " so duplicar_registro_tabla can
    ''' split it back on that separator; columns a, b give "b, a".
    ''' </summary>
    Public Function string_campos_schema2(tabla As String, campo_id As String) As String
        Dim dt_campos As New DataTable
        dt_campos = Consulta_datatable("SELECT COLUMN_NAME, DATA_TYPE FROM information_schema.COLUMNS WHERE TABLE_SCHEMA='intranet' and IS_GENERATED = 'NEVER' AND TABLE_NAME = '" & tabla & "'")
        If dt_campos Is Nothing Then Return ""
        Dim text_campos As String
        text_campos = ""
        For Each row As DataRow In dt_campos.Rows
            If Not row.Item("COLUMN_NAME") = campo_id Then
                text_campos = row.Item("COLUMN_NAME") & ", " & text_campos
            End If
        Next
        text_campos = text_campos.Substring(0, text_campos.Length - 2)
        Return text_campos
    End Function

    ''' <summary>
    ''' Reads the live (f_eliminar IS NULL) row with the given id and maps each column name to its
    ''' text, so a NULL column is stored as "".
    ''' </summary>
    Public Function valores_before_update(tabla As String, campo_id As String, id As Integer) As Hashtable
        Dim hsh_antes As New Hashtable
        Dim dt_actual As New DataTable
        dt_actual = Consulta_datatable("SELECT * FROM " & tabla & " WHERE f_eliminar IS NULL AND " & campo_id & " = " & id)
        For Each ct As DataColumn In dt_actual.Columns
            ' Only the first row is read, and the query is expected to return at least one.
            hsh_antes.Add(ct.ColumnName, dt_actual.Rows.Item(0)(ct).ToString)
        Next
        Return hsh_antes
    End Function

    ''' <summary>
    ''' Maps each column of the first row of dt to its raw value, keeping DBNull so valores_after
    ''' can tell NULL apart.
    ''' </summary>
    Public Function valores_news(dt As DataTable) As Hashtable
        Dim hsh_new As New Hashtable
        For Each ct As DataColumn In dt.Columns
            hsh_new.Add(ct.ColumnName, dt.Rows.Item(0)(ct))
        Next
        Return hsh_new
    End Function

    ''' <summary>
    ''' Returns one Hashtable per column of vn with keys campo, type, new (the converted new value)
    ''' and cambio ("True"/"False" as strings); dts maps column names to their SQL data types.
    ''' </summary>
    Public Function valores_after(dts As Hashtable, vbu As Hashtable, vn As Hashtable, insert_update As String) As List(Of Hashtable)
        Dim lht As New List(Of Hashtable)
        Dim tpdato_campo As String = Nothing
        Dim first_convert As String = Nothing
        Dim dtcampo_objeto As String = Nothing
        For Each v In vn
            Dim n As DictionaryEntry = v
            Dim ht As New Hashtable
            dtcampo_objeto = n.Key
            ' A column of vn with no type in dts leaves ht empty, and that empty table is still
            ' added to the list.
            For Each s In dts
                Dim vs As DictionaryEntry = s
                If vs.Key = dtcampo_objeto Then
                    tpdato_campo = vs.Value
                    ' DBNull becomes Nothing, which convertir_dato treats like "" and renders as
                    ' "Null".
                    first_convert = convertir_dato(If(IsDBNull(n.Value), Nothing, n.Value), tpdato_campo)
                    ht.Add("campo", vs.Key)
                    ht.Add("type", tpdato_campo)
                    ht.Add("new", first_convert)
                    ' In update mode the old value is converted with the same type, so both sides
                    ' are compared in literal form; a column missing from vbu gets no cambio key.
                    If insert_update = "update" Then
                        For Each q In vbu
                            Dim vq As DictionaryEntry = q
                            If vq.Key = dtcampo_objeto Then
                                If vq.Value.ToString <> "" Then
                                    ' For example, old "5" and new 5 on an int column both convert
                                    ' to "5", so cambio is "False".
                                    If convertir_dato(vq.Value, tpdato_campo) = first_convert Then
                                        ht.Add("cambio", "False")
                                    Else
                                        ht.Add("cambio", "True")
                                    End If
                                    Exit For
                                ElseIf IsDBNull(vq.Value) OrElse vq.Value.ToString = "" Then
                                    ' valores_before_update guarda NULL como "", y convertir_dato da "Null" para vacío.
                                    If "" = first_convert OrElse "Null" = first_convert Then
                                        ht.Add("cambio", "False")
                                    Else
                                        ht.Add("cambio", "True")
                                    End If
                                Else
                                    ht.Add("cambio", "False")
                                End If
                            End If
                        Next
                    Else
                        ' Outside update mode every typed column counts as changed.
                        ht.Add("cambio", "True")
                    End If
                    Exit For
                End If
            Next
            lht.Add(ht)
        Next
        Return lht
    End Function
    ''' <summary>
    ''' Turns a value into the text used both as a SQL literal and as the comparison form in
    ''' valores_after; the type names match information_schema DATA_TYPE values.
    ''' </summary>
    Public Function convertir_dato(valor As String, tipo_dato As String) As String
        ' "Null", "" and "-1" all become the unquoted NULL literal, so -1 can never be stored as a
        ' number through this path.
        If valor = "Null" Or valor = "" Or valor = "-1" Then
            valor = "Null"
        Else
            Select Case tipo_dato
                Case "int"
                    ' CInt parses with the current culture and the Integer is converted back to
                    ' text on assignment.
                    valor = CInt(valor)
                Case "bigint"
                    valor = Long.Parse(valor.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)

                Case "bit"
                    Dim valor_bool As Boolean
                    ' "True"/"False" text is normalised; anything else must parse as an unsigned
                    ' integer, so "1" stays "1".
                    If Boolean.TryParse(valor, valor_bool) Then
                        valor = valor_bool.ToString(CultureInfo.InvariantCulture)
                    Else
                        valor = ULong.Parse(valor.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
                    End If
                Case "binary"
                    ' Text-like types double backslashes and replace single and double quotes with
                    ' underscores before quoting, so O'Neil becomes 'O_Neil'.
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "longblob"
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "decimal"
                    ' A comma decimal separator is accepted by swapping it for a dot, so "3,5"
                    ' becomes 3.5.
                    valor = Decimal.Parse(valor.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
                Case "double"
                    ' "R" keeps enough digits for the double to parse back to the same value.
                    valor = CDbl(valor).ToString("R", CultureInfo.InvariantCulture)
                Case "enum"
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "float"
                    ' float columns are quoted like text rather than emitted as numbers.
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "varchar"
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "char"
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "longtext"
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "text"
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "blob"
                    valor = "'" & valor.ToString.Replace("\", "\\").Replace("'", "_").ToString.Replace("""", "_") & "'"
                Case "timestamp"
                    ' CDate reads the value in the current culture; the output uses the fixed
                    ' year-month-day layout.
                    valor = "'" & CDate(valor).ToString("yyyy-MM-dd HH:mm:ss") & "'"
                Case "time"
                    valor = "'" & CDate(valor).ToString("HH:mm:ss") & "'"
                Case "date"
                    valor = "'" & CDate(valor).ToString("yyyy-MM-dd") & "'"
                Case "datetime"
                    valor = "'" & CDate(valor).ToString("yyyy-MM-dd HH:mm:ss") & "'"
            End Select
        End If
        ' A type name not listed falls through the Select Case and the value is returned
        ' unchanged.
        Return valor
    End Function

    ''' <summary>
    ''' Builds the VALUES list for copying the row with the given id, replacing stored values with
    ''' those in hsh where column names match, in the reversed order of string_campos_schema.
    ''' </summary>
    Public Function string_valores_para_duplicar_multiple(hsh As Hashtable, tabla As String, campo_id As String, id As Integer) As String
        Dim dt_actual As New DataTable
        dt_actual = Consulta_datatable("SELECT * FROM " & tabla & " WHERE " & campo_id & " = " & id & " LIMIT 1")
        Dim hsh_data_type As New Hashtable
        hsh_data_type = data_type_schema(tabla)
        Dim text_string_valores As String = ""
        For Each rw As DataRow In dt_actual.Rows
            For j As Int32 = 0 To dt_actual.Columns.Count - 1
                Dim nombre_campo As String = dt_actual.Columns(j).ColumnName
                Dim valor_campo As String = ""
                If IsDBNull(rw.Item(nombre_campo)) Then
                    valor_campo = "Null"
                ElseIf rw.Item(nombre_campo).ToString.Length = 0 Then
                    valor_campo = "Null"
                Else
                    ' Assigning the cell to a String converts it to text.
                    valor_campo = rw.Item(nombre_campo)
                End If
                If Not nombre_campo = campo_id Then
                    Dim tipo_campo As String
                    For Each f In hsh_data_type
                        Dim c As DictionaryEntry
                        c = f
                        If c.Key = nombre_campo Then
                            tipo_campo = c.Value
                            Exit For
                        End If
                    Next
                    ' A NULL or empty stored value stays Null even if hsh supplies a replacement,
                    ' because the hsh lookup runs only in the Else branch.
                    If valor_campo = "Null" Then
                        text_string_valores = " Null, " & text_string_valores
                    ElseIf valor_campo = "" Then
                        text_string_valores = " Null, " & text_string_valores
                    Else
                        For Each h In hsh
                            Dim val As DictionaryEntry
                            val = h
                            If val.Key = nombre_campo Then
                                valor_campo = val.Value
                                Exit For
                            End If
                        Next
                        ' Example: row id=7, nombre='A', cant=3 with hsh {cant: 5} builds "'A', "
                        ' then "5, 'A', ", matching "`cant`, `nombre`".
                        text_string_valores = convertir_dato(valor_campo, tipo_campo) & ", " & text_string_valores
                    End If
                End If
            Next
        Next
        ' Drops the trailing ", ", giving "5, 'A'" in the example.
        text_string_valores = text_string_valores.Substring(0, text_string_valores.Length - 2)
        Return text_string_valores
    End Function

    ''' <summary>
    ''' Inserts a copy of row id whose columns are overridden by the first row of dt, returning
    ''' ejecutar_insert's result, or 0 on error or when no column of dt differs from the stored row.
    ''' </summary>
    Public Function duplicar_registro_tabla(ByVal dt As DataTable, ByVal tabla As String, ByVal campo_id As String, ByVal id As Int32) As Int32
        Dim hsh_data As New Hashtable
        Dim hsh_valores_antes As New Hashtable
        Dim hsh_valores_nuevos As New Hashtable
        Dim lit_valores_after As New List(Of Hashtable)
        hsh_data = data_type_schema(tabla)
        hsh_valores_antes = valores_before_update(tabla, campo_id, id)
        hsh_valores_nuevos = valores_news(dt)
        lit_valores_after = valores_after(hsh_data, hsh_valores_antes, hsh_valores_nuevos, "update")
        Dim text_insert As String = Nothing
        Dim hay_cambio As Boolean = False
        ' The copy is made only if at least one entry has cambio "True"; otherwise the function
        ' ends with Integer's default 0.
        For i As Int32 = 0 To lit_valores_after.Count - 1
            Dim h As New Hashtable()
            For Each x In lit_valores_after(i)
                Dim xt As DictionaryEntry = x
                If xt.Key = "cambio" Then
                    If xt.Value = "True" Then
                        hay_cambio = True
                        Exit For
                    End If
                End If
            Next
        Next
        Dim text_string_campos As String = string_campos_schema2(tabla, campo_id)
        Dim text_string_valores As String = text_string_campos
        Dim lista_campos() As String = text_string_campos.Split(New String() {", "}, StringSplitOptions.None)
        ' Each value slot starts as its own column name, so in the SELECT below unchanged columns
        ' copy the stored value from the source row.
        Dim lista_valores() As String = CType(lista_campos.Clone(), String())
        If hay_cambio = True Then
            For i As Int32 = 0 To lit_valores_after.Count - 1
                Dim h As New Hashtable()
                h = lit_valores_after(i)
                Dim nombre_campo_ As String = Nothing
                Dim valor_campo_to_insert As String = Nothing
                For Each x In h
                    Dim xt As DictionaryEntry = x
                    If xt.Key = "campo" Then
                        nombre_campo_ = xt.Value
                    ElseIf xt.Key = "new" Then
                        valor_campo_to_insert = xt.Value
                    End If
                Next
                Dim k As Int32 = Array.IndexOf(lista_campos, nombre_campo_)
                ' Columns of dt not in the field list, such as the id column excluded from it, are
                ' skipped; with fields "cant, nombre" and a new nombre 'B', the values become
                ' "cant, 'B'".
                If k >= 0 Then lista_valores(k) = valor_campo_to_insert
            Next
            text_string_valores = String.Join(", ", lista_valores)
            Try
                ' SELECT reads from the source row itself, so unreplaced names resolve to that
                ' row's current values.
                text_insert = "INSERT INTO " & tabla & " (" & text_string_campos & ") SELECT " & text_string_valores & " FROM " & tabla & " WHERE " & campo_id & " = " & id
                Return ejecutar_insert(text_insert)
            Catch ex As Exception
                MsgBox("Excepcion: " & ex.Message)
                ' The failed statement and message are logged with single quotes turned into
                ' double quotes so they fit inside the quoted literals.
                ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" & text_insert.Replace("'", """") & "', '" & ex.Message.Replace("'", """") & "', " & _auth_id & ", Now())")
                Return 0
            End Try
        End If
    End Function
    ''' <summary>
    ''' Builds a filling, auto-sizing grid with col columns and fila rows of equal share; scroll_ =
    ''' 1 is the only value that turns scrolling on.
    ''' </summary>
    Public Function crear_tlp(col As Integer, fila As Int32, nombre As String, scroll_ As Integer) As TableLayoutPanel
        Dim tlp_ As New TableLayoutPanel
        tlp_.Location = New System.Drawing.Point(1, 1)
        tlp_.Name = nombre
        tlp_.ColumnCount = col
        tlp_.RowCount = fila
        tlp_.AutoSize = True
        tlp_.AutoSizeMode = AutoSizeMode.GrowAndShrink
        If scroll_ = 1 Then
            tlp_.AutoScroll = True
        End If
        For i As Int32 = 0 To tlp_.ColumnCount - 1
            ' Every column gets the same weight 1/col, so they share the width evenly; rows below
            ' do the same with 1/fila.
            tlp_.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, (1 / col)))
        Next
        For i As Int32 = 0 To tlp_.RowCount - 1
            tlp_.RowStyles.Add(New RowStyle(SizeType.Percent, (1 / fila)))
        Next
        tlp_.Dock = DockStyle.Fill
        Return tlp_
    End Function

    ''' <summary>
    ''' Paints a group box with a red border whose top edge runs through the middle of the caption,
    ''' then redraws the caption over it.
    ''' </summary>
    Public Sub GroupBox1_Paint(sender As Object, e As PaintEventArgs)
        Dim col As Color
        col = Color.Red
        Dim gb As GroupBox
        gb = sender
        Dim tsize As Size = TextRenderer.MeasureText(gb.Text, gb.Font)
        Dim rect As Rectangle = e.ClipRectangle
        ' Half the caption height is rounded into the Integer; a height of 13 gives 6.5, which
        ' rounds to 6.
        rect.Y += (tsize.Height / 2)
        rect.Height -= (tsize.Height / 2)
        ControlPaint.DrawBorder(e.Graphics, rect, col, ButtonBorderStyle.Solid)
        Dim rText As Rectangle = e.ClipRectangle
        rText.X += 6
        rText.Width = tsize.Width
        rText.Height = tsize.Height
        ' Filling the caption box with the back colour hides the border line behind the text,
        ' starting 6 px from the left.
        e.Graphics.FillRectangle(New SolidBrush(gb.BackColor), rText)
        e.Graphics.DrawString(gb.Text, gb.Font, New SolidBrush(gb.ForeColor), rText)
    End Sub
    Public Function tlp_Zbutton(nombre As String) As TableLayoutPanel
        Dim tlp_ As New TableLayoutPanel

        tlp_.Location = New System.Drawing.Point(1, 1)
        tlp_.Name = "tlp_Wbutton" & nombre
        tlp_.ColumnCount = 3
        tlp_.RowCount = 1
        tlp_.AutoSizeMode = AutoSizeMode.GrowAndShrink
        For i As Int32 = 0 To tlp_.ColumnCount - 1
            ' Three columns at 100/3 percent each; the single row's weight is 1, which is the
            ' whole height.
            tlp_.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, (100 / tlp_.ColumnCount)))
        Next
        For i As Int32 = 0 To tlp_.RowCount - 1
            tlp_.RowStyles.Add(New RowStyle(SizeType.Percent, (1 / tlp_.RowCount)))
        Next
        tlp_.Dock = DockStyle.Fill
        Dim bt_añadir_etiqueta As New Button
        bt_añadir_etiqueta = crear_cuadro_herramienta(5, "bt_añadir", "", 0, 1)
        Dim url_image_etiqueta = "mas1"
        bt_añadir_etiqueta.BackgroundImage = My.Resources.ResourceManager.GetObject(url_image_etiqueta)
        bt_añadir_etiqueta.BackgroundImageLayout = ImageLayout.Zoom
        bt_añadir_etiqueta.TextImageRelation = TextImageRelation.ImageAboveText
        bt_añadir_etiqueta.BackColor = SystemColors.Control
        tlp_.Controls.Add(bt_añadir_etiqueta, 0, 0)

        Dim bt_eliminar_etiqueta As New Button
        bt_eliminar_etiqueta = crear_cuadro_herramienta(5, "bt_eliminar", "", 0, 1)
        url_image_etiqueta = "menos1"
        bt_eliminar_etiqueta.BackgroundImage = My.Resources.ResourceManager.GetObject(url_image_etiqueta)
        bt_eliminar_etiqueta.BackgroundImageLayout = ImageLayout.Zoom
        bt_eliminar_etiqueta.TextImageRelation = TextImageRelation.ImageAboveText
        bt_eliminar_etiqueta.BackColor = SystemColors.Control
        tlp_.Controls.Add(bt_eliminar_etiqueta, 1, 0)

        Dim bt_actualizar_etiqueta As New Button
        ' This button differs from the other two only in its fourth argument,
        ' "abrir_actualizar_elemento" instead of 0.
        bt_actualizar_etiqueta = crear_cuadro_herramienta(5, "bt_actualizar", "", "abrir_actualizar_elemento", 1)
        url_image_etiqueta = "actualizar1"
        bt_actualizar_etiqueta.BackgroundImage = My.Resources.ResourceManager.GetObject(url_image_etiqueta)
        bt_actualizar_etiqueta.BackgroundImageLayout = ImageLayout.Zoom
        bt_actualizar_etiqueta.TextImageRelation = TextImageRelation.ImageAboveText
        bt_actualizar_etiqueta.BackColor = SystemColors.Control
        tlp_.Controls.Add(bt_actualizar_etiqueta, 2, 0)

        Return tlp_
    End Function

End Class
