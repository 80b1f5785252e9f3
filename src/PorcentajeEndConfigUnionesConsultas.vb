' Builds MySQL statement text for a screen that configures pipe unions, and never opens a
' connection itself. FiltroConfigUniones carries the user's choices into SqlListado, which
' produces the filtered listing with a status, a product family, the chain position and the latest
' cut motive for each union. Free text passes through CodUnionDesdeTextoBuscador and SafeLike
' before it is embedded, and numbers are written with the invariant culture. The reorder, append
' and review functions return multi-statement scripts that pass values through MySQL session
' variables, so each script must run as one batch on a single connection; the swap and append
' scripts end in a SELECT that reports ok. The remaining functions list catalogs and deleted
' unions and restore a deleted union.
Option Strict On
Option Explicit On

Imports System.Globalization
Imports System.Text

''' <summary>
''' Consultas SQL puras para Config. uniones: sin EF ni conexión.
''' </summary>
Public Module PorcentajeEndConfigUnionesConsultas


    ''' <summary>
    ''' Filter read by SqlListado. An id of 0 or less means no filter by that id, and a positive id
    ''' overrides the matching text field. String defaults of "" keep the text paths from starting
    ''' with Nothing.
    ''' </summary>
    Public Class FiltroConfigUniones
        Public Property IdAsunto As Integer
        ''' <summary>
        ''' "C" or "T", in any case, keeps only unions whose work-location code contains CAMPO or
        ''' TALLER. Any other value adds no location filter.
        ''' </summary>
        Public Property CampoTaller As String = ""
        Public Property IdIsometrico As Integer
        Public Property TextoIso As String = ""
        Public Property IdUnion As Integer
        Public Property TextoUnion As String = ""
        ''' <summary>
        ''' Keeps the rows that the estado column would mark SIN_DATOS or INCOMPLETO.
        ''' </summary>
        Public Property SoloIncompletos As Boolean
        ''' <summary>
        ''' Keeps only unions that have no row in the chain-order table, which are the ones reported
        ''' with sin_orden = 1.
        ''' </summary>
        Public Property SoloSinOrden As Boolean
        ' >0: solo uniones con algún corte registrado con este motivo genérico.
        Public Property IdMotivoNuevaUnion As Integer
        ' 0 o vacío: todas las cadenas. >0: solo uniones de esa cadena lógica.
        Public Property IdCadena As Integer
        ''' <summary>
        ''' SqlListado clamps this value to the range 100..20000, so 50 becomes 100 and 50000
        ''' becomes 20000.
        ''' </summary>
        Public Property LimiteFilas As Integer = 5000
    End Class

    ''' <summary>
    ''' Listado principal: una fila por unión, con estado de datos (SIN_DATOS / INCOMPLETO / OK),
    ''' familia de producto, orden en cadena y motivo del corte más reciente.
    ''' </summary>
    Public Function SqlListado(f As FiltroConfigUniones) As String
        Dim s As New StringBuilder()
        ' The asunto id goes into a session variable that the WHERE clause reads, so the returned
        ' text is two statements and must run as one batch.
        s.AppendLine("SET @id_asunto=" & f.IdAsunto.ToString(CultureInfo.InvariantCulture) & ";")
        s.AppendLine("SELECT")
        s.AppendLine("  c.orden,")
        s.AppendLine("  c.id_cadena,")
        s.AppendLine("  cfg.sentido,")
        s.AppendLine("  IFNULL(cfg.revisada, 0) AS cadena_revisada,")
        s.AppendLine("  r.cod_unidad AS area,")
        s.AppendLine("  i.cod_isometrico,")
        s.AppendLine("  u.cod_union,")
        ' Every text column is converted to latin1 and falls back to '' when its LEFT JOIN finds
        ' no row. Result columns therefore share one charset and are never NULL.
        s.AppendLine("  IFNULL(CONVERT(tu.tipo_union USING latin1), CONVERT('' USING latin1)) AS tipo_union,")
        s.AppendLine("  IFNULL(CONVERT(ubi.cod_ubicacion USING latin1), CONVERT('' USING latin1)) AS ubicacion,")
        s.AppendLine("  IFNULL(CONVERT(CAST(dia.diametro_pulgadas AS CHAR) USING latin1), CONVERT('' USING latin1)) AS diametro,")
        s.AppendLine("  IFNULL(CONVERT(sch.schedule USING latin1), CONVERT('' USING latin1)) AS schedule,")
        s.AppendLine("  IFNULL(CONVERT(CAST(rat.rating AS CHAR) USING latin1), CONVERT('' USING latin1)) AS rating,")
        s.AppendLine("  IFNULL(CONVERT(mat.material USING latin1), CONVERT('' USING latin1)) AS material,")
        s.AppendLine("  IFNULL(CONVERT(esp.cod_especificacion USING latin1), CONVERT('' USING latin1)) AS especificacion,")
        s.AppendLine("  IFNULL(CONVERT(um.unidad_medida USING latin1), CONVERT('' USING latin1)) AS unidad_medida,")
        s.AppendLine("  IFNULL(CONVERT(CAST(d.peso AS CHAR) USING latin1), CONVERT('' USING latin1)) AS peso,")
        s.AppendLine("  IFNULL(CONVERT(d.tie_in USING latin1), CONVERT('' USING latin1)) AS tie_in,")
        s.AppendLine("  IFNULL(CONVERT(tr_spool.cod_tramo USING latin1), CONVERT('' USING latin1)) AS spool,")
        s.AppendLine("  IFNULL(CONVERT(ct.cod_circuito USING latin1), CONVERT('' USING latin1)) AS circuito,")
        s.AppendLine("  IFNULL(CONVERT(uc.union_critica USING latin1), CONVERT('' USING latin1)) AS union_critica,")
        s.AppendLine("  IFNULL(CONVERT(tc.tipo_conexion_union USING latin1), CONVERT('' USING latin1)) AS tipo_conexion,")
        s.AppendLine("  IFNULL(CONVERT(np.cod_n_pernos USING latin1), CONVERT('' USING latin1)) AS num_pernos,")
        ' The first match wins. A missing characteristics row gives SIN_DATOS. Any missing
        ' required field gives INCOMPLETO, where some fields are required only for the listed
        ' tipo_union or unidad_medida ids. For example, a null zona_trabajo alone gives INCOMPLETO
        ' whatever the type.
        s.AppendLine("  CASE")
        s.AppendLine("    WHEN d.id_datos_caracteristicas_union IS NULL THEN CONVERT('SIN_DATOS' USING latin1)")
        s.AppendLine("    WHEN ISNULL(d.zona_trabajo)")
        s.AppendLine("      OR (ISNULL(d.diametro) AND NOT IFNULL(d.tipo_union,0) IN (6) AND IFNULL(d.unidad_medida,0) IN (6))")
        ' The exempt list is appended directly after IN, so the constant must include its own
        ' parentheses. It also appears in the SoloIncompletos predicate, and the two must stay the
        ' same.
        s.AppendLine("      OR (ISNULL(d.`schedule`) AND NOT IFNULL(d.tipo_union,0) IN " & BridasParAprieteConsultas.SqlTipoUnionExentoScheduleInList & ")")
        s.AppendLine("      OR (ISNULL(d.rating) AND IFNULL(d.tipo_union,0) IN (8,9,13,14) AND IFNULL(d.unidad_medida,0) IN (6))")
        s.AppendLine("      OR ISNULL(d.material)")
        s.AppendLine("      OR (ISNULL(d.peso) AND IFNULL(d.tipo_union,0) IN (6))")
        s.AppendLine("      OR (ISNULL(d.unidad_medida) AND IFNULL(d.tipo_union,0) IN (6))")
        s.AppendLine("    THEN CONVERT('INCOMPLETO' USING latin1)")
        s.AppendLine("    ELSE CONVERT('OK' USING latin1)")
        s.AppendLine("  END AS estado,")
        ' Type ids 10, 13 and 31 give Bridada before the type flags are checked. After that, the
        ' soporte, roscada and soldada flags are tested in that order, and the first flag equal to
        ' 1 decides.
        s.AppendLine("  CASE")
        s.AppendLine("    WHEN IFNULL(d.tipo_union,0) IN (10,13,31) THEN CONVERT('Bridada' USING latin1)")
        s.AppendLine("    WHEN IFNULL(tu.cuenta_soportes,0) = 1 THEN CONVERT('Soporte' USING latin1)")
        s.AppendLine("    WHEN IFNULL(tu.cuenta_roscadas,0) = 1 THEN CONVERT('Roscada' USING latin1)")
        s.AppendLine("    WHEN IFNULL(tu.cuenta_soldadas,0) = 1 THEN CONVERT('Soldada' USING latin1)")
        s.AppendLine("    ELSE CONVERT('' USING latin1)")
        s.AppendLine("  END AS familia_prod,")
        ' Equals 1 when the union has no chain row, which is the same test SoloSinOrden applies.
        s.AppendLine("  IF(c.id_union IS NULL, 1, 0) AS sin_orden,")
        s.AppendLine("  IFNULL(CONVERT(mot.descripcion USING latin1), CONVERT('' USING latin1)) AS motivo_nueva,")
        s.AppendLine("  u.id_union,")
        s.AppendLine("  i.id_isometrico,")
        s.AppendLine("  u.id_tramo,")
        s.AppendLine("  u.id_circuito,")
        s.AppendLine("  IFNULL(u.circuito_override, 0) AS circuito_override")
        s.AppendLine("FROM gstpr_wm_uniones u")
        s.AppendLine("INNER JOIN gstpr_wm_isometricos i")
        s.AppendLine("  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL")
        s.AppendLine("LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad")
        s.AppendLine("LEFT JOIN DodoM_norravex_unidad r ON r.id_unidad = cu.id_unidad AND r.f_eliminar IS NULL")
        s.AppendLine("LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales d")
        s.AppendLine("  ON d.id_union = u.id_union AND d.f_eliminar IS NULL")
        s.AppendLine("LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = d.tipo_union")
        s.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = d.diametro")
        s.AppendLine("LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = d.`schedule` AND sch.f_eliminar IS NULL")
        s.AppendLine("LEFT JOIN gstpr_iso_rating rat ON rat.id_rating = d.rating")
        s.AppendLine("LEFT JOIN gstpr_iso_material mat ON mat.id_material = d.material")
        s.AppendLine("LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = d.cod_especificacion")
        s.AppendLine("LEFT JOIN gstpr_wm_unidades_medida um ON um.id_unidad_media = d.unidad_medida")
        s.AppendLine("LEFT JOIN gstpr_wm_ubicacion ubi ON ubi.id_ubicacion = d.zona_trabajo")
        s.AppendLine("LEFT JOIN gstpr_iso_union_critica uc ON uc.id_union_critica = d.union_critica")
        s.AppendLine("LEFT JOIN gstpr_iso_tipo_conexion_union tc ON tc.id_tipo_conexion_union = d.tipo_conexion")
        s.AppendLine("LEFT JOIN gstpr_wm_numero_pernos np ON np.id_n_pernos = d.num_pernos")
        s.AppendLine("LEFT JOIN gstpr_wm_tramos tr_spool ON tr_spool.id_tramo = u.id_tramo AND tr_spool.f_eliminar IS NULL")
        ' The circuit join is generated elsewhere under the aliases ct and trm_cfg. The
        ' ct.cod_circuito column selected above depends on the alias "ct".
        s.AppendLine(CircuitoSpoolAsignacion.SqlJoinCircuitosDesdeUnion(f.IdAsunto, "ct", "trm_cfg"))
        s.AppendLine("LEFT JOIN DodoM_wm_union_cadena c ON c.id_union = u.id_union")
        s.AppendLine("LEFT JOIN DodoM_wm_iso_cadena_cfg cfg")
        s.AppendLine("  ON cfg.id_isometrico = u.id_isometrico")
        ' A union with no chain row falls back to chain 1, so its isometric's sentido and revisada
        ' still appear.
        s.AppendLine(" AND cfg.id_cadena = IFNULL(c.id_cadena, 1)")
        s.AppendLine(" AND cfg.f_eliminar IS NULL")
        ' For each union, this picks the non-deleted cut row with the highest id and takes its
        ' motive. The outer join matches on that id, so exactly one cut row, or none, joins per
        ' union.
        s.AppendLine("LEFT JOIN (")
        s.AppendLine("  SELECT c1.id_union, c1.id_motivo_nueva_union")
        s.AppendLine("  FROM gstpr_wm_datos_uniones_cortadas c1")
        s.AppendLine("  INNER JOIN (")
        s.AppendLine("    SELECT id_union, MAX(id_datos_union_cortada) AS id_max")
        s.AppendLine("    FROM gstpr_wm_datos_uniones_cortadas")
        s.AppendLine("    WHERE f_eliminar IS NULL")
        s.AppendLine("    GROUP BY id_union")
        s.AppendLine("  ) cx ON cx.id_max = c1.id_datos_union_cortada")
        s.AppendLine(") corte ON corte.id_union = u.id_union")
        s.AppendLine("LEFT JOIN DodoM_motivos_genericos_nueva_union mot")
        s.AppendLine("  ON mot.id_motivo_nueva_union = corte.id_motivo_nueva_union AND mot.f_eliminar IS NULL")
        s.AppendLine("WHERE i.id_asunto = @id_asunto")
        s.AppendLine("  AND u.f_eliminar IS NULL")
        s.AppendLine("  AND u.f_anular IS NULL")
        ' The EXISTS tests d.zona_trabajo, so a union with no characteristics row never passes the
        ' CAMPO or TALLER filter. The location code is trimmed and upper-cased before the LIKE.
        If String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) Then
            s.AppendLine("  AND EXISTS (")
            s.AppendLine("    SELECT 1 FROM gstpr_wm_ubicacion ub2")
            s.AppendLine("    WHERE ub2.id_ubicacion = d.zona_trabajo")
            s.AppendLine("      AND UPPER(TRIM(IFNULL(ub2.cod_ubicacion,''))) LIKE '%CAMPO%')")
        ElseIf String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then
            s.AppendLine("  AND EXISTS (")
            s.AppendLine("    SELECT 1 FROM gstpr_wm_ubicacion ub2")
            s.AppendLine("    WHERE ub2.id_ubicacion = d.zona_trabajo")
            s.AppendLine("      AND UPPER(TRIM(IFNULL(ub2.cod_ubicacion,''))) LIKE '%TALLER%')")
        End If
        ' A positive id wins over the text. Otherwise the isometric code must contain the
        ' sanitized text anywhere, and empty text adds no condition.
        If f.IdIsometrico > 0 Then
            s.AppendLine("  AND i.id_isometrico = " & f.IdIsometrico.ToString(CultureInfo.InvariantCulture))
        Else
            Dim txtIso = SafeLike(f.TextoIso)
            If txtIso.Length > 0 Then
                s.AppendLine("  AND CONVERT(i.cod_isometrico USING latin1) LIKE CONVERT('%" & txtIso & "%' USING latin1)")
            End If
        End If
        If f.IdUnion > 0 Then
            s.AppendLine("  AND u.id_union = " & f.IdUnion.ToString(CultureInfo.InvariantCulture))
        Else
            ' The buscador's "(ISO) UNION" prefix is stripped first, so only the union code is
            ' matched.
            Dim txtUni = SafeLike(CodUnionDesdeTextoBuscador(f.TextoUnion))
            If txtUni.Length > 0 Then
                s.AppendLine("  AND CONVERT(u.cod_union USING latin1) LIKE CONVERT('%" & txtUni & "%' USING latin1)")
            End If
        End If
        ' With IFNULL(...,0), a union without a chain row can never match a positive chain id.
        If f.IdCadena > 0 Then
            s.AppendLine("  AND IFNULL(c.id_cadena, 0) = " & f.IdCadena.ToString(CultureInfo.InvariantCulture))
        End If
        If f.SoloSinOrden Then
            s.AppendLine("  AND c.id_union IS NULL")
        End If
        ' This matches any non-deleted cut with the motive, not only the latest cut. A union can
        ' therefore pass while its motivo_nueva column shows a different, more recent motive.
        If f.IdMotivoNuevaUnion > 0 Then
            s.AppendLine("  AND EXISTS (")
            s.AppendLine("    SELECT 1 FROM gstpr_wm_datos_uniones_cortadas cm")
            s.AppendLine("    WHERE cm.id_union = u.id_union AND cm.f_eliminar IS NULL")
            s.AppendLine("      AND IFNULL(cm.id_motivo_nueva_union, 0) = " & f.IdMotivoNuevaUnion.ToString(CultureInfo.InvariantCulture) & ")")
        End If
        ' This is the same predicate as the INCOMPLETO branch, plus the SIN_DATOS case.
        If f.SoloIncompletos Then
            s.AppendLine("  AND (")
            s.AppendLine("    d.id_datos_caracteristicas_union IS NULL")
            s.AppendLine("    OR ISNULL(d.zona_trabajo)")
            s.AppendLine("    OR (ISNULL(d.diametro) AND NOT IFNULL(d.tipo_union,0) IN (6) AND IFNULL(d.unidad_medida,0) IN (6))")
            s.AppendLine("    OR (ISNULL(d.`schedule`) AND NOT IFNULL(d.tipo_union,0) IN " & BridasParAprieteConsultas.SqlTipoUnionExentoScheduleInList & ")")
            s.AppendLine("    OR (ISNULL(d.rating) AND IFNULL(d.tipo_union,0) IN (8,9,13,14) AND IFNULL(d.unidad_medida,0) IN (6))")
            s.AppendLine("    OR ISNULL(d.material)")
            s.AppendLine("    OR (ISNULL(d.peso) AND IFNULL(d.tipo_union,0) IN (6))")
            s.AppendLine("    OR (ISNULL(d.unidad_medida) AND IFNULL(d.tipo_union,0) IN (6))")
            s.AppendLine("  )")
        End If
        ' Unions without a chain sort after the real chains (999), and unordered ones sort last
        ' within their chain (999999).
        s.AppendLine("ORDER BY i.cod_isometrico, IFNULL(c.id_cadena, 999), IFNULL(c.orden, 999999), u.cod_union")
        ' The clamp keeps LIMIT between 100 and 20000. For example, the default 5000 stays 5000
        ' and 0 becomes 100.
        Dim lim = Math.Max(100, Math.Min(f.LimiteFilas, 20000))
        s.AppendLine("LIMIT " & lim.ToString(CultureInfo.InvariantCulture))
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Intercambia el orden de dos uniones vecinas usando orden temporal=0 para
    ''' evitar colisiones con la constraint UNIQUE(id_isometrico, id_cadena, orden).
    ''' </summary>
    Public Function SqlIntercambiarOrden(idUnion As Integer, delta As Integer) As String
        ' Only the sign of delta matters: -5 becomes -1, and 0 or any positive value becomes +1.
        Dim sDelta = If(delta < 0, "-1", "1")
        Dim s As New StringBuilder()
        s.AppendLine("SET @id_u := " & idUnion.ToString(CultureInfo.InvariantCulture) & ";")
        s.AppendLine("SET @delta := " & sDelta & ";")
        ' The variables are reset because a SELECT ... INTO that finds no row leaves them
        ' unchanged, and a value from an earlier script in the same session would otherwise look
        ' like a neighbour.
        s.AppendLine("SET @id_v := NULL, @ord_v := NULL;")
        s.AppendLine("SELECT id_isometrico, id_cadena, orden INTO @iso, @cad, @ord")
        s.AppendLine("FROM DodoM_wm_union_cadena WHERE id_union = @id_u;")
        ' This looks for the neighbour at orden + delta in the same isometric and chain. At either
        ' end of the chain no row exists, @id_v stays NULL, and all three UPDATEs match nothing.
        s.AppendLine("SELECT id_union, orden INTO @id_v, @ord_v")
        s.AppendLine("FROM DodoM_wm_union_cadena")
        s.AppendLine("WHERE id_isometrico = @iso AND id_cadena = @cad AND orden = @ord + @delta")
        s.AppendLine("LIMIT 1;")
        ' The swap parks the union at 0, moves the neighbour to the union's old orden, then gives
        ' the union the neighbour's old orden. For example, with the union at 3, delta -1 and the
        ' neighbour at 2, the union goes to 0, the neighbour to 3, and the union to 2.
        s.AppendLine("UPDATE DodoM_wm_union_cadena")
        s.AppendLine("SET orden = 0, e_modif = 'config-uniones', f_modif = NOW(3)")
        s.AppendLine("WHERE id_union = @id_u AND @id_v IS NOT NULL;")
        s.AppendLine("UPDATE DodoM_wm_union_cadena")
        s.AppendLine("SET orden = @ord, e_modif = 'config-uniones', f_modif = NOW(3)")
        s.AppendLine("WHERE id_union = @id_v AND @id_v IS NOT NULL;")
        s.AppendLine("UPDATE DodoM_wm_union_cadena")
        s.AppendLine("SET orden = @ord_v, e_modif = 'config-uniones', f_modif = NOW(3)")
        s.AppendLine("WHERE id_union = @id_u AND @id_v IS NOT NULL;")
        ' Returns 0 when no neighbour existed and nothing changed, and 1 when the swap ran.
        s.AppendLine("SELECT IF(@id_v IS NULL, 0, 1) AS ok;")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Mueve la unión al final de la cadena 1 del isométrico.
    ''' Asegura la fila de cadena 1 antes del MAX para evitar colisión PK en isométricos
    ''' sin datos previos en DodoM_wm_union_cadena.
    ''' </summary>
    Public Function SqlAsignarAlFinal(idUnion As Integer, authId As String) As String
        ' A Nothing authId becomes "", and single quotes are doubled so the id can sit inside the
        ' SQL string literals used for audit columns.
        Dim sA = (If(authId, "")).Replace("'", "''")
        Dim s As New StringBuilder()
        s.AppendLine("SET @id_u := " & idUnion.ToString(CultureInfo.InvariantCulture) & ";")
        ' @iso comes only from a union that is not deleted.
        s.AppendLine("SELECT id_isometrico INTO @iso FROM gstpr_wm_uniones WHERE id_union = @id_u AND f_eliminar IS NULL;")
        ' INSERT IGNORE creates the chain-1 configuration row with its defaults only when the key
        ' does not exist yet. An existing row, including its revisada flag, is left untouched.
        s.AppendLine("INSERT IGNORE INTO DodoM_wm_iso_cadena_cfg")
        s.AppendLine("  (id_isometrico, id_cadena, sentido, etiqueta, revisada, e_crear, f_crear)")
        s.AppendLine("VALUES (@iso, 1, 'LR', 'principal', 0, '" & sA & "', NOW(3));")
        ' The new position is the current maximum plus one, or 1 for an empty chain. For orders 1,
        ' 2 and 5 the result is 6.
        s.AppendLine("SELECT IFNULL(MAX(orden), 0) + 1 INTO @nuevo")
        s.AppendLine("FROM DodoM_wm_union_cadena WHERE id_isometrico = @iso AND id_cadena = 1;")
        ' When the insert hits an existing key, that row is rewritten to chain 1 at @nuevo with
        ' modify-audit fields, which moves a union already in a chain to the end of chain 1.
        s.AppendLine("INSERT INTO DodoM_wm_union_cadena")
        s.AppendLine("  (id_union, id_isometrico, id_cadena, orden, e_crear, f_crear)")
        s.AppendLine("VALUES (@id_u, @iso, 1, @nuevo, '" & sA & "', NOW(3))")
        s.AppendLine("ON DUPLICATE KEY UPDATE")
        s.AppendLine("  id_isometrico = VALUES(id_isometrico),")
        s.AppendLine("  id_cadena = VALUES(id_cadena),")
        s.AppendLine("  orden = VALUES(orden),")
        s.AppendLine("  e_modif = '" & sA & "',")
        s.AppendLine("  f_modif = NOW(3);")
        ' The final SELECT always reports ok = 1, whatever the earlier statements did.
        s.AppendLine("SELECT 1 AS ok;")
        Return s.ToString()
    End Function

    ''' <summary>
    ''' Marca una cadena significativa del isométrico como revisada.
    ''' </summary>
    Public Function SqlMarcarCadenaRevisada(idIsometrico As Integer, idCadena As Integer, authId As String) As String
        Dim sA = (If(authId, "")).Replace("'", "''")
        Dim sIso = idIsometrico.ToString(CultureInfo.InvariantCulture)
        ' Chain ids below 1 are raised to 1, so 0 or -3 both mark chain 1.
        Dim sCad = Math.Max(1, idCadena).ToString(CultureInfo.InvariantCulture)
        ' A new row is created already reviewed, with the default sentido and label. An existing
        ' row gets revisada = 1 and new modify-audit fields, and its f_eliminar is cleared, so a
        ' soft-deleted configuration becomes active again.
        Return "INSERT INTO DodoM_wm_iso_cadena_cfg" & vbCrLf &
               "  (id_isometrico, id_cadena, sentido, etiqueta, revisada, e_crear, f_crear, e_modif, f_modif)" & vbCrLf &
               "VALUES (" & sIso & ", " & sCad & ", 'LR', 'principal', 1, '" & sA & "', NOW(3), '" & sA & "', NOW(3))" & vbCrLf &
               "ON DUPLICATE KEY UPDATE" & vbCrLf &
               "  revisada = 1," & vbCrLf &
               "  e_modif = '" & sA & "'," & vbCrLf &
               "  f_modif = NOW(3)," & vbCrLf &
               "  f_eliminar = NULL;"
    End Function

    ''' <summary>Catálogo de isométricos para el combo de restauración (sin filtros).</summary>
    Public Function SqlCatalogoIsometricos(idAsunto As Integer) As String
        ' Returns id/cod pairs for the asunto's non-deleted isometrics, ordered by code.
        Return "SELECT i.id_isometrico AS id, i.cod_isometrico AS cod" & vbCrLf &
               "FROM gstpr_wm_isometricos i" & vbCrLf &
               "WHERE i.f_eliminar IS NULL" & vbCrLf &
               "  AND i.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) & vbCrLf &
               "ORDER BY i.cod_isometrico"
    End Function

    ''' <summary>Catálogo de uniones activas del isométrico seleccionado para el combo de restauración.</summary>
    Public Function SqlCatalogoUnionesIso(idIsometrico As Integer) As String
        ' Only unions that are neither deleted nor annulled are returned, as id/cod pairs ordered
        ' by code.
        Return "SELECT u.id_union AS id, u.cod_union AS cod" & vbCrLf &
               "FROM gstpr_wm_uniones u" & vbCrLf &
               "WHERE u.f_eliminar IS NULL" & vbCrLf &
               "  AND u.f_anular IS NULL" & vbCrLf &
               "  AND u.id_isometrico = " & idIsometrico.ToString(CultureInfo.InvariantCulture) & vbCrLf &
               "ORDER BY u.cod_union"
    End Function

    ''' <summary>Uniones eliminadas (f_eliminar IS NOT NULL), con conteo de eventos en el historial.</summary>
    Public Function SqlUnionesEliminadas(idAsunto As Integer, idIsometrico As Integer) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT")
        sb.AppendLine("  u.id_union,")
        sb.AppendLine("  CONVERT(IFNULL(i.cod_isometrico,'') USING latin1) AS cod_isometrico,")
        sb.AppendLine("  CONVERT(IFNULL(u.cod_union,'') USING latin1) AS cod_union,")
        sb.AppendLine("  CONVERT(IFNULL(tu.tipo_union,'') USING latin1) AS tipo_union,")
        sb.AppendLine("  u.f_eliminar,")
        sb.AppendLine("  CONVERT(IFNULL(u.e_eliminar,'') USING latin1) AS e_eliminar,")
        ' The history count covers every history row of the union, with no filter, and is 0 when
        ' the union has no history.
        sb.AppendLine("  IFNULL(h.n_eventos, 0) AS n_hist")
        sb.AppendLine("FROM gstpr_wm_uniones u")
        sb.AppendLine("INNER JOIN gstpr_wm_isometricos i")
        ' A deleted union whose isometric is also deleted is not listed.
        sb.AppendLine("  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales d")
        sb.AppendLine("  ON d.id_union = u.id_union AND d.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = d.tipo_union")
        sb.AppendLine("LEFT JOIN (")
        sb.AppendLine("  SELECT id_union, COUNT(*) AS n_eventos")
        sb.AppendLine("  FROM DodoM_wm_union_baja_hist")
        sb.AppendLine("  GROUP BY id_union")
        sb.AppendLine(") h ON h.id_union = u.id_union")
        sb.AppendLine("WHERE i.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture))
        sb.AppendLine("  AND u.f_eliminar IS NOT NULL")
        ' An idIsometrico of 0 or less lists deleted unions across the whole asunto.
        If idIsometrico > 0 Then
            sb.AppendLine("  AND u.id_isometrico = " & idIsometrico.ToString(CultureInfo.InvariantCulture))
        End If
        ' The most recent deletions come first, and at most 500 rows are returned.
        sb.AppendLine("ORDER BY u.f_eliminar DESC, i.cod_isometrico, u.cod_union")
        sb.AppendLine("LIMIT 500")
        Return sb.ToString()
    End Function

    ''' <summary>Resetea f_eliminar y e_eliminar de la unión.</summary>
    Public Function SqlRestaurarUnion(idUnion As Integer, authId As String) As String
        ' The f_eliminar IS NOT NULL condition makes a second call, or a call on an active union,
        ' change no rows.
        Return "UPDATE gstpr_wm_uniones" & vbCrLf &
               " SET f_eliminar = NULL," & vbCrLf &
               "     e_eliminar = NULL" & vbCrLf &
               " WHERE id_union = " & idUnion.ToString(CultureInfo.InvariantCulture) & vbCrLf &
               "   AND f_eliminar IS NOT NULL"
    End Function

    ''' <summary>Obtiene el código de unión del texto del buscador (formato "(ISO) UNION" o "UNION").</summary>
    Public Function CodUnionDesdeTextoBuscador(texto As String) As String
        ' "(ISO-1) U12" gives "U12", and plain "U12" is returned trimmed. "(ISO-1)" with nothing
        ' after the parenthesis is returned whole, because there is no text to cut out.
        Dim t = (If(texto, "")).Trim()
        If t.Length = 0 Then Return ""
        If t.StartsWith("(") Then
            Dim idx = t.IndexOf(")"c)
            If idx > 0 AndAlso idx + 1 < t.Length Then
                Return t.Substring(idx + 1).Trim()
            End If
        End If
        Return t
    End Function

    ''' <summary>
    ''' Quote, percent, underscore and backslash are dropped rather than escaped, so "A_1%" becomes
    ''' "A1". Null or whitespace input gives "", which SqlListado treats as no text filter.
    ''' </summary>
    Private Function SafeLike(raw As String) As String
        If String.IsNullOrWhiteSpace(raw) Then Return ""
        Dim t = raw.Trim()
        Dim sb As New StringBuilder(t.Length)
        For Each ch In t
            If ch = "'"c OrElse ch = "%"c OrElse ch = "_"c OrElse ch = "\"c Then Continue For
            sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

End Module
