' Builds the SQL text for a drawing and joint summary and the button grids that let a user browse
' general elements, such as isometrics, circuits, sections and unions. Every consulta_* function
' only returns a string and never runs it; the UI builders run their own queries through
' Consulta_datatable. crear_groupbox and crear_tlp_botones_elemento_genereal read the element's
' row in gstpr_wm_elementos_generales, which gives its caption, table, id/code columns and filter
' column, and then lay out one button per record. The click handlers wired there replace cells of
' the outer TableLayoutPanel with freshly built boxes for the next level down.
' desglose_tlps_de_datos opens the breakdown form as a single instance, passing on the session's
' auth id, permissions, matter and client.
Imports MySqlConnector
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports Image = System.Drawing.Image
Imports System.Runtime.InteropServices

Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.html

Imports DataGridViewAutoFilter
Imports System.Xml.Schema
Imports System.Xml.XPath
Imports System.Text.Encoding
Imports NPOI.SS.Formula.Functions
Imports OpenPop.Mime
Imports System.ComponentModel
Imports OpenPop.Common.Logging
Imports System.Linq.Expressions
Imports PdfSharp
Imports PdfSharp.Drawing
Imports PdfSharp.Pdf

Imports Microsoft.Identity.Client
Imports System.Deployment.Application
Imports System.Globalization.CultureInfo
Imports Renci.SshNet

