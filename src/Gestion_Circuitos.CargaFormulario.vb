' Drives the circuit management form. On load it builds the circuit selector, the tab pages and
' the summary panels, then fills the circuit list, the card grid, the log and the global summary.
' Choosing a circuit reads its reference, unified sheet and scope in parallel. A generation
' counter (_cargaCircuitoGen) lets a slow read be dropped once the user has moved on, and per-tab
' flags record which tabs already hold the current circuit. Write actions (stage dates, faults,
' fault dates, closure and quality OK) soft-delete or insert rows, record an action log entry, and
' then reload the affected grid, header and log. The date written comes from the top date picker
' dtp_fecha_circuitos, and the target circuit comes from _selCircuitos.
Imports System.Globalization
Imports MySqlConnector

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    ' Filtro de la rejilla de tarjetas por tipo de prueba (0 = todos los circuitos).
    Private _idPruebaFiltro As Integer
    ' Rejilla del resumen de faltas del circuito (dentro de gb_listado).
    Private _dgvFaltas As DataGridView

    ''' <summary>
    ''' Used for every integer written into SQL text, so ids never pick up locale group separators.
    ''' </summary>
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

#Region "Carga del formulario"

    ''' <summary>
    ''' Al abrir desde el rail: monta la lista de circuitos, las pestañas y los resúmenes, y
    ''' carga el resumen global del asunto.
    ''' </summary>
    Private Sub Gestion_Circuitos_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' A Funciones object is built per operation from the asunto, auth id and client; this form
        ' keeps no shared one.
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        asunto_txt = fn.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto.ToString(Inv), "asunto")
        dtp_fecha_circuitos.Value = Date.Today

        ' Builders run before any data load, because the refresh methods below exit early when
        ' their controls (for example _selCircuitos) do not exist yet.
        ConstruirSelectorCircuitos()
        ConstruirPestanaCircuito()
        ConstruirPestanaIsometricos()
        ConstruirPestanaFaltas()
        ConstruirPestanaDdcc()
        ConstruirPanelesResumen()
        InicializarPestanaDosierConfig()
        InstalarMenuTareaSelectorCircuitos()
        AnadirBotonSemaforo()
        SincronizarSplitters()
        AplicarEstiloVisual()

        ' Data loads run after the UI exists. The circuit summary is cleared and the dossier panel
        ' is loaded with 0 because no circuit is chosen at this point.
        RefrescarListaCircuitos()
        LimpiarResumenCircuito()
        CargarPanelDosierConfig(0)
        llenar_gb_datos_circuitos()
        CargarLogCircuito()
        CargarResumenGlobal()
    End Sub

    ''' <summary>Selector de circuitos del asunto: elegir uno lo carga, las casillas marcan sobre cuáles se actúa.</summary>
    Private Sub ConstruirSelectorCircuitos()
        ' Choosing an item fires SeleccionCambiada, which goes to AlElegirCircuito to load that
        ' circuit. Ticking or unticking boxes fires MarcadosCambiados, which only reloads the log.
        _selCircuitos = New SelectorLista("Circuitos", "Escriba parte del circuito…", "circuitos", True, 0, False, False)
        AddHandler _selCircuitos.SeleccionCambiada, AddressOf AlElegirCircuito
        AddHandler _selCircuitos.MarcadosCambiados, AddressOf actualizar_log_circuitos
        gb_circuitos.Controls.Add(_selCircuitos.Contenedor)
        _selCircuitos.Contenedor.Dock = DockStyle.Fill
        lb_hint_circuitos.Text = "Clic elige el circuito · las casillas marcan los circuitos sobre los que se guarda"
    End Sub

    Private Sub RefrescarListaCircuitos()
        ' Does nothing before ConstruirSelectorCircuitos has run.
        If _selCircuitos Is Nothing Then Exit Sub
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Each item is an id/cod pair: the circuit id and its internal reference converted to
        ' latin1. Soft-deleted circuits (f_eliminar set) are left out, and the list is ordered by
        ' that reference text.
        _selCircuitos.Cargar(fn.consulta_lista_string(
            "SELECT c.id_circuito AS id, CONVERT(" & CircuitoReferencia.SqlReferenciaInterna("c") & " USING latin1) AS cod " &
            "FROM gstpr_wm_circuitos c WHERE c.f_eliminar IS NULL AND c.id_asunto = " & _asunto.ToString(Inv) & " ORDER BY cod"))
        ' The count uses the current culture, so 1234 circuits may show as "1.234" or "1,234"
        ' depending on the machine's locale.
        gb_circuitos.Text = "Circuitos (" & _selCircuitos.Total.ToString("N0", CultureInfo.CurrentCulture) & ")"
    End Sub

    ''' <summary>
    ''' Returns 0 when there is no selector or nothing is chosen; callers treat any value &lt;= 0 as
    ''' "no circuit".
    ''' </summary>
    Private Function CircuitoActivoId() As Integer
        If _selCircuitos Is Nothing OrElse _selCircuitos.Seleccion Is Nothing Then Return 0
        Return _selCircuitos.Seleccion.Id
    End Function

    ''' <summary>Ids de los circuitos marcados; sin marcas, el circuito elegido (si lo hay).</summary>
    Private Function CircuitosMarcados() As List(Of String)
        If _selCircuitos Is Nothing Then Return New List(Of String)
        Dim ids As List(Of String) = _selCircuitos.IdsMarcados()
        ' Example: with nothing ticked and circuit 57 chosen, the result is {"57"}. With nothing
        ' ticked and nothing chosen, the list stays empty, and callers such as guardar_fechas
        ' cancel on an empty list.
        If ids.Count = 0 AndAlso CircuitoActivoId() > 0 Then ids.Add(CircuitoActivoId().ToString(Inv))
        Return ids
    End Function

    Private Shared Sub MarcarTodosVisibles(sel As SelectorLista)
        If sel IsNot Nothing Then sel.MarcarVisibles()
    End Sub

    Private Shared Sub LimpiarMarcas(sel As SelectorLista)
        If sel IsNot Nothing Then sel.LimpiarMarcas()
    End Sub

    Private Sub AlCerrarSemaforo()
        ' Drops the reference to the semaphore window once it closes, so the form no longer points
        ' at a closed window.
        _frmSemaforo = Nothing
    End Sub

    Private Shared Function ContextoTelCircuito(idCircuito As Integer, origen As String) As String
        ' Example: ContextoTelCircuito(42, Nothing) gives "circuito=42;origen=", because a null
        ' origin becomes an empty string.
        Return "circuito=" & idCircuito.ToString(Inv) & ";origen=" & If(origen, "")
    End Function

    Private Function Ejecutar_ReadQuery(authId As String, sql As String, idCliente As Integer) As DataTable
        ' Same asunto as the form, but the auth id and client come from the arguments rather than
        ' from the form's fields.
        Return New Funciones(_asunto, authId, idCliente).Consulta_datatable_sin_aviso(sql, 120)
    End Function

    Private Shared Function SqlEntero(valor As String) As String
        Dim n As Integer
        ' Trims the value and parses it as an invariant integer. " 15 " becomes "15"; "abc", "",
        ' Nothing or "1.5" become the literal NULL, so inside an IN list such a value matches no
        ' row.
        If Integer.TryParse(If(valor, "").Trim(), NumberStyles.Integer, Inv, n) Then Return n.ToString(Inv)
        Return "NULL"
    End Function

    Private Shared Function SqlTexto(valor As String) As String
        If valor Is Nothing Then Return "NULL"
        ' Nothing becomes the SQL literal NULL. Otherwise backslashes are doubled, then single
        ' quotes are doubled, and the result is wrapped in quotes: O'Brien\x becomes
        ' 'O''Brien\\x'.
        Return "'" & valor.Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    Private Shared Function crear_directorio(ruta As String) As String
        ' Creates any missing intermediate folders and returns the same path, so the call can sit
        ' inside an expression.
        If Not IO.Directory.Exists(ruta) Then IO.Directory.CreateDirectory(ruta)
        Return ruta
    End Function

    ''' <summary>Ejecuta una sentencia con parámetros; devuelve las filas afectadas.</summary>
    Private Shared Function EjecutarConParametros(sql As String, parametros As Dictionary(Of String, Object)) As Integer
        ' Each call uses its own connection, which is opened only if it is not already open.
        Dim cnl As New Conexion(Nothing)
        Try
            If Not cnl.IsOpen() Then cnl.AbrirConexion(True)
            Using cmd As New MySqlCommand(sql, cnl.conexion)
                For Each p In parametros
                    ' Null values are sent as DBNull, so SQL such as IFNULL(@r, resp_cierre) sees
                    ' a real NULL.
                    cmd.Parameters.AddWithValue(p.Key, If(p.Value, DBNull.Value))
                Next
                Return cmd.ExecuteNonQuery()
            End Using
        Finally
            ' The connection is closed in Finally even when ExecuteNonQuery throws; the exception
            ' still propagates to the caller.
            cnl.CerrarConexion()
        End Try
    End Function

