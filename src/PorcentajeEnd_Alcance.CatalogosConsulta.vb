' Loads the form's lookup catalogs and runs the main query, each on a background thread through
' Task.Run, then writes the results back to combo boxes, cached fields and the grid.
' CargarCatalogosInicialesAsync fills the technician and saved-scope lists and stores every
' catalog in fields. It also hands the circuit and isometric catalogs to the search filters once,
' so their modals search in memory. OnConsultar builds a filter from the UI, runs the query with
' fallback, and keeps the selected ENDs, END columns and RX technique beside the resulting
' DataTable. Both methods check IsDisposed after the await, because the form can close while the
' background work runs.
Partial Public Class PorcentajeEnd_Alcance
    Inherits Form

    Private Async Function CargarCatalogosInicialesAsync() As Task
        Try
            lblEstado.Text = "Cargando catálogos… (puede usar otros formularios)"

            ' _asunto is copied into a local so the background lambda uses the value read on the
            ' UI thread, not the field.
            Dim asuntoLoc As String = _asunto
            Dim res = Await Task.Run(Function() PorcentajeEndAlcanceConsultas.CargarCatalogosEIniciales(asuntoLoc))
            ' The form may have been closed during the await, so it returns before touching any
            ' control.
            If IsDisposed Then Return

            Dim cat = res

            cboTecnico.Items.Clear()
            cboTecnico.Items.Add("(Todos)")
            If cat.Tecnicos IsNot Nothing Then
                For Each tc In cat.Tecnicos
                    cboTecnico.Items.Add(tc)
                Next
            End If
            cboTecnico.SelectedIndex = 0

            _catArea = cat.Area
            _catCircuitos = cat.Circuitos
            _catIsometricos = cat.Isometricos
            ' Caches para los modales de búsqueda, fijados UNA vez al cargar (sin ir al SQL en cada
            ' interacción del usuario en la búsqueda interna del modal).
            If _filtroCircuito IsNot Nothing Then _filtroCircuito.FijarCatalogo(_catCircuitos)
            If _filtroIsometrico IsNot Nothing Then _filtroIsometrico.FijarCatalogo(_catIsometricos)

            _catMaterial = cat.Material
            _catDiametro = cat.Diametro
            _catSchedule = cat.Schedule
            _catEspecificacion = cat.Especificacion
            _catTipoUnion = cat.TipoUnion

            _facetasNotas = cat.FacetasNotas
            _facetasFilas = ConstruirFilasFacetas(cat.FacetasBase)
            GuardarFacetasEnds(cat.FacetasEnds)
            If cboDiametroClase IsNot Nothing Then cboDiametroClase.SelectedIndex = 0
            If cboEspecTt IsNot Nothing Then cboEspecTt.SelectedIndex = 0

            RellenarClbEnds(cat.Ends, False)

            ' Facet filters are recalculated only after the base facets, the END facets and the
            ' END checklist have all been set, and _deseadosFiltro is cleared afterwards.
            RecalcularFacetasFiltros()
            _deseadosFiltro = Nothing

            AjustarAnchosFiltrosMulti()

            ' The handler is detached while the list is rebuilt, so clearing the items and
            ' selecting "(Ninguno)" do not fire OnAlcanceGuardadoChanged. The Finally block
            ' reattaches it even if adding an item throws.
            RemoveHandler cboAlcancesGuardados.SelectedIndexChanged, AddressOf OnAlcanceGuardadoChanged
            Try
                cboAlcancesGuardados.Items.Clear()
                cboAlcancesGuardados.Items.Add("(Ninguno)")
                If cat.Guardados IsNot Nothing Then
                    For Each ag In cat.Guardados
                        cboAlcancesGuardados.Items.Add(ag)
                    Next
                End If
                cboAlcancesGuardados.SelectedIndex = 0
            Finally
                AddHandler cboAlcancesGuardados.SelectedIndexChanged, AddressOf OnAlcanceGuardadoChanged
            End Try

            ActualizarNombreSugerido(True)
            lblEstado.Text = "Catálogos listos · pulse Consultar"
        Catch ex As Exception
            ' A load error is shown only in the status label, and it is dropped if the form is
            ' already gone.
            If Not IsDisposed Then
                lblEstado.Text = "Error cargando catálogos: " & ex.Message
            End If
        End Try
    End Function

    ' ══════════════════════════════ CONSULTAR ══════════════════════════════
    Private Async Sub OnConsultar(ByVal sender As Object, ByVal e As EventArgs)
        ' A click that arrives while a query is pending returns at once. The flag is checked and
        ' set on the UI thread before the first await.
        If _consultaEnCurso Then Return
        _consultaEnCurso = True
        Try
            If btConsultar IsNot Nothing Then btConsultar.Enabled = False
            lblEstado.Text = "Consultando… (puede cambiar a otros formularios)"

            Dim ess As PorcentajeEndAlcanceConsultas.FiltroAlcance = ConstruirFiltroDesdeUi()
            Dim nEnds As Integer = ess.EndsSeleccionados.Count
            Dim nEndsColumnasSql As Integer = ess.EndsColumnas.Count
            Dim modoTxt As String = If(ess.WeldingCompleto, "welding completo", "requeridos pendientes")

            Dim coinTxt As String
            ' Example: with 4 ENDs and MinCoincidenciasEnd = 2, the label shows "≥2/4". A minimum
            ' that is unset, below 1, or 4 or more gives "=4/4", and no selected END gives "sin
            ' END".
            If nEnds <= 0 Then
                coinTxt = "sin END"
            ElseIf ess.MinCoincidenciasEnd.HasValue AndAlso ess.MinCoincidenciasEnd.Value >= 1 AndAlso ess.MinCoincidenciasEnd.Value < nEnds Then
                coinTxt = "≥" & ess.MinCoincidenciasEnd.Value.ToString(System.Globalization.CultureInfo.InvariantCulture) & "/" & nEnds.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Else
                coinTxt = "=" & nEnds.ToString(System.Globalization.CultureInfo.InvariantCulture) & "/" & nEnds.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If

            Dim captura =
                Await Task.Run(Function() PorcentajeEndAlcanceConsultas.EjecutarConsultaConFallback(ess))

            ' El usuario pudo cerrar el formulario o abrir otro mientras tanto.
            If IsDisposed Then Return

            Dim dt As DataTable = captura.Dt

            _modoPendienteTecnico = False

            _dtConsulta = dt
            ' The END lists are copied into new lists, so the stored result keeps the selection it
            ' was queried with.
            _endsConsulta = New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)(ess.EndsSeleccionados)
            _endsColumnasConsulta = New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)(ess.EndsColumnas)
            _tecnicaRxConsulta = If(ess.TecnicaRx, "")
            _idAlcanceActual = 0

            DescongelarColumnas(dgv)

            ' Unbinding first makes the grid drop the previous table's columns before the new
            ' table, whose END columns can differ, is bound and formatted.
            dgv.DataSource = Nothing
            dgv.DataSource = dt
            AplicarColumnasGrid(dgv)
            ActualizarConteoGrid()

            ' An empty origin is shown as "sql_vivo".
            Dim origen As String = If(String.IsNullOrWhiteSpace(captura.Origen), "sql_vivo", captura.Origen)
            Dim tecRxTxt As String = If(String.IsNullOrWhiteSpace(ess.TecnicaRx), "todas", ess.TecnicaRx)
            lblEstado.Text = "Filas: " & dt.Rows.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                             " · modo " & modoTxt &
                             " · coincidencias " & coinTxt &
                             " · cols END " & nEndsColumnasSql.ToString(System.Globalization.CultureInfo.InvariantCulture) &
                             " · técnica " & tecRxTxt & " · " & origen
        Catch ex As Exception
            If Not IsDisposed Then
                lblEstado.Text = "Error: " & ex.Message
                MsgBox("Error en consulta Alcance: " & ex.Message, MsgBoxStyle.Exclamation)
            End If
        Finally
            ' This runs after success, after an error, and after the early return on disposal, so
            ' the flag never stays set.
            _consultaEnCurso = False
            If Not IsDisposed AndAlso btConsultar IsNot Nothing Then btConsultar.Enabled = True
        End Try
    End Sub

End Class
