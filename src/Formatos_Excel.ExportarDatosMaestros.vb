Imports System.IO

Partial Public Class Formatos_Excel

    ' Ruta del último libro que esta instancia ha exportado; es el identificador que muestran los
    ' mandos al terminar.
    Private _ultimoIdentificador As String

    ''' <summary>
    ''' Consulta 7 (maestro): un .xlsx con la hoja Resumen, la hoja nombreHoja con los datos maestros
    ''' y la hoja Historico_original con la definición original de soldadas. Las tablas vacías o
    ''' Nothing se omiten; devuelve True si el libro se escribió.
    ''' </summary>
    Public Function ExportarDatosMaestrosConsulta7ConHistoricoAExcel(dtResumen As DataTable, dtDetalle As DataTable, dtOriginal As DataTable,
                                                                      rutaSalida As String, nombreHoja As String) As Boolean
        Dim ds As New DataSet
        For Each par In {Tuple.Create("Resumen", dtResumen), Tuple.Create(nombreHoja, dtDetalle), Tuple.Create("Historico_original", dtOriginal)}
            If par.Item2 Is Nothing OrElse par.Item2.Columns.Count = 0 Then Continue For
            Dim copia As DataTable = par.Item2.Copy()
            copia.TableName = par.Item1
            ds.Tables.Add(copia)
        Next
        If ds.Tables.Count = 0 Then Return False
        Dim carpeta As String = Path.GetDirectoryName(rutaSalida)
        If Not String.IsNullOrEmpty(carpeta) Then Directory.CreateDirectory(carpeta)
        Dim ok As Boolean = ExcelOpenXmlExport.ExportarDataSet(ds, rutaSalida)
        If ok Then _ultimoIdentificador = rutaSalida
        Return ok
    End Function

    ''' <summary>Ruta del último libro exportado por esta instancia (Nothing si ninguno).</summary>
    Public Function ObtenerUltimoIdentificador() As String
        Return _ultimoIdentificador
    End Function

    ''' <summary>
    ''' Cierra el trabajo con Excel de esta instancia: libera los objetos de interop que queden sin
    ''' referencia para que la aplicación Excel termine. El identificador del último libro se conserva.
    ''' </summary>
    Public Sub Cerrar()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
    End Sub

End Class
