' Builds Excel reports for the project held by the Ensayos form (asunto_). EstadoResumenEnd runs
' one MySQL query that joins each required test with its joint, drawing, unit, welder and batch
' data, then exports the result to a dated workbook. EstadoGeneracionWeldingBook runs four queries
' at once and trims the structure table to key columns. It fills that table from per-joint data
' and from per-test-type hashtable lists, which it also stores in a ContenedorDeListas, and can
' keep only field joints. It then picks a full or reduced Formatos_Excel export by modo. The three
' EstadoSeleccionBotonUnico classes forward a button click to funciones, and ContenedorDeListas
' holds named lists plus the parameters of one welding-book request.
Imports System.Data.SqlClient
Imports MySqlConnector
Imports System.Runtime.InteropServices
Imports DocumentFormat.OpenXml.ExtendedProperties
Imports Renci.SshNet
Imports Renci.SshNet.Sftp

Partial Public Class Ensayos
    Inherits Form

    Partial Friend NotInheritable Class EstadoResumenEnd

        Friend Async Function GenerarExcelResumenEnd() As Task
            ' The r subquery lists live required tests per joint with their report; m pivots batch
            ' characteristic rows into columns with GROUP_CONCAT; d adds joint size, type,
            ' location, schedule and material; p takes one welder per joint through GROUP BY.
            ' End_Remesa.SqlExprItemRequerido("r") inserts an SQL expression written against alias
            ' r.
            dt_resumen_end = Await funciones.Consulta_datatableAsync("SET @id_asunto=" & formulario.asunto_ & ";
SELECT 
-- r.id_union, d.id_isometrico, r.id_end_requerido, r.id_end_requerido_r_i, 
i.asunto, i.cod_unidad, i.cod_isometrico, r.cod_union, d.diametro_pulgadas, d.tipo_union, d.cod_ubicacion, p.weld1 as Soldador, 
d.`schedule`, d.material, m.cod_end_remesa, m.fecha_end, r.cod_end, r.cod_end_informe, r.item FROM
(SELECT 
r.id_union
, u.cod_union
, r.id_end_requerido
, ri.id_end_requerido_r_i
, e.cod_end
, IF(r.liberado=1, 'liberado', IF(ISNULL(ri.id_end_remesa), 'marcado', IF(ISNULL(ri.id_end_informe), 'remesa', 'rechazado'))) as estado
, ri.id_end_remesa
, i.cod_end_informe
, " & End_Remesa.SqlExprItemRequerido("r") & " as item
FROM gstpr_wm_uniones as u 
LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union AND r.f_eliminar IS NULL   
LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end
LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido AND ri.f_eliminar IS NULL -- AND ri.f_crear IN (SELECT MAX(z.f_crear) FROM gstpr_wm_end_requeridos_r_i as z WHERE z.id_end_requerido=r.id_end_requerido ) 
LEFT JOIN gstpr_wm_end_informes as i on i.id_end_informe=ri.id_end_informe and i.f_eliminar IS NULL
WHERE  u.f_eliminar IS NULL AND r.id_end=e.id_end) as r 
LEFT JOIN 
(SELECT r.id_end_remesa
, r.cod_end_remesa
, GROUP_CONCAT(IF(id_caracteristica=86, id_valor, NULL)) as id_laboratorio
, GROUP_CONCAT(if(id_caracteristica=87, valor, NULL)) as fecha_end
, GROUP_CONCAT(if(id_caracteristica=88, id_valor, NULL)) as id_ventana_end 
FROM gstpr_wm_end_remesas as r  
LEFT JOIN gstpr_wm_datos_caracteristicas_end_remesa as c on c.id_end_remesa=r.id_end_remesa AND c.f_eliminar IS NULL WHERE r.f_eliminar IS NULL AND r.id_asunto=@id_asunto GROUP BY id_end_remesa) as m ON m.id_end_remesa=r.id_end_remesa
LEFT JOIN 
(SELECT 
u.id_union
, u.id_isometrico
, d.diametro_pulgadas
, b.cod_ubicacion
, t.tipo_union
, s.`schedule`
, m.material
, ee.cod_estado_fabricacion
FROM gstpr_wm_uniones as u
INNER JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_estados_union as st on st.id_union=u.id_union 
LEFT JOIN gstpr_wm_estados_fabricacion as ee on ee.id_estado_fabricacion=st.id_estado_fabricacion
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union and g.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro
LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion =g.zona_trabajo
LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union
LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.schedule
LEFT JOIN gstpr_iso_material as m on m.id_material=g.material
WHERE u.f_eliminar IS NULL AND st.f_eliminar IS NULL GROUP BY u.id_union) as d on d.id_union=r.id_union
LEFT JOIN 
(SELECT 
a.id_asunto
, i.id_isometrico
, a.asunto
, i.cod_isometrico
, r.revision
, c.id_contrato_unidad
, u.cod_unidad 
FROM gstpr_wm_isometricos as i 
LEFT JOIN gstpr_wm_revision_isometrico as r on r.id_isometrico=i.id_isometrico AND r.f_eliminar IS NULL 
LEFT JOIN asuntos as a on a.id_asunto=i.id_asunto 
LEFT JOIN DodoM_norravex_contrato_unidad as c on c.id_contrato_unidad=i.id_contrato_unidad AND c.f_eliminar IS NULL
LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad AND u.f_eliminar IS NULL
WHERE i.f_eliminar IS NULL AND i.id_asunto=@id_asunto) as i on i.id_isometrico=d.id_isometrico

LEFT JOIN 
(SELECT 
u.id_union
, p.wps
, IFNULL(p.fecha_soldado, p.fecha_embridado) as `date`
, e.cod_soldador as weld1
FROM gstpr_wm_uniones as u
INNER JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union and r.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_produccion_union as p on p.id_union=u.id_union AND p.f_eliminar IS NULL 
LEFT JOIN empleados as e on e.cod_empleado=p.soldador1
WHERE u.f_eliminar IS NULL GROUP BY id_union) as p on p.id_union=r.id_union
WHERE i.id_asunto=@id_asunto and r.cod_end IS NOT NULL;")
            ' The file name carries only the date (yyyy-MM-dd), so two runs on the same day
            ' produce the same path.
            Dim tableName As String = "C:\Solvirel_dodom\Control_Calidad\Informes\Resumen_end_" & Now.ToString("yyyy-MM-dd") & ".xlsx"
            Dim Formatos_Excel_class1 As New Formatos_Excel(formulario.asunto_, formulario._auth_id, formulario.id_cliente_)

            ' ExportarDataTableAExcel returns True on success; either result is reported only
            ' through a message box, and nothing is thrown to the caller.
            If Formatos_Excel_class1.ExportarDataTableAExcel(dt_resumen_end, tableName, "Resumen_END", "End_completo") = True Then
                MsgBox("Proceso terminado")
            Else
                MsgBox("Se ha producido un error.proceso cancelado")
            End If
        End Function
    End Class

    ''' <summary>
    ''' Holds the inputs for one welding-book export plus the progress bar host. It is copied field
    ''' by field through the constructor, and formulario has to be assigned separately.
    ''' </summary>
    Friend NotInheritable Class EstadoGeneracionWeldingBook

        ''' <summary>
        ''' MostrarBarraProgreso places pb_excel in this panel's cell at column 3, row 0.
        ''' </summary>
        Public tlp_weldingbook As TableLayoutPanel
        Public pb_excel As ProgressBar
        Public funciones As Funciones
        ''' <summary>
        ''' Selects the export mode, and with it which one of id_unidad, id_iso or id_circuito is
        ''' read.
        ''' </summary>
        Public modo As Integer
        Public id_unidad As Integer
        Public id_iso As Integer
        Public id_circuito As Integer
        ''' <summary>
        ''' Passed to consulta_weldingbook, so it changes which welding-book rows come back.
        ''' </summary>
        Public solvirel As Boolean
        ''' <summary>
        ''' Receives one hashtable list per test type, keyed by the id_end text, while
        ''' GenerarExcelWeldingBook runs.
        ''' </summary>
        Public contenedor As ContenedorDeListas
        ''' <summary>
        ''' When True, only rows whose Ubicacion is blank, FW or GW are exported.
        ''' </summary>
        Public solo_campo As Boolean
        ''' <summary>
        ''' Appended to the general document name with ":" replaced by "_"; it must not be Nothing,
        ''' or Replace throws.
        ''' </summary>
        Public sufijo As String
        ''' <summary>
        ''' In modes 1 and 3, True produces reduced workbooks per drawing or per circuit instead of
        ''' one full workbook.
        ''' </summary>
        Public individuales As Boolean


        Public formulario As Ensayos

        ''' <summary>
        ''' Copies every field except formulario, which the caller must set afterwards or
        ''' GenerarExcelWeldingBook fails on its first use of it.
        ''' </summary>
        Public Sub New(other As EstadoGeneracionWeldingBook)

            ' With Nothing, every field keeps its default (Nothing, 0 or False).
            If other IsNot Nothing Then

                tlp_weldingbook = other.tlp_weldingbook
                pb_excel = other.pb_excel
                funciones = other.funciones
                modo = other.modo
                id_unidad = other.id_unidad
                id_iso = other.id_iso
                id_circuito = other.id_circuito
                solvirel = other.solvirel
                contenedor = other.contenedor
                solo_campo = other.solo_campo
                sufijo = other.sufijo
                individuales = other.individuales

            End If
        End Sub

        ''' <summary>
        ''' Adds the marquee bar at column 3, row 0 of tlp_weldingbook; QuitarBarraProgreso hides and
        ''' removes it again.
        ''' </summary>
        Friend Sub MostrarBarraProgreso()
            ' The Add overload with column and row places the bar in that TableLayoutPanel cell.
            Me.tlp_weldingbook.Controls.Add(Me.pb_excel, 3, 0)
            Me.pb_excel.Style = ProgressBarStyle.Marquee
            Me.pb_excel.MarqueeAnimationSpeed = 30
            Me.pb_excel.Visible = True
        End Sub

#Region "Funciones asincronas"

        ''' <summary>
        ''' Runs synchronously and blocks the calling thread on Task.WaitAll. It returns True
        ''' whenever it reaches the end, including when modo matches no case. Query or export
        ''' exceptions propagate to the caller.
        ''' </summary>
        Friend Function GenerarExcelWeldingBook() As Boolean


            Dim stopwatch As New Stopwatch()
            stopwatch.Start()
            ' modo selects the export mode handled below: 0 whole project, 1 per contract unit id_unidad,
            ' 2 drawing id_iso, 3 circuit id_circuito.
            Dim taskDataTable As Task(Of DataTable) = funciones.Consulta_datatableAsync(funciones.consulta_estructura_mediciones_proyecto(formulario.asunto_, 1, 1, 0, 0, 1, modo, id_unidad, id_iso, id_circuito))
            Dim taskDatosUniones As Task(Of DataTable) = funciones.Consulta_datatableAsync(funciones.consulta_datos_union_welding_book(formulario.asunto_))
            Dim taskWeldingBook As Task(Of DataTable) = funciones.Consulta_datatableAsync(funciones.consulta_weldingbook(formulario.asunto_, solvirel))
            ' Test types come back in orden_wm order; PrepararColumnasWeldingBook and the loop
            ' below both see them in that order.
            Dim taskEnds As Task(Of DataTable) = funciones.Consulta_datatableAsync("SELECT id_end FROM gstpr_wm_end ORDER BY orden_wm")

            ' Waits for all four queries; if any of them faulted, WaitAll throws an
            ' AggregateException, and no Result is read.
            Task.WaitAll(taskDataTable, taskDatosUniones, taskWeldingBook, taskEnds)

            Dim datatable As DataTable = taskDataTable.Result
            Dim datatable_union As DataTable = taskDatosUniones.Result
            Dim datatable_welding_book As DataTable = taskWeldingBook.Result
            Dim datatable_ends As DataTable = taskEnds.Result
            Dim columnas_needed As New List(Of String) From {"id_union", "UNIDAD", "ISOMETRICO", "cod_union", "revision"}
            ' Only these five columns survive; the rest of the columns are added by
            ' PrepararColumnasWeldingBook.
            Dim datatable_filtrado As DataTable = funciones.FiltrarColumnasDataTable(datatable, columnas_needed)
            Dim listas_columnas_end As New Dictionary(Of Integer, List(Of Hashtable))() 'reside los hashtables por end para completar las columnasEND del datatabe principal

            For Each dr As DataRow In datatable_ends.Rows
                Dim id_end As Integer = CInt(dr("id_end"))
                ' Builds a filter such as "id_end = 5"; a test type with no welding-book rows
                ' still gets an empty list.
                Dim rows_end As DataRow() = datatable_welding_book.Select("id_end = " & CStr(id_end))
                Dim lista_hashtables As New List(Of Hashtable)()


                For Each row_end As DataRow In rows_end
                    lista_hashtables.Add(formulario.crear_hashtable_desde_row(row_end))

                Next


                ' The same List instance goes into contenedor and listas_columnas_end, so a change
                ' made through one is seen through the other. AgregarLista replaces an earlier
                ' list under the same key.
                contenedor.AgregarLista(CStr(id_end), lista_hashtables)


                listas_columnas_end(id_end) = lista_hashtables


            Next

            ' Returns the table with its added columns; the reassignment is required because later
            ' steps read datatable_filtrado.
            datatable_filtrado = formulario.PrepararColumnasWeldingBook(datatable_filtrado, datatable_ends, datatable_union, datatable_welding_book)

            Dim dic_elements_union = New Dictionary(Of Long, Hashtable)

            If datatable_union IsNot Nothing AndAlso datatable_union.Rows.Count > 0 Then
                ' ToDictionary throws ArgumentException on a repeated id_union, so this query must
                ' return one row per joint. CLng throws on a DBNull id_union.
                dic_elements_union = datatable_union.AsEnumerable().
    ToDictionary(Function(r) CLng(r("id_union")),
                 Function(r) formulario.crear_hashtable_desde_row(r))
            End If
            Dim dic_elements_weldingbook = New Dictionary(Of Long, List(Of Hashtable))

            If datatable_welding_book IsNot Nothing AndAlso datatable_welding_book.Rows.Count > 0 Then
                ' One joint can have several welding-book rows; only the first one's WPS, fitter,
                ' weld date and welder are copied below.
                dic_elements_weldingbook = datatable_welding_book.AsEnumerable().
    GroupBy(Function(r) CLng(r("id_union"))).
    ToDictionary(Function(g) g.Key,
                 Function(g) g.Select(Function(rr) formulario.crear_hashtable_desde_row(rr)).ToList())
            End If

            For Each dr As DataRow In datatable_filtrado.Rows

                Dim id_un As Long = CLng(dr("id_union"))

                Dim hashTable_union As Hashtable = Nothing

                ' Copies each joint value whose key matches a column name; keys without a matching
                ' column are ignored.
                If dic_elements_union.TryGetValue(id_un, hashTable_union) Then

                    For Each key As Object In hashTable_union.Keys

                        Dim columnaDestino As String = key.ToString()

                        If datatable_filtrado.Columns.Contains(columnaDestino) Then

                            dr(columnaDestino) = hashTable_union(key)
                        End If
                    Next
                End If
                Dim hashTableListWeldingBook As List(Of Hashtable) = Nothing
                If dic_elements_weldingbook.TryGetValue(id_un, hashTableListWeldingBook) AndAlso hashTableListWeldingBook.Count > 0 Then
                    Dim hashtableWeldingBook As Hashtable = hashTableListWeldingBook(0)
                    ' Runs after the joint copy, so these four fields overwrite any value that the
                    ' joint data wrote to the same columns.
                    For Each campo As String In {"WPS", "TUBERO", "F_SOLDADO", "SOLDADOR1"}
                        If datatable_filtrado.Columns.Contains(campo) AndAlso hashtableWeldingBook.ContainsKey(campo) Then
                            dr(campo) = hashtableWeldingBook(campo)
                        End If
                    Next

                End If

            Next


            For Each kvp As KeyValuePair(Of Integer, List(Of Hashtable)) In listas_columnas_end
                Dim id_end As Integer = kvp.Key
                Dim listaHashtables As List(Of Hashtable) = kvp.Value
                ' Each pass fills one test type's columns by matching id_union; the table is
                ' reassigned because the method returns it.
                datatable_filtrado = funciones.ActualizarDataTableDesdeLista(datatable_filtrado, listaHashtables, "id_union", id_end)
            Next

            ' The dataset holds exactly one table, which is why later checks read Tables(0).
            Dim dataset As New DataSet

            ' With solo_campo set, only rows whose trimmed Ubicacion is blank, "FW" or "GW" are kept. If
            ' the table has no Ubicacion column, nothing is filtered.
            If solo_campo = True Then

                If datatable_filtrado.Columns.Contains("Ubicacion") Then
                    ' Clone copies only the schema; ImportRow then copies the kept rows with their
                    ' values. For example, " FW " trims to "FW" and is kept, DBNull becomes "" and
                    ' is kept, and "SW" is dropped.
                    Dim datatable_plateado As DataTable = datatable_filtrado.Clone()

                    For Each f As DataRow In datatable_filtrado.Rows

                        Dim col_ubi As String = ""

                        If IsDBNull(f("Ubicacion")) = False AndAlso f("Ubicacion") IsNot Nothing Then

                            col_ubi = f("Ubicacion").ToString().Trim()
                        End If

                        If col_ubi = "" OrElse col_ubi = "FW" OrElse col_ubi = "GW" Then

                            datatable_plateado.ImportRow(f)
                        End If
                    Next
                    dataset.Tables.Add(datatable_plateado)

                Else
                    ' Copy gives the dataset its own table, separate from datatable_filtrado.
                    dataset.Tables.Add(datatable_filtrado.Copy())
                End If

            Else
                dataset.Tables.Add(datatable_filtrado.Copy())

            End If
            ' Also stores the project name on the form. Replacing "/" with "-" turns a name such
            ' as "A/B" into "A-B", which keeps a path separator out of the file name.
            formulario.texto_asunto = funciones.Consulta_string("SELECT asunto FROM asuntos WHERE id_asunto = " & formulario.asunto_, "asunto")
            Dim name_document As String = formulario.texto_asunto.Replace("/", "-") & sufijo.Replace(":", "_") & "_Welding_Book_General_Obra_" & Now.ToString("dd-MM-yyyy")
            Dim Formatos_Excel As New Formatos_Excel(formulario.asunto_, formulario._auth_id, formulario.id_cliente_)
            ' A modo outside 0 to 3 matches no case, so nothing is exported.
            Select Case modo
                Case 0
                    Formatos_Excel.excel_welding_book_completo(name_document, dataset)
                Case 1 ' SI lo genera por cada isometrico, debe buscar si es plateado o mecanizado
                    ' Without individuales, mode 1 produces the same single full workbook as mode
                    ' 0.
                    If individuales = False Then
                        Formatos_Excel.excel_welding_book_completo(name_document, dataset)
                    Else
                        Dim datatable_filtrado_contrato_unidad As DataTable
                        ' Lists the non-deleted drawings of contract unit id_unidad.
                        datatable_filtrado_contrato_unidad = funciones.Consulta_datatable("SELECT id_isometrico FROM gstpr_wm_isometricos WHERE f_eliminar IS NULL AND id_contrato_unidad = " & id_unidad & ";")

                        ' Runs one extra query per drawing of contract unit id_unidad; a drawing with no
                        ' rows in the dataset gets no workbook.
                        For Each fila_isom As DataRow In datatable_filtrado_contrato_unidad.Rows
                            Dim cod_isometrico_ = funciones.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & fila_isom("id_isometrico"), "cod_isometrico")
                            Dim name_document_ = formulario.texto_asunto.Replace("/", "-") & "_" & cod_isometrico_ & "_" & Now.ToString("dd-MM-yyyy")
                            ' Keeps the rows whose ISOMETRICO equals this drawing code; the
                            ' workbook name leaves out sufijo.
                            Dim copy_dataSet = funciones.FiltrarDataSetPorCampo(dataset, "ISOMETRICO", cod_isometrico_)
                            If copy_dataSet.Tables(0).Rows.Count > 0 Then
                                ' Mode 1 passes 0 as the last argument of
                                ' excel_welding_book_reducido, while modes 2 and 3 pass 1.
                                Formatos_Excel.excel_welding_book_reducido(name_document_, copy_dataSet, 0)
                            End If


                        Next

                    End If

                Case 2
                    Dim cod_isometrico = funciones.Consulta_string("SELECT cod_isometrico FROM gstpr_wm_isometricos WHERE id_isometrico = " & id_iso, "cod_isometrico")
                    Dim name_document_ = formulario.texto_asunto.Replace("/", "-") & "_" & cod_isometrico & "_" & Now.ToString("dd-MM-yyyy")
                    ' The dataset is exported without a further filter; any limit to drawing id_iso
                    ' comes from the structure query it was passed to.
                    Formatos_Excel.excel_welding_book_reducido(name_document_, dataset, 1)

                Case 3
                    If individuales = False Then
                        Formatos_Excel.excel_welding_book_completo(name_document, dataset)
                    Else
                        Dim cod_circuito = funciones.Consulta_string("SELECT cod_circuito FROM gstpr_wm_circuitos WHERE id_circuito = " & id_circuito, "cod_circuito")
                        Dim name_document_ = formulario.texto_asunto.Replace("/", "-") & "_" & cod_circuito & "_" & Now.ToString("dd-MM-yyyy")
                        ' Keeps the rows whose CIRCUITO equals this circuit code; an empty result
                        ' writes no workbook.
                        Dim copy_dataSet = funciones.FiltrarDataSetPorCampo(dataset, "CIRCUITO", cod_circuito)
                        If copy_dataSet.Tables(0).Rows.Count > 0 Then

                            Formatos_Excel.excel_welding_book_reducido(name_document_, copy_dataSet, 1)
                        End If

                    End If
            End Select
            stopwatch.Stop()

            Return True
        End Function

