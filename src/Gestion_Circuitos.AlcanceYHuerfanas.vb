' Builds the circuit-scope part of the circuit management form: a three-level cascade of checkable
' lists (isometrics, spools, joints), a single-choice list of the open circuit's isometrics that
' narrows the detail grid, a list of joints with no circuit, and the first pieces of the "Faltas"
' tab layout. Marking isometrics or spools runs ActualizarCascada, which reloads the lower lists
' from SQL built by CircuitoAlcanceConsultas. The shared flag _cascadaEnCurso keeps those reloads
' from re-entering the cascade through change events. Add and remove actions take the finest
' marked level, resolve the target circuit, apply the change, and then TrasCambiarAlcance logs it
' and reloads every dependent list. _verDatosCircuito switches each catalogue query between the
' whole subject and the active circuit's isometrics.
Imports System.Globalization

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    '──────────────────────────────────────────────────────────────────────
    '  ALCANCE DEL CIRCUITO · selector cascada isométricos→spools→uniones
    '──────────────────────────────────────────────────────────────────────

    'Isométrico por el que está acotado el grid de datos del detalle
    '(0 = sin acotar: todos los isométricos del circuito).

    Private Function CrearRejillaSelectoresAlcance() As TableLayoutPanel

        ' The three pickers are built the same way. Only the isometric and spool pickers subscribe
        ' to MarcadosCambiados, because marking a joint feeds no level below it.
        _selIsoAlcance = New SelectorLista("Isométricos", "Escriba parte del isométrico…", "isométricos", True, 24, True, False)
        _selIsoAlcance.AnadirBoton("Vistos", 46, "Marca los isométricos que se ven ahora", Sub() MarcarTodosVisibles(_selIsoAlcance))
        _selIsoAlcance.AnadirBoton("Limpiar", 50, "Desmarca todos", Sub() LimpiarMarcas(_selIsoAlcance))
        AddHandler _selIsoAlcance.MarcadosCambiados, AddressOf AlMarcarIsometricos

        _selSpoolAlcance = New SelectorLista("Spools", "Escriba parte del spool…", "spools", True, 24, True, False)
        _selSpoolAlcance.AnadirBoton("Vistos", 46, "Marca los spools que se ven ahora", Sub() MarcarTodosVisibles(_selSpoolAlcance))
        _selSpoolAlcance.AnadirBoton("Limpiar", 50, "Desmarca todos", Sub() LimpiarMarcas(_selSpoolAlcance))
        AddHandler _selSpoolAlcance.MarcadosCambiados, AddressOf AlMarcarSpools

        _selUnionAlcance = New SelectorLista("Uniones", "Escriba parte de la unión…", "uniones", True, 24, True, False)
        _selUnionAlcance.AnadirBoton("Vistas", 46, "Marca las uniones que se ven ahora", Sub() MarcarTodosVisibles(_selUnionAlcance))
        _selUnionAlcance.AnadirBoton("Limpiar", 50, "Desmarca todas", Sub() LimpiarMarcas(_selUnionAlcance))

        'Reparto 1/3 - 1/3 - 1/3 del hueco superior.
        Dim rejilla As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 3, .RowCount = 1, .Margin = New Padding(0), .Padding = New Padding(0)}
        ' Three equal percent columns; 33.333332 is one third in single precision, so the three
        ' add up to about 100.
        For columna As Integer = 1 To 3
            rejilla.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.333332!))
        Next
        rejilla.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        rejilla.Controls.Add(_selIsoAlcance.Contenedor, 0, 0)
        rejilla.Controls.Add(_selSpoolAlcance.Contenedor, 1, 0)
        rejilla.Controls.Add(_selUnionAlcance.Contenedor, 2, 0)
        ' The catalogue is loaded here so the grid comes back filled. This has to run after the
        ' three selectors exist, because CargarCatalogoAlcance exits while _selIsoAlcance is
        ' Nothing.
        CargarCatalogoAlcance()
        Return rejilla
    End Function

    '──────────────────────────────────────────────────────────────────────
    '  CHECK "VER DATOS DEL CIRCUITO"
    '  Apagado, el selector de alcance lista los isométricos de la OT y la
    '  pestaña Isométricos ofrece todas las uniones sin circuito. Encendido,
    '  ambas listas se acotan a los isométricos del circuito abierto.
    '──────────────────────────────────────────────────────────────────────
    Private Sub AlCambiarVerDatosCircuito(sender As Object, e As EventArgs)
        ' If the check box does not exist, the view counts as off rather than failing.
        _verDatosCircuito = _ckVerDatosCircuito IsNot Nothing AndAlso _ckVerDatosCircuito.Checked
        'Encender la vista sin un circuito elegido no sirve: se avisa y se deshace.
        If _verDatosCircuito AndAlso CircuitoActivoId() <= 0 Then
            MsgBox("Elija antes el circuito que quiere ver.", MsgBoxStyle.Information)
            ' Both the box and the flag are reset, so the early exit leaves them agreeing and no
            ' list is reloaded.
            _ckVerDatosCircuito.Checked = False
            _verDatosCircuito = False
            Exit Sub
        End If
        CargarCatalogoAlcance()
        CargarHuerfanas(True)      'y las uniones sin circuito se acotan al circuito visto
    End Sub

    Private Sub CargarCatalogoAlcance()
        If _selIsoAlcance Is Nothing Then Exit Sub
        ' A fresh Funciones is built from the subject, auth id and client id for each load; the
        ' other loaders in this class do the same.
        Dim fun As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim idCircuito As Integer = CircuitoActivoId()
        ' The flag is raised while the list is cleared and refilled, so any MarcadosCambiados
        ' raised by that work does not start the cascade halfway. Finally lowers it even when the
        ' query throws; otherwise every later mark would be ignored.
        _cascadaEnCurso = True
        Try
            _selIsoAlcance.LimpiarMarcas()    'datos nuevos: las marcas referían a otra lista
            If _verDatosCircuito AndAlso idCircuito > 0 Then
                _selIsoAlcance.Cargar(fun.consulta_lista_string(CircuitoAlcanceConsultas.SqlIsometricosDelCircuito(idCircuito, _asunto)))
            Else
                _selIsoAlcance.Cargar(fun.consulta_lista_string(CircuitoAlcanceConsultas.SqlIsometricos(_asunto)))
            End If
        Finally
            _cascadaEnCurso = False
        End Try
        ' The cascade runs once, after the flag drops, against the fresh list. With no isometric
        ' marked, the spool and joint lists end up empty and disabled.
        ActualizarCascada()
    End Sub

    '──────────────────────────────────────────────────────────────────────
    '  BLOQUE SUPERIOR DE LA PESTAÑA "ISOMÉTRICOS": los isométricos del
    '  circuito. Elegir UNO acota el grid de datos del detalle a ese
    '  isométrico; para verlo todo, deseleccione.
    '──────────────────────────────────────────────────────────────────────
    Private Function CrearBloqueIsometricosCircuito() As TableLayoutPanel

        ' Unlike the scope pickers, this one is wired to SeleccionCambiada and read through
        ' Seleccion. It works with one chosen item, not with marks.
        _selIsoCircuito = New SelectorLista("Isométricos del circuito", "Escriba parte del isométrico…", "isométricos", False, 0, False, False)
        AddHandler _selIsoCircuito.SeleccionCambiada, AddressOf AlElegirIsometricoDelCircuito

        Dim bloque As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1, .RowCount = 1,
            .Margin = New Padding(0), .Padding = New Padding(0)
        }
        bloque.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        bloque.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        bloque.Controls.Add(_selIsoCircuito.Contenedor, 0, 0)
        Return bloque

    End Function

    '──────────────────────────────────────────────────────────────────────
    '  UNIONES SIN CIRCUITO
    '  Se listan las uniones que no tienen circuito para meter las marcadas
    '  de un tirón en el circuito que se está viendo.
    '──────────────────────────────────────────────────────────────────────
    Private Function CrearBloqueHuerfanas() As TableLayoutPanel

        _selHuerfanas = New SelectorLista("Uniones sin circuito", "Escriba isométrico, spool o unión…", "uniones", True, 24, False, False)
        ' "Añadir al circuito" is wired straight to AlAnadirHuerfanas. "Recargar" passes True so
        ' the _huerfanasCargadas cache is bypassed.
        _selHuerfanas.AnadirBoton("Añadir al circuito", 108, "Mete las uniones marcadas en el circuito que se está viendo", AddressOf AlAnadirHuerfanas)
        _selHuerfanas.AnadirBoton("Vistas", 46, "Marca las uniones que se ven ahora", Sub() MarcarTodosVisibles(_selHuerfanas))
        _selHuerfanas.AnadirBoton("Limpiar", 50, "Desmarca todas", Sub() LimpiarMarcas(_selHuerfanas))
        _selHuerfanas.AnadirBoton("Recargar", 58, "Vuelve a leer las uniones sin circuito", Sub() CargarHuerfanas(True))

        Dim bloque As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1, .RowCount = 1,
            .Margin = New Padding(0), .Padding = New Padding(0)
        }
        bloque.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        bloque.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        bloque.Controls.Add(_selHuerfanas.Contenedor, 0, 0)
        Return bloque

    End Function

    Private Sub AlMarcarIsometricos(sender As Object, e As EventArgs)
        ' Ignores marks changed by a reload already in progress, so one cascade cannot start
        ' another.
        If _cascadaEnCurso Then Exit Sub
        ActualizarCascada()
    End Sub

    Private Sub AlMarcarSpools(sender As Object, e As EventArgs)
        If _cascadaEnCurso Then Exit Sub
        ActualizarCascada()
    End Sub

    '──────────────────────────────────────────────────────────────────────
    '  CONSULTAS AUTOMÁTICAS DEL SELECTOR DE ALCANCE
    '  Cada nivel se carga con lo que va marcado arriba (un único elemento).
    '  Con "ver datos del circuito" encendido, cada consulta se acota al
    '  circuito abierto.
    '──────────────────────────────────────────────────────────────────────
    Private Sub ActualizarCascada()
        ' Does nothing until all three selectors exist, so an early call from a refresh is
        ' harmless.
        If _selIsoAlcance Is Nothing OrElse _selSpoolAlcance Is Nothing OrElse _selUnionAlcance Is Nothing Then Exit Sub
        Dim fun As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim idCircuito As Integer = CircuitoActivoId()
        ' Circuit-limited queries run only with the view on and an active circuit. With the view
        ' on but no circuit, the unrestricted queries are used.
        Dim verWM As Boolean = _verDatosCircuito AndAlso idCircuito > 0
        Dim marcosIso As List(Of SelectorLista.Item) = _selIsoAlcance.Marcados()
        ' Exactly one isometric must be marked. For example, with two isometrics marked, the spool
        ' list is emptied and disabled, and so is the joint list.
        Dim isoUnico As Boolean = marcosIso.Count = 1

        _cascadaEnCurso = True
        Try
            '-- Spools: solo con un único isométrico marcado.
            If isoUnico Then
                Dim sql As String = If(verWM,
                    CircuitoAlcanceConsultas.SqlSpoolsDeIsometricosDelCircuito(marcosIso.Select(Function(x) x.Id), idCircuito, _asunto),
                    CircuitoAlcanceConsultas.SqlSpoolsDeIsometricos(marcosIso.Select(Function(x) x.Id)))
                _selSpoolAlcance.Cargar(fun.consulta_lista_string(sql))
            Else
                _selSpoolAlcance.Cargar(New List(Of SelectorLista.Item)())
            End If
            ' The spool list is disabled whenever it was loaded empty for lack of a single
            ' isometric.
            _selSpoolAlcance.Contenedor.Enabled = isoUnico

            '-- Uniones: las del único spool marcado o, sin spools marcados, las del único isométrico marcado.
            Dim marcosSpool As List(Of SelectorLista.Item) = _selSpoolAlcance.Marcados()
            ' Spool marks are read after the spool reload, so they refer to the list just loaded;
            ' spoolUnico also needs a single isometric.
            Dim spoolUnico As Boolean = isoUnico AndAlso marcosSpool.Count = 1
            If spoolUnico Then
                Dim sql As String = If(verWM,
                    CircuitoAlcanceConsultas.SqlUnionesDeSpoolsDelCircuito(marcosSpool.Select(Function(x) x.Id), idCircuito, _asunto),
                    CircuitoAlcanceConsultas.SqlUnionesDeSpools(marcosSpool.Select(Function(x) x.Id)))
                _selUnionAlcance.Cargar(fun.consulta_lista_string(sql))
            ElseIf isoUnico AndAlso marcosSpool.Count = 0 Then
                ' With no spool marked, the joint list shows every joint of the single isometric.
                ' For example, one isometric and zero spools load its joints, while one isometric
                ' and two spools fall to the empty branch.
                Dim sql As String = If(verWM,
                    CircuitoAlcanceConsultas.SqlUnionesDeIsometricosDelCircuito(marcosIso.Select(Function(x) x.Id), idCircuito, _asunto),
                    CircuitoAlcanceConsultas.SqlUnionesDeIsometricos(marcosIso.Select(Function(x) x.Id)))
                _selUnionAlcance.Cargar(fun.consulta_lista_string(sql))
            Else
                _selUnionAlcance.Cargar(New List(Of SelectorLista.Item)())
            End If
            ' Enabled matches the two branches that actually load joints. When the marks are
            ' ambiguous, the list stays empty and disabled.
            _selUnionAlcance.Contenedor.Enabled = spoolUnico OrElse (isoUnico AndAlso marcosSpool.Count = 0)
        Finally
            _cascadaEnCurso = False
        End Try
    End Sub

    'Nivel más fino con algo marcado: uniones → spools → isométricos.
    Private Function DestinoAlcance() As (Nivel As CircuitoAlcanceConsultas.Nivel, Ids As List(Of Integer))
        ' The finest level wins. For example, with three joints and one spool marked, this returns
        ' Union with the three joint ids and ignores the spool.
        Dim marcosUni As List(Of SelectorLista.Item) = _selUnionAlcance.Marcados()
        If marcosUni.Count > 0 Then Return (CircuitoAlcanceConsultas.Nivel.Union, marcosUni.Select(Function(x) x.Id).ToList())
        Dim marcosSpool As List(Of SelectorLista.Item) = _selSpoolAlcance.Marcados()
        If marcosSpool.Count > 0 Then Return (CircuitoAlcanceConsultas.Nivel.Spool, marcosSpool.Select(Function(x) x.Id).ToList())
        Dim marcosIso As List(Of SelectorLista.Item) = _selIsoAlcance.Marcados()
        If marcosIso.Count > 0 Then Return (CircuitoAlcanceConsultas.Nivel.Isometrico, marcosIso.Select(Function(x) x.Id).ToList())
        ' With nothing marked, the result is Isometrico with an empty list; callers must check
        ' Ids.Count before using it.
        Return (CircuitoAlcanceConsultas.Nivel.Isometrico, New List(Of Integer))    'lista vacía
    End Function

    Private Sub AlAnadirAlcance(sender As Object, e As EventArgs)
        CambiarAlcance(True)
    End Sub

    Private Sub AlQuitarAlcance(sender As Object, e As EventArgs)
        CambiarAlcance(False)
    End Sub

    Private Sub CambiarAlcance(anadir As Boolean)
        ' Both add and remove use the same target; the direction only changes the circuit id sent,
        ' the wording and the log code.
        Dim destino = DestinoAlcance()
        If destino.Ids.Count = 0 Then
            MsgBox("Marque isométricos, spools o uniones antes de " + If(anadir, "añadirlos", "quitarlos") + ".", MsgBoxStyle.Information)
            Exit Sub
        End If
        ' -1 means the user has already been warned, so the method leaves without another message.
        Dim idCircuito As Integer = CircuitoDestinoAlcance(anadir)
        If idCircuito = -1 Then Exit Sub    'abortado: falta o conflicto de circuito
        If Not anadir Then
            ' Only removal asks for confirmation. The count uses N0, so it shows group separators
            ' and no decimals in the user's culture.
            If MsgBox("¿Quitar del circuito " + destino.Ids.Count.ToString("N0", CultureInfo.CurrentCulture) + " " + CircuitoAlcanceConsultas.TituloNivel(destino.Nivel) + "?",
                      MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
        End If

        ' Removal sends 0 as the circuit id and the active circuit as the one to take the marked
        ' items out of, so other circuits keep their joints.
        Dim aviso As String = CircuitoAlcanceConsultas.Aplicar(destino.Nivel, destino.Ids, If(anadir, idCircuito, 0), _asunto, _auth_id, idCircuito)
        ' If Aplicar returns an empty notice, TrasCambiarAlcance returns at once and nothing is
        ' logged or refreshed.
        TrasCambiarAlcance(aviso, destino.Nivel, destino.Ids.Count, anadir)
    End Sub

    '──────────────────────────────────────────────────────────────────────
    '  AÑADIR UNIONES SIN CIRCUITO AL CIRCUITO ABIERTO
    '──────────────────────────────────────────────────────────────────────
    Private Sub AlAnadirHuerfanas(sender As Object, e As EventArgs)
        ' Only the marked joints are sent; joints that are merely visible but unmarked are left
        ' out.
        Dim ids As List(Of Integer) = _selHuerfanas.Marcados().Select(Function(x) x.Id).ToList()
        If ids.Count = 0 Then
            MsgBox("Marque las uniones que quiera meter en el circuito.", MsgBoxStyle.Information)
            Exit Sub
        End If
        ' Joints without a circuit can only be added, so the check for several marked circuits
        ' applies.
        Dim idCircuito As Integer = CircuitoDestinoAlcance(True)
        If idCircuito = -1 Then Exit Sub
        ' The level is always Union, because this list holds only joints.
        Dim aviso As String = CircuitoAlcanceConsultas.Aplicar(CircuitoAlcanceConsultas.Nivel.Union, ids, idCircuito, _asunto, _auth_id)
        ' Marks are cleared before the refresh, since these joints now belong to a circuit.
        _selHuerfanas.LimpiarMarcas()    'ya no son huérfanas
        TrasCambiarAlcance(aviso, CircuitoAlcanceConsultas.Nivel.Union, ids.Count, True)
    End Sub

    '-1 = falta o conflicto de circuito.
    Private Function CircuitoDestinoAlcance(anadir As Boolean) As Integer
        ' Several marked circuits block only adding. Removal goes ahead against the active circuit
        ' even when others are marked.
        If anadir AndAlso CircuitosMarcados().Count > 1 Then
            MsgBox("Hay varios circuitos marcados y una unión solo puede estar en uno. Deje marcado solo el circuito de destino.", MsgBoxStyle.Exclamation)
            Return -1
        End If
        Dim idCircuito As Integer = CircuitoActivoId()
        ' Zero or negative means no active circuit; this is the same check
        ' AlCambiarVerDatosCircuito makes.
        If idCircuito <= 0 Then
            MsgBox("Elija antes el circuito sobre el que trabajar.", MsgBoxStyle.Information)
            Return -1
        End If
        Return idCircuito
    End Function

    Private Sub TrasCambiarAlcance(aviso As String, nivel As CircuitoAlcanceConsultas.Nivel, cuantos As Integer, anadir As Boolean)
        ' A blank notice stops here, so the footer, the log and the lists stay as they were.
        If aviso = "" Then Exit Sub
        lb_pie.Text = aviso

        '-- Se registra la acción y se refrescan los datos del circuito activo.
        Dim idCircuito As Integer = CircuitoActivoId()
        If idCircuito > 0 Then
            ' The action code depends on the direction, and the count text uses the invariant
            ' culture. For example, 12 joints are logged as "12 " followed by the level title.
            CircuitoAccionLog.Registrar(New Funciones(CStr(_asunto), _auth_id, _id_cliente), _auth_id, _asunto, {idCircuito}, If(anadir, "ISO_ASIGNADO", "ISO_QUITADO"), "ALCANCE", "gstpr_wm_uniones", cuantos.ToString(CultureInfo.InvariantCulture) + " " + CircuitoAlcanceConsultas.TituloNivel(nivel))
            RefrescarIsometricosDelCircuito(idCircuito)
            ' The counter cache is invalidated before the counters are reloaded, so the new counts
            ' are not served from stale data.
            InvalidarCacheConteosDetalle()
            CargarContadoresDetalle(idCircuito, 0, False)
        End If

        ' With the view on, the whole catalogue is reloaded, which clears the isometric marks.
        ' Otherwise only the cascade reruns, keeping the current isometric marks and reloading
        ' spools and joints below them.
        If _verDatosCircuito Then
            CargarCatalogoAlcance()
        Else
            ActualizarCascada()
        End If
        ' The list of joints without a circuit is reloaded only if it was loaded before or the
        ' view is on. A tab that was never opened is not queried.
        If _huerfanasCargadas OrElse _verDatosCircuito Then CargarHuerfanas(True)
        llenar_gb_datos_circuitos()
    End Sub

    '──────────────────────────────────────────────────────────────────────
    '  BLOQUE SUPERIOR DE LA PESTAÑA "ISOMÉTRICOS"
    '  Vuelve a listar los isométricos del circuito en su selector.
    '──────────────────────────────────────────────────────────────────────
    Public Sub RefrescarIsometricosDelCircuito(idCircuito As Integer)
        If _selIsoCircuito Is Nothing Then Exit Sub
        Dim fun As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        ' The detail filter goes back to 0, meaning all isometrics, because the selection is
        ' cleared next. This keeps _idIsoFiltroDetalle in line with the selector.
        _idIsoFiltroDetalle = 0
        _selIsoCircuito.LimpiarSeleccion()
        _selIsoCircuito.Cargar(fun.consulta_lista_string(CircuitoAlcanceConsultas.SqlIsometricosDelCircuito(idCircuito, _asunto)))
        ' The group title shows the loaded count, formatted with N0 in the current culture.
        gb_isometricos.Text = "Isométricos del circuito (" + _selIsoCircuito.Total.ToString("N0", CultureInfo.CurrentCulture) + ")"
        '-- Con la vista de datos del circuito encendida se recargan también
        '   el alcance y las uniones sin circuito.
        If _verDatosCircuito Then
            CargarCatalogoAlcance()
            ' Joints without a circuit are reloaded only if already loaded or if their tab is
            ' showing, so a hidden tab is not queried.
            If _huerfanasCargadas OrElse tab_circuito.SelectedTab Is tp_isometricos Then CargarHuerfanas(True)
        End If
    End Sub

    Private Sub AlElegirIsometricoDelCircuito(sender As Object, e As EventArgs)
        ' No selection maps to 0, which means the detail grid is not limited to one isometric.
        Dim idNuevo As Integer = If(_selIsoCircuito.Seleccion Is Nothing, 0, _selIsoCircuito.Seleccion.Id)
        ' Leaving early here skips the tab switch and the grid refill when the choice has not
        ' changed.
        If idNuevo = _idIsoFiltroDetalle Then Exit Sub    'la misma elección de siempre: nada que remontar
        _idIsoFiltroDetalle = idNuevo
        ' Only a real isometric switches tabs; deselecting back to 0 does not.
        If idNuevo > 0 Then MostrarPestanaCircuito()
        ' The detail grid is refilled only while its tab is visible.
        If tab_circuito.SelectedTab Is tp_isometricos Then llenar_gb_datos_circuitos()
    End Sub

    'Al cambiar de pestaña se carga lo pendiente del circuito activo; en la
    'pestaña "Isométricos" se cargan las uniones sin circuito si aún no lo están.
    Private Sub AlCambiarPestanaCircuito(sender As Object, e As EventArgs)
        Dim idSeleccionado As Integer = CircuitoActivoId()
        ' Pending loading for the newly shown tab runs only when a circuit is active.
        If idSeleccionado > 0 Then CargarPestanaSiPendienteAsync(tab_circuito.SelectedTab, idSeleccionado, _cargaCircuitoGen, "tab")
        ' False means the list loads on the first visit to the tab and is kept on later visits.
        If tab_circuito.SelectedTab Is tp_isometricos Then CargarHuerfanas(False)
    End Sub

    Private Sub CargarHuerfanas(forzar As Boolean)
        If _selHuerfanas Is Nothing Then Exit Sub
        ' A load that has already run is skipped unless the caller forces it.
        If _huerfanasCargadas AndAlso Not forzar Then Exit Sub
        Dim fun As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim idCircuito As Integer = CircuitoActivoId()
        ' The wait cursor is restored in Finally, so a failed query does not leave it showing.
        Dim cursorOriginal As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        Try
            Dim sql As String
            If _verDatosCircuito AndAlso idCircuito > 0 Then
                'Vista acotada: las uniones sin circuito de los isométricos del circuito.
                sql = CircuitoAlcanceConsultas.SqlUnionesHuerfanasDeIsosDelCircuito(idCircuito, _asunto)
                _selHuerfanas.Cargar(fun.consulta_lista_string(sql))
                gb_huerfanas.Text = "Uniones sin circuito · isos del circuito (" + _selHuerfanas.Total.ToString("N0", CultureInfo.CurrentCulture) + ")"
            Else
                'Sin la vista del circuito: todas las uniones sin circuito del asunto.
                sql = CircuitoAlcanceConsultas.SqlUnionesHuerfanas(_asunto)
                _selHuerfanas.Cargar(fun.consulta_lista_string(sql))
                gb_huerfanas.Text = "Uniones sin circuito (" + _selHuerfanas.Total.ToString("N0", CultureInfo.CurrentCulture) + ")"
            End If
            ' The flag is set only after a load that did not throw, so a failed load is tried
            ' again on the next visit.
            _huerfanasCargadas = True
        Finally
            Cursor.Current = cursorOriginal
        End Try
    End Sub

    '──────────────────────────────────────────────────────────────────────
    '  PESTAÑA "FALTAS" DEL CIRCUITO ABIERTO
    '  Se construye dentro del contenedor gb_faltas: el panel de alta
    '  encima del listado de faltas.
    '──────────────────────────────────────────────────────────────────────
    Public Sub ConstruirPestanaFaltas()
        ' Clearing first means calling this again replaces the layout instead of stacking a second
        ' copy.
        gb_faltas.Controls.Clear()
        gb_faltas.Text = ""
        gb_faltas.Controls.Add(CrearLayoutFaltas())
        ' The filters are loaded after the layout exists, so the controls they fill are already in
        ' place.
        CargarFiltrosFaltas()
    End Sub

    Private Function CrearLayoutFaltas() As TableLayoutPanel
        Dim tlp As New TableLayoutPanel() With {
            .Name = "tlp_faltas",
            .Dock = DockStyle.Fill,
            .ColumnCount = 1, .RowCount = 2,
            .Margin = New Padding(0), .Padding = New Padding(4)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        ' The entry panel gets a fixed 248 px at the top, and the list of faltas takes the rest of
        ' the height.
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 248.0!))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0!))
        tlp.Controls.Add(CrearPanelAltaFaltas(), 0, 0)
        tlp.Controls.Add(CrearPanelListadoFaltas(), 0, 1)
        Return tlp
    End Function

    'La rejilla, 7×2: Tipo, Disciplina, Ubicación, Empleados, Personas, Origen
    'y acciones arriba (las acciones ocupan las dos filas); la descripción
    'ocupa la fila inferior.
    Private Function CrearPanelAltaFaltas() As Control
        Dim pnl As New Panel() With {.Name = "pnl_alta_faltas", .Dock = DockStyle.Fill, .BackColor = PorcentajeEndGridEstilo.ColorUiFondoNotaCircuito, .Padding = New Padding(4)}

        Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 7, .RowCount = 2, .Margin = New Padding(0)}
        ' Three fixed columns (68, 128 and 128 px) take their width first. The four percent
        ' columns split what is left, and 23.26 + 23.26 + 26.74 + 26.74 = 100.
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 68.0!))    'Tipo
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 23.26!))    'Disciplina
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 23.26!))    'Ubicación
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26.74!))    'Empleados
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 26.74!))    'Personas
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 128.0!))   'Origen
        grid.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 128.0!))   'Acciones
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 68.0!))
        grid.RowStyles.Add(New RowStyle(SizeType.Percent, 32.0!))
        grid.Controls.Add(CrearGrupoTipoFalta(), 0, 0)
        grid.Controls.Add(CrearSelectorDisciplinaFalta(), 1, 0)
        grid.Controls.Add(CrearGrupoUbicacionFalta(), 2, 0)
        grid.Controls.Add(CrearSelectorEmpleadosFalta(), 3, 0)
        grid.Controls.Add(CrearGrupoPersonasFalta(), 4, 0)
        grid.Controls.Add(CrearGrupoOrigenFalta(), 5, 0)
        Dim botones As Control = CrearGrupoAccionesFalta()
        grid.Controls.Add(botones, 6, 0)
        ' The actions span both rows of column 6. The description spans columns 0 to 5 of the
        ' lower row.
        grid.SetRowSpan(botones, 2)
        Dim desc As Control = CrearGrupoDescripcionFalta()
        grid.Controls.Add(desc, 0, 1)
        grid.SetColumnSpan(desc, 6)
        pnl.Controls.Add(grid)

        Return pnl
    End Function

    Private Function CrearGrupoTipoFalta() As Control
        ' The group title is bold, while the inner panel sets a regular font so the radio labels
        ' are not bold.
        Dim gb As New GroupBox() With {.Name = "gb_tipo_falta", .Text = "Tipo", .Dock = DockStyle.Fill, .Margin = New Padding(0, 0, 3, 3), .Font = New Font("Tahoma", 8.25!, FontStyle.Bold), .BackColor = PorcentajeEndGridEstilo.ColorUiFondoAlcance, .Padding = New Padding(4, 2, 4, 4)}
        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Margin = New Padding(0), .Font = New Font("Tahoma", 8.25!)}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0!))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 25.0!))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 25.0!))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 25.0!))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 25.0!))
        ' The radios share one parent panel, so WinForms makes them mutually exclusive; A starts
        ' checked.
        tlp.Controls.Add(RadioFalta("bt_a", "A", True), 0, 0)
        tlp.Controls.Add(RadioFalta("bt_b", "B", False), 0, 1)
        tlp.Controls.Add(RadioFalta("bt_c", "C", False), 0, 2)
        Dim bt_d As RadioButton = RadioFalta("bt_d", "D", False)
        ' D is the only option given its own text colour, which sets it apart from A to C.
        bt_d.ForeColor = Color.FromArgb(150, 60, 0)
        tlp.Controls.Add(bt_d, 0, 3)
        gb.Controls.Add(tlp)
        Return gb
    End Function

End Class
