' Builds the data for the informe and backlog views: it rolls a daily series up into day, week or
' month buckets, normalizes the shared filter, and assembles SQL fragments that restrict rows by
' END and classify each required row (alias rq). Every fragment is either empty or begins with "
' AND ", so callers can append the results in any order to a WHERE clause. The two runners open a
' Conexion, suspend its auto-close, fill a DataTable through a parameter callback, and then resume
' auto-close and close in Finally. The filter class and the KPI containers passed between these
' queries are declared at the end.
Imports System.Globalization
Imports MySqlConnector

Partial Public Module InformesPorDiaConsultas

#Region "Agrupación por granularidad (chart de backlog)"

    ''' <summary>
    ''' Agrega el DT diario de una serie por granularidad (Día/Semana/Mes).
    ''' Devuelve columnas: periodo (string para mostrar), periodo_orden (DateTime de inicio), n_informes, n_uniones, n_requeridos.
    ''' </summary>
    Public Function AgruparSeriePorGranularidad(raw As DataTable,
                                                gran As GranularidadPeriodo,
                                                diaInicio As DayOfWeek) As DataTable
        ' The schema is built first so that a null or empty input still returns a table with all
        ' five columns and no rows.
        Dim t As New DataTable()
        t.Columns.Add("periodo", GetType(String))
        t.Columns.Add("periodo_orden", GetType(DateTime))
        t.Columns.Add("n_informes", GetType(Integer))
        t.Columns.Add("n_uniones", GetType(Integer))
        t.Columns.Add("n_requeridos", GetType(Integer))

        If raw Is Nothing OrElse raw.Rows.Count = 0 Then Return t

        ' Day mode copies the rows one for one in input order without merging them, so duplicate
        ' dates in raw give duplicate rows, and the dd/MM label has no year.
        If gran = GranularidadPeriodo.Dia Then
            For Each r As DataRow In raw.Rows
                Dim fi As Date = Convert.ToDateTime(r("fecha_informe"), CultureInfo.InvariantCulture).Date
                Dim row As DataRow = t.NewRow()
                row("periodo") = fi.ToString("dd/MM", CultureInfo.InvariantCulture)
                row("periodo_orden") = fi
                row("n_informes") = LeerInt(r, "n_informes")
                row("n_uniones") = LeerInt(r, "n_uniones")
                row("n_requeridos") = LeerInt(r, "n_requeridos")
                t.Rows.Add(row)
            Next
            Return t
        End If

        ' Each bucket is keyed by its display label, and its tuple holds the period start and
        ' running sums of informes, uniones and requeridos.
        Dim agrup As New Dictionary(Of String, Tuple(Of Date, Integer, Integer, Integer))(StringComparer.Ordinal)
        For Each r As DataRow In raw.Rows
            Dim fi As Date = Convert.ToDateTime(r("fecha_informe"), CultureInfo.InvariantCulture).Date
            Dim clave As String
            Dim ordenPeriodo As Date
            ' A row from the 17th of a month is mapped to the 1st of that month, with the key in
            ' yyyy-MM form.
            If gran = GranularidadPeriodo.Mes Then
                ordenPeriodo = New Date(fi.Year, fi.Month, 1)
                clave = ordenPeriodo.ToString("yyyy-MM", CultureInfo.InvariantCulture)
            Else
                ' The week key combines the year of the week start with the project week number,
                ' formatted with two digits after "S".
                Dim inicioSem As Date = InicioSemana(fi, diaInicio)
                ordenPeriodo = inicioSem
                Dim numSem As Integer = ResumenProyectoConsultas.NumeroSemanaProyecto(fi, diaInicio)
                clave = $"{inicioSem.Year}-S{numSem:00}"
            End If

            Dim prev As Tuple(Of Date, Integer, Integer, Integer) = Nothing
            ' Tuples are immutable, so a new zero tuple is created for an unseen key, and the
            ' entry is replaced with fresh sums on every row.
            If Not agrup.TryGetValue(clave, prev) Then
                prev = Tuple.Create(ordenPeriodo, 0, 0, 0)
            End If
            agrup(clave) = Tuple.Create(ordenPeriodo,
                                        prev.Item2 + LeerInt(r, "n_informes"),
                                        prev.Item3 + LeerInt(r, "n_uniones"),
                                        prev.Item4 + LeerInt(r, "n_requeridos"))
        Next

        ' Buckets are sorted by their start date rather than by their key, so the chart reads
        ' chronologically.
        For Each kv In agrup.OrderBy(Function(x) x.Value.Item1)
            Dim row As DataRow = t.NewRow()
            row("periodo") = kv.Key
            row("periodo_orden") = kv.Value.Item1
            row("n_informes") = kv.Value.Item2
            row("n_uniones") = kv.Value.Item3
            row("n_requeridos") = kv.Value.Item4
            t.Rows.Add(row)
        Next

        Return t
    End Function

    Private Function InicioSemana(d As Date, diaInicio As DayOfWeek) As Date
        ' The delta is the number of days back to the configured week start, and adding 7 keeps it
        ' non-negative before Mod. For a Wednesday (3) with a Monday (1) start it is (3-1+7) Mod 7
        ' = 2; for a Sunday (0) it is 6, which reaches the previous Monday.
        Dim delta As Integer = ((CInt(d.DayOfWeek) - CInt(diaInicio)) + 7) Mod 7
        Return d.AddDays(-delta).Date
    End Function

