' Decides, for each asunto, whether an end code applies to a union row and which complement ends
' to draw, using rule rows kept in two MySQL tables. CargarReglasAplica and
' CargarReglasComplemento read those rows. PrepararReglasUnionSesion groups them into a
' CacheAsuntoEndUnion, and the functions ending in ConCache then evaluate that cache in memory
' without querying. EndAplicaEnUnion and ComplementoActivo fetch the cache themselves and read the
' database again whenever the asunto was not prepared. Whether the rule table and the technique
' column exist is probed once and remembered until InvalidarCacheEsquema. Saves and soft deletes
' call InvalidarCache, so the cached path returns only after the asunto is prepared again.
Imports System.Globalization
Imports MySqlConnector

Public Module PorcentajeEndEndUnionReglas

    ''' <summary>
    ''' Piece-type codes returned by ResolverTipoPiezaUnion and compared case-insensitively with
    ''' CondTipoPieza in both rule kinds; TextoTipoPieza maps them to display text.
    ''' </summary>
    Public Const TipoPiezaPipePipe As String = "PIPE_PIPE"
    Public Const TipoPiezaPipeResto As String = "PIPE_RESTO"
    Public Const TipoPiezaRestoResto As String = "RESTO_RESTO"
    ''' <summary>
    ''' Trigger value that DisparadorCoincide treats as matching Rx, RxATT and RxDTT;
    ''' DisparadoresComplementoUnion offers it together with "Rx" whenever the radiography side is
    ''' active.
    ''' </summary>
    Public Const DisparadorRxFamilia As String = "RX_FAMILIA"
    ''' <summary>
    ''' Values of ModoPct on complement rules. Only CIEN is evaluated in this module;
    ''' IGUAL_DISPARADOR is what gets stored when a rule carries none.
    ''' </summary>
    Public Const ModoPctIgualDisparador As String = "IGUAL_DISPARADOR"
    Public Const ModoPctCien As String = "CIEN"
    Public Const ModoPctHeredar As String = "HEREDAR"

    ''' <summary>
    ''' Prepared rules per asunto id, filled only by PrepararReglasUnionSesion and cleared per id by
    ''' InvalidarCache; every access holds SyncCache. Lookups return the stored instance itself, so
    ''' callers share it.
    ''' </summary>
    Private ReadOnly CacheAsuntos As New Dictionary(Of Integer, CacheAsuntoEndUnion)

    Private ReadOnly SyncCache As New Object()

    ''' <summary>
    ''' Remembered schema probes: Nothing means not yet checked, otherwise the last probe result.
    ''' Both are guarded by SyncEsquema and reset together by InvalidarCacheEsquema.
    ''' </summary>
    Private EsquemaEndUnion As Boolean? = Nothing
    Private EsquemaComplementoTecnica As Boolean? = Nothing
    Private ReadOnly SyncEsquema As New Object()

    ''' <summary>
    ''' After this, the next schema checks query information_schema again instead of answering from
    ''' memory.
    ''' </summary>
    Public Sub InvalidarCacheEsquema()
        SyncLock SyncEsquema
            EsquemaEndUnion = Nothing
            EsquemaComplementoTecnica = Nothing
        End SyncLock
    End Sub

    ''' <summary>
    ''' Indica si el esquema de reglas permite columnas/valores de técnica Rx en complementos.
    ''' </summary>
    Public Function ComplementoTecnicaEsquemaDisponible() As Boolean
        ' Fast path with no database access. The lock is released before the query, so concurrent
        ' first callers may each run it and the last one to finish stores its answer.
        SyncLock SyncEsquema
            If EsquemaComplementoTecnica.HasValue Then Return EsquemaComplementoTecnica.Value
        End SyncLock

        Dim ok = False
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM information_schema.COLUMNS " &
                "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'DodoM_asunto_pe_end_complemento' " &
                "AND COLUMN_NAME = 'cond_tecnica_rx'",
                cnx.conexion)
                ' The column exists when information_schema lists it for the current database,
                ' that is when COUNT(*) is greater than zero.
                ok = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0
            End Using
        Catch
            ' Any failure, in the connection or in the query, counts as the column being absent,
            ' and that False is remembered below like a real answer.
            ok = False
        Finally
            cnx.CerrarConexion()
        End Try

        SyncLock SyncEsquema
            EsquemaComplementoTecnica = ok
        End SyncLock
        Return ok
    End Function

    Public Function EndUnionEsquemaDisponible() As Boolean
        SyncLock SyncEsquema
            If EsquemaEndUnion.HasValue Then Return EsquemaEndUnion.Value
        End SyncLock

        Dim ok = False

        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT COUNT(*) FROM information_schema.TABLES " &
                "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'DodoM_asunto_pe_end_aplica'",
                cnx.conexion)
                ' The table exists in the current database when COUNT(*) is greater than zero; ok
                ' and the remembered value are set under the same lock.
                Dim existe = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                SyncLock SyncEsquema
                    ok = existe > 0
                    EsquemaEndUnion = ok
                End SyncLock
            End Using
        Catch
            ' A failed probe is remembered as False, so loading, saving and seeding rules all
            ' behave as if the table were absent until InvalidarCacheEsquema resets it; ok stays
            ' False for this call.
            SyncLock SyncEsquema
                EsquemaEndUnion = False
            End SyncLock
        Finally
            cnx.CerrarConexion()
        End Try
        Return ok
    End Function

    ''' <summary>
    ''' Drops this asunto's prepared rules and also the UT/Rx rule cache held by
    ''' PorcentajeEndUtRxReglas, keeping both in step. Afterwards TryObtenerCacheAsunto returns
    ''' Nothing until PrepararReglasUnionSesion runs again.
    ''' </summary>
    Public Sub InvalidarCache(idAsunto As Integer)
        SyncLock SyncCache
            CacheAsuntos.Remove(idAsunto)
        End SyncLock
        PorcentajeEndUtRxReglas.InvalidarCacheReglasUtRx(idAsunto)
    End Sub

    ''' <summary>
    ''' Precarga reglas para render/marcado en memoria (sin consultas por fila).
    ''' </summary>
    Public Sub PrepararReglasUnionSesion(idAsunto As Integer)
        ' Non-positive ids build no entry and skip the UT/Rx preparation as well.
        If idAsunto <= 0 Then Exit Sub
        ' Only active rows are read here, yet the loop below still filters on Activo.
        Dim aplica = CargarReglasAplica(idAsunto, True)
        ' Per-end index keyed by the trimmed CodEnd and compared case-insensitively, so "rx" and
        ' "Rx" share one list. OrderBy is stable, so rules with equal Orden keep the SQL order by
        ' id.
        Dim porEnd As New Dictionary(Of String, List(Of ReglaEndAplica))(StringComparer.OrdinalIgnoreCase)
        For Each r In aplica.Where(Function(x) x.Activo).OrderBy(Function(x) x.Orden)
            Dim cod = If(r.CodEnd, "").Trim
            ' Rules with a blank CodEnd stay in Aplica but cannot be reached through the per-end
            ' index.
            If cod = "" Then Continue For
            Dim lista As List(Of ReglaEndAplica) = Nothing
            If Not porEnd.TryGetValue(cod, lista) Then
                lista = New List(Of ReglaEndAplica)()
                porEnd(cod) = lista
            End If
            lista.Add(r)
        Next

        ' The entry is replaced as a whole, so a reader still holding the previous instance keeps
        ' the older snapshot. Complement rules are loaded from the database while SyncCache is
        ' held, so other cache users wait for that query.
        SyncLock SyncCache
            CacheAsuntos(idAsunto) = New CacheAsuntoEndUnion With {
                .Aplica = aplica,
                .Complementos = CargarReglasComplemento(idAsunto, True),
                .AplicaPorEnd = porEnd
            }
        End SyncLock

        PorcentajeEndUtRxReglas.PrepararReglasUtRxSesion(idAsunto)
    End Sub

    ''' <summary>
    ''' Returns the prepared entry when there is one. Otherwise it reads both tables on every call
    ''' and returns a throwaway entry that is not stored and has no AplicaPorEnd, which sends
    ''' EndAplicaEnUnion into its whole-list branch.
    ''' </summary>
    Private Function ObtenerCache(idAsunto As Integer) As CacheAsuntoEndUnion
        If idAsunto <= 0 Then Return Nothing
        SyncLock SyncCache
            Dim c As CacheAsuntoEndUnion = Nothing
            If CacheAsuntos.TryGetValue(idAsunto, c) Then Return c
        End SyncLock
        Return New CacheAsuntoEndUnion With {
            .Aplica = CargarReglasAplica(idAsunto, True),
            .Complementos = CargarReglasComplemento(idAsunto, True)
        }
    End Function

    ''' <summary>
    ''' Obtiene la caché de un asunto ya precargada (memoria), sin consultar BD.
    ''' Devuelve Nothing si el asunto no fue preparado con PrepararReglasUnionSesion.
    ''' </summary>
    Public Function TryObtenerCacheAsunto(idAsunto As Integer) As CacheAsuntoEndUnion
        ' Unlike ObtenerCache this never reads the database; PrepararReglasUnionSesion must
        ' already have run for this id.
        If idAsunto <= 0 Then Return Nothing
        SyncLock SyncCache
            Dim c As CacheAsuntoEndUnion = Nothing
            If CacheAsuntos.TryGetValue(idAsunto, c) Then Return c
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' En sesión (caché cargada): true si hay al menos una regla de aplica activa para el codEnd.
    ''' Alineado con PorcentajeEndLiberacionConsultas.CodEndTieneReglasAplicaConfiguradas.
    ''' </summary>
    Public Function CodEndTieneReglasAplicaEnCache(cache As CacheAsuntoEndUnion, codEnd As String) As Boolean
        If String.IsNullOrWhiteSpace(codEnd) Then Return False
        Dim ce = codEnd.Trim()
        ' Ends that use the configurable apply rule count as having rules even when the cache
        ' holds none for them.
        If PorcentajeEndLiberacionConsultas.UsaReglaAplicaConfigurable(ce) Then
            Return True
        End If
        Dim lista As List(Of ReglaEndAplica) = Nothing
        ' A Nothing cache, or one without the per-end index such as ObtenerCache builds, yields
        ' False.
        Return cache?.AplicaPorEnd IsNot Nothing AndAlso
               cache.AplicaPorEnd.TryGetValue(ce, lista) AndAlso
               lista IsNot Nothing AndAlso lista.Count > 0
    End Function

    ''' <summary>
    ''' En sesión: true si hay al menos una regla de complemento activa para el complemento.
    ''' Alineado con PorcentajeEndLiberacionConsultas.CodEndTieneReglasComplementoConfiguradas.
    ''' </summary>
    Public Function CodEndTieneReglasComplementoEnCache(cache As CacheAsuntoEndUnion, codEnd As String) As Boolean
        If String.IsNullOrWhiteSpace(codEnd) Then Return False
        Dim ce = codEnd.Trim()
        Dim complementos As List(Of ReglaEndComplemento) = cache?.Complementos
        If complementos Is Nothing OrElse complementos.Count = 0 Then Return False
        ' Only the complement code is compared, trimmed and case-insensitive; the trigger and the
        ' other conditions are not looked at, and inactive rules are ignored.
        For Each r In complementos
            If r.Activo AndAlso
               String.Equals(If(r.CodEndComplemento, "").Trim(), ce, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' ¿Aplica el disparador en la unión? Si existe configuración de reglas para el end,
    ''' solo se considera las reglas; por defecto aparece, salvo regla retiradora que excluya la fila.
    ''' No usa PorcentajeEndEsObligatorio (evita interferencia del % base).
    ''' </summary>
    Public Function EndAplicaEnUnionConCache(cache As CacheAsuntoEndUnion,
                                             codEnd As String,
                                             utRxEfectivo As String,
                                             isTT As Boolean,
                                             radActivaEnUnion As Boolean,
                                             Optional yaMarcado As Boolean = False,
                                             Optional tipoPieza As String = Nothing) As Boolean

        ' An end that is already marked stays applicable before any code or rule check runs.
        If yaMarcado Then Return True

        If String.IsNullOrWhiteSpace(codEnd) Then Return False
        Dim ce = codEnd.Trim
        ' UT-family ends bypass the rules entirely.
        If PorcentajeEndLiberacionConsultas.EsEndFamiliaUt(ce) Then Return True

        Dim lista As List(Of ReglaEndAplica) = Nothing
        If cache?.AplicaPorEnd IsNot Nothing Then cache.AplicaPorEnd.TryGetValue(ce, lista)
        ' With no per-end rules, ends outside the configurable apply rule apply by default.
        ' Configurable ends fall back to the whole rule list, and to the legacy check when that
        ' list is empty too.
        If lista Is Nothing OrElse lista.Count = 0 Then
            If Not PorcentajeEndLiberacionConsultas.UsaReglaAplicaConfigurable(ce) Then
                Return True
            End If
            Dim listaGlobal = cache?.Aplica
            If listaGlobal Is Nothing OrElse listaGlobal.Count = 0 Then
                Return EndAplicaLegacy(ce, utRxEfectivo, isTT, radActivaEnUnion)
            End If
            lista = listaGlobal
        End If

        ' No row is available here, so the piece type is "" unless the caller passes one, and any
        ' rule with a CondTipoPieza then fails.
        Dim tp = If(tipoPieza, "")
        ' The first matching active rule wins; if the end has rules but none of them matches, the
        ' result is False. Example with the seeded rules: codEnd "Rx", technique "Rx" and isTT
        ' False pass CondUtRx "RX" and CondTt 0, so the result is True; with isTT True that rule
        ' fails and the result is False.
        For Each regla In lista
            If Not regla.Activo Then Continue For
            ' When the list is the whole project list (always so for a cache built by ObtenerCache),
            ' rules for other ends are skipped here.
            If lista Is cache?.Aplica AndAlso Not String.Equals(regla.CodEnd, ce, StringComparison.OrdinalIgnoreCase) Then Continue For
            If ReglaAplicaCoincide(regla, utRxEfectivo, isTT, tp, radActivaEnUnion) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' DTT: decidir qué complemento(s) dibujar usando caché en memoria (mismo criterio que ResolverComplementoEnUnion).
    ''' </summary>
    Public Function ComplementoAplicaEnUnionConCache(cache As CacheAsuntoEndUnion,
                                                     codComplemento As String,
                                                     row As DataRow,
                                                     isTT As Boolean,
                                                     utRxEfectivo As String,
                                                     radActivaEnUnion As Boolean,
                                                     Optional tipoPieza As String = Nothing) As Boolean
        ' True exactly when some active complement rule resolves for this row; the resolved rule
        ' itself is discarded.
        Return ResolverComplementoEnUnionConCache(cache, codComplemento, row, isTT, utRxEfectivo, radActivaEnUnion, tipoPieza) IsNot Nothing
    End Function

    ''' <summary>
    ''' ¿Alguna regla activa para este complemento y técnica fuerza modo CIEN (%=100%)?
    ''' </summary>
    Public Function ComplementoFuerzaCienEnUnionConCache(cache As CacheAsuntoEndUnion,
                                                         codComplemento As String,
                                                         row As DataRow,
                                                         isTT As Boolean,
                                                         utRxEfectivo As String,
                                                         radActivaEnUnion As Boolean,
                                                         Optional tipoPieza As String = Nothing) As Boolean

        ' Only the rule that wins resolution is checked, so an earlier matching rule with another
        ' ModoPct hides a later CIEN rule for the same complement.
        Dim regla As ReglaEndComplemento =
            ResolverComplementoEnUnionConCache(cache, codComplemento, row, isTT, utRxEfectivo, radActivaEnUnion, tipoPieza)
        If regla Is Nothing Then Return False
        Return String.Equals(If(regla.ModoPct, "").Trim(), ModoPctCien, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Complementos a dibujar en el EndBox aunque el end aplica ya esté marcado.
    ''' Sin cache registrado (sesión DTT sin abrir el editor) no añade complementos.
    ''' </summary>
    Public Function EndsComplementoCienEnUnionConCache(cache As CacheAsuntoEndUnion,
                                                       row As DataRow,
                                                       isTT As Boolean,
                                                       utRxEfectivo As String,
                                                       radActivaEnUnion As Boolean,
                                                       Optional tipoPieza As String = Nothing) As List(Of String)

        Dim lista As New List(Of String)
        Dim complementos As List(Of ReglaEndComplemento) = cache?.Complementos
        ' With no cache, no complement rules or no row the result is an empty list, never Nothing,
        ' so nothing extra is drawn.
        If complementos Is Nothing OrElse complementos.Count = 0 OrElse row Is Nothing Then Return lista

        For Each regla In complementos
            If Not regla.Activo Then Continue For
            ' This pre-filter only picks candidate codes; the decision itself is made by the full
            ' resolution below.
            If Not String.Equals(If(regla.ModoPct, "").Trim(), ModoPctCien, StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim ce = If(regla.CodEndComplemento, "").Trim
            ' Each complement code is evaluated once, compared trimmed and case-insensitive.
            If ce = "" OrElse lista.Any(Function(x) String.Equals(x, ce, StringComparison.OrdinalIgnoreCase)) Then Continue For
            ' Resolves again across all triggers, so the code is added only when the winning rule
            ' is CIEN. "Durezas" never resolves and so is never added.
            If ComplementoFuerzaCienEnUnionConCache(cache, ce, row, isTT, utRxEfectivo, radActivaEnUnion, tipoPieza) Then
                lista.Add(ce)
            End If
        Next

        Return lista
    End Function

    ''' <summary>
    ''' Resuelve la regla de complemento activa que coincide con disparador + técnica (caché).
    ''' </summary>
    Public Function ResolverComplementoEnUnionConCache(cache As CacheAsuntoEndUnion,
                                                       codComplemento As String,
                                                       row As DataRow,
                                                       isTT As Boolean,
                                                       utRxEfectivo As String,
                                                       radActivaEnUnion As Boolean,
                                                       Optional tipoPieza As String = Nothing) As ReglaEndComplemento

        If String.IsNullOrWhiteSpace(codComplemento) OrElse row Is Nothing Then Return Nothing
        Dim ce = codComplemento.Trim
        ' "Durezas" is never driven by complement rules, whatever the rules say.
        If String.Equals(ce, "Durezas", StringComparison.OrdinalIgnoreCase) Then Return Nothing

        Dim complementos As List(Of ReglaEndComplemento) = cache?.Complementos
        If complementos Is Nothing OrElse complementos.Count = 0 Then Return Nothing

        Dim tp = If(tipoPieza, "")
        ' The piece type is derived from the row when the caller did not pass one.
        If tp = "" Then tp = ResolverTipoPiezaUnion(row)

        ' Triggers are tried in the order UT, Rx, RX_FAMILIA, so a rule for an earlier trigger
        ' wins over a rule for a later one whatever their Orden. Within one trigger the list order
        ' decides, which is orden then id as loaded by CargarReglasComplemento.
        For Each disparador In DisparadoresComplementoUnion(utRxEfectivo, isTT, radActivaEnUnion)
            For Each regla As ReglaEndComplemento In complementos
                If Not regla.Activo Then Continue For
                If Not String.Equals(If(regla.CodEndComplemento, "").Trim(), ce, StringComparison.OrdinalIgnoreCase) Then Continue For
                If Not DisparadorCoincide(regla.DisparadorEnd, disparador) Then Continue For
                ' CondTt 1 needs TT and 0 needs no TT; Nothing or any other value imposes no
                ' condition.
                If regla.CondTt.HasValue Then
                    If regla.CondTt.Value = 1 AndAlso Not isTT Then Continue For
                    If regla.CondTt.Value = 0 AndAlso isTT Then Continue For
                End If
                ' An empty technique condition matches any technique.
                If Not CondTecnicaCoincide(regla.CondTecnicaRx, utRxEfectivo) Then Continue For
                ' A rule with a CondTipoPieza fails whenever the row's piece type resolves to "".
                If Not String.IsNullOrWhiteSpace(regla.CondTipoPieza) AndAlso
                   Not String.Equals(regla.CondTipoPieza.Trim, tp, StringComparison.OrdinalIgnoreCase) Then Continue For
                Return regla
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>Normaliza el texto de técnica guardado en reglas.</summary>
    Public Function NormalizarCondTecnica(valor As String) As String
        ' Blank input returns "" without calling NormalizarTecnica, and CondTecnicaCoincide reads
        ' "" as no condition.
        Dim v = If(valor, "").Trim
        If v = "" Then Return ""
        Return PorcentajeEndTecnicaRx.NormalizarTecnica(v)
    End Function

    ''' <summary>
    ''' Display form of the technique condition: "—" when the rule has none.
    ''' </summary>
    Public Function TextoCondTecnica(valor As String) As String
        Dim v = NormalizarCondTecnica(valor)
        If v <> "" Then Return v
        Return "—"
    End Function

    Private Function CondTecnicaCoincide(condRegla As String, utRxEfectivo As String) As Boolean
        Dim req = NormalizarCondTecnica(condRegla)
        If req = "" Then Return True
        ' Both sides are normalised and then compared ordinally, so the rule text and the row
        ' technique must normalise to the same string.
        Return String.Equals(PorcentajeEndTecnicaRx.NormalizarTecnica(utRxEfectivo), req, StringComparison.Ordinal)
    End Function

    Private Function DisparadoresComplementoUnion(utRxEfectivo As String,
                                                  isTT As Boolean,
                                                  radActivaEnUnion As Boolean) As String()

        Dim lista As New List(Of String)
        ' Nothing counts as "Rx"; only "UT", trimmed and in any case, adds the UT trigger.
        If String.Equals(If(utRxEfectivo, "Rx").Trim, "UT", StringComparison.OrdinalIgnoreCase) Then
            lista.Add("UT")
        End If
        ' The radiography triggers are also added for UT rows when the union has active
        ' radiography or is TT. Examples: "UT" with neither gives {UT}; "UT" with TT gives {UT,
        ' Rx, RX_FAMILIA}; Nothing gives {Rx, RX_FAMILIA}.
        If radActivaEnUnion OrElse isTT OrElse EsLadoRadiografiaTecnica(utRxEfectivo) Then
            lista.Add("Rx")
            lista.Add(DisparadorRxFamilia)
        End If
        Return lista.ToArray
    End Function

    ''' <summary>
    ''' The radiography side means anything other than "UT"; Nothing and blank both count as Rx.
    ''' </summary>
    Private Function EsLadoRadiografiaTecnica(utRxEfectivo As String) As Boolean
        Dim t = If(utRxEfectivo, "Rx").Trim()
        If t = "" Then Return True
        Return Not String.Equals(t, "UT", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ReglaAplicaCoincide(regla As ReglaEndAplica,
                                         utRxEfectivo As String,
                                         isTT As Boolean,
                                         tipoPieza As String,
                                         radActiva As Boolean) As Boolean
        If regla Is Nothing Then Return False

        ' Only the exact value "UT", in any case, demands UT; any other non-blank value, such as
        ' "RX", demands the radiography side. The rule value is compared without trimming.
        If Not String.IsNullOrWhiteSpace(regla.CondUtRx) Then
            Dim reqUt = String.Equals(regla.CondUtRx, "UT", StringComparison.OrdinalIgnoreCase)
            Dim esUt = String.Equals(If(utRxEfectivo, "").Trim, "UT", StringComparison.OrdinalIgnoreCase)
            If reqUt AndAlso Not esUt Then Return False
            If Not reqUt Then
                If Not EsLadoRadiografiaTecnica(utRxEfectivo) Then Return False
            End If
        End If

        ' Same TT semantics as for complement rules: 1 requires TT and 0 forbids it.
        If regla.CondTt.HasValue Then
            If regla.CondTt.Value = 1 AndAlso Not isTT Then Return False
            If regla.CondTt.Value = 0 AndAlso isTT Then Return False
        End If

        ' The rule's piece type is trimmed and compared case-insensitively with the one resolved
        ' for the row.
        If Not String.IsNullOrWhiteSpace(regla.CondTipoPieza) AndAlso
           Not String.Equals(regla.CondTipoPieza.Trim, tipoPieza, StringComparison.OrdinalIgnoreCase) Then Return False

        ' Only the value 1 restricts, by requiring active radiography in the union; 0 or any other
        ' value never excludes a row.
        If regla.CondRadUnion.HasValue Then
            If regla.CondRadUnion.Value = 1 AndAlso Not radActiva Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' The checks run in order: pipe-pipe first, then pipe plus other, then both element groups
    ''' being exactly "RESTO" (case-sensitive). Anything else gives "", which fails every rule that
    ''' has a CondTipoPieza.
    ''' </summary>
    Public Function ResolverTipoPiezaUnion(row As DataRow) As String
        If PorcentajeEndLiberacionConsultas.EsPipePipeUnionPublico(row) Then Return TipoPiezaPipePipe
        If PorcentajeEndLiberacionConsultas.EsPipeRestoUnionPublico(row) Then Return TipoPiezaPipeResto

        Dim g1 = PorcentajeEndLiberacionConsultas.GrupoEfectivoElementoPublico(row, 1)
        Dim g2 = PorcentajeEndLiberacionConsultas.GrupoEfectivoElementoPublico(row, 2)
        If g1 <> "" AndAlso g2 <> "" AndAlso g1 = "RESTO" AndAlso g2 = "RESTO" Then
            Return TipoPiezaRestoResto
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Same decision as EndAplicaEnUnionConCache, but it fetches the cache by id, reading the
    ''' database when the asunto was not prepared, and it can derive the piece type from the row.
    ''' </summary>
    Public Function EndAplicaEnUnion(idAsunto As Integer,
                                     codEnd As String,
                                     row As DataRow,
                                     utRxEfectivo As String,
                                     isTT As Boolean,
                                     radActivaEnUnion As Boolean,
                                     Optional yaMarcado As Boolean = False,
                                     Optional tipoPieza As String = Nothing) As Boolean

        If yaMarcado Then Return True

        If String.IsNullOrWhiteSpace(codEnd) Then Return False
        Dim ce = codEnd.Trim
        If PorcentajeEndLiberacionConsultas.EsEndFamiliaUt(ce) Then Return True

        Dim cache = ObtenerCache(idAsunto)
        ' For ends outside the configurable apply rule, a missing or empty per-end list means the
        ' end applies. With an unprepared cache AplicaPorEnd is Nothing, so these ends always
        ' apply.
        If Not PorcentajeEndLiberacionConsultas.UsaReglaAplicaConfigurable(ce) Then
            Dim listaLegacy As List(Of ReglaEndAplica) = Nothing
            If cache?.AplicaPorEnd Is Nothing OrElse
               Not cache.AplicaPorEnd.TryGetValue(ce, listaLegacy) OrElse
               listaLegacy Is Nothing OrElse listaLegacy.Count <= 0 Then
                Return True
            End If
        End If

        Dim lista As List(Of ReglaEndAplica) = Nothing
        If cache?.AplicaPorEnd IsNot Nothing Then cache.AplicaPorEnd.TryGetValue(ce, lista)
        ' Configurable ends without per-end rules, and every end when the cache was not prepared,
        ' use the whole list, and the loop then skips rules that belong to other ends. An empty
        ' whole list defers to the legacy check.
        If lista Is Nothing OrElse lista.Count = 0 Then
            Dim listaGlobal = cache?.Aplica
            If listaGlobal Is Nothing OrElse listaGlobal.Count = 0 Then
                Return EndAplicaLegacy(ce, utRxEfectivo, isTT, radActivaEnUnion)
            End If
            lista = listaGlobal
        End If

        Dim tp = If(tipoPieza, "")
        If tp = "" AndAlso row IsNot Nothing Then tp = ResolverTipoPiezaUnion(row)

        For Each regla In lista
            If Not regla.Activo Then Continue For
            ' The reference comparison is true only in the whole-list branch, because lista was
            ' assigned cache.Aplica itself.
            If lista Is cache?.Aplica AndAlso Not String.Equals(regla.CodEnd, ce, StringComparison.OrdinalIgnoreCase) Then Continue For
            If ReglaAplicaCoincide(regla, utRxEfectivo, isTT, tp, radActivaEnUnion) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Decision used when the asunto has no apply rules at all; it delegates to
    ''' EndRadUtAplicaEnUnionLegacy with the technique, the end code and the TT flag.
    ''' </summary>
    Private Function EndAplicaLegacy(codEnd As String,
                                     utRxEfectivo As String,
                                     isTT As Boolean,
                                     radActiva As Boolean) As Boolean
        Return PorcentajeEndLiberacionConsultas.EndRadUtAplicaEnUnionLegacy(utRxEfectivo, codEnd, isTT)
    End Function

    ''' <summary>
    ''' Database-backed counterpart of ResolverComplementoEnUnionConCache for one known trigger.
    ''' Technique and piece type come from the row, and the first active rule by Orden whose
    ''' complement, trigger, TT, technique and piece-type conditions all hold makes the complement
    ''' active.
    ''' </summary>
    Public Function ComplementoActivo(idAsunto As Integer,
                                      disparadorCodEnd As String,
                                      codComplemento As String,
                                      row As DataRow,
                                      isTT As Boolean) As Boolean

        If String.Equals(If(codComplemento, "").Trim, "Durezas", StringComparison.OrdinalIgnoreCase) Then Return False

        Dim cache = ObtenerCache(idAsunto)
        Dim complementos As List(Of ReglaEndComplemento) = cache?.Complementos
        ' With no complement rules, ComplementoLegacy decides, and it returns False.
        If complementos Is Nothing OrElse complementos.Count = 0 Then
            Return ComplementoLegacy(disparadorCodEnd, codComplemento)
        End If

        Dim tipoPieza = ResolverTipoPiezaUnion(row)
        ' Falls back to "Rx" when the row carries no technique value.
        Dim tecnica = TecnicaEfectivaDesdeFila(row)

        For Each regla In complementos.
                Where(Function(r) r.Activo).
                OrderBy(Function(r) r.Orden)
            ' Complement codes are compared case-insensitively but untrimmed on this path, unlike
            ' the cached path.
            If Not String.Equals(regla.CodEndComplemento, codComplemento, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' The rule's trigger must equal the given end, or be RX_FAMILIA when that end is Rx,
            ' RxATT or RxDTT.
            If Not DisparadorCoincide(regla.DisparadorEnd, disparadorCodEnd) Then Continue For
            If regla.CondTt.HasValue Then
                If regla.CondTt.Value = 1 AndAlso Not isTT Then Continue For
                If regla.CondTt.Value = 0 AndAlso isTT Then Continue For
            End If
            If Not CondTecnicaCoincide(regla.CondTecnicaRx, tecnica) Then Continue For
            If Not String.IsNullOrWhiteSpace(regla.CondTipoPieza) AndAlso
               Not String.Equals(regla.CondTipoPieza.Trim, tipoPieza, StringComparison.OrdinalIgnoreCase) Then Continue For
            Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns False for every input.
    ''' </summary>
    Private Function ComplementoLegacy(disparador As String, complemento As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Técnica efectiva con la que se evalúan reglas de complemento: se toma la primera columna
    ''' con valor (efectivo, técnica, override, auto) y se normaliza al vocabulario configurable.
    ''' Si no hay información, se asume "Rx".
    ''' </summary>
    Private Function TecnicaEfectivaDesdeFila(row As DataRow) As String
        If row Is Nothing Then Return "Rx"
        ' Columns are checked in this order and the first non-blank value wins. Example:
        ' end_ut_rx_efectivo NULL and tecnica_rx "UT" returns NormalizarTecnica("UT"). Columns
        ' missing from the table are skipped, not treated as errors.
        Dim cols() As String = {"end_ut_rx_efectivo", "tecnica_rx", "end_ut_rx_override", "end_ut_rx_auto"}
        For Each c In cols
            If row.Table.Columns.Contains(c) AndAlso Not row.IsNull(c) Then
                Dim v = Convert.ToString(row(c), CultureInfo.InvariantCulture).Trim
                If v <> "" Then Return PorcentajeEndTecnicaRx.NormalizarTecnica(v)
            End If
        Next
        ' A row with none of these columns, or only NULL or blank values in them, is evaluated as
        ' "Rx".
        Return "Rx"
    End Function

    Public Function DisparadorCoincide(disparadorRegla As String, codEndActivo As String) As Boolean
        ' Both sides are trimmed and upper-cased invariantly. Example: rule "Rx_Familia" against
        ' end "RxDTT" becomes "RX_FAMILIA" against "RXDTT", and the family branch returns True.
        Dim d = If(disparadorRegla, "").Trim.ToUpperInvariant
        Dim e = If(codEndActivo, "").Trim.ToUpperInvariant
        ' A blank on either side never matches, not even another blank.
        If d = "" OrElse e = "" Then Return False
        If d = e Then Return True
        If d = DisparadorRxFamilia.ToUpperInvariant Then
            Return (e = "RX" OrElse e = "RXATT" OrElse e = "RXDTT")
        End If
        Return False
    End Function

    Public Function EsDisparadorRadiografia(codEnd As String) As Boolean
        Return PorcentajeEndLiberacionConsultas.EsEndFamiliaRxPublico(codEnd)
    End Function

    ''' <summary>
    ''' Seeds eight default apply rules only when the asunto has none, active or inactive;
    ''' soft-deleted rows are not counted. An authId of Nothing is stored as "seed". The cache is
    ''' invalidated even when nothing was seeded, but not when the method exits early.
    ''' </summary>
    Public Sub AsegurarReglasPredeterminadas(idAsunto As Integer, authId As String)
        If idAsunto <= 0 OrElse Not EndUnionEsquemaDisponible() Then Exit Sub
        If CargarReglasAplica(idAsunto, False).Count = 0 Then
            Dim uid = If(authId, "seed").Trim
            GuardarReglaAplica(New ReglaEndAplica With {
                .IdAsunto = idAsunto, .Orden = 10, .Etiqueta = "UT lado ultrasonidos", .CodEnd = "UT", .CondUtRx = "UT", .Activo = True}, uid)
            GuardarReglaAplica(New ReglaEndAplica With {
                .IdAsunto = idAsunto, .Orden = 20, .Etiqueta = "Rx sin TT", .CodEnd = "Rx", .CondUtRx = "RX", .CondTt = 0, .Activo = True}, uid)
            GuardarReglaAplica(New ReglaEndAplica With {
                .IdAsunto = idAsunto, .Orden = 30, .Etiqueta = "RxATT con TT", .CodEnd = "RxATT", .CondUtRx = "RX", .CondTt = 1, .Activo = True}, uid)
            GuardarReglaAplica(New ReglaEndAplica With {
                .IdAsunto = idAsunto, .Orden = 40, .Etiqueta = "RxDTT con TT", .CodEnd = "RxDTT", .CondUtRx = "RX", .CondTt = 1, .Activo = True}, uid)
            GuardarReglaAplica(New ReglaEndAplica With {
                .IdAsunto = idAsunto, .Orden = 50, .Etiqueta = "PWHT con TT", .CodEnd = "PWHT", .CondTt = 1, .Activo = True}, uid)
            GuardarReglaAplica(New ReglaEndAplica With {
                .IdAsunto = idAsunto, .Orden = 55, .Etiqueta = "PM sin TT", .CodEnd = "PM", .CondTt = 0, .Activo = True}, uid)
            GuardarReglaAplica(New ReglaEndAplica With {
                .IdAsunto = idAsunto, .Orden = 56, .Etiqueta = "PMAtt con TT", .CodEnd = "PMAtt", .CondTt = 1, .Activo = True}, uid)
            GuardarReglaAplica(New ReglaEndAplica With {
                .IdAsunto = idAsunto, .Orden = 57, .Etiqueta = "PMDtt con TT", .CodEnd = "PMDtt", .CondTt = 1, .Activo = True}, uid)
        End If
        InvalidarCache(idAsunto)
    End Sub

    ''' <summary>
    ''' Returns an empty list when the id is not positive or the table is missing. A failed read
    ''' returns whatever rows were read before the error, because EjecutarLectura discards
    ''' exceptions.
    ''' </summary>
    Public Function CargarReglasAplica(idAsunto As Integer, Optional soloActivas As Boolean = False) As List(Of ReglaEndAplica)
        Dim r As New List(Of ReglaEndAplica)
        If idAsunto <= 0 OrElse Not EndUnionEsquemaDisponible() Then Return r
        EjecutarLectura(
            "SELECT id_end_aplica, id_asunto, orden, etiqueta, cod_end, activo, cond_ut_rx, cond_tt, cond_tipo_pieza, cond_rad_union " &
            "FROM DodoM_asunto_pe_end_aplica WHERE id_asunto = @a AND f_eliminar IS NULL " &
            If(soloActivas, "AND activo = 1 ", "") & "ORDER BY orden, id_end_aplica", idAsunto,
            Sub(rd)
                Dim x As New ReglaEndAplica With {
                    .IdRegla = Convert.ToInt32(rd("id_end_aplica"), CultureInfo.InvariantCulture),
                    .IdAsunto = Convert.ToInt32(rd("id_asunto"), CultureInfo.InvariantCulture),
                    .Orden = Convert.ToInt32(rd("orden"), CultureInfo.InvariantCulture),
                    .Etiqueta = Convert.ToString(rd("etiqueta"), CultureInfo.InvariantCulture),
                    .CodEnd = Convert.ToString(rd("cod_end"), CultureInfo.InvariantCulture),
                    .Activo = Convert.ToInt32(rd("activo"), CultureInfo.InvariantCulture) <> 0
                }
                ' NULL conditions keep the class defaults, "" for text and Nothing for integers,
                ' which the matchers read as no condition.
                If Not rd.IsDBNull(rd.GetOrdinal("cond_ut_rx")) Then x.CondUtRx = Convert.ToString(rd("cond_ut_rx"), CultureInfo.InvariantCulture)
                If Not rd.IsDBNull(rd.GetOrdinal("cond_tt")) Then x.CondTt = Convert.ToInt32(rd("cond_tt"), CultureInfo.InvariantCulture)
                If Not rd.IsDBNull(rd.GetOrdinal("cond_tipo_pieza")) Then x.CondTipoPieza = Convert.ToString(rd("cond_tipo_pieza"), CultureInfo.InvariantCulture)
                If Not rd.IsDBNull(rd.GetOrdinal("cond_rad_union")) Then x.CondRadUnion = Convert.ToInt32(rd("cond_rad_union"), CultureInfo.InvariantCulture)
                r.Add(x)
            End Sub)
        Return r
    End Function

    Public Function CargarReglasComplemento(idAsunto As Integer, Optional soloActivas As Boolean = False) As List(Of ReglaEndComplemento)
        Dim r As New List(Of ReglaEndComplemento)
        If idAsunto <= 0 OrElse Not EndUnionEsquemaDisponible() Then Return r
        ' Decides whether the query below reads the real technique column or a NULL placeholder.
        Dim conTec = ComplementoTecnicaEsquemaDisponible()
        EjecutarLectura(
            "SELECT id_end_complemento, id_asunto, orden, etiqueta, disparador_end, cod_end_complemento, activo, cond_tt, " &
            "cond_tipo_pieza, modo_pct, " & If(conTec, "cond_tecnica_rx", "NULL AS cond_tecnica_rx") & " " &
            "FROM DodoM_asunto_pe_end_complemento WHERE id_asunto = @a AND f_eliminar IS NULL " &
            If(soloActivas, "AND activo = 1 ", "") & "ORDER BY orden, id_end_complemento", idAsunto,
            Sub(rd)
                Dim x As New ReglaEndComplemento With {
                    .IdRegla = Convert.ToInt32(rd("id_end_complemento"), CultureInfo.InvariantCulture),
                    .IdAsunto = Convert.ToInt32(rd("id_asunto"), CultureInfo.InvariantCulture),
                    .Orden = Convert.ToInt32(rd("orden"), CultureInfo.InvariantCulture),
                    .Etiqueta = Convert.ToString(rd("etiqueta"), CultureInfo.InvariantCulture),
                    .DisparadorEnd = Convert.ToString(rd("disparador_end"), CultureInfo.InvariantCulture),
                    .CodEndComplemento = Convert.ToString(rd("cod_end_complemento"), CultureInfo.InvariantCulture),
                    .Activo = Convert.ToInt32(rd("activo"), CultureInfo.InvariantCulture) <> 0,
                    .ModoPct = Convert.ToString(rd("modo_pct"), CultureInfo.InvariantCulture)
                }
                If Not rd.IsDBNull(rd.GetOrdinal("cond_tt")) Then x.CondTt = Convert.ToInt32(rd("cond_tt"), CultureInfo.InvariantCulture)
                If Not rd.IsDBNull(rd.GetOrdinal("cond_tipo_pieza")) Then x.CondTipoPieza = Convert.ToString(rd("cond_tipo_pieza"), CultureInfo.InvariantCulture)
                If Not rd.IsDBNull(rd.GetOrdinal("cond_tecnica_rx")) Then
                    x.CondTecnicaRx = Convert.ToString(rd("cond_tecnica_rx"), CultureInfo.InvariantCulture)
                End If
                r.Add(x)
            End Sub)
        Return r
    End Function

    ''' <summary>
    ''' Inserts when IdRegla is not positive and writes the new id back into regla. Otherwise it
    ''' updates the row only if it belongs to the same asunto and is not soft-deleted, and raises no
    ''' error when nothing matches. Returns 0 without touching the database when regla is Nothing,
    ''' the asunto id is not positive or the table is missing.
    ''' </summary>
    Public Function GuardarReglaAplica(regla As ReglaEndAplica, authId As String) As Integer
        If regla Is Nothing OrElse regla.IdAsunto <= 0 OrElse Not EndUnionEsquemaDisponible() Then Return 0
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            If regla.IdRegla <= 0 Then
                Using cmd As New MySqlCommand(
                    "INSERT INTO DodoM_asunto_pe_end_aplica " &
                    "(id_asunto, orden, etiqueta, cod_end, activo, cond_ut_rx, cond_tt, cond_tipo_pieza, cond_rad_union, e_crear, f_crear) " &
                    "VALUES (@a,@ord,@etq,@ce,@act,@ut,@tt,@tp,@rad,@e,NOW(3)); SELECT LAST_INSERT_ID();",
                    cnx.conexion)
                    AgregarParamAplica(cmd, regla, authId)
                    regla.IdRegla = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                End Using
            Else
                Using cmd As New MySqlCommand(
                    "UPDATE DodoM_asunto_pe_end_aplica SET orden=@ord, etiqueta=@etq, cod_end=@ce, activo=@act, " &
                    "cond_ut_rx=@ut, cond_tt=@tt, cond_tipo_pieza=@tp, cond_rad_union=@rad, e_modif=@e, f_modif=NOW(3) " &
                    "WHERE id_end_aplica=@id AND id_asunto=@a AND f_eliminar IS NULL",
                    cnx.conexion)
                    cmd.Parameters.AddWithValue("@id", regla.IdRegla)
                    AgregarParamAplica(cmd, regla, authId)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Finally
            ' Exceptions propagate after the connection is closed, so the cache is invalidated
            ' only after a successful write.
            cnx.CerrarConexion()
        End Try
        InvalidarCache(regla.IdAsunto)
        Return regla.IdRegla
    End Function

    Public Function GuardarReglaComplemento(regla As ReglaEndComplemento, authId As String) As Integer
        If regla Is Nothing OrElse regla.IdAsunto <= 0 OrElse Not EndUnionEsquemaDisponible() Then Return 0
        ' The column list, the VALUES list, the SET clause and the parameters all depend on conTec
        ' and must change together with AgregarParamComplemento.
        Dim conTec = ComplementoTecnicaEsquemaDisponible()
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            If regla.IdRegla <= 0 Then
                Using cmd As New MySqlCommand(
                    "INSERT INTO DodoM_asunto_pe_end_complemento " &
                    "(id_asunto, orden, etiqueta, disparador_end, cod_end_complemento, activo, cond_tt, cond_tipo_pieza, modo_pct" & If(conTec, ", cond_tecnica_rx", "") & ", e_crear, f_crear) " &
                    "VALUES (@a,@ord,@etq,@disp,@ce,@act,@tt,@tp,@mp" & If(conTec, ",@tec", "") & ",@e,NOW(3)); SELECT LAST_INSERT_ID();",
                    cnx.conexion)
                    AgregarParamComplemento(cmd, regla, authId, conTec)
                    regla.IdRegla = Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                End Using
            Else
                Using cmd As New MySqlCommand(
                    "UPDATE DodoM_asunto_pe_end_complemento SET orden=@ord, etiqueta=@etq, disparador_end=@disp, " &
                    "cod_end_complemento=@ce, activo=@act, cond_tt=@tt, cond_tipo_pieza=@tp, modo_pct=@mp, " &
                    If(conTec, "cond_tecnica_rx=@tec, ", "") &
                    "e_modif=@e, f_modif=NOW(3) " &
                    "WHERE id_end_complemento=@id AND id_asunto=@a AND f_eliminar IS NULL",
                    cnx.conexion)
                    cmd.Parameters.AddWithValue("@id", regla.IdRegla)
                    AgregarParamComplemento(cmd, regla, authId, conTec)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Finally
            cnx.CerrarConexion()
        End Try
        InvalidarCache(regla.IdAsunto)
        Return regla.IdRegla
    End Function

    Public Sub EliminarReglaAplica(idAsunto As Integer, idRegla As Integer, authId As String)
        ' Soft delete through EliminarLogico; the row stays in the table but no load returns it
        ' again.
        EliminarLogico("DodoM_asunto_pe_end_aplica", "id_end_aplica", idAsunto, idRegla, authId)
    End Sub

    Public Sub EliminarReglaComplemento(idAsunto As Integer, idRegla As Integer, authId As String)
        EliminarLogico("DodoM_asunto_pe_end_complemento", "id_end_complemento", idAsunto, idRegla, authId)
    End Sub

    ''' <summary>
    ''' Builds a new list on every call, so callers may change it without affecting others.
    ''' </summary>
    Public Function CargarCatalogoEndsMarcaje() As List(Of String)
        Return New List(Of String) From {
            "UT", "Rx", "RxATT", "RxDTT", "PWHT", "Durezas",
            "PM", "PMAtt", "PMDtt", "PMI", "PT", "Visual", "Ferrita", "LP_Final"
        }
    End Function

    Public Function TextoTipoPieza(cod As String) As String
        ' Upper-cases first, so codes match in any case; blank or unknown codes show "—".
        Select Case If(cod, "").Trim.ToUpperInvariant
            Case TipoPiezaPipePipe : Return "Pipe-pipe"
            Case TipoPiezaPipeResto : Return "Pipe + otro"
            Case TipoPiezaRestoResto : Return "Resto + resto"
            Case Else : Return "—"
        End Select
    End Function

    ''' <summary>
    ''' Soft delete: sets f_eliminar and e_eliminar, and rows already deleted are left untouched.
    ''' Table and column names are concatenated into the SQL and come from the two wrappers above;
    ''' the ids and the author go through parameters. Non-positive ids exit without invalidating the
    ''' cache.
    ''' </summary>
    Private Sub EliminarLogico(tabla As String, colId As String, idAsunto As Integer, idRegla As Integer, authId As String)
        If idAsunto <= 0 OrElse idRegla <= 0 Then Exit Sub
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "UPDATE " & tabla & " SET f_eliminar = NOW(3), e_eliminar = @e " &
                "WHERE " & colId & " = @id AND id_asunto = @a AND f_eliminar IS NULL",
                cnx.conexion)
                cmd.Parameters.AddWithValue("@id", idRegla)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
        InvalidarCache(idAsunto)
    End Sub

    ''' <summary>
    ''' Shared by insert and update. Text values are trimmed, Activo becomes 1 or 0, and blank
    ''' CondUtRx or CondTipoPieza are stored as NULL, so on reload they return to the "" default.
    ''' </summary>
    Private Sub AgregarParamAplica(cmd As MySqlCommand, regla As ReglaEndAplica, authId As String)
        cmd.Parameters.AddWithValue("@a", regla.IdAsunto)
        cmd.Parameters.AddWithValue("@ord", regla.Orden)
        cmd.Parameters.AddWithValue("@etq", If(regla.Etiqueta, "").Trim)
        cmd.Parameters.AddWithValue("@ce", If(regla.CodEnd, "").Trim)
        cmd.Parameters.AddWithValue("@act", If(regla.Activo, 1, 0))
        Dim ut = If(regla.CondUtRx, "").Trim
        cmd.Parameters.AddWithValue("@ut", If(ut <> "", CType(ut, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@tt", If(regla.CondTt.HasValue, CType(regla.CondTt.Value, Object), DBNull.Value))
        Dim tp = If(regla.CondTipoPieza, "").Trim
        cmd.Parameters.AddWithValue("@tp", If(tp <> "", CType(tp, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@rad", If(regla.CondRadUnion.HasValue, CType(regla.CondRadUnion.Value, Object), DBNull.Value))
        cmd.Parameters.AddWithValue("@e", authId)
    End Sub

    Private Sub AgregarParamComplemento(cmd As MySqlCommand, regla As ReglaEndComplemento, authId As String, conTecnica As Boolean)
        cmd.Parameters.AddWithValue("@a", regla.IdAsunto)
        cmd.Parameters.AddWithValue("@ord", regla.Orden)
        cmd.Parameters.AddWithValue("@etq", If(regla.Etiqueta, "").Trim)
        cmd.Parameters.AddWithValue("@disp", If(regla.DisparadorEnd, "").Trim)
        cmd.Parameters.AddWithValue("@ce", If(regla.CodEndComplemento, "").Trim)
        cmd.Parameters.AddWithValue("@act", If(regla.Activo, 1, 0))
        cmd.Parameters.AddWithValue("@tt", If(regla.CondTt.HasValue, CType(regla.CondTt.Value, Object), DBNull.Value))
        Dim tp = If(regla.CondTipoPieza, "").Trim
        cmd.Parameters.AddWithValue("@tp", If(tp <> "", CType(tp, Object), DBNull.Value))
        ' Nothing or blank ModoPct is stored as IGUAL_DISPARADOR.
        Dim mp = If(regla.ModoPct, ModoPctIgualDisparador).Trim
        cmd.Parameters.AddWithValue("@mp", If(mp = "", ModoPctIgualDisparador, mp))
        ' @tec is bound only when the SQL names it; the technique is normalised before storage and
        ' stored as NULL when blank.
        If conTecnica Then
            Dim tec = NormalizarCondTecnica(regla.CondTecnicaRx)
            cmd.Parameters.AddWithValue("@tec", If(tec <> "", CType(tec, Object), DBNull.Value))
        End If
        cmd.Parameters.AddWithValue("@e", authId)
    End Sub

    Private Sub EjecutarLectura(sql As String, idAsunto As Integer, leer As Action(Of IDataRecord))
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        leer(rd)
                    End While
                End Using
            End Using
        Catch
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' One apply rule, where CodEnd names the end it governs. Empty text conditions and Nothing
    ''' integer conditions impose nothing; CondTt uses 1 for TT required and 0 for no TT, and
    ''' CondRadUnion restricts only at 1.
    ''' </summary>
    Public NotInheritable Class ReglaEndAplica
        Public Property IdRegla As Integer
        Public Property IdAsunto As Integer
        Public Property Orden As Integer
        Public Property Etiqueta As String = ""
        Public Property CodEnd As String = ""
        Public Property Activo As Boolean = True
        Public Property CondUtRx As String = ""
        Public Property CondTt As Integer?
        Public Property CondTipoPieza As String = ""
        Public Property CondRadUnion As Integer?
    End Class

    ''' <summary>
    ''' One complement rule: when DisparadorEnd matches an active trigger and every condition holds,
    ''' CodEndComplemento is drawn, and a ModoPct of CIEN makes it force 100%.
    ''' </summary>
    Public NotInheritable Class ReglaEndComplemento
        Public Property IdRegla As Integer
        Public Property IdAsunto As Integer
        Public Property Orden As Integer
        Public Property Etiqueta As String = ""
        Public Property DisparadorEnd As String = ""
        Public Property CodEndComplemento As String = ""
        Public Property Activo As Boolean = True
        Public Property CondTt As Integer?
        Public Property CondTecnicaRx As String = ""
        Public Property CondTipoPieza As String = ""
        Public Property ModoPct As String = ModoPctIgualDisparador
    End Class

    ''' <summary>
    ''' Snapshot of one asunto's two rule lists. AplicaPorEnd is set only by
    ''' PrepararReglasUnionSesion, holding active rules grouped by trimmed CodEnd; caches built by
    ''' ObtenerCache leave it Nothing.
    ''' </summary>
    Public NotInheritable Class CacheAsuntoEndUnion
        Public Aplica As List(Of ReglaEndAplica)
        Public Complementos As List(Of ReglaEndComplemento)
        Public AplicaPorEnd As Dictionary(Of String, List(Of ReglaEndAplica))
    End Class

End Module
