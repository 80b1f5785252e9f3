Imports System.IO
Imports System.Text
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util

' ===============================================================
'  NdeFieldOutstandingFichero : lector del Excel "Outstanding NDE"
'   -  Es data-driven: NO fija una fila de cabecera concreta. Localiza la
'     fila de cabecera buscándola (las columnas Iso Number / Spool No... lo
'     delatan) y, a partir de ella, lee las filas de datos hasta el final.
'     Así el formato del fichero puede cambiar sin romper la lectura.
'   -  Devuelve las filas del Excel como datos puros (FilaOutstanding); no
'     sabe nada de la BD.
' ===============================================================
Public Module NdeFieldOutstandingFichero

    ''' <summary>
    ''' One data row, all values as text; a field stays "" when its column is missing or the cell is
    ''' empty.
    ''' </summary>
    Public Class FilaOutstanding
        Public Property FilaExcel As Integer
        Public Property SlNo As String = ""
        Public Property Prioridad As String = ""
        Public Property Testpack As String = ""
        Public Property Isometrico As String = ""
        Public Property Revision As String = ""
        Public Property ClaseServicio As String = ""
        Public Property Spool As String = ""
        Public Property Weld As String = ""
        Public Property WeldPoint As String = ""
        Public Property TipoUnion As String = ""
        Public Property CategoriaUnion As String = ""
        Public Property Soldador As String = ""
        Public Property FechaSoldadura As String = ""
        Public Property Material As String = ""
        Public Property Diametro As String = ""
        Public Property Espesor As String = ""
        Public Property NdeReqd As String = ""
        Public Property FechaSeleccion As String = ""
        Public Property DiasSoldada As String = ""
        Public Property DiasSolicitada As String = ""
    End Class

    ''' <summary>
    ''' Filas holds only the kept rows; Omitidas counts rows dropped for lacking an isometric or
    ''' weld number.
    ''' </summary>
    Public Class ResultadoLectura
        Public Property Filas As New List(Of FilaOutstanding)
        Public Property FilaCabecera As Integer
        Public Property Hoja As String = ""
        Public Property Omitidas As Integer
    End Class

    '  Una fila se considera cabecera cuando contiene al menos este nº de las
    '   columnas reconocibles. Se buscan las primeras MaxFilaCabecera filas de
    '   cada hoja (por si hay filas de título/logo por encima).
    Private Const MinColumnasCabecera As Integer = 8
    Private Const MaxFilaCabecera As Integer = 30

    ' Mapa ROBUSTO: clave = título normalizado (sin espacios ni mayúsculas que molesten)
    '  -> nombre de columna del modelo de datos. Si el fichero añade o reordena
    '  columnas, seguiremos encontrando las que conozcamos.
    Private ReadOnly MapaColumnas As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"SLNO", "SlNo"},
        {"PRIORITY", "Prioridad"},
        {"TESTPACK", "Testpack"},
        {"ISONUMBER", "Isometrico"},
        {"REV", "Revision"},
        {"SERVICECLASS", "ClaseServicio"},
        {"SPOOLNO", "Spool"},
        {"WELDNO", "Weld"},
        {"WELDPOINT", "WeldPoint"},
        {"WELDTYPE", "TipoUnion"},
        {"WELDCAT", "CategoriaUnion"},
        {"WELDERID", "Soldador"},
        {"WELDDATE", "FechaSoldadura"},
        {"MATL", "Material"},
        {"SIZE", "Diametro"},
        {"THK", "Espesor"},
        {"NDEREQD", "NdeReqd"},
        {"SELECTEDDATE", "FechaSeleccion"},
        {"WELDED", "DiasSoldada"},
        {"NDEREQUESTED", "DiasSolicitada"}
    }

    ''' <summary>Normaliza un título de columna a una clave comparable.</summary>
    Private Function ClaveTitulo(ByVal texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return ""
        Dim sb As New Text.StringBuilder()
        Dim t As String = texto.Trim().ToUpperInvariant()
        For Each ch As Char In t
            ' Only letters and digits are kept, so "Weld No." and "weld no" both give "WELDNO".
            If Char.IsLetterOrDigit(ch) Then sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Lee el valor de una celda como texto, sea cual sea su tipo.</summary>
    Private Function TextoCelda(ByVal fila As IRow, ByVal col As Integer) As String
        If fila Is Nothing Then Return ""
        Dim c As ICell = fila.GetCell(col, MissingCellPolicy.CREATE_NULL_AS_BLANK)
        If c Is Nothing Then Return ""
        Try
            Select Case c.CellType
                Case CellType.String : Return (If(c.StringCellValue, "")).Trim()
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(c) Then
                        ' Dates are written as yyyy-MM-dd in the invariant culture, so the text
                        ' does not depend on the machine's regional settings.
                        Return Convert.ToDateTime(c.DateCellValue).ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                    Dim d As Double = c.NumericCellValue
                    ' Whole numbers lose their decimals: 12.0 becomes "12", while 3.14159 becomes
                    ' "3.1416" with at most four decimals.
                    If Math.Abs(d - Math.Round(d)) < 0.0000001 Then Return CLng(Math.Round(d)).ToString(System.Globalization.CultureInfo.InvariantCulture)
                    Return d.ToString("0.####", System.Globalization.CultureInfo.InvariantCulture)
                Case CellType.Boolean : Return c.BooleanCellValue.ToString()
                Case CellType.Formula
                    ' A formula with a numeric cached result throws on StringCellValue, so the
                    ' number is used instead.
                    Try : Return (If(c.StringCellValue, "")).Trim()
                    Catch : Return c.NumericCellValue.ToString("0.####", System.Globalization.CultureInfo.InvariantCulture)
                    End Try
            End Select
        Catch
        End Try
        ' Any cell that cannot be read, or has an unhandled type such as Blank or Error, yields
        ' "".
        Return ""
    End Function

    ''' <summary>
    '''   Construye el mapeo columna-del-Excel -> nombre-de-campo a partir de
    '''   una fila de cabecera. Toma TODAS las columnas cuyo título sea reconocible,
    '''   sin exigir un orden ni un juego de columnas fijo.
    ''' </summary>
    Private Function MapearCabecera(ByVal fila As IRow) As Dictionary(Of Integer, String)
        If fila Is Nothing Then Return Nothing
        Dim mapa As New Dictionary(Of Integer, String)
        If fila.FirstCellNum < 0 Then Return mapa
        ' LastCellNum is one past the last cell index, hence the -1.
        For col As Integer = fila.FirstCellNum To Math.Max(fila.LastCellNum - 1, fila.FirstCellNum)
            Dim clave As String = ClaveTitulo(TextoCelda(fila, col))
            If clave = "" Then Continue For
            Dim campo As String = Nothing
            ' If two columns normalise to the same title, only the leftmost is mapped; later
            ' duplicates are ignored.
            If MapaColumnas.TryGetValue(clave, campo) AndAlso Not mapa.ContainsValue(campo) Then
                mapa(col) = campo
            End If
        Next
        Return mapa
    End Function

    ' --- Lectura del fichero ---------------------------------------------------
    ' Política: localizar la cabecera, mapear las columnas que reconozca y, a partir de
    ' ahí, leer cada fila hasta el final.
    ''' <summary>Lee las filas de datos del fichero .xls; omite las que no tienen isométrico o soldadura.</summary>
    Public Function Leer(ByVal ruta As String) As ResultadoLectura
        ' A blank path is reported as a missing file as well.
        If String.IsNullOrWhiteSpace(ruta) OrElse Not File.Exists(ruta) Then
            Throw New FileNotFoundException("No se encuentra el fichero indicado.", ruta)
        End If

        Dim r As New ResultadoLectura
        Dim wb As HSSFWorkbook
        Using fs As FileStream = File.Open(ruta, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using ms As New MemoryStream()
                ' The file is copied into memory so its handle is released before parsing, and
                ' FileShare.ReadWrite lets it be read while another program still has it open.
                fs.CopyTo(ms) : ms.Position = 0
                wb = New HSSFWorkbook(ms)
            End Using
        End Using

        ' --- Buscar, en todas las hojas y en las primeras filas de cada hoja, la que
        '     contiene la fila de cabecera. No fijamos un nº de fila.
        Dim hojaDatos As ISheet = Nothing
        Dim filaCab As Integer = -1
        Dim mapa As Dictionary(Of Integer, String) = Nothing
        For i As Integer = 0 To wb.NumberOfSheets - 1
            Dim sh As ISheet = wb.GetSheetAt(i)
            If sh Is Nothing Then Continue For
            ' At most rows 0 to 30 (31 rows) are tried, fewer if the sheet is shorter.
            For n As Integer = 0 To Math.Min(MaxFilaCabecera, sh.LastRowNum)
                Dim m As Dictionary(Of Integer, String) = MapearCabecera(sh.GetRow(n))
                ' The first sheet, and within it the first row, with at least MinColumnasCabecera
                ' recognised titles wins; later sheets are never examined.
                If m IsNot Nothing AndAlso m.Count >= MinColumnasCabecera Then
                    hojaDatos = sh : filaCab = n : mapa = m
                    Exit For
                End If
            Next
            If hojaDatos IsNot Nothing Then Exit For
        Next
        If hojaDatos Is Nothing Then
            Throw New InvalidOperationException(
                "El fichero no parece un «Outstanding NDE»: no se encontró la fila de cabecera " &
                "con las columnas Iso Number / Spool No / Weld No. / NDE Reqd.")
        End If
        r.Hoja = hojaDatos.SheetName
        ' Stored 1-based to match the row numbers shown in Excel; FilaExcel follows the same rule.
        r.FilaCabecera = filaCab + 1

        ' --- Leer cada fila de datos a partir de la cabecera hasta el final -
        For n As Integer = filaCab + 1 To hojaDatos.LastRowNum
            Dim fila As IRow = hojaDatos.GetRow(n)
            ' Rows that were never written come back as Nothing and are skipped without being
            ' counted in Omitidas.
            If fila Is Nothing Then Continue For

            Dim item As New FilaOutstanding With {.FilaExcel = n + 1}
            For Each kv As KeyValuePair(Of Integer, String) In mapa
                Dim v As String = TextoCelda(fila, kv.Key)
                ' These strings must match the values of MapaColumnas exactly, or the field is
                ' never filled.
                Select Case kv.Value
                    Case "SlNo" : item.SlNo = v
                    Case "Prioridad" : item.Prioridad = v
                    Case "Testpack" : item.Testpack = v
                    Case "Isometrico" : item.Isometrico = v
                    Case "Revision" : item.Revision = v
                    Case "ClaseServicio" : item.ClaseServicio = v
                    Case "Spool" : item.Spool = v
                    Case "Weld" : item.Weld = v
                    Case "WeldPoint" : item.WeldPoint = v
                    Case "TipoUnion" : item.TipoUnion = v
                    Case "CategoriaUnion" : item.CategoriaUnion = v
                    Case "Soldador" : item.Soldador = v
                    Case "FechaSoldadura" : item.FechaSoldadura = v
                    Case "Material" : item.Material = v
                    Case "Diametro" : item.Diametro = v
                    Case "Espesor" : item.Espesor = v
                    Case "NdeReqd" : item.NdeReqd = v
                    Case "FechaSeleccion" : item.FechaSeleccion = v
                    Case "DiasSoldada" : item.DiasSoldada = v
                    Case "DiasSolicitada" : item.DiasSolicitada = v
                End Select
            Next
            ' Filtro básico: omite filas sin isométrico o sin soldadura.
            If item.Isometrico = "" OrElse item.Weld = "" Then
                r.Omitidas += 1
                Continue For
            End If
            r.Filas.Add(item)
        Next

        Return r
    End Function

End Module
