' Fills the top summary area for one circuit. CargarResumenCircuito gets the circuit's unified
' sheet and scope, either from tables the caller passes in or from 60-second queries. It reads the
' first row of each through tolerant helpers that turn missing or bad values into 0. It then
' writes the results to the KPI headers, the tab captions and the footer text, in that order, and
' can start the detailed counters last. An id of zero or below, or any exception, routes to
' LimpiarResumenCircuito, which resets headers, tab counters, progress bar and footer. The small
' shared helpers format numbers, percentages and dates for these labels.
Imports System.Text
Imports MySqlConnector

Partial Public Class Gestion_Circuitos

#Region "Resumen del circuito"

    ' ---------- Resumen del circuito encarado (zona superior) ----------
    ' Estadísticas agregadas del circuito en cabeceras de kpi de la zona
    ' superior; los números viajan también a los contadores de pestaña y al
    ' texto plano del pie.

    Private Sub CargarResumenCircuito(idCircuito As Integer, codCircuito As String,
                                      Optional fichaPrevia As DataTable = Nothing,
                                      Optional alcancePrevio As DataTable = Nothing,
                                      Optional lanzarDetalle As Boolean = True,
                                      Optional diferirDetalleMs As Integer = 0)
        ' Zero or negative ids mean no circuit is selected, so the summary is blanked with dashes
        ' and nothing is queried.
        If idCircuito <= 0 Then
            LimpiarResumenCircuito()
            Return
        End If

        ' Every query and label update runs inside this block. Any failure blanks the summary with
        ' "error" and shows the exception message in the footer.
        Try
            Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)

            ' Ficha y alcance: se reutilizan si llegan ya leídos; si no, se
            ' consultan aquí.
            Dim dtFicha As DataTable = fichaPrevia
            ' A table passed in by the caller saves a second query. Only a sheet read here is
            ' handed to GuardarCacheFichaUnificada.
            If dtFicha Is Nothing Then
                dtFicha = fn.Consulta_datatable_sin_aviso(SqlFichaUnificada(idCircuito), 60)
                GuardarCacheFichaUnificada(idCircuito, dtFicha)
            End If

            Dim dtAlcance As DataTable = alcancePrevio
            ' Unlike the sheet, the scope result is used as-is and is not stored anywhere.
            If dtAlcance Is Nothing Then
                dtAlcance = fn.Consulta_datatable_sin_aviso(SqlAlcanceCircuito(idCircuito, _asunto), 60)
            End If

            ' Ficha del circuito — presión de prueba, faltas y última etapa en
            ' kpis y rótulos.
            Dim presion As String = "", tipoPrueba As String = ""
            Dim ddcc As Integer = 0, faltasAbiertas As Integer = 0, faltasTotal As Integer = 0
            Dim etapa As String = "", fechaEtapa As String = ""
            ' Only the first row is read. With no table or no rows, every value stays 0 or empty,
            ' and the labels below show "0" counts and "sin etapas".
            If dtFicha IsNot Nothing AndAlso dtFicha.Rows.Count > 0 Then
                Dim f = dtFicha.Rows(0)
                presion = fn.GetStr(f, "presion").Trim()
                ' Si no hay "presion", se toma "presion_prueba".
                If presion.Length = 0 Then presion = fn.GetStr(f, "presion_prueba").Trim()
                tipoPrueba = fn.GetStr(f, "tipo_prueba").Trim()
                ' ValorEntero returns 0 when the column is missing, null or not an integer, so a
                ' sheet without these columns shows 0 instead of failing.
                ddcc = ValorEntero(f, "discos_ciegos")
                faltasAbiertas = ValorEntero(f, "faltas_abiertas")
                faltasTotal = ValorEntero(f, "faltas_total")
                etapa = fn.GetStr(f, "ultima_etapa").Trim()
                ' A parseable date is shown as dd/MM/yyyy; anything else is shown as it came.
                fechaEtapa = FormatoFecha(fn.GetStr(f, "ultima_fecha").Trim())
            End If

            ' Alcance del asunto
            Dim isos As Integer = 0, unis As Integer = 0
            ' The scope query is a pure aggregate, so it yields one row holding the isometric and
            ' union counts.
            If dtAlcance IsNot Nothing AndAlso dtAlcance.Rows.Count > 0 Then
                isos = ValorEntero(dtAlcance.Rows(0), "isometricos")
                unis = ValorEntero(dtAlcance.Rows(0), "uniones")
            End If

            ' Cabeceras de kpi del resumen superior
            FijarKpi("c_isometricos", isos.ToString("N0", Globalization.CultureInfo.CurrentCulture))
            ' N0 adds group separators in the current culture, for example 1234 becomes "1.234" in
            ' a Spanish culture. The disc and fault counts below use invariant digits with no
            ' grouping.
            FijarKpi("c_uniones", unis.ToString("N0", Globalization.CultureInfo.CurrentCulture))
            FijarKpi("c_ddcc", ddcc.ToString(Globalization.CultureInfo.InvariantCulture))
            ' For example, 2 open of 5 shows "2 de 5" in the alert color, while 0 open of 5 shows
            ' "0 de 5" in the OK color.
            FijarKpi("c_faltas", faltasAbiertas.ToString(Globalization.CultureInfo.InvariantCulture) &
                     " de " & faltasTotal.ToString(Globalization.CultureInfo.InvariantCulture),
                     If(faltasAbiertas > 0, ColorValorAlerta, ColorValorOk))
            ' With no stage the header reads "sin etapas". A stage with a date reads the stage
            ' name, " · " and the date; without a date, the name alone.
            FijarKpi("c_etapa", (If(etapa.Length > 0, etapa, "sin etapas")) &
                     (If(fechaEtapa.Length > 0, " · " & fechaEtapa, "")))
            FijarKpi("c_avance", "Avance · pulgadas soldadas y END ejecutados")

            ' Contadores y texto plano de las pestañas
            ActualizarContadoresPestanas(isos, faltasAbiertas, ddcc)
            ' The footer repeats the same numbers as plain text, so both must be updated from the
            ' same values.
            ActualizarPie(codCircuito, tipoPrueba, presion, isos, unis, ddcc, faltasAbiertas, etapa, fechaEtapa)

            ' El detalle del circuito se carga al final, diferido diferirDetalleMs.
            If lanzarDetalle Then CargarContadoresDetalle(idCircuito, diferirDetalleMs, True)
        Catch ex As Exception
            LimpiarResumenCircuito("error")
            lb_pie.Text = "Resumen · no se pudo leer el circuito: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The headers are reset to the given text (a dash by default, "error" from the catch) in the
    ''' footer color. The "c_avance" header gets its plain caption back and the circuit progress bar
    ''' is set with -1 values.
    ''' </summary>
    Private Sub LimpiarResumenCircuito(Optional texto As String = "—")
        Dim cabeceras = {"c_ddcc", "c_faltas", "c_pulgadas", "c_etapa"}
        For Each n In cabeceras
            FijarKpi(n, texto, ColorPieTexto)
        Next
        LimpiarContadoresDetalle(texto)
        ActualizarResumenFechas(Nothing)
        FijarKpi("c_avance", "Avance")
        FijarAvance(_barraAvanceCircuito, -1, -1)
        ' Passing -1 makes Contador return an empty string, so the tabs show their bare names with
        ' no count.
        ActualizarContadoresPestanas(-1, -1, -1)
        lb_pie.Text = "Resumen · seleccione un circuito"
    End Sub

    Private Sub ActualizarContadoresPestanas(isometricos As Integer, faltas As Integer, ddcc As Integer)
        tp_isometricos.Text = "Isométricos" & Contador(isometricos)
        tp_faltas.Text = "Faltas" & Contador(faltas)
        tp_ddcc.Text = "Discos ciegos" & Contador(ddcc)
    End Sub

    ''' <summary>
    ''' Negative means unknown and adds nothing, for example -1 gives "". Zero or more is shown in
    ''' parentheses, for example 3 gives " (3)" and 0 gives " (0)".
    ''' </summary>
    Private Shared Function Contador(n As Integer) As String
        If n < 0 Then Return ""
        Return " (" & n.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
    End Function

    Private Sub ActualizarPie(cod As String, tipoPrueba As String, presion As String,
                              isometricos As Integer, uniones As Integer, ddcc As Integer,
                              faltas As Integer, etapa As String, fechaEtapa As String)
        ' Aviso como texto plano bajo la zona superior (no editable)
        Dim sb As New StringBuilder()
        ' Example: code "C-01", test "Hidráulica", pressure "15 bar", 4 ISO, 30 unions, 2 discs, 1
        ' open fault, no stage gives "Circuito C-01  ·  Prueba Hidráulica 15 bar  ·  4 ISO  ·  30
        ' uniones  ·  2 discos ciegos  ·  1 faltas abiertas  ·  sin etapas".
        sb.Append("Circuito ").Append(If(String.IsNullOrWhiteSpace(cod), "—", cod)).Append("  ·  ")
        sb.Append("Prueba ").Append(If(tipoPrueba.Length > 0, tipoPrueba, "—"))
        If presion.Length > 0 Then sb.Append(" ").Append(presion)
        sb.Append("  ·  ").Append(isometricos.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" ISO")
        sb.Append("  ·  ").Append(uniones.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" uniones")
        sb.Append("  ·  ").Append(ddcc.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" discos ciegos")
        sb.Append("  ·  ").Append(faltas.ToString(Globalization.CultureInfo.InvariantCulture)).Append(" faltas abiertas")
        sb.Append("  ·  ").Append(If(etapa.Length > 0, etapa, "sin etapas"))
        If fechaEtapa.Length > 0 Then sb.Append(" ").Append(fechaEtapa)
        lb_pie.Text = sb.ToString()
    End Sub

    ''' <summary>
    ''' Builds one aggregate row with distinct union and isometric counts. The circuit filter and
    ''' the FROM/tramo joins come from CircuitoSpoolAsignacion, and deleted unions and isometrics
    ''' are excluded through their f_eliminar columns.
    ''' </summary>
    Private Shared Function SqlAlcanceCircuito(idCircuito As Integer, idAsunto As Integer) As String
        ' Isométricos y uniones del circuito; por el join a isométricos no
        ' cuenta las huérfanas.
        Dim sc = idCircuito.ToString(Globalization.CultureInfo.InvariantCulture)
        Return "SELECT COUNT(DISTINCT u.id_union) AS uniones, " &
               "COUNT(DISTINCT i.id_isometrico) AS isometricos " &
               CircuitoSpoolAsignacion.SqlFromUnionesConTramo(idAsunto, "trm") &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
               "AND i.f_eliminar IS NULL " &
               "WHERE u.f_eliminar IS NULL AND " &
               CircuitoSpoolAsignacion.SqlFiltroUnionPorCircuito(sc, idAsunto, "trm") & ";"
    End Function

    Private Shared Function ValorEntero(fila As DataRow, columna As String) As Integer
        ' A missing row or column returns 0 instead of throwing, so older or partial result sets
        ' still render.
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(columna) Then Return 0
        Dim v = fila(columna)
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Dim n As Integer
        ' The value is turned into invariant text and then parsed as an integer. A decimal such as
        ' 3.5 becomes "3.5", which does not parse, so 0 is returned rather than a rounded value;
        ' values outside the Integer range also give 0.
        If Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), n) Then Return n
        Return 0
    End Function

    ''' <summary>
    ''' Same guards as ValorEntero. Any value that cannot be converted to Double is caught and
    ''' returns 0.
    ''' </summary>
    Private Shared Function ValorDoble(fila As DataRow, columna As String) As Double
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(columna) Then Return 0
        Dim v = fila(columna)
        If v Is Nothing OrElse IsDBNull(v) Then Return 0
        Try
            Return Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture)
        Catch
            Return 0
        End Try
    End Function

    Private Shared Function FormatoPulgadas(valor As Double) As String
        Return valor.ToString("N0", Globalization.CultureInfo.CurrentCulture)
    End Function

    Private Shared Function Porcentaje(parte As Double, total As Double) As Integer
        If total <= 0 Then Return 0
        ' A zero or negative total returns 0 instead of dividing. CInt rounds halves to even, for
        ' example 1 of 8 is 12.5 and gives 12, and 2 of 3 is 66.67 and gives 67.
        Return CInt(parte / total * 100)
    End Function

    ''' <summary>
    ''' Example: 1 of 3 gives "33.3 %", with the current culture's decimal separator; a total of 0
    ''' gives "—".
    ''' </summary>
    Private Shared Function FormatoPorcentaje(parte As Double, total As Double) As String
        If total <= 0 Then Return "—"
        Return (parte / total * 100).ToString("0.0", Globalization.CultureInfo.CurrentCulture) & " %"
    End Function

    Private Shared Function FormatoFecha(texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return ""
        Dim d As Date
        ' Parsing follows the current culture; text it cannot parse is passed back unchanged.
        If Date.TryParse(texto, d) Then Return d.ToString("dd/MM/yyyy")
        Return texto
    End Function

#End Region

End Class
