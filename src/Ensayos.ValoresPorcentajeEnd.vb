' Fills the testing-percentage grid for the isometric, union type and test type whose buttons are
' selected on the form. valores_porcentaje_end first reads those selections from the button
' panels. It then runs a series of pivot queries that turn each row of gstpr_iso_materiales_end
' into a column, and reads the A/C, INOX and ALEADO columns from each result. Every figure is
' queued in list_hash as a column, row and value triple. Only after all queries finish are the
' cells of tlp_porcentaje_end written, followed by the warning in row 7 and the header cells in
' row 0.
Imports JalnoVio.Funciones
Imports JalnoVio.ConexionSql
Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Partial Public Class Ensayos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Grid rows written here: 1 joint totals per material, 2 required percentages, 3 marked
    ''' counts, 4 marked percentage, 5 remesa-or-liberado percentage, 6 liberado percentage. Columns
    ''' 2, 3 and 4 always hold A/C, INOX and ALEADO in that order.
    ''' </summary>
    Sub valores_porcentaje_end()
        Dim obje As New Funciones(asunto_, _auth_id, id_cliente_)
        ' Each entry is a Hashtable with keys "col", "fila" and "valor". Nothing is written to the
        ' grid until the loop near the end walks this list.
        Dim list_hash As New List(Of Hashtable)


        ' If no panel named tlp_porcentaje_end is found, this stays a new panel with no cells, and
        ' the cell writes at the end depend on the real panel being found.
        Dim tablero_end As New TableLayoutPanel

        For Each Control As Control In obje.ObtenerControles(Of TableLayoutPanel)(gb_porcentaje_end)
            If Control.Name = "tlp_porcentaje_end" Then
                tablero_end = Control
                Exit For
            End If
        Next

        Dim tlp_is As New TableLayoutPanel
        ' Stays -1 when no isometric button is selected, and that -1 is then embedded as the
        ' isometric id in every query below.
        Dim id_isometrico_porcentaje_end As Integer = -1
        For Each Control In obje.ObtenerControles(Of TableLayoutPanel)(gb_isometricos)
            If Control.Tag = "BTT" Then
                tlp_is = Control
                Exit For
            End If
        Next
        For Each Control2 In obje.ObtenerControles(Of Button)(tlp_is)
            ' AccessibleDescription 1 (activar_boton_gpt) marks the selected button. id_dato must return digits, or
            ' Integer.Parse throws.
            If Control2.AccessibleDescription = 1 Then
                Dim btt_end As New Button
                btt_end = Control2
                id_isometrico_porcentaje_end = Integer.Parse(obje.id_dato(btt_end.Text))
                Exit For
            End If
        Next

        Dim tlp_union As New TableLayoutPanel
        For Each Control In obje.ObtenerControles(Of TableLayoutPanel)(gb_tipos_union)
            If Control.Tag = "BTT" Then
                tlp_union = Control
                Exit For
            End If
        Next
        ' -1 means no union type is selected; the union filter clause below is added only when
        ' this differs from -1.
        Dim id_tipo_union As Integer = -1
        ' If no union button is selected, this remains a new Button with empty Text, which sends
        ' the header code at the end to its empty branch.
        Dim btt_tipo_union As New Button
        For Each Control2 In obje.ObtenerControles(Of Button)(tlp_union)
            If Control2.AccessibleDescription = 1 Then
                btt_tipo_union = Control2
                id_tipo_union = Integer.Parse(obje.id_dato(btt_tipo_union.Text))
                Exit For
            End If
        Next

        Dim tlp_end As New TableLayoutPanel
        For Each Control In obje.ObtenerControles(Of TableLayoutPanel)(gb_tipos_end)
            If Control.Tag = "BTT" Then
                tlp_end = Control
                Exit For
            End If
        Next
        ' Defaults to 3 rather than -1, so the end-type filter in the state queries is applied
        ' even when no test-type button is selected.
        Dim id_tipo_end As Integer = 3
        Dim btt_tipo_end As New Button
        For Each Control2 In obje.ObtenerControles(Of Button)(tlp_end)
            If Control2.AccessibleDescription = 1 Then
                btt_tipo_end = Control2
                id_tipo_end = Integer.Parse(obje.id_dato(btt_tipo_end.Text))
                Exit For
            End If
        Next


        'PREPARES THE CONTENT OF THE TABLE
        'CANTIDAD DE UNIONES SIN MATERIAL DEL ISOMÉTRICO


        Dim uniones_sin_material As String = obje.Consulta_string("SELECT 
COUNT(u.id_union) as cuenta
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g ON g.id_union=u.id_union
WHERE u.f_eliminar IS NULL AND g.f_eliminar IS NULL AND u.id_isometrico = " & id_isometrico_porcentaje_end & " AND g.material IS NULL", "cuenta")


        ' Fallback values for row 2. They are used when neither the specific nor the generic
        ' percentage query yields an A/C value, and each one also stays when its own column comes
        ' back NULL.
        Dim diez As Integer = 10
        Dim cien As Integer = 100
        Dim tres_porcientos As Integer = 100

        Dim dt_pt_totales As New DataTable
        ' The first SELECT builds one GROUP_CONCAT(CASE ...) expression per distinct material, so
        ' the prepared statement returns a column named after each material's text. The loops read
        ' "A/C", "INOX" and "ALEADO" by name, so those materials must exist in
        ' gstpr_iso_materiales_end. The values come back as concatenated text, and the implicit
        ' Integer conversion below needs each cell to hold a single number.
        dt_pt_totales = obje.Consulta_datatable("SET @sql =NULL;
SET @asunto=" & asunto_ & ";
SET @id_tipo_end=" & id_tipo_end & ";
SET @id_tipo_union=" & id_tipo_union & ";
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.material = ""', a.material, '"" THEN b.porcentaje ELSE NULL END) AS ""', a.material, '""' )) INTO @sql

FROM
	( SELECT DISTINCT id_materiales_porcentaje_end as id, material FROM gstpr_iso_materiales_end ORDER BY id_materiales_porcentaje_end) AS a;

	SET @sql = CONCAT( 'SELECT b.id_asunto, ',@sql, ' FROM (SELECT e.id_porcentaje_end, m.material, e.id_material_porcentaje_end, e.porcentaje, e.id_asunto
FROM gstpr_wm_porcentajes_end as e
LEFT JOIN gstpr_iso_materiales_end as m on m.id_materiales_porcentaje_end=e.id_material_porcentaje_end
WHERE e.f_eliminar IS NULL AND e.id_asunto = @asunto AND e.id_tipoensayo = @id_tipo_end AND e.id_tipo_union = @id_tipo_union) as b ');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;")

        ' Stays True unless a test-type and union-type specific row supplies an A/C value. It
        ' decides both whether the generic query runs and the header colour.
        Dim es_igual_porcentaje_initial As Boolean = True
        For Each rwval In dt_pt_totales.Rows
            ' A/C gates the other two columns: if A/C is NULL, INOX and ALEADO are ignored for
            ' that row even when present.
            If IsDBNull(rwval("A/C")) = False Then
                diez = rwval("A/C")
                If IsDBNull(rwval("INOX")) = False Then cien = rwval("INOX")
                If IsDBNull(rwval("ALEADO")) = False Then tres_porcientos = rwval("ALEADO")
                es_igual_porcentaje_initial = False
            End If

        Next

        ' Falls back to the percentages stored per asunto alone, without test or union type
        ' filters. The flag is not cleared here, so generic values still leave the header
        ' OrangeRed.
        If es_igual_porcentaje_initial = True Then
            Dim dt_pt_totales_genericos As New DataTable
            dt_pt_totales_genericos = obje.Consulta_datatable("SET @sql =NULL;
SET @asunto=" & asunto_ & ";
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.material = ""', a.material, '"" THEN b.porcentaje ELSE NULL END) AS ""', a.material, '""' )) INTO @sql

FROM
	( SELECT DISTINCT id_materiales_porcentaje_end as id, material FROM gstpr_iso_materiales_end ORDER BY id_materiales_porcentaje_end) AS a;

	SET @sql = CONCAT( 'SELECT b.id_asunto, ',@sql, ' FROM (SELECT g.id_porcentaje_end, m.material, g.id_material_porcentaje_end, g.porcentaje, g.id_asunto
FROM gstpr_wm_porcentajes_end_generico_asunto as g
LEFT JOIN gstpr_iso_materiales_end as m on m.id_materiales_porcentaje_end=g.id_material_porcentaje_end
WHERE g.f_eliminar IS NULL AND g.id_asunto = @asunto) as b ');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;")

            For Each rwval In dt_pt_totales_genericos.Rows
                If IsDBNull(rwval("A/C")) = False Then
                    diez = rwval("A/C")
                    If IsDBNull(rwval("INOX")) = False Then cien = rwval("INOX")
                    If IsDBNull(rwval("ALEADO")) = False Then tres_porcientos = rwval("ALEADO")
                End If
            Next

        End If
        ' Keys 2 to 4 are the grid columns; the same key-to-material mapping is reused for every
        ' row below.
        Dim dt_pt_totales_hash As New Hashtable
        dt_pt_totales_hash.Add(2, diez)
        dt_pt_totales_hash.Add(3, cien)
        dt_pt_totales_hash.Add(4, tres_porcientos)
        For Col = 2 To 4
            Dim ArrayLista As New Hashtable From {{"col", Col}, {"fila", 2}, {"valor", dt_pt_totales_hash(Col)}}
            list_hash.Add(ArrayLista)
        Next





        'CONTADORES PARA LAS PRUEBAS TOTALES
        Dim dt_pt_total As New DataTable


        ' @id_tipo_union is always set in the SQL, but it only filters when this clause is
        ' concatenated in.
        Dim condicion_filtro As String = ""
        If id_tipo_union <> -1 Then
            condicion_filtro = " AND g.tipo_union = @id_tipo_union "
        End If

        ' Counts the isometric's joints per END material, reached through
        ' gstpr_iso_material.id_material_end. Joints whose material has no END mapping group under
        ' a NULL material, match no CASE branch, and so are counted in no column.
        dt_pt_total = obje.Consulta_datatable("SET @sql =NULL;
SET @id_isometrico=" & id_isometrico_porcentaje_end & ";
SET @id_tipo_union=" & id_tipo_union & ";
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.material = ""', a.material, '"" THEN b.cuenta ELSE NULL END) AS ""', a.material, '""' )) INTO @sql

FROM
	( SELECT DISTINCT id_materiales_porcentaje_end as id, material FROM gstpr_iso_materiales_end ORDER BY id_materiales_porcentaje_end) AS a;

	SET @sql = CONCAT( 'SELECT b.id_isometrico, ',@sql, ' FROM (SELECT u.id_isometrico, e.material, COUNT(u.id_union) as cuenta
FROM gstpr_wm_uniones as u
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union
LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
LEFT JOIN gstpr_iso_materiales_end as e on e.id_materiales_porcentaje_end=m.id_material_end
WHERE u.f_eliminar IS NULL AND g.f_eliminar IS NULL AND u.id_isometrico = @id_isometrico " & condicion_filtro & " GROUP BY e.material) as b ');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;")

        ' These totals stay 0 when a material has no joints. They are also the denominators for
        ' rows 4, 5 and 6.
        Dim pt_total_ac As Integer = 0
        Dim pt_total_inox As Integer = 0
        Dim pt_total_aleado As Integer = 0
        For Each rwval In dt_pt_total.Rows
            If IsDBNull(rwval("A/C")) = False Then
                pt_total_ac = rwval("A/C")
            End If
            If IsDBNull(rwval("INOX")) = False Then
                pt_total_inox = rwval("INOX")
            End If
            If IsDBNull(rwval("ALEADO")) = False Then
                pt_total_aleado = rwval("ALEADO")
            End If
        Next

        Dim dt_pt_total_hash As New Hashtable
        dt_pt_total_hash.Add(2, pt_total_ac)
        dt_pt_total_hash.Add(3, pt_total_inox)
        dt_pt_total_hash.Add(4, pt_total_aleado)
        For Col = 2 To 4
            Dim ArrayLista As New Hashtable From {{"col", Col}, {"fila", 1}, {"valor", dt_pt_total_hash(Col)}}
            list_hash.Add(ArrayLista)
        Next

        'CALCULAMOS LOS ISOMETRICOS TOTALES MARCADOS
        Dim dt_pt_marcado As New DataTable

        Dim condicion_filtro_tipo_end As String = ""
        If id_tipo_union <> -1 Then
            condicion_filtro = " AND g.tipo_union = @id_tipo_union "
        End If
        If id_tipo_end <> -1 Then
            condicion_filtro_tipo_end = " AND r.id_end=@id_tipo_end "
        End If

        ' For each required test, estado is chosen in order. It is liberado when r.liberado=1,
        ' marcado when the latest r_i record has no remesa, remesa when it has a remesa but no
        ' informe, and rechazado otherwise. Only the r_i row with the greatest f_crear for that
        ' requirement is joined. HAVING drops rechazado, and DISTINCT keeps each joint and
        ' requirement pair once before counting per material. The \' sequences escape quotes
        ' inside the SQL literal that CONCAT assembles.
        Dim Str_consulta As String = "SET @sql =NULL;
SET @id_isometrico=" & id_isometrico_porcentaje_end & ";
SET @id_tipo_union=" & id_tipo_union & ";
SET @id_tipo_end=" & id_tipo_end & ";
SELECT
	GROUP_CONCAT(
	DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.material = ""', a.material, '"" THEN b.cuenta ELSE NULL END) AS ""', a.material, '""' )) INTO @sql

FROM
	( SELECT DISTINCT id_materiales_porcentaje_end as id, material FROM gstpr_iso_materiales_end ORDER BY id_materiales_porcentaje_end) AS a;

	SET @sql = CONCAT( 'SELECT b.id_isometrico, ',@sql, ' FROM (SELECT s.id_isometrico, COUNT(s.id_union) as cuenta, s.material FROM (SELECT DISTINCT u.id_isometrico, u.id_union, r.id_end_requerido, e1.material, CONCAT(LPAD(e.orden, 2, \'0\'), \'_\', e.cod_end) as cod_end, IF(r.liberado=1, \'liberado\', IF(ISNULL(ri.id_end_remesa), \'marcado\', IF(ISNULL(ri.id_end_informe), \'remesa\', \'rechazado\'))) as estado 
FROM  gstpr_wm_uniones as u
INNER JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union 
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido AND ri.f_crear IN (SELECT MAX(z.f_crear) FROM gstpr_wm_end_requeridos_r_i as z WHERE z.id_end_requerido=r.id_end_requerido)
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union
LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
LEFT JOIN gstpr_iso_materiales_end as e1 on e1.id_materiales_porcentaje_end=m.id_material_end
WHERE r.f_eliminar IS NULL AND u.f_eliminar IS NULL AND ri.f_eliminar IS NULL AND u.id_isometrico = @id_isometrico " & condicion_filtro_tipo_end & condicion_filtro & " 
HAVING estado IN (\'marcado\', \'remesa\', \'liberado\')) as s GROUP BY s.material) as b ');	
-- ejecutamos la consulta
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"
        ' Marked count for row 3 covers every non-rejected state: marcado, remesa and liberado.
        dt_pt_marcado = obje.Consulta_datatable(Str_consulta)

        Dim pt_total_marcado_ac As Integer = 0
        Dim pt_total_marcado_inox As Integer = 0
        Dim pt_total_marcado_aleado As Integer = 0
        For Each rwval In dt_pt_marcado.Rows
            If IsDBNull(rwval("A/C")) = False Then
                pt_total_marcado_ac = rwval("A/C")
            End If
            If IsDBNull(rwval("INOX")) = False Then
                pt_total_marcado_inox = rwval("INOX")
            End If
            If IsDBNull(rwval("ALEADO")) = False Then
                pt_total_marcado_aleado = rwval("ALEADO")
            End If
        Next

        Dim dt_pt_marcado_hash As New Hashtable
        dt_pt_marcado_hash.Add(2, pt_total_marcado_ac)
        dt_pt_marcado_hash.Add(3, pt_total_marcado_inox)
        dt_pt_marcado_hash.Add(4, pt_total_marcado_aleado)
        For Col = 2 To 4
            Dim ArrayLista As New Hashtable From {{"col", Col}, {"fila", 3}, {"valor", dt_pt_marcado_hash(Col)}}
            list_hash.Add(ArrayLista)
        Next


        'CALCULAMOS LOS PORCENTAJES MARCADOS
        Dim Porcentaje_marcado As New Hashtable
        ' Example: 7 marked of 9 total gives 0.777…, rounded to 0.78, then 78. Integer / yields a
        ' Double, so when the total is 0 the eagerly evaluated division gives NaN or Infinity
        ' instead of throwing, and IIf picks 0. Math.Round uses midpoint-to-even rounding.
        Porcentaje_marcado.Add(2, Math.Round(IIf(pt_total_ac = 0, 0, pt_total_marcado_ac / pt_total_ac), 2) * 100)
        Porcentaje_marcado.Add(3, Math.Round(IIf(pt_total_inox = 0, 0, pt_total_marcado_inox / pt_total_inox), 2) * 100)
        Porcentaje_marcado.Add(4, Math.Round(IIf(pt_total_aleado = 0, 0, pt_total_marcado_aleado / pt_total_aleado), 2) * 100)

        ' Alias of the same Hashtable, not a copy; it is safe only because Porcentaje_marcado is
        ' replaced with a new instance before the next use.
        Dim dt_pt_total_marcado_per As Hashtable = Porcentaje_marcado
        For Col = 2 To 4
            Dim ArrayLista As New Hashtable From {{"col", Col}, {"fila", 4}, {"valor", dt_pt_total_marcado_per(Col)}}
            list_hash.Add(ArrayLista)
        Next


        'CALCULAMOS LOS ISOMETRICOS TOTALES RECIBIDOS
        Dim dt_pt_remesa As New DataTable

        ' Reuses the marked query by replacing its HAVING text, so the search string must match
        ' Str_consulta exactly. If the two drift apart, Replace changes nothing and row 5 silently
        ' repeats the marked figures.
        dt_pt_remesa = obje.Consulta_datatable(Str_consulta.ToString.Replace("HAVING estado IN (\'marcado\', \'remesa\', \'liberado\')", "HAVING estado IN (\'remesa\', \'liberado\')"))

        Dim pt_total_remesa_ac As Integer = 0
        Dim pt_total_remesa_inox As Integer = 0
        Dim pt_total_remesa_aleado As Integer = 0

        For Each rwval In dt_pt_remesa.Rows
            If IsDBNull(rwval("A/C")) = False Then
                pt_total_remesa_ac = rwval("A/C")
            End If
            If IsDBNull(rwval("INOX")) = False Then
                pt_total_remesa_inox = rwval("INOX")
            End If
            If IsDBNull(rwval("ALEADO")) = False Then
                pt_total_remesa_aleado = rwval("ALEADO")
            End If
        Next

        'CALCULAMOS LOS PORCENTAJES RECIBIDOS
        Porcentaje_marcado = New Hashtable
        ' A fresh Hashtable is required because Add throws on an existing key. The denominators
        ' remain the joint totals from row 1.
        Porcentaje_marcado.Add(2, Math.Round(IIf(pt_total_ac = 0, 0, pt_total_remesa_ac / pt_total_ac), 2) * 100)
        Porcentaje_marcado.Add(3, Math.Round(IIf(pt_total_inox = 0, 0, pt_total_remesa_inox / pt_total_inox), 2) * 100)
        Porcentaje_marcado.Add(4, Math.Round(IIf(pt_total_aleado = 0, 0, pt_total_remesa_aleado / pt_total_aleado), 2) * 100)

        Dim dt_pt_total_remesa As Hashtable = Porcentaje_marcado
        For Col = 2 To 4
            Dim ArrayLista As New Hashtable From {{"col", Col}, {"fila", 5}, {"valor", dt_pt_total_remesa(Col)}}
            list_hash.Add(ArrayLista)
        Next

        'CALCULAMOS LOS ISOMETRICOS TOTALES LIBERADOS

        Dim dt_pt_liberado As New DataTable

        ' Narrows the same query to liberado only. Since the three state sets are nested over the
        ' same denominator, row 6 never exceeds row 5, and row 5 never exceeds row 4.
        dt_pt_liberado = obje.Consulta_datatable(Str_consulta.ToString.Replace("HAVING estado IN (\'marcado\', \'remesa\', \'liberado\')", "HAVING estado IN (\'liberado\')"))

        Dim pt_total_liberado_ac As Integer = 0
        Dim pt_total_liberado_inox As Integer = 0
        Dim pt_total_liberado_aleado As Integer = 0

        For Each rwval In dt_pt_liberado.Rows
            If IsDBNull(rwval("A/C")) = False Then
                pt_total_liberado_ac = rwval("A/C")
            End If
            If IsDBNull(rwval("INOX")) = False Then
                pt_total_liberado_inox = rwval("INOX")
            End If
            If IsDBNull(rwval("ALEADO")) = False Then
                pt_total_liberado_aleado = rwval("ALEADO")
            End If
        Next

        'CALCULAMOS LOS PORCENTAJES LIBERADOS
        Porcentaje_marcado = New Hashtable
        Porcentaje_marcado.Add(2, Math.Round(IIf(pt_total_ac = 0, 0, pt_total_liberado_ac / pt_total_ac), 2) * 100)
        Porcentaje_marcado.Add(3, Math.Round(IIf(pt_total_inox = 0, 0, pt_total_liberado_inox / pt_total_inox), 2) * 100)
        Porcentaje_marcado.Add(4, Math.Round(IIf(pt_total_aleado = 0, 0, pt_total_liberado_aleado / pt_total_aleado), 2) * 100)

        Dim dt_pt_total_liberado As Hashtable = Porcentaje_marcado
        For Col = 2 To 4
            Dim ArrayLista As New Hashtable From {{"col", Col}, {"fila", 6}, {"valor", dt_pt_total_liberado(Col)}}
            list_hash.Add(ArrayLista)
        Next


        ' GetControlFromPosition takes column first, then row. Each addressed cell must hold a
        ' TextBox, or the assignment to txb_ensayo fails.
        For Each str As Hashtable In list_hash
            Dim hsh_textbox As New Hashtable
            hsh_textbox = str
            Dim txb_ensayo As New TextBox
            txb_ensayo = tablero_end.GetControlFromPosition(hsh_textbox("col"), hsh_textbox("fila"))
            If IsDBNull(hsh_textbox("valor")) = True Or IsError(hsh_textbox("valor")) Then txb_ensayo.Text = 0
            txb_ensayo.TextAlign = HorizontalAlignment.Center
            txb_ensayo.Text = hsh_textbox("valor").ToString
        Next
        ' uniones_sin_material counts the isometric's live joints whose general characteristics
        ' have no material, including joints with no characteristics row at all because of the
        ' LEFT JOIN. Integer.Parse needs the query to return a numeric string.
        If Integer.Parse(uniones_sin_material) > 0 Then
            tablero_end.GetControlFromPosition(0, 7).Text = "El isométrico contiene " & uniones_sin_material & " uniones sin material definido"
        Else
            tablero_end.GetControlFromPosition(0, 7).Text = ""
        End If
        ' OrangeRed marks that row 2 comes from the generic or default percentages rather than
        ' ones stored for this test and union type.
        If es_igual_porcentaje_initial = True Then
            tablero_end.GetControlFromPosition(0, 0).BackColor = Color.OrangeRed
            tablero_end.GetControlFromPosition(1, 0).BackColor = Color.OrangeRed
        Else
            tablero_end.GetControlFromPosition(0, 0).BackColor = Color.Aquamarine
            tablero_end.GetControlFromPosition(1, 0).BackColor = Color.Aquamarine
        End If
        If btt_tipo_union.Text <> "" Then
            ' Shows the second space-separated word of the button text, so the text must contain a
            ' space. AccessibleName keeps the parsed id for later reads.
            tablero_end.GetControlFromPosition(0, 0).Text = btt_tipo_union.Text.Split(" ")(1)
            tablero_end.GetControlFromPosition(0, 0).AccessibleName = obje.id_dato(btt_tipo_union.Text)
        Else
            tablero_end.GetControlFromPosition(0, 0).Text = ""
            tablero_end.GetControlFromPosition(0, 0).AccessibleName = "-1"
        End If
        If btt_tipo_end.Text <> "" Then
            tablero_end.GetControlFromPosition(1, 0).Text = btt_tipo_end.Text.Split(" ")(1)
            tablero_end.GetControlFromPosition(1, 0).AccessibleName = obje.id_dato(btt_tipo_end.Text)
        Else
            ' With no test-type button selected, the cell shows "RxATT" and stores "-1" as its
            ' AccessibleName.
            tablero_end.GetControlFromPosition(1, 0).Text = "RxATT"
            tablero_end.GetControlFromPosition(1, 0).AccessibleName = "-1"
        End If
    End Sub
End Class
