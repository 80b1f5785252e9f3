' Updates a report's name, laboratory and date, and reverts a report's rejection across selected
' tests. ActualizarInformeEndAsync validates its input, reads the report's latest characteristic
' rows, and queues only the values that differ. It then writes the characteristic rows first and
' the master row second, both through ActualizarListaConHistoricoAsync.
' RevertirRechazoInformeAsync keeps one item per required id and resolves each item's link to the
' report, dropping items that have no link. It then accepts pending sectors, clears rejection
' reasons, cancels required retests and applies each union's state, in that order. Validation
' failures and caught exceptions come back as message text.
Imports System.Globalization

Imports MySqlConnector

Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>Actualiza el nombre del informe en gstpr_wm_end_informes y el registro espejo en
    ''' gstpr_wm_datos_caracteristicas_end_informe (características 89–91). No toca marcajes.</summary>
    Public Async Function ActualizarInformeEndAsync(funciones As Funciones,
                                                    authId As String,
                                                    idInforme As Integer,
                                                    codInforme As String,
                                                    idLaboratorio As Integer,
                                                    txtLaboratorio As String,
                                                    fecha As Date) As Task(Of String)
        If funciones Is Nothing Then Return "Funciones no inicializadas."
        If idInforme <= 0 Then Return "Informe no válido."
        ' A null name is treated as empty and then trimmed, so a name made only of whitespace is
        ' rejected.
        Dim cod0 = If(codInforme, "").Trim()
        If cod0.Length = 0 Then Return "Indique el nombre del informe."
        If idLaboratorio <= 0 Then Return "Seleccione un laboratorio."
        ' The uniqueness check excludes the report itself, so saving the same name again passes.
        If ExisteOtroInformeConCod(funciones, cod0, idInforme) Then
            Return "Ya existe otro informe con ese nombre."
        End If
        ' The date is formatted with the invariant culture so the ordinal comparison with the
        ' stored value in the date case does not depend on the thread's culture.
        Dim fechaStr = fecha.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim txtLab = If(txtLaboratorio, "").Trim()
        ' The previous name is read before any write, so the comparison that decides whether to
        ' update the master row sees the stored value.
        Dim codAnterior = CodInformePorId(funciones, idInforme)
        ' 1) Datos característica (espejo)
        Dim listaD = New List(Of Hashtable)()
        ' Builds a comma-separated list of the three characteristic ids for the query's IN filter,
        ' formatted invariantly so no culture-specific digits appear.
        Dim idsCar = String.Join(",", {CarInformeCod, CarInformeLaboratorio, CarInformeFecha}.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
        Dim dt = funciones.Consulta_datatable(SqlUltimasCaracteristicasInforme(idInforme, idsCar))
        If dt Is Nothing Then Return "No se pudieron leer los datos del informe."
        ' Each row is queued only when its stored value differs from the new one; an unchanged
        ' field produces no entry, so no history record is written for it.
        For Each row As DataRow In dt.Rows
            Dim carId = Convert.ToInt32(row("id_caracteristica"), CultureInfo.InvariantCulture)
            Dim idDatos = Convert.ToInt32(row("id_datos_caracteristicas_end_informe"), CultureInfo.InvariantCulture)
            Dim idValor = Convert.ToInt32(row("id_valor"), CultureInfo.InvariantCulture)
            Dim valViejo = If(IsDBNull(row("valor")), "", Convert.ToString(row("valor"), CultureInfo.InvariantCulture))
            Select Case carId
                Case CarInformeCod
                    If Not String.Equals(cod0, valViejo, StringComparison.Ordinal) Then
                        listaD.Add(New Hashtable() From {{"id_datos_caracteristicas_end_informe", idDatos}, {"id_valor", idInforme}, {"valor", cod0}, {"e_crear", authId}, {"f_crear", Now}})
                    End If
                Case CarInformeLaboratorio
                    ' The laboratory is compared by id only, so changing just its text while
                    ' keeping the same id queues nothing.
                    If idValor <> idLaboratorio Then
                        listaD.Add(New Hashtable() From {{"id_datos_caracteristicas_end_informe", idDatos}, {"id_valor", idLaboratorio}, {"valor", txtLab}, {"e_crear", authId}, {"f_crear", Now}})
                    End If
                Case CarInformeFecha
                    If Not String.Equals(fechaStr, valViejo, StringComparison.Ordinal) Then
                        ' The date row stores 0 as id_valor and keeps the formatted date in valor.
                        listaD.Add(New Hashtable() From {{"id_datos_caracteristicas_end_informe", idDatos}, {"id_valor", 0}, {"valor", fechaStr}, {"e_crear", authId}, {"f_crear", Now}})
                    End If
            End Select
        Next
        ' 2) Nombre en maestro (gstpr_wm_end_informes)
        Dim listaI = New List(Of Hashtable)()
        ' The comparison is ordinal, so a name that differs only in letter case still counts as a
        ' change.
        If Not String.Equals(cod0, codAnterior, StringComparison.Ordinal) Then
            listaI.Add(New Hashtable() From {
                {"id_end_informe", idInforme},
                {"cod_end_informe", cod0},
                {"e_crear", authId},
                {"f_crear", Now}
            })
            ' 2b) Si el informe no tiene todavía registro de la característica del nombre,
            '    añadimos un registro espejo en gstpr_wm_datos_caracteristicas_end_informe.
            Dim tieneRfm = dt.AsEnumerable().Any(Function(r) Convert.ToInt32(r("id_caracteristica"), CultureInfo.InvariantCulture) = CarInformeCod)
            ' When no name characteristic row exists yet, one is inserted directly. This runs
            ' before the no-change check and outside the Try block, so an exception here reaches
            ' the caller.
            If Not tieneRfm Then
                Dim dtIns = New DataTable()
                dtIns.Columns.Add("id_end_informe")
                dtIns.Columns.Add("id_caracteristica")
                dtIns.Columns.Add("id_valor")
                dtIns.Columns.Add("valor")
                dtIns.Columns.Add("e_crear")
                dtIns.Columns.Add("f_crear")
                dtIns.Rows.Add(New Object() {idInforme, CarInformeCod, idInforme, cod0, authId, Now})
                funciones.insert_tabla(dtIns, "gstpr_wm_datos_caracteristicas_end_informe")
            End If
        End If
        ' Reached only when no field differs, apart from a mirror row possibly inserted just
        ' above.
        If listaD.Count = 0 AndAlso listaI.Count = 0 Then Return "No hay datos que modificar."
        Try
            If listaD.Count > 0 Then
                ' Characteristic rows are written before the master row. A non-empty result is an
                ' error and stops the method, so characteristic changes already written stay in
                ' place if the master update then fails.
                Dim e1 = Await ActualizarListaConHistoricoAsync(funciones, listaD, "gstpr_wm_datos_caracteristicas_end_informe", "id_datos_caracteristicas_end_informe", "actualizar_informe_pe")
                If e1.Length > 0 Then Return e1
            End If
            If listaI.Count > 0 Then
                Dim e2 = Await ActualizarListaConHistoricoAsync(funciones, listaI, "gstpr_wm_end_informes", "id_end_informe", "actualizar_informe_pe")
                If e2.Length > 0 Then Return e2
            End If
            ' An empty string tells the caller the update succeeded.
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>Revierte el rechazo de un informe en los ensayos seleccionados: acepta sus sectores,
    ''' elimina los motivos de rechazo de sus requeridos, anula los reensayos requeridos y aplica
    ''' a cada ensayo el estado de su unión. Devuelve (ensayos revertidos, reensayos
    ''' requeridos anulados, aviso de vínculos no localizados).</summary>
    Public Async Function RevertirRechazoInformeAsync(funciones As Funciones,
                                                      authId As String,
                                                      idInforme As Integer,
                                                      items As IEnumerable(Of EnsayoRechazadoInforme)
                                                      ) As Task(Of (revertidos As Integer, anulados As Integer, aviso As String))
        Try
            If funciones Is Nothing Then Return (0, 0, "Funciones no inicializadas.")
            If idInforme <= 0 Then Return (0, 0, "Informe no válido.")

            ' 0) Agrupar por end_requerido: la aceptación se resuelve a nivel de requerido.
            Dim query = If(items, Enumerable.Empty(Of EnsayoRechazadoInforme)()).
                Where(Function(x) x IsNot Nothing AndAlso x.IdEndRequerido > 0).
                GroupBy(Function(x) x.IdEndRequerido).
                Select(Function(g) g.First())
            ' GroupBy followed by First keeps the first item for each required id and discards
            ' null items and ids of zero or less; for example, items for required 7, 7 and 9 leave
            ' two entries.
            Dim lista = query.ToList()
            If lista.Count = 0 Then Return (0, 0, "No hay ensayos seleccionados.")

            ' 1) Resolver el id_end_requerido_r_i que liga el informe con cada requerido.
            For Each e In lista
                ' The link is looked up only when the item does not already carry one, and the
                ' resolved id is written back onto the item.
                If e.IdEndRequeridoRi <= 0 Then
                    e.IdEndRequeridoRi = ResolverRequeridoRiInformeMarcaje(funciones, authId, e.IdEndRequerido, idInforme)
                End If
            Next

            ' Unlinked items are counted before they are filtered out, so the count can be
            ' reported in the warning.
            Dim sinVinculo = lista.Where(Function(x) x.IdEndRequeridoRi <= 0).Count()
            lista = lista.Where(Function(x) x.IdEndRequeridoRi > 0).ToList()
            If lista.Count = 0 Then Return (0, 0, "No se pudo localizar el vínculo del informe en los ensayos.")

            ' The CSV of required ids feeds the bulk helpers that clear reasons and cancel
            ' retests.
            Dim idsReq = lista.Select(Function(x) x.IdEndRequerido.ToString(CultureInfo.InvariantCulture)).ToList()
            Dim csvReq = String.Join(",", idsReq)
            ' Sectors are accepted first while each item still carries its link id, which is
            ' stamped on every sector row.
            Await AceptarSectoresPendientesAsync(funciones, authId, lista)
            LimpiarMotivosRechazoRequeridos(funciones, csvReq)
            Dim anulados = AnularReensayosRequeridos(funciones, authId, csvReq)

            Dim aceptados = 0
            For Each e In lista
                AplicarEstadoUnionTrasInforme(funciones, authId, New MarcajeItemInforme With {
                                              .IdEndRequerido = e.IdEndRequerido,
                                              .IdUnion = e.IdUnion,
                                              .IdEnd = e.IdEnd})
                ' The counter grows once per processed item, so it always ends equal to the number
                ' of linked items.
                aceptados += 1
            Next

            Dim aviso = ""
            If sinVinculo > 0 Then
                ' For example, two unlinked items give "2 ensayo(s) sin vínculo con el informe: no
                ' se han revertido."
                aviso = sinVinculo.ToString(CultureInfo.InvariantCulture) & " ensayo(s) sin vínculo con el informe: no se han revertido."
            End If
            Return (aceptados, anulados, aviso)
        Catch ex As Exception
            ' Any exception returns zero counts, even when earlier steps have already written
            ' their changes.
            Return (0, 0, ex.Message)
        End Try
    End Function

    ''' <summary>Pasa a resultado=1 los sectores de los requeridos indicados que no lo tengan.</summary>
    Private Async Function AceptarSectoresPendientesAsync(funciones As Funciones,
                                                          authId As String,
                                                          lista As IList(Of EnsayoRechazadoInforme)) As Task
        Dim listaS = New List(Of Hashtable)()
        For Each e In lista
            ' One query per required id selects sectors that are not deleted and whose result is
            ' not 1.
            Dim dt = funciones.Consulta_datatable("SELECT id_end_sector FROM gstpr_wm_end_sectores WHERE f_eliminar IS NULL AND resultado <> " &
                1.ToString(CultureInfo.InvariantCulture) & " AND id_end_requerido = " & e.IdEndRequerido.ToString(CultureInfo.InvariantCulture))
            If dt IsNot Nothing Then
                For Each row As DataRow In dt.Rows
                    ' Each pending sector is queued with result 1 and the link id of the item it
                    ' came from.
                    listaS.Add(New Hashtable() From {{"id_end_sector", row("id_end_sector")}, {"id_end_requerido_r_i", e.IdEndRequeridoRi}, {"resultado", 1}, {"e_crear", authId}, {"f_crear", Now}})
                Next
            End If
        Next
        ' When no sector is pending, the method returns without calling the update.
        If listaS.Count = 0 Then Return
        ' All queued sectors are written in a single history-keeping update tagged with the revert
        ' procedure name.
        Await funciones.update_manteniendo_historico(listaS, "gstpr_wm_end_sectores", "id_end_sector", ProcRevertirRechazoInforme)
    End Function

End Module
