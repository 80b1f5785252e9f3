Imports System.Windows.Forms.DataVisualization.Charting

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Panel_Resumen_Proyecto
    Inherits System.Windows.Forms.Form

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    Public _asunto As Integer
    Public _auth_id As String = ""
    Public _id_cliente As String = "0"
    Public texto_asunto As String = ""

    ' Estado de datos cargado por el panel y reutilizado por los distintos grids.
    Private ReadOnly _filtros As New ResumenProyectoConsultas.FiltrosResumen
    ''' <summary>
    ''' This is the default first day of the week until something replaces it.
    ''' </summary>
    Private _diaInicioSemana As DayOfWeek = DayOfWeek.Saturday

    ' Tablas base + tablas de resumen que se refrescan bajo demanda
    Private _detalleBase As DataTable
    Private _detalleResumen As DataTable
    Private _detalleCrudo As DataTable
    Private _soportesGrafico As DataTable
    Private _zonasPulgadas As New ResumenProyectoConsultas.ZonasPulgadasAsunto

    Private panelFiltros As FlowLayoutPanel
    Private panelContenedor As Panel
    Private panelPanorama As Panel
    Private panelEnfocado As Panel
    Private tlpPanorama As TableLayoutPanel
    Private tlpEnfocado As TableLayoutPanel
    Private tlpIzquierdaEnfocado As TableLayoutPanel
    Private panelResumenGrande As Panel
    Private tlpMiniResumenes As TableLayoutPanel
    Private tlpChartInner As TableLayoutPanel
    Private btVerTodosResumenes As Button
    Private btGraficoFlotante As Button
    Private cbResumenActivo As ComboBox
    Private lblResumenActivo As Label
    Private cbInicioSemana As ComboBox
    Private cbTipoUnion As ComboBox
    Private cbMaterial As ComboBox
    Private cbArea As ComboBox
    Private cbDesglose As ComboBox
    Private dtpRef As DateTimePicker
    Private btRefrescar As Button
    Private btGuardarSemana As Button
    Private dgvProdDia As DataGridView
    Private dgvProdSemana As DataGridView
    Private dgvProdProyecto As DataGridView
    Private dgvWdump As DataGridView
    Private dgvSpools As DataGridView
    Private dgvSoportes As DataGridView
    Private chartProd As Chart
    Private chartProdB As Chart
    Private lblChartTituloA As Label
    Private lblChartTituloB As Label
    Private tlpChartsDual As TableLayoutPanel
    Private panelChartA As Panel
    Private panelChartB As Panel
    Private gbProdDia As GroupBox
    Private gbProdSemana As GroupBox
    Private gbProdProyecto As GroupBox
    Private gbWdump As GroupBox
    Private gbSpools As GroupBox
    Private gbSoportes As GroupBox
    Private gbChart As GroupBox
    Private panelConfigGrafico As Panel
    Private cbTipoGrafico As ComboBox
    Private cbTipoGraficoPulgadas As ComboBox
    Private cbTipoGraficoKg As ComboBox
    Private txtTituloEjePulgadas As TextBox
    Private txtTituloEjeKg As TextBox
    Private lblTipoGrafico As Label
    Private lblTipoPulgadas As Label
    Private lblTipoKg As Label
    Private lblTituloEjePulgadas As Label
    Private lblTituloEjeKg As Label
    Private cbEstiloGrafico As ComboBox
    Private cbMedidaCircular As ComboBox
    Private cbGranularidadGrafico As ComboBox
    Private chkLeyendaGrafico As CheckBox
    Private chkEtiquetasGrafico As CheckBox
    Private chk3DGrafico As CheckBox
    Private chkCuadriculaGrafico As CheckBox
    Private chkEjeSecundarioGrafico As CheckBox
    Private numAnguloXGrafico As NumericUpDown
    Private lblMedidaCircular As Label
    Private lblGranularidadGrafico As Label
    Private cbModoComparacion As ComboBox
    Private lblModoComparacion As Label

    ' Configuracion y estado del grafico
    Private ReadOnly _opcionesGrafico As New OpcionesGraficoResumen
    ''' <summary>
    ''' These start as empty arrays rather than Nothing.
    ''' </summary>
    Private _seriesTablaActual As String() = New String() {}
    Private _etiquetasTablaActual As String() = New String() {}
    Private _suprimirEventosGrafico As Boolean
    Private _contextoGrafico As ContextoGraficoResumen = ContextoGraficoResumen.ProdProyecto

    ' --- Modos de vista -------------------------------------------------------
    ' Panorama: los 6 resumenes se muestran en grids compactos.
    ' Enfocado: el resumen seleccionado ocupa el espacio principal;
    '           el resto queda en miniatura reduciendo filas.
    ' El gráfico se activa solo en modo enfocado, para el resumen seleccionado.

    Private _gbActivo As GroupBox
    Private _rangoDia As Tuple(Of Date?, Date?)
    Private _rangoSem As Tuple(Of Date?, Date?)
    Private _modoEnfocado As Boolean
    Private _gbResumenPrincipal As GroupBox
    Private _formGraficoFlotante As Form
    Private _restaurarModoEnfocadoTrasCarga As Boolean
    Private _contextoRestaurarTrasCarga As ContextoGraficoResumen = ContextoGraficoResumen.ProdProyecto

    ' La posicion (columna/fila) de cada resumen dentro del TableLayoutPanel de panorama se
    ' guarda aqui para poder restaurarla al pasar a Panorama.
    Private ReadOnly _posicionResumen As New Dictionary(Of GroupBox, Point)

    Private Const UmbralDisparidadEje As Double = 2.5
    Private Const FraccionEjeBajo As Double = 0.38

    ' Paleta y fuentes del reporte
    Private Shared ReadOnly ColorFilaPar As Color = Color.FromArgb(255, 255, 255)
    Private Shared ReadOnly ColorFilaImpar As Color = Color.FromArgb(241, 246, 252)
    Private Shared ReadOnly ColorFilaTotal As Color = Color.FromArgb(198, 218, 242)
    Private Shared ReadOnly ColorGroupBoxActivo As Color = Color.FromArgb(228, 238, 252)

    Private Shared ReadOnly FuenteGridNormal As New Font("Tahoma", 8, FontStyle.Regular)
    Private Shared ReadOnly FuenteGridNegrita As New Font("Tahoma", 8, FontStyle.Bold)
    Private Shared ReadOnly FuenteCabecera As New Font("Tahoma", 8.25!, FontStyle.Bold)
    Private Shared ReadOnly FuenteResumenMini As New Font("Tahoma", 7.25!, FontStyle.Regular)
    Private Shared ReadOnly FuenteResumenMiniTitulo As New Font("Tahoma", 7.5!, FontStyle.Bold)

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' Panel_Resumen_Proyecto
        ' 
        AutoScaleDimensions = New SizeF(6F, 13F)
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        ClientSize = New Size(1280, 720)
        Name = "Panel_Resumen_Proyecto"
        Text = "Panel resumen proyecto"
        ResumeLayout(False)
    End Sub

    Public Sub New()

        InitializeComponent()

    End Sub

