' Builds and runs the MySQL queries behind the materials-control view of one asunto, and writes
' the user's decisions: line closures and destinations assigned by tag. Every line-level query
' takes its FROM from SqlFrom, which unions the consolidated need and availability keys
' (isometric, spool, material) into k and left-joins closures, catalog data and welding progress.
' SqlWhere then applies a FiltroMateriales. The shared fragments, SqlEstado above all, make the
' list, the per-isometric summary and the metrics classify each line the same way. Reads go
' through Ejecutar into a DataTable, and writes go through EjecutarComando, which returns the
' affected-row count; each call opens and closes its own Conexion. Numbers and fixed texts are
' inlined through Num and SqlLit, while free-text decisions (tags, reasons, author) travel as
' command parameters.
Imports MySqlConnector
Imports System.Globalization
Imports System.Text

''' <summary>
''' The Private ReadOnly SQL fragments below are built once, when the module initialises. They name
''' the aliases k, g, d, ci, ap, sp, i, t, m, dia, dia2, sch, rat and ud, which exist only in the
''' text SqlFrom produces, so they work only in queries whose FROM comes from SqlFrom.
''' </summary>
Public Module ControlMaterialesConsultas

    ''' <summary>
    ''' Modelo de consultas de la vista de Control de Materiales.
    '''
    ''' ESTE MODELO NO CONSOLIDA NADA. Solo lee la necesidad y la disponibilidad
    ''' consolidadas del asunto. Los cálculos de la vista (estado, restante, etc.)
    ''' van AQUÍ, centralizados, para poder cambiarlos sin tocar la pantalla.
    ''' Reconsolidar es invocar al procedimiento sp_cm_reconsolidar, nunca duplicar
    ''' su lógica.
    ''' </summary>
    Public Const EstadoPendiente As String = "pendiente"
    ''' <summary>
    ''' These three texts are both what SqlEstado returns and what the Estados filter list holds.
    ''' CargarEstados offers exactly these three, and SqlWhere drops the state filter when all three
    ''' are chosen, so any new state must be added in all three places.
    ''' </summary>
    Public Const EstadoParcial As String = "parcial"
    Public Const EstadoCompleto As String = "completo"

    ''' <summary>
    ''' Display labels produced in SQL when a line has no isometric or no spool. They are also
    ''' returned by CargarIsometricos as filter codes, so they must not collide with a real
    ''' isometric or spool code.
    ''' </summary>
    Public Const SinAsignar As String = "(sin asignar)"
    Public Const SinSpool As String = "(sin spool)"

    ' Materiales siempre se muestran en unidad de material cliente.
    Private ReadOnly SqlVacio As String = SqlLit("")
    ''' <summary>
    ''' d is the availability row for the line's key. It is absent when the key exists only in the
    ''' need, and the fallback then makes the line count as nothing served.
    ''' </summary>
    Private ReadOnly SqlServido As String = "IFNULL(d.cantidad, 0)"
    ''' <summary>
    ''' g is the need row for the key. It is absent when material was served but never required, and
    ''' then the required quantity is taken as 0.
    ''' </summary>
    Private ReadOnly SqlNecesario As String = "IFNULL(g.cantidad, 0)"
    ''' <summary>
    ''' The class is taken from the need first and from availability second, because either side may
    ''' be missing for a given key. It can still be NULL when both sides have none.
    ''' </summary>
    Private ReadOnly SqlClase As String = "COALESCE(g.clase, d.clase)"
    ''' <summary>
    ''' The unit follows the same need-first rule. SqlConsumido relies on it to decide whether a
    ''' line is measured in metres.
    ''' </summary>
    Private ReadOnly SqlUnidad As String = "COALESCE(g.unidad, d.unidad)"
    ''' <summary>
    ''' The asunto's latest live import (alias im), the one sp_cm_reconsolidar totals.
    ''' </summary>
    Private ReadOnly SqlImportVigente As String = "(SELECT im2.id_import FROM DodoM_cm_import im2 WHERE im2.id_asunto = im.id_asunto AND im2.f_eliminar IS NULL ORDER BY IFNULL(im2.f_generacion, im2.f_crear) DESC, im2.id_import DESC LIMIT 1)"

    ''' <summary>
    ''' A line with isometric id 0 shows the "sin asignar" label. So does a non-zero id whose
    ''' isometric row is deleted or missing, because the left join to i then yields a NULL code.
    ''' </summary>
    Private ReadOnly SqlColIsometrico As String =
        "IF(k.id_isometrico = 0, " & SqlLit(SinAsignar) &
        ", IFNULL(CONVERT(i.cod_isometrico USING latin1), " & SqlLit(SinAsignar) & "))"
    ''' <summary>
    ''' Same rule for spools: id 0, or a spool row that is deleted or missing, shows the "sin spool"
    ''' label.
    ''' </summary>
    Private ReadOnly SqlColSpool As String =
        "IF(k.id_spool = 0, " & SqlLit(SinSpool) &
        ", IFNULL(CONVERT(t.cod_tramo USING latin1), " & SqlLit(SinSpool) & "))"

    ' Características técnicas del material para columnas de detalle
    ' (los nulls pasan a cadena vacía).
    Private ReadOnly SqlColsCaracteristicas As String =
        "IFNULL(CONVERT(dia.diametro_pulgadas USING latin1), " & SqlVacio & ") AS diametro, " &
        "IFNULL(CONVERT(dia2.diametro_pulgadas USING latin1), " & SqlVacio & ") AS dn_menor, " &
        "IFNULL(CONVERT(sch.`schedule` USING latin1), " & SqlVacio & ") AS sch, " &
        "IFNULL(CONVERT(rat.rating USING latin1), " & SqlVacio & ") AS rating,"

    ' Cerrada = decisión humana. ap.* = extremos/uniones aplicados (sale del
    ' seguimiento de soldadura de las uniones).
    Private ReadOnly SqlCerrada As String = "ci.id_cierre IS NOT NULL"
    ''' <summary>
    ''' ap comes from SqlJoinAplicado: the number of union ends configured with this material on
    ''' this isometric and spool. Keys with no such ends get 0.
    ''' </summary>
    Private ReadOnly SqlAplicado As String = "IFNULL(ap.extremos, 0)"

    ' Un spool soldado dicta que todo su material está consumido, sin mirar
    ' por qué las cantidades de servido y necesario pudieron diferir.
    Private ReadOnly SqlSpoolSoldado As String =
            "(IFNULL(sp.uniones, 0) > 0 AND IFNULL(sp.soldadas, 0) >= IFNULL(sp.uniones, 0))"

    ' Lo consumido va en metros cuando el material es tubo (ud = 'M') y en
    ' extremos soldados en cualquier otra unidad.
    Private ReadOnly SqlConsumido As String =
                "IF(CONVERT(IFNULL(" & SqlUnidad & ", '') USING latin1) = CONVERT('M' USING latin1), " &
                    "IF(" & SqlSpoolSoldado & ", " & SqlNecesario & ", 0), " &
                    "IFNULL(ap.extremos_soldados, 0))"

    ''' <summary>
    ''' The branches are tried in order, so a closed line is always complete whatever its
    ''' quantities. Worked cases: need 5, served 0, closed gives completo; need 0, served 3 gives
    ''' completo; need 10, served 12 gives completo; need 10, served 4 gives parcial; need 0, served
    ''' 0 gives pendiente. The same expression is pasted into SELECT, SUM, HAVING and WHERE, so
    ''' every query classifies lines the same way.
    ''' </summary>
    Private ReadOnly SqlEstado As String =
            "CASE WHEN " & SqlCerrada & " THEN " & SqlLit(EstadoCompleto) &
            " WHEN " & SqlNecesario & " <= 0 AND " & SqlServido & " > 0 THEN " & SqlLit(EstadoCompleto) &
            " WHEN " & SqlNecesario & " > 0 AND " & SqlServido & " >= " & SqlNecesario & " THEN " & SqlLit(EstadoCompleto) &
            " WHEN " & SqlServido & " > 0 THEN " & SqlLit(EstadoParcial) &
            " ELSE " & SqlLit(EstadoPendiente) & " END"

    ''' <summary>
    ''' Lista de material del ámbito: estado puntual por línea (necesidad servida
    ''' por la disponibilidad) más el detalle de aplicado/consumido vivo.
    ''' </summary>
    Public Function ConsultarLineas(f As FiltroMateriales) As DataTable
        ' A null filter or a non-positive asunto returns an empty DataTable without columns, so
        ' callers that read columns by name must handle a table with no schema.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable

        Dim sb As New StringBuilder
        sb.AppendLine("SELECT")
        ' Clave de la línea: id_necesidad es el PK de la necesidad cliente.
        sb.AppendLine("  IFNULL(g.id_necesidad, 0) AS id_linea,")
        ' Destino canónico de la línea (clave de la necesidad resuelta).
        sb.AppendLine("  k.id_isometrico AS id_isometrico,")
        ' The three raw ids are returned alongside the labels so the screen can build the
        ' ClaveLinea triples that CerrarLineas and ReabrirLineas expect. id_linea alone does not
        ' identify a closure.
        sb.AppendLine("  k.id_spool AS id_spool,")
        sb.AppendLine("  k.id_material AS id_material,")
        ' The work unit is reached through the isometric and its contract unit. Lines without a
        ' live isometric therefore get the empty fallback.
        sb.AppendLine("  IFNULL(CONVERT(ud.cod_unidad USING latin1), " & SqlVacio & ") AS unidad_obra,")
        sb.AppendLine("  " & SqlColIsometrico & " AS isometrico,")
        sb.AppendLine("  " & SqlColSpool & " AS spool,")
        sb.AppendLine("  IFNULL(CONVERT(m.cod_material_cliente USING latin1), " & SqlVacio & ") AS material,")
        sb.AppendLine("  IFNULL(CONVERT(m.descripcion USING latin1), " & SqlVacio & ") AS descripcion,")
        sb.AppendLine("  IFNULL(CONVERT(m.tipo_pieza USING latin1), " & SqlVacio & ") AS tipo_pieza,")
        ' Unlike the other text columns, the class is not passed through IFNULL and can come back
        ' as DBNull.
        sb.AppendLine("  CONVERT(" & SqlClase & " USING latin1) AS clase,")
        ' The characteristics fragment ends with its own trailing comma, so the next column has to
        ' follow directly without adding one.
        sb.AppendLine("  " & SqlColsCaracteristicas)
        sb.AppendLine("  IFNULL(CONVERT(" & SqlUnidad & " USING latin1), " & SqlVacio & ") AS ud,")
        sb.AppendLine("  ROUND(" & SqlNecesario & ", 2) AS necesario,")
        sb.AppendLine("  ROUND(" & SqlServido & ", 2) AS servido,")
        ' The outstanding quantity is clamped at zero before rounding. For example, need 10 and
        ' served 12 gives 0, not -2, so over-supply never shows as a negative pending amount.
        sb.AppendLine("  ROUND(GREATEST(" & SqlNecesario & " - " & SqlServido & ", 0), 2) AS pendiente,")
        sb.AppendLine("  " & SqlAplicado & " AS aplicado,")
        ' For lines in metres, consumed equals the whole need once the spool is fully welded and 0
        ' before that. For any other unit it is the count of welded union ends for that material.
        sb.AppendLine("  ROUND(" & SqlConsumido & ", 2) AS consumido,")
        sb.AppendLine("  " & SqlEstado & " AS estado,")
        ' cerrada holds a display text rather than a boolean, so code that checks whether a line
        ' is closed should use SqlCerrada in SQL, not this column.
        sb.AppendLine("  IF(" & SqlCerrada & ", " & SqlLit("Sí") & ", " & SqlVacio & ") AS cerrada,")
        sb.AppendLine("  IFNULL(CONVERT(ci.motivo USING latin1), " & SqlVacio & ") AS motivo_cierre")
        ' FROM and joins come from SqlFrom and the filter conditions from SqlWhere, in that order.
        ' SqlWhere's conditions use aliases declared only by SqlFrom.
        sb.AppendLine(SqlFrom(f.IdAsunto))
        sb.AppendLine(SqlWhere(f))
        ' Sorting is by the output labels, so the "sin asignar" and "sin spool" rows sort
        ' alphabetically among the real codes.
        sb.AppendLine("ORDER BY isometrico, spool, material")

        Return Ejecutar(sb.ToString)
    End Function

    ''' <summary>
    ''' Consolidado en formato isométrico: por cada isométrico qué porcentaje
    ''' de sus líneas están completas.
    ''' </summary>
    Public Function ConsultarPorIsometrico(f As FiltroMateriales) As DataTable
        ' Same guard as ConsultarLineas: an empty table without columns.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable

        Dim sb As New StringBuilder
        sb.AppendLine("SELECT")
        ' Destino canónico del isométrico (clave de la necesidad resuelta).
        sb.AppendLine("  k.id_isometrico AS id_isometrico,")
        sb.AppendLine("  IFNULL(CONVERT(ud.cod_unidad USING latin1), " & SqlVacio & ") AS unidad_obra,")
        sb.AppendLine("  " & SqlColIsometrico & " AS isometrico,")
        ' NULLIF turns spool id 0 into NULL, which COUNT DISTINCT ignores. Spools 0, 5, 5 and 7
        ' count as 2.
        sb.AppendLine("  COUNT(DISTINCT NULLIF(k.id_spool, 0)) AS spools,")
        sb.AppendLine("  COUNT(*) AS lineas,")
        ' In MySQL a comparison yields 1 or 0, so summing it counts the matching lines. This and
        ' the two sums below always add up to lineas.
        sb.AppendLine("  SUM(" & SqlEstado & " = " & SqlLit(EstadoCompleto) & ") AS completas,")
        sb.AppendLine("  SUM(" & SqlEstado & " = " & SqlLit(EstadoParcial) & ") AS parciales,")
        sb.AppendLine("  SUM(" & SqlEstado & " = " & SqlLit(EstadoPendiente) & ") AS pendientes,")
        ' COUNT(*) is at least 1 in any group, so the division cannot hit zero. For example, 3
        ' complete lines out of 8 gives 37.5.
        sb.AppendLine("  ROUND(100 * SUM(" & SqlEstado & " = " & SqlLit(EstadoCompleto) & ") / COUNT(*), 1) AS pct_completo")
        sb.AppendLine(SqlFrom(f.IdAsunto))
        sb.AppendLine(SqlWhere(f))
        ' Grouping also by the aliases that depend on the isometric keeps one row per isometric.
        ' All lines with isometric id 0 form a single "sin asignar" group.
        sb.AppendLine("GROUP BY k.id_isometrico, unidad_obra, isometrico")
        ' The least-complete isometrics come first.
        sb.AppendLine("ORDER BY pct_completo, isometrico")

        Return Ejecutar(sb.ToString)
    End Function

    ''' <summary>
    ''' Líneas que no se han podido identificar y no se ven en la vista (sin
    ''' material o sin isométrico). La resolución ya la dio la importación;
    ''' aquí solo se lee.
    ''' </summary>
    Public Function ConsultarExcepciones(f As FiltroMateriales) As DataTable
        ' Same guard as the other list queries.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable

        Dim sb As New StringBuilder
        sb.AppendLine("SELECT")
        ' Here id_linea is the import-line id, not the need id that ConsultarLineas returns under
        ' the same column name.
        sb.AppendLine("  l.id_import_linea AS id_linea,")
        sb.AppendLine("  IFNULL(CONVERT(l.documento USING latin1), " & SqlVacio & ") AS documento,")
        ' The import's short description is exposed as the reparto column.
        sb.AppendLine("  IFNULL(CONVERT(l.short_desc USING latin1), " & SqlVacio & ") AS reparto,")
        sb.AppendLine("  IFNULL(CONVERT(l.cod_isometrico USING latin1), " & SqlVacio & ") AS isometrico,")
        sb.AppendLine("  IFNULL(CONVERT(l.cod_spool USING latin1), " & SqlVacio & ") AS spool,")
        sb.AppendLine("  IFNULL(CONVERT(l.tag USING latin1), " & SqlVacio & ") AS tag,")
        sb.AppendLine("  IFNULL(CONVERT(l.cod_material USING latin1), " & SqlVacio & ") AS material,")
        sb.AppendLine("  IFNULL(CONVERT(m.descripcion USING latin1), " & SqlVacio & ") AS descripcion,")
        sb.AppendLine("  CONVERT(l.clase USING latin1) AS clase,")
        sb.AppendLine("  ROUND(IFNULL(l.cant_necesaria, 0), 2) AS necesario,")
        sb.AppendLine("  ROUND(IFNULL(l.cant_servida, 0), 2) AS servido,")
        sb.AppendLine("  IFNULL(CONVERT(l.unidad USING latin1), " & SqlVacio & ") AS ud,")
        ' The reason text is derived from the resolution code recorded at import. The WHERE below
        ' keeps only the two resolutions named here.
        sb.AppendLine("  CASE l.resolucion")
        sb.AppendLine("    WHEN " & SqlLit("sin_material") & " THEN " & SqlLit("El material no está en el catálogo del cliente"))
        sb.AppendLine("    WHEN " & SqlLit("sin_isometrico") & " THEN " & SqlLit("Entrega identificada solo por tag: falta asignar destino"))
        sb.AppendLine("    ELSE " & SqlLit("Revisar"))
        sb.AppendLine("  END AS motivo")
        sb.AppendLine("FROM DodoM_cm_import_linea l")
        ' Only the latest live import's lines, the one sp_cm_reconsolidar totals.
        sb.AppendLine("INNER JOIN DodoM_cm_import im ON im.id_import = l.id_import AND im.f_eliminar IS NULL AND im.id_import = " & SqlImportVigente)
        sb.AppendLine("LEFT JOIN gstpr_prod_list_material_cliente m ON m.id_material = l.id_material AND m.f_eliminar IS NULL")
        ' The asunto is matched on the import, because import lines carry no asunto of their own.
        sb.AppendLine("WHERE im.id_asunto = " & Num(f.IdAsunto))
        sb.AppendLine("  AND l.resolucion IN (" & SqlLit("sin_material") & ", " & SqlLit("sin_isometrico") & ")")
        ' Of the filter fields, only Clases and Texto apply here. Unidades, Isometricos, Spools,
        ' Materiales, TiposPieza, UnidadesMedida and Estados are ignored for exceptions.
        If f.Clases.Count > 0 Then
            ' l.clase conserva el literal exacto de la lista de materiales del reparto.
            sb.AppendLine("  AND CONVERT(l.clase USING latin1) IN (" & ListaTexto(f.Clases) & ")")
        End If
        ' The text search runs over the raw import codes and the tag, whereas SqlWhere searches
        ' the resolved isometric, spool, material code and description.
        Dim txt As String = If(f.Texto, "").Trim()
        If txt <> "" Then
            ' The user text is wrapped in % for a contains-match and escaped by SqlLit. LIKE
            ' wildcards typed by the user, such as % or _, still act as wildcards.
            Dim lit As String = SqlLit("%" & txt & "%")
            sb.AppendLine("  AND (CONVERT(IFNULL(l.cod_isometrico, '') USING latin1) LIKE " & lit &
                          " OR CONVERT(IFNULL(l.cod_spool, '') USING latin1) LIKE " & lit &
                          " OR CONVERT(IFNULL(l.tag, '') USING latin1) LIKE " & lit &
                          " OR CONVERT(IFNULL(l.cod_material, '') USING latin1) LIKE " & lit & ")")
        End If
        ' Sorting by the reason text groups missing-material lines apart from lines that only lack
        ' a destination.
        sb.AppendLine("ORDER BY motivo, isometrico, spool, material")

        Return Ejecutar(sb.ToString)
    End Function

    ''' <summary>
    ''' Contadores de comprobación. Las líneas salen del consolidado filtrado (las
    ''' mismas que lista la pestaña Lista, con sus estados puntuales). "Fuera de
    ''' ámbito" son las líneas descartadas al importar los documentos.
    ''' </summary>
    Public Function ConsultarMetricas(f As FiltroMateriales) As Metricas
        ' A Metricas with every counter at zero is returned for invalid input, and also when the
        ' query yields no row.
        Dim m As New Metricas
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return m

        Dim sb As New StringBuilder
        sb.AppendLine("SELECT")
        sb.AppendLine("  COUNT(*) AS lineas,")
        sb.AppendLine("  SUM(" & SqlEstado & " = " & SqlLit(EstadoCompleto) & ") AS completas,")
        sb.AppendLine("  SUM(" & SqlEstado & " = " & SqlLit(EstadoParcial) & ") AS parciales,")
        sb.AppendLine("  SUM(" & SqlEstado & " = " & SqlLit(EstadoPendiente) & ") AS pendientes,")
        ' Isometric id 0 is excluded from the count, while COUNT DISTINCT on material below has no
        ' such exclusion.
        sb.AppendLine("  COUNT(DISTINCT NULLIF(k.id_isometrico, 0)) AS isos,")
        sb.AppendLine("  COUNT(DISTINCT NULLIF(k.id_spool, 0)) AS spools,")
        sb.AppendLine("  COUNT(DISTINCT k.id_material) AS materiales,")
        ' Counts lines that have a closure row, whatever their quantities.
        sb.AppendLine("  SUM(" & SqlCerrada & ") AS cerradas,")
        sb.AppendLine("  ROUND(SUM(" & SqlNecesario & "), 2) AS necesario,")
        sb.AppendLine("  ROUND(SUM(" & SqlServido & "), 2) AS servido,")
        ' aplicado is a count of union ends and is summed without rounding, which matches its
        ' Integer field in Metricas.
        sb.AppendLine("  SUM(" & SqlAplicado & ") AS aplicado,")
        sb.AppendLine("  ROUND(SUM(" & SqlConsumido & "), 2) AS consumido")
        sb.AppendLine(SqlFrom(f.IdAsunto))
        sb.AppendLine(SqlWhere(f))

        ' An aggregate without GROUP BY returns exactly one row even when nothing matches. In that
        ' case lineas is 0 and the SUM columns are NULL, which Ent and Dec read as 0.
        Dim dt0 As DataTable = Ejecutar(sb.ToString)
        If dt0.Rows.Count = 0 Then Return m

        Dim r0 As DataRow = dt0.Rows(0)
        m.Lineas = Ent(r0, "lineas")
        m.LineasCompletas = Ent(r0, "completas")
        m.LineasParciales = Ent(r0, "parciales")
        m.LineasPendientes = Ent(r0, "pendientes")
        m.Isometricos = Ent(r0, "isos")
        m.Spools = Ent(r0, "spools")
        m.Materiales = Ent(r0, "materiales")
        m.CantNecesaria = Dec(r0, "necesario")
        m.CantServida = Dec(r0, "servido")
        m.CantAplicada = Ent(r0, "aplicado")
        m.CantConsumida = Dec(r0, "consumido")
        m.LineasCerradas = Ent(r0, "cerradas")
        ' Complete isometrics need a grouped subquery, so they are counted in a second round trip
        ' that uses the same filters.
        m.IsometricosCompletos = ContarIsometricosCompletos(f)
        ' Out-of-scope lines are counted for the whole asunto only. No filter field affects this
        ' number.
        m.LineasFueraAmbito = ContarFueraAmbito(f.IdAsunto)
        Return m
    End Function

    ''' <summary>Líneas descartadas por quedar fuera del ámbito al importar.</summary>
    Private Function ContarFueraAmbito(idAsunto As Integer) As Integer
        ' Counts lines marked fuera_ambito across every non-deleted import of the asunto, joining
        ' each line to its import to reach the asunto.
        Dim dt As DataTable = Ejecutar(
            "SELECT COUNT(*) AS n " &
            "FROM DodoM_cm_import_linea l " &
            "INNER JOIN DodoM_cm_import im ON im.id_import = l.id_import AND im.f_eliminar IS NULL " &
            "WHERE im.id_asunto = " & Num(idAsunto) &
            " AND l.resolucion = " & SqlLit("fuera_ambito"))
        ' Defensive: a COUNT query without GROUP BY returns one row, but an empty result still
        ' maps to 0.
        If dt.Rows.Count = 0 Then Return 0
        Return Ent(dt.Rows(0), "n")
    End Function

    ''' <summary>
    ''' El isométrico cuenta como completo cuando todas sus líneas (con los filtros
    ''' vigentes) están completas: no le queda ninguna línea pendiente ni parcial.
    ''' </summary>
    Private Function ContarIsometricosCompletos(f As FiltroMateriales) As Integer
        ' Counts isometrics in a derived table so the per-group HAVING test can be applied first.
        ' The filters apply, so an isometric whose visible lines are all complete counts even if
        ' filtered-out lines are not.
        Dim sb As New StringBuilder
        sb.AppendLine("SELECT COUNT(*) AS n FROM (")
        sb.AppendLine("  SELECT k.id_isometrico")
        sb.AppendLine(SqlFrom(f.IdAsunto))
        sb.AppendLine(SqlWhere(f))
        sb.AppendLine("  GROUP BY k.id_isometrico")
        ' An isometric qualifies only when no line has a state other than complete. States
        ' complete, complete, partial give a sum of 1, so it does not qualify. Id 0 is never
        ' counted.
        sb.AppendLine("  HAVING k.id_isometrico <> 0 AND SUM(" & SqlEstado & " <> " & SqlLit(EstadoCompleto) & ") = 0")
        sb.AppendLine(") t")

        ' The outer COUNT(*) always yields one row, read as an integer.
        Dim dt As DataTable = Ejecutar(sb.ToString)
        If dt.Rows.Count = 0 Then Return 0
        Return Ent(dt.Rows(0), "n")
    End Function

    ''' <summary>
    ''' Catálogo de materiales del ámbito: una fila por material cliente, con sus
    ''' características técnicas, su familia de pieza y las líneas/cantidad
    ''' agregadas. Alimenta la pestaña "Materiales".
    ''' </summary>
    Public Function ConsultarCatalogoMateriales(idAsunto As Integer) As DataTable
        ' Takes only the asunto: the catalog ignores every filter field and covers all
        ' consolidated lines.
        If idAsunto <= 0 Then Return New DataTable

        Dim sb As New StringBuilder
        sb.AppendLine("SELECT")
        sb.AppendLine("  k.id_material AS id_material,")
        sb.AppendLine("  IFNULL(CONVERT(m.cod_material_cliente USING latin1), " & SqlVacio & ") AS material,")
        sb.AppendLine("  IFNULL(CONVERT(m.descripcion USING latin1), " & SqlVacio & ") AS descripcion,")
        sb.AppendLine("  IFNULL(CONVERT(m.tipo_pieza USING latin1), " & SqlVacio & ") AS tipo_pieza,")
        ' familia comes from the per-material attributes table, joined in SqlFrom without a
        ' deletion check.
        sb.AppendLine("  IFNULL(CONVERT(atr.familia USING latin1), " & SqlVacio & ") AS familia,")
        sb.AppendLine("  " & SqlColsCaracteristicas)
        sb.AppendLine("  IFNULL(CONVERT(" & SqlUnidad & " USING latin1), " & SqlVacio & ") AS ud,")
        sb.AppendLine("  COUNT(*) AS lineas,")
        ' Only the need is totalled here. Served quantities are not part of the catalog.
        sb.AppendLine("  ROUND(SUM(" & SqlNecesario & "), 2) AS necesario")
        sb.AppendLine(SqlFrom(idAsunto))
        ' The GROUP BY lists every non-aggregated output column. A material whose unit or
        ' characteristics differ between its lines (the unit can come from need or availability)
        ' yields one row per distinct combination.
        sb.AppendLine("GROUP BY k.id_material, material, descripcion, tipo_pieza, familia,")
        sb.AppendLine("         diametro, dn_menor, sch, rating, ud")
        sb.AppendLine("ORDER BY material")

        Return Ejecutar(sb.ToString)
    End Function

    ''' <summary>
    ''' Soportes del ámbito: cabecera con cantidad, número de piezas y peso total,
    ''' a nivel de isométrico y, cuando toca un tramo, del spool.
    ''' </summary>
    Public Function ConsultarSoportes(f As FiltroMateriales) As DataTable
        ' Same guard as the other list queries.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable

        Dim sb As New StringBuilder
        sb.AppendLine("SELECT")
        sb.AppendLine("  s.id_soporte AS id_soporte,")
        ' Supports are tied to the asunto through an inner join on a live isometric, so supports
        ' on a deleted isometric are left out.
        sb.AppendLine("  IFNULL(CONVERT(i.cod_isometrico USING latin1), " & SqlVacio & ") AS isometrico,")
        sb.AppendLine("  IFNULL(CONVERT(t.cod_tramo USING latin1), " & SqlVacio & ") AS spool,")
        sb.AppendLine("  IFNULL(CONVERT(s.nombre USING latin1), " & SqlVacio & ") AS soporte,")
        sb.AppendLine("  IFNULL(CONVERT(tp.tipo_soporte USING latin1), " & SqlVacio & ") AS tipo,")
        sb.AppendLine("  IFNULL(s.cantidad, 0) AS cantidad,")
        ' Correlated subqueries count the support's live pieces and sum their weight. A support
        ' with no pieces gets 0 pieces and a weight of 0 through the IFNULL.
        sb.AppendLine("  (SELECT COUNT(*) FROM DodoM_soportes_despiece d")
        sb.AppendLine("   WHERE d.id_soporte = s.id_soporte AND d.f_eliminar IS NULL) AS piezas,")
        sb.AppendLine("  ROUND(IFNULL((SELECT SUM(d.peso) FROM DodoM_soportes_despiece d")
        sb.AppendLine("   WHERE d.id_soporte = s.id_soporte AND d.f_eliminar IS NULL), 0), 2) AS peso_kg")
        sb.AppendLine("FROM DodoM_soportes s")
        sb.AppendLine("INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = s.id_isometrico AND i.f_eliminar IS NULL")
        ' The spool is optional. Supports at isometric level get an empty spool code.
        sb.AppendLine("LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = s.id_tramo AND t.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN DodoM_soportes_tipos tp ON tp.id_tipo_soporte = s.id_tipo_soporte")
        sb.AppendLine("WHERE s.f_eliminar IS NULL AND i.id_asunto = " & Num(f.IdAsunto))
        ' Of the filter fields, only Isometricos applies to supports.
        If f.Isometricos.Count > 0 Then
            sb.AppendLine("  AND s.id_isometrico IN (" & ListaNum(f.Isometricos) & ")")
        End If
        sb.AppendLine("ORDER BY isometrico, spool, soporte")

        Return Ejecutar(sb.ToString)
    End Function

    ''' <summary>
    ''' Ficheros importados al ámbito, como estaban en el momento de la importación.
    ''' </summary>
    Public Function ConsultarImportaciones(idAsunto As Integer) As DataTable
        ' Only the asunto is used. Deleted imports are excluded.
        If idAsunto <= 0 Then Return New DataTable

        Dim sb As New StringBuilder
        sb.AppendLine("SELECT")
        sb.AppendLine("  im.id_import AS id_importacion,")
        sb.AppendLine("  IFNULL(CONVERT(im.fichero USING latin1), " & SqlVacio & ") AS fichero,")
        sb.AppendLine("  CONVERT(im.tipo_documento USING latin1) AS tipo,")
        sb.AppendLine("  IFNULL(CONVERT(im.informe_rev USING latin1), " & SqlVacio & ") AS revision,")
        ' Both dates are returned raw, so they can be DBNull. f_documento is the date the document
        ' was generated, f_importacion the date it was loaded.
        sb.AppendLine("  im.f_generacion AS f_documento,")
        sb.AppendLine("  im.f_crear AS f_importacion,")
        ' Row counters stored on the import record at import time, with missing values shown as 0.
        sb.AppendLine("  IFNULL(im.filas_fichero, 0) AS filas_fichero,")
        sb.AppendLine("  IFNULL(im.filas_ambito, 0) AS filas_importadas,")
        sb.AppendLine("  IFNULL(im.filas_ok, 0) AS filas_resueltas,")
        sb.AppendLine("  IFNULL(im.filas_excepcion, 0) AS filas_excepcion,")
        sb.AppendLine("  IFNULL(CONVERT(im.observaciones USING latin1), " & SqlVacio & ") AS observaciones")
        sb.AppendLine("FROM DodoM_cm_import im")
        sb.AppendLine("WHERE im.f_eliminar IS NULL AND im.id_asunto = " & Num(idAsunto))
        ' Newest load first, ordered by creation date only.
        sb.AppendLine("ORDER BY im.f_crear DESC")

        Return Ejecutar(sb.ToString)
    End Function

    ''' <summary>
    ''' Entry in the filter lists. Catalogs built from text (part types, units of measure, classes,
    ''' states) always carry Id 0, so for those the selection must be read from Cod.
    ''' </summary>
    Public Class ItemFiltro
        Public Property Id As Integer
        Public Property Cod As String = ""
        ''' <summary>
        ''' Optional count shown next to the code. Nothing in this module sets it.
        ''' </summary>
        Public Property Cuenta As Integer?
        Public Overrides Function ToString() As String
            ' With a count, Cod "X" and Cuenta 12 display as "X (12)". Invariant culture keeps the
            ' digits free of separators.
            If Cuenta.HasValue Then Return Cod & " (" & Cuenta.Value.ToString(CultureInfo.InvariantCulture) & ")"
            Return Cod
        End Function
    End Class

    ''' <summary>Unidades de obra del ámbito para los filtros.</summary>
    Public Function CargarUnidades(idAsunto As Integer) As List(Of ItemFiltro)
        ' The WHERE is appended directly after SqlFrom's joins, without SqlWhere, so every line
        ' with an isometric counts. A unit without a code is labelled "Unidad" followed by its id.
        Return Catalogo("SELECT DISTINCT i.id_contrato_unidad AS id, " &
                        "IFNULL(CONVERT(ud.cod_unidad USING latin1), CONCAT('Unidad ', i.id_contrato_unidad)) AS cod " &
                        SqlFrom(idAsunto) & " WHERE i.id_contrato_unidad IS NOT NULL ORDER BY cod")
    End Function

    ''' <summary>Isométricos del ámbito para los filtros.</summary>
    Public Function CargarIsometricos(idAsunto As Integer) As List(Of ItemFiltro)
        ' Because the labels are used, isometric id 0 appears as the "sin asignar" entry. The Id
        ' keeps 0, so filtering by it selects lines without an isometric.
        Return Catalogo("SELECT DISTINCT k.id_isometrico AS id, " & SqlColIsometrico & " AS cod " &
                        SqlFrom(idAsunto) & " ORDER BY cod")
    End Function

    ''' <summary>Tipos de pieza del ámbito para los filtros.</summary>
    Public Function CargarTiposPieza(idAsunto As Integer) As List(Of ItemFiltro)
        ' Part-type codes come with the constant id 0. A missing type becomes the empty string,
        ' which Catalogo shows as "(sin valor)".
        Return Catalogo("SELECT DISTINCT 0 AS id, IFNULL(CONVERT(m.tipo_pieza USING latin1), " & SqlVacio & ") AS cod " &
                        SqlFrom(idAsunto) & " ORDER BY cod")
    End Function

    ''' <summary>Unidades de medida del ámbito para los filtros.</summary>
    Public Function CargarUnidadesMedida(idAsunto As Integer) As List(Of ItemFiltro)
        ' Units of measure use the same need-first unit as the line list, so the codes match what
        ' SqlWhere compares against.
        Return Catalogo("SELECT DISTINCT 0 AS id, IFNULL(CONVERT(" & SqlUnidad & " USING latin1), " & SqlVacio & ") AS cod " &
                        SqlFrom(idAsunto) & " ORDER BY cod")
    End Function

    ''' <summary>Clases de la necesidad y la disponibilidad del ámbito para los filtros.</summary>
    Public Function CargarClases(idAsunto As Integer) As List(Of ItemFiltro)
        ' Classes are read straight from need and availability, not through SqlFrom. UNION removes
        ' repeats, and a NULL class reaches Catalogo as an empty code, which becomes "(sin
        ' valor)".
        Return Catalogo("SELECT DISTINCT 0 AS id, CONVERT(clase USING latin1) AS cod FROM (" &
                        " SELECT clase FROM DodoM_cm_necesidad WHERE f_eliminar IS NULL AND id_asunto = " & Num(idAsunto) &
                        " UNION SELECT clase FROM DodoM_cm_disponibilidad WHERE f_eliminar IS NULL AND id_asunto = " & Num(idAsunto) &
                        ") c ORDER BY cod")
    End Function

    ''' <summary>Estados posibles de una línea para los filtros.</summary>
    Public Function CargarEstados() As List(Of ItemFiltro)
        ' Fixed list of the three states, each with Id 0. Choosing all three makes SqlWhere skip
        ' the state condition.
        Return New List(Of ItemFiltro) From {
            New ItemFiltro With {.Cod = EstadoPendiente},
            New ItemFiltro With {.Cod = EstadoParcial},
            New ItemFiltro With {.Cod = EstadoCompleto}
        }
    End Function

    ' ======================================================================
    '  Decisiones del usuario: cierres y asignaciones
    '
    '    DodoM_cm_cierre      -> líneas cerradas.
    '    DodoM_cm_asignacion  -> destino aplicado a una línea identificada solo
    '                            por tag (sin isométrico).
    ' ======================================================================

    ''' <summary>
    ''' Cierra líneas de la Lista. Re-cerrar una línea ya cerrada actualiza el
    ''' motivo, el autor y la fecha.
    ''' </summary>
    Public Function CerrarLineas(idAsunto As Integer, claves As IEnumerable(Of ClaveLinea),
                                 motivo As String, authId As String) As Integer
        ' Null entries, keys with a non-positive material and repeated triples are removed before
        ' any SQL is built.
        Dim lista As List(Of ClaveLinea) = ValoresClave(claves)
        ' With no valid key or no asunto, nothing is written and 0 is returned.
        If idAsunto <= 0 OrElse lista.Count = 0 Then Return 0

        Dim sb As New StringBuilder
        sb.Append("INSERT INTO DodoM_cm_cierre")
        sb.Append(" (id_asunto, id_isometrico, id_spool, id_material, motivo, e_crear, f_crear) VALUES ")
        ' One multi-row INSERT. The ids are inlined through Num, while every tuple reuses the same
        ' @motivo and @autor parameters, so all rows share one reason and one author.
        sb.Append(String.Join(",", lista.Select(
            Function(c) "(" & Num(idAsunto) & "," & Num(c.IdIsometrico) & "," & Num(c.IdSpool) & "," & Num(c.IdMaterial) &
                        ", @motivo, @autor, NOW())")))
        ' On a duplicate key the existing closure is overwritten: the reason, the author in
        ' e_crear and the date are replaced, so only the latest closure is kept.
        sb.Append(" ON DUPLICATE KEY UPDATE motivo = VALUES(motivo), e_crear = VALUES(e_crear), f_crear = NOW()")

        ' The reason is trimmed and cut to 255 characters, with an empty reason stored as NULL.
        ' The author becomes a positive integer or NULL.
        Dim respuesta As Integer = EjecutarComando(sb.ToString, New Dictionary(Of String, Object) From {
            {"@motivo", Recortar(motivo, 255)},
            {"@autor", Autor(authId)}
        })

        Return respuesta
    End Function

    ''' <summary>Reabre líneas cerradas.</summary>
    Public Function ReabrirLineas(idAsunto As Integer, claves As IEnumerable(Of ClaveLinea)) As Integer
        ' The same key cleaning as CerrarLineas, so duplicates do not repeat conditions.
        Dim lista As List(Of ClaveLinea) = ValoresClave(claves)

        If idAsunto <= 0 OrElse lista.Count = 0 Then Return 0

        Dim sb As New StringBuilder
        ' Deletes whole closure rows matching any of the given triples in this asunto. The ids are
        ' inlined, so no parameters are needed.
        sb.Append("DELETE FROM DodoM_cm_cierre WHERE id_asunto = " & Num(idAsunto) & " AND (")
        sb.Append(String.Join(" OR ", lista.Select(
            Function(c) "(id_isometrico = " & Num(c.IdIsometrico) & " AND id_spool = " & Num(c.IdSpool) &
                        " AND id_material = " & Num(c.IdMaterial) & ")")))
        sb.Append(")")

        Return EjecutarComando(sb.ToString, Nothing)
    End Function

    ''' <summary>
    ''' Asigna destino (isométrico y, opcionalmente, spool) a las líneas
    ''' identificadas solo por tag de un asunto. Upsert por tag: reasignar el
    ''' mismo tag sustituye el destino.
    ''' </summary>
    Public Function AsignarDestinoPorTag(idAsunto As Integer, tags As IEnumerable(Of String),
                                         idIsometrico As Integer, idSpool As Integer,
                                         motivo As String, authId As String) As Integer
        ' A destination must have a positive isometric. idSpool is not checked, and 0 stores a
        ' destination without spool, which the views label "sin spool".
        If idAsunto <= 0 OrElse idIsometrico <= 0 Then Return 0
        ' Tags are trimmed, blank and "---" tags are dropped, and repeats are removed ignoring
        ' case.
        Dim lista As List(Of String) = TagsValidos(tags)
        If lista.Count = 0 Then Return 0

        Dim sb As New StringBuilder
        sb.Append("INSERT INTO DodoM_cm_asignacion")
        sb.Append(" (id_asunto, tag, id_isometrico, id_spool, motivo, e_crear, f_crear) VALUES ")
        ' Reason and author are shared by every tuple.
        Dim pars As New Dictionary(Of String, Object) From {
            {"@motivo", Recortar(motivo, 255)},
            {"@autor", Autor(authId)}
        }
        Dim tuplas As New List(Of String)
        ' Each tag is free text, so it gets its own parameter named @tag0, @tag1 and so on,
        ' instead of being inlined.
        For i As Integer = 0 To lista.Count - 1
            Dim p As String = "@tag" & i.ToString(CultureInfo.InvariantCulture)
            pars(p) = lista(i)
            tuplas.Add("(" & Num(idAsunto) & ", " & p & ", " & Num(idIsometrico) & ", " & Num(idSpool) & ", @motivo, @autor, NOW())")
        Next
        sb.Append(String.Join(",", tuplas))
        ' On a duplicate key the destination and reason are replaced and the author goes to
        ' e_modificar, while e_crear and f_crear keep the first assignment. ConsultarAsignaciones
        ' shows f_modificar when it is set.
        sb.Append(" ON DUPLICATE KEY UPDATE id_isometrico = VALUES(id_isometrico),")
        sb.Append(" id_spool = VALUES(id_spool), motivo = VALUES(motivo),")
        sb.Append(" e_modificar = VALUES(e_crear), f_modificar = NOW()")

        Dim respuesta As Integer = EjecutarComando(sb.ToString, pars)
        Return respuesta
    End Function

    ''' <summary>Devuelve las líneas de estos tags al estado "sin destino".</summary>
    Public Function QuitarAsignacionPorTag(idAsunto As Integer, tags As IEnumerable(Of String)) As Integer
        ' Only the asunto is checked here. There is no destination to validate.
        If idAsunto <= 0 Then Return 0
        Dim lista As List(Of String) = TagsValidos(tags)
        If lista.Count = 0 Then Return 0

        Dim pars As New Dictionary(Of String, Object)
        Dim marcas As New List(Of String)
        ' Same per-tag parameter naming as AsignarDestinoPorTag, listed inside IN.
        For i As Integer = 0 To lista.Count - 1
            Dim p As String = "@tag" & i.ToString(CultureInfo.InvariantCulture)
            pars(p) = lista(i)
            marcas.Add(p)
        Next
        ' Deletes the assignment rows themselves, with no soft-delete column involved.
        Dim resp As Integer = EjecutarComando(
            "DELETE FROM DodoM_cm_asignacion WHERE id_asunto = " & Num(idAsunto) &
            " AND tag IN (" & String.Join(",", marcas) & ")", pars)
        Return resp
    End Function

    ''' <summary>
    ''' Recalcula la necesidad cliente del asunto llamando al procedimiento
    ''' almacenado sp_cm_reconsolidar.
    ''' </summary>
    Public Sub Reconsolidar(idAsunto As Integer)
        ' Non-positive asuntos are ignored without error.
        If idAsunto <= 0 Then Return
        ' All recalculation happens inside the stored procedure. The call runs through
        ' EjecutarComando, which allows 600 seconds before timing out.
        EjecutarComando("CALL sp_cm_reconsolidar(" & Num(idAsunto) & ")", Nothing)
    End Sub

    ''' <summary>Asignaciones existentes en el ámbito (para la pestaña de control).</summary>
    Public Function ConsultarAsignaciones(idAsunto As Integer) As DataTable
        ' Only the asunto is used. Every assignment of it is listed, even when its isometric was
        ' deleted.
        If idAsunto <= 0 Then Return New DataTable

        Dim sb As New StringBuilder
        sb.AppendLine("SELECT")
        sb.AppendLine("  CONVERT(a.tag USING latin1) AS tag,")
        sb.AppendLine("  IFNULL(CONVERT(i.cod_isometrico USING latin1), " & SqlVacio & ") AS isometrico,")
        ' Spool id 0 and a missing spool row both show the "sin spool" label, as in the line list.
        sb.AppendLine("  IF(a.id_spool = 0, " & SqlLit(SinSpool) & ",")
        sb.AppendLine("     IFNULL(CONVERT(t.cod_tramo USING latin1), " & SqlLit(SinSpool) & ")) AS spool,")
        sb.AppendLine("  (SELECT COUNT(*) FROM DodoM_cm_import_linea l")
        sb.AppendLine("    INNER JOIN DodoM_cm_import im ON im.id_import = l.id_import AND im.f_eliminar IS NULL")
        sb.AppendLine("    WHERE im.id_asunto = a.id_asunto AND im.id_import = " & SqlImportVigente)
        ' This counts every line of the latest live import with that tag, whatever its resolution.
        ' Blank and NULL tags compare as the same.
        sb.AppendLine("      AND CONVERT(IFNULL(l.tag,'') USING latin1) = CONVERT(a.tag USING latin1)) AS lineas,")
        sb.AppendLine("  IFNULL(CONVERT(a.motivo USING latin1), " & SqlVacio & ") AS motivo,")
        ' The decision date is the last change when one exists, otherwise the creation date.
        sb.AppendLine("  IFNULL(a.f_modificar, a.f_crear) AS f_decision")
        sb.AppendLine("FROM DodoM_cm_asignacion a")
        ' Left joins keep assignments whose isometric or spool is deleted, showing an empty
        ' isometric code.
        sb.AppendLine("LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = a.id_isometrico AND i.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = a.id_spool AND t.f_eliminar IS NULL")
        sb.AppendLine("WHERE a.id_asunto = " & Num(idAsunto))
        sb.AppendLine("ORDER BY isometrico, tag")

        Return Ejecutar(sb.ToString)
    End Function

    ''' <summary>Spools de un isométrico para los filtros.</summary>
    Public Function CargarSpools(idIsometrico As Integer) As List(Of ItemFiltro)
        ' A non-positive isometric gives an empty list without querying.
        If idIsometrico <= 0 Then Return New List(Of ItemFiltro)
        ' Reads live spools of the isometric straight from the spool table, whether or not they
        ' have material lines.
        Return Catalogo("SELECT t.id_tramo AS id, CONVERT(t.cod_tramo USING latin1) AS cod " &
                        "FROM gstpr_wm_tramos t WHERE t.f_eliminar IS NULL AND t.id_isometrico = " & Num(idIsometrico) &
                        " ORDER BY cod")
    End Function

    ''' <summary>
    ''' Isométricos del asunto (para el selector de destino de la pestaña de control).
    ''' </summary>
    Public Function CargarIsometricosAsunto(idAsunto As Integer) As List(Of ItemFiltro)
        If idAsunto <= 0 Then Return New List(Of ItemFiltro)
        ' Lists every live isometric of the asunto, including those with no material lines, unlike
        ' CargarIsometricos, which only returns isometrics present in the consolidated view.
        Return Catalogo("SELECT i.id_isometrico AS id, CONVERT(i.cod_isometrico USING latin1) AS cod " &
                        "FROM gstpr_wm_isometricos i WHERE i.f_eliminar IS NULL " &
                        "AND i.id_asunto = " & Num(idAsunto) & " ORDER BY cod")
    End Function

    ''' <summary>
    ''' Returns an empty list for a null input, so callers can test Count without a null check.
    ''' </summary>
    Private Function ValoresClave(claves As IEnumerable(Of ClaveLinea)) As List(Of ClaveLinea)
        If claves Is Nothing Then Return New List(Of ClaveLinea)
        ' The key is the text "iso|spool|material", and the first occurrence wins. Two entries for
        ' (3, 0, 7) collapse into one.
        Return claves.Where(Function(c) c IsNot Nothing AndAlso c.IdMaterial > 0) _
            .GroupBy(Function(c) CStr(c.IdIsometrico) & "|" & CStr(c.IdSpool) & "|" & CStr(c.IdMaterial)) _
            .Select(Function(g) g.First()).ToList()
    End Function

    Private Function TagsValidos(tags As IEnumerable(Of String)) As List(Of String)
        If tags Is Nothing Then Return New List(Of String)
        ' Tags are trimmed before comparing. " A1 " and "a1" reduce to the single tag "A1",
        ' because the first spelling is kept and the comparison ignores case.
        Return tags.Select(Function(t) (If(t, "")).Trim()) _
            .Where(Function(t) t <> "" AndAlso t <> "---").Distinct(StringComparer.OrdinalIgnoreCase).ToList()
    End Function

    ''' <summary>
    ''' Returns an Object so that an empty or blank text can be sent as DBNull and stored as NULL.
    ''' </summary>
    Private Function Recortar(texto As String, largo As Integer) As Object
        Dim t As String = (If(texto, "")).Trim()
        If t = "" Then Return DBNull.Value
        If t.Length > largo Then t = t.Substring(0, largo)
        Return t
    End Function

    Private Function Autor(authId As String) As Object
        Dim idu As Integer = 0
        ' The author id must parse as an integer greater than 0. " 7 " gives 7, while "0" or "abc"
        ' give DBNull.
        If Integer.TryParse((If(authId, "")).Trim(), idu) AndAlso idu > 0 Then Return idu
        Return DBNull.Value
    End Function

    ''' <summary>Ejecuta un INSERT/DELETE y devuelve filas afectadas.</summary>
    Private Function EjecutarComando(sql As String, pars As Dictionary(Of String, Object)) As Integer
        ' Every command opens its own connection and closes it in Finally, even when execution
        ' throws. No transaction spans several calls.
        Dim conex As New Conexion(Nothing)
        Try
            If Not conex.IsOpen Then conex.AbrirConexion(True)
            Using comando As New MySqlCommand(sql, conex.conexion)
                ' 600 seconds, twice the read timeout in Ejecutar, which leaves room for the
                ' reconsolidation procedure.
                comando.CommandTimeout = 600
                If pars IsNot Nothing Then
                    For Each kv As KeyValuePair(Of String, Object) In pars
                        ' AddWithValue takes the type from each value, and DBNull values are sent
                        ' as SQL NULL.
                        comando.Parameters.AddWithValue(kv.Key, kv.Value)
                    Next
                End If
                Dim resultado As Integer = comando.ExecuteNonQuery
                Return resultado
            End Using
        Finally
            conex.CerrarConexion()
        End Try
    End Function

    ' ------------------------------------------------------------------
    '  Bloques SQL compartidos: la disponibilidad del ámbito y el
    '  consumido pasan por el camino real de fabricación (uniones,
    '  producción), no por un contador paralelo.
    ' ------------------------------------------------------------------

    Private Function SqlFrom(idAsunto As Integer) As String
        ' The key set k is a UNION of the need keys and the availability keys, so each (isometric,
        ' spool, material) appears once even when present in both. Need and availability are then
        ' re-joined to it as g and d.
        Dim sb As New StringBuilder
        ' unión de la disponibilidad del consolidado con la necesidad cliente:
        ' la necesidad no tiene necesariamente disponibilidad y al contrario, un material
        ' puede estar servido y no estar en la necesidad cliente, así que la disponibilidad no
        ' puede ir como base.
        sb.AppendLine("FROM (")
        sb.AppendLine("  SELECT id_asunto, id_isometrico, id_spool, id_material FROM DodoM_cm_necesidad")
        sb.AppendLine("   WHERE f_eliminar IS NULL AND id_asunto = " & Num(idAsunto))
        sb.AppendLine("  UNION")
        sb.AppendLine("  SELECT id_asunto, id_isometrico, id_spool, id_material FROM DodoM_cm_disponibilidad")
        sb.AppendLine("   WHERE f_eliminar IS NULL AND id_asunto = " & Num(idAsunto))
        sb.AppendLine(") k")
        sb.AppendLine("LEFT JOIN DodoM_cm_necesidad g ON g.id_asunto = k.id_asunto")
        sb.AppendLine("       AND g.id_isometrico = k.id_isometrico AND g.id_spool = k.id_spool")
        sb.AppendLine("       AND g.id_material = k.id_material AND g.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN DodoM_cm_disponibilidad d ON d.id_asunto = k.id_asunto")
        sb.AppendLine("       AND d.id_isometrico = k.id_isometrico AND d.id_spool = k.id_spool")
        sb.AppendLine("       AND d.id_material = k.id_material AND d.f_eliminar IS NULL")
        ' The closure join has no deletion check because closures are removed physically by
        ' ReabrirLineas. Any closure row present marks the line closed.
        sb.AppendLine("LEFT JOIN DodoM_cm_cierre ci ON ci.id_asunto = k.id_asunto")
        sb.AppendLine("       AND ci.id_isometrico = k.id_isometrico AND ci.id_spool = k.id_spool")
        sb.AppendLine("       AND ci.id_material = k.id_material")
        ' Isometric, spool and material are left-joined as live rows only. A deleted one leaves
        ' NULL codes, which the labels and IFNULL fallbacks cover.
        sb.AppendLine("LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = k.id_isometrico AND i.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = k.id_spool AND t.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_prod_list_material_cliente m ON m.id_material = k.id_material AND m.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN DodoM_cm_material_atributos atr ON atr.id_material = k.id_material")
        sb.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = m.id_diametro")
        sb.AppendLine("LEFT JOIN gstpr_iso_diametros dia2 ON dia2.id_diametro = m.id_diametro_menor")
        sb.AppendLine("LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = m.id_schedule AND sch.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_iso_rating rat ON rat.id_rating = m.id_rating")
        ' The work unit is reached in two steps, from the isometric's contract unit to the unit
        ' itself.
        sb.AppendLine("LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad")
        sb.AppendLine("LEFT JOIN DodoM_norravex_unidad ud ON ud.id_unidad = cu.id_unidad")
        ' Both welding subqueries are limited to the asunto's isometrics, so they scan only its
        ' unions.
        sb.AppendLine(SqlJoinAplicado(idAsunto))
        sb.AppendLine(SqlJoinSpool(idAsunto))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Extremos de unión (total y soldados) por isométrico, spool y material,
    ''' a partir de los materiales configurados en cada unión y de los datos de
    ''' producción de la unión.
    ''' </summary>
    Private Function SqlJoinAplicado(idAsunto As Integer) As String
        Dim sb As New StringBuilder

        ' Each union configuration contributes up to two ends, one for material1 and one for
        ' material2. UNION ALL keeps both even when they are the same material: material1 = 7 and
        ' material2 = 7 give 2 ends of material 7.
        sb.AppendLine("LEFT JOIN (")
        sb.AppendLine("  SELECT u2.id_isometrico, IFNULL(u2.id_tramo, 0) AS id_spool, e.id_material,")
        sb.AppendLine("         COUNT(*) AS extremos,")
        ' An end counts as welded only when its union has a welding date with a year greater than
        ' 1, which excludes NULL and placeholder dates.
        sb.AppendLine("         SUM(p2.fecha_soldado IS NOT NULL AND YEAR(p2.fecha_soldado) > 1) AS extremos_soldados")
        sb.AppendLine("  FROM (")
        sb.AppendLine("    SELECT c.id_union, c.id_material1 AS id_material")
        sb.AppendLine("      FROM gstpr_wm_datos_caracteristicas_union_configuracion c")
        sb.AppendLine("     WHERE c.f_eliminar IS NULL AND c.id_material1 IS NOT NULL")
        sb.AppendLine("    UNION ALL")
        sb.AppendLine("    SELECT c.id_union, c.id_material2")
        sb.AppendLine("      FROM gstpr_wm_datos_caracteristicas_union_configuracion c")
        sb.AppendLine("     WHERE c.f_eliminar IS NULL AND c.id_material2 IS NOT NULL")
        sb.AppendLine("  ) e")
        ' Deleted or annulled unions are not counted.
        sb.AppendLine("  INNER JOIN gstpr_wm_uniones u2 ON u2.id_union = e.id_union AND u2.f_eliminar IS NULL AND u2.f_anular IS NULL")
        sb.AppendLine("  INNER JOIN gstpr_wm_isometricos i2 ON i2.id_isometrico = u2.id_isometrico")
        sb.AppendLine("         AND i2.f_eliminar IS NULL AND i2.id_asunto = " & Num(idAsunto))
        sb.AppendLine("  LEFT JOIN gstpr_wm_datos_produccion_union p2 ON p2.id_union = e.id_union AND p2.f_eliminar IS NULL")
        ' A union without a spool is grouped under spool 0, which matches lines whose spool id is
        ' 0.
        sb.AppendLine("  GROUP BY u2.id_isometrico, id_spool, e.id_material")
        sb.AppendLine(") ap ON ap.id_isometrico = k.id_isometrico AND ap.id_spool = k.id_spool")
        sb.AppendLine("     AND ap.id_material = k.id_material")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Soldadura de unión a nivel de spool. Un spool está soldado completo cuando
    ''' todas sus uniones tienen fecha de soldado (año > 1 = informada).
    ''' </summary>
    Private Function SqlJoinSpool(idAsunto As Integer) As String
        Dim sb As New StringBuilder

        sb.AppendLine("LEFT JOIN (")
        ' Per isometric and spool: all active unions and those with an informed welding date. With
        ' 4 unions and 4 welded, SqlSpoolSoldado is true. With 0 unions it stays false, so a spool
        ' with no unions never counts as welded.
        sb.AppendLine("  SELECT u3.id_isometrico, IFNULL(u3.id_tramo, 0) AS id_spool,")
        sb.AppendLine("         COUNT(*) AS uniones,")
        sb.AppendLine("         SUM(p3.fecha_soldado IS NOT NULL AND YEAR(p3.fecha_soldado) > 1) AS soldadas")
        sb.AppendLine("  FROM gstpr_wm_uniones u3")
        sb.AppendLine("  INNER JOIN gstpr_wm_isometricos i3 ON i3.id_isometrico = u3.id_isometrico")
        sb.AppendLine("         AND i3.f_eliminar IS NULL AND i3.id_asunto = " & Num(idAsunto))
        sb.AppendLine("  LEFT JOIN gstpr_wm_datos_produccion_union p3 ON p3.id_union = u3.id_union AND p3.f_eliminar IS NULL")
        sb.AppendLine("  WHERE u3.f_eliminar IS NULL AND u3.f_anular IS NULL")
        sb.AppendLine("  GROUP BY u3.id_isometrico, id_spool")
        ' Spool-level totals match on isometric and spool only, so every material line of a spool
        ' sees the same welding state.
        sb.AppendLine(") sp ON sp.id_isometrico = k.id_isometrico AND sp.id_spool = k.id_spool")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Expects a non-null filter. Every caller checks f before building the query.
    ''' </summary>
    Private Function SqlWhere(f As FiltroMateriales) As String
        Dim sb As New StringBuilder
        ' The always-true start lets each optional condition begin with AND, whichever are
        ' present.
        sb.AppendLine("WHERE 1 = 1")
        ' The unit is filtered through the isometric, so choosing any unit excludes lines without
        ' a live isometric.
        If f.Unidades.Count > 0 Then sb.AppendLine("  AND i.id_contrato_unidad IN (" & ListaNum(f.Unidades) & ")")
        If f.Isometricos.Count > 0 Then sb.AppendLine("  AND k.id_isometrico IN (" & ListaNum(f.Isometricos) & ")")
        If f.Spools.Count > 0 Then sb.AppendLine("  AND k.id_spool IN (" & ListaNum(f.Spools) & ")")
        If f.Materiales.Count > 0 Then sb.AppendLine("  AND k.id_material IN (" & ListaNum(f.Materiales) & ")")
        ' The value is compared after IFNULL, so the "(sin valor)" entry, which ListaTexto turns
        ' back into an empty literal, matches lines whose part type is NULL.
        If f.TiposPieza.Count > 0 Then sb.AppendLine("  AND IFNULL(CONVERT(m.tipo_pieza USING latin1), " & SqlVacio & ") IN (" & ListaTexto(f.TiposPieza) & ")")
        If f.UnidadesMedida.Count > 0 Then sb.AppendLine("  AND IFNULL(CONVERT(" & SqlUnidad & " USING latin1), " & SqlVacio & ") IN (" & ListaTexto(f.UnidadesMedida) & ")")
        If f.Clases.Count > 0 Then sb.AppendLine("  AND CONVERT(" & SqlClase & " USING latin1) IN (" & ListaTexto(f.Clases) & ")")
        ' Choosing no state or all three adds no condition, because both cases show every line.
        ' One or two states filter with the full SqlEstado expression.
        If f.Estados.Count > 0 AndAlso f.Estados.Count < 3 Then
            sb.AppendLine("  AND " & SqlEstado & " IN (" & ListaTexto(f.Estados) & ")")
        End If
        Dim txt As String = If(f.Texto, "").Trim()
        If txt <> "" Then
            Dim lit As String = SqlLit("%" & txt & "%")
            ' The text is matched against the real codes and the description, not against the "sin
            ' asignar" or "sin spool" labels.
            sb.AppendLine("  AND (CONVERT(IFNULL(i.cod_isometrico, '') USING latin1) LIKE " & lit &
                          " OR CONVERT(IFNULL(t.cod_tramo, '') USING latin1) LIKE " & lit &
                          " OR CONVERT(IFNULL(m.cod_material_cliente, '') USING latin1) LIKE " & lit &
                          " OR CONVERT(IFNULL(m.descripcion, '') USING latin1) LIKE " & lit & ")")
        End If
        Return sb.ToString
    End Function

    ' ------------------------------------------------------------------
    '  Utilidades de SQL y de lectura de filas
    ' ------------------------------------------------------------------

    Private Function SqlLit(texto As String) As String
        ' Backslashes and single quotes are doubled before quoting, so a'b\c becomes 'a''b\\c'.
        ' The CONVERT gives literals the same latin1 charset as the converted columns they are
        ' compared with.
        Return "CONVERT('" & (If(texto, "")).Replace("\", "\\").Replace("'", "''") & "' USING latin1)"
    End Function

    Private Function Num(v As Integer) As String
        ' Invariant culture keeps the number free of group separators or culture-specific signs in
        ' the SQL text.
        Return v.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Function ListaNum(ids As List(Of Integer)) As String
        ' Removes repeats. Every caller adds the IN list only when the list is non-empty, since IN
        ' () is not valid SQL.
        Return String.Join(",", ids.Distinct().Select(Function(x) Num(x)))
    End Function

    Private Function ListaTexto(valores As List(Of String)) As String
        ' "(sin valor)" is the label Catalogo gives empty database values, so here it is turned
        ' back into an empty literal to match those rows.
        Return String.Join(",", valores.Distinct().Select(
        Function(x) SqlLit(If(String.Equals(x, "(sin valor)", StringComparison.Ordinal), "", x))))
    End Function

    Private Function Ent(row As DataRow, col As String) As Integer
        ' A NULL aggregate, such as a SUM over no rows, reads as 0.
        If row.IsNull(col) Then Return 0
        Return Convert.ToInt32(row(col), CultureInfo.InvariantCulture)
    End Function

    Private Function Dec(row As DataRow, col As String) As Decimal
        ' Same NULL-as-zero rule for decimal columns.
        If row.IsNull(col) Then Return 0
        Return Convert.ToDecimal(row(col), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Each read uses its own connection, closed in Finally. A query with no matches still returns
    ''' a DataTable with its columns.
    ''' </summary>
    Private Function Ejecutar(sql As String) As DataTable
        Dim dt As New DataTable
        Dim conex As New Conexion(Nothing)
        Try
            If Not conex.IsOpen Then conex.AbrirConexion(True)
            Using comando As New MySqlCommand(sql, conex.conexion)
                ' 300 seconds, which the grouped welding subqueries may need on large asuntos.
                comando.CommandTimeout = 300
                Using adaptador As New MySqlDataAdapter(comando)
                    adaptador.Fill(dt)
                End Using
            End Using
        Finally
            conex.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Carga de catálogo en modo null-safe: un valor vacío en BD entra como
    ''' (sin valor) y los repetidos se descartan. Solo alimenta los filtros.
    ''' </summary>
    Private Function Catalogo(sql As String) As List(Of ItemFiltro)
        Dim lista As New List(Of ItemFiltro)
        Dim dt As DataTable = Ejecutar(sql)
        For Each row As DataRow In dt.Rows
            ' A NULL code converts to an empty string and is trimmed, so NULL and blank codes both
            ' end up as "(sin valor)".
            Dim cod As String = Convert.ToString(row("cod"), CultureInfo.InvariantCulture).Trim()
            If cod = "" Then cod = "(sin valor)"
            Dim id As Integer = 0
            If Not row.IsNull("id") Then
                id = Convert.ToInt32(row("id"), CultureInfo.InvariantCulture)
            End If

            ' Repeats are detected on the pair (Id, Cod), compared exactly. Two blank codes with
            ' Id 0 merge into one entry, while equal codes with different ids stay separate.
            Dim existeItem As Boolean = lista.Any(
            Function(x) x.Id = id AndAlso String.Equals(x.Cod, cod, StringComparison.Ordinal))

            If Not existeItem Then
                lista.Add(New ItemFiltro With {.Id = id, .Cod = cod})
            End If

        Next
        Return lista
    End Function

    ''' <summary>
    ''' Identifies a line by the same triple as the closure table and SqlFrom's k. Spool 0 is a
    ''' valid value meaning no spool.
    ''' </summary>
    Public Class ClaveLinea
        Public Property IdIsometrico As Integer
        Public Property IdSpool As Integer
        Public Property IdMaterial As Integer
    End Class

    ''' <summary>
    ''' Any list left empty means no filter on that field. The lists start initialised, and Texto
    ''' starts blank, which means no text search.
    ''' </summary>
    Public Class FiltroMateriales
        Public Property IdAsunto As Integer
        Public Property Unidades As New List(Of Integer)
        Public Property Isometricos As New List(Of Integer)
        Public Property Spools As New List(Of Integer)
        Public Property Materiales As New List(Of Integer)
        Public Property TiposPieza As New List(Of String)
        Public Property UnidadesMedida As New List(Of String)
        Public Property Estados As New List(Of String)
        Public Property Clases As New List(Of String)
        Public Property Texto As String = ""
    End Class

    Public Class Metricas
        Public Property Lineas As Integer
        Public Property LineasCompletas As Integer
        Public Property LineasParciales As Integer
        Public Property LineasPendientes As Integer
        Public Property Isometricos As Integer
        Public Property IsometricosCompletos As Integer
        Public Property Spools As Integer
        Public Property Materiales As Integer
        Public Property CantNecesaria As Decimal
        Public Property CantServida As Decimal
        ''' <summary>
        ''' An integer count of union ends, unlike the decimal quantities.
        ''' </summary>
        Public Property CantAplicada As Integer
        Public Property CantConsumida As Decimal
        Public Property LineasCerradas As Integer
        Public Property LineasFueraAmbito As Integer

        Public ReadOnly Property PctLineas As Decimal
            Get
                If Lineas <= 0 Then Return 0
                ' The share of complete lines, rounded to one decimal: 7 of 9 gives 77.8. With no
                ' lines it returns 0 instead of dividing.
                Return Math.Round(CDec(LineasCompletas) * 100D / CDec(Lineas), 1)
            End Get
        End Property
    End Class

End Module
