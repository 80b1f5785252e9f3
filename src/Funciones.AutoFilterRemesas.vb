' Helpers on Funciones for grids, data and remesa records. ConvertColumnsToAutoFilter first forces
' the DataGridViewAutoFilter library's language to "es" through reflection, then rebuilds every
' grid column as an autofilter column. Other helpers filter a DataSet by one field, read DataRow
' values and form controls, and insert a remesa header plus four characteristic rows, using the
' instance fields _asunto and _auth_id. The file also builds two SQL strings and computes a
' SHA-256 hex fingerprint of a DataTable's contents.
Imports System.Reflection
Imports System.Globalization
Imports System.Text
Imports System.Security.Cryptography

Partial Public Class Funciones

    ''' <summary>
    ''' Reaches the library's non-public settings and language handler by reflection. Each lookup
    ''' that finds nothing ends the method quietly, and the empty Catch swallows any reflection or
    ''' invocation error, so column conversion goes ahead even if the library's internals differ.
    ''' </summary>
    Private Shared Sub AsegurarIdiomaAutoFilterEspanol()
        Try
            ' The assembly is taken from a public column type so that its internal types can be
            ' found by name.
            Dim asm = GetType(DataGridViewAutoFilter.DataGridViewAutoFilterTextBoxColumn).Assembly
            Dim settingsType = asm.GetType("DataGridViewAutoFilter.Properties.Settings")
            If settingsType Is Nothing Then Return

            ' Default is a static property, so it is read with a Nothing target on the next line.
            Dim defaultProp = settingsType.GetProperty("Default", BindingFlags.Public Or BindingFlags.Static)
            If defaultProp Is Nothing Then Return

            Dim settings = defaultProp.GetValue(Nothing, Nothing)
            If settings Is Nothing Then Return

            Dim langProp = settingsType.GetProperty("Language")
            If langProp Is Nothing Then Return

            ' The comparison ignores case, so "ES" or "es" leaves the setting untouched and skips
            ' Save. A value such as "en", or Nothing (which Convert.ToString turns into an empty
            ' string), is overwritten with "es".
            Dim currentLang = Convert.ToString(langProp.GetValue(settings, Nothing), CultureInfo.InvariantCulture)
            If Not String.Equals(currentLang, "es", StringComparison.OrdinalIgnoreCase) Then
                langProp.SetValue(settings, "es", Nothing)
                ' If no public Save method exists, the null-conditional call is skipped and the
                ' value is only changed on the in-memory settings object.
                Dim save = settingsType.GetMethod("Save", BindingFlags.Public Or BindingFlags.Instance)
                save?.Invoke(settings, Nothing)
            End If

            ' The handler part runs after the setting is written, so CheckUserChoice is invoked
            ' once the language is already "es".
            Dim handlerType = asm.GetType("DataGridViewAutoFilter.LanguageHandler")
            If handlerType Is Nothing Then Return

            Dim handlerField = handlerType.GetField("handler", BindingFlags.Static Or BindingFlags.NonPublic)
            If handlerField Is Nothing Then Return

            Dim handler = handlerField.GetValue(Nothing)
            If handler Is Nothing Then Return

            Dim checkUserChoice = handlerType.GetMethod("CheckUserChoice", BindingFlags.Instance Or BindingFlags.NonPublic)
            checkUserChoice?.Invoke(handler, Nothing)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Only these seven properties carry over to the new columns; any other column setting takes
    ''' the autofilter column's defaults. Column order follows the original collection order.
    ''' </summary>
    Public Sub ConvertColumnsToAutoFilter(dgv As DataGridView)
        ' The language is fixed before any autofilter column is created.
        AsegurarIdiomaAutoFilterEspanol()

        ' The columns are copied to a list first because Clear empties the collection that the
        ' loop reads from.
        Dim listacolumnas = dgv.Columns.Cast(Of DataGridViewColumn)().ToList()
        dgv.Columns.Clear() ' Borramos las columnas antiguas
        For Each columna_antigua In listacolumnas
            Dim columnaNueva As New DataGridViewAutoFilter.DataGridViewAutoFilterTextBoxColumn
            columnaNueva.Name = columna_antigua.Name
            columnaNueva.DataPropertyName = columna_antigua.DataPropertyName
            columnaNueva.HeaderText = columna_antigua.HeaderText
            columnaNueva.Width = columna_antigua.Width
            columnaNueva.DefaultCellStyle = columna_antigua.DefaultCellStyle
            columnaNueva.ReadOnly = columna_antigua.ReadOnly
            columnaNueva.Visible = columna_antigua.Visible
            'agregamos la nueva columna
            dgv.Columns.Add(columnaNueva)
        Next

        ' Ponemos en false esta propiedad para que el renderizado visual no nos lo invalide 
        ' y nos coja el color de cabecera seleccionado
        dgv.EnableHeadersVisualStyles = False
        ' Runs last, once the new columns exist and header visual styles are off.
        ConfigurarResaltadoCabecerasFiltroAutoFilter(dgv, Nothing)
    End Sub

    ' Nos filtra un conjunto de datatables que se encuentra dentro de un dataset por un 
    ' campo que elegimos
    Public Function FiltrarDataSetPorCampo(dsOriginal As DataSet, campo As String, valor As Object) As DataSet
        ' The result always has one table per source table, in the same order.
        Dim dsFiltrado As New DataSet

        For Each tabla As DataTable In dsOriginal.Tables
            If tabla.Columns.Contains(campo) Then
                ' Crear una nueva tabla con la misma estructura de columnas
                Dim tablaFiltrada As DataTable = tabla.Clone()

                ' Filtrar las filas según el valor del campo
                For Each fila As DataRow In tabla.Rows
                    ' Both sides are compared as text, so valor 3 matches cells holding 3 or "3".
                    ' A DBNull cell's text is empty, so it matches only an empty valor. valor must
                    ' not be Nothing, or ToString throws.
                    If fila(campo).ToString = valor.ToString Then
                        tablaFiltrada.ImportRow(fila)
                    End If
                Next

                ' Clone keeps the table name and schema, and ImportRow copies each matching row's
                ' values into it.
                dsFiltrado.Tables.Add(tablaFiltrada)
            Else
                ' Si la tabla no tiene el campo, se copia tal cual
                dsFiltrado.Tables.Add(tabla.Copy())
            End If
        Next

        Return dsFiltrado
    End Function

    ' Ponemos para bloquear la pulsacion de Enter
    Private Sub BloquearIntro(ByVal sender As Object, ByVal e As KeyPressEventArgs)
        ' Keys.Return is character 13; setting Handled stops the control that raised KeyPress from
        ' processing Enter.
        If e.KeyChar = Chr(Keys.Return) Then
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns the first TextBox that ObtenerControles yields for the panel, because the loop
    ''' returns on its first pass, or Nothing when there is none.
    ''' </summary>
    Public Function buscar_tb_en_tlp(tlp As TableLayoutPanel) As TextBox
        Dim txbx As New TextBox

        For Each tb As TextBox In ObtenerControles(Of TextBox)(tlp)
            Return tb
        Next

        Return Nothing

    End Function

    Public Function CheckSiMarcado(contenedor As Control, nombreCheckBox As String) As Boolean
        ' Only direct children of contenedor are checked, not nested controls, and the name must
        ' match exactly.
        For Each ctrl As Control In contenedor.Controls
            If TypeOf ctrl Is CheckBox AndAlso ctrl.Name = nombreCheckBox Then
                Return DirectCast(ctrl, CheckBox).Checked
            End If
        Next
        Return False ' Por defecto no está marcado si no se encuentra
    End Function

    Public Function GetStr(ByVal row As DataRow, ByVal col As String) As String
        ' A null field gives an empty string; any other value gives its ToString text.
        Return If(row.IsNull(col), "", row(col).ToString())
    End Function

    Public Function GetInt(ByVal row As DataRow, ByVal col As String) As Integer
        ' Field(Of Integer?) maps DBNull to Nothing, which GetValueOrDefault turns into 0. A
        ' column holding another type, such as Long or String, makes Field throw
        ' InvalidCastException.
        Return row.Field(Of Integer?)(col).GetValueOrDefault()
    End Function

    Public Function insertar_en_remesas(cod_End_remesa As String, laboratorio As Integer, txt_laboratorio As String, fecha_end As String, ventana As Integer, txt_ventana As String, Optional id_end As Integer = 0, Optional tecnica_rx As String = Nothing, Optional conservarNombreLibre As Boolean = False) As Integer
        Dim fecha As Date
        ' The parsed date, or today when parsing fails, feeds only the code normalization.
        ' Characteristic 87 still stores the raw fecha_end text.
        If Not Date.TryParse(fecha_end, fecha) Then
            fecha = Date.Today
        End If

        ' Genera el código de remesa correspondiente al lote EN CURSO para este laboratorio/mes
        If Not conservarNombreLibre Then
            ' The code passed in is replaced by whatever NormalizarCodRemesaCnd builds from
            ' _asunto, id_end, laboratorio, fecha and tecnica_rx.
            cod_End_remesa = PorcentajeEndMarcajeAcciones.NormalizarCodRemesaCnd(Me, _asunto, cod_End_remesa, id_end, laboratorio, fecha, tecnica_rx)
        Else
            ' The free-name path only trims the code, treating Nothing as empty.
            cod_End_remesa = If(cod_End_remesa, "").Trim()
        End If

        ' Starts at -1 and is overwritten by insert_tabla's return value, which becomes the
        ' id_end_remesa of every characteristic row.
        Dim id_nueva_remesa As Integer = -1

        ' === 1. INSERT EN TABLA REMESAS ===
        Dim dt_remesa As New DataTable
        dt_remesa.Columns.Add("cod_end_remesa")
        dt_remesa.Columns.Add("id_asunto")
        dt_remesa.Columns.Add("e_crear")
        dt_remesa.Columns.Add("f_crear")

        ' The values are positional and follow the column order: code, _asunto, _auth_id, Now.
        dt_remesa.Rows.Add(cod_End_remesa, _asunto, _auth_id, Now)

        ' Ejecutamos el INSERT 
        id_nueva_remesa = insert_tabla(dt_remesa, "gstpr_wm_end_remesas")

        ' === 2. Preparamos el Datatable para los Valores de remesa ===
        Dim dt_valores_remesa As New DataTable
        dt_valores_remesa.Columns.Add("id_end_remesa")
        dt_valores_remesa.Columns.Add("id_caracteristica")
        dt_valores_remesa.Columns.Add("id_valor")
        dt_valores_remesa.Columns.Add("valor")
        dt_valores_remesa.Columns.Add("e_crear")
        dt_valores_remesa.Columns.Add("f_crear")


        ' Each pass clears the table and adds one row, so each insert_tabla call receives exactly
        ' one row: 85 gets the code, 86 the laboratory, 87 the date text and 88 the window.
        For id_caracteristica_r As Integer = 85 To 88
            dt_valores_remesa.Rows.Clear() ' Limpiamos el datatble

            ' por cada una de las caracteristicas que nos interesan recogemos los valores para
            ' su posterior insert
            Select Case id_caracteristica_r
                Case 85
                    ' For 85, id_valor repeats the new remesa id and valor is the final code.
                    Dim id_valor = id_nueva_remesa
                    Dim valor = cod_End_remesa

                    dt_valores_remesa.Rows.Add(id_nueva_remesa, id_caracteristica_r, id_valor, valor, _auth_id, Now)

                    ' Ejecutamos el INSERT
                    insert_tabla(dt_valores_remesa, "gstpr_wm_datos_caracteristicas_end_remesa")
                Case 86
                    Dim id_valor = laboratorio
                    Dim valor = txt_laboratorio

                    dt_valores_remesa.Rows.Add(id_nueva_remesa, id_caracteristica_r, id_valor, valor, _auth_id, Now)
                    ' Ejecutamos el INSERT
                    insert_tabla(dt_valores_remesa, "gstpr_wm_datos_caracteristicas_end_remesa")
                Case 87
                    ' For 87, id_valor is always 0 and valor is the unparsed fecha_end.
                    Dim id_valor = 0
                    Dim valor = fecha_end

                    dt_valores_remesa.Rows.Add(id_nueva_remesa, id_caracteristica_r, id_valor, valor, _auth_id, Now)
                    ' Ejecutamos el INSERT
                    insert_tabla(dt_valores_remesa, "gstpr_wm_datos_caracteristicas_end_remesa")
                Case 88
                    Dim id_valor = ventana
                    Dim valor = txt_ventana

                    dt_valores_remesa.Rows.Add(id_nueva_remesa, id_caracteristica_r, id_valor, valor, _auth_id, Now)
                    'Ejecutamos el INSERT
                    insert_tabla(dt_valores_remesa, "gstpr_wm_datos_caracteristicas_end_remesa")
            End Select

        Next

        ' Returns whatever the header insert gave, or -1 only if that assignment never ran.
        Return id_nueva_remesa
    End Function

    ''' <summary>
    ''' Only builds and returns the SQL text, without running it.
    ''' </summary>
    Public Function consulta_crear_informes_insp_visual(lista_circuitos As List(Of String))
        ' The circuit ids are joined by commas into three IN lists, so the list must be non-empty
        ' for the SQL to be well-formed. linea_completa keeps everything before the last hyphen:
        ' "A-B-C" has two hyphens, so SUBSTRING_INDEX returns "A-B". categoria and material come
        ' from y when present, otherwise from z. cuenta counts unions per isometric, and GROUP BY
        ' gives one row per union.
        Dim str_sql = "SELECT DISTINCT 
