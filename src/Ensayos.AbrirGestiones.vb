' Event handlers on the Ensayos form that read what the user has selected in its controls and act
' on it. One fills the report fields from a report id, and one rebuilds the autocomplete wiring of
' a remittance id box. Four others open or focus the management windows for unions, sections,
' isometrics and circuits. A selection is found by scanning a TableLayoutPanel tagged "BTT" inside
' a named GroupBox for the button flagged 1, then turning its text into an id through
' func.id_dato. Each opener either focuses a window found by name in Application.OpenForms, or
' checks a permission and then creates, fills and shows a new one.
Partial Public Class Ensayos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Keyed by the id_end_remesa TextBox, valued by the Empleado attached to it. Keeping the
    ''' instance lets the next call detach the exact delegates it added, because RemoveHandler only
    ''' matches a delegate bound to the same object.
    ''' </summary>
    Private autocompletados_remesa As New Hashtable

    Public Sub actualizar_datos_informe(sender As TextBox, e As EventArgs)
        Dim func As New Funciones(CStr(asunto_), _auth_id, CStr(id_cliente_))
        Dim caja As New TextBox
        caja = sender
        ' id_dato turns the box text into an id string. When the result is not numeric, nothing
        ' below runs and the report controls keep their current values.
        Dim id As String = func.id_dato(caja.Text)
        Dim fecha As String
        Dim laboratorio As Integer
        If IsNumeric(id) Then
            Dim datos As New Hashtable
            datos = func.datos_end_informe(CInt(id))
            ' Defaults used when the hashtable lacks a key: an empty date, and laboratory -1,
            ' which is then still sent to the lookup query.
            fecha = ""
            laboratorio = -1
            For Each entrada As DictionaryEntry In datos
                If entrada.Key = "Laboratorio" Then
                    laboratorio = CInt(entrada.Value)
                ElseIf entrada.Key = "Fecha_informe" Then
                    ' The stored value is converted with CDate and shown as
                    ' day-month-four-digit-year separated by dashes; a value CDate cannot read
                    ' throws here.
                    fecha = Format(CDate(entrada.Value), "dd-MM-yyyy")
                End If
            Next
            ' Only Buttons inside gb_informes are scanned, so dtp_informe and cb_laboratorio are
            ' matched by name among Buttons and their Text is set directly.
            For Each ctrl As Control In func.ObtenerControles(Of Button)(gb_informes)
                Dim boton As New Button
                If ctrl.Name = "dtp_informe" Then
                    CType(ctrl, Button).Text = fecha
                End If
                If ctrl.Name = "cb_laboratorio" Then
                    Dim combo As Button = CType(ctrl, Button)
                    ' The laboratory id is concatenated into the WHERE clause, and the second
                    ' argument names the column whose value Consulta_string returns.
                    Dim nombre_laboratorio As String = func.Consulta_string("SELECT laboratorio FROM gstpr_calidad_laboratorios WHERE id_laboratorio = " & CStr(laboratorio), "laboratorio")
                    combo.Text = nombre_laboratorio
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Scans each table named tlp_end inside gb_tipos_end and stops at the first button whose
    ''' AccessibleDescription converts to 1; CDbl throws on text that is not numeric.
    ''' </summary>
    Public Sub pintar_color_botones_uniones_desde_tipos_union(sender As Button, e As EventArgs)
        Dim func As New Funciones(CStr(asunto_), _auth_id, CStr(id_cliente_))
        For Each ctrl As Control In func.ObtenerControles(Of TableLayoutPanel)(gb_tipos_end)
            Dim tabla As New TableLayoutPanel
            If ctrl.Name = "tlp_end" Then
                tabla = CType(ctrl, TableLayoutPanel)
                For Each boton As Control In func.ObtenerControles(Of Button)(tabla)
                    If CDbl(boton.AccessibleDescription) = 1 Then
                        func.id_dato(boton.Text)
                        Exit For
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reloads the matter's remittances and finds the id_end_remesa box and the ListBox that share
    ''' the sender's parent. It clears the list, then swaps in a fresh Empleado holding the new data
    ''' as the autocomplete handler.
    ''' </summary>
    Public Sub actualizar_listbox_remesas(sender As TextBox, e As EventArgs)
        Dim caja As New TextBox
        caja = sender
        Dim func As New Funciones(CStr(asunto_), _auth_id, CStr(id_cliente_))
        ' Rows with f_eliminar set are excluded, and the columns are aliased id and cod for the
        ' list the Empleado receives.
        Dim consulta As String = "SELECT id_end_remesa as id, cod_end_remesa as cod FROM gstpr_wm_end_remesas WHERE f_eliminar IS NULL AND id_asunto = " & CStr(asunto_)
        todos_datos = func.consulta_lista_string(consulta)
        Dim caja_id As New TextBox
        Dim lista As New ListBox
        Dim autocompletado As Empleado
        Dim ctrl As Control
        ' The loop does not exit early, so if several boxes share the name the last one found is
        ' used.
        For Each ctrl In func.ObtenerControles(Of TextBox)(caja.Parent)
            If ctrl.Name = "id_end_remesa" Then
                caja_id = CType(ctrl, TextBox)
            End If
        Next
        ' Every ListBox in the parent is cleared; lista ends as the last one found, and only that
        ' list gets the KeyUp handler.
        For Each ctrl_lista As Control In func.ObtenerControles(Of ListBox)(caja.Parent)
            If TypeOf ctrl_lista Is ListBox Then
                lista = CType(ctrl_lista, ListBox)
                lista.Items.Clear()
            End If
        Next
        autocompletado = New Empleado(CStr(asunto_), todos_datos, CStr(Now))
        ' Each call attaches a new Empleado instance. Handlers attached by the previous call on
        ' the same box are removed first.
        Dim anterior As Empleado = CType(autocompletados_remesa(caja_id), Empleado)
        If anterior IsNot Nothing Then
            RemoveHandler caja_id.TextChanged, AddressOf anterior.tb_TextChanged
            RemoveHandler caja_id.Click, AddressOf anterior.input_Click
            RemoveHandler lista.KeyUp, AddressOf anterior.lista_autocomplete_KeyUp
        End If
        ' Removing before adding keeps actualizar_datos_remesa subscribed once however often this
        ' runs; removing a delegate that is not subscribed has no effect.
        RemoveHandler caja_id.TextChanged, AddressOf actualizar_datos_remesa
        ' The new instance is stored before its handlers are added, so the next call finds exactly
        ' what is attached now.
        autocompletados_remesa(caja_id) = autocompletado
        ' Subscription order sets call order: the autocomplete TextChanged runs before
        ' actualizar_datos_remesa on each change.
        AddHandler caja_id.TextChanged, AddressOf autocompletado.tb_TextChanged
        AddHandler caja_id.TextChanged, AddressOf actualizar_datos_remesa
        AddHandler caja_id.Click, AddressOf autocompletado.input_Click
        AddHandler lista.KeyUp, AddressOf autocompletado.lista_autocomplete_KeyUp
    End Sub

    ''' <summary>
    ''' Opens the union management window for the isometric selected on the Ensayos form, or focuses
    ''' one already open.
    ''' </summary>
    Public Sub abrir_gestion_uniones(sender As Object, e As EventArgs)
        Dim func As New Funciones(CStr(asunto_), _auth_id, CStr(id_cliente_))
        Dim gestion As New Gestion_Uniones
        Dim abierto As Boolean = False
        Dim contador As Integer = 0
        ' abierto only becomes True when the fifth form named Gestion_Uniones is reached; with
        ' four or fewer open, a new window is created further down.
        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Gestion_Uniones" Then
                contador += 1
                If contador = 5 Then
                    gestion = CType(formulario, Gestion_Uniones)
                    abierto = True
                    Exit For
                End If
            End If
        Next
        ' The Ensayos instance is taken from OpenForms by name, first match. If none is found, an
        ' empty Form is searched, no group matches and id_iso stays -1.
        Dim form_ensayos As New Form
        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Ensayos" Then
                form_ensayos = formulario
                Exit For
            End If
        Next
        Dim id_iso As Integer = -1
        Dim grupo As New GroupBox
        Dim tabla As New TableLayoutPanel
        For Each ctrl As Control In func.ObtenerControles(Of GroupBox)(form_ensayos)
            If ctrl.Name = "gb_isometricos" Then
                grupo = CType(ctrl, GroupBox)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of TableLayoutPanel)(grupo)
            If ctrl.Tag = "BTT" Then
                tabla = CType(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of Button)(tabla)
            If CDbl(ctrl.AccessibleDescription) = 1 Then
                Dim boton As New Button
                boton = CType(ctrl, Button)
                ' Integer.Parse throws a FormatException when id_dato does not return integer
                ' text, which also stops the focus branch below, since this lookup runs first.
                id_iso = Integer.Parse(func.id_dato(boton.Text))
                Exit For
            End If
        Next
        If abierto Then
            gestion.Focus()
            Exit Sub
        End If
        ' The window is only created when ValidarPermisoFormulario returns True. Its fields are
        ' set before Show, so they already hold these values when the new form's Load handler
        ' runs.
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_gestion_uniones", Me) Then
            gestion = New Gestion_Uniones
            gestion._auth_id = _auth_id
            ' Passes both permission sets of this form to the new window before it is shown.
            PermissionGuard.PropagarPermisos(gestion, _permisos, _permisos_cptcn)
            gestion._asunto = asunto_
            gestion.id_isometrico = id_iso
            gestion._id_cliente = CStr(id_cliente_)
            gestion.Show()
            gestion.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the unions opener. This loop does not exit early, so the last open
    ''' Gestion_Tramos is the one focused, and the target properties carry trailing underscores.
    ''' </summary>
    Public Sub abrir_gestion_tramos(sender As Object, e As EventArgs)
        Dim func As New Funciones(CStr(asunto_), _auth_id, CStr(id_cliente_))
        Dim gestion As New Gestion_Tramos
        Dim abierto As Boolean = False
        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Gestion_Tramos" Then
                abierto = True
                gestion = CType(formulario, Gestion_Tramos)
            End If
        Next
        Dim form_ensayos As New Form
        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Ensayos" Then
                form_ensayos = formulario
                Exit For
            End If
        Next
        Dim id_iso As Integer = -1
        Dim grupo As New GroupBox
        Dim tabla As New TableLayoutPanel
        For Each ctrl As Control In func.ObtenerControles(Of GroupBox)(form_ensayos)
            If ctrl.Name = "gb_isometricos" Then
                grupo = CType(ctrl, GroupBox)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of TableLayoutPanel)(grupo)
            If ctrl.Tag = "BTT" Then
                tabla = CType(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of Button)(tabla)
            If CDbl(ctrl.AccessibleDescription) = 1 Then
                Dim boton As New Button
                boton = CType(ctrl, Button)
                id_iso = Integer.Parse(func.id_dato(boton.Text))
                Exit For
            End If
        Next
        If abierto Then
            gestion.Focus()
            Exit Sub
        End If
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_gestion_tramos", Me) Then
            gestion = New Gestion_Tramos
            gestion._auth_id = _auth_id
            PermissionGuard.PropagarPermisos(gestion, _permisos, _permisos_cptcn)
            gestion.id_asunto_ = asunto_
            gestion.id_isometrico_ = id_iso
            gestion.id_cliente_ = CStr(id_cliente_)
            gestion.Show()
            gestion.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Reads two selections before opening: the contract unit from gb_unidad_contrato and the
    ''' isometric from gb_isometricos; each stays -1 if nothing is flagged.
    ''' </summary>
    Public Sub abrir_gestion_isometricos(sender As Object, e As EventArgs)
        Dim func As New Funciones(CStr(asunto_), _auth_id, CStr(id_cliente_))
        Dim gestion As New Gestion_Isometricos
        Dim abierto As Boolean = False
        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Gestion_Isometricos" Then
                abierto = True
                gestion = CType(formulario, Gestion_Isometricos)
            End If
        Next
        Dim form_ensayos As New Form
        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Ensayos" Then
                form_ensayos = formulario
                Exit For
            End If
        Next
        Dim id_iso As Integer = -1
        Dim id_unidad As Integer = -1
        Dim grupo_iso As New GroupBox
        Dim grupo_unidad As New GroupBox
        Dim tabla_iso As New TableLayoutPanel
        Dim tabla_unidad As New TableLayoutPanel
        ' Both groups are found by separate passes over the same GroupBox list, first match by
        ' name in each.
        For Each ctrl As Control In func.ObtenerControles(Of GroupBox)(form_ensayos)
            If ctrl.Name = "gb_unidad_contrato" Then
                grupo_unidad = CType(ctrl, GroupBox)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of GroupBox)(form_ensayos)
            If ctrl.Name = "gb_isometricos" Then
                grupo_iso = CType(ctrl, GroupBox)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of TableLayoutPanel)(grupo_unidad)
            If ctrl.Tag = "BTT" Then
                tabla_unidad = CType(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next
        ' The unit selection uses the same AccessibleDescription = 1 rule as the isometric table
        ' below, and a non-integer id throws the same way.
        For Each ctrl As Control In func.ObtenerControles(Of Button)(tabla_unidad)
            If CDbl(ctrl.AccessibleDescription) = 1 Then
                Dim boton As New Button
                boton = CType(ctrl, Button)
                id_unidad = Integer.Parse(func.id_dato(boton.Text))
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of TableLayoutPanel)(grupo_iso)
            If ctrl.Tag = "BTT" Then
                tabla_iso = CType(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of Button)(tabla_iso)
            ' The selection is read from AccessibleDescription. If no button has it set to 1,
            ' id_iso stays -1.
            If CDbl(ctrl.AccessibleDescription) = 1 Then
                Dim boton As New Button
                boton = CType(ctrl, Button)
                id_iso = Integer.Parse(func.id_dato(boton.Text))
                Exit For
            End If
        Next
        If abierto Then
            gestion.Focus()
            Exit Sub
        End If
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_gestion_isometricos", Me) Then
            gestion = New Gestion_Isometricos
            gestion._auth_id = _auth_id
            PermissionGuard.PropagarPermisos(gestion, _permisos, _permisos_cptcn)
            gestion._asunto = asunto_
            gestion.id_isometrico = id_iso
            ' The unit id read above goes to id_contrato_unidad alongside the isometric id.
            gestion.id_contrato_unidad = id_unidad
            gestion.id_isometrico = id_iso
            gestion._id_cliente = CStr(id_cliente_)
            gestion.Show()
            gestion.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Opens or focuses the circuit management window, reading the selection from gb_circuitos.
    ''' </summary>
    Public Sub abrir_gestion_circuitos(sender As Object, e As EventArgs)
        Dim func As New Funciones(CStr(asunto_), _auth_id, CStr(id_cliente_))
        Dim gestion As New Gestion_Circuitos
        Dim abierto As Boolean = False
        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Gestion_Circuitos" Then
                abierto = True
                gestion = CType(formulario, Gestion_Circuitos)
                ' Exits on the first match, so the first open Gestion_Circuitos is focused.
                Exit For
            End If
        Next
        Dim form_ensayos As New Form
        For Each formulario As Form In Application.OpenForms
            If formulario.Name = "Ensayos" Then
                form_ensayos = formulario
                Exit For
            End If
        Next
        Dim grupo As New GroupBox
        Dim tabla As New TableLayoutPanel
        For Each ctrl As Control In func.ObtenerControles(Of GroupBox)(form_ensayos)
            If ctrl.Name = "gb_circuitos" Then
                grupo = CType(ctrl, GroupBox)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of TableLayoutPanel)(grupo)
            If ctrl.Tag = "BTT" Then
                tabla = CType(ctrl, TableLayoutPanel)
                Exit For
            End If
        Next
        For Each ctrl As Control In func.ObtenerControles(Of Button)(tabla)
            ' This table marks its selected button through Tag equal to 1, not through
            ' AccessibleDescription as the other tables do.
            If ctrl.Tag = 1 Then
                Dim boton As New Button
                boton = CType(ctrl, Button)
                Integer.Parse(func.id_dato(boton.Text))
                Exit For
            End If
        Next
        If abierto Then
            gestion.Focus()
            Exit Sub
        End If
        If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_gestion_circuitos", Me) Then
            gestion = New Gestion_Circuitos
            gestion._auth_id = _auth_id
            PermissionGuard.PropagarPermisos(gestion, _permisos, _permisos_cptcn)
            gestion._asunto = asunto_
            ' id_isometrico comes from this form's own field, not from a value read in this
            ' method.
            gestion.id_isometrico = id_isometrico
            gestion._id_cliente = CStr(id_cliente_)
            gestion.Show()
            gestion.Focus()
        End If
    End Sub

End Class
