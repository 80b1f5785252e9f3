Imports System.Globalization
Imports System.Threading

''' <summary>
''' Piezas del marcaje END: índice de spools (completo, por uniones, desde tabla), recálculo y
''' registro de uniones afectadas tras una acción, filtros rápidos, informe (recuento, homólogo,
''' resultado) y estado de la UI durante la recarga tras una acción.
''' </summary>
Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

#Region "Índice de spools"

    ''' <summary>Índice de spools a partir de una tabla de detalle pivotada (agrupado por isométrico).</summary>
    Private Shared Function ConstruirIndiceSpoolsDesdeDataTable(idAsunto As Integer, dt As DataTable) As Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool)
        Return ConstruirIndiceSpoolDesdePivot(dt, idAsunto, True)
    End Function

    ''' <summary>
    ''' Índice de spools consultando la BD: todo el asunto por lotes de isométricos o, si se dan
    ''' ids de unión, solo esas uniones. Item2 es el mapa unión → segmento del índice construido.
    ''' Devuelve Nothing si la carga se cancela o queda superada por otro token.
    ''' </summary>
    Private Function CargarSpoolLiberacionDesdeSql(idAsunto As Integer,
                                                   idsUnion As List(Of Integer),
                                                   progreso As Action(Of Integer, Integer),
                                                   cancelado As Func(Of Boolean),
                                                   token As Integer) As Tuple(Of Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool), Dictionary(Of Integer, String))
        If idAsunto <= 0 Then Return Nothing
        Dim superado As Func(Of Boolean) = Function() _cerrando OrElse token <> _spoolSqlToken OrElse (cancelado IsNot Nothing AndAlso cancelado())
        Dim indice As Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool)
        If idsUnion Is Nothing Then
            indice = PorcentajeEndSpoolLiberacion.ConstruirIndiceAsuntoPorLotesIsometrico(idAsunto, TamChunkIsoIndiceSpool, progreso, superado)
        Else
            Dim ids = idsUnion.Where(Function(x) x > 0).Distinct().ToList()
            If ids.Count = 0 OrElse superado() Then Return Nothing
            Dim dt = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndPorUniones(idAsunto, ids, "", "", "", 0, False, False, Nothing, True)
            indice = ConstruirIndiceSpoolDesdePivot(dt, idAsunto, True)
        End If
        Dim unionSegmento = PorcentajeEndSpoolLiberacion.ConsumirUltimoIndiceUnionSegmento()
        If indice Is Nothing OrElse superado() Then Return Nothing
        Return Tuple.Create(indice, unionSegmento)
    End Function

    ''' <summary>
    ''' Recalcula en segundo plano el índice solo para las uniones indicadas y lo fusiona en el
    ''' índice vigente; después repinta la columna de spool.
    ''' </summary>
    Private Sub CargarIndiceSpoolPorIdsCore(token As Integer, idsUnion As List(Of Integer), idAsunto As Integer)
        Try
            Dim resultado = CargarSpoolLiberacionDesdeSql(idAsunto, idsUnion, Nothing, Nothing, token)
            If resultado Is Nothing OrElse resultado.Item1 Is Nothing Then Return
            If token <> _spoolSqlToken OrElse _cerrando OrElse IsDisposed Then Return
            EjecutarEnUi(Sub()
                             If token <> _spoolSqlToken OrElse _cerrando Then Return
                             PorcentajeEndSpoolLiberacion.FusionarSegmentosEnIndiceVigente(resultado.Item1, resultado.Item2)
                             AplicarIndiceSpoolLiberacionTrasFusionParcial()
                         End Sub)
        Catch ex As Exception
            ' Partial index refresh is best-effort: the full index stays as it was.
            Debug.WriteLine("[marcaje_end.spool_parcial] " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Uniones afectadas por una acción"

    ''' <summary>
    ''' Antes de recargar: vacía las cachés de portadores de esas uniones y actualiza su estado
    ''' en la caché de backlog (sp_cache_backlog_union_patch_estado).
    ''' </summary>
    Private Shared Sub RecalcularUnionesAfectadas(idAsunto As Integer, idsUnion As List(Of Integer))
        If idAsunto <= 0 OrElse idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return
        PorcentajeEndLiberacionConsultas.InvalidarCachePortadoresBatchesDeUniones(idAsunto, idsUnion)
        PorcentajeEndCacheBacklog.PatchEstado(idAsunto, idsUnion)
    End Sub

    ''' <summary>
    ''' Tras la recarga: persiste la liberación de los tramos de esas uniones
    ''' (gs_data_eng_tramos_etapas). Se lanza sin esperar; los errores solo se trazan.
    ''' </summary>
    Private Shared Sub RegistrarUnionesAfectadas(idAsunto As Integer, idsUnion As List(Of Integer), authId As String)
        If idAsunto <= 0 OrElse idsUnion Is Nothing OrElse idsUnion.Count = 0 Then Return
        Try
            SpoolLiberacionRecalc.RecalcularTramosDesdeUniones(idAsunto, idsUnion, authId)
        Catch ex As Exception
            Debug.WriteLine("[marcaje_end.registrar_uniones] " & ex.Message)
        End Try
    End Sub

    ''' <summary>Bloquea los controles de acción mientras dura la recarga tras una acción.</summary>
    Private Sub IniciarRecargaTrasAccionUi()
        Cursor = Cursors.AppStarting
        If btRecargar IsNot Nothing Then btRecargar.Enabled = False
        If btRecalcular IsNot Nothing Then btRecalcular.Enabled = False
        If lblCargaDetalle IsNot Nothing Then lblCargaDetalle.Visible = True
        ActualizarBotonDetener()
    End Sub

    Private Sub FinalizarRecargaTrasAccionUi()
        Cursor = Cursors.Default
        If btRecargar IsNot Nothing Then btRecargar.Enabled = True
        If btRecalcular IsNot Nothing Then btRecalcular.Enabled = True
        If lblCargaDetalle IsNot Nothing Then lblCargaDetalle.Visible = False
        ActualizarBotonDetener()
    End Sub

    ''' <summary>Tras refrescar por una acción: estado, deshacer y contadores al día.</summary>
    Private Sub FinalizarRefrescoTrasAccion()
        If _cerrando OrElse IsDisposed Then Return
        ActualizarEstado()
        ActualizarBotonDeshacer()
        ProgramarActualizarContadoresFiltrosRapidos()
    End Sub

#End Region

#Region "Filtros rápidos y detalle"

    Private Function LeerUnionesFiltroRapido(filtro As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd, codEnd As String, estadoEnd As String) As DataTable
        Return PorcentajeEndLiberacionConsultas.CargarFiltroRapidoMarcajeEnd(_asunto, filtro, codEnd, estadoEnd)
    End Function

    ''' <summary>
    ''' Detalle con solo el cambio de campo/taller, desde la tabla larga en memoria. Nothing si
    ''' la memoria ya no sirve para esta clave (el llamador vuelve a consultar).
    ''' </summary>
    Private Function CargarDetalleCampoTallerSinReconsulta(snap As PorcentajeEndMarcajeRefresh.EstadoRecargaSnap,
                                                          idsSeleccion As List(Of Integer),
                                                          limiteFilas As Integer) As DataTable
        Dim clave As String = PorcentajeEndLiberacionConsultas.ClaveCargaDetalleMarcajeEnd(
            _asunto, snap.CodEndDet, snap.CodIsoDet, snap.Batch, snap.IdArea,
            snap.SoloSugeridas, snap.SoloBatchPend, limiteFilas, snap.FiltroMarcaje)
        Return PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndSoloCampoTaller(
            _asunto, If(snap.CodEndDet, ""), If(snap.CodIsoDet, ""), If(snap.Batch, ""), snap.IdArea,
            snap.SoloSugeridas, snap.SoloBatchPend, limiteFilas, snap.FiltroMarcaje, clave)
    End Function

#End Region

#Region "Informe"

    Private Function ContarUnionesInforme(idInforme As Integer) As Integer
        Return PorcentajeEndLiberacionConsultas.ContarUnionesVinculadasInforme(idInforme, _asunto)
    End Function

    Private Function BuscarInformeHomologo(idInforme As Integer) As PorcentajeEndLiberacionConsultas.InformeHomologoMarcaje
        Return PorcentajeEndLiberacionConsultas.BuscarInformeHomologoConVinculos(_asunto, idInforme)
    End Function

    ''' <summary>Resumen del informe grabado: código, uniones vinculadas y resultados aplicados.</summary>
    Private Sub MostrarResultadoInforme(res As PorcentajeEndDlgInforme.Resultado)
        If res Is Nothing OrElse Not res.OperacionCompletada Then Return
        Dim msg = "Informe " & If(String.IsNullOrWhiteSpace(res.CodInforme), "#" & res.IdInforme.ToString(CultureInfo.InvariantCulture), res.CodInforme) &
                  ": " & res.Vinculados.ToString(CultureInfo.InvariantCulture) & " unión(es) vinculada(s)"
        If res.ResultadosAplicados > 0 Then
            msg &= ", " & res.ResultadosAplicados.ToString(CultureInfo.InvariantCulture) & " resultado(s) aplicado(s)"
        End If
        If lblEstado IsNot Nothing Then lblEstado.Text = msg
        MessageBox.Show(msg & ".", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Private Sub MostrarErrorOperacionInforme(ex As Exception)
        Dim detalle = If(ex Is Nothing OrElse String.IsNullOrWhiteSpace(ex.Message), "error desconocido", ex.Message)
        MessageBox.Show("El informe quedó grabado, pero no se pudo refrescar la vista: " & detalle, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End Sub

#End Region

    ''' <summary>Aviso modal de una carga/exportación en segundo plano que no terminó.</summary>
    Private Sub MostrarAdvertenciaCarga(mensaje As String, titulo As String, icono As MessageBoxIcon)
        If _cerrando OrElse IsDisposed Then Return
        MessageBox.Show(Me, mensaje, If(String.IsNullOrWhiteSpace(titulo), Text, titulo), MessageBoxButtons.OK, icono)
    End Sub

    ''' <summary>END configurados al 100% en el asunto (id_end, cod_end), en el orden del catálogo.</summary>
    Private Function ConsultarEndsPct100() As DataTable
        Return _funciones.Consulta_datatable_p(
            "SELECT en.id_end, MAX(en.cod_end) AS cod_end FROM dodom_especificacion_porcentaje_end r " &
            "INNER JOIN gstpr_wm_end en ON en.id_end = r.id_end " &
            "WHERE r.id_asunto = @a AND r.f_eliminar IS NULL AND IFNULL(r.porcentaje, 0) >= 100 " &
            "GROUP BY en.id_end ORDER BY MAX(en.orden), cod_end",
            New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@a", _asunto)})
    End Function

End Class
