' Lets the user type a new OT code or pick an existing one for the current asunto, shows the
' picked OT's index on a button, saves new OTs with their linked rows, searches OTs across
' contracts and reloads the panel when the asunto changes. Each handler builds a fresh Funciones
' from the shared _asunto, _auth_id and _id_cliente fields and finds its controls by name inside
' "gb_tnp" and its "tlp_ot" layout. ck_new_ swaps tb_ot between a plain box and an autocomplete
' box wired to bt_orden_ot. bt_guardar_ot then writes "(id) code" into tb_ot, which feeds
' bt_orden_ot.
Imports System.Data
Imports System.Data.DataTableExtensions
Imports Microsoft.Identity.Client
Imports iTextSharp
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.qrcode
Imports MySqlConnector
Imports Renci.SshNet
Imports System.Text.RegularExpressions
Imports System.Drawing.Printing
Partial Public Class Formato_tnp
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Holds the ToolTip built by cargar_ot_cambio_contrato, so the previous one can be disposed
    ''' when the asunto changes again; it is Nothing until the first change.
    ''' </summary>
    Private _ttBotones As ToolTip

    ''' <summary>
    ''' Rebuilds tb_ot for the check box's new state. When checked, any tb_ot and lbx_ot are removed
    ''' and replaced by a bare text box, and only saving is enabled. When unchecked, tb_ot is
    ''' rebuilt with a hidden lbx_ot and autocomplete handlers fed with the non-deleted OTs of the
    ''' current asunto, and only delete and order are enabled.
    ''' </summary>
    Private Sub ck_new_(sender As Object, e As EventArgs)
        Dim fn As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim ck As New CheckBox()
        ck = CType(sender, CheckBox)
        Dim gb As New GroupBox()
        For Each ctl As Control In fn.ObtenerControles(Of GroupBox)(Me)
            If ctl.Name = "gb_tnp" Then
                gb = CType(ctl, GroupBox)
                Exit For
            End If
        Next
        ' If a lookup finds nothing, its placeholder control stays, and it is not on the form, so
        ' enabling or disabling it has no visible effect.
        Dim btGuardar As New Button()
        For Each ctl As Control In fn.ObtenerControles(Of Button)(gb)
            If ctl.Name = "bt_guardar" Then
                btGuardar = CType(ctl, Button)
                Exit For
            End If
        Next
        Dim btEliminar As New Button()
        For Each ctl As Control In fn.ObtenerControles(Of Button)(gb)
            If ctl.Name = "bt_eliminar" Then
                btEliminar = CType(ctl, Button)
                Exit For
            End If
        Next
        Dim btOrden As New Button()
        For Each ctl As Control In fn.ObtenerControles(Of Button)(gb)
            If ctl.Name = "bt_orden" Then
                btOrden = CType(ctl, Button)
                Exit For
            End If
        Next
        Dim tlpOt As New TableLayoutPanel()
        For Each ctl As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctl.Name = "tlp_ot" Then
                tlpOt = CType(ctl, TableLayoutPanel)
                Exit For
            End If
        Next
        Dim tbOt As New TextBox()
        Dim lbxOt As New ListBox()
        If ck.Checked Then
            For Each ctl As Control In fn.ObtenerControles(Of TextBox)(tlpOt)
                If ctl.Name = "tb_ot" Then
                    tbOt = CType(ctl, TextBox)
                    tlpOt.Controls.Remove(tbOt)
                    Exit For
                End If
            Next
            For Each ctl As Control In fn.ObtenerControles(Of ListBox)(tlpOt)
                If ctl.Name = "lbx_ot" Then
                    lbxOt = CType(ctl, ListBox)
                    tlpOt.Controls.Remove(lbxOt)
                    Exit For
                End If
            Next
            ' This branch attaches no handlers to the new box, so typing here does not update
            ' bt_orden.
            tbOt = CType(fn.crear_cuadro_herramienta(2, "tb_ot", "", "", 1), TextBox)
            tlpOt.Controls.Add(tbOt, 0, 1)
            tlpOt.SetColumnSpan(tbOt, 3)
            btGuardar.Enabled = True
            btEliminar.Enabled = False
            btOrden.Enabled = False
        Else
            For Each ctl As Control In fn.ObtenerControles(Of TextBox)(tlpOt)
                If ctl.Name = "tb_ot" Then
                    tbOt = CType(ctl, TextBox)
                    tlpOt.Controls.Remove(tbOt)
                    Exit For
                End If
            Next
            tbOt = CType(fn.crear_cuadro_herramienta(2, "tb_ot", "", "", 1), TextBox)
            lbxOt = CType(fn.crear_cuadro_herramienta(9, "lbx_ot", "", "", 1), ListBox)
            lbxOt.Visible = False
            ' The list is read once, when this branch runs, and is handed to the Empleado instance
            ' behind the autocomplete handlers below.
            Dim consulta As String = "SELECT id_ot as id, cod_ot as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & CStr(_asunto) & ";"
            Dim lista As List(Of String) = fn.consulta_lista_string(consulta)
            Dim emp As New Empleado(_auth_id, lista, CStr(Now))
            AddHandler tbOt.TextChanged, AddressOf emp.tb_TextChanged
            AddHandler tbOt.Click, AddressOf emp.input_Click
            AddHandler lbxOt.KeyUp, AddressOf emp.lista_autocomplete_KeyUp
            ' bt_orden_ot is a second TextChanged handler on the same box, so it runs after
            ' emp.tb_TextChanged, in the order the handlers were added.
            AddHandler tbOt.TextChanged, AddressOf bt_orden_ot
            tlpOt.Controls.Add(tbOt, 0, 1)
            tlpOt.SetColumnSpan(tbOt, 3)
            tlpOt.Controls.Add(lbxOt, 0, 2)
            tlpOt.SetColumnSpan(lbxOt, 3)
            tlpOt.SetRowSpan(lbxOt, 2)
            btGuardar.Enabled = False
            btEliminar.Enabled = True
            btOrden.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs on each text change of the autocomplete tb_ot. Once the text holds both parentheses, it
    ''' stores a Tnp query for the OT code in bt_orden's Tag. It also shows the first row of the
    ''' OT's id lookup on bt_orden as a rendered image. Text without parentheses leaves bt_orden
    ''' unchanged.
    ''' </summary>
    Private Sub bt_orden_ot(sender As Object, e As EventArgs)
        Dim fn As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim btOrden As New Button()
        Dim tb As New TextBox()
        tb = CType(sender, TextBox)
        Dim gb As New GroupBox()
        Dim posEspacio, longitud As Integer
        Dim codOt, idOt, consulta As String
        Dim lista As List(Of String)
        Dim textoOrden As String
        Dim imagen As Bitmap
        For Each ctl As Control In fn.ObtenerControles(Of GroupBox)(Me)
            If ctl.Name = "gb_tnp" Then
                gb = CType(ctl, GroupBox)
                Exit For
            End If
        Next
        For Each ctl As Control In fn.ObtenerControles(Of Button)(gb)
            If ctl.Name = "bt_orden" Then
                btOrden = CType(ctl, Button)
                Exit For
            End If
        Next
        If tb.Text.Contains("(") And tb.Text.Contains(")") Then
            ' InStr is 1-based, so its result is also the 0-based start of the text after the
            ' first space. For "(57) A-100", posEspacio is 5, longitud is 10 - 5 = 5 and codOt is
            ' "A-100". With no space, InStr gives 0 and codOt is the whole text.
            posEspacio = InStr(tb.Text, " ")
            longitud = tb.Text.Length - posEspacio
            codOt = tb.Text.Substring(posEspacio, longitud)
            idOt = fn.id_dato(tb.Text)
            ' Tag keeps the query for the 'Tnp' rows with this code, highest indice first; this
            ' method only stores it and does not run it.
            consulta = "SELECT indice as cod, id_ot as id FROM DodoM_ots " & vbCrLf & "WHERE f_eliminar IS NULL AND ot_tnp = 'Tnp' AND id_asunto = " & CStr(_asunto) & " AND cod_ot = '" & MySqlHelper.EscapeString(codOt) & "' ORDER BY indice DESC;"
            btOrden.Tag = consulta
            ' The lookup goes by id_ot rather than by code, so the row shown belongs to the picked
            ' OT itself.
            lista = fn.consulta_lista_string("SELECT indice as cod, id_ot as id FROM DodoM_ots " & vbCrLf & "WHERE f_eliminar IS NULL AND id_asunto = " & CStr(_asunto) & " AND id_ot = '" & MySqlHelper.EscapeString(idOt) & "';")
            ' Without a matching row the button is left as it is.
            If lista.Count = 0 Then Return
            btOrden.Text = lista(0)
            ' Only the text after the first ")" of that row goes into the image. The button's own
            ' text is then hidden by a transparent fore colour and a 3-point font.
            textoOrden = btOrden.Text.Split(New Char() {")"c})(1)
            imagen = fn.convertir_texto_imagen(textoOrden, 0, 12)
            ' The replaced bitmap is disposed after the swap, so repeated keystrokes do not leave
            ' old images undisposed; it is kept when the same instance is reassigned.
            Dim imagenAnterior As System.Drawing.Image = btOrden.BackgroundImage
            btOrden.BackgroundImage = imagen
            If imagenAnterior IsNot Nothing AndAlso imagenAnterior IsNot imagen Then imagenAnterior.Dispose()
            btOrden.BackgroundImageLayout = ImageLayout.Center
            btOrden.TextImageRelation = TextImageRelation.ImageAboveText
            btOrden.ForeColor = System.Drawing.Color.Transparent
            btOrden.TextAlign = ContentAlignment.BottomLeft
            ' The font is recreated only when its size differs, so later text changes keep the
            ' existing Font.
            If btOrden.Font.Size <> 3.0F Then
                btOrden.Font = New System.Drawing.Font("arial", 3.0F, FontStyle.Regular)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves a new OT from tb_ot and the checked radio button in tlp_ot, whose Tag gives the type.
    ''' After confirmation it inserts the OT, its first state row and a client-data row. When the
    ''' type is "Tnp", it also inserts a tnp and its state row. On success it unchecks ck_new and
    ''' writes "(id) code" into tb_ot.
    ''' </summary>
    Private Sub bt_guardar_ot(sender As Object, e As EventArgs)
        Dim fn As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim boton As New Button()
        boton = CType(sender, Button)
        Dim codOt As String = ""
        Dim indice As Integer = 1
        Dim tipo As String = ""
        Dim gb As New GroupBox()
        Dim tlpOt As TableLayoutPanel
        Dim tbOt As TextBox
        Dim rbTipo As RadioButton
        Dim idEstado As Integer
        Dim maxIndice As String
        Dim idOt As Integer
        Dim ckNew As CheckBox
        For Each ctl As Control In fn.ObtenerControles(Of GroupBox)(Me)
            If ctl.Name = "gb_tnp" Then
                gb = CType(ctl, GroupBox)
                Exit For
            End If
        Next
        tlpOt = New TableLayoutPanel()
        For Each ctl As Control In fn.ObtenerControles(Of TableLayoutPanel)(gb)
            If ctl.Name = "tlp_ot" Then
                tlpOt = CType(ctl, TableLayoutPanel)
                Exit For
            End If
        Next
        tbOt = New TextBox()
        For Each ctl As Control In fn.ObtenerControles(Of TextBox)(tlpOt)
            If ctl.Name = "tb_ot" Then
                tbOt = CType(ctl, TextBox)
                Exit For
            End If
        Next
        rbTipo = New RadioButton()
        ' This is Nothing when no radio button is checked, and saving is then cancelled below.
        ' One type must be selected before saving.
        rbTipo = tlpOt.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        If tbOt.Text.Length = 0 Then
            MsgBox("Introduzca un número de ot. Proceso cancelado", MsgBoxStyle.OkOnly)
            Return
        End If
        If rbTipo Is Nothing Then
            MsgBox("Seleccione un tipo. Proceso cancelado", MsgBoxStyle.OkOnly)
            Return
        End If
        codOt = tbOt.Text
        tipo = CStr(rbTipo.Tag)
        idEstado = 1
        ' MAX(indice) covers every row with this code, deleted ones included and with no asunto
        ' filter. An existing maximum of 2 gives indice 3; an empty result keeps the default of 1.
        maxIndice = fn.Consulta_string("SELECT MAX(indice) as indice FROM DodoM_ots WHERE cod_ot = '" & MySqlHelper.EscapeString(codOt) & "';", "indice")
        If Not (IsDBNull(maxIndice) Or maxIndice = "") Then
            indice = Integer.Parse(maxIndice) + 1
        End If
        ' Nothing is written until the user confirms; Cancel returns before ck_new or tb_ot are
        ' touched.
        If MsgBox("¿Va a crear el/la " & tipo & " con número " & codOt & ", si es correcto pulsa Aceptar, en caso contrario Cancelar?", MsgBoxStyle.OkCancel) = MsgBoxResult.Ok Then
            Dim dtOt As New DataTable()
            dtOt.Columns.Add("cod_ot")
            dtOt.Columns.Add("indice")
            dtOt.Columns.Add("ot_tnp")
            dtOt.Columns.Add("id_asunto")
            dtOt.Columns.Add("id_ot_t_estado")
            dtOt.Columns.Add("e_crear")
            dtOt.Columns.Add("f_crear")
            dtOt.Rows.Add(codOt, indice, tipo, _asunto, idEstado, _auth_id, Now)
            ' The returned id_ot links every later row of this save: the state row, the
            ' client-data row and, for Tnp, the tnp row.
            idOt = fn.insert_tabla(dtOt, "DodoM_ots")
            Dim dtEstado As New DataTable()
            dtEstado.Columns.Add("id_ot")
            dtEstado.Columns.Add("id_ot_t_estado")
            dtEstado.Columns.Add("e_crear")
            dtEstado.Columns.Add("f_crear")
            dtEstado.Rows.Add(idOt, idEstado, _auth_id, Now)
            fn.insert_tabla(dtEstado, "DodoM_ots_estados")
            Dim idTipoNot As Integer = 6
            Dim dtDatosCliente As New DataTable()
            dtDatosCliente.Columns.Add("id_ot")
            dtDatosCliente.Columns.Add("id_tipo_not")
            dtDatosCliente.Columns.Add("e_crear")
            dtDatosCliente.Columns.Add("f_crear")
            dtDatosCliente.Rows.Add(idOt, idTipoNot, _auth_id, Now)
            fn.insert_tabla(dtDatosCliente, "DodoM_ots_datos_cliente")
            If tipo = "Tnp" Then
                ' numero_tnp is counted per asunto: one above the highest non-deleted tnp number
                ' among the asunto's OTs. An asunto with tnps 1 and 2 gets 3, and one with none
                ' gets 1 through IFNULL.
                Dim numeroTnp As String = fn.Consulta_string("SELECT IFNULL(max(t.numero_tnp), 0) + 1 as tnp FROM DodoM_ots as o LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar IS NULL WHERE o.id_asunto = " & CStr(_asunto), "tnp")
                Dim idEstadoTnp As Integer = 1
                Dim dtTnp As New DataTable()
                dtTnp.Columns.Add("id_ot")
                dtTnp.Columns.Add("numero_tnp")
                dtTnp.Columns.Add("e_crear")
                dtTnp.Columns.Add("f_crear")
                dtTnp.Rows.Add(idOt, numeroTnp, _auth_id, Now)
                ' The tnp's own id links its state row, as id_ot does for the OT's state row.
                Dim idTnp As Integer = fn.insert_tabla(dtTnp, "DodoM_ots_tnps")
                Dim dtTnpEstado As New DataTable()
                dtTnpEstado.Columns.Add("id_tnp")
                dtTnpEstado.Columns.Add("id_ot_tnp_t_estado")
                dtTnpEstado.Columns.Add("e_crear")
                dtTnpEstado.Columns.Add("f_crear")
                dtTnpEstado.Rows.Add(idTnp, idEstadoTnp, _auth_id, Now)
                fn.insert_tabla(dtTnpEstado, "DodoM_ots_tnps_estados")
            End If
            MsgBox("Se ha creado la/el " & tipo & " indicada/o", MsgBoxStyle.OkOnly)
        Else
            MsgBox("Proceso cancelado", MsgBoxStyle.OkOnly)
            Return
        End If
        ckNew = New CheckBox()
        For Each ctl As Control In fn.ObtenerControles(Of CheckBox)(tlpOt)
            If ctl.Name = "ck_new" Then
                ckNew = CType(ctl, CheckBox)
                Exit For
            End If
        Next
        ckNew.Checked = False
        ' tb_ot is looked up again instead of reusing tbOt, since ck_new_ replaces that control
        ' with a new one whenever it runs.
        For Each ctl As Control In fn.ObtenerControles(Of TextBox)(tlpOt)
            If ctl.Name = "tb_ot" Then
                tbOt = CType(ctl, TextBox)
                Exit For
            End If
        Next
        ' Writes the format that bt_orden_ot parses: idOt 57 and code "A-100" give "(57) A-100".
        tbOt.Text = "(" & CStr(idOt) & ") " & codOt
    End Sub

    ''' <summary>
    ''' Opens Resultado_ot_por_contrato with every non-deleted OT, across all asuntos, whose code
    ''' contains the tb_ot text beside the clicked button. The new form gets this form's ids, its
    ''' permissions and a reference back here. The query always runs, but the form opens only when
    ''' the permission check passes.
    ''' </summary>
    Private Sub buscar_ot_en_contratos(sender As Object, e As EventArgs)
        Dim fn As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim fExcel As New Formatos_Excel(CStr(_asunto), _auth_id, _id_cliente)
        Dim boton As New Button()
        boton = CType(sender, Button)
        Dim textoOt As String = ""
        Dim dt As DataTable
        ' tb_ot is searched among the button's siblings, not in gb_tnp. If none is found, textoOt
        ' stays empty and LIKE '%%' matches every code.
        For Each ctl As Control In fn.ObtenerControles(Of TextBox)(boton.Parent)
            If ctl.Name = "tb_ot" Then
                Dim tb As New TextBox()
                tb = CType(ctl, TextBox)
                textoOt = tb.Text
                Exit For
            End If
        Next
        dt = New DataTable()
        ' GROUP BY o.id_ot keeps one row per OT even when several client-data rows join to it.
        dt = fn.Consulta_datatable("SELECT " & vbCrLf & "o.id_ot," & vbCrLf & "a.asunto," & vbCrLf & "o.cod_ot," & vbCrLf & "o.indice," & vbCrLf & "d.descripcion as descripcion_ot," & vbCrLf & "o.ot_tnp" & vbCrLf & "FROM DodoM_ots as o " & vbCrLf & "LEFT JOIN asuntos as a ON a.id_asunto=o.id_asunto" & vbCrLf & "LEFT JOIN DodoM_ots_datos_cliente as d ON d.id_ot=o.id_ot and d.f_eliminar IS NULL" & vbCrLf & "WHERE o.cod_ot LIKE '%" & MySqlHelper.EscapeString(textoOt) & "%' AND o.f_eliminar IS NULL GROUP BY o.id_ot" & vbCrLf & "ORDER BY cod_ot ASC;")
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_resultado_ot_por_contrato", Me) Then
            Dim frm As New Resultado_ot_por_contrato() With {._asunto = _asunto, .dt = dt, ._auth_id = _auth_id, ._id_cliente = _id_cliente, ._permisos = _permisos, ._permisos_cptcn = _permisos_cptcn, .formllamador = Me}
            frm.Show()
            ' Activation goes to the instance just shown.
            For Each frmAbierto As Form In Application.OpenForms
                If frmAbierto Is frm Then
                    frmAbierto.Activate()
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Runs only on Enter with exactly 17 characters in the text box, and switches the form to
    ''' another asunto. It updates _asunto and the title, and rebuilds the OT group box at column 2,
    ''' row 0. It then runs cargar_preciario and gives every button in the layout its Tag as a
    ''' tooltip.
    ''' </summary>
    Private Sub cargar_ot_cambio_contrato(sender As Object, e As KeyEventArgs)
        Dim fn As New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        Dim fExcel As New Formatos_Excel(CStr(_asunto), _auth_id, _id_cliente)
        Dim tb As TextBox
        Dim asunto As String
        Dim gb As GroupBox
        Dim tt As ToolTip
        If e.KeyCode = Keys.Return Then
            tb = New TextBox()
            tb = CType(sender, TextBox)
            If tb.TextLength = 17 Then
                ' _asunto is set first because the title query and every Funciones built
                ' afterwards in these handlers take their asunto from it.
                _asunto = CInt(fn.id_dato(tb.Text))
                asunto = fn.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & CStr(_asunto), "asunto")
                Me.ResetText()
                Text = "Formato_tnp " & asunto
                ' The old group box is taken out of its cell and disposed before the new one is
                ' added there, so its controls are released.
                Dim gbAnterior As Control = tlp_formato_tnp.GetControlFromPosition(2, 0)
                tlp_formato_tnp.Controls.Remove(gbAnterior)
                If gbAnterior IsNot Nothing Then gbAnterior.Dispose()
                gb = New GroupBox()
                gb = CType(crear_gb_ot_tnp(), GroupBox)
                tlp_formato_tnp.Controls.Add(gb, 2, 0)
                tlp_formato_tnp.SetColumnSpan(gb, 2)
                tlp_formato_tnp.SetRowSpan(gb, 4)
                ' cargar_preciario is reached by raising Click on a button that is never placed on
                ' the form, so that handler gets this detached button as its sender.
                Dim btPreciario As New Button()
                AddHandler btPreciario.Click, AddressOf cargar_preciario
                btPreciario.PerformClick()
                ' Disposing the previous ToolTip drops the tips it set, before a new one is made
                ' and kept in _ttBotones.
                If _ttBotones IsNot Nothing Then _ttBotones.Dispose()
                tt = New ToolTip()
                _ttBotones = tt
                ' Each button's Tag is used as its tooltip text; CStr of a missing Tag gives an
                ' empty string.
                For Each bt As Button In fn.ObtenerControles(Of Button)(tlp_formato_tnp)
                    Dim btn As New Button()
                    btn = bt
                    tt.SetToolTip(btn, CStr(btn.Tag))
                Next
            End If
        End If
    End Sub

End Class
