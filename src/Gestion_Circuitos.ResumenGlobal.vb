' Computes the form's global circuit summary and loads the circuit the user picks.
' CargarResumenGlobal puts placeholders in every indicator and runs three read queries on a
' background thread. It adds up the per-circuit inches into _pulgadasCircuito and running totals,
' then fills the indicators, progress bar and subtitle; a busy flag keeps two runs from
' overlapping. Picking a circuit shows its tab, loads its data and then regenerates the detail.
' Each step is timed through MedirPasoCargaCircuitoAsync under a wait overlay.
Imports System.Globalization
Imports MySqlConnector

Partial Public Class Gestion_Circuitos
    Inherits Form

#Region "Resumen global de circuitos"

    ''' <summary>
    ''' Recalcula los indicadores del resumen global. Si ya hay un cálculo en curso, la petición se
    ''' ignora.
    ''' </summary>
    Private Async Sub CargarResumenGlobal()
        ' Being an Async Sub, callers cannot await it, so this flag is the only thing stopping a
        ' second call from running while the first is still awaiting its queries.
        If _resumenGlobalOcupado Then Return
        _resumenGlobalOcupado = True
        Try

            ' Los textos provisionales salen a la vez; los indicadores pesados llegan después, sin
            ' bloquear la interfaz.
            For Each clave As String In ClavesGlobales()
                FijarKpi(clave, "…")
            Next

            ' The context fields are copied into locals so the background lambda reads the values
            ' current at the start rather than touching the fields from another thread.
            Dim asuntoActual As Integer = _asunto
            Dim authActual As String = _auth_id
            Dim idClienteActual As Integer = _id_cliente
            Dim sqlPulgadas As String = SqlPulgadasPorCircuito(asuntoActual)
            Dim sqlConteos As String = SqlConteosGlobales(asuntoActual)
            Dim sqlEnd As String = SqlEndGlobales(asuntoActual)

            ' Las tres consultas del resumen se ejecutan fuera del hilo de la interfaz. Las
            ' pulgadas por circuito se guardan también para el detalle.
            Dim trio = Await Task.Run(Function()
                                          ' The three queries run one after another inside a
                                          ' single background task; Item1 is inches per circuit,
                                          ' Item2 the counts and Item3 the END figures.
                                          Return Tuple.Create(
                                                 Ejecutar_ReadQuery(authActual, sqlPulgadas, idClienteActual),
                                                 Ejecutar_ReadQuery(authActual, sqlConteos, idClienteActual),
                                                 Ejecutar_ReadQuery(authActual, sqlEnd, idClienteActual))
                                      End Function)

            Dim tablas = trio
            ' The map is cleared only after the queries return. If one of them throws, the
            ' previous contents survive.
            _pulgadasCircuito.Clear()
            Dim totalPulgadas As Double = 0
            Dim totalSoldadas As Double = 0
            Dim totalPulgadasCampo As Double = 0
            Dim totalSoldadasCampo As Double = 0
            Dim totalPulgadasTaller As Double = 0
            Dim totalSoldadasTaller As Double = 0
            Dim numAvanzados As Integer = 0
            For Each rowC As DataRow In tablas.Item1.Rows
                Dim idCirc As Integer = ValorEntero(rowC, "id_circuito")
                If idCirc > 0 Then
                    ' Rows with no positive id are skipped entirely. A repeated id overwrites its
                    ' map entry, but both rows still add into the totals.
                    Dim pulgadas As Double = ValorDoble(rowC, "total_pulgadas")
                    Dim soldadas As Double = ValorDoble(rowC, "pulgadas_soldadas")
                    _pulgadasCircuito(idCirc) = {pulgadas, soldadas}
                    totalPulgadas += pulgadas
                    totalSoldadas += soldadas
                    totalPulgadasCampo += ValorDoble(rowC, "pulgadas_campo")
                    totalSoldadasCampo += ValorDoble(rowC, "soldadas_campo")
                    totalPulgadasTaller += ValorDoble(rowC, "pulgadas_taller")
                    ' Circuits with zero inches never count as advanced, which also avoids
                    ' dividing by zero; 150 welded of 200 gives 0.75, compared against
                    ' UmbralAvanceSoldadura.
                    totalSoldadasTaller += ValorDoble(rowC, "soldadas_taller")
                    ' El circuito cuenta como avanzado si su proporción soldada alcanza el umbral.
                    If pulgadas > 0 AndAlso soldadas / pulgadas >= UmbralAvanceSoldadura Then numAvanzados += 1
                End If
            Next
            ' Las tarjetas de circuito leen su avance de estas pulgadas.
            llenar_gb_datos_circuitos()
            ' When the counts query returns no rows, Nothing is what ValorEntero receives for each
            ' field below.
            Dim g As DataRow = If(tablas.Item2.Rows.Count > 0, tablas.Item2.Rows(0), Nothing)
            Dim total As Integer = ValorEntero(g, "total_circuitos")
            Dim faltas As Integer = ValorEntero(g, "circuitos_con_faltas")
            FijarKpi("g_total", total.ToString("N0", CultureInfo.CurrentCulture))
            ' Any circuit with shortfalls switches the number to the alert colour.
            FijarKpi("g_faltas", faltas.ToString("N0", CultureInfo.CurrentCulture), If(faltas > 0, ColorValorAlerta, ColorPieTexto))
            FijarKpi("g_aceptados", ValorEntero(g, "circuitos_aceptados").ToString("N0", CultureInfo.CurrentCulture))
            FijarKpi("g_avanzados", numAvanzados.ToString("N0", CultureInfo.CurrentCulture))
            FijarKpi("g_pulg_total", FormatoPulgadas(totalPulgadas))
            FijarKpi("g_pulg_campo", FormatoPulgadas(totalPulgadasCampo))
            FijarKpi("g_pulg_taller", FormatoPulgadas(totalPulgadasTaller))
            FijarKpi("g_pulg_sold", FormatoPulgadas(totalSoldadas))
            FijarKpi("g_pulg_sold_campo", FormatoPulgadas(totalSoldadasCampo))
            FijarKpi("g_pulg_sold_taller", FormatoPulgadas(totalSoldadasTaller))
            ' Pending is derived rather than queried: 1200 total minus 450 welded shows 750.
            FijarKpi("g_pulg_pdte", FormatoPulgadas(totalPulgadas - totalSoldadas))
            FijarKpi("g_pulg_pdte_campo", FormatoPulgadas(totalPulgadasCampo - totalSoldadasCampo))
            FijarKpi("g_pulg_pdte_taller", FormatoPulgadas(totalPulgadasTaller - totalSoldadasTaller))

            ' Fila is used to pick the single END row instead of the explicit row-count check
            ' above.
            Dim dr As DataRow = Fila(tablas.Item3)
            Dim requeridos As Integer = ValorEntero(dr, "requeridos")
            Dim ejecutados As Integer = ValorEntero(dr, "ejecutados")
            ' La barra mide pulgadas soldadas frente a pulgadas del trazado y, aparte, el avance
            ' real de END, para ver de un vistazo los dos ritmos.
            FijarKpi("g_avance", "Avance · pulgadas soldadas y END ejecutados")
            ' With no required END the second value is -1, the same value the error path passes
            ' for both bars.
            FijarAvance(_barraAvanceGlobal, Porcentaje(totalSoldadas, totalPulgadas), If(requeridos > 0, Porcentaje(ejecutados, requeridos), -1))
            ActualizarSubtitulo(total, faltas, totalSoldadas, totalPulgadas)
        Catch ex As Exception
            ' Un fallo al calcular el resumen no anula la pestaña: las hojas de circuito siguen.
            For Each clave As String In ClavesGlobales()
                ' On failure every placeholder is replaced, so no indicator is left showing the
                ' ellipsis.
                FijarKpi(clave, "error")
            Next
            FijarAvance(_barraAvanceGlobal, -1, -1)
            lb_subtitulo.ForeColor = Color.DarkRed
            lb_subtitulo.Text = "No se pudo calcular el resumen: " & ex.Message
        Finally
            ' Released in Finally so a later request can run even after an exception.
            _resumenGlobalOcupado = False
        End Try
    End Sub

