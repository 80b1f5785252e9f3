' Persists spool release state per tramo. Per-segment summaries are built from the END marking
' pivot, and each segment's isometric|spool pair is mapped to a tramo id. A stored procedure is
' then called per segment with a zone, two stage ids and two completion flags.
' EjecutarBackfillAsunto covers a whole asunto, while RecalcularTramosDesdeUniones narrows the
' work to the tramos of given unions. Both funnel into PersistirDesdeIndice, which either works
' inside the caller's connection and transaction or opens and closes its own.
' CargarMapaTramosAsunto supplies its lookup map.
Imports System.Globalization
Imports MySqlConnector

Public Module SpoolLiberacionRecalc

    '' ----------------------------------------------------------------------------
    '' CONSTANTES DE ETAPAS DE LIBERACION
    '' ----------------------------------------------------------------------------
    Public Const ECrearAutoLiberado As Integer = 1000

    ''' <summary>
    ''' Stage ids come in pairs chosen per segment in PersistirDesdeIndice: 22 and 23 for segments
    ''' normalized to "Taller", 24 and 25 for "Campo".
    ''' </summary>
    Public Const IdEtapaLibPinturaTaller As Integer = 22
    Public Const IdEtapaLibEndsTaller As Integer = 23
    Public Const IdEtapaLibPinturaCampo As Integer = 24
    Public Const IdEtapaLibEndsCampo As Integer = 25

    ''' <summary>
    ''' Each non-null index entry, once the loop is reached, increments exactly one of
    ''' SegmentosProcesados, SegmentosOmitidos or Errores. TramosProcesados counts distinct tramos
    ''' with at least one successful call.
    ''' </summary>
    Public Class ResultadoPersistencia
        Public SegmentosProcesados As Integer
        Public TramosProcesados As Integer
        Public SegmentosOmitidos As Integer
        Public Errores As Integer
    End Class

    ''' <summary>
    ''' Ejecuta el backfill de spool liberado para un asunto dado, construyendo el índice
    ''' y persistiéndolo en gs_data_eng_tramos_etapas.
    ''' </summary>
    Public Function EjecutarBackfillAsunto(idAsunto As Integer,
                                           Optional soloIsos As HashSet(Of String) = Nothing,
                                           Optional conn As MySqlConnection = Nothing,
                                           Optional trans As MySqlTransaction = Nothing,
                                           Optional ctxCod As String = "BACKFILL_LIB") As ResultadoPersistencia
        ' Invalid ids return a result with all counters at zero.
        If idAsunto <= 0 Then Return New ResultadoPersistencia()
        ' The pivot and the END codes are loaded for the whole asunto, with no union filter.
        Dim dt = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndAsuntoCompleto(idAsunto, Nothing)
        Dim codEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
        Dim indice = PorcentajeEndSpoolLiberacion.ConstruirIndiceDesdePivot(dt, codEnds, True, idAsunto)
        Debug.WriteLine($"[Backfill id_asunto={idAsunto}] indice segs={If(indice Is Nothing, 0, indice.Count)}")

        ' No tramo filter is passed here. The caller's conn and trans are forwarded, so the
        ' backfill can run inside an outer transaction.
        Dim res = PersistirDesdeIndice(indice, idAsunto, soloIsos, Nothing, conn, trans, ctxCod)

        Debug.WriteLine($"[Backfill {idAsunto}] segs={indice?.Count} proc={res.SegmentosProcesados} omit={res.SegmentosOmitidos} err={res.Errores}")
        Return res
    End Function

    ''' <summary>
    ''' Recalcula el estado persistido (gs_data_eng_tramos_etapas) para un conjunto
    ''' de uniones, limitado a sus tramos asociados. Usa el pivote de marcaje END
    ''' igual que el backfill.
    ''' </summary>
    Public Sub RecalcularTramosDesdeUniones(idAsunto As Integer, idsUnion As IEnumerable(Of Integer), authId As String)
        ' authId is not used by this method.
        If idAsunto <= 0 OrElse idsUnion Is Nothing Then Exit Sub

        ' Drops non-positive ids and duplicates before the ids are put into the SQL IN list.
        Dim unionesUnicas = idsUnion.Where(Function(x) x > 0).Distinct().ToList()
        If unionesUnicas.Count > 0 Then
            ' Any failure below abandons the recalculation and is passed on to the caller.
            Try
                Dim idsTramo As New HashSet(Of Integer)()
                Dim unionesConTramo As New List(Of Integer)()
                Dim cxTmp As New Conexion(Nothing)
                Dim pivot As DataTable
                Dim endsPivot As List(Of String)

                Try
                    If Not cxTmp.IsOpen Then cxTmp.AbrirConexion(True)
                    ' Expands the given unions to every live, non-annulled union sharing their
                    ' tramo. For example, union 5 in tramo 40 with unions 5, 6 and 7 yields
                    ' unionesConTramo = 5, 6, 7 and idsTramo = {40}. The pivot then covers whole
                    ' tramos, not only the unions passed in.
                    Using cmd As New MySqlCommand("SELECT DISTINCT u2.id_union, u2.id_tramo FROM gstpr_wm_uniones u INNER JOIN gstpr_wm_uniones u2 ON u2.id_tramo = u.id_tramo AND u2.f_eliminar IS NULL AND IFNULL(u2.f_anular,0)=0 WHERE u.id_union IN (" &
                                                  String.Join(",", unionesUnicas.Select(Function(x) x.ToString(CultureInfo.InvariantCulture))) & ") AND u.f_eliminar IS NULL AND u.id_tramo IS NOT NULL", cxTmp.conexion)
                        cmd.CommandTimeout = 120
                        Using idr = cmd.ExecuteReader()
                            While idr.Read()
                                unionesConTramo.Add(Convert.ToInt32(idr("id_union"), CultureInfo.InvariantCulture))
                                idsTramo.Add(Convert.ToInt32(idr("id_tramo"), CultureInfo.InvariantCulture))
                            End While
                        End Using
                    End Using
                Finally
                    ' The temporary connection is closed before the pivot is loaded; the pivot
                    ' loaders and PersistirDesdeIndice open their own.
                    cxTmp.CerrarConexion()
                End Try

                ' Exit Sub inside Try leaves quietly when none of the unions belongs to a tramo.
                If unionesConTramo.Count = 0 OrElse idsTramo.Count = 0 Then Exit Sub

                ' Filtro de tramos/uniones
                pivot = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndPorUniones(idAsunto, unionesConTramo, "", "", "", 0, False, False, Nothing, True)
                If pivot Is Nothing OrElse pivot.Rows.Count = 0 Then Exit Sub

                endsPivot = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
                Dim indicePivot = PorcentajeEndSpoolLiberacion.ConstruirIndiceDesdePivot(pivot, endsPivot, True, idAsunto)
                ' idsTramo restricts persistence, so index segments that map to other tramos are
                ' counted as omitted. No connection or transaction is passed, so persistence opens
                ' a local one.
                PersistirDesdeIndice(indicePivot, idAsunto, Nothing, idsTramo, Nothing, Nothing, "RECALC_LIB_MARCAJE")
            Catch ex As Exception
                Debug.WriteLine("[RecalcularTramosDesdeUniones] " & ex.Message)
                ' A bare Throw rethrows the original exception with its stack trace intact.
                Throw
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Persiste el índice de spool liberado (resúmenes por segmento) en gs_data_eng_tramos_etapas,
    ''' resolviendo tramo a partir de iso|spool para el asunto indicado.
    ''' Si se proporciona conn/trans se reutiliza la misma conexión/transacción del llamador;
    ''' en caso contrario se abre y cierra una conexión local.
    ''' </summary>
    Public Function PersistirDesdeIndice(indice As Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool),
                                         idAsunto As Integer,
                                         Optional soloIsos As HashSet(Of String) = Nothing,
                                         Optional soloTramos As HashSet(Of Integer) = Nothing,
                                         Optional conn As MySqlConnection = Nothing,
                                         Optional trans As MySqlTransaction = Nothing,
                                         Optional ctxCod As String = "RECALC_LIB") As ResultadoPersistencia
        Dim res = New ResultadoPersistencia()
        Dim cx As MySqlConnection

        Dim mapaTramos As Dictionary(Of String, Integer)
        Dim tramosProcesados As HashSet(Of Integer)
        Dim zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto
        Dim f As Conexion = Nothing
        Dim codZonaTaller As String
        Dim codZonaCampo As String

        ' Nothing is read from the database when there is no index or no valid asunto.
        If indice Is Nothing OrElse indice.Count = 0 OrElse idAsunto <= 0 Then Return res

        ' Zonas del asunto: si no hay configuración, mantenemos defaults actuales
        ' F => Campo, S => Taller
        zonas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto)
        ' CodZona1, or "F" when it is missing, goes into codZonaTaller. CodZona2, or "S", goes
        ' into codZonaCampo.
        codZonaTaller = If(zonas Is Nothing OrElse String.IsNullOrWhiteSpace(zonas.CodZona1), "F", zonas.CodZona1.Trim())
        codZonaCampo = If(zonas Is Nothing OrElse String.IsNullOrWhiteSpace(zonas.CodZona2), "S", zonas.CodZona2.Trim())

        ' A connection supplied by the caller is used as is and never closed here, because f stays
        ' Nothing.
        cx = conn
        Try
            If cx Is Nothing Then
                f = New Conexion(Nothing)
                If Not f.IsOpen Then f.AbrirConexion(True)
                cx = f.conexion
            End If

            ' A caller connection that is not open yields an empty result instead of an exception.
            If cx Is Nothing OrElse cx.State <> ConnectionState.Open Then
                Return res
            End If

            ' The map is built once per call, inside the caller's transaction when one is given. A
            ' failure here reaches the outer catch, and zero counters are returned.
            mapaTramos = CargarMapaTramosAsunto(idAsunto, cx, trans)

            tramosProcesados = New HashSet(Of Integer)()
            For Each r In indice.Values
                If r Is Nothing Then Continue For
                Dim sp = If(r.CodSpool, "").Trim()
                ' Blank spool codes and "SP00" (in any case) are skipped and counted as omitted.
                If sp = "" OrElse String.Equals(sp, "SP00", StringComparison.OrdinalIgnoreCase) Then
                    res.SegmentosOmitidos += 1
                    Continue For
                End If
                ' soloIsos is checked against the raw CodIsometrico, without trimming or case
                ' folding, using the set's own comparer. The map key, by contrast, is normalized.
                If soloIsos IsNot Nothing AndAlso Not soloIsos.Contains(r.CodIsometrico) Then
                    res.SegmentosOmitidos += 1
                    Continue For
                End If

                ' The normalized value picks both the zone and the stage pair. "Taller" gets
                ' codZonaCampo with stages 22 and 23, and "Campo" gets codZonaTaller with stages
                ' 24 and 25. Any other value is omitted.
                Dim sCampoTaller = PorcentajeEndSpoolLiberacion.NormalizarCampoTaller(r.CampoTaller)
                Dim zona As String
                Dim pinturaEtapa As Integer
                Dim endsEtapa As Integer
                If String.Equals(sCampoTaller, "Taller", StringComparison.OrdinalIgnoreCase) Then
                    zona = codZonaCampo
                    pinturaEtapa = IdEtapaLibPinturaTaller
                    endsEtapa = IdEtapaLibEndsTaller
                ElseIf String.Equals(sCampoTaller, "Campo", StringComparison.OrdinalIgnoreCase) Then
                    zona = codZonaTaller
                    pinturaEtapa = IdEtapaLibPinturaCampo
                    endsEtapa = IdEtapaLibEndsCampo
                Else
                    res.SegmentosOmitidos += 1
                    Continue For
                End If

                ' Built the same way as the keys in CargarMapaTramosAsunto: iso " a-1 " with spool
                ' "sp01" gives "A-1|SP01".
                Dim claveMapa = (If(r.CodIsometrico, "").Trim() & "|" & sp).ToUpperInvariant()
                Dim idTramo = 0
                ' Segments whose iso|spool has no tramo in this asunto, or maps to a non-positive
                ' id, are omitted.
                If Not mapaTramos.TryGetValue(claveMapa, idTramo) OrElse idTramo <= 0 Then
                    res.SegmentosOmitidos += 1
                    Continue For
                End If

                If soloTramos IsNot Nothing AndAlso Not soloTramos.Contains(idTramo) Then
                    res.SegmentosOmitidos += 1
                    Continue For
                End If

                ' A failing segment only increments Errores and logs, and the loop moves on to the
                ' next segment.
                Try
                    Using cmd As New MySqlCommand("CALL sp_tramo_recalc_etapa_liberado(@t,@z,@ep,@ee,@okr,@oki,@ec,@cod,@det)", cx)
                        ' MySqlConnector requires a command on a connection with an active
                        ' transaction to carry that transaction.
                        If trans IsNot Nothing Then cmd.Transaction = trans
                        cmd.CommandTimeout = 120
                        cmd.Parameters.AddWithValue("@t", idTramo)
                        cmd.Parameters.AddWithValue("@z", zona)
                        cmd.Parameters.AddWithValue("@ep", pinturaEtapa)
                        cmd.Parameters.AddWithValue("@ee", endsEtapa)
                        ' The two completion booleans are sent as 1 or 0.
                        cmd.Parameters.AddWithValue("@okr", If(r.LibRemesaCompleto, 1, 0))
                        cmd.Parameters.AddWithValue("@oki", If(r.LibEndCompleto, 1, 0))
                        cmd.Parameters.AddWithValue("@ec", ECrearAutoLiberado)
                        ' ctxCod is trimmed, or sent as NULL when blank.
                        cmd.Parameters.AddWithValue("@cod", If(String.IsNullOrWhiteSpace(ctxCod), DBNull.Value, CType(ctxCod.Trim(), Object)))
                        cmd.Parameters.AddWithValue("@det", DBNull.Value)
                        cmd.ExecuteNonQuery()
                    End Using
                    res.SegmentosProcesados += 1
                    ' Several segments can share one tramo. Each one causes its own procedure
                    ' call, but the set counts that tramo once.
                    tramosProcesados.Add(idTramo)
                Catch ex As Exception
                    res.Errores += 1
                    Debug.WriteLine($"[PersistirDesdeIndice] Err seg iso={r.CodIsometrico} spool={r.CodSpool}: {ex.Message}")
                End Try
            Next

            ' If the outer catch fires before this line, TramosProcesados stays 0 even though
            ' other counters may already be non-zero.
            res.TramosProcesados = tramosProcesados.Count

        Catch ex As Exception
            Debug.WriteLine("[PersistirDesdeIndice] " & ex.Message)
        Finally
            ' Only a connection opened here is closed. A connection passed in by the caller stays
            ' open.
            If f IsNot Nothing Then f.CerrarConexion()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Maps "ISO|COD_TRAMO" (trimmed, upper-cased invariant) to id_tramo for non-deleted tramos of
    ''' the asunto's non-deleted isometrics. It uses the caller's connection and optional
    ''' transaction and never closes them.
    ''' </summary>
    Private Function CargarMapaTramosAsunto(idAsunto As Integer, cx As MySqlConnection, trans As MySqlTransaction) As Dictionary(Of String, Integer)
        Dim mapa As Dictionary(Of String, Integer)

        ' Ordinal comparison is enough because every key is upper-cased before it is stored and
        ' before it is looked up.
        mapa = New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Using cmd As New MySqlCommand("SELECT i.cod_isometrico, t.cod_tramo, t.id_tramo " &
                                                   "FROM gstpr_wm_tramos t " &
                                                   "INNER JOIN gstpr_wm_isometricos i " &
                                                   "ON i.id_isometrico = t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
                                                   "WHERE t.f_eliminar IS NULL", cx)
            If trans IsNot Nothing Then cmd.Transaction = trans
            cmd.CommandTimeout = 120
            cmd.Parameters.AddWithValue("@a", idAsunto)
            Using idr = cmd.ExecuteReader()
                While idr.Read()
                    Dim iso = Convert.ToString(idr("cod_isometrico"), CultureInfo.InvariantCulture)
                    Dim codTramo = Convert.ToString(idr("cod_tramo"), CultureInfo.InvariantCulture)
                    Dim idTramo = Convert.ToInt32(idr("id_tramo"), CultureInfo.InvariantCulture)
                    ' A Nothing iso becomes "", so the key then starts with "|".
                    If iso Is Nothing Then iso = ""
                    Dim key = (iso.Trim() & "|" & (If(codTramo, "")).Trim()).ToUpperInvariant()
                    ' When two rows produce the same key, the first row read keeps the entry and
                    ' later ones are ignored.
                    If Not mapa.ContainsKey(key) Then mapa(key) = idTramo
                End While
            End Using
        End Using
        Return mapa
    End Function

End Module
