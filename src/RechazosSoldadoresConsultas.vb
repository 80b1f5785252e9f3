' Builds and runs the MySQL queries that list weld rejections for one asunto, merges them with the
' historical Wdump detail, and turns the result into per-welder summary sheets and an Excel
' workbook. CargarDetalle runs the Wdump load and the BD load in parallel; the BD load only covers
' dates on or after FechaCorteBdYWdump. FusionarDetalleHibrido then maps both into one schema,
' tagged WDUMP or BD in the fuente column. ConstruirHojasResumen builds six BW/SW sheets from the
' Wdump per-welder source and adds BD rejections whose iso|weld is not already a Wdump rejection.
' ExportarExcel runs these steps in that order, and the shared helpers ColStr,
' SepararWeldBaseYSucesor and ParseFechaFlexible normalize text, weld suffixes and dates along
' every path.
Imports System.Globalization
Imports System.Text

Public Module RechazosSoldadoresConsultas

    ''' <summary>
    ''' Command timeout in seconds handed to Consulta_datatable by both BD detail loaders.
    ''' CargarDetalleBd also quotes it in its timeout message, so changing it changes that text as
    ''' well.
    ''' </summary>
    Private Const TimeoutExportSegundos As Integer = 120

    ''' <summary>
    ''' Fecha de corte usada para fusionar datos hibridos:
    ''' - BD (gstpr_wm_*) solo registros >= FechaCorteBdYWdump
    ''' - Wdump (tablas externas) historico previo al cambio BD
    ''' </summary>
    Public ReadOnly FechaCorteBdYWdump As DateTime = New DateTime(2026, 7, 20)

    ''' <summary>
    ''' Returns the undated BD rejection query as text. Three event sources (report rejections, N/A
    ''' marks and C/R successor chains) are unioned and ranked, and one row per isometric, culprit
    ''' weld and END is kept. Chain events only survive for welds that have no direct event. Zone
    ''' codes that are Nothing fall back to "F" and "S".
    ''' </summary>
    Public Function SqlDetalle(idAsunto As Integer,
                               Optional codZonaObra As String = "F",
                               Optional codZonaTaller As String = "S") As String
        ' Invariant formatting keeps the integer free of group separators, because the value is
        ' pasted straight into the SQL text in two places.
        Dim asu As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' Turns the zone code into a quoted SQL literal. Surrounding spaces are trimmed and each
        ' single quote is doubled, so O'B becomes 'O''B'. Nothing falls back to "F".
        Dim sq1 As String = "'" & (If(codZonaObra, "F")).Trim().Replace("'", "''") & "'"
        Dim sq2 As String = "'" & (If(codZonaTaller, "S")).Trim().Replace("'", "''") & "'"
        Dim sb As New StringBuilder()

        ' The CTEs below each build on earlier ones, so their order in the WITH chain must stay as
        ' written.
        sb.AppendLine("WITH")
        ' Collects every union of the asunto's non-deleted isometrics. The union's own f_eliminar
        ' and f_anular are kept so that each later CTE can apply its own filter. The weld code is
        ' upper-cased, trimmed and converted to latin1, so " 12c1 " becomes "12C1" and all weld
        ' comparisons ignore case and padding.
        sb.AppendLine("uniones_asunt AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        u.id_union,")
        sb.AppendLine("        u.id_isometrico,")
        sb.AppendLine("        u.f_eliminar,")
        sb.AppendLine("        u.f_anular,")
        sb.AppendLine("        u.f_crear,")
        sb.AppendLine("        UPPER(TRIM(CONVERT(u.cod_union USING latin1))) AS weld")
        sb.AppendLine("    FROM gstpr_wm_isometricos i")
        sb.AppendLine("    INNER JOIN gstpr_wm_uniones u")
        sb.AppendLine("            ON u.id_isometrico = i.id_isometrico")
        sb.AppendLine("    WHERE i.id_asunto = " & asu)
        sb.AppendLine("      AND i.f_eliminar IS NULL")
        sb.AppendLine("),")
        ' Holds only live, non-annulled unions whose code is a successor code. weld_base is the
        ' code with its trailing C/R part removed, so "12C1" gives "12".
        sb.AppendLine("sucesores AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        s.id_union AS id_union_sucesor,")
        sb.AppendLine("        s.id_isometrico,")
        sb.AppendLine("        s.weld AS weld_sucesor,")
        ' Removes a trailing C or R followed by digits. Codes without that suffix are left
        ' unchanged.
        sb.AppendLine("        REGEXP_REPLACE(s.weld, '[CR][0-9]+$', '') AS weld_base,")
        sb.AppendLine("        s.f_crear")
        sb.AppendLine("    FROM uniones_asunt s")
        sb.AppendLine("    WHERE s.f_eliminar IS NULL")
        sb.AppendLine("      AND s.f_anular IS NULL")
        ' The base must be all digits here, so "12R3" qualifies while "A12C1" or "12C" do not.
        sb.AppendLine("      AND s.weld REGEXP '^[0-9]+[CR][0-9]+$'")
        sb.AppendLine("),")
        ' Finds the predecessor of each successor: a union on the same isometric whose code equals
        ' the base, is not annulled and is not the successor itself. Deleted predecessors still
        ' match, because only f_anular is tested. MIN picks the lowest id when several share the
        ' base, so each successor yields one row.
        sb.AppendLine("prev_min AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        s.id_union_sucesor,")
        sb.AppendLine("        s.id_isometrico,")
        sb.AppendLine("        s.weld_sucesor,")
        sb.AppendLine("        s.weld_base,")
        sb.AppendLine("        s.f_crear AS f_crear_sucesor,")
        sb.AppendLine("        MIN(p.id_union) AS id_union_prev")
        sb.AppendLine("    FROM sucesores s")
        sb.AppendLine("    INNER JOIN uniones_asunt p")
        sb.AppendLine("            ON p.id_isometrico = s.id_isometrico")
        sb.AppendLine("           AND p.f_anular IS NULL")
        sb.AppendLine("           AND p.weld = s.weld_base")
        sb.AppendLine("           AND p.id_union <> s.id_union_sucesor")
        sb.AppendLine("    GROUP BY s.id_union_sucesor, s.id_isometrico, s.weld_sucesor, s.weld_base, s.f_crear")
        sb.AppendLine("),")
        ' For each predecessor, picks its most recent deleted production record by highest id. The
        ' cadena CTE uses it when the predecessor has no live production row.
        sb.AppendLine("prod_hist AS (")
        sb.AppendLine("    SELECT px.id_union, MAX(px.id_datos_produccion_union) AS id_datos_hist")
        sb.AppendLine("    FROM gstpr_wm_datos_produccion_union px")
        sb.AppendLine("    INNER JOIN prev_min pm ON pm.id_union_prev = px.id_union")
        sb.AppendLine("    WHERE px.f_eliminar IS NOT NULL")
        sb.AppendLine("    GROUP BY px.id_union")
        sb.AppendLine("),")
        ' Produces one priority-3 event per successor chain. The base weld is blamed and the
        ' welder comes from the predecessor's live production row, or else from its latest deleted
        ' one. fecha_evento uses the first date present: the predecessor's deletion date, then the
        ' successor's creation date, then the weld date.
        sb.AppendLine("cadena AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        CONVERT('CADENA_CR' USING latin1) AS origen,")
        sb.AppendLine("        3 AS prio,")
        sb.AppendLine("        pm.id_isometrico,")
        sb.AppendLine("        pm.weld_base AS weld_culpable,")
        sb.AppendLine("        pm.weld_sucesor AS weld_sucesor,")
        sb.AppendLine("        pm.id_union_prev AS id_union_rechazo,")
        sb.AppendLine("        pm.id_union_sucesor AS id_union_sucesor,")
        sb.AppendLine("        CAST(NULL AS SIGNED) AS id_end,")
        sb.AppendLine("        CONVERT('' USING latin1) AS cod_informe,")
        sb.AppendLine("        CONVERT('CADENA_EP' USING latin1) AS motivo,")
        ' Uses cod_soldador_Portugal when it is non-blank, otherwise cod_soldador, otherwise ''.
        ' The same expression appears in every branch, so the unioned column stays uniform.
        sb.AppendLine("        CONVERT(IFNULL(NULLIF(TRIM(emp.cod_soldador_Portugal), ''), IFNULL(emp.cod_soldador, '')) USING latin1) AS soldador,")
        ' Uses nombre_completo when it is non-blank. Otherwise it uses nombre and apellidos joined
        ' by a space and trimmed, which becomes '' if both are empty, since NULLIF then yields
        ' NULL.
        sb.AppendLine("        CONVERT(COALESCE(NULLIF(TRIM(emp.nombre_completo), ''), NULLIF(TRIM(CONCAT(IFNULL(emp.nombre, ''), ' ', IFNULL(emp.apellidos, ''))), ''), '') USING latin1) AS nombre_soldador,")
        sb.AppendLine("        COALESCE(p.fecha_soldado, p_hist.fecha_soldado) AS fecha_soldado,")
        sb.AppendLine("        COALESCE(prev.f_eliminar, pm.f_crear_sucesor, p.fecha_soldado) AS fecha_evento")
        sb.AppendLine("    FROM prev_min pm")
        sb.AppendLine("    INNER JOIN uniones_asunt prev ON prev.id_union = pm.id_union_prev")
        sb.AppendLine("    LEFT JOIN gstpr_wm_datos_produccion_union p")
        sb.AppendLine("           ON p.id_union = pm.id_union_prev AND p.f_eliminar IS NULL")
        sb.AppendLine("    LEFT JOIN prod_hist ph ON ph.id_union = pm.id_union_prev")
        sb.AppendLine("    LEFT JOIN gstpr_wm_datos_produccion_union p_hist")
        sb.AppendLine("           ON p_hist.id_datos_produccion_union = ph.id_datos_hist")
        sb.AppendLine("    LEFT JOIN empleados emp")
        sb.AppendLine("           ON emp.cod_empleado = COALESCE(p.soldador1, p_hist.soldador1)")
        sb.AppendLine("),")
        ' Produces a priority-1 event for each required END on a live union, excluding VISUAL and
        ' PM, that has a sector with resultado = 2 linked to an r_i record and a report. Several
        ' matching sectors give several rows, and these are collapsed later in ranked.
        sb.AppendLine("rf AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        CONVERT('INFORME_RF' USING latin1) AS origen,")
        sb.AppendLine("        1 AS prio,")
        sb.AppendLine("        ua.id_isometrico,")
        sb.AppendLine("        ua.weld AS weld_culpable,")
        sb.AppendLine("        CONVERT(NULL USING latin1) AS weld_sucesor,")
        sb.AppendLine("        ua.id_union AS id_union_rechazo,")
        sb.AppendLine("        CAST(NULL AS UNSIGNED) AS id_union_sucesor,")
        sb.AppendLine("        rq.id_end,")
        sb.AppendLine("        CONVERT(IFNULL(inf.cod_end_informe, '') USING latin1) AS cod_informe,")
        sb.AppendLine("        CONVERT(IFNULL(m.codigo, '') USING latin1) AS motivo,")
        sb.AppendLine("        CONVERT(IFNULL(NULLIF(TRIM(emp.cod_soldador_Portugal), ''), IFNULL(emp.cod_soldador, '')) USING latin1) AS soldador,")
        sb.AppendLine("        CONVERT(COALESCE(NULLIF(TRIM(emp.nombre_completo), ''), NULLIF(TRIM(CONCAT(IFNULL(emp.nombre, ''), ' ', IFNULL(emp.apellidos, ''))), ''), '') USING latin1) AS nombre_soldador,")
        sb.AppendLine("        p.fecha_soldado AS fecha_soldado,")
        sb.AppendLine("        COALESCE(inf.f_crear, rq.f_crear, p.fecha_soldado) AS fecha_evento")
        sb.AppendLine("    FROM uniones_asunt ua")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_requeridos rq")
        sb.AppendLine("            ON rq.id_union = ua.id_union AND rq.f_eliminar IS NULL")
        sb.AppendLine("    INNER JOIN gstpr_wm_end en_exc")
        sb.AppendLine("            ON en_exc.id_end = rq.id_end AND en_exc.f_eliminar IS NULL")
        ' The exclusion compares the upper-cased, trimmed END code, so ' visual ' is excluded as
        ' well.
        sb.AppendLine("           AND UPPER(TRIM(CONVERT(en_exc.cod_end USING latin1))) NOT IN ('VISUAL', 'PM')")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_sectores sc")
        sb.AppendLine("            ON sc.id_end_requerido = rq.id_end_requerido")
        sb.AppendLine("           AND sc.f_eliminar IS NULL")
        sb.AppendLine("           AND sc.id_end_requerido_r_i IS NOT NULL")
        sb.AppendLine("           AND sc.resultado = 2")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_requeridos_r_i ri")
        sb.AppendLine("            ON ri.id_end_requerido_r_i = sc.id_end_requerido_r_i AND ri.f_eliminar IS NULL")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe")
        ' The reason join is optional, so a missing reason row gives motivo ''.
        sb.AppendLine("    LEFT JOIN DodoM_motivos_rechazo m ON m.id_motivo_rechazo = ri.id_motivo_rechazo")
        sb.AppendLine("    LEFT JOIN gstpr_wm_datos_produccion_union p")
        sb.AppendLine("           ON p.id_union = ua.id_union AND p.f_eliminar IS NULL")
        sb.AppendLine("    LEFT JOIN empleados emp ON emp.cod_empleado = p.soldador1")
        sb.AppendLine("    WHERE ua.f_eliminar IS NULL")
        sb.AppendLine("      AND ua.f_anular IS NULL")
        sb.AppendLine("),")
        ' Produces a priority-2 event for each required END that carries an n_a date. No report is
        ' required, and fecha_evento is the n_a value itself.
        sb.AppendLine("na AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        CONVERT('NA_SIN_INFORME' USING latin1) AS origen,")
        sb.AppendLine("        2 AS prio,")
        sb.AppendLine("        ua.id_isometrico,")
        sb.AppendLine("        ua.weld AS weld_culpable,")
        sb.AppendLine("        CONVERT(NULL USING latin1) AS weld_sucesor,")
        sb.AppendLine("        ua.id_union AS id_union_rechazo,")
        sb.AppendLine("        CAST(NULL AS UNSIGNED) AS id_union_sucesor,")
        sb.AppendLine("        rq.id_end,")
        sb.AppendLine("        CONVERT('' USING latin1) AS cod_informe,")
        sb.AppendLine("        CONVERT('N/A' USING latin1) AS motivo,")
        sb.AppendLine("        CONVERT(IFNULL(NULLIF(TRIM(emp.cod_soldador_Portugal), ''), IFNULL(emp.cod_soldador, '')) USING latin1) AS soldador,")
        sb.AppendLine("        CONVERT(COALESCE(NULLIF(TRIM(emp.nombre_completo), ''), NULLIF(TRIM(CONCAT(IFNULL(emp.nombre, ''), ' ', IFNULL(emp.apellidos, ''))), ''), '') USING latin1) AS nombre_soldador,")
        sb.AppendLine("        p.fecha_soldado AS fecha_soldado,")
        sb.AppendLine("        rq.n_a AS fecha_evento")
        sb.AppendLine("    FROM uniones_asunt ua")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_requeridos rq")
        sb.AppendLine("            ON rq.id_union = ua.id_union")
        sb.AppendLine("           AND rq.f_eliminar IS NULL")
        sb.AppendLine("           AND rq.n_a IS NOT NULL")
        ' Keeps only n_a values from 1900-01-01 onward, so zero or very early dates never become
        ' events.
        sb.AppendLine("           AND rq.n_a >= '1900-01-01'")
        sb.AppendLine("    INNER JOIN gstpr_wm_end en_exc")
        sb.AppendLine("            ON en_exc.id_end = rq.id_end AND en_exc.f_eliminar IS NULL")
        sb.AppendLine("           AND UPPER(TRIM(CONVERT(en_exc.cod_end USING latin1))) NOT IN ('VISUAL', 'PM')")
        sb.AppendLine("    LEFT JOIN gstpr_wm_datos_produccion_union p")
        sb.AppendLine("           ON p.id_union = ua.id_union AND p.f_eliminar IS NULL")
        sb.AppendLine("    LEFT JOIN empleados emp ON emp.cod_empleado = p.soldador1")
        sb.AppendLine("    WHERE ua.f_eliminar IS NULL")
        sb.AppendLine("      AND ua.f_anular IS NULL")
        sb.AppendLine("),")
        ' UNION ALL matches columns by position. All three CTEs must therefore list the same
        ' columns in the same order, and a new column has to be added to each of them in the same
        ' place.
        sb.AppendLine("eventos AS (")
        sb.AppendLine("    SELECT * FROM rf")
        sb.AppendLine("    UNION ALL")
        sb.AppendLine("    SELECT * FROM na")
        sb.AppendLine("    UNION ALL")
        sb.AppendLine("    SELECT * FROM cadena")
        sb.AppendLine("),")
        sb.AppendLine("ranked AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        origen, prio, id_isometrico, weld_culpable, weld_sucesor,")
        sb.AppendLine("        id_union_rechazo, id_union_sucesor, id_end, cod_informe, motivo,")
        sb.AppendLine("        soldador, nombre_soldador, fecha_soldado, fecha_evento,")
        ' Groups rows by isometric, culprit weld and END, with a NULL END counted as 0 so chain
        ' rows share one group. The lowest prio wins, then the latest event, then the lowest union
        ' id. For example, an RF and an NA row for weld 12 on the same END keep only the RF row.
        sb.AppendLine("        ROW_NUMBER() OVER (")
        sb.AppendLine("            PARTITION BY id_isometrico, weld_culpable, IFNULL(id_end, 0)")
        sb.AppendLine("            ORDER BY prio, fecha_evento DESC, id_union_rechazo")
        sb.AppendLine("        ) AS rn,")
        ' Gives the lowest direct (RF or NA) priority for the weld across all its ENDs. The value
        ' is NULL when the weld has only chain events, and the final WHERE relies on this.
        sb.AppendLine("        MIN(CASE WHEN prio < 3 THEN prio END) OVER (")
        sb.AppendLine("            PARTITION BY id_isometrico, weld_culpable")
        sb.AppendLine("        ) AS min_prio_directo")
        sb.AppendLine("    FROM eventos")
        sb.AppendLine("),")
        ' El tipo de obra (ES / PT) es el del contrato_cliente ligado al
        ' asunto actual, no el de otros contratos.
        sb.AppendLine("tipo_obra AS (")
        ' Takes the asunto's non-deleted contract with the highest id. id_grupo_tu 1 becomes ES
        ' and 2 becomes PT; any other value becomes 'g' plus the number, so 7 gives g7. LIMIT 1
        ' guarantees at most one row for the cross join below.
        sb.AppendLine("    SELECT")
        sb.AppendLine("        CONVERT(CASE cc.id_grupo_tu")
        sb.AppendLine("                    WHEN 1 THEN 'ES'")
        sb.AppendLine("                    WHEN 2 THEN 'PT'")
        sb.AppendLine("                    ELSE CONCAT('g', cc.id_grupo_tu)")
        sb.AppendLine("                END USING latin1) AS etiqueta,")
        sb.AppendLine("        cc.id_grupo_tu")
        sb.AppendLine("    FROM DodoM_contrato_cliente cc")
        sb.AppendLine("    WHERE cc.id_asunto = " & asu)
        sb.AppendLine("      AND cc.f_eliminar IS NULL")
        sb.AppendLine("    ORDER BY cc.id_contrato_cliente DESC")
        sb.AppendLine("    LIMIT 1")
        sb.AppendLine(")")
        ' The final projection renames columns to the names the loaders and FusionarDetalleHibrido
        ' read, such as weld_rechazo, informe and end_cod.
        sb.AppendLine("SELECT")
        ' When the asunto has no contract row, the LEFT JOIN leaves both fields NULL and the label
        ' becomes 'g0'.
        sb.AppendLine("    CONVERT(IFNULL(gt.etiqueta, CONCAT('g', IFNULL(gt.id_grupo_tu, 0))) USING latin1) AS tipo_obra,")
        sb.AppendLine("    e.origen,")
        sb.AppendLine("    CONVERT(i.cod_isometrico USING latin1) AS iso,")
        sb.AppendLine("    CONVERT(e.weld_culpable USING latin1) AS weld_rechazo,")
        sb.AppendLine("    CONVERT(IFNULL(e.weld_sucesor, '') USING latin1) AS weld_sucesor,")
        sb.AppendLine("    e.id_union_rechazo,")
        sb.AppendLine("    e.id_union_sucesor,")
        sb.AppendLine("    e.id_end,")
        sb.AppendLine("    CONVERT(IFNULL(en.cod_end, '') USING latin1) AS end_cod,")
        sb.AppendLine("    CONVERT(IFNULL(e.cod_informe, '') USING latin1) AS informe,")
        sb.AppendLine("    CONVERT(IFNULL(e.motivo, '') USING latin1) AS motivo,")
        sb.AppendLine("    CONVERT(IFNULL(e.soldador, '') USING latin1) AS soldador,")
        sb.AppendLine("    CONVERT(IFNULL(e.nombre_soldador, '') USING latin1) AS nombre_soldador,")
        ' Union types SW and SWB map to SW, a blank or missing type maps to '', and any other type
        ' maps to BW.
        sb.AppendLine("    CONVERT(CASE")
        sb.AppendLine("        WHEN UPPER(TRIM(CONVERT(IFNULL(tu.tipo_union, '') USING latin1))) IN ('SW', 'SWB') THEN 'SW'")
        sb.AppendLine("        WHEN NULLIF(TRIM(CONVERT(IFNULL(tu.tipo_union, '') USING latin1)), '') IS NULL THEN ''")
        sb.AppendLine("        ELSE 'BW'")
        sb.AppendLine("    END USING latin1) AS tipo_bw_sw,")
        ' Compares the location code case-insensitively with the two quoted zone codes. A match on
        ' the first gives OBRA, a match on the second gives TALLER, a blank code gives '', and
        ' anything else gives OTRO. If both zone codes are equal, OBRA wins because its WHEN comes
        ' first.
        sb.AppendLine("    CONVERT(CASE")
        sb.AppendLine("        WHEN UPPER(TRIM(CONVERT(IFNULL(ub.cod_ubicacion, '') USING latin1))) = UPPER(" & sq1 & ") THEN 'OBRA'")
        sb.AppendLine("        WHEN UPPER(TRIM(CONVERT(IFNULL(ub.cod_ubicacion, '') USING latin1))) = UPPER(" & sq2 & ") THEN 'TALLER'")
        sb.AppendLine("        WHEN NULLIF(TRIM(CONVERT(IFNULL(ub.cod_ubicacion, '') USING latin1)), '') IS NULL THEN ''")
        sb.AppendLine("        ELSE 'OTRO'")
        sb.AppendLine("    END USING latin1) AS ambito,")
        sb.AppendLine("    e.fecha_soldado")
        sb.AppendLine("FROM ranked e")
        sb.AppendLine("INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = e.id_isometrico")
        sb.AppendLine("LEFT JOIN gstpr_wm_end en ON en.id_end = e.id_end")
        sb.AppendLine("LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g")
        sb.AppendLine("       ON g.id_union = e.id_union_rechazo AND g.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union")
        sb.AppendLine("LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo")
        ' ON 1 = 1 attaches the single tipo_obra row to every result row. No rows are lost when
        ' tipo_obra is empty, because the join is a LEFT JOIN.
        sb.AppendLine("LEFT JOIN tipo_obra gt ON 1 = 1")
        ' Keeps only the first-ranked row of each isometric, weld and END group.
        sb.AppendLine("WHERE e.rn = 1")
        ' A chain row (prio 3) survives only if the weld has no RF or NA event on any END. If weld
        ' 12 has an RF row on one END and a chain row with a NULL END, the chain row is dropped.
        sb.AppendLine("  AND (e.prio < 3 OR e.min_prio_directo IS NULL)")
        ' Newest weld dates come first, and rows with the same date are ordered by isometric code
        ' and weld.
        sb.AppendLine("ORDER BY e.fecha_soldado DESC, i.cod_isometrico, e.weld_culpable;")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Convenience overload that discards both the error text and the Wdump file id. A failure
    ''' shows up only as an empty table.
    ''' </summary>
    Public Function CargarDetalle(funciones As Funciones, idAsunto As Integer) As DataTable
        Dim err As String = ""
        Dim idFic As Long = 0
        Return CargarDetalle(funciones, idAsunto, idFic, err)
    End Function

    ''' <summary>
    ''' Returns the error text but drops the Wdump file id.
    ''' </summary>
    Public Function CargarDetalle(funciones As Funciones, idAsunto As Integer, ByRef errMsg As String) As DataTable
        Dim idFic As Long = 0
        Return CargarDetalle(funciones, idAsunto, idFic, errMsg)
    End Function

    ''' <summary>
    ''' Detalle hibrido: Wdump (historico previo al corte BD) + BD (gstpr_wm_* desde el corte).
    ''' Fallo de Wdump sin filas -> aborta. Fallo de BD -> se informa en errMsg y se omite la parte BD.
    ''' </summary>
    Public Function CargarDetalle(funciones As Funciones, idAsunto As Integer, ByRef idFicheroWdump As Long, ByRef errMsg As String) As DataTable
        ' Both outputs are reset first, so every early return leaves defined values for the
        ' caller.
        errMsg = ""
        idFicheroWdump = 0
        ' A missing connection helper or a non-positive asunto id returns an empty table with a
        ' message, and no queries are run.
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            errMsg = "Asunto o conexion no validos."
            Return New DataTable()
        End If

        ' Runs the Wdump volumetric load on the thread pool. Lambdas cannot write ByRef
        ' parameters, so its table, file id and error come back packed in a tuple.
        Dim tWdump As Task(Of Tuple(Of DataTable, Long, String)) = Task.Run(Function()
                                                                                Dim errWd As String = ""
                                                                                Dim idF As Long = 0
                                                                                Dim dt As DataTable = SelriraRepairRateConsultas.CargarDetalleVolumetrico(funciones, idAsunto, idF, errWd, True)
                                                                                Return Tuple.Create(dt, idF, errWd)
                                                                            End Function)
        ' Runs the BD load concurrently, limited to rows on or after FechaCorteBdYWdump. Its table
        ' and error are returned in a tuple as well.
        Dim tBd As Task(Of Tuple(Of DataTable, String)) = Task.Run(Function()
                                                                       Dim errBd As String = ""
                                                                       Dim dt As DataTable = CargarDetalleBdDesdeCorte(funciones, idAsunto, FechaCorteBdYWdump, errBd)
                                                                       Return Tuple.Create(dt, errBd)
                                                                   End Function)
        ' Blocks until both loads finish. An exception thrown inside either task surfaces here as
        ' an AggregateException and is not caught in this method.
        Task.WaitAll(tWdump, tBd)

        Dim rW = tWdump.Result
        Dim rB = tBd.Result
        ' The file id is passed out even when the load then ends with an error.
        idFicheroWdump = rW.Item2

        Dim dtW As DataTable = rW.Item1
        Dim errW As String = rW.Item3
        Dim dtB As DataTable = rB.Item1
        Dim errB As String = rB.Item2

        ' A Wdump error aborts only when Wdump returned no rows. If it returned rows, the error is
        ' set aside and the merge goes ahead.
        If errW.Length > 0 Then
            If dtW Is Nothing OrElse dtW.Rows.Count = 0 Then
                errMsg = errW
                Return New DataTable()
            End If
        End If
        ' A BD error is reported in errMsg. The result then holds Wdump rows only.
        If errB.Length > 0 OrElse dtB Is Nothing Then
            ' The BD error becomes errMsg, and an empty table stands in for the BD rows, so the
            ' merge adds none of them.
            errMsg = errB
            dtB = New DataTable()
        End If

        ' The merge again discards BD rows dated before the cut-off, on top of the SQL filter.
        Dim fusion = FusionarDetalleHibrido(dtW, dtB, FechaCorteBdYWdump)
        ' When the merge produced nothing and Wdump had reported an error, the Wdump error
        ' replaces any BD message.
        If errW.Length > 0 AndAlso fusion.Rows.Count = 0 Then
            errMsg = errW
        End If
        Return fusion
    End Function

    ''' <summary>
    ''' Detalle BD filtrado por fecha >= fechaCorte.
    ''' Acota por gstpr_wm_end_requeridos.n_a >= fechaCorte (NA) y por
    ''' fecha_soldado/informe.f_crear/requerido.f_crear >= fechaCorte (INFORME_RF).
    ''' </summary>
    Public Function CargarDetalleBdDesdeCorte(funciones As Funciones, idAsunto As Integer, fechaCorte As DateTime, ByRef errMsg As String) As DataTable
        ' The error is cleared first, so an empty errMsg on return means the query ran.
        errMsg = ""
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            errMsg = "Asunto o conexion no validos."
            Return New DataTable()
        End If

        ' Looks up the asunto's zone codes. A missing lookup result or a blank code falls back to
        ' "F" for obra and "S" for taller, matching the SQL builder's defaults.
        Dim zp = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto)
        Dim codZonaObra = If(zp Is Nothing OrElse String.IsNullOrWhiteSpace(zp.CodZona1), "F", zp.CodZona1.Trim())
        Dim codZonaTaller = If(zp Is Nothing OrElse String.IsNullOrWhiteSpace(zp.CodZona2), "S", zp.CodZona2.Trim())

        Try
            ' The SQL is built inside the Try, so any failure while building it is also turned
            ' into errMsg.
            Dim sql = SqlDetalleBdDesdeCorte(idAsunto, fechaCorte, codZonaObra, codZonaTaller)
            Dim dt As DataTable = funciones.Consulta_datatable(sql, TimeoutExportSegundos)
            ' A Nothing result from Consulta_datatable is treated as a timeout or query error.
            If dt Is Nothing Then
                errMsg = "Timeout o error al consultar rechazos BD desde corte."
                Return New DataTable()
            End If
            Return dt
        Catch ex As Exception
            errMsg = ex.Message
            Return New DataTable()
        End Try
    End Function

    ''' <summary>
    ''' Detalle BD sin limite de fecha.
    ''' </summary>
    Public Function CargarDetalleBd(funciones As Funciones, idAsunto As Integer, ByRef errMsg As String) As DataTable
        ' Mirrors CargarDetalleBdDesdeCorte, but runs SqlDetalle, which has no date limit and also
        ' includes chain events and the tipo_obra label.
        errMsg = ""
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            errMsg = "Asunto o conexion no validos."
            Return New DataTable()
        End If
        Dim zp = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto)
        Dim codZonaObra = If(zp Is Nothing OrElse String.IsNullOrWhiteSpace(zp.CodZona1), "F", zp.CodZona1.Trim())
        Dim codZonaTaller = If(zp Is Nothing OrElse String.IsNullOrWhiteSpace(zp.CodZona2), "S", zp.CodZona2.Trim())
        Try
            Dim dt As DataTable = funciones.Consulta_datatable(SqlDetalle(idAsunto, codZonaObra, codZonaTaller), TimeoutExportSegundos)
            If dt Is Nothing Then
                ' The message includes the timeout in seconds, for example "(limite 120 s)".
                errMsg = "Timeout o error al consultar rechazos BD (limite " & TimeoutExportSegundos.ToString(CultureInfo.InvariantCulture) & " s)."
                Return New DataTable()
            End If
            Return dt
        Catch ex As Exception
            errMsg = ex.Message
            Return New DataTable()
        End Try
    End Function

    ''' <summary>
    ''' SQL de rechazos BD (INFORME_RF y NA_SIN_INFORME) acotado por
    ''' <paramref name="fechaCorte"/>, con exclusion VISUAL/PM y sin eliminaciones.
    ''' </summary>
    Public Function SqlDetalleBdDesdeCorte(idAsunto As Integer,
                                           fechaCorte As DateTime,
                                           Optional codZonaObra As String = "F",
                                           Optional codZonaTaller As String = "S") As String
        ' Returns the BD rejection query restricted to the cut-off date. Only RF and NA events are
        ' produced here: there is no successor-chain CTE and no tipo_obra lookup, and the output
        ' columns match SqlDetalle so both feed the same merge.
        Dim asu As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim sq1 As String = "'" & (If(codZonaObra, "F")).Trim().Replace("'", "''") & "'"
        Dim sq2 As String = "'" & (If(codZonaTaller, "S")).Trim().Replace("'", "''") & "'"
        ' The cut-off is formatted as a quoted yyyy-MM-dd literal with invariant digits. The time
        ' of day is dropped, so the comparisons below include the whole cut-off day.
        Dim corteSql As String = "'" & fechaCorte.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture) & "'"
        Dim sb As New StringBuilder()

        sb.AppendLine("WITH")
        ' The same union list as in SqlDetalle, without f_crear, which no CTE here needs.
        sb.AppendLine("uniones_asunt AS (")
        sb.AppendLine("    SELECT u.id_union, u.id_isometrico, u.f_eliminar, u.f_anular,")
        sb.AppendLine("           UPPER(TRIM(CONVERT(u.cod_union USING latin1))) AS weld")
        sb.AppendLine("    FROM gstpr_wm_isometricos i")
        sb.AppendLine("    INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = i.id_isometrico")
        sb.AppendLine("    WHERE i.id_asunto = " & asu & " AND i.f_eliminar IS NULL")
        sb.AppendLine("),")
        sb.AppendLine("rf AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        CONVERT('INFORME_RF' USING latin1) AS origen,")
        sb.AppendLine("        1 AS prio,")
        sb.AppendLine("        ua.id_isometrico,")
        ' El weld registrado en gstpr_wm_uniones puede llevar sufijo Cxx/Rxx
        ' (ej: "2C10") o no. Normalizamos: weld_culpable = base;
        ' weld_sucesor = NULL si no hay sufijo; weld_sucesor = weld tal cual si lo hay.
        sb.AppendLine("        CASE")
        ' Unlike sucesores in SqlDetalle, the base here need not be numeric. "2C10" gives culprit
        ' "2" with successor "2C10", "A1R2" gives "A1" with successor "A1R2", and "15" stays "15"
        ' with a NULL successor.
        sb.AppendLine("            WHEN ua.weld REGEXP '[CR][0-9]+$' THEN REGEXP_REPLACE(ua.weld, '[CR][0-9]+$', '')")
        sb.AppendLine("            ELSE ua.weld")
        sb.AppendLine("        END AS weld_culpable,")
        sb.AppendLine("        CASE")
        sb.AppendLine("            WHEN ua.weld REGEXP '[CR][0-9]+$' THEN ua.weld")
        sb.AppendLine("            ELSE CONVERT(NULL USING latin1)")
        sb.AppendLine("        END AS weld_sucesor,")
        sb.AppendLine("        ua.id_union AS id_union_rechazo,")
        sb.AppendLine("        CAST(NULL AS UNSIGNED) AS id_union_sucesor,")
        sb.AppendLine("        rq.id_end,")
        sb.AppendLine("        CONVERT(IFNULL(inf.cod_end_informe, '') USING latin1) AS cod_informe,")
        sb.AppendLine("        CONVERT(IFNULL(m.codigo, '') USING latin1) AS motivo,")
        sb.AppendLine("        CONVERT(IFNULL(NULLIF(TRIM(emp.cod_soldador_Portugal), ''), IFNULL(emp.cod_soldador, '')) USING latin1) AS soldador,")
        sb.AppendLine("        CONVERT(COALESCE(NULLIF(TRIM(emp.nombre_completo), ''), NULLIF(TRIM(CONCAT(IFNULL(emp.nombre, ''), ' ', IFNULL(emp.apellidos, ''))), ''), '') USING latin1) AS nombre_soldador,")
        ' The weld date comes from the live production row, or else from the union's latest
        ' deleted production row.
        sb.AppendLine("        COALESCE(p.fecha_soldado, p_hist.fecha_soldado) AS fecha_soldado")
        sb.AppendLine("    FROM uniones_asunt ua")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_union = ua.id_union AND rq.f_eliminar IS NULL")
        sb.AppendLine("    INNER JOIN gstpr_wm_end en_exc ON en_exc.id_end = rq.id_end AND en_exc.f_eliminar IS NULL")
        sb.AppendLine("           AND UPPER(TRIM(CONVERT(en_exc.cod_end USING latin1))) NOT IN ('VISUAL', 'PM')")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_sectores sc ON sc.id_end_requerido = rq.id_end_requerido")
        sb.AppendLine("           AND sc.f_eliminar IS NULL AND sc.id_end_requerido_r_i IS NOT NULL AND sc.resultado = 2")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido_r_i = sc.id_end_requerido_r_i AND ri.f_eliminar IS NULL")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe")
        sb.AppendLine("    LEFT JOIN DodoM_motivos_rechazo m ON m.id_motivo_rechazo = ri.id_motivo_rechazo")
        sb.AppendLine("    LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = ua.id_union AND p.f_eliminar IS NULL")
        ' This correlated subquery picks the highest-id deleted production record of the same
        ' union, so p_hist is at most one row.
        sb.AppendLine("    LEFT JOIN gstpr_wm_datos_produccion_union p_hist ON p_hist.id_datos_produccion_union = (SELECT MAX(px.id_datos_produccion_union) FROM gstpr_wm_datos_produccion_union px WHERE px.id_union = ua.id_union AND px.f_eliminar IS NOT NULL)")
        sb.AppendLine("    LEFT JOIN empleados emp ON emp.cod_empleado = COALESCE(p.soldador1, p_hist.soldador1)")
        sb.AppendLine("    WHERE ua.f_eliminar IS NULL AND ua.f_anular IS NULL")
        ' The row is kept only if the first date present is on or after the cut-off. That date is
        ' the live weld date, then the historical weld date, then the report's creation day, then
        ' the requirement's creation day. If all four are NULL, the comparison is not true and the
        ' row is dropped.
        sb.AppendLine("      AND COALESCE(p.fecha_soldado, p_hist.fecha_soldado, DATE(inf.f_crear), DATE(rq.f_crear)) >= " & corteSql)
        sb.AppendLine("),")
        sb.AppendLine("na AS (")
        sb.AppendLine("    SELECT")
        sb.AppendLine("        CONVERT('NA_SIN_INFORME' USING latin1) AS origen,")
        sb.AppendLine("        2 AS prio,")
        sb.AppendLine("        ua.id_isometrico,")
        ' Para N/A normalizamos igual que en RF: el weld_culpable es la base
        ' sin sufijo, weld_sucesor el sufijo tal cual si lo hay.
        sb.AppendLine("        CASE")
        sb.AppendLine("            WHEN ua.weld REGEXP '[CR][0-9]+$' THEN REGEXP_REPLACE(ua.weld, '[CR][0-9]+$', '')")
        sb.AppendLine("            ELSE ua.weld")
        sb.AppendLine("        END AS weld_culpable,")
        sb.AppendLine("        CASE")
        sb.AppendLine("            WHEN ua.weld REGEXP '[CR][0-9]+$' THEN ua.weld")
        sb.AppendLine("            ELSE CONVERT(NULL USING latin1)")
        sb.AppendLine("        END AS weld_sucesor,")
        sb.AppendLine("        ua.id_union AS id_union_rechazo,")
        sb.AppendLine("        CAST(NULL AS UNSIGNED) AS id_union_sucesor,")
        sb.AppendLine("        rq.id_end,")
        sb.AppendLine("        CONVERT('' USING latin1) AS cod_informe,")
        sb.AppendLine("        CONVERT('N/A' USING latin1) AS motivo,")
        sb.AppendLine("        CONVERT(IFNULL(NULLIF(TRIM(emp.cod_soldador_Portugal), ''), IFNULL(emp.cod_soldador, '')) USING latin1) AS soldador,")
        sb.AppendLine("        CONVERT(COALESCE(NULLIF(TRIM(emp.nombre_completo), ''), NULLIF(TRIM(CONCAT(IFNULL(emp.nombre, ''), ' ', IFNULL(emp.apellidos, ''))), ''), '') USING latin1) AS nombre_soldador,")
        sb.AppendLine("        COALESCE(p.fecha_soldado, p_hist.fecha_soldado) AS fecha_soldado")
        sb.AppendLine("    FROM uniones_asunt ua")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_union = ua.id_union AND rq.f_eliminar IS NULL")
        ' The n_a date itself must be on or after the cut-off before the row is considered.
        sb.AppendLine("           AND rq.n_a IS NOT NULL AND rq.n_a >= " & corteSql)
        sb.AppendLine("    INNER JOIN gstpr_wm_end en_exc ON en_exc.id_end = rq.id_end AND en_exc.f_eliminar IS NULL")
        sb.AppendLine("           AND UPPER(TRIM(CONVERT(en_exc.cod_end USING latin1))) NOT IN ('VISUAL', 'PM')")
        sb.AppendLine("    LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = ua.id_union AND p.f_eliminar IS NULL")
        sb.AppendLine("    LEFT JOIN gstpr_wm_datos_produccion_union p_hist ON p_hist.id_datos_produccion_union = (SELECT MAX(px.id_datos_produccion_union) FROM gstpr_wm_datos_produccion_union px WHERE px.id_union = ua.id_union AND px.f_eliminar IS NOT NULL)")
        sb.AppendLine("    LEFT JOIN empleados emp ON emp.cod_empleado = COALESCE(p.soldador1, p_hist.soldador1)")
        sb.AppendLine("    WHERE ua.f_eliminar IS NULL AND ua.f_anular IS NULL")
        ' This second check uses the weld date whenever one is known. A N/A mark made after the
        ' cut-off on a weld welded before it is therefore excluded; n_a counts only when no weld
        ' date exists.
        sb.AppendLine("      AND COALESCE(p.fecha_soldado, p_hist.fecha_soldado, DATE(rq.n_a)) >= " & corteSql)
        sb.AppendLine("),")
        ' Only two sources are unioned, so every row that reaches ranked has prio 1 or 2.
        sb.AppendLine("eventos AS (")
        sb.AppendLine("    SELECT * FROM rf")
        sb.AppendLine("    UNION ALL")
        sb.AppendLine("    SELECT * FROM na")
        sb.AppendLine("),")
        sb.AppendLine("ranked AS (")
        sb.AppendLine("    SELECT origen, prio, id_isometrico, weld_culpable, weld_sucesor,")
        sb.AppendLine("           id_union_rechazo, id_union_sucesor, id_end, cod_informe, motivo,")
        sb.AppendLine("           soldador, nombre_soldador, fecha_soldado,")
        ' There is no event date here, so ties within an isometric, weld and END group are broken
        ' by RF before NA and then by the lowest union id.
        sb.AppendLine("           ROW_NUMBER() OVER (")
        sb.AppendLine("               PARTITION BY id_isometrico, weld_culpable, IFNULL(id_end, 0)")
        sb.AppendLine("               ORDER BY prio, id_union_rechazo")
        sb.AppendLine("           ) AS rn")
        sb.AppendLine("    FROM eventos")
        sb.AppendLine(")")
        sb.AppendLine("SELECT")
        ' An empty tipo_obra column keeps the output layout identical to SqlDetalle's.
        sb.AppendLine("    CONVERT('' USING latin1) AS tipo_obra,")
        sb.AppendLine("    e.origen,")
        sb.AppendLine("    CONVERT(i.cod_isometrico USING latin1) AS iso,")
        sb.AppendLine("    CONVERT(e.weld_culpable USING latin1) AS weld_rechazo,")
        sb.AppendLine("    CONVERT(IFNULL(e.weld_sucesor, '') USING latin1) AS weld_sucesor,")
        sb.AppendLine("    e.id_union_rechazo,")
        sb.AppendLine("    e.id_union_sucesor,")
        sb.AppendLine("    e.id_end,")
        sb.AppendLine("    CONVERT(IFNULL(en.cod_end, '') USING latin1) AS end_cod,")
        sb.AppendLine("    CONVERT(IFNULL(e.cod_informe, '') USING latin1) AS informe,")
        sb.AppendLine("    CONVERT(IFNULL(e.motivo, '') USING latin1) AS motivo,")
        sb.AppendLine("    CONVERT(IFNULL(e.soldador, '') USING latin1) AS soldador,")
        sb.AppendLine("    CONVERT(IFNULL(e.nombre_soldador, '') USING latin1) AS nombre_soldador,")
        sb.AppendLine("    CONVERT(CASE")
        sb.AppendLine("        WHEN UPPER(TRIM(CONVERT(IFNULL(tu.tipo_union, '') USING latin1))) IN ('SW', 'SWB') THEN 'SW'")
        sb.AppendLine("        WHEN NULLIF(TRIM(CONVERT(IFNULL(tu.tipo_union, '') USING latin1)), '') IS NULL THEN ''")
        sb.AppendLine("        ELSE 'BW'")
        sb.AppendLine("    END USING latin1) AS tipo_bw_sw,")
        sb.AppendLine("    CONVERT(CASE")
        sb.AppendLine("        WHEN UPPER(TRIM(CONVERT(IFNULL(ub.cod_ubicacion, '') USING latin1))) = UPPER(" & sq1 & ") THEN 'OBRA'")
        sb.AppendLine("        WHEN UPPER(TRIM(CONVERT(IFNULL(ub.cod_ubicacion, '') USING latin1))) = UPPER(" & sq2 & ") THEN 'TALLER'")
        sb.AppendLine("        WHEN NULLIF(TRIM(CONVERT(IFNULL(ub.cod_ubicacion, '') USING latin1)), '') IS NULL THEN ''")
        sb.AppendLine("        ELSE 'OTRO'")
        sb.AppendLine("    END USING latin1) AS ambito,")
        sb.AppendLine("    e.fecha_soldado")
        sb.AppendLine("FROM ranked e")
        sb.AppendLine("INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = e.id_isometrico")
        sb.AppendLine("LEFT JOIN gstpr_wm_end en ON en.id_end = e.id_end")
        sb.AppendLine("LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g")
        sb.AppendLine("       ON g.id_union = e.id_union_rechazo AND g.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union")
        sb.AppendLine("LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo")
        ' No priority filter is needed here because chain events never appear in this query.
        sb.AppendLine("WHERE e.rn = 1;")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Esquema unificado para el detalle hibrido de rechazos.
    ''' Se alimenta con filas de Wdump y BD.
    ''' </summary>
    Private Function CrearEsquemaDetalleUnificado() As DataTable
        ' Target layout shared by both sources. fuente marks WDUMP or BD, and fecha_soldado holds
        ' dates with the time removed, or DBNull when no date was found.
        Dim dt As New DataTable()
        dt.Columns.Add("fuente", GetType(String))
        dt.Columns.Add("origen", GetType(String))
        dt.Columns.Add("resultado", GetType(String))
        dt.Columns.Add("iso", GetType(String))
        dt.Columns.Add("weld", GetType(String))
        dt.Columns.Add("weld_sucesor", GetType(String))
        dt.Columns.Add("soldador", GetType(String))
        dt.Columns.Add("nombre_soldador", GetType(String))
        dt.Columns.Add("tipo_bw_sw", GetType(String))
        dt.Columns.Add("ambito", GetType(String))
        dt.Columns.Add("rt_report", GetType(String))
        dt.Columns.Add("informe", GetType(String))
        dt.Columns.Add("motivo", GetType(String))
        dt.Columns.Add("end_cod", GetType(String))
        dt.Columns.Add("fecha_soldado", GetType(DateTime))
        Return dt
    End Function

    ''' <summary>
    ''' Fusiona el detalle Wdump (historico) con el detalle
    ''' BD (gstpr_wm_* >= FechaCorteBdYWdump).
    ''' Las filas BD con fecha anterior al corte se descartan.
    ''' </summary>
    Public Function FusionarDetalleHibrido(dtWdump As DataTable, dtBd As DataTable, fechaCorte As DateTime) As DataTable
        ' Appends every Wdump row first, then the BD rows that pass the cut-off check. Nothing is
        ' de-duplicated here; AplicarRejBdEnHojasResumen skips overlapping welds later.
        Dim dtUnificado As DataTable = CrearEsquemaDetalleUnificado()

        ' Parte A: Wdump historico. Cada fila ya representa la union
        ' y su weld/outWeld final.
        If dtWdump IsNot Nothing Then
            For Each r As DataRow In dtWdump.Rows
                Dim nr As DataRow = dtUnificado.NewRow()
                ' Convert.ToString turns DBNull into an empty string. The result is trimmed and
                ' upper-cased, and a blank value is treated as REJ.
                Dim resultadoCrudo As String = Convert.ToString(r("resultado"), CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                If resultadoCrudo.Length = 0 Then resultadoCrudo = "REJ"
                nr("fuente") = "WDUMP"
                ' Only an exact ACC result becomes WDUMP_ACC. Every other value, including unknown
                ' codes, becomes WDUMP_REJ, while resultado keeps the raw code.
                nr("origen") = If(resultadoCrudo = "ACC", "WDUMP_ACC", "WDUMP_REJ")
                nr("resultado") = resultadoCrudo
                nr("iso") = ColStr(r, "iso")

                ' En la vista Wdump, weld = weld culpable y weld_sucesor = sucesor (si existe).
                Dim welCulp As String = ColStr(r, "weld")
                ' The successor column is optional in the Wdump table. When it is absent, the
                ' value is treated as blank.
                Dim welOut As String = If(dtWdump.Columns.Contains("weld_sucesor"), ColStr(r, "weld_sucesor"), "")
                ' Without a successor, the weld is split itself: "12C1" gives weld "12" and
                ' successor "12C1", while "12" gives "12" and "".
                If welOut.Length = 0 Then
                    Dim sep = SepararWeldBaseYSucesor(welCulp)
                    nr("weld") = sep.Item1
                    nr("weld_sucesor") = sep.Item2
                Else
                    ' With a successor, the given weld is kept as it is. If it is blank, the base
                    ' is derived from the successor, so successor "7R2" gives weld "7".
                    nr("weld") = If(welCulp.Length > 0, welCulp, SepararWeldBaseYSucesor(welOut).Item1)
                    nr("weld_sucesor") = welOut
                End If
                nr("soldador") = ColStr(r, "soldador")
                nr("nombre_soldador") = ColStr(r, "nombre_soldador")
                nr("tipo_bw_sw") = ColStr(r, "tipo_bw_sw")
                nr("ambito") = ColStr(r, "ambito")
                nr("rt_report") = ColStr(r, "rt_report")
                ' The report code is copied into informe too, so filters and sheets read the
                ' report from the same column for both sources.
                nr("informe") = ColStr(r, "rt_report")
                nr("motivo") = ""
                nr("end_cod") = ""
                ' Dates that cannot be parsed end up as DBNull rather than failing the row.
                AsignarFechaNormalizada(nr, "fecha_soldado", r("fecha_soldado"))
                dtUnificado.Rows.Add(nr)
            Next
        End If

        ' Parte B: BD (>= fechaCorte).
        If dtBd IsNot Nothing Then
            For Each rb As DataRow In dtBd.Rows
                ' A missing or unreadable BD date parses to MinValue. Such rows are kept, because
                ' only a real date earlier than the cut-off day skips the row.
                Dim fechaRow = ParseFechaFlexible(rb("fecha_soldado"))
                If fechaRow <> Date.MinValue AndAlso fechaRow.Date < fechaCorte.Date Then
                    ' Fila BD anterior al corte: se omite.
                    Continue For
                End If
                Dim nr As DataRow = dtUnificado.NewRow()
                ' origen keeps the query's label, upper-cased, so ConstruirResumen can count
                ' INFORME_RF, NA_SIN_INFORME and CADENA_CR rows.
                Dim origenBd As String = ColStr(rb, "origen").ToUpperInvariant()
                nr("fuente") = "BD"
                nr("origen") = origenBd
                ' The BD queries only return rejection events, so every BD row is marked REJ.
                nr("resultado") = "REJ"
                nr("iso") = ColStr(rb, "iso")

                ' En BD: weld_rechazo es el culpable, weld_sucesor el sucesor si lo hay.
                Dim welRechazoBd As String = If(dtBd.Columns.Contains("weld_rechazo"), ColStr(rb, "weld_rechazo"), ColStr(rb, "weld"))
                Dim welSucesorBd As String = ColStr(rb, "weld_sucesor")
                ' The base always comes from splitting the culprit weld. An explicit successor
                ' from the query wins over the one derived from the split.
                Dim sepBd = SepararWeldBaseYSucesor(welRechazoBd)
                If welSucesorBd.Length > 0 Then
                    nr("weld") = sepBd.Item1
                    nr("weld_sucesor") = welSucesorBd
                Else
                    nr("weld") = sepBd.Item1
                    nr("weld_sucesor") = sepBd.Item2
                End If
                nr("soldador") = ColStr(rb, "soldador")
                nr("nombre_soldador") = ColStr(rb, "nombre_soldador")
                nr("tipo_bw_sw") = ColStr(rb, "tipo_bw_sw")
                nr("ambito") = ColStr(rb, "ambito")
                nr("rt_report") = ""
                nr("informe") = ColStr(rb, "informe")
                nr("motivo") = ColStr(rb, "motivo")
                nr("end_cod") = ColStr(rb, "end_cod")
                AsignarFechaNormalizada(nr, "fecha_soldado", rb("fecha_soldado"))
                dtUnificado.Rows.Add(nr)
            Next
        End If

        Return dtUnificado
    End Function

    ''' <summary>
    ''' Separa weld base + sufijo C/R numerico. Devuelve (base, sucesor).
    ''' </summary>
    Public Function SepararWeldBaseYSucesor(weld As String) As Tuple(Of String, String)
        ' The input is trimmed and upper-cased, and Nothing counts as empty. The lazy first group
        ' takes the shortest prefix that still lets C or R plus digits end the code. "12c3" gives
        ' ("12", "12C3"), and "12C1R2" gives ("12C1", "12C1R2"). The second item is the whole
        ' weld, not just its suffix.
        Dim w As String = (If(weld, "")).Trim().ToUpperInvariant()
        If w.Length = 0 Then Return Tuple.Create("", "")
        Dim m = System.Text.RegularExpressions.Regex.Match(w, "^(.*?)([CR][0-9]+)$")
        ' An empty prefix is rejected, so "C3" stays ("C3", "") instead of getting a blank base.
        If m.Success AndAlso m.Groups(1).Value.Length > 0 Then
            Return Tuple.Create(m.Groups(1).Value, w)
        End If
        Return Tuple.Create(w, "")
    End Function

    ''' <summary>
    ''' Writes the date part of the parsed value, or DBNull when parsing gives MinValue.
    ''' </summary>
    Private Sub AsignarFechaNormalizada(row As DataRow, col As String, valor As Object)
        Dim f As DateTime = ParseFechaFlexible(valor)
        If f = Date.MinValue Then
            row(col) = DBNull.Value
        Else
            row(col) = f.Date
        End If
    End Sub

    ''' <summary>
    ''' Returns "" for a detached row, a missing column or DBNull, so callers can read optional
    ''' columns without checking for them first.
    ''' </summary>
    Private Function ColStr(row As DataRow, col As String) As String
        If row Is Nothing OrElse row.Table Is Nothing Then Return ""
        If Not row.Table.Columns.Contains(col) Then Return ""
        If IsDBNull(row(col)) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Date values are returned with the time removed. Any other value is converted to invariant
    ''' text and parsed by the string overload.
    ''' </summary>
    Public Function ParseFechaFlexible(valor As Object) As DateTime
        If valor Is Nothing OrElse IsDBNull(valor) Then Return Date.MinValue

        If TypeOf valor Is DateTime Then
            Return CType(valor, DateTime).Date
        End If
        If TypeOf valor Is Date Then
            Return CType(valor, Date).Date
        End If

        Return ParseFechaFlexible(Convert.ToString(valor, CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' Tries several approaches in turn and returns the date part of the first that works, or
    ''' MinValue if none does. Exact day-first formats come first, so an ambiguous numeric date such
    ''' as dd/MM/yyyy is read with the day before the month.
    ''' </summary>
    Public Function ParseFechaFlexible(valor As String) As DateTime
        Dim s As String = (If(valor, "")).Trim()
        If s.Length = 0 Then Return Date.MinValue

        Dim dt As DateTime
        ' es-ES provides Spanish month abbreviations for the dd-MMM-yyyy patterns, and its
        ' day-first conventions for the free parse below.
        Dim esCulture As Globalization.CultureInfo = Globalization.CultureInfo.GetCultureInfo("es-ES")

        ' Prioridad formato europeo (dd/MM/yyyy).
        If DateTime.TryParseExact(
            s,
            New String() {"dd/MM/yyyy", "d/M/yyyy", "dd-MM-yyyy", "d-M-yyyy",
                           "yyyy-MM-dd", "yyyy/MM/dd",
                           "dd/MM/yyyy HH:mm:ss", "yyyy-MM-dd HH:mm:ss",
                           "dd-MMM-yyyy", "d-MMM-yyyy"},
            esCulture,
            Globalization.DateTimeStyles.AllowWhiteSpaces,
            dt) Then
            Return dt.Date
        End If

        ' Fallback invariante.
        If DateTime.TryParseExact(
            s,
            New String() {"dd/MM/yyyy", "d/M/yyyy", "yyyy-MM-dd",
                           "dd/MM/yyyy HH:mm:ss", "yyyy-MM-dd HH:mm:ss",
                           "dd-MMM-yyyy"},
            Globalization.CultureInfo.InvariantCulture,
            Globalization.DateTimeStyles.AllowWhiteSpaces,
            dt) Then
            Return dt.Date
        End If

        ' Free-form parsing is the last resort, first under es-ES and then under invariant rules.
        ' Text neither can read becomes MinValue.
        If DateTime.TryParse(s, esCulture, Globalization.DateTimeStyles.None, dt) Then Return dt.Date
        If DateTime.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then Return dt.Date
        Return Date.MinValue
    End Function

    ''' <summary>
    ''' Carga la fuente por soldador (Wdump) usada para construir las hojas
    ''' del Excel de rechazos soldadores.
    ''' </summary>
    Public Function CargarFuenteResumen(funciones As Funciones, idAsunto As Integer,
                                        ByRef idFicheroWdump As Long, ByRef errMsg As String) As DataTable
        ' Delegates directly to the per-welder Wdump load. Its file id and error reach the caller
        ' through the same ByRef parameters.
        Return SelriraRepairRateConsultas.CargarPorSoldador(funciones, idAsunto, idFicheroWdump, errMsg)
    End Function

    ''' <summary>
    ''' Construye las 6 hojas del Excel de rechazos soldadores usando la logica
    ''' del modulo INSPECCION SELRIRA (Repair Rate BW/SW). REJ se completa con los
    ''' eventos BD desde el corte: el "acc" se deriva de total_volumetric_nde - rej.
    ''' </summary>
    Public Function ConstruirHojasResumen(dtSrcWdump As DataTable,
                                          Optional dtDetalleHibrido As DataTable = Nothing) As List(Of DataTable)
        ' Six sheets, BW then SW, each for all zones, CAMPO and TALLER. AplicarRejBdEnHojasResumen
        ' matches sheets by position, so this order must stay in step with its ambitos and
        ' tiposHoja arrays.
        Dim hojas As List(Of DataTable) = New List(Of DataTable)() From {
            SelriraRepairRateConsultas.ConstruirHoja(dtSrcWdump, "BW", "BW WELD", "", "BW"),
            SelriraRepairRateConsultas.ConstruirHoja(dtSrcWdump, "BW", "BW WELD", "CAMPO", "BW Obra"),
            SelriraRepairRateConsultas.ConstruirHoja(dtSrcWdump, "BW", "BW WELD", "TALLER", "BW Taller"),
            SelriraRepairRateConsultas.ConstruirHoja(dtSrcWdump, "SW", "SW WELD", "", "SW"),
            SelriraRepairRateConsultas.ConstruirHoja(dtSrcWdump, "SW", "SW WELD", "CAMPO", "SW Obra"),
            SelriraRepairRateConsultas.ConstruirHoja(dtSrcWdump, "SW", "SW WELD", "TALLER", "SW Taller")
        }
        ' BD rejections are added only when a hybrid detail with rows is supplied. Otherwise the
        ' sheets reflect Wdump alone.
        If dtDetalleHibrido IsNot Nothing AndAlso dtDetalleHibrido.Rows.Count > 0 Then
            AplicarRejBdEnHojasResumen(hojas, dtDetalleHibrido)
        End If
        Return hojas
    End Function

    Private Sub AplicarRejBdEnHojasResumen(hojas As List(Of DataTable), dtDetalle As DataTable)
        If hojas Is Nothing OrElse dtDetalle Is Nothing Then Return

        ' Collects iso|weld keys of Wdump rejections, ignoring case. BD rows with the same key are
        ' already counted by Wdump and are skipped below.
        Dim weldsWdumpRejSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In dtDetalle.Rows
            If String.Equals(ColStr(r, "fuente"), "WDUMP", StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(ColStr(r, "resultado"), "REJ", StringComparison.OrdinalIgnoreCase) Then
                weldsWdumpRejSet.Add(ColStr(r, "iso") & "|" & ColStr(r, "weld"))
            End If
        Next

        ' These two arrays run parallel to the sheet list. An empty zone means the sheet accepts
        ' every zone.
        Dim ambitos As String() = {"", "OBRA", "TALLER", "", "OBRA", "TALLER"}
        Dim tiposHoja As String() = {"BW", "BW", "BW", "SW", "SW", "SW"}

        ' Processes at most six sheets, and fewer if the list is shorter.
        For i As Integer = 0 To Math.Min(hojas.Count, 6) - 1
            Dim tipoHoja As String = tiposHoja(i)
            Dim ambitoHoja As String = ambitos(i)

            ' Mapa extras REJ por soldador (weld culpable BD no duplicado en Wdump).
            Dim extraPorSoldador As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim nombresPorSoldador As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

            For Each r As DataRow In dtDetalle.Rows
                ' Only BD rows add to the sheets; Wdump rows are already part of the source the
                ' sheets were built from.
                If Not String.Equals(ColStr(r, "fuente"), "BD", StringComparison.OrdinalIgnoreCase) Then Continue For

                Dim tp As String = ColStr(r, "tipo_bw_sw").ToUpperInvariant()
                ' SWB is folded into SW. Rows with a blank type match no sheet and are never
                ' added.
                If tp = "SWB" Then tp = "SW"
                If tp <> tipoHoja Then Continue For

                Dim amb As String = ColStr(r, "ambito").ToUpperInvariant()
                ' CAMPO counts as OBRA, so either label lands on the obra sheets.
                If amb = "CAMPO" Then amb = "OBRA"
                ' The all-zone sheets accept any zone, including blank and OTRO.
                If ambitoHoja.Length > 0 AndAlso amb <> ambitoHoja Then Continue For

                Dim keyWeld As String = ColStr(r, "iso") & "|" & ColStr(r, "weld")
                ' Skips welds that Wdump already rejected. BD rows for the same weld on different
                ' ENDs are not merged, so each one adds 1.
                If weldsWdumpRejSet.Contains(keyWeld) Then Continue For

                Dim soldCod As String = ColStr(r, "soldador")
                ' Rejections with no welder code are grouped under a shared placeholder key.
                If soldCod.Length = 0 Then soldCod = "(sin soldador)"

                If Not extraPorSoldador.ContainsKey(soldCod) Then extraPorSoldador(soldCod) = 0
                extraPorSoldador(soldCod) += 1

                Dim nombre As String = ColStr(r, "nombre_soldador")
                If nombre.Length > 0 Then
                    ' Keeps the first non-blank name seen for each welder code.
                    If Not nombresPorSoldador.ContainsKey(soldCod) OrElse nombresPorSoldador(soldCod).Length = 0 Then
                        nombresPorSoldador(soldCod) = nombre
                    End If
                End If
            Next

            SumarRejEnHoja(hojas(i), extraPorSoldador, nombresPorSoldador)
        Next
    End Sub

    Private Sub SumarRejEnHoja(hoja As DataTable,
                               extraPorSoldador As Dictionary(Of String, Integer),
                               nombres As Dictionary(Of String, String))
        ' Nothing to add, or a sheet without WELDER or REJ columns, leaves the sheet untouched.
        If hoja Is Nothing OrElse extraPorSoldador Is Nothing OrElse extraPorSoldador.Count = 0 Then Return
        If Not hoja.Columns.Contains("WELDER") OrElse Not hoja.Columns.Contains("REJ") Then Return

        For Each kv In extraPorSoldador
            Dim row As DataRow = Nothing
            ' Finds the welder's existing row with a case-insensitive linear scan, taking the
            ' first match.
            For Each r As DataRow In hoja.Rows
                If String.Equals(ColStr(r, "WELDER"), kv.Key, StringComparison.OrdinalIgnoreCase) Then
                    row = r
                    Exit For
                End If
            Next
            If row Is Nothing Then
                ' A welder not yet on the sheet gets a new row: counters at zero, every column
                ' whose name ends in WELD set to zero, and the name taken from the BD rows when
                ' one is known.
                row = hoja.NewRow()
                row("WELDER") = kv.Key
                If hoja.Columns.Contains("NOMBRE SOLDADOR") Then
                    row("NOMBRE SOLDADOR") = If(nombres.ContainsKey(kv.Key), nombres(kv.Key), "")
                End If
                row("ACC") = 0
                row("REJ") = 0
                If hoja.Columns.Contains("TOTAL VOLUMETRIC NDE") Then
                    row("TOTAL VOLUMETRIC NDE") = 0
                End If
                For Each c As DataColumn In hoja.Columns
                    If c.ColumnName.EndsWith("WELD", StringComparison.OrdinalIgnoreCase) Then
                        row(c.ColumnName) = 0
                    End If
                Next
                hoja.Rows.Add(row)
            End If

            Dim rej As Integer = 0
            ' Text that does not parse leaves rej at 0, so the BD count simply replaces it.
            Integer.TryParse(Convert.ToString(row("REJ"), Globalization.CultureInfo.InvariantCulture), rej)
            rej += kv.Value
            row("REJ") = rej

            Dim total As Integer = 0
            If hoja.Columns.Contains("TOTAL VOLUMETRIC NDE") Then
                Integer.TryParse(Convert.ToString(row("TOTAL VOLUMETRIC NDE"), Globalization.CultureInfo.InvariantCulture), total)
            End If
            ' The total is raised to at least the new REJ. For example, REJ 2 plus 3 extras
            ' against a total of 4 gives total 5, ACC 0 and % REJ 100. A total of 20 with REJ 1
            ' plus 1 gives ACC 18 and % REJ 10.
            If total < rej Then total = rej
            If hoja.Columns.Contains("TOTAL VOLUMETRIC NDE") Then row("TOTAL VOLUMETRIC NDE") = total

            If hoja.Columns.Contains("ACC") Then row("ACC") = Math.Max(0, total - rej)
            If hoja.Columns.Contains("% REJ") Then
                ' The percentage is rounded to two decimals. A zero total leaves it as DBNull
                ' instead of dividing by zero.
                If total > 0 Then row("% REJ") = Math.Round(100.0 * rej / total, 2) Else row("% REJ") = DBNull.Value
            End If
        Next
    End Sub


    ''' <summary>
    ''' Devuelve los ends cuyo cod_end pertenece al grupo "RX" (cod_end
    ''' RX, RXDTT, RXATT o que empieza por RX).
    ''' </summary>
    Public Function ListarEndsGrupoRx(funciones As Funciones) As DataTable
        ' Returns a two-column table of END ids and codes, empty when no connection is available.
        Dim dt As New DataTable()
        dt.Columns.Add("id_end", GetType(Integer))
        dt.Columns.Add("cod_end", GetType(String))
        If funciones Is Nothing Then Return dt

        ' Matches codes that start with RX after trimming, compared in upper case, sorted by code.
        Dim sql As String =
            "SELECT e.id_end, CONVERT(e.cod_end USING latin1) AS cod_end " &
            "FROM gstpr_wm_end e " &
            "WHERE e.f_eliminar IS NULL " &
            "  AND ( " &
            "   UPPER(TRIM(e.cod_end)) IN ('RX', 'RXDTT', 'RXATT') " &
            "    OR UPPER(TRIM(e.cod_end)) LIKE 'RX%' " &
            " ) " &
            "ORDER BY e.cod_end"

        Try
            ' A short 30-second timeout applies. A Nothing result returns the empty table.
            Dim src As DataTable = funciones.Consulta_datatable(sql, 30)
            If src Is Nothing Then Return dt
            For Each r As DataRow In src.Rows
                Dim idEnd As Integer = 0
                Integer.TryParse(Convert.ToString(r("id_end"), Globalization.CultureInfo.InvariantCulture), idEnd)
                Dim codEnd As String = Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim()
                ' Rows with a non-positive or unreadable id, or a blank code, are skipped.
                If idEnd > 0 AndAlso codEnd.Length > 0 Then dt.Rows.Add(idEnd, codEnd)
            Next
        Catch
            ' Sin END RX disponibles.
        End Try
        ' Any query failure is swallowed, so the caller only sees an empty list.
        Return dt
    End Function

    ''' <summary>
    ''' Filtra el detalle hibrido en memoria segun ends, tipo BW/SW y ambito (obra/taller/otro).
    ''' </summary>
    Public Function FiltrarDetalleResumen(dtDetalle As DataTable,
                                          endsCod As HashSet(Of String),
                                          incluirBw As Boolean,
                                          incluirSw As Boolean,
                                          incluirObra As Boolean,
                                          incluirTaller As Boolean,
                                          Optional incluirOtroAmbito As Boolean = False) As DataTable
        ' Applies up to three independent filters lazily, then copies the surviving rows into a
        ' new table.
        If dtDetalle Is Nothing Then Return New DataTable()

        Dim q = dtDetalle.AsEnumerable()
        ' Nothing means no END filter. Rows with a blank end_cod, which includes every Wdump row,
        ' always pass.
        If endsCod IsNot Nothing Then
            q = q.Where(Function(r)
                            Dim ecod As String = Convert.ToString(r("end_cod"), Globalization.CultureInfo.InvariantCulture).Trim()
                            If ecod.Length = 0 Then Return True
                            Return endsCod.Contains(ecod)
                        End Function)
        End If

        ' Filters only when one of the two types is excluded. Rows with a blank or other type are
        ' then dropped as well.
        If Not incluirBw OrElse Not incluirSw Then
            q = q.Where(Function(r)
                            Dim tp As String = Convert.ToString(r("tipo_bw_sw"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                            If tp = "SW" OrElse tp = "SWB" Then Return incluirSw
                            If tp = "BW" Then Return incluirBw
                            Return False
                        End Function)
        End If

        ' Because incluirOtroAmbito defaults to False, this filter runs unless all three flags are
        ' true. Rows with a blank zone are always dropped when it runs.
        If Not incluirObra OrElse Not incluirTaller OrElse Not incluirOtroAmbito Then
            q = q.Where(Function(r)
                            Dim amb As String = Convert.ToString(r("ambito"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                            If amb = "OBRA" OrElse amb = "CAMPO" Then Return incluirObra
                            If amb = "TALLER" Then Return incluirTaller
                            If amb = "OTRO" Then Return incluirOtroAmbito
                            Return False
                        End Function)
        End If

        Dim lst = q.ToList()
        ' CopyToDataTable throws on an empty sequence, so an empty result is returned as a clone
        ' that keeps the schema.
        If lst.Count = 0 Then Return dtDetalle.Clone()
        Return lst.CopyToDataTable()
    End Function

    ''' <summary>
    ''' Resume los eventos de rechazo por soldador segun su origen:
    ''' - RF: informe RF (prio=1)
    ''' - NA: N/A sin informe RF (prio=2)
    ''' - C/R: cadena del sucesor (prio=3)
    ''' </summary>
    Public Function ConstruirResumen(dtDetalle As DataTable) As DataTable
        ' Counts rows per welder by origin, plus a total and the number of distinct iso|weld
        ' pairs.
        Dim dtResumen As New DataTable("Resumen eventos")
        dtResumen.Columns.Add("Soldador", GetType(String))
        dtResumen.Columns.Add("Informe RF", GetType(Integer))
        dtResumen.Columns.Add("N/A sin informe", GetType(Integer))
        dtResumen.Columns.Add("Cadena C/R", GetType(Integer))
        dtResumen.Columns.Add("Total", GetType(Integer))
        dtResumen.Columns.Add("Uniones distintas", GetType(Integer))

        If dtDetalle Is Nothing OrElse dtDetalle.Rows.Count = 0 Then Return dtResumen
        ' Without soldador and origen columns, only the empty schema is returned.
        If Not dtDetalle.Columns.Contains("soldador") OrElse Not dtDetalle.Columns.Contains("origen") Then Return dtResumen

        Dim contadoresPorSoldador As New Dictionary(Of String, Integer())(StringComparer.OrdinalIgnoreCase)
        Dim uniones As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)

        For Each r As DataRow In dtDetalle.Rows
            Dim soldadorKey As String = Convert.ToString(r("soldador"), CultureInfo.InvariantCulture).Trim()
            If soldadorKey.Length = 0 Then soldadorKey = "(sin soldador)"
            Dim origenKey As String = Convert.ToString(r("origen"), CultureInfo.InvariantCulture).Trim().ToUpperInvariant()

            If Not contadoresPorSoldador.ContainsKey(soldadorKey) Then
                ' The slots hold RF, NA, chain and total counts, in that order.
                contadoresPorSoldador(soldadorKey) = New Integer() {0, 0, 0, 0}
            End If

            Dim t As Integer() = contadoresPorSoldador(soldadorKey)
            Select Case origenKey
                Case "INFORME_RF" : t(0) += 1
                Case "NA_SIN_INFORME" : t(1) += 1
                Case "CADENA_CR" : t(2) += 1
            End Select
            ' The total counts every row, including origins outside the three named ones, so it
            ' can exceed the sum of the first three counts.
            t(3) += 1

            If Not uniones.ContainsKey(soldadorKey) Then uniones(soldadorKey) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            ' A missing iso or weld_rechazo column contributes "" to the key, so those rows
            ' collapse into fewer distinct unions.
            Dim isoKey As String = If(dtDetalle.Columns.Contains("iso"), Convert.ToString(r("iso"), CultureInfo.InvariantCulture), "")
            Dim weldKey As String = If(dtDetalle.Columns.Contains("weld_rechazo"), Convert.ToString(r("weld_rechazo"), CultureInfo.InvariantCulture), "")
            uniones(soldadorKey).Add(isoKey & "|" & weldKey)
        Next

        ' Welders are ordered by total, highest first, and ties are broken by code.
        For Each kv In contadoresPorSoldador.OrderByDescending(Function(x) x.Value(3)).ThenBy(Function(x) x.Key)
            Dim uDistintas As Integer = 0
            If uniones.ContainsKey(kv.Key) Then uDistintas = uniones(kv.Key).Count
            dtResumen.Rows.Add(kv.Key, kv.Value(0), kv.Value(1), kv.Value(2), kv.Value(3), uDistintas)
        Next

        Return dtResumen
    End Function

    ''' <summary>
    ''' Punto de entrada Excel: detalle hibrido (columna fuente=WDUMP|BD)
    ''' + hojas de resumen por soldador.
    ''' </summary>
    Public Function ExportarExcel(funciones As Funciones, idAsunto As Integer,
                                  authId As String, idCliente As Integer,
                                  rutaSalida As String, ByRef nDetalle As Integer, ByRef nResumen As Integer) As String
        ' Counters start at zero, so a failure leaves them at 0. The method returns "" on success
        ' and an error message otherwise.
        nDetalle = 0
        nResumen = 0

        Try
            Dim errD As String = "", errF As String = "", idF As Long = 0
            ' Any error from the detail load ends the export and is returned as the result.
            Dim dtDetalle = CargarDetalle(funciones, idAsunto, idF, errD)
            If errD.Length > 0 Then Return errD

            ' Reuses idF, which this load overwrites with its own file id.
            Dim dtFuente = CargarFuenteResumen(funciones, idAsunto, idF, errF)
            If errF.Length > 0 Then Return errF

            ' Passing the detail adds BD rejections to the per-welder sheets.
            Dim hojasSoldador = ConstruirHojasResumen(dtFuente, dtDetalle)

            nDetalle = dtDetalle.Rows.Count

            Dim ds As New DataSet()
            ' The tables are copied because a DataTable can belong to only one DataSet. The
            ' Detalle name set here travels with the copy.
            dtDetalle.TableName = "Detalle"
            ds.Tables.Add(dtDetalle.Copy())

            If hojasSoldador IsNot Nothing Then
                For Each h As DataTable In hojasSoldador
                    ' nResumen is the total row count across all summary sheets.
                    nResumen += h.Rows.Count
                    ds.Tables.Add(h.Copy())
                Next
            End If

            ' The asunto and client ids are passed to the Excel formatter as strings, along with
            ' the auth id.
            Dim fex As New Formatos_Excel(CStr(idAsunto), authId, CStr(idCliente))
            If Not fex.ExportarDataSetAExcel(ds, rutaSalida) Then Return "No se pudo generar el Excel de rechazos."
            Return ""
        Catch ex As Exception
            ' Unexpected exceptions become the returned message rather than propagating.
            Return ex.Message
        End Try
    End Function

End Module
