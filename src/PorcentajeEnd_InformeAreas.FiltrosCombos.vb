Imports System.Globalization

Partial Public Class PorcentajeEnd_InformeAreas
    Inherits System.Windows.Forms.Form

    ''' <summary>Crea, configura y añade al panel de totales el TextBox de un criterio.</summary>
    Private Sub CrearTextBoxPendienteSpool(colName As String, pendiente As Integer, esRemesa As Boolean)
        ' The column name is the dictionary key that positioning matches against grid columns.
        ' Without one there is nothing to align.
        If String.IsNullOrEmpty(colName) Then Return
        Dim colorFondo = If(esRemesa,
                            Color.FromArgb(255, 236, 210),
                            Color.FromArgb(222, 242, 226))
        ' Zero or negative pending counts are shown in grey; positive ones take the batch or
        ' report colour.
        Dim colorTexto = If(pendiente > 0,
                            If(esRemesa,
                               Color.FromArgb(120, 70, 10),
                               Color.FromArgb(20, 95, 45)),
                            Color.FromArgb(130, 130, 130))
        Dim txt As New TextBox() With {
            .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle,
            .Font = New Font("Tahoma", 8.25F, FontStyle.Bold),
            .ReadOnly = True,
            .TabStop = False,
            .TextAlign = HorizontalAlignment.Center,
            .BackColor = colorFondo,
            .ForeColor = colorTexto,
            .Text = pendiente.ToString(System.Globalization.CultureInfo.InvariantCulture),
            .Visible = False
        }
        Dim ttp As New ToolTip
        ttp.SetToolTip(txt, "Pendientes " + If(esRemesa, "de remesa", "de informe") + " (total - realizado) de las filas filtradas")
        ' Assignment replaces any earlier box registered for the same column.
        _txtTotalesSpool(colName) = txt
        pnlSpoolTotales.Controls.Add(txt)
    End Sub

    ''' <summary>
    ''' Alinea cada TextBox de totales con su columna del grid Spool. Las columnas
    ''' congeladas a la izquierda tapan a las demas: la parte de una columna que queda
    ''' bajo ellas se recorta para que su TextBox no se solape con la zona congelada.
    ''' </summary>
    Private Sub PosicionarTextBoxesTotalesSpool()
        If pnlSpoolTotales Is Nothing OrElse dgvAnalisisSpool Is Nothing Then Return

        ' Nothing can be aligned without boxes, a visible grid, columns and data, so the whole bar
        ' is hidden.
        If _txtTotalesSpool.Count = 0 OrElse Not dgvAnalisisSpool.Visible OrElse dgvAnalisisSpool.Columns.Count = 0 OrElse dgvAnalisisSpool.DataSource Is Nothing Then
            pnlSpoolTotales.Visible = False
            Return
        End If
        pnlSpoolTotales.Visible = True

        Const AltoTarjeta As Integer = 18
        ' The height is the panel's inner height minus 2, to match the 1 px top offset below, and
        ' never less than 18.
        Dim altoBarra = Math.Max(AltoTarjeta, pnlSpoolTotales.ClientSize.Height - 2)
        Dim anchoPanel = pnlSpoolTotales.ClientSize.Width
        Dim frontera = 0
        ' The frozen edge is the rightmost visible pixel of any displayed frozen column. It stays
        ' 0 when nothing is frozen, and then no box is trimmed.
        For Each col As DataGridViewColumn In dgvAnalisisSpool.Columns
            If col.Visible AndAlso col.Frozen Then
                Dim recibo = dgvAnalisisSpool.GetColumnDisplayRectangle(col.Index, True)
                If recibo.Width > 0 Then frontera = Math.Max(frontera, recibo.Right)
            End If
        Next
        For Each par In _txtTotalesSpool
            ' Boxes whose column is missing or hidden are hidden, so they don't keep an old
            ' position.
            If Not dgvAnalisisSpool.Columns.Contains(par.Key) OrElse Not dgvAnalisisSpool.Columns(par.Key).Visible Then
                par.Value.Visible = False
                Continue For
            End If
            Dim rect = dgvAnalisisSpool.GetColumnDisplayRectangle(dgvAnalisisSpool.Columns(par.Key).Index, True)
            Dim x = rect.X
            ' One pixel less than the column leaves a gap between neighbouring boxes.
            Dim w = rect.Width - 1
            ' With cutOverflow True, a column scrolled out of view gives an empty or narrow
            ' rectangle. Boxes of 4 px or less are hidden instead of drawn as slivers.
            If w <= 4 Then par.Value.Visible = False : Continue For
            ' Columns that start under the frozen zone lose the hidden part, so the box begins at
            ' the frozen edge. Example: frozen edge 120, column x = 80, width 100 gives w = 99 -
            ' 40 = 59 at x = 120.
            If x < frontera AndAlso Not dgvAnalisisSpool.Columns(par.Key).Frozen Then
                w -= frontera - x
                x = frontera
            End If
            ' Trimming can leave too little width, or the column can start past the panel's right
            ' edge. Either way the box is hidden.
            If w <= 4 OrElse x >= anchoPanel Then par.Value.Visible = False : Continue For
            ' A column that runs past the panel is cut at the panel edge. Example: panel 500, x =
            ' 450, w = 80 gives w = 50.
            w = Math.Min(w, anchoPanel - x)
            par.Value.Visible = True
            par.Value.SetBounds(Math.Max(0, x), 1, w, altoBarra)
        Next
    End Sub

    Private Shared Function CrearTabConGrid(titulo As String, dgv As DataGridView, lblVacio As Label) As TabPage
        Dim tp As New TabPage(titulo)
        Dim pnl As New Panel With {.Dock = DockStyle.Fill}
        dgv.Dock = DockStyle.Fill
        dgv.Visible = True
        If lblVacio IsNot Nothing Then
            lblVacio.Dock = DockStyle.Fill
            pnl.Controls.Add(lblVacio)
        End If
        pnl.Controls.Add(dgv)
        ' Both fill the panel. The grid goes on top, and the label only shows when the grid is
        ' hidden.
        dgv.BringToFront()
        tp.Controls.Add(pnl)
        Return tp
    End Function

    Private Shared Function CrearTarjetaKpi(titulo As String, valor As String, fondo As Color) As Label
        Return New Label With {
            .Dock = DockStyle.Fill,
            .Margin = New Padding(4, 0, 4, 0),
            .BackColor = fondo,
            .BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle,
            .TextAlign = System.Drawing.ContentAlignment.MiddleCenter,
            .Font = New Font(SystemFonts.MessageBoxFont.FontFamily, 10.0F, System.Drawing.FontStyle.Bold),
            .Text = titulo & vbCrLf & valor
        }
    End Function

    Private Shared Function CrearComboFiltro(ancho As Integer) As ComboBox
        Return New ComboBox With {
            .Width = ancho,
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Margin = New Padding(2, 2, 0, 0)
        }
    End Function

