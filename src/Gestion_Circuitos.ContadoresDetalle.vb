' Loads the circuit detail counters, the test-line summary and the material counters in the
' background, and opens the new-task dialog for a grid row or a whole circuit. Each loader bumps
' its own generation counter, snapshots _asunto, _auth_id and _id_cliente, and runs
' BD.Consulta_DOTNET inside Task.Run. After the await, a result is dropped if a newer request has
' started, so only the latest call paints. CargarContadoresDetalle caches both of its results per
' circuit and, in the materials grid mode, ends by calling AsegurarContadoresMaterial. Both task
' entry points go through CrearTarea, which puts the returned name in the footer.
Partial Public Class Gestion_Circuitos
    Inherits Form

    Partial Private NotInheritable Class Celda
        Public ReadOnly Clave As String
        Public ReadOnly Rotulo As String
        ' Nothing para las calculadas: no son arrastrables
        Public ReadOnly Destino As DestinoTarjeta
        ''' <summary>
        ''' Leaving destino out gives Nothing, which marks the cell as a calculated one.
        ''' </summary>
        Public Sub New(clave As String, rotulo As String, Optional destino As DestinoTarjeta = Nothing)
            Me.Clave = clave
            Me.Rotulo = rotulo
            Me.Destino = destino
        End Sub
    End Class

    ' Antiparpadeo de la barra de avance
    Private NotInheritable Class PanelAvance
        Inherits Panel
        Public Sub New()
            ' Painting goes through an off-screen buffer in a single WM_PAINT, and the panel
            ' repaints whole on resize, so the progress bar is redrawn without flicker.
            Me.SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer _
                        Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
        End Sub
    End Class

    ' Los dos porcentajes; -1 marca el nivel "sin dato"
    Private NotInheritable Class AvanceBarra
        Public Produccion As Integer = -1
        Public Calidad As Integer = -1
    End Class

    ''' <summary>
    ''' Async Sub, so callers cannot await it; every failure of the query is caught here.
    ''' </summary>
    Private Async Sub CargarLineasPruebaEnFondo(idCircuito As Integer)
        If idCircuito <= 0 OrElse _lbPresionLineas Is Nothing Then Exit Sub
        ' If the call for circuit 5 is followed by one for circuit 7, the first sees gen 1 against
        ' 2 on return and paints nothing.
        _lineasPruebaGen += 1
        Dim gen As Integer = _lineasPruebaGen
        ' The background lambda uses these copies, not the fields, which may change while the
        ' query runs.
        Dim snapAsunto = _asunto, snapAuth = _auth_id, snapCod = _id_cliente
        Dim nWin = SqlLineasAgregadasCircuito(idCircuito, snapAsunto)
        Try
            Dim c As DataTable = Await System.Threading.Tasks.Task.Run(Function()
                                                                          Return BD.Consulta_DOTNET(nWin, snapAsunto, snapAuth, snapCod)
                                                                      End Function)
            ' Besides being the latest request, the result must still match the circuit shown now.
            If gen <> _lineasPruebaGen OrElse CircuitoActivoId() <> idCircuito Then Exit Sub
            If c Is Nothing OrElse c.Rows.Count = 0 Then
                _lbPresionLineas.Text = "" : _lbCategoriaLineas.Text = ""
                Exit Sub
            End If
            Dim f As New Funciones(snapAsunto, snapAuth, snapCod)
            _lbPresionLineas.Text = f.GetStr(c.Rows(0), "pres_lineas")
            _lbCategoriaLineas.Text = f.GetStr(c.Rows(0), "cat_lineas")
        Catch
            ' On error the labels are cleared only if no newer request has started.
            If gen = _lineasPruebaGen Then
                _lbPresionLineas.Text = "" : _lbCategoriaLineas.Text = ""
            End If
        End Try
    End Sub

    ' =================== DETALLE ===================

    ' Las dos consultas de los contadores van en segundo plano y se cachean por circuito
    Private Async Sub CargarContadoresDetalle(idCircuito As Integer, Optional diferirMs As Integer = 0, Optional usarCache As Boolean = True)
        If Not _kpis.ContainsKey("c_uniones") Then Exit Sub
        ' Los contadores de material quedan invalidados aunque el circuito siga
        InvalidarContadoresMaterial()
        If idCircuito <= 0 Then
            ' A circuit id of zero or less shows a dash in place of the counters.
            LimpiarContadoresDetalle("—")
            Exit Sub
        End If
        _contadoresPedidos += 1
        Dim gen As Integer = _contadoresPedidos
        ' Hasta que lleguen, "…"
        LimpiarContadoresAlcanceYEnd("…")
        LimpiarContadoresMaterial("…")
        ' Waiting diferirMs lets fast successive selections collapse, because the generation check
        ' that follows discards every call but the last.
        If diferirMs > 0 Then Await System.Threading.Tasks.Task.Delay(diferirMs)
        If gen <> _contadoresPedidos Then Exit Sub
        ' A cache hit needs the same circuit and both tables present; passing usarCache False
        ' forces both queries.
        If usarCache AndAlso _conteosCacheId = idCircuito AndAlso _conteosCacheConteos IsNot Nothing AndAlso _conteosCacheEnd IsNot Nothing Then
            PintarConteos(Fila(_conteosCacheConteos))
            PintarConteosEnd(Fila(_conteosCacheEnd))
            PintarAvanceCircuito(Fila(_conteosCacheConteos), Fila(_conteosCacheEnd))
        Else
            Dim snapAsunto = _asunto, snapAuth = _auth_id, snapCod = _id_cliente
            Dim nWin = CircuitoDetalleConsultas.SqlConteos(idCircuito, snapAsunto)
            Dim nEnd = CircuitoDetalleConsultas.SqlConteosEnd(idCircuito, snapAsunto)
            Try
                ' The two queries run at the same time; if either fails, WhenAll throws into the
                ' Catch.
                Dim tConteos = System.Threading.Tasks.Task.Run(Function()
                                                                   Return BD.Consulta_DOTNET(nWin, snapAsunto, snapAuth, snapCod)
                                                               End Function)
                Dim tEnd = System.Threading.Tasks.Task.Run(Function()
                                                               Return BD.Consulta_DOTNET(nEnd, snapAsunto, snapAuth, snapCod)
                                                           End Function)
                Await System.Threading.Tasks.Task.WhenAll(tConteos, tEnd)
                If gen <> _contadoresPedidos Then Exit Sub
                Dim rConteos = tConteos.Result
                Dim rEnd = tEnd.Result
                ' The cache is written only when both queries succeed and the request is still
                ' current.
                _conteosCacheId = idCircuito : _conteosCacheConteos = rConteos : _conteosCacheEnd = rEnd
                PintarConteos(Fila(rConteos))
                PintarConteosEnd(Fila(rEnd))
                PintarAvanceCircuito(Fila(rConteos), Fila(rEnd))
            Catch ex As Exception
                If gen <> _contadoresPedidos Then Exit Sub
                LimpiarContadoresAlcanceYEnd("error")
                ' -1 for both levels marks the progress bar as having no data.
                FijarAvance(_barraAvanceCircuito, -1, -1)
            End Try
        End If
        ' Reached after a cache hit, a load or a handled error; material counters follow only for
        ' a current request in Materiales mode.
        If gen <> _contadoresPedidos OrElse _modoGrid <> ModoGrid.Materiales Then Exit Sub
        AsegurarContadoresMaterial(idCircuito)
    End Sub

    ' Los contadores a nivel de material también van en segundo plano
    Private Async Sub CargarContadoresMaterial(idCircuito As Integer)
        ' This is a counter separate from _contadoresPedidos, so material loads supersede only
        ' each other.
        _materialesPedidos += 1
        Dim gen As Integer = _materialesPedidos
        ' Hasta que lleguen, "…"
        LimpiarContadoresMaterial("…")
        Dim snapAsunto = _asunto, snapAuth = _auth_id, snapCod = _id_cliente
        Dim n = CircuitoMaterialesConsultas.SqlConteos(idCircuito, snapAsunto)
        Try
            Dim t = System.Threading.Tasks.Task.Run(Function()
                                                        Return BD.Consulta_DOTNET(n, snapAsunto, snapAuth, snapCod)
                                                    End Function)
            Await t
            If gen <> _materialesPedidos Then Exit Sub
            PintarConteosMaterial(Fila(t.Result))
            ' The circuit is recorded as loaded only after a successful, current result.
            _idCircuitoMateriales = idCircuito
        Catch ex As Exception
            If gen <> _materialesPedidos Then Exit Sub
            LimpiarContadoresMaterial("error")
        End Try
    End Sub

    ' Crear una tarea sobre la referencia de la fila pulsada en la rejilla
    Private Async Sub AlPedirTareaDesdeRejilla(sender As Object, e As EventArgs)
        Dim z As DataGridViewRow = FilaDelMenu(sender)
        If z Is Nothing Then
            MsgBox("Pulse sobre una fila para crear la tarea.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim ctx = ContextoDeLaFila(z)
        If ctx Is Nothing Then
            MsgBox("Esa fila no lleva ninguna referencia sobre la que apuntar la tarea.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Await CrearTarea(ctx)
    End Sub

    ' Crear una tarea apuntada a un circuito entero
    Private Async Sub PedirTareaDeCircuito(it As SelectorLista.Item)
        If it Is Nothing OrElse it.Id <= 0 Then Exit Sub
        Await CrearTarea(New MiActividadTareasConsultas.ContextoNuevaTarea With {.OrigenTipo = "CIRCUITO", .IdCircuito = it.Id, .Referencia = "Circuito " & it.Cod})
    End Sub

    ' Abre el diálogo de nueva tarea y muestra en el pie lo que devuelve
    Private Async Function CrearTarea(ctx As MiActividadTareasConsultas.ContextoNuevaTarea) As Task
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nombre As String = Await MiActividadDlgTarea.NuevaAsync(Me, f, _auth_id, _asunto, ctx)
        ' An empty name leaves the footer unchanged.
        If nombre <> "" Then lb_pie.Text = nombre
    End Function

End Class
