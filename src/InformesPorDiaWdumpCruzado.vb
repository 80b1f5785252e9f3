' Builds a comparison between the ND test records held in the project tables and the EP columns of
' the latest imported WDUMP file for one asunto, along with a gap breakdown and a per-period
' evolution series. Each public entry point resolves the staging tables, the WDUMP file id and the
' END-to-column maps, then opens one connection. It materializes the temporary snapshot
' tmp_backlog_wdump_ult, runs the queries that join it, and drops it in a Finally block. The
' temporary table exists only in that MySQL session, so every snapshot query gets the same
' MySqlConnection, and mapped column names reach the SQL only after passing EsIdentSeguro.
Imports System.Globalization
Imports MySqlConnector

Public Module InformesPorDiaWdumpCruzado
    ''' <summary>
    ''' Command timeout in seconds for every query in the module except the cleanup DROP, which uses
    ''' 30.
    ''' </summary>
    Private Const TimeoutSeg As Integer = 180

    ''' <summary>
    ''' Result of CargarCruzado. The three tables always hold their schemas, even when Mensaje
    ''' explains an early exit, so callers can bind them without null checks.
    ''' </summary>
    Public NotInheritable Class ResultadoCruzadoWdump
        Public Property ComparativaPorEnd As DataTable
        Public Property SerieEvolucionWdump As DataTable
        Public Property GapsResumen As DataTable
        Public Property IdFicheroWdump As Long
        Public Property TablaCsv As String = ""
        Public Property Mensaje As String = ""
    End Class

    ''' <summary>
    ''' One END code and the WDUMP columns that hold its report text, report date, batch number and
    ''' percentage. ColBatch and ColPct may be empty, and the queries then use the literal NULL in
    ''' their place.
    ''' </summary>
    Private NotInheritable Class MapaColEndEp
        Public Property CodEnd As String = ""
        Public Property ColReport As String = ""
        Public Property ColFecha As String = ""
        Public Property ColBatch As String = ""
        Public Property ColPct As String = ""
    End Class

    ''' <summary>Cruce principal: Informes_resumen_ND + WDUMP (snapshot id_union), sin pendientes_final/backlog.</summary>
    Public Function CargarCruzado(filtro As InformesPorDiaConsultas.FiltroInformesConsulta, resumenNdPorEnd As DataTable) As ResultadoCruzadoWdump
        ' The schemas are created up front so every early Return below still hands back empty but
        ' well-formed tables.
        Dim r As New ResultadoCruzadoWdump With {
            .ComparativaPorEnd = CrearEsquemaComparativa(),
            .SerieEvolucionWdump = CrearEsquemaSerieWdump(),
            .GapsResumen = CrearEsquemaGaps()
        }

        If filtro Is Nothing OrElse filtro.IdAsunto <= 0 Then
            r.Mensaje = "Sin asunto."
            Return r
        End If

        ' The config lookup falls back to default table names. Both names must match the
        ' identifier pattern because they are concatenated into the snapshot SQL as table names.
        Dim staging = ResolverStaging(filtro.IdAsunto)
        If Not EsIdentSeguro(staging.csv) OrElse Not EsIdentSeguro(staging.ids) Then
            r.Mensaje = "Tablas staging WDUMP no válidas."
            Return r
        End If

        r.TablaCsv = staging.csv
        ' A value of 0 means the asunto has no file of type WDUMP, because the lookup wraps MAX in
        ' IFNULL.
        r.IdFicheroWdump = ResolverIdFicheroWdump(filtro.IdAsunto)
        If r.IdFicheroWdump <= 0 Then
            r.Mensaje = "No hay fichero WDUMP importado para el asunto."
            Return r
        End If

        ' The maps are already narrowed by the CodEnd filter and by the Visual/RxATT exclusions,
        ' so an empty list can also mean the filter matched nothing.
        Dim mapas = CargarMapasColEnd(filtro)
        If mapas.Count = 0 Then
            r.Mensaje = "Sin mapeo END↔columnas WDUMP (informe_col_ep / fallback)."
            Return r
        End If

        ' Auto-close is suspended so the connection stays open between creating the snapshot and
        ' running the three loaders. Closing it in between would discard the session's temporary
        ' table.
        Dim conex As New Conexion(Nothing)
        Try
            conex.SuspenderAutoCierreConexion()
            If Not conex.IsOpen() Then conex.AbrirConexion(False)
            If conex.conexion Is Nothing OrElse Not conex.IsOpen() Then
                Throw New InvalidOperationException("No se pudo abrir MySQL.")
            End If

            ' Must run before the three loaders, because all of them join tmp_backlog_wdump_ult.
            MaterializarSnapshotWdump(conex.conexion, staging.csv, staging.ids, r.IdFicheroWdump)

            r.ComparativaPorEnd = CargarComparativaPorEnd(conex.conexion, filtro, mapas, resumenNdPorEnd)
            r.GapsResumen = CargarGapsResumen(conex.conexion, filtro, mapas)
            r.SerieEvolucionWdump = CargarSerieEvolucionWdump(conex.conexion, filtro, mapas)

            ' On the normal path Mensaje is still empty here, so it receives a summary with the
            ' file id, the number of maps and the staging table.
            If String.IsNullOrWhiteSpace(r.Mensaje) Then
                r.Mensaje = String.Format(CultureInfo.InvariantCulture, "WDUMP id_fichero={0} · {1} ENDs · snapshot id_union · staging {2}", r.IdFicheroWdump, mapas.Count, staging.csv)
            End If
        Catch ex As Exception
            r.Mensaje = "Error cruce WDUMP: " & ex.Message
        Finally
            ' Cleanup errors are swallowed so they cannot replace the result or the original
            ' message. Auto-close is then restored and the connection closed, which also ends the
            ' session that owned the temporary table.
            Try
                If conex.conexion IsNot Nothing AndAlso conex.IsOpen() Then
                    Using cmdDrop As New MySqlCommand("DROP TEMPORARY TABLE IF EXISTS tmp_backlog_wdump_ult", conex.conexion)
                        cmdDrop.CommandTimeout = 30
                        cmdDrop.ExecuteNonQuery()
                    End Using
                End If
            Catch
            End Try
            conex.ReanudarAutoCierreConexion()
            conex.CerrarConexion()
        End Try

        Return r
    End Function

    ''' <summary>Una fila WDUMP por id_union (última orden); evita multiplicar cupones repetidos en remesas.</summary>
    Private Sub MaterializarSnapshotWdump(cnx As MySqlConnection, csv As String, ids As String, idFichero As Long)
        ' Dropping first lets the CREATE succeed when the same session still holds a snapshot from
        ' an earlier call.
        Using dropCmd As New MySqlCommand("DROP TEMPORARY TABLE IF EXISTS tmp_backlog_wdump_ult", cnx)
            dropCmd.CommandTimeout = TimeoutSeg
            dropCmd.ExecuteNonQuery()
        End Using

        ' For each id_union in the given file, only the staging row with the highest
        ' id_desglose_csv is kept, so a union listed several times yields one row. Example: union
        ' 7 appears with desglose ids 40 and 55; the inner subquery returns (7, 55) and only that
        ' row is copied. Rows with NULL id_union are left out. ids and csv are table names, which
        ' cannot be bound as parameters, so they are concatenated after the caller's identifier
        ' check.
        Dim sqlCreate As String = "
CREATE TEMPORARY TABLE tmp_backlog_wdump_ult AS
SELECT d.id_union, c.*
FROM " & ids & " d
INNER JOIN " & csv & " c ON c.id_desglose_csv = d.id_desglose_csv
INNER JOIN (
  SELECT d2.id_union, MAX(d2.id_desglose_csv) AS id_desglose_csv
  FROM " & ids & " d2
  INNER JOIN " & csv & " c2 ON c2.id_desglose_csv = d2.id_desglose_csv
  WHERE c2.id_fichero = @id_fichero AND d2.id_union IS NOT NULL
  GROUP BY d2.id_union
) ult ON ult.id_union = d.id_union AND ult.id_desglose_csv = d.id_desglose_csv"

        Using cmd As New MySqlCommand(sqlCreate, cnx)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@id_fichero", idFichero)
            cmd.ExecuteNonQuery()
        End Using

        ' The index on id_union serves the joins on w.id_union = rq.id_union. If adding it fails,
        ' the error is ignored and the queries still run without it.
        Using idxCmd As New MySqlCommand(
            "ALTER TABLE tmp_backlog_wdump_ult ADD INDEX ix_tmp_wd_id_union (id_union)", cnx)
            idxCmd.CommandTimeout = TimeoutSeg
            Try
                idxCmd.ExecuteNonQuery()
            Catch
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The LEFT join keeps requeridos that have no snapshot row, so they can be counted in
    ''' rq_sin_fila_wdump and as 'RQ sin fila WDUMP' gaps.
    ''' </summary>
    Private Function SqlJoinSnapshotWdump() As String
        Return "LEFT JOIN tmp_backlog_wdump_ult w ON w.id_union = rq.id_union"
    End Function

    ''' <summary>
    ''' The INNER join is used by the evolution queries, so a union without a snapshot row adds
    ''' nothing to the EP flows or to the seed.
    ''' </summary>
    Private Function SqlJoinSnapshotWdumpInner() As String
        Return "INNER JOIN tmp_backlog_wdump_ult w ON w.id_union = rq.id_union"
    End Function

    ''' <summary>
    ''' Returns one row per END. Each row has ND counts from the requeridos tables, EP counts from
    ''' the snapshot and cross counts between the two. Non-zero values from resumenNd are then laid
    ''' over the ND columns, before and after UT/Rx unification.
    ''' </summary>
    Private Function CargarComparativaPorEnd(cnx As MySqlConnection, f As InformesPorDiaConsultas.FiltroInformesConsulta, mapas As List(Of MapaColEndEp), resumenNd As DataTable) As DataTable
        Dim out As DataTable = CrearEsquemaComparativa()
        Dim idAsuntoStr As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condEnd As String = InformesPorDiaConsultas.SqlCondCodEndEnAlias(f, "en")

        Dim sbReq As New Text.StringBuilder()
        Dim sbBatch As New Text.StringBuilder()
        Dim sbPct As New Text.StringBuilder()
        ' Three CASE expressions on the END code pick, per row, the mapped report, batch and
        ' percentage columns. An END without a map, or a row without snapshot data, evaluates to
        ' NULL.
        sbReq.AppendLine("CASE CONVERT(en.cod_end USING latin1)")
        sbBatch.AppendLine("CASE CONVERT(en.cod_end USING latin1)")
        sbPct.AppendLine("CASE CONVERT(en.cod_end USING latin1)")

        For Each mapa In mapas
            sbReq.AppendFormat(CultureInfo.InvariantCulture, " WHEN {0} THEN NULLIF(TRIM(CONVERT(w.`{1}` USING latin1)), '')" & vbCrLf,
                importacion_datos_cliente.SqlLiteralLatin1(mapa.CodEnd), mapa.ColReport)
            ' A batch or percentage WHEN is added only when the map's column name matches the
            ' identifier pattern. Otherwise that END falls through to ELSE NULL for that
            ' expression.
            If EsIdentSeguro(mapa.ColBatch) Then
                sbBatch.AppendFormat(CultureInfo.InvariantCulture, " WHEN {0} THEN NULLIF(TRIM(CONVERT(w.`{1}` USING latin1)), '')" & vbCrLf,
                    importacion_datos_cliente.SqlLiteralLatin1(mapa.CodEnd), mapa.ColBatch)
            End If
            If EsIdentSeguro(mapa.ColPct) Then
                sbPct.AppendFormat(CultureInfo.InvariantCulture, " WHEN {0} THEN {1}" & vbCrLf,
                    importacion_datos_cliente.SqlLiteralLatin1(mapa.CodEnd),
                    SqlExprPctReqWdump("w.`" & mapa.ColPct & "`"))
            End If
        Next
        sbReq.AppendLine(" ELSE NULL END")
        sbBatch.AppendLine(" ELSE NULL END")
        sbPct.AppendLine(" ELSE NULL END")

        Dim coalReq As String = sbReq.ToString()
        Dim coalBatch As String = sbBatch.ToString()
        Dim coalPct As String = sbPct.ToString()

        ' EP required units add two counts. The first is distinct batch values for partial work:
        ' percentage NULL or strictly between 0 and 100, with a batch present. The second is
        ' distinct unions for full work (percentage at least 100) or where both percentage and
        ' batch are NULL. Example: unions A and B share batch B1 at 10% and union C is at 100%,
        ' giving 1 + 1 = 2. A percentage of exactly 0 with a batch falls in neither count.
        ' Unmapped ENDs and rows without snapshot data give NULL for both expressions, so they
        ' count once per union.
        Dim epReqAgrupado As String =
            "(COUNT(DISTINCT CASE WHEN (" & coalPct & ") IS NULL AND (" & coalBatch & ") IS NOT NULL THEN (" & coalBatch & ") " &
            "WHEN (" & coalPct & ") > 0 AND (" & coalPct & ") < 100 AND (" & coalBatch & ") IS NOT NULL THEN (" & coalBatch & ") END) + " &
            "COUNT(DISTINCT CASE WHEN (" & coalPct & ") >= 100 THEN rq.id_union WHEN (" & coalPct & ") IS NULL AND (" & coalBatch & ") IS NULL THEN rq.id_union END))"

        ' Uses the same two-part count as ep_req, restricted to rows whose mapped report column
        ' has text, giving the EP units already reported.
        Dim epConReportAgrupado As String =
            "(COUNT(DISTINCT CASE WHEN (" & coalReq & ") IS NOT NULL AND (" & coalPct & ") IS NULL AND (" & coalBatch & ") IS NOT NULL THEN (" & coalBatch & ") " &
            "WHEN (" & coalReq & ") IS NOT NULL AND (" & coalPct & ") > 0 AND (" & coalPct & ") < 100 AND (" & coalBatch & ") IS NOT NULL THEN (" & coalBatch & ") END) + " &
            "COUNT(DISTINCT CASE WHEN (" & coalReq & ") IS NOT NULL AND (" & coalPct & ") >= 100 THEN rq.id_union " &
            "WHEN (" & coalReq & ") IS NOT NULL AND (" & coalPct & ") IS NULL AND (" & coalBatch & ") IS NULL THEN rq.id_union END))"

        ' The ND columns use the Sql helper expressions on rq, and the gap columns compare "ND has
        ' an informe" with "EP report text present" per requerido. Only ENDs, unions and
        ' isometrics that are not deleted or annulled, and that belong to the asunto, are
        ' included. The END-code, Visual/RxATT and campo/taller conditions are then appended.
        Dim sql As String = "
