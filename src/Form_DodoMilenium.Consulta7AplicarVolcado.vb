' Writes the resolved attributes of query 7 (diameter, schedule, material, specification, union
' type, location) into the characteristics table inside a single transaction. It then mirrors
' those same writes onto the in-memory detail rows and removes rows that have nothing left
' pending. Both halves use the same per-row classification and per-field eligibility checks, so
' the local refresh touches the fields that were eligible for the database write. The same partial
' class also loads per-union production data with an optional date window and checks
' individual-query and telemetry permissions. It also opens the telemetry form as a single
' instance and shows a modal grid preview.
Imports System.Globalization
Imports MySqlConnector

Partial Public Class Form_DodoMilenium
    Inherits Form

    ''' <summary>
    ''' Volcado reutilizable de atributos de la consulta 7 a `gstpr_wm_datos_caracteristicas_union_generales`.
    ''' Inserta la fila de características si falta; si ya existe, guarda antes una copia en el histórico
    ''' y después actualiza los atributos pendientes.
    ''' </summary>
    Private Function AplicarVolcadoConsulta7CaracteristicasBd(
        filas As IEnumerable(Of DataRow),
        authId As String,
        modo As Consulta7Modo) As ResultadoVolcadoConsulta7

        ' The counters start at zero, so a null input returns an all-zero result without opening a
        ' connection.
        Dim resultado As New ResultadoVolcadoConsulta7
        If filas Is Nothing Then Return resultado

        ' The history column list is read once per call and reused for every row's history copy.
        Dim fu As New Funciones(CStr(_asunto), authId, _id_cliente)
        Dim campos_historico_caracteristicas As String =
            fu.string_campos_schema("gstpr_wm_datos_caracteristicas_union_generales", "id_datos_caracteristicas_union")

        ' If the connection still is not open after one attempt, the code throws here. This
        ' happens before any transaction exists, and the Finally still runs the close calls.
        Dim con As New Conexion(Nothing)
        Try
            If Not con.IsOpen() Then con.AbrirConexion(True)
            If Not con.IsOpen() Then
                Throw New InvalidOperationException("No hay conexión con la base de datos.")
            End If

            ' Auto-close is suspended so the connection stays open across the many commands of one
            ' transaction. The Finally resumes it before closing.
            con.SuspenderAutoCierreConexion()
            con.BeginTransaction()

            For Each row As DataRow In filas
                ' Null and deleted rows are skipped silently and are not counted in any counter.
                If row Is Nothing OrElse row.RowState = DataRowState.Deleted Then Continue For

                ' An empty classification means the row has nothing to dump in this mode, so it
                ' counts as omitted. A non-empty value such as "insert" picks the write path
                ' below.
                Dim accion As String = ClasificarFilaVolcadoConsulta7(row, modo)
                If accion.Length = 0 Then
                    resultado.Omitidas += 1
                    Continue For
                End If

                ' This parse sits outside the per-row Try, so a missing or non-numeric id_union
                ' ends the whole loop with an exception. In that case no commit is issued,
                ' although the Finally still closes the connection.
                Dim id_union As Integer =
                    Integer.Parse(Convert.ToString(row("id_union"), CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                Dim id_datos_caract As Integer? =
                    LeerEnteroOpcionalCelda(row, "id_datos_caracteristicas_union")

                ' Each attribute is sent only when its field is eligible in this mode; otherwise
                ' it stays Nothing. For example, a row where only material is eligible passes
                ' Nothing for the other five, and those parameters are configured from that.
                Dim id_diametro As Integer? =
                    If(CampoConsulta7VolcablePorModo(row, modo, "diametro_bd_id", "id_diametro_resuelto"),
                       LeerEnteroOpcionalCelda(row, "id_diametro_resuelto"),
                       Nothing)
                Dim id_schedule As Integer? =
                    If(CampoConsulta7VolcablePorModo(row, modo, "schedule_bd_id", "id_schedule_resuelto"),
                       LeerEnteroOpcionalCelda(row, "id_schedule_resuelto"),
                       Nothing)
                Dim id_material As Integer? =
                    If(CampoConsulta7VolcablePorModo(row, modo, "material_bd_id", "id_material_resuelto"),
                       LeerEnteroOpcionalCelda(row, "id_material_resuelto"),
                       Nothing)
                Dim id_especificacion As Integer? =
                    If(CampoConsulta7VolcablePorModo(row, modo, "cod_especificacion_bd_id", "id_especificacion_resuelto"),
                       LeerEnteroOpcionalCelda(row, "id_especificacion_resuelto"),
                       Nothing)
                Dim id_tipo_union As Integer? =
                    If(CampoConsulta7VolcablePorModo(row, modo, "tipo_union_bd_id", "id_tipo_union_resuelto"),
                       LeerEnteroOpcionalCelda(row, "id_tipo_union_resuelto"),
                       Nothing)
                Dim id_ubicacion As Integer? =
                    If(CampoConsulta7VolcablePorModo(row, modo, "zona_trabajo_bd_id", "id_ubicacion_resuelto"),
                       LeerEnteroOpcionalCelda(row, "id_ubicacion_resuelto"),
                       Nothing)

                ' With no eligible attribute there is nothing to write, so the row is omitted
                ' without running any SQL.
                If id_diametro Is Nothing AndAlso id_schedule Is Nothing AndAlso id_material Is Nothing AndAlso
                   id_especificacion Is Nothing AndAlso id_tipo_union Is Nothing AndAlso id_ubicacion Is Nothing Then
                    resultado.Omitidas += 1
                    Continue For
                End If

                ' Failures are caught per row, so the loop continues and counts errors. Any single
                ' error still makes the whole batch roll back after the loop.
                Try
                    Dim hecho As Boolean = False

                    ' An INSERT is attempted only for missing-origin rows classified as "insert".
                    ' Distintos mode always goes to the update path.
                    If modo = Consulta7Modo.FaltantesOrigen AndAlso accion = "insert" Then
                        Using cmd As New MySqlCommand(SqlInsertVolcadoConsulta7Caracteristicas(), con.conexion)
                            cmd.Transaction = con.myTrans
                            ConfigurarParametrosVolcadoConsulta7(
                                cmd,
                                id_union,
                                authId,
                                id_diametro,
                                id_schedule,
                                id_material,
                                id_especificacion,
                                id_tipo_union,
                                id_ubicacion,
                                Nothing)
                            ' If the insert touches no rows, hecho stays False and the row falls
                            ' through to the history-plus-update path below.
                            hecho = (cmd.ExecuteNonQuery() > 0)
                            If hecho Then
                                resultado.Inserts += 1
                            End If
                        End Using
                    End If

                    If Not hecho Then
                        ' An update needs an existing positive characteristics id. Without one,
                        ' the row counts as omitted and nothing is written.
                        If Not id_datos_caract.HasValue OrElse id_datos_caract.Value <= 0 Then
                            resultado.Omitidas += 1
                            Continue For
                        End If

                        ' The current row is copied to the history before the update, with authId
                        ' recorded as the author, so the history keeps the values as they were
                        ' before the change.
                        Using cmd As New MySqlCommand(SqlCopiarHistoricoCaracteristicasUnion(campos_historico_caracteristicas), con.conexion)
                            cmd.Transaction = con.myTrans
                            cmd.Parameters.AddWithValue("@id_caract", id_datos_caract.Value)
                            cmd.Parameters.AddWithValue("@e_hist", authId)
                            cmd.ExecuteNonQuery()
                        End Using

                        ' Missing-origin mode and Distintos mode use different UPDATE statements
                        ' over the same parameter set. Only the update receives id_datos_caract as
                        ' its final argument.
                        Dim sqlUpdate As String = If(
                            modo = Consulta7Modo.FaltantesOrigen,
                            SqlUpdateVolcadoConsulta7CaracteristicasFaltantes(),
                            SqlUpdateVolcadoConsulta7CaracteristicasDistintos())

                        Using cmd As New MySqlCommand(sqlUpdate, con.conexion)
                            cmd.Transaction = con.myTrans
                            ConfigurarParametrosVolcadoConsulta7(
                                cmd,
                                id_union,
                                authId,
                                id_diametro,
                                id_schedule,
                                id_material,
                                id_especificacion,
                                id_tipo_union,
                                id_ubicacion,
                                id_datos_caract)

                            ' An update that affects zero rows is not an error; the row falls
                            ' through to the omitted count below.
                            hecho = (cmd.ExecuteNonQuery() > 0)
                            If hecho Then
                                resultado.Updates += 1
                            End If
                        End Using
                    End If

                    ' At this point hecho is False only when neither the insert nor the update
                    ' changed a row.
                    If Not hecho Then
                        resultado.Omitidas += 1
                    End If
                Catch ex As Exception
                    resultado.Errores += 1
                End Try
            Next

            ' Any row error discards the entire batch, and the insert and update counts are reset
            ' to zero to match. The omitted and error counts are kept, so the caller can still see
            ' why nothing was applied.
            If resultado.Errores > 0 Then
                con.RollbackTransaction()
                resultado.Inserts = 0
                resultado.Updates = 0
            Else
                con.CommitTransaction()
            End If
        Finally
            ' Auto-close is resumed before closing, so the connection returns to its normal
            ' behaviour whether the loop committed, rolled back or threw.
            con.ReanudarAutoCierreConexion()
            con.CerrarConexion()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Sincroniza el estado local del detalle de la consulta 7 tras el volcado de atributos.
    ''' </summary>
    Private Shared Sub ActualizarFilasConsulta7TrasVolcado(datos As DataTable, modo As Consulta7Modo)
        If datos Is Nothing Then Return
        ' The rows are copied to a list first, because the second pass removes rows from the
        ' table. Removing rows from a DataRowCollection while enumerating it directly would throw.
        ActualizarFilasConsulta7TrasVolcado(datos.Rows.Cast(Of DataRow)().ToList(), modo)
    End Sub

    ''' <summary>
    ''' Each eligible field is evaluated once per row before any column is written, so copying one
    ''' value cannot change whether another field was considered eligible.
    ''' </summary>
    Private Shared Sub ActualizarFilasConsulta7TrasVolcado(filas As IList(Of DataRow), modo As Consulta7Modo)
        If filas Is Nothing OrElse filas.Count = 0 Then Return

        For Each row As DataRow In filas
            If row Is Nothing OrElse row.RowState = DataRowState.Deleted OrElse row.Table Is Nothing Then Continue For
            ' Rows with no classification in this mode are left untouched in the first pass. The
            ' second pass removes them.
            If ClasificarFilaVolcadoConsulta7(row, modo) = "" Then Continue For

            Dim actualizaDiametro As Boolean =
                CampoConsulta7VolcablePorModo(row, modo, "diametro_bd_id", "id_diametro_resuelto")
            Dim actualizaSchedule As Boolean =
                CampoConsulta7VolcablePorModo(row, modo, "schedule_bd_id", "id_schedule_resuelto")
            Dim actualizaMaterial As Boolean =
                CampoConsulta7VolcablePorModo(row, modo, "material_bd_id", "id_material_resuelto")
            Dim actualizaEspecificacion As Boolean =
                CampoConsulta7VolcablePorModo(row, modo, "cod_especificacion_bd_id", "id_especificacion_resuelto")
            Dim actualizaTipoUnion As Boolean =
                CampoConsulta7VolcablePorModo(row, modo, "tipo_union_bd_id", "id_tipo_union_resuelto")
            Dim actualizaUbicacion As Boolean =
                CampoConsulta7VolcablePorModo(row, modo, "zona_trabajo_bd_id", "id_ubicacion_resuelto")

            ' The resolved id is copied into the local *_bd_id column only when that column exists
            ' in the row's table, so tables without some columns are tolerated.
            If actualizaDiametro AndAlso row.Table.Columns.Contains("diametro_bd_id") Then
                row("diametro_bd_id") = LeerEnteroOpcionalCelda(row, "id_diametro_resuelto").Value
            End If
            If actualizaSchedule AndAlso row.Table.Columns.Contains("schedule_bd_id") Then
                row("schedule_bd_id") = LeerEnteroOpcionalCelda(row, "id_schedule_resuelto").Value
            End If
            If actualizaMaterial AndAlso row.Table.Columns.Contains("material_bd_id") Then
                row("material_bd_id") = LeerEnteroOpcionalCelda(row, "id_material_resuelto").Value
            End If
            If actualizaEspecificacion AndAlso row.Table.Columns.Contains("cod_especificacion_bd_id") Then
                row("cod_especificacion_bd_id") = LeerEnteroOpcionalCelda(row, "id_especificacion_resuelto").Value
            End If
            If actualizaTipoUnion AndAlso row.Table.Columns.Contains("tipo_union_bd_id") Then
                row("tipo_union_bd_id") = LeerEnteroOpcionalCelda(row, "id_tipo_union_resuelto").Value
            End If
            If actualizaUbicacion AndAlso row.Table.Columns.Contains("zona_trabajo_bd_id") Then
                row("zona_trabajo_bd_id") = LeerEnteroOpcionalCelda(row, "id_ubicacion_resuelto").Value
            End If

            ' The pending-field list is rebuilt after the copies, using the same eligibility check
            ' the write used. Only the column for the current mode is refreshed.
            If modo = Consulta7Modo.FaltantesOrigen AndAlso row.Table.Columns.Contains("campos_faltantes") Then
                row("campos_faltantes") = ReconstruirCamposPendientesConsulta7(row, modo)
            End If
            If modo = Consulta7Modo.Distintos AndAlso row.Table.Columns.Contains("campos_distintos") Then
                row("campos_distintos") = ReconstruirCamposPendientesConsulta7(row, modo)
            End If

            ' In missing-origin mode, a row that already had a characteristics id is relabelled
            ' "CASADA_FILA_INCOMPLETA". Rows without that id keep their existing classification.
            If modo = Consulta7Modo.FaltantesOrigen AndAlso row.Table.Columns.Contains("clasificacion") AndAlso
               Not row.IsNull("id_datos_caracteristicas_union") Then
                row("clasificacion") = "CASADA_FILA_INCOMPLETA"
            End If
        Next

        ' Classification is evaluated again after the local updates, and rows that now classify as
        ' empty are removed from their own table. Iterating backwards keeps the indexes of rows
        ' not yet visited unchanged.
        For i As Integer = filas.Count - 1 To 0 Step -1
            Dim row As DataRow = filas(i)
            If row Is Nothing OrElse row.RowState = DataRowState.Deleted OrElse row.Table Is Nothing Then Continue For
            If ClasificarFilaVolcadoConsulta7(row, modo) = "" Then
                row.Table.Rows.Remove(row)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the pending-field text from the six eligibility checks, always in the fixed order
    ''' diametro, schedule, material, especificacion, tipo_union, ubicacion.
    ''' </summary>
    Private Shared Function ReconstruirCamposPendientesConsulta7(r As DataRow, modo As Consulta7Modo) As String
        Dim campos As New List(Of String)()

        If CampoConsulta7VolcablePorModo(r, modo, "diametro_bd_id", "id_diametro_resuelto") Then campos.Add("diametro")
        If CampoConsulta7VolcablePorModo(r, modo, "schedule_bd_id", "id_schedule_resuelto") Then campos.Add("schedule")
        If CampoConsulta7VolcablePorModo(r, modo, "material_bd_id", "id_material_resuelto") Then campos.Add("material")
        If CampoConsulta7VolcablePorModo(r, modo, "cod_especificacion_bd_id", "id_especificacion_resuelto") Then campos.Add("especificacion")
        If CampoConsulta7VolcablePorModo(r, modo, "tipo_union_bd_id", "id_tipo_union_resuelto") Then campos.Add("tipo_union")
        If CampoConsulta7VolcablePorModo(r, modo, "zona_trabajo_bd_id", "id_ubicacion_resuelto") Then campos.Add("ubicacion")

        ' For example, if only material and location are still eligible, the result is
        ' "material;ubicacion". If no field is eligible, the result is an empty string.
        Return String.Join(";", campos)
    End Function

    ''' <summary>
    ''' Returns one row per union of the current asunto with its production dates, shifts, workers,
    ''' attributes, WPS and inch totals. Both dates are needed for the date filter to apply.
    ''' </summary>
    Private Function EjecutarConsulta_mando_datos_genericos_produccion_total(
        Optional fechaDesde As Date? = Nothing,
        Optional fechaHastaExclusiva As Date? = Nothing,
        Optional soloFechaSoldado As Boolean = False
    ) As DataTable
        Dim dt As New DataTable()

        Dim con As New Conexion(Nothing)
        Try
            If Not con.IsOpen() Then con.AbrirConexion(True)

            ' In spool mode the circuit id is taken from an expression built on tramo alias "t";
            ' otherwise the union's own id_circuito is used.
            Dim exprIdCircuito As String =
                If(CircuitoSpoolAsignacion.EsModoSpool(_asunto),
                   CircuitoSpoolAsignacion.SqlExprIdCircuitoEfectivo("t"),
                   "u.id_circuito")

            ' t excludes deleted tramos and t_ref does not, so cod_tramo falls back to a deleted
            ' tramo's code. The corte subquery keeps only the latest cut date per union, so that
            ' join cannot duplicate union rows. The soporte column is 1 when the trimmed,
            ' upper-cased union code starts with S.
            Dim sql As String =
                "SELECT
    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area,
    i.cod_isometrico,
    IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS cod_tramo,
    IFNULL(ct.cod_circuito, '') AS cod_circuito,
    u.cod_union,
    u.id_union,
    CASE
        WHEN UPPER(TRIM(IFNULL(u.cod_union, ''))) LIKE 'S%' THEN 1
        ELSE 0
    END AS soporte,
    IFNULL(tu.tipo_union, '') AS tipo_union,
    gu.tipo_union AS id_tipo_union,
    IFNULL(esp.cod_especificacion, '') AS cod_especificacion,
    gu.cod_especificacion AS id_especificacion,
    IFNULL(CAST(dia.diametro_centesimal AS CHAR), '') AS diametro,
    gu.diametro AS id_diametro,
    IFNULL(s.schedule, '') AS schedule,
    gu.`schedule` AS id_schedule,
    IFNULL(ub.cod_ubicacion, '') AS zona_trabajo,
    gu.zona_trabajo AS id_zona_trabajo,
    IFNULL(mat.material, '') AS material,
    gu.material AS id_material,
    IFNULL(wps_calc.procedimiento, '') AS wps_calculado,
    IFNULL(wps_prod.procedimiento, '') AS wps_guardado,
    p.fecha_armado,
    p.fecha_punteado,
    p.fecha_soldado,
    CASE WHEN p.fecha_armado IS NULL THEN '' WHEN IFNULL(p.is_armado_noche, 0) = 1 THEN 'Noche' ELSE 'Día' END AS turno_armado,
    CASE WHEN p.fecha_punteado IS NULL THEN '' WHEN IFNULL(p.is_punteado_noche, 0) = 1 THEN 'Noche' ELSE 'Día' END AS turno_punteado,
    CASE WHEN p.fecha_soldado IS NULL THEN '' WHEN IFNULL(p.is_soldado_noche, 0) = 1 THEN 'Noche' ELSE 'Día' END AS turno_soldado,
    corte.f_corte AS fecha_cortado,
    IFNULL(CAST(p.montador1 AS CHAR), '') AS montador,
    IFNULL(CAST(p.tubero1 AS CHAR), '') AS tubero,
    IFNULL(CAST(emp_sold.cod_soldador_Portugal AS CHAR), '') AS soldador,
    " & ProduccionPulgadasSql.SqlExprPulgadasSop("u", "dia.diametro_centesimal") & " AS `pulgadas sop`,
    " & ProduccionPulgadasSql.SqlExprPulgadasSinSopSoldadas("u", "tu", "dia.diametro_centesimal") & " AS `pulgadas sin sop`
