' Builds and runs the MySQL queries behind the END percentage scope (alcance) screen: filter
' catalogs, facet tables, the scope grid and batch-member lookups, all bound to the asunto id
' through the @a parameter. ConsultarAlcance chooses a source for each call. It uses the backlog
' cache when its meta row reports rows and the live tables otherwise, and records the choice in
' UltimoOrigenConsulta so EjecutarConsultaConFallback can rerun the live query when the cached one
' throws. Both sources build their SQL in a StringBuilder from shared Append* helpers, each adding
' "AND ..." lines to an already opened WHERE and relying on the aliases its host query defines.
' Per-END columns come out of SQL as X, x or blank, and x is then turned into a check mark in the
' DataTable. Each SQL string built here runs through Ejecutar, which opens and closes its own
' connection.
Imports System.Text
Imports MySqlConnector

''' <summary>
''' Consultas del reporte Porcentaje END — Alcance: catálogos de filtros y consulta de alcance.
''' </summary>
Public Module PorcentajeEndAlcanceConsultas

    ''' <summary>Origen SQL usado por la ultima llamada a <see cref="ConsultarAlcance"/>: "cache_backlog_union" o "sql_vivo".</summary>
    Public UltimoOrigenConsulta As String = ""

    ''' <summary>
    ''' Grid marks for the per-END columns: the uppercase literal marks an END still open for a new
    ''' scope, and the lowercase one marks an END that is required but already covered or without
    ''' quota. Only the lowercase mark is later replaced by MarcaEndCubierto, so the two must stay
    ''' different under an ordinal comparison.
    ''' </summary>
    Private ReadOnly SqlMarcaEnd As String = SqlLit("X")
    Private ReadOnly SqlMarcaEndCubierto As String = SqlLit("x")

    ''' <summary>
    ''' Characteristic id that the technician filters and the technician catalog look up on remesa
    ''' characteristics; it is formatted invariantly into the SQL text rather than bound as a
    ''' parameter.
    ''' </summary>
    Public Const CarRemesaTecnico As Integer = 92
    ''' <summary>
    ''' Replacement that ConvertirMarcasCubiertasEnColumnas writes into string cells holding exactly
    ''' "x", so covered ENDs show a check mark while open ones keep "X".
    ''' </summary>
    Public Const MarcaEndCubierto As String = "✓"
    Public Const MarcaEndCubiertoSql As String = "x"

    ''' <summary>
    ''' Empty string in latin1, used as the NULLIF/IFNULL operand next to latin1 columns and
    ''' literals so that every string operand in an expression shares one character set.
    ''' </summary>
    Private Const SqlVacio As String = "CONVERT('' USING latin1)"
    Private Const SqlSepLista As String = "', '"

    ''' <summary>Técnico resuelto: <c>cod_empleado</c> + <c>nombre</c> (apellidos, nombre); <c>0</c> si sólo hay texto.</summary>
    Public Class ItemTecnico
        ''' <summary>
        ''' Text name as stored (apellidos, nombre, or the free text when no employee matched);
        ''' technician filters compare it case-insensitively against zone and remesa names.
        ''' </summary>
        Public Property Nombre As String
        Public Property NombreCompleto As String
        ''' <summary>
        ''' Employee code; 0 means the technician came only from free text, and the filters then
        ''' match by name alone.
        ''' </summary>
        Public Property CodEmpleado As Integer

        ''' <summary>
        ''' Prefers the full name and falls back to Nombre when it is blank; a positive code is
        ''' prefixed, e.g. code 1234 with full name "PEREZ, JUAN" gives "(1234) PEREZ, JUAN", while
        ''' code 0 gives just the name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim d = (NombreCompleto & "").Trim()
            If d = "" Then d = Nombre & ""
            If CodEmpleado > 0 Then Return "(" & CodEmpleado.ToString(Globalization.CultureInfo.InvariantCulture) & ") " & d
            Return d
        End Function
    End Class

    ''' <summary>
    ''' Generic catalog entry: Id is the key used in SQL IN lists, Cod is the label and, for ENDs,
    ''' the source of the grid column name; Centesimal and TratamientoTermico are set only by
    ''' catalogs whose query returns those columns.
    ''' </summary>
    Public Class ItemCatalogo
        Public Property Id As Integer
        Public Property Cod As String
        Public Property Centesimal As Decimal?
        Public Property TratamientoTermico As Boolean?
        Public Property Cuenta As Integer?

        ''' <summary>
        ''' Appends the count when Cuenta has a value, e.g. Cod "RX" with Cuenta 5 gives "RX (5)"; a
        ''' null Cod becomes "".
        ''' </summary>
        Public Overrides Function ToString() As String
            If Cuenta.HasValue Then Return Cod & " (" & Cuenta.Value.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
            Return Cod & ""
        End Function
    End Class

    ''' <summary>
    ''' Filter for ConsultarAlcance. Every list defaults to empty, and an empty list or one holding
    ''' only non-positive ids adds no condition, so a new instance with only IdAsunto set returns
    ''' every produced union allowed by the candidate rules.
    ''' </summary>
    Public Class FiltroAlcance
        Public Property IdAsunto As Integer
        ''' <summary>
        ''' Only "C" or "T" (any case) filter anything. The live query maps them to the asunto's
        ''' zone 1 or zone 2 location code, and the cache query compares the letter with its
        ''' campo_taller column; any other value is ignored.
        ''' </summary>
        Public Property CampoTaller As String = ""
        ''' <summary>
        ''' When set with a non-empty name or a positive code, a union must have an active zone
        ''' technician for its contract unit or a remesa whose technician characteristic matches.
        ''' </summary>
        Public Property Tecnico As ItemTecnico = Nothing
        Public Property FiltrarFechaSoldado As Boolean
        Public Property FechaSoldado As Date
        ''' <summary>Si FiltrarFechaSoldado: Desde (>= fecha) o Exactamente (= fecha).</summary>
        Public Property FechaSoldadoDesde As Boolean
        ''' <summary>
        ''' Note letters; a union passes when any of its active notes, trimmed and uppercased,
        ''' equals one of these letters.
        ''' </summary>
        Public Property LetrasNota As List(Of String) = New List(Of String)()
        Public Property IdsArea As List(Of Integer) = New List(Of Integer)()
        Public Property IdsCircuito As List(Of Integer) = New List(Of Integer)()
        Public Property IdsIsometrico As List(Of Integer) = New List(Of Integer)()
        Public Property IdsMaterial As List(Of Integer) = New List(Of Integer)()
        Public Property IdsDiametro As List(Of Integer) = New List(Of Integer)()
        Public Property IdsSchedule As List(Of Integer) = New List(Of Integer)()
        Public Property IdsEspecificacion As List(Of Integer) = New List(Of Integer)()
        Public Property IdsTipoUnion As List(Of Integer) = New List(Of Integer)()
        ''' <summary>Ends a filtrar.</summary>
        Public Property EndsSeleccionados As List(Of ItemCatalogo) = New List(Of ItemCatalogo)()
        ''' <summary>Ends mostrados como columnas; si está vacío se deriva de <see cref="EndsSeleccionados"/>.</summary>
        Public Property EndsColumnas As List(Of ItemCatalogo) = New List(Of ItemCatalogo)()
        ''' <summary>Si no es Nothing, exige que cada unión incluya al menos estas coincidencias distintas.</summary>
        Public Property MinCoincidenciasEnd As Integer? = Nothing
        ''' <summary>
        ''' Switches both sources to a production listing: END columns show X whenever the
        ''' requirement exists, remesa and informe columns are added, and the candidate, quota and
        ''' scope conditions are no longer applied to the END columns or to the END match count.
        ''' </summary>
        Public Property WeldingCompleto As Boolean
        ''' <summary>
        ''' Filtro de Técnica RX: vacío = sin filtro; "PAUT" = sólo PAUT; otro valor = Rx (sin técnica cuenta como Rx).
        ''' </summary>
        Public Property TecnicaRx As String = ""
        ''' <summary>
        ''' Incluye END REQ pendientes aunque ya figuren en un alcance o no tengan cupo. Por defecto False:
        ''' sólo candidatos (pendientes, con cupo y sin alcance).
        ''' </summary>
        Public Property IncluirCubiertas As Boolean
        ''' <summary>
        ''' Excluye uniones con requerimientos del grupo RX/RXATT/RXDTT (o con regla sin REQ de esos ends).
        ''' </summary>
        Public Property ExcluirGrupoRx As Boolean
        ''' <summary>
        ''' Si True: solo uniones cuya especificación tenga Tratamiento Térmico
        ''' (<c>gstpr_wm_uniones_especificacion.is_tratamiento_termico = 1</c>).
        ''' </summary>
        Public Property SoloTratamientoTermico As Boolean
    End Class

    ''' <summary>
    ''' Normaliza el filtro de técnica RX; vacío si no hay filtro.
    ''' </summary>
    Public Function NormalizarFiltroTecnicaRx(valor As String) As String
        ' Null or whitespace returns "" without calling the shared normalizer, so callers test for
        ' "" to mean no technique filter and "PAUT" for the PAUT branch.
        Dim v = (valor & "").Trim()
        If v = "" Then Return ""
        Return PorcentajeEndTecnicaRx.NormalizarTecnica(v)
    End Function

    ''' <summary>
    ''' Trimmed and case-insensitive, e.g. " rxatt" is in the family and "RXD" is not;
    ''' TituloColumnaEnd uses it and SqlInCodEndsFamiliaRx lists the same three codes for SQL.
    ''' </summary>
    Public Function EsFamiliaRxEnd(codEnd As String) As Boolean
        Dim c = (codEnd & "").Trim().ToUpperInvariant()
        Return c = "RX" OrElse c = "RXATT" OrElse c = "RXDTT"
    End Function

    ''' <summary>
    ''' Yields the three family codes as comma-separated latin1 literals for an IN list, matching
    ''' the codes EsFamiliaRxEnd accepts.
    ''' </summary>
    Private Function SqlInCodEndsFamiliaRx() As String
        Return SqlLit("RX") & "," & SqlLit("RXATT") & "," & SqlLit("RXDTT")
    End Function

    ''' <summary>
    ''' SQL (caché): true si la unión pertenece al grupo RX/RXATT/RXDTT (producción o sin-rq).
    ''' </summary>
    Public Function SqlCondUnionConGrupoRxCache(exprUnion As String, Optional exprAsunto As String = "@a") As String
        ' The union qualifies through either of two cache sources: a required row (id_end > 0)
        ' whose END code is in the family, or a rule-without-requirement row whose END, looked up
        ' in the END table, is in the family. Codes are trimmed and uppercased before the IN test,
        ' and exprAsunto defaults to the bound @a parameter.
        Dim inEnds = SqlInCodEndsFamiliaRx()
        Return "(EXISTS (" &
            " SELECT 1 FROM DodoM_cache_backlog_union crx" &
            " WHERE crx.id_asunto = " & exprAsunto & " AND crx.id_union = " & exprUnion &
            "   AND crx.id_end > 0" &
            "   AND UPPER(TRIM(IFNULL(crx.cod_end, " & SqlVacio & "))) IN (" & inEnds & "))" &
            " OR EXISTS (" &
            " SELECT 1 FROM DodoM_cache_backlog_regla_sin_rq rrx_t" &
            " INNER JOIN gstpr_wm_end en_rxt ON en_rxt.id_end = rrx_t.id_end" &
            " WHERE rrx_t.id_asunto = " & exprAsunto & " AND rrx_t.id_union = " & exprUnion &
            "   AND UPPER(TRIM(CONVERT(en_rxt.cod_end USING latin1))) IN (" & inEnds & ")))"
    End Function

    ''' <summary>SQL (vivo): true si la unión pertenece al grupo RX/RXATT/RXDTT (requeridos alcanzables).</summary>
    Public Function SqlCondUnionConGrupoRxVivo(exprUnion As String) As String
        ' Live counterpart: only active (not deleted) requirement rows of the union count, and
        ' unlike the cache version there is no rule-without-requirement branch.
        Dim inEnds = SqlInCodEndsFamiliaRx()
        Return "EXISTS (" &
            " SELECT 1 FROM gstpr_wm_end_requeridos rq_rx" &
            " INNER JOIN gstpr_wm_end en_rx2 ON en_rx2.id_end = rq_rx.id_end" &
            " WHERE rq_rx.id_union = " & exprUnion & " AND rq_rx.f_eliminar IS NULL" &
            "   AND UPPER(TRIM(CONVERT(en_rx2.cod_end USING latin1))) IN (" & inEnds & "))"
    End Function

    ''' <summary>
    ''' Adds the negated cache family test only when ExcluirGrupoRx is set, for example "AND NOT
    ''' (EXISTS ... OR EXISTS ...)" on c.id_union.
    ''' </summary>
    Private Sub AppendFiltroSinGrupoRxCache(sb As StringBuilder, f As FiltroAlcance, aliasC As String)
        If f Is Nothing OrElse Not f.ExcluirGrupoRx Then Return
        sb.AppendLine("  AND NOT " & SqlCondUnionConGrupoRxCache(aliasC & ".id_union"))
    End Sub

    ''' <summary>
    ''' Same exclusion for the live query, tied to the alias u, which only the live query defines.
    ''' </summary>
    Private Sub AppendFiltroSinGrupoRxVivo(sb As StringBuilder, f As FiltroAlcance)
        If f Is Nothing OrElse Not f.ExcluirGrupoRx Then Return
        sb.AppendLine("  AND NOT " & SqlCondUnionConGrupoRxVivo("u.id_union"))
    End Sub

    ''' <summary>Filtro SQL (caché): solo uniones de la especificación marcada Tratamiento Térmico.</summary>
    Private Sub AppendFiltroSoloTtCache(sb As StringBuilder, f As FiltroAlcance, aliasC As String)
        ' Correlated on the cache row's id_especificacion; a NULL flag counts as 0, so
        ' specifications without the flag are excluded.
        If f Is Nothing OrElse Not f.SoloTratamientoTermico Then Return
        sb.AppendLine("  AND EXISTS (SELECT 1 FROM gstpr_wm_uniones_especificacion esp_tt")
        sb.AppendLine("              WHERE esp_tt.id_especificacion = " & aliasC & ".id_especificacion")
        sb.AppendLine("                AND IFNULL(esp_tt.is_tratamiento_termico, 0) = 1)")
    End Sub

    ''' <summary>Filtro SQL (vivo): solo uniones cuya especificación tenga Tratamiento Térmico.</summary>
    Private Sub AppendFiltroSoloTtVivo(sb As StringBuilder, f As FiltroAlcance)
        ' Relies on the live query's LEFT JOIN of the specification as esp; unions without a
        ' specification have a NULL flag, which IFNULL turns into 0, so they drop out.
        If f Is Nothing OrElse Not f.SoloTratamientoTermico Then Return
        sb.AppendLine("  AND IFNULL(esp.is_tratamiento_termico, 0) = 1")
    End Sub

    ''' <summary>
    ''' Título de columna de grilla: END con familia RX y técnica filtrada en PAUT muestra
    ''' el código base + " PAUT" (ej. RX → "RX PAUT").
    ''' </summary>
    Public Function TituloColumnaEnd(codEnd As String, tecnicaFiltro As String) As String
        ' Returns the trimmed code unchanged unless the technique filter normalizes to PAUT and
        ' the code is in the RX family; the SQL column name still comes from
        ' SanitizarNombreColumna, so only the caption changes.
        Dim base = (codEnd & "").Trim()
        If base = "" Then Return base
        If NormalizarFiltroTecnicaRx(tecnicaFiltro) = "PAUT" AndAlso EsFamiliaRxEnd(base) Then
            Return base & " PAUT"
        End If
        Return base
    End Function

    ''' <summary>
    ''' Collects only names of existing String columns, skipping blanks and duplicates, then swaps
    ''' every cell that is exactly "x" (ordinal, case-sensitive) for the check mark; "X", null cells
    ''' and other columns stay untouched, and an empty table or list does nothing.
    ''' </summary>
    Public Sub ConvertirMarcasCubiertasEnColumnas(dt As DataTable, columnas As IEnumerable(Of String))
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse columnas Is Nothing Then Return
        Dim cols As New List(Of String)()
        For Each c In columnas
            If String.IsNullOrWhiteSpace(c) Then Continue For
            If dt.Columns.Contains(c) AndAlso dt.Columns(c).DataType Is GetType(String) Then
                If Not cols.Contains(c) Then cols.Add(c)
            End If
        Next
        If cols.Count = 0 Then Return
        For Each row As DataRow In dt.Rows
            For Each c In cols
                If row.IsNull(c) Then Continue For
                If String.Equals(Convert.ToString(row(c), Globalization.CultureInfo.InvariantCulture), "x", StringComparison.Ordinal) Then
                    row(c) = MarcaEndCubierto
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Gathers filter and column ENDs and passes their sanitized codes, the same transformation
    ''' used to name the SQL columns, so the conversion hits exactly the grid's END columns;
    ''' duplicates are removed by the callee.
    ''' </summary>
    Private Sub ConvertirMarcasCubiertasVisual(dt As DataTable, f As FiltroAlcance)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return
        Dim endsCol As New List(Of ItemCatalogo)()
        If f.EndsSeleccionados IsNot Nothing Then endsCol.AddRange(f.EndsSeleccionados)
        If f.EndsColumnas IsNot Nothing Then endsCol.AddRange(f.EndsColumnas)
        ConvertirMarcasCubiertasEnColumnas(dt, endsCol.Where(Function(x) x IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(x.Cod)).Select(Function(x) SanitizarNombreColumna(x.Cod)))
    End Sub

    Private Function SqlCondCandidatoAlcanceCache(aliasC As String) As String

        ' A cache row is a scope candidate when its quota flag is 1, it is still pending by
        ' SqlCondRequeridoPendienteCache, and no active scope (both the detail row and its header
        ' not deleted, same asunto) already holds the same union and END pair.
        Return "(IFNULL(" & aliasC & ".flg_cupo_req, 0) = 1 AND " & SqlCondRequeridoPendienteCache(aliasC) &
            " AND NOT EXISTS (" &
            "   SELECT 1 FROM DodoM_porcentaje_end_alcance_union au" &
            "   INNER JOIN DodoM_porcentaje_end_alcance cab" &
            "     ON cab.id_alcance = au.id_alcance AND cab.f_eliminar IS NULL" &
            "    AND cab.id_asunto = " & aliasC & ".id_asunto" &
            "   WHERE au.f_eliminar IS NULL" &
            "     AND au.id_union = " & aliasC & ".id_union" &
            "     AND au.id_end = " & aliasC & ".id_end ))"
    End Function

    Private Function SqlCondNoEnAlcancePar(exprUnion As String, exprEnd As String) As String
        Return "NOT EXISTS (" &
            " SELECT 1 FROM DodoM_porcentaje_end_alcance_union au2" &
            " INNER JOIN DodoM_porcentaje_end_alcance cab2" &
            "   ON cab2.id_alcance = au2.id_alcance AND cab2.f_eliminar IS NULL" &
            " AND cab2.id_asunto = @a" &
            " WHERE au2.f_eliminar IS NULL" &
            "   AND au2.id_union = " & exprUnion &
            "   AND au2.id_end = " & exprEnd & ")"
    End Function

    Private Function SqlDerivadaRequeridosSinRq() As String
        Return "(SELECT rrx.id_union, rrx.id_end, rrx.origen, rrx.id_batch," &
            " rrx.batch_no_ep, rrx.es_portadora" &
            " FROM DodoM_cache_backlog_regla_sin_rq rrx" &
            " WHERE rrx.id_asunto = @a" &
            "   AND NOT EXISTS (SELECT 1 FROM DodoM_cache_backlog_union ce" &
            "                   WHERE ce.id_asunto = @a AND ce.id_union = rrx.id_union" &
            " AND ce.id_end = rrx.id_end))"
    End Function

    ''' <summary>
    ''' Pending means not released and without a real OK date (NULL or a year of 1 or less), and
    ''' then either a rejected report is flagged or nothing at all is linked: no remesa, no informe
    ''' and both link flags at 0. A row with a remesa but no rejection is therefore not pending.
    ''' </summary>
    Private Function SqlCondRequeridoPendienteCache(aliasC As String) As String
        Return "(IFNULL(" & aliasC & ".liberado, 0) = 0" &
            " AND (" & aliasC & ".v_b_ok IS NULL OR YEAR(IFNULL(" & aliasC & ".v_b_ok, '1900-01-01')) <= 1)" &
            " AND (" &
            "   IFNULL(" & aliasC & ".flg_informe_rech, 0) = 1" & _
            "   OR (" &
            "     " & aliasC & ".id_end_remesa IS NULL" &
            "     AND " & aliasC & ".id_end_informe IS NULL" &
            "     AND IFNULL(" & aliasC & ".flg_tiene_remesa, 0) = 0" &
            "     AND IFNULL(" & aliasC & ".flg_informe_vinc, 0) = 0" &
            "   )" &
            " ))"
    End Function

    ''' <summary>
    ''' Live candidate: pending by the live rules, not held by any active scope for the union and
    ''' END, and inside the batch quota checked by SqlCondCupoReqAlcanceVivo.
    ''' </summary>
    Private Function SqlCondCandidatoAlcanceVivo(aliasRq As String, aliasUnion As String) As String
        Return "(" & SqlCondRequeridoPendienteVivo(aliasRq) &
            " AND NOT EXISTS (" &
            "   SELECT 1 FROM DodoM_porcentaje_end_alcance_union au" &
            "   INNER JOIN DodoM_porcentaje_end_alcance cab" &
            "     ON cab.id_alcance = au.id_alcance AND cab.f_eliminar IS NULL" &
            "    AND cab.id_asunto = @a" &
            "   WHERE au.f_eliminar IS NULL" &
            "     AND au.id_union = " & aliasUnion & ".id_union" &
            "     AND au.id_end = " & aliasRq & ".id_end )" &
            " AND " & SqlCondCupoReqAlcanceVivo(aliasRq, aliasUnion) & ")"
    End Function

    ''' <summary>
    ''' Live pending rule on gstpr_wm_end_requeridos: not released, no real OK date, and either some
    ''' active sector linked to a result row has a result other than 1 (treated as rejected), or no
    ''' active result row links a remesa or an informe.
    ''' </summary>
    Public Function SqlCondRequeridoPendienteVivo(aliasRq As String) As String
        Return "(IFNULL(" & aliasRq & ".liberado, 0) = 0" &
            " AND (" & aliasRq & ".v_b_ok IS NULL OR YEAR(IFNULL(" & aliasRq & ".v_b_ok, '1900-01-01')) <= 1)" &
            " AND (" &
            "   EXISTS (" &
            "     SELECT 1 FROM gstpr_wm_end_sectores sc_rech" &
            "     WHERE sc_rech.id_end_requerido = " & aliasRq & ".id_end_requerido" &
            "       AND sc_rech.f_eliminar IS NULL" &
            "       AND sc_rech.id_end_requerido_r_i IS NOT NULL" &
            "       AND sc_rech.resultado <> 1" &
            "   )" & _
            "   OR NOT EXISTS (" &
            "     SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_pend" &
            "     WHERE ri_pend.id_end_requerido = " & aliasRq & ".id_end_requerido" &
            "       AND ri_pend.f_eliminar IS NULL" &
            "       AND (ri_pend.id_end_remesa IS NOT NULL OR ri_pend.id_end_informe IS NOT NULL)" &
            "   )" &
            " ))"
    End Function

    ''' <summary>
    ''' Quota holds when an active batch of the asunto for this union and END is at 100 percent, has
    ''' this union as the tested one, or recommends it while the test is not done; a union that sits
    ''' in no batch for that END also qualifies. A union in a 10 percent batch whose tested union is
    ''' another union fails.
    ''' </summary>
    Private Function SqlCondCupoReqAlcanceVivo(aliasRq As String, aliasUnion As String) As String
        Return "(EXISTS (" &
            "  SELECT 1 FROM DodoM_porcentaje_end_batch_union bu" &
            "  INNER JOIN DodoM_porcentaje_end_batch bh" &
            "    ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = @a" &
            "  WHERE bu.id_union = " & aliasUnion & ".id_union" &
            "    AND bh.id_end = " & aliasRq & ".id_end" &
            "    AND (" &
            "      IFNULL(bh.porcentaje, 0) >= 100" &
            "      OR bh.id_union_ensayo = " & aliasUnion & ".id_union" &
            "      OR (bh.id_union_ensayo_recomendada = " & aliasUnion & ".id_union" &
            "          AND IFNULL(bh.ensayo_realizado, 0) = 0)" &
            "    )) OR NOT EXISTS (" &
            "  SELECT 1 FROM DodoM_porcentaje_end_batch_union bu0" &
            "  INNER JOIN DodoM_porcentaje_end_batch bh0" &
            "    ON bh0.id_batch = bu0.id_batch AND bh0.f_eliminar IS NULL AND bh0.id_asunto = @a" &
            "  WHERE bu0.id_union = " & aliasUnion & ".id_union" &
            "    AND bh0.id_end = " & aliasRq & ".id_end))"
    End Function

    ''' <summary>
    ''' PAUT requires the cached technique to equal PAUT exactly. Any other normalized value filters
    ''' for Rx, treating a NULL or blank technique as Rx, so a union with no technique recorded
    ''' passes the Rx filter and fails the PAUT one.
    ''' </summary>
    Private Sub AppendFiltroTecnicaRxCache(sb As StringBuilder, f As FiltroAlcance, aliasC As String)
        Dim tec = NormalizarFiltroTecnicaRx(If(f Is Nothing, Nothing, f.TecnicaRx))
        If tec = "" Then Return
        If tec = "PAUT" Then
            sb.AppendLine("  AND " & aliasC & ".tecnica_rx = " & SqlLit("PAUT"))
        Else
            sb.AppendLine("  AND IFNULL(NULLIF(TRIM(" & aliasC & ".tecnica_rx), " & SqlVacio & "), " & SqlLit("Rx") & ") = " & SqlLit("Rx"))
        End If
    End Sub

    ''' <summary>
    ''' Same rule on the live effective technique, which requires the query to LEFT JOIN the union
    ''' technique table as tec.
    ''' </summary>
    Private Sub AppendFiltroTecnicaRxVivo(sb As StringBuilder, f As FiltroAlcance)
        Dim tec = NormalizarFiltroTecnicaRx(If(f Is Nothing, Nothing, f.TecnicaRx))
        If tec = "" Then Return
        If tec = "PAUT" Then
            sb.AppendLine("  AND tec.tecnica_efectiva = " & SqlLit("PAUT"))
        Else
            sb.AppendLine("  AND IFNULL(NULLIF(TRIM(tec.tecnica_efectiva), " & SqlVacio & "), " & SqlLit("Rx") & ") = " & SqlLit("Rx"))
        End If
    End Sub

    ''' <summary>
    ''' Live work-zone filter: an unset asunto zone code for the chosen letter silently disables the
    ''' filter, and otherwise the union's general data must point to a location whose code matches
    ''' case-insensitively.
    ''' </summary>
    Private Sub AppendFiltroCampoTaller(sb As StringBuilder, f As FiltroAlcance)
        If f Is Nothing Then Return
        If Not String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) AndAlso
           Not String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then
            Return
        End If
        ' The zones come from the project summary for the asunto; "C" uses CodZona1 and "T" uses
        ' CodZona2.
        Dim pz = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(f.IdAsunto)
        Dim cod = If(String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase), pz.CodZona1, pz.CodZona2)
        cod = (cod & "").Trim()
        If String.IsNullOrWhiteSpace(cod) Then Return
        Dim gr = ""
        Dim gid = ResumenProyectoConsultas.ObtenerIdGrupoTu(f.IdAsunto)
        ' When the asunto has a positive union-type group id, the location must also belong to
        ' that group; otherwise any location with the code matches.
        If gid.HasValue AndAlso gid.Value > 0 Then gr = " AND ub_ct.id_grupo_tu = " & gid.Value.ToString(Globalization.CultureInfo.InvariantCulture)
        sb.AppendLine("  AND EXISTS (")
        sb.AppendLine("    SELECT 1 FROM gstpr_wm_datos_caracteristicas_union_generales g_ct")
        sb.AppendLine("    INNER JOIN gstpr_wm_ubicacion ub_ct ON ub_ct.id_ubicacion = g_ct.zona_trabajo")
        sb.AppendLine("    WHERE g_ct.id_union = u.id_union AND g_ct.f_eliminar IS NULL" & gr)
        sb.AppendLine("      AND UPPER(TRIM(ub_ct.cod_ubicacion)) = UPPER(" & SqlLit(cod) & "))")
    End Sub

    ''' <summary>
    ''' Live technician filter with two alternatives joined by OR, correlated on the live aliases i
    ''' and u. It is skipped when the technician has neither a name nor a positive code.
    ''' </summary>
    Private Sub AppendFiltroTecnico(sb As StringBuilder, f As FiltroAlcance)
        If f Is Nothing OrElse f.Tecnico Is Nothing Then Return
        Dim nom = (f.Tecnico.Nombre & "").Trim()
        Dim cod = f.Tecnico.CodEmpleado
        If nom = "" AndAlso cod <= 0 Then Return
        sb.AppendLine("  AND (")
        sb.AppendLine("    EXISTS (")
        sb.AppendLine("      SELECT 1 FROM DodoM_asunto_pe_zona_tecnico zt_f")
        sb.AppendLine("      WHERE zt_f.id_asunto = @a AND zt_f.id_contrato_unidad = i.id_contrato_unidad AND zt_f.activo = 1")
        sb.AppendLine("        AND (zt_f.f_fin IS NULL OR zt_f.f_fin >= CURDATE())")
        sb.AppendLine("        AND (zt_f.f_inicio IS NULL OR zt_f.f_inicio <= CURDATE())")
        ' A positive code matches the zone assignment by employee code or by name; without a code
        ' only the name is compared, trimmed and uppercased on both sides.
        If cod > 0 Then
            sb.AppendLine("        AND (zt_f.cod_empleado = " & cod.ToString(Globalization.CultureInfo.InvariantCulture) &
                " OR UPPER(TRIM(zt_f.nombre_tecnico)) = UPPER(" & SqlLit(nom) & "))")
        Else
            sb.AppendLine("        AND UPPER(TRIM(zt_f.nombre_tecnico)) = UPPER(" & SqlLit(nom) & ")")
        End If
        sb.AppendLine("    )")
        ' Second alternative: an active requirement of the union whose result row links a remesa
        ' carrying the technician characteristic, matched on its id value by code or on its text
        ' by name.
        sb.AppendLine("    OR EXISTS (")
        sb.AppendLine("      SELECT 1 FROM gstpr_wm_end_requeridos rq_t")
        sb.AppendLine("      INNER JOIN gstpr_wm_end_requeridos_r_i ri_t")
        sb.AppendLine("        ON ri_t.id_end_requerido = rq_t.id_end_requerido AND ri_t.f_eliminar IS NULL")
        sb.AppendLine("       AND ri_t.id_end_remesa IS NOT NULL")
        sb.AppendLine("      INNER JOIN gstpr_wm_datos_caracteristicas_end_remesa car_t")
        sb.AppendLine("        ON car_t.id_end_remesa = ri_t.id_end_remesa AND car_t.f_eliminar IS NULL")
        sb.AppendLine("       AND car_t.id_caracteristica = " & CarRemesaTecnico.ToString(Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("      WHERE rq_t.id_union = u.id_union AND rq_t.f_eliminar IS NULL")
        If cod > 0 Then
            sb.AppendLine("        AND (car_t.id_valor = " & cod.ToString(Globalization.CultureInfo.InvariantCulture) &
                " OR UPPER(TRIM(car_t.valor)) = UPPER(" & SqlLit(nom) & "))")
        Else
            sb.AppendLine("        AND UPPER(TRIM(car_t.valor)) = UPPER(" & SqlLit(nom) & ")")
        End If
        sb.AppendLine("    )")
        sb.AppendLine("  )")
    End Sub

    ''' <summary>
    ''' Welding date filter for the live query on the production alias p; DATE() drops the time part
    ''' so "exactly" matches the whole day.
    ''' </summary>
    Private Sub AppendFiltroFecha(sb As StringBuilder, f As FiltroAlcance)
        If f Is Nothing OrElse Not f.FiltrarFechaSoldado Then Return
        ' Formatted with the invariant culture as yyyy-MM-dd so the literal does not depend on the
        ' machine's regional settings.
        Dim d = f.FechaSoldado.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        If f.FechaSoldadoDesde Then
            sb.AppendLine("  AND DATE(p.fecha_soldado) >= " & SqlLit(d))
        Else
            sb.AppendLine("  AND DATE(p.fecha_soldado) = " & SqlLit(d))
        End If
    End Sub

    ''' <summary>
    ''' Circuit and isometric filters share one helper because both columns live on the alias passed
    ''' in, u in the live query and c in the cache queries.
    ''' </summary>
    Private Sub AppendFiltroCircuitoIso(sb As StringBuilder, f As FiltroAlcance, alias_ As String)
        If f Is Nothing Then Return
        AppendFiltroIds(sb, alias_ & ".id_circuito", f.IdsCircuito)
        AppendFiltroIds(sb, alias_ & ".id_isometrico", f.IdsIsometrico)
    End Sub

    ''' <summary>
    ''' Adds "AND column IN (...)" for the positive, distinct ids. Nothing is added for a null or
    ''' empty list or when no id is positive, e.g. [3, 0, 3, 7] gives "IN (3,7)" and [0, -1] adds
    ''' nothing.
    ''' </summary>
    Private Sub AppendFiltroIds(sb As StringBuilder, columna As String, ids As List(Of Integer))
        If ids Is Nothing OrElse ids.Count = 0 Then Return
        Dim v = ids.Where(Function(x) x > 0).Distinct().ToList()
        If v.Count = 0 Then Return
        sb.AppendLine("  AND " & columna & " IN (" & String.Join(",", v) & ")")
    End Sub

    ''' <summary>
    ''' Live note filter on the alias u: blank letters are dropped, the rest are trimmed, uppercased
    ''' and quoted, and duplicates removed, so ["a", " A", ""] becomes a single 'A' in the IN list.
    ''' </summary>
    Private Sub AppendFiltroNotas(sb As StringBuilder, f As FiltroAlcance)
        If f Is Nothing OrElse f.LetrasNota Is Nothing OrElse f.LetrasNota.Count = 0 Then Return
        Dim letras = f.LetrasNota.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
            Select(Function(x) SqlLit(x.Trim().ToUpperInvariant())).
            Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If letras.Count = 0 Then Return
        sb.AppendLine("  AND EXISTS (")
        sb.AppendLine("    SELECT 1 FROM DodoM_end_nota_operativa n")
        sb.AppendLine("    WHERE n.id_union = u.id_union AND n.f_eliminar IS NULL")
        sb.AppendLine("      AND UPPER(TRIM(n.texto)) IN (" & String.Join(",", letras) & ")")
        sb.AppendLine("  )")
    End Sub

    ''' <summary>
    ''' The grouped cache query exposes the union id as t.id_union in its outer SELECT, so the note
    ''' filter is applied there, after grouping.
    ''' </summary>
    Private Sub AppendFiltroNotasCacheOuter(sb As StringBuilder, f As FiltroAlcance)
        AppendFiltroNotasCacheOnAlias(sb, f, "t")
    End Sub

    ''' <summary>
    ''' Same letter handling as the live version, correlated on whichever alias holds id_union; an
    ''' empty result after cleaning adds no condition.
    ''' </summary>
    Private Sub AppendFiltroNotasCacheOnAlias(sb As StringBuilder, f As FiltroAlcance, aliasC As String)
        If f Is Nothing OrElse f.LetrasNota Is Nothing OrElse f.LetrasNota.Count = 0 Then Return
        Dim letras = f.LetrasNota.Where(Function(x) Not String.IsNullOrWhiteSpace(x)).
            Select(Function(x) SqlLit(x.Trim().ToUpperInvariant())).
            Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        If letras.Count = 0 Then Return
        sb.AppendLine("  AND EXISTS (")
        sb.AppendLine("    SELECT 1 FROM DodoM_end_nota_operativa n")
        sb.AppendLine("    WHERE n.id_union = " & aliasC & ".id_union AND n.f_eliminar IS NULL")
        sb.AppendLine("      AND UPPER(TRIM(n.texto)) IN (" & String.Join(",", letras) & ")")
        sb.AppendLine("  )")
    End Sub

    ''' <summary>
    ''' Merges three technician sources for the asunto: zone assignments active today, remesas
    ''' carrying the technician characteristic, and saved scopes. Each row prefers the employee
    ''' record (apellidos, nombre) and falls back to the free text, because MySQL CONCAT returns
    ''' NULL when any part is NULL. Names are uppercased, rows with an empty name are dropped, and a
    ''' row with no employee code gets code 0.
    ''' </summary>
    Public Function CargarTecnicosZonaYRemesa(idAsunto As Integer) As List(Of ItemTecnico)
        Dim sql As String =
            "SELECT DISTINCT cod_empleado, nombre, nombre_completo FROM (" & vbCrLf &
            "  SELECT IFNULL(e.cod_empleado, 0) AS cod_empleado," & vbCrLf &
            "         UPPER(TRIM(IFNULL(CONCAT(CONVERT(e.apellidos USING latin1), ', ', CONVERT(e.nombre USING latin1)), zt.nombre_tecnico))) AS nombre," & vbCrLf &
            "         UPPER(TRIM(IFNULL(" & vbCrLf &
            "           NULLIF(TRIM(CONVERT(e.nombre_completo USING latin1)), '')," & vbCrLf &
            "           IFNULL(CONCAT(CONVERT(e.apellidos USING latin1), ', ', CONVERT(e.nombre USING latin1)), zt.nombre_tecnico)" & vbCrLf &
            "         ))) AS nombre_completo" & vbCrLf &
            "  FROM DodoM_asunto_pe_zona_tecnico zt" & vbCrLf &
            "  LEFT JOIN empleados e ON e.cod_empleado = zt.cod_empleado" & vbCrLf &
            "  WHERE zt.id_asunto = @a AND zt.activo = 1" & vbCrLf &
            "    AND (zt.f_fin IS NULL OR zt.f_fin >= CURDATE())" & vbCrLf &
            "    AND (zt.f_inicio IS NULL OR zt.f_inicio <= CURDATE())" & vbCrLf &
            "    AND (zt.cod_empleado IS NOT NULL OR TRIM(IFNULL(zt.nombre_tecnico,'')) <> '')" & vbCrLf &
            "  UNION" & vbCrLf &
            "  SELECT IFNULL(CAST(car.id_valor AS SIGNED), 0) AS cod_empleado," & vbCrLf &
            "         UPPER(TRIM(IFNULL(" & vbCrLf &
            "           NULLIF(TRIM(CONCAT(CONVERT(e2.apellidos USING latin1), ', ', CONVERT(e2.nombre USING latin1))), '')," & vbCrLf &
            "           NULLIF(TRIM(car.valor), '')" & vbCrLf &
            "         ))) AS nombre," & vbCrLf &
            "         UPPER(TRIM(IFNULL(IFNULL(" & vbCrLf &
            "           NULLIF(TRIM(CONVERT(e2.nombre_completo USING latin1)), '')," & vbCrLf &
            "           NULLIF(TRIM(CONCAT(CONVERT(e2.apellidos USING latin1), ', ', CONVERT(e2.nombre USING latin1))), ''))," & vbCrLf &
            "           NULLIF(TRIM(car.valor), '')" & vbCrLf &
            "         ))) AS nombre_completo" & vbCrLf &
            "  FROM gstpr_wm_datos_caracteristicas_end_remesa car" & vbCrLf &
            "  INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = car.id_end_remesa AND rem.f_eliminar IS NULL AND rem.id_asunto = @a" & vbCrLf &
            "  LEFT JOIN empleados e2 ON e2.cod_empleado = car.id_valor" & vbCrLf &
            "  WHERE car.f_eliminar IS NULL AND car.id_caracteristica = " & CarRemesaTecnico.ToString(Globalization.CultureInfo.InvariantCulture) & vbCrLf &
            "  UNION" & vbCrLf &
            "  SELECT IFNULL(a.cod_empleado, 0) AS cod_empleado," & vbCrLf &
            "         UPPER(TRIM(IFNULL(" & vbCrLf &
            "           NULLIF(TRIM(CONCAT(CONVERT(e3.apellidos USING latin1), ', ', CONVERT(e3.nombre USING latin1))), '')," & vbCrLf &
            "           NULLIF(TRIM(a.nombre_tecnico), '')" & vbCrLf &
            "         ))) AS nombre," & vbCrLf &
            "         UPPER(TRIM(IFNULL(IFNULL(" & vbCrLf &
            "           NULLIF(TRIM(CONVERT(e3.nombre_completo USING latin1)), '')," & vbCrLf &
            "           NULLIF(TRIM(CONCAT(CONVERT(e3.apellidos USING latin1), ', ', CONVERT(e3.nombre USING latin1))), ''))," & vbCrLf &
            "           NULLIF(TRIM(a.nombre_tecnico), '')" & vbCrLf &
            "         ))) AS nombre_completo" & vbCrLf &
            "  FROM DodoM_porcentaje_end_alcance a" & vbCrLf &
            "  LEFT JOIN empleados e3 ON e3.cod_empleado = a.cod_empleado" & vbCrLf &
            "  WHERE a.id_asunto = @a AND a.f_eliminar IS NULL" & vbCrLf &
            "    AND (IFNULL(a.cod_empleado, 0) > 0 OR TRIM(IFNULL(a.nombre_tecnico,'')) <> '')" & vbCrLf &
            ") t" & vbCrLf &
            "WHERE TRIM(IFNULL(nombre,'')) <> ''" & vbCrLf &
            "ORDER BY nombre_completo, nombre"
        Dim lista As New List(Of ItemTecnico)()
        ' UNION removes duplicate rows between sources, but a person whose code, name or full name
        ' differ between sources still appears once per distinct combination.
        Dim dt = Ejecutar(sql, Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
        For Each row As DataRow In dt.Rows
            ' Repeats the empty-name check in .NET so a name that trims to empty never reaches the
            ' list even if it passes the SQL test.
            Dim nombre = Convert.ToString(row("nombre"), Globalization.CultureInfo.InvariantCulture).Trim()
            If nombre.Length = 0 Then Continue For
            Dim cod As Integer = 0
            ' A non-numeric or NULL code leaves 0, which ItemTecnico treats as a text-only
            ' technician.
            Integer.TryParse(Convert.ToString(row("cod_empleado"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, cod)
            lista.Add(New ItemTecnico With {
                .CodEmpleado = cod,
                .Nombre = nombre,
                .NombreCompleto = Convert.ToString(row("nombre_completo"), Globalization.CultureInfo.InvariantCulture).Trim()
            })
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Reads areas from the backlog cache first and falls back to the live isometrics only when the
    ''' cache yields none. The label is the area or unit code, or "U" plus the id when that code is
    ''' blank, e.g. unit 12 without a code shows "U12".
    ''' </summary>
    Public Function CargarCatalogoArea(idAsunto As Integer) As List(Of ItemCatalogo)
        Dim lista = CargarCatalogoIds(
            "SELECT DISTINCT c.id_contrato_unidad AS id," & vbCrLf &
            "        IFNULL(NULLIF(TRIM(c.cod_area),''), CONCAT('U', c.id_contrato_unidad)) AS cod" & vbCrLf &
            " FROM DodoM_cache_backlog_union c" & vbCrLf &
            " WHERE c.id_asunto = @a" & vbCrLf &
            "   AND c.id_contrato_unidad IS NOT NULL AND c.id_contrato_unidad > 0" & vbCrLf &
            " ORDER BY cod", idAsunto)
        ' Any cached area row ends the lookup, so the live query runs only for an asunto with no
        ' usable cache rows.
        If lista.Count > 0 Then Return lista
        Return CargarCatalogoIds(
            "SELECT DISTINCT i.id_contrato_unidad AS id," & vbCrLf &
            "        IFNULL(NULLIF(TRIM(ru.cod_unidad),''), CONCAT('U', i.id_contrato_unidad)) AS cod" & vbCrLf &
            " FROM gstpr_wm_isometricos i" & vbCrLf &
            " LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad" & vbCrLf &
            " LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL" & vbCrLf &
            " WHERE i.id_asunto = @a AND i.f_eliminar IS NULL" & vbCrLf &
            "   AND i.id_contrato_unidad IS NOT NULL AND i.id_contrato_unidad > 0" & vbCrLf &
            " ORDER BY cod", idAsunto)
    End Function

    ''' <summary>
    ''' An END is offered when it has a percentage rule for the asunto or is required on any active
    ''' union of an active isometric of the asunto; ENDs are listed once each, in their configured
    ''' order and then by code.
    ''' </summary>
    Public Function CargarCatalogoEnds(idAsunto As Integer) As List(Of ItemCatalogo)
        Return CargarCatalogoIds(
            "SELECT en.id_end AS id, en.cod_end AS cod" & vbCrLf &
            " FROM gstpr_wm_end en" & vbCrLf &
            " WHERE EXISTS (" & vbCrLf &
            "   SELECT 1 FROM dodom_especificacion_porcentaje_end r" & vbCrLf &
            "   WHERE r.id_end = en.id_end AND r.id_asunto = @a AND r.f_eliminar IS NULL" & vbCrLf &
            " ) OR EXISTS (" & vbCrLf &
            "   SELECT 1 FROM gstpr_wm_end_requeridos rq" & vbCrLf &
            "   INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL" & vbCrLf &
            "   INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico" & vbCrLf &
            "    AND i.f_eliminar IS NULL AND i.id_asunto = @a" & vbCrLf &
            "   WHERE rq.id_end = en.id_end AND rq.f_eliminar IS NULL" & vbCrLf &
            " )" & vbCrLf &
            " ORDER BY en.orden, en.cod_end", idAsunto)
    End Function

    ''' <summary>
    ''' Label preference: nomenclature, then circuit code, then "C" plus the id, e.g. an empty
    ''' circuit 4 shows "C4".
    ''' </summary>
    Public Function CargarCatalogoCircuitos(idAsunto As Integer) As List(Of ItemCatalogo)
        Return CargarCatalogoIds(
            "SELECT c.id_circuito AS id," & vbCrLf &
            "        IFNULL(NULLIF(TRIM(c.nomenclatura), '')," & vbCrLf &
            "               IFNULL(NULLIF(TRIM(c.cod_circuito), ''), CONCAT('C', c.id_circuito))) AS cod" & vbCrLf &
            " FROM gstpr_wm_circuitos c" & vbCrLf &
            " WHERE c.id_asunto = @a AND c.f_eliminar IS NULL" & vbCrLf &
            " ORDER BY cod", idAsunto)
    End Function

    ''' <summary>
    ''' Only materials used by active, non-annulled unions of the asunto's active isometrics.
    ''' </summary>
    Public Function CargarCatalogoMaterial(idAsunto As Integer) As List(Of ItemCatalogo)
        Return CargarCatalogoIds(
            "SELECT DISTINCT mat.id_material AS id, mat.material AS cod" & vbCrLf &
            " FROM gstpr_wm_uniones u" & vbCrLf &
            " INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a" & vbCrLf &
            " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            " INNER JOIN gstpr_iso_material mat ON mat.id_material = g.material" & vbCrLf &
            " WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            " ORDER BY mat.material", idAsunto)
    End Function

    ''' <summary>
    ''' The inch value is cast to text for the label, while the order uses the centesimal value so
    ''' sizes sort numerically; the centesimal is also kept on each item through CargarCatalogoIds.
    ''' </summary>
    Public Function CargarCatalogoDiametro(idAsunto As Integer) As List(Of ItemCatalogo)
        Return CargarCatalogoIds(
            "SELECT DISTINCT dia.id_diametro AS id, CAST(dia.diametro_pulgadas AS CHAR) AS cod," & vbCrLf &
            "        dia.diametro_centesimal AS centesimal" & vbCrLf &
            " FROM gstpr_wm_uniones u" & vbCrLf &
            " INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a" & vbCrLf &
            " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            " INNER JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro" & vbCrLf &
            " WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            " ORDER BY dia.diametro_centesimal", idAsunto)
    End Function

    ''' <summary>
    ''' Lists schedules used by the asunto's live unions, skipping deleted schedule rows.
    ''' </summary>
    Public Function CargarCatalogoSchedule(idAsunto As Integer) As List(Of ItemCatalogo)
        Return CargarCatalogoIds(
            "SELECT DISTINCT s.id_schedule AS id, s.schedule AS cod" & vbCrLf &
            " FROM gstpr_wm_uniones u" & vbCrLf &
            " INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a" & vbCrLf &
            " INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            " INNER JOIN gstpr_iso_schedule s ON s.id_schedule = g.`schedule` AND s.f_eliminar IS NULL" & vbCrLf &
            " WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            " ORDER BY s.schedule", idAsunto)
    End Function

    ''' <summary>
    ''' Only isometrics with at least one produced union, meaning a welding date whose year is above
    ''' 1, so placeholder dates do not count.
    ''' </summary>
    Public Function CargarCatalogoIsometricos(idAsunto As Integer) As List(Of ItemCatalogo)
        Return CargarCatalogoIds(
            "SELECT DISTINCT i.id_isometrico AS id," & vbCrLf &
            "        IFNULL(NULLIF(TRIM(i.cod_isometrico), ''), CONCAT('I', i.id_isometrico)) AS cod" & vbCrLf &
            " FROM gstpr_wm_isometricos i" & vbCrLf &
            " INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = i.id_isometrico" & vbCrLf &
            "   AND u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            " INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
            "   AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado,'1900-01-01')) > 1" & vbCrLf &
            " WHERE i.id_asunto = @a AND i.f_eliminar IS NULL" & vbCrLf &
            " ORDER BY cod", idAsunto)
    End Function

    ''' <summary>
    ''' Restricted to the asunto's union-type group when it has a positive one; otherwise every
    ''' specification is listed. The tt column fills TratamientoTermico on each item.
    ''' </summary>
    Public Function CargarCatalogoEspecificacion(idAsunto As Integer) As List(Of ItemCatalogo)
        Dim gid = PorcentajeEndAsuntoConsultas.ObtenerIdGrupoTuAsunto(idAsunto)
        Dim filtroGrupo = If(gid.HasValue AndAlso gid.Value > 0, " AND esp.id_grupo_tu = " & gid.Value.ToString(Globalization.CultureInfo.InvariantCulture), "")
        Return CargarCatalogoIds(
            "SELECT DISTINCT esp.id_especificacion AS id, esp.cod_especificacion AS cod," & vbCrLf &
            "        IFNULL(esp.is_tratamiento_termico, 0) AS tt" & vbCrLf &
            " FROM gstpr_wm_uniones_especificacion esp" & vbCrLf &
            " WHERE 1=1" & filtroGrupo & vbCrLf &
            " ORDER BY esp.cod_especificacion", idAsunto)
    End Function

    ''' <summary>
    ''' Same group restriction as the specification catalog; with no group, every union type is
    ''' listed.
    ''' </summary>
    Public Function CargarCatalogoTipoUnion(idAsunto As Integer) As List(Of ItemCatalogo)
        Dim gid = PorcentajeEndAsuntoConsultas.ObtenerIdGrupoTuAsunto(idAsunto)
        Dim filtroGrupo = If(gid.HasValue AndAlso gid.Value > 0, " AND tu.id_grupo_tu = " & gid.Value.ToString(Globalization.CultureInfo.InvariantCulture), "")
        Return CargarCatalogoIds(
            "SELECT DISTINCT tu.id_tipo_union AS id, tu.tipo_union AS cod" & vbCrLf &
            " FROM gstpr_iso_tipo_union tu" & vbCrLf &
            " WHERE 1=1" & filtroGrupo & vbCrLf &
            " ORDER BY tu.tipo_union", idAsunto)
    End Function

    ''' <summary>
    ''' Returns one row per produced union with every facet id, where 0 means unknown, and
    ''' campo_taller encoded as 1 for C, 2 for T and 0 otherwise. The cache branch reads the
    ''' union-level rows (id_end = 0).
    ''' </summary>
    Public Function CargarBaseFacetasFiltros(idAsunto As Integer) As DataTable
        If CacheUnionDisponible(idAsunto) Then
            Return Ejecutar(
                "SELECT c.id_union," & vbCrLf &
                "        IFNULL(c.id_contrato_unidad, 0) AS id_area," & vbCrLf &
                "        IFNULL(c.id_circuito, 0) AS id_circuito," & vbCrLf &
                "        IFNULL(c.id_isometrico, 0) AS id_isometrico," & vbCrLf &
                "        IFNULL(c.id_material, 0) AS id_material," & vbCrLf &
                "        IFNULL(c.id_diametro, 0) AS id_diametro," & vbCrLf &
                "        IFNULL(c.id_schedule, 0) AS id_schedule," & vbCrLf &
                "        IFNULL(c.id_especificacion, 0) AS id_especificacion," & vbCrLf &
                "        IFNULL(c.id_tipo_union, 0) AS id_tipo_union," & vbCrLf &
                "        CASE UPPER(TRIM(IFNULL(c.campo_taller, ''))) WHEN 'C' THEN 1 WHEN 'T' THEN 2 ELSE 0 END AS campo_taller" & vbCrLf &
                " FROM DodoM_cache_backlog_union c" & vbCrLf &
                " WHERE c.id_asunto = @a AND c.id_end = 0 AND c.es_producida = 1",
                Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
        End If
        ' The live branch applies the same production rule as ConsultarAlcanceSqlVivo: a real
        ' welding date, and a union type counted as a weld or a support, or a union code starting
        ' with S.
        Return Ejecutar(
            "SELECT u.id_union," & vbCrLf &
            "        IFNULL(i.id_contrato_unidad, 0) AS id_area," & vbCrLf &
            "        IFNULL(u.id_circuito, 0) AS id_circuito," & vbCrLf &
            "        IFNULL(u.id_isometrico, 0) AS id_isometrico," & vbCrLf &
            "        IFNULL(g.material, 0) AS id_material," & vbCrLf &
            "        IFNULL(g.diametro, 0) AS id_diametro," & vbCrLf &
            "        IFNULL(g.`schedule`, 0) AS id_schedule," & vbCrLf &
            "        IFNULL(g.cod_especificacion, 0) AS id_especificacion," & vbCrLf &
            "        IFNULL(g.tipo_union, 0) AS id_tipo_union," & vbCrLf &
            "        " & SqlExprCampoTallerVivo(idAsunto, "ub_f") & " AS campo_taller" & vbCrLf &
            " FROM gstpr_wm_uniones u" & vbCrLf &
            " INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a" & vbCrLf &
            " INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
            "   AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado,'1900-01-01')) > 1" & vbCrLf &
            " LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
            " LEFT JOIN gstpr_wm_ubicacion ub_f ON ub_f.id_ubicacion = g.zona_trabajo" & vbCrLf &
            " LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union" & vbCrLf &
            " WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            "   AND (IFNULL(tu.cuenta_soldadas,0) = 1 OR IFNULL(tu.cuenta_soportes,0) = 1" & vbCrLf &
            "        OR UPPER(TRIM(IFNULL(u.cod_union,''))) LIKE 'S%')",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
    End Function

    ''' <summary>
    ''' Builds the live campo_taller expression with the same 1/2/0 encoding as the cache column,
    ''' comparing the location code with the asunto's zones case-insensitively. With neither zone
    ''' set it returns the constant 0, and if both zones share a code the first WHEN wins and yields
    ''' 1.
    ''' </summary>
    Private Function SqlExprCampoTallerVivo(idAsunto As Integer, aliasUb As String) As String
        Dim pz = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(idAsunto)
        Dim zona1 = (pz.CodZona1 & "").Trim()
        Dim zona2 = (pz.CodZona2 & "").Trim()
        If zona1.Length = 0 AndAlso zona2.Length = 0 Then Return "0"
        Dim sb As New StringBuilder("CASE UPPER(TRIM(IFNULL(" & aliasUb & ".cod_ubicacion, '')))")
        If zona1.Length > 0 Then sb.Append(" WHEN UPPER(" & SqlLit(zona1) & ") THEN 1")
        If zona2.Length > 0 Then sb.Append(" WHEN UPPER(" & SqlLit(zona2) & ") THEN 2")
        sb.Append(" ELSE 0 END")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Facet rows per union and END from the cache only: required rows with tiene_rq 1 and computed
    ''' pending and candidate flags, plus rule-only pairs with tiene_rq 0, always pending and
    ''' candidate when no active scope holds the pair.
    ''' </summary>
    Public Function CargarEndsPorUnionFacetas(idAsunto As Integer) As DataTable
        ' With no usable cache this returns Nothing instead of an empty table, so callers must
        ' check for it.
        If Not CacheUnionDisponible(idAsunto) Then Return Nothing
        Return Ejecutar(
            "SELECT c.id_union, c.id_end," & vbCrLf &
            "        1 AS tiene_rq," & vbCrLf &
            "        CASE WHEN " & SqlCondRequeridoPendienteCache("c") & " THEN 1 ELSE 0 END AS pendiente," & vbCrLf &
            "        CASE WHEN " & SqlCondCandidatoAlcanceCache("c") & " THEN 1 ELSE 0 END AS candidato" & vbCrLf &
            " FROM DodoM_cache_backlog_union c" & vbCrLf &
            " WHERE c.id_asunto = @a AND c.id_end > 0 AND c.es_producida = 1" & vbCrLf &
            "UNION ALL" & vbCrLf &
            "SELECT rr.id_union, rr.id_end," & vbCrLf &
            "        0 AS tiene_rq," & vbCrLf &
            "        1 AS pendiente," & vbCrLf &
            "        CASE WHEN " & SqlCondNoEnAlcancePar("rr.id_union", "rr.id_end") & " THEN 1 ELSE 0 END AS candidato" & vbCrLf &
            " FROM " & SqlDerivadaRequeridosSinRq() & " rr",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
    End Function

    ''' <summary>
    ''' Maps each active union of the asunto to its distinct note letters, uppercased in SQL; unions
    ''' without notes are absent from the dictionary rather than mapped to an empty array.
    ''' </summary>
    Public Function CargarNotasPorUnion(idAsunto As Integer) As Dictionary(Of Integer, String())
        Dim dt = Ejecutar(
            "SELECT n.id_union, UPPER(TRIM(n.texto)) AS letra" & vbCrLf &
            " FROM DodoM_end_nota_operativa n" & vbCrLf &
            " INNER JOIN gstpr_wm_uniones u ON u.id_union = n.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL" & vbCrLf &
            " INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a" & vbCrLf &
            " WHERE n.f_eliminar IS NULL AND TRIM(IFNULL(n.texto, '')) <> ''",
            Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
        Dim porUnion As New Dictionary(Of Integer, List(Of String))()
        For Each row As DataRow In dt.Rows
            Dim idUnion = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim letra = Convert.ToString(row("letra"), Globalization.CultureInfo.InvariantCulture).Trim()
            If letra.Length = 0 Then Continue For
            Dim lista As List(Of String) = Nothing
            If Not porUnion.TryGetValue(idUnion, lista) Then
                lista = New List(Of String)()
                porUnion(idUnion) = lista
            End If
            ' Duplicates are dropped case-insensitively while keeping the first spelling in query
            ' order.
            If Not lista.Contains(letra, StringComparer.OrdinalIgnoreCase) Then lista.Add(letra)
        Next
        ' The lists become arrays so the caller receives a fixed snapshot per union.
        Return porUnion.ToDictionary(Function(kv) kv.Key, Function(kv) kv.Value.ToArray())
    End Function

    ''' <summary>
    ''' Single entry point for the scope grid: an invalid filter gives an empty table with no
    ''' columns and clears the origin, otherwise the cache or live path runs and the covered marks
    ''' are converted.
    ''' </summary>
    Public Function ConsultarAlcance(f As FiltroAlcance) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then
            UltimoOrigenConsulta = ""
            Return New DataTable()
        End If
        Dim dt As DataTable
        ' The origin is written before the query runs, so if the query throws,
        ' UltimoOrigenConsulta already names the failed source; EjecutarConsultaConFallback
        ' depends on this.
        If CacheUnionDisponible(f.IdAsunto) Then
            UltimoOrigenConsulta = "cache_backlog_union"
            dt = ConsultarAlcanceDesdeCache(f)
        Else
            UltimoOrigenConsulta = "sql_vivo"
            dt = ConsultarAlcanceSqlVivo(f)
        End If
        ' Runs for both sources, so the check-mark conversion holds wherever the table came from.
        ConvertirMarcasCubiertasVisual(dt, f)
        Return dt
    End Function

    ''' <summary>
    ''' The cache counts as usable only when its meta row for the asunto parses to more than zero
    ''' rows. A missing row, a non-numeric value, zero or any exception while reading all return
    ''' False and send the query to the live tables.
    ''' </summary>
    Private Function CacheUnionDisponible(idAsunto As Integer) As Boolean
        If idAsunto <= 0 Then Return False
        Try
            Dim dt = Ejecutar("SELECT n_filas FROM DodoM_cache_backlog_union_meta WHERE id_asunto = @a LIMIT 1",
                              Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False
            Dim nFilas As Integer = 0
            Integer.TryParse(Convert.ToString(dt.Rows(0)("n_filas"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, nFilas)
            Return nFilas > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Grouped cache query returning one row per union. The inner SELECT aggregates the cache rows
    ''' of each union (union-level row, required rows and attached rule rows), and the outer SELECT
    ''' applies the IFNULL defaults, the diameter label, the END marks and the filters that need
    ''' per-union values.
    ''' </summary>
    Private Function ConsultarAlcanceDesdeCache(f As FiltroAlcance) As DataTable
        Dim endsFiltro = If(f.EndsSeleccionados, New List(Of ItemCatalogo)()).Where(Function(x) x IsNot Nothing AndAlso x.Id > 0).ToList()
        Dim endsCols = If(f.EndsColumnas, New List(Of ItemCatalogo)()).Where(Function(x) x IsNot Nothing AndAlso x.Id > 0).ToList()
        ' With no explicit column ENDs the filter ENDs become the columns, as FiltroAlcance
        ' documents; the ids of both lists are then merged, duplicates removed.
        If endsCols.Count = 0 Then endsCols = endsFiltro
        Dim idsFiltro = endsFiltro.Select(Function(x) x.Id).Distinct().ToList()
        Dim idsCols = endsCols.Select(Function(x) x.Id).Distinct().ToList()
        Dim idsTodos = idsFiltro.Union(idsCols).Distinct().ToList()
        ' When neither list has a positive id there are no END columns to compute, so the simpler
        ' per-row query runs instead.
        If idsTodos.Count = 0 Then Return ConsultarAlcanceCacheSinEnds(f)

        Dim inTodos = String.Join(",", idsTodos)
        Dim inFiltro = If(idsFiltro.Count > 0, String.Join(",", idsFiltro), "")
        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT")
        ' Each text column defaults to the latin1 empty string so the grid receives "" rather than
        ' DBNull for missing values.
        sb.AppendLine("  IFNULL(t.isometrico, CONVERT('' USING latin1)) AS isometrico,")
        sb.AppendLine("  IFNULL(t.spool, CONVERT('' USING latin1)) AS spool,")
        sb.AppendLine("  IFNULL(t.uniones, CONVERT('' USING latin1)) AS uniones,")
        sb.AppendLine("  IFNULL(t.item, CONVERT('' USING latin1)) AS item,")
        sb.AppendLine("  IFNULL(t.especificacion, CONVERT('' USING latin1)) AS especificacion,")
        sb.AppendLine("  IFNULL(t.material, CONVERT('' USING latin1)) AS material,")
        sb.AppendLine("  IFNULL(t.TU, CONVERT('' USING latin1)) AS TU,")
        sb.AppendLine("  IFNULL(t.Zona, CONVERT('' USING latin1)) AS Zona,")
        ' The diameter is joined only after grouping, through the id carried out of the subquery,
        ' and cast to latin1 text.
        sb.AppendLine("  IFNULL(" & SqlCastCharLatin1("dia.diametro_pulgadas") & ", CONVERT('' USING latin1)) AS diametro,")
        sb.AppendLine("  IFNULL(t.schedule, CONVERT('' USING latin1)) AS schedule,")
        sb.AppendLine("  IFNULL(t.soldador, CONVERT('' USING latin1)) AS soldador,")
        sb.AppendLine("  t.fecha_soldado,")
        ' The technique is shown only for unions in the RX family; other unions get "" even if the
        ' cache holds a technique for them.
        sb.AppendLine("  CASE WHEN " & SqlCondUnionConGrupoRxCache("t.id_union") & " THEN IFNULL(t.tecnica, " & SqlLit("Rx") & ") ELSE CONVERT('' USING latin1) END AS tecnica,")
        ' Welding mode computes muestreo with a correlated subquery per union, because the inner
        ' query then has no rule-row join to build it from.
        If f.WeldingCompleto Then
            sb.AppendLine("  " & SqlExprMuestreoUnionCache("t.id_union") & " AS muestreo,")
        Else
            sb.AppendLine("  IFNULL(t.muestreo, CONVERT('' USING latin1)) AS muestreo,")
        End If
        sb.AppendLine("  IFNULL(t.batch_no_ep, CONVERT('' USING latin1)) AS batch_no_ep")
        ' One column per column END, named by its sanitized code; two ENDs whose codes sanitize to
        ' the same text would produce two columns with the same name.
        For Each en In endsCols
            Dim col = SanitizarNombreColumna(en.Cod)
            If f.WeldingCompleto Then
                sb.AppendLine("  , t.`" & col & "`")
            Else
                ' The inner value is 2 for a candidate, 1 for required but not a candidate, 0 for
                ' absent, e.g. an RX that is pending with quota and no scope gives "X", one
                ' already in a scope gives "x" (later a check mark), and no requirement gives "".
                sb.AppendLine("  , CASE WHEN t.`" & col & "` >= 2 THEN " & SqlMarcaEnd & " WHEN t.`" & col & "` >= 1 THEN " & SqlMarcaEndCubierto & " ELSE CONVERT('' USING latin1) END AS `" & col & "`")
            End If
        Next
        If f.WeldingCompleto Then
            sb.AppendLine("  , IFNULL(t.remesa, CONVERT('' USING latin1)) AS remesa")
            sb.AppendLine("  , t.fecha_remesa")
            sb.AppendLine("  , IFNULL(t.informe, CONVERT('' USING latin1)) AS informe")
            sb.AppendLine("  , t.fecha_informe")
        End If
        ' Ids and carrier code follow the END columns so the caller can reach the batch and
        ' carrier of each row.
        sb.AppendLine("  , t.id_union")
        sb.AppendLine("  , t.id_batch")
        sb.AppendLine("  , t.id_end_muestreo")
        sb.AppendLine("  , t.id_union_ensayo")
        sb.AppendLine("  , IFNULL(t.cod_portadora, CONVERT('' USING latin1)) AS cod_portadora")
        ' The subquery groups by c.id_union; string columns use MAX because every row of a union
        ' carries the same union-level values, and MAX keeps the query valid under full GROUP BY
        ' rules.
        sb.AppendLine("FROM (")
        sb.AppendLine("  SELECT")
        sb.AppendLine("    c.id_union,")
        sb.AppendLine("    MAX(c.cod_isometrico) AS isometrico,")
        sb.AppendLine("    MAX(c.cod_tramo) AS spool,")
        sb.AppendLine("    MAX(c.cod_union) AS uniones,")
        ' The item text is computed per cache row by a correlated subquery on the union's
        ' requirements, and MAX then picks one value for the union.
        sb.AppendLine("    MAX(" & SqlExprItemUnion("c.id_union") & ") AS item,")
        sb.AppendLine("    MAX(c.cod_especificacion) AS especificacion,")
        sb.AppendLine("    MAX(c.material) AS material,")
        sb.AppendLine("    MAX(c.tipo_union) AS TU,")
        sb.AppendLine("    MAX(c.cod_ubicacion) AS Zona,")
        sb.AppendLine("    MAX(c.id_diametro) AS id_diametro,")
        sb.AppendLine("    MAX(c.schedule) AS schedule,")
        ' The welder is shown as the welder code, or as the welder id converted to text when the
        ' code is blank; an id of 0 counts as missing.
        sb.AppendLine("    MAX(IFNULL(NULLIF(TRIM(c.cod_soldador), CONVERT('' USING latin1)), " & SqlCastCharLatin1("NULLIF(c.id_soldador, 0)") & ")) AS soldador,")
        sb.AppendLine("    MAX(c.fecha_soldado) AS fecha_soldado,")
        sb.AppendLine("    MAX(IFNULL(NULLIF(TRIM(c.tecnica_rx), CONVERT('' USING latin1)), " & SqlLit("Rx") & ")) AS tecnica,")
        sb.AppendLine("    MAX(c.id_contrato_unidad) AS id_contrato_unidad,")
        ' These fragments reference the rule join rr, which exists only outside welding mode, so
        ' they are spliced into the COALESCE lists only then and are empty strings otherwise.
        Dim extraIdBatch = If(f.WeldingCompleto, "", "      MAX(rr.id_batch)," & vbCrLf)
        Dim extraBatchNoEp = If(f.WeldingCompleto, "", "      MAX(NULLIF(TRIM(rr.batch_no_ep), CONVERT('' USING latin1)))," & vbCrLf)
        Dim extraUnionEnsayo = If(f.WeldingCompleto, "", "      MAX(CASE WHEN IFNULL(rr.es_portadora, 0) = 1 THEN c.id_union END)," & vbCrLf)
        Dim extraPortadora = If(f.WeldingCompleto, "", "      MAX(CASE WHEN rr.origen = " & SqlLit("BATCH") & " THEN NULLIF(TRIM(c.cod_union), CONVERT('' USING latin1)) END)," & vbCrLf)
        Dim extraIdEnd = If(f.WeldingCompleto, "", "      MAX(CASE WHEN rr.origen = " & SqlLit("BATCH") & " THEN rr.id_end END)," & vbCrLf)
        ' id_batch priority: the batch where this union is the tested one, then a rule batch of
        ' the union (non-welding only), then any batch on its rows.
        sb.AppendLine("    COALESCE(")
        sb.AppendLine("      MAX(CASE WHEN c.id_union_ensayo IS NOT NULL AND c.id_union = c.id_union_ensayo THEN c.id_batch END),")
        sb.Append(extraIdBatch)
        sb.AppendLine("      MAX(c.id_batch)) AS id_batch,")
        sb.AppendLine("    COALESCE(")
        sb.AppendLine("      MAX(CASE WHEN c.id_union_ensayo IS NOT NULL AND c.id_union = c.id_union_ensayo")
        sb.AppendLine("               THEN NULLIF(TRIM(c.batch_no_ep), CONVERT('' USING latin1)) END),")
        sb.Append(extraBatchNoEp)
        sb.AppendLine("      MAX(NULLIF(TRIM(c.batch_no_ep), CONVERT('' USING latin1))), CONVERT('' USING latin1)) AS batch_no_ep,")
        sb.AppendLine("    COALESCE(")
        sb.AppendLine("      MAX(CASE WHEN c.id_union_ensayo IS NOT NULL AND c.id_union = c.id_union_ensayo THEN c.id_union_ensayo END),")
        sb.Append(extraUnionEnsayo)
        sb.AppendLine("      MAX(c.id_union_ensayo)) AS id_union_ensayo,")
        sb.AppendLine("    COALESCE(")
        ' id_end_muestreo priority: the END of the batch where this union is tested, then where it
        ' is recommended, then a rule BATCH END (non-welding only), then any END that has a tested
        ' union.
        sb.AppendLine("      MAX(CASE WHEN c.id_union_ensayo IS NOT NULL AND c.id_union = c.id_union_ensayo THEN c.id_end END),")
        sb.AppendLine("      MAX(CASE WHEN c.id_union_ensayo_recomendada IS NOT NULL AND c.id_union = c.id_union_ensayo_recomendada THEN c.id_end END),")
        sb.Append(extraIdEnd)
        sb.AppendLine("      MAX(CASE WHEN c.id_union_ensayo IS NOT NULL THEN c.id_end END)) AS id_end_muestreo,")
        sb.AppendLine("    COALESCE(")
        sb.AppendLine("      MAX(CASE WHEN c.id_union_ensayo IS NOT NULL AND c.id_union = c.id_union_ensayo")
        sb.AppendLine("               THEN NULLIF(TRIM(up_port.cod_union), CONVERT('' USING latin1)) END),")
        sb.Append(extraPortadora)
        sb.AppendLine("      MAX(NULLIF(TRIM(up_port.cod_union), CONVERT('' USING latin1))), CONVERT('' USING latin1)) AS cod_portadora")
        ' Outside welding mode muestreo is built here as a list of "code:label" items: required
        ' rows labelled Portadora, Sugerida (recommended and not yet tested), 100%, Agregada with
        ' the carrier code, or Cupo, and rule pairs labelled Portadora, Sugerida or 100% by
        ' origin. Rows with neither become NULL and are left out.
        If Not f.WeldingCompleto Then
            sb.AppendLine("    , NULLIF(GROUP_CONCAT(DISTINCT CASE")
            sb.AppendLine("        WHEN c.id_end > 0 THEN CONCAT(")
            sb.AppendLine("          IFNULL(NULLIF(TRIM(c.cod_end), CONVERT('' USING latin1)), " & SqlLit("?") & "),")
            sb.AppendLine("          CASE")
            sb.AppendLine("            WHEN c.id_union_ensayo IS NOT NULL AND c.id_union = c.id_union_ensayo THEN " & SqlLit(":Portadora"))
            sb.AppendLine("            WHEN c.id_union_ensayo_recomendada IS NOT NULL AND c.id_union = c.id_union_ensayo_recomendada")
            sb.AppendLine("             AND IFNULL(c.batch_ensayo_realizado, 0) = 0 THEN " & SqlLit(":Sugerida"))
            sb.AppendLine("            WHEN IFNULL(c.porcentaje_end, 0) >= 100 THEN " & SqlLit(":100%"))
            sb.AppendLine("            WHEN c.id_union_ensayo IS NOT NULL THEN CONCAT(" & SqlLit(":Agregada ← ") & ", IFNULL(NULLIF(TRIM(up_port.cod_union), CONVERT('' USING latin1)), " & SqlLit("?") & "))")
            sb.AppendLine("            WHEN c.id_grupo IS NOT NULL AND IFNULL(c.flg_cupo_req, 0) = 1 THEN " & SqlLit(":Cupo"))
            sb.AppendLine("            ELSE CONVERT('' USING latin1)")
            sb.AppendLine("          END)")
            sb.AppendLine("        WHEN rr.id_end IS NOT NULL THEN CONCAT(")
            sb.AppendLine("          IFNULL(NULLIF(TRIM(CONVERT(en_rr.cod_end USING latin1)), CONVERT('' USING latin1)), " & SqlLit("?") & "),")
            sb.AppendLine("          CASE WHEN rr.origen = " & SqlLit("BATCH") & " AND IFNULL(rr.es_portadora, 0) = 1 THEN " & SqlLit(":Portadora"))
            sb.AppendLine("               WHEN rr.origen = " & SqlLit("BATCH") & " THEN " & SqlLit(":Sugerida"))
            sb.AppendLine("               ELSE " & SqlLit(":100%") & " END)")
            sb.AppendLine("        ELSE NULL END ORDER BY 1 SEPARATOR ', '), CONVERT('' USING latin1)) AS muestreo")
        End If
        ' The per-END states are computed inside the grouping, and the outer SELECT above converts
        ' them into the X, x and blank marks.
        For Each en In endsCols
            Dim col = SanitizarNombreColumna(en.Cod)
            Dim idTxt = en.Id.ToString(Globalization.CultureInfo.InvariantCulture)
            If f.WeldingCompleto Then
                sb.AppendLine("    , MAX(CASE WHEN c.id_end = " & idTxt & " THEN " & SqlMarcaEnd & " ELSE CONVERT('' USING latin1) END) AS `" & col & "`")
            Else
                ' A required row for this END gives 2 when it is a cache candidate and 1
                ' otherwise; MAX over the union's rows keeps the best state.
                sb.AppendLine("    , MAX(CASE WHEN c.id_end = " & idTxt & " THEN CASE WHEN " & SqlCondCandidatoAlcanceCache("c") & " THEN 2 ELSE 1 END")
                ' A rule pair for this END appears on the union-level row (id_end 0) and gives 2
                ' when no active scope holds the pair, 1 when one does.
                sb.AppendLine("               WHEN c.id_end = 0 AND rr.id_end = " & idTxt & " THEN CASE WHEN " & SqlCondNoEnAlcancePar("c.id_union", "rr.id_end") & " THEN 2 ELSE 1 END ELSE 0 END) AS `" & col & "`")
            End If
        Next
        ' Welding mode adds remesa codes, the latest remesa date, informe codes or, failing those,
        ' OK/N/A labels from real OK and N/A dates, and the informe date with the same fallbacks.
        If f.WeldingCompleto Then
            sb.AppendLine("    , GROUP_CONCAT(DISTINCT rem.cod_end_remesa ORDER BY rem.cod_end_remesa SEPARATOR ', ') AS remesa")
            sb.AppendLine("    , MAX(c.fecha_remesa) AS fecha_remesa")
            sb.AppendLine("    , COALESCE(")
            sb.AppendLine("        NULLIF(GROUP_CONCAT(DISTINCT NULLIF(TRIM(inf.cod_end_informe), CONVERT('' USING latin1))")
            sb.AppendLine("          ORDER BY inf.cod_end_informe SEPARATOR ', '), CONVERT('' USING latin1)),")
            sb.AppendLine("        NULLIF(GROUP_CONCAT(DISTINCT CASE")
            sb.AppendLine("          WHEN c.v_b_ok IS NOT NULL AND YEAR(IFNULL(c.v_b_ok, '1900-01-01')) > 1 THEN " & SqlLit("OK"))
            sb.AppendLine("          WHEN c.n_a IS NOT NULL AND YEAR(IFNULL(c.n_a, '1900-01-01')) > 1 THEN " & SqlLit("N/A"))
            sb.AppendLine("          ELSE NULL END SEPARATOR ', '), CONVERT('' USING latin1))")
            sb.AppendLine("      ) AS informe")
            sb.AppendLine("    , COALESCE(")
            sb.AppendLine("        MAX(c.fecha_informe),")
            sb.AppendLine("        MAX(CASE WHEN c.v_b_ok IS NOT NULL AND YEAR(IFNULL(c.v_b_ok, '1900-01-01')) > 1")
            sb.AppendLine("                 THEN DATE(c.v_b_ok) END),")
            sb.AppendLine("        MAX(CASE WHEN c.n_a IS NOT NULL AND YEAR(IFNULL(c.n_a, '1900-01-01')) > 1")
            sb.AppendLine("                 THEN DATE(c.n_a) END)")
            sb.AppendLine("      ) AS fecha_informe")
        End If
        ' The carrier union is joined to report its code; both modes need it for cod_portadora.
        sb.AppendLine("  FROM DodoM_cache_backlog_union c")
        sb.AppendLine("  LEFT JOIN gstpr_wm_uniones up_port")
        sb.AppendLine("    ON up_port.id_union = c.id_union_ensayo AND up_port.f_eliminar IS NULL")
        If f.WeldingCompleto Then
            sb.AppendLine("  LEFT JOIN gstpr_wm_end_remesas rem")
            sb.AppendLine("    ON rem.id_end_remesa = c.id_end_remesa AND rem.f_eliminar IS NULL")
            sb.AppendLine("  LEFT JOIN gstpr_wm_end_informes inf")
            sb.AppendLine("    ON inf.id_end_informe = c.id_end_informe AND inf.f_eliminar IS NULL")
        Else
            ' Rule pairs join only the union-level row (c.id_end = 0), so they attach once per
            ' union instead of once per required row.
            sb.AppendLine("  LEFT JOIN " & SqlDerivadaRequeridosSinRq() & " rr")
            sb.AppendLine("    ON c.id_end = 0 AND rr.id_union = c.id_union")
            sb.AppendLine("  LEFT JOIN gstpr_wm_end en_rr ON en_rr.id_end = rr.id_end")
        End If
        sb.AppendLine("  WHERE c.id_asunto = @a")
        sb.AppendLine("    AND c.es_producida = 1")
        ' Welding mode keeps only rows for the chosen ENDs, which drops the union-level row too,
        ' so a union appears only if one of those ENDs is required on it.
        If f.WeldingCompleto Then
            sb.AppendLine("    AND c.id_end IN (" & inTodos & ")")
        End If
        ' These filters work on single cache rows, so they must come before GROUP BY; the
        ' technician and note filters work on whole unions and are applied to t after grouping.
        AppendFiltroCampoTallerCache(sb, f, "c")
        AppendFiltroTecnicaRxCache(sb, f, "c")
        AppendFiltroFechaCache(sb, f, "c")
        AppendFiltroIds(sb, "c.id_contrato_unidad", f.IdsArea)
        AppendFiltroIds(sb, "c.id_material", f.IdsMaterial)
        AppendFiltroIds(sb, "c.id_diametro", f.IdsDiametro)
        AppendFiltroIds(sb, "c.id_schedule", f.IdsSchedule)
        AppendFiltroIds(sb, "c.id_especificacion", f.IdsEspecificacion)
        AppendFiltroIds(sb, "c.id_tipo_union", f.IdsTipoUnion)
        AppendFiltroCircuitoIso(sb, f, "c")
        AppendFiltroSinGrupoRxCache(sb, f, "c")
        AppendFiltroSoloTtCache(sb, f, "c")
        sb.AppendLine("  GROUP BY c.id_union")
        ' Including covered ENDs relaxes the required-row test to pending only and lets every rule
        ' pair count, since rule pairs are always treated as pending.
        Dim condRequerido = If(f.IncluirCubiertas, SqlCondRequeridoPendienteCache("c"), SqlCondCandidatoAlcanceCache("c"))
        Dim condSinRq = If(f.IncluirCubiertas, "1=1", SqlCondNoEnAlcancePar("c.id_union", "rr.id_end"))
        ' With filter ENDs, the union must match them by count of distinct ENDs. Example: three
        ' selected ENDs with MinCoincidenciasEnd 2 gives ">= 2"; a value of null, 0, 3 or more
        ' gives "= 3", meaning all three.
        If idsFiltro.Count > 0 Then
            Dim total = idsFiltro.Count
            Dim minimo = total
            Dim alMenos = False
            ' Only a minimum strictly between 0 and the number of selected ENDs turns the test
            ' into "at least"; anything else keeps the "all selected" test.
            If f.MinCoincidenciasEnd.HasValue AndAlso f.MinCoincidenciasEnd.Value >= 1 AndAlso f.MinCoincidenciasEnd.Value < total Then
                minimo = f.MinCoincidenciasEnd.Value
                alMenos = True
            End If
            Dim op = If(alMenos, " >= ", " = ")
            Dim minimoTxt = minimo.ToString(Globalization.CultureInfo.InvariantCulture)
            If f.WeldingCompleto Then
                sb.AppendLine("  HAVING COUNT(DISTINCT CASE WHEN c.id_end IN (" & inFiltro & ") THEN c.id_end END)" & op & minimoTxt)
            Else
                ' Outside welding mode a selected END counts only through a qualifying required
                ' row or a qualifying rule pair, so an END that is merely required but already in
                ' a scope does not count unless covered ENDs are included.
                sb.AppendLine("  HAVING COUNT(DISTINCT CASE WHEN c.id_end IN (" & inFiltro & ") AND " & condRequerido & " THEN c.id_end")
                sb.AppendLine("           WHEN c.id_end = 0 AND rr.id_end IN (" & inFiltro & ") AND " & condSinRq & " THEN rr.id_end END)" & op & minimoTxt)
            End If
        ElseIf Not f.WeldingCompleto Then
            sb.AppendLine("  HAVING COUNT(DISTINCT CASE WHEN c.id_end IN (" & inTodos & ") AND " & condRequerido & " THEN c.id_end")
            sb.AppendLine("           WHEN c.id_end = 0 AND rr.id_end IN (" & inTodos & ") AND " & condSinRq & " THEN rr.id_end END) >= 1")
        End If
        ' Closes the grouped subquery; everything after it sees one row per union under the alias
        ' t.
        sb.AppendLine(") t")
        sb.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = t.id_diametro")
        sb.AppendLine("WHERE 1=1")
        ' Outer conditions open with WHERE 1=1 so the helpers can always prepend "AND", with or
        ' without an active filter.
        AppendFiltroTecnicoCacheOuter(sb, f)
        AppendFiltroNotasCacheOuter(sb, f)
        sb.AppendLine("ORDER BY t.isometrico, t.spool, t.uniones")
        Return Ejecutar(sb.ToString(), Sub(cmd) cmd.Parameters.AddWithValue("@a", f.IdAsunto))
    End Function

    ''' <summary>
    ''' Used when no END is chosen: one row per union-level cache row, with no END columns and no
    ''' grouping. Its trailing columns keep the same names as the grouped query, with a typed NULL
    ''' id_end_muestreo and an empty carrier code.
    ''' </summary>
    Private Function ConsultarAlcanceCacheSinEnds(f As FiltroAlcance) As DataTable
        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT")
        sb.AppendLine("  IFNULL(c.cod_isometrico, CONVERT('' USING latin1)) AS isometrico,")
        sb.AppendLine("  IFNULL(c.cod_tramo, CONVERT('' USING latin1)) AS spool,")
        sb.AppendLine("  IFNULL(c.cod_union, CONVERT('' USING latin1)) AS uniones,")
        sb.AppendLine("  " & SqlExprItemUnion("c.id_union") & " AS item,")
        sb.AppendLine("  IFNULL(c.cod_especificacion, CONVERT('' USING latin1)) AS especificacion,")
        sb.AppendLine("  IFNULL(c.material, CONVERT('' USING latin1)) AS material,")
        sb.AppendLine("  IFNULL(c.tipo_union, CONVERT('' USING latin1)) AS TU,")
        sb.AppendLine("  IFNULL(c.cod_ubicacion, CONVERT('' USING latin1)) AS Zona,")
        sb.AppendLine("  IFNULL(" & SqlCastCharLatin1("dia.diametro_pulgadas") & ", CONVERT('' USING latin1)) AS diametro,")
        sb.AppendLine("  IFNULL(c.schedule, CONVERT('' USING latin1)) AS schedule,")
        sb.AppendLine("  IFNULL(NULLIF(TRIM(c.cod_soldador), CONVERT('' USING latin1)), " & SqlCastCharLatin1("NULLIF(c.id_soldador, 0)") & ") AS soldador,")
        sb.AppendLine("  c.fecha_soldado,")
        sb.AppendLine("  CASE WHEN " & SqlCondUnionConGrupoRxCache("c.id_union") & " THEN IFNULL(NULLIF(TRIM(c.tecnica_rx), CONVERT('' USING latin1)), " & SqlLit("Rx") & ") ELSE CONVERT('' USING latin1) END AS tecnica,")
        sb.AppendLine("  " & SqlExprMuestreoUnionCache("c.id_union") & " AS muestreo,")
        ' The batch number falls back to one rule row of origin BATCH for the union when the
        ' union-level row has none.
        sb.AppendLine("  IFNULL(COALESCE(NULLIF(TRIM(c.batch_no_ep), CONVERT('' USING latin1)),")
        sb.AppendLine("    (SELECT NULLIF(TRIM(r_b.batch_no_ep), CONVERT('' USING latin1))")
        sb.AppendLine("     FROM DodoM_cache_backlog_regla_sin_rq r_b")
        sb.AppendLine("     WHERE r_b.id_asunto = @a AND r_b.id_union = c.id_union")
        sb.AppendLine("       AND r_b.origen = " & SqlLit("BATCH") & " LIMIT 1)), CONVERT('' USING latin1)) AS batch_no_ep,")
        sb.AppendLine("  c.id_union,")
        sb.AppendLine("  c.id_batch,")
        sb.AppendLine("  CAST(NULL AS UNSIGNED) AS id_end_muestreo,")
        sb.AppendLine("  c.id_union_ensayo,")
        sb.AppendLine("  CONVERT('' USING latin1) AS cod_portadora")
        sb.AppendLine("FROM DodoM_cache_backlog_union c")
        sb.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = c.id_diametro")
        ' id_end = 0 picks the union-level row, so each union appears once and its technique,
        ' batch and welder come from that row.
        sb.AppendLine("WHERE c.id_asunto = @a AND c.id_end = 0 AND c.es_producida = 1")
        AppendFiltroCampoTallerCache(sb, f, "c")
        AppendFiltroTecnicaRxCache(sb, f, "c")
        AppendFiltroFechaCache(sb, f, "c")
        AppendFiltroIds(sb, "c.id_contrato_unidad", f.IdsArea)
        AppendFiltroIds(sb, "c.id_material", f.IdsMaterial)
        AppendFiltroIds(sb, "c.id_diametro", f.IdsDiametro)
        AppendFiltroIds(sb, "c.id_schedule", f.IdsSchedule)
        AppendFiltroIds(sb, "c.id_especificacion", f.IdsEspecificacion)
        AppendFiltroIds(sb, "c.id_tipo_union", f.IdsTipoUnion)
        AppendFiltroCircuitoIso(sb, f, "c")
        AppendFiltroSinGrupoRxCache(sb, f, "c")
        AppendFiltroSoloTtCache(sb, f, "c")
        ' Outside welding mode the union must have either a required cache row meeting the
        ' candidate rule (or the pending rule when covered ENDs are included) or a rule pair,
        ' which must be outside any active scope unless covered ENDs are included.
        If Not f.WeldingCompleto Then
            Dim condCe = If(f.IncluirCubiertas, SqlCondRequeridoPendienteCache("ce0"), SqlCondCandidatoAlcanceCache("ce0"))
            Dim whereRr = If(f.IncluirCubiertas, "", " WHERE " & SqlCondNoEnAlcancePar("rr0.id_union", "rr0.id_end"))
            sb.AppendLine("  AND (EXISTS (")
            sb.AppendLine("    SELECT 1 FROM DodoM_cache_backlog_union ce0")
            sb.AppendLine("    WHERE ce0.id_asunto = c.id_asunto AND ce0.id_union = c.id_union")
            sb.AppendLine("      AND ce0.id_end > 0 AND " & condCe & ")")
            sb.AppendLine("   OR c.id_union IN (SELECT rr0.id_union FROM " & SqlDerivadaRequeridosSinRq() & " rr0" & whereRr & "))")
        End If
        ' Without grouping, the technician and note filters correlate directly on c.
        AppendFiltroTecnicoCacheOnAlias(sb, f, "c")
        AppendFiltroNotasCacheOnAlias(sb, f, "c")
        sb.AppendLine("ORDER BY c.cod_isometrico, c.cod_tramo, c.cod_union")
        Return Ejecutar(sb.ToString(), Sub(cmd) cmd.Parameters.AddWithValue("@a", f.IdAsunto))
    End Function

    ''' <summary>
    ''' The cache stores the letter itself, so the filter compares campo_taller with the trimmed,
    ''' uppercased "C" or "T"; other values add nothing.
    ''' </summary>
    Private Sub AppendFiltroCampoTallerCache(sb As StringBuilder, f As FiltroAlcance, aliasC As String)
        If f Is Nothing Then Return
        Dim ct = (f.CampoTaller & "").Trim().ToUpperInvariant()
        If ct = "C" OrElse ct = "T" Then
            sb.AppendLine("  AND " & aliasC & ".campo_taller = " & SqlLit(ct))
        End If
    End Sub

    ''' <summary>
    ''' Cache version of the date filter on the alias given, with the same whole-day and invariant
    ''' format rules as the live one.
    ''' </summary>
    Private Sub AppendFiltroFechaCache(sb As StringBuilder, f As FiltroAlcance, aliasC As String)
        If f Is Nothing OrElse Not f.FiltrarFechaSoldado Then Return
        Dim d = f.FechaSoldado.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
        If f.FechaSoldadoDesde Then
            sb.AppendLine("  AND DATE(" & aliasC & ".fecha_soldado) >= " & SqlLit(d))
        Else
            sb.AppendLine("  AND DATE(" & aliasC & ".fecha_soldado) = " & SqlLit(d))
        End If
    End Sub

    ''' <summary>
    ''' Technician filter on the grouped result, where t exposes id_contrato_unidad and id_union.
    ''' </summary>
    Private Sub AppendFiltroTecnicoCacheOuter(sb As StringBuilder, f As FiltroAlcance)
        AppendFiltroTecnicoCacheOnAlias(sb, f, "t")
    End Sub

    ''' <summary>
    ''' Same zone-assignment alternative as the live filter, but the remesa alternative reads the
    ''' remesa id stored on the union's required cache rows instead of joining the requirement
    ''' tables.
    ''' </summary>
    Private Sub AppendFiltroTecnicoCacheOnAlias(sb As StringBuilder, f As FiltroAlcance, aliasC As String)
        If f Is Nothing OrElse f.Tecnico Is Nothing Then Return
        Dim nom = (f.Tecnico.Nombre & "").Trim()
        Dim cod = f.Tecnico.CodEmpleado
        If nom = "" AndAlso cod <= 0 Then Return
        sb.AppendLine("  AND (")
        sb.AppendLine("    EXISTS (")
        sb.AppendLine("      SELECT 1 FROM DodoM_asunto_pe_zona_tecnico zt_f")
        sb.AppendLine("      WHERE zt_f.id_asunto = @a AND zt_f.id_contrato_unidad = " & aliasC & ".id_contrato_unidad AND zt_f.activo = 1")
        sb.AppendLine("        AND (zt_f.f_fin IS NULL OR zt_f.f_fin >= CURDATE())")
        sb.AppendLine("        AND (zt_f.f_inicio IS NULL OR zt_f.f_inicio <= CURDATE())")
        If cod > 0 Then
            sb.AppendLine("        AND (zt_f.cod_empleado = " & cod.ToString(Globalization.CultureInfo.InvariantCulture) &
                " OR UPPER(TRIM(zt_f.nombre_tecnico)) = UPPER(" & SqlLit(nom) & "))")
        Else
            sb.AppendLine("        AND UPPER(TRIM(zt_f.nombre_tecnico)) = UPPER(" & SqlLit(nom) & ")")
        End If
        sb.AppendLine("    )")
        ' Only required cache rows with a remesa are examined, so a union whose ENDs come only
        ' from rules cannot match through this alternative.
        sb.AppendLine("    OR EXISTS (")
        sb.AppendLine("      SELECT 1 FROM DodoM_cache_backlog_union ce_t")
        sb.AppendLine("      INNER JOIN gstpr_wm_datos_caracteristicas_end_remesa car_t")
        sb.AppendLine("        ON car_t.id_end_remesa = ce_t.id_end_remesa AND car_t.f_eliminar IS NULL")
        sb.AppendLine("       AND car_t.id_caracteristica = " & CarRemesaTecnico.ToString(Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("      WHERE ce_t.id_asunto = @a AND ce_t.id_union = " & aliasC & ".id_union")
        sb.AppendLine("        AND ce_t.id_end > 0 AND ce_t.id_end_remesa IS NOT NULL")
        If cod > 0 Then
            sb.AppendLine("        AND (car_t.id_valor = " & cod.ToString(Globalization.CultureInfo.InvariantCulture) &
                " OR UPPER(TRIM(car_t.valor)) = UPPER(" & SqlLit(nom) & "))")
        Else
            sb.AppendLine("        AND UPPER(TRIM(car_t.valor)) = UPPER(" & SqlLit(nom) & ")")
        End If
        sb.AppendLine("    )")
        sb.AppendLine("  )")
    End Sub

    ''' <summary>
    ''' Live query returning one row per produced union, aggregating over requirements, batch
    ''' memberships and technique rows; its columns match the cache query's names so the grid binds
    ''' either result the same way.
    ''' </summary>
    Private Function ConsultarAlcanceSqlVivo(f As FiltroAlcance) As DataTable
        Dim endsSel = If(f.EndsSeleccionados, New List(Of ItemCatalogo)())
        Dim endsCol = If(f.EndsColumnas, New List(Of ItemCatalogo)())
        ' Column ENDs default to the filter ENDs; entries that are null or have a non-positive id
        ' are skipped when the columns are emitted.
        If endsCol.Count = 0 Then endsCol = endsSel
        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT")
        sb.AppendLine("  i.cod_isometrico AS isometrico,")
        sb.AppendLine("  IFNULL(tr.cod_tramo, CONVERT('' USING latin1)) AS spool,")
        sb.AppendLine("  u.cod_union AS uniones,")
        sb.AppendLine("  IFNULL(MAX(" & End_Remesa.SqlExprItemRequerido("rq_p") & "), CONVERT('' USING latin1)) AS item,")
        sb.AppendLine("  IFNULL(esp.cod_especificacion, CONVERT('' USING latin1)) AS especificacion,")
        sb.AppendLine("  IFNULL(mat.material, CONVERT('' USING latin1)) AS material,")
        sb.AppendLine("  IFNULL(tu.tipo_union, CONVERT('' USING latin1)) AS TU,")
        sb.AppendLine("  IFNULL(ub.cod_ubicacion, CONVERT('' USING latin1)) AS Zona,")
        sb.AppendLine("  IFNULL(" & SqlCastCharLatin1("dia.diametro_pulgadas") & ", CONVERT('' USING latin1)) AS diametro,")
        sb.AppendLine("  IFNULL(sch.schedule, CONVERT('' USING latin1)) AS schedule,")
        ' The welder is the employee's welder code, or the raw welder id as text when there is no
        ' code.
        sb.AppendLine("  IFNULL(NULLIF(TRIM(" & SqlCastCharLatin1("emp.cod_soldador_Portugal") & "), CONVERT('' USING latin1)), IFNULL(" & SqlCastCharLatin1("p.soldador1") & ", CONVERT('' USING latin1))) AS soldador,")
        sb.AppendLine("  p.fecha_soldado,")
        sb.AppendLine("  CASE WHEN " & SqlCondUnionConGrupoRxVivo("u.id_union") & " THEN IFNULL(NULLIF(TRIM(MAX(tec.tecnica_efectiva)), CONVERT('' USING latin1)), " & SqlLit("Rx") & ") ELSE CONVERT('' USING latin1) END AS tecnica,")
        sb.AppendLine("  " & SqlExprMuestreoUnionVivo("u.id_union") & " AS muestreo,")
        sb.AppendLine("  IFNULL(MAX(bh.batch_no_ep), CONVERT('' USING latin1)) AS batch_no_ep")
        ' In this path the candidate test runs per requirement row inside MAX, giving the same
        ' 2/1/0 to X/x/blank mapping as the cache path.
        For Each en In endsCol
            If en Is Nothing OrElse en.Id <= 0 Then Continue For
            Dim col = SanitizarNombreColumna(en.Cod)
            If f.WeldingCompleto Then
                sb.AppendLine("  , MAX(CASE WHEN rq_p.id_end = " & en.Id.ToString(Globalization.CultureInfo.InvariantCulture) & " THEN " & SqlMarcaEnd & " ELSE CONVERT('' USING latin1) END) AS `" & col & "`")
            Else
                ' MAX picks 2 when any row for this END is a live candidate, so one candidate
                ' requirement is enough to show "X".
                sb.AppendLine("  , CASE MAX(CASE WHEN rq_p.id_end = " & en.Id.ToString(Globalization.CultureInfo.InvariantCulture) & " THEN CASE WHEN " & SqlCondCandidatoAlcanceVivo("rq_p", "u") & " THEN 2 ELSE 1 END ELSE 0 END) WHEN 2 THEN " & SqlMarcaEnd & " WHEN 1 THEN " & SqlMarcaEndCubierto & " ELSE CONVERT('' USING latin1) END AS `" & col & "`")
            End If
        Next
        ' Welding mode adds the remesa and informe columns as correlated subqueries restricted to
        ' the column ENDs.
        If f.WeldingCompleto Then
            AppendSelectRemesaInformeWelding(sb, endsCol)
        End If
        sb.AppendLine("  , u.id_union")
        sb.AppendLine("  , MAX(bh.id_batch) AS id_batch")
        sb.AppendLine("  , MAX(bh.id_end) AS id_end_muestreo")
        sb.AppendLine("  , MAX(bh.id_union_ensayo) AS id_union_ensayo")
        sb.AppendLine("  , IFNULL(MAX(up_port.cod_union), CONVERT('' USING latin1)) AS cod_portadora")
        ' The LEFT JOINs to requirements, technique and batches can multiply rows per union; the
        ' grouping on u.id_union and the MAX aggregates collapse them back to one row.
        sb.AppendLine("FROM gstpr_wm_uniones u")
        sb.AppendLine("INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a")
        sb.AppendLine("LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL")
        sb.AppendLine("INNER JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL")
        sb.AppendLine("  AND p.fecha_soldado IS NOT NULL AND YEAR(IFNULL(p.fecha_soldado,'1900-01-01')) > 1")
        sb.AppendLine("LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union")
        sb.AppendLine("LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo")
        sb.AppendLine("LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro")
        sb.AppendLine("LEFT JOIN gstpr_iso_material mat ON mat.id_material = g.material")
        sb.AppendLine("LEFT JOIN gstpr_iso_schedule sch ON sch.id_schedule = g.`schedule` AND sch.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_uniones_especificacion esp ON esp.id_especificacion = g.cod_especificacion")
        sb.AppendLine("LEFT JOIN empleados emp ON emp.cod_empleado = p.soldador1")
        sb.AppendLine("LEFT JOIN gstpr_wm_end_requeridos rq_p ON rq_p.id_union = u.id_union AND rq_p.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN DodoM_wm_union_tecnica_rx tec ON tec.id_union = u.id_union")
        sb.AppendLine("LEFT JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_union = u.id_union")
        sb.AppendLine("LEFT JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch AND bh.f_eliminar IS NULL AND bh.id_asunto = @a")
        sb.AppendLine("LEFT JOIN gstpr_wm_uniones up_port ON up_port.id_union = bh.id_union_ensayo AND up_port.f_eliminar IS NULL")
        ' Only active, non-annulled unions whose type counts as a weld or a support, or whose code
        ' starts with S, are listed.
        sb.AppendLine("WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL")
        sb.AppendLine("  AND (IFNULL(tu.cuenta_soldadas,0) = 1 OR IFNULL(tu.cuenta_soportes,0) = 1")
        sb.AppendLine("       OR UPPER(TRIM(IFNULL(u.cod_union,CONVERT('' USING latin1)))) LIKE " & SqlLit("S%") & ")")
        ' The END-match condition is a correlated subquery on u and is independent of the joins,
        ' so it can come before the other filters.
        AppendFiltroCoincidenciasEnd(sb, f, endsSel)
        AppendFiltroCampoTaller(sb, f)
        AppendFiltroTecnicaRxVivo(sb, f)
        AppendFiltroTecnico(sb, f)
        AppendFiltroFecha(sb, f)
        AppendFiltroIds(sb, "i.id_contrato_unidad", f.IdsArea)
        AppendFiltroIds(sb, "g.material", f.IdsMaterial)
        AppendFiltroIds(sb, "g.diametro", f.IdsDiametro)
        AppendFiltroIds(sb, "g.`schedule`", f.IdsSchedule)
        AppendFiltroIds(sb, "g.cod_especificacion", f.IdsEspecificacion)
        AppendFiltroIds(sb, "g.tipo_union", f.IdsTipoUnion)
        AppendFiltroCircuitoIso(sb, f, "u")
        AppendFiltroSinGrupoRxVivo(sb, f)
        AppendFiltroSoloTtVivo(sb, f)
        AppendFiltroNotas(sb, f)
        ' Groups by the union id and by every plain column the SELECT shows, so each
        ' non-aggregated output column is also a grouping column.
        sb.AppendLine("GROUP BY u.id_union, i.cod_isometrico, tr.cod_tramo, u.cod_union,")
        sb.AppendLine("  esp.cod_especificacion, mat.material, tu.tipo_union, ub.cod_ubicacion,")
        sb.AppendLine("  dia.diametro_pulgadas, sch.schedule, emp.cod_soldador_Portugal, p.soldador1, p.fecha_soldado")
        sb.AppendLine("ORDER BY i.cod_isometrico, tr.cod_tramo, u.cod_union")
        Return Ejecutar(sb.ToString(), Sub(cmd) cmd.Parameters.AddWithValue("@a", f.IdAsunto))
    End Function

    ''' <summary>
    ''' Correlated subqueries on u that pull remesa and informe data from the union's active
    ''' requirements, restricted to the given ENDs when any have a positive id and otherwise using
    ''' every END.
    ''' </summary>
    Private Sub AppendSelectRemesaInformeWelding(sb As StringBuilder, endsSel As List(Of ItemCatalogo))
        Dim ids = If(endsSel, New List(Of ItemCatalogo)()).Where(Function(x) x IsNot Nothing AndAlso x.Id > 0).Select(Function(x) x.Id).Distinct().ToList()
        Dim filtroEnd = ""
        If ids.Count > 0 Then
            filtroEnd = " AND rq.id_end IN (" & String.Join(",", ids) & ")"
        End If
        sb.AppendLine("  , IFNULL((")
        sb.AppendLine("      SELECT GROUP_CONCAT(DISTINCT rem.cod_end_remesa ORDER BY rem.cod_end_remesa SEPARATOR ', ')")
        sb.AppendLine("      FROM gstpr_wm_end_requeridos rq")
        sb.AppendLine("      INNER JOIN gstpr_wm_end_requeridos_r_i ri")
        sb.AppendLine("        ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL")
        sb.AppendLine("       AND ri.id_end_remesa IS NOT NULL")
        sb.AppendLine("      INNER JOIN gstpr_wm_end_remesas rem")
        sb.AppendLine("        ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL")
        sb.AppendLine("      WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & filtroEnd)
        sb.AppendLine("    ), CONVERT('' USING latin1)) AS remesa")
        ' Per remesa the date is the newest non-empty date characteristic (highest row id) parsed
        ' as year-month-day, or the remesa creation date when that yields NULL; the column is the
        ' latest of these.
        sb.AppendLine("  , (")
        sb.AppendLine("      SELECT MAX(COALESCE(")
        sb.AppendLine("        (SELECT CAST(STR_TO_DATE(TRIM(dc.valor), '%Y-%m-%d') AS DATE)")
        sb.AppendLine("         FROM gstpr_wm_datos_caracteristicas_end_remesa dc")
        sb.AppendLine("         WHERE dc.id_end_remesa = ri.id_end_remesa AND dc.f_eliminar IS NULL")
        sb.AppendLine("           AND dc.id_caracteristica = " & PorcentajeEndMarcajeAcciones.CarRemesaFecha.ToString(Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("           AND NULLIF(TRIM(dc.valor), CONVERT('' USING latin1)) IS NOT NULL")
        sb.AppendLine("         ORDER BY dc.id_datos_caracteristicas_end_remesa DESC LIMIT 1),")
        sb.AppendLine("        CAST(rem.f_crear AS DATE)))")
        sb.AppendLine("      FROM gstpr_wm_end_requeridos rq")
        sb.AppendLine("      INNER JOIN gstpr_wm_end_requeridos_r_i ri")
        sb.AppendLine("        ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL")
        sb.AppendLine("       AND ri.id_end_remesa IS NOT NULL")
        sb.AppendLine("      INNER JOIN gstpr_wm_end_remesas rem")
        sb.AppendLine("        ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL")
        sb.AppendLine("      WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & filtroEnd)
        sb.AppendLine("    ) AS fecha_remesa")
        ' Informe text falls back from the distinct informe codes to the OK and N/A labels of
        ' requirements with real dates, and finally to "".
        sb.AppendLine("  , COALESCE(")
        sb.AppendLine("      NULLIF((")
        sb.AppendLine("        SELECT GROUP_CONCAT(DISTINCT inf.cod_end_informe ORDER BY inf.cod_end_informe SEPARATOR ', ')")
        sb.AppendLine("        FROM gstpr_wm_end_requeridos rq")
        sb.AppendLine("        INNER JOIN gstpr_wm_end_requeridos_r_i ri")
        sb.AppendLine("          ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL")
        sb.AppendLine("         AND ri.id_end_informe IS NOT NULL")
        sb.AppendLine("        INNER JOIN gstpr_wm_end_informes inf")
        sb.AppendLine("          ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL")
        sb.AppendLine("        WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & filtroEnd)
        sb.AppendLine("      ), CONVERT('' USING latin1)),")
        sb.AppendLine("      NULLIF((")
        sb.AppendLine("        SELECT GROUP_CONCAT(DISTINCT CASE")
        sb.AppendLine("          WHEN rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1 THEN " & SqlLit("OK"))
        sb.AppendLine("          WHEN rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1 THEN " & SqlLit("N/A"))
        sb.AppendLine("          ELSE NULL END SEPARATOR ', ')")
        sb.AppendLine("        FROM gstpr_wm_end_requeridos rq")
        sb.AppendLine("        WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & filtroEnd)
        sb.AppendLine("      ), CONVERT('' USING latin1)),")
        sb.AppendLine("      CONVERT('' USING latin1)) AS informe")
        ' The informe date is the latest informe date characteristic, or else the latest real OK
        ' or N/A date of the requirements.
        sb.AppendLine("  , COALESCE(")
        sb.AppendLine("      (")
        sb.AppendLine("        SELECT MAX(")
        sb.AppendLine("          (SELECT CAST(STR_TO_DATE(TRIM(dc.valor), '%Y-%m-%d') AS DATE)")
        sb.AppendLine("           FROM gstpr_wm_datos_caracteristicas_end_informe dc")
        sb.AppendLine("           WHERE dc.id_end_informe = ri.id_end_informe AND dc.f_eliminar IS NULL")
        sb.AppendLine("             AND dc.id_caracteristica = " & PorcentajeEndMarcajeAcciones.CarInformeFecha.ToString(Globalization.CultureInfo.InvariantCulture))
        sb.AppendLine("             AND NULLIF(TRIM(dc.valor), CONVERT('' USING latin1)) IS NOT NULL")
        sb.AppendLine("           ORDER BY dc.id_datos_caracteristicas_end_informe DESC LIMIT 1))")
        sb.AppendLine("        FROM gstpr_wm_end_requeridos rq")
        sb.AppendLine("        INNER JOIN gstpr_wm_end_requeridos_r_i ri")
        sb.AppendLine("          ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL")
        sb.AppendLine("         AND ri.id_end_informe IS NOT NULL")
        sb.AppendLine("        WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & filtroEnd)
        sb.AppendLine("      ),")
        sb.AppendLine("      (")
        sb.AppendLine("        SELECT MAX(COALESCE(")
        sb.AppendLine("          CASE WHEN rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1")
        sb.AppendLine("               THEN DATE(rq.v_b_ok) END,")
        sb.AppendLine("          CASE WHEN rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1")
        sb.AppendLine("               THEN DATE(rq.n_a) END))")
        sb.AppendLine("        FROM gstpr_wm_end_requeridos rq")
        sb.AppendLine("        WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & filtroEnd)
        sb.AppendLine("      )")
        sb.AppendLine("    ) AS fecha_informe")
    End Sub

    ''' <summary>
    ''' Live END match filter. Without filter ENDs and outside welding mode, the union needs at
    ''' least one requirement that is a candidate (or pending when covered ENDs are included); with
    ''' filter ENDs it counts distinct matching ENDs and compares with the minimum.
    ''' </summary>
    Private Sub AppendFiltroCoincidenciasEnd(sb As StringBuilder, f As FiltroAlcance, endsSel As List(Of ItemCatalogo))
        If f Is Nothing OrElse endsSel Is Nothing Then Return
        Dim ids = endsSel.Where(Function(x) x IsNot Nothing AndAlso x.Id > 0).Select(Function(x) x.Id).Distinct().ToList()
        ' Welding mode with no filter ENDs adds nothing, so every produced union is listed.
        If ids.Count = 0 Then
            If f.WeldingCompleto Then Return
            Dim cond = If(f.IncluirCubiertas, SqlCondRequeridoPendienteVivo("rq0"), SqlCondCandidatoAlcanceVivo("rq0", "u"))
            sb.AppendLine("  AND EXISTS (")
            sb.AppendLine("    SELECT 1 FROM gstpr_wm_end_requeridos rq0")
            sb.AppendLine("    WHERE rq0.id_union = u.id_union AND rq0.f_eliminar IS NULL")
            sb.AppendLine("      AND " & cond & ")")
            Return
        End If
        ' Same minimum rule as the cache query, e.g. four ENDs with minimum 1 gives ">= 1", and a
        ' minimum of 4 or more gives "= 4".
        Dim total = ids.Count
        Dim minimo = total
        Dim alMenos = False
        If f.MinCoincidenciasEnd.HasValue AndAlso f.MinCoincidenciasEnd.Value >= 1 AndAlso f.MinCoincidenciasEnd.Value < total Then
            minimo = f.MinCoincidenciasEnd.Value
            alMenos = True
        End If
        Dim inIds = String.Join(",", ids)
        sb.AppendLine("  AND (")
        sb.AppendLine("    SELECT COUNT(DISTINCT rq_c.id_end)")
        sb.AppendLine("    FROM gstpr_wm_end_requeridos rq_c")
        sb.AppendLine("    WHERE rq_c.id_union = u.id_union AND rq_c.f_eliminar IS NULL")
        sb.AppendLine("      AND rq_c.id_end IN (" & inIds & ")")
        If Not f.WeldingCompleto Then
            If f.IncluirCubiertas Then
                sb.AppendLine("      AND " & SqlCondRequeridoPendienteVivo("rq_c"))
            Else
                sb.AppendLine("      AND " & SqlCondCandidatoAlcanceVivo("rq_c", "u"))
            End If
        End If
        ' With "=" the count must reach all selected ENDs, which is also its maximum because the
        ' subquery only counts those ids.
        If alMenos Then
            sb.AppendLine("  ) >= " & minimo.ToString(Globalization.CultureInfo.InvariantCulture))
        Else
            sb.AppendLine("  ) = " & minimo.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub

    ''' <summary>
    ''' Shared catalog loader: every query must return id and cod columns, and may return centesimal
    ''' and tt. Rows with a non-positive or non-numeric id or a blank code are dropped; Cuenta is
    ''' never set here.
    ''' </summary>
    Private Function CargarCatalogoIds(sql As String, idAsunto As Integer) As List(Of ItemCatalogo)
        Dim lista As New List(Of ItemCatalogo)()
        Dim dt = Ejecutar(sql, Sub(cmd) cmd.Parameters.AddWithValue("@a", idAsunto))
        For Each row As DataRow In dt.Rows
            Dim id As Integer = 0
            Integer.TryParse(Convert.ToString(row("id"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, id)
            Dim cod = Convert.ToString(row("cod"), Globalization.CultureInfo.InvariantCulture).Trim()
            If id <= 0 OrElse cod.Length = 0 Then Continue For
            Dim centesimal As Decimal? = Nothing
            Dim valorDec As Decimal
            ' A centesimal value is kept only when the column exists, is not NULL and parses as a
            ' number in the invariant culture; otherwise it stays Nothing.
            If dt.Columns.Contains("centesimal") AndAlso Not row.IsNull("centesimal") AndAlso
               Decimal.TryParse(Convert.ToString(row("centesimal"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Number, Globalization.CultureInfo.InvariantCulture, valorDec) Then
                centesimal = valorDec
            End If
            Dim tt As Boolean? = Nothing
            Dim valorTt As Integer
            ' tt becomes True for any non-zero integer and stays Nothing when the column is absent
            ' or unparsable.
            If dt.Columns.Contains("tt") AndAlso Not row.IsNull("tt") AndAlso
               Integer.TryParse(Convert.ToString(row("tt"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, valorTt) Then
                tt = (valorTt <> 0)
            End If
            lista.Add(New ItemCatalogo With {.Id = id, .Cod = cod, .Centesimal = centesimal, .TratamientoTermico = tt})
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Turns an END code into a column name: the code is trimmed, letters, digits, "_", "/" and "-"
    ''' are kept, and every other character becomes "_", e.g. "RX ATT" gives "RX_ATT". A blank code
    ''' gives "END". The result is placed inside backticks in SQL and reused to find the columns
    ''' afterwards.
    ''' </summary>
    Public Function SanitizarNombreColumna(cod As String) As String
        Dim s = (cod & "").Trim()
        If s.Length = 0 Then Return "END"
        Dim sb As New StringBuilder()
        For Each ch In s
            If Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "/"c OrElse ch = "-"c Then
                sb.Append(ch)
            Else
                sb.Append("_"c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Item text of a union: the MAX over its active requirements of the item expression built by
    ''' End_Remesa, or "" when it has none.
    ''' </summary>
    Private Function SqlExprItemUnion(exprIdUnion As String) As String
        Return "IFNULL((SELECT MAX(" & End_Remesa.SqlExprItemRequerido("rq_item") & ") FROM gstpr_wm_end_requeridos rq_item" &
            " WHERE rq_item.id_union = " & exprIdUnion & " AND rq_item.f_eliminar IS NULL), CONVERT('' USING latin1))"
    End Function

    ''' <summary>
    ''' Cache muestreo text for one union: labels for its required rows joined with labels for rule
    ''' pairs missing from the cache, e.g. "RX:Portadora" and "RXATT:100%". CONCAT_WS skips a NULL
    ''' part, so either list may be empty, and when both are NULL the result is "".
    ''' </summary>
    Private Function SqlExprMuestreoUnionCache(exprIdUnion As String) As String
        Return "IFNULL(CONCAT_WS(', '," &
            " (SELECT GROUP_CONCAT(DISTINCT CONCAT(" &
            "   IFNULL(NULLIF(TRIM(cm.cod_end), CONVERT('' USING latin1)), " & SqlLit("?") & ")," &
            "   CASE" &
            "     WHEN cm.id_union_ensayo IS NOT NULL AND cm.id_union = cm.id_union_ensayo THEN " & SqlLit(":Portadora") &
            "     WHEN cm.id_union_ensayo_recomendada IS NOT NULL AND cm.id_union = cm.id_union_ensayo_recomendada" &
            "      AND IFNULL(cm.batch_ensayo_realizado, 0) = 0 THEN " & SqlLit(":Sugerida") &
            "     WHEN IFNULL(cm.porcentaje_end, 0) >= 100 THEN " & SqlLit(":100%") &
            "     WHEN cm.id_union_ensayo IS NOT NULL THEN CONCAT(" & SqlLit(":Agregada ← ") & ", IFNULL(NULLIF(TRIM(um.cod_union), CONVERT('' USING latin1)), " & SqlLit("?") & "))" &
            "     WHEN cm.id_grupo IS NOT NULL AND IFNULL(cm.flg_cupo_req, 0) = 1 THEN " & SqlLit(":Cupo") &
            "     ELSE CONVERT('' USING latin1)" &
            "   END) ORDER BY 1 SEPARATOR ', ')" &
            " FROM DodoM_cache_backlog_union cm" &
            " LEFT JOIN gstpr_wm_uniones um ON um.id_union = cm.id_union_ensayo AND um.f_eliminar IS NULL" &
            " WHERE cm.id_asunto = @a AND cm.id_union = " & exprIdUnion & " AND cm.id_end > 0)," &
            " (SELECT GROUP_CONCAT(DISTINCT CONCAT(" &
            "   IFNULL(NULLIF(TRIM(CONVERT(en_c.cod_end USING latin1)), CONVERT('' USING latin1)), " & SqlLit("?") & ")," &
            "   CASE WHEN r_c.origen = " & SqlLit("BATCH") & " AND IFNULL(r_c.es_portadora, 0) = 1 THEN " & SqlLit(":Portadora") &
            "        WHEN r_c.origen = " & SqlLit("BATCH") & " THEN " & SqlLit(":Sugerida") &
            "        ELSE " & SqlLit(":100%") & " END) ORDER BY 1 SEPARATOR ', ')" &
            " FROM DodoM_cache_backlog_regla_sin_rq r_c" &
            " INNER JOIN gstpr_wm_end en_c ON en_c.id_end = r_c.id_end" &
            " WHERE r_c.id_asunto = @a AND r_c.id_union = " & exprIdUnion &
            "   AND NOT EXISTS (SELECT 1 FROM DodoM_cache_backlog_union ce_c" &
            "                   WHERE ce_c.id_asunto = @a AND ce_c.id_union = r_c.id_union" &
            "                     AND ce_c.id_end = r_c.id_end)))," &
            " CONVERT('' USING latin1))"
    End Function

    ''' <summary>
    ''' Live muestreo: each active requirement of the union with its batch role. The parenthesised
    ''' batch join keeps a requirement without a batch, whose label is then just its code, e.g.
    ''' "RX". There is no Cupo label in this version.
    ''' </summary>
    Private Function SqlExprMuestreoUnionVivo(exprIdUnion As String) As String
        Return "IFNULL((" &
            " SELECT GROUP_CONCAT(DISTINCT CONCAT(" &
            "   IFNULL(NULLIF(TRIM(CONVERT(en_m.cod_end USING latin1)), CONVERT('' USING latin1)), " & SqlLit("?") & ")," &
            "   CASE" &
            "     WHEN bh_m.id_union_ensayo IS NOT NULL AND bh_m.id_union_ensayo = rq_m.id_union THEN " & SqlLit(":Portadora") &
            "     WHEN bh_m.id_union_ensayo_recomendada IS NOT NULL AND bh_m.id_union_ensayo_recomendada = rq_m.id_union" &
            "      AND IFNULL(bh_m.ensayo_realizado, 0) = 0 THEN " & SqlLit(":Sugerida") &
            "     WHEN IFNULL(bh_m.porcentaje, 0) >= 100 THEN " & SqlLit(":100%") &
            "     WHEN bh_m.id_union_ensayo IS NOT NULL THEN CONCAT(" & SqlLit(":Agregada ← ") & ", IFNULL(NULLIF(TRIM(um.cod_union), CONVERT('' USING latin1)), " & SqlLit("?") & "))" &
            "     ELSE CONVERT('' USING latin1)" &
            "   END) ORDER BY 1 SEPARATOR ', ')" &
            " FROM gstpr_wm_end_requeridos rq_m" &
            " INNER JOIN gstpr_wm_end en_m ON en_m.id_end = rq_m.id_end" &
            " LEFT JOIN (DodoM_porcentaje_end_batch_union bu_m" &
            "   INNER JOIN DodoM_porcentaje_end_batch bh_m" &
            "     ON bh_m.id_batch = bu_m.id_batch AND bh_m.f_eliminar IS NULL AND bh_m.id_asunto = @a)" &
            "   ON bu_m.id_union = rq_m.id_union AND bh_m.id_end = rq_m.id_end" &
            " LEFT JOIN gstpr_wm_uniones um ON um.id_union = bh_m.id_union_ensayo AND um.f_eliminar IS NULL" &
            " WHERE rq_m.id_union = " & exprIdUnion & " AND rq_m.f_eliminar IS NULL)," &
            " CONVERT('' USING latin1))"
    End Function

    ''' <summary>
    ''' Casts a numeric expression to latin1 text so it can share an IFNULL or NULLIF with latin1
    ''' string operands.
    ''' </summary>
    Private Function SqlCastCharLatin1(exprSql As String) As String
        Return "CONVERT(CAST((" & exprSql & ") AS CHAR) USING latin1)"
    End Function

    ''' <summary>
    ''' Builds an inline latin1 literal: backslashes are doubled and single quotes doubled, e.g. A'B
    ''' gives CONVERT('A''B' USING latin1); Nothing becomes the empty literal.
    ''' </summary>
    Private Function SqlLit(texto As String) As String
        Return "CONVERT('" & (texto & "").Replace("\", "\\").Replace("'", "''") & "' USING latin1)"
    End Function

    ''' <summary>
    ''' Lists the members of one batch with their role, other pending ENDs and marking flags. The
    ''' batch is chosen by id, then by batch number (optionally narrowed by END and carrier), then
    ''' by carrier (optionally by END); with none of these an empty table is returned.
    ''' </summary>
    Public Function ListarAgregadasGrupoAlcance(idAsunto As Integer, idBatch As Integer, batchNoEp As String, idEnd As Integer, Optional idUnionPortadora As Integer = 0) As DataTable
        If idAsunto <= 0 Then Return New DataTable()
        ' With no batch id but a carrier union, the most relevant batch of that carrier is
        ' resolved first; the END and batch number are filled from it only when the caller left
        ' them empty.
        If idBatch <= 0 AndAlso idUnionPortadora > 0 Then
            Dim res = ResolverBatchDesdePortadora(idAsunto, idUnionPortadora, idEnd)
            If res.Item1 > 0 Then
                idBatch = res.Item1
                If idEnd <= 0 Then idEnd = res.Item2
                If String.IsNullOrWhiteSpace(batchNoEp) Then batchNoEp = res.Item3
            End If
        End If
        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT")
        sb.AppendLine("  u.id_union,")
        sb.AppendLine("  IFNULL(i.cod_isometrico, CONVERT('' USING latin1)) AS isometrico,")
        sb.AppendLine("  IFNULL(tr.cod_tramo, CONVERT('' USING latin1)) AS spool,")
        sb.AppendLine("  IFNULL(u.cod_union, CONVERT('' USING latin1)) AS uniones,")
        ' Role per member: Portadora for the tested union, Sugerida for the recommended one while
        ' the test is not done, Agregada otherwise.
        sb.AppendLine("  CASE")
        sb.AppendLine("    WHEN bh.id_union_ensayo IS NOT NULL AND u.id_union = bh.id_union_ensayo THEN " & SqlLit("Portadora"))
        sb.AppendLine("    WHEN bh.id_union_ensayo_recomendada IS NOT NULL AND u.id_union = bh.id_union_ensayo_recomendada")
        sb.AppendLine("     AND IFNULL(bh.ensayo_realizado, 0) = 0 THEN " & SqlLit("Sugerida"))
        sb.AppendLine("    ELSE " & SqlLit("Agregada"))
        sb.AppendLine("  END AS rol,")
        sb.AppendLine("  IFNULL(en.cod_end, CONVERT('' USING latin1)) AS end_muestreo,")
        sb.AppendLine("  IFNULL(NULLIF(TRIM(tec.tecnica_efectiva), CONVERT('' USING latin1)), " & SqlLit("Rx") & ") AS tecnica,")
        sb.AppendLine("  IFNULL(bh.batch_no_ep, CONVERT('' USING latin1)) AS batch_no_ep,")
        ' Other ENDs still pending on the member by the live pending rule, excluding the batch's
        ' own END and ignoring quota and scopes.
        sb.AppendLine("  IFNULL((")
        sb.AppendLine("    SELECT GROUP_CONCAT(DISTINCT CONVERT(en2.cod_end USING latin1) ORDER BY en2.orden, en2.cod_end SEPARATOR ', ')")
        sb.AppendLine("    FROM gstpr_wm_end_requeridos rq2")
        sb.AppendLine("    INNER JOIN gstpr_wm_end en2 ON en2.id_end = rq2.id_end")
        sb.AppendLine("    WHERE rq2.id_union = u.id_union AND rq2.f_eliminar IS NULL")
        sb.AppendLine("      AND rq2.id_end <> bh.id_end")
        sb.AppendLine("      AND " & SqlCondRequeridoPendienteVivo("rq2"))
        sb.AppendLine("  ), CONVERT('' USING latin1)) AS otros_end_pendientes,")
        sb.AppendLine("  bh.id_batch,")
        sb.AppendLine("  bh.id_end,")
        sb.AppendLine("  bh.id_union_ensayo,")
        sb.AppendLine("  bh.id_union_ensayo_recomendada,")
        ' 1 when the member has an active requirement for the batch END and 0 otherwise, because
        ' the LIMIT 1 subquery yields NULL when nothing matches; en_remesa applies the same test
        ' requiring a linked remesa.
        sb.AppendLine("  IFNULL((")
        sb.AppendLine("    SELECT 1 FROM gstpr_wm_end_requeridos rq3")
        sb.AppendLine("    WHERE rq3.id_union = u.id_union AND rq3.id_end = bh.id_end")
        sb.AppendLine("      AND rq3.f_eliminar IS NULL LIMIT 1")
        sb.AppendLine("  ), 0) AS marcado,")
        sb.AppendLine("  IFNULL((")
        sb.AppendLine("    SELECT 1 FROM gstpr_wm_end_requeridos rq4")
        sb.AppendLine("    INNER JOIN gstpr_wm_end_requeridos_r_i ri4")
        sb.AppendLine("            ON ri4.id_end_requerido = rq4.id_end_requerido AND ri4.f_eliminar IS NULL")
        sb.AppendLine("           AND ri4.id_end_remesa IS NOT NULL")
        sb.AppendLine("    WHERE rq4.id_union = u.id_union AND rq4.id_end = bh.id_end")
        sb.AppendLine("      AND rq4.f_eliminar IS NULL LIMIT 1")
        sb.AppendLine("  ), 0) AS en_remesa,")
        sb.AppendLine("  IFNULL(up_port.cod_union, CONVERT('' USING latin1)) AS cod_portadora")
        sb.AppendLine("FROM DodoM_porcentaje_end_batch bh")
        sb.AppendLine("INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch")
        sb.AppendLine("INNER JOIN gstpr_wm_uniones u ON u.id_union = bu.id_union AND u.f_eliminar IS NULL AND u.f_anular IS NULL")
        sb.AppendLine("INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a")
        sb.AppendLine("LEFT JOIN gstpr_wm_tramos tr ON tr.id_tramo = u.id_tramo AND tr.f_eliminar IS NULL")
        sb.AppendLine("LEFT JOIN gstpr_wm_end en ON en.id_end = bh.id_end")
        sb.AppendLine("LEFT JOIN DodoM_wm_union_tecnica_rx tec ON tec.id_union = u.id_union")
        sb.AppendLine("LEFT JOIN gstpr_wm_uniones up_port ON up_port.id_union = bh.id_union_ensayo AND up_port.f_eliminar IS NULL")
        sb.AppendLine("WHERE bh.f_eliminar IS NULL AND bh.id_asunto = @a")
        ' The branch order here must match the parameter binding below, since each branch names
        ' different parameters.
        If idBatch > 0 Then
            sb.AppendLine("  AND bh.id_batch = @idb")
        ElseIf Not String.IsNullOrWhiteSpace(batchNoEp) Then
            sb.AppendLine("  AND bh.batch_no_ep = @bno")
            If idEnd > 0 Then sb.AppendLine("  AND bh.id_end = @ide")
            If idUnionPortadora > 0 Then sb.AppendLine("  AND bh.id_union_ensayo = @idp")
        ElseIf idUnionPortadora > 0 Then
            sb.AppendLine("  AND bh.id_union_ensayo = @idp")
            If idEnd > 0 Then sb.AppendLine("  AND bh.id_end = @ide")
        Else
            Return New DataTable()
        End If
        ' Sorts the carrier first, then the recommended union, then the rest, each group by
        ' isometric, spool and union code.
        sb.AppendLine("ORDER BY")
        sb.AppendLine("  CASE")
        sb.AppendLine("    WHEN bh.id_union_ensayo IS NOT NULL AND u.id_union = bh.id_union_ensayo THEN 0")
        sb.AppendLine("    WHEN bh.id_union_ensayo_recomendada IS NOT NULL AND u.id_union = bh.id_union_ensayo_recomendada THEN 1")
        sb.AppendLine("    ELSE 2 END,")
        sb.AppendLine("  i.cod_isometrico, tr.cod_tramo, u.cod_union")
        ' Binding follows the SQL branches; its final Else is reached only for the carrier-only
        ' branch, because the query was never built when no selector was given.
        Return Ejecutar(sb.ToString(),
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                If idBatch > 0 Then
                    cmd.Parameters.AddWithValue("@idb", idBatch)
                ElseIf Not String.IsNullOrWhiteSpace(batchNoEp) Then
                    cmd.Parameters.AddWithValue("@bno", batchNoEp.Trim())
                    If idEnd > 0 Then cmd.Parameters.AddWithValue("@ide", idEnd)
                    If idUnionPortadora > 0 Then cmd.Parameters.AddWithValue("@idp", idUnionPortadora)
                Else
                    cmd.Parameters.AddWithValue("@idp", idUnionPortadora)
                    If idEnd > 0 Then cmd.Parameters.AddWithValue("@ide", idEnd)
                End If
            End Sub)
    End Function

    ''' <summary>
    ''' Finds the batch of a carrier union and returns (batch id, END id, batch number, carrier
    ''' code), or zeros and empty strings when the inputs are not positive or no batch matches.
    ''' </summary>
    Public Function ResolverBatchDesdePortadora(idAsunto As Integer, idUnionPortadora As Integer, Optional idEnd As Integer = 0) As (Integer, Integer, String, String)
        If idAsunto <= 0 OrElse idUnionPortadora <= 0 Then Return (0, 0, "", "")
        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT bh.id_batch, bh.id_end, IFNULL(bh.batch_no_ep, '') AS batch_no_ep,")
        sb.AppendLine("  IFNULL(u.cod_union, '') AS cod_portadora")
        sb.AppendLine("FROM DodoM_porcentaje_end_batch bh")
        sb.AppendLine("LEFT JOIN gstpr_wm_uniones u ON u.id_union = bh.id_union_ensayo AND u.f_eliminar IS NULL")
        sb.AppendLine("WHERE bh.f_eliminar IS NULL AND bh.id_asunto = @a")
        sb.AppendLine("  AND bh.id_union_ensayo = @idp")
        If idEnd > 0 Then sb.AppendLine("  AND bh.id_end = @ide")
        ' Prefers a batch that also lists the carrier as a member, then the most recently modified
        ' or created one, then the highest id.
        sb.AppendLine("ORDER BY CASE WHEN EXISTS (SELECT 1 FROM DodoM_porcentaje_end_batch_union bu")
        sb.AppendLine("                            WHERE bu.id_batch = bh.id_batch AND bu.id_union = bh.id_union_ensayo)")
        sb.AppendLine("              THEN 0 ELSE 1 END,")
        sb.AppendLine("  IFNULL(bh.f_modif, bh.f_crear) DESC, bh.id_batch DESC")
        sb.AppendLine("LIMIT 1")
        Dim dt = Ejecutar(sb.ToString(),
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@idp", idUnionPortadora)
                If idEnd > 0 Then cmd.Parameters.AddWithValue("@ide", idEnd)
            End Sub)
        ' A missing or unparsable id stays 0 in the result tuple.
        If dt.Rows.Count = 0 Then Return (0, 0, "", "")
        Dim row = dt.Rows(0)
        Dim idBatch As Integer = 0
        Dim idEndRes As Integer = 0
        Integer.TryParse(Convert.ToString(row("id_batch"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idBatch)
        Integer.TryParse(Convert.ToString(row("id_end"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idEndRes)
        Return (idBatch, idEndRes,
                Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim(),
                Convert.ToString(row("cod_portadora"), Globalization.CultureInfo.InvariantCulture).Trim())
    End Function

    ''' <summary>
    ''' Finds a batch by its number and returns (batch id, END id, tested union id, batch number,
    ''' carrier code). An optional member union requires membership, and END or carrier ids narrow
    ''' the match; a blank number or non-positive asunto returns zeros.
    ''' </summary>
    Public Function ResolverBatchDesdeBatchNoEp(idAsunto As Integer, batchNoEp As String, Optional idUnionMiembro As Integer = 0, Optional idEnd As Integer = 0, Optional idUnionPortadora As Integer = 0) As (Integer, Integer, Integer, String, String)
        Dim bno = (batchNoEp & "").Trim()
        If idAsunto <= 0 OrElse bno.Length = 0 Then Return (0, 0, 0, "", "")
        Dim sb As New StringBuilder()
        sb.AppendLine("SELECT bh.id_batch, bh.id_end, bh.id_union_ensayo,")
        sb.AppendLine("  IFNULL(bh.batch_no_ep, '') AS batch_no_ep,")
        sb.AppendLine("  IFNULL(u.cod_union, '') AS cod_portadora")
        sb.AppendLine("FROM DodoM_porcentaje_end_batch bh")
        sb.AppendLine("LEFT JOIN gstpr_wm_uniones u ON u.id_union = bh.id_union_ensayo AND u.f_eliminar IS NULL")
        ' The membership join binds @idu, which the parameter lambda adds whenever a member union
        ' is given.
        If idUnionMiembro > 0 Then
            sb.AppendLine("INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch AND bu.id_union = @idu")
        End If
        sb.AppendLine("WHERE bh.f_eliminar IS NULL AND bh.id_asunto = @a")
        sb.AppendLine("  AND bh.batch_no_ep = @bno")
        If idEnd > 0 Then sb.AppendLine("  AND bh.id_end = @ide")
        If idUnionPortadora > 0 Then sb.AppendLine("  AND bh.id_union_ensayo = @idp")
        ' With a member but no carrier, a batch whose tested union is that member ranks first;
        ' otherwise the newest batch wins.
        If idUnionMiembro > 0 AndAlso idUnionPortadora <= 0 Then
            sb.AppendLine("ORDER BY CASE WHEN bh.id_union_ensayo = @idu THEN 0 ELSE 1 END,")
            sb.AppendLine("  IFNULL(bh.f_modif, bh.f_crear) DESC, bh.id_batch DESC")
        Else
            sb.AppendLine("ORDER BY IFNULL(bh.f_modif, bh.f_crear) DESC, bh.id_batch DESC")
        End If
        sb.AppendLine("LIMIT 1")
        Dim dt = Ejecutar(sb.ToString(),
            Sub(cmd)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@bno", bno)
                If idEnd > 0 Then cmd.Parameters.AddWithValue("@ide", idEnd)
                If idUnionPortadora > 0 Then cmd.Parameters.AddWithValue("@idp", idUnionPortadora)
                If idUnionMiembro > 0 Then cmd.Parameters.AddWithValue("@idu", idUnionMiembro)
            End Sub)
        If dt.Rows.Count = 0 Then Return (0, 0, 0, "", "")
        Dim row = dt.Rows(0)
        Dim idBatch As Integer = 0
        Dim idEndRes As Integer = 0
        Dim idEnsayo As Integer = 0
        Integer.TryParse(Convert.ToString(row("id_batch"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idBatch)
        Integer.TryParse(Convert.ToString(row("id_end"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idEndRes)
        Integer.TryParse(Convert.ToString(row("id_union_ensayo"), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idEnsayo)
        Return (idBatch, idEndRes, idEnsayo,
                Convert.ToString(row("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim(),
                Convert.ToString(row("cod_portadora"), Globalization.CultureInfo.InvariantCulture).Trim())
    End Function

    ''' <summary>
    ''' Runs one query on a new Conexion and returns the filled DataTable; exceptions reach the
    ''' caller after the connection is closed.
    ''' </summary>
    Private Function Ejecutar(sql As String, Optional bind As Action(Of MySqlCommand) = Nothing) As DataTable
        Dim dt As New DataTable()
        Dim cn As New Conexion(Nothing)
        Try
            If Not cn.IsOpen() Then cn.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cn.conexion)
                ' CommandTimeout is in seconds, so grouped queries may run for up to five minutes
                ' before failing.
                cmd.CommandTimeout = 300
                If bind IsNot Nothing Then bind(cmd)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            cn.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>Catálogos y datos iniciales del formulario de alcance, cargados de una vez.</summary>
    Public Class CatalogosAlcance
        Public Property Tecnicos As List(Of ItemTecnico)
        Public Property Area As List(Of ItemCatalogo)
        Public Property Circuitos As List(Of ItemCatalogo)
        Public Property Isometricos As List(Of ItemCatalogo)
        Public Property Material As List(Of ItemCatalogo)
        Public Property Diametro As List(Of ItemCatalogo)
        Public Property Schedule As List(Of ItemCatalogo)
        Public Property Especificacion As List(Of ItemCatalogo)
        Public Property TipoUnion As List(Of ItemCatalogo)
        Public Property FacetasNotas As Dictionary(Of Integer, String())
        Public Property FacetasBase As DataTable
        ''' <summary>
        ''' Nothing when the asunto has no usable backlog cache, as CargarEndsPorUnionFacetas
        ''' returns then.
        ''' </summary>
        Public Property FacetasEnds As DataTable
        Public Property Ends As List(Of ItemCatalogo)
        Public Property Guardados As List(Of PorcentajeEndAlcancePersistencia.ItemAlcanceGuardado)
    End Class

    ''' <summary>Resultado de una consulta de alcance y el origen que la sirvió.</summary>
    Public Class ResultadoConsultaAlcance
        Public Property Dt As DataTable
        Public Property Origen As String
    End Class

    ''' <summary>
    ''' Carga en un solo paso (pensado para Task.Run) los técnicos, los catálogos de filtros,
    ''' las facetas y los alcances guardados del asunto.
    ''' </summary>
    Public Function CargarCatalogosEIniciales(idAsunto As Integer) As CatalogosAlcance
        ' Runs the loaders one after another, each with its own connection, so the asunto's cache
        ' state is checked separately by each loader that needs it; an exception in any loader
        ' propagates and no partial result is returned.
        Return New CatalogosAlcance With {
            .Tecnicos = CargarTecnicosZonaYRemesa(idAsunto),
            .Area = CargarCatalogoArea(idAsunto),
            .Circuitos = CargarCatalogoCircuitos(idAsunto),
            .Isometricos = CargarCatalogoIsometricos(idAsunto),
            .Material = CargarCatalogoMaterial(idAsunto),
            .Diametro = CargarCatalogoDiametro(idAsunto),
            .Schedule = CargarCatalogoSchedule(idAsunto),
            .Especificacion = CargarCatalogoEspecificacion(idAsunto),
            .TipoUnion = CargarCatalogoTipoUnion(idAsunto),
            .FacetasNotas = CargarNotasPorUnion(idAsunto),
            .FacetasBase = CargarBaseFacetasFiltros(idAsunto),
            .FacetasEnds = CargarEndsPorUnionFacetas(idAsunto),
            .Ends = CargarCatalogoEnds(idAsunto),
            .Guardados = PorcentajeEndAlcancePersistencia.ListarAlcances(idAsunto)}
    End Function

    ''' <summary>
    ''' ConsultarAlcance con respaldo: si la consulta sobre la caché falla, repite en SQL
    ''' vivo. Devuelve la tabla y el origen que la dio.
    ''' </summary>
    Public Function EjecutarConsultaConFallback(f As FiltroAlcance) As ResultadoConsultaAlcance
        ' The When clause catches only failures while the cache was the chosen source, so a
        ' failing live query still throws to the caller. The fallback repeats the live query and
        ' the mark conversion and reports its origin as a fallback.
        Try
            Dim dt = ConsultarAlcance(f)
            Return New ResultadoConsultaAlcance With {.Dt = dt, .Origen = UltimoOrigenConsulta}
        Catch ex As Exception When UltimoOrigenConsulta = "cache_backlog_union"
            UltimoOrigenConsulta = "sql_vivo"
            Dim dt = ConsultarAlcanceSqlVivo(f)
            ConvertirMarcasCubiertasVisual(dt, f)
            Return New ResultadoConsultaAlcance With {.Dt = dt, .Origen = "sql_vivo (respaldo)"}
        End Try
    End Function

End Module
