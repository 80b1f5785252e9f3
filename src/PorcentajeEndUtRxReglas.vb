' Manages per-asunto rules that pick the UT/RX technique (such as "Rx" or "PAUT") and, optionally,
' an accessory END code for each union. The rules live in a MySQL table whose optional columns are
' detected at run time. CargarReglasUtRxAsunto and GuardarReglaUtRx read and write the rules,
' choosing SQL variants from cached schema flags; an asunto with no rows is seeded with defaults
' on its first full load. PrepararReglasUtRxSesion fills per-asunto caches that the evaluation
' functions read, and every write drops that asunto's entries. Evaluation walks the active rules
' in Orden and returns the first rule whose set conditions all match the union row; a rule with no
' condition matches everything.
Imports MySqlConnector

Public Module PorcentajeEndUtRxReglas

    ''' <summary>
    ''' Values stored in ReglaUtRxAsunto.ModoPctAccesorio. Within this module, only
    ''' ModoPctAccesorioHeredar is assigned, in the seeded PIPE_RESTO rule.
    ''' </summary>
    Public Const ModoPctAccesorioCien As String = "CIEN"
    Public Const ModoPctAccesorioHeredar As String = "HEREDAR"
    Public Const ModoPctAccesorioIgualUtRx As String = "IGUAL_UT_RX"
    Public Const ModoPctAccesorioIgualTecnicaUi As String = "IGUAL_TECNICA"

