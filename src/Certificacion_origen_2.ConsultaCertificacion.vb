' Loads a chosen certification revision into the form and builds the SQL that lists price-list
' lines with their certified and executed figures. The selection is read from the form itself: in
' each button panel the pressed button has AccessibleDescription "1", and ids come from button
' text through Funciones.id_dato. seleccionar_revision fills the revision labels and the
' save-button state, then calls cargar_datos_proyecto. consulta_certificacion reads the selected
' revision, contract unit and chapter and returns a script that sets @id_asunto and then runs one
' SELECT. Both methods write the shared fields vista and activar_guardar, and the limpiar routines
' clear the selections those methods read.
Imports CapaDatos.ConexionDatos
Imports CapaNegocio
Imports JalnoVio.NUCLEO

Partial Public Class Certificacion_origen_2
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handler for a revision button whose text carries the revision id. It shows the revision's
    ''' number, state, date and remarks, then decides from the selected contract unit and the state
    ''' text whether saving is allowed.
    ''' </summary>
    Private Sub seleccionar_revision(sender As Object, e As EventArgs)
        Dim f As New Funciones(id_asunto_, _auth_id, id_cliente_)

        Dim boton As Button = sender
        'cargar datos generales
        Dim id_cert_revision As Integer = f.id_dato(boton.Text)
        Dim dt_rev As New DataTable
        ' The LEFT JOINs keep the revision even when it has no live state row; estado then comes
        ' back as DBNull and is shown as empty text. LIMIT 1 keeps a single row when several live
        ' states exist.
        dt_rev = f.Consulta_datatable("SELECT r.*, e.cod_cert_tipo_estado as estado
		FROM DodoM_certificacion_revisiones as r 
        LEFT JOIN DodoM_certificacion_estados t on t.id_cert_revision=r.id_cert_revision AND t.f_eliminar IS NULL
        LEFT JOIN DodoM_certificacion_tipos_estados e on e.id_cert_tipo_estado=t.id_cert_tipo_estado
		WHERE r.id_cert_revision = " & id_cert_revision & " AND r.f_eliminar IS NULL LIMIT 1")

        Dim num, estado_id, f_rev, obs As String
        num = ""
        estado_id = ""
        f_rev = ""
        obs = ""
        ' An id that matches no live revision stops here, leaving the labels and the save button
        ' as they were.
        If dt_rev.Rows.Count = 0 Then
            MsgBox("No hay datos. Proceso cancelado")
            Exit Sub
        Else
            ' With LIMIT 1 the loop runs at most once, so the labels receive that single row's
            ' values.
            For Each fila_rev As Object In dt_rev.Rows
                num = fila_rev("numero")
                estado_id = IIf(IsDBNull(fila_rev("estado")) = True, "", fila_rev("estado"))
                f_rev = fila_rev("f_rev")
                obs = IIf(IsDBNull(fila_rev("observaciones")) = True, "", fila_rev("observaciones"))
            Next
        End If
        lb_revison.Text = " REV. " & num

        lb_estado_rev.Text = estado_id
        ' f_rev is a String, so this assignment depends on implicit conversion of the stored date
        ' text to a Date.
        dtp_f_revision.Value = f_rev
        tb_observ_revision.Text = obs
        ' consultar unidad de contrato
        Dim tlp_unidad_contrato As New TableLayoutPanel
        ' Only the panel named tlp_unidad is used; if there is none, the empty new panel yields no
        ' buttons and activar_guardar keeps its earlier value.
        For Each elemento In f.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato)
            If elemento.Name = "tlp_unidad" Then
                tlp_unidad_contrato = elemento
                Exit For
            End If
        Next
        vista = True
        For Each c_elemento In f.ObtenerControles(Of Button)(tlp_unidad_contrato)
            Dim boton_ As New Button
            boton_ = c_elemento
            ' AccessibleDescription holds the selection flag as text, and "1" marks the pressed
            ' button; the comparison with 1 relies on implicit conversion.
            If boton_.AccessibleDescription = 1 Then
                Dim id_uc As Integer = f.id_dato(boton_.Text)
                ' A unit id of -1 stands for all units, so the save flag is left untouched.
                If id_uc = -1 Then
                    'consulta todo con id_uni = -1 
                    Exit For
                Else
                    ' Saving is enabled only when a specific unit is selected and the state text
                    ' is exactly "Abierta".
                    If lb_estado_rev.Text = "Abierta" Then
                        activar_guardar = True
                        Exit For
                    Else
                        activar_guardar = False
                        Exit For
                    End If
                End If
            End If
        Next

        If activar_guardar = True Then
            bt_guardar_revision.Enabled = True
        Else
            bt_guardar_revision.Enabled = False
        End If

        ' The reload runs after the save flag is set, with vista already True.
        cargar_datos_proyecto()

    End Sub

    ''' <summary>
    ''' Builds the query without running it. An id_preciario of -1 lists every price line; any other
    ''' value limits the result to that line and adds the contract unit to the grouping.
    ''' </summary>
    Public Function consulta_certificacion(id_preciario As Integer) As String
        Dim f As New Funciones(id_asunto_, _auth_id, id_cliente_)
        Dim nombre_asunto As String = f.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & id_asunto_, "asunto")
        ' The text box gives the certification that is compared with the newest one. The revision
        ' whose lines are read comes from the selected button further down.
        Dim id_cert_revision_seleccion As Integer = f.id_dato(tb_certificaciones.Text)
        Dim id_cert_revision_menos1 As Integer = -1

        Dim is_cert_menos1 As Boolean = False

        ' An empty label means there is no previous revision, so is_cert_menos1 stays False and
        ' the wrapping query is not built.
        If lb_cert_menos1.Text.Length > 0 Then
            is_cert_menos1 = True
            id_cert_revision_menos1 = f.id_dato(lb_cert_menos1.Text)
        End If
        Dim id_cert_revision As Integer = -1
        Dim tlp_botones_certificaciones As New TableLayoutPanel
        ' The first TableLayoutPanel in gb_botones is taken, whatever its name.
        For Each c_elemento In f.ObtenerControles(Of TableLayoutPanel)(gb_botones)
            tlp_botones_certificaciones = c_elemento
            Exit For
        Next

        For Each c_elemento In f.ObtenerControles(Of Button)(tlp_botones_certificaciones)
            Dim boton_estado As New Button
            boton_estado = c_elemento
            If boton_estado.AccessibleDescription = 1 Then
                id_cert_revision = f.id_dato(boton_estado.Text)
                Exit For
            End If
        Next
        Dim id_contrato_cliente As Integer = -1
        id_contrato_cliente = f.Consulta_string("SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & id_asunto_ & ";", "id_contrato_cliente")

        ' estado holds the state type id as text; type id 1 is the value that enables saving
        ' further down.
        Dim estado As String = f.Consulta_string("SELECT id_cert_tipo_estado FROM DodoM_certificacion_estados WHERE f_eliminar IS NULL AND id_cert_revision = " & id_cert_revision & "", "id_cert_tipo_estado")
        ' This is the contract's highest live certification id. When it equals the selected one,
        ' the selection counts as the latest certification.
        Dim id_cert_origen As String = f.Consulta_string("SELECT MAX(id_certificacion) as id_certificacion FROM DodoM_certificacion_a_origen WHERE f_eliminar IS NULL AND id_contrato_cliente = " & id_contrato_cliente & "", "id_certificacion")
        ' This holds a count, not an id; any value other than "0" means the revision already has
        ' saved lines.
        Dim id_ultima_cert_lineas_segun_rev As String = f.Consulta_string("SELECT COUNT(id_cert_linea) as cuenta FROM DodoM_certificacion_lineas WHERE f_eliminar IS NULL AND id_cert_revision = " & id_cert_revision & "", "cuenta")
        Dim sql_preciarios As String
        sql_preciarios = ""

        Dim sql_cert_lineas_add As String = ""
        Dim sql_ejecuado_cert_lineas_add As String = ""
        Dim add_unit_conr_2_ As String = ""
        Dim add_unit_conr_3_ As String = ""
        ' When id_preciario is -1 all four fragments stay empty, so grouping stays per price line
        ' only.
        If id_preciario <> -1 Then
            sql_preciarios = " AND p.id_preciario = " & id_preciario
            sql_cert_lineas_add = ", p.id_contrato_unidad "
            sql_ejecuado_cert_lineas_add = ", e.id_contrato_unidad "
            add_unit_conr_2_ = ", l.id_contrato_unidad "
        End If
        Dim is_ult_cert As Boolean = False
        ' An Integer is compared with a String here through implicit numeric conversion.
        If id_cert_revision_seleccion = id_cert_origen Then
            is_ult_cert = True
        End If
        Dim is_datos_rev As Boolean = False
        If id_ultima_cert_lineas_segun_rev <> "0" Then
            is_datos_rev = True
            'VIENEN DATOS CERTIFICACIONES ANTERIORES (JSON)
        End If
        Dim tlp_unidad_contrato As New TableLayoutPanel
        For Each elemento In f.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato)
            If elemento.Name = "tlp_unidad" Then
                tlp_unidad_contrato = elemento
                Exit For
            End If
        Next
        Dim id_unidad_contrato As Integer = -1
        ' vista becomes True only if some unit button is selected.
        vista = False
        For Each c_elemento In f.ObtenerControles(Of Button)(tlp_unidad_contrato)
            Dim boton_uni_c As New Button
            boton_uni_c = c_elemento
            If boton_uni_c.AccessibleDescription = 1 Then
                vista = True
                id_unidad_contrato = f.id_dato(boton_uni_c.Text)
                If id_unidad_contrato = -1 Then
                    'consulta todo con id_uni = -1 
                    Exit For
                Else
                    If lb_estado_rev.Text <> "Abierta" Then
                        activar_guardar = False
                        Exit For
                    Else
                        activar_guardar = True
                        Exit For
                    End If
                End If
            End If
        Next

        Dim capitulo As String = ""
        ' tlp_unidad_contrato is reused for the chapter panel. The loop below reads whichever
        ' panel this assignment leaves in it.
        For Each elemento In f.ObtenerControles(Of TableLayoutPanel)(gb_capitulos)
            If elemento.Name = "tlp_capitulos" Then
                tlp_unidad_contrato = elemento
                Exit For
            End If
        Next
        For Each c_elemento In f.ObtenerControles(Of Button)(tlp_unidad_contrato)
            Dim boton_uni_c As New Button
            boton_uni_c = c_elemento
            If boton_uni_c.AccessibleDescription = 1 Then
                ' Drops the first three characters of the chapter button's text; text shorter than
                ' three characters throws.
                capitulo = boton_uni_c.Text.Substring(3)
                Exit For
            End If
        Next

        ' Each entry is copied back into the local it came from, so the values pass through
        ' unchanged. A new key needs its own ElseIf branch, or it is ignored.
        Dim list_datos As IDictionaryEnumerator = New Hashtable From {
            {"id_unidad_contrato", id_unidad_contrato},
            {"capitulo", capitulo},
            {"nombre_asunto", nombre_asunto},
            {"id_certificacion_seleccionada", id_cert_revision_seleccion},
            {"id_cert_revision_menos1", id_cert_revision_menos1},
            {"id_cert_revision", id_cert_revision},
            {"estado", estado},
            {"is_ult_cert", is_ult_cert},
            {"is_datos_rev", is_datos_rev},
            {"is_cert_menos1", is_cert_menos1}
        }.GetEnumerator
        While list_datos.MoveNext
            Dim par As DictionaryEntry
            par = DirectCast(list_datos.Current, DictionaryEntry)
            If par.Key = "id_unidad_contrato" Then
                id_unidad_contrato = par.Value
            ElseIf par.Key = "id_certificacion_seleccionada" Then
                id_cert_revision_seleccion = par.Value
            ElseIf par.Key = "capitulo" Then
                capitulo = par.Value
            ElseIf par.Key = "id_cert_revision_menos1" Then
                id_cert_revision_menos1 = par.Value
            ElseIf par.Key = "id_cert_revision" Then
                id_cert_revision = par.Value
            ElseIf par.Key = "nombre_asunto" Then
                nombre_asunto = par.Value
            ElseIf par.Key = "is_ult_cert" Then
                is_ult_cert = par.Value
            ElseIf par.Key = "is_datos_rev" Then
                is_datos_rev = par.Value
            ElseIf par.Key = "is_cert_menos1" Then
                is_cert_menos1 = par.Value
            ElseIf par.Key = "estado" Then
                estado = par.Value
            End If
        End While


        Dim id_cont_uni_c As String = ""
        Dim sql_unidad_contrato As String = ""
        Dim sql_conidciones As String = ""
        Dim cert_pref_origen As String = ""
        Dim add_unit_conr_ As String = ""
        vista = False
        ' A unit of -1 leaves every filter fragment empty, so all units are included. A specific
        ' unit filters the executed-work view here and the certification lines later, through the
        ' "e." prefix being swapped.
        If id_unidad_contrato <> -1 Then
            vista = True
            id_cont_uni_c = " AND e.id_contrato_unidad = " & id_unidad_contrato
            sql_unidad_contrato = " AND l1.id_contrato_unidad=p.id_contrato_unidad "
            ' In this method saving depends on the state type id, not on the label text.
            If estado = 1 Then
                activar_guardar = True
            Else
                activar_guardar = False
            End If
        End If

        If is_cert_menos1 = True Then
            ' When a previous revision exists, the main query becomes derived table p and this
            ' outer select adds that revision's figures. porc_c is the quantity-weighted mean: 10
            ' units at 50 and 30 at 100 give (500+3000)/40 = 87.5. importe_certificado is then 40
            ' × 87.5 / 100 × unit price, which is 420 at a price of 12. Porc_Manual takes the
            ' previous percentage when the current Porc_Avance is lower.
            cert_pref_origen = " SELECT 
p.id_cert_linea
, p.id_contrato_unidad
, p.id_preciario
, p.capitulo
, p.linea
, p.descripcion
, p.precio_unitario
, p.unidad_medida
, p.UD_estimado
, p.Total_estimado
, p.UD 
-- , IF(IFNULL(p.UD_Manual, 0) < IFNULL(ROUND(sum(l1.cantidad_m), 2), ''), IFNULL(ROUND(sum(l1.cantidad_m), 2), ''), p.UD_Manual) as UD_Manual
, p.UD_Manual
, p.Porc_Avance
, IF(IFNULL(p.Porc_Avance, 0) < IFNULL(ROUND(sum(l1.cantidad_m * l1.porcentaje_m)/sum(l1.cantidad_m), 2), ''), IFNULL(ROUND(sum(l1.cantidad_m * l1.porcentaje_m)/sum(l1.cantidad_m), 2), ''), p.Porc_Manual) as Porc_Manual
, p.ejecutado_actual 
, IFNULL(ROUND(sum(l1.cantidad_m), 2), '') as UD_c
, IFNULL(ROUND(sum(l1.cantidad_m * l1.porcentaje_m)/sum(l1.cantidad_m), 2), '') as porc_c
, IFNULL(ROUND(sum(l1.cantidad_m), 2), '') * IFNULL(ROUND(sum(l1.cantidad_m * l1.porcentaje_m)/sum(l1.cantidad_m), 2), '')  / 100 * p.precio_unitario as importe_certificado
, NULL as UD_a
, NULL as porc_a
, NULL as importe_a_certificar 
FROM ( "
            ' Closes the parenthesis opened at the end of cert_pref_origen. It is appended after
            ' the main ORDER BY, so both fragments must be used together, and the emptiness check
            ' after the branches clears them as a pair.
            add_unit_conr_ = " ) as p 
LEFT JOIN DodoM_certificacion_lineas as l1 on l1.id_preciario=p.id_preciario " & sql_unidad_contrato & " AND l1.f_eliminar IS NULL AND l1.id_cert_revision = " & id_cert_revision_menos1 & id_cont_uni_c.Replace("e.", "l1.") & "
GROUP BY p.id_preciario " & sql_cert_lineas_add & "
ORDER BY p.id_preciario "

        End If

        If capitulo <> "" Then
            ' Backslashes and quotes are escaped before the chapter text goes into the string
            ' literal.
            sql_conidciones = " AND p.subcapitulo = '" & capitulo.Replace("\", "\\").Replace("'", "''") & "'"
        End If

        Dim left_unidades_cert As String = ""
        Dim show_php_cert As String = ""

        ' Four cases follow. The latest certification joins the executed-work view, whether or not
        ' saved lines exist. An older one with saved lines uses only those lines. An older one
        ' with no lines gets no extra columns.
        If is_ult_cert = True Then
            'mostrar datos avances segun unidades
            If is_datos_rev = True Then
                ' VIENEN DATOS UNIDAD RENDIMIENTOS, EXCEL ECT...
                If estado = 1 Then
                    ' For 'Pulgadas', UD counts items and the percentage is the executed amount
                    ' over price × count × 100. Other units use a quantity-weighted mean, with
                    ' NULLIF guarding against a zero total: 2 at 50 and 6 at 100 give (100+600)/8
                    ' = 87.5.
                    left_unidades_cert = " LEFT JOIN (SELECT 
e.id_preciario
, e.id_contrato_unidad
, e.unidad_medida
, sum(e.UD_estimado) as UD_estimado
, sum(e.total_ejecutado) as ejecutado
, sum(e.total_estimado) as total_estimado
, IF(e.unidad_medida='Pulgadas', sum(e.cuenta), sum(e.cantidad)) as UD
, IF(e.unidad_medida = 'Pulgadas', ROUND( sum(e.total_ejecutado) / (e.precio_unitario * sum(e.cuenta)) * 100, 2), ROUND( SUM(e.avance_equipo * e.cantidad ) / NULLIF(SUM(e.cantidad), 0), 2)) AS Porc_Avance
FROM vw_gstpr_wm_ejecutado as e
WHERE e.id_asunto=@id_asunto " & id_cont_uni_c & " GROUP BY e.id_preciario, e.id_contrato_unidad ) as e on e.id_preciario=p.id_preciario "

                    ' Figures from the view come first and fall back to saved line values when the
                    ' view has no row. ejecutado_actual is UD × percentage / 100 × price, so 8 ×
                    ' 87.5 / 100 × 20 = 140. UD_Manual is a window sum over all rows of the same
                    ' price line.
                    show_php_cert = " , e.id_contrato_unidad, IFNULL(e.unidad_medida, p.unidad) as unidad_medida
, sum(e.UD_estimado) as UD_estimado
, sum(e.total_estimado) as Total_estimado
, IFNULL(sum(e.UD), l.cantidad) as UD
, ROUND(SUM(l.cantidad_m) OVER (PARTITION BY l.id_preciario), 2) AS UD_Manual
, IFNULL(sum(e.UD * e.Porc_Avance)/sum(e.UD), l.porcentaje) AS Porc_Avance
, IFNULL(ROUND(sum(l.cantidad_m * l.porcentaje_m)/sum(l.cantidad_m), 2), NULL) as Porc_Manual
, IFNULL(sum(e.UD), l.cantidad) * IFNULL(sum(e.UD * e.Porc_Avance)/sum(e.UD), l.porcentaje) / 100 * p.precio_unitario as ejecutado_actual "
                    add_unit_conr_3_ = sql_ejecuado_cert_lineas_add
                Else
                    ' Outside state 1, every figure comes from the saved lines alone.
                    show_php_cert = " , l.id_contrato_unidad, p.unidad as unidad_medida
, IFNULL(ROUND(sum(l.cantidad), 2), NULL) as UD_estimado
, IFNULL(ROUND(sum(l.cantidad) * p.precio_unitario, 2), NULL) as Total_estimado
, IFNULL(ROUND(sum(l.cantidad), 2), NULL) as UD
, ROUND(SUM(l.cantidad_m) OVER (PARTITION BY l.id_preciario), 2) AS UD_Manual
, IFNULL(ROUND(sum(l.cantidad * l.porcentaje)/sum(l.cantidad), 2), NULL) AS Porc_Avance
, IFNULL(ROUND(sum(l.cantidad_m * l.porcentaje_m)/sum(l.cantidad_m), 2), NULL) as Porc_Manual
, IFNULL(ROUND(l.cantidad_m, 2), NULL) * IFNULL(ROUND(sum(l.cantidad_m * l.porcentaje_m)/sum(l.cantidad_m), 2), NULL)  / 100 * p.precio_unitario as ejecutado_actual  "
                End If
                ' This runs after either state branch, so it replaces the value set for state 1
                ' until the join check below restores it.
                add_unit_conr_3_ = add_unit_conr_2_
            Else
                'VIENEN DATOS excel y rendimeitnos, 
                left_unidades_cert = " LEFT JOIN (SELECT 
e.id_preciario
, e.id_contrato_unidad
, e.unidad_medida
, sum(e.UD_estimado) as UD_estimado
, sum(e.total_ejecutado) as ejecutado
, sum(e.total_estimado) as total_estimado
, IF(e.unidad_medida='Pulgadas', sum(e.cuenta), sum(e.cantidad)) as UD
, IF(e.unidad_medida = 'Pulgadas', ROUND( sum(e.total_ejecutado) / (e.precio_unitario * sum(e.cuenta)) * 100, 2), ROUND( SUM(e.avance_equipo * e.cantidad ) / NULLIF(SUM(e.cantidad), 0), 2)) AS Porc_Avance
FROM vw_gstpr_wm_ejecutado as e
WHERE e.id_asunto=@id_asunto " & id_cont_uni_c & " GROUP BY e.id_preciario, e.id_contrato_unidad ) as e on e.id_preciario=p.id_preciario "
                show_php_cert = " , e.id_contrato_unidad, IFNULL(e.unidad_medida, p.unidad) as unidad_medida
, sum(e.UD_estimado) as UD_estimado
, sum(e.total_estimado) as Total_estimado
, IFNULL(sum(e.UD), l.cantidad) as UD
, ROUND(SUM(l.cantidad_m) OVER (PARTITION BY l.id_preciario), 2) AS UD_Manual
, IFNULL(sum(e.UD * e.Porc_Avance)/sum(e.UD), l.porcentaje) AS Porc_Avance
, IFNULL(ROUND(sum(l.cantidad_m * l.porcentaje_m)/sum(l.cantidad_m), 2), NULL) as Porc_Manual
, IFNULL(sum(e.UD), l.cantidad) * IFNULL(sum(e.UD * e.Porc_Avance)/sum(e.UD), l.porcentaje) / 100 * p.precio_unitario as ejecutado_actual "

            End If
            ' Runs after the inner branch, so here the outer GROUP BY gets e.id_contrato_unidad
            ' whenever id_preciario is given and the executed-work join e is present.
            If left_unidades_cert <> "" Then
                add_unit_conr_3_ = sql_ejecuado_cert_lineas_add
            End If
        Else
            ' Both state branches build the same line-based columns and grouping.
            If is_datos_rev = True Then
                If estado <> 1 Then
                    show_php_cert = " , l.id_contrato_unidad, p.unidad as unidad_medida
, IFNULL(ROUND(sum(l.cantidad), 2), NULL) as UD_estimado
, IFNULL(ROUND(sum(l.cantidad) * p.precio_unitario, 2), NULL) as Total_estimado
, IFNULL(ROUND(sum(l.cantidad), 2), NULL) as UD
, ROUND(SUM(l.cantidad_m) OVER (PARTITION BY l.id_preciario), 2) AS UD_Manual
, IFNULL(ROUND(sum(l.cantidad * l.porcentaje)/sum(l.cantidad), 2), NULL) AS Porc_Avance
, IFNULL(ROUND(sum(l.cantidad_m * l.porcentaje_m)/sum(l.cantidad_m), 2), NULL) as Porc_Manual
, IFNULL(ROUND(l.cantidad_m, 2), NULL) * IFNULL(ROUND(sum(l.cantidad_m * l.porcentaje_m)/sum(l.cantidad_m), 2), NULL)  / 100 * p.precio_unitario as ejecutado_actual  "
                    add_unit_conr_3_ = add_unit_conr_2_
                Else
                    show_php_cert = " , l.id_contrato_unidad, p.unidad as unidad_medida
, IFNULL(ROUND(sum(l.cantidad), 2), NULL) as UD_estimado
, IFNULL(ROUND(sum(l.cantidad) * p.precio_unitario, 2), NULL) as Total_estimado
, IFNULL(ROUND(sum(l.cantidad), 2), NULL) as UD
, ROUND(SUM(l.cantidad_m) OVER (PARTITION BY l.id_preciario), 2) AS UD_Manual
, IFNULL(ROUND(sum(l.cantidad * l.porcentaje)/sum(l.cantidad), 2), NULL) AS Porc_Avance
, IFNULL(ROUND(sum(l.cantidad_m * l.porcentaje_m)/sum(l.cantidad_m), 2), NULL) as Porc_Manual
, IFNULL(ROUND(l.cantidad_m, 2), NULL) * IFNULL(ROUND(sum(l.cantidad_m * l.porcentaje_m)/sum(l.cantidad_m), 2), NULL)  / 100 * p.precio_unitario as ejecutado_actual  "
                    add_unit_conr_3_ = add_unit_conr_2_
                End If
            End If
        End If
        ' With no extra columns the wrapper's opening and closing fragments are cleared together,
        ' so the script stays balanced.
        If show_php_cert = "" Then
            cert_pref_origen = ""
            add_unit_conr_ = ""
        End If
        ' The returned text holds two statements, a SET of the session variable and then the
        ' SELECT, so the caller must run them on one connection. The lines subquery reads the
        ' revision from the selected button and switches the unit filter's prefix to "l.".
        Return "SET @id_asunto=" & id_asunto_ & ";
" & cert_pref_origen & "
SELECT 
l.id_cert_linea 
, p.id_preciario 
, p.subcapitulo as capitulo
, p.linea as linea
, p.descripcion as descripcion
, p.precio_unitario as precio_unitario
" & show_php_cert & "
, '' as UD_c
, '' as porc_c
, '' as importe_certificado
, NULL as UD_a
, NULL as porc_a
, NULL as importe_a_certificar
FROM gstpr_prod_preciario as p 
LEFT JOIN (SELECT 
l.id_cert_linea 
, l.id_contrato_unidad 
, l.id_preciario
, SUM(l.cantidad) as cantidad
, SUM(l.cantidad_m) as cantidad_m
, avg(l.porcentaje) as porcentaje
, avg(l.porcentaje_m) as porcentaje_m
FROM DodoM_certificacion_lineas as l WHERE l.f_eliminar IS NULL AND l.id_cert_revision = " & id_cert_revision & " " & id_cont_uni_c.Replace("e.", "l.") & "
GROUP BY l.id_preciario " & add_unit_conr_2_ & ") as l on l.id_preciario=p.id_preciario 
" & left_unidades_cert & " 
WHERE p.id_asunto=@id_asunto " & sql_conidciones & sql_preciarios & " 
GROUP BY p.id_preciario " & add_unit_conr_3_ & "
ORDER BY p.id_preciario" & add_unit_conr_
    End Function
    ''' <summary>
    ''' Clears every unit button's selection flag and colour, then reloads. With nothing selected,
    ''' later queries use unit -1, meaning all units.
    ''' </summary>
    Private Sub limpiar_unidades()
        Dim f As New Funciones(id_asunto_, _auth_id, id_cliente_)
        ' consultar unidad de contrato
        Dim tlp_unidad_contrato As New TableLayoutPanel
        For Each elemento In f.ObtenerControles(Of TableLayoutPanel)(gb_unidad_contrato)
            If elemento.Name = "tlp_unidad" Then
                tlp_unidad_contrato = elemento
                Exit For
            End If
        Next
        For Each c_elemento In f.ObtenerControles(Of Button)(tlp_unidad_contrato)
            Dim boton_ As New Button
            boton_ = c_elemento
            boton_.AccessibleDescription = 0
            boton_.BackColor = SystemColors.Control
        Next
        cargar_datos_proyecto()
    End Sub

    ''' <summary>
    ''' Does the same for the chapter buttons without reloading. The chapter then reads as empty, so
    ''' no chapter filter is added.
    ''' </summary>
    Private Sub limpiar_capitulos()
        Dim f As New Funciones(id_asunto_, _auth_id, id_cliente_)
        'cargar capitulos
        Dim tlp_capitulos As New TableLayoutPanel
        For Each elemento In f.ObtenerControles(Of TableLayoutPanel)(gb_capitulos)
            If elemento.Name = "tlp_capitulos" Then
                tlp_capitulos = elemento
                Exit For
            End If
        Next
        For Each c_elemento In f.ObtenerControles(Of Button)(tlp_capitulos)
            Dim boton_ As New Button
            boton_ = c_elemento
            boton_.AccessibleDescription = 0
            boton_.BackColor = SystemColors.Control
        Next
    End Sub
End Class
