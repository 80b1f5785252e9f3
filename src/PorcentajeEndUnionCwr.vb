' Decides which unions count ("contables") when several union codes share a base and differ only
' by a trailing CWR number. Within a drawing group, only the highest ordinal wins, with ties going
' to the highest id. ConstruirSetIdsUnionContablesCwr applies this rule to a DataTable, and
' ObtenerContablesCwrDeTabla caches the result in the table's ExtendedProperties. The Es* helpers
' then test ids or rows against that set. The SqlExpr* functions build the same rule as MySQL
' text, so it can be applied inside queries.
Imports System.Collections.Generic
Imports System.Data
Imports System.Globalization
Imports System.Text.RegularExpressions

Public Module PorcentajeEndUnionCwr

    Public Const ClaveExtendedContablesCwr As String = "pe_cwr_contables"

    ''' <summary>
    ''' The greedy group takes everything before the last CWR. For example, "A1CWR2CWR3" gives base
    ''' "A1CWR2" and ordinal 3, and "J12cwr4" matches as well because case is ignored.
    ''' </summary>
    Private ReadOnly RxFamiliaCwr As New Regex("^(.*)CWR(\d+)$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)

    Public Function BaseCodUnionCwr(codUnion As String) As String
        Dim s As String = If(codUnion, "").Trim()
        If s = "" Then Return ""
        Dim m As Match = RxFamiliaCwr.Match(s)
        If m.Success Then Return m.Groups(1).Value
        Return s
    End Function

    Public Function OrdinalCwrCodUnion(codUnion As String) As Integer
        Dim s As String = If(codUnion, "").Trim()
        Dim m As Match = RxFamiliaCwr.Match(s)
        If Not m.Success Then Return 0
        Dim n As Integer
        ' An ordinal too large for Integer fails TryParse and is treated as 0, the same as a code
        ' with no suffix.
        If Integer.TryParse(m.Groups(2).Value, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
        Return 0
    End Function

    Public Function ConstruirSetIdsUnionContablesCwr(dt As DataTable) As HashSet(Of Integer)
        Dim resultado As New HashSet(Of Integer)
        If dt Is Nothing OrElse Not dt.Columns.Contains("id_union") Then Return resultado

        ' Without cod_union no grouping is possible, so every positive id counts.
        If Not dt.Columns.Contains("cod_union") Then
            For Each row As DataRow In dt.Rows
                If row.RowState = DataRowState.Deleted OrElse row.IsNull("id_union") Then Continue For
                Dim idUnion As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
                If idUnion > 0 Then resultado.Add(idUnion)
            Next
            Return resultado
        End If

        Dim usarIso As Boolean = dt.Columns.Contains("id_isometrico")
        Dim usarCodIso As Boolean = dt.Columns.Contains("cod_isometrico")
        Dim ganadorCwr As New Dictionary(Of String, Tuple(Of Integer, Integer))(StringComparer.OrdinalIgnoreCase)

        For Each row As DataRow In dt.Rows
            If row.RowState = DataRowState.Deleted OrElse row.IsNull("id_union") OrElse row.IsNull("cod_union") Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            If idUnion <= 0 Then Continue For
            Dim codUnion As String = Convert.ToString(row("cod_union"), CultureInfo.InvariantCulture).Trim()
            If codUnion = "" Then Continue For

            ' The "i" and "c" prefixes keep id 5 ("i5") apart from code "5" ("c5"). Rows with
            ' neither value all share group "0".
            Dim clavePlano As String = "0"
            If usarIso AndAlso Not row.IsNull("id_isometrico") Then
                clavePlano = "i" & Convert.ToInt32(row("id_isometrico"), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
            ElseIf usarCodIso AndAlso Not row.IsNull("cod_isometrico") Then
                clavePlano = "c" & Convert.ToString(row("cod_isometrico"), CultureInfo.InvariantCulture).Trim()
            End If

            Dim baseCod As String = BaseCodUnionCwr(codUnion)
            ' A code that is exactly "CWR7" has an empty base and is dropped, so it never counts.
            If baseCod = "" Then Continue For

            Dim ord As Integer = OrdinalCwrCodUnion(codUnion)
            ' An example within one drawing: "J12" (ord 0) and "J12CWR1" (ord 1) share key
            ' "…|J12", and only the CWR1 union is kept.
            Dim claveGrupo As String = clavePlano & "|" & baseCod
            Dim actual As Tuple(Of Integer, Integer) = Nothing
            If Not ganadorCwr.TryGetValue(claveGrupo, actual) Then
                ganadorCwr(claveGrupo) = Tuple.Create(idUnion, ord)
            ElseIf ord > actual.Item2 OrElse
                   (ord = actual.Item2 AndAlso idUnion > actual.Item1) Then
                ganadorCwr(claveGrupo) = Tuple.Create(idUnion, ord)
            End If
        Next

        For Each kv As KeyValuePair(Of String, Tuple(Of Integer, Integer)) In ganadorCwr
            resultado.Add(kv.Value.Item1)
        Next
        Return resultado
    End Function

    Public Function EsIdUnionContableCwr(idUnion As Integer, contables As HashSet(Of Integer)) As Boolean
        If idUnion <= 0 Then Return False
        ' Nothing means no filter, so every positive id counts. An empty set, by contrast, rejects
        ' every id.
        If contables Is Nothing Then Return True
        Return contables.Contains(idUnion)
    End Function

    Public Function EsFilaUnionContableCwr(row As DataRow, contables As HashSet(Of Integer)) As Boolean
        ' A row without an id_union column counts, but a row with a null id does not.
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains("id_union") Then Return True
        If row.IsNull("id_union") Then Return False
        Return EsIdUnionContableCwr(Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture), contables)
    End Function

    Public Sub AdjuntarContablesCwrATabla(dt As DataTable, contables As HashSet(Of Integer))
        If dt Is Nothing OrElse contables Is Nothing Then Return
        ' The set object itself is stored rather than a copy.
        dt.ExtendedProperties(ClaveExtendedContablesCwr) = contables
    End Sub

    Public Function ObtenerContablesCwrDeTabla(dt As DataTable) As HashSet(Of Integer)
        If dt Is Nothing Then Return New HashSet(Of Integer)()
        ' A cached set is returned as stored, so it reflects the rows present when it was built.
        If dt.ExtendedProperties.Contains(ClaveExtendedContablesCwr) Then
            Dim cached As HashSet(Of Integer) = TryCast(dt.ExtendedProperties(ClaveExtendedContablesCwr), HashSet(Of Integer))
            If cached IsNot Nothing Then Return cached
        End If
        Dim result As HashSet(Of Integer) = ConstruirSetIdsUnionContablesCwr(dt)
        AdjuntarContablesCwrATabla(dt, result)
        Return result
    End Function

    Public Function SqlExprBaseCodUnionCwr(Optional aliasU As String = "u") As String
        Return "CASE WHEN TRIM(" & aliasU & ".cod_union) REGEXP 'CWR[0-9]+$' THEN REGEXP_REPLACE(TRIM(" & aliasU & ".cod_union), 'CWR[0-9]+$', '') ELSE TRIM(" & aliasU & ".cod_union) END"
    End Function

    Public Function SqlExprOrdinalCwrCodUnion(Optional aliasU As String = "u") As String
        ' SUBSTRING_INDEX with -1 keeps the text after the last CWR, so "J12CWR3" gives 3.
        Return "CASE WHEN TRIM(" & aliasU & ".cod_union) REGEXP 'CWR[0-9]+$' THEN CAST(SUBSTRING_INDEX(UPPER(TRIM(" & aliasU & ".cod_union)), 'CWR', -1) AS UNSIGNED) ELSE 0 END"
    End Function

    Public Function SqlExprUnionEsContableCwr(Optional aliasU As String = "u") As String
        Dim baseU As String = SqlExprBaseCodUnionCwr(aliasU)
        Dim ordU As String = SqlExprOrdinalCwrCodUnion(aliasU)
        ' A union counts when no other live union in the same id_isometrico has the same base and
        ' either a higher ordinal or an equal ordinal with a larger id. This matches the in-memory
        ' tie-break, but groups by id_isometrico only.
        Return "NOT EXISTS (SELECT 1 FROM gstpr_wm_uniones u_cwr" &
               " WHERE u_cwr.id_isometrico = " & aliasU & ".id_isometrico" &
               "   AND u_cwr.f_eliminar IS NULL AND IFNULL(u_cwr.f_anular, 0) = 0" &
               "   AND u_cwr.id_union <> " & aliasU & ".id_union" &
               "   AND (" & SqlExprBaseCodUnionCwr("u_cwr") & ") = (" & baseU & ")" &
               "   AND ((" & SqlExprOrdinalCwrCodUnion("u_cwr") & ") > (" & ordU & ")" &
               "        OR ((" & SqlExprOrdinalCwrCodUnion("u_cwr") & ") = (" & ordU & ")" &
               "            AND u_cwr.id_union > " & aliasU & ".id_union)))"
    End Function

End Module
