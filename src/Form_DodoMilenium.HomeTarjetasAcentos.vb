' Builds the home screen's module cards and the "Consultas · Mandos" button panel, and colours
' each card red while the form that belongs to its rail key is open and blue otherwise. Rail keys
' are the shared thread: NombreFormularioPorClaveRail maps a key to a form name,
' FormularioAbiertoPorNombre looks for that name among the open forms, and both the card Paint
' handler and the periodic accent refresh rely on that answer. A WinForms timer re-checks open
' forms every 1.5 seconds while the cards exist. RefrescarMenusShellPorPermisos rebuilds the rail
' and the current view after a permission change, using _moduloActual to decide which view to
' restore.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Partial Public Class Form_DodoMilenium
    Inherits Form

    Friend Sub RefrescarMenusShellPorPermisos()
        ' Until the shell is ready there is nothing to rebuild, so permission changes made earlier
        ' are ignored here.
        If Not _shellListo Then Return
        If _railScroll IsNot Nothing AndAlso Not _railScroll.IsDisposed Then
            ConstruirItemsRail(_railScroll)
        End If
        ' After a permission change the home cards are rebuilt, and the query panel is shown again
        ' only if "consultas" is still allowed. Otherwise the view falls back to the home cards.
        If String.Equals(_moduloActual, "consultas", StringComparison.OrdinalIgnoreCase) Then
            ' In this single-line If, the colon makes both calls run when the key is allowed: the
            ' home cards are ensured first, then the query panel is rebuilt inside _hostSubmenu.
            If PuedeVerClaveRail("consultas") Then MostrarAtajosHome() : MostrarPanelConsultasMandos() Else MostrarHomeModulos()
        Else
            MostrarHomeModulos()
        End If
    End Sub

    Private Sub AsegurarAtajosHome()
        ' The cards are reused only when the wrapper still exists and still sits inside
        ' _hostAtajos. In that case the accents are refreshed and the timer restarted instead of
        ' rebuilding every card.
        If _homeTarjetasWrap IsNot Nothing AndAlso Not _homeTarjetasWrap.IsDisposed AndAlso _hostAtajos IsNot Nothing AndAlso ReferenceEquals(_homeTarjetasWrap.Parent, _hostAtajos) Then
            ActualizarAcentosHomeTarjetas()
            AsegurarTimerAcentosHome()
            Return
        End If
        ' Any other state, such as no wrapper, a disposed one or one parented elsewhere, rebuilds
        ' the home shortcuts from scratch.
        MostrarAtajosHome()
    End Sub

    Private Shared Function NombreFormularioPorClaveRail(clave As String) As String
        ' Keys with no case here, such as "inicio" or "prod_wm", return Nothing, so their cards
        ' never count as open and stay blue. "config_uniones" and "config_uniones_inc" share one
        ' form name.
        Select Case clave
            Case "marcaje" : Return "PorcentajeEnd_Marcaje"
            Case "alcance" : Return "PorcentajeEnd_Alcance"
            Case "config_uniones", "config_uniones_inc" : Return "PorcentajeEnd_ConfigUniones"
            Case "ensayos" : Return "Ensayos"
            Case "lornerel" : Return "LorneRel_ResumenImportacionForm"
            Case "lornerel_encolar" : Return "LorneRel_ColaSubidaForm"
            Case "lornerel_crear_uniones" : Return "LorneRel_ColaUnionForm"
            Case "informe_visual_remesa" : Return "InformeVisualRemesaForm"
            Case "rechazos_soldadores" : Return "RechazosSoldadoresForm"
            Case "nde_field" : Return "NdeFieldForm"
            Case "uniones" : Return "Uniones_incompletas"
            Case "bridas" : Return "Check_list_bridas"
            Case "materiales" : Return "Control_Materiales_Panel"
            Case "homolog" : Return "HomologacionSoldadoresForm"
            Case "soportes" : Return "Gestion_Soportes"
            Case "test_pack" : Return "Gestion_Circuitos"
            Case "config" : Return "Configurar_Asunto"
            Case Else : Return Nothing
        End Select
    End Function

    Private Shared Function FormularioAbiertoPorClaveRail(clave As String) As Boolean
        Return FormularioAbiertoPorNombre(NombreFormularioPorClaveRail(clave))
    End Function

    Private Shared Function FormularioAbiertoPorNombre(nombreFormulario As String) As Boolean
        ' A null or empty name can never match, which covers every rail key with no mapped form.
        If String.IsNullOrEmpty(nombreFormulario) Then Return False
        Dim listaFormularios As New List(Of Form)()
        ' Application.OpenForms is copied into a list first, so the matching loop does not walk
        ' the live collection. If enumerating the collection throws, for instance because a form
        ' opens or closes during the loop, the form is reported as not open rather than failing
        ' the caller.
        Try
            For Each formularioAbierto As Form In Application.OpenForms
                listaFormularios.Add(formularioAbierto)
            Next
        Catch
            Return False
        End Try
        For Each formularioAbierto As Form In listaFormularios
            If formularioAbierto Is Nothing OrElse formularioAbierto.IsDisposed Then Continue For
            ' A form matches on either its Name or its runtime type name, both compared without
            ' case. For example, a form of type NdeFieldForm counts as open for key "nde_field"
            ' even if its Name was changed.
            If String.Equals(formularioAbierto.Name, nombreFormulario, StringComparison.OrdinalIgnoreCase) Then Return True
            If String.Equals(formularioAbierto.GetType().Name, nombreFormulario, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    Private Sub AsegurarTimerAcentosHome()
        ' The timer and its Tick handler are created only once. Later calls just re-enable it, so
        ' repeated calls never subscribe the handler twice.
        If _timerAcentosHome Is Nothing Then
            _timerAcentosHome = New Timer() With {.Interval = 1500}
            AddHandler _timerAcentosHome.Tick, AddressOf TimerAcentosHome_Tick
        End If
        _timerAcentosHome.Enabled = True
    End Sub

    Private Sub DetenerTimerAcentosHome()
        If _timerAcentosHome IsNot Nothing Then _timerAcentosHome.Enabled = False
    End Sub

    Private Sub TimerAcentosHome_Tick(sender As Object, e As EventArgs)
        ' When the card wrapper is gone, the timer switches itself off instead of polling for
        ' cards that no longer exist.
        If _homeTarjetasWrap Is Nothing OrElse _homeTarjetasWrap.IsDisposed Then
            DetenerTimerAcentosHome()
            Return
        End If
        ActualizarAcentosHomeTarjetas()
    End Sub

    Private Sub ActualizarAcentosHomeTarjetas()
        If _homeTarjetasWrap Is Nothing OrElse _homeTarjetasWrap.IsDisposed Then Return
        ' Only Panels whose Tag holds a TarjetaHomeInfo with a key are treated as cards, so other
        ' children of the wrapper are skipped.
        For Each ctrl As Control In _homeTarjetasWrap.Controls
            Dim tarjeta = TryCast(ctrl, Panel)
            If tarjeta Is Nothing Then Continue For
            Dim info = TryCast(tarjeta.Tag, TarjetaHomeInfo)
            If info Is Nothing OrElse String.IsNullOrEmpty(info.Clave) Then Continue For
            Dim colorAcento = If(FormularioAbiertoPorClaveRail(info.Clave), SolvirelUi.Rojo, SolvirelUi.Azul)
            If info.LblAcceso IsNot Nothing AndAlso Not info.LblAcceso.IsDisposed Then
                info.LblAcceso.ForeColor = colorAcento
            End If
            ' The label colour is set directly, but the left bar and border are drawn in the Paint
            ' handler. Invalidate makes the panel repaint them with the same open/closed state.
            tarjeta.Invalidate()
        Next
    End Sub

    Private Sub MostrarPanelConsultasMandos()
        If _hostSubmenu Is Nothing Then Return
        ' With no query allowed at all, a user who is not a real admin (who keeps «Simular permisos»)
        ' is told and sent back home. No empty panel is shown.
        If Not TieneAlgunaConsultaMandos() AndAlso Not _authEsAdministrador Then
            MessageBox.Show(Me, "No tiene permiso para consultas Mandos en este entorno.", "Autenticación", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            MostrarHomeModulos()
            Return
        End If
        ' _moduloActual is set before the panel is built, so a later
        ' RefrescarMenusShellPorPermisos knows to restore this view.
        _moduloActual = "consultas"
        If _lblModuloActivo IsNot Nothing Then _lblModuloActivo.Text = "Consultas · Mandos"
        AsegurarAtajosHome()
        ' Layout is suspended while the host is emptied and refilled, and resumed with a full
        ' layout pass once the new FlowLayoutPanel has been added.
        _hostSubmenu.SuspendLayout()
        Funciones.LimpiarYLiberarControles(_hostSubmenu)
        Dim flp As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .WrapContents = True, .Padding = New Padding(8), .BackColor = SolvirelUi.FondoClaro, .Name = "flpConsultasMandos"}
        ' Each entry pairs a button caption with a query id. Id 12 is not in the list, and
        ' DispararMandoConsulta has no case for it either.
        Dim defs As Tuple(Of String, Integer)() = {
            Tuple.Create("Pendiente LorneRel", 1),
            Tuple.Create("Producción total", 2),
            Tuple.Create("Pendientes soldar", 3),
            Tuple.Create("WDUMP soldado sin BD", 4),
            Tuple.Create("BD prod. sin WDUMP", 5),
            Tuple.Create("Panel resumen", 6),
            Tuple.Create("WDUMP caract. sin BD", 7),
            Tuple.Create("Resumen áreas", 8),
            Tuple.Create("BD sold., EP sin Weld", 9),
            Tuple.Create("Producción bridadas", 10),
            Tuple.Create("END sin producción", 11),
            Tuple.Create("Backlog END", 13)
        }
        For Each d In defs
            Dim nId = d.Item2
            ' Only queries the user holds permission for get a button, so the panel can contain
            ' anywhere from none to all twelve.
            If Not TienePermisoMandoConsulta(nId) Then Continue For
            Dim b As New Button() With {.Text = d.Item1, .Tag = nId, .Size = New Size(220, 64), .Margin = New Padding(8), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = SolvirelUi.Azul, .Font = SolvirelUi.FuenteUi(9.5F, True), .Cursor = Cursors.Hand}
            b.FlatAppearance.BorderColor = SolvirelUi.Azul
            b.FlatAppearance.BorderSize = 1
            b.FlatAppearance.MouseOverBackColor = SolvirelUi.FondoHoverClaro
            AddHandler b.Click, Sub(s, ev)
                                    ' The id is read back from the clicked button's Tag and not
                                    ' from the loop variable, so each handler fires its own query.
                                    Dim q As Integer = CInt(CType(s, Button).Tag)
                                    DispararMandoConsulta(q)
                                End Sub
            flp.Controls.Add(b)
        Next
        If _authEsAdministrador Then
            Dim bSim As New Button() With {.Text = "Simular permisos", .Size = New Size(220, 64), .Margin = New Padding(8), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = SolvirelUi.Rojo, .Font = SolvirelUi.FuenteUi(9.5F, True), .Cursor = Cursors.Hand}
            bSim.FlatAppearance.BorderColor = SolvirelUi.Rojo
            ' «Simular permisos» appears only for administrators and runs query 49 directly,
            ' without going through DispararMandoConsulta.
            AddHandler bSim.Click, Sub(s, ev) Ejecutar_mando_consulta_49(Nothing, Nothing)
            flp.Controls.Add(bSim)
        End If
        ' The telemetry button depends on EsUsuarioConsultaTelemetria, not on the numbered
        ' permissions, and runs query 50.
        If EsUsuarioConsultaTelemetria() Then
            Dim bTel As New Button() With {.Text = "Telemetría UI", .Size = New Size(220, 64), .Margin = New Padding(8), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = SolvirelUi.Azul, .Font = SolvirelUi.FuenteUi(9.5F, True), .Cursor = Cursors.Hand}
            bTel.FlatAppearance.BorderColor = SolvirelUi.Azul
            bTel.FlatAppearance.MouseOverBackColor = SolvirelUi.FondoHoverClaro
            AddHandler bTel.Click, Sub(s, ev) Ejecutar_mando_consulta_50(Nothing, Nothing)
            flp.Controls.Add(bTel)
        End If
        _hostSubmenu.Controls.Add(flp)
        _hostSubmenu.ResumeLayout(True)
    End Sub

    Private Sub DispararMandoConsulta(n As Integer)
        ' Any id without a case here, such as 12, does nothing.
        Select Case n
            Case 1 : Ejecutar_mando_consulta_1(Nothing, Nothing)
            Case 2 : Ejecutar_mando_consulta_2(Nothing, Nothing)
            Case 3 : Ejecutar_mando_consulta_3(Nothing, Nothing)
            Case 4 : Ejecutar_mando_consulta_4(Nothing, Nothing)
            Case 5 : Ejecutar_mando_consulta_5(Nothing, Nothing)
            Case 6 : Ejecutar_mando_consulta_6(Nothing, Nothing)
            Case 7 : Ejecutar_mando_consulta_7(Nothing, Nothing)
            Case 8 : Ejecutar_mando_consulta_8(Nothing, Nothing)
            Case 9 : Ejecutar_mando_consulta_9(Nothing, Nothing)
            Case 10 : Ejecutar_mando_consulta_10(Nothing, Nothing)
            Case 11 : Ejecutar_mando_consulta_11(Nothing, Nothing)
            Case 13 : Ejecutar_mando_consulta_13(Nothing, Nothing)
        End Select
    End Sub

    Private Function CodAsuntoParaUi() As String
        ' With no asunto selected (zero or negative), the code is empty and none of the lookups
        ' below run.
        If _asunto <= 0 Then Return ""
        Dim r = If(tb_asunto IsNot Nothing, tb_asunto.Text, "").Trim()
        ' The first source is the text box. Whatever follows the first ")" is taken as the code.
        ' For example, "(42) ABC-1" gives idx 3 and returns "ABC-1".
        If r.Contains("(") AndAlso r.Contains(")") Then
            Dim idx = r.IndexOf(")"c)
            If idx >= 0 AndAlso idx + 1 < r.Length Then
                Dim post = r.Substring(idx + 1).Trim()
                If Not String.IsNullOrEmpty(post) Then Return post
            End If
        End If
        Dim prefix = "(" & _asunto.ToString(CultureInfo.InvariantCulture) & ") "
        If todos_datos IsNot Nothing Then
            For Each y In todos_datos
                If y IsNot Nothing AndAlso y.StartsWith(prefix, StringComparison.Ordinal) Then
                    Dim rest = y.Substring(prefix.Length).Trim()
                    If Not String.IsNullOrEmpty(rest) Then Return rest
                End If
            Next
        End If
        ' The third source is the asunto name read from the database. Any exception is swallowed
        ' so the header can still fall back to the bare id, for example "42".
        Try
            Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
            Dim t = f.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto.ToString(CultureInfo.InvariantCulture) & " LIMIT 1", "asunto")
            If Not String.IsNullOrWhiteSpace(t) Then Return t.Trim()
        Catch
        End Try
        Return _asunto.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Estado en cabecera (solo inicio).</summary>
    Private Function TextoCabeceraHomeInicio() As String
        ' For example, a selected asunto whose code resolves to "ABC-1" produces the header
        ' "Asunto ABC-1 · Inicio".
        If _asunto <= 0 Then Return "Inicio · seleccione un asunto"
        Dim cab = CodAsuntoParaUi()
        Return "Asunto " & cab & " · Inicio"
    End Function

    Private Sub AgregarTarjetaModulo(host As FlowLayoutPanel, acceso As String, grupo As String, clave As String)
        ' The starting colour uses the same open-form test as the timer refresh, so a new card is
        ' red at once if its form is already open.
        Dim colorActivo = If(FormularioAbiertoPorClaveRail(clave), SolvirelUi.Rojo, SolvirelUi.Azul)
        Dim pnl As New Panel() With {
            .Size = New Size(260, 88),
            .Margin = New Padding(10),
            .BackColor = Color.White,
            .Cursor = Cursors.Hand
        }
        Dim lblAcceso As New Label() With {
            .Text = acceso,
            .Font = SolvirelUi.FuenteUi(12.0F, True),
            .ForeColor = colorActivo,
            .BackColor = Color.Transparent,
            .Location = New Point(18, 22),
            .MaximumSize = New Size(220, 40),
            .AutoSize = True
        }
        Dim lblGrupo As New Label() With {
            .Text = grupo,
            .Font = SolvirelUi.FuenteUi(8.5F, False),
            .ForeColor = SolvirelUi.TextoMuted,
            .BackColor = Color.Transparent,
            .Location = New Point(18, 54),
            .MaximumSize = New Size(220, 24),
            .AutoSize = True
        }
        ' The Tag links the card to its rail key and its title label.
        ' ActualizarAcentosHomeTarjetas and the Paint handler both read it, so every card must set
        ' it.
        pnl.Tag = New TarjetaHomeInfo() With {.Clave = clave, .LblAcceso = lblAcceso}
        pnl.Controls.Add(lblAcceso)
        pnl.Controls.Add(lblGrupo)
        AddHandler pnl.Paint, Sub(s, ev)
                                  Dim pnlPaint = CType(s, Panel)
                                  Dim infoPaint = TryCast(pnlPaint.Tag, TarjetaHomeInfo)
                                  ' The open state is worked out again on every paint instead of
                                  ' being stored. A null Tag gives a null key, which maps to no
                                  ' form and paints as closed.
                                  Dim activoPaint = FormularioAbiertoPorClaveRail(infoPaint?.Clave)
                                  Dim accentPaint = If(activoPaint, SolvirelUi.Rojo, SolvirelUi.Azul)
                                  Using bar = New SolidBrush(accentPaint)
                                      ' The accent is a 6-pixel bar down the left edge. An open
                                      ' form also gets a 2-pixel red border; otherwise the border
                                      ' is 1 pixel in BordeSuave.
                                      ev.Graphics.FillRectangle(bar, 0, 0, 6, pnlPaint.Height)
                                  End Using
                                  Dim borderColor = If(activoPaint, SolvirelUi.Rojo, SolvirelUi.BordeSuave)
                                  Using p As New Pen(borderColor, If(activoPaint, 2.0F, 1.0F))
                                      ' One pixel is subtracted from width and height so the
                                      ' rectangle's right and bottom edges fall inside the panel.
                                      ev.Graphics.DrawRectangle(p, 0, 0, pnlPaint.Width - 1, pnlPaint.Height - 1)
                                  End Using
                              End Sub
        Dim handleDemorado = Sub() EjecutarAccionRail(clave)
        ' The labels sit on top of the panel and take their own clicks, so the panel and both
        ' labels are wired to the same action for the card's key.
        AddHandler pnl.Click, Sub(s, ev) handleDemorado()
        AddHandler lblAcceso.Click, Sub(s, ev) handleDemorado()
        AddHandler lblGrupo.Click, Sub(s, ev) handleDemorado()
        host.Controls.Add(pnl)
    End Sub

    Private Sub ConstruirItemsRail(contenedor As Panel)
        ' The container is emptied before the sections are rebuilt, so repeated calls after
        ' permission changes do not stack duplicate items.
        Funciones.LimpiarYLiberarControles(contenedor)
        ' yy is the vertical position of the next section, starting 4 pixels from the top. Each
        ' AgregarSeccionRail call returns the position where the next section begins.
        Dim yy As Integer = 4
        ' Every section's items pass through FiltrarItemsRail before the section is added. Keys
        ' used here must match those in NombreFormularioPorClaveRail for the home cards to show
        ' open forms.
        yy = AgregarSeccionRail(contenedor, yy, "Inicio", FiltrarItemsRail(New Tuple(Of String, String)() {TuplaRail("Inicio módulos", "inicio")}))
        yy = AgregarSeccionRail(contenedor, yy, "Mi actividad", FiltrarItemsRail(New Tuple(Of String, String)() {TuplaRail("Actividad personal", "mi_log"), TuplaRail("Tareas pendientes", "mi_tareas"), TuplaRail("Comunicaciones internas", "mi_chat")}))
        yy = AgregarSeccionRail(contenedor, yy, "Producción WM", FiltrarItemsRail(New Tuple(Of String, String)() {
            TuplaRail("Isométricos / WM", "prod_wm"),
            TuplaRail("Uniones incompletas → Config.", "uniones"),
            TuplaRail("Producción equipos", "prod_equipos"),
            TuplaRail("Desglose producción", "desglose"),
            TuplaRail("Resumen producción", "resumen_prod")}))
        yy = AgregarSeccionRail(contenedor, yy, "Calidad END", FiltrarItemsRail(New Tuple(Of String, String)() {
            TuplaRail("Marcaje END", "marcaje"),
            TuplaRail("Alcance END", "alcance"),
            TuplaRail("Configuración uniones", "config_uniones"),
            TuplaRail("Ensayos", "ensayos"),
            TuplaRail("Homologación soldadores", "homolog"),
            TuplaRail("Rechazos soldadores", "rechazos_soldadores"),
            TuplaRail("Credenciales LorneRel…", "lornerel_cred"),
            TuplaRail("Encolar informes LorneRel…", "lornerel_encolar"),
            TuplaRail("Crear uniones LorneRel…", "lornerel_crear_uniones"),
            TuplaRail("Informes Visual por remesa…", "informe_visual_remesa"),
            TuplaRail("NDE Field (tabla cliente)", "nde_field"),
            TuplaRail("Instalar LorneRelRobot…", "lornerel_robot_install")}))
        yy = AgregarSeccionRail(contenedor, yy, "Circuitos", FiltrarItemsRail(New Tuple(Of String, String)() {TuplaRail("Test Pack", "test_pack")}))
        yy = AgregarSeccionRail(contenedor, yy, "Materiales", FiltrarItemsRail(New Tuple(Of String, String)() {TuplaRail("Control materiales", "materiales"), TuplaRail("Checklist bridas", "bridas"), TuplaRail("Gestión soportes", "soportes")}))
        yy = AgregarSeccionRail(contenedor, yy, "Consultas", FiltrarItemsRail(New Tuple(Of String, String)() {TuplaRail("Mandos", "consultas"), TuplaRail("Telemetría UI", "telemetria"), TuplaRail("LorneRel import", "lornerel")}))
        yy = AgregarSeccionRail(contenedor, yy, "Proyecto", FiltrarItemsRail(New Tuple(Of String, String)() {TuplaRail("Configurar asunto", "config"), TuplaRail("Configurar OT", "ot"), TuplaRail("Horas / partes", "horas"), TuplaRail("Cronograma", "crono")}))
    End Sub

    Private Function TuplaRail(texto As String, clave As String) As Tuple(Of String, String)
        Return Tuple.Create(texto, clave)
    End Function

End Class
