Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Returns a correlated NOT EXISTS test that is true when no non-deleted rule of the asunto
    ''' fits the current g row. Each rule dimension matches either as a NULL wildcard or by
    ''' equality, and the tipo-union and material conditions are appended from helper builders using
    ''' aliases "r" and "g". Example: a rule with id_especificacion NULL, id_ubicacion 5 and
    ''' id_diametro NULL covers every union whose zona_trabajo is 5, whatever its specification and
    ''' diameter, as long as the appended conditions also pass. Such a union is then excluded.
    ''' </summary>
    Private Function SqlNotExistsReglaEnd(idAsunto As Integer) As String
        ' The asunto id is written into the SQL as invariant-culture digits rather than bound as a
        ' parameter, so the text does not depend on the thread culture.
        Dim sid = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "NOT EXISTS (" &
               "SELECT 1 FROM dodom_especificacion_porcentaje_end r " &
               "WHERE r.f_eliminar IS NULL AND r.id_asunto = " & sid &
               " AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" & SqlCondReglaTipoUnionCoincide("r", "g") &
               " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)" &
               " AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" & SqlCondReglaMaterialCoincide("r", "g") & ")"
    End Function

    ''' <summary>Base de uniones soldadas (con <c>fecha_soldado</c>) del asunto,
    ''' usada para buscar uniones sin regla END.</summary>
    Private Function SqlFromUnionesSinReglaEnd(idAsunto As Integer) As String
        ' The asunto id is inlined as invariant-culture digits, the same way as in
        ' SqlNotExistsReglaEnd.
        Dim sid = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The production INNER JOIN keeps only unions with a weld date whose year is above 1,
        ' which rules out NULL dates and dates with year 0 or 1. The tipo-union INNER JOIN keeps
        ' only types flagged to count as welds or supports, and a NULL flag counts as 0. The LEFT
        ' JOINs keep unions whose specification, location or diameter row is missing, and those
        ' labels later show as "-". One union can yield several rows through these joins, which is
        ' why every consumer counts DISTINCT u.id_union.
        Return vbCrLf &
               "FROM gstpr_wm_uniones u" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL" &
               " AND i.id_asunto = " & sid & vbCrLf &
               "INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
               "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)" & vbCrLf &
               "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion" & vbCrLf &
               "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
               "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro" & vbCrLf &
               SqlJoinTecnicoCalidad(idAsunto)
    End Function

    ''' <summary>
    ''' A LEFT JOIN, so unions without a material row stay in the result. It supplies the mat alias
    ''' that the grouped and detail selects read.
    ''' </summary>
    Private Function SqlJoinMaterialUnionDesdeG() As String
        Return vbCrLf & "LEFT JOIN gstpr_iso_material mat ON mat.id_material = g.material"
    End Function

    ''' <summary>
    ''' One row per combination of unit, circuit, campo/taller and the union's specification, type,
    ''' location, diameter and material, counting the unions that no rule covers. catalogoObra only
    ''' switches the FROM base and the alcance label. The rest of the text is the same for both
    ''' scopes.
    ''' </summary>
    Private Function SqlUnionesSinReglaAgrupado(f As FiltroInformeEndAreas,
                                                 catalogoObra As Boolean) As String
        ' w is appended straight after the closing parenthesis of NOT EXISTS, so it has to be
        ' empty or start with its own connector. Its parameters are bound later by
        ' AsignarParamsInformeEnd.
        Dim w = SqlFiltroInformeEnd(f, False)
        Dim fromSql = If(catalogoObra, SqlFromUnionesSinReglaCatalogo(f.IdAsunto), SqlFromUnionesSinReglaEnd(f.IdAsunto))
        ' The campo/taller expression is computed, so the same text is reused verbatim in GROUP BY
        ' further down.
        Dim expCampo = SqlExprCampoTaller(f.IdAsunto, "ub")
        ' Each row is labelled "Catalogo" or "Producido", so rows from the two scopes can be told
        ' apart once they are shown together.
        Dim litAlcance = If(catalogoObra,
                            importacion_datos_cliente.SqlLiteralLatin1("Catalogo"),
                            importacion_datos_cliente.SqlLiteralLatin1("Producido"))

        ' Raw ids (id_especificacion, id_tipo_union, id_ubicacion, id_diametro, id_material) are
        ' returned alongside the "-"-defaulted labels, under the same column names that
        ' CargarReglasDiagnosticoSinRegla returns for rules. MIN(u.id_union) gives one real union
        ' per group as an example, and ORDER BY uniones DESC lists the largest gaps first.
        Return vbCrLf &
               "SELECT" & vbCrLf &
               "  " & litAlcance & " AS alcance," & vbCrLf &
               "  i.id_contrato_unidad," & vbCrLf &
               "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
               "  " & SqlIfNullLatin1("ct.cod_circuito", "-") & " AS cod_circuito," & vbCrLf &
               "  " & expCampo & " AS campo_taller," & vbCrLf &
               "  g.cod_especificacion AS id_especificacion," & vbCrLf &
               "  g.tipo_union AS id_tipo_union," & vbCrLf &
               "  g.zona_trabajo AS id_ubicacion," & vbCrLf &
               "  g.diametro AS id_diametro," & vbCrLf &
               "  g.material AS id_material," & vbCrLf &
               "  " & SqlIfNullLatin1("esp.cod_especificacion", "-") & " AS especificacion," & vbCrLf &
               "  " & SqlIfNullLatin1("tu.tipo_union", "-") & " AS tipo_union," & vbCrLf &
               "  " & SqlIfNullLatin1("ub.cod_ubicacion", "-") & " AS zona," & vbCrLf &
               "  " & SqlIfNullLatin1("dia.diametro_pulgadas", "-") & " AS diametro," & vbCrLf &
               "  " & SqlIfNullLatin1("mat.material", "-") & " AS material," & vbCrLf &
               "  COUNT(DISTINCT u.id_union) AS uniones," & vbCrLf &
               "  MIN(u.id_union) AS id_union_ejemplo" & vbCrLf &
               fromSql & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinMaterialUnionDesdeG() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "  AND " & SqlNotExistsReglaEnd(f.IdAsunto) & w & vbCrLf &
               "GROUP BY i.id_contrato_unidad, ru.cod_unidad, u.id_circuito, ct.cod_circuito," & vbCrLf &
               "  g.cod_especificacion, g.tipo_union, g.zona_trabajo, g.diametro, g.material," & vbCrLf &
               "  esp.cod_especificacion, tu.tipo_union, ub.cod_ubicacion, dia.diametro_pulgadas, mat.material," & vbCrLf &
               "  " & expCampo & vbCrLf &
               "ORDER BY uniones DESC, cod_area, especificacion, tipo_union, zona, diametro, material"
    End Function

    ''' <summary>
    ''' Same joins and rule test as the grouped query, but with no GROUP BY: one row per union. It
    ''' also joins the line so cod_linea can be shown, and sorts by area, isometric and union code.
    ''' </summary>
    Private Function SqlUnionesSinReglaDetalle(f As FiltroInformeEndAreas,
                                                catalogoObra As Boolean) As String
        Dim w = SqlFiltroInformeEnd(f, False)
        Dim fromSql = If(catalogoObra, SqlFromUnionesSinReglaCatalogo(f.IdAsunto), SqlFromUnionesSinReglaEnd(f.IdAsunto))
        Dim expCampo = SqlExprCampoTaller(f.IdAsunto, "ub")
        Dim litAlcance = If(catalogoObra,
                            importacion_datos_cliente.SqlLiteralLatin1("Catalogo"),
                            importacion_datos_cliente.SqlLiteralLatin1("Producido"))

        ' producida reads p. With the produced base the inner join already required a real weld
        ' date, so it is 1 on every row. With the catalogue base p is LEFT joined, so unions
        ' without a production row give 0.
        Return vbCrLf &
               "SELECT" & vbCrLf &
               "  " & litAlcance & " AS alcance," & vbCrLf &
               "  u.id_union," & vbCrLf &
               "  i.id_isometrico," & vbCrLf &
               "  " & SqlIfNullLatin1("i.cod_isometrico", "-") & " AS cod_isometrico," & vbCrLf &
               "  " & SqlIfNullLatin1("u.cod_union", "-") & " AS cod_union," & vbCrLf &
               "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
               "  " & SqlIfNullLatin1("ct.cod_circuito", "-") & " AS cod_circuito," & vbCrLf &
               "  " & SqlIfNullLatin1("l.linea", "-") & " AS cod_linea," & vbCrLf &
               "  " & expCampo & " AS campo_taller," & vbCrLf &
               "  g.cod_especificacion AS id_especificacion," & vbCrLf &
               "  g.tipo_union AS id_tipo_union," & vbCrLf &
               "  g.zona_trabajo AS id_ubicacion," & vbCrLf &
               "  g.diametro AS id_diametro," & vbCrLf &
               "  g.material AS id_material," & vbCrLf &
               "  " & SqlIfNullLatin1("esp.cod_especificacion", "-") & " AS especificacion," & vbCrLf &
               "  " & SqlIfNullLatin1("tu.tipo_union", "-") & " AS tipo_union," & vbCrLf &
               "  " & SqlIfNullLatin1("ub.cod_ubicacion", "-") & " AS zona," & vbCrLf &
               "  " & SqlIfNullLatin1("dia.diametro_pulgadas", "-") & " AS diametro," & vbCrLf &
               "  " & SqlIfNullLatin1("mat.material", "-") & " AS material," & vbCrLf &
               "  CASE WHEN p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1 THEN 1 ELSE 0 END AS producida" & vbCrLf &
               fromSql & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               SqlJoinMaterialUnionDesdeG() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "  AND " & SqlNotExistsReglaEnd(f.IdAsunto) & w & vbCrLf &
               "ORDER BY cod_area, cod_isometrico, cod_union"
    End Function

    ''' <summary>
    ''' Runs the grouped query and passes the resulting table to
    ''' PorcentajeEndSinReglaDiagnostico.EnriquecerPistaSinRegla before returning it.
    ''' </summary>
    Public Function CargarUnionesSinReglaAgrupado(f As FiltroInformeEndAreas,
                                                  catalogoObra As Boolean) As DataTable
        ' A missing filter or a non-positive asunto gives an empty DataTable with no columns, and
        ' no query runs.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Dim dt = EjecutarConsulta(SqlUnionesSinReglaAgrupado(f, catalogoObra),
                                  Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
        PorcentajeEndSinReglaDiagnostico.EnriquecerPistaSinRegla(dt, f.IdAsunto)
        Return dt
    End Function

    ''' <summary>
    ''' Per-union variant of CargarUnionesSinReglaAgrupado, with the same guard and the same
    ''' enrichment step.
    ''' </summary>
    Public Function CargarUnionesSinReglaDetalle(f As FiltroInformeEndAreas,
                                                 catalogoObra As Boolean) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Dim dt = EjecutarConsulta(SqlUnionesSinReglaDetalle(f, catalogoObra),
                                  Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
        PorcentajeEndSinReglaDiagnostico.EnriquecerPistaSinRegla(dt, f.IdAsunto)
        Return dt
    End Function

    Public Function CargarReglasDiagnosticoSinRegla(idAsunto As Integer) As DataTable
        If idAsunto <= 0 Then Return New DataTable()
        ' The INNER JOIN to gstpr_wm_end leaves out any rule whose id_end has no matching row.
        Return EjecutarConsulta(
            "SELECT r.id_especificacion, r.id_tipo_union, r.id_ubicacion, r.id_diametro, r.id_material," &
            " en.cod_end, r.porcentaje" &
            " FROM dodom_especificacion_porcentaje_end r" &
            " INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end" &
            " WHERE r.f_eliminar IS NULL AND r.id_asunto = @a",
            Sub(c) c.Parameters.AddWithValue("@a", idAsunto), 0)
    End Function

    ''' <summary>Uniones producidas (<c>#</c>) sin regla END, agrupadas por área y
    ''' campo/taller; el resto de columnas se devuelve como guión.</summary>
    Private Function SqlUnionesSinReglaEnd(f As FiltroInformeEndAreas) As String
        Dim w = SqlFiltroInformeEnd(f, False)
        Dim expCampo = SqlExprCampoTaller(f.IdAsunto, "ub")
        ' AmbitoCampoTaller is compared case-insensitively. Any value other than "UNIFICADO",
        ' Nothing included, keeps the per-campo/taller split.
        Dim esUnificado = String.Equals(f.AmbitoCampoTaller, "UNIFICADO", StringComparison.OrdinalIgnoreCase)
        ' In unified mode every row gets the literal 'Total', and SqlGrpCampoTaller receives True.
        ' Example: an area with 30 campo and 12 taller unions without a rule gives one row of 42
        ' instead of two rows.
        Dim expCampoSql = If(esUnificado,
                             importacion_datos_cliente.SqlLiteralLatin1("Total"),
                             expCampo)
        ' The dash literal fills the descriptive columns, so this grid keeps the same column
        ' layout as the detailed sin-regla grids.
        Dim sqlVacio = SqlLiteralGuionLatin1()
        ' Only unit and campo/taller are grouped, so cod_area has to depend only on the grouped
        ' unit columns.
        Return vbCrLf &
               "SELECT" & vbCrLf &
               "  i.id_contrato_unidad," & vbCrLf &
               "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
               "  " & sqlVacio & " AS cod_circuito," & vbCrLf &
               "  " & sqlVacio & " AS tecnico_calidad," & vbCrLf &
               "  " & expCampoSql & " AS campo_taller," & vbCrLf &
               "  " & sqlVacio & " AS especificacion," & vbCrLf &
               "  " & sqlVacio & " AS tipo_union," & vbCrLf &
               "  " & sqlVacio & " AS zona," & vbCrLf &
               "  " & sqlVacio & " AS diametro," & vbCrLf &
               "  COUNT(DISTINCT u.id_union) AS uniones" & vbCrLf &
               SqlFromUnionesSinReglaEnd(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "  AND " & SqlNotExistsReglaEnd(f.IdAsunto) & w & vbCrLf &
               "GROUP BY i.id_contrato_unidad, ru.cod_unidad" &
               SqlGrpCampoTaller(esUnificado, expCampo) & vbCrLf &
               "ORDER BY cod_area, campo_taller"
    End Function

    ''' <summary>
    ''' Grid agrupado de uniones sin regla END: producido real (#).
    ''' </summary>
    Public Function CargarUnionesSinReglaEnd(f As FiltroInformeEndAreas) As DataTable
        ' The same guard is repeated in CargarUnionesSinReglaAgrupado. This path passes
        ' catalogoObra False, meaning produced unions with a real weld date.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Return CargarUnionesSinReglaAgrupado(f, False)
    End Function

    ''' <summary>
    ''' Grid agrupado de uniones sin regla END: catálogo de obra con tabla
    ''' <c>gstpr_wm_datos_caracteristicas_union_generales</c> (@).
    ''' </summary>
    Public Function CargarUnionesSinReglaCatalogo(f As FiltroInformeEndAreas) As DataTable
        ' catalogoObra True uses the catalogue base, where production is optional.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Return CargarUnionesSinReglaAgrupado(f, True)
    End Function

    ''' <summary>
    ''' Uniones con tipo soldada (catálogo de obra) y sin regla
    ''' <c>dodom_especificacion_porcentaje_end</c> (@), mismos filtros de informe.
    ''' </summary>
    Public Function ContarUnionesSinReglaCatalogo(f As FiltroInformeEndAreas) As Integer
        ' A missing filter or a non-positive asunto returns 0 without querying.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return 0
        Dim dt = EjecutarConsulta(SqlCountUnionesSinReglaCatalogo(f),
                                  Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
        ' A null table, an empty result or a NULL n all become 0, so callers always get a number.
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse dt.Rows(0).IsNull("n") Then Return 0
        Return Convert.ToInt32(dt.Rows(0)("n"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Counts distinct catalogue-scope unions with no covering rule, using the same base, joins and
    ''' filter as the catalogue grid.
    ''' </summary>
    Private Function SqlCountUnionesSinReglaCatalogo(f As FiltroInformeEndAreas) As String
        Dim w = SqlFiltroInformeEnd(f, False)
        Return "SELECT COUNT(DISTINCT u.id_union) AS n " &
               SqlFromUnionesSinReglaCatalogo(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "  AND " & SqlNotExistsReglaEnd(f.IdAsunto) & w
    End Function

    ''' <summary>
    ''' Grid agrupado de uniones sin regla END: solo presencia en catálogo de obra
    ''' con tabla <c>gstpr_wm_datos_caracteristicas_union_generales</c> (@ catálogo),
    ''' sin exigir producido.
    ''' </summary>
    Private Function SqlUnionesSinReglaCatalogo(f As FiltroInformeEndAreas) As String
        Dim w = SqlFiltroInformeEnd(f, False)
        Dim expCampo = SqlExprCampoTaller(f.IdAsunto, "ub")
        Dim esUnificado = String.Equals(f.AmbitoCampoTaller, "UNIFICADO", StringComparison.OrdinalIgnoreCase)
        Dim expCampoSql = If(esUnificado,
                             importacion_datos_cliente.SqlLiteralLatin1("Total"),
                             expCampo)
        Dim sqlVacio = SqlLiteralGuionLatin1()
        Return vbCrLf &
               "SELECT" & vbCrLf &
               "  i.id_contrato_unidad," & vbCrLf &
               "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
               "  " & sqlVacio & " AS cod_circuito," & vbCrLf &
               "  " & sqlVacio & " AS tecnico_calidad," & vbCrLf &
               "  " & expCampoSql & " AS campo_taller," & vbCrLf &
               "  " & sqlVacio & " AS especificacion," & vbCrLf &
               "  " & sqlVacio & " AS tipo_union," & vbCrLf &
               "  " & sqlVacio & " AS zona," & vbCrLf &
               "  " & sqlVacio & " AS diametro," & vbCrLf &
               "  COUNT(DISTINCT u.id_union) AS uniones" & vbCrLf &
               SqlFromUnionesSinReglaCatalogo(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "  AND " & SqlNotExistsReglaEnd(f.IdAsunto) & w & vbCrLf &
               "GROUP BY i.id_contrato_unidad, ru.cod_unidad" &
               SqlGrpCampoTaller(esUnificado, expCampo) & vbCrLf &
               "ORDER BY cod_area, campo_taller"
    End Function

    ''' <summary>
    ''' Base de uniones del catálogo de obra cuyo tipo de unión cuenta como soldada
    ''' o soporte; los datos de producción (<c>p</c>) se cruzan sin obligar producido.
    ''' </summary>
    Private Function SqlFromUnionesSinReglaCatalogo(idAsunto As Integer) As String
        ' Differs from the produced base in one way: p is LEFT joined after the dimension joins
        ' instead of being required. Catalogue unions without a production row still count, and p
        ' stays available for the producida column.
        Dim sid = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return vbCrLf &
               "FROM gstpr_wm_uniones u" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL" &
               " AND i.id_asunto = " & sid & vbCrLf &
               "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)" & vbCrLf &
               "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion" & vbCrLf &
               "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
               "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro" & vbCrLf &
               "LEFT JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               SqlJoinTecnicoCalidad(idAsunto)
    End Function

    ''' <summary>
    ''' Unlike the sin-regla counts, no NOT EXISTS clause is added. The base comes from
    ''' SqlFromInformeBasicoEnd and the filter is built with True instead of False.
    ''' </summary>
    Private Function SqlCountUnionesConReglaEnd(f As FiltroInformeEndAreas) As String
        Dim w = SqlFiltroInformeEnd(f, True)
        Return "SELECT COUNT(DISTINCT u.id_union) AS n " &
               SqlFromInformeBasicoEnd(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & w
    End Function

    ''' <summary>
    ''' The produced base plus the rule test, so this counts the unions that the grouped produced
    ''' grid spreads over its rows.
    ''' </summary>
    Private Function SqlCountUnionesSinReglaEnd(f As FiltroInformeEndAreas) As String
        Dim w = SqlFiltroInformeEnd(f, False)
        Return "SELECT COUNT(DISTINCT u.id_union) AS n " &
               SqlFromUnionesSinReglaEnd(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "  AND " & SqlNotExistsReglaEnd(f.IdAsunto) & w
    End Function

    ''' <summary>Uniones #/Producido cubiertas por una regla END.</summary>
    Private Function ContarUnionesConReglaEnd(f As FiltroInformeEndAreas) As Integer
        ' Runs the covered-union count. A null table, no rows or a NULL n give 0.
        Dim dt = EjecutarConsulta(SqlCountUnionesConReglaEnd(f),
                                  Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse dt.Rows(0).IsNull("n") Then Return 0
        Return Convert.ToInt32(dt.Rows(0)("n"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Uniones #/Producido que cumplen los filtros pero no tienen regla END.</summary>
    Public Function ContarUnionesSinReglaEnd(f As FiltroInformeEndAreas) As Integer
        ' Runs the uncovered produced-union count. Empty or NULL results give 0.
        Dim dt = EjecutarConsulta(SqlCountUnionesSinReglaEnd(f),
                                  Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse dt.Rows(0).IsNull("n") Then Return 0
        Return Convert.ToInt32(dt.Rows(0)("n"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Uniones en <c>#</c> soldadas en la obra, sin contar regla END.</summary>
    Private Function SqlCountUnionesSoldadas(f As FiltroInformeEndAreas,
                                             soloProyecto As Boolean) As String
        ' With soloProyecto the report filter is dropped, so only the asunto restriction inside
        ' the FROM and join text applies. No rule test is added in either case, so covered and
        ' uncovered unions are both counted.
        Dim w = If(soloProyecto, "", SqlFiltroInformeEnd(f, False))
        Return "SELECT COUNT(DISTINCT u.id_union) AS n " &
               SqlFromUnionesSinReglaEnd(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & w
    End Function

    ''' <summary>Total del proyecto soldado en obra: producido #, no anulado y
    ''' con fecha de soldado real (sin regla END).</summary>
    Public Function ContarUnionesSoldadasProyecto(idAsunto As Integer) As Integer
        If idAsunto <= 0 Then Return 0
        ' The filter carries only IdAsunto and only @a is bound, so this works as long as the
        ' joined SQL needs no parameter other than @a.
        Dim dt = EjecutarConsulta(
            SqlCountUnionesSoldadas(New FiltroInformeEndAreas With {.IdAsunto = idAsunto}, soloProyecto:=True),
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto), 0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse dt.Rows(0).IsNull("n") Then Return 0
        Return Convert.ToInt32(dt.Rows(0)("n"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Total soldado dentro del alcance/campo/período elegido.</summary>
    Public Function ContarUnionesSoldadasAlcance(f As FiltroInformeEndAreas) As Integer
        ' Counts produced unions within the chosen filter, rule or not, with the parameters that
        ' the filter defines.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return 0
        Dim dt = EjecutarConsulta(SqlCountUnionesSoldadas(f, soloProyecto:=False),
                                  Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse dt.Rows(0).IsNull("n") Then Return 0
        Return Convert.ToInt32(dt.Rows(0)("n"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Adds up the test counts of every informe row into a summary that starts from the two union
    ''' counts passed in. Required and pending tests are also split by the campo_taller value.
    ''' </summary>
    Private Function CalcularResumenCuadroDesdeInforme(dtInf As DataTable,
                                                       unionesConRegla As Integer,
                                                       unionesSinRegla As Integer) _
        As ResumenCuadroLiberacionEnd
        Dim r As New ResumenCuadroLiberacionEnd With {
            .UnionesConRegla = unionesConRegla,
            .UnionesSinRegla = unionesSinRegla
        }
        ' With no table, the summary holds only the two union counts and every test total stays 0.
        If dtInf Is Nothing Then Return r
        ' Each row must have the ensayos_requeridos, ensayos_realizados, ensayos_pendientes and
        ' campo_taller columns, because DataRow.IsNull throws for an unknown column name. NULL
        ' values count as 0.
        For Each row As DataRow In dtInf.Rows
            r.EnsayosRequeridos += Convert.ToInt32(If(row.IsNull("ensayos_requeridos"), 0, row("ensayos_requeridos")), Globalization.CultureInfo.InvariantCulture)
            r.EnsayosRealizados += Convert.ToInt32(If(row.IsNull("ensayos_realizados"), 0, row("ensayos_realizados")), Globalization.CultureInfo.InvariantCulture)
            r.EnsayosPendientes += Convert.ToInt32(If(row.IsNull("ensayos_pendientes"), 0, row("ensayos_pendientes")), Globalization.CultureInfo.InvariantCulture)
            ' The label is trimmed and compared ignoring case. Example: rows (" taller ", req 4,
            ' pend 1) and ("Campo", req 10, pend 3) give ReqTaller 4, PendTaller 1, ReqCampo 10,
            ' PendCampo 3 and EnsayosRequeridos 14.
            Dim tall = Convert.ToString(If(row.IsNull("campo_taller"), "", row("campo_taller")), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim req = Convert.ToInt32(If(row.IsNull("ensayos_requeridos"), 0, row("ensayos_requeridos")), Globalization.CultureInfo.InvariantCulture)
            Dim pend = Convert.ToInt32(If(row.IsNull("ensayos_pendientes"), 0, row("ensayos_pendientes")), Globalization.CultureInfo.InvariantCulture)
            ' Rows with any other label, such as the unified 'Total', only add to the overall
            ' totals.
            If String.Equals(tall, "Campo", StringComparison.OrdinalIgnoreCase) Then
                r.ReqCampo += req
                r.PendCampo += pend
            ElseIf String.Equals(tall, "Taller", StringComparison.OrdinalIgnoreCase) Then
                r.ReqTaller += req
                r.PendTaller += pend
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' Carga el cuadro de liberación END. Con carga rápida usa el ámbito-estado
    ''' (tablas materializadas); si no hay datos, consulta las uniones en vivo.
    ''' El detalle, las combinaciones y el grid sin-regla solo se cargan bajo demanda.
    ''' </summary>
    Public Function CargarCuadroLiberacionEnd(f As FiltroInformeEndAreas,
                                              Optional cfg As PorcentajeEndAsuntoConsultas.ConfigLiberacionEnd = Nothing,
                                              Optional cargarGridSinRegla As Boolean = False,
                                              Optional cargarDetalle As Boolean = False,
                                              Optional cargarCombinaciones As Boolean = False,
                                              Optional cargaRapida As Boolean = True) As CuadroLiberacionEndDatos
        ' Every table field starts as an empty DataTable, so the early return below still hands
        ' back non-null tables.
        Dim result As New CuadroLiberacionEndDatos With {
            .Detalle = New DataTable(),
            .PivotAmbito = New DataTable(),
            .ResumenEnd = New DataTable(),
            .Combinaciones = New DataTable(),
            .SinRegla = New DataTable(),
            .Resumen = New ResumenCuadroLiberacionEnd(),
            .CodEnds = New List(Of String)()
        }
        ' A missing filter or a non-positive asunto returns the empty result, without AmbitoPivot,
        ' NivelDrill or OrigenCarga set.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return result
        ' When no configuration is passed it is loaded from the asunto. existeTabAmbitoPorCT is
        ' True only when that configuration says "SEPARADO", ignoring case.
        If cfg Is Nothing Then cfg = PorcentajeEndAsuntoConsultas.CargarConfigLiberacionEnd(f.IdAsunto)
        Dim existeTabAmbitoPorCT As Boolean = cfg IsNot Nothing AndAlso
            String.Equals(cfg.AmbitoCampoTaller, "SEPARADO", StringComparison.OrdinalIgnoreCase)

        Dim tDet As DataTable = Nothing
        Dim tAmbito As DataTable = Nothing
        Dim tCombinaciones As DataTable = Nothing
        Dim tSinRegla As DataTable = Nothing
        ' -1 marks that the uncovered count was not computed. It stays -1 on the fast path without
        ' the grid, and CalcularKpisDesdeInforme receives it as is.
        Dim unionesSinRegla As Integer = -1
        Dim uniones As Integer = 0
        Dim unionesSoldadas As Integer = 0

        ' The pivot scope and the drill-level title depend only on the filter, so they are set
        ' before any query runs.
        Dim ambitoPivot = PorcentajeEndLiberacionPivot.ResolverAmbitoPivotDrill(f)
        result.AmbitoPivot = ambitoPivot
        result.NivelDrill = PorcentajeEndLiberacionPivot.TituloNivelDrill(f)
        ' Materialized ambito-estado data is used only when fast loading is requested, the filter
        ' allows it and the asunto has such data.
        Dim usarAmbitoEstado = cargaRapida AndAlso
            PuedeUsarCuadroAmbitoEstado(f) AndAlso
            AmbitoEstadoTieneDatos(f.IdAsunto)
        Dim origenCarga = "agregado_vivo"

        If usarAmbitoEstado Then
            tAmbito = CargarInformePivotDesdeAmbitoEstado(f)
            ' An empty or missing materialized pivot falls back to the live path, and origenCarga
            ' stays "agregado_vivo".
            If tAmbito Is Nothing OrElse tAmbito.Rows.Count = 0 Then
                usarAmbitoEstado = False
                tAmbito = Nothing
            Else
                origenCarga = "ambito_estado"
            End If
        End If

        ' Parallel.Invoke waits for every delegate before it returns, and each delegate writes a
        ' different local, so the locals are read only after all of them finish. If any delegate
        ' throws, Parallel.Invoke throws an AggregateException.
        If cargarGridSinRegla Then
            If usarAmbitoEstado Then
                ' Fast path with the grid: the pivot is already loaded, so only the sin-regla grid
                ' and the three counts run. Detail and combinations are not loaded here even when
                ' requested.
                System.Threading.Tasks.Parallel.Invoke(
                    Sub()
                        Dim csUni = SqlUnionesSinReglaAgrupado(f, catalogoObra:=False)
                        tSinRegla = EjecutarConsulta(csUni, Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
                        PorcentajeEndSinReglaDiagnostico.EnriquecerPistaSinRegla(tSinRegla, f.IdAsunto)
                    End Sub,
                    Sub() unionesSinRegla = ContarUnionesSinReglaEnd(f),
                    Sub() uniones = ContarUnionesConReglaEnd(f),
                    Sub() unionesSoldadas = ContarUnionesSoldadasAlcance(f))
            Else
                ' Live path with the grid: the per-area informe, the counts, the grid, and the
                ' optional detail and combination queries all run at the same time.
                System.Threading.Tasks.Parallel.Invoke(
                    Sub()
                        If cargarDetalle Then
                            tDet = EjecutarConsulta(
                                SqlDetalleCuadroLiberacionEnd(f), Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
                        End If
                    End Sub,
                    Sub() tAmbito = CargarInformeEndPorAreas(f),
                    Sub() unionesSoldadas = ContarUnionesSoldadasAlcance(f),
                    Sub()
                        If cargarCombinaciones Then
                            tCombinaciones = EjecutarConsulta(
                                SqlInformeEndPorCombinacion(f), Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
                        End If
                    End Sub,
                    Sub()
                        Dim csUni = SqlUnionesSinReglaAgrupado(f, catalogoObra:=False)
                        tSinRegla = EjecutarConsulta(csUni, Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
                        PorcentajeEndSinReglaDiagnostico.EnriquecerPistaSinRegla(tSinRegla, f.IdAsunto)
                    End Sub,
                    Sub() unionesSinRegla = ContarUnionesSinReglaEnd(f),
                    Sub() uniones = ContarUnionesConReglaEnd(f))
            End If
        Else
            ' Fast path without the grid: no further query runs. uniones and unionesSoldadas stay
            ' 0 and the uncovered count stays -1.
            If usarAmbitoEstado Then
                unionesSinRegla = -1
            Else
                ' Live path without the grid: the same work as the live grid branch, except the
                ' sin-regla grid.
                System.Threading.Tasks.Parallel.Invoke(
                    Sub()
                        If cargarDetalle Then
                            tDet = EjecutarConsulta(
                                SqlDetalleCuadroLiberacionEnd(f), Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
                        End If
                    End Sub,
                    Sub() tAmbito = CargarInformeEndPorAreas(f),
                    Sub() unionesSoldadas = ContarUnionesSoldadasAlcance(f),
                    Sub()
                        If cargarCombinaciones Then
                            tCombinaciones = EjecutarConsulta(
                                SqlInformeEndPorCombinacion(f), Sub(cmd) AsignarParamsInformeEnd(cmd, f), 0)
                        End If
                    End Sub,
                    Sub() unionesSinRegla = ContarUnionesSinReglaEnd(f),
                    Sub() uniones = ContarUnionesConReglaEnd(f))
                ' An explicit empty grid table, so SinRegla is never Nothing on this path.
                tSinRegla = New DataTable()
            End If
        End If

        result.OrigenCarga = origenCarga
        ' Tables that were not loaded fall back to empty DataTables before they reach the pivot
        ' builders.
        result.Detalle = If(tDet, New DataTable())
        Dim pivotAmbSource As DataTable = If(tAmbito, New DataTable())
        result.Combinaciones = If(tCombinaciones, New DataTable())
        ' END codes are resolved from the detail and the pivot source together, and the pivot and
        ' per-END summary are then built with that same list, so their columns line up.
        result.CodEnds = PorcentajeEndLiberacionPivot.ResolverCodEnds(result.Detalle, f.IdAsunto, pivotAmbSource)
        result.PivotAmbito = PorcentajeEndLiberacionPivot _
            .ConstruirPivotDesdeInforme(pivotAmbSource, result.CodEnds, ambitoPivot, existeTabAmbitoPorCT)
        result.ResumenEnd = PorcentajeEndLiberacionPivot _
            .ConstruirResumenPorEndDesdeInforme(pivotAmbSource, result.CodEnds)
        result.SinRegla = If(tSinRegla, New DataTable())
        ' The KPIs come from the pivot source and the two counts. On the fast path without the
        ' grid these are 0 and -1.
        result.Resumen = PorcentajeEndLiberacionPivot.CalcularKpisDesdeInforme(pivotAmbSource, uniones, unionesSinRegla)
        ' When no covered count came out positive, the distinct unions in Detalle are counted
        ' instead. Detalle is empty unless cargarDetalle was set on a live path.
        If result.Resumen.UnionesConRegla <= 0 Then
            result.Resumen.UnionesConRegla = PorcentajeEndLiberacionPivot.ContarUnionesDistintasDetalle(result.Detalle)
        End If
        ' Analisis is always left as Nothing here.
        result.Analisis = Nothing
        Return result
    End Function

    Public Function CargarResumenCuadroLiberacionEnd(f As FiltroInformeEndAreas) As ResumenCuadroLiberacionEnd
        ' Fast load with no grid, detail or combinations. When materialized data exists no count
        ' query runs, so the summary is computed with uniones 0 and an uncovered count of -1.
        Return CargarCuadroLiberacionEnd(f, Nothing, False, False, False, True).Resumen
    End Function

End Module