#Region "Modelo"

    ''' <summary>
    ''' Loads only active rules, with soloActivas True, so this call never triggers seeding. An
    ''' asunto with no rows caches an empty list, and later lookups return that empty list instead
    ''' of querying again.
    ''' </summary>
    Public Sub PrepararReglasUtRxSesion(idAsunto As Integer)
        If idAsunto <= 0 Then Return
        Dim reglasBase = CargarReglasUtRxAsunto(idAsunto, True)
        ' The SQL already orders by orden and then id. OrderBy is stable, so rules with equal
        ' Orden keep their id order. The Activo filter does nothing here because the query
        ' returned active rows only.
        Dim reglasActivas = reglasBase.Where(Function(r) r.Activo).OrderBy(Function(r) r.Orden).ToList()
        ' The comparer is case-insensitive, so EndGobernadoPorAccesorioEnSet matches "pm" against
        ' a stored "PM". The set stays empty when the accessory column is absent.
        Dim endsAccesorio As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If UtRxEsquemaAccesorio() Then
            For Each regla In reglasActivas
                Dim accesorio = (If(regla.CodEndAccesorio, "")).Trim()
                If accesorio <> "" Then endsAccesorio.Add(accesorio)
            Next
        End If
        ' All three dictionaries are replaced under one lock, so TryObtenerSesionUtRx never sees a
        ' rule list paired with an accessory set from another load.
        SyncLock SyncCache
            CacheReglas(idAsunto) = reglasBase
            CacheReglasActivas(idAsunto) = reglasActivas
            CacheEndsAccesorio(idAsunto) = endsAccesorio
        End SyncLock
    End Sub

    ''' <summary>
    ''' Gives back the cached list itself, not a copy. A cache miss reads active rules from the
    ''' database but does not store them, so every miss queries again until PrepararReglasUtRxSesion
    ''' runs. Ids of zero or below get a fresh in-memory default set.
    ''' </summary>
    Public Function ObtenerReglasUtRxSesion(idAsunto As Integer) As List(Of ReglaUtRxAsunto)
        If idAsunto <= 0 Then Return ReglasUtRxPredeterminadasEnMemoria()
        SyncLock SyncCache
            Dim cached As List(Of ReglaUtRxAsunto) = Nothing
            If CacheReglas.TryGetValue(idAsunto, cached) AndAlso cached IsNot Nothing Then
                Return cached
            End If
        End SyncLock
        Return CargarReglasUtRxAsunto(idAsunto, True)
    End Function

    ''' <summary>
    ''' One rule row. Each condition property left empty, Nothing or zero imposes no filter. A rule
    ''' with none of them set is a catch-all.
    ''' </summary>
    Public NotInheritable Class ReglaUtRxAsunto
        Public Property IdRegla As Integer
        Public Property IdAsunto As Integer
        Public Property Orden As Integer
        Public Property Etiqueta As String = ""
        Public Property Resultado As String = "Rx"
        Public Property Activo As Boolean = True
        ''' <summary>
        ''' Nothing means no filter, 1 requires a pipe-pipe union and 0 excludes it. Any other value
        ''' filters nothing, yet TieneCondicionExplicita still counts it as a condition.
        ''' </summary>
        Public Property EsPipePipe As Integer?
        Public Property TipoPiezaUnion As String = ""
        ''' <summary>
        ''' Same three-way meaning as EsPipePipe, applied to heat-treated unions (ctx.IsTT).
        ''' </summary>
        Public Property RequiereTt As Integer?
        ''' <summary>
        ''' Only values above zero filter. Zero is what the "(cualquiera)" catalogue entry maps to,
        ''' and it is written to the database as NULL.
        ''' </summary>
        Public Property IdMaterial As Integer?
        Public Property CodTipoUnion As String = ""
        ''' <summary>
        ''' Both diameter bounds are inclusive. With a max of 2, a union of 2.0" matches, 2.5" does
        ''' not, and a union with no readable diameter never matches.
        ''' </summary>
        Public Property DiametroMaxPulgadas As Decimal?
        Public Property DiametroMinPulgadas As Decimal?
        Public Property MaterialTexto As String = ""
        Public Property CodEndAccesorio As String = ""
        Public Property ModoPctAccesorio As String = ""
    End Class

#End Region

#Region "Esquema BD"

    ''' <summary>
    ''' Per-asunto caches filled by PrepararReglasUtRxSesion and cleared by
    ''' InvalidarCacheReglasUtRx. Every access goes through SyncCache.
    ''' </summary>
    Private ReadOnly CacheReglas As New Dictionary(Of Integer, List(Of ReglaUtRxAsunto))
    Private ReadOnly CacheReglasActivas As New Dictionary(Of Integer, List(Of ReglaUtRxAsunto))
    Private ReadOnly CacheEndsAccesorio As New Dictionary(Of Integer, HashSet(Of String))
    Private ReadOnly SyncCache As New Object
    ''' <summary>
    ''' Tri-state schema flags: Nothing means not yet checked. Once set, they hold until
    ''' InvalidarCacheEsquemaUtRx runs, and this includes a False stored after a failed check.
    ''' </summary>
    Private EsquemaUtRxExtendido As Boolean? = Nothing
    Private EsquemaUtRxAccesorio As Boolean? = Nothing
    Private ReadOnly SyncEsquema As New Object

    Public Function UtRxEsquemaExtendido() As Boolean
        Return UtRxEsquemaExtendidoConexion(Nothing)
    End Function

    ''' <summary>
    ''' The lock is released between the cache check and the query, so two threads can both run the
    ''' query on a first call. A caller's open connection is reused and left open. Only a connection
    ''' created here is closed, because CargarReglasUtRxAsunto and GuardarReglaUtRx keep using
    ''' theirs afterwards.
    ''' </summary>
    Private Function UtRxEsquemaExtendidoConexion(cnxExistente As Conexion) As Boolean
        SyncLock SyncEsquema
            If EsquemaUtRxExtendido IsNot Nothing Then Return EsquemaUtRxExtendido.Value
        End SyncLock
        Dim cnx As Conexion = Nothing
        Dim sinConxExterna = False
        Dim valor = False
        Try
            If cnxExistente IsNot Nothing AndAlso cnxExistente.IsOpen() Then
                cnx = cnxExistente
            Else
                cnx = New Conexion
                If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
                sinConxExterna = True
            End If
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM information_schema.COLUMNS " &
                "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'DodoM_asunto_pe_ut_rx_regla' " &
                "AND COLUMN_NAME = 'tipo_pieza_union'", cnx.conexion)
                ' Counts matching columns in the current database. Any count above zero means the
                ' optional tipo_pieza_union and requiere_tt columns can be selected and written.
                Dim n = Convert.ToInt32(cmd.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture)
                SyncLock SyncEsquema
                    valor = (n > 0)
                    EsquemaUtRxExtendido = valor
                End SyncLock
            End Using
        Catch
            SyncLock SyncEsquema
                EsquemaUtRxExtendido = False
            End SyncLock
        Finally
            If sinConxExterna AndAlso cnx IsNot Nothing Then
                cnx.CerrarConexion()
            End If
        End Try
        Return valor
    End Function

    ''' <summary>
    ''' Resets both schema flags so the next call queries information_schema again. Cached rule
    ''' lists are not touched; InvalidarCacheReglasUtRx clears them per asunto.
    ''' </summary>
    Public Sub InvalidarCacheEsquemaUtRx()
        SyncLock SyncEsquema
            EsquemaUtRxExtendido = Nothing
            EsquemaUtRxAccesorio = Nothing
        End SyncLock
        PorcentajeEndEndUnionReglas.InvalidarCacheEsquema()
    End Sub

    Public Function UtRxEsquemaAccesorio() As Boolean
        Return UtRxEsquemaAccesorioConexion(Nothing)
    End Function

    ''' <summary>
    ''' Same pattern as UtRxEsquemaExtendidoConexion, probing cod_end_accesorio instead. A True here
    ''' enables reading and writing of both accessory fields.
    ''' </summary>
    Private Function UtRxEsquemaAccesorioConexion(cnxExistente As Conexion) As Boolean
        SyncLock SyncEsquema
            If EsquemaUtRxAccesorio IsNot Nothing Then Return EsquemaUtRxAccesorio.Value
        End SyncLock
        Dim cnx As Conexion = Nothing
        Dim sinConxExterna = False
        Dim valor = False
        Try
            If cnxExistente IsNot Nothing AndAlso cnxExistente.IsOpen() Then
                cnx = cnxExistente
            Else
                cnx = New Conexion
                If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
                sinConxExterna = True
            End If
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM information_schema.COLUMNS " &
                "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'DodoM_asunto_pe_ut_rx_regla' " &
                "AND COLUMN_NAME = 'cod_end_accesorio'", cnx.conexion)
                Dim n = Convert.ToInt32(cmd.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture)
                SyncLock SyncEsquema
                    valor = (n > 0)
                    EsquemaUtRxAccesorio = valor
                End SyncLock
            End Using
        Catch
            SyncLock SyncEsquema
                EsquemaUtRxAccesorio = False
            End SyncLock
        Finally
            If sinConxExterna AndAlso cnx IsNot Nothing Then
                cnx.CerrarConexion()
            End If
        End Try
        Return valor
    End Function

    ''' <summary>
    ''' Called after every save, delete and seed. Evaluators then fall back to database reads until
    ''' PrepararReglasUtRxSesion repopulates the cache.
    ''' </summary>
    Public Sub InvalidarCacheReglasUtRx(idAsunto As Integer)
        SyncLock SyncCache
            CacheReglas.Remove(idAsunto)
            CacheReglasActivas.Remove(idAsunto)
            CacheEndsAccesorio.Remove(idAsunto)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns True only when an active-rule list is cached for the asunto. endsAccesorio is filled
    ''' independently and can be Nothing even when the result is True.
    ''' </summary>
    Public Function TryObtenerSesionUtRx(idAsunto As Integer,
                                          ByRef reglasActivas As List(Of ReglaUtRxAsunto),
                                          ByRef endsAccesorio As HashSet(Of String)) As Boolean
        reglasActivas = Nothing
        endsAccesorio = Nothing
        If idAsunto <= 0 Then Return False
        SyncLock SyncCache
            Dim encontrado = CacheReglasActivas.TryGetValue(idAsunto, reglasActivas)
            CacheEndsAccesorio.TryGetValue(idAsunto, endsAccesorio)
            Return encontrado AndAlso reglasActivas IsNot Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Null or empty set, or a blank code, returns False. Case sensitivity depends on the set's
    ''' comparer, which is case-insensitive when the set comes from PrepararReglasUtRxSesion.
    ''' </summary>
    Public Function EndGobernadoPorAccesorioEnSet(endsAccesorio As HashSet(Of String), codEnd As String) As Boolean
        If endsAccesorio Is Nothing OrElse endsAccesorio.Count = 0 Then Return False
        Dim accesorio = If(codEnd, "").Trim()
        Return accesorio <> "" AndAlso endsAccesorio.Contains(accesorio)
    End Function

#End Region

#Region "Carga y validacion asunto"

    ''' <summary>
    ''' Per-thread guard. It lets the seeding path reload rules without seeding again, while other
    ''' threads can still seed their own asuntos.
    ''' </summary>
    <ThreadStatic> Private _sembrando As Boolean

    ''' <summary>
    ''' Builds the SELECT from the schema flags, so LeerReglaUtRx must receive the same flags in
    ''' order to find its columns. Soft-deleted rows are excluded. The LEFT JOIN keeps rules without
    ''' a material, and their material_texto is "". Any exception returns an empty list and skips
    ''' seeding.
    ''' </summary>
    Public Function CargarReglasUtRxAsunto(idAsunto As Integer, Optional soloActivas As Boolean = False) As List(Of ReglaUtRxAsunto)
        Dim resultado As New List(Of ReglaUtRxAsunto)
        If idAsunto <= 0 Then Return resultado

        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Dim extendido = UtRxEsquemaExtendidoConexion(cnx)
            Dim accesorio = UtRxEsquemaAccesorioConexion(cnx)

            Dim sql As String
            sql = "SELECT r.id_ut_rx_regla, r.id_asunto, r.orden, r.etiqueta, r.resultado, r.activo, r.es_pipe_pipe, " &
                  If(extendido, "r.tipo_pieza_union, r.requiere_tt, ", "") &
                  If(accesorio, "r.cod_end_accesorio, r.modo_pct_accesorio, ", "") &
                  "r.id_material, r.cod_tipo_union, " &
                  "r.diametro_max_pulgadas, r.diametro_min_pulgadas, " &
                  "IFNULL(mat.material, '') AS material_texto " &
                  "FROM DodoM_asunto_pe_ut_rx_regla r " &
                  "LEFT JOIN gstpr_iso_material mat ON mat.id_material = r.id_material " &
                  "WHERE r.id_asunto = @a AND r.f_eliminar IS NULL "
            ' The active-only path is the one the session cache uses. Inactive rules only appear
            ' in full loads, such as those for editing or reordering.
            If soloActivas Then sql &= "AND r.activo = 1 "
            sql &= "ORDER BY r.orden, r.id_ut_rx_regla"

            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        resultado.Add(LeerReglaUtRx(rd, extendido, accesorio))
                    End While
                End Using
            End Using
        Catch ex As Exception
            Return New List(Of ReglaUtRxAsunto)
        Finally
            cnx.CerrarConexion()
        End Try

        ' Only a full load of an asunto with no live rows seeds. The reload then returns the
        ' seeded rules. If the seed saves all failed, the reload sees _sembrando True and returns
        ' the empty result.
        If resultado.Count = 0 AndAlso Not soloActivas AndAlso Not _sembrando Then
            ' La siembra vuelve a cargar las reglas: mientras dura, la carga no siembra otra vez.
            _sembrando = True
            Try
                AsegurarReglasPredeterminadas(idAsunto, "seed-auto")
                Return CargarReglasUtRxAsunto(idAsunto, soloActivas)
            Finally
                _sembrando = False
            End Try
        End If
        ' An active-only load with no rows always returns an empty list, never Nothing.
        If resultado.Count = 0 AndAlso soloActivas Then
            Return New List(Of ReglaUtRxAsunto)
        End If

        Return resultado
    End Function

    ''' <summary>
    ''' Does nothing when the asunto already has any live rule, active or not. Rules are saved one
    ''' by one with no transaction, so a failure partway leaves the earlier ones stored.
    ''' </summary>
    Public Sub AsegurarReglasPredeterminadas(idAsunto As Integer, authId As String)
        If idAsunto <= 0 Then Return
        If CargarReglasUtRxAsunto(idAsunto).Count > 0 Then Return

        Dim usuario = (If(authId, "seed")).Trim()
        ' May be Nothing when no material is named HASTELLOY. The first rule is then saved without
        ' a material filter and matches on BW and the diameter limit alone.
        Dim idMatHastelloy = ResolverIdMaterialPorTexto("HASTELLOY")

        GuardarReglaUtRx(New ReglaUtRxAsunto With {
            .IdAsunto = idAsunto,
            .Orden = 10,
            .Etiqueta = "HASTELLOY BW <=2""",
            .Resultado = "Rx",
            .Activo = True,
            .IdMaterial = idMatHastelloy,
            .CodTipoUnion = "BW",
            .DiametroMaxPulgadas = 2D
        }, usuario)

        ' Both EsPipePipe and TipoPiezaUnion are set. Without the extended columns, only
        ' es_pipe_pipe is stored, and LeerReglaUtRx restores PIPE_PIPE from it on read.
        GuardarReglaUtRx(New ReglaUtRxAsunto With {
            .IdAsunto = idAsunto,
            .Orden = 20,
            .Etiqueta = "Pipe-pipe",
            .Resultado = "PAUT",
            .Activo = True,
            .EsPipePipe = 1,
            .TipoPiezaUnion = "PIPE_PIPE"
        }, usuario)

        ' These two rules rely on tipo_pieza_union, so they are only created when that column
        ' exists. The accessory fields of rule 25 are stored only if the accessory columns also
        ' exist.
        If UtRxEsquemaExtendido() Then
            GuardarReglaUtRx(New ReglaUtRxAsunto With {
                .IdAsunto = idAsunto,
                .Orden = 25,
                .Etiqueta = "Pipe + otro",
                .Resultado = "Rx",
                .Activo = True,
                .TipoPiezaUnion = "PIPE_RESTO",
                .CodEndAccesorio = "PM",
                .ModoPctAccesorio = ModoPctAccesorioHeredar
            }, usuario)

            GuardarReglaUtRx(New ReglaUtRxAsunto With {
                .IdAsunto = idAsunto,
                .Orden = 28,
                .Etiqueta = "Resto + resto",
                .Resultado = "Rx",
                .Activo = True,
                .TipoPiezaUnion = "RESTO_RESTO"
            }, usuario)
        End If

        ' Sets no condition, so it is a catch-all. With Orden 30 it is the last seeded rule.
        GuardarReglaUtRx(New ReglaUtRxAsunto With {
            .IdAsunto = idAsunto,
            .Orden = 30,
            .Etiqueta = "Por defecto",
            .Resultado = "Rx",
            .Activo = True
        }, usuario)

        InvalidarCacheReglasUtRx(idAsunto)
    End Sub

    ''' <summary>
    ''' Normalises the rule in place, then inserts when IdRegla is zero or below (storing the new id
    ''' back on the object) or updates otherwise. Errors propagate after the connection closes, and
    ''' in that case the cache is not invalidated. The accessory columns are written only when both
    ''' schema flags are True.
    ''' </summary>
    Public Function GuardarReglaUtRx(regla As ReglaUtRxAsunto, authId As String) As Integer
        If regla Is Nothing OrElse regla.IdAsunto <= 0 Then Return 0
        NormalizarResultadoRegla(regla)
        ' Makes EsPipePipe agree with TipoPiezaUnion before writing, so schemas without the
        ' extended columns still keep the pipe-pipe condition in es_pipe_pipe.
        SincronizarPipePipeLegacy(regla)
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Dim extendido = UtRxEsquemaExtendidoConexion(cnx)
            Dim accesorio = UtRxEsquemaAccesorioConexion(cnx)

            If regla.IdRegla <= 0 Then
                Dim sqlIns As String
                If extendido AndAlso accesorio Then
                    sqlIns = "INSERT INTO DodoM_asunto_pe_ut_rx_regla " &
                               "(id_asunto, orden, etiqueta, resultado, activo, es_pipe_pipe, tipo_pieza_union, requiere_tt, cod_end_accesorio, modo_pct_accesorio, " &
                               "id_material, cod_tipo_union, diametro_max_pulgadas, diametro_min_pulgadas, e_crear, f_crear) " &
                               "VALUES " &
                               "(@a, @ord, @etq, @res, @act, @pp, @tp, @tt, @cea, @mpa, @mat, @tu, @dmax, @dmin, @e, NOW(3)); " &
                               "SELECT LAST_INSERT_ID();"
                ElseIf extendido Then
                    sqlIns = "INSERT INTO DodoM_asunto_pe_ut_rx_regla " &
                               "(id_asunto, orden, etiqueta, resultado, activo, es_pipe_pipe, tipo_pieza_union, requiere_tt, id_material, cod_tipo_union, diametro_max_pulgadas, diametro_min_pulgadas, e_crear, f_crear) " &
                               "VALUES " &
                               "(@a, @ord, @etq, @res, @act, @pp, @tp, @tt, @mat, @tu, @dmax, @dmin, @e, NOW(3)); " &
                               "SELECT LAST_INSERT_ID();"
                Else
                    sqlIns = "INSERT INTO DodoM_asunto_pe_ut_rx_regla " &
                               "(id_asunto, orden, etiqueta, resultado, activo, es_pipe_pipe, id_material, cod_tipo_union, diametro_max_pulgadas, diametro_min_pulgadas, e_crear, f_crear) " &
                               "VALUES " &
                               "(@a, @ord, @etq, @res, @act, @pp, @mat, @tu, @dmax, @dmin, @e, NOW(3)); " &
                               "SELECT LAST_INSERT_ID();"
                End If
                Using cmd As New MySqlCommand(sqlIns, cnx.conexion)
                    AgregarParametrosRegla(cmd, regla, authId, extendido, accesorio)
                    ' The batch ends with SELECT LAST_INSERT_ID(), so ExecuteScalar returns the
                    ' generated key of this insert on this connection.
                    regla.IdRegla = Convert.ToInt32(cmd.ExecuteScalar(), System.Globalization.CultureInfo.InvariantCulture)
                End Using
            Else
                Dim sqlUpd As String
                If extendido AndAlso accesorio Then
                    sqlUpd = "UPDATE DodoM_asunto_pe_ut_rx_regla SET " &
                               "orden=@ord, etiqueta=@etq, resultado=@res, activo=@act, " &
                               "es_pipe_pipe=@pp, tipo_pieza_union=@tp, requiere_tt=@tt, cod_end_accesorio=@cea, modo_pct_accesorio=@mpa, id_material=@mat, " &
                               "cod_tipo_union=@tu, diametro_max_pulgadas=@dmax, diametro_min_pulgadas=@dmin, " &
                               "e_modif=@e, f_modif=NOW(3) " &
                               "WHERE id_ut_rx_regla=@id AND id_asunto=@a AND f_eliminar IS NULL"
                ElseIf extendido Then
                    sqlUpd = "UPDATE DodoM_asunto_pe_ut_rx_regla SET " &
                               "orden=@ord, etiqueta=@etq, resultado=@res, activo=@act, " &
                               "es_pipe_pipe=@pp, tipo_pieza_union=@tp, requiere_tt=@tt, id_material=@mat, " &
                               "cod_tipo_union=@tu, diametro_max_pulgadas=@dmax, diametro_min_pulgadas=@dmin, " &
                               "e_modif=@e, f_modif=NOW(3) " &
                               "WHERE id_ut_rx_regla=@id AND id_asunto=@a AND f_eliminar IS NULL"
                Else
                    sqlUpd = "UPDATE DodoM_asunto_pe_ut_rx_regla SET " &
                               "orden=@ord, etiqueta=@etq, resultado=@res, activo=@act, " &
                               "es_pipe_pipe=@pp, id_material=@mat, cod_tipo_union=@tu, " &
                               "diametro_max_pulgadas=@dmax, diametro_min_pulgadas=@dmin, " &
                               "e_modif=@e, f_modif=NOW(3) " &
                               "WHERE id_ut_rx_regla=@id AND id_asunto=@a AND f_eliminar IS NULL"
                End If
                Using cmd As New MySqlCommand(sqlUpd, cnx.conexion)
                    cmd.Parameters.AddWithValue("@id", regla.IdRegla)
                    AgregarParametrosRegla(cmd, regla, authId, extendido, accesorio)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Finally
            cnx.CerrarConexion()
        End Try
        InvalidarCacheReglasUtRx(regla.IdAsunto)
        Return regla.IdRegla
    End Function

    ''' <summary>
    ''' Soft delete: it stamps f_eliminar and e_eliminar. Repeating the call, or passing an id from
    ''' another asunto, changes no row.
    ''' </summary>
    Public Sub EliminarReglaUtRx(idAsunto As Integer, idRegla As Integer, authId As String)
        If idAsunto <= 0 OrElse idRegla <= 0 Then Return
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "UPDATE DodoM_asunto_pe_ut_rx_regla SET f_eliminar = NOW(3), e_eliminar = @e " &
                "WHERE id_ut_rx_regla = @id AND id_asunto = @a AND f_eliminar IS NULL", cnx.conexion)
                cmd.Parameters.AddWithValue("@id", idRegla)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
        InvalidarCacheReglasUtRx(idAsunto)
    End Sub

    ''' <summary>
    ''' Swaps the Orden values of two rules of the same asunto, for example 10 and 20 become 20 and
    ''' 10. A full load is used so inactive rules can be swapped too. The two saves are separate
    ''' calls, and each one invalidates the cache.
    ''' </summary>
    Public Sub IntercambiarOrdenReglasUtRx(idAsunto As Integer, idReglaA As Integer, idReglaB As Integer, authId As String)
        If idAsunto <= 0 OrElse idReglaA <= 0 OrElse idReglaB <= 0 OrElse idReglaA = idReglaB Then Return
        Dim reglas = CargarReglasUtRxAsunto(idAsunto)
        Dim ra = reglas.FirstOrDefault(Function(x) x.IdRegla = idReglaA)
        Dim rb = reglas.FirstOrDefault(Function(x) x.IdRegla = idReglaB)
        ' Either id being absent from the asunto's live rules leaves both untouched.
        If ra Is Nothing OrElse rb Is Nothing Then Return
        Dim ordenTmp = ra.Orden
        ra.Orden = rb.Orden
        rb.Orden = ordenTmp
        GuardarReglaUtRx(ra, authId)
        GuardarReglaUtRx(rb, authId)
    End Sub

