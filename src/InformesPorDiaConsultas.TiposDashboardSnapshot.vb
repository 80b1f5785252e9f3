' Holds the data for a backlog dashboard by END type and for a cached snapshot of it.
' DashboardCascadaEnd bundles the tables of one dashboard result and a cross-result object.
' SnapshotCacheBacklogEnd keeps a load for one IdAsunto: all-rows tables, detail tables per
' NivelJerarquia and string-keyed dictionaries of further tables. It also builds three summary
' tables on every read from ResumenPorEndAll, going through FilasResumen, SumarColumna and
' ValorDecimal. The private SeedEvolucionEnd structure carries marked and tested counts and
' derives the pending counts, clamped at zero.
Option Strict On
Option Explicit On
Imports MySqlConnector

Partial Public Module InformesPorDiaConsultas

    Partial Public NotInheritable Class DashboardCascadaEnd
        ''' <summary>
        ''' The backing fields are plain storage with no checks, so every table stays Nothing until
        ''' a caller assigns it.
        ''' </summary>
        Private _ResumenPorEnd As DataTable
        Private _DetalleJerarquia As DataTable
        Private _SeriePeriodo As DataTable
        Private _SerieEvolucion As DataTable
        Private _SerieCascada As DataTable
        Private _SerieJerarquia As DataTable
        Private _SerieProporcionesCt As DataTable
        Private _CruzadoWdump As InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump

        Public Property ResumenPorEnd As DataTable
            Get
                Return _ResumenPorEnd
            End Get
            Set(value As DataTable)
                _ResumenPorEnd = value
            End Set
        End Property

        Public Property DetalleJerarquia As DataTable
            Get
                Return _DetalleJerarquia
            End Get
            Set(value As DataTable)
                _DetalleJerarquia = value
            End Set
        End Property

        Public Property SeriePeriodo As DataTable
            Get
                Return _SeriePeriodo
            End Get
            Set(value As DataTable)
                _SeriePeriodo = value
            End Set
        End Property

        Public Property SerieEvolucion As DataTable
            Get
                Return _SerieEvolucion
            End Get
            Set(value As DataTable)
                _SerieEvolucion = value
            End Set
        End Property

        Public Property SerieCascada As DataTable
            Get
                Return _SerieCascada
            End Get
            Set(value As DataTable)
                _SerieCascada = value
            End Set
        End Property

        Public Property SerieJerarquia As DataTable
            Get
                Return _SerieJerarquia
            End Get
            Set(value As DataTable)
                _SerieJerarquia = value
            End Set
        End Property

        Public Property SerieProporcionesCt As DataTable
            Get
                Return _SerieProporcionesCt
            End Get
            Set(value As DataTable)
                _SerieProporcionesCt = value
            End Set
        End Property

        Public Property CruzadoWdump As InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump
            Get
                Return _CruzadoWdump
            End Get
            Set(value As InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump)
                _CruzadoWdump = value
            End Set
        End Property
    End Class

    Public NotInheritable Class SnapshotCacheBacklogEnd
        ''' <summary>
        ''' Only the four strings get a starting value, so they are empty rather than Nothing on a
        ''' new instance. Tables, dictionaries, dates and counters keep their defaults.
        ''' </summary>
        Public Sub New()
            CampoTaller = ""
            OrigenDatos = ""
            OrigenDatosEvo = ""
            OrigenDatosUnion = ""
        End Sub

        Public Property IdAsunto As Integer
        Public Property CampoTaller As String
        Public Property CargadoUtc As Date
        Public Property Producidas As Integer
        Public Property ProducidasPulg As Decimal
        Public Property OrigenDatos As String
        Public Property OrigenDatosEvo As String
        Public Property OrigenDatosUnion As String
        Public Property ResumenPorEndAll As DataTable
        ''' <summary>
        ''' This starts as Nothing, so a caller must create the dictionary before storing a table
        ''' under any level.
        ''' </summary>
        Public Property DetallePorNivel As Dictionary(Of NivelJerarquia, DataTable)
        Public Property SerieEvolucionTodos As DataTable
        Public Property FlujosEvolucionDiaTodos As DataTable
        Public Property SeedEvoMarcadasAntes As Integer
        Public Property SeedEvoEnsayadasAntes As Integer
        Public Property EvoDiaDesde As Date
        Public Property EvoDiaHasta As Date
        Public Property SeriePeriodoTodos As DataTable
        Public Property CruzadoAll As InformesPorDiaWdumpCruzado.ResultadoCruzadoWdump
        ''' <summary>
        ''' None of these four dictionaries is created here, so a caller must assign each one before
        ''' it can be read or filled.
        ''' </summary>
        Public Property SeriesEvolucionLazy As Dictionary(Of String, DataTable)
        Public Property FlujosEvolucionWdumpDiaLazy As Dictionary(Of String, DataTable)
        Public Property SeedEvolucionWdumpDiaLazy As Dictionary(Of String, Integer())
        Public Property SeriesEvolucionWdumpLazy As Dictionary(Of String, DataTable)

        ''' <summary>
        ''' Totales de la cascada antes de proyectar filtros: una fila por etapa (requeridas,
        ''' ensayadas, remesa sin ensayo, pendientes, liberadas, END de más) con uniones y pulgadas,
        ''' sumando todas las filas de ResumenPorEndAll.
        ''' </summary>
        Public ReadOnly Property ResumenDesglosePreproceso As DataTable
            Get
                ' The table is built fresh on each read, so later changes to ResumenPorEndAll show
                ' up on the next read. Edits to a returned table are not kept.
                Dim dt As New DataTable()
                dt.Columns.Add("etapa", GetType(String))
                dt.Columns.Add("uniones", GetType(Integer))
                dt.Columns.Add("pulgadas", GetType(Decimal))
                For Each etapa In New String() {"requeridas", "ensayadas", "remesa_sin_ensayo", "pendientes", "liberadas", "end_de_mas"}
                    ' A missing column adds zero to the sum, so a row is still written for each of
                    ' the six stages. For example, with two rows whose pendientes are 3 and 5 and
                    ' no pendientes_pulg column, this writes "pendientes", 8, 0. CInt rounds a
                    ' fractional sum to an integer.
                    dt.Rows.Add(etapa, CInt(SumarColumna(etapa)), SumarColumna(etapa & "_pulg"))
                Next
                Return dt
            End Get
        End Property

        ''' <summary>
        ''' Reparto del backlog pendiente por tipo de END: uniones y pulgadas pendientes de cada
        ''' cod_end y su porcentaje sobre el total pendiente.
        ''' </summary>
        Public ReadOnly Property ResumenDistribucionBuckets As DataTable
            Get
                Dim dt As New DataTable()
                dt.Columns.Add("cod_end", GetType(String))
                dt.Columns.Add("pendientes", GetType(Integer))
                dt.Columns.Add("pendientes_pulg", GetType(Decimal))
                dt.Columns.Add("porcentaje", GetType(Decimal))
                ' The total covers the same rows that are grouped below, so the per-group
                ' percentages add up to about 100, give or take rounding.
                Dim totalPendientes As Decimal = SumarColumna("pendientes")
                ' Grouping ignores case, so codes that differ only in case end up in one group.
                ' The group key is the spelling found in that group's first row.
                For Each grupo In FilasResumen().GroupBy(Function(r) Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture), StringComparer.OrdinalIgnoreCase)
                    Dim pendientes As Decimal = grupo.Sum(Function(r) ValorDecimal(r, "pendientes"))
                    ' For example, a group with 30 pending out of a total of 120 gives 25.00. When
                    ' the total is zero, every percentage is 0 and no division takes place.
                    dt.Rows.Add(grupo.Key, CInt(pendientes), grupo.Sum(Function(r) ValorDecimal(r, "pendientes_pulg")),
                                If(totalPendientes > 0D, Math.Round(pendientes * 100D / totalPendientes, 2), 0D))
                Next
                Return dt
            End Get
        End Property

        ''' <summary>
        ''' Por tipo de END, uniones requeridas ya cubiertas (ensayadas o liberadas) frente a las que
        ''' siguen fuera (pendientes o en remesa sin ensayo).
        ''' </summary>
        Public ReadOnly Property ResumenDentroFueraSla As DataTable
            Get
                Dim dt As New DataTable()
                dt.Columns.Add("cod_end", GetType(String))
                dt.Columns.Add("dentro", GetType(Integer))
                dt.Columns.Add("fuera", GetType(Integer))
                For Each grupo In FilasResumen().GroupBy(Function(r) Convert.ToString(r("cod_end"), Globalization.CultureInfo.InvariantCulture), StringComparer.OrdinalIgnoreCase)
                    ' For example, rows of one type with ensayadas 10, liberadas 2, pendientes 4
                    ' and remesa_sin_ensayo 1 give dentro 12 and fuera 5.
                    dt.Rows.Add(grupo.Key,
                                CInt(grupo.Sum(Function(r) ValorDecimal(r, "ensayadas") + ValorDecimal(r, "liberadas"))),
                                CInt(grupo.Sum(Function(r) ValorDecimal(r, "pendientes") + ValorDecimal(r, "remesa_sin_ensayo"))))
                Next
                Return dt
            End Get
        End Property

        Private Function FilasResumen() As IEnumerable(Of DataRow)
            ' All three summaries rely on this check. Without a cod_end column no rows are
            ' counted, even if the other columns exist. ResumenDesglosePreproceso then returns six
            ' rows of zeros, and the other two summaries return no rows.
            If ResumenPorEndAll Is Nothing OrElse Not ResumenPorEndAll.Columns.Contains("cod_end") Then Return Enumerable.Empty(Of DataRow)()
            Return ResumenPorEndAll.AsEnumerable()
        End Function

        Private Function SumarColumna(columna As String) As Decimal
            ' This walks every row once per call, so ResumenDesglosePreproceso reads the table
            ' twelve times: once per stage and once more for each _pulg column.
            Return FilasResumen().Sum(Function(r) ValorDecimal(r, columna))
        End Function

        Private Shared Function ValorDecimal(r As DataRow, columna As String) As Decimal
            ' A missing column or a DBNull counts as zero, so sums still work when the schema is
            ' partial. A value that cannot be converted to Decimal makes Convert throw.
            If Not r.Table.Columns.Contains(columna) OrElse r.IsNull(columna) Then Return 0D
            Return Convert.ToDecimal(r(columna), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Counts of unions and inches marked and tested up to some earlier point, kept so that the
    ''' pending values can be derived from them.
    ''' </summary>
    Private Structure SeedEvolucionEnd
        Public MarcadasAntes As Integer
        Public EnsayadasAntes As Integer
        Public MarcadasAntesPulg As Decimal
        Public EnsayadasAntesPulg As Decimal

        Public ReadOnly Property PendientesAntes As Integer
            Get
                ' The difference is clamped so that more tested than marked never shows a negative
                ' backlog. For example, 5 marked and 7 tested gives 0, not -2.
                Return Math.Max(0, MarcadasAntes - EnsayadasAntes)
            End Get
        End Property

        Public ReadOnly Property PendientesAntesPulg As Decimal
            Get
                ' The same clamp applies to inches. For example, 12.5 marked and 4.0 tested gives
                ' 8.5.
                Return Math.Max(0D, MarcadasAntesPulg - EnsayadasAntesPulg)
            End Get
        End Property
    End Structure

    ''' <summary>
    ''' The explicit values keep each member's number fixed if these enums are converted to and from
    ''' Integer.
    ''' </summary>
    Public Enum GranularidadPeriodo As Integer
        Dia = 0
        Semana = 1
        Mes = 2
    End Enum

    Public Enum ModoMetricaBacklog As Integer
        Uniones = 0
        Pulgadas = 1
    End Enum

    ''' <summary>
    ''' These members are the keys used for DetallePorNivel in the snapshot.
    ''' </summary>
    Public Enum NivelJerarquia As Integer
        Area = 0
        Zona = 1
        Circuito = 2
        Isometrico = 3
        Tramo = 4
    End Enum

End Module
