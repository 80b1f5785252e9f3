' Handlers for the revision buttons of a certification form, plus a shared state-change routine,
' backed by the MySQL tables DodoM_certificacion_revisiones and DodoM_certificacion_estados
' through Funciones helpers. Creating a revision inserts a numbered revision row and its state
' row, then moves the previous latest revision to state 4 through cambiar_estado_rev. Updating and
' marking as sent both act on the revision whose button in gb_botones is marked as selected.
' Updating is allowed only while that revision is in state 1. Marking as sent moves it to state 2
' through cambiar_estado_rev.
Imports MySql.Data.MySqlClient
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports DocumentFormat.OpenXml.Spreadsheet
Imports System.Security.AccessControl


Partial Public Class Certificacion_origen_2
    Inherits System.Windows.Forms.Form

#Region "REVISIONES"


    ''' <summary>
    ''' Creates the next revision of the certification typed in tb_certificaciones, gives it state 1
    ''' and demotes the previous revision.
    ''' </summary>
    Private Async Sub nueva_rervision(sender As Object, e As EventArgs) Handles bt_anadir_revision.Click

        Dim FUNC1 As New Funciones(id_asunto_, _auth_id, id_cliente_)

        ' Obtener la fecha seleccionada
        Dim fechaSeleccionada As Date = dtp_f_revision.Value

        ' Formatear la fecha
        Dim f_revision As String = fechaSeleccionada.ToString("yyyy-MM-dd")

        Dim observ_rev As String = tb_observ_revision.Text
        ' The certification id is taken from the text box through id_dato, and the process stops
        ' unless the result is numeric.
        Dim id_cert As String = FUNC1.id_dato(tb_certificaciones.Text)
        ' Validar que todos los campos necesarios están presentes y son válidos

        If Not IsNumeric(id_cert) Then
            MsgBox("Revise el número de certificacion. Proceso cancelado")
            Exit Sub
        End If

        ' The latest non-deleted revision is read before the insert below, so it still identifies
        ' the previous revision that is moved to state 4 further down.
        Dim id_cert_revision As String = FUNC1.Consulta_string("SELECT id_cert_revision FROM DodoM_certificacion_revisiones WHERE f_eliminar IS NULL AND id_certificacion = " & id_cert & " ORDER BY numero DESC, id_cert_revision DESC LIMIT 1;", "id_cert_revision")
        Dim numero_revision As String = FUNC1.Consulta_string("SELECT max(numero) as numero FROM DodoM_certificacion_revisiones WHERE f_eliminar IS NULL AND id_certificacion = " & id_cert & ";", "numero")
        Dim nuevo_n As Integer = -1
        ' Numbering continues from the highest non-deleted number: if the maximum is 2 the new
        ' revision is 3, and with no revisions max returns nothing non-numeric, so numbering
        ' starts at 0.
        If IsNumeric(numero_revision) Then
            nuevo_n = 1 + numero_revision
        Else
            nuevo_n = 0
        End If
        Dim data_cert_revision_4 As New DataTable
        ' The new row starts editable, with state 1 and the creating user and time.
        Dim data_rev_3 As New List(Of Hashtable) From
            {New Hashtable From {{"id_certificacion", id_cert}, {"numero", nuevo_n}, {"f_rev", f_revision}, {"editable", "1"}, {"id_cert_tipo_estado", 1}, {"e_crear", _auth_id}, {"f_crear", Now}}}
        Dim dt_estados3 As DataTable = New DataTable
        If data_rev_3.Count > 0 Then
            ' returning_update_multiple hands back a table whose rows carry the generated
            ' id_cert_revision.
            Dim dt_rev As DataTable = Await FUNC1.returning_update_multiple(data_rev_3, "DodoM_certificacion_revisiones", "id_cert_revision", data_cert_revision_4, "nueva_certificacion")
            dt_estados3 = dt_rev
        End If
        Dim id_cert_revision_2 As Integer = -1
        ' If several rows come back, only the last id is kept; if none come back, the id stays -1.
        For Each row_2 In dt_estados3.Rows
            id_cert_revision_2 = Integer.Parse(row_2("id_cert_revision"))
        Next
        ' A state row with type 1 is also inserted in the states table, linked to the new
        ' revision's id.
        Dim data_estado As New List(Of Hashtable) From
            {New Hashtable From {{"id_cert_revision", id_cert_revision_2}, {"id_cert_tipo_estado", "1"}, {"e_crear", _auth_id}, {"f_crear", Now}}}
        With data_estado
            Dim ds_estado As New DataTable
            If data_estado.Count > 0 Then
                Dim dt_estado As DataTable = Await FUNC1.returning_update_multiple(data_estado, "DodoM_certificacion_estados", "id_cert_tipo_estado", data_cert_revision_4, "nueva_certificacion")
            End If
        End With


        Dim des_estado As String = FUNC1.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & id_asunto_, "asunto")
        Dim estado As String = FUNC1.Consulta_string("SELECT cod_cert_tipo_estado FROM DodoM_certificacion_tipos_estados WHERE id_cert_tipo_estado = 1", "cod_cert_tipo_estado")
        ' The previous revision, not the new one, is moved to state 4.
        Dim cambiar_estado As Boolean = Await cambiar_estado_rev(id_cert_revision, 4)

        lb_revison.Text = " REV. " & nuevo_n
        ' This runs after cambiar_estado_rev, which may have written the state 4 code to the same
        ' label, so the label ends up showing the new revision's state 1.
        lb_estado_rev.Text = estado
        ' Rebuilds the revision buttons so the new revision appears.
        rellenar_button_revisiones(id_cert)
        MsgBox("Proceso realizado")

    End Sub