#End Region

#Region "Carga del circuito elegido"

    Private Async Sub AlElegirCircuito(sender As Object, e As EventArgs)
        Dim idCircuito As Integer = CircuitoActivoId()
        If idCircuito <= 0 Then Return
        ' The previous action is restored in Finally, so telemetry from an outer action resumes
        ' once this load ends.
        Dim accionAnterior As String = TelemetriaUi.AccionActual
        TelemetriaUi.AccionActual = "circuito.elegir"
        Dim reloj As Stopwatch = Stopwatch.StartNew()
        Try
            Await DodoWaitOverlay.RunAsync(Me, "Cargando circuito...", Function() CargarCircuitoTrasElegirAsync(idCircuito), 3000)
        Finally
            reloj.Stop()
            ' Recorded in Finally, so the total time is logged whether the load succeeds or
            ' throws.
            TelemetriaUi.Registrar("circuito.elegir_total", CInt(reloj.ElapsedMilliseconds), Nothing, Nothing, Nothing, _asunto, Nothing, ContextoTelCircuito(idCircuito, "clic"))
            TelemetriaUi.AccionActual = accionAnterior
        End Try
    End Sub

    Private Async Function CargarCircuitoTrasElegirAsync(idCircuito As Integer) As Task
        MostrarPestanaCircuito()
        ' Se cede el turno para que la pestaña se pinte antes de la carga.
        Await Task.Yield()
        ' Data is loaded before the detail is regenerated, so the detail is built from the freshly
        ' loaded circuit.
        Await MedirPasoCargaCircuitoAsync("circuito.cargar_datos", idCircuito, "clic", Function() cargar_datos_circuito_async(idCircuito))
        Await MedirPasoCargaCircuitoAsync("circuito.regenerar_detalle", idCircuito, "clic", Function() RegenerarDetalleAsync())
    End Function

    Private Async Function MedirPasoCargaCircuitoAsync(accion As String, idCircuito As Integer, origen As String, trabajo As Func(Of Task)) As Task
        ' A missing task returns without logging a time or yielding.
        If trabajo Is Nothing Then Return
        Dim reloj As Stopwatch = Stopwatch.StartNew()
        Try
            Await trabajo()
        Finally
            reloj.Stop()
            TelemetriaUi.Registrar(accion, CInt(reloj.ElapsedMilliseconds), Nothing, Nothing, Nothing, _asunto, Nothing, ContextoTelCircuito(idCircuito, origen))
        End Try
        ' Yielding after each step lets the interface process pending messages between steps.
        Await Task.Yield()
    End Function

    Private Async Function cargar_datos_circuito_async(id_circuito As Integer) As Task
        If id_circuito <= 0 Then Return
        ' The generation value is taken before loading and handed to the pending-tab load below.
        Dim generacion As Integer = PrepararCargaDatosCircuito()
        Await MedirPasoCargaCircuitoAsync("circuito.paso.paralelo", id_circuito, "clic", Function() CargarDatosCircuitoEnParaleloAsync(id_circuito))
        RefrescarEstilo()
        ' Only the tab selected at this point is loaded here; the detail counters follow
        ' afterwards.
        Await CargarPestanaSiPendienteAsync(tab_circuito.SelectedTab, id_circuito, generacion, "clic")
        CargarContadoresDetalle(id_circuito, 250, True)
    End Function

#End Region

End Class