#End Region

#Region "Carga del circuito elegido"

    ''' <summary>Referencia del circuito, ficha unificada y alcance, leídos en paralelo.</summary>
    Private Function LeerReferenciaFichaAlcance(idCircuito As Integer) As Tuple(Of String, DataTable, DataTable)
        ' The form fields are copied into locals so the worker-thread lambdas work with the values
        ' current at call time, and each task builds its own Funciones rather than sharing one.
        Dim a = _asunto, au = _auth_id, cl = _id_cliente
        Dim sqlFicha = SqlFichaUnificada(idCircuito), sqlAlcance = SqlAlcanceCircuito(idCircuito, a)
        Dim tRef = Task.Run(Function() CircuitoReferencia.LeerReferencia(New Funciones(a, au, cl), idCircuito))
        Dim tFicha = Task.Run(Function() New Funciones(a, au, cl).Consulta_datatable_sin_aviso(sqlFicha, 60))
        Dim tAlcance = Task.Run(Function() New Funciones(a, au, cl).Consulta_datatable_sin_aviso(sqlAlcance, 60))
        ' Blocks the calling thread until all three reads end. If any read fails, WaitAll throws
        ' an AggregateException and no tuple is returned.
        Task.WaitAll(tRef, tFicha, tAlcance)
        ' Item1 is the reference text, Item2 the unified sheet, and Item3 the scope table;
        ' PintarCabeceraCircuito relies on this order.
        Return Tuple.Create(tRef.Result, tFicha.Result, tAlcance.Result)
    End Function

    Private Sub PintarCabeceraCircuito(idCircuito As Integer, datos As Tuple(Of String, DataTable, DataTable))
        ' A blank or whitespace-only reference shows the "no circuit selected" text instead of a
        ' header.
        lb_circuito.Text = If(String.IsNullOrWhiteSpace(datos.Item1), "Sin circuito seleccionado", "Circuito " & datos.Item1)
        ' Stores the sheet in the cache that PrepararCargaDatosCircuito invalidates, so the next
        ' generation starts without it.
        GuardarCacheFichaUnificada(idCircuito, datos.Item2)
        CargarResumenCircuito(idCircuito, datos.Item1, datos.Item2, datos.Item3, True, 250)
    End Sub

    ''' <summary>Nueva generación de carga: las pestañas quedan pendientes y las cachés del anterior, fuera.</summary>
    Private Function PrepararCargaDatosCircuito() As Integer
        ' Bumping the counter makes any async load captured under the old value stale, so
        ' CargarDatosCircuitoEnParaleloAsync will discard its result.
        _cargaCircuitoGen += 1
        _tabCircuitoCargada = False
        _tabIsosCargada = False
        _tabFaltasCargada = False
        _tabDdccCargada = False
        _tabDosierCargada = False
        ' Caches are cleared together with the tab flags, so no tab can reuse data from the
        ' previous circuit.
        InvalidarCacheFichaUnificada()
        InvalidarCacheConteosDetalle()
        Return _cargaCircuitoGen
    End Function

    Private Async Function CargarDatosCircuitoEnParaleloAsync(idCircuito As Integer) As Task
        ' Reads the current generation without bumping it; only a later PrepararCargaDatosCircuito
        ' makes this load stale.
        Dim gen As Integer = _cargaCircuitoGen
        ' The three reads, including their WaitAll, run on a pool thread. The Await then resumes
        ' on the form's UI context, so the painting below happens on the UI thread.
        Dim datos = Await Task.Run(Function() LeerReferenciaFichaAlcance(idCircuito))
        ' Example: the user picks circuit 10, then picks circuit 11 before the reads finish. The
        ' generation has changed or the active id is now 11, so circuit 10's header is never
        ' painted over circuit 11.
        If gen <> _cargaCircuitoGen OrElse CircuitoActivoId() <> idCircuito Then Return
        PintarCabeceraCircuito(idCircuito, datos)
    End Function

    Private Function PestanaYaCargada(tp As TabPage) As Boolean
        ' Tab pages are compared by reference. An unknown page returns False and so counts as
        ' still needing a load.
        If tp Is tp_circuito Then Return _tabCircuitoCargada
        If tp Is tp_isometricos Then Return _tabIsosCargada
        If tp Is tp_faltas Then Return _tabFaltasCargada
        If tp Is tp_ddcc Then Return _tabDdccCargada
        If tp Is tp_dosier_config Then Return _tabDosierCargada
        Return False
    End Function

    ''' <summary>Carga completa del circuito en todas las pestañas (tras guardar la ficha).</summary>
    Private Sub cargar_datos_circuito(idCircuito As Integer)
        ' Runs before the id check, so even the "no circuit" path invalidates caches, marks tabs
        ' pending and discards any in-flight async load.
        PrepararCargaDatosCircuito()
        If idCircuito <= 0 Then
            LimpiarResumenCircuito()
            Exit Sub
        End If
        ' A synchronous read: the UI thread waits for all three queries to finish.
        PintarCabeceraCircuito(idCircuito, LeerReferenciaFichaAlcance(idCircuito))
        datos_circuitos_individuales_alias(idCircuito)
        datos_circuitos_individuales_fechas(idCircuito)
        datos_circuitos_individuales_pruebas(idCircuito)
        datos_circuitos_individuales_documentos(idCircuito)
        CargarNotasCircuito()
        CargarLogCircuito()
        RefrescarIsometricosDelCircuito(idCircuito)
        datos_circuitos_individuales_faltas(idCircuito)
        RefrescarPestanaDdcc(idCircuito)
        CargarPanelDosierConfig(idCircuito)
        ' The flags are set only after every loader has returned. If any loader throws, they stay
        ' False and the tabs remain pending.
        _tabCircuitoCargada = True : _tabIsosCargada = True : _tabFaltasCargada = True
        _tabDdccCargada = True : _tabDosierCargada = True
    End Sub

    Private Async Function CargarPestanaAliasCircuitoAsync(idCircuito As Integer) As Task
        ' Each of these async wrappers runs its synchronous loader first, on the caller's thread,
        ' and only then yields. The awaiting caller resumes on a later message-loop turn, but the
        ' loading work is not moved off the UI thread.
        datos_circuitos_individuales_alias(idCircuito)
        Await Task.Yield()
    End Function

    Private Async Function CargarPestanaFechasCircuitoAsync(idCircuito As Integer) As Task
        datos_circuitos_individuales_fechas(idCircuito)
        Await Task.Yield()
    End Function

    Private Async Function CargarPestanaPruebasCircuitoAsync(idCircuito As Integer) As Task
        datos_circuitos_individuales_pruebas(idCircuito)
        Await Task.Yield()
    End Function

    Private Async Function CargarPestanaDocumentosCircuitoAsync(idCircuito As Integer) As Task
        datos_circuitos_individuales_documentos(idCircuito)
        Await Task.Yield()
    End Function

    Private Async Function CargarPestanaNotasCircuitoAsync() As Task
        CargarNotasCircuito()
        Await Task.Yield()
    End Function

    Private Async Function CargarPestanaLogCircuitoAsync() As Task
        CargarLogCircuito()
        Await Task.Yield()
    End Function

    Private Async Function RefrescarIsometricosAsync(idCircuito As Integer) As Task
        RefrescarIsometricosDelCircuito(idCircuito)
        Await Task.Yield()
    End Function

    Private Async Function RefrescarFaltasImpresionAsync(idCircuito As Integer) As Task
        datos_circuitos_individuales_faltas(idCircuito)
        Await Task.Yield()
    End Function

    Private Async Function RefrescarLineasBaseAsync(idCircuito As Integer) As Task
        RefrescarPestanaDdcc(idCircuito)
        Await Task.Yield()
    End Function

    Private Async Function RefrescarConfigDosierAsync(idCircuito As Integer) As Task
        CargarPanelDosierConfig(idCircuito)
        Await Task.Yield()
    End Function

    Private Async Function RegenerarDetalleAsync() As Task
        RegenerarDetalleDelCircuito()
        Await Task.Yield()
    End Function

    ''' <summary>Botones de documentos (Tag = id_tipo_fichero): verdes si el circuito ya tiene ese documento subido.</summary>
    Public Sub datos_circuitos_individuales_documentos(id_circuito As Integer)
        ' Does nothing when the documentation group box has not been built.
        If gb_documentacion Is Nothing Then Exit Sub
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each bt In fn.ObtenerControles(Of Button)(gb_documentacion)
            Dim idTipo As Integer
            ' Only buttons whose Tag parses as an integer file type are considered; any other
            ' button keeps its colour.
            If bt.Tag Is Nothing OrElse Not Integer.TryParse(Convert.ToString(bt.Tag, Inv), idTipo) Then Continue For
            Dim subido As Boolean = False
            ' With no circuit, every tagged button falls through to the pending colour.
            If id_circuito > 0 Then
                ' There are two queries per button. The first finds which upload table holds this
                ' file type; the second checks that table for any row for this circuit that has
                ' not been deleted. An empty result is not numeric, so the document counts as not
                ' uploaded.
                Dim tabla As String = fn.Consulta_string("SELECT tabla_upload FROM gestorDocumental_gestion_upload WHERE id_tipo_fichero = " & idTipo.ToString(Inv), "tabla_upload")
                If Not String.IsNullOrWhiteSpace(tabla) Then
                    subido = IsNumeric(fn.Consulta_string("SELECT id_upload FROM " & tabla.Trim() & " WHERE f_eliminar IS NULL AND id_circuito = " & id_circuito.ToString(Inv) & " LIMIT 1", "id_upload"))
                End If
            End If
            bt.BackColor = If(subido, ColorEtapaHecha, ColorEtapaPendiente)
        Next
    End Sub

