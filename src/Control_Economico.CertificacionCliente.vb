' Generates client certification workbooks for the current matter's work orders and records when
' each one was certified. A button handler reads the executed end date from the clicked button's
' group box and asks the user to confirm. It then collects the matter's work orders with that end
' date and passes their ids to certificacion. For each order, certificacion builds a header
' Hashtable and a list of line Hashtables from queries, creates a folder chain under a root chosen
' by the ck_mi_directorio checkbox, and hands them to Formatos_Excel through the shared _ruta1
' field. Orders whose workbook returns True get f_certificacion written to their date rows
' afterwards.
Partial Public Class Control_Economico
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The sender is taken as the clicked button, and its parent group box is searched for the date
    ''' picker.
    ''' </summary>
    Private Sub generar_certificacion_cliente_f_fin(sender As Object, e As EventArgs)
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)
        Dim bt_generar_certificacion_cliente As New Button
        bt_generar_certificacion_cliente = sender
        Dim id_ot As Integer = -1
        Dim gb_control_economico As New GroupBox
        gb_control_economico = f.gb_padre(bt_generar_certificacion_cliente)
        Dim dtp_f_fin_ejecutado As String = ""
        ' Uses the first DateTimePicker named dtp_fecha_ejecutado in that group box.
        For Each ctl As Control In f.ObtenerControles(Of DateTimePicker)(gb_control_economico)
            Dim dtp_fecha_ejecutado As New DateTimePicker
            If ctl.Name = "dtp_fecha_ejecutado" Then
                ' The date is kept as yyyy-MM-dd text so it matches the f_fin comparison in the
                ' SQL below, and CDate can read it back for the dd-MM-yyyy prompt.
                dtp_f_fin_ejecutado = DirectCast(ctl, DateTimePicker).Value.ToString("yyyy-MM-dd")
                Exit For
            End If
        Next
        If MsgBox("Va a generar las certificaciones del asunto con fecha de fin " & CDate(dtp_f_fin_ejecutado).ToString("dd-MM-yyyy"), MsgBoxStyle.YesNo) = MsgBoxResult.No Then
            Exit Sub
        End If
        Dim lista_ot As New List(Of String)
        Dim tabla_ot As New DataTable
        ' The f.f_fin test sits in WHERE, so work orders without a non-deleted date row ending on
        ' that day are excluded even though the join is LEFT.
        tabla_ot = f.Consulta_datatable("SELECT o.id_ot FROM DodoM_ots as o LEFT JOIN DodoM_ots_fechas as f on f.id_ot=o.id_ot AND f.f_eliminar IS NULL WHERE o.f_eliminar IS NULL AND o.id_asunto = " & _asunto & " AND f.f_fin = '" & dtp_f_fin_ejecutado & "'")
        For Each Dr As DataRow In tabla_ot.Rows
            ' Ids are stored as text because certificacion joins them straight into SQL IN lists.
            id_ot = Dr.Item("id_ot")
            lista_ot.Add(id_ot)
        Next
        certificacion(lista_ot)
    End Sub

    ''' <summary>
    ''' Works through the ids in order, and only stamps certification dates after the loop. An abort
    ''' inside the loop therefore keeps workbooks already written but records no dates for any
    ''' order.
    ''' </summary>
    Public Function certificacion(lista_ot As List(Of String))
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim c As New Consultas(_asunto, _auth_id, _id_cliente)

        If lista_ot.Count <= 0 Then
            MsgBox("No hay Ot para certificar.Proceso cancelado")
            Exit Function
        End If
        ' A single contrato_certificacion value is read for the whole batch. It serves as @asunto
        ' to find the client contract and as the p.id_asunto filter on price lines, so every order
        ' is certified against the same value.
        Dim contrato_certificacion As String = f.Consulta_string("SELECT contrato_certificacion FROM DodoM_ots_datos_cliente WHERE f_eliminar IS NULL AND id_ot IN (" & String.Join(",", lista_ot) & ");", "contrato_certificacion")
        Dim lista_ot_certificadas As New List(Of String)
        For Each lot In lista_ot
            Dim id_ot As Integer = CInt(lot)
            Dim Ht_linea As New Hashtable
            Dim tabla_info_ot_cabecera As New DataTable
            ' LIMIT 1 gives at most one header row per order. The contract row is found by
            ' id_asunto equal to contrato_certificacion, not by the order's own matter.
            tabla_info_ot_cabecera = f.Consulta_datatable("SET @id_ot=" & id_ot & ", @asunto=" & contrato_certificacion & ";
SELECT
o.cod_ot,
o.indice,
c.id_contrato_cliente,
c.cod_contrato,
d.tag,
d.descripcion,
f.f_inicio,
f.f_fin
FROM DodoM_ots as o
LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL
LEFT JOIN DodoM_ots_fechas As f On f.id_ot=@id_ot and f.f_eliminar IS NULL
LEFT JOIN DodoM_contrato_cliente As c On c.id_asunto=@asunto
WHERE o.f_eliminar IS NULL AND o.id_ot=@id_ot LIMIT 1 ")
            Dim carpeta_fecha_ejecutado_ot As String = ""
            ' Runs at most once. With no row, Ht_linea stays empty and cod_ot, indice and the
            ' contract folder name stay empty too.
            For Each Dr As Object In tabla_info_ot_cabecera.Rows
                Ht_linea = New Hashtable
                Ht_linea.Add("cod_contratista", "1002")
                Ht_linea.Add("contrato", Dr.Item("cod_contrato"))
                Ht_linea.Add("cod_ot", Dr.Item("cod_ot"))
                Ht_linea.Add("indice", Dr.Item("indice"))
                Ht_linea.Add("cod_autorizacion", "")
                Ht_linea.Add("cod_imputacion", "")
                Ht_linea.Add("tag", Dr.Item("tag"))
                Ht_linea.Add("descripcion", Dr.Item("descripcion"))
                Ht_linea.Add("f_inicio", Dr.Item("f_inicio"))
                Ht_linea.Add("f_fin", Dr.Item("f_fin"))
                ' The contract code becomes a folder name, so slashes are replaced, e.g. C/12
                ' becomes C_12.
                carpeta_fecha_ejecutado_ot = Dr.Item("cod_contrato").ToString.Replace("/", "_")
                ' A missing f_fin cancels the entire batch, including orders not yet processed.
                If IsDBNull(Dr.Item("f_fin")) Then
                    MsgBox("Para certificar las ot tiene que tener fecha de fin. Proceso cancelado")
                    Exit Function
                End If
            Next
            Dim lista_lineas_mo As New List(Of Hashtable)
            Dim tabla_lineas_mo As New DataTable
            ' Sums committed quantity per price-list item. horas_hombre is the order's total hcl
            ' from rows flagged grabar_cliente = 'S', so the same hours value repeats on every
            ' line. The p.id_asunto condition in WHERE drops commitments with no matching price
            ' entry.
            tabla_lineas_mo = f.Consulta_datatable("SET @id_ot=" & id_ot & ";
SELECT
sum(c.c_comprometido) as cantidad,
p.linea,
p.unidad,
p.precio_unitario,
p.partida,
p.descripcion,
h.horas_hombre
FROM DodoM_norravex_ce_comprometido as c
LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=c.id_preciario
LEFT JOIN (SELECT id_ot, SUM(hcl) as horas_hombre FROM DodoM_partes_horas_datos WHERE f_eliminar IS NULL AND id_ot = @id_ot AND grabar_cliente = 'S') as h on h.id_ot = c.id_ot
WHERE c.f_eliminar IS NULL AND c.id_ot = @id_ot AND p.id_asunto = " & contrato_certificacion & " GROUP BY c.id_preciario")
            For Each Dr As Object In tabla_lineas_mo.Rows
                Dim Ht_linea_mo As New Hashtable
                Ht_linea_mo.Add("linea_imputacion", "")
                Ht_linea_mo.Add("linea_autorizacion", "")
                Ht_linea_mo.Add("linea", Dr.Item("linea"))
                Ht_linea_mo.Add("partida", Dr.Item("partida"))
                Ht_linea_mo.Add("descripcion", Dr.Item("descripcion"))
                Ht_linea_mo.Add("unidad", Dr.Item("unidad"))
                Ht_linea_mo.Add("precio_unitario", Dr.Item("precio_unitario"))
                Ht_linea_mo.Add("cantidad", Dr.Item("cantidad"))
                Ht_linea_mo.Add("horas_hombre", Dr.Item("horas_hombre"))
                lista_lineas_mo.Add(Ht_linea_mo)
            Next
            Dim cod_ot As String = ""
            Dim indice As String = ""
            ' Reads cod_ot and indice back from the header to name the order folder, e.g. 4501 and
            ' 2 give 4501_2.
            For Each de As DictionaryEntry In Ht_linea
                If de.Key = "cod_ot" Then
                    cod_ot = de.Value
                End If
                If de.Key = "indice" Then
                    indice = de.Value
                End If
            Next
            Dim carpeta_ot As String = cod_ot & "_" & indice
            ' This local root is kept only when ck_mi_directorio is checked. If no such checkbox
            ' is found, the new unchecked CheckBox is tested and the network share root is used.
            Dim ruta As String = "C:\Solvirel_dodom\Certificaciones"

            '-------------------------------------------Compruebo que este seleccionado el checkbox mi directorio----------------------------------------------
            Dim gb_gestion_le_lineas As New GroupBox
            ' Searches the whole form, not the clicked button's group box, for the group box
            ' holding the checkbox.
            For Each ctl As Control In f.ObtenerControles(Of GroupBox)(Me)
                If ctl.Name = "gb_gestion_de_lineas" Then
                    gb_gestion_le_lineas = ctl
                    Exit For
                End If
            Next
            Dim ck_mi_directorio As New CheckBox
            For Each ctl As Control In f.ObtenerControles(Of CheckBox)(gb_gestion_le_lineas)
                If ctl.Name = "ck_mi_directorio" Then
                    ck_mi_directorio = ctl
                    Exit For
                End If
            Next
            If ck_mi_directorio.Checked = False Then
                ruta = "\\fileserver.example\Parada\3.- Produccion\3_1 Control de Costes\Certificaciones"
            End If
            ' crear_directorio is called for the root, then the contract folder, then the order
            ' folder. _ruta1 therefore ends on the deepest folder, which is the path the workbook
            ' generator receives.
            _ruta1 = crear_directorio(ruta)
            If Not IO.Directory.Exists(ruta & "\" & carpeta_fecha_ejecutado_ot.Replace("/", "_")) Then
                _ruta1 = crear_directorio(ruta & "\" & carpeta_fecha_ejecutado_ot.Replace("/", "_"))
            End If
            _ruta1 = crear_directorio(ruta & "\" & carpeta_fecha_ejecutado_ot.Replace("/", "_"))
            If Not IO.Directory.Exists(ruta & "\" & carpeta_fecha_ejecutado_ot.Replace("/", "_") & "\" & carpeta_ot.Replace("/", "_")) Then
                _ruta1 = crear_directorio(ruta & "\" & carpeta_fecha_ejecutado_ot.Replace("/", "_") & "\" & carpeta_ot.Replace("/", "_"))
            End If
            _ruta1 = crear_directorio(ruta & "\" & carpeta_fecha_ejecutado_ot.Replace("/", "_") & "\" & carpeta_ot.Replace("/", "_"))
            ' Tested after the folders exist, so an order without lines leaves its folder behind
            ' and cancels the batch.
            If lista_lineas_mo.Count = 0 Then
                MsgBox("No hay lineas para certificar. Proceso cancelado")
                Exit Function
            End If
            Dim fm As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            ' A False result skips only this order. It is not certified, but the loop continues.
            Dim result As Boolean = fm.generar_certificacion_norravex(_ruta1, Ht_linea, lista_lineas_mo)
            If result = True Then
                lista_ot_certificadas.Add(lot)
            End If
        Next
        Dim ids_ot_certificadas As String = String.Join(",", lista_ot_certificadas)
        If lista_ot_certificadas.Count = 0 Then
            MsgBox("No se ha certificado ninguna ot. Proceso cancelado")
            Exit Function
        End If
        'Creo fechas certificacion
        Dim lista_update_fecha As New List(Of Hashtable)
        Dim lista_insert_fecha As New List(Of Hashtable)
        Dim tabla As New DataTable
        ' Existing date rows for all certified orders are loaded in one query and matched in
        ' memory below.
        tabla = f.Consulta_datatable("SELECT id_ot_fecha, id_ot FROM DodoM_ots_fechas WHERE f_eliminar IS NULL AND id_ot IN (" & ids_ot_certificadas & ");")
        For Each id_ot As String In lista_ot_certificadas
            Dim id_ot_fecha As String = ""
            Dim existe_ot_fecha_insert As Boolean = False
            For Each Dr As Object In tabla.Rows
                ' The string id is compared with the row value. Only the first matching date row
                ' of an order is updated.
                If id_ot = Dr.Item("id_ot") Then
                    existe_ot_fecha_insert = True
                    id_ot_fecha = Dr.Item("id_ot_fecha")
                    Exit For
                End If
            Next
            If existe_ot_fecha_insert = True Then
                ' The update path writes the dates as yyyy-MM-dd text and overwrites e_crear and
                ' f_crear on the existing row.
                Dim Ht As New Hashtable From {
                    {"id_ot_fecha", id_ot_fecha},
                    {"f_certificacion", Format(Now, "yyyy-MM-dd")},
                    {"e_crear", _auth_id},
                    {"f_crear", Format(Now, "yyyy-MM-dd")}
                    }
                lista_update_fecha.Add(Ht)
            Else
                ' The insert path passes Now as a DateTime, including the time of day.
                Dim Ht As New Hashtable From {
                    {"id_ot", id_ot},
                    {"f_certificacion", Now},
                    {"e_crear", _auth_id},
                    {"f_crear", Now}
                    }
                lista_insert_fecha.Add(Ht)
            End If
        Next
        If lista_update_fecha.Count <> 0 Then
            ' Rows are matched on id_ot_fecha.
            f.update_insert_select_multiple_tabla(lista_update_fecha, "DodoM_ots_fechas", "id_ot_fecha")
        End If
        If lista_insert_fecha.Count <> 0 Then
            f.insert_multiple_tabla(lista_insert_fecha, "DodoM_ots_fechas")
        End If
        ' Shown once at the end, after the date rows are saved.
        MsgBox("Excel generado correctamente")
    End Function
End Class
