' Button handlers on a form that create, edit and soft-delete certifications for the current
' asunto. Each handler builds its own Funciones from id_asunto_, _auth_id and id_cliente_, and
' reads its inputs from the same date pickers and text boxes. Creation is a chain of writes: a
' certification header, a revision, a data row and a state row. Each write uses an id read back
' from the rows returned by the write before it. Update and delete act on the certification chosen
' in tb_certificaciones, and delete reloads the view through cargar_certificacion afterwards.
Imports System.Deployment.Application


Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Wordprocessing
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports MySqlConnector
Imports Org.BouncyCastle.Asn1.Cmp
Imports Org.BouncyCastle.Asn1.Pkcs
Imports Renci.SshNet.Messages
Imports Utilidades

Partial Public Class Certificacion_origen_2
    Inherits System.Windows.Forms.Form

    Private Async Sub nueva_certificacion(sender As Object, e As EventArgs) Handles bt_anadir_certif.Click
        ' Funciones is scoped to this click; every query below goes through it with the asunto,
        ' user and client ids it was built with.
        Dim fn As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim f_certif As String = dtp_f_certif.Value.ToString("yyyy-MM-dd")
        ' Trimming both ends means input made only of spaces counts as empty in the checks below.
        Dim numero As String = tb_cod_cliente.Text.TrimStart().TrimEnd()
        Dim periodo As String = tb_mes.Text.TrimStart().TrimEnd()
        Dim f_cierre As String = dtp_f_cierre.Value.ToString("yyyy-MM-dd")
        Dim observaciones As String = tb_observaciones.Text
        Dim dr As Object
        Dim id_contrato_cliente As Integer = -1

        ' The contract found for the asunto owns the new certification; a result of -1 stops the
        ' process before anything is written.
        id_contrato_cliente = fn.Consulta_string("SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & id_asunto_ & ";", "id_contrato_cliente")

        If id_contrato_cliente = -1 Then
            MsgBox("con los datos introducidos no se puede generar una certificacion")
            Exit Sub
        End If
        ' The period is required. The client's own certification code is optional, but leaving it
        ' blank needs a Yes to go on.
        If periodo = "" Then
            MsgBox("con los datos introducidos no se puede generar una certificacion")
            Exit Sub
        End If
        If numero = "" Then
            If MsgBox("No ha introducido codigo de certificacion según el cliente. Quiere continuar", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If

        ' The next number is the highest non-deleted numero for this contract plus one. For
        ' example, a max of 3 gives 4. When no rows exist the result is not numeric, so the number
        ' is 1.
        Dim numero_certificacion As String = fn.Consulta_string("SELECT max(numero) as numero FROM DodoM_certificacion_a_origen WHERE f_eliminar IS NULL AND id_contrato_cliente = " & id_contrato_cliente & ";", "numero")
        If IsNumeric(numero_certificacion) Then
            numero_certificacion = 1 + numero_certificacion
        Else
            numero_certificacion = 1
        End If

        ' Each write receives a list holding one Hashtable of column/value pairs, so the Count
        ' check is met here.
        Dim lista_update_multiple As New List(Of Hashtable)
        Dim row_hash As Hashtable = New Hashtable From {
               {"id_contrato_cliente", id_contrato_cliente},
               {"numero", numero_certificacion},
               {"e_crear", _auth_id},
               {"f_crear", Now}
           }
        lista_update_multiple.Add(row_hash)

        Dim dt As New DataTable
        Dim hist_tabla As New DataTable
        If lista_update_multiple.Count > 0 Then
            ' The same hist_tabla is passed to the header, revision and data writes.
            dt = Await fn.returning_update_multiple(lista_update_multiple, "DodoM_certificacion_a_origen", "id_certificacion", hist_tabla, "nueva_certificacion")
        End If
        Dim id_certificacion As Integer = -1
        ' The new certification id is read from the returned rows; if none come back, it stays -1.
        For Each dr In dt.Rows
            id_certificacion = Integer.Parse(dr("id_certificacion"))
        Next
        ' Revisions start at 0, unlike certifications. No existing revision gives 0, and a max of
        ' 2 gives 3.
        Dim numero_revision As String = fn.Consulta_string("SELECT max(numero) as numero FROM DodoM_certificacion_revisiones WHERE f_eliminar IS NULL AND id_certificacion = " & id_certificacion & ";", "numero")
        If IsNumeric(numero_revision) Then
            numero_revision = 1 + numero_revision
        Else
            numero_revision = 0
        End If

        Dim lista_update_multiple1 As New List(Of Hashtable)
        ' The first revision is stored as editable with state 1, the same state whose code is
        ' shown in lb_estado_rev below.
        Dim row_hash1 As Hashtable = New Hashtable From {
               {"id_certificacion", id_certificacion},
               {"numero", numero_revision},
               {"f_rev", f_certif},
               {"editable", "1"},
               {"id_cert_tipo_estado", 1},
               {"e_crear", _auth_id},
               {"f_crear", Now}
           }
        lista_update_multiple1.Add(row_hash1)
        Dim dt1 As New DataTable

        If lista_update_multiple1.Count > 0 Then
            dt1 = Await fn.returning_update_multiple(lista_update_multiple1, "DodoM_certificacion_revisiones", "id_cert_revision", hist_tabla, "nueva_certificacion")
        End If

        Dim lista_update_multiple2 As New List(Of Hashtable)
        ' The data row keeps the form's dates, period, observations and client code, linked to the
        ' new certification id.
        Dim row_hash2 As Hashtable = New Hashtable From {
            {"id_certificacion", id_certificacion},
            {"f_certificacion", f_certif},
            {"f_cierre", f_cierre},
            {"periodo", periodo},
            {"observaciones", observaciones},
            {"cod_cliente", numero},
            {"e_crear", _auth_id},
            {"f_crear", Now}
            }
        lista_update_multiple2.Add(row_hash2)
        Dim dt2 As New DataTable
        If lista_update_multiple2.Count > 0 Then
            dt2 = Await fn.returning_update_multiple(lista_update_multiple2, "DodoM_certificacion_datos", "id_cert_datos", hist_tabla, "nueva_certificacion")
        End If

        ' From here on, id_certificacion holds the id_cert_revision returned by the revision
        ' write, and the state row below references it.
        For Each dr In dt1.Rows
            id_certificacion = Integer.Parse(dr("id_cert_revision"))
        Next
        Dim lista_update_multiple3 As New List(Of Hashtable)
        Dim row_hash3 As Hashtable = New Hashtable From {
               {"id_cert_revision", id_certificacion},
               {"id_cert_tipo_estado", "1"},
               {"e_crear", _auth_id},
               {"f_crear", Now}
               }
        lista_update_multiple3.Add(row_hash3)
        Dim dt3 As New DataTable
        If lista_update_multiple3.Count > 0 Then
            ' The state row ties the new revision to state 1.
            dt3 = Await fn.returning_update_multiple(lista_update_multiple3, "DodoM_certificacion_estados", "id_cert_tipo_estado", hist_tabla, "nueva_certificacion")
        End If
        Dim asunto As String = fn.Consulta_string("" & "SELECT asunto FROM asuntos WHERE id_asunto = " & id_asunto_, "asunto")
        Dim estado_rev As String = fn.Consulta_string("" & "SELECT cod_cert_tipo_estado FROM DodoM_certificacion_tipos_estados WHERE id_cert_tipo_estado = 1", "cod_cert_tipo_estado")
        ' For example, asunto "OBRA" and number 4 show "OBRA CERTIF. 04". PadLeft only fills up to
        ' two characters, so 12 stays "12".
        lb_certificacion.Text = asunto & " CERTIF. " & numero_certificacion.PadLeft(2, "0")
        lb_revison.Text = " REV. " & numero_revision
        lb_estado_rev.Text = estado_rev
        MsgBox("Proceso realizado")
    End Sub

    Private Async Sub actualizar_certificacion(sender As Object, e As EventArgs) Handles bt_actualizar_certif.Click
        Dim fn As New Funciones(id_asunto_, _auth_id, id_cliente_)
        ' id_dato extracts the id from the selected text. It must be non-empty and parse as an
        ' Integer, or the update is cancelled.
        Dim id_certificacion As String = fn.id_dato(tb_certificaciones.Text)
        If id_certificacion = "" Then
            MsgBox("No ha indicado la certificacion a borrar. Proceso cancelado")
            Exit Sub
        End If
        Dim id_numerico As Integer
        If Not Integer.TryParse(id_certificacion, id_numerico) Then
            MsgBox("No ha indicado la certificacion a borrar. Proceso cancelado")
            Exit Sub
        End If

        Dim f_certif As String = dtp_f_certif.Value.ToString("yyyy-MM-dd")
        Dim numero As String = tb_cod_cliente.Text.TrimStart().TrimEnd()
        Dim periodo As String = tb_mes.Text.TrimStart().TrimEnd()
        Dim f_cierre As String = dtp_f_cierre.Value.ToString("yyyy-MM-dd")
        Dim observaciones As String = tb_observaciones.Text
        ' Updating applies the same input rules as creating: the period is required, and a blank
        ' client code needs confirmation.
        If periodo = "" Then
            MsgBox("con los datos introducidos no se puede generar una certificacion")
            Exit Sub
        End If
        If numero = "" Then
            If MsgBox("No ha introducido codigo de certificacion según el cliente. Quiere continuar", MsgBoxStyle.YesNo) <> MsgBoxResult.Yes Then
                Exit Sub
            End If
        End If
        ' This picks the certification's first non-deleted data row; LIMIT 1 keeps the result to a
        ' single id.
        Dim id_cert_datos As String = fn.Consulta_string("" &
                   "SELECT d.id_cert_datos FROM DodoM_certificacion_datos d " & vbCrLf & vbTab & vbTab &
                   "WHERE d.id_certificacion = " & id_numerico & " AND d.f_eliminar IS NULL LIMIT 1", "id_cert_datos")

        Dim lista_update_multiple2 As New List(Of Hashtable)
        ' These are the same fields as at creation, but keyed by id_cert_datos so the existing
        ' data row is the one targeted.
        Dim row_hash2 As Hashtable = New Hashtable From {
            {"id_cert_datos", id_cert_datos},
            {"f_certificacion", f_certif},
            {"f_cierre", f_cierre},
            {"periodo", periodo},
            {"observaciones", observaciones},
            {"cod_cliente", numero},
            {"e_crear", _auth_id},
            {"f_crear", Now}
            }
        lista_update_multiple2.Add(row_hash2)

        Dim ds_hist_tablas As New DataSet
        Dim rt_dt2 As DataSet

        If lista_update_multiple2.Count > 0 Then
            ' The row list, table name and key column go to update_manteniendo_historico instead
            ' of returning_update_multiple.
            rt_dt2 = Await fn.update_manteniendo_historico(lista_update_multiple2, "DodoM_certificacion_datos", "id_cert_datos", "nueva_certificacion")
        End If

        MsgBox("Proceso realizado")
    End Sub

    Private Async Sub eliminar_certificacion(sender As Object, e As EventArgs) Handles bt_eliminar_certif.Click
        Dim fn As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim Querys As String

        ' The selected id must be non-empty and numeric before any SQL is built, since it is
        ' concatenated into the UPDATE.
        Dim id_certificacion As String = fn.id_dato(tb_certificaciones.Text)
        If id_certificacion = "" Then
            MsgBox("No ha indicado la certificacion a borrar. Proceso cancelado")
            Exit Sub
        End If
        Dim id_numerico As Integer
        If Not Integer.TryParse(id_certificacion, id_numerico) Then
            MsgBox("No ha indicado la certificacion a borrar. Proceso cancelado")
            Exit Sub
        End If
        Querys = ""
        Dim lista_update_multiple As New List(Of Hashtable)
        Dim row_hash1 As Hashtable = New Hashtable From {
            {"id_certificacion", id_certificacion},
            {"e_eliminar", _auth_id},
            {"f_eliminar", Now}
        }
        lista_update_multiple.Add(row_hash1)
        Dim hist_tabla As New DataTable
        Dim dt As New DataTable
        If lista_update_multiple.Count > 0 Then
            ' This is a soft delete that stamps the user and the database's Now() on the header.
            ' Such rows are skipped by the max(numero) lookup in nueva_certificacion. So after
            ' deleting the highest-numbered certification, for example number 4 of 4, the next one
            ' created is numbered 4 again.
            Querys = "UPDATE DodoM_certificacion_a_origen SET e_eliminar = " & _auth_id & ", f_eliminar = Now() WHERE id_certificacion = " & id_numerico & ";"


            dt = Await fn.ejecutar_sql_multiple(Querys)

        End If
        ' The certification view is reloaded after the delete.
        cargar_certificacion()
        MsgBox("Proceso realizado")
    End Sub
End Class
