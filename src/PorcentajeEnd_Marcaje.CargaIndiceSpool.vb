' Loads the spool index for the current asunto off the UI thread and hands it to
' PublicarIndiceSpoolEnUi, either from SQL with an ISO map or from the cached DataTable. Each load
' carries a token; after the await, a token that no longer matches _spoolSqlToken, or a disposed
' or closing form, discards the result.
Imports MySqlConnector
Imports System.Globalization
Imports System.Security.Cryptography
Imports JalnoVio.LibreriaCatalogosWinForms
Imports System.Threading.Tasks

Partial Public Class PorcentajeEnd_Marcaje
    Inherits Form

    ' --- 1.1 Carga asíncrona del índice de spools completo (lotes ISO chunk) ---
    Private Async Sub CargarIndiceSpoolSqlCompletoCore(token As Integer)
        ' Without a positive asunto there is nothing to query.
        If _asunto <= 0 OrElse IsDisposed OrElse _cerrando Then
            Return
        End If
        Dim sw = Stopwatch.StartNew()
        Try
            ' Copied locally so the background query and telemetry use the asunto at start even if
            ' the field changes meanwhile.
            Dim idAsunto As Integer = _asunto
            Dim resultado = Await Task.Run(Function() CargarSpoolLiberacionDesdeSql(idAsunto, Nothing, Nothing, Nothing, token))
            ' A newer request has changed _spoolSqlToken, so this stale result is dropped.
            If token <> _spoolSqlToken OrElse IsDisposed OrElse _cerrando OrElse resultado Is Nothing OrElse resultado.Item1 Is Nothing Then
                Return
            End If

            Dim spoolMap As Dictionary(Of String, PorcentajeEndSpoolLiberacion.ResumenSegmentoSpool) = resultado.Item1
            Dim isoMap As Dictionary(Of Integer, String) = resultado.Item2
            _spoolLibIdAsunto = idAsunto
            _indiceSpoolCompletoAsuntoDisponible = True
            PublicarIndiceSpoolEnUi(0, spoolMap, True, isoMap)
            sw.Stop()
            Try
                ' Elapsed milliseconds are clamped before CInt, which would overflow on Long
                ' values above Int32.MaxValue.
                TelemetriaUi.Registrar("marcaje_end.spool_indice", CInt(Math.Min(Int32.MaxValue, sw.ElapsedMilliseconds)), Nothing, Nothing, spoolMap.Count, idAsunto, Nothing, RecortarContexto("lotes_iso|" & TamChunkIsoIndiceSpool.ToString(CultureInfo.InvariantCulture) & ";f:" & PorcentajeEndLiberacionConsultas.ResumenFasesEnriquecimiento(6)))
            Catch
            End Try
        Catch

        Finally
            ' Cleared only while it still holds this call's token, so a newer in-flight marker
            ' survives.
            If token = _spoolSqlTokenEnCurso Then
                _spoolSqlTokenEnCurso = 0
            End If
        End Try
    End Sub

    Private Async Sub CargarIndiceSpoolDesdeCacheLegacyCore(token As Integer)
        If _asunto <= 0 OrElse _dtSpoolLiberacionCache Is Nothing OrElse IsDisposed OrElse _cerrando Then
            Return
        End If
        Try
            Dim idAsunto As Integer = _asunto
            ' The cache reference is captured before Task.Run, so the background build keeps using
            ' this table even if the field changes.
            Dim dtCache As DataTable = _dtSpoolLiberacionCache
            Dim spoolMap = Await Task.Run(Function() ConstruirIndiceSpoolsDesdeDataTable(idAsunto, dtCache))
            If token <> _spoolSqlToken OrElse IsDisposed OrElse _cerrando OrElse spoolMap Is Nothing Then
                Return
            End If
            PublicarIndiceSpoolEnUi(0, spoolMap, True, Nothing)
        Catch
            ' Fallback no crítico: el scope evita spoolIso vacío aunque el indice dedicado tarde o falle.
        End Try
    End Sub
End Class
