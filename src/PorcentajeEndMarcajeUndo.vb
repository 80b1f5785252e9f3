' Records which test links a report-marking action created so that the action can later be undone,
' and performs that undo. After the report dialog closes, ConstruirSnapshotTrasDialogoInforme
' tries progressively weaker sources and keeps the first Snapshot whose TieneAccion is true: first
' the dialog's undo rows, then rows recaptured from items, then rows built item by item. Deshacer
' later takes that snapshot and resolves any missing link id in gstpr_wm_end_requeridos_r_i. It
' then annuls the links in bulk and restores the test state of the affected joints. Every lookup
' returns 0 when nothing is found, so 0 consistently means "unknown".
Option Strict On
Option Explicit On

Imports System.Globalization

''' <summary>
''' Deshacer de marcaje por INFORME: anula los ensayos vinculados al informe y restaura el estado de las uniones.
''' </summary>
Public NotInheritable Class PorcentajeEndMarcajeUndo

    ''' <summary>
    ''' Ninguna marks an empty snapshot. Deshacer dispatches only InformeMarcaje; any other value
    ''' gets a "not reversible" message.
    ''' </summary>
    Public Enum TipoAccion
        Ninguna = 0
        InformeMarcaje = 1
    End Enum

    ''' <summary>
    ''' One undoable test link. IdEndRequeridoRi is the link row and may be 0 here, in which case it
    ''' is resolved at undo time. IdUnion and IdEnd are needed to rebuild items and to unlock
    ''' joints.
    ''' </summary>
    Public NotInheritable Class FilaInforme
        Public Property IdEndRequerido As Integer
        Public Property IdEndRequeridoRi As Integer
        Public Property IdUnion As Integer
        Public Property IdEnd As Integer
    End Class

    ''' <summary>
    ''' The defaults give empty strings and an empty list, so readers need no null checks on a fresh
    ''' instance.
    ''' </summary>
    Public NotInheritable Class Snapshot
        Public Property Tipo As TipoAccion = TipoAccion.Ninguna
        Public Property Descripcion As String = ""
        Public Property IdInforme As Integer
        Public Property CodInforme As String = ""
        Public Property FilasInforme As List(Of FilaInforme) = New List(Of FilaInforme)()

        Public ReadOnly Property TieneAccion As Boolean
            Get
                ' For InformeMarcaje this needs a positive report id and at least one row with a
                ' positive IdEndRequerido. The link id is not checked here. Any other type besides
                ' Ninguna counts as actionable.
                If Me.Tipo = TipoAccion.Ninguna Then Return False
                If Me.Tipo = TipoAccion.InformeMarcaje Then
                    If Me.IdInforme <= 0 Then Return False
                    Return Me.FilasInforme IsNot Nothing AndAlso
                           Me.FilasInforme.Any(Function(f) f IsNot Nothing AndAlso f.IdEndRequerido > 0)
                End If
                Return True
            End Get
        End Property
    End Class

    ''' <summary>Ítems con IDs para revertir union/end tras el guardado.</summary>
    Public Shared Function ItemsDesdeFilasUndo(filas As IEnumerable(Of FilaInforme)) As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)
        ' Rows without a joint or test id are dropped because they cannot become items again.
        ' IdEndRequerido is copied even when it is 0. Null input gives an empty list.
        Dim resultado = New List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)()
        If filas Is Nothing Then Return resultado

        For Each f In filas
            If f Is Nothing OrElse f.IdUnion <= 0 OrElse f.IdEnd <= 0 Then Continue For
            resultado.Add(New PorcentajeEndMarcajeAcciones.MarcajeItemInforme() With {
                .IdEndRequerido = f.IdEndRequerido,
                .IdUnion = f.IdUnion,
                .IdEnd = f.IdEnd
            })
        Next

        Return resultado
    End Function

    Public Shared Function CapturarFilasInformeMarcaje(funciones As Funciones,
                                                       idInforme As Integer,
                                                       items As IEnumerable(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)) As List(Of FilaInforme)
        ' Keeps only items whose required test is linked to this report. A missing required id is
        ' looked up from the joint and test. An item is skipped if either lookup yields 0, so the
        ' result can be shorter than the input.
        Dim resultado = New List(Of FilaInforme)()
        If funciones Is Nothing OrElse idInforme <= 0 OrElse items Is Nothing Then Return resultado

        For Each item In items
            Dim idReq = item.IdEndRequerido
            If idReq <= 0 Then idReq = funciones.id_end_requerido(item.IdUnion, item.IdEnd)
            If idReq <= 0 Then Continue For

            Dim idRi = IdRiVinculadoInforme(funciones, idReq, idInforme)
            If idRi <= 0 Then Continue For

            resultado.Add(New FilaInforme With {
                .IdEndRequerido = idReq,
                .IdEndRequeridoRi = idRi,
                .IdUnion = item.IdUnion,
                .IdEnd = item.IdEnd
            })
        Next

        Return resultado
    End Function

    ''' <summary>Extrae el código de informe visible desde el combo o desde el Resultado del diálogo.</summary>
    Public Shared Function ExtraerCodInformeVisible(codInforme As String, idInforme As Integer) As String
        ' Example: "(42) INF-7 · extra" gives idTxt "42" and then "INF-7". A blank code with id 5
        ' gives "5". A parsed id fills idInforme only when the caller passed 0 or less, and it
        ' only feeds the final fallback.
        Dim t = If(codInforme, "").Trim()

        If t.StartsWith("(", StringComparison.Ordinal) Then
            Dim p = t.IndexOf(")"c)
            ' The check p > 1 requires at least one character between the parentheses, so "()"
            ' leaves the text untouched.
            If p > 1 Then
                Dim idTxt = t.Substring(1, p - 1).Trim()
                Dim idParsed As Integer
                If Integer.TryParse(idTxt, NumberStyles.Integer, CultureInfo.InvariantCulture, idParsed) _
                   AndAlso idParsed > 0 AndAlso idInforme <= 0 Then
                    idInforme = idParsed
                End If
                ' If nothing follows ")", as in "(42)", the id text becomes the visible code.
                If p + 1 < t.Length Then
                    t = t.Substring(p + 1).Trim()
                ElseIf idTxt <> "" Then
                    t = idTxt
                End If
            End If
        End If

        If t <> "" Then
            Dim sep = t.IndexOf(" · ", StringComparison.Ordinal)
            ' The check sep > 0 means a separator at the very start is not cut, so the text is
            ' never reduced to empty this way.
            If sep > 0 Then t = t.Substring(0, sep).Trim()
        End If

        If t = "" AndAlso idInforme > 0 Then
            t = idInforme.ToString(CultureInfo.InvariantCulture)
        End If

        Return t
    End Function

    ''' <summary>
    ''' Construye el snapshot de undo tras cerrar el diálogo de informe. Prioriza el id_informe del Resultado.
    ''' </summary>
    Public Shared Function ConstruirSnapshotTrasDialogoInforme(funciones As Funciones,
                                                               dlg As PorcentajeEndDlgInforme.Resultado,
                                                               itemsOrig As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)) As Snapshot
        Dim snapshot = New Snapshot()
        If dlg Is Nothing OrElse dlg.IdInforme <= 0 Then Return snapshot

        ' Cancel sin operación real (antes de guardar contenido): no captures fila fantasma en el undo.
        If Not dlg.OperacionCompletada AndAlso dlg.Cancelado AndAlso dlg.Vinculados <= 0 AndAlso dlg.ResultadosAplicados <= 0 Then
            If dlg.FilasUndo Is Nothing OrElse dlg.FilasUndo.Count = 0 Then
                Return snapshot
            End If
        End If

        Dim codDb = PorcentajeEndMarcajeAcciones.CodInformePorId(funciones, dlg.IdInforme)
        ' The database code wins. The dialog's code is used only when the database lookup is
        ' blank.
        Dim codResultado = If(String.IsNullOrWhiteSpace(codDb), dlg.CodInforme, codDb)
        Dim itemsRefresh = ItemsRefreshDesdeDialogoInforme(dlg, itemsOrig)
        If itemsRefresh.Count = 0 AndAlso itemsOrig IsNot Nothing AndAlso itemsOrig.Count > 0 Then
            itemsRefresh = itemsOrig
        End If

        ' First attempt: take the dialog's undo rows as they are, filtered by
        ' SnapshotDesdeResultadoInforme.
        snapshot = SnapshotDesdeResultadoInforme(dlg.IdInforme, codResultado, dlg.FilasUndo)
        If snapshot.TieneAccion Then Return snapshot

        If itemsRefresh.Count > 0 Then
            ' Second attempt: if FilasUndo is empty, CapturarInformeMarcaje recaptures rows from
            ' the items and keeps only those already linked to this report.
            snapshot = CapturarInformeMarcaje(funciones, dlg.IdInforme, codResultado, itemsRefresh, dlg.FilasUndo)
            If snapshot.TieneAccion Then Return snapshot
        End If

        ' Last attempt: this keeps rows even when no link is found, storing IdEndRequeridoRi as 0
        ' so that DeshacerInformeMarcaje can retry the lookup. It also tolerates a null funciones.
        If itemsRefresh.Count > 0 Then
            Dim filas = New List(Of FilaInforme)()
            For Each item In itemsRefresh
                If item.IdUnion <= 0 OrElse item.IdEnd <= 0 Then Continue For
                Dim idReq = item.IdEndRequerido
                If idReq <= 0 AndAlso funciones IsNot Nothing Then
                    idReq = funciones.id_end_requerido(item.IdUnion, item.IdEnd)
                End If
                If idReq > 0 Then
                    Dim idRi = 0
                    If funciones IsNot Nothing Then idRi = IdRiInformeRequerido(funciones, idReq, dlg.IdInforme)
                    filas.Add(New FilaInforme With {
                        .IdEndRequerido = idReq,
                        .IdEndRequeridoRi = idRi,
                        .IdUnion = item.IdUnion,
                        .IdEnd = item.IdEnd
                    })
                End If
            Next
            If filas.Count > 0 Then
                snapshot = SnapshotDesdeResultadoInforme(dlg.IdInforme, codResultado, filas)
            End If
        End If

        ' The result may still be an empty snapshot, which callers detect through TieneAccion.
        Return snapshot
    End Function

    Friend Shared Function ItemsRefreshDesdeDialogoInforme(dlg As PorcentajeEndDlgInforme.Resultado,
                                                           itemsOrig As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)) As List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme)
        ' Items are taken in order of priority: undo rows first, then the dialog's linked items,
        ' then the original items. The dlg argument must not be null, as the only caller checks
        ' beforehand.
        Dim itemsRefresh = ItemsDesdeFilasUndo(dlg.FilasUndo)
        If itemsRefresh.Count > 0 Then Return itemsRefresh

        If dlg.ItemsVinculados IsNot Nothing AndAlso dlg.ItemsVinculados.Count > 0 Then
            Return dlg.ItemsVinculados
        End If

        Return If(itemsOrig, New List(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme))
    End Function

    Public Shared Function SnapshotDesdeResultadoInforme(idInforme As Integer,
                                                         codInforme As String,
                                                         filas As List(Of FilaInforme)) As Snapshot
        ' CodInforme is normalised even when the snapshot ends up empty.
        Dim snapshot = New Snapshot() With {
            .IdInforme = idInforme,
            .CodInforme = ExtraerCodInformeVisible(codInforme, idInforme)
        }
        If idInforme <= 0 OrElse filas Is Nothing OrElse filas.Count = 0 Then Return snapshot

        snapshot.FilasInforme = filas.Where(Function(f) f IsNot Nothing AndAlso f.IdEndRequerido > 0).ToList()
        If snapshot.FilasInforme.Count = 0 Then Return snapshot

        ' Tipo stays Ninguna unless at least one row survives the filter. For example, code
        ' "INF-7" with 3 rows gives "Informe INF-7 · 3 ensayo(s)".
        snapshot.Tipo = TipoAccion.InformeMarcaje
        snapshot.Descripcion = "Informe " & snapshot.CodInforme & " · " & snapshot.FilasInforme.Count.ToString(CultureInfo.InvariantCulture) & " ensayo(s)"
        Return snapshot
    End Function

    ''' <summary>Construye snapshot de undo de informe.</summary>
    Public Shared Function CapturarInformeMarcaje(funciones As Funciones, idInforme As Integer, codInforme As String, items As IEnumerable(Of PorcentajeEndMarcajeAcciones.MarcajeItemInforme), Optional filasPrecargadas As List(Of FilaInforme) = Nothing) As Snapshot
        ' Unlike SnapshotDesdeResultadoInforme, preloaded rows are used without filtering.
        ' TieneAccion can therefore still be false when all rows lack a required id.
        Dim snapshot = New Snapshot() With {
            .IdInforme = idInforme,
            .CodInforme = ExtraerCodInformeVisible(codInforme, idInforme)
        }
        If funciones Is Nothing OrElse idInforme <= 0 Then Return snapshot

        Dim filas = filasPrecargadas
        If filas Is Nothing OrElse filas.Count = 0 Then
            filas = CapturarFilasInformeMarcaje(funciones, idInforme, items)
        End If
        snapshot.FilasInforme = If(filas, New List(Of FilaInforme)())
        If snapshot.FilasInforme.Count = 0 Then Return snapshot

        snapshot.Tipo = TipoAccion.InformeMarcaje
        Dim n = snapshot.FilasInforme.Count.ToString(CultureInfo.InvariantCulture)
        Dim etiq = snapshot.CodInforme
        ' The label falls back to the numeric id when the normalised code is blank.
        If etiq = "" Then etiq = idInforme.ToString(CultureInfo.InvariantCulture)
        snapshot.Descripcion = "Informe " & etiq & " · " & n & " ensayo(s)"
        Return snapshot
    End Function

    ''' <summary>
    ''' Returns a count and a message, where a count of 0 means nothing was undone. Null inputs and
    ''' unactionable snapshots return early without touching the database.
    ''' </summary>
    Public Shared Function Deshacer(snapshot As Snapshot, funciones As Funciones) As ValueTuple(Of Integer, String)
        If snapshot Is Nothing OrElse Not snapshot.TieneAccion Then
            Return (0, "No hay ninguna acción que deshacer.")
        End If
        If funciones Is Nothing Then
            Return (0, "Funciones no disponibles.")
        End If

        Select Case snapshot.Tipo
            Case TipoAccion.InformeMarcaje
                Return DeshacerInformeMarcaje(snapshot, funciones)
            Case Else
                Return (0, "Tipo de acción no reversible.")
        End Select
    End Function

    Public Shared Function DeshacerAsync(snapshot As Snapshot, funciones As Funciones) As Threading.Tasks.Task(Of ValueTuple(Of Integer, String))
        ' Runs the synchronous Deshacer on the thread pool. Deshacer blocks on the bulk async
        ' call, so this keeps that wait off the caller's thread.
        Return Threading.Tasks.Task.Run(Function() Deshacer(snapshot, funciones))
    End Function

    Private Shared Function DeshacerInformeMarcaje(snapshot As Snapshot, funciones As Funciones) As ValueTuple(Of Integer, String)
        If snapshot.FilasInforme Is Nothing OrElse snapshot.FilasInforme.Count = 0 Then
            Return (0, "No hay ensayos registrados para deshacer.")
        End If

        ' Each triple holds the required test id, the link id and the joint id passed to the bulk
        ' annul.
        Dim pares = New List(Of ValueTuple(Of Integer, Integer, Integer))()
        For Each f In snapshot.FilasInforme
            If f Is Nothing OrElse f.IdEndRequerido <= 0 Then Continue For
            Dim idRi = f.IdEndRequeridoRi
            If idRi <= 0 AndAlso snapshot.IdInforme > 0 Then
                ' This resolves link ids that were stored as 0, such as the rows made by the last
                ' fallback in ConstruirSnapshotTrasDialogoInforme.
                idRi = IdRiInformeRequerido(funciones, f.IdEndRequerido, snapshot.IdInforme)
            End If
            If idRi > 0 Then
                pares.Add((f.IdEndRequerido, idRi, f.IdUnion))
            End If
        Next

        If pares.Count = 0 Then Return (0, "Ningún ensayo pudo deshacerse.")

        Dim idEmpleado = If(funciones._auth_id, "")
        ' From its use, the result is read as the annulled count, the ids of unlocked joints and a
        ' message, and "deshacer_informe_pe" is passed as the reason.
        Dim res = PorcentajeEndMarcajeAcciones.AnularEnsayosDeInformeBulkAsync(funciones, idEmpleado, pares, "deshacer_informe_pe").GetAwaiter().GetResult()
        If res.Item1 = 0 Then
            Return (0, If(String.IsNullOrWhiteSpace(res.Item3), "Ningún ensayo pudo deshacerse.", res.Item3))
        End If

        Dim desbloqueadas = If(res.Item2, New List(Of String)())
        ' If the bulk call names no joints, the snapshot's own joint ids are used instead, without
        ' duplicates. For example, joints 10, 10 and 12 give "10" and "12".
        If desbloqueadas.Count = 0 Then
            For Each par In pares
                If par.Item3 > 0 Then
                    Dim s = par.Item3.ToString(CultureInfo.InvariantCulture)
                    If Not desbloqueadas.Contains(s) Then desbloqueadas.Add(s)
                End If
            Next
        End If

        If desbloqueadas.Count > 0 Then
            RestaurarEstadoUnionesRemesa(funciones, desbloqueadas)
        End If

        ' The reported count comes from the bulk call and not from pares.Count.
        Return (res.Item1, If(res.Item3, ""))
    End Function

    ''' <summary>Uniones de los ensayos anulados: actualiza su id_estado_ensayo.</summary>
    Private Shared Sub RestaurarEstadoUnionesRemesa(funciones As Funciones, idsUnion As List(Of String))
        ' Only the joints that desbloqueo_estado returns are updated, with state 3 in the
        ' id_estado_ensayo column.
        If funciones Is Nothing OrElse idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return

        Dim desbloqueadas = funciones.desbloqueo_estado("gstpr_wm_estados_ensayos", 3, idsUnion)
        If desbloqueadas Is Nothing OrElse desbloqueadas.Count = 0 Then Return

        ' The timestamp is the local time formatted with the current culture by CStr.
        Dim ahora = CStr(Now)
        funciones.añadir_estado_uniones("update", desbloqueadas, 3, "id_estado_ensayo", ahora)
    End Sub

    Public Shared Function IdRiInformeRequerido(funciones As Funciones, idRequerido As Integer, idInforme As Integer) As Integer
        ' This is a public entry point to the same lookup used internally.
        Return IdRiVinculadoInforme(funciones, idRequerido, idInforme)
    End Function

    Private Shared Function IdRiVinculadoInforme(funciones As Funciones, idRequerido As Integer, idInforme As Integer) As Integer
        ' Returns 0 for invalid input, for no match or for a value that does not parse, so callers
        ' treat 0 as "no link".
        If funciones Is Nothing OrElse idRequerido <= 0 OrElse idInforme <= 0 Then Return 0
        ' This picks the newest link (highest id) that is not deleted for this required test and
        ' report. Both ids are formatted with the invariant culture before being concatenated.
        Dim sql = "SELECT id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i " &
                  "WHERE f_eliminar IS NULL AND id_end_requerido = " & idRequerido.ToString(CultureInfo.InvariantCulture) &
                  " AND id_end_informe = " & idInforme.ToString(CultureInfo.InvariantCulture) &
                  " ORDER BY id_end_requerido_r_i DESC LIMIT 1"
        Dim s = funciones.Consulta_string(sql, "id_end_requerido_r_i")
        If String.IsNullOrWhiteSpace(s) Then Return 0
        Dim n As Integer
        If Integer.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then Return n
        Return 0
    End Function

End Class
