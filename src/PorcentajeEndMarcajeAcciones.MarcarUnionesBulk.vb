' Marks joints for required tests in bulk. The public entry turns a table of id_union/id_end rows
' into pairs. The private worker drops pairs that fail the validation data, inserts requirement
' rows, adds sector rows for the new requirements, sets the joints' test state and syncs each
' pair. Results come back as (inserted rows or count, skipped count, message), where an empty
' message means no error. A separate helper links distinct positive requirement ids to one remesa
' in a single bulk insert.
Partial Public Module PorcentajeEndMarcajeAcciones

    ' =======================================================================
    '       MARCAR UNIONES — versión bulk / asincrónica
    ' =======================================================================

    ' ----------------------------------------------------------------------
    '  MARCADO CON ÁMBITO (pct 100 o PE)
    ' ----------------------------------------------------------------------
    Public Async Function MarcarUnionesPct100AmbitoAsync(
                          funciones As Funciones,
                          authId As String,
                          uniones As DataTable) As Task(Of (insertados As Integer, yaExistian As Integer, mensaje As String))

        ' A missing or empty table returns zero counts and no message, so no database work and no
        ' labelling call happen.
        If uniones Is Nothing OrElse uniones.Rows.Count = 0 Then
            Return (0, 0, "")
        End If

        Dim targets As New List(Of (idUnion As Integer, idEnd As Integer))
        For Each row As DataRow In uniones.Rows
            ' Both columns must exist and convert to Int32. A DBNull or non-numeric value throws
            ' here, outside any Try, before anything is written.
            targets.Add((Convert.ToInt32(row("id_union"), Globalization.CultureInfo.InvariantCulture),
                         Convert.ToInt32(row("id_end"), Globalization.CultureInfo.InvariantCulture)))
        Next

        ' "marcar_end_pe" is the origin tag that the worker passes to every write call.
        Dim resultado = Await EjecutarMarcarUnionesBulkAsync(funciones, authId, targets, "marcar_end_pe")
        Dim dtResultado As DataTable = resultado.Item1

        ' No inserted rows means every pair was skipped or the worker caught an error. The
        ' worker's message tells the two apart, and the labelling procedure is not called.
        If dtResultado Is Nothing OrElse dtResultado.Rows.Count = 0 Then
            Return (0, resultado.Item2, resultado.Item3)
        End If

        funciones.ejecutar_insert("CALL asignar_etiquetas_batch();")
        ' Example: 5 input rows with 2 skipped give (3, 2, "") when the insert returns 3 rows.
        Return (dtResultado.Rows.Count, resultado.Item2, resultado.Item3)
    End Function


    ''' <summary>
    ''' Validates the pairs, then writes requirements, sectors and joint state in that order,
    ''' because the sector rows need the requirement ids returned by the first insert.
    ''' </summary>
    Private Async Function EjecutarMarcarUnionesBulkAsync(
                           funciones As Funciones,
                           authId As String,
                           pares As IList(Of (idUnion As Integer, idEnd As Integer)),
                           origen As String) As Task(Of (dt As DataTable, yaExistian As Integer, mensaje As String))

        ' Counts every skipped pair, whether it failed TieneDiametro or TieneRequerido.
        Dim yaExistian = 0

        Dim paresValidos As New List(Of (idUnion As Integer, idEnd As Integer))

        If pares Is Nothing OrElse pares.Count = 0 Then
            Return (Nothing, 0, "")
        Else
            ' Validation data is loaded once for all pairs, so the loop below runs no query per
            ' pair.
            Dim pf = CargarValidacionMarcajeRemesa(funciones, pares)

            ' Duplicate pairs are not merged. Each is checked only against data loaded before the
            ' loop, so two identical new pairs both pass.
            For Each par In pares
                If Not pf.TieneDiametro(par.idUnion) Then
                    yaExistian += 1
                    Continue For
                End If

                If pf.TieneRequerido(par.idUnion, par.idEnd) Then
                    yaExistian += 1
                Else
                    paresValidos.Add(par)
                End If
            Next

            ' When every pair is skipped, the empty message tells callers this is not an error.
            If paresValidos.Count = 0 Then
                Return (Nothing, yaExistian, "")
            End If
        End If

        ' Any exception after this point becomes the returned message with a null table. Rows
        ' already written stay written.
        Try
            Dim dtInsertados As New DataTable()

            ' Insertar en bloque.
            Dim listaInserts As New List(Of Hashtable)
            For Each par In paresValidos
                listaInserts.Add(New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_union", par.idUnion},
                    {"id_end", par.idEnd},
                    {"liberado", 0}
                })
            Next

            ' The first column of the returned rows is read below as the new id_end_requerido
            ' values.
            Dim dtEndInsertados As DataTable = Await funciones.returning_update_multiple(
                listaInserts, "gstpr_wm_end_requeridos", "id_end_requerido", dtInsertados, origen)

            If dtEndInsertados Is Nothing OrElse dtEndInsertados.Rows.Count = 0 Then
                Return (Nothing, yaExistian, "No se pudo insertar END requeridos.")
            End If

            Dim listaSectores As New List(Of Hashtable)
            Dim listaEndReq As New List(Of String)
            For Each row As DataRow In dtEndInsertados.Rows
                ' Only values that parse as integers are kept and re-rendered invariantly, so the
                ' IN list below holds only digits.
                Dim idReqTexto As String = Convert.ToString(row(0), Globalization.CultureInfo.InvariantCulture)
                Dim idReqNumero As Long
                If Long.TryParse(idReqTexto, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idReqNumero) Then
                    listaEndReq.Add(idReqNumero.ToString(Globalization.CultureInfo.InvariantCulture))
                End If
            Next

            If listaEndReq.Count > 0 Then
                ' Joins each new requirement back to its joint's diameter and, through the plates,
                ' to an RX sector. If any join finds nothing, IFNULL falls back to sector 1.
                Dim dtSectores As DataTable = funciones.Consulta_datatable(
                "SELECT u.id_union, r.id_end_requerido, " &
                "IFNULL(x.id_sector_rx, 1) AS id_sector_rx " &
                "FROM gstpr_wm_uniones u " &
                "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales c " &
                "ON c.id_union=u.id_union AND c.f_eliminar IS NULL " &
                "LEFT JOIN gstpr_iso_diametros d ON d.id_diametro=c.diametro " &
                "LEFT JOIN gstpr_wm_sectores_rx x ON x.placas=d.placas " &
                "LEFT JOIN gstpr_wm_end_requeridos r " &
                "ON r.id_union=u.id_union AND r.f_eliminar IS NULL " &
                "WHERE u.f_eliminar IS NULL " &
                "AND r.id_end_requerido IN (" & String.Join(",", listaEndReq) & ")")

                ' One sector row is added per result row, so a joint with several active
                ' characteristic records can give a requirement more than one sector.
                For Each rowSec As DataRow In dtSectores.Rows
                    listaSectores.Add(New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_end_requerido", rowSec("id_end_requerido")},
                    {"id_sector_rx", rowSec("id_sector_rx")},
                    {"resultado", 0}
                })
                Next
            End If

            If listaSectores.Count > 0 Then
                Await funciones.returning_update_multiple(
                listaSectores, "gstpr_wm_end_sectores", "id_end_sector", dtInsertados, origen)
            End If

            ' Joint ids are made distinct, e.g. pairs (7,1),(7,2),(9,1) give "7","9", and each
            ' gets test state 2.
            Dim idUnionesInsertados = paresValidos.Select(Function(p) p.idUnion.ToString(Globalization.CultureInfo.InvariantCulture)).Distinct().ToList()
            Await ActualizarEstadoEnsayoUnionesAsync(funciones, authId, idUnionesInsertados, 2, origen)

            ' Los errores de sincronización no interrumpen el marcado.
            For Each par In paresValidos
                Try
                    ' Sync runs once per inserted pair, after the state update, and cannot change
                    ' the returned counts.
                    SyncTecnicaRxTrasMarcar(funciones, par.idUnion, par.idEnd, authId)
                Catch ex As Exception
                End Try
            Next

            ' The message is empty on success even if some sync calls failed.
            Return (dtEndInsertados, yaExistian, "")
        Catch ex As Exception
            Return (Nothing, yaExistian, ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Sets the test state on each active state record of the given joints, writing through
    ''' update_manteniendo_historico keyed on id_estado_union.
    ''' </summary>
    Private Async Function ActualizarEstadoEnsayoUnionesAsync(
                           funciones As Funciones,
                           authId As String,
                           idUniones As IList(Of String),
                           idEstadoEnsayo As Integer,
                           origen As String) As Task

        ' A null or empty list makes the whole method a no-op.
        If idUniones IsNot Nothing AndAlso idUniones.Count > 0 Then
            Dim idUnionesValidos = idUniones.Where(Function(x)
                                                       Dim numero As Long
                                                       ' Blank or non-numeric ids are dropped before they
                                                       ' reach the IN list. For example, {"7","","x","7"}
                                                       ' becomes {"7"}.
                                                       Return Not String.IsNullOrWhiteSpace(x) AndAlso Long.TryParse(x, numero)
                                                   End Function).Distinct().ToList()
            If idUnionesValidos.Count = 0 Then Exit Function

            Dim dtEstados As DataTable = funciones.Consulta_datatable(
                "SELECT id_estado_union, id_union " &
                "FROM gstpr_wm_datos_estados_union " &
                "WHERE f_eliminar IS NULL " &
                "AND id_union IN (" & String.Join(",", idUnionesValidos) & ")")

            Dim listaUpdates As New List(Of Hashtable)
            For Each row As DataRow In dtEstados.Rows
                ' Joints with no active state row produce no update, and this code does not create
                ' one for them.
                listaUpdates.Add(New Hashtable From {
                    {"e_crear", authId},
                    {"f_crear", Now},
                    {"id_union", row("id_union")},
                    {"id_estado_union", row("id_estado_union")},
                    {"id_estado_ensayo", idEstadoEnsayo}
                })
            Next

            If listaUpdates.Count > 0 Then
                Await funciones.update_manteniendo_historico(
                listaUpdates, "gstpr_wm_datos_estados_union", "id_estado_union", origen)
            End If
        End If
    End Function


    ''' <summary>
    ''' Inserta N filas en gstpr_wm_end_requeridos_r_i (una por requerido,
    ''' todas ligadas a la misma remesa) con UNA llamada bulk returning_update_multiple.
    ''' </summary>
    Private Async Function InsertarRequeridosRemesaBulkAsync(
                           funciones As Funciones,
                           authId As String,
                           idRequeridos As IEnumerable(Of Integer),
                           idRemesa As Integer,
                           origen As String,
                           Optional idInspector As Integer = 0) As Task(Of Integer)

        ' A remesa id of zero or less returns 0 with no query.
        If idRemesa <= 0 Then Return 0

        ' A null sequence is treated as empty, and non-positive or repeated ids are dropped, so
        ' each requirement is linked at most once per call.
        Dim ids = (If(idRequeridos, Enumerable.Empty(Of Integer)())).
                      Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return 0

        Dim dtInsert As New DataTable()
        Dim lista As New List(Of Hashtable)

        ' The inspector column is written only when an inspector id is given and
        ' EsquemaInspectorEnRiDisponible returns True.
        Dim incluirInspector As Boolean = (idInspector > 0) AndAlso
                                          PorcentajeEndRemesaInspectores.EsquemaInspectorEnRiDisponible()
        For Each idReq In ids
            ' Each requirement id must exist in gstpr_wm_end_requeridos, because Rows(0) is read
            ' without a check. Its joint id is then passed to existe_produccion_union for the
            ' production link.
            Dim h As New Hashtable From {
                {"e_crear", authId},
                {"f_crear", Now},
                {"id_end_requerido", idReq},
                {"id_end_remesa", idRemesa},
                {"id_datos_produccion_union", funciones.existe_produccion_union(funciones.Consulta_datatable_p("SELECT id_union FROM gstpr_wm_end_requeridos WHERE id_end_requerido = @id", New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id", idReq)}).Rows(0)(0))},
                {"cerrado", 0}
            }
            If incluirInspector Then h("id_inspector") = idInspector
            lista.Add(h)
        Next

        ' All rows go in one call, so one failure here propagates to the caller, because this
        ' method has no Try.
        Dim dt As DataTable = Await funciones.returning_update_multiple(
                                  lista, "gstpr_wm_end_requeridos_r_i", "id_end_requerido_r_i",
                                  dtInsert, origen)

        ' Returns the number of rows the insert returned, or 0 when the call gives back Nothing.
        Return If(dt IsNot Nothing, dt.Rows.Count, 0)
    End Function

End Module
