' Builds a navigation shell at runtime inside the lower pane of the form's main splitter,
' replacing the legacy table layout there. The shell is a left rail of module items plus a content
' host split into a submenu column and a shortcuts column. AsegurarShellSolvirel builds it once,
' guarded by _shellListo: it restyles the header, moves the progress bar into the content side and
' ends by showing the home view. Splitter positions go through SafeSetSplitterDistance. Resize
' handlers retry those positions until the container is wide enough, then unhook themselves or set
' a flag. The home view resets the submenu column to a placeholder and fills the shortcuts column
' with permission-filtered cards.
Imports System.ComponentModel
Imports System.Data.Common

<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Set at the start of AsegurarShellSolvirel, so every later call returns at once, including
    ''' calls after a build that threw part way.
    ''' </summary>
    Private _shellListo As Boolean
    Private _splitShell As SplitContainer
    Private _railScroll As Panel
    Private _hostContenido As Panel
    Private _splitContenido As SplitContainer
    Private _hostSubmenu As Panel
    Private _hostAtajos As Panel
    Private _lblModuloActivo As Label
    Private _lblAtajosTitulo As Label
    ''' <summary>
    ''' Records that the legacy table was hidden and disabled in AsegurarShellSolvirel.
    ''' </summary>
    Private _tlpLegacyOculto As Boolean
    ''' <summary>
    ''' Becomes True once the content splitter has had its initial proportional distance set with
    ''' room for both minimum sizes; SplitContenido_Resize then stops repositioning it.
    ''' </summary>
    Private _splitContenidoAjustado As Boolean
    ''' <summary>Contenedor flujo de tarjetas de accesos directos en el home (para repintar acentos al cambiar el día).</summary>
    Private _homeTarjetasWrap As FlowLayoutPanel
    Private _timerAcentosHome As Timer
    Friend Const SlugPermisoMiActividad As String = "acceso_form_mi_actividad"
    Private _tareasMiActividad As List(Of MiActividadTareasConsultas.TareaItem)
    Private _calTareas As MonthCalendar
    Private _dgvTareas As DataGridView
    Private _lblTareasResumen As Label
    Private _cboTareasVista As ComboBox
    Private _chkTareasConcluidas As CheckBox
    Private _chkTareasTodas As CheckBox
    Private _diaTareasSeleccionado As Date?
    Private _dgvActividad As DataGridView
    Private _dtpActividadDia As DateTimePicker
    Private _lblActividadResumen As Label
    Private _lblActividadRuta As Label
    Private _btnActividadVolver As Button
    Private _botonesGrupoActividad As List(Of Button)
    Private _resumenActividad As List(Of ActividadOperativaConsultas.ContadorActividad)
    Private _lstConversaciones As ListBox
    Private _pnlMensajes As FlowLayoutPanel
    Private _txtMensaje As TextBox
    Private _lblChatTitulo As Label
    Private _lblChatEstado As Label
    Private _timerChat As Timer
    Private _conversacionesChat As List(Of MiActividadChatConsultas.ConversacionItem)
    Private _idConversacionActiva As Integer
    Private _ultimoMensajePintado As Integer
    Private Const AnchoMaximoBurbuja As Integer = 620
    Private components As System.ComponentModel.IContainer

    Private Const IdAsuntoUsuarioExterno As Integer = 170380
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _es_usuario_externo As Boolean
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public todos_tipos_fichero As List(Of String)
    Private _permisosReales As ArrayList
    Private _simulacionPermisosActiva As Boolean
    Private _simulacionCodEmpleadoAsuntos As Integer
    Private _authEsAdministrador As Boolean
    Private _empleadoAsuntosUi As Empleado
    Private _lorneRelAutomation As LorneRel_AutomationHost

    Private Shared ReadOnly ColorConsulta7CeldaDistinta As Color = Color.FromArgb(255, 198, 120)
    Private Shared ReadOnly ColorConsulta7CeldaDistintaSeleccion As Color = Color.FromArgb(255, 168, 72)
    Private Shared ReadOnly NumerosConsultaMandos As Integer() = New Integer() {1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 13, 14}

    ''' <summary>
    ''' Builds the shell once: a vertical split with the rail on the left and the content host on
    ''' the right, where the content host holds a second split of submenu and shortcuts.
    ''' </summary>
    Private Sub AsegurarShellSolvirel()
        If Me._shellListo Then Return
        Me._shellListo = True
        ' Header styling sits in a Try with an empty Catch, so a styling failure does not stop the
        ' shell from being built.
        Try
            AplicarEstiloEncabezadoSolvirel()
            Me.BackColor = SolvirelUi.FondoClaro
        Catch
        End Try
        Dim panel2 = Me.spc_DodoMilenium.Panel2
        ' Hiding and disabling the legacy table keeps it from drawing or taking input while the
        ' shell is on top.
        If Me.tlp_DodoMilenium IsNot Nothing Then
            Me.tlp_DodoMilenium.Visible = False
            Me.tlp_DodoMilenium.Enabled = False
            Me._tlpLegacyOculto = True
        End If
        ' The current children are copied into a list before Clear, because the collection is
        ' emptied next and the loop below still needs them.
        Dim hijos = New List(Of Control)
        For Each ctrl As Control In panel2.Controls
            hijos.Add(ctrl)
        Next
        panel2.Controls.Clear()
        Me._splitShell = New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Vertical, .SplitterWidth = 3, .BackColor = SolvirelUi.BordeSuave, .Name = "spcShellSolvirel"}
        Dim railPanel = New Panel() With {.Dock = DockStyle.Fill, .BackColor = SolvirelUi.FondoRail, .Padding = New Padding(0, 8, 0, 8), .Name = "pnlRailSolvirel"}
        ' Draws a 1-pixel border on the rail's right edge and a 3-pixel red stripe on its left
        ' edge, the same accents the header paint handler uses.
        AddHandler railPanel.Paint, Sub(s, ev)
                                        Dim pnl = DirectCast(s, Panel)
                                        Using p = New Pen(SolvirelUi.BordeSuave, 1)
                                            ev.Graphics.DrawLine(p, pnl.Width - 1, 0, pnl.Width - 1, pnl.Height)
                                        End Using
                                        Using pr = New Pen(SolvirelUi.Rojo, 3)
                                            ev.Graphics.DrawLine(pr, 0, 0, 0, pnl.Height)
                                        End Using
                                    End Sub
        Dim logo = New PictureBox() With {.SizeMode = PictureBoxSizeMode.Zoom, .Image = SolvirelUi.LogoSolvirel(), .Height = 48, .Dock = DockStyle.Top, .BackColor = Color.Transparent, .Padding = New Padding(12, 4, 12, 4)}
        Dim lblNombre = New Label() With {.Text = "JalnoVio", .ForeColor = SolvirelUi.Azul, .Font = SolvirelUi.FuenteUi(11.0F, True), .Dock = DockStyle.Top, .Height = 28, .TextAlign = ContentAlignment.MiddleCenter}
        Me._railScroll = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = SolvirelUi.FondoRail, .Padding = New Padding(8, 4, 8, 8)}
        ConstruirItemsRail(Me._railScroll)
        ' The Fill panel is added before the Top-docked controls, and docking handles later-added
        ' controls first. The logo therefore ends up topmost, the name label sits below it, and
        ' the scrolling rail fills the remaining space.
        railPanel.Controls.Add(Me._railScroll)
        railPanel.Controls.Add(lblNombre)
        railPanel.Controls.Add(logo)
        Me._hostContenido = New Panel() With {.Dock = DockStyle.Fill, .BackColor = SolvirelUi.FondoClaro, .Padding = New Padding(12), .Name = "pnlHostContenidoSolvirel"}
        Me._splitContenido = New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Vertical, .SplitterWidth = 3, .BackColor = SolvirelUi.BordeSuave, .Name = "spcHostContenidoSolvirel"}
        Dim pnlCentroSub = New Panel() With {.Dock = DockStyle.Fill, .BackColor = SolvirelUi.FondoClaro, .Name = "pnlCentroSubmenu"}
        Me._lblModuloActivo = New Label() With {.Dock = DockStyle.Top, .Height = 32, .Font = SolvirelUi.FuenteUi(11.0F, True), .ForeColor = SolvirelUi.Azul, .Text = "Inicio", .Padding = New Padding(4, 6, 4, 0), .Name = "lblModuloActivo"}
        Me._hostSubmenu = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = SolvirelUi.FondoClaro, .Name = "pnlHostSubmenu"}
        ' Same docking order as the rail: the Fill host goes in first so the Top label above it
        ' gets its 32 pixels first.
        pnlCentroSub.Controls.Add(Me._hostSubmenu)
        pnlCentroSub.Controls.Add(Me._lblModuloActivo)
        Dim pnlDerechaAtajos = New Panel() With {.Dock = DockStyle.Fill, .BackColor = SolvirelUi.FondoClaro, .Name = "pnlDerechaAtajos"}
        Me._lblAtajosTitulo = New Label() With {.Dock = DockStyle.Top, .Height = 32, .Font = SolvirelUi.FuenteUi(11.0F, True), .ForeColor = SolvirelUi.Azul, .Text = "Inicio. Accesos Directos", .Padding = New Padding(4, 6, 4, 0), .Name = "lblAtajosTitulo"}
        Me._hostAtajos = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = SolvirelUi.FondoClaro, .Name = "pnlHostAtajos"}
        pnlDerechaAtajos.Controls.Add(Me._hostAtajos)
        pnlDerechaAtajos.Controls.Add(Me._lblAtajosTitulo)
        Me._splitContenido.Panel1.Controls.Add(pnlCentroSub)
        Me._splitContenido.Panel2.Controls.Add(pnlDerechaAtajos)
        ' Sets the initial submenu/shortcuts proportion once the content splitter has a real
        ' width.
        AddHandler Me._splitContenido.Resize, AddressOf SplitContenido_Resize
        For Each ctrl As Control In hijos
            ' Of the old children, only the legacy table is touched here: it is hidden, undocked
            ' and shrunk to 1x1 so it cannot claim layout space.
            If ctrl Is Me.tlp_DodoMilenium Then
                ctrl.Visible = False
                ctrl.Dock = DockStyle.None
                ctrl.Size = New Size(1, 1)
            End If
        Next
        Me._hostContenido.Controls.Add(Me._splitContenido)
        Me._splitShell.Panel1.Controls.Add(railPanel)
        Me._splitShell.Panel2.Controls.Add(Me._hostContenido)
        ' The progress bar is moved into the content pane before the shell is attached to the
        ' form.
        AsegurarProgressBarDashboard()
        panel2.Controls.Add(Me._splitShell)
        ' Minimum sizes and the preferred 230-pixel rail width are applied now if the width
        ' allows; SplitShell_Resize retries them when the real size arrives.
        AplicarMinsSplitSiCabe(Me._splitShell, 120, 120)
        SafeSetSplitterDistance(Me._splitShell, 230)
        AddHandler Me._splitShell.Resize, AddressOf SplitShell_Resize
        ' The legacy table loses its parent when panel2 is cleared, so it is reattached, hidden,
        ' directly to the form.
        If Me.tlp_DodoMilenium IsNot Nothing AndAlso Me.tlp_DodoMilenium.Parent Is Nothing Then
            Me.Controls.Add(Me.tlp_DodoMilenium)
            Me.tlp_DodoMilenium.Visible = False
        End If
        MostrarHomeModulos()
    End Sub

    ''' <summary>
    ''' Sets both minimum sizes only when the width fits both plus the splitter, since
    ''' SplitContainer rejects minimums that do not fit. Example: width 200 with a 3-pixel splitter
    ''' is below 120+120+3=243, so nothing changes.
    ''' </summary>
    Private Shared Sub AplicarMinsSplitSiCabe(spc As SplitContainer, min1 As Integer, min2 As Integer)
        If spc Is Nothing OrElse spc.Width <= 0 Then Return
        If spc.Width >= min1 + min2 + spc.SplitterWidth Then
            Try
                spc.Panel1MinSize = min1
                spc.Panel2MinSize = min2
            Catch
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Posiciona el divisor con limites dinámicos, evitando la excepción
    ''' "Invalid value for 'distance'" cuando el preferido queda fuera de rango.
    ''' </summary>
    Private Shared Sub SafeSetSplitterDistance(spc As SplitContainer, preferred As Integer)
        ' Clamps the preferred distance between Panel1MinSize and the largest distance that leaves
        ' Panel2MinSize. Example: width 400, splitter 3, minimums 120/120 gives maxDist 277, so
        ' 230 is used as is.
        If spc Is Nothing OrElse spc.Width <= 0 Then Return
        Dim m1 = spc.Panel1MinSize
        Dim m2 = spc.Panel2MinSize
        Dim maxDist = spc.Width - spc.SplitterWidth - m2
        ' Example: width 200 gives maxDist 200-3-120=77, below 120. Both minimums drop to Max(50,
        ' 50)=50, maxDist becomes 147, and a preferred 230 is clamped to 147. The lowered minimums
        ' stay in place afterwards.
        If maxDist < m1 Then
            ' El contenedor es muy estrecho para respetar ambos minimos: bajamos los minimos.
            spc.Panel1MinSize = Math.Max(50, spc.Width \ 4)
            spc.Panel2MinSize = Math.Max(50, spc.Width \ 4)
            maxDist = spc.Width - spc.SplitterWidth - spc.Panel2MinSize
        End If
        Dim distBonita = Math.Max(spc.Panel1MinSize, Math.Min(preferred, maxDist))
        ' Any remaining rejection by the control is swallowed and leaves the old distance.
        Try
            spc.SplitterDistance = distBonita
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Retries the rail width on resize until the rail is at least 120 pixels wide, then detaches
    ''' itself so later user drags are not overridden.
    ''' </summary>
    Private Sub SplitShell_Resize(sender As Object, e As EventArgs)
        If Me._splitShell Is Nothing OrElse Me._splitShell.Width <= 0 Then Return
        AplicarMinsSplitSiCabe(Me._splitShell, 120, 120)
        If Me._splitShell.SplitterDistance >= 120 Then
            RemoveHandler Me._splitShell.Resize, AddressOf SplitShell_Resize
            Return
        End If
        SafeSetSplitterDistance(Me._splitShell, 230)
        ' After the retry, the handler detaches only if the rail reached 120; otherwise it stays
        ' attached for the next resize.
        If Me._splitShell.SplitterDistance >= 120 Then
            RemoveHandler Me._splitShell.Resize, AddressOf SplitShell_Resize
        End If
    End Sub

    ''' <summary>
    ''' Puts the splitter at 58% of the client width. Example: 1000 pixels gives a preference of
    ''' 580, which SafeSetSplitterDistance then clamps.
    ''' </summary>
    Private Sub SplitContenido_Resize(sender As Object, e As EventArgs)
        If Me._splitContenidoAjustado Then Return
        If Me._splitContenido Is Nothing OrElse Me._splitContenido.ClientSize.Width <= 0 Then Return
        Dim w = Me._splitContenido.ClientSize.Width
        AplicarMinsSplitSiCabe(Me._splitContenido, 120, 120)
        Dim pref = CInt(w * 0.58)
        SafeSetSplitterDistance(Me._splitContenido, pref)
        ' The flag is set only when both minimums plus the splitter fit, so narrow early sizes
        ' keep being retried on later resizes.
        If Me._splitContenido.Width > 0 AndAlso Me._splitContenido.Width >= Me._splitContenido.Panel1MinSize + Me._splitContenido.Panel2MinSize + Me._splitContenido.SplitterWidth Then
            Me._splitContenidoAjustado = True
        End If
    End Sub

    ''' <summary>
    ''' Restyles the existing header controls; each one is checked for Nothing before use, and the
    ''' whole step is skipped without the header table.
    ''' </summary>
    Private Sub AplicarEstiloEncabezadoSolvirel()
        If Me.Tlp_encabezado Is Nothing Then Return
        spc_DodoMilenium.Panel1.BackColor = Color.White
        ' Keeps the header pane at least 78 pixels tall, using the same clamping as the shell
        ' splitters.
        If spc_DodoMilenium.SplitterDistance < 78 Then
            SafeSetSplitterDistance(spc_DodoMilenium, 78)
        End If
        Me.Tlp_encabezado.BackColor = Color.White
        Me.Tlp_encabezado.Padding = New Padding(10, 6, 12, 6)
        Me.Tlp_encabezado.Font = SolvirelUi.FuenteUi(9.0F, False)
        ' Removing before adding means repeated calls never attach a second paint handler.
        RemoveHandler Me.Tlp_encabezado.Paint, AddressOf EncabezadoSolvirel_Paint
        AddHandler Me.Tlp_encabezado.Paint, AddressOf EncabezadoSolvirel_Paint
        If Me.tlp_asuntos IsNot Nothing Then
            Me.tlp_asuntos.BackColor = Color.White
            Me.tlp_asuntos.Padding = New Padding(0, 2, 4, 2)
            ' Rebuilds the rows as a fixed 28-pixel first row with the second row taking the rest.
            Me.tlp_asuntos.RowStyles.Clear()
            Me.tlp_asuntos.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
            Me.tlp_asuntos.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
            ' Column sizing is changed only when at least two column styles exist; the first
            ' column is fixed at 78 pixels and the second fills.
            If Me.tlp_asuntos.ColumnStyles.Count >= 2 Then
                Me.tlp_asuntos.ColumnStyles(0).SizeType = SizeType.Absolute
                Me.tlp_asuntos.ColumnStyles(0).Width = 78.0F
                Me.tlp_asuntos.ColumnStyles(1).SizeType = SizeType.Percent
                Me.tlp_asuntos.ColumnStyles(1).Width = 100.0F
            End If
        End If
        If Me.tlp_subasuntos IsNot Nothing Then
            Me.tlp_subasuntos.BackColor = Color.White
            Me.tlp_subasuntos.Padding = New Padding(0, 2, 4, 2)
            Me.tlp_subasuntos.RowStyles.Clear()
            Me.tlp_subasuntos.RowStyles.Add(New RowStyle(SizeType.Absolute, 28.0F))
            Me.tlp_subasuntos.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        End If
        EstiloEtiquetaEncabezado(Me.lb_asunto, True, 10.0F)
        EstiloEtiquetaEncabezado(Me.lb_subasuntos, True, 10.0F)
        EstiloEtiquetaEncabezado(Me.Label1, True, 9.5F)
        EstiloEtiquetaEncabezado(Me.lb_nombre_empleado, True, 10.0F)
        EstiloEtiquetaEncabezado(Me.lb_cod_empleado, False, 9.0F)
        If Me.lb_cod_empleado IsNot Nothing Then
            Me.lb_cod_empleado.ForeColor = SolvirelUi.TextoMuted
        End If
        If Me.lb_nombre_empleado IsNot Nothing Then
            Me.lb_nombre_empleado.TextAlign = ContentAlignment.MiddleRight
        End If
        EstiloCampoEncabezado(Me.tb_asunto)
        EstiloCampoEncabezado(Me.tb_subasunto)
        EstiloListBoxEncabezado(Me.lbx_asuntos)
        EstiloListBoxEncabezado(Me.lbx_subasuntos)
        If Me.dtp_fecha IsNot Nothing Then
            Me.dtp_fecha.Font = SolvirelUi.FuenteUi(10.0F, True)
            Me.dtp_fecha.CalendarForeColor = SolvirelUi.Azul
            FechaTrabajoSesion.VincularOrigen(Me.dtp_fecha)
        End If
        If Me.bt_configurar IsNot Nothing Then
            Me.bt_configurar.FlatStyle = FlatStyle.Flat
            SolvirelUi.EstiloBotonSecundario(Me.bt_configurar)
            Me.bt_configurar.Margin = New Padding(6, 4, 6, 4)
        End If
        If Me.Bt_leer_excel IsNot Nothing Then
            Me.Bt_leer_excel.FlatStyle = FlatStyle.Flat
            SolvirelUi.EstiloBotonSecundario(Me.Bt_leer_excel)
            Me.Bt_leer_excel.Margin = New Padding(6, 2, 6, 4)
        End If
        If Me.bt_cliente IsNot Nothing Then
            Me.bt_cliente.FlatStyle = FlatStyle.Flat
            SolvirelUi.EstiloBotonSecundario(Me.bt_cliente)
            Me.bt_cliente.Margin = New Padding(4, 2, 4, 4)
        End If
    End Sub

    ''' <summary>
    ''' Paints a 3-pixel red stripe on the left edge and a 1-pixel soft border along the bottom of
    ''' the header.
    ''' </summary>
    Private Sub EncabezadoSolvirel_Paint(sender As Object, e As PaintEventArgs)
        Dim ctrl = TryCast(sender, Control)
        If ctrl Is Nothing Then Return
        Using pr = New Pen(SolvirelUi.Rojo, 3)
            e.Graphics.DrawLine(pr, 0, 0, 0, ctrl.Height)
        End Using
        Using pen = New Pen(SolvirelUi.BordeSuave, 1)
            e.Graphics.DrawLine(pen, 0, ctrl.Height - 1, ctrl.Width, ctrl.Height - 1)
        End Using
    End Sub

    Private Shared Sub EstiloEtiquetaEncabezado(lb As Label, negrita As Boolean, Optional emSize As Single = 9.5F)
        If lb Is Nothing Then Return
        lb.ForeColor = SolvirelUi.Azul
        lb.Font = SolvirelUi.FuenteUi(emSize, negrita)
        lb.BackColor = Color.Transparent
    End Sub

    ''' <summary>
    ''' Forces a single-line, bordered text box; MinimumSize keeps it at least 40x24 whatever the
    ''' layout assigns.
    ''' </summary>
    Private Shared Sub EstiloCampoEncabezado(tb As TextBox)
        If tb Is Nothing Then Return
        tb.Multiline = False
        tb.Font = SolvirelUi.FuenteUi(11.0F, True)
        tb.ForeColor = SolvirelUi.Azul
        tb.BackColor = Color.White
        tb.BorderStyle = BorderStyle.FixedSingle
        tb.Margin = New Padding(2, 3, 4, 3)
        tb.MinimumSize = New Size(40, 24)
    End Sub

    Private Shared Sub EstiloListBoxEncabezado(lbx As ListBox)
        If lbx Is Nothing Then Return
        lbx.Font = SolvirelUi.FuenteUi(9.5F, False)
        lbx.ForeColor = SolvirelUi.Azul
        lbx.BackColor = Color.White
        lbx.BorderStyle = BorderStyle.FixedSingle
    End Sub

    ''' <summary>Tras seleccionar/crear asunto: vuelta al inicio Home.</summary>
    Public Sub MostrarHomeTrasAsunto()
        AsegurarShellSolvirel()
        MostrarHomeModulos()
    End Sub

    ''' <summary>
    ''' Reparents ProgressBar1 into the content pane of the shell split, docked at the bottom. It
    ''' starts hidden, with zero height and marquee style; errors are swallowed.
    ''' </summary>
    Private Sub AsegurarProgressBarDashboard()
        If Me.ProgressBar1 Is Nothing OrElse Me._splitShell Is Nothing Then Return
        Try
            If Me.ProgressBar1.Parent IsNot Me._splitShell.Panel2 Then
                If Me.ProgressBar1.Parent IsNot Nothing Then
                    Me.ProgressBar1.Parent.Controls.Remove(Me.ProgressBar1)
                End If
                Me._splitShell.Panel2.Controls.Add(Me.ProgressBar1)
            End If
            Me.ProgressBar1.Dock = DockStyle.Bottom
            Me.ProgressBar1.Height = 0
            Me.ProgressBar1.Visible = False
            Me.ProgressBar1.Style = ProgressBarStyle.Marquee
            Me.ProgressBar1.MarqueeAnimationSpeed = 30
            ' Remove-then-add keeps a single VisibleChanged handler across repeated calls.
            RemoveHandler Me.ProgressBar1.VisibleChanged, AddressOf ProgressBarDashboard_VisibleChanged
            AddHandler Me.ProgressBar1.VisibleChanged, AddressOf ProgressBarDashboard_VisibleChanged
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Resets the height to zero on every visibility change, so the bar takes no space even when it
    ''' is shown.
    ''' </summary>
    Private Sub ProgressBarDashboard_VisibleChanged(sender As Object, e As EventArgs)
        If Me.ProgressBar1 Is Nothing Then Return
        Me.ProgressBar1.Height = 0
    End Sub

    ''' <summary>
    ''' Does nothing until the shell exists. Otherwise it marks the current module as "inicio", sets
    ''' the heading and rebuilds both columns.
    ''' </summary>
    Private Sub MostrarHomeModulos()
        If Me._hostAtajos Is Nothing Then Return
        Me._moduloActual = "inicio"
        If Me._lblModuloActivo IsNot Nothing Then
            Me._lblModuloActivo.Text = TextoCabeceraHomeInicio()
        End If
        LimpiarPanelSubmenu()
        MostrarAtajosHome()
    End Sub

    ''' <summary>
    ''' Empties the submenu column and leaves only a hint label; layout is suspended so the clear
    ''' and the add are laid out once.
    ''' </summary>
    Private Sub LimpiarPanelSubmenu()
        If Me._hostSubmenu Is Nothing Then Return
        Me._hostSubmenu.SuspendLayout()
        Funciones.LimpiarYLiberarControles(Me._hostSubmenu)
        Dim placeholder = New Label() With {.Text = "Seleccione un apartado del menú para ver sus opciones.", .ForeColor = SolvirelUi.TextoMuted, .Font = SolvirelUi.FuenteUi(9.5F, False), .Dock = DockStyle.Top, .Height = 40, .Padding = New Padding(8, 12, 8, 0), .AutoSize = False}
        Me._hostSubmenu.Controls.Add(placeholder)
        Me._hostSubmenu.ResumeLayout(True)
    End Sub

    ''' <summary>
    ''' Rebuilds the shortcuts column as a wrapping flow of module cards. Each card passes through
    ''' the permission check, and the panel is kept in _homeTarjetasWrap for the accent refresh.
    ''' </summary>
    Private Sub MostrarAtajosHome()
        If Me._hostAtajos Is Nothing Then Return
        Me._hostAtajos.SuspendLayout()
        Funciones.LimpiarYLiberarControles(Me._hostAtajos)
        ' The stored reference is cleared while the column is rebuilt and set to the new panel
        ' only once it is filled.
        Me._homeTarjetasWrap = Nothing
        Dim wrap = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .FlowDirection = FlowDirection.LeftToRight, .Padding = New Padding(8), .BackColor = SolvirelUi.FondoClaro, .Name = "flpHomeTarjetas"}
        AgregarTarjetaModuloSiPermiso(wrap, "Marcaje END", "Calidad END", "marcaje")
        AgregarTarjetaModuloSiPermiso(wrap, "Alcance END", "Calidad END", "alcance")
        AgregarTarjetaModuloSiPermiso(wrap, "Configuración uniones", "Calidad END", "config_uniones_inc")
        AgregarTarjetaModuloSiPermiso(wrap, "Ensayos", "Calidad END", "ensayos")
        AgregarTarjetaModuloSiPermiso(wrap, "Homologación soldadores", "Calidad END", "homolog")
        AgregarTarjetaModuloSiPermiso(wrap, "Rechazos soldadores", "Calidad END", "rechazos_soldadores")
        AgregarTarjetaModuloSiPermiso(wrap, "Test Pack", "Circuitos", "test_pack")
        AgregarTarjetaModuloSiPermiso(wrap, "LorneRel import", "Consultas", "lornerel")
        AgregarTarjetaModuloSiPermiso(wrap, "Checklist bridas", "Materiales", "bridas")
        AgregarTarjetaModuloSiPermiso(wrap, "Control materiales", "Materiales", "materiales")
        AgregarTarjetaModuloSiPermiso(wrap, "Configurar asunto", "Proyecto", "config")
        ' If no card passed the permission check, a message label is shown instead of an empty
        ' panel.
        If wrap.Controls.Count = 0 Then
            Dim lblVacio = New Label() With {.Text = "No hay accesos directos disponibles con sus permisos.", .ForeColor = SolvirelUi.TextoMuted, .Font = SolvirelUi.FuenteUi(9.5F, False), .AutoSize = True, .Margin = New Padding(8, 12, 8, 0)}
            wrap.Controls.Add(lblVacio)
        End If
        Me._homeTarjetasWrap = wrap
        Me._hostAtajos.Controls.Add(wrap)
        Me._hostAtajos.ResumeLayout(True)
        ' Accents are applied after layout resumes, and then the accent timer is ensured.
        ActualizarAcentosHomeTarjetas()
        AsegurarTimerAcentosHome()
    End Sub

    ''' <summary>
    ''' Adds a card only when PuedeVerClaveRail accepts its key; the same key is then passed to
    ''' AgregarTarjetaModulo.
    ''' </summary>
    Private Sub AgregarTarjetaModuloSiPermiso(host As FlowLayoutPanel, acceso As String, grupo As String, clave As String)
        If Not PuedeVerClaveRail(clave) Then Return
        AgregarTarjetaModulo(host, acceso, grupo, clave)
    End Sub

End Class
