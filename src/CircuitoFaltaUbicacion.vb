Option Strict On
Option Explicit On

Imports System.Globalization

''' <summary>
''' Dónde cae una falta en el dibujo: unidad del isométrico y hoja.
''' </summary>
Public Module CircuitoFaltaUbicacion

    ''' <summary>Unidad del asunto a la que pertenece el isométrico, según el
    ''' prefijo de su código (lo que va antes del primer guion).</summary>
    ''' <returns>El id de la unidad, o 0 si el isométrico no cuelga de ninguna
    ''' (sin unidad asignada o con un código que no existe en el maestro).</returns>
    Public Function UnidadDeIsometrico(fn As Funciones, idAsunto As Integer, idIsometrico As Integer) As Integer
        ' Ids of zero or less return 0 without querying the database.
        If fn Is Nothing OrElse idAsunto <= 0 OrElse idIsometrico <= 0 Then Return 0
        Try
            Dim id As Integer
            ' The unit code is matched against the trimmed, case-insensitive prefix before the
            ' first hyphen. For example, "U1-0045" matches unit " u1". A code with no hyphen is
            ' matched whole. A blank or non-numeric result gives 0.
            If Integer.TryParse(fn.Consulta_string(
                "SELECT u.id_unidad AS id " &
                "FROM gstpr_wm_isometricos i " &
                "INNER JOIN DodoM_circuitos_faltas_unidad u " &
                "        ON u.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) &
                "        AND u.f_eliminar IS NULL" &
                "        AND UPPER(TRIM(CONVERT(u.cod_unidad USING latin1))) =" &
                "            UPPER(TRIM(SUBSTRING_INDEX(CONVERT(i.cod_isometrico USING latin1), '-', 1))) " &
                "WHERE i.id_isometrico = " & idIsometrico.ToString(CultureInfo.InvariantCulture) &
                "   AND i.f_eliminar IS NULL " &
                "LIMIT 1", "id"), id) AndAlso id > 0 Then
                Return id
            End If
        Catch ex As Exception
        End Try
        ' A query error also ends here, so it cannot be told apart from an isometric with no unit.
        Return 0
    End Function

    ''' <summary>Normaliza el texto de una hoja para casarla sin depender de cómo
    ''' se haya escrito: sin espacios y sin la H inicial (p.ej. " h01 " -> "01").</summary>
    Public Function NormalizarHoja(texto As String) As String
        Dim h As String = If(texto, "").Trim().Replace(" ", "")
        If h = "" Then Return ""
        ' Only one leading H is removed, so "HH1" becomes "H1". Inner spaces are already gone.
        If h.StartsWith("H", StringComparison.OrdinalIgnoreCase) Then h = h.Substring(1)
        Return h.Trim()
    End Function

End Module