#End Region

#Region "Rejilla de datos del circuito"

    ''' <summary>Vuelve a montar el panel del modo activo en gb_datos_circuitos.</summary>
    Private Sub llenar_gb_datos_circuitos()
        If gb_datos_circuitos Is Nothing Then Exit Sub
        Dim panel As Control
        ' The new panel is built before the old one is removed. If building fails, an error label
        ' takes its place, so the group box is never left empty.
        Try
            panel = CrearTlpModoActivo()
        Catch ex As Exception
            panel = New Label With {.Dock = DockStyle.Fill, .ForeColor = ColorValorAlerta, .Text = "No se pudo cargar la rejilla: " & ex.Message}
        End Try
        ' Iterates over a copy (ToList) because removing items from the live Controls collection
        ' while enumerating it would alter it; each old control is disposed to free its handles.
        For Each viejo As Control In gb_datos_circuitos.Controls.Cast(Of Control)().ToList()
            gb_datos_circuitos.Controls.Remove(viejo)
            viejo.Dispose()
        Next
        gb_datos_circuitos.Controls.Add(panel)
        ' Runs after the new panel is added, so the highlight applies to the controls now shown.
        ResaltarTarjetaActiva()
    End Sub

    ''' <summary>Tarjetas de circuito: los circuitos del asunto con su prueba, avance y faltas abiertas.</summary>
    Private Function crear_tlp_datos_circuito() As TableLayoutPanel
        Dim tlp As New TableLayoutPanel With {.Name = "tlp_datos_circuito", .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 1, .Margin = New Padding(0)}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Returns one row per circuit. Test name and pressure are MAX values over the circuit's
        ' test rows. Open faults are counted by a subquery: not deleted and no closing date. With
        ' a filter set, the condition on d.id_prueba sits in WHERE, so circuits with no matching
        ' test row drop out of the result.
        Dim sql As String =
            "SELECT c.id_circuito, CONVERT(" & CircuitoReferencia.SqlReferenciaInterna("c") & " USING latin1) AS cod_circuito, " &
            "MAX(tp.nombre_prueba) AS prueba, MAX(d.presion_prueba) AS presion, " &
            "(SELECT COUNT(*) FROM DodoM_circuitos_faltas f WHERE f.id_circuito = c.id_circuito AND f.f_eliminar IS NULL AND f.f_cierre IS NULL) AS faltas_abiertas " &
            "FROM gstpr_wm_circuitos c " &
            "LEFT JOIN DodoM_circuitos_datos_pruebas d ON d.id_circuito = c.id_circuito AND d.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_circuitos_tipo_pruebas tp ON tp.id_prueba = d.id_prueba " &
            "WHERE c.f_eliminar IS NULL AND c.id_asunto = " & _asunto.ToString(Inv) &
            If(_idPruebaFiltro > 0, " AND d.id_prueba = " & _idPruebaFiltro.ToString(Inv), "") &
            " GROUP BY c.id_circuito ORDER BY cod_circuito"
        ' When the query returns Nothing, the grid binds to Nothing and the extra columns are
        ' never added.
        Dim dt As DataTable = fn.Consulta_datatable_sin_aviso(sql, 120)
        If dt IsNot Nothing Then
            ' Pulgadas por circuito del último resumen global.
            dt.Columns.Add("pulgadas", GetType(Double))
            dt.Columns.Add("pulgadas_sold", GetType(Double))
            dt.Columns.Add("avance", GetType(String))
            ' Circuits missing from _pulgadasCircuito keep DBNull in all three extra columns.
            ' Example: par = {200, 50} gives pulgadas 200, pulgadas_sold 50, and avance set to
            ' whatever FormatoPorcentaje returns for 50 of 200.
            For Each r As DataRow In dt.Rows
                Dim par As Double() = Nothing
                If _pulgadasCircuito.TryGetValue(ValorEntero(r, "id_circuito"), par) Then
                    r("pulgadas") = par(0) : r("pulgadas_sold") = par(1)
                    r("avance") = FormatoPorcentaje(par(1), par(0))
                End If
            Next
        End If
        ' A read-only grid with full-row, multi-row selection; rows come only from the DataTable.
        Dim dgv As New DataGridView With {.Name = "dtg_datos_circuito", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                          .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .MultiSelect = True,
                                          .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .DataSource = dt}
        AddHandler dgv.DataBindingComplete, Sub()
                                                AplicarTitulos(dgv, New Dictionary(Of String, String) From {
                                                    {"cod_circuito", "Circuito"}, {"prueba", "Prueba"}, {"presion", "Presión"},
                                                    {"faltas_abiertas", "Faltas abiertas"}, {"pulgadas", "Pulg. total"},
                                                    {"pulgadas_sold", "Pulg. sold."}, {"avance", "Avance"}})
                                                For Each c In {"pulgadas", "pulgadas_sold"}
                                                    ' N0 shows inches as whole numbers with group
                                                    ' separators, so 1234.6 displays as 1,235 (or 1.235,
                                                    ' depending on culture).
                                                    If dgv.Columns.Contains(c) Then dgv.Columns(c).DefaultCellStyle.Format = "N0"
                                                Next
                                                OcultarColumnasClave(dgv)
                                            End Sub
        ' Doble clic sobre una tarjeta elige ese circuito.
        AddHandler dgv.CellDoubleClick, Sub(s As Object, ev As DataGridViewCellEventArgs)
                                            ' RowIndex -1 is the header row and is ignored.
                                            If ev.RowIndex < 0 Then Exit Sub
                                            Dim idC = EnteroCelda(dgv.Rows(ev.RowIndex), "id_circuito")
                                            ' Routes the choice through the selector instead of
                                            ' loading the circuit directly; a missing or zero id
                                            ' does nothing.
                                            If idC > 0 AndAlso _selCircuitos IsNot Nothing Then _selCircuitos.SeleccionarPorId(idC)
                                        End Sub
        InstalarMenuTareaRejilla(dgv)
        PorcentajeEndGridEstilo.AplicarPielGrid(dgv)
        tlp.Controls.Add(dgv, 0, 0)
        Return tlp
    End Function

    ''' <summary>Filtrar por prueba: la rejilla de tarjetas deja solo los circuitos del tipo de prueba elegido en la ficha.</summary>
    Private Sub aplicar_filtro_datos_circuito(sender As Object, e As EventArgs)
        ' 0 means no filter, and applies whenever no test type is chosen.
        _idPruebaFiltro = If(_selPrueba Is Nothing OrElse _selPrueba.Seleccion Is Nothing, 0, _selPrueba.Seleccion.Id)
        _modoGrid = ModoGrid.Circuitos
        MostrarPestanaCircuito()
        llenar_gb_datos_circuitos()
        ' _selPrueba.Seleccion is read only when the filter is above 0, which can only be true if
        ' a selection existed.
        lb_pie.Text = If(_idPruebaFiltro > 0, "Circuitos con prueba " & _selPrueba.Seleccion.Cod, "Todos los circuitos")
    End Sub

    ''' <summary>Pulsar una tarjeta del resumen del circuito lleva la rejilla a lo que cuenta.</summary>
    Private Sub TarjetaPulsada(sender As Object, e As EventArgs)
        ' Walks up the parent chain from the clicked control until it reaches a registered card. A
        ' click on a label inside a card's panel fails to match at the label, then matches at the
        ' panel.
        Dim c As Control = TryCast(sender, Control)
        While c IsNot Nothing
            For Each par In _tarjetas
                If par.Value Is c Then
                    ' The card's destination is shown only when a circuit is active.
                    If CircuitoActivoId() <= 0 Then
                        MsgBox("Elija antes un circuito.", MsgBoxStyle.Information)
                        Exit Sub
                    End If
                    MostrarDetalle(_destinoTarjeta(par.Key))
                    Exit Sub
                End If
            Next
            c = c.Parent
        End While
    End Sub

    ' Casilla "Ocultar las uniones sin END": rehace la rejilla con el nuevo criterio.
    Private Sub Boton_circuito_gestion_boton(sender As Object, e As EventArgs)
        llenar_gb_datos_circuitos()
    End Sub

    ' "Ver todas": quita el filtro de uniones.
    Private Sub VerTodasUniones()
        ' Resets the union filter to "all" before rebuilding, because the rebuilt grid reads
        ' _filtroUniones.
        _filtroUniones = CircuitoDetalleConsultas.FiltroUniones.Todas()
        llenar_gb_datos_circuitos()
    End Sub

    ' "Actualizar" del resumen global.
    Private Sub ActualizarResumenGlobal()
        CargarResumenGlobal()
    End Sub

    Private Sub actualizar_log_circuitos(sender As Object, e As EventArgs)
        ' Signature matches EventHandler so it can be wired to the selector's MarcadosCambiados
        ' event.
        CargarLogCircuito()
    End Sub

    Private Sub llenar_grid_notas_circuito(sender As Object, e As EventArgs)
        CargarNotasCircuito()
    End Sub