#End Region


        ''' <summary>
        ''' Reverses MostrarBarraProgreso.
        ''' </summary>
        Friend Sub QuitarBarraProgreso()
            ' Hides the bar before removing it from the panel, so the bar can be added again by
            ' MostrarBarraProgreso.
            Me.pb_excel.Visible = False
            Me.tlp_weldingbook.Controls.Remove(Me.pb_excel)
        End Sub
    End Class

    ''' <summary>
    ''' Wraps funciones so a click handler can be attached to buttons; the copy constructor takes
    ''' only funciones.
    ''' </summary>
    Friend NotInheritable Class EstadoSeleccionBotonUnico1

        Public funciones As Funciones

        Public Sub New(other As EstadoSeleccionBotonUnico1)
            If other IsNot Nothing Then
                funciones = other.funciones
            End If
        End Sub

        Friend Sub SeleccionarBotonUnico(sender As Object, e As EventArgs)
            ' Must be wired to an event that raises MouseEventArgs from a Button, such as
            ' MouseClick; otherwise DirectCast throws InvalidCastException.
            funciones.seleccionar_boton_unico_tlp_gpt(DirectCast(sender, Button), DirectCast(e, MouseEventArgs))
        End Sub
    End Class

    ''' <summary>
    ''' Same behaviour and casting rule as EstadoSeleccionBotonUnico1.
    ''' </summary>
    Friend NotInheritable Class EstadoSeleccionBotonUnico2

        Public funciones As Funciones

        Public Sub New(other As EstadoSeleccionBotonUnico2)
            If other IsNot Nothing Then
                funciones = other.funciones
            End If
        End Sub

        Friend Sub SeleccionarBotonUnico(sender As Object, e As EventArgs)
            funciones.seleccionar_boton_unico_tlp_gpt(DirectCast(sender, Button), DirectCast(e, MouseEventArgs))
        End Sub
    End Class

    ''' <summary>
    ''' Same behaviour and casting rule as EstadoSeleccionBotonUnico1.
    ''' </summary>
    Friend NotInheritable Class EstadoSeleccionBotonUnico3

        Public funciones As Funciones

        Public Sub New(other As EstadoSeleccionBotonUnico3)
            If other IsNot Nothing Then
                funciones = other.funciones
            End If
        End Sub

        Friend Sub SeleccionarBotonUnico(sender As Object, e As EventArgs)
            funciones.seleccionar_boton_unico_tlp_gpt(DirectCast(sender, Button), DirectCast(e, MouseEventArgs))
        End Sub
    End Class
End Class

''' <summary>
''' Holds one list of row hashtables per name; GenerarExcelWeldingBook fills it with one entry per
''' test type.
''' </summary>
Public Class ContenedorDeListas
    ' Diccionario que mapea nombres (strings) con listas de Hashtable
    Private listas As Dictionary(Of String, List(Of Hashtable))

    ' Datos del welding book que se pide (Ensayos.generar_weldingbook / generar_weldingbook_anterior).
    Public f_u As Funciones
    ' Formulario que pide el welding book: Funciones.GenerarWeldingBook usa sus funciones de apoyo desde
    ' el hilo de fondo, sin crear allí otro formulario.
    Public formulario As Ensayos
    Public id_cdu As Integer
    ''' <summary>
    ''' The id fields start at -1, and GenerarWeldingBook receives them as they stand.
    ''' </summary>
    Public id_unidad As Integer = -1
    Public id_isometrico As Integer = -1
    Public id_circuitos As Integer = -1
    Public nombre_unidad As String = ""
    Public imprimir_todos As Boolean
    Public check_isBBBP As Boolean = True
    Public isSOLVIREL As Boolean
    Public dt_data_wb As DataTable
    Public dt_data_peticiones_wb As DataTable
    Public Sufijo_Union As String = ""
    Public id_ISO As Integer = -1
    Public es_Unidades As Boolean
    Public es_Circuitos As Boolean

    ''' <summary>
    ''' Genera el welding book con los datos de este contenedor: id_cdu es el ámbito (0 proyecto,
    ''' 1 unidad, 2 isométrico, 3 circuito), imprimir_todos saca uno por isométrico y check_isBBBP
    ''' deja solo las uniones de campo. Las listas por END quedan en este contenedor.
    ''' </summary>
    Public Sub rellenar_excel_preliminar()
        ' Passes Me, so the called routine can store its per-test lists in this container. The
        ' arguments are positional and must stay in the order of GenerarWeldingBook's parameters.
        f_u.GenerarWeldingBook(id_cdu, id_unidad, id_isometrico, id_circuitos, check_isBBBP, isSOLVIREL, Me, nombre_unidad, imprimir_todos)
    End Sub

    ' Constructor para inicializar el diccionario
    Public Sub New()
        ' After construction listas is never Nothing, so the other methods skip a null check.
        listas = New Dictionary(Of String, List(Of Hashtable))()
    End Sub

    ' Método para agregar o actualizar una lista con un nombre (key de string)
    Public Sub AgregarLista(nombre As String, lista As List(Of Hashtable))
        ' IsNullOrWhiteSpace is also True for Nothing, so a null name raises this
        ' ArgumentException as well.
        If String.IsNullOrWhiteSpace(nombre) Then
            Throw New ArgumentException("El nombre no puede estar vacío.")
        End If

        ' The list is stored by reference, so later changes made by the caller show up through
        ' ObtenerLista.
        listas(nombre) = lista ' Si ya existe, se sobrescribe la lista asociada al nombre
    End Sub

    ' Método para recuperar la lista de Hashtable asociada a un nombre
    Public Function ObtenerLista(nombre As String) As List(Of Hashtable)
        ' Returns Nothing for an unknown name; a Nothing name makes ContainsKey throw
        ' ArgumentNullException.
        If listas.ContainsKey(nombre) Then
            Return listas(nombre) ' Devuelve la lista si está mapeada con el nombre
        Else
            Return Nothing
        End If
    End Function

    ' Método para verificar si un nombre está registrado
    Public Function ExisteLista(nombre As String) As Boolean
        Return listas.ContainsKey(nombre)
    End Function

    ' Método opcional para eliminar un nombre y su lista asociada
    Public Sub EliminarLista(nombre As String)
        ' Removing a name that is not registered does nothing.
        If listas.ContainsKey(nombre) Then
            listas.Remove(nombre) ' Elimina la entrada del diccionario
        End If
    End Sub

    ' Método opcional para listar todos los nombres mapeados
    Public Function ListarNombres() As List(Of String)
        ' Returns a snapshot copy of the names, so later additions or removals do not change the
        ' returned list.
        Return listas.Keys.ToList() ' Devuelve una lista de los nombres como strings
    End Function
End Class
