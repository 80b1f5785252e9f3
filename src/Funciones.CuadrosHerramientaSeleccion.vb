' Creates WinForms controls from a numeric type code, reads values back out of them, and parses
' the "(id) code" strings built from query results. A group of click handlers marks one chosen
' button with a PaleGreen background and a flag of 1, held in Tag or in AccessibleDescription, and
' resets its sibling buttons to 0. contar_seleccionados and contar_grabar later read Tag flags on
' GroupBoxes and on the grandparents of checked boxes. Other helpers run SQL through Conexion,
' Consulta_datatable and Consulta_string to test whether rows exist, or build one-row DataTables
' from a column list and a Hashtable. Combo binding and selection, diacritic stripping and a
' maximum over slash-separated hours complete the set.
Imports MySqlConnector
Imports System.Globalization
Imports System.Text

Partial Public Class Funciones

    ''' <summary>
    ''' Branches on codes 1 to 11 and returns a ComboBox, TextBox, DateTimePicker, Label, Button,
    ''' CheckBox, ToolStrip, NumericUpDown, ListBox, GroupBox or RadioButton, in that order. Most of
    ''' them get the given name, Tag, Fill docking and a 1-pixel margin.
    ''' </summary>
    Public Function crear_cuadro_herramienta(id_cuadro_herramienta As Integer,
                                             nombre As String,
                                             texto As String,
                                             tag As String,
                                             activo As Integer) As Object

        ' Only activo = 1 enables the control. Every other value, 0 and 2 included, leaves it
        ' disabled.
        Dim habilitado As Boolean = IIf(activo = 1, True, False)
        Dim cb As New ComboBox

        If id_cuadro_herramienta = 1 Then
            cb.Name = nombre
            cb.Dock = DockStyle.Fill
            cb.Margin = New Padding(1)
            cb.DropDownStyle = ComboBoxStyle.DropDown
            cb.AutoCompleteMode = AutoCompleteMode.SuggestAppend
            cb.AutoCompleteSource = AutoCompleteSource.ListItems
            cb.SelectedText = 0
            cb.Tag = tag
            cb.Enabled = habilitado
            Return cb
        ElseIf id_cuadro_herramienta = 2 Then
            Dim tb As New TextBox
            tb.Name = nombre
            tb.Text = texto
            tb.TextAlign = HorizontalAlignment.Left
            tb.Dock = DockStyle.Fill
            tb.Margin = New Padding(1)
            tb.Multiline = False
            tb.Tag = tag
            tb.Enabled = habilitado
            ' Every TextBox built here sends its key presses to BloquearIntro.
            AddHandler tb.KeyPress, AddressOf BloquearIntro
            Return tb
        ElseIf id_cuadro_herramienta = 3 Then
            Dim dtp As New DateTimePicker
            dtp.Name = nombre
            dtp.Format = DateTimePickerFormat.Short
            dtp.Dock = DockStyle.Fill
            dtp.Tag = tag
            dtp.Enabled = habilitado
            ' Any exception from FechaTrabajoSesion.AplicarPorDefecto is swallowed, so the picker
            ' is still returned with whatever value it already held.
            Try
                FechaTrabajoSesion.AplicarPorDefecto(dtp)
            Catch
            End Try

            Return dtp
        ElseIf id_cuadro_herramienta = 4 Then
            Dim lb As New Label
            lb.Name = nombre
            lb.Text = texto
            lb.Dock = DockStyle.Fill
            lb.Margin = New Padding(1)
            lb.TextAlign = ContentAlignment.MiddleCenter
            lb.Tag = tag
            lb.Enabled = habilitado
            Return lb
        ElseIf id_cuadro_herramienta = 5 Then
            Dim btn As New Button
            btn.Name = nombre
            btn.Text = texto
            btn.Tag = tag
            btn.Dock = DockStyle.Fill
            btn.Margin = New Padding(1)
            btn.FlatStyle = FlatStyle.Flat
            btn.FlatAppearance.MouseOverBackColor = Color.PaleGreen
            btn.FlatAppearance.BorderSize = 1
            btn.FlatAppearance.BorderColor = Color.DarkGray
            btn.BackColor = Color.Transparent
            btn.TextAlign = ContentAlignment.MiddleCenter
            btn.Enabled = habilitado
            Return btn
        ElseIf id_cuadro_herramienta = 6 Then
            Dim chk As New CheckBox
            chk.Name = nombre
            chk.Text = texto
            chk.Dock = DockStyle.Fill
            chk.Margin = New Padding(1)
            chk.TextAlign = ContentAlignment.MiddleCenter
            chk.Tag = tag
            chk.Enabled = habilitado
            chk.Checked = False
            Return chk
        ElseIf id_cuadro_herramienta = 7 Then
            Dim ts As New ToolStrip
            ts.Name = nombre
            ts.Dock = DockStyle.Fill
            ts.Margin = New Padding(1)
            ts.Tag = tag
            ts.Enabled = habilitado
            Return ts
        ElseIf id_cuadro_herramienta = 8 Then
            Dim nup As New NumericUpDown
            nup.Name = nombre
            nup.Dock = DockStyle.Fill
            nup.Margin = New Padding(1)
            nup.Tag = tag
            nup.Enabled = habilitado
            nup.TextAlign = HorizontalAlignment.Center
            ' Limits the control to whole numbers from 0 to 100.
            nup.Maximum = 100
            nup.Minimum = 0
            nup.DecimalPlaces = 0
            Return nup
        ElseIf id_cuadro_herramienta = 9 Then
            Dim lstb As New ListBox
            lstb.Name = nombre
            lstb.Dock = DockStyle.Fill
            lstb.Margin = New Padding(1)
            lstb.Tag = tag
            lstb.Enabled = habilitado
            Return lstb
        ElseIf id_cuadro_herramienta = 10 Then
            Dim gpb As New GroupBox
            gpb.Name = nombre
            gpb.Text = texto
            gpb.Dock = DockStyle.Fill
            gpb.Margin = New Padding(1)
            gpb.Tag = tag
            gpb.Enabled = habilitado
            Return gpb
        ElseIf id_cuadro_herramienta = 11 Then
            Dim rdbt As New RadioButton
            rdbt.Name = nombre
            rdbt.Text = texto
            rdbt.Dock = DockStyle.Fill
            rdbt.Margin = New Padding(1)
            rdbt.Tag = tag
            Return rdbt
        End If

        ' Any code outside 1 to 11 returns Nothing, so callers that add the result to a layout
        ' must check for it.
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads columns id and cod from each row and formats them as "(id) cod", so id 7 with cod
    ''' "ABC" gives "(7) ABC". Repeated strings are dropped, and each kept string stays in the
    ''' position where it first appeared. This is the format that id_dato and codigo_empleado parse.
    ''' </summary>
    Public Function consulta_lista_string(sql As String) As List(Of String)
        Dim lista As New List(Of String)
        Dim str As String = ""

        ' A new Conexion is built for every call and opened only when IsOpen reports it closed.
        Dim conexion As New Conexion(Nothing)
        If conexion.IsOpen() = False Then
            conexion.AbrirConexion(True)
        End If

        Dim dr As MySqlDataReader = conexion.Consulta(sql)
        While dr.Read
            str = ""
            str = "(" & dr.Item("id") & ") " & dr.Item("cod")
            If lista.Contains(str) = False Then
                lista.Add(str)
            End If
        End While
        ' The reader is closed before the connection is closed.
        dr.Close()
        conexion.CerrarConexion()

        Return lista
    End Function

    ''' <summary>
    ''' Returns a string for the control type it is given. A TextBox gives the text between its
    ''' parentheses, or "-1" when it has none. A ComboBox gives its SelectedValue. A DateTimePicker
    ''' gives its date as yyyy-MM-dd. Any other object gives "". The "-1" marker is the value that
    ''' casar_tabla_hashtable skips.
    ''' </summary>
    Public Function dato_campo_requerido(ByVal obj As Object) As String
        Dim valor As String = ""

        If TypeOf obj Is System.Windows.Forms.TextBox Then
            Dim tb As New TextBox
            tb = obj
            ' "And" evaluates both Contains calls. A text such as "(12) Foo" passes the check and
            ' yields "12".
            If tb.Text.Contains("(") And tb.Text.Contains(")") Then
                valor = id_dato(tb.Text)
            Else
                valor = "-1"
            End If
        ElseIf TypeOf obj Is System.Windows.Forms.ComboBox Then
            Dim cb As New ComboBox
            cb = obj
            valor = cb.SelectedValue
        ElseIf TypeOf obj Is System.Windows.Forms.DateTimePicker Then
            Dim dtp As New DateTimePicker
            dtp = obj
            valor = dtp.Value.ToString("yyyy-MM-dd")
        End If

        Return valor
    End Function

    ''' <summary>
    ''' Returns the text between the first "(" and the first ")". If either character is missing, it
    ''' returns the input unchanged.
    ''' </summary>
    Public Function id_dato(ByVal txt As String) As String
        Dim id As String = ""

        Dim iparentesis As String = "("
        Dim dparentesis As String = ")"
        If txt.Contains(iparentesis) = False Or txt.Contains(dparentesis) = False Then
            id = txt
        Else
            ' With "(45) Perez", tam1 = 1 and tam2 = 3, so Substring(1, 2) gives "45". If ")"
            ' comes before "(", the length is negative and Substring throws
            ' ArgumentOutOfRangeException.
            Dim tam1 As Integer = txt.IndexOf(iparentesis) + 1
            Dim tam2 As Integer = txt.IndexOf(dparentesis)
            id = txt.Substring(tam1, tam2 - tam1)
        End If

        Return id
    End Function

    ''' <summary>
    ''' Scans the GroupBoxes returned by ObtenerControles. When several share the name, the last
    ''' match wins. When none matches, the result is a new GroupBox that belongs to no form, not
    ''' Nothing.
    ''' </summary>
    Public Function obtener_groupbox(nombre As String, f As Form) As GroupBox
        Dim gb As New GroupBox
        For Each ctl As Control In ObtenerControles(Of GroupBox)(f)
            If ctl.Name = nombre Then
                gb = ctl
            End If
        Next

        Return gb
    End Function

    ''' <summary>
    ''' Works the same way as obtener_groupbox. With no match it returns a new Button whose Text is
    ''' empty, which existe_parte relies on to return False.
    ''' </summary>
    Public Function obtener_button(nombre As String, f As Form) As Button
        Dim bt As New Button
        For Each ctl As Control In ObtenerControles(Of Button)(f)
            If ctl.Name = nombre Then
                bt = ctl
            End If
        Next

        Return bt
    End Function

    ''' <summary>
    ''' Parses the text between the first parentheses as an Integer. "(103) Ana" gives tam1 = 1 and
    ''' tam2 = 3, so the substring length is 3 and the result is 103. Text without both parentheses
    ''' gives -1. Non-numeric text inside them makes the implicit conversion throw.
    ''' </summary>
    Public Function codigo_empleado(ByVal txt As String) As Integer
        Dim cod As Integer
        Dim iparentesis As String = "("
        Dim dparentesis As String = ")"
        If txt.Contains(iparentesis) = False Or txt.Contains(dparentesis) = False Then
            cod = -1
        Else
            Dim tam1 As Integer = txt.IndexOf(iparentesis) + 1
            Dim tam2 As Integer = txt.IndexOf(dparentesis) - 1
            cod = txt.Substring(tam1, tam2 - tam1 + 1)
        End If

        Return cod
    End Function

    ''' <summary>
    ''' Counts the GroupBoxes returned by ObtenerControles for the panel whose Tag compares equal to
    ''' 1, which is the mark set by the selection handlers below.
    ''' </summary>
    Public Function contar_seleccionados(tlp As TableLayoutPanel) As Integer
        Dim num As Integer = 0
        For Each gpb As GroupBox In ObtenerControles(Of GroupBox)(tlp)
            If gpb.Tag = 1 Then num += 1
        Next

        Return num
    End Function

    Public Function contar_grabar(tlp As TableLayoutPanel) As Integer
        Dim num As Integer = 0

        For Each ctl As CheckBox In ObtenerControles(Of CheckBox)(tlp)
            Dim chk As New CheckBox
            chk = ctl
            ' Counts a CheckBox only when it is checked and its grandparent's Tag is 1. Because
            ' "And" does not short-circuit, Parent.Parent is read even for unchecked boxes, so
            ' every box needs two ancestors or a NullReferenceException follows.
            If chk.Checked And chk.Parent.Parent.Tag = 1 Then
                num += 1
            End If
        Next


        Return num
    End Function

    ''' <summary>
    ''' A left click resets every button in the grandparent GroupBox to the default colour with Tag
    ''' 0, then marks the sender PaleGreen with Tag 1. A right click clears only the sender. Other
    ''' mouse buttons change nothing.
    ''' </summary>
    Public Sub seleccionar_boton_unico(sender As Button, ev As EventArgs)
        Dim e = If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)) ' Bajo Mono el clic llega con EventArgs.Empty: sin datos del ratón es un clic izquierdo.
        Dim btn As New Button
        btn = sender
        Dim Gpb As New GroupBox
        ' The grandparent must be a GroupBox. Any other container makes this assignment throw
        ' InvalidCastException.
        Gpb = btn.Parent.Parent

        If e.Button = MouseButtons.Left Then
            For Each ctl As Control In ObtenerControles(Of Button)(Gpb)
                ' The name test applies to the clicked button, not to each ctl. Clicking bt_buscar
                ' therefore leaves the other buttons as they were and only marks bt_buscar.
                If btn.Name <> "bt_buscar" Then
                    ctl.BackColor = SystemColors.Control
                    ctl.Tag = 0
                End If
            Next
            btn.BackColor = Color.PaleGreen
            btn.Tag = 1
        Else

            If e.Button = MouseButtons.Right Then
                btn.BackColor = SystemColors.Control
                btn.Tag = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Behaves like seleccionar_boton_unico, but the group is the button's direct parent, which
    ''' must be a TableLayoutPanel.
    ''' </summary>
    Public Sub seleccionar_boton_unico_tlp(sender As Button, ev As EventArgs)
        Dim e = If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Dim btn As New Button
        btn = sender
        Dim tlp As New TableLayoutPanel
        tlp = btn.Parent

        If e.Button = MouseButtons.Left Then
            For Each ctl As Control In ObtenerControles(Of Button)(tlp)
                If btn.Name <> "bt_buscar" Then
                    ctl.BackColor = SystemColors.Control
                    ctl.Tag = 0
                End If
            Next
            btn.BackColor = Color.PaleGreen
            btn.Tag = 1
        Else

            If e.Button = MouseButtons.Right Then
                btn.BackColor = SystemColors.Control
                btn.Tag = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same logic as seleccionar_boton_unico_tlp, but the flag is kept as "0" or "1" text in
    ''' AccessibleDescription, and Tag is left untouched. Code that reads this selection must look
    ''' at AccessibleDescription.
    ''' </summary>
    Public Sub seleccionar_boton_unico_tlp_gpt(sender As Button, ev As EventArgs)
        Dim e = If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Dim btn As New Button
        btn = sender
        Dim tlp As New TableLayoutPanel
        tlp = btn.Parent

        If e.Button = MouseButtons.Left Then
            For Each ctl As Control In ObtenerControles(Of Button)(tlp)
                If btn.Name <> "bt_buscar" Then
                    ctl.BackColor = SystemColors.Control
                    ctl.AccessibleDescription = 0
                End If
            Next
            btn.BackColor = Color.PaleGreen
            btn.AccessibleDescription = 1
        Else

            If e.Button = MouseButtons.Right Then
                btn.BackColor = SystemColors.Control
                btn.AccessibleDescription = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks up at most four ancestors to find the nearest GroupBox and exits unchanged if none is
    ''' found. If the chain reaches Nothing sooner, reading Parent throws. There is no mouse-button
    ''' test, so any click marks the sender and unmarks its siblings.
    ''' </summary>
    Public Sub seleccionar_boton_unico_groupbox(sender As Button, e As EventArgs)
        Dim btn As New Button
        btn = sender
        Dim Gpb As New GroupBox
        Dim ctl As New Control
        ctl = btn.Parent

        If TypeOf ctl Is GroupBox Then
            Gpb = ctl
        Else
            ctl = ctl.Parent
            If TypeOf ctl Is GroupBox Then
                Gpb = ctl
            Else
                ctl = ctl.Parent
                If TypeOf ctl Is GroupBox Then
                    Gpb = ctl
                Else
                    ctl = ctl.Parent
                    If TypeOf ctl Is GroupBox Then
                        Gpb = ctl
                    Else
                        Exit Sub
                    End If
                End If

            End If
        End If


        For Each boton As Control In ObtenerControles(Of Button)(Gpb)
            If btn.Name <> "bt_buscar" Then
                boton.Tag = 0
                boton.BackColor = SystemColors.Control
            End If
        Next
        btn.BackColor = Color.PaleGreen
        btn.Tag = 1
    End Sub

    ''' <summary>
    ''' Same ancestor search as seleccionar_boton_unico_groupbox, with the flag stored in
    ''' AccessibleDescription instead of Tag.
    ''' </summary>
    Public Sub seleccionar_boton_unico_groupbox_gpt(sender As Button, e As EventArgs)
        Dim btn As New Button
        btn = sender
        Dim Gpb As New GroupBox
        Dim ctl As New Control
        ctl = btn.Parent

        If TypeOf ctl Is GroupBox Then
            Gpb = ctl
        Else
            ctl = ctl.Parent
            If TypeOf ctl Is GroupBox Then
                Gpb = ctl
            Else
                ctl = ctl.Parent
                If TypeOf ctl Is GroupBox Then
                    Gpb = ctl
                Else
                    ctl = ctl.Parent
                    If TypeOf ctl Is GroupBox Then
                        Gpb = ctl
                    Else
                        Exit Sub
                    End If
                End If

            End If
        End If

        For Each boton As Control In ObtenerControles(Of Button)(Gpb)
            If btn.Name <> "bt_buscar" Then
                boton.AccessibleDescription = 0
                boton.BackColor = SystemColors.Control
            End If
        Next
        btn.BackColor = Color.PaleGreen
        btn.AccessibleDescription = 1
    End Sub

    ''' <summary>
    ''' Same as a left click in seleccionar_boton_unico, applied whatever the event data. The
    ''' grandparent must again be a GroupBox.
    ''' </summary>
    Public Sub seleccionar_boton(sender As Button, e As EventArgs)
        Dim btn As New Button
        btn = sender
        Dim Gpb As New GroupBox
        Gpb = btn.Parent.Parent


        For Each ctl As Control In ObtenerControles(Of Button)(Gpb)
            If btn.Name <> "bt_buscar" Then
                ctl.Tag = 0
                ctl.BackColor = SystemColors.Control
            End If
        Next
        btn.BackColor = Color.PaleGreen
        btn.Tag = 1
    End Sub

    ''' <summary>
    ''' A left click toggles only the sender, so several buttons can be marked at once. A button
    ''' whose Tag is still Nothing does not compare equal to 1, so its first click marks it. Other
    ''' mouse buttons are ignored.
    ''' </summary>
    Public Sub seleccionar_boton_tlp(sender As Button, ev As EventArgs)
        Dim e = If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Dim btn As New Button
        btn = sender

        If e.Button = MouseButtons.Left Then
            If btn.Tag = 1 Then
                btn.BackColor = SystemColors.Control
                btn.Tag = 0
            Else
                btn.BackColor = Color.PaleGreen
                btn.Tag = 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty table whose columns are the cod_campo values flagged for the element, plus
    ''' one blank row ready to be filled. The Integer id is concatenated straight into the SQL. A
    ''' repeated cod_campo makes Columns.Add throw DuplicateNameException.
    ''' </summary>
    Public Function recuperar_campos_de_tabla(id_elelment As Integer) As DataTable
        Dim dt_elements_fields As New DataTable
        Dim t As DataTable = Consulta_datatable("SELECT cod_campo FROM DodoM_campos WHERE is_campo = '1' AND is_casar_tabla_hashtable = '1' AND id_element = " & id_elelment)

        For Each r As Object In t.Rows
            dt_elements_fields.Columns.Add(r("cod_campo"))
        Next
        dt_elements_fields.Rows.Add()
        Return dt_elements_fields

    End Function

    ''' <summary>
    ''' Builds a table of at most one row. From dt, only the e_crear and f_crear columns are carried
    ''' over, filled with _auth_id and the current time. Each Hashtable entry whose value is not
    ''' "-1" then becomes a column with that value. For example, dt with columns a and e_crear plus
    ''' {x:"5", y:"-1"} gives columns e_crear and x with values _auth_id and "5".
    ''' </summary>
    Public Function casar_tabla_hashtable(dt As DataTable, htb As Hashtable) As DataTable

        Dim dt_result As New DataTable
        ' Recuperamos los datos en la datatable dt_result
        For Each c As DataColumn In dt.Columns
            Dim col As String = c.ColumnName
            If col = "e_crear" Then
                If dt_result.Rows.Count = 0 Then dt_result.Rows.Add()
                Dim dc As New DataColumn
                dc = dt_result.Columns.Add(col)
                dt_result.Rows.Item(0)(dc) = _auth_id
            ElseIf col = "f_crear" Then
                If dt_result.Rows.Count = 0 Then dt_result.Rows.Add()
                Dim dc As New DataColumn
                dc = dt_result.Columns.Add(col)
                ' Now.ToString() uses the current culture's date format, so the stored text
                ' depends on the machine's settings.
                dt_result.Rows.Item(0)(dc) = Now.ToString()
            Else
                Continue For
            End If
        Next
        Dim c1 As Integer = 0

        ' Hashtable enumeration order is not defined, so column order can vary between runs. A key
        ' that repeats an existing column name makes Columns.Add throw.
        For Each p As DictionaryEntry In htb
            Dim key As String = CStr(p.Key)
            Dim value As String = CStr(p.Value)

            If value <> "-1" Then
                If dt_result.Rows.Count = 0 Then
                    dt_result.Rows.Add()
                End If
                Dim dc As New DataColumn
                dc = dt_result.Columns.Add(p.Key)
                dt_result.Rows.Item(0)(dc) = p.Value
            End If

            c1 += 1
        Next
        Return dt_result
    End Function

    ''' <summary>
    ''' Returns True when the bt_id_parte button shows a numeric text. With no HorasEmpleados form
    ''' open, f stays a blank Form and the lookup finds nothing, giving False.
    ''' </summary>
    Public Function existe_parte(id_parte As Integer) As Boolean
        Dim existe As Boolean = False
        Dim f As New Form
        For Each frm As Form In Application.OpenForms
            If frm.Name = "HorasEmpleados" Then
                ' Form.ActiveForm is whichever form has focus, and it need not be the
                ' HorasEmpleados form just matched.
                f = Form.ActiveForm
            End If
        Next
        Dim bt As New Button
        If IsNumeric(obtener_button("bt_id_parte", f).Text.ToString()) Then
            existe = True
        End If

        Return existe
    End Function

    Public Function cargar_combobox(cb As ComboBox, dt As DataTable) As Integer
        ' Clearing the binding and its members first means a DisplayMember or ValueMember left
        ' from an earlier table never has to resolve against the new one. The new table must have
        ' "nombre" and "codigo" columns.
        cb.DataSource = Nothing
        cb.ValueMember = Nothing
        cb.DisplayMember = Nothing
        cb.SelectedValue = Nothing
        cb.Text = Nothing
        cb.DataSource = dt
        cb.DisplayMember = "nombre"
        cb.ValueMember = "codigo"
    End Function

    ''' <summary>
    ''' Selects the first item whose shown text matches. An unbound combo uses FindStringExact,
    ''' which ignores case. A bound combo compares each DataRowView's DisplayMember value, trimmed
    ''' and ignoring case. With no match, the current selection stays as it is.
    ''' </summary>
    Public Sub Seleccionarcomboboboxpordisplay(cb As ComboBox, displayText As String)
        ' 1. Caso combo simple (sin DataSource)
        If cb.DataSource Is Nothing OrElse String.IsNullOrEmpty(cb.DisplayMember) Then
            Dim idx = cb.FindStringExact(displayText)
            If idx >= 0 Then
                cb.SelectedIndex = idx
            End If

            ' 2. Caso combo con DataSource y DisplayMember (ej. DataTable)
        Else
            ' Commits any pending edit on the bound source before the items are read.
            cb.BindingContext(cb.DataSource).EndCurrentEdit()

            For i = 0 To cb.Items.Count - 1
                Dim drv = TryCast(cb.Items(i), DataRowView)
                If drv IsNot Nothing Then
                    Dim valor = drv(cb.DisplayMember).ToString().Trim()
                    If valor.Equals(displayText.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        cb.SelectedIndex = i
                        Return
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Decomposes the text to FormD, drops the nonspacing marks and recomposes to FormC, so "Peña"
    ''' becomes "Pena" and "ü" becomes "u".
    ''' </summary>
    Public Function RemoveDiacritics(text As String) As String
        Dim normalized = text.Normalize(System.Text.NormalizationForm.FormD)
        Dim sb As New StringBuilder()
        For Each c As Char In normalized
            Dim uc = CharUnicodeInfo.GetUnicodeCategory(c)
            If uc <> UnicodeCategory.NonSpacingMark Then
                sb.Append(c)
            End If
        Next
        Return sb.ToString().Normalize(System.Text.NormalizationForm.FormC)
    End Function

    ''' <summary>
    ''' Returns the largest slash-separated value, so "7.5/8/6" gives 8. Text without "/" gives 0,
    ''' even when it is a single number. All-negative values also give 0, since the maximum starts
    ''' at 0.
    ''' </summary>
    Public Function valor_textbox_hr_hcl(tb As TextBox) As Decimal
        Dim hora As New Decimal(0)
        If tb.Text.Contains("/") Then

            For i = 0 To tb.Text.Split("/").Count - 1
                ' The string-to-Decimal conversion follows the current culture, and an empty piece
                ' such as the tail of "8/" makes it throw.
                Dim h As Decimal = tb.Text.Split("/")(i)
                If h > hora Then hora = h
            Next
        End If

        Return hora
    End Function

    ''' <summary>
    ''' Looks for a row not marked deleted (f_eliminar is NULL) that links the employee to the
    ''' asunto. An empty result gives False. IsNumeric of an Integer is always True, so the check
    ''' comes down to the id being non-empty and parseable, and a non-integer id throws from
    ''' Integer.Parse.
    ''' </summary>
    Public Function existe_categoria_empleado_asunto(cod_empleado As Integer, id_asunto As Integer) As Boolean
        Dim existe As Boolean = False
        Dim id As String = Consulta_string("SELECT id_categoria_cliente_asunto FROM DodoM_categoria_cliente_asunto WHERE f_eliminar IS NULL AND cod_empleado = " & cod_empleado & " AND id_asunto = " & id_asunto, "id_categoria_cliente_asunto")
        If id <> "" AndAlso IsNumeric(Integer.Parse(id)) Then
            existe = True
        End If

        Return existe
    End Function
    ''' <summary>
    ''' Returns True when a row with this id_hash_file exists. The check follows the same pattern as
    ''' existe_categoria_empleado_asunto, and LIMIT 1 fetches at most one row.
    ''' </summary>
    Public Function existe_fichero_mto_original_cliente(id_hash_file As Integer) As Boolean
        Dim existe As Boolean = False
        Dim id As String = Consulta_string("SELECT id_hash_file FROM DodoM_control_materiales_MTO_original_cliente WHERE id_hash_file = " & id_hash_file & " LIMIT 1;", "id_hash_file")
        If id <> "" AndAlso IsNumeric(Integer.Parse(id)) Then
            existe = True
        End If

        Return existe
    End Function

    ''' <summary>
    ''' Same check as existe_fichero_mto_original_cliente, run against the L_MAT table.
    ''' </summary>
    Public Function existe_fichero_l_mat_original_cliente(id_hash_file As Integer) As Boolean
        Dim existe As Boolean = False
        Dim id As String = Consulta_string("SELECT id_hash_file FROM DodoM_control_materiales_L_MAT_original_cliente WHERE id_hash_file = " & id_hash_file & " LIMIT 1;", "id_hash_file")
        If id <> "" AndAlso IsNumeric(Integer.Parse(id)) Then
            existe = True
        End If

        Return existe
    End Function

End Class
