' Records production dates (stages such as need, received, sent, tack-welded and welded) for the
' pieces of a support, and keeps a per-support consolidated date for each stage.
' AplicarFechaPiezas writes or soft-deletes the per-piece rows inside one transaction,
' recalculates the consolidated row on that same connection, and commits. For the tack-welded and
' welded stages it then copies the consolidated date to the linked union on a separate connection
' without a transaction. The private helpers in the two "cnx compartida" regions expect an
' already-open Conexion and attach its transaction to each command they run.
Imports MySqlConnector

Public Module SoporteProduccion

    ''' <summary>
    ''' Stage ids, matched against id_soporte_fechas in the consolidated table and against
    ''' id_despiece_fechas in the per-piece table. Only Punteado and Soldado get special handling
    ''' below.
    ''' </summary>
    Public Const IdFechaNecesidad As Integer = 1
    Public Const IdFechaRecibido As Integer = 2
    Public Const IdFechaEnviado As Integer = 3
    Public Const IdFechaPunteado As Integer = 4
    Public Const IdFechaSoldado As Integer = 5

    ''' <summary>
    ''' Outcome of AplicarFechaPiezas. Exito is set only after the commit, so a post-commit warning
    ''' in Mensaje can coexist with Exito = True.
    ''' </summary>
    Public Class ResultadoProduccion
        Public Property Exito As Boolean
        Public Property Mensaje As String = ""
        Public Property PiezasAfectadas As Integer
    End Class

    ''' <summary>
    ''' Sets (borrar = False) or soft-deletes (borrar = True) the date of stage idSoporteFechas on
    ''' each listed piece, then rebuilds the support's consolidated date for that stage. Any
    ''' exception before the commit rolls back every piece change and becomes the returned message,
    ''' with Exito left False. fecha is ignored when borrar is True.
    ''' </summary>
    Public Function AplicarFechaPiezas(idSoporte As Integer, idSoporteFechas As Integer,
                                       idDespieces As IEnumerable(Of Integer), fecha As Date,
                                       authId As String, borrar As Boolean, idAsunto As Integer) _
            As ResultadoProduccion
        Dim res As New ResultadoProduccion()
        ' Returns with Exito False and no database access; non-positive ids are never valid keys
        ' here.
        If idSoporte <= 0 OrElse idSoporteFechas <= 0 Then
            res.Mensaje = "Parámetros inválidos."
            Return res
        End If

        ' Drops non-positive ids and duplicates, so input [3, 0, 3, -1, 7] becomes [3, 7] and each
        ' piece is written once.
        Dim lista As List(Of Integer) = idDespieces.Where(Function(x) x > 0).Distinct().ToList()
        If lista.Count = 0 Then
            res.Mensaje = "No hay piezas válidas (guarde el despiece antes de registrar producción)."
            Return res
        End If

        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            ' Everything up to CommitTransaction shares this transaction. The helpers rely on
            ' AttachTrans to enlist their commands in it.
            cnx.BeginTransaction()

            For Each idDespiece In lista
                ' Pieces that are not active rows of this support are skipped silently and not
                ' counted in PiezasAfectadas.
                If Not PiezaPerteneceSoporte(cnx, idDespiece, idSoporte) Then Continue For

                If borrar Then
                    SoftDeleteDespieceFecha(cnx, idDespiece, idSoporteFechas, authId)
                Else
                    UpsertDespieceFecha(cnx, idDespiece, idSoporteFechas, fecha, authId)
                End If
                ' Counts each piece that passed the membership check, even when the soft-delete or
                ' update matched no row.
                res.PiezasAfectadas += 1
            Next

            ' Runs once after all pieces, so the consolidated row reflects the final per-piece
            ' state inside the same transaction.
            RecalcConsolidadoInterno(cnx, idSoporte, idSoporteFechas, authId)

            ' The union sync only happens when a date was set for the tack-welded or welded stage
            ' and a consolidated row still exists after the recalculation. For welded, that means
            ' every piece must now have a date.
            Dim fechaPara_union As Date? = Nothing
            If Not borrar Then
                If idSoporteFechas = IdFechaPunteado OrElse idSoporteFechas = IdFechaSoldado Then
                    fechaPara_union = ObtenerFechaConsolidadaActiva(cnx, idSoporte, idSoporteFechas)
                End If
            End If

            ' The commit happens before the sync, so a sync failure cannot undo the support's
            ' dates.
            cnx.CommitTransaction()
            res.Exito = True
            res.Mensaje = If(borrar, "Fechas eliminadas correctamente.", "Producción registrada correctamente.")

            If fechaPara_union.HasValue Then
                Try
                    SyncUnionVinculada(idSoporte, idSoporteFechas, fechaPara_union.Value, authId, idAsunto)
                Catch ex As Exception
                    ' A sync failure keeps Exito True and only appends a warning to the success
                    ' message.
                    res.Mensaje &= vbCrLf & "Aviso: fechas del soporte guardadas, pero falló la sync con la unión — " & ex.Message
                End Try
            End If

        Catch ex As Exception
            ' Only reachable for failures before or during the commit, because the sync has its
            ' own Try.
            cnx.RollbackTransaction()
            res.Mensaje = ex.Message
        Finally
            cnx.CerrarConexion()
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Returns stage id → consolidated date (time part dropped) for the support's active
    ''' consolidated rows. It opens its own connection and uses no transaction. The result is empty
    ''' for a non-positive id.
    ''' </summary>
    Public Function ObtenerFechasConsolidadas(idSoporte As Integer) As Dictionary(Of Integer, Date)
        Dim dic As New Dictionary(Of Integer, Date)
        If idSoporte <= 0 Then Return dic

        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("SELECT id_soporte_fechas, f_etapa FROM DodoM_soportes_fechas_datos WHERE f_eliminar IS NULL AND id_soporte = @s", cnx.conexion)
                cmd.Parameters.AddWithValue("@s", idSoporte)
                Using dr As MySqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        If Not dr.IsDBNull(1) Then
                            ' A NULL date leaves that stage out of the dictionary. If two active
                            ' rows share a stage, the one read last wins.
                            dic(Convert.ToInt32(dr.GetValue(0))) = dr.GetDateTime(1).Date
                        End If
                    End While
                End Using
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
        Return dic
    End Function

    ''' <summary>
    ''' Counts the support's active pieces on a fresh connection. It returns 0 for a non-positive id
    ''' without querying.
    ''' </summary>
    Public Function ContarPiezasSoporte(idSoporte As Integer) As Integer
        If idSoporte <= 0 Then Return 0
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM DodoM_soportes_despiece WHERE f_eliminar IS NULL AND id_soporte = @s", cnx.conexion)
                cmd.Parameters.AddWithValue("@s", idSoporte)
                Return Convert.ToInt32(cmd.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture)
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Function


