' Loads and summarises production data for an asunto's piping unions and supports. Database
' loaders fill DataTables with union detail, support kilograms, spool phases, WDUMP weld-date
' checks and filter catalogues, and they also read and write per-user chart settings and the
' per-asunto first weekday. In-memory functions then filter the union detail, group it by area,
' material or union type, or turn it into chart series by day, week or month. Dates are handled as
' half-open (start, end-exclusive) pairs computed from the asunto's first weekday, and a pair of
' Nothing ends means the whole project. The asunto's zone pair from ObtenerZonasPulgadasAsunto
' decides which unions count as zone 1 or zone 2. Summary tables end in a TOTAL row that consumers
' skip before aggregating again, and every loader opens its own Conexion and closes it in Finally.
Imports MySqlConnector

Public Module ResumenProyectoConsultas

    ''' <summary>
    ''' Period choices read by CalcularRangoPeriodo. Proyecto, and any value outside the listed
    ''' members, give a range with two Nothing ends, which means no date limit.
    ''' </summary>
    Public Enum PeriodoResumen
        Proyecto = 0
        UltimoDia
        UltimaSemana
        SemanaSeleccionada
        MesSeleccionado
    End Enum

    ''' <summary>
    ''' Date requirement of the metric filter in FiltrarDetalleProduccion and
    ''' FiltrarDetalleMandoConsulta8. Totales adds no date condition, Punteadas needs a valid
    ''' fecha_punteado and Soldadas needs a valid fecha_soldado.
    ''' </summary>
    Public Enum MetricaProduccion
        Totales = 0
        Punteadas
        Soldadas
    End Enum

    ''' <summary>
    ''' Grouping key for AgregarResumenProduccionPorArea through ClaveAgrupacionProduccion, and the
    ''' heading from TituloColumnaAgrupacionProduccion. Ninguno groups by area.
    ''' </summary>
    Public Enum DesgloseProduccionResumen
        Ninguno = 0
        Material
        TipoUnion
    End Enum

    ''' <summary>
    ''' Bucket size for chart periods and comparison slots. The members take 0, 1 and 2, the same
    ''' range that GuardarConfigGraficoUsuario clamps the stored Granularidad integer to.
    ''' </summary>
    Public Enum GranularidadGrafico
        Dia = 0
        Semana
        Mes
    End Enum

    ''' <summary>
    ''' Comparison choice for CalcularParejaComparacion, where AutoSegunContexto is first resolved
    ''' from an integer context. Values run from 0 to 4, the range the saved ModoComparacion is
    ''' clamped to.
    ''' </summary>
    Public Enum ModoComparacionPeriodo
        Ninguno = 0
        AutoSegunContexto
        DiaVsDiaAnterior
        SemanaVsSemanaAnterior
        MesVsMesAnterior
    End Enum

    ''' <summary>
    ''' Two half-open date ranges with their display labels. CalcularParejaComparacion fills RangoA
    ''' with the reference period and RangoB with the period just before it.
    ''' </summary>
    Public NotInheritable Class ParejaPeriodoComparacion
        Public Property RangoA As Tuple(Of Date?, Date?)
        Public Property RangoB As Tuple(Of Date?, Date?)
        Public Property EtiquetaA As String = ""
        Public Property EtiquetaB As String = ""
        ''' <summary>
        ''' False when either range is missing or has no start date. This is the state
        ''' CalcularParejaComparacion returns for Ninguno and for unmatched contexts.
        ''' </summary>
        Public ReadOnly Property Activa As Boolean
            Get
                Return RangoA IsNot Nothing AndAlso RangoB IsNot Nothing AndAlso
                       RangoA.Item1.HasValue AndAlso RangoB.Item1.HasValue
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Selection used to compute a period range and to filter union detail in memory. Ids of zero
    ''' or below mean any value, and an empty CodArea means every area.
    ''' </summary>
    Public NotInheritable Class FiltrosResumen
        Public Property Periodo As PeriodoResumen = PeriodoResumen.Proyecto
        Public Property Metrica As MetricaProduccion = MetricaProduccion.Soldadas
        ''' <summary>
        ''' Only the date part is used by the range functions, so the time of day never shifts a
        ''' range.
        ''' </summary>
        Public Property FechaReferencia As Date = Date.Today
        ''' <summary>
        ''' One-based week number within Anio, counted as in CalcularRangoSemanaNumero. Values below
        ''' 1 are treated as week 1 there.
        ''' </summary>
        Public Property NumeroSemana As Integer = 1
        Public Property Anio As Integer = Date.Today.Year
        ''' <summary>
        ''' Must be 1 to 12 when Periodo is MesSeleccionado, because CalcularRangoPeriodo builds a
        ''' Date from it and an invalid month throws.
        ''' </summary>
        Public Property Mes As Integer = Date.Today.Month
        ''' <summary>
        ''' -1 disables the union-type filter. Only positive ids filter, so 0 also means any type.
        ''' </summary>
        Public Property IdTipoUnion As Integer = -1
        Public Property IdMaterial As Integer = -1
        ''' <summary>
        ''' Matched trimmed and case-insensitively against the detail's area. The catalogue label
        ''' '(sin área)' is translated to the empty area that the detail query emits when a union
        ''' has neither a unit nor a location.
        ''' </summary>
        Public Property CodArea As String = ""
        ''' <summary>
        ''' Bucket used by ConstruirSeriesGrafico both for calendar labels and for slot indexes.
        ''' </summary>
        Public Property Granularidad As GranularidadGrafico = GranularidadGrafico.Semana
    End Class

    ''' <summary>Filtros del Mando Consulta 8.</summary>
    Public NotInheritable Class FiltrosMandoConsulta8
        ''' <summary>
        ''' -1 or any value up to 0 disables this filter, as for IdMaterial below.
        ''' </summary>
        Public Property IdTipoUnion As Integer = -1
        Public Property IdMaterial As Integer = -1
        Public Property CodArea As String = ""
        Public Property Metrica As MetricaProduccion = MetricaProduccion.Totales
        ''' <summary>
        ''' Half-open period: FechaHastaExclusiva is the first day not included. Set both or
        ''' neither, because AgregarResumenProduccionPorArea reads FechaHastaExclusiva.Value
        ''' whenever FechaDesde is set. With both Nothing the period is the whole project.
        ''' </summary>
        Public Property FechaDesde As Date? = Nothing
        Public Property FechaHastaExclusiva As Date? = Nothing
        ''' <summary>
        ''' Zone code compared with ZonaCoincide (trimmed, case-insensitive). Empty keeps all zones.
        ''' </summary>
        Public Property SoloZona As String = ""
        ''' <summary>
        ''' ExcluirCampo drops unions in CodZona1 and ExcluirTaller drops those in CodZona2 of the
        ''' zone pair passed to the filter.
        ''' </summary>
        Public Property ExcluirCampo As Boolean = False
        Public Property ExcluirTaller As Boolean = False
        Public Property ExcluirSoldadas As Boolean = False
        Public Property ExcluirPunteadas As Boolean = False
        ''' <summary>
        ''' Keeps only unions that are punteadas, have no valid weld date and are not
        ''' roscada/bridada.
        ''' </summary>
        Public Property SoloPendientesSoldar As Boolean = False
        ''' <summary>
        ''' If SoloUnionesSoporte is also set, it wins and this flag is ignored.
        ''' </summary>
        Public Property ExcluirUnionesSoporte As Boolean = False
        Public Property SoloUnionesSoporte As Boolean = False
    End Class

    ''' <summary>Códigos de ubicación (F/S, FW, WS…) usados como campo y taller pulgadas.</summary>
    Public NotInheritable Class ZonasPulgadasAsunto
        ''' <summary>
        ''' Zone 1, labelled as the campo zone in descriptions and column titles. It stays 'F' when
        ''' no zone code is found.
        ''' </summary>
        Public Property CodZona1 As String = "F"
        ''' <summary>
        ''' Zone 2, labelled as taller. It stays 'S' when fewer than two codes are found.
        ''' </summary>
        Public Property CodZona2 As String = "S"
    End Class

    ''' <summary>Configuración de gráfico guardada por usuario (tabla DodoM_informes_config_usuario).</summary>
    Public NotInheritable Class ConfigGraficoUsuarioPersist
        ''' <summary>
        ''' These defaults are what CargarConfigGraficoUsuario returns when there is no user or no
        ''' stored row. After a read error, fields not yet read also keep them.
        ''' </summary>
        Public Property TipoGraficoCodigo As String = "Column"
        Public Property Paleta As Integer = 0
        Public Property MostrarLeyenda As Boolean = True
        Public Property MostrarEtiquetas As Boolean = False
        Public Property Efecto3D As Boolean = False
        Public Property MostrarCuadricula As Boolean = True
        Public Property AnguloEtiquetasX As Integer = -35
        Public Property EjeSecundarioKg As Boolean = True
        ''' <summary>
        ''' Stored clamped to 0..2 by GuardarConfigGraficoUsuario.
        ''' </summary>
        Public Property Granularidad As Integer = 1
        Public Property IndiceMedidaCircular As Integer = 0
        ''' <summary>
        ''' Stored clamped to 0..5, the same values CalcularParejaComparacion accepts as
        ''' contextoResumen.
        ''' </summary>
        Public Property UltimoContexto As Integer = 2
        Public Property ModoEnfocado As Boolean = False
        ''' <summary>
        ''' Stored clamped to 0..4. When the column is null or absent, the loader falls back to 1.
        ''' </summary>
        Public Property ModoComparacion As Integer = 1
        Public Property IdTipoUnion As Integer = -1
        Public Property IdMaterial As Integer = -1
        Public Property CodArea As String = ""
        ''' <summary>
        ''' Date only: the time is dropped on load, and Nothing is written as SQL NULL.
        ''' </summary>
        Public Property FechaReferencia As Date? = Nothing
    End Class

    ''' <summary>
    ''' Reads the user's single stored chart configuration row, using the trimmed authId as key. The
    ''' earlier columns are converted directly. The later ones go through the Leer…Opcional helpers,
    ''' which return a default when the column is null, absent or not convertible.
    ''' </summary>
    Public Function CargarConfigGraficoUsuario(authId As String) As ConfigGraficoUsuarioPersist
        Dim cfg As New ConfigGraficoUsuarioPersist()
        ' A blank id skips the database and returns the defaults.
        If String.IsNullOrWhiteSpace(authId) Then Return cfg

        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT tipo_grafico, paleta, mostrar_leyenda, mostrar_etiquetas, efecto_3d, mostrar_cuadricula, " &
                "angulo_etiquetas_x, eje_secundario_kg, granularidad, indice_medida_circular, ultimo_contexto, modo_enfocado, " &
                "modo_comparacion, id_tipo_union, id_material, cod_area, fecha_referencia " &
                "FROM DodoM_informes_config_usuario WHERE auth_id = @u LIMIT 1", conn.conexion)
                cmd.Parameters.AddWithValue("@u", authId.Trim())
                Using rd As MySqlDataReader = cmd.ExecuteReader()
                    ' With no stored row every default stays in place, and the Finally still
                    ' closes the connection.
                    If Not rd.Read() Then Return cfg
                    ' Errors are swallowed. Fields already assigned keep the stored values and the
                    ' rest keep their defaults. A null in one of these directly converted columns
                    ' makes Convert throw, so the load stops at that column.
                    cfg.TipoGraficoCodigo = Convert.ToString(rd("tipo_grafico"), System.Globalization.CultureInfo.InvariantCulture)
                    cfg.Paleta = Convert.ToInt32(rd("paleta"), System.Globalization.CultureInfo.InvariantCulture)
                    ' Flags are stored as integers, and any non-zero value reads as True.
                    cfg.MostrarLeyenda = Convert.ToInt32(rd("mostrar_leyenda"), System.Globalization.CultureInfo.InvariantCulture) <> 0
                    cfg.MostrarEtiquetas = Convert.ToInt32(rd("mostrar_etiquetas"), System.Globalization.CultureInfo.InvariantCulture) <> 0
                    cfg.Efecto3D = Convert.ToInt32(rd("efecto_3d"), System.Globalization.CultureInfo.InvariantCulture) <> 0
                    cfg.MostrarCuadricula = Convert.ToInt32(rd("mostrar_cuadricula"), System.Globalization.CultureInfo.InvariantCulture) <> 0
                    cfg.AnguloEtiquetasX = Convert.ToInt32(rd("angulo_etiquetas_x"), System.Globalization.CultureInfo.InvariantCulture)
                    cfg.EjeSecundarioKg = Convert.ToInt32(rd("eje_secundario_kg"), System.Globalization.CultureInfo.InvariantCulture) <> 0
                    cfg.Granularidad = Convert.ToInt32(rd("granularidad"), System.Globalization.CultureInfo.InvariantCulture)
                    cfg.IndiceMedidaCircular = Convert.ToInt32(rd("indice_medida_circular"), System.Globalization.CultureInfo.InvariantCulture)
                    cfg.UltimoContexto = Convert.ToInt32(rd("ultimo_contexto"), System.Globalization.CultureInfo.InvariantCulture)
                    cfg.ModoEnfocado = Convert.ToInt32(rd("modo_enfocado"), System.Globalization.CultureInfo.InvariantCulture) <> 0
                    ' These later columns are read tolerantly, so a table without them, or with
                    ' nulls in them, still loads the earlier settings.
                    cfg.ModoComparacion = LeerEnteroOpcional(rd, "modo_comparacion", 1)
                    cfg.IdTipoUnion = LeerEnteroOpcional(rd, "id_tipo_union", -1)
                    cfg.IdMaterial = LeerEnteroOpcional(rd, "id_material", -1)
                    cfg.CodArea = LeerTextoOpcional(rd, "cod_area")
                    cfg.FechaReferencia = LeerFechaOpcional(rd, "fecha_referencia")
                End Using
            End Using
        Catch
        Finally
            conn.CerrarConexion()
        End Try
        Return cfg
    End Function

    ''' <summary>
    ''' Upserts the user's chart configuration. The insert fills the creator columns. When it hits
    ''' an existing unique key, the same values overwrite that row and the modification columns are
    ''' stamped instead. Values are normalised before writing, and any error is swallowed without
    ''' telling the caller.
    ''' </summary>
    Public Sub GuardarConfigGraficoUsuario(authId As String, cfg As ConfigGraficoUsuarioPersist)
        ' Nothing is written for a blank user or a missing config.
        If String.IsNullOrWhiteSpace(authId) OrElse cfg Is Nothing Then Return
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "INSERT INTO DodoM_informes_config_usuario " &
                "(auth_id, tipo_grafico, paleta, mostrar_leyenda, mostrar_etiquetas, efecto_3d, mostrar_cuadricula, " &
                "angulo_etiquetas_x, eje_secundario_kg, granularidad, indice_medida_circular, ultimo_contexto, modo_enfocado, " &
                "modo_comparacion, id_tipo_union, id_material, cod_area, fecha_referencia, e_crear, f_crear) " &
                "VALUES (@u, @tg, @pal, @ley, @etq, @d3, @cuad, @ang, @eje, @gran, @med, @ctx, @modo, @cmp, @itu, @ima, @area, @fref, @e, NOW()) " &
                "ON DUPLICATE KEY UPDATE " &
                "tipo_grafico=@tg, paleta=@pal, mostrar_leyenda=@ley, mostrar_etiquetas=@etq, efecto_3d=@d3, " &
                "mostrar_cuadricula=@cuad, angulo_etiquetas_x=@ang, eje_secundario_kg=@eje, granularidad=@gran, " &
                "indice_medida_circular=@med, ultimo_contexto=@ctx, modo_enfocado=@modo, modo_comparacion=@cmp, " &
                "id_tipo_union=@itu, id_material=@ima, cod_area=@area, fecha_referencia=@fref, e_mod=@e, f_mod=NOW()", conn.conexion)
                cmd.Parameters.AddWithValue("@u", authId.Trim())
                ' A blank chart type is saved as 'Column', the class default.
                cmd.Parameters.AddWithValue("@tg", If(String.IsNullOrWhiteSpace(cfg.TipoGraficoCodigo), "Column", cfg.TipoGraficoCodigo.Trim()))
                cmd.Parameters.AddWithValue("@pal", Math.Max(0, cfg.Paleta))
                cmd.Parameters.AddWithValue("@ley", If(cfg.MostrarLeyenda, 1, 0))
                cmd.Parameters.AddWithValue("@etq", If(cfg.MostrarEtiquetas, 1, 0))
                cmd.Parameters.AddWithValue("@d3", If(cfg.Efecto3D, 1, 0))
                cmd.Parameters.AddWithValue("@cuad", If(cfg.MostrarCuadricula, 1, 0))
                cmd.Parameters.AddWithValue("@ang", cfg.AnguloEtiquetasX)
                cmd.Parameters.AddWithValue("@eje", If(cfg.EjeSecundarioKg, 1, 0))
                ' Clamps keep the stored integers inside the enum ranges: granularity 5 becomes 2
                ' and -3 becomes 0. Context is clamped to 0..5 and comparison mode to 0..4, while
                ' palette and circular-measure index are only floored at 0.
                cmd.Parameters.AddWithValue("@gran", Math.Max(0, Math.Min(2, cfg.Granularidad)))
                cmd.Parameters.AddWithValue("@med", Math.Max(0, cfg.IndiceMedidaCircular))
                cmd.Parameters.AddWithValue("@ctx", Math.Max(0, Math.Min(5, cfg.UltimoContexto)))
                cmd.Parameters.AddWithValue("@modo", If(cfg.ModoEnfocado, 1, 0))
                cmd.Parameters.AddWithValue("@cmp", Math.Max(0, Math.Min(4, cfg.ModoComparacion)))
                cmd.Parameters.AddWithValue("@itu", cfg.IdTipoUnion)
                cmd.Parameters.AddWithValue("@ima", cfg.IdMaterial)
                ' A null area is stored as empty text.
                cmd.Parameters.AddWithValue("@area", If(cfg.CodArea, ""))
                ' A missing reference date is written as SQL NULL rather than as a default date.
                cmd.Parameters.AddWithValue("@fref", If(cfg.FechaReferencia.HasValue, CObj(cfg.FechaReferencia.Value), DBNull.Value))
                ' The same user id is recorded as creator on insert and as modifier on update.
                cmd.Parameters.AddWithValue("@e", authId.Trim())
                cmd.ExecuteNonQuery()
            End Using
        Catch
        Finally
            conn.CerrarConexion()
        End Try
    End Sub

    ''' <summary>Obtiene gstpr_wm_grupos_tu.id_grupo_tu desde el contrato_cliente del asunto.</summary>
    Public Function ObtenerIdGrupoTu(idAsunto As Integer) As Integer?
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            ' Takes the non-deleted contract row of the asunto with the highest id, so older
            ' contracts are ignored.
            Using cmd As New MySqlCommand(
                "SELECT id_grupo_tu " &
                "FROM DodoM_contrato_cliente " &
                "WHERE f_eliminar IS NULL AND id_asunto = @a " &
                "ORDER BY id_contrato_cliente DESC LIMIT 1", conn.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Dim o = cmd.ExecuteScalar()
                ' No row or a null group yields Nothing. ObtenerZonasPulgadasAsunto then falls
                ' back to the unions' zones, and CargarCatalogosFiltro omits its group conditions.
                If o Is Nothing OrElse o Is DBNull.Value Then Return Nothing
                Dim id As Integer
                ' The value is parsed through its invariant text form, so any numeric type the
                ' driver returns is accepted. Non-numeric text and ids of zero or below also give
                ' Nothing.
                If Integer.TryParse(Convert.ToString(o, System.Globalization.CultureInfo.InvariantCulture),
                                    System.Globalization.NumberStyles.Integer,
                                    System.Globalization.CultureInfo.InvariantCulture, id) AndAlso id > 0 Then
                    Return id
                End If
            End Using
        Catch
            ' Any database error is swallowed and reported as having no group.
            Return Nothing
        Finally
            conn.CerrarConexion()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Resuelve las dos zonas de pulgadas del asunto (campo/taller) según gstpr_wm_ubicacion con tipo_ubicacion=1:
    ''' primero por id_grupo_tu (cod F/S/FW/WS); si no hay filas, por ubicaciones usadas en uniones del isométrico.
    ''' </summary>
    Public Function ObtenerZonasPulgadasAsunto(idAsunto As Integer) As ZonasPulgadasAsunto
        ' Starts from the F/S defaults, and found codes overwrite them in order.
        Dim zonas As New ZonasPulgadasAsunto()
        ' ObtenerIdGrupoTu swallows its own errors. The two code loaders below do not, so a
        ' database failure in them propagates to the caller.
        Dim idGrupo = ObtenerIdGrupoTu(idAsunto)
        Dim codigos As New List(Of String)()

        If idGrupo.HasValue Then
            ' Group codes are that group's location codes limited to F, S, FW and WS, sorted
            ' ascending, two at most. A group with F and S gives F/S, one with FW and WS gives
            ' FW/WS, and one holding all four gives F/FW.
            codigos = CargarCodigosZonaGrupo(idGrupo.Value)
        End If
        ' When the asunto has no group, or its group has no matching locations, the codes used by
        ' the asunto's own unions are tried instead.
        If codigos.Count = 0 Then
            codigos = CargarCodigosZonaDesdeUnionesAsunto(idAsunto)
        End If

        ' With a single code only zone 1 changes and zone 2 keeps 'S', so a lone 'FW' gives FW/S.
        If codigos.Count >= 1 Then zonas.CodZona1 = codigos(0)
        If codigos.Count >= 2 Then zonas.CodZona2 = codigos(1)
        ' Blank codes fall back to the defaults, so both zones always hold a value.
        If String.IsNullOrWhiteSpace(zonas.CodZona1) Then zonas.CodZona1 = "F"
        If String.IsNullOrWhiteSpace(zonas.CodZona2) Then zonas.CodZona2 = "S"
        Return zonas
    End Function

    ''' <summary>
    ''' Reads up to two zone codes of a location group. The SQL compares upper-cased, trimmed codes
    ''' but returns them as stored apart from trimming. Later matches go through ZonaCoincide, which
    ''' ignores case.
    ''' </summary>
    Private Function CargarCodigosZonaGrupo(idGrupoTu As Integer) As List(Of String)
        Dim lista As New List(Of String)()
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT cod_ubicacion " &
                "FROM gstpr_wm_ubicacion " &
                "WHERE id_grupo_tu = @g " &
                "AND tipo_ubicacion = 1 " &
                "AND UPPER(TRIM(cod_ubicacion)) IN ('F','S','FW','WS') " &
                "ORDER BY cod_ubicacion ASC LIMIT 2", conn.conexion)
                cmd.Parameters.AddWithValue("@g", idGrupoTu)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim c = Convert.ToString(rd("cod_ubicacion"), System.Globalization.CultureInfo.InvariantCulture).Trim()
                        If c.Length > 0 Then lista.Add(c)
                    End While
                End Using
            End Using
        Finally
            conn.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Fallback source of zone codes: the distinct upper-cased codes of the working zones on the
    ''' asunto's non-deleted unions, limited to F, S, FW and WS. They are sorted ascending and
    ''' capped at two, so the pair is chosen alphabetically, not by how often each code is used.
    ''' </summary>
    Private Function CargarCodigosZonaDesdeUnionesAsunto(idAsunto As Integer) As List(Of String)
        Dim lista As New List(Of String)()
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT DISTINCT UPPER(TRIM(ub.cod_ubicacion)) AS cod " &
                "FROM gstpr_wm_uniones u " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
                "AND i.f_eliminar IS NULL " &
                "AND i.id_asunto = @a " &
                "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union " &
                "AND g.f_eliminar IS NULL " &
                "INNER JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo " &
                "WHERE u.f_eliminar IS NULL " &
                "AND ub.cod_ubicacion IS NOT NULL AND TRIM(ub.cod_ubicacion) <> '' " &
                "AND UPPER(TRIM(ub.cod_ubicacion)) IN ('F','S','FW','WS') " &
                "ORDER BY cod ASC LIMIT 2", conn.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        Dim c = Convert.ToString(rd("cod"), System.Globalization.CultureInfo.InvariantCulture).Trim()
                        If c.Length > 0 Then lista.Add(c)
                    End While
                End Using
            End Using
        Finally
            conn.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Reads the asunto's configured first weekday as a DayOfWeek number (0 = Sunday to 6 =
    ''' Saturday).
    ''' </summary>
    Public Function ObtenerDiaInicioSemanaAsunto(idAsunto As Integer) As DayOfWeek
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT dia_inicio_semana FROM DodoM_informes_config_asunto WHERE id_asunto = @a LIMIT 1", conn.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Dim o = cmd.ExecuteScalar()
                ' A missing row, a null, a number outside 0..6 and any read error all fall through
                ' to the Saturday default below.
                If o IsNot Nothing AndAlso o IsNot DBNull.Value Then
                    Dim d = Convert.ToInt32(o, System.Globalization.CultureInfo.InvariantCulture)
                    If d >= 0 AndAlso d <= 6 Then Return CType(d, DayOfWeek)
                End If
            End Using
        Catch
        Finally
            conn.CerrarConexion()
        End Try
        Return DayOfWeek.Saturday
    End Function

    ''' <summary>
    ''' Upserts the asunto's first weekday, stored as the DayOfWeek integer. Unlike the loader, this
    ''' lets errors reach the caller, though the connection is still closed.
    ''' </summary>
    Public Sub GuardarDiaInicioSemanaAsunto(idAsunto As Integer, dia As DayOfWeek, authId As String)
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "INSERT INTO DodoM_informes_config_asunto (id_asunto, dia_inicio_semana, e_crear, f_crear) " &
                "VALUES (@a, @d, @e, NOW()) " &
                "ON DUPLICATE KEY UPDATE dia_inicio_semana = @d, e_mod = @e, f_mod = NOW()", conn.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                cmd.Parameters.AddWithValue("@d", CInt(dia))
                cmd.Parameters.AddWithValue("@e", authId)
                cmd.ExecuteNonQuery()
            End Using
        Finally
            conn.CerrarConexion()
        End Try
    End Sub

    ''' <summary>
    ''' Turns the filter's period choice into a half-open pair. UltimoDia on 15/05/2024 gives
    ''' [15/05, 16/05). MesSeleccionado with Anio 2024 and Mes 2 gives [01/02/2024, 01/03/2024).
    ''' Week choices use the asunto's first weekday.
    ''' </summary>
    Public Function CalcularRangoPeriodo(filtros As FiltrosResumen, diaInicioSemana As DayOfWeek) As Tuple(Of Date?, Date?)
        Select Case filtros.Periodo
            Case PeriodoResumen.Proyecto
                Return Tuple.Create(CType(Nothing, Date?), CType(Nothing, Date?))
            Case PeriodoResumen.UltimoDia
                ' The time in FechaReferencia is dropped, so the day range starts at midnight.
                Dim d = filtros.FechaReferencia.Date
                Return Tuple.Create(CType(d, Date?), CType(d.AddDays(1), Date?))
            Case PeriodoResumen.UltimaSemana
                Return CalcularUltimaSemanaCompleta(filtros.FechaReferencia, diaInicioSemana)
            Case PeriodoResumen.SemanaSeleccionada
                Return CalcularRangoSemanaNumero(filtros.Anio, filtros.NumeroSemana, diaInicioSemana)
            Case PeriodoResumen.MesSeleccionado
                Dim desde As New Date(filtros.Anio, filtros.Mes, 1)
                Return Tuple.Create(CType(desde, Date?), CType(desde.AddMonths(1), Date?))
            Case Else
                Return Tuple.Create(CType(Nothing, Date?), CType(Nothing, Date?))
        End Select
    End Function

    ''' <summary>
    ''' Returns the last complete week before the week that contains fechaRef.
    ''' </summary>
    Public Function CalcularUltimaSemanaCompleta(fechaRef As Date, inicioSemana As DayOfWeek) As Tuple(Of Date?, Date?)
        Dim d = fechaRef.Date
        ' diff is how many days fechaRef lies after the week start. With a Saturday start and
        ' Wednesday 15/05/2024, diff = (7 + 3 - 6) Mod 7 = 4, so the current week starts Saturday
        ' 11/05. The +7 keeps the value non-negative, because VB's Mod takes the sign of the
        ' dividend.
        Dim diff = (7 + (CInt(d.DayOfWeek) - CInt(inicioSemana))) Mod 7
        Dim inicioSemActual = d.AddDays(-diff)
        ' Going back a full week gives [04/05, 11/05) in that example. A fechaRef that is itself a
        ' week start still yields the previous week, not the one just begun.
        Dim desde = inicioSemActual.AddDays(-7)
        Return Tuple.Create(CType(desde, Date?), CType(desde.AddDays(7), Date?))
    End Function

    ''' <summary>
    ''' Same week-start arithmetic, but returns the week that holds fechaRef. Wednesday 15/05/2024
    ''' with a Saturday start gives [11/05, 18/05).
    ''' </summary>
    Public Function CalcularSemanaConteniendo(fechaRef As Date, inicioSemana As DayOfWeek) As Tuple(Of Date?, Date?)
        Dim d = fechaRef.Date
        Dim diff = (7 + (CInt(d.DayOfWeek) - CInt(inicioSemana))) Mod 7
        Dim ini = d.AddDays(-diff)
        Return Tuple.Create(CType(ini, Date?), CType(ini.AddDays(7), Date?))
    End Function

    ''' <summary>
    ''' Builds the reference period and the one just before it for side-by-side comparison, with a
    ''' display label for each. Ninguno, and contexts that match no case, return an inactive pair
    ''' without ranges.
    ''' </summary>
    Public Function CalcularParejaComparacion(modo As ModoComparacionPeriodo,
                                              fechaRef As Date,
                                              diaInicioSemana As DayOfWeek,
                                              contextoResumen As Integer) As ParejaPeriodoComparacion
        Dim pareja As New ParejaPeriodoComparacion()
        Dim modoEfectivo = modo
        ' Context 0 compares days, 1 compares weeks and 2 to 5 compare months. Any other value
        ' turns comparison off.
        If modoEfectivo = ModoComparacionPeriodo.AutoSegunContexto Then
            Select Case contextoResumen
                Case 0
                    modoEfectivo = ModoComparacionPeriodo.DiaVsDiaAnterior
                Case 1
                    modoEfectivo = ModoComparacionPeriodo.SemanaVsSemanaAnterior
                Case 2, 3, 4, 5
                    modoEfectivo = ModoComparacionPeriodo.MesVsMesAnterior
                Case Else
                    modoEfectivo = ModoComparacionPeriodo.Ninguno
            End Select
        End If
        If modoEfectivo = ModoComparacionPeriodo.Ninguno Then Return pareja

        Select Case modoEfectivo
            ' Day mode: each range spans one day, and the labels use dd/MM/yyyy.
            Case ModoComparacionPeriodo.DiaVsDiaAnterior
                Dim d = fechaRef.Date
                Dim dAnt = d.AddDays(-1)
                pareja.RangoA = Tuple.Create(CType(d, Date?), CType(d.AddDays(1), Date?))
                pareja.RangoB = Tuple.Create(CType(dAnt, Date?), CType(dAnt.AddDays(1), Date?))
                pareja.EtiquetaA = d.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                pareja.EtiquetaB = dAnt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Case ModoComparacionPeriodo.SemanaVsSemanaAnterior
                ' Week mode: range B is the seven days that end where range A starts. The labels
                ' show the inclusive first and last days, e.g. 'Semana · 11/05–17/05' and 'Sem.
                ' anterior · 04/05–10/05'.
                Dim semA = CalcularSemanaConteniendo(fechaRef, diaInicioSemana)
                Dim inicioB = semA.Item1.Value.AddDays(-7)
                pareja.RangoA = semA
                pareja.RangoB = Tuple.Create(CType(inicioB, Date?), CType(inicioB.AddDays(7), Date?))
                pareja.EtiquetaA = "Semana · " & semA.Item1.Value.ToString("dd/MM", System.Globalization.CultureInfo.InvariantCulture) &
                    "–" & semA.Item2.Value.AddDays(-1).ToString("dd/MM", System.Globalization.CultureInfo.InvariantCulture)
                pareja.EtiquetaB = "Sem. anterior · " & inicioB.ToString("dd/MM", System.Globalization.CultureInfo.InvariantCulture) &
                    "–" & inicioB.AddDays(6).ToString("dd/MM", System.Globalization.CultureInfo.InvariantCulture)
            ' Month mode uses the calendar month of fechaRef whatever the weekday setting. For
            ' 10/03/2024, A is [01/03, 01/04) and B is [01/02, 01/03), so B ends exactly where A
            ' starts.
            Case ModoComparacionPeriodo.MesVsMesAnterior
                Dim mesA As New Date(fechaRef.Year, fechaRef.Month, 1)
                Dim mesB = mesA.AddMonths(-1)
                pareja.RangoA = Tuple.Create(CType(mesA, Date?), CType(mesA.AddMonths(1), Date?))
                pareja.RangoB = Tuple.Create(CType(mesB, Date?), CType(mesA, Date?))
                ' Month names come from the Spanish culture, e.g. 'Mes · marzo 2024'.
                pareja.EtiquetaA = "Mes · " & mesA.ToString("MMMM yyyy", New System.Globalization.CultureInfo("es-ES"))
                pareja.EtiquetaB = "Mes anterior · " & mesB.ToString("MMMM yyyy", New System.Globalization.CultureInfo("es-ES"))
        End Select
        Return pareja
    End Function

    ''' <summary>
    ''' Sums per-support rows, such as those from CargarDetalleSoportesGrafico, into kilograms
    ''' punteado, soldado and still pending for one half-open range, per area. The rows need area,
    ''' the kg columns and kg_despiece. The output is sorted by area and ends with a TOTAL row.
    ''' </summary>
    Public Function AgregarResumenSoportesKgEnRango(soportes As DataTable, fechaDesde As Date, fechaHastaExclusiva As Date) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("area", GetType(String))
        dt.Columns.Add("kg_punteado", GetType(Decimal))
        dt.Columns.Add("kg_soldado", GetType(Decimal))
        dt.Columns.Add("kg_pendiente", GetType(Decimal))

        ' The empty result still has the four columns but no TOTAL row, because
        ' AgregarFilaTotalNumerica skips empty tables.
        If soportes Is Nothing OrElse soportes.Rows.Count = 0 Then Return dt

        ' Case-insensitive accumulator per area: [0] kg punteado in range, [1] kg soldado in
        ' range, [2] kg pending at the end of the range.
        Dim agg As New Dictionary(Of String, Decimal())(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In soportes.Rows
            If r Is Nothing Then Continue For
            ' Blank areas are grouped under '(sin área)'.
            Dim area As String = Convert.ToString(If(r.IsNull("area"), "", r("area")), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If area.Length = 0 Then area = "(sin área)"
            If Not agg.ContainsKey(area) Then agg(area) = New Decimal(2) {}

            Dim kgP = LeerDecimal(r, "kg_punteado")
            Dim kgS = LeerDecimal(r, "kg_soldado")
            Dim kgPend = LeerDecimal(r, "kg_pendiente")
            Dim fP As Date? = Nothing
            ' The date columns are optional: a missing column or a null leaves the date unset, and
            ' the time part is dropped before comparing.
            If r.Table.Columns.Contains("fecha_punteado") AndAlso Not r.IsNull("fecha_punteado") Then
                fP = Convert.ToDateTime(r("fecha_punteado"), System.Globalization.CultureInfo.InvariantCulture).Date
            End If
            Dim fS As Date? = Nothing
            If r.Table.Columns.Contains("fecha_soldado") AndAlso Not r.IsNull("fecha_soldado") Then
                fS = Convert.ToDateTime(r("fecha_soldado"), System.Globalization.CultureInfo.InvariantCulture).Date
            End If

            ' Example: a 100 kg support punteado 03/03 and welded 20/03, with range [01/03,
            ' 08/03). It adds 100 to kg punteado, nothing to kg soldado, and its 100 kg despiece
            ' to pending.
            If fP.HasValue AndAlso fP.Value >= fechaDesde AndAlso fP.Value < fechaHastaExclusiva Then
                agg(area)(0) += kgP
            End If
            If fS.HasValue AndAlso fS.Value >= fechaDesde AndAlso fS.Value < fechaHastaExclusiva Then
                agg(area)(1) += kgS
            End If
            ' Kilograms count as pending when the support has no weld date, or when it was
            ' welded on or after the range end. This means still pending at the end of the
            ' range. A support welded after the range counts with its whole weight (kg_despiece),
            ' because its kg_pendiente is 0.
            If fS Is Nothing OrElse fS.Value >= fechaHastaExclusiva Then
                agg(area)(2) += If(fS Is Nothing, kgPend, LeerDecimal(r, "kg_despiece"))
            End If
        Next

        ' Rows whose three totals are all zero are left out, so areas with no activity in the
        ' range and nothing pending do not appear.
        For Each kv In agg.OrderBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)
            If kv.Value(0) = 0D AndAlso kv.Value(1) = 0D AndAlso kv.Value(2) = 0D Then Continue For
            dt.Rows.Add(kv.Key, kv.Value(0), kv.Value(1), kv.Value(2))
        Next

        AgregarFilaTotalNumerica(dt, "area")
        Return dt
    End Function

    ''' <summary>
    ''' Reads an integer column that may be null, absent from the result or not convertible. All
    ''' three cases return defecto, because GetOrdinal and conversion failures are caught.
    ''' </summary>
    Private Function LeerEnteroOpcional(rd As MySqlDataReader, col As String, defecto As Integer) As Integer
        Try
            Dim i = rd.GetOrdinal(col)
            If rd.IsDBNull(i) Then Return defecto
            Return Convert.ToInt32(rd.GetValue(i), System.Globalization.CultureInfo.InvariantCulture)
        Catch
            Return defecto
        End Try
    End Function

    ''' <summary>
    ''' Text counterpart: a null, absent or unreadable column reads as an empty string.
    ''' </summary>
    Private Function LeerTextoOpcional(rd As MySqlDataReader, col As String) As String
        Try
            Dim i = rd.GetOrdinal(col)
            If rd.IsDBNull(i) Then Return ""
            Return Convert.ToString(rd.GetValue(i), System.Globalization.CultureInfo.InvariantCulture)
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Date counterpart: returns the date part only, or Nothing for a null, absent or unconvertible
    ''' value.
    ''' </summary>
    Private Function LeerFechaOpcional(rd As MySqlDataReader, col As String) As Date?
        Try
            Dim i = rd.GetOrdinal(col)
            If rd.IsDBNull(i) Then Return Nothing
            Return Convert.ToDateTime(rd.GetValue(i), System.Globalization.CultureInfo.InvariantCulture).Date
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Week 1 starts on the configured weekday on or before 1 January, and each later week adds
    ''' seven days. With a Saturday start in 2024 (1 January is a Monday), diff is 2, so week 1 is
    ''' [30/12/2023, 06/01/2024) and week 3 starts 13/01/2024. Numbers below 1 become week 1, and
    ''' there is no upper bound.
    ''' </summary>
    Public Function CalcularRangoSemanaNumero(anio As Integer, numeroSemana As Integer, inicioSemana As DayOfWeek) _
        As Tuple(Of Date?, Date?)
        Dim ene1 As New Date(anio, 1, 1)
        Dim diff = (7 + (CInt(ene1.DayOfWeek) - CInt(inicioSemana))) Mod 7
        Dim inicioS1 = ene1.AddDays(-diff)
        Dim inicio = inicioS1.AddDays((System.Math.Max(1, numeroSemana) - 1) * 7)
        Return Tuple.Create(CType(inicio, Date?), CType(inicio.AddDays(7), Date?))
    End Function

    ''' <summary>
    ''' Loads one row per non-deleted union of the asunto, with area, codes, type, material, zone,
    ''' production dates and inch measures. With both dates set, it keeps only unions punteadas or
    ''' soldadas in the range, or only soldadas when soloFechaSoldado is True. If either date is
    ''' Nothing, the whole project is loaded.
    ''' </summary>
    Public Function CargarDetalleProduccionUniones(idAsunto As Integer,
                                                   fechaDesde As Date?,
                                                   fechaHastaExclusiva As Date?,
                                                   Optional soloFechaSoldado As Boolean = False) As DataTable
        Dim dt As New DataTable()
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            ' There is no Catch, so query failures reach the caller after the connection is
            ' closed.
            Using cmd As New MySqlCommand(SqlDetalleProduccionUniones(), conn.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", idAsunto)
                cmd.Parameters.AddWithValue("@f_desde", If(fechaDesde.HasValue, CObj(fechaDesde.Value), DBNull.Value))
                cmd.Parameters.AddWithValue("@f_hasta", If(fechaHastaExclusiva.HasValue, CObj(fechaHastaExclusiva.Value), DBNull.Value))
                ' Passed as 0 or 1, because the SQL compares @solo_soldado with those integers.
                cmd.Parameters.AddWithValue("@solo_soldado", If(soloFechaSoldado, 1, 0))
                ' CommandTimeout is in seconds, so this allows five minutes.
                cmd.CommandTimeout = 300

                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            conn.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Applies FiltrosResumen to union detail in memory. The filters are applied in this order:
    ''' union type, material and area, then removal of support unions (by the soporte column only),
    ''' then the metric's date requirement. They compose lazily and run when the result is
    ''' materialised.
    ''' </summary>
    Public Function FiltrarDetalleProduccion(detalle As DataTable, filtros As FiltrosResumen,
                                             Optional excluirSoportes As Boolean = True) As DataTable
        ' Empty input returns a table with no columns, while a result that is filtered down to
        ' nothing keeps the schema, so callers that read columns must handle both.
        If detalle Is Nothing OrElse detalle.Rows.Count = 0 Then Return New DataTable()

        Dim q = detalle.AsEnumerable()
        ' Each filter applies only if its column exists; a detail table lacking the column is not
        ' filtered on it.
        If filtros.IdTipoUnion > 0 AndAlso detalle.Columns.Contains("id_tipo_union") Then
            q = q.Where(Function(r) Not r.IsNull("id_tipo_union") AndAlso
                        Convert.ToInt32(r("id_tipo_union"), System.Globalization.CultureInfo.InvariantCulture) = filtros.IdTipoUnion)
        End If
        If filtros.IdMaterial > 0 AndAlso detalle.Columns.Contains("id_material") Then
            q = q.Where(Function(r) Not r.IsNull("id_material") AndAlso
                        Convert.ToInt32(r("id_material"), System.Globalization.CultureInfo.InvariantCulture) = filtros.IdMaterial)
        End If
        ' A null area converts to empty text, so it matches the '(sin área)' choice as well.
        If Not String.IsNullOrWhiteSpace(filtros.CodArea) AndAlso detalle.Columns.Contains("area") Then
            q = q.Where(Function(r) String.Equals(
                Convert.ToString(r("area"), System.Globalization.CultureInfo.InvariantCulture).Trim(),
                If(filtros.CodArea.Trim() = "(sin área)", "", filtros.CodArea.Trim()),
                StringComparison.OrdinalIgnoreCase))
        End If

        ' Support unions are dropped by default, and FiltrarDetalleParaTablaProduccion passes
        ' False to keep them. A null soporte counts as not a support.
        If excluirSoportes AndAlso detalle.Columns.Contains("soporte") Then
            q = q.Where(Function(r) Convert.ToInt32(If(r.IsNull("soporte"), 0, r("soporte")),
                                                    System.Globalization.CultureInfo.InvariantCulture) = 0)
        End If

        ' Totales has no case here, so it keeps every row left by the filters above.
        Select Case filtros.Metrica
            Case MetricaProduccion.Punteadas
                q = q.Where(Function(r) FechaValida(r, "fecha_punteado"))
            Case MetricaProduccion.Soldadas
                q = q.Where(Function(r) FechaValida(r, "fecha_soldado"))
        End Select

        ' CopyToDataTable throws on an empty sequence, hence the Any check and the schema-only
        ' Clone.
        If q.Any() Then Return q.CopyToDataTable()
        Return detalle.Clone()
    End Function

    ''' <summary>
    ''' Mando Consulta 8 version of the detail filter. It applies the same type, material and area
    ''' filters, then the support, zone, state and metric filters in that order. Null filters or
    ''' zones fall back to the defaults: every flag off, and zones F and S.
    ''' </summary>
    Public Function FiltrarDetalleMandoConsulta8(detalle As DataTable, filtros As FiltrosMandoConsulta8,
                                                 zonas As ZonasPulgadasAsunto) As DataTable
        If detalle Is Nothing OrElse detalle.Rows.Count = 0 Then Return New DataTable()
        If filtros Is Nothing Then filtros = New FiltrosMandoConsulta8()
        If zonas Is Nothing Then zonas = New ZonasPulgadasAsunto()
        ' Null zone codes fall back to F and S here too. They are trimmed once and captured by the
        ' lambdas below.
        Dim z1 = If(zonas.CodZona1, "F").Trim()
        Dim z2 = If(zonas.CodZona2, "S").Trim()

        Dim q = detalle.AsEnumerable()
        If filtros.IdTipoUnion > 0 AndAlso detalle.Columns.Contains("id_tipo_union") Then
            q = q.Where(Function(r) Not r.IsNull("id_tipo_union") AndAlso
                        Convert.ToInt32(r("id_tipo_union"), System.Globalization.CultureInfo.InvariantCulture) = filtros.IdTipoUnion)
        End If
        If filtros.IdMaterial > 0 AndAlso detalle.Columns.Contains("id_material") Then
            q = q.Where(Function(r) Not r.IsNull("id_material") AndAlso
                        Convert.ToInt32(r("id_material"), System.Globalization.CultureInfo.InvariantCulture) = filtros.IdMaterial)
        End If
        If Not String.IsNullOrWhiteSpace(filtros.CodArea) AndAlso detalle.Columns.Contains("area") Then
            q = q.Where(Function(r) String.Equals(
                Convert.ToString(r("area"), System.Globalization.CultureInfo.InvariantCulture).Trim(),
                If(filtros.CodArea.Trim() = "(sin área)", "", filtros.CodArea.Trim()),
                StringComparison.OrdinalIgnoreCase))
        End If

        ' Support detection uses EsUnionSoporte, which also recognises codes starting with S when
        ' no soporte flag is set.
        If filtros.SoloUnionesSoporte Then
            q = q.Where(Function(r) EsUnionSoporte(r))
        ElseIf filtros.ExcluirUnionesSoporte Then
            q = q.Where(Function(r) Not EsUnionSoporte(r))
        End If

        ' Filtro por código de zona de trabajo.
        If Not String.IsNullOrWhiteSpace(filtros.SoloZona) AndAlso detalle.Columns.Contains("zona_trabajo") Then
            ' Keeps only rows whose zone equals this code, whatever the zone pair is.
            Dim codZona = filtros.SoloZona.Trim()
            q = q.Where(Function(r) ZonaCoincide(Convert.ToString(If(r.IsNull("zona_trabajo"), "", r("zona_trabajo")),
                                                                   System.Globalization.CultureInfo.InvariantCulture), codZona))
        End If

        ' The exclusions use the asunto's zone pair, so with zones FW and WS, ExcluirCampo drops
        ' the FW unions.
        If filtros.ExcluirCampo AndAlso detalle.Columns.Contains("zona_trabajo") Then
            q = q.Where(Function(r) Not ZonaCoincide(
                Convert.ToString(If(r.IsNull("zona_trabajo"), "", r("zona_trabajo")),
                                 System.Globalization.CultureInfo.InvariantCulture), z1))
        End If
        If filtros.ExcluirTaller AndAlso detalle.Columns.Contains("zona_trabajo") Then
            q = q.Where(Function(r) Not ZonaCoincide(
                Convert.ToString(If(r.IsNull("zona_trabajo"), "", r("zona_trabajo")),
                                 System.Globalization.CultureInfo.InvariantCulture), z2))
        End If
        If filtros.ExcluirSoldadas Then
            q = q.Where(Function(r) Not FechaValida(r, "fecha_soldado"))
        End If
        If filtros.ExcluirPunteadas Then
            q = q.Where(Function(r) Not FechaValida(r, "fecha_punteado"))
        End If
        ' A pending union is punteada, not soldada and not roscada/bridada, the same rule
        ' AgregarResumenProduccionPorArea uses for its punteada columns.
        If filtros.SoloPendientesSoldar Then
            q = q.Where(Function(r) FechaValida(r, "fecha_punteado") AndAlso
                                    Not FechaValida(r, "fecha_soldado") AndAlso
                                    Not EsUnionRoscadaBridad(r))
        End If

        ' The metric applies last and combines with the flags above; for example Soldadas together
        ' with ExcluirSoldadas leaves no rows.
        Select Case filtros.Metrica
            Case MetricaProduccion.Punteadas
                q = q.Where(Function(r) FechaValida(r, "fecha_punteado"))
            Case MetricaProduccion.Soldadas
                q = q.Where(Function(r) FechaValida(r, "fecha_soldado"))
        End Select

        If q.Any() Then Return q.CopyToDataTable()
        Return detalle.Clone()
    End Function

    ''' <summary>Resumen Mando Consulta 8: pulgadas por zona + kg soportes por área.</summary>
    Public Function ConstruirResumenMandoConsulta8(detalleFiltrado As DataTable,
                                                   soportesKg As DataTable,
                                                   fechaDesde As Date?,
                                                   fechaHastaExclusiva As Date?,
                                                   zonas As ZonasPulgadasAsunto) As DataTable
        ' Produces 17 columns, in the order of TitulosColumnasResumenMandoConsulta8: the inch
        ' columns for the period, joined by area name to the support kg columns.
        If zonas Is Nothing Then zonas = New ZonasPulgadasAsunto()
        ' Per-area aggregation for the given range. Its TOTAL row is skipped below, and a new one
        ' is computed at the end.
        Dim agg = AgregarResumenProduccionPorArea(detalleFiltrado, fechaDesde, fechaHastaExclusiva, zonas)
        Dim dt As New DataTable()
        dt.Columns.Add("area", GetType(String))
        dt.Columns.Add("uniones", GetType(Integer))
        dt.Columns.Add("campo_total", GetType(Decimal))
        dt.Columns.Add("taller_total", GetType(Decimal))
        dt.Columns.Add("campo_punteado", GetType(Decimal))
        dt.Columns.Add("campo_soldado", GetType(Decimal))
        dt.Columns.Add("campo_soportes", GetType(Decimal))
        dt.Columns.Add("taller_punteado", GetType(Decimal))
        dt.Columns.Add("taller_soldado", GetType(Decimal))
        dt.Columns.Add("rosc_bridadas", GetType(Decimal))
        dt.Columns.Add("total_pulg_soldadas", GetType(Decimal))
        dt.Columns.Add("soportes", GetType(Integer))
        dt.Columns.Add("kg_despiece", GetType(Decimal))
        dt.Columns.Add("kg_punteado", GetType(Decimal))
        dt.Columns.Add("kg_soldado", GetType(Decimal))
        dt.Columns.Add("kg_pendiente", GetType(Decimal))
        dt.Columns.Add("soportes_pendientes", GetType(Integer))

        ' Support rows are keyed by trimmed area, ignoring case. A blank area becomes '(sin área)'
        ' to match the union grouping key, and the incoming TOTAL row is dropped so it is not
        ' summed twice. A repeated area keeps its last row.
        Dim kgMap As New Dictionary(Of String, DataRow)(StringComparer.OrdinalIgnoreCase)
        ' These rows must carry soportes, kg_despiece, kg_punteado, kg_soldado, kg_pendiente and
        ' soportes_pendientes, as CargarResumenSoportesKg returns, because IsNull and LeerDecimal
        ' need the column to exist.
        If soportesKg IsNot Nothing Then
            For Each kr As DataRow In soportesKg.Rows
                If kr Is Nothing Then Continue For
                Dim k = Convert.ToString(If(kr.IsNull("area"), "", kr("area")),
                                           System.Globalization.CultureInfo.InvariantCulture).Trim()
                If k.Length = 0 Then k = "(sin área)"
                If String.Equals(k, "TOTAL", StringComparison.OrdinalIgnoreCase) Then Continue For
                kgMap(k) = kr
            Next
        End If

        Dim areasUsadas As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In agg.Rows
            If r Is Nothing Then Continue For
            Dim area = Convert.ToString(If(r.IsNull("area"), "", r("area")),
                                         System.Globalization.CultureInfo.InvariantCulture).Trim()
            If String.Equals(area, "TOTAL", StringComparison.OrdinalIgnoreCase) Then Continue For
            areasUsadas.Add(area)
            Dim kr As DataRow = Nothing
            ' An area without support data gets zeros in the kg and support-count columns.
            kgMap.TryGetValue(area, kr)
            dt.Rows.Add(
                area,
                Convert.ToInt32(r("uniones"), System.Globalization.CultureInfo.InvariantCulture),
                LeerDecimal(r, "campo_total"),
                LeerDecimal(r, "taller_total"),
                LeerDecimal(r, "campo_punteado"),
                LeerDecimal(r, "campo_soldado"),
                LeerDecimal(r, "campo_soportes"),
                LeerDecimal(r, "taller_punteado"),
                LeerDecimal(r, "taller_soldado"),
                LeerDecimal(r, "rosc_bridadas"),
                LeerDecimal(r, "total_pulg_soldadas"),
                If(kr Is Nothing, 0, Convert.ToInt32(If(kr.IsNull("soportes"), 0, kr("soportes")),
                                                     System.Globalization.CultureInfo.InvariantCulture)),
                If(kr Is Nothing, 0D, LeerDecimal(kr, "kg_despiece")),
                If(kr Is Nothing, 0D, LeerDecimal(kr, "kg_punteado")),
                If(kr Is Nothing, 0D, LeerDecimal(kr, "kg_soldado")),
                If(kr Is Nothing, 0D, LeerDecimal(kr, "kg_pendiente")),
                If(kr Is Nothing, 0, Convert.ToInt32(If(kr.IsNull("soportes_pendientes"), 0, kr("soportes_pendientes")),
                                                     System.Globalization.CultureInfo.InvariantCulture)))
        Next

        ' Áreas solo con kg de soportes (sin uniones en el periodo / filtros).
        For Each kv In kgMap
            ' Areas that have only supports are appended after the union areas, in the support
            ' table's own order, with zero inch columns.
            If areasUsadas.Contains(kv.Key) Then Continue For
            Dim kr = kv.Value
            dt.Rows.Add(
                kv.Key,
                0, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D, 0D,
                Convert.ToInt32(If(kr.IsNull("soportes"), 0, kr("soportes")), System.Globalization.CultureInfo.InvariantCulture),
                LeerDecimal(kr, "kg_despiece"),
                LeerDecimal(kr, "kg_punteado"),
                LeerDecimal(kr, "kg_soldado"),
                LeerDecimal(kr, "kg_pendiente"),
                Convert.ToInt32(If(kr.IsNull("soportes_pendientes"), 0, kr("soportes_pendientes")), System.Globalization.CultureInfo.InvariantCulture))
        Next

        ' The total is recomputed over every row, including the support-only areas.
        If dt.Rows.Count > 0 Then AgregarFilaTotalNumerica(dt, "area")
        Return dt
    End Function

    ''' <summary>
    ''' Keeps one area's rows plus the TOTAL row, or returns a copy when no area is given. The kept
    ''' TOTAL still covers every area, and ConstruirResumenMandoConsulta8 drops it when it reads
    ''' this table.
    ''' </summary>
    Public Function FiltrarTablaResumenPorArea(dt As DataTable, codArea As String) As DataTable
        If dt Is Nothing Then Return New DataTable()
        If String.IsNullOrWhiteSpace(codArea) Then Return dt.Copy()

        ' codArea is compared as given, without the '(sin área)' translation, because the support
        ' tables themselves label blank areas '(sin área)'.
        Dim q = dt.AsEnumerable().Where(Function(r)
                                            Dim a = Convert.ToString(If(r.IsNull("area"), "", r("area")),
                                                                       System.Globalization.CultureInfo.InvariantCulture).Trim()
                                            Return String.Equals(a, codArea.Trim(), StringComparison.OrdinalIgnoreCase) OrElse
                                                   String.Equals(a, "TOTAL", StringComparison.OrdinalIgnoreCase)
                                        End Function)

        ' Same empty-result handling as the detail filters, keeping the schema.
        If q.Any() Then Return q.CopyToDataTable()
        Return dt.Clone()
    End Function

    ''' <summary>
    ''' Vista previa del mando consulta 8: Item1 es el detalle de uniones filtrado y limitado a las que
    ''' tienen actividad en el periodo, Item2 el resumen por área (pulgadas del periodo y kg de
    ''' soportes del área elegida) e Item3 la descripción de los filtros.
    ''' </summary>
    Public Function ConstruirVistaPreviaDuroTramoDesdeDetalle(detalle As DataTable, soportesKg As DataTable,
                                                              filtros As FiltrosMandoConsulta8,
                                                              zonas As ZonasPulgadasAsunto) As Tuple(Of DataTable, DataTable, String)
        ' The steps run in order: the flag filters, then the restriction to unions with activity
        ' in the period. Union counts and zone totals in the summary therefore cover only those
        ' unions. Support kg are narrowed by area only, not by date.
        If filtros Is Nothing Then filtros = New FiltrosMandoConsulta8()
        Dim detalleFiltrado = FiltrarDetallePorActividadEnRango(FiltrarDetalleMandoConsulta8(detalle, filtros, zonas),
                                                               filtros.FechaDesde, filtros.FechaHastaExclusiva)
        Dim soportesArea = FiltrarTablaResumenPorArea(soportesKg, filtros.CodArea)
        Dim resumen = ConstruirResumenMandoConsulta8(detalleFiltrado, soportesArea, filtros.FechaDesde, filtros.FechaHastaExclusiva, zonas)
        Return Tuple.Create(detalleFiltrado, resumen, DescripcionFiltrosMandoConsulta8(filtros, zonas))
    End Function

    ''' <summary>
    ''' Joins the active filters with ' | ' for display. The period end is shown inclusive, so
    ''' [01/03/2024, 01/04/2024) reads '01/03/2024 – 31/03/2024'.
    ''' </summary>
    Public Function DescripcionFiltrosMandoConsulta8(filtros As FiltrosMandoConsulta8, zonas As ZonasPulgadasAsunto) As String
        If filtros Is Nothing Then filtros = New FiltrosMandoConsulta8()
        If zonas Is Nothing Then zonas = New ZonasPulgadasAsunto()
        Dim partes As New List(Of String)()
        If filtros.FechaDesde.HasValue AndAlso filtros.FechaHastaExclusiva.HasValue Then
            partes.Add("Periodo uniones: " &
                         filtros.FechaDesde.Value.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " – " &
                         filtros.FechaHastaExclusiva.Value.AddDays(-1).ToString("dd/MM/yyyy",
                                                                                System.Globalization.CultureInfo.InvariantCulture))
        Else
            partes.Add("Periodo uniones: proyecto completo")
        End If
        ' Always shown, because ConstruirVistaPreviaDuroTramoDesdeDetalle narrows support kg by
        ' area only.
        partes.Add("Kg soportes: acumulado proyecto")
        partes.Add("Zona campo: " & zonas.CodZona1 & " | Zona taller: " & zonas.CodZona2)
        If Not String.IsNullOrWhiteSpace(filtros.CodArea) Then partes.Add("Área: " & filtros.CodArea)
        If filtros.IdTipoUnion > 0 Then partes.Add("Tipo unión id=" & filtros.IdTipoUnion.ToString(System.Globalization.CultureInfo.InvariantCulture))
        If filtros.IdMaterial > 0 Then partes.Add("Material id=" & filtros.IdMaterial.ToString(System.Globalization.CultureInfo.InvariantCulture))
        If Not String.IsNullOrWhiteSpace(filtros.SoloZona) Then
            partes.Add("Solo zona: " & filtros.SoloZona)
        End If
        If filtros.ExcluirCampo Then partes.Add("Sin zona campo (" & zonas.CodZona1 & ")")
        If filtros.ExcluirTaller Then partes.Add("Sin zona taller (" & zonas.CodZona2 & ")")
        If filtros.ExcluirSoldadas Then partes.Add("Sin uniones soldadas")
        If filtros.ExcluirPunteadas Then partes.Add("Sin uniones punteadas")
        If filtros.SoloPendientesSoldar Then partes.Add("Solo pendientes de soldar (punteadas sin soldar)")
        If filtros.ExcluirUnionesSoporte Then partes.Add("Sin uniones soporte (S%)")
        If filtros.SoloUnionesSoporte Then partes.Add("Solo uniones soporte (S%)")
        Select Case filtros.Metrica
            Case MetricaProduccion.Punteadas : partes.Add("Métrica: solo punteadas")
            Case MetricaProduccion.Soldadas : partes.Add("Métrica: solo soldadas")
            Case Else : partes.Add("Métrica: todas las uniones")
        End Select
        Return String.Join(" | ", partes)
    End Function

    ''' <summary>
    ''' The titles line up by position with the 17 columns of ConstruirResumenMandoConsulta8. The
    ''' zone codes are embedded so the headings follow the asunto's zone pair, defaulting to F and
    ''' S.
    ''' </summary>
    Public Function TitulosColumnasResumenMandoConsulta8(zonas As ZonasPulgadasAsunto) As String()
        If zonas Is Nothing Then zonas = New ZonasPulgadasAsunto()
        Dim z1 = zonas.CodZona1, z2 = zonas.CodZona2
        Return {
            "Área", "Uniones",
            "Tot. pulg. campo (" & z1 & ")",
            "Tot. pulg. tubería (" & z2 & ")",
            "Punt. no sold. " & z1,
            "Tub. soldada " & z1,
            "Soportes " & z1,
            "Punt. no sold. " & z2,
            "Tub. soldada " & z2,
            "Ros./brid.",
            "Pulg. soldadas",
            "Soportes",
            "Kg despiece", "Kg punteado", "Kg soldado", "Kg pendiente", "Sop. pend."
        }
    End Function

    ''' <summary>
    ''' Prepares detail for a breakdown table. Only type, material, area and metric are copied. The
    ''' filter on the breakdown dimension is cleared, so every material or type appears as its own
    ''' row, and support unions are kept.
    ''' </summary>
    Public Function FiltrarDetalleParaTablaProduccion(detalle As DataTable, filtros As FiltrosResumen,
                                                      desglose As DesgloseProduccionResumen) As DataTable
        Dim filtroTabla As New FiltrosResumen() With {
            .IdTipoUnion = filtros.IdTipoUnion,
            .IdMaterial = filtros.IdMaterial,
            .CodArea = filtros.CodArea,
            .Metrica = filtros.Metrica
        }
        If desglose = DesgloseProduccionResumen.Material Then filtroTabla.IdMaterial = -1
        If desglose = DesgloseProduccionResumen.TipoUnion Then filtroTabla.IdTipoUnion = -1
        Return FiltrarDetalleProduccion(detalle, filtroTabla, False)
    End Function

    ''' <summary>
    ''' 'Área' is returned for Ninguno as well, matching the default key of
    ''' ClaveAgrupacionProduccion.
    ''' </summary>
    Public Function TituloColumnaAgrupacionProduccion(desglose As DesgloseProduccionResumen) As String
        Select Case desglose
            Case DesgloseProduccionResumen.Material : Return "Material"
            Case DesgloseProduccionResumen.TipoUnion : Return "Tipo unión"
            Case Else : Return "Área"
        End Select
    End Function

    ''' <summary>
    ''' Fixed legend text shown next to the phase counts of SqlResumenSpools.
    ''' </summary>
    Public Function LeyendaSpoolsResumen() As String
        Return "Cada spool cuenta una sola vez en las 4 fases: Pendientes = sin ERECTED ni WELDED BOLT; Erected = erigido sin welded bolt; Welded bolt = soldadura F OK sin SUPPORTED; Supported = welded bolt y SUPPORTED cumplida. Total welded = Welded bolt + Supported (todos con welded bolt completado)."
    End Function

    ''' <summary>
    ''' Keeps unions with any activity in the half-open range: a punteado or soldado date inside it,
    ''' or for roscada/bridada unions an embridado or soldado date. Without a complete range the
    ''' whole table is copied, and empty input yields a table with no columns.
    ''' </summary>
    Public Function FiltrarDetallePorActividadEnRango(detalle As DataTable,
                                                      fechaDesde As Date?,
                                                      fechaHastaExclusiva As Date?) As DataTable
        If detalle Is Nothing OrElse detalle.Rows.Count = 0 Then Return New DataTable()
        If Not fechaDesde.HasValue OrElse Not fechaHastaExclusiva.HasValue Then Return detalle.Copy()
        ' The bounds are reduced to dates so stored times do not shift the comparison.
        Dim desde = fechaDesde.Value.Date
        Dim hasta = fechaHastaExclusiva.Value.Date

        Dim q = detalle.AsEnumerable().Where(Function(r)
                                                 Return FechaEnRango(r, "fecha_punteado", desde, hasta) OrElse
                                                        FechaEnRango(r, "fecha_soldado", desde, hasta) OrElse
                                                        FechaEnRangoEmbridadoRoscada(r, desde, hasta)
                                             End Function)

        If q.Any() Then Return q.CopyToDataTable()
        Return detalle.Clone()
    End Function

    ''' <summary>
    ''' Sums union detail into inch columns per area, or per material or union type, sorted by key
    ''' and ending with a TOTAL row. The zone 1 and zone 2 columns follow the zone pair given. Zone
    ''' totals ignore dates. The other columns use the half-open range, or the whole project when
    ''' fechaDesde is Nothing.
    ''' </summary>
    Public Function AgregarResumenProduccionPorArea(detalle As DataTable,
                                                     Optional fechaDesde As Date? = Nothing,
                                                     Optional fechaHastaExclusiva As Date? = Nothing,
                                                     Optional zonas As ZonasPulgadasAsunto = Nothing,
                                                     Optional desglose As DesgloseProduccionResumen = DesgloseProduccionResumen.Ninguno) As DataTable
        If zonas Is Nothing Then zonas = New ZonasPulgadasAsunto()
        Dim z1 = If(zonas.CodZona1, "F").Trim()
        Dim z2 = If(zonas.CodZona2, "S").Trim()

        Dim dt As New DataTable()
        dt.Columns.Add("area", GetType(String))
        dt.Columns.Add("uniones", GetType(Integer))
        dt.Columns.Add("campo_total", GetType(Decimal))
        dt.Columns.Add("taller_total", GetType(Decimal))
        dt.Columns.Add("campo_punteado", GetType(Decimal))
        dt.Columns.Add("campo_soldado", GetType(Decimal))
        dt.Columns.Add("campo_soportes", GetType(Decimal))
        dt.Columns.Add("taller_punteado", GetType(Decimal))
        dt.Columns.Add("taller_soldado", GetType(Decimal))
        dt.Columns.Add("rosc_bridadas", GetType(Decimal))
        dt.Columns.Add("total_pulg_soldadas", GetType(Decimal))

        ' Empty input gives the schema without a TOTAL row.
        If detalle Is Nothing OrElse detalle.Rows.Count = 0 Then Return dt

        ' Índices del array interno:
        '  0 = uniones con actividad en el periodo
        '  1 = campo_total
        '  2 = taller_total (sin soportes)
        '  3 = campo_punteado
        '  4 = campo_soldado (sin soportes)
        '  5 = campo_soportes
        '  6 = taller_punteado
        '  7 = taller_soldado (sin soportes)
        '  8 = rosc_bridadas
        '  9 = total_pulg_soldadas
        Dim agg As New Dictionary(Of String, Decimal())(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In detalle.Rows
            If r Is Nothing Then Continue For
            Dim area = ClaveAgrupacionProduccion(r, desglose)
            If Not agg.ContainsKey(area) Then agg(area) = New Decimal(9) {}

            ' Support unions are measured with 'pulgadas sop' and the others with 'pulgadas sin
            ' sop'. The roscada measure is zero unless the row is roscada/bridada.
            Dim pulgadasU = PulgadasFilaProduccion(r)
            Dim pulgadasRoscadaU = PulgadasRoscadaBridad(r)
            Dim esSp = EsUnionSoporte(r)
            Dim esRoscada = EsUnionRoscadaBridad(r)
            Dim zona = Convert.ToString(If(r.IsNull("zona_trabajo"), "", r("zona_trabajo")),
                                       System.Globalization.CultureInfo.InvariantCulture).Trim()
            Dim esZ1 As Boolean = ZonaCoincide(zona, z1)
            Dim esZ2 As Boolean = ZonaCoincide(zona, z2)
            Dim fP = FechaValida(r, "fecha_punteado")
            Dim fS = FechaValida(r, "fecha_soldado")
            ' Punteadas: no soldadas, fuera de embridado roscado
            Dim esPunteada = fP AndAlso Not fS AndAlso Not esRoscada

            ' Totales por zona (todas las uniones, sin filtro de fechas)
            If esZ1 Then agg(area)(1) += pulgadasU
            ' The zone 1 total includes support unions, while the zone 2 total leaves them out.
            If esZ2 AndAlso Not esSp Then agg(area)(2) += pulgadasU

            Dim punteadoEnRango As Boolean = False
            Dim soldadoEnRango As Boolean = False
            Dim embridadoRoscadaEnRango As Boolean = False
            ' Without a start date the in-range flags stay False, and every check below uses its
            ' no-range alternative instead. With a start date, fechaHastaExclusiva must also be
            ' set, because its Value is read.
            If fechaDesde.HasValue Then
                punteadoEnRango = FechaEnRango(r, "fecha_punteado", fechaDesde.Value, fechaHastaExclusiva.Value)
                soldadoEnRango = FechaEnRango(r, "fecha_soldado", fechaDesde.Value, fechaHastaExclusiva.Value)
                embridadoRoscadaEnRango = FechaEnRangoEmbridadoRoscada(r, fechaDesde.Value, fechaHastaExclusiva.Value)
            End If

            ' A union counts once if it had any activity in the range; with no range, every union
            ' counts.
            If Not fechaDesde.HasValue OrElse punteadoEnRango OrElse soldadoEnRango OrElse embridadoRoscadaEnRango Then agg(area)(0) += 1

            ' Example, zone 1 = F, range March: a 4-inch F union that is not a support, punteada
            ' 03/03 and unwelded, adds 1 union and 4 each to campo_total and campo_punteado. If it
            ' was welded 10/03 instead, it adds 4 to campo_total, campo_soldado and
            ' total_pulg_soldadas.
            Dim punteadasEnRango As Boolean = esPunteada AndAlso (Not fechaDesde.HasValue OrElse punteadoEnRango)
            ' Roscada/bridada unions never count as soldadas. Among the period columns, their
            ' inches go only to rosc_bridadas.
            Dim soldadasEnRango As Boolean = fS AndAlso Not esRoscada AndAlso (Not fechaDesde.HasValue OrElse soldadoEnRango)
            Dim embridadoRoscadaAplica As Boolean = AplicaEmbridadoRoscada(r, fechaDesde, fechaHastaExclusiva)

            If punteadasEnRango AndAlso esZ1 Then agg(area)(3) += pulgadasU
            If soldadasEnRango AndAlso esZ1 AndAlso Not esSp Then agg(area)(4) += pulgadasU
            ' With no range, every zone 1 support union counts here, welded or not. With a range,
            ' only those welded inside it count.
            If esZ1 AndAlso esSp AndAlso (Not fechaDesde.HasValue OrElse soldadoEnRango) Then agg(area)(5) += pulgadasU
            If punteadasEnRango AndAlso esZ2 Then agg(area)(6) += pulgadasU
            If soldadasEnRango AndAlso esZ2 AndAlso Not esSp Then agg(area)(7) += pulgadasU
            If embridadoRoscadaAplica Then agg(area)(8) += pulgadasRoscadaU
            ' total_pulg_soldadas spans both zones and includes support unions, measured with
            ' 'pulgadas sop'.
            If soldadasEnRango Then agg(area)(9) += pulgadasU
        Next

        ' Grand totals are accumulated while the sorted rows are written, so the TOTAL row is
        ' built here and not by AgregarFilaTotalNumerica.
        Dim tUniones As Integer = 0
        Dim tC1T, tC2T, tC1P, tC1S, tC1Sp, tC2P, tC2S, tRoscB, tTotSold As Decimal
        For Each kv In agg.OrderBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)
            Dim a = kv.Value
            dt.Rows.Add(kv.Key,
                        Convert.ToInt32(a(0)), a(1), a(2), a(3), a(4), a(5), a(6), a(7), a(8), a(9))
            tUniones += Convert.ToInt32(a(0))
            tC1T += a(1) : tC2T += a(2) : tC1P += a(3) : tC1S += a(4) : tC1Sp += a(5) : tC2P += a(6) : tC2S += a(7) : tRoscB += a(8) : tTotSold += a(9)
        Next

        dt.Rows.Add("TOTAL", tUniones, tC1T, tC2T, tC1P, tC1S, tC1Sp, tC2P, tC2S, tRoscB, tTotSold)
        Return dt
    End Function

    ''' <summary>
    ''' True only for a valid date whose day falls in [desde, hastaExclusiva). Placeholder dates
    ''' rejected by FechaValida never match.
    ''' </summary>
    Private Function FechaEnRango(r As DataRow, col As String, desde As Date, hastaExclusiva As Date) As Boolean
        If Not FechaValida(r, col) Then Return False
        Dim f = Convert.ToDateTime(r(col), System.Globalization.CultureInfo.InvariantCulture).Date
        Return f >= desde AndAlso f < hastaExclusiva
    End Function

    ''' <summary>
    ''' Counts unions and whole inches per area and zone pair, sorted by 'area|zone'. Blank areas
    ''' become '(sin área)' and blank zones '?'.
    ''' </summary>
    Public Function AgregarResumenUnionesPorAreaZona(detalle As DataTable) As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("area", GetType(String))
        dt.Columns.Add("zona", GetType(String))
        dt.Columns.Add("uniones", GetType(Integer))
        dt.Columns.Add("pulgadas", GetType(Decimal))

        If detalle Is Nothing OrElse detalle.Rows.Count = 0 Then Return dt

        Dim agg As New Dictionary(Of String, Integer())(StringComparer.OrdinalIgnoreCase)
        For Each r As DataRow In detalle.Rows
            If r Is Nothing Then Continue For
            Dim area As String = Convert.ToString(If(r.IsNull("area"), "", r("area")), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If area.Length = 0 Then area = "(sin área)"
            Dim zona As String = Convert.ToString(If(r.IsNull("zona_trabajo"), "", r("zona_trabajo")), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If zona.Length = 0 Then zona = "?"
            Dim clave As String = area & "|" & zona

            If Not agg.ContainsKey(clave) Then
                agg(clave) = New Integer(1) {}
            End If

            agg(clave)(0) += 1
            ' Each union's 'pulgadas sin sop' is rounded to a whole number before it is added,
            ' with halves away from zero. So 2.5 adds 3 and 1.4 adds 1, and the total can differ
            ' from rounding the sum.
            agg(clave)(1) += CInt(Math.Round(LeerDecimal(r, "pulgadas sin sop"), MidpointRounding.AwayFromZero))
        Next

        For Each kv In agg.OrderBy(Function(x) x.Key, StringComparer.OrdinalIgnoreCase)
            ' The combined key is split back on '|' into area and zone.
            Dim partes = kv.Key.Split("|"c)
            dt.Rows.Add(partes(0), partes(1), kv.Value(0), kv.Value(1))
        Next

        Return dt
    End Function

    Public Function CargarCatalogosFiltro(idAsunto As Integer) As Tuple(Of DataTable, DataTable, DataTable)
        Dim tipos As New DataTable()
        Dim mats As New DataTable()
        Dim areas As New DataTable()
        Dim idGrupo = ObtenerIdGrupoTu(idAsunto)
        Dim joinTu = If(idGrupo.HasValue,
            " AND tu.id_grupo_tu = @g ", "")
        Dim joinMat = If(idGrupo.HasValue,
            " AND m.id_grupo_tu = @g ", "")
        ' For areas the group condition sits inside a LEFT JOIN. A location of another group
        ' becomes null and the area falls back to the unit code or '(sin área)', so the union is
        ' not dropped.
        Dim joinUbi = If(idGrupo.HasValue,
            " AND (g.zona_trabajo IS NULL OR ub.id_grupo_tu = @g) ", "")
        ' There is no Catch: a failing query propagates, and catalogues already filled are
        ' discarded with it.
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            ' Inner joins leave out unions whose characteristics or type are missing, so those
            ' never add a type here.
            Using da As New MySqlDataAdapter(
                "SELECT DISTINCT tu.id_tipo_union, tu.tipo_union " &
                "FROM gstpr_wm_uniones u " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
                "AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
                "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union " &
                "AND g.f_eliminar IS NULL " &
                "INNER JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union" & joinTu &
                " WHERE u.f_eliminar IS NULL ORDER BY tu.tipo_union", conn.conexion)
                da.SelectCommand.Parameters.AddWithValue("@a", idAsunto)
                If idGrupo.HasValue Then da.SelectCommand.Parameters.AddWithValue("@g", idGrupo.Value)
                da.Fill(tipos)
            End Using
            Using da As New MySqlDataAdapter(
                "SELECT DISTINCT me.id_materiales_porcentaje_end AS id_material, me.material " &
                "FROM gstpr_wm_uniones u " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
                "AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
                "INNER JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union " &
                "AND g.f_eliminar IS NULL " &
                "INNER JOIN gstpr_iso_material m ON m.id_material = g.material" & joinMat &
                " INNER JOIN gstpr_iso_materiales_end me ON me.id_materiales_porcentaje_end = m.id_material_end " &
                "WHERE u.f_eliminar IS NULL ORDER BY me.material", conn.conexion)
                da.SelectCommand.Parameters.AddWithValue("@a", idAsunto)
                If idGrupo.HasValue Then da.SelectCommand.Parameters.AddWithValue("@g", idGrupo.Value)
                da.Fill(mats)
            End Using
            ' COALESCE yields '(sin área)' for unions with neither unit nor location, the label
            ' that FiltrarDetalleProduccion maps back to the detail's empty area.
            Using da As New MySqlDataAdapter(
                "SELECT DISTINCT COALESCE(ru.cod_unidad, ub.cod_ubicacion, '(sin área)') AS area " &
                "FROM gstpr_wm_uniones u " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
                "AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
                "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union " &
                "AND g.f_eliminar IS NULL " &
                "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo" & joinUbi &
                " LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad " &
                "LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL " &
                "WHERE u.f_eliminar IS NULL ORDER BY area", conn.conexion)
                da.SelectCommand.Parameters.AddWithValue("@a", idAsunto)
                If idGrupo.HasValue Then da.SelectCommand.Parameters.AddWithValue("@g", idGrupo.Value)
                da.Fill(areas)
            End Using
        Finally
            conn.CerrarConexion()
        End Try
        Return Tuple.Create(tipos, mats, areas)
    End Function

    ''' <summary>
    ''' Spool phase counts per area from SqlResumenSpools, with a TOTAL row appended. Errors
    ''' propagate after the connection is closed.
    ''' </summary>
    Public Function CargarResumenSpoolsPorArea(idAsunto As Integer) As DataTable
        Dim dt As New DataTable()
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(SqlResumenSpools(), conn.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", idAsunto)
                cmd.CommandTimeout = 180
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            AgregarFilaTotalNumerica(dt, "area")
        Finally
            conn.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Support counts and kilograms per area from SqlResumenSoportesKg, plus a TOTAL row.
    ''' ConstruirResumenMandoConsulta8 reads these columns and skips that TOTAL row.
    ''' </summary>
    Public Function CargarResumenSoportesKg(idAsunto As Integer) As DataTable
        Dim dt As New DataTable()
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(SqlResumenSoportesKg(), conn.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", idAsunto)
                cmd.CommandTimeout = 120
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            AgregarFilaTotalNumerica(dt, "area")
        Finally
            conn.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Counts per area of how each union's stored weld date compares with the asunto's latest WDUMP
    ''' file, plus a TOTAL row.
    ''' </summary>
    Public Function CargarResumenWdumpDiff(idAsunto As Integer) As DataTable
        Dim dt As New DataTable()
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            ' The asunto's own WDUMP tables, named as in its sibling queries (Form_DodoMilenium.WdumpSoldadoYResumenAreas):
            ' "AB-12 / X" gives DodoM_import_ab_12_x_wdump_ids and DodoM_import_ab_12_x_wdump_csv.
            Dim sufijo As String
            ' The asunto's name is needed to build the import table names before the summary query
            ' can run.
            Using cmdAsunto As New MySqlCommand("SELECT asunto FROM asuntos WHERE id_asunto = @id_asunto LIMIT 1;", conn.conexion)
                cmdAsunto.Parameters.AddWithValue("@id_asunto", idAsunto)
                sufijo = System.Text.RegularExpressions.Regex.Replace(Convert.ToString(cmdAsunto.ExecuteScalar()), "[^a-zA-Z0-9]+", "_").Trim("_"c).ToLowerInvariant()
            End Using
            Using cmd As New MySqlCommand(SqlResumenWdumpDiffPorArea(sufijo), conn.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", idAsunto)
                cmd.CommandTimeout = 180
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            ' The TOTAL row is added only on success.
            AgregarFilaTotalNumerica(dt, "area")
        Catch
            ' Si la consulta falla, se devuelve una tabla con una fila indicativa sin romper el informe.
            dt = New DataTable()
            ' The fallback has the same columns as the SQL result and no TOTAL row.
            dt.Columns.Add("area", GetType(String))
            dt.Columns.Add("coherente", GetType(Integer))
            dt.Columns.Add("bd_sin_soldado", GetType(Integer))
            dt.Columns.Add("wdump_sin_weld", GetType(Integer))
            dt.Columns.Add("fecha_distinta", GetType(Integer))
            dt.Columns.Add("total", GetType(Integer))
            dt.Rows.Add("(consulta no disponible)", 0, 0, 0, 0, 0)
        Finally
            conn.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Appends a TOTAL row summing every Integer, Long and Decimal column, and puts DBNull in the
    ''' others. The label always goes into the first column; colEtiqueta is only checked to exist.
    ''' Every present row is summed, so the table must not already hold a TOTAL row, and an empty
    ''' table is left as it is.
    ''' </summary>
    Public Sub AgregarFilaTotalNumerica(dt As DataTable, colEtiqueta As String)
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains(colEtiqueta) Then Return
        Dim obj(dt.Columns.Count - 1) As Object
        obj(0) = "TOTAL"
        For i As Integer = 1 To dt.Columns.Count - 1
            If dt.Columns(i).DataType Is GetType(Integer) OrElse dt.Columns(i).DataType Is GetType(Long) Then
                Dim sum As Long = 0
                For Each r As DataRow In dt.Rows
                    If Not r.IsNull(i) Then sum += Convert.ToInt64(r(i), System.Globalization.CultureInfo.InvariantCulture)
                Next
                ' Integer columns are summed as Long and narrowed back, and CInt throws
                ' OverflowException if the total exceeds Int32.
                obj(i) = If(dt.Columns(i).DataType Is GetType(Integer), CInt(sum), sum)
            ElseIf dt.Columns(i).DataType Is GetType(Decimal) Then
                Dim sum As Decimal = 0D
                For Each r As DataRow In dt.Rows
                    If Not r.IsNull(i) Then sum += Convert.ToDecimal(r(i), System.Globalization.CultureInfo.InvariantCulture)
                Next
                obj(i) = sum
            Else
                obj(i) = DBNull.Value
            End If
        Next
        dt.Rows.Add(obj)
    End Sub

    ''' <summary>
    ''' Builds chart rows with zone 1 inches, zone 2 inches and welded support kg per period. Each
    ''' union is placed on one activity date from FechaActividadParaGrafico, and each support on its
    ''' weld date. Labels are calendar periods from EtiquetaPeriodo, or positional slots such as
    ''' 'Sem. 1' when a slot list and a full range are given. Two ranges charted with the same slot
    ''' list therefore produce rows with the same labels.
    ''' </summary>
    Public Function ConstruirSeriesGrafico(detalleUniones As DataTable,
                                           soportes As DataTable,
                                           filtros As FiltrosResumen,
                                           diaInicioSemana As DayOfWeek,
                                           Optional zonas As ZonasPulgadasAsunto = Nothing,
                                           Optional rango As Tuple(Of Date?, Date?) = Nothing,
                                           Optional slotsComparacion As IList(Of String) = Nothing) As DataTable
        If zonas Is Nothing Then zonas = New ZonasPulgadasAsunto()
        Dim z1 = If(zonas.CodZona1, "F").Trim()
        Dim z2 = If(zonas.CodZona2, "S").Trim()

        Dim dt As New DataTable()
        dt.Columns.Add("periodo", GetType(String))
        dt.Columns.Add("pulgadas_f", GetType(Decimal))
        dt.Columns.Add("pulgadas_s", GetType(Decimal))
        dt.Columns.Add("kg_soportes", GetType(Decimal))

        Dim agg As New Dictionary(Of String, Decimal())(StringComparer.Ordinal)
        Dim desdeG As Date? = Nothing
        Dim hastaG As Date? = Nothing
        If rango IsNot Nothing AndAlso rango.Item1.HasValue AndAlso rango.Item2.HasValue Then
            desdeG = rango.Item1.Value.Date
            hastaG = rango.Item2.Value.Date
        End If

        ' Slot mode needs a non-empty slot list and a complete range. Otherwise calendar labels
        ' are used, even when slots were passed.
        Dim slotsComp = slotsComparacion IsNot Nothing AndAlso slotsComparacion.Count > 0 AndAlso
                        desdeG.HasValue AndAlso hastaG.HasValue
        ' Every slot is seeded with zeros, so empty slots still produce a row, in slot order.
        If slotsComp Then
            For Each lab In slotsComparacion
                If Not agg.ContainsKey(lab) Then agg(lab) = New Decimal(2) {}
            Next
        End If

        If detalleUniones IsNot Nothing Then
            For Each r As DataRow In detalleUniones.Rows
                If r Is Nothing Then Continue For
                ' With a range, only an activity date inside it is used; without one, the first
                ' available date is taken.
                Dim fecha = FechaActividadParaGrafico(r, desdeG, hastaG)
                If Not fecha.HasValue Then Continue For

                Dim periodo As String
                If slotsComp Then
                    Dim idxSlot = IndiceSlotEnRango(fecha.Value, desdeG.Value, hastaG.Value, filtros.Granularidad, diaInicioSemana)
                    ' Dates beyond the last slot are dropped. This happens when the range holds
                    ' more periods than the slot list.
                    If Not idxSlot.HasValue OrElse idxSlot.Value < 0 OrElse idxSlot.Value >= slotsComparacion.Count Then Continue For
                    periodo = slotsComparacion(idxSlot.Value)
                Else
                    periodo = EtiquetaPeriodo(fecha.Value, filtros.Granularidad, diaInicioSemana)
                End If

                If Not agg.ContainsKey(periodo) Then agg(periodo) = New Decimal(2) {}

                Dim zona As String = Convert.ToString(If(r.IsNull("zona_trabajo"), "", r("zona_trabajo")), System.Globalization.CultureInfo.InvariantCulture).Trim()
                ' Both branches read 'pulgadas sin sop', because PulgadasRoscadaBridad returns
                ' that column for roscada/bridada rows. Support unions are charted with 'pulgadas
                ' sin sop' too.
                Dim pulg As Decimal = If(EsUnionRoscadaBridad(r), PulgadasRoscadaBridad(r), LeerDecimal(r, "pulgadas sin sop"))

                ' A union adds inches only to the zone it matches. Unions in other zones still
                ' create their period row, with zeros.
                If ZonaCoincide(zona, z1) Then agg(periodo)(0) += pulg
                If ZonaCoincide(zona, z2) Then agg(periodo)(1) += pulg
            Next
        End If

        ' Support kg are added only when the table has kg_soldado and fecha_soldado, as
        ' CargarDetalleSoportesGrafico provides. Supports without a weld date are skipped.
        If soportes IsNot Nothing AndAlso soportes.Columns.Contains("kg_soldado") AndAlso soportes.Columns.Contains("fecha_soldado") Then
            For Each r As DataRow In soportes.Rows
                If r Is Nothing OrElse r.IsNull("fecha_soldado") Then Continue For
                Dim fS = Convert.ToDateTime(r("fecha_soldado"), System.Globalization.CultureInfo.InvariantCulture).Date
                If desdeG.HasValue AndAlso hastaG.HasValue AndAlso (fS < desdeG.Value OrElse fS >= hastaG.Value) Then Continue For
                Dim periodo As String
                If slotsComp AndAlso desdeG.HasValue AndAlso hastaG.HasValue Then
                    Dim idxSlot = IndiceSlotEnRango(fS, desdeG.Value, hastaG.Value, filtros.Granularidad, diaInicioSemana)
                    If Not idxSlot.HasValue OrElse idxSlot.Value < 0 OrElse idxSlot.Value >= slotsComparacion.Count Then Continue For
                    periodo = slotsComparacion(idxSlot.Value)
                Else
                    periodo = EtiquetaPeriodo(fS, filtros.Granularidad, diaInicioSemana)
                End If
                If Not agg.ContainsKey(periodo) Then agg(periodo) = New Decimal(2) {}
                agg(periodo)(2) += LeerDecimal(r, "kg_soldado")
            Next
        End If

        If slotsComp Then
            For Each lab In slotsComparacion
                Dim v = agg(lab)
                dt.Rows.Add(lab, v(0), v(1), v(2))
            Next
        Else
            ' Without comparison slots, rows are ordered by date: the parts of a dd/MM/yyyy,
            ' MM/yyyy or S<n>-yyyy label are compared from the year down, padded to one width.
            For Each kv In agg.OrderBy(Function(x) String.Join("/", x.Key.Split("/"c, "-"c).Reverse().Select(Function(p) p.PadLeft(4))), StringComparer.Ordinal)
                ' Example: '05/03/2024' sorts as '2024/  03/  05', and 'S3-2024' as '2024/  S3'.
                ' The latter comes before '2024/ S10', because the extra padding space sorts
                ' before letters.
                dt.Rows.Add(kv.Key, kv.Value(0), kv.Value(1), kv.Value(2))
            Next
        End If
        Return dt
    End Function

    ''' <summary>Genera la ordenación cronológica de slots para un grupo de barras comparadas.</summary>
    Public Function GenerarSlotsComparacionUnificados(rangoA As Tuple(Of Date?, Date?),
                                                     rangoB As Tuple(Of Date?, Date?),
                                                     gran As GranularidadGrafico,
                                                     diaInicioSemana As DayOfWeek) As List(Of String)
        ' The slot count is the larger of the two ranges' counts. With day slots, comparing March
        ' 2024 (31 days) with February 2024 (29 days) gives 31 labels.
        Dim maxSlots As Integer = 0
        If rangoA IsNot Nothing AndAlso rangoA.Item1.HasValue AndAlso rangoA.Item2.HasValue Then
            maxSlots = Math.Max(maxSlots, ContarSlotsEnRango(rangoA.Item1.Value, rangoA.Item2.Value, gran, diaInicioSemana))
        End If
        If rangoB IsNot Nothing AndAlso rangoB.Item1.HasValue AndAlso rangoB.Item2.HasValue Then
            maxSlots = Math.Max(maxSlots, ContarSlotsEnRango(rangoB.Item1.Value, rangoB.Item2.Value, gran, diaInicioSemana))
        End If
        Dim lista As New List(Of String)()
        ' At least one label is produced, even when neither range is complete.
        For i = 0 To Math.Max(0, maxSlots - 1)
            lista.Add(EtiquetaSlotComparacion(i, gran, diaInicioSemana))
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Counts the periods a half-open range touches: days for Dia, calendar months for Mes. For
    ''' Semana it counts week starts from the week holding desde to the week holding the last day.
    ''' With a Saturday start, [01/03/2024, 01/04/2024) spans the weeks starting 24/02 and 30/03, 35
    ''' days apart, giving 6. Empty or reversed ranges give 0.
    ''' </summary>
    Public Function ContarSlotsEnRango(desde As Date, hastaExclusiva As Date, gran As GranularidadGrafico,
                                      diaInicioSemana As DayOfWeek) As Integer
        If hastaExclusiva <= desde Then Return 0
        Select Case gran
            Case GranularidadGrafico.Dia
                Return CInt((hastaExclusiva - desde).TotalDays)
            Case GranularidadGrafico.Semana
                Dim inicioDesde = InicioSemanaConteniendo(desde, diaInicioSemana)
                Dim inicioHasta = InicioSemanaConteniendo(hastaExclusiva.AddDays(-1), diaInicioSemana)
                Return Math.Max(1, CInt((inicioHasta - inicioDesde).TotalDays / 7) + 1)
            Case Else
                Dim inicioMesDesde As New Date(desde.Year, desde.Month, 1)
                Dim ultimoDia = hastaExclusiva.AddDays(-1)
                Dim inicioMesHasta As New Date(ultimoDia.Year, ultimoDia.Month, 1)
                Return Math.Max(1, (inicioMesHasta.Year - inicioMesDesde.Year) * 12 +
                                  inicioMesHasta.Month - inicioMesDesde.Month + 1)
        End Select
    End Function

    ''' <summary>
    ''' Same week-start arithmetic as CalcularSemanaConteniendo, returning only the start day.
    ''' </summary>
    Private Function InicioSemanaConteniendo(fecha As Date, diaInicioSemana As DayOfWeek) As Date
        Dim d = fecha.Date
        Dim diff = (7 + (CInt(d.DayOfWeek) - CInt(diaInicioSemana))) Mod 7
        Return d.AddDays(-diff)
    End Function

    ''' <summary>
    ''' Slot labels are positional. Day labels name the weekday counted from the configured first
    ''' weekday, not from the range's actual dates; index 0 with a Saturday start gives 'Sáb · D1'.
    ''' Weeks give 'Sem. n' and months 'M+n', both one-based.
    ''' </summary>
    Private Function EtiquetaSlotComparacion(indice As Integer, gran As GranularidadGrafico,
                                            diaInicioSemana As DayOfWeek) As String
        Select Case gran
            Case GranularidadGrafico.Dia
                Return NombreDiaSemanaCorto(CType((CInt(diaInicioSemana) + indice) Mod 7, DayOfWeek)) &
                       " · D" & (indice + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Case GranularidadGrafico.Semana
                Return "Sem. " & (indice + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
            Case Else
                Return "M+" & (indice + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' Zero-based slot of a date, computed the same way as in ContarSlotsEnRango. In the March
    ''' example there, 10/03/2024 lies in the week starting 09/03, 14 days after 24/02, so its index
    ''' is 2 ('Sem. 3'). Dates outside the range give Nothing.
    ''' </summary>
    Private Function IndiceSlotEnRango(fecha As Date, desde As Date, hastaExclusiva As Date,
                                      gran As GranularidadGrafico, diaInicioSemana As DayOfWeek) As Integer?
        If fecha < desde OrElse fecha >= hastaExclusiva Then Return Nothing
        Select Case gran
            Case GranularidadGrafico.Dia
                Return CInt((fecha - desde).TotalDays)
            Case GranularidadGrafico.Semana
                Dim inicioDesde = InicioSemanaConteniendo(desde, diaInicioSemana)
                Dim inicioF = InicioSemanaConteniendo(fecha, diaInicioSemana)
                Return CInt((inicioF - inicioDesde).TotalDays / 7)
            Case Else
                Dim inicioMesDesde As New Date(desde.Year, desde.Month, 1)
                Dim inicioMesF As New Date(fecha.Year, fecha.Month, 1)
                Return (inicioMesF.Year - inicioMesDesde.Year) * 12 + inicioMesF.Month - inicioMesDesde.Month
        End Select
    End Function

    ''' <summary>
    ''' Spanish three-letter weekday abbreviations, with Sunday as the fallback case.
    ''' </summary>
    Private Function NombreDiaSemanaCorto(d As DayOfWeek) As String
        Select Case d
            Case DayOfWeek.Monday : Return "Lun"
            Case DayOfWeek.Tuesday : Return "Mar"
            Case DayOfWeek.Wednesday : Return "Mié"
            Case DayOfWeek.Thursday : Return "Jue"
            Case DayOfWeek.Friday : Return "Vie"
            Case DayOfWeek.Saturday : Return "Sáb"
            Case Else : Return "Dom"
        End Select
    End Function

    ''' <summary>
    ''' Picks the one date that places a union on the chart. Roscada/bridada unions try
    ''' fecha_embridado, then fecha_soldado; other unions try fecha_soldado, then fecha_punteado.
    ''' With a range the first date inside it wins, without one the first valid date wins. A union
    ''' punteada 28/02 and welded 05/03 lands on 05/03 for a March range and on 28/02 for a February
    ''' range.
    ''' </summary>
    Private Function FechaActividadParaGrafico(r As DataRow, desde As Date?, hastaExclusiva As Date?) As Date?
        If r Is Nothing Then Return Nothing
        If desde.HasValue AndAlso hastaExclusiva.HasValue Then
            If EsUnionRoscadaBridad(r) Then
                If FechaValida(r, "fecha_embridado") Then
                    Dim f = Convert.ToDateTime(r("fecha_embridado"), Globalization.CultureInfo.InvariantCulture).Date
                    If f >= desde.Value AndAlso f < hastaExclusiva.Value Then Return f
                End If
                If FechaValida(r, "fecha_soldado") Then
                    Dim f = Convert.ToDateTime(r("fecha_soldado"), Globalization.CultureInfo.InvariantCulture).Date
                    If f >= desde.Value AndAlso f < hastaExclusiva.Value Then Return f
                End If
                Return Nothing
            End If
            If FechaValida(r, "fecha_soldado") Then
                Dim f = Convert.ToDateTime(r("fecha_soldado"), Globalization.CultureInfo.InvariantCulture).Date
                If f >= desde.Value AndAlso f < hastaExclusiva.Value Then Return f
            End If
            If FechaValida(r, "fecha_punteado") Then
                Dim f = Convert.ToDateTime(r("fecha_punteado"), Globalization.CultureInfo.InvariantCulture).Date
                If f >= desde.Value AndAlso f < hastaExclusiva.Value Then Return f
            End If
            Return Nothing
        End If
        If EsUnionRoscadaBridad(r) Then
            If FechaValida(r, "fecha_embridado") Then
                Return Convert.ToDateTime(r("fecha_embridado"), Globalization.CultureInfo.InvariantCulture).Date
            End If
            If FechaValida(r, "fecha_soldado") Then
                Return Convert.ToDateTime(r("fecha_soldado"), Globalization.CultureInfo.InvariantCulture).Date
            End If
            Return Nothing
        End If
        If FechaValida(r, "fecha_soldado") Then
            Return Convert.ToDateTime(r("fecha_soldado"), Globalization.CultureInfo.InvariantCulture).Date
        End If
        If FechaValida(r, "fecha_punteado") Then
            Return Convert.ToDateTime(r("fecha_punteado"), Globalization.CultureInfo.InvariantCulture).Date
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Loads the asunto's non-deleted supports with area, total piece weight, weight split into
    ''' punteado, soldado and pending, and the two stage dates, grouped per support and date pair.
    ''' kg_pendiente is the whole weight when no weld record exists, and 0 otherwise.
    ''' AgregarResumenSoportesKgEnRango and ConstruirSeriesGrafico read this table.
    ''' </summary>
    Public Function CargarDetalleSoportesGrafico(idAsunto As Integer) As DataTable
        Dim dt As New DataTable()
        Dim conn As New Conexion(Nothing)
        Try
            If Not conn.IsOpen() Then conn.AbrirConexion(True)
            Using cmd As New MySqlCommand(
                "SELECT s.id_soporte, " &
                "COALESCE(ru.cod_unidad, '(sin área)') AS area, " &
                "IFNULL(SUM(d.peso), 0) AS kg_despiece, " &
                "IFNULL(SUM(CASE WHEN fp.id_soporte_fechas_datos IS NOT NULL THEN d.peso ELSE 0 END), 0) AS kg_punteado, " &
                "IFNULL(SUM(CASE WHEN fs.id_soporte_fechas_datos IS NOT NULL THEN d.peso ELSE 0 END), 0) AS kg_soldado, " &
                "IFNULL(SUM(CASE WHEN fs.id_soporte_fechas_datos IS NULL THEN d.peso ELSE 0 END), 0) AS kg_pendiente, " &
                "fp.f_etapa AS fecha_punteado, " &
                "fs.f_etapa AS fecha_soldado " &
                "FROM DodoM_soportes s " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = s.id_isometrico " &
                "AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
                "LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad " &
                "LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL " &
                "LEFT JOIN DodoM_soportes_despiece d ON d.id_soporte = s.id_soporte AND d.f_eliminar IS NULL " &
                "LEFT JOIN DodoM_soportes_fechas_datos fp ON fp.id_soporte = s.id_soporte AND fp.f_eliminar IS NULL AND fp.id_soporte_fechas = 4 " &
                "LEFT JOIN DodoM_soportes_fechas_datos fs ON fs.id_soporte = s.id_soporte AND fs.f_eliminar IS NULL AND fs.id_soporte_fechas = 5 " &
                "WHERE s.f_eliminar IS NULL " &
                "GROUP BY s.id_soporte, area, fp.f_etapa, fs.f_etapa", conn.conexion)
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            conn.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Calendar label for a date: dd/MM/yyyy for days, MM/yyyy for months, and
    ''' 'S&lt;week&gt;-&lt;year&gt;' for weeks.
    ''' </summary>
    Private Function EtiquetaPeriodo(fecha As Date, gran As GranularidadGrafico, diaInicio As DayOfWeek) As String
        Select Case gran
            Case GranularidadGrafico.Dia
                Return fecha.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Case GranularidadGrafico.Mes
                Return fecha.ToString("MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
            Case Else
                Dim ini = CalcularRangoSemanaNumero(fecha.Year,
                    NumeroSemanaProyecto(fecha, diaInicio), diaInicio)
                ' The week label uses the date's own year. With a Saturday start, the week from
                ' 30/12/2023 to 05/01/2024 is split between 'S53-2023' and 'S1-2024'.
                Return "S" & NumeroSemanaProyecto(fecha, diaInicio).ToString(Globalization.CultureInfo.InvariantCulture) & "-" & fecha.Year.ToString(Globalization.CultureInfo.InvariantCulture)
        End Select
    End Function

    ''' <summary>
    ''' Finds the number of the week holding fecha within its own year, as counted by
    ''' CalcularRangoSemanaNumero, by testing weeks 53 down to 1. The weeks are consecutive
    ''' seven-day blocks, so at most one of them matches, and a date that matches none gets 1.
    ''' </summary>
    Public Function NumeroSemanaProyecto(fecha As Date, inicioSemana As DayOfWeek) As Integer
        Dim ultima = CalcularRangoSemanaNumero(fecha.Year, 53, inicioSemana)
        For s = 53 To 1 Step -1
            Dim r = CalcularRangoSemanaNumero(fecha.Year, s, inicioSemana)
            If r.Item1.HasValue AndAlso r.Item2.HasValue AndAlso
               fecha >= r.Item1.Value AndAlso fecha < r.Item2.Value Then Return s
        Next
        Return 1
    End Function

    ''' <summary>
    ''' Grouping key for the chosen breakdown. Blank values become one placeholder group each: '(sin
    ''' material)', '(sin tipo)' or '(sin área)'.
    ''' </summary>
    Private Function ClaveAgrupacionProduccion(r As DataRow, desglose As DesgloseProduccionResumen) As String
        Select Case desglose
            Case DesgloseProduccionResumen.Material
                Dim m = Convert.ToString(If(r.IsNull("material"), "", r("material")), System.Globalization.CultureInfo.InvariantCulture).Trim()
                Return If(m.Length = 0, "(sin material)", m)
            Case DesgloseProduccionResumen.TipoUnion
                Dim t = Convert.ToString(If(r.IsNull("tipo_union"), "", r("tipo_union")), System.Globalization.CultureInfo.InvariantCulture).Trim()
                Return If(t.Length = 0, "(sin tipo)", t)
            Case Else
                Dim a = Convert.ToString(If(r.IsNull("area"), "", r("area")), System.Globalization.CultureInfo.InvariantCulture).Trim()
                Return If(a.Length = 0, "(sin área)", a)
        End Select
    End Function

    ''' <summary>
    ''' A union is a support if its soporte flag is non-zero, or failing that if its code starts
    ''' with S, ignoring case. The code test covers tables without a soporte column and follows the
    ''' same rule the detail SQL uses to build the flag.
    ''' </summary>
    Private Function EsUnionSoporte(r As DataRow) As Boolean
        If r Is Nothing Then Return False
        If r.Table.Columns.Contains("soporte") AndAlso Not r.IsNull("soporte") AndAlso
           Convert.ToInt32(r("soporte"), System.Globalization.CultureInfo.InvariantCulture) <> 0 Then Return True
        If r.Table.Columns.Contains("cod_union") Then
            Dim cod As String = Convert.ToString(r("cod_union"), System.Globalization.CultureInfo.InvariantCulture).Trim()
            If cod.Length > 0 AndAlso cod.StartsWith("S", StringComparison.OrdinalIgnoreCase) Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Support unions are measured with 'pulgadas sop' and every other union with 'pulgadas sin
    ''' sop'.
    ''' </summary>
    Private Function PulgadasFilaProduccion(r As DataRow) As Decimal
        If EsUnionSoporte(r) Then Return LeerDecimal(r, "pulgadas sop")
        Return LeerDecimal(r, "pulgadas sin sop")
    End Function

    ''' <summary>
    ''' Roscada/bridada means a union that is not a support and whose cuenta_roscadas is exactly 1.
    ''' A missing column or a null counts as not roscada.
    ''' </summary>
    Private Function EsUnionRoscadaBridad(r As DataRow) As Boolean
        If r Is Nothing OrElse EsUnionSoporte(r) Then Return False
        If r.Table.Columns.Contains("cuenta_roscadas") AndAlso Not r.IsNull("cuenta_roscadas") Then
            Return Convert.ToInt32(r("cuenta_roscadas"), System.Globalization.CultureInfo.InvariantCulture) = 1
        End If
        Return False
    End Function

    ''' <summary>
    ''' Roscada inch measure, read from 'pulgadas sin sop'.
    ''' </summary>
    Private Function PulgadasRoscadaBridad(r As DataRow) As Decimal
        ' For other rows, Nothing converts to 0 for a Decimal.
        If Not EsUnionRoscadaBridad(r) Then Return Nothing
        Return LeerDecimal(r, "pulgadas sin sop")
    End Function

    ''' <summary>
    ''' Checks the embridado date first, then the soldado date; either one inside the range
    ''' qualifies.
    ''' </summary>
    Private Function FechaEnRangoEmbridadoRoscada(r As DataRow, desde As Date, hastaExclusiva As Date) As Boolean
        If Not EsUnionRoscadaBridad(r) Then Return False
        If FechaEnRango(r, "fecha_embridado", desde, hastaExclusiva) Then Return True
        Return FechaEnRango(r, "fecha_soldado", desde, hastaExclusiva)
    End Function

    ''' <summary>
    ''' Decides whether a roscada/bridada union adds to rosc_bridadas. It needs an embridado or
    ''' soldado date, inside the range when one is given, or anywhere for the whole project.
    ''' </summary>
    Private Function AplicaEmbridadoRoscada(r As DataRow, fechaDesde As Date?, fechaHastaExclusiva As Date?) As Boolean
        If Not EsUnionRoscadaBridad(r) Then Return False
        If Not FechaValida(r, "fecha_embridado") AndAlso Not FechaValida(r, "fecha_soldado") Then Return False
        If fechaDesde.HasValue AndAlso fechaHastaExclusiva.HasValue Then
            Return FechaEnRangoEmbridadoRoscada(r, fechaDesde.Value, fechaHastaExclusiva.Value)
        End If
        Return FechaValida(r, "fecha_embridado") OrElse FechaValida(r, "fecha_soldado")
    End Function

    ''' <summary>
    ''' Same value as PulgadasFilaProduccion.
    ''' </summary>
    Private Function PulgadasUnionProduccion(r As DataRow) As Decimal
        Return PulgadasFilaProduccion(r)
    End Function

    ''' <summary>
    ''' Zone comparison that handles Nothing, trims both sides and ignores case, so ' fw' matches
    ''' 'FW'. Two blank values also match.
    ''' </summary>
    Private Function ZonaCoincide(zona As String, codEsperado As String) As Boolean
        Return String.Equals(If(zona, "").Trim(), If(codEsperado, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A date is valid when present and not a placeholder. DateTime values need a year above 1.
    ''' Other values are read as text that must be non-empty and must not start with '0000', the
    ''' form of a MySQL zero date.
    ''' </summary>
    Private Function FechaValida(r As DataRow, col As String) As Boolean
        If r Is Nothing OrElse r.IsNull(col) Then Return False
        Dim v As Object = r(col)
        If TypeOf v Is Date Then Return CDate(v).Year > 1
        Dim s As String = Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)
        Return s.Length > 0 AndAlso Not s.StartsWith("0000", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Reads a column as Decimal through its invariant text form, so numeric, text and null values
    ''' all work. Null or unparseable text gives 0, and '1,234.5' gives 1234.5 because
    ''' NumberStyles.Any allows thousands separators. The column itself must exist, or IsNull
    ''' throws.
    ''' </summary>
    Private Function LeerDecimal(r As DataRow, col As String) As Decimal
        If r Is Nothing OrElse r.IsNull(col) Then Return 0D
        Dim d As Decimal
        If Decimal.TryParse(Convert.ToString(r(col), System.Globalization.CultureInfo.InvariantCulture),
                            Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d) Then Return d
        Return 0D
    End Function

    Private Function SqlDetalleProduccionUniones() As String
        Return "
SELECT
    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area,
    i.cod_isometrico,
    IFNULL(COALESCE(t.cod_tramo, ''), '') AS cod_tramo,
    u.cod_union,
    u.id_union,
    CASE WHEN UPPER(TRIM(IFNULL(u.cod_union, ''))) LIKE 'S%' THEN 1 ELSE 0 END AS soporte,
    IFNULL(tu.tipo_union, '') AS tipo_union,
    gu.tipo_union AS id_tipo_union,
    IFNULL(mat_end.material, IFNULL(mat.material, '')) AS material,
    mat_end.id_materiales_porcentaje_end AS id_material,
    IFNULL(ub.cod_ubicacion, '') AS zona_trabajo,
    p.fecha_punteado,
    p.fecha_soldado,
    p.fecha_embridado,
    IFNULL(tu.cuenta_roscadas, 0) AS cuenta_roscadas,
    " & ProduccionPulgadasSql.SqlExprPulgadasSop("u", "dia.diametro_centesimal") & " AS `pulgadas sop`,
    " & ProduccionPulgadasSql.SqlExprPulgadasSinSop("u", "tu", "dia.diametro_centesimal") & " AS `pulgadas sin sop`
FROM gstpr_wm_uniones u
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @id_asunto
LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu ON gu.id_union = u.id_union AND gu.f_eliminar IS NULL
LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = gu.zona_trabajo
LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = gu.diametro
LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = gu.tipo_union
LEFT JOIN gstpr_iso_material mat ON mat.id_material = gu.material
LEFT JOIN gstpr_iso_materiales_end mat_end ON mat_end.id_materiales_porcentaje_end = mat.id_material_end
WHERE u.f_eliminar IS NULL
  AND (
      @f_desde IS NULL OR @f_hasta IS NULL
      OR (
            (@solo_soldado = 1 AND p.fecha_soldado IS NOT NULL AND p.fecha_soldado >= @f_desde AND p.fecha_soldado < @f_hasta)
            OR (@solo_soldado = 0 AND (
                (p.fecha_punteado IS NOT NULL AND p.fecha_punteado >= @f_desde AND p.fecha_punteado < @f_hasta) OR
                (p.fecha_soldado  IS NOT NULL AND p.fecha_soldado  >= @f_desde AND p.fecha_soldado  < @f_hasta)
            ))
         )
      )"
    End Function

    ''' <summary>
    ''' Support totals per area: number of supports, sum of piece weights, the weight split by
    ''' whether a punteado or weld record exists, and the count of supports without a weld record.
    ''' Area is the unit code or '(sin área)', the key ConstruirResumenMandoConsulta8 joins on.
    ''' </summary>
    Private Function SqlResumenSoportesKg() As String
        Return "
SELECT
    COALESCE(ru.cod_unidad, '(sin área)') AS area,
    COUNT(DISTINCT s.id_soporte) AS soportes,
    IFNULL(SUM(d.peso), 0) AS kg_despiece,
    IFNULL(SUM(CASE WHEN fp.id_soporte_fechas_datos IS NOT NULL THEN d.peso ELSE 0 END), 0) AS kg_punteado,
    IFNULL(SUM(CASE WHEN fs.id_soporte_fechas_datos IS NOT NULL THEN d.peso ELSE 0 END), 0) AS kg_soldado,
    IFNULL(SUM(CASE WHEN fs.id_soporte_fechas_datos IS NULL THEN d.peso ELSE 0 END), 0) AS kg_pendiente,
    COUNT(DISTINCT s.id_soporte) - COUNT(DISTINCT CASE WHEN fs.id_soporte_fechas_datos IS NOT NULL THEN s.id_soporte END) AS soportes_pendientes
FROM DodoM_soportes s
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = s.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @id_asunto
LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
LEFT JOIN DodoM_soportes_despiece d ON d.id_soporte = s.id_soporte AND d.f_eliminar IS NULL
LEFT JOIN DodoM_soportes_fechas_datos fp ON fp.id_soporte = s.id_soporte AND fp.f_eliminar IS NULL AND fp.id_soporte_fechas = 4
LEFT JOIN DodoM_soportes_fechas_datos fs ON fs.id_soporte = s.id_soporte AND fs.f_eliminar IS NULL AND fs.id_soporte_fechas = 5
WHERE s.f_eliminar IS NULL
GROUP BY COALESCE(ru.cod_unidad, '(sin área)')
ORDER BY area"
    End Function

    ''' <summary>
    ''' Classifies each non-deleted spool except code SP00, then counts per area. fe_ok needs an
    ''' F-zone union punteada or a date on the fe join. fw_ok needs at least one F-zone union and
    ''' all of them welded. fs_ok needs fw_ok plus at least one support with all supports welded, or
    ''' a date on the fs join. The phase columns split spools on fe_ok and fw_ok, so each spool
    ''' falls in exactly one, and welded_bolt_total equals welded_bolt plus supported. 'F' is fixed
    ''' here, not taken from the zone pair.
    ''' </summary>
    Private Function SqlResumenSpools() As String
        Return "
SELECT
    x.area,
    SUM(CASE WHEN x.fe_ok = 0 AND x.fw_ok = 0 THEN 1 ELSE 0 END) AS pendientes,
    SUM(CASE WHEN x.fe_ok = 1 AND x.fw_ok = 0 THEN 1 ELSE 0 END) AS erected,
    SUM(CASE WHEN x.fw_ok = 1 AND x.fs_ok = 0 THEN 1 ELSE 0 END) AS welded_bolt,
    SUM(CASE WHEN x.fw_ok = 1 AND x.fs_ok = 1 THEN 1 ELSE 0 END) AS supported,
    SUM(CASE WHEN x.fw_ok = 1 THEN 1 ELSE 0 END) AS welded_bolt_total
FROM (
    SELECT
        t.id_tramo,
        COALESCE(ru.cod_unidad, '(sin área)') AS area,
        IF(IFNULL(sc.n_punteadas_f, 0) >= 1 OR DATE(fe.f_etapa) IS NOT NULL, 1, 0) AS fe_ok,
        IF(IFNULL(sc.n_union_f, 0) > 0 AND IFNULL(sc.n_soldadas_f, 0) = IFNULL(sc.n_union_f, 0), 1, 0) AS fw_ok,
        IF(
            IFNULL(sc.n_union_f, 0) > 0 AND IFNULL(sc.n_soldadas_f, 0) = IFNULL(sc.n_union_f, 0)
            AND IFNULL(sp.n_sop, 0) > 0 AND IFNULL(sp.n_sop_sold, 0) = IFNULL(sp.n_sop, 0),
            1, IF(DATE(fs.f_etapa) IS NOT NULL, 1, 0)
        ) AS fs_ok
    FROM gstpr_wm_tramos t
    INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @id_asunto
    LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
    LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
    LEFT JOIN (
        SELECT u.id_tramo,
               SUM(CASE WHEN UPPER(TRIM(IFNULL(ub.cod_ubicacion,''))) = 'F' THEN 1 ELSE 0 END) AS n_union_f,
               SUM(CASE WHEN UPPER(TRIM(IFNULL(ub.cod_ubicacion,''))) = 'F' AND p.fecha_punteado IS NOT NULL AND YEAR(p.fecha_punteado) > 1 THEN 1 ELSE 0 END) AS n_punteadas_f,
               SUM(CASE WHEN UPPER(TRIM(IFNULL(ub.cod_ubicacion,''))) = 'F' AND p.fecha_soldado IS NOT NULL AND YEAR(p.fecha_soldado) > 1 THEN 1 ELSE 0 END) AS n_soldadas_f
        FROM gstpr_wm_uniones u
        LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
        LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo
        LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
        WHERE u.f_eliminar IS NULL AND u.id_tramo IS NOT NULL
        GROUP BY u.id_tramo
    ) sc ON sc.id_tramo = t.id_tramo
    LEFT JOIN (
        SELECT s.id_tramo,
               COUNT(DISTINCT s.id_soporte) AS n_sop,
               COUNT(DISTINCT CASE WHEN fs.id_soporte_fechas_datos IS NOT NULL THEN s.id_soporte END) AS n_sop_sold
        FROM DodoM_soportes s
        LEFT JOIN DodoM_soportes_fechas_datos fs ON fs.id_soporte = s.id_soporte AND fs.f_eliminar IS NULL AND fs.id_soporte_fechas = 5
        WHERE s.f_eliminar IS NULL AND s.id_tramo IS NOT NULL
        GROUP BY s.id_tramo
    ) sp ON sp.id_tramo = t.id_tramo
    LEFT JOIN DodoM_tramos_fechas_datos fe ON fe.id_tramo = t.id_tramo AND fe.f_eliminar IS NULL AND fe.id_etapa_produccion = 15
    LEFT JOIN DodoM_tramos_fechas_datos fw ON fw.id_tramo = t.id_tramo AND fw.f_eliminar IS NULL AND fw.id_etapa_produccion = 19
    LEFT JOIN DodoM_tramos_fechas_datos fs ON fs.id_tramo = t.id_tramo AND fs.f_eliminar IS NULL AND fs.id_etapa_produccion = 20
    WHERE t.f_eliminar IS NULL AND UPPER(TRIM(t.cod_tramo)) <> 'SP00'
) x
GROUP BY x.area
ORDER BY x.area"
    End Function

    ''' <summary>
    ''' Builds a SQL expression that turns a text column into a DATE. Patterns are tried in order
    ''' and the first match wins: 'yyyy-mm-dd hh:mm:ss', 'yyyy-mm-dd', 'dd/mm/yyyy', 'dd-mm-yyyy'
    ''' and 'dd-Mon-yyyy' with English month names. Unmatched text yields NULL.
    ''' </summary>
    Private Function ExprParsearFechaWdumpSql(aliasTabla As String, campoCsv As String) As String
        Dim f = aliasTabla & ".`" & campoCsv & "`"
        ' For '05-Mar-2024', CONCAT takes characters 8–11 as the year, maps 'MAR' at 4–6 to '03'
        ' and takes the day from 1–2, giving '2024-03-05'.
        Return "DATE(COALESCE(" &
            "CASE WHEN " & f & " REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2} [0-9]{2}:[0-9]{2}:[0-9]{2}$' THEN STR_TO_DATE(" & f & ", '%Y-%m-%d %H:%i:%s') END," &
            "CASE WHEN " & f & " REGEXP '^[0-9]{4}-[0-9]{2}-[0-9]{2}$' THEN STR_TO_DATE(" & f & ", '%Y-%m-%d') END," &
            "CASE WHEN " & f & " REGEXP '^[0-9]{2}/[0-9]{2}/[0-9]{4}$' THEN STR_TO_DATE(" & f & ", '%d/%m/%Y') END," &
            "CASE WHEN " & f & " REGEXP '^[0-9]{2}-[0-9]{2}-[0-9]{4}$' THEN STR_TO_DATE(" & f & ", '%d-%m-%Y') END," &
            "CASE WHEN " & f & " REGEXP '^[0-9]{2}-[A-Za-z]{3}-[0-9]{4}$' THEN STR_TO_DATE(" &
            "CONCAT(SUBSTRING(" & f & ", 8, 4), '-'," &
            "CASE UPPER(SUBSTRING(" & f & ", 4, 3))" &
            " WHEN 'JAN' THEN '01' WHEN 'FEB' THEN '02' WHEN 'MAR' THEN '03' WHEN 'APR' THEN '04'" &
            " WHEN 'MAY' THEN '05' WHEN 'JUN' THEN '06' WHEN 'JUL' THEN '07' WHEN 'AUG' THEN '08'" &
            " WHEN 'SEP' THEN '09' WHEN 'OCT' THEN '10' WHEN 'NOV' THEN '11' WHEN 'DEC' THEN '12'END, " &
            "'-', SUBSTRING(" & f & ", 1, 2)), '%Y-%m-%d') END))"
    End Function

    ''' <summary>
    ''' Checks run in order: no weld date in the database, then no file date, then differing
    ''' days, otherwise coherent. Each union gets one class, and MAX keeps the latest date per
    ''' union within the asunto's latest WDUMP file.
    ''' </summary>
    Private Function SqlResumenWdumpDiffPorArea(sufijo As String) As String
        ' Parsed WDUMP weld date, used inside the MAX of the subquery.
        Dim wf As String = ExprParsearFechaWdumpSql("c", "Weld_Date")
        ' Area comes from the unit only, else '(sin área)'. sufijo is spliced into the import
        ' table names. ON 1=1 pairs id rows with csv rows, which are then matched on their shared
        ' desglose id and the latest file. Unions absent from that file keep a NULL weld date and
        ' are classed WDUMP_sin_weld unless the database has no weld date.
        Return "
SELECT
    t.area,
    SUM(CASE WHEN t.clasificacion = 'coherente' THEN 1 ELSE 0 END) AS coherente,
    SUM(CASE WHEN t.clasificacion = 'BD_sin_soldado' THEN 1 ELSE 0 END) AS bd_sin_soldado,
    SUM(CASE WHEN t.clasificacion = 'WDUMP_sin_weld' THEN 1 ELSE 0 END) AS wdump_sin_weld,
    SUM(CASE WHEN t.clasificacion = 'fecha_soldado_distinta' THEN 1 ELSE 0 END) AS fecha_distinta,
    COUNT(*) AS total
FROM (
    SELECT
        COALESCE(ru.cod_unidad, '(sin área)') AS area,
        CASE
            WHEN p.fecha_soldado IS NULL OR YEAR(p.fecha_soldado) <= 1 THEN 'BD_sin_soldado'
            WHEN w.weld_fic IS NULL THEN 'WDUMP_sin_weld'
            WHEN DATE(p.fecha_soldado) <> w.weld_fic THEN 'fecha_soldado_distinta'
            ELSE 'coherente'
        END AS clasificacion
    FROM gstpr_wm_uniones u
    INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @id_asunto
    LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g ON g.id_union = u.id_union AND g.f_eliminar IS NULL
    LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
    LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
    LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
    LEFT JOIN (
        SELECT d.id_union, MAX(" & wf & ") AS weld_fic
        FROM dodoM_import_ficheros f
        INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero AND tf.cod_tipo_fichero = 'WDUMP'
        INNER JOIN `DodoM_import_" & sufijo & "_wdump_ids` d ON 1=1
        INNER JOIN `DodoM_import_" & sufijo & "_wdump_csv` c ON c.id_desglose_csv = d.id_desglose_csv AND c.id_fichero = f.id_fichero_csv
        WHERE f.id_asunto = @id_asunto
          AND f.id_fichero_csv = (SELECT MAX(f2.id_fichero_csv) FROM dodoM_import_ficheros f2 INNER JOIN DodoM_import_tipos_fichero tf2 ON tf2.id_tipo_fichero = f2.id_tipo_fichero AND tf2.cod_tipo_fichero = 'WDUMP' WHERE f2.id_asunto = @id_asunto)
        GROUP BY d.id_union
    ) w ON w.id_union = u.id_union
    WHERE u.f_eliminar IS NULL
) t
GROUP BY t.area
ORDER BY t.area"
    End Function

    ''' <summary>
    ''' Variant of the classification for the whole asunto, without areas. It considers every WDUMP
    ''' file of the asunto rather than only the latest, reads fixed import tables, and orders the
    ''' classes by count, largest first.
    ''' </summary>
    Private Function SqlResumenWdumpDiff() As String
        Dim wf As String = ExprParsearFechaWdumpSql("c", "Weld_Date")
        Return "
SELECT clasificacion, COUNT(*) AS uniones
FROM (
    SELECT
        u.id_union,
        CASE
            WHEN p.fecha_soldado IS NULL OR YEAR(p.fecha_soldado) <= 1 THEN 'BD_sin_soldado'
            WHEN w.weld_fic IS NULL THEN 'WDUMP_sin_weld'
            WHEN DATE(p.fecha_soldado) <> w.weld_fic THEN 'fecha_soldado_distinta'
            ELSE 'coherente'
        END AS clasificacion
    FROM gstpr_wm_uniones u
    INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @id_asunto
    LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
    LEFT JOIN (
        SELECT d.id_union, MAX(" & wf & ") AS weld_fic
        FROM dodoM_import_ficheros f
        INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero AND tf.cod_tipo_fichero = 'WDUMP'
        INNER JOIN DodoM_import_pm25_005_wdump_ids d ON 1=1
        INNER JOIN DodoM_import_pm25_005_wdump_csv c ON c.id_desglose_csv = d.id_desglose_csv AND c.id_fichero = f.id_fichero_csv
        WHERE f.id_asunto = @id_asunto
        GROUP BY d.id_union
    ) w ON w.id_union = u.id_union
    WHERE u.f_eliminar IS NULL
) t
GROUP BY clasificacion
ORDER BY uniones DESC"
    End Function

End Module
