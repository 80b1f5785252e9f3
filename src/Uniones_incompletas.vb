' Lists the unions of one matter whose characteristic data still have required fields pending, in
' a grid inside the table layout, and lets the user open the union management form from a row. The
' constructor with arguments parses the matter and client ids and keeps the auth id; every query,
' grid and child form built afterwards reads those three fields. Load fills the grid and wires the
' refresh button to the same routine, so a refresh replaces the grid rather than editing it.
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO
Imports System.Runtime.InteropServices

Public Class Uniones_incompletas
    Public _auth_id As String
    ''' <summary>
    ''' Permission list checked before opening the management form and then copied onto that form
    ''' together with _permisos_cptcn.
    ''' </summary>
    Public _permisos As New ArrayList
    Public _permisos_cptcn As ArrayList

    Public id_cliente_ As Integer
    Public ids As New Hashtable
    Public id_asunto_ As Integer
    Public id_isometrico As Integer
    Public _ruta As String = ""
    Public taller_campo As Integer = 2
    Public linea As Integer = -1

    Public todosEmpleados As List(Of String)
    Public todos_datos As List(Of String)

    Public WithEvents bt_eventos As System.Windows.Forms.Button

    Sub New()

        ' Llamada necesaria para el diseñador.
        InitializeComponent()

        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Sub New(asunto As String, auth_id As String, id_cliente As String)

        ' Llamada necesaria para el diseñador.
        Me.New()

        ' TryParse leaves the field at 0 when parsing fails, and If(...,"") turns Nothing into an
        ' empty string. For example, " 42 " becomes 42, while "abc" or Nothing becomes 0.
        Int32.TryParse(If(asunto, "").Trim, id_asunto_)
        _auth_id = auth_id
        Int32.TryParse(If(id_cliente, "").Trim, id_cliente_)
        ' Agregue cualquier inicialización después de la llamada a InitializeComponent().

    End Sub

    Private Sub Uniones_incompletas_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The grid is built once on load, and the refresh button then reruns the same routine on
        ' each click.
        evento_datagridview()
        Me.WindowState = FormWindowState.Maximized
        AddHandler bt_actualizar.Click, AddressOf evento_datagridview
    End Sub




    ''' <summary>
    ''' Runs the pending-data query, builds a new grid from the result and swaps it into the layout
    ''' at column 0, row 1, spanning 10 columns and 9 rows, then shows the new grid's row count in
    ''' the label.
    ''' </summary>
    Private Sub evento_datagridview()
        Dim objFunciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim dt As New DataTable
        dt = objFunciones.Consulta_datatable(sql_uniones_incompletas)

        Dim dtg As New DataGridView
        dtg = crear_dtg_uniones_incompletas(dt)

        Dim ctrl As Control
        ' Any grid already in the layout is removed first, so repeated refreshes do not stack
        ' grids in the same cells.
        For Each ctrl In tlp_uniones_incompletas.Controls
            If TypeOf (ctrl) Is DataGridView Then
                tlp_uniones_incompletas.Controls.Remove(ctrl)
            End If
        Next

        tlp_uniones_incompletas.Controls.Add(dtg, 0, 1)
        tlp_uniones_incompletas.SetColumnSpan(dtg, 10)
        tlp_uniones_incompletas.SetRowSpan(dtg, 9)

        lb_cuenta_total.Text = "Total uniones con " & vbNewLine & " datos a corregir " & vbNewLine & dtg.RowCount
    End Sub

    Public Function crear_dtg_uniones_incompletas(dt As DataTable) As DataGridView

        Dim objFunciones As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim dtg As New DataGridView
        ' Grid creation is delegated to Funciones. This method only adds the click handler that
        ' opens union management.
        dtg = objFunciones.crear_datagridview(dt, "dtg_uniones_incompletas", 34, 1)
        AddHandler dtg.CellClick, AddressOf abrir_gestion_uniones
        Return dtg
    End Function

    ''' <summary>
    ''' Each check column yields 'PTE' when a required value is missing, 'QUITAR' when a value is
    ''' present for a union type that does not use it, 'ERROR' for a unit inconsistency, or 'OK'.
    ''' HAVING keeps only rows with at least one 'PTE', so rows showing only QUITAR or ERROR are not
    ''' listed. For example, a union with no general-data row gets NULL zona_trabajo, so
    ''' cod_ubicacion becomes 'PTE' and the row is kept.
    ''' </summary>
    Public Function sql_uniones_incompletas() As String
        ' This list is concatenated directly after IN, so it must already be a complete SQL list
        ' in parentheses.
        Dim ListaExentos = BridasParAprieteConsultas.SqlTipoUnionExentoScheduleInList
        Dim sql As String = "SET @id_asunto=" & id_asunto_ & ";
