' Builds SQL text over the end requirement, link, remesa, informe and sector tables, runs it
' through a Funciones instance, and returns strings, tuples or DataTables. Every status lookup
' relies on one CASE expression, ConsultarEstadoCodEndUnionSqlExpr, which ranks an end's state on
' a union. ConsultarDetalleEstadoEndUnion adds the latest remesa and informe codes to that state.
' ResolverEstadoPortadorMuestreo runs the detail for the given end and its UT/Rx counterparts and
' keeps the state weighted highest by PesoEstadoPortadorMuestreo. The batch loaders limit their
' queries to union/end pairs with SqlFiltroParesUnionEnd and key each pair as an "union:end"
' string so later checks can use set lookups.
Partial Public Module PorcentajeEndMarcajeAcciones

    Private Const TablaUtRxOverride As String = "DodoM_porcentaje_end_ut_rx_override"

    Public Const CarRemesaCod As Integer = 85
    Public Const CarRemesaLaboratorio As Integer = 86
    Public Const CarRemesaFecha As Integer = 87
    Public Const CarRemesaVentana As Integer = 88
    Public Const CarRemesaTecnico As Integer = 92
    Public Const CarRemesaIdEnd As Integer = 93
    Public Const CarRemesaUbicacionFs As Integer = 94
    Private _endsPorAbreviatura As Dictionary(Of Integer, List(Of Integer))
    Private Const LongitudFallbackNombreLaboratorio As Integer = 3

    Public Const IdTipoFicheroRemesaEnd As Integer = 65
    Public Const IdTipoFicheroInformeEnd As Integer = 70


    Public Const ProcRevertirRechazoInforme As String = "revertir_rechazo_pe"

    Private Const ResultadoSectorRepetir As Integer = 2
    ''' <summary>
    ''' The rejection test in ConsultarEstadoCodEndUnionSqlExpr writes the value 1 as a literal
    ''' (resultado &lt;&gt; 1), so changing this constant alone does not change which sectors count
    ''' as rejected.
    ''' </summary>
    Private Const ResultadoSectorAceptado As Integer = 1

    Public Const TablaInformeInterno As String = "DodoM_end_informe_interno"
    Private Const ProcInformeEndRemesa As String = "informe_end"

    ''' <summary>
    ''' Opens its own Funciones for the asunto instead of taking one from the caller; the query text
    ''' comes from SqlRemesasAbiertasBase, which receives the incluirCerradas flag.
    ''' </summary>
    Public Function CargarRemesasAbiertas(idAsunto As Integer, Optional incluirCerradas As Boolean = False) As DataTable
        Dim mi_func As New Funciones(idAsunto, "", 0)
        Return mi_func.Consulta_datatable(SqlRemesasAbiertasBase(idAsunto, incluirCerradas))
    End Function

    ' -----------------------------------------------------------------------
    ' Actualiza id_union_ensayo en DodoM_porcentaje_end_batch para un end concreto
    ' con la unión indicada, sólo en las filas sin id_union_ensayo asignado.
    ' Caso especial: si idUnionPortadorAnterior > 0, también se actualizan las
    ' filas que apuntaban a la portadora anterior, y la unión recomendada se
    ' traslada a la nueva si coincidía con la anterior.
    ' -----------------------------------------------------------------------
    Private Sub ActualizarIdUnionEnsayoBatch(funciones As Funciones,
                                                    authId As String,
                                                    idAsunto As Integer,
                                                    idEnd As Integer,
                                                    idUnionPortadorAnterior As Integer,
                                                    idUnionNueva As Integer)
        ' Any missing helper or non-positive asunto, end or new union makes this a silent no-op,
        ' while a non-positive idUnionPortadorAnterior is not an error and just selects the plain
        ' fill-empty path.
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idEnd <= 0 OrElse idUnionNueva <= 0 Then
            Return
        End If

        Dim idAsuntoTxt = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim idEndTxt = idEnd.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim idUnionNuevaTxt = idUnionNueva.ToString(Globalization.CultureInfo.InvariantCulture)
        ' A null authId becomes an empty string, and single quotes are doubled so the value stays
        ' inside the e_modif literal.
        Dim authIdSql = If(authId, "").Replace("'", "''")
        ' By default only rows with no id_union_ensayo yet are filled, so a union already chosen
        ' on a batch row is kept.
        Dim filtroReferencia = " AND bh.id_union_ensayo IS NULL"
        Dim predRecomendada = ""


        ' Example: with anterior 12 and nueva 34, rows holding NULL or 12 get 34, and a
        ' recommended value of 12 becomes 34 while any other recommended value is left as it was.
        If idUnionPortadorAnterior > 0 Then
            Dim idPortAnteriorTxt = idUnionPortadorAnterior.ToString(Globalization.CultureInfo.InvariantCulture)
            filtroReferencia = " AND (bh.id_union_ensayo IS NULL OR bh.id_union_ensayo = " & idPortAnteriorTxt & ")"
            ' The fragment ends with a comma and a space so it splices into the SET list just
            ' before e_modif.
            predRecomendada = "    bh.id_union_ensayo_recomendada = IF(bh.id_union_ensayo_recomendada = " & idPortAnteriorTxt & ", " & idUnionNuevaTxt & ", bh.id_union_ensayo_recomendada), "
        End If

        ' The INNER JOIN limits the update to batches that list the new union in
        ' DodoM_porcentaje_end_batch_union, so a batch without that union keeps its NULL or old
        ' value even when it matches the filter; soft-deleted batches are skipped.
        funciones.ejecutar_update(
            "UPDATE DodoM_porcentaje_end_batch bh " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu " &
            "  ON bu.id_batch = bh.id_batch AND bu.id_union = " & idUnionNuevaTxt & " " &
            "SET bh.id_union_ensayo = " & idUnionNuevaTxt & ", " &
            predRecomendada &
            "    bh.e_modif = '" & authIdSql & "', " &
            "    bh.f_modif = NOW() " &
            "WHERE bh.f_eliminar IS NULL " &
            "  AND bh.id_asunto = " & idAsuntoTxt & " " &
            " AND bh.id_end = " & idEndTxt & filtroReferencia)
    End Sub

    ' Devuelve el estado resumido de un end en una union:
    '   liberado | informe_rechazado | informe | remesa | n_a_sin_informe | ok_sin_informe | marcado | sin_marcar
    Public Function ConsultarEstadoCodEndUnion(funciones As Funciones, idUnion As Integer, idEnd As Integer) As String
        ' Invalid input returns an empty string, not "sin_marcar"; EsEstadoPortadorSoloSwap treats
        ' both the same way.
        If funciones Is Nothing OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return ""
        Dim idUnionTxt = idUnion.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim idEndTxt   = idEnd.ToString(Globalization.CultureInfo.InvariantCulture)
        ' The SELECT has no FROM clause because every branch of the CASE is a self-contained
        ' subquery on the literal ids.
        Dim sql = "SELECT " & ConsultarEstadoCodEndUnionSqlExpr(idUnionTxt, idEndTxt) & " AS estado"
        Return funciones.Consulta_string(sql, "estado").Trim().ToLowerInvariant()
    End Function

    ' Devuelve tupla (estadoCod, remesa, informe, vBOk, nAplicable) para el tooltip
    Public Function ConsultarDetalleEstadoEndUnion(funciones As Funciones, idUnion As Integer, idEnd As Integer) As (estadoCod As String, remesa As String, informe As String, vBOk As Object, nAplicable As Object)
        ' Invalid input gives an empty state code, while a query that returns no row gives
        ' "sin_marcar".
        If funciones Is Nothing OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return ("", "", "", Nothing, Nothing)
        Dim idUnionTxt = idUnion.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim idEndTxt = idEnd.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim sql As String
        ' The remesa and informe subqueries each take the newest link row that holds a remesa
        ' or informe, so they can come from different link rows.
        sql = "SELECT " & ConsultarEstadoCodEndUnionSqlExpr(idUnionTxt, idEndTxt) & " AS estado_cod, " &
              "(SELECT rem.cod_end_remesa FROM gstpr_wm_end_requeridos rq_r" &
              " INNER JOIN gstpr_wm_end_requeridos_r_i ri_r ON ri_r.id_end_requerido = rq_r.id_end_requerido AND ri_r.f_eliminar IS NULL" &
              " LEFT JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri_r.id_end_remesa AND rem.f_eliminar IS NULL" &
              " WHERE rq_r.id_union = " & idUnionTxt & " AND rq_r.id_end = " & idEndTxt & " AND rq_r.f_eliminar IS NULL AND ri_r.id_end_remesa IS NOT NULL ORDER BY ri_r.id_end_requerido_r_i DESC LIMIT 1) AS remesa, " &
              "(SELECT inf.cod_end_informe FROM gstpr_wm_end_requeridos rq_i" &
              " INNER JOIN gstpr_wm_end_requeridos_r_i ri_i ON ri_i.id_end_requerido = rq_i.id_end_requerido AND ri_i.f_eliminar IS NULL" &
              " LEFT JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri_i.id_end_informe AND inf.f_eliminar IS NULL" &
              " WHERE rq_i.id_union = " & idUnionTxt & " AND rq_i.id_end = " & idEndTxt & " AND rq_i.f_eliminar IS NULL AND ri_i.id_end_informe IS NOT NULL ORDER BY ri_i.id_end_requerido_r_i DESC LIMIT 1) AS informe, " &
              "(SELECT rq_v.v_b_ok FROM gstpr_wm_end_requeridos rq_v WHERE rq_v.id_union = " & idUnionTxt & " AND rq_v.id_end = " & idEndTxt & " AND rq_v.f_eliminar IS NULL LIMIT 1) AS v_b_ok, " &
              "(SELECT rq_n.n_a FROM gstpr_wm_end_requeridos rq_n WHERE rq_n.id_union = " & idUnionTxt & " AND rq_n.id_end = " & idEndTxt & " AND rq_n.f_eliminar IS NULL LIMIT 1) AS n_a"
        ' Because the SELECT has no FROM clause, a successful query yields exactly one row; the
        ' empty-table branch covers only a missing result.
        Dim dt = funciones.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ("sin_marcar", "", "", Nothing, Nothing)
        Dim row = dt.Rows(0)
        ' Convert.ToString turns a DBNull from a subquery that found nothing into an empty string,
        ' so remesa and informe come back as "" rather than failing.
        Dim estadoCod = Convert.ToString(row("estado_cod"), Globalization.CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
        Dim remesa = Convert.ToString(row("remesa"), Globalization.CultureInfo.InvariantCulture).Trim()
        Dim informe = Convert.ToString(row("informe"), Globalization.CultureInfo.InvariantCulture).Trim()
        ' v_b_ok and n_a keep their raw database values, with DBNull mapped to Nothing, because
        ' TextoEstadoVisibleDetalleMarcaje receives them as Object.
        Dim vBOk = If(row.IsNull("v_b_ok"), Nothing, row("v_b_ok"))
        Dim nAplicable = If(row.IsNull("n_a"), Nothing, row("n_a"))
        Return (estadoCod, remesa, informe, vBOk, nAplicable)
    End Function

    ''' <summary>
    ''' Expresión SQL que determina el estado resumido de un end para una union concreta.
    ''' Ordena la evaluación de mayor a menor prioridad:
    '''   liberado ▸ informe_rechazado ▸ informe ▸ remesa ▸ n_a_sin_informe ▸ ok_sin_informe ▸ marcado ▸ sin_marcar
    ''' </summary>
    Private Function ConsultarEstadoCodEndUnionSqlExpr(unionIdExpr As String, endIdExpr As String) As String
        ' Un informe es "activo" si lleva un informe y NO está rechazado.
        ' Rechazado: tiene al menos un sector con resultado <> 1.
        Dim tieneInformeRechazado =
            "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e" &
            " INNER JOIN gstpr_wm_end_requeridos_r_i ri_e ON ri_e.id_end_requerido = rq_e.id_end_requerido AND ri_e.f_eliminar IS NULL AND ri_e.id_end_informe IS NOT NULL" &
            " WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " AND rq_e.f_eliminar IS NULL" &
            " AND IFNULL(rq_e.liberado, 0) = 0" &
            " AND EXISTS (SELECT 1 FROM gstpr_wm_end_sectores sc_e WHERE sc_e.id_end_requerido = rq_e.id_end_requerido AND sc_e.f_eliminar IS NULL AND sc_e.id_end_requerido_r_i IS NOT NULL AND sc_e.resultado <> 1))"
        ' This test does not exclude rejected informes by itself; it yields "informe" only because
        ' the CASE tests tieneInformeRechazado first. Sectors whose resultado is NULL never
        ' satisfy "<> 1", so they do not count as rejected.
        Dim tieneInformeActivo =
            "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e" &
            " INNER JOIN gstpr_wm_end_requeridos_r_i ri_e ON ri_e.id_end_requerido = rq_e.id_end_requerido AND ri_e.f_eliminar IS NULL AND ri_e.id_end_informe IS NOT NULL" &
            " WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " AND rq_e.f_eliminar IS NULL" &
            " AND IFNULL(rq_e.liberado, 0) = 0)"
        ' The arguments are pasted in as raw SQL, so callers may pass id text or column
        ' expressions. The first matching WHEN wins; for example, a requirement with liberado = 1
        ' and a failing sector still reads 'liberado'. The YEAR(...) > 1 checks let a zero date in
        ' n_a or v_b_ok count as unset, so such a row falls through to 'marcado'.
        Return "CASE " &
            "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " AND rq_e.f_eliminar IS NULL AND IFNULL(rq_e.liberado, 0) = 1) THEN 'liberado' " &
            "WHEN " & tieneInformeRechazado & " THEN 'informe_rechazado' " &
            "WHEN " & tieneInformeActivo & " THEN 'informe' " &
            "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e INNER JOIN gstpr_wm_end_requeridos_r_i ri_e ON ri_e.id_end_requerido = rq_e.id_end_requerido AND ri_e.f_eliminar IS NULL WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " AND rq_e.f_eliminar IS NULL AND ri_e.id_end_remesa IS NOT NULL) THEN 'remesa' " &
            "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " AND rq_e.f_eliminar IS NULL AND rq_e.n_a IS NOT NULL AND YEAR(IFNULL(rq_e.n_a, '1900-01-01')) > 1) THEN 'n_a_sin_informe' " &
            "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " AND rq_e.f_eliminar IS NULL AND rq_e.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq_e.v_b_ok, '1900-01-01')) > 1) THEN 'ok_sin_informe' " &
            "WHEN EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos rq_e WHERE rq_e.id_union = " & unionIdExpr & " AND rq_e.id_end = " & endIdExpr & " AND rq_e.f_eliminar IS NULL) THEN 'marcado' " &
            "ELSE 'sin_marcar' END"
    End Function

    ''' <summary>True si el end NO requiere ensayos adicionales (sólo marcado, sin marcar o sin estado).</summary>
    Public Function EsEstadoPortadorSoloSwap(estadoCod As String) As Boolean
        ' The check is null-safe and case-insensitive, and "" counts as swap-only, so an invalid
        ' lookup that yields an empty code also returns True here.
        Dim c = (If(estadoCod, "")).Trim().ToLowerInvariant()
        Return c = "marcado" OrElse c = "sin_marcar" OrElse c = ""
    End Function

    ''' <summary>Resuelve id_union por cod_union dentro de un asunto (busca exacto o casi exacto).</summary>
    Public Function ConsultarIdUnionPorCodAsunto(funciones As Funciones, idAsunto As Integer, codUnion As String) As Integer
        ' An exact trimmed cod_union match wins over a suffix match; see
        ' BuscarIdUnionPorCodAsunto.
        Return BuscarIdUnionPorCodAsunto(funciones, idAsunto, codUnion)
    End Function

    ''' <summary>
    ''' Resuelve el estado del portador considerando también los end de la familia
    ''' excluyente UT/Rx. El estado final es el más avanzado entre ellos.
    ''' Devuelve (estadoCod, estadoTexto, codEndVisible).
    ''' </summary>
    Public Function ResolverEstadoPortadorMuestreo(funciones As Funciones, idUnionPortador As Integer, idEnd As Integer, codEnd As String) As (estadoCod As String, estadoTexto As String, codEndVisible As String)
        ' Returns three empty strings, not "sin_marcar", when the portador is invalid; idEnd is
        ' not checked here, and a non-positive id is skipped in the loop below.
        If funciones Is Nothing OrElse idUnionPortador <= 0 Then Return ("", "", "")

        Dim existentes As New List(Of (IdEnd As Integer, CodEnd As String))
        ' The caller's own end is always the first candidate, so it wins any tie in weight against
        ' a counterpart.
        existentes.Add((idEnd, (If(codEnd, "")).Trim()))

        Dim codEndNormalizado = (If(codEnd, "")).Trim()
        ' A UT-family code adds the Rx, RxATT and RxDTT ends, and a public Rx-family code adds UT.
        ' Each counterpart is looked up by cod_end and dropped when it is not found (0) or equals
        ' the caller's end.
        If PorcentajeEndLiberacionConsultas.EndUsaExclusionMutuaUtRx(codEndNormalizado) Then
            If PorcentajeEndLiberacionConsultas.EsEndFamiliaUt(codEndNormalizado) Then
                For Each familia As String In {"Rx", "RxATT", "RxDTT"}
                    Dim idPersist = IdEndPorCodMarcaje(funciones, familia)
                    If idPersist > 0 AndAlso idPersist <> idEnd Then
                        existentes.Add((idPersist, familia))
                    End If
                Next
            ElseIf PorcentajeEndLiberacionConsultas.EsEndFamiliaRxPublico(codEndNormalizado) Then
                Dim idUt = IdEndPorCodMarcaje(funciones, "UT")
                If idUt > 0 AndAlso idUt <> idEnd Then
                    existentes.Add((idUt, "UT"))
                End If
            End If
        End If

        ' The starting weight of -1 lets the first candidate with a positive id replace this
        ' default even when it is "sin_marcar" (weight 0). When idEnd is non-positive and no
        ' counterpart is found, the result stays ("sin_marcar", "", "").
        Dim mejor = ("sin_marcar", "", "")
        Dim mejorPeso = -1
        For Each par In existentes
            If par.IdEnd <= 0 Then Continue For
            Dim detalle = ConsultarDetalleEstadoEndUnion(funciones, idUnionPortador, par.IdEnd)
            Dim peso = PesoEstadoPortadorMuestreo(detalle.estadoCod)
            ' The strict comparison keeps the earlier candidate on ties; for example, UT at
            ' "informe" (50) beats Rx at "informe_rechazado" (50) when UT is the caller's end.
            If peso <= mejorPeso Then Continue For

            mejorPeso = peso
            Dim textoVisible = PorcentajeEndLiberacionConsultas.TextoEstadoVisibleDetalleMarcaje(
                detalle.estadoCod,
                detalle.remesa,
                detalle.informe,
                "",
                detalle.vBOk,
                detalle.nAplicable,
                "")
            ' Falls back to the raw state code when the helper produces no visible text, so a
            ' known state never shows blank.
            If textoVisible = "" AndAlso detalle.estadoCod <> "" Then textoVisible = detalle.estadoCod
            ' codEndVisible is the family label used for the lookup ("Rx", "RxATT", "RxDTT", "UT")
            ' or the caller's trimmed code.
            mejor = (detalle.estadoCod, textoVisible, par.CodEnd)
        Next

        Return mejor
    End Function

    ''' <summary>
    ''' Determina si el portador requiere al menos un ensayo adicional.
    ''' Reutiliza la resolución de estado amalgamado del portador.
    ''' </summary>
    Public Function PortadorRequiereEnsayoAdicional(funciones As Funciones, idUnionPortador As Integer, idEnd As Integer, codEnd As String) As Boolean
        If funciones Is Nothing OrElse idUnionPortador <= 0 Then Return False
        ' Example: if UT reads "marcado" but its Rx counterpart reads "remesa", the merged state
        ' is "remesa", which is not swap-only, so the result is True.
        Dim estadoCod = ResolverEstadoPortadorMuestreo(funciones, idUnionPortador, idEnd, codEnd).estadoCod
        Return Not EsEstadoPortadorSoloSwap(estadoCod)
    End Function

    ''' <summary>
    ''' Unknown codes weigh 5, above "sin_marcar" (0) but below "marcado" (10), so an unexpected
    ''' code can displace an unmarked candidate but not a marked one.
    ''' </summary>
    Private Function PesoEstadoPortadorMuestreo(estadoCod As String) As Integer
        Select Case (If(estadoCod, "")).Trim().ToLowerInvariant()
            Case "liberado" : Return 60
            Case "rechazado", "informe", "informe_rechazado" : Return 50
            Case "remesa" : Return 40
            Case "n_a_sin_informe", "ok_sin_informe" : Return 30
            Case "marcado" : Return 10
            Case "sin_marcar" : Return 0
            Case Else : Return 5
        End Select
    End Function

    ''' <summary>
    ''' Only non-deleted unions whose non-deleted isometric belongs to the asunto are searched; a
    ''' blank code or invalid asunto returns 0 without querying.
    ''' </summary>
    Private Function BuscarIdUnionPorCodAsunto(funciones As Funciones, idAsunto As Integer, codUnion As String) As Integer
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return 0
        Dim codLimpio = (If(codUnion, "")).Trim()
        If codLimpio = "" Then Return 0

        Dim codSql = codLimpio.Replace("'", "''")
        ' An exact trimmed match ranks 0 and a suffix match (LIKE '%code') ranks 1, with the
        ' lowest id_union breaking ties. For example, code "12" picks union "12" if it exists,
        ' otherwise the lowest-id union ending in "12", such as "A-12".
        Dim sql = "SELECT u.id_union, TRIM(u.cod_union) AS cod_union " &
                  "FROM gstpr_wm_uniones u " &
                  "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                  "WHERE u.f_eliminar IS NULL AND i.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & " " &
                  "AND (TRIM(u.cod_union) = '" & codSql & "' OR TRIM(u.cod_union) LIKE '%" & codSql & "') " &
                  "ORDER BY CASE WHEN TRIM(u.cod_union) = '" & codSql & "' THEN 0 ELSE 1 END, u.id_union LIMIT 1"
        Dim dt = funciones.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0

        Return Convert.ToInt32(dt.Rows(0)("id_union"), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Example: pairs (5,2) and (6,3) with alias "rq" produce " AND ((rq.id_union = 5 AND rq.id_end
    ''' = 2) OR (rq.id_union = 6 AND rq.id_end = 3))". A blank alias leaves the columns unprefixed.
    ''' </summary>
    Private Function SqlFiltroParesUnionEnd(pares As IEnumerable(Of (IdUnion As Integer, IdEnd As Integer)),
                                            Optional aliasTabla As String = "rq") As String
        Dim paresLista = If(pares, Enumerable.Empty(Of (IdUnion As Integer, IdEnd As Integer))).ToList()
        ' An empty or null pair list returns a false predicate, so the query finds no rows instead
        ' of running without a pair filter.
        If paresLista.Count = 0 Then Return " AND 1=0"

        Dim prefijo = ""
        If Not String.IsNullOrWhiteSpace(aliasTabla) Then
            prefijo = aliasTabla.Trim() & "."
        End If

        Dim condiciones = paresLista.Select(Function(p) $"({prefijo}id_union = {p.IdUnion} AND {prefijo}id_end = {p.IdEnd})")
        Return " AND (" & String.Join(" OR ", condiciones) & ")"
    End Function

    ''' <summary>
    ''' Produces keys such as "5:2"; this format must match how ParesConRequerido entries are looked
    ''' up.
    ''' </summary>
    Private Function ClaveParUnionEnd(idUnion As Integer, idEnd As Integer) As String
        Return idUnion.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & idEnd.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Runs at most two queries: one for unions with a non-null diametro and one for pairs that
    ''' already have a live requirement. A null or empty pair list returns an empty prefetch without
    ''' touching the database.
    ''' </summary>
    Private Function CargarValidacionMarcajeRemesa(funciones As Funciones,
                                                   pares As IEnumerable(Of (IdUnion As Integer, IdEnd As Integer))) As ValidacionMarcajeRemesaPrefetch
        Dim precarga As New ValidacionMarcajeRemesaPrefetch()
        Dim paresLista = If(pares, Enumerable.Empty(Of (IdUnion As Integer, IdEnd As Integer))).ToList()
        If paresLista.Count = 0 Then Return precarga

        ' Union ids of zero or less are dropped only from the diametro query; the requirement
        ' query below still filters on every pair as given.
        Dim idUnionesLista = paresLista.
                             Select(Function(mi_par) mi_par.IdUnion).
                             Where(Function(idUnionItem) idUnionItem > 0).
                             Distinct().
                             ToList()

        If idUnionesLista.Count > 0 Then
            Dim dtDiametro = funciones.Consulta_datatable(
                "SELECT id_union FROM gstpr_wm_datos_caracteristicas_union_generales " &
                "WHERE f_eliminar IS NULL AND diametro IS NOT NULL AND id_union IN (" &
                String.Join(",", idUnionesLista.Select(Function(idUnionItem) idUnionItem.ToString(Globalization.CultureInfo.InvariantCulture))) &
                ")")

            For Each drDiametro As DataRow In dtDiametro.Rows
                precarga.UnionesConDiametro.Add(
                    Convert.ToInt32(drDiametro("id_union"), Globalization.CultureInfo.InvariantCulture))
            Next
        End If

        ' Passes an empty alias because this FROM clause gives the table no alias.
        Dim dtRequeridos = funciones.Consulta_datatable(
            "SELECT id_union, id_end FROM gstpr_wm_end_requeridos " &
            "WHERE f_eliminar IS NULL" &
            SqlFiltroParesUnionEnd(paresLista, ""))

        For Each drRequerido As DataRow In dtRequeridos.Rows
            Dim idUnion = Convert.ToInt32(drRequerido("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim idEnd = Convert.ToInt32(drRequerido("id_end"), Globalization.CultureInfo.InvariantCulture)
            precarga.ParesConRequerido.Add(ClaveParUnionEnd(idUnion, idEnd))
        Next

        Return precarga
    End Function

    ''' <summary>
    ''' The LEFT JOIN returns one row per live link row, so a requirement with several links appears
    ''' several times. A requirement with no link appears once, with id_remesa and id_informe set to
    ''' 0.
    ''' </summary>
    Private Function CargarRequeridosEstadoRemesa(funciones As Funciones,
                                                  pares As IList(Of (IdUnion As Integer, IdEnd As Integer))) As DataTable
        If pares Is Nothing OrElse pares.Count = 0 Then Return New DataTable()

        Return funciones.Consulta_datatable(
            "SELECT rq.id_end_requerido, rq.id_union, rq.id_end, " &
            "IFNULL(ri.id_end_remesa, 0) AS id_remesa, IFNULL(ri.id_end_informe, 0) AS id_informe " &
            "FROM gstpr_wm_end_requeridos rq " &
            "LEFT JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "WHERE rq.f_eliminar IS NULL" &
            SqlFiltroParesUnionEnd(pares, "rq"))
    End Function

    ''' <summary>
    ''' Non-positive and duplicate ids are dropped first, and a list with nothing left returns an
    ''' empty table without querying.
    ''' </summary>
    Private Function CargarRequeridosPorIds(funciones As Funciones,
                                            idRequeridos As IList(Of Integer)) As DataTable
        If idRequeridos Is Nothing OrElse idRequeridos.Count = 0 Then Return New DataTable()

        Dim idsLista = idRequeridos.
                       Where(Function(idRequerido) idRequerido > 0).
                       Distinct().
                       ToList()
        If idsLista.Count = 0 Then Return New DataTable()

        ' Returns one row per requirement. The newest remesa link and the newest informe link are
        ' chosen separately by highest link id, so they may come from different link rows; a
        ' missing link reads 0, and a NULL liberado reads 0.
        Return funciones.Consulta_datatable(
            "SELECT rq.id_end_requerido, rq.id_union, rq.id_end, IFNULL(rq.liberado, 0) AS liberado, rq.v_b_ok, " &
            "IFNULL((SELECT ri_r.id_end_remesa FROM gstpr_wm_end_requeridos_r_i ri_r" &
            " WHERE ri_r.id_end_requerido = rq.id_end_requerido AND ri_r.f_eliminar IS NULL" &
            " AND ri_r.id_end_remesa IS NOT NULL" &
            " ORDER BY ri_r.id_end_requerido_r_i DESC LIMIT 1), 0) AS id_remesa, " &
            "IFNULL((SELECT ri_i.id_end_informe FROM gstpr_wm_end_requeridos_r_i ri_i" &
            " WHERE ri_i.id_end_requerido = rq.id_end_requerido AND ri_i.f_eliminar IS NULL" &
            " AND ri_i.id_end_informe IS NOT NULL" &
            " ORDER BY ri_i.id_end_requerido_r_i DESC LIMIT 1), 0) AS id_informe " &
            "FROM gstpr_wm_end_requeridos rq " &
            "WHERE rq.f_eliminar IS NULL AND rq.id_end_requerido IN (" &
            String.Join(",", idsLista.Select(Function(idRequerido) idRequerido.ToString(Globalization.CultureInfo.InvariantCulture))) &
            ")")
    End Function

    ''' <summary>
    ''' Any casing of "PAUT" or "UT" maps to "PAUT" and any casing of "Rx" maps to "Rx"; everything
    ''' else, including "RxATT" or blank input, maps to "".
    ''' </summary>
    Private Function NormalizarValorUtRxOverride(valor As String) As String
        Dim v = (If(valor, "")).Trim()
        If v = "" Then Return ""
        If String.Equals(v, "PAUT", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(v, "UT", StringComparison.OrdinalIgnoreCase) Then
            Return "PAUT"
        End If
        If String.Equals(v, "Rx", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(v, "RX", StringComparison.OrdinalIgnoreCase) Then
            Return "Rx"
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns an empty string for a non-positive id, and the looked-up code comes back trimmed.
    ''' </summary>
    Private Function CodEndPorIdMarcaje(funciones As Funciones, idEnd As Integer) As String
        If funciones Is Nothing OrElse idEnd <= 0 Then Return ""
        Dim dt = funciones.Consulta_string("SELECT cod_end FROM gstpr_wm_end WHERE id_end = " & idEnd.ToString(Globalization.CultureInfo.InvariantCulture), "cod_end")
        Return (If(dt, "")).Trim()
    End Function

    ''' <summary>
    ''' Matches cod_end exactly after trimming and quote-doubling; an empty or non-numeric result
    ''' gives 0, which ResolverEstadoPortadorMuestreo treats as not found.
    ''' </summary>
    Private Function IdEndPorCodMarcaje(funciones As Funciones, codEnd As String) As Integer
        If funciones Is Nothing OrElse String.IsNullOrWhiteSpace(codEnd) Then Return 0
        Dim codSql = codEnd.Trim().Replace("'", "''")
        Dim idTexto = funciones.Consulta_string("SELECT id_end FROM gstpr_wm_end WHERE cod_end = '" & codSql & "'", "id_end")
        Dim idEnd As Integer
        If Integer.TryParse(idTexto, idEnd) Then Return idEnd
        Return 0
    End Function

End Module
