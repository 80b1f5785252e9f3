''' <summary>
''' Routes Windows Forms control events to lists of caller-supplied actions, with one dictionary per
''' control type keyed by the control instance. The first registration of a control attaches one
''' shared handler to its event, and later registrations only add actions to that control's list.
''' When the event fires, the shared handler checks the single block flag and then passes the
''' control's list to EjecutarAcciones. RegistrarControlesAutomatico walks a container's whole
''' control tree and registers each control whose type has an action supplied. BloquearEventos and
''' DesbloquearEventos turn that one flag on and off for every registered control at once.
''' </summary>
Public Class UIEventManager
    ''' <summary>
    ''' While True, every shared handler returns at once. Events raised during a block are dropped,
    ''' not queued, so their actions never run later.
    ''' </summary>
    Private EventosBloqueados As Boolean = False

    ' --- Diccionarios separados por tipo de control ---
    Private TextBoxActions As New Dictionary(Of TextBox, List(Of [Delegate]))
    ''' <summary>
    ''' Each list keeps actions in registration order. Registering the same action twice for one
    ''' control leaves it in the list twice, and it then runs twice per event.
    ''' </summary>
    Private ComboBoxActions As New Dictionary(Of ComboBox, List(Of [Delegate]))
    Private ListBoxActions As New Dictionary(Of ListBox, List(Of [Delegate]))
    Private CheckBoxActions As New Dictionary(Of CheckBox, List(Of [Delegate]))
    Private ButtonActions As New Dictionary(Of Button, List(Of [Delegate]))

    ' --- Métodos para bloquear/desbloquear ---
    Public Sub BloquearEventos()
        EventosBloqueados = True
    End Sub
    ''' <summary>
    ''' The flag is not a counter, so one call here undoes any number of BloquearEventos calls.
    ''' </summary>
    Public Sub DesbloquearEventos()
        EventosBloqueados = False
    End Sub

    ' --- Registro automático de controles de un contenedor ---
    Public Sub RegistrarControlesAutomatico(
    contenedor As Control,
    Optional accionTextBox As EventHandler = Nothing,
    Optional accionComboBox As EventHandler = Nothing,
    Optional accionListBox As EventHandler = Nothing,
    Optional accionCheckBox As EventHandler = Nothing,
    Optional accionButton As EventHandler = Nothing)

        ' Each control takes at most one branch. A control of a listed type whose action is
        ' Nothing is skipped. Calling this method twice with the same actions adds every action a
        ' second time to each matched control.
        For Each ctrl As Control In ObtenerControlesRecursivo(contenedor)
            If TypeOf ctrl Is TextBox AndAlso accionTextBox IsNot Nothing Then
                RegistrarTextBox(CType(ctrl, TextBox), accionTextBox)
            ElseIf TypeOf ctrl Is ComboBox AndAlso accionComboBox IsNot Nothing Then
                RegistrarComboBox(CType(ctrl, ComboBox), accionComboBox)
            ElseIf TypeOf ctrl Is ListBox AndAlso accionListBox IsNot Nothing Then
                RegistrarListBox(CType(ctrl, ListBox), accionListBox)
            ElseIf TypeOf ctrl Is CheckBox AndAlso accionCheckBox IsNot Nothing Then
                RegistrarCheckBox(CType(ctrl, CheckBox), accionCheckBox)
            ElseIf TypeOf ctrl Is Button AndAlso accionButton IsNot Nothing Then
                RegistrarButton(CType(ctrl, Button), accionButton)
            End If
        Next
    End Sub
    ' --- Registro explicito ---
    Public Sub RegistrarTextBox(tb As TextBox, accion As EventHandler)
        ' Only the first registration subscribes to Leave and KeyDown. Each TextBox therefore has
        ' one subscription per event however many actions it holds. Nothing here ever removes a
        ' handler or a dictionary entry.
        If Not TextBoxActions.ContainsKey(tb) Then
            TextBoxActions(tb) = New List(Of [Delegate])
            AddHandler tb.Leave, AddressOf TextBox_EventoUnificado
            AddHandler tb.KeyDown, AddressOf TextBox_KeyDownEnter
        End If
        TextBoxActions(tb).Add(accion)
    End Sub
    Public Sub RegistrarComboBox(cb As ComboBox, accion As EventHandler)
        If Not ComboBoxActions.ContainsKey(cb) Then
            ComboBoxActions(cb) = New List(Of [Delegate])
            ' SelectedIndexChanged also fires when code changes the selection, so programmatic
            ' fills run the actions unless events are blocked first.
            AddHandler cb.SelectedIndexChanged, AddressOf ComboBox_EventoUnificado
        End If
        ComboBoxActions(cb).Add(accion)
    End Sub
    Public Sub RegistrarListBox(lb As ListBox, accion As EventHandler)
        If Not ListBoxActions.ContainsKey(lb) Then
            ListBoxActions(lb) = New List(Of [Delegate])
            AddHandler lb.SelectedIndexChanged, AddressOf ListBox_EventoUnificado
        End If
        ListBoxActions(lb).Add(accion)
    End Sub
    Public Sub RegistrarCheckBox(chk As CheckBox, accion As EventHandler)
        If Not CheckBoxActions.ContainsKey(chk) Then
            CheckBoxActions(chk) = New List(Of [Delegate])
            ' CheckedChanged fires on both checking and unchecking, so actions must read the
            ' Checked state themselves.
            AddHandler chk.CheckedChanged, AddressOf CheckBox_EventoUnificado
        End If
        CheckBoxActions(chk).Add(accion)
    End Sub
    Public Sub RegistrarButton(bt As Button, accion As EventHandler)
        If Not ButtonActions.ContainsKey(bt) Then
            ButtonActions(bt) = New List(Of [Delegate])
            AddHandler bt.Click, AddressOf Button_EventoUnificado
        End If
        ButtonActions(bt).Add(accion)
    End Sub

    ' --- Eventos unificados para cada tipo de control ---
    Private Sub TextBox_EventoUnificado(sender As Object, e As EventArgs)
        If EventosBloqueados Then Exit Sub ' ← Verifica el estado
        Dim tb = CType(sender, TextBox)
        EjecutarAcciones(Of TextBox)(TextBoxActions, tb, sender, e)
    End Sub
    ''' <summary>
    ''' Enter runs the same list as Leave, so pressing Enter and then tabbing away runs each action
    ''' twice. In this path actions receive a KeyEventArgs as e. While events are blocked, Enter is
    ''' not suppressed and reaches the TextBox normally.
    ''' </summary>
    Private Sub TextBox_KeyDownEnter(sender As Object, e As KeyEventArgs)
        If EventosBloqueados Then Exit Sub ' ← Verifica el estado
        If e.KeyCode = Keys.Enter Then
            ' Stops the key from reaching the control, so Enter adds no character and causes no
            ' key sound.
            e.SuppressKeyPress = True
            Dim tb = CType(sender, TextBox)
            EjecutarAcciones(Of TextBox)(TextBoxActions, tb, sender, e)
        End If
    End Sub
    Private Sub ComboBox_EventoUnificado(sender As Object, e As EventArgs)
        If EventosBloqueados Then Exit Sub ' ← Verifica el estado
        Dim cb = CType(sender, ComboBox)
        EjecutarAcciones(Of ComboBox)(ComboBoxActions, cb, sender, e)
    End Sub
    Private Sub ListBox_EventoUnificado(sender As Object, e As EventArgs)
        If EventosBloqueados Then Exit Sub ' ← Verifica el estado
        Dim lb = CType(sender, ListBox)
        EjecutarAcciones(Of ListBox)(ListBoxActions, lb, sender, e)
    End Sub
    Private Sub CheckBox_EventoUnificado(sender As Object, e As EventArgs)
        If EventosBloqueados Then Exit Sub ' ← Verifica el estado
        Dim chk = CType(sender, CheckBox)
        EjecutarAcciones(Of CheckBox)(CheckBoxActions, chk, sender, e)
    End Sub
    Private Sub Button_EventoUnificado(sender As Object, e As EventArgs)
        If EventosBloqueados Then Exit Sub
        Dim bt = CType(sender, Button)
        EjecutarAcciones(Of Button)(ButtonActions, bt, sender, e)
    End Sub
    ' --- Ejecuta todas las acciones asociadas a un control ---
    Private Sub EjecutarAcciones(Of T As Control)(diccionario As Dictionary(Of T, List(Of [Delegate])), control As T, sender As Object, e As EventArgs)
        ' Handlers are attached only after the key is added, so this check matters only if the
        ' dictionary changes outside the registration methods.
        If diccionario.ContainsKey(control) Then
            ' Actions run in the order they were registered. An exception from one action is
            ' logged and discarded, and the next action still runs.
            For Each accion In diccionario(control)
                Try
                    ' EventHandler actions are called directly. Any other delegate type goes
                    ' through DynamicInvoke, which wraps a thrown exception in
                    ' TargetInvocationException.
                    If TypeOf accion Is EventHandler Then
                        CType(accion, EventHandler).Invoke(sender, e)
                    Else
                        accion.DynamicInvoke(sender, e)
                    End If
                Catch ex As Exception
                    ' Unwraps that wrapper so the trace shows the action's own exception rather
                    ' than the reflection layer.
                    Dim causa As Exception = If(TypeOf ex Is Reflection.TargetInvocationException AndAlso ex.InnerException IsNot Nothing, ex.InnerException, ex)
                    System.Diagnostics.Trace.TraceError(causa.ToString())
                End Try
            Next
        End If
    End Sub
    ' --- Recorre recursivamente todos los hijos de un contenedor ---
    Private Function ObtenerControlesRecursivo(contenedor As Control) As List(Of Control)
        Dim lista As New List(Of Control)()
        ' Depth-first and parent before children. For example, a form holding a Panel that
        ' contains a TextBox yields [Panel, TextBox]. The container itself is not included.
        For Each ctrl As Control In contenedor.Controls
            lista.Add(ctrl)
            lista.AddRange(ObtenerControlesRecursivo(ctrl))
        Next
        Return lista
    End Function
End Class
