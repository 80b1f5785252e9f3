Imports System.Globalization
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Resumen del casamiento de control IDs de un fichero: detalle fila a fila (tabla CSV frente a
    ''' tabla ids) con el recuento de filas sin casar. Un error deja UltimoError y devuelve Nothing.
    ''' </summary>
    Public Function ObtenerUltimoResumenConflictosControlIds(idFichero As Long) As LorneRelResumenConflictosControlIds
        UltimoError = ""
        If idFichero <= 0 Then
            UltimoError = "id_fichero no válido."
            Return Nothing
        End If
        Try
            _cnx.AbrirConexion(True)
            Dim detalle As DataTable = ObtenerDetalleConciliacionControlIds(idFichero)
            AgregarColumnaNumIsoCodigo(detalle)
            Dim resumen As New LorneRelResumenConflictosControlIds() With {
                .IdFichero = idFichero,
                .Detalle = detalle,
                .TotalFilas = detalle.Rows.Count
            }
            If detalle.Columns.Contains("estado_casado") Then
                resumen.TotalSinCasar = detalle.AsEnumerable().Count(
                    Function(r) String.Equals(Convert.ToString(r("estado_casado"), CultureInfo.InvariantCulture), "SIN_CASAR", StringComparison.OrdinalIgnoreCase))
            End If
            Return resumen
        Catch ex As Exception
            UltimoError = "Conciliación control IDs: " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Conciliación de control IDs agrupada por ISO Number del fichero (num_iso_codigo): filas
    ''' (num_filas), filas sin casar (rev_sin_casar) y filas con isométrico casado (ok_isometrico).
    ''' Un error deja UltimoError y devuelve Nothing.
    ''' </summary>
    Public Function ObtenerConciliacionControlIds(idFichero As Long) As DataTable
        Dim dt As New DataTable("control_ids_conciliacion")
        dt.Columns.Add("num_iso_codigo", GetType(String))
        dt.Columns.Add("num_filas", GetType(Integer))
        dt.Columns.Add("rev_sin_casar", GetType(Integer))
        dt.Columns.Add("ok_isometrico", GetType(Integer))
        Dim resumen = ObtenerUltimoResumenConflictosControlIds(idFichero)
        If resumen Is Nothing Then Return Nothing
        Dim det As DataTable = resumen.Detalle
        For Each g In det.AsEnumerable().GroupBy(Function(r) Convert.ToString(r("num_iso_codigo"), CultureInfo.InvariantCulture)).OrderBy(Function(x) x.Key)
            Dim fila = dt.NewRow()
            fila("num_iso_codigo") = g.Key
            fila("num_filas") = g.Count()
            fila("rev_sin_casar") = g.Count(Function(r) String.Equals(Convert.ToString(r("estado_casado"), CultureInfo.InvariantCulture), "SIN_CASAR", StringComparison.OrdinalIgnoreCase))
            fila("ok_isometrico") = g.Count(Function(r) Not r.IsNull("ok_isometrico") AndAlso Convert.ToInt32(r("ok_isometrico"), CultureInfo.InvariantCulture) <> 0)
            dt.Rows.Add(fila)
        Next
        Return dt
    End Function

    ''' <summary>Código ISO del fichero por fila (csv_iso_number; si falta, el isométrico casado).</summary>
    Private Shared Sub AgregarColumnaNumIsoCodigo(detalle As DataTable)
        If detalle.Columns.Contains("num_iso_codigo") Then Return
        detalle.Columns.Add("num_iso_codigo", GetType(String))
        Dim colOrigen As String = If(detalle.Columns.Contains("csv_iso_number"), "csv_iso_number", "cod_isometrico")
        For Each r As DataRow In detalle.Rows
            r("num_iso_codigo") = If(detalle.Columns.Contains(colOrigen) AndAlso Not r.IsNull(colOrigen), Convert.ToString(r(colOrigen), CultureInfo.InvariantCulture).Trim(), "")
        Next
    End Sub

    ''' <summary>
    ''' Revisión previa al SQL de fase 2: detecta (y actualiza de forma idempotente) las diferencias
    ''' fichero vs BD del fichero, devuelve los conflictos pendientes de fase 1 y la revisión DML de
    ''' fase 2 construida desde los planes. Devuelve el número de diferencias detectadas; un error
    ''' queda en <paramref name="resumenActualizado"/> y en DodoM_import_log.
    ''' </summary>
    Public Function DetectarActualizarDiferenciasPreInsert(idFichero As Long,
                                                           ByRef nConcurrencia As Integer,
                                                           ByRef diferenciasBd As DataTable,
                                                           ByRef resumenBloqueo As DataTable,
                                                           ByRef resumenActualizado As String,
                                                           Optional planes As List(Of LorneRelPlanFilaImportacion) = Nothing) As Integer
        nConcurrencia = 0
        diferenciasBd = Nothing
        resumenBloqueo = Nothing
        resumenActualizado = ""
        If idFichero <= 0 Then Return 0

        Dim nDiferencias As Integer = DetectarConflictosImportacion(idFichero)
        If Not String.IsNullOrWhiteSpace(UltimoError) Then
            resumenActualizado = UltimoError
            RegistrarLogImportacion("PRE_INSERT", "", UltimoError, "", idFichero)
        End If
        nConcurrencia = ContarConflictosPendientesImportacion(idFichero)
        If nConcurrencia > 0 Then resumenBloqueo = ListarConflictosImportacion(idFichero, True)
        diferenciasBd = ListarRevisionDmlFase2DesdePlanes(idFichero, planes)
        Return nDiferencias
    End Function

    ''' <summary>Rango de fechas del informe (@fecha_desde / @fecha_hasta, ambos inclusivos) para las consultas de cache evolutiva.</summary>
    Public Shared Sub AplicarParamsFechasCacheEvo(cmd As MySqlCommand, f As InformesPorDiaConsultas.FiltroInformesConsulta)
        cmd.Parameters.AddWithValue("@fecha_desde", f.FechaDesde.Date)
        cmd.Parameters.AddWithValue("@fecha_hasta", f.FechaHasta.Date)
    End Sub

End Class
