' Keeps track of which union (unión) each support (soporte) is linked to, using table
' DodoM_soportes_union. A link counts as live while its f_eliminar is null, and it is closed by
' stamping f_eliminar and e_eliminar instead of deleting the row. Lookups read the live link from
' either side, AsignarUnion replaces a support's link inside a transaction, and the QuitarVinculo
' subs close links. The auto-matching path lists free unions of the support's isometric and links
' one when the choice is unambiguous; the batch function repeats this for every unlinked support
' of an asunto. Each call opens its own Conexion and closes it in Finally.
Imports MySqlConnector
Imports System.Globalization

Module SoporteAsignacion

    Public Function ObtenerIdUnionVinculada(ByVal idSoporte As Integer) As Integer
        ' -1 si no hay unión vinculada al soporte
        If idSoporte <= 0 Then Return -1
        ' Only a Finally is used here, so query exceptions reach the caller, but the connection is
        ' still closed.
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using com As New MySqlCommand("SELECT id_union FROM DodoM_soportes_union WHERE f_eliminar IS NULL AND id_soporte = @s LIMIT 1", cn.conexion)
                com.Parameters.AddWithValue("@s", idSoporte)
                Dim r = com.ExecuteScalar
                ' Nothing means no live row matched; DBNull means a row exists but its id_union is
                ' null. Both are reported as -1.
                If r Is Nothing OrElse r Is DBNull.Value Then Return -1
                Return Convert.ToInt32(r, CultureInfo.InvariantCulture)
            End Using
        Finally
            cn.CerrarConexion()
        End Try
    End Function

    Public Function ObtenerCodUnion(ByVal idUnion As Integer) As String
        ' The empty string means either an invalid id or no live union with that id.
        If idUnion <= 0 Then Return ""
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using com As New MySqlCommand("SELECT cod_union FROM gstpr_wm_uniones WHERE id_union = @u AND f_eliminar IS NULL LIMIT 1", cn.conexion)
                com.Parameters.AddWithValue("@u", idUnion)
                Dim r = com.ExecuteScalar
                If r Is Nothing OrElse r Is DBNull.Value Then Return ""
                Return Convert.ToString(r, CultureInfo.InvariantCulture)
            End Using
        Finally
            cn.CerrarConexion()
        End Try
    End Function

    Public Function IdSoporteDeUnion(ByVal idUnion As Integer) As Integer
        ' -1 si la unión está libre
        If idUnion <= 0 Then Return -1
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            ' This is the reverse lookup that AsignarUnion uses to detect a union already held by
            ' another support.
            Using com As New MySqlCommand("SELECT id_soporte FROM DodoM_soportes_union WHERE f_eliminar IS NULL AND id_union = @u LIMIT 1", cn.conexion)
                com.Parameters.AddWithValue("@u", idUnion)
                Dim r = com.ExecuteScalar
                If r Is Nothing OrElse r Is DBNull.Value Then Return -1
                Return Convert.ToInt32(r, CultureInfo.InvariantCulture)
            End Using
        Finally
            cn.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' The ownership check runs before the Try, so a failure there throws instead of being returned
    ''' as a message. It also uses its own connection, outside the transaction.
    ''' </summary>
    Public Function AsignarUnion(ByVal idSoporte As Integer, ByVal idUnion As Integer, ByVal authId As String) As String
        ' Vincula o reemplaza la unión del soporte. Devuelve "" si OK, mensaje si error.
        If idSoporte <= 0 OrElse idUnion <= 0 Then Return "Parámetros inválidos."
        ' Evitar doble vinculación de la misma unión a soportes diferentes
        Dim s2 = IdSoporteDeUnion(idUnion)
        ' Example: union 7 is live on support 3. AsignarUnion(5, 7) returns "…otro soporte
        ' (id=3)." AsignarUnion(3, 7) passes the check, closes the old row and inserts an
        ' identical new one.
        If s2 > 0 AndAlso s2 <> idSoporte Then Return "La unión ya está vinculada a otro soporte (id=" & s2.ToString(CultureInfo.InvariantCulture) & ")."
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            ' Closing the old link and inserting the new one share this transaction. If the insert
            ' throws, tr is disposed without Commit, both steps roll back, and the support keeps
            ' its previous union.
            Using tr As MySqlTransaction = cn.conexion.BeginTransaction()
                ' Cerrar vínculo anterior del soporte
                Using comQ As New MySqlCommand("UPDATE DodoM_soportes_union SET f_eliminar = NOW(), e_eliminar = @a WHERE f_eliminar IS NULL AND id_soporte = @s", cn.conexion, tr)
                    ' This closes every live row of the support, not only one.
                    comQ.Parameters.AddWithValue("@a", authId)
                    comQ.Parameters.AddWithValue("@s", idSoporte)
                    comQ.ExecuteNonQuery()
                End Using
                ' The inserted row has a null f_eliminar, which makes it the live link seen by the
                ' lookup functions.
                Using com As New MySqlCommand("INSERT INTO DodoM_soportes_union (id_soporte, id_union, e_crear, f_crear) VALUES (@s, @u, @a, NOW())", cn.conexion, tr)
                    com.Parameters.AddWithValue("@s", idSoporte)
                    com.Parameters.AddWithValue("@u", idUnion)
                    com.Parameters.AddWithValue("@a", authId)
                    com.ExecuteNonQuery()
                End Using
                tr.Commit()
            End Using
            Return ""
        Catch ex As Exception
            ' Any exception from opening, updating, inserting or committing becomes the returned
            ' message.
            Return ex.Message
        Finally
            cn.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' If the support has no live link, this updates nothing. There is no Catch, so database errors
    ''' propagate.
    ''' </summary>
    Public Sub QuitarVinculo(ByVal idSoporte As Integer, ByVal authId As String)
        If idSoporte <= 0 Then Exit Sub
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using com As New MySqlCommand("UPDATE DodoM_soportes_union SET f_eliminar = NOW(), e_eliminar = @a WHERE f_eliminar IS NULL AND id_soporte = @s", cn.conexion)
                com.Parameters.AddWithValue("@a", authId)
                com.Parameters.AddWithValue("@s", idSoporte)
                com.ExecuteNonQuery()
            End Using
        Finally
            cn.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Same as QuitarVinculo, but matches on the union side, freeing the union from whichever
    ''' support holds it.
    ''' </summary>
    Public Sub QuitarVinculoUnion(ByVal idUnion As Integer, ByVal authId As String)
        If idUnion <= 0 Then Exit Sub
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using com As New MySqlCommand("UPDATE DodoM_soportes_union SET f_eliminar = NOW(), e_eliminar = @a WHERE f_eliminar IS NULL AND id_union = @u", cn.conexion)
                com.Parameters.AddWithValue("@a", authId)
                com.Parameters.AddWithValue("@u", idUnion)
                com.ExecuteNonQuery()
            End Using
        Finally
            cn.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' One candidate union offered for a support, with the reason it was picked.
    ''' </summary>
    Public Class SugerenciaUnion
        Public Property IdUnion As Integer
        Public Property CodUnion As String
        Public Property Motivo As String ' "Mismo tramo (...)" / "Mismo isométrico", con " + código similar" opcional
    End Class

    ''' <summary>
    ''' Exito is also True when the support was already linked. Sugerencias is filled only when
    ''' several candidates exist and none was chosen automatically.
    ''' </summary>
    Public Class ResultadoAutoCasar
        Public Property Exito As Boolean
        Public Property Mensaje As String
        ''' <summary>
        ''' Starts as an empty list, so callers can iterate it without a null check.
        ''' </summary>
        Public Property Sugerencias As New List(Of SugerenciaUnion)
    End Class

    Public Function ObtenerCandidatosUnionesLibres(ByVal idSoporte As Integer) As List(Of SugerenciaUnion)
        ' Uniones libres del mismo isométrico del soporte, priorizando mismo tramo
        Dim res As New List(Of SugerenciaUnion)
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            ' The LEFT JOIN with su.id_union IS NULL keeps only unions without a live link. If the
            ' support has a tramo, only unions with the same tramo pass (<=> is null-safe
            ' equality); otherwise every union of the isometric passes. The CASE gives all rows of
            ' one call the same value, so the effective order is cod_union. A deleted support or
            ' isometric yields an empty list.
            Dim sql As String = "SELECT u.id_union, u.cod_union, t.cod_tramo, s.nombre AS nombre_soporte, s.id_tramo AS id_tramo_sop " &
                                "FROM DodoM_soportes s " &
                                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = s.id_isometrico AND i.f_eliminar IS NULL " &
                                "INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = s.id_isometrico AND u.f_eliminar IS NULL " &
                                "LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL " &
                                "LEFT JOIN DodoM_soportes_union su ON su.id_union = u.id_union AND su.f_eliminar IS NULL " &
                                "WHERE s.id_soporte = @s AND s.f_eliminar IS NULL AND su.id_union IS NULL " &
                                "AND (s.id_tramo IS NULL OR u.id_tramo <=> s.id_tramo) " &
                                "ORDER BY CASE WHEN s.id_tramo IS NOT NULL AND u.id_tramo <=> s.id_tramo THEN 0 ELSE 1 END, " &
                                "u.cod_union"
            Using com As New MySqlCommand(sql, cn.conexion)
                com.Parameters.AddWithValue("@s", idSoporte)
                Using dr = com.ExecuteReader
                    While dr.Read
                        Dim codUnion As String = Convert.ToString(dr("cod_union"), CultureInfo.InvariantCulture)
                        Dim nomSoporte As String = Convert.ToString(dr("nombre_soporte"), CultureInfo.InvariantCulture)
                        Dim motivo As String = "Mismo isométrico"
                        ' The union's tramo already equals the support's. So a null cod_tramo here
                        ' means the tramo row was deleted and the LEFT JOIN found nothing, and the
                        ' reason stays "Mismo isométrico".
                        If Not dr.IsDBNull(dr.GetOrdinal("id_tramo_sop")) AndAlso Not dr.IsDBNull(dr.GetOrdinal("cod_tramo")) Then
                            motivo = "Mismo tramo (" & Convert.ToString(dr("cod_tramo"), CultureInfo.InvariantCulture) & ")"
                        End If
                        ' This is a case-insensitive substring test of the support name inside the
                        ' union code. Example: name "S12" with code "ISO-S12-U3" appends " +
                        ' código similar". A null name converts to "" and never matches.
                        If nomSoporte.Length > 0 AndAlso codUnion.IndexOf(nomSoporte, StringComparison.OrdinalIgnoreCase) >= 0 Then
                            motivo &= " + código similar"
                        End If
                        res.Add(New SugerenciaUnion With {.IdUnion = Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture), .CodUnion = codUnion, .Motivo = motivo})
                    End While
                End Using
            End Using
        Finally
            cn.CerrarConexion()
        End Try
        Return res
    End Function

    Public Function AutoCasarSoporte(ByVal idSoporte As Integer, ByVal authId As String) As ResultadoAutoCasar
        Dim out As New ResultadoAutoCasar
        ' An already linked support is left unchanged and reported as success, so the batch counts
        ' it as linked.
        If ObtenerIdUnionVinculada(idSoporte) > 0 Then
            out.Exito = True : out.Mensaje = "El soporte ya tiene unión vinculada." : Return out
        End If
        Dim cand As List(Of SugerenciaUnion) = ObtenerCandidatosUnionesLibres(idSoporte)
        If cand.Count = 0 Then
            out.Mensaje = "No hay uniones libres en el mismo isométrico/tramo." : Return out
        End If
        If cand.Count = 1 Then
            ' A single candidate is linked whatever its reason.
            Dim err As String = AsignarUnion(idSoporte, cand(0).IdUnion, authId)
            If err.Length = 0 Then
                out.Exito = True : out.Mensaje = "Vinculado automáticamente a " & cand(0).CodUnion & "."
            Else
                out.Mensaje = err
            End If
            Return out
        End If
        ' Varios: si exactamente una tiene código similar al soporte, la elegimos; si no, dejamos sugerencias
        Dim similares = cand.Where(Function(c) c.Motivo.Contains("similar")).ToList
        ' If this AsignarUnion fails, its message is discarded and execution falls through to
        ' returning suggestions.
        If similares.Count = 1 AndAlso AsignarUnion(idSoporte, similares(0).IdUnion, authId).Length = 0 Then
            out.Exito = True : out.Mensaje = "Vinculado por similitud de código a " & similares(0).CodUnion & "."
            Return out
        End If
        ' Example: 20 candidates give 15 suggestions, while the message still says "20
        ' candidatos".
        out.Sugerencias = cand.Take(15).ToList
        out.Mensaje = cand.Count.ToString(CultureInfo.InvariantCulture) & " candidatos; seleccione uno manualmente o desde sugerencias."
        Return out
    End Function

    Public Function AutoCasarLote(ByVal idAsunto As Integer, ByVal idIsometrico As Integer, ByVal authId As String) As String
        ' Intenta casar todos los soportes sin unión del asunto/isométrico
        Dim ok As Integer = 0, pend As Integer = 0
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            ' An idIsometrico of 0 or less drops the filter and covers the whole asunto. The
            ' integer is written into the SQL as invariant digits.
            Dim filtroIso As String = If(idIsometrico > 0, " AND s.id_isometrico = " & idIsometrico.ToString(CultureInfo.InvariantCulture), "")
            Dim sql As String = "SELECT s.id_soporte FROM DodoM_soportes s " &
                                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = s.id_isometrico AND i.f_eliminar IS NULL " &
                                "LEFT JOIN DodoM_soportes_union su ON su.id_soporte = s.id_soporte AND su.f_eliminar IS NULL " &
                                "WHERE s.f_eliminar IS NULL AND i.id_asunto = @a AND su.id_soporte IS NULL" & filtroIso
            Using com As New MySqlCommand(sql, cn.conexion)
                com.Parameters.AddWithValue("@a", idAsunto)
                Using dr = com.ExecuteReader
                    While dr.Read
                        ' This reader stays open on cn while each AutoCasarSoporte opens its own
                        ' connections to link. pend counts supports with no candidates, with
                        ' several candidates, or with a failed assignment.
                        Dim r = AutoCasarSoporte(Convert.ToInt32(dr("id_soporte"), CultureInfo.InvariantCulture), authId)
                        If r.Exito Then ok += 1 Else pend += 1
                    End While
                End Using
            End Using
        Finally
            cn.CerrarConexion()
        End Try
        ' Only the counts are returned; per-support messages and suggestions are discarded.
        Return "Auto-caso lote: " & ok.ToString(CultureInfo.InvariantCulture) & " vinculados, " & pend.ToString(CultureInfo.InvariantCulture) & " pendientes."
    End Function

End Module
