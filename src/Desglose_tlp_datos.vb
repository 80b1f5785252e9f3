Partial Public Class Desglose_tlp_datos

    Public _auth_id As String
    Public id_acceso As Integer
    Public id_upload As Integer
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Public _ruta As String = ""
    Public asunto_ As String
    Public id_asunto_ As Integer
    Public cliente_ As String
    Public id_cliente_ As Integer

    ''' <summary>
    ''' CInt throws if id_cliente is not numeric. Like the parameterless constructor, this one
    ''' calls InitializeComponent.
    ''' </summary>
    Sub New(asunto As String, _auth_id As String, id_cliente As String, permisos_cptcn As ArrayList)

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        asunto_ = asunto
        Me._auth_id = _auth_id
        id_cliente_ = CInt(id_cliente)
        _permisos_cptcn = permisos_cptcn
    End Sub

    Public Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

    End Sub

End Class
