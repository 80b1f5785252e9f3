' Tracks the phase-1 staging state of an imported file row in dodoM_import_ficheros and the rows
' staged for it in the breakdown table (TablaDesglose) and its values table
' (TablaDesgloseValores). File rows are found by id or by the lowercase SHA-256 hex of the file,
' with hash matching that ignores case and surrounding spaces, and most lookups are limited to the
' current _asunto. ConsultarRevisionFase1Staging combines the stored state with the row counts
' into a read-only verdict. AsegurarFase1StagingCompleta uses that verdict to succeed, to fail
' with UltimoError, or to reopen the state before handing over to CompletarSubfaseValoresStaging.
' The row-preparation and multi-row INSERT helpers build the parameter values for the breakdown
' table, and failures are mostly reported through UltimoError rather than thrown.
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Changes the state of exactly one file row of the current asunto. Any other reported row
    ''' count throws, so a wrong id or another asunto's id aborts the caller's transaction instead
    ''' of passing silently.
    ''' </summary>
    Private Sub ActualizarEstadoFicheroFase1Staging(idFichero As Long, estado As String, trans As MySqlTransaction)
        Dim sql As String = "UPDATE `dodoM_import_ficheros` SET `estado_fase1_staging` = @e WHERE `id_fichero_csv` = @id AND `id_asunto` = @a"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@e", estado)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@a", _asunto)
            Dim n = cmd.ExecuteNonQuery()
            If n <> 1 Then Throw New InvalidOperationException($"No se actualizó el estado de fase 1 para id_fichero={idFichero.ToString(CultureInfo.InvariantCulture)} (filas afectadas distintas de 1).")
        End Using
    End Sub

    ''' <summary>
    ''' Removes only the values rows linked to this file's breakdown rows and leaves the breakdown
    ''' rows in place. The key column names are resolved on every call, and a file with no values
    ''' rows simply deletes nothing.
    ''' </summary>
    Private Sub EliminarFilasValoresParaFichero(idFichero As Long, trans As MySqlTransaction)
        Dim esquema As String = EsquemaActual()
        Dim colPk As String = ObtenerColumnaPkDesgloseFichero(esquema, trans)
        Dim colVa As String = ColumnaClaveDesgloseValoresEnTabla(trans)
        ' In a multi-table DELETE, only the alias listed after DELETE (v) loses rows; d is used
        ' only to filter by id_fichero.
        Dim sql As String = $"DELETE v FROM `{TablaDesgloseValores}` v INNER JOIN `{TablaDesglose}` d ON d.`{colPk}` = v.`{colVa}` WHERE d.`id_fichero` = @id"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' A NULL or blank state counts as finished here, along with EstadoFase1StagingCompletado. For
    ''' example, a row whose state is three spaces matches through the TRIM branch. A blank hash
    ''' returns False without running a query.
    ''' </summary>
    Private Function ExisteFicheroConHashFase1TerminadaParaAsunto(hashHex As String, idAsunto As Integer, trans As MySqlTransaction) As Boolean
        If String.IsNullOrWhiteSpace(hashHex) Then Return False
        Dim sql As String = "SELECT 1 FROM `dodoM_import_ficheros` WHERE LOWER(TRIM(`hash_fichero`)) = LOWER(TRIM(@h)) AND `id_asunto` = @a AND (`estado_fase1_staging` IS NULL OR TRIM(IFNULL(`estado_fase1_staging`,'')) = '' OR `estado_fase1_staging` = @ok) LIMIT 1"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@h", hashHex.Trim())
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@ok", EstadoFase1StagingCompletado)
            Dim o As Object = cmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when no row matches, so both Nothing and DBNull mean no
            ' finished file with that hash.
            Return o IsNot Nothing AndAlso Not o Is DBNull.Value
        End Using
    End Function

    ''' <summary>
    ''' Busca un fichero del asunto y hash con la subfase de desglose ya cerrada y la subfase de valores pendiente
    ''' (<c>estado_fase1_staging = DESGLOSE_COMPLETADO</c>), por si hubiera más de un id_fichero con el mismo hash.
    ''' </summary>
    Private Function BuscarIdFicheroPendienteSubfaseValoresPorHashYAsunto(hashHex As String, idAsunto As Integer, trans As MySqlTransaction) As Long
        ' A blank hash returns 0, the same value the callers use for "not found".
        If String.IsNullOrWhiteSpace(hashHex) Then Return 0L
        Dim sql As String = "SELECT `id_fichero_csv` FROM `dodoM_import_ficheros` WHERE LOWER(TRIM(`hash_fichero`)) = LOWER(TRIM(@h)) AND `id_asunto` = @a AND `estado_fase1_staging` = @pend LIMIT 1"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@h", hashHex.Trim())
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@pend", EstadoFase1DesgloseCompletado)
            Dim o As Object = cmd.ExecuteScalar()
            ' No row matching the hash, asunto and desglose-completed state also gives 0.
            If o Is Nothing OrElse o Is DBNull.Value Then Return 0L
            Return Convert.ToInt64(o, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Comprueba que el fichero registrado no haya cambiado: mismo hash y tamaño que en <c>dodoM_import_ficheros</c> y estado de fase 1 en desglose listo.
    ''' </summary>
    Private Function VerificarPuedeCompletarSubfaseValores(idFichero As Long, hashHex As String, tamanoBytes As Long, trans As MySqlTransaction) As Boolean
        ' The row is read by id only, so a row that belongs to another asunto can still be
        ' detected and reported with its own message below.
        Dim sql As String = "SELECT `hash_fichero`, `tamano`, `estado_fase1_staging`, `id_asunto` FROM `dodoM_import_ficheros` WHERE `id_fichero_csv` = @id LIMIT 1"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Using dr As MySqlDataReader = cmd.ExecuteReader()
                If Not dr.Read() Then
                    UltimoError = "No existe el registro id_fichero=" & idFichero.ToString(CultureInfo.InvariantCulture) & " en dodoM_import_ficheros."
                    Return False
                End If

                ' id_asunto is read by column name, while the remaining fields are read by
                ' position in the SELECT order: 0 is the hash, 1 is the size and 2 is the state.
                If Convert.ToInt32(dr(ColIdAsunto), CultureInfo.InvariantCulture) <> _asunto Then
                    UltimoError = "El id_fichero indicado pertenece a otro asunto."
                    Return False
                End If

                ' A NULL state becomes "" and therefore fails the comparison against
                ' EstadoFase1DesgloseCompletado.
                Dim estadoFase As String = If(dr.IsDBNull(2), "", Convert.ToString(dr(2), CultureInfo.InvariantCulture).Trim())
                If Not String.Equals(estadoFase, EstadoFase1DesgloseCompletado, StringComparison.OrdinalIgnoreCase) Then
                    UltimoError = "Solo se puede completar la subfase valores cuando el estado es DESGLOSE_COMPLETADO (actual: '" & estadoFase & "')."
                    Return False
                End If

                ' The hash check is skipped when the stored hash is NULL or the caller passes a
                ' blank hash. The comparison trims both sides and ignores case, so it accepts the
                ' lowercase hex from CalcularHashSha256HexArchivo.
                If Not dr.IsDBNull(0) AndAlso Not String.IsNullOrWhiteSpace(hashHex) Then
                    Dim hReg As String = Convert.ToString(dr(0), CultureInfo.InvariantCulture).Trim()
                    If Not String.Equals(hReg, hashHex.Trim(), StringComparison.OrdinalIgnoreCase) Then
                        UltimoError = "El hash del fichero en disco no coincide con el del registro LorneRel (posible archivo distinto)."
                        Return False
                    End If
                End If

                ' The size check is skipped when tamano is NULL or tamanoBytes is negative. For
                ' example, passing -1 bypasses it, while passing 0 against a stored 10 fails.
                If Not dr.IsDBNull(1) AndAlso tamanoBytes >= 0 Then
                    Dim tamReg As Long = Convert.ToInt64(dr(1), CultureInfo.InvariantCulture)
                    If tamReg <> tamanoBytes Then
                        UltimoError = "El tamaño del fichero en disco no coincide con el registrado en LorneRel (posible archivo distinto)."
                        Return False
                    End If
                End If
            End Using
        End Using
        ' Reached only after every applicable check has passed; UltimoError is left untouched on
        ' success.
        Return True
    End Function

    ''' <summary>
    ''' Checks that the row exists for this id and for the current asunto.
    ''' </summary>
    Private Function FilaFicheroExisteParaAsuntoYId(idFichero As Long, trans As MySqlTransaction) As Boolean
        Dim sql As String = "SELECT 1 FROM `dodoM_import_ficheros` WHERE `id_fichero_csv` = @id AND `id_asunto` = @a LIMIT 1"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@a", _asunto)
            Dim o As Object = cmd.ExecuteScalar()
            Return o IsNot Nothing AndAlso Not o Is DBNull.Value
        End Using
    End Function

    ''' <summary>
    ''' Returns the trimmed state. A missing row and a NULL state both return "", which is why
    ''' ConsultarRevisionFase1Staging checks that the row exists before reading it.
    ''' </summary>
    Private Function LeerEstadoFase1StagingFichero(idFichero As Long, trans As MySqlTransaction) As String
        Dim sql As String = "SELECT `estado_fase1_staging` FROM `dodoM_import_ficheros` WHERE `id_fichero_csv` = @id AND `id_asunto` = @a LIMIT 1"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            cmd.Parameters.AddWithValue("@a", _asunto)
            Dim o As Object = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return ""
            Return Convert.ToString(o, CultureInfo.InvariantCulture).Trim()
        End Using
    End Function

    Private Function ContarFilasDesgloseParaFichero(idFichero As Long, trans As MySqlTransaction) As Integer
        ' A non-positive id counts as zero rows without running a query.
        If idFichero <= 0 Then Return 0
        ' In the fast control-id process the count comes from the control table for the file's
        ' type code, not from TablaDesglose. If the file has no registered code, the active
        ' CodTipoFicheroImportacion is used instead.
        If UsarNuevoProcesoControlIdsRapido Then
            Dim codDesgloseNuevo As String = ObtenerCodTipoFicheroPorIdFichero(idFichero, trans)
            If String.IsNullOrWhiteSpace(codDesgloseNuevo) Then codDesgloseNuevo = CodTipoFicheroImportacion
            Return ContarFilasTablaControlCsvPorCodTipo(idFichero, codDesgloseNuevo, trans)
        End If
        Dim sql As String = $"SELECT COUNT(*) FROM `{TablaDesglose}` WHERE `id_fichero` = @id"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Counts only values rows whose key matches a breakdown row of this file, using the same join
    ''' as EliminarFilasValoresParaFichero.
    ''' </summary>
    Private Function ContarFilasValoresParaFichero(idFichero As Long, trans As MySqlTransaction) As Integer
        Dim esquema As String = EsquemaActual()
        Dim colPk As String = ObtenerColumnaPkDesgloseFichero(esquema, trans)
        Dim colVa As String = ColumnaClaveDesgloseValoresEnTabla(trans)
        Dim sql As String = $"SELECT COUNT(*) FROM `{TablaDesgloseValores}` v INNER JOIN `{TablaDesglose}` d ON d.`{colPk}` = v.`{colVa}` WHERE d.`id_fichero` = @id"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Among rows of the asunto with the same hash, returns the highest id_fichero_csv, or 0 when
    ''' there are none.
    ''' </summary>
    Private Function ObtenerIdFicheroMasRecientePorHashYAsunto(hashHex As String, idAsunto As Integer, trans As MySqlTransaction) As Long
        If String.IsNullOrWhiteSpace(hashHex) Then Return 0L
        Dim sql As String = "SELECT `id_fichero_csv` FROM `dodoM_import_ficheros` WHERE LOWER(TRIM(`hash_fichero`)) = LOWER(TRIM(@h)) AND `id_asunto` = @a ORDER BY `id_fichero_csv` DESC LIMIT 1"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@h", hashHex.Trim())
            cmd.Parameters.AddWithValue("@a", idAsunto)
            Dim o As Object = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return 0L
            Return Convert.ToInt64(o, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Same as the asunto-scoped lookup, but searches across every asunto.
    ''' </summary>
    Private Function ObtenerIdFicheroMasRecientePorHash(hashHex As String, trans As MySqlTransaction) As Long
        If String.IsNullOrWhiteSpace(hashHex) Then Return 0L
        Dim sql As String = "SELECT `id_fichero_csv` FROM `dodoM_import_ficheros` WHERE LOWER(TRIM(`hash_fichero`)) = LOWER(TRIM(@h)) ORDER BY `id_fichero_csv` DESC LIMIT 1"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@h", hashHex.Trim())
            Dim o As Object = cmd.ExecuteScalar()
            If o Is Nothing OrElse o Is DBNull.Value Then Return 0L
            Return Convert.ToInt64(o, CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Solo lectura: muestra el estado registrado (BD) y los recuentos para saber si hay desglose cargado
    ''' pero la subfase valores pendiente. No escribe en MySQL.
    ''' </summary>
    Public Function ConsultarRevisionFase1Staging(idFichero As Long) As LorneRelRevisionFase1Staging
        ' The result always carries the requested id. On an invalid id, a connection failure or a
        ' missing row, only Detalle is filled and the counts and flags keep their defaults.
        Dim r As New LorneRelRevisionFase1Staging() With {.IdFichero = idFichero}
        UltimoError = ""
        If idFichero <= 0 Then
            r.Detalle = "id_fichero no válido."
            Return r
        End If
        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = ex.Message
            r.Detalle = UltimoError
            Return r
        End Try
        AsegurarFicheroCsvPreconsultaSiConexionLista()
        ' Every query below runs without a transaction, because this method only reads.
        Dim tn As MySqlTransaction = Nothing
        If Not FilaFicheroExisteParaAsuntoYId(idFichero, tn) Then
            r.Detalle = "No hay registro en dodoM_import_ficheros con ese id_fichero para el asunto actual."
            Return r
        End If
        r.EstadoEnBaseDatos = LeerEstadoFase1StagingFichero(idFichero, tn)
        r.FilasEnDesglose = ContarFilasDesgloseParaFichero(idFichero, tn)
        r.FilasEnValores = ContarFilasValoresParaFichero(idFichero, tn)
        ' Two zero counts also count as a match, which is why the flags below additionally require
        ' at least one breakdown row.
        r.ValoresCoincidenConDesglose = (r.FilasEnDesglose = r.FilasEnValores)
        Dim est As String = r.EstadoEnBaseDatos
        Dim stagingOk As Boolean = String.Equals(est, EstadoFase1StagingCompletado, StringComparison.OrdinalIgnoreCase)
        Dim desglosePendiente As Boolean = String.Equals(est, EstadoFase1DesgloseCompletado, StringComparison.OrdinalIgnoreCase)
        Dim registradoPendiente As Boolean = String.Equals(est, EstadoFase1FicheroRegistrado, StringComparison.OrdinalIgnoreCase)
        ' Fully OK needs the completed state, at least one breakdown row and equal counts. For
        ' example, STAGING_COMPLETADO with 0 breakdown rows and 0 values rows is not OK.
        r.Fase1StagingCompletamenteOk = stagingOk AndAlso r.FilasEnDesglose > 0 AndAlso r.ValoresCoincidenConDesglose
        ' Suggests the values subphase when the desglose is done and has rows, or when staging is
        ' marked complete but the counts differ. For example, STAGING_COMPLETADO with 100
        ' breakdown rows and 80 values rows is a repair case.
        r.SugiereCompletarSubfaseValores = (desglosePendiente AndAlso r.FilasEnDesglose > 0) OrElse
            (stagingOk AndAlso r.FilasEnDesglose > 0 AndAlso Not r.ValoresCoincidenConDesglose)
        ' An empty or NULL state is shown as a placeholder so the message never shows an empty
        ' pair of quotes.
        r.Detalle = $"Estado BD='{If(String.IsNullOrEmpty(est), "(vacío/NULL)", est)}'; filas {TablaDesglose}={r.FilasEnDesglose.ToString(CultureInfo.InvariantCulture)}; filas {TablaDesgloseValores}={r.FilasEnValores.ToString(CultureInfo.InvariantCulture)}."
        ' Only the first matching branch adds text. Other combinations, such as
        ' DESGLOSE_COMPLETADO with 0 rows or an unrecognised state, keep only the counts.
        If r.Fase1StagingCompletamenteOk Then
            r.Detalle &= " Las dos subfases están coherentes."
        ElseIf registradoPendiente AndAlso r.FilasEnDesglose > 0 Then
            r.Detalle &= " Inconsistencia: REGISTRADO con desglose ya cargado; requiere revisión manual o reimportación con limpieza."
        ElseIf registradoPendiente AndAlso r.FilasEnDesglose = 0 Then
            r.Detalle &= " Pendiente de subfase desglose (use ProcesarFicheroCompleto)."
        ElseIf desglosePendiente AndAlso r.FilasEnDesglose > 0 Then
            r.Detalle &= " Pendiente o incompleta la subfase de ids de control por asunto."
        ElseIf stagingOk AndAlso Not r.ValoresCoincidenConDesglose AndAlso r.FilasEnDesglose > 0 Then
            r.Detalle &= " El estado indica STAGING_COMPLETADO pero desglose y valores no cuadran; se puede reparar re-ejecutando la subfase valores."
        End If
        Return r
    End Function

    ''' <summary>
    ''' Panel LorneRel / importación desde carpeta: localiza el fichero en <c>dodoM_import_ficheros</c>
    ''' (mismo hash e id_asunto) y completa la subfase de valores si solo quedó el desglose.
    ''' </summary>
    Public Function AsegurarFase1StagingCompleta(rutaFichero As String, Optional idFichero As Long = 0, Optional progresoFilas As IProgress(Of LorneRelProgresoFilas) = Nothing) As Boolean
        ' The result is reported as a Boolean, and any reason for failure is left in UltimoError.
        UltimoError = ""

        ' Flujo nuevo: no se recalcula el hash; se comprueba el staging del id_fichero proporcionado.
        If UsarNuevoProcesoControlIdsRapido AndAlso idFichero > 0 Then
            Try
                _cnx.AbrirConexion(True)
            Catch ex As Exception
                UltimoError = ex.Message
                Return False
            End Try
            ' Runs before the count and the type-code hint below, with no transaction.
            SincronizarTipoFicheroImportacionDesdeIdFichero(idFichero, Nothing)
            ' UltimoIdFichero is set even when the check that follows fails.
            UltimoIdFichero = idFichero
            If ContarFilasDesgloseParaFichero(idFichero, Nothing) <= 0 Then
                Dim codActual As String = ObtenerCodTipoFicheroPorIdFichero(idFichero, Nothing)
                Dim pistaCod As String = ""
                ' The hint is added only when the id's registered code differs from the active
                ' one. For example, an id registered as SDUMP while WDUMP is active adds a
                ' sentence naming both codes.
                If Not String.IsNullOrWhiteSpace(codActual) AndAlso Not String.Equals(codActual, CodTipoFicheroImportacion, StringComparison.OrdinalIgnoreCase) Then
                    pistaCod = $" El combo activo es {CodTipoFicheroImportacion} pero el id_fichero está registrado como {codActual}."
                End If
                UltimoError = $"No hay filas de staging csv para id_fichero={idFichero.ToString(CultureInfo.InvariantCulture)}.{pistaCod} Ejecute fase 1 con el tipo de fichero correcto (WDUMP/SDUMP)."
                Return False
            End If
            ' In this path any staging rows at all mean success; the state and the values count
            ' are not inspected.
            Return True
        End If

        ' Without an id, or outside the fast process, the file must exist on disk so that it can
        ' be hashed.
        If String.IsNullOrWhiteSpace(rutaFichero) OrElse Not File.Exists(rutaFichero) Then
            UltimoError = "No existe el fichero: " & rutaFichero
            Return False
        End If

        Dim h As String
        Try
            ' Hashing reads the whole file. Read errors are reported with their own prefix, before
            ' the database is touched.
            h = CalcularHashSha256HexArchivo(rutaFichero)
        Catch ex As Exception
            UltimoError = "No se pudo calcular hash del fichero: " & ex.Message
            Return False
        End Try

        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = ex.Message
            Return False
        End Try

        AsegurarFicheroCsvPreconsultaSiConexionLista()

        Dim trPre As MySqlTransaction = Nothing
        Dim idF As Long = idFichero

        ' In the fast process without an id, the newest id matching the hash is recorded and
        ' returned as success without counting any rows.
        If UsarNuevoProcesoControlIdsRapido Then
            If idF <= 0 Then
                idF = ObtenerIdFicheroMasRecientePorHashYAsunto(h, _asunto, trPre)
            End If
            If idF <= 0 Then
                UltimoError = "No se encontró id_fichero en dodoM_import_ficheros para este archivo (hash) y asunto."
                Return False
            End If
            UltimoIdFichero = idF
            Return True
        End If

        ' The older path first prefers a row whose values subphase is still pending, and falls
        ' back to the newest row with the same hash.
        If idF <= 0 Then
            idF = BuscarIdFicheroPendienteSubfaseValoresPorHashYAsunto(h, _asunto, trPre)
            If idF <= 0 Then idF = ObtenerIdFicheroMasRecientePorHashYAsunto(h, _asunto, trPre)
        End If
        If idF <= 0 Then
            UltimoError = "No se encontró id_fichero en LorneRel para este archivo (hash) y asunto."
            Return False
        End If

        ' This call reopens the connection and clears UltimoError, so its Detalle is the only
        ' diagnostic available afterwards.
        Dim r As LorneRelRevisionFase1Staging = ConsultarRevisionFase1Staging(idF)
        UltimoIdFichero = idF

        If r.Fase1StagingCompletamenteOk Then Return True

        ' If no repair is suggested, the review text becomes the error, or a generic message is
        ' used when Detalle is empty.
        If Not r.SugiereCompletarSubfaseValores Then
            UltimoError = If(String.IsNullOrEmpty(r.Detalle), "No se puede completar automáticamente la subfase valores.", r.Detalle)
            Return False
        End If

        ' A row marked complete but with mismatched counts is set back to
        ' EstadoFase1DesgloseCompletado in its own committed transaction, matching the state that
        ' VerificarPuedeCompletarSubfaseValores demands.
        If String.Equals(r.EstadoEnBaseDatos, EstadoFase1StagingCompletado, StringComparison.OrdinalIgnoreCase) AndAlso r.FilasEnDesglose > 0 AndAlso Not r.ValoresCoincidenConDesglose Then
            Using trReopen As MySqlTransaction = _cnx.conexion.BeginTransaction()
                Try
                    ActualizarEstadoFicheroFase1Staging(idF, EstadoFase1DesgloseCompletado, trReopen)
                    trReopen.Commit()
                Catch ex As Exception
                    Try
                        ' A failing rollback is ignored, so the message reported is the one from
                        ' the original exception.
                        trReopen.Rollback()
                    Catch
                    End Try
                    UltimoError = ex.Message
                    Return False
                End Try
            End Using
        End If

        ' Reached only when a values repair or completion was suggested; the outcome of the values
        ' subphase becomes the result.
        Return CompletarSubfaseValoresStaging(idF, rutaFichero, progresoFilas)
    End Function

    ''' <summary>
    ''' Streams the file through SHA-256 and writes two lowercase hex digits per byte with "x2",
    ''' giving 64 characters. For example, byte 0x0A becomes "0a".
    ''' </summary>
    Private Shared Function CalcularHashSha256HexArchivo(ruta As String) As String
        Using sha As SHA256 = SHA256.Create()
            Using fs As FileStream = File.OpenRead(ruta)
                Dim bytes() As Byte = sha.ComputeHash(fs)
                Dim sb As New StringBuilder(bytes.Length * 2)
                For Each b As Byte In bytes
                    sb.Append(b.ToString("x2", CultureInfo.InvariantCulture))
                Next
                Return sb.ToString()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Valores de una fila del desglose, alineados con <paramref name="columnasMysql"/>.
    ''' Aplica <see cref="LorneRelConversionValores.NormalizarTextoParaAlmacenUtf8Mb4"/> a cada celda cadena y
    ''' reglas de tipo del catálogo (<paramref name="tiposPorCampo"/>) para el texto final que se inserta en la columna del desglose.
    ''' </summary>
    Private Function PrepararValoresFilaDesglose(
            columnasMysql As List(Of String),
            celdas() As String,
            cabecerasCatalogo As List(Of String),
            tiposPorCampo As Dictionary(Of String, LorneRelTipoCampoCatalogo),
            Optional camposConTablaOrigen As HashSet(Of String) = Nothing) As Object()
        ' The output is aligned with columnasMysql. Cells missing from a shorter celdas array
        ' become NULL: with 3 columns and 2 cells, the third value is DBNull.
        If columnasMysql Is Nothing OrElse columnasMysql.Count = 0 Then Return Array.Empty(Of Object)()
        Dim v(columnasMysql.Count - 1) As Object
        For i As Integer = 0 To columnasMysql.Count - 1
            Dim valor As Object = Nothing
            If celdas IsNot Nothing AndAlso i < celdas.Length AndAlso celdas(i) IsNot Nothing Then valor = celdas(i)
            valor = NormalizarCeldaCsvParaStaging(valor)
            Dim valorParaDestino As Object = valor
            ' Conversion by type is applied only when a catalog header exists at the same index
            ' and the dictionary has a definition for it. Otherwise the normalised cell goes on
            ' unconverted.
            If tiposPorCampo IsNot Nothing AndAlso cabecerasCatalogo IsNot Nothing AndAlso i < cabecerasCatalogo.Count Then
                Dim nombreCsv As String = cabecerasCatalogo(i)
                Dim def As LorneRelTipoCampoCatalogo = Nothing
                If tiposPorCampo.TryGetValue(nombreCsv, def) Then
                    valorParaDestino = LorneRelConversionValores.ConvertirValorSegunTipo(valor, def.Tipo, def.Formato)
                End If
            End If
            ' Every value, converted or not, goes through ValorParaColumnaTextoDesglose before it
            ' is stored.
            valorParaDestino = LorneRelConversionValores.ValorParaColumnaTextoDesglose(valorParaDestino)
            ' Nothing is turned into DBNull.Value, so every slot of the array holds either a value
            ' or an explicit NULL.
            If valorParaDestino Is Nothing OrElse TypeOf valorParaDestino Is System.DBNull Then
                v(i) = DBNull.Value
            Else
                v(i) = valorParaDestino
            End If
        Next
        Return v
    End Function

    ''' <summary>
    ''' Paso 2.0 (2.7): cadenas limpiadas para almacén UTF-8 puro en <c>utf8mb4</c>; sin cambiar la cantidad de columnas del CSV virtual.
    ''' </summary>
    Private Shared Function NormalizarCeldaCsvParaStaging(valor As Object) As Object
        ' Nothing and DBNull both become Nothing. Strings are normalised for utf8mb4, and values
        ' of any other type pass through unchanged.
        If valor Is Nothing OrElse TypeOf valor Is System.DBNull Then Return Nothing
        If TypeOf valor Is String Then Return LorneRelConversionValores.NormalizarTextoParaAlmacenUtf8Mb4(DirectCast(valor, String))
        Return valor
    End Function

    ''' <summary>
    ''' Copies the discarded-cell counter into the summary. For example, with n=3 and MensajeFase1
    ''' set to Nothing, the message becomes just the warning, because the trims remove the leading
    ''' space.
    ''' </summary>
    Private Shared Sub AplicarContadorCeldasDescartadasUtf8Mb4AResumen(res As LorneRelResumenImportacion)
        If res Is Nothing Then Return
        Dim n As Integer = LorneRelConversionValores.ContadorCeldasDescartadasUtf8Mb4()
        res.CeldasDescartadasEncodingInvalido = n
        If n > 0 Then
            Dim extra As String = "Aviso: " & n.ToString(CultureInfo.InvariantCulture) &
                " celda(s) descartada(s) por encoding no válido (utf8mb4) → NULL en staging."
            res.MensajeFase1 = (If(res.MensajeFase1, "").Trim() & " " & extra).Trim()
        End If
    End Sub

    Private Function EjecutarInsertDesgloseMultiples(
            columnasMysql As List(Of String),
            filas As List(Of FilaStagingPreparada),
            idFichero As Long,
            trans As MySqlTransaction) As Boolean
        If filas Is Nothing OrElse filas.Count = 0 Then Return True
        Dim sb As New StringBuilder()
        sb.Append("INSERT INTO `").Append(TablaDesglose).Append("` (`").Append(ColDesgloseIdFichero).Append("`, `").Append(ColDesgloseNumLinea).Append("`")
        ' Columns are listed in the order of columnasMysql, so each row's Valores must follow that
        ' same order.
        If columnasMysql IsNot Nothing Then
            For Each c As String In columnasMysql
                sb.Append(", `").Append(c).Append("`")
            Next
        End If
        sb.Append(") VALUES ")
        ' The command is built directly on _cnx.conexion and attaches trans only when one is
        ' given.
        Using cmd As New MySqlCommand()
            cmd.Connection = _cnx.conexion
            If trans IsNot Nothing Then cmd.Transaction = trans
            cmd.Parameters.AddWithValue("@idf", idFichero)
            Dim nCols As Integer = If(columnasMysql Is Nothing, 0, columnasMysql.Count)
            For f As Integer = 0 To filas.Count - 1
                If f > 0 Then sb.Append(", ")
                sb.Append("(@idf, @nl").Append(f.ToString(CultureInfo.InvariantCulture))
                For k As Integer = 0 To nCols - 1
                    sb.Append(", @r").Append(f.ToString(CultureInfo.InvariantCulture)).Append("c").Append(k.ToString(CultureInfo.InvariantCulture))
                Next
                sb.Append(")")
                cmd.Parameters.AddWithValue("@nl" & f.ToString(CultureInfo.InvariantCulture), filas(f).NumLinea)
                For k As Integer = 0 To nCols - 1
                    Dim pname As String = "@r" & f.ToString(CultureInfo.InvariantCulture) & "c" & k.ToString(CultureInfo.InvariantCulture)
                    ' Each row's Valores must hold at least nCols entries; a Nothing entry is
                    ' stored as NULL.
                    Dim pv As Object = filas(f).Valores(k)
                    If pv Is Nothing OrElse TypeOf pv Is DBNull Then
                        cmd.Parameters.AddWithValue(pname, DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue(pname, pv)
                    End If
                Next
            Next
            ' CommandText is assigned only after the loop, once all the VALUES tuples have been
            ' appended.
            cmd.CommandText = sb.ToString()
            AplicarTimeoutComandoImportacion(cmd)
            ' Errors are returned as False with UltimoError set, and the caller decides what to do
            ' with its transaction.
            Try
                cmd.ExecuteNonQuery()
                Return True
            Catch ex As Exception
                UltimoError = "Error insertando lote en " & TablaDesglose & ": " & ex.Message
                Return False
            End Try
        End Using
    End Function


End Class
