' Reads the rows of an Excel sheet through Excel interop into a list of Hashtables, one per data
' row, keyed by the header text of each column. Each reader opens its own hidden Excel instance,
' clears any filter, finds the data block by jumping from the header cell down and to the right,
' and always closes the workbook and quits Excel in its Finally block. The class also routes the
' end-of-remittance Excel export to one of two builders by template code, and has shared helpers
' that read DataTable cells, pick a test abbreviation and turn inch diameters into numbers.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports OpenPop.Mime.Decode
Imports System.Math
Imports System.Threading.Timer
Imports Google.Protobuf.WellKnownTypes
Imports NPOI.SS.Formula.Functions
Imports oldLISTA = JalnoVio.LISTA
Imports System.Security.Cryptography.Xml
Imports System.Security.Cryptography.X509Certificates

Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet

Partial Public Class Formatos_Excel

    ''' <summary>
    ''' Reads the sheet named "Sheet1". For example, with fila_titulos 3, col_inicial 2, headers in
    ''' B3:D3 and column B filled down to row 10, it returns 7 Hashtables with 4 entries each: the 3
    ''' headers plus "id_hash_file" set to -1. If an error occurs, a message box shows it and the
    ''' rows gathered so far are returned.
    ''' </summary>
    Public Function descarga_mto(ByVal fichero As String, ByVal fila_titulos As Integer, ByVal col_inicial As Integer) As List(Of Hashtable)
        Dim lista_final = New List(Of Hashtable)
        Dim Fila_mto_inicio As Integer = fila_titulos + 1
        Dim appExcel1 As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim Libro1 As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim Hoja1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim lista_export As New List(Of Hashtable)
        ' The file name is taken as the text after the last backslash.
        Dim Fichero_excel2 As String() = fichero.Split("\")
        Dim nombre_hash_file As String = Fichero_excel2(Fichero_excel2.Count - 1)
        Dim Id_hash_file As Integer = -1

        Try
            appExcel1 = New Microsoft.Office.Interop.Excel.Application()
            appExcel1.DisplayAlerts = False
            Libro1 = appExcel1.Workbooks.Open(fichero)
            Hoja1 = CType(Libro1.Worksheets.Item("Sheet1"), Microsoft.Office.Interop.Excel.Worksheet)
            Hoja1.Activate()
            ' -------------------------------
            If Hoja1.FilterMode Then Hoja1.ShowAllData()
            ' End(xlDown) stops at the last cell before the first blank in the start column, so
            ' rows after a gap in that column are not read.
            Dim Fila_mto_Fin As Integer = Hoja1.Cells(fila_titulos, col_inicial).End(Microsoft.Office.Interop.Excel.XlDirection.xlDown).Row
            ' With only the header, End(xlDown) lands on the sheet's empty last row: there are no rows to read.
            If Hoja1.Cells(Fila_mto_Fin, col_inicial).Value Is Nothing Then Return lista_export
            ' End(xlToRight) stops at the first blank header, so columns after a gap in the header
            ' row are not read.
            Dim Col_mto_Fin As Integer = Hoja1.Cells(fila_titulos, col_inicial).End(Microsoft.Office.Interop.Excel.XlDirection.xlToRight).Column
            For i = col_inicial To Col_mto_Fin
                If Hoja1.Columns(i).hidden Then
                    Hoja1.Columns(i).hidden = False
                End If
            Next
            Dim array_column As New List(Of String)
            For i = col_inicial To Col_mto_Fin
                ' Headers become Hashtable keys through Add below, so a repeated header makes Add
                ' throw on the first data row, and the method returns an empty list after the
                ' message box.
                array_column.Add(Hoja1.Cells(fila_titulos, i).Value)
            Next
            For fila = Fila_mto_inicio To Fila_mto_Fin
                Dim hash_export As New Hashtable
                Dim pos_array As Integer = 0
                For columna = col_inicial To Col_mto_Fin
                    Dim Clave_iteracion = array_column(pos_array)
                    ' Assigning Value to a String converts numbers and dates with the current
                    ' culture; empty cells give Nothing.
                    Dim valor_iteracion As String = Hoja1.Cells(fila, columna).Value
                    hash_export.Add(Clave_iteracion, valor_iteracion)
                    pos_array = pos_array + 1
                Next
                ' Added after the cell values, so a column headed "id_hash_file" makes this Add
                ' throw.
                hash_export.Add("id_hash_file", Id_hash_file)
                lista_export.Add(hash_export)
            Next

        Catch ex As Exception
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            ' Runs on normal exit, on the early Return for an empty sheet and after an exception,
            ' so the Excel process is released in every case.
            Hoja1 = Nothing
            If Not Libro1 Is Nothing Then
                Libro1.Close()
                Libro1 = Nothing
            End If
            If appExcel1 IsNot Nothing Then
                appExcel1.DisplayAlerts = True
                appExcel1.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(appExcel1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(appExcel1)
                appExcel1 = Nothing
            End If
        End Try

        Return lista_export
    End Function

    ''' <summary>
    ''' Descarga datos del Excel usando interop MS Excel de la plantilla de archivos manto
    ''' </summary>
    ''' <param name="fichero">Ruta directa al archivo</param>
    ''' <param name="fila_titulos">Fila que corresponde a los titulos de datos</param>
    ''' <param name="col_inicial">Columna donde comienzan los datos</param>
    Public Function descarga_mto2(ByVal fichero As String, ByVal fila_titulos As Integer, ByVal col_inicial As Integer, ByVal columnas_permitidas As List(Of String)) As List(Of Hashtable)

        ' Unlike descarga_mto, this reads the first worksheet by position, keeps only columns
        ' whose trimmed header appears in columnas_permitidas, converts values to text by their
        ' type and adds no "id_hash_file" entry.
        Dim lista_final = New List(Of Hashtable)

        ' Declaraciones de objetos COM
        Dim Fila_mto_inicio As Integer = fila_titulos + 1
        Dim appExcel1 As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim Libro1 As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim Hoja1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Try
            ' Creación de la instancia de Excel
            appExcel1 = New Microsoft.Office.Interop.Excel.Application()
            appExcel1.DisplayAlerts = False
            appExcel1.Visible = False
            Libro1 = appExcel1.Workbooks.Open(fichero)
            Hoja1 = CType(Libro1.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' Mostramos todos los datos si están filtrados
            If Hoja1.FilterMode Then Hoja1.ShowAllData()

            Dim Fila_mto_Fin As Integer = Hoja1.Cells(fila_titulos, col_inicial).End(Microsoft.Office.Interop.Excel.XlDirection.xlDown).Row
            ' With only the header, End(xlDown) lands on the sheet's empty last row: there are no rows to read.
            If Hoja1.Cells(Fila_mto_Fin, col_inicial).Value Is Nothing Then Return lista_final
            Dim Col_mto_Fin As Integer = Hoja1.Cells(fila_titulos, col_inicial).End(Microsoft.Office.Interop.Excel.XlDirection.xlToRight).Column

            Dim array_column As New List(Of String)
            For i = col_inicial To Col_mto_Fin
                Dim cellValue = Hoja1.Cells(fila_titulos, i).Value
                ' A blank header gets a name built from its column number, e.g. an empty header in
                ' column 5 becomes "Columna_5".
                Dim columnName = If(cellValue IsNot Nothing, cellValue.ToString().Trim(), $"Columna_{i}")
                array_column.Add(columnName)
            Next

            ' Leer todos los datos de golpe para mayor eficiencia
            Dim arr(,) As Object = Hoja1.Range(Hoja1.Cells(Fila_mto_inicio, col_inicial), Hoja1.Cells(Fila_mto_Fin, Col_mto_Fin)).Value

            For fila As Integer = 1 To arr.GetLength(0)
                Dim hash_export As New Hashtable()
                For columna As Integer = 1 To arr.GetLength(1)
                    ' Array column 1 matches array_column index 0, which holds the header of
                    ' col_inicial.
                    Dim Clave_iteracion = array_column(columna - 1)
                    ' List.Contains compares exactly and is case-sensitive, so " Fecha" and
                    ' "fecha" differ from "Fecha" after the trim.
                    If columnas_permitidas.Contains(Clave_iteracion) Then
                        Dim valor_iteracion = ""
                        If arr(fila, columna) IsNot Nothing Then
                            ' Doubles use the "G" format in the current culture, so 2.5 may come
                            ' out as "2.5" or "2,5". Dates become year-month-day text, booleans
                            ' become "TRUE" or "FALSE", and any other type uses ToString. Empty
                            ' cells stay "".
                            Select Case True
                                Case TypeOf arr(fila, columna) Is Double
                                    valor_iteracion = CType(arr(fila, columna), Double).ToString("G")
                                Case TypeOf arr(fila, columna) Is Date
                                    valor_iteracion = CType(arr(fila, columna), Date).ToString("yyyy-MM-dd")
                                Case TypeOf arr(fila, columna) Is Boolean
                                    valor_iteracion = If(CType(arr(fila, columna), Boolean), "TRUE", "FALSE")
                                Case Else
                                    valor_iteracion = arr(fila, columna).ToString()
                            End Select
                        End If
                        ' The indexer overwrites instead of throwing, so with repeated permitted
                        ' headers the rightmost column's value is kept.
                        hash_export(Clave_iteracion) = valor_iteracion
                    End If
                Next
                ' Each data row adds a Hashtable, even when no permitted column was found and it
                ' is empty.
                lista_final.Add(hash_export)
            Next
        Catch ex As Exception
            ' After the message, the rows converted before the error are returned.
            MsgBox("Error en descarga_mto: " & ex.Message, MsgBoxStyle.Critical, "Error")
        Finally
            ' Liberación de recursos
            If Hoja1 IsNot Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(Hoja1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Hoja1)
            End If

            If Libro1 IsNot Nothing Then
                Libro1.Close(False)
                If System.Runtime.InteropServices.Marshal.IsComObject(Libro1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Libro1)
            End If

            If appExcel1 IsNot Nothing Then
                appExcel1.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(appExcel1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(appExcel1)
            End If

            ' Llama al recolector de basura para liberar recursos
            GC.Collect()
            ' Collecting and waiting for finalizers clears the remaining COM wrappers, such as the
            ' Range objects made inside the loop, so the Excel process can exit.
            GC.WaitForPendingFinalizers()
        End Try

        Return lista_final
    End Function

    ''' <summary>
    ''' Descarga datos del Excel usando interop MS Excel de la plantilla de materiales
    ''' </summary>
    ''' <param name="fichero">Ruta directa al archivo</param>
    ''' <param name="fila_titulos">Fila que corresponde a los titulos de datos</param>
    ''' <param name="col_inicial">Columna donde comienzan los datos</param>
    Public Function descarga_l_mat(ByVal fichero As String, ByVal fila_titulos As Integer, ByVal col_inicial As Integer) As List(Of Hashtable)
        ' Same flow as descarga_mto, but it reads the sheet named "listas migradas". Rows get the
        ' same "id_hash_file" entry of -1, and errors are handled the same way.
        Dim lista_final = New List(Of Hashtable)
        Dim Fila_mto_inicio As Integer = fila_titulos + 1
        Dim appExcel1 As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim Libro1 As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim Hoja1 As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim lista_export As New List(Of Hashtable)
        Dim Fichero_excel2 As String() = fichero.Split("\")
        Dim nombre_hash_file As String = Fichero_excel2(Fichero_excel2.Count - 1)
        Dim Id_hash_file As Integer = -1

        Try
            appExcel1 = New Microsoft.Office.Interop.Excel.Application()
            appExcel1.DisplayAlerts = False
            Libro1 = appExcel1.Workbooks.Open(fichero)
            Hoja1 = CType(Libro1.Worksheets.Item("listas migradas"), Microsoft.Office.Interop.Excel.Worksheet)
            Hoja1.Activate()
            ' -------------------------------
            If Hoja1.FilterMode Then Hoja1.ShowAllData()
            Dim Fila_mto_Fin As Integer = Hoja1.Cells(fila_titulos, col_inicial).End(Microsoft.Office.Interop.Excel.XlDirection.xlDown).Row
            ' With only the header, End(xlDown) lands on the sheet's empty last row: there are no rows to read.
            If Hoja1.Cells(Fila_mto_Fin, col_inicial).Value Is Nothing Then Return lista_export
            Dim Col_mto_Fin As Integer = Hoja1.Cells(fila_titulos, col_inicial).End(Microsoft.Office.Interop.Excel.XlDirection.xlToRight).Column
            For i = col_inicial To Col_mto_Fin
                If Hoja1.Columns(i).hidden Then
                    Hoja1.Columns(i).hidden = False
                End If
            Next
            Dim array_column As New List(Of String)
            For i = col_inicial To Col_mto_Fin
                array_column.Add(Hoja1.Cells(fila_titulos, i).Value)
            Next
            For fila = Fila_mto_inicio To Fila_mto_Fin
                Dim hash_export As New Hashtable
                Dim pos_array As Integer = 0
                For columna = col_inicial To Col_mto_Fin
                    Dim Clave_iteracion = array_column(pos_array)
                    Dim valor_iteracion As String = Hoja1.Cells(fila, columna).Value
                    hash_export.Add(Clave_iteracion, valor_iteracion)
                    pos_array = pos_array + 1
                Next
                hash_export.Add("id_hash_file", Id_hash_file)
                lista_export.Add(hash_export)
            Next

        Catch ex As Exception
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            Hoja1 = Nothing
            If Not Libro1 Is Nothing Then
                Libro1.Close()
                Libro1 = Nothing
            End If
            If appExcel1 IsNot Nothing Then
                appExcel1.DisplayAlerts = True
                appExcel1.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(appExcel1) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(appExcel1)
                appExcel1 = Nothing
            End If
        End Try

        Return lista_export
    End Function

    ''' <summary>
    ''' Saca el fichero Excel de fin de remesa. Separa por tipo de cliente.
    ''' </summary>
    Public Sub excel_remesa_end(nombre_archivo As String, ds_ As DataSet)
        ' Gets the template code from _asunto. The HVO PT builder receives only the first table of
        ' the DataSet, while the other builder receives the whole DataSet.
        Dim _func As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cod_plantilla As String = EndRemesaPlantillaConsultas.ObtenerCodPlantilla(_func, _asunto)
        If EndRemesaPlantillaConsultas.EsPlantillaHvoPt(cod_plantilla) Then
            excel_remesa_end_hvo_pt(nombre_archivo, ds_.Tables(0))
        Else
            excel_remesa_end_oca(nombre_archivo, ds_)
        End If
    End Sub
    ''' <summary>
    ''' Returns "" for a missing row, a missing column or DBNull; otherwise it returns the value as
    ''' trimmed text. This lets callers test against "" alone.
    ''' </summary>
    Private Shared Function CeldaDt(row As DataRow, nombreCol As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(nombreCol) Then
            Return ""
        End If

        If IsDBNull(row(nombreCol)) Then
            Return ""
        End If

        Return row(nombreCol).ToString().Trim()
    End Function

    ''' <summary>
    ''' Only the first row is read. A non-empty end_abreviatura wins, upper-cased. Otherwise cod_end
    ''' is mapped to a code, and an empty table gives "ND".
    ''' </summary>
    Private Shared Function AbrevEndRemesa(dt As DataTable) As String
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            Return "ND"
        End If

        Dim abrevCbd As String = CeldaDt(dt.Rows(0), "end_abreviatura")
        If abrevCbd <> "" Then
            Return abrevCbd.ToUpperInvariant()
        End If

        Dim codEnd As String = CeldaDt(dt.Rows(0), "cod_end").ToUpperInvariant()
        Select Case codEnd
            Case "VISUAL"
                Return "VT"
            Case "LP_FINAL", "LP_BISEL", "LP_RAIZ", "LP_ATT", "LP_DTT"
                Return "PT"
            Case "RX", "RXATT", "RXDTT"
                Return "RT"
            Case "PM", "PMATT", "PMDTT"
                Return "MT"
            Case "PMI"
                Return "PMI"
            Case "UT"
                Return "UT"
            Case "PWHT"
                Return "PWHT"
            Case "DUREZAS"
                Return "HT"
            Case "FERRITA"
                Return "FN"
            Case "ENS_DE_FUGAS"
                Return "LT"
            Case "ESPESORES"
                Return "UTT"
            ' An unmapped code is cut to its first two letters, e.g. "MAGNETO" gives "MA". Shorter
            ' codes, including "", are returned unchanged.
            Case Else
                If codEnd.Length >= 2 Then
                    Return codEnd.Substring(0, 2)
                End If
                Return codEnd
        End Select
    End Function

    ''' <summary>
    ''' Strips double-quote marks and pairs of single quotes used as inch marks, e.g. 2" gives "2"
    ''' and 1 1/2'' gives "1 1/2". A lone single quote is kept.
    ''' </summary>
    Private Shared Function DiametroPulgadasHvo(valor As String) As String
        If String.IsNullOrWhiteSpace(valor) Then
            Return ""
        End If

        Return valor.Replace("""", "").Replace("''", "").Trim()
    End Function

    ''' <summary>
    ''' Returns a Double when either parser reads the cleaned text, so the cell holds a number.
    ''' Otherwise it returns the cleaned text, and blank input gives "". The fraction parser is
    ''' tried only when the first parser returns no value.
    ''' </summary>
    Private Shared Function DiametroPulgadasValorExcelHvo(valor As String) As Object
        Dim texto As String = DiametroPulgadasHvo(valor)
        If texto = "" Then
            Return ""
        End If

        Dim dia As Decimal? = PorcentajeEndLiberacionConsultas.ParseDiametroPulgadasTexto(texto)
        If Not dia.HasValue Then
            dia = ParseFraccionPulgadasTexto(texto)
        End If

        If dia.HasValue Then
            Return CDbl(dia.Value)
        End If

        Return texto
    End Function


End Class
