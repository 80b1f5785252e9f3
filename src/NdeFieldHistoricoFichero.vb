' Builds the weekly NDE summary workbook for a case and scope and saves it in the old Excel binary
' format. Generar first asks NdeFieldHistoricoConsultas for the date span with lab batches. It
' loads the per-day cells for whole Monday-to-Sunday weeks and folds them into one bucket per lab
' and test type for each week. Each week's pending-report snapshot is then added on top. The week
' list is written twice: once as per-type totals on "Resumen" and once row by row on "Detalle".
' The private helpers only create cells, so the column layout lives entirely in Generar.
Imports System.Globalization
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

''' <summary>
''' Resumen NDE por semanas (.xls) del ámbito, desde la primera hasta la última remesa de
''' laboratorio: por semana (lunes a domingo), laboratorio y tipo de ensayo, las uniones
''' remesadas, los informes recibidos y el «report pendiente» del último día del diario NDE de
''' esa semana. Datos de NdeFieldHistoricoConsultas.
''' Hojas: «Resumen» (una fila por semana, dos columnas por tipo) y «Detalle» (semana,
''' laboratorio y tipo).
''' </summary>
Public Module NdeFieldHistoricoFichero

    ''' <summary>
    ''' One bucket per week, lab and type; Done and Informes accumulate daily cells, Report holds
    ''' the end-of-week pending snapshot.
    ''' </summary>
    Private Class FilaSemana
        Public Lab As String
        Public Tipo As String
        Public Done As Integer
        Public Informes As Integer
        Public Report As Integer
    End Class

    ''' <summary>
    ''' Escribe el resumen en <paramref name="ruta"/>. False, con el motivo en
    ''' <paramref name="aviso"/>, si el ámbito no tiene remesas de laboratorio; con True, aviso
    ''' puede señalar semanas sin diario NDE (sin report pendiente).
    ''' </summary>
    Public Function Generar(ByVal idAsunto As Integer, ByVal ambito As String, ByVal ruta As String,
            ByRef aviso As String) As Boolean
        ' Cleared up front so a True result without missing diary weeks leaves the caller an empty
        ' warning.
        aviso = ""
        Dim primera As Date, ultima As Date
        If Not NdeFieldHistoricoConsultas.RangoConDatos(idAsunto, ambito, primera, ultima) Then
            aviso = "No hay remesas de laboratorio en " & NdeFieldConsultas.NombreAmbito(ambito).ToLowerInvariant() & ": no hay nada que resumir."
            Return False
        End If

        ' Semanas de lunes a domingo que cubren el rango.
        Dim lunes0 As Date = LunesDe(primera)
        ' Stretching both ends to full weeks means the first and last weeks also count days
        ' outside the batch span, so their totals cover whole weeks.
        Dim domingoN As Date = LunesDe(ultima).AddDays(6)
        Dim celdas As List(Of NdeFieldHistoricoConsultas.CeldaDia) = NdeFieldHistoricoConsultas.CargarDias(idAsunto, ambito, lunes0, domingoN)

        ' Each tuple is (Monday, Sunday, rows of that week); weeks with no activity are still
        ' added with an empty row list.
        Dim semanas As New List(Of Tuple(Of Date, Date, List(Of FilaSemana)))
        Dim sinDiario As Integer = 0
        Dim tipos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim lunes As Date = lunes0
        ' Walks week by week; lunes stays a Monday because it starts at lunes0 and advances by 7.
        While lunes <= domingoN
            Dim domingo As Date = lunes.AddDays(6)
            Dim mapa As New Dictionary(Of String, FilaSemana)(StringComparer.OrdinalIgnoreCase)
            Dim desde As Date = lunes
            For Each c In celdas.Where(Function(x) x.Dia >= desde AndAlso x.Dia <= domingo)
                ' Fila merges cells whose lab and type differ only in letter case, because the map
                ' key is compared ignoring case.
                Dim f As FilaSemana = Fila(mapa, c.Lab, c.Tipo)
                f.Done += c.Done
                f.Informes += c.Informes
            Next
            ' Report pendiente: foto del último día del diario de la semana.
            Dim ref As NdeFieldHistoricoConsultas.DiaReferencia = NdeFieldHistoricoConsultas.ReferenciaDeSemana(idAsunto, ambito, domingo)
            ' The reference day is looked up from the Sunday, and it only counts if it falls on or
            ' after this Monday, so a snapshot from an earlier week is never reused.
            If ref.Hay AndAlso ref.Fecha >= lunes Then
                For Each c In NdeFieldHistoricoConsultas.CargarReportPendiente(idAsunto, ambito, ref.Fecha)
                    ' Snapshot rows without a type are dropped because they have no column to go
                    ' into.
                    If c.Tipo = "" Then Continue For
                    Fila(mapa, c.Lab, c.Tipo).Report += c.Done
                Next
            Else
                ' A week with no usable diary day keeps Report at zero for every row and is
                ' counted for the final warning.
                sinDiario += 1
            End If
            ' Rows are sorted by lab, then by the type order from NdeFieldHistoricoConsultas, and
            ' the Detalle sheet keeps this order.
            Dim filas As List(Of FilaSemana) = mapa.Values _
                .OrderBy(Function(x) x.Lab, StringComparer.OrdinalIgnoreCase) _
                .ThenBy(Function(x) NdeFieldHistoricoConsultas.OrdenDeTipo(x.Tipo)).ToList()
            For Each f In filas
                tipos.Add(f.Tipo)
            Next
            semanas.Add(Tuple.Create(lunes, domingo, filas))
            lunes = lunes.AddDays(7)
        End While

        ' Only types that appear in some week get a column; ties in OrdenDeTipo are broken
        ' alphabetically.
        Dim listaTipos As List(Of String) = tipos.OrderBy(Function(t) NdeFieldHistoricoConsultas.OrdenDeTipo(t)) _
            .ThenBy(Function(t) t, StringComparer.OrdinalIgnoreCase).ToList()

        Dim wb As New HSSFWorkbook()
        Dim fNegrita As IFont = wb.CreateFont()
        fNegrita.IsBold = True
        Dim eCab As ICellStyle = wb.CreateCellStyle()
        eCab.SetFont(fNegrita)
        eCab.FillForegroundColor = NPOI.HSSF.Util.HSSFColor.Grey25Percent.Index
        eCab.FillPattern = FillPattern.SolidForeground
        eCab.Alignment = HorizontalAlignment.Center
        Dim eTitulo As ICellStyle = wb.CreateCellStyle()
        eTitulo.SetFont(fNegrita)
        Dim eFecha As ICellStyle = wb.CreateCellStyle()
        eFecha.DataFormat = wb.CreateDataFormat().GetFormat("dd/mm/yyyy")

        Dim titulo As String = "Resumen NDE por semanas · " & NdeFieldConsultas.NombreAmbito(ambito) &
            " · " & primera.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " – " & ultima.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)

        ' ---- Resumen: una fila por semana ----
        Dim shR As ISheet = wb.CreateSheet("Resumen")
        Dim t0 As ICell = shR.CreateRow(0).CreateCell(0)
        t0.SetCellValue(titulo)
        t0.CellStyle = eTitulo
        ' Row 2 carries the type names, each merged over its three subcolumns, and row 3 carries
        ' the subcolumn names. With two types the columns are 0–2 fixed, 3–5 and 6–8 for the
        ' types, and 9–11 for TOTAL.
        Dim cabTipos As IRow = shR.CreateRow(2)
        Dim cab As IRow = shR.CreateRow(3)
        Dim fijas As String() = {"Semana", "Desde", "Hasta"}
        For j As Integer = 0 To fijas.Length - 1
            Celda(cab, j, fijas(j), eCab)
        Next
        Dim subCols As String() = {"Remesadas", "Informes", "Report pte."}
        Dim col As Integer = fijas.Length
        For Each tipo In listaTipos.Concat({"TOTAL"})
            Celda(cabTipos, col, tipo, eCab)
            For k As Integer = 0 To subCols.Length - 1
                Celda(cab, col + k, subCols(k), eCab)
            Next
            shR.AddMergedRegion(New NPOI.SS.Util.CellRangeAddress(2, 2, col, col + subCols.Length - 1))
            col += subCols.Length
        Next
        ' Week rows start at row 4, directly under the two header rows.
        Dim i As Integer = 4
        For Each s In semanas
            Dim fila As IRow = shR.CreateRow(i)
            fila.CreateCell(0).SetCellValue(NumeroSemana(s.Item1))
            FechaEn(fila, 1, s.Item1, eFecha)
            FechaEn(fila, 2, s.Item2, eFecha)
            col = fijas.Length
            For Each tipo In listaTipos
                Dim t As String = tipo
                ' A week where a type has no rows gets zeros, because Sum over an empty list is 0.
                Dim propias = s.Item3.Where(Function(x) String.Equals(x.Tipo, t, StringComparison.OrdinalIgnoreCase)).ToList()
                EscribirTres(fila, col, propias.Sum(Function(x) x.Done), propias.Sum(Function(x) x.Informes), propias.Sum(Function(x) x.Report))
                col += subCols.Length
            Next
            ' TOTAL adds every row of the week, so it equals the sum of the per-type blocks.
            EscribirTres(fila, col, s.Item3.Sum(Function(x) x.Done), s.Item3.Sum(Function(x) x.Informes), s.Item3.Sum(Function(x) x.Report))
            i += 1
        Next
        shR.SetColumnWidth(0, 12 * 256)
        shR.SetColumnWidth(1, 12 * 256)
        shR.SetColumnWidth(2, 12 * 256)
        ' Freezes the Semana/Desde/Hasta columns and the title and header rows (rows 0–3).
        shR.CreateFreezePane(3, 4)

        ' ---- Detalle: semana, laboratorio y tipo ----
        Dim shD As ISheet = wb.CreateSheet("Detalle")
        Dim d0 As ICell = shD.CreateRow(0).CreateCell(0)
        d0.SetCellValue(titulo)
        d0.CellStyle = eTitulo
        Dim cabD As IRow = shD.CreateRow(2)
        Dim titulosD As String() = {"Semana", "Desde", "Hasta", "Laboratorio", "Tipo", "Uniones remesadas", "Informes", "Report pendiente"}
        For j As Integer = 0 To titulosD.Length - 1
            Celda(cabD, j, titulosD(j), eCab)
            ' Widths are in 1/256 of a character; the Laboratorio column (index 3) gets 22
            ' characters and the rest get 14.
            shD.SetColumnWidth(j, If(j = 3, 22, 14) * 256)
        Next
        ' Detalle has a single header row, so its data starts one row higher than on Resumen.
        i = 3
        For Each s In semanas
            For Each f In s.Item3
                Dim fila As IRow = shD.CreateRow(i)
                fila.CreateCell(0).SetCellValue(NumeroSemana(s.Item1))
                FechaEn(fila, 1, s.Item1, eFecha)
                FechaEn(fila, 2, s.Item2, eFecha)
                fila.CreateCell(3).SetCellValue(f.Lab)
                fila.CreateCell(4).SetCellValue(f.Tipo)
                EscribirTres(fila, 5, f.Done, f.Informes, f.Report)
                i += 1
            Next
        Next
        shD.CreateFreezePane(0, 3)

        ' The file is created or overwritten before the warning is built, so a True result always
        ' means the workbook was written.
        Using fs As IO.FileStream = IO.File.Create(ruta)
            wb.Write(fs, False)
        End Using

        If sinDiario > 0 Then
            aviso = sinDiario.ToString(CultureInfo.InvariantCulture) & " de " & semanas.Count.ToString(CultureInfo.InvariantCulture) &
                " semanas no tienen ningún día del diario NDE calculado: su «report pendiente» va a cero."
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns the bucket for lab and type, creating and storing it on first use; the key joins
    ''' both values with "|".
    ''' </summary>
    Private Function Fila(ByVal mapa As Dictionary(Of String, FilaSemana), ByVal lab As String, ByVal tipo As String) As FilaSemana
        Dim clave As String = lab & "|" & tipo
        Dim f As FilaSemana = Nothing
        If Not mapa.TryGetValue(clave, f) Then
            f = New FilaSemana With {.Lab = lab, .Tipo = tipo}
            mapa(clave) = f
        End If
        Return f
    End Function

    ''' <summary>Lunes de la semana de la fecha.</summary>
    Private Function LunesDe(ByVal d As Date) As Date
        ' Drops the time and goes back to Monday: Sunday (0) goes back (0+6) mod 7 = 6 days,
        ' Wednesday (3) goes back 2, and Monday goes back 0.
        Return d.Date.AddDays(-((CInt(d.DayOfWeek) + 6) Mod 7))
    End Function

    ''' <summary>«2024-S07»: año y semana ISO del lunes dado.</summary>
    Private Function NumeroSemana(ByVal lunes As Date) As String
        ' El jueves de la semana decide el año ISO.
        Dim jueves As Date = lunes.AddDays(3)
        ' The week is numbered by the Thursday's position in its year: a Thursday on day 45 gives
        ' (45−1)\7+1 = 7, which prints as "S07".
        Dim semana As Integer = (jueves.DayOfYear - 1) \ 7 + 1
        Return jueves.Year.ToString(CultureInfo.InvariantCulture) & "-S" & semana.ToString("00", CultureInfo.InvariantCulture)
    End Function

    Private Sub Celda(ByVal fila As IRow, ByVal col As Integer, ByVal texto As String, ByVal estilo As ICellStyle)
        Dim c As ICell = fila.CreateCell(col)
        c.SetCellValue(texto)
        c.CellStyle = estilo
    End Sub

    Private Sub FechaEn(ByVal fila As IRow, ByVal col As Integer, ByVal d As Date, ByVal estilo As ICellStyle)
        Dim c As ICell = fila.CreateCell(col)
        c.SetCellValue(d)
        c.CellStyle = estilo
    End Sub

    Private Sub EscribirTres(ByVal fila As IRow, ByVal col As Integer, ByVal a As Integer, ByVal b As Integer, ByVal c As Integer)
        fila.CreateCell(col).SetCellValue(a)
        fila.CreateCell(col + 1).SetCellValue(b)
        fila.CreateCell(col + 2).SetCellValue(c)
    End Sub

End Module
