' Queues the joints of selected batches into DodoM_lornerel_cola_weld and marks each queued row as
' authorized, returning counts of what happened. EncolarYAutorizarRemesas checks its inputs,
' confirms the table exists through TablaColaWeldExiste and resolves the Visual id_end. It then
' loads each batch's joint rows, and for each joint either finds a live row with IdColaViva or
' adds one with InsertarCola, then passes that id to AutorizarCola. A row is live when f_eliminar
' is NULL, a filter shared by the lookup, the authorize update and ContarPorEstado. All database
' access goes through the passed Funciones object, and nothing is kept between calls.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Globalization

''' <summary>
''' Encola en DodoM_lornerel_cola_weld las uniones de las remesas Generado JalnoVio y las autoriza.
''' </summary>
Public NotInheritable Class InformeVisualRemesaCola

    ''' <summary>
    ''' Tallies for one run. Encolados counts new inserts, YaEstaban counts joints that already had
    ''' a live row, and Autorizados counts successful authorize calls across both. For example,
    ''' three joints with one already queued and two inserted, all authorized, give 2, 1 and 3. Err
    ''' can be set while the counts are non-zero.
    ''' </summary>
    Public NotInheritable Class ResumenCola
        Public Property Encolados As Integer
        Public Property Autorizados As Integer
        Public Property YaEstaban As Integer
        Public Property Err As String = ""
    End Class

    ''' <summary>
    ''' Only shared members exist, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Queues every joint of each selected Generado JalnoVio batch under the Visual id_end and
    ''' authorizes it. A joint already queued is re-authorized instead of inserted. Failing batches
    ''' or joints are skipped, and only the first error message is kept.
    ''' </summary>
    Public Shared Function EncolarYAutorizarRemesas(funciones As Funciones, idAsunto As Integer, authId As String,
                                                    remesas As IEnumerable(Of InformeVisualRemesaConsultas.FilaRemesaVisual)) As ResumenCola
        Dim res As New ResumenCola
        If funciones Is Nothing OrElse idAsunto <= 0 Then
            res.Err = "Asunto o conexion no validos."
            Return res
        End If
        ' This check comes before any other query, so a missing table ends the call before any
        ' batch is read.
        If Not TablaColaWeldExiste(funciones) Then
            res.Err = "Falta la tabla DodoM_lornerel_cola_weld. Ejecute db/lornerel_cola_weld_pre.sql en PRE."
            Return res
        End If

        Dim idEndVisual = InformeVisualRemesaConsultas.ResolverIdEndVisual(funciones)
        If idEndVisual <= 0 Then
            res.Err = "No se encontro id_end de Visual."
            Return res
        End If
        Dim eAuth As Integer
        ' eAuth stays 0 when authId is Nothing, blank or not an integer, because appending ""
        ' turns Nothing into a string before Trim. A zero eAuth is later stored as NULL in e_crear
        ' and e_autorizar.
        Integer.TryParse((authId + "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, eAuth)

        ' A Nothing collection is treated as empty, which leads to the "no batches selected"
        ' message.
        Dim listaRem = If(remesas, Enumerable.Empty(Of InformeVisualRemesaConsultas.FilaRemesaVisual)()).ToList()
        ' Only batches in Generado JalnoVio with a positive batch id and report id are processed.
        ' Null entries are dropped.
        Dim seleccionadas = listaRem.Where(Function(f) f IsNot Nothing AndAlso f.IdRemesa > 0 AndAlso
                                           f.Estado = "Generado JalnoVio" AndAlso f.IdInforme > 0).ToList()
        If seleccionadas.Count = 0 Then
            res.Err = "No hay remesas Generado JalnoVio seleccionadas."
            Return res
        End If

        ' The brackets are needed because Rem is a Visual Basic keyword.
        For Each [rem] In seleccionadas
            Dim err As String = ""
            Dim dt = InformeVisualRemesaConsultas.CargarDetalleUnionesRemesa(funciones, idAsunto, [rem].IdRemesa, err)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                ' A batch that returns no rows without an error message is skipped silently and
                ' leaves Err unchanged.
                If err.Length > 0 AndAlso res.Err.Length = 0 Then res.Err = err
                Continue For
            End If

            ' A batch without a date is queued with today's date, which becomes fecha_informe.
            Dim fechaEncola As DateTime = If([rem].FechaRemesa, DateTime.Today)
            For Each dr As DataRow In dt.Rows
                Dim idUnion = ToInt(dr("id_union"))
                Dim idEndReq = ToInt(dr("id_end_requerido"))
                If idUnion <= 0 Then Continue For
                Dim idInf = [rem].IdInforme
                If idInf <= 0 Then Continue For

                ' The lookup key is joint, report and Visual id_end, and the batch id is not part
                ' of it. The same joint reached again under the same report is therefore counted
                ' in YaEstaban instead of being inserted twice.
                Dim idExistente = IdColaViva(funciones, idUnion, idInf, idEndVisual)
                If idExistente > 0 Then
                    res.YaEstaban += 1
                    ' Any non-negative result from ejecutar_update counts as authorized.
                    If AutorizarCola(funciones, idExistente, eAuth) Then res.Autorizados += 1
                    Continue For
                End If

                Dim codW = Txt(dr, "weld")
                Dim codD = Txt(dr, "dwg")
                Dim idC = InsertarCola(funciones, idAsunto, idUnion, idInf, idEndVisual, [rem].IdRemesa,
                                       codW, codD, "Visual", [rem].CodInforme, fechaEncola, eAuth)
                ' A failed insert returns 0, so the joint is skipped without a message or a
                ' counter change.
                If idC > 0 Then
                    res.Encolados += 1
                    If AutorizarCola(funciones, idC, eAuth) Then res.Autorizados += 1
                End If
            Next
        Next

        Return res
    End Function

    ''' <summary>
    ''' Maps each estado to the number of live rows for the asunto. The result is empty on invalid
    ''' input, a missing table or a Nothing result. Keys ignore case, so estado values that differ
    ''' only in case collapse into one key and the later row wins.
    ''' </summary>
    Public Shared Function ContarPorEstado(funciones As Funciones, idAsunto As Integer) As Dictionary(Of String, Integer)
        Dim d As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        If funciones Is Nothing OrElse idAsunto <= 0 OrElse Not TablaColaWeldExiste(funciones) Then Return d
        Dim sa = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim dt = funciones.Consulta_datatable(
            "SELECT estado, COUNT(*) AS n FROM DodoM_lornerel_cola_weld WHERE f_eliminar IS NULL AND id_asunto = " & sa & " GROUP BY estado", 30)
        If dt Is Nothing Then Return d
        For Each r As DataRow In dt.Rows
            Dim est = Convert.ToString(r("estado"), CultureInfo.InvariantCulture)
            d(est) = ToInt(r("n"))
        Next
        Return d
    End Function

    ''' <summary>
    ''' Looks the table up in information_schema for the current database. Any exception returns
    ''' False, so a connection failure reads as a missing table.
    ''' </summary>
    Public Shared Function TablaColaWeldExiste(funciones As Funciones) As Boolean
        If funciones Is Nothing Then Return False
        Try
            Dim n As Integer
            Integer.TryParse((funciones.Consulta_string(
                "SELECT COUNT(*) AS n FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = '" &
                "DodoM_lornerel_cola_weld'", "n") + "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, n)
            Return n > 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the id of one live row for the key, with LIMIT 1 picking one when there are several.
    ''' A result that does not parse as an integer becomes 0, which the caller treats as "not
    ''' queued".
    ''' </summary>
    Private Shared Function IdColaViva(funciones As Funciones, idUnion As Integer, idInforme As Integer, idEnd As Integer) As Integer
        Dim sql = "SELECT id_cola_weld FROM DodoM_lornerel_cola_weld WHERE f_eliminar IS NULL AND id_union = " &
                  idUnion.ToString(CultureInfo.InvariantCulture) & " AND id_informe = " & idInforme.ToString(CultureInfo.InvariantCulture) &
                  " AND id_end = " & idEnd.ToString(CultureInfo.InvariantCulture) & " LIMIT 1"
        Return ToInt(funciones.Consulta_string(sql, "id_cola_weld"))
    End Function

    ''' <summary>
    ''' Builds a one-row untyped DataTable whose column names match the queue table, and takes the
    ''' value returned by insert_tabla as the new id. New rows always start with resultado ACEPTADO
    ''' and estado PENDIENTE, and the caller authorizes them right afterwards. Any exception becomes
    ''' 0.
    ''' </summary>
    Private Shared Function InsertarCola(funciones As Funciones, idAsunto As Integer, idUnion As Integer,
                                         idInforme As Integer, idEnd As Integer, idRemesa As Integer,
                                         codUnion As String, codIso As String, codEnd As String, codInforme As String,
                                         fechaInforme As DateTime, eCrear As Integer) As Integer
        Dim dt As New DataTable
        dt.Columns.Add("id_asunto")
        dt.Columns.Add("id_union")
        dt.Columns.Add("id_informe")
        dt.Columns.Add("id_end")
        dt.Columns.Add("id_end_remesa")
        dt.Columns.Add("cod_union")
        dt.Columns.Add("cod_isometrico")
        dt.Columns.Add("cod_end")
        dt.Columns.Add("cod_informe")
        dt.Columns.Add("fecha_informe")
        dt.Columns.Add("resultado")
        dt.Columns.Add("estado")
        dt.Columns.Add("e_crear")
        dt.Columns.Add("f_crear")

        ' A non-positive batch id or creator id is stored as NULL. Dates are sent as invariant
        ' text, and f_crear uses local time.
        dt.Rows.Add(idAsunto, idUnion, idInforme, idEnd, If(idRemesa > 0, CObj(idRemesa), DBNull.Value),
                    codUnion, codIso, codEnd, codInforme, fechaInforme.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                    "ACEPTADO", "PENDIENTE", If(eCrear > 0, CObj(eCrear), DBNull.Value), Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture))
        Try
            Return funciones.insert_tabla(dt, "DodoM_lornerel_cola_weld")
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Only live rows whose estado is PENDIENTE, AUTORIZADO or ERROR are changed, so rows in any
    ''' other state keep their estado. An already AUTORIZADO row gets e_autorizar overwritten. An
    ''' exception returns False.
    ''' </summary>
    Private Shared Function AutorizarCola(funciones As Funciones, idCola As Integer, eAuth As Integer) As Boolean
        If idCola <= 0 Then Return False
        Dim sid = idCola.ToString(CultureInfo.InvariantCulture)
        Dim sa = If(eAuth > 0, eAuth.ToString(CultureInfo.InvariantCulture), "NULL")
        Dim sql = "UPDATE DodoM_lornerel_cola_weld SET estado = 'AUTORIZADO', e_autorizar = " & sa &
                  " WHERE id_cola_weld = " & sid & " AND f_eliminar IS NULL AND estado IN ('PENDIENTE','AUTORIZADO','ERROR')"
        Try
            Return funciones.ejecutar_update(sql) >= 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Nothing and DBNull give 0. NumberStyles.Integer rejects a decimal point, so "3.5" also gives
    ''' 0.
    ''' </summary>
    Private Shared Function ToInt(v As Object) As Integer
        If v Is Nothing OrElse v Is DBNull.Value Then Return 0
        Dim n = 0
        Integer.TryParse(Convert.ToString(v, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, n)
        Return n
    End Function

    ''' <summary>
    ''' Returns "" for a Nothing row, a column absent from the table or a DB null, and trims any
    ''' other value.
    ''' </summary>
    Private Shared Function Txt(row As DataRow, col As String) As String
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

End Class
