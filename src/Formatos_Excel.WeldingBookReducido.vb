' Builds a reduced welding map as a PDF, and optionally as an Excel workbook, from the first table
' of a DataSet. Excel is driven through COM interop on a template stored in the resources. Rows
' are first sorted by the text and numeric parts of their joint code. The sheet then gets a fixed
' seven-row header, and each joint takes two sheet rows from row 8 down. Finally, a three-row
' block is copied from the template after every 40 data rows, a page break follows each block, and
' the print setup is applied. The Excel instance is always closed and released in the Finally
' block, whether or not the export succeeded.
Imports Microsoft.Office.Interop.Excel
Imports System.Reflection
Imports System.Drawing.Imaging
Imports System.Drawing.Color
Imports System.IO
Partial Public Class Formatos_Excel

    ''' <summary>
    ''' Returns 1 when the PDF (and the xlsx when exc = 1) was written, and 0 when an exception
    ''' occurs inside the Try. Errors raised while preparing the table, before the Try, propagate to
    ''' the caller. ds_.Tables(0) must contain every column read below. The two helper columns added
    ''' here remain in the caller's table after the call.
    ''' </summary>
    Function excel_welding_book_reducido(nombre_archivo As String, ds_ As DataSet, ByVal exc As Integer) As Integer

        Dim resp As Integer = -1

        Dim DT As System.Data.DataTable = ds_.Tables(0)

        ' The check lets the method run again on the same DataSet without failing on duplicate
        ' columns.
        If Not DT.Columns.Contains("PrefijoTexto") Then
            DT.Columns.Add("PrefijoTexto", GetType(String))
        End If

        If Not DT.Columns.Contains("NumeroExtraido") Then
            DT.Columns.Add("NumeroExtraido", GetType(Double))
        End If

        For Each row As DataRow In DT.Rows
            Dim codUnion As String = row("cod_union").ToString().Trim()

            Dim prefijo As String = ""
            Dim numero As String = ""
            ' FirstOrDefault returns Chr(0) for an empty code. That is not a digit, so an empty
            ' code is treated as starting with text.
            Dim empiezaConTexto As Boolean = Not Char.IsDigit(codUnion.FirstOrDefault())

            ' Digits and dots go to the number and every other character goes to the prefix,
            ' wherever they appear. For example, "AB12.5C" gives prefix "ABC" and number "12.5",
            ' while "12A" gives number "12" and prefix "A".
            For Each c As Char In codUnion
                If Char.IsDigit(c) OrElse c = "."c Then
                    numero &= c
                Else
                    prefijo &= c
                End If
            Next

            ' Codes that start with a digit keep an empty prefix, so they sort ahead of every
            ' lettered code. "12A" is therefore stored as ("", 12) and comes before ("AB", 1).
            If Not empiezaConTexto Then
                row("PrefijoTexto") = "" ' insertarlos primero
                ' A number that does not parse (no digits, or several dots such as "1.2.3")
                ' becomes Double.MaxValue and sorts last within its prefix. Parsing uses the
                ' current culture, so the meaning of the dot depends on it.
                row("NumeroExtraido") = If(Double.TryParse(numero, Nothing), CDbl(numero), Double.MaxValue)
            Else
                row("PrefijoTexto") = prefijo
                row("NumeroExtraido") = If(Double.TryParse(numero, Nothing), CDbl(numero), Double.MaxValue)
            End If
        Next

        Dim view As New DataView(DT)
        ' cod_union breaks ties between codes that share a prefix and number, such as "A1" and
        ' "1A" when both would otherwise match.
        view.Sort = "PrefijoTexto ASC, NumeroExtraido ASC, cod_union ASC"

        ' ToTable copies the rows in sorted order. DT1 drives all sheet output, while DT keeps its
        ' original order.
        Dim DT1 As System.Data.DataTable = view.ToTable()

        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim oExcel_Spool_book As Application = Nothing
        Dim xlWorkBook As Workbook = Nothing
        Dim oSheet_Spool_book As Worksheet = Nothing

        Try

            oExcel_Spool_book = New Application()
            Dim oBooks_Spool_book As Workbooks

            ' Turning alerts off stops SaveAs and Close from showing dialogs. The Finally block
            ' turns them back on before quitting.
            oExcel_Spool_book.DisplayAlerts = False

            Dim index As Long = 0

            Dim path_file_old As Byte() = My.Resources.reducido

            ' The template is written to a fixed folder on every call, overwriting the previous
            ' copy. The folder must already exist.
            File.WriteAllBytes("C:\Solvirel_dodom\Control_Calidad\Welding_Book\reducido.xlsx", path_file_old)

            oBooks_Spool_book = oExcel_Spool_book.Workbooks
            xlWorkBook = oBooks_Spool_book.Open("C:\Solvirel_dodom\Control_Calidad\Welding_Book\reducido.xlsx")

            ' The template must contain a sheet named "WB".
            oSheet_Spool_book = xlWorkBook.Worksheets("WB")
            oSheet_Spool_book.Activate()


            'Cargamos la cabecera
            Dim iso_control As String = ""
            Dim revision As String = ""
            Dim zona As String = ""
            Dim origin_file As String = ""

            Dim name_file() As String

            ' name_file(0) is the text before the first underscore, which is the same value shown
            ' as "Asunto" in E3.
            name_file = nombre_archivo.Split("_".ToCharArray)

            origin_file = name_file(0)

            ' The header values come from the first sorted row only. If DT1 is empty, Rows(0)
            ' throws, and the method returns 0 through the Catch.
            For jj As Integer = 0 To 0

                iso_control = DT1.Rows(jj)("ISOMETRICO").ToString()
                revision = DT1.Rows(jj)("revision").ToString()
                zona = DT1.Rows(jj)("UNIDAD").ToString()
            Next

            ' Every row defaults to height 15. Header rows 1–4 then get height 27 and bold text.
            oSheet_Spool_book.Rows.RowHeight = 15

            For i1 As Integer = 1 To 4
                With oSheet_Spool_book.Rows.Item(i1)
                    .RowHeight = 27
                    .Cells.Font.Bold = True
                End With
            Next

            ' The same HvoRemesaColsGrid value is used again as the data font size in the row
            ' loop.
            oSheet_Spool_book.Columns.ColumnWidth = HvoRemesaColsGrid
            oSheet_Spool_book.Columns.HorizontalAlignment = XlHAlign.xlHAlignCenter
            oSheet_Spool_book.Columns.VerticalAlignment = XlVAlign.xlVAlignCenter

            ' Columns A–D and I–J are narrowed to width 8, which also sets the A1 width used to
            ' place the logo.
            For i1 As Integer = 1 To 4
                With oSheet_Spool_book.Columns.Item(i1)
                    .Columns.ColumnWidth = 8
                    .HorizontalAlignment = XlHAlign.xlHAlignCenter
                    .VerticalAlignment = XlVAlign.xlVAlignCenter
                End With
            Next

            For i1 As Integer = 9 To 10
                With oSheet_Spool_book.Columns.Item(i1)
                    .Columns.ColumnWidth = 8
                    .HorizontalAlignment = XlHAlign.xlHAlignCenter
                    .VerticalAlignment = XlVAlign.xlVAlignCenter
                End With
            Next

            ' Rows 6–7 form the two-line column header, matching the two sheet rows written for
            ' each joint.
            For i1 As Integer = 6 To 7
                oSheet_Spool_book.Rows.Item(i1).Cells.Font.Bold = True
            Next

            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(1, "a"), oSheet_Spool_book.Cells(4, "d")).Cells.MergeCells = True

            With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(1, "e"), oSheet_Spool_book.Cells(2, "r"))
                .Cells.MergeCells = True
                .Cells.Font.Size = 20
            End With

            For i1 As Integer = 1 To 4
                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(i1, "s"), oSheet_Spool_book.Cells(i1, "u"))
                    .Cells.MergeCells = True
                    .Cells.Font.Size = 20
                End With
            Next

            For i1 As Integer = 3 To 4
                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(i1, "e"), oSheet_Spool_book.Cells(i1, "i"))
                    .Cells.MergeCells = True
                    .Cells.Font.Size = 20
                End With

                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(i1, "j"), oSheet_Spool_book.Cells(i1, "r"))
                    .Cells.MergeCells = True
                    .Cells.Font.Size = 20
                End With
            Next

            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(1, "a"), oSheet_Spool_book.Cells(4, "d")).Cells.MergeCells = True
            ' "Join" spans B6:D6 above Nº, Ø/Type and Sch/Rat, and "WELDER" spans I6:J6 above Weld
            ' 1 and Weld 2.
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "b"), oSheet_Spool_book.Cells(6, "d")).Cells.MergeCells = True
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "i"), oSheet_Spool_book.Cells(6, "j")).Cells.MergeCells = True

            With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(1, "a"), oSheet_Spool_book.Cells(4, "U"))
                .Interior.Color = AliceBlue
                .Borders.LineStyle = XlLineStyle.xlContinuous
            End With

            ' Columns that have only one label are merged across rows 6–7, the same columns merged
            ' per joint in the data loop.
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "e"), oSheet_Spool_book.Cells(7, "e")).Cells.MergeCells = True
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "f"), oSheet_Spool_book.Cells(7, "f")).Cells.MergeCells = True
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "h"), oSheet_Spool_book.Cells(7, "h")).Cells.MergeCells = True
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "m"), oSheet_Spool_book.Cells(7, "m")).Cells.MergeCells = True
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "n"), oSheet_Spool_book.Cells(7, "n")).Cells.MergeCells = True
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "t"), oSheet_Spool_book.Cells(7, "t")).Cells.MergeCells = True
            oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "u"), oSheet_Spool_book.Cells(7, "u")).Cells.MergeCells = True

            With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(6, "a"), oSheet_Spool_book.Cells(7, "U"))
                .Interior.Color = AliceBlue
                .Borders.LineStyle = XlLineStyle.xlContinuous
            End With


            ' The title is in E1 and the subject in E3. Zone and isometric go in J3 and J4, and
            ' the revision goes in S3.
            oSheet_Spool_book.Cells(1, "e") = "WELDINGMAP reducido"
            oSheet_Spool_book.Cells(3, "e") = "Asunto: " & nombre_archivo.Split("_".ToCharArray)(0)
            oSheet_Spool_book.Cells(3, "j") = "Zona: " & zona
            oSheet_Spool_book.Cells(4, "j") = "Isométrico: " & iso_control
            oSheet_Spool_book.Cells(3, "s") = "Revisión " & revision

            ' The row 6 labels describe the first line of each joint, and the row 7 labels
            ' describe its second line.
            oSheet_Spool_book.Cells(6, "a") = "Location"
            oSheet_Spool_book.Cells(6, "b") = "Join"
            oSheet_Spool_book.Cells(6, "e") = "WPS"
            oSheet_Spool_book.Cells(6, "f") = "Mat. Base"
            oSheet_Spool_book.Cells(6, "g") = "Nº Head 1"
            oSheet_Spool_book.Cells(6, "h") = "Date"
            oSheet_Spool_book.Cells(6, "i") = "WELDER"
            oSheet_Spool_book.Cells(6, "k") = "Rod"
            oSheet_Spool_book.Cells(6, "l") = "Electr."
            oSheet_Spool_book.Cells(6, "m") = "Insp. Visual "
            oSheet_Spool_book.Cells(6, "n") = "NT Reinf."
            oSheet_Spool_book.Cells(6, "o") = "P.M."
            oSheet_Spool_book.Cells(6, "p") = "LP raiz"
            oSheet_Spool_book.Cells(6, "q") = "Ferrita"
            oSheet_Spool_book.Cells(6, "r") = "T.T."
            oSheet_Spool_book.Cells(6, "s") = "Rx Att"
            oSheet_Spool_book.Cells(6, "t") = "Rx 1ª Rep."
            oSheet_Spool_book.Cells(6, "u") = "Rx 2ª Rep."

            oSheet_Spool_book.Cells(7, "a") = "Spool"
            oSheet_Spool_book.Cells(7, "b") = "Nº"
            oSheet_Spool_book.Cells(7, "c") = "Ø/Type "
            oSheet_Spool_book.Cells(7, "d") = "Sch/Rat"
            oSheet_Spool_book.Cells(7, "g") = "Nº Head 2"
            oSheet_Spool_book.Cells(7, "i") = "Weld 1"
            oSheet_Spool_book.Cells(7, "j") = "Weld 2"
            oSheet_Spool_book.Cells(7, "k") = "Head Rod"
            oSheet_Spool_book.Cells(7, "l") = "Head E"
            oSheet_Spool_book.Cells(7, "o") = "U.S."
            oSheet_Spool_book.Cells(7, "p") = "LP final"
            oSheet_Spool_book.Cells(7, "q") = "IPM"
            oSheet_Spool_book.Cells(7, "r") = "H.B."
            oSheet_Spool_book.Cells(7, "s") = "Rx Dtt"

            'Logo Izquierda
            Dim celdaRef = oSheet_Spool_book.Cells(1, 1) ' Usamos A1 como referencia para medir espacio disponible
            ' The width and height of A1 are measured as the gap to the next cell's Left or Top.
            Dim anchoDisponible As Double = (celdaRef.Offset(0, 1).Left - celdaRef.Left)

            ' A 340×255 box is centred on A1 and clamped to at least 1. With A1 about 48 points
            ' wide and 27 high, Left is 0 + 24 − 170 = −146, so it becomes 1. The picture then
            ' ends up at Left 26 and Top 6.
            Dim logoIzquierda As Single = celdaRef.Left + (anchoDisponible / 2) - (340 / 2)
            If logoIzquierda < 1 Then logoIzquierda = 1

            Dim altoDisponible As Double = (celdaRef.Offset(1, 0).Top - celdaRef.Top)
            Dim logoArriba As Single = celdaRef.Top + (altoDisponible / 2) - (255 / 2)
            If logoArriba < 1 Then logoArriba = 1

            ' The logo is saved to Documents as a PNG so Pictures.Insert can load it from a path.
            ' The file is deleted once the picture has been placed.
            My.Resources.logo_solvirel1.Save(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\logo-solvirel.png", System.Drawing.Imaging.ImageFormat.Png)
            Dim rutaImagen1 As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\logo-solvirel.png"

            Dim logoHojaExcel2 = oSheet_Spool_book.Pictures.Insert(rutaImagen1)

            With logoHojaExcel2

                .Left = logoIzquierda + 25
                .Top = logoArriba + 5
                .Width = 70
                .Height = 35

            End With

            IO.File.Delete(My.Computer.FileSystem.SpecialDirectories.MyDocuments & "\logo-solvirel.png")

            ' Data starts at row 8, directly below the two header rows.
            index = 8

            ' Each joint fills row index (first line) and row index + 1 (second line).
            For Each rowdt3 In DT1.Rows

                oSheet_Spool_book.Cells(index, "a") = rowdt3("Ubicacion")
                oSheet_Spool_book.Cells(index, "b") = rowdt3("cod_union")
                oSheet_Spool_book.Cells(index, "c") = rowdt3("diametro")


                ' A schedule containing "#" is left out of the first line and written on the
                ' second. For example, "40" goes to D on the first line, and "150#" goes to D on
                ' the second. A null schedule leaves both cells empty.
                If Not IsDBNull(rowdt3("schedule")) Then
                    oSheet_Spool_book.Cells(index, "d") = IIf(rowdt3("schedule").contains("#"), "", rowdt3("schedule"))
                End If


                oSheet_Spool_book.Cells(index, "e") = rowdt3("WPS")
                oSheet_Spool_book.Cells(index, "f") = rowdt3("material")
                oSheet_Spool_book.Cells(index, "g") = rowdt3("COLADA1")
                oSheet_Spool_book.Cells(index, "h") = rowdt3("F_SOLDADO")
                oSheet_Spool_book.Cells(index, "i") = rowdt3("SOLDADOR1")
                oSheet_Spool_book.Cells(index, "j") = rowdt3("SOLDADOR2")
                oSheet_Spool_book.Cells(index, "m") = rowdt3("INFORME1")

                oSheet_Spool_book.Cells(index, "o") = rowdt3("INFORME7")
                oSheet_Spool_book.Cells(index, "p") = rowdt3("INFORME11")
                oSheet_Spool_book.Cells(index, "q") = rowdt3("INFORME10")

                oSheet_Spool_book.Cells(index, "r") = rowdt3("INFORME17")
                oSheet_Spool_book.Cells(index, "s") = rowdt3("INFORME3")


                ' The joint type sits under the diameter, filling the "Ø/Type" pair.
                oSheet_Spool_book.Cells(index + 1, "c") = rowdt3("tipo_union")

                If Not IsDBNull(rowdt3("schedule")) Then
                    oSheet_Spool_book.Cells(index + 1, "d") = IIf(Not rowdt3("schedule").contains("#"), "", rowdt3("schedule"))
                End If

                oSheet_Spool_book.Cells(index + 1, "g") = rowdt3("COLADA2")

                oSheet_Spool_book.Cells(index + 1, "o") = rowdt3("INFORME8")
                oSheet_Spool_book.Cells(index + 1, "p") = rowdt3("INFORME2")
                oSheet_Spool_book.Cells(index + 1, "q") = rowdt3("INFORME9")

                oSheet_Spool_book.Cells(index + 1, "r") = rowdt3("INFORME6")
                oSheet_Spool_book.Cells(index + 1, "s") = rowdt3("INFORME4")

                ' Columns E, F, H, I, J, M and N hold a single value per joint, so their two cells
                ' are merged.
                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "e"), oSheet_Spool_book.Cells(index + 1, "e"))
                    .Cells.MergeCells = True
                End With

                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "f"), oSheet_Spool_book.Cells(index + 1, "f"))
                    .Cells.MergeCells = True
                End With

                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "h"), oSheet_Spool_book.Cells(index + 1, "h"))
                    .Cells.MergeCells = True
                End With

                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "i"), oSheet_Spool_book.Cells(index + 1, "i"))
                    .Cells.MergeCells = True
                End With

                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "j"), oSheet_Spool_book.Cells(index + 1, "j"))
                    .Cells.MergeCells = True
                End With

                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "m"), oSheet_Spool_book.Cells(index + 1, "m"))
                    .Cells.MergeCells = True
                End With

                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "n"), oSheet_Spool_book.Cells(index + 1, "n"))
                    .Cells.MergeCells = True
                End With

                ' The whole A:U block of the joint gets normal weight, wrapping, thin inner
                ' borders and an outline.
                With oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "a"), oSheet_Spool_book.Cells(index + 1, "u"))
                    .Cells.WrapText = True
                    .Cells.Font.Bold = False
                    .Cells.Font.Size = HvoRemesaColsGrid
                    With .Borders
                        .LineStyle = XlLineStyle.xlContinuous
                        .Weight = 1
                    End With

                    .Cells.BorderAround2(LineStyle:=XlLineStyle.xlContinuous)

                End With


                ' The joint code in B is merged across both lines and shown larger and bold, so it
                ' stands out.
                oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "b"), oSheet_Spool_book.Cells(index + 1, "b")).Cells.MergeCells = True

                oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "b"), oSheet_Spool_book.Cells(index + 1, "b")).Cells.Font.Bold = True
                oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "b"), oSheet_Spool_book.Cells(index + 1, "b")).Cells.Font.Size = 14


                ' The report columns O:U use a smaller font so their values fit.
                oSheet_Spool_book.Range(oSheet_Spool_book.Cells(index, "o"), oSheet_Spool_book.Cells(index + 1, "u")).Cells.Font.Size = 6

                index = index + 2


            Next

            Dim strfile_pdf As String
            strfile_pdf = String.Empty

            Const ArchivoActivo_Package_book As String = "C:\Solvirel_dodom\Control_Calidad\Welding_Book\"
            Dim fileNameXLS_Spool_book = ArchivoActivo_Package_book & nombre_archivo & "_reducido"

            'Buscar la última fila no vacía desde A=100000, retrocediendo hasta encontrar el primer valor. 
            Dim ultimaFila As Long

            Dim filaActual, i As Integer

            ' AA1:AU3 is 21 columns wide, the same width as A:U, so the pasted block lines up with
            ' the data columns.
            Const fin_1 As String = "AA1:AU3"

            filaActual = 3 'Numero de filas que se copiaran
            Dim numero_filas_cuadro As Integer = 40
            Dim filas_cabecera As Integer = 7

            ' End(xlUp) from A100000 finds the last non-empty cell in column A. Column A is only
            ' written on the first line of each joint. With 30 joints the result is 8 + 58 = 66.
            ultimaFila = oSheet_Spool_book.Range("A100000").End(XlDirection.xlUp).Row

            ' Dividing by 40 gives the number of blocks to insert. For 30 joints, (66 − 7) / 40 =
            ' 1.475, which rounds up to 2.
            Dim totalHojas As Integer = Math.Ceiling((ultimaFila - filas_cabecera) / numero_filas_cuadro)

            ' Set header lines
            oSheet_Spool_book.ResetAllPageBreaks()

            'Configurar repetición de títulos
            oSheet_Spool_book.PageSetup.PrintTitleRows = "$1:$7" ' Esto repetirá las filas A1 a A7 como encabezado en cada página' Ajusta el rango según lo que quieras que se repita

            ' The first insertion lands at row 48, directly after 40 data rows (20 joints).
            ' Because 40 is even, no joint is split across a block.
            Dim filaIniDestino As Integer = numero_filas_cuadro + filas_cabecera + 1

            Dim Parte_Col As String = ExcelColName(21)

            ' Insertar y copiar bloques dentro de cada hoja
            For i = 1 To totalHojas

                ' Inserting the rows shifts the remaining data down. Any merges the new rows pick
                ' up are then cleared, so the paste is not blocked by them.
                oSheet_Spool_book.Rows(filaIniDestino & ":" & (filaIniDestino + filaActual - 1)).Insert(XlInsertShiftDirection.xlShiftDown)
                oSheet_Spool_book.Range(filaIniDestino & ":" & (filaIniDestino + filaActual - 1)).UnMerge()
                ' Copy without a destination goes through the system clipboard, and PasteSpecial
                ' then pastes values and formats from it.
                oSheet_Spool_book.Range(fin_1).Copy()
                Threading.Thread.Sleep(200)
                Dim celda As String = "A" & filaIniDestino
                oSheet_Spool_book.Range(celda).PasteSpecial(XlPasteType.xlPasteAll, XlPasteSpecialOperation.xlPasteSpecialOperationNone)

                oSheet_Spool_book.Range(filaIniDestino & ":" & (filaIniDestino + filaActual - 1)).RowHeight = 30

                ' The break goes after the pasted block, so each page ends with the block. The
                ' first break falls before row 51.
                oSheet_Spool_book.HPageBreaks.Add(oSheet_Spool_book.Rows(filaIniDestino + filaActual))

                ' The next destination skips 40 more data rows plus the 3 inserted ones, so it
                ' moves from 48 to 91.
                filaIniDestino = filaIniDestino + numero_filas_cuadro + filaActual

            Next

            Parte_Col = ExcelColName(21)

            ' The last row is measured again after the insertions, this time on column G, so the
            ' print area includes the shifted rows.
            ultimaFila = oSheet_Spool_book.Range("G100000").End(XlDirection.xlUp).Row

            ' The print area's last column comes from ExcelColName(21).
            Dim printArea As String = $"A1:{Parte_Col}{ultimaFila}"
            oSheet_Spool_book.PageSetup.PrintArea = printArea

            With oSheet_Spool_book.PageSetup
                .Orientation = XlPageOrientation.xlLandscape
                .PaperSize = XlPaperSize.xlPaperA4
                ' Zoom must be False for FitToPagesWide to take effect. FitToPagesTall = False
                ' lets the height run over as many pages as needed.
                .Zoom = False
                .FitToPagesWide = 1
                .FitToPagesTall = False
            End With

            strfile_pdf = fileNameXLS_Spool_book & ".pdf"

            If Not xlWorkBook Is Nothing Then

                ' The xlsx is saved only when exc = 1, under the same base name as the PDF,
                ' without any overwrite prompt.
                If exc = 1 Then

                    xlWorkBook.SaveAs(fileNameXLS_Spool_book, XlFileFormat.xlOpenXMLWorkbook, Type.Missing, Type.Missing, False, False, XlSaveAsAccessMode.xlNoChange, XlSaveConflictResolution.xlLocalSessionChanges, Type.Missing, Type.Missing)

                End If

                ' Only this sheet is exported, using the print area, title rows and page breaks
                ' set above.
                oSheet_Spool_book.ExportAsFixedFormat(XlFixedFormatType.xlTypePDF, strfile_pdf)

                xlWorkBook.Close()
                ' Clearing the reference keeps the Finally block from closing the workbook a
                ' second time.
                xlWorkBook = Nothing

            End If

            resp = 1

        Catch ex As Exception

            ' The error goes to both the console and a message box, and the method returns 0
            ' instead of rethrowing.
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)

            resp = 0

        Finally

            oSheet_Spool_book = Nothing

            ' The workbook is still open here only on the error path. With alerts still off, it
            ' closes without a save prompt.
            If (xlWorkBook IsNot Nothing) Then
                xlWorkBook.Close()
                xlWorkBook = Nothing
            End If

            If (oExcel_Spool_book IsNot Nothing) Then
                ' Alerts are restored before Quit. ReleaseComObject then frees the interop
                ' reference so the Excel process can exit.
                oExcel_Spool_book.DisplayAlerts = True
                oExcel_Spool_book.Quit()
                If System.Runtime.InteropServices.Marshal.IsComObject(oExcel_Spool_book) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(oExcel_Spool_book)
                oExcel_Spool_book = Nothing
            End If

        End Try

        Return resp

    End Function

End Class
