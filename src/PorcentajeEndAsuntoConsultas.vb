''' <summary>
''' Stores and edits per-subject rules that set an END percentage for combinations of criteria,
''' together with the criterion catalogue, lookup lists, release and batch settings, and END
''' technician zones, mostly through MySqlConnector commands that open and close their own Conexion.
''' The criterion catalogue drives the rules: CargarCatalogoCriterios loads it,
''' CompletarMetadataCriterio fills defaults, CriteriosReglaActivos filters it, and
''' ConstruirSqlReglasAsunto turns the active criteria into a SELECT with LEFT JOINs whose long rows
''' PivotReglasPorEnd folds into one row per combination. Inserting, editing, deleting or repricing
''' rules, and saving criteria, flag the subject for recalculation through EncolarRecalcPorReglas.
''' Validation columns are used only when EsquemaValidacionReglaDisponible, which caches its answer
''' in a module-wide field, reports them present.
''' </summary>
Public Module PorcentajeEndAsuntoConsultas

    ''' <summary>
    ''' Key column of the long rules table; PivotReglasPorEnd reads it to collect the rule ids
    ''' behind each wide row, and ConfigurarColumnasGridReglas hides it.
    ''' </summary>
    Public Const ColIdReglaPorcentajeEnd As String = "id_especificacion_porc_end"
    ''' <summary>
    ''' Pivot column holding the comma-separated ids of every long row folded into one wide row,
    ''' e.g. "5,6" when rules 5 and 6 share a combination.
    ''' </summary>
    Public Const ColIdsReglasCombinacion As String = "id_reglas_combinacion"
    ''' <summary>
    ''' e_validar holds the validating user and f_validar the timestamp; a non-null f_validar is
    ''' what marks a rule as validated. validado_por is the display alias that
    ''' ConstruirSqlReglasAsunto builds from the joined employee.
    ''' </summary>
    Public Const ColEValidar As String = "e_validar"
    Public Const ColFValidar As String = "f_validar"
    Public Const ColValidadoPor As String = "validado_por"
    ''' <summary>
    ''' Appended to each END's safe column name in the pivot to form the 0/1 validated-flag column,
    ''' which sits next to the matching _pct column.
    ''' </summary>
    Public Const SufijoValidadoPivot As String = "_validado"

    ''' <summary>
    ''' Fallback listing for the material criterion when SqlMaterialCriterioInvalido rejects the
    ''' stored SQL; like every catalogue query it exposes the columns id and cod.
    ''' </summary>
    Private Const SqlMaterialCriterioListado As String =
        "SELECT id_material AS id, material AS cod " &
        "FROM gstpr_iso_material " &
        "ORDER BY material"

    ''' <summary>
    ''' HAVING lets the LIKE test the cod alias instead of repeating the base column name.
    ''' </summary>
    Private Const SqlMaterialCriterioFiltro As String =
        "SELECT id_material AS id, material AS cod " &
        "FROM gstpr_iso_material HAVING cod LIKE '%XXX%' " &
        "ORDER BY material"

    ''' <summary>
    ''' Appended after an existing WHERE. Keeps only active zone rows whose date range contains
    ''' today, where a null start or end leaves that side open. EliminarZonaTecnico sets activo = 0
    ''' and f_fin = today, which removes a row from this filter.
    ''' </summary>
    Private Const SqlVigenteZonaTecnico As String =
        " AND z.activo = 1 " &
        "AND (z.f_fin IS NULL OR z.f_fin >= CURDATE()) " &
        "AND (z.f_inicio IS NULL OR z.f_inicio <= CURDATE())"

    ''' <summary>
    ''' Three-state cache for EsquemaValidacionReglaDisponible: -1 not yet checked, 0 columns absent
    ''' or check failed, 1 both columns present. It is module-wide, so it lasts across calls until
    ''' InvalidarCacheEsquemaValidacionRegla resets it.
    ''' </summary>
    Private _esquemaValidacionRegla As Integer = -1

    ''' <summary>
    ''' Maps a rule id column to its (id column, text column) pair for ColumnaIdDesdeCriterio and
    ''' ColumnaTextoDesdeCriterio; keys missing here pass through unchanged.
    ''' </summary>
    Private ReadOnly ColumnasCriterio As New Dictionary(Of String, Tuple(Of String, String)) From {
        {"id_especificacion", Tuple.Create("id_especificacion", "cod_especificacion")},
        {"id_tipo_union", Tuple.Create("id_tipo_union", "tipo_union")},
        {"id_ubicacion", Tuple.Create("id_ubicacion", "cod_ubicacion")},
        {"id_end", Tuple.Create("id_end", "cod_end")},
        {"id_diametro", Tuple.Create("id_diametro", "cod_diametro")},
        {"id_material", Tuple.Create("id_material", "material")},
        {"id_soldador", Tuple.Create("id_soldador", "soldador")},
        {"id_wps", Tuple.Create("id_wps", "wps")}
    }

#Region "Modelos"

    ''' <summary>
    ''' One catalogue criterion, merging the global definition with the subject's Activo and Orden
    ''' override. The SQL and join properties are text fragments spliced into queries by
    ''' ResolverSqlCriterio and ConstruirSqlReglasAsunto, and CompletarMetadataCriterio fills them
    ''' when they are blank.
    ''' </summary>
    Public NotInheritable Class CriterioPorcentajeEnd
        Public Property IdCriterio As Integer
        Public Property Codigo As String = ""
        Public Property Etiqueta As String = ""
        Public Property ColumnaRegla As String = ""
        Public Property OrdenDefault As Integer
        Public Property Activo As Boolean
        Public Property Orden As Integer
        Public Property UsaGrupoTu As Boolean
        ''' <summary>
        ''' SqlListado and SqlFiltro must return columns named id and cod; a {GRUPO_TU} placeholder
        ''' inside them is replaced by ResolverSqlCriterio when UsaGrupoTu is set.
        ''' </summary>
        Public Property SqlListado As String = ""
        Public Property SqlFiltro As String = ""
        ''' <summary>
        ''' ColumnaCod is both the alias of the code column in the rules query and the pivot column
        ''' name. ColumnaCodJoin is the expression selected under that alias, and TablaJoin with
        ''' JoinRegla forms the LEFT JOIN against the rules alias e.
        ''' </summary>
        Public Property ColumnaCod As String = ""
        Public Property TablaJoin As String = ""
        Public Property JoinRegla As String = ""
        Public Property ColumnaCodJoin As String = ""
        Public Property Obligatorio As Boolean
        Public Property VisibleUi As Boolean = True
        Public Property EsRegla As Boolean = True
    End Class

    ''' <summary>
    ''' Id/cod tables for the rule editors. When built by CargarLookups each starts with a
    ''' "(cualquiera)" row whose id is null, and CompletarLookupsConReglas adds the ids referenced
    ''' by existing rules.
    ''' </summary>
    Public NotInheritable Class LookupsPorcentajeEnd
        Public Property Especificaciones As DataTable
        Public Property TiposUnion As DataTable
        Public Property Ubicaciones As DataTable
        Public Property Ends As DataTable
        Public Property Soldadores As DataTable
        Public Property Wps As DataTable
    End Class

    ''' <summary>
    ''' The defaults equal the fallbacks of NormalizarAmbitoLiberacion and
    ''' NormalizarAmbitoCampoTaller, so a subject with no config row reads as AREA / SEPARADO.
    ''' </summary>
    Public NotInheritable Class ConfigLiberacionEnd
        Public Property Ambito As String = "AREA"
        Public Property AmbitoCampoTaller As String = "SEPARADO"
    End Class

    ''' <summary>
    ''' A technician assigned to a contract unit of the subject, as read by LeerZonaTecnicoEnd; the
    ''' nullable ids are Nothing when the stored value is null or not positive.
    ''' </summary>
    Public NotInheritable Class ZonaTecnicoEnd
        Public Property IdZonaTecnico As Integer
        Public Property IdContratoUnidad As Integer
        Public Property CodUnidad As String = ""
        Public Property CodEmpleado As Integer?
        Public Property NombreEmpleado As String = ""
        Public Property NombreTecnico As String = ""
        Public Property FInicio As Date?
        Public Property FFin As Date?
        Public Property IdLaboratorio As Integer?
        Public Property Laboratorio As String = ""
        Public Property IdVentanaEnd As Integer?
        Public Property VentanaEnd As String = ""
        Public Property Activo As Boolean = True
    End Class

#End Region