#Region "Carga de combos"
    ''' <summary>
    ''' Rellena los combos de filtro: carga los datos auxiliares del informe, enlaza el
    ''' combo de area y, a partir de el, el resto en cascada (ver ActualizarCombosCascada).
    ''' </summary>
    Private Sub CargarCombosFiltro()
        _lookups = PorcentajeEndInformeConsultas.CargarLookupsInforme(_asunto)
        ' The area combo must be bound before the cascade, which reads the area id from it.
        EnlazarComboTodas(cmbArea, PorcentajeEndInformeConsultas.CargarAreas(_asunto), "id", "cod")
        ActualizarCombosCascada(Nothing)
        InicializarCombosCampoTaller()
    End Sub

    Private Sub AplicarVisibilidadCriteriosFiltro()
        ' Rule column names are matched ignoring case.
        Dim criterios As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If _criteriosActivos IsNot Nothing Then
            For Each criterio In _criteriosActivos
                criterios.Add(criterio.ColumnaRegla)
            Next
        End If

        cmbEsp.Visible = criterios.Contains("id_especificacion")
        cmbTu.Visible = criterios.Contains("id_tipo_union")
        cmbZona.Visible = criterios.Contains("id_ubicacion")
        cmbDiametro.Visible = criterios.Contains("id_diametro")
    End Sub
#End Region