SELECT
  CONVERT(en.cod_end USING latin1) AS cod_end,
  COUNT(DISTINCT rq.id_end_requerido) AS nd_req,
  COUNT(DISTINCT CASE WHEN " & SqlExprNdEnsayada() & " THEN rq.id_end_requerido END) AS nd_ensayadas,
  COUNT(DISTINCT CASE WHEN " & SqlExprNdConInforme() & " THEN rq.id_end_requerido END) AS nd_liberadas,
  COUNT(DISTINCT CASE WHEN " & SqlExprNdRemesaSinInf() & " THEN rq.id_end_requerido END) AS nd_remesa,
  " & epReqAgrupado & " AS ep_req,
  " & epConReportAgrupado & " AS ep_con_report,
  COUNT(DISTINCT CASE WHEN " & SqlExprNdConInforme() & " AND " & coalReq & " IS NULL THEN rq.id_end_requerido END) AS gap_nd_sin_ep,
  COUNT(DISTINCT CASE WHEN " & coalReq & " IS NOT NULL AND NOT (" & SqlExprNdConInforme() & ") THEN rq.id_end_requerido END) AS gap_ep_sin_nd,
  COUNT(DISTINCT CASE WHEN " & SqlExprNdConInforme() & " AND " & coalReq & " IS NOT NULL THEN rq.id_end_requerido END) AS ambos_ok,
  COUNT(DISTINCT CASE WHEN w.id_union IS NULL THEN rq.id_union END) AS rq_sin_fila_wdump
FROM gstpr_wm_end_requeridos rq
INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoStr & "
" & SqlJoinSnapshotWdump() & "
WHERE rq.f_eliminar IS NULL" & condEnd &
   SqlCondExcluirEnds(f) &
   SqlCondCampoTaller(f) & "
GROUP BY CONVERT(en.cod_end USING latin1)
ORDER BY cod_end"

        ' EjecutarEn lets SQL errors propagate, and CargarCruzado catches them.
        Dim tabla As DataTable = EjecutarEn(cnx, sql)
        If tabla Is Nothing Then Return out

        ' Indexes resumenNd by END code, falling back to the dimension column. Keys compare
        ' case-insensitively, and a repeated key keeps the last row.
        Dim resByEnd As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        If resumenNd IsNot Nothing Then
            For Each x As DataRow In resumenNd.Rows
                Dim key As String = Texto(x, "cod_end")
                If String.IsNullOrWhiteSpace(key) Then key = Texto(x, "dimension")
                If key <> "" Then resByEnd(key) = x
            Next
        End If

        For Each row As DataRow In tabla.Rows
            Dim ep As String = Texto(row, "cod_end")
            Dim dr As DataRow = out.NewRow()
            dr("cod_end") = ep
            Dim ndReq As Integer = LeerInt(row, "nd_req")
            Dim ndEns As Integer = LeerInt(row, "nd_ensayadas")
            Dim ndLib As Integer = LeerInt(row, "nd_liberadas")
            Dim ndRem As Integer = LeerInt(row, "nd_remesa")
            Dim resum As DataRow = Nothing
            ' Rx+UT: no sobrescribir nd_req/liberadas/remesa con Resumen ND antes de unificar.
            If Not InformesPorDiaConsultas.EsCodEndUtRxUnificable(ep) AndAlso resByEnd.TryGetValue(ep, resum) Then
                Dim cReq As Integer = LeerInt(resum, "requeridas")
                If cReq > 0 Then ndReq = cReq
                Dim cEns As Integer = LeerInt(resum, "ensayadas")
                If cEns > 0 Then ndEns = cEns
                Dim cLib As Integer = LeerInt(resum, "liberadas")
                If cLib > 0 Then ndLib = cLib
                Dim cRem As Integer = LeerInt(resum, "remesa_sin_ensayo")
                If cRem > 0 Then ndRem = cRem
            End If

            Dim epReq As Integer = LeerInt(row, "ep_req")
            Dim epCon As Integer = LeerInt(row, "ep_con_report")
            dr("nd_req") = ndReq
            dr("nd_ensayadas") = ndEns
            dr("nd_liberadas") = ndLib
            dr("nd_remesa") = ndRem
            ' Clamped at 0. With 10 required, 9 tested and 3 in remesa, 10 - 9 - 3 = -2 becomes 0.
            dr("nd_pendientes") = Math.Max(ndReq - ndEns - ndRem, 0)
            dr("ep_req") = epReq
            dr("ep_con_report") = epCon
            ' When WDUMP shows no EP units, the ND required count is used as the base instead.
            ' Example: ep_req 0, nd_req 12 and ep_con_report 5 give a backlog of 7. delta_ensayo =
            ' nd_ensayadas - ep_con_report can be negative.
            Dim backlogEp As Integer = If(epReq > 0, epReq, ndReq)
            dr("ep_backlog_aprox") = Math.Max(backlogEp - epCon, 0)
            dr("delta_ensayo") = ndEns - epCon
            dr("gap_nd_sin_ep") = LeerInt(row, "gap_nd_sin_ep")
            dr("gap_ep_sin_nd") = LeerInt(row, "gap_ep_sin_nd")
            dr("ambos_ok") = LeerInt(row, "ambos_ok")
            dr("rq_sin_fila_wdump") = LeerInt(row, "rq_sin_fila_wdump")
            out.Rows.Add(dr)
        Next

        ' The returned table replaces out, so the loop below works on the unified rows.
        out = InformesPorDiaConsultas.UnificarFilasUtRxPorCodEnd(out)

        ' Tras unificar: los valores ND del Resumen ND (si > 0) se aplican a cada fila y se recalculan pendientes y backlog.
        For Each dr As DataRow In out.Rows
            ' Summary values are applied again after unification. nd_pendientes, ep_backlog_aprox
            ' and delta_ensayo are then recomputed with the same formulas as above, so they agree
            ' with the overridden counts.
            Dim epRow As String = Texto(dr, "cod_end")
            Dim res As DataRow = Nothing
            If Not resByEnd.TryGetValue(epRow, res) Then Continue For
            Dim cReq As Integer = LeerInt(res, "requeridas")
            If cReq > 0 Then dr("nd_req") = cReq
            Dim cEns As Integer = LeerInt(res, "ensayadas")
            If cEns > 0 Then dr("nd_ensayadas") = cEns
            Dim cLib As Integer = LeerInt(res, "liberadas")
            If cLib > 0 Then dr("nd_liberadas") = cLib
            Dim cRem As Integer = LeerInt(res, "remesa_sin_ensayo")
            If cRem > 0 Then dr("nd_remesa") = cRem
            Dim ndReqU As Integer = LeerInt(dr, "nd_req")
            Dim ndEnsU As Integer = LeerInt(dr, "nd_ensayadas")
            Dim ndRemU As Integer = LeerInt(dr, "nd_remesa")
            dr("nd_pendientes") = Math.Max(ndReqU - ndEnsU - ndRemU, 0)
            Dim epReqU As Integer = LeerInt(dr, "ep_req")
            Dim epConU As Integer = LeerInt(dr, "ep_con_report")
            Dim backlogU As Integer = If(epReqU > 0, epReqU, ndReqU)
            dr("ep_backlog_aprox") = Math.Max(backlogU - epConU, 0)
            dr("delta_ensayo") = ndEnsU - epConU
        Next

        Return out
    End Function

    ''' <summary>
    ''' Counts requerido rows per gap type and END. The result holds at most 200 groups, largest
    ''' first, and is unified like the comparison table.
    ''' </summary>
    Private Function CargarGapsResumen(cnx As MySqlConnection, f As InformesPorDiaConsultas.FiltroInformesConsulta, mapas As List(Of MapaColEndEp)) As DataTable
        Dim out As DataTable = CrearEsquemaGaps()
        Dim idAsuntoStr As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim condEnd As String = InformesPorDiaConsultas.SqlCondCodEndEnAlias(f, "en")

        ' Only the report column matters here; batch and percentage play no part in the gap
        ' classification.
        Dim sbR As New Text.StringBuilder()
        sbR.AppendLine("CASE CONVERT(en.cod_end USING latin1)")
        For Each mapa In mapas
            sbR.AppendFormat(CultureInfo.InvariantCulture, " WHEN {0} THEN NULLIF(TRIM(CONVERT(w.`{1}` USING latin1)), '')" & vbCrLf,
                importacion_datos_cliente.SqlLiteralLatin1(mapa.CodEnd), mapa.ColReport)
        Next
        sbR.AppendLine(" ELSE NULL END")
        Dim coalReq As String = sbR.ToString()

        ' The CASE order gives each row a single type. "ND with informe and no report text" is
        ' tested first, so a requerido with an informe but no snapshot row counts as 'ND informe /
        ' EP sin Report', not as 'RQ sin fila WDUMP'. Rows with no gap get NULL and are filtered
        ' out. n_uniones is COUNT(*) of requerido rows in the group.
        Dim sql As String = "
