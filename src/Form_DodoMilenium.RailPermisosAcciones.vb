' Builds and drives the form's navigation rail, where each item pairs a display text (Item1) with
' a key (Item2). A key maps to a permission slug, and items the user may not see are filtered out.
' The visible items become flat buttons laid out in titled sections. A click sends the key through
' a visibility check, a project (asunto) check and a dispatch to the matching form or panel. The
' file also builds the "Mi actividad · Tareas pendientes" panel inside the shared submenu host: a
' filter bar, a calendar with a check box, a task grid and an action bar.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Windows.Forms

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Maps a rail key to the permission slug that gates it. An empty string means no permission is
    ''' needed, which is the case only for "inicio". Nothing means the key is unknown, and it is
    ''' then never shown or run. Several keys share a slug: for example, "marcaje" and
    ''' "lornerel_cred" both need the marcaje permission.
    ''' </summary>
    Private Shared Function PermisoSlugPorClaveRail(ByVal clave As String) As String
        ' A null key becomes "" and the key is trimmed and lowercased, so " Marcaje " matches
        ' "marcaje". This normalisation happens only here; the other methods compare the raw key.
        Select Case (If(clave, "")).Trim().ToLowerInvariant()
            Case "inicio" : Return ""
            Case "mi_log", "mi_tareas", "mi_chat" : Return SlugPermisoMiActividad
            Case "prod_wm", "uniones" : Return "acceso_form_uniones_incompletas"
            Case "prod_equipos" : Return "acceso_form_produccion_equipos"
            Case "desglose" : Return "acceso_form_desgloseproduccioninversiones"
            Case "resumen_prod" : Return "acceso_form_resumen_produccion"
            Case "marcaje", "lornerel_cred" : Return "acceso_form_porcentajeend_marcaje"
            Case "alcance" : Return "acceso_form_porcentajeend_alcance"
            Case "config_uniones", "config_uniones_inc" : Return "acceso_form_porcentajeend_config_uniones"
            Case "ensayos" : Return "acceso_form_ensayos"
            Case "homolog" : Return "acceso_form_homologacionsoldadoresform"
            Case "rechazos_soldadores" : Return "acceso_form_rechazos_soldadores"
            Case "lornerel_encolar", "lornerel_robot_install" : Return "acceso_form_lornerel_encolar_informes"
            Case "lornerel_crear_uniones" : Return "acceso_form_lornerel_crear_uniones"
            Case "informe_visual_remesa" : Return "acceso_form_informe_visual_remesa"
            Case "nde_field" : Return "acceso_form_nde_field"
            Case "test_pack" : Return "acceso_form_gestion_circuitos"
            Case "materiales" : Return "acceso_form_control_materiales"
            Case "bridas" : Return "acceso_form_check_list_bridas"
            Case "soportes" : Return "acceso_form_gestion_soportes"
            Case "consultas" : Return "acceso_form_mandos_consultas"
            Case "telemetria" : Return "acceso_form_telemetria_consulta"
            Case "lornerel" : Return "acceso_form_lornerel_resumenimportacionform"
            Case "config" : Return "acceso_form_configurar_asunto"
            Case "ot" : Return "acceso_form_configurar_ot"
            Case "horas" : Return "acceso_form_horasempleados"
            Case "crono" : Return "acceso_form_cronograma"
            ' Returning Nothing, not "", keeps unknown keys apart from the one key that needs no
            ' permission.
            Case Else : Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Decides whether a key's button is shown, and is checked again at click time. "telemetria"
    ''' and "consultas" are resolved before the slug lookup, so their slug entries play no part
    ''' here. "consultas" is visible if the user has any mandos query or is an administrator.
    ''' </summary>
    Private Function PuedeVerClaveRail(ByVal clave As String) As Boolean
        If String.IsNullOrWhiteSpace(clave) Then Return False
        If String.Equals(clave, "inicio", StringComparison.OrdinalIgnoreCase) Then Return True
        If String.Equals(clave, "telemetria", StringComparison.OrdinalIgnoreCase) Then Return EsUsuarioConsultaTelemetria()
        If String.Equals(clave, "consultas", StringComparison.OrdinalIgnoreCase) Then Return TieneAlgunaConsultaMandos() OrElse _authEsAdministrador

        Dim slug As String = PermisoSlugPorClaveRail(clave)
        ' Unknown key (Nothing) is hidden, an empty slug is always allowed, and any other slug is
        ' decided by PermissionGuard against the loaded _permisos.
        If slug Is Nothing Then Return False
        If slug.Length = 0 Then Return True
        Return PermissionGuard.TienePermiso(_permisos, slug)
    End Function

    ''' <summary>
    ''' Always returns a new array, never Nothing, and keeps the input order. Null entries are
    ''' dropped. For example, [("Inicio","inicio"),("X","foo")] yields only the Inicio item, because
    ''' "foo" maps to Nothing.
    ''' </summary>
    Private Function FiltrarItemsRail(ByVal items As Tuple(Of String, String)()) As Tuple(Of String, String)()
        If items Is Nothing OrElse items.Length = 0 Then Return New Tuple(Of String, String)() {}
        Dim res As New List(Of Tuple(Of String, String))()
        For Each it In items
            If it Is Nothing Then Continue For
            If PuedeVerClaveRail(it.Item2) Then res.Add(it)
        Next
        Return res.ToArray()
    End Function

    ''' <summary>
    ''' Lays out one section from vertical offset y and returns the offset for the next section.
    ''' With null or empty items nothing is added, not even the title, and y comes back unchanged.
    ''' Example: y=0 with 3 items puts the title at 0 and buttons at 22, 54 and 86, then returns
    ''' 86+32+10 = 128.
    ''' </summary>
    Private Function AgregarSeccionRail(ByVal contenedor As Panel, ByVal y As Integer, ByVal titulo As String, ByVal items As Tuple(Of String, String)()) As Integer
        If items Is Nothing OrElse items.Length = 0 Then Return y

        Dim lblSeccion As New Label() With {
            .Text = titulo.ToUpperInvariant(),
            .ForeColor = SolvirelUi.Rojo,
            .Font = SolvirelUi.FuenteUi(8.0F, True),
            .Location = New Point(8, y),
            .AutoSize = True
        }
        contenedor.Controls.Add(lblSeccion)
        y += 22

        For Each item In items
            ' Width is at least 180 even in a narrower container, and the right anchor stretches
            ' the button when the rail widens. The key travels in Tag, not in the text.
            Dim btn As New Button() With {
                .Text = "  " & item.Item1,
                .Tag = item.Item2,
                .FlatStyle = FlatStyle.Flat,
                .TextAlign = ContentAlignment.MiddleLeft,
                .ForeColor = SolvirelUi.Azul,
                .BackColor = SolvirelUi.FondoRail,
                .Font = SolvirelUi.FuenteUi(9.0F, False),
                .Size = New Size(Math.Max(180, contenedor.ClientSize.Width - 16), 30),
                .Location = New Point(6, y),
                .Cursor = Cursors.Hand,
                .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            }
            btn.FlatAppearance.BorderSize = 0
            btn.FlatAppearance.MouseOverBackColor = SolvirelUi.FondoHoverClaro
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(255, 235, 238)
            ' Every rail button shares this handler; the key in Tag tells them apart.
            AddHandler btn.Click, AddressOf OnRailItemClick
            contenedor.Controls.Add(btn)
            y += 32
        Next

        y += 10
        Return y
    End Function

    Private Sub OnRailItemClick(sender As Object, e As EventArgs)
        Dim btn = TryCast(sender, Button)
        If btn Is Nothing OrElse btn.Tag Is Nothing Then Return
        ' Buttons without a Tag are ignored, and the Tag is turned into the key string with the
        ' invariant culture.
        EjecutarAccionRail(Convert.ToString(btn.Tag, System.Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>
    ''' Runs a rail key: "inicio" goes home at once, then come the visibility check, the project
    ''' check and the dispatch. ActualizarAcentosHomeTarjetas and AsegurarTimerAcentosHome run after
    ''' every dispatched key.
    ''' </summary>
    Private Sub EjecutarAccionRail(ByVal clave As String)
        If String.Equals(clave, "inicio", StringComparison.OrdinalIgnoreCase) Then
            MostrarHomeModulos()
            Return
        End If

        ' For a hidden key that has a slug, ValidarPermisoFormulario is called with that slug and
        ' the method stops. Hidden keys without a slug, unknown or blank, return silently.
        If Not PuedeVerClaveRail(clave) Then
            Dim slugR As String = PermisoSlugPorClaveRail(clave)
            If Not String.IsNullOrEmpty(slugR) Then
                ValidarPermisoFormulario(slugR)
                Return
            End If
            If String.Equals(clave, "telemetria", StringComparison.OrdinalIgnoreCase) Then
                ValidarPermisoFormulario("acceso_form_telemetria_consulta")
                Return
            End If
            Return
        End If

        ' "consultas" returns before the project check below, so it opens even with no asunto.
        If String.Equals(clave, "consultas", StringComparison.OrdinalIgnoreCase) Then
            MostrarPanelConsultasMandos()
            Return
        End If

        ' Modules need a selected project (asunto > 0). Only config and the two LorneRel setup
        ' keys may open without one. Consultas has already returned above, so it also opens with
        ' no project.
        If Not IsNumeric(_asunto) OrElse _asunto <= 0 Then
            If clave <> "config" AndAlso clave <> "lornerel_cred" AndAlso clave <> "lornerel_robot_install" Then
                MessageBox.Show(Me, "Seleccione un asunto válido antes de abrir este módulo.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
        End If

        ' Runs before any module is opened. The Select Case that follows matches the raw key
        ' exactly.
        AsegurarAtajosHome()
        Select Case clave
            Case "mi_log", "mi_tareas", "mi_chat"
                ' The Mi actividad keys check their shared slug again through
                ' ValidarPermisoFormulario before a panel is built. If that check fails, the home
                ' accent updates after the Select are skipped too.
                If Not ValidarPermisoFormulario(SlugPermisoMiActividad) Then Exit Sub
                Select Case clave
                    Case "mi_log" : MostrarPanelMiActividadLog()
                    Case "mi_tareas" : MostrarPanelMiActividadTareas()
                    Case Else : MostrarPanelMiActividadChat()
                End Select
            Case "marcaje" : Abrir_form_pe_end_marcaje()
            Case "alcance" : Abrir_form_pe_end_alcance()
            ' The Boolean alone tells "config_uniones" (False) from "config_uniones_inc" (True);
            ' both open the same form.
            Case "config_uniones" : Abrir_form_pe_end_config_uniones(False)
            Case "config_uniones_inc" : Abrir_form_pe_end_config_uniones(True)
            ' These handlers are called directly, with a Nothing sender and empty event args.
            Case "ensayos" : abrir_ensayar_union(Nothing, EventArgs.Empty)
            Case "homolog" : Abrir_form_homologacion_soldadores(Nothing, EventArgs.Empty)
            Case "rechazos_soldadores" : Abrir_form_rechazos_soldadores()
            Case "lornerel_cred" : Abrir_form_lornerel_credenciales()
            Case "lornerel_encolar" : Abrir_form_lornerel_encolar_informes()
            Case "lornerel_crear_uniones" : Abrir_form_lornerel_crear_uniones()
            Case "informe_visual_remesa" : Abrir_form_informe_visual_remesa()
            Case "nde_field" : Abrir_form_nde_field()
            Case "lornerel_robot_install" : Abrir_form_lornerel_robot_install()
            Case "lornerel" : Abrir_form_lornerel_importacion()
            Case "uniones" : Abrir_form_uniones_incompletas()
            Case "prod_equipos" : Abrir_form_produccion_equipos()
            Case "desglose" : Abrir_form_desglose_produccion_inversiones()
            Case "resumen_prod" : Abrir_form_resumen_produccion()
            Case "test_pack" : Abrir_form_gestion_circuitos()
            Case "materiales" : Abrir_form_control_materiales()
            Case "bridas" : Abrir_form_check_list_bridadas()
            Case "soportes" : Abrir_form_gestion_soportes()
            Case "telemetria" : Ejecutar_mando_consulta_50(Nothing, Nothing)
            Case "config" : Abrir_form_Configurar_Asunto()
            Case "ot" : Abrir_form_nueva_ot()
            Case "horas" : Abrir_form_HorasEmpleados()
            Case "crono" : Abrir_form_cronograma()
            ' "prod_wm" and "uniones" open the same form and share one slug.
            Case "prod_wm" : Abrir_form_uniones_incompletas()
        End Select
        ActualizarAcentosHomeTarjetas()
        AsegurarTimerAcentosHome()
    End Sub

    ''' <summary>
    ''' Returns silently if there is no host. It repeats the asunto check so the rule holds for any
    ''' caller, not only the rail.
    ''' </summary>
    Private Sub MostrarPanelMiActividadTareas()
        If _hostSubmenu Is Nothing Then Return
        If Not IsNumeric(_asunto) OrElse _asunto <= 0 Then
            MessageBox.Show(Me, "Seleccione un asunto antes de abrir las tareas pendientes.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' _moduloActual and the header label are set before the panel is rebuilt.
        _moduloActual = "mi_tareas"
        If _lblModuloActivo IsNot Nothing Then _lblModuloActivo.Text = "Mi actividad · Tareas pendientes"
        AsegurarAtajosHome()

        ' Layout stays suspended while the old host content is cleared and released and the new
        ' tree is added. Without the clearing, each visit would stack another panel. Layout
        ' resumes at the end of the build.
        _hostSubmenu.SuspendLayout()
        Funciones.LimpiarYLiberarControles(_hostSubmenu)

        ' Three rows: a 34 px filter bar, the calendar and grid area filling the rest, and a 38 px
        ' action bar.
        Dim root As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 3,
            .BackColor = SolvirelUi.FondoClaro,
            .Padding = New Padding(8, 6, 8, 6)
        }
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 34.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))
        root.RowStyles.Add(New RowStyle(SizeType.Absolute, 38.0F))
        root.Controls.Add(ConstruirBarraFiltrosTareas(), 0, 0)

        ' FixedPanel.Panel1 keeps the calendar side's width fixed when the form resizes, so only
        ' the grid grows.
        Dim split As New SplitContainer() With {
            .Dock = DockStyle.Fill,
            .Orientation = Orientation.Vertical,
            .FixedPanel = FixedPanel.Panel1
        }

        ' Panel 1: calendario + chk
        _calTareas = New MonthCalendar() With {
            .MaxSelectionCount = 1,
            .ShowTodayCircle = True,
            .Margin = New Padding(4)
        }
        ' MaxSelectionCount = 1 means each DateSelected event carries a single day.
        AddHandler _calTareas.DateSelected, AddressOf OnTareasDiaSeleccionado
        Dim pnlLeft As New Panel() With {.Dock = DockStyle.Fill, .BackColor = SolvirelUi.FondoClaro}
        pnlLeft.Controls.Add(_calTareas)
        _chkTareasTodas = New CheckBox() With {
            .Text = "Ver todas (sin filtrar por día)",
            .Dock = DockStyle.Bottom,
            .Height = 26,
            .Checked = True,
            .ForeColor = SolvirelUi.Azul
        }
        ' The check box starts checked, and any change reloads the task list.
        AddHandler _chkTareasTodas.CheckedChanged, Sub(s, ev) RecargarTareasMiActividad()
        pnlLeft.Controls.Add(_chkTareasTodas)
        split.Panel1.Controls.Add(pnlLeft)

        ' Panel 2: la rejilla
        _dgvTareas = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .ReadOnly = True,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .RowHeadersVisible = False,
            .MultiSelect = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells,
            .BackgroundColor = Color.White,
            .AllowUserToResizeRows = False
        }
        ' Columns go in display order; "estado" has an empty header.
        AgregarColumnaTareas("estado", "")
        AgregarColumnaTareas("fecha", "Para el día")
        AgregarColumnaTareas("prioridad", "Prior.")
        AgregarColumnaTareas("referencia", "Referencia")
        AgregarColumnaTareas("texto", "Tarea")
        AgregarColumnaTareas("asignado", "Asignada a")
        ' The hidden id_tarea column keeps each row's task id without showing it.
        _dgvTareas.Columns.Add(New DataGridViewTextBoxColumn() With {.Name = "id_tarea", .Visible = False})
        ' Double-clicking a cell goes to OnTareaEditarDobleClic, and each cell's display goes
        ' through OnTareasCellFormatting.
        AddHandler _dgvTareas.CellDoubleClick, AddressOf OnTareaEditarDobleClic
        AddHandler _dgvTareas.CellFormatting, AddressOf OnTareasCellFormatting
        split.Panel2.Controls.Add(_dgvTareas)

        root.Controls.Add(split, 0, 1)
        root.Controls.Add(ConstruirBarraAccionesTareas(), 0, 2)

        _hostSubmenu.Controls.Add(root)
        _hostSubmenu.ResumeLayout(True)
        Try
            ' SplitterDistance is set only after docking and layout, when the split has its real
            ' width. The width guard and the empty Catch cover sizes where SplitContainer rejects
            ' a distance of 236.
            If split.Width > 300 Then split.SplitterDistance = 236
        Catch
        End Try
        ' Loading runs last, once the calendar, check box and grid fields have all been assigned.
        RecargarTareasMiActividad()
    End Sub

    ' --- Subpanel Tareas (rejilla) ---
End Class
