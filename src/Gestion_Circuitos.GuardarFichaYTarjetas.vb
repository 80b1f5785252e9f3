' Keeps the test sheet, alias and revisions of the marked circuits, and builds and paints the
' counter cards of the circuit summary. Saving the sheet is a fixed sequence: collect the chosen
' values, split the circuits into updates and inserts against their live test-data rows, re-link
' the manometers to those rows, log the action, then reload the view. Cards are stored in shared
' dictionaries keyed by a card key. Clicking a card copies its destination into the grid mode,
' union filter and material state fields. The highlighting and detail refill then read those same
' fields.
Partial Public Class Gestion_Circuitos
    Inherits Form

    '_id del cliente del usuario
    '_asunto seleccionado
    '_usuario de windows conectado
    Private Sub GuardarFichaCircuito(sender As Object, e As EventArgs)
        ' Ids come back as strings; they are joined into SQL IN lists and used as keys against the
        ' string map built below.
        Dim circuitos = CircuitosMarcados()
        If circuitos.Count = 0 Then
            MsgBox("No hay circuitos seleccionados. Proceso cancelado")
            Exit Sub
        End If
        ' Only selectors with a real choice add a column, so an unset field contributes nothing to
        ' the rows written.
        Dim campos As New Hashtable
        AnadirSiHay(campos, "id_prueba", _selPrueba)
        AnadirSiHay(campos, "id_tipo_fluido_prueba_circuito", _selFluido)
        AnadirSiHay(campos, "id_circ_categoria", _selCategoria)
        AnadirSiHay(campos, "responsable_produccion", _selRespProd)
        AnadirSiHay(campos, "responsable_calidad", _selRespCal)
        Dim presion As Decimal = 0D
        If _tbPresionPrueba.Text.Trim <> "" Then
            ' Dots become commas, so "12.5" and "12,5" give the same text before parsing with the
            ' current culture.
            If Not Decimal.TryParse(_tbPresionPrueba.Text.Trim.Replace(".", ","), presion) Then
                MsgBox("La presion de prueba no es un numero valido.")
                Exit Sub
            End If
            ' A blank pressure box leaves presion_prueba out of the rows and leaves presion at 0
            ' for the log detail.
            campos("presion_prueba") = presion
        End If
        ' Marked manometers alone are enough to continue, even with no sheet field chosen.
        If campos.Count = 0 AndAlso _selManometros.Marcados.Count = 0 Then
            MsgBox("No hay nada que guardar: elija al menos un dato de la ficha.")
            Exit Sub
        End If
        Dim oFn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim listaCircuitos = String.Join(",", circuitos)
        Dim dtPruebaPrevia = oFn.Consulta_datatable("SELECT id_circ_datos_prueba, id_circuito FROM DodoM_circuitos_datos_pruebas WHERE f_eliminar IS NULL AND id_circuito IN (" & listaCircuitos & ")")
        ' Maps each circuit id to its live test-data row id; if a circuit had several live rows,
        ' the last one read wins.
        Dim existenteDeCircuito As New Dictionary(Of String, String)
        For Each rF As DataRow In dtPruebaPrevia.Rows
            existenteDeCircuito(Convert.ToString(rF("id_circuito"), System.Globalization.CultureInfo.InvariantCulture)) =
                Convert.ToString(rF("id_circ_datos_prueba"), System.Globalization.CultureInfo.InvariantCulture)
        Next
        Dim aActualizar As New List(Of Hashtable)
        Dim aInsertar As New List(Of Hashtable)
        For Each idC In circuitos
            ' Each circuit gets its own copy of campos, so the id keys added below never leak into
            ' the shared table.
            Dim fila As New Hashtable(campos)
            fila("e_crear") = _auth_id
            fila("f_crear") = Now
            Dim idExist As String = Nothing
            ' A circuit with a live row is updated through id_circ_datos_prueba; any other circuit
            ' gets a new row.
            If existenteDeCircuito.TryGetValue(idC, idExist) Then
                fila("id_circ_datos_prueba") = idExist
                fila("id_circuito") = idC
                aActualizar.Add(fila)
            Else
                fila("id_circuito") = idC
                aInsertar.Add(fila)
            End If
        Next
        ' Starts true so an empty batch counts as success; each batch that runs must report more
        ' than zero rows.
        Dim resultado As Boolean = True
        If aActualizar.Count > 0 Then
            resultado = oFn.update_insert_select_multiple_tabla(aActualizar, "DodoM_circuitos_datos_pruebas", "id_circ_datos_prueba") > 0
        End If
        ' The insert runs first and AndAlso is applied after, so a failed update never skips the
        ' inserts.
        If aInsertar.Count > 0 Then resultado = (oFn.insert_multiple_tabla(aInsertar, "DodoM_circuitos_datos_pruebas") > 0) AndAlso resultado
        ' Runs after the inserts so newly created test-data rows also receive the manometers,
        ' whatever resultado is.
        GuardarManometros(oFn, listaCircuitos)
        ' The action is logged even when a batch failed.
        CircuitoAccionLog.Registrar(oFn, _auth_id, _asunto, circuitos.Select(Function(x) CInt(x)), "FICHA_PRUEBA", "GESTION", "DodoM_circuitos_datos_pruebas", DetalleFicha(presion))
        MsgBox(If(resultado, "Proceso concluido correctamente", "Se ha producido un error. Revisar proceso"))
        cargar_datos_circuito(CircuitoActivoId)
        llenar_gb_datos_circuitos()
    End Sub
    ''' <summary>
    ''' An empty alias is allowed and clears the name; only a non-empty one is checked for
    ''' duplicates.
    ''' </summary>
    Private Sub GuardarAliasCircuito(sender As Object, e As EventArgs)
        Dim idC = CircuitoActivoId()
        If idC <= 0 Then
            MsgBox("No hay circuito seleccionado. Proceso cancelado")
            Exit Sub
        End If
        Dim alias_ As String = _tbAlias.Text.Trim
        Dim oFn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim otro As String = ""
        If alias_.Length > 0 Then
            ' The duplicate check stays within the same asunto, skips this circuit and compares
            ' trimmed latin1 text. Backslashes and quotes are doubled inside the literal, e.g. O'B
            ' becomes O''B.
            otro = oFn.Consulta_string("SELECT IFNULL(c.cod_circuito, '') AS cod FROM gstpr_wm_circuitos c WHERE c.f_eliminar IS NULL AND c.id_asunto = " & _asunto.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND c.id_circuito <> " & idC.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AND TRIM(CONVERT(c.alias USING latin1)) = '" & alias_.Replace("\", "\\").Replace("'", "''") & "' LIMIT 1", "cod")
        End If
        ' Any non-blank code means another circuit already holds the name.
        If Not String.IsNullOrWhiteSpace(otro) Then
            MsgBox("El nombre " & alias_ & " ya lo lleva el circuito " & otro & ". Proceso cancelado")
            Exit Sub
        End If
        Try
            oFn.ejecutar_update("UPDATE gstpr_wm_circuitos SET alias = '" & alias_.Replace("\", "\\").Replace("'", "''") & "' WHERE id_circuito = " & idC.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Catch ex As Exception
            MsgBox("No se pudo guardar el nombre: " & ex.Message)
            Exit Sub
        End Try
        ' The log text says whether the name was cleared or set.
        CircuitoAccionLog.Registrar(oFn, _auth_id, _asunto, {idC}, "CIRCUITO_ALIAS", "GESTION", "gstpr_wm_circuitos", If(alias_.Length = 0, "Nombre Solvirel borrado", "Nombre Solvirel " & alias_))
        ' The list is rebuilt before the circuit is reselected by id, then its detail is refilled.
        RefrescarListaCircuitos()
        _selCircuitos.SeleccionarPorId(idC)
        llenar_gb_datos_circuitos()
    End Sub
    ''' <summary>
    ''' Adds the column only for a non-null selector whose selection has an Id above zero.
    ''' </summary>
    Private Shared Sub AnadirSiHay(campos As Hashtable, columna As String, sel As SelectorLista)
        If sel IsNot Nothing AndAlso sel.Seleccion IsNot Nothing AndAlso sel.Seleccion.Id > 0 Then
            campos(columna) = sel.Seleccion.Id
        End If
    End Sub
    ''' <summary>
    ''' Builds the log detail, e.g. "prueba X · presion 12.5 · 2 manometros". Unlike AnadirSiHay,
    ''' any non-null selection is listed, whatever its Id.
    ''' </summary>
    Private Function DetalleFicha(presion As Decimal) As String
        Dim partes As New List(Of String)
        If _selPrueba.Seleccion IsNot Nothing Then partes.Add("prueba " & _selPrueba.Seleccion.Cod)
        If _selFluido.Seleccion IsNot Nothing Then partes.Add("fluido " & _selFluido.Seleccion.Cod)
        If _selCategoria.Seleccion IsNot Nothing Then partes.Add("categoria " & _selCategoria.Seleccion.Cod)
        ' Pressure uses invariant "0.##", so 12.50 is written as 12.5.
        If presion > 0D Then partes.Add("presion " & presion.ToString("0.##", System.Globalization.CultureInfo.InvariantCulture))
        Dim manometros = _selManometros.Marcados()
        If manometros.Count > 0 Then partes.Add(manometros.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " manometros")
        Return String.Join(" · ", partes)
    End Function
    ''' <summary>
    ''' Replaces the manometers of the circuits' live test-data rows with the marked set. Live links
    ''' are soft-deleted, then one row is inserted per test row and manometer, e.g. 2 test rows × 3
    ''' manometers give 6 inserts.
    ''' </summary>
    Private Sub GuardarManometros(fn As Funciones, listaCircuitos As String)
        Dim marcados = _selManometros.Marcados()
        If marcados.Count = 0 Then Exit Sub
        Dim dtPrev = fn.Consulta_datatable_sin_aviso("SELECT id_circ_datos_prueba FROM DodoM_circuitos_datos_pruebas WHERE f_eliminar IS NULL AND id_circuito IN (" & listaCircuitos & ")", 30)
        ' With no test-data rows, nothing is deleted or inserted; a Nothing result is handled the
        ' same as empty.
        If dtPrev Is Nothing OrElse dtPrev.Rows.Count = 0 Then Exit Sub
        Dim filas As List(Of String) = (From r As DataRow In dtPrev.Rows Select Convert.ToString(r("id_circ_datos_prueba"), System.Globalization.CultureInfo.InvariantCulture)).ToList
        Dim idString = String.Join(",", filas)
        ' Old links are closed with f_eliminar and e_eliminar rather than removed.
        fn.ejecutar_update("UPDATE DodoM_circuitos_manometros SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE f_eliminar IS NULL AND id_circ_datos_prueba IN (" & idString & ")")
        Dim aInsertar As New List(Of Hashtable)
        For Each idPrueba In filas
            For Each item In marcados
                aInsertar.Add(New Hashtable From {{"id_circ_datos_prueba", idPrueba}, {"idProducto", item.Id}, {"e_crear", _auth_id}, {"f_crear", Now}})
            Next
        Next
        If aInsertar.Count > 0 Then fn.insert_multiple_tabla(aInsertar, "DodoM_circuitos_manometros")
    End Sub
    ''' <summary>
    ''' Adds one revision per marked circuit, all with the same reason, in a single batch insert.
    ''' </summary>
    Private Sub NuevaRevisionCircuito(sender As Object, e As EventArgs)
        Dim circuitos = CircuitosMarcados()
        If circuitos.Count = 0 Then
            MsgBox("No hay circuitos seleccionados. Proceso cancelado")
            Exit Sub
        End If
        Dim motivo As String = InputBox("Motivo de la revision:", "Nueva revision").Trim
        ' Cancelling the InputBox yields an empty string, so it aborts the same way as a blank
        ' reason.
        If motivo = "" Then Exit Sub
        Dim oFn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim aInsertar As New List(Of Hashtable)
        For Each idC In circuitos
            ' The next ordinal is the highest live one plus one, e.g. live revisions 1 and 2 give
            ' 3, and none gives 1.
            Dim siguiente As String = oFn.Consulta_string("SELECT IFNULL(MAX(ordinal), 0) + 1 AS siguiente FROM DodoM_circuitos_revisiones WHERE f_eliminar IS NULL AND id_circuito = " & idC, "siguiente")
            ' An empty query result falls back to ordinal "1".
            aInsertar.Add(New Hashtable From {{"id_circuito", idC}, {"ordinal", If(siguiente = "", "1", siguiente)}, {"motivo", motivo}, {"e_crear", _auth_id}, {"f_crear", Now}})
        Next
        Dim resultado As Boolean = oFn.insert_multiple_tabla(aInsertar, "DodoM_circuitos_revisiones") > 0
        CircuitoAccionLog.Registrar(oFn, _auth_id, _asunto, circuitos.Select(Function(x) CInt(x)), "REVISION", "GESTION", "DodoM_circuitos_revisiones", motivo)
        MsgBox(If(resultado, "Revision registrada", "Se ha producido un error. Revisar proceso"))
        CargarLogCircuito()
    End Sub
    ''' <summary>
    ''' Wraps a union filter as a card destination for the unions grid.
    ''' </summary>
    Private Shared Function UnionesCon(filtro As CircuitoDetalleConsultas.FiltroUniones) As DestinoTarjeta
        Return DestinoTarjeta.ParaUniones(filtro)
    End Function
    Private Shared Function UnionesDelGrupo(grupo As String) As DestinoTarjeta
        Return DestinoTarjeta.ParaUniones(CircuitoDetalleConsultas.FiltroUniones.Grupo(grupo))
    End Function
    Private Shared Function UnionesEnEstado(estado As Integer) As DestinoTarjeta
        Return DestinoTarjeta.ParaUniones(CircuitoDetalleConsultas.FiltroUniones.EnEstado(estado))
    End Function
    ''' <summary>
    ''' Builds a band with a 14-pixel title row spanning all columns over a 34-pixel row of cards.
    ''' Columns share the width equally, e.g. 4 cells get 25% each.
    ''' </summary>
    Private Function CrearBanda(titulo As String, ParamArray celdas As Celda()) As Control
        Dim fila As New TableLayoutPanel With {
            .Dock = DockStyle.Fill,
            .ColumnCount = celdas.Length,
            .RowCount = 2,
            .Margin = New Padding(0, 4, 0, 0),
            .Padding = New Padding(0),
            .AutoSize = True}
        For i As Integer = 1 To celdas.Length
            fila.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F / celdas.Length))
        Next
        fila.RowStyles.Add(New RowStyle(SizeType.Absolute, 14))
        fila.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        Dim etiqueta As New Label With {
            .Text = titulo,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .TextAlign = ContentAlignment.MiddleLeft,
            .AutoEllipsis = True,
            .Font = New Font("Tahoma", 7, FontStyle.Italic),
            .ForeColor = ColorHint}
        fila.Controls.Add(etiqueta, 0, 0)
        fila.SetColumnSpan(etiqueta, celdas.Length)
        Dim col As Integer = 0
        For Each c In celdas
            fila.Controls.Add(CrearTarjeta(c.Clave, c.Rotulo, c.Destino), col, 1)
            col += 1
        Next
        Return fila
    End Function
    ''' <summary>
    ''' Makes one card: a bold value label docked at the top over a caption that fills the rest.
    ''' </summary>
    Private Function CrearTarjeta(clave As String, rotulo As String, destino As DestinoTarjeta) As Control
        Dim tarjeta As New Panel With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0, 0, 3, 0),
            .BackColor = ColorTarjeta,
            .BorderStyle = BorderStyle.FixedSingle}
        Dim kpi As New Label With {
            .Name = "kpi_" & clave,
            .Text = "—",
            .Dock = DockStyle.Top,
            .Height = 17,
            .Margin = New Padding(0),
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Tahoma", 9.75F, FontStyle.Bold),
            .ForeColor = ColorPieTexto}
        Dim rotuloLbl As New Label With {
            .Text = rotulo,
            .Dock = DockStyle.Fill,
            .Margin = New Padding(0),
            .TextAlign = ContentAlignment.MiddleCenter,
            .AutoEllipsis = True,
            .Font = New Font("Tahoma", 7),
            .ForeColor = ColorRotulo}
        tarjeta.Controls.Add(rotuloLbl)
        ' The value label is added last, so it docks first and takes the top strip; the caption
        ' then fills the remaining space.
        tarjeta.Controls.Add(kpi)
        ' Every card's value label is registered under its key so FijarKpi can reach it, even when
        ' the card is not clickable.
        _kpis(clave) = kpi
        ' Only cards with a destination are kept for highlighting and get click handlers.
        If destino IsNot Nothing Then
            _destinoTarjeta(clave) = destino
            _tarjetas(clave) = tarjeta
            tarjeta.Cursor = Cursors.Hand
            _ayudaCircuito.SetToolTip(tarjeta, "Pulse para ver " & rotulo.ToLowerInvariant & " en la rejilla")
            ' The panel and both labels all get the handler, so a click anywhere on the card
            ' counts.
            For Each ctrl As Control In {tarjeta, kpi, rotuloLbl}
                ctrl.Cursor = Cursors.Hand
                AddHandler ctrl.Click, AddressOf TarjetaPulsada
            Next
        End If
        Return tarjeta
    End Function
    ''' <summary>
    ''' Recolours only clickable cards, each by whether its destination matches the current grid
    ''' state.
    ''' </summary>
    Private Sub ResaltarTarjetaActiva()
        For Each par In _tarjetas
            Dim destino As DestinoTarjeta = Nothing
            If _destinoTarjeta.TryGetValue(par.Key, destino) Then
                par.Value.BackColor = If(EsDestinoActivo(destino), ColorTarjetaActiva, ColorTarjeta)
            End If
        Next
    End Sub
    ''' <summary>
    ''' The mode must match first. In union mode the filter labels must be equal; in material mode
    ''' the states must match ignoring case, with Nothing treated as "". Any other mode matches on
    ''' mode alone.
    ''' </summary>
    Private Function EsDestinoActivo(destino As DestinoTarjeta) As Boolean
        If destino Is Nothing OrElse destino.Modo <> _modoGrid Then Return False
        If _modoGrid = ModoGrid.Uniones Then
            Return String.Equals(destino.Filtro.Etiqueta, _filtroUniones.Etiqueta, System.StringComparison.Ordinal)
        ElseIf _modoGrid = ModoGrid.Materiales Then
            Return String.Equals(If(destino.EstadoMaterial, ""), If(_estadoMaterial, ""), System.StringComparison.OrdinalIgnoreCase)
        End If
        Return True
    End Function
    ''' <summary>
    ''' Clears the cached detail counters by resetting the cached circuit id to -1 and dropping both
    ''' cached rows.
    ''' </summary>
    Private Sub InvalidarCacheConteosDetalle()
        _conteosCacheId = -1
        _conteosCacheConteos = Nothing
        _conteosCacheEnd = Nothing
    End Sub
    ''' <summary>
    ''' Loads material counters only for a positive id, only when material cards exist, and only if
    ''' they are not already loaded for that circuit.
    ''' </summary>
    Private Sub AsegurarContadoresMaterial(idCircuito As Integer)
        If idCircuito > 0 AndAlso _kpis.ContainsKey("c_mat_total") AndAlso _idCircuitoMateriales <> idCircuito Then CargarContadoresMaterial(idCircuito)
    End Sub
    ''' <summary>
    ''' Resetting the loaded id to 0 makes the next AsegurarContadoresMaterial reload; the request
    ''' counter is also bumped.
    ''' </summary>
    Private Sub InvalidarContadoresMaterial()
        _idCircuitoMateriales = 0
        _materialesPedidos += 1
    End Sub
    Private Sub PintarAvanceCircuito(conteos As DataRow, requeridosEnd As DataRow)
        Dim pulgadas = ValorDoble(conteos, "pulgadas")
        Dim soldadas = ValorDoble(conteos, "pulgadas_sold")
        Dim endRequeridos = ValorEntero(requeridosEnd, "requeridos")
        Dim endEjecutados = ValorEntero(requeridosEnd, "ejecutados")
        ' Each bar value is -1 when its total is zero, e.g. no inches or no required tests.
        FijarAvance(_barraAvanceCircuito, If(pulgadas > 0, Porcentaje(soldadas, pulgadas), -1), If(endRequeridos > 0, Porcentaje(endEjecutados, endRequeridos), -1))
    End Sub
    ''' <summary>
    ''' Returns the first row, or Nothing for a missing or empty table.
    ''' </summary>
    Private Shared Function Fila(dt As DataTable) As DataRow
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Return dt.Rows(0)
    End Function
    Private Sub PintarConteos(r As DataRow)
        FijarKpi("c_isometricos", Numero(r, "isometricos"))
        FijarKpi("c_spools", Numero(r, "spools"))
        FijarKpi("c_uniones", Numero(r, "uniones"))
        Dim totales = ValorEntero(r, "uniones")
        Dim fabricadas = ValorEntero(r, "fabricadas")
        ' Fabricated unions show as "12 / 40" in the current culture.
        FijarKpi("c_fabricadas", fabricadas.ToString("N0", System.Globalization.CultureInfo.CurrentCulture) & " / " & totales.ToString("N0", System.Globalization.CultureInfo.CurrentCulture))
        Dim pulgadas = ValorDoble(r, "pulgadas")
        ' With no inches, the card reads "sin pulgadas" instead of a ratio.
        FijarKpi("c_pulgadas", If(pulgadas > 0, FormatoPulgadas(ValorDoble(r, "pulgadas_sold")) & " / " & FormatoPulgadas(pulgadas), "sin pulgadas"))
        ' Each group card uses key "c_tu_" plus the lowercased group name and reads the column
        ' with that lowercased name.
        For Each grupo In CircuitoDetalleConsultas.Grupos
            FijarKpi("c_tu_" & grupo.ToLowerInvariant(), Numero(r, grupo.ToLowerInvariant()))
        Next
    End Sub
    Private Sub PintarConteosEnd(r As DataRow)
        FijarKpi("c_end_req", Numero(r, "requeridos"))
        FijarKpi("c_end_ok", Numero(r, "ejecutados"), ColorEndEjecutado)
        FijarKpi("c_end_remesa", Numero(r, "en_remesa"), ColorEndRemesa)
        Dim pendientes = ValorEntero(r, "sin_enviar")
        ' Pending tests get the pending colour only when there is at least one; otherwise the
        ' completed colour.
        FijarKpi("c_end_pdte", pendientes.ToString("N0", System.Globalization.CultureInfo.CurrentCulture), If(pendientes > 0, ColorEndPendiente, ColorEndEjecutado))
    End Sub
    Private Sub PintarConteosMaterial(r As DataRow)
        FijarKpi("c_mat_total", Numero(r, "referencias"))
        FijarKpi("c_mat_ok", Numero(r, "completos"), ColorEndEjecutado)
        Dim parciales = ValorEntero(r, "parciales")
        ' Partial references get the shipment colour only when there are some.
        FijarKpi("c_mat_parcial", parciales.ToString("N0", System.Globalization.CultureInfo.CurrentCulture), If(parciales > 0, ColorEndRemesa, ColorPieTexto))
        Dim pendientes = ValorEntero(r, "pendientes")
        FijarKpi("c_mat_pdte", pendientes.ToString("N0", System.Globalization.CultureInfo.CurrentCulture), If(pendientes > 0, ColorEndPendiente, ColorEndEjecutado))
    End Sub
    ''' <summary>
    ''' Shows "—" when the row is missing; otherwise the integer value with thousands separators.
    ''' </summary>
    Private Shared Function Numero(r As DataRow, col As String) As String
        If r Is Nothing Then Return "—"
        Return ValorEntero(r, col).ToString("N0", System.Globalization.CultureInfo.CurrentCulture)
    End Function
    ''' <summary>
    ''' Writes the same text into every alcance, test and material card in the neutral colour.
    ''' </summary>
    Private Sub LimpiarContadoresDetalle(texto As String)
        LimpiarContadoresAlcanceYEnd(texto)
        LimpiarContadoresMaterial(texto)
    End Sub
    Private Sub LimpiarContadoresAlcanceYEnd(texto As String)
        For Each clave In ClavesAlcanceYEnd()
            FijarKpi(clave, texto, ColorPieTexto)
        Next
    End Sub
    Private Sub LimpiarContadoresMaterial(texto As String)
        For Each clave In ClavesMaterial()
            FijarKpi(clave, texto, ColorPieTexto)
        Next
    End Sub
    ''' <summary>
    ''' Lists the keys painted by PintarConteos and PintarConteosEnd, group cards included, so
    ''' clearing reaches every one of them.
    ''' </summary>
    Private Shared Function ClavesAlcanceYEnd() As IEnumerable(Of String)
        Dim claves As New List(Of String) From {"c_isometricos", "c_spools", "c_uniones", "c_fabricadas", "c_pulgadas", "c_end_req", "c_end_ok", "c_end_remesa", "c_end_pdte"}
        claves.AddRange(CircuitoDetalleConsultas.Grupos.Select(Function(g) "c_tu_" & g.ToLowerInvariant()))
        Return claves
    End Function
    Private Shared Function ClavesMaterial() As IEnumerable(Of String)
        Return New String() {"c_mat_total", "c_mat_ok", "c_mat_parcial", "c_mat_pdte"}
    End Function
    ''' <summary>
    ''' Each family's pair holds done and total, shown e.g. "3/5". A missing pair or a zero total
    ''' shows "—"; done equal to total uses the completed colour.
    ''' </summary>
    Private Sub ActualizarResumenFechas(avance As Dictionary(Of String, Integer()))
        For Each familia In CircuitoFechasCatalogo.Familias
            Dim clave = "c_fec_" & familia.ToLowerInvariant()
            Dim par As Integer() = Nothing
            If avance Is Nothing OrElse Not avance.TryGetValue(familia, par) OrElse par(1) = 0 Then
                FijarKpi(clave, "—", ColorPieTexto)
            Else
                FijarKpi(clave, par(0).ToString(System.Globalization.CultureInfo.InvariantCulture) & "/" & par(1).ToString(System.Globalization.CultureInfo.InvariantCulture), If(par(0) = par(1), ColorEndEjecutado, ColorPieTexto))
            End If
        Next
    End Sub
    Private Sub MostrarPestanaCircuito()
        ' Switches tab only when both controls exist and the tab is not already shown.
        If tab_resumen IsNot Nothing AndAlso tp_resumen_circuito IsNot Nothing AndAlso tab_resumen.SelectedTab IsNot tp_resumen_circuito Then
            tab_resumen.SelectedTab = tp_resumen_circuito
        End If
    End Sub
    Private Sub RegenerarDetalleDelCircuito()
        ' The detail is rebuilt only when a grid mode is active.
        If _modoGrid <> Gestion_Circuitos.ModoGrid.Sin_seleccion Then
            llenar_gb_datos_circuitos()
        End If
    End Sub
    ''' <summary>
    ''' The mode, filter and material state are copied first because ResaltarTarjetaActiva and the
    ''' grid refill both read them.
    ''' </summary>
    Private Sub MostrarDetalle(destino As DestinoTarjeta)
        If destino Is Nothing Then Exit Sub
        _modoGrid = destino.Modo
        _filtroUniones = destino.Filtro
        _estadoMaterial = destino.EstadoMaterial
        ResaltarTarjetaActiva()
        ' Material counters are made sure for the active circuit before the grid is refilled in
        ' material mode.
        If _modoGrid = ModoGrid.Materiales Then AsegurarContadoresMaterial(CircuitoActivoId())
        llenar_gb_datos_circuitos()
    End Sub
End Class
