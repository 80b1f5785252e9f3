' Generates MySQL statements that match values from an imported CSV staging table against master
' tables and write the matched master ids into an ids table, inserting missing master rows where
' allowed. The comparison builders produce ON/WHERE expressions, and the resolvers check the
' schema to decide which columns those expressions and the generated scripts may use.
' GenerarSqlSecundarioModoCatalogoSinAuxiliar and AppendSqlInsertSecundarioControlIds build the
' scripts from these pieces. The current subject id `_asunto` is embedded as a literal, and
' `_idGrupoTuAsuntoCache` holds the group id once it has been found.
Imports System.Net.Mail
Imports ICSharpCode.SharpZipLib.Zip
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.xml
Imports NPOI.HPSF
Imports NPOI.SS.Formula.Eval
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports System.Globalization
Imports MySqlConnector
Imports System.Text

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Only the table name "empleados" (trimmed, any case) counts as read-only; a null or blank
    ''' name gives False. The catalog-mode generator uses this to replace its insert step with a
    ''' comment.
    ''' </summary>
    Private Shared Function EsTablaSoloLecturaControlIds(tablaOrigen As String) As Boolean
        Dim tabla As String = If(tablaOrigen, "").Trim()
        If tabla.Length = 0 Then
            Return False
        ElseIf String.Equals(tabla, "empleados", StringComparison.OrdinalIgnoreCase) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Builds a boolean SQL expression that compares a master column, under alias `aliasMaestro`,
    ''' with a CSV value expression. It returns "1=0" when the row, alias or CSV expression is
    ''' missing, so any join or update built from it matches nothing instead of producing broken
    ''' SQL.
    ''' </summary>
    Private Function ConstruirComparacionLecturaDiccionario(f As FilaDiccionarioImport, aliasMaestro As String, exprValorCsv As String, esquemaDb As String, trans As MySqlTransaction) As String
        Dim aliasM As String = If(aliasMaestro, "").Trim()
        Dim exprCsv As String = If(exprValorCsv, "").Trim()
        If f Is Nothing OrElse aliasM.Length = 0 OrElse exprCsv.Length = 0 Then
            Return "1=0"
        End If

        Dim exprLectura As String = aliasM & ".`" & f.ColOrLectura & "`"
        Dim tablaOrigen As String = If(f.TablaOrigen, "").Trim()
        ' Welder rows are employee-table rows whose field, id column or read column name mentions
        ' welder, cod_empleado or cod_soldador. All other rows go straight to the generic
        ' comparison.
        Dim esSoldador As Boolean = String.Equals(tablaOrigen, "empleados", StringComparison.OrdinalIgnoreCase) AndAlso
            (If(f.Campo, "").IndexOf("welder", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
             If(f.ColOrId, "").IndexOf("cod_empleado", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
             If(f.ColOrLectura, "").IndexOf("cod_soldador", StringComparison.OrdinalIgnoreCase) >= 0)

        If Not esSoldador Then
            Return ExpresionSqlComparacionDiccionario(f, aliasM, exprLectura, exprCsv)
        End If

        ' Candidates are tried in this order. For example, with ColOrLectura "cod_soldador", the
        ' repeated "cod_soldador" is dropped. If only cod_soldador and cod_empleado exist, the
        ' result is "(cmp on cod_soldador OR cmp on cod_empleado)".
        Dim candidatas As New List(Of String) From {
            If(f.ColOrLectura, "").Trim(),
            "cod_soldador_Portugal",
            "cod_soldador",
            "cod_empleado"
        }
        Dim vistas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim comparaciones As New List(Of String)()
        For Each cand As String In candidatas
            Dim col As String = If(cand, "").Trim()
            ' vistas.Add runs before the existence check, so each name is checked against the
            ' schema at most once, even if it does not exist.
            If col.Length <> 0 AndAlso EsIdentificadorSqlSeguro(col) AndAlso vistas.Add(col) AndAlso ExisteColumnaEnTabla(esquemaDb, tablaOrigen, col, trans) Then
                comparaciones.Add(ExpresionSqlComparacionFlexible(aliasM & ".`" & col & "`", exprCsv))
            End If
        Next

        ' If none of the welder columns exists, the generic comparison on the configured read
        ' column is used instead.
        If comparaciones.Count = 0 Then
            Return ExpresionSqlComparacionDiccionario(f, aliasM, exprLectura, exprCsv)
        End If
        Return "(" & String.Join(" OR ", comparaciones) & ")"
    End Function

    ''' <summary>
    ''' Builds the comparison in up to three layers: a flexible match on the read column, optionally
    ''' ORed with a numeric match, then optionally ORed with a match on the id column. The shared
    ''' flag from LorneRelConversionValores is passed to both flexible comparisons.
    ''' </summary>
    Private Shared Function ExpresionSqlComparacionDiccionario(f As FilaDiccionarioImport, aliasMaestro As String, exprLecturaMaestro As String, exprValorCsv As String) As String
        Dim esCodUnion As Boolean = LorneRelConversionValores.EsCampoCodUnionOWeldNo(If(f?.Campo, ""), If(f?.ColOrLectura, ""), If(f?.ColOrId, ""))
        Dim cmp As String = ExpresionSqlComparacionFlexible(exprLecturaMaestro, exprValorCsv, esCodUnion)
        If DebeAplicarComparacionNumericaFlexible(f) Then
            cmp = "(" & cmp & " OR " & ExpresionSqlComparacionNumericaFlexible(exprLecturaMaestro, exprValorCsv) & ")"
        End If
        ' The id-column fallback is added only when the row asks for it, the alias is non-blank
        ' and ColOrId is a non-empty identifier that passes EsIdentificadorSqlSeguro. Otherwise
        ' the read-column comparison is returned unchanged.
        If Not DebeAplicarFallbackComparacionPorId(f) Then
            Return cmp
        End If

        Dim aliasM As String = If(aliasMaestro, "").Trim()
        If aliasM.Length = 0 Then
            Return cmp
        End If

        Dim colId As String = If(f.ColOrId, "").Trim()
        If colId.Length = 0 OrElse Not EsIdentificadorSqlSeguro(colId) Then
            Return cmp
        End If

        ' The final shape is, for example, "((cmpLectura OR cmpNumerico) OR m.`id_x` = csv)", so
        ' the master row matches on either its read value or its id.
        Dim cmpId As String = ExpresionSqlComparacionFlexible(aliasM & ".`" & colId & "`", exprValorCsv, esCodUnion)
        Return "(" & cmp & " OR " & cmpId & ")"
    End Function

    ''' <summary>
    ''' Finds the column or columns in the ids table that hold an auxiliary value. Candidates are
    ''' the preferred name, then the original, then the aliases listed for the original, with
    ''' case-insensitive duplicates dropped. Only candidates present in tablaIds are kept. Both
    ''' outputs are cleared first, so a False result leaves them empty.
    ''' </summary>
    Private Function ResolverExpresionAuxTablaIds(esquema As String, tablaIds As String, auxOriginal As String, auxPreferido As String, aliasPorOriginal As Dictionary(Of String, List(Of String)), aliasTablaIds As String, trans As MySqlTransaction, ByRef exprValor As String, ByRef exprNoNulo As String) As Boolean
        exprValor = ""
        exprNoNulo = ""

        Dim candidatas As New List(Of String)()
        Dim vistas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Dim preferido As String = If(auxPreferido, "").Trim()
        If preferido.Length > 0 AndAlso vistas.Add(preferido) Then
            candidatas.Add(preferido)
        End If

        Dim original As String = If(auxOriginal, "").Trim()
        If original.Length > 0 Then
            If vistas.Add(original) Then
                candidatas.Add(original)
            End If
            Dim aliasLista As List(Of String) = Nothing
            ' The alias list is looked up by the trimmed original name, using whatever key
            ' comparer the caller's dictionary was built with.
            If aliasPorOriginal IsNot Nothing AndAlso aliasPorOriginal.TryGetValue(original, aliasLista) AndAlso aliasLista IsNot Nothing Then
                For Each aliasCol As String In aliasLista
                    Dim colAlias As String = If(aliasCol, "").Trim()
                    If colAlias.Length <> 0 AndAlso vistas.Add(colAlias) Then
                        candidatas.Add(colAlias)
                    End If
                Next
            End If
        End If

        Dim existentes As New List(Of String)()
        For Each col As String In candidatas
            If EsIdentificadorSqlSeguro(col) AndAlso ExisteColumnaEnTabla(esquema, tablaIds, col, trans) Then
                existentes.Add(col)
            End If
        Next

        ' One existing column is used directly. With several, for example id_a and id_b under
        ' alias d, the value is "COALESCE(d.`id_a`, d.`id_b`)" and the non-null check is
        ' "(d.`id_a` IS NOT NULL OR d.`id_b` IS NOT NULL)". The first non-null column in candidate
        ' order wins.
        If existentes.Count = 0 Then
            Return False
        ElseIf existentes.Count = 1 Then
            exprValor = aliasTablaIds & ".`" & existentes(0) & "`"
            exprNoNulo = aliasTablaIds & ".`" & existentes(0) & "` IS NOT NULL"
            Return True
        Else
            exprValor = "COALESCE(" & String.Join(", ", existentes.Select(Function(nombreCol) aliasTablaIds & ".`" & nombreCol & "`")) & ")"
            exprNoNulo = "(" & String.Join(" OR ", existentes.Select(Function(nombreCol) aliasTablaIds & ".`" & nombreCol & "` IS NOT NULL")) & ")"
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns the group id of the current subject, cached per instance. Only a found value
    ''' short-circuits later calls. A Nothing result leaves the cache empty, so each later call runs
    ''' the schema checks and the query again.
    ''' </summary>
    Private Function ObtenerIdGrupoTuAsunto(Optional trans As MySqlTransaction = Nothing) As Integer?
        If _idGrupoTuAsuntoCache.HasValue Then
            Return _idGrupoTuAsuntoCache
        End If

        Dim esquema As String = EsquemaActual()
        If String.IsNullOrWhiteSpace(esquema) Then
            _idGrupoTuAsuntoCache = Nothing
            Return Nothing
        End If
        ' Requires the contract table and both the subject column and the id_grupo_tu column. If
        ' any is missing, the result is Nothing without querying.
        If Not ExisteTabla(esquema, "DodoM_contrato_cliente", trans) Then
            _idGrupoTuAsuntoCache = Nothing
            Return Nothing
        End If
        If Not ExisteColumnaEnTabla(esquema, "DodoM_contrato_cliente", ColIdAsunto, trans) OrElse Not ExisteColumnaEnTabla(esquema, "DodoM_contrato_cliente", "id_grupo_tu", trans) Then
            _idGrupoTuAsuntoCache = Nothing
            Return Nothing
        End If

        Dim tieneEliminar As Boolean = ExisteColumnaEnTabla(esquema, "DodoM_contrato_cliente", "f_eliminar", trans)
        Dim tieneIdContrato As Boolean = ExisteColumnaEnTabla(esquema, "DodoM_contrato_cliente", "id_contrato_cliente", trans)

        Dim sql As New StringBuilder()
        ' Uses the current `_asunto` as parameter @a. Rows with f_eliminar set are skipped when
        ' that column exists. The newest contract by id_contrato_cliente wins, or the highest
        ' id_grupo_tu when there is no contract id column, and LIMIT 1 keeps a single value.
        sql.Append("SELECT `id_grupo_tu` FROM `DodoM_contrato_cliente` WHERE `id_asunto`=@a")
        If tieneEliminar Then
            sql.Append(" AND `f_eliminar` IS NULL")
        End If
        If tieneIdContrato Then
            sql.Append(" ORDER BY `id_contrato_cliente` DESC")
        Else
            sql.Append(" ORDER BY `id_grupo_tu` DESC")
        End If
        sql.Append(" LIMIT 1")

        Try
            Using cmd As MySqlCommand = CrearComando(sql.ToString(), trans)
                cmd.Parameters.AddWithValue("@a", _asunto)
                Dim valor As Object = cmd.ExecuteScalar()
                If valor Is Nothing OrElse valor Is DBNull.Value Then
                    _idGrupoTuAsuntoCache = Nothing
                Else
                    Dim idGrupo As Integer
                    ' The value is parsed as an invariant-culture integer. Something like "12.5"
                    ' fails TryParse and yields Nothing rather than a rounded id.
                    If Integer.TryParse(Convert.ToString(valor, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, idGrupo) Then
                        _idGrupoTuAsuntoCache = idGrupo
                    Else
                        _idGrupoTuAsuntoCache = Nothing
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Any database or conversion error is swallowed, and the caller sees Nothing, the same
            ' as "no group found".
            _idGrupoTuAsuntoCache = Nothing
        End Try

        Return _idGrupoTuAsuntoCache
    End Function

    ''' <summary>
    ''' Chooses the auxiliary column that links a master row to its parent and returns SQL
    ''' expressions for its value under ids-table aliases d and d0. Candidates come from
    ''' ColOrIdAuxCandidatos, then ColOrIdAux, trimmed and deduplicated, and the first one that
    ''' resolves wins.
    ''' </summary>
    Private Function ResolverAuxiliarOperativoFila(f As FilaDiccionarioImport, esquema As String, tablaIds As String, aliasPorOriginal As Dictionary(Of String, List(Of String)), trans As MySqlTransaction, ByRef auxOrigen As String, ByRef exprD As String, ByRef exprDNoNulo As String, ByRef exprD0 As String, ByRef exprD0NoNulo As String) As Boolean
        auxOrigen = ""
        exprD = ""
        exprDNoNulo = ""
        exprD0 = ""
        exprD0NoNulo = ""

        If f Is Nothing Then
            Return False
        End If

        Dim candidatas As New List(Of String)()
        Dim vistas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If f.ColOrIdAuxCandidatos IsNot Nothing Then
            For Each cand As String In f.ColOrIdAuxCandidatos
                Dim colCand As String = If(cand, "").Trim()
                If colCand.Length <> 0 AndAlso vistas.Add(colCand) Then
                    candidatas.Add(colCand)
                End If
            Next
        End If
        If f.ColOrIdAux IsNot Nothing Then
            Dim colAux As String = f.ColOrIdAux.Trim()
            If colAux.Length > 0 AndAlso vistas.Add(colAux) Then
                candidatas.Add(colAux)
            End If
        End If

        For Each col As String In candidatas
            If String.Equals(col, ColIdAsunto, StringComparison.OrdinalIgnoreCase) Then
                auxOrigen = ColIdAsunto
                ' The subject column becomes a literal. For example, with `_asunto` = 57, exprD
                ' and exprD0 are "57" and both non-null checks are "1=1", because a constant is
                ' never NULL.
                Dim valorAsunto As String = _asunto.ToString(CultureInfo.InvariantCulture)
                exprD = valorAsunto
                exprDNoNulo = "1=1"
                exprD0 = valorAsunto
                exprD0NoNulo = "1=1"
                Return True
            End If

            If String.Equals(col, "id_grupo_tu", StringComparison.OrdinalIgnoreCase) Then
                Dim idGrupo As Integer? = ObtenerIdGrupoTuAsunto(trans)
                ' If no group id is found, the loop does not skip the candidate. It falls through
                ' to the generic column check below for "id_grupo_tu".
                If idGrupo.HasValue Then
                    auxOrigen = "id_grupo_tu"
                    Dim valorGrupo As String = idGrupo.Value.ToString(CultureInfo.InvariantCulture)
                    exprD = valorGrupo
                    exprDNoNulo = "1=1"
                    exprD0 = valorGrupo
                    exprD0NoNulo = "1=1"
                    Return True
                End If
            End If

            ' A generic candidate must exist in the row's master table and resolve in the ids
            ' table for both d and d0. If either lookup fails, the next candidate is tried.
            If EsIdentificadorSqlSeguro(col) AndAlso ExisteColumnaEnTabla(esquema, f.TablaOrigen, col, trans) Then
                ' ColOrIdAuxTablaIds, when set, names the preferred ids-table column. Otherwise
                ' the master column name itself is tried first.
                Dim auxPreferido As String = If(String.IsNullOrWhiteSpace(f.ColOrIdAuxTablaIds), col, f.ColOrIdAuxTablaIds)
                Dim valorD As String = ""
                Dim noNuloD As String = ""
                Dim valorD0 As String = ""
                Dim noNuloD0 As String = ""
                If ResolverExpresionAuxTablaIds(esquema, tablaIds, col, auxPreferido, aliasPorOriginal, "d", trans, valorD, noNuloD) AndAlso ResolverExpresionAuxTablaIds(esquema, tablaIds, col, auxPreferido, aliasPorOriginal, "d0", trans, valorD0, noNuloD0) Then
                    auxOrigen = col
                    exprD = valorD
                    exprDNoNulo = noNuloD
                    exprD0 = valorD0
                    exprD0NoNulo = noNuloD0
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Maps a preferred column name to a column that exists in the ids table. Candidates are the
    ''' name itself, the name with its "id_" prefix removed or added, any canonical name it equals
    ''' or extends with "_", and extra preferred candidates.
    ''' </summary>
    Private Function ResolverColumnaTablaIdsOperativa(esquema As String, tablaIds As String, nombrePreferido As String, trans As MySqlTransaction) As String
        Dim preferido As String = If(nombrePreferido, "").Trim()
        If preferido.Length = 0 Then
            Return ""
        End If

        Dim candidatas As New List(Of String)()
        candidatas.Add(preferido)
        If preferido.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then
            ' For example, "id_tramo" also tries "tramo", and "tramo" also tries "id_tramo".
            candidatas.Add(preferido.Substring(3))
        Else
            candidatas.Add("id_" & preferido)
        End If

        For Each canonica As String In ColumnasTablaIdsCanonicas
            If String.Equals(preferido, canonica, StringComparison.OrdinalIgnoreCase) Then
                candidatas.Add(canonica)
            ElseIf preferido.StartsWith(canonica & "_", StringComparison.OrdinalIgnoreCase) Then
                candidatas.Add(canonica)
            End If
        Next

        candidatas.AddRange(ObtenerCandidatosColumnaIdsPreferente(preferido))

        ' Duplicates are dropped ignoring case, and the first candidate that is a non-empty
        ' identifier passing EsIdentificadorSqlSeguro and present in tablaIds is returned.
        For Each cand As String In candidatas.Distinct(StringComparer.OrdinalIgnoreCase)
            Dim col As String = If(cand, "").Trim()
            If col.Length <> 0 AndAlso EsIdentificadorSqlSeguro(col) AndAlso ExisteColumnaEnTabla(esquema, tablaIds, col, trans) Then
                Return col
            End If
        Next

        ' When nothing exists, the trimmed preferred name is returned unchanged, so callers may
        ' get a column the ids table does not have.
        Return preferido
    End Function

    ''' <summary>
    ''' Appends one INSERT IGNORE statement that creates missing secondary master rows from the CSV,
    ''' filling the auxiliary column, the read column, e_crear = 1000 and f_crear = NOW(). Nothing
    ''' is appended when the builder or row is Nothing. filtroImportables and filtroEliminarM are
    ''' pasted in raw, so each must be empty or start with its own " AND".
    ''' </summary>
    Private Sub AppendSqlInsertSecundarioControlIds(sb As StringBuilder, s As FilaDiccionarioImport, aux As String, exprAuxSec As String, exprAuxSecNoNulo As String, idColS As String, idFichero As Long, tablaCsv As String, tablaIds As String, filtroImportables As String, filtroEliminarM As String, cmpSm As String)
        If sb Is Nothing OrElse s Is Nothing Then
            Return
        End If

        Dim campo As String = SanearNombreColumnaMysql(s.Campo)
        Dim esWmTramos As Boolean = String.Equals(s.TablaOrigen, TablaWmTramos, StringComparison.OrdinalIgnoreCase)
        Dim esRevisionWm As Boolean = EsTablaRevisionWm(s.TablaOrigen)
        Dim exprValorCsv As String = "o.`" & campo & "`"
        ' For the WM sections table, the CSV value is cast to text and trimmed, both when it is
        ' inserted and when it is checked for emptiness.
        If esWmTramos Then
            exprValorCsv = "TRIM(CAST(o.`" & campo & "` AS CHAR))"
        End If

        sb.Append("-- 2/3 INSERT faltantes ").Append(s.TablaOrigen)
        If esRevisionWm Then
            sb.Append(" (pares únicos auxiliar+revisión; evita duplicados por fila WM)")
        End If
        sb.AppendLine()
        sb.Append("INSERT IGNORE INTO `").Append(s.TablaOrigen).Append("` (`").Append(aux).Append("`, `").Append(s.ColOrLectura).Append("`, `e_crear`, `f_crear`) ")

        ' For revision tables, a derived table of distinct (auxiliary, trimmed revision text)
        ' pairs is built only from CSV rows that have an ids row (INNER JOIN). Pairs are inserted
        ' only when no master row has the same auxiliary and the same text, compared trimmed and
        ' in upper case.
        If esRevisionWm Then
            sb.Append("SELECT x.`").Append(aux).Append("`, x.`rev_txt`, 1000, NOW() FROM (")
            sb.Append("SELECT DISTINCT ").Append(exprAuxSec).Append(" AS `").Append(aux).Append("`, TRIM(CAST(o.`").Append(campo).Append("` AS CHAR)) AS `rev_txt` ")
            sb.Append("FROM `").Append(tablaCsv).Append("` o ")
            sb.Append("INNER JOIN `").Append(tablaIds).Append("` d ON d.`").Append(ColValoresIdDesgloseCsv).Append("` = o.`").Append(ColValoresIdDesgloseCsv).Append("` ")
            sb.Append("WHERE o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(CultureInfo.InvariantCulture))
            sb.Append(" AND o.`").Append(campo).Append("` IS NOT NULL AND TRIM(CAST(o.`").Append(campo).Append("` AS CHAR)) <> ''")
            ' Skipped for the subject column, whose non-null check is the constant "1=1" produced
            ' by ResolverAuxiliarOperativoFila.
            If Not String.Equals(aux, ColIdAsunto, StringComparison.OrdinalIgnoreCase) Then
                sb.Append(" AND ").Append(exprAuxSecNoNulo)
            End If
            sb.Append(filtroImportables)
            sb.Append(") x ")
            sb.Append("LEFT JOIN `").Append(s.TablaOrigen).Append("` m ON m.`").Append(aux).Append("` = x.`").Append(aux).Append("`").Append(filtroEliminarM)
            sb.Append(" AND TRIM(UPPER(CAST(m.`").Append(s.ColOrLectura).Append("` AS CHAR))) = TRIM(UPPER(x.`rev_txt`)) ")
            sb.Append("WHERE m.`").Append(s.ColOrId).Append("` IS NULL;")
        Else
            ' In the non-revision path, candidates are CSV rows of this file whose ids row is
            ' missing or whose secondary id is still NULL. A row is kept only when the LEFT JOIN
            ' through cmpSm finds no master row with the same auxiliary value.
            sb.Append("SELECT DISTINCT ").Append(exprAuxSec).Append(", ").Append(exprValorCsv).Append(", 1000, NOW() FROM `").Append(tablaCsv).Append("` o ")
            sb.Append("LEFT JOIN `").Append(tablaIds).Append("` d ON d.`").Append(ColValoresIdDesgloseCsv).Append("` = o.`").Append(ColValoresIdDesgloseCsv).Append("` ")
            sb.Append("LEFT JOIN `").Append(s.TablaOrigen).Append("` m ON m.`").Append(aux).Append("` = ").Append(exprAuxSec).Append(filtroEliminarM).Append(" AND ").Append(cmpSm).Append(" ")
            sb.Append("WHERE o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(CultureInfo.InvariantCulture)).Append(" AND (d.`").Append(ColValoresIdDesgloseCsv).Append("` IS NULL OR d.`").Append(idColS).Append("` IS NULL)")
            sb.Append(" AND o.`").Append(campo).Append("` IS NOT NULL AND o.`").Append(campo).Append("` <> ''")
            If esWmTramos Then
                sb.Append(" AND ").Append(exprValorCsv).Append(" <> ''")
            End If
            ' This is the anti-join: a NULL read column on m means no existing master row matched,
            ' so only genuinely new values are inserted.
            sb.Append(" AND m.`").Append(s.ColOrLectura).Append("` IS NULL")
            If Not String.Equals(aux, ColIdAsunto, StringComparison.OrdinalIgnoreCase) Then
                sb.Append(" AND ").Append(exprAuxSecNoNulo)
            End If
            sb.Append(filtroImportables)
            sb.Append(";")
        End If
        sb.AppendLine().AppendLine()
    End Sub

    ''' <summary>
    ''' Emits up to three statements for a secondary field with no auxiliary column: match existing
    ''' master rows into the ids table, insert missing master rows, and match again.
    ''' SoloInsertMaestros skips the first step and SoloCasamiento skips the last two, while
    ''' Completo runs all three. The step-1 header comment is written even when that step is
    ''' skipped.
    ''' </summary>
    Private Function GenerarSqlSecundarioModoCatalogoSinAuxiliar(s As FilaDiccionarioImport, idColS As String, idFichero As Long, tablaCsv As String, tablaIds As String, esquemaDb As String, Optional segmento As ControlIdsSegmentoEjecucion = ControlIdsSegmentoEjecucion.Completo, Optional filtroConflictos As String = "") As String
        Dim sb As New StringBuilder()
        If s Is Nothing Then
            Return ""
        End If

        Dim hacerCasamiento As Boolean = Not (segmento = ControlIdsSegmentoEjecucion.SoloInsertMaestros)
        Dim hacerInsert As Boolean = Not (segmento = ControlIdsSegmentoEjecucion.SoloCasamiento)
        ' The conflict filter is built only when inserting and the caller gave none.
        If String.IsNullOrWhiteSpace(filtroConflictos) Then
            If hacerInsert Then
                filtroConflictos = ConstruirFiltroSqlControlIdsRespetandoConflictos(idFichero, "o")
            End If
        End If

        Dim campo As String = SanearNombreColumnaMysql(s.Campo)
        ' When the master table has the subject column, matching and inserting are limited to the
        ' current `_asunto`, written as a numeric literal.
        Dim tieneAsunto As Boolean = ExisteColumnaEnTabla(esquemaDb, s.TablaOrigen, ColIdAsunto, Nothing)
        Dim asuntoTxt As String = _asunto.ToString(CultureInfo.InvariantCulture)
        ' Separate delete filters are needed because the insert step joins the master table as m1
        ' and the update steps join it as m.
        Dim filtroEliminarMaestro As String = FiltroSqlEliminarMaestroAnd(esquemaDb, s.TablaOrigen, "m", s.UsarFiltroEliminar, Nothing)
        Dim filtroEliminarMaestro1 As String = FiltroSqlEliminarMaestroAnd(esquemaDb, s.TablaOrigen, "m1", s.UsarFiltroEliminar, Nothing)
        Dim filtroAsuntoM As String = If(tieneAsunto, "m.`id_asunto` = " & asuntoTxt & " AND ", "")
        Dim filtroAsuntoM1 As String = If(tieneAsunto, "m1.`id_asunto` = " & asuntoTxt & " AND ", "")

        ' Schedule thickness values are compared as DECIMAL(12,4) after replacing commas with
        ' dots. For example, CSV "6,35" becomes 6.3500 and matches a master value of 6.35.
        Dim esGrosorSchedule As Boolean = String.Equals(If(s.TablaOrigen, "").Trim(), "gstpr_iso_schedule", StringComparison.OrdinalIgnoreCase) AndAlso
            String.Equals(If(s.ColOrLectura, "").Trim(), "grosor_mm", StringComparison.OrdinalIgnoreCase)

        Dim exprCsv As String = "o.`" & campo & "`"
        Dim exprX As String = "x.`valor_lectura`"
        Dim filtroNumerico As String = ""
        Dim soloLectura As Boolean = EsTablaSoloLecturaControlIds(s.TablaOrigen)
        If esGrosorSchedule Then
            exprCsv = "CAST(REPLACE(o.`" & campo & "`, ',', '.') AS DECIMAL(12,4))"
            exprX = "CAST(REPLACE(x.`valor_lectura`, ',', '.') AS DECIMAL(12,4))"
            ' The doubled backslash in the VB string is a single backslash in the MySQL literal,
            ' so the pattern accepts "12", "-3.5" or "6,35" and excludes text such as "N/A" from
            ' all steps.
            filtroNumerico = " AND o.`" & campo & "` REGEXP '^-?[0-9]+([\\.,][0-9]+)?$'"
        End If

        ' cmpM compares the raw CSV column and is used by both updates, and cmpM1 compares the
        ' deduplicated x.valor_lectura in the insert.
        Dim cmpM As String = If(esGrosorSchedule, "CAST(m.`" & s.ColOrLectura & "` AS DECIMAL(12,4)) = " & exprCsv, ConstruirComparacionLecturaDiccionario(s, "m", "o.`" & campo & "`", esquemaDb, Nothing))
        Dim cmpM1 As String = If(esGrosorSchedule, "CAST(m1.`" & s.ColOrLectura & "` AS DECIMAL(12,4)) = " & exprX, ConstruirComparacionLecturaDiccionario(s, "m1", "x.`valor_lectura`", esquemaDb, Nothing))

        sb.Append("-- 1/3 CASAR existentes ").Append(idColS).Append(" (modo catálogo sin auxiliar)").AppendLine()
        If hacerCasamiento Then
            ' Only ids rows of this file whose secondary id is still NULL are updated, so ids
            ' assigned earlier are never overwritten.
            sb.Append("UPDATE `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(CultureInfo.InvariantCulture)).Append(" AND d.`").Append(idColS).Append("` IS NULL ")
            sb.Append("INNER JOIN `").Append(s.TablaOrigen).Append("` m ON ").Append(filtroAsuntoM).Append(cmpM).Append(filtroEliminarMaestro).Append(" ")
            sb.Append("SET d.`").Append(idColS).Append("` = m.`").Append(s.ColOrId).Append("` WHERE o.`").Append(campo).Append("` IS NOT NULL AND o.`").Append(campo).Append("` <> ''").Append(filtroNumerico).Append(filtroConflictos).Append(";")
            sb.AppendLine().AppendLine()
        End If

        If hacerInsert Then
            ' For read-only tables, only a comment is written in place of the insert, but the
            ' re-match below still runs.
            If soloLectura Then
                sb.Append("-- 2/3 OMITIDO INSERT faltantes ").Append(s.TablaOrigen).Append(" (tabla marcada solo lectura en control IDs)").AppendLine()
            Else
                sb.Append("-- 2/3 INSERT faltantes ").Append(s.TablaOrigen).Append(" (valores únicos desde csv, sin auxiliar)").AppendLine()
                sb.Append("INSERT IGNORE INTO `").Append(s.TablaOrigen).Append("` (`").Append(s.ColOrLectura).Append("`")
                If tieneAsunto Then
                    sb.Append(", `").Append(ColIdAsunto).Append("`")
                End If
                sb.Append(", `e_crear`, `f_crear`) ")
                sb.Append("SELECT ").Append(exprX)
                If tieneAsunto Then
                    sb.Append(", ").Append(asuntoTxt)
                End If
                sb.Append(", 1000, NOW() FROM (")
                ' Values are trimmed and deduplicated before inserting, so each distinct value
                ' produces at most one new master row. INSERT IGNORE drops rows that would break a
                ' unique key.
                sb.Append("SELECT DISTINCT TRIM(CAST(o.`").Append(campo).Append("` AS CHAR)) AS `valor_lectura` FROM `").Append(tablaCsv).Append("` o ")
                sb.Append("WHERE o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(CultureInfo.InvariantCulture))
                sb.Append(" AND o.`").Append(campo).Append("` IS NOT NULL AND o.`").Append(campo).Append("` <> ''").Append(filtroNumerico).Append(filtroConflictos)
                sb.Append(") x ")
                ' Values that already match a master row (m1 found) are excluded, so existing
                ' catalog entries are not duplicated.
                sb.Append("LEFT JOIN `").Append(s.TablaOrigen).Append("` m1 ON ").Append(filtroAsuntoM1).Append(cmpM1).Append(filtroEliminarMaestro1).Append(" ")
                sb.Append("WHERE m1.`").Append(s.ColOrLectura).Append("` IS NULL;")
            End If
            sb.AppendLine().AppendLine()

            sb.Append("-- 3/3 RECASAR ").Append(idColS).Append(" (modo catálogo sin auxiliar)").AppendLine()
            ' Repeating the step-1 update after the insert links ids rows to the master rows just
            ' created.
            sb.Append("UPDATE `").Append(tablaIds).Append("` d INNER JOIN `").Append(tablaCsv).Append("` o ON o.`").Append(ColValoresIdDesgloseCsv).Append("` = d.`").Append(ColValoresIdDesgloseCsv).Append("` AND o.`").Append(ColDesgloseIdFichero).Append("` = ").Append(idFichero.ToString(CultureInfo.InvariantCulture)).Append(" AND d.`").Append(idColS).Append("` IS NULL ")
            sb.Append("INNER JOIN `").Append(s.TablaOrigen).Append("` m ON ").Append(filtroAsuntoM).Append(cmpM).Append(filtroEliminarMaestro).Append(" ")
            sb.Append("SET d.`").Append(idColS).Append("` = m.`").Append(s.ColOrId).Append("` WHERE o.`").Append(campo).Append("` IS NOT NULL AND o.`").Append(campo).Append("` <> ''").Append(filtroNumerico).Append(filtroConflictos).Append(";")
            sb.AppendLine().AppendLine()
        End If

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns the first trimmed candidate that exists as a column of TablaCampos, or "" when the
    ''' array is Nothing or no candidate exists.
    ''' </summary>
    Private Function ResolverNombreColumnaCatalogo(esquema As String, trans As MySqlTransaction, ParamArray candidatos As String()) As String
        If candidatos Is Nothing Then
            Return ""
        End If
        For Each cand As String In candidatos
            Dim col As String = If(cand, "").Trim()
            If col.Length <> 0 AndAlso ExisteColumnaEnTabla(esquema, TablaCampos, col, trans) Then
                Return col
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Prefers col_dt_lectura, then ColCatalogoColumnaDestino. If neither exists, it uses the
    ''' trimmed fallback, or "col_or_lectura" when the fallback is blank.
    ''' </summary>
    Private Function ResolverNombreColumnaCatalogoEscrituraDml(esquema As String, trans As MySqlTransaction, colOrLecturaFallback As String) As String
        Dim colLectura As String = ResolverNombreColumnaCatalogo(esquema, trans, "col_dt_lectura")
        If colLectura.Length > 0 Then
            Return colLectura
        End If
        Dim colDestino As String = ResolverNombreColumnaCatalogo(esquema, trans, ColCatalogoColumnaDestino)
        If colDestino.Length > 0 Then
            Return colDestino
        End If
        Return If(String.IsNullOrWhiteSpace(colOrLecturaFallback), "col_or_lectura", colOrLecturaFallback.Trim())
    End Function

End Class