#End Region

    ''' <summary>
    ''' Changes and returns the same instance: Nothing becomes a default filter, reversed dates are
    ''' swapped, the lookback is forced into 1..104 (12 when it is zero or negative), and TecnicaRx
    ''' is normalized.
    ''' </summary>
    Private Function Validar(filtro As FiltroInformesConsulta) As FiltroInformesConsulta
        If filtro Is Nothing Then
            filtro = New FiltroInformesConsulta()
        End If
        If filtro.FechaHasta < filtro.FechaDesde Then
            Dim tmp As Date = filtro.FechaDesde
            filtro.FechaDesde = filtro.FechaHasta
            filtro.FechaHasta = tmp
        End If
        If filtro.NumPeriodosLookback <= 0 Then
            filtro.NumPeriodosLookback = 12
        End If
        If filtro.NumPeriodosLookback > 104 Then
            filtro.NumPeriodosLookback = 104
        End If
        filtro.TecnicaRx = NormalizarFiltroTecnicaRx(filtro.TecnicaRx)
        Return filtro
    End Function

    ''' <summary>
    ''' The checks run in order of precedence: the UT/Rx family filter, then IdEnd, then CodEnd
    ''' compared as a Latin-1 literal. Only when no END is selected are the optional codes (Visual,
    ''' RxATT) excluded.
    ''' </summary>
    Private Function SqlCondFiltroEnd(f As FiltroInformesConsulta, aliasEnt As String) As String
        If f Is Nothing Then
            Return ""
        ElseIf EsFiltroFamiliaUtRx(f) Then
            Return " AND EXISTS (SELECT 1 FROM gstpr_wm_end en_f WHERE en_f.id_end = " & aliasEnt & ".id_end AND CONVERT(en_f.cod_end USING latin1) IN ('UT','Rx'))"
        ElseIf f.IdEnd > 0 Then
            Return SqlCondIdEnd(f.IdEnd, aliasEnt)
        ElseIf Not String.IsNullOrWhiteSpace(f.CodEnd) Then
            Return " AND EXISTS (SELECT 1 FROM gstpr_wm_end en_f WHERE en_f.id_end = " & aliasEnt & ".id_end AND en_f.cod_end = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim()) & ")"
        Else
            Return SqlCondExcluirEndsOpcionalesPorIdEnd(f, aliasEnt)
        End If
    End Function

    ''' <summary>
    ''' This is for queries that already join the END table under aliasEnd. A blank CodEnd returns
    ''' no condition even before the family check, and no exclusion list is applied here.
    ''' </summary>
    Public Function SqlCondCodEndEnAlias(f As FiltroInformesConsulta, aliasEnd As String) As String
        If f Is Nothing OrElse String.IsNullOrWhiteSpace(f.CodEnd) Then
            Return ""
        ElseIf EsFiltroFamiliaUtRx(f) Then
            Return " AND CONVERT(" & aliasEnd & ".cod_end USING latin1) IN ('UT','Rx')"
        Else
            Return " AND CONVERT(" & aliasEnd & ".cod_end USING latin1) = " & importacion_datos_cliente.SqlLiteralLatin1(f.CodEnd.Trim())
        End If
    End Function

    Private Function SqlCondExcluirEndsOpcionalesPorIdEnd(f As FiltroInformesConsulta, aliasEnt As String) As String
        ' The exclusion is written as NOT EXISTS against the END table because the alias here
        ' carries only id_end.
        Dim lista As String = ListaCodEndsExcluidosSql(f)
        If String.IsNullOrEmpty(lista) Then
            Return ""
        End If
        Return " AND NOT EXISTS (SELECT 1 FROM gstpr_wm_end en_x WHERE en_x.id_end = " & aliasEnt & ".id_end AND CONVERT(en_x.cod_end USING latin1) IN (" & lista & "))"
    End Function

    Private Function SqlCondExcluirEndsOpcionalesEnAlias(f As FiltroInformesConsulta, aliasEnd As String) As String
        Dim lista As String = ListaCodEndsExcluidosSql(f)
        If String.IsNullOrEmpty(lista) Then
            Return ""
        End If
        Return " AND CONVERT(" & aliasEnd & ".cod_end USING latin1) NOT IN (" & lista & ")"
    End Function

    ''' <summary>
    ''' A null filter excludes both codes. With IncluirVisual = True and IncluirRxAtt = False the
    ''' list is "'RxATT'"; with both True it is empty, and callers then add no condition.
    ''' </summary>
    Private Function ListaCodEndsExcluidosSql(f As FiltroInformesConsulta) As String
        If f Is Nothing Then
            Return "'Visual','RxATT'"
        End If
        Dim excluidos As New List(Of String)()
        If Not f.IncluirVisual Then
            excluidos.Add("'Visual'")
        End If
        If Not f.IncluirRxAtt Then
            excluidos.Add("'RxATT'")
        End If
        If excluidos.Count = 0 Then
            Return ""
        End If
        Return String.Join(",", excluidos)
    End Function

    Private Function SqlCondIdEnd(idEnd As Integer, aliasRq As String) As String
        ' An id of zero or less adds no condition; the value is formatted with the invariant
        ' culture so it stays a plain integer literal.
        If idEnd <= 0 Then
            Return ""
        End If
        Return " AND " & aliasRq & ".id_end = " & idEnd.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A required row counts as covered if it is released, has a linked report that is not
    ''' rejected, or has an OK or N/A date.
    ''' </summary>
    Private Function SqlExprConInformeOLiberadoRq() As String
        Return "(" & SqlExprConInformeLiberadaRq() & " OR " & SqlExprOkSinInformeRq() & ")"
    End Function

    Private Function SqlExprConInformeLiberadaRq() As String
        ' A linked report that is rejected does not count, although the liberado flag alone is
        ' enough to count the row.
        Return "(IFNULL(rq.liberado, 0) = 1 OR (" & SqlExprInformeVinculadoRq() & " AND NOT " & SqlExprInformeRechazadoRq() & "))"
    End Function

    Private Function SqlExprOkSinInformeRq() As String
        ' IFNULL gives YEAR a value, and the > 1 test treats stored dates with year 0 or 1 as
        ' unset.
        Return "((rq.v_b_ok IS NOT NULL AND YEAR(IFNULL(rq.v_b_ok, '1900-01-01')) > 1) OR (rq.n_a IS NOT NULL AND YEAR(IFNULL(rq.n_a, '1900-01-01')) > 1))"
    End Function

    Private Function SqlExprInformeVinculadoRq() As String
        Return "EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_i WHERE ri_i.f_eliminar IS NULL AND ri_i.id_end_requerido = rq.id_end_requerido AND ri_i.id_end_informe IS NOT NULL)"
    End Function

    Private Function SqlExprInformeRechazadoRq() As String
        ' Rejected means the row is not released and at least one active sector tied to a report
        ' link has a resultado other than 1.
        Return "(IFNULL(rq.liberado, 0) = 0 AND EXISTS (SELECT 1 FROM gstpr_wm_end_sectores sc_e WHERE sc_e.id_end_requerido = rq.id_end_requerido AND sc_e.f_eliminar IS NULL AND sc_e.id_end_requerido_r_i IS NOT NULL AND sc_e.resultado <> 1))"
    End Function

    Private Function SqlExprRemesaSinEnsayoRq() As String
        ' The row is linked to an active laboratory batch but is not yet covered by the expression
        ' above.
        Return "(EXISTS (SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri_r INNER JOIN gstpr_wm_end_remesas rem_r ON rem_r.id_end_remesa = ri_r.id_end_remesa AND rem_r.f_eliminar IS NULL AND " & PorcentajeEndMarcajeAcciones.SqlEsRemesaLaboratorio("rem_r") & " WHERE ri_r.f_eliminar IS NULL AND ri_r.id_end_requerido = rq.id_end_requerido AND ri_r.id_end_remesa IS NOT NULL) AND NOT " & SqlExprConInformeOLiberadoRq() & ")"
    End Function

    ''' <summary>
    ''' Every failure, including the failure to open the connection raised inside the Try, is
    ''' rethrown wrapped by the Catch, so that message is prefixed with "Error en consulta END
    ''' cobertura/avance: ".
    ''' </summary>
    Private Function EjecutarConParams(sql As String, addParams As Action(Of MySqlCommand)) As DataTable
        Dim dt As New DataTable()
        Dim cn As New Conexion(Nothing)
        Try
            cn.SuspenderAutoCierreConexion()
            If Not cn.IsOpen() Then
                cn.AbrirConexion(False)
            End If
            If cn.conexion Is Nothing OrElse Not cn.IsOpen() Then
                Dim fallo As String = If(cn.UltimoFalloAbrirConexion, "").Trim()
                Throw New InvalidOperationException(If(fallo <> "", "No se pudo abrir la conexión MySQL: " & fallo, "No se pudo abrir la conexión MySQL."))
            End If
            Using cmd As New MySqlCommand(sql, cn.conexion)
                cmd.CommandTimeout = TimeoutSeg
                If addParams IsNot Nothing Then
                    ' The callback adds parameters to the command before Fill runs it with the
                    ' TimeoutSeg timeout.
                    addParams(cmd)
                End If
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Catch ex As Exception
            Throw New InvalidOperationException("Error en consulta END cobertura/avance: " & ex.Message, ex)
        Finally
            ' Auto-close is resumed before the explicit close so the connection does not stay held
            ' open after the query.
            cn.ReanudarAutoCierreConexion()
            cn.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' The silent variant reports errors through errorMsg and returns Nothing instead of throwing,
    ''' so callers must check for Nothing; errors during cleanup are swallowed.
    ''' </summary>
    Private Function EjecutarConParamsSilent(sql As String, addParams As Action(Of MySqlCommand), ByRef errorMsg As String) As DataTable
        errorMsg = Nothing
        Dim dt As New DataTable()
        Dim cn As New Conexion(Nothing)
        Try
            cn.SuspenderAutoCierreConexion()
            If Not cn.IsOpen() Then
                cn.AbrirConexion(False)
            End If
            If cn.conexion Is Nothing OrElse Not cn.IsOpen() Then
                ' If() only replaces Nothing, so an empty failure message stays empty.
                errorMsg = If(cn.UltimoFalloAbrirConexion, "No se pudo abrir MySQL")
                Return Nothing
            End If
            Using cmd As New MySqlCommand(sql, cn.conexion)
                cmd.CommandTimeout = TimeoutSeg
                If addParams IsNot Nothing Then
                    addParams(cmd)
                End If
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        Catch ex As Exception
            errorMsg = If(ex.Message, "")
            Return Nothing
        Finally
            Try
                cn.ReanudarAutoCierreConexion()
                cn.CerrarConexion()
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' A null row, a missing column and DBNull all read as 0, so series without a given count
    ''' column add nothing to the sums.
    ''' </summary>
    Private Function LeerInt(r As DataRow, col As String) As Integer
        If r Is Nothing OrElse Not r.Table.Columns.Contains(col) OrElse r.IsNull(col) Then
            Return 0
        End If
        Return Convert.ToInt32(r(col), CultureInfo.InvariantCulture)
    End Function

    Private Function LeerDec(r As DataRow, col As String) As Decimal
        If r Is Nothing OrElse Not r.Table.Columns.Contains(col) OrElse r.IsNull(col) Then
            Return 0D
        End If
        Return Convert.ToDecimal(r(col), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns trimmed text, or "" when the row, the column or the value is absent.
    ''' </summary>
    Private Function TextoCelda(r As DataRow, col As String) As String
        If r Is Nothing OrElse Not r.Table.Columns.Contains(col) OrElse r.IsNull(col) Then
            Return ""
        End If
        Return Convert.ToString(r(col), CultureInfo.InvariantCulture).Trim()
    End Function

