Imports System.Security.Cryptography
Imports MySqlConnector

Partial Public Class Configurador_uniones
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public formllamador As Form
    Public id_isometrico As Integer
    Public id_union As Integer
    Public orden As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    Dim bt_seleccionados As New List(Of String)
    Dim ultimo_seleccionado As Integer
    Dim hsh_elemento As New Hashtable
    Dim TextBoxEnterActions As New Dictionary(Of TextBox, Action)()
    Dim ListBoxLeaveActions As New Dictionary(Of ListBox, Action)()
    Public Sub New()
        ' Llamada inicial requerida por el diseñador.
        InitializeComponent()

        ' La instrucción InitializeComponent y los métodos relacionados se han colocado en Configurador_uniones.Designer.vb

    End Sub
    ''' <summary>
    ''' asunto arrives as a String and is converted to the Integer _asunto on assignment, so text
    ''' that is not a number throws here, before the form is built.
    ''' </summary>
    Public Sub New(asunto As String, auth_id As String, id_cliente As String)
        _asunto = asunto
        _auth_id = auth_id
        _id_cliente = id_cliente
        InitializeComponent()
    End Sub
    ''' <summary>
    ''' Each call adds another handler. Registering the same box twice runs the action twice per
    ''' Enter, and the lambda cannot be detached by RemoveHandler.
    ''' </summary>
    Public Sub RegistrarTextBox(ByVal tb As TextBox, ByVal accion As Action(Of Object, EventArgs))
        ' Asociar el evento KeyDown
        AddHandler tb.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                   If e.KeyCode = Keys.Enter Then
                                       e.SuppressKeyPress = True ' Evitar el pitido de Enter cuando se presiona en el TextBox
                                       accion(sender, e)
                                   End If
                               End Sub
    End Sub

    Private Sub TextBox_EnterPressed(sender As Object, e As KeyEventArgs)
        Dim fnc As New Funciones(_asunto, _auth_id, _id_cliente)
        If e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True ' Evitar el pitido de Enter cuando se presiona en el TextBox
            Dim tb As TextBox = DirectCast(sender, TextBox)
            ' Boxes wired to this handler but absent from the dictionary ignore Enter.
            If TextBoxEnterActions.ContainsKey(tb) Then
                ' Ejecutar la acción correspondiente al TextBox
                TextBoxEnterActions(tb).Invoke()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The action runs on every focus loss, even when the selection did not change, and repeated
    ''' registration stacks handlers.
    ''' </summary>
    Public Sub RegistrarListBox_leave(ByVal lbx As ListBox, ByVal accion As Action(Of Object, EventArgs))
        ' Asociar el evento Leave
        AddHandler lbx.Leave, Sub(sender As Object, e As EventArgs) accion(sender, e)
    End Sub

    Private Sub ListBox_leavePressed(sender As Object, e As EventArgs)
        Dim fnc As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim lbx As ListBox = DirectCast(sender, ListBox)
        If ListBoxLeaveActions.ContainsKey(lbx) Then
            ' Ejecutar la acción correspondiente al ListBox
            ListBoxLeaveActions(lbx).Invoke()
        End If
    End Sub

End Class
