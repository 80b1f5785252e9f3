' Adds a new union to an existing chain, either right after the selected union or in place of it,
' and then points the grid and editor at the new record. Both handlers check the grid selection,
' the code typed in the Unión search box and a reason from ExigirMotivoNuevaUnionParaAlta. They
' then read the selected union's chain data with ObtenerInfoCadena and pass creation to
' CrearUnionCadena. After an insert, one end value may be written onto the new union. After a
' replace, the old union's element and editor snapshots are copied onto it. The refresh runs in
' this order: catalog, Consultar, selection, editor.
Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits Form

    ''' <summary>
    ''' The new union is placed directly after the selected one. Its orden is the selected union's
    ''' orden plus one, and its neighbours are the selected id and info.IdUnionSiguiente. For
    ''' example, a selected union with orden 3 gives a new union with orden 4.
    ''' </summary>
    Private Sub OnInsertarEntre(sender As Object, e As EventArgs)
        Dim idAnterior = IdUnionSeleccionadaGrid()
        If idAnterior <= 0 Then
            MessageBox.Show(Me, "Seleccione la unión anterior (inserción después de ella).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim codNueva = CodUnionBuscador
        If String.IsNullOrWhiteSpace(codNueva) Then
            MessageBox.Show(Me, "Escriba el código de la nueva unión en el buscador Unión.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim motivoAlta = ExigirMotivoNuevaUnionParaAlta()
        ' A non-positive reason id cancels the insert with no further message.
        If motivoAlta <= 0 Then Return
        Dim info = PorcentajeEndConfigUnionesPersistencia.ObtenerInfoCadena(_funcionesUi, idAnterior)
        ' Without an isometric and a positive orden there is no position from which to compute
        ' orden + 1.
        If info.IdIsometrico <= 0 OrElse info.Orden <= 0 Then
            MessageBox.Show(Me, "La unión seleccionada no tiene orden en cadena. Asigne orden antes.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim idNueva As Integer
        Try
            ' Passes 0 in the argument where the replace path passes the old union's id.
            idNueva = PorcentajeEndConfigUnionesPersistencia.CrearUnionCadena(
                _funcionesUi, _auth_id, info.IdIsometrico, codNueva, info.Orden + 1,
                info.IdCadena, True, idAnterior, info.IdUnionSiguiente, 0,
                MotivoTextoParaAlta("Insertada en cadena"), motivoAlta)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al insertar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Some failures return a non-positive id instead of throwing, so both outcomes are
        ' reported separately.
        If idNueva <= 0 Then
            MessageBox.Show(Me, "No se pudo insertar (¿código ya existente?).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Item1 chooses the end to fill: 1 fills Extremo1 and any other positive value fills
        ' Extremo2. Item2 is the value. A non-positive Item1 means nothing is written. Item1 is
        ' also passed to GuardarElementos as its last argument.
        Dim oun = PorcentajeEndConfigUnionesPersistencia.ExtremoCascadaDesdeAnterior(_funcionesUi, idNueva)
        If oun.Item1 > 0 Then
            Dim valsOun As New PorcentajeEndConfigUnionesPersistencia.ValoresElementos()
            If oun.Item1 = 1 Then
                valsOun.Extremo1 = oun.Item2
            Else
                valsOun.Extremo2 = oun.Item2
            End If
            PorcentajeEndConfigUnionesPersistencia.GuardarElementos(_funcionesUi, _auth_id, New List(Of Integer) From {idNueva}, valsOun, oun.Item1)
        End If
        ' The catalog is reloaded before Consultar so that SeleccionarIdUnion can find the new
        ' row.
        CargarCatalogoUniones(info.IdIsometrico)
        Consultar()
        SeleccionarIdUnion(idNueva)
        CargarEditor(idNueva)
    End Sub

    ''' <summary>
    ''' Replaces the selected union with a new one that takes over its previous and next links and
    ''' receives the old id.
    ''' </summary>
    Private Sub OnReemplazarUnion(sender As Object, e As EventArgs)
        Dim idVieja = IdUnionSeleccionadaGrid()
        If idVieja <= 0 Then
            MessageBox.Show(Me, "Seleccione la unión a reemplazar.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim codNueva = CodUnionBuscador
        If String.IsNullOrWhiteSpace(codNueva) Then
            MessageBox.Show(Me, "Escriba el código de la unión nueva (reemplazo) en el buscador Unión.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim motivoReem = ExigirMotivoNuevaUnionParaAlta()
        If motivoReem <= 0 Then Return
        Dim info = PorcentajeEndConfigUnionesPersistencia.ObtenerInfoCadena(_funcionesUi, idVieja)
        ' If the chain data has no isometric, the isometric selected in the grid is used instead.
        Dim idIso As Integer = If(info.IdIsometrico > 0, info.IdIsometrico, IdIsometricoSeleccionadoGrid())
        If idIso <= 0 Then
            MessageBox.Show(Me, "No se pudo resolver el isométrico.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Confirmation is asked only after every check has passed, just before anything is
        ' written.
        If MessageBox.Show(Me, "¿Reemplazar la unión seleccionada por «" & codNueva & "» manteniendo el mismo orden en cadena?",
                        Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
        Dim idNueva As Integer
        Try
            ' Unlike the insert, orden is passed as 0, and the chain id falls back to 1 when the
            ' old union has none.
            idNueva = PorcentajeEndConfigUnionesPersistencia.CrearUnionCadena(
                _funcionesUi, _auth_id, idIso, codNueva, 0, If(info.IdCadena > 0, info.IdCadena, 1), True,
                info.IdUnionAnterior, info.IdUnionSiguiente, idVieja, MotivoTextoParaAlta("Reemplazo en cadena"), motivoReem)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al reemplazar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        If idNueva <= 0 Then
            MessageBox.Show(Me, "No se pudo reemplazar (¿código ya existente?).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If
        ' Heredar editor de la vieja
        Dim snapElem = PorcentajeEndConfigUnionesPersistencia.CargarSnapshotElementos(_funcionesUi, idVieja)
        ' Elements are copied only when the old union has a stored data row. The last argument is
        ' 0 here, where the insert passes the end selector.
        If snapElem.IdDatos > 0 Then
            PorcentajeEndConfigUnionesPersistencia.GuardarElementos(_funcionesUi, _auth_id, New List(Of Integer) From {idNueva}, snapElem.Valores, 0)
        End If
        Dim snap = PorcentajeEndConfigUnionesPersistencia.CargarSnapshot(_funcionesUi, idVieja)
        If snap.IdDatos > 0 Then
            PorcentajeEndConfigUnionesPersistencia.Guardar(_funcionesUi, _auth_id, New List(Of Integer) From {idNueva}, snap.Valores, TodosLosCamposEditor())
        End If
        CargarCatalogoUniones(idIso)
        Consultar()
        SeleccionarIdUnion(idNueva)
        CargarEditor(idNueva)
    End Sub

    ''' <summary>Filtro principal o isométrico seleccionado en el grid.</summary>
    Private Function ResolverIdIsometricoParaAlta() As Integer
        ' A positive _idIsoFiltro takes priority even when the grid shows another isometric.
        ' Otherwise the grid's value is returned unchanged.
        If _idIsoFiltro > 0 Then Return _idIsoFiltro
        Return IdIsometricoSeleccionadoGrid()
    End Function
End Class
