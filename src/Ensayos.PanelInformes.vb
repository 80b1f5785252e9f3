Partial Public Class Ensayos 'Creacion de los controles de la ventana
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns a new 6-column by 5-row grid. Row 0 holds the id text box in columns 0-2 and three
    ''' icon buttons in columns 3-5. Rows 1-2 hold the date and lab pairs, the hidden list box fills
    ''' columns 0-2 of rows 1-3, and the Excel button covers columns 4-5 from row 3. cargar_informes
    ''' recreates the id box and list box at the same cells and spans, so layout changes must be
    ''' made in both places.
    ''' </summary>
    Function crear_tlp_informes() As TableLayoutPanel
        Dim funciones_ As New Funciones(asunto_, _auth_id, id_cliente_)

        Dim tlp_informes As New TableLayoutPanel With {
            .Location = New System.Drawing.Point(1, 1),
            .Name = "tlp_informes",
            .ColumnCount = 6,
            .RowCount = 5,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .AutoSize = True,
            .Tag = 0
        }
        ' Every column style gets the same value, 1/ColumnCount. Percent styles share space by
        ' ratio, so the columns come out equal width.
        For i As Integer = 0 To tlp_informes.ColumnCount
            tlp_informes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_informes.ColumnCount))
        Next
        ' Row 0 gets a fixed height taken from the panel's current width, for example a width of
        ' 180 gives 180/6 - 1 = 29 pixels. The last row takes the leftover space as a percent, and
        ' the rows in between are fixed at 30 pixels.
        For i As Integer = 0 To tlp_informes.RowCount - 1
            If i = 0 Then
                tlp_informes.RowStyles.Add(New RowStyle(SizeType.Absolute, (tlp_informes.Width / tlp_informes.ColumnCount) - 1))
            ElseIf i = tlp_informes.RowCount - 1 Then
                tlp_informes.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
            Else
                tlp_informes.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
            End If
        Next
        ' Docking is set only after the row styles, so the row-0 height is computed from the width
        ' before docking.
        tlp_informes.Dock = DockStyle.Fill

        'AÑADIR BOTON
        Dim bt_informe As New Button
        bt_informe = funciones_.crear_cuadro_herramienta(5, "bt_informe", "", 0, 1)
        bt_informe.Dock = DockStyle.Fill
        Dim img As String
        ' The image is looked up by resource name; if no resource has that name, GetObject returns
        ' Nothing and the button shows no image.
        img = "mas1" : bt_informe.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_informe.BackgroundImageLayout = ImageLayout.Zoom : bt_informe.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_informe.Click, AddressOf listar_informe
        ' A single ToolTip serves all four icon buttons of this panel.
        Dim gtp As New ToolTip
        gtp.SetToolTip(bt_informe, "Crear Informe Ends")
        tlp_informes.Controls.Add(bt_informe, 3, 0)

        Dim bt_actualizar_informe As New Button
        bt_actualizar_informe = funciones_.crear_cuadro_herramienta(5, "bt_actualizar_informe", "", 0, 1)
        bt_actualizar_informe.Dock = DockStyle.Fill
        img = "actualizar1"
        bt_actualizar_informe.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_actualizar_informe.BackgroundImageLayout = ImageLayout.Zoom : bt_actualizar_informe.TextImageRelation = TextImageRelation.ImageAboveText
        ' cargar_informes takes no parameters; VB's relaxed delegate conversion still lets it
        ' handle Click.
        AddHandler bt_actualizar_informe.Click, AddressOf cargar_informes
        gtp.SetToolTip(bt_actualizar_informe, "refresca el listado de informes")
        tlp_informes.Controls.Add(bt_actualizar_informe, 4, 0)

        Dim bt_añadir_resultado As New Button
        bt_añadir_resultado = funciones_.crear_cuadro_herramienta(5, "bt_añadir_resultado", "", 0, 1)
        bt_añadir_resultado.Dock = DockStyle.Fill
        img = "checkverde"
        bt_añadir_resultado.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_añadir_resultado.BackgroundImageLayout = ImageLayout.Zoom : bt_añadir_resultado.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_añadir_resultado.Click, AddressOf mostrar_resultados_informe
        gtp.SetToolTip(bt_añadir_resultado, "Activa los botones de resultados")
        tlp_informes.Controls.Add(bt_añadir_resultado, 5, 0)

        'LABEL
        Dim label_f_informe As New Label
        ' The FECHA and LAB labels sit in column 3, with their paired fields spanning columns 4-5
        ' of the same row.
        label_f_informe = funciones_.crear_cuadro_herramienta(4, "lb_fecha", "FECHA", 0, 1)
        tlp_informes.Controls.Add(label_f_informe, 3, 1)
        'DTP
        Dim dtp_informe As New Button
        dtp_informe = funciones_.crear_cuadro_herramienta(5, "dtp_informe", "", 1, 1)
        tlp_informes.Controls.Add(dtp_informe, 4, 1)
        tlp_informes.SetColumnSpan(dtp_informe, 2)
        'LABEL
        Dim label_laboratorio As New Label
        label_laboratorio = funciones_.crear_cuadro_herramienta(4, "lb_laboratorio", "LAB", 0, 1)
        tlp_informes.Controls.Add(label_laboratorio, 3, 2)
        'COMBO BOX
        Dim combo_laboratorio As New Button
        combo_laboratorio = funciones_.crear_cuadro_herramienta(5, "cb_laboratorio", "", 0, 1)
        tlp_informes.Controls.Add(combo_laboratorio, 4, 2)
        tlp_informes.SetColumnSpan(combo_laboratorio, 2)
        'TEXTBOX
        Dim tb_id_end_informe As New TextBox
        ' The name "id_end_informe" is what cargar_informes searches for when it replaces this
        ' box.
        tb_id_end_informe = funciones_.crear_cuadro_herramienta(2, "id_end_informe", "", 0, 1)
        tlp_informes.Controls.Add(tb_id_end_informe, 0, 0)
        tlp_informes.SetColumnSpan(tb_id_end_informe, 3)
        'LISTAS
        Dim listabox_informes As New ListBox With {
            .Name = "lbx_informe",
            .Dock = DockStyle.Fill,
            .Visible = False
        }
        ' The list box starts hidden and has no handlers yet; cargar_informes attaches the KeyUp
        ' autocomplete to its replacement.
        tlp_informes.Controls.Add(listabox_informes, 0, 1)
        tlp_informes.SetRowSpan(listabox_informes, 3)
        tlp_informes.SetColumnSpan(listabox_informes, 3)

        'EXCEL
        Dim bt_generar_excel As New Button
        bt_generar_excel = funciones_.crear_cuadro_herramienta(5, "bt_excel_control", "", 0, 1)
        bt_generar_excel.Dock = DockStyle.Fill
        img = "excel"
        bt_generar_excel.BackgroundImage = My.Resources.ResourceManager.GetObject(img)
        bt_generar_excel.BackgroundImageLayout = ImageLayout.Zoom : bt_generar_excel.TextImageRelation = TextImageRelation.ImageAboveText
        ' MouseClick, unlike Click, fires only for mouse clicks, not when the button is activated
        ' from the keyboard.
        AddHandler bt_generar_excel.MouseClick, AddressOf Me.generar_excel_resumen_end_remesas_informes
        gtp.SetToolTip(bt_generar_excel, "generar excel con todos los datos de remesas e informes de end del proyecto")
        tlp_informes.Controls.Add(bt_generar_excel, 4, 3)
        tlp_informes.SetColumnSpan(bt_generar_excel, 2)
        tlp_informes.SetRowSpan(bt_generar_excel, 3)

        Return tlp_informes
    End Function

	'Control de los botones del tlp_informes
	Sub cargar_informes()
		' Searches the form for a TableLayoutPanel named "tlp_informes". If none is found, the
		' work below happens on a new panel that is never shown.
		Dim funciones_ As New Funciones(asunto_, _auth_id, id_cliente_)
		'Vaciar el combobox del informe para actualizarlo
		Dim tlp_informes As New TableLayoutPanel
		For Each tlp As TableLayoutPanel In funciones_.ObtenerControles(Of TableLayoutPanel)(Me)
			If tlp.Name = "tlp_informes" Then tlp_informes = tlp : Exit For
		Next
		Dim tb_id_end_informe As New TextBox
		Dim listabox_informes As New ListBox
		For Each tb As TextBox In funciones_.ObtenerControles(Of TextBox)(tlp_informes)
			If tb.Name = "id_end_informe" Then tb_id_end_informe = tb
		Next
		' Each ListBox returned passes the TypeOf test and is cleared; the last one is the one
		' kept for removal.
		For Each lb In funciones_.ObtenerControles(Of ListBox)(tlp_informes)
			If TypeOf lb Is ListBox Then
				listabox_informes = lb : listabox_informes.Items.Clear()
			End If
		Next
		' The old id box and list box are removed and disposed, so the handlers wired to an
		' earlier Empleado stay off the live controls. New ones are then added at the same cells
		' and spans.
		tlp_informes.Controls.Remove(tb_id_end_informe)
		tlp_informes.Controls.Remove(listabox_informes)
		tb_id_end_informe.Dispose()
		listabox_informes.Dispose()

		Dim tb_id_end_informe_ As New TextBox
		tb_id_end_informe_ = funciones_.crear_cuadro_herramienta(2, "id_end_informe", "", 0, 1)
		tlp_informes.Controls.Add(tb_id_end_informe_, 0, 0)
		tlp_informes.SetColumnSpan(tb_id_end_informe_, 3)

		'LISTAS
		Dim listabox_informes_ As New ListBox With {
            .Name = "lbx_informe",
            .Dock = DockStyle.Fill,
            .Visible = False
        }
		tlp_informes.Controls.Add(listabox_informes_, 0, 1)
		tlp_informes.SetRowSpan(listabox_informes_, 3)
		tlp_informes.SetColumnSpan(listabox_informes_, 3)

		'RECUPERO DE DATOS PARA CREAR LISTAS //
		Dim mysQls As String = "SELECT id_end_informe as id, cod_end_informe as cod FROM gstpr_wm_end_informes WHERE f_eliminar IS NULL AND id_asunto = " & asunto_
		todos_datos = funciones_.consulta_lista_string(mysQls)
		Dim empleado_ As Empleado = New Empleado(asunto_, todos_datos, Now)
		' Handlers run in the order they were added, so Empleado's TextChanged runs before
		' actualizar_datos_informe on each change.
		AddHandler tb_id_end_informe_.TextChanged, AddressOf empleado_.tb_TextChanged
		AddHandler tb_id_end_informe_.TextChanged, AddressOf actualizar_datos_informe
		AddHandler tb_id_end_informe_.Click, AddressOf empleado_.input_Click
		AddHandler listabox_informes_.KeyUp, AddressOf empleado_.lista_autocomplete_KeyUp
	End Sub

	''' <summary>
	''' Opens or updates the End_Informe window with the text of the id box.
	''' </summary>
	Sub listar_informe(sender As Button, e As EventArgs)
		Dim funciones_ As New Funciones(asunto_, _auth_id, id_cliente_)
		'RECUPERAMOS EL ID
		Dim tb_id_end_informe As New TextBox
		' Every TextBox under gb_informes overwrites the variable, so the last one found supplies
		' the id.
		For Each txb As TextBox In funciones_.ObtenerControles(Of TextBox)(gb_informes)
			tb_id_end_informe = txb
		Next
		funciones_.id_dato(tb_id_end_informe.Text)
		'ENVIAMOS EL FORMULARIO DE INFORMES
		Dim formulario As New End_Informe
		Dim existe_formulario As Boolean = False
		' Open forms are matched by the Name "End_Informe"; if several match, the last one is
		' used. An existing window only gets the new text and focus, with no permission check.
		For Each frm As Form In Application.OpenForms()
			If frm.Name = "End_Informe" Then
				existe_formulario = True
				formulario = frm
			End If
		Next
		If existe_formulario = True Then
			formulario.texto_informe = tb_id_end_informe.Text
			formulario.Focus()
		ElseIf PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_end_informe", Me) Then
			formulario = New End_Informe
			formulario._auth_id = _auth_id
			PermissionGuard.PropagarPermisos(formulario, _permisos, _permisos_cptcn)
			formulario._asunto = asunto_
			formulario._id_cliente = id_cliente_
			formulario.texto_informe = tb_id_end_informe.Text
			formulario.formllamador = Me
			formulario.Show()
			formulario.Focus()
		End If
	End Sub

	''' <summary>
	''' Returns a 6-by-3 grid with ACEPTADO (columns 0-2) and RECHAZADO (columns 3-5) in row 0.
	''' mostrar_resultados_sectores later adds the sector grid to this panel at row 2.
	''' </summary>
	Function crear_tlp_resultado() As TableLayoutPanel
		Dim funciones_ As New Funciones(asunto_, _auth_id, id_cliente_)
		Dim tlp_informes As New TableLayoutPanel With {
            .Location = New System.Drawing.Point(1, 1),
            .Name = "tlp_resultado",
            .ColumnCount = 6,
            .RowCount = 3,
            .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .AutoSize = True,
            .Tag = 0
        }
		For i As Integer = 0 To tlp_informes.ColumnCount
			tlp_informes.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_informes.ColumnCount))
		Next
		For i As Integer = 0 To tlp_informes.RowCount - 1
			If i = 0 Then
				tlp_informes.RowStyles.Add(New RowStyle(SizeType.Absolute, (tlp_informes.Width / tlp_informes.ColumnCount) - 1))
			ElseIf i = tlp_informes.RowCount - 1 Then
				tlp_informes.RowStyles.Add(New RowStyle(SizeType.Percent, 1))
			Else
				tlp_informes.RowStyles.Add(New RowStyle(SizeType.Absolute, 30))
			End If
		Next
		tlp_informes.Dock = DockStyle.Fill

		'AÑADIR BOTON
		Dim bt_1_btaceptado As New Button
		bt_1_btaceptado = funciones_.crear_cuadro_herramienta(5, "1_btaceptado", "ACEPTADO", 0, 1)
		bt_1_btaceptado.Dock = DockStyle.Fill
		AddHandler bt_1_btaceptado.Click, AddressOf informe_end
		Dim gtp As New ToolTip
		' The ToolTip is disposed together with the panel, so rebuilding the panel does not leave
		' old tooltips behind.
		AddHandler tlp_informes.Disposed, Sub(s, ev) gtp.Dispose()
		gtp.SetToolTip(bt_1_btaceptado, "Informe favorable para todas las uniones marcadas y Ends seleccionados")
		tlp_informes.Controls.Add(bt_1_btaceptado, 0, 0)
		tlp_informes.SetColumnSpan(bt_1_btaceptado, 3)

		Dim bt_rechazado As New Button
		bt_rechazado = funciones_.crear_cuadro_herramienta(5, "bt_rechazado", "RECHAZADO", 0, 1)
		bt_rechazado.Dock = DockStyle.Fill
		AddHandler bt_rechazado.Click, AddressOf mostrar_resultados_sectores
		gtp.SetToolTip(bt_rechazado, "Abre los sectores para añadir resustados por separado")
		tlp_informes.Controls.Add(bt_rechazado, 3, 0)
		tlp_informes.SetColumnSpan(bt_rechazado, 3)

		Return tlp_informes
	End Function

	''' <summary>
	''' Builds one row per sector hashtable, with at least 4 rows, each row an equal percent. For
	''' example, 2 sectors give 4 rows of 1/4, and 6 sectors give 6 rows of 1/6.
	''' </summary>
	Function tlp_resultado_sectores(lista_sctr As List(Of Hashtable)) As TableLayoutPanel
		Dim funciones_ As New Funciones(asunto_, _auth_id, id_cliente_)
		Dim tlp_sectores As New TableLayoutPanel
		Dim num_sectores As Integer = lista_sctr.Count
		tlp_sectores.Location = New System.Drawing.Point(1, 1)
		tlp_sectores.Name = "tlp_resultado_sectores"
		tlp_sectores.ColumnCount = 5
		tlp_sectores.RowCount = IIf(num_sectores > 4, num_sectores, 4)
		tlp_sectores.AutoSizeMode = AutoSizeMode.GrowAndShrink
		tlp_sectores.AutoSize = True
		tlp_sectores.Tag = 0
		For i As Integer = 0 To tlp_sectores.ColumnCount
			tlp_sectores.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_sectores.ColumnCount))
		Next
		For i As Integer = 0 To tlp_sectores.RowCount - 1
			tlp_sectores.RowStyles.Add(New RowStyle(SizeType.Percent, 1 / tlp_sectores.RowCount))
		Next
		tlp_sectores.Dock = DockStyle.Fill

		' i_ advances once per loop pass, so it always equals i and gives the row index.
		Dim i_ As Integer = 0
		For i As Integer = 0 To lista_sctr.Count - 1
			Dim nombre As String = ""
			Dim dih_Item As New Hashtable
			Dim sctr As Integer
			' Reads only the "sector" and "nombre" keys. If either is missing, sctr stays 0 and
			' nombre stays empty, giving button names such as "0_a".
			For Each entry As DictionaryEntry In lista_sctr(i)
				If entry.Key = "sector" Then
					sctr = entry.Value
				ElseIf entry.Key = "nombre" Then
					nombre = entry.Value
				End If
			Next
			' A new ToolTip is created for each sector row.
			Dim tp As New ToolTip
			Dim bt_sector As New Button
			bt_sector = funciones_.crear_cuadro_herramienta(5, "bt_sector", nombre, 0, 1)
			bt_sector.Dock = DockStyle.Fill
			tlp_sectores.Controls.Add(bt_sector, 0, i_)
			tlp_sectores.SetColumnSpan(bt_sector, 2)

			Dim bt_a_sctr As New Button
			' The A, RF and NA buttons all call informe_end. Only their names, the sector number
			' plus "_a", "_rf" or "_na", tell the sector and result apart.
			bt_a_sctr = funciones_.crear_cuadro_herramienta(5, sctr & "_a", "A", 1, 1)
			bt_a_sctr.Dock = DockStyle.Fill
			AddHandler bt_a_sctr.Click, AddressOf informe_end
			tp.SetToolTip(bt_a_sctr, "Aceptar Sector")
			tlp_sectores.Controls.Add(bt_a_sctr, 2, i_)

			Dim bt_rf_sctr As New Button
			bt_rf_sctr = funciones_.crear_cuadro_herramienta(5, sctr & "_rf", "RF", 2, 1)
			bt_rf_sctr.Dock = DockStyle.Fill
			AddHandler bt_rf_sctr.Click, AddressOf informe_end
			tp.SetToolTip(bt_rf_sctr, "Sector RF")
			tlp_sectores.Controls.Add(bt_rf_sctr, 3, i_)

			Dim bt_na_sctr As New Button
			bt_na_sctr = funciones_.crear_cuadro_herramienta(5, sctr & "_na", "NA", 0, 1)
			bt_na_sctr.Dock = DockStyle.Fill
			AddHandler bt_na_sctr.Click, AddressOf informe_end
			tp.SetToolTip(bt_na_sctr, "Rechazar Sector")
			tlp_sectores.Controls.Add(bt_na_sctr, 4, i_)
			i_ += 1
		Next

		Return tlp_sectores
	End Function

	''' <summary>
	''' Builds a fresh result grid and, after Funciones.LimpiarYLiberarControles has run on
	''' gb_resultado, adds it there.
	''' </summary>
	Sub mostrar_resultados_informe(sender As Button, e As EventArgs)
		Dim tlp_resultado As New TableLayoutPanel
		tlp_resultado = crear_tlp_resultado()
		Funciones.LimpiarYLiberarControles(gb_resultado)
		gb_resultado.Controls.Add(tlp_resultado)
	End Sub
	''' <summary>
	''' Shows the message box first, then uses only the first entry returned by ensayos_uniones. If
	''' that list is empty, nothing else happens.
	''' </summary>
	Sub mostrar_resultados_sectores(sender As Button, e As EventArgs)
		Dim funciones_ As New Funciones(asunto_, _auth_id, id_cliente_)
		MsgBox("Solo se aplica a la union y ensayo")
		'RECUPARAMO DE EL ID_END_INFORME EL ENSAYO
		'OBTENER SECTORES
		'generar tabla con sectores por para añadir resultados de sectores 
		'- controles: 1-nombre 2-resutlado (A,RF,NA) 3-botones que actualizar los datos

		Dim sender_ As New Button
		sender_ = sender

		Dim info_ensayos As New List(Of Hashtable)
		info_ensayos = funciones_.ensayos_uniones()

		If info_ensayos.Count > 0 Then
			Dim id_union As Integer
			Dim id_end As Integer
			Dim dih_Item As New Hashtable
			' The "union" and "end" keys supply the two ids; a missing key leaves its id at 0 for
			' the calls that follow.
			For Each entry As DictionaryEntry In info_ensayos(0)
				If entry.Key = "union" Then
					id_union = entry.Value
				ElseIf entry.Key = "end" Then
					id_end = entry.Value
				End If
			Next

			' The required id comes from id_end_requerido and is passed along with the union and
			' end ids to calculo_sectores.
			Dim id_end_req As Integer = funciones_.id_end_requerido(id_union, id_end)

			'tlp_resultado_sectores
			Dim list_sctr As New List(Of Hashtable)
			list_sctr = funciones_.calculo_sectores(id_union, id_end, id_end_req)

			'eliminar antiguo tlp y generar uno nuevo
			Dim tlp_informes As New TableLayoutPanel
			' The clicked button was added straight into the result grid, so its Parent is that
			' grid. Removing the TableLayoutPanels returned for it drops an earlier sector grid,
			' so repeated clicks do not stack copies.
			tlp_informes = sender_.Parent
			For Each tlp As TableLayoutPanel In funciones_.ObtenerControles(Of TableLayoutPanel)(tlp_informes)
				tlp_informes.Controls.Remove(tlp)
			Next

			Dim tlp_resultado_sectores_ As New TableLayoutPanel
			tlp_resultado_sectores_ = tlp_resultado_sectores(list_sctr)
			' The sector grid goes in row 2 and spans all 6 columns of the result grid.
			tlp_informes.Controls.Add(tlp_resultado_sectores_, 0, 2)
			tlp_informes.SetColumnSpan(tlp_resultado_sectores_, 6)
		End If
	End Sub
End Class
