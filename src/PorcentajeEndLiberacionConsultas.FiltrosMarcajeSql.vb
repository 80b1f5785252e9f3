' Builds MySQL text fragments (derived-table joins, scalar expressions, FROM blocks and " AND ..."
' conditions) that other queries in this module splice together to report on batch-based END
' inspection percentages. Each piece refers to fixed table aliases such as bh, i, u, p, r, g, en,
' so a fragment only works when placed in a query that defines the aliases it uses. The
' batch-state joins (marked, in remittance, released) feed FiltroEstadoBatchGlobal and
' SqlResumenBatchPorAmbito. The filter builders read a FiltroMarcajeEnd, treat Nothing or blank
' fields as "no condition", and return either "" or text starting with " AND " for appending after
' an existing WHERE.
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Derived table of this asunto's batches that still have at least one unreleased required END.
    ''' A required record counts when it is not deleted, matches the batch's END, and has liberado
    ''' null or 0. DISTINCT keeps one row per batch, so the LEFT JOIN never multiplies bh rows. A
    ''' null bm.id_batch means the batch has no pending unions. The outer query must alias the batch
    ''' table as bh, and the alias bm is fixed.
    ''' </summary>
    Private Function SqlJoinBatchesMarcados(idAsunto As Integer) As String
        Dim aidLeft As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Return vbCrLf & "LEFT JOIN (" & vbCrLf &
               "  SELECT DISTINCT bu_m.id_batch" & vbCrLf &
               "  FROM DodoM_porcentaje_end_batch_union bu_m" & vbCrLf &
               "  INNER JOIN DodoM_porcentaje_end_batch bh_m" & vbCrLf &
               "    ON bh_m.id_batch = bu_m.id_batch AND bh_m.f_eliminar IS NULL AND bh_m.id_asunto = " & aidLeft & vbCrLf &
               "  INNER JOIN gstpr_wm_end_requeridos rq_m" & vbCrLf &
               "    ON rq_m.id_union = bu_m.id_union AND rq_m.id_end = bh_m.id_end" & vbCrLf &
               "   AND rq_m.f_eliminar IS NULL AND IFNULL(rq_m.liberado, 0) = 0" & vbCrLf &
               ") bm ON bm.id_batch = bh.id_batch"
    End Function

    ''' <summary>
    ''' Same as the marked-batch join, with one extra condition: the unreleased required record must
    ''' also have a non-deleted row in gstpr_wm_end_requeridos_r_i with id_end_remesa set. Because
    ''' of this, every batch found here is also found by the bm join. The alias br is fixed and
    ''' expects bh outside.
    ''' </summary>
    Private Function SqlJoinBatchesRemesa(idAsunto As Integer) As String
        Dim aidLeft As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Return vbCrLf & "LEFT JOIN (" & vbCrLf &
               "  SELECT DISTINCT bu_r.id_batch" & vbCrLf &
               "  FROM DodoM_porcentaje_end_batch_union bu_r" & vbCrLf &
               "  INNER JOIN DodoM_porcentaje_end_batch bh_r" & vbCrLf &
               "    ON bh_r.id_batch = bu_r.id_batch AND bh_r.f_eliminar IS NULL AND bh_r.id_asunto = " & aidLeft & vbCrLf &
               "  INNER JOIN gstpr_wm_end_requeridos rq_r" & vbCrLf &
               "    ON rq_r.id_union = bu_r.id_union AND rq_r.id_end = bh_r.id_end" & vbCrLf &
               "   AND rq_r.f_eliminar IS NULL AND IFNULL(rq_r.liberado, 0) = 0" & vbCrLf &
               "  INNER JOIN gstpr_wm_end_requeridos_r_i ri_r" & vbCrLf &
               "    ON ri_r.id_end_requerido = rq_r.id_end_requerido AND ri_r.f_eliminar IS NULL" & vbCrLf &
               "   AND ri_r.id_end_remesa IS NOT NULL" & vbCrLf &
               ") br ON br.id_batch = bh.id_batch"
    End Function

    ''' <summary>Filtro global por estado de batch.</summary>
    Private Function FiltroEstadoBatchGlobal(grupoEstado As String,
                                             Optional columnaEstado As String = "") As String
        ' Blank or unknown group names produce no filter at all, not a filter that matches
        ' nothing.
        If String.IsNullOrWhiteSpace(grupoEstado) Then Return ""
        Dim g As String = grupoEstado.Trim().ToLowerInvariant()
        ' Maps singular/plural or spaced variants to one code, e.g. " En Remesa " trims and
        ' lowercases to "en remesa", becomes "remesa", and yields " AND <expr> = 'remesa'".
        Select Case g
            Case "pendiente", "pendientes" : g = "pendiente"
            Case "marcado", "marcados" : g = "marcado"
            Case "remesa", "en remesa" : g = "remesa"
            Case "ensayado", "ensayados" : g = "ensayado"
            Case Else : Return ""
        End Select
        ' The default expression reads the bl, br and bm joins plus bh, so a query using it must
        ' include SqlJoinBatchesLiberados, SqlJoinBatchesRemesa and SqlJoinBatchesMarcados under
        ' those aliases.
        Dim colExpr As String = If(String.IsNullOrWhiteSpace(columnaEstado),
                                   SqlExprEstadoBatchCodigo("bl", "br", "bm", "bh"),
                                   columnaEstado)
        Return " AND " & colExpr & " = '" & g.Replace("'", "''") & "'"
    End Function

    ''' <summary>Lista de totales por cada ámbito (línea, área, circuito o isométrico).</summary>
    Private Function SqlResumenBatchPorAmbito(idAsunto As Integer, ambito As String, filtro As String) As String
        ' Returns one row per scope value and END code for the asunto's non-deleted batches. Only
        ' unions that are neither deleted nor annulled, that have a production date, and that
        ' match a rule for which fn_pe_usa_batch(r.porcentaje) = 1 are counted.
        Dim aid As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim expr As SqlAmbitoBatchExpr = SqlExprAmbitoBatch(ambito)
        ' Batches count as released through the bl join, and pending is requested minus released,
        ' floored at 0. The percentage guards against zero, so 3 released of 4 gives
        ' ROUND(300.0/4, 0) = 75, while 0 requested gives 0 and no division. filtro is appended
        ' right after the WHERE condition, so it must be "" or start with " AND ".
        Return vbCrLf &
               "SELECT" & vbCrLf &
               "  " & SqlLit(ambito) & " AS ambito," & vbCrLf &
               "  " & expr.AmbitoId & " AS ambito_id," & vbCrLf &
               "  " & expr.CodAmbito & " AS cod_ambito," & vbCrLf &
               "  en.cod_end," & vbCrLf &
               "  COUNT(DISTINCT u.id_union) AS uniones," & vbCrLf &
               "  " & SqlCountDistinctIdBatch("bh") & " AS batches_solicitados," & vbCrLf &
               "  " & SqlCountDistinctIdBatchLiberado("bh", "bl") & " AS batches_liberados," & vbCrLf &
               "  GREATEST(" & SqlCountDistinctIdBatch("bh") & " - " & SqlCountDistinctIdBatchLiberado("bh", "bl") & ", 0) AS batches_pendientes," & vbCrLf &
               "  " & SqlCountDistinctIdBatch("bh") & " AS ensayos_minimos," & vbCrLf &
               "  IF(" & SqlCountDistinctIdBatch("bh") & " > 0," & vbCrLf &
               "     ROUND(" & SqlCountDistinctIdBatchLiberado("bh", "bl") & " * 100.0 / " & SqlCountDistinctIdBatch("bh") & ", 0)," & vbCrLf &
               "     0) AS pct_cumplimiento" & vbCrLf &
               "FROM DodoM_porcentaje_end_batch bh" & vbCrLf &
               "INNER JOIN gstpr_wm_end en ON en.id_end = bh.id_end" & vbCrLf &
               "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch" & vbCrLf &
               "INNER JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & aid & vbCrLf &
               "INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
               "INNER JOIN dodom_especificacion_porcentaje_end r" & vbCrLf &
               "  ON r.f_eliminar IS NULL AND r.id_asunto = " & aid & " AND r.id_end = bh.id_end" & vbCrLf &
               " AND `fn_pe_usa_batch`(r.porcentaje) = 1" & vbCrLf &
               "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               " AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" &
               SqlCondReglaTipoUnionCoincide("r", "g") & vbCrLf &
               " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)" & vbCrLf &
               " AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" & vbCrLf &
               expr.ExtraJoin & vbCrLf &
               SqlJoinBatchesLiberados(idAsunto, "bl", "bh") & vbCrLf &
               "WHERE bh.id_asunto = " & aid & " AND bh.f_eliminar IS NULL" & filtro & vbCrLf &
               "GROUP BY " & expr.AmbitoId & ", " & expr.CodAmbito & ", en.cod_end, en.orden" & vbCrLf &
               "ORDER BY " & expr.CodAmbito & ", CAST(en.orden AS UNSIGNED), en.cod_end"
    End Function

    ''' <summary>
    ''' Null input is turned into "" and falls to the isometric case, as does any unrecognised
    ''' value. Matching ignores case and surrounding spaces, so " linea " selects LINEA. ExtraJoin
    ''' adds the tables that CodAmbito needs: gi and l for lines, ct for circuits.
    ''' </summary>
    Private Function SqlExprAmbitoBatch(ambito As String) As SqlAmbitoBatchExpr
        Select Case (If(ambito, "")).Trim().ToUpperInvariant()
            Case "LINEA"
                Return New SqlAmbitoBatchExpr With {
                    .AmbitoId = "gi.linea",
                    .CodAmbito = "IFNULL(l.linea, '—')",
                    .ExtraJoin = vbCrLf & "LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi" & vbCrLf &
                        "  ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL" & vbCrLf &
                        "LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL"
                }
            ' Area uses the contract-unit id from the isometric directly, so its code column is
            ' just that id cast to text.
            Case "AREA"
                Return New SqlAmbitoBatchExpr With {
                    .AmbitoId = "i.id_contrato_unidad",
                    .CodAmbito = "CAST(i.id_contrato_unidad AS CHAR)",
                    .ExtraJoin = ""
                }
            Case "CIRCUITO"
                Return New SqlAmbitoBatchExpr With {
                    .AmbitoId = "IFNULL(u.id_circuito, 0)",
                    .CodAmbito = "IFNULL(ct.cod_circuito, '—')",
                    .ExtraJoin = vbCrLf & "LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL"
                }
            Case Else
                Return New SqlAmbitoBatchExpr With {
                    .AmbitoId = "i.id_isometrico",
                    .CodAmbito = "i.cod_isometrico",
                    .ExtraJoin = ""
                }
        End Select
    End Function

    ''' <summary>
    ''' Mirror of the marked-batch join, keeping batches with at least one released required record
    ''' (liberado = 1). A batch with both released and unreleased unions appears in both bl and bm.
    ''' Both aliases can be changed so the join can be reused in queries that name the batch table
    ''' differently.
    ''' </summary>
    Private Function SqlJoinBatchesLiberados(idAsunto As Integer,
                                              Optional joinAlias As String = "bl",
                                              Optional batchAlias As String = "bh") As String
        Dim aidLeft As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Return vbCrLf & "LEFT JOIN (" & vbCrLf &
               "  SELECT DISTINCT bu_l.id_batch" & vbCrLf &
               "  FROM DodoM_porcentaje_end_batch_union bu_l" & vbCrLf &
               "  INNER JOIN DodoM_porcentaje_end_batch bh_l" & vbCrLf &
               "    ON bh_l.id_batch = bu_l.id_batch AND bh_l.f_eliminar IS NULL AND bh_l.id_asunto = " & aidLeft & vbCrLf &
               "  INNER JOIN gstpr_wm_end_requeridos rq_l" & vbCrLf &
               "    ON rq_l.id_union = bu_l.id_union AND rq_l.id_end = bh_l.id_end" & vbCrLf &
               "   AND rq_l.f_eliminar IS NULL AND IFNULL(rq_l.liberado, 0) = 1" & vbCrLf &
               ") " & joinAlias & " ON " & joinAlias & ".id_batch = " & batchAlias & ".id_batch"
    End Function

    ''' <summary>
    ''' Returns only the body of an EXISTS or NOT EXISTS; the caller adds the wrapper and supplies
    ''' SQL expressions for the batch and END ids. It does not check batch deletion or asunto, only
    ''' non-deleted, released required records of unions in that batch.
    ''' </summary>
    Private Function SqlSubqueryBatchLiberado(batchIdExpr As String, endIdExpr As String) As String
        Return vbCrLf &
               "SELECT 1 FROM DodoM_porcentaje_end_batch_union bu_l" & vbCrLf &
               "INNER JOIN gstpr_wm_end_requeridos rq_l" & vbCrLf &
               "  ON rq_l.id_union = bu_l.id_union AND rq_l.id_end = " & endIdExpr & vbCrLf &
               " AND rq_l.f_eliminar IS NULL AND IFNULL(rq_l.liberado, 0) = 1" & vbCrLf &
               "WHERE bu_l.id_batch = " & batchIdExpr
    End Function

    ''' <summary>
    ''' NULLIF then IFNULL turns both NULL and 0 into 0, so "no welder" is always 0 and can be
    ''' tested with &gt; 0.
    ''' </summary>
    Private Function SqlExprIdSoldador(Optional pAlias As String = "p") As String
        Return "IFNULL(NULLIF(" & pAlias & ".soldador1, 0), 0)"
    End Function

    ''' <summary>
    ''' Scalar subquery giving the employee's trimmed welder code converted to utf8mb4, or '' when
    ''' no employee row or code exists. LIMIT 1 keeps it single-valued if cod_empleado repeats.
    ''' </summary>
    Private Function SqlExprCodSoldadorEmpleado(idEmpleadoExpr As String) As String
        Return "IFNULL((SELECT TRIM(CONVERT(e.cod_soldador USING utf8mb4)) FROM empleados e WHERE e.cod_empleado = " & idEmpleadoExpr & " LIMIT 1), '')"
    End Function

    ''' <summary>
    ''' With a batch welder expression, the union's own welder code wins unless it is empty. For
    ''' example, union welder code '' and batch welder code 'S12' gives 'S12'.
    ''' </summary>
    Private Function SqlExprCodSoldadorDetalle(Optional pAlias As String = "p", Optional batchSoldadorExpr As String = "") As String
        Dim codUnion As String = SqlExprCodSoldadorEmpleado(SqlExprIdSoldador(pAlias))
        If String.IsNullOrWhiteSpace(batchSoldadorExpr) Then Return codUnion
        Dim codBatch As String = SqlExprCodSoldadorEmpleado(batchSoldadorExpr)
        Return "IFNULL(NULLIF(" & codUnion & ", ''), IFNULL(" & codBatch & ", ''))"
    End Function

    ''' <summary>
    ''' Same NULL/0 to 0 normalisation as the welder id, applied to the WPS column.
    ''' </summary>
    Private Function SqlExprIdWps(Optional pAlias As String = "p") As String
        Return "IFNULL(NULLIF(" & pAlias & ".wps, 0), 0)"
    End Function

    ''' <summary>
    ''' Window partition per END, welder and WPS. Unions with no welder (id 0) are grouped per
    ''' isometric by using the negated isometric id, which keeps them apart from positive welder
    ''' ids.
    ''' </summary>
    Private Function SqlExprParticionSugerencia() As String
        Return "PARTITION BY r.id_end, CASE WHEN " & SqlExprIdSoldador("p") &
               " > 0 THEN " & SqlExprIdSoldador("p") &
               " ELSE -i.id_isometrico END, " & SqlExprIdWps("p")
    End Function

    ''' <summary>Base común: unir uniones del ámbito con reglas PE/END y producción.</summary>
    Private Function SqlFromUnionesReglaEnd(idAsunto As Integer) As String
        ' Produces one row per union and matching rule. A rule column left NULL acts as a
        ' wildcard, so a union matching several rules appears once per rule. The tu INNER JOIN
        ' drops union types that count neither welds nor supports. The rq and ri LEFT JOINs keep
        ' unions without a required-END record (with NULLs) but add a row for each ri row. It
        ' stops before WHERE, and the aliases it defines (esp, tu, ub, dia, en) are the ones
        ' FiltrosMarcajeSql refers to.
        Return vbCrLf &
               "FROM gstpr_wm_uniones u" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) & vbCrLf &
               "INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
               "INNER JOIN dodom_especificacion_porcentaje_end r" & vbCrLf &
               "  ON r.f_eliminar IS NULL AND r.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) & vbCrLf &
               "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end" & vbCrLf &
               "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               " AND (r.id_especificacion IS NULL OR r.id_especificacion = g.cod_especificacion)" &
               SqlCondReglaTipoUnionCoincide("r", "g") & vbCrLf &
               " AND (r.id_ubicacion IS NULL OR r.id_ubicacion = g.zona_trabajo)" & vbCrLf &
               " AND (r.id_diametro IS NULL OR r.id_diametro = g.diametro)" &
               SqlCondReglaMaterialCoincide("r", "g") & vbCrLf &
               "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion" & vbCrLf &
               "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)" & vbCrLf &
               "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
               "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro" & vbCrLf &
               "LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.schedule AND sch.f_eliminar IS NULL" & vbCrLf &
               "LEFT JOIN gstpr_wm_end_requeridos rq" & vbCrLf &
               "  ON rq.id_union = u.id_union AND rq.id_end = r.id_end AND rq.f_eliminar IS NULL" & vbCrLf &
               "LEFT JOIN gstpr_wm_end_requeridos_r_i ri" & vbCrLf &
               "  ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL" & vbCrLf &
               SqlJoinTecnicoCalidad(idAsunto)
    End Function

    ''' <summary>JOIN con la asignación de técnico de calidad por área.</summary>
    Private Function SqlJoinTecnicoCalidad(idAsunto As Integer) As String
        ' Depends on alias i, so it must follow the isometric join. It checks only activo, not the
        ' f_inicio/f_fin range used by SqlExistsTecnicoCalidad, and several active rows for one
        ' area would repeat the union rows.
        Return vbCrLf &
               "LEFT JOIN DodoM_asunto_pe_zona_tecnico zt" & vbCrLf &
               "  ON zt.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) &
               " AND zt.id_contrato_unidad = i.id_contrato_unidad" &
               " AND zt.activo = 1"
    End Function

    ''' <summary>
    ''' Scalar form of the technician lookup, returning '' when no active assignment exists. LIMIT 1
    ''' without ORDER BY returns one of several active names when more than one exists.
    ''' </summary>
    Private Function SqlExprNombreTecnicoCalidad(idAsunto As Integer) As String
        Dim aid As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Return "IFNULL((" & _
               "SELECT zt_disp.nombre_tecnico " & _
               "FROM DodoM_asunto_pe_zona_tecnico zt_disp " & _
               "WHERE zt_disp.id_asunto = " & aid & " " & _
               "AND zt_disp.id_contrato_unidad = i.id_contrato_unidad " & _
               "AND zt_disp.activo = 1 " & _
               "LIMIT 1), '')"
    End Function

    ''' <summary>
    ''' Defines alias ub from g, so it must not be added to a query built on SqlFromUnionesReglaEnd,
    ''' which already defines ub.
    ''' </summary>
    Private Function SqlJoinUbicacionUnionDesdeG() As String
        Return vbCrLf & "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo"
    End Function

    Private Function SqlCondicionUnionConProduccion(Optional pAlias As String = "p") As String
        ' IS NOT NULL already excludes NULLs. The year test additionally rejects placeholder dates
        ' whose year is 0 or 1.
        Return pAlias & ".fecha_soldado IS NOT NULL AND YEAR(IFNULL(" & pAlias & ".fecha_soldado,'1900-01-01')) > 1"
    End Function

    ''' <summary>Solo uniones con fecha de soldado válida (producción).</summary>
    Public Function SqlFiltroSoloConProduccion(f As FiltroMarcajeEnd,
                                               Optional pAlias As String = "p") As String
        ' Nothing or an unset flag adds no condition.
        If f Is Nothing OrElse Not f.SoloConProduccion Then Return ""
        Return " AND " & SqlCondicionUnionConProduccion(pAlias)
    End Function

    ''' <summary>Filtra una fecha de producción concreta.</summary>
    Public Function SqlFiltroFechaProduccion(f As FiltroMarcajeEnd,
                                             Optional pAlias As String = "p") As String
        If f Is Nothing OrElse Not f.FiltrarFechaProduccion Then Return ""
        ' Invariant culture and the fixed pattern keep the literal in MySQL's date format whatever
        ' the machine locale. DATE() drops the time part, so any time on that day matches.
        Dim d As String = f.FechaProduccion.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Return " AND DATE(" & pAlias & ".fecha_soldado) = '" & d & "'"
    End Function

    ''' <summary>Completa el filtro de marcaje con los valores que falten.</summary>
    Private Function ResolverFiltroMarcaje(idAsunto As Integer,
                                           fm As FiltroMarcajeEnd,
                                           idContratoUnidad As Integer,
                                           codIsometrico As String,
                                           batchNo As String,
                                           codEnd As String) As FiltroMarcajeEnd
        ' The caller's filter object is changed in place and returned. Only empty or non-positive
        ' fields are filled, and parameter strings are trimmed before use.
        If fm IsNot Nothing Then
            If fm.IdAsunto <= 0 Then fm.IdAsunto = idAsunto
            If String.IsNullOrWhiteSpace(fm.BatchNo) AndAlso Not String.IsNullOrWhiteSpace(batchNo) Then
                fm.BatchNo = batchNo.Trim()
            End If
            If String.IsNullOrWhiteSpace(fm.CodEnd) AndAlso Not String.IsNullOrWhiteSpace(codEnd) Then
                fm.CodEnd = codEnd.Trim()
            End If
            If String.IsNullOrWhiteSpace(fm.CodIsometrico) AndAlso Not String.IsNullOrWhiteSpace(codIsometrico) Then
                fm.CodIsometrico = codIsometrico.Trim()
            End If
            If fm.IdContratoUnidad <= 0 AndAlso idContratoUnidad > 0 Then
                fm.IdContratoUnidad = idContratoUnidad
            End If
            Return fm
        End If
        ' With no filter object, a new one is built in which Nothing strings become "" and
        ' FiltroConjunto is True, so contract-unit and technician conditions would be combined
        ' with AND.
        Return New FiltroMarcajeEnd With {
            .IdAsunto = idAsunto,
            .IdContratoUnidad = idContratoUnidad,
            .CodIsometrico = If(codIsometrico, ""),
            .BatchNo = If(batchNo, ""),
            .CodEnd = If(codEnd, ""),
            .FiltroConjunto = True
        }
    End Function

    Private Function FiltrosMarcajeSqlLegacy(idContratoUnidad As Integer,
                                              codIsometrico As String,
                                              batchNo As String,
                                              codEnd As String,
                                              Optional idAsunto As Integer = 0) As String
        ' Passes the positional values straight through. FiltrosMarcajeSql ignores Nothing or
        ' blank strings and ids of 0 or less, so defaults produce no conditions.
        Return FiltrosMarcajeSql(New FiltroMarcajeEnd With {
            .IdAsunto = idAsunto,
            .IdContratoUnidad = idContratoUnidad,
            .CodIsometrico = codIsometrico,
            .BatchNo = batchNo,
            .CodEnd = codEnd,
            .FiltroConjunto = True
        })
    End Function

    ''' <summary>Técnico de calidad asignado a la pulgada de la unión (por asunto + área).</summary>
    Private Function SqlExistsTecnicoCalidad(idAsunto As Integer, nombreTecnico As String) As String
        ' An asunto id of 0 or less drops the asunto condition, so an assignment in any asunto for
        ' the same area matches.
        Dim filtroAsunto As String = If(idAsunto > 0,
                                        "zt_f.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) & " AND ",
                                        "")
        ' The assignment must be active and in force today. A NULL start or end date leaves that
        ' side open, and both bounds include today. The name is trimmed and compared for equality.
        Return "EXISTS (" & _
               "SELECT 1 FROM DodoM_asunto_pe_zona_tecnico zt_f " & _
               "WHERE " & filtroAsunto & _
               "zt_f.id_contrato_unidad = i.id_contrato_unidad " & _
               "AND zt_f.activo = 1 " & _
               "AND (zt_f.f_fin IS NULL OR zt_f.f_fin >= CURDATE()) " & _
               "AND (zt_f.f_inicio IS NULL OR zt_f.f_inicio <= CURDATE()) " & _
               "AND zt_f.nombre_tecnico = " & SqlLit((If(nombreTecnico, "")).Trim()) & ")"
    End Function

    Private Function SqlFiltroCampoTaller(f As FiltroMarcajeEnd) As String
        ' Only "C" or "T" (any case) with a positive asunto produce a filter; anything else
        ' returns "".
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return ""
        If Not String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then Return ""

        Dim zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(f.IdAsunto)
        ' "C" selects the asunto's first zone code and "T" its second. A missing or blank code
        ' disables the filter instead of matching nothing.
        Dim codZona As String = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase), zonas.CodZona1, zonas.CodZona2)
        codZona = (If(codZona, "")).Trim()
        If String.IsNullOrWhiteSpace(codZona) Then Return ""

        Dim grupoTuCond As String = ""
        Dim idGrupoTu As Integer? = ResumenProyectoConsultas.ObtenerIdGrupoTu(f.IdAsunto)

        ' The location-group restriction is added only when a positive group id is found for the
        ' asunto.
        If idGrupoTu.HasValue AndAlso idGrupoTu.Value > 0 Then
            grupoTuCond = " AND ub_ct.id_grupo_tu = " & idGrupoTu.Value.ToString(CultureInfo.InvariantCulture)
        End If

        ' Matches when the union's non-deleted characteristics point to a location whose code
        ' equals the zone, ignoring case and surrounding spaces.
        Return " AND EXISTS (" & _
               "SELECT 1 FROM gstpr_wm_datos_caracteristicas_union_generales g_ct " & _
               "INNER JOIN gstpr_wm_ubicacion ub_ct ON ub_ct.id_ubicacion = g_ct.zona_trabajo " & _
               "WHERE g_ct.id_union = u.id_union AND g_ct.f_eliminar IS NULL" & grupoTuCond & _
               " AND UPPER(TRIM(ub_ct.cod_ubicacion)) = UPPER(" & SqlLit(codZona) & "))"
    End Function

    ''' <summary>Filtros de marcaje sin cod. END.</summary>
    Private Function FiltrosMarcajeSqlSinCodEnd(f As FiltroMarcajeEnd) As String
        ' Copies the filter without CodEnd. The copy also leaves out CodEspecificacion,
        ' CodTipoUnion, CodZona, CodDiametro and CodLinea, so those conditions are not produced
        ' either.
        If f Is Nothing Then Return ""
        Return FiltrosMarcajeSql(New FiltroMarcajeEnd With {
            .IdAsunto = f.IdAsunto,
            .IdContratoUnidad = f.IdContratoUnidad,
            .NombreTecnico = f.NombreTecnico,
            .CodIsometrico = f.CodIsometrico,
            .BatchNo = f.BatchNo,
            .CodCircuito = f.CodCircuito,
            .VerCircuitos = f.VerCircuitos,
            .VerIsometricos = f.VerIsometricos,
            .CampoTaller = f.CampoTaller,
            .FiltroConjunto = f.FiltroConjunto,
            .SoloConProduccion = f.SoloConProduccion,
            .FiltrarFechaProduccion = f.FiltrarFechaProduccion,
            .FechaProduccion = f.FechaProduccion
        })
    End Function

    ''' <summary>Misma lógica de filtros de marcaje, sin batch ni cod. END.</summary>
    Private Function FiltrosMarcajeSqlSinCodEndYBatch(f As FiltroMarcajeEnd) As String
        ' Like FiltrosMarcajeSqlSinCodEnd, and additionally leaves out BatchNo, so the batch
        ' EXISTS condition is not produced either.
        If f Is Nothing Then Return ""
        Return FiltrosMarcajeSql(New FiltroMarcajeEnd With {
            .IdAsunto = f.IdAsunto,
            .IdContratoUnidad = f.IdContratoUnidad,
            .NombreTecnico = f.NombreTecnico,
            .CodIsometrico = f.CodIsometrico,
            .CodCircuito = f.CodCircuito,
            .VerCircuitos = f.VerCircuitos,
            .VerIsometricos = f.VerIsometricos,
            .CampoTaller = f.CampoTaller,
            .FiltroConjunto = f.FiltroConjunto,
            .SoloConProduccion = f.SoloConProduccion,
            .FiltrarFechaProduccion = f.FiltrarFechaProduccion,
            .FechaProduccion = f.FechaProduccion
        })
    End Function

    Private Function FiltrosMarcajeSql(f As FiltroMarcajeEnd) As String
        ' Conditions are gathered in a fixed order and concatenated, each with its own leading "
        ' AND ". A Nothing filter gives "".
        Dim condiciones As New List(Of String)
        Dim conIdCu As Boolean = (f IsNot Nothing AndAlso f.IdContratoUnidad > 0)
        Dim conTec As Boolean = (f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.NombreTecnico))
        Dim idAsuntoTec As Integer = If(f IsNot Nothing AndAlso f.IdAsunto > 0, f.IdAsunto, 0)

        ' When both area and technician are given and FiltroConjunto is False, they combine with
        ' OR. For example, id 5 and a technician name give " AND (i.id_contrato_unidad = 5 OR
        ' EXISTS(...))". Otherwise each becomes a separate AND condition.
        If conIdCu AndAlso conTec AndAlso Not f.FiltroConjunto Then
            condiciones.Add(" AND (i.id_contrato_unidad = " & f.IdContratoUnidad.ToString(CultureInfo.InvariantCulture) &
                            " OR " & SqlExistsTecnicoCalidad(idAsuntoTec, f.NombreTecnico) & ")")
        Else
            If conIdCu Then
                condiciones.Add(" AND i.id_contrato_unidad = " & f.IdContratoUnidad.ToString(CultureInfo.InvariantCulture))
            End If
            If conTec Then
                condiciones.Add(" AND " & SqlExistsTecnicoCalidad(idAsuntoTec, f.NombreTecnico))
            End If
        End If
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then
            condiciones.Add(SqlCondLikeCodIsometricoMarcaje("i.cod_isometrico", f.CodIsometrico))
        End If
        ' Requires alias en in the outer query, as SqlFromUnionesReglaEnd provides.
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            condiciones.Add(" AND en.cod_end = " & SqlLit(f.CodEnd.Trim()))
        End If
        ' Matches unions belonging to any non-deleted batch of the same asunto with that batch
        ' number. When an END code is also set, the batch itself must be for that END.
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.BatchNo) Then
            Dim condEndBatch As String = ""
            If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
                condEndBatch = " AND en_bf.cod_end = " & SqlLit(f.CodEnd.Trim())
            End If
            condiciones.Add(" AND EXISTS (" &
                "SELECT 1 FROM DodoM_porcentaje_end_batch_union bu_f " &
                "INNER JOIN DodoM_porcentaje_end_batch bh_f " &
                "ON bh_f.id_batch = bu_f.id_batch AND bh_f.f_eliminar IS NULL " &
                "INNER JOIN gstpr_wm_end en_bf ON en_bf.id_end = bh_f.id_end " &
                "WHERE bu_f.id_union = u.id_union AND bh_f.id_asunto = i.id_asunto " &
                "AND bh_f.batch_no_ep = " & SqlLit(f.BatchNo.Trim()) & condEndBatch & ")")
        End If
        ' Substring match, so "A1" matches circuit codes containing A1 anywhere.
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodCircuito) Then
            condiciones.Add(" AND EXISTS (" &
                "SELECT 1 FROM gstpr_wm_circuitos ct_f " &
                "WHERE ct_f.id_circuito = u.id_circuito AND ct_f.f_eliminar IS NULL " &
                "AND ct_f.cod_circuito LIKE " & SqlLit("%" & f.CodCircuito.Trim() & "%") & ")")
        End If

        If f IsNot Nothing AndAlso f.VerCircuitos Then
            condiciones.Add(" AND u.id_circuito IS NOT NULL")
        End If

        ' These code filters use aliases esp, tu, ub and dia, which SqlFromUnionesReglaEnd
        ' defines, and l, which only the LINEA scope join defines, so CodLinea needs a query with
        ' that join.
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodEspecificacion) Then
            condiciones.Add(" AND esp.cod_especificacion = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEspecificacion.Trim()))
        End If
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodTipoUnion) Then
            condiciones.Add(" AND tu.tipo_union = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodTipoUnion.Trim()))
        End If
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodZona) Then
            condiciones.Add(" AND ub.cod_ubicacion = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodZona.Trim()))
        End If
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodDiametro) Then
            condiciones.Add(" AND dia.diametro_pulgadas = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodDiametro.Trim()))
        End If
        If f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodLinea) Then
            condiciones.Add(" AND l.linea = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodLinea.Trim()))
        End If

        Return String.Concat(condiciones)
    End Function

    ''' <summary>
    ''' Adds an exact END-code condition on alias en to the base filter when CodEnd is set.
    ''' </summary>
    Private Function SqlFiltroMarcajeAmbitoEstado(f As FiltroMarcajeEnd, idAsunto As Integer) As String
        Dim base As String = SqlFiltroMarcajeAmbitoEstadoSinCodEnd(f, idAsunto)
        Return base & If(f IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(f.CodEnd),
                         " AND en.cod_end = " & SqlLit(f.CodEnd.Trim()), "")
    End Function

End Module