FROM gstpr_wm_uniones u
INNER JOIN gstpr_wm_isometricos i
        ON i.id_isometrico = u.id_isometrico
       AND i.f_eliminar IS NULL
       AND i.id_asunto = @id_asunto
LEFT JOIN gstpr_wm_tramos t
       ON t.id_tramo = u.id_tramo
      AND t.f_eliminar IS NULL
LEFT JOIN gstpr_wm_tramos t_ref
       ON t_ref.id_tramo = u.id_tramo
LEFT JOIN gstpr_wm_circuitos ct
       ON ct.id_circuito = " & exprIdCircuito & "
      AND ct.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_produccion_union p
       ON p.id_union = u.id_union
      AND p.f_eliminar IS NULL
LEFT JOIN (SELECT c.id_union, MAX(c.f_corte) AS f_corte
           FROM gstpr_wm_datos_uniones_cortadas c
           WHERE c.f_eliminar IS NULL
           GROUP BY c.id_union) corte
       ON corte.id_union = u.id_union
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu
       ON gu.id_union = u.id_union
      AND gu.f_eliminar IS NULL
" & ProduccionPulgadasSql.SqlJoinTipoUnion("gu", "tu") & "
" & ProduccionPulgadasSql.SqlJoinAntiBridadaGenerales("u", "bg") & "
LEFT JOIN gstpr_wm_ubicacion ub
       ON ub.id_ubicacion = gu.zona_trabajo