#Region "Modos de vista (panorama / enfocado)"

    ' Activa el modo enfocado a partir de un resumen concreto: ese resumen pasa a ocupar
    ' el centro y el resto queda compacto. Solo ahora se habilita el gráfico.
    Private Sub ActivarModoEnfocado(gb As GroupBox)

        panelPanorama.Visible = False
        panelEnfocado.Visible = True

        LayoutResumenesEnfocado(gb)

        ' The flag is set before the combo is synchronised. Re-entry is therefore blocked by
        ' _suprimirEventosGrafico, not by the focused-mode check.
        _modoEnfocado = True
        btVerTodosResumenes.Visible = True
        btGraficoFlotante.Visible = True
        lblResumenActivo.Visible = True
        cbResumenActivo.Visible = True

        SincronizarComboResumenActivo(gb)

    End Sub

    ' Restaura el modo panorama: cierra el gráfico flotante, devuelve los resumenes a su
    ' posicion original y guarda la configuracion.
    Private Sub ActivarModoPanorama()

        ' Closing the window raises FormClosed, and CerrarGraficoFlotante docks gbChart back into
        ' tlpEnfocado only while _modoEnfocado is still True. That flag must therefore stay True
        ' until after this call.
        If _formGraficoFlotante IsNot Nothing AndAlso Not _formGraficoFlotante.IsDisposed Then
            _formGraficoFlotante.Close()
        End If

        DevolverTodosAPanorama()

        panelEnfocado.Visible = False
        panelPanorama.Visible = True

        _modoEnfocado = False
        ' Clearing the main summary makes the next focus always run a full layout, even for the
        ' same box.
        _gbResumenPrincipal = Nothing
        btVerTodosResumenes.Visible = False
        btGraficoFlotante.Visible = False
        lblResumenActivo.Visible = False
        cbResumenActivo.Visible = False
        gbChart.Text = "Gráfico · seleccione un resumen"
        GuardarConfiguracionUsuario()

    End Sub

    ' Devuelve la coleccion de los seis GroupBox de resumen.
    Private Function TodosLosResumenes() As GroupBox()

        ' This order matches the combo indexes 0 to 5 and sets the fill order of the mini grid.
        Return New GroupBox() {gbProdDia, gbProdSemana, gbProdProyecto, gbWdump, gbSpools, gbSoportes}

    End Function

    ' Mueve el GroupBox seleccionado al panel principal. El resto se reordena en la rejilla
    ' de miniaturas para reducir sus filas visibles.
    Private Sub LayoutResumenesEnfocado(seleccionado As GroupBox)

        If seleccionado Is Nothing Then Return

        ' Se retiran todos los resumenes de su contenedor actual y se reasignan al panel
        ' principal y a la rejilla de miniaturas.
        For Each gb In TodosLosResumenes()
            ' A box may sit in the panorama grid, the mini grid or the large panel. Removing it
            ' from whichever parent holds it leaves no box in an old cell.
            If gb.Parent IsNot Nothing Then gb.Parent.Controls.Remove(gb)
        Next
        tlpMiniResumenes.Controls.Clear()
        panelResumenGrande.Controls.Clear()

        seleccionado.Dock = DockStyle.Fill
        seleccionado.Margin = New Padding(2)
        AplicarEstiloResumenGrande(seleccionado)
        panelResumenGrande.Controls.Add(seleccionado)
        _gbResumenPrincipal = seleccionado

        ' Reordena el resto a su miniatura en rejilla continua, sin dejar huecos vacios.
        Dim colMini As Integer = 0
        Dim filaMini As Integer = 0

        For Each gb In TodosLosResumenes()
            ' Only the five boxes other than the selected one go to the mini grid.
            If gb Is seleccionado Then Continue For
            gb.Dock = DockStyle.Fill
            gb.Margin = New Padding(1)
            AplicarEstiloResumenMini(gb)
            tlpMiniResumenes.Controls.Add(gb, colMini, filaMini)

            ' Cells fill row by row. With ColumnCount = 2, the five remaining boxes land at (0,0),
            ' (1,0), (0,1), (1,1) and (0,2).
            colMini += 1
            If colMini >= tlpMiniResumenes.ColumnCount Then
                colMini = 0
                filaMini += 1
            End If
        Next

    End Sub

    ' Devuelve todos los GroupBox a su posicion original con el estilo de panorama.
    ' Se invoca al volver a panorama.
    Private Sub DevolverTodosAPanorama()

        For Each gb In TodosLosResumenes()
            If gb.Parent IsNot Nothing Then gb.Parent.Controls.Remove(gb)
            ' Panorama styling is applied to every box before any is re-added, including boxes
            ' that have no stored position.
            AplicarEstiloResumenPanorama(gb)
        Next
        tlpMiniResumenes.Controls.Clear()
        panelResumenGrande.Controls.Clear()

        For Each gb In TodosLosResumenes()
            ' A box with no stored position stays without a parent and does not appear in
            ' panorama.
            If _posicionResumen.ContainsKey(gb) Then
                Dim pos As Point = _posicionResumen(gb)
                gb.Dock = DockStyle.Fill
                gb.Margin = New Padding(4)
                tlpPanorama.Controls.Add(gb, pos.X, pos.Y)
            End If
        Next

    End Sub

    ' Localiza el grid principal (primer control) dentro de un GroupBox de resumen.
    Private Shared Function GridDelResumen(gb As GroupBox) As DataGridView

        ' The grid must be the first child of the box. Otherwise the style methods leave the grid
        ' untouched.
        If gb Is Nothing OrElse gb.Controls.Count = 0 Then Return Nothing
        Return TryCast(gb.Controls(0), DataGridView)

    End Function

    Private Sub AplicarEstiloResumenPanorama(gb As GroupBox)

        gb.Font = FuenteGridNormal
        gb.Padding = New Padding(6, 4, 6, 6)

        Dim grid = GridDelResumen(gb)
        If grid IsNot Nothing Then
            grid.Font = FuenteGridNormal
            grid.RowTemplate.Height = 22
            ' Object.Equals compares the string content and gives False for a Nothing Tag. Grids
            ' tagged "grid_produccion" get taller headers, 48 against 32 here and 36 against 22 in
            ' the mini style.
            If Equals(grid.Tag, "grid_produccion") Then grid.ColumnHeadersHeight = 48 _
            Else grid.ColumnHeadersHeight = 32
            grid.ColumnHeadersDefaultCellStyle.Font = FuenteCabecera
        End If

    End Sub

    ''' <summary>
    ''' This matches the panorama style except that the box title is bold.
    ''' </summary>
    Private Sub AplicarEstiloResumenGrande(gb As GroupBox)

        gb.Font = FuenteGridNegrita
        gb.Padding = New Padding(6, 4, 6, 6)

        Dim grid = GridDelResumen(gb)
        If grid IsNot Nothing Then
            grid.Font = FuenteGridNormal
            grid.RowTemplate.Height = 22
            If Equals(grid.Tag, "grid_produccion") Then grid.ColumnHeadersHeight = 48 _
            Else grid.ColumnHeadersHeight = 32
            grid.ColumnHeadersDefaultCellStyle.Font = FuenteCabecera
        End If

    End Sub

    Private Sub AplicarEstiloResumenMini(gb As GroupBox)

        gb.Font = FuenteResumenMiniTitulo
        gb.Padding = New Padding(3, 2, 3, 3)

        Dim grid = GridDelResumen(gb)
        If grid IsNot Nothing Then
            grid.Font = FuenteResumenMini
            ' Mini rows are 18 px high against 22 px in the other two styles, so more rows fit in
            ' the small cells (under Mono a row shorter than its text draws the cell empty).
            grid.RowTemplate.Height = 18
            If Equals(grid.Tag, "grid_produccion") Then grid.ColumnHeadersHeight = 36 _
            Else grid.ColumnHeadersHeight = 22
            grid.ColumnHeadersDefaultCellStyle.Font = FuenteResumenMiniTitulo
        End If

    End Sub

#End Region

#Region "Selector de resumen activo"

    ' Mantiene el combo "Resumen activo" alineado con el resumen principal visible.
    Private Sub SincronizarComboResumenActivo(gb As GroupBox)

        Dim idx As Integer = ResumenActivoIndice(gb)
        If idx >= 0 Then
            ' The flag makes OnResumenActivoChanged return at once, so setting the index here does
            ' not lay out, redraw or save again. Finally clears it even if the assignment throws.
            _suprimirEventosGrafico = True
            Try
                cbResumenActivo.SelectedIndex = idx
            Finally
                _suprimirEventosGrafico = False
            End Try
        End If

    End Sub

    ' Traduce un GroupBox de resumen al indice usado por las opciones del combo.
    Private Function ResumenActivoIndice(gb As GroupBox) As Integer

        ' These indexes, ResumenActivoGroupBox and ResumenActivoContexto must keep the same order
        ' as the combo items. -1 means the box is not one of the six.
        If gb Is gbProdDia Then Return 0
        If gb Is gbProdSemana Then Return 1
        If gb Is gbProdProyecto Then Return 2
        If gb Is gbWdump Then Return 3
        If gb Is gbSpools Then Return 4
        If gb Is gbSoportes Then Return 5
        Return -1

    End Function

    ' Resuelve un indice del combo a su GroupBox de resumen.
    Private Function ResumenActivoGroupBox(indice As Integer) As GroupBox

        Select Case indice
            Case 0 : Return gbProdDia
            Case 1 : Return gbProdSemana
            Case 2 : Return gbProdProyecto
            Case 3 : Return gbWdump
            Case 4 : Return gbSpools
            Case 5 : Return gbSoportes
            Case Else : Return Nothing
        End Select

    End Function

    ' Resuelve el contexto grafico asociado al indice del combo.
    Private Function ResumenActivoContexto(indice As Integer) As ContextoGraficoResumen

        Select Case indice
            Case 0 : Return ContextoGraficoResumen.ProdDia
            Case 1 : Return ContextoGraficoResumen.ProdSemana
            Case 2 : Return ContextoGraficoResumen.ProdProyecto
            Case 3 : Return ContextoGraficoResumen.Wdump
            Case 4 : Return ContextoGraficoResumen.Spools
            Case 5 : Return ContextoGraficoResumen.Soportes
            ' An unknown index falls back to ProdProyecto, the same default as _contextoGrafico.
            Case Else : Return ContextoGraficoResumen.ProdProyecto
        End Select

    End Function

    ' Al elegir otro resumen en el combo (solo en enfocado), pasa a ser el principal.
    Private Sub OnResumenActivoChanged(sender As Object, e As EventArgs)

        ' Ignores changes made in code while the flag is set, changes in panorama mode, and a
        ' cleared selection (-1).
        If _suprimirEventosGrafico OrElse Not _modoEnfocado OrElse cbResumenActivo.SelectedIndex < 0 Then Return

        Dim gb As GroupBox = ResumenActivoGroupBox(cbResumenActivo.SelectedIndex)
        ' Choosing the summary that is already the main one does nothing, so no re-layout, redraw
        ' or save happens.
        If gb Is Nothing OrElse gb Is _gbResumenPrincipal Then Return

        ' The context is set before the layout and redraw so that the chart is drawn for the newly
        ' chosen summary.
        _contextoGrafico = ResumenActivoContexto(cbResumenActivo.SelectedIndex)
        LayoutResumenesEnfocado(gb)
        ResaltarGroupBoxActivo(gb)
        ActualizarGrafico()
        GuardarConfiguracionUsuario()

    End Sub

#End Region

#Region "Ventana flotante del gráfico"

    ' Pasa el bloque del gráfico a una ventana independiente para poder minimizarla,
    ' maximizarla o moverla sin tapar el panel principal.
    Private Sub AbrirGraficoFlotante()

        ' When not focused, the last highlighted summary is focused first. Without one, the chart
        ' window is not opened.
        If Not _modoEnfocado Then
            If _gbActivo IsNot Nothing Then
                ActivarModoEnfocado(_gbActivo)
            Else
                MessageBox.Show("Pulse primero un bloque de resumen para activar el gráfico.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If

        ' Only one floating window exists at a time. Asking again just brings it to the front.
        If _formGraficoFlotante IsNot Nothing AndAlso Not _formGraficoFlotante.IsDisposed Then
            _formGraficoFlotante.BringToFront()
            Return
        End If

        ' gbChart is taken out of the focused layout before it is placed in the new form.
        tlpEnfocado.Controls.Remove(gbChart)

        gbChart.Dock = DockStyle.Fill

        _formGraficoFlotante = New Form() With {
            .Text = gbChart.Text,
            .Size = New Size(1150, 750),
            .StartPosition = FormStartPosition.CenterScreen,
            .MinimizeBox = True,
            .MaximizeBox = True,
            .ShowInTaskbar = False,
            .Font = Font
        }

        _formGraficoFlotante.Controls.Add(gbChart)
        AddHandler _formGraficoFlotante.FormClosed, AddressOf CerrarGraficoFlotante

        _formGraficoFlotante.Show()
        _formGraficoFlotante.Activate()
        _formGraficoFlotante.BringToFront()

        btGraficoFlotante.Text = "Gráfico acoplado"

    End Sub

    ' Si se cierra la ventana flotante, vuelve a acoplar el gráfico en la posición original.
    Private Sub CerrarGraficoFlotante(sender As Object, e As FormClosedEventArgs)

        ' If the chart is already disposed, only the reference is dropped, and the button text is
        ' left as it is.
        If gbChart Is Nothing OrElse gbChart.IsDisposed Then
            _formGraficoFlotante = Nothing
            Return
        End If

        If _formGraficoFlotante IsNot Nothing Then
            ' Removing gbChart before the floating form is disposed keeps the chart from being
            ' disposed along with it.
            _formGraficoFlotante.Controls.Remove(gbChart)
        End If

        gbChart.Dock = DockStyle.Fill
        ' The chart goes back to column 1, row 0 only in focused mode. Otherwise it is left out of
        ' every container.
        If _modoEnfocado AndAlso tlpEnfocado IsNot Nothing Then
            tlpEnfocado.Controls.Add(gbChart, 1, 0)
        End If
        _formGraficoFlotante = Nothing
        btGraficoFlotante.Text = "Gráfico en ventana"

    End Sub

#End Region

#Region "Selección de resumen para el gráfico"

    ' Cada resumen actua como selector del contexto que alimenta el grafico. En panorama
    ' pulsar un bloque lo pasa a enfocado y lo elige; en enfocado basta con pulsar cualquier
    ' miniatura para intercambiar bloque principal y selector.
    Private Sub EnlazarSeleccionGrafico(gb As GroupBox, dgv As DataGridView, ctx As ContextoGraficoResumen)

        Dim seleccionar = Sub()
                              ' The context is set first because ActivarModoEnfocado and
                              ' ActualizarGrafico read it.
                              _contextoGrafico = ctx

                              If Not _modoEnfocado Then
                                  ActivarModoEnfocado(gb)
                              ElseIf _gbResumenPrincipal IsNot gb Then
                                  LayoutResumenesEnfocado(gb)
                              End If

                              ' Highlighting comes after the layout because it reads _modoEnfocado
                              ' and _gbResumenPrincipal.
                              ResaltarGroupBoxActivo(gb)
                              SincronizarComboResumenActivo(gb)
                              ActualizarGrafico()
                              GuardarConfiguracionUsuario()
                          End Sub

        AddHandler gb.Click, Sub(sender, e) seleccionar()

        AddHandler gb.MouseEnter, Sub(sender, e)
                                      ' The hand cursor shows only in focused mode. In panorama a
                                      ' click still selects, with the default cursor.
                                      If Not _modoEnfocado Then Return
                                      gb.Cursor = Cursors.Hand
                                  End Sub

        AddHandler gb.MouseLeave, Sub(sender, e)
                                      If Not _modoEnfocado Then Return
                                      gb.Cursor = Cursors.Default
                                  End Sub

        AddHandler dgv.Click, Sub(sender, e) seleccionar()

        ' Enter also fires when focus reaches the grid by keyboard, so tabbing into a grid selects
        ' its summary.
        AddHandler dgv.Enter, Sub(sender, e) seleccionar()

    End Sub

    ' Punto centralizado para fijar el contexto grafico y, en modo panorama, activar el
    ' grafico sobre el resumen elegido. En enfocado solo redibuja.
    Private Sub SeleccionarContextoGrafico(ctx As ContextoGraficoResumen, gb As GroupBox)

        ' The steps and their order are the same as in the seleccionar lambda of
        ' EnlazarSeleccionGrafico.
        _contextoGrafico = ctx

        If Not _modoEnfocado Then
            ActivarModoEnfocado(gb)
        ElseIf _gbResumenPrincipal IsNot gb Then
            LayoutResumenesEnfocado(gb)
        End If

        ResaltarGroupBoxActivo(gb)
        SincronizarComboResumenActivo(gb)
        ActualizarGrafico()
        GuardarConfiguracionUsuario()

    End Sub

    Private Sub ResaltarGroupBoxActivo(gb As GroupBox)

        ' The argument is always stored as the active box. In focused mode, though, the highlight
        ' follows _gbResumenPrincipal and not this argument.
        _gbActivo = gb

        ' Mantener un unico GroupBox marcado para que el resumen seleccionado sea
        ' inequívoco tanto en panorama como cuando los miniaturizados ya están compactados.
        For Each box In TodosLosResumenes()
            If box IsNot Nothing Then
                If Not _modoEnfocado Then
                    ' In panorama exactly one box is tinted and bold. All others get the control
                    ' colour and the normal font.
                    box.BackColor = If(box Is gb, ColorGroupBoxActivo, SystemColors.Control)
                    box.Font = If(box Is gb, FuenteGridNegrita, FuenteGridNormal)
                ElseIf box Is _gbResumenPrincipal Then
                    box.BackColor = ColorGroupBoxActivo
                    box.Font = FuenteGridNegrita
                Else
                    ' In focused mode every box except the main one gets a lighter tint and the
                    ' mini title font.
                    box.BackColor = Color.FromArgb(245, 248, 252)
                    box.Font = FuenteResumenMiniTitulo
                End If
            End If
        Next

        ' Actualiza los controles de configuracion del grafico para el resumen activo.
        ActualizarControlesConfigGrafico()

    End Sub

#End Region

End Class
