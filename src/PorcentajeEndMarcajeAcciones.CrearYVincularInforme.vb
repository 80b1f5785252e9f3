' Manages End informes for an asunto. It finds or creates the asunto's generic remesa and informe,
' creates an informe together with its characteristic rows, and ties requeridos to an informe
' through rows of gstpr_wm_end_requeridos_r_i. Every method works through the Funciones instance
' it receives, which supplies the query, insert and update calls and the current asunto used by
' the code lookups. Saving results follows a fixed order: the requerido must already have an r_i
' row, ResolverRequeridoRiInformeMarcaje returns or creates the r_i row tied to the informe,
' sector results are written against that row, and only then is the union state updated. The batch
' helpers find the newest open remesa shared within a batch for a union and End.
Partial Public Module PorcentajeEndMarcajeAcciones
    Private Const LongitudMaxAbrevLaboratorio As Integer = 10

    ''' <summary>
    ''' Characteristic ids that CrearInformeEnd writes as id_caracteristica: the informe code, the
    ''' laboratory (only when one is given) and the informe date.
    ''' </summary>
    Public Const CarInformeCod As Integer = 89
    Public Const CarInformeLaboratorio As Integer = 90
    Public Const CarInformeFecha As Integer = 91

    ''' <summary>
    ''' Builds the generic informe code from the asunto's name, so an asunto named X gets
    ''' Generico_X_I. The same asunto yields the same code as long as NombreAsunto returns the same
    ''' name.
    ''' </summary>
    Public Function CodInformeGenericoAsunto(idAsunto As Integer) As String
        Return "Generico_" & PorcentajeEndAsuntoConsultas.NombreAsunto(idAsunto) & "_I"
    End Function

    ''' <summary>
    ''' Returns the id of the non-deleted remesa with this code in funciones._asunto, not in any
    ''' asunto id the caller holds. It returns 0 when the code is blank, nothing matches or the
    ''' result is not an integer.
    ''' </summary>
    Private Function IdEndRemesaPorCod(funciones As Funciones, cod As String) As Integer
        Dim c = If(cod, "").Trim()
        If c.Length = 0 Then Return 0
        ' Single quotes are doubled so the code fits inside the quoted SQL literal, so A'B becomes
        ' A''B.
        Dim esc = c.Replace("'", "''")
        Dim valor As Integer
        Dim txt = funciones.Consulta_string("SELECT id_end_remesa FROM gstpr_wm_end_remesas" &
            " WHERE f_eliminar IS NULL AND id_asunto = " & funciones._asunto.ToString(Globalization.CultureInfo.InvariantCulture) &
            " AND cod_end_remesa = '" & esc & "' LIMIT 1", "id_end_remesa")
        If Integer.TryParse(txt, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, valor) Then Return valor
        Return 0
    End Function

    ''' <summary>
    ''' Same lookup as IdEndRemesaPorCod, run against gstpr_wm_end_informes and cod_end_informe.
    ''' </summary>
    Private Function IdEndInformePorCod(funciones As Funciones, cod As String) As Integer
        Dim c = If(cod, "").Trim()
        If c.Length = 0 Then Return 0
        Dim esc = c.Replace("'", "''")
        Dim valor As Integer
        Dim txt = funciones.Consulta_string("SELECT id_end_informe FROM gstpr_wm_end_informes" &
            " WHERE f_eliminar IS NULL AND id_asunto = " & funciones._asunto.ToString(Globalization.CultureInfo.InvariantCulture) &
            " AND cod_end_informe = '" & esc & "' LIMIT 1", "id_end_informe")
        If Integer.TryParse(txt, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, valor) Then Return valor
        Return 0
    End Function

    ''' <summary>
    ''' Returns the id of the asunto's generic remesa and creates the remesa when needed. The tuple
    ''' holds the id (0 on failure) and a message.
    ''' </summary>
    Public Function AsegurarRemesaGenericaAsunto(funciones As Funciones,
                                                 idAsunto As Integer,
                                                 Optional codEnd As String = Nothing) As (ok As Integer, msg As String)
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return (0, "Asunto no válido.")
        Dim codRem = CodRemesaGenericaAsunto(idAsunto, codEnd)
        ' If the code exists but its id cannot be read back (the lookup gives 0), control falls
        ' through to creation.
        If funciones.existe_end_remesa(codRem, -1) Then
            Dim idEx = IdEndRemesaPorCod(funciones, codRem)
            If idEx > 0 Then Return (idEx, "")
        End If
        ' A new generic remesa gets today's date and the fixed arguments here; only the first two
        ' items of the creation result are passed back.
        Dim creada = CrearRemesaEnd(funciones, codRem, LongitudMaxAbrevLaboratorio, "SOLVIREL", Date.Today, 1, "Mañana", Nothing, 0, Nothing, 0, Nothing, False, Nothing)
        Return (creada.Item1, creada.Item2)
    End Function

    ''' <summary>
    ''' Mirrors AsegurarRemesaGenericaAsunto for the asunto's generic informe.
    ''' </summary>
    Public Function AsegurarInformeGenericoAsunto(funciones As Funciones,
                                                  authId As String,
                                                  idAsunto As Integer) As (ok As Integer, msg As String)
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return (0, "Asunto no válido.")
        Dim codInf = CodInformeGenericoAsunto(idAsunto)
        If funciones.existe_end_informe(codInf, -1) Then
            Dim idEx = IdEndInformePorCod(funciones, codInf)
            If idEx > 0 Then Return (idEx, "")
        End If
        ' The informe is created without a laboratory, and CrearInformeEnd falls back to today for
        ' the missing date.
        Return CrearInformeEnd(funciones, authId, idAsunto, codInf, 0, Nothing)
    End Function

    ''' <summary>
    ''' Ensures both generic records, remesa first and then informe. Results, including failure
    ''' messages, are dropped.
    ''' </summary>
    Public Sub AsegurarGenericosEndAsunto(funciones As Funciones, authId As String, idAsunto As Integer)
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return
        AsegurarRemesaGenericaAsunto(funciones, idAsunto, Nothing)
        AsegurarInformeGenericoAsunto(funciones, authId, idAsunto)
    End Sub

    ''' <summary>
    ''' Inserts a header row in gstpr_wm_end_informes and then characteristic rows keyed by the new
    ''' id. It returns (id, "") on success or (0, message) on failure.
    ''' </summary>
    Public Function CrearInformeEnd(funciones As Funciones,
                                    authId As String,
                                    idAsunto As Integer,
                                    codInforme As String,
                                    Optional idLaboratorio As Integer = 0,
                                    Optional fechaInforme As Date? = Nothing) As (ok As Integer, msg As String)
        Dim ins = If(codInforme, "").Trim()
        If ins.Length = 0 Then Return (0, "Indique el nombre del informe.")
        ' An existing code is rejected rather than reused. Callers that want reuse go through
        ' AsegurarInformeGenericoAsunto, which looks the id up first.
        If funciones.existe_end_informe(ins, -1) Then
            Return (0, "Ya existe un informe con ese nombre.")
        End If
        Try
            Dim dtInf As New DataTable()
            dtInf.Columns.Add("cod_end_informe")
            dtInf.Columns.Add("id_asunto")
            dtInf.Columns.Add("e_crear")
            dtInf.Columns.Add("f_crear")
            dtInf.Rows.Add({ins, idAsunto, authId, Now})
            ' The positive value from insert_tabla is taken as the new informe id n and is reused
            ' in every characteristic row below.
            Dim n = funciones.insert_tabla(dtInf, "gstpr_wm_end_informes")
            If n <= 0 Then Return (0, "No se pudo crear el informe.")

            Dim fi = If(fechaInforme, Date.Today)
            Dim dtC As New DataTable()
            dtC.Columns.Add("id_end_informe")
            dtC.Columns.Add("id_caracteristica")
            dtC.Columns.Add("id_valor")
            dtC.Columns.Add("valor")
            dtC.Columns.Add("e_crear")
            dtC.Columns.Add("f_crear")
            ' Code characteristic: id_valor repeats n and valor holds the trimmed name.
            dtC.Rows.Add({n, CarInformeCod, n, ins, authId, Now})
            funciones.insert_tabla(dtC, "gstpr_wm_datos_caracteristicas_end_informe")
            ' The laboratory row is written only for a positive id, with the id in id_valor and an
            ' empty valor.
            If idLaboratorio > 0 Then
                ' The same table and schema are reused, so rows are cleared before each insert to
                ' keep the previous row from being inserted again.
                dtC.Rows.Clear()
                dtC.Rows.Add({n, CarInformeLaboratorio, idLaboratorio, "", authId, Now})
                funciones.insert_tabla(dtC, "gstpr_wm_datos_caracteristicas_end_informe")
            End If
            dtC.Rows.Clear()
            ' Date characteristic: the date is stored as invariant yyyy-MM-dd text with id_valor
            ' 0.
            dtC.Rows.Add({n, CarInformeFecha, 0, fi.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture), authId, Now})
            funciones.insert_tabla(dtC, "gstpr_wm_datos_caracteristicas_end_informe")
            Return (n, "")
        Catch ex As Exception
            Return (0, ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Returns the trimmed cod_end of an End, or an empty string for an invalid id. Appending ""
    ''' turns a Nothing result into an empty string before the trim.
    ''' </summary>
    Private Function CodEndPorId(funciones As Funciones, idEnd As Integer) As String
        If funciones Is Nothing OrElse idEnd <= 0 Then Return ""
        Return (funciones.Consulta_string("SELECT cod_end FROM gstpr_wm_end WHERE id_end = " & idEnd.ToString(Globalization.CultureInfo.InvariantCulture), "cod_end") & "").Trim()
    End Function

    ''' <summary>
    ''' True when either existe_end_requerido_r_i check succeeds for the requerido, with first
    ''' argument 0 or 2. Invalid input gives False.
    ''' </summary>
    Private Function TieneRemesaAbiertaSinInforme(funciones As Funciones, idRequerido As Integer) As Boolean
        If funciones Is Nothing OrElse idRequerido <= 0 Then Return False
        Return funciones.existe_end_requerido_r_i(0, idRequerido) OrElse
               funciones.existe_end_requerido_r_i(2, idRequerido)
    End Function

    ''' <summary>
    ''' Finds the newest remesa id set on a non-deleted r_i row that has no informe. It looks at
    ''' requeridos of the same End on any union that shares a non-deleted batch with idUnion in this
    ''' asunto, and returns 0 when there is none.
    ''' </summary>
    Private Function IdRemesaBatchUnionEnd(funciones As Funciones, idAsunto As Integer, idUnion As Integer, idEnd As Integer) As Integer
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return 0
        ' bu selects the batches that contain idUnion, and bu2 fans out to every union of those
        ' batches, so a remesa opened for a sibling union in the same batch is found too.
        Dim sql As String =
            "SELECT ri.id_end_remesa FROM DodoM_porcentaje_end_batch bh " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu2 ON bu2.id_batch = bh.id_batch " &
            "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_union = bu2.id_union AND rq.id_end = bh.id_end AND rq.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "AND ri.id_end_remesa IS NOT NULL AND ri.id_end_informe IS NULL " &
            "WHERE bh.f_eliminar IS NULL AND bh.id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) &
            " AND bu.id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) &
            " AND bh.id_end = " & idEnd.ToString(Globalization.CultureInfo.InvariantCulture) &
            " ORDER BY ri.id_end_requerido_r_i DESC LIMIT 1"
        Dim txt = funciones.Consulta_string(sql, "id_end_remesa") & ""
        Dim idRem As Integer
        ' A null, non-numeric or non-positive result gives 0.
        If Integer.TryParse(txt, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idRem) AndAlso idRem > 0 Then
            Return idRem
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Loads one row per requested non-deleted requerido with its union, End and liberado (0 when
    ''' null), plus three r_i ids. These are the newest r_i linked to idInforme, the newest with no
    ''' informe, and the newest with a remesa but no informe; each is 0 when absent.
    ''' </summary>
    Private Function CargarContextoVincularInforme(funciones As Funciones,
                                                   idRequeridos As IList(Of Integer),
                                                   idInforme As Integer) As DataTable
        If funciones Is Nothing OrElse idRequeridos Is Nothing OrElse idRequeridos.Count = 0 OrElse idInforme <= 0 Then
            Return New DataTable()
        End If
        ' Non-positive and repeated ids are dropped, so input 5, 0, 5, 7 gives the IN list 5,7. An
        ' input with no valid ids returns an empty table without querying.
        Dim ids = idRequeridos.Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return New DataTable()
        Dim ci = idInforme.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim inList = String.Join(",", ids.Select(Function(x) x.ToString(Globalization.CultureInfo.InvariantCulture)))
        Return funciones.Consulta_datatable(
            "SELECT rq.id_end_requerido, rq.id_union, rq.id_end, IFNULL(rq.liberado, 0) AS liberado, " &
            "IFNULL((SELECT MAX(ri.id_end_requerido_r_i) FROM gstpr_wm_end_requeridos_r_i ri " &
            "WHERE ri.f_eliminar IS NULL AND ri.id_end_requerido = rq.id_end_requerido AND ri.id_end_informe = " & ci & "), 0) AS id_ri_informe, " &
            "IFNULL((SELECT MAX(ri.id_end_requerido_r_i) FROM gstpr_wm_end_requeridos_r_i ri " &
            "WHERE ri.f_eliminar IS NULL AND ri.id_end_requerido = rq.id_end_requerido AND ri.id_end_informe IS NULL), 0) AS id_ri_abierto, " &
            "IFNULL((SELECT MAX(ri.id_end_requerido_r_i) FROM gstpr_wm_end_requeridos_r_i ri " &
            "WHERE ri.f_eliminar IS NULL AND ri.id_end_requerido = rq.id_end_requerido AND ri.id_end_remesa IS NOT NULL AND ri.id_end_informe IS NULL), 0) AS id_ri_remesa_sin_inf " &
            "FROM gstpr_wm_end_requeridos rq " &
            "WHERE rq.f_eliminar IS NULL AND rq.id_end_requerido IN (" & inList & ")")
    End Function

    ''' <summary>
    ''' Batch form of IdRemesaBatchUnionEnd. It runs one query for many (union, End) pairs and
    ''' returns a map from ClaveParUnionEnd keys to the newest open remesa id.
    ''' </summary>
    Private Function CargarIdRemesaBatchPorPares(funciones As Funciones,
                                                 idAsunto As Integer,
                                                 pares As IList(Of (idUnion As Integer, idEnd As Integer))) As Dictionary(Of String, Integer)
        Dim resultado As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse pares Is Nothing OrElse pares.Count = 0 Then Return resultado
        Dim parList = pares.Where(Function(x) x.idUnion > 0 AndAlso x.idEnd > 0).Distinct().ToList()
        If parList.Count = 0 Then Return resultado
        Dim ci = idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        ' Unions and Ends go into separate IN lists, so the query can return pairs nobody asked
        ' for. With pairs (1,10) and (2,20), a row for (1,20) may come back, and parSet filters it
        ' out.
        Dim inUnion = String.Join(",", parList.Select(Function(p) p.idUnion).Distinct().Select(Function(x) x.ToString(Globalization.CultureInfo.InvariantCulture)))
        Dim inEnd = String.Join(",", parList.Select(Function(p) p.idEnd).Distinct().Select(Function(x) x.ToString(Globalization.CultureInfo.InvariantCulture)))
        Dim sql As String =
            "SELECT bu.id_union, bh.id_end, ri.id_end_remesa, ri.id_end_requerido_r_i FROM DodoM_porcentaje_end_batch bh " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu ON bu.id_batch = bh.id_batch " &
            "INNER JOIN DodoM_porcentaje_end_batch_union bu2 ON bu2.id_batch = bh.id_batch " &
            "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_union = bu2.id_union AND rq.id_end = bh.id_end AND rq.f_eliminar IS NULL " &
            "INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL " &
            "AND ri.id_end_remesa IS NOT NULL AND ri.id_end_informe IS NULL " &
            "WHERE bh.f_eliminar IS NULL AND bh.id_asunto = " & ci &
            " AND bu.id_union IN (" & inUnion & ")" &
            " AND bh.id_end IN (" & inEnd & ")" &
            " ORDER BY ri.id_end_requerido_r_i DESC"
        Dim dt = funciones.Consulta_datatable(sql)
        If dt Is Nothing Then Return resultado
        Dim parSet As New HashSet(Of String)(StringComparer.Ordinal)
        For Each p In parList
            parSet.Add(ClaveParUnionEnd(p.idUnion, p.idEnd))
        Next
        For Each row As DataRow In dt.Rows
            Dim idU = Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture)
            Dim idE = Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture)
            Dim k = ClaveParUnionEnd(idU, idE)
            If Not parSet.Contains(k) Then Continue For
            ' Rows arrive newest r_i first, so the first usable row per key wins. Later rows for a
            ' key that already holds a value are ignored.
            If resultado.ContainsKey(k) Then Continue For
            Dim idRem = Convert.ToInt32(row("id_end_remesa"), Globalization.CultureInfo.InvariantCulture)
            ' A non-positive remesa id leaves the key unset, so callers see a missing key rather
            ' than 0.
            If idRem > 0 Then resultado(k) = idRem
        Next
        Return resultado
    End Function

    Public Function VincularRequeridosInforme(funciones As Funciones,
                                              authId As String,
                                              idAsunto As Integer,
                                              idInforme As Integer,
                                              idEndRequeridos As IEnumerable(Of Integer)) As (ok As Integer, msg As String)
        ' Runs EjecutarVinculoInformeResuelto on the thread pool and blocks until it finishes. Its
        ' first and third items are returned as (ok, msg), and the second item is not passed on.
        Dim sel = Task.Run(Function() EjecutarVinculoInformeResuelto(
            funciones, authId, idAsunto, idInforme, idEndRequeridos)).GetAwaiter().GetResult()
        Return (sel.Item1, sel.Item3)
    End Function

    ''' <summary>
    ''' Returns the id of the r_i row that ties the requerido to the informe, or -1 for invalid
    ''' input or a requerido with no r_i row. It reuses an existing link, or else attaches the
    ''' informe to the row given by calculo_id_end_requerido_r_i, or else inserts a new closed row.
    ''' </summary>
    Private Function ResolverRequeridoRiInformeMarcaje(funciones As Funciones,
                                                       authId As String,
                                                       idRequerido As Integer,
                                                       idInforme As Integer) As Integer
        If funciones Is Nothing OrElse idRequerido <= 0 OrElse idInforme <= 0 Then Return -1

        Dim sqlExacto = "SELECT MAX(id_end_requerido_r_i) AS id_end_requerido_r_i " &
                        "FROM gstpr_wm_end_requeridos_r_i " &
                        "WHERE f_eliminar IS NULL AND id_end_requerido = " & idRequerido.ToString(Globalization.CultureInfo.InvariantCulture) &
                        " AND id_end_informe = " & idInforme.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim txtEx = funciones.Consulta_string(sqlExacto, "id_end_requerido_r_i")
        Dim idEx As Integer
        ' MAX yields NULL when no row matches, which arrives as blank text and falls through to
        ' the next step.
        If Not String.IsNullOrWhiteSpace(txtEx) AndAlso
               Integer.TryParse(txtEx, Globalization.NumberStyles.Integer,
                                Globalization.CultureInfo.InvariantCulture, idEx) AndAlso idEx > 0 Then
            Return idEx
        End If

        Dim idOpen = funciones.calculo_id_end_requerido_r_i(idRequerido)
        If idOpen > 0 Then
            ' The value returned by update_informe_requerido_r_i is passed back as the id, so
            ' callers treat a non-positive result as failure.
            Return funciones.update_informe_requerido_r_i(idRequerido, idInforme)
        End If

        ' The newest non-deleted r_i row supplies the remesa that is copied into the new row, so
        ' the informe stays on the requerido's latest remesa.
        Dim dtOrig = funciones.Consulta_datatable(
            "SELECT id_end_requerido, id_end_remesa FROM gstpr_wm_end_requeridos_r_i " &
            "WHERE f_eliminar IS NULL AND id_end_requerido = " & idRequerido.ToString(Globalization.CultureInfo.InvariantCulture) &
            " ORDER BY id_end_requerido_r_i DESC LIMIT 1")
        If dtOrig Is Nothing OrElse dtOrig.Rows.Count = 0 Then Return -1
        Dim idRemesaOrigen As Integer = 0
        ' A null remesa on that row is stored as 0 in the new row.
        If Not dtOrig.Rows(0).IsNull("id_end_remesa") Then
            idRemesaOrigen = Convert.ToInt32(dtOrig.Rows(0)("id_end_remesa"), Globalization.CultureInfo.InvariantCulture)
        End If
        Dim d As New DataTable()
        d.Columns.Add("id_end_requerido", GetType(Integer))
        d.Columns.Add("id_end_remesa", GetType(Integer))
        d.Columns.Add("id_end_informe", GetType(Integer))
        d.Columns.Add("cerrado", GetType(String))
        d.Columns.Add("e_crear", GetType(String))
        d.Columns.Add("f_crear", GetType(Date))
        ' The new row is created already carrying the informe, with cerrado written as the text
        ' "1".
        d.Rows.Add({idRequerido, idRemesaOrigen, idInforme, "1", authId, Now})
        ' insert_tabla's return value is used as the new r_i id.
        Return funciones.insert_tabla(d, "gstpr_wm_end_requeridos_r_i")
    End Function

    Private Sub AceptarTodosSectoresRequerido(funciones As Funciones, idEndRequerido As Integer, idEndRequeridoRi As Integer)
        funciones.update_sectores(idEndRequerido, idEndRequeridoRi, 1, -1, 1)
    End Sub

    Public Function EsEndConSectoresRxMarcaje(funciones As Funciones, idEnd As Integer) As Boolean
        If funciones Is Nothing OrElse idEnd <= 0 Then Return False
        ' Reads the End's cod_end and accepts it when either RX check in
        ' PorcentajeEndLiberacionConsultas matches. Invalid ids give False without a query.
        Dim codEnd = funciones.Consulta_string("SELECT cod_end FROM gstpr_wm_end WHERE id_end = " & idEnd.ToString(Globalization.CultureInfo.InvariantCulture), "cod_end")
        Return PorcentajeEndLiberacionConsultas.EsEndRxSimple(codEnd) OrElse PorcentajeEndLiberacionConsultas.EsEndRxAttDtt(codEnd)
    End Function

    ''' <summary>
    ''' Lists the RX sectors that apply to a union, reached through the union's diameter and that
    ''' diameter's plate count. This happens only for Ends that pass EsEndConSectoresRxMarcaje;
    ''' otherwise the list is empty.
    ''' </summary>
    Public Function ListarSectoresRxParaInformeMarcaje(funciones As Funciones,
                                                       idUnion As Integer,
                                                       idEnd As Integer) As List(Of Hashtable)
        Dim resultado As New List(Of Hashtable)()
        If funciones Is Nothing OrElse idUnion <= 0 OrElse idEnd <= 0 Then Return resultado
        If Not EsEndConSectoresRxMarcaje(funciones, idEnd) Then Return resultado
        ' The WHERE on u.id_union drops rows with no matching union, so the LEFT JOINs behave as
        ' inner joins here.
        Dim dt = funciones.Consulta_datatable(
            "SELECT DISTINCT x.id_sector_rx, x.cod_sector_rx FROM gstpr_wm_sectores_rx AS x" &
            " LEFT JOIN gstpr_iso_diametros AS d ON d.placas = x.placas" &
            " LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales AS c ON c.diametro = d.id_diametro" &
            " LEFT JOIN gstpr_wm_uniones AS u ON u.id_union = c.id_union" &
            " WHERE u.f_eliminar IS NULL AND u.id_union = " & idUnion.ToString(Globalization.CultureInfo.InvariantCulture) &
            " ORDER BY x.id_sector_rx")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return resultado
        ' placa is a 1-based running position over the returned sectors. Sector ids 4, 7 and 9 get
        ' placa 1, 2 and 3, and a skipped null row does not advance it.
        Dim indicePlacaVisible = 1
        For Each row As DataRow In dt.Rows
            If row.IsNull("id_sector_rx") Then Continue For
            Dim ht As New Hashtable From {
                {"placa", indicePlacaVisible},
                {"sector", Convert.ToInt32(row("id_sector_rx"), Globalization.CultureInfo.InvariantCulture)},
                {"nombre", Convert.ToString(row("cod_sector_rx"), Globalization.CultureInfo.InvariantCulture)}
            }
            resultado.Add(ht)
            indicePlacaVisible += 1
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Maps each sector id to its stored resultado for the requerido's non-deleted sector rows.
    ''' Rows with a null sector are skipped, and when a sector appears twice the row read last wins.
    ''' </summary>
    Public Function CargarResultadosSectoresRequerido(funciones As Funciones,
                                                      idEndRequerido As Integer) As Dictionary(Of Integer, Integer)
        Dim resultado As New Dictionary(Of Integer, Integer)()
        If funciones Is Nothing OrElse idEndRequerido <= 0 Then Return resultado
        Const sql As String = "SELECT id_sector_rx, resultado FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL AND id_end_requerido = "
        Dim sqlCompleto = sql & idEndRequerido.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim dtSec = funciones.Consulta_datatable(sqlCompleto)
        If dtSec Is Nothing Then Return resultado
        For Each row As DataRow In dtSec.Rows
            If row.IsNull("id_sector_rx") Then Continue For
            Dim idSector = Convert.ToInt32(row("id_sector_rx"), Globalization.CultureInfo.InvariantCulture)
            Dim idResultado = Convert.ToInt32(row("resultado"), Globalization.CultureInfo.InvariantCulture)
            resultado(idSector) = idResultado
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Saves one result per sector for a requerido under the informe, then updates the union state.
    ''' It returns (sectors written, "") or (0, message).
    ''' </summary>
    Public Function GuardarResultadosSectoresInformeMarcaje(funciones As Funciones,
                                                            authId As String,
                                                            idInforme As Integer,
                                                            item As MarcajeItemInforme,
                                                            resultadosPorSector As IDictionary(Of Integer, Integer)) As (ok As Integer, msg As String)
        If idInforme <= 0 Then Return (0, "Informe no válido.")
        If item.IdEndRequerido <= 0 Then Return (0, "Ensayo no válido.")
        ' An empty or missing map returns (0, "") with no message and no database work.
        If resultadosPorSector Is Nothing OrElse resultadosPorSector.Count = 0 Then Return (0, "")
        Try
            ' The requerido must already have an r_i row, checked with first argument -1, before
            ' an informe can be tied to it.
            If Not funciones.existe_end_requerido_r_i(-1, item.IdEndRequerido) Then
                Return (0, "La unión debe estar en remesa antes del informe.")
            End If
            ' Every sector row is written against this r_i id, so it has to be resolved before the
            ' loop.
            Dim idRiInf = ResolverRequeridoRiInformeMarcaje(funciones, authId, item.IdEndRequerido, idInforme)
            If idRiInf <= 0 Then
                Return (0, "No se pudo vincular el informe al ensayo.")
            End If

            Dim n = 0
            For Each kv In resultadosPorSector
                ' Negative sector keys are skipped and not counted. For {3:1, -1:0, 5:2}, sectors
                ' 3 and 5 are written and the count returned is 2.
                If kv.Key < 0 Then Continue For
                AsegurarYActualizarSector(funciones, item.IdEndRequerido, idRiInf, kv.Key, kv.Value)
                n += 1
            Next

            ' The union state is applied once, after every sector has been saved.
            AplicarEstadoUnionTrasInforme(funciones, authId, item)
            Return (n, "")
        Catch ex As Exception
            Return (0, ex.Message)
        End Try
    End Function
End Module
