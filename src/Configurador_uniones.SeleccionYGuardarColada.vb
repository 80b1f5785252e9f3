Imports MySqlConnector

Partial Public Class Configurador_uniones
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Deja el botón pulsado como la única opción elegida de su panel "BTT": Tag y
    ''' AccessibleDescription a 1 (los leen datos_elemento1/2, asignar_datos_manual y
    ''' guardar_caracteristicas_coladas) y fondo PaleGreen; el resto del panel vuelve a 0.
    ''' </summary>
    Private Sub seleccionar_opcion_unica(sender As Object)
        Dim bt As Button = TryCast(sender, Button)
        If bt Is Nothing Then Return
        If bt.Parent IsNot Nothing Then
            For Each otro As Control In bt.Parent.Controls
                If TypeOf otro Is Button Then
                    otro.Tag = 0
                    otro.AccessibleDescription = "0"
                    otro.BackColor = SystemColors.Control
                End If
            Next
        End If
        bt.Tag = 1
        bt.AccessibleDescription = "1"
        bt.BackColor = Color.PaleGreen
    End Sub

    ' Botones de rating.
    Private Sub funcion_id_equipo(sender As Object, e As EventArgs)
        seleccionar_opcion_unica(sender)
    End Sub

    ' Botones de schedule.
    Private Sub funcion_schedule(sender As Object, e As EventArgs)
        seleccionar_opcion_unica(sender)
    End Sub

    ' Botones de material.
    Private Sub funcion_material(sender As Object, e As EventArgs)
        seleccionar_opcion_unica(sender)
    End Sub

    ' Botones de colada que crea crear_tlp_botones_coladas.
    Private Sub llamar_a_escojer_dato_elemento(sender As Object, e As EventArgs)
        seleccionar_opcion_unica(sender)
    End Sub

    ''' <summary>Primer TextBox con ese nombre dentro del panel con ese nombre de gb_coladas.</summary>
    Private Function buscar_tb_coladas(nombre_panel As String, nombre_tb As String) As TextBox
        Dim f_ As New Funciones(_asunto, _auth_id, _id_cliente)
        For Each tlp As TableLayoutPanel In f_.ObtenerControles(Of TableLayoutPanel)(gb_coladas)
            If nombre_panel = "" OrElse tlp.Name = nombre_panel Then
                For Each tb As TextBox In f_.ObtenerControles(Of TextBox)(tlp)
                    If tb.Name = nombre_tb Then Return tb
                Next
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Vuelve a crear el panel de crear_tlp_coladas para que los buscadores lean de nuevo sus
    ''' tablas, y deja elegidos en ellos el certificado y la colada dados ("(id) cod").
    ''' </summary>
    Private Sub recargar_tlp_coladas(certificado As String, colada As String)
        gb_coladas.Controls.Clear()
        gb_coladas.Controls.Add(crear_tlp_coladas())
        buscar_tb_coladas("tlp_buscar_certificados_filtro_certificados", "tb_certificado").Text = certificado
        buscar_tb_coladas("tlp_buscar_coladas_filtro_coladas", "tb_colada").Text = colada
    End Sub

    ''' <summary>
    ''' Da de alta en gstpr_wm_certificados_coladas el código de certificado que se pide y lo deja
    ''' elegido en el buscador de certificados.
    ''' </summary>
    Private Sub guardar_certificado_colada(sender As Object, e As EventArgs)
        Dim f_ As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim cod As String = InputBox("Introduce el código del nuevo certificado", "CREAR CERTIFICADO", "").Trim()
        If cod = "" Then
            MsgBox("Escriba el código del certificado.")
            Exit Sub
        End If
        Dim dt As DataTable = f_.Consulta_datatable_p("INSERT INTO gstpr_wm_certificados_coladas (cod_certificado_colada, id_asunto) VALUES (@cod, @id_asunto) RETURNING id_certificado_colada",
            New List(Of MySqlParameter) From {New MySqlParameter("@cod", cod), New MySqlParameter("@id_asunto", _asunto)})
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MsgBox("No se ha podido guardar el certificado.")
            Exit Sub
        End If
        recargar_tlp_coladas("(" & dt.Rows(0)("id_certificado_colada").ToString() & ") " & cod, "")
        MsgBox("Certificado guardado.")
    End Sub

    ''' <summary>
    ''' Da de alta en gstpr_wm_colada el número de colada escrito (tb_num_colada), ligado al
    ''' certificado elegido en el buscador de certificados, y lo deja elegido en el buscador de
    ''' coladas para que guardar_caracteristicas_coladas lo use.
    ''' </summary>
    Private Sub guardar_colada(sender As Object, e As EventArgs)
        Dim f_ As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim tb_num_colada As TextBox = buscar_tb_coladas("", "tb_num_colada")
        Dim cod As String = If(tb_num_colada Is Nothing, "", tb_num_colada.Text.Trim())
        If cod = "" Then
            MsgBox("Escriba el número de colada.")
            Exit Sub
        End If
        Dim tb_certificado As TextBox = buscar_tb_coladas("tlp_buscar_certificados_filtro_certificados", "tb_certificado")
        Dim id_certificado As Object = DBNull.Value
        If tb_certificado IsNot Nothing AndAlso tb_certificado.Text.StartsWith("(") AndAlso tb_certificado.Text.Contains(")") Then
            id_certificado = CInt(f_.id_dato(tb_certificado.Text))
        End If
        Dim dt As DataTable = f_.Consulta_datatable_p("INSERT INTO gstpr_wm_colada (cod_colada, id_certificado_colada) VALUES (@cod, @id_certificado) RETURNING id_colada",
            New List(Of MySqlParameter) From {New MySqlParameter("@cod", cod), New MySqlParameter("@id_certificado", id_certificado)})
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MsgBox("No se ha podido guardar la colada.")
            Exit Sub
        End If
        recargar_tlp_coladas(If(tb_certificado Is Nothing, "", tb_certificado.Text), "(" & dt.Rows(0)("id_colada").ToString() & ") " & cod)
        MsgBox("Colada guardada.")
    End Sub

End Class
