' Event handlers for the joint configurator form. One fills the first element's text boxes from
' the button marked as selected in each option group, and another presses both element buttons of
' a row in turn. Two more read the isometric from the filter box, build its joints table, show its
' code in the caption and fill the joint data. The same loading steps are shared by a load event
' and by pressing Enter.
Imports MySqlConnector
Imports NPOI.HPSF
Imports System.Diagnostics.Eventing.Reader
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text


Partial Public Class Configurador_uniones
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The sender must be a Button whose parent is a TableLayoutPanel, or the casts throw. Its
    ''' sibling buttons named bt_elemento1 and bt_elemento2 are found by name, so each row of joints
    ''' reaches its own pair.
    ''' </summary>
    Private Async Sub datos_elem1_2(sender As Object, e As EventArgs)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim bt_aux As New Button
        bt_aux = DirectCast(sender, Button)
        Dim tlp_uniones As New TableLayoutPanel
        tlp_uniones = CType(bt_aux.Parent, TableLayoutPanel)

        ' These start as new buttons with no handlers. If a name is not found in the panel, the
        ' matching PerformClick below does nothing for that element.
        Dim bt_elemento1 As New Button
        Dim bt_elemento2 As New Button

        For Each clave_control In funciones.ObtenerControles(Of Button)(tlp_uniones)

            Select Case clave_control.Name
                Case "bt_elemento1"
                    bt_elemento1 = DirectCast(clave_control, Button)
                Case "bt_elemento2"
                    bt_elemento2 = DirectCast(clave_control, Button)
            End Select

        Next

        ' Element 1 is clicked before element 2, so its handler runs first.
        bt_elemento1.PerformClick()

        bt_elemento2.PerformClick()

    End Sub

    ''' <summary>
    ''' The same two steps repeat for five groups: elements, diameters, rating, reductions and
    ''' heats. First the panel tagged "BTT" is found in the group, then the text of its first button
    ''' with Tag 1 is taken. Each value is then copied into the text box of the same kind inside
    ''' tlp_elemento1. For example, if the diameter button with Tag 1 reads "6", tb_diametro becomes
    ''' "6".
    ''' </summary>
    Private Async Sub datos_elemento1(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim tlp_btts As New TableLayoutPanel
        ' Tag is compared late-bound as an Object. A control with no Tag does not match "BTT", and
        ' if no panel matches, the search below runs on an empty new panel.
        For Each clave_control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_elementos)
            If clave_control.Tag = "BTT" Then
                tlp_btts = DirectCast(clave_control, TableLayoutPanel)
                Exit For
            End If
        Next

        ' The value stays empty when no button in the group has Tag 1. Only the first match is
        ' used.
        Dim elemento As String = ""
        For Each clave_control In funciones.ObtenerControles(Of Button)(tlp_btts)
            If clave_control.Tag = 1 Then
                elemento = clave_control.Text
                Exit For
            End If
        Next

        Dim tlp_btts_diametros As New TableLayoutPanel
        For Each clave_control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_diametros)
            If clave_control.Tag = "BTT" Then
                tlp_btts_diametros = DirectCast(clave_control, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim diametro As String = ""
        For Each clave_control In funciones.ObtenerControles(Of Button)(tlp_btts_diametros)
            If clave_control.Tag = 1 Then
                diametro = clave_control.Text
                Exit For
            End If
        Next

        Dim tlp_btts_rating As New TableLayoutPanel
        For Each clave_control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_rating)
            If clave_control.Tag = "BTT" Then
                tlp_btts_rating = DirectCast(clave_control, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim rating As String = ""
        For Each clave_control In funciones.ObtenerControles(Of Button)(tlp_btts_rating)
            If clave_control.Tag = 1 Then
                rating = clave_control.Text
                Exit For
            End If
        Next

        Dim tlp_btts_reducciones As New TableLayoutPanel
        For Each clave_control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_reducciones)
            If clave_control.Tag = "BTT" Then
                tlp_btts_reducciones = DirectCast(clave_control, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim reduccion As String = ""
        For Each clave_control In funciones.ObtenerControles(Of Button)(tlp_btts_reducciones)
            If clave_control.Tag = 1 Then
                reduccion = clave_control.Text
                Exit For
            End If
        Next

        Dim tlp_btts_coladas As New TableLayoutPanel
        For Each clave_control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_coladas)
            If clave_control.Tag = "BTT" Then
                tlp_btts_coladas = DirectCast(clave_control, TableLayoutPanel)
                Exit For
            End If
        Next

        Dim colada As String = ""
        For Each clave_control In funciones.ObtenerControles(Of Button)(tlp_btts_coladas)
            If clave_control.Tag = 1 Then
                colada = clave_control.Text
                Exit For
            End If
        Next

        Dim tlp_elemento1 As New TableLayoutPanel
        For Each clave_control In funciones.ObtenerControles(Of TableLayoutPanel)(gb_elemento1)
            If clave_control.Name = "tlp_elemento1" Then
                tlp_elemento1 = DirectCast(clave_control, TableLayoutPanel)
                Exit For
            End If
        Next

        ' Text boxes in tlp_elemento1 are told apart by name. Any box not listed below is left
        ' alone.
        For Each clave_control In funciones.ObtenerControles(Of TextBox)(tlp_elemento1)
            Dim tb As New TextBox
            tb = clave_control
            Select Case tb.Name
                Case "tb_elemento"
                    ' An empty value skips the box, so text already in it is kept rather than
                    ' cleared.
                    If elemento.Length = 0 Then
                        Continue For
                    End If
                    tb.Text = elemento
                Case "tb_diametro"
                    If diametro.Length = 0 Then
                        Continue For
                    End If
                    tb.Text = diametro
                Case "tb_rating"
                    If rating.Length = 0 Then
                        Continue For
                    End If
                    tb.Text = rating
                Case "tb_reduccion"
                    If reduccion.Length = 0 Then
                        Continue For
                    End If
                    tb.Text = reduccion
                Case "tb_colada"
                    If colada.Length = 0 Then
                        Continue For
                    End If
                    tb.Text = colada
            End Select
        Next

    End Sub

    ''' <summary>
    ''' The isometric id comes from tb_iso inside tlp_filtro_iso. It is used to build the joints
    ''' panel, look up the isometric code and set the caption. The panel is then added to gb_uniones
    ''' before llenar_gb_datos_uniones runs.
    ''' </summary>
    Private Async Sub cargar_groupbox_uniones(sender As Object, e As EventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)

        ' -1 is what gets passed on if no tb_iso box is found.
        Dim id_isometrico As Integer = -1

        Dim tlp_filtro As New TableLayoutPanel
        For Each clave_control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
            If clave_control.Name = "tlp_filtro_iso" Then
                tlp_filtro = DirectCast(clave_control, TableLayoutPanel)
                Exit For
            End If
        Next

        For Each clave_control In funciones.ObtenerControles(Of TextBox)(tlp_filtro)
            If clave_control.Name = "tb_iso" Then
                Dim tb_iso As New TextBox
                tb_iso = clave_control
                ' The text is turned into an id by funciones.id_dato, and that result is what the
                ' later steps use.
                id_isometrico = funciones.id_dato(tb_iso.Text)
                Exit For
            End If
        Next

        Dim tlp_datos As New TableLayoutPanel
        tlp_datos = crear_tlp_uniones(id_isometrico)

        Dim cod_isometrico As String = ""
        ' The id is joined straight into the SQL text, and the cod_isometrico column of the result
        ' is read as a string.
        cod_isometrico = funciones.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")

        ' If the query gives "X", the caption reads "Configurador Uniones X".
        MyBase.Text = "Configurador Uniones " & cod_isometrico

        ' Nothing here removes a panel added by an earlier call, so each run adds one more panel
        ' to gb_uniones.
        gb_uniones.Controls.Add(tlp_datos)

        llenar_gb_datos_uniones()

    End Sub

    ''' <summary>
    ''' This does the same loading as cargar_groupbox_uniones, but only when the key is Enter. Any
    ''' other key changes nothing.
    ''' </summary>
    Private Async Sub cargar_groupbox_uniones2(sender As Object, e As KeyEventArgs)

        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        If e.KeyCode = Keys.Enter Then

            Dim id_isometrico As Integer = -1

            Dim tlp_filtro As New TableLayoutPanel
            For Each clave_control In funciones.ObtenerControles(Of TableLayoutPanel)(Me)
                If clave_control.Name = "tlp_filtro_iso" Then
                    tlp_filtro = DirectCast(clave_control, TableLayoutPanel)
                    Exit For
                End If
            Next

            For Each clave_control In funciones.ObtenerControles(Of TextBox)(tlp_filtro)
                If clave_control.Name = "tb_iso" Then
                    Dim tb_iso As New TextBox
                    tb_iso = clave_control
                    id_isometrico = funciones.id_dato(tb_iso.Text)
                    Exit For
                End If
            Next

            Dim tlp_datos As New TableLayoutPanel
            tlp_datos = crear_tlp_uniones(id_isometrico)

            Dim cod_isometrico As String = ""
            cod_isometrico = funciones.Consulta_string("SELECT i.cod_isometrico FROM gstpr_wm_isometricos as i WHERE id_isometrico = " & id_isometrico, "cod_isometrico")

            MyBase.Text = "Configurador Uniones " & cod_isometrico

            gb_uniones.Controls.Add(tlp_datos)

            llenar_gb_datos_uniones()

            ' Setting SuppressKeyPress also marks the event as handled, so the Enter key press is
            ' not passed on to the control. This is set only after loading has finished.
            e.SuppressKeyPress = True

        End If

    End Sub

End Class
