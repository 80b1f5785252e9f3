' Loads, filters, summarizes and writes operational notes for one asunto, where each note is
' scoped to a union/END pair, a remesa, an informe, an isometric code or a circuit code.
' CargarNotasAsunto builds a SQL query from the arguments and maps each returned row through
' LeerFila and the tolerant *Db readers into NotaOperativaItem objects. A ContextoNotasMarcaje
' describes what is currently selected; NotaCoincideContexto and FiltrarPorContexto pick the
' matching open notes, and FormatearResumenNotasContexto turns them into a sentence. Writes go
' through ValidarNuevaNota, GuardarNuevaAsync, ActualizarAbiertaAsync, ConcluirNota and
' ReabrirNota, which return an error message or "" on success. Scope strings are compared only
' after NormalizarAmbito.
Imports System.Globalization

Public Module PorcentajeEndNotaOperativaConsultas
    Public Const TablaNotaOperativa As String = "DodoM_end_nota_operativa"
    ''' <summary>
    ''' Upper bound on the trimmed note text, enforced both by ValidarNuevaNota and by
    ''' ActualizarAbiertaAsync.
    ''' </summary>
    Public Const MaxTextoNota As Integer = 200

    ''' <summary>
    ''' Scope values as stored in ambito_tipo; every comparison first passes the stored value
    ''' through NormalizarAmbito, so " union " also matches AmbitoUnion.
    ''' </summary>
    Public Const AmbitoUnion As String = "UNION"
    Public Const AmbitoRemesa As String = "REMESA"
    Public Const AmbitoInforme As String = "INFORME"
    Public Const AmbitoIsometrico As String = "ISOMETRICO"
    Public Const AmbitoCircuito As String = "CIRCUITO"

    ''' <summary>
    ''' One note row plus the cod_union and cod_end joined in by CargarNotasAsunto; which id or code
    ''' fields are filled depends on AmbitoTipo.
    ''' </summary>
    Public NotInheritable Class NotaOperativaItem
        Public Property Id As Integer
        Public Property IdAsunto As Integer
        Public Property AmbitoTipo As String = ""
        Public Property IdUnion As Integer?
        Public Property CodUnion As String = ""
        Public Property IdEnd As Integer?
        Public Property CodEnd As String = ""
        Public Property IdEndRemesa As Integer?
        Public Property IdEndInforme As Integer?
        Public Property CodIsometrico As String = ""
        Public Property CodCircuito As String = ""
        Public Property Texto As String = ""
        ''' <summary>
        ''' The default of 2 is the value EtiquetaPrioridad labels "Media"; rows read from the
        ''' database are clamped to 1..3.
        ''' </summary>
        Public Property Prioridad As Integer = 2
        Public Property FechaLimite As Date?
        Public Property FCrear As Date?
        Public Property ECrear As String = ""
        Public Property FConcluir As Date?
        Public Property EConcluir As String = ""
        ''' <summary>
        ''' A note counts as open exactly while it has no conclusion timestamp; ConcluirNota sets it
        ''' and ReabrirNota clears it.
        ''' </summary>
        Public ReadOnly Property Abierta As Boolean
            Get
                Return Not FConcluir.HasValue
            End Get
        End Property
        ''' <summary>
        ''' Compares dates only and uses a strict less-than, so a note whose deadline is today is
        ''' not yet overdue, while one due yesterday is; concluded notes are never overdue.
        ''' </summary>
        Public ReadOnly Property Vencida As Boolean
            Get
                If Not Abierta Then Return False
                Return FechaLimite.HasValue AndAlso FechaLimite.Value.Date < Date.Today
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Zero ids and blank codes mean "not selected"; NotaCoincideContexto and
    ''' EtiquetaContextoMarcaje test informe, remesa, isometric and circuit in their own orders.
    ''' </summary>
    Public NotInheritable Class ContextoNotasMarcaje
        Public Property IdRemesa As Integer
        Public Property IdInforme As Integer
        Public Property CodIsometrico As String = ""
        Public Property CodCircuito As String = ""
        ''' <summary>
        ''' Can be Nothing; every reader checks for that before calling Contains or Count.
        ''' </summary>
        Public Property IdsUnion As HashSet(Of Integer)
    End Class

    ''' <summary>
    ''' Any value other than 1 or 3, including 0 or 5, is labelled "Media".
    ''' </summary>
    Public Function EtiquetaPrioridad(prioridad As Integer) As String
        Select Case prioridad
            Case 1
                Return "Alta"
            Case 3
                Return "Baja"
            Case Else
                Return "Media"
        End Select
    End Function

    ''' <summary>
    ''' Unknown scopes fall back to the raw AmbitoTipo text, so nothing is lost in the display.
    ''' </summary>
    Public Function EtiquetaAmbito(item As NotaOperativaItem) As String
        If item Is Nothing Then Return ""
        Select Case NormalizarAmbito(item.AmbitoTipo)
            Case AmbitoUnion : Return "Unión"
            Case AmbitoRemesa : Return "Remesa"
            Case AmbitoInforme : Return "Informe"
            Case AmbitoIsometrico : Return "Isom."
            Case AmbitoCircuito : Return "Circuito"
            Case Else : Return item.AmbitoTipo
        End Select
    End Function

    Public Function ColorFondoNota(ambitoTipo As String) As Color
        Select Case NormalizarAmbito(ambitoTipo)
            Case AmbitoRemesa : Return PorcentajeEndGridEstilo.ColorUiFondoRemesa
            Case AmbitoInforme : Return PorcentajeEndGridEstilo.ColorUiFondoInforme
            Case AmbitoUnion : Return PorcentajeEndGridEstilo.ColorUiFondoNotaUnion
            Case AmbitoIsometrico : Return PorcentajeEndGridEstilo.ColorUiFondoNotaIsometrico
            Case AmbitoCircuito : Return PorcentajeEndGridEstilo.ColorUiFondoNotaCircuito
            ' Light grey fallback for scopes that have no colour of their own.
            Case Else : Return Color.FromArgb(245, 245, 245)
        End Select
    End Function

    Public Function NormalizarAmbito(ambito As String) As String
        ' Nothing becomes "", so callers can compare the result without null checks.
        Return If(ambito, "").Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Joins both ids with a pipe in invariant culture; for example, union 15 and END 7 give
    ''' "15|7". Both index builders and their callers must use this same format.
    ''' </summary>
    Public Function ClaveNotaUnionEnd(idUnion As Integer, idEnd As Integer) As String
        Return idUnion.ToString(CultureInfo.InvariantCulture) & "|" & idEnd.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Set of "union|END" keys that have at least one open UNION note; closed notes, other scopes
    ''' and rows with a missing or non-positive id are left out.
    ''' </summary>
    Public Function ConstruirIndiceNotasUnionEndAbiertas(notas As IEnumerable(Of NotaOperativaItem)) As HashSet(Of String)
        Dim idx As New HashSet(Of String)(StringComparer.Ordinal)
        ' A Nothing input is treated as an empty sequence, which yields an empty set.
        For Each n In If(notas, Enumerable.Empty(Of NotaOperativaItem)())
            If Not n.Abierta Then Continue For
            If NormalizarAmbito(n.AmbitoTipo) <> AmbitoUnion Then Continue For
            If Not n.IdUnion.HasValue OrElse Not n.IdEnd.HasValue OrElse n.IdUnion.Value <= 0 OrElse n.IdEnd.Value <= 0 Then Continue For
            idx.Add(ClaveNotaUnionEnd(n.IdUnion.Value, n.IdEnd.Value))
        Next
        Return idx
    End Function

    ''' <summary>
    ''' Same filtering as ConstruirIndiceNotasUnionEndAbiertas, but maps each key to the text of the
    ''' first qualifying note that has non-blank text. When fed CargarNotasAsunto's ordering, the
    ''' highest-priority note with the earliest deadline wins.
    ''' </summary>
    Public Function ConstruirTextosNotasUnionEndAbiertas(notas As IEnumerable(Of NotaOperativaItem)) As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)(StringComparer.Ordinal)
        For Each n In If(notas, Enumerable.Empty(Of NotaOperativaItem)())
            If Not n.Abierta Then Continue For
            If NormalizarAmbito(n.AmbitoTipo) <> AmbitoUnion Then Continue For
            If Not n.IdUnion.HasValue OrElse Not n.IdEnd.HasValue OrElse n.IdUnion.Value <= 0 OrElse n.IdEnd.Value <= 0 Then Continue For
            Dim key = ClaveNotaUnionEnd(n.IdUnion.Value, n.IdEnd.Value)
            ' A key is only stored when the text is non-blank, so a first note with empty text
            ' does not block a later note's text for the same key.
            If dict.ContainsKey(key) Then Continue For
            Dim txt = If(n.Texto, "").Trim()
            If txt <> "" Then dict(key) = txt
        Next
        Return dict
    End Function

    ''' <summary>
    ''' soloAbiertas True returns only open notes and ignores diasConcluidas. With False and
    ''' diasConcluidas 30, it returns only notes concluded in the last 30 days and no open ones.
    ''' With False and 0, it returns all non-deleted notes.
    ''' </summary>
    Public Function CargarNotasAsunto(funciones As Funciones, idAsunto As Integer, Optional soloAbiertas As Boolean = True, Optional diasConcluidas As Integer = 0) As List(Of NotaOperativaItem)
        Dim res As New List(Of NotaOperativaItem)
        ' A missing Funciones instance or a non-positive asunto gives an empty list without
        ' querying.
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return res

        Dim asu = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim q As String = "SELECT n.*, u.cod_union, e.cod_end " &
            "FROM DodoM_end_nota_operativa n " &
            "LEFT JOIN gstpr_wm_uniones u ON u.id_union = n.id_union AND u.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_end e ON e.id_end = n.id_end " &
            "WHERE n.id_asunto = " & asu & " AND n.f_eliminar IS NULL "

        If soloAbiertas Then
            q &= "AND f_concluir IS NULL "
        ElseIf diasConcluidas > 0 Then
            q &= "AND f_concluir IS NOT NULL AND f_concluir >= DATE_SUB(NOW(), INTERVAL " & diasConcluidas.ToString(CultureInfo.InvariantCulture) & " DAY) "
        End If

        ' Within each priority, notes with no deadline sort after dated ones because NULL is
        ' replaced by a far-future date; ties go to the newest note first.
        q &= "ORDER BY prioridad ASC, IFNULL(fecha_limite, '9999-12-31') ASC, f_crear DESC"

        Dim dt = funciones.Consulta_datatable(q)
        ' No table means an empty list, the same result as no rows.
        If dt Is Nothing Then Return res

        For Each row As DataRow In dt.Rows
            res.Add(LeerFila(row))
        Next
        Return res
    End Function

    ''' <summary>
    ''' Absent or NULL columns become 0, "" or Nothing through the *Db helpers, and non-positive ids
    ''' become Nothing, so a row missing a joined column still maps.
    ''' </summary>
    Private Function LeerFila(row As DataRow) As NotaOperativaItem
        Return New NotaOperativaItem With {
            .Id = EnteroDb(row, "id_end_nota_operativa"),
            .IdAsunto = EnteroDb(row, "id_asunto"),
            .AmbitoTipo = TextoDb(row, "ambito_tipo"),
            .Texto = TextoDb(row, "texto"),
            .Prioridad = Math.Max(1, Math.Min(3, EnteroDb(row, "prioridad"))),
            .ECrear = TextoDb(row, "e_crear"),
            .EConcluir = TextoDb(row, "e_concluir"),
            .IdUnion = EnteroNuloDb(row, "id_union"),
            .CodUnion = TextoDb(row, "cod_union"),
            .IdEnd = EnteroNuloDb(row, "id_end"),
            .CodEnd = TextoDb(row, "cod_end"),
            .IdEndRemesa = EnteroNuloDb(row, "id_end_remesa"),
            .IdEndInforme = EnteroNuloDb(row, "id_end_informe"),
            .CodIsometrico = TextoDb(row, "cod_isometrico"),
            .CodCircuito = TextoDb(row, "cod_circuito"),
            .FechaLimite = FechaNulaDb(row, "fecha_limite"),
            .FCrear = FechaHoraNulaDb(row, "f_crear"),
            .FConcluir = FechaHoraNulaDb(row, "f_concluir")
        }
    End Function

    ''' <summary>
    ''' Builds the column/value map for a new row; amb must already be normalized, because the
    ''' Select Case compares it exactly against the scope constants.
    ''' </summary>
    Private Function ConstruirHashtableNuevaNota(authId As String, idAsunto As Integer, amb As String, texto As String, pri As Integer,
                                                   fechaLimite As Date?, idUnion As Integer, idEnd As Integer, idRemesa As Integer,
                                                   idInforme As Integer, codIso As String, codCircuito As String) As Hashtable
        Dim h As New Hashtable From {
            {"e_crear", If(authId, "").Trim()},
            {"f_crear", Now},
            {"id_asunto", idAsunto},
            {"ambito_tipo", amb},
            {"texto", texto.Trim()},
            {"prioridad", pri}
        }
        ' An unrecognized scope adds no scope columns at all; ValidarNuevaNota rejects such scopes
        ' before this point.
        Select Case amb
            Case AmbitoUnion
                h("id_union") = idUnion
                h("id_end") = idEnd
                ' UNION notes also keep the isometric and circuit codes when they are supplied,
                ' which lets NotaCoincideContexto match them by code and not only by union id.
                Dim codIsoU = NormalizarCodigo(codIso)
                Dim codCirU = NormalizarCodigo(codCircuito)
                If codIsoU <> "" Then h("cod_isometrico") = codIsoU
                If codCirU <> "" Then h("cod_circuito") = codCirU
            Case AmbitoRemesa
                h("id_end_remesa") = idRemesa
            Case AmbitoInforme
                h("id_end_informe") = idInforme
            Case AmbitoIsometrico
                h("cod_isometrico") = NormalizarCodigo(codIso)
            Case AmbitoCircuito
                h("cod_circuito") = NormalizarCodigo(codCircuito)
        End Select
        ' The time part is dropped, so a deadline is stored as a plain date.
        If fechaLimite.HasValue Then
            h("fecha_limite") = fechaLimite.Value.Date
        Else
            h("fecha_limite") = "Null"
        End If
        Return h
    End Function

    ''' <summary>
    ''' Only open notes can match; a Nothing context matches every open note.
    ''' </summary>
    Public Function NotaCoincideContexto(item As NotaOperativaItem, ctx As ContextoNotasMarcaje) As Boolean
        If item Is Nothing OrElse Not item.Abierta Then Return False
        If ctx Is Nothing Then Return True

        Select Case NormalizarAmbito(item.AmbitoTipo)
            Case AmbitoRemesa
                Return ctx.IdRemesa > 0 AndAlso item.IdEndRemesa.HasValue AndAlso item.IdEndRemesa.Value = ctx.IdRemesa
            Case AmbitoInforme
                Return ctx.IdInforme > 0 AndAlso item.IdEndInforme.HasValue AndAlso item.IdEndInforme.Value = ctx.IdInforme
            Case AmbitoUnion
                ' A UNION note with no union id can never match.
                If Not item.IdUnion.HasValue Then Return False
                Dim codIsoU = NormalizarCodigo(ctx.CodIsometrico)
                Dim codCirU = NormalizarCodigo(ctx.CodCircuito)
                ' An isometric code in the context takes precedence over a circuit code. The note
                ' matches either by its own stored code, compared trimmed and case-insensitively
                ' (so "a1" matches "A1"), or by its union id being in IdsUnion.
                If codIsoU <> "" Then
                    Dim notaIsoU = NormalizarCodigo(item.CodIsometrico)
                    If notaIsoU <> "" AndAlso String.Equals(notaIsoU, codIsoU, StringComparison.OrdinalIgnoreCase) Then Return True
                    Return ctx.IdsUnion IsNot Nothing AndAlso ctx.IdsUnion.Contains(item.IdUnion.Value)
                ElseIf codCirU <> "" Then
                    Dim notaCirU = NormalizarCodigo(item.CodCircuito)
                    If notaCirU <> "" AndAlso String.Equals(notaCirU, codCirU, StringComparison.OrdinalIgnoreCase) Then Return True
                    Return ctx.IdsUnion IsNot Nothing AndAlso ctx.IdsUnion.Contains(item.IdUnion.Value)
                Else
                    ' With no code in the context, the only route is an explicit non-empty union
                    ' selection.
                    Return ctx.IdsUnion IsNot Nothing AndAlso ctx.IdsUnion.Count > 0 AndAlso ctx.IdsUnion.Contains(item.IdUnion.Value)
                End If
            Case AmbitoIsometrico
                Dim codIsoI = NormalizarCodigo(item.CodIsometrico)
                Dim codCtxI = NormalizarCodigo(ctx.CodIsometrico)
                ' Both codes must be non-blank, so a blank context never matches an ISOMETRICO
                ' note.
                Return codIsoI <> "" AndAlso codCtxI <> "" AndAlso String.Equals(codIsoI, codCtxI, StringComparison.OrdinalIgnoreCase)
            Case AmbitoCircuito
                Dim codCirC = NormalizarCodigo(item.CodCircuito)
                Dim codCtxC = NormalizarCodigo(ctx.CodCircuito)
                Return codCirC <> "" AndAlso codCtxC <> "" AndAlso String.Equals(codCirC, codCtxC, StringComparison.OrdinalIgnoreCase)
            Case Else
                Return False
        End Select
    End Function

    Public Function FiltrarPorContexto(notas As IEnumerable(Of NotaOperativaItem), ctx As ContextoNotasMarcaje) As List(Of NotaOperativaItem)
        ' Keeps input order; the Abierta test here repeats the one inside NotaCoincideContexto.
        Return (If(notas, Enumerable.Empty(Of NotaOperativaItem)())).Where(Function(n) n.Abierta AndAlso NotaCoincideContexto(n, ctx)).ToList()
    End Function

    ''' <summary>
    ''' Returns "" when there are no notes, no context, or no label for the context. Example: with
    ''' an informe selected, three notes and two of them UNION notes on the same union, the result
    ''' reads "El informe seleccionado cuenta con 1 unión(es) con notas, 3 nota(s) en total".
    ''' </summary>
    Public Function FormatearResumenNotasContexto(visibles As IEnumerable(Of NotaOperativaItem), ctx As ContextoNotasMarcaje) As String
        Dim lista = If(visibles, Enumerable.Empty(Of NotaOperativaItem)()).ToList()
        If lista.Count = 0 OrElse ctx Is Nothing Then Return ""

        Dim disponible As String = EtiquetaContextoMarcaje(ctx)
        If disponible = "" Then Return ""

        Dim totalNotas As Integer = lista.Count
        ' Counts distinct union ids, so several notes on one union count once.
        Dim unionesConNota As Integer = lista.
            Where(Function(n) NormalizarAmbito(n.AmbitoTipo) = AmbitoUnion AndAlso n.IdUnion.HasValue).
            Select(Function(n) n.IdUnion.Value).Distinct().Count()

        If unionesConNota > 0 Then
            Return disponible & " cuenta con " & unionesConNota.ToString(CultureInfo.InvariantCulture) & " unión(es) con notas, " & totalNotas.ToString(CultureInfo.InvariantCulture) & " nota(s) en total"
        End If
        Return disponible & " tiene " & totalNotas.ToString(CultureInfo.InvariantCulture) & " nota(s) abierta(s)"
    End Function

    ''' <summary>
    ''' Label priority is informe, then remesa, isometric, circuit and finally the number of
    ''' selected unions; only the first that applies is used.
    ''' </summary>
    Private Function EtiquetaContextoMarcaje(ctx As ContextoNotasMarcaje) As String
        If ctx.IdInforme > 0 Then Return "El informe seleccionado"
        If ctx.IdRemesa > 0 Then Return "La remesa seleccionada"

        Dim codIso = NormalizarCodigo(ctx.CodIsometrico)
        If codIso <> "" Then Return "El isométrico " & codIso

        Dim codCir = NormalizarCodigo(ctx.CodCircuito)
        If codCir <> "" Then Return "El circuito " & codCir

        If ctx.IdsUnion IsNot Nothing AndAlso ctx.IdsUnion.Count = 1 Then Return "La unión seleccionada"
        If ctx.IdsUnion IsNot Nothing AndAlso ctx.IdsUnion.Count > 1 Then Return "Las uniones seleccionadas"
        Return ""
    End Function

    ''' <summary>
    ''' Returns the ids of non-deleted, non-annulled unions of the asunto whose isometric, or else
    ''' circuit, code equals the given one; with neither code it returns an empty set without
    ''' querying.
    ''' </summary>
    Public Function CargarIdsUnionAmbitoMarcaje(funciones As Funciones, idAsunto As Integer, codIsometrico As String, codCircuito As String) As HashSet(Of Integer)
        Dim ids As New HashSet(Of Integer)
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return ids

        Dim codIso = NormalizarCodigo(codIsometrico)
        Dim codCir = NormalizarCodigo(codCircuito)

        Dim q As String = ""
        Dim asu = idAsunto.ToString(CultureInfo.InvariantCulture)

        If codIso <> "" Then
            ' Backslashes are doubled first and quotes second, so the backslash added before a
            ' quote is not doubled again.
            Dim isoEsc = codIso.Replace("\", "\\").Replace("'", "''")
            q = "SELECT DISTINCT u.id_union FROM gstpr_wm_uniones u " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & asu & " " &
                "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
                "AND CONVERT(i.cod_isometrico USING latin1) = CONVERT('" & isoEsc & "' USING latin1)"
        ElseIf codCir <> "" Then
            Dim circEsc = codCir.Replace("\", "\\").Replace("'", "''")
            q = "SELECT DISTINCT u.id_union FROM gstpr_wm_uniones u " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = " & asu & " " &
                "LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL " &
                "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
                "AND CONVERT(IFNULL(ct.cod_circuito, '') USING latin1) = CONVERT('" & circEsc & "' USING latin1)"
        Else
            Return ids
        End If

        Dim dtEnv = funciones.Consulta_datatable(q)
        If dtEnv Is Nothing Then Return ids
        For Each renv As DataRow In dtEnv.Rows
            Dim idU = EnteroDb(renv, "id_union")
            ' Non-positive or unreadable ids are skipped.
            If idU > 0 Then ids.Add(idU)
        Next
        Return ids
    End Function

    ''' <summary>
    ''' Looks up the isometric and circuit codes of one union, trimmed; returns two empty strings
    ''' when the union id is not positive, when there is no result, or when no row matches.
    ''' </summary>
    Public Function ResolverCodigosAmbitoUnion(funciones As Funciones, idAsunto As Integer, idUnion As Integer) As (CodIsometrico As String, CodCircuito As String)
        If funciones Is Nothing OrElse idUnion <= 0 Then Return ("", "")

        Dim asu = Math.Max(0, idAsunto).ToString(CultureInfo.InvariantCulture)
        Dim idU = idUnion.ToString(CultureInfo.InvariantCulture)

        Dim q As String = "SELECT CONVERT(i.cod_isometrico USING latin1) AS cod_isometrico, " &
                          "CONVERT(IFNULL(ct.cod_circuito, '') USING latin1) AS cod_circuito " &
                          "FROM gstpr_wm_uniones u " &
                          "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                          "LEFT JOIN gstpr_wm_circuitos ct ON ct.id_circuito = u.id_circuito AND ct.f_eliminar IS NULL " &
                          "WHERE u.id_union = " & idU & " AND u.f_eliminar IS NULL"
        ' A non-positive asunto drops the asunto filter, so the union is then looked up across all
        ' asuntos.
        If idAsunto > 0 Then
            q &= " AND i.id_asunto = " & asu
        End If
        q &= " LIMIT 1"

        Dim dt = funciones.Consulta_datatable(q)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ("", "")

        Return (
            NormalizarCodigo(TextoDb(dt.Rows(0), "cod_isometrico")),
            NormalizarCodigo(TextoDb(dt.Rows(0), "cod_circuito"))
        )
    End Function

    ''' <summary>
    ''' Returns the first problem as a user message, or "" when valid. Text rules are checked before
    ''' the scope-specific ids, and a UNION note needs both a union id and an END id.
    ''' </summary>
    Public Function ValidarNuevaNota(ambito As String, texto As String, idUnion As Integer, idEnd As Integer, idRemesa As Integer,
                                       idInforme As Integer, codIso As String, codCircuito As String) As String
        Dim txt = If(texto, "").Trim()
        If txt = "" Then Return "Indique el texto de la nota."
        If txt.Length > MaxTextoNota Then
            Return "El texto no puede superar " & MaxTextoNota.ToString(CultureInfo.InvariantCulture) & " caracteres."
        End If

        Select Case NormalizarAmbito(ambito)
            Case AmbitoUnion
                If idUnion <= 0 OrElse idEnd <= 0 Then Return "Seleccione al menos una unión en el detalle."
            Case AmbitoRemesa
                If idRemesa <= 0 Then Return "Seleccione una remesa en el combo."
            Case AmbitoInforme
                If idInforme <= 0 Then Return "Seleccione un informe en el combo."
            Case AmbitoIsometrico
                If NormalizarCodigo(codIso) = "" Then Return "Indique o filtre un isométrico."
            Case AmbitoCircuito
                If NormalizarCodigo(codCircuito) = "" Then Return "Indique o filtre un circuito."
            Case Else
                Return "Ámbito de nota no válido."
        End Select
        ' Reaching here means the scope is known and its required id or code is present.
        Return ""
    End Function

    ''' <summary>
    ''' True only when an open, non-deleted UNION note already exists for the same asunto, union and
    ''' END with the same trimmed text; invalid ids or blank text give False without querying.
    ''' </summary>
    Public Function ExisteNotaAbiertaUnion(funciones As Funciones, idAsunto As Integer, idUnion As Integer, idEnd As Integer, texto As String) As Boolean
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return False
        Dim txt = If(texto, "").Trim()
        If txt = "" Then Return False
        ' Doubles backslashes and single quotes before the text is placed inside the quoted
        ' literal.
        Dim txtSql = txt.Replace("\", "\\").Replace("'", "''")
        Dim q As String = "SELECT 1 FROM DodoM_end_nota_operativa WHERE id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture) &
                          " AND f_eliminar IS NULL AND f_concluir IS NULL AND ambito_tipo = 'UNION' AND id_union = " & idUnion.ToString(CultureInfo.InvariantCulture) &
                          " AND id_end = " & idEnd.ToString(CultureInfo.InvariantCulture) &
                          " AND TRIM(texto) = '" & txtSql & "' LIMIT 1"
        Dim dt = funciones.Consulta_datatable(q)
        Return dt IsNot Nothing AndAlso dt.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Only an open, non-deleted note is updated, so concluding an already concluded or unknown
    ''' note changes nothing yet still returns "". Exceptions are returned as their message.
    ''' </summary>
    Public Function ConcluirNota(funciones As Funciones, authId As String, idNota As Integer) As String
        If funciones Is Nothing OrElse idNota <= 0 Then Return "Nota no válida."
        Try
            Dim id = idNota.ToString(CultureInfo.InvariantCulture)
            Dim aid = If(authId, "").Trim().Replace("\", "\\").Replace("'", "''")
            ' Both the conclusion timestamp and the concluding user are set in one statement,
            ' keeping the pair consistent.
            funciones.ejecutar_update("UPDATE DodoM_end_nota_operativa SET f_concluir = NOW(), e_concluir = '" & aid & "' " &
                                      "WHERE id_end_nota_operativa = " & id & " AND f_eliminar IS NULL AND f_concluir IS NULL")
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Clears the conclusion timestamp and user for any non-deleted note, whether or not it was
    ''' concluded; errors come back as the exception message.
    ''' </summary>
    Public Function ReabrirNota(funciones As Funciones, idNota As Integer) As String
        If funciones Is Nothing OrElse idNota <= 0 Then Return "Nota no válida."
        Try
            funciones.ejecutar_update("UPDATE DodoM_end_nota_operativa SET f_concluir = NULL, e_concluir = NULL WHERE id_end_nota_operativa = " & idNota.ToString(CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL")
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Builds a short label as "scope: text", with " !" added after the scope for an overdue note.
    ''' Texts longer than 42 characters are cut to 39 characters plus an ellipsis, so a 50-character
    ''' text becomes 40 characters, while a 42-character text is kept whole.
    ''' </summary>
    Public Function ResumenChipNota(item As NotaOperativaItem) As String
        If item Is Nothing Then Return ""
        Dim txt = item.Texto
        If txt.Length > 42 Then txt = txt.Substring(0, 39) & "…"
        Dim pre = EtiquetaAmbito(item)
        If item.Vencida Then pre &= " !"
        Return pre & ": " & txt
    End Function

    ''' <summary>
    ''' Trims only; case is preserved, and the comparisons that need case-insensitivity request it
    ''' themselves.
    ''' </summary>
    Private Function NormalizarCodigo(cod As String) As String
        Return If(cod, "").Trim()
    End Function

    ''' <summary>
    ''' A missing row, missing column or NULL gives ""; other values are converted with invariant
    ''' culture and trimmed.
    ''' </summary>
    Private Function TextoDb(row As DataRow, col As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim
    End Function

    Private Function EnteroDb(row As DataRow, col As String) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return 0
        Dim v As Integer
        ' A failed parse leaves v at 0, so a value such as "3.5" or non-numeric text reads as 0,
        ' exactly like NULL.
        Integer.TryParse(Convert.ToString(row(col), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, v)
        Return v
    End Function

    ''' <summary>
    ''' Zero and negative values are treated as "no id" and returned as Nothing.
    ''' </summary>
    Private Function EnteroNuloDb(row As DataRow, col As String) As Integer?
        Dim v = EnteroDb(row, col)
        If v <= 0 Then Return Nothing
        Return v
    End Function

    ''' <summary>
    ''' Parses with invariant culture and keeps only the date part; unparsable text gives Nothing.
    ''' </summary>
    Private Function FechaNulaDb(row As DataRow, col As String) As Date?
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return Nothing
        Dim d As Date
        If Date.TryParse(Convert.ToString(row(col), CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Return d.Date
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same as FechaNulaDb but keeps the time of day, which the creation and conclusion timestamps
    ''' need.
    ''' </summary>
    Private Function FechaHoraNulaDb(row As DataRow, col As String) As Date?
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return Nothing
        Dim d As Date
        If Date.TryParse(Convert.ToString(row(col), CultureInfo.InvariantCulture), CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
            Return d
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the new note id with "" on success, or 0 with a message. A duplicate open UNION note
    ''' returns 0 with an empty message, so callers must not treat id 0 alone as a failure.
    ''' </summary>
    Public Async Function GuardarNuevaAsync(funciones As Funciones, authId As String, idAsunto As Integer, ambito As String, texto As String,
                                              prioridad As Integer, fechaLimite As Date?, idUnion As Integer, idEnd As Integer,
                                              idRemesa As Integer, idInforme As Integer, codIso As String, codCircuito As String) As Task(Of (IdNota As Integer, [Error] As String))
        ' Content validation runs before the asunto check, so a blank text is reported even when
        ' the asunto is also invalid.
        Dim err = ValidarNuevaNota(ambito, texto, idUnion, idEnd, idRemesa, idInforme, codIso, codCircuito)
        If err <> "" Then Return (0, err)
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return (0, "Asunto no válido.")

        Dim pri = Math.Max(1, Math.Min(3, prioridad))
        Dim amb = NormalizarAmbito(ambito)
        ' Passes the raw text; ExisteNotaAbiertaUnion trims it itself, matching the trimmed value
        ' ConstruirHashtableNuevaNota stores.
        If amb = AmbitoUnion AndAlso ExisteNotaAbiertaUnion(funciones, idAsunto, idUnion, idEnd, texto) Then
            Return (0, "")
        End If

        Dim dataSend As List(Of Hashtable) = New List(Of Hashtable)
        dataSend.Add(ConstruirHashtableNuevaNota(authId, idAsunto, amb, texto, pri, fechaLimite, idUnion, idEnd, idRemesa, idInforme, codIso, codCircuito))

        Try
            Dim dts As New DataTable
            ' The DataTable is passed in so the call can fill it with the generated key column,
            ' which is read back just below.
            Await funciones.returning_update_multiple(dataSend, TablaNotaOperativa, "id_end_nota_operativa", dts, "nota_operativa_pe")
            Dim idNota As Integer = 0
            If dts IsNot Nothing AndAlso dts.Rows.Count > 0 AndAlso dts.Columns.Contains("id_end_nota_operativa") Then
                idNota = EnteroDb(dts.Rows(0), "id_end_nota_operativa")
            End If
            ' When no id comes back, falls back to the highest note id of the asunto.
            If idNota <= 0 Then
                Dim dt = funciones.Consulta_datatable("SELECT MAX(id_end_nota_operativa) AS id FROM DodoM_end_nota_operativa WHERE id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture))
                idNota = EnteroDb(dt.Rows(0), "id")
            End If
            Return (idNota, "")
        Catch ex As Exception
            Return (0, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Rewrites text, priority and deadline of the given note using the same text limits as
    ''' ValidarNuevaNota; scope, creation and conclusion fields are not touched.
    ''' </summary>
    Public Async Function ActualizarAbiertaAsync(funciones As Funciones, idNota As Integer, texto As String, prioridad As Integer, fechaLimite As Date?) As Task(Of String)
        If funciones Is Nothing OrElse idNota <= 0 Then Return "Nota no válida."
        Dim txt = If(texto, "").Trim()
        If txt = "" Then Return "Indique el texto de la nota."
        If txt.Length > MaxTextoNota Then
            Return "El texto no puede superar " & MaxTextoNota.ToString(CultureInfo.InvariantCulture) & " caracteres."
        End If
        ' Same 1..3 clamp as on insert; for example, a priority of 9 is saved as 3.
        Dim pri = Math.Max(1, Math.Min(3, prioridad))

        Dim dataSend As List(Of Hashtable) = New List(Of Hashtable)
        ' The row map includes id_end_nota_operativa, the same column passed as the key name to
        ' returning_update_multiple.
        Dim valores As New Hashtable From {
            {"id_end_nota_operativa", idNota},
            {"texto", txt},
            {"prioridad", pri},
            {"fecha_limite", If(fechaLimite.HasValue, fechaLimite.Value.Date, CType("Null", Object))}
        }
        dataSend.Add(valores)
        Try
            Dim dts As New DataTable
            Await funciones.returning_update_multiple(dataSend, TablaNotaOperativa, "id_end_nota_operativa", dts, "nota_operativa_pe")
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Notas vigentes (abiertas) del asunto, las que el marcaje muestra.</summary>
    Public Function CargarActuales(funciones As Funciones, idAsunto As Integer) As List(Of NotaOperativaItem)
        ' Passing True means only open notes are returned, so diasConcluidas has no effect.
        Return CargarNotasAsunto(funciones, idAsunto, True)
    End Function

End Module
