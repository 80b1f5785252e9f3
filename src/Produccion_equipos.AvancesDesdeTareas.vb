' Adds two button handlers and their helpers to the production-equipment form, all driven by what
' is selected on its button grids: a selected button is one whose Tag equals 1, and its id usually
' comes from funcion.id_dato on the button text. One handler marks as deleted the links between
' the selected task and the applied phases of the selected equipment unit and phases. The other
' runs the SQL returned by subconsulta_avances_tareas_fases for the selected contract unit. It
' then inserts or updates equipment-progress rows, but only where the value or date has changed.
' The region FUNCIONES lists the file names of a folder and of its direct subfolders into a
' DataTable.
Partial Public Class Produccion_equipos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds one button's text, font, fore colour, background image with its layout, and text
    ''' alignment as plain fields.
    ''' </summary>
    Private Class EquipoBotonVisualEstado
        Public Text As String
        Public Font As Font
        Public ForeColor As Color
        Public BackgroundImage As Image
        Public BackgroundImageLayout As ImageLayout
        Public TextAlign As ContentAlignment
    End Class

    ''' <summary>
    ''' Groups a TableLayoutPanel with its buttons and per-button lookups: search text, cell
    ''' position and saved visual state, plus a row count in FilasOriginales. Only Apartados starts
    ''' as an empty list; the other collections are Nothing until assigned.
    ''' </summary>
    Private Class EquiposPanelCache
        Public Tlp As TableLayoutPanel
        Public Botones As List(Of Button)
        Public TextoBusqueda As Dictionary(Of Button, String)
        Public Posiciones As Dictionary(Of Button, TableLayoutPanelCellPosition)
        Public FilasOriginales As Integer
        Public Visual As Dictionary(Of Button, EquipoBotonVisualEstado)
        Public Apartados As New List(Of Button)
    End Class
#Region "RELACION FASE APLICADA Y TAREAS"
    ''' <summary>
    ''' Finds the selected task, equipment unit and phases on the form and resolves their applied
    ''' phases. For each applied phase, it soft-deletes the active task link by setting e_eliminar
    ''' and f_eliminar rather than removing rows.
    ''' </summary>
    Private Sub boton_desvincular_tarea_fase_aplicada(sender As Object, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim boton_origen As New Button
        boton_origen = sender

        'obtengo el gb_multifuncional 
        Dim gb_multifuncional As New GroupBox
        ' Containers are located by Name. If one is missing, the empty control created above is
        ' searched instead, so nothing inside it counts as selected.
        For Each c As Control In funcion.ObtenerControles(Of GroupBox)(tlp_produccion_equipos)
            If c.Name = "gb_multifuncional" Then
                gb_multifuncional = c
                Exit For
            End If
        Next

        'obtengo el groupbox con el listado de las tareas del multifuncional
        Dim gb_listado_tareas As New GroupBox
        For Each c As Control In funcion.ObtenerControles(Of GroupBox)(gb_multifuncional)
            If c.Name = "gb_listado_tareas" Then
                gb_listado_tareas = c
                Exit For
            End If
        Next

        'obtengo el tableLayoutPanel del listado de tareas
        Dim tlp_tareas As New TableLayoutPanel
        For Each tlp As Control In funcion.ObtenerControles(Of TableLayoutPanel)(gb_listado_tareas)
            If tlp.Name = "tlp_tareas" Then
                tlp_tareas = tlp
                Exit For
            End If
        Next

        'obtener la tarea seleccionada pra asociar con otra(s) 
        Dim boton_tarea_seleccionada_origen As New Button
        ' Stays -1 when no task button is marked.
        Dim id_tarea_seleccionada As Integer = -1
        For Each c As Control In funcion.ObtenerControles(Of Button)(tlp_tareas)
            ' Tag 1 marks the selected task; only the first one found is used.
            If c.Tag = 1 Then
                boton_tarea_seleccionada_origen = c
                id_tarea_seleccionada = funcion.id_dato(boton_tarea_seleccionada_origen.Text)
                Exit For
            End If
        Next

        'obtener data seleccionada de unidad de contrati especifico
        Dim tlp_unidades_equipos_lista_unidades As New TableLayoutPanel
        Dim lista_id_unidad_equipo As New List(Of String)

        For Each c As Control In funcion.ObtenerControles(Of TableLayoutPanel)(gb_equipos)
            ' The unit list panel inside gb_equipos is recognised by its Tag "BTT", not by its
            ' name.
            If c.Tag = "BTT" Then
                tlp_unidades_equipos_lista_unidades = c
                Exit For
            End If
        Next

        For Each boton As Button In funcion.ObtenerControles(Of Button)(tlp_unidades_equipos_lista_unidades)
            Dim b_u_e As New Button
            b_u_e = boton
            ' Exit For keeps at most one unit id, the first selected button.
            If b_u_e.Tag = 1 Then
                lista_id_unidad_equipo.Add(ObtenerIdUnidadEquipoBoton(b_u_e))
                Exit For
            End If
        Next

        'obtener la fase seleccionada

        Dim tlp_fases_lista_fases As New TableLayoutPanel
        Dim lista_id_fase As New List(Of String)
        For Each c As Control In funcion.ObtenerControles(Of TableLayoutPanel)(gb_fases)
            If c.Name = "tlp_fases" Then
                tlp_fases_lista_fases = c
                Exit For
            End If
        Next

        For Each boton As Button In funcion.ObtenerControles(Of Button)(tlp_fases_lista_fases)
            Dim b_u_e As New Button
            b_u_e = boton
            ' All selected phases are collected, so several phases can be processed in one click.
            If b_u_e.Tag = 1 Then
                lista_id_fase.Add(funcion.id_dato(b_u_e.Text))
            End If
        Next

        ' Stops before any query when no phase or no unit is selected.
        If lista_id_fase.Count = 0 Or lista_id_unidad_equipo.Count = 0 Then
            MsgBox("Faltan datos. Proceso Cancelado")

            Exit Sub
        End If


        'busco el id del id_fase_aplicada de la unidad_equipo DESDE
        Dim dt_id_fase_aplicada As New DataTable
        ' Returns the non-deleted applied phases of the unit for any selected phase. The ids are
        ' joined with commas, so phases 4 and 7 give IN (4,7). The task id is only echoed as a
        ' constant column and is not read afterwards.
        dt_id_fase_aplicada = funcion.Consulta_datatable("SELECT " & "'" & id_tarea_seleccionada & "'" & " as id_tipificado_tareas, id_fase_aplicada FROM DodoM_norravex_fases_aplicadas WHERE f_eliminar IS NULL AND
id_unidad_equipo IN (" & String.Join(",", lista_id_unidad_equipo) & ") AND id_fase_tipo_equipo IN (" & String.Join(",", lista_id_fase) & ");")


        Dim lista_id_fase_aplicada As New List(Of String)
        Dim dataList As New List(Of Hashtable)
        dataList = funcion.crear_list_of_hashtable_desde_datatable(dt_id_fase_aplicada)

        ' Recorremos cada elemento de la lista dataList
        For Each dataItem As Hashtable In dataList
            ' Each row hashtable holds both columns; only the id_fase_aplicada entry is kept.
            For Each id_fase_aplicada As DictionaryEntry In dataItem

                If id_fase_aplicada.Key = "id_fase_aplicada" Then


                    lista_id_fase_aplicada.Add(id_fase_aplicada.Value)

                End If

            Next

        Next

        If lista_id_fase_aplicada.Count = 0 Then
            MsgBox("No hay datos que procesar")
            Exit Sub
        End If

        Dim dt_tareas_fases As New DataTable
        ' Reads the active links between the selected task and those applied phases.
        dt_tareas_fases = funcion.Consulta_datatable("SELECT id_fase_tarea, id_fase_aplicada, id_tipificado_tarea FROM DodoM_tipificado_fase_tarea WHERE f_eliminar IS NULL AND id_tipificado_tarea = " & id_tarea_seleccionada & " AND id_fase_aplicada IN (" & String.Join(",", lista_id_fase_aplicada) & ")")
        Dim lista_id_fase_tarea_eliminar As New List(Of Hashtable)


        ' Each applied phase gets at most one entry: Exit For stops at its first matching link
        ' row, so a second active link for the same task and phase stays untouched on this click.
        For Each dataItem As Hashtable In dataList
            Dim ht As New Hashtable
            For Each fila_tarea In dt_tareas_fases.Rows
                If dataItem("id_fase_aplicada") = fila_tarea("id_fase_aplicada") Then
                    ' Realiza la operación deseada con el valor de la fase aplicada
                    ht.Add("id_fase_tarea", fila_tarea("id_fase_tarea"))
                    ' Stores who deleted and when. The other queries filter on f_eliminar IS NULL,
                    ' so the link disappears from them.
                    ht.Add("e_eliminar", _auth_id)
                    ht.Add("f_eliminar", Now)
                    lista_id_fase_tarea_eliminar.Add(ht)
                    Exit For

                End If
            Next
        Next


        ' When no link matched, nothing is written and no message is shown.
        If lista_id_fase_tarea_eliminar.Count > 0 Then

            Dim dt As New DataTable

            ' Updates each row identified by id_fase_tarea with the remaining keys of its
            ' hashtable; dt is passed empty.
            funcion.update_multiple_tabla(lista_id_fase_tarea_eliminar, "DodoM_tipificado_fase_tarea", "id_fase_tarea", dt)
            MsgBox("Proceso realizado")
        End If

    End Sub
    ''' <summary>
    ''' Computes per-phase progress for the selected contract unit from its tasks, then syncs it
    ''' into DodoM_norravex_avances_equipos. It inserts new phases, updates changed ones and skips
    ''' those whose rounded value and date already match.
    ''' </summary>
    Private Sub guardar_avances_equipo_desde_tareas(sender As Object, e As EventArgs)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim boton_origen As New Button
        boton_origen = sender

        Dim id_contrato_unidad As Integer = -1
        ' The first button with Tag 1 in gb_unidad_contrato gives the contract unit id.
        For Each boton_equipo As Control In funcion.ObtenerControles(Of Button)(gb_unidad_contrato)
            Dim btn_tipo_equipo As New Button
            If boton_equipo.Tag = 1 Then
                btn_tipo_equipo = boton_equipo
                id_contrato_unidad = funcion.id_dato(btn_tipo_equipo.Text)
                Exit For
            End If

        Next

        Dim id_tipo_equipo As Integer = -1
        For Each boton_tipo_equipo As Control In funcion.ObtenerControles(Of Button)(gb_tipos_equipos)
            Dim btn_tipo_equipo As New Button
            If boton_tipo_equipo.Tag = 1 Then
                btn_tipo_equipo = boton_tipo_equipo
                id_tipo_equipo = funcion.id_dato(btn_tipo_equipo.Text)
                Exit For
            End If

        Next

        ' Both the contract unit and the equipment type must be selected.
        If id_contrato_unidad = -1 Or id_tipo_equipo = -1 Then
            MsgBox("No hay datos que procesar")
            Exit Sub

        End If

        ' The SET statements go in the same command text as the query, so @id_contrato_unidad is
        ' defined when the query reads it.
        Dim sql_varables As String = "SET @id_contrato_unidad = " & id_contrato_unidad & "; SET @id_tipo_equipo = " & id_tipo_equipo & "; "

        ' A VB string keeps \' as two characters, and this Replace turns them into plain quotes.
        ' So DATE_FORMAT(t.fecha, \'%d-%m-%Y\') becomes DATE_FORMAT(t.fecha, '%d-%m-%Y').
        Dim sql_consulta_avance As String = subconsulta_avances_tareas_fases.Replace("\'", "'")


        Dim dt_avance_equipo As New DataTable
        dt_avance_equipo = funcion.Consulta_datatable(sql_varables & sql_consulta_avance)

        Dim lista_fases_id As New List(Of String)
        Dim lista_hash_avance_equipo As New List(Of Hashtable)
        For Each dr In dt_avance_equipo.Rows
            ' A null phase progress means none of its tasks produced a value, so the phase is
            ' skipped.
            If Not IsDBNull(dr("avance_fase_aplicada")) Then
                lista_fases_id.Add(dr("id_fase_aplicada"))
                Dim ht_avance_equipo As New Hashtable
                ht_avance_equipo.Add("id_fase_aplicada", dr("id_fase_aplicada"))
                ' The query value is scaled by 100, so 0.455 is stored as 45.5.
                ht_avance_equipo.Add("avance", dr("avance_fase_aplicada") * 100)
                ht_avance_equipo.Add("f_avance", dr("f_avance"))
                lista_hash_avance_equipo.Add(ht_avance_equipo)

            End If

        Next

        If lista_hash_avance_equipo.Count <= 0 Then
            MsgBox("No hay datos que procesar")
            Exit Sub

        End If

        'revisar si estan ingresados los avances del equipo en la tabla avances por equipo
        Dim dt_avance_equipo_revision As New DataTable
        Dim lista_hash_avance_equipo_revision As New List(Of Hashtable)
        ' Loads the existing active progress rows for the phases just computed, to compare
        ' against.
        dt_avance_equipo_revision = funcion.Consulta_datatable("SELECT a.id_fase_aplicada, a.id_avance_equipo, a.avance, a.f_avance FROM DodoM_norravex_avances_equipos AS a WHERE a.f_eliminar IS NULL 
AND a.id_fase_aplicada IN (" & String.Join(",", lista_fases_id) & ") ")

        If dt_avance_equipo_revision.Rows.Count > 0 Then
            For Each dr In dt_avance_equipo_revision.Rows
                Dim ht_avance_equipo_revision As New Hashtable
                ht_avance_equipo_revision.Add("id_fase_aplicada", dr("id_fase_aplicada"))
                ht_avance_equipo_revision.Add("id_avance_equipo", dr("id_avance_equipo"))
                ht_avance_equipo_revision.Add("avance", dr("avance"))
                ht_avance_equipo_revision.Add("f_avance", dr("f_avance"))

                lista_hash_avance_equipo_revision.Add(ht_avance_equipo_revision)

            Next

        End If

        'verificar si requieren update o no
        Dim lista_update_insert As New List(Of Hashtable)
        Dim lista_update As New List(Of Hashtable)
        For Each ht_avance_equipo In lista_hash_avance_equipo
            ' 1 means no stored row exists (insert), 0 means a stored row differs (update), and 2
            ' means the stored row is equal (skip).
            Dim necesita_update As Integer = 1
            Dim ht_avance_para_update_insert As New Hashtable
            ' The hashtable is cloned so that the audit keys and id_avance_equipo added next do
            ' not change the computed entry.
            ht_avance_para_update_insert = ht_avance_equipo.Clone()
            ht_avance_para_update_insert.Add("e_crear", _auth_id)
            ht_avance_para_update_insert.Add("f_crear", Now)

            ' The Exit For at the end of this loop makes it run once, so each computed phase is
            ' classified a single time.
            For Each prop_avance_equipo As DictionaryEntry In ht_avance_equipo
                For Each ht_avance_equipo_revision In lista_hash_avance_equipo_revision
                    If ht_avance_equipo("id_fase_aplicada") = ht_avance_equipo_revision("id_fase_aplicada") Then
                        ht_avance_para_update_insert.Add("id_avance_equipo", ht_avance_equipo_revision("id_avance_equipo"))
                        necesita_update = 0 'marcando en espera que podria tener un cambio
                        ' Both values are rounded to two decimals before comparing: 45.504 and
                        ' 45.5 both give 45.50 and count as equal.
                        Dim avance_nuevo As Decimal = Math.Round(Decimal.Parse(ht_avance_equipo("avance")), 2)
                        Dim avance_actual As Decimal = Math.Round(Decimal.Parse(ht_avance_equipo_revision("avance")), 2)
                        If avance_nuevo = avance_actual And ht_avance_equipo("f_avance") = ht_avance_equipo_revision("f_avance") Then
                            necesita_update = 2
                        End If

                        ' Only the first stored row of a phase is compared.
                        Exit For

                    End If
                Next
                ' Rows marked 2 go to neither list.
                If necesita_update = 0 Then
                    lista_update_insert.Add(ht_avance_para_update_insert)

                ElseIf necesita_update = 1 Then
                    lista_update.Add(ht_avance_para_update_insert)
                End If
                Exit For
            Next
        Next

        If lista_update_insert.Count <> 0 Then
            ' Updates by id_avance_equipo; these rows also carry e_crear and f_crear from above.
            funcion.update_insert_select_multiple_tabla(lista_update_insert, "DodoM_norravex_avances_equipos", "id_avance_equipo")
        End If

        If lista_update.Count <> 0 Then
            funcion.insert_multiple_tabla(lista_update, "DodoM_norravex_avances_equipos")
        End If

        ' Shown even when every phase was unchanged and nothing was written.
        MsgBox("Proceso realizado")

    End Sub

    Function subconsulta_avances_tareas_fases() As String
        Return " SELECT 
a.*
, sum(a.avance_fase_aplicada * a.peso)/sum(a.peso) over w1 as avance_equipo 
FROM (
with t as (SELECT a.id_tipificado_tarea, IFNULL(max(a.fecha), Now()) as fecha, (a.avance_tarea/cuenta) as avance_tarea, a.pulgadas_tarea FROM ( SELECT 
t.id_tipificado_tarea
, max(e.f_estado_fabricacion) over w as fecha
, count(u.id_union) as cuenta
, sum(f.avance_produccion) as avance_tarea
, sum(d.diametro_centesimal) as pulgadas_tarea
FROM DodoM_tipificado_tareas_iso as t
LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=t.id_isometrico
LEFT JOIN gstpr_wm_uniones as u on u.id_isometrico=i.id_isometrico
LEFT JOIN gstpr_wm_datos_estados_union as e on e.id_union=u.id_union
LEFT JOIN gstpr_wm_estados_fabricacion as f on f.id_estado_fabricacion=e.id_estado_fabricacion
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union AND g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=diametro
WHERE u.f_eliminar IS NULL AND u.f_anular IS NULL AND e.f_eliminar IS NULL AND i.f_eliminar IS NULL AND t.f_eliminar IS NULL AND t.id_tipificado_tarea IN (SELECT id_tipificado_tarea FROM DodoM_tipificado_tareas WHERE id_unidad_equipo IN (SELECT id_unidad_equipo FROM DodoM_norravex_unidad_equipo WHERE id_contrato_unidad=@id_contrato_unidad))
GROUP BY t.id_tipificado_tarea
window  w as (PARTITION BY t.id_tipificado_tarea)
ORDER BY t.id_tipificado_tarea) as a GROUP BY a.id_tipificado_tarea ), 
e as (SELECT f.id_unidad_equipo, q.id_equipo, d.id_fase_aplicada, d.id_tipificado_tarea, fe.id_fase, fe.peso
FROM DodoM_tipificado_fase_tarea as d
LEFT JOIN DodoM_norravex_fases_aplicadas as f on f.id_fase_aplicada=d.id_fase_aplicada
LEFT JOIN DodoM_norravex_unidad_equipo as q on q.id_unidad_equipo=f.id_unidad_equipo
LEFT JOIN DodoM_norravex_fases_tipo_equipo as fe on fe.id_fase_tipo_equipo=f.id_fase_tipo_equipo
WHERE d.f_eliminar IS NULL AND
d.id_tipificado_tarea IN (SELECT id_tipificado_tarea FROM DodoM_tipificado_tareas WHERE id_unidad_equipo IN (SELECT id_unidad_equipo FROM DodoM_norravex_unidad_equipo WHERE id_contrato_unidad=@id_contrato_unidad)) GROUP BY f.id_unidad_equipo, d.id_fase_aplicada, d.id_tipificado_tarea 
window  w as (PARTITION BY f.id_unidad_equipo))
SELECT 
q.cod_equipo
, f.cod_fase
, e.id_unidad_equipo
, e.id_tipificado_tarea
, e.id_fase_aplicada
, t.avance_tarea
, DATE_FORMAT(t.fecha, \'%d-%m-%Y\') as f_avance
, t.pulgadas_tarea
, e.peso
, sum(sum(t.avance_tarea * IFNULL(t.pulgadas_tarea,1))/sum(IFNULL(t.pulgadas_tarea,1))) over w as avance_fase_aplicada
FROM e
LEFT JOIN t on t.id_tipificado_tarea=e.id_tipificado_tarea
LEFT JOIN DodoM_norravex_fases as f on f.id_fase=e.id_fase AND f.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_equipos as q on q.id_equipo=e.id_equipo AND q.f_eliminar IS NULL
GROUP BY e.id_fase_aplicada
window w as (PARTITION BY e.id_fase_aplicada)) as a
GROUP BY a.id_unidad_equipo, a.id_fase_aplicada
window w1 as (PARTITION BY a.id_unidad_equipo) "
    End Function
#End Region

#Region "FUNCIONES"
    ''' <summary>
    ''' Returns a table with Ruta and Fichero columns. It lists the files directly in ruta and then
    ''' the files of each immediate subfolder. In every row, Ruta is the folder that holds the file.
    ''' </summary>
    Function RecorrersubCarpeta(ByVal ruta As String) As DataTable
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)

        Dim dt_listado_fichero As New DataTable
        Dim lista_ficheros As New List(Of Hashtable)

        dt_listado_fichero.Columns.Add("Ruta", GetType(String))
        dt_listado_fichero.Columns.Add("Fichero", GetType(String))
        If System.IO.Directory.Exists(ruta) Then
            Dim nombre_fichero() As String = System.IO.Directory.GetFiles(ruta)
            For Each ficheros As String In nombre_fichero
                ' Keeps only the text after the last backslash, so x\y\plano.pdf yields plano.pdf.
                ficheros = ficheros.Split("\")(ficheros.Split("\").Count - 1)
                Dim ht As New Hashtable From {
                    {"Ruta", ruta},
                    {"Fichero", ficheros}
                    }

                lista_ficheros.Add(ht)
            Next
        End If

        For Each ht As Hashtable In lista_ficheros
            Dim row As DataRow

            ' Create new DataRow instances.
            row = dt_listado_fichero.NewRow()

            ' Assign values to DataRow.
            row("Ruta") = ht("Ruta")
            row("Fichero") = ht("Fichero")
            ' Add the row to the DataTable.
            dt_listado_fichero.Rows.Add(row)
        Next

        lista_ficheros = Nothing

        ' Only first-level subfolders are visited. A missing ruta yields an empty array, so the
        ' loop does nothing.
        For Each subcarpeta As String In If(System.IO.Directory.Exists(ruta), System.IO.Directory.GetDirectories(ruta), New String() {})

            ' RecorrerCarpeta does not descend any further, so files two or more levels down are
            ' not listed.
            lista_ficheros = RecorrerCarpeta(subcarpeta)

            For Each ht As Hashtable In lista_ficheros
                Dim row As DataRow

                ' Create new DataRow instances.
                row = dt_listado_fichero.NewRow()

                ' Assign values to DataRow.
                row("Ruta") = ht("Ruta")
                row("Fichero") = ht("Fichero")
                ' Add the row to the DataTable.
                dt_listado_fichero.Rows.Add(row)
            Next

        Next


        ' The columns exist even when the table has no rows.
        Return dt_listado_fichero

    End Function

    ''' <summary>
    ''' Returns one hashtable per file directly inside ruta, holding the folder and the bare file
    ''' name. The list is empty when the folder does not exist.
    ''' </summary>
    Function RecorrerCarpeta(ByVal ruta As String) As List(Of Hashtable)
        Dim funcion As New Funciones(_asunto, _auth_id, _id_cliente)


        Dim lista_ficheros As New List(Of Hashtable)
        If System.IO.Directory.Exists(ruta) Then
            Dim nombre_fichero() As String = System.IO.Directory.GetFiles(ruta)
            For Each ficheros As String In nombre_fichero
                ficheros = ficheros.Split("\")(ficheros.Split("\").Count - 1)
                Dim ht As New Hashtable From {
                    {"Ruta", ruta},
                    {"Fichero", ficheros}
                    }

                lista_ficheros.Add(ht)
            Next
        End If

        Return lista_ficheros
    End Function
#End Region


End Class
