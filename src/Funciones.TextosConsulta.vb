' Builds SQL text for lookup lists and one production-progress grid, plus a few standalone
' helpers. Almost every texto_consulta_* method returns a SELECT with an id column and a cod
' column. With filtro = 1, most of them add a HAVING clause on the cod alias.
' crear_tlp_avances_produccion_union is the only method here that runs a query: it removes the
' group box's existing panel and returns a new one holding a grid of union progress. The
' per-instance fields _asunto, _auth_id, _id_cliente and _permisos carry the current context into
' the helper Funciones instance and into the form opened by Ver_desglose_ejecutado.
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text.RegularExpressions
Partial Public Class Funciones
    ' Datos que proceden de frmmain y asuntos o si vienen de alguna llamada desde ahí


    'AVANCES_DETALLE
    Public Function crear_tlp_avances_produccion_union(id_isometrico As String, gb As GroupBox, Optional procesoSoldadura As String = "GTAW", Optional idsUnionFiltro As List(Of Integer) = Nothing) As TableLayoutPanel
        ' A second Funciones built from the same context supplies the control helpers
        ' (ObtenerControles, crear_tlp, crear_datagridview), while the query itself runs through
        ' this instance's Consulta_datatable.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)

        ' Null falls back to GTAW, then the value is trimmed, upper-cased and stripped of spaces,
        ' so "gtaw + smaw" becomes "GTAW+SMAW"; any other result is forced to GTAW, so only three
        ' literals ever reach the SQL.
        Dim proceso As String = If(procesoSoldadura, "GTAW").Trim().ToUpperInvariant().Replace(" ", "")
        If proceso <> "SMAW" AndAlso proceso <> "GTAW" AndAlso proceso <> "GTAW+SMAW" Then proceso = "GTAW"

        ' Only the first TableLayoutPanel found in the group box is removed, because of Exit For;
        ' the caller is expected to add the returned panel in its place.
        For Each tlp_antiguo As TableLayoutPanel In f.ObtenerControles(Of TableLayoutPanel)(gb)
            Dim tlp As New TableLayoutPanel
            tlp = tlp_antiguo
            gb.Controls.Remove(tlp)
            Exit For
        Next

        Dim tlp_avances_produccion_union As New TableLayoutPanel
        ' The panel is a single 1x1 cell, so the grid added below fills it entirely.
        tlp_avances_produccion_union = f.crear_tlp(1, 1, "tlp_avances_union", 0)

        ' An empty list means no union passed the caller's filter, so an empty panel is returned
        ' without querying; Nothing means no filter at all.
        If idsUnionFiltro IsNot Nothing AndAlso idsUnionFiltro.Count = 0 Then
            Return tlp_avances_produccion_union
        End If

        Dim filtroExtraUnion As String = ""
        If idsUnionFiltro IsNot Nothing AndAlso idsUnionFiltro.Count > 0 Then
            ' The IN list is spliced into the z CTE, so every later CTE (wps_req, hist) and the
            ' final grid only see these unions; e.g. {5, 9} gives " AND u.id_union IN (5,9)".
            filtroExtraUnion = " AND u.id_union IN (" & String.Join(",", idsUnionFiltro) & ")"
        End If

        Dim dt_historico As New DataTable
        Dim id_iso_num As Long = 0
        ' A non-numeric id leaves id_iso_num at 0, and the query still runs with that value.
        Long.TryParse(id_isometrico, id_iso_num)
        ' The batch first builds one pivot column per fabrication state, named by the zero-padded
        ' order plus the code (order 3 with code soldado gives "03_soldado"). It then prepares a
        ' statement whose inner query yields one row per union and state. That date comes from
        ' production data: biselado, armado and montado all show fecha_armado, and cortado uses
        ' the latest cut date. The outer GROUP BY collapses the rows so each union becomes a
        ' single row with one dd-mm-YYYY date per state column.
        Dim sql_dt_historico As String = "SET @sql = NULL;
SET @id_isometrico =" & id_iso_num & ";
SET @proceso_soldadura = '" & proceso & "';
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' MAX(CASE WHEN b.estado = ""', a.estado, '"" THEN DATE_FORMAT(b.fecha, ""%d-%m-%Y"") ELSE NULL END) AS ""', a.estado, '""' )) 