#Region "Filtros cruzados"
    ''' <summary>Cualquier cambio de filtro recalcula la cascada de combos.</summary>
    Private Sub OnFiltroCascadaChanged(sender As Object, e As EventArgs)
        ActualizarCombosCascada(TryCast(sender, ComboBox))
    End Sub

    ''' <summary>
    ''' Recarga en cascada los combos dependientes: circuitos del area, lineas del
    ''' circuito, isometricos de la linea y, con todo ello, tecnicos, END y los criterios
    ''' visibles. Cada combo conserva su seleccion si sigue existiendo en la nueva lista.
    ''' Mientras dura la recarga se suprime la cascada para que los cambios de seleccion
    ''' no vuelvan a dispararla.
    ''' </summary>
    Private Sub ActualizarCombosCascada(Optional origen As ComboBox = Nothing)
        ' Rebinding each combo fires its selection event, which calls back here. The flag turns
        ' those nested calls into no-ops.
        If _suprimirCascadaFiltros Then Return
        _suprimirCascadaFiltros = True
        Try
            Dim idArea As Integer = IdComboSeleccionado(cmbArea)
            Dim idCircuito As Integer = IdComboSeleccionado(cmbCircuito)
            Dim codCircuito As String = CodComboSeleccionado(cmbCircuito, "cod_circuito")
            Dim codLinea As String = CodComboSeleccionado(cmbLinea, "cod_linea")
            Dim codIsometrico As String = CodComboSeleccionado(cmbIsometrico, "cod_isometrico")
            If origen Is cmbArea Then
                idCircuito = 0
                codCircuito = ""
                codLinea = ""
                codIsometrico = ""
            ElseIf origen Is cmbCircuito Then
                codLinea = ""
                codIsometrico = ""
            ElseIf origen Is cmbLinea Then
                codIsometrico = ""
            End If
            'Enlazamos area a circuitos
            EnlazarComboTodas(cmbCircuito, PorcentajeEndInformeConsultas.CargarCircuitos(_asunto, idArea), "id_circuito", "cod_circuito")
            idCircuito = IdComboSeleccionado(cmbCircuito)
            codCircuito = CodComboSeleccionado(cmbCircuito, "cod_circuito")
            'Enlazamos circuito a lineas
            EnlazarComboTodas(cmbLinea, PorcentajeEndInformeConsultas.CargarLineas(_asunto, idArea, idCircuito, codCircuito), "cod_linea", "cod_linea")
            codLinea = CodComboSeleccionado(cmbLinea, "cod_linea")
            'Enlazamos linea a Isometricos
            EnlazarComboTodas(cmbIsometrico, PorcentajeEndInformeConsultas.CargarIsometricos(_asunto, idArea, idCircuito, codCircuito, codLinea), "id_isometrico", "cod_isometrico")
            codIsometrico = CodComboSeleccionado(cmbIsometrico, "cod_isometrico")
            'Enlazamos tecnicos y END
            EnlazarComboTodas(cmbTecnico, PorcentajeEndInformeConsultas.CargarTecnicosCalidad(_asunto, idArea), "nombre_tecnico", "nombre_tecnico")
            EnlazarComboTodas(cmbEnd, PorcentajeEndInformeConsultas.CargarTiposEnd(_asunto, idArea, idCircuito, codCircuito, codLinea, codIsometrico), "id_end", "cod_end")
            ' El resto de criterios, solo si estan visibles
            If cmbEsp.Visible Then
                EnlazarComboTodas(cmbEsp, PorcentajeEndInformeConsultas.CargarEspecificaciones(_asunto, idArea, idCircuito, codCircuito, codLinea, codIsometrico), "id", "cod")
            End If
            If cmbTu.Visible Then
                EnlazarComboTodas(cmbTu, PorcentajeEndInformeConsultas.CargarTiposUnion(_asunto, idArea, idCircuito, codCircuito, codLinea, codIsometrico), "id", "cod")
            End If
            If cmbZona.Visible Then
                EnlazarComboTodas(cmbZona, PorcentajeEndInformeConsultas.CargarZonas(_asunto, idArea, idCircuito, codCircuito, codLinea, codIsometrico), "id", "cod")
            End If
            If cmbDiametro.Visible Then
                EnlazarComboTodas(cmbDiametro, PorcentajeEndInformeConsultas.CargarDiametros(_asunto, idArea, idCircuito, codCircuito, codLinea, codIsometrico), "cod_diametro", "cod_diametro")
            End If
        Finally
            ' In Finally, so a failing query doesn't leave the cascade switched off for good.
            _suprimirCascadaFiltros = False
        End Try
    End Sub

    Private Sub OnResetProyecto(sender As Object, e As EventArgs)
        ' All combos are reset under the flag, so the cascade doesn't run once per combo. It runs
        ' a single time afterwards with no origin.
        _suprimirCascadaFiltros = True
        Try
            SeleccionarComboPrimero(cmbArea)
            SeleccionarComboPrimero(cmbCircuito)
            SeleccionarComboPrimero(cmbLinea)
            SeleccionarComboPrimero(cmbIsometrico)
            SeleccionarComboPrimero(cmbTecnico)
            SeleccionarComboPrimero(cmbCampoTaller)
            SeleccionarComboPrimero(cmbEnd)
            SeleccionarComboPrimero(cmbEsp)
            SeleccionarComboPrimero(cmbTu)
            SeleccionarComboPrimero(cmbZona)
            SeleccionarComboPrimero(cmbDiametro)
        Finally
            _suprimirCascadaFiltros = False
        End Try
        ' The cascade comes before the filter is built, so the filter reads the reloaded lists.
        ActualizarCombosCascada()
        AplicarFiltrosVigentes()
        ' Recarga la pestaña activa con los filtros a (Todos).
        RecargarPestanaActivaAsync(False)
    End Sub

    Private Shared Function IdComboSeleccionado(cmb As ComboBox) As Integer
        If cmb Is Nothing OrElse cmb.SelectedValue Is Nothing Then Return 0
        Dim id As Integer = 0
        Integer.TryParse(Convert.ToString(cmb.SelectedValue, CultureInfo.InvariantCulture), id)
        Return id
    End Function

    Private Shared Function CodComboSeleccionado(cmb As ComboBox, col As String) As String
        If cmb Is Nothing OrElse cmb.SelectedIndex <= 0 Then Return ""
        Dim rowView = TryCast(cmb.SelectedItem, DataRowView)
        If rowView IsNot Nothing AndAlso rowView.Row.Table.Columns.Contains(col) Then
            Return Convert.ToString(rowView(col), CultureInfo.InvariantCulture).Trim()
        End If
        Return ""
    End Function

    Private Shared Sub EnlazarComboTodas(cmb As ComboBox, dt As DataTable, colId As String, colCod As String)
        If cmb Is Nothing Then Return

        ' Guardamos item y texto actual antes del rebind
        Dim valoractual As String = Nothing
        Dim textoactual As String = Nothing
        If cmb.SelectedIndex > 0 Then
            If cmb.SelectedValue IsNot Nothing Then
                valoractual = Convert.ToString(cmb.SelectedValue, CultureInfo.InvariantCulture)
            End If
            textoactual = Convert.ToString(cmb.Text, CultureInfo.InvariantCulture).Trim()
        End If

        Dim src As DataTable = If(dt IsNot Nothing, dt.Copy(), New DataTable())

        ' Si la tabla no la contiene, añadimos las columnas requeridas
        If Not src.Columns.Contains(colId) Then
            src.Columns.Add(colId, GetType(String))
        End If
        If Not src.Columns.Contains(colCod) Then
            src.Columns.Add(colCod, GetType(String))
        End If

        ' Introducimos la fila (Todos) al principio
        Dim nr As DataRow = src.NewRow()
        If src.Columns(colId).DataType Is GetType(String) Then
            nr(colId) = ""
        Else
            nr(colId) = 0
        End If
        nr(colCod) = "(Todos)"
        src.Rows.InsertAt(nr, 0)

        ' Elegimos la tabla
        cmb.DataSource = Nothing
        cmb.DataSource = src
        cmb.DisplayMember = colCod
        cmb.ValueMember = colId

        ' seleccionamos la opcion anterior
        If String.IsNullOrWhiteSpace(valoractual) OrElse EsValorComboTodos(valoractual, colId) OrElse Not RestaurarComboPorValor(cmb, valoractual) Then
            If String.IsNullOrWhiteSpace(textoactual) OrElse String.Equals(textoactual, "(Todos)", StringComparison.OrdinalIgnoreCase) OrElse Not RestaurarComboPorTexto(cmb, textoactual) Then
                SeleccionarComboPrimero(cmb)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Indica si el valor guardado corresponde a la fila (Todos) del combo. En los combos
    ''' por codigo (cod_linea, cod_diametro, nombre_tecnico) solo lo es el valor vacio; en
    ''' el resto tambien un id menor o igual que 0.
    ''' </summary>
    Private Shared Function EsValorComboTodos(valor As String, colId As String) As Boolean
        If String.IsNullOrWhiteSpace(valor) Then Return True
        If colId = "cod_linea" OrElse colId = "cod_diametro" OrElse colId = "nombre_tecnico" Then Return False
        Dim idVal As Integer = 0
        Return Integer.TryParse(valor, idVal) AndAlso idVal <= 0
    End Function

    Private Shared Function RestaurarComboPorValor(cmb As ComboBox, valor As String) As Boolean
        For i As Integer = 0 To cmb.Items.Count - 1
            Dim rowView = TryCast(cmb.Items(i), DataRowView)
            If rowView IsNot Nothing AndAlso
               String.Equals(Convert.ToString(rowView(cmb.ValueMember), CultureInfo.InvariantCulture), valor, StringComparison.OrdinalIgnoreCase) Then
                cmb.SelectedIndex = i
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function RestaurarComboPorTexto(cmb As ComboBox, texto As String) As Boolean
        For i As Integer = 0 To cmb.Items.Count - 1
            Dim rowView = TryCast(cmb.Items(i), DataRowView)
            If rowView IsNot Nothing AndAlso
               String.Equals(Convert.ToString(rowView(cmb.DisplayMember), CultureInfo.InvariantCulture).Trim(), texto.Trim(), StringComparison.OrdinalIgnoreCase) Then
                cmb.SelectedIndex = i
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Sub SeleccionarComboPrimero(cmb As ComboBox)
        If cmb Is Nothing Then Return
        If cmb.Items.Count > 0 Then
            cmb.SelectedIndex = 0
        Else
            cmb.SelectedIndex = -1
            cmb.Text = ""
        End If
    End Sub

    Private Shared Sub SeleccionarComboPorTexto(cmb As ComboBox, texto As String)
        If cmb Is Nothing OrElse String.IsNullOrWhiteSpace(texto) Then Return
        ' With no match, the current selection stays as it is.
        For i As Integer = 0 To cmb.Items.Count - 1
            Dim rowView = TryCast(cmb.Items(i), DataRowView)
            If rowView IsNot Nothing AndAlso
               String.Equals(Convert.ToString(rowView(cmb.DisplayMember), CultureInfo.InvariantCulture).Trim(), texto.Trim(), StringComparison.OrdinalIgnoreCase) Then
                cmb.SelectedIndex = i
                Return
            End If
        Next
    End Sub
#End Region

#Region "Botones de carga"
    ''' <summary>
    ''' Reaplica los filtros vigentes y recarga la pestaña activa forzando la recarga.
    ''' </summary>
    Public Sub RefrescarDesdeMarcaje()
        AplicarFiltrosVigentes()
        ' Always forces the reload, unlike OnActualizar.
        RecargarPestanaActivaAsync(True)
    End Sub

    ''' <summary>
    ''' Actualiza la informacion del filtro y recarga la pestaña activa.
    ''' Con Shift pulsado se fuerza la recarga.
    ''' </summary>
    Private Sub OnActualizar(sender As Object, e As EventArgs)
        ' Holding Shift while clicking forces the reload.
        Dim forzar = (Control.ModifierKeys And Keys.Shift) <> Keys.None

        AplicarFiltrosVigentes()

        RecargarPestanaActivaAsync(forzar)
    End Sub

    ''' <summary>
    ''' Toma el filtro vigente e incrementa la version de filtros, para que las pestañas
    ''' cargadas con una version anterior se recarguen al mostrarse.
    ''' </summary>
    Private Sub AplicarFiltrosVigentes()
        _filtroActual = ResolverFiltroCarga()
        ' The version goes up on every call, even with an unchanged filter. So every tab whose
        ' stored version differs reloads the next time it is shown.
        _versionFiltrosVigentes += 1
        ' La ruta del filtro (cabecera del informe) sigue al filtro vigente.
        If lblRuta IsNot Nothing AndAlso _filtroActual IsNot Nothing Then
            lblRuta.Text = PorcentajeEndLiberacionPivot.TextoRutaDrill(_filtroActual)
        End If
    End Sub

    Private Function VersionDesfasada(versionPestana As Integer) As Boolean
        ' Any difference counts as out of date, not only an older number.
        Return versionPestana <> _versionFiltrosVigentes
    End Function

    ''' <summary>
    ''' Filtro de carga desde los combos y los toggles vigentes.
    ''' </summary>
    Private Function ConstruirFiltro() As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
        Dim idArea As Integer = IdComboSeleccionado(cmbArea)
        Dim idCircuito As Integer = IdComboSeleccionado(cmbCircuito)
        Dim campoTaller As String = ""
        Dim itemTaller As PorcentajeEnd_InformeAreas.ComboItem = TryCast(cmbCampoTaller.SelectedItem, PorcentajeEnd_InformeAreas.ComboItem)
        If itemTaller IsNot Nothing Then campoTaller = itemTaller.Codigo
        Dim codEnd As String = CodComboSeleccionado(cmbEnd, "cod_end")
        Dim codCircuito As String = CodComboSeleccionado(cmbCircuito, "cod_circuito")
        ' A circuit with no numeric id is still filtered, by its displayed text.
        If idCircuito <= 0 AndAlso cmbCircuito.SelectedIndex > 0 Then
            codCircuito = Convert.ToString(cmbCircuito.Text, CultureInfo.InvariantCulture).Trim()
        End If
        Dim nombreTecnico As String = ""
        If cmbTecnico.SelectedIndex > 0 AndAlso cmbTecnico.SelectedItem IsNot Nothing Then
            ' Technician value and display are the same column, so the shown text is the name.
            nombreTecnico = Convert.ToString(cmbTecnico.Text, CultureInfo.InvariantCulture).Trim()
        End If

        ' If there is no config, or its scope is blank, the scope is "SEPARADO".
        Dim ambito = "SEPARADO"
        If _config IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(_config.AmbitoCampoTaller) Then
            ambito = _config.AmbitoCampoTaller
        End If

        Return New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas() With {.IdAsunto = _asunto,
                                                                                 .IdContratoUnidad = idArea,
                                                                                 .IdCircuito = idCircuito,
                                                                                 .CodCircuito = codCircuito,
                                                                                 .NombreTecnico = nombreTecnico,
                                                                                 .CampoTaller = campoTaller,
                                                                                 .CodEnd = codEnd,
                                                                                 .CodIsometrico = CodComboSeleccionado(cmbIsometrico, "cod_isometrico"),
                                                                                 .CodLinea = CodComboSeleccionado(cmbLinea, "cod_linea"),
                                                                                 .CodEspecificacion = CodComboSeleccionado(cmbEsp, "cod"),
                                                                                 .CodTipoUnion = CodComboSeleccionado(cmbTu, "cod"),
                                                                                 .CodZona = CodComboSeleccionado(cmbZona, "cod"),
                                                                                 .CodDiametro = CodComboSeleccionado(cmbDiametro, "cod_diametro"),
                                                                                 .AmbitoCampoTaller = ambito}
    End Function

    ''' <summary>
    ''' Recalcula el analisis desde memoria; en segundo plano si su pestaña no esta activa.
    ''' </summary>
    Private Sub LanzarAnalisisEnSegundoPlano(Optional forzarSql As Boolean = False)
        If _filtroActual Is Nothing Then Return
        ' Runs in the background only when the analysis tab is not the one on screen.
        Dim enSegundoPlano = Not EsTabActiva(_tabAnalisis)
        AplicarAnalisisDesdeMemoriaAsync(forzarSql, enSegundoPlano)
    End Sub

    Private Sub LanzarSpoolAnalisisEnSegundoPlano(Optional forzarRecargaPivot As Boolean = False)
        If _filtroActual Is Nothing Then Return
        CargarSpoolAnalisisAsync(forzarRecargaPivot)
    End Sub