Partial Public Class Funciones

    ''' <summary>
    ''' Handler for a summary label. The label's Name is expected to be two numeric parts joined by
    ''' "_".
    ''' </summary>
    Public Sub desglose_tlps_de_datos(ByVal sender As Label, ByVal e As MouseEventArgs)
        Dim grupo As Label = New Label
        grupo = CType(sender, Label)

        ' CInt-style conversion of each part: a Name without "_" or with non-numeric parts throws
        ' here, before any form is touched.
        Dim id_iso_circ As Integer = grupo.Name.Split("_")(0) '1 para Isometrico y 2 para Circuitos
        Dim id_dato_campo As Integer = grupo.Name.Split("_")(1) 'Es el campo ID de la tabla. Ej: id_isometrico, id_circuito etcc..
        Dim nombre_campo_dato As String = ""

        Dim asunto As Integer = _asunto

        ' If no open form is named "Ensayos", frm stays an empty new Form and the group box and
        ' panel searches below find nothing. If several match, the last one wins.
        Dim frm As New Form
        For Each ctrl As Form In Application.OpenForms
            If ctrl.Name = "Ensayos" Then
                frm = CType(ctrl, Form)
            End If
        Next

        Dim gb As New GroupBox
        For Each ctrl As GroupBox In ObtenerControles(Of GroupBox)(frm)
            If ctrl.Name = "gb_isometrico" Then
                gb = CType(ctrl, GroupBox)
            End If
        Next

        For Each ctrl As TableLayoutPanel In ObtenerControles(Of TableLayoutPanel)(gb)
            Dim tlp As New TableLayoutPanel
            If ctrl.Name = "tlp_isometrico" Then
                tlp = CType(ctrl, TableLayoutPanel)
                For Each ctrl2 As Button In ObtenerControles(Of Button)(tlp)
                    If ctrl2.Tag = 1 Then
                        Dim nombre_campo_dato2 As Integer = id_dato(ctrl2.Text)
                    End If

                Next
            End If
        Next

        Dim _desglose_tlp_datos As New Desglose_tlp_datos()

        ' Single-instance rule: an already open breakdown form is only focused. Its matter and
        ' client are not updated, and the permission check is not repeated.
        Dim ya_abierto As Boolean = False
        For Each ctrl As Form In Application.OpenForms
            If ctrl.Name = "Desglose_tlp_datos" Then
                ya_abierto = True
                _desglose_tlp_datos = CType(ctrl, Desglose_tlp_datos)
            End If
        Next
        If ya_abierto Then
            _desglose_tlp_datos.Focus()
            Exit Sub
        End If
        ' Permission is checked only when a new form is about to be created; a False result leaves
        ' nothing opened.
        If Not PermissionGuard.ValidarPermisoFormulario(_permisos, "acceso_form_desglose_tlp_datos", Nothing) Then Exit Sub
        _desglose_tlp_datos = New Desglose_tlp_datos
        _desglose_tlp_datos._auth_id = _auth_id

        ' Permissions are copied onto the form before Show, so they are in place when it loads.
        PermissionGuard.PropagarPermisos(_desglose_tlp_datos, _permisos, _permisos_cptcn)

        ' The form's matter comes from the _asunto field, not from the label's Name parts.
        _desglose_tlp_datos.id_asunto_ = _asunto
        _desglose_tlp_datos.id_cliente_ = Me._id_cliente
        _desglose_tlp_datos.Show()
        _desglose_tlp_datos.Focus()
    End Sub

    ''' <summary>
    ''' filtro 0 lists every union type and filtro 1 lists only those whose code contains the
    ''' literal text XXX. Any other value returns an empty string.
    ''' </summary>
    Public Function consulta_tipos_union(ByVal filtro As Integer) As String
        Dim consulta As String = ""

        If filtro = 0 Then

            consulta = "SELECT " & _
            "id_tipo_union as id, " & _
            "tipo_union as cod " & _
            "FROM gstpr_iso_tipo_union " & _
            "ORDER BY id;"

        ElseIf filtro = 1 Then

            ' The alias cod is tested in HAVING because MySQL allows select aliases there but not
            ' in WHERE. With no GROUP BY, HAVING acts as a plain row filter.
            consulta = "SELECT " & _
            "id_tipo_union as id, " & _
            "tipo_union as cod " & _
            "FROM gstpr_iso_tipo_union " & _
            "HAVING cod LIKE '%XXX%' " & _
            "ORDER BY id;"

        End If

        Return consulta
    End Function

    ''' <summary>
    ''' Same filtro contract as consulta_tipos_union, but over locations restricted to
    ''' tipo_ubicacion 1.
    ''' </summary>
    Public Function consulta_taller_campo(ByVal filtro As Integer) As String
        Dim consulta As String = ""

        If filtro = 0 Then

            consulta = "SELECT " & _
            "id_ubicacion as id, " & _
            "cod_ubicacion as cod " & _
            "FROM gstpr_wm_ubicacion " & _
            "WHERE tipo_ubicacion = 1 " & _
            "ORDER BY id;"

        ElseIf filtro = 1 Then

            consulta = "SELECT " & _
            "id_ubicacion as id, " & _
            "cod_ubicacion as cod " & _
            "FROM gstpr_wm_ubicacion " & _
            "WHERE tipo_ubicacion = 1 " & _
            "HAVING cod LIKE '%XXX%' " & _
            "ORDER BY id;"

        End If

        Return consulta
    End Function

    ''' <summary>
    ''' Same filtro contract, over NDT types.
    ''' </summary>
    Public Function consulta_tipos_end(ByVal filtro As Integer) As String
        Dim consulta As String = ""

        If filtro = 0 Then

            ' orden is cast to a number so that text values sort numerically: "2" comes before
            ' "10" instead of after it.
            consulta = "SELECT " & _
            "id_end as id, " & _
            "cod_end as cod " & _
            "FROM gstpr_wm_end " & _
            "ORDER BY CAST(orden AS UNSIGNED) ASC;"


        ElseIf filtro = 1 Then

            consulta = "SELECT " & _
            "id_end as id, " & _
            "cod_end as cod " & _
            "FROM gstpr_wm_end " & _
            "HAVING cod LIKE '%XXX%' " & _
            "ORDER BY CAST(orden AS UNSIGNED) ASC;"

        End If

        Return consulta
    End Function

    ''' <summary>
    ''' id_isometrico -1 selects every union of the whole matter; any other value selects the unions
    ''' of that one isometric. Both ids are concatenated straight into the SQL text.
    ''' </summary>
    Public Function consulta_tipos_union2(ByVal id_isometrico As Integer, ByVal id_asunto As Integer) As String
        Dim filtro As String = ""
        If id_isometrico = -1 Then
            filtro = " i.id_asunto = " & id_asunto
        Else
            filtro = " u.id_isometrico = " & id_isometrico
        End If

        Dim consulta As String = ""

        ' A union type is listed when a live characteristic 18 row of some union holds its id.
        ' DISTINCT collapses the many unions that share a type. In the matter case the WHERE test
        ' on i.id_asunto drops rows with no live isometric, so that LEFT JOIN behaves as an inner
        ' join.
        consulta = "SELECT DISTINCT t.id_tipo_union as id, t.tipo_union as cod FROM gstpr_iso_tipo_union as t " & _
                    "INNER JOIN gstpr_wm_datos_caracteristicas_union AS c ON c.id_valor = t.id_tipo_union AND " & vbNewLine & _
                    "c.f_eliminar IS NULL AND c.id_caracteristica = 18 " & _
                    "LEFT JOIN gstpr_wm_uniones as u on u.id_union=c.id_union " & _
                    "LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico AND i.f_eliminar IS NULL " & vbNewLine & _
                    "WHERE " & filtro & " ORDER BY id;"


        Return consulta
    End Function

    ''' <summary>
    ''' Same -1 rule as consulta_tipos_union2, listing each NDT type that is required by at least
    ''' one union in scope.
    ''' </summary>
    Public Function consulta_tipos_end2(ByVal id_isometrico As Integer, ByVal id_asunto As Integer) As String
        Dim filtro As String = ""
        If id_isometrico = -1 Then
            filtro = " i.id_asunto = " & id_asunto
        Else
            filtro = " u.id_isometrico = " & id_isometrico
        End If

        Dim consulta As String = ""

        consulta = "SELECT DISTINCT e.id_end as id, e.cod_end as cod FROM gstpr_wm_end as e " & _
                    "INNER JOIN gstpr_wm_end_requeridos as rq on rq.id_end=e.id_end " & _
                    "LEFT JOIN gstpr_wm_uniones as u on u.id_union=rq.id_union " & vbNewLine & _
                    "LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico AND i.f_eliminar IS NULL" & _
                    " WHERE " & filtro & " ORDER BY id;"

        Return consulta
    End Function

    ''' <summary>
    ''' id_isometrico is a comma-separated id list placed inside IN (...), or "-1" for the whole
    ''' matter. id_end -1 means every NDT type, and total 1 adds a grand total row.
    ''' </summary>
    Public Function consulta_tlp_resumen(ByVal id_isometrico As String, ByVal id_asunto As Integer, ByVal id_end As Integer, ByVal total As Integer) As String
        Dim filtro As String = ""
        Dim group As String = ""
        Dim filtro_end As String = ""

        Dim consulta As String = ""

        ' WITH ROLLUP appends a row whose id_valor is NULL and whose columns sum all groups. When
        ' total is not 1 there is no GROUP BY, so the aggregates run over every row of datos as
        ' one group.
        If total = 1 Then
            group = " GROUP BY datos.id_valor WITH ROLLUP "
        End If

        If id_isometrico = "-1" Then
            filtro = " AND i.id_asunto = " + id_asunto.ToString
        Else
            filtro = " AND u.id_isometrico IN (" + id_isometrico + ") "
        End If

        ' Filters required NDTs by type; unions with no requirement of that type keep a NULL rq
        ' row.
        If id_end <> -1 Then
            filtro_end = " AND rq.id_end = " + id_end.ToString
        End If

        ' The inner query yields one row per union and per requirement. Window w repeats each
        ' union's totals on all its rows, and GROUP BY a.id_union keeps one row per union.
        ' Example: 3 required NDTs, 1 with a report and 1 without a report past its remesa date
        ' gives end_pte_realizar = 3 - 1 - 1 = 1. A union with no requirements gives COUNT 0 equal
        ' to a liberado sum of 0, so union_liberada is 1. A requirement counts as done pending
        ' report only with no report and a characteristic 87 date before today; a NULL date counts
        ' 0. id_valor is the characteristic 18 value that consulta_tipos_union2 matches to
        ' id_tipo_union, and unions without it are dropped.
        consulta = "WITH datos as (SELECT c.id_valor, a.*" & vbNewLine &
        "FROM(" & vbNewLine &
        "SELECT " & vbNewLine &
        "u.id_union," & vbNewLine &
        "COUNT(rq.id_end_requerido) over w as end_por_union, " & vbNewLine &
        "COUNT(rq.id_end_requerido) over w - IFNULL(SUM(rqri.end_realizado_con_informe) over w, 0) - IFNULL(SUM(rqri.end_realizado_pte_informe) over w, 0) as end_pte_realizar, " & vbNewLine &
        "IFNULL(SUM(rqri.end_realizado_con_informe) over w, 0) as end_realizado_con_informe, " & vbNewLine &
        "IFNULL(SUM(rqri.end_realizado_pte_informe) over w, 0) as end_realizado_pte_informe, " & vbNewLine &
        "sum(IF(rq.liberado=1,1,0)) over w as end_liberados_union, " & vbNewLine &
        "sum(IF(sc.end_rechazado=1,1,0)) over w as end_rechazado," & vbNewLine &
        "IF(COUNT(rq.id_end_requerido) over w = sum(IF(rq.liberado=1,1,0)) over w, 1, 0) as union_liberada" & vbNewLine &
        "FROM gstpr_wm_uniones as u" & vbNewLine &
        "LEFT JOIN (SELECT rq.id_end_requerido, rq.id_union, rq.id_end, rq.liberado FROM gstpr_wm_end_requeridos AS rq WHERE rq.f_eliminar IS NULL) as rq on rq.id_union=u.id_union" & vbNewLine &
        "LEFT JOIN (SELECT rqri.id_end_requerido, IF(NOT ISNULL(rqri.id_end_informe), 1 ,0) AS end_realizado_con_informe, IF(ISNULL(rqri.id_end_informe),IF( DATEDIFF( now(), DATE( r.valor ))> 0, SUM(IF(ISNULL(rqri.id_end_informe), 1 ,0)), 0), 0) AS end_realizado_pte_informe FROM gstpr_wm_end_requeridos_r_i AS rqri LEFT JOIN gstpr_wm_datos_caracteristicas_end_remesa AS r ON r.id_end_remesa = rqri.id_end_remesa AND r.id_caracteristica = 87 AND r.f_eliminar IS NULL WHERE rqri.f_eliminar IS NULL GROUP BY rqri.id_end_requerido) as rqri on rqri.id_end_requerido=rq.id_end_requerido" & vbNewLine &
        "LEFT JOIN (SELECT sc.id_end_requerido, COUNT(sc.id_sector_rx) as sectores_por_union_end, sum(IF(sc.resultado=1, 1, 0)) as sectores_ok_por_union_end, sum(IF(sc.resultado<>1 AND NOT ISNULL(sc.id_end_requerido_r_i), 1, 0)) as sectores_rechazados, IF(sum(IF(sc.resultado<>1 AND NOT ISNULL(sc.id_end_requerido_r_i),1,0))>0, 1, 0) as end_rechazado FROM gstpr_wm_end_sectores as sc WHERE sc.f_eliminar IS NULL GROUP BY sc.id_end_requerido ) as sc on sc.id_end_requerido=rq.id_end_requerido" & vbNewLine &
        "LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico AND i.f_eliminar IS NULL" & vbNewLine &
        "WHERE u.f_eliminar IS NULL " + filtro + filtro_end + vbNewLine &
        "window w as (PARTITION BY u.id_union)) as a" & vbNewLine &
        "LEFT JOIN gstpr_wm_datos_caracteristicas_union AS c ON c.id_union = a.id_union AND c.f_eliminar IS NULL AND c.id_caracteristica = 18 " & vbNewLine &
        "GROUP BY a.id_union)" & vbNewLine &
        "SELECT " & vbNewLine &
        "id_valor," & vbNewLine &
        "COUNT(id_union) as Total_uniones," & vbNewLine &
        "SUM(end_por_union) as Total_END_requeridos," & vbNewLine &
        "SUM(end_pte_realizar) as Total_END_Ptes_realizar, " & vbNewLine &
        "SUM(end_realizado_con_informe) as Total_END_realizados_con_Informe, " & vbNewLine &
        "SUM(end_realizado_pte_informe) as Total_END_realizados_Pte_Informe,  " & vbNewLine &
        "SUM(end_liberados_union) as Total_END_liberados, " & vbNewLine &
        "SUM(end_rechazado) as Total_END_rechazados," & vbNewLine &
        "Sum(union_liberada) as Total_Uniones_libereadas" & vbNewLine &
        "FROM datos" & vbNewLine &
        "WHERE id_valor is not null " + group + ";"

        Return consulta
    End Function

    ''' <summary>
    ''' Maps a column position to a column alias of consulta_tlp_resumen, spelling included.
    ''' Position 3 and unknown numbers return Nothing.
    ''' </summary>
    Public Function tooltip_orden_tlp_datos(ByVal orden As Integer) As String
        Dim tt As String
        For Each par As DictionaryEntry In New Hashtable From {
            {"1", "Total_uniones"},
            {"2", "Total_Uniones_libereadas"},
            {"4", "Total_END_requeridos"},
            {"5", "Total_END_liberados"},
            {"6", "Total_END_rechazados"},
            {"7", "Total_END_Ptes_realizar"},
            {"8", "Total_END_realizados_con_Informe"},
            {"9", "Total_END_realizados_Pte_Informe"}
        }
            ' The key is a String and orden an Integer. The loose comparison converts "1" to match
            ' 1, and because keys are unique, at most one entry matches.
            If par.Key = orden Then
                tt = par.Value
                Exit For
            End If
        Next

        Return tt
    End Function

    ''' <summary>
    ''' Every union of the drawings counts in the total; a union counts as assembled or welded only
    ''' when the matching date is set. Each count counts each union once.
    ''' </summary>
    Public Function consulta_avances_produccion_fabricacion_soldadura(ByVal id_isometrico As String, ByVal total As Integer) As String
        ' id_isometrico has the same comma-separated list form as in consulta_tlp_resumen.
        Dim consulta As String = ""
        Dim group As String = ""
        Dim filtro_end As String = ""

        ' COUNT(DISTINCT ...) is needed because a union can have several welder or assembler rows.
        ' Without it, the LEFT JOIN fan-out would inflate every total.
        consulta = "SELECT
COUNT(DISTINCT u.id_union) as Total_uniones
, COUNT(DISTINCT m.id_union) as Total_fabricadas
, COUNT(DISTINCT s.id_union) as Total_soldadas
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_produccion_union_1soldadores as s on s.id_union=u.id_union AND s.f_eliminar IS NULL AND s.fecha_soldado IS NOT NULL
LEFT JOIN gstpr_wm_datos_produccion_union_2montadores as m on m.id_union=u.id_union AND m.f_eliminar IS NULL AND m.fecha_armado IS NOT NULL
WHERE u.f_eliminar IS NULL AND u.id_union 
IN (SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico IN (" + id_isometrico + "));"

        Return consulta
    End Function

    '||Crear cuadro/ TLP nuevo para trabajar con dobles elemtos generales III
    Public Function crear_groupbox(ByVal id_elemento_general As Integer) As GroupBox
        ' Builds an empty, docked box captioned from the element's metadata. Its Tag holds the
        ' element id as text.
        Dim groupbox As New GroupBox
        Dim dt_eg As New DataTable

        dt_eg = Consulta_datatable("SELECT * FROM gstpr_wm_elementos_generales WHERE id_elemento_general = " + id_elemento_general.ToString)

        Dim nombre As String = ""
        Dim id As String = ""
        Dim texto As String = ""
        ' If several rows match, the last one wins. If none match, Name, Text and Tag are left
        ' empty.
        For Each row In dt_eg.Rows
            nombre = row("cod_elemento_general")
            id = row("id_elemento_general")
            texto = row("tag_texto")
        Next

        groupbox.Name = nombre
        groupbox.Text = texto
        groupbox.Tag = id
        groupbox.Dock = DockStyle.Fill
        groupbox.FlatStyle = FlatStyle.System

        Return groupbox
    End Function

    ''' <summary>
    ''' Lists the live records of the element's table whose filter column equals id, one button
    ''' each, four per row. Row 0 is left free for the generic buttons that callers add.
    ''' </summary>
    Public Function crear_tlp_botones_elemento_genereal(ByVal id_elemento_general As Integer, ByVal id As Integer, ByVal gb As GroupBox, ByVal iso_circ As Integer) As TableLayoutPanel
        Dim dt_elem As New DataTable
        dt_elem = Consulta_datatable("SELECT * FROM gstpr_wm_elementos_generales WHERE id_elemento_general = " + id_elemento_general.ToString)

        Dim tabla As String = ""
        Dim codigo As String = ""
        Dim campo_id As String = ""
        Dim filtro As String = ""

        ' campo_filtro may hold two column names joined by "&": the first is used for isometrics
        ' (iso_circ 1), the second for circuits (iso_circ 2). Any other iso_circ keeps the whole
        ' string.
        For Each row In dt_elem.Rows
            codigo = row("campo_cod")
            campo_id = row("campo_id")
            tabla = row("tabla_elemento_general")
            filtro = row("campo_filtro")
            If filtro.Contains("&") Then
                If iso_circ = 1 Then
                    filtro = row("campo_filtro").ToString.Split("&")(0)
                ElseIf iso_circ = 2 Then
                    filtro = row("campo_filtro").ToString.Split("&")(1)
                End If
            End If
        Next

        Dim dt_gral As New DataTable
        ' The table, column and filter names are taken from metadata and joined into the SQL
        ' unquoted.
        dt_gral = Consulta_datatable("SELECT " + campo_id + ", " + codigo + " FROM " + tabla + " WHERE f_eliminar IS NULL AND " & filtro & " = " & id.ToString)

        Dim tlp_botones As New TableLayoutPanel

        tlp_botones.Location = New Point(1, 1)
        tlp_botones.Name = "tlp_" + id_elemento_general.ToString
        tlp_botones.ColumnCount = 4
        ' Rows.Count / 4 is a floating division, so it is 0 only for an empty list. 0 records give
        ' 2 rows, 5 records give 1 + 1 + 2 = 4, and 8 records give 2 + 1 + 2 = 5.
        tlp_botones.RowCount = (IIf(dt_gral.Rows.Count / 4 = 0, Math.Floor(dt_gral.Rows.Count / 4), Math.Floor(dt_gral.Rows.Count / 4) + 1)) + 2
        tlp_botones.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        tlp_botones.AutoSize = True

        tlp_botones.Tag = id_elemento_general

        ' Each column gets the same 0.25 percent weight. Percent styles are relative, so the four
        ' columns share the width equally.
        For i As Integer = 0 To tlp_botones.ColumnCount - 1
            tlp_botones.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 1 / tlp_botones.ColumnCount))
        Next

        ' Row height is the panel's current height, taken before docking, split across the rows,
        ' with a floor of 30 pixels.
        For i As Integer = 0 To tlp_botones.RowCount - 1
            Dim r As Integer = (tlp_botones.Height / tlp_botones.RowCount)
            If r < 30 Then
                r = 30
            End If
            tlp_botones.RowStyles.Add(New RowStyle(SizeType.Absolute, r))
        Next
        tlp_botones.Dock = DockStyle.Fill
        tlp_botones.AutoScroll = True

        ' Filling starts at row 1, column 0, because row 0 belongs to the spanning generic button
        ' panel.
        Dim cont_row As Integer = 1
        Dim cont_col As Integer = 0

        For Each row In dt_gral.Rows
            Dim cuadro_x As New Button
            cuadro_x = crear_cuadro_herramienta(5, row(campo_id), row(codigo), row(campo_id), 1)

            ' The click handler is chosen by element id: 1 isometric, 2 circuit, 3 union, 9
            ' section. Other elements get buttons with no click handler.
            Select Case id_elemento_general
                Case 1
                    AddHandler cuadro_x.Click, AddressOf boton_iso
                Case 2
                    AddHandler cuadro_x.Click, AddressOf boton_circ
                Case 3
                    AddHandler cuadro_x.Click, AddressOf boton_union
                Case 9
                    AddHandler cuadro_x.Click, AddressOf boton_tramo
            End Select

            tlp_botones.Controls.Add(cuadro_x, cont_col, cont_row)

            ' Moves across columns 0 to 3, then wraps to column 0 of the next row.
            If cont_col < 3 Then
                cont_col = cont_col + 1
            Else
                cont_col = 0
                cont_row = cont_row + 1
            End If

        Next

        Return tlp_botones
    End Function

    ''' <summary>
    ''' Clicking an isometric rebuilds two rows of the outer panel. Row 1 is filled with that
    ''' isometric's sections (element 9) and row 3 with its unions (element 3), each with its action
    ''' box beside it.
    ''' </summary>
    Public Sub boton_iso(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim boton As Button = CType(sender, Button)

        Dim tlp_iso As TableLayoutPanel = New TableLayoutPanel

        ' The button sits in a button panel, inside a group box, inside the outer panel whose
        ' cells are replaced below.
        tlp_iso = CType(boton.Parent.Parent.Parent, TableLayoutPanel)

        Dim gb_iso As New GroupBox

        gb_iso = CType(tlp_iso.GetControlFromPosition(0, 1), GroupBox)
        ' The old box is removed first, so that the new box lands in the freed cell (0,1).
        tlp_iso.Controls.Remove(gb_iso)

        gb_iso = crear_groupbox(9)
        tlp_iso.Controls.Add(gb_iso, 0, 1)
        Dim tlp_botones As New TableLayoutPanel

        ' boton.Tag is the isometric's id, used as the filter value. iso_circ 1 picks the
        ' isometric filter column.
        tlp_botones = crear_tlp_botones_elemento_genereal(9, boton.Tag, gb_iso, 1)
        gb_iso.Controls.Add(tlp_botones)

        Dim tlp_botones_gen As New TableLayoutPanel

        ' The generic buttons take row 0 and span all four columns, which
        ' crear_tlp_botones_elemento_genereal left empty.
        tlp_botones_gen = crear_tlp_botones_genericos(9)
        tlp_botones.Controls.Add(tlp_botones_gen, 0, 0)
        tlp_botones.SetColumnSpan(tlp_botones_gen, 4)

        ' Cell (1,1) holds the actions for the element shown in (0,1), so it is rebuilt for
        ' element 9 as well.
        Dim gb_act As New GroupBox
        gb_act = CType(tlp_iso.GetControlFromPosition(1, 1), GroupBox)
        tlp_iso.Controls.Remove(gb_act)
        gb_act = crear_acciones(9)
        tlp_iso.Controls.Add(gb_act, 1, 1)

        Dim gb_circ As New GroupBox

        ' Same remove-then-add pattern for cell (0,3), which holds the union list.
        gb_circ = CType(tlp_iso.GetControlFromPosition(0, 3), GroupBox)
        tlp_iso.Controls.Remove(gb_circ)
        gb_circ = crear_groupbox(3)
        tlp_iso.Controls.Add(gb_circ, 0, 3)

        Dim tlp_botones_circ As New TableLayoutPanel

        tlp_botones_circ = crear_tlp_botones_elemento_genereal(3, boton.Tag, gb_circ, 1)
        gb_circ.Controls.Add(tlp_botones_circ)

        Dim tlp_botones_gen_circ As New TableLayoutPanel

        tlp_botones_gen_circ = crear_tlp_botones_genericos(3)
        tlp_botones_circ.Controls.Add(tlp_botones_gen_circ, 0, 0)
        tlp_botones_circ.SetColumnSpan(tlp_botones_gen_circ, 4)

        Dim gb_acciones_circ As New GroupBox

        gb_acciones_circ = CType(tlp_iso.GetControlFromPosition(1, 3), GroupBox)
        tlp_iso.Controls.Remove(gb_acciones_circ)
        gb_acciones_circ = crear_acciones(3)
        tlp_iso.Controls.Add(gb_acciones_circ, 1, 3)

        ' Every TextBox that ObtenerControles returns for the button's group box takes the
        ' button's text and name and becomes editable.
        For Each ctrl As TextBox In ObtenerControles(Of TextBox)(boton.Parent.Parent)
            Dim tb As New TextBox
            tb = CType(ctrl, TextBox)
            tb.Text = boton.Text
            tb.Name = boton.Name
            tb.ReadOnly = False

        Next

    End Sub

    ''' <summary>
    ''' Like boton_iso, but only row 3 is rebuilt, with the circuit's unions. Row 1 is left as it
    ''' is.
    ''' </summary>
    Public Sub boton_circ(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim boton As Button = CType(sender, Button)

        Dim id_elem As Integer = 2 'Circuito
        Dim tlp As New TableLayoutPanel
        ' As in boton_iso, the button -> button panel -> group box -> outer panel nesting gives the
        ' outer panel whose cells (0,3) and (1,3) hold the joint element and its actions.
        tlp = CType(boton.Parent.Parent.Parent, TableLayoutPanel)

        Dim gb_circ As New GroupBox

        gb_circ = CType(tlp.GetControlFromPosition(0, 3), GroupBox)
        tlp.Controls.Remove(gb_circ)
        gb_circ = crear_groupbox(3)
        tlp.Controls.Add(gb_circ, 0, 3)

        Dim tlp_botones_circ As New TableLayoutPanel

        ' iso_circ 2 picks the circuit half of campo_filtro, and boton.Tag is the circuit id.
        tlp_botones_circ = crear_tlp_botones_elemento_genereal(3, boton.Tag, gb_circ, 2)
        gb_circ.Controls.Add(tlp_botones_circ)

        Dim tlp_botones_gen_circ As New TableLayoutPanel

        tlp_botones_gen_circ = crear_tlp_botones_genericos(3)
        tlp_botones_circ.Controls.Add(tlp_botones_gen_circ, 0, 0)
        tlp_botones_circ.SetColumnSpan(tlp_botones_gen_circ, 4)

        Dim gb_acciones_circ As New GroupBox

        ' Cell (1,3) holds the union actions and is rebuilt alongside the union list.
        gb_acciones_circ = CType(tlp.GetControlFromPosition(1, 3), GroupBox)
        tlp.Controls.Remove(gb_acciones_circ)
        gb_acciones_circ = crear_acciones(3)
        tlp.Controls.Add(gb_acciones_circ, 1, 3)

        ' The text boxes are searched under the button's group box, as in boton_iso.
        For Each ctrl As TextBox In ObtenerControles(Of TextBox)(boton.Parent.Parent)
            Dim tb As New TextBox
            tb = CType(ctrl, TextBox)
            tb.Text = boton.Text
            tb.Name = boton.Name
            tb.ReadOnly = False

        Next

    End Sub

    ''' <summary>
    ''' A section button rebuilds no cells. It only copies its text and name into the text boxes.
    ''' </summary>
    Public Sub boton_tramo(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim boton As Button = CType(sender, Button)

        Dim id_elem As Integer = 9 'Tramo
        Dim tlp As New TableLayoutPanel
        ' Panels are named "tlp_" plus the element id, so this looks for the section panel among
        ' the controls returned for the button's own panel.
        For Each ctrl As TableLayoutPanel In ObtenerControles(Of TableLayoutPanel)(boton.Parent)
            If ctrl.Name = "tlp_" + id_elem.ToString Then
                tlp = CType(ctrl, TableLayoutPanel)
            End If
        Next

        ' The search starts at boton.Parent, the button panel itself, one level below where
        ' boton_iso and boton_circ search.
        For Each ctrl As TextBox In ObtenerControles(Of TextBox)(boton.Parent)
            Dim tb As New TextBox
            tb = CType(ctrl, TextBox)
            tb.Text = boton.Text
            tb.Name = boton.Name
            tb.ReadOnly = False
        Next

    End Sub

    ''' <summary>
    ''' Same behaviour as boton_tramo, for union buttons (element 3).
    ''' </summary>
    Public Sub boton_union(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim boton As Button = CType(sender, Button)

        Dim id_elem As Integer = 3 'Union
        Dim tlp As New TableLayoutPanel
        For Each ctrl As TableLayoutPanel In ObtenerControles(Of TableLayoutPanel)(boton.Parent)
            If ctrl.Name = "tlp_" + id_elem.ToString Then
                tlp = CType(ctrl, TableLayoutPanel)
            End If
        Next

        ' Only text boxes found under the union button's own panel are updated.
        For Each ctrl As TextBox In ObtenerControles(Of TextBox)(boton.Parent)
            Dim tb As New TextBox
            tb = CType(ctrl, TextBox)
            tb.Text = boton.Text
            tb.Name = boton.Name
            tb.ReadOnly = False

        Next

    End Sub

End Class
