''' <summary>
''' Constantes y helpers compartidos del par de apriete de bridas: qué clave usa el cascade de
''' par_pernos_bridas (material vs especificación), qué tipos de unión son bridados o exentos de schedule,
''' y el SQL de join del cascade.
''' </summary>
Public Module BridasParAprieteConsultas

    Public Const ModoClaveMaterial As String = "MATERIAL"
    Public Const ModoClaveEspecificacion As String = "ESPECIFICACION"

    ''' <summary>
    ''' String pasted verbatim into SQL IN clauses; keep it in step with the cases in
    ''' EsTipoUnionBridada so SQL filters and in-memory checks agree.
    ''' </summary>
    Public Const SqlTipoUnionBridadaInList As String = "(10,13,31)"
    Public ReadOnly Property SqlTipoUnionExentoScheduleInList As String
        Get
            ' Strips the outer parentheses of the flanged list and appends its ids, yielding
            ' "(6,8,9,14,10,13,31)", so the exempt set always contains the flanged set.
            Return "(6,8,9,14," & SqlTipoUnionBridadaInList.TrimStart("("c).TrimEnd(")"c) & ")"
        End Get
    End Property

    Public Const IdTipoUnionBcFjdump As Integer = 31
    Public Const IdSerieBridadaDefault As Integer = 1
    Public Const IdTipoJuntaBridadaDefault As Integer = 1

    Public Function EsTipoUnionExentoSchedule(idTipoUnion As Integer) As Boolean
        Select Case idTipoUnion
            Case 6, 8, 9, 14
                Return True
        End Select
        ' Flanged types are also schedule-exempt, matching the SQL list built above.
        Return EsTipoUnionBridada(idTipoUnion)
    End Function

    Public Function EsTipoUnionBridada(idTipoUnion As Integer) As Boolean
        Select Case idTipoUnion
            Case 10, 13, IdTipoUnionBcFjdump
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Per-asunto cache shared by all threads for the life of the process; entries leave only
    ''' through InvalidarCacheModoParApriete.
    ''' </summary>
    Private ReadOnly CacheModo As New Dictionary(Of Integer, String)

    Public Function ModoClaveParApriete(idAsunto As Integer) As String
        ' The lock covers only the lookup, not the query, so two threads can both miss and query
        ' the same asunto; the later write simply overwrites the earlier one.
        SyncLock CacheModo
            If CacheModo.ContainsKey(idAsunto) Then Return CacheModo(idAsunto)
        End SyncLock

        ' Material is the fallback when there is no row, the value is NULL or unrecognized, or the
        ' query throws; only a result from a completed query is cached below.
        Dim modo As String = ModoClaveMaterial
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then
                cnx.AbrirConexion(True)
            End If
            Using cmd As New MySqlConnector.MySqlCommand("SELECT modo_clave_par_apriete FROM DodoM_asunto_bridas_config WHERE id_asunto = @a LIMIT 1", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Dim v As Object = cmd.ExecuteScalar()
                If v IsNot Nothing AndAlso v IsNot DBNull.Value Then
                    Dim s As String = Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture).Trim()
                    ' Only a trimmed, case-insensitive match switches the mode, so "
                    ' especificacion " gives ESPECIFICACION while any other text stays MATERIAL.
                    If String.Equals(s, ModoClaveEspecificacion, StringComparison.OrdinalIgnoreCase) Then modo = ModoClaveEspecificacion
                End If
            End Using
        Catch
            Return modo
        Finally
            ' Runs even when the Catch returns early, so the connection is closed on both paths.
            cnx.CerrarConexion()
        End Try

        SyncLock CacheModo
            CacheModo(idAsunto) = modo
        End SyncLock
        Return modo
    End Function

    ''' <summary>
    ''' Call after changing an asunto's config row so the next ModoClaveParApriete reads it again
    ''' from the database.
    ''' </summary>
    Public Sub InvalidarCacheModoParApriete(idAsunto As Integer)
        SyncLock CacheModo
            CacheModo.Remove(idAsunto)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The returned fragment expects aliases g and b in the outer query; any mode other than
    ''' ESPECIFICACION, including Nothing, takes the material branch.
    ''' </summary>
    Public Function SqlJoinParAprieteUnion(modo As String) As String
        Dim baseSql As String =
            "LEFT JOIN gstpr_wm_bridas_datos_par_apriete AS pa " &
            "ON pa.id_diametro = g.diametro AND pa.id_rating = g.rating AND pa.id_serie = b.id_serie " &
            "AND pa.f_eliminar IS NULL "
        If String.Equals(modo, ModoClaveEspecificacion, StringComparison.OrdinalIgnoreCase) Then
            Return baseSql & "AND pa.id_especificacion = g.cod_especificacion "
        End If
        ' Requiring a NULL specification keeps specification-keyed rows out of material-mode
        ' matches.
        Return baseSql & "AND pa.id_material = g.material AND pa.id_especificacion IS NULL "
    End Function

    ''' <summary>
    ''' The outer query must expose alias u; pass another alias when car is already in use.
    ''' </summary>
    Public Function SqlJoinFiltroTipoUnionBridadaGenerales(Optional aliasCar As String = "car") As String
        Return " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales as " & aliasCar _
             & " on " & aliasCar & ".id_union=u.id_union AND " & aliasCar & ".f_eliminar IS NULL AND " & aliasCar _
             & ".tipo_union IN (10,13,31) "
    End Function

    Public Function SqlJoinParAprieteUnion(idAsunto As Integer) As String
        Return SqlJoinParAprieteUnion(ModoClaveParApriete(idAsunto))
    End Function

End Module