#End Region

#Region "Fechas de etapa"

    ''' <summary>
    ''' Botón de etapa (AccessibleName = id de etapa): clic guarda la fecha de la barra superior en
    ''' los circuitos marcados; clic derecho la borra.
    ''' </summary>
    Private Sub guardar_fechas(sender As Object, e As MouseEventArgs)
        Dim bt = TryCast(sender, Button)
        Dim idEtapa As Integer
        ' The stage id comes from the button's AccessibleName; a button without a numeric one is
        ' ignored.
        If bt Is Nothing OrElse Not Integer.TryParse(bt.AccessibleName, NumberStyles.Integer, Inv, idEtapa) Then Exit Sub
        Dim circuitos = CircuitosMarcados()
        If circuitos.Count = 0 Then
            MsgBox("No hay circuitos seleccionados. Proceso cancelado")
            Exit Sub
        End If
        ' A right click deletes; any other button saves the picker date.
        Dim borrar As Boolean = (e.Button = MouseButtons.Right)
        ' Each marked id passes through SqlEntero, so a non-numeric id becomes NULL in the list.
        Dim lista As String = String.Join(",", circuitos.Select(Function(x) SqlEntero(x)))
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Try
            ' The current live date for this stage is soft-deleted first in both cases, so a save
            ' replaces rather than duplicates. Example: circuits 3 and 8 ticked and a left click
            ' on stage 2 mark the old stage 2 rows of both circuits deleted, then insert two new
            ' rows carrying the picker's date.
            EjecutarConParametros("UPDATE DodoM_circuitos_fechas_datos SET f_eliminar = NOW(), e_eliminar = @e " &
                                  "WHERE f_eliminar IS NULL AND id_circ_fechas = @etapa AND id_circuito IN (" & lista & ")",
                                  New Dictionary(Of String, Object) From {{"@e", _auth_id}, {"@etapa", idEtapa}})
            If Not borrar Then
                Dim filas As New List(Of Hashtable)
                For Each idC In circuitos
                    ' f_etapa keeps only the date part of the picker, while f_crear stores the
                    ' full current time.
                    filas.Add(New Hashtable From {{"id_circuito", idC}, {"id_circ_fechas", idEtapa},
                                                  {"f_etapa", dtp_fecha_circuitos.Value.Date}, {"e_crear", _auth_id}, {"f_crear", Now}})
                Next
                fn.insert_multiple_tabla(filas, "DodoM_circuitos_fechas_datos")
            End If
        Catch ex As Exception
            ' On any error the method stops here, so no log entry is written and nothing is
            ' refreshed.
            MsgBox("No se pudo guardar la fecha: " & ex.Message)
            Exit Sub
        End Try
        ' The string ids are converted with CInt. The detail text is the button text followed by "
        ' borrada" or by the date formatted as dd-MM-yyyy.
        CircuitoAccionLog.Registrar(fn, _auth_id, _asunto, circuitos.Select(Function(x) CInt(x)), If(borrar, "FECHA_ETAPA_BAJA", "FECHA_ETAPA"),
                                    "FECHAS", "DodoM_circuitos_fechas_datos",
                                    bt.Text & If(borrar, " borrada", " " & dtp_fecha_circuitos.Value.ToString("dd-MM-yyyy", Inv)))
        ' Only the active circuit's dates are reloaded, even when several circuits were marked.
        datos_circuitos_individuales_fechas(CircuitoActivoId())
        CargarLogCircuito()
    End Sub

