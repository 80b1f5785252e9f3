' Fills the SELRIRA-VT Excel template with header, joint rows and footer. It copies the template
' to the output path and writes single cells through DocumentoXlsxEditor. GenerarXlsx validates
' the input, picks the one-sheet layout for up to 25 joints or the two-page sheet for up to 74,
' and calls RellenarCabecera, RellenarFilas, RellenarCabeceraPagina2 and RellenarPie before
' Guardar. Every cell address is fixed per layout, so a template change needs matching edits here.
' hojaPdf tells the caller which sheet was used, and it is left empty for the two-page layout.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO

''' <summary>
''' Rellena la plantilla oficial SELRIRA-VT (Excel) sin alterar formato, bordes ni combinaciones.
''' Solo escribe celdas de datos; el XML del .xlsx no se regenera.
''' </summary>
Public NotInheritable Class InformeVisualRemesaExcel

    ''' <summary>
    ''' These names must match the template's sheet names exactly, including the trailing space in
    ''' the two-page name.
    ''' </summary>
    Public Const NombreHojaUna As String = "UNA SOLO HOJA"
    Public Const NombreHojaDos As String = "DE 2 HOJAS "
    ''' <summary>Maximo filas por hoja/pagina segun la plantilla SELRIRA-VT (filas 17-41).</summary>
    Public Const MaxFilasUnaHoja As Integer = 25
    ''' <summary>
    ''' The two-page sheet holds 39 rows on page one (rows 17 to 55) and 35 on page two (rows 65 to
    ''' 99).
    ''' </summary>
    Public Const MaxFilasPagina1Dos As Integer = 39
    Public Const MaxFilasPagina2Dos As Integer = 35
    ''' <summary>
    ''' Equal to 39 plus 35 and checked before the template is copied.
    ''' </summary>
    Public Const MaxFilasDosHojas As Integer = 74