#Region "Criterios (catálogo)"

    ''' <summary>Criterios de regla configurables en UI (visibles y marcados como regla).</summary>
    Public Function CriteriosReglaUi(criterios As IEnumerable(Of CriterioPorcentajeEnd)) As List(Of CriterioPorcentajeEnd)
        ' Keeps visible rule criteria whether or not they are active, ordered by the effective
        ' Orden (the subject override, or orden_default); CriteriosReglaActivos adds the Activo
        ' test.
        Return criterios.
            Where(Function(c) c.VisibleUi AndAlso c.EsRegla).
            OrderBy(Function(c) c.Orden).
            ToList()
    End Function

    ''' <summary>
    ''' Decides which columns, joins and group filters the rules query gets: an inactive criterion
    ''' adds none of them and has no column in the pivot.
    ''' </summary>
    Public Function CriteriosReglaActivos(criterios As IEnumerable(Of CriterioPorcentajeEnd)) As List(Of CriterioPorcentajeEnd)
        Return criterios.
            Where(Function(c) c.VisibleUi AndAlso c.EsRegla AndAlso c.Activo).
            OrderBy(Function(c) c.Orden).
            ToList()
    End Function

    ''' <summary>
    ''' A null result means the subject has no group; callers turn that into a filter on -1 or into
    ''' WHERE 1=0.
    ''' </summary>
    Public Function ObtenerIdGrupoTuAsunto(idAsunto As Integer) As Integer?
        Return ResumenProyectoConsultas.ObtenerIdGrupoTu(idAsunto)
    End Function

    ''' <summary>
    ''' Mutates c through CompletarMetadataCriterio before choosing SQL, so the criterion keeps the
    ''' defaults afterwards. The filter query is used only when requested and non-blank, otherwise
    ''' the listing. Blank SQL returns "", which CargarItemsCatalogoCriterio reads as no items.
    ''' Example: with UsaGrupoTu and group 12, WHERE id_grupo_tu = {GRUPO_TU} becomes WHERE
    ''' id_grupo_tu = 12.
    ''' </summary>
    Public Function ResolverSqlCriterio(c As CriterioPorcentajeEnd, idAsunto As Integer, Optional usarFiltro As Boolean = False) As String
        CompletarMetadataCriterio(c)
        Dim sql As String = If(usarFiltro AndAlso Not String.IsNullOrWhiteSpace(c.SqlFiltro), c.SqlFiltro, c.SqlListado)
        If String.IsNullOrWhiteSpace(sql) Then Return ""
        sql = SanitizarSqlCatalogoCriterio(sql)
        If c.UsaGrupoTu Then
            Dim g = ObtenerIdGrupoTuAsunto(idAsunto)
            If g.HasValue Then
                sql = sql.Replace("{GRUPO_TU}", g.Value.ToString(Globalization.CultureInfo.InvariantCulture))
            Else
                ' With no group the placeholder becomes -1, so the query still parses and only
                ' matches rows whose group id is -1.
                sql = sql.Replace("{GRUPO_TU}", "-1")
            End If
        End If
        Return sql
    End Function

    ''' <summary>Quita filtros legacy f_eliminar en catálogos (soft delete retirado).</summary>
    Private Function SanitizarSqlCatalogoCriterio(sql As String) As String
        ' Only queries naming one of these five catalogue tables are rewritten; any other text is
        ' returned as given. Example: "... FROM gstpr_wm_end WHERE f_eliminar IS NULL AND orden >
        ' 0" becomes "... WHERE orden > 0". A bare WHERE f_eliminar IS NULL followed by no AND
        ' matches none of the three patterns and stays.
        If String.IsNullOrWhiteSpace(sql) Then Return sql
        Dim o = sql
        If o.IndexOf("gstpr_wm_uniones_especificacion", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           o.IndexOf("gstpr_wm_ubicacion", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           o.IndexOf("gstpr_iso_tipo_union", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           o.IndexOf("gstpr_iso_diametros", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
           o.IndexOf("gstpr_wm_end", StringComparison.OrdinalIgnoreCase) >= 0 Then
            o = o.Replace(" WHERE f_eliminar IS NULL AND ", " WHERE ")
            o = o.Replace("WHERE f_eliminar IS NULL AND ", "WHERE ")
            o = o.Replace(" AND f_eliminar IS NULL", "")
        End If
        Return o
    End Function

    ''' <summary>
    ''' Loads every non-deleted criterion with the subject's override via LEFT JOIN: with no
    ''' override row, activo defaults to 1 for ids 1 to 4 and 0 otherwise, and orden falls back to
    ''' orden_default. The list is ordered by that effective order, then by id. Any exception
    ''' switches to CargarCatalogoCriteriosLegacy, which reads fewer columns.
    ''' </summary>
    Public Function CargarCatalogoCriterios(idAsunto As Integer) As List(Of CriterioPorcentajeEnd)
        Dim lista As New List(Of CriterioPorcentajeEnd)
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT c.id_criterio, c.codigo, c.etiqueta, c.columna_regla, c.orden_default, " &
                "IFNULL(a.activo, IF(c.id_criterio IN (1,2,3,4), 1, 0)) AS activo, " &
                "IFNULL(a.orden, c.orden_default) AS orden, " &
                "c.usa_grupo_tu, c.sql_listado, c.sql_filtro, c.columna_cod, " &
                "c.tabla_join, c.join_regla, c.columna_cod_join, c.obligatorio, " &
                "c.visible_ui, c.es_regla " &
                "FROM DodoM_porcentaje_end_criterio c " &
                "LEFT JOIN DodoM_asunto_porcentaje_end_criterio a " &
                "ON a.id_criterio = c.id_criterio AND a.id_asunto = @a " &
                "WHERE c.f_eliminar IS NULL " &
                "ORDER BY IFNULL(a.orden, c.orden_default), c.id_criterio", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        ' The optional metadata columns go through the TryGet helpers, which
                        ' return a default instead of throwing when a column is missing or null;
                        ' visible_ui and es_regla default to True.
                        Dim cr As New CriterioPorcentajeEnd With {
                            .IdCriterio = Convert.ToInt32(rd("id_criterio"), Globalization.CultureInfo.InvariantCulture),
                            .Codigo = Convert.ToString(rd("codigo"), Globalization.CultureInfo.InvariantCulture),
                            .Etiqueta = Convert.ToString(rd("etiqueta"), Globalization.CultureInfo.InvariantCulture),
                            .ColumnaRegla = Convert.ToString(rd("columna_regla"), Globalization.CultureInfo.InvariantCulture),
                            .OrdenDefault = Convert.ToInt32(rd("orden_default"), Globalization.CultureInfo.InvariantCulture),
                            .Activo = Convert.ToInt32(rd("activo"), Globalization.CultureInfo.InvariantCulture) <> 0,
                            .Orden = Convert.ToInt32(rd("orden"), Globalization.CultureInfo.InvariantCulture),
                            .UsaGrupoTu = TryGetBool(rd, "usa_grupo_tu"),
                            .SqlListado = TryGetString(rd, "sql_listado"),
                            .SqlFiltro = TryGetString(rd, "sql_filtro"),
                            .ColumnaCod = TryGetString(rd, "columna_cod"),
                            .TablaJoin = TryGetString(rd, "tabla_join"),
                            .JoinRegla = TryGetString(rd, "join_regla"),
                            .ColumnaCodJoin = TryGetString(rd, "columna_cod_join"),
                            .Obligatorio = TryGetBool(rd, "obligatorio"),
                            .VisibleUi = TryGetBoolNullable(rd, "visible_ui", True),
                            .EsRegla = TryGetBoolNullable(rd, "es_regla", True)
                        }
                        ' Applied per row so defaults and forced flags, such as soldador and wps
                        ' being hidden, hold before the list leaves this method.
                        CompletarMetadataCriterio(cr)
                        lista.Add(cr)
                    End While
                End Using
            End Using
        Catch
            ' The fallback runs before Finally, so it opens its own connection while this one is
            ' still open; this one is closed only after the fallback returns.
            Return CargarCatalogoCriteriosLegacy(idAsunto)
        Finally
            cnx.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Reduced query without the metadata columns that also leaves out criterion ids 5 and 6, so
    ''' every join and SQL field comes from CompletarMetadataCriterio alone. It has no Catch, so its
    ''' errors reach the caller.
    ''' </summary>
    Private Function CargarCatalogoCriteriosLegacy(idAsunto As Integer) As List(Of CriterioPorcentajeEnd)
        Dim lista As New List(Of CriterioPorcentajeEnd)
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT c.id_criterio, c.codigo, c.etiqueta, c.columna_regla, c.orden_default, " &
                "IFNULL(a.activo, IF(c.id_criterio IN (1,2,3,4), 1, 0)) AS activo, " &
                "IFNULL(a.orden, c.orden_default) AS orden " &
                "FROM DodoM_porcentaje_end_criterio c " &
                "LEFT JOIN DodoM_asunto_porcentaje_end_criterio a " &
                "ON a.id_criterio = c.id_criterio AND a.id_asunto = @a " &
                "WHERE c.f_eliminar IS NULL " &
                "AND c.id_criterio NOT IN (5,6) " &
                "ORDER BY orden, c.id_criterio", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim cr As New CriterioPorcentajeEnd With {
                            .IdCriterio = Convert.ToInt32(rd("id_criterio"), Globalization.CultureInfo.InvariantCulture),
                            .Codigo = Convert.ToString(rd("codigo"), Globalization.CultureInfo.InvariantCulture),
                            .Etiqueta = Convert.ToString(rd("etiqueta"), Globalization.CultureInfo.InvariantCulture),
                            .ColumnaRegla = Convert.ToString(rd("columna_regla"), Globalization.CultureInfo.InvariantCulture),
                            .OrdenDefault = Convert.ToInt32(rd("orden_default"), Globalization.CultureInfo.InvariantCulture),
                            .Activo = Convert.ToInt32(rd("activo"), Globalization.CultureInfo.InvariantCulture) <> 0,
                            .Orden = Convert.ToInt32(rd("orden"), Globalization.CultureInfo.InvariantCulture)
                        }
                        CompletarMetadataCriterio(cr)
                        lista.Add(cr)
                    End While
                End Using
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Stored material SQL counts as unusable when blank, when it contains "AS varchar", or when it
    ''' ends in "))". For example "SELECT ... CAST(x AS VARCHAR(20))" fails both tests and is
    ''' replaced by the module constants.
    ''' </summary>
    Private Function SqlMaterialCriterioInvalido(sql As String) As Boolean
        If String.IsNullOrWhiteSpace(sql) Then Return True
        Dim t = sql.Trim()
        If t.IndexOf("AS varchar", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
        If t.EndsWith("))", StringComparison.Ordinal) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Fills defaults by criterion code, compared case-insensitively, and forces some flags
    ''' whatever the stored row says. For especificacion, tipo_union and ubicacion, SQL lacking
    ''' id_grupo_tu is replaced by group-filtered SQL. For end and diametro only blank SQL is
    ''' replaced. Material uses SqlMaterialCriterioInvalido and rewrites joins written for alias m
    ''' to alias mat. Join fields are filled only when blank, and unknown codes stay as loaded.
    ''' </summary>
    Private Sub CompletarMetadataCriterio(c As CriterioPorcentajeEnd)
        If c Is Nothing Then Return
        Select Case c.Codigo.ToLowerInvariant()
            Case "especificacion"
                c.UsaGrupoTu = True
                c.VisibleUi = True
                c.EsRegla = True
                ' Listing and filter are replaced together, so a stored filter query is discarded
                ' whenever the listing lacks the group column.
                If String.IsNullOrWhiteSpace(c.SqlListado) OrElse
                   c.SqlListado.IndexOf("id_grupo_tu", StringComparison.OrdinalIgnoreCase) < 0 Then
                    c.SqlListado = "SELECT id_especificacion AS id, cod_especificacion AS cod FROM gstpr_wm_uniones_especificacion WHERE id_grupo_tu = {GRUPO_TU} ORDER BY cod_especificacion"
                    c.SqlFiltro = "SELECT id_especificacion AS id, cod_especificacion AS cod FROM gstpr_wm_uniones_especificacion WHERE id_grupo_tu = {GRUPO_TU} AND cod_especificacion LIKE '%XXX%' ORDER BY cod_especificacion"
                End If
                If String.IsNullOrWhiteSpace(c.ColumnaCod) Then c.ColumnaCod = "cod_especificacion"
                If String.IsNullOrWhiteSpace(c.TablaJoin) Then c.TablaJoin = "gstpr_wm_uniones_especificacion esp"
                If String.IsNullOrWhiteSpace(c.JoinRegla) Then c.JoinRegla = "esp.id_especificacion = e.id_especificacion"
                If String.IsNullOrWhiteSpace(c.ColumnaCodJoin) Then c.ColumnaCodJoin = "esp.cod_especificacion"
            Case "tipo_union"
                c.UsaGrupoTu = True
                c.VisibleUi = True
                c.EsRegla = True
                If String.IsNullOrWhiteSpace(c.SqlListado) OrElse
                   c.SqlListado.IndexOf("id_grupo_tu", StringComparison.OrdinalIgnoreCase) < 0 Then
                    c.SqlListado = "SELECT id_tipo_union AS id, tipo_union AS cod FROM gstpr_iso_tipo_union WHERE id_grupo_tu = {GRUPO_TU} ORDER BY tipo_union"
                    c.SqlFiltro = "SELECT id_tipo_union AS id, tipo_union AS cod FROM gstpr_iso_tipo_union WHERE id_grupo_tu = {GRUPO_TU} AND tipo_union LIKE '%XXX%' ORDER BY tipo_union"
                End If
                If String.IsNullOrWhiteSpace(c.ColumnaCod) Then c.ColumnaCod = "tipo_union"
                If String.IsNullOrWhiteSpace(c.TablaJoin) Then c.TablaJoin = "gstpr_iso_tipo_union tu"
                If String.IsNullOrWhiteSpace(c.JoinRegla) Then c.JoinRegla = "tu.id_tipo_union = e.id_tipo_union"
                If String.IsNullOrWhiteSpace(c.ColumnaCodJoin) Then c.ColumnaCodJoin = "tu.tipo_union"
            Case "ubicacion"
                c.UsaGrupoTu = True
                c.VisibleUi = True
                c.EsRegla = True
                If String.IsNullOrWhiteSpace(c.SqlListado) OrElse
                   c.SqlListado.IndexOf("id_grupo_tu", StringComparison.OrdinalIgnoreCase) < 0 Then
                    c.SqlListado = "SELECT id_ubicacion AS id, cod_ubicacion AS cod FROM gstpr_wm_ubicacion WHERE tipo_ubicacion = 1 AND id_grupo_tu = {GRUPO_TU} ORDER BY cod_ubicacion"
                    c.SqlFiltro = "SELECT id_ubicacion AS id, cod_ubicacion AS cod FROM gstpr_wm_ubicacion WHERE tipo_ubicacion = 1 AND id_grupo_tu = {GRUPO_TU} AND cod_ubicacion LIKE '%XXX%' ORDER BY cod_ubicacion"
                End If
                If String.IsNullOrWhiteSpace(c.ColumnaCod) Then c.ColumnaCod = "cod_ubicacion"
                If String.IsNullOrWhiteSpace(c.TablaJoin) Then c.TablaJoin = "gstpr_wm_ubicacion ub"
                If String.IsNullOrWhiteSpace(c.JoinRegla) Then c.JoinRegla = "ub.id_ubicacion = e.id_ubicacion"
                If String.IsNullOrWhiteSpace(c.ColumnaCodJoin) Then c.ColumnaCodJoin = "ub.cod_ubicacion"
            Case "end"
                c.UsaGrupoTu = False
                ' end is the only criterion forced to mandatory; GuardarReglasMasivasDinamico
                ' likewise inserts nothing without at least one END value.
                c.Obligatorio = True
                c.VisibleUi = True
                c.EsRegla = True
                If String.IsNullOrWhiteSpace(c.SqlListado) Then
                    c.SqlListado = "SELECT id_end AS id, cod_end AS cod FROM gstpr_wm_end ORDER BY orden, cod_end"
                    c.SqlFiltro = "SELECT id_end AS id, cod_end AS cod FROM gstpr_wm_end HAVING cod LIKE '%XXX%' ORDER BY orden, cod_end"
                End If
                If String.IsNullOrWhiteSpace(c.ColumnaCod) Then c.ColumnaCod = "cod_end"
                If String.IsNullOrWhiteSpace(c.TablaJoin) Then c.TablaJoin = "gstpr_wm_end en"
                If String.IsNullOrWhiteSpace(c.JoinRegla) Then c.JoinRegla = "en.id_end = e.id_end"
                If String.IsNullOrWhiteSpace(c.ColumnaCodJoin) Then c.ColumnaCodJoin = "en.cod_end"
            Case "diametro"
                c.UsaGrupoTu = False
                c.VisibleUi = True
                c.EsRegla = True
                If String.IsNullOrWhiteSpace(c.SqlListado) Then
                    ' Ordering by the numeric cast puts sizes in numeric order, e.g. 2 before 10,
                    ' which plain text ordering would reverse.
                    c.SqlListado =
                        "SELECT id_diametro AS id, diametro_pulgadas AS cod FROM gstpr_iso_diametros ORDER BY CAST(diametro_pulgadas AS DECIMAL(10,4))"
                    c.SqlFiltro =
                        "SELECT id_diametro AS id, diametro_pulgadas AS cod FROM gstpr_iso_diametros HAVING cod LIKE '%XXX%' ORDER BY CAST(diametro_pulgadas AS DECIMAL(10,4))"
                End If
                ' The join selects dia.diametro_pulgadas AS cod_diametro, so the grid and pivot
                ' column is cod_diametro even though the catalogue column is diametro_pulgadas.
                If String.IsNullOrWhiteSpace(c.ColumnaCod) Then c.ColumnaCod = "cod_diametro"
                If String.IsNullOrWhiteSpace(c.TablaJoin) Then c.TablaJoin = "gstpr_iso_diametros dia"
                If String.IsNullOrWhiteSpace(c.JoinRegla) Then c.JoinRegla = "dia.id_diametro = e.id_diametro"
                If String.IsNullOrWhiteSpace(c.ColumnaCodJoin) Then c.ColumnaCodJoin = "dia.diametro_pulgadas"
            Case "material"
                c.UsaGrupoTu = False
                c.VisibleUi = True
                c.EsRegla = True
                If SqlMaterialCriterioInvalido(c.SqlListado) Then c.SqlListado = SqlMaterialCriterioListado
                If SqlMaterialCriterioInvalido(c.SqlFiltro) Then c.SqlFiltro = SqlMaterialCriterioFiltro
                If String.IsNullOrWhiteSpace(c.ColumnaCod) Then c.ColumnaCod = "material"
                ' The alias mat matters because JoinRegla and ColumnaCodJoin below refer to it; a
                ' bare table name or joins written against m are rewritten to match.
                If String.IsNullOrWhiteSpace(c.TablaJoin) OrElse
                   c.TablaJoin.Equals("gstpr_iso_material", StringComparison.OrdinalIgnoreCase) Then
                    c.TablaJoin = "gstpr_iso_material mat"
                End If
                If String.IsNullOrWhiteSpace(c.JoinRegla) OrElse
                   c.JoinRegla.IndexOf("m.id_material", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    c.JoinRegla = "mat.id_material = e.id_material"
                End If
                If String.IsNullOrWhiteSpace(c.ColumnaCodJoin) OrElse
                   c.ColumnaCodJoin.Equals("m.material", StringComparison.OrdinalIgnoreCase) Then
                    c.ColumnaCodJoin = "mat.material"
                End If
            ' Forced out of the UI and out of the rule columns, so CriteriosReglaUi and
            ' CriteriosReglaActivos never return them whatever the stored flags.
            Case "soldador", "wps"
                c.VisibleUi = False
                c.EsRegla = False
        End Select
    End Sub

    ''' <summary>
    ''' Upserts one override row per criterion passed, recording authId as creator on insert and as
    ''' modifier on update through VALUES(e_crear). Criteria not passed keep their existing
    ''' override. The subject is queued for recalculation once after all rows; an exception in any
    ''' upsert skips that step and propagates after the connection closes.
    ''' </summary>
    Public Sub GuardarCriteriosAsunto(idAsunto As Integer, criterios As IEnumerable(Of CriterioPorcentajeEnd), authId As String)
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            For Each c In criterios
                Using cmd As New MySqlConnector.MySqlCommand(
                    "INSERT INTO DodoM_asunto_porcentaje_end_criterio (id_asunto, id_criterio, activo, orden, e_crear, f_crear) " &
                    "VALUES (@a, @c, @act, @ord, @e, NOW()) " &
                    "ON DUPLICATE KEY UPDATE activo = VALUES(activo), orden = VALUES(orden), e_modif = VALUES(e_crear), f_modif = NOW()", cnx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    cmd.Parameters.AddWithValue("@c", c.IdCriterio)
                    cmd.Parameters.AddWithValue("@act", If(c.Activo, 1, 0))
                    cmd.Parameters.AddWithValue("@ord", c.Orden)
                    cmd.Parameters.AddWithValue("@e", authId)
                    cmd.ExecuteNonQuery()
                End Using
            Next
            EncolarRecalcPorReglas(idAsunto, authId, "GuardarCriteriosAsunto")
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

#End Region

#Region "Reglas"

    ''' <summary>
    ''' Returns the long rules table: one row per live rule with its key, percentage, a raw id
    ''' column and a code column per active criterion, and the validation columns when available.
    ''' After filling, each non-null id value is passed through Convert.ToInt32.
    ''' </summary>
    Public Function CargarReglasAsunto(idAsunto As Integer) As DataTable
        Dim criterios = CriteriosReglaActivos(CargarCatalogoCriterios(idAsunto))
        Dim dt As New DataTable()
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Dim sql = ConstruirSqlReglasAsunto(idAsunto, criterios)
            Using cmd As New MySqlConnector.MySqlCommand(sql, cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using da As New MySqlConnector.MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            NormalizarColumnasIdReglas(dt)
        Finally
            ' The connection is closed before NormalizarColumnasIdReglas results are returned,
            ' since the DataTable is detached and needs no connection.
            cnx.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Agrupa filas de dodom_especificacion_porcentaje_end en una fila por combinación de criterios,
    ''' con columna extra por END y % informados. Las celdas vacías llevan "—".
    ''' </summary>
    Public Function PivotReglasPorEnd(idAsunto As Integer, dtLong As DataTable,
                                      criterios As IEnumerable(Of CriterioPorcentajeEnd)) _
        As (Tabla As DataTable, CodEnds As List(Of String))

        ' An empty or null long table returns an empty table and an empty END list without reading
        ' the marking order.
        Dim dt As New DataTable()
        Dim codEnds As New List(Of String)()
        If dtLong Is Nothing OrElse dtLong.Rows.Count = 0 Then
            Return (dt, codEnds)
        End If

        ' Every criterion except end becomes a text column and part of the combination key; END
        ' values become columns instead. Two criteria with the same ColumnaCod produce a single
        ' column.
        Dim cols = criterios.
            Where(Function(c) Not String.Equals(c.Codigo, "end", StringComparison.OrdinalIgnoreCase) AndAlso
                              Not String.IsNullOrWhiteSpace(c.ColumnaCod)).
            OrderBy(Function(c) c.Orden).
            ToList()

        For Each c In cols
            If Not dt.Columns.Contains(c.ColumnaCod) Then
                dt.Columns.Add(c.ColumnaCod, GetType(String))
            End If
        Next
        dt.Columns.Add(ColIdsReglasCombinacion, GetType(String))

        ' Distinct END codes present in the data, compared case-insensitively and trimmed; blank
        ' codes are ignored.
        Dim endSet As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If dtLong.Columns.Contains("cod_end") Then
            For Each drLong As DataRow In dtLong.Rows
                Dim e = Convert.ToString(drLong("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim()
                If e <> "" Then endSet.Add(e)
            Next
        End If

        ' END columns follow the subject's marking order first, keeping only codes that occur in
        ' the data, and the remaining codes follow in set order. Example: data X1, X2, X3 with
        ' marking order X2, X1 gives X2, X1, X3.
        For Each e In PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
            If endSet.Contains(e) Then codEnds.Add(e)
        Next

        For Each e In endSet
            If Not codEnds.Exists(Function(x) String.Equals(x, e, StringComparison.OrdinalIgnoreCase)) Then
                codEnds.Add(e)
            End If
        Next

        ' Validated-flag columns exist only when the long table carries f_validar, which happens
        ' when ConstruirSqlReglasAsunto added the validation columns.
        Dim tieneValidar = dtLong.Columns.Contains(ColFValidar)
        For Each e In codEnds
            Dim safe = PorcentajeEndLiberacionConsultas.SafeCodEndCol(e)
            dt.Columns.Add(safe & "_pct", GetType(Decimal))
            If tieneValidar Then
                dt.Columns.Add(safe & SufijoValidadoPivot, GetType(Integer))
            End If
        Next

        ' Groups long rows by the joined criterion values. Example: rows (spec S1, END X1, 10, id
        ' 5) and (spec S1, END X2, 5, id 6) share key "S1" and give one wide row with ids "5,6",
        ' X1 at 10 and X2 at 5. Null, missing and blank values all become "—", so they group
        ' together.
        Dim dicCombo As New Dictionary(Of String, DataRow)(StringComparer.Ordinal)
        For Each drLong As DataRow In dtLong.Rows
            Dim firmas As New List(Of String)()
            For Each c In cols
                firmas.Add(ValorCeldaReglaPivot(drLong, c.ColumnaCod))
            Next
            Dim claveCombo = String.Join("|", firmas)

            Dim drWide As DataRow = Nothing
            If Not dicCombo.TryGetValue(claveCombo, drWide) Then
                drWide = dt.NewRow()
                For Each c In cols
                    drWide(c.ColumnaCod) = ValorCeldaReglaPivot(drLong, c.ColumnaCod)
                Next
                ' A new wide row starts with null percentages and 0 flags, so an END with no rule
                ' in this combination shows as empty and unvalidated.
                drWide(ColIdsReglasCombinacion) = ""
                For Each e In codEnds
                    Dim safe = PorcentajeEndLiberacionConsultas.SafeCodEndCol(e)
                    drWide(safe & "_pct") = DBNull.Value
                    If tieneValidar Then
                        drWide(safe & SufijoValidadoPivot) = 0
                    End If
                Next
                dicCombo(claveCombo) = drWide
                dt.Rows.Add(drWide)
            End If

            ' Rule ids accumulate in reading order as a comma-separated string of invariant
            ' integers.
            If dtLong.Columns.Contains(ColIdReglaPorcentajeEnd) AndAlso Not drLong.IsNull(ColIdReglaPorcentajeEnd) Then
                Dim idReg = Convert.ToInt64(drLong(ColIdReglaPorcentajeEnd), Globalization.CultureInfo.InvariantCulture)
                Dim acum = Convert.ToString(drWide(ColIdsReglasCombinacion), Globalization.CultureInfo.InvariantCulture)
                If acum = "" Then
                    drWide(ColIdsReglasCombinacion) = idReg.ToString(Globalization.CultureInfo.InvariantCulture)
                Else
                    drWide(ColIdsReglasCombinacion) = acum & "," & idReg.ToString(Globalization.CultureInfo.InvariantCulture)
                End If
            End If

            If dtLong.Columns.Contains("cod_end") AndAlso Not drLong.IsNull("cod_end") Then
                Dim cod = Convert.ToString(drLong("cod_end"), Globalization.CultureInfo.InvariantCulture).Trim()
                If cod <> "" Then
                    Dim safe = PorcentajeEndLiberacionConsultas.SafeCodEndCol(cod)
                    Dim colPct = safe & "_pct"
                    If dt.Columns.Contains(colPct) Then
                        ' A null percentage leaves the cell as it was; when two rows share a
                        ' combination and END, the later row's percentage overwrites the earlier
                        ' one.
                        If Not drLong.IsNull("porcentaje") Then
                            drWide(colPct) = Convert.ToDecimal(drLong("porcentaje"), Globalization.CultureInfo.InvariantCulture)
                        End If
                        If tieneValidar AndAlso dt.Columns.Contains(safe & SufijoValidadoPivot) Then
                            ' Any non-null f_validar counts as validated, and the flag reflects
                            ' the last row seen for that combination and END.
                            Dim validado = dtLong.Columns.Contains(ColFValidar) AndAlso Not drLong.IsNull(ColFValidar)
                            drWide(safe & SufijoValidadoPivot) = If(validado, 1, 0)
                        End If
                    End If
                End If
            End If
        Next
        Return (dt, codEnds)
    End Function

    ''' <summary>
    ''' Returns the trimmed text, or "—" when the row, column or value is missing, null or blank;
    ''' both the key and the cell use it, so they always agree.
    ''' </summary>
    Private Function ValorCeldaReglaPivot(row As DataRow, col As String) As String
        If row Is Nothing OrElse String.IsNullOrWhiteSpace(col) OrElse Not row.Table.Columns.Contains(col) Then
            Return "—"
        End If
        If row.IsNull(col) Then Return "—"
        Dim s = Convert.ToString(row(col), Globalization.CultureInfo.InvariantCulture).Trim()
        Return If(String.IsNullOrWhiteSpace(s), "—", s)
    End Function

    ''' <summary>
    ''' Uses the same active-criteria filter as CargarReglasAsunto, so the pivot's criterion columns
    ''' match the aliases the rules query produced.
    ''' </summary>
    Public Function CargarReglasPivotAsunto(idAsunto As Integer) _
        As (Tabla As DataTable, CodEnds As List(Of String))

        Dim criterios = CriteriosReglaActivos(CargarCatalogoCriterios(idAsunto))
        Dim dtLong = CargarReglasAsunto(idAsunto)
        Return PivotReglasPorEnd(idAsunto, dtLong, criterios)
    End Function

    Private Function ConstruirSqlReglasAsunto(idAsunto As Integer, criterios As List(Of CriterioPorcentajeEnd)) As String
        Dim selectCols As New List(Of String) From {
            "e.id_especificacion_porc_end",
            "e.porcentaje"
        }
        Dim joins As New List(Of String)
        For Each c In criterios
            selectCols.Add("e." & c.ColumnaRegla)
            If Not String.IsNullOrWhiteSpace(c.ColumnaCodJoin) AndAlso Not String.IsNullOrWhiteSpace(c.ColumnaCod) Then
                selectCols.Add(c.ColumnaCodJoin & " AS " & c.ColumnaCod)
            End If
            If Not String.IsNullOrWhiteSpace(c.TablaJoin) AndAlso Not String.IsNullOrWhiteSpace(c.JoinRegla) Then
                joins.Add("LEFT JOIN " & c.TablaJoin & " ON " & c.JoinRegla)
            End If
        Next
        ' The validation columns and the employee join for validado_por are added only when the
        ' table has both e_validar and f_validar.
        If EsquemaValidacionReglaDisponible() Then
            selectCols.Add("e.e_validar")
            selectCols.Add("e.f_validar")
            selectCols.Add(SqlExprNombreEmpleadoSolvirel("ev") & " AS validado_por")
            joins.Add("LEFT JOIN empleados ev ON ev.cod_empleado = e.e_validar")
        End If
        Dim sqlCols = String.Join(", ", criterios.Where(Function(c) Not String.IsNullOrWhiteSpace(c.ColumnaCod)).Select(Function(c) c.ColumnaCod))
        If String.IsNullOrWhiteSpace(sqlCols) Then sqlCols = "e.id_especificacion_porc_end"
        ' The group filter refers to the aliases esp, tu and ub, which are the join aliases
        ' CompletarMetadataCriterio assigns by default.
        Dim filtroGrupoTu = SqlFiltroGrupoTuReglas(idAsunto, criterios)
        Return "SELECT " & String.Join(", ", selectCols) &
               " FROM dodom_especificacion_porcentaje_end e " &
               String.Join(" ", joins) &
               " WHERE e.f_eliminar IS NULL AND e.id_asunto = @a" & filtroGrupoTu &
               " ORDER BY " & sqlCols
    End Function

    ''' <summary>
    ''' Checks information_schema once and caches the result in _esquemaValidacionRegla; a count of
    ''' 2 means both columns exist. An error is cached as 0, so later calls skip the validation
    ''' columns until the cache is invalidated.
    ''' </summary>
    Public Function EsquemaValidacionReglaDisponible() As Boolean
        If _esquemaValidacionRegla >= 0 Then Return _esquemaValidacionRegla = 1
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT COUNT(*) FROM information_schema.COLUMNS " &
                "WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'dodom_especificacion_porcentaje_end' " &
                "AND COLUMN_NAME IN ('e_validar','f_validar')", cnx.conexion)
                _esquemaValidacionRegla = If(Convert.ToInt32(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) >= 2, 1, 0)
            End Using
        Catch
            _esquemaValidacionRegla = 0
        Finally
            cnx.CerrarConexion()
        End Try
        Return _esquemaValidacionRegla = 1
    End Function

    ''' <summary>
    ''' Makes the next EsquemaValidacionReglaDisponible call query information_schema again.
    ''' </summary>
    Public Sub InvalidarCacheEsquemaValidacionRegla()
        _esquemaValidacionRegla = -1
    End Sub

    ''' <summary>
    ''' Returns one AND clause per active grouped criterion, or "" when the subject has no group. A
    ''' rule passes when it leaves that criterion null or its joined row belongs to the group; a
    ''' joined row with a null group counts as -1. Example with group 7 and active especificacion:
    ''' AND (e.id_especificacion IS NULL OR IFNULL(esp.id_grupo_tu, -1) = 7).
    ''' </summary>
    Private Function SqlFiltroGrupoTuReglas(idAsunto As Integer, criterios As List(Of CriterioPorcentajeEnd)) As String
        Dim gt = ObtenerIdGrupoTuAsunto(idAsunto)
        If Not gt.HasValue Then Return ""
        Dim gts = gt.Value.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim f As New List(Of String)
        For Each c In criterios
            Select Case c.Codigo.ToLowerInvariant()
                Case "especificacion"
                    f.Add(" AND (e.id_especificacion IS NULL OR IFNULL(esp.id_grupo_tu, -1) = " & gts & ")")
                Case "tipo_union"
                    f.Add(" AND (e.id_tipo_union IS NULL OR IFNULL(tu.id_grupo_tu, -1) = " & gts & ")")
                Case "ubicacion"
                    f.Add(" AND (e.id_ubicacion IS NULL OR IFNULL(ub.id_grupo_tu, -1) = " & gts & ")")
            End Select
        Next
        Return String.Concat(f)
    End Function

    ''' <summary>
    ''' First hides technical columns: any id_ prefix, the rule key, subject, welder, WPS and
    ''' validator code. Then, per criterion, hides its raw id column and shows its code column under
    ''' Etiqueta; because this runs after the blanket hiding, criterion settings take precedence.
    ''' Validation columns get Spanish headers and a day-first date format.
    ''' </summary>
    Public Sub ConfigurarColumnasGridReglas(dgv As DataGridView, criterios As IEnumerable(Of CriterioPorcentajeEnd))
        If dgv Is Nothing Then Return
        For Each c As DataGridViewColumn In dgv.Columns
            Dim nm = c.Name.ToLowerInvariant()
            If nm.StartsWith("id_", StringComparison.Ordinal) OrElse
               nm = ColIdReglaPorcentajeEnd.ToLowerInvariant() OrElse
               nm = "id_asunto" OrElse
               nm = "id_soldador" OrElse nm = "soldador" OrElse
               nm = "id_wps" OrElse nm = "wps" OrElse
               nm = ColEValidar.ToLowerInvariant() Then
                c.Visible = False
            End If
        Next
        For Each crit In criterios
            If dgv.Columns.Contains(crit.ColumnaRegla) Then dgv.Columns(crit.ColumnaRegla).Visible = False
            If Not String.IsNullOrWhiteSpace(crit.ColumnaCod) AndAlso dgv.Columns.Contains(crit.ColumnaCod) Then
                dgv.Columns(crit.ColumnaCod).HeaderText = crit.Etiqueta
                dgv.Columns(crit.ColumnaCod).Visible = True
            End If
        Next
        If dgv.Columns.Contains("porcentaje") Then dgv.Columns("porcentaje").HeaderText = "% END"
        If dgv.Columns.Contains(ColValidadoPor) Then
            dgv.Columns(ColValidadoPor).HeaderText = "Validado por"
            dgv.Columns(ColValidadoPor).Visible = True
        End If
        If dgv.Columns.Contains(ColFValidar) Then
            dgv.Columns(ColFValidar).HeaderText = "Fecha validación"
            dgv.Columns(ColFValidar).Visible = True
            dgv.Columns(ColFValidar).DefaultCellStyle.Format = "dd/MM/yyyy HH:mm"
        End If
    End Sub

    ''' <summary>
    ''' Makes sure every id referenced by a rule row is in the matching lookup, so a rule pointing
    ''' outside the group-filtered lists still has an entry to display. Rows in Deleted state are
    ''' skipped because their current values cannot be read.
    ''' </summary>
    Public Sub CompletarLookupsConReglas(lk As LookupsPorcentajeEnd, dtReglas As DataTable)
        If lk Is Nothing OrElse dtReglas Is Nothing Then Return
        For Each rw As DataRow In dtReglas.Rows
            If rw.RowState = DataRowState.Deleted Then Continue For
            AsegurarEnLookup(lk.Especificaciones, rw, "id_especificacion", "cod_especificacion")
            AsegurarEnLookup(lk.TiposUnion, rw, "id_tipo_union", "tipo_union")
            AsegurarEnLookup(lk.Ubicaciones, rw, "id_ubicacion", "cod_ubicacion")
            AsegurarEnLookup(lk.Ends, rw, "id_end", "cod_end")
            AsegurarEnLookup(lk.Soldadores, rw, "id_soldador", "soldador")
            AsegurarEnLookup(lk.Wps, rw, "id_wps", "wps")
        Next
    End Sub

    ''' <summary>
    ''' Starts from typed empty tables so every lookup has id/cod columns. Group-dependent lists use
    ''' WHERE 1=0 when the subject has no group, leaving only the "(cualquiera)" row that FillLookup
    ''' inserts. All fills share one Try/Finally, so an exception in one stops the rest and
    ''' propagates after the connection closes.
    ''' </summary>
    Public Function CargarLookups(idAsunto As Integer) As LookupsPorcentajeEnd
        Dim lk As New LookupsPorcentajeEnd With {
            .Especificaciones = TablaVacia("id", "cod"),
            .TiposUnion = TablaVacia("id", "cod"),
            .Ubicaciones = TablaVacia("id", "cod"),
            .Ends = TablaVacia("id", "cod"),
            .Soldadores = TablaVacia("id", "cod"),
            .Wps = TablaVacia("id", "cod")
        }
        Dim gt = ObtenerIdGrupoTuAsunto(idAsunto)
        Dim wGrupoTu As String = If(gt.HasValue, " WHERE id_grupo_tu = " & gt.Value.ToString(Globalization.CultureInfo.InvariantCulture), " WHERE 1=0")
        ' Locations also need tipo_ubicacion = 1, the same condition the ubicacion criterion SQL
        ' applies.
        Dim wUbGrupoTu As String = If(gt.HasValue, " WHERE tipo_ubicacion = 1 AND id_grupo_tu = " & gt.Value.ToString(Globalization.CultureInfo.InvariantCulture), " WHERE 1=0")
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            FillLookup(cnx, lk.Especificaciones, "SELECT id_especificacion AS id, cod_especificacion AS cod FROM gstpr_wm_uniones_especificacion" & wGrupoTu & " ORDER BY cod_especificacion")
            FillLookup(cnx, lk.TiposUnion, "SELECT id_tipo_union AS id, tipo_union AS cod FROM gstpr_iso_tipo_union" & wGrupoTu & " ORDER BY tipo_union")
            FillLookup(cnx, lk.Ubicaciones, "SELECT id_ubicacion AS id, cod_ubicacion AS cod FROM gstpr_wm_ubicacion" & wUbGrupoTu & " ORDER BY cod_ubicacion")
            FillLookup(cnx, lk.Ends, "SELECT id_end AS id, cod_end AS cod FROM gstpr_wm_end ORDER BY orden, cod_end")
            ' Welders are the union of employees with a non-blank welder code and welders recorded
            ' on live joints of this subject's live isometrics; the outer query drops null ids and
            ' duplicates. @a is bound because the SQL text contains it.
            FillLookup(cnx, lk.Soldadores, "SELECT DISTINCT x.id, x.cod " &
                "FROM (" &
                "SELECT e.cod_empleado AS id, TRIM(CONCAT(IFNULL(e.apellidos,''), ', ', IFNULL(e.nombre,''))) AS cod " &
                "FROM empleados e WHERE IFNULL(TRIM(e.cod_soldador), '') <> '' " &
                "UNION " &
                "SELECT s.soldador1 AS id, TRIM(CONCAT(IFNULL(e.apellidos,''), ', ', IFNULL(e.nombre,''))) AS cod " &
                "FROM gstpr_wm_datos_produccion_union_1soldadores s " &
                "INNER JOIN gstpr_wm_uniones u ON u.id_union = s.id_union AND u.f_eliminar IS NULL " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
                "LEFT JOIN empleados e ON e.cod_empleado = s.soldador1 " &
                "WHERE s.f_eliminar IS NULL AND s.soldador1 IS NOT NULL AND s.soldador1 <> ''" &
                ") x WHERE x.id IS NOT NULL ORDER BY x.cod",
                idAsunto)
            FillLookup(cnx, lk.Wps, "SELECT id_wps AS id, procedimiento AS cod FROM gstpr_calidad_wps WHERE f_eliminar IS NULL ORDER BY procedimiento")
        Finally
            cnx.CerrarConexion()
        End Try
        ' Repeats the Int32 conversion FillLookup already did; null ids such as the "(cualquiera)"
        ' row are skipped.
        NormalizarLookupIds(lk.Especificaciones)
        NormalizarLookupIds(lk.TiposUnion)
        NormalizarLookupIds(lk.Ubicaciones)
        NormalizarLookupIds(lk.Ends)
        NormalizarLookupIds(lk.Soldadores)
        NormalizarLookupIds(lk.Wps)
        Return lk
    End Function

    ''' <summary>
    ''' Builds the four fixed dimensions for GuardarReglasMasivasDinamico. A null or empty list
    ''' becomes a single null, meaning "any" for that dimension, so it never empties the cartesian
    ''' product.
    ''' </summary>
    Public Function GuardarReglasMasivas(idAsunto As Integer, porcentaje As Decimal, especificaciones As IEnumerable(Of Integer?),
                                         tiposUnion As IEnumerable(Of Integer?), ubicaciones As IEnumerable(Of Integer?),
                                         ends As IEnumerable(Of Integer?), soldadores As IEnumerable(Of Integer?),
                                         wpsList As IEnumerable(Of Integer?), authId As String) As Integer
        Dim dims As New Dictionary(Of String, List(Of Integer?)) From {
            {"id_especificacion", NormalizarListaIds(especificaciones)},
            {"id_tipo_union", NormalizarListaIds(tiposUnion)},
            {"id_ubicacion", NormalizarListaIds(ubicaciones)},
            {"id_end", NormalizarListaIds(ends)}
        }
        Return GuardarReglasMasivasDinamico(idAsunto, porcentaje, dims, authId)
    End Function

    ''' <summary>
    ''' Inserts one rule per combination of dimension values not already present, all with the same
    ''' percentage, and returns how many were inserted. Nothing happens unless id_end is a key with
    ''' at least one non-null value. Example: especificacion [1, 2] and id_end [7] give {1, 7} and
    ''' {2, 7}; if the first exists, only the second is inserted and 1 is returned. Each check and
    ''' insert opens its own connection.
    ''' </summary>
    Public Function GuardarReglasMasivasDinamico(idAsunto As Integer, porcentaje As Decimal, dimensiones As Dictionary(Of String, List(Of Integer?)), authId As String) As Integer
        If dimensiones Is Nothing OrElse Not dimensiones.ContainsKey("id_end") Then Return 0
        Dim endVals = dimensiones("id_end")
        If endVals Is Nothing OrElse endVals.All(Function(x) Not x.HasValue) Then Return 0
        Dim claves = dimensiones.Keys.ToList()
        Dim valores = claves.Select(Function(k) dimensiones(k)).ToList()
        Dim n = 0
        For Each combo In ProductoCartesiano(claves, valores, 0, New Dictionary(Of String, Integer?))
            If Not ReglaExisteDinamico(idAsunto, combo) Then
                GuardarReglaDinamica(idAsunto, combo, porcentaje, authId)
                n += 1
            End If
        Next
        ' Recalculation is queued once, and only when at least one rule was inserted.
        If n > 0 Then EncolarRecalcPorReglas(idAsunto, authId, "GuardarReglasMasivasDinamico")
        Return n
    End Function

    ''' <summary>
    ''' Marks the subject's config row as pending recalculation, creating it with AREA and NINGUNO
    ''' if absent, then asks sp_pe_encolar_recalc to queue a REGLAS recalculation with a detail
    ''' text. Subjects with id &lt;= 0 are ignored. The detail defaults to ui_reglas and is cut to
    ''' 256 characters; a blank authId is stored as NULL.
    ''' </summary>
    Public Sub EncolarRecalcPorReglas(idAsunto As Integer, authId As String, Optional detalle As String = Nothing)
        If idAsunto <= 0 Then Exit Sub
        Dim det = If(String.IsNullOrWhiteSpace(detalle), "ui_reglas", detalle.Trim())
        If det.Length > 256 Then det = det.Substring(0, 256)
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "INSERT INTO DodoM_asunto_porcentaje_end_config (id_asunto, ambito, modo_batch, recalc_pendiente, e_crear, f_crear) " &
                "VALUES (@a, 'AREA', 'NINGUNO', 1, @e, NOW()) " &
                "ON DUPLICATE KEY UPDATE recalc_pendiente = 1, e_modif = @e, f_modif = NOW()", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@e", If(String.IsNullOrWhiteSpace(authId), CType(DBNull.Value, Object), authId))
                cmd.ExecuteNonQuery()
            End Using
            ' Errors from the procedure call are swallowed, so the pending flag written above
            ' stays set even when queuing fails.
            Try
                Using cmdQ As New MySqlConnector.MySqlCommand(
                    "CALL sp_pe_encolar_recalc(@a, NULL, 'REGLAS', @d)", cnx.conexion)
                    cmdQ.Parameters.AddWithValue("@a", idAsunto)
                    cmdQ.Parameters.AddWithValue("@d", det)
                    cmdQ.ExecuteNonQuery()
                End Using
            Catch
            End Try
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    Private Function ReglaExisteDinamico(idAsunto As Integer, vals As Dictionary(Of String, Integer?)) As Boolean
        Dim coords As New List(Of String) From {
            "f_eliminar IS NULL", "id_asunto = @a",
            "id_soldador IS NULL", "id_wps IS NULL"
        }
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand("", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Dim i As Integer = 0
                For Each kvp In vals
                    Dim p = "@p" & i.ToString(Globalization.CultureInfo.InvariantCulture)
                    coords.Add(kvp.Key & " <=> " & p)
                    cmd.Parameters.AddWithValue(p, If(kvp.Value.HasValue, CObj(kvp.Value.Value), DBNull.Value))
                    i += 1
                Next
                cmd.CommandText = "SELECT COUNT(*) FROM dodom_especificacion_porcentaje_end WHERE " & String.Join(" AND ", coords)
                Return Convert.ToInt32(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) > 0
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    Private Sub GuardarReglaDinamica(idAsunto As Integer, vals As Dictionary(Of String, Integer?), porcentaje As Decimal, authId As String)
        Dim cols As New List(Of String) From {"id_asunto", "porcentaje", "id_soldador", "id_wps", "e_crear", "f_crear"}
        Dim params As New List(Of String) From {"@a", "@pct", "NULL", "NULL", "@e", "NOW()"}
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand("", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@pct", porcentaje)
                cmd.Parameters.AddWithValue("@e", authId)
                Dim i As Integer = 0
                For Each kvp In vals
                    Dim p = "@v" & i.ToString(Globalization.CultureInfo.InvariantCulture)
                    cols.Add(kvp.Key)
                    params.Add(p)
                    cmd.Parameters.AddWithValue(p, If(kvp.Value.HasValue, CObj(kvp.Value.Value), DBNull.Value))
                    i += 1
                Next
                cmd.CommandText = "INSERT INTO dodom_especificacion_porcentaje_end (" & String.Join(", ", cols) &
                                  ") VALUES (" & String.Join(", ", params) & ")"
                cmd.ExecuteNonQuery()
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' The returned list is never empty: null or empty input becomes a single Nothing, so
    ''' ProductoCartesiano still yields combinations with that dimension null.
    ''' </summary>
    Private Function NormalizarListaIds(ids As IEnumerable(Of Integer?)) As List(Of Integer?)
        Dim lst = If(ids IsNot Nothing, ids.ToList(), Nothing)
        If lst Is Nothing Then lst = New List(Of Integer?)
        If lst.Count = 0 Then lst.Add(Nothing)
        Return lst
    End Function

    ''' <summary>
    ''' Same null-safe match as ReglaExisteDinamico over the seven fixed columns, with diameter
    ''' always compared against NULL.
    ''' </summary>
    Private Function ReglaExiste(idAsunto As Integer, idEsp As Integer?, idTu As Integer?, idUb As Integer?, idEnd As Integer?, idSol As Integer?, idWps As Integer?) As Boolean
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT COUNT(*) FROM dodom_especificacion_porcentaje_end " &
                "WHERE f_eliminar IS NULL AND id_asunto = @a " &
                "AND id_especificacion <=> @esp AND id_tipo_union <=> @tu " &
                "AND id_ubicacion <=> @ub AND id_diametro <=> @dia AND id_end <=> @end " &
                "AND id_soldador <=> @sol AND id_wps <=> @wps", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@esp", If(idEsp.HasValue, CObj(idEsp.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@tu", If(idTu.HasValue, CObj(idTu.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@ub", If(idUb.HasValue, CObj(idUb.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@dia", DBNull.Value)
                cmd.Parameters.AddWithValue("@end", If(idEnd.HasValue, CObj(idEnd.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@sol", If(idSol.HasValue, CObj(idSol.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@wps", If(idWps.HasValue, CObj(idWps.Value), DBNull.Value))
                Return Convert.ToInt32(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture) > 0
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Inserts when idRegistro &lt;= 0 and returns the new id from LAST_INSERT_ID in the same
    ''' batch. Otherwise it updates the live rule with that id in this subject and returns
    ''' idRegistro even if no row matched. Missing or unparsable ids bind NULL and a missing
    ''' percentage binds 0. Both paths queue a recalculation.
    ''' </summary>
    Public Function GuardarRegla(idAsunto As Integer, idRegistro As Long, valores As Dictionary(Of String, Object), authId As String) As Long
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            If idRegistro <= 0 Then
                Using cmd As New MySqlConnector.MySqlCommand(
                    "INSERT INTO dodom_especificacion_porcentaje_end " &
                    "(id_asunto, id_especificacion, id_tipo_union, id_ubicacion, id_diametro, id_end, id_soldador, id_wps, porcentaje, e_crear, f_crear) " &
                    "VALUES (@a, @esp, @tu, @ub, @dia, @end, @sol, @wps, @pct, @e, NOW()); " &
                    "SELECT LAST_INSERT_ID();", cnx.conexion)
                    AgregarParametrosRegla(cmd, idAsunto, valores, authId)
                    Dim nuevoId = Convert.ToInt64(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
                    EncolarRecalcPorReglas(idAsunto, authId, "GuardarRegla")
                    Return nuevoId
                End Using
            Else
                '- Al editar se resetea la validación: la regla modificada debe revalidarse
                Dim updSql = "UPDATE dodom_especificacion_porcentaje_end SET " &
                    "id_especificacion=@esp, id_tipo_union=@tu, id_ubicacion=@ub, " &
                    "id_diametro=@dia, id_end=@end, " &
                    "id_soldador=@sol, id_wps=@wps, porcentaje=@pct"
                If EsquemaValidacionReglaDisponible() Then
                    updSql &= ", e_validar = NULL, f_validar = NULL"
                End If
                updSql &= " WHERE id_especificacion_porc_end=@id AND id_asunto=@a AND f_eliminar IS NULL"
                Using cmd As New MySqlConnector.MySqlCommand(updSql, cnx.conexion)
                    cmd.Parameters.AddWithValue("@id", idRegistro)
                    AgregarParametrosRegla(cmd, idAsunto, valores, authId)
                    cmd.ExecuteNonQuery()
                    EncolarRecalcPorReglas(idAsunto, authId, "GuardarRegla")
                    Return idRegistro
                End Using
            End If
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Soft-deletes by stamping f_eliminar and e_eliminar. Ids &lt;= 0 and duplicates are dropped,
    ''' and an empty list returns before opening a connection. The IN list is built from the Long
    ''' values, and only rows of this subject not already deleted change. Recalculation is queued
    ''' whether or not any row matched.
    ''' </summary>
    Public Sub EliminarReglas(idAsunto As Integer, ids As IEnumerable(Of Long), authId As String)
        Dim lista = ids.Where(Function(x) x > 0).Distinct().ToList()
        If lista.Count = 0 Then Return
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "UPDATE dodom_especificacion_porcentaje_end SET f_eliminar = NOW(), e_eliminar = @e " &
                "WHERE id_asunto = @a AND id_especificacion_porc_end IN (" & String.Join(",", lista) & ") " &
                "AND f_eliminar IS NULL", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
            EncolarRecalcPorReglas(idAsunto, authId, "EliminarReglas")
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Returns the number of rows updated; recalculation is queued only when that number is
    ''' positive.
    ''' </summary>
    Public Function ActualizarPorcentajeReglas(idAsunto As Integer, ids As IEnumerable(Of Long), porcentaje As Decimal, authId As String) As Integer
        Dim lista = ids.Where(Function(x) x > 0).Distinct().ToList()
        If lista.Count = 0 Then Return 0
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            '- Al cambiar el porcentaje se resetea la validación: las reglas modificadas deben revalidarse
            Dim updSql = "UPDATE dodom_especificacion_porcentaje_end SET porcentaje = @pct"
            If EsquemaValidacionReglaDisponible() Then
                updSql &= ", e_validar = NULL, f_validar = NULL"
            End If
            Using cmd As New MySqlConnector.MySqlCommand(
                updSql & " " &
                "WHERE id_asunto = @a AND id_especificacion_porc_end IN (" & String.Join(",", lista) & ") " &
                "AND f_eliminar IS NULL", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@pct", porcentaje)
                Dim n = cmd.ExecuteNonQuery()
                If n > 0 Then EncolarRecalcPorReglas(idAsunto, authId, "ActualizarPorcentajeReglas")
                Return n
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Stamps the validating user and the current time on the given live rules; returns rows
    ''' changed, or 0 when the validation columns are absent.
    ''' </summary>
    Public Function ValidarReglas(idAsunto As Integer, ids As IEnumerable(Of Long), authId As String) As Integer
        Return AplicarValidacionReglas(idAsunto, ids, authId, True)
    End Function

    ''' <summary>
    ''' Clears both validation columns; neither validating nor clearing queues a recalculation.
    ''' </summary>
    Public Function QuitarValidacionReglas(idAsunto As Integer, ids As IEnumerable(Of Long), authId As String) As Integer
        Return AplicarValidacionReglas(idAsunto, ids, authId, False)
    End Function

    Private Function AplicarValidacionReglas(idAsunto As Integer, ids As IEnumerable(Of Long),
                                             authId As String, validar As Boolean) As Integer
        If Not EsquemaValidacionReglaDisponible() Then Return 0
        Dim lista = ids.Where(Function(x) x > 0).Distinct().ToList()
        If lista.Count = 0 Then Return 0
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Dim sql = If(validar,
                "UPDATE dodom_especificacion_porcentaje_end SET e_validar = @e, f_validar = NOW() ",
                "UPDATE dodom_especificacion_porcentaje_end SET e_validar = NULL, f_validar = NULL ")
            sql &= "WHERE id_asunto = @a AND id_especificacion_porc_end IN (" & String.Join(",", lista) & ") " &
                   "AND f_eliminar IS NULL"
            Using cmd As New MySqlConnector.MySqlCommand(sql, cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                If validar Then
                    ' A blank authId stores NULL as validator while f_validar is still set, so the
                    ' rule still counts as validated.
                    cmd.Parameters.AddWithValue("@e", If(Not String.IsNullOrWhiteSpace(authId), authId, CType(DBNull.Value, Object)))
                End If
                Return cmd.ExecuteNonQuery()
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Counts live rules and those with f_validar set, or returns (0, 0) when the validation
    ''' columns are absent. With no rows SUM returns NULL, which is read as 0.
    ''' </summary>
    Public Function ContarValidacionReglasAsunto(idAsunto As Integer) As (Total As Integer, Validadas As Integer)
        If Not EsquemaValidacionReglaDisponible() Then Return (0, 0)
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT COUNT(*) AS total, SUM(f_validar IS NOT NULL) AS validadas " &
                "FROM dodom_especificacion_porcentaje_end " &
                "WHERE id_asunto = @a AND f_eliminar IS NULL", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return (0, 0)
                    Dim total = If(rd.IsDBNull(0), 0, Convert.ToInt32(rd.GetValue(0), Globalization.CultureInfo.InvariantCulture))
                    Dim validadas = If(rd.IsDBNull(1), 0, Convert.ToInt32(rd.GetValue(1), Globalization.CultureInfo.InvariantCulture))
                    Return (total, validadas)
                End Using
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

#End Region

#Region "Ítems de catálogo (ámbito)"

    ''' <summary>
    ''' Runs the criterion's unfiltered SQL and maps it to items, requiring an id column and using
    ''' cod when present. Rows with a null or non-positive id are skipped, and a blank cod falls
    ''' back to the id text, e.g. id 14 with empty cod gives Cod "14". Without an id column the list
    ''' is empty.
    ''' </summary>
    Public Function CargarItemsCatalogoCriterio(c As CriterioPorcentajeEnd, idAsunto As Integer) As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
        Dim items As New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
        Dim sql = ResolverSqlCriterio(c, idAsunto, False)
        If String.IsNullOrWhiteSpace(sql) Then Return items
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(sql, cnx.conexion)
                Using rd = cmd.ExecuteReader()
                    Dim iId As Integer = -1
                    Dim iCod As Integer = -1
                    ' GetOrdinal throws when the column is missing; the empty Catch keeps -1 as
                    ' the not-found marker.
                    Try
                        iId = rd.GetOrdinal("id")
                    Catch
                    End Try
                    Try
                        iCod = rd.GetOrdinal("cod")
                    Catch
                    End Try
                    If iId < 0 Then Return items
                    While rd.Read()
                        If rd.IsDBNull(iId) Then Continue While
                        Dim id = Convert.ToInt32(rd.GetValue(iId), Globalization.CultureInfo.InvariantCulture)
                        If id <= 0 Then Continue While
                        Dim cod As String = ""
                        If iCod >= 0 AndAlso Not rd.IsDBNull(iCod) Then
                            cod = Convert.ToString(rd.GetValue(iCod), Globalization.CultureInfo.InvariantCulture).Trim()
                        End If
                        items.Add(New PorcentajeEndAlcanceConsultas.ItemCatalogo With {
                            .Id = id,
                            .Cod = If(cod = "", id.ToString(Globalization.CultureInfo.InvariantCulture), cod)
                        })
                    End While
                End Using
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
        Return items
    End Function

#End Region

#Region "Configuración / batch"

    ''' <summary>
    ''' Returns the defaults for id &lt;= 0 or no row. The first query reads both settings; if it
    ''' throws, a second reads ambito alone and the field/workshop setting stays SEPARADO. Read
    ''' values are normalised to the accepted sets.
    ''' </summary>
    Public Function CargarConfigLiberacionEnd(idAsunto As Integer) As ConfigLiberacionEnd
        Dim cfg As New ConfigLiberacionEnd()
        If idAsunto <= 0 Then Return cfg
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Try
                Using cmd As New MySqlConnector.MySqlCommand(
                    "SELECT IFNULL(ambito, 'AREA'), IFNULL(ambito_campo_taller, 'SEPARADO') " &
                    "FROM DodoM_asunto_porcentaje_end_config WHERE id_asunto = @a LIMIT 1", cnx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    Using rd = cmd.ExecuteReader()
                        If rd.Read() Then
                            cfg.Ambito = NormalizarAmbitoLiberacion(Convert.ToString(rd.GetValue(0), Globalization.CultureInfo.InvariantCulture))
                            cfg.AmbitoCampoTaller = NormalizarAmbitoCampoTaller(Convert.ToString(rd.GetValue(1), Globalization.CultureInfo.InvariantCulture))
                        End If
                    End Using
                End Using
            Catch
                Using cmd As New MySqlConnector.MySqlCommand(
                    "SELECT IFNULL(ambito, 'AREA') FROM DodoM_asunto_porcentaje_end_config WHERE id_asunto = @a LIMIT 1", cnx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    Dim v = cmd.ExecuteScalar()
                    If v IsNot Nothing AndAlso v IsNot DBNull.Value Then
                        cfg.Ambito = NormalizarAmbitoLiberacion(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    End If
                End Using
            End Try
        Finally
            cnx.CerrarConexion()
        End Try
        Return cfg
    End Function

    ''' <summary>
    ''' Normalises both settings, then upserts them and sets recalc_pendiente. If that statement
    ''' throws, it retries without ambito_campo_taller so ambito is still saved. It does not call
    ''' the queuing procedure.
    ''' </summary>
    Public Sub GuardarConfigLiberacionEnd(idAsunto As Integer, cfg As ConfigLiberacionEnd, authId As String)
        If idAsunto <= 0 OrElse cfg Is Nothing Then Exit Sub
        Dim amb = NormalizarAmbitoLiberacion(cfg.Ambito)
        Dim ambTaller = NormalizarAmbitoCampoTaller(cfg.AmbitoCampoTaller)
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Try
                Using cmd As New MySqlConnector.MySqlCommand(
                    "INSERT INTO DodoM_asunto_porcentaje_end_config (id_asunto, ambito, ambito_campo_taller, modo_batch, recalc_pendiente, e_crear, f_crear) " &
                    "VALUES (@a, @amb, @ct, 'NINGUNO', 1, @e, NOW()) " &
                    "ON DUPLICATE KEY UPDATE ambito = VALUES(ambito), " &
                    "ambito_campo_taller = VALUES(ambito_campo_taller), " &
                    "recalc_pendiente = 1, e_modif = VALUES(e_crear), f_modif = NOW()", cnx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    cmd.Parameters.AddWithValue("@amb", amb)
                    cmd.Parameters.AddWithValue("@ct", ambTaller)
                    cmd.Parameters.AddWithValue("@e", authId)
                    cmd.ExecuteNonQuery()
                End Using
            Catch
                Using cmd As New MySqlConnector.MySqlCommand(
                    "INSERT INTO DodoM_asunto_porcentaje_end_config (id_asunto, ambito, modo_batch, recalc_pendiente, e_crear, f_crear) " &
                    "VALUES (@a, @amb, 'NINGUNO', 1, @e, NOW()) " &
                    "ON DUPLICATE KEY UPDATE ambito = VALUES(ambito), " &
                    "recalc_pendiente = 1, e_modif = VALUES(e_crear), f_modif = NOW()", cnx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    cmd.Parameters.AddWithValue("@amb", amb)
                    cmd.Parameters.AddWithValue("@e", authId)
                    cmd.ExecuteNonQuery()
                End Using
            End Try
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Accepts ISOMETRICO, LINEA, AREA or CIRCUITO after trimming and uppercasing: " linea "
    ''' becomes LINEA, while blank or any other value becomes AREA.
    ''' </summary>
    Private Function NormalizarAmbitoLiberacion(ambito As String) As String
        Dim a = If(String.IsNullOrWhiteSpace(ambito), "AREA", ambito.Trim().ToUpperInvariant())
        If a <> "ISOMETRICO" AndAlso a <> "LINEA" AndAlso a <> "AREA" AndAlso a <> "CIRCUITO" Then a = "AREA"
        Return a
    End Function

    ''' <summary>
    ''' Accepts UNIFICADO or SEPARADO after trimming and uppercasing; "unificado" becomes UNIFICADO
    ''' and anything else SEPARADO.
    ''' </summary>
    Private Function NormalizarAmbitoCampoTaller(valor As String) As String
        Dim a = If(String.IsNullOrWhiteSpace(valor), "SEPARADO", valor.Trim().ToUpperInvariant())
        If a <> "UNIFICADO" AndAlso a <> "SEPARADO" Then a = "SEPARADO"
        Return a
    End Function

    ''' <summary>
    ''' Returns NINGUNO when there is no row or the value is null; other values are trimmed and
    ''' uppercased but not checked against the accepted modes.
    ''' </summary>
    Public Function CargarModoBatch(idAsunto As Integer) As String
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT IFNULL(modo_batch, 'NINGUNO') FROM DodoM_asunto_porcentaje_end_config WHERE id_asunto = @a LIMIT 1", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse v Is DBNull.Value Then Return "NINGUNO"
                Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Stores only NINGUNO, SOLDADOR or SOLDADOR_WPS; anything else becomes NINGUNO. With NINGUNO
    ''' the origin is NINGUNO too; otherwise it comes from InferirOrigenBatch, which reads the row
    ''' as it is before this upsert. If the statement with origen_batch throws, it retries without
    ''' that column.
    ''' </summary>
    Public Sub GuardarModoBatch(idAsunto As Integer, modoBatch As String, authId As String)
        Dim mb = If(String.IsNullOrWhiteSpace(modoBatch), "NINGUNO", modoBatch.Trim().ToUpperInvariant())
        If mb <> "NINGUNO" AndAlso mb <> "SOLDADOR" AndAlso mb <> "SOLDADOR_WPS" Then mb = "NINGUNO"
        Dim origen = If(mb = "NINGUNO", "NINGUNO", InferirOrigenBatch(idAsunto))
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Try
                Using cmd As New MySqlConnector.MySqlCommand(
                    "INSERT INTO DodoM_asunto_porcentaje_end_config (id_asunto, ambito, modo_batch, origen_batch, recalc_pendiente, e_crear, f_crear) " &
                    "VALUES (@a, 'AREA', @m, @o, 1, @e, NOW()) " &
                    "ON DUPLICATE KEY UPDATE modo_batch = VALUES(modo_batch), " &
                    "origen_batch = VALUES(origen_batch), " &
                    "recalc_pendiente = 1, e_modif = VALUES(e_crear), f_modif = NOW()", cnx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    cmd.Parameters.AddWithValue("@m", mb)
                    cmd.Parameters.AddWithValue("@o", origen)
                    cmd.Parameters.AddWithValue("@e", authId)
                    cmd.ExecuteNonQuery()
                End Using
            Catch
                Using cmd As New MySqlConnector.MySqlCommand(
                    "INSERT INTO DodoM_asunto_porcentaje_end_config (id_asunto, ambito, modo_batch, recalc_pendiente, e_crear, f_crear) " &
                    "VALUES (@a, 'AREA', @m, 1, @e, NOW()) " &
                    "ON DUPLICATE KEY UPDATE modo_batch = VALUES(modo_batch), " &
                    "recalc_pendiente = 1, e_modif = VALUES(e_crear), f_modif = NOW()", cnx.conexion)
                    cmd.Parameters.AddWithValue("@a", idAsunto)
                    cmd.Parameters.AddWithValue("@m", mb)
                    cmd.Parameters.AddWithValue("@e", authId)
                    cmd.ExecuteNonQuery()
                End Using
            End Try
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a stored origin that is one of the two accepted values. Otherwise it returns the first
    ''' of them when both staging table names are filled, and INTERNO in every other case, including
    ''' no row or any error. Example: stored NINGUNO with both names set gives the first value; with
    ''' one name blank it gives INTERNO.
    ''' </summary>
    Private Function InferirOrigenBatch(idAsunto As Integer) As String
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT IFNULL(origen_batch, 'NINGUNO'), IFNULL(tabla_staging_csv, ''), " &
                "IFNULL(tabla_staging_ids, '') " &
                "FROM DodoM_asunto_porcentaje_end_config WHERE id_asunto = @a LIMIT 1", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    If rd.Read() Then
                        Dim og = Convert.ToString(rd.GetValue(0), Globalization.CultureInfo.InvariantCulture).Trim().ToUpperInvariant()
                        If og = "LORNEREL" OrElse og = "INTERNO" Then Return og
                        Dim csv = Convert.ToString(rd.GetValue(1), Globalization.CultureInfo.InvariantCulture).Trim()
                        Dim ids = Convert.ToString(rd.GetValue(2), Globalization.CultureInfo.InvariantCulture).Trim()
                        If csv.Length > 0 AndAlso ids.Length > 0 Then Return "LORNEREL"
                    End If
                End Using
            End Using
        Catch
        Finally
            cnx.CerrarConexion()
        End Try
        Return "INTERNO"
    End Function

    ''' <summary>
    ''' Falls back to the numeric id as text when the subject is missing or its name is null.
    ''' </summary>
    Public Function NombreAsunto(idAsunto As Integer) As String
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand("SELECT asunto FROM asuntos WHERE id_asunto = @a LIMIT 1", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Dim s = cmd.ExecuteScalar()
                If s Is Nothing OrElse s Is DBNull.Value Then Return idAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
                Return Convert.ToString(s, Globalization.CultureInfo.InvariantCulture)
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

#End Region

#Region "Helpers privados"

    ''' <summary>
    ''' Binds the parameter set shared by the INSERT and UPDATE in GuardarRegla; keys absent from
    ''' valores bind NULL for ids and 0 for the percentage.
    ''' </summary>
    Private Sub AgregarParametrosRegla(cmd As MySqlConnector.MySqlCommand,
                                       idAsunto As Integer, valores As Dictionary(Of String, Object), authId As String)
        cmd.Parameters.AddWithValue("@a", idAsunto)
        cmd.Parameters.AddWithValue("@esp", NullableInt(valores, "id_especificacion"))
        cmd.Parameters.AddWithValue("@tu", NullableInt(valores, "id_tipo_union"))
        cmd.Parameters.AddWithValue("@ub", NullableInt(valores, "id_ubicacion"))
        cmd.Parameters.AddWithValue("@dia", NullableInt(valores, "id_diametro"))
        cmd.Parameters.AddWithValue("@end", NullableInt(valores, "id_end"))
        cmd.Parameters.AddWithValue("@sol", NullableInt(valores, "id_soldador"))
        cmd.Parameters.AddWithValue("@wps", NullableInt(valores, "id_wps"))
        cmd.Parameters.AddWithValue("@pct", NullableDec(valores, "porcentaje"))
        cmd.Parameters.AddWithValue("@e", authId)
    End Sub

    ''' <summary>
    ''' Converts through invariant text and Integer.TryParse: " 42 " gives 42, while "", "4.5" or
    ''' "abc" give DBNull.
    ''' </summary>
    Private Function NullableInt(valores As Dictionary(Of String, Object), key As String) As Object
        If Not valores.ContainsKey(key) OrElse valores(key) Is Nothing OrElse valores(key) Is DBNull.Value Then Return DBNull.Value
        Dim s = Convert.ToString(valores(key), Globalization.CultureInfo.InvariantCulture).Trim()
        If s.Length = 0 Then Return DBNull.Value
        Dim n As Integer
        If Integer.TryParse(s, Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, n) Then Return n
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Missing, null or unparsable values give 0 rather than NULL, so a rule is never stored
    ''' without a percentage.
    ''' </summary>
    Private Function NullableDec(valores As Dictionary(Of String, Object), key As String) As Object
        If Not valores.ContainsKey(key) OrElse valores(key) Is Nothing OrElse valores(key) Is DBNull.Value Then Return Decimal.Zero
        Dim n As Decimal
        If Decimal.TryParse(Convert.ToString(valores(key), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, n) Then Return n
        Return Decimal.Zero
    End Function

    ''' <summary>
    ''' Typed schema, so filled rows and rows added later by AsegurarEnLookup share an Integer id
    ''' column.
    ''' </summary>
    Private Function TablaVacia(colId As String, colCod As String) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add(colId, GetType(Integer))
        dt.Columns.Add(colCod, GetType(String))
        Return dt
    End Function

    Private Sub FillLookup(cnx As Conexion, dt As DataTable, sql As String, Optional idAsunto As Integer = 0)
        Using cmd As New MySqlConnector.MySqlCommand(sql, cnx.conexion)
            If sql.Contains("@a") Then cmd.Parameters.AddWithValue("@a", idAsunto)
            Using da As New MySqlConnector.MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        NormalizarLookupIds(dt)
        Dim rw As DataRow = dt.NewRow()
        rw("id") = DBNull.Value : rw("cod") = "(cualquiera)"
        dt.Rows.InsertAt(rw, 0)
    End Sub

    ''' <summary>
    ''' Rewrites each non-null id through Convert.ToInt32; null ids, such as the "(cualquiera)" row,
    ''' are left alone.
    ''' </summary>
    Private Sub NormalizarLookupIds(dt As DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains("id") Then Return
        For Each rw As DataRow In dt.Rows
            If rw.IsNull("id") Then Continue For
            rw("id") = Convert.ToInt32(rw("id"), Globalization.CultureInfo.InvariantCulture)
        Next
    End Sub

    ''' <summary>
    ''' Applies the same Int32 conversion to each rule id column present in the table; absent
    ''' columns are skipped.
    ''' </summary>
    Private Sub NormalizarColumnasIdReglas(dt As DataTable)
        If dt Is Nothing Then Return
        For Each col In {"id_especificacion", "id_tipo_union", "id_ubicacion", "id_end", "id_diametro", "id_soldador", "id_wps"}
            If Not dt.Columns.Contains(col) Then Continue For
            For Each rw As DataRow In dt.Rows
                If rw.IsNull(col) Then Continue For
                rw(col) = Convert.ToInt32(rw(col), Globalization.CultureInfo.InvariantCulture)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds a row for the rule's id when the lookup lacks it, taking the text from the rule's code
    ''' column, or the id itself when that column is absent or null. Example: a rule with id_end 9
    ''' and no cod_end column adds (9, "9"). A null id or missing id column adds nothing, and an id
    ''' already present returns at once.
    ''' </summary>
    Private Sub AsegurarEnLookup(lookup As DataTable, rowRegla As DataRow, colId As String, colCod As String)
        If lookup Is Nothing OrElse Not rowRegla.Table.Columns.Contains(colId) OrElse rowRegla.IsNull(colId) Then Return
        Dim idVal = Convert.ToInt32(rowRegla(colId), Globalization.CultureInfo.InvariantCulture)
        For Each rw As DataRow In lookup.Rows
            If Not rw.IsNull("id") AndAlso Convert.ToInt32(rw("id"), Globalization.CultureInfo.InvariantCulture) = idVal Then Return
        Next
        Dim cod = If(Not rowRegla.Table.Columns.Contains(colCod) OrElse rowRegla.IsNull(colCod),
                     idVal.ToString(Globalization.CultureInfo.InvariantCulture),
                     Convert.ToString(rowRegla(colCod), Globalization.CultureInfo.InvariantCulture))
        Dim nuevo As DataRow = lookup.NewRow()
        nuevo("id") = idVal : nuevo("cod") = cod
        lookup.Rows.Add(nuevo)
    End Sub

    ''' <summary>
    ''' Known keys return Item1, which equals the key itself; any other input comes back unchanged.
    ''' </summary>
    Public Function ColumnaIdDesdeCriterio(columnaRegla As String) As String
        If ColumnasCriterio.ContainsKey(columnaRegla) Then Return ColumnasCriterio(columnaRegla).Item1
        Return columnaRegla
    End Function

    ''' <summary>
    ''' E.g. id_diametro gives cod_diametro and id_material gives material; unknown columns come
    ''' back as given.
    ''' </summary>
    Public Function ColumnaTextoDesdeCriterio(columnaRegla As String) As String
        If ColumnasCriterio.ContainsKey(columnaRegla) Then Return ColumnasCriterio(columnaRegla).Item2
        Return columnaRegla
    End Function

    ''' <summary>
    ''' Recursively yields each combination of one value per key, with the last key varying fastest.
    ''' Example: keys [esp, end] with [[1, 2], [7, 8]] yields {1,7}, {1,8}, {2,7}, {2,8}. Each level
    ''' copies the dictionary, so yielded results are independent; an empty value list at any level
    ''' yields nothing, which NormalizarListaIds avoids.
    ''' </summary>
    Private Iterator Function ProductoCartesiano(claves As List(Of String),
                                                  listas As List(Of List(Of Integer?)),
                                                  nivel As Integer,
                                                  actual As Dictionary(Of String, Integer?)) _
        As IEnumerable(Of Dictionary(Of String, Integer?))
        If nivel >= claves.Count Then
            Yield New Dictionary(Of String, Integer?)(actual)
            Return
        End If
        For Each v As Integer? In listas(nivel)
            Dim copia As New Dictionary(Of String, Integer?)(actual)
            copia(claves(nivel)) = v
            For Each res In ProductoCartesiano(claves, listas, nivel + 1, copia)
                Yield res
            Next
        Next
    End Function

    ''' <summary>
    ''' Returns "" both for a null value and for a missing column, because GetOrdinal throws and the
    ''' Catch absorbs it.
    ''' </summary>
    Private Function TryGetString(rd As IDataRecord, col As String) As String
        Try
            Dim i = rd.GetOrdinal(col)
            If rd.IsDBNull(i) Then Return ""
            Return Convert.ToString(rd.GetValue(i), Globalization.CultureInfo.InvariantCulture)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Any nonzero number is True; null, a missing column or an unconvertible value give False.
    ''' </summary>
    Private Function TryGetBool(rd As IDataRecord, col As String) As Boolean
        Try
            Dim i = rd.GetOrdinal(col)
            If rd.IsDBNull(i) Then Return False
            Return Convert.ToInt32(rd.GetValue(i), Globalization.CultureInfo.InvariantCulture) <> 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same as TryGetBool except that a null value or missing column returns defaultVal instead of
    ''' False.
    ''' </summary>
    Private Function TryGetBoolNullable(rd As IDataRecord, col As String, defaultVal As Boolean) As Boolean
        Try
            Dim i = rd.GetOrdinal(col)
            If rd.IsDBNull(i) Then Return defaultVal
            Return Convert.ToInt32(rd.GetValue(i), Globalization.CultureInfo.InvariantCulture) <> 0
        Catch
            Return defaultVal
        End Try
    End Function

    ''' <summary>Expresión SQL latin1-segura del nombre de empleado (tabla <c>empleados</c>).</summary>
    Friend Function SqlExprNombreEmpleadoSolvirel(Optional aliasEmpleado As String = "e") As String
        Dim ae = If(String.IsNullOrWhiteSpace(aliasEmpleado), "e", aliasEmpleado.Trim())
        Dim cf = Function(col As String) As String
                     Return importacion_datos_cliente.SqlExprTextoLatin1(ae & "." & col)
                 End Function
        Return importacion_datos_cliente.SqlExprConcatLatin1Partes({
            importacion_datos_cliente.SqlLiteralLatin1("("), ae & ".cod_empleado",
            importacion_datos_cliente.SqlLiteralLatin1(") "),
            "UPPER(" & importacion_datos_cliente.SqlExprConcatLatin1(
                cf("apellidos"), importacion_datos_cliente.SqlLiteralLatin1(", "),
                cf("nombre")) & ")"})
    End Function

    ''' <summary>Expresión para técnico en zona: nombre del empleado si existe; si no, nombre manual guardado.</summary>
    Friend Function SqlExprNombreTecnicoZona(Optional aliasZona As String = "z") As String
        ' Prefers the employee expression and falls back to the zone's stored technician name; the
        ' employee part is fixed to alias e, so callers must join empleados as e.
        Dim az = If(String.IsNullOrWhiteSpace(aliasZona), "z", aliasZona.Trim())
        Return "IFNULL(" & SqlExprNombreEmpleadoSolvirel("e") & ", " &
               importacion_datos_cliente.SqlExprTextoLatin1(az & ".nombre_tecnico") & ")"
    End Function

    Private Function SqlExprIfNullLatin1(exprSql As String, fallbackSql As String) As String
        Return "IFNULL(" & importacion_datos_cliente.SqlExprTextoLatin1(exprSql) & ", " & fallbackSql & ")"
    End Function

    ''' <summary>
    ''' The unit code of the zone, or the contract-unit id as text when the unit join finds no code.
    ''' </summary>
    Private Function SqlCodUnidadZonaTecnico(Optional aliasZona As String = "z") As String
        Dim az = If(String.IsNullOrWhiteSpace(aliasZona), "z", aliasZona.Trim())
        Return SqlExprIfNullLatin1("u.cod_unidad",
                                   importacion_datos_cliente.SqlExprTextoLatin1("CAST(" & az & ".id_contrato_unidad AS CHAR)"))
    End Function

    ''' <summary>
    ''' Turns a null expression into an empty latin1 literal, so readers using Convert.ToString get
    ''' "" instead of a null.
    ''' </summary>
    Private Function SqlIfNullTextoVacio(exprSql As String) As String
        Return SqlExprIfNullLatin1(exprSql, importacion_datos_cliente.SqlLiteralLatin1(""))
    End Function

    Public Function CargarCatalogoEmpleadosSolvirel() As List(Of String)
        Dim f As New Funciones(CStr(0), "", CStr(0))
        Return f.consulta_lista_string(f.texto_consulta_empleado_solvirel(0))
    End Function

    Public Function CargarCatalogoEmpleadosTecnicoEnd() As List(Of String)
        Dim f As New Funciones(CStr(0), "", CStr(0))
        Return f.consulta_lista_string(f.texto_consulta_empleado_tecnico_end(0))
    End Function

    ''' <summary>Alta rápida en <c>empleados</c> marcando <c>is_origen = Dodo</c> (no sincronización Lornerel).</summary>
    Public Function CrearEmpleadoTecnicoEnd(nombre As String, apellidos As String, nacionalidad As String,
                                            dniSf As String, dniLetra As String, dniX As String,
                                            authId As String, ByRef mensajeError As String) As Integer
        ' Requires name, surnames, nationality and document. For Spanish nationality a missing
        ' letter is taken from the document's last character and dni_x is cleared; otherwise the
        ' letter is cleared and dni_x defaults to the document. Example: Spanish, document
        ' "12345678Z", no letter gives letter Z. Errors return 0 with the exception message in
        ' mensajeError.
        mensajeError = ""
        Dim nom = If(nombre, "").Trim()
        Dim ape = If(apellidos, "").Trim()
        Dim nac = If(nacionalidad, "").Trim()
        Dim dni1 = If(dniSf, "").Trim().ToUpperInvariant()
        If nom.Length = 0 OrElse ape.Length = 0 OrElse nac.Length = 0 OrElse dni1.Length = 0 Then
            mensajeError = "Nombre, apellidos, nacionalidad y documento son obligatorios."
            Return 0
        End If
        Dim esp = EmpleadoDniUtil.EsNacionalidadEspanola(nac)
        Dim letraDni As String = If(dniLetra, "").Trim().ToUpperInvariant()
        Dim docX As String = If(dniX, "").Trim().ToUpperInvariant()
        If esp Then
            If letraDni.Length = 0 AndAlso dni1.Length > 0 Then letraDni = dni1.Substring(dni1.Length - 1)
            docX = ""
        Else
            letraDni = ""
            If docX.Length = 0 Then docX = dni1
        End If
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            ' Searches by document first, so repeated calls with the same document return the
            ' existing code instead of inserting a duplicate.
            Dim existente = BuscarCodEmpleadoPorDni(cnx, dni1)
            If existente > 0 Then Return existente
            Dim nombreCompleto = ape & ", " & nom
            Using cmd As New MySqlConnector.MySqlCommand(
                "INSERT INTO empleados (nombre, apellidos, nombre_completo, nacionalidad, " &
                "dni_sf, dni_letra, dni_x, is_origen, is_activo_doraemom) VALUES " &
                "(@nom, @ape, @nc, @nac, @dni, @let, @dx, 'Dodo', 0)", cnx.conexion)
                cmd.Parameters.AddWithValue("@nom", nom)
                cmd.Parameters.AddWithValue("@ape", ape)
                cmd.Parameters.AddWithValue("@nc", nombreCompleto)
                cmd.Parameters.AddWithValue("@nac", nac)
                cmd.Parameters.AddWithValue("@dni", dni1)
                ' Only the first character of the letter is stored.
                cmd.Parameters.AddWithValue("@let", If(letraDni.Length > 0, letraDni.Substring(0, 1), ""))
                cmd.Parameters.AddWithValue("@dx", docX)
                cmd.ExecuteNonQuery()
                ' Returns the auto-increment id generated by the insert, narrowed to Integer.
                Return CInt(cmd.LastInsertedId)
            End Using
        Catch ex As Exception
            mensajeError = ex.Message
            Return 0
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Compares the trimmed uppercased document with dni_sf, with dni_x, or with dni_sf followed by
    ''' dni_letra, so "12345678Z" finds a row stored as 12345678 plus Z. No match or any error
    ''' returns 0.
    ''' </summary>
    Private Function BuscarCodEmpleadoPorDni(cnx As Conexion, dni As String) As Integer
        If cnx Is Nothing OrElse String.IsNullOrWhiteSpace(dni) Then Return 0
        Try
            Dim d = dni.Trim().ToUpperInvariant()
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT cod_empleado FROM empleados " &
                "WHERE UPPER(TRIM(IFNULL(dni_sf,''))) = @d " &
                "OR UPPER(TRIM(IFNULL(dni_x,''))) = @d " &
                "OR UPPER(TRIM(CONCAT(IFNULL(dni_sf,''), IFNULL(dni_letra,'')))) = @d LIMIT 1",
                cnx.conexion)
                cmd.Parameters.AddWithValue("@d", d)
                Dim v = cmd.ExecuteScalar()
                If v Is Nothing OrElse v Is DBNull.Value Then Return 0
                Return Convert.ToInt32(v, Globalization.CultureInfo.InvariantCulture)
            End Using
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns "(code) SURNAMES, NAMES" trimmed, or "" for non-positive codes; the integer is
    ''' concatenated in invariant form.
    ''' </summary>
    Public Function TextoEmpleadoPorCodigo(codEmpleado As Integer) As String
        If codEmpleado <= 0 Then Return ""
        Dim f As New Funciones(CStr(0), "", CStr(0))
        Return (f.Consulta_string(
            "SELECT CONCAT('(', e.cod_empleado, ') ', UPPER(CONCAT(e.apellidos, ', ', e.nombre))) AS cod " &
            "FROM empleados e WHERE e.cod_empleado = " & codEmpleado.ToString(Globalization.CultureInfo.InvariantCulture), "cod") & "").Trim()
    End Function

    ''' <summary>
    ''' Returns the first space-separated word of the employee's name, uppercased; e.g. a stored
    ''' name "ab cd" gives "AB". Non-positive or unknown codes give "". GuardarZonaTecnico uses it
    ''' when no technician name is supplied.
    ''' </summary>
    Public Function ResolverNombreTecnicoCorto(codEmpleado As Integer) As String
        If codEmpleado <= 0 Then Return ""
        Dim f As New Funciones(CStr(0), "", CStr(0))
        Dim nombre = f.Consulta_string(
            "SELECT e.nombre FROM empleados e WHERE e.cod_empleado = " &
            codEmpleado.ToString(Globalization.CultureInfo.InvariantCulture), "nombre")
        nombre = (nombre & "").Trim()
        If nombre.Length = 0 Then Return ""
        Return nombre.Split(" "c)(0).Trim().ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Devuelve los códigos ("Área") de las unidades en las que el empleado ya figura como técnico vigente
    ''' en otras zonas del asunto. Excluye la unidad que se está editando.
    ''' Lista vacía si el alta manual es la primera del proyecto para ese técnico.
    ''' </summary>
    Public Function ListarAreasActivasDeEmpleado(idAsunto As Integer, codEmpleado As Integer,
                                                              idContratoUnidadExcluir As Integer) As List(Of String)
        ' Only current zones count, and the unit being edited is excluded through @x; blank codes
        ' are skipped, and an error returns whatever was read before it.
        Dim lista As New List(Of String)
        If idAsunto <= 0 OrElse codEmpleado <= 0 Then Return lista
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT " & SqlCodUnidadZonaTecnico("z") & " AS cod_unidad " &
                "FROM DodoM_asunto_pe_zona_tecnico z " &
                "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = z.id_contrato_unidad " &
                "LEFT JOIN DodoM_norravex_unidad u ON u.id_unidad = cu.id_unidad " &
                "WHERE z.id_asunto = @a AND z.cod_empleado = @e " &
                SqlVigenteZonaTecnico & " AND z.id_contrato_unidad <> @x " &
                "ORDER BY cod_unidad", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@e", codEmpleado)
                cmd.Parameters.AddWithValue("@x", idContratoUnidadExcluir)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim u = Convert.ToString(rd("cod_unidad"), Globalization.CultureInfo.InvariantCulture).Trim()
                        If u.Length > 0 Then lista.Add(u)
                    End While
                End Using
            End Using
        Catch
        Finally
            cnx.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Áreas (unidades) de los contratos de cliente asociados al asunto.
    ''' </summary>
    Public Function CargarAreasContratoAsunto(idAsunto As Integer) As DataTable
        ' The subject id is concatenated as an invariant integer into the subquery that finds its
        ' client contracts; units without a code still appear with a null cod.
        Dim f As New Funciones(CStr(idAsunto), "", CStr(0))
        Return f.Consulta_datatable(
            "SELECT cu.id_contrato_unidad AS id, u.cod_unidad AS cod " &
            "FROM DodoM_norravex_contrato_unidad cu " &
            "LEFT JOIN DodoM_norravex_unidad u ON u.id_unidad = cu.id_unidad " &
            "WHERE cu.id_contrato_cliente IN (" &
                "SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = " & idAsunto.ToString(Globalization.CultureInfo.InvariantCulture) & ") " &
            "ORDER BY u.cod_unidad")
    End Function

    Public Function CargarLaboratoriosEnd() As DataTable
        Dim f As New Funciones(CStr(0), "", CStr(0))
        Return f.Consulta_datatable(
            "SELECT id_laboratorio AS id, laboratorio AS cod " &
            "FROM gstpr_calidad_laboratorios " &
            "ORDER BY laboratorio")
    End Function

    Public Function CargarVentanasEnd() As DataTable
        Dim f As New Funciones(CStr(0), "", CStr(0))
        Return f.Consulta_datatable(
            "SELECT id_ventana_end AS id, ventana_end AS cod " &
            "FROM gstpr_wm_end_ventanas " &
            "ORDER BY ventana_end")
    End Function

    ''' <summary>
    ''' Picks the first window whose code contains "mañana" or "manana" case-insensitively or equals
    ''' "M"; otherwise the first row in code order, and (0, "") when there are no rows.
    ''' </summary>
    Public Function ResolverVentanaEndManana() As (IdVentanaEnd As Integer, Codigo As String)
        Dim dt = CargarVentanasEnd()
        If dt Is Nothing Then Return (0, "")
        For Each rw As DataRow In dt.Rows
            Dim cod = Convert.ToString(rw("cod"), Globalization.CultureInfo.InvariantCulture).Trim()
            If cod.IndexOf("mañana", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               cod.IndexOf("manana", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               cod.Equals("M", StringComparison.OrdinalIgnoreCase) Then
                Return (Convert.ToInt32(rw("id"), Globalization.CultureInfo.InvariantCulture), cod)
            End If
        Next
        If dt.Rows.Count > 0 Then
            Return (Convert.ToInt32(dt.Rows(0)("id"), Globalization.CultureInfo.InvariantCulture),
                    Convert.ToString(dt.Rows(0)("cod"), Globalization.CultureInfo.InvariantCulture))
        End If
        Return (0, "")
    End Function

    ''' <summary>
    ''' Current zones only, with display text for unit, technician, laboratory and window, each made
    ''' null-safe through the latin1 helpers. Errors are swallowed and the table is returned as
    ''' filled so far, possibly empty.
    ''' </summary>
    Public Function CargarZonasTecnicoAsunto(idAsunto As Integer) As DataTable
        Dim dt As New DataTable()
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT z.id_zona_tecnico, z.id_contrato_unidad, " & SqlCodUnidadZonaTecnico("z") & " AS cod_unidad, " &
                "z.cod_empleado, " & SqlExprNombreTecnicoZona("z") & " AS nombre_empleado, z.nombre_tecnico, " &
                "z.f_inicio, z.f_fin, " &
                "z.id_laboratorio, " & SqlIfNullTextoVacio("l.laboratorio") & " AS laboratorio, " &
                "z.id_ventana_end, " & SqlIfNullTextoVacio("v.ventana_end") & " AS ventana_end, " &
                "z.activo " &
                "FROM DodoM_asunto_pe_zona_tecnico z " &
                "LEFT JOIN empleados e ON e.cod_empleado = z.cod_empleado " &
                "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = z.id_contrato_unidad " &
                "LEFT JOIN DodoM_norravex_unidad u ON u.id_unidad = cu.id_unidad " &
                "LEFT JOIN gstpr_calidad_laboratorios l ON l.id_laboratorio = z.id_laboratorio " &
                "LEFT JOIN gstpr_wm_end_ventanas v ON v.id_ventana_end = z.id_ventana_end " &
                "WHERE z.id_asunto = @a " &
                SqlVigenteZonaTecnico & " " &
                "ORDER BY cod_unidad, nombre_empleado", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using da As New MySqlConnector.MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Catch
        Finally
            cnx.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns Nothing for non-positive ids, for no current zone on that unit, or on any error.
    ''' Unlike CargarZonasTecnicoAsunto, a missing unit code becomes "" instead of the contract-unit
    ''' id.
    ''' </summary>
    Public Function ObtenerZonaTecnico(idAsunto As Integer, idContratoUnidad As Integer) As ZonaTecnicoEnd
        If idAsunto <= 0 OrElse idContratoUnidad <= 0 Then Return Nothing
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT z.id_zona_tecnico, z.id_contrato_unidad, " & SqlIfNullTextoVacio("u.cod_unidad") & " AS cod_unidad, " &
                "z.cod_empleado, " & SqlExprNombreTecnicoZona("z") & " AS nombre_empleado, z.nombre_tecnico, " &
                "z.f_inicio, z.f_fin, " &
                "z.id_laboratorio, " & SqlIfNullTextoVacio("l.laboratorio") & " AS laboratorio, " &
                "z.id_ventana_end, " & SqlIfNullTextoVacio("v.ventana_end") & " AS ventana_end, " &
                "z.activo " &
                "FROM DodoM_asunto_pe_zona_tecnico z " &
                "LEFT JOIN empleados e ON e.cod_empleado = z.cod_empleado " &
                "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = z.id_contrato_unidad " &
                "LEFT JOIN DodoM_norravex_unidad u ON u.id_unidad = cu.id_unidad " &
                "LEFT JOIN gstpr_calidad_laboratorios l ON l.id_laboratorio = z.id_laboratorio " &
                "LEFT JOIN gstpr_wm_end_ventanas v ON v.id_ventana_end = z.id_ventana_end " &
                "WHERE z.id_asunto = @a AND z.id_contrato_unidad = @z " &
                SqlVigenteZonaTecnico & " LIMIT 1", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@z", idContratoUnidad)
                Using rd = cmd.ExecuteReader()
                    If Not rd.Read() Then Return Nothing
                    Return LeerZonaTecnicoEnd(rd)
                End Using
            End Using
        Catch
            Return Nothing
        Finally
            cnx.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' id_zona_tecnico, id_contrato_unidad and activo are read directly and must be non-null;
    ''' nullable ids go through NullableIntRd, which turns values &lt;= 0 into Nothing.
    ''' </summary>
    Private Function LeerZonaTecnicoEnd(rd As IDataRecord) As ZonaTecnicoEnd
        Return New ZonaTecnicoEnd With {
            .IdZonaTecnico = Convert.ToInt32(rd("id_zona_tecnico"), Globalization.CultureInfo.InvariantCulture),
            .IdContratoUnidad = Convert.ToInt32(rd("id_contrato_unidad"), Globalization.CultureInfo.InvariantCulture),
            .CodUnidad = Convert.ToString(rd("cod_unidad"), Globalization.CultureInfo.InvariantCulture),
            .CodEmpleado = NullableIntRd(rd, "cod_empleado"),
            .NombreEmpleado = Convert.ToString(rd("nombre_empleado"), Globalization.CultureInfo.InvariantCulture),
            .NombreTecnico = Convert.ToString(rd("nombre_tecnico"), Globalization.CultureInfo.InvariantCulture),
            .FInicio = NullableDateRd(rd, "f_inicio"),
            .FFin = NullableDateRd(rd, "f_fin"),
            .IdLaboratorio = NullableIntRd(rd, "id_laboratorio"),
            .Laboratorio = Convert.ToString(rd("laboratorio"), Globalization.CultureInfo.InvariantCulture),
            .IdVentanaEnd = NullableIntRd(rd, "id_ventana_end"),
            .VentanaEnd = Convert.ToString(rd("ventana_end"), Globalization.CultureInfo.InvariantCulture),
            .Activo = Convert.ToInt32(rd("activo"), Globalization.CultureInfo.InvariantCulture) <> 0
        }
    End Function

    ''' <summary>
    ''' Requires a positive unit, a positive employee and a technician name, taken from the
    ''' employee's first name when blank; otherwise it exits without writing. The resolved name is
    ''' written back into cfg. On insert it stores f_fin and no window; on a duplicate key it
    ''' replaces employee, name and start date, reopens the zone with f_fin NULL and activo 1, and
    ''' leaves laboratory and window unchanged.
    ''' </summary>
    Public Sub GuardarZonaTecnico(idAsunto As Integer, cfg As ZonaTecnicoEnd, authId As String)
        If idAsunto <= 0 OrElse cfg Is Nothing OrElse cfg.IdContratoUnidad <= 0 Then Exit Sub
        If Not cfg.CodEmpleado.HasValue OrElse cfg.CodEmpleado.Value <= 0 Then Exit Sub
        Dim nombreTecnico = (cfg.NombreTecnico & "").Trim()
        If nombreTecnico.Length = 0 Then nombreTecnico = ResolverNombreTecnicoCorto(cfg.CodEmpleado.Value)
        If nombreTecnico.Length = 0 Then Exit Sub
        cfg.NombreTecnico = nombreTecnico
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "INSERT INTO DodoM_asunto_pe_zona_tecnico " &
                "(id_asunto, id_contrato_unidad, cod_empleado, nombre_tecnico, f_inicio, f_fin, " &
                "id_laboratorio, id_ventana_end, activo, e_crear, f_crear) " &
                "VALUES (@a, @z, @emp, @t, @fi, @ff, @lab, NULL, 1, @e, NOW()) " &
                "ON DUPLICATE KEY UPDATE " &
                "cod_empleado = VALUES(cod_empleado), " &
                "nombre_tecnico = VALUES(nombre_tecnico), " &
                "f_inicio = VALUES(f_inicio), f_fin = NULL, " &
                "activo = 1, e_modif = VALUES(e_crear), f_modif = NOW()", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@z", cfg.IdContratoUnidad)
                cmd.Parameters.AddWithValue("@emp", cfg.CodEmpleado.Value)
                cmd.Parameters.AddWithValue("@t", nombreTecnico)
                cmd.Parameters.AddWithValue("@fi", If(cfg.FInicio.HasValue, CObj(cfg.FInicio.Value.Date), DBNull.Value))
                cmd.Parameters.AddWithValue("@ff", If(cfg.FFin.HasValue, CObj(cfg.FFin.Value.Date), DBNull.Value))
                cmd.Parameters.AddWithValue("@lab", If(cfg.IdLaboratorio.HasValue AndAlso cfg.IdLaboratorio.Value > 0,
                                                        CObj(cfg.IdLaboratorio.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Deactivates instead of deleting: activo 0 and f_fin today remove the zone from every query
    ''' using SqlVigenteZonaTecnico while keeping the row.
    ''' </summary>
    Public Sub EliminarZonaTecnico(idAsunto As Integer, idZonaTecnico As Integer, authId As String)
        If idAsunto <= 0 OrElse idZonaTecnico <= 0 Then Exit Sub
        Dim cnx As New Conexion
        Try
            If Not cnx.IsOpen Then cnx.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "UPDATE DodoM_asunto_pe_zona_tecnico SET activo = 0, f_fin = CURDATE(), e_modif = @e, f_modif = NOW() " &
                "WHERE id_asunto = @a AND id_zona_tecnico = @id", cnx.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@id", idZonaTecnico)
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            cnx.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' A null value, missing column or unconvertible value gives Nothing; the time part is dropped.
    ''' </summary>
    Private Function NullableDateRd(rd As IDataRecord, col As String) As Date?
        Try
            Dim i = rd.GetOrdinal(col)
            If rd.IsDBNull(i) Then Return Nothing
            Return Convert.ToDateTime(rd.GetValue(i), Globalization.CultureInfo.InvariantCulture).Date
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Zero and negative values also become Nothing, so an id of 0 reads as not set.
    ''' </summary>
    Private Function NullableIntRd(rd As IDataRecord, col As String) As Integer?
        Try
            Dim i = rd.GetOrdinal(col)
            If rd.IsDBNull(i) Then Return Nothing
            Dim v = Convert.ToInt32(rd.GetValue(i), Globalization.CultureInfo.InvariantCulture)
            If v <= 0 Then Return Nothing
            Return v
        Catch
            Return Nothing
        End Try
    End Function

#End Region

End Module
