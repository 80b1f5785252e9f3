' Decides, for each weld union given as a DataRow or grid row, whether its effective UT/Rx
' technique is "Rx" or "PAUT", whether an END code applies to it given heat treatment, and how
' many END are required from a percentage. ResolverEndUtRxEfectivo is the main path: SW type and
' Taller location force Rx, then a per-row override column, then a caller dictionary keyed by
' id_union, then automatic resolution. Automatic resolution tries the database rules in
' PorcentajeEndUtRxReglas when an asunto id is given and otherwise falls back to the legacy
' Hastelloy/BW/diameter checks. Resolved values pass through NormalizarUtRxEfectivoTipoUnion, so
' SW and Taller keep turning PAUT into Rx. The FiltrarIds functions answer the SW and Taller
' questions for many union ids with one query each, and the count helpers share
' EndRequeridosTeoricos for rounding up.
Imports MySqlConnector

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>Grid legacy: cupo Familia Rx en pivot/mapas `_pct`/`_id_end_requerido` y DataRow del pivot.</summary>
    Public Function UnionTieneCupoFamiliaRxEnGridRow(dgv As DataGridView, row As DataGridViewRow) As Boolean
        ' Any of the three Rx family codes counts, and the first column set showing a cupo returns
        ' True; a row without any of the mapped columns yields False.
        If dgv Is Nothing OrElse row Is Nothing Then Return False
        For Each codEnd In {"Rx", "RxATT", "RxDTT"}
            ' Column names are built from whatever prefix SafeCodEndCol returns for the code, plus
            ' the suffixes _id_end_requerido, _pct and _aplica_ut_rx.
            Dim pref = SafeCodEndCol(codEnd)
            Dim colId = pref & "_id_end_requerido"
            If dgv.Columns.Contains(colId) Then
                Dim vId = row.Cells(colId).Value
                ' A non-null required END id alone is enough, whatever the percentage.
                If vId IsNot Nothing AndAlso Not IsDBNull(vId) Then Return True
            End If
            Dim colPct = pref & "_pct"
            If dgv.Columns.Contains(colPct) Then
                Dim vPct = row.Cells(colPct).Value
                ' The percentage is read with the invariant culture; zero or negative means no
                ' cupo.
                If vPct IsNot Nothing AndAlso Not IsDBNull(vPct) AndAlso Convert.ToDecimal(vPct, Globalization.CultureInfo.InvariantCulture) > 0D Then Return True
            End If
            Dim colUt = pref & "_aplica_ut_rx"
            If dgv.Columns.Contains(colUt) Then
                Dim vUt = row.Cells(colUt).Value
                ' The _aplica_ut_rx flag counts only together with a positive _pct; with the flag
                ' at 1 and no _pct column it adds nothing.
                If vUt IsNot Nothing AndAlso Not IsDBNull(vUt) AndAlso
                   Convert.ToInt32(vUt, Globalization.CultureInfo.InvariantCulture) = 1 AndAlso
                   dgv.Columns.Contains(colPct) Then
                    Dim vPct = row.Cells(colPct).Value
                    If vPct IsNot Nothing AndAlso Not IsDBNull(vPct) AndAlso
                       Convert.ToDecimal(vPct, Globalization.CultureInfo.InvariantCulture) > 0D Then Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>DRV/ResumenRx: unión con radiografía activa usando el mismo criterio que el pivot.</summary>
    Public Function UnionTieneRadiografiaActivaEnFila(row As DataRow) As Boolean
        ' Delegates entirely to UnionTieneCupoFamiliaRxEnPivot; no radiography-specific check is
        ' made here.
        Return UnionTieneCupoFamiliaRxEnPivot(row)
    End Function

    ''' <summary>Grid marcaje materiales/despachador: delega en UnionTieneCupoFamiliaRxEnGridRow.</summary>
    Public Function UnionTieneRadiografiaActivaEnGridRow(dgv As DataGridView, row As DataGridViewRow) As Boolean
        ' Grid callers get exactly the cupo check's answer, with no separate radiography rule.
        Return UnionTieneCupoFamiliaRxEnGridRow(dgv, row)
    End Function

    ''' <summary>Indica si el END aplica a la unión según su familia y el tratamiento térmico.</summary>
    Public Function EndRadUtAplicaEnUnion(utRxEfectivo As String, codEnd As String, isTratamientoTermico As Boolean) As Boolean
        ' utRxEfectivo is passed along, but the legacy rule decides only from codEnd and the
        ' heat-treatment flag.
        Return EndRadUtAplicaEnUnionLegacy(utRxEfectivo, codEnd, isTratamientoTermico)
    End Function

    Public Function EndRadUtAplicaEnUnionLegacy(utRxEfectivo As String, codEnd As String, isTratamientoTermico As Boolean) As Boolean
        ' Order matters: UT is tested first and always applies; simple Rx and PM codes apply only
        ' without heat treatment, while ATT, DTT and PWHT codes apply only with it. For example, a
        ' code matched by EsEndRxAtt with the flag False returns False.
        If EsEndFamiliaUt(codEnd) Then Return True
        If EsEndRxSimple(codEnd) Then Return If(isTratamientoTermico, False, True)
        If EsEndRxAtt(codEnd) Then Return isTratamientoTermico
        If EsEndRxDtt(codEnd) Then Return isTratamientoTermico
        If EsEndPmSimple(codEnd) Then Return If(isTratamientoTermico, False, True)
        If EsEndPmAtt(codEnd) Then Return isTratamientoTermico
        If EsEndPmDtt(codEnd) Then Return isTratamientoTermico
        If EsEndPwht(codEnd) Then Return isTratamientoTermico
        ' Codes that match none of the families apply unconditionally.
        Return True
    End Function

    Public Function EsEndFamiliaUt(codEnd As String) As Boolean
        ' A null code becomes empty and never matches; the comparison trims and ignores case, so "
        ' ut " counts as UT.
        Return String.Equals((If(codEnd, "")).Trim(), "UT", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Alias semántico: Rx dentro de la familia UT (la pregunta de regla es “¿unión UT cuyo UT/Rx efectivo es Rx?” a nivel de unión).</summary>
    Public Function EsEndUtRxComplementario(codEnd As String) As Boolean
        Return EsEndFamiliaRx(codEnd)
    End Function

    ''' <summary>Radiografía vs PAUT automática. Con `idAsunto > 0` se consultan las reglas DB; si no resuelven, se aplica el criterio legacy.</summary>
    Public Function ResolverEndUtRxAutomatico(row As DataRow, Optional idAsunto As Integer = 0) As String
        ' Taller unions short-circuit to Rx before any database rule is consulted.
        If row IsNot Nothing AndAlso EsUnionTaller(row) Then Return "Rx"
        If idAsunto > 0 Then
            Dim desdeReglas = PorcentajeEndUtRxReglas.ResolverEndUtRxAutomatico(row, idAsunto)
            ' An empty string from the rules means unresolved and falls through to the legacy
            ' criterion.
            If desdeReglas <> "" Then Return desdeReglas
        End If
        Return ResolverEndUtRxAutomaticoLegacy(row)
    End Function

    Private Function ResolverEndUtRxAutomaticoLegacy(row As DataRow) As String
        ' Builds the evaluation context from the row and then takes the fast legacy path.
        Return ResolverEndUtRxAutomaticoLegacyRapido(row, PorcentajeEndUtRxReglas.ConstruirUnionUtRxEvalCtx(row))
    End Function

    Public Function ResolverEndUtRxAutomaticoLegacyRapido(row As DataRow, ctx As PorcentajeEndUtRxReglas.UnionUtRxEvalCtx) As String
        ' Without a row the default is PAUT.
        If row Is Nothing Then Return "PAUT"
        If EsTipoUnionSw(row) Then Return "Rx"
        If EsUnionTaller(row) Then Return "Rx"
        ' Only the SW type, the Taller location or a Hastelloy BW union up to 2 inches yield Rx;
        ' every other path, pipe-pipe and pipe-rest included, returns PAUT.
        If EsHastelloyBwHasta2PulgadasRxRapido(row, ctx) Then Return "Rx"
        If ctx.IsPipePipe Then Return "PAUT"
        If ctx.IsPipeResto Then Return "PAUT"
        Return "PAUT"
    End Function

    Private Function EsHastelloyBwHasta2PulgadasRxRapido(row As DataRow, ctx As PorcentajeEndUtRxReglas.UnionUtRxEvalCtx) As Boolean
        ' BW and diameter come from the precomputed context, and an unknown diameter disqualifies;
        ' 2.0 passes, while 2.5 returns False.
        If Not ctx.EsBw Then Return False
        If Not ctx.DiametroPulgadas.HasValue OrElse ctx.DiametroPulgadas.Value > 2D Then Return False
        If ctx.IdMaterialUnion.HasValue Then
            Dim idHasta = PorcentajeEndUtRxReglas.ResolverIdMaterialHastelloyPublico()
            ' The material id is matched first; when the id is absent or differs,
            ' EsMaterialHastelloyUnion decides from the row.
            If idHasta.HasValue AndAlso ctx.IdMaterialUnion.Value = idHasta.Value Then Return True
        End If
        Return EsMaterialHastelloyUnion(row)
    End Function

    Public Function EsPipePipeUnionPublico(row As DataRow) As Boolean
        Return EsPipePipeUnion(row)
    End Function

    Public Function EsPipeRestoUnionPublico(row As DataRow) As Boolean
        Return EsPipeRestoUnion(row)
    End Function

    Public Function GrupoEfectivoElementoPublico(row As DataRow, lado As Integer) As String
        Return GrupoEfectivoElemento(row, lado)
    End Function

    Public Function EsEndFamiliaRxPublico(codEnd As String) As Boolean
        Return EsEndFamiliaRx(codEnd)
    End Function

    Public Function UsaReglaAplicaConfigurable(codEnd As String) As Boolean
        ' True for codes handled by configurable aplica rules: the Rx family through the alias,
        ' PWHT and the PM family.
        Return EsEndUtRxComplementario(codEnd) OrElse EsEndPwht(codEnd) OrElse EsEndFamiliaPm(codEnd)
    End Function

    Public Function EsTipoUnionTexto(row As DataRow, codTipoUnion As String) As Boolean
        ' A missing tipo_union column, a null row or a blank code all return False instead of
        ' throwing.
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains("tipo_union") Then Return False
        Dim codigo = (If(codTipoUnion, "")).Trim()
        If codigo = "" Then Return False
        ' Convert.ToString of DBNull gives empty text, so a null tipo_union never matches a
        ' non-blank code.
        Return String.Equals(Convert.ToString(row("tipo_union"), Globalization.CultureInfo.InvariantCulture).Trim(), codigo, StringComparison.OrdinalIgnoreCase)
    End Function

    Public Function EsTipoUnionSw(row As DataRow) As Boolean
        Return EsTipoUnionTexto(row, "SW")
    End Function

    Public Function EsUnionTaller(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains("campo_taller") Then Return False
        If row.IsNull("campo_taller") Then Return False
        ' Only the word Taller, trimmed and compared without case, marks a shop union.
        Return String.Equals(Convert.ToString(row("campo_taller"), Globalization.CultureInfo.InvariantCulture).Trim(), "Taller", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Normaliza el valor UT/Rx y aplica el override de tipo_union (SW / Taller -> Rx) sobre PAUT.</summary>
    Public Function NormalizarUtRxEfectivoTipoUnion(row As DataRow, valor As String) As String
        Dim v = (If(valor, "")).Trim()
        ' Blank input stays blank, so callers can detect an unresolved value.
        If v = "" Then Return ""
        ' Normalized first, so the PAUT comparisons below act on NormalizarTecnica's output rather
        ' than on the raw text.
        v = PorcentajeEndTecnicaRx.NormalizarTecnica(v)
        ' SW or Taller turns PAUT into Rx; any other value, Rx included, passes through unchanged.
        If EsTipoUnionSw(row) AndAlso String.Equals(v, "PAUT", StringComparison.OrdinalIgnoreCase) Then Return "Rx"
        If EsUnionTaller(row) AndAlso String.Equals(v, "PAUT", StringComparison.OrdinalIgnoreCase) Then Return "Rx"
        Return v
    End Function

    Public Function EsTipoUnionBw(row As DataRow, Optional codigo As String = "BW") As Boolean
        ' A Nothing code falls back to BW; an explicit blank code makes EsTipoUnionTexto return
        ' False.
        Return EsTipoUnionTexto(row, If(codigo, "BW"))
    End Function

    Public Function EsMaterialHastelloyUnion(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing Then Return False
        ' The configured Hastelloy material id is checked first; a non-matching id still falls
        ' through to the text check.
        If row.Table.Columns.Contains("id_material_union") AndAlso Not row.IsNull("id_material_union") Then
            Dim idM = Convert.ToInt32(row("id_material_union"), Globalization.CultureInfo.InvariantCulture)
            Dim idHasta = PorcentajeEndUtRxReglas.ResolverIdMaterialHastelloyPublico()
            If idHasta.HasValue AndAlso idM = idHasta.Value Then Return True
        End If
        If Not row.Table.Columns.Contains("material") OrElse row.IsNull("material") Then Return False
        Dim m = Convert.ToString(row("material"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
        If m = "" Then Return False
        ' The text match accepts HASTELLOY alone or followed by a space or hyphen, so "hastelloy
        ' c" matches but "HASTELLOYX" does not.
        Return m = "HASTELLOY" OrElse m.StartsWith("HASTELLOY ", StringComparison.Ordinal) OrElse m.StartsWith("HASTELLOY-", StringComparison.Ordinal)
    End Function

    ''' <summary>Parsea valor de columna `diametro` a pulgadas.</summary>
    Public Function ParseDiametroPulgadasTexto(texto As String) As Decimal?
        Dim s = (If(texto, "")).Trim()
        ' Empty text or an em dash means no diameter and yields Nothing.
        If s = "" OrElse s = "—" Then Return Nothing
        ' Inch marks, written as a double quote or as two single quotes, are stripped, so 2" and
        ' 2'' both parse to 2.
        s = s.Replace("""", "").Replace("''", "").Trim()
        Dim dec As Decimal
        ' The invariant culture is tried first, so "1.5" reads as 1.5; the current culture is the
        ' fallback, for example "1,5" under a comma-decimal culture.
        If Decimal.TryParse(s, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dec) Then
            Return dec
        End If
        If Decimal.TryParse(s, Globalization.NumberStyles.Any, Globalization.CultureInfo.CurrentCulture, dec) Then
            Return dec
        End If
        Return Nothing
    End Function

    Public Function EsDiametroHasta2Pulgadas(row As DataRow) As Boolean
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains("diametro") Then Return False
        Dim d = ParseDiametroPulgadasTexto(Convert.ToString(row("diametro"), Globalization.CultureInfo.InvariantCulture))
        ' An unparseable or missing diameter returns False; exactly 2 counts.
        Return d.HasValue AndAlso d.Value <= 2D
    End Function

    ''' <summary>Una consulta sobre los ids dados; devuelve los <c>id_union</c> cuyo <c>tipo_union</c> WM es 'SW'.</summary>
    Public Function FiltrarIdsUnionTipoSw(funciones As Funciones, ids As IEnumerable(Of Integer)) As HashSet(Of Integer)
        Dim resultado As New HashSet(Of Integer)
        If funciones Is Nothing OrElse ids Is Nothing Then Return resultado
        ' Non-positive ids and duplicates are dropped, and an empty list returns before any query
        ' runs.
        Dim lista = ids.Where(Function(x) x > 0).Distinct().ToList()
        If lista.Count = 0 Then Return resultado
        ' Ids are integers formatted invariantly and joined into the IN list, so one query covers
        ' the whole set.
        Dim inClause = String.Join(",", lista.Select(Function(x) x.ToString(Globalization.CultureInfo.InvariantCulture)))
        Dim dt = funciones.Consulta_datatable(
            "SELECT DISTINCT u.id_union " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union " &
            "WHERE u.f_eliminar IS NULL AND UPPER(TRIM(tu.tipo_union)) = 'SW' " &
            "AND u.id_union IN (" & inClause & ")")
        If dt Is Nothing Then Return resultado
        For Each rw As DataRow In dt.Rows
            If rw.IsNull("id_union") Then Continue For
            Dim id As Integer
            ' Each id is reparsed through its string form and kept only when positive.
            If Integer.TryParse(Convert.ToString(rw("id_union"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, id) AndAlso id > 0 Then
                resultado.Add(id)
            End If
        Next
        Return resultado
    End Function

    ''' <summary>Una consulta sobre los ids dados; devuelve los <c>id_union</c> cuya <c>zona_trabajo</c> (cod_ubicacion) coincide con la zona 2 de su asunto.</summary>
    Public Function FiltrarIdsUnionTaller(funciones As Funciones, ids As IEnumerable(Of Integer)) As HashSet(Of Integer)
        Dim resultado As New HashSet(Of Integer)
        If funciones Is Nothing OrElse ids Is Nothing Then Return resultado
        Dim lista = ids.Where(Function(x) x > 0).Distinct().ToList()
        If lista.Count = 0 Then Return resultado
        Dim inClause = String.Join(",", lista.Select(Function(x) x.ToString(Globalization.CultureInfo.InvariantCulture)))
        ' The query returns the asunto and the work-zone code for each union; a missing location
        ' becomes an empty code through IFNULL.
        Dim dt = funciones.Consulta_datatable(
            "SELECT DISTINCT u.id_union, i.id_asunto, UPPER(TRIM(IFNULL(ub.cod_ubicacion, ''))) AS cod_ub " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g " &
            "ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo " &
            "WHERE u.f_eliminar IS NULL " &
            "AND u.id_union IN (" & inClause & ")")
        If dt Is Nothing Then Return resultado
        ' Caches each asunto's zone-2 code, so ObtenerZonasPulgadasAsunto runs once per asunto
        ' rather than once per row.
        Dim zonasPorAsunto As New Dictionary(Of Integer, String)
        For Each rw As DataRow In dt.Rows
            If rw.IsNull("id_union") OrElse rw.IsNull("id_asunto") Then Continue For
            Dim idUnion, idAsunto As Integer
            If Not Integer.TryParse(Convert.ToString(rw("id_union"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idUnion) OrElse idUnion <= 0 Then Continue For
            If Not Integer.TryParse(Convert.ToString(rw("id_asunto"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idAsunto) OrElse idAsunto <= 0 Then Continue For
            Dim codUb = Convert.ToString(rw("cod_ub"), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
            ' Unions with no zone code are never Taller.
            If codUb = "" Then Continue For
            Dim codZona2 As String = Nothing
            If Not zonasPorAsunto.TryGetValue(idAsunto, codZona2) Then
                codZona2 = (If(ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto).CodZona2, "")).Trim().ToUpperInvariant()
                zonasPorAsunto(idAsunto) = codZona2
            End If
            ' An asunto without a zone 2 adds none of its unions; matching compares trimmed
            ' upper-case codes.
            If codZona2 = "" Then Continue For
            If codUb = codZona2 Then resultado.Add(idUnion)
        Next
        Return resultado
    End Function

    Public Function EsHastelloyBwHasta2PulgadasRx(row As DataRow) As Boolean
        ' Unlike the fast variant, this reads everything from the row's own columns, with BW as
        ' the fixed type code.
        Return EsMaterialHastelloyUnion(row) AndAlso EsTipoUnionBw(row, "BW") AndAlso EsDiametroHasta2Pulgadas(row)
    End Function

    Public Function ResolverEndUtRxEfectivo(row As DataRow, Optional overrideUtRxPorUnion As Dictionary(Of Integer, String) = Nothing, Optional idAsunto As Integer = 0) As String
        ' Precedence is SW, then Taller, then the row override column, then the caller dictionary,
        ' then automatic resolution.
        If EsTipoUnionSw(row) Then Return "Rx"
        If EsUnionTaller(row) Then Return "Rx"
        If row IsNot Nothing AndAlso row.Table.Columns.Contains("end_ut_rx_override") AndAlso Not row.IsNull("end_ut_rx_override") Then
            Dim ov = Convert.ToString(row("end_ut_rx_override"), Globalization.CultureInfo.InvariantCulture).Trim()
            ' A blank override is ignored, and resolution falls to the next source.
            If ov <> "" Then Return NormalizarUtRxEfectivoTipoUnion(row, ov)
        End If
        If row Is Nothing Then Return "PAUT"
        ' The dictionary override is looked up by id_union, and whitespace-only entries are
        ' skipped.
        If overrideUtRxPorUnion IsNot Nothing AndAlso Not row.IsNull("id_union") Then
            Dim idUnion = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim ov As String = Nothing
            If overrideUtRxPorUnion.TryGetValue(idUnion, ov) AndAlso Not String.IsNullOrWhiteSpace(ov) Then
                Return NormalizarUtRxEfectivoTipoUnion(row, ov)
            End If
        End If
        ' The automatic result goes through the same normalization as the overrides.
        Return NormalizarUtRxEfectivoTipoUnion(row, ResolverEndUtRxAutomatico(row, idAsunto))
    End Function

    Public Function UtRxAplicaEnUnion(utRxEfectivo As String, codEnd As String) As Boolean
        ' Evaluated as without heat treatment, so ATT, DTT and PWHT codes return False here.
        Return EndRadUtAplicaEnUnion(utRxEfectivo, codEnd, False)
    End Function

    Public Function EndRequeridosTeoricos(totalUniones As Integer, porcentaje As Decimal) As Integer
        ' Zero or negative inputs give 0, and 100 or more returns the total directly.
        If totalUniones <= 0 OrElse porcentaje <= 0D Then Return 0
        If porcentaje >= 100D Then Return totalUniones
        ' Rounds up: 25 unions at 10% gives 2.5, so 3 are required.
        Return Convert.ToInt32(Math.Ceiling(totalUniones * porcentaje / 100D))
    End Function

    Public Function TamanoBloqueEndPct(porcentaje As Decimal) As Integer
        ' Out-of-range percentages give 0; otherwise the result is floor(100 / porcentaje), so 10%
        ' gives 10 and 30% gives floor(3.33) = 3.
        If porcentaje <= 0D OrElse porcentaje >= 100D Then Return 0
        Return Convert.ToInt32(Math.Floor(100D / porcentaje))
    End Function

    Public Function ConsultarCupoGlobalEndUnidad(idAsunto As Integer, idUnion As Integer, idEnd As Integer) As CupoGlobalEndUnidad
        Dim resultado As New CupoGlobalEndUnidad
        ' Any non-positive id returns an empty result without querying.
        If idAsunto <= 0 OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return resultado

        ' The SQL text depends on idAsunto, while the three ids are bound as parameters.
        Dim dt = EjecutarConsulta(SqlCupoGlobalEndUnidad(idAsunto),
            Sub(cmd As MySqlCommand)
                cmd.Parameters.AddWithValue("@idAsunto", idAsunto)
                cmd.Parameters.AddWithValue("@idUnion", idUnion)
                cmd.Parameters.AddWithValue("@idEnd", idEnd)
            End Sub, 0)
        ' With no row, every count keeps its default.
        If dt.Rows.Count = 0 Then Return resultado

        Dim r As DataRow = dt.Rows(0)
        If Not r.IsNull("cod_end") Then resultado.CodEnd = Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim()
        If Not r.IsNull("cod_unidad") Then resultado.CodUnidad = Convert.ToString(r("cod_unidad"), Globalization.CultureInfo.InvariantCulture).Trim()
        If Not r.IsNull("porcentaje") Then resultado.Porcentaje = Convert.ToDecimal(r("porcentaje"), Globalization.CultureInfo.InvariantCulture)
        If Not r.IsNull("total_uniones") Then resultado.TotalUniones = Convert.ToInt32(r("total_uniones"), Globalization.CultureInfo.InvariantCulture)
        If Not r.IsNull("producidas") Then resultado.Producidas = Convert.ToInt32(r("producidas"), Globalization.CultureInfo.InvariantCulture)
        If Not r.IsNull("marcadas") Then resultado.Marcadas = Convert.ToInt32(r("marcadas"), Globalization.CultureInfo.InvariantCulture)
        ' The production requirement is capped at the total requirement: at 10%, 40 produced gives
        ' 4 but 30 total gives 3, so 3 is kept.
        resultado.ReqSegunProduccion = EndRequeridosTeoricos(resultado.Producidas, resultado.Porcentaje)
        resultado.ReqMaximo = EndRequeridosTeoricos(resultado.TotalUniones, resultado.Porcentaje)
        If resultado.ReqSegunProduccion > resultado.ReqMaximo Then resultado.ReqSegunProduccion = resultado.ReqMaximo
        Return resultado
    End Function

    ''' <summary>Requeridos teóricos en previsión de obra, derivados del total de uniones y el porcentaje de la regla.</summary>
    Public Function ReqTeoricoPrevisionObra(totalUniones As Integer, porcentaje As Decimal) As Integer
        Return EndRequeridosTeoricos(totalUniones, porcentaje)
    End Function

    ''' <summary>Previsión Obra: requeridos contados ajustados entre el piso por uniones producidas
    ''' y el tope por total de uniones. Con porcentaje &gt;= 100 el piso son las uniones producidas.</summary>
    Public Function AjustarReqResumenMarcaje(reqContados As Integer,
                                            totalUniones As Integer,
                                            unionesProducidas As Integer,
                                            porcentaje As Decimal) As Integer
        ' Without a total or a positive percentage, only the counted value, floored at zero, is
        ' returned.
        If totalUniones <= 0 Then Return Math.Max(0, reqContados)
        If porcentaje <= 0D Then Return Math.Max(0, reqContados)
        Dim reqCielo As Integer = EndRequeridosTeoricos(totalUniones, porcentaje)
        Dim c As Integer = Math.Max(0, reqContados)
        If porcentaje >= 100D Then
            ' At 100% or more the floor is the produced count, still capped by the total: counted
            ' 5, produced 8 and total 10 give 8.
            Return Math.Min(reqCielo, Math.Max(c, Math.Max(0, unionesProducidas)))
        End If
        ' Otherwise the floor is the requirement from production. For example, at 20% with 12
        ' produced and 30 total, the floor is ceil(2.4)=3 and the ceiling is 6, so counted 1 gives
        ' 3 and counted 9 gives 6.
        Dim reqPiso As Integer = EndRequeridosTeoricos(unionesProducidas, porcentaje)
        Dim r As Integer = Math.Max(c, reqPiso)
        If r > reqCielo Then r = reqCielo
        Return r
    End Function

    Private Function ProduccionCoincideBatch(row As DataRow) As Boolean
        ' A non-blank batch_no_ep is needed; without it the production does not match a batch.
        If row Is Nothing OrElse row.Table Is Nothing OrElse Not row.Table.Columns.Contains("batch_no_ep") OrElse row.IsNull("batch_no_ep") Then Return False
        If Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim() = "" Then Return False
        Dim bSol As Integer = If(row.IsNull("batch_id_soldador"), 0, Convert.ToInt32(row("batch_id_soldador"), Globalization.CultureInfo.InvariantCulture))
        Dim bWps As Integer = If(row.IsNull("batch_id_wps"), 0, Convert.ToInt32(row("batch_id_wps"), Globalization.CultureInfo.InvariantCulture))
        Dim pSold As Integer = If(row.IsNull("n_soldador_prod"), 0, Convert.ToInt32(row("n_soldador_prod"), Globalization.CultureInfo.InvariantCulture))
        Dim pWps As Integer = If(row.IsNull("id_wps_prod"), 0, Convert.ToInt32(row("id_wps_prod"), Globalization.CultureInfo.InvariantCulture))
        ' A welder or WPS mismatch fails only when both sides are known; a zero or null id on
        ' either side counts as unknown.
        If bSol > 0 AndAlso pSold > 0 AndAlso bSol <> pSold Then Return False
        If bWps > 0 AndAlso pWps > 0 AndAlso bWps <> pWps Then Return False
        Return True
    End Function

    Private Function EsReqBaseDetalleMarcaje(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        ' In the base detail case, only rules at 100% or more count as required; a null porcentaje
        ' is not required.
        If Not row.IsNull("porcentaje") AndAlso Convert.ToDecimal(row("porcentaje"), Globalization.CultureInfo.InvariantCulture) >= 100D Then Return True
        Return False
    End Function

    Private Function EsReqDetalleMarcaje(row As DataRow, codEnd As String) As Boolean
        ' PWHT on a heat-treated union is required when it has a required END id, and otherwise
        ' when the long row has an applicable percentage; every other code falls to the base
        ' percentage check.
        If EsEndPwht(codEnd) AndAlso EsUnionTratamientoTermico(row) Then
            If row.Table.Columns.Contains("id_end_requerido") AndAlso Not row.IsNull("id_end_requerido") Then Return True
            Return FilaLongTienePorcentajeEndAplicable(row)
        End If
        Return EsReqBaseDetalleMarcaje(row)
    End Function

End Module
