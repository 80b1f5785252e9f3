Imports System.Globalization

''' <summary>
''' Excel del detalle de uniones de todo el proyecto (marcaje END) en segundo plano: consulta el
''' pivot completo por lotes, lo pasa a la tabla de exportación (títulos y estados legibles) y lo
''' escribe con <see cref="PorcentajeEndMarcajeDetalleExcel"/>.
''' </summary>
Public Module PorcentajeEndDetalleProyectoExcel

    ''' <summary>Aviso de progreso para la barra de estado del formulario (puede ser Nothing).</summary>
    Public SetMensajeEstadoBg As Action(Of String)

    Private Sub InformarEstado(texto As String)
        Dim aviso = SetMensajeEstadoBg
        If aviso IsNot Nothing Then aviso(texto)
    End Sub

    ''' <summary>
    ''' Devuelve True si el fichero quedó escrito. Una cancelación devuelve False con el motivo en
    ''' errSalida; un fallo de consulta o de escritura se lanza, con el mismo texto en errSalida.
    ''' </summary>
    Public Function ExportarDetalleAsuntoCompletoXlsx(idAsunto As Integer, authId As String, idCliente As Integer,
                                                      rutaSalida As String, cancelado As Func(Of Boolean),
                                                      ByRef errSalida As String,
                                                      Optional endsOcultos As ICollection(Of String) = Nothing,
                                                      Optional sinLimiteFilas As Boolean = False) As Boolean
        errSalida = ""
        Dim estaCancelado As Func(Of Boolean) = Function() cancelado IsNot Nothing AndAlso cancelado()
        If idAsunto <= 0 Then
            errSalida = "Asunto no válido."
            Throw New InvalidOperationException(errSalida)
        End If

        InformarEstado("Excel detalle: consultando el detalle del proyecto…")
        Dim filtro As New PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd With {.IdAsunto = idAsunto, .SinLimiteFilas = sinLimiteFilas}
        Dim dtPivot As DataTable = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEnd(
            idAsunto, "", "", "", 0, False, False, 0, 0, filtro,
            Sub(hecho, total)
                InformarEstado("Excel detalle: consulta lote " & hecho.ToString(CultureInfo.InvariantCulture) & "/" & total.ToString(CultureInfo.InvariantCulture) & "…")
            End Sub)
        If estaCancelado() Then
            errSalida = "Exportación cancelada."
            Return False
        End If

        Dim dtExport As DataTable = PorcentajeEndMarcajeDetalleExcel.ConstruirTablaExportPivot(dtPivot, idAsunto, endsOcultos)
        If dtExport.Rows.Count = 0 Then
            errSalida = "No hay uniones en el detalle del proyecto."
            Throw New InvalidOperationException(errSalida)
        End If
        If estaCancelado() Then
            errSalida = "Exportación cancelada."
            Return False
        End If

        InformarEstado("Excel detalle: escribiendo " & dtExport.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) & " filas…")
        Dim err As String = PorcentajeEndMarcajeDetalleExcel.ExportarTablaEnHiloSta(dtExport, rutaSalida, idAsunto, authId, idCliente)
        If Not String.IsNullOrWhiteSpace(err) Then
            errSalida = err
            Throw New InvalidOperationException(err)
        End If
        InformarEstado("Excel detalle: " & dtExport.Rows.Count.ToString("N0", CultureInfo.CurrentCulture) & " filas en " & rutaSalida)
        Return True
    End Function

End Module
