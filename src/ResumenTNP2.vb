''' <summary>
''' Holds public state with no logic of its own: client, subject and authorization values,
''' permission lists, a calling form, string lists and three DataTables.
''' </summary>
Public Class ResumenTNP2
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    ''' <summary>
    ''' Both permission lists start as Nothing until assigned.
    ''' </summary>
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0

    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' These three tables start as empty instances, not Nothing.
    ''' </summary>
    Public dt_original As New DataTable
    Public dt_filtrar As New DataTable
    Public dt_copy As New DataTable


End Class
