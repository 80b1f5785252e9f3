''' <summary>
''' Shows the work orders of a contract in one grid. The caller fills dt and the public fields
''' before showing the form.
''' </summary>
Public Class Resultado_ot_por_contrato
    'Configuración general
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = "" 'ruta general unidad
    Public texto_asunto As String = ""
    Public orden_trabajo As String
    Public formllamador As Form 'para saber qué form ha llamado al control, por si hay algún elemento  que no quiero mostrar
    'Common variables
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0
    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)
    Public cadena_busqueda As String = ""
    Public dt As New DataTable
    Private Sub Resultado_ot_por_contrato_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim dgv_ot_contrato As New DataGridView
        ' The grid comes from crear_datagridview, so the one created on the line above is
        ' discarded.
        dgv_ot_contrato = obj_funciones.crear_datagridview(dt, "dtg_ot_contrato", 5, 0)
        Me.Controls.Add(dgv_ot_contrato)


    End Sub
End Class
