''' <summary>
''' Windows form that holds the client, asunto, user, permission and work-order values set by its
''' caller. Its Load handler is empty, and its only logic is a private helper that creates a missing
''' folder and returns the path with a trailing backslash.
''' </summary>
Public Class OrdenTrabajo
    Inherits System.Windows.Forms.Form
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As Generic.List(Of String)
    Public todos_datos As Generic.List(Of String)
    Public cadena_busqueda As String = ""

    Private Sub OrdenTrabajo_Load(sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    End Sub

    Private Function Crear_directorio(ruta As String) As String
        If Not System.IO.Directory.Exists(ruta) Then
            System.IO.Directory.CreateDirectory(ruta)
        End If
        Return ruta + "\"
    End Function

End Class
