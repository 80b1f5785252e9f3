' Builds the MySQL text for the END release percentage queries and runs it. The filter builders
' turn FiltroMarcajeEnd and FiltroInformeEndAreas fields into strings of " AND ..." conditions.
' Those strings are appended after a WHERE that relies on fixed aliases such as i, u, ct, esp, tu,
' ub, dia, l, en, rq and ri. SqlInformeEndDrilldown and SqlDetalleLiberacionEnd combine a SELECT
' list, the shared FROM from SqlFromInformeBasicoEnd, the dimension and line joins, and
' SqlFiltroInformeEnd. CargarDetalleLiberacionEnd and CargarIdentificadoresUnion hand the finished
' SQL to EjecutarConsulta, which opens and closes its own connection on every call. Filter values
' are inlined as literals through SqlLit or the latin1 helpers, and only a few values are bound as
' parameters.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Builds the scope filter for marking queries over an isometric aliased i, with no END code
    ''' condition. It returns the concatenated fragments, or "" when f is Nothing or no criterion is
    ''' set. Example: IdContratoUnidad 12 plus a technician name with FiltroConjunto False gives "
    ''' AND (i.id_contrato_unidad = 12 OR EXISTS...)". With FiltroConjunto True the two become
    ''' separate ANDed conditions.
    ''' </summary>
    Private Function SqlFiltroMarcajeAmbitoEstadoSinCodEnd(f As FiltroMarcajeEnd, idAsunto As Integer) As String
        If f Is Nothing Then Return ""
        Dim filtros As New List(Of String)()
        ' Zero or a negative unit id means no unit restriction; a blank technician name means no
        ' technician restriction.
        Dim usarCt As Boolean = f.IdContratoUnidad > 0
        Dim usarTc As Boolean = Not String.IsNullOrWhiteSpace(f.NombreTecnico)
        ' Unidad y técnico combinan en OR (unidad directa o técnico de la unión).
        If usarCt AndAlso usarTc AndAlso Not f.FiltroConjunto Then
            ' The parentheses keep the OR confined to these two alternatives, so it cannot absorb
            ' the other ANDed fragments.
            filtros.Add(" AND (i.id_contrato_unidad = " & f.IdContratoUnidad.ToString(CultureInfo.InvariantCulture) &
                " OR " & SqlExistsTecnicoCalidad(idAsunto, f.NombreTecnico) & ")")
        Else
            If usarCt Then
                filtros.Add(" AND i.id_contrato_unidad = " & f.IdContratoUnidad.ToString(CultureInfo.InvariantCulture))
            End If
            If usarTc Then
                filtros.Add(" AND " & SqlExistsTecnicoCalidad(idAsunto, f.NombreTecnico))
            End If
        End If
        ' The helper's fragment is appended exactly as returned, with no AND prefix added here.
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then
            filtros.Add(SqlCondLikeCodIsometricoMarcaje("i.cod_isometrico", f.CodIsometrico))
        End If
        ' The campo/taller condition reads f.IdAsunto, not the idAsunto argument used for the
        ' technician checks.
        Dim frCampoTaller As String = SqlFiltroCampoTallerAmbitoEstado(f)
        If Not String.IsNullOrEmpty(frCampoTaller) Then filtros.Add(frCampoTaller)
        If Not String.IsNullOrWhiteSpace(f.CodCircuito) Then
            ' Substring match on the circuit code. The isometric passes when at least one live,
            ' non-annulled union of it sits in a live circuit whose code contains the text.
            filtros.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_uniones ux INNER JOIN gstpr_wm_circuitos ct_f ON ct_f.id_circuito = ux.id_circuito AND ct_f.f_eliminar IS NULL WHERE ux.id_isometrico = i.id_isometrico AND ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0 AND ct_f.cod_circuito LIKE " & _
                SqlLit("%" & f.CodCircuito.Trim() & "%") & ")")
        End If
        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then
            ' Exact match on the line name, reached through the isometric's live general
            ' characteristics row.
            filtros.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_datos_caracteristicas_isometrico_generales gi_f INNER JOIN gstpr_iso_linea l_f ON l_f.id_linea = gi_f.linea AND l_f.f_eliminar IS NULL WHERE gi_f.id_isometrico = i.id_isometrico AND gi_f.f_eliminar IS NULL AND l_f.linea = " &
                importacion_datos_cliente.SqlLiteralLatin1(f.CodLinea.Trim()) & ")")
        End If
        ' Applies only when the flag is set and a real date is given. The invariant yyyy-MM-dd
        ' format keeps the literal independent of the user's culture, and YEAR > 1 discards
        ' placeholder weld dates before comparing calendar days.
        If f.FiltrarFechaProduccion AndAlso f.FechaProduccion > DateTime.MinValue Then
            Dim fechaKpi As String = f.FechaProduccion.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            filtros.Add(" AND EXISTS (SELECT 1 FROM gstpr_wm_uniones ux INNER JOIN gstpr_wm_datos_produccion_union p_f ON p_f.id_union = ux.id_union AND p_f.f_eliminar IS NULL WHERE ux.id_isometrico = i.id_isometrico AND ux.f_eliminar IS NULL AND IFNULL(ux.f_anular, 0) = 0 AND p_f.fecha_soldado IS NOT NULL AND YEAR(p_f.fecha_soldado) > 1 AND DATE(p_f.fecha_soldado) = '" & fechaKpi & "')")
        End If
        ' Every fragment begins with " AND" and all are conjunctive, so the order they were added
        ' does not change the result.
        Return String.Concat(filtros.ToArray())
    End Function

    ''' <summary>
    ''' Returns an EXISTS over live unions of the isometric whose work-zone code equals the asunto's
    ''' first zone code for "C" or its second for "T", case-insensitively. It returns "" when the
    ''' filter is Nothing, the asunto is not positive, CampoTaller is anything else, or the chosen
    ''' zone code is blank; the caller then applies no zone restriction.
    ''' </summary>
    Private Function SqlFiltroCampoTallerAmbitoEstado(f As FiltroMarcajeEnd) As String
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return ""
        If Not String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then
            Return ""
        End If
        Dim zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(f.IdAsunto)
        Dim codZonaFiltro As String = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase), zonas.CodZona1, zonas.CodZona2)
        ' A Nothing zone code is turned into "" before trimming, so a missing or whitespace-only
        ' zone drops the filter instead of failing.
        codZonaFiltro = If(codZonaFiltro, "").Trim()
        If String.IsNullOrWhiteSpace(codZonaFiltro) Then Return ""
        Dim condTu As String = ""
        Dim idtu As Integer? = ResumenProyectoConsultas.ObtenerIdGrupoTu(f.IdAsunto)
        ' The tu group condition is added only for a positive group id; otherwise the location may
        ' belong to any group.
        If idtu.HasValue AndAlso idtu.Value > 0 Then
            condTu = " AND ub_ct.id_grupo_tu = " & idtu.Value.ToString(CultureInfo.InvariantCulture)
        End If
        ' Both sides are upper-cased and the stored code is trimmed, so " c1 " in the table
        ' matches a configured "C1".
        Return " AND EXISTS (SELECT 1 FROM gstpr_wm_uniones u_ct" &
            " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g_ct" &
            "   ON g_ct.id_union = u_ct.id_union AND g_ct.f_eliminar IS NULL" &
            " INNER JOIN gstpr_wm_ubicacion ub_ct ON ub_ct.id_ubicacion = g_ct.zona_trabajo" &
            " WHERE u_ct.id_isometrico = i.id_isometrico" &
            " AND u_ct.f_eliminar IS NULL AND IFNULL(u_ct.f_anular, 0) = 0" & condTu &
            " AND UPPER(TRIM(ub_ct.cod_ubicacion)) = UPPER(" & SqlLit(codZonaFiltro) & "))"
    End Function

    ''' <summary>
    ''' Takes the aliases as arguments so the same unit, isometric and END filters fit queries that
    ''' alias the tables differently. Example: ("iso", "e", 5, " A1 ", "") yields " AND
    ''' iso.id_contrato_unidad = 5 AND iso.cod_isometrico LIKE '%A1%'". The isometric code matches
    ''' by substring, while the END code must match exactly.
    ''' </summary>
    Private Function FiltroAmbitoSql(aliasIso As String, aliasEnd As String, idContratoUnidad As Integer, codIsometrico As String, codEnd As String) As String
        Dim sb As New List(Of String)
        If idContratoUnidad > 0 Then sb.Add(" AND " & aliasIso & ".id_contrato_unidad = " & idContratoUnidad.ToString(CultureInfo.InvariantCulture))
        If Not String.IsNullOrWhiteSpace(codIsometrico) Then sb.Add(" AND " & aliasIso & ".cod_isometrico LIKE " & SqlLit("%" & codIsometrico.Trim() & "%"))
        If Not String.IsNullOrWhiteSpace(codEnd) Then sb.Add(" AND " & aliasEnd & ".cod_end = " & SqlLit(codEnd.Trim()))
        ' Assigning to the function name sets the return value, exactly as Return would.
        FiltroAmbitoSql = String.Concat(sb)
    End Function

    Public Function CargarIdentificadoresUnion(idUnion As Integer, idEnd As Integer) As DataTable
        ' A non-positive union id returns an empty table with no columns, without querying the
        ' database.
        If idUnion <= 0 Then Return New DataTable()
        ' Solo el end_requerido del idEnd clickado (si lo hay).
        Dim filtroRq As String = If(idEnd > 0, " AND rq.id_end = " & idEnd.ToString(CultureInfo.InvariantCulture), " AND 1 = 0")
        ' Returns at most one row. If several requirement rows survive the join, the one with the
        ' highest id_end_requerido is kept.
        Return EjecutarConsulta(
            "SELECT u.id_union, u.cod_union, u.id_isometrico, i.cod_isometrico, " &
            "u.id_tramo, u.id_circuito, " &
            "i.id_asunto, i.id_subasunto, i.id_contrato_unidad, " &
            "IFNULL(g.cod_especificacion, 0) AS id_especificacion, " &
            "IFNULL(g.tipo_union, 0) AS id_tipo_union, " &
            "IFNULL(g.zona_trabajo, 0) AS id_ubicacion, " &
            "IFNULL(g.diametro, 0) AS id_diametro, " &
            "IFNULL(g.schedule, 0) AS id_schedule, " &
            "IFNULL(NULLIF(p.wps, 0), 0) AS id_wps_produccion, " &
            SqlExprIdSoldador("p") & " AS id_soldador_produccion, " &
            "IFNULL(rq.id_end_requerido, 0) AS id_end_requerido, " &
            "IFNULL(rq.cod_item, '') AS cod_item, " &
            "IFNULL(ri.id_end_remesa, 0) AS id_end_remesa, " &
            "IFNULL(ri.id_end_informe, 0) AS id_end_informe " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_datos_produccion_union p " &
            "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_end_requeridos rq " &
            "  ON rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & filtroRq & " " &
            "LEFT JOIN gstpr_wm_end_requeridos_r_i ri " &
            "  ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "WHERE u.id_union = @u " &
            "ORDER BY rq.id_end_requerido DESC " &
            "LIMIT 1",
            Sub(cmd)
                ' Only the union id is bound as a parameter; idEnd is inlined as invariant integer
                ' text in the join.
                cmd.Parameters.AddWithValue("@u", idUnion)
            End Sub)
    End Function

    ''' <summary>Ejecuta un SELECT en una conexión propia; todas las consultas PE pasan por aquí.</summary>
    Private Function EjecutarConsulta(sql As String, configurar As Action(Of MySqlCommand), Optional timeoutSeg As Integer = 0) As DataTable
        If String.IsNullOrWhiteSpace(sql) Then Throw New ArgumentException("SQL vacío en consulta PE.", NameOf(sql))
        If configurar Is Nothing Then Throw New ArgumentNullException(NameOf(configurar))
        Dim resultado As New DataTable()
        ' Suspende el auto-cierre global y abre una conexión nueva en cada llamada.
        Dim cnx As New Conexion(Nothing)
        Try
            ' Suspending here is undone in Finally, so auto-close is resumed on every exit path,
            ' including exceptions.
            cnx.SuspenderAutoCierreConexion()
            If Not cnx.IsOpen() Then
                cnx.AbrirConexion(False)
            End If
            ' The second IsOpen check turns a silent open failure into an exception, using the
            ' last recorded failure text when there is one.
            If cnx.conexion Is Nothing Then Throw New InvalidOperationException("Conexión MySQL no inicializada.")
            If Not cnx.IsOpen() Then
                Dim err As String = (If(cnx.UltimoFalloAbrirConexion, "")).Trim()
                Throw New InvalidOperationException(If(err <> "", "No se pudo abrir la conexión MySQL: " & err, "No se pudo abrir la conexión MySQL."))
            End If
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                ' A timeoutSeg of zero or less falls back to TimeoutConsultaPeSeg.
                cmd.CommandTimeout = If(timeoutSeg > 0, timeoutSeg, TimeoutConsultaPeSeg)
                ' The callback binds parameters before Fill. Callers without parameters pass an
                ' empty lambda, because Nothing is rejected above.
                configurar.Invoke(cmd)
                Using adaptador As New MySqlDataAdapter(cmd)
                    adaptador.Fill(resultado)
                End Using
            End Using
        Catch ex As Exception
            ' Every failure, including the checks thrown inside this Try, is rethrown with the
            ' "Error en consulta PE:" prefix and the original exception as the inner exception.
            Throw New InvalidOperationException("Error en consulta PE: " & ex.Message, ex)
        Finally
            cnx.ReanudarAutoCierreConexion()
            ' The connection is closed after each call, so the returned DataTable is already fully
            ' loaded and detached from it.
            cnx.CerrarConexion()
        End Try
        Return resultado
    End Function

    ''' <summary>Ejecuta un SELECT sobre una conexión ya abierta.</summary>
    Private Function EjecutarConsultaEnConexion(cnx As Conexion, sql As String, configurar As Action(Of MySqlCommand), Optional timeoutSeg As Integer = 0) As DataTable
        ' The caller owns the connection: it is neither opened nor closed here, and exceptions
        ' propagate without rewrapping.
        If cnx Is Nothing OrElse cnx.conexion Is Nothing Then
            Throw New InvalidOperationException("Conexión MySQL no inicializada.")
        End If
        If String.IsNullOrWhiteSpace(sql) Then Throw New ArgumentException("SQL vacío en consulta PE.", NameOf(sql))
        If configurar Is Nothing Then Throw New ArgumentNullException(NameOf(configurar))
        If Not cnx.IsOpen() Then
            Throw New InvalidOperationException("Conexión MySQL cerrada durante consulta PE.")
        End If
        Dim resultado As New DataTable()
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = If(timeoutSeg > 0, timeoutSeg, TimeoutConsultaPeSeg)
            configurar.Invoke(cmd)
            Using adaptador As New MySqlDataAdapter(cmd)
                adaptador.Fill(resultado)
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>Ejecuta el sp de recálculo. Retorna mensaje de error vacío si OK.</summary>
    Public Function EjecutarRecalc(idAsunto As Integer) As String
        ' The asunto's enrichment cache is cleared before the procedure runs, even when the call
        ' later fails.
        InvalidarCacheEnriquecimientoMarcajeAsunto(idAsunto)
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("CALL sp_pe_recalc_procesar(@a)", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                ' A fixed 300-second timeout applies here, independent of TimeoutConsultaPeSeg.
                cmd.CommandTimeout = 300
                cmd.ExecuteNonQuery()
            End Using
            Return ""
        Catch ex As Exception
            ' Failures are reported as the message string rather than thrown, so callers must test
            ' for an empty result.
            Return ex.Message
        Finally
            ' Closes the connection on both the success and the error path.
            cnx.CerrarConexion()
        End Try
    End Function

    Private Function SqlLit(valor As String) As String
        ' Doubles backslashes and single quotes, then wraps the text in quotes; Nothing becomes
        ' ''. Example: O'N\x becomes 'O''N\\x'.
        Return "'" & (If(valor, "")).Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    ''' <summary>Cod. área latin1 (ru.cod_unidad, fallback id_contrato_unidad).</summary>
    Private Function SqlExprCodAreaLatin1() As String
        ' Needs the ru and i aliases from SqlJoinInformeDimensiones and SqlFromInformeBasicoEnd.
        ' When the unit has no code, the numeric contract unit id converted to latin1 text is
        ' shown instead.
        Return "COALESCE(" & importacion_datos_cliente.SqlExprTextoLatin1("ru.cod_unidad") &
               ", CONVERT(CAST(i.id_contrato_unidad AS CHAR) USING latin1))"
    End Function

    Private Function SqlIfNullLatin1(exprSql As String, Optional literal As String = "-") As String
        ' Both the expression and the fallback are latin1, so the IFNULL result keeps one
        ' character set; the default fallback is "-".
        Return "IFNULL(" & importacion_datos_cliente.SqlExprTextoLatin1(exprSql) & ", " & importacion_datos_cliente.SqlLiteralLatin1(literal) & ")"
    End Function

    Private Function SqlExprEnsayoOkDetalle() As String
        ' Per-row 1/0 form of the same OK condition that the grouped counts use.
        Return "CASE WHEN " & SqlExprUnionEndOkRqRi() & " THEN 1 ELSE 0 END"
    End Function

    Private Function SqlExprMarcadaDetalle() As String
        ' A requirement counts as marked when it is not released and has neither a remesa nor an
        ' informe. A requirement with no ri row has both ri columns NULL, so it counts as marked.
        Return "CASE WHEN IFNULL(rq.liberado, 0) = 0 AND ri.id_end_remesa IS NULL AND " &
               "ri.id_end_informe IS NULL THEN 1 ELSE 0 END"
    End Function

    Private Function SqlExprEnRemesaDetalle() As String
        ' In remesa means a remesa is linked and the requirement is still unreleased, whether or
        ' not an informe also exists.
        Return "CASE WHEN ri.id_end_remesa IS NOT NULL AND IFNULL(rq.liberado, 0) = 0 THEN 1 ELSE 0 END"
    End Function

    ''' <summary>
    ''' Builds the ungrouped detail: one row per union and requirement row that survives the shared
    ''' joins. The flags come from the per-row expressions, and the filters match those of the
    ''' drilldown, including the en-based END code filter.
    ''' </summary>
    Private Function SqlDetalleLiberacionEnd(f As FiltroInformeEndAreas) As String
        Dim sqlCampoTaller As String = SqlExprCampoTaller(f.IdAsunto, "ub")
        Dim filtros As String = SqlFiltroInformeEnd(f)
        Return vbCrLf & "SELECT" & vbCrLf &
            "  u.id_union," & vbCrLf &
            "  i.id_isometrico," & vbCrLf &
            "  i.id_contrato_unidad," & vbCrLf &
            "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
            "  u.id_circuito," & vbCrLf &
            "  " & SqlIfNullLatin1("ct.cod_circuito") & " AS cod_circuito," & vbCrLf &
            "  " & SqlIfNullLatin1("i.cod_isometrico") & " AS cod_isometrico," & vbCrLf &
            "  " & SqlIfNullLatin1("l.linea") & " AS cod_linea," & vbCrLf &
            "  en.id_end," & vbCrLf &
            "  en.cod_end," & vbCrLf &
            "  " & sqlCampoTaller & " AS campo_taller," & vbCrLf &
            "  " & SqlIfNullLatin1("esp.cod_especificacion") & " AS especificacion," & vbCrLf &
            "  " & SqlIfNullLatin1("tu.tipo_union") & " AS tipo_union," & vbCrLf &
            "  " & SqlIfNullLatin1("ub.cod_ubicacion") & " AS zona," & vbCrLf &
            "  " & SqlIfNullLatin1("dia.diametro_pulgadas") & " AS diametro," & vbCrLf &
            "  " & SqlExprEnsayoOkDetalle() & " AS ensayo_ok," & vbCrLf &
            "  " & SqlExprMarcadaDetalle() & " AS marcada," & vbCrLf &
            "  " & SqlExprEnRemesaDetalle() & " AS en_remesa" & vbCrLf &
            SqlFromInformeBasicoEnd(f.IdAsunto) & vbCrLf &
            SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
            SqlJoinInformeLinea() & vbCrLf &
            "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & filtros & vbCrLf &
            "ORDER BY cod_area, cod_circuito, cod_isometrico, cod_end, u.id_union"
    End Function

    ''' <summary>Detalle de uniones para la última fila del drill (igual filtros que Informe END por áreas).
    ''' SQL mediante EjecutarConsulta.</summary>
    Public Function CargarDetalleLiberacionEnd(f As FiltroInformeEndAreas) As DataTable
        ' A missing filter or a non-positive asunto returns an empty table without querying. The
        ' query has no parameters and runs with the no-limit timeout.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Return EjecutarConsulta(SqlDetalleLiberacionEnd(f),
            Sub(cmd)
            End Sub, TimeoutConsultaPeSinLimiteSeg)
    End Function

    ''' <summary>Etiqueta Campo/Taller desde las zonas del asunto.</summary>
    Public Function SqlExprCampoTaller(idAsunto As Integer, Optional aliasUb As String = "ub") As String
        ' Zone 1 is labelled Campo, zone 2 Taller, and any other location "-". This mirrors
        ' SqlFiltroCampoTallerAmbitoEstado, where "C" selects CodZona1 and "T" selects CodZona2.
        Dim zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto)
        ' The fallbacks "F" and "S" apply only when the zone code is Nothing.
        Dim zona2 As String = SqlLit((If(zonas.CodZona1, "F")).Trim())
        Dim zona3 As String = SqlLit((If(zonas.CodZona2, "S")).Trim())
        Dim lblCampoLit As String = importacion_datos_cliente.SqlLiteralLatin1("Campo")
        Dim lblTallerLit As String = importacion_datos_cliente.SqlLiteralLatin1("Taller")
        Dim lblOtroLit As String = importacion_datos_cliente.SqlLiteralLatin1("-")
        Dim cod As String = aliasUb & ".cod_ubicacion"
        ' The stored code is trimmed and both sides are upper-cased, so the match ignores case and
        ' surrounding spaces.
        Return "CASE WHEN UPPER(TRIM(IFNULL(" & cod & ", ''))) = UPPER(" & zona2 & ") THEN " & lblCampoLit &
               " WHEN UPPER(TRIM(IFNULL(" & cod & ", ''))) = UPPER(" & zona3 & ") THEN " & lblTallerLit &
               " ELSE " & lblOtroLit & " END"
    End Function

    ''' <summary>
    ''' COUNT DISTINCT counts a union once even when it has several requirement or ri rows, and only
    ''' unions that pass the soldered-union condition are counted.
    ''' </summary>
    Private Function SqlExprUnionesMarcadas() As String
        ' Con end requerido, sin liberar y todavía no enviada en una remesa end ni end informe.
        Return "COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & _
            " AND rq.id_end_requerido IS NOT NULL" & _
            " AND IFNULL(rq.liberado, 0) = 0" & _
            " AND ri.id_end_remesa IS NULL" & _
            " AND ri.id_end_informe IS NULL THEN u.id_union END)"
    End Function

    ''' <summary>
    ''' Like the marked count, this counts distinct soldered unions rather than joined rows.
    ''' </summary>
    Private Function SqlExprUnionesEnRemesa() As String
        ' Ya enviada en una remesa end pero aún no liberada.
        Return "COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & _
            " AND ri.id_end_remesa IS NOT NULL" & _
            " AND IFNULL(rq.liberado, 0) = 0 THEN u.id_union END)"
    End Function

    ''' <summary>
    ''' A union counts as tested when it is END OK, linked to a batch, or flagged ensayo_realizado.
    ''' The query that uses this must provide the bl and bh aliases.
    ''' </summary>
    Private Function SqlExprUnionesEnsayadas() As String
        Return "COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & _
            " AND (" & SqlExprUnionEndOk() & _
            " OR bl.id_batch IS NOT NULL" & _
            " OR IFNULL(bh.ensayo_realizado, 0) = 1) THEN u.id_union END)"
    End Function

    Private Function SqlJoinInformeDimensiones(idAsunto As Integer) As String
        ' All three joins are LEFT, so a union with no unit or circuit row still appears, with "-"
        ' or the id fallback in those columns.
        Return vbCrLf & "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad" & vbCrLf &
               "LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad" & vbCrLf &
               "LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL"
    End Function

    Private Function SqlJoinInformeLinea() As String
        ' The line is reached through the isometric's live general characteristics; a missing row
        ' leaves l.linea NULL, which is shown as "-".
        Return vbCrLf & "LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi" & vbCrLf &
               "  ON gi.id_isometrico = i.id_isometrico AND gi.f_eliminar IS NULL" & vbCrLf &
               "LEFT JOIN gstpr_iso_linea l ON l.id_linea = gi.linea AND l.f_eliminar IS NULL"
    End Function

    ''' <summary>
    ''' When codEndViaAliasEn is True, the END code goes into the legacy marking filter together
    ''' with unit, isometric and asunto. When it is False, the code is instead checked with an
    ''' EXISTS over any live requirement of the union, so rows for other ENDs of that union remain.
    ''' </summary>
    Private Function SqlFiltroInformeEnd(f As FiltroInformeEndAreas, Optional codEndViaAliasEn As Boolean = True) As String
        Dim filtros As New List(Of String)()
        Dim codEndMarcaje As String = If(codEndViaAliasEn, f.CodEnd, "")
        filtros.Add(FiltrosMarcajeSqlLegacy(f.IdContratoUnidad, f.CodIsometrico, "", codEndMarcaje, f.IdAsunto))
        If Not codEndViaAliasEn AndAlso Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            filtros.Add(SqlCondCodEndExisteEnUnion(f.CodEnd))
        End If
        If f.IdCircuito > 0 Then
            filtros.Add(" AND u.id_circuito = " & f.IdCircuito.ToString(CultureInfo.InvariantCulture))
        End If
        If Not String.IsNullOrWhiteSpace(f.CodCircuito) Then
            ' Exact circuit match, unlike the substring LIKE used in the marking filter.
            filtros.Add(" AND ct.cod_circuito = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodCircuito.Trim()))
        End If
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then
            filtros.Add(" AND " & SqlExistsTecnicoCalidad(f.IdAsunto, f.NombreTecnico))
        End If
        ' A temporary FiltroMarcajeEnd holding only the asunto and CampoTaller is enough to reuse
        ' the campo/taller filter builder.
        Dim frCampoTaller As String = SqlFiltroCampoTaller(New FiltroMarcajeEnd() With {
            .IdAsunto = f.IdAsunto, .CampoTaller = f.CampoTaller})
        If Not String.IsNullOrEmpty(frCampoTaller) Then filtros.Add(frCampoTaller)
        If Not String.IsNullOrWhiteSpace(f.CodEspecificacion) Then
            filtros.Add(" AND esp.cod_especificacion = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEspecificacion.Trim()))
        End If
        If Not String.IsNullOrWhiteSpace(f.CodTipoUnion) Then
            filtros.Add(" AND tu.tipo_union = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodTipoUnion.Trim()))
        End If
        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then
            filtros.Add(" AND l.linea = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodLinea.Trim()))
        End If
        If Not String.IsNullOrWhiteSpace(f.CodZona) Then
            filtros.Add(" AND ub.cod_ubicacion = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodZona.Trim()))
        End If
        If Not String.IsNullOrWhiteSpace(f.CodDiametro) Then
            filtros.Add(" AND dia.diametro_pulgadas = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodDiametro.Trim()))
        End If
        Return String.Concat(filtros)
    End Function

    Private Function SqlCondCodEndExisteEnUnion(codEnd As String) As String
        ' A blank code adds no condition. Otherwise the union passes if any of its live
        ' requirements has that END code, regardless of which requirement the outer row shows.
        If String.IsNullOrWhiteSpace(codEnd) Then Return ""
        Return " AND EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_ce" & _
               " INNER JOIN gstpr_wm_end en_ce ON en_ce.id_end = rq_ce.id_end" & _
               " WHERE rq_ce.id_union = u.id_union" & _
               " AND rq_ce.f_eliminar IS NULL" & _
               " AND en_ce.cod_end = " & importacion_datos_cliente.SqlLiteralLatin1(codEnd.Trim()) & ")"
    End Function

    ''' <summary>Niveles de drill del Informe END: 1 solo agrupación, 2 +circuito, 3 +isométrico + detalle.</summary>
    Friend Function ResolverNivelDrillInforme(f As FiltroInformeEndAreas) As Integer
        ' The checks run from the deepest level down. Example: a unit plus a line gives 2; adding
        ' a circuit id or code jumps straight to 3, just as an isometric code does.
        If f Is Nothing Then Return 1
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then Return 3
        If f.IdCircuito > 0 OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) Then Return 3
        ' Unidad de contrato: al primer clic (sola) → nivel circuito para esa unidad.
        If f.IdContratoUnidad > 0 Then Return 2
        ' Línea: al primer clic → nivel circuito para esa línea.
        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then Return 2
        Return 1
    End Function


    Private Function SqlExprUnionEndOkRqRi() As String
        ' Currently just delegates, so the detail flag and the grouped realised count share one
        ' definition.
        Return SqlExprUnionEndOk()
    End Function

    Private Function SqlCountUnionesEndOkBasico() As String
        ' Realised tests are distinct soldered unions whose requirement is END OK.
        Return "COUNT(DISTINCT CASE WHEN " & SqlExprCuentaSoldadasUnion() & _
            " AND " & SqlExprUnionEndOkRqRi() & _
            " THEN u.id_union END)"
    End Function

    Private Function SqlFromInformeBasicoEnd(idAsunto As Integer) As String
        ' Formatted with the invariant culture because it is inlined into the join rather than
        ' bound.
        Dim ida As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        ' The INNER joins keep only unions of the asunto's live isometrics with a real weld date
        ' and at least one live requirement, producing one row per requirement. tu joins only
        ' types that count welds or supports, so other types show "-" and are excluded by a
        ' CodTipoUnion filter.
        Return vbCrLf & "FROM gstpr_wm_uniones u" & vbCrLf &
               "INNER JOIN gstpr_wm_isometricos i" & vbCrLf &
               "  ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & ida & vbCrLf &
               "INNER JOIN gstpr_wm_datos_produccion_union p" & vbCrLf &
               "  ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
               " AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1" & vbCrLf &
               "INNER JOIN gstpr_wm_end_requeridos rq" & vbCrLf &
               "  ON rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & vbCrLf &
               "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end" & vbCrLf &
               "LEFT JOIN gstpr_wm_end_requeridos_r_i ri" & vbCrLf &
               "  ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL" & vbCrLf &
               "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g" & vbCrLf &
               "  ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
               "LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion" & vbCrLf &
               "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union AND " & _
               "(IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)" & vbCrLf &
               "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & vbCrLf &
               "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro"
    End Function

    Private Function SqlGrpCampoTaller(unificado As Boolean, campoTallerExpr As String) As String
        ' In unified scope the campo/taller expression is left out of GROUP BY, because the SELECT
        ' shows the constant 'Total' instead.
        If unificado Then Return ""
        Return ", " & campoTallerExpr
    End Function

    Private Function SqlLiteralGuionLatin1() As String
        Return importacion_datos_cliente.SqlLiteralLatin1("-")
    End Function

    Private Function SqlInformeEndDrilldown(f As FiltroInformeEndAreas) As String
        Dim filtros As String = SqlFiltroInformeEnd(f)
        Dim campoTallerExpr As String = SqlExprCampoTaller(f.IdAsunto, "ub")
        ' "UNIFICADO" is compared case-insensitively; any other value splits the rows by the
        ' Campo/Taller label.
        Dim esGlobalCampoTaller As Boolean = String.Equals(f.AmbitoCampoTaller, "UNIFICADO", StringComparison.OrdinalIgnoreCase)
        Dim campoTallerSelect As String = If(esGlobalCampoTaller, importacion_datos_cliente.SqlLiteralLatin1("Total"), campoTallerExpr)
        Dim campoTallerGuion As String = SqlLiteralGuionLatin1()
        Dim countUniones As String = SqlCountUnionesEndOkBasico()

        ' Nivel de drill:
        '  1 = solo agrupación
        '  2 = +circuito (isométrico/detalle oculto)
        '  3 = +isométrico + fila de detalle de uniones
        Dim nivelDrill As Integer = ResolverNivelDrillInforme(f)
        ' Levels below 2 or 3 select 0 and "-" placeholders, so every level returns the same
        ' column set.
        Dim conCircuitoMostrado As String = If(nivelDrill >= 2, "u.id_circuito", "0")
        Dim conIsometricoMostrado As String = If(nivelDrill >= 3, "i.id_isometrico", "0")
        Dim circuitoMostrado As String = If(nivelDrill >= 2, SqlIfNullLatin1("ct.cod_circuito", "-"), campoTallerGuion)
        Dim isometricoMostrado As String = If(nivelDrill >= 3, SqlIfNullLatin1("i.cod_isometrico", "-"), campoTallerGuion)
        Dim lineaMostrada As String = If(nivelDrill >= 2, SqlIfNullLatin1("l.linea", "-"), campoTallerGuion)
        ' Rows are grouped per contract unit and END, optionally per campo/taller, and then per
        ' circuit and line at level 2 and per isometric at level 3.
        Dim grpCampos As String = "i.id_contrato_unidad, ru.cod_unidad, en.id_end, en.cod_end" & SqlGrpCampoTaller(esGlobalCampoTaller, campoTallerExpr)
        If nivelDrill >= 2 Then
            grpCampos &= ", u.id_circuito, ct.cod_circuito, l.linea"
        End If
        If nivelDrill >= 3 Then
            grpCampos &= ", i.id_isometrico, i.cod_isometrico"
        End If
        ' uniones_total and ensayos_requeridos are the same distinct count, and uniones_ensayadas
        ' repeats ensayos_realizados. Pending tests are clamped at zero by GREATEST; for example,
        ' 10 required and 7 OK gives 3. porcentaje is returned as 0 by this query.
        Return vbCrLf & "SELECT" & vbCrLf &
               "  i.id_contrato_unidad," & vbCrLf &
               "  " & SqlExprCodAreaLatin1() & " AS cod_area," & vbCrLf &
               "  " & conCircuitoMostrado & " AS id_circuito," & vbCrLf &
               "  " & circuitoMostrado & " AS cod_circuito," & vbCrLf &
               "  " & conIsometricoMostrado & " AS id_isometrico," & vbCrLf &
               "  " & isometricoMostrado & " AS cod_isometrico," & vbCrLf &
               "  " & lineaMostrada & " AS cod_linea," & vbCrLf &
               "  " & campoTallerGuion & " AS tecnico_calidad," & vbCrLf &
               "  " & campoTallerSelect & " AS campo_taller," & vbCrLf &
               "  " & campoTallerGuion & " AS especificacion," & vbCrLf &
               "  " & campoTallerGuion & " AS tipo_union," & vbCrLf &
               "  " & campoTallerGuion & " AS zona," & vbCrLf &
               "  " & campoTallerGuion & " AS diametro," & vbCrLf &
               "  en.cod_end," & vbCrLf &
               "  0 AS porcentaje," & vbCrLf &
               "  " & SqlCountDistinctUnionesEndReq() & " AS uniones_total," & vbCrLf &
               "  " & SqlCountDistinctUnionesEndReq() & " AS ensayos_requeridos," & vbCrLf &
               "  " & countUniones & " AS ensayos_realizados," & vbCrLf &
               "  GREATEST(" & SqlCountDistinctUnionesEndReq() & " - " & countUniones & ", 0) AS ensayos_pendientes," & vbCrLf &
               "  " & SqlExprUnionesMarcadas() & " AS uniones_marcadas," & vbCrLf &
               "  " & SqlExprUnionesEnRemesa() & " AS uniones_en_remesa," & vbCrLf &
               "  " & countUniones & " AS uniones_ensayadas" & vbCrLf &
               SqlFromInformeBasicoEnd(f.IdAsunto) & vbCrLf &
               SqlJoinInformeDimensiones(f.IdAsunto) & vbCrLf &
               SqlJoinInformeLinea() & vbCrLf &
               "WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & filtros & vbCrLf &
               "GROUP BY " & grpCampos & vbCrLf &
               "ORDER BY cod_area, cod_circuito, cod_linea, cod_isometrico, campo_taller, cod_end"
    End Function

End Module