#End Region

#Region "Carga de pestañas (alcance)"

    ''' <summary>
    ''' Evento de cambio de pestaña principal: carga o refresca la pestaña mostrada si
    ''' nunca se cargo o si su version de filtros quedo atrasada.
    ''' </summary>
    Private Sub OnTabPrincipalChanged(sender As Object, e As EventArgs)
        ' The activity tab is never reloaded from here.
        If tabPrincipal Is Nothing OrElse EsTabActiva(_tabActividad) Then Return

        ' ----- Cuadro END -----
        If EsTabActiva(_tabPorEnd) AndAlso
           VersionDesfasada(_versionFiltrosCuadro) AndAlso
           _dashboardSegundoPlanoListo AndAlso Not _cargando Then
            CargarCuadroAsync(False, False, False)
        End If

        ' ----- Spool -----
        If EsTabActiva(_tabSpool) Then
            ' A fresh, loaded spool grid is only shown again, not queried.
            If _spoolAnalisisCargado AndAlso Not VersionDesfasada(_versionFiltrosSpool) AndAlso dgvAnalisisSpool IsNot Nothing AndAlso dgvAnalisisSpool.DataSource IsNot Nothing Then
                ' Revisitada fresca: solo se reactiva la vista anterior
                dgvAnalisisSpool.Visible = True
                If lblAnalisisSpoolVacio IsNot Nothing Then lblAnalisisSpoolVacio.Visible = False
            ElseIf Not _cargandoSpoolAnalisis AndAlso _filtroActual IsNot Nothing Then
                ' Invalidada (cambio de filtro) o nunca cargada
                _spoolAnalisisCargado = False
                CargarSpoolAnalisisAsync(False)
            ElseIf _cargandoSpoolAnalisis AndAlso lblAnalisisSpoolVacio IsNot Nothing Then
                ' Ya se esta cargando: solo se muestra el aviso
                lblAnalisisSpoolVacio.Visible = True
                lblAnalisisSpoolVacio.BringToFront()
            End If
        End If

        ' ----- Sin registro END -----
        If EsTabActiva(_tabSinRegla) AndAlso _filtroActual IsNot Nothing Then
            If Not _sinReglaDetalleCargado OrElse VersionDesfasada(_versionFiltrosSinRegla) Then
                _sinReglaDetalleCargado = False
                CargarDetalleSinReglaAsync()
            End If
        End If

        ' ----- Detalle -----
        If EsTabActiva(_tabDetalle) AndAlso _filtroActual IsNot Nothing Then
            If Not _detalleCargado OrElse VersionDesfasada(_versionFiltrosDetalle) Then
                _detalleCargado = False
                CargarDetalleTabAsync()
            End If
        End If

        ' ----- Combinaciones END: se carga al entrar y se recarga tras un cambio de filtro -----
        If EsTabActiva(_tabCombinaciones) AndAlso _filtroActual IsNot Nothing Then
            If Not _combinacionesCargado OrElse VersionDesfasada(_versionFiltrosCombinaciones) Then
                _combinacionesCargado = False
                CargarCombinacionesTabAsync()
            End If
        End If

        If EsTabActiva(_tabRemesas) Then CargarRemesasSiTabActiva()
        ' ----- Análisis END -----
        If EsTabActiva(_tabAnalisis) Then
            ' While a load is running, a second one is not started; the message is only shown.
            If _cargandoAnalisis Then
                ' Ya se esta cargando: solo se muestra el aviso
                If lblAnalisisVacio IsNot Nothing Then
                    lblAnalisisVacio.Visible = True
                    lblAnalisisVacio.Text = "Cargando analisis END..."
                End If
            ElseIf _filtroActual IsNot Nothing Then
                If Not _analisisCargado OrElse VersionDesfasada(_versionFiltrosAnalisis) Then AplicarAnalisisDesdeMemoriaAsync(False, False)
            End If
        End If
    End Sub