#End Region

#Region "Evaluacion (contrato con motor PorcentajeEndLiberacionConsultas)"

    ''' <summary>
    ''' Contrato de resolucion UT/RX para una union del asunto.
    ''' </summary>
    Public Structure UnionUtRxEvalCtx
        ''' <summary>
        ''' Fields precomputed by ConstruirUnionUtRxEvalCtx so that each rule test reads them
        ''' instead of parsing the row again.
        ''' </summary>
        Public IsTT As Boolean
        Public IsPipePipe As Boolean
        Public IsPipeResto As Boolean
        ''' <summary>
        ''' "PIPE_PIPE", "PIPE_RESTO", "RESTO_RESTO" or "". It is compared case-insensitively with
        ''' ReglaUtRxAsunto.TipoPiezaUnion.
        ''' </summary>
        Public TipoPieza As String
        Public IdMaterialUnion As Integer?
        Public DiametroPulgadas As Decimal?
        ''' <summary>Union BW segun catalogo de uniones.</summary>
        Public EsBw As Boolean
    End Structure

    ''' <summary>
    ''' First active rule by Orden whose conditions match, or Nothing. No context is passed, so
    ''' ReglaUtRxCoincide rebuilds it from the row for each non-catch-all rule it tests.
    ''' </summary>
    Public Function ResolverReglaUtRxGanadora(idAsunto As Integer, row As DataRow) As ReglaUtRxAsunto
        If idAsunto <= 0 OrElse row Is Nothing Then Return Nothing
        Dim reglas = ObtenerReglasUtRxSesion(idAsunto)
        If reglas Is Nothing OrElse reglas.Count = 0 Then Return Nothing
        For Each regla In reglas.Where(Function(r) r.Activo).OrderBy(Function(r) r.Orden)
            If ReglaUtRxCoincide(regla, row) Then
                Return regla
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the accessory code of the winning rule only. A winning rule with a blank code gives
    ''' "" even if a later rule has one.
    ''' </summary>
    Public Function ResolverEndAccesorioUtRx(idAsunto As Integer, row As DataRow) As String
        If Not UtRxEsquemaAccesorio() Then Return ""
        Dim regla = ResolverReglaUtRxGanadora(idAsunto, row)
        If regla Is Nothing Then Return ""
        Return (If(regla.CodEndAccesorio, "")).Trim()
    End Function

    ''' <summary>
    ''' Uses the cached accessory set when present. Otherwise it scans active rules for a
    ''' case-insensitive match without caching the result. That scan reads the database on each call
    ''' until the session is prepared.
    ''' </summary>
    Public Function EndGobernadoPorAccesorioUtRx(idAsunto As Integer, codEnd As String) As Boolean
        If Not UtRxEsquemaAccesorio() OrElse idAsunto <= 0 Then Return False
        Dim accesorio = (If(codEnd, "")).Trim()
        If accesorio = "" Then Return False
        SyncLock SyncCache
            Dim cached As HashSet(Of String) = Nothing
            If CacheEndsAccesorio.TryGetValue(idAsunto, cached) AndAlso cached IsNot Nothing Then
                Return cached.Contains(accesorio)
            End If
        End SyncLock
        For Each regla In ObtenerReglasUtRxSesion(idAsunto)
            If Not regla.Activo Then Continue For
            Dim cod = (If(regla.CodEndAccesorio, "")).Trim()
            If cod <> "" AndAlso String.Equals(cod, accesorio, StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Resuelve el END automatico UT/RX usando el mismo contrato que el motor de liberacion.
    ''' </summary>
    Public Function ResolverEndUtRxAutomatico(row As DataRow, idAsunto As Integer) As String
        If idAsunto <= 0 Then Return ""
        Dim reglas = ObtenerReglasUtRxSesion(idAsunto)
        If reglas Is Nothing OrElse reglas.Count = 0 Then Return ""

        For Each regla In reglas.Where(Function(r) r.Activo).OrderBy(Function(r) r.Orden)
            If ReglaUtRxCoincide(regla, row) Then
                Return NormalizarResultadoTexto(regla.Resultado)
            End If
        Next

        Return ""
    End Function

    ''' <summary>Construye el contexto de evaluacion para una union. Llamar 1 vez por fila.</summary>
    Public Function ConstruirUnionUtRxEvalCtx(row As DataRow) As UnionUtRxEvalCtx
        ' A missing or null "diametro" column leaves DiametroPulgadas as Nothing, so any
        ' diameter-bounded rule will then fail for this union.
        Dim ctx As New UnionUtRxEvalCtx()
        ctx.IsTT = PorcentajeEndLiberacionConsultas.EsUnionTratamientoTermico(row)
        ctx.TipoPieza = ""
        ctx.EsBw = PorcentajeEndLiberacionConsultas.EsTipoUnionBw(row, "BW")
        ctx.IdMaterialUnion = LeerIdMaterialUnion(row)
        If row IsNot Nothing AndAlso row.Table IsNot Nothing AndAlso row.Table.Columns.Contains("diametro") AndAlso Not row.IsNull("diametro") Then
            ctx.DiametroPulgadas = PorcentajeEndLiberacionConsultas.ParseDiametroPulgadasTexto(
                Convert.ToString(row("diametro"), System.Globalization.CultureInfo.InvariantCulture))
        End If

        Dim efA = PorcentajeEndLiberacionConsultas.GrupoEfectivoElementoPublico(row, 1)
        Dim efB = PorcentajeEndLiberacionConsultas.GrupoEfectivoElementoPublico(row, 2)
        ' Example: groups "PIPE" and "RESTO" in either order give PIPE_RESTO; "RESTO" and "RESTO"
        ' give RESTO_RESTO. Any empty or other group value leaves TipoPieza as "", which matches
        ' no rule that names a piece type.
        ctx.IsPipePipe = (efA = "PIPE" AndAlso efB = "PIPE")
        ctx.IsPipeResto = (efA <> "" AndAlso efB <> "" _
            AndAlso ((efA = "PIPE" AndAlso efB = "RESTO") OrElse (efB = "PIPE" AndAlso efA = "RESTO")))

        If ctx.IsPipePipe Then
            ctx.TipoPieza = "PIPE_PIPE"
        ElseIf ctx.IsPipeResto Then
            ctx.TipoPieza = "PIPE_RESTO"
        ElseIf efA <> "" AndAlso efB <> "" AndAlso efA = "RESTO" AndAlso efB = "RESTO" Then
            ctx.TipoPieza = "RESTO_RESTO"
        End If

        Return ctx
    End Function

    ''' <summary>Una pasada: tipo union y accesorio seguros.</summary>
    Public Sub ResolverUtRxUnionEnUnaPasada(reglasActivas As List(Of ReglaUtRxAsunto),
                                             row As DataRow,
                                             ctx As UnionUtRxEvalCtx,
                                             ByRef auto As String,
                                             ByRef endAccesorio As String)
        auto = ""
        endAccesorio = ""

        If PorcentajeEndLiberacionConsultas.EsTipoUnionSw(row) Then
            auto = "Rx"
            Return
        End If
        If PorcentajeEndLiberacionConsultas.EsUnionTaller(row) Then
            auto = "Rx"
            Return
        End If

        If reglasActivas IsNot Nothing AndAlso reglasActivas.Count > 0 Then
            For Each regla In reglasActivas
                If ReglaUtRxCoincide(regla, row, ctx) Then
                    auto = NormalizarResultadoTexto(regla.Resultado)
                    endAccesorio = (If(regla.CodEndAccesorio, "")).Trim()
                    Return
                End If
            Next
        End If

        ' Reached when no rule matches or the list is empty or Nothing. The technique then comes
        ' from the built-in resolver, and endAccesorio stays "".
        auto = PorcentajeEndLiberacionConsultas.ResolverEndUtRxAutomaticoLegacyRapido(row, ctx)
    End Sub

    ''' <summary>
    ''' Relies on the caller's list order and does not filter Activo. Unlike
    ''' ResolverUtRxUnionEnUnaPasada, it returns "" when nothing matches, with no legacy fallback.
    ''' </summary>
    Public Function ResolverEndUtRxDesdeReglas(reglasActivas As List(Of ReglaUtRxAsunto),
                                               row As DataRow,
                                               ctx As UnionUtRxEvalCtx) As String
        If reglasActivas Is Nothing OrElse reglasActivas.Count = 0 Then Return ""
        For Each regla In reglasActivas
            If ReglaUtRxCoincide(regla, row, ctx) Then Return NormalizarResultadoTexto(regla.Resultado)
        Next
        Return ""
    End Function

    Public Function ResolverEndAccesorioDesdeReglas(reglasActivas As List(Of ReglaUtRxAsunto),
                                                    row As DataRow,
                                                    ctx As UnionUtRxEvalCtx) As String
        ' Returns "" when the accessory column is absent, even if the rules carry codes.
        If Not UtRxEsquemaAccesorio() OrElse reglasActivas Is Nothing Then Return ""
        For Each regla In reglasActivas
            If ReglaUtRxCoincide(regla, row, ctx) Then Return (If(regla.CodEndAccesorio, "")).Trim()
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first failing condition rejects the rule. Unset
    ''' conditions are skipped. A context is built from the row only when none is supplied and the
    ''' rule is not a catch-all.
    ''' </summary>
    Public Function ReglaUtRxCoincide(regla As ReglaUtRxAsunto, row As DataRow,
                                       Optional ctx As UnionUtRxEvalCtx? = Nothing) As Boolean
        If regla Is Nothing Then Return False
        ' A PAUT rule never applies to an SW union, and this takes precedence even over a
        ' catch-all PAUT rule.
        If PorcentajeEndLiberacionConsultas.EsTipoUnionSw(row) AndAlso
           String.Equals(NormalizarResultadoTexto(regla.Resultado), "PAUT", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If

        If EsReglaCatchAll(regla) Then Return True

        Dim c As UnionUtRxEvalCtx = If(ctx IsNot Nothing, ctx.Value, ConstruirUnionUtRxEvalCtx(row))

        If regla.EsPipePipe IsNot Nothing Then
            If regla.EsPipePipe.Value = 1 AndAlso Not c.IsPipePipe Then Return False
            If regla.EsPipePipe.Value = 0 AndAlso c.IsPipePipe Then Return False
        End If

        If Not String.IsNullOrWhiteSpace(regla.TipoPiezaUnion) Then
            If Not String.Equals(c.TipoPieza, regla.TipoPiezaUnion.Trim(), StringComparison.OrdinalIgnoreCase) Then Return False
        End If

        If regla.RequiereTt IsNot Nothing Then
            If regla.RequiereTt.Value = 1 AndAlso Not c.IsTT Then Return False
            If regla.RequiereTt.Value = 0 AndAlso c.IsTT Then Return False
        End If

        If regla.IdMaterial IsNot Nothing AndAlso regla.IdMaterial.Value > 0 Then
            ' The context value is used first. The row is read again only when the context holds
            ' no material.
            Dim matU = If(c.IdMaterialUnion, LeerIdMaterialUnion(row))
            If matU Is Nothing OrElse matU.Value <> regla.IdMaterial.Value Then Return False
        End If

        If Not String.IsNullOrWhiteSpace(regla.CodTipoUnion) Then
            If Not PorcentajeEndLiberacionConsultas.EsTipoUnionTexto(row, regla.CodTipoUnion) Then Return False
        End If

        If regla.DiametroMaxPulgadas IsNot Nothing Then
            ' Example with a max of 2: a union parsed as 1.5 passes, 3 fails and an unparseable
            ' diameter fails.
            Dim d = If(c.DiametroPulgadas, PorcentajeEndLiberacionConsultas.ParseDiametroPulgadasTexto(LeerTextoColumna(row, "diametro")))
            If d Is Nothing OrElse d.Value > regla.DiametroMaxPulgadas.Value Then Return False
        End If
        If regla.DiametroMinPulgadas IsNot Nothing Then
            Dim d = If(c.DiametroPulgadas, PorcentajeEndLiberacionConsultas.ParseDiametroPulgadasTexto(LeerTextoColumna(row, "diametro")))
            If d Is Nothing OrElse d.Value < regla.DiametroMinPulgadas.Value Then Return False
        End If

        ' Catch-all rules returned earlier, so at this point the rule has at least one condition
        ' and every one of them passed.
        Return TieneCondicionExplicita(regla)
    End Function

    Public Function EsReglaCatchAll(regla As ReglaUtRxAsunto) As Boolean
        Return regla IsNot Nothing AndAlso Not TieneCondicionExplicita(regla)
    End Function

    ''' <summary>
    ''' Lists the same conditions ReglaUtRxCoincide tests. A new condition has to be added to both
    ''' methods, or it would turn a rule that uses only that condition into a catch-all.
    ''' </summary>
    Public Function TieneCondicionExplicita(regla As ReglaUtRxAsunto) As Boolean
        If regla Is Nothing Then Return False
        If regla.EsPipePipe IsNot Nothing Then Return True
        If Not String.IsNullOrWhiteSpace(regla.TipoPiezaUnion) Then Return True
        If regla.RequiereTt IsNot Nothing Then Return True
        If regla.IdMaterial IsNot Nothing AndAlso regla.IdMaterial.Value > 0 Then Return True
        If Not String.IsNullOrWhiteSpace(regla.CodTipoUnion) Then Return True
        If regla.DiametroMaxPulgadas IsNot Nothing Then Return True
        If regla.DiametroMinPulgadas IsNot Nothing Then Return True
        Return False
    End Function

#End Region

#Region "Catalogos (UI)"

    ''' <summary>
    ''' Row 0 "(cualquiera)" is always first and maps to "no material condition" when saved. With an
    ''' asunto, only materials of its live, non-annulled unions are listed. Errors are ignored,
    ''' leaving at least that first row.
    ''' </summary>
    Public Function CargarCatalogoMaterialesUtRx(Optional idAsunto As Integer = 0) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id", GetType(Integer))
        dt.Columns.Add("cod", GetType(String))
        dt.Rows.Add(0, "(cualquiera)")
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Dim sql As String
            If idAsunto > 0 Then
                sql = "SELECT DISTINCT mat.id_material AS id, mat.material AS cod " &
                      "FROM gstpr_wm_uniones u " &
                      "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
                      "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
                      "INNER JOIN gstpr_iso_material mat ON mat.id_material = g.material " &
                      "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
                      "ORDER BY mat.material"
            Else
                sql = "SELECT id_material AS id, material AS cod FROM gstpr_iso_material ORDER BY material"
            End If
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                If idAsunto > 0 Then cmd.Parameters.AddWithValue("@a", idAsunto)
                Using da As New MySqlDataAdapter(cmd)
                    Dim tmp As New DataTable()
                    da.Fill(tmp)
                    For Each rw As DataRow In tmp.Rows
                        ' ImportRow copies values by column name, so the id and cod aliases in
                        ' both queries must match the columns defined above.
                        dt.ImportRow(rw)
                    Next
                End Using
            End Using
        Catch
        Finally
            cnx.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' The leading "" entry stands for "no union-type condition". Codes are trimmed and duplicates
    ''' dropped by exact match. Any error returns what was gathered so far.
    ''' </summary>
    Public Function CargarCatalogoTiposUnionUtRx(idAsunto As Integer) As List(Of String)
        Dim res As New List(Of String) From {""}
        If idAsunto <= 0 Then Return res
        Try
            Dim lookups = PorcentajeEndAsuntoConsultas.CargarLookups(idAsunto)
            If lookups IsNot Nothing AndAlso lookups.TiposUnion IsNot Nothing Then
                For Each rw As DataRow In lookups.TiposUnion.Rows
                    Dim cod = Convert.ToString(rw("cod"), System.Globalization.CultureInfo.InvariantCulture).Trim()
                    If cod <> "" AndAlso Not res.Contains(cod) Then res.Add(cod)
                Next
            End If
        Catch
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Defaults for ids of zero or below, returned as a fresh list each call. Unlike the seeded
    ''' rules, the HASTELLOY rule has IdMaterial 0 and so filters on BW and diameter only.
    ''' PIPE_RESTO carries no accessory, and all five rules are present whatever the schema.
    ''' </summary>
    Private Function ReglasUtRxPredeterminadasEnMemoria() As List(Of ReglaUtRxAsunto)
        Return New List(Of ReglaUtRxAsunto) From {
            New ReglaUtRxAsunto With {
                .Orden = 10, .Etiqueta = "HASTELLOY BW <=2""", .Resultado = "Rx",
                .IdMaterial = 0, .CodTipoUnion = "BW", .DiametroMaxPulgadas = 2D, .Activo = True
            },
            New ReglaUtRxAsunto With {
                .Orden = 20, .Etiqueta = "Pipe-pipe", .Resultado = "PAUT",
                .EsPipePipe = 1, .TipoPiezaUnion = "PIPE_PIPE", .Activo = True
            },
            New ReglaUtRxAsunto With {
                .Orden = 25, .Etiqueta = "Pipe + otro", .Resultado = "Rx",
                .TipoPiezaUnion = "PIPE_RESTO", .Activo = True
            },
            New ReglaUtRxAsunto With {
                .Orden = 28, .Etiqueta = "Resto + resto", .Resultado = "Rx",
                .TipoPiezaUnion = "RESTO_RESTO", .Activo = True
            },
            New ReglaUtRxAsunto With {
                .Orden = 30, .Etiqueta = "Por defecto", .Resultado = "Rx", .Activo = True
            }
        }
    End Function

#End Region

#Region "Helpers internos"

    ''' <summary>
    ''' The Ok flag separates "not looked up" from "looked up and not found", so a missing material
    ''' is also cached. The schema invalidation does not reset it.
    ''' </summary>
    Private IdMaterialHastelloyCache As Integer? = Nothing
    Private IdMaterialHastelloyCacheOk As Boolean = False
    Public Function ResolverIdMaterialHastelloyPublico() As Integer?
        If IdMaterialHastelloyCacheOk Then Return IdMaterialHastelloyCache
        SyncLock SyncEsquema
            If IdMaterialHastelloyCacheOk Then Return IdMaterialHastelloyCache
            IdMaterialHastelloyCache = ResolverIdMaterialPorTexto("HASTELLOY")
            IdMaterialHastelloyCacheOk = True
        End SyncLock
        Return IdMaterialHastelloyCache
    End Function

    ''' <summary>
    ''' Matches the trimmed material name case-insensitively. Nothing is returned for blank input,
    ''' no row or any error.
    ''' </summary>
    Private Function ResolverIdMaterialPorTexto(texto As String) As Integer?
        Dim nm = (If(texto, "")).Trim()
        If nm = "" Then Return Nothing
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT id_material FROM gstpr_iso_material WHERE UPPER(TRIM(material)) = UPPER(@t) LIMIT 1", cnx.conexion)
                cmd.Parameters.AddWithValue("@t", nm)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse v Is DBNull.Value Then Return Nothing
                Return Convert.ToInt32(v, System.Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch
            Return Nothing
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' TipoPiezaUnion wins when set. Example: "RESTO_RESTO" with EsPipePipe Nothing becomes
    ''' EsPipePipe 0, while "pipe_pipe" becomes 1. When TipoPiezaUnion is blank, only EsPipePipe 1
    ''' fills in PIPE_PIPE. The rule is changed in place.
    ''' </summary>
    Private Sub SincronizarPipePipeLegacy(regla As ReglaUtRxAsunto)
        If regla Is Nothing Then Return
        If Not String.IsNullOrWhiteSpace(regla.TipoPiezaUnion) Then
            If String.Equals(regla.TipoPiezaUnion, "PIPE_PIPE", StringComparison.OrdinalIgnoreCase) Then
                regla.EsPipePipe = 1
            Else
                regla.EsPipePipe = 0
            End If
            Return
        End If
        If regla.EsPipePipe IsNot Nothing AndAlso regla.EsPipePipe.Value = 1 Then
            regla.TipoPiezaUnion = "PIPE_PIPE"
        End If
    End Sub

    ''' <summary>
    ''' Read-side counterpart: it only fills a blank TipoPiezaUnion from EsPipePipe 1 and never
    ''' changes EsPipePipe.
    ''' </summary>
    Private Sub CompletarTipoPiezaDesdeLegacy(regla As ReglaUtRxAsunto)
        If regla Is Nothing OrElse Not String.IsNullOrWhiteSpace(regla.TipoPiezaUnion) Then Return
        If regla.EsPipePipe IsNot Nothing AndAlso regla.EsPipePipe.Value = 1 Then
            regla.TipoPiezaUnion = "PIPE_PIPE"
        End If
    End Sub

    Private Sub AgregarParametrosRegla(cmd As MySqlCommand, regla As ReglaUtRxAsunto, authId As String, extendido As Boolean, Optional accesorio As Boolean = False)
        cmd.Parameters.AddWithValue("@a", regla.IdAsunto)
        cmd.Parameters.AddWithValue("@ord", regla.Orden)
        cmd.Parameters.AddWithValue("@etq", (If(regla.Etiqueta, "")).Trim())
        cmd.Parameters.AddWithValue("@res", NormalizarResultadoTexto(regla.Resultado))
        cmd.Parameters.AddWithValue("@act", If(regla.Activo, 1, 0))
        cmd.Parameters.AddWithValue("@pp", If(regla.EsPipePipe IsNot Nothing, CType(regla.EsPipePipe.Value, Object), DBNull.Value))
        If extendido Then
            Dim tp = (If(regla.TipoPiezaUnion, "")).Trim()
            cmd.Parameters.AddWithValue("@tp", If(tp <> "", CType(tp, Object), DBNull.Value))
            cmd.Parameters.AddWithValue("@tt", If(regla.RequiereTt IsNot Nothing, CType(regla.RequiereTt.Value, Object), DBNull.Value))
        End If
        If accesorio Then
            Dim cea = (If(regla.CodEndAccesorio, "")).Trim()
            cmd.Parameters.AddWithValue("@cea", If(cea <> "", CType(cea, Object), DBNull.Value))
            Dim mpa = (If(regla.ModoPctAccesorio, "")).Trim()
            cmd.Parameters.AddWithValue("@mpa", If(mpa <> "", CType(mpa, Object), DBNull.Value))
        End If
        cmd.Parameters.AddWithValue("@mat", If(regla.IdMaterial IsNot Nothing AndAlso regla.IdMaterial.Value > 0, CType(regla.IdMaterial.Value, Object), DBNull.Value))
        Dim tunUi = (If(regla.CodTipoUnion, "")).Trim()
        cmd.Parameters.AddWithValue("@tu", If(tunUi <> "", CType(tunUi, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@dmax", If(regla.DiametroMaxPulgadas IsNot Nothing, CType(regla.DiametroMaxPulgadas.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@dmin", If(regla.DiametroMinPulgadas IsNot Nothing, CType(regla.DiametroMinPulgadas.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@e", authId)
    End Sub

    ''' <summary>
    ''' Ordinals for the optional columns exist only when the SELECT included them, so the flags
    ''' must equal those used by CargarReglasUtRxAsunto. A NULL etiqueta or cod_tipo_union is read
    ''' as "" through Convert.ToString.
    ''' </summary>
    Private Function LeerReglaUtRx(rd As IDataRecord, extendido As Boolean, Optional accesorio As Boolean = False) As ReglaUtRxAsunto
        Dim r As New ReglaUtRxAsunto() With {
            .IdRegla = Convert.ToInt32(rd("id_ut_rx_regla"), System.Globalization.CultureInfo.InvariantCulture),
            .IdAsunto = Convert.ToInt32(rd("id_asunto"), System.Globalization.CultureInfo.InvariantCulture),
            .Orden = Convert.ToInt32(rd("orden"), System.Globalization.CultureInfo.InvariantCulture),
            .Etiqueta = Convert.ToString(rd("etiqueta"), System.Globalization.CultureInfo.InvariantCulture),
            .Resultado = NormalizarResultadoTexto(Convert.ToString(rd("resultado"), System.Globalization.CultureInfo.InvariantCulture)),
            .Activo = (Convert.ToInt32(rd("activo"), System.Globalization.CultureInfo.InvariantCulture) <> 0),
            .CodTipoUnion = Convert.ToString(rd("cod_tipo_union"), System.Globalization.CultureInfo.InvariantCulture)
        }
        If Not rd.IsDBNull(rd.GetOrdinal("es_pipe_pipe")) Then
            r.EsPipePipe = Convert.ToInt32(rd("es_pipe_pipe"), System.Globalization.CultureInfo.InvariantCulture)
        End If
        If extendido Then
            If Not rd.IsDBNull(rd.GetOrdinal("tipo_pieza_union")) Then
                r.TipoPiezaUnion = Convert.ToString(rd("tipo_pieza_union"), System.Globalization.CultureInfo.InvariantCulture)
            End If
            If Not rd.IsDBNull(rd.GetOrdinal("requiere_tt")) Then
                r.RequiereTt = Convert.ToInt32(rd("requiere_tt"), System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If
        If accesorio Then
            If Not rd.IsDBNull(rd.GetOrdinal("cod_end_accesorio")) Then
                r.CodEndAccesorio = Convert.ToString(rd("cod_end_accesorio"), System.Globalization.CultureInfo.InvariantCulture)
            End If
            If Not rd.IsDBNull(rd.GetOrdinal("modo_pct_accesorio")) Then
                r.ModoPctAccesorio = Convert.ToString(rd("modo_pct_accesorio"), System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If
        If Not rd.IsDBNull(rd.GetOrdinal("id_material")) Then
            r.IdMaterial = Convert.ToInt32(rd("id_material"), System.Globalization.CultureInfo.InvariantCulture)
        End If
        If Not rd.IsDBNull(rd.GetOrdinal("diametro_max_pulgadas")) Then
            r.DiametroMaxPulgadas = Convert.ToDecimal(rd("diametro_max_pulgadas"), System.Globalization.CultureInfo.InvariantCulture)
        End If
        If Not rd.IsDBNull(rd.GetOrdinal("diametro_min_pulgadas")) Then
            r.DiametroMinPulgadas = Convert.ToDecimal(rd("diametro_min_pulgadas"), System.Globalization.CultureInfo.InvariantCulture)
        End If
        r.MaterialTexto = Convert.ToString(rd("material_texto"), System.Globalization.CultureInfo.InvariantCulture)
        CompletarTipoPiezaDesdeLegacy(r)
        Return r
    End Function

    Private Sub NormalizarResultadoRegla(regla As ReglaUtRxAsunto)
        If regla Is Nothing Then Return
        regla.Resultado = NormalizarResultadoTexto(regla.Resultado)
    End Sub

    ''' <summary>
    ''' Used on save, on load and before comparisons, so stored and compared technique texts share
    ''' one form, which is what the "PAUT" test relies on.
    ''' </summary>
    Private Function NormalizarResultadoTexto(valor As String) As String
        Return PorcentajeEndTecnicaRx.NormalizarTecnica(valor)
    End Function

    ''' <summary>
    ''' Tries the three column names in order and returns the first non-null value. Nothing means no
    ''' material is known, and any rule with a material filter then fails.
    ''' </summary>
    Private Function LeerIdMaterialUnion(row As DataRow) As Integer?
        If row Is Nothing OrElse row.Table Is Nothing Then Return Nothing
        For Each nombre In {"id_material_union", "id_material", "material_id"}
            If row.Table.Columns.Contains(nombre) AndAlso Not row.IsNull(nombre) Then
                Return Convert.ToInt32(row(nombre), System.Globalization.CultureInfo.InvariantCulture)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns "" for a missing row, table, column or null value, which the diameter parser
    ''' receives as its fallback input.
    ''' </summary>
    Private Function LeerTextoColumna(row As DataRow, col As String) As String
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), System.Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

End Module