#Region "Consolidado (cnx compartida ya abierta)"

    ''' <summary>
    ''' MySqlConnector rejects a command on a connection with an active transaction unless the
    ''' command's Transaction is set. Every helper that runs inside AplicarFechaPiezas calls this
    ''' first.
    ''' </summary>
    Private Sub AttachTrans(cmd As MySqlCommand, cnx As Conexion)
        If cnx.myTrans IsNot Nothing Then cmd.Transaction = cnx.myTrans
    End Sub

    ''' <summary>
    ''' Derives whether the stage is complete for the support and then inserts, updates or
    ''' soft-deletes its single active consolidated row. The date written is always the latest
    ''' active piece date for that stage.
    ''' </summary>
    Private Sub RecalcConsolidadoInterno(cnx As Conexion, idSoporte As Integer, idSoporteFechas As Integer, authId As String)
        Dim totalPiezas As Integer = ContarPiezasSoporteConCnx(cnx, idSoporte)
        Dim fechaMax As Date? = ObtenerMaxFechaDespiece(cnx, idSoporte, idSoporteFechas)
        Dim piezasConFecha As Integer = ContarPiezasConFecha(cnx, idSoporte, idSoporteFechas)

        Dim estado As Boolean
        ' Welded counts as done only when every active piece has a date. With 4 pieces and 3
        ' dated, estado is False and any consolidated row is soft-deleted.
        If idSoporteFechas = IdFechaSoldado Then
            estado = (totalPiezas > 0 AndAlso piezasConFecha = totalPiezas AndAlso fechaMax.HasValue)
        Else
            ' Any other stage counts as done once at least one piece is dated. With one piece
            ' dated on day D1 and another on a later day D2, the consolidated date becomes D2.
            estado = (piezasConFecha > 0 AndAlso fechaMax.HasValue)
        End If

        Dim idCons As Integer = ObtenerIdConsolidadoActivo(cnx, idSoporte, idSoporteFechas)

        ' When the stage is not complete, an existing consolidated row is retired; with no row
        ' there is nothing to do.
        If Not estado Then
            If idCons > 0 Then SoftDeleteConsolidado(cnx, idCons, authId)
            Return
        End If

        ' Reuses the active row so there stays one active consolidated row per support and stage;
        ' otherwise it creates one, stamped with authId.
        If idCons > 0 Then
            Using cmd As New MySqlCommand("UPDATE DodoM_soportes_fechas_datos SET f_etapa = @f WHERE id_soporte_fechas_datos = @id AND f_eliminar IS NULL", cnx.conexion)
                AttachTrans(cmd, cnx)
                cmd.Parameters.AddWithValue("@f", fechaMax.Value)
                cmd.Parameters.AddWithValue("@id", idCons)
                cmd.ExecuteNonQuery()
            End Using
        Else
            Using cmd As New MySqlCommand("INSERT INTO DodoM_soportes_fechas_datos (id_soporte, id_soporte_fechas, f_etapa, e_crear, f_crear) VALUES (@s, @fch, @f, @e, NOW())", cnx.conexion)
                AttachTrans(cmd, cnx)
                cmd.Parameters.AddWithValue("@s", idSoporte)
                cmd.Parameters.AddWithValue("@fch", idSoporteFechas)
                cmd.Parameters.AddWithValue("@f", fechaMax.Value)
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Same count as ContarPiezasSoporte, but on the caller's open connection and transaction, so
    ''' it sees pieces changed earlier in it.
    ''' </summary>
    Private Function ContarPiezasSoporteConCnx(cnx As Conexion, idSoporte As Integer) As Integer
        Using cmd As New MySqlCommand("SELECT COUNT(*) FROM DodoM_soportes_despiece WHERE f_eliminar IS NULL AND id_soporte = @s", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@s", idSoporte)
            Return Convert.ToInt32(cmd.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Counts distinct pieces with an active date for the stage. The join excludes soft-deleted
    ''' pieces, and DISTINCT keeps duplicate date rows for one piece from counting twice.
    ''' </summary>
    Private Function ContarPiezasConFecha(cnx As Conexion, idSoporte As Integer, idSoporteFechas As Integer) As Integer
        Using cmd As New MySqlCommand("SELECT COUNT(DISTINCT fd.id_despiece) " &
                                      "FROM DodoM_soportes_fechas_datos_despiece fd " &
                                      "INNER JOIN DodoM_soportes_despiece d ON d.id_despiece = fd.id_despiece AND d.f_eliminar IS NULL " &
                                      "WHERE fd.f_eliminar IS NULL AND d.id_soporte = @s AND fd.id_despiece_fechas = @f", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@s", idSoporte)
            cmd.Parameters.AddWithValue("@f", idSoporteFechas)
            Return Convert.ToInt32(cmd.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Latest active per-piece date for the stage among active pieces, with the time dropped. MAX
    ''' over no rows yields NULL, which becomes Nothing.
    ''' </summary>
    Private Function ObtenerMaxFechaDespiece(cnx As Conexion, idSoporte As Integer, idSoporteFechas As Integer) As Date?
        Using cmd As New MySqlCommand("SELECT MAX(fd.f_etapa) " &
                                      "FROM DodoM_soportes_fechas_datos_despiece fd " &
                                      "INNER JOIN DodoM_soportes_despiece d ON d.id_despiece = fd.id_despiece AND d.f_eliminar IS NULL " &
                                      "WHERE fd.f_eliminar IS NULL AND d.id_soporte = @s AND fd.id_despiece_fechas = @f", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@s", idSoporte)
            cmd.Parameters.AddWithValue("@f", idSoporteFechas)
            Dim o = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing for no row and DBNull for a NULL value; both mean no
            ' date.
            If o Is Nothing OrElse o Is DBNull.Value Then Return Nothing
            Return Convert.ToDateTime(o, System.Globalization.CultureInfo.InvariantCulture).Date
        End Using
    End Function

    ''' <summary>
    ''' Reads the consolidated date just written by RecalcConsolidadoInterno within the transaction.
    ''' It returns Nothing if that step soft-deleted the row.
    ''' </summary>
    Private Function ObtenerFechaConsolidadaActiva(cnx As Conexion, idSoporte As Integer, idSoporteFechas As Integer) As Date?
        Using cmd As New MySqlCommand("SELECT f_etapa FROM DodoM_soportes_fechas_datos " &
                                      "WHERE f_eliminar IS NULL AND id_soporte = @s AND id_soporte_fechas = @f LIMIT 1", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@s", idSoporte)
            cmd.Parameters.AddWithValue("@f", idSoporteFechas)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return Nothing
            Return Convert.ToDateTime(o, System.Globalization.CultureInfo.InvariantCulture).Date
        End Using
    End Function

    ''' <summary>
    ''' Returns the id of the active consolidated row for the support and stage, or -1 when none
    ''' exists. Callers treat any value ≤ 0 as absent.
    ''' </summary>
    Private Function ObtenerIdConsolidadoActivo(cnx As Conexion, idSoporte As Integer, idSoporteFechas As Integer) As Integer
        Using cmd As New MySqlCommand("SELECT id_soporte_fechas_datos FROM DodoM_soportes_fechas_datos " &
                                      "WHERE f_eliminar IS NULL AND id_soporte = @s AND id_soporte_fechas = @f LIMIT 1", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@s", idSoporte)
            cmd.Parameters.AddWithValue("@f", idSoporteFechas)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return -1
            Return Convert.ToInt32(o, System.Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Soft delete: stamps the deletion time and user, and the f_eliminar IS NULL guard keeps an
    ''' earlier deletion stamp intact.
    ''' </summary>
    Private Sub SoftDeleteConsolidado(cnx As Conexion, idConsolidado As Integer, authId As String)
        Using cmd As New MySqlCommand("UPDATE DodoM_soportes_fechas_datos SET f_eliminar = NOW(), e_eliminar = @e " &
                                      "WHERE id_soporte_fechas_datos = @id AND f_eliminar IS NULL", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@e", authId)
            cmd.Parameters.AddWithValue("@id", idConsolidado)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

#Region "Despiece (cnx compartida ya abierta)"

    ''' <summary>
    ''' Guards AplicarFechaPiezas against ids from another support or soft-deleted pieces. SELECT 1
    ''' returns Nothing when no row matches.
    ''' </summary>
    Private Function PiezaPerteneceSoporte(cnx As Conexion, idDespiece As Integer, idSoporte As Integer) As Boolean
        Using cmd As New MySqlCommand("SELECT 1 FROM DodoM_soportes_despiece WHERE id_despiece = @d AND id_soporte = @s AND f_eliminar IS NULL LIMIT 1", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@d", idDespiece)
            cmd.Parameters.AddWithValue("@s", idSoporte)
            Return cmd.ExecuteScalar() IsNot Nothing
        End Using
    End Function

    ''' <summary>
    ''' Looks up the piece's active date row for the stage, then overwrites its date or inserts a
    ''' new row. e_crear is written only on insert; an update keeps the original creator.
    ''' </summary>
    Private Sub UpsertDespieceFecha(cnx As Conexion, idDespiece As Integer, idSoporteFechas As Integer, fecha As Date, authId As String)
        Dim idDatosDespiece As Integer = -1
        Using cmd As New MySqlCommand("SELECT id_despiece_fechas_datos FROM DodoM_soportes_fechas_datos_despiece " &
                                      "WHERE f_eliminar IS NULL AND id_despiece = @d AND id_despiece_fechas = @f LIMIT 1", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@d", idDespiece)
            cmd.Parameters.AddWithValue("@f", idSoporteFechas)
            Dim o = cmd.ExecuteScalar()
            If o IsNot Nothing AndAlso o IsNot DBNull.Value Then
                idDatosDespiece = Convert.ToInt32(o, System.Globalization.CultureInfo.InvariantCulture)
            End If
        End Using

        ' The lookup leaves -1 when no active row exists, which sends control to the insert
        ' branch.
        If idDatosDespiece > 0 Then
            Using cmd As New MySqlCommand("UPDATE DodoM_soportes_fechas_datos_despiece SET f_etapa = @fecha WHERE id_despiece_fechas_datos = @id", cnx.conexion)
                AttachTrans(cmd, cnx)
                cmd.Parameters.AddWithValue("@fecha", fecha)
                cmd.Parameters.AddWithValue("@id", idDatosDespiece)
                cmd.ExecuteNonQuery()
            End Using
        Else
            Using cmd As New MySqlCommand("INSERT INTO DodoM_soportes_fechas_datos_despiece (id_despiece, id_despiece_fechas, f_etapa, e_crear, f_crear) VALUES (@d, @f, @fecha, @e, NOW())", cnx.conexion)
                AttachTrans(cmd, cnx)
                cmd.Parameters.AddWithValue("@d", idDespiece)
                cmd.Parameters.AddWithValue("@f", idSoporteFechas)
                cmd.Parameters.AddWithValue("@fecha", fecha)
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Retires every active date row of the piece for this stage, not just one. With no active row
    ''' it changes nothing and raises no error.
    ''' </summary>
    Private Sub SoftDeleteDespieceFecha(cnx As Conexion, idDespiece As Integer, idSoporteFechas As Integer, authId As String)
        Using cmd As New MySqlCommand("UPDATE DodoM_soportes_fechas_datos_despiece SET f_eliminar = NOW(), e_eliminar = @e " &
                                      "WHERE f_eliminar IS NULL AND id_despiece = @d AND id_despiece_fechas = @f", cnx.conexion)
            AttachTrans(cmd, cnx)
            cmd.Parameters.AddWithValue("@e", authId)
            cmd.Parameters.AddWithValue("@d", idDespiece)
            cmd.Parameters.AddWithValue("@f", idSoporteFechas)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region


#Region "Sync con Unión vinculada"

    ''' <summary>
    ''' Pushes a tack-welded or welded date to the union linked to the support. It first updates the
    ''' union's fabrication state through Funciones, then inserts or fills the union's production
    ''' row. Any exception here propagates to AplicarFechaPiezas, which turns it into a warning.
    ''' </summary>
    Private Sub SyncUnionVinculada(idSoporte As Integer, idSoporteFechas As Integer,
                                   fecha As Date, authId As String, idAsunto As Integer)
        Dim idUnion As Integer = SoporteAsignacion.ObtenerIdUnionVinculada(idSoporte)
        If idUnion <= 0 Then Return

        Dim codEmpleado As Integer = 0
        ' authId doubles as the employee code. A non-numeric value leaves codEmpleado at 0, which
        ' the insert stores as NULL and the update never writes.
        Integer.TryParse(authId, System.Globalization.NumberStyles.Integer,
                         System.Globalization.CultureInfo.InvariantCulture, codEmpleado)

        ' Any stage other than Punteado maps to Soldado. Callers only reach here with those two
        ' stages.
        Dim idEstadoFab As Integer = If(idSoporteFechas = IdFechaPunteado, CInt(Funciones.enum_estado_fab.Punteado), CInt(Funciones.enum_estado_fab.Soldado))
        Dim lista As New List(Of String) From {idUnion.ToString(System.Globalization.CultureInfo.InvariantCulture)}
        Dim auxiliar As New Funciones(CStr(idAsunto), authId, "0")
        ' The union id goes as a one-element string list, and the date is formatted yyyy-MM-dd
        ' with the invariant culture so the text does not depend on the machine's locale.
        auxiliar.añadir_estado_uniones("update", lista, idEstadoFab, "id_estado_fabricacion", fecha.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))

        ' A new connection without a transaction: these writes are independent of the
        ' already-committed support changes.
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            ' Values ≤ 0 mean the union has no active production row yet.
            Dim idProd As Integer = ObtenerIdProduccionUnion(cnx, idUnion)
            If idProd <= 0 Then
                InsertProduccionUnion(cnx, idUnion, idSoporteFechas, fecha, codEmpleado, authId, idAsunto)
            Else
                UpdateProduccionUnion(cnx, idProd, idUnion, idSoporteFechas, fecha, codEmpleado, authId, idAsunto)
            End If
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Runs without AttachTrans because the sync connection has no transaction.
    ''' </summary>
    Private Function ObtenerIdProduccionUnion(cnx As Conexion, idUnion As Integer) As Integer
        Using cmd As New MySqlCommand("SELECT id_datos_produccion_union FROM gstpr_wm_datos_produccion_union WHERE f_eliminar IS NULL AND id_union = @u LIMIT 1", cnx.conexion)
            cmd.Parameters.AddWithValue("@u", idUnion)
            Dim o = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return -1
            Return Convert.ToInt32(o, System.Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Creates the union's production row with only the fields of the given stage. Any other stage
    ''' inserts nothing.
    ''' </summary>
    Private Sub InsertProduccionUnion(cnx As Conexion, idUnion As Integer, idSoporteFechas As Integer, fecha As Date, codEmpleado As Integer, authId As String, idAsunto As Integer)
        If idSoporteFechas = IdFechaPunteado Then
            Using cmd As New MySqlCommand("INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_punteado, punteado1, e_crear, f_crear) VALUES (@u, @f, @emp, @e, NOW())", cnx.conexion)
                cmd.Parameters.AddWithValue("@u", idUnion)
                cmd.Parameters.AddWithValue("@f", fecha)
                ' A zero employee code is stored as NULL rather than 0.
                cmd.Parameters.AddWithValue("@emp", If(codEmpleado > 0, CType(codEmpleado, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        ElseIf idSoporteFechas = IdFechaSoldado Then
            ' The WPS lookup needs a welder code. Without one, idWps is -1 and the column is
            ' stored as NULL.
            Dim idWps As Integer = ResolverWpsUnion(cnx, idUnion, codEmpleado, fecha, idAsunto)
            Using cmd As New MySqlCommand("INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_soldado, soldador1, wps, e_crear, f_crear) VALUES (@u, @f, @sold, @wps, @e, NOW())", cnx.conexion)
                cmd.Parameters.AddWithValue("@u", idUnion)
                cmd.Parameters.AddWithValue("@f", fecha)
                cmd.Parameters.AddWithValue("@sold", If(codEmpleado > 0, CType(codEmpleado, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@wps", If(idWps > 0, CType(idWps, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Fills only empty fields of the existing production row and never overwrites recorded data.
    ''' </summary>
    Private Sub UpdateProduccionUnion(cnx As Conexion, idProd As Integer, idUnion As Integer, idSoporteFechas As Integer, fecha As Date, codEmpleado As Integer, authId As String, idAsunto As Integer)
        If idSoporteFechas = IdFechaPunteado Then
            ' A field counts as empty when it is NULL, ≤ 0, or a date with year ≤ 1. The WHERE
            ' clause updates the row, including the e_crear/f_crear stamp, only when at least one
            ' field would change. Example: with fecha_punteado already set, punteado1 NULL and
            ' @emp = 0, no row is touched.
            Using cmd As New MySqlCommand("UPDATE gstpr_wm_datos_produccion_union SET " &
                                          "fecha_punteado = CASE WHEN fecha_punteado IS NULL OR YEAR(fecha_punteado) <= 1 THEN @f ELSE fecha_punteado END, " &
                                          "punteado1 = CASE WHEN (punteado1 IS NULL OR punteado1 <= 0) AND @emp > 0 THEN @emp ELSE punteado1 END, " &
                                          "e_crear = @e, f_crear = NOW() WHERE id_datos_produccion_union = @id AND f_eliminar IS NULL " &
                                          "AND ((fecha_punteado IS NULL OR YEAR(fecha_punteado) <= 1) OR ((punteado1 IS NULL OR punteado1 <= 0) AND @emp > 0))", cnx.conexion)
                cmd.Parameters.AddWithValue("@f", fecha)
                cmd.Parameters.AddWithValue("@emp", codEmpleado)
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.Parameters.AddWithValue("@id", idProd)
                cmd.ExecuteNonQuery()
            End Using
        ElseIf idSoporteFechas = IdFechaSoldado Then
            ' The WPS id is resolved before the update so it can fill an empty wps column. A -1
            ' result fails the @wps > 0 test and leaves wps alone.
            Dim idWps As Integer = ResolverWpsUnion(cnx, idUnion, codEmpleado, fecha, idAsunto)
            Using cmd As New MySqlCommand("UPDATE gstpr_wm_datos_produccion_union SET " &
                                          "fecha_soldado = CASE WHEN fecha_soldado IS NULL OR YEAR(fecha_soldado) <= 1 THEN @f ELSE fecha_soldado END, " &
                                          "soldador1 = CASE WHEN (soldador1 IS NULL OR soldador1 <= 0) AND @sold > 0 THEN @sold ELSE soldador1 END, " &
                                          "wps = CASE WHEN (wps IS NULL OR wps <= 0) AND @wps > 0 THEN @wps ELSE wps END, " &
                                          "e_crear = @e, f_crear = NOW() WHERE id_datos_produccion_union = @id AND f_eliminar IS NULL " &
                                          "AND ((fecha_soldado IS NULL OR YEAR(fecha_soldado) <= 1)   OR ((soldador1 IS NULL OR soldador1 <= 0) AND @sold > 0)   OR ((wps IS NULL OR wps <= 0) AND @wps > 0))", cnx.conexion)
                cmd.Parameters.AddWithValue("@f", fecha)
                cmd.Parameters.AddWithValue("@sold", codEmpleado)
                cmd.Parameters.AddWithValue("@wps", idWps)
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.Parameters.AddWithValue("@id", idProd)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Asks the stored procedure for the WPS matching union, welder, date and the fixed process
    ''' string, and returns -1 when nothing usable comes back.
    ''' </summary>
    Private Function ResolverWpsUnion(cnx As Conexion, idUnion As Integer, codSoldador As Integer, fecha As Date, idAsunto As Integer) As Integer
        ' Without a welder code it returns immediately and skips the procedure call.
        If codSoldador <= 0 Then Return -1
        Dim proceso As String = "SMAW"
        Try
            Using cmd As New MySqlCommand("CALL sp_validar_wps_soldador_union(@u, @sold, @f, @proc, NULL)", cnx.conexion)
                cmd.Parameters.AddWithValue("@u", idUnion)
                cmd.Parameters.AddWithValue("@sold", codSoldador)
                cmd.Parameters.AddWithValue("@f", fecha.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture))
                cmd.Parameters.AddWithValue("@proc", proceso)
                Using dr As MySqlDataReader = cmd.ExecuteReader()
                    ' Only the first result row is read. Its columns are scanned by name, so the
                    ' column order returned by the procedure does not matter.
                    If dr.Read() AndAlso dr.FieldCount > 0 Then
                        For i As Integer = 0 To dr.FieldCount - 1
                            If String.Equals(dr.GetName(i), "id_wps", StringComparison.OrdinalIgnoreCase) AndAlso Not dr.IsDBNull(i) Then
                                Dim v As Integer = 0
                                Integer.TryParse(Convert.ToString(dr.GetValue(i), System.Globalization.CultureInfo.InvariantCulture), v)
                                If v > 0 Then Return v
                            End If
                        Next
                    End If
                End Using
            End Using
        Catch
        End Try
        ' Reached when the procedure yields no positive id_wps, and after any exception, which the
        ' empty Catch discards.
        Return -1
    End Function

#End Region

End Module
