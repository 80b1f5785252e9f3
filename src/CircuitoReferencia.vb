''' <summary>
''' Builds the SQL fragments and plain text used to show a circuit reference as its alias followed
''' by its code in parentheses, or just the code when there is no alias. Every SQL builder falls
''' back to a default table alias when given a blank one. LeerReferencia feeds SqlReferenciaInterna
''' into a query run through Consulta_string.
''' </summary>
Public Module CircuitoReferencia

    Public Function SqlReferenciaInterna(Optional aliasTabla As String = "c") As String
        Dim a As String = If(String.IsNullOrWhiteSpace(aliasTabla), "c", aliasTabla.Trim())
        ' For alias 'Norte' and code 'C12' the result is 'Norte (C12)'. A NULL or all-space alias
        ' gives just 'C12'.
        Return "IF(IFNULL(TRIM(" & a & ".alias), '') = '', " & a & ".cod_circuito, CONCAT(" & a & ".alias, ' (', " & a & ".cod_circuito, ')'))"
    End Function

    Public Function SqlReferenciaInternaEscapada(Optional aliasTabla As String = "c") As String
        ' Backslash-escapes the quotes so the fragment can sit inside a quoted SQL string literal.
        Return SqlReferenciaInterna(aliasTabla).Replace("'", "\'")
    End Function

    Public Function TextoReferencia(aliasCircuito As String, codCircuito As String) As String
        Dim cod = If(codCircuito, "").Trim()
        Dim ali = If(aliasCircuito, "").Trim()
        ' Null inputs become empty strings first. If both are empty, the result is "".
        If ali.Length = 0 Then Return cod
        If cod.Length = 0 Then Return ali
        Return ali & " (" & cod & ")"
    End Function

    Public Function LeerReferencia(fn As Funciones, idCircuito As Integer) As String
        ' Skips the query and returns "" for a missing helper or a non-positive id.
        If fn Is Nothing OrElse idCircuito <= 0 Then Return ""
        Dim sql As String = "SELECT " & SqlReferenciaInterna("c") &
                            " AS referencia FROM gstpr_wm_circuitos AS c"
        ' The invariant culture keeps the id as plain digits whatever the current locale.
        sql &= " WHERE c.id_circuito = " & idCircuito.ToString(System.Globalization.CultureInfo.InvariantCulture) & ";"
        Return fn.Consulta_string(sql, "referencia")
    End Function

    Public Function SqlLeftJoinContratoClienteAsunto(Optional aliasCircuito As String = "c",
                                                     Optional aliasContrato As String = "cc") As String
        Dim ac = If(String.IsNullOrWhiteSpace(aliasCircuito), "c", aliasCircuito.Trim())
        Dim co = If(String.IsNullOrWhiteSpace(aliasContrato), "cc", aliasContrato.Trim())
        ' The join ignores contracts whose f_eliminar is set. A circuit with no contract is still
        ' returned, with NULL contract columns.
        Return "LEFT JOIN DodoM_contrato_cliente AS " & co &
               " ON " & co & ".id_asunto = " & ac & ".id_asunto AND " & co & ".f_eliminar IS NULL"
    End Function

    Public Function SqlExprAbiertaPorFalta(Optional aliasFalta As String = "f",
                                           Optional aliasContrato As String = "cc",
                                           Optional aliasEmpleado As String = "e1") As String
        Dim a = If(String.IsNullOrWhiteSpace(aliasFalta), "f", aliasFalta.Trim())
        Dim co = If(String.IsNullOrWhiteSpace(aliasContrato), "cc", aliasContrato.Trim())
        Dim em = If(String.IsNullOrWhiteSpace(aliasEmpleado), "e1", aliasEmpleado.Trim())
        ' The origin test ignores case. For 'CLIENTE', the contract's responsable_faltas_cliente
        ' is used, with blank turned into ''. Otherwise the employee's name is built, so 'Pérez'
        ' and 'Ana' give 'Pérez, Ana', and an empty nombre gives 'Pérez'.
        Return "CASE WHEN UPPER(IFNULL(" & a & ".origen,'')) = 'CLIENTE' " &
               "THEN IFNULL(NULLIF(TRIM(" & co & ".responsable_faltas_cliente),''), '') " &
               "ELSE TRIM(CONCAT(IFNULL(" & em & ".apellidos,''), IF(IFNULL(" & em & ".nombre,'')='','', " &
               "CONCAT(', ', " & em & ".nombre)))) " &
               "END"
    End Function

End Module