#Region "DTOs"

    ''' <summary>
    ''' Material defaults to CS and the date to today. An empty PlaceAndDate makes the footer build
    ''' its own text from Place and the date.
    ''' </summary>
    Public NotInheritable Class DatosCabecera
        Public Property ReportNr As String = ""
        Public Property JobNr As String = ""
        Public Property Cliente As String = ""
        Public Property Place As String = ""
        Public Property Material As String = "CS"
        Public Property Wps As String = ""
        Public Property Inspector As String = ""
        Public Property FechaInforme As Date = Date.Today
        Public Property PlaceAndDate As String = ""
    End Class

    ''' <summary>
    ''' Each property is written untrimmed to one column of a joint row.
    ''' </summary>
    Public NotInheritable Class FilaUnion
        Public Property Dwg As String = ""
        Public Property Spec As String = ""
        Public Property Material As String = ""
        Public Property Weld As String = ""
        Public Property Tipo As String = ""
        Public Property Diametro As String = ""
        Public Property Thickness As String = ""
        Public Property Welder As String = ""
    End Class

#End Region

    Private Sub New()
    End Sub

    ''' <summary>
    ''' err and hojaPdf are cleared first so stale values are never returned. All validation happens
    ''' before the copy, so failing input leaves the output path untouched. Returns True only after
    ''' the editor has saved.
    ''' </summary>
    Public Shared Function GenerarXlsx(rutaPlantilla As String, rutaSalida As String,
                                       cab As DatosCabecera, filas As IList(Of FilaUnion),
                                       ByRef hojaPdf As String, ByRef err As String) As Boolean
        err = ""
        hojaPdf = ""
        If String.IsNullOrWhiteSpace(rutaPlantilla) OrElse Not File.Exists(rutaPlantilla) Then
            err = "No se encuentra la plantilla SELRIRA-VT."
            Return False
        End If
        If cab Is Nothing Then
            err = "Cabecera VT no valida."
            Return False
        End If
        ' Nothing entries are removed before counting, so row numbers run consecutively over the
        ' remaining joints.
        Dim uls = (If(filas, New List(Of FilaUnion)())).Where(Function(f) f IsNot Nothing).ToList()
        If uls.Count = 0 Then
            err = "La remesa no tiene uniones para el informe."
            Return False
        End If
        If uls.Count > MaxFilasDosHojas Then
            err = "La remesa tiene " & uls.Count.ToString(CultureInfo.InvariantCulture) &
                  " uniones; el maximo de la plantilla es " & MaxFilasDosHojas.ToString(CultureInfo.InvariantCulture) & "."
            Return False
        End If

        Try
            Dim dir = Path.GetDirectoryName(rutaSalida)
            If Not String.IsNullOrWhiteSpace(dir) AndAlso Not Directory.Exists(dir) Then
                Directory.CreateDirectory(dir)
            End If

            ' An existing output file is overwritten. The editor only opens the copy, never the
            ' template.
            File.Copy(rutaPlantilla, rutaSalida, True)

            ' For example, 25 joints use the single sheet. With 40 joints, 39 go on page one and 1
            ' on page two, numbered 40.
            Dim una As Boolean = uls.Count <= MaxFilasUnaHoja
            Using ed As New DocumentoXlsxEditor(rutaSalida)
                If una Then
                    RellenarCabecera(ed, NombreHojaUna, cab, "")
                    RellenarFilas(ed, NombreHojaUna, uls, 17)
                    RellenarPie(ed, NombreHojaUna, cab, 49, 47)
                    hojaPdf = NombreHojaUna
                Else
                    Dim pag1 = uls.Take(MaxFilasPagina1Dos).ToList()
                    Dim pag2 = uls.Skip(MaxFilasPagina1Dos).ToList()
                    RellenarCabecera(ed, NombreHojaDos, cab, "Sheet 1 of 2")
                    RellenarFilas(ed, NombreHojaDos, pag1, 17)
                    RellenarCabeceraPagina2(ed, NombreHojaDos, cab)
                    ' Passing 39 as nBase continues the numbering at 40 on page two.
                    RellenarFilas(ed, NombreHojaDos, pag2, 65, MaxFilasPagina1Dos)
                    RellenarPie(ed, NombreHojaDos, cab, 107, 105)
                    hojaPdf = ""
                End If
                ed.Guardar()
            End Using
            Return True
        Catch ex As Exception
            err = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appending "" turns Nothing into an empty string before Trim. The WPS cell is written only
    ''' when there is text, otherwise the template keeps its own content. The date is written as an
    ''' OLE Automation number so the cell's date format shows it. A blank sheetOf leaves J7 as the
    ''' template has it.
    ''' </summary>
    Private Shared Sub RellenarCabecera(ed As DocumentoXlsxEditor, hoja As String, cab As DatosCabecera, sheetOf As String)
        ed.Escribir(hoja, "G5", "Job Nr: " & (cab.JobNr + "").Trim())
        ed.Escribir(hoja, "I5", "Report Nr: " & (cab.ReportNr + "").Trim())
        ed.Escribir(hoja, "D6", "Client: " & (cab.Cliente + "").Trim())
        ed.Escribir(hoja, "I6", "Place: " & (cab.Place + "").Trim())
        ed.Escribir(hoja, "D8", (cab.Material + "").Trim())
        If Not String.IsNullOrWhiteSpace(cab.Wps) Then
            ed.Escribir(hoja, "D9", cab.Wps.Trim())
        End If
        ed.Escribir(hoja, "J10", cab.FechaInforme.ToOADate())
        If sheetOf.Length > 0 Then ed.Escribir(hoja, "J7", sheetOf)
    End Sub

    ''' <summary>
    ''' Mirrors the page-one header 52 rows lower (5 to 57, 6 to 58, 8 to 60, 9 to 61). The report
    ''' date is not repeated here.
    ''' </summary>
    Private Shared Sub RellenarCabeceraPagina2(ed As DocumentoXlsxEditor, hoja As String, cab As DatosCabecera)
        ed.Escribir(hoja, "G57", "Job Nr: " & (cab.JobNr + "").Trim())
        ed.Escribir(hoja, "I57", "Report Nr: " & (cab.ReportNr + "").Trim())
        ed.Escribir(hoja, "D58", "Client: " & (cab.Cliente + "").Trim())
        ed.Escribir(hoja, "I58", "Place: " & (cab.Place + "").Trim())
        ed.Escribir(hoja, "D60", (cab.Material + "").Trim())
        If Not String.IsNullOrWhiteSpace(cab.Wps) Then
            ed.Escribir(hoja, "D61", cab.Wps.Trim())
        End If
        ed.Escribir(hoja, "J59", "Sheet  2 of 2")
    End Sub

    ''' <summary>Escribe filas desde <paramref name="filaInicio"/>; <paramref name="nBase"/> inicia la numeracion (p.ej. union 40 en 2hojas pagina 2).</summary>
    Private Shared Sub RellenarFilas(ed As DocumentoXlsxEditor, hoja As String, filas As IList(Of FilaUnion), filaInicio As Integer, Optional nBase As Integer = 0)
        ' Row i goes to sheet row filaInicio + i with number nBase + i + 1. For example, index 0
        ' on page two goes to row 65 and is numbered 40.
        For i As Integer = 0 To filas.Count - 1
            Dim u = filas(i)
            Dim fila = filaInicio + i
            ed.Escribir(hoja, "A" & fila.ToString(CultureInfo.InvariantCulture), nBase + i + 1)
            ed.Escribir(hoja, "B" & fila.ToString(CultureInfo.InvariantCulture), u.Dwg)
            ed.Escribir(hoja, "D" & fila.ToString(CultureInfo.InvariantCulture), u.Spec)
            ed.Escribir(hoja, "E" & fila.ToString(CultureInfo.InvariantCulture), u.Material)
            ed.Escribir(hoja, "F" & fila.ToString(CultureInfo.InvariantCulture), u.Weld)
            ed.Escribir(hoja, "G" & fila.ToString(CultureInfo.InvariantCulture), u.Tipo)
            ed.Escribir(hoja, "H" & fila.ToString(CultureInfo.InvariantCulture), u.Diametro)
            ed.Escribir(hoja, "I" & fila.ToString(CultureInfo.InvariantCulture), u.Thickness)
            ed.Escribir(hoja, "J" & fila.ToString(CultureInfo.InvariantCulture), u.Welder)
        Next
    End Sub

    ''' <summary>
    ''' A non-blank PlaceAndDate is written as given. Otherwise the footer becomes Place, a comma
    ''' and the date in dd/MM/yyyy using the current culture. The inspector line is written only
    ''' when a name is present. The callers pass rows 49 and 47 for one sheet and 107 and 105 for
    ''' two pages.
    ''' </summary>
    Private Shared Sub RellenarPie(ed As DocumentoXlsxEditor, hoja As String, cab As DatosCabecera, filaPlaceDate As Integer, filaInspectorHint As Integer)
        Dim pd = (If(cab.PlaceAndDate, "") + "").Trim()
        If pd.Length = 0 Then
            pd = (If(cab.Place, "") + "").Trim() & ", " & cab.FechaInforme.ToString("dd/MM/yyyy", CultureInfo.CurrentCulture)
        End If
        ed.Escribir(hoja, "B" & filaPlaceDate.ToString(CultureInfo.InvariantCulture), pd)
        Dim insp = (If(cab.Inspector, "") + "").Trim()
        If insp.Length > 0 Then
            ed.Escribir(hoja, "F" & filaInspectorHint.ToString(CultureInfo.InvariantCulture), "VT technician ( level II): " & insp)
        End If
    End Sub

End Class
