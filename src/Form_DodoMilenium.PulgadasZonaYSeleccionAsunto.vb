' Builds per-zone tables of welded pipe inches from a source DataTable, and handles choosing the
' active asunto and opening child forms from this window. The two table builders read only rows
' that FilaTieneFechaSoldado accepts. They group inch amounts in case-insensitive sorted
' dictionaries and return one DataTable per work zone, ordered by zone. Enter or Escape in
' tb_asunto, Enter in the list, and clicks in the list all lead to
' AplicarAsuntoSeleccionadoEnCuadro, which resolves a numeric id and passes it to ActivarAsunto.
' Each Abrir_form_* method checks a permission first, then either shows a new child form loaded
' with this form's session fields and a back reference, or activates the copy that is already
' open.
Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    '============================================================================
    Private Shared Function ConstruirResumenPulgadasPorZona(datos As DataTable) _
        As List(Of KeyValuePair(Of String, DataTable))

        ' On missing data or missing columns the empty list is returned rather than Nothing, so
        ' callers can always loop over the result.
        Dim lista As New List(Of KeyValuePair(Of String, DataTable))

        If datos Is Nothing OrElse datos.Rows.Count = 0 Then Return lista
        ' fecha_soldado is not checked here. FilaTieneFechaSoldado returns False when that column
        ' is absent, so every row is skipped and the result is the empty list.
        If Not datos.Columns.Contains("area") OrElse Not datos.Columns.Contains("zona_trabajo") Then Return lista
        If Not datos.Columns.Contains("pulgadas sop") OrElse Not datos.Columns.Contains("pulgadas sin sop") Then Return lista

        ' Maps zone to area to a pair of sums. Sorted keys give a stable output order, and the
        ' ordinal ignore-case comparer merges keys such as "Norte" and "NORTE" into one bucket,
        ' kept under the first spelling seen.
        Dim agr As New SortedDictionary(Of String, SortedDictionary(Of String, Decimal()))(StringComparer.OrdinalIgnoreCase)

        For Each r As DataRow In datos.Rows
            ' Rows without a real weld date add nothing to any total.
            If r Is Nothing OrElse Not FilaTieneFechaSoldado(r) Then Continue For

            Dim area As String = Convert.ToString(If(r.IsNull("area"), "", r("area")), Globalization.CultureInfo.InvariantCulture).Trim()
            ' Blank areas are grouped under a placeholder instead of being dropped, so their
            ' inches still reach the zone total.
            If area.Length = 0 Then area = "(sin área)"

            Dim zona As String = Convert.ToString(If(r.IsNull("zona_trabajo"), "", r("zona_trabajo")), Globalization.CultureInfo.InvariantCulture).Trim()
            If zona.Length = 0 Then zona = "(sin zona)"

            If Not agr.ContainsKey(zona) Then agr(zona) = New SortedDictionary(Of String, Decimal())(StringComparer.OrdinalIgnoreCase)
            ' New Decimal(1) {} has upper bound 1, so it holds two zeroed slots: index 0 for
            ' "pulgadas sop" and index 1 for "pulgadas sin sop".
            If Not agr(zona).ContainsKey(area) Then agr(zona)(area) = New Decimal(1) {}

            agr(zona)(area)(0) += LeerDecimalCelda(r, "pulgadas sop")
            agr(zona)(area)(1) += LeerDecimalCelda(r, "pulgadas sin sop")
        Next

        For Each par As KeyValuePair(Of String, SortedDictionary(Of String, Decimal())) In agr
            ' A new table is built for each zone, in sorted zone order.
            Dim dt As New DataTable()
            dt.Columns.Add("area", GetType(String))
            dt.Columns.Add("pulgadas sop", GetType(Decimal))
            dt.Columns.Add("pulgadas sin sop", GetType(Decimal))
            dt.Columns.Add("total pulgadas", GetType(Decimal))

            Dim totSop As Decimal = 0
            Dim totSin As Decimal = 0

            For Each kv As KeyValuePair(Of String, Decimal()) In par.Value
                Dim sop As Decimal = kv.Value(0)
                Dim sinSop As Decimal = kv.Value(1)
                totSop += sop
                totSin += sinSop
                ' Each area row carries its own total. For example, sop 10.5 and sin sop 4 give a
                ' total of 14.5.
                dt.Rows.Add(kv.Key, sop, sinSop, sop + sinSop)
            Next
            ' The zone total is always the last row and is marked only by its label. For example,
            ' areas (10.5, 4) and (2, 1) give a row of 12.5, 5 and 17.5.
            dt.Rows.Add("TOTAL ZONA", totSop, totSin, totSop + totSin)

            lista.Add(New KeyValuePair(Of String, DataTable)(par.Key, dt))
        Next

        Return lista
    End Function

    '============================================================================
    Private Shared Function ConstruirDesglosePulgadasPorZona(datos As DataTable) _
        As List(Of KeyValuePair(Of String, DataTable))

        Dim lista As New List(Of KeyValuePair(Of String, DataTable))

        If datos Is Nothing OrElse datos.Rows.Count = 0 Then Return lista
        If Not datos.Columns.Contains("area") OrElse Not datos.Columns.Contains("zona_trabajo") Then Return lista
        If Not datos.Columns.Contains("cod_isometrico") OrElse Not datos.Columns.Contains("cod_union") Then Return lista
        If Not datos.Columns.Contains("pulgadas sop") OrElse Not datos.Columns.Contains("pulgadas sin sop") Then Return lista
        ' Unlike the summary builder, this one checks fecha_soldado explicitly and returns the
        ' empty list when the column is absent.
        If Not datos.Columns.Contains("fecha_soldado") Then Return lista

        ' Four levels: zone, area, isometric, union, and then the same two-slot [sop, sin sop]
        ' array. Every level is sorted and ignores case.
        Dim agr As New SortedDictionary(Of String, SortedDictionary(Of String, SortedDictionary(Of String, SortedDictionary(Of String, Decimal()))))(StringComparer.OrdinalIgnoreCase)

        For Each r As DataRow In datos.Rows
            If r Is Nothing OrElse Not FilaTieneFechaSoldado(r) Then Continue For

            Dim zona As String = Convert.ToString(If(r.IsNull("zona_trabajo"), "", r("zona_trabajo")), Globalization.CultureInfo.InvariantCulture).Trim()
            If zona.Length = 0 Then zona = "(sin zona)"

            Dim area As String = Convert.ToString(If(r.IsNull("area"), "", r("area")), Globalization.CultureInfo.InvariantCulture).Trim()
            If area.Length = 0 Then area = "(sin área)"

            Dim iso As String = Convert.ToString(If(r.IsNull("cod_isometrico"), "", r("cod_isometrico")), Globalization.CultureInfo.InvariantCulture).Trim()
            If iso.Length = 0 Then iso = "(sin isométrico)"

            Dim union As String = Convert.ToString(If(r.IsNull("cod_union"), "", r("cod_union")), Globalization.CultureInfo.InvariantCulture).Trim()
            If union.Length = 0 Then union = "(sin unión)"

            ' Each level is created on first use, so a key only exists once a row has reached it.
            If Not agr.ContainsKey(zona) Then agr(zona) = New SortedDictionary(Of String, SortedDictionary(Of String, SortedDictionary(Of String, Decimal())))(StringComparer.OrdinalIgnoreCase)
            If Not agr(zona).ContainsKey(area) Then agr(zona)(area) = New SortedDictionary(Of String, SortedDictionary(Of String, Decimal()))(StringComparer.OrdinalIgnoreCase)
            If Not agr(zona)(area).ContainsKey(iso) Then agr(zona)(area)(iso) = New SortedDictionary(Of String, Decimal())(StringComparer.OrdinalIgnoreCase)
            If Not agr(zona)(area)(iso).ContainsKey(union) Then agr(zona)(area)(iso)(union) = New Decimal(1) {}

            ' Repeated rows for the same zone, area, isometric and union add into one union row
            ' instead of producing duplicate rows.
            agr(zona)(area)(iso)(union)(0) += LeerDecimalCelda(r, "pulgadas sop")
            agr(zona)(area)(iso)(union)(1) += LeerDecimalCelda(r, "pulgadas sin sop")
        Next

        For Each par As KeyValuePair(Of String, SortedDictionary(Of String, SortedDictionary(Of String, SortedDictionary(Of String, Decimal())))) In agr

            Dim dt As New DataTable()

            ' _nivel indica el tipo de fila:
            '  -1 = total de la zona
            '   0 = totales de área
            '   1 = totales de punto
            '   2 = filas de unión
            ' Cada fila queda en su bloque, unión justo debajo de su punto,
            ' total de área justo encima de sus puntos y el total de la zona
            ' al final.
            dt.Columns.Add("Etiquetas de fila", GetType(String))
            ' The "sin sop" column comes before "sop", which is the reverse of the array slots.
            ' Every Rows.Add below therefore passes slot 1 before slot 0.
            dt.Columns.Add("Suma de pulgadas sin sop", GetType(Decimal))
            dt.Columns.Add("Suma de pulgadas sop", GetType(Decimal))
            dt.Columns.Add("_nivel", GetType(Integer))

            ' Each area is walked twice. The first pass only sums its inches, so the area total
            ' row can be written above its detail rows.
            For Each areaEntry As KeyValuePair(Of String, SortedDictionary(Of String, SortedDictionary(Of String, Decimal()))) In par.Value

                Dim sumAreaSop As Decimal = 0
                Dim sumAreaSin As Decimal = 0

                For Each isoEntry As KeyValuePair(Of String, SortedDictionary(Of String, Decimal())) In areaEntry.Value

                    Dim sumIsoSop As Decimal = 0
                    Dim sumIsoSin As Decimal = 0

                    For Each unionEntry As KeyValuePair(Of String, Decimal()) In isoEntry.Value
                        sumIsoSop += unionEntry.Value(0)
                        sumIsoSin += unionEntry.Value(1)
                    Next

                    sumAreaSop += sumIsoSop
                    sumAreaSin += sumIsoSin
                Next

                ' Total de área
                dt.Rows.Add(areaEntry.Key, sumAreaSin, sumAreaSop, 0)

                ' The second pass recomputes each point's sums, writes the point row, and then
                ' writes that point's union rows directly beneath it.
                For Each isoEntry As KeyValuePair(Of String, SortedDictionary(Of String, Decimal())) In areaEntry.Value

                    Dim sumIsoSop As Decimal = 0
                    Dim sumIsoSin As Decimal = 0

                    For Each unionEntry As KeyValuePair(Of String, Decimal()) In isoEntry.Value
                        Dim sop As Decimal = unionEntry.Value(0)
                        Dim sinSop As Decimal = unionEntry.Value(1)
                        sumIsoSop += sop
                        sumIsoSin += sinSop
                    Next

                    ' Total del punto
                    dt.Rows.Add(isoEntry.Key, sumIsoSin, sumIsoSop, 1)

                    ' Filas de unión de este punto
                    For Each unionEntry As KeyValuePair(Of String, Decimal()) In isoEntry.Value
                        ' The slots are swapped to match the column order: slot 1 (sin sop) goes
                        ' first, then slot 0 (sop).
                        dt.Rows.Add(unionEntry.Key, unionEntry.Value(1), unionEntry.Value(0), 2)
                    Next
                Next
            Next

            ' A zone's table is only added to the result when it received rows.
            If dt.Rows.Count > 0 Then
                Dim totalZonaSin As Decimal = 0
                Dim totalZonaSop As Decimal = 0
                ' Only level-0 area rows are summed. Point and union rows repeat the same inches,
                ' so including them would count each inch three times. For example, area rows of 5
                ' and 3 give 8, where summing every level would give 24.
                For Each row As DataRow In dt.Rows
                    If Convert.ToInt32(row("_nivel"), Globalization.CultureInfo.InvariantCulture) = 0 Then
                        totalZonaSin += Convert.ToDecimal(row("Suma de pulgadas sin sop"), Globalization.CultureInfo.InvariantCulture)
                        totalZonaSop += Convert.ToDecimal(row("Suma de pulgadas sop"), Globalization.CultureInfo.InvariantCulture)
                    End If
                Next
                ' The zone total gets level -1 and is always the last row.
                dt.Rows.Add("TOTAL ZONA", totalZonaSin, totalZonaSop, -1)

                lista.Add(New KeyValuePair(Of String, DataTable)(par.Key, dt))
            End If
        Next

        Return lista
    End Function

    '============================================================================
    Private Shared Function FilaTieneFechaSoldado(r As DataRow) As Boolean

        ' Una fila cuenta únicamente si su fecha_soldado es una fecha real.
        ' Las filas sin fecha, vacías o en blanco se descartan.

        If r Is Nothing OrElse r.Table Is Nothing OrElse Not r.Table.Columns.Contains("fecha_soldado") Then Return False
        ' A database null counts as having no weld date.
        If r.IsNull("fecha_soldado") Then Return False

        Dim v As Object = r("fecha_soldado")

        ' A typed Date must fall after year 1. This rejects Date.MinValue and any placeholder date
        ' in year 1.
        If TypeOf v Is Date Then
            Dim d As Date = CDate(v)
            Return d.Year > 1 AndAlso d <> Date.MinValue
        End If

        ' Any other value is read as text and parsed.
        Dim s As String = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture).Trim()

        If String.IsNullOrWhiteSpace(s) Then Return False
        ' Text starting with "0000" is rejected before parsing.
        If s.StartsWith("0000", StringComparison.Ordinal) Then Return False  ' 0000-00-00

        Dim dt As Date
        ' The current culture is tried first, so day and month are read in the local order. The
        ' invariant culture is a fallback for text the local culture cannot read.
        If Not Date.TryParse(s, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, dt) AndAlso
       Not Date.TryParse(s, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) Then
            Return False
        End If

        ' The parsed value gets the same year-1 check as a typed Date.
        Return dt.Year > 1 AndAlso dt <> Date.MinValue
    End Function

    '============================================================================
    Sub Tb_asunto_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tb_asunto.KeyDown
        ' Enter applies whatever the box now holds. Escape restores the box text to the value in
        ' _asunto and activates nothing.
        Dim cajatexto As TextBox
        cajatexto = CType(sender, TextBox)
        If e.KeyCode = Keys.Enter Then
            AplicarAsuntoSeleccionadoEnCuadro()
        ElseIf e.KeyCode = Keys.Escape Then
            cajatexto.Text = _asunto
        End If
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it only runs if it is attached with AddHandler. The
    ''' autocomplete handler runs before the Enter check, so any change it makes to the box is in
    ''' place when the selection is applied.
    ''' </summary>
    Private Sub Lbx_asuntos_KeyUp(sender As Object, e As KeyEventArgs)
        If _empleadoAsuntosUi Is Nothing Then Exit Sub
        _empleadoAsuntosUi.lista_autocomplete_KeyUp(sender, e)
        If e.KeyCode = Keys.Enter Then
            AplicarAsuntoSeleccionadoEnCuadro()
        End If
    End Sub

    Private Sub Lbx_asuntos_Click(sender As Object, e As EventArgs)
        If _empleadoAsuntosUi Is Nothing OrElse lbx_asuntos Is Nothing Then Exit Sub
        ' A click that leaves nothing selected is ignored.
        If lbx_asuntos.SelectedIndex < 0 Then Exit Sub
        ' The clicked entry is passed to tb_asunto through elegirEmpleado before the box is read.
        _empleadoAsuntosUi.elegirEmpleado(lbx_asuntos, tb_asunto)
        AplicarAsuntoSeleccionadoEnCuadro()
    End Sub

    Private Sub AplicarAsuntoSeleccionadoEnCuadro()
        Dim c_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_asunto As Integer = 0
        ' The required-field value is parsed as an invariant-culture integer; & "" turns Nothing
        ' into an empty string. If that fails or gives zero or less, the id is taken from the
        ' label text in the box instead.
        If Not Integer.TryParse((c_funciones.dato_campo_requerido(tb_asunto) & "").Trim(), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, id_asunto) OrElse id_asunto <= 0 Then
            id_asunto = ExtraerIdDesdeEtiquetaAsunto(tb_asunto.Text & "")
        End If

        If _es_usuario_externo AndAlso id_asunto <> IdAsuntoUsuarioExterno Then
            MessageBox.Show("Los usuarios externos solo pueden acceder al asunto " & IdAsuntoUsuarioExterno.ToString(Globalization.CultureInfo.InvariantCulture) & ".",
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            If todos_datos IsNot Nothing AndAlso todos_datos.Count > 0 Then tb_asunto.Text = todos_datos(0)
            Exit Sub
        End If
        ' An id of zero or less, meaning neither parse found an id, leaves the active asunto
        ' unchanged.
        If id_asunto > 0 Then ActivarAsunto(id_asunto)
    End Sub

    Public Sub Subasuntos(id_asunto As Integer, subasunto_por_defecto As String)
        Dim c_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tb_sa As TextBox
        Dim lbx_sa As ListBox
        ' Existing text boxes and list boxes are removed and disposed first, so repeated calls do
        ' not pile up controls in tlp_subasuntos.
        For Each tb As Control In c_funciones.ObtenerControles(Of TextBox)(tlp_subasuntos)
            tlp_subasuntos.Controls.Remove(tb)
            tb.Dispose()
        Next
        For Each lbx As Control In c_funciones.ObtenerControles(Of ListBox)(tlp_subasuntos)
            tlp_subasuntos.Controls.Remove(lbx)
            lbx.Dispose()
        Next
        ' The new text box goes in column 1, row 0, with its list box below it in row 1.
        tb_sa = c_funciones.crear_cuadro_herramienta(2, "tb_subasunto", "", "", 1)
        tlp_subasuntos.Controls.Add(tb_sa, 1, 0)
        tb_sa.Font = New Font("Tahoma", 12, FontStyle.Bold, GraphicsUnit.Pixel)
        lbx_sa = c_funciones.crear_cuadro_herramienta(9, "lbx_subasunto", "", "", 1)
        tlp_subasuntos.Controls.Add(lbx_sa, 1, 1)

        ' Each entry pairs the subasunto id with a label joined by "_". id_asunto is an Integer,
        ' so only digits and a sign can enter the SQL text.
        Dim cadena = "SELECT id_subasunto as id, concat(subasunto, '_', nombre_subasunto) as cod FROM " &
            "subasuntos WHERE id_asunto = " & id_asunto
        Dim lista_subasuntos = c_funciones.consulta_lista_string(cadena)
        ' The Empleado object holds the list and receives the text box and list events that drive
        ' the autocomplete.
        Dim empleado As New Empleado(_auth_id, lista_subasuntos, Now)
        AddHandler tb_sa.TextChanged, AddressOf empleado.tb_TextChanged
        AddHandler tb_sa.Click, AddressOf empleado.input_Click
        AddHandler lbx_sa.KeyUp, AddressOf empleado.lista_autocomplete_KeyUp
        ' The default text is set after the handlers are attached. A changed Text raises
        ' TextChanged, so the default goes through empleado.tb_TextChanged.
        tb_sa.Text = subasunto_por_defecto

    End Sub

    Public Sub Abrir_form_HorasEmpleados()
        ' Without the permission nothing is created.
        If Not ValidarPermisoFormulario("acceso_form_horasempleados") Then Exit Sub

        Dim c_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        '- creamos un objeto del formulario
        Dim c_form As New HorasEmpleados
        Dim orden_trabajo = "#"
        '--- ahora buscamo el grupobox dodo para devolver y averiguar si hay ordend e trabajo
        Dim gb_Wot As New GroupBox
        ' If gb_Wot is not found, the empty new GroupBox is searched instead. Both lookups below
        ' then find nothing, and orden_trabajo stays "#".
        For Each ctl As Control In c_funciones.ObtenerControles(Of GroupBox)(tlp_DodoMilenium)
            If ctl.Name = "gb_Wot" Then gb_Wot = ctl : Exit For
        Next
        '- Luego buscamos el textbox que tiene el valor
        Dim tb_Zot As New TextBox
        For Each ctl As Control In c_funciones.ObtenerControles(Of TextBox)(gb_Wot)
            If ctl.Name = "txt_Zot" Then tb_Zot = ctl : Exit For
        Next
        '- Luego el listbox oculto
        Dim lbx_Wot As New ListBox
        For Each ctl As Control In c_funciones.ObtenerControles(Of ListBox)(gb_Wot)
            If ctl.Name = "lbx_Wot" Then lbx_Wot = ctl : Exit For
        Next
        '- Ahora miramos a ver si sale el valor de cod_ot en la lista
        Dim cadena = "SELECT id_ot as id, CONCAT(cod_ot, '-', indice) as cod FROM DodoM_ots WHERE f_eliminar IS NULL AND id_asunto = " & _asunto
        Dim lista_cod_ots = New List(Of String)
        lista_cod_ots = c_funciones.consulta_lista_string(cadena)
        ' The txt_Zot text is passed on only if it exactly matches an entry in the returned list,
        ' compared case-sensitively. Otherwise the form receives "#".
        If lista_cod_ots.Contains(tb_Zot.Text) Then
            orden_trabajo = tb_Zot.Text
        End If
        Dim nombre_formulario = "HorasEmpleados"
        ' When a form with this name is already open, it is brought forward and the instance
        ' created above is never shown.
        If Not c_funciones.existe_formulario_abierto(nombre_formulario) Then
            '- ahora pasamos los parámetros
            c_form._asunto = _asunto
            c_form._auth_id = _auth_id
            c_form._id_cliente = _id_cliente
            c_form._permisos = _permisos
            c_form._permisos_cptcn = _permisos_cptcn
            ' orden_trabajo is either a matched work-order text or "#".
            c_form.orden_trabajo = orden_trabajo
            '-- ahora llamamos al formulario
            c_form.formllamador = Me
            '-- ahora lo mostramos
            c_form.Show()
        Else
            For Each frm As Form In Application.OpenForms
                If frm.Name = nombre_formulario Then frm.Activate() : Exit Sub
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same open-or-activate pattern as the other launchers. The form also receives the current
    ''' tb_asunto text.
    ''' </summary>
    Public Sub Abrir_form_Configurar_Asunto()
        If Not ValidarPermisoFormulario("acceso_form_configurar_asunto") Then Exit Sub

        Dim c_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        '- creamos un objeto del formulario, pero aún no lo visualizamos
        Dim c_form As New Configurar_Asunto
        Dim nombre_formulario = "Configurar_Asunto"
        If Not c_funciones.existe_formulario_abierto(nombre_formulario) Then
            '- ahora pasamos los parámetros
            c_form._asunto = _asunto
            c_form.texto_asunto = tb_asunto.Text
            c_form._auth_id = _auth_id
            c_form._id_cliente = _id_cliente
            c_form._permisos = _permisos
            c_form._permisos_cptcn = _permisos_cptcn
            '-- ahora llamamos al formulario
            c_form.formllamador = Me
            '-- ahora lo mostramos
            c_form.Show()
        Else
            For Each frm As Form In Application.OpenForms
                If frm.Name = "Configurar_Asunto" Then frm.Activate() : Exit Sub
            Next
        End If
    End Sub
    ''' <summary>
    ''' The form is gated by the "acceso_form_configurar_ot" permission and receives the current
    ''' asunto text.
    ''' </summary>
    Public Sub Abrir_form_nueva_ot()
        If Not ValidarPermisoFormulario("acceso_form_configurar_ot") Then Exit Sub

        Dim c_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        '- creamos un objeto del formulario, pero aún no lo visualizamos
        Dim c_form As New Configurar_ot
        Dim nombre_formulario = "Configurar_ot"
        If Not c_funciones.existe_formulario_abierto(nombre_formulario) Then
            '- ahora pasamos los parámetros
            c_form._asunto = _asunto
            c_form.texto_asunto = tb_asunto.Text
            c_form._auth_id = _auth_id
            c_form._id_cliente = _id_cliente
            c_form._permisos = _permisos
            c_form._permisos_cptcn = _permisos_cptcn
            '-- ahora llamamos al formulario
            c_form.formllamador = Me
            '-- ahora lo mostramos
            c_form.Show()
        Else
            For Each frm As Form In Application.OpenForms
                If frm.Name = nombre_formulario Then frm.Activate() : Exit Sub
            Next
        End If
    End Sub
    ''' <summary>
    ''' Same launch pattern as Configurar_ot, gated by its own permission.
    ''' </summary>
    Public Sub Abrir_form_produccion_equipos()
        If Not ValidarPermisoFormulario("acceso_form_produccion_equipos") Then Exit Sub

        Dim c_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        '- creamos un objeto del formulario, pero aún no lo visualizamos
        Dim c_form As New Produccion_equipos
        Dim nombre_formulario = "Produccion_equipos"
        If Not c_funciones.existe_formulario_abierto(nombre_formulario) Then
            '- ahora pasamos los parámetros
            c_form._asunto = _asunto
            c_form.texto_asunto = tb_asunto.Text
            c_form._auth_id = _auth_id
            c_form._id_cliente = _id_cliente
            c_form._permisos = _permisos
            c_form._permisos_cptcn = _permisos_cptcn
            '-- ahora llamamos al formulario
            c_form.formllamador = Me
            '-- ahora lo mostramos
            c_form.Show()
        Else
            For Each frm As Form In Application.OpenForms
                If frm.Name = nombre_formulario Then frm.Activate() : Exit Sub
            Next
        End If
    End Sub
    ''' <summary>
    ''' Unlike the other launchers, this one checks for an open copy before creating an instance. If
    ''' the check reports a copy open but none is found by name in OpenForms, a new one is created
    ''' anyway.
    ''' </summary>
    Public Sub Abrir_form_desglose_produccion_inversiones()
        If Not ValidarPermisoFormulario("acceso_form_desgloseproduccioninversiones") Then Exit Sub

        Dim c_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nombre_formulario = "DesgloseProduccionInversiones"
        If c_funciones.existe_formulario_abierto(nombre_formulario) Then
            For Each frm As Form In Application.OpenForms
                If frm.Name = nombre_formulario Then frm.Activate() : Exit Sub
            Next
        End If

        '- creamos un objeto del formulario
        Dim c_form As New DesgloseProduccionInversiones
        '- ahora pasamos los parámetros
        c_form._asunto = _asunto
        c_form._auth_id = _auth_id
        c_form._id_cliente = _id_cliente
        c_form._permisos = _permisos
        c_form._permisos_cptcn = _permisos_cptcn
        ' The form is always opened with ModoSeleccionTarea set to True.
        c_form.ModoSeleccionTarea = True
        '-- ahora llamamos al formulario
        c_form.formllamador = Me
        '-- ahora lo mostramos
        c_form.Show()

    End Sub

End Class
