Imports MySqlConnector
Imports System.Globalization

Partial Public Module PorcentajeEndLiberacionConsultas

    ''' <summary>Parámetros de las consultas del informe END por áreas: solo el asunto (@a); el
    ''' resto de filtros va en el texto SQL.</summary>
    Private Sub AsignarParamsInformeEnd(cmd As MySqlCommand, f As FiltroInformeEndAreas)
        AddParamCatalogManager(cmd, "@a", If(f Is Nothing, 0, f.IdAsunto))
    End Sub

    ''' <summary>Añade el parámetro, o le cambia el valor si el comando ya lo tiene.</summary>
    Private Sub AddParamCatalogManager(cmd As MySqlCommand, nombre As String, valor As Object)
        If cmd Is Nothing OrElse String.IsNullOrEmpty(nombre) Then Return
        If cmd.Parameters.Contains(nombre) Then
            cmd.Parameters(nombre).Value = If(valor, DBNull.Value)
        Else
            cmd.Parameters.AddWithValue(nombre, If(valor, DBNull.Value))
        End If
    End Sub

    ''' <summary>Detalle unión × END del cuadro de liberación: una fila por unión y END con la
    ''' regla ganadora (rn_regla_prio = 1).</summary>
    Private Function SqlDetalleCuadroLiberacionEnd(f As FiltroInformeEndAreas) As String
        Return vbCrLf & "WITH " & SqlCteAnalisisUnionEndRanked(f, False) & vbCrLf &
               "SELECT * FROM detalle_regla_rank" & vbCrLf &
               "WHERE rn_regla_prio = 1" & vbCrLf &
               "ORDER BY cod_area, id_union, cod_end"
    End Function

    Public Function ConsultarDetalleUnionXEnd(f As FiltroInformeEndAreas) As DataTable
        If f Is Nothing OrElse f.IdAsunto <= 0 Then Return New DataTable()
        Return CargarDetalleLiberacionEnd(f)
    End Function

    ''' <summary>Uniones sin regla de porcentaje (sin criterio de criticidad): detalle por unión o
    ''' agrupado. En previsión se cuentan también las uniones sin producción (catálogo de obra).</summary>
    Public Function ConsultarDetalleUnionesSinCriterioCriticidad(f As FiltroInformeEndAreas, catalogoObra As Boolean,
                                                                 detallePorUnion As Boolean,
                                                                 modo As PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd) As DataTable
        Dim catalogo As Boolean = catalogoObra OrElse modo = PorcentajeEndLiberacionAnalisis.ModoAnalisisEnd.PrevisionObra
        If detallePorUnion Then Return CargarUnionesSinReglaDetalle(f, catalogo)
        Return CargarUnionesSinReglaAgrupado(f, catalogo)
    End Function

    ''' <summary>Fila que puede tomar un cupo nuevo del muestreo: elegible y sin ensayo ya cumplido.</summary>
    Private Function FilaCandidataNuevoCupoSlotMuestreo(row As DataRow) As Boolean
        If row Is Nothing Then Return False
        Return FilaElegibleSlotMuestreo(row) AndAlso Not EnsayoCumplidoMarcaje(row)
    End Function

    ''' <summary>La fila es de la unión indicada y ocupa un cupo (marca pendiente o ensayo cumplido).</summary>
    Private Function FilaUnionTieneCupoAsignadoMuestreo(row As DataRow, idUnion As Integer) As Boolean
        If row Is Nothing OrElse idUnion <= 0 Then Return False
        If IdUnionFilaMarcaje(row) <> idUnion Then Return False
        Return TieneMarcaEnsayoPendienteMarcaje(row) OrElse EnsayoCumplidoMarcaje(row)
    End Function

End Module
