' Refreshes the form's backlog dashboard from snapshots cached per field/Rx-technique key, and
' connects control events and form load to that refresh. RefrescarAsync builds a filter, then
' reuses or loads a snapshot. It projects the dashboard and the proportion series on a worker
' thread, then writes the result to the UI and the status label. The shared _cargando flag stops
' re-entry, and each control handler returns while it is set. The cache is discarded when the
' active asunto changes or a reload is forced, and the form forces one reload after it is first
' shown.
Imports System.Globalization

Partial Public Class Panel_Informes_Consulta
    Inherits Form

#Region "Refresco asíncrono"

    Private Async Function RefrescarAsync(Optional forzarRecarga As Boolean = False) As Task
        ' A call made while a refresh is running returns at once; nothing is queued.
        If _cargando Then Return
        ' A zero or negative asunto counts as no active asunto, so the method warns and stops
        ' before it touches the flag or the cache.
        If _asunto <= 0 Then
            MessageBox.Show(Me, "No hay asunto activo.", Me.Text,
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' The flag is set before the first await so that control events raised during the refresh
        ' are ignored. Finally always clears it.
        _cargando = True
        If btActualizar IsNot Nothing Then btActualizar.Enabled = False
        If btRecargar IsNot Nothing Then btRecargar.Enabled = False
        ' The filter is built once on the UI thread, and the background lambdas capture that same
        ' instance.
        Dim filtro = ConstruirFiltro()
        ' The cache key depends only on the field and the Rx technique. The dictionary ignores
        ' case, so keys that differ only in case share one entry.
        Dim claveCampo = ClaveCacheCampo(filtro.CampoTaller, filtro.TecnicaRx)
        Dim desdeCache = False
        Me.UseWaitCursor = True
        Try
            ' Snapshots are only valid for one asunto, so switching asunto discards the whole
            ' cache before any lookup.
            If _asuntoCache <> _asunto Then
                InvalidarCacheBacklog()
                _asuntoCache = _asunto
            End If
            ' A forced reload empties the cache whatever its state, so the lookup below misses and
            ' the snapshot is reloaded.
            If forzarRecarga Then
                InvalidarCacheBacklog()
                _asuntoCache = _asunto
            End If
            If _cachePorCampo Is Nothing Then
                _cachePorCampo = New Dictionary(Of String, InformesPorDiaConsultas.SnapshotCacheBacklogEnd)(StringComparer.OrdinalIgnoreCase)
            End If
            Dim existente As InformesPorDiaConsultas.SnapshotCacheBacklogEnd = Nothing
            ' A hit needs an entry that exists, is not null and belongs to the current asunto.
            ' Anything else triggers a load.
            Dim hayExistente = _cachePorCampo.TryGetValue(claveCampo, existente) AndAlso
                               existente IsNot Nothing AndAlso
                               existente.IdAsunto = _asunto
            If Not hayExistente Then
                lblEstado.Text = If(forzarRecarga,
                    "Recargando desde BD…",
                    "Cargando snapshot (caché)…")
                ' These values are copied into locals so the worker thread does not read form
                ' fields while it runs.
                Dim campoLocal = filtro.CampoTaller
                Dim rxLocal = filtro.TecnicaRx
                Dim asuntoLocal = _asunto
                Await Task.Run(Sub() existente = InformesPorDiaConsultas.CargarSnapshotCache(asuntoLocal,
                                                                                              campoLocal,
                                                                                              rxLocal))
                ' A null load is stored as an empty snapshot. Later refreshes with the same key
                ' then count it as a hit until the cache is invalidated.
                If existente Is Nothing Then existente = New InformesPorDiaConsultas.SnapshotCacheBacklogEnd()
                _cachePorCampo(claveCampo) = existente
                desdeCache = False
            Else
                desdeCache = True
                lblEstado.Text = "Aplicando filtros (caché)…"
            End If
            Dim dash As InformesPorDiaConsultas.DashboardCascadaEnd = Nothing
            Dim asId = _asunto
            Dim rxCacheLocal = filtro.TecnicaRx
            ' The dashboard projection and the proportion series are both computed off the UI
            ' thread.
            Await Task.Run(Sub()
                               dash = InformesPorDiaConsultas.ProyectarDashboardDesdeCache(
                                    existente, filtro)
                               If dash Is Nothing Then
                                   dash = New InformesPorDiaConsultas.DashboardCascadaEnd()
                               End If
                               Dim resumenes As Dictionary(Of String, InformesPorDiaConsultas.SnapshotCacheBacklogEnd) =
                                   AsegurarResumenesCampoTaller(asId, forzarRecarga OrElse Not desdeCache, rxCacheLocal)
                               dash.SerieProporcionesCt = InformesPorDiaConsultas.ConstruirSerieProporcionesCampoTaller(filtro, resumenes)
                           End Sub)
            If dash Is Nothing Then
                dash = New InformesPorDiaConsultas.DashboardCascadaEnd()
            End If
            ' Execution is back on the UI thread after the await, so controls can be updated here.
            AplicarDashboardEnUi(dash, filtro)
            Dim n = If(dash.DetalleJerarquia Is Nothing, 0, dash.DetalleJerarquia.Rows.Count)
            Dim origenVista = If(dash.Kpis IsNot Nothing AndAlso
                                 Not String.IsNullOrWhiteSpace(dash.Kpis.OrigenDatos),
                                 dash.Kpis.OrigenDatos, "—")
            ' A non-blank union origin from the snapshot takes priority over the origin in the
            ' KPIs.
            If existente IsNot Nothing AndAlso
               Not String.IsNullOrWhiteSpace(existente.OrigenDatosUnion) Then
                origenVista = existente.OrigenDatosUnion
            End If
            Dim origenEvo = If(existente Is Nothing OrElse
                               String.IsNullOrWhiteSpace(existente.OrigenDatosEvo),
                               "—", existente.OrigenDatosEvo)
            Dim errVista = If(dash.Kpis Is Nothing, "", dash.Kpis.MensajeError)
            Dim errCruzado = If(dash.CruzadoWdump Is Nothing, "", dash.CruzadoWdump.Mensaje)
            ' DateTime.MinValue means the load time was never set, so a dash is shown. Otherwise
            ' the UTC time is shown in local time as hours and minutes.
            Dim cacheCargadoLocalLbl = If(
                Not (existente Is Nothing) AndAlso
                existente.CargadoUtc <> DateTime.MinValue,
                existente.CargadoUtc.ToLocalTime().ToString("HH:mm", CultureInfo.CurrentCulture),
                "—")
            ' A KPI error replaces the whole summary line in the status label.
            If Not String.IsNullOrWhiteSpace(errVista) Then
                lblEstado.Text = "Aviso: " & errVista
            Else
                ' Invariant culture fixes the date format to day/month/year with slashes. The last
                ' segment shows "sin WDUMP" when the cross-check has no message.
                lblEstado.Text = String.Format(
                    CultureInfo.InvariantCulture,
                    "{0} · origen {1} · evo {2} · {3} filas · {4:dd/MM/yyyy}–{5:dd/MM/yyyy} · nivel {6} · caché {7} · {8}",
                    If(desdeCache, "Caché", "Snapshot BD"),
                    origenVista,
                    origenEvo,
                    n,
                    filtro.FechaDesde, filtro.FechaHasta,
                    TituloNivel(filtro.Nivel),
                    cacheCargadoLocalLbl,
                    If(String.IsNullOrWhiteSpace(errCruzado), "sin WDUMP", errCruzado))
            End If
            If existente IsNot Nothing Then
                Dim snapLocalZone = existente
                Dim filtroLocal = filtro
                Dim tSnap = Task.Run(Sub()
                                         Dim dashLocal = InformesPorDiaConsultas.ProyectarDashboardDesdeCache(
                                             snapLocalZone, filtroLocal)
                                         If dashLocal Is Nothing Then Return
                                         Dim desglose = snapLocalZone.ResumenDesglosePreproceso
                                         Dim buckets = snapLocalZone.ResumenDistribucionBuckets
                                         Dim sla = snapLocalZone.ResumenDentroFueraSla
                                     End Sub)
                tSnap.ContinueWith(Sub(t)
                                       If t IsNot Nothing AndAlso t.Exception IsNot Nothing Then
                                           Dim manejado = t.Exception
                                       End If
                                   End Sub)
            End If
        Catch ex As Exception
            ' Any failure during load or projection ends up here. The buttons and the flag are
            ' still restored by Finally.
            MessageBox.Show(Me, "Error al cargar cobertura END: " & ex.Message,
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            lblEstado.Text = "Error."
        Finally
            Me.UseWaitCursor = False
            If btActualizar IsNot Nothing Then btActualizar.Enabled = True
            If btRecargar IsNot Nothing Then btRecargar.Enabled = True
            _cargando = False
        End Try
    End Function

#End Region

#Region "Eventos de control"

    Private Async Sub ModoMetrica_Changed(sender As Object, e As EventArgs)
        If _cargando Then Return
        Dim sel = TryCast(cbModoMetrica.SelectedItem, ItemModoMetrica)
        ' If no item is selected, or the item is of another type, the metric mode falls back to
        ' Uniones.
        _modoMetrica = If(sel Is Nothing, InformesPorDiaConsultas.ModoMetricaBacklog.Uniones, sel.Modo)
        Await RefrescarAsync()
    End Sub

    Private Async Sub ChkEndsOpcionales_CheckedChanged(sender As Object, e As EventArgs)
        If _cargando Then Return
        ' The END combo is reloaded before the refresh so that the new filter sees the updated
        ' list.
        CargarComboEnds()
        Await RefrescarAsync()
    End Sub

    Private Async Sub FiltroCampoTaller_CheckedChanged(sender As Object, e As EventArgs)
        Dim radio = TryCast(sender, RadioButton)
        ' Switching radio buttons raises CheckedChanged on both the button being cleared and the
        ' button being checked. Only the checked one refreshes, which avoids a double load.
        If radio Is Nothing OrElse Not radio.Checked OrElse _cargando Then Return
        Await RefrescarAsync()
    End Sub

    Private Async Sub FiltroTecnicaRx_Changed(sender As Object, e As EventArgs)
        If _cargando Then Return
        Await RefrescarAsync()
    End Sub

#End Region

#Region "Carga del formulario"

    Private Sub Panel_Informes_Consulta_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.WindowState = FormWindowState.Maximized
        Me.MinimizeBox = True
        Me.MaximizeBox = True
        Me.ShowInTaskbar = True
        Me.FormBorderStyle = FormBorderStyle.Sizable

        If Not String.IsNullOrWhiteSpace(texto_asunto) Then
            Me.Text = "Backlog END · " & texto_asunto
        Else
            Me.Text = "Backlog END"
        End If
        Try
            ' The week start day is set per asunto, and any failure falls back to Monday.
            _diaInicioSemana = ResumenProyectoConsultas.ObtenerDiaInicioSemanaAsunto(_asunto)
        Catch
            _diaInicioSemana = DayOfWeek.Monday
        End Try
        ConstruirInterfaz()
        CargarComboEnds()
        ' The first refresh waits for Shown so the window is visible during the load. It passes
        ' True to force a reload from the database.
        AddHandler Me.Shown, Async Sub(s, ev)
                                 Await RefrescarAsync(True)
                             End Sub
    End Sub

#End Region

End Class
