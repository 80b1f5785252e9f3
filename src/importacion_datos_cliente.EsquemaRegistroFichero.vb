' Keeps the import tables' schema in line with what the importer expects, and records each
' imported file as a header row. The Asegurar* routines check the schema and add or rename
' columns, indexes and foreign keys only where they are missing, so they can be run repeatedly.
' Every statement goes through CrearComando with the caller's transaction. InsertarRegistroFichero
' writes a file's header row with its hash, size, case and phase state, and the *EnCabecera
' helpers later patch the name and type on that row. The PorCodTipo helpers derive per-case,
' per-type control table names and count or delete a file's rows in them. Several helpers ignore
' database errors and report failure only through return values or UltimoError.
Imports System.Globalization
Imports System.Security.Cryptography
Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ''' <summary>
    ''' Brings the file header table up to the expected shape and does nothing if the table is
    ''' absent. The key column is handled first: if ColFicheroId is missing, a legacy `id_fichero`
    ''' or `id` column is renamed in place, so existing ids and the auto-increment are kept rather
    ''' than recreated. Each later column is added only when absent, so repeated calls make no
    ''' changes once the table is complete.
    ''' </summary>
    Private Sub AsegurarColumnasFicheroCsv(ByVal esquema As String, ByVal trans As MySqlTransaction)
        If Not ExisteTabla(esquema, TablaFichero, trans) Then Exit Sub
        If Not ExisteColumnaEnTabla(esquema, TablaFichero, ColFicheroId, trans) Then
            ' The legacy name is checked before the generic `id`. If both exist, only `id_fichero`
            ' is renamed.
            If ExisteColumnaEnTabla(esquema, TablaFichero, ColDesgloseIdFichero, trans) Then
                Const sqlRen As String = "ALTER TABLE `" & TablaFichero & "` CHANGE COLUMN `id_fichero` `id_fichero_csv` BIGINT NOT NULL AUTO_INCREMENT"
                Using cmd As MySqlCommand = CrearComando(sqlRen, trans)
                    cmd.ExecuteNonQuery
                End Using
            ElseIf ExisteColumnaEnTabla(esquema, TablaFichero, "id", trans) Then
                Const sqlRen As String = "ALTER TABLE `" & TablaFichero & "` CHANGE COLUMN `id` `id_fichero_csv` BIGINT NOT NULL AUTO_INCREMENT"
                Using cmd As MySqlCommand = CrearComando(sqlRen, trans)
                    cmd.ExecuteNonQuery
                End Using
            End If
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaFichero, ColFicheroNombre, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaFichero & "` ADD COLUMN `" & ColFicheroNombre & "` VARCHAR(512) NULL COMMENT 'Código/nombre del archivo importado'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
            ' The column was just added and is empty, so this copies every non-blank legacy
            ' `nombre_fichero` into it. The WHERE clause keeps the copy from overwriting a value
            ' that is already set.
            If ExisteColumnaEnTabla(esquema, TablaFichero, "nombre_fichero", trans) Then
                Const copiaNombre As String = "UPDATE `" & TablaFichero & "` SET `" & ColFicheroNombre & "` = `nombre_fichero` WHERE (TRIM(IFNULL(`" & ColFicheroNombre & "`,'')) = '') AND TRIM(IFNULL(`nombre_fichero`,'')) <> ''"
                Using cmd As MySqlCommand = CrearComando(copiaNombre, trans)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaFichero, ColFicheroHash, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaFichero & "` ADD COLUMN `" & ColFicheroHash & "` VARCHAR(64) NULL COMMENT 'SHA-256 hex del contenido del fichero'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaFichero, ColFicheroTamano, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaFichero & "` ADD COLUMN `" & ColFicheroTamano & "` BIGINT NULL COMMENT 'Tamaño en bytes'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaFichero, ColIdAsunto, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaFichero & "` ADD COLUMN `" & ColIdAsunto & "` INT NULL COMMENT 'Asunto de la importación'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaFichero, ColFicheroEstadoFase1Staging, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaFichero & "` ADD COLUMN `" & ColFicheroEstadoFase1Staging & "` VARCHAR(32) NULL COMMENT 'REGISTRADO|DESGLOSE_COMPLETADO|STAGING_COMPLETADO'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
            ' Rows that exist when the state column is first created are marked as
            ' staging-completed. Rows inserted later get their state from InsertarRegistroFichero,
            ' which defaults to the registered state.
            Const rellenaEstado As String = "UPDATE `" & TablaFichero & "` SET `" & ColFicheroEstadoFase1Staging & "` = @st WHERE `" & ColFicheroEstadoFase1Staging & "` IS NULL OR TRIM(IFNULL(`" & ColFicheroEstadoFase1Staging & "`,'')) = ''"
            Using cmd As MySqlCommand = CrearComando(rellenaEstado, trans)
                cmd.Parameters.AddWithValue("@st", EstadoFase1StagingCompletado)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>Añade columnas opcionales del catálogo (tipo/formato) si no existen.</summary>
    Private Sub AsegurarColumnasCatalogoCampos(ByVal esquema As String, ByVal trans As MySqlTransaction)
        ' Same add-if-missing pattern as the file table. CargarTiposCatalogoPorCampo selects these
        ' columns, so this must run before it or its SELECT fails.
        If Not ExisteColumnaEnTabla(esquema, TablaCampos, ColIdAsunto, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaCampos & "` ADD COLUMN `" & ColIdAsunto & "` INT NULL COMMENT 'Asunto del mapeo de columnas'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaCampos, ColCatalogoTipoDato, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaCampos & "` ADD COLUMN `" & ColCatalogoTipoDato & "` VARCHAR(32) NULL COMMENT 'TEXTO,FECHA,ENTERO,DECIMAL,BOOLEANO'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaCampos, ColCatalogoFormato, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaCampos & "` ADD COLUMN `" & ColCatalogoFormato & "` VARCHAR(64) NULL COMMENT 'Patrón DateTime.TryParseExact ej. dd-MMM-yyyy'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaCampos, ColCatalogoCampoTablaIds, trans) Then
            Const sql As String = "ALTER TABLE `" & TablaCampos & "` ADD COLUMN `" & ColCatalogoCampoTablaIds & "` VARCHAR(128) NULL COMMENT 'Columna id destino en DodoM_import_*_ids'"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Maps each catalogue field of the current _asunto to its parsed data type and resolved
    ''' format. Keys ignore case and blank field names are skipped. When a field appears in several
    ''' rows, the first row read wins, so "Fecha" and "FECHA" yield one entry.
    ''' </summary>
    Private Function CargarTiposCatalogoPorCampo(ByVal trans As MySqlTransaction) As Dictionary(Of String, LorneRelTipoCampoCatalogo)
        Dim dict As New Dictionary(Of String, LorneRelTipoCampoCatalogo)(StringComparer.OrdinalIgnoreCase)
        Const sql As String = "SELECT `campo`, `" & ColCatalogoTipoDato & "`, `" & ColCatalogoFormato & "` FROM `" & TablaCampos & "` WHERE `" & ColIdAsunto & "` = @a"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            Using dr As MySqlDataReader = cmd.ExecuteReader
                While dr.Read
                    Dim campo As String = If(dr.IsDBNull(0), "", Convert.ToString(dr(0), CultureInfo.InvariantCulture).Trim())
                    If campo.Length = 0 Then Continue While
                    Dim tipoRaw As String = If(dr.IsDBNull(1), "", Convert.ToString(dr(1), CultureInfo.InvariantCulture))
                    Dim formatoRaw As String = If(dr.IsDBNull(2), "", Convert.ToString(dr(2), CultureInfo.InvariantCulture))
                    ' The empty second and third arguments mean the format comes only from the
                    ' field name and the catalogue's raw format.
                    Dim fmt As String = LorneRelConversionValores.ResolverFormatoImportacion(campo, "", "", formatoRaw)
                    Dim entry As New LorneRelTipoCampoCatalogo With {
                        .Tipo = LorneRelConversionValores.ParseTipoDatoCatalogo(tipoRaw),
                        .Formato = fmt
                    }
                    If Not dict.ContainsKey(campo) Then dict(campo) = entry
                End While
            End Using
        End Using
        Return dict
    End Function

    ''' <summary>
    ''' Adds the file id and line number columns to the breakdown table if absent. It then adds the
    ''' mirror key column when one applies, so SincronizarColumnaIdDesgloseEspejoEnDesglose has a
    ''' column to fill.
    ''' </summary>
    Private Sub AsegurarColumnasMetadatoDesglose(ByVal esquema As String, ByVal trans As MySqlTransaction)
        If Not ExisteColumnaEnTabla(esquema, TablaDesglose, ColDesgloseIdFichero, trans) Then
            Dim sql As String = "ALTER TABLE `" & TablaDesglose & "` ADD COLUMN `" & ColDesgloseIdFichero & "` BIGINT NULL"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If

        If Not ExisteColumnaEnTabla(esquema, TablaDesglose, ColDesgloseNumLinea, trans) Then
            Dim sql As String = "ALTER TABLE `" & TablaDesglose & "` ADD COLUMN `" & ColDesgloseNumLinea & "` INT NULL"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If

        AsegurarColumnaIdDesgloseEspejoEnDesgloseSiAplica(esquema, trans)
    End Sub

    ''' <summary>
    ''' Lists the foreign-key constraints that use one column, with the table and column each
    ''' references. KEY_COLUMN_USAGE also lists primary and unique keys, so the join to
    ''' TABLE_CONSTRAINTS keeps only rows of type FOREIGN KEY. Blank arguments return an empty list
    ''' without querying.
    ''' </summary>
    Private Function CargarForeignKeysPorColumna(ByVal esquema As String, ByVal tabla As String, ByVal columna As String, ByVal trans As MySqlTransaction) As List(Of FkColumnaInfo)
        Dim lista As New List(Of FkColumnaInfo)
        If String.IsNullOrEmpty(esquema) OrElse String.IsNullOrEmpty(tabla) OrElse String.IsNullOrEmpty(columna) Then Return lista
        Const sql As String = "SELECT k.CONSTRAINT_NAME, IFNULL(k.REFERENCED_TABLE_NAME,''), IFNULL(k.REFERENCED_COLUMN_NAME,'') " &
                              "FROM information_schema.KEY_COLUMN_USAGE k " &
                              "INNER JOIN information_schema.TABLE_CONSTRAINTS t ON t.CONSTRAINT_SCHEMA = k.CONSTRAINT_SCHEMA AND t.TABLE_NAME = k.TABLE_NAME AND t.CONSTRAINT_NAME = k.CONSTRAINT_NAME " &
                              "WHERE k.TABLE_SCHEMA = @s AND k.TABLE_NAME = @t AND k.COLUMN_NAME = @c AND t.CONSTRAINT_TYPE = 'FOREIGN KEY'"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@s", esquema)
            cmd.Parameters.AddWithValue("@t", tabla)
            cmd.Parameters.AddWithValue("@c", columna)
            Using dr As MySqlDataReader = cmd.ExecuteReader
                While dr.Read
                    Dim row As New FkColumnaInfo() With {
                        .Nombre = If(dr.IsDBNull(0), "", Convert.ToString(dr(0), CultureInfo.InvariantCulture).Trim),
                        .TablaRef = If(dr.IsDBNull(1), "", Convert.ToString(dr(1), CultureInfo.InvariantCulture).Trim),
                        .ColumnaRef = If(dr.IsDBNull(2), "", Convert.ToString(dr(2), CultureInfo.InvariantCulture).Trim)
                    }
                    lista.Add(row)
                End While
            End Using
        End Using
        Return lista
    End Function

    ''' <summary>
    ''' Makes the breakdown table's file id reference the file header's key. Any foreign key on that
    ''' column that points elsewhere is dropped. The list is then read again, and if a correct
    ''' constraint already exists nothing more is done. Otherwise a named index and a constraint
    ''' with ON UPDATE CASCADE are added. Because there is no ON DELETE clause, MySQL's default
    ''' applies: a header row that still has breakdown rows cannot be deleted.
    ''' </summary>
    Private Sub AsegurarForeignKeyDesgloseAFichero(ByVal esquema As String, ByVal trans As MySqlTransaction)
        If String.IsNullOrEmpty(esquema) Then Exit Sub
        If Not ExisteTabla(esquema, TablaDesglose, trans) Then Exit Sub
        If Not ExisteTabla(esquema, TablaFichero, trans) Then Exit Sub
        If Not ExisteColumnaEnTabla(esquema, TablaDesglose, ColDesgloseIdFichero, trans) Then Exit Sub
        If Not ExisteColumnaEnTabla(esquema, TablaFichero, ColFicheroId, trans) Then Exit Sub

        Dim fks = CargarForeignKeysPorColumna(esquema, TablaDesglose, ColDesgloseIdFichero, trans)
        For Each fk In fks
            ' A constraint without a name cannot be referenced in DROP FOREIGN KEY, so it is
            ' skipped.
            If fk Is Nothing OrElse String.IsNullOrWhiteSpace(fk.Nombre) Then Continue For
            If String.Equals(fk.TablaRef, TablaFichero, StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(fk.ColumnaRef, ColFicheroId, StringComparison.OrdinalIgnoreCase) Then
                Continue For
            End If
            Dim sqlDropFk As String = "ALTER TABLE `" & TablaDesglose & "` DROP FOREIGN KEY `" & fk.Nombre & "`"
            Using cmd As MySqlCommand = CrearComando(sqlDropFk, trans)
                cmd.ExecuteNonQuery()
            End Using
        Next

        ' This second read reflects the drops above. If a constraint with the right target
        ' survived, the method stops here and no duplicate constraint is created.
        Dim yaOk = CargarForeignKeysPorColumna(esquema, TablaDesglose, ColDesgloseIdFichero, trans)
        For Each fk In yaOk
            If fk IsNot Nothing AndAlso String.Equals(fk.TablaRef, TablaFichero, StringComparison.OrdinalIgnoreCase) _
               AndAlso String.Equals(fk.ColumnaRef, ColFicheroId, StringComparison.OrdinalIgnoreCase) Then
                Exit Sub
            End If
        Next

        ' The index name is "ix_", then the length-limited table name, then "_idf". The index is
        ' created only if no index with that name already exists.
        Dim idx As String = "ix_" & LimitarIdentificadorSql(TablaDesglose, 40) & "_idf"
        If Not ExisteIndice(esquema, TablaDesglose, idx, trans) Then
            Dim sqlIdx As String = "ALTER TABLE `" & TablaDesglose & "` ADD KEY `" & idx & "` (`" & ColDesgloseIdFichero & "`)"
            Using cmd As MySqlCommand = CrearComando(sqlIdx, trans)
                cmd.ExecuteNonQuery()
            End Using
        End If

        ' This uses the same naming scheme with a different limit and suffix. If a constraint with
        ' this name already exists anywhere on the table, the method stops and does not add it
        ' again.
        Dim fkName As String = "fk_" & LimitarIdentificadorSql(TablaDesglose, 42) & "_fichero"
        If ExisteForeignKey(esquema, TablaDesglose, fkName, trans) Then Exit Sub

        ' Adding the constraint fails if existing breakdown rows hold file ids that are not in the
        ' header table. Any such error is swallowed, which leaves the table without the constraint
        ' and gives the caller no signal.
        Try
            Dim sqlFk As String = "ALTER TABLE `" & TablaDesglose & "` ADD CONSTRAINT `" & fkName & "` FOREIGN KEY (`" & ColDesgloseIdFichero & "`) REFERENCES `" & TablaFichero & "`(`" & ColFicheroId & "`) ON UPDATE CASCADE"
            Using cmd As MySqlCommand = CrearComando(sqlFk, trans)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Adds a BIGINT column to the breakdown table whose name matches the key column used by the
    ''' values table. It is skipped when the breakdown table's own primary key already has that
    ''' name, because no mirror is needed then.
    ''' </summary>
    Private Sub AsegurarColumnaIdDesgloseEspejoEnDesgloseSiAplica(ByVal esquema As String, ByVal trans As MySqlTransaction)
        If String.IsNullOrEmpty(esquema) OrElse Not ExisteTabla(esquema, TablaDesglose, trans) Then
            Exit Sub
        End If

        Dim pkDesglose As String = ObtenerColumnaPkDesgloseFichero(esquema, trans)
        Dim colEspejo As String = ColumnaClaveDesgloseValoresEnTabla(trans)
        If String.Equals(pkDesglose, colEspejo, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If
        If ExisteColumnaEnTabla(esquema, TablaDesglose, colEspejo, trans) Then
            Exit Sub
        End If

        Dim sql As String = "ALTER TABLE `" & TablaDesglose & "` ADD COLUMN `" & colEspejo & "` BIGINT NULL" &
                            " COMMENT 'Igual que PK " & pkDesglose & " (alinear con " & TablaDesgloseValores & ")'"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Copies the primary key into the mirror column for one file's breakdown rows only. It is
    ''' silent when the two names coincide or when the mirror column has not been created, so
    ''' AsegurarColumnaIdDesgloseEspejoEnDesglose must run first for this to have any effect.
    ''' </summary>
    Private Sub SincronizarColumnaIdDesgloseEspejoEnDesglose(ByVal idFichero As Long, ByVal trans As MySqlTransaction)
        Dim esquema As String = EsquemaActual()
        If String.IsNullOrEmpty(esquema) Then Exit Sub

        Dim pkDesglose As String = ObtenerColumnaPkDesgloseFichero(esquema, trans)
        Dim colEspejo As String = ColumnaClaveDesgloseValoresEnTabla(trans)
        If String.Equals(pkDesglose, colEspejo, StringComparison.OrdinalIgnoreCase) Then
            Exit Sub
        End If
        If Not ExisteColumnaEnTabla(esquema, TablaDesglose, colEspejo, trans) Then
            Exit Sub
        End If

        Dim sql As String = "UPDATE `" & TablaDesglose & "` SET `" & colEspejo & "` = `" & pkDesglose & "` WHERE `" & ColDesgloseIdFichero & "` = @idf"
        Using cmd As MySqlCommand = CrearComando(sql, trans)
            cmd.Parameters.AddWithValue("@idf", idFichero)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the distinct trimmed field names of the current _asunto that are importable and have
    ''' a non-blank origin table, read column and id column. Names compare without regard to case.
    ''' </summary>
    Private Function CargarCamposConTablaOrigenCompleta(ByVal trans As MySqlTransaction) As HashSet(Of String)
        Dim resultado As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim esquemaActual As String = Me.EsquemaActual()
        ' Prefers the col_or_* column names and falls back to campo_*. If neither pair is present,
        ' it sets UltimoError and returns an empty set, so callers cannot tell that case from a
        ' field list that is simply empty.
        Dim tieneColLectura As Boolean = ExisteColumnaEnTabla(esquemaActual, TablaCampos, "col_or_lectura", trans)
        Dim colLectura As String = If(tieneColLectura, "col_or_lectura", "campo_lectura")
        Dim tieneColId As Boolean = ExisteColumnaEnTabla(esquemaActual, TablaCampos, "col_or_id", trans)
        Dim colCampoId As String = If(tieneColId, "col_or_id", "campo_id")
        If Not ExisteColumnaEnTabla(esquemaActual, TablaCampos, colLectura, trans) OrElse Not ExisteColumnaEnTabla(esquemaActual, TablaCampos, colCampoId, trans) Then
            UltimoError = "No se reconoce la columna de lectura/id en diccionario (" & TablaCampos & ")."
            Return resultado
        End If

        Dim sql As String = "SELECT DISTINCT TRIM(`campo`) FROM `" & TablaCampos & "` WHERE `id_asunto` = @a AND IFNULL(`is_importable`,0) = 1 AND `tabla_origen` IS NOT NULL AND TRIM(`tabla_origen`) <> '' AND `" & colLectura & "` IS NOT NULL AND TRIM(`" & colLectura & "`) <> '' AND `" & colCampoId & "` IS NOT NULL AND TRIM(`" & colCampoId & "`) <> ''"
        ' The command is created with no text so that SqlFiltroDiccionarioTipoFichero can receive
        ' it while the extra filter is appended. CommandText is assigned only after the full SQL
        ' is built.
        Using cmd As MySqlCommand = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            sql &= SqlFiltroDiccionarioTipoFichero(cmd, trans)
            cmd.CommandText = sql
            Using dr As MySqlDataReader = cmd.ExecuteReader
                While dr.Read
                    Dim campo As String = If(dr.IsDBNull(0), "", Convert.ToString(dr(0), CultureInfo.InvariantCulture).Trim)
                    If campo.Length > 0 Then
                        resultado.Add(campo)
                    End If
                End While
            End Using
        End Using
        Return resultado
    End Function

    ''' <summary>
    ''' Inserts one header row and returns its new id. On a duplicate-key error with a non-blank
    ''' hash, it returns the id of the existing row for the same case, or -1 with UltimoError set.
    ''' id_tipo_fichero is included only when the column exists and the import type id is positive.
    ''' Examples: an initial state of " X " is stored as "X", and Nothing stores
    ''' EstadoFase1FicheroRegistrado.
    ''' </summary>
    Private Function InsertarRegistroFichero(ByVal nombreFichero As String, ByVal hashHex As String, ByVal tamanoBytes As Long, ByVal eCrear As String, ByVal fCrear As Date, ByVal idAsunto As Integer, ByVal trans As MySqlTransaction, Optional ByVal estadoFase1Inicial As String = Nothing) As Long
        Dim estadoIni As String = If(String.IsNullOrWhiteSpace(estadoFase1Inicial), EstadoFase1FicheroRegistrado, estadoFase1Inicial.Trim())
        Dim cols As New List(Of String) From {"`" & ColFicheroNombre & "`", "`" & ColFicheroHash & "`", "`" & ColFicheroTamano & "`", "`e_crear`", "`f_crear`", "`" & ColIdAsunto & "`"}
        Dim valores As New List(Of String) From {"@n", "@h", "@t", "@e", "@f", "@a"}

        If FicherosTieneColumnaTipoFichero(trans) AndAlso ObtenerIdTipoFicheroImportacion(trans) > 0 Then
            cols.Add("`id_tipo_fichero`")
            valores.Add("@idTipoFic")
        End If
        cols.Add("`" & ColFicheroEstadoFase1Staging & "`")
        valores.Add("@st")

        Dim sql As String = "INSERT INTO `" & TablaFichero & "` (" & String.Join(", ", cols) & ") VALUES (" & String.Join(", ", valores) & ")"
        Try
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@n", If(nombreFichero, ""))
                ' An empty or missing hash is stored as NULL, and a missing file name is stored as
                ' an empty string.
                cmd.Parameters.AddWithValue("@h", If(Not String.IsNullOrEmpty(hashHex), CType(hashHex, Object), DBNull.Value))
                cmd.Parameters.AddWithValue("@t", tamanoBytes)
                If String.IsNullOrWhiteSpace(eCrear) Then cmd.Parameters.AddWithValue("@e", DBNull.Value) Else cmd.Parameters.AddWithValue("@e", eCrear)
                cmd.Parameters.AddWithValue("@f", fCrear)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                If cols.Contains("`id_tipo_fichero`") Then
                    cmd.Parameters.AddWithValue("@idTipoFic", ObtenerIdTipoFicheroImportacion(trans))
                End If
                cmd.Parameters.AddWithValue("@st", estadoIni)
                cmd.ExecuteNonQuery()
                ' This is the auto-increment key generated by this INSERT on the same connection.
                Return cmd.LastInsertedId
            End Using
        Catch ex As Exception
            Dim myEx As MySqlException = TryCast(ex, MySqlException)
            ' MySQL error 1062 is a duplicate-key error. A row with the same hash in the same case
            ' is reused, and its stored name is updated to the new file name.
            If myEx IsNot Nothing AndAlso myEx.Number = 1062 AndAlso Not String.IsNullOrWhiteSpace(hashHex) Then
                Dim existenteMismoAsunto As Long = ObtenerIdFicheroMasRecientePorHashYAsunto(hashHex, idAsunto, trans)
                If existenteMismoAsunto > 0 Then
                    AsegurarNombreFicheroEnCabecera(existenteMismoAsunto, nombreFichero, trans)
                    Return existenteMismoAsunto
                End If

                ' The hash exists only under another case, so the insert is refused with that
                ' row's id in the message rather than returning the other case's row.
                Dim existenteOtroAsunto As Long = ObtenerIdFicheroMasRecientePorHash(hashHex, trans)
                If existenteOtroAsunto > 0 Then
                    UltimoError = "Error insertando en " & TablaFichero & ": hash ya existe para otro asunto (id_fichero=" & existenteOtroAsunto.ToString(CultureInfo.InvariantCulture) & ")."
                    Return -1
                End If
            End If
            UltimoError = "Error insertando en " & TablaFichero & ": " & ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Sets the stored name on a header row only when the stored name is blank or differs from the
    ''' trimmed new name. The update is limited to rows of the current _asunto. It does nothing for
    ''' a non-positive id or a blank name, and any database error is ignored.
    ''' </summary>
    Private Sub AsegurarNombreFicheroEnCabecera(ByVal idFichero As Long, ByVal nombreFichero As String, ByVal trans As MySqlTransaction)
        If idFichero <= 0 Then Exit Sub
        Dim nombre As String = If(nombreFichero, "").Trim
        If nombre.Length = 0 Then Exit Sub
        Try
            Dim sql As String = "UPDATE `" & TablaFichero & "` SET `" & ColFicheroNombre & "` = @n " &
                                "WHERE `" & ColFicheroId & "` = @id AND `" & ColIdAsunto & "` = @a AND " &
                                "(TRIM(IFNULL(`" & ColFicheroNombre & "`, '')) = '' OR `" & ColFicheroNombre & "` <> @n)"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@n", nombre)
                cmd.Parameters.AddWithValue("@id", idFichero)
                cmd.Parameters.AddWithValue("@a", _asunto)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Looks up the type id for a type code and writes it on a header row of the current _asunto. A
    ''' blank code means "WDUMP". The code is upper-cased and the SQL compares against
    ''' UPPER(TRIM(...)), so " sdump " and "SDUMP" match the same row. An unknown code, a missing
    ''' column or any error leaves the row unchanged.
    ''' </summary>
    Private Sub AsegurarTipoFicheroEnCabecera(ByVal idFichero As Long, ByVal codTipo As String, ByVal trans As MySqlTransaction)
        If idFichero <= 0 OrElse Not FicherosTieneColumnaTipoFichero(trans) Then Exit Sub
        Dim cod As String = If(String.IsNullOrWhiteSpace(codTipo), "WDUMP", codTipo.Trim.ToUpperInvariant())
        Dim idTipo As Integer = 0
        Try
            Dim sqlId As String = "SELECT `id_tipo_fichero` FROM `DodoM_import_tipos_fichero` WHERE UPPER(TRIM(`cod_tipo_fichero`)) = @c LIMIT 1"
            Using cmd As MySqlCommand = CrearComando(sqlId, trans)
                cmd.Parameters.AddWithValue("@c", cod)
                Dim v As Object = cmd.ExecuteScalar
                If v Is Nothing OrElse v Is DBNull.Value Then Exit Sub
                idTipo = Convert.ToInt32(v, CultureInfo.InvariantCulture)
            End Using
            Dim sql As String = "UPDATE `" & TablaFichero & "` SET `id_tipo_fichero` = @t WHERE `" & ColFicheroId & "` = @id AND `" & ColIdAsunto & "` = @a"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@t", idTipo)
                cmd.Parameters.AddWithValue("@id", idFichero)
                cmd.Parameters.AddWithValue("@a", _asunto)
                cmd.ExecuteNonQuery()
            End Using
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' For example, if the sanitized base is "abc" and codTipo is " SDUMP ", the tables are
    ''' DodoM_import_abc_sdump_csv and DodoM_import_abc_sdump_ids. When the case code yields no
    ''' base, the numeric _asunto is used instead. Returns False if reading the case code fails or
    ''' both yield no base.
    ''' </summary>
    Private Function ObtenerNombresTablasControlImportacionPorCodTipo(ByVal codTipo As String, ByRef tablaCsv As String, ByRef tablaIds As String, Optional ByVal trans As MySqlTransaction = Nothing) As Boolean
        tablaCsv = ""
        tablaIds = ""
        Dim tablaBase As String = SanearNombreTablaControlImportacion(ObtenerCodigoAsuntoParaNombres(trans))
        ' A failed read of the case code stops here, before the numeric fallback below is tried.
        If _codigoAsuntoNombresFallido Then Return False
        If String.IsNullOrWhiteSpace(tablaBase) Then
            tablaBase = SanearNombreTablaControlImportacion(_asunto.ToString(CultureInfo.InvariantCulture))
            If String.IsNullOrWhiteSpace(tablaBase) Then
                UltimoError = "No se pudo resolver el nombre base para tablas de control desde asuntos.asunto."
                Return False
            End If
        End If
        ' A blank type code is passed as upper-case "WDUMP". If sanitising leaves nothing, the
        ' lower-case literal "wdump" is used, so the suffix is never empty.
        Dim codSan As String = SanearNombreTablaControlImportacion(If(String.IsNullOrWhiteSpace(codTipo), "WDUMP", codTipo.Trim.ToLowerInvariant()))
        If String.IsNullOrWhiteSpace(codSan) Then codSan = "wdump"
        Dim part As String = "_" & codSan
        tablaCsv = "DodoM_import_" & tablaBase & part & "_csv"
        tablaIds = "DodoM_import_" & tablaBase & part & "_ids"
        Return True
    End Function

    ''' <summary>
    ''' Counts one file's rows in the control CSV table for a type code. It returns 0 for a
    ''' non-positive id, for names that cannot be resolved, for a missing table or on any error, so
    ''' 0 does not distinguish "no rows" from a failure.
    ''' </summary>
    Private Function ContarFilasTablaControlCsvPorCodTipo(ByVal idFichero As Long, ByVal codTipo As String, ByVal trans As MySqlTransaction) As Integer
        If idFichero <= 0 Then Return 0
        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        Try
            If Not ObtenerNombresTablasControlImportacionPorCodTipo(codTipo, tablaCsv, tablaIds, trans) OrElse String.IsNullOrWhiteSpace(tablaCsv) OrElse Not ExisteTabla(EsquemaActual(), tablaCsv, trans) Then Return 0
            Dim sql As String = "SELECT COUNT(*) FROM `" & tablaCsv & "` WHERE `" & ColDesgloseIdFichero & "` = @id"
            Using cmd As MySqlCommand = CrearComando(sql, trans)
                cmd.Parameters.AddWithValue("@id", idFichero)
                Return Convert.ToInt32(cmd.ExecuteScalar, CultureInfo.InvariantCulture)
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Deletes one file's rows from both control tables of a type, the ids table first and then the
    ''' CSV table. A table that does not exist is skipped, and errors are ignored once the names are
    ''' resolved.
    ''' </summary>
    Private Sub EliminarFilasStagingControlPorCodTipo(ByVal idFichero As Long, ByVal codTipo As String, ByVal trans As MySqlTransaction)
        If idFichero <= 0 Then Exit Sub
        Dim tablaCsv As String = ""
        Dim tablaIds As String = ""
        If Not ObtenerNombresTablasControlImportacionPorCodTipo(codTipo, tablaCsv, tablaIds, trans) Then Exit Sub
        Try
            If Not String.IsNullOrWhiteSpace(tablaIds) AndAlso ExisteTabla(EsquemaActual(), tablaIds, trans) Then
                Dim sql As String = "DELETE FROM `" & tablaIds & "` WHERE `" & ColDesgloseIdFichero & "` = @id"
                Using cmd As MySqlCommand = CrearComando(sql, trans)
                    cmd.Parameters.AddWithValue("@id", idFichero)
                    cmd.ExecuteNonQuery()
                End Using
            End If
            If Not String.IsNullOrWhiteSpace(tablaCsv) AndAlso ExisteTabla(EsquemaActual(), tablaCsv, trans) Then
                Dim sql As String = "DELETE FROM `" & tablaCsv & "` WHERE `" & ColDesgloseIdFichero & "` = @id"
                Using cmd As MySqlCommand = CrearComando(sql, trans)
                    cmd.Parameters.AddWithValue("@id", idFichero)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Checks whether a file has rows in the control table of the other file type and, if so,
    ''' returns a warning. The result starts with a space so it can be appended to another message.
    ''' It returns an empty string when there is nothing to report.
    ''' </summary>
    Private Function MensajeFilasStagingEnOtroTipo(ByVal idFichero As Long, ByVal codTipoEsperado As String, ByVal trans As MySqlTransaction) As String
        If idFichero <= 0 Then Return ""
        ' The other type is "WDUMP" when the expected code equals CodTipoFicheroSdump, ignoring
        ' case, and CodTipoFicheroSdump for any other expected code, including a blank one.
        Dim otro As String = If(String.Equals(codTipoEsperado, CodTipoFicheroSdump, StringComparison.OrdinalIgnoreCase), "WDUMP", CodTipoFicheroSdump)
        Dim n As Integer = ContarFilasTablaControlCsvPorCodTipo(idFichero, otro, trans)
        If n <= 0 Then Return ""
        Dim t As String = ""
        Dim tb As String = ""
        If Not ObtenerNombresTablasControlImportacionPorCodTipo(otro, t, tb, trans) Then Return ""
        ' Example: with CodTipoFicheroSdump expected and 3 matching rows, the result names the
        ' WDUMP CSV table (for base abc and a sanitised code of wdump, DodoM_import_abc_wdump_csv)
        ' and states that the file is registered as the expected type.
        Return " Hay " & n.ToString(CultureInfo.InvariantCulture) & " filas en " & t & " (tipo " & otro & "); el id_fichero está registrado como " & codTipoEsperado & "."
    End Function

End Class
