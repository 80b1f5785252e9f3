Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>
    ''' Uniones soldadas con regla al 100 % o más del END, sin requerido vivo de ese END, dentro del
    ''' ámbito del filtro de marcaje (el END concreto del filtro no se usa; manda idEnd). Mismas
    ''' columnas que el detalle al 100 %; una unión puede salir repetida (varias reglas o técnicos).
    ''' </summary>
    Public Function CargarUnionesSinMarcaPct100Ambito(idAsunto As Integer, idEnd As Integer, f As FiltroMarcajeEnd) As DataTable
        If idAsunto <= 0 OrElse idEnd <= 0 Then Return New DataTable()
        Dim fAmbito As FiltroMarcajeEnd = If(f IsNot Nothing, f.CopiaSinCodEnd(), New FiltroMarcajeEnd With {.IdAsunto = idAsunto})
        Return EjecutarConsulta(
            "SELECT d.* FROM (" & SqlDetalleMarcajePct100(idAsunto, "", "", fAmbito, False, 0) & vbLf & ") d" & vbLf &
            "WHERE d.id_end = @id_end AND d.f_marcado IS NULL",
            Sub(cmd) cmd.Parameters.AddWithValue("@id_end", idEnd), 0)
    End Function

End Module
