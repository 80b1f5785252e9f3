Partial Public Class PorcentajeEnd_Alcance
    Inherits System.Windows.Forms.Form

    ' ================================================================
    '   MOTOR DE DRILL-DOWN DE LA ZONA IZQUIERDA
    '
    '   Los filtros de la zona izquierda funcionan como facetas
    '   encadenadas (drill-down): cada opcion muestra cuantas uniones
    '   coinciden con el resto de filtros marcados y con los END
    '   vigentes. Las cuentas se calculan en memoria a partir de las
    '   filas ya cargadas, sin ejecutar queries por cada checkbox.
    ' ================================================================

    ' Recalcula las cuentas de todas las facetas segun las marcas
    ' actuales. No-op si hay un recalculo en curso (reentrancia).
    Private Sub RecalcularFacetasFiltros()
        ' Repopulating the lists raises ItemCheck and other events that lead back here. The flag
        ' also tells OnEspecItemCheck and OnDiametroItemCheck to leave their combos alone during
        ' the refill.
        If _actualizandoFacetas Then Return
        _actualizandoFacetas = True
        Try
            ' Refilling from the full catalog adds every item unchecked, so with no rows all marks
            ' in these lists are lost. The notes list is not refilled here.
            If _facetasFilas Is Nothing OrElse _facetasFilas.Count = 0 Then
                ' Sin resultados (consulta no ejecutada o sin datos):
                ' los filtros muestran su catalogo completo, sin cuentas.
                RellenarClbCatalogo(clbArea, _catArea)
                RellenarClbCatalogo(clbMaterial, _catMaterial)
                RellenarClbCatalogo(clbDiametro, _catDiametro)
                RellenarClbCatalogo(clbSchedule, _catSchedule)
                RellenarClbCatalogo(clbEspecificacion, _catEspecificacion)
                RellenarClbCatalogo(clbTipoUnion, _catTipoUnion)
                If _filtroCircuito IsNot Nothing Then _filtroCircuito.AplicarCuentas(Nothing)
                If _filtroIsometrico IsNot Nothing Then _filtroIsometrico.AplicarCuentas(Nothing)
                ActualizarUbicacionFaceta(Nothing)
                ActualizarConteosEnds(Nothing)
                Return
            End If

            ' ---- Conjuntos marcados por faceta (indices 1..9) ----
            Dim sel(9) As HashSet(Of Integer)
            sel(1) = IdsMarcadosSet(clbArea)
            sel(2) = If(_filtroCircuito Is Nothing, New HashSet(Of Integer), _filtroCircuito.IdsMarcados)
            sel(9) = If(_filtroIsometrico Is Nothing, New HashSet(Of Integer), _filtroIsometrico.IdsMarcados)
            sel(3) = IdsMarcadosSet(clbMaterial)
            sel(4) = IdsMarcadosSet(clbDiametro)
            sel(5) = IdsMarcadosSet(clbSchedule)
            sel(6) = IdsMarcadosSet(clbEspecificacion)
            sel(7) = IdsMarcadosSet(clbTipoUnion)
            sel(8) = New HashSet(Of Integer)
            If rbCampo IsNot Nothing AndAlso rbCampo.Checked Then
                sel(8).Add(1)
            ElseIf rbTaller IsNot Nothing AndAlso rbTaller.Checked Then
                sel(8).Add(2)
            End If
            Dim marcadas As HashSet(Of String) = LetrasNotasMarcadas()

            Dim porEnd As Dictionary(Of Integer, Integer()) = FacetasEndsVigentes()
            Dim selEnds As HashSet(Of Integer) = IdsMarcadosSet(clbEnds)
            Dim minEnds As Integer = MinCoincidenciasEndUi(selEnds.Count)
            ' With no END marked and the box unchecked, a weld passes only if it has at least one
            ' END.
            Dim exigirAlguno As Boolean = (chkWeldingCompleto Is Nothing OrElse Not chkWeldingCompleto.Checked)

            ' ---- Contadores por faceta ----
            Dim cntAB(9) As Dictionary(Of Integer, Integer)
            For k = 1 To 9
                cntAB(k) = New Dictionary(Of Integer, Integer)
            Next
            Dim cntNotasAB As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            Dim cntEndsB As New Dictionary(Of Integer, Integer)
            Dim okFaceta(9) As Boolean

            For Each fila In _facetasFilas
                For k = 1 To 9
                    ' An empty mark set means that facet does not restrict the row.
                    okFaceta(k) = (sel(k).Count = 0 OrElse sel(k).Contains(fila(k)))
                Next

                Dim notasFila As String() = Nothing
                If _facetasNotas IsNot Nothing Then _facetasNotas.TryGetValue(fila(0), notasFila)
                ' Notes combine with OR: one marked letter is enough. A weld with no notes fails
                ' as soon as any letter is marked.
                Dim okNotas As Boolean = If(marcadas.Count = 0,
                                           True,
                                           notasFila IsNot Nothing AndAlso notasFila.Any(Function(x) marcadas.Contains(x)))
                Dim endsDeLaUnion As Integer() = Nothing
                If porEnd IsNot Nothing Then porEnd.TryGetValue(fila(0), endsDeLaUnion)
                Dim okEnds As Boolean = CumpleFiltroEnds(endsDeLaUnion, selEnds, minEnds, porEnd Is Nothing, exigirAlguno)

                ' Cada opcion cuenta si la union cumple el resto de
                ' filtros marcados, las notas y los END vigentes.
                For opt = 1 To 9
                    Dim coincide As Boolean = okNotas AndAlso okEnds
                    If coincide Then
                        For resto = 1 To 9
                            If resto <> opt AndAlso Not okFaceta(resto) Then
                                coincide = False : Exit For
                            End If
                        Next
                    End If
                    If coincide Then
                        Dim c As Integer = 0
                        cntAB(opt).TryGetValue(fila(opt), c)
                        cntAB(opt)(fila(opt)) = c + 1
                    End If
                Next

                ' Notas y END: cuentan las uniones que cumplen todas
                ' las facetas marcadas.
                Dim todosMarcados As Boolean = True
                For k = 1 To 9
                    If Not okFaceta(k) Then todosMarcados = False : Exit For
                Next
                ' The notes counts apply every facet and the END filter but not the notes marks
                ' themselves. The END counts below do the reverse. Each list thus shows what
                ' choosing one more of its own options would add.
                If notasFila IsNot Nothing AndAlso todosMarcados Then
                    If okEnds Then
                        For Each letra In notasFila
                            Dim c As Integer = 0
                            cntNotasAB.TryGetValue(letra, c)
                            cntNotasAB(letra) = c + 1
                        Next
                    End If
                End If
                If endsDeLaUnion IsNot Nothing AndAlso todosMarcados Then
                    If okNotas Then
                        For Each idEnd In endsDeLaUnion
                            Dim c As Integer = 0
                            cntEndsB.TryGetValue(idEnd, c)
                            cntEndsB(idEnd) = c + 1
                        Next
                    End If
                End If
            Next

            ActualizarClbFaceta(clbArea, _catArea, Function(it) CuentaFaceta(cntAB(1), it.Id))
            If _filtroCircuito IsNot Nothing Then _filtroCircuito.AplicarCuentas(cntAB(2))
            If _filtroIsometrico IsNot Nothing Then _filtroIsometrico.AplicarCuentas(cntAB(9))
            ActualizarClbFaceta(clbNotas, _catNotas, Function(it) CuentaFaceta(cntNotasAB, it.Cod))
            ActualizarClbFaceta(clbMaterial, _catMaterial, Function(it) CuentaFaceta(cntAB(3), it.Id))
            ActualizarClbFaceta(clbDiametro, _catDiametro, Function(it) CuentaFaceta(cntAB(4), it.Id))
            ActualizarClbFaceta(clbSchedule, _catSchedule, Function(it) CuentaFaceta(cntAB(5), it.Id))
            ActualizarClbFaceta(clbEspecificacion, _catEspecificacion, Function(it) CuentaFaceta(cntAB(6), it.Id))
            ActualizarClbFaceta(clbTipoUnion, _catTipoUnion, Function(it) CuentaFaceta(cntAB(7), it.Id))
            ActualizarUbicacionFaceta(cntAB(8))
            ' Passing Nothing rather than an empty dictionary clears the END counts instead of
            ' showing zeros.
            ActualizarConteosEnds(If(porEnd Is Nothing, Nothing, cntEndsB))
        Finally
            _actualizandoFacetas = False
        End Try
    End Sub

    ' Logica de coincidencia de la union frente al filtro de END
    ' (proyectada en memoria): con END marcados, "Uniones con END
    ' marcado:" define cuantos de ellos debe coincidir la union.
    Private Shared Function CumpleFiltroEnds(endsDeLaUnion As Integer(),
                                             selEnds As HashSet(Of Integer),
                                             minEnds As Integer,
                                             sinDatos As Boolean,
                                             exigirAlguno As Boolean) As Boolean
        ' Without END data every weld passes, so the other facets still count.
        If sinDatos Then Return True
        If selEnds Is Nothing OrElse selEnds.Count = 0 Then
            If Not exigirAlguno Then Return True
            Return (endsDeLaUnion IsNot Nothing AndAlso endsDeLaUnion.Length > 0)
        End If
        ' When END are marked, a weld with none of them never matches.
        If endsDeLaUnion Is Nothing Then Return False
        Dim coinciden As Integer = 0
        For Each idEnd In endsDeLaUnion
            If selEnds.Contains(idEnd) Then
                coinciden += 1
                ' Stops at the required number of matches. With 3 marked and minEnds 2, a weld
                ' holding two of them passes on the second hit.
                If coinciden >= minEnds Then Return True
            End If
        Next
        Return False
    End Function

    ' Minimo de coincidencias de la union con los END marcados segun
    ' el combo "Uniones con END marcado:". Sin END marcados devuelve 0;
    ' un valor fuera de rango exige todos los END marcados.
    Private Function MinCoincidenciasEndUi(nSeleccionados As Integer) As Integer
        ' With nothing marked, CumpleFiltroEnds never reads this value.
        If nSeleccionados <= 0 Then Return 0
        Dim texto As String = Convert.ToString(cboCoincidencias?.SelectedItem,
                                              Globalization.CultureInfo.InvariantCulture)
        Dim n As Integer
        ' Entries starting with "(" and values outside 1 to nSeleccionados-1 fall through to
        ' requiring every marked END. With 4 marked, "2" gives 2, while "4" or "(...)" gives 4.
        If Not String.IsNullOrWhiteSpace(texto) AndAlso Not texto.StartsWith("(", StringComparison.Ordinal) AndAlso
           Integer.TryParse(texto.Trim(), Globalization.NumberStyles.Integer,
                            Globalization.CultureInfo.InvariantCulture, n) AndAlso
           n >= 1 AndAlso n < nSeleccionados Then
            Return n
        End If
        Return nSeleccionados
    End Function

    ' Cuenta de una opcion concreta dentro de un contador de faceta.
    Private Shared Function CuentaFaceta(cuentas As Dictionary(Of Integer, Integer), id As Integer) As Integer
        Dim c As Integer = 0
        If cuentas IsNot Nothing Then cuentas.TryGetValue(id, c)
        Return c
    End Function

    ' Cuenta de una opcion por codigo (faceta de notas, por letra).
    Private Shared Function CuentaFaceta(cuentas As Dictionary(Of String, Integer), cod As String) As Integer
        Dim c As Integer = 0
        If cuentas IsNot Nothing AndAlso cod IsNot Nothing Then cuentas.TryGetValue(cod, c)
        Return c
    End Function

    ' Ids (mayores que cero) de las opciones marcadas en un
    ' CheckedListBox de catalogo.
    Private Shared Function IdsMarcadosSet(clb As CheckedListBox) As HashSet(Of Integer)
        Dim resultado As New HashSet(Of Integer)
        If clb Is Nothing Then Return resultado
        For i = 0 To clb.Items.Count - 1
            If clb.GetItemChecked(i) Then
                Dim it = TryCast(clb.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
                If it IsNot Nothing AndAlso it.Id > 0 Then resultado.Add(it.Id)
            End If
        Next
        Return resultado
    End Function

    ' Codigos (letras) de las notas marcadas.
    Private Function LetrasNotasMarcadas() As HashSet(Of String)
        Dim resultado As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If clbNotas Is Nothing Then Return resultado
        For i = 0 To clbNotas.Items.Count - 1
            If clbNotas.GetItemChecked(i) Then
                Dim it = TryCast(clbNotas.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
                Dim cod As String = (If(it Is Nothing, "", If(it.Cod, ""))).Trim()
                If cod.Length > 0 Then resultado.Add(cod)
            End If
        Next
        Return resultado
    End Function

    ' Clave de una opcion: su Id si lo tiene; si no, su Cod. Sirve
    ' para conservar las marcas al repoblar la lista.
    Private Shared Function ClaveFaceta(it As PorcentajeEndAlcanceConsultas.ItemCatalogo) As String
        If it Is Nothing Then Return ""
        ' The "#" prefix keeps Id keys apart from Cod keys: Id 12 becomes "#12" and cannot collide
        ' with a code "12".
        If it.Id > 0 Then Return "#" & it.Id.ToString(Globalization.CultureInfo.InvariantCulture)
        Return If(it.Cod, "")
    End Function

    ' Sustituye el contenido de un CheckedListBox por las opciones
    ' del catalogo con su cuenta, conservando las marcas y el scroll.
    Private Shared Sub ActualizarClbFaceta(clb As CheckedListBox,
                                           catalogo As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo),
                                           cuenta As Func(Of PorcentajeEndAlcanceConsultas.ItemCatalogo, Integer))
        If clb Is Nothing OrElse catalogo Is Nothing Then Return
        Dim marcadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To clb.Items.Count - 1
            If clb.GetItemChecked(i) Then
                Dim it = TryCast(clb.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
                If it IsNot Nothing Then marcadas.Add(ClaveFaceta(it))
            End If
        Next
        ' Clear resets the scroll position, so it is read first and restored below only if it is
        ' still in range.
        Dim topIdx As Integer = clb.TopIndex
        clb.BeginUpdate()
        Try
            clb.Items.Clear()
            For Each it In catalogo
                If it Is Nothing Then Continue For
                ' The count is written onto the catalog object itself, so every list holding that
                ' instance sees it.
                it.Cuenta = cuenta.Invoke(it)
                clb.Items.Add(it, marcadas.Contains(ClaveFaceta(it)))
            Next
            If topIdx > 0 AndAlso topIdx < clb.Items.Count Then clb.TopIndex = topIdx
        Finally
            clb.EndUpdate()
        End Try
    End Sub

    ' Pinta la cuenta junto a cada opcion de la faceta Ubicacion.
    Private Sub ActualizarUbicacionFaceta(cuentas As Dictionary(Of Integer, Integer))
        If rbTodo Is Nothing OrElse rbCampo Is Nothing OrElse rbTaller Is Nothing Then Return
        If cuentas Is Nothing Then
            rbTodo.Text = "Todos"
            rbCampo.Text = "Campo"
            rbTaller.Text = "Taller"
            Return
        End If
        Dim campo As Integer = CuentaFaceta(cuentas, 1)
        Dim taller As Integer = CuentaFaceta(cuentas, 2)
        Dim otros As Integer = CuentaFaceta(cuentas, 0)
        rbTodo.Text = "Todos (" & (campo + taller + otros).ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        rbCampo.Text = "Campo (" & campo.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        rbTaller.Text = "Taller (" & taller.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
    End Sub

    ' Cuenta de los END pintada junto a cada opcion de la lista de
    ' END: uniones que los tienen asociados, dentro del contexto
    ' vigente de los demas filtros.
    Private Sub ActualizarConteosEnds(cuentas As Dictionary(Of Integer, Integer))
        If clbEnds Is Nothing Then Return
        For i = 0 To clbEnds.Items.Count - 1
            Dim end_ As PorcentajeEndAlcanceConsultas.ItemCatalogo = TryCast(clbEnds.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
            If end_ Is Nothing Then Continue For
            If cuentas Is Nothing Then
                ' Nothing means no count is shown. Zero would show an explicit 0.
                end_.Cuenta = Nothing
            Else
                end_.Cuenta = CuentaFaceta(cuentas, end_.Id)
            End If
        Next
        ' The items stay in the list and only their count changes, so a repaint is needed.
        clbEnds.Invalidate()
    End Sub

    ' Filtrado de DIAMETRO: la clase prepara las marcas de las casillas
    ' (<= 6" marca hasta 6" inclusive; > 6" marca las mayores de 6"),
    ' que pueden rectificarse despues a mano. Durante la sincronizacion
    ' se activa _syncDiametroClase.
    Private Sub OnDiametroClaseChanged(sender As Object, e As EventArgs)
        If cboDiametroClase Is Nothing OrElse clbDiametro Is Nothing Then Return
        Dim modo As Integer = cboDiametroClase.SelectedIndex
        ' Index 0 is the neutral entry. Choosing it leaves the current marks as they are.
        If modo <= 0 Then Return
        ' While set, OnDiametroItemCheck does not treat these programmatic marks as manual ones.
        _syncDiametroClase = True
        Try
            For i = 0 To clbDiametro.Items.Count - 1
                Dim cent As Decimal? = PulgadasCentesimalesDiametro(TryCast(clbDiametro.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo))
                ' Items without a numeric value end up unchecked in both modes. 6 goes to mode 1
                ' and 6.5 to mode 2.
                Dim marcar As Boolean = cent.HasValue AndAlso
                                       ((modo = 1 AndAlso cent.Value <= 6) OrElse
                                        (modo = 2 AndAlso cent.Value > 6))
                clbDiametro.SetItemChecked(i, marcar)
            Next
        Finally
            _syncDiametroClase = False
        End Try
    End Sub

    ' Filtrado de ESPECIFICACIONES: la tipologia (tratamiento termico)
    ' prepara las marcas de las casillas, que pueden rectificarse
    ' despues a mano. Durante la sincronizacion se activa _syncEspecTt.
    Private Sub OnEspecTtChanged(sender As Object, e As EventArgs)
        If cboEspecTt Is Nothing OrElse clbEspecificacion Is Nothing Then Return
        Dim modo As Integer = cboEspecTt.SelectedIndex
        If modo <= 0 Then Return
        _syncEspecTt = True
        Try
            For i = 0 To clbEspecificacion.Items.Count - 1
                Dim it = TryCast(clbEspecificacion.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
                ' An item with unknown heat treatment ends up unchecked in both modes.
                Dim tt As Boolean? = If(it Is Nothing, Nothing, it.TratamientoTermico)
                Dim marcar As Boolean = tt.HasValue AndAlso
                                       ((modo = 1 AndAlso tt.Value) OrElse
                                        (modo = 2 AndAlso Not tt.Value))
                clbEspecificacion.SetItemChecked(i, marcar)
            Next
        Finally
            _syncEspecTt = False
        End Try
    End Sub

    ' Rectificar una marca de ESPECIFICACION por su lista general
    ' desmarca el filtro TT: el clic manual tiene prioridad sobre la
    ' preparacion automatica del filtrado.
    Private Sub OnEspecItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _syncEspecTt OrElse _actualizandoFacetas OrElse cboEspecTt Is Nothing Then Return
        ' Already neutral, so there is no preset to drop.
        If cboEspecTt.SelectedIndex = 0 Then Return
        RemoveHandler cboEspecTt.SelectedIndexChanged, AddressOf OnEspecTtChanged
        Try
            cboEspecTt.SelectedIndex = 0
        Finally
            AddHandler cboEspecTt.SelectedIndexChanged, AddressOf OnEspecTtChanged
        End Try
    End Sub

    ' Rectificar una marca de DIAMETRO por su lista general desmarca
    ' el filtro por clase: el clic manual tiene prioridad sobre la
    ' preparacion automatica del filtrado.
    Private Sub OnDiametroItemCheck(sender As Object, e As ItemCheckEventArgs)
        If _syncDiametroClase OrElse _actualizandoFacetas OrElse cboDiametroClase Is Nothing Then Return
        If cboDiametroClase.SelectedIndex = 0 Then Return
        RemoveHandler cboDiametroClase.SelectedIndexChanged, AddressOf OnDiametroClaseChanged
        Try
            cboDiametroClase.SelectedIndex = 0
        Finally
            AddHandler cboDiametroClase.SelectedIndexChanged, AddressOf OnDiametroClaseChanged
        End Try
    End Sub

    ' Valor numerico (pulgadas centesimales) de un DIAMETRO (Centesimal
    ' o, de no haberlo, su Cod parseado) para el filtro por clase.
    Private Shared Function PulgadasCentesimalesDiametro(it As PorcentajeEndAlcanceConsultas.ItemCatalogo) As Decimal?
        If it Is Nothing Then Return Nothing
        If it.Centesimal.HasValue Then Return it.Centesimal
        Dim val As Decimal
        ' A comma is turned into a dot so that "6,5" and "6.5" both parse under the invariant
        ' culture.
        If Decimal.TryParse((If(it.Cod, "")).Trim().Replace(",", "."),
                           Globalization.NumberStyles.Number,
                           Globalization.CultureInfo.InvariantCulture,
                           val) Then Return val
        Return Nothing
    End Function


    ' ----------------------------------------------------------------
    '  Reparto proporcional del panel de filtros: cada columna pide
    '  su ancho natural y, si no cabe, se encoge en proporcion a ese
    '  deseo (minimo AnchoMinFiltro, maximo AnchoMaxFiltro).
    ' ----------------------------------------------------------------
    Private Sub AjustarAnchosFiltrosMulti()
        Dim t = _filaFiltrosMulti
        If t Is Nothing OrElse t.ColumnStyles.Count = 0 OrElse _ajustandoAnchos Then Exit Sub

        Dim n As Integer = t.ColumnStyles.Count

        ' Las anchuras deseadas se calculan UNA vez con el texto de
        ' todas las opciones y quedan fijadas; asi nunca dependen de
        ' las marcas ni de cuales se muestren en el filtro activo (si
        ' no, al marcar -y encoger- las casillas cambiaria la medida).
        If _deseadosFiltro Is Nothing OrElse _deseadosFiltro.Length <> n Then
            Dim d(n - 1) As Integer
            For i = 0 To n - 1
                Dim gb = TryCast(t.GetControlFromPosition(i, 0), GroupBox)
                ' The desired width is clamped between the column's minimum and maximum.
                d(i) = Math.Max(AnchoMinimoFiltro(i), Math.Min(AnchoDeseadoFiltro(gb), AnchoMaximoFiltro(i)))
            Next
            _deseadosFiltro = d
        End If

        Dim minimos(n - 1) As Integer
        Dim deseados(n - 1) As Integer
        Dim sumaMin As Integer = 0
        For i = 0 To n - 1
            minimos(i) = AnchoMinimoFiltro(i)
            deseados(i) = Math.Max(minimos(i), _deseadosFiltro(i))
            sumaMin += minimos(i)
        Next

        ' 2 px per column and the panel padding are reserved. A client width of 900 with 8 columns
        ' and padding 10 leaves 874.
        Dim disponible As Integer = t.ClientSize.Width - (n * 2) - t.Padding.Horizontal
        ' Nothing is resized while the panel has no usable width.
        If disponible <= 0 Then Exit Sub

        Dim anchos(n - 1) As Integer
        ' If even the minimums do not fit, every column takes its minimum and the panel overflows.
        If disponible <= sumaMin Then
            For i = 0 To n - 1 : anchos(i) = minimos(i) : Next
        Else
            Dim libre As Integer = disponible

            ' Los filtros buscables (escritura) conservan siempre su
            ' anchura deseada; lo que queda se reparte entre el resto,
            ' en proporcion a su deseo, con suelo en el minimo de cada
            ' columna.
            Dim fijo(n - 1) As Boolean
            For i = 0 To n - 1
                If EsFiltroBuscable(i) Then
                    fijo(i) = True
                    anchos(i) = deseados(i)
                    ' If the fixed columns use all the space, libre reaches zero or less and the
                    ' variable columns end at their minimums.
                    libre -= anchos(i)
                End If
            Next

            RepartirAnchosConSuelo(deseados, minimos, fijo, libre, anchos)
        End If

        ' Guards against re-entry from the layout and resize events raised by ResumeLayout.
        _ajustandoAnchos = True
        t.SuspendLayout()
        Try
            For i = 0 To n - 1
                ' Absolute widths stop the TableLayoutPanel from re-sharing space by percent.
                t.ColumnStyles(i).SizeType = SizeType.Absolute
                t.ColumnStyles(i).Width = anchos(i)
            Next
        Finally
            t.ResumeLayout(True)
            _ajustandoAnchos = False
        End Try
    End Sub

    ' Reparto iterativo de anchos variables: cada columna recibe
    ' espacio en proporcion a su deseo respetando su suelo; lo que
    ' falta para subir columnas a su minimo se descuenta de las que
    ' quedan por encima de el. Las columnas con "fijo" en True
    ' conservan su ancho y quedan excluidas.
    Private Shared Sub RepartirAnchosConSuelo(deseados As Integer(),
                                              minimos As Integer(),
                                              fijo As Boolean(),
                                              disponible As Integer,
                                              anchos As Integer())
        Dim n As Integer = deseados.Length
        ' Total de deseo de las columnas variables.
        Dim sumaDeseoVariables As Double = 0
        For i = 0 To n - 1
            If Not fijo(i) Then sumaDeseoVariables += deseados(i)
        Next
        If sumaDeseoVariables <= 0 Then Exit Sub

        Dim asentada(n - 1) As Boolean
        For i = 0 To n - 1
            If Not fijo(i) Then
                ' Example: disponible 300, desires 100/400/100 and minimums 80 each give
                ' 50/200/50. The first round lifts the outer columns to 80, an excess of 60, and
                ' takes those 60 from the middle one, which ends at 140.
                anchos(i) = CInt(Math.Floor(disponible * deseados(i) / sumaDeseoVariables))
                asentada(i) = True
            End If
        Next

        ' Como maximo 4 rondas de reajuste.
        For ronda = 1 To 4
            Dim excesoSuelo As Integer = 0
            Dim margenVariable As Integer = 0
            For i = 0 To n - 1
                If fijo(i) Then Continue For
                If anchos(i) < minimos(i) Then
                    excesoSuelo += minimos(i) - anchos(i)
                    anchos(i) = minimos(i)
                    asentada(i) = False
                ElseIf asentada(i) Then
                    margenVariable += anchos(i) - minimos(i)
                End If
            Next
            If excesoSuelo = 0 OrElse margenVariable <= 0 Then Exit For
            Dim repartido As Integer = 0
            For i = 0 To n - 1
                If Not asentada(i) Then Continue For
                Dim e As Integer = CInt(excesoSuelo * (anchos(i) - minimos(i)) / margenVariable)
                ' The cap keeps the total taken from exceeding the excess that needs covering.
                e = Math.Min(e, excesoSuelo - repartido)
                anchos(i) -= e
                repartido += e
            Next
        Next

        ' Redondeos: el resto de pixeles va a la columna variable mas
        ' ancha, evitando un hueco a la derecha del panel.
        Dim suma As Integer = 0
        Dim mejor As Integer = -1
        For i = 0 To n - 1
            If fijo(i) Then Continue For
            suma += anchos(i)
            If mejor < 0 OrElse anchos(i) > anchos(mejor) Then mejor = i
        Next
        Dim resto As Integer = disponible - suma
        ' Only a positive remainder is added. Widths that overshoot are not trimmed.
        If resto > 0 AndAlso mejor >= 0 Then anchos(mejor) += resto

    End Sub

    Private Shared Function AnchoMinimoFiltro(columna As Integer) As Integer
        If EsFiltroBuscable(columna) Then Return AnchoMinFiltroBuscable
        Return AnchoMinFiltro
    End Function

    ' Son los filtros en formato escritura o buscador (Circuito e
    ' Isometrico): mantienen su anchura deseada y el resto de columnas
    ' se reparten en proporcion a su deseo.
    Private Shared Function EsFiltroBuscable(columna As Integer) As Boolean
        ' These are panel column positions. Moving Circuito or Isometrico to another column
        ' requires changing them.
        Return columna = 1 OrElse columna = 2
    End Function

    Private Shared Function AnchoMaximoFiltro(columna As Integer) As Integer
        If EsFiltroBuscable(columna) Then Return AnchoMaxFiltroBuscable
        Return AnchoMaxFiltro
    End Function

    ' "Deseo" de anchura de un filtro: el mayor entre el contenido
    ' real de sus opciones (medido con la fuente del control, mas un
    ' margen para la barra de scroll vertical y los checkboxes) y el
    ' titulo del grupo. El suelo (minimo) es asunto de
    ' AjustarAnchosFiltrosMulti. El texto REAL se mide
    ' (TextRenderer.MeasureText), sin anchos fijos por caracter, de
    ' forma que funciona con cualquier letra, configuracion regional
    ' o escala de DPI sin desbordes.
    Private Shared Function AnchoDeseadoFiltro(gb As GroupBox) As Integer
        If gb Is Nothing Then Return AnchoMinFiltro
        Dim clb = BuscarClbEnFiltro(gb)
        Dim deseo As Integer = 0
        If clb IsNot Nothing Then
            For Each item As Object In clb.Items
                Dim texto As String = Convert.ToString(item, Globalization.CultureInfo.InvariantCulture)
                If Not String.IsNullOrEmpty(texto) Then
                    deseo = Math.Max(deseo, TextRenderer.MeasureText(texto, clb.Font).Width)
                End If
            Next
            ' Margen: checkbox + scrollbar vertical + efecto hover.
            deseo += 40
        End If
        deseo = Math.Max(deseo, TextRenderer.MeasureText(gb.Text, gb.Font).Width + 12)
        Dim objetivo As Integer = Math.Max(deseo, AnchoMinFiltro)
        ' Groups tagged TagFiltroMitad get half their measured width, never below AnchoMinFiltro.
        ' 300 becomes 150.
        If String.Equals(TryCast(gb.Tag, String), TagFiltroMitad,
                         StringComparison.Ordinal) Then
            objetivo = Math.Max(objetivo \ 2, AnchoMinFiltro)
        End If
        Return objetivo
    End Function

    ' Busca el CheckedListBox dentro de un grupo de filtro.
    Private Shared Function BuscarClbEnFiltro(padre As Control) As CheckedListBox
        If padre Is Nothing Then Return Nothing
        ' Depth-first search: the first CheckedListBox found in the group is the one measured.
        For Each c As Control In padre.Controls
            Dim clb = TryCast(c, CheckedListBox)
            If clb IsNot Nothing Then Return clb
            Dim hijo = BuscarClbEnFiltro(c)
            If hijo IsNot Nothing Then Return hijo
        Next
        Return Nothing
    End Function

    ' ----------------------------------------------------------------
    '  Carga de los catalogos de los multifiltros:
    '    - Rellena los CheckedListBox con el catalogo entero, sin
    '      marcar y sin cuentas.
    '    - Rellena las dos listas de END (filtro y columnas).
    ' ----------------------------------------------------------------
    Private Shared Sub RellenarClbCatalogo(clb As CheckedListBox, items As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo))
        If clb Is Nothing Then Return
        clb.Items.Clear()
        If items Is Nothing Then Exit Sub
        For Each it In items
            ' Items with Id 0 or less are never listed. The count is reset so that stale numbers
            ' do not show.
            If it Is Nothing OrElse it.Id <= 0 Then Continue For
            it.Cuenta = Nothing
            clb.Items.Add(it, False)
        Next
    End Sub

    ' Anade a la lista los Ids marcados en un CheckedListBox de
    ' catalogo.
    Private Shared Sub RecogerIdsClb(clb As CheckedListBox, destino As List(Of Integer))
        If clb Is Nothing OrElse destino Is Nothing Then Return
        For i = 0 To clb.Items.Count - 1
            If clb.GetItemChecked(i) Then
                Dim it = TryCast(clb.Items(i), PorcentajeEndAlcanceConsultas.ItemCatalogo)
                If it IsNot Nothing AndAlso it.Id > 0 Then destino.Add(it.Id)
            End If
        Next
    End Sub

    Private Sub RellenarClbEnds(items As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo),
                               Optional marcarTodos As Boolean = False)
        clbEnds.Items.Clear()
        If clbEndsColumnas IsNot Nothing Then clbEndsColumnas.Items.Clear()
        If items IsNot Nothing Then
            For Each it In items
                ' The filter list holds the catalog instances themselves. The column list gets new
                ' objects with only Id and Cod copied.
                clbEnds.Items.Add(it, marcarTodos)
                If clbEndsColumnas IsNot Nothing Then
                    ' Copia: cada lista lleva su propio estado check (los
                    ' objetos no se comparten entre ambos CheckedListBox).
                    clbEndsColumnas.Items.Add(New PorcentajeEndAlcanceConsultas.ItemCatalogo() With {.Id = it.Id, .Cod = it.Cod}, marcarTodos)
                End If
            Next
            ' Only runs when a list was supplied. With Nothing, both lists are cleared without a
            ' recalculation.
            RefrescarOpcionesCoincidencias()
            ' Los contadores de los END dependen de las demas facetas.
            SolicitarRecalculoFacetas()
        End If
    End Sub

    Private Sub MarcarTodosEnds(marcar As Boolean)
        If clbEnds Is Nothing Then Exit Sub
        ' The handler is detached so that checking N items does not queue N deferred
        ' recalculations. One sync and one recalculation run after the loop instead.
        RemoveHandler clbEnds.ItemCheck, AddressOf OnEndsItemCheck
        Try
            For i = 0 To clbEnds.Items.Count - 1
                clbEnds.SetItemChecked(i, marcar)
            Next
        Finally
            AddHandler clbEnds.ItemCheck, AddressOf OnEndsItemCheck
        End Try
        ' Refleja el cambio en la lista de columnas.
        SincronizarColumnasDesdeFiltro()
        RefrescarOpcionesCoincidencias()
        SolicitarRecalculoFacetas()
    End Sub

    Private Sub OnEndsItemCheck(sender As Object, e As ItemCheckEventArgs)
        ' Diferido al final del mensaje para trabajar con el estado ya
        ' aplicado: sincronizacion con la lista de columnas, opciones
        ' de coincidencia y recalculo de facetas.
        Me.BeginInvoke(CType(Sub()
            SincronizarColumnasDesdeFiltro()
            RefrescarOpcionesCoincidencias()
            SolicitarRecalculoFacetas()
        End Sub, MethodInvoker))
    End Sub

    ' ----------------------------------------------------------------
    '  Sincronizacion columnas <-> filtro:
    '    - Filtro -> columnas: el filtro manda; lo que marques en el
    '      filtro quedara tambien como columna resultado.
    '    - Columnas (ver OnEndsColumnasItemCheck): no se puede
    '      desmarcar la columna de un END marcado en el filtro.
    ' ----------------------------------------------------------------
    Private Sub SincronizarColumnasDesdeFiltro()
        ' Items are paired by index, so both lists must have the same count and order, as
        ' RellenarClbEnds builds them. This only adds checks: unchecking in the filter leaves the
        ' column checked.
        If clbEnds Is Nothing OrElse clbEndsColumnas Is Nothing OrElse clbEndsColumnas.Items.Count <> clbEnds.Items.Count Then Exit Sub
        RemoveHandler clbEndsColumnas.ItemCheck, AddressOf OnEndsColumnasItemCheck
        Try
            For i = 0 To clbEnds.Items.Count - 1
                If clbEnds.GetItemChecked(i) Then clbEndsColumnas.SetItemChecked(i, True)
            Next
        Finally
            AddHandler clbEndsColumnas.ItemCheck, AddressOf OnEndsColumnasItemCheck
        End Try
    End Sub

    Private Sub OnEndsColumnasItemCheck(sender As Object, e As ItemCheckEventArgs)
        ' Un END marcado en el filtro se mantiene como columna.
        If e.NewValue = CheckState.Unchecked AndAlso clbEnds IsNot Nothing AndAlso e.Index >= 0 AndAlso e.Index < clbEnds.Items.Count AndAlso clbEnds.GetItemChecked(e.Index) Then
            e.NewValue = CheckState.Checked
        End If
    End Sub

End Class
