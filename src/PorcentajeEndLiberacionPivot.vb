''' <summary>
''' Utilidades para separar la vista "Informe" (detalle ejecutado) del pivot "End" (por codigo END).
''' En este modulo vive la logica de columnas dinamicas, lista de ENDs ordenada y conteo de uniones.
''' </summary>
Public Module PorcentajeEndLiberacionPivot
    ''' <summary>
    ''' Ambito para el grid PIVOT dinamico.
    ''' </summary>
    Public Const AmbitoArea As String = "AREA"
    ''' <summary>
    ''' The four scope codes are matched only after NormalizarAmbito trims and upper-cases the
    ''' input, so " circuito" and "CIRCUITO" behave the same. Nothing, blank or any unknown text
    ''' falls back to AREA in every Select Case below.
    ''' </summary>
    Public Const AmbitoCircuito As String = "CIRCUITO"
    Public Const AmbitoIsometrico As String = "ISOMETRICO"
    Public Const AmbitoLinea As String = "LINEA"

    ''' <summary>
    ''' Resuelve la lista ordenada de ENDs para columnas del pivot (filtro vacio = todos).
    ''' </summary>
    Public Function ResolverCodEnds(dtDetalle As DataTable, idAsunto As Integer,
                                    Optional dtInforme As DataTable = Nothing) As List(Of String)
        ' Duplicates are removed ignoring case. The first spelling seen is kept, so if the asunto
        ' list already gave "ABC", a later "abc" from a table is dropped.
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim lista As New List(Of String)

        ' Codes configured for the asunto are read first. An idAsunto of zero or less skips that
        ' lookup, and the list then comes only from the two tables.
        If idAsunto > 0 Then
            For Each cod As String In PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
                If Not String.IsNullOrWhiteSpace(cod) AndAlso Not vistos.Contains(cod) Then
                    vistos.Add(cod)
                    lista.Add(cod)
                End If
            Next
        End If

        ' Either table may be Nothing or lack cod_end, and then it adds nothing. The order in
        ' which codes are collected does not matter, because the whole list is re-ordered by
        ' OrdenarCodEndsCanonicamente on return.
        AgregarCodEndsDesdeTabla(dtDetalle, "cod_end", vistos, lista)
        AgregarCodEndsDesdeTabla(dtInforme, "cod_end", vistos, lista)

        Return PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(lista)
    End Function

    ''' <summary>
    ''' Ambito segun el contexto del drill-down activo (null = raiz / area).
    ''' </summary>
    Public Function ResolverAmbitoPivotDrill(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As String
        ' Checks run from the most specific selection to the least, so the order matters. An
        ' isometric code, or any circuit id or code, gives ISOMETRICO. A unit alone gives
        ' CIRCUITO, and a line alone gives LINEA. Example: IdContratoUnidad=5, IdCircuito=0 and
        ' CodCircuito="" give CIRCUITO; setting CodCircuito="C1" on the same filter gives
        ' ISOMETRICO.
        If f Is Nothing Then Return AmbitoArea
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then Return AmbitoIsometrico
        If f.IdCircuito > 0 OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) Then Return AmbitoIsometrico
        If f.IdContratoUnidad > 0 Then Return AmbitoCircuito
        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then Return AmbitoLinea
        Return AmbitoArea
    End Function

    Public Function TituloNivelDrill(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As String
        ' Uses the same test order as ResolverAmbitoPivotDrill, so each label matches the scope
        ' picked there. If one of the two changes, the other must change with it. A filter of
        ' Nothing, or one with no unit, circuit, line or isometric set, is labelled "Proyecto".
        If f Is Nothing Then Return "Proyecto"
        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then Return "Isometrico"
        If f.IdCircuito > 0 OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) Then Return "Isometrico"
        If f.IdContratoUnidad > 0 Then Return "Circuito"
        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then Return "Linea"
        Return "Proyecto"
    End Function

    Public Function TextoRutaDrill(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As String
        ' Builds a breadcrumb that always starts at "Proyecto" and adds one part per field that is
        ' set, in a fixed order. Example: IdContratoUnidad=3, CodCircuito=" C-01 " and
        ' CodLinea="L7" give "Proyecto > Unidad > C-01 > Linea L7". The unit only shows as the
        ' word "Unidad" because only its id is read. A circuit known only by id shows as
        ' "Circuito".
        If f Is Nothing Then Return "Proyecto (total)"

        Dim partes As New List(Of String) From {"Proyecto"}

        If f.IdContratoUnidad > 0 Then
            partes.Add("Unidad")
        End If

        If f.IdCircuito > 0 OrElse Not String.IsNullOrWhiteSpace(f.CodCircuito) Then
            partes.Add(If(Not String.IsNullOrWhiteSpace(f.CodCircuito), f.CodCircuito.Trim(), "Circuito"))
        End If

        If Not String.IsNullOrWhiteSpace(f.CodLinea) Then
            partes.Add("Linea " & f.CodLinea.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(f.CodIsometrico) Then
            partes.Add("Iso " & f.CodIsometrico.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(f.CodEspecificacion) Then
            partes.Add("Esp " & f.CodEspecificacion.Trim())
        End If

        If Not String.IsNullOrWhiteSpace(f.CodTipoUnion) Then
            partes.Add("TU " & f.CodTipoUnion.Trim())
        End If

        Return String.Join(" > ", partes)
    End Function

    ''' <summary>
    ''' Construye el pivot ancho por END desde el detalle INFORMES.
    ''' </summary>
    Public Function ConstruirPivotDesdeInforme(dtInforme As DataTable, codEnds As IList(Of String),
                                               ambito As String, separarCampoTaller As Boolean) As DataTable
        ' The informe rows are first flattened into the common long shape (scope, END, counts).
        ' The column list is then widened with every END found in that data, so an END that has
        ' rows is never dropped even when the caller's list omits it.
        Dim dtLong As DataTable = InformeALongPivot(dtInforme, ambito, separarCampoTaller)
        Dim columnasEnd As List(Of String) = CompletarCodEndsDesdeLong(codEnds, dtLong)

        ' Every branch goes through PivotAmbitoGenerico. The long table's id_ambito and cod_ambito
        ' values are written under the names given here, so these arguments only choose the output
        ' column names.
        Select Case NormalizarAmbito(ambito)
            Case AmbitoCircuito
                Return PivotAmbitoGenerico(columnasEnd, dtLong, "id_circuito", "cod_circuito")
            Case AmbitoIsometrico
                Return PivotAmbitoGenerico(columnasEnd, dtLong, "id_isometrico", "cod_isometrico")
            Case AmbitoLinea
                Return PivotAmbitoGenerico(columnasEnd, dtLong, "id_linea", "cod_linea")
            Case Else
                Return PivotAmbitoGenerico(columnasEnd, dtLong, "id_contrato_unidad", "cod_area")
        End Select
    End Function

    Public Function ConstruirPivotDesdeInformeBasico(dtInforme As DataTable, codEnds As IList(Of String),
                                                     separarCampoTaller As Boolean) As DataTable
        ' Fixed to the area scope, so each row of the result is one unit, optionally split by
        ' campo/taller.
        Return ConstruirPivotDesdeInforme(dtInforme, codEnds, AmbitoArea, separarCampoTaller)
    End Function

    ''' <summary>
    ''' Construye el resumen por END desde el INFORME (sin id_union, mismo alcance ampliado).
    ''' </summary>
    Public Function ConstruirResumenPorEndDesdeInforme(dtInforme As DataTable, codEnds As IList(Of String)) As DataTable
        ' One output row per END code. Informe rows already carry counts, so their values are
        ' added up here rather than counted row by row.
        Dim dt As New DataTable()
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("total_uniones", GetType(Integer))
        dt.Columns.Add("end_requeridos", GetType(Integer))
        dt.Columns.Add("end_realizados", GetType(Integer))
        dt.Columns.Add("end_pendientes", GetType(Integer))

        Dim agregados As New Dictionary(Of String, PivotAgg)(StringComparer.OrdinalIgnoreCase)
        ' Because informe rows have no id_union, the union figure here is a plain sum of
        ' uniones_total per END, not a distinct count as in ConstruirResumenPorEnd.
        Dim unionSet As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        If dtInforme IsNot Nothing Then
            For Each row As DataRow In dtInforme.Rows
                Dim codEnd As String = Convert.ToString(ValorCelda(row, "cod_end", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                If String.IsNullOrWhiteSpace(codEnd) Then Continue For

                Dim req As Integer = Convert.ToInt32(ValorCelda(row, "ensayos_requeridos", 0), System.Globalization.CultureInfo.InvariantCulture)
                Dim ok As Integer = Convert.ToInt32(ValorCelda(row, "ensayos_realizados", 0), System.Globalization.CultureInfo.InvariantCulture)
                Dim uniones As Integer = Convert.ToInt32(ValorCelda(row, "uniones_total", 0), System.Globalization.CultureInfo.InvariantCulture)

                ' PivotAgg is a Structure, so TryGetValue hands back a copy. The assignment back
                ' into the dictionary after the increments is what keeps the totals; without it
                ' every increment would be lost. Example: two rows for END X with required/done
                ' 4/3 and 2/2 end as Req 6 and Ok 5, and their uniones_total of 10 and 5 give 15.
                Dim agg As New PivotAgg()
                If Not agregados.TryGetValue(codEnd, agg) Then
                    agg = New PivotAgg With {.CodEnd = codEnd}
                    agregados(codEnd) = agg
                End If
                agg.Req += req
                agg.Ok += ok
                agregados(codEnd) = agg

                If Not unionSet.ContainsKey(codEnd) Then
                    unionSet(codEnd) = 0
                End If
                unionSet(codEnd) += uniones
            Next
        End If

        ' With a caller list, only those codes appear as rows: codes with data but not listed are
        ' left out, and listed codes without data get zero rows. With Nothing, the rows are
        ' exactly the codes found in the data.
        Dim columnas As List(Of String) = If(codEnds IsNot Nothing,
            PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(codEnds),
            PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(agregados.Keys))

        For Each cod As String In columnas
            Dim agg As New PivotAgg()
            If Not agregados.TryGetValue(cod, agg) Then
                agg = New PivotAgg With {.CodEnd = cod}
            End If

            Dim r As DataRow = dt.NewRow()
            r("cod_end") = cod
            r("total_uniones") = If(unionSet.ContainsKey(cod), unionSet(cod), 0)
            r("end_requeridos") = agg.Req
            r("end_realizados") = agg.Ok
            ' Pending is clamped at zero, so an END with more tests done than required shows 0,
            ' not a negative number.
            r("end_pendientes") = Math.Max(agg.Req - agg.Ok, 0)
            dt.Rows.Add(r)
        Next

        Return dt
    End Function

    Public Function CalcularKpisDesdeInforme(dtInforme As DataTable, unionesConRegla As Integer,
                                             unionesSinRegla As Integer) As PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd
        ' Union counts come straight from the caller, and test totals are summed from the informe
        ' rows.
        Dim k As New PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd With {
            .UnionesConRegla = unionesConRegla,
            .UnionesSinRegla = unionesSinRegla
        }

        If dtInforme Is Nothing Then Return k

        For Each row As DataRow In dtInforme.Rows
            Dim req As Integer = Convert.ToInt32(ValorCelda(row, "ensayos_requeridos", 0), System.Globalization.CultureInfo.InvariantCulture)
            Dim ok As Integer = Convert.ToInt32(ValorCelda(row, "ensayos_realizados", 0), System.Globalization.CultureInfo.InvariantCulture)
            k.EnsayosRequeridos += req
            k.EnsayosRealizados += ok

            ' The campo/taller split only happens when that column exists. Rows with any other
            ' value, such as "-" or "Total", still count in the overall totals but in neither
            ' bucket.
            If TieneColumna(row, "campo_taller") Then
                Dim ct As String = Convert.ToString(ValorCelda(row, "campo_taller", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                If String.Equals(ct, "Campo", StringComparison.OrdinalIgnoreCase) Then
                    k.ReqCampo += req
                    ' Pending is clamped per row. A row with required 3 and done 5 adds nothing,
                    ' rather than taking 2 away from the bucket.
                    If req > ok Then k.PendCampo += req - ok
                ElseIf String.Equals(ct, "Taller", StringComparison.OrdinalIgnoreCase) Then
                    k.ReqTaller += req
                    If req > ok Then k.PendTaller += req - ok
                End If
            End If
        Next

        ' The overall pending figure comes from the overall totals, not from the buckets, so it
        ' can differ from PendCampo plus PendTaller. Example: a Campo row 2/0 and a Taller row 1/3
        ' give PendCampo 2 and PendTaller 0, but an overall max(3-3, 0) = 0.
        k.EnsayosPendientes = Math.Max(k.EnsayosRequeridos - k.EnsayosRealizados, 0)
        Return k
    End Function

    Public Function CalcularKpisDesdeDetalle(dtDetalle As DataTable, unionesSinRegla As Integer) As PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd
        ' Here each detail row with a valid union is one required test. UnionesConRegla is the
        ' number of distinct id_union values, not a figure from the caller.
        Dim k As New PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd With {
            .UnionesConRegla = ContarUnionesDistintasDetalle(dtDetalle),
            .UnionesSinRegla = unionesSinRegla
        }

        If dtDetalle Is Nothing Then Return k

        For Each row As DataRow In dtDetalle.Rows
            ' Rows with no usable id_union are left out of every counter, including the
            ' campo/taller buckets.
            If FilaSinUnion(row) Then Continue For

            k.EnsayosRequeridos += 1
            If EsEnsayoOk(row) Then k.EnsayosRealizados += 1

            If TieneColumna(row, "campo_taller") Then
                Dim ct As String = Convert.ToString(ValorCelda(row, "campo_taller", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                If String.Equals(ct, "Campo", StringComparison.OrdinalIgnoreCase) Then
                    k.ReqCampo += 1
                    If Not EsEnsayoOk(row) Then k.PendCampo += 1
                ElseIf String.Equals(ct, "Taller", StringComparison.OrdinalIgnoreCase) Then
                    k.ReqTaller += 1
                    If Not EsEnsayoOk(row) Then k.PendTaller += 1
                End If
            End If
        Next

        k.EnsayosPendientes = Math.Max(k.EnsayosRequeridos - k.EnsayosRealizados, 0)
        Return k
    End Function

    ''' <summary>
    ''' Agrega columnas SQL (plantilla antigua) a partir del DETALLE legacy. Preferir informe/pivot por END.
    ''' </summary>
    Public Function AgregarLongParaPivot(dtDetalle As DataTable, ambito As String,
                                         separarCampoTaller As Boolean) As DataTable
        ' Produces the long table with one row per (scope, END) pair, counting detail rows as
        ' tests. PivotAmbitoGenerico later turns that into the wide grid.
        Dim dt As New DataTable()
        dt.Columns.Add("id_ambito", GetType(Integer))
        dt.Columns.Add("cod_ambito", GetType(String))
        dt.Columns.Add("id_end", GetType(Integer))
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("total_uniones", GetType(Integer))
        dt.Columns.Add("end_requeridos", GetType(Integer))
        dt.Columns.Add("end_realizados", GetType(Integer))
        dt.Columns.Add("end_pendientes", GetType(Integer))

        ' An empty or missing detail table still returns the full schema, so the pivot builder can
        ' add its columns without special cases.
        If dtDetalle Is Nothing OrElse dtDetalle.Rows.Count = 0 Then
            Return dt
        End If

        ' Keys here compare case-sensitively (Ordinal). Scopes or END codes that differ only in
        ' case therefore stay apart in this path, unlike the per-END summaries.
        Dim agregados As New Dictionary(Of String, PivotAgg)(StringComparer.Ordinal)
        Dim unionSet As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.Ordinal)

        For Each row As DataRow In dtDetalle.Rows
            If FilaSinUnion(row) Then Continue For

            ' FilaSinUnion has already confirmed a positive, non-null id_union, so the
            ' missing-value default is never reached here.
            Dim idUnion As Integer = Convert.ToInt32(ValorCelda(row, "id_union", Nothing), System.Globalization.CultureInfo.InvariantCulture)
            Dim idEnd As Integer = Convert.ToInt32(ValorCelda(row, "id_end", 0), System.Globalization.CultureInfo.InvariantCulture)
            Dim codEnd As String = Convert.ToString(ValorCelda(row, "cod_end", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
            ' Rows without a positive id_end or a cod_end are skipped before the union sets are
            ' updated. Their unions therefore do not count toward total_uniones either.
            If idEnd <= 0 OrElse String.IsNullOrWhiteSpace(codEnd) Then Continue For

            Dim idAmbito As Integer = 0
            Dim codAmbito As String = ""

            Select Case NormalizarAmbito(ambito)
                Case AmbitoCircuito
                    idAmbito = Convert.ToInt32(ValorCelda(row, "id_circuito", 0), System.Globalization.CultureInfo.InvariantCulture)
                    codAmbito = Convert.ToString(ValorCelda(row, "cod_circuito", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                Case AmbitoIsometrico
                    idAmbito = Convert.ToInt32(ValorCelda(row, "id_isometrico", 0), System.Globalization.CultureInfo.InvariantCulture)
                    codAmbito = Convert.ToString(ValorCelda(row, "cod_isometrico", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                Case AmbitoLinea
                    codAmbito = Convert.ToString(ValorCelda(row, "cod_linea", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                    ' There is no numeric line id in this path, so the id is the hash of the
                    ' trimmed line code. Rows with the same code share an id, and every blank line
                    ' code shares one id.
                    idAmbito = codAmbito.GetHashCode()
                Case Else
                    idAmbito = Convert.ToInt32(ValorCelda(row, "id_contrato_unidad", 0), System.Globalization.CultureInfo.InvariantCulture)
                    codAmbito = Convert.ToString(ValorCelda(row, "cod_area", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
            End Select

            ' Adding the campo/taller value to the scope code makes it a separate key, and so a
            ' separate pivot row. This path does it for every scope. Example: cod_area "A1" with
            ' campo_taller "Taller" becomes "A1 / Taller". Blank or "-" leaves the code as it is.
            If separarCampoTaller AndAlso TieneColumna(row, "campo_taller") Then
                Dim campoTaller As String = Convert.ToString(ValorCelda(row, "campo_taller", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                If Not String.IsNullOrWhiteSpace(campoTaller) AndAlso Not String.Equals(campoTaller, "-",
                   StringComparison.Ordinal) Then
                    codAmbito = codAmbito & " / " & campoTaller
                End If
            End If

            ' A blank scope code becomes "-", so rows with no code group together under a visible
            ' label instead of an empty cell.
            If String.IsNullOrWhiteSpace(codAmbito) Then codAmbito = "-"

            ' The union set is keyed by scope only, not by END. A union tested by three ENDs in
            ' the same scope counts once toward that scope's total_uniones.
            Dim unionKey As String = idAmbito.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & codAmbito
            If Not unionSet.ContainsKey(unionKey) Then
                unionSet(unionKey) = New HashSet(Of Integer)()
            End If
            unionSet(unionKey).Add(idUnion)

            Dim aggKey As String = idAmbito.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & codAmbito &
                "|" & idEnd.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & codEnd

            Dim agg As New PivotAgg()
            If Not agregados.TryGetValue(aggKey, agg) Then
                agg = New PivotAgg With {
                    .IdAmbito = idAmbito,
                    .CodAmbito = codAmbito,
                    .IdEnd = idEnd,
                    .CodEnd = codEnd
                }
                agregados(aggKey) = agg
            End If

            ' Each qualifying detail row is one required test of that END in that scope. It counts
            ' as done only when EsEnsayoOk accepts its ensayo_ok value.
            agg.Req += 1
            If EsEnsayoOk(row) Then
                agg.Ok += 1
            End If
            agregados(aggKey) = agg
        Next

        ' Each long row takes its scope's distinct union count, so every END row of one scope
        ' repeats the same total_uniones. Example: scope A with unions 10 and 11, END X tested on
        ' both and END Y on 10 only, gives X (Req 2) and Y (Req 1), both with total_uniones 2.
        For Each kvp In agregados
            Dim agg = kvp.Value
            Dim unionKey = agg.IdAmbito.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & agg.CodAmbito
            Dim totalUniones As Integer = 0
            Dim uSet As HashSet(Of Integer) = Nothing
            If unionSet.TryGetValue(unionKey, uSet) Then
                totalUniones = uSet.Count
            End If

            Dim r As DataRow = dt.NewRow()
            r("id_ambito") = agg.IdAmbito
            r("cod_ambito") = agg.CodAmbito
            r("id_end") = agg.IdEnd
            r("cod_end") = agg.CodEnd
            r("total_uniones") = totalUniones
            r("end_requeridos") = agg.Req
            r("end_realizados") = agg.Ok
            r("end_pendientes") = Math.Max(agg.Req - agg.Ok, 0)
            dt.Rows.Add(r)
        Next

        Return dt
    End Function

    ''' <summary>
    ''' Construye el pivot ancho (una fila por ambito; columnas DB_req/DB_ok/DB_pte).
    ''' </summary>
    Public Function ConstruirPivotAmbito(dtDetalle As DataTable, codEnds As IList(Of String),
                                         ambito As String, separarCampoTaller As Boolean) As DataTable
        ' Same path as ConstruirPivotDesdeInforme, but the long table is counted from detail rows
        ' with distinct unions instead of taken from informe sums.
        Dim dtLong As DataTable = AgregarLongParaPivot(dtDetalle, ambito, separarCampoTaller)
        Dim columnasEnd As List(Of String) = CompletarCodEndsDesdeLong(codEnds, dtLong)

        Select Case NormalizarAmbito(ambito)
            Case AmbitoCircuito
                Return PivotAmbitoGenerico(columnasEnd, dtLong, "id_circuito", "cod_circuito")
            Case AmbitoIsometrico
                Return PivotAmbitoGenerico(columnasEnd, dtLong, "id_isometrico", "cod_isometrico")
            Case AmbitoLinea
                Return PivotAmbitoGenerico(columnasEnd, dtLong, "id_linea", "cod_linea")
            Case Else
                Return PivotAmbitoGenerico(columnasEnd, dtLong, "id_contrato_unidad", "cod_area")
        End Select
    End Function

    ''' <summary>
    ''' Alias de ambito AREA para el dashboard pivot por unidad.
    ''' </summary>
    Public Function ConstruirPivotResumenDashboard(dtDetalle As DataTable, codEnds As IList(Of String),
                                                   separarCampoTaller As Boolean) As DataTable
        ' Fixed to the area scope, with one row per contract unit.
        Return ConstruirPivotAmbito(dtDetalle, codEnds, AmbitoArea, separarCampoTaller)
    End Function

    Public Function ModoGridPivotAmbito(ambito As String) As String
        ' The returned mode string is stored in the grid's Tag by EnlazarGridPivotAmbito, next to
        ' the END list. Unknown scopes map to the area mode.
        Select Case NormalizarAmbito(ambito)
            Case AmbitoCircuito : Return "pe_ambito_circuito"
            Case AmbitoIsometrico : Return "pe_ambito_isometrico"
            Case AmbitoLinea : Return "pe_ambito_linea"
            Case Else : Return "pe_ambito_area"
        End Select
    End Function

    Public Function RenombrarColumnasPivotAmbito(dtPivot As DataTable, ambito As String) As DataTable
        If dtPivot Is Nothing Then Return New DataTable()

        ' Works on a copy, so the caller's table keeps its column names. Only tables that still
        ' have id_ambito or cod_ambito, such as the long table, are changed. A table that already
        ' has the target names is returned as it is, because RenombrarCol skips that case.
        Dim dt As DataTable = dtPivot.Copy()

        Select Case NormalizarAmbito(ambito)
            Case AmbitoCircuito
                RenombrarCol(dt, "id_ambito", "id_circuito")
                RenombrarCol(dt, "cod_ambito", "cod_circuito")
            Case AmbitoIsometrico
                RenombrarCol(dt, "id_ambito", "id_isometrico")
                RenombrarCol(dt, "cod_ambito", "cod_isometrico")
            Case AmbitoLinea
                RenombrarCol(dt, "id_ambito", "id_linea")
                RenombrarCol(dt, "cod_ambito", "cod_linea")
            Case Else
                RenombrarCol(dt, "id_ambito", "id_contrato_unidad")
                RenombrarCol(dt, "cod_ambito", "cod_area")
        End Select

        Return dt
    End Function

    ''' <summary>
    ''' Construye la tabla resumen por END a partir del detalle escalado.
    ''' </summary>
    Public Function ConstruirResumenPorEnd(dtDetalle As DataTable, codEnds As IList(Of String)) As DataTable
        ' Detail version of the per-END summary. Each row is one test, and total_uniones is a
        ' distinct count of id_union per END.
        Dim dt As New DataTable()
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("total_uniones", GetType(Integer))
        dt.Columns.Add("end_requeridos", GetType(Integer))
        dt.Columns.Add("end_realizados", GetType(Integer))
        dt.Columns.Add("end_pendientes", GetType(Integer))

        Dim agregados As New Dictionary(Of String, PivotAgg)(StringComparer.OrdinalIgnoreCase)
        Dim unionSet As New Dictionary(Of String, HashSet(Of Integer))(StringComparer.OrdinalIgnoreCase)

        If dtDetalle IsNot Nothing Then
            For Each row As DataRow In dtDetalle.Rows
                If FilaSinUnion(row) Then Continue For
                ' Without a cod_end column no row can be assigned to an END. In that case only the
                ' caller's codes appear, all with zeros.
                If Not TieneColumna(row, "cod_end") Then Continue For

                Dim idUnion As Integer = Convert.ToInt32(ValorCelda(row, "id_union", Nothing), System.Globalization.CultureInfo.InvariantCulture)
                Dim codEnd As String = Convert.ToString(ValorCelda(row, "cod_end", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                If String.IsNullOrWhiteSpace(codEnd) Then Continue For

                Dim agg As New PivotAgg()
                If Not agregados.TryGetValue(codEnd, agg) Then
                    agg = New PivotAgg With {.CodEnd = codEnd}
                    agregados(codEnd) = agg
                End If

                agg.Req += 1
                If EsEnsayoOk(row) Then agg.Ok += 1
                agregados(codEnd) = agg

                If Not unionSet.ContainsKey(codEnd) Then
                    unionSet(codEnd) = New HashSet(Of Integer)()
                End If
                ' The set keeps union ids distinct. Example: union 10 with two tests of END X
                ' gives Req 2 but total_uniones 1.
                unionSet(codEnd).Add(idUnion)
            Next
        End If

        ' Same row-selection rule as the informe summary: a caller list fixes exactly which ENDs
        ' appear, and Nothing means the codes found in the data.
        Dim columnas As List(Of String) = If(codEnds IsNot Nothing,
            PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(codEnds),
            PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(agregados.Keys))

        For Each cod As String In columnas
            Dim agg As New PivotAgg()
            If Not agregados.TryGetValue(cod, agg) Then
                agg = New PivotAgg With {.CodEnd = cod}
            End If

            Dim r As DataRow = dt.NewRow()
            r("cod_end") = cod
            Dim uSet As HashSet(Of Integer) = Nothing
            r("total_uniones") = If(unionSet.TryGetValue(cod, uSet), uSet.Count, 0)
            r("end_requeridos") = agg.Req
            r("end_realizados") = agg.Ok
            r("end_pendientes") = Math.Max(agg.Req - agg.Ok, 0)
            dt.Rows.Add(r)
        Next

        Return dt
    End Function

    Public Function CalcularKpis(dtDetalle As DataTable, unionesConRegla As Integer,
                                 unionesSinRegla As Integer) As PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd
        Dim k As New PorcentajeEndLiberacionConsultas.ResumenCuadroLiberacionEnd With {
            .UnionesConRegla = unionesConRegla,
            .UnionesSinRegla = unionesSinRegla
        }

        If dtDetalle Is Nothing Then Return k

        ' Distinct union ids are collected only as a fallback for UnionesConRegla.
        Dim unionSet As New HashSet(Of Integer)()

        For Each row As DataRow In dtDetalle.Rows
            If FilaSinUnion(row) Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(ValorCelda(row, "id_union", Nothing), System.Globalization.CultureInfo.InvariantCulture)
            unionSet.Add(idUnion)
            k.EnsayosRequeridos += 1
            If EsEnsayoOk(row) Then k.EnsayosRealizados += 1

            If TieneColumna(row, "campo_taller") Then
                Dim ct As String = Convert.ToString(ValorCelda(row, "campo_taller", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                If String.Equals(ct, "Campo", StringComparison.OrdinalIgnoreCase) Then
                    k.ReqCampo += 1
                    If Not EsEnsayoOk(row) Then k.PendCampo += 1
                ElseIf String.Equals(ct, "Taller", StringComparison.OrdinalIgnoreCase) Then
                    k.ReqTaller += 1
                    If Not EsEnsayoOk(row) Then k.PendTaller += 1
                End If
            End If
        Next

        ' A positive caller count wins. Zero or less is replaced by the distinct ids seen.
        ' Example: passing 0 with detail ids 10, 10 and 11 gives 2.
        If k.UnionesConRegla <= 0 Then k.UnionesConRegla = unionSet.Count
        k.EnsayosPendientes = Math.Max(k.EnsayosRequeridos - k.EnsayosRealizados, 0)
        Return k
    End Function

    Public Sub EnlazarGridPivotAmbito(dgv As DataGridView, lblVacio As Label, dtPivot As DataTable,
                                      codEnds As IList(Of String), Optional ambito As String = AmbitoArea)
        Dim tieneFilas As Boolean = dtPivot IsNot Nothing AndAlso dtPivot.Rows.Count > 0
        ' The grid's visibility is only switched when a label is supplied. Without a label the
        ' grid stays as it was, even when there are no rows.
        If lblVacio IsNot Nothing Then
            lblVacio.Visible = Not tieneFilas
            dgv.Visible = tieneFilas
        End If

        ' With no rows the old columns are cleared as well, so END columns from an earlier binding
        ' do not remain.
        If Not tieneFilas Then
            dgv.DataSource = Nothing
            dgv.Columns.Clear()
            Return
        End If

        Dim modoGrid As String = ModoGridPivotAmbito(ambito)
        Dim columnasEnd As List(Of String) = PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(codEnds)
        ' The Tag holds a two-element Object array, with the mode string at index 0 and the
        ' ordered END list at index 1. Keep that layout if either part changes.
        dgv.Tag = New Object() {modoGrid, columnasEnd}

        ' Unbinding and clearing columns before rebinding makes AutoGenerateColumns build the
        ' columns fresh from dtPivot. This matters because the set of END columns changes between
        ' calls.
        dgv.DataSource = Nothing
        dgv.Columns.Clear()
        dgv.AutoGenerateColumns = True
        dgv.DataSource = dtPivot

        ' Styling runs after binding because it works on the columns that binding has just
        ' generated.
        Select Case NormalizarAmbito(ambito)
            Case AmbitoCircuito
                PorcentajeEndGridEstilo.ConfigurarGridAmbitoCircuito(dgv, columnasEnd)
            Case AmbitoIsometrico
                PorcentajeEndGridEstilo.ConfigurarGridAmbitoIsometrico(dgv, columnasEnd)
            Case AmbitoLinea
                PorcentajeEndGridEstilo.ConfigurarGridAmbitoLinea(dgv, columnasEnd)
            Case Else
                PorcentajeEndGridEstilo.ConfigurarGridAmbitoArea(dgv, columnasEnd)
        End Select

        dgv.Invalidate()
    End Sub

    Private Function PivotAmbitoGenerico(codEnds As IList(Of String), dtLong As DataTable,
                                         colId As String, colCod As String) As DataTable
        ' Widens the END list again from the long table, so the wide table always has columns for
        ' every END that has data.
        Dim columnasEnd As List(Of String) = CompletarCodEndsDesdeLong(codEnds, dtLong)
        Dim dt As New DataTable()
        dt.Columns.Add(colId, GetType(Integer))
        dt.Columns.Add(colCod, GetType(String))
        dt.Columns.Add("total_uniones", GetType(Integer))

        ' If SafeCodEndCol returns prefix P for a code, that END gets P_req, P_ok and P_pte. Two
        ' codes that give the same prefix share one set of columns, thanks to the Contains check.
        Dim prefPorEnd As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each cod As String In columnasEnd
            Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod)
            prefPorEnd(cod) = pref
            If Not dt.Columns.Contains(pref & "_req") Then
                dt.Columns.Add(pref & "_req", GetType(Integer))
                dt.Columns.Add(pref & "_ok", GetType(Integer))
                dt.Columns.Add(pref & "_pte", GetType(Integer))
            End If
        Next

        ' With no long rows the result still has every column, including one triple per END, but
        ' no rows.
        If dtLong Is Nothing OrElse dtLong.Rows.Count = 0 Then
            Return dt
        End If

        ' One wide row per distinct id|code pair. Different scopes that share a code but not an id
        ' stay separate.
        Dim porAmbito As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)

        For Each row As DataRow In dtLong.Rows
            Dim idAmbito As Integer = Convert.ToInt32(ValorCelda(row, "id_ambito", 0), System.Globalization.CultureInfo.InvariantCulture)
            Dim codAmbito As String = Convert.ToString(ValorCelda(row, "cod_ambito", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
            Dim ambKey As String = idAmbito.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & codAmbito

            Dim ambRow As DataRow = Nothing
            ' New rows start every END triple at zero, so scope/END pairs with no data show 0
            ' rather than DBNull.
            If Not porAmbito.TryGetValue(ambKey, ambRow) Then
                ambRow = dt.NewRow()
                ambRow(colId) = idAmbito
                ambRow(colCod) = codAmbito
                ambRow("total_uniones") = 0
                For Each cod As String In columnasEnd
                    Dim prefCol = prefPorEnd(cod)
                    ambRow(prefCol & "_req") = 0
                    ambRow(prefCol & "_ok") = 0
                    ambRow(prefCol & "_pte") = 0
                Next
                porAmbito(ambKey) = ambRow
                dt.Rows.Add(ambRow)
            End If

            ' total_uniones keeps the largest value seen instead of adding them up, because the
            ' detail path repeats one scope total on each END row. Example: two END rows each
            ' carrying 2 give 2, not 4.
            If Not row.IsNull("total_uniones") Then
                Dim longU As Integer = Convert.ToInt32(row("total_uniones"),
                    System.Globalization.CultureInfo.InvariantCulture)
                Dim actualU As Integer = If(ambRow.IsNull("total_uniones"), 0,
                    Convert.ToInt32(ambRow("total_uniones"), System.Globalization.CultureInfo.InvariantCulture))
                If longU > actualU Then ambRow("total_uniones") = longU
            End If

            Dim codEnd As String = Convert.ToString(ValorCelda(row, "cod_end", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If String.IsNullOrWhiteSpace(codEnd) Then Continue For

            ' The prefix is matched against the columns actually created, ignoring case. An END
            ' whose prefix has no column is skipped.
            Dim pref As String = ResolverPrefColumnaPivot(dt, codEnd)
            If pref = "" Then Continue For

            ' Values are added because one scope/END pair may arrive in several long rows, for
            ' instance several informe rows under one area. Example: X at 3/1/2 and X at 2/2/0
            ' give X_req 5, X_ok 3, X_pte 2. Pending is the sum of the row values, not recomputed
            ' from the totals.
            ambRow(pref & "_req") = Convert.ToInt32(ambRow(pref & "_req"), System.Globalization.CultureInfo.InvariantCulture) +
                Convert.ToInt32(ValorCelda(row, "end_requeridos", 0), System.Globalization.CultureInfo.InvariantCulture)
            ambRow(pref & "_ok") = Convert.ToInt32(ambRow(pref & "_ok"), System.Globalization.CultureInfo.InvariantCulture) +
                Convert.ToInt32(ValorCelda(row, "end_realizados", 0), System.Globalization.CultureInfo.InvariantCulture)
            ambRow(pref & "_pte") = Convert.ToInt32(ambRow(pref & "_pte"), System.Globalization.CultureInfo.InvariantCulture) +
                Convert.ToInt32(ValorCelda(row, "end_pendientes", 0), System.Globalization.CultureInfo.InvariantCulture)
        Next

        Return dt
    End Function

    Private Function CompletarCodEndsDesdeLong(codEnds As IList(Of String), dtLong As DataTable) As List(Of String)
        ' Caller codes come first, then new codes from the long table. Codes are trimmed, blanks
        ' are dropped, and duplicates are removed ignoring case. The final order comes from
        ' OrdenarCodEndsCanonicamente.
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim lista As New List(Of String)

        If codEnds IsNot Nothing Then
            For Each cod As String In codEnds
                Dim c As String = If(cod, "").Trim()
                If c = "" OrElse vistos.Contains(c) Then Continue For
                vistos.Add(c)
                lista.Add(c)
            Next
        End If

        If dtLong IsNot Nothing AndAlso dtLong.Columns.Contains("cod_end") Then
            For Each row As DataRow In dtLong.Rows
                If row.IsNull("cod_end") Then Continue For
                Dim c As String = Convert.ToString(row("cod_end"), System.Globalization.CultureInfo.InvariantCulture).Trim()
                If c = "" OrElse vistos.Contains(c) Then Continue For
                vistos.Add(c)
                lista.Add(c)
            Next
        End If

        Return PorcentajeEndLiberacionConsultas.OrdenarCodEndsCanonicamente(lista)
    End Function

    Private Function EsEnsayoOk(row As DataRow) As Boolean
        ' A missing column or a null value means not done. Booleans are used as they are. The
        ' strings "1", "true" and "S" mean done, and "0" and "false" mean not done. Anything else
        ' is read as a number, where non-zero means done. Example: "2.5" counts as done, "0.0"
        ' does not, and "N" fails the conversion and so counts as not done.
        If row Is Nothing OrElse Not TieneColumna(row, "ensayo_ok") Then Return False
        Dim v As Object = ValorCelda(row, "ensayo_ok", Nothing)
        If v Is Nothing OrElse IsDBNull(v) Then Return False
        If TypeOf v Is Boolean Then Return CBool(v)
        Dim s As String = Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture).Trim()
        If String.Equals(s, "1", StringComparison.Ordinal) OrElse
           String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) OrElse
           String.Equals(s, "S", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(s, "0", StringComparison.Ordinal) OrElse
           String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then Return False
        Try
            Return Convert.ToDecimal(v, System.Globalization.CultureInfo.InvariantCulture) <> 0D
        Catch
            Return False
        End Try
    End Function

    Private Function FilaSinUnion(row As DataRow) As Boolean
        ' A missing column, null, non-numeric or zero/negative id_union marks the row as having no
        ' union. Every counter in the module skips such rows. The column name is matched ignoring
        ' case through NombreColumna.
        If row Is Nothing OrElse Not TieneColumna(row, "id_union") Then Return True
        Dim colUnion As String = NombreColumna(row, "id_union")
        If row.IsNull(colUnion) Then Return True
        Try
            Return Convert.ToInt64(row(colUnion),
                System.Globalization.CultureInfo.InvariantCulture) <= 0
        Catch
            Return True
        End Try
    End Function

    Private Sub AgregarCodEndsDesdeTabla(dt As DataTable, colCodEnd As String, vistos As HashSet(Of String),
                                         lista As List(Of String))
        ' Shared collector for ResolverCodEnds. It skips null, blank and already-seen codes (seen
        ' ignoring case through the caller's set) and appends the rest to the caller's list.
        If dt Is Nothing OrElse Not dt.Columns.Contains(colCodEnd) Then Return
        For Each row As DataRow In dt.Rows
            If row.IsNull(colCodEnd) Then Continue For
            Dim cod As String = Convert.ToString(row(colCodEnd), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If String.IsNullOrWhiteSpace(cod) OrElse vistos.Contains(cod) Then Continue For
            vistos.Add(cod)
            lista.Add(cod)
        Next
    End Sub

    Private Function InformeALongPivot(dtInforme As DataTable, ambito As String,
                                       separarCampoTaller As Boolean) As DataTable
        ' Maps each informe row to one long row without grouping. Summing rows that share a scope
        ' and END is left to PivotAmbitoGenerico.
        Dim dt As New DataTable()
        dt.Columns.Add("id_ambito", GetType(Integer))
        dt.Columns.Add("cod_ambito", GetType(String))
        dt.Columns.Add("id_circuito", GetType(Integer))
        dt.Columns.Add("cod_circuito", GetType(String))
        dt.Columns.Add("id_isometrico", GetType(Integer))
        dt.Columns.Add("cod_isometrico", GetType(String))
        dt.Columns.Add("id_linea", GetType(Integer))
        dt.Columns.Add("cod_linea", GetType(String))
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("total_uniones", GetType(Integer))
        dt.Columns.Add("end_requeridos", GetType(Integer))
        dt.Columns.Add("end_realizados", GetType(Integer))
        dt.Columns.Add("end_pendientes", GetType(Integer))

        ' A missing or empty informe still returns the full long schema.
        If dtInforme Is Nothing OrElse dtInforme.Rows.Count = 0 Then Return dt

        For Each row As DataRow In dtInforme.Rows
            Dim codEnd As String = Convert.ToString(ValorCelda(row, "cod_end", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If String.IsNullOrWhiteSpace(codEnd) Then Continue For

            Dim idUnidad As Integer = Convert.ToInt32(ValorCelda(row, "id_contrato_unidad", 0), System.Globalization.CultureInfo.InvariantCulture)
            Dim codUnidad As String = Convert.ToString(ValorCelda(row, "cod_area", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
            ' A blank unit code becomes "-". That value then also feeds the fallback labels built
            ' below.
            If String.IsNullOrWhiteSpace(codUnidad) Then codUnidad = "-"
            Dim idCircuito As Integer = Convert.ToInt32(ValorCelda(row, "id_circuito", 0), System.Globalization.CultureInfo.InvariantCulture)
            Dim codCircuito As String = Convert.ToString(ValorCelda(row, "cod_circuito", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
            Dim idIso As Integer = Convert.ToInt32(ValorCelda(row, "id_isometrico", 0), System.Globalization.CultureInfo.InvariantCulture)
            Dim codIso As String = Convert.ToString(ValorCelda(row, "cod_isometrico", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
            Dim codLinea As String = Convert.ToString(ValorCelda(row, "cod_linea", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()

            ' Starts from the unit. The Select below replaces id and code when another scope is
            ' chosen.
            Dim idAmbito As Integer = idUnidad
            Dim codAmbito As String = codUnidad

            Select Case NormalizarAmbito(ambito)
                Case AmbitoCircuito
                    idAmbito = idCircuito
                    ' A row with no circuit code, or with "-", is labelled after its unit, for
                    ' example "A1 / ?". Its id stays the circuit id read from the row.
                    codAmbito = If(String.IsNullOrWhiteSpace(codCircuito) OrElse codCircuito = "-",
                        codUnidad & " / ?", codCircuito)
                Case AmbitoIsometrico
                    idAmbito = idIso
                    ' A row without an isometric code is labelled after its circuit, for example
                    ' "C-01 / ?". When the circuit is blank too, the label is just " / ?".
                    codAmbito = If(String.IsNullOrWhiteSpace(codIso) OrElse codIso = "-",
                        codCircuito & " / ?", codIso)
                Case AmbitoLinea
                    ' A row without a line code falls back to the unit code. Its hashed id then
                    ' groups it with other line-less rows of the same unit.
                    codAmbito = If(String.IsNullOrWhiteSpace(codLinea) OrElse codLinea = "-",
                        codUnidad, codLinea)
                    idAmbito = codAmbito.GetHashCode()
                Case Else
                    codAmbito = codUnidad
                    ' Unlike AgregarLongParaPivot, this path splits by campo/taller only at area
                    ' scope, and it also ignores the value "Total" along with blank and "-".
                    If separarCampoTaller AndAlso TieneColumna(row, "campo_taller") Then
                        Dim campoTaller As String = Convert.ToString(ValorCelda(row, "campo_taller", ""), System.Globalization.CultureInfo.InvariantCulture).Trim()
                        If Not String.IsNullOrWhiteSpace(campoTaller) AndAlso
                           Not String.Equals(campoTaller, "-", StringComparison.Ordinal) AndAlso
                           Not String.Equals(campoTaller, "Total", StringComparison.OrdinalIgnoreCase) Then
                            codAmbito = codUnidad & " / " & campoTaller
                        End If
                    End If
            End Select

            Dim r As DataRow = dt.NewRow()
            r("id_ambito") = idAmbito
            r("cod_ambito") = codAmbito
            r("id_circuito") = idCircuito
            r("cod_circuito") = codCircuito
            r("id_isometrico") = idIso
            r("cod_isometrico") = codIso
            ' id_linea receives idAmbito, which at LINEA scope is the code hash computed above.
            r("id_linea") = idAmbito
            r("cod_linea") = codLinea
            r("cod_end") = codEnd
            r("total_uniones") = Convert.ToInt32(ValorCelda(row, "uniones_total", 0), System.Globalization.CultureInfo.InvariantCulture)
            r("end_requeridos") = Convert.ToInt32(ValorCelda(row, "ensayos_requeridos", 0), System.Globalization.CultureInfo.InvariantCulture)
            r("end_realizados") = Convert.ToInt32(ValorCelda(row, "ensayos_realizados", 0), System.Globalization.CultureInfo.InvariantCulture)
            ' -1 stands in for a missing or null ensayos_pendientes. In that case, or when the
            ' stored value is negative, pending is recomputed as max(required - done, 0). Example:
            ' 5 required and 2 done with no stored value give 3. A stored 0 is kept as it is.
            Dim pte As Integer = Convert.ToInt32(ValorCelda(row, "ensayos_pendientes", -1), System.Globalization.CultureInfo.InvariantCulture)
            If pte < 0 Then
                pte = Math.Max(Convert.ToInt32(r("end_requeridos"), System.Globalization.CultureInfo.InvariantCulture) -
                    Convert.ToInt32(r("end_realizados"), System.Globalization.CultureInfo.InvariantCulture), 0)
            End If
            r("end_pendientes") = pte
            dt.Rows.Add(r)
        Next

        Return dt
    End Function

    Private Function InformeBasicoALongPivot(dtInforme As DataTable, separarCampoTaller As Boolean) As DataTable
        ' Area-scope shortcut over InformeALongPivot.
        Return InformeALongPivot(dtInforme, AmbitoArea, separarCampoTaller)
    End Function

    Private Function ResolverPrefColumnaPivot(dt As DataTable, codEnd As String) As String
        ' An exact prefix match is returned as it is. Otherwise a column matching ignoring case
        ' gives its real prefix, found by removing the four characters of "_req". No prefix, or no
        ' matching column, gives "".
        If dt Is Nothing Then Return ""
        Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
        If pref = "" Then Return ""
        If dt.Columns.Contains(pref & "_req") Then Return pref
        For Each col As DataColumn In dt.Columns
            If col.ColumnName.Equals(pref & "_req", StringComparison.OrdinalIgnoreCase) Then
                Return col.ColumnName.Substring(0, col.ColumnName.Length - 4)
            End If
        Next
        Return ""
    End Function

    Public Function ContarUnionesDistintasDetalle(dtDetalle As DataTable) As Integer
        ' Counts distinct positive id_union values as Int64. Rows that FilaSinUnion rejects never
        ' reach the set.
        If dtDetalle Is Nothing Then Return 0
        Dim vistos As New HashSet(Of Long)()
        For Each row As DataRow In dtDetalle.Rows
            If FilaSinUnion(row) Then Continue For
            vistos.Add(Convert.ToInt64(ValorCelda(row, "id_union", Nothing),
                System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return vistos.Count
    End Function

    Private Function TieneColumna(row As DataRow, nombre As String) As Boolean
        ' A row that is detached from any table has no columns, so it reports none.
        Return row IsNot Nothing AndAlso row.Table IsNot Nothing AndAlso NombreColumna(row, nombre) <> ""
    End Function

    Private Function NombreColumna(row As DataRow, nombre As String) As String
        ' An exact name is tried first, then a case-insensitive search. The column's real name is
        ' returned, or "" when there is no such column.
        If row Is Nothing OrElse row.Table Is Nothing Then Return ""
        If row.Table.Columns.Contains(nombre) Then Return nombre
        For Each col As DataColumn In row.Table.Columns
            If String.Equals(col.ColumnName, nombre, StringComparison.OrdinalIgnoreCase) Then
                Return col.ColumnName
            End If
        Next
        Return ""
    End Function

    Private Function ValorCelda(row As DataRow, nombre As String, Optional defecto As Object = Nothing) As Object
        Dim col As String = NombreColumna(row, nombre)
        ' The default comes back both when the column is missing and when the cell is DBNull.
        ' Callers pass 0 or "" so that missing data becomes zero or empty after conversion, and
        ' Convert.ToInt32 turns a Nothing default into 0.
        If col = "" Then Return defecto
        If row.IsNull(col) Then Return defecto
        Return row(col)
    End Function

    Private Function NormalizarAmbito(ambito As String) As String
        ' Nothing is treated as AREA before trimming and upper-casing. Any value other than the
        ' three named scopes also gives AREA.
        Dim a As String = If(ambito, AmbitoArea).Trim().ToUpperInvariant()
        If a = AmbitoCircuito OrElse a = AmbitoIsometrico OrElse a = AmbitoLinea Then Return a
        Return AmbitoArea
    End Function

    Private Sub RenombrarCol(dt As DataTable, desde As String, hasta As String)
        ' Skips the rename when the target name already exists, since two columns with the same
        ' name would make the rename throw.
        If dt Is Nothing OrElse Not dt.Columns.Contains(desde) OrElse dt.Columns.Contains(hasta) Then Return
        dt.Columns(desde).ColumnName = hasta
    End Sub

    ''' <summary>
    ''' Value-type accumulator, so every update must be written back into its dictionary. The scope
    ''' and id fields are filled only by AgregarLongParaPivot; the per-END summaries use only
    ''' CodEnd, Req and Ok.
    ''' </summary>
    Private Structure PivotAgg
        Public IdAmbito As Integer
        Public CodAmbito As String
        Public IdEnd As Integer
        Public CodEnd As String
        Public Req As Integer
        Public Ok As Integer
    End Structure

End Module