#End Region


#Region "Analisis"

    ''' <summary>
    ''' Oculta las columnas internas de las tablas de dimensiones
    ''' </summary>
    Private Shared Sub OcultarColumnasReglasInternas(dgv As DataGridView)
        If dgv Is Nothing Then Return
        ' Id columns used internally by the rules are hidden but stay in the data.
        For Each colInterna In {"id_especificacion_porc_end", "id_end"}
            If dgv.Columns.Contains(colInterna) Then
                dgv.Columns(colInterna).Visible = False
            End If
        Next
    End Sub

    Private Sub OnAnalisisModoChanged(sender As Object, e As EventArgs)
        Dim rb = TryCast(sender, RadioButton)
        ' CheckedChanged fires for the button being cleared too. Only the newly checked one
        ' proceeds.
        If rb Is Nothing OrElse Not rb.Checked Then Return
        Dim nuevo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd =
            If(rb Is rdoAnalisisPrevision,
               PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Prevision,
               PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.Realizaciones)
        ' Picking the mode already in use triggers no reload.
        If nuevo = _modoAnalisis Then Return

        _modoAnalisis = nuevo
        ' The focus path is cleared and the other views are marked stale. Spool and no-rule views
        ' reload now only if on screen, otherwise when next shown.
        _analisisFocos = New List(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd)()
        _spoolAnalisisCargado = False
        InvalidarCachePivotSpool()
        _sinReglaDetalleCargado = False
        LanzarAnalisisEnSegundoPlano() ' Relanzo Analisis END con el nuevo modo
        ' Recarga el spool si esta a la vista
        If EsTabActiva(_tabSpool) Then LanzarSpoolAnalisisEnSegundoPlano()
        If EsTabActiva(_tabSinRegla) Then CargarDetalleSinReglaAsync() ' nuevo modo: toca recalcular los sin regla END
    End Sub

#Region "Breadcrumb de análisis END"

    ''' <summary>
    ''' Reconstruye la vista de analisis y su complemento a partir de los focos apilados.
    ''' </summary>
    Private Sub ReconstruirAnalisisNavegacion()
        ' The view is always rebuilt from the full aggregate plus the whole focus stack. Going
        ' back only has to pop a focus.
        If Not _analisisCargado OrElse _analisisFilasAgregado Is Nothing OrElse _analisisFilasAgregado.Rows.Count = 0 Then Return
        Dim par = PorcentajeEndLiberacionAnalisis. _
                                    ConstruirAnalisisNavegacionAgregado(_analisisFilasAgregado,
                                                                        _analisisUnionesPorArea,
                                                                        _analisisCodEnds, _analisisPcts,
                                                                        _analisisFocos, _modoAnalisis)
        _analisisActual = par.Foco
        _analisisComplemento = par.Complemento
        If lblAnalisisRuta IsNot Nothing Then
            lblAnalisisRuta.Text = par.TextoRuta & " — doble clic para zoom"
        End If
        If btAnalisisAtras IsNot Nothing Then
            btAnalisisAtras.Enabled = _analisisFocos.Count > 0
        End If
        AplicarDatosAnalisis(_analisisActual, _analisisComplemento)
    End Sub

    Private Sub OnAnalisisReset(sender As Object, e As EventArgs)
        If Not _analisisCargado Then Return
        _analisisFocos = New List(Of PorcentajeEndLiberacionAnalisis.FocoAnalisisEnd)()
        ReconstruirAnalisisNavegacion()
    End Sub

    Private Sub OnAnalisisAtras(sender As Object, e As EventArgs)
        If Not _analisisCargado OrElse _analisisFocos.Count = 0 Then Return
        ' Popping the last focus and rebuilding is enough, since the rebuild starts from the full
        ' aggregate.
        _analisisFocos.RemoveAt(_analisisFocos.Count - 1) ' sale el ultimo foco y se re-construye todo
        ReconstruirAnalisisNavegacion()
    End Sub

    ''' <summary>
    ''' Muestra/oculta el complemento plegando el segundo panel del splitter.
    ''' </summary>
    Private Sub OnAnalisisToggleComplemento(sender As Object, e As EventArgs)
        If splitAnalisisResumen Is Nothing Then Return
        ' The second panel collapses when the checkbox exists and is unchecked.
        splitAnalisisResumen.Panel2Collapsed =
            (chkAnalisisComplemento IsNot Nothing) AndAlso
            Not chkAnalisisComplemento.Checked
    End Sub

    ''' <summary>
    ''' Doble clic en una fila de dimension: hace foco en el valor clicado con la
    ''' dimension del grid. Las filas de (sin dato) no se enfocan.
    ''' </summary>
    Private Sub OnAnalisisDimensionDoubleClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A header double-click gives RowIndex -1 and is ignored.
        If Not _analisisCargado OrElse e.RowIndex < 0 Then Return
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing OrElse dgv.Rows(e.RowIndex).IsNewRow Then Return

        Dim valor = Convert.ToString(dgv.Rows(e.RowIndex).Cells("dimension").Value, CultureInfo.InvariantCulture).Trim()
        ' Empty and "(sin dato)" rows have no value to filter by.
        If valor = "" OrElse valor = "(sin dato)" Then Return

        Dim clave = ClaveDimensionTabAnalisisActiva(dgv)
        If clave = "" Then Return
        If clave.Equals("cod_end", StringComparison.OrdinalIgnoreCase) Then
            AgregarFocoAnalisis("cod_end", valor)
            Return
        End If
        AgregarFocoAnalisis(clave, valor)
    End Sub

    ''' <summary>
    ''' Doble clic en el resumen: hace foco en el codigo END de la columna clicada,
    ''' buscado por prefijo entre los codigos END del analisis.
    ''' Si no se localiza el codigo, no hacemos nada.
    ''' </summary>
    Private Sub OnAnalisisResumenDoubleClick(sender As Object, e As DataGridViewCellEventArgs)

        If Not _analisisCargado OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim dgv = TryCast(sender, DataGridView)
        If dgv Is Nothing Then Return
        Dim nombreColumna = dgv.Columns(e.ColumnIndex).Name
        ' Columnas auxiliares del resumen
        If nombreColumna.Equals("metrica", StringComparison.OrdinalIgnoreCase) OrElse
           nombreColumna.Equals("metrica_cod", StringComparison.OrdinalIgnoreCase) OrElse
           nombreColumna.Equals("general", StringComparison.OrdinalIgnoreCase) Then Return

        Dim codEnds = If(_analisisCodEnds, New List(Of String)())
        Dim prefCod = PorcentajeEndMarcajeResumen.PrefResumenColumna(nombreColumna, codEnds)
        If prefCod = "" Then Return
        ' The first END code that starts with the column prefix is chosen. Codes sharing a prefix
        ' resolve to the earliest in the list.
        Dim codEnd = codEnds.FirstOrDefault(
            Function(c) c IsNot Nothing AndAlso
                        c.StartsWith(prefCod, StringComparison.OrdinalIgnoreCase))
        If String.IsNullOrWhiteSpace(codEnd) Then Return
        AgregarFocoAnalisis("cod_end", codEnd.Trim())
    End Sub

    ''' <summary>
    ''' Apila un foco y re-construye. Deduplica solo el ultimo.
    ''' </summary>
    Private Sub AgregarFocoAnalisis(clave As String, valor As String)
        If String.IsNullOrWhiteSpace(valor) Then Return
        ' Only the last focus is compared. The same focus deeper in the stack can be added again.
        If _analisisFocos.Count > 0 Then ' evita apilar dos veces el mismo foco (dobles clics rapidos)
            Dim ult = _analisisFocos(_analisisFocos.Count - 1)
            If String.Equals(ult.ClaveDimension, clave, StringComparison.OrdinalIgnoreCase) AndAlso
               String.Equals(ult.Valor, valor, StringComparison.OrdinalIgnoreCase) Then Return
        End If
        _analisisFocos.Add(PorcentajeEndLiberacionAnalisis.CrearFoco(clave, valor, ""))
        ReconstruirAnalisisNavegacion()
    End Sub


    ''' <summary>
    ''' Clave de dimension (cod_area, cod_end, ...) que corresponde al grid de analisis dado.
    ''' </summary>
    Private Function ClaveDimensionTabAnalisisActiva(dgv As DataGridView) As String
        ' Sin pestañas de dimension no hay zoom.
        If tabAnalisisDim Is Nothing Then Return ""

        ' Each grid maps to the dimension key used by navigation. A grid not listed returns "" and
        ' gets no zoom.
        If dgv Is dgvAnalisisUnidad Then
            Return "cod_area"
        ElseIf dgv Is dgvAnalisisTecnico Then
            Return "nombre_tecnico"
        ElseIf dgv Is dgvAnalisisZona Then
            Return "zona"
        ElseIf dgv Is dgvAnalisisCircuito Then
            Return "cod_circuito"
        ElseIf dgv Is dgvAnalisisEsp Then
            Return "especificacion"
        ElseIf dgv Is dgvAnalisisTu Then
            Return "tipo_union"
        ElseIf dgv Is dgvAnalisisEnd Then
            Return "cod_end"
        ElseIf dgv Is dgvAnalisisCt Then
            Return "campo_taller"
        Else
            Return ""
        End If
    End Function
#End Region

#End Region

End Class
