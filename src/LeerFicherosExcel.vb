' Imports a user-chosen Excel file into database tables in two steps. RegistrarFichero first asks
' the user to confirm the target asunto and lets them pick a file. It rejects the file unless its
' creation time is later than the last one registered for the same asunto and file type. It then
' inserts a row in DodoM_ImportarExcel_ficheros and returns one Hashtable per importable tab.
' importarfichero takes that list, opens each tab through Excel interop, stores each cell of a
' configured column as a row of DodoM_ImportarExcel_ficheros_desglose, and then stamps the file
' row with an import date. The Hashtable keys written by the first method are the ones read by the
' second, so RegistrarFichero must run first.
Imports System.IO
Imports System.Runtime.InteropServices
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports MySqlConnector
Imports Excel = Microsoft.Office.Interop.Excel


Public Class LeerFicherosExcel
    Public _auth_id As String
    Public _fecha As String
    Public _permisos As ArrayList
    Public _id_cliente As String
    Public _asunto As Integer
    ''' <summary>
    ''' The constructor sets this to "1" regardless of the initializer; _fecha and _permisos are
    ''' never assigned in this class.
    ''' </summary>
    Public id_empresa As String = ""
    ' Base de datos de la conexión (TABLE_SCHEMA de las consultas a information_schema).
    Private ReadOnly Property StrDB As String
        Get
            ' Each read builds a new Conexion; only the auto_increment query in importarfichero
            ' reads this property.
            Return New Conexion().conexion.Database
        End Get
    End Property

    Public Sub New(_auth_id As String, id_cliente As String, asunto As Integer)
        Me._auth_id = _auth_id
        Me.id_empresa = "1"
        Me._asunto = asunto
        Me._id_cliente = id_cliente
    End Sub

    ''' <summary>
    ''' Creates the folder, including missing parents, when absent, and returns the path with a
    ''' trailing backslash so a file name can be appended directly.
    ''' </summary>
    Public Function Crear_directorio(ruta As String) As String

        If Not System.IO.Directory.Exists(ruta) Then
            System.IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta + "\"
    End Function

    ''' <summary>
    ''' Returns Nothing when the user cancels either the confirmation or the file dialog. Returns an
    ''' empty list when the file is rejected as not newer or when the type has no importable tabs.
    ''' </summary>
    Public Function RegistrarFichero(id_tipo_fichero_subir As Integer, nombre_fichero As String) As Generic.List(Of Hashtable)
        Dim fnc As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim hsh_list As New Generic.List(Of Hashtable)
        Dim nombre_pestana As String = ""
        Dim nombre_fichero_subir As String = ""
        Dim fecha_creacion_fichero As String = ""
        Dim ruta_fichero As String = ""
        Dim id_fichero As Integer = -1
        Dim formato_fecha As String = ""
        Dim orden As String = ""

        ' The asunto name shown is looked up by concatenating the integer _asunto into the SQL;
        ' the prompt shows the nombre_fichero parameter, not the picked file's name.
        Dim result As MsgBoxResult = MsgBox("Los datos a importar se subirán al asunto " + fnc.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " + Me._asunto.ToString, "asunto") + ", y corresponden al tipo de fichereo " + nombre_fichero + ". Si es correcto pulse OK en caso contrario cancele la operacion", MsgBoxStyle.OkCancel)
        If result = MsgBoxResult.Ok Then
            '1.Obtenemos las pestañas que hay que subir
            Dim dts_pestanas As DataTable = fnc.Consulta_datatable("SELECT * FROM DodoM_ImportarExcel_tiposFicheros WHERE id_tipo_fichero_subir = " + id_tipo_fichero_subir.ToString + ";")

            'Solamente puede haber una pestaña activa para cada fichero a subir
            If dts_pestanas.Rows.Count = 1 Then
                ' The loop body runs only when exactly one row matched; otherwise nombre_pestana,
                ' formato_fecha and orden stay empty.
                For Each dtr As DataRow In dts_pestanas.Rows
                    'Recogemos los valores del tipo de pestaña
                    nombre_pestana = dtr.Item("nombre")
                    formato_fecha = dtr.Item("formato_fecha")
                    orden = dtr.Item("orden")

                Next
            End If

            '2.Obtenemos el fichero a subir
            Dim ext_fichero As String = ""
            Using ofd As OpenFileDialog = New OpenFileDialog()
                If ofd.ShowDialog() = DialogResult.OK Then
                    ruta_fichero = ofd.FileName
                    Dim cadena_busqueda As String = "."
                    ' id_fichero is reused here as the index of the first dot, so Substring keeps
                    ' everything from it: "datos.v2.xlsx" gives ".v2.xlsx". A name with no dot
                    ' gives -1, and Substring then throws.
                    id_fichero = ofd.SafeFileName.IndexOf(cadena_busqueda)

                    ext_fichero = ofd.SafeFileName.Substring(id_fichero)
                    ' FormatDateTime with the default format follows the current culture, which is
                    ' why slashes and colons are replaced below and why DateTime.Parse can read
                    ' the text back.
                    fecha_creacion_fichero = FormatDateTime(IO.File.GetCreationTime(ruta_fichero))
                Else
                    GoTo salida
                End If
            End Using

            nombre_fichero_subir = nombre_pestana + "_" + fecha_creacion_fichero.Replace("/", "_").Replace(":", "_") + ext_fichero

            'Cuando tengamos todos los registros revisamos si hay uno con un fichero posterior a la fecha de creacion
            Dim dts_fichero As DataTable = fnc.Consulta_datatable("SELECT f_creacion_fichero FROM DodoM_ImportarExcel_ficheros WHERE id_asunto = " + _asunto.ToString + " AND id_tipo_fichero_subir = " + id_tipo_fichero_subir.ToString + " ORDER BY id_fichero DESC LIMIT 1;")

            ' With no earlier registration, or a null creation date in it, this baseline stays, so
            ' any file created after it passes the check below.
            Dim f_creacion As Date = "1970-01-01"
            Dim fecha_posterior As String = f_creacion.ToString("yyyy-MM-dd HH:mm:ss")
            For Each dtr As DataRow In dts_fichero.Rows
                If Not IsDBNull(dtr.Item("f_creacion_fichero")) Then
                    f_creacion = dtr.Item("f_creacion_fichero")
                    fecha_posterior = f_creacion.ToString("yyyy-MM-dd HH:mm:ss")
                End If
            Next

            Dim insertar As Boolean = False
            ' Seconds from the last registered creation time to the picked file's: a file created
            ' 90 seconds later gives 90 and is inserted, while an equal or earlier time gives 0 or
            ' less and shows the warning.
            Dim dif As Integer = DateDiff(DateInterval.Second, DateTime.Parse(fecha_posterior), DateTime.Parse(fecha_creacion_fichero))
            If dif > 0 Then
                insertar = True
            Else
                MsgBox("Hay una version superior del fichero seleccionado para el asunto indicado.")
            End If

            '3.Registramos el fichero con su pestaña y asunto, si la ultima version de este fichero es anterior (dia y hora) a la que se va a subir
            If insertar Then
                Dim dt_importarExcel_ficheros As New DataTable
                dt_importarExcel_ficheros.Columns.Add("id_tipo_fichero_subir")
                dt_importarExcel_ficheros.Columns.Add("id_asunto")
                dt_importarExcel_ficheros.Columns.Add("nombre_fichero")
                dt_importarExcel_ficheros.Columns.Add("f_creacion_fichero")
                dt_importarExcel_ficheros.Columns.Add("is_importado")
                dt_importarExcel_ficheros.Columns.Add("e_crear")
                dt_importarExcel_ficheros.Columns.Add("f_crear")
                ' The row stores the nombre_fichero parameter, the creation time as MySQL datetime
                ' text, is_importado 0 and the current user as creator.
                dt_importarExcel_ficheros.Rows.Add(id_tipo_fichero_subir, _asunto, nombre_fichero, CDate(fecha_creacion_fichero).ToString("yyyy-MM-dd HH:mm:ss"), 0, _auth_id, Now)

                ' id_fichero now holds what insert_tabla returns for the new row; it is copied
                ' into each Hashtable so importarfichero can tie the breakdown rows and the final
                ' update to it.
                id_fichero = fnc.insert_tabla(dt_importarExcel_ficheros, "DodoM_ImportarExcel_ficheros")

                '5.Recogemos las pestañas que hay que importar
                Dim dts_importarExcel_ficheros_campos As DataTable = fnc.Consulta_datatable("SELECT * FROM DodoM_ImportarExcel_pestanas WHERE f_eliminar IS NULL AND is_importable = 1 AND id_tipo_fichero_subir = " + id_tipo_fichero_subir.ToString)
                ' Each importable, undeleted tab of this file type becomes one Hashtable. Its keys
                ' are the ones importarfichero's Select Case reads, so renaming a key on one side
                ' only leaves that variable at its default.
                For Each dtr As DataRow In dts_importarExcel_ficheros_campos.Rows
                    Dim hsh As New Hashtable
                    hsh.Add("id_tipo_fichero_pestana", dtr.Item("id_tipo_fichero_pestana"))
                    hsh.Add("nombre_pestana", dtr.Item("nombre_pestana"))
                    hsh.Add("primera_columna", dtr.Item("primera_columna"))
                    hsh.Add("ultima_columna", dtr.Item("ultima_columna"))
                    hsh.Add("fila_titulos", dtr.Item("fila_titulos"))
                    hsh.Add("primera_fila", dtr.Item("primera_fila"))
                    hsh.Add("id_fichero", id_fichero)
                    hsh.Add("ruta_fichero", ruta_fichero)
                    hsh.Add("id_tipo_fichero_subir", id_tipo_fichero_subir)
                    hsh_list.Add(hsh)
                Next
            End If
            Return hsh_list
        End If

salida:
        Return Nothing
    End Function

    ''' <summary>
    ''' Every entry of hsh_list is processed, unless one throws: the Catch returns False. An empty
    ''' list returns False.
    ''' </summary>
    Function importarfichero(hsh_list As Generic.List(Of Hashtable)) As Boolean
        Dim fnc As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim importacion_ok As Boolean = False
        Dim nombre_pestana As String = ""
        Dim primera_columna As String = ""
        Dim ultima_columna As String = ""
        Dim id_fichero As Integer = -1
        Dim fila_titulos As Integer = -1
        Dim primera_fila As Integer = -1
        Dim ruta_fichero As String = ""
        Dim id_tipo_fichero_pestana As Integer = -1
        Dim id_tipo_fichero_subir As Integer = -1

        If hsh_list.Count > 0 Then
            ' Each Hashtable describes one tab; tabs are handled one after another, each with its
            ' own Excel instance.
            For Each hsh As Hashtable In hsh_list

                '6.Abrimos los ficheros que hay que importar, recorremos cada uno de ellos, catalogamos los datos, verificamos que tengan todos los datos de la pestana
                For Each entry As DictionaryEntry In hsh
                    Select Case entry.Key
                        Case "nombre_pestana"
                            nombre_pestana = entry.Value
                        Case "primera_columna"
                            primera_columna = entry.Value
                        Case "ultima_columna"
                            ultima_columna = entry.Value
                        Case "fila_titulos"
                            fila_titulos = entry.Value
                        Case "primera_fila"
                            primera_fila = entry.Value
                        Case "id_fichero"
                            id_fichero = entry.Value
                        Case "ruta_fichero"
                            ruta_fichero = entry.Value
                        Case "id_tipo_fichero_pestana"
                            id_tipo_fichero_pestana = entry.Value
                        Case "id_tipo_fichero_subir"
                            id_tipo_fichero_subir = entry.Value
                    End Select
                Next

                Dim ExcelApp As Excel.Application = Nothing
                Dim ExcelWorkbook As Excel.Workbook = Nothing
                Dim ExcelSheet As Excel.Worksheet = Nothing
                Dim Col As Integer = -1


                'Abrimos el fichero con Excel
                Try
                    'start excel and get application object
                    ExcelApp = New Excel.Application

                    ' Stops Excel from raising dialogs while it is driven from code; Finally turns
                    ' this back on before Quit.
                    ExcelApp.DisplayAlerts = False

                    ExcelWorkbook = ExcelApp.Workbooks.Open(ruta_fichero)

                    ' Looking up a tab name that does not exist throws, which ends the whole
                    ' import through the Catch.
                    ExcelSheet = ExcelWorkbook.Worksheets(nombre_pestana)

                    ' Clearing an active filter makes hidden rows visible again, so End(xlUp) and
                    ' the cell reads see every row.
                    If ExcelSheet.FilterMode Then
                        ExcelSheet.ShowAllData()
                    End If 'Quitamos el filtro para aquellos ficheros que lo tengan activo

                    ' Goes up from row 1000000 of the first configured column to its last
                    ' non-empty cell, so only that column decides where reading stops. If column A
                    ' is filled to row 250 and C to 300, rows past 250 are skipped.
                    Dim ultima_fila As Long = ExcelSheet.Range(primera_columna & 1000000).End(Excel.XlDirection.xlUp).Row
                    ' col_ultima is the column number of ultima_columna, and col_primera the
                    ' column number of primera_columna. With "B" and "D" the
                    ' loops cover columns 2 to 4.
                    Dim col_ultima As Integer = ExcelSheet.Range(ultima_columna & fila_titulos).Column
                    Dim col_primera As Integer = ExcelSheet.Range(primera_columna & 1).Column

                    Dim cod_columna_excel As Long = -1
                    Dim id_campo_excel As Integer = -1
                    Dim excel_value As String = ""
                    Dim permitir_nulo As Integer = -1

                    Dim conjunto_primario As New Generic.List(Of String)
                    Dim arr_columns As New ArrayList
                    Dim dts_columns As New DataTable
                    ' The field list is loaded per file type, not per tab, so every tab of the
                    ' file is matched against the same set of titles.
                    dts_columns = fnc.Consulta_datatable("SELECT c.id_campo_excel, c.cod_campo_excel, c.type FROM DodoM_ImportarExcel_ficheros_campos AS c WHERE c.id_tipo_fichero_subir = " + id_tipo_fichero_subir.ToString + ";")
                    For Each dtr As DataRow In dts_columns.Rows
                        'Recogemos todos los datos correspondientes a cada columna del fichero, para comprobar si los podemos subir todos
                        Dim hsh_column As New Hashtable
                        hsh_column.Add("id_campo_excel", dtr.Item("id_campo_excel"))
                        hsh_column.Add("cod_campo_excel", dtr.Item("cod_campo_excel"))
                        hsh_column.Add("type", dtr.Item("type"))
                        arr_columns.Add(hsh_column)
                        conjunto_primario.Add(dtr.Item("cod_campo_excel"))
                    Next

                    For Col = col_primera To col_ultima
                        conjunto_primario.Contains(ExcelSheet.Cells(fila_titulos, Col).value)
                    Next

                    ' The counter starts at the last id used (AUTO_INCREMENT - 1, as in
                    ' Conexion.UltimoID), so after every insert it equals the id of the last one.
                    Dim id_desglose As Integer = CInt(fnc.Consulta_string("select auto_increment from information_schema.tables where TABLE_SCHEMA='" & StrDB &
                                   "' and TABLE_NAME='DodoM_ImportarExcel_ficheros_desglose'", "auto_increment")) - 1


                    ' One row is inserted per cell of a configured column, with a separate
                    ' insert_tabla call each. For example, 10 rows by 3 columns gives 30 inserts.
                    ' linea_excel stores the sheet row number i.
                    For i As Integer = primera_fila To ultima_fila
                        cod_columna_excel = i
                        For j As Integer = col_primera To col_ultima
                            ' A column whose title matches no cod_campo_excel keeps -1 and its
                            ' cells are not stored.
                            id_campo_excel = -1
                            For Each hsh_columns As Hashtable In arr_columns
                                ' The title cell is read again for every data row. The match is on
                                ' the title's text, so a title that differs from cod_campo_excel,
                                ' even by a trailing space, leaves the column unstored.
                                If hsh_columns.Item("cod_campo_excel").ToString = ExcelSheet.Cells(fila_titulos, j).value Then
                                    id_campo_excel = hsh_columns.Item("id_campo_excel")
                                    Exit For
                                End If
                            Next
                            If id_campo_excel = -1 Then Continue For

                            ' An empty cell's value is Nothing, so excel_value is Nothing for it;
                            ' a numeric cell is converted to its text.
                            excel_value = ExcelSheet.Cells(i, j).value

                            Dim dts_desglose As New DataTable
                            dts_desglose.Columns.Add("id_fichero")
                            dts_desglose.Columns.Add("id_tipo_fichero_pestana")
                            dts_desglose.Columns.Add("linea_excel")
                            dts_desglose.Columns.Add("id_campo_excel")
                            dts_desglose.Columns.Add("valor")
                            dts_desglose.Columns.Add("is_gestionado")
                            dts_desglose.Columns.Add("e_crear")
                            dts_desglose.Columns.Add("f_crear")
                            dts_desglose.Rows.Add(id_fichero, id_tipo_fichero_pestana, cod_columna_excel, id_campo_excel, excel_value,
                                               0, _auth_id, Now)
                            ' permitir_nulo holds what insert_tabla returned; -1 is treated as a
                            ' failed insert and does not advance the counter.
                            permitir_nulo = fnc.insert_tabla(dts_desglose, "DodoM_ImportarExcel_ficheros_desglose")
                            If permitir_nulo <> -1 Then id_desglose = id_desglose + 1
                        Next
                    Next

                    ' Success means the counter matches the last insert's result. With
                    ' AUTO_INCREMENT 501, the counter starts at 500; three stored cells raise it
                    ' to 503, and the file row is stamped only if the last insert returned 503. If
                    ' no cell was stored, permitir_nulo is still -1.
                    If id_desglose = permitir_nulo Then
                        Dim dts_fichero As New DataTable
                        dts_fichero.Columns.Add("f_importacion")
                        dts_fichero.Columns.Add("e_crear")
                        dts_fichero.Columns.Add("f_crear")
                        dts_fichero.Rows.Add(Now, _auth_id, Now)
                        ' Updates the registered file row found by id_fichero with the import
                        ' time. id_fichero is reloaded from the next Hashtable, so the value
                        ' update_tabla returns here is not carried over.
                        id_fichero = fnc.update_tabla(dts_fichero, "DodoM_ImportarExcel_ficheros", "id_fichero", id_fichero)
                        ' importacion_ok is never reset between tabs, so the method returns True
                        ' when any tab passes this check and none throws.
                        importacion_ok = True
                    End If

                Catch ex As Exception
                    Console.WriteLine("Excepcion: " & ex.Message)
                    ' Single quotes in the message are swapped for double quotes so they do not
                    ' close the SQL string literal.
                    fnc.ejecutar_insert("INSERT INTO cptcn_log (descripcion, ex, e_crear, f_crear) VALUES ('" + "".Replace("'", """") + "', '" + ex.Message.Replace("'", """") + "', " + _auth_id + ", Now())")
                    MsgBox("Excepcion: " & ex.Message)
                    importacion_ok = False
                    ' Returning here still runs Finally first, so Excel is closed, but the
                    ' remaining tabs are not processed.
                    Return importacion_ok
                Finally
                    ' Cleanup runs after both success and failure, dropping the sheet, then the
                    ' workbook, then the application.
                    ExcelSheet = Nothing

                    If ExcelWorkbook IsNot Nothing Then
                        ExcelWorkbook.Close()
                        ExcelWorkbook = Nothing
                    End If

                    If ExcelApp IsNot Nothing Then
                        ExcelApp.DisplayAlerts = True
                        ExcelApp.Quit()
                        ' Only the application's COM wrapper is released explicitly, so its
                        ' reference to Excel is freed at once instead of at garbage collection;
                        ' the sheet and workbook only lose their variables.
                        If Marshal.IsComObject(ExcelApp) Then Marshal.ReleaseComObject(ExcelApp)
                        ExcelApp = Nothing
                    End If
                End Try

            Next
        End If
        Return importacion_ok
    End Function

End Class
