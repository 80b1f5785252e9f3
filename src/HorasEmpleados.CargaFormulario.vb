' Sets up the employee-hours form on load. It puts the subject name, read from the asuntos table,
' in the caption and starts a background worker that loads the employee list. It wires the
' buttons, work orders, absences and subtopics, and fills the hour-type and unproductive-code
' combos with rows filtered by the client id. It also adds a work-order search box and button to
' the summary layout.
Imports System.Deployment
Imports MySqlConnector
Imports System.ComponentModel
Partial Public Class HorasEmpleados
    Inherits System.Windows.Forms.Form

    Public _ruta As String = ""

    Public delegacion_auth_id As String = ""

    Public cuenta As Integer = 0
    Public cadena_busqueda As String = ""

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub HorasEmpleados_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' One Funciones instance, built from the subject, auth and client ids, serves every query
        ' and combo fill in this handler.
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim nombre_asunto = fn.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & _asunto, "asunto")

        Me.Text = "Horas Empleado" & " (" & nombre_asunto & ")"
        Me.Cargar_empleados_worker.RunWorkerAsync()
        AddHandler bt_activar_empleados_todos.Click, AddressOf todos_ninguno
        AddHandler bt_activar_empleados_ninguno.Click, AddressOf todos_ninguno
        AddHandler bt_eliminar_empleado.Click, AddressOf eliminar_todos

        AddHandler bt_nocturna.Click, AddressOf cambiar_hcl_nocturna


        ' Work orders for the current subject are loaded into orden_trabajo before the combos are
        ' filled.
        cargar_ots(_asunto, orden_trabajo)

        Dim dt_tipo_hora_cliente As New DataTable
        dt_tipo_hora_cliente = fn.Consulta_datatable("SELECT id_tipo_hora_cliente as codigo, tipo_hora_cliente AS nombre FROM gstpr_prod_tipo_hora_cliente WHERE id_cliente= " & _id_cliente)
        fn.cargar_combobox(cb_tipo_hora_cliente, dt_tipo_hora_cliente)

        Dim dt_improductivos As New DataTable
        dt_improductivos = fn.Consulta_datatable("SELECT id_cod_improductivo as codigo, definicion as nombre, codigo_improd FROM gstpr_prod_codigo_improductivo WHERE id_cliente= " & _id_cliente)
        fn.cargar_combobox(cb_improductivos, dt_improductivos)

        tb_cambio_asunto.Name = nombre_asunto
        tb_cambio_asunto.Text = nombre_asunto

        Dim tb_buscar_ot As New TextBox
        Dim bt_buscar_ot As New Button
        ' The two controls are created at runtime, so their Click handler is attached here rather
        ' than in the designer.
        tb_buscar_ot = fn.crear_cuadro_herramienta(2, "tb_buscar_ot", "", "", 1)
        bt_buscar_ot = fn.crear_cuadro_herramienta(5, "bt_buscar_ot", "Buscar Ot", "", 1)
        AddHandler bt_buscar_ot.Click, AddressOf buscar_ot_en_contratos

        ' The search box goes in column 6, row 0 and its button directly below it in row 1.
        tlp_resumen_hr_hcl.Controls.Add(tb_buscar_ot, 6, 0)
        tlp_resumen_hr_hcl.Controls.Add(bt_buscar_ot, 6, 1)

        eventos_numericupdown()
        evento_horas_especiales()

        cargar_ausencias()
        cargar_subasuntos()

        spc_multiempleados.SplitterDistance = 50
        ' El resumen no admite filas nuevas (los datos_*_dgv lo fijan tras enlazar); sin la fila nueva
        ' vacía desde el principio, Mono puede autoajustar las columnas al enlazar.
        dgv_resumen.AllowUserToAddRows = False

    End Sub

    Private Sub HorasEmpleados_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed


    End Sub

    Private Sub Cargar_empleados_worker_DoWork(sender As Object, e As DoWorkEventArgs) Handles Cargar_empleados_worker.DoWork
        Dim empleado As New Empleado(_auth_id, todosEmpleados, Now.ToShortDateString())
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)


        todosEmpleados = empleado.getEmpleados

        ' The search box and list forward their events to this worker's Empleado instance, which
        ' keeps the loaded list.
        AddHandler tb_empleado.TextChanged, AddressOf empleado.tb_TextChanged
        AddHandler tb_empleado.Click, AddressOf empleado.input_Click
        AddHandler tb_empleado.GotFocus, AddressOf empleado.input_Click

        AddHandler lbx_empleado.KeyUp, AddressOf empleado.lista_autocomplete_KeyUp


    End Sub

    ''' <summary>
    ''' The GroupBox fills its parent and carries the given name, caption and tag.
    ''' </summary>
    Public Function crear_groupbox(nombre As String, txt As String, tag As String) As GroupBox
        Return New GroupBox With {.Name = nombre, .Text = txt, .Tag = tag, .Dock = DockStyle.Fill, .FlatStyle = FlatStyle.System}
    End Function

End Class
