' Maps free-form technique text and END codes to the two techniques (Rx and PAUT) and to the
' remittance tokens used for pivot debts. It stores each union's automatic, override and effective
' technique in DodoM_wm_union_tecnica_rx, one union at a time or in batches. It then copies the
' effective technique into requirement rows and the backlog cache. PatchCacheTecnicaUniones
' without an explicit technique reads tecnica_efectiva from that table, so it has to run after the
' technique is saved.
Imports System.Globalization

Public Module PorcentajeEndTecnicaRx
    Public Const TecnicaRx As String = "Rx"
    Public Const TecnicaPaut As String = "PAUT"
    ''' <summary>
    ''' Value returned by CorrelativoMinCndAsunto whenever no positive minimum is configured or the
    ''' lookup cannot run.
    ''' </summary>
    Public Const CorrelativoCndMinDefault As Integer = 1200
    Public Const CorrelativoCndMax As Integer = 99999

    Public Function NormalizarTecnica(ByVal valor As String) As String
        ' Null becomes empty, and the comparison ignores case and surrounding spaces, so " ut "
        ' and "Paut" both give PAUT. Anything else, including empty or unknown text, falls back to
        ' Rx.
        Dim v As String = If(valor, "").Trim().ToUpperInvariant()
        If v = TecnicaPaut OrElse v = "UT" Then Return TecnicaPaut
        Return TecnicaRx
    End Function

    Public Function EsTecnicaPaut(ByVal valor As String) As Boolean
        Return NormalizarTecnica(valor) = TecnicaPaut
    End Function

    ' Pivote y token de remesa: PAUT-ATT / PAUT-DTT cuando el END es Rx* y la técnica es PAUT.
    Public Function TokenRemesaTecnicaOEnd(ByVal codEnd As String, ByVal tecnicaRx As String) As String
        ' The trimmed code keeps its original casing for the pass-through return at the end, while
        ' the uppercase copy is used only for matching. For example, "rxAtt" with "ut" gives
        ' "PAUT-ATT", but "rxAtt" with "Rx" is returned as "rxAtt".
        Dim c As String = If(codEnd, "").Trim()
        Dim tec As String = NormalizarTecnica(tecnicaRx)
        Dim cod As String = c.ToUpperInvariant()

        If (cod = "RX" OrElse cod = "RXATT" OrElse cod = "RXDTT") AndAlso tec = TecnicaPaut Then
            If cod = "RXATT" Then
                Return "PAUT-ATT"
            ElseIf cod = "RXDTT" Then
                Return "PAUT-DTT"
            End If
            Return TecnicaPaut
        End If

        ' An empty END code still yields a token: PAUT for a PAUT technique, otherwise the literal
        ' "XX".
        If c = "" Then Return If(tec = TecnicaPaut, TecnicaPaut, "XX")

        Return c
    End Function

    Public Function TituloPivoteDeuda(ByVal tokenOrCod As String) As String
        ' Underscores are turned into hyphens so "paut_att" matches too. Unmatched input is
        ' returned trimmed in its original casing, not uppercased.
        Select Case If(tokenOrCod, "").Trim().ToUpperInvariant().Replace("_"c, "-"c)
            Case "PAUT-ATT"
                Return "PAUT RxATT"
            Case "PAUT-DTT"
                Return "PAUT RxDTT"
            Case TecnicaPaut
                Return "PAUT Rx"
            Case Else
                Return If(tokenOrCod, "").Trim()
        End Select
    End Function

    ' Prioridad de PAUT al elegir deuda pivote: ATT > DTT.
    Public Function OrdenPrioridadDeudaPivote(ByVal codEnd As String, ByVal tecnicaRx As String) As Integer
        Dim cod As String = If(codEnd, "").Trim().ToUpperInvariant()
        ' Lower numbers sort first. Non-PAUT techniques and plain RX under PAUT both get 100, so
        ' only RXATT (0) and RXDTT (1) under PAUT rank ahead.
        If Not EsTecnicaPaut(tecnicaRx) Then Return 100
        If cod = "RXATT" Then Return 0
        If cod = "RXDTT" Then Return 1
        Return 100
    End Function

    ''' <summary>
    ''' Reverses TokenRemesaTecnicaOEnd for the three PAUT tokens and returns uppercase base codes.
    ''' Only hyphenated tokens are recognized here, and anything else passes through trimmed.
    ''' </summary>
    Public Function CodEndBaseDeToken(ByVal token As String) As String
        Select Case If(token, "").Trim().ToUpperInvariant()
            Case TecnicaPaut
                Return "RX"
            Case "PAUT-ATT"
                Return "RXATT"
            Case "PAUT-DTT"
                Return "RXDTT"
            Case Else
                Return If(token, "").Trim()
        End Select
    End Function

    Public Function OrdenTecnica(ByVal tecnica As String) As Integer
        ' Null or blank gives 0, as does any value that normalizes to Rx. Only PAUT or UT gives 1,
        ' so Rx sorts before PAUT.
        If Not EsTecnicaPaut(If(tecnica, "")) OrElse String.IsNullOrWhiteSpace(tecnica) Then Return 0
        Return 1
    End Function

    Public Function CorrelativoMinCndAsunto(ByVal funciones As Funciones, ByVal idAsunto As Integer) As Integer
        ' Without a Funciones instance or a positive asunto id, no query is run and the default of
        ' 1200 is returned.
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return CorrelativoCndMinDefault
        Try
            Dim raw As String = funciones.Consulta_string(
                "SELECT correlativo_min FROM DodoM_asunto_pe_remesa_cnd_cfg WHERE id_asunto = " & idAsunto.ToString(CultureInfo.InvariantCulture),
                "correlativo_min")
            Dim parsed As Integer
            ' An empty, non-numeric, zero or negative value falls back to the default: "1500"
            ' gives 1500, while "0" gives 1200. An exception from the query also ends at the
            ' default through the empty Catch.
            If Integer.TryParse(If(raw, ""), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) AndAlso parsed > 0 Then
                Return parsed
            End If
        Catch
        End Try
        Return CorrelativoCndMinDefault
    End Function

    Public Sub GuardarTecnicaUnion(ByVal funciones As Funciones,
                                   ByVal idUnion As Integer,
                                   ByVal tecnicaAuto As String,
                                   ByVal tecnicaOverride As String,
                                   Optional ByVal authId As String = Nothing)
        If funciones Is Nothing OrElse idUnion <= 0 Then Return
        ' A blank automatic technique selects the override-only branch below, which never writes
        ' tecnica_auto on an existing row.
        Dim tienereAuto As Boolean = Not String.IsNullOrWhiteSpace(tecnicaAuto)
        Dim tAuto As String = If(tienereAuto, NormalizarTecnica(tecnicaAuto), Nothing)
        Dim tOver As String = Nothing
        If Not String.IsNullOrWhiteSpace(tecnicaOverride) Then
            tOver = NormalizarTecnica(tecnicaOverride)
        End If
        ' The actor id goes into both e_crear and e_modif on insert. On update only e_modif is
        ' set, so the creator is kept.
        Dim id As String = If(String.IsNullOrWhiteSpace(authId), "tecnica-rx", authId.Trim())
        If tienereAuto Then
            ' The override wins over the automatic value. Auto "RX" with override "ut" stores Rx,
            ' PAUT and PAUT. A blank override writes NULL into tecnica_override, which clears an
            ' earlier override on the existing row.
            Dim tEfectiva As String = If(tOver, tAuto)
            funciones.ejecutar_update(
                "INSERT INTO DodoM_wm_union_tecnica_rx (id_union, tecnica_auto, tecnica_override, tecnica_efectiva, e_crear, f_crear, e_modif, f_modif) VALUES (" &
                idUnion.ToString(CultureInfo.InvariantCulture) & ", " & SqlLitOrNull(tAuto) & ", " & SqlLitOrNull(tOver) & ", " & SqlLitOrNull(tEfectiva) & ", " & SqlLitOrNull(id) & ", NOW(3), " & SqlLitOrNull(id) & ", NOW(3)) " &
                "ON DUPLICATE KEY UPDATE tecnica_auto=VALUES(tecnica_auto), tecnica_override=VALUES(tecnica_override), tecnica_efectiva=VALUES(tecnica_efectiva), e_modif=VALUES(e_modif), f_modif=NOW(3)")
        Else
            ' Solo override: tecnica_auto permanece NULL y tecnica_efectiva se deriva del override.
            ' NO mutar tecnica_auto a 'Rx'.
            funciones.ejecutar_update(
                "INSERT INTO DodoM_wm_union_tecnica_rx (id_union, tecnica_auto, tecnica_override, tecnica_efectiva, e_crear, f_crear, e_modif, f_modif) VALUES (" &
                idUnion.ToString(CultureInfo.InvariantCulture) & ", NULL, " & SqlLitOrNull(tOver) & ", " & SqlLitOrNull(If(tOver, TecnicaRx)) & ", " & SqlLitOrNull(id) & ", NOW(3), " & SqlLitOrNull(id) & ", NOW(3)) " &
                "ON DUPLICATE KEY UPDATE tecnica_override=VALUES(tecnica_override), tecnica_efectiva=COALESCE(VALUES(tecnica_override), tecnica_auto, 'Rx'), e_modif=VALUES(e_modif), f_modif=NOW(3)")
        End If
    End Sub

    ''' <summary>
    ''' Rows are sent 200 per statement, so 450 valid items produce statements of 200, 200 and 50.
    ''' Items with a non-positive id are skipped. A null TecnicaAuto is normalized to Rx, unlike the
    ''' blank-auto branch of GuardarTecnicaUnion.
    ''' </summary>
    Public Sub GuardarTecnicasUnionesAutoLote(ByVal funciones As Funciones, ByVal items As IEnumerable(Of (IdUnion As Integer, TecnicaAuto As String, CodProyecto As String)), Optional ByVal authId As String = Nothing)
        If funciones Is Nothing OrElse items Is Nothing Then Return
        Dim id As String = If(String.IsNullOrWhiteSpace(authId), "tecnica-rx-carga", authId.Trim())
        Dim valores As New List(Of String)(200)
        For Each it In items
            If it.IdUnion <= 0 Then Continue For
            Dim t As String = NormalizarTecnica(it.TecnicaAuto)
            valores.Add("(" & it.IdUnion.ToString(CultureInfo.InvariantCulture) & ", " &
                        SqlLitOrNull(t) & ", NULL, " &
                        SqlLitOrNull(t) & ", " &
                        SqlLitOrNull(id) & ", NOW(3), " & SqlLitOrNull(id) & ", NOW(3))")
            ' The list is cleared after each flush so the next batch starts empty.
            If valores.Count >= 200 Then
                EjecutarUpsertTecnicasAutoLote(funciones, valores)
                valores.Clear()
            End If
        Next
        ' Flushes the final partial batch, if there is one.
        If valores.Count > 0 Then EjecutarUpsertTecnicasAutoLote(funciones, valores)
    End Sub

    Private Sub EjecutarUpsertTecnicasAutoLote(ByVal funciones As Funciones, ByVal valores As List(Of String))
        If funciones Is Nothing OrElse valores Is Nothing OrElse valores.Count = 0 Then Return
        ' On duplicate keys the NULL override in VALUES is ignored. The stored override is kept,
        ' and the effective value becomes COALESCE(stored override, new auto), so a bulk load
        ' never replaces a manual override.
        Dim sql As String =
            "INSERT INTO DodoM_wm_union_tecnica_rx (id_union, tecnica_auto, tecnica_override, tecnica_efectiva, e_crear, f_crear, e_modif, f_modif) VALUES " &
            String.Join(",", valores) &
            " ON DUPLICATE KEY UPDATE tecnica_auto=VALUES(tecnica_auto), tecnica_efectiva=COALESCE(tecnica_override, VALUES(tecnica_auto)), e_modif=VALUES(e_modif), f_modif=NOW(3)"
        funciones.ejecutar_update(sql)
    End Sub

    Public Sub SyncTecnicaRequeridosUnion(ByVal funciones As Funciones, ByVal idUnion As Integer, ByVal tecnicaEfectiva As String)
        If funciones Is Nothing OrElse idUnion <= 0 Then Return
        ' A blank or unknown technique is written as Rx.
        Dim t As String = NormalizarTecnica(tecnicaEfectiva)
        ' Only requirement rows that are not deleted (f_eliminar IS NULL) and whose END code,
        ' trimmed and uppercased, is RX, RXATT or RXDTT receive the technique.
        Dim sql As String =
            "UPDATE gstpr_wm_end_requeridos rq " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end " &
            "SET rq.tecnica_rx = " & SqlLitOrNull(t) & " " &
            "WHERE rq.id_union = " & idUnion.ToString(CultureInfo.InvariantCulture) & " " &
            "AND rq.f_eliminar IS NULL " &
            "AND UPPER(TRIM(en.cod_end)) IN ('RX','RXATT','RXDTT')"
        funciones.ejecutar_update(sql)
    End Sub

    Public Sub PatchCacheTecnicaUnion(ByVal funciones As Funciones, ByVal idUnion As Integer, Optional ByVal tecnicaEfectiva As String = Nothing)
        If funciones Is Nothing OrElse idUnion <= 0 Then Return
        PatchCacheTecnicaUniones(funciones, New Integer() {idUnion}, tecnicaEfectiva)
    End Sub

    Public Sub PatchCacheTecnicaUniones(ByVal funciones As Funciones, ByVal idUniones As IEnumerable(Of Integer), Optional ByVal tecnicaEfectiva As String = Nothing)
        If funciones Is Nothing OrElse idUniones Is Nothing Then Return
        ' Non-positive and repeated ids are dropped. An empty result issues no statement.
        Dim ids As List(Of Integer) = idUniones.Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return
        ' An exception in any chunk silently stops the remaining chunks, while chunks already
        ' executed stay applied.
        Try
            ' With an explicit technique every listed union gets that value. Otherwise the value
            ' is copied from tecnica_efectiva, and the inner join leaves unions without a
            ' technique row untouched.
            Dim conTecnica As Boolean = Not String.IsNullOrWhiteSpace(tecnicaEfectiva)
            Dim valLit As String = If(conTecnica, SqlLitOrNull(NormalizarTecnica(tecnicaEfectiva)), Nothing)
            ' Ids are processed 400 per statement, so 900 ids give chunks of 400, 400 and 100.
            For i As Integer = 0 To ids.Count - 1 Step 400
                Dim chunk As List(Of Integer) = ids.Skip(i).Take(400).ToList()
                Dim inList As String = String.Join(",", chunk.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
                Dim sql As String
                If conTecnica Then
                    ' The WHERE clause skips rows that already hold the same value, compared after
                    ' conversion to latin1, so only NULL or differing cache rows are written.
                    sql =
                    "UPDATE DodoM_cache_backlog_union c " &
                    "SET c.tecnica_rx = " & valLit & " " &
                    "WHERE c.id_union IN (" & inList & ") " &
                    "AND (c.tecnica_rx IS NULL OR CONVERT(c.tecnica_rx USING latin1) <> CONVERT(" & valLit & " USING latin1))"
                Else
                    sql =
                    "UPDATE DodoM_cache_backlog_union c " &
                    "INNER JOIN DodoM_wm_union_tecnica_rx tec ON tec.id_union = c.id_union " &
                    "SET c.tecnica_rx = tec.tecnica_efectiva " &
                    "WHERE c.id_union IN (" & inList & ") " &
                    "AND (c.tecnica_rx IS NULL OR CONVERT(c.tecnica_rx USING latin1) <> CONVERT(tec.tecnica_efectiva USING latin1))"
                End If
                funciones.ejecutar_update(sql)
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Nothing becomes the bare NULL keyword. Any other value is wrapped in single quotes with
    ''' backslashes and quotes doubled, so it's becomes 'it''s' and an empty string becomes ''.
    ''' </summary>
    Private Function SqlLitOrNull(ByVal valor As String) As String
        If valor Is Nothing Then Return "NULL"
        Return "'" & valor.Replace("\", "\\").Replace("'", "''") & "'"
    End Function
End Module
