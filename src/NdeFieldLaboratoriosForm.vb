Imports System.Globalization

''' <summary>
''' «Informes pendientes de los laboratorios»: una tabla pivote, laboratorio a laboratorio y
''' técnica a técnica, de las UNIONES EN REMESA DE LABORATORIO que aún no tienen informe. A la
''' derecha se van desglosando pinchando en una técnica: las remesas que tiene pendientes y,
''' pinchando una remesa, cada unión de esa remesa con su informe pendiente. Como un libro:
''' lab > técnica > remesa > unión. Sin permiso de escritura: solo consulta.
''' </summary>
Public Class NdeFieldLaboratoriosForm

    Private ReadOnly _idAsunto As Integer
    Private _enlazando As Boolean
    Private _claveCargada As String = ""
    Private _remesaCargada As Integer

    Private gridLab As DataGridView            ' el que manda: cuyo laboratorio se va a consultar
    Private _ambitoActivo As String = "Taller" ' «Taller»/«Campo»: qué pivote acompaña a la remesa

    Private _cargando As Boolean

    ' negritas ya creadas, una por fuente base: se reutilizan en cada formateo de celda
    Private ReadOnly _negritas As New Dictionary(Of Font, Font)

    Public Sub New(ByVal idAsunto As Integer)
        _idAsunto = idAsunto

        ConstruirUi()
        AddHandler Me.Disposed, Sub()
                                    For Each f As Font In _negritas.Values
                                        f.Dispose()
                                    Next
                                    _negritas.Clear()
                                End Sub
    End Sub

    Private Function FuenteNegrita(ByVal base As Font) As Font
        Dim negrita As Font = Nothing
        If Not _negritas.TryGetValue(base, negrita) Then
            negrita = New Font(base, FontStyle.Bold)
            _negritas(base) = negrita
        End If
        Return negrita
    End Function

    ' ----------------------------------------------------------------------------------------
    ' Construcción de la ventana: las tablas de los laboratorios a la izquierda y, a la derecha,
    ' las remesas del laboratorio elegido y las uniones de la remesa pinchada.
    ' ----------------------------------------------------------------------------------------

    Private Sub ConstruirUi()
        Text = "Informes pendientes de los laboratorios"
        StartPosition = FormStartPosition.CenterScreen
        Size = New Size(1400, 720)
        MinimumSize = New Size(1000, 520)
        ' A PANTALLA COMPLETA.
        WindowState = FormWindowState.Maximized

        split = New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Horizontal}
        ' ---- PIVOTES (taller arriba, campo abajo) ----------------------------------------------
        gridLabTaller = CrearPivote("Taller")
        gridLabCampo = CrearPivote("Campo")
        ' Placeholder until the first load picks the scope with more pending joints.
        gridLab = gridLabTaller                 ' arranca en la primera que carga

        lbTaller = Cabecera("Taller · pendiente por laboratorio y técnica")
        lbCampo = Cabecera("Campo · pendiente por laboratorio y técnica")

        ' Las dos pivotes apiladas, con su encabezado independiente cada una.
        Dim splitPivotes As New SplitContainer With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Horizontal
        }
        _splitPivotes = splitPivotes

        Dim flTaller As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        flTaller.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        flTaller.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        flTaller.Controls.Add(lbTaller, 0, 0)
        flTaller.Controls.Add(gridLabTaller, 0, 1)
        splitPivotes.Panel1.Controls.Add(flTaller)

        Dim flCampo As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        flCampo.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        flCampo.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        flCampo.Controls.Add(lbCampo, 0, 0)
        flCampo.Controls.Add(gridLabCampo, 0, 1)
        splitPivotes.Panel2.Controls.Add(flCampo)

        split.Panel1.Controls.Add(splitPivotes)

        ' ---- DESGLOSES: remesas y uniones ----------------------------------------------------
        Dim splitDerecha As New SplitContainer With {.Dock = DockStyle.Fill, .Orientation = Orientation.Vertical}
        splitDer = splitDerecha

        gridRemesas = CrearGrid()
        ' CellClick catches a click on the row that is already selected, which raises no
        ' SelectionChanged. The remesa cache stops the duplicate load when both events fire.
        AddHandler gridRemesas.SelectionChanged, Sub() CargarUniones()
        AddHandler gridRemesas.CellClick, Sub(s, e) If e.RowIndex >= 0 Then CargarUniones()
        ' «entre las remesas de una misma técnica, separarlas pintando la técnica y marcando
        ' que es otro grupo: mismo color para todas las remesas de la misma»
        AddHandler gridRemesas.CellFormatting, AddressOf PintarTecnicaRemesa
        AddHandler gridRemesas.RowPostPaint, AddressOf SepararTecnicasRemesa

        lbRemesas = Cabecera("Remesas con informes pendientes")
        Dim flRem As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        flRem.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        flRem.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        flRem.Controls.Add(lbRemesas, 0, 0)
        flRem.Controls.Add(gridRemesas, 0, 1)
        splitDerecha.Panel1.Controls.Add(flRem)

        gridUniones = CrearGrid()
        ' «en rojo los pendientes»: que se vea de un vistazo qué uniones faltan por informar
        AddHandler gridUniones.CellFormatting, AddressOf PintarPendientes
        lbUniones = Cabecera("Uniones de la remesa (pincha una remesa arriba)")
        Dim flUni As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
        flUni.RowStyles.Add(New RowStyle(SizeType.Absolute, 24))
        flUni.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        flUni.Controls.Add(lbUniones, 0, 0)
        flUni.Controls.Add(gridUniones, 0, 1)
        splitDerecha.Panel2.Controls.Add(flUni)

        split.Panel2.Controls.Add(splitDerecha)

        Dim barra As New FlowLayoutPanel With {.Dock = DockStyle.Top, .Height = 32, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0, 2, 6, 0)}
        Dim btCerrar As New Button With {.Text = "Cerrar", .Width = 90, .Height = 26}
        AddHandler btCerrar.Click, Sub() Close()
        btExcelEnd = New Button With {.Text = "Excel de la técnica…", .Width = 170, .Height = 26}
        AddHandler btExcelEnd.Click, Sub() ExportarExcel(True)
        btExcelLab = New Button With {.Text = "Excel del laboratorio…", .Width = 180, .Height = 26}
        AddHandler btExcelLab.Click, Sub() ExportarExcel(False)
        Dim btRefrescar As New Button With {.Text = "Refrescar", .Width = 100, .Height = 26}
        AddHandler btRefrescar.Click, Sub() CargarLaboratorios()
        ' «Hasta»: corte temporal del informe, como en todos los informes de la obra: las cantidades
        ' de las pivotes salen a esa fecha.
        chkHasta = New CheckBox With {.Text = "Hasta", .AutoSize = True, .Checked = False,
            .Margin = New Padding(12, 8, 4, 0)}
        dtpHasta = New DateTimePicker With {.Format = DateTimePickerFormat.Short, .Width = 110,
            .Enabled = False, .Value = Date.Today, .Margin = New Padding(0, 6, 0, 0)}
        ' recarga diferida: al recorrer el calendario el DateTimePicker manda un evento por paso
        ' intermedio; espaciando y agrupando se carga de un golpe.
        _temporizadorFecha = New Timer With {.Interval = 400}
        AddHandler _temporizadorFecha.Tick, Sub()
                                                _temporizadorFecha.Stop()
                                                CargarLaboratorios()
                                            End Sub
        AddHandler chkHasta.CheckedChanged, Sub()
                                                dtpHasta.Enabled = chkHasta.Checked
                                                PedirRecarga()
                                            End Sub
        AddHandler dtpHasta.ValueChanged, Sub()
                                              If chkHasta.Checked Then PedirRecarga()
                                          End Sub
        barra.Controls.AddRange(New Control() {btCerrar, btExcelEnd, btExcelLab, btRefrescar,
                                               chkHasta, dtpHasta})

        lbEstado = New Label With {.Dock = DockStyle.Top, .Height = 24, .ForeColor = Color.DimGray,
            .TextAlign = ContentAlignment.MiddleLeft, .Text = "  Cargando…"}
        Controls.Add(split)
        Controls.Add(lbEstado)
        Controls.Add(barra)

        ' al mostrarse: menú de copiar en los grids, reparto de los paneles y primera carga
        AddHandler Me.Shown,
            Sub(s, e)
                ' Runs once every grid exists; a failure only loses the copy menu, and the window
                ' still opens.
                Try : DataGridViewMenuCopiar.AdjuntarEnContenedor(Me) : Catch : End Try
                ' Runs in Shown because only then does the maximized window have its real size.
                RepartirPaneles()
                CargarLaboratorios()
            End Sub
    End Sub

    ''' <summary>Reparte la partición en función del tamaño actual de la ventana y de las propias
    ''' tablas</summary>
    Private Sub RepartirPaneles()
        Try
            ' Minimum sizes and distances can throw on a window too small for them; the Catch then
            ' leaves the default split.
            split.Panel1MinSize = 200
            split.Panel2MinSize = 180
            ' a la pivote justo: la línea partida más abajo para que se vean todas
            AjustarAlturaPivotes()

            ' remesas y uniones, repartido sin pasarse
            splitDer.Panel1MinSize = 300
            splitDer.Panel2MinSize = 300
            ' 45% of the width, never below 300. Example: 1200 px gives 540.
            splitDer.SplitterDistance = Math.Max(300, CInt(splitDer.Width * 0.45))
        Catch
        End Try
    End Sub

    ''' <summary>El alto que le hace falta a una pivote para verse entera: los encabezados,
    ''' las filas y algo de holgura.</summary>
    Private Shared Function AltoNecesario(ByVal grid As DataGridView) As Integer
        ' Without a grid it assumes 120 px.
        If grid Is Nothing Then Return 120
        Dim filas As Integer = If(grid.Rows.Count > 0, grid.Rows(0).Height, grid.RowTemplate.Height)
        If filas <= 0 Then filas = 22
        ' Headers, the rows, and 24 + 22 px of slack; an empty grid still counts one row. Example:
        ' headers 30, 4 rows of 22 gives 30 + 88 + 24 + 22 = 164.
        Return grid.ColumnHeadersHeight + Math.Max(grid.Rows.Count, 1) * filas + 24 + 22
    End Function

    ''' <summary>Alto de las pivotes por el contenido, con tope; solo presentación, trabaja
    ''' sobre las particiones.</summary>
    Private Sub AjustarAlturaPivotes()
        If split Is Nothing OrElse _splitPivotes Is Nothing OrElse split.Height <= 0 Then Return
        Try
            ' The pivots never take more than 55% of the window height. Example: 800 px allows at
            ' most 440.
            Dim topeHack As Integer = CInt(split.Height * 0.55)
            Dim altoTaller As Integer = AltoNecesario(gridLabTaller)
            Dim altoCampo As Integer = AltoNecesario(gridLabCampo)
            ' Example: workshop 164 + field 120 = 284, under the 440 cap and over the 200 minimum,
            ' so the split sits at 284. A sum of 600 would be capped at 440.
            Dim sdSoloHastaAlturaDeseada As Integer = Math.Min(topeHack, Math.Max(split.Panel1MinSize, altoTaller + altoCampo))
            ' Clamped again so Panel2 keeps its 180 px plus the splitter; an out-of-range
            ' SplitterDistance throws.
            split.SplitterDistance = Math.Max(split.Panel1MinSize, Math.Min(sdSoloHastaAlturaDeseada, split.Height - split.Panel2MinSize - split.SplitterWidth))
            ' las dos en proporción a lo que necesita cada una
            _splitPivotes.Panel1MinSize = 90
            _splitPivotes.Panel2MinSize = 90
            Dim h As Integer = _splitPivotes.Height
            ' Split only when both 90 px minimums fit; otherwise the current split stays.
            If h > _splitPivotes.Panel1MinSize + _splitPivotes.Panel2MinSize Then
                ' Height shared in proportion to need. Example: h = 280, workshop 164, field 120
                ' gives 280 × 164 / 284 ≈ 161. Max(1, …) avoids dividing by zero.
                Dim sdPaEncajarAmbasPivotes As Integer = CInt(h * (altoTaller / Math.Max(1, altoTaller + altoCampo)))
                _splitPivotes.SplitterDistance = Math.Max(_splitPivotes.Panel1MinSize, Math.Min(sdPaEncajarAmbasPivotes, h - _splitPivotes.Panel2MinSize - _splitPivotes.SplitterWidth))
            End If
        Catch
        End Try
    End Sub

    Private Function Cabecera(ByVal texto As String) As Label
        Return New Label With {.Dock = DockStyle.Fill, .Text = "  " + texto,
            .Font = New Font(Font, FontStyle.Bold), .TextAlign = ContentAlignment.MiddleLeft}
    End Function

    ''' <summary>Una tabla pivote por ámbito. «Al hacer clic en una técnica se abren, al lado,
    ''' las remesas que tiene pendientes, filtradas por laboratorio + técnica». Los dos grids
    ''' comparten el criterio y el corte; solo varían el laboratorio, la técnica y el ámbito
    ''' (taller/campo) que mandan sobre las remesas y las uniones.</summary>
    Private Function CrearPivote(ByVal ambito As String) As DataGridView
        Dim grid As DataGridView = CrearGrid(True)
        Dim siEnlazando As New Action(
            Sub()
                If Not _enlazando Then
                    ' The other grid is cleared only when the driving grid changes; staying in the
                    ' same grid just reloads.
                    If Not Object.ReferenceEquals(gridLab, grid) Then
                        gridLab = grid
                        _ambitoActivo = ambito
                        ' la selección del laboratorio anterior ya no toca: el foco pasa con
                        ' él, sin dos filas marcadas a la vez
                        Dim otro As DataGridView = If(Object.ReferenceEquals(grid, gridLabTaller), gridLabCampo, gridLabTaller)
                        If otro IsNot Nothing Then
                            ' Clearing the other grid raises its own SelectionChanged; without
                            ' _enlazando that handler would take gridLab back to the grid just
                            ' left.
                            _enlazando = True
                            Try
                                otro.ClearSelection()                                'Deseleccionar al resto de DataGrids
                                otro.CurrentCell = Nothing                           'Deseleccionado se hace deseleccionando la celda activa
                            Finally
                                _enlazando = False
                            End Try
                        End If
                        ' Forces a fresh remesa query for the newly driving grid.
                        _claveCargada = ""
                    End If
                    ' Called on every selection. The key check in CargarRemesas skips repeated
                    ' combinations.
                    CargarRemesas()
                End If
            End Sub)
        AddHandler grid.SelectionChanged, Sub() siEnlazando.Invoke()
        ' Clicks on the header row (index -1) are ignored.
        AddHandler grid.CellClick, Sub(s, e) If e.RowIndex >= 0 Then siEnlazando.Invoke()
        ' ceros en blanco y fila de totales en negrita
        AddHandler grid.CellFormatting, AddressOf FormatearPivote
        Return grid
    End Function

    Private Function CrearGrid(Optional ByVal modoPivoteEnd As Boolean = False) As DataGridView
        Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False, .AllowUserToResizeRows = False,
            .RowHeadersVisible = False, .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells}
        ' pivotes con el estilo de los informes de deuda; el resto, solo la piel
        If modoPivoteEnd Then
            PorcentajeEndGridEstilo.PrepararGrid(grid, "pe_deuda_laboratorio")
            ' Set after PrepararGrid so that this value is the one that stays, keeping one current
            ' cell to drive the breakdowns.
            grid.MultiSelect = False ' ver PorcentajeEndGridEstilo.PrepararGrid
        Else
            PorcentajeEndGridEstilo.AplicarPielGrid(grid) ' grids simples: solo la piel
        End If
        Return grid
    End Function

    ' ----------------------------------------------------------------------------------------
    ' Pivote
    ' ----------------------------------------------------------------------------------------

    Private Function HastaSeleccionado() As Date?
        If chkHasta Is Nothing OrElse Not chkHasta.Checked Then Return Nothing
        ' .Date drops the time part the picker may carry.
        Return dtpHasta.Value.Date
    End Function

    Private Sub EnlazarPivote(ByVal grid As DataGridView, ByVal pivote As NdeFieldLaboratoriosConsultas.DeudaPivote)
        grid.DataSource = pivote.Datos
        ' la selección de la anterior ya no existe: sin fila marcada, así no se salta
        ' directamente a las remesas de la primera fila
        grid.ClearSelection()
        grid.CurrentCell = Nothing
        PorcentajeEndGridEstilo.ConfigurarGridDeudaLaboratorios(grid, pivote.Ensayos.Select(Function(e) e.Cod))
        MarcarColumnasEnsayo(grid, pivote.Ensayos)
    End Sub

    ''' <summary>Uniones pendientes del pivote en total (columna Uniones de la última fila, la de
    ''' los totales)</summary>
    Private Shared Function UnionesPivote(ByVal pivote As NdeFieldLaboratoriosConsultas.DeudaPivote) As Integer
        Dim dt As DataTable = pivote.Datos
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains("Uniones") Then Return 0
        ' Assumes the query puts the totals row last. With rows for 4 labs plus totals, this reads
        ' row index 4.
        Dim total As Object = dt.Rows(dt.Rows.Count - 1)("Uniones")
        If IsDBNull(total) Then Return 0
        Return Convert.ToInt32(total, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ResumenPivote(ByVal pivote As NdeFieldLaboratoriosConsultas.DeudaPivote) As String
        Dim dt As DataTable = pivote.Datos
        ' The totals row is not a laboratory: 5 rows give "4 laboratorios"; an empty table gives
        ' 0.
        Dim labs As Integer = If(dt Is Nothing OrElse dt.Rows.Count = 0, 0, dt.Rows.Count - 1)
        Return UnionesPivote(pivote).ToString(CultureInfo.InvariantCulture) + " uniones en " +
               labs.ToString(CultureInfo.InvariantCulture) + " laboratorios"
    End Function

    ''' <summary>Carga las dos pivotes (taller y campo) a la vez, a la fecha del «Hasta».</summary>
    Private Async Sub CargarLaboratorios()
        ' A load already in progress swallows further requests rather than queuing them. The
        ' Finally always clears the flag, even on error.
        If _cargando Then Return
        _cargando = True
        Cursor = Cursors.WaitCursor
        lbEstado.Text = "  Buscando lo que falta por informar…"
        ' Refresh paints the label now, before the wait; the same applies to the label refreshes
        ' before the remesa query and the workbook build.
        lbEstado.Refresh()
        ' Both caches are emptied so that the same lab, technique or remesa is queried again after
        ' a refresh.
        _claveCargada = ""
        _remesaCargada = 0
        Try
            Try
                ' Read on the UI thread before Task.Run, because the worker threads must not touch
                ' the controls.
                Dim hasta As Date? = HastaSeleccionado()
                Dim idAsunto As Integer = _idAsunto
                Dim tareaTaller As Task(Of NdeFieldLaboratoriosConsultas.DeudaPivote) =
                    Task.Run(Function() NdeFieldLaboratoriosConsultas.CargarDeudaPivote(idAsunto, "Taller", hasta))
                Dim tareaCampo As Task(Of NdeFieldLaboratoriosConsultas.DeudaPivote) =
                    Task.Run(Function() NdeFieldLaboratoriosConsultas.CargarDeudaPivote(idAsunto, "Campo", hasta))
                ' Both scopes are queried in parallel. If either query throws, Await rethrows it
                ' into the Catch and the grids keep their previous data.
                Await Task.WhenAll(tareaTaller, tareaCampo)
                ' The window may have been closed while the queries ran.
                If IsDisposed Then Return
                Dim taller As NdeFieldLaboratoriosConsultas.DeudaPivote = tareaTaller.Result
                Dim campo As NdeFieldLaboratoriosConsultas.DeudaPivote = tareaCampo.Result
                ' Binding a DataSource selects a row and raises SelectionChanged; with _enlazando
                ' set, the pivot handler neither switches gridLab nor calls CargarRemesas for that
                ' automatic row.
                _enlazando = True
                Try
                    EnlazarPivote(gridLabTaller, taller)
                    EnlazarPivote(gridLabCampo, campo)
                Finally
                    _enlazando = False
                End Try
                lbTaller.Text = "  Taller · " + ResumenPivote(taller)
                lbCampo.Text = "  Campo · " + ResumenPivote(campo)
                AjustarAlturaPivotes()
                ' manda el ámbito que más debe
                gridLab = If(UnionesPivote(campo) > UnionesPivote(taller), gridLabCampo, gridLabTaller)
                _ambitoActivo = If(Object.ReferenceEquals(gridLab, gridLabCampo), "Campo", "Taller")
                Dim datos As DataTable = If(Object.ReferenceEquals(gridLab, gridLabCampo), campo, taller).Datos
                gridRemesas.DataSource = Nothing
                gridUniones.DataSource = Nothing
                lbRemesas.Text = "  Remesas con informes pendientes (elige un laboratorio y una técnica)"
                lbUniones.Text = "  Uniones de la remesa (pincha una remesa arriba)"
                ' The invariant culture keeps the slashes regardless of the regional settings.
                Dim aFecha As String = If(hasta.HasValue, " · a fecha " + hasta.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture), "")
                ' The empty message appears only when the driving table has no rows and both
                ' totals are zero.
                If datos.Rows.Count = 0 AndAlso UnionesPivote(taller) = 0 AndAlso UnionesPivote(campo) = 0 Then
                    lbEstado.Text = "  No hay ninguna unión en remesa de laboratorio sin informe: no nos deben nada." + aFecha
                    Return
                End If
                lbEstado.Text = "  Taller " + UnionesPivote(taller).ToString(CultureInfo.InvariantCulture) +
                    " uniones · campo " + UnionesPivote(campo).ToString(CultureInfo.InvariantCulture) +
                    " uniones sin informe" + aFecha + ". Pincha la columna de una técnica para verla sola."
            Catch ex As Exception
                ' Skips the message if the window was closed while the load was running.
                If Not IsDisposed Then
                    MessageBox.Show(Me, "Error consultando la deuda: " + ex.Message, Text,
                        MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try
        Finally
            _cargando = False
            ' Restores the cursor only on a window that still exists.
            If Not IsDisposed Then Cursor = Cursors.Default
        End Try
    End Sub

    ' cambiar la fecha del «Hasta» recarga el informe entero: las tablas de los laboratorios
    ' y, con ellas, las remesas y las uniones
    Private Sub PedirRecarga()
        ' Before the timer exists the reload runs at once.
        If _temporizadorFecha Is Nothing Then CargarLaboratorios() : Return
        ' Stop and Start restart the 400 ms countdown, so a burst of date changes ends in a single
        ' load 400 ms after the last one.
        _temporizadorFecha.Stop()
        _temporizadorFecha.Start()
    End Sub

    ''' <summary>Carga las remesas con informes pendientes del laboratorio elegido, para la
    ''' técnica pinchada (la de cada columna), con el corte «Hasta».</summary>
    Private Sub CargarRemesas()
        ' Selection events raised while a grid is being bound are ignored.
        If _enlazando Then Return
        Dim idLab As Integer = IdLabSeleccionado()
        Dim idEnd As Integer = IdEndSeleccionado()
        Dim tecnica As String = TecnicaSeleccionada()
        ' Covers both no current row (0) and the totals row (id_laboratorio -1): either one clears
        ' both breakdowns.
        If idLab <= 0 Then
            gridRemesas.DataSource = Nothing
            gridUniones.DataSource = Nothing
            Return
        End If
        Dim hasta As Date? = HastaSeleccionado()
        ' contexto = laboratorio + técnica + ámbito + corte: la misma combinación no se vuelve a consultar
        Dim clave As String = idLab.ToString(CultureInfo.InvariantCulture) + "/" +
            idEnd.ToString(CultureInfo.InvariantCulture) + "/" + tecnica + "/" + _ambitoActivo + "/" +
            If(hasta.HasValue, hasta.Value.ToString("yyyyMMdd", CultureInfo.InvariantCulture), "")
        If clave = _claveCargada Then Return
        Cursor = Cursors.WaitCursor
        lbRemesas.Text = "  Buscando las remesas de " + DescripcionSeleccion() + "…"
        lbRemesas.Refresh()
        Try
            ' This query runs synchronously on the UI thread, unlike the pivot load.
            Dim dt As DataTable = NdeFieldLaboratoriosConsultas.CargarRemesasPendientes(
                _idAsunto, idLab, idEnd, tecnica, _ambitoActivo, hasta)
            _enlazando = True
            Try
                ' Binding would make the first remesa current and load its joints; _enlazando
                ' blocks that, and the cleared selection leaves no remesa chosen until the user
                ' picks one.
                gridRemesas.DataSource = dt
                gridRemesas.ClearSelection()
                gridRemesas.CurrentCell = Nothing
            Finally
                _enlazando = False
            End Try
            gridUniones.DataSource = Nothing
            lbUniones.Text = "  Uniones de la remesa (pincha una remesa arriba)"
            ' The key is stored only after a successful query, so a failed load is retried on the
            ' next click.
            _claveCargada = clave
            ' A new remesa list resets the joint cache, so the same remesa id is reloaded against
            ' the new list.
            _remesaCargada = 0
            ' la clave de la remesa no se enseña
            OcultarColumnas(gridRemesas, "id_end_remesa")
            Titular(gridRemesas, "Con_informe", "Con informe")
            Titular(gridRemesas, "Dias", "Días")
            Titular(gridRemesas, "Tecnica", "Técnica")
            lbRemesas.Text = "  Remesas de " + DescripcionSeleccion() + " con informes pendientes: " +
                dt.Rows.Count.ToString(CultureInfo.InvariantCulture)
        Catch ex As Exception
            MessageBox.Show(Me, "Error cargando las remesas: " + ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub CargarUniones()
        If _enlazando Then Return
        Dim idRemesa As Integer = IdRemesaSeleccionada()
        If idRemesa <= 0 Then
            gridUniones.DataSource = Nothing
            lbUniones.Text = "  Uniones de la remesa (pincha una remesa arriba)"
            Return
        End If
        ' One click raises both SelectionChanged and CellClick, and this check keeps that from
        ' loading the same remesa twice.
        If idRemesa = _remesaCargada Then Return
        Cursor = Cursors.WaitCursor
        Try
            Dim dt As DataTable = NdeFieldLaboratoriosConsultas.CargarUnionesDeRemesa(_idAsunto, idRemesa)
            _enlazando = True
            Try
                gridUniones.DataSource = dt
            Finally
                _enlazando = False
            End Try
            _remesaCargada = idRemesa
            ' las claves no se enseñan, y la remesa ya va en la cabecera del grid:
            ' «yo ya sé qué remesa he pinchado»
            OcultarColumnas(gridUniones, "pendiente", "id_union", "id_end_requerido",
                "id_end_remesa", "Remesa")
            Titular(gridUniones, "Isometrico", "Isométrico")
            Titular(gridUniones, "Union_", "Unión")
            Titular(gridUniones, "Tipo_union", "Tipo")
            Titular(gridUniones, "Diametro", "Diámetro")
            Titular(gridUniones, "Schedule_", "Schedule")
            Titular(gridUniones, "Especificacion", "Especificación")
            Titular(gridUniones, "F_informe", "Fecha informe")
            ' Every row must carry a non-null "pendiente" convertible to an integer. Otherwise the
            ' conversion throws and the Catch reports the error.
            Dim pendientes As Integer = dt.Rows.Cast(Of DataRow)().Count(
                Function(f) Convert.ToInt32(f("pendiente"), CultureInfo.InvariantCulture) = 1)
            lbUniones.Text = "  " + CodRemesaSeleccionada() + ": " +
                dt.Rows.Count.ToString(CultureInfo.InvariantCulture) + " ensayos, " +
                pendientes.ToString(CultureInfo.InvariantCulture) + " sin informe"
        Catch ex As Exception
            MessageBox.Show(Me, "Error cargando las uniones: " + ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Sub FormatearPivote(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim grid As DataGridView = TryCast(sender, DataGridView)
        If grid Is Nothing Then Return
        ' «vacío en vez de 0 donde no hay deuda para esa técnica en ese laboratorio»
        Dim colResumen As Boolean = grid.Columns(e.ColumnIndex).Tag IsNot Nothing
        If colResumen AndAlso e.Value IsNot Nothing AndAlso Not IsDBNull(e.Value) AndAlso
           Convert.ToInt32(e.Value, CultureInfo.InvariantCulture) = 0 Then
            e.Value = ""
            e.FormattingApplied = True
        End If
        ' la última fila son los totales: en negrita, y con fondo en las columnas que no son de técnica
        If EsFilaTotales(grid, e.RowIndex) Then
            ' The bold Font is created once per base font and reused on every formatting call.
            e.CellStyle.Font = FuenteNegrita(grid.Font)
            If Not colResumen Then e.CellStyle.BackColor = Color.FromArgb(224, 231, 242)
        End If
    End Sub

    ''' <summary>¿Es la fila de totales del grid que manda?</summary>
    Private Function EsFilaTotales(ByVal indiceFila As Integer) As Boolean
        Return EsFilaTotales(gridLab, indiceFila)
    End Function

    ''' <summary>¿Es la fila de totales (id_laboratorio = -1) del grid dado?</summary>
    Private Shared Function EsFilaTotales(ByVal gridLab As DataGridView, ByVal indiceFila As Integer) As Boolean
        ' The totals row is recognised only by id_laboratorio = -1; a grid without that column
        ' never has one.
        If indiceFila < 0 OrElse Not gridLab.Columns.Contains("id_laboratorio") Then Return False
        Dim idLab As Object = gridLab.Rows(indiceFila).Cells("id_laboratorio").Value
        If idLab Is Nothing OrElse IsDBNull(idLab) Then Return False
        Return Convert.ToInt32(idLab, CultureInfo.InvariantCulture) = -1
    End Function

    ''' <summary>«entre las remesas de una misma técnica, separarlas por colores y marcando que
    ''' es otro grupo»: la técnica, en negrita y con el color de su familia (PAUT en anaranjado,
    ''' el resto en azul). Las remesas ya vienen ordenadas por técnica desde la consulta</summary>
    Private Sub PintarTecnicaRemesa(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse
           Not String.Equals(gridRemesas.Columns(e.ColumnIndex).Name, "Tecnica", StringComparison.Ordinal) Then Return
        Dim tecnica As String = TecnicaDeFilaRemesa(e.RowIndex)
        If tecnica = "" Then Return
        e.CellStyle.Font = FuenteNegrita(gridRemesas.Font)
        e.CellStyle.BackColor = ColorTecnica(tecnica)
    End Sub

    ''' <summary>Separa visualmente los grupos de remesas por la técnica: una línea más oscura
    ''' sobre la primera remesa de cada técnica nueva</summary>
    Private Sub SepararTecnicasRemesa(ByVal sender As Object, ByVal e As DataGridViewRowPostPaintEventArgs)
        ' Row 0 never gets a line. Each later row is compared with the row above, using the
        ' trimmed, case-sensitive technique.
        If e.RowIndex <= 0 Then Return
        If Not String.Equals(TecnicaDeFilaRemesa(e.RowIndex),
                             TecnicaDeFilaRemesa(e.RowIndex - 1), StringComparison.Ordinal) Then
            Using lapiz As New Pen(Color.FromArgb(120, 132, 152), 2)
                e.Graphics.DrawLine(lapiz, e.RowBounds.Left, e.RowBounds.Top,
                                    e.RowBounds.Right, e.RowBounds.Top)
            End Using
        End If
    End Sub

    ''' <summary>La técnica de una fila de remesas, tal como viene en la consulta</summary>
    Private Function TecnicaDeFilaRemesa(ByVal indiceFila As Integer) As String
        ' Out-of-range rows or a missing "Tecnica" column give "", which leaves the cell unpainted
        ' and draws no separator.
        If indiceFila < 0 OrElse indiceFila >= gridRemesas.Rows.Count OrElse
           Not gridRemesas.Columns.Contains("Tecnica") Then Return ""
        Dim valor As Object = gridRemesas.Rows(indiceFila).Cells("Tecnica").Value
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return Convert.ToString(valor, CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>Color base de la técnica: azul para las comunes y anaranjado para las PAUT,
    ''' para distinguirlas de un vistazo</summary>
    Private Function ColorTecnica(ByVal tecnica As String) As Color
        If PorcentajeEndTecnicaRx.EsTecnicaPaut(tecnica) Then
            Return Color.FromArgb(255, 233, 196)  ' anaranjado suave
        End If
        Return Color.FromArgb(214, 232, 250)
    End Function

    ' «en rojo los pendientes»: las uniones de la remesa pendientes de informar se muestran
    ' en rojo oscuro; las ya informadas van sin marca.
    Private Sub PintarPendientes(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        If e.RowIndex < 0 OrElse Not gridUniones.Columns.Contains("pendiente") Then Return
        Dim celda As DataGridViewCell = gridUniones.Rows(e.RowIndex).Cells("pendiente")
        If celda Is Nothing OrElse celda.Value Is Nothing OrElse IsDBNull(celda.Value) Then Return
        ' Only the value 1 is marked; any other value leaves the row unmarked.
        If Convert.ToInt32(celda.Value, CultureInfo.InvariantCulture) = 1 Then
            e.CellStyle.ForeColor = Color.FromArgb(192, 0, 0)
            ' seleccionada, blanco: el rojo oscuro es ilegible sobre el azul de la fila
            e.CellStyle.SelectionForeColor = Color.White
        End If
    End Sub

    Private Sub OcultarColumnas(ByVal g As DataGridView, ByVal ParamArray nombres() As String)
        For Each n As String In nombres
            If g.Columns.Contains(n) Then g.Columns(n).Visible = False
        Next
    End Sub

    Private Sub Titular(ByVal g As DataGridView, ByVal columna As String, ByVal titulo As String)
        If g.Columns.Contains(columna) Then g.Columns(columna).HeaderText = titulo
    End Sub

    ' ----------------------------------------------------------------------------------------
    ' Lectura de la selección (nulo si alguna celda no trae valor)
    ' ----------------------------------------------------------------------------------------

    Private Function ValorSeleccionado(ByVal g As DataGridView, ByVal columna As String) As Object
        ' After ClearSelection and CurrentCell = Nothing there is no current row, so every reader
        ' returns 0 or "" until the user clicks.
        If g.CurrentRow Is Nothing OrElse Not g.Columns.Contains(columna) Then Return Nothing
        Dim celda As DataGridViewCell = g.CurrentRow.Cells(columna)
        If celda Is Nothing OrElse celda.Value Is Nothing OrElse IsDBNull(celda.Value) Then Return Nothing
        Return celda.Value
    End Function

    Private Function IdLabSeleccionado() As Integer
        Dim v As Object = ValorSeleccionado(gridLab, "id_laboratorio")
        ' 0 means nothing chosen and -1 means the totals row; callers treat both (<= 0) as no
        ' laboratory.
        Return If(v Is Nothing, 0, Convert.ToInt32(v, CultureInfo.InvariantCulture))
    End Function

    Private Function NombreLabSeleccionado() As String
        Dim v As Object = ValorSeleccionado(gridLab, "Laboratorio")
        Return If(v Is Nothing, "", Convert.ToString(v, CultureInfo.InvariantCulture))
    End Function

    ''' <summary>Deja las columnas de ensayo con su dato enganchado en la cabecera (propiedad
    ''' .Tag): la de remesas y la de uniones de cada técnica, con el cod y el id de la técnica,
    ''' para formatear y para filtrar las remesas y el Excel</summary>
    Private Shared Sub MarcarColumnasEnsayo(ByVal grid As DataGridView, ByVal ensayos As List(Of NdeFieldLaboratoriosConsultas.EnsayoPivote))
        For Each e As NdeFieldLaboratoriosConsultas.EnsayoPivote In ensayos
            ' The remesas column and the joints column of one technique share the same
            ' EnsayoPivote, so clicking either one filters the same way.
            If grid.Columns.Contains(e.ColRemesas) Then grid.Columns(e.ColRemesas).Tag = e
            If grid.Columns.Contains(e.ColUniones) Then grid.Columns(e.ColUniones).Tag = e
        Next
    End Sub

    ''' <summary>Lo marcado por la columna que manda: remesas y uniones siguen su técnica</summary>
    Private Function EnsayoDeColumnaActual() As NdeFieldLaboratoriosConsultas.EnsayoPivote
        ' The technique comes from the column of the current cell. Columns without a Tag, such as
        ' the laboratory name or summary columns, give 0 and "", meaning all techniques.
        If gridLab.CurrentCell Is Nothing Then Return Nothing
        Return TryCast(gridLab.CurrentCell.OwningColumn.Tag, NdeFieldLaboratoriosConsultas.EnsayoPivote)
    End Function

    Private Function IdEndSeleccionado() As Integer
        Dim e As NdeFieldLaboratoriosConsultas.EnsayoPivote = EnsayoDeColumnaActual()
        Return If(e Is Nothing, 0, e.IdEnd)
    End Function

    Private Function EnsayoSeleccionado() As String
        Dim e As NdeFieldLaboratoriosConsultas.EnsayoPivote = EnsayoDeColumnaActual()
        Return If(e Is Nothing, "", e.Cod)
    End Function

    Private Function TecnicaSeleccionada() As String
        Dim e As NdeFieldLaboratoriosConsultas.EnsayoPivote = EnsayoDeColumnaActual()
        Return If(e Is Nothing, "", e.Tecnica)
    End Function

    ''' <summary>«Laboratorio · Técnica», para los títulos de los desgloses</summary>
    Private Function DescripcionSeleccion() As String
        Dim tit As String = PorcentajeEndTecnicaRx.TituloPivoteDeuda(EnsayoSeleccionado())
        Return NombreLabSeleccionado() + If(tit = "", "", " · " + tit)
    End Function

    Private Function IdRemesaSeleccionada() As Integer
        Dim v As Object = ValorSeleccionado(gridRemesas, "id_end_remesa")
        Return If(v Is Nothing, 0, Convert.ToInt32(v, CultureInfo.InvariantCulture))
    End Function

    Private Function CodRemesaSeleccionada() As String
        Dim v As Object = ValorSeleccionado(gridRemesas, "Remesa")
        Return If(v Is Nothing, "", Convert.ToString(v, CultureInfo.InvariantCulture))
    End Function

    ' ----------------------------------------------------------------------------------------
    ' Excel
    ' ----------------------------------------------------------------------------------------

    ''' <summary>Saca a Excel las remesas con informes pendientes del laboratorio elegido, una
    ''' hoja por remesa</summary>
    ''' <param name="soloTecnicaSeleccionada">Si el libro es ÚNICAMENTE de la técnica en la que se
    ''' pinchó. Si no, es el libro del laboratorio completo.</param>
    Private Sub ExportarExcel(ByVal soloTecnicaSeleccionada As Boolean)
        Dim idLab As Integer = IdLabSeleccionado()
        If idLab <= 0 Then
            MessageBox.Show(Me, "Elige primero un laboratorio en la lista de la izquierda.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' The whole-laboratory book passes 0 and an empty technique.
        Dim idEnd As Integer = If(soloTecnicaSeleccionada, IdEndSeleccionado(), 0)
        Dim ensayo As String = If(soloTecnicaSeleccionada, EnsayoSeleccionado(), "")
        If soloTecnicaSeleccionada AndAlso idEnd <= 0 Then
            MessageBox.Show(Me, "Pincha una casilla bajo el nombre de una técnica para sacar solo esa; si quieres todo el laboratorio, usa el otro botón.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim nombreLab As String = NombreLabSeleccionado()
        ' tantas hojas como remesas
        Dim remesas As DataTable
        Try
            remesas = NdeFieldLaboratoriosConsultas.CargarRemesasPendientes(
                _idAsunto, idLab, idEnd, If(soloTecnicaSeleccionada, TecnicaSeleccionada(), ""), "", Nothing)
        Catch ex As Exception
            MessageBox.Show(Me, "Error cargando las remesas: " + ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        ' Stops before the save dialog when there is nothing to write.
        If remesas.Rows.Count = 0 Then
            MessageBox.Show(Me, "Ahí no hay ninguna remesa con informes pendientes.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim hojas As List(Of NdeFieldLaboratoriosLibroRemesas.RemesaHoja) =
            (From f As DataRow In remesas.Rows
             Select New NdeFieldLaboratoriosLibroRemesas.RemesaHoja With {
                .IdRemesa = Convert.ToInt32(f("id_end_remesa"), CultureInfo.InvariantCulture),
                .Cod = Convert.ToString(f("Remesa"), CultureInfo.InvariantCulture)}).ToList()
        Using dlg As New SaveFileDialog
            dlg.Title = "Guardar el libro de informes pendientes"
            dlg.Filter = "Excel (*.xlsx)|*.xlsx"
            dlg.FileName = "InformesPendientes_" + Depurar(nombreLab) +
                If(ensayo = "", "", "_" + Depurar(ensayo)) + "_" + Date.Today.ToString("yyyyMMdd", CultureInfo.InvariantCulture) + ".xlsx"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Cursor = Cursors.WaitCursor
            lbEstado.Text = "  Montando " + hojas.Count.ToString(CultureInfo.InvariantCulture) + " hojas de remesa, esto tarda un poco…"
            lbEstado.Refresh()
            Try
                Dim aviso As String = ""
                ' On False, aviso explains why and no file is reported. On success a non-empty
                ' aviso is still shown with the result.
                If Not NdeFieldLaboratoriosLibroRemesas.Generar(
                       _idAsunto, hojas, dlg.FileName, aviso) Then
                    MessageBox.Show(Me, aviso, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
                lbEstado.Text = "  Generado " + dlg.FileName
                Dim msg As String = "Generado." + vbCrLf + dlg.FileName
                If aviso <> "" Then msg += vbCrLf + vbCrLf + aviso
                msg += vbCrLf + vbCrLf + "¿Lo abro?"
                If MessageBox.Show(Me, msg, Text, MessageBoxButtons.YesNo,
                                   MessageBoxIcon.Information) = DialogResult.Yes Then
                    ' UseShellExecute opens the file with the application associated with .xlsx.
                    Process.Start(New ProcessStartInfo(dlg.FileName) With {.UseShellExecute = True})
                End If
            Catch ex As Exception
                MessageBox.Show(Me, "Error generando el libro: " + ex.Message, Text,
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                Cursor = Cursors.Default
            End Try
        End Using
    End Sub

    ''' <summary>Deja solo letras y dígitos para el nombre del fichero.</summary>
    Private Function Depurar(ByVal texto As String) As String
        ' Only letters and digits are kept, accented ones included, so spaces, punctuation and
        ' path separators never reach the file name. Example: "A-1 B" gives "A1B". A name left
        ' empty becomes "LAB".
        Dim saneado As String = New String(If(texto, "").Where(Function(c) Char.IsLetterOrDigit(c)).ToArray())
        Return If(saneado = "", "LAB", saneado)
    End Function

End Class
