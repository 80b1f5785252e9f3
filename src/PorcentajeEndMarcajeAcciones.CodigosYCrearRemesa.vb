' Builds, parses and checks the codes of END remittances ("remesas"), creates remittance rows with
' their characteristic rows, and keeps a union's radiography technique in step after marking.
' CrearRemesaEnd is the main entry point: it validates the lab and window, picks the code, rejects
' duplicates, inserts the row, then writes characteristics, the general flag, the header technique
' and the lab inspectors. Non-general codes come from NormalizarCodRemesaCnd, GenerarCodRemesaCnd
' and SiguienteCorrelativoRemesaCnd, in that order. The next correlative is derived from existing
' codes that ExtraerCorrelativoRemesaCnd can parse, so the code format and the parser must stay in
' step. The Sql* helpers return SQL fragments for other queries, and the EstadoUi* predicates gate
' UI actions by row state.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports DocumentFormat.OpenXml.Drawing.Diagrams
Imports DocumentFormat.OpenXml.Wordprocessing
Imports JalnoVio.Funciones

Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>
    ''' Soft-deletes the required-END record that links this union and END. It returns without
    ''' change if the record id doesn't resolve to a positive value, if existe_end_requerido_r_i
    ''' reports it, or if authId isn't a whole number.
    ''' </summary>
    Private Sub DesmarcarEndUnionSinRemesa(funciones As Funciones, authId As String, idUnion As Integer, idEnd As Integer)
        If funciones Is Nothing OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return
        Dim idEndReq As Integer = funciones.id_end_requerido(idUnion, idEnd)
        If idEndReq <= 0 Then Return
        If funciones.existe_end_requerido_r_i(0, idEndReq) Then Return
        Dim authIdNum As Long
        ' Parsing authId as a Long means a blank or non-numeric id aborts the delete, so
        ' e_eliminar is only ever written as a number.
        If Not Long.TryParse(If(authId, "").Trim(), System.Globalization.NumberStyles.Integer,
                             System.Globalization.CultureInfo.InvariantCulture, authIdNum) Then Return
        ' The f_eliminar IS NULL condition makes a repeated call a no-op, so the first deletion
        ' stamp is kept.
        funciones.ejecutar_update(
            "UPDATE gstpr_wm_end_requeridos SET f_eliminar = NOW(), e_eliminar = " & authIdNum.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " WHERE f_eliminar IS NULL AND id_end_requerido = " & idEndReq.ToString(System.Globalization.CultureInfo.InvariantCulture))
    End Sub

    Private Sub DesmarcarEndContrarioUtRxAlMarcar(funciones As Funciones, authId As String, idUnion As Integer, idEndMarcado As Integer)
        ' Al marcar Rx no se borra el UT activo.
    End Sub

    ''' <summary>
    ''' Acts only when the marked END's code is in the Rx family. It reads the union's effective
    ''' technique and writes it both to the required rows and to the cached union technique, so the
    ''' two agree.
    ''' </summary>
    Private Sub SyncTecnicaRxTrasMarcar(funciones As Funciones, idUnion As Integer, idEnd As Integer, authId As String)
        If funciones Is Nothing OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return
        Dim codEnd As String = CodEndPorIdMarcaje(funciones, idEnd)
        If Not PorcentajeEndLiberacionConsultas.EsEndFamiliaRxPublico(codEnd) Then Return
        Dim tecEfectiva As String
        Try
            tecEfectiva = ConsultarTecnicaEfectivaUnion(funciones, idUnion)
        Catch
            ' Without a reliable read the stored technique is left as it is.
            Return
        End Try
        ' Guards against an empty result, falling back to Rx as the other technique readers here
        ' do.
        If tecEfectiva = "" Then tecEfectiva = "Rx"
        PorcentajeEndTecnicaRx.SyncTecnicaRequeridosUnion(funciones, idUnion, tecEfectiva)
        PorcentajeEndTecnicaRx.PatchCacheTecnicaUnion(funciones, idUnion, tecEfectiva)
    End Sub

    ''' <summary>
    ''' Reads tecnica_efectiva for the union. A non-blank value is passed through NormalizarTecnica,
    ''' and a missing row or blank value gives "Rx". Query exceptions are not caught here.
    ''' </summary>
    Private Function ConsultarTecnicaEfectivaUnion(funciones As Funciones, idUnion As Integer) As String
        ' Query errors propagate to the caller.
        Dim tec As String = funciones.Consulta_string(
            "SELECT tecnica_efectiva FROM DodoM_wm_union_tecnica_rx WHERE id_union = " & idUnion.ToString(
                System.Globalization.CultureInfo.InvariantCulture), "tecnica_efectiva")
        If Not String.IsNullOrWhiteSpace(tec) Then Return PorcentajeEndTecnicaRx.NormalizarTecnica(tec)
        Return "Rx"
    End Function

    ''' <summary>
    ''' Tolerant reader: invalid arguments or any query exception give "Rx". SyncTecnicaRxTrasMarcar
    ''' instead skips the sync when the read fails, so it does not write this default.
    ''' </summary>
    Friend Function LeerTecnicaEfectivaUnion(funciones As Funciones, idUnion As Integer) As String
        If funciones Is Nothing OrElse idUnion <= 0 Then Return "Rx"
        Try
            Return ConsultarTecnicaEfectivaUnion(funciones, idUnion)
        Catch
        End Try
        Return "Rx"
    End Function

    ''' <summary>
    ''' Returns a SQL boolean for the given table alias, which is inserted verbatim. It is true when
    ''' is_general is null or '0', or when an active characteristic row of type CarRemesaLaboratorio
    ''' has id_valor &gt; 0. With alias "r" the expression reads "(IFNULL(r.is_general, '0') = '0'
    ''' OR EXISTS (...))".
    ''' </summary>
    Public Function SqlEsRemesaLaboratorio(aliasRemesa As String) As String
        Return "(IFNULL(" & aliasRemesa & ".is_general, '0') = '0'" & vbCrLf &
            "        OR EXISTS (SELECT 1 FROM gstpr_wm_datos_caracteristicas_end_remesa lb" & vbCrLf &
            "                   WHERE lb.id_end_remesa = " & aliasRemesa & ".id_end_remesa" & vbCrLf &
            "                     AND lb.id_caracteristica = " & CarRemesaLaboratorio.ToString(System.Globalization.CultureInfo.InvariantCulture) & vbCrLf &
            "                     AND lb.f_eliminar IS NULL AND IFNULL(lb.id_valor, 0) > 0))"
    End Function

    ''' <summary>
    ''' The outer parentheses in SqlEsRemesaLaboratorio make NOT apply to the whole OR, not just to
    ''' its first term.
    ''' </summary>
    Public Function SqlEsRemesaSoloMarcada(aliasRemesa As String) As String
        Return "NOT " & SqlEsRemesaLaboratorio(aliasRemesa)
    End Function

    ''' <summary>
    ''' Delegates to PorcentajeEndRemesaInspectores.EsRemesaGeneral, keyed only by the remittance
    ''' id.
    ''' </summary>
    Public Function EsRemesaGeneral(funciones As Funciones, idRemesa As Integer) As Boolean
        Return PorcentajeEndRemesaInspectores.EsRemesaGeneral(idRemesa)
    End Function

    ''' <summary>
    ''' Builds a readable, space-separated code: upper-cased technician, lab, date as dd-MM-yy, then
    ''' window. Blank parts are dropped. For example, technician " ana ", lab "L1" and window "M"
    ''' give "ANA L1 &lt;dd-MM-yy&gt; M".
    ''' </summary>
    Public Function GenerarCodRemesa(nombreTecnico As String, laboratorio As String, ventana As String, fecha As DateTime) As String
        Dim partes As New List(Of String)()
        If Not String.IsNullOrWhiteSpace(nombreTecnico) Then partes.Add(nombreTecnico.Trim().ToUpperInvariant())
        If Not String.IsNullOrWhiteSpace(laboratorio) Then partes.Add(laboratorio.Trim())
        partes.Add(fecha.ToString("dd-MM-yy", System.Globalization.CultureInfo.InvariantCulture))
        If Not String.IsNullOrWhiteSpace(ventana) Then partes.Add(ventana.Trim())
        Return String.Join(" ", partes).Trim()
    End Function

    ''' <summary>
    ''' Lists the active remittances of a subject as id/cod pairs, ordered by code text descending.
    ''' Unless incluirCerradas is set, HAVING keeps remittances with no active r_i rows, or with at
    ''' least one r_i row still lacking id_end_informe. For an empty remittance the LEFT JOIN yields
    ''' one all-null row, and COUNT of that column is 0, so it passes.
    ''' </summary>
    Private Function SqlRemesasAbiertasBase(idAsunto As Integer, Optional incluirCerradas As Boolean = False) As String
        Dim havingCerradas As String = If(incluirCerradas, "", "HAVING COUNT(ri.id_end_requerido_r_i) = 0 " &
            "    OR SUM(CASE WHEN ri.id_end_informe IS NULL THEN 1 ELSE 0 END) > 0 ")
        Return "SELECT r.id_end_remesa AS id, r.cod_end_remesa AS cod " &
               "FROM gstpr_wm_end_remesas r " &
               "LEFT JOIN gstpr_wm_end_requeridos_r_i ri " &
               "  ON ri.id_end_remesa = r.id_end_remesa AND ri.f_eliminar IS NULL " &
               "WHERE r.f_eliminar IS NULL AND r.id_asunto = " & idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " &
               "GROUP BY r.id_end_remesa, r.cod_end_remesa " & havingCerradas &
               "ORDER BY r.cod_end_remesa DESC"
    End Function


    ''' <summary>
    ''' Returns a LEFT JOIN that exposes car_val, the campoValor column (inserted verbatim, e.g.
    ''' valor or id_valor) of the highest-id active characteristic row of the given type for each
    ''' remittance. The join uses aliasTabla and idRemesaExpr. The outer select needs no f_eliminar
    ''' filter because id_max is taken only from active rows.
    ''' </summary>
    Private Function SqlJoinUltimaCaracteristicaRemesa(aliasTabla As String, idCaracteristica As Integer, campoValor As String,
                                                       Optional idRemesaExpr As String = "r.id_end_remesa") As String
        Return "LEFT JOIN (" &
               "SELECT d.id_end_remesa, d." & campoValor & " AS car_val " &
               "FROM gstpr_wm_datos_caracteristicas_end_remesa d " &
               "INNER JOIN (SELECT id_end_remesa, MAX(id_datos_caracteristicas_end_remesa) AS id_max " &
               "FROM gstpr_wm_datos_caracteristicas_end_remesa WHERE f_eliminar IS NULL AND id_caracteristica = " & idCaracteristica.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " &
               "GROUP BY id_end_remesa) mx ON mx.id_max = d.id_datos_caracteristicas_end_remesa" &
               ") " & aliasTabla & " ON " & aliasTabla & ".id_end_remesa = " & idRemesaExpr & " "
    End Function

    ''' <summary>
    ''' Next CND correlative for a subject. It takes the largest number found in existing codes,
    ''' raises it to at least the reserved floor minus one, and adds one. Invalid arguments return
    ''' 1200 without querying.
    ''' </summary>
    Public Function SiguienteCorrelativoRemesaCnd(funciones As Funciones, idAsunto As Integer) As Integer
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return 1200

        Dim mayorCnd As Integer = 0
        Dim mayorReservaCampo As Integer
        ' Values above five digits are excluded from the SQL maximum, which matches the 1..99999
        ' range ExtraerCorrelativoRemesaCnd accepts after a CND token.
        Const maxCorrelativoCnd As Integer = 99999

        ' Takes the text after the last 'CND_' up to the next '_' and casts it unsigned. For
        ' example, "CND_1234_RX_AB_xxxxxx" yields 1234. The ESCAPE clause makes the underscore in
        ' the LIKE pattern literal.
        Dim maxStr As String = funciones.Consulta_string(
            "SELECT MAX(CAST(SUBSTRING_INDEX(SUBSTRING_INDEX(cod_end_remesa, 'CND_', -1), '_', 1) AS UNSIGNED)) AS mx " &
            "FROM gstpr_wm_end_remesas " &
            "WHERE f_eliminar IS NULL AND id_asunto = " & idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " AND UPPER(cod_end_remesa) LIKE '%CND\\_%' ESCAPE '\\' " &
            "AND CAST(SUBSTRING_INDEX(SUBSTRING_INDEX(cod_end_remesa, 'CND_', -1), '_', 1) AS UNSIGNED) <= " &
            maxCorrelativoCnd.ToString(System.Globalization.CultureInfo.InvariantCulture),
            "mx")

        ' When no code matches, MAX returns NULL. That text fails to parse, so the maximum becomes
        ' 0.
        If Not Integer.TryParse(If(maxStr, ""), System.Globalization.NumberStyles.Integer,
                                System.Globalization.CultureInfo.InvariantCulture, mayorCnd) Then
            mayorCnd = 0
        End If

        ' Only when no CND_ code gave a number are codes without "CND_" scanned, such as the
        ' "CND1234..." form, which the parser reads by position.
        If mayorCnd <= 0 Then
            Dim dtLegacy As DataTable = funciones.Consulta_datatable(
                "SELECT cod_end_remesa FROM gstpr_wm_end_remesas " &
                "WHERE f_eliminar IS NULL AND id_asunto = " & idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                " AND UPPER(cod_end_remesa) NOT LIKE '%CND\\_%' ESCAPE '\\'")
            If dtLegacy IsNot Nothing Then
                For Each row As DataRow In dtLegacy.Rows
                    Dim n As Integer = ExtraerCorrelativoRemesaCnd(Convert.ToString(row("cod_end_remesa"), System.Globalization.CultureInfo.InvariantCulture).Trim())
                    If n > mayorCnd Then mayorCnd = n
                Next
            End If
        End If

        ' Always rescans every code containing "CND" with the VB parser and keeps the larger
        ' value, so a format the SQL cast misreads can still raise the maximum.
        Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT cod_end_remesa FROM gstpr_wm_end_remesas " &
            "WHERE f_eliminar IS NULL AND id_asunto = " & idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture) &
            " AND UPPER(cod_end_remesa) LIKE '%CND%'")
        If dt IsNot Nothing Then
            For Each row As DataRow In dt.Rows
                Dim cod As String = Convert.ToString(row("cod_end_remesa"), System.Globalization.CultureInfo.InvariantCulture)
                Dim n As Integer = ExtraerCorrelativoRemesaCnd(cod)
                If n > mayorCnd Then mayorCnd = n
            Next
        End If

        ' Applies the reserved floor. If the found maximum is 5 and CorrelativoMinCndAsunto
        ' returns 1200, mayorCnd becomes 1199 and the result is 1200. If the maximum is 1300, the
        ' result is 1301.
        mayorReservaCampo = PorcentajeEndTecnicaRx.CorrelativoMinCndAsunto(funciones, idAsunto)
        If mayorCnd < mayorReservaCampo - 1 Then
            mayorCnd = mayorReservaCampo - 1
        End If

        Return mayorCnd + 1
    End Function

    ''' <summary>
    ''' Returns the correlative in a code, or 0. The code is split on '_', and the first "CND" token
    ''' (any case) followed by an integer in 1..99999 wins, so "cnd_0045_RX" gives 45. Otherwise it
    ''' falls back to reading four characters at a fixed position, with no range check.
    ''' </summary>
    Private Function ExtraerCorrelativoRemesaCnd(cod As String) As Integer
        Dim u As String = If(cod, "").Trim()
        If u.Length = 0 Then Return 0
        Dim partes As String() = u.Split("_"c)
        For i As Integer = 0 To partes.Length - 1
            If String.Equals(partes(i), "CND", StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < partes.Length Then
                Dim n As Integer = 0
                If Integer.TryParse(partes(i + 1), System.Globalization.NumberStyles.Integer,
                        System.Globalization.CultureInfo.InvariantCulture, n) AndAlso n > 0 AndAlso n <= 99999 Then
                    Return n
                End If
            End If
        Next
        ' Reached when the token after CND isn't a valid number. For example, "CND_1234X" fails
        ' the split parse, but Substring(4, 4) gives "1234", so the result is 1234. A failed parse
        ' leaves n at 0.
        If u.StartsWith("CND_", StringComparison.OrdinalIgnoreCase) AndAlso u.Length >= 8 Then
            Dim n As Integer = 0
            Integer.TryParse(u.Substring(4, 4), System.Globalization.NumberStyles.Integer,
                    System.Globalization.CultureInfo.InvariantCulture, n)
            Return n
        End If
        ' Prefix form without an underscore: "CND0123ABC" reads "0123" and gives 123.
        If u.StartsWith("CND", StringComparison.OrdinalIgnoreCase) AndAlso u.Length >= 7 Then
            Dim n As Integer = 0
            Integer.TryParse(u.Substring(3, 4), System.Globalization.NumberStyles.Integer,
                    System.Globalization.CultureInfo.InvariantCulture, n)
            Return n
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Any code from which a positive correlative can be read counts as CND.
    ''' </summary>
    Public Function EsCodRemesaCnd(cod As String) As Boolean
        Return ExtraerCorrelativoRemesaCnd(cod) > 0
    End Function

    ''' <summary>
    ''' Codes starting with "Generico_" (any case) are exempt from CND numbering.
    ''' </summary>
    Public Function EsCodRemesaExentoCnd(cod As String) As Boolean
        Return If(cod, "").Trim().StartsWith("Generico_", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A CND or exempt code is kept, only trimmed. Anything else, including blank, is replaced by a
    ''' freshly generated CND code, and the typed text is discarded. The location argument is passed
    ''' as "".
    ''' </summary>
    Public Function NormalizarCodRemesaCnd(funciones As Funciones, idAsunto As Integer, cod As String, idEnd As Integer, idLaboratorio As Integer, fecha As DateTime, Optional tecnicaRx As String = Nothing) As String
        Dim u As String = If(cod, "").Trim()
        If EsCodRemesaExentoCnd(u) OrElse EsCodRemesaCnd(u) Then Return u
        Return GenerarCodRemesaCnd(funciones, idAsunto, idEnd, idLaboratorio, fecha, "", tecnicaRx)
    End Function

    ''' <summary>Abreviatura técnica de dos letras en mayúsculas.</summary>
    Public Function NormalizarAbreviatura2(valor As String, Optional fallback As String = "XX") As String
        ' Examples: "rx" gives "RX"; "r" gives "RX" after X padding; a blank value with fallback
        ' "ut" gives "UT"; both blank gives "XX".
        Dim u As String = If(valor, "").Trim().ToUpperInvariant()
        If u.Length >= 2 Then Return u.Substring(0, 2)
        If u.Length = 1 Then Return u & "X"
        Dim fb As String = If(fallback, "XX").Trim().ToUpperInvariant()
        If fb.Length >= 2 Then Return fb.Substring(0, 2)
        If fb.Length = 1 Then Return fb & "X"
        Return "XX"
    End Function

    ''' <summary>
    ''' Prefers the lab's abbreviation, sanitized and cut to LongitudMaxAbrevLaboratorio characters.
    ''' Otherwise it uses the first three characters of the sanitized name with hyphens removed, so
    ''' "Lab Norte" becomes "LAB-NORTE", then "LABNORTE", then "LAB". With no row, or with both
    ''' values blank, it returns "XX".
    ''' </summary>
    Public Function ObtenerAbreviaturaLaboratorio(funciones As Funciones, idLaboratorio As Integer) As String
        If funciones Is Nothing OrElse idLaboratorio <= 0 Then Return "XX"
        Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT IFNULL(abreviatura, '') AS abrev, IFNULL(laboratorio, '') AS nombre " &
            "FROM gstpr_calidad_laboratorios " &
            "WHERE id_laboratorio = " & idLaboratorio.ToString(System.Globalization.CultureInfo.InvariantCulture))
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return "XX"
        Dim sanear As String = SanearComponenteCodRemesa(Convert.ToString(dt.Rows(0)("abrev"), System.Globalization.CultureInfo.InvariantCulture))
        If sanear.Length > 0 Then
            If sanear.Length > LongitudMaxAbrevLaboratorio Then sanear = sanear.Substring(0, LongitudMaxAbrevLaboratorio)
            Return sanear
        End If
        Dim nom As String = SanearComponenteCodRemesa(Convert.ToString(dt.Rows(0)("nombre"), System.Globalization.CultureInfo.InvariantCulture)).Replace("-", "")
        If nom.Length = 0 Then Return "XX"
        If nom.Length > 3 Then nom = nom.Substring(0, 3)
        Return nom
    End Function

    ''' <summary>
    ''' Abreviatura de dos letras del ensayo (gstpr_wm_end.abreviatura/cod_end).
    ''' </summary>
    Public Function ObtenerAbreviaturaEnd(funciones As Funciones, idEnd As Integer) As String
        If funciones Is Nothing OrElse idEnd <= 0 Then Return "XX"
        ' The SQL prefers a non-blank abreviatura and falls back to cod_end.
        Dim u As String = funciones.Consulta_string(
            "SELECT IFNULL(NULLIF(TRIM(abreviatura), ''), IFNULL(TRIM(cod_end), '')) AS abrev " &
            "FROM gstpr_wm_end WHERE id_end = " & idEnd.ToString(System.Globalization.CultureInfo.InvariantCulture), "abrev")
        u = If(u, "").Trim().ToUpperInvariant()
        ' Keeps the first two upper-case characters and pads a single character with X, so "U"
        ' gives "UX".
        If u.Length >= 2 Then Return u.Substring(0, 2)
        If u.Length = 1 Then Return u & "X"
        If u.Length = 0 Then Return "XX"
        Return NormalizarAbreviatura2(u.Substring(0, Math.Min(2, u.Length)), u)
    End Function

    ''' <summary>
    ''' Builds "CND_&lt;correlative&gt;_&lt;token&gt;_&lt;lab&gt;_&lt;ddMMyy&gt;". With correlative
    ''' 1200, token RX and lab AB, that is "CND_1200_RX_AB_" followed by six date digits. The token
    ''' comes from cod_end (falling back to abreviatura) through TokenRemesaTecnicaOEnd with
    ''' tecnicaRx, and is "XX" when empty.
    ''' </summary>
    Public Function GenerarCodRemesaCnd(funciones As Funciones, idAsunto As Integer, idEnd As Integer, idLaboratorio As Integer,
            fecha As DateTime, ubicacionFs As String, Optional tecnicaRx As String = Nothing) As String
        Dim mayorReservaCampo As Integer = PorcentajeEndTecnicaRx.CorrelativoMinCndAsunto(funciones, idAsunto)
        Dim correlativo As Integer = Math.Max(SiguienteCorrelativoRemesaCnd(funciones, idAsunto), mayorReservaCampo)
        Dim labAbrev As String = ObtenerAbreviaturaLaboratorio(funciones, idLaboratorio)

        Dim componenteNombre As String = ""
        If funciones IsNot Nothing AndAlso idEnd > 0 Then
            componenteNombre = funciones.Consulta_string(
                "SELECT IFNULL(NULLIF(TRIM(cod_end), ''), IFNULL(TRIM(abreviatura), '')) AS c " &
                "FROM gstpr_wm_end WHERE id_end = " & idEnd.ToString(System.Globalization.CultureInfo.InvariantCulture), "c")
        End If
        ' Sanitizing turns underscores in the token into hyphens. This keeps the number as the
        ' part directly after "CND" when ExtraerCorrelativoRemesaCnd splits the code.
        Dim endToken As String = SanearComponenteCodRemesa(
            PorcentajeEndTecnicaRx.TokenRemesaTecnicaOEnd(componenteNombre, tecnicaRx))
        If endToken = "" Then
            endToken = "XX"
        End If

        Return "CND_" & correlativo.ToString(System.Globalization.CultureInfo.InvariantCulture) & "_" & endToken & "_" & labAbrev & "_" & fecha.ToString("ddMMyy", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Turns spaces and underscores into hyphens and upper-cases the result; null gives "". For
    ''' example, "lab x_1" gives "LAB-X-1".
    ''' </summary>
    Private Function SanearComponenteCodRemesa(valor As String) As String
        Return If(valor, "").Trim().Replace(" "c, "-"c).Replace("_"c, "-"c).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Normaliza a letra simple F (campo) o S (taller).
    ''' Acepta alias antiguos: C/Campo->F, T/Taller->S.
    ''' </summary>
    Public Function NormalizarUbicacionFs(valor As String) As String
        Dim u As String = If(valor, "").Trim().ToUpperInvariant()
        If u = "F" OrElse u = "C" OrElse u = "CAMPO" Then Return "F"
        If u = "S" OrElse u = "T" OrElse u = "TALLER" Then Return "S"
        ' Any other value, including blank, gives "". InsertarCaracteristicasRemesaMarcaje then
        ' writes no location row.
        Return ""
    End Function

    ' Si ya tiene código de remesa, permite cambiar o quitar remesa si aún no llegó a informe/liberado.
    Public Function EstadoUiPermiteCambiarRemesa(estado As String, Optional codRemesaVisible As String = "") As Boolean
        ' States are compared trimmed and lower-cased. Primary states always allow a change.
        ' Otherwise the row needs a visible code that is neither blank nor "0", and a state other
        ' than liberado or informe. So "marcado" with a CND code gives True, and "marcado" with
        ' "0" gives False.
        Dim e As String = If(estado, "").Trim().ToLowerInvariant()
        Dim primaria As Boolean = (e = "remesa" OrElse e = "n_a_sin_informe" OrElse e = "ok_sin_informe" OrElse
                e = "informe_rechazado" OrElse e = "rechazado")
        If primaria Then Return True
        Dim cod As String = If(codRemesaVisible, "").Trim()
        If cod <> "" AndAlso cod <> "0" Then
            Return e <> "liberado" AndAlso e <> "informe"
        End If
        Return False
    End Function

    ' Sacar de remesa: ya en remesa (o estado primario con cod); excluye ya inspeccionado/liberado.
    Public Function EstadoUiPermiteSacarDeRemesa(estado As String, Optional codRemesaVisible As String = "") As Boolean
        Dim e As String = If(estado, "").Trim().ToLowerInvariant()
        ' These four states block removal even when a code is visible. Otherwise any real code
        ' allows removal, and without a code only the "remesa" state does. So "rechazado" gives
        ' False with "" and True with a code.
        If e = "liberado" OrElse e = "informe" OrElse e = "sin_marcar" OrElse e = "marcado" Then Return False
        Dim cod As String = If(codRemesaVisible, "").Trim()
        If cod <> "" AndAlso cod <> "0" Then Return True
        Return e = "remesa"
    End Function

    ''' <summary>
    ''' Builds a one-row DataTable whose columns match the target table and passes it to
    ''' insert_tabla. e_crear is the current auth id and f_crear is the local Now(). A null valor is
    ''' stored as "". A non-positive remittance or characteristic id writes nothing.
    ''' </summary>
    Private Sub InsertarCaracteristicaRemesa(funciones As Funciones, idRemesa As Integer, idCaracteristica As Integer, idValor As Integer, valor As String)
        If funciones Is Nothing OrElse idRemesa <= 0 OrElse idCaracteristica <= 0 Then Return
        Dim dt As New DataTable()
        dt.Columns.Add("id_end_remesa")
        dt.Columns.Add("id_caracteristica")
        dt.Columns.Add("id_valor")
        dt.Columns.Add("valor")
        dt.Columns.Add("e_crear")
        dt.Columns.Add("f_crear")
        dt.Rows.Add(New Object() {idRemesa, idCaracteristica, idValor, If(valor, ""), funciones._auth_id, Now()})
        funciones.insert_tabla(dt, "gstpr_wm_datos_caracteristicas_end_remesa")
    End Sub

    Public Sub InsertarCaracteristicasRemesaMarcaje(funciones As Funciones, idRemesa As Integer,
            Optional tecnico As String = Nothing, Optional idEnd As Integer = 0, Optional ubicacionFs As String = Nothing,
            Optional codEmpleadoTecnico As Integer = 0)
        ' For the technician, an employee code is preferred as id_valor, and the short name is
        ' resolved when none is given. A name alone is stored with id_valor 0. The END goes into
        ' id_valor with empty text, and the location is written only as F or S. Rows are only
        ' added here, and SqlJoinUltimaCaracteristicaRemesa reads the highest-id row per type.
        If funciones Is Nothing OrElse idRemesa <= 0 Then Return
        Dim tec As String = If(tecnico, "").Trim()
        If codEmpleadoTecnico > 0 Then
            If tec.Length = 0 Then tec = PorcentajeEndAsuntoConsultas.ResolverNombreTecnicoCorto(codEmpleadoTecnico)
            InsertarCaracteristicaRemesa(funciones, idRemesa, CarRemesaTecnico, codEmpleadoTecnico, tec)
        ElseIf tec.Length > 0 Then
            InsertarCaracteristicaRemesa(funciones, idRemesa, CarRemesaTecnico, 0, tec)
        End If
        If idEnd > 0 Then InsertarCaracteristicaRemesa(funciones, idRemesa, CarRemesaIdEnd, idEnd, "")
        Dim fs As String = NormalizarUbicacionFs(ubicacionFs)
        If fs <> "" Then InsertarCaracteristicaRemesa(funciones, idRemesa, CarRemesaUbicacionFs, 0, fs)
    End Sub

    ' Crea remesa END; característica 92 con código de empleado (id_valor) y nombre en valor para UI.
    Public Function CrearRemesaEnd(funciones As Funciones, codRemesa As String, idLaboratorio As Integer, txtLaboratorio As String,
                                   fecha As Date, idVentana As Integer, txtVentana As String,
                                   Optional tecnico As String = Nothing, Optional idEnd As Integer = 0,
                                   Optional ubicacionFs As String = Nothing,
                                   Optional codEmpleadoTecnico As Integer = 0,
                                   Optional tecnicaRx As String = Nothing,
                                   Optional esGeneral As Boolean = False,
                                   Optional idsInspectoresLab As IEnumerable(Of Integer) = Nothing) _
        As (idRemesa As Integer, mensajeError As String, codRemesaCreado As String)

        ' Validation runs in this order: lab, window, then name. Each failure returns id 0 and a
        ' message; the third item carries the code whenever one has been chosen.
        If idLaboratorio <= 0 Then Return (0, "Seleccione un laboratorio.", "")
        If idVentana <= 0 Then Return (0, "Seleccione una ventana.", "")

        Dim codFinal As String
        ' A general remittance keeps the typed name as is. Any other remittance gets a CND code
        ' built from funciones._asunto.
        If esGeneral Then
            codFinal = If(codRemesa, "").Trim()
            If codFinal.Length = 0 Then Return (0, "Indique el nombre de la remesa.", "")
        Else
            ' Toda remesa nueva reserva correlativo CND (los legacy son solo histórico)
            codFinal = NormalizarCodRemesaCnd(funciones, funciones._asunto, codRemesa, idEnd, idLaboratorio, fecha, tecnicaRx)
            If codFinal.Length = 0 Then Return (0, "Indique el nombre de la remesa.", "")
        End If

        ' Checked before inserting, so a name clash returns the message and the clashing code
        ' without writing anything.
        If funciones.existe_end_remesa(codFinal, -1) Then
            Return (0, "Ya existe una remesa con ese nombre.", codFinal)
        End If

        Try
            ' The date is sent as yyyy-MM-dd text in the invariant culture.
            Dim idRemesa As Integer = funciones.insertar_en_remesas(
                codFinal, idLaboratorio, txtLaboratorio,
                fecha.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture),
                idVentana, txtVentana, idEnd, tecnicaRx, esGeneral)
            If idRemesa <= 0 Then Return (0, "No se pudo crear la remesa.", codFinal)

            InsertarCaracteristicasRemesaMarcaje(funciones, idRemesa, tecnico, idEnd, ubicacionFs, codEmpleadoTecnico)

            ' Failures while setting the general flag or the header technique are swallowed, so
            ' the remittance stays created without them. An exception from any other step after
            ' the insert returns id 0 with the exception text.
            If esGeneral Then
                Try
                    funciones.ejecutar_update(
                        "UPDATE gstpr_wm_end_remesas SET is_general = '1' WHERE id_end_remesa = " &
                        idRemesa.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND f_eliminar IS NULL")
                Catch
                End Try
            End If

            ' Respalda en cabecera de remesa la técnica del ensayo para cambios desde unión.
            Try
                Dim codEndCab As String = ""
                If idEnd > 0 Then codEndCab = funciones.Consulta_string(
                    "SELECT IFNULL(TRIM(cod_end),'') AS c FROM gstpr_wm_end WHERE id_end = " & idEnd.ToString(
                        System.Globalization.CultureInfo.InvariantCulture), "c")
                ' The technique is written when the END code is in the Rx family or the caller
                ' gave a technique. NormalizarTecnica is applied even to Nothing, and single
                ' quotes are doubled for the SQL literal.
                If PorcentajeEndLiberacionConsultas.EsEndFamiliaRxPublico(codEndCab) _
                   OrElse Not String.IsNullOrWhiteSpace(tecnicaRx) Then
                    Dim tecTabla As String = PorcentajeEndTecnicaRx.NormalizarTecnica(tecnicaRx)
                    funciones.ejecutar_update(
                        "UPDATE gstpr_wm_end_remesas SET tecnica_rx = '" & tecTabla.Replace("'", "''") &
                        "' WHERE id_end_remesa = " & idRemesa.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                        " AND f_eliminar IS NULL")
                End If
            Catch
            End Try

            ' Tabla hija: inspectores del LABORATORIO (no inspectores_externos).
            Dim advInsp As String = PorcentajeEndRemesaInspectores.GuardarInspectoresRemesa(idRemesa, idsInspectoresLab,
                If(funciones._auth_id, ""), esGeneral)
            ' Partial success: a real id comes back together with a warning. Callers must test
            ' idRemesa > 0 rather than a blank message.
            If Not String.IsNullOrWhiteSpace(advInsp) Then
                Return (idRemesa, "Remesa creada, pero no se guardaron inspectores: " & advInsp, codFinal)
            End If

            Return (idRemesa, "", codFinal)
        Catch ex As Exception
            Return (0, ex.Message, codFinal)
        End Try
    End Function

    ' Remesa creada hoy cuya característica 93 apunta al mismo ensayo.
    Private Function IdRemesaDelDiaPorEnd(funciones As Funciones, idAsunto As Integer, idEnd As Integer) As Integer
        ' Returns the newest remittance of the subject created today, by database date, that has
        ' an active CarRemesaIdEnd characteristic with id_valor equal to idEnd. Otherwise it
        ' returns 0.
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idEnd <= 0 Then Return 0
        Dim n As Integer
        Dim sql As String =
                "SELECT r.id_end_remesa " & _
                "FROM gstpr_wm_end_remesas r " & _
                "INNER JOIN gstpr_wm_datos_caracteristicas_end_remesa c " & _
                "  ON c.id_end_remesa = r.id_end_remesa AND c.f_eliminar IS NULL " & _
                "  AND c.id_caracteristica = " & CarRemesaIdEnd.ToString(System.Globalization.CultureInfo.InvariantCulture) & _
                "  AND c.id_valor = " & idEnd.ToString(System.Globalization.CultureInfo.InvariantCulture) & " " & _
                "WHERE r.f_eliminar IS NULL AND r.id_asunto = " & idAsunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & _
                "  AND DATE(r.f_crear) = CURDATE() " & _
                "ORDER BY r.id_end_remesa DESC LIMIT 1"
        If Integer.TryParse(If(funciones.Consulta_string(sql, "id_end_remesa"), ""), System.Globalization.NumberStyles.Integer,
                            System.Globalization.CultureInfo.InvariantCulture, n) Then Return n
        Return 0
    End Function

    ' Solo mismo END; si no hay, crea una nueva del día.
    Public Function AsegurarRemesaDiaEnd(funciones As Funciones, idAsunto As Integer, idEnd As Integer,
        idLaboratorio As Integer, txtLaboratorio As String) As (idRemesa As Integer, mensajeError As String)
        ' Reuses today's remittance for the same END, or creates one with an empty name (so a CND
        ' code is generated), today's date and the morning window, with no technician, location or
        ' technique. CrearRemesaEnd writes the CarRemesaIdEnd row when idEnd > 0, so a later call
        ' the same day finds it. With idEnd <= 0 a new remittance is always attempted.
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return (0, "Asunto no válido.")
        Dim idR As Integer = IdRemesaDelDiaPorEnd(funciones, idAsunto, idEnd)
        If idR > 0 Then Return (idR, "")
        Dim v = PorcentajeEndAsuntoConsultas.ResolverVentanaEndManana()
        Dim res = CrearRemesaEnd(funciones, "", idLaboratorio, txtLaboratorio, Date.Today, v.Item1, v.Item2, Nothing,
                                 idEnd, Nothing, 0, Nothing, False, Nothing)
        Return (res.idRemesa, res.mensajeError)
    End Function

    ''' <summary>
    ''' Returns the list that MapaEndPorAbreviatura holds for idEnd, without copying it. An unknown
    ''' or non-positive id gives a new empty list.
    ''' </summary>
    Public Function IdsEndMismaAbreviatura(funciones As Funciones, idEnd As Integer) As List(Of Integer)
        Dim lista As List(Of Integer) = Nothing
        If idEnd > 0 AndAlso MapaEndPorAbreviatura(funciones).TryGetValue(idEnd, lista) Then
            Return lista
        End If
        Return New List(Of Integer)()
    End Function

End Module
