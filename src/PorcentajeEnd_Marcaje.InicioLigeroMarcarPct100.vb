' Initializes the form's scope view and handles two bulk actions from it: marking every unmarked
' union at 100% for one END type, and saving an Rx/PAUT override on the selected detail rows.
' Initialization runs its queries on the thread pool, fills the combos on the UI thread, then
' loads the scope grid and operational notes. The _cargando flag, set at the start of
' initialization, makes the marking handler ignore clicks. Both actions call
' PorcentajeEndMarcajeAcciones with _funciones and _auth_id, then reload only the touched unions
' where possible.
Imports System.Data.Common
Imports System.Globalization
Imports JalnoVio.Formularios
Imports Renci.SshNet
Imports DocumentFormat.OpenXml.EMMA
Imports DocumentFormat.OpenXml.ExtendedProperties
Imports DocumentFormat.OpenXml.Office2010.Excel
Imports DocumentFormat.OpenXml.Vml
Imports JalnoVio.PorcentajeEndMarcajeConstants
Imports JalnoVio.PorcentajeEndMarcajeModels
Imports JalnoVio.PorcentajeEndMarcajeRows
Imports JalnoVio.PorcentajeEndMarcajeSortReapply

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    Private Async Function InicializarLigeroAsync() As Task
        ' This is set before the first await, so a click on mark-all that arrives during loading
        ' returns at once.
        _cargando = True
        MostrarCargaPanel("ambito", True)
        ActualizarBotonDetener()
        Try
            ActualizarEstado()
            ' Each query runs on the thread pool but is awaited before the next one starts, so the
            ' queries run one after another, not in parallel.
            Dim source = Await Task.Run(AddressOf ConsultarEndsAmbito)
            Dim dtRemesasCerradas = VerRemesasCerradas()
            ' The Rx labels are queried from the closed-remittance table read on the line before,
            ' so that table must be loaded first.
            Dim dtEtRx = Await Task.Run(Function() ConsultarEtiquetasRx(dtRemesasCerradas))
            Dim dtEtTope = Await Task.Run(AddressOf ConsultarEtiquetasTope)
            Dim dtMarcaTr = Await Task.Run(AddressOf ConsultarMarcasTr)
            Dim dtEndsPct100 = Await Task.Run(AddressOf ConsultarEndsPct100)
            ' Blank and null cod_end values are dropped before the list is cached under _asunto.
            Dim codEndsPct100 = dtEndsPct100.AsEnumerable().Select(Function(row) row.Field(Of String)("cod_end")).Where(Function(value) Not String.IsNullOrWhiteSpace(value)).ToList()
            PorcentajeEndLiberacionConsultas.ActualizarCacheCodEndsPct100(_asunto, codEndsPct100)
            EjecutarEnUi(Sub()
                             PoblarCombosEnd(source)
                             PoblarComboEndPct100(dtEndsPct100)
                             PoblarCombosRemesaNota(dtRemesasCerradas, dtEtRx, dtEtTope, dtMarcaTr)
                         End Sub)
            ' Both override defaults are read here but applied only after the scope and the notes
            ' have loaded.
            Dim asuntoRxOverride As Integer = Await Task.Run(Function() ObtenerAsuntoRxOverride())
            Dim utRxOverrideDefault As String = Await Task.Run(Function() ObtenerUtRxOverrideDefault())
            Await CargarSoloAmbitoAsync(True, Nothing)
            Await CargarNotasOperativasAsync()
            EjecutarEnUi(Sub()
                             _asuntoRxOverride = asuntoRxOverride
                             cboUtRxOverride.SelectedItem = utRxOverrideDefault
                         End Sub)
        Finally
            ' Being in Finally, the loading display is closed even when a query throws, and the
            ' exception still propagates to the caller.
            EjecutarEnUi(AddressOf MostrarCargaAlMenosUnSegundo)
        End Try
    End Function

    Private Async Sub OnMarcarTodasPct100(sender As Object, e As EventArgs)
        If _cargando Then Return

        Dim idEnd = IdEndPct100Seleccionado()
        If idEnd <= 0 Then
            MessageBox.Show("Seleccione el tipo de END al 100%.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' Any non-blank batch selection blocks marking, because marking covers the whole
        ' area/isometric scope.
        If Not String.IsNullOrWhiteSpace(BatchSeleccionado()) Then
            MessageBox.Show("Quite el filtro de batch: el marcaje al 100% aplica al ámbito (área / isométrico), no a un batch.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim estadoParaRecarga = CapturarEstadoRecarga()
        ' Marking needs at least one quality filter or an isometric filter, so it never runs over
        ' an unfiltered scope.
        If Not estadoParaRecarga.FiltroMarcaje.TieneFiltroCalidad AndAlso String.IsNullOrWhiteSpace(estadoParaRecarga.IsoFiltro) Then
            MessageBox.Show("Seleccione unidad, técnico u otro filtro de calidad, o filtre por isométrico antes del marcaje masivo.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The END label is used only in the user messages.
        Dim etiquetaEnd = Convert.ToString(cboEndPct100.SelectedItem, CultureInfo.InvariantCulture)
        ' The filter snapshot captured above feeds both this query and the later reload, so both
        ' see the same filters.
        Dim dtSinMarca = Await Task.Run(Function() ObtenerUnionesSinMarcaPct100Ambito(idEnd, estadoParaRecarga.FiltroMarcaje, estadoParaRecarga.FiltroExtrasDetalle, estadoParaRecarga.IsoFiltro))
        If dtSinMarca.Rows.Count = 0 Then
            MessageBox.Show("No hay uniones sin marcar de " & etiquetaEnd & " al 100% en el ámbito actual.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If MessageBox.Show("Marcar " & dtSinMarca.Rows.Count.ToString(CultureInfo.InvariantCulture) & " unión(es) de " & etiquetaEnd & " al 100% en el ámbito actual (solo marcar, sin remesa).",
                          "Marcar todas 100%", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Return
        End If

        ' The result reports the rows inserted, the rows already marked and the last error text,
        ' which is empty on full success.
        Dim resultado = Await PorcentajeEndMarcajeAcciones.MarcarUnionesPct100AmbitoAsync(_funciones, _auth_id, dtSinMarca)
        Dim mensaje = resultado.insertados.ToString(CultureInfo.InvariantCulture) & " marcada(s)"
        If resultado.yaExistian > 0 Then
            mensaje &= ", " & resultado.yaExistian.ToString(CultureInfo.InvariantCulture) & " ya marcada(s)"
        End If
        If Not String.IsNullOrWhiteSpace(resultado.mensaje) Then
            mensaje &= vbCrLf & "Último error: " & resultado.mensaje
        End If
        ' A non-empty error text changes the icon to a warning, even if some unions were inserted.
        MessageBox.Show(mensaje, Text, MessageBoxButtons.OK, If(String.IsNullOrWhiteSpace(resultado.mensaje), MessageBoxIcon.Information, MessageBoxIcon.Warning))

        Dim idsMarcados As List(Of Integer) = Nothing
        ' A partial refresh is used only when the id_union column exists and the insert count is
        ' between 1 and MaxUnionesRefreshParcialDetalle. Above that limit idsMarcados stays
        ' Nothing. The ids come from every queried row, not only the inserted ones.
        If dtSinMarca.Columns.Contains("id_union") AndAlso resultado.insertados > 0 AndAlso resultado.insertados <= MaxUnionesRefreshParcialDetalle Then
            idsMarcados = dtSinMarca.AsEnumerable().Select(Function(dr) Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture)).Where(Function(x) x > 0).Distinct().ToList()
        End If
        Await RecargarAmbitoYDetalleAsync(idsMarcados, PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback)
    End Sub

    Private Async Function GuardarUtRxOverrideSeleccionAsync(valor As String) As Task
        If dgvDetalle.SelectedRows.Count = 0 Then Return

        ' Each union is taken once, and rows without a positive id_union are skipped.
        Dim uniones = dgvDetalle.SelectedRows.Cast(Of DataGridViewRow)().
                Select(Function(r) EnteroCelda(r, "id_union")).
                Where(Function(x) x > 0).
                Distinct().ToList()
        If uniones.Count = 0 Then Return

        MostrarCargaPanel("detalle", True)
        Try
            ' An empty or blank return value means success. On an error the method returns without
            ' reloading, and Finally still hides the panel.
            Dim err = Await PorcentajeEndMarcajeAcciones.GuardarUtRxOverrideUnionesAsync(_funciones, _auth_id, uniones, valor)
            If Not String.IsNullOrWhiteSpace(err) Then
                MessageBox.Show(err, "Rx/PAUT", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' Only the edited unions are reloaded, and the reload falls back to a full one if
            ' needed.
            Await RecargarDatosTrasAccionAsync(uniones, PorcentajeEndMarcajeRefresh.DetallePolicy.ParcialConFallback, False, False)
        Finally
            MostrarCargaPanel("detalle", False)
        End Try
    End Function

End Class
