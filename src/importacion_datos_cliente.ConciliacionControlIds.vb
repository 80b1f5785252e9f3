' Reconciles an import control's CSV staging table against its ids table, and prepares proposed
' DML operations for execution. Two helpers adjust a LorneRelOperacionDmlPropuesta before it runs:
' one copies already materialized ids__ values into ColumnasValores and ClavesWhere in fast mode,
' and the other drops value columns that the destination table lacks. Three public reports read
' both control tables, joined on id_desglose_csv and filtered by id_fichero: a per-isometric
' summary table, a row-by-row detail table, and a text summary that also folds in the key audit.
' Table names come from ObtenerNombresTablasControlImportacion, and optional CSV columns are
' checked with ExisteColumnaEnTabla before they enter SQL. Every query goes through CrearComando
' with the caller's optional transaction.
Imports MySqlConnector
Imports System.Globalization
Imports System.Text

Partial Public Class importacion_datos_cliente

''' <summary>
    ''' En modo rápido, sin expresión en ClavesWhere del DataTable del control final, intenta rescatar IDs
    ''' ya materializados (ids__*) y los inyecta en ColumnasValores para que la sincronización sea funcional.
    ''' </summary>
    Private Shared Sub AsegurarIdsTablaIdsEnOperacionDml(
        ByVal op As LorneRelOperacionDmlPropuesta,
        ByVal dt As DataTable,
        ByVal row As DataRow,
        ByVal esModoRapidoControl As Boolean)

        ' A missing operation is ignored rather than reported.
        If op Is Nothing Then Return

        ' Outside fast mode, or without both a table and a row, the operation is left exactly as
        ' received.
        If esModoRapidoControl AndAlso dt IsNot Nothing AndAlso row IsNot Nothing Then

            Dim idsRequeridos() As String
            ' By default three ids are rescued. Tramos destination tables skip ColCompaneroIdUnion
            ' and rescue only id_tramo and id_isometrico.
            idsRequeridos = {"id_tramo", "id_isometrico", ColCompaneroIdUnion}
            If EsTablaTramosLornerelDatos(op.TablaDestino) Then
                idsRequeridos = {"id_tramo", "id_isometrico"}
            End If

            For Each idPrincipal As String In idsRequeridos

                ' An id counts as already supplied only when its value is neither Nothing nor
                ' DBNull. A key that is present but holds DBNull is therefore overwritten by the
                ' materialized value.
                Dim idEnValor As Boolean = False
                If op.ColumnasValores IsNot Nothing AndAlso op.ColumnasValores.ContainsKey(idPrincipal) Then
                    Dim vEx = op.ColumnasValores(idPrincipal)
                    idEnValor = (vEx IsNot Nothing AndAlso vEx IsNot DBNull.Value)
                End If

                If Not idEnValor Then

                    ' Materialized ids follow the pattern ids__ plus the id name, so id_tramo is
                    ' read from column ids__id_tramo of the same row.
                    Dim colIdsMaterializados As String = "ids__" & idPrincipal
                    If dt.Columns.Contains(colIdsMaterializados) Then

                        Dim v = row(colIdsMaterializados)
                        If v IsNot Nothing AndAlso v IsNot DBNull.Value Then

                            ' New dictionaries are created case-insensitive, so later lookups such
                            ' as ContainsKey ignore case.
                            If op.ColumnasValores Is Nothing Then
                                op.ColumnasValores = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            End If
                            op.ColumnasValores(idPrincipal) = v

                            If op.ClavesWhere Is Nothing Then
                                op.ClavesWhere = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                            End If

                            ' The value becomes a WHERE key only when the operation has no key
                            ' column or its key column is this id. For example, with
                            ' ColumnaClaveTabla = "id_tramo", id_tramo goes into both
                            ' dictionaries, while id_isometrico goes only into ColumnasValores.
                            If String.IsNullOrWhiteSpace(op.ColumnaClaveTabla) OrElse String.Equals(op.ColumnaClaveTabla, idPrincipal, StringComparison.OrdinalIgnoreCase) Then
                                op.ClavesWhere(idPrincipal) = v
                            End If
                        End If
                    End If
                End If
            Next
        End If

    End Sub

        ''' <summary>
    ''' Elimina de <see cref="LorneRelOperacionDmlPropuesta.ColumnasValores"/> cualquier columna que
    ''' no exista físicamente en la tabla destino. Necesario cuando el diccionario detecta campos
    ''' (p.ej. columnas BD no sincronizadas respecto del CSV) pero la tabla aún no tiene esa columna,
    ''' lo que provocaría Unknown column al ejecutar el INSERT/UPDATE.
    ''' </summary>
    Private Sub PurgarColumnasValoresSinColumnaFisicaEnOperacionDml(
        ByVal op As LorneRelOperacionDmlPropuesta,
        ByVal trans As MySqlTransaction)
        ' With nothing to purge, the method returns without any schema lookups.
        If op Is Nothing OrElse op.ColumnasValores Is Nothing OrElse op.ColumnasValores.Count = 0 Then Return
        Dim tablaDest As String = (If(op.TablaDestino, "")).Trim()
        ' A blank table name, or one rejected by EsIdentificadorSqlSeguro, leaves the values
        ' dictionary untouched.
        If tablaDest.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tablaDest) Then Return

        Dim esquema As String = EsquemaActual()
        ' Keys are collected first and removed afterwards, because removing entries from a
        ' Dictionary while enumerating it throws InvalidOperationException.
        Dim eliminar As New List(Of String)()

        For Each kv In op.ColumnasValores
            ' Columns for which EsColumnaSoloClave returns True are kept without checking whether
            ' they exist physically.
            If EsColumnaSoloClave(op, kv.Key) Then Continue For
            ' Each remaining column costs one existence check against the current schema, run
            ' inside the given transaction.
            If Not ExisteColumnaEnTabla(esquema, tablaDest, kv.Key, trans) Then eliminar.Add(kv.Key)
        Next

        For Each ck In eliminar
            op.ColumnasValores.Remove(ck)
        Next
    End Sub

