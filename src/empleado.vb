Imports JalnoVio.CRUD_asunto
Public Class Empleado

    Public _auth_id As String
    Public _permisos As ArrayList
    Public asunto As Integer
    Public todosEmpleados As List(Of String)
    Public id_empresa As String = ""
    Public _fecha As String
    ''' <summary>
    ''' fecha goes through CDate and is stored as a current-culture short date; the query methods
    ''' parse it back with DateTime.Parse under the same culture and turn it into yyyy-MM-dd.
    ''' </summary>
    Sub New(_auth_id As String, todosEmpleados As List(Of String), fecha As String)
        asunto = asunto
        Me._auth_id = _auth_id
        id_empresa = "1"
        Me.todosEmpleados = todosEmpleados
        _fecha = FormatDateTime(CDate(fecha), DateFormat.ShortDate)

    End Sub

    Public Function getEmpleados() As List(Of String)
        Dim dataRRHH As New BindingSource
        Dim table_oficios As New Hashtable
        Dim conector = New Conexion(Nothing)
        If conector.IsOpen() = False Then
            conector.AbrirConexion(True)
        End If


        Dim dr As MySqlConnector.MySqlDataReader
        Dim fecha = DateTime.Parse(_fecha).ToString("yyyy-MM-dd")

        ' HAVING keeps contracts whose f_baja is later than 30 days before _fecha, or that have no
        ' f_baja, so staff who left recently still appear. The phone, work centre and email
        ' columns are selected but only cod_empleado and nombre_completo are read below.
        Dim query = "SELECT 
                                 e.cod_empleado,
                                 e.cod_RRHH,
                                 UPPER(CONCAT(e.apellidos, ', ', e.nombre)) AS nombre_completo,
                                 GROUP_CONCAT(IF(l.num_corto IS NOT NULL AND l.num_largo IS NOT NULL, CONCAT(IFNULL(l.num_corto, ''), IF(l.num_corto IS NULL OR l.num_largo IS NULL, '', ' - ') , IFNULL(l.num_largo, '')), 'N/A')) AS tlf_empleado,
                                 ct.id_centro_trabajo,
                                 IF(ct.centro_trabajo IS NOT NULL, CONCAT(ct.centro_trabajo, ' (', emp.empresa, ')'),NULL) AS centro_trabajo,
                                 CONCAT(IFNULL(tr.cod_retribucion, ''),IFNULL(null, '')) AS retribucion,
                                 null AS d_i,
                                 hc.id_historico_contrato AS id_historico_contrato,
                                 z.email,
                                 'Sin Histórico' as estado_empleado,
                                 hc.f_alta AS f_alta,
                                 hc.f_baja AS f_baja,
								 100 AS porcentaje_jornada
                                FROM empleados AS e 
                                LEFT JOIN historico_contratos AS hc ON hc.cod_empleado=e.cod_empleado
                                LEFT JOIN centros_cotizacion AS cc ON cc.id_centro_cotizacion = hc.id_centro_cotizacion
                                LEFT JOIN contratos_centros_trabajo As cct ON cct.id_historico_contrato = hc.id_historico_contrato AND cct.f_inicio <= hc.f_alta AND (hc.f_baja <= cct.f_fin OR cct.f_fin IS NULL)
                                LEFT JOIN centros_trabajo As ct ON ct.id_centro_trabajo = cct.id_centro_trabajo
                                LEFT JOIN empresas AS emp ON emp.cod_empresa = IFNULL(ct.cod_empresa, cc.cod_empresa)
                                LEFT JOIN tipos_retribucion AS tr ON tr.id_tipo_retribucion = null
                                LEFT JOIN emails_zimbra AS z ON z.id_email = e.id_email
                                LEFT JOIN historico_lineas_empleados AS hl On hl.id_empleado = e.cod_empleado AND hl.f_fin IS NULL
                                LEFT JOIN lineas_telefonicas AS l On l.id_linea = hl.id_linea
                                WHERE emp.id_empresa =1 GROUP BY e.cod_empleado, hc.id_historico_contrato
                                HAVING f_baja>DATE_FORMAT(DATE_ADD('" & fecha & "', INTERVAL -30 DAY), '%Y-%m-%d') or f_baja IS NULL ORDER BY e.apellidos ASC, e.nombre ASC"


        Try
            dr = conector.Consulta(query)

            ' One employee with several matching contracts yields several rows with the same code
            ' and name; the Contains check keeps a single label for each.
            todosEmpleados = New List(Of String)
            While dr.Read
                Dim emp = ""
                emp = "(" & dr("cod_empleado") & ") " & dr("nombre_completo")
                If Not todosEmpleados.Contains(emp) Then
                    todosEmpleados.Add(emp)
                End If
            End While


            dataRRHH.DataSource = table_oficios

        Finally
            If dr IsNot Nothing Then dr.Close()

            conector.CerrarConexion()
        End Try

        Return todosEmpleados
    End Function
    ''' <summary>
    ''' Builds the same kind of label list, but employees with a Spanish or Portuguese welder code
    ''' are labelled with those codes in front of the name.
    ''' </summary>
    Public Function getSoldadores() As List(Of String)
        Dim dataRRHH As New BindingSource
        Dim table_oficios As New Hashtable
        Dim conector = New Conexion(Nothing)
        If conector.IsOpen() = False Then
            conector.AbrirConexion(True)
        End If


        Dim dr As MySqlConnector.MySqlDataReader
        Dim fecha = DateTime.Parse(_fecha).ToString("yyyy-MM-dd")

        ' The first branch lists employees with a qualifying contract at id_empresa (es_soldador
        ' 0). The second lists every employee with either welder code, with no company or date
        ' filter (es_soldador 1). Grouping by cod_empleado then prefers the welder label, falling
        ' back to the plain name. A blank code is shown as SIN_COD or SIN_PT, so a welder with
        ' only a Portuguese code gets "SIN_COD / <pt> - SURNAME, NAME".
        Dim query = "SELECT 
                                 x.cod_empleado,
                                 COALESCE(
                                     MAX(CASE WHEN x.es_soldador = 1 THEN x.nombre_completo END),
                                     MAX(x.nombre_completo)
                                 ) AS nombre_completo
                             FROM (
                                 SELECT
                                     e.cod_empleado,
                                     UPPER(CONCAT(CONVERT(e.apellidos USING utf8mb4), ', ', CONVERT(e.nombre USING utf8mb4))) AS nombre_completo,
                                    0 AS es_soldador,
                                    hc.f_baja AS f_baja
                                 FROM empleados AS e
                                 LEFT JOIN historico_contratos AS hc ON hc.cod_empleado = e.cod_empleado
                                 LEFT JOIN centros_cotizacion AS cc ON cc.id_centro_cotizacion = hc.id_centro_cotizacion
                                 LEFT JOIN contratos_centros_trabajo AS cct ON cct.id_historico_contrato = hc.id_historico_contrato
                                     AND cct.f_inicio <= hc.f_alta
                                     AND (hc.f_baja <= cct.f_fin OR cct.f_fin IS NULL)
                                 LEFT JOIN centros_trabajo AS ct ON ct.id_centro_trabajo = cct.id_centro_trabajo
                                 LEFT JOIN empresas AS emp ON emp.cod_empresa = IFNULL(ct.cod_empresa, cc.cod_empresa)
                                 WHERE emp.id_empresa = " & id_empresa & "
                                 GROUP BY e.cod_empleado, hc.id_historico_contrato
                                 HAVING f_baja > DATE_FORMAT(DATE_ADD('" & fecha & "', INTERVAL -30 DAY), '%Y-%m-%d') OR f_baja IS NULL

                                 UNION ALL

                                 SELECT
                                     e.cod_empleado,
                                     UPPER(
                                         CONCAT(
                                             IFNULL(NULLIF(TRIM(CONVERT(e.cod_soldador USING utf8mb4)), ''), 'SIN_COD'),
                                             ' / ',
                                             IFNULL(NULLIF(TRIM(CONVERT(e.cod_soldador_Portugal USING utf8mb4)), ''), 'SIN_PT'),
                                             ' - ',
                                             CONVERT(e.apellidos USING utf8mb4), ', ', CONVERT(e.nombre USING utf8mb4)
                                         )
                                     ) AS nombre_completo,
                                    1 AS es_soldador,
                                    NULL AS f_baja
                                 FROM empleados AS e
                                 -- Incluir si hay código ES o PT (antes solo cod_soldador → SELRIRA solo en Portugal no salían)
                                 WHERE IFNULL(TRIM(CONVERT(e.cod_soldador USING utf8mb4)), '') <> ''
                                    OR IFNULL(TRIM(CONVERT(e.cod_soldador_Portugal USING utf8mb4)), '') <> ''
                             ) x
                             GROUP BY x.cod_empleado
                             ORDER BY nombre_completo ASC"


        Try
            dr = conector.Consulta(query)

            todosEmpleados = New List(Of String)
            While dr.Read
                Dim emp = ""
                emp = "(" & dr("cod_empleado") & ") " & dr("nombre_completo")
                If Not todosEmpleados.Contains(emp) Then
                    todosEmpleados.Add(emp)
                End If
            End While


            dataRRHH.DataSource = table_oficios

        Finally
            If dr IsNot Nothing Then dr.Close()

            conector.CerrarConexion()
        End Try

        Return todosEmpleados
    End Function


    Sub tb_TextChanged(sender As Object, e As EventArgs)
        Dim tbx As New TextBox
        tbx = sender
        If IsNothing(todosEmpleados) Then
            MsgBox("Empleados no cargados. intentalo mas tarde")
            Return
        End If
        ' ObtenerControles searches recursively from the parent, so every TextBox in the same
        ' container is reset. Only the box being typed in keeps Tag 1, which is how
        ' lista_autocomplete_KeyUp tells which box the list belongs to.
        For Each tbcontrol In ObtenerControles(Of TextBox)(tbx.Parent)
            Dim tb = New TextBox
            tb = tbcontrol
            tb.Tag = 0
        Next

        tbx.Tag = 1
        'quiero obtener el listbox

        Dim lbx As New ListBox
        ' If several list boxes have "lbx" in their name, the last one found wins.
        For Each lbxcontrol In ObtenerControles(Of ListBox)(tbx.Parent)
            If lbxcontrol.Name.Contains("lbx") Then
                lbx = lbxcontrol
            End If
        Next

        ' Filtering starts at two characters; a single character does nothing.
        If sender.Text.ToString.Count > 1 Then

            'vamos caracter por caracter
            Dim palabras = tbx.Text.ToLower.Split(" ")
            lbx.Items.Clear()


            Dim listatemporal = todosEmpleados.ToArray

            ' Each non-empty word narrows the result of the previous word. Empty entries from
            ' double spaces are skipped, so they do not match everything.
            For Each palabra_ As String In palabras
                If palabra_ <> "" Then
                    Dim itemFiltrado = (From s As String In listatemporal
                                        Where RemoveDiacritics(s.ToLower).Contains(RemoveDiacritics(palabra_))
                                        Select s).Distinct().ToArray()
                    listatemporal = itemFiltrado
                End If

            Next

            ' With exactly one match it is chosen straight away and the list stays hidden.
            If listatemporal.Count = 1 Then
                lbx.Items.AddRange(listatemporal)
                ' Alto antes de seleccionar: Mono no selecciona en una lista oculta sin sitio para la fila.
                lbx.Height = lbx.ItemHeight * (lbx.Items.Count + 1)
                lbx.SetSelected(0, True)
                elegirEmpleado(lbx, tbx)
                lbx.Hide()
            ElseIf listatemporal.Count = 0 Then
                ' With no match the last typed character is removed and the caret moves to the
                ' end. Setting Text raises TextChanged again, so the filter reruns on the shorter
                ' text.
                tbx.Text = tbx.Text.Remove(tbx.Text.Length - 1)
                tbx.Select(tbx.Text.Length, 0)
            Else
                lbx.Items.AddRange(listatemporal)
                lbx.Show()
                lbx.BringToFront()
            End If

            ' Sizes the list to one row more than its items. After a single match elegirEmpleado
            ' has already cleared it, so that leaves room for one empty row.
            lbx.Height = lbx.ItemHeight * (lbx.Items.Count + 1)

        ElseIf sender.Text.ToString.Count = 1 Then

        End If
    End Sub

    ''' <summary>
    ''' Does nothing unless an item is selected. Otherwise it copies the full label, including the
    ''' "(code)" prefix, into the box and makes the box read-only.
    ''' </summary>
    Sub elegirEmpleado(lbx As ListBox, tb As TextBox)
        If lbx.SelectedIndex >= 0 Then


            Dim indexOfFirstLetter As Integer = lbx.SelectedItem.ToString().IndexOf(" ") + 1
            Dim lengthFirstletter = lbx.SelectedItem.ToString().Length - indexOfFirstLetter
            Dim text_ = lbx.SelectedItem.ToString().Substring(indexOfFirstLetter, lengthFirstletter)
            Dim nuevoTexto As String = lbx.SelectedItem.ToString()

            ' The handler is detached while Text is set so the new value does not rerun the
            ' filter. It is then reattached for the next search.
            RemoveHandler tb.TextChanged, AddressOf tb_TextChanged
            tb.Text = nuevoTexto
            tb.ReadOnly = True
            tb.BackColor = Color.White
            AddHandler tb.TextChanged, AddressOf tb_TextChanged
            lbx.Items.Clear()
            lbx.Hide()

        End If
    End Sub

    ''' <summary>
    ''' FormD splits accented letters into a base letter plus combining marks, and the marks are
    ''' dropped, so "Muñoz" becomes "Munoz" and "José" becomes "Jose".
    ''' </summary>
    Public Shared Function RemoveDiacritics(ByVal s As String) As String
        Dim normalizedString As String = s.Normalize(Text.NormalizationForm.FormD)
        Dim stringBuilder As New Text.StringBuilder()

        For i As Integer = 0 To normalizedString.Length - 1
            Dim c As Char = normalizedString(i)
            If Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark Then
                stringBuilder.Append(c)
            End If
        Next i

        Return stringBuilder.ToString()
    End Function

    ''' <summary>
    ''' Enter confirms the highlighted entry, or the first one if none is highlighted, for the text
    ''' box tagged 1 by tb_TextChanged.
    ''' </summary>
    Sub lista_autocomplete_KeyUp(sender As Object, e As KeyEventArgs)
        Dim lbx As New ListBox
        lbx = sender
        Dim tb As New TextBox
        For Each ctr In ObtenerControles(Of TextBox)(lbx.Parent)
            If ctr.Tag = 1 Then
                tb = ctr
            End If
        Next

        If e.KeyCode = Keys.Enter Then
            If lbx.SelectedItem = Nothing Then
                lbx.SelectedIndex = 0

            End If
            ' This assignment happens while TextChanged is still attached, so the filter runs on
            ' the full label before elegirEmpleado sets it again with the handler removed.
            tb.Text = lbx.SelectedItem.ToString
            lbx.Hide()

            elegirEmpleado(lbx, tb)
        End If
    End Sub

    ''' <summary>
    ''' Unlocks a box that elegirEmpleado made read-only and selects its text, so typing replaces
    ''' the previous choice.
    ''' </summary>
    Public Sub input_Click(sender As Object, e As EventArgs)
        sender.ReadOnly = False
        seleccionarContenido(sender)
    End Sub
    ''' <summary>
    ''' Late-bound: works on any object that has Text, SelectionStart and SelectionLength. Empty or
    ''' missing text leaves the selection unchanged.
    ''' </summary>
    Public Sub seleccionarContenido(ByVal e As Object)
        If (Not String.IsNullOrEmpty(e.Text)) Then
            e.SelectionStart = 0
            e.SelectionLength = e.Text.Length
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search: each control is added before its own descendants. The container itself
    ''' is never included.
    ''' </summary>
    Public Function ObtenerControles(Of T As Control)(ByVal contenedor As Control) As List(Of T)
        Dim lista As List(Of T) = New List(Of T)

        For Each c As Control In contenedor.Controls
            If TypeOf c Is T Then
                lista.Add(CType(c, T))
            End If
            lista.AddRange(ObtenerControles(Of T)(c))
        Next

        Return lista
    End Function


