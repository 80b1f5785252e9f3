''' <summary>
''' Trozos SQL compartidos para el cálculo de pulgadas de producción
''' (soportes / sin soportes, campo / taller, filtro de tubería de circuito)
''' y el total de la vista previa «duro tramo». Los alias los pone el llamador.
''' </summary>
Public Module ProduccionPulgadasSql

    ''' <summary>Tipos de unión que cuentan como bridadas (mismo criterio que CircuitoDetalleConsultas).</summary>
    Private Const TiposUnionBridada As String = "(10,13,31)"

    ''' <summary>Condición «la unión es un soporte» (código de unión que empieza por S).</summary>
    Private Function SqlCondSoporte(aliasUnion As String) As String
        Return "UPPER(TRIM(IFNULL(" & aliasUnion & ".cod_union, ''))) LIKE 'S%'"
    End Function

    ''' <summary>Pulgadas de soportes: el diámetro si la unión es soporte, 0 si no.</summary>
    Public Function SqlExprPulgadasSop(aliasUnion As String, exprDiametro As String) As String
        Return "(CASE WHEN " & SqlCondSoporte(aliasUnion) & " THEN IFNULL(" & exprDiametro & ", 0) ELSE 0 END)"
    End Function

    ''' <summary>Pulgadas sin soportes: el diámetro de las uniones que no son soporte (ni por código ni por tipo).</summary>
    Public Function SqlExprPulgadasSinSop(aliasUnion As String, aliasTipoUnion As String, exprDiametro As String) As String
        Return "(CASE WHEN NOT (" & SqlCondSoporte(aliasUnion) & ") AND IFNULL(" & aliasTipoUnion & ".cuenta_soportes, 0) = 0 " &
               "THEN IFNULL(" & exprDiametro & ", 0) ELSE 0 END)"
    End Function

    ''' <summary>Como SqlExprPulgadasSinSop, pero solo tipos de unión que cuentan como soldadas.</summary>
    Public Function SqlExprPulgadasSinSopSoldadas(aliasUnion As String, aliasTipoUnion As String, exprDiametro As String) As String
        Return "(CASE WHEN NOT (" & SqlCondSoporte(aliasUnion) & ") AND IFNULL(" & aliasTipoUnion & ".cuenta_soportes, 0) = 0 " &
               "AND IFNULL(" & aliasTipoUnion & ".cuenta_soldadas, 0) = 1 " &
               "THEN IFNULL(" & exprDiametro & ", 0) ELSE 0 END)"
    End Function

    ''' <summary>LEFT JOIN al tipo de unión de los datos generales (termina en espacio).</summary>
    Public Function SqlJoinTipoUnion(aliasGenerales As String, aliasTipoUnion As String) As String
        Return "LEFT JOIN gstpr_iso_tipo_union " & aliasTipoUnion &
               " ON " & aliasTipoUnion & ".id_tipo_union = " & aliasGenerales & ".tipo_union "
    End Function

    ''' <summary>LEFT JOIN a los datos de bridada de la unión, para excluirlas luego con «alias.id_union IS NULL».</summary>
    Public Function SqlJoinAntiBridadaGenerales(aliasUnion As String, aliasBridada As String) As String
        Return "LEFT JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales " & aliasBridada &
               " ON " & aliasBridada & ".id_union = " & aliasUnion & ".id_union" &
               " AND " & aliasBridada & ".f_eliminar IS NULL "
    End Function

    ''' <summary>LEFT JOIN a la ubicación (zona de trabajo) de los datos generales (termina en espacio).</summary>
    Public Function SqlJoinUbicacion(aliasGenerales As String, aliasUbic As String) As String
        Return "LEFT JOIN gstpr_wm_ubicacion " & aliasUbic &
               " ON " & aliasUbic & ".id_ubicacion = " & aliasGenerales & ".zona_trabajo "
    End Function

    ''' <summary>Condición «zona de campo» (F, FW, C, CAMPO).</summary>
    Public Function SqlExprEsCampo(aliasUbic As String) As String
        Return "(UPPER(TRIM(IFNULL(" & aliasUbic & ".cod_ubicacion, ''))) IN ('F','FW','C','CAMPO'))"
    End Function

    ''' <summary>Condición «zona de taller» (S, WS, T, TALLER).</summary>
    Public Function SqlExprEsTaller(aliasUbic As String) As String
        Return "(UPPER(TRIM(IFNULL(" & aliasUbic & ".cod_ubicacion, ''))) IN ('S','WS','T','TALLER'))"
    End Function

    ''' <summary>
    ''' Filtro de pulgadas de tubería de circuito: uniones soldadas que no son
    ''' soporte. Empieza por « AND » para encadenarlo tras otra condición.
    ''' </summary>
    Public Function SqlWhereFiltroPulgadasTuberiaCircuito(aliasUnion As String, aliasTipoUnion As String) As String
        Return " AND IFNULL(" & aliasTipoUnion & ".cuenta_soldadas, 0) = 1" &
               " AND IFNULL(" & aliasTipoUnion & ".cuenta_soportes, 0) = 0" &
               " AND NOT (" & SqlCondSoporte(aliasUnion) & ")"
    End Function

    ''' <summary>
    ''' Filtro de uniones de producción de la consulta 2 del mando: de producción
    ''' y no bridadas (ni por datos de bridada ni por tipo de unión). Empieza por « AND ».
    ''' </summary>
    Public Function SqlWhereUnionesProduccionConsulta2(aliasUnion As String, aliasTipoUnion As String, aliasBridada As String) As String
        Return " AND " & aliasUnion & ".is_produccion = '1'" &
               " AND " & aliasBridada & ".id_union IS NULL" &
               " AND IFNULL(" & aliasTipoUnion & ".id_tipo_union, 0) NOT IN " & TiposUnionBridada & " "
    End Function

    ''' <summary>
    ''' LEFT JOIN «w_pref» con el WPS preferido por (especificación, tipo de unión)
    ''' según DodoM_combinaciones_wps_hash, limitado a las combinaciones que usan las
    ''' uniones del asunto. Prioriza GTAW+SMAW, luego GTAW, luego SMAW. Exige el alias
    ''' «gu» de los datos generales; paramAsunto es el nombre del parámetro (p. ej. @id_asunto).
    ''' </summary>
    Public Function SqlSubqueryWpsPreferidoAsunto(paramAsunto As String) As String
        Return "LEFT JOIN (
    SELECT
        h.id_especificacion,
        h.id_tipo_union,
        CAST(SUBSTRING_INDEX(
            GROUP_CONCAT(
                h.id_wps ORDER BY
                (CASE
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'GTAW|TIG'
                     AND UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'SMAW|MMA' THEN 300
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'GTAW|TIG' THEN 200
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'SMAW|MMA' THEN 100
                    ELSE 10
                 END) DESC,
                h.id_wps ASC SEPARATOR ','
            ),
            ',', 1
        ) AS UNSIGNED) AS id_wps_pref
    FROM DodoM_combinaciones_wps_hash h
    INNER JOIN gstpr_calidad_wps wx
           ON wx.id_wps = h.id_wps
          AND wx.f_eliminar IS NULL
    WHERE h.f_eliminar IS NULL
      AND EXISTS (
          SELECT 1
          FROM gstpr_wm_datos_caracteristicas_union_generales g_pref
          INNER JOIN gstpr_wm_uniones u_pref
                  ON u_pref.id_union = g_pref.id_union
                 AND u_pref.f_eliminar IS NULL
          INNER JOIN gstpr_wm_isometricos i_pref
                  ON i_pref.id_isometrico = u_pref.id_isometrico
                 AND i_pref.f_eliminar IS NULL
                 AND i_pref.id_asunto = " & paramAsunto & "
          WHERE g_pref.f_eliminar IS NULL
            AND g_pref.cod_especificacion <=> h.id_especificacion
            AND g_pref.tipo_union <=> h.id_tipo_union
      )
    GROUP BY h.id_especificacion, h.id_tipo_union
) w_pref
       ON w_pref.id_especificacion <=> gu.cod_especificacion
      AND w_pref.id_tipo_union <=> gu.tipo_union "
    End Function

    ''' <summary>Totales de la vista previa duro/tramo: kg de soportes y pulgadas.</summary>
    Public Class TotalesPreviewDuroTramo
        Public Property Kg As Decimal
        Public Property Pulgadas As Decimal
    End Class

    ''' <summary>
    ''' Suma los kg de la tabla de soportes (kg_soldado; si no está, kg o kg_despiece), sin su fila TOTAL,
    ''' y las pulgadas del detalle («pulgadas sop» + «pulgadas sin sop», o «total pulgadas»).
    ''' El detalle ya viene filtrado por la vista previa (zonas incluidas), así que se suman todas sus filas.
    ''' </summary>
    Public Function CalcularTotalesPreviewDuroTramoPulgadas(detalle As DataTable, soportes As DataTable,
                                                             zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto) As TotalesPreviewDuroTramo
        Dim res As New TotalesPreviewDuroTramo()
        If soportes IsNot Nothing Then
            Dim colKg As String = Nothing
            For Each c In {"kg_soldado", "kg", "kg_despiece"}
                If soportes.Columns.Contains(c) Then colKg = c : Exit For
            Next
            If colKg IsNot Nothing Then
                For Each r As DataRow In soportes.Rows
                    If r.RowState = DataRowState.Deleted Then Continue For
                    If soportes.Columns.Contains("area") AndAlso String.Equals(Convert.ToString(r("area")).Trim(), "TOTAL", StringComparison.OrdinalIgnoreCase) Then Continue For
                    res.Kg += LeerDecimal(r, colKg)
                Next
            End If
        End If
        If detalle IsNot Nothing Then
            Dim tieneSop = detalle.Columns.Contains("pulgadas sop")
            Dim tieneSin = detalle.Columns.Contains("pulgadas sin sop")
            Dim tieneTotal = detalle.Columns.Contains("total pulgadas")
            For Each r As DataRow In detalle.Rows
                If r.RowState = DataRowState.Deleted Then Continue For
                If tieneSop OrElse tieneSin Then
                    If tieneSop Then res.Pulgadas += LeerDecimal(r, "pulgadas sop")
                    If tieneSin Then res.Pulgadas += LeerDecimal(r, "pulgadas sin sop")
                ElseIf tieneTotal Then
                    res.Pulgadas += LeerDecimal(r, "total pulgadas")
                End If
            Next
        End If
        Return res
    End Function

    Private Function LeerDecimal(r As DataRow, col As String) As Decimal
        If r.IsNull(col) Then Return 0D
        Dim d As Decimal
        If Decimal.TryParse(Convert.ToString(r(col), Globalization.CultureInfo.InvariantCulture),
                            Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return 0D
    End Function

End Module
