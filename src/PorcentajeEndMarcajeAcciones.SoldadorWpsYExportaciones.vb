Imports System.Globalization
Imports MySqlConnector

''' <summary>
''' Acciones del marcaje END: corrección de soldador/WPS en producción, vínculo de requeridos con
''' un informe ya resuelto, Excel de remesa (detallado + agregado) y Welding Book completo con su
''' Repair Rate.
''' </summary>
Partial Public Module PorcentajeEndMarcajeAcciones

    ''' <summary>
    ''' Escribe soldador y WPS en la producción viva de la unión. Devuelve "" si se actualizó, o el
    ''' motivo si no.
    ''' </summary>
    Private Function ActualizarProduccionBase(funciones As Funciones, authId As String,
                                              idUnion As Integer, idSoldador As Integer, idWps As Integer) As String
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then cnx.AbrirConexion(True)
            Using cmd As New MySqlCommand("UPDATE gstpr_wm_datos_produccion_union SET soldador1 = @sold, wps = @wps, " &
                                          "e_crear = @e, f_crear = NOW() WHERE id_union = @u AND f_eliminar IS NULL", cnx.conexion)
                cmd.Parameters.AddWithValue("@sold", idSoldador)
                cmd.Parameters.AddWithValue("@wps", idWps)
                cmd.Parameters.AddWithValue("@e", If(authId, ""))
                cmd.Parameters.AddWithValue("@u", idUnion)
                If cmd.ExecuteNonQuery() = 0 Then Return "La unión no tiene producción registrada."
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Vincula cada requerido con el informe (reutiliza el vínculo abierto o crea uno nuevo con la
    ''' remesa de origen). Devuelve vinculados, omitidos (sin vínculo posible) y un mensaje.
    ''' </summary>
    Private Function EjecutarVinculoInformeResuelto(funciones As Funciones, authId As String, idAsunto As Integer,
                                                    idInforme As Integer, idEndRequeridos As IEnumerable(Of Integer)) As (Vinculados As Integer, Omitidos As Integer, Mensaje As String)
        If funciones Is Nothing OrElse idInforme <= 0 Then Return (0, 0, "Informe no válido.")
        Dim ids = If(idEndRequeridos, Enumerable.Empty(Of Integer)()).Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return (0, 0, "No hay ensayos seleccionados.")
        ' The report must be live and belong to the asunto the requirements are linked from.
        Dim dtInf = funciones.Consulta_datatable_p(
            "SELECT id_end_informe FROM gstpr_wm_end_informes WHERE id_end_informe = @i AND id_asunto = @a AND f_eliminar IS NULL",
            New List(Of MySqlParameter) From {New MySqlParameter("@i", idInforme), New MySqlParameter("@a", idAsunto)})
        If dtInf Is Nothing OrElse dtInf.Rows.Count = 0 Then Return (0, ids.Count, "El informe no existe en este asunto.")
        Dim vinculados As Integer = 0
        Dim omitidos As Integer = 0
        Try
            For Each idReq In ids
                If ResolverRequeridoRiInformeMarcaje(funciones, authId, idReq, idInforme) > 0 Then
                    vinculados += 1
                Else
                    omitidos += 1
                End If
            Next
        Catch ex As Exception
            Return (vinculados, ids.Count - vinculados, ex.Message)
        End Try
        Return (vinculados, omitidos,
                If(omitidos > 0, omitidos.ToString(CultureInfo.InvariantCulture) & " ensayo(s) sin remesa de origen: no se vincularon.", ""))
    End Function

    ''' <summary>
    ''' Excel de la remesa con la hoja de plantilla (detallado) y la de resumen (agregado), con el
    ''' asunto de la conexión dada. Devuelve "" si se generó, o el error.
    ''' </summary>
    Public Function ExportarRemesaDetalladoAgregadoExcel(funciones As Funciones, idRemesa As Integer, textoRemesa As String) As String
        If funciones Is Nothing Then Return "Sin conexión con el asunto."
        Return GenerarExcelRemesaEnd(funciones._asunto, funciones._auth_id, funciones._id_cliente, idRemesa, textoRemesa)
    End Function

    ''' <summary>
    ''' Welding Book completo (consulta única) y, junto a él, el Excel SELRIRA Repair Rate del
    ''' WDUMP. Los dos se intentan aunque uno falle; los fallos quedan en errSalida y se lanzan
    ''' juntos al final para que el llamador los muestre.
    ''' </summary>
    Public Sub ExportarWeldingBookCompletoCapturas(idAsunto As Integer, authId As String, idCliente As Integer,
                                                   rutaWeldingBook As String, rutaRepairRate As String,
                                                   ByRef errSalida As String)
        errSalida = ""
        Dim funciones As New Funciones(idAsunto.ToString(CultureInfo.InvariantCulture), If(authId, ""), idCliente.ToString(CultureInfo.InvariantCulture))
        Dim errores As New List(Of String)
        Dim nFilas As Integer = 0
        Dim errWb As String = WeldingBookRapido.Generar(idAsunto, funciones, rutaWeldingBook, nFilas)
        If Not String.IsNullOrWhiteSpace(errWb) Then errores.Add("Welding Book: " & errWb)
        If Not String.IsNullOrWhiteSpace(rutaRepairRate) Then
            Dim nBw As Integer = 0
            Dim nSw As Integer = 0
            Dim idFicheroWdump As Long = 0
            Dim errRr As String = SelriraRepairRateConsultas.ExportarExcel(funciones, idAsunto, authId, idCliente, rutaRepairRate, nBw, nSw, idFicheroWdump)
            If Not String.IsNullOrWhiteSpace(errRr) Then errores.Add("Repair Rate: " & errRr)
        End If
        If errores.Count > 0 Then
            errSalida = String.Join(vbCrLf, errores)
            Throw New InvalidOperationException(errSalida)
        End If
    End Sub

End Module
