' Builds and runs MySQL-dialect queries for two welder reports and turns their results into sheet
' tables. For the repair rate, CargarPorSoldador finds the WDUMP import table and its latest file
' id, runs SqlPorSoldador, and ConstruirHoja pivots the result into per-type and per-scope sheets
' that ExportarExcel writes as one workbook. CargarDetalleVolumetrico reads the same table line by
' line through SqlDetalleVolumetrico. For ratio compliance, CargarCumplimientoRatios resolves the
' Rx end ids and runs SqlCumplimientoRatios over the backlog cache. CargarConceptosTuPctReglasRx
' supplies the programmed rules, and ConstruirHojaCumplimientoRatios merges both into concept
' columns. The SQL fragment constants, SqlLit, ToInt and ToDbl are shared by both paths.
Imports System.Text

Public Module SelriraRepairRateConsultas

    ''' <summary>
    ''' Timeout passed to Consulta_datatable for the heavy report queries; the id lookup and the
    ''' rules query pass 30 and 60 instead.
    ''' </summary>
    Private Const TimeoutExportSegundos As Integer = 600

    ''' <summary>
    ''' Informe ATT: RT_Report igual a 'ATT' o que empieza por 'ATT '.
    ''' </summary>
    Private Const SqlEsInformeRxAtt As String =
        "(UPPER(TRIM(IFNULL(c.RT_Report, ''))) = 'ATT' OR UPPER(TRIM(IFNULL(c.RT_Report, ''))) LIKE 'ATT %')"

    ''' <summary>
    ''' True when the trimmed Weld_No ends in C or R (either case) followed by digits, e.g. '12R1'
    ''' or '12c2'. Such lines count as rejections and are linked to their base weld. TRIM runs first
    ''' so trailing spaces cannot defeat the $ anchor.
    ''' </summary>
    Private Const SqlEsWeldNoRechazoEp As String =
        "(TRIM(IFNULL(c.Weld_No, '')) REGEXP '[CcRr][0-9]+$')"

    ''' <summary>
    ''' Base weld number of a line: the C/R suffix is removed, then the value is trimmed and
    ''' upper-cased, so ' 12r1' becomes '12'.
    ''' </summary>
    Private Const SqlWeldNoBase As String =
        "UPPER(TRIM(REGEXP_REPLACE(TRIM(IFNULL(c.Weld_No, '')), '[CcRr][0-9]+$', '')))"
    ''' <summary>
    ''' Repair Rate agrupado por soldador (zonas variables, sin Pen Root).
    ''' Lee de <c>DodoM_import_&lt;wdump&gt;_wdump_csv</c> y devuelve un registro por
    ''' <c>(tipo_union, ambito, welder)</c> con ACC / REJ / REJ ENSAYADOS / WELD.
    ''' </summary>
    Public Function CargarPorSoldador(funciones As Funciones, idAsunto As Integer,
                                      ByRef idFicheroWdump As Long,
                                      ByRef errMsg As String) As DataTable
        ' Out values are reset before any check, so every early return leaves idFicheroWdump at 0
        ' and errMsg empty or set.
        errMsg = ""
        idFicheroWdump = 0
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            errMsg = "Asunto o conexión no válidos."
            Return New DataTable()
        End If

        ' The suffix is pasted into a backticked table name, so the regex accepts only lowercase
        ' letters, digits and underscores; a suffix with capitals or other characters is rejected
        ' with an error.
        Dim sufijo As String = PorcentajeEndConfigUnionesConsultasUnion.ResolverSufijoWdump(funciones, idAsunto)
        If String.IsNullOrWhiteSpace(sufijo) OrElse Not System.Text.RegularExpressions.Regex.IsMatch(sufijo, "^[a-z0-9_]+$") Then
            errMsg = "No se pudo resolver la tabla WDUMP del asunto."
            Return New DataTable()
        End If

        ' Only rows whose id_fichero equals this id are read, so earlier imports stored in the
        ' same table are ignored.
        idFicheroWdump = PorcentajeEndConfigUnionesConsultasUnion.IdFicheroWdumpUltimo(funciones, idAsunto)
        If idFicheroWdump <= 0 Then
            errMsg = "No hay WDUMP importado para el asunto."
            Return New DataTable()
        End If

        Dim zonas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto)
        ' When the project has no zone codes, F and S are used. These codes decide which Weld_Cat
        ' values count as CAMPO and TALLER.
        Dim codCampo As String = If(zonas Is Nothing OrElse String.IsNullOrWhiteSpace(zonas.CodZona1), "F", zonas.CodZona1.Trim())
        Dim codTaller As String = If(zonas Is Nothing OrElse String.IsNullOrWhiteSpace(zonas.CodZona2), "S", zonas.CodZona2.Trim())

        Dim sql As String = SqlPorSoldador("DodoM_import_" & sufijo & "_wdump_csv",
                                           idFicheroWdump, codCampo, codTaller, idAsunto)

        Try
            ' A null result and an exception both end in an empty table plus errMsg, so callers
            ' must check errMsg rather than the row count to tell failure from no data.
            Dim dt As DataTable = funciones.Consulta_datatable(sql, TimeoutExportSegundos)
            If dt Is Nothing Then
                errMsg = "Sin datos o error al consultar Repair Rate (WDUMP)."
                Return New DataTable()
            End If
            Return dt
        Catch ex As Exception
            errMsg = ex.Message
            Return New DataTable()
        End Try
    End Function

    ''' <summary>
    ''' SELECT: Repair Rate por soldador leyendo desde la tabla WDUMP directa del asunto,
    ''' con zonas variables (codCampo / codTaller) y sin filtro de Pen Root.
    ''' </summary>
    Public Function SqlPorSoldador(tablaCsv As String, idFichero As Long,
                                   codCampo As String, codTaller As String,
                                   Optional idAsunto As Integer = 0) As String
        ' Invariant culture keeps the id free of group separators when it is embedded in the SQL
        ' text.
        Dim fStr As String = idFichero.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim littCodCampo As String = SqlLit(codCampo)
        Dim littCodTaller As String = SqlLit(codTaller)
        Dim idAsuntoStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)

        Dim s As New StringBuilder()
        s.AppendLine("SELECT")
        s.AppendLine("    a.tipo_union,")
        s.AppendLine("    a.ambito,")
        s.AppendLine("    a.welder,")
        ' Name fallback: nombre_completo first, then nombre plus apellidos, then ''. CONVERT ...
        ' USING latin1 fixes the character set of the result column.
        s.AppendLine("    CONVERT(COALESCE(")
        s.AppendLine("        NULLIF(TRIM(emp.nombre_completo), ''),")
        s.AppendLine("        NULLIF(TRIM(CONCAT(IFNULL(emp.nombre, ''), ' ', IFNULL(emp.apellidos, ''))), ''),")
        s.AppendLine("        '') USING latin1) AS nombre_soldador,")
        s.AppendLine("    a.acc,")
        s.AppendLine("    a.rej,")
        s.AppendLine("    a.rej_ensayados,")
        s.AppendLine("    a.total_volumetric_nde,")
        s.AppendLine("    a.weld_count,")
        ' Recomputed in ConstruirHoja from the summed counts. NULL when there are no welds avoids
        ' division by zero; e.g. 3 rejections over 40 welds gives 7.5.
        s.AppendLine("    CASE")
        s.AppendLine("        WHEN a.weld_count = 0 THEN NULL")
        s.AppendLine("        ELSE ROUND(100.0 * a.rej / a.weld_count, 2)")
        s.AppendLine("    END AS pct_rej")
        s.AppendLine("FROM (")
        s.AppendLine("    SELECT")
        s.AppendLine("        t.tipo AS tipo_union,")
        s.AppendLine("        t.ambito AS ambito,")
        s.AppendLine("        t.welder AS welder,")
        ' In MySQL a comparison yields 0 or 1, so each SUM counts matching lines. acc means tested
        ' and not rejected; rej counts every rejection line, tested or not; rej_ensayados counts
        ' lines that are both.
        s.AppendLine("        SUM(t.has_rt = 1 AND t.is_rej = 0) AS acc,")
        s.AppendLine("        SUM(t.is_rej = 1) AS rej,")
        s.AppendLine("        SUM(t.is_rej = 1 AND t.has_rt = 1) AS rej_ensayados,")
        s.AppendLine("        SUM(t.has_rt = 1) AS total_volumetric_nde,")
        s.AppendLine("        SUM(t.has_weld = 1) AS weld_count")
        s.AppendLine("    FROM (")
        s.AppendLine("        SELECT")
        ' Only BW, SW and SWB pass the WHERE clause, so in practice 'BW' here means a Weld_Type of
        ' BW.
        s.AppendLine("            CASE")
        s.AppendLine("                WHEN UPPER(TRIM(c.Weld_Type)) IN ('SW', 'SWB') THEN 'SW'")
        s.AppendLine("                ELSE 'BW'")
        s.AppendLine("            END AS tipo,")
        s.AppendLine("            CASE")
        ' Both sides are upper-cased, so zone codes match regardless of case. Lines whose Weld_Cat
        ' matches neither code become OTRO and show up only on the unfiltered sheets.
        s.AppendLine("                WHEN UPPER(TRIM(c.Weld_Cat)) = UPPER(" & littCodCampo & ") THEN 'CAMPO'")
        s.AppendLine("                WHEN UPPER(TRIM(c.Weld_Cat)) = UPPER(" & littCodTaller & ") THEN 'TALLER'")
        s.AppendLine("                ELSE 'OTRO'")
        s.AppendLine("            END AS ambito,")
        ' Welder fallback chain: base-weld welder (rejection lines only), then the line's own
        ' Welder, then the production-database welder (only when idAsunto > 0). Otherwise '(sin
        ' soldador)', so all lines without a welder form a single group.
        s.AppendLine("            IFNULL(NULLIF(TRIM(bse.welder_base), ''),")
        s.AppendLine("                   IFNULL(NULLIF(TRIM(c.Welder), ''),")
        ' The bd join is emitted only when idAsunto > 0, so bd may be referenced only in this
        ' branch; both branches close the same IFNULL nesting.
        If idAsunto > 0 Then
            s.AppendLine("                   IFNULL(NULLIF(TRIM(bd.welder_bd), ''), '(sin soldador)'))) AS welder,")
        Else
            s.AppendLine("                   '(sin soldador)')) AS welder,")
        End If
        ' A line counts as tested when RT_Report is non-empty, is not '0', 'NA' or 'N/A', and is
        ' not an ATT report. ATT lines can still count through has_weld or is_rej.
        s.AppendLine("            CASE")
        s.AppendLine("                WHEN TRIM(IFNULL(c.RT_Report, '')) <> ''")
        s.AppendLine("                 AND UPPER(TRIM(c.RT_Report)) NOT IN ('0', 'NA', 'N/A')")
        s.AppendLine("                 AND NOT " & SqlEsInformeRxAtt & " THEN 1")
        s.AppendLine("                ELSE 0")
        s.AppendLine("            END AS has_rt,")
        s.AppendLine("            CASE")
        s.AppendLine("                WHEN " & SqlEsWeldNoRechazoEp & " THEN 1")
        s.AppendLine("                ELSE 0")
        s.AppendLine("            END AS is_rej,")
        s.AppendLine("            CASE")
        ' Weld_Date uses the same emptiness and placeholder rules as RT_Report; any other text, in
        ' any format, counts as welded.
        s.AppendLine("                WHEN TRIM(IFNULL(c.Weld_Date, '')) <> ''")
        s.AppendLine("                 AND UPPER(TRIM(c.Weld_Date)) NOT IN ('0', 'NA', 'N/A') THEN 1")
        s.AppendLine("                ELSE 0")
        s.AppendLine("            END AS has_weld")
        s.AppendLine("        FROM `" & tablaCsv & "` c")

        ' Soldador de la unión base (Weld_No sin sufijo C/R) para las uniones de rechazo;
        ' tiene preferencia sobre el Welder del WDUMP y sobre el de la BD.
        s.AppendLine("        LEFT JOIN (")
        ' Groups the same file's lines by ISO and weld so the join returns at most one row per
        ' line and cannot multiply the counts. MAX picks one non-empty Welder when a weld appears
        ' on several lines.
        s.AppendLine("            SELECT UPPER(TRIM(b.ISO_Number)) AS iso,")
        s.AppendLine("                   UPPER(TRIM(b.Weld_No)) AS weld,")
        s.AppendLine("                   MAX(NULLIF(TRIM(b.Welder), '')) AS welder_base")
        s.AppendLine("            FROM `" & tablaCsv & "` b")
        s.AppendLine("            WHERE b.id_fichero = " & fStr)
        s.AppendLine("            GROUP BY 1, 2")
        s.AppendLine("        ) bse")
        ' The join applies only to rejection lines and compares their base number: a line with ISO
        ' A and Weld_No '12R1' takes the welder of line A / '12'.
        s.AppendLine("          ON " & SqlEsWeldNoRechazoEp)
        s.AppendLine("         AND bse.iso = UPPER(TRIM(c.ISO_Number))")
        s.AppendLine("         AND bse.weld = UPPER(TRIM(REGEXP_REPLACE(TRIM(IFNULL(c.Weld_No, '')), '[CcRr][0-9]+$', '')))")

        If idAsunto > 0 Then
            s.AppendLine("        LEFT JOIN (")
            ' Production welders for the project's non-deleted isometrics, unions and production
            ' records. cod_soldador_Portugal is preferred over cod_soldador, and the values are
            ' converted to latin1 to compare with the CSV text. Grouping by ISO and union keeps
            ' one row per key.
            s.AppendLine("            SELECT UPPER(TRIM(CONVERT(i2.cod_isometrico USING latin1))) AS iso,")
            s.AppendLine("                   UPPER(TRIM(CONVERT(u2.cod_union USING latin1))) AS weld,")
            s.AppendLine("                   MAX(NULLIF(TRIM(CONVERT(IFNULL(NULLIF(TRIM(e2.cod_soldador_Portugal), ''),")
            s.AppendLine("                       e2.cod_soldador) USING latin1)), '')) AS welder_bd")
            s.AppendLine("            FROM gstpr_wm_isometricos i2")
            s.AppendLine("            INNER JOIN gstpr_wm_uniones u2")
            s.AppendLine("                    ON u2.id_isometrico = i2.id_isometrico AND u2.f_eliminar IS NULL")
            s.AppendLine("            INNER JOIN gstpr_wm_datos_produccion_union p2")
            s.AppendLine("                    ON p2.id_union = u2.id_union AND p2.f_eliminar IS NULL")
            s.AppendLine("            INNER JOIN empleados e2 ON e2.cod_empleado = p2.soldador1")
            s.AppendLine("            WHERE i2.f_eliminar IS NULL AND i2.id_asunto = " & idAsuntoStr)
            s.AppendLine("            GROUP BY 1, 2")
            s.AppendLine("        ) bd")
            ' Unlike bse, bd is matched on the full Weld_No including its C/R suffix, and only for
            ' rejection lines.
            s.AppendLine("          ON " & SqlEsWeldNoRechazoEp)
            s.AppendLine("         AND bd.iso = UPPER(TRIM(c.ISO_Number))")
            s.AppendLine("         AND bd.weld = UPPER(TRIM(c.Weld_No))")
        End If

        ' Keeps BW/SW/SWB lines from the latest file that have a valid report, a weld date or a
        ' rejection suffix; lines with none of these would add nothing.
        s.AppendLine("        WHERE c.id_fichero = " & fStr)
        s.AppendLine("          AND UPPER(TRIM(c.Weld_Type)) IN ('BW', 'SW', 'SWB')")
        s.AppendLine("          AND (")
        s.AppendLine("                (TRIM(IFNULL(c.RT_Report, '')) <> ''")
        s.AppendLine("                 AND UPPER(TRIM(c.RT_Report)) NOT IN ('0', 'NA', 'N/A'))")
        s.AppendLine("             OR (TRIM(IFNULL(c.Weld_Date, '')) <> ''")
        s.AppendLine("                 AND UPPER(TRIM(c.Weld_Date)) NOT IN ('0', 'NA', 'N/A'))")
        s.AppendLine("             OR " & SqlEsWeldNoRechazoEp)
        s.AppendLine("          )")
        s.AppendLine("    ) t")
        s.AppendLine("    GROUP BY t.tipo, t.ambito, t.welder")
        ' Drops groups whose three counts are all zero, e.g. a welder whose only lines are ATT
        ' reports with no weld date and no suffix.
        s.AppendLine("    HAVING SUM(t.has_rt = 1) > 0 OR SUM(t.has_weld = 1) > 0 OR SUM(t.is_rej = 1) > 0")
        s.AppendLine(") a")
        ' Names are looked up by cod_soldador_Portugal against the resolved welder; when no
        ' employee matches, nombre_soldador falls back to ''.
        s.AppendLine("LEFT JOIN empleados emp")
        s.AppendLine("       ON emp.cod_soldador_Portugal = a.welder;")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Wraps the value in single quotes and doubles embedded quotes, so O'B becomes 'O''B'; Nothing
    ''' becomes ''.
    ''' </summary>
    Private Function SqlLit(valor As String) As String
        Return "'" & If(valor, "").Replace("'", "''") & "'"
    End Function

    ''' <summary>Detalle de rechazos volumétricos (REJ): línea a línea para exportar.</summary>
    Public Function CargarDetalleVolumetrico(funciones As Funciones, idAsunto As Integer,
                                             ByRef idFicheroWdump As Long,
                                             ByRef errMsg As String,
                                             Optional soloRej As Boolean = True) As DataTable
        ' Same validation and table resolution as CargarPorSoldador; soloRej is passed through to
        ' the SQL builder.
        errMsg = ""
        idFicheroWdump = 0
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            errMsg = "Asunto o conexion no validos."
            Return New DataTable()
        End If
        Dim sufijo As String = PorcentajeEndConfigUnionesConsultasUnion.ResolverSufijoWdump(funciones, idAsunto)
        If String.IsNullOrWhiteSpace(sufijo) OrElse Not System.Text.RegularExpressions.Regex.IsMatch(sufijo, "^[a-z0-9_]+$") Then
            errMsg = "No se pudo resolver la tabla WDUMP del asunto."
            Return New DataTable()
        End If
        idFicheroWdump = PorcentajeEndConfigUnionesConsultasUnion.IdFicheroWdumpUltimo(funciones, idAsunto)
        If idFicheroWdump <= 0 Then
            errMsg = "No hay WDUMP importado para el asunto."
            Return New DataTable()
        End If
        Dim zonas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto)
        Dim codCampo As String = If(zonas Is Nothing OrElse String.IsNullOrWhiteSpace(zonas.CodZona1), "F", zonas.CodZona1.Trim())
        Dim codTaller As String = If(zonas Is Nothing OrElse String.IsNullOrWhiteSpace(zonas.CodZona2), "S", zonas.CodZona2.Trim())
        Dim sql As String = SqlDetalleVolumetrico("DodoM_import_" & sufijo & "_wdump_csv", idFicheroWdump, codCampo, codTaller, soloRej)
        Try
            Dim dt As DataTable = funciones.Consulta_datatable(sql, TimeoutExportSegundos)
            If dt Is Nothing Then
                errMsg = "Sin datos o error al consultar detalle WDUMP."
                Return New DataTable()
            End If
            Return dt
        Catch ex As Exception
            errMsg = ex.Message
            Return New DataTable()
        End Try
    End Function

    ''' <summary>SELECT detalle volumétrico: N Weld completo para datos calculados, Weld_No original para SQL interno.</summary>
    Public Function SqlDetalleVolumetrico(tablaCsv As String, idFichero As Long,
                                          codCampo As String, codTaller As String,
                                          Optional soloRej As Boolean = True) As String
        ' Returns one row per CSV line with no grouping; only the latest file's tested BW/SW lines
        ' are included.
        Dim fStr As String = idFichero.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim litCam As String = SqlLit(codCampo)
        Dim litTal As String = SqlLit(codTaller)
        Dim s As New StringBuilder()
        s.AppendLine("SELECT")
        s.AppendLine("    IFNULL(TRIM(c.ISO_Number), '') AS iso,")
        ' For a rejection line '12R1', weld is '12' and weld_sucesor is '12R1'; other lines keep
        ' their Weld_No as weld and get an empty weld_sucesor.
        s.AppendLine("    CASE")
        s.AppendLine("        WHEN " & SqlEsWeldNoRechazoEp)
        s.AppendLine("        THEN REGEXP_REPLACE(TRIM(c.Weld_No), '[CcRr][0-9]+$', '')")
        s.AppendLine("        ELSE IFNULL(TRIM(c.Weld_No), '')")
        s.AppendLine("    END AS weld,")
        s.AppendLine("    CASE")
        s.AppendLine("        WHEN " & SqlEsWeldNoRechazoEp & " THEN IFNULL(TRIM(c.Weld_No), '')")
        s.AppendLine("        ELSE ''")
        s.AppendLine("    END AS weld_sucesor,")
        ' Uses only the line's own Welder, without the base-weld or database fallback that
        ' SqlPorSoldador applies.
        s.AppendLine("    IFNULL(NULLIF(TRIM(c.Welder), ''), '(sin soldador)') AS soldador,")
        s.AppendLine("    COALESCE(")
        s.AppendLine("        NULLIF(TRIM(emp.nombre_completo), ''),")
        s.AppendLine("        NULLIF(TRIM(CONCAT(IFNULL(emp.nombre, ''), ' ', IFNULL(emp.apellidos, ''))), ''),")
        s.AppendLine("        '') AS nombre_soldador,")
        s.AppendLine("    CASE")
        s.AppendLine("        WHEN UPPER(TRIM(c.Weld_Type)) IN ('SW', 'SWB') THEN 'SW'")
        s.AppendLine("        ELSE 'BW'")
        s.AppendLine("    END AS tipo_bw_sw,")
        s.AppendLine("    CASE")
        ' Here the field scope is labelled OBRA, whereas SqlPorSoldador labels the same match
        ' CAMPO.
        s.AppendLine("        WHEN UPPER(TRIM(c.Weld_Cat)) = UPPER(" & litCam & ") THEN 'OBRA'")
        s.AppendLine("        WHEN UPPER(TRIM(c.Weld_Cat)) = UPPER(" & litTal & ") THEN 'TALLER'")
        s.AppendLine("        ELSE 'OTRO'")
        s.AppendLine("    END AS ambito,")
        s.AppendLine("    IFNULL(TRIM(c.RT_Report), '') AS rt_report,")
        s.AppendLine("    CASE")
        ' The result comes only from the Weld_No suffix, not from the report text.
        s.AppendLine("        WHEN " & SqlEsWeldNoRechazoEp & " THEN 'REJ'")
        s.AppendLine("        ELSE 'ACC'")
        s.AppendLine("    END AS resultado,")
        s.AppendLine("    IFNULL(TRIM(c.Weld_Date), '') AS fecha_soldado,")
        s.AppendLine("    IFNULL(TRIM(c.Weld_Cat), '') AS weld_cat,")
        s.AppendLine("    IFNULL(TRIM(c.Weld_Type), '') AS weld_type")
        s.AppendLine("FROM `" & tablaCsv & "` c")
        s.AppendLine("LEFT JOIN empleados emp")
        ' NULLIF prevents lines with an empty Welder from matching employees whose code is empty.
        s.AppendLine("       ON emp.cod_soldador_Portugal = NULLIF(TRIM(c.Welder), '')")
        s.AppendLine("WHERE c.id_fichero = " & fStr)
        s.AppendLine("  AND UPPER(TRIM(c.Weld_Type)) IN ('BW', 'SW', 'SWB')")
        ' Same tested condition as has_rt in SqlPorSoldador, so ATT reports and placeholder values
        ' are excluded.
        s.AppendLine("  AND TRIM(IFNULL(c.RT_Report, '')) <> ''")
        s.AppendLine("  AND UPPER(TRIM(c.RT_Report)) NOT IN ('0', 'NA', 'N/A')")
        s.AppendLine("  AND NOT " & SqlEsInformeRxAtt)
        ' With soloRej False, the output lists accepted tested lines as well as rejections.
        If soloRej Then
            s.AppendLine("  AND " & SqlEsWeldNoRechazoEp)
        End If
        s.AppendLine(";")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Construye una DataTable en formato ejemplo SELRIRA para un tipo (BW/SW) y, opcionalmente,
    ''' un ámbito (CAMPO/TALLER). Lee del DataTable base devuelto por <see cref="CargarPorSoldador"/>.
    ''' </summary>
    Public Function ConstruirHoja(dtSrc As DataTable, tipo As String, tituloWeld As String,
                                  Optional ambitoFiltro As String = "",
                                  Optional nombreHoja As String = "") As DataTable
        ' The table name becomes the sheet name, so callers pass distinct names; without one it
        ' falls back to tipo.
        Dim nombreTabla As String = If(String.IsNullOrWhiteSpace(nombreHoja), tipo, nombreHoja)
        Dim dt As New DataTable(nombreTabla)
        dt.Columns.Add("WELDER", GetType(String))
        dt.Columns.Add("NOMBRE SOLDADOR", GetType(String))
        dt.Columns.Add("ACC", GetType(Integer))
        dt.Columns.Add("REJ", GetType(Integer))
        dt.Columns.Add("REJ ENSAYADOS", GetType(Integer))
        dt.Columns.Add("TOTAL VOLUMETRIC NDE", GetType(Integer))
        ' tituloWeld names the weld-count column, e.g. 'BW WELD'.
        dt.Columns.Add(tituloWeld, GetType(Integer))
        dt.Columns.Add("% REJ", GetType(Double))

        ' An empty source yields a table with headers only, which ExportarExcel still writes as a
        ' sheet.
        If dtSrc Is Nothing OrElse dtSrc.Rows.Count = 0 Then Return dt

        Dim tipoNorm As String = If(tipo, "").Trim().ToUpperInvariant()
        ' An empty ambitoFiltro keeps every scope, OTRO included.
        Dim ambNorm As String = If(ambitoFiltro, "").Trim().ToUpperInvariant()

        ' Keys ignore case, so 'w01' and 'W01' merge. Without a scope filter, one welder's CAMPO,
        ' TALLER and OTRO rows are summed into one line.
        Dim agg As New Dictionary(Of String, AggWelder)(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In dtSrc.Rows
            If Convert.ToString(r("tipo_union"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant() <> tipoNorm Then Continue For
            Dim amb As String = Convert.ToString(r("ambito"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
            If ambNorm.Length > 0 AndAlso amb <> ambNorm Then Continue For
            Dim welder As String = Convert.ToString(r("welder"), Globalization.CultureInfo.InvariantCulture)
            Dim nombre As String = Convert.ToString(r("nombre_soldador"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim acc As Integer = ToInt(r("acc"))
            Dim rej As Integer = ToInt(r("rej"))
            ' rej_ensayados is read only if the source has that column; otherwise it counts as 0.
            Dim rejEns As Integer = If(dtSrc.Columns.Contains("rej_ensayados"), ToInt(r("rej_ensayados")), 0)
            Dim tot As Integer = ToInt(r("total_volumetric_nde"))
            Dim weld As Integer = ToInt(r("weld_count"))

            Dim ag As AggWelder = Nothing
            ' The first non-empty name seen for a welder is kept; later names never overwrite it.
            If Not agg.TryGetValue(welder, ag) Then
                ag = New AggWelder With {.Welder = welder, .Nombre = nombre}
                agg(welder) = ag
            ElseIf ag.Nombre.Length = 0 AndAlso nombre.Length > 0 Then
                ag.Nombre = nombre
            End If
            ag.Acc += acc
            ag.Rej += rej
            ag.RejEns += rejEns
            ag.Tot += tot
            ag.Weld += weld
        Next

        ' Worst ratio first: B with 1/4 = 0.25 comes before A with 2/10 = 0.2. Welders with no
        ' welds get -1 and sort last; ties go to more welds, then to welder code.
        For Each w In agg.Values.OrderByDescending(Function(x) If(x.Weld = 0, -1R, x.Rej / x.Weld)).ThenByDescending(Function(x) x.Weld).ThenBy(Function(x) x.Welder)
            Dim pctObj As Object = DBNull.Value
            ' Floating division: 1 rejection over 3 welds gives 33.33; with no welds the cell
            ' stays DBNull.
            If w.Weld > 0 Then pctObj = Math.Round(100 * w.Rej / w.Weld, 2)
            dt.Rows.Add(w.Welder, w.Nombre, w.Acc, w.Rej, w.RejEns, w.Tot, w.Weld, pctObj)
        Next

        Return dt
    End Function

    ''' <summary>Helper acumulador (clase privada del módulo).</summary>
    Private Class AggWelder
        ''' <summary>
        ''' Running totals for one welder within one sheet; Nombre starts empty so the length check
        ''' in ConstruirHoja is safe on the first row.
        ''' </summary>
        Public Welder As String
        Public Nombre As String = ""
        Public Acc As Integer
        Public Rej As Integer
        Public RejEns As Integer
        Public Tot As Integer
        Public Weld As Integer
    End Class

    ''' <summary>Punto de entrada MNU: carga datos, construye hojas y exporta el Excel Repair Rate.</summary>
    ''' <returns>Vacío si OK; mensaje de error si falla.</returns>
    Public Function ExportarExcel(funciones As Funciones, idAsunto As Integer,
                                  authId As String, idCliente As Integer,
                                  rutaSalida As String,
                                  ByRef nBw As Integer, ByRef nSw As Integer,
                                  ByRef idFicheroWdump As Long) As String
        ' Outputs are reset so an early error never returns stale counts or ids.
        nBw = 0
        nSw = 0
        idFicheroWdump = 0
        Try
            Dim err As String = ""
            ' A load error is returned as is; an empty table without an error continues and is
            ' caught by the zero-count check below.
            Dim dtBase As DataTable = CargarPorSoldador(funciones, idAsunto, idFicheroWdump, err)
            If err.Length > 0 Then Return err

            ' Order matters: hojas(0) and hojas(3) are the unfiltered BW and SW sheets whose row
            ' counts feed nBw and nSw.
            Dim hojas As New List(Of DataTable) From {
                ConstruirHoja(dtBase, "BW", "BW WELD", "", "BW"),
                ConstruirHoja(dtBase, "BW", "BW WELD", "CAMPO", "BW campo"),
                ConstruirHoja(dtBase, "BW", "BW WELD", "TALLER", "BW taller"),
                ConstruirHoja(dtBase, "SW", "SW WELD", "", "SW"),
                ConstruirHoja(dtBase, "SW", "SW WELD", "CAMPO", "SW campo"),
                ConstruirHoja(dtBase, "SW", "SW WELD", "TALLER", "SW taller")}
            nBw = hojas(0).Rows.Count
            nSw = hojas(3).Rows.Count
            ' Fails only when both types are empty; a project with only BW or only SW still
            ' exports all six sheets.
            If nBw = 0 AndAlso nSw = 0 Then
                Return "Sin datos de Repair Rate (BW/SW) en el WDUMP del asunto."
            End If

            ' Each sheet is a fresh table with a distinct name, which the DataSet requires.
            Dim ds As New DataSet()
            For Each h In hojas
                ds.Tables.Add(h)
            Next
            ' ExportarDataSet reports failure through its Boolean result, which is turned into a
            ' message here.
            If Not ExcelOpenXmlExport.ExportarDataSet(ds, rutaSalida) Then
                Return "No se pudo generar el Excel de Repair Rate."
            End If
            Return ""
        Catch ex As Exception
            ' Any exception becomes the returned message; an empty string means success.
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Cumplimiento de Repair Ratios por soldador y especificación.
    ''' Denominador: uniones del asunto producidas (es_producida=1).
    ''' END requeridos: fn_pe_end_requeridos (TOTAL x porcentaje_end).
    ''' END realizados: flg_ensayada=1 del mismo end programado (id_end + porcentaje_end).
    ''' </summary>
    Public Function CargarCumplimientoRatios(funciones As Funciones, idAsunto As Integer,
                                             ByRef errMsg As String) As DataTable
        errMsg = ""
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            errMsg = "Asunto o conexión no válidos."
            Return New DataTable()
        End If
        Try
            ' The id list is resolved before the main query; without it there is nothing to filter
            ' on, so an error is returned.
            Dim idsEnd As String = ResolverIdsEndRxRatios(funciones)
            If idsEnd.Length = 0 Then
                errMsg = "No se encontraron id_end de Rx/RxDTT en el catálogo."
                Return New DataTable()
            End If
            Dim dt As DataTable = funciones.Consulta_datatable(SqlCumplimientoRatios(idAsunto, idsEnd), TimeoutExportSegundos)
            If dt Is Nothing Then
                errMsg = "Sin datos o error al consultar cumplimiento de ratios."
                Return New DataTable()
            End If
            Return dt
        Catch ex As Exception
            errMsg = ex.Message
            Return New DataTable()
        End Try
    End Function

    ''' <summary>IDs numericos de Rx y RxDTT para filtrar cache por end programado.</summary>
    Private Function ResolverIdsEndRxRatios(funciones As Funciones) As String
        ' GROUP_CONCAT returns one ordered comma-separated string, e.g. '3,7', or NULL when no end
        ' matches, which the next check treats as empty.
        Dim sqlEnd As String =
            "SELECT GROUP_CONCAT(e.id_end ORDER BY e.id_end SEPARATOR ',') AS ids FROM gstpr_wm_end e WHERE e.f_eliminar IS NULL " &
            "  AND UPPER(TRIM(e.cod_end)) IN ('RX', 'RXDTT')"
        Dim dt As DataTable = funciones.Consulta_datatable(sqlEnd, 30)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse dt.Rows(0).IsNull("ids") Then
            Return ""
        End If
        Dim ids As String = Convert.ToString(dt.Rows(0)("ids"), Globalization.CultureInfo.InvariantCulture).Trim()
        ' Only digits separated by commas are accepted, since the list is pasted into an IN (...)
        ' clause; anything else yields "" and the caller reports an error.
        If ids.Length = 0 OrElse Not System.Text.RegularExpressions.Regex.IsMatch(ids, "^\d+(,\d+)*$") Then
            Return ""
        End If
        Return ids
    End Function

    ''' <summary>SQL con subconsulta inline de id_end (sin Funciones).</summary>
    Public Function SqlCumplimientoRatios(idAsunto As Integer) As String
        ' Passes the subquery text as the list, producing IN (SELECT ...), so the ids are resolved
        ' inside the same statement without a Funciones connection.
        Return SqlCumplimientoRatios(idAsunto,
            "SELECT e.id_end FROM gstpr_wm_end e WHERE e.f_eliminar IS NULL " &
            "AND UPPER(TRIM(e.cod_end)) IN ('RX','RXDTT')")
    End Function

    ''' <summary>SQL con lista literal de id_end.</summary>
    Public Function SqlCumplimientoRatios(idAsunto As Integer, idsEndInList As String) As String
        Dim idAsuntoStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim endList As String = If(idsEndInList, "").Trim()
        ' An empty list becomes "0" so IN () stays valid SQL; it then matches only an id_end of 0.
        If endList.Length = 0 Then endList = "0"

        Dim s As New StringBuilder()
        s.AppendLine("SELECT")
        s.AppendLine("    g.welder,")
        s.AppendLine("    g.nombre_soldador,")
        s.AppendLine("    g.tipo_union,")
        s.AppendLine("    g.especificacion,")
        s.AppendLine("    g.cod_end,")
        s.AppendLine("    g.pct_aplicable,")
        s.AppendLine("    g.total_realizadas,")
        ' REQ figure for the group, computed by the stored function from the total and the
        ' applicable percentage.
        s.AppendLine("    `fn_pe_end_requeridos`(g.total_realizadas, g.pct_aplicable) AS requieren_end,")
        s.AppendLine("    g.ensayadas")
        s.AppendLine("FROM (")
        s.AppendLine("    SELECT")
        s.AppendLine("        IFNULL(NULLIF(TRIM(c.cod_soldador), ''), '(sin soldador)') AS welder,")
        s.AppendLine("        IFNULL(NULLIF(TRIM(c.nombre_soldador), ''), '') AS nombre_soldador,")
        ' The catalog tipo_union is preferred and the cache's own column is the fallback; both are
        ' upper-cased to form the column concept.
        s.AppendLine("        UPPER(TRIM(IFNULL(NULLIF(TRIM(tu.tipo_union), ''), IFNULL(c.tipo_union, '')))) AS tipo_union,")
        s.AppendLine("        IFNULL(NULLIF(TRIM(c.cod_especificacion), ''), '(sin esp)') AS especificacion,")
        s.AppendLine("        c.cod_end,")
        s.AppendLine("        c.porcentaje_end AS pct_aplicable,")
        ' DISTINCT id_union counts a union once even if the cache holds several rows for it;
        ' ensayadas counts unions having any row with flg_ensayada = 1.
        s.AppendLine("        COUNT(DISTINCT c.id_union) AS total_realizadas,")
        s.AppendLine("        COUNT(DISTINCT CASE WHEN c.flg_ensayada = 1 THEN c.id_union END) AS ensayadas")
        s.AppendLine("    FROM DodoM_cache_backlog_union c")
        s.AppendLine("    LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = c.id_tipo_union")
        s.AppendLine("    WHERE c.id_asunto = " & idAsuntoStr)
        s.AppendLine("      AND c.es_producida = 1")
        s.AppendLine("      AND c.id_end IN (" & endList & ")")
        s.AppendLine("      AND c.porcentaje_end > 0")
        ' The percentage is part of the grouping, so one welder, specification and end with two
        ' percentages yields two rows that map to different concept columns.
        s.AppendLine("    GROUP BY 1, 2, 3, 4, 5, 6")
        s.AppendLine(") g;")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Reglas Rx programadas (porcentaje → tipo de unión), para TOTALES entre columnas aunque
    ''' el soldador/especificación no tenga fila en la caché.
    ''' </summary>
    Public Function CargarConceptosTuPctReglasRx(funciones As Funciones, idAsunto As Integer) As DataTable
        ' Any failure yields an empty table with no message, since the rules only add columns and
        ' the sheet can be built without them.
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return New DataTable()
        Try
            Dim dt As DataTable = funciones.Consulta_datatable(SqlConceptosTuPctReglasRx(idAsunto), 60)
            If dt Is Nothing Then Return New DataTable()
            Return dt
        Catch
            Return New DataTable()
        End Try
    End Function

    Public Function SqlConceptosTuPctReglasRx(idAsunto As Integer) As String
        ' Distinct (tipo_union, percentage) pairs from the project's active Rx/RxDTT rules with a
        ' positive percentage and a non-empty union type.
        Dim idAsuntoStr As String = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Return vbCrLf &
            "SELECT DISTINCT" & vbCrLf &
            "    UPPER(TRIM(tu.tipo_union)) AS tipo_union," & vbCrLf &
            "    r.porcentaje AS pct_aplicable" & vbCrLf &
            "FROM dodom_especificacion_porcentaje_end r" & vbCrLf &
            "INNER JOIN gstpr_wm_end en" & vbCrLf &
            "        ON en.id_end = r.id_end AND en.f_eliminar IS NULL" & vbCrLf &
            "       AND UPPER(TRIM(en.cod_end)) IN ('RX', 'RXDTT')" & vbCrLf &
            "INNER JOIN gstpr_iso_tipo_union tu" & vbCrLf &
            "        ON tu.id_tipo_union = r.id_tipo_union" & vbCrLf &
            "       AND NULLIF(TRIM(tu.tipo_union), '') IS NOT NULL" & vbCrLf &
            "WHERE r.id_asunto = " & idAsuntoStr & vbCrLf &
            "  AND r.f_eliminar IS NULL" & vbCrLf &
            "  AND r.porcentaje > 0" & vbCrLf &
            "ORDER BY tipo_union, pct_aplicable;"
    End Function

    ''' <summary>Hoja única: soldador + espec + tipo_union + pct; columnas TOTAL|, REQ|, END|, RESTAN| y CUMPL| por concepto.</summary>
    Public Function ConstruirHojaCumplimientoRatios(dtSrc As DataTable,
                                                    Optional dtConceptosReglas As DataTable = Nothing) As DataTable
        Dim dt As New DataTable("Cumplimiento ratios")
        dt.Columns.Add("WELDER", GetType(String))
        dt.Columns.Add("NOMBRE SOLDADOR", GetType(String))
        dt.Columns.Add("ESPECIFICACION", GetType(String))
        dt.Columns.Add("END", GetType(String))

        ' Five metric columns per concept: CUMPL is Double and the rest are Integer.
        Dim sufijosMetrica() As String = {"TOTAL", "REQ", "END", "RESTAN", "CUMPL"}
        Dim conceptos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim filaIdx As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)

        ' Conceptos en orden: primero reglas Rx programadas (aunque aún no haya realizados).
        Dim conceptosOrden As New List(Of Tuple(Of String, Double, String))()
        ' conceptos.Add returns False for a repeat, so each concept is listed once whether it
        ' comes from the rules, the data or both. Entries with no type or a non-positive
        ' percentage are skipped.
        If dtConceptosReglas IsNot Nothing Then
            For Each r As DataRow In dtConceptosReglas.Rows
                Dim tu As String = Convert.ToString(r("tipo_union"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                Dim pct As Double = ToDbl(r("pct_aplicable"))
                If tu.Length = 0 OrElse pct <= 0 Then Continue For
                Dim conc As String = FormatoConceptoTuPct(tu, pct)
                If conceptos.Add(conc) Then conceptosOrden.Add(Tuple.Create(tu, pct, conc))
            Next
        End If
        If dtSrc IsNot Nothing Then
            For Each r As DataRow In dtSrc.Rows
                Dim tu As String = Convert.ToString(r("tipo_union"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                Dim pct As Double = ToDbl(r("pct_aplicable"))
                If tu.Length = 0 OrElse pct <= 0 Then Continue For
                Dim conc As String = FormatoConceptoTuPct(tu, pct)
                If conceptos.Add(conc) Then conceptosOrden.Add(Tuple.Create(tu, pct, conc))
            Next
        End If

        ' With no concepts the table keeps only the four fixed columns and no data rows.
        If conceptosOrden.Count = 0 Then Return dt

        ' Columns are sorted by type, then numeric percentage, e.g. AW 90%, FW 85%, FW 100%,
        ' whatever order the concepts were found in.
        For Each c In conceptosOrden.OrderBy(Function(t) t.Item1).ThenBy(Function(t) t.Item2)
            For Each suf In sufijosMetrica
                Dim nomCol As String = c.Item3 & "|" & suf
                If suf = "CUMPL" Then
                    dt.Columns.Add(nomCol, GetType(Double))
                Else
                    dt.Columns.Add(nomCol, GetType(Integer))
                End If
            Next
        Next

        ' No data gives a header-only table that still carries every rule concept.
        If dtSrc Is Nothing OrElse dtSrc.Rows.Count = 0 Then
            Return dt
        End If

        For Each r As DataRow In dtSrc.Rows
            Dim welder As String = Convert.ToString(r("welder"), Globalization.CultureInfo.InvariantCulture)
            Dim nombreSold As String = Convert.ToString(r("nombre_soldador"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim espec As String = Convert.ToString(r("especificacion"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim tu As String = Convert.ToString(r("tipo_union"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
            Dim cod As String = Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture)
            Dim pct As Double = ToDbl(r("pct_aplicable"))

            ' The null character separates the parts so that, e.g., 'A'+'BC' and 'AB'+'C' stay
            ' distinct keys. Type and percentage are not in the key, so several source rows fill
            ' different concept columns of one sheet row.
            Dim clave As String = welder & vbNullChar & espec & vbNullChar & cod
            Dim row As DataRow = Nothing
            If Not filaIdx.TryGetValue(clave, row) Then
                row = dt.NewRow()
                row("WELDER") = welder
                row("NOMBRE SOLDADOR") = nombreSold
                row("ESPECIFICACION") = espec
                row("END") = cod
                dt.Rows.Add(row)
                filaIdx(clave) = row
            ElseIf Convert.ToString(row("NOMBRE SOLDADOR"), Globalization.CultureInfo.InvariantCulture).Length = 0 AndAlso nombreSold.Length > 0 Then
                row("NOMBRE SOLDADOR") = nombreSold
            End If

            Dim conc As String = FormatoConceptoTuPct(tu, pct)
            ' A row with no type or a non-positive percentage formats to a concept that has no
            ' column, so its sheet row exists but its metrics stay empty.
            If dt.Columns.Contains(conc & "|TOTAL") Then
                Dim tot As Integer = ToInt(r("total_realizadas"))
                Dim req As Integer = ToInt(r("requieren_end"))
                Dim ens As Integer = ToInt(r("ensayadas"))
                ' Clamped at zero: 5 required and 7 tested gives 0 remaining.
                Dim restan As Integer = Math.Max(req - ens, 0)
                row(conc & "|TOTAL") = tot
                row(conc & "|REQ") = req
                row(conc & "|END") = ens
                row(conc & "|RESTAN") = restan
                ' Left DBNull when nothing is required; otherwise e.g. 3 of 4 gives 75, and 7 of 5
                ' gives 140.
                If req > 0 Then row(conc & "|CUMPL") = Math.Round(100 * ens / req, 2)
            End If
        Next

        ' The sorted copy loses the view link, so its table name is set explicitly to keep the
        ' sheet name.
        Dim vw As DataView = dt.DefaultView
        vw.Sort = "WELDER ASC, ESPECIFICACION ASC, END ASC"
        Dim dtSort As DataTable = vw.ToTable()
        dtSort.TableName = "Cumplimiento ratios"
        Return dtSort
    End Function

    ''' <summary>Formato ejemplo cliente: "AW 90%", "FW 100%", "FW 85%".</summary>
    Private Function FormatoConceptoTuPct(tipoUnion As String, pct As Double) As String
        ' ("fw", 85.0) gives "FW 85%" and 12.5 gives "FW 12.5%". Values within 1e-7 of a whole
        ' number print without decimals, and other fractions are rounded to two places.
        Dim tu As String = If(tipoUnion, "").Trim().ToUpperInvariant()
        If tu.Length = 0 Then tu = "?"
        Dim pctTxt As String
        If Math.Abs(pct - Math.Truncate(pct)) < 0.0000001 Then
            pctTxt = CInt(Math.Truncate(pct)).ToString(Globalization.CultureInfo.InvariantCulture)
        Else
            pctTxt = pct.ToString("0.##", Globalization.CultureInfo.InvariantCulture)
        End If
        Return tu & " " & pctTxt & "%"
    End Function

    ''' <summary>
    ''' DBNull, Nothing and text that is not an integer, such as "3.5", all give 0, because a failed
    ''' TryParse leaves n at 0.
    ''' </summary>
    Private Function ToInt(v As Object) As Integer
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0
        Dim n As Integer
        Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n)
        Return n
    End Function

    Private Function ToDbl(v As Object) As Double
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0R
        Dim s As String = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
        If s Is Nothing Then Return 0R
        ' The comma becomes a dot so "12,5" parses as 12.5; unparsable text leaves d at 0.
        s = s.Trim().Replace(","c, "."c)
        Dim d As Double
        Double.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d)
        Return d
    End Function

End Module