End Class

''' <summary>
''' Static helpers for Spanish ID numbers; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class EmpleadoDniUtil
    Private Sub New()
    End Sub

    Private Const LetrasControl As String = "TRWAGMYFPDXBNJZSQVHLCKE"

    ''' <summary>
    ''' A blank or null nationality counts as Spanish. Otherwise "ES", "ESP", anything starting with
    ''' "ESPA", or text containing ESPAÑA or ESPANA matches after trimming and uppercasing.
    ''' </summary>
    Public Shared Function EsNacionalidadEspanola(nacionalidad As String) As Boolean
        Dim n = (If(nacionalidad, "")).Trim().ToUpperInvariant()
        If n.Length = 0 Then Return True
        Return n = "ES" OrElse n = "ESP" OrElse n.StartsWith("ESPA", StringComparison.Ordinal) OrElse n.Contains("ESPAÑA") OrElse n.Contains("ESPANA")
    End Function

    ''' <summary>
    ''' Non-digits are stripped and only the last 8 digits are used. The letter is LetrasControl at
    ''' index number Mod 23. For 12345678, 12345678 Mod 23 = 14, which gives "Z". Fewer than 8
    ''' digits returns "".
    ''' </summary>
    Public Shared Function CalcularLetraDni(numero As String) As String
        Dim digits = System.Text.RegularExpressions.Regex.Replace(If(numero, ""), "[^0-9]", "")
        If digits.Length < 8 Then Return ""
        Dim valorNumerico As Long
        If Not Long.TryParse(digits.Substring(digits.Length - 8), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, valorNumerico) Then Return ""
        Return LetrasControl.Chars(CInt(valorNumerico Mod 23L)).ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' An X, Y or Z prefix becomes 0, 1 or 2 and is placed before the last 7 digits, then the DNI
    ''' rule is applied. For Y and 1234567, 11234567 Mod 23 = 10, which gives "X". A blank prefix
    ''' uses the plain DNI rule; any other prefix, or fewer than 7 digits, returns "".
    ''' </summary>
    Public Shared Function CalcularLetraNie(prefijo As String, numero As String) As String
        Dim pre = (If(prefijo, "")).Trim().ToUpperInvariant()
        If pre.Length = 0 Then
            Return CalcularLetraDni(numero)
        End If

        Dim prefixDigit = "0"
        If pre = "Y" Then prefixDigit = "1"
        If pre = "Z" Then prefixDigit = "2"
        If pre <> "X" AndAlso pre <> "Y" AndAlso pre <> "Z" Then Return ""

        Dim digits = System.Text.RegularExpressions.Regex.Replace(If(numero, ""), "[^0-9]", "")
        If digits.Length < 7 Then Return ""
        digits = digits.Substring(digits.Length - 7)
        Return CalcularLetraDni(prefixDigit & digits)
    End Function

    ''' <summary>
    ''' Builds the stored ID text without computing or checking the letter; only its first character
    ''' is kept. For non-Spanish people the foreign document is returned trimmed and uppercased
    ''' instead.
    ''' </summary>
    Public Shared Function ComponerDniSf(esEspanol As Boolean, prefijoNie As String, numero As String, letra As String, documentoExtranjero As String) As String
        If Not esEspanol Then
            Return (If(documentoExtranjero, "")).Trim().ToUpperInvariant()
        End If

        Dim pre = (If(prefijoNie, "")).Trim().ToUpperInvariant()
        Dim digits = System.Text.RegularExpressions.Regex.Replace(If(numero, ""), "[^0-9]", "")
        Dim letraStr = (If(letra, "")).Trim().ToUpperInvariant()
        If letraStr.Length > 0 Then letraStr = letraStr.Substring(0, 1)

        ' With an NIE prefix only the last 7 digits are kept: prefix "y", number "12-345-678" and
        ' letter "xz" give "Y2345678X". Without one, the last 8 digits are kept.
        If pre = "X" OrElse pre = "Y" OrElse pre = "Z" Then
            If digits.Length > 7 Then digits = digits.Substring(digits.Length - 7)
            Return pre & digits & letraStr
        End If

        If digits.Length > 8 Then digits = digits.Substring(digits.Length - 8)
        Return digits & letraStr
    End Function
End Class
