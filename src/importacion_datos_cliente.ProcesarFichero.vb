' Reads a delimited import file, checks its header against the active import type, and computes
' the file's SHA-256 hash, size and non-blank data row count. It then builds a de-duplicated list
' of column names and opens the connection. Unless the same hash already finished phase 1 for the
' current `_asunto`, it hands everything to `EjecutarFase1StagingTrasComprobacionHash`. When it
' did finish, the existing `id_fichero` is reused, and the ID control may run on it. Results reach
' the caller through shared members (`UltimoError`, `UltimoIdFichero`, `UltimoResumen`,
' `UltimoControlIdsTrasFase1Ok`), not only through the Boolean return.
' `CompletarSubfaseValoresStaging` repeats the same preparation but skips every hash lookup and
' resumes a known `id_fichero`.
Imports System.Globalization
Imports System.IO

Partial Public Class importacion_datos_cliente
    ' Carácter separador de los ficheros CSV/TXT de importación (se detecta en la cabecera del fichero y se usa en su lectura y carga).

    ''' <summary>Punto de entrada del proceso automático de análisis, validación y carga del fichero en staging.</summary>
    ''' <param name="rutaFichero">Ruta del fichero a cargar.</param>
    ''' <param name="limpiarDesgloseAntes">Si está a True, ejecuta el borrado del desglose del asunto previo a la importación de staging.</param>
    ''' <param name="eCrear">Valor opcional que se pasa a la Fase 1 de staging.</param>
    ''' <param name="progresoFilas">Progreso opcional de lectura y proceso de filas.</param>
    Public Function ProcesarFicheroCompleto(rutaFichero As String, Optional limpiarDesgloseAntes As Boolean = False, Optional eCrear As String = Nothing, Optional progresoFilas As IProgress(Of LorneRelProgresoFilas) = Nothing) As Boolean
        ' Every "last result" member is reset first so the caller never reads values left by a
        ' previous run. Each return path below leaves them describing only this call.
        UltimoError = ""
        UltimoIdFichero = 0L
        UltimoResumen = Nothing
        UltimoControlIdsTrasFase1Ok = False
        AvisoUsuarioFase1YaMostrado = False

        ' A null, blank or missing path fails before any reading, with the path echoed in the
        ' message.
        If String.IsNullOrWhiteSpace(rutaFichero) OrElse Not File.Exists(rutaFichero) Then
            UltimoError = "No existe el fichero: " & rutaFichero
            Return False
        End If

        Dim lineas As List(Of String) = Nothing
        Try
            ' -1 means "total unknown". The extra full pass that counts lines is only paid when a
            ' progress reporter will actually show the total.
            Dim totalLineas As Integer = -1
            If progresoFilas IsNot Nothing Then
                totalLineas = ContarLineasFichero(rutaFichero)
                progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = totalLineas, .Etapa = "Leyendo fichero"})
            End If
            ' Any exception from counting or reading is turned into `UltimoError` and a False
            ' return, so the caller never sees it thrown.
            lineas = LeerLineasFichero(rutaFichero, progresoFilas, totalLineas)
        Catch ex As Exception
            UltimoError = "Error leyendo fichero: " & ex.Message
            Return False
        End Try

        ' Two lines is the minimum: a header plus one row. Blank lines still count toward this
        ' check, so a header followed by one empty line passes it; the non-blank count is taken
        ' further down.
        If lineas Is Nothing OrElse lineas.Count < 2 Then
            UltimoError = "El fichero debe tener al menos cabecera y una fila de datos."
            Return False
        End If

        ' The separator is detected from the header line only and kept in a field, so the data
        ' lines parsed later in staging are split with the same character.
        _separadorFicheroImportacion = DetectarSeparadorFicheroImportacion(lineas(0))
        Dim cabecera As String() = ParsearLineaConSeparador(lineas(0), _separadorFicheroImportacion)
        If cabecera.Length = 0 Then
            UltimoError = "Cabecera vacía."
            Return False
        End If

        ' This method adds no message of its own on this failure, so `UltimoError` holds whatever
        ' the validation left (it was reset to empty above).
        If Not ValidarCabeceraConTipoImportacionActivo(cabecera) Then
            Return False
        End If

        Dim hashFichero As String = Nothing
        Dim tamanoBytes As Long
        Try
            ' The content hash, together with `_asunto`, is the key used below to recognise a file
            ' that was already imported. The size is only recorded in the summary.
            hashFichero = CalcularHashSha256HexArchivo(rutaFichero)
            tamanoBytes = New FileInfo(rutaFichero).Length
        Catch ex As Exception
            UltimoError = "No se pudo calcular hash o tamaño del fichero: " & ex.Message
            Return False
        End Try

        ' Index 0 is the header, so counting starts at 1. For example, lines "header", "a;b", "",
        ' "c;d" give 2.
        Dim lineasDatos As Integer = 0
        For idxLinea As Integer = 1 To lineas.Count - 1
            If Not String.IsNullOrWhiteSpace(lineas(idxLinea)) Then
                lineasDatos += 1
            End If
        Next

        ' The summary exists before any database work so every later failure can copy its message
        ' into `MensajeFase1`. `Fase1Ok` stays False until a success path sets it.
        UltimoResumen = New LorneRelResumenImportacion() With {
            .RutaFicheroCompleta = rutaFichero,
            .NombreFichero = Path.GetFileName(rutaFichero),
            .HashSha256 = hashFichero,
            .TamanoBytes = tamanoBytes,
            .IdAsunto = _asunto,
            .LimpiarDesglosePrevio = limpiarDesgloseAntes,
            .LineasDatosNoVacias = lineasDatos,
            .Fase1Ok = False,
            .MensajeFase1 = ""
        }

        ' Column names are built in header order. A blank header at position N becomes `col_N`
        ' (1-based). Each name is sanitized, then made unique with a numeric suffix.
        Dim columnas As New List(Of String)()
        Dim columnasUsadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For idxCol As Integer = 0 To cabecera.Length - 1
            Dim nombreOriginal As String = cabecera(idxCol).Trim()
            If nombreOriginal.Length = 0 Then
                nombreOriginal = "col_" & (idxCol + 1).ToString(CultureInfo.InvariantCulture)
            End If
            Dim nombreBase As String = SanearNombreColumnaMysql(nombreOriginal)
            Dim nombreFinal As String = nombreBase
            Dim sufijo As Integer = 1
            ' The set ignores case, so names differing only in case collide. If three headers all
            ' sanitize to "importe", they become "importe", "importe_1" and "importe_2". The loop
            ' also steps past a suffix that another header already produced.
            While columnasUsadas.Contains(nombreFinal)
                nombreFinal = nombreBase & "_" & sufijo.ToString(CultureInfo.InvariantCulture)
                sufijo += 1
            End While
            columnasUsadas.Add(nombreFinal)
            columnas.Add(nombreFinal)
        Next

        Try
            ' A connection failure is reported both in `UltimoError` and in the summary before
            ' returning False.
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = "Conexión: " & ex.Message
            If UltimoResumen IsNot Nothing Then
                UltimoResumen.Fase1Ok = False
                UltimoResumen.MensajeFase1 = UltimoError
            End If
            Return False
        End Try

        Try
            ' Auto-close is suspended so the many queries below share one open connection. The
            ' Finally block resumes it on every exit, including the Returns inside this Try.
            _cnx.SuspenderAutoCierreConexion()
            AsegurarFicheroCsvPreconsultaSiConexionLista()

            ' When the fast ID-control process is off, a file with the same hash and `_asunto`
            ' still pending in the values subphase is resumed under its existing id instead of
            ' being restaged.
            If Not UsarNuevoProcesoControlIdsRapido Then
                Dim idPendiente As Long = BuscarIdFicheroPendienteSubfaseValoresPorHashYAsunto(hashFichero, _asunto, Nothing)
                If idPendiente > 0L Then
                    Return EjecutarFase1StagingTrasComprobacionHash(rutaFichero, limpiarDesgloseAntes, eCrear, lineas, cabecera, columnas, hashFichero, tamanoBytes, lineasDatos, progresoFilas, idPendiente)
                End If
            End If

            ' Same hash with phase 1 finished for this `_asunto`: the file is reused rather than
            ' loaded again, unless its stored type no longer matches.
            If ExisteFicheroConHashFase1TerminadaParaAsunto(hashFichero, _asunto, Nothing) Then
                Dim idExistente As Long = ObtenerIdFicheroMasRecientePorHashYAsunto(hashFichero, _asunto, Nothing)

                ' A stored record whose type is incompatible with the active import type is
                ' ignored, and a fresh staging runs with id 0. The progress text shows both type
                ' codes, with "?" when the stored code is blank.
                If idExistente > 0L AndAlso Not IdFicheroCompatibleConTipoImportacion(idExistente, Nothing) Then
                    Dim codTipoBd As String = ObtenerCodTipoFicheroPorIdFichero(idExistente, Nothing)
                    If progresoFilas IsNot Nothing Then
                        progresoFilas.Report(New LorneRelProgresoFilas() With {
                            .Actual = 0,
                            .Total = 0,
                            .Etapa = "Tipo de fichero distinto (BD=" & If(String.IsNullOrWhiteSpace(codTipoBd), "?", codTipoBd) & ", importación=" & CodTipoFicheroImportacion & "): reimportando staging."
                        })
                    End If
                    Return EjecutarFase1StagingTrasComprobacionHash(rutaFichero, limpiarDesgloseAntes, eCrear, lineas, cabecera, columnas, hashFichero, tamanoBytes, lineasDatos, progresoFilas, 0L)
                End If

                ' Reached when the hash check passed but the lookup returned no usable id. This is
                ' treated as an error rather than falling through to a new import.
                If idExistente <= 0L Then
                    Dim msgError As String = "El fichero ya existe por hash, pero no se pudo localizar el id_fichero para reutilizarlo."
                    UltimoError = msgError
                    If UltimoResumen IsNot Nothing Then
                        UltimoResumen.Fase1Ok = False
                        UltimoResumen.MensajeFase1 = msgError
                    End If
                    Return False
                End If

                ' On reuse, the import type is synced from the stored record and the file name is
                ' ensured in its header row. The existing desglose rows are counted and reported
                ' as the staged rows.
                UltimoIdFichero = idExistente
                SincronizarTipoFicheroImportacionDesdeIdFichero(idExistente, Nothing)
                AsegurarNombreFicheroEnCabecera(idExistente, Path.GetFileName(rutaFichero), Nothing)
                Dim filasDesglose As Integer = ContarFilasDesgloseParaFichero(idExistente, Nothing)
                Dim msgReutiliza As String = "Este fichero ya estaba importado para el asunto. Se reutiliza id_fichero=" & idExistente.ToString(CultureInfo.InvariantCulture) & " para continuar con la etapa 2 (casamiento de valores pendientes)."
                AvisoUsuarioFase1YaMostrado = False

                If progresoFilas IsNot Nothing Then
                    progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = 0, .Etapa = msgReutiliza})
                End If

                If UltimoResumen IsNot Nothing Then
                    UltimoResumen.IdFicheroGenerado = idExistente
                    UltimoResumen.FilasStagingInsertadas = filasDesglose
                    UltimoResumen.Fase1Ok = True
                    UltimoResumen.MensajeFase1 = msgReutiliza
                End If

                ' With `ReejecutarControlIdsEnFicheroExistente` on, the ID control always reruns.
                ' With it off, the control runs only when `tabla_ids` has no rows for this file
                ' yet.
                If EjecutarControlIdsTrasFase1 Then
                    Dim ejecutarControl As Boolean = True
                    If Not ReejecutarControlIdsEnFicheroExistente Then
                        ejecutarControl = Not TieneFilasTablaIdsParaFichero(idExistente, Nothing)
                    End If

                    ' Skipping counts as a successful control. When master inserts are postponed,
                    ' the pending flag is cleared because no control run will follow to require
                    ' them.
                    If Not ejecutarControl Then
                        UltimoControlIdsTrasFase1Ok = True
                        If PosponerInsertMaestrosControlIdsHastaConflictos Then
                            InsertMaestrosControlIdsPendiente = False
                        End If
                        If progresoFilas IsNot Nothing Then
                            progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = 0, .Etapa = "Control IDs omitido: fichero ya conciliado en tabla_ids."})
                        End If
                        If UltimoResumen IsNot Nothing Then
                            UltimoResumen.MensajeFase1 = (UltimoResumen.MensajeFase1 & " Control IDs omitido: fichero ya conciliado en tabla_ids.").Trim()
                        End If
                        UltimoError = ""
                        Return True
                    End If

                    If progresoFilas IsNot Nothing Then
                        progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = 0, .Etapa = "Control IDs por asunto (fichero existente)"})
                    End If

                    ' The reporter is wrapped as an `Action(Of String)` so the control procedure
                    ' can post stage text. It stays Nothing when no reporter was given.
                    Dim informarProgreso As Action(Of String) = Nothing
                    If progresoFilas IsNot Nothing Then
                        informarProgreso = Sub(mensaje As String)
                                               progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = 0, .Etapa = mensaje})
                                           End Sub
                    End If

                    ' On failure the message falls back to generic text if the procedure left
                    ' `UltimoError` empty. With `BloquearSiFallaControlIdsTrasFase1` the whole
                    ' call fails and `Fase1Ok` turns False. Otherwise the message is only appended
                    ' to the summary as a warning and the call still returns True.
                    If Not EjecutarProcedimientoControlIdsPorAsunto(idExistente, SoloGenerarSqlControlIdsTrasFase1, Nothing, informarProgreso, ResolverSegmentoControlIdsTrasFase1()) Then
                        UltimoControlIdsTrasFase1Ok = False
                        Dim msgControl As String = If(String.IsNullOrWhiteSpace(UltimoError), "Fallo en control IDs por asunto.", UltimoError)
                        If BloquearSiFallaControlIdsTrasFase1 Then
                            UltimoError = msgControl
                            If UltimoResumen IsNot Nothing Then
                                UltimoResumen.Fase1Ok = False
                                UltimoResumen.MensajeFase1 = msgControl
                            End If
                            Return False
                        End If
                        If UltimoResumen IsNot Nothing Then
                            UltimoResumen.MensajeFase1 = (UltimoResumen.MensajeFase1 & " Aviso control IDs: " & msgControl).Trim()
                        End If
                    Else
                        UltimoControlIdsTrasFase1Ok = True
                    End If
                End If

                ' `UltimoError` is cleared so that a non-blocking control warning lives only in
                ' `MensajeFase1`.
                UltimoError = ""
                Return True
            End If

            ' The hash is unknown for this `_asunto`, or phase 1 never finished for it, so staging
            ' starts fresh with id 0.
            Return EjecutarFase1StagingTrasComprobacionHash(rutaFichero, limpiarDesgloseAntes, eCrear, lineas, cabecera, columnas, hashFichero, tamanoBytes, lineasDatos, progresoFilas, 0L)
        Catch ex As Exception
            UltimoError = ex.Message
            If UltimoResumen IsNot Nothing Then
                UltimoResumen.Fase1Ok = False
                UltimoResumen.MensajeFase1 = UltimoError
            End If
            Return False
        Finally
            _cnx.ReanudarAutoCierreConexion()
        End Try
    End Function

    ''' <summary>Completa la subfase de valores de staging para un fichero ya registrado.</summary>
    ''' <param name="idFichero">Identificador del fichero en tabla_ficheros.</param>
    ''' <param name="rutaFichero">Ruta del fichero a cargar.</param>
    ''' <param name="progresoFilas">Progreso opcional de lectura y proceso de filas.</param>
    Public Function CompletarSubfaseValoresStaging(idFichero As Long, rutaFichero As String, Optional progresoFilas As IProgress(Of LorneRelProgresoFilas) = Nothing) As Boolean
        ' Unlike `ProcesarFicheroCompleto`, this does not reset `UltimoIdFichero` or
        ' `UltimoControlIdsTrasFase1Ok`. `UltimoResumen` is replaced further down.
        UltimoError = ""
        AvisoUsuarioFase1YaMostrado = False

        ' The id is passed straight through as the record to resume, so zero or negative values
        ' are rejected up front.
        If idFichero <= 0L Then
            UltimoError = "id_fichero no válido."
            Return False
        End If

        If String.IsNullOrWhiteSpace(rutaFichero) OrElse Not File.Exists(rutaFichero) Then
            UltimoError = "No existe el fichero: " & rutaFichero
            Return False
        End If

        ' The preparation below mirrors `ProcesarFicheroCompleto` step for step, so staging
        ' receives the same lines, header, column names, hash, size and row count for the same
        ' file.
        Dim lineas As List(Of String) = Nothing
        Try
            Dim totalLineas As Integer = -1
            If progresoFilas IsNot Nothing Then
                totalLineas = ContarLineasFichero(rutaFichero)
                progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = totalLineas, .Etapa = "Leyendo fichero"})
            End If
            lineas = LeerLineasFichero(rutaFichero, progresoFilas, totalLineas)
        Catch ex As Exception
            UltimoError = "Error leyendo fichero: " & ex.Message
            Return False
        End Try

        If lineas Is Nothing OrElse lineas.Count < 2 Then
            UltimoError = "El fichero debe tener al menos cabecera y una fila de datos."
            Return False
        End If

        _separadorFicheroImportacion = DetectarSeparadorFicheroImportacion(lineas(0))
        Dim cabecera As String() = ParsearLineaConSeparador(lineas(0), _separadorFicheroImportacion)
        If cabecera.Length = 0 Then
            UltimoError = "Cabecera vacía."
            Return False
        End If

        If Not ValidarCabeceraConTipoImportacionActivo(cabecera) Then
            Return False
        End If

        Dim hashFichero As String = Nothing
        Dim tamanoBytes As Long
        Try
            hashFichero = CalcularHashSha256HexArchivo(rutaFichero)
            tamanoBytes = New FileInfo(rutaFichero).Length
        Catch ex As Exception
            UltimoError = "No se pudo calcular hash o tamaño del fichero: " & ex.Message
            Return False
        End Try

        Dim lineasDatos As Integer = 0
        For idxLinea As Integer = 1 To lineas.Count - 1
            If Not String.IsNullOrWhiteSpace(lineas(idxLinea)) Then
                lineasDatos += 1
            End If
        Next

        ' `LimpiarDesglosePrevio` is always False here because a resumed subphase never clears the
        ' desglose first.
        UltimoResumen = New LorneRelResumenImportacion() With {
            .RutaFicheroCompleta = rutaFichero,
            .NombreFichero = Path.GetFileName(rutaFichero),
            .HashSha256 = hashFichero,
            .TamanoBytes = tamanoBytes,
            .IdAsunto = _asunto,
            .LimpiarDesglosePrevio = False,
            .LineasDatosNoVacias = lineasDatos,
            .Fase1Ok = False,
            .MensajeFase1 = ""
        }

        ' Column naming must match the full process exactly (`col_N` for blanks, sanitizing,
        ' case-insensitive suffixes), since staging works against the file's existing record.
        Dim columnas As New List(Of String)()
        Dim columnasUsadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For idxCol As Integer = 0 To cabecera.Length - 1
            Dim nombreOriginal As String = cabecera(idxCol).Trim()
            If nombreOriginal.Length = 0 Then
                nombreOriginal = "col_" & (idxCol + 1).ToString(CultureInfo.InvariantCulture)
            End If
            Dim nombreBase As String = SanearNombreColumnaMysql(nombreOriginal)
            Dim nombreFinal As String = nombreBase
            Dim sufijo As Integer = 1
            While columnasUsadas.Contains(nombreFinal)
                nombreFinal = nombreBase & "_" & sufijo.ToString(CultureInfo.InvariantCulture)
                sufijo += 1
            End While
            columnasUsadas.Add(nombreFinal)
            columnas.Add(nombreFinal)
        Next

        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = "Conexión: " & ex.Message
            If UltimoResumen IsNot Nothing Then
                UltimoResumen.Fase1Ok = False
                UltimoResumen.MensajeFase1 = UltimoError
            End If
            Return False
        End Try

        Try
            _cnx.SuspenderAutoCierreConexion()
            ' All hash lookups are skipped: the given id is resumed directly, with no desglose
            ' clearing and no `eCrear` value. There is no Catch here, so an exception from staging
            ' reaches the caller instead of becoming `UltimoError`.
            Return EjecutarFase1StagingTrasComprobacionHash(rutaFichero, False, Nothing, lineas, cabecera, columnas, hashFichero, tamanoBytes, lineasDatos, progresoFilas, idFichero)
        Finally
            ' Auto-close is restored even when staging throws or returns early.
            _cnx.ReanudarAutoCierreConexion()
        End Try
    End Function
End Class
