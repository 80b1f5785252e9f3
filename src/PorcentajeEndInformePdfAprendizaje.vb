' Fills a scan result with laboratory, report code, report date and END type by matching text
' against learned patterns stored in the DodoM_pe_informe_pdf_patron table, and learns new
' patterns from the values the user confirms on upload. AplicarPatrones reads the patterns through
' a shared list that is reused for 300 seconds. RegistrarSubida writes an event row, then creates
' or strengthens LAB_ANCLA, COD_PREFIJO, END_TOKEN and FECHA_ANCLA patterns, and clears that list
' so the next scan reloads it. A pattern applies only when its optional subject, END and
' laboratory scope fits the caller, and a higher peso wins. When the tables or patterns are
' absent, the END type still comes from fixed hyphen-delimited tokens in the report code.
Option Strict Off
Option Explicit On

Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions

''' <summary>
''' Por qué: el parsing manual del PDF es frágil frente a layouts nuevos; este módulo
''' captura lo que el usuario confirma y lo convierte en patrones reutilizables
''' (DodoM_pe_informe_pdf_patron) que mejoran extracciones futuras sin reglas duras por laboratorio.
''' Los patrones viven en BD y cada refuerzo queda fechado/firmado.
''' </summary>
Public NotInheritable Class PorcentajeEndInformePdfAprendizaje

    ''' <summary>
    ''' Lifetime in seconds of the shared pattern list before CargarPatrones queries the database
    ''' again.
    ''' </summary>
    Private Const CacheSegundos As Integer = 300

    ''' <summary>
    ''' Lock guarding the two cache fields below, which are shared by every caller in the process.
    ''' </summary>
    Private Shared ReadOnly SyncCache As New Object()
    ''' <summary>
    ''' Nothing means "not loaded or invalidated". Otherwise it holds the last list read, which may
    ''' be empty after a failed query.
    ''' </summary>
    Private Shared _cachePatrones As List(Of PatronAprendido) = Nothing
    ''' <summary>
    ''' UTC load time of the list. MinValue together with a Nothing list forces a reload.
    ''' </summary>
    Private Shared _cacheCargadoUtc As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Por qué: el tipo END debe derivarse del prefijo del código de informe del laboratorio;
    ''' un mapa fijo o un LIKE a id_laboratorio deja fuera laboratorios aún no tipificados en BD.
    ''' Estos tokens son literales presentes en cualquier código de informe; añadir un nuevo END
    ''' solo requiere una entrada aquí (o un patrón de BD), nunca un IF por laboratorio.
    ''' </summary>
    Private Shared ReadOnly TokensEndCodigo As (Token As String, IdEnd As Integer, Cod As String)() = {
        ("-MT-", 7, "PM"),
    ("-UT-", 8, "UT"),
    ("-RT-", 3, "Rx"),
    ("-RX-", 3, "Rx"),
    ("-PT-", 5, "LP_Final"),
    ("-LP-", 5, "LP_Final"),
    ("-PMI-", 9, "PMI"),
    ("-HT-", 17, "PWHT"),
    ("-PWHT-", 17, "PWHT"),
    ("-FN-", 10, "Ferrita"),
    ("-FERRITA-", 10, "Ferrita")
}

    ''' <summary>
    ''' Returns True only when the pattern table exists in the current schema. Any query failure or
    ''' non-numeric count gives False, so callers degrade to the static token rule. The check is not
    ''' cached and runs on every call.
    ''' </summary>
    Public Shared Function TablasDisponibles(funciones As Funciones) As Boolean
        If funciones Is Nothing Then
            Return False
        End If
        Try
            Dim total As Integer
            Return Integer.TryParse(
                funciones.Consulta_string("SELECT COUNT(*) AS n FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = '" & "DodoM_pe_informe_pdf_patron" & "'", "n"),
                NumberStyles.Integer,
                CultureInfo.InvariantCulture,
                total
            ) AndAlso total > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aplica patrones aprendidos y extrae en local por reglas genéricas de tokens.
    ''' La agencia del usuario importa: si valida la precarga, el precargado ya quedó y este
    ''' proceso solo refuerza/confía. Nada de esto es por laboratorio hardcodeado.
    ''' </summary>
    Public Shared Sub AplicarPatrones(funciones As Funciones, texto As String, upper As String, res As PorcentajeEndInformePdfScan.Resultado, idAsunto As Integer, idEndContexto As Integer)
        ' Without the uppercased text there is nothing to match. A null result has nowhere to
        ' write.
        If res Is Nothing OrElse String.IsNullOrWhiteSpace(upper) Then
            Return
        End If

        ' Both branches that skip learning still try the static END rule, so a result with a code
        ' always gets a type when the code carries a known token.
        If funciones Is Nothing OrElse Not TablasDisponibles(funciones) Then
            ' Sin tablas de aprendizaje: solo la regla estática de tokens para el END.
            InferirTipoEndEstatico(res)
            Return
        End If

        ' May return the cached list. It must be read and not modified here.
        Dim patrones As List(Of PatronAprendido) = CargarPatrones(funciones)
        If patrones.Count = 0 Then
            InferirTipoEndEstatico(res)
            Return
        End If

        ' Laboratorio: gana el patrón aplicable de mayor peso.
        Dim bestLab As Integer = 0
        ' Holds the catalogue label for the winning id, or an empty string for an id that is not
        ' in that catalogue.
        Dim bestLabCod As String = ""
        ' Best score so far. Starting at 0 means a pattern with peso 0 or less can never win.
        Dim bestLabP As Integer = 0

        ' Patterns are filtered by subject and END only; 0 is passed for the laboratory because
        ' the laboratory is being chosen here. A pattern is considered only if its key occurs
        ' verbatim in the uppercased text. Because the list is ordered by peso descending and the
        ' comparison is strictly greater, ties keep the earlier pattern.
        For Each p In patrones.Where(Function(x) x.TipoPatron = "LAB_ANCLA" AndAlso PatronAplica(x, idAsunto, idEndContexto, 0))
            If p.Clave = "" OrElse Not upper.Contains(p.Clave) OrElse p.ValorInt <= 0 Then
                Continue For
            End If
            Dim scoreP = p.Peso
            ' A pattern tied to the same END as the context gets +15. Example: peso 40 with a
            ' matching END scores 55, which beats a peso 50 pattern with no END.
            If p.IdEnd > 0 AndAlso idEndContexto > 0 AndAlso p.IdEnd = idEndContexto Then
                scoreP += 15
            End If
            If scoreP > bestLabP Then
                bestLab = p.ValorInt
                bestLabCod = NombreLaboratorioPorId(p.ValorInt)
                bestLabP = scoreP
            End If
        Next

        If bestLab > 0 Then
            res.IdLaboratorio = bestLab
            res.NombreLaboratorio = bestLabCod
            res.LaboratorioDesdeTexto = True
            ' The winning score becomes the confidence, capped at 100. With a score of 55 the
            ' confidence is 55.
            res.ConfianzaAprendizaje = CByte(Math.Min(100, bestLabP))
        End If

        ' Código: un prefijo con ancla que encaje en el texto.
        For Each p In patrones.Where(Function(x) x.TipoPatron = "COD_PREFIJO" AndAlso PatronAplica(x, idAsunto, idEndContexto, res.IdLaboratorio))
            If p.Clave = "" Then
                Continue For
            End If
            ' A code that already starts with this prefix is left alone, so an extracted code is
            ' not replaced by the stored one.
            If res.CodInforme <> "" AndAlso res.CodInforme.StartsWith(p.Clave, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            ' On a hit the whole code is replaced by ValorTxt, which is the full confirmed code
            ' saved with the prefix, not just the prefix. Only the first hit in peso order is
            ' used.
            If upper.Contains(p.Clave.ToUpperInvariant()) AndAlso p.ValorTxt <> "" Then
                res.CodInforme = p.ValorTxt
                res.CodDesdeTexto = True
                res.CodDesdeNombre = False
                Exit For
            End If
        Next

        ' Fecha: ancla aprendida seguida de fecha (cliente-dependiente sin hardcodear).
        For Each p In patrones.Where(Function(x) x.TipoPatron = "FECHA_ANCLA" AndAlso PatronAplica(x, idAsunto, idEndContexto, res.IdLaboratorio))
            If p.Clave = "" Then
                Continue For
            End If
            If upper.Contains(p.Clave) Then
                Dim fechaAncla = ExtraerFechaTrasAncla(texto, upper, p.Clave)
                If fechaAncla IsNot Nothing Then
                    res.FechaInforme = fechaAncla
                    res.FechaDesdeTexto = True
                    res.FechaDesdeNombre = False
                    Exit For
                End If
            End If
        Next

        ' END resolution order: learned END_TOKEN patterns, then the static token table on the
        ' code, then the caller's context END. Each later step runs only if the earlier ones left
        ' IdEnd at 0 or less.
        InferirTipoEndDesdePatrones(patrones, res, idAsunto, idEndContexto)
        ' Si el patrón/contexto no resolvió, regla estática final directa del código.
        If res.IdEnd <= 0 Then
            InferirTipoEndEstatico(res)
        End If
        ' Last resort. The context END is applied only when neither patterns nor tokens produced a
        ' type.
        If idEndContexto > 0 AndAlso res.IdEnd <= 0 Then
            res.IdEnd = idEndContexto
            res.CodEnd = CodEndPorId(idEndContexto)
        End If
    End Sub

    ''' <summary>Registra en DodoM_pe_informe_pdf_evento lo confirmado y refuerza/crea patrones.</summary>
    Public Shared Sub RegistrarSubida(funciones As Funciones, authId As String, idAsunto As Integer, idEnd As Integer,
                                     idInforme As Integer, idUpload As Integer, rutaPdf As String,
                                     meta As PorcentajeEndInformePdfScan.Resultado, codConfirmado As String,
                                     idLabConfirmado As Integer, fechaConfirmada As Date, textoMuestra As String)
        ' Learning is skipped entirely when the pattern table is missing, and the upload itself is
        ' not affected.
        If funciones Is Nothing OrElse Not TablasDisponibles(funciones) Then
            Return
        End If

        Try
            ' Empty when the file is missing or unreadable. It is then stored as NULL.
            Dim hash = Md5Archivo(rutaPdf)
            ' The suggested values come from the scan result, and each defaults to empty, 0 or no
            ' value when meta is Nothing, so the comparisons below treat "no suggestion"
            ' consistently.
            Dim codSugerido = If(meta?.CodInforme, "").Trim()
            Dim codOk = If(codConfirmado, "").Trim()
            Dim labSug = If(meta Is Nothing, 0, meta.IdLaboratorio)
            Dim fechaSug As DateTime? = If(meta IsNot Nothing AndAlso meta.FechaInforme IsNot Nothing, New DateTime?(meta.FechaInforme.Value), New DateTime?())
            Dim confianza As Byte = If(meta Is Nothing, CByte(0), meta.ConfianzaAprendizaje)
            ' The sample is flattened to one line and cut to 1900 characters. This same trimmed
            ' text is both stored and searched for anchors.
            Dim textoAnclas = RecortarTexto(If(textoMuestra, ""), 1900)

            Dim tbEvt As New DataTable()
            tbEvt.Columns.Add("id_upload_informe")
            tbEvt.Columns.Add("id_end_informe")
            tbEvt.Columns.Add("id_asunto")
            tbEvt.Columns.Add("id_end")
            tbEvt.Columns.Add("hash_md5")
            tbEvt.Columns.Add("cod_sugerido")
            tbEvt.Columns.Add("cod_confirmado")
            tbEvt.Columns.Add("id_lab_sugerido")
            tbEvt.Columns.Add("id_lab_confirmado")
            tbEvt.Columns.Add("f_sugerida")
            tbEvt.Columns.Add("f_confirmada")
            tbEvt.Columns.Add("texto_muestra")
            tbEvt.Columns.Add("confianza")
            tbEvt.Columns.Add("e_crear")
            tbEvt.Columns.Add("f_crear")
            ' Zero, negative or empty values become DBNull so the event table stores NULL instead
            ' of 0 or an empty string. Dates are written as invariant yyyy-MM-dd text.
            tbEvt.Rows.Add(If(idUpload > 0, CType(idUpload, Object), CType(DBNull.Value, Object)), If(idInforme > 0, CType(idInforme, Object), CType(DBNull.Value, Object)), If(idAsunto > 0, CType(idAsunto, Object), CType(DBNull.Value, Object)), If(idEnd > 0, CType(idEnd, Object), CType(DBNull.Value, Object)), If(hash <> "", CType(hash, Object), CType(DBNull.Value, Object)), If(codSugerido <> "", CType(codSugerido, Object), CType(DBNull.Value, Object)), If(codOk <> "", CType(codOk, Object), CType(DBNull.Value, Object)), If(labSug > 0, CType(labSug, Object), CType(DBNull.Value, Object)), If(idLabConfirmado > 0, CType(idLabConfirmado, Object), CType(DBNull.Value, Object)), If(Not fechaSug.HasValue, CType(DBNull.Value, Object), CType(fechaSug.Value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), Object)), fechaConfirmada.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), If(textoAnclas <> "", CType(textoAnclas, Object), CType(DBNull.Value, Object)), CType(confianza, Byte), authId, CType(Now, DateTime))
            funciones.insert_tabla(tbEvt, "DodoM_pe_informe_pdf_evento")

            ' Por qué: tipo END sale del código; si el usuario no corrigió el tipo,
            ' el código lo delata (por la parte que ya tiene), no el laboratorio.
            Dim idEndEf As Integer = idEnd
            ' When the caller supplies no END, it is taken from the token in the confirmed code.
            ' Example: "14-21-82216-UT-03" gives 8. The resulting value scopes every pattern
            ' reinforced below.
            If idEndEf <= 0 AndAlso codOk <> "" Then
                idEndEf = InferirTipoEndDesdeCodigo(codOk).IdEnd
            End If

            ' The laboratory counts as a hit when it was confirmed and either nothing was
            ' suggested or the suggestion matched. Example: suggested 0 and confirmed 5 is a hit;
            ' suggested 3 and confirmed 5 is not.
            Dim labConfirmadoOk As Boolean = (idLabConfirmado > 0 AndAlso (labSug <= 0 OrElse labSug = idLabConfirmado))
            ' The code counts as a hit when one was confirmed and the suggestion was empty or
            ' equal, ignoring case.
            Dim codCasiCorrecto As Boolean = (codOk <> "" AndAlso (codSugerido = "" OrElse String.Equals(codSugerido, codOk, StringComparison.OrdinalIgnoreCase)))
            ' The date counts as a hit only if a date was suggested and it falls on the same
            ' calendar day as the confirmed one. With no suggestion it is never a hit.
            Dim fechaConfirmadaOk As Boolean = (fechaSug.HasValue AndAlso fechaSug.Value.Date = fechaConfirmada.Date)

            ' Refuerza anclas si laboratorio fue confirmado.
            If idLabConfirmado > 0 AndAlso textoAnclas <> "" Then
                ' The anchor is a text window around the laboratory label inside the sample. An
                ' empty string means the label was not found, and nothing is learned.
                Dim ancla = ExtraerAnclaLaboratorio(textoAnclas, idLabConfirmado)
                If ancla <> "" Then
                    ReforzarPatron(funciones, authId, "LAB_ANCLA", ancla, idLabConfirmado, "", idLabConfirmado, idEndEf, idAsunto, labConfirmadoOk)
                End If
            End If

            ' Prefijo de código ligado al laboratorio.
            If codOk <> "" Then
                ' The prefix is stored uppercased because AplicarPatrones compares it with the
                ' uppercased text. The full confirmed code is kept as ValorTxt and later replaces
                ' the scanned code.
                Dim prefijo = ExtraerPrefijoCodInforme(codOk)
                If prefijo <> "" Then
                    ReforzarPatron(funciones, authId, "COD_PREFIJO", prefijo.ToUpperInvariant(), 0, codOk, idLabConfirmado, idEndEf, idAsunto, codCasiCorrecto)
                End If
                ' Token END del código (genérico): refuerza el tipo END con su prefijo.
                Dim tokEnd = InferirTipoEndDesdeCodigo(codOk)
                If tokEnd.IdEnd > 0 AndAlso tokEnd.Token <> "" Then
                    ' END tokens are always reinforced as hits, with both the value and the scope
                    ' set to the END found in the code.
                    ReforzarPatron(funciones, authId, "END_TOKEN", tokEnd.Token, tokEnd.IdEnd, tokEnd.Cod, idLabConfirmado, tokEnd.IdEnd, idAsunto, True)
                End If
            End If

            ' Ancla de fecha (líneas tipo "fecha ... prueba"): solo si el contexto cuadra.
            If fechaConfirmada > Date.MinValue AndAlso textoAnclas <> "" Then
                Dim anclaFecha = ExtraerAnclaFecha(textoAnclas, fechaConfirmada)
                If anclaFecha <> "" Then
                    ReforzarPatron(funciones, authId, "FECHA_ANCLA", anclaFecha, 0, "", idLabConfirmado, idEndEf, idAsunto, fechaConfirmadaOk)
                End If
            End If

            ' Reached only when every step above succeeded. A failure part-way leaves the cached
            ' list as it was until it expires.
            InvalidarCache()
        Catch
            ' El aprendizaje no debe bloquear la subida.
        End Try
    End Sub

    ''' <summary>Por qué: el tipo END del informe se deduce del token en el código.</summary>
    Public Shared Function InferirTipoEndDesdeCodigo(cod As String) As (IdEnd As Integer, Cod As String, Token As String)
        ' Spaces are removed before matching. A null or blank code yields (0, "", "").
        Dim n = NormalizarCod(If(cod, ""))
        If n = "" Then
            Return (0, "", "")
        End If
        Dim up = n.ToUpperInvariant()
        ' Tokens are checked in table order and the first one contained in the code wins. The
        ' hyphens around each token mean a code that ends in "UT" with no trailing hyphen does not
        ' match.
        For Each t In TokensEndCodigo
            If up.Contains(t.Token) Then
                Return (t.IdEnd, t.Cod, t.Token)
            End If
        Next
        Return (0, "", "")
    End Function

    ''' <summary>
    ''' Gives the same id-to-code pairs as the token table. Any id not listed returns an empty
    ''' string.
    ''' </summary>
    Public Shared Function CodEndPorId(idEnd As Integer) As String
        Select Case idEnd
            Case 7
                Return "PM"
            Case 8
                Return "UT"
            Case 3
                Return "Rx"
            Case 5
                Return "LP_Final"
            Case 9
                Return "PMI"
            Case 17
                Return "PWHT"
            Case 10
                Return "Ferrita"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>Por qué: el tipo END del informe se deduce del código (token estático).</summary>
    Private Shared Sub InferirTipoEndEstatico(res As PorcentajeEndInformePdfScan.Resultado)
        ' A result without a code is left untouched.
        If res Is Nothing OrElse res.CodInforme = "" Then
            Return
        End If
        Dim inf = InferirTipoEndDesdeCodigo(res.CodInforme)
        If inf.IdEnd > 0 Then
            res.IdEnd = inf.IdEnd
            res.CodEnd = inf.Cod
        End If
    End Sub

    ''' <summary>Por qué: el tipo END del informe se deduce del código (y contexto).</summary>
    Private Shared Sub InferirTipoEndDesdePatrones(patrones As List(Of PatronAprendido), res As PorcentajeEndInformePdfScan.Resultado, idAsunto As Integer, idEndContexto As Integer)
        ' Only a non-null result is needed. An empty code can still match through the context END.
        If res Is Nothing Then
            Return
        End If
        Dim bestEnd As Integer = 0
        Dim bestEndCod As String = ""
        Dim bestP As Integer = 0
        ' Patterns are scoped by the laboratory already resolved in res, so this must run after
        ' the laboratory step in AplicarPatrones.
        For Each p In patrones.Where(Function(x) x.TipoPatron = "END_TOKEN" AndAlso PatronAplica(x, idAsunto, idEndContexto, res.IdLaboratorio))
            If p.Clave = "" Then
                Continue For
            End If
            ' Stored END keys come from the uppercase token table, so the code is uppercased
            ' before the substring test.
            Dim matched As Boolean = (res.CodInforme <> "" AndAlso res.CodInforme.ToUpperInvariant().Contains(p.Clave))
            ' Even without a token in the code, a pattern whose learned END equals the context END
            ' matches, which lets strong patterns for that END take part.
            If Not matched AndAlso idEndContexto > 0 AndAlso p.ValorInt = idEndContexto Then
                matched = True
            End If
            ' The highest peso wins with a strict comparison. A value of 0 falls back to the
            ' pattern's own IdEnd scope.
            If matched AndAlso p.Peso > bestP Then
                bestEnd = If(p.ValorInt > 0, p.ValorInt, p.IdEnd)
                bestEndCod = If(p.ValorTxt, CodEndPorId(bestEnd))
                bestP = p.Peso
            End If
        Next
        If bestEnd > 0 Then
            res.IdEnd = bestEnd
            res.CodEnd = bestEndCod
        End If
    End Sub

    ''' <summary>
    ''' Zero on either side acts as a wildcard. Example: a pattern with laboratory 4 passes when the
    ''' caller passes 0 or 4 and fails when it passes 6. The same rule holds for subject and END.
    ''' </summary>
    Private Shared Function PatronAplica(p As PatronAprendido, idAsunto As Integer, idEnd As Integer, idLab As Integer) As Boolean
        If p Is Nothing Then
            Return False
        End If
        If p.IdAsunto > 0 AndAlso idAsunto > 0 AndAlso p.IdAsunto <> idAsunto Then
            Return False
        End If
        If p.IdEnd > 0 AndAlso idEnd > 0 AndAlso p.IdEnd <> idEnd Then
            Return False
        End If
        If p.IdLaboratorio > 0 AndAlso idLab > 0 AndAlso p.IdLaboratorio <> idLab Then
            Return False
        End If
        Return True
    End Function

    Private Shared Function CargarPatrones(funciones As Funciones) As List(Of PatronAprendido)
        SyncLock SyncCache
            ' A list younger than 300 seconds is returned as is. The query itself runs outside the
            ' lock, so two threads that arrive at once may both query, and the last one to store
            ' wins.
            If _cachePatrones IsNot Nothing AndAlso (DateTime.UtcNow - _cacheCargadoUtc).TotalSeconds < CacheSegundos Then
                Return _cachePatrones
            End If
        End SyncLock

        Dim lista As New List(Of PatronAprendido)()
        Try
            ' Reads at most 500 active patterns, ordered by peso and then aciertos descending.
            ' Every "first/strictly greater wins" rule above depends on this order. IFNULL turns
            ' NULL scope columns into 0, the wildcard that PatronAplica expects.
            Dim tb = funciones.Consulta_datatable("SELECT id_patron, tipo_patron, clave, IFNULL(valor_int,0) AS valor_int, IFNULL(valor_txt,'') AS valor_txt, IFNULL(id_laboratorio,0) AS id_laboratorio, IFNULL(id_end,0) AS id_end, peso, IFNULL(id_asunto,0) AS id_asunto FROM DodoM_pe_informe_pdf_patron WHERE activo = 1 ORDER BY peso DESC, aciertos DESC LIMIT 500")
            If tb Is Nothing Then
                ' A null table returns an empty list without caching it, so the next call queries
                ' again.
                Return lista
            End If
            For Each dr As DataRow In tb.Rows
                lista.Add(New PatronAprendido() With {
                    .IdPatron = Convert.ToInt64(dr("id_patron"), CultureInfo.InvariantCulture),
                    .TipoPatron = Convert.ToString(dr("tipo_patron"), CultureInfo.InvariantCulture).Trim(),
                    .Clave = Convert.ToString(dr("clave"), CultureInfo.InvariantCulture).Trim(),
                    .ValorInt = Convert.ToInt32(dr("valor_int"), CultureInfo.InvariantCulture),
                    .ValorTxt = Convert.ToString(dr("valor_txt"), CultureInfo.InvariantCulture).Trim(),
                    .IdLaboratorio = Convert.ToInt32(dr("id_laboratorio"), CultureInfo.InvariantCulture),
                    .IdEnd = Convert.ToInt32(dr("id_end"), CultureInfo.InvariantCulture),
                    .Peso = Convert.ToInt32(dr("peso"), CultureInfo.InvariantCulture),
                    .IdAsunto = Convert.ToInt32(dr("id_asunto"), CultureInfo.InvariantCulture)
                })
            Next
        Catch
            ' On a read or conversion error the list is emptied. That empty list is then cached,
            ' so no learned patterns apply until it expires or is invalidated.
            lista.Clear()
        End Try

        SyncLock SyncCache
            _cachePatrones = lista
            _cacheCargadoUtc = DateTime.UtcNow
        End SyncLock
        Return lista
    End Function

    ''' <summary>
    ''' Forces the next CargarPatrones call to query the database.
    ''' </summary>
    Private Shared Sub InvalidarCache()
        SyncLock SyncCache
            _cachePatrones = Nothing
            _cacheCargadoUtc = DateTime.MinValue
        End SyncLock
    End Sub

    ''' <summary>Por qué: refuerza aciertos o crea patrones nuevos sin hacer matching dinámico por lenguaje natural.</summary>
    Private Shared Sub ReforzarPatron(funciones As Funciones, authId As String, tipo As String, clave As String, valorInt As Integer, valorTxt As String, idLab As Integer, idEnd As Integer, idAsunto As Integer, acierto As Boolean)
        ' An empty key never creates a pattern.
        If funciones Is Nothing OrElse clave = "" Then
            Return
        End If
        clave = clave.Trim()
        ' Keys are cut to 250 characters. The lookup and the insert both use this cut key, so long
        ' anchors still find their existing row.
        If clave.Length > 250 Then
            clave = clave.Substring(0, 250)
        End If
        ' An existing pattern must match exactly on type, key and all three scopes. Zero arguments
        ' match NULL columns through IFNULL, so a pattern with no laboratory is separate from one
        ' tied to a laboratory.
        Dim idPatron = funciones.Consulta_string("SELECT id_patron FROM DodoM_pe_informe_pdf_patron WHERE activo = 1 AND tipo_patron = '" & EscSql(tipo) & "' AND clave = '" & EscSql(clave) & "' AND IFNULL(id_laboratorio,0) = " & idLab.ToString(CultureInfo.InvariantCulture) & " AND IFNULL(id_end,0) = " & idEnd.ToString(CultureInfo.InvariantCulture) & " AND IFNULL(id_asunto,0) = " & idAsunto.ToString(CultureInfo.InvariantCulture) & " LIMIT 1", "id_patron")
        Dim incremento As Integer = If(acierto, 5, 8)
        If idPatron <> "" Then
            ' Peso is capped at 100 by LEAST. Example: 97 plus 5 becomes 100. The aciertos count
            ' and its timestamp advance whether or not the case was a hit.
            funciones.ejecutar_update("UPDATE DodoM_pe_informe_pdf_patron SET peso = LEAST(100, peso + " & incremento.ToString(CultureInfo.InvariantCulture) & "), aciertos = aciertos + 1, f_ultimo_acierto = NOW() WHERE id_patron = " & idPatron)
        Else
            Dim tbPt As New DataTable()
            tbPt.Columns.Add("tipo_patron")
            tbPt.Columns.Add("clave")
            tbPt.Columns.Add("valor_int")
            tbPt.Columns.Add("valor_txt")
            tbPt.Columns.Add("id_laboratorio")
            tbPt.Columns.Add("id_end")
            tbPt.Columns.Add("peso")
            tbPt.Columns.Add("aciertos")
            tbPt.Columns.Add("id_asunto")
            tbPt.Columns.Add("activo")
            tbPt.Columns.Add("e_crear")
            tbPt.Columns.Add("f_crear")
            ' A new pattern starts with peso 20 when it was a hit and 12 otherwise, with aciertos
            ' at 1. Values and scopes that are zero or empty are stored as NULL.
            tbPt.Rows.Add(tipo, clave, If(valorInt > 0, CType(valorInt, Object), CType(DBNull.Value, Object)), If(valorTxt <> "", CType(valorTxt, Object), CType(DBNull.Value, Object)), If(idLab > 0, CType(idLab, Object), CType(DBNull.Value, Object)), If(idEnd > 0, CType(idEnd, Object), CType(DBNull.Value, Object)), If(acierto, 20, 12), 1, If(idAsunto > 0, CType(idAsunto, Object), CType(DBNull.Value, Object)), 1, authId, CType(Now, DateTime))
            funciones.insert_tabla(tbPt, "DodoM_pe_informe_pdf_patron")
        End If
    End Sub

    ''' <summary>Toma el texto que rodea al nombre/abreviatura de laboratorio en el PDF.</summary>
    Private Shared Function ExtraerAnclaLaboratorio(texto As String, idLab As Integer) As String
        ' The label comes from the fixed id catalogue. Ids not in it give an empty string, so no
        ' anchor is learned for them.
        Dim nombre = NombreLaboratorioPorId(idLab)
        If nombre = "" OrElse texto = "" Then
            Return ""
        End If
        Dim norm = PorcentajeEndInformePdfScan.NormalizarParaBusquedaPublica(texto)
        Dim candidate = PorcentajeEndInformePdfScan.NormalizarParaBusquedaPublica(nombre)
        If candidate = "" Then
            Return ""
        End If
        Dim idx = norm.IndexOf(candidate, StringComparison.Ordinal)
        ' When the full label is absent, each space- or hyphen-separated word of at least 4
        ' normalized characters is tried. The first one found sets the position.
        If idx < 0 Then
            ' Probar por palabras significativas de la entidad.
            For Each w In nombre.Split(New Char() {" "c, "-"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim ww = PorcentajeEndInformePdfScan.NormalizarParaBusquedaPublica(w)
                If ww.Length < 4 Then
                    Continue For
                End If
                idx = norm.IndexOf(ww, StringComparison.Ordinal)
                If idx >= 0 Then
                    candidate = ww
                    Exit For
                End If
            Next
        End If
        If idx < 0 Then
            Return ""
        End If
        ' Takes up to 24 characters before the match and 48 in total. Example: a match at position
        ' 100 gives characters 76 to 123. A match at position 10 starts at 0.
        Dim inicio As Integer = Math.Max(0, idx - 24)
        Return norm.Substring(inicio, Math.Min(48, norm.Length - inicio)).Trim()
    End Function

    ''' <summary>Por qué: una ancla de fecha "fecha prueba" sirve si la fecha confirmada cae cerca.</summary>
    Private Shared Function ExtraerAnclaFecha(texto As String, fecha As Date) As String
        If texto = "" Then
            Return ""
        End If
        Dim norm = PorcentajeEndInformePdfScan.NormalizarParaBusquedaPublica(texto)
        ' The confirmed date is searched in three renderings. For each one, the dotted form
        ' (slashes replaced by dots) is tried before the slash form. The ISO form has no slashes,
        ' so both tries are the same.
        Dim formatos = {
        fecha.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture),
        fecha.ToString("d/M/yyyy", CultureInfo.InvariantCulture),
        fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    }
        For Each fmt In formatos
            Dim alt = fmt.Replace("/"c, "."c)
            Dim idx = norm.IndexOf(alt, StringComparison.Ordinal)
            If idx < 0 Then
                idx = norm.IndexOf(fmt, StringComparison.Ordinal)
            End If
            If idx >= 0 Then
                ' The anchor is up to 56 characters starting 28 before the date, so it includes
                ' the surrounding label and the date text itself.
                Dim inicio As Integer = Math.Max(0, idx - 28)
                Return norm.Substring(inicio, Math.Min(56, norm.Length - inicio)).Trim()
            End If
        Next
        Return ""
    End Function

    ''' <summary>Por qué: una ancla de fecha se enriquece de la fecha textual más cercana a ella.</summary>
    Private Shared Function ExtraerFechaTrasAncla(texto As String, upper As String, ancla As String) As Date?
        If texto = "" OrElse ancla = "" Then
            Return Nothing
        End If
        ' The position found in upper is used to cut texto. This relies on upper being texto
        ' uppercased with the same length and positions.
        Dim idx = upper.IndexOf(ancla, StringComparison.Ordinal)
        If idx < 0 Then
            Return Nothing
        End If
        ' Only the 120 characters starting at the anchor are searched, so a date further away is
        ' missed.
        Dim vent = texto.Substring(idx, Math.Min(120, texto.Length - idx))
        ' Numeric day-month-year or year-month-day forms with / - or . separators are tried first.
        ' After that, a spelled "d de month de yyyy" form is accepted.
        Dim m = Regex.Match(vent, "(\d{1,2}[/\-\.]\d{1,2}[/\-\.]\d{2,4}|\d{4}[/\-\.]\d{2}[/\-\.]\d{2})")
        If Not m.Success Then
            m = Regex.Match(vent, "(\d{1,2}\s+de\s+[A-Za-záéíóúàâãçÁÉÍÓÚÀÂÃÇ]+\s+de\s+\d{4})", RegexOptions.IgnoreCase)
        End If
        If Not m.Success Then
            Return Nothing
        End If
        Return PorcentajeEndInformePdfScan.ParsearFechaFlexiblePublica(m.Groups(1).Value)
    End Function

    ''' <summary>Por qué: el prefijo se liga al laboratorio sin hardcodear qué código lleva.</summary>
    Private Shared Function ExtraerPrefijoCodInforme(cod As String) As String
        ' Example: "14-21-82216-UT-03" becomes "14-21-82216-". A two-part code "AB-12" becomes
        ' "AB-12-". A code with no hyphen is returned whole.
        Dim n = NormalizarCod(cod)
        If n = "" Then
            Return ""
        End If
        Dim sp = n.Split("-"c)
        ' Hasta las tres primeras partes del código (ej: 14-21-82216-).
        If sp.Length >= 3 Then
            Return sp(0) & "-" & sp(1) & "-" & sp(2) & "-"
        End If
        If sp.Length >= 2 Then
            Return sp(0) & "-" & sp(1) & "-"
        End If
        Return n
    End Function

    ''' <summary>
    ''' Only ordinary spaces are removed. Other whitespace inside the code is kept.
    ''' </summary>
    Private Shared Function NormalizarCod(cod As String) As String
        Return If(cod, "").Trim().Replace(" ", "")
    End Function

    ''' <summary>Por qué: las anclas de laboratorio en catálogo deben coincidir con la nomenclatura usada en informes.</summary>
    Private Shared Function NombreLaboratorioPorId(idLab As Integer) As String
        ' Maps laboratory ids to the label searched for in the normalized text. Unlisted ids, such
        ' as 9 and 13, return an empty string.
        Select Case idLab
            Case 1 : Return "SGS"
            Case 2 : Return "CUALICONTROL"
            Case 3 : Return "ISQ"
            Case 4 : Return "EQS KIWA"
            Case 5 : Return "APAVE"
            Case 6 : Return "SCI"
            Case 7 : Return "END TECNOLOGIA"
            Case 8 : Return "OCA GLOBAL"
            Case 10 : Return "SOLVIREL"
            Case 11 : Return "TUV AUSTRIA IBERIA"
            Case 12 : Return "BUREAU VERITAS PORTUGAL"
            Case 14 : Return "QUALEND"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Returns 32 lowercase hex characters, or an empty string when the path is blank, missing or
    ''' unreadable.
    ''' </summary>
    Private Shared Function Md5Archivo(ruta As String) As String
        If String.IsNullOrWhiteSpace(ruta) OrElse Not File.Exists(ruta) Then
            Return ""
        End If
        Try
            Using hasher = MD5.Create()
                Using fs = File.OpenRead(ruta)
                    Return BitConverter.ToString(hasher.ComputeHash(fs)).Replace("-", "").ToLowerInvariant()
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Shared Function RecortarTexto(texto As String, maxLen As Integer) As String
        ' CR and LF each become a space before trimming and cutting. Example: a 2500-character
        ' sample keeps its first 1900 characters.
        Dim s = If(texto, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        If s.Length <= maxLen Then
            Return s
        End If
        Return s.Substring(0, maxLen)
    End Function

    Private Shared Function EscSql(s As String) As String
        ' Doubles backslashes and single quotes so values can be placed inside quoted SQL literals
        ' in the lookup query.
        Return If(s, "").Replace("\", "\\").Replace("'", "''")
    End Function

    ''' <summary>
    ''' In-memory copy of one pattern row. Scope and value fields hold 0 or an empty string where
    ''' the column was NULL.
    ''' </summary>
    Private NotInheritable Class PatronAprendido
        Public Property IdPatron As Long
        Public Property TipoPatron As String = ""
        Public Property Clave As String = ""
        Public Property ValorInt As Integer
        Public Property ValorTxt As String = ""
        Public Property IdLaboratorio As Integer
        Public Property IdEnd As Integer
        Public Property Peso As Integer
        Public Property IdAsunto As Integer
    End Class

    Private Structure TokenEnd
        Public IdEnd As Integer
        Public CodEnd As String
    End Structure

End Class
