' Builds the Ejecución / Previsión obra analysis tables for the areas END report.
' CargarPivotAnalisisEnd loads a per-union pivot for an asunto, filters it by the report filter,
' and fills missing area, circuit, technician and campo/taller values from a per-union dimension
' map. ConstruirCuadroDesdePivot turns that pivot into a CuadroAnalisisEnd that holds a global
' summary and one table per dimension. Each table row comes from summarising the matching pivot
' rows and flattening the metrics with AgregarFilaDimension. For navigation, the focus table
' applies every FocoAnalisisEnd in order. The complement applies all foci except the last, then
' keeps the rows the last one rejects. The aggregate-SQL and ámbito-estado paths delegate to
' PorcentajeEndAnalisisAgregado and reuse the dimension schema, row builders and sort exposed
' here.
Imports System.Globalization

''' <summary>
''' Análisis agregado Ejecución / Previsión obra a partir del pivot informe ENDs por áreas.
''' Foco + complemento: el primer cuadro considera el alcance de filtros; el segundo descarta el último foco de la ruta.
''' </summary>
Public Module PorcentajeEndLiberacionAnalisis

    ''' <summary>
    ''' Selects the data source in CargarPivotAnalisisEnd. PrevisionObra loads the catalogue
    ''' forecast detail, and any other value loads the execution marking detail.
    ''' </summary>
    Public Enum ModoAnalisisEnd
        Ejecucion = 0
        PrevisionObra = 1
        ''' <summary>Nombres de la UI del informe de áreas (realizaciones / previsión).</summary>
        Realizaciones = Ejecucion
        Prevision = PrevisionObra
    End Enum

    Public Enum EstrategiaAnalisisEnd
        AmbitoEstadoRollup = 0
        AgregadoSqlProducido = 1
        UnionEndUtRxMemoria = 2
    End Enum

    ''' <summary>
    ''' Tags written to CuadroAnalisisEnd.OrigenDatos. UsaAmbitoEstado compares against
    ''' OrigenAmbitoEstado ignoring case; the pivot path writes the literal "pivot" instead of one
    ''' of these.
    ''' </summary>
    Public Const OrigenAmbitoEstado As String = "ambito_estado"
    Public Const OrigenMemoriaUtRx As String = "memoria_ut_rx"
    Public Const OrigenMemoriaEjecucion As String = "memoria_ejecucion"
    Public Const OrigenAgregadoSql As String = "agregado_sql"

    ''' <summary>
    ''' These pivot column names double as dimension keys in FocoAnalisisEnd.ClaveDimension.
    ''' TituloDimension matches keys after trimming and lowercasing, so the constants must stay
    ''' lowercase to be recognised.
    ''' </summary>
    Public Const ClaveColCodArea As String = "cod_area"
    Public Const ClaveColTecnico As String = "nombre_tecnico"
    Public Const ClaveColZona As String = "zona"
    Public Const ClaveColCircuito As String = "cod_circuito"
    Public Const ClaveColEspecificacion As String = "especificacion"
    Public Const ClaveColTipoUnion As String = "tipo_union"
    ''' <summary>
    ''' The cod_end key is not matched against a column value. FilaCumpleFoco treats it as "this row
    ''' requires the END named in Valor".
    ''' </summary>
    Public Const ClaveColCodEnd As String = "cod_end"
    Public Const ClaveColCampoTaller As String = "campo_taller"

    ''' <summary>
    ''' Result of one analysis pass; which fields are filled depends on the builder. The pivot path
    ''' fills PivotFiltrado and every Por* table, while the aggregate path fills FilasAgregado,
    ''' UnionesPorArea, PorUnidad and PorEnd only.
    ''' </summary>
    Public Class CuadroAnalisisEnd
        Public Property Modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion
        Public Property ResumenGlobal As DataTable
        Public Property CodEnds As List(Of String)
        Public Property PorcentajesPorEnd As Dictionary(Of String, List(Of Decimal))
        ''' <summary>
        ''' In the pivot path this is the pivot row count; in the aggregate path it is the sum of
        ''' the per-area union counts.
        ''' </summary>
        Public Property UnionesPivot As Integer
        Public Property PorUnidad As DataTable
        Public Property PorTecnico As DataTable
        Public Property PorZona As DataTable
        Public Property PorCircuito As DataTable
        Public Property PorEspecificacion As DataTable
        Public Property PorTipoUnion As DataTable
        Public Property PorEnd As DataTable
        Public Property PorCampoTaller As DataTable
        Public Property MensajeError As String
        Public Property FilasAgregado As DataTable
        Public Property UnionesPorArea As Dictionary(Of String, Integer)
        Public Property PivotFiltrado As DataTable
        ''' <summary>
        ''' Starts empty, so UsaAmbitoEstado stays False until a builder sets a tag.
        ''' </summary>
        Public Property OrigenDatos As String = ""

        Public ReadOnly Property UsaAmbitoEstado As Boolean
            Get
                Return String.Equals(OrigenDatos, OrigenAmbitoEstado, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property UsaAgregado As Boolean
            Get
                ' Judged by the presence of rows rather than by OrigenDatos, so an aggregate
                ' cuadro built from an empty table reports False.
                Return FilasAgregado IsNot Nothing AndAlso FilasAgregado.Rows.Count > 0
            End Get
        End Property

        Public ReadOnly Property TieneDatos As Boolean
            Get
                ' Builders return before filling ResumenGlobal when their input is empty, so this
                ' is False for an empty scope even though CodEnds and PorcentajesPorEnd are set.
                Return ResumenGlobal IsNot Nothing AndAlso ResumenGlobal.Rows.Count > 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One navigation step. ClaveDimension names a pivot column or cod_end, Valor is the compared
    ''' value, and Titulo only feeds the route text.
    ''' </summary>
    Public Class FocoAnalisisEnd
        Public Property ClaveDimension As String = ""
        Public Property Valor As String = ""
        Public Property Titulo As String = ""
    End Class

    ''' <summary>Resultado de foco + complemento para navegación de dimensiones.</summary>
    Public Class ParAnalisisFocoComplemento
        Public Property Foco As CuadroAnalisisEnd
        Public Property Complemento As CuadroAnalisisEnd
        Public Property TextoRuta As String = ""
    End Class

    ''' <summary>
    ''' Maps a dimension key to its short UI label. Unknown keys come back as passed in, without
    ''' trimming, so Nothing stays Nothing.
    ''' </summary>
    Public Function TituloDimension(clave As String) As String
        Select Case (If(clave, "")).Trim().ToLowerInvariant()
            Case ClaveColCodArea : Return "Unidad"
            Case ClaveColTecnico : Return "Tecnico"
            Case ClaveColZona : Return "Zona"
            Case ClaveColCircuito : Return "Circuito"
            Case ClaveColEspecificacion : Return "Esp."
            Case ClaveColTipoUnion : Return "TU"
            Case ClaveColCodEnd : Return "END"
            Case ClaveColCampoTaller : Return "Campo/Taller"
            Case Else : Return clave
        End Select
    End Function

    ''' <summary>
    ''' Raw pivot plus the asunto's END codes and percentages, handed from CargarPivotAnalisisEnd to
    ''' the cuadro builders.
    ''' </summary>
    Public Class DatosPivotAnalisisEnd
        Public Property Modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion
        Public Property Pivot As DataTable
        Public Property CodEnds As List(Of String)
        Public Property PorcentajesPorEnd As Dictionary(Of String, List(Of Decimal))
        Public Property MensajeError As String
        Public ReadOnly Property TienePivot As Boolean
            Get
                ' Besides having rows, the table must pass
                ' PorcentajeEndGridEstilo.EsTablaDetallePivot. A non-empty table of another shape
                ' therefore still counts as having no pivot.
                Return Pivot IsNot Nothing AndAlso Pivot.Rows.Count > 0 AndAlso PorcentajeEndGridEstilo.EsTablaDetallePivot(Pivot)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Never throws to the caller: invalid input, an empty scope or any exception are reported
    ''' through MensajeError, and Pivot may then be Nothing.
    ''' </summary>
    Public Function CargarPivotAnalisisEnd(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                           Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion,
                                           Optional incluirUnionesSinProduccion As Boolean = False) As DatosPivotAnalisisEnd
        ' Starts with empty, case-insensitive collections so an early return still hands callers
        ' usable lists; step 143 replaces them.
        Dim res As New DatosPivotAnalisisEnd With {.Modo = modo, .CodEnds = New List(Of String), .PorcentajesPorEnd = New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase)}
        ' An asunto id of zero or below is rejected before any session rules or queries run.
        If f Is Nothing OrElse f.IdAsunto <= 0 Then
            res.MensajeError = "Asunto no valido."
            Return res
        End If
        Try
            ' Prepares the session union rules for this asunto ahead of both detail loads.
            PorcentajeEndEndUnionReglas.PrepararReglasUnionSesion(f.IdAsunto)
            ' The detail loaders take a marking filter, so the report filter is converted first;
            ' the production flags set below then adjust that copy.
            Dim fm As PorcentajeEndLiberacionConsultas.FiltroMarcajeEnd = PorcentajeEndInformeConsultas.ConvertirFiltroInformeAMarcaje(f)
            Dim dtPivot As DataTable
            If modo = ModoAnalisisEnd.PrevisionObra Then
                ' The forecast covers the catalogue, so both the only-with-production restriction
                ' and the production date filter are lifted.
                fm.SoloConProduccion = False
                fm.FiltrarFechaProduccion = False
                dtPivot = PorcentajeEndLiberacionConsultas.CargarDetallePrevisionObra(f.IdAsunto, fm, Nothing)
            Else
                ' Execution defaults to unions with production only; passing
                ' incluirUnionesSinProduccion = True includes unwelded unions as well.
                fm.SoloConProduccion = Not incluirUnionesSinProduccion
                dtPivot = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEnd(f.IdAsunto, "", "", "", 0, False, False, 0, 0, fm, Nothing)
            End If
            ' Filtering runs on the columns as loaded. Columns added by the enrichment below are
            ' not seen here, and CoincideTextoFiltro lets a row pass when its column is absent. A
            ' NombreTecnico filter keeps the units that the asunto's technician map gives that name.
            dtPivot = FiltrarPivotInformeInterno(f, dtPivot, PorcentajeEndLiberacionSesion.CargarUnidadesPorTecnico(f.IdAsunto))
            ' Enrichment runs after filtering, so it only touches rows that survived. It fills
            ' rows whose cod_area is blank.
            EnriquecerPivotConMapaDimensiones(f, dtPivot)
            ' END codes and percentages are loaded for the whole asunto rather than from the
            ' filtered pivot, so the list can include ENDs that no remaining row requires.
            res.CodEnds = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(f.IdAsunto)
            res.PorcentajesPorEnd = PorcentajeEndLiberacionConsultas.CargarPorcentajesEndPorCodEndAsunto(f.IdAsunto)
            res.Pivot = dtPivot
            If Not res.TienePivot Then
                ' The wording tells the user which scope came back empty: the catalogue (forecast,
                ' or execution including unwelded unions) or welded unions only.
                res.MensajeError = If(modo = ModoAnalisisEnd.PrevisionObra OrElse incluirUnionesSinProduccion,
                    "Sin uniones aplicables en el alcance (catalogo con regla END).",
                    "Sin uniones aplicables en el alcance (soldadas con regla END).")
            End If
        Catch ex As Exception
            ' Any failure in loading, filtering or enrichment lands here. Pivot stays unset, so
            ' TienePivot reads False.
            res.MensajeError = ex.Message
        End Try
        Return res
    End Function

    Public Function ConstruirCuadroDesdePivot(dtPivot As DataTable, codEnds As List(Of String), pcts As Dictionary(Of String, List(Of Decimal)), _
                                              Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion) As CuadroAnalisisEnd
        ' Null code or percentage inputs become empty collections, so the per-END loops downstream
        ' simply do nothing.
        Dim r As New CuadroAnalisisEnd With {
            .Modo = modo,
            .CodEnds = If(codEnds, New List(Of String)),
            .PorcentajesPorEnd = If(pcts, New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase)),
            .UnionesPivot = If(dtPivot IsNot Nothing, dtPivot.Rows.Count, 0),
            .PivotFiltrado = dtPivot,
            .OrigenDatos = "pivot"
        }
        ' An empty pivot yields a cuadro with counts and codes but no tables, so TieneDatos is
        ' False.
        If dtPivot Is Nothing OrElse dtPivot.Rows.Count = 0 Then Return r
        r.ResumenGlobal = PorcentajeEndMarcajeResumen.ConstruirResumenDesdeDetallePivot(dtPivot, r.CodEnds, r.PorcentajesPorEnd, modo)
        ' Each dimension table is built independently from the full pivot. A dimension whose
        ' column is absent gives an empty table rather than an error.
        r.PorUnidad = ConstruirTablaPorDimension(dtPivot, r, ClaveColCodArea)
        r.PorTecnico = ConstruirTablaPorDimension(dtPivot, r, ClaveColTecnico)
        r.PorZona = ConstruirTablaPorDimension(dtPivot, r, ClaveColZona)
        r.PorCircuito = ConstruirTablaPorDimension(dtPivot, r, ClaveColCircuito)
        r.PorEspecificacion = ConstruirTablaPorDimension(dtPivot, r, ClaveColEspecificacion)
        r.PorTipoUnion = ConstruirTablaPorDimension(dtPivot, r, ClaveColTipoUnion)
        ' Unlike the other tables, a union appears under every END it requires here, so the union
        ' counts summed across END rows can exceed UnionesPivot.
        r.PorEnd = ConstruirTablaPorEnd(dtPivot, r)
        r.PorCampoTaller = ConstruirTablaPorDimension(dtPivot, r, ClaveColCampoTaller)
        Return r
    End Function

    ''' <summary>Foco con filtro acumulado + complemento (último foco descartado).</summary>
    Public Function ConstruirAnalisisNavegacion(dtPivotBase As DataTable,
                                                codEnds As List(Of String),
                                                pcts As Dictionary(Of String, List(Of Decimal)),
                                                focos As IList(Of FocoAnalisisEnd),
                                                Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion) As ParAnalisisFocoComplemento
        ' The route text is set even when the pivot is empty, so the caller always has a title.
        Dim par As New ParAnalisisFocoComplemento With {.TextoRuta = TextoRutaAnalisis(focos, modo)}
        If dtPivotBase Is Nothing OrElse dtPivotBase.Rows.Count = 0 Then Return par
        ' Example: with foci [Zona Z1, Circuito C7], the focus table holds rows in Z1 and C7, and
        ' the complement holds rows in Z1 outside C7. With a single focus, the complement is every
        ' row that focus rejects.
        Dim dtFoco As DataTable = FiltrarPivotPorFocos(dtPivotBase, focos)
        par.Foco = ConstruirCuadroDesdePivot(dtFoco, codEnds, pcts, modo)
        Dim dtComp As DataTable = FiltrarPivotComplementoUltimoFoco(dtPivotBase, focos)
        par.Complemento = ConstruirCuadroDesdePivot(dtComp, codEnds, pcts, modo)
        Return par
    End Function

    Public Function TextoRutaAnalisis(focos As IList(Of FocoAnalisisEnd), _
                                      Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion) As String
        ' PrevisionObra gets the forecast root label; every other mode, including the aliases,
        ' reads as execution.
        Dim raiz As String = If(modo = ModoAnalisisEnd.PrevisionObra, "Prevision obra", "Ejecucion")
        If focos Is Nothing OrElse focos.Count = 0 Then Return raiz & " — proyecto (alcance filtros)"
        Dim partes As New List(Of String) From {raiz}
        For Each foco In focos
            Dim dim_t As String = TituloDimension(foco.ClaveDimension)
            ' The display title wins, and a blank title falls back to the raw Valor.
            Dim val_s As String = If(String.IsNullOrWhiteSpace(foco.Titulo), foco.Valor, foco.Titulo)
            partes.Add(dim_t & ": " & val_s)
        Next
        ' Example: foci Zona Z1 then END RX produce "Ejecucion → Zona: Z1 → END: RX".
        Return String.Join(" → ", partes)
    End Function

    ''' <summary>
    ''' Trims both the key and the value. A blank title defaults to the trimmed value, so
    ''' TextoRutaAnalisis always has something to show.
    ''' </summary>
    Public Function CrearFoco(claveDimension As String, valor As String, Optional titulo As String = "") As FocoAnalisisEnd
        Return New FocoAnalisisEnd With {
            .ClaveDimension = (If(claveDimension, "")).Trim(),
            .Valor = (If(valor, "")).Trim(),
            .Titulo = If(String.IsNullOrWhiteSpace(titulo), (If(valor, "")).Trim(), titulo.Trim())}
    End Function

    ''' <summary>
    ''' Returns the very same table when nothing is filtered out (no foci, or every row matches), so
    ''' callers must not assume they own a copy. When no row matches, it returns a schema-only
    ''' clone.
    ''' </summary>
    Public Function FiltrarPivotPorFocos(dtPivot As DataTable, focos As IList(Of FocoAnalisisEnd)) As DataTable
        If dtPivot Is Nothing OrElse dtPivot.Rows.Count = 0 Then Return dtPivot
        If focos Is Nothing OrElse focos.Count = 0 Then Return dtPivot
        Dim filas = dtPivot.AsEnumerable().Where(Function(r) FilaCumpleFocos(r, focos)).ToList()
        If filas.Count = 0 Then Return dtPivot.Clone()
        If filas.Count = dtPivot.Rows.Count Then Return dtPivot
        Return filas.CopyToDataTable()
    End Function

    Public Function FiltrarPivotComplementoUltimoFoco(dtPivot As DataTable, focos As IList(Of FocoAnalisisEnd)) As DataTable
        If dtPivot Is Nothing OrElse dtPivot.Rows.Count = 0 Then Return dtPivot.Clone()
        If focos Is Nothing OrElse focos.Count = 0 Then Return dtPivot.Clone()
        ' With a single focus the base is the whole pivot; otherwise every earlier focus is
        ' applied first, and only the last one is inverted.
        Dim dtBase As DataTable = If(focos.Count <= 1, dtPivot, FiltrarPivotPorFocos(dtPivot, focos.Take(focos.Count - 1).ToList()))
        Dim ultimo As FocoAnalisisEnd = focos(focos.Count - 1)
        ' If the last focus names a column the pivot lacks, FilaCumpleFoco passes every row, so
        ' the complement comes out empty.
        Dim filas = dtBase.AsEnumerable().Where(Function(r) Not FilaCumpleFoco(r, ultimo)).ToList()
        If filas.Count = 0 Then Return dtBase.Clone()
        Return filas.CopyToDataTable()
    End Function

    Private Function FilaCumpleFocos(row As DataRow, focos As IList(Of FocoAnalisisEnd)) As Boolean
        For Each foco In focos
            If Not FilaCumpleFoco(row, foco) Then Return False
        Next
        Return True
    End Function

    Private Function FilaCumpleFoco(row As DataRow, foco As FocoAnalisisEnd) As Boolean
        ' A missing row, a missing focus or a blank key counts as a match, so neutral foci never
        ' exclude anything.
        If row Is Nothing OrElse foco Is Nothing Then Return True
        If String.IsNullOrWhiteSpace(foco.ClaveDimension) Then Return True
        If String.Equals(foco.ClaveDimension, ClaveColCodEnd, StringComparison.OrdinalIgnoreCase) Then
            ' A cod_end focus matches rows whose <prefix>_req column for that END is present,
            ' non-null and positive; otherwise the row fails.
            Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(foco.Valor)
            Return TieneEndRequeridoEnPivot(row, foco.Valor) OrElse
                   (row.Table.Columns.Contains(pref & "_req") AndAlso Not row.IsNull(pref & "_req") AndAlso Convert.ToInt32(row(pref & "_req"), CultureInfo.InvariantCulture) > 0)
        End If
        ' A focus on a column the pivot does not have leaves every row in, instead of excluding
        ' all of them.
        If Not row.Table.Columns.Contains(foco.ClaveDimension) Then Return True
        ' Both sides go through NormalizarDimension. A focus taken from a "(sin dato)" group row
        ' therefore matches rows holding blank, "-" or "—", compared ignoring case.
        Dim vRow As String = NormalizarDimension(Convert.ToString(If(row.IsNull(foco.ClaveDimension), "", row(foco.ClaveDimension)), CultureInfo.InvariantCulture))
        Dim vFoco As String = NormalizarDimension(foco.Valor)
        Return String.Equals(vRow, vFoco, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>Mantiene API histórica.</summary>
    Public Function CargarCuadroAnalisisEnd(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                            Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion) As CuadroAnalisisEnd
        ' Legacy entry point: passes no session (Nothing) and False, unlike ConstruirCuadro, which
        ' supplies the active session.
        Return PorcentajeEndAnalisisAgregado.CargarCuadroAnalisisAgregado(f, modo, Nothing, False)
    End Function

    ''' <summary>
    ''' Cuadro de análisis del informe de áreas: la estrategia resuelta (rollup, agregado SQL o
    ''' snapshot unión×END de la sesión activa del proyecto) decide de dónde sale.
    ''' </summary>
    Public Function ConstruirCuadro(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                    modo As ModoAnalisisEnd) As CuadroAnalisisEnd
        ' Passes the active session instance so the aggregate module can resolve the strategy from
        ' it.
        Return PorcentajeEndAnalisisAgregado.CargarCuadroAnalisisAgregado(f, modo, PorcentajeEndLiberacionSesion.Instancia(), False)
    End Function

    ''' <summary>Compatibilidad: cuadro analisis desde pivot.</summary>
    Public Function CargarCuadroAnalisisEndPivot(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas,
                                                 Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion) As CuadroAnalisisEnd
        ' Uses the default execution scope, so only unions with production are included.
        Dim pivot As DatosPivotAnalisisEnd = CargarPivotAnalisisEnd(f, modo)
        Dim r As New CuadroAnalisisEnd With {.Modo = modo, .CodEnds = pivot.CodEnds, .PorcentajesPorEnd = pivot.PorcentajesPorEnd, .MensajeError = pivot.MensajeError}
        ' Without a usable pivot, returns a bare cuadro that still carries the error and the
        ' asunto's END codes.
        If Not pivot.TienePivot Then Return r
        Dim cuadro As CuadroAnalisisEnd = ConstruirCuadroDesdePivot(pivot.Pivot, pivot.CodEnds, pivot.PorcentajesPorEnd, modo)
        ' Copies the load message onto the built cuadro; after a successful load this is Nothing.
        cuadro.MensajeError = pivot.MensajeError
        Return cuadro
    End Function

    Public Sub EnriquecerPivotMapaDimensiones(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas, dtPivot As DataTable)
        EnriquecerPivotConMapaDimensiones(f, dtPivot)
    End Sub

    Public Function FiltrarPivotInforme(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas, dtPivot As DataTable, Optional unidadesPorTecnico As Dictionary(Of String, HashSet(Of Integer)) = Nothing) As DataTable
        Return FiltrarPivotInformeInterno(f, dtPivot, unidadesPorTecnico)
    End Function
    ''' <summary>Análisis desde filas agregadas del artefacto SQL.</summary>
    Public Function ConstruirCuadroDesdeAgregado(dtFilas As DataTable,
                                                 unionesPorArea As Dictionary(Of String, Integer),
                                                 codEnds As List(Of String),
                                                 pcts As Dictionary(Of String, List(Of Decimal)),
                                                 Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion,
                                                 Optional filasUnion As DataTable = Nothing) As CuadroAnalisisEnd
        ' Example: unionesPorArea {A: 10, B: 5} gives UnionesPivot 15. A null map gives 0.
        Dim r As New CuadroAnalisisEnd With {
            .Modo = modo,
            .CodEnds = If(codEnds, New List(Of String)),
            .PorcentajesPorEnd = If(pcts, New Dictionary(Of String, List(Of Decimal))(StringComparer.OrdinalIgnoreCase)),
            .FilasAgregado = dtFilas,
            .UnionesPorArea = unionesPorArea,
            .UnionesPivot = If(unionesPorArea IsNot Nothing, unionesPorArea.Values.Sum(), 0)
        }
        If dtFilas Is Nothing OrElse dtFilas.Rows.Count = 0 Then Return r
        ' Only the summary, unit and END tables are built from aggregated rows. The other Por*
        ' tables stay Nothing, so per-dimension views must check for it.
        r.ResumenGlobal = PorcentajeEndAnalisisAgregado.ConstruirResumenDesdeFilasAgregado(dtFilas, r.CodEnds, r.PorcentajesPorEnd, modo, unionesPorArea, filasUnion)
        r.PorUnidad = PorcentajeEndAnalisisAgregado.ConstruirTablaPorUnidadDesdeAgregado(dtFilas, unionesPorArea, r.CodEnds, r.PorcentajesPorEnd, modo, filasUnion)
        r.PorEnd = PorcentajeEndAnalisisAgregado.ConstruirTablaPorEndDesdeAgregado(dtFilas, r.CodEnds, r.PorcentajesPorEnd, modo, filasUnion)
        ' The tag is written only after the emptiness check, so an empty aggregate keeps
        ' OrigenDatos as "".
        r.OrigenDatos = OrigenAgregadoSql
        Return r
    End Function

    Public Function ConstruirAnalisisNavegacionAgregado(dtFilas As DataTable,
                                                        unionesPorArea As Dictionary(Of String, Integer),
                                                        codEnds As List(Of String),
                                                        pcts As Dictionary(Of String, List(Of Decimal)),
                                                        focos As IList(Of FocoAnalisisEnd),
                                                        Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion) As ParAnalisisFocoComplemento
        Return PorcentajeEndAnalisisAgregado.ConstruirAnalisisNavegacionAgregado(dtFilas, unionesPorArea, codEnds, pcts, focos, modo)
    End Function

    Public Function CrearEsquemaTablaDimensionPublic() As DataTable
        Return CrearEsquemaTablaDimension()
    End Function

    Public Sub AgregarFilaDimensionPublic(dt As DataTable, dimension As String, res As DataTable, unionesOverride As Integer,
                                          codEnds As List(Of String), pcts As Dictionary(Of String, List(Of Decimal)))
        ' No sub-pivot is passed, so the rejected count is always 0. A negative unionesOverride
        ' falls back to the summary's total_uniones metric.
        AgregarFilaDimension(dt, dimension, res, Nothing, codEnds, pcts, unionesOverride)
    End Sub

    ''' <summary>Modo ámbito estado con métricas precalculadas por unidad.</summary>
    Public Sub AgregarFilaDimensionDirecta(dt As DataTable, dimension As String,
                                           uniones As Integer,
                                           req As Integer, marcadas As Integer, remesa As Integer,
                                           okSinInforme As Integer, informeLiberadas As Integer, pendientes As Integer)
        ' Example: req 10, marcadas 7, remesa 5, informeLiberadas 2, okSinInforme 1 gives
        ' sin_marcar 3, pte_remesa 2 and pte_resultado 2. Each derived value is clamped at zero.
        ' Here pte_resultado also subtracts okSinInforme.
        Dim sinMarcar As Integer = Math.Max(req - marcadas, 0)
        Dim pteRemesa As Integer = Math.Max(marcadas - remesa, 0)
        Dim pteResultado As Integer = Math.Max(remesa - informeLiberadas - okSinInforme, 0)
        Dim row As DataRow = dt.NewRow()
        row("dimension") = dimension
        row("uniones") = uniones
        row("req") = req
        row("marcadas") = marcadas
        row("pct_marcadas") = PctDecimal(marcadas, req)
        row("remesa") = remesa
        row("ok_sin_informe") = okSinInforme
        row("informe_liberadas") = informeLiberadas
        ' No per-union rows are available on this path, so rejections cannot be counted and are
        ' stored as 0.
        row("rechazados") = 0
        row("pendientes") = pendientes
        ' Both percentages use req as the base. Example: 3 pending of 10 required gives 30.0.
        row("pct_pendientes") = PctDecimal(pendientes, req)
        row("sin_marcar") = sinMarcar
        row("pct_sin_marcar") = PctDecimal(sinMarcar, req)
        row("pte_remesa") = pteRemesa
        row("pte_resultado") = pteResultado
        dt.Rows.Add(row)
    End Sub

    Public Function ConstruirCuadroDesdeAmbitoEstado(dtAreaEnd As DataTable, unionesPorArea As Dictionary(Of String, Integer),
                                                      codEnds As List(Of String), pcts As Dictionary(Of String, List(Of Decimal)),
                                                      Optional modo As ModoAnalisisEnd = ModoAnalisisEnd.Ejecucion) As CuadroAnalisisEnd
        Return PorcentajeEndAnalisisAgregado.ConstruirCuadroDesdeAmbitoEstado(dtAreaEnd, unionesPorArea, codEnds, pcts, modo)
    End Function

    Public Function OrdenarTablaDimensionPublic(dt As DataTable) As DataTable
        Return OrdenarTablaDimension(dt)
    End Function

    ''' <summary>
    ''' Fills dimension columns the loaded pivot may lack, using the union-level map for the report
    ''' filter. The table is modified in place.
    ''' </summary>
    Private Sub EnriquecerPivotConMapaDimensiones(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas, dtPivot As DataTable)
        If dtPivot Is Nothing OrElse dtPivot.Rows.Count = 0 Then Return
        Dim mapa As Dictionary(Of Integer, PorcentajeEndLiberacionConsultas.InfoDimensionUnion) =
            PorcentajeEndLiberacionConsultas.CargarMapaDimensionesUnionInforme(f)
        ' With an empty map the four columns are not even added, so later dimension tables for
        ' them come out empty.
        If mapa Is Nothing OrElse mapa.Count = 0 Then Return
        AgregarColumnaSiFalta(dtPivot, ClaveColCodArea, GetType(String))
        AgregarColumnaSiFalta(dtPivot, ClaveColCircuito, GetType(String))
        AgregarColumnaSiFalta(dtPivot, ClaveColTecnico, GetType(String))
        AgregarColumnaSiFalta(dtPivot, ClaveColCampoTaller, GetType(String))
        For Each row As DataRow In dtPivot.Rows
            ' Expects an id_union column. Rows with no id, or whose id is not in the map, keep
            ' their values.
            If row.IsNull("id_union") Then Continue For
            Dim idUnion As Integer = Convert.ToInt32(row("id_union"), CultureInfo.InvariantCulture)
            Dim info As PorcentajeEndLiberacionConsultas.InfoDimensionUnion = Nothing
            If Not mapa.TryGetValue(idUnion, info) Then Continue For
            ' All four values are overwritten only when cod_area is blank. A row that already has
            ' an area keeps its circuit, technician and campo/taller, even if those are empty.
            If row.IsNull(ClaveColCodArea) OrElse Convert.ToString(row(ClaveColCodArea)).Trim() = "" Then
                row(ClaveColCodArea) = info.CodArea
                row(ClaveColCircuito) = info.CodCircuito
                row(ClaveColTecnico) = info.NombreTecnico
                row(ClaveColCampoTaller) = info.CampoTaller
            End If
        Next
    End Sub

    Private Sub AgregarColumnaSiFalta(dt As DataTable, nombre As String, tipo As Type)
        If Not dt.Columns.Contains(nombre) Then dt.Columns.Add(nombre, tipo)
    End Sub

    Private Function FiltrarPivotInformeInterno(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas, dtPivot As DataTable, Optional unidadesPorTecnico As Dictionary(Of String, HashSet(Of Integer)) = Nothing) As DataTable
        ' A null filter or an empty pivot passes through unchanged, and the same instance is
        ' returned when every row qualifies.
        If dtPivot Is Nothing OrElse dtPivot.Rows.Count = 0 OrElse f Is Nothing Then Return dtPivot
        Dim filas = dtPivot.AsEnumerable.Where(Function(r) FilaPivotCumpleFiltroInforme(r, f, unidadesPorTecnico)).ToList()
        If filas.Count = dtPivot.Rows.Count Then Return dtPivot
        If filas.Count = 0 Then Return dtPivot.Clone()
        Return filas.CopyToDataTable()
    End Function

    Public Function FiltrarPivotPorFiltroInforme(f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas, dtPivot As DataTable, Optional unidadesPorTecnico As Dictionary(Of String, HashSet(Of Integer)) = Nothing) As DataTable
        Return FiltrarPivotInformeInterno(f, dtPivot, unidadesPorTecnico)
    End Function

    ''' <summary>
    ''' A whole-project filter sets only the asunto and the campo/taller scope. A Nothing scope also
    ''' becomes "SEPARADO".
    ''' </summary>
    Public Function FiltroInformeProyectoCompleto(idAsunto As Integer, Optional ambitoCampoTaller As String = "SEPARADO") As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas
        Return New PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas With {
            .IdAsunto = idAsunto,
            .AmbitoCampoTaller = If(ambitoCampoTaller, "SEPARADO")
        }
    End Function

    ''' <summary>
    ''' Numeric id filters require their column and an exact match, and the technician filter
    ''' requires a unit map. Text filters go through CoincideTextoFiltro, which lets a row pass when
    ''' its column is absent.
    ''' </summary>
    Private Function FilaPivotCumpleFiltroInforme(row As DataRow, f As PorcentajeEndLiberacionConsultas.FiltroInformeEndAreas, Optional unidadesPorTecnico As Dictionary(Of String, HashSet(Of Integer)) = Nothing) As Boolean
        If f.IdContratoUnidad > 0 Then
            If Not row.Table.Columns.Contains("id_contrato_unidad") OrElse row.IsNull("id_contrato_unidad") Then Return False
            If Convert.ToInt32(row("id_contrato_unidad"), CultureInfo.InvariantCulture) <> f.IdContratoUnidad Then Return False
        End If
        If f.IdCircuito > 0 Then
            If Not row.Table.Columns.Contains("id_circuito") OrElse row.IsNull("id_circuito") Then Return False
            If Convert.ToInt32(row("id_circuito"), CultureInfo.InvariantCulture) <> f.IdCircuito Then Return False
        End If
        If Not CoincideTextoFiltro(row, ClaveColCircuito, f.CodCircuito) Then Return False
        If Not CoincideTextoFiltro(row, "cod_isometrico", f.CodIsometrico) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CampoTaller) Then
            Dim ct As String = ""
            ' Only "C" and "T" are recognised, mapped to "Campo" and "Taller"; any other value
            ' leaves the row unfiltered.
            If String.Equals(f.CampoTaller, "C", StringComparison.OrdinalIgnoreCase) Then ct = "Campo"
            If String.Equals(f.CampoTaller, "T", StringComparison.OrdinalIgnoreCase) Then ct = "Taller"
            If ct <> "" AndAlso Not CoincideTextoFiltro(row, ClaveColCampoTaller, ct) Then Return False
        End If
        If Not String.IsNullOrWhiteSpace(f.NombreTecnico) Then
            Dim unidadesTecnico As HashSet(Of Integer) = Nothing
            ' The trimmed technician name is the map key. A missing map, a missing name or an
            ' empty unit set rejects every row, so the result is empty rather than unfiltered.
            If unidadesPorTecnico Is Nothing OrElse Not unidadesPorTecnico.TryGetValue(f.NombreTecnico.Trim(), unidadesTecnico) OrElse unidadesTecnico Is Nothing OrElse unidadesTecnico.Count = 0 Then Return False
            If Not row.Table.Columns.Contains("id_contrato_unidad") OrElse row.IsNull("id_contrato_unidad") Then Return False
            If Not unidadesTecnico.Contains(Convert.ToInt32(row("id_contrato_unidad"), CultureInfo.InvariantCulture)) Then Return False
        End If
        If Not CoincideTextoFiltro(row, ClaveColEspecificacion, f.CodEspecificacion) Then Return False
        If Not CoincideTextoFiltro(row, ClaveColTipoUnion, f.CodTipoUnion) Then Return False
        If Not CoincideTextoFiltro(row, ClaveColZona, f.CodZona) Then Return False
        If Not CoincideTextoFiltro(row, "diametro", f.CodDiametro) Then Return False
        If Not CoincideTextoFiltro(row, "cod_linea", f.CodLinea) Then Return False
        If Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            ' An END filter rejects rows when the pivot has no <prefix>_req column for that END at
            ' all. Otherwise it keeps only rows whose requirement count is positive; a null count
            ' reads as 0.
            Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(f.CodEnd.Trim())
            If Not row.Table.Columns.Contains(pref & "_req") Then Return False
            Dim req As Integer = 0
            If Not row.IsNull(pref & "_req") Then req = Convert.ToInt32(row(pref & "_req"), CultureInfo.InvariantCulture)
            If req <= 0 AndAlso Not TieneEndRequeridoEnPivot(row, f.CodEnd.Trim()) Then Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A missing or null requirement column counts as not required.
    ''' </summary>
    Private Function TieneEndRequeridoEnPivot(row As DataRow, codEnd As String) As Boolean
        Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(codEnd)
        If row.Table.Columns.Contains(pref & "_req") AndAlso Not row.IsNull(pref & "_req") Then
            Return Convert.ToInt32(row(pref & "_req"), CultureInfo.InvariantCulture) > 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' Exact trimmed equality ignoring case, with no NormalizarDimension step. A "-" cell therefore
    ''' does not match a "(sin dato)" filter, and a blank filter accepts everything.
    ''' </summary>
    Private Function CoincideTextoFiltro(row As DataRow, col As String, filtro As String) As Boolean
        If String.IsNullOrWhiteSpace(filtro) Then Return True
        If Not row.Table.Columns.Contains(col) Then Return True
        Dim v As String = Convert.ToString(If(row.IsNull(col), "", row(col)), CultureInfo.InvariantCulture).Trim()
        Return String.Equals(v, filtro.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function ConstruirTablaPorEnd(dtPivot As DataTable, ctx As CuadroAnalisisEnd) As DataTable
        Dim dtTabla As DataTable = CrearEsquemaTablaDimension()
        ' One candidate row per asunto END code. An END that no pivot row requires is skipped
        ' instead of producing a zero row.
        If ctx.CodEnds Is Nothing Then Return dtTabla
        For Each ce As String In ctx.CodEnds
            Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(ce)
            Dim dtSub As DataTable = FiltrarPivotConEndReq(dtPivot, pref)
            If dtSub.Rows.Count = 0 Then Continue For
            ' The summary still receives the full END list, but it only sees rows that require ce.
            Dim res As DataTable = PorcentajeEndMarcajeResumen.ConstruirResumenDesdeDetallePivot(dtSub, ctx.CodEnds, ctx.PorcentajesPorEnd, ctx.Modo)
            AgregarFilaDimension(dtTabla, ce, res, dtSub, ctx.CodEnds, ctx.PorcentajesPorEnd)
        Next
        Return OrdenarTablaDimension(dtTabla)
    End Function

    ''' <summary>
    ''' Keeps rows whose &lt;prefix&gt;_req is positive. A missing column or no match gives an empty
    ''' clone with the pivot's schema.
    ''' </summary>
    Private Function FiltrarPivotConEndReq(dtPivot As DataTable, pref As String) As DataTable
        Dim colReq As String = pref & "_req"
        If Not dtPivot.Columns.Contains(colReq) Then Return dtPivot.Clone()
        Dim filas = dtPivot.AsEnumerable().Where(Function(r)
            If r.IsNull(colReq) Then Return False
            Return Convert.ToInt32(r(colReq), CultureInfo.InvariantCulture) > 0
        End Function).ToList()
        If filas.Count = 0 Then Return dtPivot.Clone()
        Return filas.CopyToDataTable()
    End Function

    Private Function ConstruirTablaPorDimension(dtPivot As DataTable, ctx As CuadroAnalisisEnd, colDimension As String) As DataTable
        Dim dtTabla As DataTable = CrearEsquemaTablaDimension()
        ' A null pivot or a missing dimension column yields only the empty schema.
        If dtPivot Is Nothing OrElse Not dtPivot.Columns.Contains(colDimension) Then Return dtTabla
        ' Groups by normalised value, so null, "", "-" and "—" all fall into a single "(sin dato)"
        ' row. The key order is later replaced by OrdenarTablaDimension.
        Dim grupos = dtPivot.AsEnumerable().GroupBy(Function(r) NormalizarDimension(Convert.ToString(If(r.IsNull(colDimension), "", r(colDimension)), CultureInfo.InvariantCulture))).OrderBy(Function(g) g.Key)
        For Each grupo In grupos
            Dim dtSub As DataTable = grupo.CopyToDataTable()
            Dim res As DataTable = PorcentajeEndMarcajeResumen.ConstruirResumenDesdeDetallePivot(dtSub, ctx.CodEnds, ctx.PorcentajesPorEnd, ctx.Modo)
            AgregarFilaDimension(dtTabla, grupo.Key, res, dtSub, ctx.CodEnds, ctx.PorcentajesPorEnd)
        Next
        Return OrdenarTablaDimension(dtTabla)
    End Function
    ''' <summary>
    ''' Shared schema for the pivot, aggregate and direct row builders. Any new column must also be
    ''' written in AgregarFilaDimension and AgregarFilaDimensionDirecta, or it stays null.
    ''' </summary>
    Private Function CrearEsquemaTablaDimension() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("dimension", GetType(String))
        dt.Columns.Add("uniones", GetType(Integer))
        dt.Columns.Add("req", GetType(Integer))
        dt.Columns.Add("marcadas", GetType(Integer))
        dt.Columns.Add("pct_marcadas", GetType(Decimal))
        dt.Columns.Add("remesa", GetType(Integer))
        dt.Columns.Add("ok_sin_informe", GetType(Integer))
        dt.Columns.Add("informe_liberadas", GetType(Integer))
        dt.Columns.Add("rechazados", GetType(Integer))
        dt.Columns.Add("pendientes", GetType(Integer))
        dt.Columns.Add("pct_pendientes", GetType(Decimal))
        dt.Columns.Add("sin_marcar", GetType(Integer))
        dt.Columns.Add("pct_sin_marcar", GetType(Decimal))
        dt.Columns.Add("pte_remesa", GetType(Integer))
        dt.Columns.Add("pte_resultado", GetType(Integer))
        Return dt
    End Function
    Private Sub AgregarFilaDimension(
    dt As DataTable,
    dimension As String,
    res As DataTable,
    subPivot As DataTable,
    codEnds As List(Of String),
    pcts As Dictionary(Of String, List(Of Decimal)),
    Optional unionesOverride As Integer = -1
)
        ' The default -1 means "take total_uniones from the summary". Zero or any positive
        ' override is used as given.
        Dim uniones As Integer = If(unionesOverride >= 0, unionesOverride, ExtraerMetrica(res, "total_uniones"))
        Dim req As Integer = ExtraerMetrica(res, "req")
        Dim marcadas As Integer = ExtraerMetrica(res, "marcadas")
        Dim remesa As Integer = ExtraerMetrica(res, "remesa")
        Dim okSinInforme As Integer = ExtraerMetrica(res, "ok_sin_informe")
        Dim informeLiberadas As Integer = ExtraerMetrica(res, "informe_liberadas")
        Dim pendientes As Integer = ExtraerMetrica(res, "pendientes")
        ' Rejections are counted from the union rows themselves, not from a summary metric, so the
        ' count needs the sub-pivot.
        Dim rechazados As Integer = If(subPivot IsNot Nothing, ContarRechazados(subPivot, codEnds, pcts), 0)
        Dim sinMarcar As Integer = Math.Max(req - marcadas, 0)
        Dim pteRemesa As Integer = Math.Max(marcadas - remesa, 0)
        ' Example: remesa 5 with 2 released gives pte_resultado 3. Unlike
        ' AgregarFilaDimensionDirecta, okSinInforme is not subtracted here.
        Dim pteResultado As Integer = Math.Max(remesa - informeLiberadas, 0)
        Dim row As DataRow = dt.NewRow()
        row("dimension") = dimension
        row("uniones") = uniones
        row("req") = req
        row("marcadas") = marcadas
        row("pct_marcadas") = PctDecimal(marcadas, req)
        row("remesa") = remesa
        row("ok_sin_informe") = okSinInforme
        row("informe_liberadas") = informeLiberadas
        row("rechazados") = rechazados
        row("pendientes") = pendientes
        row("pct_pendientes") = PctDecimal(pendientes, req)
        row("sin_marcar") = sinMarcar
        row("pct_sin_marcar") = PctDecimal(sinMarcar, req)
        row("pte_remesa") = pteRemesa
        row("pte_resultado") = pteResultado
        dt.Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Counts (union, END) pairs, not unions. A union rejected in two ENDs adds 2.
    ''' </summary>
    Private Function ContarRechazados(dtPivot As DataTable, codEnds As List(Of String), pcts As Dictionary(Of String, List(Of Decimal))) As Integer
        If dtPivot Is Nothing OrElse codEnds Is Nothing Then Return 0
        PorcentajeEndUnionCwr.ObtenerContablesCwrDeTabla(dtPivot)
        Dim n As Integer = 0
        For Each row As DataRow In dtPivot.Rows
            ' Only unions that UnionCuentaSoldadas accepts are considered.
            If Not PorcentajeEndLiberacionConsultas.UnionCuentaSoldadas(row) Then Continue For
            For Each ce As String In codEnds
                Dim pref As String = PorcentajeEndLiberacionConsultas.SafeCodEndCol(ce)
                ' A pair counts only when both the state and pct columns exist and are non-null.
                If Not dtPivot.Columns.Contains(pref & "_estado_cod") OrElse row.IsNull(pref & "_estado_cod") Then Continue For
                If Not dtPivot.Columns.Contains(pref & "_pct") OrElse row.IsNull(pref & "_pct") Then Continue For
                Dim est As String = Convert.ToString(row(pref & "_estado_cod"), CultureInfo.InvariantCulture).Trim().ToLowerInvariant()
                ' The state is trimmed and lowercased before the comparison, so "Rechazado " also
                ' counts.
                If est <> "informe_rechazado" AndAlso est <> "rechazado" Then Continue For
                If Not EsEnsayoReqPivot(row, ce, pref, pcts) Then Continue For
                n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>
    ''' True only when the END's requirement column exists, is non-null and is positive.
    ''' </summary>
    Private Function EsEnsayoReqPivot(row As DataRow, ce As String, pref As String, pcts As Dictionary(Of String, List(Of Decimal))) As Boolean
        If Not row.Table.Columns.Contains(pref & "_req") OrElse row.IsNull(pref & "_req") Then Return False
        Return Convert.ToInt32(row(pref & "_req"), CultureInfo.InvariantCulture) > 0
    End Function

    ''' <summary>
    ''' Reads the "general" value of the first row whose metrica_cod matches ignoring case. A
    ''' missing summary, a missing metric or a null value gives 0.
    ''' </summary>
    Private Function ExtraerMetrica(res As DataTable, codMetrica As String) As Integer
        If res Is Nothing Then Return 0
        For Each fila As DataRow In res.Rows
            If Not fila.IsNull("metrica_cod") AndAlso String.Equals(Convert.ToString(fila("metrica_cod"), CultureInfo.InvariantCulture), codMetrica, StringComparison.OrdinalIgnoreCase) Then
                Return If(fila.IsNull("general"), 0, Convert.ToInt32(fila("general"), CultureInfo.InvariantCulture))
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Percentage to one decimal, using Decimal rounding to even. Examples: 7 of 10 gives 70.0, 1
    ''' of 3 gives 33.3, and 1 of 16 gives 6.2. A total of zero or below gives 0.
    ''' </summary>
    Private Function PctDecimal(parte As Integer, total As Integer) As Decimal
        If total <= 0 Then Return 0D
        Return Math.Round(CDec(parte) * 100.0D / CDec(total), 1)
    End Function

    Private Function NormalizarDimension(v As String) As String
        Dim s As String = (If(v, "")).Trim()
        ' Blank and dash placeholders collapse into one label, so grouping and focus matching
        ' treat them as the same missing value.
        If s = "" OrElse s = "-" OrElse s = "—" Then Return "(sin dato)"
        Return s
    End Function

    Private Function OrdenarTablaDimension(dt As DataTable) As DataTable
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return dt
        Dim dv As DataView = dt.DefaultView
        ' Most-required dimensions come first, with ties broken alphabetically. ToTable returns a
        ' new table, while an empty input is returned as is.
        dv.Sort = "req DESC, dimension ASC"
        Return dv.ToTable()
    End Function

End Module
