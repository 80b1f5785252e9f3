''' <summary>
''' Lógica testable de refresco del tab % End Marcaje (sin UI).
''' </summary>
Public NotInheritable Class PorcentajeEndMarcajeRefresh

    ''' <summary>
    ''' Decides whether a refresh reloads detail only for the affected IDs and what happens if that
    ''' fails.
    ''' </summary>
    Public Enum DetallePolicy
        ''' <summary>Caso general: sí consultar; parcial por IDs con fallback al filtro si falla.</summary>
        ParcialConFallback
        ''' <summary>Sin fallback completo (p. ej. lote conservado filtrado a 0 IDs, v4.01.19).</summary>
        ParcialSinFallback
        ''' <summary>Carga inicial o refresco completo de barras.</summary>
        Completo
    End Enum

    Public Structure EstadoRecargaSnap
        Public Batch As String
        Public BatchEnd As String
        Public Iso As String
        Public IsoFiltro As String
        Public CodEndDet As String
        Public CodIsoDet As String
        Public IdArea As Integer
        Public FiltroMarcaje As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd
        Public SoloSugeridas As Boolean
        Public SoloBatchPend As Boolean
        ''' <summary>Filtros de texto del grid de detalle (columna → texto) vigentes al capturar.</summary>
        Public FiltroExtrasDetalle As Dictionary(Of String, String)
    End Structure

    Public Structure ScopeDetalleContext
        Public IdRemesaFiltroDetalle As Integer
        Public IdInformeFiltroDetalle As Integer
        Public IdAlcanceFiltroDetalle As Integer
        Public FiltroCircuitoDetalle As String
        Public FiltroIsoDetalle As String
        Public CargaDetalleExplicita As Boolean
    End Structure

    ''' <summary>
    ''' Only ParcialConFallback may fall back to a full reload by filter.
    ''' </summary>
    Public Shared Function PermiteFallbackCompleto(policy As DetallePolicy) As Boolean
        Return policy = DetallePolicy.ParcialConFallback
    End Function

    ''' <summary>
    ''' Completo never uses partial IDs. The other policies use them only when the list holds at
    ''' least one ID; Nothing or empty gives False.
    ''' </summary>
    Public Shared Function UsarIdsParciales(policy As DetallePolicy, idsAfectadas As IList(Of Integer)) As Boolean
        If policy = DetallePolicy.Completo Then Return False
        Return idsAfectadas IsNot Nothing AndAlso idsAfectadas.Count > 0
    End Function

    ''' <summary>Limpia refinamientos del detalle tras marcar/quitar marca (mantiene marco general).</summary>
    Public Shared Function SnapTrasAccionMarcaje(snap As EstadoRecargaSnap) As EstadoRecargaSnap
        ' r is a copy of the structure, so the caller's snap fields stay unchanged. Batch, Iso,
        ' area and the other frame fields carry over.
        Dim r As EstadoRecargaSnap = snap
        r.CodEndDet = ""
        r.SoloSugeridas = False
        r.SoloBatchPend = False
        If r.FiltroMarcaje IsNot Nothing Then
            r.FiltroMarcaje = r.FiltroMarcaje.CopiaParaRefreshAccionMarcaje()
        End If
        Return r
    End Function

    ''' <summary>¿El botón Refrescar dispararía consulta de detalle (por lote o estado guardado)?</summary>
    Public Shared Function TieneScopeDetalle(snap As EstadoRecargaSnap, ctx As ScopeDetalleContext) As Boolean
        ' Any single criterion is enough. IDs count only when greater than zero. Iso, BatchEnd and
        ' CodEndDet alone never give scope.
        If ctx.IdRemesaFiltroDetalle > 0 OrElse ctx.IdInformeFiltroDetalle > 0 OrElse ctx.IdAlcanceFiltroDetalle > 0 Then Return True
        If Not String.IsNullOrWhiteSpace(snap.Batch) Then Return True
        If Not String.IsNullOrWhiteSpace(ctx.FiltroCircuitoDetalle) Then Return True
        If Not String.IsNullOrWhiteSpace(ctx.FiltroIsoDetalle) Then Return True
        If Not String.IsNullOrWhiteSpace(snap.IsoFiltro) Then Return True
        If Not String.IsNullOrWhiteSpace(snap.CodIsoDet) Then Return True
        If snap.IdArea > 0 Then Return True
        If snap.FiltroMarcaje IsNot Nothing Then
            If Not String.IsNullOrWhiteSpace(snap.FiltroMarcaje.CodCircuito) Then Return True
            If snap.FiltroMarcaje.IdContratoUnidad > 0 Then Return True
            If Not String.IsNullOrWhiteSpace(snap.FiltroMarcaje.NombreTecnico) Then Return True
            If Not String.IsNullOrWhiteSpace(snap.FiltroMarcaje.CampoTaller) Then Return True
            If snap.FiltroMarcaje.FiltrarFechaProduccion Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Funde en la tabla enlazada al grid las filas recargadas de unas uniones (actualiza las que
    ''' están, quita las que ya no vienen y añade las nuevas). Devuelve cuántas uniones se fundieron;
    ''' 0 si no hay tabla enlazada o la forma de las tablas no coincide (el llamador recarga entero).
    ''' Con expandirBloqueMuestreo quedan seleccionadas también todas las filas recargadas.
    ''' </summary>
    Public Shared Function AgregarFilasDetalleEnGrid(dgv As DataGridView, dtParcial As DataTable,
                                                     idsSeleccion As IList(Of Integer),
                                                     expandirBloqueMuestreo As Boolean) As Integer
        If dgv Is Nothing OrElse dgv.IsDisposed OrElse dtParcial Is Nothing OrElse dtParcial.Rows.Count = 0 Then Return 0
        Dim dtGrid As DataTable = PorcentajeEndGridEstilo.ObtenerDataTableEnlazado(dgv)
        If dtGrid Is Nothing OrElse Not dtGrid.Columns.Contains("id_union") OrElse Not dtParcial.Columns.Contains("id_union") Then Return 0
        If PorcentajeEndGridEstilo.EsTablaDetallePivot(dtGrid) <> PorcentajeEndGridEstilo.EsTablaDetallePivot(dtParcial) Then Return 0
        Dim ids As New HashSet(Of Integer)
        For Each r As DataRow In dtParcial.Rows
            If Not r.IsNull("id_union") Then ids.Add(Convert.ToInt32(r("id_union"), Globalization.CultureInfo.InvariantCulture))
        Next
        If ids.Count = 0 Then Return 0
        PorcentajeEndGridEstilo.EjecutarSinFormatoDetalleBindingComplete(
            Sub() PorcentajeEndGridEstilo.AplicarRefreshParcial(dgv, dtGrid, dtParcial, ids))
        Dim seleccion As New HashSet(Of Integer)(If(idsSeleccion, New List(Of Integer)()))
        If expandirBloqueMuestreo Then seleccion.UnionWith(ids)
        If seleccion.Count > 0 AndAlso dgv.Columns.Contains("id_union") Then
            dgv.ClearSelection()
            For Each fila As DataGridViewRow In dgv.Rows
                If fila.IsNewRow OrElse fila.Cells("id_union").Value Is Nothing OrElse IsDBNull(fila.Cells("id_union").Value) Then Continue For
                If seleccion.Contains(Convert.ToInt32(fila.Cells("id_union").Value, Globalization.CultureInfo.InvariantCulture)) Then fila.Selected = True
            Next
        End If
        Return ids.Count
    End Function

    Public Shared Function DebeCargarDetalle(snap As EstadoRecargaSnap, ctx As ScopeDetalleContext) As Boolean
        ' An explicit load request overrides the scope check.
        If ctx.CargaDetalleExplicita Then Return True
        Return TieneScopeDetalle(snap, ctx)
    End Function
End Class
