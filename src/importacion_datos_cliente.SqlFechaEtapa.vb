' Syncs cut-union markers for the current subject, runs proposed parametrized INSERT/UPDATE
' operations, and drives the FECHA_ETAPA path, which copies a date from a CSV staging table into a
' per-stage date row of a destination table. For FECHA_ETAPA, CargarFilasDiccionarioFechaEtapa
' reads dictionary rows, each naming a CSV field, a destination table, its entity-key, stage-key
' and date columns, and a stage id. The ConstruirSql* builders turn each row into COUNT previews,
' a multi-table UPDATE and an INSERT ... SELECT, all over the staging table joined to the ids
' table for one file. GenerarSqlPreviewFechaEtapaPorAsunto runs the counts and writes a script,
' while Preview/Ejecutar delegate to a shared core. State shared across calls is _asunto, _auth_id
' and _cnx.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports System.Text
Imports MySqlConnector
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Inserts one marker row for every live union of a live isometric of _asunto that has no
    ''' marker yet; the LEFT JOIN plus `c.id_union IS NULL` makes it an anti-join, so a second call
    ''' inserts nothing new. If the table or the ColCompaneroIdUnion column is missing, it only logs
    ''' a warning and returns without writing.
    ''' </summary>
    Private Sub AsegurarCortadasUnionImportadorPorAsunto(trans As MySqlTransaction, Optional log As Action(Of String) = Nothing)
        Dim s As String = EsquemaActual()
        If Not ExisteTabla(s, "gstpr_wm_datos_uniones_cortadas", trans) OrElse
           Not ExisteColumnaEnTabla(s, "gstpr_wm_datos_uniones_cortadas", ColCompaneroIdUnion, trans) Then
            If log IsNot Nothing Then
                log.Invoke("WARNING: no se encontró gstpr_wm_datos_uniones_cortadas para sincronizar cortes por asunto.")
            End If
            Return
        End If

        ' Optional audit columns are probed so the same statement works on schemas with or without
        ' them; f_crear is filled with NOW() only when present.
        Dim tieneFcrear As Boolean = ExisteColumnaEnTabla(s, "gstpr_wm_datos_uniones_cortadas", "f_crear", trans)
        Dim tieneFeliminar As Boolean = ExisteColumnaEnTabla(s, "gstpr_wm_datos_uniones_cortadas", "f_eliminar", trans)
        Dim columnasInsert As New List(Of String)() From {"`id_union`"}
        Dim selectValores As New List(Of String)() From {"u.`id_union`"}
        If tieneFcrear Then
            columnasInsert.Add("`f_crear`")
            selectValores.Add("NOW()")
        End If

        Dim sql As New StringBuilder()
        sql.Append("INSERT INTO `").Append("gstpr_wm_datos_uniones_cortadas").Append("` (").Append(String.Join(", ", columnasInsert)).Append(") ")
        sql.Append("SELECT ").Append(String.Join(", ", selectValores)).Append(" ")
        sql.Append("FROM `gstpr_wm_uniones` u ")
        sql.Append("INNER JOIN `gstpr_wm_isometricos` i ON i.`id_isometrico` = u.`id_isometrico` AND i.`f_eliminar` IS NULL AND i.`id_asunto` = @a ")
        sql.Append("LEFT JOIN `").Append("gstpr_wm_datos_uniones_cortadas").Append("` c ON c.`id_union` = u.`id_union`")
        ' With soft delete, only live marker rows count as existing, so a union whose marker was
        ' soft-deleted receives a new marker row.
        If tieneFeliminar Then sql.Append(" AND c.`f_eliminar` IS NULL")
        sql.Append(" WHERE u.`f_eliminar` IS NULL AND c.`id_union` IS NULL")

        Using cmd As MySqlCommand = CrearComando(sql.ToString(), trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.ExecuteNonQuery()
        End Using

        If log IsNot Nothing Then
            log.Invoke("Cortes uniones importador: sincronización completada en gstpr_wm_datos_uniones_cortadas.")
        End If
    End Sub

    Private Sub EjecutarUpdateParametrizado(op As LorneRelOperacionDmlPropuesta, trans As MySqlTransaction)
        If op Is Nothing Then Throw New InvalidOperationException("UPDATE recibido con operación nula.")
        If String.IsNullOrWhiteSpace(op.TablaDestino) Then Throw New InvalidOperationException("UPDATE sin tabla destino.")
        If op.ColumnasValores Is Nothing Then Throw New InvalidOperationException("UPDATE sin diccionario de columnas para tabla " & op.TablaDestino & ".")

        Dim columnas As List(Of String) = ListaColumnasValoresValidasOrdenadas(op, True)
        PurgarColumnasValoresSinColumnaFisicaEnOperacionDml(op, trans)
        columnas = ListaColumnasValoresValidasOrdenadas(op, True)
        ' This check comes before the WHERE-key check, so an operation with neither columns nor
        ' keys returns instead of throwing.
        If columnas.Count = 0 Then Return
        If op.ClavesWhere Is Nothing OrElse op.ClavesWhere.Count = 0 Then
            Throw New InvalidOperationException("UPDATE sin claves WHERE para tabla " & op.TablaDestino & ".")
        End If

        Dim sb As New StringBuilder()
        sb.Append("UPDATE `").Append(op.TablaDestino).Append("` SET ")
        For i As Integer = 0 To columnas.Count - 1
            If i > 0 Then sb.Append(", ")
            sb.Append("`").Append(columnas(i)).Append("`=@s").Append(i.ToString(CultureInfo.InvariantCulture))
        Next
        sb.Append(" WHERE ")
        Dim idx As Integer = 0
        For Each kv In op.ClavesWhere
            ' Key names are spliced into the SQL text, so each must pass EsIdentificadorSqlSeguro
            ' or the whole operation aborts before anything runs.
            If Not EsIdentificadorSqlSeguro(kv.Key) Then Throw New InvalidOperationException("Columna WHERE no válida: " & kv.Key)
            If idx > 0 Then sb.Append(" AND ")
            sb.Append("`").Append(kv.Key).Append("`=@w").Append(idx.ToString(CultureInfo.InvariantCulture))
            idx += 1
        Next
        ' On tables with soft delete, soft-deleted rows are never updated even when they match the
        ' keys.
        If TablaTieneFeliminar(op.TablaDestino, trans) Then sb.Append(" AND `f_eliminar` IS NULL")

        Using cmd As MySqlCommand = CrearComando(sb.ToString(), trans)
            ' Parameter @s{i} is bound to columnas(i), the same index used while building SET. A
            ' column missing from the dictionary binds the normalized form of Nothing.
            For i As Integer = 0 To columnas.Count - 1
                Dim valor As Object = Nothing
                If Not op.ColumnasValores.TryGetValue(columnas(i), valor) Then valor = Nothing
                Dim valorParam As Object = NormalizarValorParametroAdo(ObjetoSqlParam(NormalizarValorParametroInsert(columnas(i), valor)))
                cmd.Parameters.AddWithValue("@s" & i.ToString(CultureInfo.InvariantCulture), valorParam)
            Next
            ' The counter restarts so @w numbering follows the same enumeration order of
            ' ClavesWhere as the WHERE text above.
            idx = 0
            For Each kv In op.ClavesWhere
                Dim valorWhere As Object = NormalizarValorParametroAdo(ObjetoSqlParam(NormalizarValorParametroInsert(kv.Key, kv.Value)))
                cmd.Parameters.AddWithValue("@w" & idx.ToString(CultureInfo.InvariantCulture), valorWhere)
                idx += 1
            Next
            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                Dim setResumen As New List(Of String)()
                For i As Integer = 0 To columnas.Count - 1
                    Dim valor As Object = Nothing
                    If Not op.ColumnasValores.TryGetValue(columnas(i), valor) Then valor = Nothing
                    Dim valorP As Object = NormalizarValorParametroAdo(ObjetoSqlParam(NormalizarValorParametroInsert(columnas(i), valor)))
                    Dim tipoSet As String = If(valorP Is Nothing OrElse TypeOf valorP Is DBNull, "DBNull", valorP.GetType().FullName)
                    Dim muestraSet As String
                    If valorP Is Nothing OrElse TypeOf valorP Is DBNull Then
                        muestraSet = "NULL"
                    Else
                        Dim txtSet As String = Convert.ToString(valorP, CultureInfo.InvariantCulture)
                        If txtSet Is Nothing Then txtSet = ""
                        If txtSet.Length > 120 Then txtSet = txtSet.Substring(0, 120) & "..."
                        muestraSet = txtSet
                    End If
                    setResumen.Add(columnas(i) & "=" & tipoSet & "(" & muestraSet & ")")
                Next
                Dim whereResumen As New List(Of String)()
                For Each kv In op.ClavesWhere
                    Dim valorWhere As Object = NormalizarValorParametroAdo(ObjetoSqlParam(NormalizarValorParametroInsert(kv.Key, kv.Value)))
                    Dim tipoWhere As String = If(valorWhere Is Nothing OrElse TypeOf valorWhere Is DBNull, "DBNull", valorWhere.GetType().FullName)
                    Dim muestraWhere As String
                    If valorWhere Is Nothing OrElse TypeOf valorWhere Is DBNull Then
                        muestraWhere = "NULL"
                    Else
                        Dim txtWhere As String = Convert.ToString(valorWhere, CultureInfo.InvariantCulture)
                        If txtWhere Is Nothing Then txtWhere = ""
                        If txtWhere.Length > 120 Then txtWhere = txtWhere.Substring(0, 120) & "..."
                        muestraWhere = txtWhere
                    End If
                    whereResumen.Add((If(kv.Key, "(null)") & "=" & tipoWhere & "(" & muestraWhere & ")"))
                Next

                Throw New InvalidOperationException("Error ejecutando UPDATE en '" & op.TablaDestino & "' con SET {" & String.Join("; ", setResumen) & "} y WHERE {" & String.Join("; ", whereResumen) & "}. Causa original: [" & ex.GetType().Name & "] " & ex.Message, ex)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Only Insert and Update are dispatched; any other Tipo value does nothing.
    ''' </summary>
    Private Sub EjecutarUnaOperacionSql(op As LorneRelOperacionDmlPropuesta, trans As MySqlTransaction)
        Select Case op.Tipo
            Case LorneRelTipoOperacionDml.Insert
                EjecutarInsertParametrizado(op, trans)
            Case LorneRelTipoOperacionDml.Update
                EjecutarUpdateParametrizado(op, trans)
        End Select
    End Sub

    ''' <summary>
    ''' An empty schema name means the dictionary cannot be inspected, so the column is reported as
    ''' absent.
    ''' </summary>
    Private Function DiccionarioTieneColumnaModoDml(trans As MySqlTransaction) As Boolean
        Dim s As String = EsquemaActual()
        If String.IsNullOrEmpty(s) Then Return False
        Return ExisteColumnaEnTabla(s, TablaCampos, ColCatalogoModoDml, trans)
    End Function

    ''' <summary>
    ''' Same check as above for the stage-id column; both must exist before FECHA_ETAPA rows are
    ''' loaded.
    ''' </summary>
    Private Function DiccionarioTieneColumnaIdEtapaDestino(trans As MySqlTransaction) As Boolean
        Dim s As String = EsquemaActual()
        If String.IsNullOrEmpty(s) Then Return False
        Return ExisteColumnaEnTabla(s, TablaCampos, ColCatalogoIdEtapaDestino, trans)
    End Function

    ''' <summary>
    ''' Matching ignores case and surrounding spaces. Any table other than the two fecha tables
    ''' yields "", which callers treat as "skip this row".
    ''' </summary>
    Private Function ResolverPkTablaFechaDestino(tablaDestino As String) As String
        Dim tb As String = If(tablaDestino, "").Trim().ToLowerInvariant()
        If tb = TablaDestinoTramosFechas.ToLowerInvariant() Then Return "id_fecha_datos"
        If tb = TablaDestinoCircuitosFechas.ToLowerInvariant() Then Return "id_circ_fechas_datos"
        Return ""
    End Function

    ''' <summary>
    ''' Returns an empty list, never Nothing, when the dictionary lacks the DML-mode or stage
    ''' columns or when any column name cannot be resolved. Otherwise it selects rows of _asunto
    ''' whose mode equals ModoDmlFechaEtapa and keeps only fully populated ones.
    ''' </summary>
    Private Function CargarFilasDiccionarioFechaEtapa(Optional trans As MySqlTransaction = Nothing) As List(Of FilaDiccionarioFechaEtapa)
        Dim resultado As New List(Of FilaDiccionarioFechaEtapa)()
        If Not DiccionarioTieneColumnaModoDml(trans) Then Return resultado
        If Not DiccionarioTieneColumnaIdEtapaDestino(trans) Then Return resultado

        Dim esquema As String = EsquemaActual()
        ' The destination-table column may be resolved under either of two names; an empty result
        ' means neither exists and loading stops.
        Dim colTablaDestino As String = ResolverNombreColumnaCatalogo(esquema, trans, "tabla_destino", "tabla_origen")
        Dim colColDestino As String = ResolverNombreColumnaCatalogo(esquema, trans, ColCatalogoColumnaDestino)
        Dim colAux1 As String = ResolverNombreColumnaCatalogo(esquema, trans, ColCatalogoFiltroRefCampo)
        Dim colAux2 As String = ResolverNombreColumnaCatalogo(esquema, trans, "col_dt_id_aux2")
        If colTablaDestino.Length = 0 OrElse colColDestino.Length = 0 OrElse colAux1.Length = 0 OrElse colAux2.Length = 0 Then Return resultado

        Dim sql As New StringBuilder()
        sql.Append("SELECT `campo`, `").Append(colTablaDestino).Append("`, `").Append(colColDestino).Append("`, `").Append(colAux1).Append("`, `").Append(colAux2).Append("`, `").Append(ColCatalogoIdEtapaDestino).Append("` FROM `").Append(TablaCampos).Append("` ")
        ' IFNULL(is_eliminar, 1) = 1 makes a NULL flag count the same as 1, so such rows are
        ' included.
        sql.Append("WHERE `id_asunto` = @a AND IFNULL(`is_importable`, 0) = 1 AND IFNULL(`is_eliminar`, 1) = 1 ")
        ' Mode is compared after TRIM and UPPER, so values that differ only in spaces or letter
        ' case still match.
        sql.Append("AND UPPER(TRIM(IFNULL(`").Append(ColCatalogoModoDml).Append("`, ''))) = @modo ")
        sql.Append("AND `").Append(colTablaDestino).Append("` IS NOT NULL AND TRIM(`").Append(colTablaDestino).Append("`) <> '' ")
        sql.Append("AND `").Append(ColCatalogoIdEtapaDestino).Append("` IS NOT NULL ")
        ' Rows with no resolution order sort as 999, after those with smaller explicit values,
        ' then by campo for a stable order.
        Dim ordenSql As String = "ORDER BY IFNULL(`" & ColCatalogoOrdenResolucion & "`, 999), `campo`"

        Using cmd As MySqlCommand = CrearComando(sql.ToString(), trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            cmd.Parameters.AddWithValue("@modo", ModoDmlFechaEtapa)
            ' The file-type filter receives the command before execution, and ORDER BY is appended
            ' after it so the clause stays last in the text.
            cmd.CommandText &= SqlFiltroDiccionarioTipoFichero(cmd, trans) & " " & ordenSql
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim fila As New FilaDiccionarioFechaEtapa With {
                        .Campo = Convert.ToString(dr("campo"), CultureInfo.InvariantCulture).Trim(),
                        .TablaDestino = Convert.ToString(dr(colTablaDestino), CultureInfo.InvariantCulture).Trim(),
                        .ColValorFecha = Convert.ToString(dr(colColDestino), CultureInfo.InvariantCulture).Trim(),
                        .ColClaveEntidad = Convert.ToString(dr(colAux1), CultureInfo.InvariantCulture).Trim(),
                        .ColClaveEtapa = Convert.ToString(dr(colAux2), CultureInfo.InvariantCulture).Trim(),
                        .IdEtapaDestino = Convert.ToInt32(dr(ColCatalogoIdEtapaDestino), CultureInfo.InvariantCulture)
                    }
                    ' A row is dropped if any name is blank after trimming or the stage id is not
                    ' positive; e.g. a row with stage id 0 never reaches the builders.
                    If fila.Campo.Length > 0 AndAlso fila.TablaDestino.Length > 0 AndAlso fila.ColValorFecha.Length > 0 AndAlso fila.ColClaveEntidad.Length > 0 AndAlso fila.ColClaveEtapa.Length > 0 AndAlso fila.IdEtapaDestino > 0 Then
                        resultado.Add(fila)
                    End If
                End While
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Shared FROM/WHERE for the insert preview and the insert. It joins staging rows o to id rows
    ''' d on ColValoresIdDesgloseCsv for one file, and keeps rows with an entity key, a non-blank
    ''' CSV value and a date that parses (exprFecha not NULL).
    ''' </summary>
    Private Function ConstruirSqlFechaEtapaBaseJoin(fila As FilaDiccionarioFechaEtapa, tablaCsv As String, tablaIds As String, exprFecha As String) As String
        ' The CSV field name is passed through SanearNombreColumnaMysql so it names the staging
        ' column; the same transform is used when exprFecha is built.
        Dim campoCsv As String = SanearNombreColumnaMysql(fila.Campo)
        Dim sql As New StringBuilder()
        sql.Append("FROM `").Append(tablaCsv).Append("` o ")
        sql.Append("INNER JOIN `").Append(tablaIds).Append("` d ON d.`").Append(ColValoresIdDesgloseCsv).Append("` = o.`").Append(ColValoresIdDesgloseCsv).Append("` ")
        sql.Append("WHERE o.`").Append(ColDesgloseIdFichero).Append("` = @idFichero ")
        sql.Append("AND d.`").Append(fila.ColClaveEntidad).Append("` IS NOT NULL ")
        sql.Append("AND o.`").Append(campoCsv).Append("` IS NOT NULL AND TRIM(o.`").Append(campoCsv).Append("`) <> '' ")
        sql.Append("AND ").Append(exprFecha).Append(" IS NOT NULL")
        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Counts the rows that ConstruirSqlUpdateFechaEtapa would change. Both use the same joins and
    ''' predicates so the preview number and the executed UPDATE agree.
    ''' </summary>
    Private Function ConstruirSqlPreviewUpdateFechaEtapa(fila As FilaDiccionarioFechaEtapa, tablaCsv As String, tablaIds As String, exprFecha As String) As String
        Dim sql As New StringBuilder()
        sql.Append("SELECT COUNT(*) FROM `").Append(fila.TablaDestino).Append("` f ")
        sql.Append("INNER JOIN `").Append(tablaIds).Append("` d ON d.`").Append(fila.ColClaveEntidad).Append("` = f.`").Append(fila.ColClaveEntidad).Append("` ")
        sql.Append("INNER JOIN `").Append(tablaCsv).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` ")
        sql.Append("AND o.`").Append(ColDesgloseIdFichero).Append("` = @idFichero ")
        sql.Append("WHERE f.`f_eliminar` IS NULL ")
        ' The stage id is written as an invariant integer literal; it comes from an Int32 field,
        ' so only digits and a sign can appear.
        sql.Append("AND f.`").Append(fila.ColClaveEtapa).Append("` = ").Append(fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture)).Append(" ")
        sql.Append("AND d.`").Append(fila.ColClaveEntidad).Append("` IS NOT NULL ")
        sql.Append("AND ").Append(exprFecha).Append(" IS NOT NULL ")
        ' The IS NULL branch is needed because `NULL <> x` yields NULL, not true; without it an
        ' empty stored date would never be filled.
        sql.Append("AND (f.`").Append(fila.ColValorFecha).Append("` IS NULL OR f.`").Append(fila.ColValorFecha).Append("` <> ").Append(exprFecha).Append(")")
        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Counts entities present in the file that have no live row for this stage yet, i.e. what the
    ''' INSERT would add.
    ''' </summary>
    Private Function ConstruirSqlPreviewInsertFechaEtapa(fila As FilaDiccionarioFechaEtapa, tablaCsv As String, tablaIds As String, pkDestino As String, exprFecha As String) As String
        Dim sql As New StringBuilder()
        sql.Append("SELECT COUNT(*) ")
        sql.Append(ConstruirSqlFechaEtapaBaseJoin(fila, tablaCsv, tablaIds, exprFecha))
        ' NOT EXISTS ignores soft-deleted rows, so an entity whose only row for the stage is
        ' soft-deleted is counted as needing an insert.
        sql.Append(" AND NOT EXISTS (SELECT 1 FROM `").Append(fila.TablaDestino).Append("` f ")
        sql.Append("WHERE f.`").Append(fila.ColClaveEntidad).Append("` = d.`").Append(fila.ColClaveEntidad).Append("` ")
        sql.Append("AND f.`").Append(fila.ColClaveEtapa).Append("` = ").Append(fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture)).Append(" ")
        sql.Append("AND f.`f_eliminar` IS NULL LIMIT 1)")
        Return sql.ToString()
    End Function

    ''' <summary>
    ''' MySQL multi-table UPDATE: the destination row f is matched to the file's rows through the
    ''' ids table, and the date is overwritten only where it is NULL or different.
    ''' </summary>
    Private Function ConstruirSqlUpdateFechaEtapa(fila As FilaDiccionarioFechaEtapa, tablaCsv As String, tablaIds As String, exprFecha As String) As String
        Dim sql As New StringBuilder()
        sql.Append("UPDATE `").Append(fila.TablaDestino).Append("` f ")
        sql.Append("INNER JOIN `").Append(tablaIds).Append("` d ON d.`").Append(fila.ColClaveEntidad).Append("` = f.`").Append(fila.ColClaveEntidad).Append("` ")
        sql.Append("INNER JOIN `").Append(tablaCsv).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` ")
        sql.Append("AND o.`").Append(ColDesgloseIdFichero).Append("` = @idFichero ")
        sql.Append("SET f.`").Append(fila.ColValorFecha).Append("` = ").Append(exprFecha).Append(" ")
        sql.Append("WHERE f.`f_eliminar` IS NULL ")
        sql.Append("AND f.`").Append(fila.ColClaveEtapa).Append("` = ").Append(fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture)).Append(" ")
        sql.Append("AND d.`").Append(fila.ColClaveEntidad).Append("` IS NOT NULL ")
        sql.Append("AND ").Append(exprFecha).Append(" IS NOT NULL ")
        sql.Append("AND (f.`").Append(fila.ColValorFecha).Append("` IS NULL OR f.`").Append(fila.ColValorFecha).Append("` <> ").Append(exprFecha).Append(")")
        Return sql.ToString()
    End Function

    Private Function ConstruirSqlInsertFechaEtapa(fila As FilaDiccionarioFechaEtapa, tablaCsv As String, tablaIds As String, pkDestino As String, exprFecha As String) As String
        Dim sql As New StringBuilder()
        sql.Append("INSERT INTO `").Append(fila.TablaDestino).Append("` (`").Append(fila.ColClaveEntidad).Append("`, `").Append(fila.ColClaveEtapa).Append("`, `").Append(fila.ColValorFecha).Append("`, `e_crear`, `f_crear`) ")
        sql.Append("SELECT d.`").Append(fila.ColClaveEntidad).Append("`, ").Append(fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture)).Append(", ").Append(exprFecha).Append(", @auth, NOW() ")
        sql.Append(ConstruirSqlFechaEtapaBaseJoin(fila, tablaCsv, tablaIds, exprFecha))
        sql.Append(" AND NOT EXISTS (SELECT 1 FROM `").Append(fila.TablaDestino).Append("` f ")
        sql.Append("WHERE f.`").Append(fila.ColClaveEntidad).Append("` = d.`").Append(fila.ColClaveEntidad).Append("` ")
        sql.Append("AND f.`").Append(fila.ColClaveEtapa).Append("` = ").Append(fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture)).Append(" ")
        sql.Append("AND f.`f_eliminar` IS NULL LIMIT 1)")
        Return sql.ToString()
    End Function

    ''' <summary>
    ''' Returns "" when idFichero is not positive, the file is not an SDUMP import, no dictionary
    ''' rows exist, or the control table names cannot be resolved. Otherwise it writes a header, the
    ''' overall totals, and for each usable row two COUNT results followed by the UPDATE and INSERT
    ''' text with parameters replaced by literals.
    ''' </summary>
    Public Function GenerarSqlPreviewFechaEtapaPorAsunto(idFichero As Long) As String
        If idFichero <= 0 OrElse Not EsTipoFicheroSdumpImportacion() Then Return ""
        Dim filas As List(Of FilaDiccionarioFechaEtapa) = CargarFilasDiccionarioFechaEtapa(Nothing)
        If filas Is Nothing OrElse filas.Count = 0 Then Return ""
        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, Nothing) Then Return ""

        Dim sb As New StringBuilder()
        sb.AppendLine("-- =============================================================================")
        sb.AppendLine("-- FECHA_ETAPA (SDUMP) — motor dedicado, NO incluido en plan DML genérico")
        sb.AppendLine("-- Solo INSERT/UPDATE cuando f_etapa en BD es NULL o distinta del fichero")
        sb.AppendLine("-- id_fichero: " & idFichero.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("-- Asunto: " & _asunto.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("-- Fecha: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        sb.AppendLine("-- =============================================================================")
        sb.AppendLine()

        ' Overall totals come from the shared core in preview mode, which is separate from the
        ' per-row counts computed below.
        Dim totales As Tuple(Of Integer, Integer) = PreviewFechasEtapaPorAsunto(idFichero, Nothing)
        sb.AppendLine("-- Totales preview FECHA_ETAPA: INSERT=" & totales.Item1.ToString(CultureInfo.InvariantCulture) &
                      ", UPDATE=" & totales.Item2.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine()

        Dim idFicheroSql As String = idFichero.ToString(CultureInfo.InvariantCulture)
        ' The auth id is turned into a quoted SQL literal with embedded quotes doubled; a null id
        ' becomes ''.
        Dim authSql As String = "'" & If(_auth_id, "").Replace("'", "''") & "'"

        Try
            _cnx.AbrirConexion(True)
            For Each fila As FilaDiccionarioFechaEtapa In filas
                If fila Is Nothing Then Continue For
                Dim pkDestino As String = ResolverPkTablaFechaDestino(fila.TablaDestino)
                ' Rows aimed at any table other than the two known fecha tables are left out of
                ' the script without a note.
                If pkDestino.Length = 0 Then Continue For
                Dim campoCsv As String = SanearNombreColumnaMysql(fila.Campo)
                ' One date expression per row is passed to every builder, so counts and statements
                ' parse the CSV text identically.
                Dim exprFecha As String = ExpresionSqlFechaDesdeTexto("o.`" & campoCsv & "`")

                Dim countUpdate As Integer = 0
                Dim countInsert As Integer = 0

                Using cmdPrevUpd As MySqlCommand = CrearComando(ConstruirSqlPreviewUpdateFechaEtapa(fila, tablaCsv, tablaIds, exprFecha), Nothing)
                    cmdPrevUpd.Parameters.AddWithValue("@idFichero", idFichero)
                    Dim resUpd As Object = cmdPrevUpd.ExecuteScalar()
                    If resUpd IsNot Nothing AndAlso resUpd IsNot DBNull.Value Then
                        countUpdate = Convert.ToInt32(resUpd, CultureInfo.InvariantCulture)
                    End If
                End Using

                Using cmdPrevIns As MySqlCommand = CrearComando(ConstruirSqlPreviewInsertFechaEtapa(fila, tablaCsv, tablaIds, pkDestino, exprFecha), Nothing)
                    cmdPrevIns.Parameters.AddWithValue("@idFichero", idFichero)
                    Dim resIns As Object = cmdPrevIns.ExecuteScalar()
                    If resIns IsNot Nothing AndAlso resIns IsNot DBNull.Value Then
                        countInsert = Convert.ToInt32(resIns, CultureInfo.InvariantCulture)
                    End If
                End Using

                sb.AppendLine("-- Campo " & fila.Campo & " → " & fila.TablaDestino & "." & fila.ColClaveEtapa &
                              "=" & fila.IdEtapaDestino.ToString(CultureInfo.InvariantCulture) &
                              " | preview INSERT=" & countInsert.ToString(CultureInfo.InvariantCulture) &
                              ", UPDATE=" & countUpdate.ToString(CultureInfo.InvariantCulture))

                ' A statement is emitted only when its preview count is positive; otherwise a
                ' comment line explains why it is missing.
                If countUpdate > 0 Then
                    ' Parameters become literals so the script runs standalone; e.g. idFichero 42
                    ' turns `= @idFichero` into `= 42`.
                    Dim sqlUpd As String = ConstruirSqlUpdateFechaEtapa(fila, tablaCsv, tablaIds, exprFecha).
                        Replace("@idFichero", idFicheroSql)
                    sb.AppendLine(sqlUpd & ";")
                Else
                    sb.AppendLine("-- (sin UPDATE: fechas ya coinciden o no aplican)")
                End If

                If countInsert > 0 Then
                    Dim sqlIns As String = ConstruirSqlInsertFechaEtapa(fila, tablaCsv, tablaIds, pkDestino, exprFecha).
                        Replace("@idFichero", idFicheroSql).
                        Replace("@auth", authSql)
                    sb.AppendLine(sqlIns & ";")
                Else
                    sb.AppendLine("-- (sin INSERT: filas ya existen o fecha vacía en fichero)")
                End If
                sb.AppendLine()
            Next
        Catch ex As Exception
            sb.AppendLine("-- ERROR generando preview FECHA_ETAPA: " & ex.Message)
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Counts only, with no transaction; the script header reads Item1 as the INSERT count and
    ''' Item2 as the UPDATE count.
    ''' </summary>
    Public Function PreviewFechasEtapaPorAsunto(idFichero As Long, Optional log As Action(Of String) = Nothing) As Tuple(Of Integer, Integer)
        Return EjecutarFechasEtapaPorAsuntoCore(idFichero, Nothing, log, True)
    End Function

    ''' <summary>
    ''' Same core, run for real, optionally inside the caller's transaction.
    ''' </summary>
    Public Function EjecutarFechasEtapaPorAsunto(idFichero As Long, Optional externalTrans As MySqlTransaction = Nothing, Optional log As Action(Of String) = Nothing) As Tuple(Of Integer, Integer)
        Return EjecutarFechasEtapaPorAsuntoCore(idFichero, externalTrans, log, False)
    End Function

End Class
