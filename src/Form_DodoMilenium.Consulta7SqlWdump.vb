' Compares the characteristics (diameter, schedule, material, specification, weld type, location)
' from the latest WDUMP file imported for the current asunto against the values stored for each
' union, and returns the rows that need attention. The complete query method finds the per-asunto
' dynamic table names and the latest file id, and asks information_schema which id columns the
' staging ids table has. It then builds one MySQL statement from the shared string builders here:
' a join that keeps the last staging row per union, per-catalogue lookup maps, resolved-id
' expressions and "text differs" predicates. Each result row carries three semicolon-separated
' lists (campos_faltantes, campos_no_resueltos, campos_distintos), and FiltrarConsulta7PorModo
' keeps only the rows whose list for the requested mode is non-empty.
Imports DocumentFormat.OpenXml
Imports MySqlConnector
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ListView
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.ToolBar

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

#Region "Consultas"

    Private Shared Function SqlConsulta7UltimaFilaWdumpSubqueryDesdeIds(tablaCsv As String, tablaIds As String) As String
        Return "INNER JOIN (SELECT MAX(d2.id_desglose_csv) AS id_desglose_max FROM `" & tablaIds & "` d2 INNER JOIN `" & tablaCsv & "` c2 ON c2.id_desglose_csv = d2.id_desglose_csv AND c2.id_fichero = @id_fichero_ultimo WHERE d2.id_union IS NOT NULL AND d2.id_union > 0 GROUP BY d2.id_union) ult ON ult.id_desglose_max = d.id_desglose_csv"
    End Function

    ''' <summary>
    ''' Chooses the SQL for a resolved catalogue id. When the ids table has the column and its value
    ''' is non-zero, the stored id wins; NULLIF turns 0 into NULL so COALESCE falls back to the map.
    ''' Example: with id_material present and incluirMap True, the result is
    ''' COALESCE(NULLIF(d.`id_material`, 0), map_mat.id_resuelto), so d.id_material = 0 and
    ''' map_mat.id_resuelto = 5 give 5. With neither source, a typed NULL keeps the output column
    ''' present.
    ''' </summary>
    Private Shared Function SqlConsulta7IdResueltoExpr(colsIds As HashSet(Of String), colIds As String, mapAlias As String, incluirMap As Boolean) As String
        ' A Nothing set is handled the same as a set without the column.
        Dim tieneColumna As Boolean = colsIds IsNot Nothing AndAlso colsIds.Contains(colIds)
        If tieneColumna AndAlso incluirMap Then
            Return "COALESCE(NULLIF(d.`" & colIds & "`, 0), " & mapAlias & ".id_resuelto)"
        ElseIf tieneColumna Then
            Return "NULLIF(d.`" & colIds & "`, 0)"
        ElseIf incluirMap Then
            Return mapAlias & ".id_resuelto"
        Else
            Return "CAST(NULL AS SIGNED)"
        End If
    End Function

    ''' <summary>
    ''' Reads the column names of tablaIds in the current schema, so optional id columns are
    ''' referenced only when they exist and the main query avoids unknown-column errors. Returns an
    ''' empty set, never Nothing, when the connection or table name is missing or the table does not
    ''' exist; SqlConsulta7IdResueltoExpr then falls back to map-only expressions.
    ''' </summary>
    Private Shared Function Consulta7ColumnasTablaIds(cnx As Conexion, tablaIds As String) As HashSet(Of String)
        ' Case-insensitive, so a column such as ID_Diametro still matches the lowercase names the
        ' caller checks.
        Dim columnas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If cnx Is Nothing OrElse cnx.conexion Is Nothing OrElse String.IsNullOrWhiteSpace(tablaIds) Then
            Return columnas
        End If
        Using cmd As New MySqlCommand("SELECT COLUMN_NAME FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @tabla;", cnx.conexion)
            ' The table name is bound here because it is compared as a value; everywhere else it
            ' is concatenated, because identifiers cannot be parameters.
            cmd.Parameters.AddWithValue("@tabla", tablaIds)
            Using rdr As MySqlDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    columnas.Add(Convert.ToString(rdr(0), CultureInfo.InvariantCulture))
                End While
            End Using
        End Using
        Return columnas
    End Function

    ''' <summary>
    ''' Builds a LEFT JOIN that maps each distinct trimmed value of colCsv in the last file to one
    ''' catalogue id, computed by resolverExpr against alias dc. The catalogue subquery is evaluated
    ''' per distinct raw value rather than once per result row. MIN collapses raw variants that trim
    ''' to the same text but resolve differently, and it ignores NULLs. For example, ' 2.5'
    ''' resolving to NULL and '2.5' resolving to 14 give 14. The join compares against o's trimmed
    ''' value, so blank cells never match and leave id_resuelto NULL.
    ''' </summary>
    Private Shared Function SqlConsulta7MapCatalogoDesdeCsv(tablaCsv As String, colCsv As String, resolverExpr As String, aliasMap As String) As String
        Return "LEFT JOIN (SELECT " & aliasMap & "_src.csv_val, MIN(" & aliasMap & "_src.id_resuelto) AS id_resuelto FROM (SELECT DISTINCT NULLIF(TRIM(dc.`" & colCsv & "`), '') AS csv_val, " & resolverExpr & " AS id_resuelto FROM `" & tablaCsv & "` dc WHERE dc.id_fichero = @id_fichero_ultimo AND NULLIF(TRIM(dc.`" & colCsv & "`), '') IS NOT NULL) " & aliasMap & "_src GROUP BY " & aliasMap & "_src.csv_val) " & aliasMap & " ON " & aliasMap & ".csv_val = NULLIF(TRIM(o.`" & colCsv & "`), '')"
    End Function

    ''' <summary>
    ''' Faltantes keeps rows with missing or unresolved fields; any other mode keeps rows with
    ''' differing fields. Each test checks for both NULL and '', so either one counts as empty.
    ''' ToTable returns a copy, so the incidencia text is written only to the filtered table, never
    ''' to dtCompleto. A Nothing input gives an empty table with no columns.
    ''' </summary>
    Private Shared Function FiltrarConsulta7PorModo(dtCompleto As DataTable, modo As Consulta7Modo) As DataTable
        If dtCompleto Is Nothing Then
            Return New DataTable()
        End If
        Dim filtro As String
        If modo = Consulta7Modo.Faltantes Then
            filtro = "(campos_faltantes IS NOT NULL AND campos_faltantes <> '') OR (campos_no_resueltos IS NOT NULL AND campos_no_resueltos <> '')"
        Else
            filtro = "campos_distintos IS NOT NULL AND campos_distintos <> ''"
        End If
        Dim dtFiltrada As DataTable = (New DataView(dtCompleto) With {.RowFilter = filtro}).ToTable()
        ' The query emits incidencia as an empty literal to be filled here; the guard lets tables
        ' without that column pass through unchanged.
        If dtFiltrada.Columns.Contains("incidencia") Then
            Dim texto As String = If(modo = Consulta7Modo.Faltantes, "Características en WDUMP faltantes en gstpr_wm_datos_caracteristicas_union_generales", "Características en WDUMP distintas a gstpr_wm_datos_caracteristicas_union_generales")
            For Each fila As DataRow In dtFiltrada.Rows
                fila("incidencia") = texto
            Next
        End If
        Return dtFiltrada
    End Function

    ''' <summary>
    ''' Correlated subquery resolving Dia_inch to id_diametro. It matches the inch text, the
    ''' centesimal value as text (with a comma decimal turned into a dot), or, when the text looks
    ''' like a signed decimal, the number compared at four decimals. Example: '2,50' fails the text
    ''' matches against 2.5 but passes the regex, casts to 2.5000 and equals diametro_centesimal
    ''' 2.5. MIN picks the lowest id when several rows match; blank text gives NULL.
    ''' </summary>
    Private Shared Function SqlResolverIdDiametroWdumpExpr(aliasCsv As String) As String
        Return "(SELECT MIN(dia_r.id_diametro) FROM gstpr_iso_diametros dia_r WHERE NULLIF(TRIM(" & aliasCsv & ".`Dia_inch`), '') IS NOT NULL AND (TRIM(dia_r.diametro_pulgadas) = TRIM(" & aliasCsv & ".`Dia_inch`) OR TRIM(CAST(dia_r.diametro_centesimal AS CHAR)) = TRIM(" & aliasCsv & ".`Dia_inch`) OR TRIM(CAST(dia_r.diametro_centesimal AS CHAR)) = TRIM(REPLACE(" & aliasCsv & ".`Dia_inch`, ',', '.')) OR (" & aliasCsv & ".`Dia_inch` REGEXP '^-?[0-9]+([\\.,][0-9]+)?$' AND CAST(dia_r.diametro_centesimal AS DECIMAL(12,4)) = CAST(REPLACE(TRIM(" & aliasCsv & ".`Dia_inch`), ',', '.') AS DECIMAL(12,4)))))"
    End Function

    ''' <summary>
    ''' Same approach for Thickness against grosor_mm, ignoring schedule rows with f_eliminar set.
    ''' The text branch is case-insensitive and trimmed. The numeric branch tests the untrimmed
    ''' value, so padded text can match only through the text comparison.
    ''' </summary>
    Private Shared Function SqlResolverIdScheduleWdumpExpr(aliasCsv As String) As String
        Return "(SELECT MIN(sch_r.id_schedule) FROM gstpr_iso_schedule sch_r WHERE sch_r.f_eliminar IS NULL AND NULLIF(TRIM(" & aliasCsv & ".`Thickness`), '') IS NOT NULL AND (TRIM(UPPER(CAST(sch_r.grosor_mm AS CHAR))) = TRIM(UPPER(" & aliasCsv & ".`Thickness`)) OR (" & aliasCsv & ".`Thickness` REGEXP '^-?[0-9]+([\\.,][0-9]+)?$' AND CAST(sch_r.grosor_mm AS DECIMAL(12,4)) = CAST(REPLACE(" & aliasCsv & ".`Thickness`, ',', '.') AS DECIMAL(12,4)))))"
    End Function

    ''' <summary>
    ''' Material_Type resolves to id_material by a trimmed, case-insensitive exact match; ties take
    ''' the lowest id, and blank or unmatched text gives NULL.
    ''' </summary>
    Private Shared Function SqlResolverIdMaterialWdumpExpr(aliasCsv As String) As String
        Return "(SELECT MIN(mat_r.id_material) FROM gstpr_iso_material mat_r WHERE NULLIF(TRIM(" & aliasCsv & ".`Material_Type`), '') IS NOT NULL AND UPPER(TRIM(mat_r.material)) = UPPER(TRIM(" & aliasCsv & ".`Material_Type`)))"
    End Function

    ''' <summary>
    ''' Same exact-match rule for Service_class against cod_especificacion.
    ''' </summary>
    Private Shared Function SqlResolverIdEspecificacionWdumpExpr(aliasCsv As String) As String
        Return "(SELECT MIN(esp_r.id_especificacion) FROM gstpr_wm_uniones_especificacion esp_r WHERE NULLIF(TRIM(" & aliasCsv & ".`Service_class`), '') IS NOT NULL AND UPPER(TRIM(esp_r.cod_especificacion)) = UPPER(TRIM(" & aliasCsv & ".`Service_class`)))"
    End Function

    ''' <summary>
    ''' Same exact-match rule for Weld_Type against tipo_union.
    ''' </summary>
    Private Shared Function SqlResolverIdTipoUnionWdumpExpr(aliasCsv As String) As String
        Return "(SELECT MIN(tu_r.id_tipo_union) FROM gstpr_iso_tipo_union tu_r WHERE NULLIF(TRIM(" & aliasCsv & ".`Weld_Type`), '') IS NOT NULL AND UPPER(TRIM(tu_r.tipo_union)) = UPPER(TRIM(" & aliasCsv & ".`Weld_Type`)))"
    End Function

    ''' <summary>
    ''' Same exact-match rule for Weld_Cat against cod_ubicacion.
    ''' </summary>
    Private Shared Function SqlResolverIdUbicacionWdumpExpr(aliasCsv As String) As String
        Return "(SELECT MIN(ub_r.id_ubicacion) FROM gstpr_wm_ubicacion ub_r WHERE NULLIF(TRIM(" & aliasCsv & ".`Weld_Cat`), '') IS NOT NULL AND UPPER(TRIM(ub_r.cod_ubicacion)) = UPPER(TRIM(" & aliasCsv & ".`Weld_Cat`)))"
    End Function

    ''' <summary>
    ''' True when the WDUMP diameter text is present, the stored union has a positive diameter id,
    ''' and none of the resolver's equivalences holds against the stored catalogue row dia_bd. It is
    ''' ANDed with the id comparison, so a field is reported as distinct only if both the ids and
    ''' the texts differ. Example: stored id 3 and resolved id 9 that both describe 2.5 produce no
    ''' difference. Needs aliases gu and dia_bd in the outer query.
    ''' </summary>
    Private Shared Function SqlConsulta7DiametroTextoDistinto(aliasCsv As String) As String
        Return "(NULLIF(TRIM(" & aliasCsv & ".`Dia_inch`), '') IS NOT NULL AND gu.diametro IS NOT NULL AND gu.diametro > 0 AND NOT (TRIM(IFNULL(dia_bd.diametro_pulgadas, '')) = TRIM(" & aliasCsv & ".`Dia_inch`) OR TRIM(CAST(dia_bd.diametro_centesimal AS CHAR)) = TRIM(" & aliasCsv & ".`Dia_inch`) OR TRIM(CAST(dia_bd.diametro_centesimal AS CHAR)) = TRIM(REPLACE(" & aliasCsv & ".`Dia_inch`, ',', '.')) OR (" & aliasCsv & ".`Dia_inch` REGEXP '^-?[0-9]+([\\.,][0-9]+)?$' AND CAST(dia_bd.diametro_centesimal AS DECIMAL(12,4)) = CAST(REPLACE(TRIM(" & aliasCsv & ".`Dia_inch`), ',', '.') AS DECIMAL(12,4)))))"
    End Function

    ''' <summary>
    ''' Schedule counterpart of the diameter check, comparing against s_bd with the same
    ''' text-or-numeric rule as the schedule resolver.
    ''' </summary>
    Private Shared Function SqlConsulta7ScheduleTextoDistinto(aliasCsv As String) As String
        Return "(NULLIF(TRIM(" & aliasCsv & ".`Thickness`), '') IS NOT NULL AND gu.`schedule` IS NOT NULL AND gu.`schedule` > 0 AND NOT (TRIM(UPPER(CAST(s_bd.grosor_mm AS CHAR))) = TRIM(UPPER(" & aliasCsv & ".`Thickness`)) OR (" & aliasCsv & ".`Thickness` REGEXP '^-?[0-9]+([\\.,][0-9]+)?$' AND CAST(s_bd.grosor_mm AS DECIMAL(12,4)) = CAST(REPLACE(" & aliasCsv & ".`Thickness`, ',', '.') AS DECIMAL(12,4)))))"
    End Function

    ''' <summary>
    ''' Material counterpart, comparing against mat_bd. IFNULL makes a stored id with no catalogue
    ''' row compare as '', so it counts as different from any non-blank text.
    ''' </summary>
    Private Shared Function SqlConsulta7MaterialTextoDistinto(aliasCsv As String) As String
        Return "(NULLIF(TRIM(" & aliasCsv & ".`Material_Type`), '') IS NOT NULL AND gu.material IS NOT NULL AND gu.material > 0 AND UPPER(TRIM(IFNULL(mat_bd.material, ''))) <> UPPER(TRIM(" & aliasCsv & ".`Material_Type`)))"
    End Function

    ''' <summary>
    ''' Specification counterpart, comparing against esp_bd.
    ''' </summary>
    Private Shared Function SqlConsulta7EspecificacionTextoDistinto(aliasCsv As String) As String
        Return "(NULLIF(TRIM(" & aliasCsv & ".`Service_class`), '') IS NOT NULL AND gu.cod_especificacion IS NOT NULL AND gu.cod_especificacion > 0 AND UPPER(TRIM(IFNULL(esp_bd.cod_especificacion, ''))) <> UPPER(TRIM(" & aliasCsv & ".`Service_class`)))"
    End Function

    ''' <summary>
    ''' Weld-type counterpart, comparing against tu_bd.
    ''' </summary>
    Private Shared Function SqlConsulta7TipoUnionTextoDistinto(aliasCsv As String) As String
        Return "(NULLIF(TRIM(" & aliasCsv & ".`Weld_Type`), '') IS NOT NULL AND gu.tipo_union IS NOT NULL AND gu.tipo_union > 0 AND UPPER(TRIM(IFNULL(tu_bd.tipo_union, ''))) <> UPPER(TRIM(" & aliasCsv & ".`Weld_Type`)))"
    End Function

    ''' <summary>
    ''' Location counterpart, comparing against ub, which the main query joins on gu.zona_trabajo.
    ''' </summary>
    Private Shared Function SqlConsulta7UbicacionTextoDistinto(aliasCsv As String) As String
        Return "(NULLIF(TRIM(" & aliasCsv & ".`Weld_Cat`), '') IS NOT NULL AND gu.zona_trabajo IS NOT NULL AND gu.zona_trabajo > 0 AND UPPER(TRIM(IFNULL(ub.cod_ubicacion, ''))) <> UPPER(TRIM(" & aliasCsv & ".`Weld_Cat`)))"
    End Function

    ''' <summary>
    ''' Both modes run the same full query and filter on the client, so switching mode always costs
    ''' one complete query.
    ''' </summary>
    Private Function EjecutarConsulta_mando_wdump_caracteristicas_bd(modo As Consulta7Modo) As DataTable
        Return FiltrarConsulta7PorModo(EjecutarConsulta_mando_wdump_caracteristicas_bd_completa(), modo)
    End Function

    ''' <summary>
    ''' Runs the full comparison for _asunto and returns every matched union row, regardless of
    ''' mode. Throws InvalidOperationException when there is no connection, when the asunto name
    ''' yields no table suffix, or when no WDUMP file has been imported; the Finally block runs in
    ''' every case.
    ''' </summary>
    Private Function EjecutarConsulta_mando_wdump_caracteristicas_bd_completa() As DataTable
        Dim dt As New DataTable()
        Dim cnx As New Conexion(Nothing)
        Try
            If Not cnx.IsOpen() Then
                cnx.AbrirConexion(True)
            End If
            If Not cnx.IsOpen() Then
                Throw New InvalidOperationException("No hay conexión con la base de datos.")
            End If
            ' Several commands run on this one connection; the matching ReanudarAutoCierreConexion
            ' call is in the Finally block.
            cnx.SuspenderAutoCierreConexion()

            Dim nombreAsunto As String = ""
            Using cmdAsunto As New MySqlCommand("SELECT asunto FROM asuntos WHERE id_asunto = @id_asunto LIMIT 1;", cnx.conexion)
                cmdAsunto.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim valorAsunto As Object = cmdAsunto.ExecuteScalar()
                If valorAsunto IsNot Nothing AndAlso valorAsunto IsNot DBNull.Value Then
                    nombreAsunto = Convert.ToString(valorAsunto)
                End If
            End Using

            ' Derives the table suffix: each run of characters other than ASCII letters and digits
            ' becomes one underscore, edge underscores are trimmed, and the result is lowercased.
            ' Example: "Planta Norte-2" gives "planta_norte_2" and the table
            ' DodoM_import_planta_norte_2_wdump_ids. An unknown asunto leaves nombreAsunto empty
            ' and fails the check below. Only letters, digits and underscores survive, and these
            ' are what get placed inside the backquoted identifiers.
            Dim sufijo As String = Regex.Replace(If(nombreAsunto, ""), "[^a-zA-Z0-9]+", "_").Trim("_"c).ToLowerInvariant()
            If String.IsNullOrWhiteSpace(sufijo) Then
                Throw New InvalidOperationException("No se pudo resolver el sufijo de tablas dinámicas para el asunto.")
            End If

            Dim tablaIds As String = "DodoM_import_" & sufijo & "_wdump_ids"
            Dim tablaCsv As String = "DodoM_import_" & sufijo & "_wdump_csv"

            Dim idFicheroUltimo As Long = 0L
            ' The latest file is the highest id_fichero_csv whose type code is WDUMP, trimmed and
            ' case-insensitive. IFNULL turns "no file" into 0, which the check below rejects.
            Using cmdFichero As New MySqlCommand("SELECT IFNULL(MAX(f.id_fichero_csv), 0) FROM dodoM_import_ficheros f INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero WHERE f.id_asunto = @id_asunto AND UPPER(TRIM(tf.cod_tipo_fichero)) = 'WDUMP';", cnx.conexion)
                cmdFichero.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim valorFichero As Object = cmdFichero.ExecuteScalar()
                If valorFichero IsNot Nothing AndAlso valorFichero IsNot DBNull.Value Then
                    ' If the scalar does not parse as a Long, TryParse leaves 0 and the same error
                    ' is raised.
                    Long.TryParse(Convert.ToString(valorFichero), idFicheroUltimo)
                End If
            End Using
            If idFicheroUltimo <= 0L Then
                Throw New InvalidOperationException("No existe último fichero WDUMP importado para el asunto " & _asunto.ToString(CultureInfo.InvariantCulture) & ".")
            End If

            ' This set decides, per catalogue, whether the stored id in the ids table takes part
            ' in the resolved-id expression.
            Dim columnasIds As HashSet(Of String) = Consulta7ColumnasTablaIds(cnx, tablaIds)

            ' All predicates are built for alias o, the CSV table joined in the main FROM clause.
            Dim diametroDistinto As String = SqlConsulta7DiametroTextoDistinto("o")
            Dim scheduleDistinto As String = SqlConsulta7ScheduleTextoDistinto("o")
            Dim materialDistinto As String = SqlConsulta7MaterialTextoDistinto("o")
            Dim especificacionDistinta As String = SqlConsulta7EspecificacionTextoDistinto("o")
            Dim tipoUnionDistinto As String = SqlConsulta7TipoUnionTextoDistinto("o")
            Dim ubicacionDistinta As String = SqlConsulta7UbicacionTextoDistinto("o")
            ' The alias passed here must be gu, because every predicate and select column refers
            ' to gu.
            Dim joinGu As String = SqlConsulta7JoinGuActiva("gu")
            Dim joinUltimaFila As String = SqlConsulta7UltimaFilaWdumpSubqueryDesdeIds(tablaCsv, tablaIds)

            ' Each map uses alias dc inside its own subquery so it cannot clash with o. Each map
            ' alias (map_diam, map_sch, ...) is referenced again by the matching id expression
            ' below, so the two names must stay paired.
            Dim mapDiametro As String = SqlConsulta7MapCatalogoDesdeCsv(tablaCsv, "Dia_inch", SqlResolverIdDiametroWdumpExpr("dc"), "map_diam")
            Dim mapSchedule As String = SqlConsulta7MapCatalogoDesdeCsv(tablaCsv, "Thickness", SqlResolverIdScheduleWdumpExpr("dc"), "map_sch")
            Dim mapMaterial As String = SqlConsulta7MapCatalogoDesdeCsv(tablaCsv, "Material_Type", SqlResolverIdMaterialWdumpExpr("dc"), "map_mat")
            Dim mapEspecificacion As String = SqlConsulta7MapCatalogoDesdeCsv(tablaCsv, "Service_class", SqlResolverIdEspecificacionWdumpExpr("dc"), "map_esp")
            Dim mapTipoUnion As String = SqlConsulta7MapCatalogoDesdeCsv(tablaCsv, "Weld_Type", SqlResolverIdTipoUnionWdumpExpr("dc"), "map_tu")
            Dim mapUbicacion As String = SqlConsulta7MapCatalogoDesdeCsv(tablaCsv, "Weld_Cat", SqlResolverIdUbicacionWdumpExpr("dc"), "map_ub")

            ' incluirMap is True for every catalogue, so the CSV text lookup is always the
            ' fallback when no usable stored id exists.
            Dim idDiametro As String = SqlConsulta7IdResueltoExpr(columnasIds, "id_diametro", "map_diam", True)
            Dim idSchedule As String = SqlConsulta7IdResueltoExpr(columnasIds, "id_schedule", "map_sch", True)
            Dim idMaterial As String = SqlConsulta7IdResueltoExpr(columnasIds, "id_material", "map_mat", True)
            Dim idEspecificacion As String = SqlConsulta7IdResueltoExpr(columnasIds, "id_especificacion", "map_esp", True)
            Dim idTipoUnion As String = SqlConsulta7IdResueltoExpr(columnasIds, "id_tipo_union", "map_tu", True)
            Dim idUbicacion As String = SqlConsulta7IdResueltoExpr(columnasIds, "id_ubicacion", "map_ub", True)

            ' One row per union in the last file with at least one non-blank characteristic.
            ' campos_faltantes lists fields that have text and a resolved id but no positive
            ' stored value, or no gu row. campos_no_resueltos lists fields with text but no
            ' resolved id. campos_distintos lists fields whose stored and resolved ids differ and
            ' whose texts also differ. TRIM(BOTH ';') removes the trailing separator, so
            ' 'diametro;material;' becomes 'diametro;material'. ORDER BY uses the output aliases
            ' area and cod_tramo.
            Dim sql As String =
                "SELECT" & vbCrLf &
                "    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area," & vbCrLf &
                "    i.cod_isometrico," & vbCrLf &
                "    IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS cod_tramo," & vbCrLf &
                "    u.cod_union," & vbCrLf &
                "    u.id_union," & vbCrLf &
                "    CASE WHEN UPPER(TRIM(IFNULL(u.cod_union, ''))) LIKE 'S%' THEN 1 ELSE 0 END AS soporte," & vbCrLf &
                "    NULLIF(TRIM(o.`Dia_inch`), '') AS dia_inch_wdump," & vbCrLf &
                "    NULLIF(TRIM(o.`Thickness`), '') AS thickness_wdump," & vbCrLf &
                "    NULLIF(TRIM(o.`Material_Type`), '') AS material_type_wdump," & vbCrLf &
                "    NULLIF(TRIM(o.`Service_class`), '') AS service_class_wdump," & vbCrLf &
                "    NULLIF(TRIM(o.`Weld_Type`), '') AS weld_type_wdump," & vbCrLf &
                "    NULLIF(TRIM(o.`Weld_Cat`), '') AS weld_cat_wdump," & vbCrLf &
                "    IFNULL(dia_bd.diametro_pulgadas, '') AS diametro_pulgadas_bd," & vbCrLf &
                "    IFNULL(CAST(dia_bd.diametro_centesimal AS CHAR), '') AS diametro_centesimal_bd," & vbCrLf &
                "    IFNULL(CAST(s_bd.grosor_mm AS CHAR), '') AS schedule_txt_bd," & vbCrLf &
                "    IFNULL(mat_bd.material, '') AS material_txt_bd," & vbCrLf &
                "    IFNULL(esp_bd.cod_especificacion, '') AS especificacion_txt_bd," & vbCrLf &
                "    IFNULL(tu_bd.tipo_union, '') AS tipo_union_txt_bd," & vbCrLf &
                "    IFNULL(ub.cod_ubicacion, '') AS ubicacion_txt_bd," & vbCrLf &
                "    gu.diametro AS diametro_bd_id," & vbCrLf &
                "    gu.`schedule` AS schedule_bd_id," & vbCrLf &
                "    gu.material AS material_bd_id," & vbCrLf &
                "    gu.cod_especificacion AS cod_especificacion_bd_id," & vbCrLf &
                "    gu.tipo_union AS tipo_union_bd_id," & vbCrLf &
                "    gu.zona_trabajo AS zona_trabajo_bd_id," & vbCrLf &
                "    gu.id_datos_caracteristicas_union," & vbCrLf &
                "    " & idDiametro & " AS id_diametro_resuelto," & vbCrLf &
                "    " & idSchedule & " AS id_schedule_resuelto," & vbCrLf &
                "    " & idMaterial & " AS id_material_resuelto," & vbCrLf &
                "    " & idEspecificacion & " AS id_especificacion_resuelto," & vbCrLf &
                "    " & idTipoUnion & " AS id_tipo_union_resuelto," & vbCrLf &
                "    " & idUbicacion & " AS id_ubicacion_resuelto," & vbCrLf &
                "    TRIM(BOTH ';' FROM CONCAT(" & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Dia_inch`), '') IS NOT NULL AND " & idDiametro & " IS NOT NULL AND (gu.id_datos_caracteristicas_union IS NULL OR gu.diametro IS NULL OR gu.diametro <= 0) THEN 'diametro;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Thickness`), '') IS NOT NULL AND " & idSchedule & " IS NOT NULL AND (gu.id_datos_caracteristicas_union IS NULL OR gu.`schedule` IS NULL OR gu.`schedule` <= 0) THEN 'schedule;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Material_Type`), '') IS NOT NULL AND " & idMaterial & " IS NOT NULL AND (gu.id_datos_caracteristicas_union IS NULL OR gu.material IS NULL OR gu.material <= 0) THEN 'material;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Service_class`), '') IS NOT NULL AND " & idEspecificacion & " IS NOT NULL AND (gu.id_datos_caracteristicas_union IS NULL OR gu.cod_especificacion IS NULL OR gu.cod_especificacion <= 0) THEN 'especificacion;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Weld_Type`), '') IS NOT NULL AND " & idTipoUnion & " IS NOT NULL AND (gu.id_datos_caracteristicas_union IS NULL OR gu.tipo_union IS NULL OR gu.tipo_union <= 0) THEN 'tipo_union;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Weld_Cat`), '') IS NOT NULL AND " & idUbicacion & " IS NOT NULL AND (gu.id_datos_caracteristicas_union IS NULL OR gu.zona_trabajo IS NULL OR gu.zona_trabajo <= 0) THEN 'ubicacion;' ELSE '' END" & vbCrLf &
                "    )) AS campos_faltantes," & vbCrLf &
                "    TRIM(BOTH ';' FROM CONCAT(" & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Dia_inch`), '') IS NOT NULL AND " & idDiametro & " IS NULL THEN 'diametro;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Thickness`), '') IS NOT NULL AND " & idSchedule & " IS NULL THEN 'schedule;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Material_Type`), '') IS NOT NULL AND " & idMaterial & " IS NULL THEN 'material;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Service_class`), '') IS NOT NULL AND " & idEspecificacion & " IS NULL THEN 'especificacion;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Weld_Type`), '') IS NOT NULL AND " & idTipoUnion & " IS NULL THEN 'tipo_union;' ELSE '' END," & vbCrLf &
                "        CASE WHEN NULLIF(TRIM(o.`Weld_Cat`), '') IS NOT NULL AND " & idUbicacion & " IS NULL THEN 'ubicacion;' ELSE '' END" & vbCrLf &
                "    )) AS campos_no_resueltos," & vbCrLf &
                "    TRIM(BOTH ';' FROM CONCAT(" & vbCrLf &
                "        CASE WHEN " & idDiametro & " IS NOT NULL AND gu.diametro IS NOT NULL AND gu.diametro > 0 AND gu.diametro <> " & idDiametro & " AND " & diametroDistinto & " THEN 'diametro;' ELSE '' END," & vbCrLf &
                "        CASE WHEN " & idSchedule & " IS NOT NULL AND gu.`schedule` IS NOT NULL AND gu.`schedule` > 0 AND gu.`schedule` <> " & idSchedule & " AND " & scheduleDistinto & " THEN 'schedule;' ELSE '' END," & vbCrLf &
                "        CASE WHEN " & idMaterial & " IS NOT NULL AND gu.material IS NOT NULL AND gu.material > 0 AND gu.material <> " & idMaterial & " AND " & materialDistinto & " THEN 'material;' ELSE '' END," & vbCrLf &
                "        CASE WHEN " & idEspecificacion & " IS NOT NULL AND gu.cod_especificacion IS NOT NULL AND gu.cod_especificacion > 0 AND gu.cod_especificacion <> " & idEspecificacion & " AND " & especificacionDistinta & " THEN 'especificacion;' ELSE '' END," & vbCrLf &
                "        CASE WHEN " & idTipoUnion & " IS NOT NULL AND gu.tipo_union IS NOT NULL AND gu.tipo_union > 0 AND gu.tipo_union <> " & idTipoUnion & " AND " & tipoUnionDistinto & " THEN 'tipo_union;' ELSE '' END," & vbCrLf &
                "        CASE WHEN " & idUbicacion & " IS NOT NULL AND gu.zona_trabajo IS NOT NULL AND gu.zona_trabajo > 0 AND gu.zona_trabajo <> " & idUbicacion & " AND " & ubicacionDistinta & " THEN 'ubicacion;' ELSE '' END" & vbCrLf &
                "    )) AS campos_distintos," & vbCrLf &
                "    'ID_STAGING' AS casado_por," & vbCrLf &
                "    CASE WHEN gu.id_datos_caracteristicas_union IS NULL THEN 'CASADA_SIN_FILA_CARACT' ELSE 'CASADA_FILA_INCOMPLETA' END AS clasificacion," & vbCrLf &
                "    '' AS incidencia" & vbCrLf &
                "FROM `" & tablaIds & "` d" & vbCrLf &
                "INNER JOIN `" & tablaCsv & "` o ON o.id_desglose_csv = d.id_desglose_csv AND o.id_fichero = @id_fichero_ultimo" & vbCrLf &
                joinUltimaFila & vbCrLf &
                "INNER JOIN gstpr_wm_uniones u ON u.id_union = d.id_union AND u.f_eliminar IS NULL" & vbCrLf &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @id_asunto" & vbCrLf &
                "LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL" & vbCrLf &
                "LEFT JOIN gstpr_wm_tramos t_ref ON t_ref.id_tramo = u.id_tramo AND t_ref.f_eliminar IS NULL" & vbCrLf &
                joinGu & vbCrLf &
                "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = gu.zona_trabajo" & vbCrLf &
                "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad AND cu.f_eliminar IS NULL" & vbCrLf &
                "LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL" & vbCrLf &
                "LEFT JOIN gstpr_iso_diametros dia_bd ON dia_bd.id_diametro = gu.diametro" & vbCrLf &
                "LEFT JOIN gstpr_iso_schedule s_bd ON s_bd.id_schedule = gu.`schedule` AND s_bd.f_eliminar IS NULL" & vbCrLf &
                "LEFT JOIN gstpr_iso_material mat_bd ON mat_bd.id_material = gu.material" & vbCrLf &
                "LEFT JOIN gstpr_wm_uniones_especificacion esp_bd ON esp_bd.id_especificacion = gu.cod_especificacion" & vbCrLf &
                "LEFT JOIN gstpr_iso_tipo_union tu_bd ON tu_bd.id_tipo_union = gu.tipo_union" & vbCrLf &
                mapDiametro & vbCrLf &
                mapSchedule & vbCrLf &
                mapMaterial & vbCrLf &
                mapEspecificacion & vbCrLf &
                mapTipoUnion & vbCrLf &
                mapUbicacion & vbCrLf &
                "WHERE d.id_union IS NOT NULL AND d.id_union > 0" & vbCrLf &
                "  AND (" & vbCrLf &
                "    NULLIF(TRIM(o.`Dia_inch`), '') IS NOT NULL" & vbCrLf &
                "    OR NULLIF(TRIM(o.`Thickness`), '') IS NOT NULL" & vbCrLf &
                "    OR NULLIF(TRIM(o.`Material_Type`), '') IS NOT NULL" & vbCrLf &
                "    OR NULLIF(TRIM(o.`Service_class`), '') IS NOT NULL" & vbCrLf &
                "    OR NULLIF(TRIM(o.`Weld_Type`), '') IS NOT NULL" & vbCrLf &
                "    OR NULLIF(TRIM(o.`Weld_Cat`), '') IS NOT NULL" & vbCrLf &
                "  )" & vbCrLf &
                "ORDER BY area, i.cod_isometrico, cod_tramo, u.cod_union;"

            ' @id_fichero_ultimo appears in the main join, the last-row subquery and each map.
            ' Parameters are bound by name, so one value serves every occurrence. The 600-second
            ' timeout leaves room for the correlated catalogue subqueries.
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                cmd.Parameters.AddWithValue("@id_fichero_ultimo", idFicheroUltimo)
                cmd.CommandTimeout = 600
                Using adapter As New MySqlDataAdapter(cmd)
                    ' Fill creates the columns from the result set, so the aliases in the SELECT
                    ' are the names FiltrarConsulta7PorModo and the callers rely on.
                    adapter.Fill(dt)
                End Using
            End Using
        Finally
            ' Runs even after a thrown exception; auto-close is resumed first, and then the
            ' connection is closed.
            cnx.ReanudarAutoCierreConexion()
            cnx.CerrarConexion()
        End Try
        Return dt
    End Function

#End Region

End Class