#Region "Cascada de informes (END / requeridos / informes / uniones por fecha)"

    ''' <summary>Filtro común aplicable a todas las consultas (informes y backlog).</summary>
    Public NotInheritable Class FiltroInformesConsulta
        Public Property IdAsunto As Integer
        Public Property FechaDesde As DateTime
        Public Property FechaHasta As DateTime
        Public Property IdEnd As Integer
        Public Property CodEnd As String
        Public Property Nivel As NivelJerarquia
        Public Property Granularidad As GranularidadPeriodo
        Public Property DiaInicioSemana As DayOfWeek
        Public Property IncluirVisual As Boolean
        Public Property IncluirRxAtt As Boolean
        Public Property CampoTaller As String
        Public Property TecnicaRx As String
        Public Property NumPeriodosLookback As Integer
        Public Property ModoMetrica As ModoMetricaBacklog

        Public Sub New()
            ' The defaults cover the last 30 days up to today with daily granularity and Monday
            ' weeks. Both Incluir flags default to False, so Visual and RxATT are excluded unless
            ' they are enabled.
            FechaDesde = DateTime.Today.AddDays(-30)
            FechaHasta = DateTime.Today
            CodEnd = ""
            Nivel = NivelJerarquia.Area
            Granularidad = GranularidadPeriodo.Dia
            DiaInicioSemana = DayOfWeek.Monday
            CampoTaller = ""
            TecnicaRx = ""
            NumPeriodosLookback = 12
            ModoMetrica = ModoMetricaBacklog.Uniones
        End Sub
    End Class

    ''' <summary>
    ''' Holds counts for each stage of the cascade, each with a matching Decimal ...Pulg total.
    ''' OrigenDatos and MensajeError start as empty strings, not Nothing.
    ''' </summary>
    Public NotInheritable Class KpisCascadaEnd
        Public Property Producidas As Integer
        Public Property Requeridas As Integer
        Public Property Ensayadas As Integer
        Public Property RemesaSinEnsayo As Integer
        Public Property Pendientes As Integer
        Public Property Liberadas As Integer
        Public Property EndDeMas As Integer
        Public Property CoberturaMedia As Decimal
        Public Property ProducidasPulg As Decimal
        Public Property RequeridasPulg As Decimal
        Public Property EnsayadasPulg As Decimal
        Public Property RemesaSinEnsayoPulg As Decimal
        Public Property PendientesPulg As Decimal
        Public Property LiberadasPulg As Decimal
        Public Property EndDeMasPulg As Decimal
        Public Property OrigenDatos As String
        Public Property MensajeError As String

        Public Sub New()
            OrigenDatos = ""
            MensajeError = ""
        End Sub
    End Class

    Partial Public NotInheritable Class DashboardCascadaEnd
        ''' <summary>
        ''' This part of the partial class adds only the KPI block; it is Nothing until assigned.
        ''' </summary>
        Public Property Kpis As KpisCascadaEnd
    End Class

#End Region

End Module