SELECT
i.id_isometrico, u.id_union,
r.cod_unidad, i.cod_isometrico, u.cod_union
, IF(ISNULL(d.tipo_union),'PTE', tu.tipo_union) as tipo_union
, IF(ISNULL(d.zona_trabajo),'PTE', 'OK') as cod_ubicacion
, IF(ISNULL(d.diametro) AND NOT d.tipo_union IN (6) AND d.unidad_medida IN (6),'PTE', 'OK') as diametro
, IF(ISNULL(d.`schedule`) AND NOT d.tipo_union IN " & ListaExentos & ",'PTE', IF(NOT ISNULL(d.`schedule`) AND d.tipo_union IN " & ListaExentos & ",'QUITAR', 'OK')) as `schedule`
, IF(ISNULL(d.rating) AND d.tipo_union IN (8,9,13,14) AND d.unidad_medida IN (6),'PTE', IF(NOT ISNULL(d.rating) AND NOT d.tipo_union IN (8,9,13,14),'QUITAR', 'OK')) as rating
, IF(ISNULL(d.material),'PTE', 'OK') as material
, IF(ISNULL(d.peso) AND d.tipo_union IN (6),'PTE', IF(NOT ISNULL(d.peso) AND NOT d.tipo_union IN (6,13,14),'QUITAR', IF(NOT ISNULL(d.peso) AND d.tipo_union IN (13,14) AND NOT ISNULL(d.diametro), 'QUITAR', 'OK'))) as peso
, IF(ISNULL(d.unidad_medida) AND d.tipo_union IN (6),'PTE', IF(NOT ISNULL(d.diametro) AND d.tipo_union IN (13,14) AND (ISNULL(d.unidad_medida) OR NOT d.unidad_medida=6),'ERROR', IF(NOT d.unidad_medida=6 AND d.tipo_union NOT IN (6,13,14), 'ERROR', 'OK'))) as unidad_medida
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as d on d.id_union=u.id_union AND d.f_eliminar IS NULL
LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico AND i.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_contrato_unidad AS c ON c.id_contrato_unidad=i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad AS r ON r.id_unidad = c.id_unidad AND r.f_eliminar IS NULL
LEFT JOIN gstpr_iso_tipo_union AS tu ON tu.id_tipo_union = d.tipo_union
WHERE i.id_asunto = @id_asunto AND u.f_eliminar IS NULL
HAVING cod_ubicacion = 'PTE' or diametro = 'PTE' or `schedule` = 'PTE' or rating = 'PTE' or material = 'PTE' or peso = 'PTE' or  unidad_medida = 'PTE' "
        Return sql
    End Function

    Public Sub abrir_gestion_uniones(sender As Object, e As DataGridViewCellEventArgs)
        Dim dtg As New DataGridView
        dtg = sender
        Dim id_isometrico As Integer = -1
        If e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 Then

            ' Clicks on a header (index -1) skip this lookup, as do empty or non-numeric cells, so
            ' id_isometrico stays -1.
            Dim val = dtg.Rows(e.RowIndex).Cells("id_isometrico").Value

            If val IsNot Nothing AndAlso Not IsDBNull(val) AndAlso IsNumeric(val) Then
                id_isometrico = Convert.ToInt32(val)

            End If

        End If

        Dim obj_funciones As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim form As New Gestion_Uniones()
        Dim encontrado As Boolean = False
        ' An open management form is found by its Name. If one exists, it is only focused and does
        ' not receive the clicked isometric.
        For Each f1 As Form In Application.OpenForms
            If f1.Name = "Gestion_Uniones" Then
                encontrado = True
                form = CType(f1, Gestion_Uniones)
            End If

        Next
        Dim frm As New Form, encontrado2 As Boolean = False
        For Each form1 As Form In Application.OpenForms
            If form1.Name = "Ensayos" Then
                Exit For
            End If
        Next
        If encontrado Then
            form.Focus()
        Else
            ' A new form is created only if the permission check passes. It receives the auth id,
            ' permissions, matter, isometric and client before it is shown.
            If PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_gestion_uniones", Me) Then
                form = New Gestion_Uniones()
                form._auth_id = _auth_id
                PermissionGuard.PropagarPermisos(form, _permisos, _permisos_cptcn)
                form._asunto = id_asunto_
                form.id_isometrico = id_isometrico
                form._id_cliente = id_cliente_
                form.Show()
                form.Focus()
            End If


        End If
    End Sub


End Class
