' Helpers of the shared Funciones class for splitting worked hours, reading employee fields,
' building WinForms panels and turning on-screen selections into data queries. tipo_hora splits
' worked hours into normal and extra amounts for two pools, and Valor_Hcv reads three employee
' fields for a date. The panel builders return ready-made button and colour-legend panels. The
' toggle handlers mark a button as chosen by turning it PaleGreen and writing 1 to either Tag or
' AccessibleDescription; ensayos_uniones reads AccessibleDescription while uniones_mostrar reads
' Tag, so each screen must be wired to the matching handler. The remaining functions build SQL
' over union, sector and requirement tables from those selections and ids.
Imports MySqlConnector
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Threading.Thread

Partial Public Class Funciones

    ''' <summary>
    ''' Splits Th into normal hours, capped so that Hn already counted plus the new normal part
    ''' stays within Hcv, and extra hours for the rest; Th_cl is split the same way against a fixed
    ''' cap with Hn_cl. The four flags only choose which parts are computed, and all four keys are
    ''' always returned, at 0 when unused. Example: Hcv 8, Hn 5, Th 6 gives normal 3 and extra 3.
    ''' </summary>
    Public Function tipo_hora(ByVal Th As Decimal, ByVal Th_cl As Decimal, ByVal Hcv As Decimal, ByVal Hn As Decimal, ByVal Hn_cl As Decimal) As Hashtable
        Dim ht_hora As New Hashtable

        Dim fnt As Boolean = False 'flag para enable or disable horas nromoales
        Dim fet As Boolean = False 'flag para disable or enable horas extras 
        Dim fncl As Boolean = False 'flag para enable or disable horas nromoales + centro logistico
        Dim fcl As Boolean = False 'flag para disable or enable horas extras + centro logistico

        Dim hnt As Decimal = 0
        Dim et As Decimal = 0
        Dim hncl As Decimal = 0
        Dim etcl As Decimal = 0
        Dim Hcv_cl As Decimal = 0

        ' With no positive cap (Hcv zero or below) the else branch makes every hour extra in both
        ' pools, so normal and normal_cl stay 0.
        If Hcv > 0 Then
            'comprobar si el empleado no tiene permiso
            If Th > Hcv Then
                ' Normal hours for the day are already used up, so all of Th becomes extra.
                If Hcv = Hn Then
                    fnt = False
                    fet = True
                Else
                    If Th <= Hn Then
                        fnt = True
                        fet = False
                    Else
                        fnt = True
                        fet = True
                    End If
                End If
            Else
                'si tiene permiso
                If Hn < Hcv Then
                    fnt = True
                    fet = True
                Else
                    fnt = False
                    fet = True
                End If
            End If

            'CENTRO LOGISTICO
            Hcv_cl = Decimal.Parse(8)
            If Th_cl > Hcv_cl Then
                If Hcv_cl = Hn_cl Then
                    fncl = False
                    fcl = True
                Else
                    If Th_cl <= Hn_cl Then
                        fncl = True
                        fcl = False
                    Else
                        fncl = True
                        fcl = True
                    End If
                End If
            Else
                If Hn_cl < Hcv_cl Then
                    fncl = True
                    fcl = True
                Else
                    fncl = False
                    fcl = True
                End If
            End If

        Else
            fnt = False
            fet = True

            fncl = False
            fcl = True
        End If

        If fnt = True Then
            ' The normal part is the room left under the cap, Hcv - Hn, or all of Th if it fits.
            ' Example: Hcv 8, Hn 2, Th 4 leaves room 6, so hnt is 4 and extra is 0.
            If Th >= (Hcv - Hn) Then
                hnt = Hcv - Hn
            Else
                hnt = Th
            End If
        End If
        If fet = True Then
            ' Extra is whatever normal did not take; when fnt is off, hnt is still 0 and all of Th
            ' is extra.
            et = Th - hnt
        End If

        If fncl = True Then
            ' Same rule for the logistics pool: Th_cl 10 with Hn_cl 0 gives hncl 8 and, below,
            ' etcl 2.
            If Th_cl >= (Hcv_cl - Hn_cl) Then
                hncl = Hcv_cl - Hn_cl
            Else
                hncl = Th_cl
            End If
        End If

        If fcl = True Then
            etcl = Th_cl - hncl
        End If

        ht_hora.Add("normal", hnt)
        ht_hora.Add("extra", et)
        ht_hora.Add("normal_cl", hncl)
        ht_hora.Add("extra_cl", etcl)

        Return ht_hora
    End Function
    ''' <summary>
    ''' Returns centro_cotizacion, hora_max and d_i from the datos_empleado query for the employee
    ''' and date. An empty result gives an empty table; a second row would make Hashtable.Add throw
    ''' on the repeated keys, so the call only succeeds with zero or one row.
    ''' </summary>
    Public Function Valor_Hcv(ByVal empleado As Integer, ByVal fecha As String) As Hashtable
        Dim hs As New Hashtable
        ' The query builder is created from this instance's _asunto, _auth_id and _id_cliente
        ' values.
        Dim consultas As New Consultas(CStr(_asunto), _auth_id, CStr(_id_cliente))
        Dim dt = Consulta_datatable(consultas.datos_empleado(empleado, fecha))

        For Each Dr In dt.Rows
            hs.Add("centro_cotizacion", Dr("centro_cotizacion"))
            hs.Add("hora_max", Dr("hora_max"))
            hs.Add("d_i", Dr("d_i"))
        Next

        Return hs

    End Function
    Public Function cargar_combobox2(ByVal cb As ComboBox, ByVal dt As DataTable, ByVal nombre As String, ByVal codigo As String)

        ' Resetting to Nothing first drops the previous binding before the new table is attached;
        ' the member names are set after the new source.
        cb.DataSource = Nothing
        cb.DataSource = dt
        cb.DisplayMember = nombre
        cb.ValueMember = codigo
    End Function
    ''' <summary>
    ''' Builds a one-row, two-column panel with a check-image button in column 0 and a close-image
    ''' button in column 1, both made by crear_cuadro_herramienta. Its Tag starts as "marcar" and
    ''' Dock Fill makes it fill its parent.
    ''' </summary>
    Public Function crear_tlp_botones_marcar_desmarcar() As TableLayoutPanel
        'PARA GESTION DE MATERIALES/ALMACEN
        Dim tlp_botones As New TableLayoutPanel
        tlp_botones.Location = New Point(1, 1)
        tlp_botones.Name = "tlp_marcar_desmarcar"
        tlp_botones.ColumnCount = 2
        tlp_botones.RowCount = 1
        tlp_botones.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tlp_botones.Tag = "marcar"

        For col As Integer = 0 To tlp_botones.ColumnCount - 1
            tlp_botones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CSng(100 / tlp_botones.ColumnCount)))
        Next
        For row As Integer = 0 To tlp_botones.RowCount - 1
            ' Percent row sizes are relative, so giving each row 1/RowCount makes every row the
            ' same height.
            tlp_botones.RowStyles.Add(New RowStyle(SizeType.Percent, CSng(1 / tlp_botones.RowCount)))
        Next
        tlp_botones.Dock = DockStyle.Fill

        Dim bt_marcar As New Button
        bt_marcar = crear_cuadro_herramienta(5, "bt_marcar", "", 0, 1)
        Dim nombre As String = "checkverde"
        ' ResourceManager.GetObject returns Nothing when no resource has that name, which would
        ' leave the button without an image.
        bt_marcar.BackgroundImage = My.Resources.ResourceManager.GetObject(nombre)
        bt_marcar.BackgroundImageLayout = ImageLayout.Zoom
        bt_marcar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_marcar.BackColor = System.Drawing.SystemColors.Control

        tlp_botones.Controls.Add(bt_marcar, 0, 0)

        Dim bt_desmarcar As New Button
        bt_desmarcar = crear_cuadro_herramienta(5, "bt_desmarcar", "", 0, 1)
        nombre = "cerrar"
        bt_desmarcar.BackgroundImage = My.Resources.ResourceManager.GetObject(nombre)
        bt_desmarcar.BackgroundImageLayout = ImageLayout.Zoom
        bt_desmarcar.TextImageRelation = TextImageRelation.ImageAboveText
        bt_desmarcar.BackColor = System.Drawing.SystemColors.Control

        tlp_botones.Controls.Add(bt_desmarcar, 1, 0)

        Return tlp_botones
    End Function
    ''' <summary>
    ''' Builds a 2x2 colour legend of bold labels: Liberada (green) and En Fabricación (blue) in
    ''' column 0, Montada (gold) and Rechazada (red) in column 1, since Controls.Add takes column
    ''' before row.
    ''' </summary>
    Public Function crear_tlp_colores_produccion() As TableLayoutPanel

        Dim tlp_botones As New TableLayoutPanel
        tlp_botones.Location = New Point(1, 1)
        tlp_botones.Name = "tlp_todos_ninguno"
        tlp_botones.ColumnCount = 2
        tlp_botones.RowCount = 2
        tlp_botones.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tlp_botones.Tag = 1

        For col As Integer = 0 To tlp_botones.ColumnCount - 1
            tlp_botones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CSng(100 / tlp_botones.ColumnCount)))
        Next
        For row As Integer = 0 To tlp_botones.RowCount - 1
            tlp_botones.RowStyles.Add(New RowStyle(SizeType.Percent, CSng(1 / tlp_botones.RowCount)))
        Next
        tlp_botones.Dock = DockStyle.Fill

        Dim lb_liberada As New Label
        lb_liberada = crear_cuadro_herramienta(4, "liberada", "Liberada", 0, 1)
        lb_liberada.BackColor = Color.DarkGreen
        lb_liberada.Font = New Font(lb_liberada.Font, FontStyle.Bold)
        tlp_botones.Controls.Add(lb_liberada, 0, 0)

        Dim lb_en_fabricacion As New Label
        lb_en_fabricacion = crear_cuadro_herramienta(4, "en_fabricacion", "En Fabricación", 0, 1)
        lb_en_fabricacion.BackColor = Color.CornflowerBlue
        lb_en_fabricacion.Font = New Font(lb_en_fabricacion.Font, FontStyle.Bold)
        tlp_botones.Controls.Add(lb_en_fabricacion, 0, 1)

        Dim lb_montada As New Label
        lb_montada = crear_cuadro_herramienta(4, "montada", "Montada", 0, 1)
        lb_montada.BackColor = Color.Goldenrod
        lb_montada.Font = New Font(lb_montada.Font, FontStyle.Bold)
        tlp_botones.Controls.Add(lb_montada, 1, 0)

        Dim lb_rechazada As New Label
        lb_rechazada = crear_cuadro_herramienta(4, "rechazada", "Rechazada", 0, 1)
        lb_rechazada.BackColor = Color.IndianRed
        lb_rechazada.Font = New Font(lb_rechazada.Font, FontStyle.Bold)
        tlp_botones.Controls.Add(lb_rechazada, 1, 1)

        Return tlp_botones
    End Function
    ''' <summary>
    ''' Same legend layout with Marcada and En Remesa in place of the production states. It carries
    ''' the same Name as crear_tlp_colores_produccion's panel, so a search by name cannot tell the
    ''' two apart on one form.
    ''' </summary>
    Public Function crear_tlp_colores_end() As TableLayoutPanel

        Dim tlp_botones As New TableLayoutPanel
        tlp_botones.Location = New Point(1, 1)
        tlp_botones.Name = "tlp_todos_ninguno"
        tlp_botones.ColumnCount = 2
        tlp_botones.RowCount = 2
        tlp_botones.AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
        tlp_botones.Tag = 1

        For col As Integer = 0 To tlp_botones.ColumnCount - 1
            tlp_botones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, CSng(100 / tlp_botones.ColumnCount)))
        Next
        For row As Integer = 0 To tlp_botones.RowCount - 1
            tlp_botones.RowStyles.Add(New RowStyle(SizeType.Percent, CSng(1 / tlp_botones.RowCount)))
        Next
        tlp_botones.Dock = DockStyle.Fill

        Dim lb_liberada As New Label
        lb_liberada = crear_cuadro_herramienta(4, "liberada", "Liberada", 0, 1)
        lb_liberada.BackColor = Color.DarkGreen
        lb_liberada.Font = New Font(lb_liberada.Font, FontStyle.Bold)
        tlp_botones.Controls.Add(lb_liberada, 0, 0)

        Dim lb_marcada As New Label
        lb_marcada = crear_cuadro_herramienta(4, "marcada", "Marcada", 0, 1)
        lb_marcada.BackColor = Color.CornflowerBlue
        ' This and the following labels take their font from lb_liberada, so all four share its
        ' family and size.
        lb_marcada.Font = New Font(lb_liberada.Font, FontStyle.Bold)
        tlp_botones.Controls.Add(lb_marcada, 0, 1)

        Dim lb_en_remesa As New Label
        lb_en_remesa = crear_cuadro_herramienta(4, "en remesa", "En Remesa", 0, 1)
        lb_en_remesa.BackColor = Color.Goldenrod
        lb_en_remesa.Font = New Font(lb_liberada.Font, FontStyle.Bold)
        tlp_botones.Controls.Add(lb_en_remesa, 1, 0)

        Dim lb_rechazada As New Label
        lb_rechazada = crear_cuadro_herramienta(4, "rechazada", "Rechazada", 0, 1)
        lb_rechazada.BackColor = Color.IndianRed
        lb_rechazada.Font = New Font(lb_liberada.Font, FontStyle.Bold)
        tlp_botones.Controls.Add(lb_rechazada, 1, 1)

        Return tlp_botones
    End Function
    ''' <summary>
    ''' Click handler that toggles a button between chosen (PaleGreen, Tag 1) and not chosen (system
    ''' Control colour, Tag 0); uniones_mostrar reads that Tag. The current colour, not the Tag,
    ''' decides the direction, and right or middle clicks change nothing.
    ''' </summary>
    Public Sub activar_boton(ByVal sender As System.Windows.Forms.Button, ByVal ev As EventArgs)
        Dim e = If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)) ' Bajo Mono el clic llega con EventArgs.Empty: sin datos del ratón es un clic izquierdo.
        Dim boton As New Button
        boton = sender
        If e.Button = MouseButtons.Left Then
            If boton.BackColor = Color.PaleGreen Then
                boton.BackColor = System.Drawing.SystemColors.Control
                boton.Tag = 0
            Else
                boton.BackColor = Color.PaleGreen
                boton.Tag = 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same toggle, but stores 1 or 0 as text in AccessibleDescription, which is what
    ''' ensayos_uniones checks, so buttons on that form need this handler rather than activar_boton.
    ''' </summary>
    Public Sub activar_boton_gpt(ByVal sender As System.Windows.Forms.Button, ByVal ev As EventArgs)
        Dim e = If(TryCast(ev, MouseEventArgs), New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
        Dim boton As New Button
        boton = sender
        If e.Button = MouseButtons.Left Then
            If boton.BackColor = Color.PaleGreen Then
                boton.BackColor = System.Drawing.SystemColors.Control
                boton.AccessibleDescription = 0
            Else
                boton.BackColor = Color.PaleGreen
                boton.AccessibleDescription = 1
            End If
        End If
    End Sub
    ''' <summary>
    ''' Finds the open form named Ensayos, then the chosen buttons in gb_uniones/tlp_uniones and in
    ''' gb_tipos_end/tlp_end, turning each button's text into an id with id_dato. Returns every
    ''' end-union pair as a table with keys union and end, ends in the outer loop: 2 ends and 3
    ''' unions give 6 entries, and none if either side has no choice.
    ''' </summary>
    Public Function ensayos_uniones() As List(Of Hashtable)
        Dim lista_union As New List(Of String)
        Dim lista_end As New List(Of String)

        Dim lista_union_end As New List(Of Hashtable)
        Dim gb As New GroupBox
        Dim tlp As New TableLayoutPanel
        Dim frm As New Form

        ' If no such form is open, frm stays a new empty Form, so the later searches run over a
        ' form with no controls.
        For Each f As Form In Application.OpenForms
            If f.Name = "Ensayos" Then
                frm = f
                Exit For
            End If
        Next
        For Each c In ObtenerControles(Of GroupBox)(frm)
            If c.Name = "gb_uniones" Then
                gb = c
                Exit For
            End If
        Next

        For Each c In ObtenerControles(Of TableLayoutPanel)(gb)
            If c.Name = "tlp_uniones" Then
                tlp = c
                Exit For
            End If
        Next

        For Each boton In ObtenerControles(Of Button)(tlp)
            Dim bt As New Button
            ' AccessibleDescription is a string, so it is compared with 1 through VB's implicit
            ' conversion.
            If boton.AccessibleDescription = 1 Then
                bt = boton
                lista_union.Add(id_dato(bt.Text))
            End If
        Next


        Dim tlp_end As New TableLayoutPanel
        Dim grup As New GroupBox
        For Each g In ObtenerControles(Of GroupBox)(frm)
            If g.Name = "gb_tipos_end" Then
                grup = g
                Exit For
            End If
        Next
        For Each t In ObtenerControles(Of TableLayoutPanel)(grup)
            If t.Name = "tlp_end" Then
                tlp_end = t
                Exit For
            End If
        Next

        For Each boton_ As Button In ObtenerControles(Of Button)(tlp_end)
            Dim bt As New Button

            If boton_.AccessibleDescription = 1 Then
                bt = boton_
                lista_end.Add(id_dato(bt.Text))
            End If
        Next

        For Each e As String In lista_end
            For Each u As String In lista_union
                Dim union_end As New Hashtable
                union_end.Add("union", u)
                union_end.Add("end", e)
                lista_union_end.Add(union_end)
            Next
        Next
        Return lista_union_end
    End Function
    ''' <summary>
    ''' Returns unions of the chosen isometric on the named form, narrowed to those whose
    ''' characteristic 18 value is among the chosen tlp_t_union buttons when any are chosen.
    ''' Selection is read from Tag = 1, as set by activar_boton. With no isometric chosen no query
    ''' runs and the list is empty.
    ''' </summary>
    Public Function uniones_mostrar(ByVal formulario_ As String) As List(Of String)
        Dim lista_union As New List(Of String)
        Dim lista_union_ID As New List(Of String)
        Dim tlp_t_union As New TableLayoutPanel
        Dim cadena_union As String = Nothing
        Dim frm As New Form

        ' There is no Exit For, so with several forms of that name the last one wins; with none,
        ' frm stays an empty new Form.
        For Each f As Form In Application.OpenForms
            If f.Name = formulario_ Then
                frm = f
            End If
        Next
        For Each t As TableLayoutPanel In ObtenerControles(Of TableLayoutPanel)(frm)
            If t.Name = "tlp_t_union" Then
                tlp_t_union = t
                Exit For
            End If
        Next
        For Each bt As Button In ObtenerControles(Of Button)(tlp_t_union)
            If bt.Tag = 1 Then
                lista_union_ID.Add(id_dato(bt.Text))
            End If
        Next

        Dim uniones_id As String = Nothing

        For Each uni In lista_union_ID
            ' Builds a comma list of the ids: 4 and 9 give "4, 9, ", and the Substring below cuts
            ' the trailing separator to leave "4, 9".
            uniones_id = uniones_id + uni + ", "
        Next
        If Not IsNothing(uniones_id) Then
            uniones_id = uniones_id.Substring(0, uniones_id.Length - 2)
        End If
        ' Without chosen unions the join is left out, and the Nothing string adds nothing to the
        ' SQL, so every union of the isometric is returned.
        If lista_union_ID.Count <> 0 Then
            cadena_union = " INNER JOIN gstpr_wm_datos_caracteristicas_union as car on car.id_union=u.id_union AND car.f_eliminar IS NULL AND car.id_caracteristica = 18 AND car.id_valor IN (" + uniones_id + ")"
        End If


        Dim iso As Integer = -1
        Dim tlp_isometrico As New TableLayoutPanel
        Dim cadena_iso As String = Nothing
        For Each i As TableLayoutPanel In Me.ObtenerControles(Of TableLayoutPanel)(frm)
            If i.Name = "tlp_isometrico" Then
                tlp_isometrico = i
                Exit For
            End If
        Next
        For Each b In Me.ObtenerControles(Of Button)(tlp_isometrico)
            ' Each chosen button overwrites iso, so if several are marked the last one in control
            ' order is used.
            If b.Tag = 1 Then
                iso = id_dato(b.Text)
            End If
        Next
        If iso <> -1 Then
            cadena_iso = " AND id_isometrico = " + CStr(iso)
            lista_union = consulta_lista_string("SELECT DISTINCT u.id_union as id, u.cod_union as cod FROM gstpr_wm_uniones as u " + cadena_union + vbCrLf +
                      "WHERE u.f_eliminar IS NULL " + cadena_iso + ";")
        End If


        Return lista_union
    End Function
    ''' <summary>
    ''' Returns plates and sectors for a union. It starts from one default entry (placa 1, sector 1,
    ''' no nombre key); for id_end 3 or 4 that entry is replaced by query rows, numbered placa 1, 2,
    ''' 3 in row order, with id_sector_rx as sector and cod_sector_rx as nombre.
    ''' </summary>
    Public Function calculo_sectores(ByVal id_union As Integer, ByVal id_end As Integer, ByVal id_end_requerido As Integer) As List(Of Hashtable)
        Dim ht_base As New Hashtable
        Dim ht_sectores As New List(Of Hashtable)
        Dim l_ht_sectores As New List(Of Hashtable)
        ht_base.Add("placa", 1)
        ht_base.Add("sector", 1)
        l_ht_sectores.Add(ht_base)
        If (id_end = 3 Or id_end = 4) Then
            Dim dt As New DataTable
            ' With id_end_requerido -1 the sectors are found through the union's diameter and its
            ' plates; otherwise they are the requirement's own sectors whose resultado is not 1.
            If id_end_requerido = -1 Then
                dt = Consulta_datatable("SELECT DISTINCT x.id_sector_rx, cod_sector_rx FROM gstpr_wm_sectores_rx as x" + vbCrLf +
                                    "LEFT JOIN gstpr_iso_diametros as d on d.placas=x.placas " + vbCrLf +
                                    "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as c on c.diametro=d.id_diametro " + vbCrLf +
                                    "LEFT JOIN gstpr_wm_uniones as u on u.id_union=c.id_union " + vbCrLf +
                                    "WHERE u.f_eliminar IS NULL AND u.id_union = " + CStr(id_union))

            Else
                dt = Consulta_datatable("SELECT sc.id_sector_rx, x.cod_sector_rx FROM gstpr_wm_end_sectores as sc " + vbCrLf +
                                        "LEFT JOIN gstpr_wm_sectores_rx as x on x.id_sector_rx=sc.id_sector_rx " + vbCrLf +
                                        "WHERE sc.f_eliminar IS NULL AND resultado <> 1 AND id_end_requerido = " + CStr(id_end_requerido))

            End If
            Dim cant_placas As Integer = dt.Rows.Count
            If dt.Rows.Count <> 0 Then

                Dim c As Integer = 1
                For Each d In dt.Rows
                    Dim ht_sector As New Hashtable
                    ht_sector.Add("placa", c)
                    ht_sector.Add("sector", d("id_sector_rx"))
                    ht_sector.Add("nombre", d("cod_sector_rx"))
                    ht_sectores.Add(ht_sector)
                    c = c + 1
                Next

            End If
            ' The replacement also happens when the query returns no rows, so id_end 3 or 4 can
            ' give an empty list instead of the default entry.
            l_ht_sectores = ht_sectores
        End If

        Return l_ht_sectores
    End Function

    ''' <summary>
    ''' True when an undeleted gstpr_wm_end_requeridos row exists for the union and end. An empty
    ''' result, or Nothing, which VB compares equal to "", gives False. Text that is not an integer
    ''' makes Integer.Parse throw, and any value it does parse counts as existing, since IsNumeric
    ''' of an Integer is always True.
    ''' </summary>
    Public Function existe_end_requerido(ByVal id_union As Integer, ByVal id_end As Integer) As Boolean
        Dim existe As Boolean = False
        Dim id_end_requerido As String = Consulta_string("SELECT id_end_requerido FROM gstpr_wm_end_requeridos WHERE f_eliminar IS NULL AND id_union = " + CStr(id_union) + " AND id_end = " + CStr(id_end), "id_end_requerido")
        If id_end_requerido <> "" Then
            If IsNumeric(Integer.Parse(id_end_requerido)) Then
                existe = True
            End If
        End If
        Return existe
    End Function

End Class
