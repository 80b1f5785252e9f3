' Fills an Excel economic-control workbook through COM automation, starting from a template
' embedded in the resources. The template is written to disk and opened, and its rows and columns
' are widened to fit the data. Each price-list row is written from sheet row 6, and a hashtable
' records the sheet row of each price-list id. Detail rows are then placed by that row and by a
' column block, one block of four columns per work order. Work orders ("Ot") fill blocks from
' column G rightwards, and "Tnp" entries fill a second group that starts at finCabCol. The result
' is saved under the requested name, and Excel is always closed and released.
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Excel
Imports DocumentFormat.OpenXml.Drawing.Wordprocessing
Imports MySqlConnector
Imports System.IO
Imports Renci.SshNet

Partial Public Class Formatos_Excel

    Public Sub excel_control_economico(ruta As String, nombre_archivo As String,
                                       preciario As DataSet,
                                       estimado_comprometido As DataSet,
                                       cta_ot As Integer, cta_tnp As Integer, contrato As String)

        Dim consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim tabla_preciario As System.Data.DataTable = preciario.Tables(0)
        Dim tabla_estimado_comprometido As System.Data.DataTable = estimado_comprometido.Tables(0)

        Dim ObjApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim ObjLibro As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim objHoja As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        Dim ultima_fila As Integer
        Dim initCol As Long, initRow As Long
        Dim fila As Integer

        Dim bytes() As Byte
        Dim DicFilaPreciarioId As Hashtable
        Dim cta_hoja_ot As Integer
        Dim cta_hoja_tnp As Integer

        Dim finCabCol As Integer

        Dim columna_cta_ot_fin As String, columna_cta_ot_inicio As String
        Dim col As String
        Dim columna_cta_tnp_inicio As String
        Dim columna_cta_tnp_fin As String

        Try

            ObjApp = New Microsoft.Office.Interop.Excel.Application
            ObjApp.DisplayAlerts = False
            ' The price-list row count decides whether extra sheet rows must be inserted below row
            ' 6.
            ultima_fila = tabla_preciario.Rows.Count

            ' initCol is a column index and initRow a row index. initRow walks
            ' the price-list rows from sheet row 6. initCol is advanced by 4 before each
            ' work-order block, so the first block lands in column 7 (G).
            initCol = 3
            initRow = 6


            ' The template is written to ruta under a fixed name and then opened from there, so
            ' ruta must end with a path separator; this copy stays on disk after the save.
            bytes = My.Resources.CONTROL_ECONOMICO_EECC
            IO.File.WriteAllBytes(ruta & "CONTROL_ECONOMICO_EECC.xlsx", bytes)
            ObjLibro = ObjApp.Workbooks.Open(ruta & "CONTROL_ECONOMICO_EECC.xlsx")
            ' The sheet name keeps its trailing space and must match the template exactly.
            objHoja = CType(ObjLibro.Worksheets("Control económico "), Microsoft.Office.Interop.Excel.Worksheet)
            objHoja.Activate()

            ' Clears any active filter, because copy and paste on a filtered sheet only reach the
            ' visible rows.
            If objHoja.FilterMode = True Then
                objHoja.ShowAllData()
            End If

            objHoja.Cells(2, 2).Value = "SOLVIREL"
            objHoja.Cells(2, 3).Value = contrato


            ' Example: if the table has HvoRemesaFilaInicioDatos + 10 rows, ar_Ini is 16, so rows
            ' 7 to 16 are inserted and then row 6's formulas and number formats are pasted into
            ' rows 7 to 17.
            If ultima_fila > HvoRemesaFilaInicioDatos Then

                Dim ar_Ini As Integer = ultima_fila + 6 - HvoRemesaFilaInicioDatos

                objHoja.Range("7:" & ar_Ini).Insert(XlDirection.xlDown, XlInsertFormatOrigin.xlFormatFromRightOrBelow)
                objHoja.Range("6:6").Copy()
                objHoja.Range("7:" & ar_Ini + 1).PasteSpecial(XlPasteType.xlPasteFormulasAndNumberFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                ObjApp.CutCopyMode = False
            End If

            Dim tabla_idestimado_comprometido As New Generic.List(Of Hashtable)
            DicFilaPreciarioId = New Hashtable

            For Each dato As Object In tabla_preciario.Rows
                objHoja.Cells(initRow, 1).Value = dato("linea")
                objHoja.Cells(initRow, 2).Value = dato("descripcion")
                objHoja.Cells(initRow, 3).Value = dato("unidad")
                objHoja.Cells(initRow, 4).Value = dato("cantidad")
                objHoja.Cells(initRow, 5).Value = dato("precio_unitario")
                objHoja.Cells(initRow, 6).Value = dato("importe")

                ' Maps each id_preciario to its sheet row for the later lookup; a repeated id
                ' makes Hashtable.Add throw, and the Catch block reports it.
                DicFilaPreciarioId.Add(dato("id_preciario"), initRow)

                initRow += 1

            Next

            '==========================================================================================================
            '==================    INSTRUCCIONES PARA INSERTAR NUEVAS COLUMNAS  =======================================
            '==========================================================================================================

            cta_hoja_ot = 30
            finCabCol = 127

            ' The template holds 30 work-order blocks of four columns each, ending before column
            ' DW (127); extra blocks are inserted from DW.
            If cta_ot > cta_hoja_ot Then

                Dim cta_nuevas_columnas = (cta_ot - cta_hoja_ot) * 4
                ' Example: with cta_ot = 32, 8 columns are needed and fin = 134; the address
                ' "$ED$1" gives "ED", because the letters run from position 2 up to the second
                ' "$".
                Dim fin As Integer = cta_nuevas_columnas + 126

                'calculamos la letra de la nueva columna

                col = Mid(objHoja.Cells(1, fin).address, 2, InStr(2, objHoja.Cells(1, fin).address, "$") - 2)

                objHoja.Range("DW:" & col).Insert(XlDirection.xlToRight, XlInsertFormatOrigin.xlFormatFromRightOrBelow)

                ' G:J is the first work-order block; pasting four columns into a range whose width
                ' is a multiple of four repeats the block across it.
                objHoja.Range("G:J").Copy()
                With objHoja.Range("DW" & ":" & col)
                    .PasteSpecial(XlPasteType.xlPasteFormulasAndNumberFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                    .PasteSpecial(XlPasteType.xlPasteFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                End With
                ObjApp.CutCopyMode = False
                ' finCabCol becomes the first column after the widened OT group, where the TNP
                ' group starts (135 in the example above, 127 when nothing was inserted).
                finCabCol = fin + 1
            End If

            '=======================    PARA CONTROL TNP      ================================================================

            cta_hoja_tnp = 7
            ' The template holds 7 TNP blocks. Example with no OT expansion and cta_tnp = 9: 8
            ' columns are inserted at 131–138 (EA:EH), after the first TNP block.
            If cta_tnp > cta_hoja_tnp Then
                Dim cta_nuevas_columnas = (cta_tnp - cta_hoja_tnp) * 4

                columna_cta_tnp_inicio = Mid(objHoja.Cells(1, finCabCol + 4).address, 2, InStr(2, objHoja.Cells(1, finCabCol + 4).address, "$") - 2)
                Dim i As Integer = finCabCol + 3 + cta_nuevas_columnas
                columna_cta_tnp_fin = Mid(objHoja.Cells(1, i).address, 2, InStr(2, objHoja.Cells(1, i).address, "$") - 2)

                objHoja.Range(columna_cta_tnp_inicio & ":" & columna_cta_tnp_fin).Insert(XlDirection.xlToRight, XlInsertFormatOrigin.xlFormatFromRightOrBelow)

                'Calculamos columnas de origen de copia
                columna_cta_ot_inicio = Mid(objHoja.Cells(1, finCabCol).address, 2, InStr(2, objHoja.Cells(1, finCabCol).address, "$") - 2)
                ' The first TNP block, finCabCol to finCabCol + 3, is the source copied into the
                ' new columns.
                columna_cta_ot_fin = Mid(objHoja.Cells(1, finCabCol + 3).address, 2, InStr(2, objHoja.Cells(1, finCabCol + 3).address, "$") - 2)

                objHoja.Range(columna_cta_ot_inicio & ":" & columna_cta_ot_fin).Copy()
                With objHoja.Range(columna_cta_tnp_inicio & ":" & columna_cta_tnp_fin)
                    .PasteSpecial(XlPasteType.xlPasteFormulasAndNumberFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                    .PasteSpecial(XlPasteType.xlPasteFormats, XlPasteSpecialOperation.xlPasteSpecialOperationNone, False, False)
                End With
                ObjApp.CutCopyMode = False

            End If

            'Debemos recorres nuevamente a partir de la fila 1 con las columnas creadas en ambos grupos para volver a identicar el inicio y fin de cada grupo
            'para la fila 1
            finCabCol = finCabCol - 4

            'Nro de OT anterior
            Dim ot_ant As Integer = -1

            ' A new block opens only when id_ot changes, so rows of the same order must be
            ' consecutive; otherwise an order takes two blocks.
            For Each dato_detalle As Object In tabla_estimado_comprometido.Rows

                Dim cod_ot As String = ""
                Dim cod_ot_tnp As String = ""
                Dim numero_tnp As String = ""
                Dim cod_ot_tnp_estado As String = ""
                Dim descripcion As String = ""
                Dim tag As String = ""
                Dim data_cabecera2 As String = ""
                Dim data_cabecera_cod_ot2 As String = ""

                Dim id_preciario_temp As Integer = -1
                Dim estimado As Decimal = 0
                Dim comprometido As Decimal = 0


                ' Only the exact values "Ot" and "Tnp" write anything; rows with any other value
                ' are skipped.
                cod_ot = dato_detalle("cod_ot")
                cod_ot_tnp = dato_detalle("ot_tnp")

                If Not IsDBNull(dato_detalle("descripcion")) Then
                    descripcion = dato_detalle("descripcion")
                End If
                If Not IsDBNull(dato_detalle("tag")) Then
                    tag = dato_detalle("tag")
                End If

                If Not IsDBNull(dato_detalle("supervisor")) Then
                    data_cabecera2 = dato_detalle("supervisor")
                End If
                If Not IsDBNull(dato_detalle("cod_supervisor")) Then
                    data_cabecera_cod_ot2 = dato_detalle("cod_supervisor")
                End If

                ' A null id_preciario leaves -1, which matches no key, so the row writes only its
                ' block header.
                If Not IsDBNull(dato_detalle("id_preciario")) Then
                    id_preciario_temp = CInt(dato_detalle("id_preciario"))
                End If
                If Not IsDBNull(dato_detalle("cod_ot_tnp_t_estado")) Then
                    cod_ot_tnp_estado = dato_detalle("cod_ot_tnp_t_estado")
                End If

                If Not IsDBNull(dato_detalle("numero_tnp")) Then
                    numero_tnp = dato_detalle("numero_tnp")
                End If
                If Not IsDBNull(dato_detalle("Cant_e")) Then
                    estimado = CDec(dato_detalle("Cant_e"))
                End If

                If Not IsDBNull(dato_detalle("Cant_c")) Then
                    comprometido = CDec(dato_detalle("Cant_c"))
                End If

                '==============================================
                '*********  OTs  ********************
                '==============================================

                If cod_ot_tnp = "Ot" Then

                    ' Block layout: estimated at initCol, committed at initCol + 2, header values
                    ' at +1 and +3 in rows 1 and 2.
                    If Not (ot_ant = dato_detalle("id_ot")) Then

                        ' ot_ant is shared by both branches, so an Ot and a Tnp entry with the
                        ' same consecutive id_ot do not open a new block.
                        ot_ant = dato_detalle("id_ot")

                        ' initCol starts at 3, so the first order gets 7 (G), the second 11 (K),
                        ' and so on.
                        initCol = initCol + 4

                        objHoja.Cells(1, initCol + 1).Value = data_cabecera2
                        objHoja.Cells(1, initCol + 3).Value = data_cabecera_cod_ot2

                        objHoja.Cells(2, initCol + 1).Value = tag
                        objHoja.Cells(2, initCol + 3).Value = cod_ot

                        objHoja.Cells(3, initCol).Value = descripcion
                    End If

                    ' Linear scan of the hashtable with a late-bound key comparison; the first
                    ' matching row is used.
                    For Each item As DictionaryEntry In DicFilaPreciarioId

                        If item.Key = id_preciario_temp Then

                            fila = item.Value
                            objHoja.Cells(fila, initCol).Value = estimado
                            objHoja.Cells(fila, initCol + 2).Value = comprometido
                            Exit For
                        End If
                    Next

                    '==============================================
                    ' ******   TNP  ********************************
                    '==============================================

                ElseIf cod_ot_tnp = "Tnp" Then

                    If Not (ot_ant = dato_detalle("id_ot")) Then

                        ot_ant = dato_detalle("id_ot")
                        ' finCabCol was lowered by 4 before the loop, so the first TNP order lands
                        ' on the group's first block.
                        finCabCol = finCabCol + 4

                        'Coloco data de cabecera
                        objHoja.Cells(1, finCabCol + 1).Value = cod_ot_tnp_estado
                        objHoja.Cells(1, finCabCol + 3).Value = data_cabecera_cod_ot2
                        objHoja.Cells(2, finCabCol + 1).Value = tag
                        objHoja.Cells(2, finCabCol + 3).Value = cod_ot
                        objHoja.Cells(3, finCabCol + 1).Value = numero_tnp
                        objHoja.Cells(3, finCabCol + 3).Value = descripcion

                    End If

                    For Each item As DictionaryEntry In DicFilaPreciarioId

                        If item.Key = id_preciario_temp Then

                            fila = item.Value
                            ' TNP blocks hold one quantity, the larger of the two; for example
                            ' estimated 5 and committed 8 writes 8.
                            objHoja.Cells(fila, finCabCol + 2).Value = Math.Max(estimado, comprometido)
                            Exit For

                        End If

                    Next
                End If

            Next

            'seleccionamos al archivo
            objHoja.Activate()

            If Not ObjLibro Is Nothing Then
                ' Saved as .xlsx under nombre_archivo in the same folder as the template copy.
                ObjLibro.SaveAs(ruta & nombre_archivo, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook, , , False, False)
            End If

            MsgBox("Excel generado correctamente")

        Catch ex As Exception
            ' Errors are reported to the console and in a message box and are not rethrown, so the
            ' caller cannot tell that generation failed.
            Console.WriteLine("Excepcion: " & ex.Message)
            MsgBox("Excepcion: " & ex.Message)
        Finally
            objHoja = Nothing
            ' The workbook is closed while DisplayAlerts is still False, so unsaved changes after
            ' an error are discarded without a prompt.
            If Not ObjLibro Is Nothing Then
                ObjLibro.Close()
                ObjLibro = Nothing
            End If

            If Not ObjApp Is Nothing Then
                ObjApp.DisplayAlerts = True
                ObjApp.Quit()
                ' Releasing the COM object lets the Excel process end instead of staying in memory
                ' after Quit.
                If System.Runtime.InteropServices.Marshal.IsComObject(ObjApp) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(ObjApp)
                ObjApp = Nothing
            End If
        End Try


    End Sub
End Class
