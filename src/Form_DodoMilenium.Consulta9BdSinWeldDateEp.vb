' Lists the joints of the current asunto that production shows as welded but whose row in the
' latest imported WDUMP file has no usable Weld_Date, and shows them for review.
' EjecutarConsulta_mando_bd_soldado_sin_weld_date_ep runs its commands in a fixed order on one
' connection. The asunto name gives the suffix of the per-asunto import tables, and the asunto id
' gives the latest WDUMP file id. Both then feed one large query assembled from the SQL text
' helpers of importacion_datos_cliente, and the form field _asunto is the shared input of every
' command. MostrarVistaPreviaConsultaBdProduccionSinWdump takes such a table, builds a per-reason
' summary with ConstruirResumenMotivosConsulta5 and shows both grids in a modal window with export
' buttons.
Imports MySqlConnector
Imports DataGridViewAutoFilter
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class Form_DodoMilenium
    Inherits Form

#Region "Importar datos desde dodoM nuevo formato"

#Region "Modal consulta 5: subir datos EP sin Weld_Date"

    ''' <summary>
    ''' Returns the joints of the current asunto that production records as welded but whose
    ''' Weld_Date in the latest WDUMP file is blank, 'NA' or unparseable. Each joint gets one row
    ''' with a reason and match suggestions. Throws when there is no connection, when the asunto
    ''' name yields no table suffix, or when no WDUMP file exists.
    ''' </summary>
    Private Function EjecutarConsulta_mando_bd_soldado_sin_weld_date_ep() As DataTable
        ' Declared before the Try so the Return after Finally can use it. When any step throws,
        ' the exception leaves the method once Finally has run, and no partial table is returned.
        Dim datos As New DataTable()
        Dim oDB As New Conexion(Nothing)
        Try
            If Not oDB.IsOpen() Then
                oDB.AbrirConexion(True)
            End If

            ' Checking again after the open attempt turns a failed open into one clear error here,
            ' instead of a driver error on the first command.
            If Not oDB.IsOpen() Then
                Throw New InvalidOperationException("No hay conexión con la base de datos.")
            End If

            ' Auto-close stays suspended so the three commands below share one open connection.
            ' The Finally block resumes it and closes the connection, also when a step throws.
            oDB.SuspenderAutoCierreConexion()

            ' ===== Resolver sufijo de tablas dinámicas =====
            Dim tablaRaw As String = ""
            ' For an id that matches no asunto, ExecuteScalar returns Nothing and tablaRaw stays
            ' empty, so the suffix check below throws before any dynamic table is touched.
            Using cmdAs As New MySqlCommand("SELECT asunto FROM asuntos WHERE id_asunto = @id_asunto LIMIT 1;", oDB.conexion)
                ' The same _asunto value is bound in all three commands, so the table suffix, the
                ' latest file and the listed joints all belong to one asunto.
                cmdAs.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim objAs = cmdAs.ExecuteScalar()
                ' A NULL asunto name also leaves tablaRaw empty, which the suffix check rejects.
                If objAs IsNot Nothing AndAlso objAs IsNot DBNull.Value Then
                    tablaRaw = Convert.ToString(objAs)
                End If
            End Using
            ' Table names cannot be bound as parameters. The asunto name is therefore reduced to
            ' lowercase letters, digits and single underscores before being concatenated into
            ' them. Example: "Line A-12 (North)" becomes "line_a_12_north", giving
            ' DodoM_import_line_a_12_north_wdump_ids.
            Dim tablaSuffix As String = System.Text.RegularExpressions.Regex.Replace(If(tablaRaw, ""), "[^a-zA-Z0-9]+", "_").Trim("_"c).ToLowerInvariant()
            ' An unknown asunto, or a name made only of symbols, leaves the suffix empty. Stopping
            ' here avoids querying a table named with a double underscore.
            If String.IsNullOrWhiteSpace(tablaSuffix) Then
                Throw New InvalidOperationException("No se pudo resolver el sufijo de tablas dinámicas para el asunto.")
            End If
            ' The ids table links each CSV row (id_desglose_csv) to a joint (id_union). Rows with
            ' a NULL id_union are excluded by the main join and by every subquery that reads this
            ' table.
            Dim tDodoMIdsW As String = "DodoM_import_" & tablaSuffix & "_wdump_ids"
            ' The CSV table holds the WDUMP columns read by the query (Weld_Date, WPS_No, Welder,
            ' WELDING_PROCESS) for each row, tagged with the id_fichero of the file it came from.
            Dim tDodoMCsvW As String = "DodoM_import_" & tablaSuffix & "_wdump_csv"

            ' ===== Obtener último fichero WDUMP importado =====
            Dim idFicheroUltimo As Long = 0
            ' The latest file is the highest id_fichero_csv of type WDUMP, not the newest by date.
            ' IFNULL turns "no file" into 0 so the check below can reject it.
            Using cmdUltimo As New MySqlCommand("SELECT IFNULL(MAX(f.id_fichero_csv), 0) " &
                                               "FROM dodoM_import_ficheros f " &
                                               "INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero " &
                                               "WHERE f.id_asunto = @id_asunto AND UPPER(TRIM(tf.cod_tipo_fichero)) = 'WDUMP';", oDB.conexion)
                cmdUltimo.Parameters.AddWithValue("@id_asunto", _asunto)
                ' Going through Convert.ToString and TryParse accepts whichever numeric type the
                ' provider returns for MAX.
                Dim objUltimo = cmdUltimo.ExecuteScalar()
                If objUltimo IsNot Nothing AndAlso objUltimo IsNot DBNull.Value Then
                    ' A value that does not parse leaves idFicheroUltimo at 0, which the check
                    ' below rejects.
                    Long.TryParse(Convert.ToString(objUltimo), idFicheroUltimo)
                End If
            End Using
            If idFicheroUltimo <= 0 Then
                Throw New InvalidOperationException("No existe último fichero WDUMP importado para el asunto " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
            End If

            ' Normalización flexible de Weld_Date (el campo viene en varios formatos)
            Dim weldDateParsedSql As String =
                "DATE(COALESCE(" &
                "CASE WHEN c0.`Weld_Date` REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}' THEN STR_TO_DATE(LEFT(c0.`Weld_Date`, 10), '%Y-%m-%d') END," &
                "CASE WHEN c0.`Weld_Date` REGEXP '^[0-9]{2}/[0-9]{2}/[0-9]{4}$' THEN STR_TO_DATE(c0.`Weld_Date`, '%d/%m/%Y') END," &
                "CASE WHEN c0.`Weld_Date` REGEXP '^[0-9]{2}-[A-Za-z]{3}-[0-9]{4}$' THEN STR_TO_DATE(c0.`Weld_Date`, '%d-%b-%Y') END"
            ' COALESCE takes the first format that matches. The order is yyyy-mm-dd (only the
            ' first ten characters, so a trailing time is ignored), then dd/mm/yyyy, then
            ' dd-Mon-yyyy with a month abbreviation. Any other text yields NULL and is treated as
            ' a missing EP date. These closing parentheses end COALESCE and DATE, so any new
            ' format CASE must be appended before this line. The ep_hist and ep_dia subqueries
            ' reuse this expression by replacing "c0." with "c2.", so the alias must keep that
            ' exact prefix.
            weldDateParsedSql &= "))"

            ' Every text column and literal in the query goes through these helpers, and
            ' ConcatSqlLatin1 joins the pieces, so all strings compared and concatenated below are
            ' built the same way. sqlCampoCsv applies campoCsv first, then sqlUtf.
            Dim sqlUtf = Function(e As String) importacion_datos_cliente.SqlExprTextoLatin1(e)
            Dim sqlLit = Function(s As String) importacion_datos_cliente.SqlLiteralLatin1(s)
            Dim campoCsv = Function(campo As String) importacion_datos_cliente.SqlExprCampoCsvLatin1(campo)
            ' In ep_hist and ep_dia this is applied to WPS_No, Welder and WELDING_PROCESS inside
            ' MAX. When a profile holds several different values, only the greatest one under the
            ' collation is suggested, while COUNT(DISTINCT id_union) still counts every joint of
            ' the profile.
            Dim sqlCampoCsv = Function(campo As String) sqlUtf(campoCsv(campo))

            ' Rows start from non-deleted joints on non-deleted isometrics of the asunto. Each
            ' joint is joined to the ids table and to its newest CSV row in the latest file (rn =
            ' 1, highest id_desglose_csv). It is also joined to one production row, the one with
            ' most of assembly date, tack date, weld date, welder and WPS filled, then the newest
            ' f_crear and id. The WHERE keeps joints whose weld date has a year above 1 and whose
            ' EP Weld_Date is NULL, blank, 'NA' or matches no parsed format.
            Dim sqlMando As String = "SELECT " &
                                     "u.id_union, " &
                                     "IFNULL(CAST(dia.diametro_centesimal AS CHAR), " & sqlLit("") & ") AS diametro, " &
                                     "CASE " &
                                     "WHEN nh.id_union IS NOT NULL THEN " & sqlLit("No homologada (log WPS)") & " " &
                                     "WHEN ctrl.estado_control = 'BLOQUEADA_NO_HOMOLOGADA' OR ctrl.motivo_pendiente = 'NO_HOMOLOGADA' " &
                                     "THEN " & sqlLit("No homologada (control cliente)") & " " &
                                     "WHEN IFNULL(p.wps, 0) <= 0 THEN " & sqlLit("Sin WPS en producción") & " " &
                                     "WHEN w_pref.id_wps_pref IS NULL THEN " & sqlLit("Sin hash WPS (características)") & " " &
                                     "ELSE " & sqlLit("Weld Date vacío en EP") & " " &
                                     "END AS motivo_resumen, " &
                                     "TRIM(BOTH " & sqlLit(" | ") & " FROM CONCAT_WS(" & sqlLit(" | ") & ", " &
                                     "NULLIF(TRIM(" & sqlUtf("nh.mensaje_validacion") & "), " & sqlLit("") & "), " &
                                     "CASE WHEN ctrl.estado_control = 'BLOQUEADA_NO_HOMOLOGADA' OR ctrl.motivo_pendiente = 'NO_HOMOLOGADA' " &
                                     "THEN NULLIF(TRIM(" & sqlUtf("ctrl.observacion_pendiente") & "), " & sqlLit("") & ") END, " &
                                     "CASE WHEN IFNULL(p.wps, 0) <= 0 THEN " & sqlLit("sin WPS en producción BD") & " END, " &
                                     "CASE WHEN w_pref.id_wps_pref IS NULL THEN " & sqlLit("sin combinación hash espec+tipo") & " END, " &
                                     "CASE WHEN IFNULL(ep_hist.n_uniones_ep_hist, 0) > 0 " &
                                     "THEN " & ConcatSqlLatin1(sqlLit("perfil con "), sqlUtf("CAST(ep_hist.n_uniones_ep_hist AS CHAR)"), sqlLit(" uniones ya subidas en EP")) & " END, " &
                                     "CASE WHEN ep_dia.wps_ep_dia IS NOT NULL " &
                                     "THEN " & ConcatSqlLatin1(sqlLit("mismo día soldadura: "), sqlUtf("CAST(ep_dia.n_union_dia AS CHAR)"), sqlLit(" uniones EP con WPS "), sqlUtf("ep_dia.wps_ep_dia")) & " END " &
                                     ")) AS motivo_detalle, " &
                                     "i.cod_isometrico AS `ISO Number`, " &
                                     "IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), " & sqlLit("") & ") AS `Spool No.`, " &
                                     "u.cod_union AS `Weld No.`, " &
                                     "IFNULL(DATE_FORMAT(p.fecha_soldado, '%d-%b-%Y'), 'NA') AS `Weld Date`, " &
                                     "IFNULL(NULLIF(TRIM(" & sqlUtf("wc.`Weld_Date`") & "), " & sqlLit("") & "), 'NA') AS `Weld Date EP`, " &
                                     "IFNULL(COALESCE(NULLIF(TRIM(wps_prod.wps_portugal), " & sqlLit("") & "), NULLIF(TRIM(wps_calc.wps_portugal), " & sqlLit("") & ")), " & sqlLit("") & ") AS `WPS No.`, " &
                                     "IFNULL(NULLIF(TRIM(" & sqlUtf("wc.`WPS_No`") & "), " & sqlLit("") & "), " & sqlLit("") & ") AS `WPS EP parcial`, " &
                                     "IFNULL(" & sqlUtf("ep_hist.wps_ep_hist") & ", IFNULL(" & sqlUtf("ep_dia.wps_ep_dia") & ", " & sqlLit("") & ")) AS `WPS EP histórico`, " &
                                     "IFNULL(CAST(emp.cod_soldador_Portugal AS CHAR), IFNULL(CAST(p.soldador1 AS CHAR), " & sqlLit("") & ")) AS `Welder`, " &
                                     "IFNULL(NULLIF(TRIM(" & sqlUtf("wc.Welder") & "), " & sqlLit("") & "), " & sqlLit("") & ") AS `Welder EP parcial`, " &
                                     "IFNULL(" & sqlUtf("ep_hist.welder_ep_hist") & ", IFNULL(" & sqlUtf("ep_dia.welder_ep_dia") & ", " & sqlLit("") & ")) AS `Welder EP histórico`, " &
                                     "IFNULL(COALESCE(NULLIF(" & sqlUtf("p.proceso_soldadura") & ", " & sqlLit("") & "), NULLIF(TRIM(wps_calc.procedimiento), " & sqlLit("") & "), NULLIF(TRIM(wps_prod.procedimiento), " & sqlLit("") & ")), " & sqlLit("") & ") AS `WELDING PROCESS`, " &
                                     "IFNULL(NULLIF(TRIM(" & sqlUtf("wc.WELDING_PROCESS") & "), " & sqlLit("") & "), " & sqlLit("") & ") AS `Proceso EP parcial`, " &
                                     "IFNULL(" & sqlUtf("ep_hist.proceso_ep_hist") & ", IFNULL(" & sqlUtf("ep_dia.proceso_ep_dia") & ", " & sqlLit("") & ")) AS `Proceso EP histórico`, " &
                                     "IFNULL(" & sqlUtf("nh.mensaje_validacion") & ", " & sqlLit("") & ") AS `Motivo no homologado`, " &
                                     "CASE " &
                                     "WHEN w_pref.id_wps_pref IS NOT NULL THEN " & sqlLit("") & " " &
                                     "WHEN w_ep_hist.id_wps IS NOT NULL THEN " &
                                     ConcatSqlLatin1(sqlLit("Alta hash: espec="), sqlUtf("CAST(IFNULL(gu.cod_especificacion, 0) AS CHAR)"), sqlLit(" tipo="), sqlUtf("CAST(IFNULL(gu.tipo_union, 0) AS CHAR)"), sqlLit(" → WPS id "), sqlUtf("CAST(w_ep_hist.id_wps AS CHAR)"), sqlLit(" ("), sqlUtf("IFNULL(NULLIF(TRIM(w_ep_hist.wps_portugal), " & sqlLit("") & "), w_ep_hist.procedimiento)"), sqlLit(") ya usado en EP")) & " " &
                                     "ELSE " & sqlLit("") & " END AS `Sugerencia hash WPS`, " &
                                     "TRIM(BOTH " & sqlLit(" | ") & " FROM CONCAT_WS(" & sqlLit(" | ") & ", " &
                                     "CASE WHEN ep_hist.welder_ep_hist IS NOT NULL AND ep_hist.wps_ep_hist IS NOT NULL " &
                                     "THEN " & ConcatSqlLatin1(sqlLit("Capacidad histórica EP (perfil, "), sqlUtf("CAST(IFNULL(ep_hist.n_uniones_ep_hist, 0) AS CHAR)"), sqlLit(" uniones): soldador "), sqlUtf("ep_hist.welder_ep_hist"), sqlLit(" + WPS "), sqlUtf("ep_hist.wps_ep_hist")) & " END, " &
                                     "CASE WHEN ep_dia.welder_ep_dia IS NOT NULL AND ep_dia.wps_ep_dia IS NOT NULL " &
                                     "THEN " & ConcatSqlLatin1(sqlLit("Capacidad mismo día EP ("), sqlUtf("CAST(IFNULL(ep_dia.n_union_dia, 0) AS CHAR)"), sqlLit(" uniones): soldador "), sqlUtf("ep_dia.welder_ep_dia"), sqlLit(" + WPS "), sqlUtf("ep_dia.wps_ep_dia")) & " END " &
                                     ")) AS `Sugerencia capacidad soldador`, " &
                                     "IFNULL(ep_hist.n_uniones_ep_hist, 0) AS `Uniones perfil EP hist`, " &
                                     "IFNULL(tu.tipo_union, '') AS `Weld Type`, " &
                                     "IFNULL(CAST(dia.diametro_centesimal AS CHAR), IFNULL(CAST(gu.diametro AS CHAR), '')) AS `Dia inch`, " &
                                     "IFNULL(REPLACE(CAST(s.grosor_mm AS CHAR), '.', ','), '') AS `Thickness`, " &
                                     "IFNULL(mat.material, '') AS `Material Type`, " &
                                     "IFNULL(ub.cod_ubicacion, '') AS `Weld Cat` " &
                                     "FROM gstpr_wm_uniones u " &
                                     "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @id_asunto " &
                                     "INNER JOIN `" & tDodoMIdsW & "` d ON d.id_union = u.id_union " &
                                     "INNER JOIN ( " &
                                     " SELECT c0.*, " & weldDateParsedSql & " AS weld_date_parsed, " &
                                     " ROW_NUMBER() OVER (PARTITION BY d0.id_union ORDER BY c0.id_desglose_csv DESC) AS rn " &
                                     " FROM `" & tDodoMCsvW & "` c0 " &
                                     " INNER JOIN `" & tDodoMIdsW & "` d0 ON d0.id_desglose_csv = c0.id_desglose_csv " &
                                     " WHERE c0.id_fichero = @id_fichero_ultimo AND d0.id_union IS NOT NULL " &
                                     ") wc ON wc.id_desglose_csv = d.id_desglose_csv AND wc.rn = 1 " &
                                     "INNER JOIN ( " &
                                     " SELECT px.* FROM ( " &
                                     "  SELECT p0.*, " &
                                     "  ROW_NUMBER() OVER ( " &
                                     "   PARTITION BY p0.id_union " &
                                     "   ORDER BY " &
                                     "    (IF(p0.fecha_armado IS NOT NULL AND YEAR(p0.fecha_armado) > 1, 1, 0) + " &
                                     "     IF(p0.fecha_punteado IS NOT NULL AND YEAR(p0.fecha_punteado) > 1, 1, 0) + " &
                                     "     IF(p0.fecha_soldado IS NOT NULL AND YEAR(p0.fecha_soldado) > 1, 1, 0) + " &
                                     "     IF(p0.soldador1 IS NOT NULL AND p0.soldador1 > 0, 1, 0) + " &
                                     "     IF(p0.wps IS NOT NULL AND p0.wps > 0, 1, 0)) DESC, " &
                                     "    p0.f_crear DESC, p0.id_datos_produccion_union DESC " &
                                     "  ) AS rn_prod " &
                                     "  FROM gstpr_wm_datos_produccion_union p0 " &
                                     "  WHERE p0.f_eliminar IS NULL " &
                                     " ) px WHERE px.rn_prod = 1 " &
                                     ") p ON p.id_union = u.id_union " &
                                     "LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL " &
                                     "LEFT JOIN gstpr_wm_tramos t_ref ON t_ref.id_tramo = u.id_tramo " &
                                     "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu ON gu.id_union = u.id_union AND gu.f_eliminar IS NULL " &
                                     "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = gu.zona_trabajo " &
                                     "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = gu.tipo_union " &
                                     "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = gu.diametro " &
                                     "LEFT JOIN gstpr_iso_material mat ON mat.id_material = gu.material " &
                                     "LEFT JOIN gstpr_iso_schedule s ON s.id_schedule = gu.`schedule` AND s.f_eliminar IS NULL " &
                                     "LEFT JOIN gstpr_calidad_wps wps_prod ON wps_prod.id_wps = p.wps AND wps_prod.f_eliminar IS NULL " &
                                     "LEFT JOIN (" &
                                     "SELECT h.id_especificacion, h.id_tipo_union, " &
                                     "CAST(SUBSTRING_INDEX(GROUP_CONCAT(h.id_wps ORDER BY h.id_wps SEPARATOR ','), ',', 1) AS UNSIGNED) AS id_wps_pref " &
                                     "FROM DodoM_combinaciones_wps_hash h " &
                                     "INNER JOIN gstpr_calidad_wps wx ON wx.id_wps = h.id_wps AND wx.f_eliminar IS NULL " &
                                     "WHERE h.f_eliminar IS NULL " &
                                     "GROUP BY h.id_especificacion, h.id_tipo_union" &
                                     ") w_pref ON w_pref.id_especificacion <=> gu.cod_especificacion AND w_pref.id_tipo_union <=> gu.tipo_union " &
                                     "LEFT JOIN gstpr_calidad_wps wps_calc ON wps_calc.id_wps = w_pref.id_wps_pref AND wps_calc.f_eliminar IS NULL " &
                                     "LEFT JOIN empleados emp ON emp.cod_empleado = p.soldador1 " &
                                     "LEFT JOIN (" &
                                     "SELECT nh0.* FROM DodoM_wps_no_homologado_log nh0 " &
                                     "INNER JOIN (SELECT id_union, MAX(f_crear) AS f_ult FROM DodoM_wps_no_homologado_log GROUP BY id_union) nh_u " &
                                     "ON nh_u.id_union = nh0.id_union AND nh_u.f_ult = nh0.f_crear" &
                                     ") nh ON nh.id_union = u.id_union " &
                                     "LEFT JOIN DodoM_cliente_uniones_control ctrl ON ctrl.id_union = u.id_union AND ctrl.id_asunto = @id_asunto " &
                                     "LEFT JOIN (" &
                                     "SELECT " &
                                     "guh.tipo_union AS id_tipo_union, " &
                                     "guh.cod_especificacion, " &
                                     "guh.diametro, " &
                                     "guh.material, " &
                                     "guh.`schedule`, " &
                                     "guh.zona_trabajo AS id_ubicacion, " &
                                     "MAX(" & sqlCampoCsv("c2.`WPS_No`") & ") AS wps_ep_hist, " &
                                     "MAX(" & sqlCampoCsv("c2.Welder") & ") AS welder_ep_hist, " &
                                     "MAX(" & sqlCampoCsv("c2.WELDING_PROCESS") & ") AS proceso_ep_hist, " &
                                     "COUNT(DISTINCT d2.id_union) AS n_uniones_ep_hist " &
                                     "FROM `" & tDodoMIdsW & "` d2 " &
                                     "INNER JOIN `" & tDodoMCsvW & "` c2 ON c2.id_desglose_csv = d2.id_desglose_csv AND c2.id_fichero = @id_fichero_ultimo " &
                                     "INNER JOIN gstpr_wm_uniones u2 ON u2.id_union = d2.id_union AND u2.f_eliminar IS NULL " &
                                     "INNER JOIN gstpr_wm_isometricos i2 ON i2.id_isometrico = u2.id_isometrico AND i2.f_eliminar IS NULL AND i2.id_asunto = @id_asunto " &
                                     "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales guh ON guh.id_union = d2.id_union AND guh.f_eliminar IS NULL " &
                                     "WHERE d2.id_union IS NOT NULL " &
                                     "AND " & weldDateParsedSql.Replace("c0.", "c2.") & " IS NOT NULL " &
                                     "GROUP BY guh.tipo_union, guh.cod_especificacion, guh.diametro, guh.material, guh.`schedule`, guh.zona_trabajo " &
                                     ") ep_hist ON ep_hist.id_tipo_union <=> gu.tipo_union " &
                                     "AND ep_hist.cod_especificacion <=> gu.cod_especificacion " &
                                     "AND ep_hist.diametro <=> gu.diametro " &
                                     "AND ep_hist.material <=> gu.material " &
                                     "AND ep_hist.schedule <=> gu.`schedule` " &
                                     "AND ep_hist.id_ubicacion <=> gu.zona_trabajo " &
                                     "LEFT JOIN (" &
                                     "SELECT " &
                                     weldDateParsedSql.Replace("c0.", "c2.") & " AS weld_date_dia, " &
                                     "guh.tipo_union AS id_tipo_union, " &
                                     "guh.cod_especificacion, " &
                                     "guh.diametro, " &
                                     "guh.material, " &
                                     "guh.`schedule`, " &
                                     "guh.zona_trabajo AS id_ubicacion, " &
                                     "MAX(" & sqlCampoCsv("c2.`WPS_No`") & ") AS wps_ep_dia, " &
                                     "MAX(" & sqlCampoCsv("c2.Welder") & ") AS welder_ep_dia, " &
                                     "MAX(" & sqlCampoCsv("c2.WELDING_PROCESS") & ") AS proceso_ep_dia, " &
                                     "COUNT(DISTINCT d2.id_union) AS n_union_dia " &
                                     "FROM `" & tDodoMIdsW & "` d2 " &
                                     "INNER JOIN `" & tDodoMCsvW & "` c2 ON c2.id_desglose_csv = d2.id_desglose_csv AND c2.id_fichero = @id_fichero_ultimo " &
                                     "INNER JOIN gstpr_wm_uniones u2 ON u2.id_union = d2.id_union AND u2.f_eliminar IS NULL " &
                                     "INNER JOIN gstpr_wm_isometricos i2 ON i2.id_isometrico = u2.id_isometrico AND i2.f_eliminar IS NULL AND i2.id_asunto = @id_asunto " &
                                     "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales guh ON guh.id_union = d2.id_union AND guh.f_eliminar IS NULL " &
                                     "WHERE d2.id_union IS NOT NULL " &
                                     "AND " & weldDateParsedSql.Replace("c0.", "c2.") & " IS NOT NULL " &
                                     "GROUP BY " & weldDateParsedSql.Replace("c0.", "c2.") & ", guh.tipo_union, guh.cod_especificacion, guh.diametro, guh.material, guh.`schedule`, guh.zona_trabajo " &
                                     ") ep_dia ON ep_dia.weld_date_dia = DATE(p.fecha_soldado) " &
                                     "AND ep_dia.id_tipo_union <=> gu.tipo_union " &
                                     "AND ep_dia.cod_especificacion <=> gu.cod_especificacion " &
                                     "AND ep_dia.diametro <=> gu.diametro " &
                                     "AND ep_dia.material <=> gu.material " &
                                     "AND ep_dia.schedule <=> gu.`schedule` " &
                                     "AND ep_dia.id_ubicacion <=> gu.zona_trabajo " &
                                     "LEFT JOIN gstpr_calidad_wps w_ep_hist ON w_ep_hist.f_eliminar IS NULL " &
                                     "AND ep_hist.wps_ep_hist IS NOT NULL " &
                                     "AND (" & sqlUtf("w_ep_hist.wps_portugal") & " = " & sqlUtf("ep_hist.wps_ep_hist") & " OR " & sqlUtf("w_ep_hist.procedimiento") & " = " & sqlUtf("ep_hist.wps_ep_hist") & ") " &
                                     "WHERE u.f_eliminar IS NULL " &
                                     "AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1 " &
                                     "AND (wc.weld_date_parsed IS NULL " &
                                     "OR wc.`Weld_Date` IS NULL OR TRIM(" & sqlUtf("wc.`Weld_Date`") & ") = " & sqlLit("") & " OR UPPER(TRIM(" & sqlUtf("wc.`Weld_Date`") & ")) = 'NA') " &
                                     "ORDER BY motivo_resumen, `ISO Number`, `Weld No.`;"

            ' ep_hist groups the latest file's dated EP rows by joint characteristics: type,
            ' specification, diameter, material, schedule and zone. ep_dia also groups by parsed
            ' date and joins only on the production weld day. The <=> operator lets a NULL
            ' characteristic match NULL, so joints without general characteristics still meet the
            ' all-NULL profile.
            Using cmd As New MySqlCommand(sqlMando, oDB.conexion)
                ' @id_asunto filters the main isometrics, the client control rows and the
                ' isometrics inside both EP subqueries, so suggestions only draw on joints of the
                ' same asunto.
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                ' @id_fichero_ultimo restricts wc, ep_hist and ep_dia to the latest file. A joint
                ' absent from that file gets no wc row, so the inner join drops it instead of
                ' reporting it.
                cmd.Parameters.AddWithValue("@id_fichero_ultimo", idFicheroUltimo)
                ' The timeout is in seconds, so this allows ten minutes for a query that ranks and
                ' groups whole tables.
                cmd.CommandTimeout = 600
                ' For each specification and joint type, w_pref picks the lowest id_wps among the
                ' non-deleted hash combinations. For example, ids 12, 7 and 30 concatenate as
                ' "7,12,30" and SUBSTRING_INDEX keeps 7. The hash suggestion column is filled only
                ' when no such combination exists and the EP profile's WPS matches a catalogue WPS
                ' by wps_portugal or procedimiento.
                Using ada As New MySqlDataAdapter(cmd)
                    ' Fill creates the columns from the result set, so with no matching joints the
                    ' table still has its columns and zero rows.
                    ada.Fill(datos)
                End Using
            End Using

        Finally
            oDB.ReanudarAutoCierreConexion()
            ' After this close the returned table holds detached data, and callers need no open
            ' connection to read it.
            oDB.CerrarConexion()
        End Try

        Return datos
    End Function

    ''' <summary>
    ''' Shared wrapper around the helper's variadic concatenation. Every call in the query passes
    ''' fragments already produced by sqlLit or sqlUtf.
    ''' </summary>
    Private Shared Function ConcatSqlLatin1(ParamArray partes As String()) As String
        Return importacion_datos_cliente.SqlExprConcatLatin1Partes(partes)
    End Function

    ''' <summary>
    ''' Shows the rows in a maximized modal window with totals and a per-reason summary. Returns
    ''' True only when the dialog ends with OK; closing the window returns False.
    ''' </summary>
    Private Function MostrarVistaPreviaConsultaBdProduccionSinWdump(titulo As String, datos As DataTable) As Boolean
        ' A null input becomes an empty table, so the totals read 0. Otherwise a copy is shown and
        ' exported, which leaves the caller's table and its default view untouched by the grid.
        Dim datosList As DataTable = If(datos Is Nothing, New DataTable(), datos.Copy())
        ' The summary is built from the same copy the detail grid binds, so its counts match the
        ' rows shown.
        Dim datosResumen As DataTable = ConstruirResumenMotivosConsulta5(datosList)
        ' The window and its grids are disposed when the Using ends, which is after ShowDialog
        ' returns.
        Using frm As New Form()
            frm.Text = titulo
            frm.StartPosition = FormStartPosition.CenterParent
            frm.WindowState = FormWindowState.Maximized
            Dim dgv As DataGridView = Nothing

            Dim tlp As New TableLayoutPanel()
            tlp.Dock = DockStyle.Fill
            tlp.ColumnCount = 1
            ' Three rows hold, in order, the actions and totals, the reason summary and the detail
            ' grid.
            tlp.RowCount = 3
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            ' The first row sizes itself to the totals label and the export buttons.
            tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            ' The summary grid is fixed at 150 pixels and the detail grid takes the remaining
            ' height.
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 150))
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            Dim lblTotales As New Label()
            lblTotales.Dock = DockStyle.Top
            lblTotales.AutoSize = True
            lblTotales.Padding = New Padding(8, 6, 8, 4)
            lblTotales.Font = New Font("Tahoma", 9, FontStyle.Bold)
            ' Every row counts as one joint, including rows with an empty diameter.
            Dim totalUniones As Integer = If(datosList Is Nothing, 0, datosList.Rows.Count)
            Dim totalDiametroCentesimal As Decimal = CalcularTotalPulgadasCentesimales(datosList)
            ' The format "0.##" prints at most two decimals and drops trailing zeros: 12.50 shows
            ' as "12.5", 3.456 as "3.46" and 12 as "12". The invariant culture keeps the decimal
            ' point as a dot.
            lblTotales.Text = "Total uniones: " & totalUniones.ToString(Globalization.CultureInfo.InvariantCulture) & "  |  Total pulgadas centesimales: " & totalDiametroCentesimal.ToString("0.##", Globalization.CultureInfo.InvariantCulture)

            Dim flpAcciones As New FlowLayoutPanel()
            flpAcciones.Dock = DockStyle.Top
            flpAcciones.AutoSize = True
            ' With wrapping on, the buttons move to a new line in a narrow window instead of being
            ' clipped.
            flpAcciones.WrapContents = True
            flpAcciones.Padding = New Padding(4, 4, 4, 4)
            ' The label is added first, so it sits before the export buttons added next.
            flpAcciones.Controls.Add(lblTotales)

            ' The export callback captures the same copy that the grid shows.
            AnadirBotonesExportacionPreview(flpAcciones, frm, Function() ExportarDatosPreviewMando(datosList))

            Dim dgvResumen As New DataGridView()
            dgvResumen.Name = "dgv_resumen_motivos_consulta_5"
            dgvResumen.Dock = DockStyle.Fill
            dgvResumen.ReadOnly = True
            dgvResumen.AllowUserToAddRows = False
            dgvResumen.AllowUserToDeleteRows = False
            PrepararGridPreviewMando(dgvResumen)
            dgvResumen.DataSource = datosResumen

            dgv = New DataGridView()
            dgv.Name = "dgv_preview_consulta_5_lornerel"
            dgv.Dock = DockStyle.Fill
            dgv.ReadOnly = True
            dgv.AllowUserToAddRows = False
            dgv.AllowUserToDeleteRows = False
            PrepararGridPreviewMando(dgv)
            dgv.DataSource = datosList
            ' Columns are generated when binding completes, so the grid preparation runs again at
            ' that point to reach them.
            AddHandler dgv.DataBindingComplete, Sub(senderDgv, eArgs)
                                                    ' The sender is the detail grid. It is cast back so
                                                    ' the shared preparation routine can run on it.
                                                    PrepararGridPreviewMando(CType(senderDgv, DataGridView))
                                                End Sub

            tlp.Controls.Add(flpAcciones, 0, 0)
            tlp.Controls.Add(dgvResumen, 0, 1)
            ' The cell coordinates match the row styles: column 0, rows 0 to 2.
            tlp.Controls.Add(dgv, 0, 2)
            frm.Controls.Add(tlp)
            DesvincularGridPreviewAlCerrar(frm, dgv)
            ' Passing Me makes this form the owner, so the window centres on it and blocks input
            ' to it until closed.
            Dim res = frm.ShowDialog(Me)
            Return (res = DialogResult.OK)
        End Using
    End Function

    ''' <summary>
    ''' Groups rows by motivo_resumen, counting joints and summing the diametro column, sorted by
    ''' reason with a TOTAL row last. Example: reason A with diameters 4.5 and 2 and reason B with 6
    ''' give A (2, 6.5), B (1, 6), TOTAL (3, 12.5).
    ''' </summary>
    Private Shared Function ConstruirResumenMotivosConsulta5(datos As DataTable) As DataTable
        Dim tabla As New DataTable()
        tabla.Columns.Add("Motivo", GetType(String))
        tabla.Columns.Add("Uniones", GetType(Integer))
        ' Decimal keeps sums exact for diameters such as 0.25 or 1.5, and typed columns let the
        ' grid sort counts and inches numerically.
        tabla.Columns.Add("Pulgadas", GetType(Decimal))

        ' With no rows, or no motivo_resumen column, only the column headers are returned, without
        ' a TOTAL row.
        If datos Is Nothing OrElse datos.Rows.Count = 0 OrElse Not datos.Columns.Contains("motivo_resumen") Then
            Return tabla
        End If

        ' Case-insensitive keys merge reasons that differ only in case. The spelling from the
        ' first row seen is the one shown.
        Dim agrupado As New Dictionary(Of String, (Uniones As Integer, Pulgadas As Decimal))(StringComparer.OrdinalIgnoreCase)
        For Each row As DataRow In datos.Rows
            If row Is Nothing Then Continue For
            ' The query fills motivo_resumen from the first matching CASE branch: WPS log, then
            ' client control, then no production WPS, then no hash combination, else empty EP
            ' date. A logged joint that also lacks a WPS is therefore counted only under the log
            ' reason. Trimming merges reasons that differ only by surrounding spaces.
            Dim motivo As String = If(row.IsNull("motivo_resumen"), "(sin motivo)", Convert.ToString(row("motivo_resumen"), Globalization.CultureInfo.InvariantCulture).Trim())
            ' Null and blank reasons share one "(sin motivo)" group.
            If motivo.Length = 0 Then motivo = "(sin motivo)"
            ' The query fills diametro with diametro_centesimal as text, or with an empty string
            ' when the joint has no diameter row.
            Dim diaCent As Decimal = LeerDecimalCelda(row, "diametro")
            Dim cur As (Uniones As Integer, Pulgadas As Decimal)
            ' Value tuples are replaced whole: the stored pair is read, incremented and written
            ' back under the same key.
            If agrupado.TryGetValue(motivo, cur) Then
                agrupado(motivo) = (cur.Uniones + 1, cur.Pulgadas + diaCent)
            Else
                agrupado(motivo) = (1, diaCent)
            End If
        Next

        Dim totUniones As Integer = 0
        Dim totPulgadas As Decimal = 0D
        ' The keys are copied into a list because the dictionary keeps no sort order.
        Dim motivosOrdenados = New List(Of String)(agrupado.Keys)
        ' Ordinal sorting here can order reasons differently from the SQL ORDER BY collation. The
        ' summary and the detail grid may therefore list reasons in different orders.
        motivosOrdenados.Sort(StringComparer.OrdinalIgnoreCase)
        For Each motivo In motivosOrdenados
            ' Pairing each sorted key with its stored tuple gives the count and inches for this
            ' row.
            Dim par = New KeyValuePair(Of String, (Uniones As Integer, Pulgadas As Decimal))(motivo, agrupado(motivo))
            Dim nr As DataRow = tabla.NewRow()
            nr("Motivo") = par.Key
            nr("Uniones") = par.Value.Uniones
            nr("Pulgadas") = par.Value.Pulgadas
            tabla.Rows.Add(nr)
            ' The totals come from the grouped values, so TOTAL matches the rows above even after
            ' reasons differing in case were merged.
            totUniones += par.Value.Uniones
            totPulgadas += par.Value.Pulgadas
        Next

        ' TOTAL is appended after sorting so it always stays last. Its values are the sums of the
        ' rows above.
        Dim rowTotal As DataRow = tabla.NewRow()
        rowTotal("Motivo") = "TOTAL"
        rowTotal("Uniones") = totUniones
        rowTotal("Pulgadas") = totPulgadas
        tabla.Rows.Add(rowTotal)

        Return tabla
    End Function

#End Region

#End Region

End Class
