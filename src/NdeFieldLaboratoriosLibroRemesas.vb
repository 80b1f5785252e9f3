' Builds an .xlsx workbook with one sheet per remesa that has rows, loading each remesa's rows
' through NdeFieldLaboratoriosConsultas.CargarUnionesDeRemesa. Each sheet gets a title row with
' totals, a header row and one row per record, and rows whose pendiente equals 1 are drawn in dark
' red. Sheet names pass through NombreHoja, which shares one name set across the whole loop so
' that no name repeats. Remesas without rows are listed in aviso, and the file is written only
' when at least one sheet exists.
Imports System.Globalization
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

''' <summary>
''' Libro Excel (.xlsx) de los informes pendientes de un laboratorio: una hoja por remesa con
''' cada ensayo de la remesa (unión, END, informe) y los pendientes de informe en rojo.
''' </summary>
Public NotInheritable Class NdeFieldLaboratoriosLibroRemesas

    ''' <summary>
    ''' Private, so the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>Una remesa que va a su propia hoja.</summary>
    Public NotInheritable Class RemesaHoja
        Public Property IdRemesa As Integer
        Public Property Cod As String = ""
    End Class

    ' Columnas de CargarUnionesDeRemesa que salen en la hoja, con su título.
    Private Shared ReadOnly Columnas As String(,) = {
        {"Isometrico", "Isométrico"}, {"Union_", "Unión"}, {"Tipo_union", "Tipo"}, {"Diametro", "Diámetro"},
        {"Schedule_", "Schedule"}, {"Especificacion", "Especificación"}, {"Ensayo", "Ensayo"},
        {"Tecnica", "Técnica"}, {"Informe", "Informe"}, {"F_informe", "Fecha informe"}}

    ''' <summary>
    ''' Escribe el libro en <paramref name="ruta"/>. False (con el motivo en
    ''' <paramref name="aviso"/>) si no hay nada que escribir; con True, aviso puede traer
    ''' remesas que se quedaron sin hoja por no tener ensayos.
    ''' </summary>
    Public Shared Function Generar(ByVal idAsunto As Integer, ByVal hojas As List(Of RemesaHoja),
            ByVal ruta As String, ByRef aviso As String) As Boolean
        ' Cleared first so that a run where every remesa gets a sheet returns an empty aviso.
        aviso = ""
        If hojas Is Nothing OrElse hojas.Count = 0 Then
            aviso = "No hay ninguna remesa con informes pendientes."
            Return False
        End If

        Dim sinDatos As New List(Of String)
        Dim wb As New XSSFWorkbook()
        Dim fTitulo As IFont = wb.CreateFont()
        fTitulo.IsBold = True
        fTitulo.FontHeightInPoints = 12
        Dim eTitulo As ICellStyle = wb.CreateCellStyle()
        eTitulo.SetFont(fTitulo)
        Dim fCab As IFont = wb.CreateFont()
        fCab.IsBold = True
        Dim eCab As ICellStyle = wb.CreateCellStyle()
        eCab.SetFont(fCab)
        eCab.FillForegroundColor = NPOI.HSSF.Util.HSSFColor.Grey25Percent.Index
        eCab.FillPattern = FillPattern.SolidForeground
        eCab.BorderBottom = BorderStyle.Thin
        Dim fPte As IFont = wb.CreateFont()
        fPte.Color = NPOI.HSSF.Util.HSSFColor.DarkRed.Index
        Dim ePte As ICellStyle = wb.CreateCellStyle()
        ePte.SetFont(fPte)
        Dim eFecha As ICellStyle = wb.CreateCellStyle()
        eFecha.DataFormat = wb.CreateDataFormat().GetFormat("dd/mm/yyyy")
        Dim eFechaPte As ICellStyle = wb.CreateCellStyle()
        ' The pending date style copies the date format and adds the red font, so pending dates
        ' keep dd/mm/yyyy.
        eFechaPte.CloneStyleFrom(eFecha)
        eFechaPte.SetFont(fPte)

        ' Case-insensitive because Excel treats sheet names that differ only in case as the same
        ' name.
        Dim nombres As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each h As RemesaHoja In hojas
            Dim dt As DataTable = NdeFieldLaboratoriosConsultas.CargarUnionesDeRemesa(idAsunto, h.IdRemesa)
            Dim cod As String = If(h.Cod, "").Trim()
            ' An empty or missing code falls back to the id, so id 7 becomes "Remesa 7".
            If cod = "" Then cod = "Remesa " & h.IdRemesa.ToString(CultureInfo.InvariantCulture)
            ' A remesa with no rows gets no sheet, but its code is kept for the aviso message.
            If dt.Rows.Count = 0 Then
                sinDatos.Add(cod)
                Continue For
            End If

            Dim sh As ISheet = wb.CreateSheet(NombreHoja(cod, nombres))
            Dim pendientes As Integer = dt.Rows.Cast(Of DataRow)().Count(
                Function(f) Convert.ToInt32(f("pendiente"), CultureInfo.InvariantCulture) = 1)
            ' The layout is title in row 0, row 1 blank, headers in row 2 and data from row 3,
            ' which matches the freeze pane at row 3.
            Dim c0 As ICell = sh.CreateRow(0).CreateCell(0)
            c0.SetCellValue(cod & " · " & dt.Rows.Count.ToString(CultureInfo.InvariantCulture) & " ensayos, " &
                            pendientes.ToString(CultureInfo.InvariantCulture) & " sin informe")
            c0.CellStyle = eTitulo

            Dim cab As IRow = sh.CreateRow(2)
            For j As Integer = 0 To Columnas.GetLength(0) - 1
                Dim cc As ICell = cab.CreateCell(j)
                cc.SetCellValue(Columnas(j, 1))
                cc.CellStyle = eCab
            Next

            Dim i As Integer = 3
            For Each f As DataRow In dt.Rows
                Dim pte As Boolean = Convert.ToInt32(f("pendiente"), CultureInfo.InvariantCulture) = 1
                Dim fila As IRow = sh.CreateRow(i)
                For j As Integer = 0 To Columnas.GetLength(0) - 1
                    Dim col As String = Columnas(j, 0)
                    Dim celda As ICell = fila.CreateCell(j)
                    ' A column missing from the table is handled like a null value.
                    Dim v As Object = If(dt.Columns.Contains(col), f(col), DBNull.Value)
                    ' A null cell gets no value, but on pending rows it still takes the pending
                    ' style.
                    If IsDBNull(v) OrElse v Is Nothing Then
                        If pte Then celda.CellStyle = ePte
                    ElseIf TypeOf v Is Date Then
                        celda.SetCellValue(CDate(v))
                        celda.CellStyle = If(pte, eFechaPte, eFecha)
                    Else
                        ' Every value that is not a date is written as invariant text, so numbers
                        ' land as text cells.
                        celda.SetCellValue(Convert.ToString(v, CultureInfo.InvariantCulture))
                        If pte Then celda.CellStyle = ePte
                    End If
                Next
                i += 1
            Next
            ' Anchos fijos (AutoSizeColumn mide con las fuentes del sistema, que pueden faltar).
            For j As Integer = 0 To Columnas.GetLength(0) - 1
                ' Widths are in 1/256 of a character, so the first column is 28 characters wide
                ' and the rest are 15.
                sh.SetColumnWidth(j, If(j = 0, 28, 15) * 256)
            Next
            sh.CreateFreezePane(0, 3)
        Next

        ' No sheets means every remesa was empty, so no file is created.
        If wb.NumberOfSheets = 0 Then
            aviso = "Las remesas elegidas no tienen ensayos."
            Return False
        End If
        If sinDatos.Count > 0 Then aviso = "Sin ensayos (sin hoja): " & String.Join(", ", sinDatos)

        ' File.Create replaces any existing file at ruta.
        Using fs As IO.FileStream = IO.File.Create(ruta)
            wb.Write(fs, False)
        End Using
        Return True
    End Function

    ''' <summary>Nombre de hoja válido en Excel (sin : \ / ? * [ ], hasta 31) y no repetido.</summary>
    Private Shared Function NombreHoja(ByVal cod As String, ByVal usados As HashSet(Of String)) As String
        Dim limpio As New String(cod.Select(Function(ch) If(":\/?*[]".IndexOf(ch) >= 0, "_"c, ch)).ToArray())
        ' Leading and trailing apostrophes are trimmed because Excel rejects them at the ends of a
        ' sheet name.
        limpio = limpio.Trim("'"c, " "c)
        If limpio = "" Then limpio = "Remesa"
        If limpio.Length > 31 Then limpio = limpio.Substring(0, 31)
        Dim nombre As String = limpio
        Dim n As Integer = 2
        ' Repeats get " (2)", " (3)" and so on, with the base cut so the total stays within 31; a
        ' repeated 31-character name becomes its first 27 characters plus " (2)".
        While usados.Contains(nombre)
            Dim suf As String = " (" & n.ToString(CultureInfo.InvariantCulture) & ")"
            nombre = limpio.Substring(0, Math.Min(limpio.Length, 31 - suf.Length)) & suf
            n += 1
        End While
        ' The chosen name is recorded so that later sheets in the same workbook avoid it.
        usados.Add(nombre)
        Return nombre
    End Function

End Class
