' Loads, edits and uploads data for the union configuration screen through three event handlers
' that share the form's controls, which they find by Name or Tag through
' Funciones.ObtenerControles. valores_uniones reads one union's stored characteristics from the
' database into the two element panels and the material combo box. asignar_datos_manual copies the
' marked button of each option group into the single text box paired with a clicked label.
' subir_documento_certificado_colada sends the certificate id typed in the coladas filter to
' GestorDocumental. Each handler builds its own Funciones from _asunto, _auth_id and _id_cliente,
' so the only state they share is the controls themselves.
Imports System.Drawing.Printing

Partial Public Class Configurador_uniones
    Inherits Form

    ''' <summary>
    ''' Handles a click on a union button: it works out the union id and the isometric, queries that
    ''' union's characteristics, and writes them into the element 1 and element 2 panels and the
    ''' material combo box.
    ''' </summary>
    Private Async Sub valores_uniones(ByVal sender As Object, ByVal e As EventArgs)
        Dim f_ As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_i As Button = CType(sender, Button)
        ' La marca de selección (AccessibleDescription) pasa a Tag, que lee guardar.
        bt_i.Tag = bt_i.AccessibleDescription
        ' The button text is passed through id_dato and then parsed, so Integer.Parse throws
        ' FormatException if that result is not an integer string.
        Dim id_union As Integer = Integer.Parse(f_.id_dato(bt_i.Text))
        limpiar()

        ' The form-level isometric is the fallback; the filter text box below overrides it when it
        ' holds text.
        Dim id_isometrico As Integer = Me.id_isometrico

        Dim tbl_iso As New TableLayoutPanel
        For Each tbl_c As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me)
            If tbl_c.Name = "tlp_filtro_iso" Then
                tbl_iso = CType(tbl_c, TableLayoutPanel)
                Exit For
            End If
        Next

        ' Only the first tb_iso with non-empty text counts. If tlp_filtro_iso was not found,
        ' tbl_iso is still the empty panel created above, so this loop finds no box and the
        ' fallback stays.
        For Each tb_iso As Control In f_.ObtenerControles(Of TextBox)(tbl_iso)
            If tb_iso.Name = "tb_iso" And tb_iso.Text <> "" Then
                Dim tb_iso_e As New TextBox
                tb_iso_e = CType(tb_iso, TextBox)
                id_isometrico = f_.id_dato(tb_iso_e.Text)
                Exit For
            End If
        Next

        ' -1 means no isometric is known, so nothing is loaded; limpiar has already run by this
        ' point.
        If id_isometrico <> -1 Then

            Dim dt_uniones As New DataTable
            ' Both ids are Integers, so only digits are joined into the SQL. The IN subquery keeps
            ' the union only if it belongs to the chosen isometric, and f_eliminar IS NULL drops
            ' deleted rows. For example, union 15 under isometric 3 returns its row only when
            ' gstpr_wm_uniones links 15 to 3. Each descriptive column comes back as "(id) text",
            ' and id_material_base is also returned bare for the combo box.
            dt_uniones = f_.Consulta_datatable("SET @id_isometrico =" & id_isometrico & ";
SET @id_union =" & id_union & ";
SELECT cc.id_union
, CONCAT('(', r1.id_rating, ') ', r1.rating) as rating1
, CONCAT('(', r2.id_rating, ') ', r2.rating) as rating2
, CONCAT('(', d1.id_diametro, ') ', d1.diametro_pulgadas) as diametro1
, CONCAT('(', d2.id_diametro, ') ', d2.diametro_pulgadas) as diametro2
, CONCAT('(', pz1.id_tipo_pieza, ') ', pz1.tipo_pieza) as elemento1
, CONCAT('(', pz2.id_tipo_pieza, ') ', pz2.tipo_pieza) as elemento2
, CONCAT('(', b.id_material_base, ') ', b.material_base) as material_base
, b.id_material_base
FROM gstpr_wm_datos_caracteristicas_union_configuracion as cc
LEFT JOIN gstpr_iso_rating as r1 on r1.id_rating=cc.id_rating1
LEFT JOIN gstpr_iso_rating as r2 on r2.id_rating=cc.id_rating2
LEFT JOIN gstpr_iso_diametros as d1 on d1.id_diametro=cc.id_diametro1
LEFT JOIN gstpr_iso_diametros as d2 on d2.id_diametro=cc.id_diametro2
LEFT JOIN gstpr_prod_list_tipos_piezas as pz1 on pz1.id_tipo_pieza=cc.id_elemento1
LEFT JOIN gstpr_prod_list_tipos_piezas as pz2 on pz2.id_tipo_pieza=cc.id_elemento2
LEFT JOIN gstpr_calidad_material_base as b on b.id_material_base=cc.id_material_base
WHERE cc.f_eliminar IS NULL AND cc.id_union = " & id_union & " AND cc.id_union IN (SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico = @id_isometrico)")

            Dim elemento1 As String = ""
            Dim elemento2 As String = ""
            Dim diametro1 As String = ""
            Dim diametro2 As String = ""
            Dim rating1 As String = ""
            Dim rating2 As String = ""
            Dim colada1 As String = ""
            Dim colada2 As String = ""
            Dim reduccion1 As String = ""
            Dim reduccion2 As String = ""

            Dim id_material_aporte As Integer = -1

            ' If several rows match, the last one wins. With no rows, every string stays empty and
            ' id_material_aporte stays -1.
            For Each row As Object In dt_uniones.Rows
                elemento1 = Convert.ToString(row("elemento1"))
                elemento2 = Convert.ToString(row("elemento2"))
                diametro1 = Convert.ToString(row("diametro1"))
                diametro2 = Convert.ToString(row("diametro2"))
                rating1 = Convert.ToString(row("rating1"))
                rating2 = Convert.ToString(row("rating2"))
                ' A NULL material leaves the previous value, which is -1 unless an earlier row set
                ' it.
                If Not IsDBNull(row("id_material_base")) Then id_material_aporte = row("id_material_base")
            Next

            Dim tlp_elemento1 As New TableLayoutPanel
            For Each tlp_c As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me.gb_elemento1)
                If tlp_c.Name = "tlp_elemento1" Then
                    tlp_elemento1 = CType(tlp_c, TableLayoutPanel)
                    Exit For
                End If
            Next

            ' Text boxes are matched by exact Name. reduccion1 and colada1 are never reassigned
            ' above, so those two boxes receive empty text.
            For Each txt_c As TextBox In f_.ObtenerControles(Of TextBox)(tlp_elemento1)
                Dim tb As New TextBox
                tb = CType(txt_c, TextBox)
                Select Case tb.Name
                    Case "tb_elemento"
                        tb.Text = elemento1
                    Case "tb_diametro"
                        tb.Text = diametro1
                    Case "tb_rating"
                        tb.Text = rating1
                    Case "tb_reduccion"
                        tb.Text = reduccion1
                    Case "tb_colada"
                        tb.Text = colada1
                End Select
            Next

            ' The same lookup and fill as for element 1, but inside gb_elemento2 and with the
            ' element 2 values.
            Dim tlp_elemento2 As New TableLayoutPanel
            For Each tlp_c As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me.gb_elemento2)
                If tlp_c.Name = "tlp_elemento2" Then
                    tlp_elemento2 = CType(tlp_c, TableLayoutPanel)
                    Exit For
                End If
            Next

            For Each txt_c As TextBox In f_.ObtenerControles(Of TextBox)(tlp_elemento2)
                Dim tb As New TextBox
                tb = CType(txt_c, TextBox)
                Select Case tb.Name
                    Case "tb_elemento"
                        tb.Text = elemento2
                    Case "tb_diametro"
                        tb.Text = diametro2
                    Case "tb_rating"
                        tb.Text = rating2
                    Case "tb_reduccion"
                        tb.Text = reduccion2
                    Case "tb_colada"
                        tb.Text = colada2
                End Select
            Next

            Dim cb_material_aporte As New ComboBox
            For Each cb_c As Control In f_.ObtenerControles(Of ComboBox)(Me.gb_material_aporte)
                If cb_c.Name = "cb_material_aporte" Then
                    ' SelectedValue is compared with the combo box's value member, so a -1 selects
                    ' whatever the list maps to -1, if anything.
                    CType(CObj(cb_c), ComboBox).SelectedValue = id_material_aporte
                    Exit For
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Handles a click on a Label: it fills the text box that sits in the same panel with the text
    ''' of the marked button from the matching option group.
    ''' </summary>
    Private Async Sub asignar_datos_manual(ByVal sender As Object, ByVal e As EventArgs)
        Dim f_ As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt_i As New Label
        bt_i = sender
        Dim train As TableLayoutPanel = New TableLayoutPanel
        train = bt_i.Parent
        ' The part after the first underscore picks the target box, e.g. a label named "lb_rating"
        ' gives "rating", which matches "tb_rating". A name with no underscore makes the index 1
        ' lookup throw.
        Dim p As String = bt_i.Name.Split("_"c)(1)
        Dim bt_cod As New TextBox
        ' The match uses Contains, so the first box whose name includes p wins. If none matches,
        ' bt_cod stays an unnamed new TextBox and the final Select sets nothing visible.
        For Each bt_c As Control In f_.ObtenerControles(Of TextBox)(train)
            If bt_c.Name.Contains(p) Then
                bt_cod = bt_c
                Exit For
            End If
        Next

        Dim btn_elementos As New TableLayoutPanel
        Dim elemento As String = ""
        For Each gb_c As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me.gb_elementos)
            ' Tag "BTT" marks the panel that holds a group's option buttons. The same two-step
            ' lookup repeats below for diametros, rating, reducciones and coladas.
            If gb_c.Tag = "BTT" Then
                btn_elementos = gb_c
                Exit For
            End If
        Next

        For Each btn_e As Control In f_.ObtenerControles(Of Button)(btn_elementos)
            ' Tag = 1 marks the selected button, and the first one found wins. With none marked,
            ' the value stays "".
            If btn_e.Tag = 1 Then
                elemento = btn_e.Text
                Exit For
            End If
        Next

        Dim btn_diametros As New TableLayoutPanel
        Dim diametro As String = ""
        For Each gb_c As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me.gb_diametros)
            If gb_c.Tag = "BTT" Then
                btn_diametros = gb_c
                Exit For
            End If
        Next

        For Each btn_e As Control In f_.ObtenerControles(Of Button)(btn_diametros)
            If btn_e.Tag = 1 Then
                diametro = btn_e.Text
                Exit For
            End If
        Next

        Dim btn_ratings As New TableLayoutPanel
        Dim rating As String = ""
        For Each gb_c As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me.gb_rating)
            If gb_c.Tag = "BTT" Then
                btn_ratings = gb_c
                Exit For
            End If
        Next

        For Each btn_e As Control In f_.ObtenerControles(Of Button)(btn_ratings)
            If btn_e.Tag = 1 Then
                rating = btn_e.Text
                Exit For
            End If
        Next

        Dim btn_reducciones As New TableLayoutPanel
        Dim reduccion As String = ""
        For Each gb_c As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me.gb_reducciones)
            If gb_c.Tag = "BTT" Then
                btn_reducciones = gb_c
                Exit For
            End If
        Next

        For Each btn_e As Control In f_.ObtenerControles(Of Button)(btn_reducciones)
            If btn_e.Tag = 1 Then
                reduccion = btn_e.Text
                Exit For
            End If
        Next

        Dim btn_coladas As New TableLayoutPanel
        Dim colada As String = ""
        For Each gb_c As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me.gb_coladas)
            If gb_c.Tag = "BTT" Then
                btn_coladas = gb_c
                Exit For
            End If
        Next

        For Each btn_e As Control In f_.ObtenerControles(Of Button)(btn_coladas)
            If btn_e.Tag = 1 Then
                colada = btn_e.Text
                Exit For
            End If
        Next

        ' Only the one box chosen by the label is written. The other four collected values are
        ' discarded.
        Select Case bt_cod.Name
            Case "tb_elemento"
                bt_cod.Text = elemento
            Case "tb_diametro"
                bt_cod.Text = diametro
            Case "tb_rating"
                bt_cod.Text = rating
            Case "tb_reduccion"
                bt_cod.Text = reduccion
            Case "tb_colada"
                bt_cod.Text = colada
        End Select
    End Sub
    ''' <summary>
    ''' Handles the upload button: the certificate id comes from the coladas filter panel, and the
    ''' employee id comes from the button's Tag.
    ''' </summary>
    Public Async Sub subir_documento_certificado_colada(sender As Button, e As EventArgs)
        Dim f_ As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim bt As New Button

        ' Tag is converted implicitly to Integer, so a Tag that cannot be converted throws here.
        Dim id_empleado As Integer = sender.Tag

        Dim hs As New Hashtable
        Dim gb As GroupBox = New GroupBox

        Dim tlp_filtro_certificados As New TableLayoutPanel
        Dim tb_certificado As New TextBox
        For Each p As Control In f_.ObtenerControles(Of TableLayoutPanel)(Me.gb_coladas)
            If p.Name = "tlp_buscar_certificados_filtro_certificados" Then
                tlp_filtro_certificados = CType(p, TableLayoutPanel)
                Exit For
            End If
        Next
        ' Stays 0 when tlp_buscar_certificados_filtro_certificados or tb_certificado is not found,
        ' and 0 is then what gets uploaded.
        Dim id_certificado_colada As Integer

        For Each tb As Control In f_.ObtenerControles(Of TextBox)(tlp_filtro_certificados)
            If tb.Name = "tb_certificado" Then
                tb_certificado = CType(tb, TextBox)
                id_certificado_colada = f_.id_dato(tb_certificado.Text)
                Exit For
            End If
        Next

        hs.Add("id_certificado_colada", id_certificado_colada)

        Dim gd As GestorDocumental = New GestorDocumental(_asunto, _auth_id, _id_cliente, id_empleado)
        ' The code treats a -1 return from subir_documento as cancellation by the user and any
        ' other value as success.
        If gd.subir_documento(hs, 1) = -1 Then
            MsgBox("Proceso cancelado por el usuario.")
            Exit Sub
        Else
            MsgBox("Documento subido.")
        End If

    End Sub

End Class
