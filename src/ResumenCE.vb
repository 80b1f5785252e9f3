''' <summary>
''' Builds an economic-control summary view for the current asunto. On load it looks up the
''' selection-process id linked to that asunto, builds three group boxes that each hold a grid
''' filled from a query keyed by that id, and places them with a print button in the tlp_resumen_ce
''' table layout. The print handler repeats the lookup and the first summary query, wraps the result
''' in a DataSet and hands it with its row count to Formatos_Excel. The caller must set the public
''' fields before the control loads, because every Funciones helper is built from _asunto, _auth_id
''' and _id_cliente.
''' </summary>
Public Class ResumenCE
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

    Private Sub ResumenCE_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim id_listado_asunto As String
        ' Reads id_proceso_seleccion from DodoM_contrato_cliente for this asunto; the resulting
        ' string is the single key passed to all three summary builders below.
        id_listado_asunto = obj_funciones.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "id_proceso_seleccion")
        Dim bt_imprimir As New Button
        bt_imprimir = obj_funciones.crear_cuadro_herramienta(5, "bt_imprimir", "Imprimir", "1", 1)
        bt_imprimir.Dock = DockStyle.Fill
        ' The handler is attached to MouseClick, so only mouse clicks start the export; the button
        ' does not react to Click raised by the keyboard.
        AddHandler bt_imprimir.MouseClick, AddressOf imprimir_control_economico_
        Dim gb As New GroupBox
        gb = crear_gb_resumen_ce(id_listado_asunto)
        Dim gb_2 As New GroupBox
        gb_2 = crear_gb_resumen_ce_gb_resumen_ce_inv_parada(id_listado_asunto)
        Dim gb_3 As New GroupBox
        gb_3 = crear_gb_gb_resumen_certificado_cliente(id_listado_asunto)

        ' The button sits at column 0, row 0. Each group box spans 10 columns and 3 rows and
        ' starts at row 2, 5 or 8, so the three blocks stack without overlapping. This code places
        ' nothing in row 1.
        tlp_resumen_ce.Controls.Add(bt_imprimir, 0, 0)
        tlp_resumen_ce.Controls.Add(gb, 0, 2)
        tlp_resumen_ce.SetColumnSpan(gb, 10)
        tlp_resumen_ce.SetRowSpan(gb, 3)
        tlp_resumen_ce.Controls.Add(gb_2, 0, 5)
        tlp_resumen_ce.SetColumnSpan(gb_2, 10)
        tlp_resumen_ce.SetRowSpan(gb_2, 3)
        tlp_resumen_ce.Controls.Add(gb_3, 0, 8)
        tlp_resumen_ce.SetColumnSpan(gb_3, 10)
        tlp_resumen_ce.SetRowSpan(gb_3, 3)


    End Sub
    ''' <summary>
    ''' Summary of totals for the given listado id. The three crear_gb functions share one pattern:
    ''' create a titled group box, run a Funciones query built from the id, wrap the resulting
    ''' DataTable in a generated grid, and return the box for the caller to place.
    ''' </summary>
    Function crear_gb_resumen_ce(listado_ As String) As GroupBox
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim gb_resumen_ce As New GroupBox
        gb_resumen_ce = obj_funciones.crear_groupbox_generico("gb_resumen_ce", "Resumen control económico", 1)
        Dim datatable_tabla As New DataTable
        datatable_tabla = obj_funciones.Consulta_datatable(obj_funciones.consulta_resumen_econominco(listado_))
        Dim datagridview_resumen_ce As New DataGridView
        datagridview_resumen_ce = obj_funciones.crear_datagridview(datatable_tabla, "dgv_resumen_ce", 14, 1)
        gb_resumen_ce.Controls.Add(datagridview_resumen_ce)
        Return gb_resumen_ce
    End Function
    Function crear_gb_resumen_ce_gb_resumen_ce_inv_parada(listado_ As String) As GroupBox
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim gb_resumen_ce_inv_parada As New GroupBox
        gb_resumen_ce_inv_parada = obj_funciones.crear_groupbox_generico("gb_resumen_ce_inv_parada", "Resumen control económico separado por contrato e inversión y tnp", 1)
        Dim datatable_tabla As New DataTable
        datatable_tabla = obj_funciones.Consulta_datatable(obj_funciones.consulta_resumen_econominco_inv_parada(listado_))
        Dim datagridview_resumen_ce_inv_parada As New DataGridView
        datagridview_resumen_ce_inv_parada = obj_funciones.crear_datagridview(datatable_tabla, "dgv_resumen_ce_inv_parada", 14, 1)
        gb_resumen_ce_inv_parada.Controls.Add(datagridview_resumen_ce_inv_parada)
        Return gb_resumen_ce_inv_parada
    End Function
    Function crear_gb_gb_resumen_certificado_cliente(listado_ As String) As GroupBox
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_consultas As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim gb_resumen_certificado_cliente As New GroupBox
        gb_resumen_certificado_cliente = obj_funciones.crear_groupbox_generico("gb_resumen_certificado_cliente", "Resumen por estado de las certificaciones subidas al cliente", 1)
        Dim datatable_tabla As New DataTable
        datatable_tabla = obj_funciones.Consulta_datatable(obj_funciones.consulta_resumen_asunto_contrato_estado(listado_))
        Dim datagridview_resumen_certificado_cliente As New DataGridView
        ' This grid passes 13 where the other two summary grids pass 14.
        datagridview_resumen_certificado_cliente = obj_funciones.crear_datagridview(datatable_tabla, "dgv_resumen_certificado_cliente", 13, 1)
        gb_resumen_certificado_cliente.Controls.Add(datagridview_resumen_certificado_cliente)
        Return gb_resumen_certificado_cliente
    End Function

    ''' <summary>
    ''' Builds the export from a fresh query when the button is clicked, so it reflects the database
    ''' at that moment, not the grid shown. It exports only the first summary
    ''' (consulta_resumen_econominco), not the investment/stoppage or certification views.
    ''' </summary>
    Private Sub imprimir_control_economico_(sender As Object, e As EventArgs)
        Dim obj_funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim obj_formatos_excel As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim id_listado_asunto As String
        id_listado_asunto = obj_funciones.Consulta_string("SELECT id_proceso_seleccion FROM DodoM_contrato_cliente WHERE id_asunto = " & _asunto, "id_proceso_seleccion")
        Dim datatable_tabla As New DataTable
        datatable_tabla = obj_funciones.Consulta_datatable(obj_funciones.consulta_resumen_econominco(id_listado_asunto))
        Dim NewDataSet As New DataSet
        ' The freshly queried table is added to a new DataSet, which the Excel generator takes
        ' together with the row count.
        NewDataSet.Tables.Add(datatable_tabla)
        Dim total_filas As Integer = 0
        ' For an empty result, total_filas is 0, and this code still calls the generator with it.
        total_filas = datatable_tabla.Rows.Count
        obj_formatos_excel.generar_resumen_control_economico(NewDataSet, total_filas)
    End Sub

End Class
