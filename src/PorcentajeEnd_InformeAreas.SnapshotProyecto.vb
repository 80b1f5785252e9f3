Imports System.Globalization

''' <summary>
''' Piezas del dashboard de liberación END: snapshot de proyecto y de análisis en la sesión,
''' combos de filtro en segundo plano, cuadro y reglas desde BD, y la pestaña Spool.
''' </summary>
Partial Public Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

#Region "Snapshot de sesión"

    ''' <summary>
    ''' Carga (o reutiliza) el snapshot compartido del proyecto. Con forzarRecarga se descarta el
    ''' snapshot vigente del asunto antes de cargar.
    ''' </summary>
    Private Async Function CargarSnapshotProyectoAsync(forzarRecarga As Boolean) As Task
        Dim idAsunto As Integer = _asunto
        If idAsunto <= 0 Then Return
        If forzarRecarga Then PorcentajeEndLiberacionSesion.Invalidar(idAsunto)
        _sesion = Await Task.Run(Function() PorcentajeEndLiberacionSesion.Instancia().CargarProyecto(idAsunto, AddressOf ReportarProgresoAnalisisUi))
        ' A failed load leaves the session not ready; the cuadro then goes to the database.
        If _sesion IsNot Nothing AndAlso Not _sesion.EstaListo AndAlso Not String.IsNullOrWhiteSpace(_sesion.ErrorCarga) Then
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = "Snapshot proyecto: " & _sesion.ErrorCarga
        End If
    End Function

    ''' <summary>
    ''' Asegura el snapshot unión×END (UT/Rx + TT) del modo en la sesión. En modo silencioso no se
    ''' informa del progreso.
    ''' </summary>
    Private Async Function AsegurarSnapshotAnalisisSesionAsync(modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd,
                                                               silencioso As Boolean) As Task(Of Boolean)
        Dim sesion As PorcentajeEndLiberacionSesion = _sesion
        If sesion Is Nothing Then Return False
        Dim idAsunto As Integer = _asunto
        Dim reportar As Action(Of String) = If(silencioso, Nothing, New Action(Of String)(AddressOf ReportarProgresoAnalisisUi))
        Return Await Task.Run(Function() sesion.AsegurarAnalisisUnionSnapshot(idAsunto, modo, reportar))
    End Function

#End Region

#Region "Combos y cuadro"

    ''' <summary>Como CargarCombosFiltro, pero las consultas corren fuera del hilo de la UI.</summary>
    Private Async Function CargarCombosFiltroAsync() As Task
        Dim idAsunto As Integer = _asunto
        Dim lookups = Await Task.Run(Function() PorcentajeEndInformeConsultas.CargarLookupsInforme(idAsunto))
        Dim areas As DataTable = Await Task.Run(Function() PorcentajeEndInformeConsultas.CargarAreas(idAsunto))
        _lookups = lookups
        ' The area combo must be bound before the cascade, which reads the area id from it.
        EnlazarComboTodas(cmbArea, areas, "id", "cod")
        ActualizarCombosCascada(Nothing)
        InicializarCombosCampoTaller()
    End Function

    ''' <summary>Cuadro de liberación consultado en BD (sin snapshot de sesión).</summary>
    Private Function ConsultarCuadroLiberacionBd(filtro As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                 cfg As PorcentajeEndAsuntoConsultas.ConfigLiberacionEnd,
                                                 incluirSinRegla As Boolean) As PorcentajeEndLiberacionConsultas.CuadroLiberacionEndDatos
        Return PorcentajeEndLiberacionConsultas.CargarCuadroLiberacionEnd(filtro, cfg, incluirSinRegla)
    End Function

    ''' <summary>
    ''' Catálogo de reglas % END activas; los conteos se calculan después, a petición
    ''' («Calcular conteos»).
    ''' </summary>
    Private Function ConsultarCombinacionesReglaPendientes(filtro As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas) As DataTable
        Return PorcentajeEndInformeConsultas.CargarResumenReglas(filtro)
    End Function

#End Region

#Region "Spool y actividad"

    Private Function ConstruirTablaSpool(pivot As DataTable, codEnds As List(Of String), idAsunto As Integer) As DataTable
        Return PorcentajeEndSpoolAnalisisGrid.ConstruirTablaSpoolLiberacion(pivot, codEnds, idAsunto)
    End Function

    ''' <summary>Sin pivot para el alcance: se vacía la rejilla y se muestra el motivo.</summary>
    Private Sub MostrarSpoolSinPivot(datos As PorcentajeEndLiberacionAnalisis.DatosPivotAnalisisEnd)
        If dgvAnalisisSpool IsNot Nothing Then
            dgvAnalisisSpool.DataSource = Nothing
            dgvAnalisisSpool.Visible = False
        End If
        ActualizarTotalesSpool(Nothing, Nothing)
        Dim mensaje As String = If(datos Is Nothing OrElse String.IsNullOrWhiteSpace(datos.MensajeError),
                                   "Sin pivot Marcaje para liberacion spool.", datos.MensajeError)
        If lblAnalisisSpoolVacio IsNot Nothing Then
            lblAnalisisSpoolVacio.Text = mensaje
            lblAnalisisSpoolVacio.Visible = True
            lblAnalisisSpoolVacio.BringToFront()
        End If
        EstablecerTextoTab(_tabSpool, "Spool")
        If EstaEnTabSpool() Then
            lblEstado.ForeColor = Color.DimGray
            lblEstado.Text = mensaje
        End If
    End Sub

    Private Sub MostrarErrorSpoolAnalisis(ex As Exception, enTabSpool As Boolean)
        Dim mensaje As String = "Error cargando liberacion spool: " & If(ex Is Nothing, "error desconocido", ex.Message)
        If lblAnalisisSpoolVacio IsNot Nothing Then
            lblAnalisisSpoolVacio.Text = mensaje
            lblAnalisisSpoolVacio.Visible = True
            lblAnalisisSpoolVacio.BringToFront()
        End If
        ' The status bar belongs to whichever tab is in front; it is only written from the spool tab.
        If enTabSpool Then
            lblEstado.ForeColor = Color.DarkRed
            lblEstado.Text = mensaje
        End If
    End Sub

    ''' <summary>Al redimensionar, aplica los mínimos de tabla y gráficos cuando ya caben.</summary>
    Private Sub AjustarSplitActividadGraficos()
        If splitActContenido Is Nothing OrElse splitActContenido.Panel2Collapsed Then Return
        AjustarMinimosSplitActividad()
    End Sub

#End Region

End Class