c.id_circuito
, c.cod_circuito
, i.id_isometrico
, i.cod_isometrico
, SUBSTRING_INDEX(i.cod_isometrico, '-', 
       LENGTH(i.cod_isometrico) - LENGTH(REPLACE(i.cod_isometrico, '-', ''))
) AS linea_completa
, u.id_union 
, r.id_end_requerido
, ri.id_end_requerido_r_i
, ri.id_end_remesa
, ri.id_end_informe
, ifnull(y.categoria, z.categoria) as categoria
, z.wps
, ifnull(y.material, z.material) as material
, cl.nombre_abreviado
, COUNT(u.id_union) over (PARTITION BY i.id_isometrico) as cuenta
FROM gstpr_wm_uniones as u 
JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico AND i.f_eliminar IS NULL
JOIN gstpr_wm_circuitos as c on c.id_circuito=u.id_circuito and c.f_eliminar IS NULL AND u.id_circuito IN (" & String.Join(",", lista_circuitos) & ")
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL and r.id_end = 1 
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido and ri.f_eliminar IS NULL
LEFT JOIN DodoM_contrato_cliente as cl on cl.id_asunto=i.id_asunto and cl.f_eliminar IS NULL
-- LEFT JOIN gstpr_wm_end_informes as f on f.id_end_informe=ri.id_end_informe and f.f_eliminar IS NULL
LEFT JOIN (SELECT 
DISTINCT 
u.id_union
, c.categoria
, i.material
, w.procedimiento as wps
FROM DodoM_circuitos_datos_pruebas as p
LEFT JOIN DodoM_circuitos_categoria as c on c.id_circ_categoria=p.id_circ_categoria
LEFT JOIN gstpr_wm_uniones as u on u.id_circuito=p.id_circuito and u.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as gu on gu.id_union=u.id_union and gu.f_eliminar IS NULL
LEFT JOIN gstpr_wm_uniones_especificacion as e on e.id_especificacion=gu.cod_especificacion
LEFT JOIN gstpr_iso_material as i on i.id_material=e.id_material
LEFT JOIN DodoM_combinaciones_wps_hash as cw on cw.id_tipo_union=gu.tipo_union and cw.id_especificacion=gu.cod_especificacion and cw.f_eliminar IS NULL
LEFT JOIN gstpr_calidad_wps as w on w.id_wps=cw.id_wps
WHERE p.id_circuito IN (" & String.Join(",", lista_circuitos) & ")) as z on z.id_union=u.id_union
LEFT JOIN (SELECT 
DISTINCT 
u.id_union
, c.categoria
, m.material
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico and i.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_isometrico_generales as gi on gi.id_isometrico=i.id_isometrico and gi.f_eliminar IS NULL
LEFT JOIN gstpr_iso_linea as l on l.id_linea=gi.linea
LEFT JOIN gstpr_iso_linea_copy1 as l1 on l1.id_n_linea=l.id_n_linea
LEFT JOIN DodoM_lineaswm_datos_generales as d on d.id_linea=l1.id_linea
LEFT JOIN DodoM_circuitos_categoria as c on c.id_circ_categoria=d.id_circ_categoria
LEFT JOIN gstpr_wm_uniones_especificacion as e on e.id_especificacion=l1.id_especificacion
LEFT JOIN gstpr_iso_material as m on m.id_material=e.id_material
WHERE u.f_eliminar is null and u.id_circuito IN (" & String.Join(",", lista_circuitos) & ")) as y on y.id_union=u.id_union
WHERE u.f_eliminar IS NULL 
GROUP BY u.id_union
ORDER BY linea_completa, i.id_isometrico;"

        Return str_sql
    End Function

    Public Function obtener_grupo_empleados(id_empleado As Integer) As String

        ' The subquery finds the employee's agrup_ver_partes value, and the outer query lists
        ' every cod_empleado sharing it.
        Dim str_sql = "SELECT cod_empleado FROM DodoM_grupos_empleados WHERE f_eliminar IS NULL AND agrup_ver_partes = (SELECT agrup_ver_partes FROM DodoM_grupos_empleados WHERE f_eliminar IS NULL AND cod_empleado = " & id_empleado & ");"
        Dim dt As New DataTable
        dt = Consulta_datatable(str_sql)

        Dim lista_empleados_grupo As New List(Of String)
        ' The employee's own id is added first, so the result is never empty. An employee without
        ' a group row still yields, for example, "7".
        lista_empleados_grupo.Add(id_empleado)

        For Each row As Object In dt.Rows
            ' Ids are compared as text, so duplicates are dropped: id 7 with group rows 7, 9 and
            ' 12 gives "7,9,12".
            If lista_empleados_grupo.Contains(row("cod_empleado").ToString) = False Then
                lista_empleados_grupo.Add(row("cod_empleado").ToString)
            End If
        Next

        Return String.Join(",", lista_empleados_grupo)

    End Function

    ' Generamos un valor Hash para hacer alguna comparativa ta vez de documentos pdf
    Public Function CalcularHashTabla(dt As DataTable) As String
        ' Each cell's ToString is followed by "|" and each row ends with a newline. A row (1, "a")
        ' becomes "1|a|" plus a newline. The hash therefore changes with row or column order and
        ' with culture-dependent formatting, and a null cell hashes the same as an empty string.
        Dim sb As New StringBuilder
        For Each row As DataRow In dt.Rows
            For Each col As DataColumn In dt.Columns
                sb.Append(row(col).ToString() & "|")
            Next
            sb.Append(Environment.NewLine)
        Next

        Using sha256 As SHA256 = SHA256.Create()
            Dim bytes = Encoding.UTF8.GetBytes(sb.ToString())
            Dim hashBytes = sha256.ComputeHash(bytes)
            Dim hashString As New StringBuilder()
            For i As Integer = 0 To hashBytes.Length - 1
                ' Each of SHA-256's 32 bytes becomes two lowercase hex digits, giving a
                ' 64-character result.
                hashString.Append(hashBytes(i).ToString("x2")) ' 'x2' convierte cada byte a una cadena hexadecimal
            Next
            Return hashString.ToString()
        End Using

    End Function


End Class
