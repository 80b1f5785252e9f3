' Loads the rows of a delimited import file into MySQL staging tables as phase 1 of an import, and
' holds the connection and command helpers that this load uses. The main function first makes sure
' the schema objects exist. These are either the per-subject control tables or the breakdown and
' values tables. It then registers each header in the field catalog, adds any missing columns, and
' parses every non-blank data line into prepared rows. Those rows are written in batches inside
' transactions. A resume mode instead re-runs only the values subphase for an existing file id.
' Results and errors go to the shared UltimoError and UltimoResumen state, and every command is
' built through CrearComando, which reuses a transaction's connection or probes and reopens the
' shared service connection.
Imports MySqlConnector
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Globalization

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Returns True when phase 1 succeeds. Index 0 of lineas is the header line, and headersRaw and
    ''' nombresMysql are read with the same index, so nombresMysql must have at least as many
    ''' entries as headersRaw. A positive soloCompletarSubfaseValoresParaIdFichero switches to
    ''' resume mode, which creates no new file record.
    ''' </summary>
    Private Function EjecutarFase1StagingTrasComprobacionHash(rutaFichero As String, limpiarDesgloseAntes As Boolean, eCrear As String, lineas As List(Of String), headersRaw As String(), nombresMysql As List(Of String), hashHex As String, tamanoBytes As Long, lineasDatosNoVacias As Integer, progresoFilas As IProgress(Of LorneRelProgresoFilas), Optional soloCompletarSubfaseValoresParaIdFichero As Long = 0L) As Boolean
        ' These three lists record the catalog fields and columns created during this call, and
        ' they are copied into the summary on success.
        Dim camposNuevos As New List(Of String)()
        Dim columnasNuevasDesglose As New List(Of String)()
        Dim columnasNuevasSoloValores As New List(Of String)()
        Try
            Dim esquema As String = EsquemaActual()
            If String.IsNullOrEmpty(esquema) Then
                UltimoError = "No se pudo determinar el esquema (base de datos) de la conexión."
                If UltimoResumen IsNot Nothing Then
                    UltimoResumen.Fase1Ok = False
                    UltimoResumen.MensajeFase1 = UltimoError
                End If
                Return False
            End If
            ' Cleared so that a value resolved in an earlier run is not carried into this one.
            _columnaIdDesgloseValoresResuelta = Nothing
            ' The discarded-cell counter starts at zero for each run and is copied into the
            ' summary once the run succeeds.
            LorneRelConversionValores.ReiniciarContadorCeldasDescartadasUtf8Mb4()
            ' trans stays Nothing throughout the schema setup below, so those calls build commands
            ' through the no-transaction path of CrearComando and each one runs on its own.
            Dim trans As MySqlTransaction = Nothing
            ' Control tables are used only in the fast process outside resume mode. For example,
            ' with the fast flag True and a resume id of 42 this is False, so the legacy breakdown
            ' setup runs.
            Dim usarTablasControl As Boolean = UsarNuevoProcesoControlIdsRapido AndAlso Not (soloCompletarSubfaseValoresParaIdFichero > 0L)
            Dim tablaControlCsv As String = ""
            If usarTablasControl Then
                AsegurarColumnasFicheroCsv(esquema, trans)
                AsegurarColumnasCatalogoCampos(esquema, trans)
                If Not AsegurarTablasControlImportacionPorAsunto(trans) Then
                    If UltimoResumen IsNot Nothing Then
                        UltimoResumen.Fase1Ok = False
                        UltimoResumen.MensajeFase1 = If(String.IsNullOrWhiteSpace(UltimoError), "No se pudieron asegurar tablas de control de importación.", UltimoError)
                    End If
                    Return False
                End If
                Dim tablaControlIds As String = ""
                If Not ObtenerNombresTablasControlImportacion(tablaControlCsv, tablaControlIds, trans) Then
                    If UltimoResumen IsNot Nothing Then
                        UltimoResumen.Fase1Ok = False
                        UltimoResumen.MensajeFase1 = If(String.IsNullOrWhiteSpace(UltimoError), "No se pudo resolver tabla_csv de control.", UltimoError)
                    End If
                    Return False
                End If
            Else
                AsegurarColumnasMetadatoDesglose(esquema, trans)
                AsegurarTablaDesgloseValores(esquema, trans)
                AsegurarColumnasMetadatoDesgloseValores(esquema, trans)
                AsegurarColumnasFicheroCsv(esquema, trans)
                AsegurarForeignKeyDesgloseAFichero(esquema, trans)
                AsegurarColumnasCatalogoCampos(esquema, trans)
            End If

            ' Blank headers get a positional, 1-based name, so a blank third header becomes col_3.
            ' A field missing from the catalog is inserted with 0 and counted as new. When its
            ' column is missing, the field is marked non-importable before the ALTER, so an ALTER
            ' that throws leaves it non-importable. Every header that completes the loop ends
            ' marked importable.
            For indice As Integer = 0 To headersRaw.Length - 1
                Dim campo As String = headersRaw(indice).Trim()
                If campo.Length = 0 Then
                    campo = "col_" & (indice + 1).ToString(CultureInfo.InvariantCulture)
                End If
                Dim columnaMysql As String = nombresMysql(indice)
                If Not ExisteCampoCatalogo(campo, trans) Then
                    InsertarCampoCatalogo(campo, 0, trans)
                    camposNuevos.Add(campo)
                End If
                If usarTablasControl Then
                    If Not ExisteColumnaEnTabla(esquema, tablaControlCsv, columnaMysql, trans) Then
                        PonerCampoNoImportable(campo, trans)
                        AlterTablaAgregarColumnaTexto(tablaControlCsv, columnaMysql, trans)
                        columnasNuevasDesglose.Add(columnaMysql)
                    End If
                ElseIf Not ExisteColumnaEnTabla(esquema, TablaDesglose, columnaMysql, trans) Then
                    PonerCampoNoImportable(campo, trans)
                    AlterDesgloseAgregarColumna(columnaMysql, trans)
                    AlterDesgloseValoresAgregarColumna(columnaMysql, trans)
                    columnasNuevasDesglose.Add(columnaMysql)
                ElseIf Not ExisteColumnaEnTabla(esquema, TablaDesgloseValores, columnaMysql, trans) Then
                    AlterDesgloseValoresAgregarColumna(columnaMysql, trans)
                    columnasNuevasSoloValores.Add(columnaMysql)
                End If
                MarcarCampoImportable(campo, trans)
            Next

            ' Rebuilds the same names in the same order as the loop above, so nombresCampos(i)
            ' always pairs with nombresMysql(i).
            Dim nombresCampos As New List(Of String)()
            For indiceCampo As Integer = 0 To headersRaw.Length - 1
                Dim nombreCampo As String = headersRaw(indiceCampo).Trim()
                If nombreCampo.Length = 0 Then
                    nombreCampo = "col_" & (indiceCampo + 1).ToString(CultureInfo.InvariantCulture)
                End If
                nombresCampos.Add(nombreCampo)
            Next

            Dim tiposCatalogo As Dictionary(Of String, LorneRelTipoCampoCatalogo) = CargarTiposCatalogoPorCampo(trans)
            ' This is the exact complement of usarTablasControl, so values are written in legacy
            ' mode or in resume mode, never in the plain fast process.
            Dim completarValores As Boolean = Not UsarNuevoProcesoControlIdsRapido OrElse soloCompletarSubfaseValoresParaIdFichero > 0L
            Dim camposConTablaOrigen As HashSet(Of String) = Nothing
            Dim contextoMapeo As LorneRelMapeoCargaContexto = Nothing
            ' When values will not be written, both of these stay Nothing and are passed as
            ' Nothing to the row preparation and values calls.
            If completarValores Then
                camposConTablaOrigen = CargarCamposConTablaOrigenCompleta(trans)
                contextoMapeo = CargarContextoMapeo(True, True, trans, False)
            End If

            Dim filas As New List(Of FilaStagingPreparada)()
            For indiceLinea As Integer = 1 To lineas.Count - 1
                Dim linea As String = lineas(indiceLinea)
                If Not String.IsNullOrWhiteSpace(linea) Then
                    Dim numLinea As Integer = indiceLinea + 1
                    Dim valoresLinea As String() = ParsearLineaConSeparador(linea, _separadorFicheroImportacion)
                    Dim valoresFila As Object() = PrepararValoresFilaDesglose(nombresMysql, valoresLinea, nombresCampos, tiposCatalogo, camposConTablaOrigen)
                    filas.Add(New FilaStagingPreparada() With {.NumLinea = numLinea, .Valores = valoresFila})
                    If progresoFilas IsNot Nothing AndAlso lineasDatosNoVacias > 0 Then
                        ' Progress is reported at every multiple of the batch size and when the
                        ' count reaches lineasDatosNoVacias exactly. With a batch of 500 and 1200
                        ' rows, reports come at 500, 1000 and 1200.
                        If filas.Count Mod FilasPorLoteStaging = 0 OrElse filas.Count = lineasDatosNoVacias Then
                            progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = filas.Count, .Total = lineasDatosNoVacias, .Etapa = "Preparando filas"})
                        End If
                    End If
                End If
            Next

            Dim fase1Ok As Boolean = False
            Dim idFicheroFinal As Long = 0L
            Dim idFichero As Long = 0L
            Dim totalFilas As Integer = filas.Count

            ' Resume mode reuses the caller's file id. It checks that the hash and size allow
            ' completing the values, syncs the mirror id column, inserts the values and commits,
            ' all in one transaction, and any failure rolls the whole transaction back.
            If soloCompletarSubfaseValoresParaIdFichero > 0L Then
                idFichero = soloCompletarSubfaseValoresParaIdFichero
                UltimoIdFichero = idFichero
                ' The transaction is begun directly on the service connection rather than through
                ' IniciarTransaccionServicioLocal, so that connection must already be open here.
                Using transValores As MySqlTransaction = _cnx.conexion.BeginTransaction()
                    Try
                        If Not VerificarPuedeCompletarSubfaseValores(idFichero, hashHex, tamanoBytes, transValores) Then
                            transValores.Rollback()
                            If UltimoResumen IsNot Nothing Then
                                UltimoResumen.Fase1Ok = False
                                UltimoResumen.MensajeFase1 = UltimoError
                            End If
                            Return False
                        End If
                        SincronizarColumnaIdDesgloseEspejoEnDesglose(idFichero, transValores)
                        If Not EjecutarSubfaseInsercionValoresStaging(idFichero, filas.Count, nombresMysql, nombresCampos, tiposCatalogo, contextoMapeo, progresoFilas, transValores, camposConTablaOrigen) Then
                            transValores.Rollback()
                            If UltimoResumen IsNot Nothing Then
                                UltimoResumen.Fase1Ok = False
                                UltimoResumen.MensajeFase1 = UltimoError
                            End If
                            Return False
                        End If
                        transValores.Commit()
                    Catch ex As Exception
                        ' The rollback is wrapped so that a rollback error cannot replace the
                        ' original exception message stored below.
                        Try
                            transValores.Rollback()
                        Catch
                        End Try
                        UltimoError = ex.Message
                        If UltimoResumen IsNot Nothing Then
                            UltimoResumen.Fase1Ok = False
                            UltimoResumen.MensajeFase1 = UltimoError
                        End If
                        Return False
                    End Try
                End Using
                ' The column lists here reflect only schema changes made in this call, and the row
                ' count is the number of prepared rows.
                If UltimoResumen IsNot Nothing Then
                    UltimoResumen.CamposCatalogoNuevos = camposNuevos
                    UltimoResumen.ColumnasNuevasDesglose = columnasNuevasDesglose
                    UltimoResumen.ColumnasNuevasSoloTablaValores = columnasNuevasSoloValores
                    UltimoResumen.FilasStagingInsertadas = totalFilas
                    UltimoResumen.IdFicheroGenerado = idFichero
                    UltimoResumen.Fase1Ok = True
                    UltimoResumen.MensajeFase1 = ""
                    AplicarContadorCeldasDescartadasUtf8Mb4AResumen(UltimoResumen)
                End If
                fase1Ok = True
                idFicheroFinal = idFichero
            Else
                ' This transaction registers the file and writes the breakdown or control rows. It
                ' commits before the values subphase, which has its own transaction, so a later
                ' values failure leaves the file and breakdown rows committed in the
                ' breakdown-completed state.
                Using transDesglose As MySqlTransaction = _cnx.conexion.BeginTransaction()
                    Try
                        ' Subject-wide clearing happens only in legacy mode and only when
                        ' requested. Values rows are deleted before breakdown rows, the same order
                        ' as the per-file delete below.
                        If limpiarDesgloseAntes AndAlso Not UsarNuevoProcesoControlIdsRapido Then
                            EliminarFilasValoresPorAsunto(transDesglose)
                            EliminarDesglosePorAsunto(transDesglose)
                        End If
                        Dim nombreFichero As String = Path.GetFileName(rutaFichero)
                        ' The user is eCrear when it is not blank, otherwise _auth_id, otherwise
                        ' an empty string.
                        Dim usuario As String = If(Not String.IsNullOrWhiteSpace(eCrear), eCrear, If(_auth_id, ""))
                        idFichero = InsertarRegistroFichero(nombreFichero, hashHex, tamanoBytes, usuario, DateTime.Now, _asunto, transDesglose, EstadoFase1FicheroRegistrado)
                        ' An id of zero or less counts as a failed registration and undoes
                        ' everything in this transaction.
                        If idFichero <= 0L Then
                            transDesglose.Rollback()
                            If UltimoResumen IsNot Nothing Then
                                UltimoResumen.Fase1Ok = False
                                UltimoResumen.MensajeFase1 = If(String.IsNullOrEmpty(UltimoError), "No se pudo registrar el fichero.", UltimoError)
                            End If
                            Return False
                        End If
                        UltimoIdFichero = idFichero
                        AsegurarNombreFicheroEnCabecera(idFichero, nombreFichero, transDesglose)
                        ' The previous type code is read before it is overwritten. If it differs
                        ' from the current import type, compared case-insensitively, the staging
                        ' control rows stored under the old type are deleted.
                        Dim codTipoAnterior As String = ObtenerCodTipoFicheroPorIdFichero(idFichero, transDesglose)
                        AsegurarTipoFicheroEnCabecera(idFichero, CodTipoFicheroImportacion, transDesglose)
                        If Not String.IsNullOrWhiteSpace(codTipoAnterior) AndAlso Not String.Equals(codTipoAnterior, CodTipoFicheroImportacion, StringComparison.OrdinalIgnoreCase) Then
                            EliminarFilasStagingControlPorCodTipo(idFichero, codTipoAnterior, transDesglose)
                        End If
                        ' In the fast process, the table names are resolved again and the tables
                        ' ensured inside this transaction. This file's existing rows are deleted
                        ' first, so a re-import replaces them rather than adding duplicates.
                        If UsarNuevoProcesoControlIdsRapido Then
                            Dim tablaCsvDestino As String = ""
                            Dim tablaIdsDestino As String = ""
                            If Not ObtenerNombresTablasControlImportacion(tablaCsvDestino, tablaIdsDestino, transDesglose) Then
                                transDesglose.Rollback()
                                If UltimoResumen IsNot Nothing Then
                                    UltimoResumen.Fase1Ok = False
                                    UltimoResumen.MensajeFase1 = If(String.IsNullOrWhiteSpace(UltimoError), "No se pudo resolver tabla_csv de control.", UltimoError)
                                End If
                                Return False
                            End If
                            If Not AsegurarTablasControlImportacionPorAsunto(transDesglose) Then
                                transDesglose.Rollback()
                                If UltimoResumen IsNot Nothing Then
                                    UltimoResumen.Fase1Ok = False
                                    UltimoResumen.MensajeFase1 = UltimoError
                                End If
                                Return False
                            End If
                            ' The table name is enclosed in backticks with any embedded backtick
                            ' doubled, and the file id is sent as a parameter.
                            Dim sqlBorrar As String = "DELETE FROM `" & tablaCsvDestino.Replace("`", "``") & "` WHERE `id_fichero` = @id"
                            Using cmdBorrar As MySqlCommand = CrearComando(sqlBorrar, transDesglose)
                                cmdBorrar.Parameters.AddWithValue("@id", idFichero)
                                cmdBorrar.ExecuteNonQuery()
                            End Using
                            Dim insertadas As Integer = 0
                            ' Rows go in fixed-size batches taken with GetRange. With a batch size
                            ' of 500 and 1200 rows, the batches are 500, 500 and 200. With zero
                            ' rows the loop never runs, and the deletion alone takes effect.
                            While insertadas < filas.Count
                                Dim tamLote As Integer = Math.Min(FilasPorLoteStaging, filas.Count - insertadas)
                                Dim lote As List(Of FilaStagingPreparada) = filas.GetRange(insertadas, tamLote)
                                If Not EjecutarInsertTablaControlCsvMultiples(tablaCsvDestino, nombresMysql, lote, idFichero, transDesglose) Then
                                    transDesglose.Rollback()
                                    If UltimoResumen IsNot Nothing Then
                                        UltimoResumen.Fase1Ok = False
                                        UltimoResumen.MensajeFase1 = UltimoError
                                    End If
                                    Return False
                                End If
                                insertadas = insertadas + tamLote
                                If progresoFilas IsNot Nothing AndAlso filas.Count > 0 Then
                                    progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = Math.Min(insertadas, filas.Count), .Total = filas.Count, .Etapa = "Subfase csv control: insertando (lotes " & FilasPorLoteStaging.ToString(CultureInfo.InvariantCulture) & " filas)"})
                                End If
                            End While
                        Else
                            ' Legacy path: this file's values rows and then its breakdown rows are
                            ' removed before the batched insert, so re-running the same file does
                            ' not duplicate rows.
                            EliminarFilasValoresParaFichero(idFichero, transDesglose)
                            EliminarDesgloseParaFichero(idFichero, transDesglose)
                            Dim insertadasDesglose As Integer = 0
                            While insertadasDesglose < filas.Count
                                Dim tamLoteDesglose As Integer = Math.Min(FilasPorLoteStaging, filas.Count - insertadasDesglose)
                                Dim loteDesglose As List(Of FilaStagingPreparada) = filas.GetRange(insertadasDesglose, tamLoteDesglose)
                                If Not EjecutarInsertDesgloseMultiples(nombresMysql, loteDesglose, idFichero, transDesglose) Then
                                    transDesglose.Rollback()
                                    If UltimoResumen IsNot Nothing Then
                                        UltimoResumen.Fase1Ok = False
                                        UltimoResumen.MensajeFase1 = UltimoError
                                    End If
                                    Return False
                                End If
                                insertadasDesglose = insertadasDesglose + tamLoteDesglose
                                If progresoFilas IsNot Nothing AndAlso filas.Count > 0 Then
                                    progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = Math.Min(insertadasDesglose, filas.Count), .Total = filas.Count, .Etapa = "Subfase desglose: insertando (lotes " & FilasPorLoteStaging.ToString(CultureInfo.InvariantCulture) & " filas)"})
                                End If
                            End While
                            SincronizarColumnaIdDesgloseEspejoEnDesglose(idFichero, transDesglose)
                            ' Compares the number of breakdown ids stored for the file with the
                            ' number of prepared rows. A mismatch rolls back the whole
                            ' transaction, including the file record.
                            Dim idsDesglose As List(Of Long) = ObtenerIdsDesgloseParaFichero(idFichero, transDesglose)
                            If idsDesglose.Count <> filas.Count Then
                                UltimoError = "Inserción por lotes: se esperaban " & filas.Count.ToString(CultureInfo.InvariantCulture) & " filas en desglose y la base devolvió " & idsDesglose.Count.ToString(CultureInfo.InvariantCulture) & " ids."
                                transDesglose.Rollback()
                                If UltimoResumen IsNot Nothing Then
                                    UltimoResumen.Fase1Ok = False
                                    UltimoResumen.MensajeFase1 = UltimoError
                                End If
                                Return False
                            End If
                        End If
                        ' The state change is written in the same transaction as the rows, so it
                        ' is committed only together with them.
                        ActualizarEstadoFicheroFase1Staging(idFichero, EstadoFase1DesgloseCompletado, transDesglose)
                        transDesglose.Commit()
                    Catch ex As Exception
                        Try
                            transDesglose.Rollback()
                        Catch
                        End Try
                        UltimoError = ex.Message
                        If UltimoResumen IsNot Nothing Then
                            UltimoResumen.Fase1Ok = False
                            UltimoResumen.MensajeFase1 = UltimoError
                        End If
                        Return False
                    End Try
                End Using
                ' Runs only in legacy mode here, because resume mode took the other branch. Its
                ' failure returns False even though the breakdown data is already committed.
                If completarValores Then
                    Using transValores As MySqlTransaction = _cnx.conexion.BeginTransaction()
                        Try
                            If Not EjecutarSubfaseInsercionValoresStaging(idFichero, filas.Count, nombresMysql, nombresCampos, tiposCatalogo, contextoMapeo, progresoFilas, transValores, camposConTablaOrigen) Then
                                transValores.Rollback()
                                If UltimoResumen IsNot Nothing Then
                                    UltimoResumen.Fase1Ok = False
                                    UltimoResumen.MensajeFase1 = UltimoError
                                End If
                                Return False
                            End If
                            transValores.Commit()
                        Catch ex As Exception
                            Try
                                transValores.Rollback()
                            Catch
                            End Try
                            UltimoError = ex.Message
                            If UltimoResumen IsNot Nothing Then
                                UltimoResumen.Fase1Ok = False
                                UltimoResumen.MensajeFase1 = UltimoError
                            End If
                            Return False
                        End Try
                    End Using
                Else
                    ' In the fast process, the file is marked staging-completed outside any
                    ' transaction, and a failure here is ignored so it cannot fail phase 1.
                    Try
                        ActualizarEstadoFicheroFase1Staging(idFichero, EstadoFase1StagingCompletado, Nothing)
                    Catch
                    End Try
                End If
                If UltimoResumen IsNot Nothing Then
                    UltimoResumen.CamposCatalogoNuevos = camposNuevos
                    UltimoResumen.ColumnasNuevasDesglose = columnasNuevasDesglose
                    UltimoResumen.ColumnasNuevasSoloTablaValores = columnasNuevasSoloValores
                    UltimoResumen.FilasStagingInsertadas = totalFilas
                    UltimoResumen.IdFicheroGenerado = idFichero
                    UltimoResumen.Fase1Ok = True
                    UltimoResumen.MensajeFase1 = ""
                    AplicarContadorCeldasDescartadasUtf8Mb4AResumen(UltimoResumen)
                End If
                fase1Ok = True
                idFicheroFinal = idFichero
            End If

            ' Both follow-up steps run only after the data is committed. A type-refinement failure
            ' is appended to the phase message as a warning and does not turn success into
            ' failure.
            If fase1Ok Then
                If Not UsarNuevoProcesoControlIdsRapido Then
                    If progresoFilas IsNot Nothing Then
                        progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = 0, .Etapa = "Ajustando tipos de columnas (catálogo y datos)"})
                    End If
                    Try
                        RefinarTiposColumnasDesgloseYValoresPorCatalogo(esquema, idFicheroFinal, Nothing)
                    Catch ex As Exception
                        Dim aviso As String = " Aviso: no se pudieron parametrizar tipos de columnas (" & ex.Message & ")."
                        If UltimoResumen IsNot Nothing Then
                            UltimoResumen.MensajeFase1 = (UltimoResumen.MensajeFase1 & aviso).Trim()
                        End If
                    End Try
                End If
                ' The ID control step runs only when enabled and a file id exists. If it fails,
                ' the blocking flag decides between returning False and appending a warning.
                ' Either way the staged data stays committed, and UltimoControlIdsTrasFase1Ok
                ' records the outcome.
                If EjecutarControlIdsTrasFase1 AndAlso idFicheroFinal > 0L Then
                    If progresoFilas IsNot Nothing Then
                        progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = 0, .Etapa = "Control IDs por asunto"})
                    End If
                    Dim reportarMensaje As Action(Of String) = Nothing
                    If progresoFilas IsNot Nothing Then
                        ' Forwards each procedure message as the stage text with zero counts, so
                        ' it shows up as a status line rather than as a progress fraction.
                        reportarMensaje = Sub(mensaje As String) progresoFilas.Report(New LorneRelProgresoFilas() With {.Actual = 0, .Total = 0, .Etapa = mensaje})
                    End If
                    If Not EjecutarProcedimientoControlIdsPorAsunto(idFicheroFinal, SoloGenerarSqlControlIdsTrasFase1, Nothing, reportarMensaje, ResolverSegmentoControlIdsTrasFase1()) Then
                        UltimoControlIdsTrasFase1Ok = False
                        Dim mensajeFallo As String = If(String.IsNullOrWhiteSpace(UltimoError), "Fallo en control IDs por asunto.", UltimoError)
                        If BloquearSiFallaControlIdsTrasFase1 Then
                            UltimoError = mensajeFallo
                            If UltimoResumen IsNot Nothing Then
                                UltimoResumen.Fase1Ok = False
                                UltimoResumen.MensajeFase1 = mensajeFallo
                            End If
                            Return False
                        End If
                        If UltimoResumen IsNot Nothing Then
                            UltimoResumen.MensajeFase1 = (UltimoResumen.MensajeFase1 & " Aviso control IDs: " & mensajeFallo).Trim()
                        End If
                    Else
                        UltimoControlIdsTrasFase1Ok = True
                    End If
                End If
                Return True
            End If
            Return False
        Catch ex As Exception
            UltimoError = ex.Message
            If UltimoResumen IsNot Nothing Then
                UltimoResumen.Fase1Ok = False
                UltimoResumen.MensajeFase1 = UltimoError
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates an empty summary when none exists, so plans can be applied before or without a phase
    ''' 1 run.
    ''' </summary>
    Public Sub CompletarResumenConPlanes(planes As List(Of LorneRelPlanFilaImportacion))
        If UltimoResumen Is Nothing Then
            UltimoResumen = New LorneRelResumenImportacion()
        End If
        UltimoResumen.AplicarPlanesResueltos(planes)
    End Sub

    ''' <summary>
    ''' Returns the current database of the service connection. When there is no connection, the
    ''' name is blank or reading it throws, the fallback "intranet" is returned, so the result is
    ''' never empty.
    ''' </summary>
    Private Function EsquemaActual() As String
        Try
            If _cnx IsNot Nothing AndAlso _cnx.conexion IsNot Nothing Then
                Dim baseDatos As String = _cnx.conexion.Database
                If Not String.IsNullOrWhiteSpace(baseDatos) Then
                    Return baseDatos
                End If
            End If
        Catch
        End Try
        Return "intranet"
    End Function

    ''' <summary>
    ''' Asks the wrapper to open its connection on every call and returns the wrapper's connection
    ''' object. It returns Nothing only when no wrapper exists.
    ''' </summary>
    Private Function ObtenerConexionServicioAbierta() As MySqlConnection
        If _cnx Is Nothing Then
            Return Nothing
        End If
        _cnx.AbrirConexion(False)
        Return _cnx.conexion
    End Function

    ''' <summary>
    ''' ByRef lets the caller receive a replacement connection. A missing connection is replaced by
    ''' the service one, a broken one is closed first, and the service connection is reopened
    ''' through its wrapper while any other connection is opened directly. It throws if the result
    ''' is still not open.
    ''' </summary>
    Private Sub AsegurarConexionAbiertaParaComando(ByRef conn As MySqlConnection)
        If conn Is Nothing Then
            conn = ObtenerConexionServicioAbierta()
            If conn Is Nothing Then
                Throw New InvalidOperationException("La conexión MySQL no está inicializada.")
            End If
        ElseIf conn.State <> ConnectionState.Open Then
            If conn.State = ConnectionState.Broken Then
                Try
                    conn.Close()
                Catch
                End Try
            End If
            If _cnx IsNot Nothing AndAlso conn Is _cnx.conexion Then
                conn = ObtenerConexionServicioAbierta()
            Else
                conn.Open()
            End If
            If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then
                Throw New InvalidOperationException("La conexión MySQL no está abierta.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' With a transaction that has a connection, the command is bound to that connection and
    ''' transaction. Without one, the service connection is probed for a stuck transaction, fetched
    ''' again because the probe may have reopened it, opened if needed, and given the relaxed SQL
    ''' mode again after a reconnect.
    ''' </summary>
    Private Function CrearComando(sql As String, Optional trans As MySqlTransaction = Nothing) As MySqlCommand
        Dim conn As MySqlConnection = Nothing
        Dim transUsar As MySqlTransaction = Nothing
        If trans IsNot Nothing AndAlso trans.Connection IsNot Nothing Then
            conn = trans.Connection
            transUsar = trans
        End If
        If conn Is Nothing Then
            conn = ObtenerConexionServicioAbierta()
        End If
        If conn Is Nothing Then
            Throw New InvalidOperationException("La conexión MySQL no está inicializada.")
        End If
        AsegurarConexionAbiertaParaComando(conn)
        If transUsar Is Nothing Then
            LimpiarTransaccionHuérfana(conn)
            conn = ObtenerConexionServicioAbierta()
            If conn Is Nothing Then
                Throw New InvalidOperationException("La conexión MySQL no está inicializada.")
            End If
            AsegurarConexionAbiertaParaComando(conn)
            ReaplicarSqlModeRelajadoSiReconectado(conn)
        End If
        Dim cmd As New MySqlCommand(sql, conn)
        ' The transaction is attached only when it belongs to the command's own connection, so it
        ' is never attached to a different connection.
        If transUsar IsNot Nothing AndAlso transUsar.Connection IsNot Nothing AndAlso transUsar.Connection Is cmd.Connection Then
            cmd.Transaction = transUsar
        End If
        If cmd.Connection Is Nothing Then
            Throw New InvalidOperationException("MySqlCommand sin conexión asignada.")
        End If
        AplicarTimeoutComandoImportacion(cmd)
        Return cmd
    End Function

    ''' <summary>
    ''' A configured value of zero or less becomes 0, which ADO.NET treats as no time limit. Any
    ''' positive value is used as seconds.
    ''' </summary>
    Private Sub AplicarTimeoutComandoImportacion(cmd As MySqlCommand)
        If cmd Is Nothing Then
            Return
        End If
        If TimeoutSegundosControlIds <= 0 Then
            cmd.CommandTimeout = 0
            Return
        End If
        cmd.CommandTimeout = TimeoutSegundosControlIds
    End Sub

    ''' <summary>
    ''' Runs SELECT 1 with a 15-second limit. Only active-transaction or corrupt-protocol errors
    ''' cause a close and reopen, and any other probe error is ignored and the connection is left as
    ''' it is.
    ''' </summary>
    Private Sub LimpiarTransaccionHuérfana(conn As MySqlConnection)
        If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then
            Return
        End If
        Try
            Using cmd As New MySqlCommand("SELECT 1", conn)
                cmd.CommandTimeout = 15
                cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            If Not EsErrorTransaccionActivaNoAsignada(ex) AndAlso Not EsErrorProtocoloConexionCorrupta(ex) Then
                Return
            End If
            Try
                conn.Close()
            Catch
            End Try
            If _cnx IsNot Nothing AndAlso conn Is _cnx.conexion Then
                _cnx.AbrirConexion(False)
            Else
                conn.Open()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Walks the exception and all its inner exceptions, comparing lowercased messages. AndAlso
    ''' binds tighter than OrElse, so the third test needs both "packet" and "corrupt".
    ''' </summary>
    Private Shared Function EsErrorProtocoloConexionCorrupta(ex As Exception) As Boolean
        Dim actual As Exception = ex
        While actual IsNot Nothing
            Dim mensaje As String = If(actual.Message, "").ToLowerInvariant()
            If mensaje.Contains("expected to read") OrElse mensaje.Contains("got 0x01") OrElse mensaje.Contains("packet") AndAlso mensaje.Contains("corrupt") Then
                Return True
            End If
            actual = actual.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' conn is passed ByVal, so a reopened service connection replaces only the local copy. When
    ''' the SELECT 1 probe fails, the service connection is closed and reopened, but False is still
    ''' returned.
    ''' </summary>
    Private Function VerificarConexionSaludable(conn As MySqlConnection) As Boolean
        If conn Is Nothing Then
            Return False
        End If
        If conn.State = ConnectionState.Broken Then
            Try
                conn.Close()
            Catch
            End Try
        End If
        If conn.State <> ConnectionState.Open Then
            If _cnx IsNot Nothing AndAlso conn Is _cnx.conexion Then
                conn = ObtenerConexionServicioAbierta()
            Else
                Try
                    conn.Open()
                Catch
                    Return False
                End Try
            End If
        End If
        If conn Is Nothing OrElse conn.State <> ConnectionState.Open Then
            Return False
        End If
        Try
            Using cmd As New MySqlCommand("SELECT 1", conn)
                cmd.CommandTimeout = 15
                cmd.ExecuteScalar()
            End Using
            Return True
        Catch
            If _cnx IsNot Nothing AndAlso conn Is _cnx.conexion Then
                Try
                    _cnx.CerrarConexion()
                Catch
                End Try
                Try
                    _cnx.AbrirConexion(False)
                Catch
                End Try
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Probes and clears a stuck transaction, fetches the service connection again, and checks its
    ''' health before beginning the transaction. It throws if the health check fails.
    ''' </summary>
    Private Function IniciarTransaccionServicioLocal() As MySqlTransaction
        Dim conn As MySqlConnection = ObtenerConexionServicioAbierta()
        If conn Is Nothing Then
            Throw New InvalidOperationException("La conexión MySQL no está inicializada.")
        End If
        LimpiarTransaccionHuérfana(conn)
        conn = ObtenerConexionServicioAbierta()
        If Not VerificarConexionSaludable(conn) Then
            Throw New InvalidOperationException("No se pudo establecer una conexión MySQL válida para iniciar la transacción. Cierre y vuelva a abrir LorneRel o reinicie la sesión.")
        End If
        Return conn.BeginTransaction()
    End Function

    ''' <summary>
    ''' Matches known English phrases for a command whose transaction is not the connection's active
    ''' one, anywhere in the inner-exception chain.
    ''' </summary>
    Private Shared Function EsErrorTransaccionActivaNoAsignada(ex As Exception) As Boolean
        Dim actual As Exception = ex
        While actual IsNot Nothing
            Dim mensaje As String = If(actual.Message, "").ToLowerInvariant()
            If mensaje.Contains("active transaction") OrElse mensaje.Contains("not the connection's active transaction") OrElse mensaje.Contains("associated with this command is not") Then
                Return True
            End If
            actual = actual.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' True only when a single message mentions a disposed object, in English or Spanish, and also
    ''' names MySqlTransaction.
    ''' </summary>
    Private Shared Function EsErrorTransaccionDesechada(ex As Exception) As Boolean
        Dim actual As Exception = ex
        While actual IsNot Nothing
            Dim mensaje As String = If(actual.Message, "").ToLowerInvariant()
            If mensaje.Contains("objeto desechado") OrElse mensaje.Contains("disposed object") Then
                If mensaje.Contains("mysqltransaction") Then
                    Return True
                End If
            End If
            actual = actual.InnerException
        End While
        Return False
    End Function

    ''' <summary>
    ''' Recognises either of the two foreign-key column names of the values table, ignoring case. An
    ''' empty or null name returns False.
    ''' </summary>
    Private Function EsNombreColumnaFkDesgloseValores(nombreColumna As String) As Boolean
        If String.IsNullOrEmpty(nombreColumna) Then
            Return False
        ElseIf String.Equals(nombreColumna, ColValoresIdDesgloseCsv, StringComparison.OrdinalIgnoreCase) Then
            Return True
        ElseIf String.Equals(nombreColumna, ColValoresIdDesglose, StringComparison.OrdinalIgnoreCase) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
