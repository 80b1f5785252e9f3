' Adds selected rows to a remesa and records field-marking dates for unions, going through the
' shared `Funciones` data helper. The remesa routine sorts rows by state into those needing
' marking first and those already marked. It bulk-marks the first group, then inserts requirement
' records into the remesa for both groups and sets the test state of the affected unions to 3. It
' runs the batch label procedure only when something was created. The field-marking routine
' updates each union's active marking row with history kept, or inserts a new row when none
' exists.
Option Strict On
Option Explicit On
Imports System.Globalization
Imports System.Threading.Tasks
Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>
    ''' Returns how many requirements were added to the remesa, how many rows were skipped, and the
    ''' last error text; any exception is caught and returned as the message instead of thrown.
    ''' </summary>
    Public Async Function AnadirUnionesSeleccionRemesaAsync(
    funciones As Funciones,
    authId As String,
    filas As IEnumerable(Of (id_union As Integer, cod_empleado As Integer, tk_estado As String)),
    idRemesa As Integer,
    Optional idInspector As Integer = 0) As Task(Of (procesadas As Integer, omitidas As Integer, ultimoError As String))

        If idRemesa <= 0 Then Return (0, 0, "Seleccione una remesa.")

        Dim requeridas As New List(Of (id_union As Integer, cod_empleado As Integer))
        Dim requeridasConRemesa As New List(Of (id_union As Integer, cod_empleado As Integer))
        Dim noRequeridas = 0
        ' A Nothing input is treated as empty, and the rows are materialized once because they are
        ' enumerated twice: once for the prefetch and once for the loop.
        Dim filasList As List(Of (id_union As Integer, cod_empleado As Integer, tk_estado As String)) = If(filas, Enumerable.Empty(Of (id_union As Integer, cod_empleado As Integer, tk_estado As String))()).ToList()
        ' Validation data is loaded once for all rows, so the per-row checks below do not query
        ' the database row by row.
        Dim validacionMarcaje As ValidacionMarcajeRemesaPrefetch = CargarValidacionMarcajeRemesa(funciones, filasList.Select(Function(f) (f.id_union, f.cod_empleado)))
        For Each fila In filasList
            ' States are compared trimmed and lower-cased; a Nothing state becomes empty and falls
            ' to Case Else, so it is counted as skipped.
            Select Case (If(fila.tk_estado, "").Trim().ToLowerInvariant())
                Case "sin_marcar"
                    ' An unmarked row with no diameter is skipped, one that already has a
                    ' requirement joins the remesa-only group, and any other must be marked before
                    ' it can join.
                    If Not validacionMarcaje.TieneDiametro(fila.id_union) Then
                        noRequeridas += 1
                    ElseIf validacionMarcaje.TieneRequerido(fila.id_union, fila.cod_empleado) Then
                        requeridasConRemesa.Add((fila.id_union, fila.cod_empleado))
                    Else
                        requeridas.Add((fila.id_union, fila.cod_empleado))
                    End If
                ' These states already imply a requirement, so the rows skip bulk marking and go
                ' straight to the remesa insertion path.
                Case "marcado", "ok_sin_informe", "n_a_sin_informe"
                    requeridasConRemesa.Add((fila.id_union, fila.cod_empleado))
                Case Else
                    noRequeridas += 1
            End Select
        Next

        Dim creados = 0
        Dim primerError = ""

        Try
            If requeridas.Count > 0 Then
                Dim re = Await EjecutarMarcarUnionesBulkAsync(funciones, authId, requeridas, "marcar_end_pe")
                Dim reMarcadoRemesa As (dtRequeridos As DataTable, numOmitidas As Integer, primerError As String) = re
                ' Only a non-blank error is kept, so an empty result does not overwrite an earlier
                ' message.
                If Not String.IsNullOrWhiteSpace(reMarcadoRemesa.primerError) Then primerError = reMarcadoRemesa.primerError
                noRequeridas += reMarcadoRemesa.numOmitidas

                If reMarcadoRemesa.dtRequeridos IsNot Nothing AndAlso reMarcadoRemesa.dtRequeridos.Rows.Count > 0 Then
                    Dim idsRequeridos As New List(Of Integer)
                    Dim idsUnion As New List(Of String)

                    For Each row As DataRow In reMarcadoRemesa.dtRequeridos.Rows
                        ' The first column of the returned table holds the requirement ids created
                        ' by the bulk marking.
                        idsRequeridos.Add(Convert.ToInt32(row(0), CultureInfo.InvariantCulture))
                    Next
                    ' The state query maps those requirement ids back to union ids; only unions
                    ' whose requirement appears in both results get their test state updated.
                    Dim dtEstadoRequeridas = CargarRequeridosEstadoRemesa(funciones, requeridas)
                    For Each rowEstado As DataRow In dtEstadoRequeridas.Rows
                        If idsRequeridos.Contains(Convert.ToInt32(rowEstado("id_end_requerido"), CultureInfo.InvariantCulture)) Then
                            idsUnion.Add(Convert.ToInt32(rowEstado("id_union"), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                        End If
                    Next

                    Dim creadosRemesa = Await InsertarRequeridosRemesaBulkAsync(
                    funciones,
                    authId,
                     idsRequeridos, idRemesa, "marcar_end_pe", idInspector
                    )
                    ' The state change and the counter depend on the insert reporting at least one
                    ' created row.
                    If creadosRemesa > 0 Then
                        Await ActualizarEstadoEnsayoUnionesAsync(funciones, authId, idsUnion, 3, "marcar_end_pe")
                        creados += creadosRemesa
                    End If
                End If
            End If

            If requeridasConRemesa.Count > 0 Then
                Dim dtEstado = CargarRequeridosEstadoRemesa(funciones, requeridasConRemesa)
                Dim idsRequeridosYaRevisados As New List(Of Integer)
                Dim idsUnionYaRevisada As New List(Of String)
                ' Rows already in a remesa or already tied to an informe are skipped and counted
                ' once per returned row, not once per input row.
                For Each row As DataRow In dtEstado.Rows
                    If Convert.ToInt32(row("id_remesa"), CultureInfo.InvariantCulture) > 0 Then
                        noRequeridas += 1
                        Continue For
                    End If
                    If Convert.ToInt32(row("id_informe"), CultureInfo.InvariantCulture) > 0 Then
                        noRequeridas += 1
                        Continue For
                    End If
                    idsRequeridosYaRevisados.Add(Convert.ToInt32(row("id_end_requerido"), CultureInfo.InvariantCulture))
                    idsUnionYaRevisada.Add(Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture))
                Next
                If idsRequeridosYaRevisados.Count > 0 Then
                    Dim creadosYaRevisados = Await InsertarRequeridosRemesaBulkAsync(
                    funciones,
                    authId,
                    idsRequeridosYaRevisados, idRemesa, "marcar_end_pe", idInspector)
                    If creadosYaRevisados > 0 Then
                        Await ActualizarEstadoEnsayoUnionesAsync(funciones, authId, idsUnionYaRevisada, 3, "marcar_end_pe")
                        creados += creadosYaRevisados
                    End If
                ElseIf dtEstado.Rows.Count = 0 AndAlso requeridasConRemesa.Count > 0 AndAlso creados = 0 AndAlso String.IsNullOrWhiteSpace(primerError) Then
                    noRequeridas += requeridasConRemesa.Count
                End If
            End If

            ' The label procedure runs only after at least one requirement entered the remesa.
            If creados > 0 Then
                funciones.ejecutar_insert("CALL asignar_etiquetas_batch();")
            End If

            Return (creados, noRequeridas, primerError)
        Catch ex As Exception
            ' The counts reflect the work done before the failure, so partial progress is still
            ' reported.
            Return (creados, noRequeridas, ex.Message)
        End Try
    End Function


    ''' <summary>
    ''' Records a field-marking date for each union and returns how many distinct valid ids were
    ''' handled, or zero with the exception message.
    ''' </summary>
    Public Async Function MarcarUnionesEnCampoAsync(
    funciones As Funciones,
    authId As String,
    idUniones As IEnumerable(Of Integer),
    fMarcado As Date) As Task(Of (numMarcadas As Integer, primerError As String))

        ' A Nothing input returns zero with no message, while a list with no positive ids returns
        ' an explanatory message.
        If idUniones Is Nothing Then Return (0, "")

        ' Non-positive ids are dropped and duplicates removed; for example, {5, 5, 0, 7} becomes
        ' {5, 7}.
        Dim ids = idUniones.Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return (0, "No hay uniones válidas.")

        Try
            ' The IN list is built only from integers formatted with the invariant culture.
            Dim inStr = String.Join(",", ids.Select(Function(x) x.ToString(CultureInfo.InvariantCulture)))
            Dim dt As DataTable = funciones.Consulta_datatable(
            "SELECT id_marcaje_localizacion, id_union FROM DodoM_marcado_union_en_campo WHERE f_eliminar IS NULL AND id_union IN (" & inStr & ")")
            Dim marcajePorUnion As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
            For Each fila As DataRow In dt.Rows
                ' If a union has several active marking rows, the last one read wins.
                marcajePorUnion(Convert.ToInt32(fila("id_union"), CultureInfo.InvariantCulture)) = Convert.ToInt32(fila("id_marcaje_localizacion"), CultureInfo.InvariantCulture)
            Next

            Dim actualizaciones As New List(Of Hashtable)
            Dim inserciones As New List(Of Hashtable)
            For Each idUnion As Integer In ids
                Dim idMarcajeLocalizacion As Integer = 0
                ' A union with an active marking row is updated through the history-keeping update
                ' keyed by its id; any other union gets a new inserted row.
                If marcajePorUnion.TryGetValue(idUnion, idMarcajeLocalizacion) Then
                    actualizaciones.Add(New Hashtable() From {
                        {"id_marcaje_localizacion", idMarcajeLocalizacion},
                        {"e_crear", authId},
                        {"f_crear", Now},
                        {"id_union", idUnion},
                        {"f_marcado", fMarcado.Date},
                        {"cod_empleado", authId}
                    }
                    )
                Else
                    inserciones.Add(New Hashtable() From {
                        {"e_crear", authId},
                        {"f_crear", Now},
                        {"id_union", idUnion},
                        {"f_marcado", fMarcado.Date},
                        {"cod_empleado", authId}
                    })
                End If
            Next

            If actualizaciones.Count > 0 Then
                Await funciones.update_manteniendo_historico(actualizaciones, "DodoM_marcado_union_en_campo", "id_marcaje_localizacion", "union_marcada")
            End If

            If inserciones.Count > 0 Then
                Dim dtIns As New DataTable()
                Await funciones.returning_update_multiple(inserciones, "DodoM_marcado_union_en_campo", "id_marcaje_localizacion", dtIns, "union_marcada")
            End If

            ' The result is the number of distinct ids processed, not the number of rows the
            ' database reports as affected.
            Return (ids.Count, "")
        Catch ex As Exception
            ' An exception returns zero even if the updates had already been applied.
            Return (0, ex.Message)
        End Try
    End Function

End Module
