' Loads the active stages for one subject from DodoM_circuitos_fechas and returns them as Etapa
' objects, ordered first by family (PRODUCCION, CALIDAD, CLIENTE, ENTREGA) and then by position
' within the family. Cargar builds its SQL with FiltroAsunto. If the query returns Nothing, it
' retries with only the older columns, and every stage from that retry is placed in Produccion.
' Texto and Entero read each column and yield "" or 0 when the column is absent or null, so both
' query shapes can share one constructor.
Imports System.Globalization

Public Module CircuitoFechasCatalogo

    ' El catálogo vive por asunto (DodoM_circuitos_fechas.id_asunto determina
    ' qué etapas se miden). Cada etapa pertenece a una de 4 FAMILIAS, en este orden:
    '   PRODUCCION → CALIDAD → CLIENTE → ENTREGA

    Public Const FamiliaProduccion As String = "PRODUCCION"
    Public Const FamiliaCalidad As String = "CALIDAD"
    Public Const FamiliaCliente As String = "CLIENTE"
    Public Const FamiliaEntrega As String = "ENTREGA"

    ''' <summary>
    ''' The array position of each family is its sort key in Cargar. A family outside this list gets
    ''' index -1 and sorts ahead of PRODUCCION.
    ''' </summary>
    Public ReadOnly Familias As String() =
        {FamiliaProduccion, FamiliaCalidad, FamiliaCliente, FamiliaEntrega}

    Public Function TituloFamilia(familia As String) As String
        ' The match ignores case and treats Nothing as empty. Any unmatched or empty value falls
        ' through to "Produccion".
        Select Case If(familia, "").ToUpperInvariant()
            Case FamiliaCalidad : Return "Calidad"
            Case FamiliaCliente : Return "Cliente"
            Case FamiliaEntrega : Return "Finalizacion y entrega"
            Case Else : Return "Produccion"
        End Select
    End Function

    ' Cláusula WHERE que asigna cada etapa al asunto que corresponde; las
    ' etapas sin asunto asignado sólo entran cuando el asunto no tiene
    ' ninguna etapa propia.
    Public Function FiltroAsunto(idAsunto As Integer, Optional alias_ As String = "") As String
        ' The result starts with " AND ", so the caller must append it to an existing WHERE. For
        ' idAsunto 7 and alias "c", it yields " AND (c.id_asunto = 7 OR (c.id_asunto IS NULL AND
        ' NOT EXISTS (... pr.id_asunto = 7)))". The alias applies only to the outer columns,
        ' because the subquery always uses pr.
        Dim a As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim prefijo As String = If(String.IsNullOrEmpty(alias_), "", alias_ & ".")
        Return " AND (" & prefijo & "id_asunto = " & a &
               " OR (" & prefijo & "id_asunto IS NULL" &
               " AND NOT EXISTS (SELECT 1 FROM DodoM_circuitos_fechas pr" &
                                " WHERE pr.f_eliminar IS NULL" &
                                  " AND pr.id_asunto = " & a & ")))"
    End Function

    Public NotInheritable Class Etapa
        Public ReadOnly Id As Integer
        Public ReadOnly Cod As String
        Public ReadOnly Familia As String
        Public ReadOnly Orden As Integer
        Public ReadOnly Etiqueta As String
        Public ReadOnly OrdenFlujo As Integer

        Public Sub New(id As Integer, cod As String, familia As String,
                       orden As Integer, etiqueta As String,
                       Optional ordenFlujo As Integer = 0)
            Me.Id = id
            Me.Cod = If(cod, "")
            ' A blank family becomes PRODUCCION. Otherwise the value is trimmed and uppercased, so
            ' " calidad " matches FamiliaCalidad during sorting.
            Me.Familia = If(String.IsNullOrWhiteSpace(familia), FamiliaProduccion, familia.Trim().ToUpperInvariant())
            Me.Orden = orden
            ' A blank label falls back to the code with underscores turned into spaces, e.g.
            ' "CORTE_LASER" becomes "CORTE LASER".
            Me.Etiqueta = If(String.IsNullOrWhiteSpace(etiqueta), Me.Cod.Replace("_"c, " "c), etiqueta)
            Me.OrdenFlujo = ordenFlujo
        End Sub
    End Class

    ' Carga las etapas activas DEL ASUNTO INDICADO del modelo nuevo
    ' (DodoM_circuitos_fechas). Si la columna familia/orden_familia todavía
    ' no existe (migración no aplicada), las marca por defecto como
    ' Producción y ordena por orden_tabla.
    Public Function Cargar(funciones As Funciones, idAsunto As Integer) As List(Of Etapa)
        Dim sql As String =
            "SELECT id_circ_fechas, cod_circ_fechas, familia, orden_familia, etiqueta, orden_tabla" &
            " FROM DodoM_circuitos_fechas WHERE f_eliminar IS NULL" &
            FiltroAsunto(idAsunto)
        Dim dt As DataTable = funciones.Consulta_datatable_sin_aviso(sql, 30)
        ' A Nothing result is the only signal for the retry with the reduced column list.
        If dt Is Nothing Then
            ' Fallback para bases sin las columnas nuevas (despliegue antiguo).
            dt = funciones.Consulta_datatable_sin_aviso(
                "SELECT id_circ_fechas, cod_circ_fechas, orden_tabla FROM DodoM_circuitos_fechas" &
                " WHERE f_eliminar IS NULL" & FiltroAsunto(idAsunto), 30)
            ' When both queries fail, the caller gets an empty list, never Nothing.
            If dt Is Nothing Then Return New List(Of Etapa)()
            ' orden_tabla fills both Orden and OrdenFlujo here, and the label is built from the
            ' code.
            Return dt.Rows.Cast(Of DataRow)().
                Select(Function(r) New Etapa(Entero(r, "id_circ_fechas"),
                                             Texto(r, "cod_circ_fechas"),
                                             FamiliaProduccion,
                                             Entero(r, "orden_tabla"), "",
                                             Entero(r, "orden_tabla"))).
                OrderBy(Function(e) e.Orden).
                ToList()
        End If
        ' OrderBy/ThenBy are stable, so stages with equal family and orden_familia keep their
        ' DataTable row order.
        Return dt.Rows.Cast(Of DataRow)().
            Select(Function(r) New Etapa(Entero(r, "id_circ_fechas"),
                                         Texto(r, "cod_circ_fechas"),
                                         Texto(r, "familia"),
                                         Entero(r, "orden_familia"),
                                         Texto(r, "etiqueta"),
                                         Entero(r, "orden_tabla"))).
            OrderBy(Function(e) Array.IndexOf(Familias, e.Familia)).
            ThenBy(Function(e) e.Orden).
            ToList()
    End Function

    Private Function Texto(r As DataRow, col As String) As String
        ' A missing column or DBNull both yield "", which lets Etapa apply its own defaults.
        If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return ""
        Return Convert.ToString(r(col), CultureInfo.InvariantCulture)
    End Function

    Private Function Entero(r As DataRow, col As String) As Integer
        If Not r.Table.Columns.Contains(col) OrElse IsDBNull(r(col)) Then Return 0
        Dim v As Integer
        ' Non-numeric or decimal text such as "3.5", and values outside the Integer range, fail
        ' TryParse and yield 0.
        If Integer.TryParse(Convert.ToString(r(col), CultureInfo.InvariantCulture), v) Then Return v
        Return 0
    End Function

End Module
