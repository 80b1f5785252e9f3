' Builds a DataTable listing the current asunto's weld unions that have production or cut data in
' the database but match no row of the latest imported WDUMP file. Each row carries client-facing
' columns plus a reason it was not uploaded. The function reads the asunto name and derives the
' staging-table suffix from it. It then finds the newest WDUMP file id and takes join and
' filler-heat SQL fragments from importacion_datos_cliente. These are spliced into one large
' query, which runs with the _asunto and file-id parameters. One Conexion serves every command,
' and the Finally block always resumes auto-close and closes it.
Imports MySqlConnector
Imports System.Globalization
Imports System.Text.RegularExpressions

Partial Public Class Form_DodoMilenium
    Inherits Form

    ''' <summary>
    ''' Throws InvalidOperationException when no connection can be opened, when the asunto name
    ''' yields an empty suffix, or when no WDUMP file exists for the asunto. Otherwise it returns
    ''' the filled table, which has no rows if every union with real dates was found in the WDUMP.
    ''' </summary>
    Private Function EjecutarConsulta_mando_bd_produccion_ausente_wdump() As DataTable
        Dim dt As New DataTable()
        Dim cn As New Conexion(Nothing)
        Try
            ' AbrirConexion is called only when IsOpen reports false. IsOpen is then checked
            ' again, so a failed open ends the function with an exception instead of a later
            ' command error.
            If Not cn.IsOpen() Then
                cn.AbrirConexion(True)
            End If
            If Not cn.IsOpen() Then
                Throw New InvalidOperationException("No hay conexión con la base de datos.")
            End If
            ' Auto-close stays suspended while three commands run in turn on cn.conexion. It is
            ' paired with ReanudarAutoCierreConexion in the Finally block, so every exit path
            ' reverses it.
            cn.SuspenderAutoCierreConexion()
            Dim nombreAsunto As String = ""
            Dim sufijo, tablaIds, tablaCsv As String
            Dim idFicheroUltimo As Long
            Dim joinsWdump, colVarilla, colGtaw, colSmaw, sql As String
            ' A missing asunto row or a NULL name leaves nombreAsunto as "". That becomes an empty
            ' suffix, and the check below then throws.
            Using cmdAsunto As New MySqlCommand("SELECT asunto FROM asuntos WHERE id_asunto = @id_asunto LIMIT 1;", cn.conexion)
                cmdAsunto.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim valor As Object = cmdAsunto.ExecuteScalar()
                If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then
                    nombreAsunto = Convert.ToString(valor)
                End If
            End Using
            ' Each run of characters outside ASCII letters and digits becomes a single underscore,
            ' the ends are trimmed of underscores, and the result is lowercased. "Planta Norte-2"
            ' gives "planta_norte_2". Accented letters are not ASCII, so "Ñoño" gives "_o_o" and
            ' then "o_o".
            sufijo = Regex.Replace(If(nombreAsunto, ""), "[^a-zA-Z0-9]+", "_").Trim("_"c).ToLowerInvariant()
            If String.IsNullOrWhiteSpace(sufijo) Then
                Throw New InvalidOperationException("No se pudo resolver el sufijo de tablas dinámicas para el asunto.")
            End If
            ' The suffix is concatenated into SQL identifiers, not passed as a parameter, because
            ' table names cannot be bound. Given the regex above, it holds only lowercase letters,
            ' digits and inner underscores. For example: DodoM_import_planta_norte_2_wdump_ids.
            tablaIds = "DodoM_import_" & sufijo & "_wdump_ids"
            tablaCsv = "DodoM_import_" & sufijo & "_wdump_csv"
            idFicheroUltimo = 0L
            ' The type code is compared trimmed and uppercased, so ' wdump ' counts as WDUMP.
            ' IFNULL turns "no files" into 0 instead of NULL.
            Using cmdFichero As New MySqlCommand("SELECT IFNULL(MAX(f.id_fichero_csv), 0) FROM dodoM_import_ficheros f INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero WHERE f.id_asunto = @id_asunto AND UPPER(TRIM(tf.cod_tipo_fichero)) = 'WDUMP';", cn.conexion)
                cmdFichero.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim valor As Object = cmdFichero.ExecuteScalar()
                If valor IsNot Nothing AndAlso valor IsNot DBNull.Value Then
                    ' If TryParse fails, it sets idFicheroUltimo to 0, so the check below throws
                    ' just as it does when no file exists.
                    Long.TryParse(Convert.ToString(valor), idFicheroUltimo)
                End If
            End Using
            If idFicheroUltimo <= 0L Then
                Throw New InvalidOperationException("No existe último fichero WDUMP importado para el asunto " & _asunto.ToString(CultureInfo.InvariantCulture) & ".")
            End If
            ' The parameter name is passed as text and is only bound when the final command runs.
            ' The query's WHERE clause tests wdump_por_id.id_union and wdump_por_clave.iso_key, so
            ' this fragment must define both aliases. A union is reported only when neither the id
            ' match nor the key match finds it.
            joinsWdump = importacion_datos_cliente.SqlLeftJoinsUnionPresentesStagingWdump(tablaCsv, tablaIds, "@id_fichero_ultimo")
            ' The COALESCE prefers the filler from the WPS recorded in production (wps_prod). It
            ' falls back to the WPS chosen from the combinations table (wps_calc).
            colVarilla = "COALESCE(wps_prod.metal_aportacion_varilla, wps_calc.metal_aportacion_varilla)"
            Dim colElectrodo As String = "COALESCE(wps_prod.metal_aportacion_electrodo, wps_calc.metal_aportacion_electrodo)"
            ' Both heat expressions depend on the weld date and the asunto parameter. They are
            ' embedded into the query text below through the __COL_GTAW__ and __COL_SMAW__
            ' placeholders.
            colGtaw = importacion_datos_cliente.SqlExprColadaAporteResuelta(colVarilla, "p.fecha_soldado", "@id_asunto")
            colSmaw = importacion_datos_cliente.SqlExprColadaAporteResuelta(colElectrodo, "p.fecha_soldado", "@id_asunto")
            ' For each union, the production row kept is the one with the most of five fields
            ' filled (armado, punteado and soldado dates, soldador1, wps), then the newest
            ' f_crear, then the highest id. A row with two filled dates beats a newer row with
            ' one. YEAR(...) <= 1 treats zero dates as empty. The cut row is the one with the
            ' highest id, and the revision is the highest id_revision. The WPS fallback takes the
            ' lowest id_wps per specification and joint type, matched with <=> so NULL matches
            ' NULL. motivo_resumen checks control state first, then new-union reasons, then a
            ' missing weld date.
            sql = "SELECT
    u.id_union,
    IFNULL(CAST(dia.diametro_centesimal AS CHAR), '') AS diametro,
    CASE
        WHEN ctrl.estado_control = 'BLOQUEADA_NO_HOMOLOGADA' OR ctrl.motivo_pendiente = 'NO_HOMOLOGADA'
            THEN 'No homologada'
        WHEN ctrl.motivo_pendiente = 'RECHAZADA_CLIENTE'
            THEN 'Rechazada por cliente'
        WHEN ctrl.estado_control = 'PENDIENTE_ENVIO' AND ctrl.motivo_pendiente = 'NO_EN_FICHERO_CLIENTE'
            THEN 'Pendiente envío (no en fichero cliente)'
        WHEN IFNULL(corte.is_nueva, 0) = 1 AND NULLIF(TRIM(mot.descripcion), '') IS NOT NULL
            THEN CONCAT('Unión nueva: ', mot.descripcion)
        WHEN IFNULL(corte.is_nueva, 0) = 1 AND NULLIF(TRIM(corte.motivo), '') IS NOT NULL
            THEN CONCAT('Unión nueva: ', corte.motivo)
        WHEN IFNULL(corte.is_nueva, 0) = 1
            THEN 'Unión nueva (ausente en WDUMP cliente)'
        WHEN p.fecha_soldado IS NULL OR YEAR(p.fecha_soldado) <= 1
            THEN 'Producción parcial sin fecha soldadura'
        ELSE 'Ausente en último WDUMP importado'
    END AS motivo_resumen,
    i.cod_isometrico AS `ISO Number`,
    IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS `Spool No.`,
    u.cod_union AS `Weld No.`,
    IFNULL(rv.revision, '') AS `Rev No.`,
    IFNULL(ub.cod_ubicacion, '') AS `Weld Cat`,
    IFNULL(tu.tipo_union, '') AS `Weld Type`,
    IFNULL(CAST(dia.diametro_centesimal AS CHAR), IFNULL(CAST(gu.diametro AS CHAR), '')) AS `Dia inch`,
    IFNULL(REPLACE(CAST(s.grosor_mm AS CHAR), '.', ','), '') AS `Thickness`,
    IFNULL(mat.material, '') AS `Material Type`,
    IFNULL(DATE_FORMAT(corte.f_corte, '%d-%b-%Y'), 'NA') AS `Cutting Date`,
    IFNULL(DATE_FORMAT(p.fecha_armado, '%d-%b-%Y'), 'NA') AS `Beveling Date`,
    IFNULL(DATE_FORMAT(p.fecha_punteado, '%d-%b-%Y'), 'NA') AS `Fitup Date`,
    'NA' AS `Preheat Date`,
    IFNULL(DATE_FORMAT(p.fecha_soldado, '%d-%b-%Y'), 'NA') AS `Weld Date`,
    '' AS `DWIR No.`,
    'SELRIRA' AS `Sub-Contractor`,
    '' AS `Rework Code`,
    '1' AS `Weldpoint No.`,
    IFNULL(COALESCE(NULLIF(TRIM(wps_prod.wps_portugal), ''), NULLIF(TRIM(wps_calc.wps_portugal), '')), '') AS `WPS No.`,
    IFNULL(CAST(emp.cod_soldador_Portugal AS CHAR), IFNULL(CAST(p.soldador1 AS CHAR), '')) AS `Welder`,
    '0-360' AS `Weld Direction`,
    '100' AS `Root`,
    '0' AS `Heat`,
    '0' AS `Fill`,
    '100' AS `Cap`,
    CASE
        WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'GTAW|TIG|(^|[^0-9])141([^0-9]|$)'
         AND UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'SMAW|MMA|(^|[^0-9])111([^0-9]|$)' THEN IFNULL(__COL_GTAW__, '')
        WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'GTAW|TIG|(^|[^0-9])141([^0-9]|$)' THEN IFNULL(__COL_GTAW__, '')
        WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'SMAW|MMA|(^|[^0-9])111([^0-9]|$)' THEN IFNULL(__COL_SMAW__, '')
        WHEN IFNULL(__COL_GTAW__, '') <> '' THEN __COL_GTAW__
        WHEN IFNULL(__COL_SMAW__, '') <> '' THEN __COL_SMAW__
        ELSE ''
    END AS `FILLER MTL TRACE1`,
    CASE
        WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'GTAW|TIG|(^|[^0-9])141([^0-9]|$)'
         AND UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'SMAW|MMA|(^|[^0-9])111([^0-9]|$)' THEN IFNULL(__COL_SMAW__, '')
        ELSE ''
    END AS `FILLER MTL TRACE2`,
    CASE
        WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'GTAW|TIG|(^|[^0-9])141([^0-9]|$)'
         AND UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'SMAW|MMA|(^|[^0-9])111([^0-9]|$)' THEN 'GTAW-SMAW'
        WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'GTAW|TIG|(^|[^0-9])141([^0-9]|$)' THEN 'GTAW'
        WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'SMAW|MMA|(^|[^0-9])111([^0-9]|$)' THEN 'SMAW'
        WHEN IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '') <> '' THEN 'GTAW'
        ELSE ''
    END AS `WELDING PROCESS`,
    '' AS `FILLER MTL TRACE3`,
    TRIM(BOTH ' | ' FROM CONCAT_WS(' | ',
        CASE
            WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'GTAW|TIG|(^|[^0-9])141([^0-9]|$)'
             AND UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'SMAW|MMA|(^|[^0-9])111([^0-9]|$)'
             AND IFNULL(__COL_GTAW__, '') = '' AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1 THEN 'sin colada aporte TRACE1 (GTAW)'
            WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'SMAW|MMA|(^|[^0-9])111([^0-9]|$)'
             AND NOT (UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'GTAW|TIG|(^|[^0-9])141([^0-9]|$)')
             AND IFNULL(__COL_SMAW__, '') = '' AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1 THEN 'sin colada aporte TRACE1 (SMAW)'
            ELSE NULL
        END,
        CASE
            WHEN UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'GTAW|TIG|(^|[^0-9])141([^0-9]|$)'
             AND UPPER(IFNULL(COALESCE(NULLIF(p.proceso_soldadura, ''), NULLIF(wps_calc.procedimiento, ''), NULLIF(wps_prod.procedimiento, '')), '')) REGEXP 'SMAW|MMA|(^|[^0-9])111([^0-9]|$)'
             AND IFNULL(__COL_SMAW__, '') = '' AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1 THEN 'sin colada aporte TRACE2 (SMAW)'
            ELSE NULL
        END
    )) AS `Error`,
    CASE
        WHEN ctrl.estado_control = 'BLOQUEADA_NO_HOMOLOGADA' OR ctrl.motivo_pendiente = 'NO_HOMOLOGADA'
            THEN CONCAT('No homologada', IFNULL(CONCAT(' — ', NULLIF(TRIM(ctrl.observacion_pendiente), '')), ''))
        WHEN ctrl.motivo_pendiente = 'RECHAZADA_CLIENTE'
            THEN CONCAT('Rechazada por cliente', IFNULL(CONCAT(' — ', NULLIF(TRIM(ctrl.cliente_motivo_rechazo), '')), ''))
        WHEN ctrl.estado_control = 'PENDIENTE_ENVIO'
            THEN CONCAT('Pendiente envío', IFNULL(CONCAT(' — ', NULLIF(TRIM(ctrl.observacion_pendiente), '')), ''))
        WHEN IFNULL(corte.is_nueva, 0) = 1
            THEN CONCAT('Unión nueva', IFNULL(CONCAT(' — ', NULLIF(TRIM(mot.descripcion), '')), IFNULL(CONCAT(' — ', NULLIF(TRIM(corte.motivo), '')), '')))
        WHEN p.fecha_soldado IS NULL OR YEAR(p.fecha_soldado) <= 1
            THEN 'Producción en BD sin soldadura; no aparece en WDUMP cliente'
        ELSE 'Producción en BD; unión ausente en último WDUMP importado'
    END AS `Motivo no subida`
FROM gstpr_wm_uniones u
INNER JOIN gstpr_wm_isometricos i
        ON i.id_isometrico = u.id_isometrico
       AND i.f_eliminar IS NULL
       AND i.id_asunto = @id_asunto
LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL
LEFT JOIN gstpr_wm_tramos t_ref ON t_ref.id_tramo = u.id_tramo
LEFT JOIN (
    SELECT px.*
    FROM (
        SELECT p0.*,
            ROW_NUMBER() OVER (
                PARTITION BY p0.id_union
                ORDER BY
                    (
                        IF(p0.fecha_armado IS NOT NULL AND YEAR(p0.fecha_armado) > 1, 1, 0)
                      + IF(p0.fecha_punteado IS NOT NULL AND YEAR(p0.fecha_punteado) > 1, 1, 0)
                      + IF(p0.fecha_soldado IS NOT NULL AND YEAR(p0.fecha_soldado) > 1, 1, 0)
                      + IF(p0.soldador1 IS NOT NULL AND p0.soldador1 > 0, 1, 0)
                      + IF(p0.wps IS NOT NULL AND p0.wps > 0, 1, 0)
                    ) DESC,
                    p0.f_crear DESC,
                    p0.id_datos_produccion_union DESC
            ) AS rn_prod
        FROM gstpr_wm_datos_produccion_union p0
        WHERE p0.f_eliminar IS NULL
    ) px
    WHERE px.rn_prod = 1
) p ON p.id_union = u.id_union
LEFT JOIN (SELECT c.id_union, MAX(c.id_datos_union_cortada) AS id_max
           FROM gstpr_wm_datos_uniones_cortadas c
           WHERE c.f_eliminar IS NULL
           GROUP BY c.id_union) cx ON cx.id_union = u.id_union
LEFT JOIN gstpr_wm_datos_uniones_cortadas corte
       ON corte.id_datos_union_cortada = cx.id_max
LEFT JOIN DodoM_motivos_genericos_nueva_union mot
       ON mot.id_motivo_nueva_union = corte.id_motivo_nueva_union AND mot.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu
       ON gu.id_union = u.id_union AND gu.f_eliminar IS NULL
LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = gu.zona_trabajo
LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = gu.tipo_union
LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = gu.diametro
LEFT JOIN gstpr_iso_material mat ON mat.id_material = gu.material
LEFT JOIN gstpr_iso_schedule s ON s.id_schedule = gu.`schedule` AND s.f_eliminar IS NULL
LEFT JOIN (
    SELECT r.id_isometrico, r.revision
    FROM gstpr_wm_revision_isometrico r
    INNER JOIN (
        SELECT id_isometrico, MAX(id_revision) AS id_revision_max
        FROM gstpr_wm_revision_isometrico
        WHERE f_eliminar IS NULL
        GROUP BY id_isometrico
    ) x ON x.id_revision_max = r.id_revision
) rv ON rv.id_isometrico = i.id_isometrico
LEFT JOIN gstpr_calidad_wps wps_prod ON wps_prod.id_wps = p.wps AND wps_prod.f_eliminar IS NULL
LEFT JOIN (
    SELECT h.id_especificacion, h.id_tipo_union,
        CAST(SUBSTRING_INDEX(GROUP_CONCAT(h.id_wps ORDER BY h.id_wps SEPARATOR ','), ',', 1) AS UNSIGNED) AS id_wps_pref
    FROM DodoM_combinaciones_wps_hash h
    INNER JOIN gstpr_calidad_wps wx ON wx.id_wps = h.id_wps AND wx.f_eliminar IS NULL
    WHERE h.f_eliminar IS NULL
    GROUP BY h.id_especificacion, h.id_tipo_union
) w_pref ON w_pref.id_especificacion <=> gu.cod_especificacion AND w_pref.id_tipo_union <=> gu.tipo_union
LEFT JOIN gstpr_calidad_wps wps_calc ON wps_calc.id_wps = w_pref.id_wps_pref AND wps_calc.f_eliminar IS NULL
LEFT JOIN empleados emp ON emp.cod_empleado = p.soldador1
LEFT JOIN DodoM_cliente_uniones_control ctrl
       ON ctrl.id_union = u.id_union AND ctrl.id_asunto = @id_asunto
" & joinsWdump & "
WHERE u.f_eliminar IS NULL
  AND wdump_por_id.id_union IS NULL
  AND wdump_por_clave.iso_key IS NULL
  AND (
        (p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1)
     OR (p.fecha_armado IS NOT NULL AND YEAR(p.fecha_armado) > 1)
     OR (p.fecha_punteado IS NOT NULL AND YEAR(p.fecha_punteado) > 1)
     OR (corte.f_corte IS NOT NULL AND YEAR(corte.f_corte) > 1)
  )
ORDER BY motivo_resumen, `ISO Number`, `Weld No.`;"
            ' Textual replacement inlines the whole heat expression at every placeholder
            ' occurrence. The process text comes from the production process first, then wps_calc,
            ' then wps_prod. It matches GTAW, TIG or a standalone 141, and SMAW, MMA or a
            ' standalone 111. "141/111" matches both, giving process GTAW-SMAW with the GTAW heat
            ' in TRACE1 and the SMAW heat in TRACE2. "1411" matches neither. Any other non-empty
            ' process is reported as GTAW. Error lists missing heats only when the weld date is
            ' real. CONCAT_WS skips the NULL branches, so the text is empty when nothing is
            ' missing.
            sql = sql.Replace("__COL_GTAW__", colGtaw).Replace("__COL_SMAW__", colSmaw)
            Using cmd As New MySqlCommand(sql, cn.conexion)
                ' @id_asunto is used by the isometric join, the control join and the heat
                ' expressions. @id_fichero_ultimo is used only inside the spliced WDUMP joins.
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                cmd.Parameters.AddWithValue("@id_fichero_ultimo", idFicheroUltimo)
                ' The timeout is 600 seconds, because this single statement runs window functions
                ' and grouped subqueries over every union of the asunto.
                cmd.CommandTimeout = 600
                Using da As New MySqlDataAdapter(cmd)
                    ' Column names in dt are the query aliases, such as `ISO Number` and `Motivo
                    ' no subida`. Rows arrive ordered by motivo_resumen, then ISO number, then
                    ' weld number.
                    da.Fill(dt)
                End Using
            End Using
        Finally
            ' This runs even after the validation exceptions above. Auto-close is resumed before
            ' the connection is closed, undoing the suspension made at the start.
            cn.ReanudarAutoCierreConexion()
            cn.CerrarConexion()
        End Try
        ' This is reached only when no exception occurred, so callers get either a filled table or
        ' the exception.
        Return dt
    End Function
End Class
