Imports System.IO

Partial Public Class Ensayos
    Inherits Form

    ''' <summary>
    ''' Una fila como Hashtable columna → valor en texto (DBNull queda ""), igual que
    ''' Funciones.crear_list_of_hashtable_desde_datatable.
    ''' </summary>
    Friend Function crear_hashtable_desde_row(fila As DataRow) As Hashtable
        Dim hash As New Hashtable
        For Each columna As DataColumn In fila.Table.Columns
            hash(columna.ColumnName) = fila(columna).ToString()
        Next
        Return hash
    End Function

    ''' <summary>
    ''' Añade a la tabla de uniones las columnas del welding book en el orden de la plantilla (0-35)
    ''' y, detrás, las de cada END de tabla_ends (REQ/FECHA/INFORME y placas para RX y US). Los
    ''' volcados posteriores solo escriben en columnas que ya existen. Las columnas de datos de unión
    ''' o de welding book que no tengan sitio fijo se añaden al final.
    ''' </summary>
    Friend Function PrepararColumnasWeldingBook(tabla As DataTable, tabla_ends As DataTable, tabla_union As DataTable, tabla_welding_book As DataTable) As DataTable
        Dim orden As String() = {"ASUNTO", "ORDEN_TRABAJO", "UNIDAD", "CIRCUITO", "CATEGORIA", "PRESION_PRUEBA", "ISOMETRICO", "LINEA", "P&ID",
            "DIAMETRO_PRINCIPAL", "SERVICIO", "N_LINEA", "HOJA", "revision", "ESPECIFICACION", "material", "TIPO_MATERIAL2", "TRAMO", "cod_union",
            "tipo_union", "diametro", "schedule", "Ubicacion", "tie_in", "WPS", "F_FABRICACION", "TUBERO", "F_SOLDADO", "SOLDADOR1", "SOLDADOR2",
            "DESCR_MATERIAL1", "COLADA1", "DESCR_MATERIAL2", "COLADA2", "DESCR_MATERIALAPORTE", "COLADAAPORTE"}
        For i As Integer = 0 To orden.Length - 1
            If Not tabla.Columns.Contains(orden(i)) Then tabla.Columns.Add(orden(i))
            tabla.Columns(orden(i)).SetOrdinal(i)
        Next

        ' Como en generar_excel_welding_book_completo: el END 1 lleva fecha e informe, RX (3) y US (4)
        ' también placas y sectores, el 14 ninguna y el resto REQ, FECHA e INFORME.
        If tabla_ends IsNot Nothing Then
            For Each fila As DataRow In tabla_ends.Rows
                Dim id_end As Integer = CInt(fila("id_end"))
                Dim prefijos As String()
                Select Case id_end
                    Case 1 : prefijos = {"FECHA", "INFORME"}
                    Case 3 : prefijos = {"PLACAS", "PLACAS_A", "REQ", "FECHA", "INFORME", "PLACAS_Aa", "PLACAS_R", "PLACAS_RF", "sectores"}
                    Case 4 : prefijos = {"REQ", "FECHA", "INFORME", "PLACAS_A", "PLACAS_R", "PLACAS_RF", "sectores"}
                    Case 14 : prefijos = {}
                    Case Else : prefijos = {"REQ", "FECHA", "INFORME"}
                End Select
                For Each prefijo As String In prefijos
                    If Not tabla.Columns.Contains(prefijo & id_end) Then tabla.Columns.Add(prefijo & id_end)
                Next
            Next
        End If
        ' id_union pasa detrás de las columnas END, que en la plantilla empiezan en la columna AK.
        tabla.Columns("id_union").SetOrdinal(tabla.Columns.Count - 1)

        For Each origen As DataTable In {tabla_union, tabla_welding_book}
            If origen Is Nothing Then Continue For
            For Each columna As DataColumn In origen.Columns
                If Not tabla.Columns.Contains(columna.ColumnName) AndAlso columna.ColumnName <> "id_end" Then tabla.Columns.Add(columna.ColumnName)
            Next
        Next
        Return tabla
    End Function

    ''' <summary>
    ''' Welding book en PDF para el dosier. tipo: 1 unidad, 2 isométrico, 3 circuito (id es el de ese
    ''' ámbito). Deja el PDF en la carpeta de descargas del gestor documental, de donde lo toma
    ''' Formatos_Word.InsertarPDFs, y devuelve su nombre; si falla devuelve un texto con "Error".
    ''' </summary>
    Public Function Generar_weldingbook_para_dosier(tipo As Integer, id As Integer, solo_campo As Boolean, solvirel As Boolean) As String
        Try
            Dim fn As New Funciones(asunto_, _auth_id, id_cliente_)
            Dim id_unidad As Integer = If(tipo = 1, id, -1)
            Dim id_iso As Integer = If(tipo = 2, id, -1)
            Dim id_circuito As Integer = If(tipo = 3, id, -1)

            Dim tabla As DataTable = fn.Consulta_datatable(fn.consulta_estructura_mediciones_proyecto(asunto_, 1, 1, 0, 0, 1, tipo, id_unidad, id_iso, id_circuito))
            Dim tabla_union As DataTable = fn.Consulta_datatable(fn.consulta_datos_union_welding_book(asunto_))
            Dim tabla_wb As DataTable = fn.Consulta_datatable(fn.consulta_weldingbook(asunto_, solvirel))
            Dim tabla_ends As DataTable = fn.Consulta_datatable("SELECT id_end FROM gstpr_wm_end ORDER BY orden_wm")

            Dim datos As DataTable = fn.FiltrarColumnasDataTable(tabla, New List(Of String) From {"id_union", "UNIDAD", "ISOMETRICO", "cod_union", "revision"})
            datos = PrepararColumnasWeldingBook(datos, tabla_ends, tabla_union, tabla_wb)
            datos = fn.ActualizarDataTableDesdeLista(datos, fn.crear_list_of_hashtable_desde_datatable(tabla_union), "id_union", -1)
            datos = fn.ActualizarDataTableDesdeLista(datos, fn.crear_list_of_hashtable_desde_datatable(tabla_wb), "id_union", -1)
            For Each fila As DataRow In tabla_ends.Rows
                Dim id_end As Integer = CInt(fila("id_end"))
                Dim filas_end As New List(Of Hashtable)
                For Each f As DataRow In tabla_wb.Select("id_end = " & id_end)
                    filas_end.Add(crear_hashtable_desde_row(f))
                Next
                datos = fn.ActualizarDataTableDesdeLista(datos, filas_end, "id_union", id_end)
            Next

            If solo_campo Then
                Dim campo As DataTable = datos.Clone()
                For Each f As DataRow In datos.Rows
                    Dim ubicacion As String = If(IsDBNull(f("Ubicacion")), "", f("Ubicacion").ToString().Trim())
                    If ubicacion = "" OrElse ubicacion = "FW" OrElse ubicacion = "GW" Then campo.ImportRow(f)
                Next
                datos = campo
            End If

            Dim sql_cod As String
            Select Case tipo
                Case 1 : sql_cod = "SELECT u.cod_unidad AS cod FROM DodoM_norravex_contrato_unidad AS cu LEFT JOIN DodoM_norravex_unidad AS u ON u.id_unidad = cu.id_unidad WHERE cu.id_contrato_unidad = @id"
                Case 2 : sql_cod = "SELECT cod_isometrico AS cod FROM gstpr_wm_isometricos WHERE id_isometrico = @id"
                Case Else : sql_cod = "SELECT cod_circuito AS cod FROM gstpr_wm_circuitos WHERE id_circuito = @id"
            End Select
            Dim dt_cod As DataTable = fn.Consulta_datatable_p(sql_cod, New List(Of MySqlConnector.MySqlParameter) From {New MySqlConnector.MySqlParameter("@id", id)})
            Dim cod As String = If(dt_cod IsNot Nothing AndAlso dt_cod.Rows.Count > 0, dt_cod.Rows(0)("cod").ToString(), CStr(id))
            Dim nombre As String = cod.Replace("/", "-").Replace(":", "-").Replace("_", "-") & "_Welding_Book"

            Dim ds As New DataSet
            ds.Tables.Add(datos)
            Dim excel As New Formatos_Excel(asunto_, _auth_id, id_cliente_)
            excel.excel_welding_book_completo_para_dosier(nombre, ds)

            Dim pdf_generado As String = "C:\Solvirel_dodom\Control_Calidad\Welding_Book\" & nombre & ".pdf"
            If Not File.Exists(pdf_generado) Then Return "Error: no se ha generado el welding book " & nombre
            Dim carpeta_descargas As String = "C:\Gestor_Documental\Descargas\"
            File.Copy(pdf_generado, carpeta_descargas & nombre & ".pdf", True)
            Return nombre & ".pdf"
        Catch ex As Exception
            Return "Error: " & ex.Message
        End Try
    End Function

End Class