#End Region

#Region "Faltas"

    ''' <summary>Resumen de faltas del circuito en gb_listado y ubicación de la falta con sus isométricos.</summary>
    Public Sub datos_circuitos_individuales_faltas(id_circuito As Integer)
        ' The fault location is loaded before the group box check, so it runs even without the
        ' faults group.
        CargarUbicacionFalta(id_circuito)
        If gb_faltas Is Nothing Then Exit Sub
        Dim encontrados = gb_faltas.Controls.Find("gb_listado", True)
        If encontrados.Length = 0 Then Exit Sub
        ' The grid is created once and reused; it is rebuilt only if it was never made or has been
        ' disposed.
        If _dgvFaltas Is Nothing OrElse _dgvFaltas.IsDisposed Then
            _dgvFaltas = New DataGridView With {.Name = "dtg_faltas_circuito", .Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                                .AllowUserToDeleteRows = False, .RowHeadersVisible = False, .MultiSelect = True,
                                                .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                                                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill}
            ' The grid goes into the first control named gb_listado found anywhere under
            ' gb_faltas.
            encontrados(0).Controls.Add(_dgvFaltas)
        End If
        ' With no circuit, the grid is unbound and left empty.
        If id_circuito <= 0 Then
            _dgvFaltas.DataSource = Nothing
            Exit Sub
        End If
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Ordered open faults first (f_cierre IS NOT NULL is 0 for open ones), then by type, then
        ' by fault date. An open type B fault therefore sorts above a closed type A one.
        _dgvFaltas.DataSource = fn.Consulta_datatable_sin_aviso(
            "SELECT f.id_circ_faltas, DATE_FORMAT(f.f_falta, '%d-%m-%Y') AS fecha, f.tipo_falta AS tipo, f.origen, " &
            CircuitoReferencia.SqlExprAbiertaPorFalta("f", "cc", "e1") & " AS abierta_por, " &
            "CONVERT(i.cod_isometrico USING latin1) AS isometrico, f.hoja, f.descripcion, " &
            "CONCAT(e2.apellidos, ', ', e2.nombre) AS resp_cierre, DATE_FORMAT(f.f_cierre, '%d-%m-%Y') AS corregida, " &
            "f.ok_calidad " &
            "FROM DodoM_circuitos_faltas f " &
            "INNER JOIN gstpr_wm_circuitos c ON c.id_circuito = f.id_circuito " &
            CircuitoReferencia.SqlLeftJoinContratoClienteAsunto("c", "cc") & " " &
            "LEFT JOIN empleados e1 ON e1.cod_empleado = f.abierta_por " &
            "LEFT JOIN empleados e2 ON e2.cod_empleado = f.resp_cierre " &
            "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = f.id_isometrico " &
            "WHERE f.f_eliminar IS NULL AND f.id_circuito = " & id_circuito.ToString(Inv) &
            " ORDER BY f.f_cierre IS NOT NULL, f.tipo_falta, f.f_falta", 60)
        ' The id column stays in the grid but hidden, because IdsFaltasSeleccionadas reads it.
        If _dgvFaltas.Columns.Contains("id_circ_faltas") Then _dgvFaltas.Columns("id_circ_faltas").Visible = False
    End Sub

    Private Function IdsFaltasSeleccionadas() As List(Of Integer)
        Dim ids As New List(Of Integer)
        If _dgvFaltas Is Nothing Then Return ids
        ' Only selected rows whose id cell yields a positive number are returned.
        For Each r As DataGridViewRow In _dgvFaltas.SelectedRows
            Dim id = EnteroCelda(r, "id_circ_faltas")
            If id > 0 Then ids.Add(id)
        Next
        Return ids
    End Function

    ''' <summary>"(id) nombre" de las cajas de responsables → id del empleado (Nothing si no hay).</summary>
    Private Shared Function EmpleadoDeCaja(tb As TextBox) As Object
        If tb Is Nothing Then Return Nothing
        ' Parses the box text in the "(id) name" form. Empty or unparsable text, or an id <= 0,
        ' gives Nothing; otherwise the result is the boxed integer id.
        Dim it = SelectorLista.Item.Desde(tb.Text)
        If it Is Nothing OrElse it.Id <= 0 Then Return Nothing
        Return it.Id
    End Function

    ''' <summary>SOLVIREL / CLIENTE registran la falta con ese origen; el botón X elimina las faltas seleccionadas.</summary>
    Private Sub guardar_faltas(sender As Object, e As EventArgs)
        Dim bt = TryCast(sender, Button)
        If bt Is Nothing Then Exit Sub
        Dim idCircuito As Integer = CircuitoActivoId()
        If idCircuito <= 0 Then
            MsgBox("Seleccione un circuito. Proceso cancelado.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)

        ' bt_menos is the delete branch; every other button registers a new fault.
        If bt.Name = "bt_menos" Then
            Dim ids = IdsFaltasSeleccionadas()
            If ids.Count = 0 Then MsgBox("Seleccione las faltas a eliminar.", MsgBoxStyle.Information) : Exit Sub
            If MsgBox("¿Eliminar " & ids.Count.ToString(Inv) & " faltas?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Exit Sub
            ' Soft-deletes only faults that are still live; the ids come straight from the grid as
            ' invariant integers.
            EjecutarConParametros("UPDATE DodoM_circuitos_faltas SET f_eliminar = NOW(), e_eliminar = @e WHERE f_eliminar IS NULL AND id_circ_faltas IN (" &
                                  String.Join(",", ids.Select(Function(x) x.ToString(Inv))) & ")",
                                  New Dictionary(Of String, Object) From {{"@e", _auth_id}})
            CircuitoAccionLog.Registrar(fn, _auth_id, _asunto, {idCircuito}, "FALTA_BAJA", "FALTAS", "DodoM_circuitos_faltas", ids.Count.ToString(Inv) & " faltas eliminadas")
        Else
            Dim descripcion As String = If(_tbDescripcionFalta Is Nothing, "", _tbDescripcionFalta.Text.Trim())
            If descripcion = "" Then MsgBox("Escriba la descripción de la falta.", MsgBoxStyle.Information) : Exit Sub
            ' The type defaults to "A". A checked radio among bt_a..bt_d replaces it with its own
            ' Text, so with bt_c checked the type becomes that button's text.
            Dim tipo As String = "A"
            For Each rb In fn.ObtenerControles(Of RadioButton)(gb_faltas)
                If rb.Checked AndAlso {"bt_a", "bt_b", "bt_c", "bt_d"}.Contains(rb.Name) Then tipo = rb.Text
            Next
            ' bt_cliente gives the origin "CLIENTE"; every other button in this branch gives the
            ' other origin.
            Dim origen As String = If(bt.Name = "bt_cliente", "CLIENTE", "SOLVIREL")
            Dim registro As New Hashtable From {
                {"id_circuito", idCircuito}, {"tipo_falta", tipo}, {"origen", origen},
                {"descripcion", descripcion}, {"f_falta", dtp_fecha_circuitos.Value.Date},
                {"e_crear", _auth_id}, {"f_crear", Now}}
            ' Optional columns are added only when they have a value, so the insert leaves them
            ' out otherwise.
            If DisciplinaFaltaId() > 0 Then registro("id_disciplica_faltas") = DisciplinaFaltaId()
            If IsometricoFaltaId() > 0 Then registro("id_isometrico") = IsometricoFaltaId()
            If HojaFaltaTexto() <> "" Then registro("hoja") = HojaFaltaTexto()
            Dim descEn As String = DescripcionEnFaltaTexto()
            If descEn <> "" Then registro("descripcion_en") = descEn
            Dim abierta = EmpleadoDeCaja(_tbAbiertaPorFalta)
            If abierta IsNot Nothing Then registro("abierta_por") = abierta
            Dim cierre = EmpleadoDeCaja(_tbRespCierreFalta)
            If cierre IsNot Nothing Then registro("resp_cierre") = cierre
            ' An insert count <= 0 counts as failure: nothing is logged and the typed fields are
            ' kept so the user can retry.
            If fn.insert_multiple_tabla(New List(Of Hashtable) From {registro}, "DodoM_circuitos_faltas") <= 0 Then
                MsgBox("No se pudo registrar la falta.", MsgBoxStyle.Exclamation)
                Exit Sub
            End If
            CircuitoAccionLog.Registrar(fn, _auth_id, _asunto, {idCircuito}, "FALTA", "FALTAS", "DodoM_circuitos_faltas", origen & " " & tipo & " · " & descripcion)
            ' _tbDescripcionFalta cannot be Nothing here, because a non-empty description requires
            ' the box to exist.
            _tbDescripcionFalta.Clear()
            If _tbDescripcionEnFalta IsNot Nothing Then _tbDescripcionEnFalta.Clear()
        End If
        ' Both branches end by reloading the fault grid, repainting the header through a fresh
        ' synchronous read, and reloading the log.
        datos_circuitos_individuales_faltas(idCircuito)
        PintarCabeceraCircuito(idCircuito, LeerReferenciaFichaAlcance(idCircuito))
        CargarLogCircuito()
    End Sub

    ''' <summary>Pone la fecha de la barra superior a las faltas seleccionadas.</summary>
    Private Sub cambiar_fechas_falta(sender As Object, e As MouseEventArgs)
        Dim ids = IdsFaltasSeleccionadas()
        If ids.Count = 0 Then MsgBox("Seleccione las faltas.", MsgBoxStyle.Information) : Exit Sub
        ' Only the fault date of selected, undeleted faults changes. No log entry is written and
        ' the header is not repainted.
        EjecutarConParametros("UPDATE DodoM_circuitos_faltas SET f_falta = @f WHERE f_eliminar IS NULL AND id_circ_faltas IN (" &
                              String.Join(",", ids.Select(Function(x) x.ToString(Inv))) & ")",
                              New Dictionary(Of String, Object) From {{"@f", dtp_fecha_circuitos.Value.Date}})
        datos_circuitos_individuales_faltas(CircuitoActivoId())
    End Sub

    ''' <summary>Corregida: fecha de cierre y responsable de cierre; OK Calidad: fecha del visto bueno.</summary>
    Private Sub guardar_fechas_corregido_okcalidad(sender As Object, e As EventArgs)
        Dim bt = TryCast(sender, Button)
        If bt Is Nothing Then Exit Sub
        Dim ids = IdsFaltasSeleccionadas()
        If ids.Count = 0 Then MsgBox("Seleccione las faltas.", MsgBoxStyle.Information) : Exit Sub
        Dim lista As String = String.Join(",", ids.Select(Function(x) x.ToString(Inv)))
        Dim fecha As Date = dtp_fecha_circuitos.Value.Date
        Dim accion As String
        ' bt_ok_calidad stores the picker date as the quality OK; any other button closes the
        ' faults.
        If bt.Name = "bt_ok_calidad" Then
            EjecutarConParametros("UPDATE DodoM_circuitos_faltas SET ok_calidad = @f WHERE f_eliminar IS NULL AND id_circ_faltas IN (" & lista & ")",
                                  New Dictionary(Of String, Object) From {{"@f", fecha}})
            accion = "OK calidad"
        Else
            ' An empty closing-responsible box gives Nothing, then NULL, so IFNULL keeps the
            ' existing responsible. A filled box such as "(12) name" writes 12.
            EjecutarConParametros("UPDATE DodoM_circuitos_faltas SET f_cierre = @f, resp_cierre = IFNULL(@r, resp_cierre) WHERE f_eliminar IS NULL AND id_circ_faltas IN (" & lista & ")",
                                  New Dictionary(Of String, Object) From {{"@f", fecha}, {"@r", EmpleadoDeCaja(_tbRespCierreFalta)}})
            accion = "corregidas"
        End If
        ' The log entry goes under the active circuit, because the fault grid shows that circuit's
        ' faults.
        Dim idCircuito As Integer = CircuitoActivoId()
        CircuitoAccionLog.Registrar(New Funciones(_asunto, _auth_id, _id_cliente), _auth_id, _asunto, {idCircuito}, "FALTA", "FALTAS", "DodoM_circuitos_faltas",
                                    ids.Count.ToString(Inv) & " faltas " & accion & " " & fecha.ToString("dd-MM-yyyy", Inv))
        datos_circuitos_individuales_faltas(idCircuito)
        PintarCabeceraCircuito(idCircuito, LeerReferenciaFichaAlcance(idCircuito))
        CargarLogCircuito()
    End Sub

    ''' <summary>"Nueva": deja el alta de faltas en blanco para empezar otra.</summary>
    Private Sub OnNuevaFalta(sender As Object, e As EventArgs)
        ' 0 marks that no existing fault is being edited.
        _idFaltaEditando = 0
        For Each tb In {_tbDescripcionFalta, _tbDescripcionEnFalta, _tbHojaFalta}
            If tb IsNot Nothing Then tb.Clear()
        Next
        For Each tb In {_tbAbiertaPorFalta, _tbRespCierreFalta}
            ' The responsible boxes are cleared and tinted light red (255, 235, 235).
            If tb IsNot Nothing Then tb.Clear() : tb.BackColor = Color.FromArgb(255, 235, 235)
        Next
        ' Both the index and the text are reset, since the combo can hold typed text with no
        ' selected item.
        If _cboIsoFalta IsNot Nothing Then _cboIsoFalta.SelectedIndex = -1 : _cboIsoFalta.Text = ""
    End Sub

    ''' <summary>
    ''' Pregunta qué faltas entran en el documento: True solo las del cliente, False todas;
    ''' Nothing si se cancela.
    ''' </summary>
    Private Function SeleccionarAlcanceFaltasImpresion() As Boolean?
        ' Stays Nothing unless Aceptar is pressed; closing with the window's X also returns
        ' Nothing.
        Dim resultado As Boolean? = Nothing
        Using dlg As New Form With {.Text = "Faltas a incluir", .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent,
                                    .MinimizeBox = False, .MaximizeBox = False, .ClientSize = New Size(300, 120), .Font = New Font("Tahoma", 8.25F)}
            ' The preselected option comes from SoloClienteImpresionFaltas; the two radios are
            ' mutually exclusive.
            Dim rbCliente As New RadioButton With {.Text = "Solo faltas del cliente", .Location = New Point(16, 14), .AutoSize = True, .Checked = SoloClienteImpresionFaltas()}
            Dim rbTodas As New RadioButton With {.Text = "Todas las faltas", .Location = New Point(16, 40), .AutoSize = True, .Checked = Not rbCliente.Checked}
            Dim btOk As New Button With {.Text = "Aceptar", .Location = New Point(120, 80), .Width = 80}
            Dim btCancelar As New Button With {.Text = "Cancelar", .Location = New Point(206, 80), .Width = 80}
            AddHandler btOk.Click, Sub()
                                       resultado = rbCliente.Checked
                                       dlg.DialogResult = DialogResult.OK
                                       dlg.Close()
                                   End Sub
            AddHandler btCancelar.Click, Sub()
                                             resultado = Nothing
                                             dlg.DialogResult = DialogResult.Cancel
                                             dlg.Close()
                                         End Sub
            dlg.Controls.AddRange(New Control() {rbCliente, rbTodas, btOk, btCancelar})
            ' Enter triggers Aceptar and Esc triggers Cancelar.
            dlg.AcceptButton = btOk : dlg.CancelButton = btCancelar
            ' Modal and owned by this form; resultado is read after the dialog closes.
            dlg.ShowDialog(Me)
        End Using
        Return resultado
    End Function

