' Provides the database queries behind moving ENDs between remesas and informes. Two ENDs may
' share a remesa when they are equal or when they share a canonical abbreviation. That rule feeds
' both the single-remesa check and the SQL that filters open remesas for the dropdown, and both
' read the latest live characteristic row per remesa. Batch prefetch methods load, in one query
' per group of (union, END) pairs, the requerido, its liberado flag and the newest relevant RI,
' keyed by ClaveParUnionEnd. Other helpers load edit data, rejection reasons and informe lists,
' evaluate UI state, and build generic remesa codes. The only state shared between calls is the
' module-level _endsPorAbreviatura cache.
Imports MySqlConnector

Partial Public Module PorcentajeEndMarcajeAcciones

    ' ── Constantes de caracteristicas de remesa (gstpr_wm_car_end_remesa) ────────────

    Private Function MapaEndPorAbreviatura(funciones As Funciones) As Dictionary(Of Integer, List(Of Integer))
        ' Builds a map from each id_end to the list of every id_end with the same canonical
        ' abbreviation. If ids 3 and 7 both have abbreviation "X", then resultado(3) and
        ' resultado(7) point to the same list {3,7}. Once the cache is filled, every call returns
        ' that same instance, so callers must not modify it or its lists.
        If _endsPorAbreviatura IsNot Nothing Then Return _endsPorAbreviatura

        Dim resultado As New Dictionary(Of Integer, List(Of Integer))
        ' With no Funciones the result is an empty map that is not cached, so a later call with a
        ' real Funciones still queries.
        If funciones Is Nothing Then Return resultado

        Try
            Dim dt = funciones.Consulta_datatable(
                "SELECT id_end, UPPER(TRIM(IFNULL(abreviatura, ''))) AS abrev " &
                "FROM gstpr_wm_end WHERE f_eliminar IS NULL")
            ' A Nothing table also yields an empty, uncached map.
            If dt Is Nothing Then Return resultado

            ' Agrupa por abreviatura canónica (case-insensitive, trimmed).
            Dim porAbrev As New Dictionary(Of String, List(Of Integer))(StringComparer.OrdinalIgnoreCase)
            For Each row As DataRow In dt.Rows
                Dim idEnd = Convert.ToInt32(row("id_end"), System.Globalization.CultureInfo.InvariantCulture)
                ' SQL already uppercases and trims the value; the extra Trim and the
                ' OrdinalIgnoreCase dictionary keep grouping case-insensitive even if the SQL
                ' expression changes.
                Dim abrev = Convert.ToString(row("abrev"), System.Globalization.CultureInfo.InvariantCulture).Trim()
                ' ENDs with a non-positive id or a blank abbreviation get no entry, so they live
                ' with no other END through this map.
                If idEnd <= 0 OrElse abrev = "" Then Continue For
                If Not porAbrev.ContainsKey(abrev) Then porAbrev(abrev) = New List(Of Integer)()
                porAbrev(abrev).Add(idEnd)
            Next

            ' Indexa cada id_end por su abreviatura canónica.
            For Each kv In porAbrev
                For Each idEnd In kv.Value
                    ' Each member of a group is indexed to the group's shared list, including
                    ' itself.
                    resultado(idEnd) = kv.Value
                Next
            Next

            ' Caching only a non-empty result means an empty or failed load is retried on the next
            ' call instead of being remembered.
            If resultado.Count > 0 Then _endsPorAbreviatura = resultado
        Catch
        End Try

        ' Any exception in the query or the conversions is swallowed. Because resultado is only
        ' filled after grouping finishes, a failure while reading rows returns an empty map that
        ' is not cached.
        Return resultado
    End Function

    ''' <summary>
    ''' True si una remesa con instalación en <paramref name="idEndRemesa"/> puede mezclar
    ''' microondas con <paramref name="idEnd"/>. Regla por empresa: END con la misma
    ''' abreviatura canónica conviven.
    ''' </summary>
    Public Function EndsConvivenEnRemesa(funciones As Funciones, idEndRemesa As Integer, idEnd As Integer) As Boolean
        ' A missing id on either side, or the same END, never blocks mixing. For example, a remesa
        ' with no installation (0) accepts any END.
        If idEndRemesa <= 0 OrElse idEnd <= 0 OrElse idEndRemesa = idEnd Then Return True
        ' Otherwise the remesa's END must belong to idEnd's abbreviation group. If 7 groups with
        ' {3,7}, remesa END 3 passes and END 5 fails.
        Return IdsEndMismaAbreviatura(funciones, idEnd).Contains(idEndRemesa)
    End Function

    ''' <summary>
    ''' True si una remesa EXISTENTE admite marcar al asunto indicado: su instalación
    ''' (car 93) y ubicación FS (car 94), si las tiene fijadas, son compatibles con el asunto. Valida
    ''' sobre las características guardadas de la remesa, así funciona igual tras cerrar y reabrir.
    ''' </summary>
    Public Function RemesaCompatibleMarcaje(funciones As Funciones, idRemesa As Integer, idEnd As Integer, ubicacionFs As String) As Boolean
        ' Without a query object or a valid remesa id, the remesa is treated as incompatible.
        If funciones Is Nothing OrElse idRemesa <= 0 Then Return False
        ' With no END and no location to check, there is nothing to violate, so any existing
        ' remesa is accepted.
        If idEnd <= 0 AndAlso String.IsNullOrWhiteSpace(ubicacionFs) Then Return True

        ' The asunto's location and the remesa's stored location are compared only after both pass
        ' through the same normalization.
        Dim ubicacionNormalizada = NormalizarUbicacionFs(ubicacionFs)

        ' Instalación (microondas) de la remesa: la última car.93 viva.
        If idEnd > 0 Then
            Dim idEndRemesa As Integer = 0
            ' The latest live row is the one with the highest id_datos_caracteristicas_end_remesa;
            ' older rows of the same characteristic are ignored.
            Dim txt = funciones.Consulta_string(
                "SELECT id_valor FROM gstpr_wm_datos_caracteristicas_end_remesa " &
                "WHERE f_eliminar IS NULL AND id_end_remesa = " & idRemesa.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " AND id_caracteristica = " & CarRemesaIdEnd.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " ORDER BY id_datos_caracteristicas_end_remesa DESC LIMIT 1", "id_valor")
            ' A blank, non-numeric or zero stored value counts as "no installation fixed" and does
            ' not restrict. Only a positive stored END that cannot live with idEnd rejects the
            ' remesa.
            If Not String.IsNullOrWhiteSpace(txt) AndAlso
               Integer.TryParse(txt, System.Globalization.NumberStyles.Integer,
                                System.Globalization.CultureInfo.InvariantCulture, idEndRemesa) AndAlso
               idEndRemesa > 0 AndAlso Not EndsConvivenEnRemesa(funciones, idEndRemesa, idEnd) Then
                Return False
            End If
        End If

        ' Ubicación FS de la remesa (car.94, ubicación real de la FS).
        If ubicacionNormalizada <> "" Then
            ' Location uses the same latest-live-row rule, but reads the text column valor instead
            ' of id_valor.
            Dim ubicacionRemesa = funciones.Consulta_string(
                "SELECT valor FROM gstpr_wm_datos_caracteristicas_end_remesa " &
                "WHERE f_eliminar IS NULL AND id_end_remesa = " & idRemesa.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " AND id_caracteristica = " & CarRemesaUbicacionFs.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " ORDER BY id_datos_caracteristicas_end_remesa DESC LIMIT 1", "valor")
            ubicacionRemesa = NormalizarUbicacionFs(ubicacionRemesa)
            ' A remesa without a stored location accepts any location; otherwise the normalized
            ' values must match exactly.
            If ubicacionRemesa <> "" AndAlso ubicacionRemesa <> ubicacionNormalizada Then Return False
        End If

        ' Reaching this point means neither the END check nor the location check found a conflict.
        Return True
    End Function

    ' ==================== Cargar remesas abiertas con filtro de marcaje (id_end / ubicacion FS) =====

    ''' <summary>
    ''' Devuelve remesas abiertas para el asunto aplicando TODOS los filtros de marcaje en SQL,
    ''' para que el dropdown muestre únicamente remesas donde el marcaje sea válido. Obligatorio
    ''' en asuntos con ENDs heterogéneos (FS-RPT) donde algunos ENDs pueden coexistir en remesa
    ''' mientras otros no. Para alinear con <see cref="RemesaCompatibleMarcaje"/>:
    ''' END/ubicación compatibles (mismo END, misma abreviatura canónica o remesa sin END
    ''' definido; ubicación real de la FS, comodín si no está definida).
    ''' </summary>
    Public Function CargarRemesasAbiertasFiltradas(idAsunto As Integer,
                                                   Optional prefijo As String = "",
                                                   Optional funciones As Funciones = Nothing,
                                                   Optional idEnd As Integer = 0,
                                                   Optional ubicacionFs As String = "") As DataTable
        ' Callers that pass no Funciones get one built for the asunto, which also serves the
        ' abbreviation lookup below.
        If funciones Is Nothing Then funciones = New Funciones(CStr(idAsunto), "", CStr(0))

        ' A Nothing prefix is treated as empty, and uppercasing matches the UPPER(r.cod)
        ' comparison in the WHERE clause.
        Dim prefijoNorm As String = (If(prefijo, "")).Trim().ToUpperInvariant()
        Dim ubicacionNormalizada As String = NormalizarUbicacionFs(ubicacionFs)

        ' Sin contexto de marcaje: devuelve las remesas abiertas sin más filtros.
        If idEnd <= 0 AndAlso ubicacionNormalizada = "" AndAlso prefijoNorm = "" Then
            ' With no prefix, END or location, the result of CargarRemesasAbiertas is returned as
            ' is, without the id/cod projection and ordering applied below.
            Return CargarRemesasAbiertas(idAsunto, False)
        End If

        Dim sb As New Text.StringBuilder()
        ' The base query is wrapped as derived table r so the optional joins and filters can refer
        ' to r.id and r.cod.
        sb.Append("SELECT r.id AS id, r.cod AS cod FROM (")
        ' Se quita el ORDER BY del SQL base; el orden se aplica al final.
        sb.Append(SqlRemesasAbiertasBase(idAsunto, False).Replace("ORDER BY r.cod_end_remesa DESC", ""))
        sb.Append(") r ")

        If idEnd > 0 Then
            ' The c_end join is added only when idEnd > 0, and the c_end filter below runs under
            ' the same condition. Both conditions must stay in sync, or the SQL will refer to an
            ' alias that does not exist.
            sb.Append(SqlJoinUltimaCaracteristicaRemesa("c_end", CarRemesaIdEnd, "id_valor", "r.id"))
        End If

        If ubicacionNormalizada <> "" Then
            ' The same pairing applies to c_fs and the location filter; both read the joined value
            ' as car_val.
            sb.Append(SqlJoinUltimaCaracteristicaRemesa("c_fs", CarRemesaUbicacionFs, "valor", "r.id"))
        End If

        ' The constant true condition lets every optional filter start with AND.
        sb.Append("WHERE 1=1 ")

        ' Filtro por prefijo del asunto (FS-RPT/PB_GEN): solo remesas BD-FS/BD-PB-GEN.
        ' Es obligatorio en asuntos con ENDs heterogéneos (FS-RPT) porque no puede haber
        ' informes de ambos tipos compartiendo remesa (no serían genéricos).
        ' Para asuntos pre-packaging se pasa prefijo vacío y esta línea se omite.
        If prefijoNorm.Length > 0 Then
            ' Single quotes are doubled so the prefix stays inside the string literal; the
            ' trailing % makes it a prefix match.
            sb.Append("AND UPPER(r.cod) LIKE '").Append(prefijoNorm.Replace("'", "''")).Append("%' ")
        End If

        ' Filtro por instalación (car 93). Una remesa sin instalación definida (car 93 vacía o 0) no
        ' filtra; se admiten el mismo END y los END de su misma abreviatura.
        If idEnd > 0 Then
            ' For idEnd 7 in group {3,7}, this produces: AND (IFNULL(c_end.car_val, 0) = 0 OR
            ' c_end.car_val = 7 OR c_end.car_val IN (3,7)). This mirrors EndsConvivenEnRemesa,
            ' where a remesa without an END does not restrict.
            sb.Append("AND (IFNULL(c_end.car_val, 0) = 0 OR c_end.car_val = ").Append(idEnd.ToString(System.Globalization.CultureInfo.InvariantCulture))
            Dim endConvivientes = IdsEndMismaAbreviatura(funciones, idEnd)
            ' A group of one holds only idEnd itself, which the equality test already covers, so
            ' the IN list is added only when other ENDs share the abbreviation.
            If endConvivientes.Count > 1 Then
                sb.Append(" OR c_end.car_val IN (").Append(String.Join(",", endConvivientes.Select(Function(x) x.ToString(System.Globalization.CultureInfo.InvariantCulture)))).Append(")")
            End If
            sb.Append(") ")
        End If

        ' Only the normalized values "F" and "S" add a condition. Each accepts a blank stored
        ' location as a wildcard, plus its own set of stored spellings. Any other normalized value
        ' adds the join but filters nothing.
        If ubicacionNormalizada = "F" Then
            sb.Append("AND (IFNULL(TRIM(c_fs.car_val), '') = '' OR UPPER(TRIM(c_fs.car_val)) IN ('F','C','CAMPO')) ")
        ElseIf ubicacionNormalizada = "S" Then
            sb.Append("AND (IFNULL(TRIM(c_fs.car_val), '') = '' OR UPPER(TRIM(c_fs.car_val)) IN ('S','T','TALLER')) ")
        End If

        ' The ordering is applied here because it was removed from the wrapped base query.
        sb.Append("ORDER BY r.cod DESC")

        ' A Nothing result becomes an empty table, so callers can bind it directly.
        Return If(funciones.Consulta_datatable(sb.ToString()), New DataTable())
    End Function

    ''' <summary>
    ''' Obtiene el id_end_requerido_r_i más reciente con id_end_remesa que no tiene informe todavia.
    ''' Devuelve 0 si no existe.
    ''' </summary>
    Private Function ObtenerIdEndRequeridoRiRemesaSinInforme(funciones As Funciones, idRequerido As Integer) As Integer
        ' An invalid requerido id returns 0 without querying.
        If funciones Is Nothing OrElse idRequerido <= 0 Then Return 0
        ' Picks the newest live RI that is in a remesa and not yet in an informe; the highest id
        ' stands for "most recent".
        Dim texto = funciones.Consulta_string(
            "SELECT id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i " &
            "WHERE f_eliminar IS NULL AND id_end_requerido = " & idRequerido.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " AND id_end_remesa IS NOT NULL AND id_end_informe IS NULL " &
            "ORDER BY id_end_requerido_r_i DESC LIMIT 1", "id_end_requerido_r_i")
        Dim v As Integer
        ' An empty or non-numeric result, or a non-positive id, all collapse to 0.
        If Integer.TryParse(texto, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, v) AndAlso v > 0 Then
            Return v
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Builds the change-remesa context for many (union, END) pairs with a single query. The query
    ''' LEFT JOINs each live requerido to its newest live RI that has a remesa and no informe, so
    ''' requeridos without such an RI still return a row with zeros.
    ''' </summary>
    Private Function CargarContextoCambiarRemesa(funciones As Funciones, pares As IList(Of (IdUnion As Integer, IdEnd As Integer))) As ContextoCambiarRemesaPrefetch
        Dim ctx As New ContextoCambiarRemesaPrefetch()
        ' Missing inputs return an empty context instead of Nothing, so callers can always look up
        ' keys.
        If funciones Is Nothing OrElse pares Is Nothing OrElse pares.Count = 0 Then Return ctx

        ' Pairs with a non-positive union or END are dropped before building the SQL filter.
        Dim grupo = pares.Where(Function(p) p.IdUnion > 0 AndAlso p.IdEnd > 0).ToList()
        If grupo.Count = 0 Then Return ctx

        ' Requerido + liberado + datos del RI más reciente con remesa y sin informe, en una sola
        ' consulta para todos los pares del grupo.
        Dim dt = funciones.Consulta_datatable(
            "SELECT rq.id_union, rq.id_end, rq.id_end_requerido, IFNULL(rq.liberado, 0) AS liberado, " &
            "IFNULL(ri.id_end_requerido_r_i, 0) AS id_ri, " &
            "IFNULL(ri.id_end_remesa, 0) AS id_remesa " &
            "FROM gstpr_wm_end_requeridos rq " &
            "LEFT JOIN (" &
            "  SELECT rq2.id_end_requerido, ri2.id_end_requerido_r_i, ri2.id_end_remesa" &
            "   FROM gstpr_wm_end_requeridos rq2" &
            "   INNER JOIN gstpr_wm_end_requeridos_r_i ri2 ON ri2.id_end_requerido = rq2.id_end_requerido AND ri2.f_eliminar IS NULL" &
            "   INNER JOIN (" &
            "    SELECT id_end_requerido, MAX(id_end_requerido_r_i) AS id_ri" &
            "     FROM gstpr_wm_end_requeridos_r_i" &
            "     WHERE f_eliminar IS NULL AND id_end_remesa IS NOT NULL AND id_end_informe IS NULL" &
            "     GROUP BY id_end_requerido" &
            "  ) mx ON mx.id_ri = ri2.id_end_requerido_r_i" &
            "   WHERE rq2.f_eliminar IS NULL" &
            ") ri ON ri.id_end_requerido = rq.id_end_requerido " &
            "WHERE rq.f_eliminar IS NULL" & SqlFiltroParesUnionEnd(grupo, "rq"))

        ' Each returned row is one live requerido matching a pair; id_ri and id_remesa are 0 when
        ' no qualifying RI exists.
        If dt Is Nothing Then Return ctx
        For Each row As DataRow In dt.Rows
            Dim idU = Convert.ToInt32(row("id_union"), System.Globalization.CultureInfo.InvariantCulture)
            Dim idE = Convert.ToInt32(row("id_end"), System.Globalization.CultureInfo.InvariantCulture)
            ' If several live requeridos share a pair, later rows overwrite earlier ones for that
            ' key.
            Dim clave = ClaveParUnionEnd(idU, idE)
            Dim idReq = Convert.ToInt32(row("id_end_requerido"), System.Globalization.CultureInfo.InvariantCulture)
            If idReq > 0 Then ctx.RequeridoPorPar(clave) = idReq
            ' liberado counts as true only when it is exactly 1; NULL is read as 0 and becomes
            ' false.
            ctx.LiberadoPorPar(clave) = Convert.ToInt32(row("liberado"), System.Globalization.CultureInfo.InvariantCulture) = 1
            ' RI vigente con remesa (la subconsulta ya exige id_end_remesa no nulo y sin informe).
            Dim idRi = Convert.ToInt32(row("id_ri"), System.Globalization.CultureInfo.InvariantCulture)
            Dim idRem = Convert.ToInt32(row("id_remesa"), System.Globalization.CultureInfo.InvariantCulture)
            ' Pairs without a current RI in a remesa get no RiRemesaPorPar entry, rather than an
            ' entry holding zeros.
            If idRi > 0 AndAlso idRem > 0 Then ctx.RiRemesaPorPar(clave) = (idRi, idRem)
        Next

        Return ctx
    End Function

    ''' <summary>
    ''' Returns one row per requested characteristic: the live row with the highest id for this
    ''' remesa. Characteristics never stored produce no row. idsCaracteristica is inserted verbatim,
    ''' so callers pass comma-joined integers such as "a,b".
    ''' </summary>
    Private Function SqlUltimasCaracteristicasRemesa(idRemesa As Integer, idsCaracteristica As String) As String
        Return "SELECT d.id_caracteristica, d.id_datos_caracteristicas_end_remesa, d.id_valor, d.valor " &
               "FROM gstpr_wm_datos_caracteristicas_end_remesa d " &
               "INNER JOIN (" &
               "SELECT id_caracteristica, MAX(id_datos_caracteristicas_end_remesa) AS id_max " &
               "FROM gstpr_wm_datos_caracteristicas_end_remesa " &
               "WHERE f_eliminar IS NULL AND id_end_remesa = " & idRemesa.ToString(System.Globalization.CultureInfo.InvariantCulture) &
               " AND id_caracteristica IN (" & idsCaracteristica & ") " &
               "GROUP BY id_caracteristica) mx ON mx.id_max = d.id_datos_caracteristicas_end_remesa"
    End Function

    Private Function ExisteOtraRemesaConCod(funciones As Funciones, cod As String, idExcluir As Integer) As Boolean
        ' Missing inputs report that no duplicate exists.
        If funciones Is Nothing OrElse String.IsNullOrWhiteSpace(cod) OrElse idExcluir <= 0 Then Return False

        ' The code is trimmed and single quotes are doubled before being embedded in the literal.
        Dim codValue = cod.Trim().Replace("'", "''")
        ' Any non-blank id means another live remesa in the same asunto (funciones._asunto)
        ' already uses this code; the remesa being edited is excluded by id.
        Return Not String.IsNullOrWhiteSpace(funciones.Consulta_string(
            "SELECT id_end_remesa FROM gstpr_wm_end_remesas " &
            "WHERE f_eliminar IS NULL AND id_asunto = " & funciones._asunto.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " AND cod_end_remesa = '" & codValue & "' AND id_end_remesa <> " & idExcluir.ToString(System.Globalization.CultureInfo.InvariantCulture),
            "id_end_remesa"))
    End Function

    Public Function CargarDatosRemesaParaEdicion(funciones As Funciones, idRemesa As Integer) As DatosRemesaEdicion
        Dim datos As New DatosRemesaEdicion() With {.IdRemesa = idRemesa}
        ' On invalid input only IdRemesa is set, and every other field keeps its default.
        If funciones Is Nothing OrElse idRemesa <= 0 Then Return datos

        Dim codRemesaText = funciones.Consulta_string(
            "SELECT cod_end_remesa FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_end_remesa = " &
            idRemesa.ToString(System.Globalization.CultureInfo.InvariantCulture),
            "cod_end_remesa")
        ' A missing code becomes an empty string.
        datos.CodRemesa = (If(codRemesaText, "")).Trim()
        datos.EsGeneral = EsRemesaGeneral(funciones, idRemesa)

        ' Only these four characteristics are loaded, each through its latest live row.
        Dim idsCaracteristica = String.Join(",", {CarRemesaLaboratorio, CarRemesaFecha, CarRemesaVentana, CarRemesaTecnico}.Select(Function(x) x.ToString(System.Globalization.CultureInfo.InvariantCulture)))
        Dim dt As DataTable = funciones.Consulta_datatable(SqlUltimasCaracteristicasRemesa(idRemesa, idsCaracteristica))
        If dt Is Nothing Then Return datos

        For Each row As DataRow In dt.Rows
            Dim idCaracteristica = Convert.ToInt32(row("id_caracteristica"), System.Globalization.CultureInfo.InvariantCulture)
            Dim idValor = Convert.ToInt32(row("id_valor"), System.Globalization.CultureInfo.InvariantCulture)
            ' A NULL text value becomes "", so the Txt and Nombre fields are never Nothing when a
            ' row exists.
            Dim valor As String = If(IsDBNull(row("valor")), "", Convert.ToString(row("valor"), System.Globalization.CultureInfo.InvariantCulture))

            ' A characteristic with no stored row leaves its fields at their defaults.
            Select Case idCaracteristica
                Case CarRemesaLaboratorio
                    datos.IdLaboratorio = idValor
                    datos.TxtLaboratorio = valor
                Case CarRemesaFecha
                    Dim fecha As DateTime
                    ' The strict "yyyy-MM-dd" form is tried first, then any invariant-culture
                    ' format. If both fail, Fecha is left unchanged.
                    If DateTime.TryParseExact(valor, "yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                        datos.Fecha = fecha
                    ElseIf DateTime.TryParse(valor, System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, fecha) Then
                        datos.Fecha = fecha
                    End If
                Case CarRemesaVentana
                    datos.IdVentana = idValor
                    datos.TxtVentana = valor
                Case CarRemesaTecnico
                    ' The technician's employee code comes from id_valor and the display name from
                    ' valor.
                    datos.CodEmpleadoTecnico = idValor
                    datos.NombreTecnico = valor
            End Select
        Next

        Return datos
    End Function

    ' ==================== CARGAR MOTIVOS DE RECHAZO ====================

    ''' <summary>
    ''' Carga motivos de rechazo desde DodoM_motivos_rechazo.
    ''' El COD es el nombre visible al cliente cuando existe alias; si no existe alias, usa descripcion.
    ''' </summary>
    Public Function CargarMotivosRechazo(idAsunto As Integer, Optional soloInternos As Boolean = False, Optional soloCliente As Boolean = False) As DataTable
        ' Each call builds its own Funciones for the asunto.
        Dim funciones As New Funciones(CStr(idAsunto), "", CStr(0))
        Dim filtroSql As String = ""

        ' Exactly one flag set restricts by category, and 'AMBOS' passes either side. Both flags
        ' set, or neither, means no category filter.
        If soloInternos AndAlso Not soloCliente Then
            filtroSql = " AND m.categoria IN ('INTERNO', 'AMBOS')"
        ElseIf soloCliente AndAlso Not soloInternos Then
            filtroSql = " AND m.categoria IN ('CLIENTE', 'AMBOS')"
        End If

        ' The alias join is limited to the asunto and to live, active aliases. A blank or missing
        ' alias falls back to descripcion, and rows are sorted by that visible cod.
        Return funciones.Consulta_datatable(
            "SELECT m.id_motivo_rechazo AS id, " &
            "COALESCE(NULLIF(TRIM(a.nombre_cliente), ''), m.descripcion) AS cod, " &
            "m.descripcion AS descripcion, " &
            "m.categoria AS categoria " &
            "FROM DodoM_motivos_rechazo m " &
            "LEFT JOIN DodoM_motivos_rechazo_alias a ON a.id_motivo_rechazo = m.id_motivo_rechazo AND a.id_asunto = " & idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND a.f_eliminar IS NULL AND a.activo = 1 " &
            "WHERE m.f_eliminar IS NULL AND m.activo = 1" & filtroSql & " " &
            "ORDER BY cod")
    End Function

    ''' <summary>
    ''' Carga informes activos (gstpr_wm_end_informes) del asunto para el combo informeCombo.
    ''' </summary>
    Public Function CargarInformesAsunto(idAsunto As Integer) As DataTable
        ' The rows come from SqlInformesAsuntoBase, newest code first.
        Dim funciones As New Funciones(CStr(idAsunto), "", CStr(0))
        Return funciones.Consulta_datatable(SqlInformesAsuntoBase(idAsunto))
    End Function

    Private Function SqlInformesAsuntoBase(idAsunto As Integer) As String
        ' The query lists only live informes of the asunto, as id and cod, in descending code
        ' order.
        Return "SELECT i.id_end_informe AS id, i.cod_end_informe AS cod " &
               "FROM gstpr_wm_end_informes i " &
               "WHERE i.f_eliminar IS NULL AND i.id_asunto = " & idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " &
               "ORDER BY i.cod_end_informe DESC"
    End Function

    Public Function EstadoUiPermiteCambiarInforme(estado As String, Optional codInformeVisible As String = "") As Boolean
        ' State comparison ignores case and surrounding spaces, and Nothing is treated as empty.
        Dim e = (If(estado, "")).Trim().ToLowerInvariant()
        If e = "informe" OrElse e = "informe_rechazado" OrElse e = "rechazado" OrElse e = "liberado" Then
            Return True
        End If

        Dim informe = (If(codInformeVisible, "")).Trim()
        ' Outside the listed states, a change is allowed only when a visible informe code exists
        ' and is not "0". For example, "0" or "" gives False and "INF-1" gives True.
        Return informe <> "" AndAlso Not String.Equals(informe, "0", StringComparison.Ordinal)
    End Function

    Public Function EstadoUiPermiteSacarDeInforme(estado As String, Optional codInformeVisible As String = "") As Boolean
        ' This applies the same state list and visible-code rule as EstadoUiPermiteCambiarInforme.
        Dim e = (If(estado, "")).Trim().ToLowerInvariant()
        If e = "informe" OrElse e = "informe_rechazado" OrElse e = "rechazado" OrElse e = "liberado" Then
            Return True
        End If

        Dim informe = (If(codInformeVisible, "")).Trim()
        Return informe <> "" AndAlso Not String.Equals(informe, "0", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Works like CargarContextoCambiarRemesa, but the LEFT JOIN picks each requerido's newest live
    ''' RI that has an informe, whether or not it has a remesa. It also carries id_motivo_rechazo.
    ''' </summary>
    Private Function CargarContextoCambiarInforme(funciones As Funciones, pares As IList(Of (IdUnion As Integer, IdEnd As Integer))) As ContextoCambiarInformePrefetch
        Dim ctx As New ContextoCambiarInformePrefetch()
        ' Missing inputs return an empty context instead of Nothing.
        If funciones Is Nothing OrElse pares Is Nothing OrElse pares.Count = 0 Then Return ctx

        Dim grupo = pares.Where(Function(p) p.IdUnion > 0 AndAlso p.IdEnd > 0).ToList()
        If grupo.Count = 0 Then Return ctx

        ' Requerido + liberado + datos del RI más reciente con informe (id_ri, id_informe e
        ' id_motivo_rechazo), en una sola consulta para todos los pares del grupo.
        Dim dt = funciones.Consulta_datatable(
            "SELECT rq.id_union, rq.id_end, rq.id_end_requerido, IFNULL(rq.liberado, 0) AS liberado, " &
            "IFNULL(ri.id_end_requerido_r_i, 0) AS id_ri, IFNULL(ri.id_end_informe, 0) AS id_informe, " &
            "IFNULL(ri.id_motivo_rechazo, 0) AS id_motivo_rechazo " &
            "FROM gstpr_wm_end_requeridos rq " &
            "LEFT JOIN (" &
            "  SELECT rq2.id_end_requerido, ri2.id_end_requerido_r_i, ri2.id_end_informe, IFNULL(ri2.id_motivo_rechazo, 0) AS id_motivo_rechazo" &
            "   FROM gstpr_wm_end_requeridos rq2" &
            "   INNER JOIN gstpr_wm_end_requeridos_r_i ri2 ON ri2.id_end_requerido = rq2.id_end_requerido AND ri2.f_eliminar IS NULL" &
            "   INNER JOIN (" &
            "    SELECT id_end_requerido, MAX(id_end_requerido_r_i) AS id_ri" &
            "     FROM gstpr_wm_end_requeridos_r_i" &
            "     WHERE f_eliminar IS NULL AND id_end_informe IS NOT NULL" &
            "     GROUP BY id_end_requerido" &
            "  ) mx ON mx.id_ri = ri2.id_end_requerido_r_i" &
            "   WHERE rq2.f_eliminar IS NULL" &
            ") ri ON ri.id_end_requerido = rq.id_end_requerido " &
            "WHERE rq.f_eliminar IS NULL" & SqlFiltroParesUnionEnd(grupo, "rq"))

        ' A Nothing table leaves the context empty.
        If dt Is Nothing Then Return ctx
        For Each row As DataRow In dt.Rows
            Dim idU = Convert.ToInt32(row("id_union"), System.Globalization.CultureInfo.InvariantCulture)
            Dim idE = Convert.ToInt32(row("id_end"), System.Globalization.CultureInfo.InvariantCulture)
            Dim clave = ClaveParUnionEnd(idU, idE)
            Dim idReq = Convert.ToInt32(row("id_end_requerido"), System.Globalization.CultureInfo.InvariantCulture)
            If idReq > 0 Then ctx.RequeridoPorPar(clave) = idReq
            ' As in the remesa context, only liberado = 1 counts as true.
            ctx.LiberadoPorPar(clave) = Convert.ToInt32(row("liberado"), System.Globalization.CultureInfo.InvariantCulture) = 1
            ' RI vigente con informe (la subconsulta ya exige id_end_informe no nulo y sin eliminar).
            Dim idRi = Convert.ToInt32(row("id_ri"), System.Globalization.CultureInfo.InvariantCulture)
            Dim idIn = Convert.ToInt32(row("id_informe"), System.Globalization.CultureInfo.InvariantCulture)
            Dim idMot = Convert.ToInt32(row("id_motivo_rechazo"), System.Globalization.CultureInfo.InvariantCulture)
            ' A NULL rejection reason arrives as 0. The triple is stored only when both the RI and
            ' the informe ids are positive.
            If idRi > 0 AndAlso idIn > 0 Then ctx.RiInformePorPar(clave) = (idRi, idIn, idMot)
        Next

        Return ctx
    End Function

    Public Function CodInformePorId(funciones As Funciones, idInforme As Integer) As String
        ' An invalid id returns "" without querying; a missing or deleted informe also yields "".
        If funciones Is Nothing OrElse idInforme <= 0 Then Return ""
        Return (If(funciones.Consulta_string(
            "SELECT cod_end_informe FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_end_informe = " & idInforme.ToString(System.Globalization.CultureInfo.InvariantCulture),
            "cod_end_informe"), "")).Trim()
    End Function

    Public Function CodRemesaGenericaAsunto(idAsunto As Integer, Optional codEnd As String = Nothing) As String
        Dim nombreAsunto = PorcentajeEndAsuntoConsultas.NombreAsunto(idAsunto)
        ' A Nothing or blank END code selects the shorter form.
        Dim codEndNormalizado = (If(codEnd, "")).Trim()
        If codEndNormalizado.Length = 0 Then Return "Generico_" & nombreAsunto & "_R"
        ' For codEnd " ab ", this returns "Generico_" & nombreAsunto & "_AB_R", with the code
        ' trimmed and uppercased.
        Return "Generico_" & nombreAsunto & "_" & codEndNormalizado.ToUpperInvariant() & "_R"
    End Function

End Module
