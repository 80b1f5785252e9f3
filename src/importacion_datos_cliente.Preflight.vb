' Runs a server-side preflight check for one imported file and gathers each result set the stored
' procedure returns into named DataTables on a result object. The entry method validates the file
' id, opens the connection and holds it open, resolves the two control table names, then calls the
' procedure with the case id, file id and those names. Each result set is named from its first
' row, and expected blocks that never arrived are replaced with a one-row informational table.
' Failures are reported through UltimoError and the result's message instead of being thrown, and
' one known procedure error also triggers a check of the deployed procedure's definition.
Imports MySqlConnector
Imports System.Globalization

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Ok becomes True only after the procedure ran and returned no ERROR block; missing expected
    ''' blocks still give Ok, with a message naming them. Returns before the connection is opened
    ''' leave the connection's auto-close untouched.
    ''' </summary>
    Public Function EjecutarPreflightImportacion(idFichero As Long, Optional trans As MySqlTransaction = Nothing, Optional log As Action(Of String) = Nothing) As LorneRelPreflightImportacionResultado
        Dim resultado As New LorneRelPreflightImportacionResultado() With {
            .IdAsunto = _asunto,
            .IdFichero = idFichero,
            .Ok = False
        }
        ' Cleared first so that, if the control table lookup fails, the code can tell whether the
        ' lookup set its own error text or a generic one is needed.
        UltimoError = ""

        If idFichero <= 0 Then
            UltimoError = "id_fichero no válido para preflight."
            resultado.Mensaje = UltimoError
            Return resultado
        End If

        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = "Conexión: " & ex.Message
            resultado.Mensaje = UltimoError
            Return resultado
        End Try

        ' Auto-close is suspended so the connection stays open across the procedure call, the
        ' reader loop and any diagnosis query. The Finally below resumes it on every path out of
        ' the following Try, including its early returns.
        _cnx.SuspenderAutoCierreConexion()

        Try
            Dim tablaCsv As String = ""
            Dim tablaIds As String = ""
            If Not ObtenerNombresTablasControlImportacion(tablaCsv, tablaIds, trans) Then
                If String.IsNullOrWhiteSpace(UltimoError) Then
                    UltimoError = "No se pudieron resolver tablas de control para preflight."
                End If
                resultado.Mensaje = UltimoError
                Return resultado
            End If
            resultado.TablaCsv = tablaCsv
            resultado.TablaIds = tablaIds
            If Not log Is Nothing Then
                log("Preflight: ejecutando sp_preflight_importacion (id_fichero=" & idFichero.ToString(CultureInfo.InvariantCulture) & ", tabla_csv=" & tablaCsv & ", tabla_ids=" & tablaIds & ").")
            End If

            Try
                Using cmd As MySqlCommand = CrearComando("sp_preflight_importacion", trans)
                    cmd.CommandType = CommandType.StoredProcedure
                    If TimeoutSegundosControlIds >= 0 Then
                        ' Negative leaves the driver default, zero means no limit, and any
                        ' positive value is raised to at least 60 seconds, so 30 becomes 60 while
                        ' 120 stays 120.
                        cmd.CommandTimeout = If(TimeoutSegundosControlIds = 0, 0, Math.Max(60, TimeoutSegundosControlIds))
                    End If
                    cmd.Parameters.AddWithValue("@p_id_asunto", _asunto)
                    cmd.Parameters.AddWithValue("@p_id_fichero", idFichero)
                    cmd.Parameters.AddWithValue("@p_tabla_csv", tablaCsv)
                    cmd.Parameters.AddWithValue("@p_tabla_ids", tablaIds)

                    Using rdr As MySqlDataReader = cmd.ExecuteReader()
                        Dim idxRs As Integer = 0
                        ' DataTable.Load moves the reader to the next result set and closes it
                        ' after the last one, so the IsClosed check is what ends the loop. Sets
                        ' with no columns are skipped through NextResult without consuming an
                        ' index.
                        Do
                            If rdr Is Nothing OrElse rdr.IsClosed Then Exit Do
                            If rdr.FieldCount <= 0 Then
                                If Not rdr.NextResult Then Exit Do
                                Continue Do
                            End If

                            idxRs += 1
                            Dim dt As New DataTable("preflight_rs_" & idxRs.ToString(CultureInfo.InvariantCulture))
                            dt.Load(rdr)
                            resultado.TotalResultSets += 1

                            Dim nombre As String = ResolverNombreBloquePreflight(dt, idxRs)
                            ' A repeated name gets its position appended, so two DESTINO_RESUMEN
                            ' blocks at positions 2 and 4 are stored as DESTINO_RESUMEN and
                            ' DESTINO_RESUMEN_4.
                            If resultado.Tablas.ContainsKey(nombre) Then
                                nombre &= "_" & idxRs.ToString(CultureInfo.InvariantCulture)
                            End If
                            resultado.Tablas(nombre) = dt
                        Loop
                    End Using
                End Using
            Catch exSp As Exception
                Dim msg As String = If(exSp.Message, "")
                ' Only this specific INSERT failure adds the definition check and the re-apply
                ' instruction; any other error is reported with its bare message.
                If msg.IndexOf("INSERT INTO tmp_preflight_ids", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    Dim diag As String = ObtenerDiagnosticoVersionSpPreflight(trans)
                    UltimoError = "Preflight importación: " & msg & " | Diagnóstico: " & diag & " | Acción: reaplica en PRE el script db/sp_preflight_importacion.sql actualizado."
                Else
                    UltimoError = "Preflight importación: " & msg
                End If
                resultado.Mensaje = UltimoError
                Return resultado
            End Try


            ' Placeholders mean callers can read each of these six names without checking for the
            ' key, while the faltantes list keeps track of which blocks were really absent.
            Dim esperados() As String = {"GLOBAL", "CASAMIENTO_IDS_RESUMEN", "CASAMIENTO_IDS_DETALLE", "DESTINO_RESUMEN", "DESTINO_DETALLE", "DICCIONARIO_DIAGNOSTICO"}
            Dim faltantes As New List(Of String)
            For Each nombre As String In esperados
                If Not resultado.Tablas.ContainsKey(nombre) Then
                    faltantes.Add(nombre)
                    resultado.Tablas(nombre) = CrearTablaPreflightInformativa("El procedimiento no devolvió este bloque en esta ejecución.")
                End If
            Next

            ' An ERROR block overrides Ok regardless of which other blocks arrived; the first
            ' row's detalle, when that column exists, becomes the message.
            If resultado.Tablas.ContainsKey("ERROR") Then
                Dim detalle As String = ""
                Dim dtErr As DataTable = resultado.Tablas("ERROR")
                If Not dtErr Is Nothing AndAlso dtErr.Rows.Count > 0 AndAlso dtErr.Columns.Contains("detalle") Then
                    detalle = Convert.ToString(dtErr.Rows(0)("detalle"), CultureInfo.InvariantCulture)
                End If
                UltimoError = If(String.IsNullOrWhiteSpace(detalle), "Preflight devolvió estado ERROR.", detalle)
                resultado.Mensaje = UltimoError
                resultado.Ok = False
                Return resultado
            End If

            resultado.Ok = True
            If faltantes.Count = 0 Then
                resultado.Mensaje = "Preflight completado correctamente."
            Else
                resultado.Mensaje = "Preflight completado con bloques faltantes: " & String.Join(", ", faltantes)
            End If
            Return resultado
        Finally
            _cnx.ReanudarAutoCierreConexion()
        End Try
    End Function


    ''' <summary>
    ''' Reads the procedure source from information_schema for the current database and reports the
    ''' newer variant only when both cur_ids and cur_dest appear in it. Any exception is folded into
    ''' the returned text, so the diagnosis never replaces the original error being reported.
    ''' </summary>
    Private Function ObtenerDiagnosticoVersionSpPreflight(Optional trans As MySqlTransaction = Nothing) As String
        Try
            Using cmd As MySqlCommand = CrearComando("SELECT ROUTINE_DEFINITION FROM information_schema.ROUTINES " &
                                                     "WHERE ROUTINE_SCHEMA = DATABASE() " &
                                                     "  AND ROUTINE_TYPE = 'PROCEDURE' " &
                                                     "  AND ROUTINE_NAME = 'sp_preflight_importacion' LIMIT 1;", trans)
                cmd.CommandType = CommandType.Text
                Dim def As String = Convert.ToString(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
                If String.IsNullOrWhiteSpace(def) Then
                    Return "no se pudo leer la definición del procedimiento en servidor."
                End If
                Dim okNew As Boolean = def.IndexOf("cur_ids", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso def.IndexOf("cur_dest", StringComparison.OrdinalIgnoreCase) >= 0
                If okNew Then
                    Return "el servidor parece tener la versión nueva (cur_ids/cur_dest)."
                End If
                Return "el servidor parece tener versión antigua (sin cur_ids/cur_dest)."
            End Using
        Catch ex As Exception
            Return "no se pudo comprobar versión del SP (" & ex.Message & ")."
        End Try
    End Function

    ''' <summary>
    ''' Names are chosen in order: the trimmed, upper-cased "bloque" value of the first row, then
    ''' "ERROR" when the first row's "estado" equals ERROR in any case, otherwise RESULTSET_n. For
    ''' example, " global " becomes GLOBAL, and a third set with no rows becomes RESULTSET_3.
    ''' </summary>
    Private Shared Function ResolverNombreBloquePreflight(dt As DataTable, indice As Integer) As String
        If Not dt Is Nothing AndAlso dt.Columns.Contains("bloque") AndAlso dt.Rows.Count > 0 Then
            Dim bloque As String = Convert.ToString(dt.Rows(0)("bloque"), CultureInfo.InvariantCulture)
            bloque = If(bloque, "").Trim().ToUpperInvariant()
            If bloque.Length > 0 Then Return bloque
        End If
        If Not dt Is Nothing AndAlso dt.Columns.Contains("estado") AndAlso dt.Rows.Count > 0 Then
            Dim estado As String = Convert.ToString(dt.Rows(0)("estado"), CultureInfo.InvariantCulture)
            If String.Equals(estado, "ERROR", StringComparison.OrdinalIgnoreCase) Then Return "ERROR"
        End If
        Return "RESULTSET_" & indice.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Builds a single row with estado INFO and the given text in detalle, the same column names
    ''' the ERROR handling reads, and turns a null message into an empty string.
    ''' </summary>
    Private Shared Function CrearTablaPreflightInformativa(mensaje As String) As DataTable
        Dim dt As New DataTable("preflight_info")
        dt.Columns.Add("estado", GetType(String))
        dt.Columns.Add("detalle", GetType(String))
        Dim row As DataRow = dt.NewRow()
        row("estado") = "INFO"
        row("detalle") = If(mensaje, "")
        dt.Rows.Add(row)
        Return dt
    End Function

End Class
