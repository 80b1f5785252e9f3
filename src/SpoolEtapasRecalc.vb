' Asks the database to recalculate planned spool stage dates by calling stored procedures, either
' for one tramo or for one union. The batch entry points parse union ids given as strings. They
' collect the affected tramo ids into a HashSet so each tramo is recalculated once, then hand each
' one to the per-tramo routine. Every database call opens its own Conexion and closes it in
' Finally. Exceptions raised by the database are caught here and do not reach the caller. A
' Nothing authId is sent as "sistema".
Imports System.Globalization
Imports MySqlConnector

Public Module SpoolEtapasRecalc

    ''' <summary>
    ''' Recalcula fechas previstas de etapas spool para todas las uniones de un tramo y las registra en el tramo.
    ''' </summary>
    Public Sub RecalcularPorTramo(idTramo As Integer, authId As String,
                                   Optional motivoCod As String = Nothing,
                                   Optional motivoDetalle As String = Nothing)
        ' Non-positive ids return before any connection is opened.
        If idTramo <= 0 Then Return
        Dim cx As New Conexion(Nothing)
        Try
            If Not cx.IsOpen Then cx.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "CALL sp_tramo_recalc_etapas_zona_f(@p_id_tramo, @p_e_crear, @p_cod, @p_det)",
                cx.conexion)
                cmd.CommandTimeout = 60
                cmd.Parameters.AddWithValue("@p_id_tramo", idTramo)
                ' The two-argument If replaces only Nothing, so an empty authId is passed through
                ' unchanged rather than becoming "sistema".
                cmd.Parameters.AddWithValue("@p_e_crear", If(authId, "sistema"))
                ' Blank or whitespace-only reason codes are sent as SQL NULL and other values are
                ' trimmed. The cast to Object gives both branches of If a common type, because
                ' DBNull and String have none.
                cmd.Parameters.AddWithValue("@p_cod", If(String.IsNullOrWhiteSpace(motivoCod), DBNull.Value, CType(motivoCod.Trim(), Object)))
                cmd.Parameters.AddWithValue("@p_det", If(String.IsNullOrWhiteSpace(motivoDetalle), DBNull.Value, CType(motivoDetalle.Trim(), Object)))
                cmd.ExecuteNonQuery()
            End Using
        Catch
        Finally
            ' Runs whether or not the CALL succeeded, so the connection is released even when the
            ' catch swallowed an error.
            cx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Recalcula fechas previstas de etapas spool para todas las uniones de un tramo (evita procesamiento repetido).
    ''' </summary>
    Public Sub RecalcularPorTramo(idTramo As Integer, authId As String,
                                   tramosYaProcesados As HashSet(Of Integer))
        If idTramo <= 0 Then Return
        ' A set the caller shares across calls acts as a memo. For ids 7, 7, 9 the procedure runs
        ' for 7 and for 9 only. A Nothing set turns deduplication off.
        If tramosYaProcesados IsNot Nothing Then
            If tramosYaProcesados.Contains(idTramo) Then Return
            tramosYaProcesados.Add(idTramo)
        End If
        ' This overload never forwards a reason code or detail.
        RecalcularPorTramo(idTramo, authId, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Recalcula etapas por tramo dado un id de union (opcionalmente con el tramo previo de la union).
    ''' </summary>
    Public Sub RecalcularPorUnion(idUnion As Integer, authId As String, Optional idTramoPrev As Integer = 0)
        If idUnion <= 0 Then Return

        Dim cx As New Conexion(Nothing)
        Try
            If Not cx.IsOpen Then cx.AbrirConexion(True)

            Using cmd As New MySqlCommand(
                "CALL sp_tramo_sync_etapas_zona_f(@p_id_union, @p_e_crear, @p_tramo_prev)",
                cx.conexion)

                cmd.CommandTimeout = 60
                cmd.Parameters.AddWithValue("@p_id_union", idUnion)
                cmd.Parameters.AddWithValue("@p_e_crear", If(authId, "sistema"))
                ' An idTramoPrev of 0 or less is sent as NULL. CObj gives the If branches a common
                ' type.
                cmd.Parameters.AddWithValue("@p_tramo_prev", If(idTramoPrev > 0, CObj(idTramoPrev), DBNull.Value))
                cmd.ExecuteNonQuery()
            End Using

        Catch
            ' Silencioso: evitar romper UI si falla SP
        Finally
            cx.CerrarConexion()
        End Try

    End Sub

    ''' <summary>
    ''' Recalcula fechas previstas de spool en bloque para una colección de uniones.
    ''' </summary>
    Public Sub RecalcularPorUniones(unionIds As IEnumerable(Of String), authId As String,
                                    Optional motivoCod As String = Nothing)
        If unionIds Is Nothing Then Return

        For Each unionIdTxt In unionIds
            Dim idUnion As Integer
            ' Nothing entries become "" and fail to parse. Text such as "1.5" fails too, while
            ' "-3" parses but is rejected by the next check.
            If Integer.TryParse((If(unionIdTxt, "")).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, idUnion) Then
                If idUnion > 0 Then
                    ' One procedure call is made per union, so unions sharing a tramo each trigger
                    ' their own call.
                    RecalcularPorUnion(idUnion, authId)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recalcula etapas spool por tramo dado un id de union (recalculo por tramo evita duplicidades).
    ''' </summary>
    Public Sub RecalcularTramosPorUniones(unionIds As IEnumerable(Of String), authId As String,
                                          Optional motivoCod As String = Nothing)
        If unionIds Is Nothing Then Return
        ' Collecting tramo ids into a set deduplicates them: five unions in the same tramo produce
        ' a single recalculation.
        Dim tramosAProcesar As New HashSet(Of Integer)()
        Dim cx As New Conexion(Nothing)
        Try
            ' One connection serves every lookup in the loop.
            If Not cx.IsOpen Then cx.AbrirConexion(True)
            For Each unionIdTxt In unionIds
                Dim unionId As Integer
                If Integer.TryParse((If(unionIdTxt, "")).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, unionId) AndAlso unionId > 0 Then
                    Using cmd As New MySqlCommand(
                        "SELECT id_tramo FROM gstpr_wm_uniones WHERE id_union=@u AND f_eliminar IS NULL LIMIT 1",
                        cx.conexion)
                        cmd.Parameters.AddWithValue("@u", unionId)
                        Dim result = cmd.ExecuteScalar()
                        ' Unions that are not found, or whose id_tramo is NULL, add nothing.
                        If result IsNot Nothing AndAlso result IsNot DBNull.Value Then
                            Dim idTramo As Integer = Convert.ToInt32(result, CultureInfo.InvariantCulture)
                            If idTramo > 0 Then tramosAProcesar.Add(idTramo)
                        End If
                    End Using
                End If
            Next
        Catch
        Finally
            ' The connection is closed before recalculation starts, because RecalcularPorTramo
            ' opens its own.
            cx.CerrarConexion()
        End Try


        ' If the lookup loop fails partway, the catch ends it and the tramos gathered so far are
        ' still recalculated.
        For Each tid In tramosAProcesar
            RecalcularPorTramo(tid, authId, motivoCod, Nothing)
        Next
    End Sub

    ''' <summary>
    ''' Recalcula etapas spool tras cambio de asignación de spool en Gestion_Uniones (spool edit).
    ''' </summary>
    Public Sub RecalcularPorCambioSpool(unionIds As IEnumerable(Of String),
                                        idTramoAnteriorPorUnion As IDictionary(Of String, Integer),
                                        idTramoNuevo As Integer,
                                        authId As String)

        ' The old tramos and the new tramo go into one set, so both the tramo the unions left and
        ' the one they joined are recalculated, each once.
        Dim tramosAProcesar As New HashSet(Of Integer)()

        ' 1) Tramos anteriores de cada unión
        If unionIds IsNot Nothing AndAlso idTramoAnteriorPorUnion IsNot Nothing Then
            For Each unionIdTxt In unionIds
                Dim unionId As Integer
                If Integer.TryParse((If(unionIdTxt, "")).Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, unionId) Then
                    ' The key is rebuilt from the parsed integer, so an input of " 0012" looks up
                    ' the dictionary key "12".
                    Dim unionKey As String = unionId.ToString(CultureInfo.InvariantCulture)
                    Dim idTramoAnterior As Integer = 0
                    ' Unions absent from the dictionary, or mapped to 0 or less, contribute no old
                    ' tramo.
                    If idTramoAnteriorPorUnion.ContainsKey(unionKey) Then
                        idTramoAnterior = idTramoAnteriorPorUnion(unionKey)
                    End If
                    If idTramoAnterior > 0 Then
                        tramosAProcesar.Add(idTramoAnterior)
                    End If
                End If
            Next
        End If

        ' 2) Tramo nuevo (spool destino)
        If idTramoNuevo > 0 Then
            tramosAProcesar.Add(idTramoNuevo)
        End If

        ' 3) Recalcular
        For Each idTramo In tramosAProcesar
            ' Every tramo here gets the same fixed reason code and detail text.
            RecalcularPorTramo(idTramo, authId, "SPOOL_CAMBIO", "Cambio asignación spool en Gestion_Uniones")
        Next
    End Sub

End Module