#End Region

#Region "Discos ciegos (DDCC)"

    ''' <summary>Pestaña de discos ciegos: discos del circuito, acciones y uniones a las que se vinculan.</summary>
    Private Sub ConstruirPestanaDdcc()
        _selDdccCircuito = New SelectorLista("Discos ciegos del circuito", "Buscar disco…", "discos", False, 0, False, False)
        gb_ddcc_lista.Controls.Add(_selDdccCircuito.Contenedor)
        _selUnionesDdcc = New SelectorLista("Uniones del circuito", "Buscar unión…", "uniones", False, 0, False, False)
        ' Choosing a union proposes a disc code in the code box.
        AddHandler _selUnionesDdcc.SeleccionCambiada, Sub() ProponerCodigoDdccDesdeUnionSeleccionada()
        gb_ddcc_uniones.Controls.Add(_selUnionesDdcc.Contenedor)

        Dim fila As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True, .Margin = New Padding(0)}
        _tbCodDdcc = New TextBox With {.Name = "tb_cod_ddcc", .Width = 90, .Margin = New Padding(0, 5, 4, 0)}
        _ayudaCircuito.SetToolTip(_tbCodDdcc, "Código del disco; se propone al elegir la unión")
        fila.Controls.Add(_tbCodDdcc)
        fila.Controls.Add(BotonTexto("Añadir", 64, "Crea el disco en el circuito y lo vincula a la unión elegida", AddressOf AlAnadirDdcc))
        fila.Controls.Add(BotonTexto("Quitar", 64, "Elimina el disco elegido", AddressOf AlQuitarDdcc))
        ' Disabled, because linking happens when a disc is added.
        _btVincularDdcc = BotonTexto("Vincular", 64, "El vínculo se hace al añadir el disco", AddressOf AlVincularDdcc)
        _btVincularDdcc.Enabled = False
        fila.Controls.Add(_btVincularDdcc)
        _ckIncluirSoldadasDdcc = New CheckBox With {.Text = "Incluir uniones soldadas", .AutoSize = True, .Margin = New Padding(4, 8, 0, 0)}
        ' Toggling the box reloads the lists for the active circuit with the new criterion.
        AddHandler _ckIncluirSoldadasDdcc.CheckedChanged, Sub() RefrescarPestanaDdcc(CircuitoActivoId())
        fila.Controls.Add(_ckIncluirSoldadasDdcc)
        gb_ddcc_acciones.Controls.Add(fila)
    End Sub

    Private Sub RefrescarPestanaDdcc(idCircuito As Integer)
        If _selDdccCircuito Is Nothing OrElse _selUnionesDdcc Is Nothing Then Exit Sub
        ' Records which circuit the tab was loaded for.
        _idCircuitoDdccCargado = idCircuito
        ' Selections and the code box are cleared before loading, so nothing carries over from the
        ' previous circuit.
        _selDdccCircuito.LimpiarSeleccion()
        _selUnionesDdcc.LimpiarSeleccion()
        If _tbCodDdcc IsNot Nothing Then _tbCodDdcc.Text = ""
        ' With no circuit, both lists are emptied and the title shows no count.
        If idCircuito <= 0 Then
            _selDdccCircuito.Cargar(New List(Of SelectorLista.Item))
            _selUnionesDdcc.Cargar(New List(Of SelectorLista.Item))
            gb_ddcc_lista.Text = "Discos ciegos"
            Exit Sub
        End If
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As String = idCircuito.ToString(Inv)
        ' One item per disc, labelled with its code followed by the isometric and union of its
        ' links (MAX over the undeleted link rows). A disc linked to union U5 of isometric I-1
        ' shows its code, then " · I-1 U5".
        _selDdccCircuito.Cargar(fn.consulta_lista_string(
            "SELECT d.id_circ_ddcc AS id, CONVERT(CONCAT_WS(' · ', d.cod_circ_ddcc, CONCAT_WS(' ', MAX(i.cod_isometrico), MAX(u.cod_union))) USING latin1) AS cod " &
            "FROM DodoM_circuitos_ddcc d " &
            "LEFT JOIN DodoM_circuitos_ddcc_datos dd ON dd.id_circ_ddcc = d.id_circ_ddcc AND dd.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_uniones u ON u.id_union = dd.id_union " &
            "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
            "WHERE d.f_eliminar IS NULL AND d.id_circuito = " & c & " GROUP BY d.id_circ_ddcc ORDER BY d.cod_circ_ddcc"))
        ' The box unchecked, or not yet built, keeps only unions with a zero soldered count; a
        ' NULL count counts as zero.
        Dim incluirSoldadas As Boolean = _ckIncluirSoldadasDdcc IsNot Nothing AndAlso _ckIncluirSoldadasDdcc.Checked
        _selUnionesDdcc.Cargar(fn.consulta_lista_string(
            "SELECT u.id_union AS id, CONVERT(CONCAT_WS(' · ', i.cod_isometrico, u.cod_union) USING latin1) AS cod " &
            CircuitoDetalleConsultas.SqlFromUniones(_asunto) &
            "WHERE u.f_eliminar IS NULL AND " & CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(c, _asunto, "trm") &
            If(incluirSoldadas, "", " AND IFNULL(tu.cuenta_soldadas, 0) = 0") & " ORDER BY cod"))
        gb_ddcc_lista.Text = "Discos ciegos (" & _selDdccCircuito.Total.ToString("N0", CultureInfo.CurrentCulture) & ")"
    End Sub

    ''' <summary>Propone el código del disco para la unión elegida: prefijo TB/PB y el siguiente ordinal libre.</summary>
    Private Sub ProponerCodigoDdccDesdeUnionSeleccionada()
        ' Needs the code box, a chosen union and an active circuit; otherwise nothing is proposed.
        If _tbCodDdcc Is Nothing OrElse _selUnionesDdcc Is Nothing OrElse _selUnionesDdcc.Seleccion Is Nothing Then Exit Sub
        Dim idCircuito As Integer = CircuitoActivoId()
        If idCircuito <= 0 Then Exit Sub
        Dim fn As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim prefijo As String = PrefijoDdccParaUnion(fn, _selUnionesDdcc.Seleccion.Id)
        ' An empty prefix leaves the code box unchanged.
        If prefijo = "" Then Exit Sub
        ' The proposal is the prefix followed by the next free ordinal: with prefix TB and
        ' SiguienteOrdinalDdcc returning 4, the code is TB4.
        _tbCodDdcc.Text = prefijo & SiguienteOrdinalDdcc(fn, idCircuito, prefijo).ToString(Inv)
    End Sub