LEFT JOIN DodoM_norravex_contrato_unidad cu
       ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru
       ON ru.id_unidad = cu.id_unidad
      AND ru.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros dia
       ON dia.id_diametro = gu.diametro
LEFT JOIN gstpr_wm_uniones_especificacion esp
       ON esp.id_especificacion = gu.cod_especificacion
LEFT JOIN gstpr_iso_material mat
       ON mat.id_material = gu.material
LEFT JOIN gstpr_iso_schedule s
       ON s.id_schedule = gu.`schedule`
      AND s.f_eliminar IS NULL
LEFT JOIN gstpr_calidad_wps wps_prod
       ON wps_prod.id_wps = p.wps
      AND wps_prod.f_eliminar IS NULL
" & ProduccionPulgadasSql.SqlSubqueryWpsPreferidoAsunto("@id_asunto") & "
LEFT JOIN gstpr_calidad_wps wps_calc
       ON wps_calc.id_wps = w_pref.id_wps_pref
      AND wps_calc.f_eliminar IS NULL
LEFT JOIN empleados emp_sold
       ON emp_sold.cod_empleado = p.soldador1
WHERE u.f_eliminar IS NULL
" & ProduccionPulgadasSql.SqlWhereUnionesProduccionConsulta2("u", "tu", "bg") & "
  AND (
      @f_desde IS NULL OR @f_hasta IS NULL
      OR (
            (@solo_soldado = 1
             AND p.fecha_soldado IS NOT NULL
             AND p.fecha_soldado >= @f_desde
             AND p.fecha_soldado < @f_hasta)
            OR
            (@solo_soldado = 0 AND (
                (p.fecha_armado   IS NOT NULL AND p.fecha_armado   >= @f_desde AND p.fecha_armado   < @f_hasta) OR
                (p.fecha_punteado IS NOT NULL AND p.fecha_punteado >= @f_desde AND p.fecha_punteado < @f_hasta) OR
                (p.fecha_soldado  IS NOT NULL AND p.fecha_soldado  >= @f_desde AND p.fecha_soldado  < @f_hasta) OR
                (corte.f_corte    IS NOT NULL AND corte.f_corte    >= @f_desde AND corte.f_corte    < @f_hasta)
            ))
         )
      );"

            Using cmd As New MySqlCommand(sql, con.conexion)
                ' Each turno column is empty when its date is null, "Noche" when the night flag
                ' equals 1, and "Día" otherwise.
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                ' If either date is null the filter is disabled and all unions are returned. The
                ' window is half-open: a start of D and an end of D plus one day covers exactly
                ' day D.
                If fechaDesde.HasValue Then
                    cmd.Parameters.AddWithValue("@f_desde", fechaDesde.Value)
                Else
                    cmd.Parameters.AddWithValue("@f_desde", DBNull.Value)
                End If
                If fechaHastaExclusiva.HasValue Then
                    cmd.Parameters.AddWithValue("@f_hasta", fechaHastaExclusiva.Value)
                Else
                    cmd.Parameters.AddWithValue("@f_hasta", DBNull.Value)
                End If
                ' When this flag is 1, only fecha_soldado is tested. When it is 0, a union
                ' qualifies if its armado, punteado, soldado or latest cut date falls in the
                ' window.
                cmd.Parameters.AddWithValue("@solo_soldado", If(soloFechaSoldado, 1, 0))
                ' The timeout is set to 300 seconds.
                cmd.CommandTimeout = 300

                ' The adapter fills the table with the query's columns. The table is returned
                ' empty when no union matches.
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            con.CerrarConexion()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Telemetría pantalla (app_runtime_heartbeat / app_runtime_session): por permiso o para el usuario 5647.
    ''' </summary>
    Private Function EsUsuarioConsultaTelemetria() As Boolean
        ' The permission grants access first. Without it, access depends on an exact,
        ' case-sensitive match of the trimmed auth id against a fixed id, and a null auth id is
        ' compared as an empty string.
        If PermissionGuard.TienePermiso(_permisos, "acceso_form_telemetria_consulta") Then Return True
        Return String.Equals(If(_auth_id, "").Trim(), "5647", StringComparison.Ordinal)
    End Function

    ' =========================================================
    '  PERMISOS: SLUGS Y VALIDACION PARA CONSULTAS INDIVIDUALES
    ' =========================================================
    ''' <summary>Slug de permiso que controla el acceso a cada mando/consulta individual.</summary>
    Friend Shared Function SlugPermisoMandoConsulta(numero As Integer) As String
        ' For example, number 7 produces "acceso_form_mando_consulta_7".
        Return "acceso_form_mando_consulta_" & numero.ToString()
    End Function

    ''' <summary>
    ''' Indica si el conjunto de permisos del usuario habilita la consulta indicada
    ''' por su permiso individual.
    ''' </summary>
    Friend Function TienePermisoMandoConsulta(numero As Integer) As Boolean
        ' Only the individual slug is checked here, not the group permission.
        Return PermissionGuard.TienePermiso(_permisos, SlugPermisoMandoConsulta(numero))
    End Function

    ''' <summary>True si el usuario tiene permiso agrupador o al menos una consulta individual.</summary>
    Friend Function TieneAlgunaConsultaMandos() As Boolean
        ' The group permission grants everything at once. Otherwise the first query number with an
        ' individual permission returns True, and an empty number list yields False.
        If PermissionGuard.TienePermiso(_permisos, "acceso_form_mandos_consultas") Then Return True
        For Each n As Integer In NumerosConsultaMandos
            If TienePermisoMandoConsulta(n) Then Return True
        Next
        Return False
    End Function

    ''' <summary>Valida el permiso individual de una consulta, mostrando el mensaje estandar al denegar.</summary>
    Private Function ValidarPermisoMandosConsulta(numero As Integer) As Boolean
        ' Unlike TienePermisoMandoConsulta, this goes through ValidarPermisoFormulario, which is
        ' where the denial message is shown.
        Return ValidarPermisoFormulario(SlugPermisoMandoConsulta(numero))
    End Function

    Private Sub Ejecutar_mando_consulta_50(sender As Object, e As MouseEventArgs)
        ' The telemetry check replaces the numbered-query permission for this entry, and a denied
        ' user only gets a warning box.
        If Not EsUsuarioConsultaTelemetria() Then
            MessageBox.Show(Me, "No tiene permiso ""acceso_form_telemetria_consulta"" en este entorno.", "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim fu As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim nombreFormulario As String = "Telemetria_Consulta"
        ' An already open form is found by its Name and activated instead of creating a second
        ' one. If no open form matches, execution falls through and a new form is created.
        If fu.existe_formulario_abierto(nombreFormulario) Then
            For Each frmAbierto As Form In Application.OpenForms
                If frmAbierto.Name = nombreFormulario Then
                    frmAbierto.Activate()
                    Return
                End If
            Next
        End If

        ' The form receives this form's asunto, auth id and client id, and gets the Name used by
        ' the single-instance lookup above.
        Dim frmTelemetria As New Telemetria_Consulta() With {
            ._asunto = _asunto,
            ._auth_id = _auth_id,
            ._id_cliente = _id_cliente,
            .Name = nombreFormulario
        }
        ' The form is shown non-modally, so this handler returns immediately.
        frmTelemetria.Show()
    End Sub

    Private Sub MostrarVistaPreviaConsultaBridadas(titulo As String, datos As DataTable)
        ' A dialog shown with ShowDialog is not disposed when it closes, so the Using block
        ' disposes the form and its controls afterwards.
        Using frm As New Form()
            frm.Text = titulo
            frm.StartPosition = FormStartPosition.CenterParent
            frm.WindowState = FormWindowState.Maximized

            Dim layout As New TableLayoutPanel()
            layout.Dock = DockStyle.Fill
            layout.ColumnCount = 1
            layout.RowCount = 2
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

            Dim lblResumen As New Label()
            lblResumen.AutoSize = True
            lblResumen.Font = New Font("Tahoma", 9.0F, FontStyle.Bold)
            lblResumen.Margin = New Padding(8, 8, 12, 6)
            ' The label shows the total row count of the table, formatted with the invariant
            ' culture.
            lblResumen.Text = "Uniones bridadas: " & datos.Rows.Count.ToString(CultureInfo.InvariantCulture)

            Dim dgv As New DataGridView()
            dgv.Dock = DockStyle.Fill
            dgv.ReadOnly = True
            dgv.AllowUserToAddRows = False
            dgv.AllowUserToDeleteRows = False
            dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            ' The grid binds to the caller's table directly, and read-only plus no add or delete
            ' keeps the preview from editing it.
            dgv.DataSource = datos

            layout.Controls.Add(lblResumen, 0, 0)
            layout.Controls.Add(dgv, 0, 1)

            frm.Controls.Add(layout)
            ' The dialog is modal to this form, so the method returns only after the preview
            ' closes.
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
