Imports MySqlConnector

Partial Public Class importacion_datos_cliente

    ' =====================================================================================
    ' CONSTANTES — alineadas con el script SQL del cliente
    ' =====================================================================================

    ' =====================================================================================
    ' CAMPOS
    ' =====================================================================================

    ' =====================================================================================
    ' TABLAS DE CONTROL IDs — DINÁMICAS (réplicas _ids)
    '
    ' El diccionario declara por columna del CSV:
    '    col_or_id      = nombre FÍSICO en la tabla de carga     (ej. "IsoCode_Pipe 1")
    '    campo_tabla_ids= nombre FÍSICO en la tabla de control   (ej. "ISOMETRICO_origen_1")
    '    tabla_destino  = tabla de control                       (ej. "dodoM_import_isometricos_ids")
    '    tabla_origen   = catálogo BravaNix de referencia        (ej. "gstpr_wm_isometricos")
    '
    ' Las columnas "físicas" del CSV nunca coinciden con el catálogo BravaNix y se guardan tal
    ' cual llegan (TEXT). El nombre lógico (campo_tabla_ids) lo definimos según la tabla_origen:
    '   - tabla_origen = gstpr_wm_isometricos → id_isometrico
    '   - tabla_origen = gstpr_wm_tramos      → id_tramo
    '   - tabla_origen = gstpr_wm_uniones     → id_union
    ' =====================================================================================


    ''' <summary>
    ''' Devuelve las columnas de catálogo (isométrico / tramo / unión) que definen las claves
    ''' en BravaNix.  El nombre destino se toma de <c>campo_tabla_ids</c> si existe (si no, de
    ''' <c>col_or_id</c>) y la columna origen de <c>col_or_id</c>.  El nombre lógico se obtiene
    ''' de <c>tabla_origen</c> para respetar el catálogo real.  `is_fecha` permite detectar
    ''' columnas DATE.
    ''' </summary>
    Private Function CargarColumnasTablaIdsDesdeDiccionario(trans As MySqlTransaction) As List(Of ColumnaTablaIdsMeta)
        Dim lst As New List(Of ColumnaTablaIdsMeta)
        Dim esquema = EsquemaActual()
        ' The query adapts to which optional columns the dictionary table has. If it has neither
        ' campo_tabla_ids nor col_or_id, an empty list is returned.
        Dim tieneColOrId As Boolean = ExisteColumnaEnTabla(esquema, TablaCampos, "col_or_id", trans)
        Dim tieneCol As Boolean = ExisteColumnaEnTabla(esquema, TablaCampos, ColCatalogoCampoTablaIds, trans)
        Dim tieneIsFecha As Boolean = ExisteColumnaEnTabla(esquema, TablaCampos, "is_fecha", trans)

        Dim selectCampos As String
        Dim exprFicheroCsv As String
        Dim exprNombreFisico As String

        If tieneCol Then
            ' NULLIF(TRIM(...),'') turns blank names into NULL, so the IS NOT NULL filter below
            ' drops them.
            exprFicheroCsv = "NULLIF(TRIM(`" & ColCatalogoCampoTablaIds & "`),'')"
            If tieneColOrId Then
                exprNombreFisico = "NULLIF(TRIM(`col_or_id`),'')"
            Else
                exprNombreFisico = exprFicheroCsv
            End If
        ElseIf tieneColOrId Then
            exprFicheroCsv = "NULLIF(TRIM(`col_or_id`),'')"
            exprNombreFisico = exprFicheroCsv
        Else
            Return lst
        End If

        ' DISTINCT covers all four output columns. One destination name with a different
        ' tabla_origen or is_fecha yields several rows, and the alias step below keeps only the
        ' first. Here a NULL is_importable counts as not importable.
        selectCampos = "SELECT DISTINCT " & exprFicheroCsv & " AS c_dest, " & exprNombreFisico &
                       " AS c_origen, IFNULL(TRIM(`tabla_origen`),''), " & If(tieneIsFecha, "IFNULL(`is_fecha`,0)", "0") &
                       " FROM `" & TablaCampos & "` " &
                       "WHERE `id_asunto` = @a " &
                       "AND IFNULL(`is_importable`, 0) = 1 " &
                       "AND " & exprFicheroCsv & " IS NOT NULL "

        ' --- LECTURA VIA READER ---
        Dim tmp As New List(Of ColumnaTablaIdsMeta)
        ' The command starts with empty text because the file-type filter is built against this
        ' same command. That filter text must be appended before ORDER BY.
        Using cmd = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            selectCampos &= SqlFiltroDiccionarioTipoFichero(cmd, trans) & " ORDER BY c_dest"
            cmd.CommandText = selectCampos
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim nomDest As String = If(r.IsDBNull(0), "", Convert.ToString(r(0), System.Globalization.CultureInfo.InvariantCulture).Trim())
                    ' Names are concatenated into SQL inside backticks. Rows whose name fails
                    ' EsIdentificadorSqlSeguro are dropped without an error.
                    If nomDest.Length = 0 OrElse Not EsIdentificadorSqlSeguro(nomDest) Then Continue While
                    Dim nomOrig As String = If(r.IsDBNull(1), "", Convert.ToString(r(1), System.Globalization.CultureInfo.InvariantCulture).Trim())
                    ' With no separate physical name, the source column in tabla_origen is assumed
                    ' to share the destination name.
                    If nomOrig.Length = 0 Then nomOrig = nomDest
                    If Not EsIdentificadorSqlSeguro(nomOrig) Then Continue While
                    Dim tla As String = If(r.IsDBNull(2), "", Convert.ToString(r(2), System.Globalization.CultureInfo.InvariantCulture).Trim())
                    ' The load table's primary key is skipped even when the dictionary lists it.
                    If String.Equals(nomDest, ColValoresIdDesgloseCsv, StringComparison.OrdinalIgnoreCase) Then
                        ' La PK de la tabla de carga no es columna de catálogo.
                        Continue While
                    End If
                    ' Any non-zero is_fecha makes the column DATE. When the dictionary lacks
                    ' is_fecha, the query returns the literal 0.
                    Dim esF As Boolean = Not r.IsDBNull(3) AndAlso Convert.ToInt32(r(3), System.Globalization.CultureInfo.InvariantCulture) <> 0
                    tmp.Add(New ColumnaTablaIdsMeta() With {
                            .Nombre = nomDest,
                            .NombreOriginal = nomOrig,
                            .TablaOrigen = tla,
                            .EsFecha = esF})
                End While
            End Using
        End Using
        ' Aliases are built from the whole list of (tabla_origen, name) pairs at once, before any
        ' renaming. Renaming row by row would not let ConstruirAliasColumnasTablaIds see every
        ' pair together.
        Dim [alias] As Dictionary(Of String, String) = ConstruirAliasColumnasTablaIds(
            tmp.Select(Function(x) (x.TablaOrigen, x.Nombre)))

        ' Duplicates are removed after aliasing and ignoring case, matching MySQL column names.
        ' When two dictionary rows map to the same alias, the first one in c_dest order wins,
        ' along with its tabla_origen and is_fecha.
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each ct In tmp
            Dim nomAlias As String = ct.Nombre
            If Not String.IsNullOrWhiteSpace(ct.TablaOrigen) Then
                Dim claveAlias = ClaveAliasColumna(ct.TablaOrigen, ct.Nombre)
                If [alias].ContainsKey(claveAlias) Then nomAlias = [alias](claveAlias)
            End If
            If nomAlias.Length = 0 OrElse Not EsIdentificadorSqlSeguro(nomAlias) Then Continue For
            If vistos.Contains(nomAlias) Then Continue For
            vistos.Add(nomAlias)
            lst.Add(New ColumnaTablaIdsMeta() With {
                    .Nombre = nomAlias,
                    .NombreOriginal = ct.NombreOriginal,
                    .TablaOrigen = ct.TablaOrigen,
                    .EsFecha = ct.EsFecha})
        Next
        Return lst
    End Function

    ''' <summary>
    ''' Devuelve las columnas de la cabecera CSV — para cada asunto y tipo de fichero —
    ''' usando la columna <c>campo</c> del <c>dodoM_import_diccionario</c>.  Si la tabla de
    ''' carga ya existe, solo se devuelven las columnas que también existen en ella.
    ''' </summary>
    Private Function CargarColumnasTablaCsvDesdeDiccionario(trans As MySqlTransaction,
                                                            Optional ByVal tablaCsvObjetivo As String = Nothing) As List(Of String)
        Return CargarColumnasTablaCsvDesdeDiccionario(trans, tablaCsvObjetivo, True)
    End Function

    ''' <summary>
    ''' Como la sobrecarga anterior; con <paramref name="filtrarPorTablaExistente"/> = False
    ''' devuelve todas las columnas del diccionario aunque la tabla de carga ya exista.
    ''' </summary>
    Private Function CargarColumnasTablaCsvDesdeDiccionario(trans As MySqlTransaction,
                                                            tablaCsvObjetivo As String,
                                                            filtrarPorTablaExistente As Boolean) As List(Of String)
        Dim lst As New List(Of String)
        Dim vistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim esquema = EsquemaActual()
        ' With no target given, the default load table TablaDesglose is used.
        Dim tablaCsv As String = If(String.IsNullOrWhiteSpace(tablaCsvObjetivo), TablaDesglose, tablaCsvObjetivo.Trim())
        Dim columnasFisicas = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' If filtering is off, the schema is empty or the load table does not exist yet,
        ' columnasFisicas stays empty. Then no filter applies and every dictionary column is returned.
        If filtrarPorTablaExistente AndAlso Not String.IsNullOrEmpty(esquema) AndAlso ExisteTabla(esquema, tablaCsv, trans) Then
            Using c = CrearComando("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = @s AND TABLE_NAME = @t", trans)
                c.Parameters.AddWithValue("@s", esquema)
                c.Parameters.AddWithValue("@t", tablaCsv)
                Using r = c.ExecuteReader()
                    While r.Read()
                        Dim col = If(r.IsDBNull(0), "", Convert.ToString(r(0), System.Globalization.CultureInfo.InvariantCulture).Trim())
                        If col.Length > 0 Then columnasFisicas.Add(col)
                    End While
                End Using
            End Using
        End If

        Dim sql = "SELECT DISTINCT TRIM(`campo`) AS c FROM `dodoM_import_diccionario` " &
                  "WHERE `id_asunto` = @a AND `campo` IS NOT NULL AND TRIM(`campo`) <> '' " &
                  "AND IFNULL(`is_importable`, 1) = 1 "

        Using cmd = CrearComando("", trans)
            cmd.Parameters.AddWithValue("@a", _asunto)
            sql &= SqlFiltroDiccionarioTipoFichero(cmd, trans) & " ORDER BY c"
            cmd.CommandText = sql
            Using r = cmd.ExecuteReader()
                While r.Read()
                    Dim nom = If(r.IsDBNull(0), "", Convert.ToString(r(0), System.Globalization.CultureInfo.InvariantCulture).Trim())
                    If nom.Length = 0 Then Continue While
                    ' Duplicates are checked on the sanitized name. Two CSV headers that sanitize
                    ' to the same name produce a single column.
                    Dim sanitized = SanearNombreColumnaMysql(nom)
                    If sanitized.Length = 0 OrElse Not EsIdentificadorSqlSeguro(sanitized) Then Continue While
                    If vistos.Contains(sanitized) Then Continue While
                    ' When filtering applies and the load table exists, only names already present
                    ' in it pass.
                    If columnasFisicas.Count > 0 AndAlso Not columnasFisicas.Contains(sanitized) Then Continue While
                    vistos.Add(sanitized)
                    lst.Add(sanitized)
                End While
            End Using
        End Using
        Return lst
    End Function

    ''' <summary>
    ''' Crea las 2 tablas de control por asunto si no existen:
    '''   - tabla de carga (desglose)
    '''   - tabla de control IDs (única por asunto)
    '''
    ''' Estructura que deja:
    '''
    '''   1) tabla de carga
    '''      - todas las columnas de la CABECERA del CSV (tomada del <c>campo</c> del
    '''        diccionario) → TEXT (valor fiel tal y como viene en el CSV, sin limpieza).
    '''      - <c>id_desglose_csv</c> BIGINT AUTO_INCREMENT PRIMARY KEY.
    '''      - <c>id_fichero</c> BIGINT NOT NULL (FK opcional hacia dodoM_import_ficheros.id_fichero_csv).
    '''      - <c>num_linea_fichero</c> INT NULL.
    '''
    '''   2) tabla de control IDs
    '''      - <c>id_desglose_csv</c>  BIGINT NOT NULL UNIQUE (1:1 con tabla de carga).
    '''      - Columnas de unión detectadas desde el diccionario más id_isometrico / id_tramo / id_union.
    '''
    '''   3) FKs:
    '''      - fk_&lt;ctrlIds&gt;_csv        → ctrlIds(id_desglose_csv)  →  tabla_carga(id_desglose_csv)
    '''      - fk_&lt;ctrlIds&gt;_&lt;columna&gt;  → ctrlIds(columna)  →  tabla_origen(columna origen)
    '''      - fk_&lt;desglose&gt;_fichero    → tabla_carga(id_fichero)  →  dodoM_import_ficheros (opcional)
    ''' </summary>
    Public Function AsegurarTablasControlImportacionPorAsunto(Optional trans As MySqlTransaction = Nothing) As Boolean
        ' Cleared so that warnings left at the end belong to this call alone.
        UltimoError = ""

        Dim tablaDesg As String = ""
        Dim tablaCtrl As String = ""
        If Not ObtenerNombresTablasControlImportacion(tablaDesg, tablaCtrl, trans) Then
            Return False
        End If

        Try
            _cnx.AbrirConexion(True)
        Catch ex As Exception
            UltimoError = "Conexión: " & ex.Message
            Return False
        End Try

        Dim esquema = EsquemaActual()
        ' MySQL commits implicitly on each CREATE TABLE and ALTER TABLE, so steps already run stay
        ' in place when a later one fails, even when trans is given. Every step checks for
        ' existence first, so running this again continues from where it stopped.
        Try
            Dim plus As New List(Of String)

            ' This is the full dictionary header list, for a new table and for an existing one.
            Dim colsCsv = CargarColumnasTablaCsvDesdeDiccionario(trans, tablaDesg, False)

            ' ===========================================================
            ' TABLA DE CARGA PRINCIPAL  (1 por asunto)
            ' ===========================================================
            Dim existeCarga As Boolean = ExisteTabla(esquema, tablaDesg, trans)
            If Not existeCarga Then
                Dim sqlCrea = "CREATE TABLE `" & tablaDesg & "` (" &
                    "`id_desglose_csv` BIGINT NOT NULL AUTO_INCREMENT, " &
                    "`id_fichero` BIGINT NOT NULL, " &
                    "`num_linea_fichero` INT NULL"
                For Each c As String In colsCsv
                    sqlCrea &= ", `" & c & "` TEXT CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci NULL"
                Next
                sqlCrea &= ", PRIMARY KEY (`id_desglose_csv`)" &
                           ", KEY `ix_" & LimitarIdentificadorSql(tablaDesg, 40) & "_idf` (`id_fichero`)" &
                           ") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4 COLLATE=utf8mb4_unicode_ci AUTO_INCREMENT=1"
                Using c = CrearComando(sqlCrea, trans)
                    c.ExecuteNonQuery()
                End Using
            Else
                ' Tabla existente (p. ej. creada a mano o por la migración SQL): respetar el esquema
                ' actual y solo completar columnas físicas que falten.
                For Each col As String In colsCsv
                    If Not ExisteColumnaEnTabla(esquema, tablaDesg, col, trans) Then
                        Dim sqlCol = "ALTER TABLE `" & tablaDesg & "` ADD COLUMN `" & col & "` " &
                                     "TEXT CHARACTER SET utf8mb4 COLLATE utf8mb4_unicode_ci NULL"
                        Using c = CrearComando(sqlCol, trans)
                            c.ExecuteNonQuery()
                        End Using
                        ' Records the new column in the existence cache so later checks in this
                        ' run see it.
                        MarcarColumnaExistenteEnCache(esquema, tablaDesg, col)
                    End If
                Next
            End If

            ' Seguridad: la PK de la carga debe ser id_desglose_csv; ese es el único identificador
            ' físico estable de la línea CSV usado por el control IDs y la importación agrupada.
            If Not ExisteColumnaEnTabla(esquema, tablaDesg, ColValoresIdDesgloseCsv, trans) Then
                ' A table created above always has this column. Only a pre-existing table can fail
                ' here.
                UltimoError = "La tabla " & tablaDesg & " no tiene columna '" & ColValoresIdDesgloseCsv & "'."
                Return False
            End If

            ' ===========================================================
            ' TABLA DE CONTROL IDs  tablaCtrl  (uno por asunto)
            '
            '   Columnas de unión detectadas desde el diccionario (<c>col_or_id</c>)
            '   + <c>id_desglose_csv</c> + columnas obligatorias del catálogo.
            ' ===========================================================
            Dim cols As List(Of ColumnaTablaIdsMeta) = CargarColumnasTablaIdsDesdeDiccionario(trans)
            ' A mandatory column is added only if the dictionary did not already yield that name
            ' in any case. The FKs further down still use this array's tabla_origen and source
            ' column, not the dictionary row's.
            Dim columnasUnionCatalogoObligatoria() As ColumnaTablaIdsMeta = {
                New ColumnaTablaIdsMeta() With {.Nombre = "id_isometrico", .NombreOriginal = "id_isometrico", .TablaOrigen = TablaWmIsometricos, .EsFecha = False},
                New ColumnaTablaIdsMeta() With {.Nombre = "id_tramo", .NombreOriginal = "id_tramo", .TablaOrigen = TablaWmTramos, .EsFecha = False},
                New ColumnaTablaIdsMeta() With {.Nombre = ColCompaneroIdUnion, .NombreOriginal = ColCompaneroIdUnion, .TablaOrigen = TablaWmUniones, .EsFecha = False}
            }
            For Each obligatoria In columnasUnionCatalogoObligatoria
                If obligatoria Is Nothing OrElse String.IsNullOrWhiteSpace(obligatoria.Nombre) Then Continue For
                If Not cols.Any(Function(x) String.Equals(x.Nombre, obligatoria.Nombre, StringComparison.OrdinalIgnoreCase)) Then
                    cols.Add(obligatoria)
                End If
            Next

            ' Validación del diccionario: toda columna derivada declara su tabla_origen y la columna
            ' origen en tabla_origen debe existir. Es la fuente única de verdad para FKs IDs; la
            ' columna destino puede ser id_isometrico/id_tramo/id_union o el nombre del CSV si ya
            ' viene en formato catálogo.
            For Each ct As ColumnaTablaIdsMeta In cols.Where(Function(x) x IsNot Nothing AndAlso Not x.EsFecha AndAlso Not String.IsNullOrWhiteSpace(x.TablaOrigen))
                ' Unsafe identifiers are skipped here instead of failing validation.
                If Not EsIdentificadorSqlSeguro(ct.TablaOrigen) OrElse Not EsIdentificadorSqlSeguro(ct.Nombre) Then Continue For
                If Not ExisteTabla(esquema, ct.TablaOrigen, trans) Then
                    UltimoError = "Configuración diccionario inválida: no existe tabla_origen '" & ct.TablaOrigen & "' para col_or_id '" & ct.Nombre & "'."
                    Return False
                End If
                Dim columnaOrigen = If(String.IsNullOrWhiteSpace(ct.NombreOriginal), ct.Nombre, ct.NombreOriginal)
                If Not ExisteColumnaEnTabla(esquema, ct.TablaOrigen, columnaOrigen, trans) Then
                    UltimoError = "Configuración diccionario inválida: '" & ct.TablaOrigen & "' no tiene la columna id '" & columnaOrigen & "'."
                    Return False
                End If
            Next

            If Not ExisteTabla(esquema, tablaCtrl, trans) Then
                ' --- Creación completa con UNIQUE natural ---
                ' El UNIQUE garantiza 1:1 y permite `INSERT ... ON DUPLICATE KEY UPDATE`.
                Dim sqlCrea = New System.Text.StringBuilder()
                sqlCrea.Append("CREATE TABLE `").Append(tablaCtrl).Append("` (")
                ' id_desglose_csv (UNIQUE) garantiza 1:1 con la tabla de carga.
                sqlCrea.Append("`").Append(ColValoresIdDesgloseCsv).Append("` BIGINT NOT NULL")
                For Each ct In cols
                    ' Control columns are nullable INT(11) or DATE. The FK steps below may adjust
                    ' the type to match the catalogue column.
                    sqlCrea.Append(", `").Append(ct.Nombre).Append("` ").Append(If(ct.EsFecha, "DATE", "INT(11)")).Append(" NULL")
                Next
                ' This must stay the same name that is built below, or an existing table would
                ' receive a second identical unique key. The name is at most 3 + 42 + 4 = 49
                ' characters.
                sqlCrea.Append(", UNIQUE KEY `ux_").Append(LimitarIdentificadorSql(tablaCtrl, 42)).Append("_idd` (`").Append(ColValoresIdDesgloseCsv).Append("`)")
                sqlCrea.Append(") ENGINE=InnoDB DEFAULT CHARSET=utf8mb4")
                Using c = CrearComando(sqlCrea.ToString(), trans)
                    c.ExecuteNonQuery()
                End Using
            Else
                ' --- La tabla ya existe: asegurar columnas que falten ---
                If Not ExisteColumnaEnTabla(esquema, tablaCtrl, ColValoresIdDesgloseCsv, trans) Then
                    Dim sqlCol As String = "ALTER TABLE `" & tablaCtrl & "` ADD COLUMN `id_desglose_csv` BIGINT NOT NULL"
                    Using c = CrearComando(sqlCol, trans)
                        c.ExecuteNonQuery()
                    End Using
                End If
                For Each ct In cols
                    If Not ExisteColumnaEnTabla(esquema, tablaCtrl, ct.Nombre, trans) Then
                        Dim sqlCol As String = "ALTER TABLE `" & tablaCtrl & "` ADD COLUMN `" & ct.Nombre & "` " & If(ct.EsFecha, "DATE", "INT(11)") & " NULL"
                        Using c = CrearComando(sqlCol, trans)
                            c.ExecuteNonQuery()
                        End Using
                        MarcarColumnaExistenteEnCache(esquema, tablaCtrl, ct.Nombre)
                    ElseIf ct.EsFecha AndAlso Not EsTipoColumnaDate(esquema, tablaCtrl, ct.Nombre, trans) Then
                        Dim sqlMod As String = "ALTER TABLE `" & tablaCtrl & "` MODIFY COLUMN `" & ct.Nombre & "` DATE NULL"
                        Using c = CrearComando(sqlMod, trans)
                            c.ExecuteNonQuery()
                        End Using
                    End If
                Next
            End If

            ' A table created above already has this index. Only an existing table that lacks it
            ' gets it added.
            Dim idxNamed = "ux_" & LimitarIdentificadorSql(tablaCtrl, 42) & "_idd"
            If Not ExisteIndice(esquema, tablaCtrl, idxNamed, trans) Then
                Dim sqlIdx = "ALTER TABLE `" & tablaCtrl & "` ADD UNIQUE KEY `" & idxNamed & "` (`id_desglose_csv`)"
                Using c = CrearComando(sqlIdx, trans)
                    c.ExecuteNonQuery()
                End Using
            End If
            ' Asegurar que cada columna de unión tiene un índice propio que pueda consumir una FK.
            For Each nomCol As String In {ColValoresIdDesgloseCsv, "id_isometrico", "id_tramo", ColCompaneroIdUnion}
                If Not String.IsNullOrWhiteSpace(nomCol) AndAlso
                   ExisteColumnaEnTabla(esquema, tablaCtrl, nomCol, trans) AndAlso
                   Not ExisteIndiceEnColumna(esquema, tablaCtrl, nomCol, trans) Then
                    ' Length limits keep names under MySQL's 64-character identifier limit. For
                    ' example, "ix_" plus 36 plus "_" plus 20 gives at most 60.
                    Dim nomIdx0 = "ix_" & LimitarIdentificadorSql(tablaCtrl, 36) & "_" & LimitarIdentificadorSql(nomCol, 20)
                    If String.IsNullOrWhiteSpace(nomIdx0) Then
                        nomIdx0 = "ix_" & LimitarIdentificadorSql(nomCol, 30)
                    End If
                    Dim nomIdx = nomIdx0
                    Dim sufijo As Integer = 1
                    While ExisteIndice(esquema, tablaCtrl, nomIdx, trans)
                        ' Truncating to 58 leaves room for "_" and a numeric suffix. For example,
                        ' 58 plus "_12" is 61.
                        nomIdx = LimitarIdentificadorSql(nomIdx0, 58) & "_" & sufijo.ToString(System.Globalization.CultureInfo.InvariantCulture)
                        sufijo += 1
                    End While
                    Dim sqlIx = "ALTER TABLE `" & tablaCtrl & "` ADD KEY `" & nomIdx & "` (`" & nomCol & "`)"
                    Using c = CrearComando(sqlIx, trans)
                        c.ExecuteNonQuery()
                    End Using
                End If
            Next

            ' FK propia tablaCtrl(id_desglose_csv) → tablaDesg(id_desglose_csv)
            ' Barato y necesario para mantener la coherencia 1:1: no requiere tablas externas.
            Dim nomFkCsv = "fk_" & LimitarIdentificadorSql(tablaCtrl, 42) & "_csv"
            If Not ExisteForeignKey(esquema, tablaCtrl, nomFkCsv, trans) Then
                ' Si las columnas ya existían con tipo incorrecto (p. ej. TEXT por una ejecución
                ' previa del SQL genérico), validar/promover antes de añadir la constraint evita
                ' errores "errno 150" y deja las tablas de control realmente tipadas.
                Dim colCsv As String = "id_desglose_csv"
                ' Types are aligned before adding the constraint. A mismatched column type makes
                ' MySQL reject the foreign key.
                If Not AsegurarTipoCompatibleFk(esquema, tablaCtrl, colCsv, tablaDesg, colCsv, False, trans) Then
                    If String.IsNullOrWhiteSpace(UltimoError) Then
                        UltimoError = "No se pudo asegurar tipo compatible para FK " & tablaCtrl & "." & colCsv
                    End If
                    Return False
                End If
                Dim sqlFkCsv = "ALTER TABLE `" & tablaCtrl & "` ADD CONSTRAINT `" & nomFkCsv &
                    "` FOREIGN KEY (`" & colCsv & "`) REFERENCES `" &
                    tablaDesg & "`(`" & colCsv & "`) ON UPDATE CASCADE ON DELETE CASCADE"
                Using c = CrearComando(sqlFkCsv, trans)
                    c.ExecuteNonQuery()
                End Using
            End If

            ' FKs obligatorias de las columnas de unión del catálogo (isométrico / tramo / unión).
            For Each ct In columnasUnionCatalogoObligatoria
                If ct Is Nothing OrElse String.IsNullOrWhiteSpace(ct.Nombre) Then Continue For
                If Not ExisteColumnaEnTabla(esquema, tablaCtrl, ct.Nombre, trans) Then
                    UltimoError = "No se pudo asegurar columna obligatoria en " & tablaCtrl & ": " & ct.Nombre
                    Return False
                End If
                If Not ExisteTabla(esquema, ct.TablaOrigen, trans) Then
                    UltimoError = "No existe tabla obligatoria para FK en control IDs: " & ct.TablaOrigen
                    Return False
                End If
                Dim colOri As String = If(String.IsNullOrWhiteSpace(ct.NombreOriginal), ct.Nombre, ct.NombreOriginal)
                If Not ExisteColumnaEnTabla(esquema, ct.TablaOrigen, colOri, trans) Then
                    UltimoError = "No existe columna obligatoria para FK: " & ct.TablaOrigen & "." & colOri
                    Return False
                End If
                If Not AsegurarTipoCompatibleFk(esquema, tablaCtrl, ct.Nombre, ct.TablaOrigen, colOri, True, trans) Then
                    If String.IsNullOrWhiteSpace(UltimoError) Then
                        UltimoError = "No se pudo asegurar tipo compatible para FK obligatoria: " & tablaCtrl & "." & ct.Nombre
                    End If
                    Return False
                End If
                ' The name is at most 3 + 30 + 1 + 20 = 54 characters. The optional loop builds
                ' names with the same formula, so mandatory columns are skipped there.
                Dim nomFkTla = "fk_" & LimitarIdentificadorSql(tablaCtrl, 30) & "_" & LimitarIdentificadorSql(ct.Nombre, 20)
                If Not ExisteForeignKey(esquema, tablaCtrl, nomFkTla, trans) Then
                    Dim sqlFkTla = "ALTER TABLE `" & tablaCtrl & "` ADD CONSTRAINT `" & nomFkTla &
                        "` FOREIGN KEY (`" & ct.Nombre & "`) REFERENCES `" &
                        ct.TablaOrigen & "`(`" & colOri & "`) " &
                        "ON UPDATE CASCADE ON DELETE SET NULL"
                    Using c = CrearComando(sqlFkTla, trans)
                        c.ExecuteNonQuery()
                    End Using
                End If
            Next

            ' ---------- FKs de columnas IDs adicionales detectadas desde el diccionario (OPCIONAL) ----------
            ' Solo las ejecutamos si se ha fijado CrearFksTablasControl = True.
            ' Por defecto quedan sin crear.
            If CrearFksTablasControl Then
                For Each ct In cols
                    If ct.EsFecha Then Continue For
                    If String.IsNullOrWhiteSpace(ct.TablaOrigen) OrElse Not EsIdentificadorSqlSeguro(ct.TablaOrigen) Then Continue For
                    ' Mandatory columns already received their FK above.
                    If columnasUnionCatalogoObligatoria.Any(Function(x) String.Equals(x.Nombre, ct.Nombre, StringComparison.OrdinalIgnoreCase)) Then Continue For
                    If Not ExisteTabla(esquema, ct.TablaOrigen, trans) Then Continue For
                    Dim colOri As String = If(String.IsNullOrWhiteSpace(ct.NombreOriginal), ct.Nombre, ct.NombreOriginal)
                    If Not ExisteColumnaEnTabla(esquema, ct.TablaOrigen, colOri, trans) Then Continue For
                    If Not AsegurarTipoCompatibleFk(esquema, tablaCtrl, ct.Nombre,
                                                ct.TablaOrigen, colOri, True, trans) Then
                        ' UltimoError is moved into the warning and cleared. A later check for an
                        ' empty UltimoError then still reflects only real failures.
                        plus.Add("FK " & ct.Nombre & " omitida por tipo incompatible: " & UltimoError)
                        UltimoError = ""
                        Continue For
                    End If
                    Dim nomFkTla2 As String = "fk_" & LimitarIdentificadorSql(tablaCtrl, 30) & "_" & LimitarIdentificadorSql(ct.Nombre, 20)
                    If ExisteForeignKey(esquema, tablaCtrl, nomFkTla2, trans) Then Continue For
                    Dim sqlFkTla2 As String = "ALTER TABLE `" & tablaCtrl & "` ADD CONSTRAINT `" & nomFkTla2 &
                                               "` FOREIGN KEY (`" & ct.Nombre & "`) REFERENCES `" &
                                               ct.TablaOrigen & "`(`" & colOri & "`) " &
                                               "ON UPDATE CASCADE ON DELETE SET NULL"
                    ' Catching per FK lets the remaining FKs be tried, and keeps the outer catch
                    ' from turning a warning into a failure.
                    Try
                        Using c = CrearComando(sqlFkTla2, trans)
                            c.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        plus.Add("FK " & nomFkTla2 & " omitida: " & ex.Message)
                    End Try
                Next

                ' --- FK tablaDesg(id_fichero) → dodoM_import_ficheros(id_fichero_csv)  [OPCIONAL] ---
                Dim nomFkFich As String = "fk_" & LimitarIdentificadorSql(tablaDesg, 42) & "_fichero"
                ' Every prerequisite is checked first, so a missing file table or column silently
                ' skips this FK.
                If ExisteTabla(esquema, TablaFichero, trans) AndAlso
                   Not ExisteForeignKey(esquema, tablaDesg, nomFkFich, trans) AndAlso
                   ExisteColumnaEnTabla(esquema, tablaDesg, ColDesgloseIdFichero, trans) AndAlso
                   ExisteColumnaEnTabla(esquema, TablaFichero, ColFicheroId, trans) Then
                    Dim sqlFkFich = "ALTER TABLE `" & tablaDesg & "` ADD CONSTRAINT `" & nomFkFich &
                        "` FOREIGN KEY (`id_fichero`) REFERENCES `" &
                        "dodoM_import_ficheros" & "`(`" & ColFicheroId & "`) " &
                        "ON UPDATE CASCADE ON DELETE RESTRICT"
                    Try
                        Using c = CrearComando(sqlFkFich, trans)
                            c.ExecuteNonQuery()
                        End Using
                    Catch ex As Exception
                        plus.Add("FK " & nomFkFich & " omitida: " & ex.Message)
                    End Try
                End If
            End If ' /CrearFksTablasControl

            ' The method still returns True. A non-empty UltimoError after a True result carries
            ' warnings only.
            If plus.Count > 0 Then
                Dim detallePlus = String.Join(" | ", plus)
                If String.IsNullOrWhiteSpace(UltimoError) Then
                    UltimoError = "Avisos de FK en tablas de control: " & detallePlus
                Else
                    UltimoError = (UltimoError & " Avisos FK: " & detallePlus).Trim()
                End If
            End If

            Return True

        Catch ex As Exception
            ' Any unexpected exception ends with False, and the message names both tables.
            UltimoError = "Asegurar tablas de control (" & tablaDesg & "/" & tablaCtrl & "): " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A weld match needs a principal row whose column is not id_tramo and whose Campo does not
    ''' contain "Spool" in any case.
    ''' </summary>
    Private Shared Function EsPrincipalCasamientoIsoWeld(f As FilaDiccionarioImport) As Boolean
        If f Is Nothing OrElse Not f.IsPrincipal Then Return False
        If String.Equals(f.ColOrId, "id_tramo", StringComparison.OrdinalIgnoreCase) Then Return False
        If f.Campo.IndexOf("Spool", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' A spool match needs a principal row whose column is not id_union and whose Campo does not
    ''' contain "Weld" in any case.
    ''' </summary>
    Private Shared Function EsPrincipalCasamientoIsoSpool(f As FilaDiccionarioImport) As Boolean
        If f Is Nothing OrElse Not f.IsPrincipal Then Return False
        If String.Equals(f.ColOrId, ColCompaneroIdUnion, StringComparison.OrdinalIgnoreCase) Then Return False
        If f.Campo.IndexOf("Weld", StringComparison.OrdinalIgnoreCase) >= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Spool rules apply for the dump file type, and weld rules apply for every other type.
    ''' </summary>
    Private Function EsPrincipalCasamientoParaTipoActual(f As FilaDiccionarioImport) As Boolean
        If EsTipoFicheroSdumpImportacion() Then Return EsPrincipalCasamientoIsoSpool(f)
        Return EsPrincipalCasamientoIsoWeld(f)
    End Function


End Class
