''' <summary>
''' Dialog form that, on load, reads the non-deleted task types and builds a two-column
''' TableLayoutPanel with a prompt label, one radio button per type, and Accept and Cancel buttons
''' in the last row. Accept finds that panel by name, copies the checked radio button's Tag into
''' SelectedOption and closes with DialogResult.OK. Cancel closes with DialogResult.Cancel and
''' leaves SelectedOption as it was, initially empty. The three public fields feed the Funciones
''' helpers, so they must be set before the form loads.
''' </summary>
Public Class Seleccionar_tarea_tipo
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Private _SelectedOption As String = ""

    ' Propiedad para cargar la opción seleccionada
    Public Property SelectedOption() As String
        Get
            Return _SelectedOption
        End Get
        Set(ByVal value As String)
            _SelectedOption = value
        End Set
    End Property
    Private Sub Seleccionar_tarea_tipo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim F_1 As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim Fct_tlp As New Funciones_crear_tlp(_asunto, _auth_id, _id_cliente)
        Dim lista As New List(Of Hashtable)
        lista = F_1.crear_list_of_hashtable_desde_datatable(F_1.Consulta_datatable("SELECT id_tarea_tipo as id, descripcion as cod FROM DodoM_tipificado_tareas_tipo WHERE f_eliminar IS NULL"))
        Dim Tlp_sol As New TableLayoutPanel
        ' One row per task type, plus the prompt row and the button row; e.g. 3 types give 5 rows:
        ' the label at 0, the options at 1 to 3 and the buttons at 4.
        Dim numero As Integer = lista.Count + 2
        Tlp_sol = Fct_tlp.crear_tlp(2, numero, "tlp_tarea_tipo", 1)
        Dim lb_pregunta As New Label
        lb_pregunta = F_1.crear_cuadro_herramienta(4, "lb_pregunta", "Selecciona el tipo de tarea que vas ha crear", 0, 1)
        Dim bt_aceptar As New Button
        bt_aceptar = F_1.crear_cuadro_herramienta(5, "bt_aceptar", "Aceptar", 1, 1)
        AddHandler bt_aceptar.Click, AddressOf Aceptar_Click
        Dim bt_cancelar As New Button
        bt_cancelar = F_1.crear_cuadro_herramienta(5, "bt_cancelar", "Cancelar", 1, 1)
        AddHandler bt_cancelar.Click, AddressOf Cancelar_Click
        Tlp_sol.Controls.Add(lb_pregunta, 0, 0)
        Tlp_sol.SetColumnSpan(lb_pregunta, 2)
        Dim conta As Integer = 1
        For Each eleme In lista
            Dim opcion As New RadioButton
            Dim text_opcion As String = ""
            Dim id As String = ""
            ' Each hashtable holds the "id" and "cod" aliases from the query; a missing key leaves
            ' that value as an empty string.
            For Each el As DictionaryEntry In eleme
                If el.Key = "id" Then
                    id = el.Value
                ElseIf el.Key = "cod" Then
                    text_opcion = el.Value
                End If
            Next
            ' The description is used as both the control name and its text, and the id goes to
            ' the helper.
            opcion = F_1.crear_cuadro_herramienta(11, text_opcion, text_opcion, id, 1)
            Tlp_sol.Controls.Add(opcion, 0, conta)
            Tlp_sol.SetColumnSpan(opcion, 2)
            conta = conta + 1
        Next
        Tlp_sol.Controls.Add(bt_aceptar, 0, conta)
        Tlp_sol.Controls.Add(bt_cancelar, 1, conta)
        Me.Controls.Add(Tlp_sol)
    End Sub
    Private Sub Aceptar_Click(sender As Object, e As EventArgs)
        Dim tlp_listas As New TableLayoutPanel
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        ' If no panel named "tlp_tarea_tipo" is found, the empty new panel remains, no checked
        ' option is found and SelectedOption is not set.
        For Each elemento In f.ObtenerControles(Of TableLayoutPanel)(Me)
            If elemento.Name = "tlp_tarea_tipo" Then
                tlp_listas = elemento
                Exit For
            End If
        Next
        Dim selectedRadioButton As RadioButton = New RadioButton()
        selectedRadioButton = tlp_listas.Controls.OfType(Of RadioButton)().FirstOrDefault(Function(r) r.Checked)
        If selectedRadioButton IsNot Nothing AndAlso selectedRadioButton.Checked Then
            SelectedOption = CStr(selectedRadioButton.Tag)
        End If
        ' OK is returned even when nothing was checked, so callers cannot rely on the result
        ' alone.
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancelar_Click(sender As Object, e As EventArgs)
        ' Lógica para cancelar la selección
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
