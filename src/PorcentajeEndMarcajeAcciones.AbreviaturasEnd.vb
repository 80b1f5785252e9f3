Imports MySqlConnector

''' <summary>
''' Abreviaturas de laboratorio de un END (la suya y las de los END de su mismo grupo «agg»),
''' para la etiqueta del END al 100% del marcaje.
''' </summary>
Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>Abreviatura (o código si no tiene) del END y de los END que comparten su grupo agg.</summary>
    Public Function CargarAbrevsEnd(funciones As Funciones, idEnd As Integer) As DataTable
        If funciones Is Nothing OrElse idEnd <= 0 Then Return New DataTable()
        Return funciones.Consulta_datatable_p(
            "SELECT IFNULL(NULLIF(TRIM(e.abreviatura), ''), TRIM(IFNULL(e.cod_end, ''))) AS abrev " &
            "FROM gstpr_wm_end e " &
            "INNER JOIN gstpr_wm_end e0 ON e0.id_end = @id " &
            "WHERE e.f_eliminar IS NULL " &
            "  AND (e.id_end = e0.id_end OR (NULLIF(TRIM(e0.agg), '') IS NOT NULL AND TRIM(e.agg) = TRIM(e0.agg))) " &
            "ORDER BY (e.id_end <> e0.id_end), e.orden, e.cod_end",
            New List(Of MySqlParameter) From {New MySqlParameter("@id", idEnd)})
    End Function

    ''' <summary>Abreviaturas distintas, en mayúsculas y en el orden recibido, unidas por «/».</summary>
    Public Function ConstruirAbrevsEnd(dt As DataTable) As String
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains("abrev") Then Return ""
        Dim vistas As New List(Of String)()
        For Each r As DataRow In dt.Rows
            If r.IsNull("abrev") Then Continue For
            Dim a = Convert.ToString(r("abrev"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
            If a.Length > 0 AndAlso Not vistas.Contains(a) Then vistas.Add(a)
        Next
        Return String.Join("/", vistas)
    End Function

End Module