#End Region

#Region "Protocolo de prueba"

    ''' <summary>"Generar Documento" del botón del protocolo: el protocolo de prueba del circuito elegido.</summary>
    Private Sub opciones_documentos_protocolo(sender As Object, e As EventArgs)
        Dim idCircuito As Integer = CircuitoActivoId()
        ' Stops with a message when no circuit is chosen.
        If idCircuito <= 0 Then MsgBox("Seleccione un circuito.") : Exit Sub
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nombre As String = CircuitoReferencia.LeerReferencia(fn, idCircuito)
        ' The wait cursor is restored in Finally, even if generation throws.
        Cursor = Cursors.WaitCursor
        Dim ruta As String
        Try
            ruta = generar_Excel_protocolo_pruebas_circuitos(idCircuito, "", nombre)
        Finally
            Cursor = Cursors.Default
        End Try
        ' Error results from the generator begin with "Error". Such text is shown, and nothing is
        ' logged.
        If ruta.Contains("Error") Then MsgBox(ruta) : Exit Sub
        ' The log keeps only the file name, not the full path.
        CircuitoAccionLog.Registrar(fn, _auth_id, _asunto, {idCircuito}, "DOCUMENTO", "DOCUMENTOS", "", "Protocolo de prueba " & IO.Path.GetFileName(ruta))
        MsgBox("Protocolo generado: " & ruta)
    End Sub

    ''' <summary>
    ''' Protocolo de prueba (plantilla Norravex) del circuito: ficha, líneas (todas las del circuito
    ''' o las indicadas por id) y discos ciegos. Devuelve la ruta, o un texto con "Error".
    ''' </summary>
    Friend Function generar_Excel_protocolo_pruebas_circuitos(id_circuito As Integer, lineas As String, nombre As String) As String
        ' Every failure is turned into returned "Error: …" text rather than an exception, matching
        ' the caller's check.
        Try
            Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
            Dim c As String = id_circuito.ToString(Inv)
            ' The same union join feeds the circuit query and the lines query; the later joins use
            ' its alias u.
            Dim joinUniones As String = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("c", _asunto, "trm")
            ' The system is the text before the first '-' of the nomenclature (or of the code,
            ' when the nomenclature is blank), and the subsystem is the second segment. "AB-12-3"
            ' gives AB and 12; text with no '-' gives the whole text for both. The area is the
            ' distinct unit abbreviations, comma-joined.
            Dim dtCircuito As DataTable = fn.Consulta_datatable(
                "SELECT " & CircuitoReferencia.SqlReferenciaInterna("c") & " AS cod_circuito, MAX(cc.descripcion) AS cod_contrato, " &
                "SUBSTRING_INDEX(IFNULL(NULLIF(TRIM(c.nomenclatura),''), c.cod_circuito), '-', 1) AS sistema, " &
                "SUBSTRING_INDEX(SUBSTRING_INDEX(IFNULL(NULLIF(TRIM(c.nomenclatura),''), c.cod_circuito), '-', 2), '-', -1) AS subsistema, " &
                "GROUP_CONCAT(DISTINCT r.abreviatura) AS area, MAX(d.id_prueba) AS id_prueba, " &
                "MAX(d.id_tipo_fluido_prueba_circuito) AS id_tipo_fluido_prueba_circuito, MAX(d.presion_prueba) AS presion_prueba " &
                "FROM gstpr_wm_circuitos c " & joinUniones &
                "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad " &
                "LEFT JOIN DodoM_norravex_unidad r ON r.id_unidad = cu.id_unidad AND r.f_eliminar IS NULL " &
                "LEFT JOIN DodoM_circuitos_datos_pruebas d ON d.id_circuito = c.id_circuito AND d.f_eliminar IS NULL " &
                "LEFT JOIN DodoM_contrato_cliente cc ON cc.id_asunto = c.id_asunto " &
                "WHERE c.id_circuito = " & c & " GROUP BY c.id_circuito")
            ' lineas is a comma-separated list of ids, each passed through SqlEntero, so "5, 9,x"
            ' becomes IN (5,9,NULL). A blank list applies no filter and takes all lines.
            Dim filtroLineas As String = If(String.IsNullOrWhiteSpace(lineas), "",
                " AND l.id_linea IN (" & String.Join(",", lineas.Split(","c).Select(Function(x) SqlEntero(x))) & ")")
            ' One row per line: the highest specification code as material, the count of distinct
            ' isometrics as sheets, and design pressure and temperature from this asunto's line
            ' list.
            Dim dtLineas As DataTable = fn.Consulta_datatable(
                "SELECT CONVERT(l.linea USING latin1) AS linea, MAX(CONVERT(el.cod_especificacion USING latin1)) AS material, " &
                "COUNT(DISTINCT gi.id_isometrico) AS hojas, MAX(ll.press_dis) AS presion_diseño, MAX(ll.temp_dis) AS temp_diseño " &
                "FROM gstpr_wm_circuitos c " & joinUniones &
                "INNER JOIN gstpr_wm_datos_caracteristicas_isometrico_generales gi ON gi.id_isometrico = u.id_isometrico AND gi.f_eliminar IS NULL " &
                "INNER JOIN gstpr_iso_linea l ON l.id_linea = gi.linea " &
                "LEFT JOIN gstpr_wm_uniones_especificacion el ON el.id_especificacion = l.id_especificacion " &
                "LEFT JOIN DodoM_linelist_proceso ll ON ll.id_linea = l.id_linea AND ll.id_asunto = " & _asunto.ToString(Inv) & " " &
                "WHERE c.id_circuito = " & c & filtroLineas & " GROUP BY l.id_linea ORDER BY linea")
            ' The circuit's live disc codes, in code order.
            Dim dtDdcc As DataTable = fn.Consulta_datatable(
                "SELECT cod_circ_ddcc FROM DodoM_circuitos_ddcc WHERE f_eliminar IS NULL AND id_circuito = " & c & " ORDER BY cod_circ_ddcc")
            ' Checked only after all three queries have run; a missing circuit row yields the
            ' error text.
            If dtCircuito Is Nothing OrElse dtCircuito.Rows.Count = 0 Then Return "Error: circuito no encontrado."
            ' A null name is passed on as an empty string.
            Return New Formatos_Excel(CStr(_asunto), _auth_id, _id_cliente).excel_protocolo_entrega_norravex(dtCircuito, dtLineas, dtDdcc, If(nombre, ""))
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

#End Region

    ' Campos de las clases de cierre: el formulario que las lanza y su acceso a datos.
    Partial Friend NotInheritable Class GeneracionDosier
        ''' <summary>
        ''' The form that launched the work and the data access object it uses.
        ''' </summary>
        Public formulario As Gestion_Circuitos
        Public func As Funciones
        Public InnerJoinUnionesSpool As String
        ''' <summary>
        ''' Starts as an empty string rather than Nothing.
        ''' </summary>
        Public resumen As String = ""
    End Class

    Partial Friend NotInheritable Class ResumenCircuitosTarea
        ''' <summary>
        ''' Same pairing of launching form and data access as above; tipoResumen is an integer
        ''' selector for the kind of summary.
        ''' </summary>
        Public formulario As Gestion_Circuitos
        Public funciones As Funciones
        Public tipoResumen As Integer
    End Class

End Class
