''' <summary>
''' A form that lists the client's worker categories as buttons and saves the one clicked for
''' employee cod_empleado on the current matter. The caller fills the public fields, including
''' formllamador, before showing it. A click updates the employee's non-deleted row for the matter
''' if one exists, otherwise it inserts one. It then resets the bt_datos_empleado button color in
''' the calling form's group box named after the employee code, and closes.
''' </summary>
Public Class DatosEmpleados
    Public _id_cliente As String
    Public _asunto As Integer
    Public _auth_id As String
    Public id_acceso As Integer
    Public cod_empleado As Integer
    Public formllamador As Form
    Public _permisos As ArrayList
    Public _permisos_cptcn As ArrayList
    Private Sub DatosEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Each entry combines an id and a label. The click handler later saves the button's Name
        ' as id_categoria_cliente.
        Dim lista_categorias_clientes As List(Of String) = f.consulta_lista_string("SELECT id_categoria_cliente as id, CONCAT(categoria_cliente, ' (', tipo_m_obra,')') as cod FROM  gstpr_prod_categorias_clientes WHERE id_cliente = " & _id_cliente)
        Dim num_categorias As Integer = lista_categorias_clientes.Count

        'lleno los botones---------------------------------------------------------------------------------------------------------------------
        Dim tlp As New TableLayoutPanel
        tlp.AutoScroll = True
        tlp.Name = "tlp_categoria"
        tlp.ColumnCount = 1
        ' With one column, an odd count adds a spare row, e.g. 5 categories give 6 rows; an even
        ' count gives exactly n rows.
        tlp.RowCount = IIf(num_categorias Mod 2 <> 0, num_categorias \ tlp.ColumnCount + 1, num_categorias \ tlp.ColumnCount)
        For i As Integer = 0 To tlp.ColumnCount - 1
            ' 1 / 1 makes the single column take the full width.
            tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp.ColumnCount))
        Next

        For i As Integer = 0 To tlp.RowCount - 1
            ' Fixed 25-pixel rows; AutoScroll lets the list scroll when they exceed the form
            ' height.
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 25))
        Next

        tlp.Dock = DockStyle.Fill

        Dim row As Integer = 0
        Dim col As Integer = 0
        For Each c As String In lista_categorias_clientes
            Dim bt As New Button
            bt = f.crear_cuadro_herramienta(5, f.id_dato(c), c, 0, 1)
            bt.Dock = DockStyle.Fill
            AddHandler bt.MouseClick, AddressOf guardar_categoria_cliente
            tlp.Controls.Add(bt, col, row)
            ' With one column, col stays 0 and each button goes on the next row.
            If col >= tlp.ColumnCount - 1 Then
                col = 0
                row += 1
            Else
                col += 1
            End If
        Next
        Me.Controls.Add(tlp)
    End Sub
    Public Sub guardar_categoria_cliente(sender As Button, e As MouseEventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_cuadro As New Button
        bt_cuadro = sender
        Dim tabla As New DataTable
        tabla.Columns.Add("cod_empleado")
        tabla.Columns.Add("id_categoria_cliente")
        tabla.Columns.Add("id_asunto")
        tabla.Columns.Add("id_cliente")
        tabla.Columns.Add("e_crear")
        tabla.Columns.Add("f_crear")
        ' A one-row table whose column names are the target columns; f_crear records the click
        ' time.
        tabla.Rows.Add(cod_empleado, bt_cuadro.Name, _asunto, _id_cliente, _auth_id, Now)
        Dim id_update_insert As Integer
        ' Chooses update or insert by whether the employee already has a category on this matter.
        If f.existe_categoria_empleado_asunto(cod_empleado, _asunto) = True Then
            id_update_insert = f.Consulta_string("SELECT id_categoria_cliente_asunto FROM DodoM_categoria_cliente_asunto WHERE f_eliminar IS NULL AND cod_empleado = " & cod_empleado & " AND id_asunto = " & _asunto, "id_categoria_cliente_asunto")
            id_update_insert = f.update_insert_select_tabla(tabla, "DodoM_categoria_cliente_asunto", "id_categoria_cliente_asunto", id_update_insert)
        Else
            id_update_insert = f.insert_tabla(tabla, "DodoM_categoria_cliente_asunto")
        End If
        If IsNumeric(id_update_insert) Then
            Dim gb_empleado As New GroupBox
            ' The employee's group box on the calling form is found by its Name, which equals the
            ' employee code.
            For Each c In f.ObtenerControles(Of GroupBox)(formllamador)
                If c.Name = cod_empleado.ToString Then
                    gb_empleado = c
                    For Each con In f.ObtenerControles(Of Button)(gb_empleado)
                        Dim bt_datos_empleado As New Button
                        If con.Name = "bt_datos_empleado" Then
                            DirectCast(con, Button).BackColor = SystemColors.Control
                        End If
                    Next
                End If
            Next

        End If

        ' Closes after every click, whichever path was taken.
        Me.Close()

    End Sub

End Class
