' Drives two panels of the main form. The first is a drill-down activity grid: level 0 lists
' concepts with counts, clicking a positive count loads that concept's records (level 1), and
' clicking a record whose concept has unions loads those unions (level 2). `_nivelActividad`,
' `_claveActividad` and `_tituloNivelActividad` carry the drill-down state between these steps,
' and every level is shown through `BindTablaActividad`. The second is the internal chat panel: it
' builds a split view with the conversation list and the message area, then starts a 15-second
' timer that reloads conversations while the module stays active.
Imports System.Globalization
Imports JalnoVio.SolvirelUi

Partial Public Class Form_DodoMilenium
    Inherits Form

    'ASUNTO


    Private Sub OnActividadCellClick(sender As Object, e As DataGridViewCellEventArgs)
        ' A row index of -1 is the header row, so header clicks are ignored.
        If e.RowIndex < 0 Then Return
        Dim row As DataGridViewRow = _dgvActividad.Rows(e.RowIndex)

        ' Actividad general: clic en la cifra de un concepto para ver su detalle.
        If _nivelActividad = 0 Then
            ' A missing or non-integer count reads as 0, so such rows open nothing.
            If ValorEnteroCelda(row, "n") <= 0 Then Return
            Dim clave As String = ValorTextoCelda(row, "clave")
            ' The detail title joins group and concept with " · ", and a row with an empty key
            ' does nothing.
            If clave <> "" Then MostrarDetalleActividad(clave, ValorTextoCelda(row, "grupo") & " · " & ValorTextoCelda(row, "concepto"))
        ElseIf _nivelActividad = 1 AndAlso ActividadOperativaConsultas.TieneUniones(_claveActividad) Then
            ' Detalle con uniones: desglose por unión del registro
            Dim id As Integer = ValorEnteroCelda(row, "id")

            ' The id column is hidden by `BindTablaActividad` but is still in the grid, so it can
            ' be read here, and ids of 0 or less are ignored.
            If id > 0 Then MostrarUnionesActividad(id, DescripcionFilaActividad(row))
        End If
    End Sub

    ''' <summary>
    ''' Forwards only left-button releases on the "n" column at level 0, building `CellClick`
    ''' arguments so the same drill-down logic runs.
    ''' </summary>
    Private Sub OnActividadCellMouseUp(sender As Object, e As DataGridViewCellMouseEventArgs)
        ' Con pocos datos el clic puede no llegar a la columna de la cifra; se reenvía desde MouseUp.
        If e.Button = MouseButtons.Left AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso _nivelActividad = 0 AndAlso _dgvActividad.Columns(e.ColumnIndex).Name = "n" Then OnActividadCellClick(sender, New DataGridViewCellEventArgs(e.ColumnIndex, e.RowIndex))
    End Sub

    Private Sub MostrarDetalleActividad(clave As String, titulo As String)
        ' Without a date picker the query uses today, and `.Date` drops the time part so the
        ' filter covers the whole day.
        Dim dia As DateTime = If(_dtpActividadDia Is Nothing, DateTime.Today, _dtpActividadDia.Value.Date)
        Dim dt As DataTable = Nothing

        ' The `Finally` block resets the cursor even when the query throws, and the early `Return`
        ' on error leaves the grid and the level unchanged.
        Try
            Cursor = Cursors.WaitCursor
            dt = ActividadOperativaConsultas.CargarDetalle(FuncionesMiActividad(), FiltroActividadPersonal(dia), clave)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo leer el detalle: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            Cursor = Cursors.Default
        End Try

        ' The level state changes only after a successful load, and `_claveActividad` must be set
        ' here because `MostrarUnionesActividad` and the level-1 click test both read it.
        If dt Is Nothing Then Return
        _nivelActividad = 1
        _claveActividad = clave
        _tituloNivelActividad = titulo
        BindTablaActividad(dt)
        If _btnActividadVolver IsNot Nothing Then _btnActividadVolver.Visible = True

        ' Breadcrumb such as "title  ·  12 registros", with a hint appended only when this concept
        ' has unions.
        If _lblActividadRuta IsNot Nothing Then _lblActividadRuta.Text = titulo & "  ·  " & dt.Rows.Count.ToString(CultureInfo.CurrentCulture) & " registros" & If(ActividadOperativaConsultas.TieneUniones(clave), "  ·  doble clic para ver sus uniones", "")
    End Sub

    ''' <summary>
    ''' Depends on `_claveActividad` from the preceding level-1 load, so it is only reached from
    ''' level 1.
    ''' </summary>
    Private Sub MostrarUnionesActividad(id As Integer, descripcion As String)
        Dim dt As DataTable = Nothing
        Try
            Cursor = Cursors.WaitCursor
            dt = ActividadOperativaConsultas.CargarUnionesDeRegistro(FuncionesMiActividad(), _claveActividad, id)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudieron leer las uniones: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        Finally
            Cursor = Cursors.Default
        End Try

        ' A failed or empty load returns before the level changes, so the grid stays on level 1.
        If dt Is Nothing Then Return
        _nivelActividad = 2
        BindTablaActividad(dt)
        If _btnActividadVolver IsNot Nothing Then _btnActividadVolver.Visible = True
        ' The level-1 title is kept and not overwritten, giving a two-step path such as "title  ›
        ' description  ·  5 uniones".
        If _lblActividadRuta IsNot Nothing Then _lblActividadRuta.Text = _tituloNivelActividad & "  ›  " & descripcion & "  ·  " & dt.Rows.Count.ToString(CultureInfo.CurrentCulture) & " uniones"
    End Sub

    ''' <summary>
    ''' Clearing the DataSource and the columns first drops the previous table's generated columns,
    ''' so the new table's schema alone decides the columns.
    ''' </summary>
    Private Sub BindTablaActividad(dt As DataTable)
        _dgvActividad.DataSource = Nothing
        _dgvActividad.Columns.Clear()
        _dgvActividad.DataSource = dt

        For Each c As DataGridViewColumn In _dgvActividad.Columns
            c.HeaderText = CabeceraActividad(c.Name)
            ' The id column is hidden rather than removed, because the click handler still reads
            ' it.
            If String.Equals(c.Name, "id", StringComparison.OrdinalIgnoreCase) Then c.Visible = False
        Next
        AjustarColumnasATexto(_dgvActividad)
    End Sub

    ''' <summary>
    ''' The default cap is 340 pixels per column, and the work is passed to the shared grid-style
    ''' helper.
    ''' </summary>
    Friend Shared Sub AjustarColumnasATexto(dgv As DataGridView, Optional anchoMaximo As Integer = 340)
        PorcentajeEndGridEstilo.AjustarColumnasATexto(dgv, anchoMaximo, True)
    End Sub

    ''' <summary>
    ''' Maps lower-cased column names to display headers. A null name is treated as empty for
    ''' matching, an unknown name is returned unchanged with its original casing, and "general" gets
    ''' a blank header.
    ''' </summary>
    Private Shared Function CabeceraActividad(nombre As String) As String
        Select Case If(nombre, "").ToLowerInvariant()
            Case "isometrico" : Return "Isométrico"
            Case "union_cod" : Return "Unión"
            Case "cod_end" : Return "END"
            Case "tramo" : Return "Spool"
            Case "union_es" : Return "Unión"
            Case "informe" : Return "Informe"
            Case "remesa" : Return "Remesa"
            Case "alcance" : Return "Alcance"
            Case "tecnico" : Return "Técnico"
            Case "tecnica" : Return "Técnica"
            Case "uniones" : Return "Uniones"
            Case "pdf" : Return "PDF"
            Case "hora" : Return "Hora"
            Case "estado" : Return "Estado"
            Case "resultado" : Return "Resultado subida"
            Case "intentos" : Return "Int."
            Case "fichero" : Return "Fichero"
            Case "ext" : Return "Tipo"
            Case "kb" : Return "KB"
            Case "modo" : Return "Modo"
            Case "filas" : Return "Filas"
            Case "pares" : Return "Pares"
            Case "dwir" : Return "DWIR"
            Case "accion" : Return "Acción"
            Case "anadida" : Return "Añadida"
            Case "asignada" : Return "Asignada"
            Case "general" : Return ""
            Case Else : Return nombre
        End Select
    End Function

    ''' <summary>
    ''' The bold font is created lazily once and reused on every formatting call, rather than being
    ''' allocated per cell.
    ''' </summary>
    Private _fuenteNegritaActividad As Font

    ''' <summary>
    ''' Styles only level-0 rows. Every cell of a row with a positive count turns blue and bold to
    ''' mark it as clickable, and zero-count rows are muted.
    ''' </summary>
    Private Sub OnActividadCellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs)
        If _nivelActividad <> 0 OrElse e.RowIndex < 0 Then Return
        Dim row As DataGridViewRow = _dgvActividad.Rows(e.RowIndex)
        If ValorEnteroCelda(row, "n") > 0 Then
            e.CellStyle.ForeColor = Azul
            If _fuenteNegritaActividad Is Nothing Then _fuenteNegritaActividad = New Font(_dgvActividad.Font, FontStyle.Bold)
            e.CellStyle.Font = _fuenteNegritaActividad
        Else
            e.CellStyle.ForeColor = TextoMuted
        End If
    End Sub

    ''' <summary>
    ''' Returns the first non-empty value among alcance, remesa, informe and fichero, in that order,
    ''' and falls back to "registro".
    ''' </summary>
    Private Function DescripcionFilaActividad(fila As DataGridViewRow) As String
        For Each col As String In {"alcance", "remesa", "informe", "fichero"}
            Dim t As String = ValorTextoCelda(fila, col)
            If t <> "" Then Return t
        Next
        Return "registro"
    End Function

    Private Function ValorTextoCelda(fila As DataGridViewRow, nombre As String) As String
        ' A null row or a column absent from the current table yields an empty string instead of
        ' throwing, since each level has different columns.
        If fila Is Nothing OrElse Not _dgvActividad.Columns.Contains(nombre) Then Return ""
        Dim v As Object = fila.Cells(nombre).Value
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        ' Values are converted with the current culture and trimmed, so all-space text counts as
        ' empty.
        Return Convert.ToString(v, CultureInfo.CurrentCulture).Trim()
    End Function

    ''' <summary>
    ''' Parsing uses `NumberStyles.Integer` in the current culture, which allows a sign and
    ''' surrounding spaces but no group separators. "1.234" therefore fails and returns 0, as does
    ''' any empty or non-numeric text.
    ''' </summary>
    Private Function ValorEnteroCelda(fila As DataGridViewRow, nombre As String) As Integer
        Dim t As String = ValorTextoCelda(fila, nombre)
        If t = "" Then Return 0
        Dim n As Integer
        If Int32.TryParse(t, NumberStyles.Integer, CultureInfo.CurrentCulture, n) Then Return n
        Return 0
    End Function

    ' ---------- MI ACTIVIDAD · COMUNICACIONES INTERNAS (CHAT) ----------

    'Panel del módulo "Mi actividad · Comunicaciones internas"

    Private Sub MostrarPanelMiActividadChat()
        ' Needs the host panel and a numeric subject greater than 0; otherwise the user is told to
        ' pick one and nothing is built.
        If _hostSubmenu Is Nothing Then Return
        If Not IsNumeric(_asunto) OrElse _asunto <= 0 Then
            MessageBox.Show(Me, "Seleccione un asunto antes de abrir las comunicaciones internas.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        _moduloActual = "mi_chat"
        If _lblModuloActivo IsNot Nothing Then _lblModuloActivo.Text = "Mi actividad · Comunicaciones internas"
        AsegurarAtajosHome()

        ' Resets the active conversation and the last painted message so the new panel starts with
        ' nothing selected.
        _idConversacionActiva = 0
        _ultimoMensajePintado = 0

        _hostSubmenu.SuspendLayout()
        ' The previous module's controls are removed and released before the split view is added.
        Funciones.LimpiarYLiberarControles(_hostSubmenu)
        Dim split As New SplitContainer() With {.Dock = DockStyle.Fill, .Orientation = Orientation.Vertical, .FixedPanel = FixedPanel.Panel1, .BackColor = FondoClaro}
        split.Panel1.Controls.Add(ConstruirListaConversaciones())
        split.Panel2.Controls.Add(ConstruirZonaMensajes())
        _hostSubmenu.Controls.Add(split)
        _hostSubmenu.ResumeLayout(True)

        ' Setting `SplitterDistance` can throw when it falls outside the panels' allowed range, so
        ' it is set only above 420 pixels wide and any error keeps the default.
        Try
            If split.Width > 420 Then split.SplitterDistance = 260
        Catch
        End Try

        ' The timer starts before the first load, and that load runs with the defaults, so errors
        ' are shown to the user.
        AsegurarTemporizadorChat()
        RecargarConversacionesChat()
    End Sub

    Private Function ConstruirListaConversaciones() As Control
        Dim tab As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2, .BackColor = FondoClaro, .Padding = New Padding(6, 6, 4, 6)}
        tab.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tab.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))

        ' Fixed 46-pixel rows are painted by `OnDibujarConversacion` to fit a title line and a
        ' preview line.
        _lstConversaciones = New ListBox() With {.Dock = DockStyle.Fill, .DrawMode = DrawMode.OwnerDrawFixed, .ItemHeight = 46, .IntegralHeight = False, .BorderStyle = BorderStyle.FixedSingle}
        AddHandler _lstConversaciones.DrawItem, AddressOf OnDibujarConversacion
        AddHandler _lstConversaciones.SelectedIndexChanged, AddressOf OnConversacionSeleccionada
        tab.Controls.Add(_lstConversaciones, 0, 0)

        Dim bar As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = False, .BackColor = FondoClaro}
        bar.Controls.Add(CrearBotonChat("Nueva…", AddressOf OnNuevaConversacion))
        bar.Controls.Add(CrearBotonChat("Salir del hilo", AddressOf OnAbandonarConversacion))
        ' The manual refresh keeps the current selection and reports errors, unlike the silent
        ' timer refresh.
        bar.Controls.Add(CrearBotonChat("Refrescar", Sub() RecargarConversacionesChat()))
        tab.Controls.Add(bar, 0, 1)

        Return tab
    End Function

    Private Function ConstruirZonaMensajes() As Control
        Dim tab As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .BackColor = FondoClaro, .Padding = New Padding(4, 6, 6, 6)}
        tab.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tab.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tab.RowStyles.Add(New RowStyle(SizeType.Absolute, 92))

        _lblChatTitulo = New Label() With {.Dock = DockStyle.Fill, .ForeColor = Azul, .TextAlign = ContentAlignment.MiddleLeft, .Font = New Font(Font, FontStyle.Bold), .Text = "Elija una conversación"}
        tab.Controls.Add(_lblChatTitulo, 0, 0)

        _pnlMensajes = New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoScroll = True, .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Padding = New Padding(8)}
        ' Message bubbles are re-fitted whenever the panel is resized.
        AddHandler _pnlMensajes.SizeChanged, Sub() AjustarAnchoBurbujas()
        tab.Controls.Add(_pnlMensajes, 0, 1)

        Dim entrada As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 2, .BackColor = FondoClaro}
        entrada.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        entrada.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 96))
        entrada.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        entrada.RowStyles.Add(New RowStyle(SizeType.Absolute, 18))

        ' The input starts disabled and holds at most 4000 characters.
        _txtMensaje = New TextBox() With {.Dock = DockStyle.Fill, .Multiline = True, .ScrollBars = ScrollBars.Vertical, .MaxLength = 4000, .Enabled = False, .Margin = New Padding(0, 4, 6, 0)}
        AddHandler _txtMensaje.KeyDown, AddressOf OnTeclaMensaje
        entrada.Controls.Add(_txtMensaje, 0, 0)

        Dim btnEnviar As Button = CrearBotonChat("Enviar", AddressOf OnEnviarMensaje)
        btnEnviar.Dock = DockStyle.Fill
        btnEnviar.Margin = New Padding(0, 4, 0, 0)
        entrada.Controls.Add(btnEnviar, 1, 0)

        _lblChatEstado = New Label() With {.Dock = DockStyle.Fill, .ForeColor = TextoMuted, .AutoSize = False, .Text = "Intro envía · Mayús+Intro salta de línea"}
        entrada.Controls.Add(_lblChatEstado, 0, 1)
        ' The status line spans both columns, under the text box and the button.
        entrada.SetColumnSpan(_lblChatEstado, 2)

        tab.Controls.Add(entrada, 0, 2)

        Return tab
    End Function

    Private Function CrearBotonChat(texto As String, accion As Action) As Button
        Dim b As New Button() With {.Text = texto, .AutoSize = True, .Height = 26, .Margin = New Padding(0, 2, 6, 0), .FlatStyle = FlatStyle.Flat, .BackColor = Color.White, .ForeColor = Azul, .Cursor = Cursors.Hand}
        b.FlatAppearance.BorderColor = Azul
        b.FlatAppearance.MouseOverBackColor = FondoHoverClaro
        ' Wraps the `Action` in a lambda so any parameterless routine can serve as the click
        ' handler.
        AddHandler b.Click, Sub() accion.Invoke()
        Return b
    End Function

    ''' <summary>
    ''' The timer is created once with a 15000 ms interval (15 s) and restarted each time the panel
    ''' opens.
    ''' </summary>
    Private Sub AsegurarTemporizadorChat()
        If _timerChat Is Nothing Then
            _timerChat = New Timer() With {.Interval = 15000}
            AddHandler _timerChat.Tick, AddressOf OnLatidoChat
        End If
        _timerChat.Start()
    End Sub

    Private Sub OnLatidoChat(sender As Object, e As EventArgs)
        ' The timer stops itself once the list is gone or another module is active, so it never
        ' polls for other modules.
        If _lstConversaciones Is Nothing OrElse _lstConversaciones.IsDisposed OrElse _moduloActual <> "mi_chat" Then
            If _timerChat IsNot Nothing Then _timerChat.Stop()
            Return
        End If
        Try
            ' A silent refresh: errors are not shown, exceptions are swallowed so a tick cannot
            ' break the UI, and the message refresh gets the `soloSiHayNovedad` flag.
            RecargarConversacionesChat(True, True)
        Catch
        End Try
    End Sub

    Private Sub RecargarConversacionesChat(Optional conservarSeleccion As Boolean = True, Optional soloSiHayNovedad As Boolean = False)
        If _lstConversaciones Is Nothing OrElse _lstConversaciones.IsDisposed Then Return
        Dim f As Funciones = FuncionesMiActividad()

        ' If the chat tables are missing, the list is cleared, the title explains why and polling
        ' stops.
        If Not MiActividadChatConsultas.TablasChatDisponibles(f) Then
            _lstConversaciones.Items.Clear()
            If _lblChatTitulo IsNot Nothing Then _lblChatTitulo.Text = "Comunicaciones no instaladas en esta base de datos (db/mi_actividad_chat_pre.sql)."
            If _timerChat IsNot Nothing Then _timerChat.Stop()
            Return
        End If

        ' The active id is remembered before reloading, because rebuilding the list clears the
        ' selection.
        Dim prev As Integer = _idConversacionActiva
        Try
            _conversacionesChat = MiActividadChatConsultas.CargarConversaciones(f, _asunto, _auth_id)
        Catch ex As Exception
            If Not soloSiHayNovedad Then MessageBox.Show(Me, "No se pudieron leer las conversaciones: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End Try

        ' `BeginUpdate` and `EndUpdate` prevent a repaint for each added item.
        _lstConversaciones.BeginUpdate()
        _lstConversaciones.Items.Clear()
        Dim idxSel As Integer = -1
        For Each c In _conversacionesChat
            Dim i As Integer = _lstConversaciones.Items.Add(c)
            ' Matches by Id, and if two items share an id the last one wins.
            If conservarSeleccion AndAlso c.Id = prev Then idxSel = i
        Next
        _lstConversaciones.EndUpdate()

        ' If the previous conversation is still listed, it is reselected and its messages
        ' refreshed. If selection is not kept, or nothing was active, the id is reset. If a kept
        ' conversation vanished, for example id 7 no longer being returned, id 7 stays active with
        ' no list row.
        If idxSel >= 0 Then
            _lstConversaciones.SelectedIndex = idxSel
            RefrescarMensajesChat(soloSiHayNovedad)
        ElseIf Not conservarSeleccion OrElse prev = 0 Then
            _idConversacionActiva = 0
        End If
    End Sub

    Private Sub OnDibujarConversacion(sender As Object, e As DrawItemEventArgs)
        ' The background is drawn first so the selection highlight shows, even when the index is
        ' out of range.
        e.DrawBackground()
        If e.Index < 0 OrElse e.Index >= _lstConversaciones.Items.Count Then Return
        Dim c As MiActividadChatConsultas.ConversacionItem = TryCast(_lstConversaciones.Items(e.Index), MiActividadChatConsultas.ConversacionItem)
        If c Is Nothing Then Return

        Dim seleccionada As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Dim colorTitulo As Color = If(seleccionada, Color.White, Azul)
        Dim colorPie As Color = If(seleccionada, Color.White, TextoMuted)

        ' A bold title marks unread messages, and both fonts are disposed through `Using`.
        Using fnt As New Font(e.Font, If(c.NoLeidos > 0, FontStyle.Bold, FontStyle.Regular))
            Dim r As Rectangle = e.Bounds
            ' The title and preview leave 60 pixels on the right for the time and the unread
            ' count, at 4 and 23 pixels from the row top.
            TextRenderer.DrawText(e.Graphics, c.Nombre, fnt, New Rectangle(r.Left + 6, r.Top + 4, r.Width - 60, 18), colorTitulo, TextFormatFlags.EndEllipsis)
            Using fntPie As New Font(e.Font.FontFamily, e.Font.Size - 1.0F)
                TextRenderer.DrawText(e.Graphics, c.UltimoTexto, fntPie, New Rectangle(r.Left + 6, r.Top + 23, r.Width - 60, 16), colorPie, TextFormatFlags.EndEllipsis)
                Dim hora As String = If(c.FUltimoMensaje.HasValue, FechaCortaChat(c.FUltimoMensaje.Value), "")
                TextRenderer.DrawText(e.Graphics, hora, fntPie, New Rectangle(r.Right - 58, r.Top + 4, 54, 16), colorPie, TextFormatFlags.Right)
                ' Shows an unread count such as "3 nuevo(s)" in red, or in white when selected.
                If c.NoLeidos > 0 Then TextRenderer.DrawText(e.Graphics, c.NoLeidos.ToString(CultureInfo.InvariantCulture) & " nuevo(s)", fntPie, New Rectangle(r.Right - 78, r.Top + 23, 74, 16), If(seleccionada, Color.White, Color.Firebrick), TextFormatFlags.Right)
            End Using
        End Using
        e.DrawFocusRectangle()
    End Sub

    ''' <summary>
    ''' Compares local calendar dates: today gives "14:05", yesterday gives "ayer", and older dates
    ''' give day/month such as "03/11", with no year.
    ''' </summary>
    Private Shared Function FechaCortaChat(f As DateTime) As String
        If f.Date = DateTime.Today Then Return f.ToString("HH:mm", CultureInfo.InvariantCulture)
        If f.Date = DateTime.Today.AddDays(-1) Then Return "ayer"
        Return f.ToString("dd/MM", CultureInfo.InvariantCulture)
    End Function


End Class
