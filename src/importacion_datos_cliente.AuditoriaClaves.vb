' For one imported file, compares the distinct key values in its staging data with the distinct
' key values in each catalog-mapped target table, and returns the differences as rows of a
' DataTable. AuditarClavesBdVsFichero checks its input, opens the connection and loads the mapping
' context. It then builds one audit configuration per distinct table, key and staging column, and
' for each one reads both key sets and emits a row for every value found on only one side. Values
' found only in the file carry a suggested INSERT script. The UsarNuevoProcesoControlIdsRapido
' flag decides which staging layout is read, and setup failures are reported through UltimoError.
Imports MySqlConnector
Imports System.Text

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Always returns a table with the full column set, even when it fails early, so callers can
    ''' bind to it without checking; on early failure the reason is in UltimoError and the table has
    ''' no rows.
    ''' </summary>
    Public Function AuditarClavesBdVsFichero(ByVal idFichero As Long,
                                             Optional ByVal tablasObjetivo As IEnumerable(Of String) = Nothing,
                                             Optional ByVal incluirSoloEnBd As Boolean = True,
                                             Optional ByVal incluirSoloEnFichero As Boolean = True,
                                             Optional ByVal maxValoresPorTabla As Integer = 5000) As DataTable
        ' Column order matters: Rows.Add below passes values by position. CampoFichero fills both
        ' "campo" and "campo_fichero".
        Dim resultado As New DataTable("lorneRel_auditoria_claves")
        resultado.Columns.Add("fichero", GetType(String))
        resultado.Columns.Add("campo_id", GetType(String))
        resultado.Columns.Add("campo_lectura", GetType(String))
        resultado.Columns.Add(ColCatalogoFiltroCampo1, GetType(String))
        resultado.Columns.Add(ColCatalogoFiltroRefCampo, GetType(String))
        resultado.Columns.Add("campo", GetType(String))
        resultado.Columns.Add("tabla_destino", GetType(String))
        resultado.Columns.Add("campo_clave", GetType(String))
        resultado.Columns.Add("campo_fichero", GetType(String))
        resultado.Columns.Add("columna_staging", GetType(String))
        resultado.Columns.Add("tipo_diferencia", GetType(String))
        resultado.Columns.Add("valor_clave", GetType(String))
        resultado.Columns.Add("sql_insert_valor_nuevo", GetType(String))
        resultado.Columns.Add(ColDesgloseIdFichero, GetType(Long))

        ' Cleared first so that a message found after return belongs to this call and not to an
        ' earlier one.
        UltimoError = ""
        If idFichero <= 0 Then
            UltimoError = "id_fichero no válido para auditoría."
            Return resultado
        End If

        ' A zero or negative cap is treated as the default, for example 0 becomes 5000, so the
        ' LIMIT clauses never receive a non-positive number.
        If maxValoresPorTabla <= 0 Then maxValoresPorTabla = 5000

        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = "Conexión: " & ex.Message
            Return resultado
        End Try

        Dim esquema = EsquemaActual()
        Dim nombreFichero As String = ObtenerNombreFicheroPorId(idFichero, Nothing)
        Dim filtroTablas = CrearFiltroTablasAuditoria(tablasObjetivo)
        Dim ctx = CargarContextoMapeo(False, True, Nothing, False)

        ' Any error already set while loading the mapping is kept. The generic message is used
        ' only when nothing more specific was recorded.
        If ctx Is Nothing OrElse ctx.DestinosPorCampo Is Nothing OrElse ctx.DestinosPorCampo.Count = 0 Then
            If String.IsNullOrEmpty(UltimoError) Then
                UltimoError = "No hay mapeo de catálogo disponible para auditoría."
            End If
            Return resultado
        End If

        ' Passing Nothing means every lookup made while building the configurations runs outside a
        ' transaction.
        Dim configs = ConstruirConfiguracionesAuditoriaClaves(ctx, esquema, filtroTablas, Nothing)

        For Each cfg In configs
            ' Each side is capped separately at maxValoresPorTabla distinct values. The comparison
            ' therefore covers only what each capped query returned.
            Dim clavesFichero = LeerClavesDistinctDesdeStaging(idFichero, cfg.ColumnaDesgloseValores, maxValoresPorTabla, Nothing)
            Dim clavesBd = LeerClavesDistinctDesdeTabla(cfg.TablaDestino, cfg.CampoClave, maxValoresPorTabla, esquema, Nothing)

            ' Worked case: file keys {A,B} and database keys {B,C} give A as
            ' SOLO_EN_FICHERO_PENDIENTE_BD with an INSERT script and C as
            ' SOLO_EN_BD_NO_VIENE_EN_FICHERO. B produces no row.
            If incluirSoloEnFichero Then
                For Each clave In clavesFichero
                    ' Both sets use ordinal comparison, so "abc" and "ABC" count as different keys
                    ' even after NormalizarValorImportacion.
                    If Not clavesBd.Contains(clave) Then
                        Dim sqlInsercion = ConstruirSqlInsercionValorNuevoAuditoria(cfg, clave)
                        resultado.Rows.Add(nombreFichero, cfg.CampoId, cfg.CampoLectura, cfg.FiltroCampo1, cfg.FiltroRefCampo, cfg.CampoFichero, cfg.TablaDestino, cfg.CampoClave, cfg.CampoFichero, cfg.ColumnaDesgloseValores, "SOLO_EN_FICHERO_PENDIENTE_BD", clave, sqlInsercion, idFichero)
                    End If
                Next
            End If

            If incluirSoloEnBd Then
                For Each clave In clavesBd
                    If Not clavesFichero.Contains(clave) Then
                        resultado.Rows.Add(nombreFichero, cfg.CampoId, cfg.CampoLectura, cfg.FiltroCampo1, cfg.FiltroRefCampo, cfg.CampoFichero, cfg.TablaDestino, cfg.CampoClave, cfg.CampoFichero, cfg.ColumnaDesgloseValores, "SOLO_EN_BD_NO_VIENE_EN_FICHERO", clave, "", idFichero)
                    End If
                Next
            End If
        Next

        Return resultado
    End Function

    ''' <summary>
    ''' Names are trimmed, blank or Nothing entries are dropped, and matching ignores case. If no
    ''' usable name remains, including when the argument is Nothing, the default list of production,
    ''' union, isometric and END tables is used instead.
    ''' </summary>
    Private Function CrearFiltroTablasAuditoria(ByVal tablasObjetivo As IEnumerable(Of String)) As HashSet(Of String)
        Dim filtro As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If tablasObjetivo IsNot Nothing Then
            For Each item In tablasObjetivo
                Dim valor = If(item, "").Trim()
                If valor.Length > 0 Then filtro.Add(valor)
            Next
        End If

        If filtro.Count = 0 Then
            filtro.Add("gstpr_wm_datos_produccion_union")
            filtro.Add(TablaWmUniones)
            filtro.Add("gstpr_wm_datos_caracteristicas_union_generales")
            filtro.Add("gstpr_wm_caracteristicas_uniones_generales")
            filtro.Add(TablaWmIsometricos)
            filtro.Add("gstpr_wm_datos_caracteristicas_isometrico_generales")
            filtro.Add("gstpr_wm_end_requeridos")
            filtro.Add("gstpr_wm_end_requeridos_ri")
            filtro.Add("gstpr_wm_end_sectores")
        End If

        Return filtro
    End Function

    ''' <summary>
    ''' Turns the catalog mapping of file field to destination entries into a list of audit targets.
    ''' An entry is skipped when its staging column or key column does not exist, when its
    ''' identifiers fail EsIdentificadorSqlSeguro, or when its table is outside the filter.
    ''' </summary>
    Private Function ConstruirConfiguracionesAuditoriaClaves(ByVal ctx As LorneRelMapeoCargaContexto,
                                                              ByVal esquema As String,
                                                              ByVal filtroTablas As HashSet(Of String),
                                                              Optional ByVal trans As MySqlTransaction = Nothing) As List(Of LorneRelConfigAuditoriaClaves)
        Dim resultado As New List(Of LorneRelConfigAuditoriaClaves)()
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim tablaStaging As String = TablaDesgloseValores

        ' With the fast control process, the column-existence checks use the control staging
        ' table. If that lookup fails or yields a blank name, they fall back to
        ' TablaDesgloseValores.
        If UsarNuevoProcesoControlIdsRapido Then
            Dim nuevoFicheroControl As String = ""
            If Not ObtenerNombresTablasControlImportacion(tablaStaging, nuevoFicheroControl, trans) _
                OrElse String.IsNullOrWhiteSpace(tablaStaging) Then
                tablaStaging = TablaDesgloseValores
            End If
        End If

        For Each par In ctx.DestinosPorCampo
            Dim campoFichero = If(par.Key, "").Trim()
            If campoFichero.Length = 0 Then Continue For

            ' The file field name is sanitised the same way the staging column was named. A field
            ' whose sanitised column is absent from staging is skipped before any of its
            ' destinations are examined.
            Dim columnaStaging = SanearNombreColumnaMysql(campoFichero)
            If Not ExisteColumnaEnTabla(esquema, tablaStaging, columnaStaging, trans) Then
                Continue For
            End If

            If par.Value Is Nothing Then Continue For

            For Each dst In par.Value
                If dst Is Nothing Then Continue For

                Dim tablaOrigen = If(dst.TablaOrigen, "").Trim()
                Dim campoClave = If(dst.CampoId, "").Trim()
                If tablaOrigen.Length = 0 OrElse campoClave.Length = 0 Then Continue For
                If Not EsIdentificadorSqlSeguro(tablaOrigen) OrElse Not EsIdentificadorSqlSeguro(campoClave) Then Continue For

                If filtroTablas IsNot Nothing AndAlso filtroTablas.Count > 0 AndAlso Not filtroTablas.Contains(tablaOrigen) Then
                    Continue For
                End If

                ' Keys named like the file id column or "nombre_fichero" are never audited,
                ' whatever the mapping says.
                If String.Equals(campoClave, ColDesgloseIdFichero, StringComparison.OrdinalIgnoreCase) _
                   OrElse String.Equals(campoClave, "nombre_fichero", StringComparison.OrdinalIgnoreCase) Then
                    Continue For
                End If

                If Not ExisteColumnaEnTabla(esquema, tablaOrigen, campoClave, trans) Then
                    Continue For
                End If

                ' Deduplication key, for example "tablaX|codigo|col_codigo|Codigo". It is
                ' case-insensitive through the set's comparer, so two mapping entries that differ
                ' only in case yield one configuration.
                Dim claveInterna = tablaOrigen & "|" & campoClave & "|" & columnaStaging & "|" & campoFichero
                If vistos.Contains(claveInterna) Then
                    Continue For
                End If

                vistos.Add(claveInterna)
                resultado.Add(New LorneRelConfigAuditoriaClaves() With {
                    .TablaDestino = tablaOrigen,
                    .CampoClave = campoClave,
                    .CampoFichero = campoFichero,
                    .ColumnaDesgloseValores = columnaStaging,
                    .CampoId = campoClave,
                    .CampoLectura = If(dst.CampoLectura, "").Trim(),
                    .FiltroCampo1 = If(dst.FiltroCampo1, "").Trim(),
                    .FiltroRefCampo = If(dst.FiltroRefCampo, "").Trim()
                })
            Next
        Next

        Return resultado
    End Function

    ''' <summary>
    ''' Returns the distinct, non-null, non-empty values of one staging column for the given file,
    ''' normalised by NormalizarValorImportacion. It returns an empty set on a bad id, an unsafe
    ''' column name or a failed control-table lookup.
    ''' </summary>
    Private Function LeerClavesDistinctDesdeStaging(ByVal idFichero As Long,
                                                    ByVal columnaStaging As String,
                                                    ByVal maxValores As Integer,
                                                    Optional ByVal trans As MySqlTransaction = Nothing) As HashSet(Of String)
        Dim resultado As New HashSet(Of String)(StringComparer.Ordinal)
        If idFichero <= 0 OrElse String.IsNullOrWhiteSpace(columnaStaging) OrElse Not EsIdentificadorSqlSeguro(columnaStaging) Then
            Return resultado
        End If

        Dim sql As String
        ' The fast process keeps id_fichero on the staging table itself. The other layout reaches
        ' the file id through a join from the values table to the breakdown table on its primary
        ' key.
        If UsarNuevoProcesoControlIdsRapido Then
            Dim tablaStaging As String = ""
            Dim tablaFicheroControl As String = ""
            If Not ObtenerNombresTablasControlImportacion(tablaStaging, tablaFicheroControl, trans) OrElse String.IsNullOrWhiteSpace(tablaStaging) Then
                Return resultado
            End If
            ' Only identifier-checked names are concatenated into the query. The file id is bound
            ' as a parameter, and the cap is formatted with the invariant culture so it has no
            ' group separators.
            sql = "SELECT DISTINCT c." & "`" & columnaStaging & "`" &
                  " FROM `" & tablaStaging & "` c" &
                  " WHERE c.`id_fichero` = @id AND c.`" & columnaStaging & "` IS NOT NULL AND CAST(c.`" & columnaStaging & "` AS CHAR) <> ''" &
                  " LIMIT " & maxValores.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Else
            Dim pkDesglose As String = ObtenerColumnaPkDesgloseFichero(EsquemaActual(), trans)
            Dim campoClaveStaging As String = ColumnaClaveDesgloseValoresEnTabla(trans)
            sql = "SELECT DISTINCT v." & "`" & columnaStaging & "`" &
                  " FROM `" & TablaDesgloseValores & "` v" &
                  " INNER JOIN `" & TablaDesglose & "` d ON d.`" & pkDesglose & "` = v.`" & campoClaveStaging & "`" &
                  " WHERE d.`id_fichero` = @id AND v.`" & columnaStaging & "` IS NOT NULL AND CAST(v.`" & columnaStaging & "` AS CHAR) <> ''" &
                  " LIMIT " & maxValores.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If

        Using cmd = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@id", idFichero)
            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    resultado.Add(NormalizarValorImportacion(reader(0)))
                End While
            End Using
        End Using

        Return resultado
    End Function

    ''' <summary>
    ''' Returns the file code trimmed, or "" when the id is not positive, no row exists, the value
    ''' is NULL or the query throws. The audit then carries on with a blank file name.
    ''' </summary>
    Private Function ObtenerNombreFicheroPorId(ByVal idFichero As Long,
                                               Optional ByVal trans As MySqlTransaction = Nothing) As String
        If idFichero <= 0 Then Return ""

        Dim sql = "SELECT `cod_fichero_csv` FROM `dodoM_import_ficheros` WHERE `id_fichero_csv` = @id LIMIT 1"
        Try
            Using cmd = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@id", idFichero)
                Dim valor = cmd.ExecuteScalar()
                If valor Is Nothing OrElse valor Is DBNull.Value Then Return ""
                Return Convert.ToString(valor, System.Globalization.CultureInfo.InvariantCulture).Trim()
            End Using
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Builds a ready-to-review MySQL script that inserts the missing value into the table's
    ''' reading column. CampoLectura is used here, not the key column that was compared. The script
    ''' returns "" when the table or reading column is missing or fails the identifier check.
    ''' </summary>
    Private Shared Function ConstruirSqlInsercionValorNuevoAuditoria(ByVal cfg As LorneRelConfigAuditoriaClaves,
                                                                      ByVal valorClave As String) As String
        If cfg Is Nothing Then Return ""

        Dim tabla = If(cfg.TablaDestino, "").Trim()
        Dim campoLectura = If(cfg.CampoLectura, "").Trim()
        If tabla.Length = 0 OrElse campoLectura.Length = 0 Then Return ""
        If Not EsIdentificadorSqlSeguro(tabla) OrElse Not EsIdentificadorSqlSeguro(campoLectura) Then Return ""

        ' Backslashes and single quotes are doubled to build the literal, e.g. 10'X becomes
        ' '10''X'. A null value becomes ''.
        Dim valorSql = "'" & If(valorClave, "").Replace("\", "\\").Replace("'", "''") & "'"
        Dim campoFiltro = If(cfg.FiltroCampo1, "").Trim()
        Dim origenFiltro = If(cfg.FiltroRefCampo, "").Trim()

        ' With a filter column, the script starts by setting @valor_filtro to NULL for the user to
        ' fill in. The <=> operator is MySQL's NULL-safe equality, so an unfilled NULL still
        ' matches rows whose filter is NULL, and re-running does not duplicate them.
        If campoFiltro.Length > 0 AndAlso origenFiltro.Length > 0 AndAlso EsIdentificadorSqlSeguro(campoFiltro) Then
            Return "-- Completar @valor_filtro para " & campoFiltro & " (referencia: " & origenFiltro & ")" & vbCrLf &
                   "SET @valor_filtro = NULL;" & vbCrLf &
                   "INSERT INTO `" & tabla & "` (`" & campoLectura & "`, `" & campoFiltro & "`)" & vbCrLf &
                   "SELECT " & valorSql & ", @valor_filtro FROM DUAL" & vbCrLf &
                   "WHERE NOT EXISTS (" & vbCrLf &
                   "  SELECT 1 FROM `" & tabla & "` t WHERE t.`" & campoLectura & "` = " & valorSql & " AND t.`" & campoFiltro & "` <=> @valor_filtro" & vbCrLf &
                   ");"
        End If

        ' Without a filter, value A1 in table T and column c gives INSERT INTO `T` (`c`) SELECT
        ' 'A1' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM `T` t WHERE t.`c` = 'A1'). It inserts
        ' only when A1 is absent.
        Return "INSERT INTO `" & tabla & "` (`" & campoLectura & "`)" & vbCrLf &
               "SELECT " & valorSql & " FROM DUAL" & vbCrLf &
               "WHERE NOT EXISTS (" & vbCrLf &
               "  SELECT 1 FROM `" & tabla & "` t WHERE t.`" & campoLectura & "` = " & valorSql & vbCrLf &
               ");"
    End Function

    ''' <summary>
    ''' Reads the distinct non-null, non-empty key values currently in a target table, up to
    ''' maxValores, normalised the same way as the staging values so the two sets compare like for
    ''' like.
    ''' </summary>
    Private Function LeerClavesDistinctDesdeTabla(ByVal tabla As String,
                                                  ByVal campoClave As String,
                                                  ByVal maxValores As Integer,
                                                  ByVal esquema As String,
                                                  Optional ByVal trans As MySqlTransaction = Nothing) As HashSet(Of String)
        Dim resultado As New HashSet(Of String)(StringComparer.Ordinal)
        If String.IsNullOrWhiteSpace(tabla) OrElse String.IsNullOrWhiteSpace(campoClave) Then
            Return resultado
        End If

        If Not EsIdentificadorSqlSeguro(tabla) OrElse Not EsIdentificadorSqlSeguro(campoClave) Then
            Return resultado
        End If

        Dim sql As New StringBuilder()
        sql.Append("SELECT DISTINCT t.`").Append(campoClave).Append("` FROM `").Append(tabla).Append("` t WHERE t.`").Append(campoClave).Append("` IS NOT NULL")
        ' Tables with f_eliminar have rows with a set deletion date left out, so those rows count
        ' as absent from the database.
        If TablaTieneFeliminar(tabla, Nothing) Then
            sql.Append(" AND t.`f_eliminar` IS NULL")
        End If
        ' When the table has the asunto column, only rows of the current _asunto are read.
        If ExisteColumnaEnTabla(esquema, tabla, ColIdAsunto, trans) Then
            sql.Append(" AND t.`").Append(ColIdAsunto).Append("` = @asunto")
        End If
        sql.Append(" AND CAST(t.`").Append(campoClave).Append("` AS CHAR) <> ''")
        sql.Append(" LIMIT ").Append(maxValores.ToString(System.Globalization.CultureInfo.InvariantCulture))

        Using cmd = CrearComando(sql.ToString(), trans)
            ' The same existence check is repeated here so that @asunto is bound exactly when the
            ' query text contains it.
            If ExisteColumnaEnTabla(esquema, tabla, ColIdAsunto, trans) Then
                cmd.Parameters.AddWithValue("@asunto", _asunto)
            End If

            Using reader = cmd.ExecuteReader()
                While reader.Read()
                    resultado.Add(NormalizarValorImportacion(reader(0)))
                End While
            End Using
        End Using

        Return resultado
    End Function

End Class