INTO @sql
FROM
	( SELECT CONCAT(LPAD(f.orden, 2, '0'), '_', f.cod_estado_fabricacion) as estado FROM gstpr_wm_estados_fabricacion as f ORDER BY f.orden) AS a;

	SET @sql = CONCAT( 'SELECT b.id_union, b.cod_union, b.spool, b.diametro, b.cod_ubicacion as zona_trabajo, b.tipo_union, b.schedule, b.cod_especificacion, b.wps, b.estado_actual, b.montador, b.tubero, b.soldador, ', @sql, ' 
FROM (WITH z as (SELECT u.id_union, u.cod_union, IFNULL(tr.cod_tramo, '''') as spool, d.diametro_pulgadas as diametro, z.cod_ubicacion, t.tipo_union,
                        IFNULL(sch.schedule, '''') as schedule, g.cod_especificacion as id_especificacion, e.cod_especificacion, g.tipo_union as id_tipo_union, g.material as id_material, g.`schedule` as id_schedule
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_tramos as tr on tr.id_tramo=u.id_tramo AND tr.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union AND g.f_eliminar IS NULL
LEFT JOIN gstpr_wm_ubicacion as z on z.id_ubicacion=g.zona_trabajo
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union 
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_iso_schedule as sch on sch.id_schedule=g.`schedule`
LEFT JOIN gstpr_wm_uniones_especificacion as e on e.id_especificacion=g.cod_especificacion
WHERE u.f_eliminar IS NULL AND u.id_isometrico = @id_isometrico" & filtroExtraUnion & "),
pu as (
    SELECT p.id_union,
           MAX(p.soldador1) as soldador1,
           MAX(IF(ISNULL(p.tubero1), p.punteado1, p.tubero1)) as tubero1,
           MAX(IF(ISNULL(p.montador1), p.mont_apriete1, p.montador1)) as montador1,
           MAX(p.wps) as wps,
           MAX(p.fecha_armado) as fecha_armado,
           MAX(p.fecha_punteado) as fecha_punteado,
           MAX(p.fecha_soldado) as fecha_soldado,
           MAX(p.fecha_embridado) as fecha_embridado,
           MAX(p.fecha_apriete) as fecha_apriete
    FROM gstpr_wm_datos_produccion_union as p
    WHERE p.f_eliminar IS NULL
    GROUP BY p.id_union
),
uc as (
    SELECT c.id_union, MAX(c.f_corte) as f_corte
    FROM gstpr_wm_datos_uniones_cortadas as c
    WHERE c.f_eliminar IS NULL
    GROUP BY c.id_union
),
wps_req as (
    SELECT z.id_union,
           CAST(
               SUBSTRING_INDEX(
                   GROUP_CONCAT(
                       c.id_wps
                       ORDER BY
                           (
                               (CASE WHEN c.id_especificacion IS NOT NULL THEN 1 ELSE 0 END) +
                               (CASE WHEN c.id_tipo_union     IS NOT NULL THEN 1 ELSE 0 END) +
                               (CASE WHEN c.id_materiales     IS NOT NULL THEN 1 ELSE 0 END)
                           ) DESC,
                           c.id_wps ASC
                       SEPARATOR '',''
                   ),
                   '','', 1
               ) AS UNSIGNED
           ) as id_wps_req
    FROM z
    INNER JOIN DodoM_combinaciones_wps_hash c
            ON c.f_eliminar IS NULL
    INNER JOIN gstpr_calidad_wps w
            ON w.id_wps = c.id_wps
           AND w.f_eliminar IS NULL
    LEFT JOIN gstpr_iso_schedule sch
           ON sch.id_schedule = z.id_schedule
          AND sch.f_eliminar IS NULL
    LEFT JOIN gstpr_iso_material m_c
           ON m_c.id_material = c.id_materiales
    LEFT JOIN gstpr_calidad_material_base cb_c
           ON cb_c.f_eliminar IS NULL
          AND UPPER(TRIM(CONVERT(cb_c.material_base USING utf8mb4))) =
              UPPER(TRIM(CONVERT(m_c.material USING utf8mb4)))
    LEFT JOIN gstpr_iso_material m_u
           ON m_u.id_material = z.id_material
    LEFT JOIN gstpr_calidad_material_base cb_u
           ON cb_u.f_eliminar IS NULL
          AND UPPER(TRIM(CONVERT(cb_u.material_base USING utf8mb4))) =
              UPPER(TRIM(CONVERT(m_u.material USING utf8mb4)))
    WHERE (
            REPLACE(UPPER(TRIM(IFNULL(c.proceso_soldadura, ''SMAW''))), '' '', '''') = @proceso_soldadura
            OR (
                REPLACE(UPPER(TRIM(IFNULL(c.proceso_soldadura, ''SMAW''))), '' '', '''') = ''GTAW+SMAW''
                AND @proceso_soldadura IN (''GTAW'', ''SMAW'')
            )
            OR (
                @proceso_soldadura = ''GTAW+SMAW''
                AND REPLACE(UPPER(TRIM(IFNULL(c.proceso_soldadura, ''SMAW''))), '' '', '''') IN (''GTAW'', ''SMAW'')
            )
          )
      AND (c.id_especificacion IS NULL OR z.id_especificacion IS NULL OR c.id_especificacion = z.id_especificacion)
      AND (
            c.id_tipo_union IS NULL
            OR z.id_tipo_union IS NULL
            OR c.id_tipo_union = z.id_tipo_union
            OR EXISTS (
                SELECT 1
                FROM DodoM_tipo_union_compatibilidad tuc
                WHERE tuc.f_eliminar IS NULL
                  AND IFNULL(tuc.is_compatible, 0) = 1
                  AND tuc.id_tipo_union_origen = c.id_tipo_union
                  AND tuc.id_tipo_union_destino = z.id_tipo_union
            )
          )
      AND (
            c.id_materiales IS NULL
            OR z.id_material IS NULL
            OR c.id_materiales = z.id_material
            OR (
                NULLIF(TRIM(CONVERT(cb_c.`P_Number` USING utf8mb4)), '''') IS NOT NULL
                AND NULLIF(TRIM(CONVERT(cb_u.`P_Number` USING utf8mb4)), '''') IS NOT NULL
                AND NULLIF(TRIM(CONVERT(cb_c.`P_Number` USING utf8mb4)), '''') =
                    NULLIF(TRIM(CONVERT(cb_u.`P_Number` USING utf8mb4)), '''')
            )
          )
      AND (
            IFNULL(w.e_todos, 0) = 1
            OR (
                w.espesor1 IS NOT NULL
                AND w.espesor2 IS NOT NULL
                AND sch.grosor_mm IS NOT NULL
                AND CAST(sch.grosor_mm AS DECIMAL(12,4))
                    BETWEEN LEAST(w.espesor1, w.espesor2) AND GREATEST(w.espesor1, w.espesor2)
            )
          )
    GROUP BY z.id_union
),
estado_actual as (
    SELECT x.id_union, x.id_estado_fabricacion
    FROM gstpr_wm_datos_estados_union x
    INNER JOIN (
        SELECT id_union, MAX(id_estado_union) as id_ult
        FROM gstpr_wm_datos_estados_union
        WHERE f_eliminar IS NULL
        GROUP BY id_union
    ) q on q.id_ult = x.id_estado_union
),
hist as (
    SELECT z.id_union,
           f.id_estado_fabricacion,
           DATE(
               CASE
                   WHEN LOWER(f.cod_estado_fabricacion) = ''cortado'' THEN uc.f_corte
                   WHEN LOWER(f.cod_estado_fabricacion) IN (''biselado'', ''armado'', ''montado'') THEN pu.fecha_armado
                   WHEN LOWER(f.cod_estado_fabricacion) = ''punteado'' THEN pu.fecha_punteado
                   WHEN LOWER(f.cod_estado_fabricacion) = ''soldado'' THEN pu.fecha_soldado
                   WHEN LOWER(f.cod_estado_fabricacion) = ''bridado'' THEN pu.fecha_embridado
                   WHEN LOWER(f.cod_estado_fabricacion) = ''apretado'' THEN pu.fecha_apriete
                   ELSE NULL
               END
           ) as fecha
    FROM z
    CROSS JOIN gstpr_wm_estados_fabricacion as f
    LEFT JOIN pu on pu.id_union = z.id_union
    LEFT JOIN uc on uc.id_union = z.id_union
)
SELECT z.id_union, z.cod_union, z.spool, z.diametro, z.cod_ubicacion, z.tipo_union, z.schedule,
       z.cod_especificacion,
       COALESCE(NULLIF(TRIM(wps_prod.procedimiento), ''''), NULLIF(TRIM(wps_calc.procedimiento), ''''), '''') as wps,
       ea_f.cod_estado_fabricacion as estado_actual,
       e1.cod_soldador as soldador, e2.cod_empleado as tubero, e3.cod_empleado as montador,
       CONCAT(LPAD(f.orden, 2, \'0\'), \'_\', f.cod_estado_fabricacion) as estado,
       h.fecha
FROM hist h
INNER JOIN z on z.id_union=h.id_union
LEFT JOIN gstpr_wm_estados_fabricacion as f on f.id_estado_fabricacion=h.id_estado_fabricacion
LEFT JOIN estado_actual as ea on ea.id_union=h.id_union
LEFT JOIN gstpr_wm_estados_fabricacion as ea_f on ea_f.id_estado_fabricacion=ea.id_estado_fabricacion
LEFT JOIN pu on pu.id_union=h.id_union
LEFT JOIN gstpr_calidad_wps as wps_prod on wps_prod.id_wps=pu.wps AND wps_prod.f_eliminar IS NULL
LEFT JOIN wps_req as wr on wr.id_union=h.id_union
LEFT JOIN gstpr_calidad_wps as wps_calc on wps_calc.id_wps=wr.id_wps_req AND wps_calc.f_eliminar IS NULL
LEFT JOIN empleados as e1 on e1.cod_empleado=pu.soldador1
LEFT JOIN empleados as e2 on e2.cod_empleado=pu.tubero1
LEFT JOIN empleados as e3 on e3.cod_empleado=pu.montador1
) as b
GROUP BY b.id_union, b.cod_union, b.spool, b.diametro, b.cod_ubicacion, b.tipo_union, b.schedule, b.cod_especificacion, b.wps, b.estado_actual, b.montador, b.tubero, b.soldador
ORDER BY REGEXP_REPLACE(b.cod_union, \'[0-9]\', \'\'),
         CAST(REGEXP_REPLACE(b.cod_union, \'[^0-9]\', \'\') AS UNSIGNED)');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"
        ' Inside the batch, the wps shown prefers the procedure recorded in production (pu.wps)
        ' and only falls back to the computed candidate from wps_req. A candidate must match the
        ' process, where a null process counts as SMAW and GTAW+SMAW pairs with either single
        ' process. It must also match specification, union type (directly or through the
        ' compatibility table), material (or equal P_Number) and wall thickness within the espesor
        ' range unless e_todos is set. Among matches, the one with the most non-null criteria
        ' wins, ties going to the lowest id_wps; e.g. wps 7 (spec and type set) beats wps 4 (spec
        ' only).
        dt_historico = Consulta_datatable(sql_dt_historico, 600)

        Dim dtg As New DataGridView
        ' The grid is built straight from the pivot table, so its column set changes whenever rows
        ' are added to gstpr_wm_estados_fabricacion.
        dtg = f.crear_datagridview(dt_historico, "dtg_avances_union", 28, "1")
        tlp_avances_produccion_union.Controls.Add(dtg, 0, 0)

        Return tlp_avances_produccion_union


    End Function

    Public Function texto_consulta_isometrico(id_asunto As Integer, id_contrato_unidad As Integer, filtro As Integer) As String
        Dim texto As String = ""
        ' Any filtro other than 0 or 1 returns an empty string. Rows with no contract unit are
        ' listed alongside those of the given unit, and the unfiltered form is capped at 50 rows.
        If filtro = 0 Then
            texto = "SELECT id_isometrico as id, cod_isometrico as cod FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto & " AND (id_contrato_unidad = " & id_contrato_unidad & " OR id_contrato_unidad IS NULL) LIMIT 50;"
        ElseIf filtro = 1 Then
            texto = "SELECT id_isometrico as id, cod_isometrico as cod FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_asunto = " & id_asunto & " AND (id_contrato_unidad = " & id_contrato_unidad & " OR id_contrato_unidad IS NULL) HAVING cod LIKE '%XXX%';"
        End If
        Return texto
    End Function

    Public Function texto_consulta_circuito(id_asunto As Integer, filtro As Integer) As String
        ' refCir is an SQL expression over alias c, built by CircuitoReferencia, and becomes the
        ' base of the cod column.
        Dim refCir = CircuitoReferencia.SqlReferenciaInterna("c")
        Dim texto As String = ""
        If filtro = 0 Then
            ' CONCAT_WS skips NULL, so a circuit without a live revision shows only its reference,
            ' while revision ordinal 2 gives "<ref>_rev2". The LEFT JOIN returns one row per live
            ' revision, so one circuit can appear several times.
            texto = "SELECT c.id_circuito as id, CONCAT_WS('_rev', " & refCir & ", r.ordinal) as cod FROM gstpr_wm_circuitos as c
LEFT JOIN DodoM_circuitos_revisiones AS r ON r.id_circuito=c.id_circuito AND r.f_eliminar IS NULL 
WHERE c.f_eliminar IS NULL AND c.id_asunto = " & id_asunto & " ORDER BY cod;"
        ElseIf filtro = 1 Then
            texto = "SELECT c.id_circuito as id, CONCAT_WS('_rev', " & refCir & ", r.ordinal) as cod FROM gstpr_wm_circuitos as c
LEFT JOIN DodoM_circuitos_revisiones AS r ON r.id_circuito=c.id_circuito AND r.f_eliminar IS NULL 
WHERE c.f_eliminar IS NULL AND c.id_asunto = " & id_asunto & " HAVING cod LIKE '%XXX%' ORDER BY cod;"
        End If
        Return texto
    End Function

    Public Function SqlLeftJoinUnionesPorCircuitoEfectivo(aliasTablaCircuito As String) As String
        ' Delegates with the current _asunto and the fixed alias "trm" for the spool table inside
        ' the generated join.
        Return CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito(aliasTablaCircuito, _asunto, "trm")
    End Function

    Public Function texto_consulta_tramo(id_isometrico As Integer) As String
        Return "SELECT id_tramo as id, cod_tramo as cod FROM gstpr_wm_tramos WHERE f_eliminar IS NULL AND  id_isometrico = " & id_isometrico & ";"
    End Function

    Public Function texto_consulta_soporte(id_asunto As Integer, id_isometrico As Integer, filtro As Integer) As String
        Dim filtro_iso As String = ""
        ' Zero or a negative id lists supports for the whole asunto instead of one isometric.
        If id_isometrico > 0 Then
            filtro_iso = " AND s.id_isometrico = " & id_isometrico
        End If

        Dim texto As String = "SELECT s.id_soporte AS id, s.nombre AS cod " &
                              "FROM DodoM_soportes s " &
                              "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = s.id_isometrico AND i.f_eliminar IS NULL " &
                              "WHERE s.f_eliminar IS NULL AND i.id_asunto = " & id_asunto & filtro_iso

        If filtro = 1 Then
            ' HAVING is appended before ORDER BY, which SQL requires; on a query without GROUP BY
            ' it filters on the cod alias row by row.
            texto &= " HAVING cod LIKE '%XXX%'"
        End If

        texto &= " ORDER BY s.nombre;"
        Return texto
    End Function

    Public Function texto_consulta_union_soporte(id_asunto As Integer, id_isometrico As Integer, id_tramo As Integer, id_soporte_contexto As Integer, filtro As Integer) As String
        ' Only unions whose code, trimmed and upper-cased, starts with S are listed; tramo and
        ' isometric narrow the list further when positive.
        Dim condicion As String = " i.id_asunto = " & id_asunto & " AND UPPER(TRIM(IFNULL(u.cod_union,''))) LIKE 'S%' "
        If id_isometrico > 0 Then
            condicion &= " AND u.id_isometrico = " & id_isometrico
        End If
        If id_tramo > 0 Then
            condicion &= " AND u.id_tramo = " & id_tramo
        End If

        ' With no context support the marker id is 0, so the [vinculada] label can only match a
        ' support link whose id is 0.
        Dim id_marca As String = If(id_soporte_contexto > 0, id_soporte_contexto.ToString(), "0")
        Dim join_soportes As String = " LEFT JOIN DodoM_soportes_union su ON su.id_union = u.id_union AND su.f_eliminar IS NULL " &
                                      " LEFT JOIN DodoM_soportes sn ON sn.id_soporte = su.id_soporte AND sn.f_eliminar IS NULL "

        ' The label shows the bare code when the union has no live support link, " [vinculada]"
        ' when it is linked to the context support, and otherwise the linked support's name in
        ' brackets (or "?" if that support is deleted). A union linked to several supports yields
        ' one row per link. Ordering sorts by the non-digit part, then numerically by the digits,
        ' so S9 precedes S10.
        Dim texto As String = "SELECT u.id_union AS id, " &
                              "CONCAT(u.cod_union, " &
                              "CASE " &
                              "WHEN su.id_soporte IS NULL THEN '' " &
                              "WHEN su.id_soporte = " & id_marca & " THEN ' [vinculada]' " &
                              "ELSE CONCAT(' [', IFNULL(sn.nombre,'?'), ']') " &
                              "END) AS cod " &
                              "FROM gstpr_wm_uniones u " &
                              "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                              join_soportes &
                              "WHERE u.f_eliminar IS NULL AND " & condicion & " " &
                              "ORDER BY REGEXP_REPLACE(u.cod_union, '[0-9]', ''), " &
                              "CAST(REGEXP_REPLACE(u.cod_union, '[^0-9]', '') AS UNSIGNED)"

        If filtro = 1 Then
            ' The generated text contains " ORDER BY" exactly once, so this inserts the HAVING
            ' clause right before the ordering.
            texto = texto.Replace(" ORDER BY", " HAVING cod LIKE '%XXX%' ORDER BY")
        End If

        ' Ensures the statement ends with a single semicolon, matching the other builders in this
        ' file.
        If Not texto.EndsWith(";", StringComparison.Ordinal) Then
            texto &= ";"
        End If

        Return texto
    End Function


    Public Function texto_consulta_union(filtro_t_union As String, filtro_taller_campo As String, campo_filtro As String, filtro As Integer) As String
        Dim texto As String = ""
        If filtro = 0 Then
            ' filtro_t_union and filtro_taller_campo are pasted right after the FROM alias u, so
            ' they must be join clauses or empty. campo_filtro follows "AND" and must be a
            ' complete condition. Any filtro other than 0 or 1 yields an empty string.
            texto = "SELECT u.id_union as id, u.cod_union as cod FROM gstpr_wm_uniones as u " & filtro_t_union & filtro_taller_campo & " 
WHERE u.f_eliminar IS NULL AND " & campo_filtro & " ORDER BY REGEXP_REPLACE(u.cod_union, '[0-9]', ''),
    CAST(REGEXP_REPLACE(u.cod_union, '[^0-9]', '') AS UNSIGNED);"
        ElseIf filtro = 1 Then
            texto = "SELECT u.id_union as id, u.cod_union as cod FROM gstpr_wm_uniones as u " & filtro_t_union & filtro_taller_campo & " 
WHERE u.f_eliminar IS NULL AND " & campo_filtro & " HAVING cod LIKE '%XXX%' ORDER BY REGEXP_REPLACE(u.cod_union, '[0-9]', ''),
    CAST(REGEXP_REPLACE(u.cod_union, '[^0-9]', '') AS UNSIGNED);"
        End If
        Return texto
    End Function

    Public Function texto_consulta_subasunto(id_asunto As Integer) As String
        ' Lists every subasunto of the asunto, with no deleted-row check and no filtro variant.
        Return "SELECT id_subasunto as id, nombre_subasunto as cod FROM subasuntos WHERE id_asunto = " & id_asunto & ";"
    End Function


    Public Function texto_consulta_unidad(id_asunto As Integer, Optional filtro As Integer = 0) As String
        ' Units are reached through the contracts of the asunto; a unit row that is missing still
        ' lists the contract unit with a NULL cod.
        Dim texto As String = "SELECT cu.id_contrato_unidad AS id, u.cod_unidad as cod FROM DodoM_norravex_contrato_unidad as cu
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=cu.id_unidad
WHERE cu.id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & id_asunto & ")"
        If filtro = 1 Then
            texto = texto & " HAVING cod LIKE '%XXX%'"
        End If
        texto = texto & ";"
        Return texto
    End Function

    Public Function texto_consulta_tecnico_calidad(id_asunto As Integer, filtro As Integer) As String
        ' A technician entry without an employee code gets id 0 and shows its free-text
        ' nombre_tecnico. Entries must be active, inside their optional start/end dates, and carry
        ' either a code or a non-blank name. DISTINCT merges identical id and cod pairs.
        Dim textoConsulta As String = "SELECT DISTINCT IFNULL(e.cod_empleado, 0) AS id, " &
                                      "IFNULL(CONCAT('(', e.cod_empleado, ') ', UPPER(CONCAT(CONVERT(e.apellidos USING utf8mb4), ', ', CONVERT(e.nombre USING utf8mb4)))), CONVERT(zt.nombre_tecnico USING utf8mb4)) AS cod " &
                                      "FROM DodoM_asunto_pe_zona_tecnico zt " &
                                      "LEFT JOIN empleados e ON e.cod_empleado = zt.cod_empleado " &
                                      "WHERE zt.id_asunto = " & id_asunto & " " &
                                      "AND zt.activo = 1 " &
                                      "AND (zt.f_fin IS NULL OR zt.f_fin >= CURDATE()) " &
                                      "AND (zt.f_inicio IS NULL OR zt.f_inicio <= CURDATE()) " &
                                      "AND (zt.cod_empleado IS NOT NULL OR TRIM(IFNULL(zt.nombre_tecnico,'')) <> '')"

        If filtro = 1 Then
            textoConsulta &= " HAVING cod LIKE '%XXX%'"
        End If

        Return textoConsulta & " ORDER BY cod;"
    End Function

    Public Function texto_consulta_empleado_solvirel(filtro As Integer) As String
        ' The company comes from the work centre when one overlaps the contract, otherwise from
        ' the contribution centre, and only id_empresa = 1 is kept. Grouping is per employee and
        ' contract, so an employee can appear once per qualifying contract. A contract is kept
        ' while its f_baja is empty or later than 30 days before today; a contract that ended 40
        ' days ago is dropped.
        Dim textoConsulta As String = "SELECT DISTINCT e.cod_empleado AS id, " &
                                      "CONCAT('(', e.cod_empleado, ') ', UPPER(CONCAT(e.apellidos, ', ', e.nombre))) AS cod, " &
                                      "hc.f_baja AS f_baja " &
                                      "FROM empleados AS e " &
                                      "LEFT JOIN historico_contratos AS hc " &
                                      "ON hc.cod_empleado = e.cod_empleado " &
                                      "LEFT JOIN centros_cotizacion AS cc " &
                                      "ON cc.id_centro_cotizacion = hc.id_centro_cotizacion " &
                                      "LEFT JOIN contratos_centros_trabajo AS cct " &
                                      "ON cct.id_historico_contrato = hc.id_historico_contrato " &
                                      "AND cct.f_inicio <= hc.f_alta " &
                                      "AND (hc.f_baja <= cct.f_fin OR cct.f_fin IS NULL) " &
                                      "LEFT JOIN centros_trabajo AS ct " &
                                      "ON ct.id_centro_trabajo = cct.id_centro_trabajo " &
                                      "LEFT JOIN empresas AS emp " &
                                      "ON emp.cod_empresa = IFNULL(ct.cod_empresa, cc.cod_empresa) " &
                                      "WHERE emp.id_empresa = 1 " &
                                      "GROUP BY e.cod_empleado, hc.id_historico_contrato, hc.f_baja " &
                                      "HAVING (f_baja > DATE_FORMAT(DATE_ADD(CURDATE(), INTERVAL -30 DAY), '%Y-%m-%d') OR f_baja IS NULL)"

        If filtro = 1 Then
            ' The query already ends in a HAVING clause, so the name filter is joined with AND
            ' rather than a second HAVING.
            textoConsulta &= " AND cod LIKE '%XXX%'"
        End If

        ' This statement, like the next one, is returned without a trailing semicolon.
        Return textoConsulta & " ORDER BY cod"
    End Function

    Public Function texto_consulta_empleado_tecnico_end(filtro As Integer) As String
        ' Every employee with a non-blank first name and surname is listed, with no company or
        ' contract condition.
        Dim textoConsulta As String = "SELECT e.cod_empleado AS id, " &
                                      "CONCAT('(', e.cod_empleado, ') ', UPPER(CONCAT(e.apellidos, ', ', e.nombre))) AS cod " &
                                      "FROM empleados e " &
                                      "WHERE TRIM(IFNULL(e.nombre,'')) <> '' " &
                                      "AND TRIM(IFNULL(e.apellidos,'')) <> ''"

        If filtro = 1 Then
            textoConsulta &= " HAVING cod LIKE '%XXX%'"
        End If

        Return textoConsulta & " ORDER BY cod"
    End Function

    Public Function texto_consulta_linea(id_asunto As Integer, filtro As Integer) As String
        Dim texto As String = ""
        ' Any filtro other than 0 or 1 returns an empty string.
        If filtro = 0 Then
            texto = "SELECT l.id_linea AS id, l.linea as cod FROM gstpr_iso_linea as l WHERE l.id_asunto = " & id_asunto & ";"
        ElseIf filtro = 1 Then
            texto = "SELECT l.id_linea AS id, l.linea as cod FROM gstpr_iso_linea as l WHERE l.id_asunto = " & id_asunto & " HAVING cod LIKE '%XXX%';"
        End If
        Return texto
    End Function
    Public Function texto_consulta_capitulos(id_asunto As Integer) As String
        ' id is always an empty string; only the distinct subcapitulo values carry meaning for the
        ' list.
        Dim texto As String = "SELECT DISTINCT '' AS id, p.subcapitulo as cod FROM gstpr_prod_preciario as p 
WHERE p.id_asunto = " & id_asunto & ";"
        Return texto
    End Function

    Public Function Ver_desglose_ejecutado(formulario As Form, id_ot As Integer) As Form
        Dim frm_destino As Desglose_ejecutado

        ' Without the form permission the method returns Nothing before any open form is touched.
        If Not PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_desglose_ejecutado", formulario) Then
            Return Nothing
        End If

        ' Closes the first open form with this name so only one breakdown view exists at a time.
        For Each frm As Form In Application.OpenForms
            If frm.Name = "Desglose_ejecutado" Then
                frm.Close()
                Exit For
            End If
        Next

        ' Context and the target OT are copied onto the new form before Show, so they are set
        ' before it is displayed.
        frm_destino = New Desglose_ejecutado
        frm_destino._asunto = _asunto
        frm_destino.id_ot = id_ot
        frm_destino._auth_id = _auth_id
        frm_destino._id_cliente = _id_cliente

        PermissionGuard.PropagarPermisos(frm_destino, _permisos, _permisos_cptcn)

        frm_destino.formllamador = formulario
        frm_destino.Show()
        ' If any open form carries this Name, that form is activated and the method returns
        ' Nothing. The new form is returned only when no open form has that name.
        For Each frm As Form In Application.OpenForms
            If frm.Name = "Desglose_ejecutado" Then
                frm.Activate()
                Return Nothing
            End If
        Next

        Return frm_destino

    End Function

    Public Function normalizar_nombre_fichero(texto As String, tipo As Integer) As String
        'PERMITIMOS LOS SÍMBOLOS: ñ, á, é, í, ó, ú, - 
        Dim caracteres As New List(Of String)
        ' These characters are replaced by "_"; accented vowels, ñ and "-" are not in the list and
        ' are kept.
        caracteres.Add("\")
        caracteres.Add("/")
        caracteres.Add("?")
        caracteres.Add("¿")
        caracteres.Add(":")
        caracteres.Add("'")
        caracteres.Add("·")
        caracteres.Add("""")
        'Si el tipo es 1, es un fichero
        If tipo = 1 Then
            ' Angle brackets are only replaced for tipo 1, so for other tipo values "<" and ">"
            ' pass through unchanged.
            caracteres.Add(">")
            caracteres.Add("<")
        End If
        Dim caracteresActuales As New List(Of String)
        For i = 1 To Len(texto)
            caracteresActuales.Add(Mid(texto, i, 1))
        Next
        For Each caracterActual In caracteresActuales
            For Each caracter_ In caracteres
                If caracterActual = caracter_ Then
                    ' Each match replaces every occurrence of that character in the whole text,
                    ' escaped so "?" and "\" are taken literally; "a/b:c" becomes "a_b_c".
                    texto = Regex.Replace(texto, Regex.Escape(caracterActual), "_")
                End If
            Next
        Next
        Return texto
    End Function

    Public Function from_limpio(from_ As String) As String
        Dim valor As String = from_
        Dim valor_inicial = "<"
        Dim valor_final = ">"
        ' Returns the text between the first "<" and the first ">", so "Nombre <x>" yields "x";
        ' text without "<" is returned unchanged.
        If from_.Contains("<") Then
            Dim startIndex = from_.IndexOf(valor_inicial) + 1
            Dim endIndex = from_.IndexOf(valor_final)
            valor = from_.Substring(startIndex, endIndex - startIndex)
        End If
        Return valor
    End Function

    Public Function CreateMD5Sum(ByVal MiArchivo As String) As String
        Using Md5Creador As MD5 = MD5.Create()
            Using stream As FileStream = File.OpenRead(MiArchivo)
                ' Hashes the file's bytes as a stream and returns the 16-byte digest as 32
                ' uppercase hex characters, with BitConverter's hyphens removed.
                Return BitConverter.ToString(Md5Creador.ComputeHash(stream)).Replace("-", String.Empty)
            End Using

        End Using

    End Function

    Public Function CreateMD5string(ByVal str_md5 As String) As String
        Using MD5.Create()
            ' Returns the Base64 form of the input's ASCII bytes, where each non-ASCII character
            ' becomes a "?" byte. The MD5 instance opened by Using takes no part in the result.
            Return Convert.ToBase64String(Encoding.ASCII.GetBytes(str_md5))
        End Using
    End Function

End Class
