' Builds the form's layout when it loads. It reads the subject name for the current subject id and
' appends it to the window title. It then creates three group boxes and a price-list button and
' places them in the table layout panel. Finally it gives each button in that panel a tooltip
' taken from the button's Tag.
Partial Public Class Formato_tnp
    Inherits System.Windows.Forms.Form

    Public _ruta As String = ""
    Public texto_asunto As String = ""
    Public delegacion_auth_id As String = ""
    Public cuenta As Integer = 0

    Public cadena_busqueda As String = ""
    ''' <summary>
    ''' Each DataTable starts empty rather than Nothing, so reading one before it is filled finds
    ''' zero rows instead of failing.
    ''' </summary>
    Public dt_original As DataTable = New DataTable

    Public dt_filtrar As DataTable = New DataTable

    Public dt_copy As DataTable = New DataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    'formato tnp
    Private Sub Formato_tnp_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Funciones As Funciones = New Funciones(CStr(_asunto), _auth_id, _id_cliente)
        ' The subject id is concatenated straight into the SQL text, and the value of the "asunto"
        ' column is what gets appended to the title.
        Dim asunto As String = Funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & CStr(_asunto), "asunto")
        Text = Text + " " + asunto

        Dim gb_formulario As GroupBox
        gb_formulario = crear_gb_formulario()
        Dim gb_asuntos As GroupBox
        gb_asuntos = crear_gb_asuntos()
        Dim gb_ot_tnp As GroupBox
        gb_ot_tnp = crear_gb_ot_tnp()
        Dim bt_preciario As Button
        bt_preciario = Funciones.crear_cuadro_herramienta(5, "bt_preciario", "", "Muestra el preciario correspondiente al asunto", 1)
        Dim nombre_imagen As String = "preciario"
        bt_preciario.BackgroundImage = My.Resources.ResourceManager.GetObject(nombre_imagen)
        bt_preciario.BackgroundImageLayout = ImageLayout.Zoom
        bt_preciario.TextImageRelation = TextImageRelation.ImageAboveText
        AddHandler bt_preciario.Click, AddressOf cargar_preciario

        ' Arguments are column then row: the form box starts at row 5 under the four-row top
        ' strip, where the two boxes and the button sit in columns 0–1, 2–3 and 4.
        tlp_formato_tnp.Controls.Add(gb_formulario, 0, 5)
        tlp_formato_tnp.SetColumnSpan(gb_formulario, 8)
        tlp_formato_tnp.SetRowSpan(gb_formulario, 20)
        tlp_formato_tnp.Controls.Add(gb_asuntos, 0, 0)
        tlp_formato_tnp.SetColumnSpan(gb_asuntos, 2)
        tlp_formato_tnp.SetRowSpan(gb_asuntos, 4)
        tlp_formato_tnp.Controls.Add(gb_ot_tnp, 2, 0)
        tlp_formato_tnp.SetColumnSpan(gb_ot_tnp, 2)
        tlp_formato_tnp.SetRowSpan(gb_ot_tnp, 4)
        tlp_formato_tnp.Controls.Add(bt_preciario, 4, 0)
        tlp_formato_tnp.SetRowSpan(bt_preciario, 2)

        Dim ToolTip1 As ToolTip = New ToolTip
        ' This runs after every control is added, so the search also finds bt_preciario.
        Dim controles = Funciones.ObtenerControles(Of Button)(tlp_formato_tnp)
        For Each control In controles
            Dim control_tp As Button = control
            ToolTip1.SetToolTip(control_tp, CStr(control_tp.Tag))
        Next

    End Sub


End Class
