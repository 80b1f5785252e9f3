Imports MySqlConnector

Partial Public Module InformesPorDiaConsultas

    ''' <summary>
    ''' Ejecuta una consulta y devuelve su resultado, enlazando @fecha_desde y @fecha_hasta con
    ''' <paramref name="fechaDesde"/> y <paramref name="fechaHasta"/> cuando la sentencia los usa
    ''' (Nothing se envía como NULL).
    ''' </summary>
    Private Function Ejecutar(sql As String, fechaDesde As Date?, fechaHasta As Date?) As DataTable
        Return EjecutarConParams(sql,
            Sub(cmd)
                AnadirParamSiSeUsa(cmd, "@fecha_desde", If(fechaDesde.HasValue, CType(fechaDesde.Value, Object), DBNull.Value))
                AnadirParamSiSeUsa(cmd, "@fecha_hasta", If(fechaHasta.HasValue, CType(fechaHasta.Value, Object), DBNull.Value))
            End Sub)
    End Function

    ''' <summary>
    ''' Enlaza los parámetros de campo/taller (@ct) y técnica RX (@tecnica_rx) de las cachés de
    ''' backlog que la sentencia use, con los valores normalizados del filtro.
    ''' </summary>
    Private Sub AplicarParamsCtYTecnicaCache(cmd As MySqlCommand, f As FiltroInformesConsulta)
        AnadirParamSiSeUsa(cmd, "@ct", NormalizarCampoTallerCache(If(f Is Nothing, "", f.CampoTaller)))
        AnadirParamSiSeUsa(cmd, "@tecnica_rx", NormalizarFiltroTecnicaRx(If(f Is Nothing, Nothing, f.TecnicaRx)))
    End Sub

    ''' <summary>Enlaza los parámetros de END (@id_end, @cod_end) que la sentencia use.</summary>
    Private Sub AplicarParamsCodEndCacheUnion(cmd As MySqlCommand, f As FiltroInformesConsulta)
        AnadirParamSiSeUsa(cmd, "@id_end", If(f Is Nothing, 0, f.IdEnd))
        AnadirParamSiSeUsa(cmd, "@cod_end", If(f Is Nothing OrElse f.CodEnd Is Nothing, "", f.CodEnd.Trim()))
    End Sub

    Private Sub AnadirParamSiSeUsa(cmd As MySqlCommand, nombre As String, valor As Object)
        If cmd Is Nothing OrElse cmd.Parameters.Contains(nombre) Then Return
        Dim texto = If(cmd.CommandText, "")
        Dim pos = texto.IndexOf(nombre, StringComparison.OrdinalIgnoreCase)
        While pos >= 0
            Dim fin = pos + nombre.Length
            ' "@ct" no debe casar con "@ctx": el nombre termina donde acaba el identificador.
            If fin >= texto.Length OrElse Not (Char.IsLetterOrDigit(texto(fin)) OrElse texto(fin) = "_"c) Then
                cmd.Parameters.AddWithValue(nombre, valor)
                Return
            End If
            pos = texto.IndexOf(nombre, fin, StringComparison.OrdinalIgnoreCase)
        End While
    End Sub

End Module
