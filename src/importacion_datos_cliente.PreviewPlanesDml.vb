' Turns per-row import plans into a non-executed preview of INSERT/UPDATE SQL, related counts, and
' a table of per-column temporal conflicts against the current database. Operations come out of
' each plan's Operaciones list, pass a filter (EsOperacionEjecutableDml, or an inline copy in the
' SQL preview), are optionally merged by ClaveConsolidacionOperacionPreview so the last operation
' per key wins, and are then rendered with literal values by ConstruirSqlPreviewOperacion and
' ValorSqlLiteralPreview. Conflict detection takes a reference date from the file name, loads
' stored decisions, and for UPDATEs whose target row was modified after that date emits one row
' per differing column. It shares the connection _cnx, the lock _syncConflictosTemporales and the
' UltimoError field with the rest of the class.
Imports System.Data.SqlClient
Imports MySqlConnector
Imports MySqlConnector.Core
Imports System.IO
Imports System.Globalization
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net.WebRequestMethods
Imports System.Net.Mime.MediaTypeNames
Imports System.Dynamic
Imports DocumentFormat.OpenXml.Presentation
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports JalnoVio.CorreoLista
Imports DocumentFormat.OpenXml.Spreadsheet
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml


Partial Public Class importacion_datos_cliente


    ''' <summary>
    ''' Consolida planes por fila de registros en una lista final de operaciones DML ejecutables.
    ''' Si varias filas generan la misma operación (clave+valores), se conserva la última fila.
    ''' </summary>
    Private Shared Function ConsolidarOperacionesEjecutablesParaDml(planes As List(Of LorneRelPlanFilaImportacion), ByRef totalCrudo As Integer) As List(Of LorneRelOperacionDmlPropuesta)
        ' Reset first so the caller reads 0 when planes is Nothing or nothing passes the filter.
        totalCrudo = 0
        Dim crudo As New List(Of LorneRelOperacionDmlPropuesta)()
        If planes Is Nothing Then Return crudo

        For Each plan As LorneRelPlanFilaImportacion In planes
            If plan Is Nothing OrElse plan.Operaciones Is Nothing Then Continue For
            For Each op As LorneRelOperacionDmlPropuesta In plan.Operaciones
                If Not EsOperacionEjecutableDml(op) Then Continue For
                crudo.Add(op)
            Next
        Next

        ' totalCrudo is the count after filtering but before merging, so callers can compare it
        ' with the size of the returned list.
        totalCrudo = crudo.Count
        If crudo.Count = 0 Then Return crudo

        Dim itemsConsolidados As New List(Of LorneRelOperacionDmlPropuesta)()
        ' Maps each consolidation key to the index its operation occupies in itemsConsolidados.
        ' Ordinal comparison means normalized values that differ only in case produce distinct
        ' keys.
        Dim mapPorClave As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        For Each op As LorneRelOperacionDmlPropuesta In crudo
            Dim clave As String = ClaveConsolidacionOperacionPreview(op)
            ' An empty key (for example an UPDATE with no WHERE keys) is never merged; each such
            ' operation keeps its own slot.
            If clave.Length = 0 Then
                itemsConsolidados.Add(op)
                Continue For
            End If

            If mapPorClave.ContainsKey(clave) Then
                ' The replacement keeps the position of the first occurrence but the content of
                ' the last. Example: A(k1), B(k2), C(k1) gives [C, B].
                itemsConsolidados(mapPorClave(clave)) = op
            Else
                mapPorClave(clave) = itemsConsolidados.Count
                itemsConsolidados.Add(op)
            End If
        Next

        Return itemsConsolidados
    End Function

    ''' <summary>
    ''' Construye un SQL DML de previsualización para analizar la información antes de habilitar la ejecución real.
    ''' No ejecuta SQL contra la base de datos.
    ''' </summary>
    Public Function GenerarSqlPreviewPlanesImportacionDml(planes As List(Of LorneRelPlanFilaImportacion),
                                                             Optional maxOperaciones As Integer = 12000,
                                                             Optional consolidarPorClave As Boolean = True) As String
        ' Header lines are written even when there is nothing to show, so the output always states
        ' the subject, generation time and mode.
        Dim sb As New StringBuilder()
        sb.AppendLine("-- PREVIEW SQL DML (NO EJECUTADO)")
        sb.AppendLine("-- Asunto: " & _asunto.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("-- Fecha: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        sb.AppendLine("-- Modo: " & If(consolidarPorClave, "CONSOLIDADO", "DETALLADO"))
        sb.AppendLine()

        ' With no plans, the result is just the header plus this notice; no connection is
        ' attempted.
        If planes Is Nothing Then
            sb.AppendLine("-- No hay planes para generar SQL.")
            Return sb.ToString()
        End If

        ' A failure to connect is reported inside the SQL text as a comment and generation
        ' continues, so the preview is still produced.
        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            sb.AppendLine("-- No se pudo abrir conexión para inspección de esquema: " & ex.Message)
        End Try

        Dim operacionesCrudo As New List(Of LorneRelOperacionDmlPropuesta)()
        For Each plan As LorneRelPlanFilaImportacion In planes
            If plan Is Nothing OrElse plan.Operaciones Is Nothing Then Continue For
            For Each op As LorneRelOperacionDmlPropuesta In plan.Operaciones
                If op Is Nothing Then Continue For
                ' This inline filter matches EsOperacionEjecutableDml except that it does not drop
                ' INSERTs into the master control table. As a result, totalCrudo here can exceed
                ' the one reported by ConsolidarOperacionesEjecutablesParaDml.
                If Not (op.Tipo = LorneRelTipoOperacionDml.Insert OrElse op.Tipo = LorneRelTipoOperacionDml.Update) Then Continue For
                If String.IsNullOrWhiteSpace(op.TablaDestino) OrElse Not EsIdentificadorSqlSeguro(op.TablaDestino) Then Continue For
                If EsOperacionFechaEtapaExcluidaDelPlanDml(op) Then Continue For
                operacionesCrudo.Add(op)
            Next
        Next

        Dim impresas As Integer = 0
        Dim totalCrudo As Integer = operacionesCrudo.Count
        Dim operacionesParaPreview As List(Of LorneRelOperacionDmlPropuesta)

        ' Same last-wins merge as ConsolidarOperacionesEjecutablesParaDml, repeated here because
        ' this list keeps the master-table inserts.
        If consolidarPorClave Then
            Dim itemsConsolidados As New List(Of LorneRelOperacionDmlPropuesta)()
            Dim mapPorClave As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            For Each op As LorneRelOperacionDmlPropuesta In operacionesCrudo
                Dim clave As String = ClaveConsolidacionOperacionPreview(op)
                If clave.Length = 0 Then
                    itemsConsolidados.Add(op)
                    Continue For
                End If

                If mapPorClave.ContainsKey(clave) Then
                    ' Se queda con la última operación de esa clave para alinear con la fila más reciente del fichero.
                    itemsConsolidados(mapPorClave(clave)) = op
                Else
                    mapPorClave(clave) = itemsConsolidados.Count
                    itemsConsolidados.Add(op)
                End If
            Next
            operacionesParaPreview = itemsConsolidados

            sb.AppendLine("-- Operaciones ejecutables detectadas (crudo): " & totalCrudo.ToString(CultureInfo.InvariantCulture))
            sb.AppendLine("-- Operaciones tras consolidación por clave destino: " & operacionesParaPreview.Count.ToString(CultureInfo.InvariantCulture))
        Else
            ' Detailed mode lists every filtered operation in file order, with no merging.
            operacionesParaPreview = operacionesCrudo
            sb.AppendLine("-- Operaciones ejecutables detectadas (crudo): " & totalCrudo.ToString(CultureInfo.InvariantCulture))
        End If
        sb.AppendLine()

        For Each op As LorneRelOperacionDmlPropuesta In operacionesParaPreview
            ' A maxOperaciones of zero or less disables the limit. With the default 12000 and
            ' 15000 operations, the 12001st iteration writes the truncation notice and returns
            ' without the closing summary line.
            If maxOperaciones > 0 AndAlso impresas >= maxOperaciones Then
                sb.AppendLine("-- ... truncado: se alcanzó el límite de previsualización (" & maxOperaciones.ToString(CultureInfo.InvariantCulture) & ").")
                sb.AppendLine("-- Operaciones totales en este modo: " & operacionesParaPreview.Count.ToString(CultureInfo.InvariantCulture))
                Return sb.ToString()
            End If

            ' impresas counts every listed operation, including those later marked OMITIDA, so the
            ' "N/total" numbering never skips.
            impresas += 1
            sb.AppendLine("-- Operación " & impresas.ToString(CultureInfo.InvariantCulture) & "/" & operacionesParaPreview.Count.ToString(CultureInfo.InvariantCulture) &
                    " | línea_fichero=" & op.NumLineaFichero.ToString(CultureInfo.InvariantCulture) &
                    " | tipo=" & op.Tipo.ToString() &
                    " | tabla=" & op.TablaDestino)

            ' An empty string from the builder means the statement could not be formed (unsafe
            ' name, no columns, or no WHERE keys).
            Dim sqlOp As String = ConstruirSqlPreviewOperacion(op)
            If sqlOp.Length = 0 Then
                sb.AppendLine("-- OMITIDA: operación sin SQL válido de preview.")
            Else
                sb.AppendLine(sqlOp)
            End If
            sb.AppendLine()
        Next

        ' Because every listed operation increments impresas, this branch is reached only when the
        ' list to preview is empty.
        If impresas = 0 Then
            sb.AppendLine("-- No hay operaciones INSERT/UPDATE para ejecutar.")
        Else
            sb.AppendLine("-- Fin preview SQL. Operaciones incluidas: " & impresas.ToString(CultureInfo.InvariantCulture))
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Genera SQL de previsualización con valores ya literalizados para inspección manual.
    ''' </summary>
    Private Function ConstruirSqlPreviewOperacion(op As LorneRelOperacionDmlPropuesta) As String
        If op Is Nothing Then Return ""

        ' The table name is trimmed and re-validated here, so the builder also rejects unsafe
        ' names when called on its own.
        Dim tabla As String = If(op.TablaDestino, "").Trim()
        If tabla.Length = 0 OrElse Not EsIdentificadorSqlSeguro(tabla) Then Return ""

        Select Case op.Tipo
            Case LorneRelTipoOperacionDml.Insert
                ' Insert alineado con la ejecución real:
                ' sin columnas auto_increment/generated_* y con columnas de auditoría obligatorias.
                CompletarColumnasAuditoriaObligatoriasInsertDml(op, Nothing)
                ' A single ordered list drives both the column list and the VALUES list, so each
                ' value lands in the position of its column. Every listed name is expected to be a
                ' key of ColumnasValores, because it is read by indexer below.
                Dim columnasPreview As List(Of String) = ListaColumnasInsertEjecutables(op, Nothing)
                If columnasPreview.Count = 0 Then Return ""

                Dim sbIns As New StringBuilder()
                sbIns.Append("INSERT INTO `").Append(tabla).Append("` (")
                For i As Integer = 0 To columnasPreview.Count - 1
                    If i > 0 Then sbIns.Append(", ")
                    sbIns.Append("`").Append(columnasPreview(i)).Append("`")
                Next
                sbIns.Append(") VALUES (")
                For i As Integer = 0 To columnasPreview.Count - 1
                    If i > 0 Then sbIns.Append(", ")
                    sbIns.Append(ValorSqlLiteralPreview(op.ColumnasValores(columnasPreview(i))))
                Next
                sbIns.Append(");")
                Return sbIns.ToString()

            Case LorneRelTipoOperacionDml.Update
                ' Update alineado con la ejecución real:
                ' solo columnas/valores ejecutables y sin columnas generated_* en SET/WHERE.
                Dim columnasUpdEjecutables As List(Of String) = ListaColumnasValoresValidasOrdenadas(op, True)
                If columnasUpdEjecutables.Count = 0 Then Return ""
                ' No SQL is produced for an UPDATE without WHERE keys, so the preview never shows
                ' an unfiltered UPDATE.
                If op.ClavesWhere Is Nothing OrElse op.ClavesWhere.Count = 0 Then Return ""

                Dim clavesWherePreview As New List(Of String)(op.ClavesWhere.Keys)
                ' Sorting case-insensitively makes the WHERE clause order deterministic regardless
                ' of dictionary order, and it matches the ordering used by
                ' ClaveConsolidacionOperacionPreview.
                clavesWherePreview.Sort(StringComparer.OrdinalIgnoreCase)

                Dim sbUpd As New StringBuilder()
                sbUpd.Append("UPDATE `").Append(tabla).Append("` SET ")
                For i As Integer = 0 To columnasUpdEjecutables.Count - 1
                    If i > 0 Then sbUpd.Append(", ")
                    sbUpd.Append("`").Append(columnasUpdEjecutables(i)).Append("` = ").Append(ValorSqlLiteralPreview(op.ColumnasValores(columnasUpdEjecutables(i))))
                Next
                sbUpd.Append(" WHERE ")
                For i As Integer = 0 To clavesWherePreview.Count - 1
                    If i > 0 Then sbUpd.Append(" AND ")
                    Dim c = clavesWherePreview(i)
                    ' A single unsafe key name discards the whole statement, including the SET
                    ' part already built.
                    If Not EsIdentificadorSqlSeguro(c) Then Return ""
                    ' <=> is MySQL's null-safe equality, so a key whose value is Nothing renders
                    ' as `col` <=> NULL and matches NULL rows instead of matching nothing.
                    sbUpd.Append("`").Append(c).Append("` <=> ").Append(ValorSqlLiteralPreview(op.ClavesWhere(c)))
                Next
                ' When the table has an f_eliminar column, rows whose f_eliminar is set are
                ' excluded from the UPDATE target.
                If TablaTieneFeliminar(tabla, Nothing) Then
                    sbUpd.Append(" AND `f_eliminar` IS NULL")
                End If
                sbUpd.Append(";")
                Return sbUpd.ToString()

            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Renders a .NET value as MySQL literal text for display only. Type checks run in order, and
    ''' anything unmatched falls through to quoted text.
    ''' </summary>
    Private Shared Function ValorSqlLiteralPreview(valor As Object) As String
        If valor Is Nothing OrElse TypeOf valor Is DBNull Then Return "NULL"

        If TypeOf valor Is Boolean Then
            ' Booleans print as 1/0 rather than True/False.
            Return If(CBool(valor), "1", "0")
        End If

        If TypeOf valor Is Byte OrElse TypeOf valor Is Short OrElse TypeOf valor Is Integer OrElse TypeOf valor Is Long Then
            ' All integral types are widened to Int64 before formatting. For example, a Short 7
            ' prints as 7, with no culture-specific grouping.
            Return Convert.ToInt64(valor, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End If

        If TypeOf valor Is Decimal OrElse TypeOf valor Is Double OrElse TypeOf valor Is Single Then
            ' Floating values pass through Decimal, so a Double 1.5 prints as 1.5 with a dot
            ' decimal separator in any culture.
            Return Convert.ToDecimal(valor, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
        End If

        If TypeOf valor Is DateTime Then
            Dim f As DateTime = CType(valor, DateTime)
            ' Only second precision is kept; milliseconds in the value are dropped from the
            ' literal.
            Return "'" & f.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End If

        ' Strings and any other type use invariant formatting. For example, O'Brien becomes
        ' 'O''Brien' and a\b becomes 'a\\b'.
        Dim txt As String = Convert.ToString(valor, CultureInfo.InvariantCulture)
        If txt Is Nothing Then Return "NULL"
        ' Backslashes and single quotes are doubled. Other values go through Convert.ToString with
        ' the invariant culture.
        Return "'" & txt.Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' The filter of the real run (ConsolidarOperacionesEjecutablesParaDml), also used by
    ''' ObtenerConteosOperacionesPreview: an INSERT or UPDATE on a safe table name, not a date-stage
    ''' operation and not an insert into the master control table. The SQL preview and
    ''' ContarOperacionesEnPlanes keep those master-table inserts.
    ''' </summary>
    Private Shared Function EsOperacionEjecutableDml(op As LorneRelOperacionDmlPropuesta) As Boolean
        If op Is Nothing Then Return False
        If op.Tipo <> LorneRelTipoOperacionDml.Insert AndAlso op.Tipo <> LorneRelTipoOperacionDml.Update Then Return False
        If String.IsNullOrWhiteSpace(op.TablaDestino) OrElse Not EsIdentificadorSqlSeguro(op.TablaDestino) Then Return False
        If EsOperacionFechaEtapaExcluidaDelPlanDml(op) Then Return False
        ' Only INSERTs into the master control table are excluded; an UPDATE on that table still
        ' counts as executable.
        Return Not (op.Tipo = LorneRelTipoOperacionDml.Insert AndAlso EsTablaMaestroControlIdsImportacion(op.TablaDestino))
    End Function

    ''' <summary>
    ''' PR_31:
    ''' En modo PRESERVAR/FECHA_ETAPA, el DML sobre tabla etapas de fecha se genera y ejecuta
    ''' dentro de Preservar_desglose(...). El plan DML general debe excluir esas filas para no
    ''' tocar etapas desde el generador genérico multi-tabla.
    ''' </summary>
    Private Shared Function EsOperacionFechaEtapaExcluidaDelPlanDml(op As LorneRelOperacionDmlPropuesta) As Boolean
        If op Is Nothing Then Return False
        ' A null target table is compared as empty, and the match ignores case.
        If Not String.Equals(If(op.TablaDestino, ""),
                         TablaDestinoTramosFechas,
                         StringComparison.OrdinalIgnoreCase) Then Return False
        ' Both conditions must hold: the target is the date-stage table and the trimmed comment
        ' starts with ModoDmlFechaEtapa. Any other operation on that table stays in the plan.
        Dim comentario As String = If(op.Comentario, "").Trim()
        Return comentario.StartsWith(ModoDmlFechaEtapa, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Clave canónica para consolidar operaciones equivalentes en preview.
    ''' </summary>
    Private Shared Function ClaveConsolidacionOperacionPreview(op As LorneRelOperacionDmlPropuesta) As String
        If op Is Nothing Then Return ""

        ' The table name is lowercased, so operations on "Clientes" and "clientes" can share a
        ' key.
        Dim tabla As String = If(op.TablaDestino, "").Trim().ToLowerInvariant()
        If tabla.Length = 0 Then Return ""

        Select Case op.Tipo
            Case LorneRelTipoOperacionDml.Update
                ' The UPDATE key uses only the table and the WHERE keys with their values, never
                ' the SET values. Two updates to the same row with different values therefore
                ' merge, and the later one wins. Example: U|clientes|id=5.
                If op.ClavesWhere Is Nothing OrElse op.ClavesWhere.Count = 0 Then Return ""
                Dim clavesWhere As New List(Of String)(op.ClavesWhere.Keys)
                clavesWhere.Sort(StringComparer.OrdinalIgnoreCase)
                Dim skU As New StringBuilder()
                skU.Append("U|").Append(tabla)
                For Each k As String In clavesWhere
                    Dim kn = If(k, "").Trim()
                    ' Blank key names add nothing to the key, so a WHERE made only of blank names
                    ' collapses to just "U|table".
                    If kn.Length = 0 Then
                        Continue For
                    End If
                    ' Names are lowercased and values go through NormalizarValorImportacion, so
                    ' values that normalize the same produce the same key.
                    skU.Append("|").Append(kn.ToLowerInvariant()).Append("=").Append(NormalizarValorImportacion(op.ClavesWhere(k)))
                Next
                Return skU.ToString()

            Case LorneRelTipoOperacionDml.Insert
                ' The INSERT key covers every column and value, so only inserts that are identical
                ' after normalization merge. The U/I prefix keeps an insert and an update on the
                ' same table from colliding.
                If op.ColumnasValores Is Nothing OrElse op.ColumnasValores.Count = 0 Then Return ""
                Dim columnas As New List(Of String)(op.ColumnasValores.Keys)
                columnas.Sort(StringComparer.OrdinalIgnoreCase)
                Dim skI As New StringBuilder()
                skI.Append("I|").Append(tabla)
                For Each c As String In columnas
                    Dim cn = If(c, "").Trim()
                    If cn.Length = 0 Then
                        Continue For
                    End If
                    skI.Append("|").Append(cn.ToLowerInvariant()).Append("=").Append(NormalizarValorImportacion(op.ColumnasValores(c)))
                Next
                Return skI.ToString()

            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' With incluirSoloEjecutables False, every non-null operation counts. With True, only the type
    ''' is checked (not table safety, date-stage exclusion or master-table exclusion), so this can
    ''' exceed the filtered totals.
    ''' </summary>
    Private Shared Function ContarOperacionesEnPlanes(planes As List(Of LorneRelPlanFilaImportacion), incluirSoloEjecutables As Boolean) As Integer
        If planes Is Nothing Then Return 0

        Dim total As Integer = 0
        For Each plan As LorneRelPlanFilaImportacion In planes
            If plan Is Nothing OrElse plan.Operaciones Is Nothing Then Continue For
            For Each op As LorneRelOperacionDmlPropuesta In plan.Operaciones
                If op Is Nothing Then Continue For
                If incluirSoloEjecutables AndAlso Not (op.Tipo = LorneRelTipoOperacionDml.Insert OrElse op.Tipo = LorneRelTipoOperacionDml.Update) Then
                    Continue For
                End If
                total += 1
            Next
        Next
        Return total
    End Function

    ''' <summary>
    ''' Devuelve el total ejecutable (INSERT/UPDATE) y el total de operaciones
    ''' consolidadas por clave final de ejecución.
    ''' </summary>
    Public Function ObtenerConteosOperacionesPreview(planes As List(Of LorneRelPlanFilaImportacion)) As Tuple(Of Integer, Integer)
        ' Item1 is the executable total and Item2 the consolidated total. Both are zero for
        ' Nothing.
        If planes Is Nothing Then Return System.Tuple.Create(0, 0)

        Dim totalEjecutable As Integer = 0
        Dim totalConsolidado As Integer = 0
        ' Used only as a set of keys already seen; the stored value is never read.
        Dim claves As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        For Each plan As LorneRelPlanFilaImportacion In planes
            If plan Is Nothing OrElse plan.Operaciones Is Nothing Then Continue For
            For Each op As LorneRelOperacionDmlPropuesta In plan.Operaciones
                ' Filtered with the same criteria as the consolidation.
                If Not EsOperacionEjecutableDml(op) Then Continue For

                totalEjecutable += 1
                Dim clave = ClaveConsolidacionOperacionPreview(op)
                ' Empty keys count once per operation, just as the consolidation keeps each of
                ' them separately. Together with the shared filter and key, Item2 equals the list
                ' size returned by ConsolidarOperacionesEjecutablesParaDml.
                If clave.Length = 0 Then
                    totalConsolidado += 1
                ElseIf Not claves.ContainsKey(clave) Then
                    claves(clave) = 1
                    totalConsolidado += 1
                End If
            Next
        Next

        Return System.Tuple.Create(totalEjecutable, totalConsolidado)
    End Function
    ''' <summary>
    ''' Devuelve el resumen de modificaciones previstas tras consolidar el preview
    ''' con el mismo criterio de ejecución real (Opción B por clave destino).
    ''' Item1 = total consolidado, Item2 = inserciones, Item3 = modificaciones.
    ''' </summary>
    Public Function ObtenerResumenModificacionesPreview(planes As List(Of LorneRelPlanFilaImportacion)) As Tuple(Of Integer, Integer, Integer)
        If planes Is Nothing Then Return System.Tuple.Create(0, 0, 0)

        ' totalCrudo is required by the signature but not used in the summary.
        Dim totalCrudo As Integer = 0
        Dim operacionesConsolidadas As List(Of LorneRelOperacionDmlPropuesta) =
        ConsolidarOperacionesEjecutablesParaDml(planes, totalCrudo)

        Dim totalInsert As Integer = 0
        Dim totalUpdate As Integer = 0
        For Each op As LorneRelOperacionDmlPropuesta In operacionesConsolidadas
            ' The consolidated list holds only INSERT or UPDATE operations that passed
            ' EsOperacionEjecutableDml, so Item1 equals Item2 plus Item3.
            If op Is Nothing Then Continue For
            If op.Tipo = LorneRelTipoOperacionDml.Insert Then
                totalInsert += 1
            ElseIf op.Tipo = LorneRelTipoOperacionDml.Update Then
                totalUpdate += 1
            End If
        Next

        Return System.Tuple.Create(operacionesConsolidadas.Count, totalInsert, totalUpdate)
    End Function


    ''' <summary>
    ''' Finds the first ISO yyyy-MM-dd substring; failing that, the first eight-digit run, tried as
    ''' ddMMyyyy before yyyyMMdd. Returns Nothing for an empty name or no valid date.
    ''' </summary>
    Public Function ExtraerFechaDesdeNombreFichero(nombreFichero As String) As Date?
        Dim nombre As String = (If(nombreFichero, "")).Trim()
        If nombre.Length = 0 Then Return Nothing

        ' Only the first ISO-looking match is tried. If that one is not a real date, later ISO
        ' matches are ignored and the compact form is tried next.
        Dim mIso = Regex.Match(nombre, "(?<f>\d{4}-\d{2}-\d{2})")
        Dim fechaIso As Date
        If mIso.Success AndAlso Date.TryParseExact(mIso.Groups("f").Value,
                                                   "yyyy-MM-dd",
                                                   CultureInfo.InvariantCulture,
                                                   DateTimeStyles.None,
                                                   fechaIso) Then
            Return fechaIso.Date
        End If

        ' \d{8} also matches the first eight digits of a longer digit run, such as the leading
        ' part of a 14-digit timestamp.
        Dim mCompacta = Regex.Match(nombre, "(?<f>\d{8})")
        If mCompacta.Success Then
            Dim fechaDigits As Date
            ' A run that is valid in both layouts is always read day-first, because this attempt
            ' returns before yyyyMMdd is tried.
            If Date.TryParseExact(mCompacta.Groups("f").Value,
                                  "ddMMyyyy",
                                  CultureInfo.InvariantCulture,
                                  DateTimeStyles.None,
                                  fechaDigits) Then
                Return fechaDigits.Date
            End If

            If Date.TryParseExact(mCompacta.Groups("f").Value,
                                  "yyyyMMdd",
                                  CultureInfo.InvariantCulture,
                                  DateTimeStyles.None,
                                  fechaDigits) Then
                Return fechaDigits.Date
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Detecta conflictos por columna (temporal) entre el valor del fichero y el valor actual en BD.
    ''' Un conflicto temporal ocurre cuando fecha_ultima_modificacion(bbdd) > fecha_del_fichero(nombre).
    ''' El resultado incluye decisiones previas desde lorneRel_conflictos_temporales.
    ''' </summary>
    Public Function DetectarConflictosTemporalesPorCampo(idFichero As Long,
                                                         planes As List(Of LorneRelPlanFilaImportacion)) As DataTable
        ' The schema is fixed before any check, so callers get the same columns on early returns
        ' and after errors.
        Dim tabla As New DataTable("lorneRel_conflictos_temporales")
        tabla.Columns.Add(ColDesgloseIdFichero, GetType(Long))
        tabla.Columns.Add(ColValoresIdDesgloseCsv, GetType(Long))
        tabla.Columns.Add(ColDesgloseNumLinea, GetType(Integer))
        tabla.Columns.Add("tabla_destino", GetType(String))
        tabla.Columns.Add("columna_destino", GetType(String))
        tabla.Columns.Add("valor_fichero", GetType(String))
        tabla.Columns.Add("valor_bbdd", GetType(String))
        tabla.Columns.Add("fecha_fichero", GetType(Date))
        tabla.Columns.Add("fecha_mod_bbdd", GetType(Date))
        tabla.Columns.Add("usar_valor_fichero", GetType(Boolean))
        tabla.Columns.Add("auth_decisor", GetType(String))
        tabla.Columns.Add("f_decision", GetType(Date))

        ' Invalid input returns the empty table without touching the database or resetting
        ' UltimoError.
        If idFichero <= 0 OrElse planes Is Nothing OrElse planes.Count = 0 Then
            Return tabla
        End If

        ' Cleared here so that after the call UltimoError reflects only this run.
        UltimoError = ""
        ' The lock serializes conflict detection, which uses the shared connection and the
        ' conflicts table.
        SyncLock _syncConflictosTemporales
            Try
                _cnx.AbrirConexion(True)
                EnsureTablaConflictosTemporales(Nothing)

                Dim nombreFichero As String = ObtenerNombreFicheroPorId(idFichero, Nothing)
                Dim fechaFichero As Date? = ExtraerFechaDesdeNombreFichero(nombreFichero)
                ' Without a date parsed from the file name there is no reference point, so no
                ' conflicts are reported.
                If Not fechaFichero.HasValue Then
                    Return tabla
                End If

                ' Decisions are looked up by BuildDecisionKey, built from file id, breakdown id,
                ' table and column.
                Dim decisiones As Dictionary(Of String, DecisionConflictoTemporal) = CargarDecisionesConflicto(idFichero, Nothing)

                For Each plan As LorneRelPlanFilaImportacion In planes
                    If plan Is Nothing OrElse plan.Operaciones Is Nothing Then Continue For

                    For Each op As LorneRelOperacionDmlPropuesta In plan.Operaciones
                        ' Only UPDATEs can conflict, since they alone target an existing row;
                        ' INSERTs are skipped.
                        If op Is Nothing OrElse op.Tipo <> LorneRelTipoOperacionDml.Update Then Continue For
                        If String.IsNullOrWhiteSpace(op.TablaDestino) OrElse Not EsIdentificadorSqlSeguro(op.TablaDestino) Then Continue For
                        If op.ClavesWhere Is Nothing OrElse op.ClavesWhere.Count = 0 Then Continue For
                        If op.ColumnasValores Is Nothing OrElse op.ColumnasValores.Count = 0 Then Continue For

                        ' Tables with no modification-date column cannot be compared and are
                        ' skipped.
                        Dim colModif As String = ObtenerColumnaFechaModificacion(op.TablaDestino, Nothing)
                        If String.IsNullOrWhiteSpace(colModif) Then Continue For

                        ' Reads the current target row so its modification date and column values
                        ' can be compared.
                        Dim filaDestino As Dictionary(Of String, Object) = LeerFilaDestinoParaConflicto(op, colModif, Nothing, False, Nothing)
                        If filaDestino Is Nothing OrElse filaDestino.Count = 0 Then Continue For

                        Dim fechaModBBDD As Date
                        If Not TryConvertToDateTime(filaDestino(colModif), fechaModBBDD) Then Continue For

                        ' Solo hay conflicto "temporal" si en BBDD hay una versión más reciente que el fichero.
                        If fechaModBBDD <= fechaFichero.Value Then Continue For

                        For Each kv As KeyValuePair(Of String, Object) In op.ColumnasValores
                            Dim col As String = (If(kv.Key, "")).Trim()
                            If col.Length = 0 Then Continue For
                            ' The table's key column and the reference filter column are never
                            ' reported as conflicts.
                            If String.Equals(col, op.ColumnaClaveTabla, StringComparison.OrdinalIgnoreCase) Then Continue For
                            If String.Equals(col, op.ColumnaFiltroReferenciaEnDestino, StringComparison.OrdinalIgnoreCase) Then Continue For
                            If Not filaDestino.ContainsKey(col) Then Continue For

                            Dim valorFichero As String = NormalizarValorImportacion(kv.Value)
                            Dim valorBBDD As String = ""
                            If filaDestino.ContainsKey(col) Then
                                valorBBDD = NormalizarValorImportacion(filaDestino(col))
                            End If

                            ' Un conflicto por campo requiere divergencia real de valores.
                            If String.Equals(valorFichero, valorBBDD, StringComparison.Ordinal) Then Continue For

                            Dim decisionKey As String = BuildDecisionKey(idFichero, op.IdDesglose, op.TablaDestino, col)
                            ' Without a stored decision the default is to use the file value, with
                            ' an empty decisor and no decision date.
                            Dim usarValorFichero As Boolean = True
                            Dim decisor As String = ""
                            Dim fechaDecision As Date? = Nothing
                            If decisiones.ContainsKey(decisionKey) Then
                                Dim d = decisiones(decisionKey)
                                usarValorFichero = d.UsarValorFichero
                                decisor = d.AuthDecisor
                                fechaDecision = d.FechaDecision
                            End If

                            Dim row As DataRow = tabla.NewRow()
                            row(ColDesgloseIdFichero) = idFichero
                            row(ColValoresIdDesgloseCsv) = op.IdDesglose
                            row(ColDesgloseNumLinea) = op.NumLineaFichero
                            row("tabla_destino") = op.TablaDestino
                            row("columna_destino") = col
                            row("valor_fichero") = valorFichero
                            row("valor_bbdd") = valorBBDD
                            row("fecha_fichero") = fechaFichero.Value
                            row("fecha_mod_bbdd") = fechaModBBDD
                            row("usar_valor_fichero") = usarValorFichero
                            row("auth_decisor") = decisor
                            ' f_decision stays DBNull when no decision was stored.
                            If fechaDecision.HasValue Then
                                row("f_decision") = fechaDecision.Value
                            End If
                            tabla.Rows.Add(row)
                        Next
                    Next
                Next
            Catch ex As Exception
                ' Any exception is recorded in UltimoError, and rows already added before the
                ' failure are still returned.
                UltimoError = "Conflictos temporales: " & ex.Message
            End Try
        End SyncLock

        Return tabla
    End Function
End Class
