Imports JalnoVio.PorcentajeEndConfigUnionesPersistencia

Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits System.Windows.Forms.Form

    ' Id de la unión cuyos elementos se muestran en el panel izquierdo
    ' (enganchado a la fila seleccionada en la rejilla).

    ' ----- Panel Elementos -----

    ' ----- Candidatos de material (MTO importado) -----
    ' Materiales imputables a la unión del editor seleccionada: los de su spool
    ' (o los del isométrico si el spool no trae líneas propias). Caché por spool.
    ' Materiales de TODO el asunto, de respaldo cuando la unión no tiene los
    ' suyos (sin spool). Es más ruidoso pero señala el material que le tocaría.
    ' De dónde salen los candidatos de la unión del editor:
    '   "spool" -> los marca el MTO de su spool · "iso" -> de isométrico (su
    '   spool no trae líneas) · "asunto" -> MTO del asunto (este iso no trae
    '   líneas propias) · "" -> sin candidatos.

    ''' <summary>
    ''' Carga los materiales imputables a la unión BD <paramref name="idUnion"/>:
    ''' los de su spool, o (si el spool no trae líneas propias) los de su
    ''' isométrico. Caché por spool y memo por unión.
    ''' </summary>
    Private Sub CargarCandidatosMaterial(idUnion As Integer)
        _candMaterialUnion = New List(Of MaterialCandidato)
        _origenCandidatos = ""
        ' This returns an empty list, not Nothing, so with no union or no asunto the editor works
        ' with an empty candidate set.
        If idUnion <= 0 OrElse _asunto <= 0 Then Return

        Dim claveSpool As String = Nothing
        ' The cache is used only when the union already maps to a spool key and that spool's list
        ' is cached. Unions whose result has an empty key are queried again on every load.
        If _claveSpoolUnion.TryGetValue(idUnion, claveSpool) AndAlso _candMaterialSpool.ContainsKey(claveSpool) Then
            _candMaterialUnion = _candMaterialSpool(claveSpool)
        Else
            Dim resultado As CandidatosMaterial =
                PorcentajeEndConfigUnionesPersistencia.CargarMaterialesDeUnion(_funcionesUi, _asunto, idUnion)
            _candMaterialUnion = resultado.Items
            If resultado.Clave <> "" Then
                _claveSpoolUnion(idUnion) = resultado.Clave
                _candMaterialSpool(resultado.Clave) = resultado.Items
            End If
        End If

        ' The origin is "spool" if any candidate is attributed to the spool; otherwise all of them
        ' come from the isometric.
        If _candMaterialUnion.Count > 0 Then
            ' Atribuidos de verdad (importados del MTO): spool o isométrico.
            Dim hayDelSpool As Boolean =
                _candMaterialUnion.Any(Function(x) x.DelSpool)
            _origenCandidatos = If(hayDelSpool, "spool", "iso")
            Return
        End If

        ' Sin candidatos atribuidos: respaldo con los materiales de TODO el
        ' asunto. Sin filtrar por diámetro/tipo de pieza, señalan el material
        ' que le tocaría aunque esta unión aún no lo tenga importado. Se cargan
        ' una sola vez.
        If _candMaterialAsunto Is Nothing Then
            _candMaterialAsunto = PorcentajeEndConfigUnionesPersistencia.CargarMaterialesDeAsunto(_funcionesUi, _asunto)
        End If
        ' If the whole asunto has no materials either, the union keeps an empty list and the
        ' origin stays "".
        If _candMaterialAsunto.Count > 0 Then
            _candMaterialUnion = _candMaterialAsunto
            _origenCandidatos = "asunto"
        End If
    End Sub

    ''' <summary>Candidatos aplicables a un extremo con el tipo de pieza dado.</summary>
    Private Function CandidatosDeExtremo(idTipoPieza As Integer) As List(Of MaterialCandidato)
        If _candMaterialUnion Is Nothing OrElse _candMaterialUnion.Count = 0 Then
            Return New List(Of MaterialCandidato)
        End If
        ' Preferir los que el MTO atribuyó al spool de esta unión; si no hay
        ' (unión sin spool o isométrico entero), mostrar todos los marcados.
        Dim marcados As List(Of MaterialCandidato) =
            _candMaterialUnion.Where(Function(x) x.DelSpool).ToList()
        ' ToList copies the list, so inserting the kept material into the result never alters
        ' _candMaterialUnion or the per-spool cache that it may share.
        If marcados.Count = 0 Then marcados = _candMaterialUnion.ToList()
        If idTipoPieza <= 0 Then Return marcados
        Dim porTipo As List(Of MaterialCandidato) =
            marcados.Where(Function(x) x.IdTipoPieza = idTipoPieza).ToList()
        ' If no candidate matches the piece type, all marked candidates are returned, so the type
        ' filter never empties a non-empty list.
        Return If(porTipo.Count > 0, porTipo, marcados)
    End Function

    ''' <summary>
    ''' Repuebla el selector de material de un extremo con los candidatos
    ''' compatibles con su tipo de pieza, manteniendo seleccionado
    ''' <paramref name="idMantener"/> si sigue siendo válido.
    ''' </summary>
    Private Sub RecargarMaterialesExtremo(lado As Integer, idMantener As Integer)
        Dim sel As SelectorMaterialExtremo = If(lado = 1, selMaterial1, selMaterial2)
        If sel Is Nothing Then Return

        ' With no piece type chosen this is 0, and CandidatosDeExtremo then applies no type
        ' filter.
        Dim idTipoPieza As Integer = IdCombo(If(lado = 1, cboElem1, cboElem2)).GetValueOrDefault()
        Dim lista As List(Of MaterialCandidato) = CandidatosDeExtremo(idTipoPieza)
        ' El material guardado debe verse aunque no coincida con el filtro:
        ' si no es candidato suyo, se añade al selector.
        If idMantener > 0 AndAlso Not lista.Any(Function(x) x.Id = idMantener) Then
            Dim delMto As MaterialCandidato =
                _candMaterialUnion.FirstOrDefault(Function(x) x.Id = idMantener)
            If delMto IsNot Nothing Then
                lista.Insert(0, delMto)
            Else
                ' Fuera del MTO importado: se resuelve por el catálogo.
                Dim itemCatalogo As ItemCat = PorcentajeEndConfigUnionesPersistencia.ResolverItemCatalogo(_funcionesUi, "material", idMantener)
                If itemCatalogo IsNot Nothing Then
                    lista.Insert(0, New MaterialCandidato() With {
                        .Id = itemCatalogo.Id,
                        .Cod = itemCatalogo.Cod,
                        .Descripcion = itemCatalogo.Descripcion
                    })
                End If
            End If
        End If
        sel.Sufijo = SufijoCandidatos()
        sel.TextoVacio = TextoSinCandidatos()
        sel.Cargar(lista)
        ' Selection runs after Cargar, since the list it selects from is replaced by Cargar.
        sel.Seleccionar(idMantener)
        ' El material se cablea en la unión del editor; sin ella, solo consulta.
        sel.Habilitar(_idUnionEditor > 0 AndAlso lista.Count > 0)

        ' The description is refreshed before the status; both read the new selection.
        ActualizarDescripcionMaterial(lado)
        ActualizarEstadoMaterial(lado)
    End Sub

    ''' <summary>
    ''' Pinta en el selector el estado del material del editor: "sin guardar", si
    ''' lo que hay en pantalla no está grabado, o de dónde vino el guardado
    ''' (elegido a mano o el único candidato de la asignación automática). La
    ''' ayuda larga va en el tooltip.
    ''' </summary>
    Private Sub ActualizarEstadoMaterial(lado As Integer)
        Dim sel As SelectorMaterialExtremo = If(lado = 1, selMaterial1, selMaterial2)
        If sel Is Nothing Then Return

        ' Without an editor union there is no saved value to compare, so the status is blank.
        If _idUnionEditor <= 0 Then
            sel.PonerEstado("", False, "")
            Return
        End If

        Dim guardado As Integer = _matGuardado(lado - 1)
        ' A selection that differs from the saved one takes priority over the other states,
        ' including when the saved value is 0.
        If sel.IdSeleccionado <> guardado Then
            sel.PonerEstado("sin guardar", True,
                Ayuda("Elegido en pantalla y todavía no grabado. Pulsa Guardar para escribirlo en esta unión."))
        ElseIf guardado = 0 Then
            sel.PonerEstado("sin material", False,
                Ayuda("Este extremo no tiene material guardado en la unión."))
        ElseIf String.Equals(_origenGuardado(lado - 1), "auto", StringComparison.OrdinalIgnoreCase) Then
            sel.PonerEstado("guardado (auto)", False,
                Ayuda("Guardado en la unión. Lo puso la asignación automática por ser el único candidato del MTO."))
        Else
            sel.PonerEstado("guardado", False, Ayuda("Guardado en la unión, elegido a mano."))
        End If
    End Sub

    ''' <summary>Texto para el tooltip: la nota de estado y, de fondo, la de los candidatos.</summary>
    Private Function Ayuda(estado As String) As String
        Select Case _origenCandidatos
            Case "spool"
                Return estado & vbCrLf & "Los candidatos son el MTO del spool de esta unión."
            Case "iso"
                Return estado & vbCrLf & "Los candidatos son el MTO del isométrico: su spool no tiene líneas propias."
            Case "asunto"
                Return estado & vbCrLf & "Los candidatos son el MTO del asunto: este isométrico no tiene líneas importadas."
            Case Else
                Return estado
        End Select
    End Function

    ''' <summary>'manual' si el material actual de un extremo difiere del guardado; si no, su origen guardado.</summary>
    Private Function OrigenMaterialParaGuardar(lado As Integer) As String
        ' An unchanged material keeps its stored origin, and any change becomes "manual". For
        ' example, if 17 is saved as "auto" and the user picks 23, it saves as "manual"; picking
        ' 17 again restores "auto".
        If IdMaterialExtremo(lado) = _matGuardado(lado - 1) Then Return _origenGuardado(lado - 1)
        Return "manual"
    End Function

    Private Function SufijoCandidatos() As String
        Select Case _origenCandidatos
            Case "spool" : Return "del spool"
            Case "iso" : Return "del isométrico"
            ' This also covers an empty origin, although the no-candidates text is shown in that
            ' case.
            Case Else : Return "del asunto"
        End Select
    End Function

    Private Function TextoSinCandidatos() As String
        If _idUnionEditor <= 0 Then Return "Seleccione una unión en la rejilla"
        Return "Sin materiales en el MTO importado de este asunto"
    End Function

    Private Sub LimpiarMaterialesExtremo()
        _candMaterialUnion = Nothing
        _origenCandidatos = ""
        ' The per-spool caches and the whole-asunto list survive this reset; only the editor's
        ' current union state is cleared.
        _matGuardado(0) = 0 : _matGuardado(1) = 0
        _origenGuardado(0) = "" : _origenGuardado(1) = ""
        _elementosCargados = Nothing
        For lado As Integer = 1 To 2
            Dim sel As SelectorMaterialExtremo = If(lado = 1, selMaterial1, selMaterial2)
            If sel Is Nothing Then Continue For
            sel.TextoVacio = "Seleccione una unión en la rejilla"
            sel.Cargar(Nothing)
            sel.Habilitar(False)
            ActualizarDescripcionMaterial(lado)
        Next
    End Sub

    ''' <summary>
    ''' Al elegir material: muestra su descripción y, siguiendo las marcas del
    ''' MTO, rellena tipo de pieza y diámetro del extremo para que encajen.
    ''' </summary>
    Private Sub AlElegirMaterialExtremo(lado As Integer)
        ActualizarDescripcionMaterial(lado)
        ActualizarEstadoMaterial(lado)

        ' The description and status refresh even during programmatic loads; only the auto-fill of
        ' type and diameter is skipped.
        If _cargandoElementos Then Return
        Dim sel As SelectorMaterialExtremo = If(lado = 1, selMaterial1, selMaterial2)
        Dim mat As MaterialCandidato = TryCast(If(sel Is Nothing, Nothing, sel.Seleccion), MaterialCandidato)
        If mat Is Nothing Then Return

        ' Filling the piece type and diameter fires their change handlers; with the flag set,
        ' AlCambiarTipoExtremo does not reload the materials and drop the selection just made.
        _cargandoElementos = True
        Try
            If mat.IdTipoPieza > 0 Then
                SeleccionarIdElemento(If(lado = 1, cboElem1, cboElem2), mat.IdTipoPieza, "pieza")
            End If
            If mat.IdDiametro > 0 Then
                SeleccionarIdElemento(If(lado = 1, cboDia1, cboDia2), mat.IdDiametro, "diametro")
            End If
        Finally
            ' The flag is reset in Finally so an exception cannot leave later type changes
            ' permanently ignored.
            _cargandoElementos = False
        End Try
    End Sub

    ''' <summary>Al cambiar el tipo de pieza, refiltra los materiales del extremo.</summary>
    Private Sub AlCambiarTipoExtremo(lado As Integer)
        If _cargandoElementos OrElse _idUnionEditor <= 0 Then Return
        RecargarMaterialesExtremo(lado, IdMaterialExtremo(lado))
    End Sub

    ''' <summary>Id del material elegido en un extremo (0 si nada).</summary>
    Private Function IdMaterialExtremo(lado As Integer) As Integer
        Dim sel As SelectorMaterialExtremo = If(lado = 1, selMaterial1, selMaterial2)
        If sel Is Nothing Then Return 0
        Return sel.IdSeleccionado
    End Function

    ''' <summary>Muestra la descripción del material elegido (tooltip si se corta).</summary>
    Private Sub ActualizarDescripcionMaterial(lado As Integer)
        Dim txt As TextBox = If(lado = 1, txtDescMaterial1, txtDescMaterial2)
        If txt Is Nothing Then Return
        Dim sel As SelectorMaterialExtremo = If(lado = 1, selMaterial1, selMaterial2)
        Dim desc As String = If(sel Is Nothing, "", sel.DescripcionSeleccionada)
        ' An em dash stands in for an empty description. The tooltip repeats the full text because
        ' the box can cut it off.
        txt.Text = If(String.IsNullOrWhiteSpace(desc), "—", desc.Trim())
        If _tipElementos Is Nothing Then _tipElementos = New ToolTip()
        _tipElementos.SetToolTip(txt, txt.Text)
    End Sub

    Private Sub CargarEditorElementos(idUnion As Integer)
        ' Los catálogos se garantizan antes de repartir los valores de la unión.
        AsegurarCatalogosElementos()
        Dim snap As SnapshotElementos = PorcentajeEndConfigUnionesPersistencia.CargarSnapshotElementos(_funcionesUi, idUnion)

        ' While the combos are filled, type-change handlers must not reload materials, because the
        ' candidates for this union are not loaded yet.
        _cargandoElementos = True
        Try
            SeleccionarIdElemento(cboElem1, snap.Valores.Extremo1.Elemento, "pieza")
            SeleccionarIdElemento(cboDia1, snap.Valores.Extremo1.Diametro, "diametro")
            SeleccionarIdElemento(cboRat1, snap.Valores.Extremo1.Rating, "rating")
            SeleccionarIdElemento(cboCol1, snap.Valores.Extremo1.Colada, "colada")

            SeleccionarIdElemento(cboElem2, snap.Valores.Extremo2.Elemento, "pieza")
            SeleccionarIdElemento(cboDia2, snap.Valores.Extremo2.Diametro, "diametro")
            SeleccionarIdElemento(cboRat2, snap.Valores.Extremo2.Rating, "rating")
            SeleccionarIdElemento(cboCol2, snap.Valores.Extremo2.Colada, "colada")

            SeleccionarIdElemento(cboMatBase, snap.Valores.MaterialBase, "matbase")
        Finally
            _cargandoElementos = False
        End Try

        ' Lo cargado es la referencia para saber si hay cambios sin guardar;
        ' memo de lo que tiene la unión guardado (para pintar el estado del
        ' material y el origen al guardar).
        _elementosCargados = ClonarValoresElementos(snap.Valores)
        ' The saved material and origin must be stored before the two RecargarMaterialesExtremo
        ' calls below, because those calls paint the status by comparing the selection with
        ' _matGuardado.
        _matGuardado(0) = snap.Valores.Extremo1.Material.GetValueOrDefault()
        _matGuardado(1) = snap.Valores.Extremo2.Material.GetValueOrDefault()
        _origenGuardado(0) = If(snap.Valores.Extremo1.OrigenMaterial, "")
        _origenGuardado(1) = If(snap.Valores.Extremo2.OrigenMaterial, "")
        ' Candidates load after the saved values and before the selectors are filled; this also
        ' sets _origenCandidatos, which the suffix and tooltip texts read.
        CargarCandidatosMaterial(idUnion)

        ' Con los candidatos listos se llenan los materiales de cada extremo y
        ' se muestran seleccionados los que ya tiene la unión.
        RecargarMaterialesExtremo(1, snap.Valores.Extremo1.Material.GetValueOrDefault())
        RecargarMaterialesExtremo(2, snap.Valores.Extremo2.Material.GetValueOrDefault())
        AplicarEpElementos()

        Dim cascada As Tuple(Of Integer, ExtremoElemento, String) =
            PorcentajeEndConfigUnionesPersistencia.ExtremoCascadaDesdeAnterior(_funcionesUi, idUnion)
        ' A side of 0 or less means there is no previous neighbour, and OnRellenarCascada refuses
        ' to fill in that case.
        _ladoCascada = cascada.Item1
        _extremoCascada = cascada.Item2
        If lblCascada IsNot Nothing Then
            If _ladoCascada <= 0 Then
                lblCascada.Text = "Cascada: sin vecino anterior en cadena"
            Else
                lblCascada.Text = "Cascada: " & cascada.Item3
            End If
        End If
    End Sub

    ''' <summary>
    ''' Selecciona un Id en un combo; si el Id no está en la lista, lo resuelve
    ''' del catálogo completo y lo inserta al principio para que el valor se vea
    ''' y se conserve al guardar.
    ''' </summary>
    Private Sub SeleccionarIdElemento(cbo As ComboBox, id As Integer?, tipoCat As String)
        If cbo Is Nothing Then Return
        Dim idOpt As Integer = id.GetValueOrDefault()
        ' Only positive ids are resolved. A null or 0 id goes straight to SeleccionarId.
        If idOpt > 0 AndAlso Not ComboContieneId(cbo, idOpt) Then
            Dim itemResuelto As ItemCat = PorcentajeEndConfigUnionesPersistencia.ResolverItemCatalogo(_funcionesUi, tipoCat, idOpt)
            If itemResuelto IsNot Nothing Then
                Dim actuales As List(Of ItemCat) = TryCast(cbo.DataSource, List(Of ItemCat))
                Dim items As New List(Of ItemCat)
                If actuales IsNot Nothing Then
                    For Each it As ItemCat In actuales
                        ' When the list is rebuilt, null entries and entries with Id 0 are not
                        ' carried over.
                        If it IsNot Nothing AndAlso it.Id <> 0 Then items.Add(it)
                    Next
                End If
                items.Insert(0, itemResuelto)
                EnlazarCombo(cbo, items)
            End If
        End If
        SeleccionarId(cbo, id)
    End Sub

    Private Shared Function ComboContieneId(cbo As ComboBox, id As Integer) As Boolean
        ' This returns False when the combo has no DataSource, even if Items were added directly,
        ' so the id is then resolved and the combo is rebound.
        If cbo Is Nothing OrElse cbo.DataSource Is Nothing Then Return False
        For i As Integer = 0 To cbo.Items.Count - 1
            Dim it As ItemCat = TryCast(cbo.Items(i), ItemCat)
            If it IsNot Nothing AndAlso it.Id = id Then Return True
        Next
        Return False
    End Function

    ''' <summary>Pinta los EP guardados del panel Elementos.</summary>
    Private Sub AplicarEpElementos()
        SetEpTxt(txtEpGrupo1, EpVal("ep_grupo1"))
        SetEpTxt(txtEpGrupo2, EpVal("ep_grupo2"))
    End Sub

    Private Function HayCambiosElementos() As Boolean
        ' No changes are reported without an editor union or a loaded reference, which covers the
        ' state after LimpiarMaterialesExtremo.
        If _idUnionEditor <= 0 OrElse _elementosCargados Is Nothing Then Return False
        Dim actual As ValoresElementos = LeerValoresElementos()
        ' Null and 0 compare as equal. OrigenMaterial is not compared, so a change of origin alone
        ' never counts as unsaved.
        Return Not IgualExtremo(actual.Extremo1, _elementosCargados.Extremo1) _
            OrElse Not IgualExtremo(actual.Extremo2, _elementosCargados.Extremo2) _
            OrElse actual.MaterialBase.GetValueOrDefault() <> _elementosCargados.MaterialBase.GetValueOrDefault()
    End Function

    ''' <summary>Secciones con cambios respecto a lo cargado (para el mensaje).</summary>
    Private Function CambiosElementos() As List(Of String)
        Dim res As New List(Of String)
        ' This checks only for a loaded reference, not for an editor union.
        If _elementosCargados Is Nothing Then Return res
        Dim actual As ValoresElementos = LeerValoresElementos()
        Dim c1 As String = CamposCambiados(actual.Extremo1, _elementosCargados.Extremo1)
        If c1 <> "" Then res.Add("Extremo 1 (" & c1 & ")")
        Dim c2 As String = CamposCambiados(actual.Extremo2, _elementosCargados.Extremo2)
        If c2 <> "" Then res.Add("Extremo 2 (" & c2 & ")")
        If actual.MaterialBase.GetValueOrDefault() <> _elementosCargados.MaterialBase.GetValueOrDefault() Then
            res.Add("Mat. aporte")
        End If
        Return res
    End Function

    ''' <summary>Nombres de los elementos cargados de un extremo que han cambiado.</summary>
    Private Shared Function CamposCambiados(a As ExtremoElemento, b As ExtremoElemento) As String
        Dim c As New List(Of String)
        ' Null and 0 count as the same value, matching IgualExtremo.
        If a.Material.GetValueOrDefault() <> b.Material.GetValueOrDefault() Then c.Add("Material")
        If a.Elemento.GetValueOrDefault() <> b.Elemento.GetValueOrDefault() Then c.Add("Tipo")
        If a.Diametro.GetValueOrDefault() <> b.Diametro.GetValueOrDefault() Then c.Add("Ø")
        If a.Rating.GetValueOrDefault() <> b.Rating.GetValueOrDefault() Then c.Add("Rating")
        If a.Colada.GetValueOrDefault() <> b.Colada.GetValueOrDefault() Then c.Add("Colada")
        Return String.Join(", ", c)
    End Function

    Private Shared Function IgualExtremo(a As ExtremoElemento, b As ExtremoElemento) As Boolean
        Return a.Elemento.GetValueOrDefault() = b.Elemento.GetValueOrDefault() _
            AndAlso a.Diametro.GetValueOrDefault() = b.Diametro.GetValueOrDefault() _
            AndAlso a.Rating.GetValueOrDefault() = b.Rating.GetValueOrDefault() _
            AndAlso a.Colada.GetValueOrDefault() = b.Colada.GetValueOrDefault() _
            AndAlso a.Material.GetValueOrDefault() = b.Material.GetValueOrDefault()
    End Function

    Private Function LeerValoresElementos() As ValoresElementos
        Return New ValoresElementos() With {
            .Extremo1 = New ExtremoElemento() With {
                .Elemento = IdCombo(cboElem1),
                .Diametro = IdCombo(cboDia1),
                .Rating = IdCombo(cboRat1),
                .Colada = IdCombo(cboCol1),
                .Material = IdMaterialExtremo(1),
                .OrigenMaterial = OrigenMaterialParaGuardar(1)},
            .Extremo2 = New ExtremoElemento() With {
                .Elemento = IdCombo(cboElem2),
                .Diametro = IdCombo(cboDia2),
                .Rating = IdCombo(cboRat2),
                .Colada = IdCombo(cboCol2),
                .Material = IdMaterialExtremo(2),
                .OrigenMaterial = OrigenMaterialParaGuardar(2)},
            .MaterialBase = IdCombo(cboMatBase)}
    End Function

    Private Sub GuardarElementosFila(idUnion As Integer)
        If idUnion <= 0 Then Return
        Dim valores As ValoresElementos = LeerValoresElementos()
        ' The list holds a single union id.
        PorcentajeEndConfigUnionesPersistencia.GuardarElementos(
            _funcionesUi, _auth_id, New List(Of Integer) From {idUnion}, valores, 0)
        ' Lo guardado pasa a ser el estado de referencia de la unión en el editor.
        If idUnion = _idUnionEditor Then
            _elementosCargados = ClonarValoresElementos(valores)
            _matGuardado(0) = valores.Extremo1.Material.GetValueOrDefault()
            _matGuardado(1) = valores.Extremo2.Material.GetValueOrDefault()
            ' The origin is cleared when no material is saved, so the status shows "sin material"
            ' instead of a stale "auto".
            _origenGuardado(0) = If(_matGuardado(0) > 0, valores.Extremo1.OrigenMaterial, "")
            _origenGuardado(1) = If(_matGuardado(1) > 0, valores.Extremo2.OrigenMaterial, "")
            ' El estado visual pasa a "guardado" ya refrescado con el origen real.
            ActualizarEstadoMaterial(1)
            ActualizarEstadoMaterial(2)
        End If
    End Sub

    Private Sub OnRellenarCascada(sender As Object, e As EventArgs)
        If _ladoCascada <= 0 OrElse _extremoCascada Is Nothing Then
            MessageBox.Show(Me, "No hay vecino anterior en la cadena para cascada.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The flag stops each combo change from reloading materials; the single reload below runs
        ' after the flag is reset, using the new piece type and the neighbour's material.
        _cargandoElementos = True
        Try
            If _ladoCascada = 1 Then
                SeleccionarIdElemento(cboElem1, _extremoCascada.Elemento, "pieza")
                SeleccionarIdElemento(cboDia1, _extremoCascada.Diametro, "diametro")
                SeleccionarIdElemento(cboRat1, _extremoCascada.Rating, "rating")
                SeleccionarIdElemento(cboCol1, _extremoCascada.Colada, "colada")
            Else
                SeleccionarIdElemento(cboElem2, _extremoCascada.Elemento, "pieza")
                SeleccionarIdElemento(cboDia2, _extremoCascada.Diametro, "diametro")
                SeleccionarIdElemento(cboRat2, _extremoCascada.Rating, "rating")
                SeleccionarIdElemento(cboCol2, _extremoCascada.Colada, "colada")
            End If
        Finally
            _cargandoElementos = False
        End Try
        RecargarMaterialesExtremo(_ladoCascada, _extremoCascada.Material.GetValueOrDefault())
    End Sub

    Private Sub OnPropagarElementos(sender As Object, e As EventArgs)
        ' With no union in the editor, the grid selection is used instead.
        Dim idUnion As Integer = If(_idUnionEditor > 0, _idUnionEditor, IdUnionSeleccionadaGrid())
        If idUnion <= 0 Then
            MessageBox.Show(Me, "Seleccione una unión.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Try
            ' The current screen values are saved first when the union is the one in the editor.
            ' If saving throws, propagation is skipped, and both failures end in the same error message.
            If idUnion = _idUnionEditor Then GuardarElementosFila(idUnion)
            Dim idNext As Integer = PorcentajeEndConfigUnionesPersistencia.PropagarExtremoSiguiente(_funcionesUi, _auth_id, idUnion)
            ' A value of 0 or less means there is no next union in the chain.
            If idNext <= 0 Then
                MessageBox.Show(Me, "No hay unión siguiente en la cadena.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(Me, "Extremo continuo propagado a la unión siguiente.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error al propagar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub OnNuevaUnionAlFinal(sender As Object, e As EventArgs)
        ' El isométrico se toma del buscador superior; el nuevo código lo escribe
        ' el operador en el buscador "Unión".
        Dim idIso As Integer = ResolverIdIsometricoParaAlta()
        Dim codUnion As String = Me.CodUnionBuscador
        If idIso <= 0 Then
            MessageBox.Show(Me, "Seleccione un isométrico en el buscador.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        If String.IsNullOrWhiteSpace(codUnion) Then
            MessageBox.Show(Me, "Escriba el código de la nueva unión en el buscador Unión.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' motivo obligatorio antes de crear
        Dim idMotivo As Integer = ExigirMotivoNuevaUnionParaAlta()
        ' A missing motive cancels the creation without a message.
        If idMotivo <= 0 Then Return

        Dim idNueva As Integer
        Try
            idNueva = PorcentajeEndConfigUnionesPersistencia.CrearUnionCadena(
                _funcionesUi, _auth_id, idIso, codUnion, 0, 1, True, 0, 0, 0, MotivoTextoParaAlta("Alta desde Configuración uniones"), idMotivo)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al crear: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' A value of 0 or less means nothing was created.
        If idNueva <= 0 Then
            MessageBox.Show(Me, "No se pudo crear (¿código ya existente?).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' The union catalogue is reloaded and the grid re-queried before selecting the new id, so
        ' that the row exists when it is selected and loaded into the editor.
        CargarCatalogoUniones(idIso)
        Consultar()
        SeleccionarIdUnion(idNueva)
        CargarEditor(idNueva)
    End Sub

End Class