SELECT tipo_gap, cod_end, COUNT(*) AS n_uniones
FROM (
  SELECT
    CONVERT(en.cod_end USING latin1) AS cod_end,
    CASE
      WHEN " & SqlExprNdConInforme() & " AND " & coalReq & " IS NULL THEN 'ND informe / EP sin Report'
      WHEN " & coalReq & " IS NOT NULL AND NOT (" & SqlExprNdConInforme() & ") THEN 'EP Report / ND sin informe'
      WHEN w.id_union IS NULL THEN 'RQ sin fila WDUMP'
      ELSE NULL
    END AS tipo_gap
  FROM gstpr_wm_end_requeridos rq
  INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL
  INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoStr & "
  " & SqlJoinSnapshotWdump() & "
  WHERE rq.f_eliminar IS NULL" & condEnd &
       SqlCondExcluirEnds(f) &
       SqlCondCampoTaller(f) & "
) x
WHERE tipo_gap IS NOT NULL
GROUP BY tipo_gap, cod_end
ORDER BY n_uniones DESC, cod_end, tipo_gap
LIMIT 200"

        Dim tabla As DataTable = EjecutarEn(cnx, sql)
        If tabla Is Nothing Then Return out

        For Each row As DataRow In tabla.Rows
            Dim dr As DataRow = out.NewRow()
            dr("tipo_gap") = Texto(row, "tipo_gap")
            dr("cod_end") = Texto(row, "cod_end")
            dr("n_uniones") = LeerInt(row, "n_uniones")
            out.Rows.Add(dr)
        Next
        Return InformesPorDiaConsultas.UnificarFilasUtRxPorCodEnd(out)
    End Function

    ''' <summary>Solo serie WDUMP.</summary>
    Public Function CargarSoloSerieEvolucion(filtro As InformesPorDiaConsultas.FiltroInformesConsulta) As DataTable
        ' Uses the same guards and snapshot lifecycle as CargarCruzado. Every failure, including
        ' an unopened connection or a SQL error, returns the empty schema instead of a message.
        Dim out As DataTable = CrearEsquemaSerieWdump()
        If filtro Is Nothing OrElse filtro.IdAsunto <= 0 Then Return out

        Dim staging = ResolverStaging(filtro.IdAsunto)
        If Not EsIdentSeguro(staging.csv) OrElse Not EsIdentSeguro(staging.ids) Then Return out

        Dim idF As Long = ResolverIdFicheroWdump(filtro.IdAsunto)
        If idF <= 0 Then Return out

        Dim mapas = CargarMapasColEnd(filtro)
        If mapas.Count = 0 Then Return out

        Dim conex As New Conexion(Nothing)
        Try
            conex.SuspenderAutoCierreConexion()
            If Not conex.IsOpen() Then conex.AbrirConexion(False)
            ' A Return inside Try still runs the Finally cleanup below.
            If conex.conexion Is Nothing OrElse Not conex.IsOpen() Then Return out
            MaterializarSnapshotWdump(conex.conexion, staging.csv, staging.ids, idF)
            Return CargarSerieEvolucionWdump(conex.conexion, filtro, mapas)
        Catch
            Return out
        Finally
            Try
                If conex.conexion IsNot Nothing AndAlso conex.IsOpen() Then
                    Using cmdDrop As New MySqlCommand("DROP TEMPORARY TABLE IF EXISTS tmp_backlog_wdump_ult", conex.conexion)
                        cmdDrop.CommandTimeout = 30
                        cmdDrop.ExecuteNonQuery()
                    End Using
                End If
            Catch
            End Try
            conex.ReanudarAutoCierreConexion()
            conex.CerrarConexion()
        End Try
    End Function

    ''' <summary>Flujos diarios EP (producidas/marcadas/ensayadas/remesa) + seed EP pre-ventana.</summary>
    Public Function CargarFlujosYSeedEvolucionDia(filtro As InformesPorDiaConsultas.FiltroInformesConsulta) As Tuple(Of DataTable, Integer, Integer)
        ' Returns the day-level EP flows for the evolution window plus the pre-window seed
        ' (marcadas, then ensayadas). Every guard or error returns the empty flow table with both
        ' seeds at 0.
        Dim outFlujos As DataTable = CrearEsquemaFlujosDiaEp()
        If filtro Is Nothing OrElse filtro.IdAsunto <= 0 Then
            Return Tuple.Create(outFlujos, 0, 0)
        End If

        Dim staging = ResolverStaging(filtro.IdAsunto)
        If Not EsIdentSeguro(staging.csv) OrElse Not EsIdentSeguro(staging.ids) Then
            Return Tuple.Create(outFlujos, 0, 0)
        End If

        Dim idF As Long = ResolverIdFicheroWdump(filtro.IdAsunto)
        If idF <= 0 Then
            Return Tuple.Create(outFlujos, 0, 0)
        End If

        Dim mapas = CargarMapasColEnd(filtro)
        If mapas.Count = 0 Then
            Return Tuple.Create(outFlujos, 0, 0)
        End If

        Dim conex As New Conexion(Nothing)
        Try
            conex.SuspenderAutoCierreConexion()
            If Not conex.IsOpen() Then conex.AbrirConexion(False)
            If conex.conexion Is Nothing OrElse Not conex.IsOpen() Then
                Return Tuple.Create(outFlujos, 0, 0)
            End If

            MaterializarSnapshotWdump(conex.conexion, staging.csv, staging.ids, idF)

            ' Granularity is forced to day so the returned rows can later be regrouped by
            ' AgruparFlujosEvolucionDia at any granularity.
            Dim fEvo = InformesPorDiaConsultas.FiltroVentanaEvolucion(filtro)
            fEvo.Granularidad = InformesPorDiaConsultas.GranularidadPeriodo.Dia
            Dim mapasEvo = FiltrarMapasParaEvolucion(fEvo, mapas)
            If mapasEvo.Count = 0 Then
                Return Tuple.Create(outFlujos, 0, 0)
            End If

            Dim fechas = CargarFlujosEvolucionEpPorDia(conex.conexion, fEvo, mapasEvo)
            Dim seed = CargarSeedEvolucionEp(conex.conexion, fEvo, mapasEvo)
            ' CargarFlujosEvolucionEpPorDia returns Nothing when it has no branches, and the empty
            ' schema keeps the tuple usable.
            If fechas Is Nothing Then fechas = outFlujos
            Return Tuple.Create(fechas, seed.MarcadasAntes, seed.EnsayadasAntes)
        Catch
            Return Tuple.Create(outFlujos, 0, 0)
        Finally
            Try
                If conex.conexion IsNot Nothing AndAlso conex.IsOpen() Then
                    Using cmdDrop As New MySqlCommand("DROP TEMPORARY TABLE IF EXISTS tmp_backlog_wdump_ult", conex.conexion)
                        cmdDrop.CommandTimeout = 30
                        cmdDrop.ExecuteNonQuery()
                    End Using
                End If
            Catch
            End Try
            conex.ReanudarAutoCierreConexion()
            conex.CerrarConexion()
        End Try
    End Function

    ''' <summary>Solo reagrupa flujos EP + seed EP (WDUMP); no toca ND del móvil.</summary>
    Public Function AgruparFlujosEvolucionDia(flujosDia As DataTable, seedMarcCache As Integer, seedEnsCache As Integer,
                                              evoDiaDesdeCache As Date, fEvo As InformesPorDiaConsultas.FiltroInformesConsulta) As DataTable
        ' Rebuilds the series from cached day rows without querying. Rows before evoDiaDesdeCache
        ' are skipped, since the cached seed already covers them. Rows from that day up to the new
        ' FechaDesde are added into the seed, rows inside the window are kept, and later rows are
        ' dropped. Example: the cache starts on day 1 with a seed of 30 marcadas and 20 ensayadas,
        ' and the window now starts on day 5; days 1 to 4 are folded into the seed.
        Dim fDesde As Date = fEvo.FechaDesde.Date
        Dim fHasta As Date = fEvo.FechaHasta.Date

        ' Negative cached seeds are clamped to 0 before the skipped-over days are added to them.
        Dim seed As New SeedEvolucionEp With {
            .MarcadasAntes = Math.Max(0, seedMarcCache),
            .EnsayadasAntes = Math.Max(0, seedEnsCache)
        }

        ' n_producidas aquí son flujos EP (misma tabla que n_marcadas/ensayadas).
        Dim fechasFiltradas As DataTable = CrearEsquemaFlujosDiaEp()
        If flujosDia IsNot Nothing Then
            For Each r As DataRow In flujosDia.Rows
                If r.IsNull("fe") Then Continue For
                Dim f As Date = Convert.ToDateTime(r("fe"), CultureInfo.InvariantCulture).Date
                If f < evoDiaDesdeCache.Date Then Continue For
                If f < fDesde Then
                    seed.MarcadasAntes += LeerInt(r, "n_marcadas")
                    seed.EnsayadasAntes += LeerInt(r, "n_ensayadas")
                ElseIf f <= fHasta Then
                    Dim nr As DataRow = fechasFiltradas.NewRow()
                    nr("fe") = f
                    nr("n_producidas") = LeerInt(r, "n_producidas")
                    nr("n_marcadas") = LeerInt(r, "n_marcadas")
                    nr("n_ensayadas") = LeerInt(r, "n_ensayadas")
                    nr("n_remesa_sin") = LeerInt(r, "n_remesa_sin")
                    fechasFiltradas.Rows.Add(nr)
                End If
            Next
        End If

        Return AgruparSerieWdumpSelrira(fechasFiltradas, seed, fEvo)
    End Function

    ''' <summary>
    ''' Day-flow schema shared by the SQL result and the re-filtered cached rows.
    ''' AgruparSerieWdumpSelrira reads these column names.
    ''' </summary>
    Private Function CrearEsquemaFlujosDiaEp() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("fe", GetType(Date))
        t.Columns.Add("n_producidas", GetType(Integer))
        t.Columns.Add("n_marcadas", GetType(Integer))
        t.Columns.Add("n_ensayadas", GetType(Integer))
        t.Columns.Add("n_remesa_sin", GetType(Integer))
        Return t
    End Function

    ''' <summary>
    ''' Exposes the empty series schema to callers outside the module.
    ''' </summary>
    Public Function CrearEsquemaSerieWdumpPublico() As DataTable
        Return CrearEsquemaSerieWdump()
    End Function

    ''' <summary>
    ''' Runs the full pipeline on a connection that already holds the snapshot: window filter, map
    ''' selection, day flows, seed, then grouping at the filter's granularity.
    ''' </summary>
    Private Function CargarSerieEvolucionWdump(cnx As MySqlConnection, f As InformesPorDiaConsultas.FiltroInformesConsulta, mapas As List(Of MapaColEndEp)) As DataTable
        Dim fEvo = InformesPorDiaConsultas.FiltroVentanaEvolucion(f)
        Dim mapasEvo = FiltrarMapasParaEvolucion(fEvo, mapas)
        If mapasEvo.Count = 0 Then Return CrearEsquemaSerieWdump()
        Dim fechas = CargarFlujosEvolucionEpPorDia(cnx, fEvo, mapasEvo)
        Dim seed = CargarSeedEvolucionEp(cnx, fEvo, mapasEvo)
        Return AgruparSerieWdumpSelrira(fechas, seed, fEvo)
    End Function

    ''' <summary>Series y seed solo para el/los END del filtro (no mezclar UT y Rx al escoger uno).</summary>
    Private Function FiltrarMapasParaEvolucion(f As InformesPorDiaConsultas.FiltroInformesConsulta, mapas As List(Of MapaColEndEp)) As List(Of MapaColEndEp)
        ' Keeps maps whose report and date column names match the identifier pattern and whose
        ' code matches the filter's CodEnd; all such maps are kept when no CodEnd is set. If
        ' nothing matches and there is exactly one map, that map is used anyway, provided its two
        ' columns pass the same check.
        Dim out As New List(Of MapaColEndEp)()
        If mapas Is Nothing Then Return out

        For Each mapa In mapas
            If Not EsIdentSeguro(mapa.ColReport) OrElse Not EsIdentSeguro(mapa.ColFecha) Then Continue For
            If String.IsNullOrWhiteSpace(f.CodEnd) OrElse
               InformesPorDiaConsultas.CoincideFiltroCodEnd(f.CodEnd, mapa.CodEnd) Then
                out.Add(mapa)
            End If
        Next
        If out.Count = 0 AndAlso mapas.Count = 1 Then
            Dim unico As MapaColEndEp = mapas(0)
            If EsIdentSeguro(unico.ColReport) AndAlso EsIdentSeguro(unico.ColFecha) Then out.Add(unico)
        End If
        Return out
    End Function

    ''' <summary>Una sola consulta (UNION ALL). Flujos diarios: producidas/marcadas/ensayadas/remesa.</summary>
    Private Function CargarFlujosEvolucionEpPorDia(cnx As MySqlConnection, f As InformesPorDiaConsultas.FiltroInformesConsulta, mapas As List(Of MapaColEndEp)) As DataTable
        ' Builds one SELECT per counting rule and END. Each returns (fe, producidas, marcadas,
        ' ensayadas, remesa_sin), with zeros in the columns it does not feed. The SELECTs are
        ' joined by UNION ALL and summed per day. Each END's branches are restricted by an
        ' equality on its code, so rows of different ENDs never meet inside one branch.
        Dim idAsuntoStr As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim unions As New List(Of String)()

        For Each mapa In mapas
            Dim condE As String = " AND CONVERT(en.cod_end USING latin1) = " & importacion_datos_cliente.SqlLiteralLatin1(mapa.CodEnd)
            ' Without a percentage or batch column the expression is the literal NULL. Every row
            ' of that END then goes to the "both NULL" branches below.
            Dim pctE As String = If(
                EsIdentSeguro(mapa.ColPct),
                SqlExprPctReqWdump("w.`" & mapa.ColPct & "`"),
                "NULL")
            Dim reqE As String = If(
                EsIdentSeguro(mapa.ColBatch),
                "NULLIF(TRIM(CONVERT(w.`" & mapa.ColBatch & "` USING latin1)), '')",
                "NULL")
            Dim repE As String = "NULLIF(TRIM(CONVERT(w.`" & mapa.ColReport & "` USING latin1)), '')"
            Dim fechaEnsE As String = SqlExprParseFechaWdump("w.`" & mapa.ColFecha & "`")

            Dim fromReq As String = "FROM gstpr_wm_end_requeridos rq
INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoStr & "
" & SqlJoinSnapshotWdumpInner()
            Dim wherePartBase As String = "WHERE rq.f_eliminar IS NULL" & condE & SqlCondCampoTaller(f)
            ' The inner join is for branches that need a weld date. The YEAR(...) > 1 check drops
            ' zero dates, whose YEAR is 0 in MySQL.
            Dim joinSolPartDia = "INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = rq.id_union AND p.f_eliminar IS NULL" & vbCrLf &
                "  AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1"
            ' The left join lets a batch group form even when some of its unions lack a weld date.
            ' MIN ignores NULLs, and a batch with no date at all is dropped by the outer WHERE.
            Dim joinSolLeftDia = "LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = rq.id_union AND p.f_eliminar IS NULL" & vbCrLf &
                "  AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1"

            ' Marcadas por batch: día del primer soldado (MIN fecha_soldado); mismo criterio que seed EP.
            If EsIdentSeguro(mapa.ColBatch) Then
                ' A batch counts once, on the day of its earliest weld. Example: batch B1 with
                ' unions welded on days 3 and 5 adds 1 to n_marcadas on day 3 only.
                unions.Add("
SELECT DATE(x.fe_req) AS fe, 0 AS n_producidas, COUNT(*) AS n_marcadas, 0 AS n_ensayadas, 0 AS n_remesa_sin
FROM (
  SELECT " & reqE & " AS cup_key, MIN(p.fecha_soldado) AS fe_req
  " & fromReq & "
  " & joinSolLeftDia & "
  " & wherePartBase & "
  AND ((" & pctE & ") IS NULL OR ((" & pctE & ") > 0 AND (" & pctE & ") < 100))
  AND (" & reqE & ") IS NOT NULL
  GROUP BY " & reqE & "
) x
WHERE x.fe_req IS NOT NULL AND DATE(x.fe_req) BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY DATE(x.fe_req)")
            End If

            ' Marcadas al 100% (pct>=100), sin batch; por fecha_soldado real.
            unions.Add("
SELECT DATE(p.fecha_soldado) AS fe, 0, COUNT(DISTINCT rq.id_union), 0, 0
" & fromReq & "
" & joinSolPartDia & "
" & wherePartBase & "
AND (" & pctE & ") >= 100
AND DATE(p.fecha_soldado) BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY DATE(p.fecha_soldado)")

            ' Marcadas EP legacy (sin pct ni batch): por fecha_soldado real.
            unions.Add("
SELECT DATE(p.fecha_soldado) AS fe, 0, COUNT(DISTINCT rq.id_union), 0, 0
" & fromReq & "
" & joinSolPartDia & "
" & wherePartBase & "
AND (" & pctE & ") IS NULL AND (" & reqE & ") IS NULL
AND DATE(p.fecha_soldado) BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY DATE(p.fecha_soldado)")

            ' A batch counts as tested once, on the earliest parsed report date among its unions
            ' that have report text. Unparseable dates drop out because the parse expression
            ' yields NULL.
            If EsIdentSeguro(mapa.ColBatch) Then
                unions.Add("
SELECT DATE(x.fe_ens) AS fe, 0, 0, COUNT(*) AS n_ensayadas, 0
FROM (
  SELECT " & reqE & " AS cup_key, MIN(" & fechaEnsE & ") AS fe_ens
  " & fromReq & "
  " & wherePartBase & "
  AND ((" & pctE & ") IS NULL OR ((" & pctE & ") > 0 AND (" & pctE & ") < 100))
  AND (" & reqE & ") IS NOT NULL
  AND (" & repE & ") IS NOT NULL
  AND (" & fechaEnsE & ") IS NOT NULL
  GROUP BY " & reqE & "
) x
WHERE DATE(x.fe_ens) BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY DATE(x.fe_ens)")
            End If

            ' Full-percentage unions count as tested on their own parsed report date, once per
            ' distinct union per day.
            unions.Add("
SELECT DATE(" & fechaEnsE & ") AS fe, 0, 0, COUNT(DISTINCT rq.id_union), 0
" & fromReq & "
" & wherePartBase & "
AND (" & pctE & ") >= 100
AND (" & repE & ") IS NOT NULL
AND (" & fechaEnsE & ") IS NOT NULL
AND DATE(" & fechaEnsE & ") BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY DATE(" & fechaEnsE & ")")

            ' Legacy unions, with neither percentage nor batch, are counted the same way.
            unions.Add("
SELECT DATE(" & fechaEnsE & ") AS fe, 0, 0, COUNT(DISTINCT rq.id_union), 0
" & fromReq & "
" & wherePartBase & "
AND (" & pctE & ") IS NULL AND (" & reqE & ") IS NULL
AND (" & repE & ") IS NOT NULL
AND (" & fechaEnsE & ") IS NOT NULL
AND DATE(" & fechaEnsE & ") BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY DATE(" & fechaEnsE & ")")

            ' For each requerido, takes the creation date of the remesa on its most recent link
            ' row (highest id_end_requerido_r_i) that passes SqlEsRemesaLaboratorio, then counts
            ' distinct requeridos per day. This branch does not join the snapshot, so it counts
            ' requeridos whether or not WDUMP has a row for them.
            unions.Add("
SELECT DATE(x.fecha_remesa) AS fe, 0, 0, 0, COUNT(DISTINCT x.id_end_requerido)
FROM (
  SELECT rq.id_end_requerido,
    (SELECT DATE(rem_fc.f_crear)
     FROM gstpr_wm_end_requeridos_r_i ri_fc
     INNER JOIN gstpr_wm_end_remesas rem_fc ON rem_fc.id_end_remesa = ri_fc.id_end_remesa
       AND rem_fc.f_eliminar IS NULL AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem_fc") & "
     WHERE ri_fc.f_eliminar IS NULL AND ri_fc.id_end_requerido = rq.id_end_requerido
       AND ri_fc.id_end_remesa IS NOT NULL
     ORDER BY ri_fc.id_end_requerido_r_i DESC LIMIT 1) AS fecha_remesa
  FROM gstpr_wm_end_requeridos rq
  INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL
  INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
  INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoStr & "
  WHERE rq.f_eliminar IS NULL" & condE & SqlCondCampoTaller(f) & "
    AND " & SqlExprNdRemesaSinInf() & "
) x
WHERE x.fecha_remesa IS NOT NULL
  AND x.fecha_remesa BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY DATE(x.fecha_remesa)")
        Next

        ' Producidas: uniones soldadas que cuentan (soldadas/soportes), sin mapa col END; por fecha_soldado real.
        unions.Add("
SELECT DATE(p.fecha_soldado) AS fe, COUNT(DISTINCT u.id_union), 0, 0, 0
FROM gstpr_wm_uniones u
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoStr & "
INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
  AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1
INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g
  ON g.id_union = u.id_union AND g.f_eliminar IS NULL
INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union
  AND (IFNULL(tu.cuenta_soldadas, 0) = 1 OR IFNULL(tu.cuenta_soportes, 0) = 1)
WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0" & SqlCondCampoTaller(f) & "
  AND DATE(p.fecha_soldado) BETWEEN @fecha_desde AND @fecha_hasta
GROUP BY DATE(p.fecha_soldado)")

        If unions.Count = 0 Then Return Nothing

        ' The outer query sums the branches per day. Only @fecha_desde and @fecha_hasta are
        ' parameters, and EjecutarFechasEn binds them. The producidas branch is added outside the
        ' END loop, so it is counted once rather than once per map.
        Return EjecutarFechasEn(cnx, "
SELECT fe,
       SUM(n_producidas) AS n_producidas,
       SUM(n_marcadas) AS n_marcadas,
       SUM(n_ensayadas) AS n_ensayadas,
       SUM(n_remesa_sin) AS n_remesa_sin
FROM (" & String.Join(vbCrLf & "UNION ALL" & vbCrLf, unions) & ") t
GROUP BY fe
ORDER BY fe", f.FechaDesde, f.FechaHasta)
    End Function

    ''' <summary>
    ''' Counts marked and tested EP units dated before the window start. It uses the same rules as
    ''' the daily branches but collects keys instead of day counts. Keys are batch values, or
    ''' 'u100:' / 'u0:' followed by the union id; the prefixes keep a union id from colliding with a
    ''' batch value or across the two rules. UNION (not UNION ALL) removes duplicate keys across
    ''' branches, so an identical key from two ENDs counts once.
    ''' </summary>
    Private Function CargarSeedEvolucionEp(cnx As MySqlConnection, f As InformesPorDiaConsultas.FiltroInformesConsulta, mapas As List(Of MapaColEndEp)) As SeedEvolucionEp
        Dim s As New SeedEvolucionEp()
        Dim idAsuntoStr As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim markUnions As New List(Of String)()
        Dim ensUnions As New List(Of String)()

        For Each mapa In mapas
            Dim condE As String = " AND CONVERT(en.cod_end USING latin1) = " & importacion_datos_cliente.SqlLiteralLatin1(mapa.CodEnd)
            Dim pctE As String = If(
                EsIdentSeguro(mapa.ColPct),
                SqlExprPctReqWdump("w.`" & mapa.ColPct & "`"),
                "NULL")
            Dim reqE As String = If(
                EsIdentSeguro(mapa.ColBatch),
                "NULLIF(TRIM(CONVERT(w.`" & mapa.ColBatch & "` USING latin1)), '')",
                "NULL")
            Dim repE As String = "NULLIF(TRIM(CONVERT(w.`" & mapa.ColReport & "` USING latin1)), '')"
            Dim fechaEnsE As String = SqlExprParseFechaWdump("w.`" & mapa.ColFecha & "`")
            Dim fromReq As String = "FROM gstpr_wm_end_requeridos rq
INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & idAsuntoStr & "
" & SqlJoinSnapshotWdumpInner()
            Dim wherePartBase As String = "WHERE rq.f_eliminar IS NULL" & condE & SqlCondCampoTaller(f)
            Dim joinSolPart = "INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = rq.id_union AND p.f_eliminar IS NULL" & vbCrLf &
                "  AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1"
            Dim joinSolLeft = "LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = rq.id_union AND p.f_eliminar IS NULL" & vbCrLf &
                "  AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1"

            ' Seed EP marcadas pre-ventana: solo por fecha_soldado real (día del primer soldado por batch, alineado con la tabla diaria).
            If EsIdentSeguro(mapa.ColBatch) Then
                ' A batch counts as marked before the window when its earliest weld date falls
                ' before @fecha_desde.
                markUnions.Add(vbCrLf & "SELECT cup_key FROM (" & vbCrLf &
  "  SELECT " & reqE & " AS cup_key, MIN(p.fecha_soldado) AS fe_req" & vbCrLf &
  "  " & fromReq & vbCrLf &
  "  " & joinSolLeft & vbCrLf &
  "  " & wherePartBase & vbCrLf &
  "  AND ((" & pctE & ") IS NULL OR ((" & pctE & ") > 0 AND (" & pctE & ") < 100))" & vbCrLf &
  "  AND (" & reqE & ") IS NOT NULL" & vbCrLf &
  "  GROUP BY " & reqE & vbCrLf &
  ") b WHERE b.fe_req IS NOT NULL AND DATE(b.fe_req) < @fecha_desde")

                ' A batch counts as tested before the window when its earliest parsed report date
                ' falls before @fecha_desde.
                ensUnions.Add(vbCrLf & "SELECT cup_key FROM (" & vbCrLf &
  "  SELECT " & reqE & " AS cup_key, MIN(" & fechaEnsE & ") AS fe_ens" & vbCrLf &
  "  " & fromReq & vbCrLf &
  "  " & wherePartBase & vbCrLf &
  "  AND ((" & pctE & ") IS NULL OR ((" & pctE & ") > 0 AND (" & pctE & ") < 100))" & vbCrLf &
  "  AND (" & reqE & ") IS NOT NULL" & vbCrLf &
  "  AND (" & repE & ") IS NOT NULL" & vbCrLf &
  "  AND (" & fechaEnsE & ") IS NOT NULL" & vbCrLf &
  "  GROUP BY " & reqE & vbCrLf &
  ") b WHERE DATE(b.fe_ens) < @fecha_desde")
            End If

            markUnions.Add(vbCrLf & "SELECT CONCAT('u100:', rq.id_union) AS cup_key" & vbCrLf &
                           fromReq & vbCrLf &
                           joinSolPart & vbCrLf &
                           wherePartBase & vbCrLf &
                           "AND (" & pctE & ") >= 100" & vbCrLf &
                           "AND DATE(p.fecha_soldado) < @fecha_desde")

            ' Marcadas pre-ventana legacy (sin pct ni batch): p.fecha_soldado alineada con ND.
            markUnions.Add(vbCrLf & "SELECT CONCAT('u0:', rq.id_union) AS cup_key" & vbCrLf &
                           fromReq & vbCrLf &
                           joinSolPart & vbCrLf &
                           wherePartBase & vbCrLf &
                           "AND (" & pctE & ") IS NULL AND (" & reqE & ") IS NULL" & vbCrLf &
                           "AND DATE(p.fecha_soldado) < @fecha_desde")

            ensUnions.Add(vbCrLf & "SELECT CONCAT('u100:', rq.id_union) AS cup_key" & vbCrLf &
                          fromReq & vbCrLf &
                          wherePartBase & vbCrLf &
                          "AND (" & pctE & ") >= 100" & vbCrLf &
                          "AND (" & repE & ") IS NOT NULL" & vbCrLf &
                          "AND (" & fechaEnsE & ") IS NOT NULL" & vbCrLf &
                          "AND DATE(" & fechaEnsE & ") < @fecha_desde")

            ensUnions.Add(vbCrLf & "SELECT CONCAT('u0:', rq.id_union) AS cup_key" & vbCrLf &
                          fromReq & vbCrLf &
                          wherePartBase & vbCrLf &
                          "AND (" & pctE & ") IS NULL AND (" & reqE & ") IS NULL" & vbCrLf &
                          "AND (" & repE & ") IS NOT NULL" & vbCrLf &
                          "AND (" & fechaEnsE & ") IS NOT NULL" & vbCrLf &
                          "AND DATE(" & fechaEnsE & ") < @fecha_desde")
        Next

        ' Every map adds two branches to markUnions, so the list is empty only when the map list
        ' is empty.
        If markUnions.Count = 0 Then Return s

        Dim sql As String = "
SELECT
  (SELECT COUNT(*) FROM (" & String.Join(vbCrLf & "UNION" & vbCrLf, markUnions) & ") r) AS marcadas_antes,
  (SELECT COUNT(*) FROM (" & String.Join(vbCrLf & "UNION" & vbCrLf, ensUnions) & ") e) AS ensayadas_antes"

        ' Only @fecha_desde appears in this SQL, so the same date is passed for both parameters.
        Dim tab As DataTable = EjecutarFechasEn(cnx, sql, f.FechaDesde, f.FechaDesde)
        If tab Is Nothing OrElse tab.Rows.Count = 0 Then Return s
        s.MarcadasAntes = LeerInt(tab.Rows(0), "marcadas_antes")
        s.EnsayadasAntes = LeerInt(tab.Rows(0), "ensayadas_antes")
        Return s
    End Function

    ''' <summary>
    ''' Pre-window totals that start the running sums of the series.
    ''' </summary>
    Private Structure SeedEvolucionEp
        Public MarcadasAntes As Integer
        Public EnsayadasAntes As Integer
        ''' <summary>
        ''' Carry-in at the window start: 20 marked and 15 tested give 5, and more tested than
        ''' marked gives 0.
        ''' </summary>
        Public ReadOnly Property PendientesAntes As Integer
            Get
                Return Math.Max(0, MarcadasAntes - EnsayadasAntes)
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' Produces one row per period of the window, even when no flow fell in it, then adds the flows
    ''' and running totals. Buckets are keyed by period start date in a SortedDictionary, so the
    ''' output is chronological. labels holds the display key for each start date.
    ''' </summary>
    Private Function AgruparSerieWdumpSelrira(raw As DataTable, seed As SeedEvolucionEp, f As InformesPorDiaConsultas.FiltroInformesConsulta) As DataTable
        Dim out As DataTable = CrearEsquemaSerieWdump()
        Dim buckets As New SortedDictionary(Of Date, Integer())
        Dim labels As New Dictionary(Of Date, String)

        Dim gran As InformesPorDiaConsultas.GranularidadPeriodo = f.Granularidad
        Dim diaInicio As DayOfWeek = f.DiaInicioSemana

        ' Walks the window one period at a time. Months jump to the first of the next month, weeks
        ' to the next week start, and days advance by one, so each bucket is created once.
        Dim fe As Date = f.FechaDesde.Date
        Do While fe <= f.FechaHasta.Date
            Dim clave As String = Nothing, orden As Date
            ClavePeriodo(fe, gran, diaInicio, clave, orden)
            If Not buckets.ContainsKey(orden) Then
                buckets(orden) = New Integer(3) {}
                labels(orden) = clave
            End If
            If gran = InformesPorDiaConsultas.GranularidadPeriodo.Mes Then
                fe = New Date(fe.Year, fe.Month, 1).AddMonths(1)
            ElseIf gran = InformesPorDiaConsultas.GranularidadPeriodo.Semana Then
                fe = InicioSemana(fe, diaInicio).AddDays(7)
            Else
                fe = fe.AddDays(1)
            End If
        Loop

        If raw IsNot Nothing Then
            For Each r As DataRow In raw.Rows
                If r.IsNull("fe") Then Continue For
                Dim fecha As Date = Convert.ToDateTime(r("fe"), CultureInfo.InvariantCulture)
                Dim clave As String = Nothing
                Dim orden As Date
                ClavePeriodo(fecha.Date, gran, diaInicio, clave, orden)

                Dim arr As Integer() = Nothing
                ' A row whose date lies outside the pre-filled periods gets its own bucket, which
                ' is stored back just below.
                If Not buckets.TryGetValue(orden, arr) Then
                    arr = New Integer(3) {}
                    labels(orden) = clave
                End If

                arr(0) += LeerInt(r, "n_producidas")
                arr(1) += LeerInt(r, "n_marcadas")
                arr(2) += LeerInt(r, "n_ensayadas")
                arr(3) += LeerInt(r, "n_remesa_sin")
                buckets(orden) = arr
            Next
        End If

        ' Arrastre por periodo respecto al anterior; marcadas/ensayadas = flujo del periodo; pendientes se acotan a ≥0.
        Dim arrastre As Integer = Math.Max(0, seed.PendientesAntes)
        ' The running totals start from the seed. For each period, n_arrastre is the carry before
        ' it, n_pendientes is the carry after it (clamped at 0), and saldo = tested - marked.
        ' Example: a seed of 20 marked and 15 tested gives a carry of 5. A period with 4 marked
        ' and 7 tested then shows n_arrastre 5, n_pendientes 2, saldo 3, n_req_cumul 24 and
        ' n_ensayadas_cumul 22.
        Dim marcCum As Integer = Math.Max(0, seed.MarcadasAntes)
        Dim ensCum As Integer = Math.Max(0, seed.EnsayadasAntes)

        For Each kv In buckets
            Dim prov As Integer = kv.Value(0)
            Dim marc As Integer = kv.Value(1)
            Dim ens As Integer = kv.Value(2)
            Dim remSin As Integer = kv.Value(3)

            Dim prevArrastre As Integer = arrastre
            arrastre = Math.Max(0, arrastre + marc - ens)
            marcCum += marc
            ensCum += ens

            Dim dr As DataRow = out.NewRow()
            dr("periodo") = labels(kv.Key)
            dr("periodo_orden") = kv.Key
            dr("n_producidas") = prov
            dr("n_marcadas") = marc
            dr("n_ensayadas") = ens
            dr("n_remesa_sin") = remSin
            dr("n_arrastre") = prevArrastre
            ' Pendientes de informar (no suma remesa sin ensayo).
            dr("n_pendientes") = arrastre
            ' Acumulado de marcadas (misma serie WDUMP)
            dr("n_req_cumul") = marcCum
            dr("n_ensayadas_cumul") = ensCum
            dr("saldo") = ens - marc
            ' Ensayadas por ep (no ND)
            dr("n_ensayadas_ep") = ens
            dr("n_ensayadas_ep_cumul") = ensCum
            out.Rows.Add(dr)
        Next

        Return out
    End Function

    ''' <summary>
    ''' Maps a date to its period start (orden, the bucket key) and its label (clave). Month gives
    ''' the first day and "yyyy-MM". Week gives InicioSemana and "year-Snn", using the year of the
    ''' week start and the number from NumeroSemanaProyecto. Any other granularity gives the day
    ''' itself and "dd/MM".
    ''' </summary>
    Private Sub ClavePeriodo(fe As Date, gran As InformesPorDiaConsultas.GranularidadPeriodo, diaInicio As DayOfWeek,
                             ByRef clave As String, ByRef orden As Date)
        If gran = InformesPorDiaConsultas.GranularidadPeriodo.Mes Then
            orden = New Date(fe.Year, fe.Month, 1)
            clave = orden.ToString("yyyy-MM", CultureInfo.InvariantCulture)
        ElseIf gran = InformesPorDiaConsultas.GranularidadPeriodo.Semana Then
            orden = InicioSemana(fe, diaInicio)
            Dim numSem As Integer = ResumenProyectoConsultas.NumeroSemanaProyecto(fe, diaInicio)
            clave = String.Format(CultureInfo.InvariantCulture, "{0}-S{1:00}", orden.Year, numSem)
        Else
            orden = fe.Date
            clave = fe.ToString("dd/MM", CultureInfo.InvariantCulture)
        End If
    End Sub

    ''' <summary>
    ''' Steps back to the most recent occurrence of diaInicio. Example with Monday (1) as the start:
    ''' a Thursday (4) gives (4 - 1 + 7) Mod 7 = 3 days back, and a Sunday (0) gives (0 - 1 + 7) Mod
    ''' 7 = 6.
    ''' </summary>
    Private Function InicioSemana(fe As Date, diaInicio As DayOfWeek) As Date
        Dim dw As DayOfWeek = fe.DayOfWeek
        Dim diff As Integer = (CInt(dw) - CInt(diaInicio) + 7) Mod 7
        Return fe.Date.AddDays(-diff)
    End Function

    ''' <summary>
    ''' Parses WDUMP date text in three shapes. The first is a two-digit day, three-letter month and
    ''' four-digit year separated by dashes. The second is text that starts with year-month-day. The
    ''' third is day/month/year with one- or two-digit day and month. Anything else yields NULL,
    ''' which the callers treat as having no report date.
    ''' </summary>
    Private Function SqlExprParseFechaWdump(colExpr As String) As String
        Return "(CASE " &
            "WHEN TRIM(CONVERT(" & colExpr & " USING latin1)) REGEXP '^[0-9]{2}-[A-Za-z]{3}-[0-9]{4}$' " &
            "THEN STR_TO_DATE(TRIM(CONVERT(" & colExpr & " USING latin1)), '%d-%b-%Y') " &
            "WHEN TRIM(CONVERT(" & colExpr & " USING latin1)) REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}' " &
            "THEN STR_TO_DATE(TRIM(CONVERT(" & colExpr & " USING latin1)), '%Y-%m-%d') " &
            "WHEN TRIM(CONVERT(" & colExpr & " USING latin1)) REGEXP '^[0-9]{1,2}/[0-9]{1,2}/[0-9]{4}$' " &
            "THEN STR_TO_DATE(TRIM(CONVERT(" & colExpr & " USING latin1)), '%d/%m/%Y') " &
            "ELSE NULL END)"
    End Function

    ''' <summary>
    ''' Turns a WDUMP percentage cell into a number. Plain decimal text is cast ('50' becomes
    ''' 50.00), Y/YES/SI in any case becomes 100, N/NO becomes 0, and empty or other text becomes
    ''' NULL. The backslash is doubled because MySQL string literals consume one under the default
    ''' SQL mode.
    ''' </summary>
    Private Function SqlExprPctReqWdump(colExpr As String) As String
        Dim t As String = "NULLIF(TRIM(CONVERT(" & colExpr & " USING latin1)), '')"
        Return "(CASE WHEN " & t & " REGEXP '^[0-9]+(\\.[0-9]+)?$' THEN CAST(" & t & " AS DECIMAL(10,2)) " &
               "WHEN UPPER(" & t & ") IN ('Y','YES','SI','1','100') THEN 100 " &
               "WHEN UPPER(" & t & ") IN ('N','NO','0') THEN 0 ELSE NULL END)"
    End Function

    ''' <summary>
    ''' An ND counts as having an informe when liberado is 1 or any link row that is not deleted
    ''' carries an informe id.
    ''' </summary>
    Private Function SqlExprNdConInforme() As String
        Return "(IFNULL(rq.liberado, 0) = 1 OR EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_i WHERE ri_i.f_eliminar IS NULL AND ri_i.id_end_requerido = rq.id_end_requerido AND ri_i.id_end_informe IS NOT NULL))"
    End Function

    ''' <summary>
    ''' Tested means having an informe, or a real date in v_b_ok or n_a; the YEAR check rejects zero
    ''' dates.
    ''' </summary>
    Private Function SqlExprNdEnsayada() As String
        Return "(" & SqlExprNdConInforme() & " OR (rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1) OR (rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1))"
    End Function

    ''' <summary>
    ''' A requerido is linked to a remesa accepted by SqlEsRemesaLaboratorio and still has no
    ''' informe. Once an informe exists, it leaves this group.
    ''' </summary>
    Private Function SqlExprNdRemesaSinInf() As String
        Return "(EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_r INNER JOIN gstpr_wm_end_remesas rem_r ON rem_r.id_end_remesa = ri_r.id_end_remesa AND rem_r.f_eliminar IS NULL AND " &
               PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem_r") & " WHERE ri_r.f_eliminar IS NULL AND ri_r.id_end_requerido = rq.id_end_requerido AND ri_r.id_end_remesa IS NOT NULL) AND NOT (" & SqlExprNdConInforme() & "))"
    End Function

    ''' <summary>
    ''' Returns " AND ..." clauses that exclude Visual and RxATT unless the filter includes them. It
    ''' returns an empty string when nothing is excluded, so the result can be appended directly.
    ''' </summary>
    Private Function SqlCondExcluirEnds(f As InformesPorDiaConsultas.FiltroInformesConsulta) As String
        If f Is Nothing Then Return ""
        Dim partes As New List(Of String)()
        If Not f.IncluirVisual Then partes.Add("CONVERT(en.cod_end USING latin1) <> " & importacion_datos_cliente.SqlLiteralLatin1("Visual"))
        If Not f.IncluirRxAtt Then partes.Add("CONVERT(en.cod_end USING latin1) <> " & importacion_datos_cliente.SqlLiteralLatin1("RxATT"))
        If partes.Count = 0 Then Return ""
        Return " AND " & String.Join(" AND ", partes)
    End Function

    ''' <summary>
    ''' Applies only when CampoTaller is "C" or "T", compared without case. "C" takes zone 1 and "T"
    ''' zone 2 of the asunto. The union must then have a characteristics row that is not deleted and
    ''' whose work-zone location code equals that code, ignoring case and surrounding spaces. The
    ''' group condition is added only when the asunto has a positive group id. Any other CampoTaller
    ''' value, or a blank zone code, returns an empty string and filters nothing.
    ''' </summary>
    Private Function SqlCondCampoTaller(f As InformesPorDiaConsultas.FiltroInformesConsulta) As String
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return ""
        If Not String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then Return ""
        Dim zonas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(f.IdAsunto)
        Dim cod As String = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase),
                               zonas.CodZona1, zonas.CodZona2)
        cod = If(cod, "").Trim()
        If String.IsNullOrWhiteSpace(cod) Then Return ""
        Dim idGrupoTuFil As String = ""
        Dim grupoTu = ResumenProyectoConsultas.ObtenerIdGrupoTu(f.IdAsunto)
        If grupoTu.HasValue AndAlso grupoTu.Value > 0 Then
            idGrupoTuFil = " AND ub_ct.id_grupo_tu = " & grupoTu.Value.ToString(CultureInfo.InvariantCulture)
        End If
        Return " AND EXISTS (" &
            "SELECT 1 FROM gstpr_wm_datos_caracteristicas_union_generales g_ct " &
            "INNER JOIN gstpr_wm_ubicacion ub_ct ON ub_ct.id_ubicacion = g_ct.zona_trabajo " &
            "WHERE g_ct.id_union = u.id_union AND g_ct.f_eliminar IS NULL" &
            idGrupoTuFil &
            " AND UPPER(TRIM(CONVERT(ub_ct.cod_ubicacion USING latin1))) = UPPER(" &
            importacion_datos_cliente.SqlLiteralLatin1(cod) & "))"
    End Function

    ''' <summary>
    ''' Builds the END maps from the active rows of the report-column config table. It applies the
    ''' CodEnd filter and the exclusions, two column remaps, and the batch and percentage columns.
    ''' If the table yields nothing (missing, failing or all filtered out), the fixed fallback list
    ''' is used, filtered the same way. When the config gives maps but none for Durezas, a default
    ''' Durezas map is appended if the filters allow it.
    ''' </summary>
    Private Function CargarMapasColEnd(f As InformesPorDiaConsultas.FiltroInformesConsulta) As List(Of MapaColEndEp)
        Dim out As New List(Of MapaColEndEp)()
        Dim mapBatch As Dictionary(Of String, String) = CargarMapaBatchColEp()

        Dim t As DataTable = Nothing
        Try
            t = Ejecutar("SELECT CONVERT(cod_end USING latin1) AS cod_end, CONVERT(columna_report USING latin1) AS columna_report, CONVERT(IFNULL(columna_fecha,'') USING latin1) AS columna_fecha FROM DodoM_porcentaje_end_informe_col_ep WHERE IFNULL(activo,1)=1", 0)
        Catch
            t = Nothing
        End Try

        If t IsNot Nothing Then
            For Each r As DataRow In t.Rows
                Dim m As New MapaColEndEp() With {
                    .CodEnd = Texto(r, "cod_end"),
                    .ColReport = Texto(r, "columna_report"),
                    .ColFecha = Texto(r, "columna_fecha")
                }
                ' Rows without a code, or whose report column does not match the identifier
                ' pattern, are skipped.
                If m.CodEnd = "" OrElse Not EsIdentSeguro(m.ColReport) Then Continue For
                If Not String.IsNullOrWhiteSpace(f.CodEnd) AndAlso Not InformesPorDiaConsultas.CoincideFiltroCodEnd(f.CodEnd, m.CodEnd) Then Continue For
                If EndExcluido(m.CodEnd, f) Then Continue For
                ' PWHT en ajustes suele quedar como HT_Report; en el Excel de WDUMP el comentario PWHT va en PWHT_Report.
                If String.Equals(m.CodEnd, "PWHT", StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(m.ColReport, "HT_Report", StringComparison.OrdinalIgnoreCase) Then
                    m.ColReport = "PWHT_Report"
                    m.ColFecha = "PWHT_Date"
                End If
                ' Durezas: columnas HT de WDUMP por defecto.
                If String.Equals(m.CodEnd, "Durezas", StringComparison.OrdinalIgnoreCase) AndAlso String.IsNullOrWhiteSpace(m.ColReport) Then
                    m.ColReport = "HT_Report"
                    m.ColFecha = "HT_Date"
                End If
                Dim batch As String = Nothing
                ' The batch column comes from the batch config table when present, otherwise from
                ' the built-in table by code. The percentage column always comes from the built-in
                ' table, so an unknown code gets "" and its percentage becomes NULL in the SQL.
                If mapBatch.TryGetValue(m.CodEnd, batch) Then m.ColBatch = batch
                If String.IsNullOrWhiteSpace(m.ColBatch) Then m.ColBatch = BatchColFallback(m.CodEnd)
                m.ColPct = PctColFallback(m.CodEnd)
                out.Add(m)
            Next
        End If

        If out.Count = 0 Then
            For Each fb In MapasFallbackLorneRel()
                If Not String.IsNullOrWhiteSpace(f.CodEnd) AndAlso Not InformesPorDiaConsultas.CoincideFiltroCodEnd(f.CodEnd, fb.CodEnd) Then Continue For
                If EndExcluido(fb.CodEnd, f) Then Continue For
                out.Add(fb)
            Next
        ElseIf out.All(Function(x) Not String.Equals(x.CodEnd, "Durezas", StringComparison.OrdinalIgnoreCase)) Then
            If String.IsNullOrWhiteSpace(f.CodEnd) OrElse InformesPorDiaConsultas.CoincideFiltroCodEnd(f.CodEnd, "Durezas") Then
                If Not EndExcluido("Durezas", f) Then
                    out.Add(New MapaColEndEp With {
                        .CodEnd = "Durezas",
                        .ColReport = "HT_Report",
                        .ColFecha = "HT_Date",
                        .ColBatch = "HT_Batch_No",
                        .ColPct = "HT"
                    })
                End If
            End If
        End If

        Return out
    End Function

    ''' <summary>
    ''' Reads END-to-batch-column pairs, renaming RT and HT to Rx and Durezas so they match the
    ''' codes used in the maps. A later row with the same code replaces an earlier one. Any error
    ''' returns whatever was read so far.
    ''' </summary>
    Private Function CargarMapaBatchColEp() As Dictionary(Of String, String)
        Dim resultado As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim t As DataTable = Ejecutar("SELECT CONVERT(cod_end USING latin1) AS cod_end, CONVERT(columna_ep USING latin1) AS columna_ep FROM DodoM_porcentaje_end_batch_col_ep WHERE IFNULL(activo,1)=1", 0)
            If t Is Nothing Then Return resultado
            For Each r As DataRow In t.Rows
                Dim cod As String = Texto(r, "cod_end")
                Dim col As String = Texto(r, "columna_ep")
                If cod = "" OrElse Not EsIdentSeguro(col) Then Continue For
                If String.Equals(cod, "RT", StringComparison.OrdinalIgnoreCase) Then cod = "Rx"
                If String.Equals(cod, "HT", StringComparison.OrdinalIgnoreCase) Then cod = "Durezas"
                resultado(cod) = col
            Next
        Catch
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Default batch column per END code, matched case-insensitively after trimming. Both naming
    ''' variants of a code give the same column, and unknown codes get "".
    ''' </summary>
    Private Function BatchColFallback(codEnd As String) As String
        Select Case If(codEnd, "").Trim().ToUpperInvariant()
            Case "RX", "RT" : Return "RT_Batch_No"
            Case "UT" : Return "UT_Batch_No"
            Case "PM", "MT" : Return "MT_Batch_No"
            Case "LP_FINAL", "PT" : Return "PT_Batch_No"
            Case "PMI" : Return "PMI_Batch_No"
            Case "DUREZAS", "HT" : Return "HT_Batch_No"
            Case "FERRITA", "FN" : Return "FN_Batch_No"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Default percentage column per END code. PWHT uses a yes/no column, and Ferrita, like any
    ''' unlisted code, gets none.
    ''' </summary>
    Private Function PctColFallback(codEnd As String) As String
        Select Case If(codEnd, "").Trim().ToUpperInvariant()
            Case "RX", "RT" : Return "RT"
            Case "UT" : Return "UT"
            Case "PM", "MT" : Return "MT"
            Case "LP_FINAL", "PT" : Return "PT"
            Case "PMI" : Return "PMI"
            Case "DUREZAS", "HT" : Return "HT"
            Case "PWHT" : Return "PWHT_Y_N"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' The complete map list used when the config table yields nothing. PWHT has no batch column
    ''' and Ferrita no percentage column, so their rows take the NULL routes in the queries.
    ''' </summary>
    Private Function MapasFallbackLorneRel() As List(Of MapaColEndEp)
        Return New List(Of MapaColEndEp) From {
            New MapaColEndEp With {.CodEnd = "Rx", .ColReport = "RT_Report", .ColFecha = "RT_Date", .ColBatch = "RT_Batch_No", .ColPct = "RT"},
            New MapaColEndEp With {.CodEnd = "UT", .ColReport = "UT_Report", .ColFecha = "UT_Date", .ColBatch = "UT_Batch_No", .ColPct = "UT"},
            New MapaColEndEp With {.CodEnd = "PM", .ColReport = "MT_Report", .ColFecha = "MT_Date", .ColBatch = "MT_Batch_No", .ColPct = "MT"},
            New MapaColEndEp With {.CodEnd = "LP_Final", .ColReport = "PT_Report", .ColFecha = "PT_Date", .ColBatch = "PT_Batch_No", .ColPct = "PT"},
            New MapaColEndEp With {.CodEnd = "PMI", .ColReport = "PMI_Report", .ColFecha = "PMI_Date", .ColBatch = "PMI_Batch_No", .ColPct = "PMI"},
            New MapaColEndEp With {.CodEnd = "Durezas", .ColReport = "HT_Report", .ColFecha = "HT_Date", .ColBatch = "HT_Batch_No", .ColPct = "HT"},
            New MapaColEndEp With {.CodEnd = "PWHT", .ColReport = "PWHT_Report", .ColFecha = "PWHT_Date", .ColBatch = "", .ColPct = "PWHT_Y_N"},
            New MapaColEndEp With {.CodEnd = "Ferrita", .ColReport = "FN_Report", .ColFecha = "FN_Date", .ColBatch = "FN_Batch_No", .ColPct = ""}
        }
    End Function

    ''' <summary>
    ''' In-memory counterpart of SqlCondExcluirEnds for filtering maps. A null filter or a blank
    ''' code excludes nothing.
    ''' </summary>
    Private Function EndExcluido(codEnd As String, f As InformesPorDiaConsultas.FiltroInformesConsulta) As Boolean
        If f Is Nothing OrElse String.IsNullOrWhiteSpace(codEnd) Then Return False
        If Not f.IncluirVisual AndAlso String.Equals(codEnd, "Visual", StringComparison.OrdinalIgnoreCase) Then Return True
        If Not f.IncluirRxAtt AndAlso String.Equals(codEnd, "RxATT", StringComparison.OrdinalIgnoreCase) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Returns the staging table names for the asunto. Each default is replaced only by a non-empty
    ''' value from the asunto's config row, and a failing lookup keeps the defaults.
    ''' </summary>
    Private Function ResolverStaging(idAsunto As Integer) As (csv As String, ids As String)
        Dim csv As String = "DodoM_import_pm25_005_wdump_csv"
        Dim ids As String = "DodoM_import_pm25_005_wdump_ids"
        Try
            Dim t As DataTable = Ejecutar("SELECT tabla_staging_csv, tabla_staging_ids FROM DodoM_asunto_porcentaje_end_config WHERE id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture), 0)
            If t IsNot Nothing AndAlso t.Rows.Count > 0 Then
                Dim c As String = Texto(t.Rows(0), "tabla_staging_csv")
                Dim i As String = Texto(t.Rows(0), "tabla_staging_ids")
                If c <> "" Then csv = c
                If i <> "" Then ids = i
            End If
        Catch
        End Try
        Return (csv, ids)
    End Function

    ''' <summary>
    ''' Returns the highest file id among the asunto's files of type WDUMP, comparing the type code
    ''' trimmed and upper-cased.
    ''' </summary>
    Private Function ResolverIdFicheroWdump(idAsunto As Integer) As Long
        Dim t As DataTable = Ejecutar("SELECT IFNULL(MAX(f.id_fichero_csv), 0) AS id_f FROM dodoM_import_ficheros f INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero WHERE f.id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) & " AND UPPER(TRIM(CONVERT(tf.cod_tipo_fichero USING latin1))) = 'WDUMP'", 0)
        If t Is Nothing OrElse t.Rows.Count = 0 Then Return 0
        Return Convert.ToInt64(t.Rows(0)("id_f"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Columns filled by CargarComparativaPorEnd; the same schema is returned empty on every early
    ''' exit.
    ''' </summary>
    Private Function CrearEsquemaComparativa() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("cod_end", GetType(String))
        t.Columns.Add("nd_req", GetType(Integer))
        t.Columns.Add("nd_ensayadas", GetType(Integer))
        t.Columns.Add("nd_liberadas", GetType(Integer))
        t.Columns.Add("nd_remesa", GetType(Integer))
        t.Columns.Add("nd_pendientes", GetType(Integer))
        t.Columns.Add("ep_req", GetType(Integer))
        t.Columns.Add("ep_con_report", GetType(Integer))
        t.Columns.Add("ep_backlog_aprox", GetType(Integer))
        t.Columns.Add("delta_ensayo", GetType(Integer))
        t.Columns.Add("gap_nd_sin_ep", GetType(Integer))
        t.Columns.Add("gap_ep_sin_nd", GetType(Integer))
        t.Columns.Add("ambos_ok", GetType(Integer))
        t.Columns.Add("rq_sin_fila_wdump", GetType(Integer))
        Return t
    End Function

    ''' <summary>
    ''' Columns of the evolution series filled by AgruparSerieWdumpSelrira.
    ''' </summary>
    Private Function CrearEsquemaSerieWdump() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("periodo", GetType(String))
        t.Columns.Add("periodo_orden", GetType(Date))
        t.Columns.Add("n_producidas", GetType(Integer))
        t.Columns.Add("n_marcadas", GetType(Integer))
        t.Columns.Add("n_ensayadas", GetType(Integer))
        t.Columns.Add("n_remesa_sin", GetType(Integer))
        t.Columns.Add("n_pendientes", GetType(Integer))
        t.Columns.Add("n_arrastre", GetType(Integer))
        t.Columns.Add("n_req_cumul", GetType(Integer))
        t.Columns.Add("n_ensayadas_cumul", GetType(Integer))
        t.Columns.Add("saldo", GetType(Integer))
        t.Columns.Add("n_ensayadas_ep", GetType(Integer))
        t.Columns.Add("n_ensayadas_ep_cumul", GetType(Integer))
        Return t
    End Function

    ''' <summary>
    ''' Columns filled by CargarGapsResumen.
    ''' </summary>
    Private Function CrearEsquemaGaps() As DataTable
        Dim t As New DataTable()
        t.Columns.Add("tipo_gap", GetType(String))
        t.Columns.Add("cod_end", GetType(String))
        t.Columns.Add("n_uniones", GetType(Integer))
        Return t
    End Function

    ''' <summary>
    ''' Accepts a trimmed name that starts with a letter or underscore and continues with letters,
    ''' digits or underscores; blank is rejected. It is checked before any column or table name is
    ''' spliced into SQL.
    ''' </summary>
    Private Function EsIdentSeguro(nombre As String) As Boolean
        If String.IsNullOrWhiteSpace(nombre) Then Return False
        Return Text.RegularExpressions.Regex.IsMatch(nombre.Trim(), "^[A-Za-z_][A-Za-z0-9_]*$")
    End Function

    ''' <summary>
    ''' Runs on the caller's connection, which is required to see the session's temporary table.
    ''' Errors propagate to the caller.
    ''' </summary>
    Private Function EjecutarEn(cnx As MySqlConnection, sql As String) As DataTable
        Dim dt As New DataTable()
        Using cmd As New MySqlCommand(sql, cnx)
            cmd.CommandTimeout = TimeoutSeg
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>
    ''' Same as EjecutarEn, with both date parameters bound as dates without time.
    ''' </summary>
    Private Function EjecutarFechasEn(cnx As MySqlConnection, sql As String, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable()
        Using cmd As New MySqlCommand(sql, cnx)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@fecha_desde", desde.Date)
            cmd.Parameters.AddWithValue("@fecha_hasta", hasta.Date)
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    Private Function Ejecutar(sql As String, idFichero As Long) As DataTable
        Dim dt As New DataTable()
        Dim conex As New Conexion(Nothing)
        Try
            conex.SuspenderAutoCierreConexion()
            If Not conex.IsOpen() Then conex.AbrirConexion(False)
            If conex.conexion Is Nothing OrElse Not conex.IsOpen() Then
                Throw New InvalidOperationException("No se pudo abrir MySQL.")
            End If

            Using cmd As New MySqlCommand(sql, conex.conexion)
                cmd.CommandTimeout = TimeoutSeg
                If idFichero > 0 AndAlso sql.IndexOf("@id_fichero", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    cmd.Parameters.AddWithValue("@id_fichero", idFichero)
                End If
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            conex.ReanudarAutoCierreConexion()
            conex.CerrarConexion()
        End Try
        Return dt
    End Function

    Private Function EjecutarFechas(sql As String, idFichero As Long, desde As Date, hasta As Date) As DataTable
        Dim dt As New DataTable()
        Dim conex As New Conexion(Nothing)
        Try
            conex.SuspenderAutoCierreConexion()
            If Not conex.IsOpen() Then conex.AbrirConexion(False)
            If conex.conexion Is Nothing OrElse Not conex.IsOpen() Then
                Throw New InvalidOperationException("No se pudo abrir MySQL.")
            End If

            Using cmd As New MySqlCommand(sql, conex.conexion)
                cmd.CommandTimeout = TimeoutSeg
                cmd.Parameters.AddWithValue("@id_fichero", idFichero)
                cmd.Parameters.AddWithValue("@fecha_desde", desde.Date)
                cmd.Parameters.AddWithValue("@fecha_hasta", hasta.Date)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            conex.ReanudarAutoCierreConexion()
            conex.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns 0 for a null row, a missing column or DBNull. Convert.ToInt32 also accepts the
    ''' BIGINT and DECIMAL values that COUNT and SUM return.
    ''' </summary>
    Private Function LeerInt(r As DataRow, col As String) As Integer
        If r Is Nothing OrElse Not r.Table.Columns.Contains(col) OrElse r.IsNull(col) Then Return 0
        Return Convert.ToInt32(r(col), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns "" for a null row, a missing column or DBNull, and the trimmed text otherwise.
    ''' </summary>
    Private Function Texto(r As DataRow, col As String) As String
        If r Is Nothing OrElse Not r.Table.Columns.Contains(col) OrElse r.IsNull(col) Then Return ""
        Return Convert.ToString(r(col), CultureInfo.InvariantCulture).Trim()
    End Function
End Module
