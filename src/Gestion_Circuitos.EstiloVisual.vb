Imports System.Collections.Generic
Imports System.Drawing

Partial Public Class Gestion_Circuitos

#Region "Estilo visual"

    ' ---------- Estilo visual ----------
    ' Tahoma 8.25 para todo el formulario: página y pestañas. Fuentes cacheadas.

    Private _fuentes As New Dictionary(Of String, Font)
    ''' <summary>
    ''' Lets each container get its event handlers only once.
    ''' </summary>
    Private _contenedoresEnganchados As New HashSet(Of Control)()

    Private Sub AplicarEstiloVisual()
        ' 1) Página completa en Tahoma 8.25
        Font = Fuente(8.25F, FontStyle.Regular)

        ' 2) Zona superior: tipografía del subtítulo, el pie y los rótulos.

        lb_subtitulo.Font = Fuente(8.25F, FontStyle.Italic)
        lb_subtitulo.ForeColor = Color.SteelBlue

        lb_pie.Font = Fuente(8.0F, FontStyle.Regular)
        lb_pie.ForeColor = ColorPieTexto
        lb_pie.BackColor = ColorPieFondo
        ' Sangría para que el texto del pie no se pegue al borde.
        lb_pie.Padding = New Padding(6, 0, 0, 0)

        lb_hint_circuitos.Font = Fuente(7.0F, FontStyle.Italic)
        lb_hint_circuitos.ForeColor = ColorHint
        lb_hint_circuitos.AutoEllipsis = True

        lb_fecha.ForeColor = ColorRotulo
        ' Identificación del circuito sobre la barra de acciones
        lb_circuito.Font = Fuente(12.0F, FontStyle.Bold)
        lb_circuito.ForeColor = Color.FromArgb(25, 25, 25)

        ' Etiqueta superior con el circuito activo
        lb_circuito_ficha.Font = Fuente(12.0F, FontStyle.Bold)
        lb_circuito_ficha.ForeColor = Color.FromArgb(31, 92, 148)
        lb_circuito_ficha.AutoEllipsis = True

        ' 3) Acordeones (GroupBox): padding y margen compactos.
        Dim dodos As GroupBox() = {
            gb_ubicacion, gb_circuitos, gb_documentacion, gb_configurar,
            gb_isometricos, gb_huerfanas, gb_p_hidraulica, gb_fechas,
            gb_entrega_cliente, gb_ddcc_lista, gb_ddcc_acciones, gb_ddcc_uniones, gb_datos_circuitos
        }
        ' Only these group boxes get the compact spacing; others keep their designer values.
        For Each g In dodos
            g.Padding = New Padding(4, 2, 4, 4)
            g.Margin = New Padding(1, 0, 1, 0)
        Next

        ' 4) Pasada de control completa para que los controles cargados en runtime
        '    también hereden el estilo.
        RefrescarEstilo()
    End Sub

    Private Sub RefrescarEstilo()
        ' Styling errors are swallowed so they never stop the form from loading or showing.
        Try
            EstilarSubarbol(Me)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Walks the whole tree; the faults tab and everything under it are left out.
    ''' </summary>
    Private Sub EstilarSubarbol(raiz As Control)
        If raiz Is Nothing OrElse raiz.IsDisposed Then Return
        ' La pestaña de faltas fija su propio estilo; el pase general no la toca.
        If Object.ReferenceEquals(raiz, tp_faltas) OrElse Object.ReferenceEquals(raiz, gb_faltas) _
                OrElse EsControlPestanaFaltas(raiz) Then Return

        EstilarControl(raiz)
        ' Las rejillas no se recorren ni se enganchan: su estilo lo fija
        ' EstilarControl.
        If TypeOf raiz Is DataGridView Then Return

        ' Los controles que se añadan en runtime se estilizan al añadirse.
        EngancharContenedor(raiz)

        For Each c As Control In raiz.Controls
            EstilarSubarbol(c)
        Next
    End Sub

    Private Sub EngancharContenedor(c As Control)
        ' Add returns False when the control is already present, so handlers are never attached
        ' twice.
        If _contenedoresEnganchados.Add(c) Then
            AddHandler c.ControlAdded, AddressOf AlAnadirControl
            AddHandler c.ControlRemoved, AddressOf AlQuitarControl
            AddHandler c.Disposed, AddressOf AlDestruirContenedor
        End If
    End Sub

    Private Sub AlAnadirControl(sender As Object, e As ControlEventArgs)
        EstilarSubarbol(e.Control)
    End Sub

    Private Sub AlQuitarControl(sender As Object, e As ControlEventArgs)
        DesengancharSubarbol(e.Control)
    End Sub

    ''' <summary>
    ''' Removed controls and their whole subtree are unhooked so the set does not keep them.
    ''' </summary>
    Private Sub DesengancharSubarbol(raiz As Control)
        If raiz Is Nothing Then Return
        If _contenedoresEnganchados.Remove(raiz) Then
            RemoveHandler raiz.ControlAdded, AddressOf AlAnadirControl
            RemoveHandler raiz.ControlRemoved, AddressOf AlQuitarControl
            RemoveHandler raiz.Disposed, AddressOf AlDestruirContenedor
        End If
        For Each c As Control In raiz.Controls
            DesengancharSubarbol(c)
        Next
    End Sub

    Private Sub AlDestruirContenedor(sender As Object, e As EventArgs)
        _contenedoresEnganchados.Remove(TryCast(sender, Control))
    End Sub

    Private Sub EstilarControl(c As Control)
        ' Las barras de progreso conservan su diseño.
        If Object.ReferenceEquals(c, _barraAvanceGlobal) OrElse
           Object.ReferenceEquals(c, _barraAvanceCircuito) Then Return
        If EsControlPestanaFaltas(c) Then Return

        ' Las rejillas toman su estilo de PorcentajeEndGridEstilo.AplicarPielGrid.
        Dim grid = TryCast(c, DataGridView)
        If grid IsNot Nothing Then
            PorcentajeEndGridEstilo.AplicarPielGrid(grid)
            Return
        End If

        ' Controls with a transparent foreground or a font under 6 pt keep their font.
        If c.ForeColor = Color.Transparent OrElse c.Font.Size < 6 Then Return

        If TypeOf c Is TextBox OrElse TypeOf c Is ComboBox OrElse TypeOf c Is DateTimePicker _
           OrElse TypeOf c Is CheckBox OrElse TypeOf c Is RadioButton _
           OrElse TypeOf c Is NumericUpDown Then
            ForzarFuente(c, 8.25F)
        ElseIf TypeOf c Is ListBox Then
            ForzarFuente(c, 8.0F)
            FijarBordeSimple(c)
        ElseIf TypeOf c Is GroupBox Then
            ForzarFuente(c, 8.25F, FontStyle.Bold)
        ElseIf TypeOf c Is TabControl Then
            ForzarFuente(c, 8.25F, FontStyle.Regular)
        ElseIf TypeOf c Is TableLayoutPanel _
            OrElse TypeOf c Is FlowLayoutPanel _
            OrElse TypeOf c Is Panel Then
            ForzarFuente(c, 8.25F, FontStyle.Regular)
        ElseIf TypeOf c Is Button Then
            ' Los botones de 8 pt o más pasan a Tahoma conservando tamaño y estilo.
            If c.Font.Size >= 8 Then ConservarTamano(c)
        ElseIf TypeOf c Is Label Then
            ' Las etiquetas pasan a Tahoma conservando tamaño y estilo.
            ConservarTamano(c)
        End If
    End Sub

    ' Fija Tahoma (y, opcionalmente, el estilo) sólo si el control aún no lo tiene
    Private Sub ForzarFuente(c As Control, tam As Single,
                             Optional estilo As FontStyle? = Nothing)
        Dim est As FontStyle = If(estilo.HasValue, estilo.Value, c.Font.Style)
        ' Sizes are Single, hence the 0.01 tolerance; the font is reassigned only when family,
        ' size or style differ.
        If Not EsTahoma(c.Font) OrElse Math.Abs(c.Font.Size - tam) >= 0.01F OrElse c.Font.Style <> est Then
            c.Font = Fuente(tam, est)
        End If
    End Sub

    ' Cambia sólo la familia a Tahoma conservando tamaño y estilo que ya lleva
    ' el control
    Private Sub ConservarTamano(c As Control)
        If Not EsTahoma(c.Font) Then
            c.Font = Fuente(c.Font.Size, c.Font.Style)
        End If
    End Sub

    Private Shared Function EsTahoma(f As Font) As Boolean
        Return String.Equals(f.FontFamily.Name, "Tahoma", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function EsControlPestanaFaltas(c As Control) As Boolean
        Dim act As Control = c
        While act IsNot Nothing
            If Object.ReferenceEquals(act, gb_faltas) OrElse Object.ReferenceEquals(act, tp_faltas) Then Return True
            act = act.Parent
        End While
        Return False
    End Function

    ' Los ListBox llevan borde simple y sin altura entera
    Private Shared Sub FijarBordeSimple(c As Control)
        Dim lb = TryCast(c, ListBox)
        If lb Is Nothing Then Return
        lb.BorderStyle = BorderStyle.FixedSingle
        lb.IntegralHeight = False
    End Sub

    ''' <summary>
    ''' Key example: 8.25 pt bold gives "8.25|1". One cached Font is shared by many controls, so
    ''' disposing it would affect all of them.
    ''' </summary>
    Private Function Fuente(tam As Single, estilo As FontStyle) As Font
        Dim clave As String = tam.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & "|" &
                              CInt(estilo).ToString(Globalization.CultureInfo.InvariantCulture)
        Dim f As Font = Nothing
        If Not _fuentes.TryGetValue(clave, f) Then
            f = New Font("Tahoma", tam, estilo)
            _fuentes(clave) = f
        End If
        Return f
    End Function

    ' ---------- Splitters anidados: ajuste simultáneo ----------

    Private _sincronizandoSplitters As Boolean = False
    Private _proporcionAjustada As Boolean = False

    Private Sub SincronizarSplitters()
        ' Al mover uno de los dos splitters, el otro se ajusta a la misma
        ' distancia.
        AddHandler split_superior.SplitterMoved, AddressOf AlMoverSplitterSuperior
        AddHandler split_inferior.SplitterMoved, AddressOf AlMoverSplitterInferior
    End Sub

    Private Sub AlMoverSplitterSuperior(sender As Object, e As SplitterEventArgs)
        PropagarSplitter(split_superior, split_inferior)
    End Sub

    Private Sub AlMoverSplitterInferior(sender As Object, e As SplitterEventArgs)
        PropagarSplitter(split_inferior, split_superior)
    End Sub

    Private Sub PropagarSplitter(origen As SplitContainer, destino As SplitContainer)
        ' Setting SplitterDistance raises SplitterMoved on the target, which would propagate back;
        ' the flag stops the loop.
        If _sincronizandoSplitters Then Return
        _sincronizandoSplitters = True
        Try
            ' Example: width 800, Panel2MinSize 25, SplitterWidth 4 gives a maximum of 771.
            Dim maximo = destino.Width - destino.Panel2MinSize - destino.SplitterWidth
            ' Return inside Try still runs Finally, so the flag is always reset.
            If maximo < destino.Panel1MinSize Then Return
            destino.SplitterDistance = Math.Max(destino.Panel1MinSize,
                                                Math.Min(origen.SplitterDistance, maximo))
        Catch
            ' Si el splitter destino aún no está listo, no se ajusta.
        Finally
            _sincronizandoSplitters = False
        End Try
    End Sub

    Private Sub Gestion_Circuitos_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' El divisor medio se coloca una sola vez al 50 % de la altura,
        ' redondeado a entero.
        If _proporcionAjustada Then Return
        ' Set before the attempt, so a failure is not retried on a later Shown.
        _proporcionAjustada = True
        Try
            Dim maximo As Integer = split_medio.Height - split_medio.Panel2MinSize - split_medio.SplitterWidth
            If maximo < split_medio.Panel1MinSize Then Exit Try
            ' CInt rounds half to even: a height of 601 gives 300.
            Dim objetivo As Integer = CInt(split_medio.Height * 0.5)
            split_medio.SplitterDistance = Math.Max(split_medio.Panel1MinSize,
                                                    Math.Min(objetivo, maximo))
        Catch
        End Try
        ' Runs again after showing so controls created during load also get the style.
        RefrescarEstilo()
    End Sub

#End Region

#Region "Semáforo de emisión"

    ' Botón en la barra de acciones que abre una ventana no modal con el
    ' semáforo de emisión del asunto (CircuitoSemaforoForm).
    Private Sub AnadirBotonSemaforo()
        ' Without the bar, or when the button already exists, nothing is added.
        If tlp_barra Is Nothing OrElse _btSemaforo IsNot Nothing Then Return
        _btSemaforo = New Button() With {
            .Text = "Semáforo de emisión",
            .Dock = DockStyle.Fill,
            .Font = New Font("Tahoma", 8.25F),
            .Margin = New Padding(6, 6, 0, 6)
        }
        AddHandler _btSemaforo.Click, AddressOf OnSemaforoEmision
        ' The button goes in a new last column, 160 pixels wide.
        tlp_barra.ColumnCount = tlp_barra.ColumnCount + 1
        tlp_barra.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 160))
        tlp_barra.Controls.Add(_btSemaforo, tlp_barra.ColumnCount - 1, 0)
    End Sub

    Private Sub OnSemaforoEmision(sender As Object, e As EventArgs)
        ' Only one window is kept: an open one is brought forward instead of creating another.
        If _frmSemaforo IsNot Nothing AndAlso Not _frmSemaforo.IsDisposed Then
            ' A minimized window comes back maximized, not at its previous size.
            If _frmSemaforo.WindowState = FormWindowState.Minimized Then _frmSemaforo.WindowState = FormWindowState.Maximized
            _frmSemaforo.Activate() : _frmSemaforo.BringToFront()
            Return
        End If
        _frmSemaforo = New CircuitoSemaforoForm(_asunto)
        ' AlCerrarSemaforo is notified on close; a disposed window makes the next click create a
        ' new one.
        AddHandler _frmSemaforo.FormClosed, Sub(a, ev) AlCerrarSemaforo()
        _frmSemaforo.Show() : _frmSemaforo.Activate() : _frmSemaforo.BringToFront()
    End Sub

#End Region

End Class
