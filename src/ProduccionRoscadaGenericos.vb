' Builds MySQL query text to look up a generic welder and WPS for threaded joints, and to pick out
' which of a set of joint ids are not threaded. SqlEsUnionRoscada supplies the threaded-joint
' predicate that UnionesNoRoscadas negates. IdSoldadorGenerico and IdWpsGenerico each run a
' single-row lookup through EnteroConsulta, which turns the field into an Integer. Without a
' Funciones instance, nothing is queried and the result is 0 or an empty list.
Option Strict On
Option Explicit On

Public Module ProduccionRoscadaGenericos

    Public Const CodSoldadorPortugalRoscada As String = "SELRIRA-THD"
    Public Const CodWpsPortugalRoscada As String = "SELRIRA-WPS_THD"
    Public Const IdEstadoFabricacionSoldado As Integer = 4

    ''' <summary>
    ''' Pasted verbatim into the NOT IN clause, so these type ids never count as threaded, even when
    ''' cuenta_roscadas is 1.
    ''' </summary>
    Private Const TiposBridadaInList As String = "(10, 13, 31)"

    ''' <summary>
    ''' The alias must match the joined type table, because the default "tu" yields
    ''' "IFNULL(tu.cuenta_roscadas, 0) = 1 AND tu.id_tipo_union NOT IN (10, 13, 31)".
    ''' </summary>
    Public Function SqlEsUnionRoscada(Optional aliasTipoUnion As String = "tu") As String
        Return "IFNULL(" & aliasTipoUnion & ".cuenta_roscadas, 0) = 1 AND " &
               aliasTipoUnion & ".id_tipo_union NOT IN " & TiposBridadaInList
    End Function

    Public Function IdSoldadorGenerico(funciones As Funciones) As Integer
        If funciones Is Nothing Then
            Return 0
        End If

        ' Both sides are trimmed and converted to latin1 so that charset or padding differences
        ' still match, and ORDER BY with LIMIT 1 picks the lowest code when several employees
        ' match.
        Dim sql As String =
            "SELECT cod_empleado " &
            "FROM empleados " &
            "WHERE TRIM(CONVERT(IFNULL(cod_soldador_Portugal, '') USING latin1)) = " & SqlLitLatin1(CodSoldadorPortugalRoscada) & " " &
            "ORDER BY cod_empleado " &
            "LIMIT 1"

        Return EnteroConsulta(funciones, sql, "cod_empleado")
    End Function

    Public Function IdWpsGenerico(funciones As Funciones) As Integer
        If funciones Is Nothing Then
            Return 0
        End If

        ' Rows with f_eliminar set are skipped.
        Dim sql As String =
            "SELECT id_wps " &
            "FROM gstpr_calidad_wps " &
            "WHERE f_eliminar IS NULL " &
            "AND TRIM(CONVERT(IFNULL(wps_portugal, '') USING latin1)) = " & SqlLitLatin1(CodWpsPortugalRoscada) & " " &
            "ORDER BY id_wps " &
            "LIMIT 1"

        Return EnteroConsulta(funciones, sql, "id_wps")
    End Function

    Public Function UnionesNoRoscadas(funciones As Funciones, idsUnion As List(Of String)) As List(Of String)
        Dim listaNoRoscadas As New List(Of String)

        If funciones Is Nothing OrElse idsUnion Is Nothing OrElse idsUnion.Count = 0 Then
            Return listaNoRoscadas
        End If

        Dim idsValidos As New List(Of String)
        ' Only ids that parse as Long are kept, re-rendered invariantly, so "007" becomes "7" and
        ' non-numeric text never reaches the IN list.
        For Each id As String In idsUnion
            Dim idNumerico As Long
            If id IsNot Nothing AndAlso Long.TryParse(id, idNumerico) Then
                idsValidos.Add(idNumerico.ToString(Globalization.CultureInfo.InvariantCulture))
            End If
        Next
        If idsValidos.Count = 0 Then
            Return listaNoRoscadas
        End If

        Dim listaIds As String = String.Join(",", idsValidos)

        ' The LEFT JOINs keep joints that lack a characteristics row. For these, IFNULL gives 0,
        ' the predicate is false, and NOT makes the row count as non-threaded.
        Dim sql As String =
            "SELECT u.id_union, " &
            "CONVERT(IFNULL(u.cod_union, '') USING latin1) AS cod_union " &
            "FROM gstpr_wm_uniones u " &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "  ON g.id_union = u.id_union " &
            "AND g.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union " &
            "WHERE u.id_union IN (" & listaIds & ") " &
            "AND NOT (" & SqlEsUnionRoscada("tu") & ")"

        Dim dt As DataTable = funciones.Consulta_datatable(sql)
        If dt Is Nothing Then
            Return listaNoRoscadas
        End If

        For Each row As DataRow In dt.Rows
            Dim codUnion As String = Convert.ToString(row("cod_union"), Globalization.CultureInfo.InvariantCulture).Trim()
            If codUnion = "" Then
                ' The id is used instead when cod_union is blank.
                codUnion = Convert.ToString(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            End If
            listaNoRoscadas.Add(codUnion)
        Next

        Return listaNoRoscadas
    End Function

    Private Function EnteroConsulta(funciones As Funciones, sql As String, campo As String) As Integer
        Dim valor As String = funciones.Consulta_string(sql, campo)
        Dim resultado As Integer = 0

        If valor Is Nothing Then
            valor = ""
        End If

        ' A failed parse leaves 0, so a missing row and a non-numeric value both return 0.
        Integer.TryParse(valor.Trim(), resultado)
        Return resultado
    End Function

    Private Function SqlLitLatin1(valor As String) As String
        ' Single quotes are doubled, and a Nothing value becomes an empty literal.
        Return "CONVERT('" & (valor & "").Replace("'", "''") & "' USING latin1)"
    End Function

End Module