#End Region
#Region "ACTUALIZAR DATOS REVISION"
    ''' <summary>
    ''' Saves the date and observations of the selected revision, keeping history of the old values.
    ''' </summary>
    Private Async Sub actualizar_revision(sender As Object, e As EventArgs) Handles bt_actualizar_revision.Click
        Dim FUNC2 As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim num_rev As Integer = -1

        Dim tlp As New TableLayoutPanel
        ' Only the first TableLayoutPanel inside gb_botones is searched for revision buttons.
        For Each controlen In FUNC2.ObtenerControles(Of TableLayoutPanel)(gb_botones)
            tlp = controlen
            Exit For
        Next

        For Each controlen In FUNC2.ObtenerControles(Of Button)(tlp)
            Dim bt As New Button
            bt = controlen
            ' A revision button with AccessibleDescription equal to 1 counts as the selected one,
            ' and its text gives the revision id.
            If bt.AccessibleDescription = 1 Then
                num_rev = FUNC2.id_dato(bt.Text)
                Exit For
            End If
        Next
        Dim tipos_estado As String = FUNC2.Consulta_string("SELECT id_cert_tipo_estado FROM DodoM_certificacion_estados WHERE f_eliminar IS NULL AND id_cert_revision = " & num_rev & "", "id_cert_tipo_estado")
        ' The update is refused when no button is selected or when the revision's current state is
        ' not 1.
        If num_rev = -1 Or tipos_estado <> 1 Then
            MsgBox("No ha seleccionado ninguna revisión. Proceso cancelado")
            Exit Sub
        End If

        ' Obtener la fecha seleccionada
        Dim fechaSeleccionada As Date = dtp_f_revision.Value

        ' Formatear la fecha
        Dim f_revision As String = fechaSeleccionada.ToString("yyyy-MM-dd")

        Dim observ_rev As String = tb_observ_revision.Text
        Dim data_rev_2 As New List(Of Hashtable) From
            {New Hashtable From {{"id_cert_revision", num_rev}, {"f_rev", f_revision}, {"observaciones", observ_rev}, {"e_crear", _auth_id}, {"f_crear", Now}}}
        Dim ds_rev As New DataSet
        If data_rev_2.Count > 0 Then
            ' update_manteniendo_historico updates the row keyed by id_cert_revision and keeps the
            ' previous values as history.
            ds_rev = Await FUNC2.update_manteniendo_historico(data_rev_2, "DodoM_certificacion_revisiones", "id_cert_revision", "actualizar_revision")
        End If
        MsgBox("Proceso realizado")
    End Sub
#End Region
#Region "CAMBIO DE ESTADO EN CERTIFICACION"
    ''' <summary>
    ''' Sets every non-deleted state row of a revision to the given state type, and returns True
    ''' only if the history-keeping update returns at least one table. On success it also shows that
    ''' state's code in lb_estado_rev.
    ''' </summary>
    Public Async Function cambiar_estado_rev(ByVal id_cert_revision As Integer, ByVal id_cert_tipo_estado As Integer) As Task(Of Boolean)
        Dim FUNC15 As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim resultado As Boolean = False

        Dim d_estado_rev As DataTable = New DataTable
        d_estado_rev = FUNC15.Consulta_datatable("SELECT id_cert_estado, id_cert_revision, id_cert_tipo_estado 
FROM DodoM_certificacion_estados WHERE f_eliminar IS NULL AND id_cert_revision = " & id_cert_revision & ";")

        ''Generamos los datos para actualizar
        Dim data_estado As New List(Of Hashtable)
        ' One update entry is built per active state row, so a revision with two active rows gets
        ' two entries with the same new type.
        For Each row_estado In d_estado_rev.Rows
            Dim campos_estado As New Hashtable
            campos_estado.Add("id_cert_revision", row_estado("id_cert_revision"))
            campos_estado.Add("id_cert_estado", row_estado("id_cert_estado"))
            campos_estado.Add("id_cert_tipo_estado", id_cert_tipo_estado)
            campos_estado.Add("e_crear", _auth_id)
            campos_estado.Add("f_crear", Now)
            data_estado.Add(campos_estado)
        Next
        With data_estado
            Dim data_cert_estado As New DataSet
            If data_estado.Count > 0 Then
                data_cert_estado = Await FUNC15.update_manteniendo_historico(data_estado, "DodoM_certificacion_estados", "id_cert_estado", "cambiar_estado_rev")
            End If
            ' With no active state rows, no update runs, the empty DataSet has no tables, and the
            ' result stays False without touching the label.
            If data_cert_estado.Tables.Count > 0 Then
                resultado = True
                Dim el_estado As String = FUNC15.Consulta_string("SELECT cod_cert_tipo_estado FROM DodoM_certificacion_tipos_estados WHERE id_cert_tipo_estado = " & id_cert_tipo_estado & ";", "cod_cert_tipo_estado")
                lb_estado_rev.Text = el_estado
            End If
        End With
        Return resultado
    End Function
#End Region


    Private Async Sub bt_enviada_Click(sender As Object, e As EventArgs) Handles bt_enviada.Click
        Dim FUNC3 As New Funciones(id_asunto_, _auth_id, id_cliente_)
        'Conseguimos la revisión según el estado actual
        Dim num_rev As Integer = -1
        ' State 2 is the one set by this button.
        Dim ESTADO As Integer = 2
        Dim tlp As New TableLayoutPanel
        For Each controlen In FUNC3.ObtenerControles(Of TableLayoutPanel)(gb_botones)
            tlp = controlen
            Exit For
        Next

        For Each controlen In FUNC3.ObtenerControles(Of Button)(tlp)
            Dim bt As New Button
            bt = controlen
            If bt.AccessibleDescription = 1 Then
                num_rev = FUNC3.id_dato(bt.Text)
                Exit For
            End If
        Next

        ' When no button is marked, num_rev stays -1 and is passed on as is; the message shown
        ' depends only on the Boolean that comes back.
        Dim respuesta As Boolean = Await cambiar_estado_rev(num_rev, ESTADO)

        If respuesta = True Then
            MsgBox("Proceso realizado correctamente")
        Else
            MsgBox("Se ha producido un error. Proceso cancelado")
        End If
    End Sub
End Class
