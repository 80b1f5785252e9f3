' Imports one worksheet of an Excel workbook into a staging table and builds the SQL that records
' where the imported values disagree with the database. The worksheet is first exported to a
' temporary CSV through Excel interop. Its headers are then mapped to importable dictionary fields
' for the current matter, and its rows are inserted in multi-row batches keyed by a load id.
' Conflict detection is a separate step that produces one INSERT…SELECT per field, and each
' statement expects the caller to bind @id and @asunto. Failures in the reading and export steps
' store a message in UltimoError and return Nothing rather than throwing.
Imports ICSharpCode.SharpZipLib.GZip
Imports MySqlConnector
Imports System.Data
Imports System.Globalization
Imports System.IO
Imports System.Reflection.Emit

Partial Public Class importacion_datos_cliente


    ''' <summary>
    ''' Returns one INSERT…SELECT that writes a conflict row for each staged CSV row whose value for
    ''' this field differs from the database value. It returns an empty string when the field cannot
    ''' be checked, so callers can skip it. It also changes f by setting f.ColTablaIds, and later
    ''' builders read that value.
    ''' </summary>
    Private Function ConstruirSqlInsertConflictoCampoImportacion(idFichero As Long, tablaCsv As String, tablaIds As String, tablaConflictos As String, f As CampoDmlCompanero, Optional trans As MySqlTransaction = Nothing) As String
        ' Runs before anything reads f.TipoDato, because the normalisation and the solution SQL
        ' below both branch on the type.
        AjustarTipoDatoCompaneroInferido(f)
        If String.IsNullOrWhiteSpace(f.TablaDestino) OrElse String.IsNullOrWhiteSpace(f.ColumnaDestino) Then Return ""
        ' Table and column names are spliced into backtick-quoted SQL text rather than bound as
        ' parameters, so each one must pass the identifier check first.
        If Not EsIdentificadorSqlSeguro(f.TablaDestino) OrElse Not EsIdentificadorSqlSeguro(f.ColumnaDestino) Then Return ""
        If Not EsCampoAplicableDeteccionConflictosImportacion(f, tablaCsv, tablaIds, trans) Then Return ""

        Dim colEnlaceIds = ResolverColumnaEnlaceIdsCompanero(f)
        Dim colIdResuelta = ResolverColumnaTablaIdsCompanero(f, tablaIds, trans)
        f.ColTablaIds = colIdResuelta
        Dim usaRevMaestro = EsCampoRevisionWmCompanero(f, colIdResuelta)

        Dim colExcel = f.ColMysqlCompanero
        ' A cell holding only spaces trims to '' and NULLIF turns it into NULL, so blank Excel
        ' cells count as empty and not as a value.
        Dim exprExcel = "NULLIF(TRIM(c.`" & colExcel & "`),'')"
        Dim exprFich = ConstruirExprIdFicheroCompanero(f, "d")
        Dim exprBd = ConstruirExprIdBdCompanero(f, usaRevMaestro)
        Dim exprNativaBd = ConstruirExprComparacionBdCompanero(f)
        ' Without a native database expression there is nothing to compare against, so no
        ' statement is produced for this field.
        If String.IsNullOrWhiteSpace(exprNativaBd) Then Return ""
        Dim exprTextoBd = ConstruirExprTextoLegibleBdCompanero(f)
        Dim selFich = FormatoDisplayConflictoImportacion(exprFich, exprExcel)
        Dim selBd = FormatoDisplayConflictoImportacion(exprBd, exprTextoBd)

        Dim nEx = NormalizarExprTextoCompanero(exprExcel, f.TipoDato, f.Campo)
        Dim nBd As String = NormalizarExprTextoCompanero(exprNativaBd, f.TipoDato, f.Campo)
        Dim sbBd = "(" & nBd & ")"
        Dim sbEx = "(" & nEx & ")"
        ' The null-safe operator <=> treats NULL against NULL as equal, so a row where both sides
        ' are empty never becomes a conflict.
        Dim sameVal = "(" & sbBd & " <=> " & sbEx & ")"
        ' When the file supplies an id expression, matching ids also count as equal even if the
        ' normalised texts differ. The extra IS NOT NULL check stops two NULL ids from hiding a
        ' real text difference.
        If exprFich <> "NULL" Then
            sameVal = "((" & sbBd & " <=> " & sbEx &
                      ") OR (CAST(" & exprBd & " AS CHAR) <=> CAST(" & exprFich & " AS CHAR) AND " & exprFich & " IS NOT NULL))"
        End If

        Dim bdVacio = ExprEsVacioParaComparacion(exprNativaBd)
        Dim exVacio = ExprEsVacioParaComparacion(exprExcel)
        Dim bdNoVacio = ExprTieneValorParaComparacion(exprNativaBd)
        Dim exNoVacio = ExprTieneValorParaComparacion(exprExcel)
        ' Sorts each conflict into a type: an empty database value with an Excel value, a database
        ' value with an empty Excel cell, or two different non-empty values.
        Dim tipoSQL = "CASE WHEN " & bdVacio & " AND " & exNoVacio & " THEN 'BD_NULL_EXCEL_VALOR' " &
            "WHEN " & bdNoVacio & " AND " & exVacio & " THEN 'BD_VALOR_EXCEL_NULL' ELSE 'VALORES_DISTINTOS' END"
        ' Excel is only suggested as the winner when the database is empty and Excel has a value.
        ' Every other case, including two different values, suggests keeping the database value.
        Dim ganaSQL = "CASE WHEN " & exVacio & " AND " & bdNoVacio & " THEN 'GANA_BD' " &
            "WHEN " & bdVacio & " AND " & exNoVacio & " THEN 'GANA_EXCEL' ELSE 'GANA_BD' END"
        Dim motivoSugerencia = ConstruirMotivoSugerenciaCompanero(f)
        Dim sqlSol = ConstruirSqlSolucionImportacion(f, exprExcel, exprTextoBd, "d", colEnlaceIds, colIdResuelta, usaRevMaestro)
        ' The file-side display expression fills both valor_fichero and valor_excel, and
        ' id_companero_carga is always 0. Only rows with a non-null link column that fail the
        ' equality test are inserted. On a duplicate key, only the values, sql_solucion and f_mod
        ' are refreshed, so tipo_conflicto, sugerencia and estado keep what the first insert
        ' stored.
        Return "INSERT INTO `" & tablaConflictos & "` (`id_fichero`,`id_companero_carga`,`id_asunto`,`id_desglose_csv`,`id_union`,`iso_number`,`spool_no`,`weld_no`,`campo_diccionario`,`tabla_destino`,`columna_destino`,`tipo_conflicto`,`valor_fichero`,`valor_bbdd`,`valor_excel`,`sugerencia`,`motivo_sugerencia`,`sql_solucion`,`estado`) " &
            "SELECT @id,0,@asunto,c.`id_desglose_csv`,d.`id_union`," & ConstruirSelectIsoSpoolWeldCsvImportacion() &
            ",'" & f.Campo.Replace("'", "''") & "','" & f.TablaDestino & "','" & f.ColumnaDestino &
            "'," & tipoSQL & "," & selFich & "," & selBd & "," & selFich & "," & ganaSQL & "," & motivoSugerencia & "," & sqlSol & ",'PENDIENTE' " &
            "FROM `" & tablaCsv & "` c " &
            "INNER JOIN `" & tablaIds & "` d ON d.`id_desglose_csv`=c.`id_desglose_csv` " &
            ConstruirJoinsBdLegibleCompanero(f, "d", colEnlaceIds, colIdResuelta) &
            " WHERE c.`id_fichero`=@id AND d.`" & colEnlaceIds & "` IS NOT NULL AND NOT " & sameVal &
            " ON DUPLICATE KEY UPDATE `valor_bbdd`=VALUES(`valor_bbdd`),`valor_fichero`=VALUES(`valor_fichero`),`valor_excel`=VALUES(`valor_excel`),`sql_solucion`=VALUES(`sql_solucion`),`f_mod`=NOW();"
    End Function

    ''' <summary>
    ''' Builds a SQL expression, not a statement. For each selected row, CONCAT evaluates it into
    ''' the text of an UPDATE or upsert that would apply the file value. That text is stored in
    ''' sql_solucion.
    ''' </summary>
    Private Function ConstruirSqlSolucionImportacion(f As CampoDmlCompanero, exprFichero As String, exprBd As String, aliasIds As String, Optional colEnlaceIds As String = Nothing, Optional colIdResuelta As String = Nothing, Optional usaRevMaestro As Boolean = False) As String
        Dim colEnlace = If(String.IsNullOrWhiteSpace(colEnlaceIds), ColCompaneroIdUnion, colEnlaceIds.Trim())
        Dim colIdSql As String
        If f.TipoDato = LorneRelTipoDatoCampo.Fecha Then
            Dim exprFecha = ExpresionSqlFechaDesdeTexto(exprFichero)
            ' Dates are parsed from text and emitted as a quoted ISO year-month-day literal. If
            ' parsing yields NULL, the bare word NULL goes into the generated statement instead of
            ' a quoted string.
            colIdSql = "IF(" & exprFecha & " IS NULL, 'NULL', QUOTE(DATE_FORMAT(" & exprFecha & ", '%Y-%m-%d')))"
        Else
            Dim exprVal = exprFichero
            ' QUOTE escapes the value inside SQL itself, so quotes in cell text cannot break the
            ' generated statement.
            colIdSql = "IF(" & exprVal & " IS NULL, 'NULL', QUOTE(" & exprVal & "))"
        End If
        ' The revision path targets the master id column, using the resolved id column from the
        ' ids table. It is taken only when every piece it needs is present and the id column
        ' passes the identifier check.
        If usaRevMaestro AndAlso Not String.IsNullOrWhiteSpace(colIdResuelta) AndAlso _
           EsIdentificadorSqlSeguro(colIdResuelta) AndAlso Not String.IsNullOrWhiteSpace(f.ColMaestroId) Then
            Return "CONCAT('UPDATE `" & f.TablaDestino & "` SET `" & f.ColumnaDestino &
                "`='," & colIdSql & ",' WHERE `" & f.ColMaestroId & "`=', " &
                aliasIds & ".`" & colIdResuelta & "`, ' AND f_eliminar IS NULL LIMIT 1;')"
        End If
        ' A known primary key of the target table wins as both the WHERE column and the linking
        ' column. Otherwise the WHERE column falls back to ColAux1, then to ColCompaneroIdUnion,
        ' and the link column comes from colEnlace.
        Dim colPkTabla = ResolverClavePrimariaTablaDestinoCompanero(f.TablaDestino)
        Dim colWhereMaster As String
        Dim colIdEnlace As String
        If colPkTabla.Length > 0 Then
            colWhereMaster = colPkTabla
            colIdEnlace = colPkTabla
        Else
            colWhereMaster = If(String.IsNullOrWhiteSpace(f.ColAux1), ColCompaneroIdUnion, f.ColAux1)
            colIdEnlace = colEnlace
        End If
        ' This table gets an insert-or-update keyed by id_union instead of an UPDATE, so a union
        ' with no existing row still receives the value.
        If String.Equals(f.TablaDestino, "gstpr_wm_datos_uniones_cortadas", StringComparison.OrdinalIgnoreCase) Then
            Return "CONCAT('INSERT INTO `" & f.TablaDestino & "` (`id_union`,`" & f.ColumnaDestino &
                "`,`f_crear`) VALUES (', " & aliasIds & ".`" & colIdEnlace & "`, ',', " & colIdSql & ", ',NOW()) " &
                "ON DUPLICATE KEY UPDATE `" & f.ColumnaDestino & "`=', " & colIdSql & ", ';')"
        End If
        ' The generic fix touches at most one row and skips rows marked with f_eliminar.
        Return "CONCAT('UPDATE `" & f.TablaDestino & "` SET `" & f.ColumnaDestino &
                "`='," & colIdSql & ",' WHERE `" & colWhereMaster & "`=', " &
                aliasIds & ".`" & colIdEnlace & "`, ' AND f_eliminar IS NULL LIMIT 1;')"
    End Function
#Region "Carga Excel companero"

    ''' <summary>
    ''' Maps each CSV column index to a dictionary field name. A header is matched by alias first,
    ''' then by exact case-insensitive name, then by comparing sanitised forms. Blank headers are
    ''' skipped, and unmatched headers are recorded in res but otherwise ignored.
    ''' </summary>
    Private Function ValidarYCrearMapaCabecerasCompanero(rutaCsv As String, res As LorneRelCompaneroCargaResultado) As Dictionary(Of Integer, String)
        Dim mapa As New Dictionary(Of Integer, String)
        Dim camposImportables As HashSet(Of String) = CargarCamposImportablesDiccionario(Nothing)
        ' If two dictionary fields sanitise to the same name, the one read last overwrites the
        ' earlier entry.
        Dim mapaNombreSanitizado As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each campoDic In camposImportables
            mapaNombreSanitizado(SanearNombreColumnaMysql(campoDic)) = campoDic
        Next

        Dim lineasCsv As List(Of String) = Nothing
        Try
            lineasCsv = LeerLineasFichero(rutaCsv, Nothing, -1)
        Catch ex As Exception
            UltimoError = "Leer CSV exportado: " & ex.Message
            Return Nothing
        End Try
        If lineasCsv Is Nothing OrElse lineasCsv.Count = 0 Then
            UltimoError = "El CSV exportado esta vacio."
            Return Nothing
        End If
        Dim cabeceras = ParsearLineaCsvCompaneroExportado(lineasCsv(0))
        If cabeceras Is Nothing OrElse cabeceras.Length = 0 Then
            UltimoError = "No se pudieron leer cabeceras del CSV exportado."
            Return Nothing
        End If

        For j As Integer = 0 To cabeceras.Length - 1
            Dim nombreCabecera = If(cabeceras(j), "").Trim()
            If nombreCabecera.Length = 0 Then Continue For
            Dim campoDic As String = Nothing
            If AliasesCabeceraExcelCompanero.ContainsKey(nombreCabecera) Then
                campoDic = AliasesCabeceraExcelCompanero(nombreCabecera)
            ElseIf camposImportables.Contains(nombreCabecera) Then
                campoDic = nombreCabecera
            Else
                Dim sanitizado = SanearNombreColumnaMysql(nombreCabecera)
                If mapaNombreSanitizado.ContainsKey(sanitizado) Then campoDic = mapaNombreSanitizado(sanitizado)
            End If
            If String.IsNullOrWhiteSpace(campoDic) Then
                res.CabecerasNoMapeadas.Add(nombreCabecera)
                Continue For
            End If
            mapa(j) = campoDic
        Next

        ' Missing matching-key fields are only reported in res. The map is still returned, so the
        ' caller decides whether the load can continue.
        For Each campoClave In ObtenerCamposClaveEmparejamientoImportacion()
            Dim camp = campoClave
            If Not mapa.Values.Any(Function(v) String.Equals(v, camp, StringComparison.OrdinalIgnoreCase)) Then
                res.CabecerasImportablesFaltantes.Add(camp)
            End If
        Next
        If res.CabecerasNoMapeadas.Count > 0 Then
            ' The warning lists at most the first 20 unmapped headers, even when there are more.
            res.AvisosCabecera.Add("Columnas Excel sin entrada en diccionario (ignoradas): " + String.Join(", ", res.CabecerasNoMapeadas.Take(20)))
        End If
        Return mapa
    End Function

    ''' <summary>
    ''' Returns the distinct, trimmed importable field names for the current matter, compared
    ''' without regard to case. The command is created before its text is complete because the
    ''' file-type filter appends SQL and may add parameters of its own to the same command.
    ''' </summary>
    Private Function CargarCamposImportablesDiccionario(trans As MySqlTransaction) As HashSet(Of String)
        Dim lista As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim sql = "SELECT DISTINCT TRIM(`campo`) FROM `dodoM_import_diccionario` " &
                  "WHERE `id_asunto`=@a AND IFNULL(`is_importable`,0)=1 AND TRIM(`campo`)<>''"
        Using cmd = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            sql += SqlFiltroDiccionarioTipoFichero(cmd, trans)
            cmd.CommandText = sql
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    Dim campoVal = If(reader.IsDBNull(0), "", Convert.ToString(reader(0), CultureInfo.InvariantCulture).Trim())
                    If campoVal.Length > 0 Then lista.Add(campoVal)
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Parses with the default parser first. If that gives fewer than two fields and the line has
    ''' no semicolon, the line is split again on commas. A one-column line that contains a semicolon
    ''' is returned as the default parser produced it.
    ''' </summary>
    Private Shared Function ParsearLineaCsvCompaneroExportado(linea As String) As String()
        If linea Is Nothing Then Return Array.Empty(Of String)()
        Dim p = ParsearLineaCsv(linea)
        If p.Length >= 2 Then Return p
        If linea.IndexOf(";"c) >= 0 Then Return p
        Return ParsearLineaCsvConDelimitador(linea, ","c)
    End Function

    Private Shared Function ParsearLineaCsvConDelimitador(linea As String, delimitador As Char) As String()
        Return ParsearLineaConSeparador(linea, delimitador)
    End Function

    ''' <summary>
    ''' Returns the path of a new CSV in the temp folder, or Nothing on failure. On success the file
    ''' is left in place and is not deleted here. Without a sheet name it looks for WDUMP, and if no
    ''' sheet matches it uses the first worksheet.
    ''' </summary>
    Private Function ExportarHojaExcelCompaneroACsv(rutaXlsx As String, hojaExcel As String) As String
        Dim excelApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim wbOrigen As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim wbDestino As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim rutaCsvTemp = Path.Combine(Path.GetTempPath(), "companero_" & Guid.NewGuid().ToString("N") & ".csv")
        Try
            excelApp = New Microsoft.Office.Interop.Excel.Application() With {.Visible = False, .DisplayAlerts = False}
            wbOrigen = excelApp.Workbooks.Open(rutaXlsx, ReadOnly:=True)
            Dim nombreHoja = If(String.IsNullOrWhiteSpace(hojaExcel), "WDUMP", hojaExcel).Trim()
            Dim wsOrigen As Microsoft.Office.Interop.Excel.Worksheet = Nothing
            For idx As Integer = 1 To wbOrigen.Worksheets.Count
                Dim ws = CType(wbOrigen.Worksheets(idx), Microsoft.Office.Interop.Excel.Worksheet)
                If String.Equals(ws.Name, nombreHoja, StringComparison.OrdinalIgnoreCase) Then
                    wsOrigen = ws
                    Exit For
                End If
            Next
            If wsOrigen Is Nothing Then wsOrigen = CType(wbOrigen.Worksheets(1), Microsoft.Office.Interop.Excel.Worksheet)

            ' Copy with no target puts the sheet into a new workbook, which becomes the active
            ' one. Saving that copy as CSV leaves the opened source workbook untouched.
            wsOrigen.Copy()
            wbDestino = excelApp.ActiveWorkbook
            Try
                ' Tries UTF-8 CSV first. If that save throws, it retries with the plain CSV
                ' format.
                wbDestino.SaveAs(rutaCsvTemp, Microsoft.Office.Interop.Excel.XlFileFormat.xlCSVUTF8)
            Catch
                wbDestino.SaveAs(rutaCsvTemp, Microsoft.Office.Interop.Excel.XlFileFormat.xlCSV)
            End Try
            wbDestino.Close(False)
            wbDestino = Nothing
            Return rutaCsvTemp
        Catch ex As Exception
            UltimoError = "Exportar Excel a CSV: " & ex.Message
            If File.Exists(rutaCsvTemp) Then
                Try
                    File.Delete(rutaCsvTemp)
                Catch
                End Try
            End If
            Return Nothing
        Finally
            LiberarObjetoExcelCom(wbDestino)
            If wbOrigen IsNot Nothing Then
                wbOrigen.Close(False)
                LiberarObjetoExcelCom(wbOrigen)
            End If
            If excelApp IsNot Nothing Then
                excelApp.Quit()
                LiberarObjetoExcelCom(excelApp)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Any error raised while releasing the reference is swallowed, so cleanup in the Finally block
    ''' always continues.
    ''' </summary>
    Private Shared Sub LiberarObjetoExcelCom(obj As Object)
        If obj Is Nothing Then Return
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Skips the header line, and returns 0 when the file has no data lines. The line number counts
    ''' logical rows from 1 and leaves out blank lines. A cell index beyond a short row becomes an
    ''' empty string. Rows are sent in batches of FilasPorLoteCompaneroExcel, and the method returns
    ''' the total number inserted.
    ''' </summary>
    Private Function InsertarFilasCsvCompanero(rutaCsv As String, tablaCompanero As String, idCarga As Long, mapaColCampo As Dictionary(Of Integer, String), progreso As IProgress(Of String)) As Integer
        Dim nTotal As Integer = 0
        Dim lineas = LeerLineasFichero(rutaCsv, Nothing, -1)
        If lineas Is Nothing OrElse lineas.Count < 2 Then Return 0
        Dim mapaColSan As New Dictionary(Of Integer, String)
        For Each kv In mapaColCampo
            mapaColSan(kv.Key) = SanearNombreColumnaMysql(kv.Value)
        Next
        Dim lote As New List(Of Dictionary(Of String, String))
        Dim numLinea As Integer = 0
        For i As Integer = 1 To lineas.Count - 1
            Dim linea = lineas(i)
            If String.IsNullOrWhiteSpace(linea) Then Continue For
            ' A quoted cell holding a line break spans several physical lines; join them into one row.
            While linea.Count(Function(ch) ch = """"c) Mod 2 = 1 AndAlso i < lineas.Count - 1
                i += 1
                linea &= vbLf & lineas(i)
            End While
            numLinea += 1
            Dim partes = ParsearLineaCsvCompaneroExportado(linea)
            Dim fila As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            fila(ColCompaneroNumLinea) = numLinea.ToString(CultureInfo.InvariantCulture)
            For Each kv In mapaColSan
                Dim val As String = ""
                If kv.Key >= 0 AndAlso kv.Key < partes.Length Then val = If(partes(kv.Key), "")
                fila(kv.Value) = val
            Next
            lote.Add(fila)
            If lote.Count >= FilasPorLoteCompaneroExcel Then
                nTotal += InsertarLoteCompanero(tablaCompanero, idCarga, lote)
                lote.Clear()
                If progreso IsNot Nothing Then progreso.Report("Insertadas " & nTotal.ToString(CultureInfo.InvariantCulture) & " filas...")
            End If
        Next
        If lote.Count > 0 Then nTotal += InsertarLoteCompanero(tablaCompanero, idCarga, lote)
        Return nTotal
    End Function

    ''' <summary>
    ''' Builds a single multi-row INSERT with no transaction. The column list is the union of keys
    ''' across all rows, sorted the same way for the header and for each row, so values stay aligned
    ''' with their columns. A row lacking a column gets an empty string, not NULL.
    ''' </summary>
    Private Function InsertarLoteCompanero(tabla As String, idCarga As Long, filas As List(Of Dictionary(Of String, String))) As Integer
        If filas Is Nothing OrElse filas.Count = 0 Then Return 0
        Dim columnas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each fila In filas
            For Each k In fila.Keys
                If Not String.Equals(k, ColCompaneroNumLinea, StringComparison.OrdinalIgnoreCase) Then columnas.Add(k)
            Next
        Next
        Dim sb As New Text.StringBuilder()
        sb.Append("INSERT INTO `").Append(tabla).Append("` (`").Append(ColCompaneroCargaId).Append("`,`").Append(ColCompaneroNumLinea).Append("`")
        For Each c In columnas.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
            sb.Append(",`").Append(c).Append("`")
        Next
        sb.Append(") VALUES ")
        Dim nInsertadas As Integer = 0
        For j As Integer = 0 To filas.Count - 1
            If j > 0 Then sb.Append(",")
            sb.Append("(").Append(idCarga.ToString(CultureInfo.InvariantCulture)).Append(",")
            ' The line number is written unquoted because it was produced as an invariant-culture
            ' integer. It falls back to 0 when a row has none.
            sb.Append(If(filas(j).ContainsKey(ColCompaneroNumLinea), filas(j)(ColCompaneroNumLinea), "0"))
            For Each c In columnas.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase)
                sb.Append(",")
                Dim val = If(filas(j).ContainsKey(c), filas(j)(c), "")
                sb.Append(QuoteSqlString(val))
            Next
            sb.Append(")")
            nInsertadas += 1
        Next
        sb.Append(";")
        Using cmd = CrearComando(sb.ToString(), Nothing)
            ' The timeout is never below 120 seconds, since large batches can take a long time.
            cmd.CommandTimeout = Math.Max(120, TimeoutSegundosSincronizarControlCsv)
            cmd.ExecuteNonQuery()
        End Using
        Return nInsertadas
    End Function

    ''' <summary>
    ''' Nothing becomes the bare word NULL. Otherwise backslashes and single quotes are doubled, so
    ''' O'Neil\x becomes 'O''Neil\\x'.
    ''' </summary>
    Private Shared Function QuoteSqlString(val As String) As String
        If val Is Nothing Then Return "NULL"
        Dim safe = val.Replace("\", "\\").Replace("'", "''")
        Return "'" & safe & "'"
    End Function

    ''' <summary>
    ''' IF NOT EXISTS makes this safe to call before every load, because an existing table and its
    ''' data are left as they are.
    ''' </summary>
    Private Sub EnsureTablaCompaneroCargas(trans As MySqlTransaction)
        Dim sql = "CREATE TABLE IF NOT EXISTS `DodoM_import_companero_cargas` (" &
            "`id_companero_carga` BIGINT UNSIGNED NOT NULL AUTO_INCREMENT," &
            "`id_asunto` INT NOT NULL," &
            "`nombre_fichero` VARCHAR(512) NOT NULL," &
            "`hoja_excel` VARCHAR(64) NOT NULL DEFAULT 'WDUMP'," &
            "`hash_fichero` CHAR(64) NULL," &
            "`total_filas` INT UNSIGNED NOT NULL DEFAULT 0," &
            "`filas_mapeadas` INT UNSIGNED NOT NULL DEFAULT 0," &
            "`filas_sin_match` INT UNSIGNED NOT NULL DEFAULT 0," &
            "`filas_duplicadas` INT UNSIGNED NOT NULL DEFAULT 0," &
            "`avisos_cabecera` TEXT NULL," &
            "`e_crear` VARCHAR(64) NULL," &
            "`f_crear` DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP," &
            "PRIMARY KEY (`id_companero_carga`)" &
            ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4;"
        Using cmd = CrearComando(sql, trans)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

End Class
