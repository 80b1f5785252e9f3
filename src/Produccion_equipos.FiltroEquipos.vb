' Filters, restores, counts and links the equipment buttons of a production form. A text filter
' drives AplicarFiltroCompactoEquipos, which works from a per-panel cache holding the buttons,
' their original cells, their visual snapshots and their search text. Buttons that do not match
' are pulled out of the TableLayoutPanel into the cache's Apartados list, while matches are packed
' row by row, restyled and the rows and docking resized. An empty filter instead calls
' RestaurarPanelEquiposCompleto, which puts every button back where and as it was. Other handlers
' re-filter or toggle matching buttons by clicking them, count selected buttons and bold their
' grid rows, and create or soft-delete an OT-to-equipment link in the database.
Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form


    Private Shared Function EquipoCoincideFiltro(etiqueta As String, filtro As String) As Boolean

        ' An empty filter matches everything; otherwise the test is a case-insensitive substring
        ' search, so "eq1" matches "EQ12".
        If filtro = "" Then Return True
        Return etiqueta.IndexOf(filtro, StringComparison.OrdinalIgnoreCase) >= 0

    End Function

    Private Shared Function EsIdNumerico(valor As String) As Boolean
        Dim numero As Long
        ' Empty or non-numeric text fails, so only values that parse as a 64-bit integer reach the
        ' query text built below.
        Return Long.TryParse(valor, numero)
    End Function

    ''' <summary>
    ''' The filtered look drops the background image and shows only the visible code, centred in a
    ''' fixed font; RestablecerAspectoOriginalEquipo undoes this from the cached snapshot.
    ''' </summary>
    Private Sub AplicarAspectoFiltradoEquipo(bt As Button, etiqueta As String)
        bt.BackgroundImage = Nothing
        bt.Text = ExtraerCodigoVisibleEquipo(etiqueta)
        bt.ForeColor = Color.Black
        bt.Font = FuenteEquipoFiltrado
        bt.TextAlign = ContentAlignment.MiddleCenter
        bt.TextImageRelation = TextImageRelation.Overlay
    End Sub

    Private Sub RestablecerAspectoOriginalEquipo(bt As Button)

        ' Only buttons with a saved snapshot are restored; a button missing from the Visual map
        ' keeps whatever look it has.
        If _equiposPanelCache IsNot Nothing AndAlso _equiposPanelCache.Visual.ContainsKey(bt) Then
            Dim snap = _equiposPanelCache.Visual(bt)
            bt.Text = snap.Text
            bt.Font = snap.Font
            bt.ForeColor = snap.ForeColor
            bt.BackgroundImage = snap.BackgroundImage
            bt.BackgroundImageLayout = snap.BackgroundImageLayout
            bt.TextAlign = snap.TextAlign
        End If

    End Sub

    Private Sub RestaurarPanelEquiposCompleto()

        If _equiposPanelCache Is Nothing Then Exit Sub

        Dim cache = _equiposPanelCache
        Dim tlp As TableLayoutPanel = cache.Tlp
        If tlp Is Nothing Then Exit Sub

        Dim padre = tlp.Parent
        ' Layout is suspended on the panel and its parent so the many Add and SetCellPosition
        ' calls cause one layout pass, and the Finally block resumes it even if a step throws.
        padre?.SuspendLayout()
        tlp.SuspendLayout()

        Try
            ' Buttons set aside by a filter pass are re-added at their saved cell before Apartados
            ' is emptied; Posiciones must hold an entry for each of them or the lookup throws.
            For Each bt In cache.Apartados
                If Not tlp.Controls.Contains(bt) Then
                    Dim pos = cache.Posiciones(bt)
                    tlp.Controls.Add(bt, pos.Column, pos.Row)
                End If
            Next
            cache.Apartados.Clear()

            ' Each cached button returns to its original cell, visible, with its snapshot look.
            For Each bt In cache.Botones
                tlp.SetCellPosition(bt, cache.Posiciones(bt))
                bt.Visible = True
                RestablecerAspectoOriginalEquipo(bt)
            Next

            ' The original row count comes back, and passing False returns the panel to Fill with
            ' grow-and-shrink auto-size.
            AjustarFilasTlpEquipos(tlp, cache.FilasOriginales)
            AjustarDockAlturaTlpEquipos(tlp, cache.FilasOriginales, False)
        Finally
            tlp.ResumeLayout(True)
            padre?.ResumeLayout(True)
        End Try

    End Sub

    Private Sub AjustarFilasTlpEquipos(tlp As TableLayoutPanel, filasNecesarias As Integer)

        ' At least one row is always kept, so zero or negative requests become 1.
        If filasNecesarias < 1 Then filasNecesarias = 1

        ' With AddRows, a control placed past the last row grows the table instead of failing.
        tlp.GrowStyle = TableLayoutPanelGrowStyle.AddRows

        ' Each trailing row is removed together with its RowStyle so RowCount and RowStyles stay
        ' paired; going from 5 rows to 2 takes three passes.
        While tlp.RowCount > filasNecesarias
            tlp.RowStyles.RemoveAt(tlp.RowCount - 1)
            tlp.RowCount -= 1
        End While

        While tlp.RowCount < filasNecesarias
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, AltoFilaTlpEquipos))
            tlp.RowCount += 1
        End While

        ' Every row, including ones that already existed with another size type, is rewritten to
        ' the same fixed height.
        For i = 0 To tlp.RowCount - 1
            tlp.RowStyles(i) = New RowStyle(SizeType.Absolute, AltoFilaTlpEquipos)
        Next

    End Sub

    Private Sub AjustarDockAlturaTlpEquipos(tlp As TableLayoutPanel, filasNecesarias As Integer, filtradoActivo As Boolean)

        ' Height is rows times row height plus vertical padding; with a row height of 40 and
        ' padding of 3 top and bottom, 3 rows give 126.
        Dim alturaContenido As Integer = CInt(filasNecesarias * AltoFilaTlpEquipos) + tlp.Padding.Top + tlp.Padding.Bottom

        ' When filtered, the panel docks to the top with a fixed height of at least one row, so it
        ' shrinks to the packed results instead of filling its parent.
        If filtradoActivo Then
            tlp.Dock = DockStyle.Top
            tlp.AutoSize = False
            tlp.Height = Math.Max(alturaContenido, CInt(AltoFilaTlpEquipos))
            tlp.MaximumSize = Size.Empty
        Else
            tlp.Dock = DockStyle.Fill
            tlp.AutoSize = True
            tlp.AutoSizeMode = AutoSizeMode.GrowAndShrink
            tlp.MaximumSize = Size.Empty
        End If

    End Sub

    Private Sub AplicarFiltroCompactoEquipos(tlp As TableLayoutPanel, filtro As String)

        If tlp Is Nothing OrElse tlp.ColumnCount <= 0 Then Exit Sub

        ' The cache is rebuilt when absent or built for another panel, because its positions and
        ' snapshots belong to one specific panel's buttons.
        If _equiposPanelCache Is Nothing OrElse Not ReferenceEquals(_equiposPanelCache.Tlp, tlp) Then
            InicializarCacheEquiposPanel(tlp)
        End If

        Dim cache = _equiposPanelCache
        If cache Is Nothing OrElse cache.Botones.Count = 0 Then Exit Sub

        Dim columnas As Integer = tlp.ColumnCount
        Dim textoFiltro As String = If(filtro, "").Trim()

        ' Null, empty or whitespace-only filters restore the full layout instead of filtering.
        If textoFiltro = "" Then
            RestaurarPanelEquiposCompleto()
            Exit Sub
        End If

        ' The wait cursor is shown only for more than 80 buttons, and the previous cursor is
        ' restored in the Finally block.
        Dim usaEsperaCortaRestablecido As Boolean = cache.Botones.Count > 80
        Dim cursorPrevio As Cursor = Cursors.Default
        If usaEsperaCortaRestablecido Then
            cursorPrevio = Cursor.Current
            Cursor.Current = Cursors.WaitCursor
        End If

        Dim padre = tlp.Parent
        padre?.SuspendLayout()
        gb_equipos.SuspendLayout()
        tlp.SuspendLayout()

        Try
            ' The previous pass is undone first so every button is back in the panel before
            ' matching; otherwise buttons hidden by an older, narrower filter could never
            ' reappear.
            For Each bt In cache.Apartados
                If Not tlp.Controls.Contains(bt) Then
                    Dim pos = cache.Posiciones(bt)
                    tlp.Controls.Add(bt, pos.Column, pos.Row)
                End If
            Next
            cache.Apartados.Clear()

            Dim aMostrar As New List(Of Button)()
            ' Matching uses the cached search text, because the filtered look replaces the button
            ' Text with the short code. Non-matching buttons are removed from the panel rather
            ' than hidden, so they take up no cell.
            For Each bt In cache.Botones
                If EquipoCoincideFiltro(cache.TextoBusqueda(bt), textoFiltro) Then
                    aMostrar.Add(bt)
                ElseIf tlp.Controls.Contains(bt) Then
                    tlp.Controls.Remove(bt)
                    cache.Apartados.Add(bt)
                End If
            Next

            ' Matches are packed in order: index i goes to row i \ columnas, column i Mod
            ' columnas, so with 4 columns the sixth match (i = 5) lands in row 1, column 1.
            Dim i As Integer = 0
            For Each bt In aMostrar
                Dim fila As Integer = i \ columnas
                Dim columna As Integer = i Mod columnas
                tlp.SetCellPosition(bt, New TableLayoutPanelCellPosition(columna, fila))
                bt.Visible = True
                AplicarAspectoFiltradoEquipo(bt, cache.TextoBusqueda(bt))
                i += 1
            Next

            ' Ceiling division: 6 matches over 4 columns gives (6 + 3) \ 4 = 2 rows, and zero
            ' matches still keep one row.
            Dim filasNecesarias As Integer = If(aMostrar.Count = 0, 1, (aMostrar.Count + columnas - 1) \ columnas)
            AjustarFilasTlpEquipos(tlp, filasNecesarias)
            AjustarDockAlturaTlpEquipos(tlp, filasNecesarias, True)

            ' The scroll position is reset so the packed results start at the top.
            If tlp.AutoScroll Then
                tlp.AutoScrollPosition = New Point(0, 0)
            End If
        Finally
            tlp.ResumeLayout(True)
            gb_equipos.ResumeLayout(True)
            padre?.ResumeLayout(True)
            If usaEsperaCortaRestablecido Then
                Cursor.Current = cursorPrevio
            End If
        End Try

    End Sub

    Private Sub seleccionar_equipo_Click(sender As Object, e As EventArgs)

        Dim f_oti As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_equipo_valor As New Button

        ' The sender is assumed to be a Button, and the New Button above is simply replaced.
        bt_equipo_valor = sender
        Dim tlp_produccion_equipos As TableLayoutPanel = ObtenerTlpEquiposBotones()
        If tlp_produccion_equipos Is Nothing Then Exit Sub
        Dim tb_equipo_buscar As TextBox = Nothing
        Dim textoFiltro As String = ""

        ' The filter is read from a text box named tb_equipo_buscar next to the clicked button; if
        ' none is found the filter stays empty and the full panel is restored.
        For Each c As Control In f_oti.ObtenerControles(Of TextBox)(bt_equipo_valor.Parent)
            If c.Name = "tb_equipo_buscar" Then
                tb_equipo_buscar = DirectCast(c, TextBox)
                textoFiltro = tb_equipo_buscar.Text.Trim()
                Exit For
            End If
        Next

        AplicarFiltroCompactoEquipos(tlp_produccion_equipos, textoFiltro)

        If tb_equipo_buscar IsNot Nothing Then
            tb_equipo_buscar.Focus()
        End If

    End Sub

    Private Sub deseleccionar_equipo_Click(sender As Object, e As EventArgs)
        Dim f_oti As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_equipo_valor As New Button
        Dim tlp_produccion_equipos As New TableLayoutPanel

        bt_equipo_valor = sender

        ' The button panel is the one tagged "BTT" inside gb_equipos; if none is found, the fresh
        ' empty panel means no button is processed.
        For Each c As Control In f_oti.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            If c.Tag = "BTT" Then
                tlp_produccion_equipos = c
                Exit For
            End If
        Next

        Dim tb_equipo_buscar As New TextBox()
        Dim textoFiltro As String = ""
        For Each c As Control In f_oti.ObtenerControles(Of TextBox)(bt_equipo_valor.Parent)
            If c.Name = "tb_equipo_buscar" Then
                tb_equipo_buscar = DirectCast(c, TextBox)
                textoFiltro = tb_equipo_buscar.Text.Trim()
                Exit For
            End If
        Next

        Dim etiquetasDeseleccionadas As New List(Of String)
        Dim bt_equipo As New Button

        ' Each button whose label matches is clicked in code, so its own Click handler does the
        ' toggling. With an empty filter every button matches and is clicked.
        For Each c As Button In f_oti.ObtenerControles(Of Button)(tlp_produccion_equipos)
            Dim etiqueta = ObtenerEtiquetaEquipoParaId(c)
            If EquipoCoincideFiltro(etiqueta, textoFiltro) Then
                c.PerformClick()
                etiquetasDeseleccionadas.Add(ExtraerCodigoVisibleEquipo(etiqueta))
            End If
        Next

        ' The search text is replaced by the codes of the clicked buttons and then selected, so
        ' the next keystroke overwrites it.
        tb_equipo_buscar.Text = String.Join(", ", etiquetasDeseleccionadas) ' formato: "EQ1, EQ2, EQ3"
        tb_equipo_buscar.Focus()
        tb_equipo_buscar.SelectAll()
    End Sub
    Private Sub contar_equipos_Click(sender As Button, e As EventArgs)
        Dim f_oti As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim equipos_totales As Integer = 0
        Dim equipos_seleccionados As Integer = 0
        Dim tlp_produccion_equipos As New TableLayoutPanel()
        For Each c As Control In f_oti.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            If c.Tag = "BTT" Then tlp_produccion_equipos = c : Exit For
        Next

        Dim idsOriginalesSeleccionadas As New List(Of String)
        For Each c As Control In f_oti.ObtenerControles(Of Button)(tlp_produccion_equipos)
            ' Only visible buttons count: Tag 1 adds to both totals and Tag 0 only to the total,
            ' while other tags are ignored. Tags 1, 0, 1 give 3 total and 2 selected.
            If c.Visible Then
                If c.Tag = 1 Then
                    equipos_totales += 1
                    equipos_seleccionados += 1
                    ' The unit ids of the selected buttons are kept to match against the grid rows
                    ' below.
                    idsOriginalesSeleccionadas.Add(ObtenerIdUnidadEquipoBoton(DirectCast(c, Button)))
                ElseIf c.Tag = 0 Then
                    equipos_totales += 1
                End If
            End If
        Next

        Dim tlp_buscador As New TableLayoutPanel()
        For Each c As Control In f_oti.ObtenerControles(Of TableLayoutPanel)(gb_buscador)
            If c.Name = "tlp_buscador" Then
                tlp_buscador = c
                Exit For
            End If
        Next

        For Each c As Control In f_oti.ObtenerControles(Of Label)(tlp_buscador)
            If c.Name = "lb_total_equipos_valor" Then
                ' The integer counts are assigned to Text through Visual Basic's implicit
                ' conversion.
                DirectCast(c, Label).Text = equipos_totales
            ElseIf c.Name = "lb_equipos_seleccionados_valor" Then
                DirectCast(c, Label).Text = equipos_seleccionados
            End If
        Next

        'código para resaltar los equipos filtrados
        Dim dgv_estados As New DataGridView()
        ' If several grids sit in gb_estado_avances, the last one found is used.
        For Each c As DataGridView In f_oti.ObtenerControles(Of DataGridView)(gb_estado_avances)
            dgv_estados = c

        Next

        Dim estiloSeleccionada As New DataGridViewCellStyle()
        Dim estiloNoSeleccionada As New DataGridViewCellStyle()

        estiloSeleccionada.Font = New Font(dgv_estados.Font, FontStyle.Bold)
        estiloNoSeleccionada.Font = New Font(dgv_estados.Font, FontStyle.Regular)


        ' Each row's id_unidad_equipo is compared as a string with the selected ids; matching rows
        ' get a bold cod_equipo cell and the rest a regular one, with one style object shared
        ' across all rows.
        For Each dgr In dgv_estados.Rows
            Dim idUnidadFila As String = dgv_estados.Rows(CInt(dgr.index)).Cells("id_unidad_equipo").Value
            If idsOriginalesSeleccionadas.Contains(idUnidadFila) Then
                dgv_estados.Rows(CInt(dgr.index)).Cells("cod_equipo").Style = estiloSeleccionada
            Else
                dgv_estados.Rows(CInt(dgr.index)).Cells("cod_equipo").Style = estiloNoSeleccionada
            End If
        Next

    End Sub
    Private Sub boton_vincular_ot_equipo(sender As Object, e As EventArgs)
        Dim f_oti As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_ot_i As New Button
        bt_ot_i = sender

        Dim id_unidad_equipo As String = ""
        Dim bt_equipo_v As New Button
        ' The equipment id is read through id_dato from the text of the button named bt_equipo_v,
        ' and the OT id from the first text box inside the panel named tlp_filtro_ot.
        For Each c As Button In f_oti.ObtenerControles(Of Button)(Me)
            If c.Name = "bt_equipo_v" Then
                bt_equipo_v = c
                id_unidad_equipo = f_oti.id_dato(bt_equipo_v.Text)
                Exit For
            End If
        Next

        Dim id_ot As String = ""
        Dim gb_ot_v As New TableLayoutPanel
        Dim tlp_filtro_ot As New TextBox()
        For Each c As Control In f_oti.ObtenerControles(Of TableLayoutPanel)(Me)
            If c.Name = "tlp_filtro_ot" Then
                gb_ot_v = c
                Exit For
            End If
        Next
        For Each c As TextBox In f_oti.ObtenerControles(Of TextBox)(gb_ot_v)

            tlp_filtro_ot = c
            id_ot = f_oti.id_dato(tlp_filtro_ot.Text)
            Exit For
        Next

        If EsIdNumerico(id_unidad_equipo) And EsIdNumerico(id_ot) Then
            ' Only active links (f_eliminar IS NULL) are looked up, and an empty result means
            ' there is none, so an active link is created at most once per OT and unit pair
            ' through this handler.
            Dim existe_vinculo As String = f_oti.Consulta_string("SELECT id_equipo_ot FROM DodoM_norravex_equipos_ots_produccion WHERE f_eliminar IS NULL AND id_ot = " & id_ot & " AND id_unidad_equipo =  " & id_unidad_equipo & ";", "id_equipo_ot")

            If existe_vinculo = "" Then
                'se procede a crear el vinculo ot-equipo
                Dim dt_crear_vinculo As New DataTable
                dt_crear_vinculo.Columns.Add("id_unidad_equipo")
                dt_crear_vinculo.Columns.Add("id_ot")
                dt_crear_vinculo.Columns.Add("e_crear")
                dt_crear_vinculo.Columns.Add("f_crear")
                ' The new row stores both ids, the current user as creator and the current time.
                dt_crear_vinculo.Rows.Add(id_unidad_equipo, id_ot, _auth_id, Now)
                Dim id_equipo_ot As String = f_oti.insert_tabla(dt_crear_vinculo, "DodoM_norravex_equipos_ots_produccion")

                MsgBox("Se ha creado el vinculo ot-equipo")
            Else
                MsgBox("Ya existe el vinculo ot-equipo. Proceso cancelado")
            End If

        Else
            MsgBox("No se ha creado el vinculo ot-equipo, revise los datos introducidos")
        End If
    End Sub

    Private Sub boton_desvincular_ot_equipo(sender As Object, e As EventArgs)
        Dim f_oti As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_ot_i_ As New Button
        bt_ot_i_ = sender

        Dim id_unidad_equipo As String = ""
        Dim bt_equipo_v As New Button
        For Each c As Button In f_oti.ObtenerControles(Of Button)(Me)
            If c.Name = "bt_equipo_v" Then
                bt_equipo_v = c
                id_unidad_equipo = f_oti.id_dato(bt_equipo_v.Text)
                Exit For
            End If
        Next

        Dim id_ot As String = ""
        Dim gb_ot_v As New GroupBox
        Dim bt_ot_v As New Button
        ' Here the OT id comes from the Tag 1 button inside the group box gb_ot_v, not from a text
        ' box as in the link handler.
        For Each c As Control In f_oti.ObtenerControles(Of GroupBox)(Me)
            If c.Name = "gb_ot_v" Then
                gb_ot_v = c
                Exit For
            End If
        Next
        For Each c As Button In f_oti.ObtenerControles(Of Button)(gb_ot_v)
            If c.Tag = 1 Then
                bt_ot_v = c
                id_ot = f_oti.id_dato(bt_ot_v.Text)
                Exit For
            End If
        Next
        Dim id_equipo_ot As String = ""
        If EsIdNumerico(id_unidad_equipo) And EsIdNumerico(id_ot) Then
            ' The active link for the pair is looked up first; it is soft-deleted by setting
            ' f_eliminar and e_eliminar rather than removing the row.
            id_equipo_ot = f_oti.Consulta_string("SELECT id_equipo_ot FROM DodoM_norravex_equipos_ots_produccion WHERE f_eliminar IS NULL AND id_ot = " & id_ot & " AND id_unidad_equipo =  " & id_unidad_equipo & ";", "id_equipo_ot")
            ' Nothing is updated unless both the link id and the user id are numeric, and in that
            ' case no message is shown.
            If EsIdNumerico(id_equipo_ot) AndAlso EsIdNumerico(_auth_id) Then
                id_equipo_ot = f_oti.ejecutar_update("UPDATE DodoM_norravex_equipos_ots_produccion SET f_eliminar = Now(), e_eliminar = " & _auth_id & " WHERE id_equipo_ot = " & id_equipo_ot)

                MsgBox("Se ha eliminado el vinculo ot-equipo")
            End If
        Else
            MsgBox("No se ha eliminado el vinculo ot-equipo, revise los datos introducidos")
        End If

    End Sub

End Class