''' <summary>
    ''' Resumen de conciliación del control de import: agrupa por isométrico casado (id_isometrico)
    ''' y cuenta cuántas filas tienen id_isometrico, id_tramo o id_union presente en la extracción del control.
    ''' </summary>
    Public Function ObtenerResumenConciliacionPorIsometrico(ByVal idFichero As Long,
                                                            Optional ByVal trans As MySqlTransaction = Nothing) As DataTable
        ' The result columns are declared up front, so callers get the same shape even when the
        ' method returns early with no rows.
        Dim dtRes As New DataTable("control_ids_resumen_isometrico")
        dtRes.Columns.Add("id_isometrico", GetType(Object))
        dtRes.Columns.Add("cod_isometrico", GetType(String))
        dtRes.Columns.Add("csv_iso_number_ejemplo", GetType(String))
        dtRes.Columns.Add("spool_distintos", GetType(Integer))
        dtRes.Columns.Add("weld_distintos", GetType(Integer))
        dtRes.Columns.Add("total_filas", GetType(Integer))
        dtRes.Columns.Add("con_id_isometrico", GetType(Integer))
        dtRes.Columns.Add("con_id_tramo", GetType(Integer))
        dtRes.Columns.Add("con_id_union", GetType(Integer))
        dtRes.Columns.Add("con_alguno", GetType(Integer))
        dtRes.Columns.Add("sin_ninguno", GetType(Integer))

        ' A non-positive file id returns the empty table with its columns rather than raising an
        ' error.
        If idFichero <= 0 Then Return dtRes

        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then Return dtRes

        Dim esquema As String = EsquemaActual()

        ' Each CSV-derived expression has a fallback for when the column is absent, so the query
        ' still runs against CSV tables that lack ISO_Number, Spool_No or Weld_No.
        Dim exprIso As String = ExprCsvConciliacionSiExiste(esquema, tablaCsv, "ISO_Number", "MIN(NULLIF(o.`ISO_Number`,''))", trans)
        Dim exprSpool As String = ExprCsvConciliacionSiExiste(esquema, tablaCsv, "Spool_No", "COUNT(DISTINCT NULLIF(o.`Spool_No`,''))", trans)
        Dim exprWeld As String = ExprCsvConciliacionSiExiste(esquema, tablaCsv, "Weld_No", "COUNT(DISTINCT NULLIF(o.`Weld_No`,''))", trans)

        ' The LEFT JOINs keep every CSV row of the file even without a matching ids row. Such rows
        ' fall into the group whose id_isometrico is NULL, and no cod_isometrico is found for
        ' them. con_alguno counts rows that have at least one of the three ids.
        Dim sql As String =
            "SELECT d.`id_isometrico`, " &
            "i.`cod_isometrico`, " &
            exprIso & " AS csv_iso_number_ejemplo, " &
            exprSpool & " AS spool_distintos, " &
            exprWeld & " AS weld_distintos, " &
            "COUNT(*) AS total_filas, " &
            "SUM(CASE WHEN d.`id_isometrico` IS NOT NULL THEN 1 ELSE 0 END) AS con_id_isometrico, " &
            "SUM(CASE WHEN d.`id_tramo` IS NOT NULL THEN 1 ELSE 0 END) AS con_id_tramo, " &
            "SUM(CASE WHEN d.`id_union` IS NOT NULL THEN 1 ELSE 0 END) AS con_id_union, " &
            "SUM(CASE WHEN d.`id_isometrico` IS NOT NULL OR d.`id_tramo` IS NOT NULL OR d.`id_union` IS NOT NULL THEN 1 ELSE 0 END) AS con_alguno " &
            "FROM `" & tablaCsv & "` o " &
            "LEFT JOIN `" & tablaIds & "` d ON d.`id_desglose_csv` = o.`id_desglose_csv` " &
            "LEFT JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = d.`id_isometrico` " &
            "WHERE o.`id_fichero` = @id " &
            "GROUP BY d.`id_isometrico`, i.`cod_isometrico` " &
            "ORDER BY total_filas DESC, i.`cod_isometrico` ASC"

        ' sin_ninguno se calcula en cliente

        Using cmd As MySqlCommand = CrearComando(sql, trans)
            ' The file id is bound as a parameter, while the table names are concatenated into the
            ' SQL text.
            cmd.Parameters.AddWithValue("@id", idFichero)
            Using da As New MySqlDataAdapter(cmd)
                ' Fill writes into the predeclared columns by matching result column names.
                ' sin_ninguno is not in the SELECT, so it stays DBNull until the loop below sets
                ' it.
                da.Fill(dtRes)
            End Using
        End Using

        ' Calcular sin_ninguno
        For Each row As DataRow In dtRes.Rows
            ' Both counts treat DBNull as zero. For example, total_filas 10 and con_alguno 7 give
            ' sin_ninguno 3. Math.Max keeps the result from ever going below zero.
            Dim totalFilas As Integer = If(row("total_filas") Is DBNull.Value, 0, CInt(Convert.ToInt32(row("total_filas"), CultureInfo.InvariantCulture)))
            Dim conAlguno As Integer = If(row("con_alguno") Is DBNull.Value, 0, CInt(Convert.ToInt32(row("con_alguno"), CultureInfo.InvariantCulture)))
            row("sin_ninguno") = Math.Max(0, totalFilas - conAlguno)
            ' Sustituir cod_isometrico nulo por etiqueta legible
            If row("cod_isometrico") Is DBNull.Value OrElse String.IsNullOrWhiteSpace(Convert.ToString(row("cod_isometrico"), CultureInfo.InvariantCulture)) Then
                ' This label replaces a null or blank code, typically for the group of rows with
                ' no isometric.
                row("cod_isometrico") = "(sin casar)"
            End If
        Next

        Return dtRes
    End Function

    ''' <summary>
    ''' Returns the SQL fragment to place in the SELECT. A blank or rejected column name gives "0",
    ''' and an existing column gives the supplied expression. A missing ISO_Number gives a typed
    ''' NULL, so the text column reads empty instead of "0". Any other missing column gives "0", so
    ''' the distinct counts read zero.
    ''' </summary>
    Private Function ExprCsvConciliacionSiExiste(ByVal esquema As String,
                                                 ByVal tablaCsv As String,
                                                 ByVal columna As String,
                                                 ByVal exprSiExiste As String,
                                                 ByVal trans As MySqlTransaction) As String
        If String.IsNullOrWhiteSpace(columna) OrElse Not EsIdentificadorSqlSeguro(columna) Then Return "0"
        If ExisteColumnaEnTabla(esquema, tablaCsv, columna, trans) Then Return exprSiExiste
        If String.Equals(columna, "ISO_Number", StringComparison.OrdinalIgnoreCase) Then
            Return "CAST(NULL AS CHAR)"
        End If
        Return "0"
    End Function

    ''' <summary>
    ''' Devuelve el detalle fila a fila de tabla_csv con su estado de casado en tabla_ids y csv cod isometrico
    ''' </summary>
    Public Function ObtenerDetalleConciliacionControlIds(ByVal idFichero As Long,
                                                         Optional ByVal trans As MySqlTransaction = Nothing) As DataTable

        ' No columns are declared here; Fill creates them from the query result. An early return
        ' therefore yields a table with no columns at all.
        Dim dtDet As New DataTable("control_ids_detalle")
        If idFichero <= 0 Then Return dtDet

        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then Return dtDet

        ' These are optional label columns from the CSV. Only the ones that actually exist in the
        ' CSV table are added to the SELECT.
        Dim columnasEtiquetaDeseadas() As String = _
            {"ISO_Number", "Spool_No", "Weld_No", "Iso_Rev_No", "Spool_Rev_No",
             "Welder", "Weld_Cat", "Weld_Type", "Dia_inch", "Thickness", "Service_class", "Material_Type"}

        Dim sbExtra As New StringBuilder()
        For Each colDeseada As String In columnasEtiquetaDeseadas
            If String.IsNullOrWhiteSpace(colDeseada) Then Continue For
            Dim colReal As String = colDeseada.Trim()
            ' Names are validated because each one is concatenated, backquoted, into the SQL text.
            If Not EsIdentificadorSqlSeguro(colReal) Then Continue For
            If Not ExisteColumnaEnTabla(EsquemaActual(), tablaCsv, colReal, trans) Then Continue For
            ' Aliases are prefixed and lower-cased, so Dia_inch becomes csv_dia_inch. This keeps
            ' them from colliding with the id columns from the ids table.
            Dim [alias] As String = "csv_" & colReal.ToLowerInvariant()
            sbExtra.Append(", o.`").Append(colReal).Append("` AS `").Append([alias]).Append("`")
        Next

        ' estado_casado reports CASADO_PARCIAL_O_TOTAL when any of the three ids is set, and
        ' SIN_CASAR only when all three are NULL. Rows are ordered by file line number, with
        ' id_desglose_csv breaking ties.
        Dim sql As String =
            "SELECT o.`id_desglose_csv` AS id_desglose_csv, " &
            "o.`num_linea_fichero` AS num_linea_fichero, " &
            "i.`cod_isometrico` AS cod_isometrico, " &
            "d.`id_isometrico`, d.`id_tramo`, d.`id_union`, " &
            "CASE WHEN d.`id_isometrico` IS NULL THEN 0 ELSE 1 END AS ok_isometrico, " &
            "CASE WHEN d.`id_tramo` IS NULL THEN 0 ELSE 1 END AS ok_tramo, " &
            "CASE WHEN d.`id_union` IS NULL THEN 0 ELSE 1 END AS ok_union, " &
            "CASE WHEN d.`id_isometrico` IS NOT NULL OR d.`id_tramo` IS NOT NULL OR d.`id_union` IS NOT NULL THEN 'CASADO_PARCIAL_O_TOTAL' ELSE 'SIN_CASAR' END AS estado_casado " &
            sbExtra.ToString() &
            " FROM `" & tablaCsv & "` o " &
            "LEFT JOIN `" & tablaIds & "` d ON d.`id_desglose_csv` = o.`id_desglose_csv` " &
            "LEFT JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = d.`id_isometrico` " &
            "WHERE o.`id_fichero` = @id " &
            "ORDER BY o.`num_linea_fichero` ASC, o.`id_desglose_csv` ASC"

        ' The same parameter binding and transaction handling as the summary query apply here.
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dtDet)
            End Using
        End Using

        Return dtDet
    End Function

    ''' <summary>
    ''' Genera texto de resumen de conciliación del control de import
    ''' comparando fichero (tabla CSV) vs BDDD (tabla ids)
    ''' </summary>
    Public Function GenerarResumenConciliacionControlIds(ByVal idFichero As Long,
                                                        Optional ByVal maxValoresAuditoria As Integer = 2000,
                                                        Optional ByVal trans As MySqlTransaction = Nothing) As String
        ' Failures are returned as readable message text instead of thrown exceptions, so callers
        ' can always display the result.
        If idFichero <= 0 Then
            Return "Resumen conciliación: id_fichero no válido."
        End If

        Dim sb As New StringBuilder()
        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then
            Return "Resumen conciliación: no se pudieron resolver tablas de control."
        End If

        Dim esquema As String = EsquemaActual()
        Dim totalCsv As Long = 0
        Dim totalConFila As Long = 0
        Dim totalCasadoAlguno As Long = 0
        ' Counts are keyed by id column name, ignoring case.
        Dim porColumna As New Dictionary(Of String, Long)(StringComparer.OrdinalIgnoreCase)

        ' Any failure in these counting queries returns an error message, and the counts gathered
        ' before the failure are discarded.
        Try
            ' Conteo de filas en csv
            Dim sqlCsv As String = "SELECT COUNT(*) FROM `" & tablaCsv & "` WHERE `id_fichero` = @id"
            Using cmd As MySqlCommand = CrearComando(sqlCsv, trans)
                cmd.Parameters.AddWithValue("@id", idFichero)
                totalCsv = Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
            End Using

            ' Conteo de filas en ids
            Dim sqlIds As String = "SELECT COUNT(*) " &
                   "FROM `" & tablaIds & "` d " &
                   "INNER JOIN `" & tablaCsv & "` o ON o.`id_desglose_csv`=d.`id_desglose_csv` " &
                   "WHERE o.`id_fichero`=@id"
            ' totalConFila counts ids rows that join to this file's CSV rows, so it can be
            ' compared directly with totalCsv.
            Using cmd As MySqlCommand = CrearComando(sqlIds, trans)
                cmd.Parameters.AddWithValue("@id", idFichero)
                totalConFila = Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
            End Using

            ' Columnas reales de ids
            Dim columnasIds As List(Of ColumnaTablaIdsMeta) = CargarColumnasTablaIdsDesdeDiccionario(trans)
            ' The id columns come from dictionary metadata, excluding date columns and the
            ' id_desglose_csv link column. They are deduplicated without regard to case and
            ' validated, because each name is concatenated into SQL. When the list is empty, the
            ' per-column and any-id counts stay at zero.
            Dim columnasIdPrincipales As List(Of String) = columnasIds _
                .Where(Function(c) c IsNot Nothing AndAlso Not c.EsFecha AndAlso Not String.Equals(c.Nombre, ColValoresIdDesgloseCsv, StringComparison.OrdinalIgnoreCase)) _
                .Select(Function(c) c.Nombre) _
                .Distinct(StringComparer.OrdinalIgnoreCase) _
                .Where(Function(x) EsIdentificadorSqlSeguro(x)) _
                .ToList()

            ' Total con alguno de los id_principales
            If columnasIdPrincipales.Count > 0 Then
                ' The clause is built from the list. For example, ["id_tramo","id_union"] becomes
                ' d.`id_tramo` IS NOT NULL OR d.`id_union` IS NOT NULL.
                Dim clausulaOr As String = String.Join(" OR ", columnasIdPrincipales.Select(Function(cn) "d.`" & cn & "` IS NOT NULL"))
                Dim sqlCasadoAlguno As String = "SELECT COUNT(*) " &
                                   "FROM `" & tablaIds & "` d " &
                                   "INNER JOIN `" & tablaCsv & "` o ON o.`id_desglose_csv`=d.`id_desglose_csv` " &
                                   "WHERE o.`id_fichero`=@id AND (" & clausulaOr & ")"
                Using cmd As MySqlCommand = CrearComando(sqlCasadoAlguno, trans)
                    cmd.Parameters.AddWithValue("@id", idFichero)
                    totalCasadoAlguno = Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                End Using

                ' Each id column gets its own COUNT query, so the number of round trips grows with
                ' the number of id columns.
                For Each colCol In columnasIdPrincipales
                    Dim sql As String = "SELECT COUNT(*) " &
                       "FROM `" & tablaIds & "` d " &
                       "INNER JOIN `" & tablaCsv & "` o ON o.`id_desglose_csv`=d.`id_desglose_csv` " &
                       "WHERE o.`id_fichero`=@id AND d.`" & colCol & "` IS NOT NULL"
                    Using cmd As MySqlCommand = CrearComando(sql, trans)
                        cmd.Parameters.AddWithValue("@id", idFichero)
                        porColumna(colCol) = Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                    End Using
                Next
            End If
        Catch ex As Exception
            Return "Resumen conciliación: error calculando métricas de control IDs: " & ex.Message
        End Try

        ' Auditoría de diferencias clave bd vs fichero
        Dim dtAud As DataTable = Nothing
        Dim diagAud As String = ""
        Try
            ' The audit runs outside the metrics Try block. If it throws, or leaves UltimoError
            ' set, the problem only adds a warning line to the report.
            dtAud = AuditarClavesBdVsFichero(idFichero, Nothing, True, True, maxValoresAuditoria)
            diagAud = If(UltimoError, "")
        Catch ex As Exception
            diagAud = ex.Message
        End Try

        Dim nSoloFichero As Integer = 0
        Dim nSoloBd As Integer = 0
        Dim resumenPorTabla As New Dictionary(Of String, (Integer, Integer))(StringComparer.OrdinalIgnoreCase)
        If dtAud IsNot Nothing Then
            For Each row As DataRow In dtAud.Rows
                Dim tabla As String = If(row("tabla_destino"), "").ToString().Trim()
                If tabla.Length = 0 Then tabla = "(sin_tabla)"
                If Not resumenPorTabla.ContainsKey(tabla) Then resumenPorTabla(tabla) = (0, 0)
                ' Only two difference types are tallied. Rows of any other type still register
                ' their table with zero counts.
                Select Case If(row("tipo_diferencia"), "").ToString().Trim().ToUpperInvariant()
                    Case "SOLO_EN_FICHERO_PENDIENTE_BD"
                        nSoloFichero += 1
                        ' The tuple is replaced as a whole because the dictionary indexer returns
                        ' a copy of the value, and a field of that copy cannot be assigned.
                        resumenPorTabla(tabla) = (resumenPorTabla(tabla).Item1 + 1, resumenPorTabla(tabla).Item2)
                    Case "SOLO_EN_BD_NO_VIENE_EN_FICHERO"
                        nSoloBd += 1
                        resumenPorTabla(tabla) = (resumenPorTabla(tabla).Item1, resumenPorTabla(tabla).Item2 + 1)
                End Select
            Next
        End If

        sb.AppendLine("─── Conciliación control IDs (fichero vs BBDD) ───")
        sb.AppendLine("Total registros fichero (tabla_csv): " & totalCsv.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("Total registros con fila en tabla_ids: " & totalConFila.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("Registros con algún ID casado: " & totalCasadoAlguno.ToString(CultureInfo.InvariantCulture))
        If totalCsv > 0 Then
            ' The division is skipped when totalCsv is zero. For example, 150 matched rows out of
            ' 200 prints 75.00%.
            Dim pct As Double = (totalCasadoAlguno * 100.0R / totalCsv)
            sb.AppendLine("Cobertura de casado: " & pct.ToString("0.00", CultureInfo.InvariantCulture) & "%")
        End If

        sb.AppendLine()
        sb.AppendLine("Casados por columna en tabla_ids:")
        If porColumna.Count = 0 Then
            sb.AppendLine("  (sin columnas ID detectadas)")
        Else
            ' Columns are listed by count, highest first, and then alphabetically to keep the
            ' order stable.
            For Each kv In porColumna.OrderByDescending(Function(x) x.Value).ThenBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)
                sb.AppendLine("  • " & kv.Key & ": " & kv.Value.ToString(CultureInfo.InvariantCulture))
            Next
        End If

        sb.AppendLine()
        sb.AppendLine("Diferencias clave BD vs fichero (auditoría):")
        sb.AppendLine("  • Solo en fichero (pendiente en BD): " & nSoloFichero.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("  • Solo en BD (no viene en fichero): " & nSoloBd.ToString(CultureInfo.InvariantCulture))
        If resumenPorTabla.Count > 0 Then
            sb.AppendLine("  • Desglose por tabla:")
            ' Tables are listed by their total number of differences, highest first, then by name.
            For Each kv In resumenPorTabla.OrderByDescending(Function(x) x.Value.Item1 + x.Value.Item2).ThenBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)
                sb.AppendLine("    - " & kv.Key & ": fichero_no_bd=" & kv.Value.Item1.ToString(CultureInfo.InvariantCulture) & ", bd_no_fichero=" & kv.Value.Item2.ToString(CultureInfo.InvariantCulture))
            Next
        End If

        If diagAud.Length > 0 Then
            sb.AppendLine()
            sb.AppendLine("Aviso auditoría: " & diagAud)
        End If

        ' TrimEnd removes the trailing line break left by the last AppendLine.
        Return sb.ToString().TrimEnd()
    End Function

End Class
