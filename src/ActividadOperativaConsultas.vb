' Counts operational activity for one asunto over a day range and returns totals per block, per
' employee and per day, plus row-level detail on request. Bloques describes each counted activity
' as a source, a base filter, an employee column and a date column. SqlResumen turns every block
' into one branch of a single MySQL-style UNION ALL query, and CargarActividad folds the returned
' (clave, emp, dia, n) rows into the result. CargarDetalle rebuilds the same block list from the
' same filter, so its predicates match the counts the user saw. CargarUnionesDeRegistro expands
' one detail record into its unions, and all queries go through
' Funciones.Consulta_datatable_sin_aviso with one shared timeout.
Imports System.Globalization

Public Module ActividadOperativaConsultas

    ''' <summary>
    ''' Group codes stored in the Grupo of each block, counter and day point; EtiquetaGrupo turns
    ''' them into display labels.
    ''' </summary>
    Public Const GrupoAlcances As String = "ALCANCES"
    Public Const GrupoRemesas As String = "REMESAS"
    Public Const GrupoInformes As String = "INFORMES"
    Public Const GrupoLorneRel As String = "LORNEREL"

    ''' <summary>
    ''' Appended as LIMIT to every detail and union query, so a grid gets at most 2000 rows; the
    ''' summary query has no limit.
    ''' </summary>
    Private Const LimiteFilasDetalle As Integer = 2000
    ''' <summary>
    ''' Passed with every query to Consulta_datatable_sin_aviso.
    ''' </summary>
    Private Const TimeoutSegundos As Integer = 90

    Public Function EtiquetaGrupo(grupo As String) As String
        ' Trims and upper-cases before matching, so " remesas " gives "Remesas"; an unknown code
        ' comes back as passed (untrimmed), and Nothing gives "".
        Select Case (If(grupo, "")).Trim().ToUpperInvariant()
            Case GrupoAlcances : Return "Alcances"
            Case GrupoRemesas : Return "Remesas"
            Case GrupoInformes : Return "Informes"
            Case GrupoLorneRel : Return "Informes LorneRel"
            Case Else : Return If(grupo, "")
        End Select
    End Function

    ''' <summary>
    ''' Query filter shared by summary and detail; only the date part of Desde and Hasta is used,
    ''' and both days are included because Rango runs up to midnight after Hasta.
    ''' </summary>
    Public NotInheritable Class FiltroActividad
        Public Property IdAsunto As Integer
        Public Property Desde As Date = Date.Today
        Public Property Hasta As Date = Date.Today
        ''' <summary>
        ''' Empty or whitespace means all employees; otherwise the trimmed code is compared as text
        ''' or as a number, depending on the block's EmpleadoEsTexto.
        ''' </summary>
        Public Property CodEmpleado As String = ""
        ''' <summary>
        ''' Only decides whether Bloques adds the ep_ficheros block; when False that key has no
        ''' counter, and CargarDetalle returns Nothing for it.
        ''' </summary>
        Public Property IncluirFicherosProduccion As Boolean = True

        Public ReadOnly Property TodosLosEmpleados As Boolean
            Get
                Return (If(CodEmpleado, "").Trim() = "")
            End Get
        End Property

        Public ReadOnly Property VariosDias As Boolean
            Get
                ' True only when Hasta falls on a later day than Desde; FormatoHora then adds day
                ' and month to the detail time column.
                Return (Hasta.Date > Desde.Date)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One per block, created before querying so blocks without rows still show 0; Valor also
    ''' includes rows with an empty employee, so it can exceed the sum of PorEmpleado.
    ''' </summary>
    Public NotInheritable Class ContadorActividad
        Public Property Grupo As String = ""
        Public Property Concepto As String = ""
        Public Property Clave As String = ""
        Public Property Valor As Integer
        ''' <summary>
        ''' Case-insensitive keys, so "ab12" and "AB12" add into the same entry.
        ''' </summary>
        Public Property PorEmpleado As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

        Public Function ValorDe(codEmpleado As String) As Integer
            Dim v As Integer
            ' Nothing is looked up as "", and an unknown code gives 0.
            If PorEmpleado.TryGetValue(If(codEmpleado, ""), v) Then
                Return v
            End If
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' One row of the employee list; Total adds that employee's n over every block, and ToString
    ''' shows the code when no name was resolved.
    ''' </summary>
    Public NotInheritable Class EmpleadoActividad
        Public Property Codigo As String = ""
        Public Property Nombre As String = ""
        Public Property Total As Integer

        Public Overrides Function ToString() As String
            If Nombre <> "" Then
                Return Nombre
            End If
            Return Codigo
        End Function
    End Class

    ''' <summary>
    ''' One point per day, group and employee; Valor adds all blocks of the same group, so
    ''' rem_nuevas 2 and rem_add 5 for one employee on one day make a single point of 7.
    ''' </summary>
    Public NotInheritable Class PuntoDia
        Public Property Dia As Date
        Public Property Grupo As String = ""
        Public Property Empleado As String = ""
        Public Property Valor As Integer
    End Class

    Public NotInheritable Class ResumenActividad
        Public Property Contadores As New List(Of ContadorActividad)()
        Public Property Dias As New List(Of PuntoDia)()
        Public Property Empleados As New List(Of EmpleadoActividad)()
        ''' <summary>
        ''' True only once the summary query returned a table, which tells "no activity" (True,
        ''' zeros) apart from "not read" (False, zeros).
        ''' </summary>
        Public Property Leido As Boolean

        Public Function Valor(clave As String) As Integer
            ' Looks the counter up by Clave without regard to case; an unknown key gives 0.
            Dim c = Contadores.FirstOrDefault(Function(x) String.Equals(x.Clave, clave, StringComparison.OrdinalIgnoreCase))
            If c IsNot Nothing Then
                Return c.Valor
            End If
            Return 0
        End Function

        Public Function Valor(clave As String, codEmpleado As String) As Integer
            Dim c = Contadores.FirstOrDefault(Function(x) String.Equals(x.Clave, clave, StringComparison.OrdinalIgnoreCase))
            If c Is Nothing Then
                Return 0
            End If

            ' An empty or Nothing employee means the block total; any other code gives only that
            ' employee's share.
            If (If(codEmpleado, "") = "") Then
                Return c.Valor
            End If

            Return c.ValorDe(codEmpleado)
        End Function

        Public Function Total() As Integer
            ' Adds Valor over every counter in the list, whatever its group.
            Return Contadores.Sum(Function(c) c.Valor)
        End Function
    End Class

    ''' <summary>
    ''' CargarActividad para quien no tiene su propia instancia de Funciones: la crea para el asunto
    ''' del filtro y el usuario de la sesión.
    ''' </summary>
    Public Function ObtenerResumen(filtro As FiltroActividad) As ResumenActividad
        ' A Nothing filter returns an empty summary without creating a Funciones instance.
        If filtro Is Nothing Then Return New ResumenActividad()
        Dim funciones As New Funciones(filtro.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture), TelemetriaUi.Usuario, "0")
        Return CargarActividad(funciones, filtro)
    End Function

    Public Function CargarActividad(
            funciones As Funciones,
            filtro As FiltroActividad
        ) As ResumenActividad

        Dim resultado As New ResumenActividad()

        ' Bad input returns an empty summary with no counters and Leido False, without touching
        ' the database.
        If funciones Is Nothing OrElse filtro Is Nothing OrElse filtro.IdAsunto <= 0 Then
            Return resultado
        End If

        ' Built once and used for both the counters and the SQL, so every clave literal in the
        ' result rows has a counter in porBloque.
        Dim listaBloques = Bloques(filtro)

        Dim porBloque As New Dictionary(Of String, ContadorActividad)(StringComparer.OrdinalIgnoreCase)
        For Each b In listaBloques
            Dim c As New ContadorActividad() With {
                .Grupo = b.Grupo,
                .Concepto = b.Concepto,
                .Clave = b.Clave
            }
            resultado.Contadores.Add(c)
            ' Indexed by Clave so each result row finds its counter without a list scan; keys are
            ' unique within Bloques.
            porBloque(b.Clave) = c
        Next

        ' Every block is counted in one round trip through the UNION ALL built by SqlResumen.
        Dim dt As DataTable = funciones.Consulta_datatable_sin_aviso(SqlResumen(filtro, listaBloques), TimeoutSegundos)
        ' A failed query leaves every counter at 0 and Leido False.
        If dt Is Nothing Then
            Return resultado
        End If

        resultado.Leido = True

        ' idxEmp adds each employee's n across all blocks for ListaEmpleados; idxDia is keyed by
        ' day, group and employee to merge rows into day points.
        Dim idxEmp As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim idxDia As New Dictionary(Of String, PuntoDia)(StringComparer.Ordinal)

        For Each r As DataRow In dt.Rows
            Dim cont As ContadorActividad = Nothing
            ' Skips rows whose clave matches no block.
            If Not porBloque.TryGetValue(TextoDb(r, "clave"), cont) Then
                Continue For
            End If

            Dim n As Integer = EnteroDb(r, "n")
            ' EnteroDb gives 0 for null or unparsable counts, so those rows are skipped along with
            ' non-positive ones.
            If n <= 0 Then
                Continue For
            End If

            Dim emp As String = TextoDb(r, "emp")
            ' The exclusion check runs before any sum, so an excluded employee adds to no counter,
            ' employee total or day point.
            If PorcentajeEndActividadMarcajeConsultas.EsEmpleadoExcluidoActividad(emp) Then
                Continue For
            End If

            cont.Valor += n

            If emp <> "" Then
                cont.PorEmpleado(emp) = cont.ValorDe(emp) + n
                Dim porEmp As Integer = 0
                idxEmp.TryGetValue(emp, porEmp)
                idxEmp(emp) = porEmp + n
            End If

            ' A row with a null or unparsable dia still counts in the totals above but adds no day
            ' point.
            Dim dia As Date = FechaDb(r, "dia")
            If (dia <> Date.MinValue) Then
                ' Example: an employee 17 row for REMESAS on day D gives the key D as yyyyMMdd,
                ' then "|REMESAS|17"; the invariant format keeps keys from depending on the
                ' current culture.
                Dim clave As String = dia.ToString("yyyyMMdd", CultureInfo.InvariantCulture) & "|" & cont.Grupo & "|" & emp
                Dim p As PuntoDia = Nothing
                If Not idxDia.TryGetValue(clave, p) Then
                    p = New PuntoDia() With {
                        .Dia = dia,
                        .Grupo = cont.Grupo,
                        .Empleado = emp
                    }
                    idxDia(clave) = p
                End If
                p.Valor += n
            End If
        Next

        ' Points are sorted by day only; OrderBy is stable, so points of the same day keep their
        ' insertion order.
        resultado.Dias = idxDia.Values.OrderBy(Function(p) p.Dia).ToList()
        resultado.Empleados = ListaEmpleados(funciones, idxEmp)

        Return resultado
    End Function

    ''' <summary>
    ''' Turns the per-employee totals into named list entries, largest total first.
    ''' </summary>
    Private Function ListaEmpleados(funciones As Funciones, totales As Dictionary(Of String, Integer)) As List(Of EmpleadoActividad)
        Dim lista As New List(Of EmpleadoActividad)()
        ' With no employees the name lookup is skipped.
        If totales.Count = 0 Then
            Return lista
        End If

        Dim nombres = PorcentajeEndActividadMarcajeConsultas.ResolverNombresEmpleadoActividad(funciones, totales.Keys)
        For Each kv In totales
            Dim n As String = ""
            ' Falls back to the code when no name is found or the name is empty, so Nombre is
            ' never empty for a listed employee.
            If Not nombres.TryGetValue(kv.Key, n) OrElse (n = "") Then
                n = kv.Key
            End If
            lista.Add(New EmpleadoActividad() With {.Codigo = kv.Key, .Nombre = n, .Total = kv.Value})
        Next

        ' Ties on Total are ordered by name, ignoring case.
        Return lista.OrderByDescending(Function(x) x.Total) _
                    .ThenBy(Function(x) x.Nombre, StringComparer.OrdinalIgnoreCase) _
                    .ToList()
    End Function

    ''' <summary>
    ''' Returns the detail rows behind one block's counter, using the same filter and predicates as
    ''' the summary.
    ''' </summary>
    Public Function CargarDetalle(
            funciones As Funciones,
            filtro As FiltroActividad,
            clave As String
        ) As DataTable

        If funciones Is Nothing OrElse filtro Is Nothing OrElse filtro.IdAsunto <= 0 Then
            Return Nothing
        End If

        ' The key is trimmed and compared without regard to case; a key missing from Bloques for
        ' this filter (ep_ficheros when excluded) returns Nothing.
        Dim b = Bloques(filtro).FirstOrDefault(Function(x) String.Equals(x.Clave, (If(clave, "")).Trim(), StringComparison.OrdinalIgnoreCase))
        If b Is Nothing Then
            Return Nothing
        End If

        Return funciones.Consulta_datatable_sin_aviso(SqlDetalle(filtro, b), TimeoutSegundos)
    End Function

    ''' <summary>
    ''' Keys whose detail rows carry an id that CargarUnionesDeRegistro can expand; this list must
    ''' match that method's Select Case.
    ''' </summary>
    Public Function TieneUniones(clave As String) As Boolean
        Select Case (If(clave, "")).Trim()
            Case "alc_nuevos", "alc_elim", "rem_nuevas", "rem_elim",
                 "inf_nuevos", "inf_elim", "inf_pdf", "ep_ficheros"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' id is the id column of a detail row from CargarDetalle for the same key; the unions are not
    ''' limited by date or employee.
    ''' </summary>
    Public Function CargarUnionesDeRegistro(
            funciones As Funciones,
            clave As String,
            id As Integer
        ) As DataTable

        ' An id of zero or less returns Nothing without querying.
        If funciones Is Nothing OrElse id <= 0 Then
            Return Nothing
        End If

        Dim idTxt As String = id.ToString(CultureInfo.InvariantCulture)
        Dim sql As String

        Select Case (If(clave, "")).Trim()
            ' Reads the alcance's own union list, leaving out unions deleted from it.
            Case "alc_nuevos", "alc_elim"
                sql = "SELECT " &
                      "CONVERT(au.cod_isometrico USING latin1) AS isometrico, " &
                      "CONVERT(IFNULL(au.cod_tramo, '') USING latin1) AS tramo, " &
                      "CONVERT(au.cod_union USING latin1) AS union_cod, " &
                      "CONVERT(IFNULL(au.cod_end, '') USING latin1) AS cod_end " &
                      "FROM DodoM_porcentaje_end_alcance_union au " &
                      "WHERE au.id_alcance = " & idTxt & " AND au.f_eliminar IS NULL " &
                      "ORDER BY isometrico, union_cod " &
                      "LIMIT " & LimiteFilasDetalle
            ' Lists the remesa's current unions, the ones whose link row is not deleted, with the
            ' time each was added.
            Case "rem_nuevas", "rem_elim"
                sql = "SELECT " & SelectCodigosUnion() &
                      "DATE_FORMAT(ri.f_crear, '%d/%m %H:%i') AS anadida " &
                      "FROM gstpr_wm_end_requeridos_r_i ri " & JoinCodigosUnion() &
                      "WHERE ri.id_end_remesa = " & idTxt & " AND ri.f_eliminar IS NULL " &
                      "ORDER BY isometrico, union_cod " &
                      "LIMIT " & LimiteFilasDetalle
            ' inf_pdf is included because its detail id is also the informe id.
            Case "inf_nuevos", "inf_elim", "inf_pdf"
                sql = "SELECT " & SelectCodigosUnion() &
                      "DATE_FORMAT(ri.f_crear, '%d/%m %H:%i') AS asignada " &
                      "FROM gstpr_wm_end_requeridos_r_i ri " & JoinCodigosUnion() &
                      "WHERE ri.id_end_informe = " & idTxt & " AND ri.f_eliminar IS NULL " &
                      "ORDER BY isometrico, union_cod " &
                      "LIMIT " & LimiteFilasDetalle
            ' Lists the unions of one production file lote; a null accion_envio shows as an empty
            ' string.
            Case "ep_ficheros"
                sql = "SELECT " &
                      "CONVERT(i.cod_isometrico USING latin1) AS isometrico, " &
                      "CONVERT(u.cod_union USING latin1) AS union_cod, " &
                      "CONVERT(IFNULL(d.accion_envio, '') USING latin1) AS accion " &
                      "FROM DodoM_cliente_uniones_envio_det d " &
                      "INNER JOIN gstpr_wm_uniones u ON u.id_union = d.id_union AND u.f_eliminar IS NULL " &
                      "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                      "WHERE d.id_envio_lote = " & idTxt & " " &
                      "ORDER BY isometrico, union_cod " &
                      "LIMIT " & LimiteFilasDetalle
            ' Any other key returns Nothing, matching TieneUniones returning False.
            Case Else
                Return Nothing
        End Select

        Return funciones.Consulta_datatable_sin_aviso(sql, TimeoutSegundos)
    End Function

    ''' <summary>
    ''' One counted activity: Origen is the FROM text with aliases, Filtro the base condition,
    ''' ColEmpleado and ColFecha the columns that say who did it and when; EmpleadoEsTexto decides
    ''' whether a single employee code is quoted.
    ''' </summary>
    Private NotInheritable Class Bloque
        Public Property Grupo As String = ""
        Public Property Concepto As String = ""
        Public Property Clave As String = ""
        Public Property Origen As String = ""
        Public Property Filtro As String = ""
        Public Property ColEmpleado As String = ""
        Public Property EmpleadoEsTexto As Boolean
        Public Property ColFecha As String = ""
    End Class

    ''' <summary>
    ''' The list order is the counter order in the result; the asunto id is written into the filters
    ''' and joins as invariant text.
    ''' </summary>
    Private Function Bloques(f As FiltroActividad) As List(Of Bloque)
        Dim idTxt As String = f.IdAsunto.ToString(CultureInfo.InvariantCulture)
        Dim lista As New List(Of Bloque)()

        Dim pea As String = "DodoM_porcentaje_end_alcance al"
        lista.Add(New Bloque() With {.Grupo = GrupoAlcances,
            .Concepto = "Alcances creados", .Clave = "alc_nuevos",
            .Origen = pea, .Filtro = "al.id_asunto = " & idTxt & " AND al.f_eliminar IS NULL",
            .ColEmpleado = "al.e_crear", .EmpleadoEsTexto = True, .ColFecha = "al.f_crear"})
        ' Counts one row per non-deleted union of each live alcance, credited to the alcance's
        ' creator and creation time.
        lista.Add(New Bloque() With {.Grupo = GrupoAlcances,
            .Concepto = "Uniones incluidas en ellos", .Clave = "alc_uniones",
            .Origen = pea & " INNER JOIN DodoM_porcentaje_end_alcance_union au ON au.id_alcance = al.id_alcance AND au.f_eliminar IS NULL",
            .Filtro = "al.id_asunto = " & idTxt & " AND al.f_eliminar IS NULL",
            .ColEmpleado = "al.e_crear", .EmpleadoEsTexto = True, .ColFecha = "al.f_crear"})
        ' Deleted alcances are credited to the last modifier and modification time.
        lista.Add(New Bloque() With {.Grupo = GrupoAlcances,
            .Concepto = "Alcances eliminados", .Clave = "alc_elim",
            .Origen = pea, .Filtro = "al.id_asunto = " & idTxt & " AND al.f_eliminar IS NOT NULL",
            .ColEmpleado = "al.e_modif", .EmpleadoEsTexto = True, .ColFecha = "al.f_modif"})

        Dim gr As String = "gstpr_wm_end_remesas rem"
        ' The join keeps only links of remesas in this asunto, so the blocks using rr need only
        ' the link's own deletion test as Filtro.
        Dim rr As String = "gstpr_wm_end_requeridos_r_i ri INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri.id_end_remesa AND rem.id_asunto = " & idTxt
        lista.Add(New Bloque() With {.Grupo = GrupoRemesas,
            .Concepto = "Remesas creadas", .Clave = "rem_nuevas",
            .Origen = gr, .Filtro = "rem.id_asunto = " & idTxt & " AND rem.f_eliminar IS NULL",
            .ColEmpleado = "rem.e_crear", .ColFecha = "rem.f_crear"})
        lista.Add(New Bloque() With {.Grupo = GrupoRemesas,
            .Concepto = "Uniones añadidas a remesa", .Clave = "rem_add",
            .Origen = rr, .Filtro = "ri.f_eliminar IS NULL",
            .ColEmpleado = "ri.e_crear", .ColFecha = "ri.f_crear"})
        ' Removed links are credited to whoever deleted them and when, which also covers unions
        ' moved to another remesa.
        lista.Add(New Bloque() With {.Grupo = GrupoRemesas,
            .Concepto = "Uniones sacadas o cambiadas de remesa", .Clave = "rem_out",
            .Origen = rr, .Filtro = "ri.f_eliminar IS NOT NULL",
            .ColEmpleado = "ri.e_eliminar", .ColFecha = "ri.f_eliminar"})
        ' Filtro does not test f_eliminar; the date range on rem.f_eliminar is never true for
        ' NULL, so only deleted remesas are counted.
        lista.Add(New Bloque() With {.Grupo = GrupoRemesas,
            .Concepto = "Remesas eliminadas", .Clave = "rem_elim",
            .Origen = gr, .Filtro = "rem.id_asunto = " & idTxt,
            .ColEmpleado = "rem.e_eliminar", .ColFecha = "rem.f_eliminar"})

        Dim gi As String = "gstpr_wm_end_informes inf"
        Dim ri As String = "gstpr_wm_end_requeridos_r_i ri INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.id_asunto = " & idTxt
        lista.Add(New Bloque() With {.Grupo = GrupoInformes,
            .Concepto = "Informes creados", .Clave = "inf_nuevos",
            .Origen = gi, .Filtro = "inf.id_asunto = " & idTxt & " AND inf.f_eliminar IS NULL",
            .ColEmpleado = "inf.e_crear", .ColFecha = "inf.f_crear"})
        lista.Add(New Bloque() With {.Grupo = GrupoInformes,
            .Concepto = "Uniones asignadas a informe", .Clave = "inf_add",
            .Origen = ri, .Filtro = "ri.f_eliminar IS NULL",
            .ColEmpleado = "ri.e_crear", .ColFecha = "ri.f_crear"})
        lista.Add(New Bloque() With {.Grupo = GrupoInformes,
            .Concepto = "Uniones quitadas o cambiadas de informe", .Clave = "inf_out",
            .Origen = ri, .Filtro = "ri.f_eliminar IS NOT NULL",
            .ColEmpleado = "ri.e_eliminar", .ColFecha = "ri.f_eliminar"})
        ' The asunto restriction sits in the join, so Filtro is "1 = 1" to keep the AND chain
        ' built by WhereBloque valid.
        lista.Add(New Bloque() With {.Grupo = GrupoInformes,
            .Concepto = "PDF subidos", .Clave = "inf_pdf",
            .Origen = "uploads u INNER JOIN wm_uploads_informes_laboratorio w ON w.id_upload = u.id_upload AND w.f_eliminar IS NULL INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = w.id_end_informe AND inf.id_asunto = " & idTxt,
            .Filtro = "1 = 1",
            .ColEmpleado = "u.id_empleado_upload", .ColFecha = "u.fh_upload"})
        lista.Add(New Bloque() With {.Grupo = GrupoInformes,
            .Concepto = "Informes eliminados", .Clave = "inf_elim",
            .Origen = gi, .Filtro = "inf.id_asunto = " & idTxt,
            .ColEmpleado = "inf.e_eliminar", .ColFecha = "inf.f_eliminar"})

        Dim ap As String = "DodoM_lornerel_cola_subida c"
        ' Shared by all queue blocks: this asunto, rows not deleted.
        Dim fp As String = "c.id_asunto = " & idTxt & " AND c.f_eliminar IS NULL"
        lista.Add(New Bloque() With {.Grupo = GrupoLorneRel,
            .Concepto = "Informes encolados", .Clave = "ep_encolados",
            .Origen = ap, .Filtro = fp,
            .ColEmpleado = "c.e_crear", .ColFecha = "c.f_crear"})
        ' Overlaps ep_encolados: the same queue rows narrowed to the waiting states, still counted
        ' by creation date.
        lista.Add(New Bloque() With {.Grupo = GrupoLorneRel,
            .Concepto = "De lo encolado, pendiente de subir", .Clave = "ep_pend",
            .Origen = ap,
            .Filtro = fp & " AND c.estado IN ('PENDIENTE', 'AUTORIZADO', 'EN_PROCESO')",
            .ColEmpleado = "c.e_crear", .ColFecha = "c.f_crear"})
        lista.Add(New Bloque() With {.Grupo = GrupoLorneRel,
            .Concepto = "Subidos a LorneRel", .Clave = "ep_subidos",
            .Origen = ap,
            .Filtro = fp & " AND c.estado = 'SUBIDO'",
            .ColEmpleado = "c.e_crear", .ColFecha = "c.f_subida"})
        ' A row in error with no upload time is dated by its creation, so it still falls inside
        ' the range.
        lista.Add(New Bloque() With {.Grupo = GrupoLorneRel,
            .Concepto = "Con error de subida", .Clave = "ep_error",
            .Origen = ap,
            .Filtro = fp & " AND c.estado = 'ERROR'",
            .ColEmpleado = "c.e_crear", .ColFecha = "IFNULL(c.f_subida, c.f_crear)"})
        ' Only this block depends on a filter flag.
        If f.IncluirFicherosProduccion Then
            lista.Add(New Bloque() With {.Grupo = GrupoLorneRel,
                .Concepto = "Ficheros de producción generados", .Clave = "ep_ficheros",
                .Origen = "DodoM_cliente_uniones_envio_lote l",
                .Filtro = "l.id_asunto = " & idTxt,
                .ColEmpleado = "l.e_crear", .EmpleadoEsTexto = True, .ColFecha = "l.f_crear"})
        End If

        Return lista
    End Function

    Private Function SqlResumen(f As FiltroActividad, declarados As List(Of Bloque)) As String
        ' Each block becomes one branch giving rows of (clave, emp, dia, n); e.g. three alcances
        ' by A7 and one by B2 on one day give (alc_nuevos, A7, day, 3) and (alc_nuevos, B2, day,
        ' 1). The clave literal comes from the fixed list in Bloques.
        Dim ramas = declarados.Select(Function(b) _
            "SELECT '" & b.Clave & "' AS clave, " &
            ClaveEmpleado(b) & " AS emp, " &
            "DATE(" & b.ColFecha & ") AS dia, " &
            "COUNT(*) AS n " &
            "FROM " & b.Origen & " " &
            "WHERE " & WhereBloque(f, b) & " " &
            "GROUP BY emp, dia")

        ' UNION ALL keeps rows from different branches even when identical.
        Return String.Join(" UNION ALL ", ramas)
    End Function

    ''' <summary>
    ''' Builds the detail SELECT for one block; it adds empleado_cod only for all employees and a
    ''' hora column, sorted newest first and limited.
    ''' </summary>
    Private Function SqlDetalle(f As FiltroActividad, b As Bloque) As String
        Dim from As String = " FROM " & b.Origen
        Dim where As String = " WHERE " & WhereBloque(f, b)
        Dim por As String = " ORDER BY " & b.ColFecha & " DESC " &
                            "LIMIT " & LimiteFilasDetalle

        Dim hora As String = "DATE_FORMAT(" & b.ColFecha & ", '" & FormatoHora(f) & "') AS hora"
        Dim emp As String = ColumnaEmpleadoDetalle(f, b)
        Dim sql As String

        Select Case b.Clave
            Case "alc_nuevos", "alc_elim"
                sql = "SELECT al.id_alcance AS id, " & emp &
                      "CONVERT(al.nombre USING latin1) AS alcance, " &
                      "CONVERT(IFNULL(al.nombre_tecnico, '') USING latin1) AS tecnico, " &
                      "al.n_filas AS filas, " &
                      "al.n_pares AS pares, " &
                      "IF(IFNULL(al.welding_completo, 0) = 1, 'Welding completo', 'Pendientes') AS modo, " &
                      hora & from & where & por
            ' Lists unions rather than events, so it orders by isometrico and union and has no
            ' hora column.
            Case "alc_uniones"
                sql = "SELECT al.id_alcance AS id, " & emp &
                      "CONVERT(al.nombre USING latin1) AS alcance, " &
                      "CONVERT(au.cod_isometrico USING latin1) AS isometrico, " &
                      "CONVERT(IFNULL(au.cod_tramo, '') USING latin1) AS tramo, " &
                      "CONVERT(au.cod_union USING latin1) AS union_cod, " &
                      "CONVERT(IFNULL(au.cod_end, '') USING latin1) AS cod_end" &
                      from & where & " ORDER BY isometrico, union_cod LIMIT " & LimiteFilasDetalle
            Case "rem_nuevas", "rem_elim"
                sql = "SELECT rem.id_end_remesa AS id, " & emp &
                      "CONVERT(rem.cod_end_remesa USING latin1) AS remesa, " &
                      "CONVERT(IFNULL(rem.tecnica_rx, '') USING latin1) AS tecnica, " &
                      "IF(IFNULL(rem.is_general, 0) = 1, 'General', '') AS general, " &
                      "(SELECT COUNT(*) FROM gstpr_wm_end_requeridos_r_i ri2 " &
                      " WHERE ri2.id_end_remesa = rem.id_end_remesa AND ri2.f_eliminar IS NULL) AS uniones, " &
                      hora & from & where & por
            ' The union joins must follow Origen and precede WHERE, because SelectCodigosUnion
            ' reads the aliases they define.
            Case "rem_add", "rem_out"
                sql = "SELECT rem.id_end_remesa AS id, " & emp &
                      "CONVERT(rem.cod_end_remesa USING latin1) AS remesa, " &
                      SelectCodigosUnion() &
                      hora & from & " " & JoinCodigosUnion() & where & por
            Case "inf_nuevos", "inf_elim"
                sql = "SELECT inf.id_end_informe AS id, " & emp &
                      "CONVERT(inf.cod_end_informe USING latin1) AS informe, " &
                      "(SELECT COUNT(*) FROM gstpr_wm_end_requeridos_r_i ri2 " &
                      " WHERE ri2.id_end_informe = inf.id_end_informe AND ri2.f_eliminar IS NULL) AS uniones, " &
                      "(SELECT COUNT(*) FROM wm_uploads_informes_laboratorio w2 " &
                      " WHERE w2.id_end_informe = inf.id_end_informe AND w2.f_eliminar IS NULL) AS pdf, " &
                      hora & from & where & por
            Case "inf_add", "inf_out"
                sql = "SELECT inf.id_end_informe AS id, " & emp &
                      "CONVERT(inf.cod_end_informe USING latin1) AS informe, " &
                      SelectCodigosUnion() &
                      hora & from & " " & JoinCodigosUnion() & where & por
            Case "inf_pdf"
                sql = "SELECT inf.id_end_informe AS id, " & emp &
                      "CONVERT(inf.cod_end_informe USING latin1) AS informe, " &
                      "CONVERT(u.nombre_fichero USING latin1) AS fichero, " &
                      "CONVERT(IFNULL(u.extension, '') USING latin1) AS ext, " &
                      "ROUND(IFNULL(u.tam_bytes, 0) / 1024) AS kb, " &
                      hora & from & where & por
            Case "ep_encolados", "ep_pend", "ep_subidos", "ep_error"
                sql = "SELECT c.id_cola AS id, " & emp &
                      "CONVERT(c.cod_isometrico USING latin1) AS isometrico, " &
                      "CONVERT(IFNULL(c.cod_tramo, '') USING latin1) AS tramo, " &
                      "CONVERT(c.cod_union USING latin1) AS union_cod, " &
                      "CONVERT(c.cod_end USING latin1) AS cod_end, " &
                      "CONVERT(IFNULL(c.cod_informe, '') USING latin1) AS informe, " &
                      "CONVERT(c.estado USING latin1) AS estado, " &
                      "IFNULL(c.intentos, 0) AS intentos, " &
                      "CONVERT(IFNULL(c.resultado_subida, '') USING latin1) AS resultado, " &
                      hora & from & where & por
            Case "ep_ficheros"
                sql = "SELECT l.id_envio_lote AS id, " & emp &
                      "CONVERT(IFNULL(l.nombre_fichero, '') USING latin1) AS fichero, " &
                      "CONVERT(IFNULL(l.estado_lote, '') USING latin1) AS estado, " &
                      "IFNULL(l.total_uniones_fichero, 0) AS uniones, " &
                      "IFNULL(l.dwir_no, '') AS dwir, " &
                      hora & from & where & por
            ' A key without a case gives an empty string.
            Case Else
                sql = ""
        End Select

        Return sql
    End Function

    Private Function WhereBloque(f As FiltroActividad, b As Bloque) As String
        ' The three parts are always joined with AND, so every block's Filtro must be a complete
        ' condition.
        Return b.Filtro & " AND " & PredicadoEmpleado(f, b) & " AND " & Rango(b.ColFecha, f)
    End Function

    Private Function PredicadoEmpleado(f As FiltroActividad, b As Bloque) As String
        ' With all employees only rows with a known author count, which also keeps emp filled for
        ' the per-employee sums.
        If f.TodosLosEmpleados Then
            Return b.ColEmpleado & " IS NOT NULL"
        End If

        Dim cod As String = f.CodEmpleado.Trim()
        If b.EmpleadoEsTexto Then
            ' Backslashes are doubled before quotes, so O'B\1 becomes 'O''B\\1' and cannot end the
            ' literal early.
            Return b.ColEmpleado & " = '" & cod.Replace("\", "\\").Replace("'", "''") & "'"
        End If

        Dim n As Long
        ' Numeric employee columns get the parsed number, so " 17 " becomes "= 17".
        If Long.TryParse(cod, NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
            Return b.ColEmpleado & " = " & n.ToString(CultureInfo.InvariantCulture)
        End If

        ' Comparing with NULL is never true in SQL, so a non-numeric code on a numeric column
        ' counts no rows for that block.
        Return b.ColEmpleado & " = NULL"
    End Function

    Private Function ClaveEmpleado(b As Bloque) As String
        ' Cast to text in one character set so numeric and text employee columns give the same emp
        ' type in every UNION ALL branch, and in TextoDb.
        Return "CONVERT(CAST(" & b.ColEmpleado & " AS CHAR) USING latin1)"
    End Function

    Private Function ColumnaEmpleadoDetalle(f As FiltroActividad, b As Bloque) As String
        ' For a single employee every row is theirs, so the column is omitted.
        If Not f.TodosLosEmpleados Then
            Return ""
        End If
        Return ClaveEmpleado(b) & " AS empleado_cod, "
    End Function

    Private Function Rango(campo As String, f As FiltroActividad) As String
        ' Half-open range from midnight of Desde to midnight after Hasta; Desde = Hasta = day D
        ' gives >= 'D 00:00:00' AND < 'D+1 00:00:00'.
        Dim desde As String = f.Desde.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        Dim hasta As String = f.Hasta.Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        Return campo & " >= '" & desde & "' AND " & campo & " < '" & hasta & "'"
    End Function

    ''' <summary>
    ''' Over several days the time needs day and month to tell rows apart; on one day hours and
    ''' minutes are enough.
    ''' </summary>
    Private Function FormatoHora(f As FiltroActividad) As String
        If f.VariosDias Then
            Return "%d/%m %H:%i"
        End If
        Return "%H:%i"
    End Function

    ''' <summary>
    ''' Needs the i, u and en aliases from JoinCodigosUnion; the trailing comma lets the caller add
    ''' hora or another column.
    ''' </summary>
    Private Function SelectCodigosUnion() As String
        Return "CONVERT(i.cod_isometrico USING latin1) AS isometrico, " &
               "CONVERT(u.cod_union USING latin1) AS union_cod, " &
               "CONVERT(IFNULL(en.cod_end, '') USING latin1) AS cod_end, "
    End Function

    ''' <summary>
    ''' Expects a link row aliased ri in the FROM; the LEFT JOIN keeps unions without an END entry,
    ''' which show an empty cod_end.
    ''' </summary>
    Private Function JoinCodigosUnion() As String
        Return "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido " &
               "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union " &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
               "LEFT JOIN gstpr_wm_end en ON en.id_end = rq.id_end "
    End Function

    Private Function TextoDb(row As DataRow, col As String) As String
        ' A missing column or DBNull gives "", and values are trimmed, so clave and emp compare
        ' cleanly with the dictionaries.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then
            Return ""
        End If
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' A missing column, DBNull, non-integer text such as "3.5", or a value beyond Integer range
    ''' gives 0, which CargarActividad skips.
    ''' </summary>
    Private Function EnteroDb(row As DataRow, col As String) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then
            Return 0
        End If
        Dim n As Integer
        Integer.TryParse(Convert.ToString(row(col), CultureInfo.InvariantCulture),
                         NumberStyles.Integer, CultureInfo.InvariantCulture, n)
        Return n
    End Function

    ''' <summary>
    ''' Date.MinValue stands for no date; a parsed value keeps only its date part, so rows on one
    ''' day share a day key.
    ''' </summary>
    Private Function FechaDb(row As DataRow, col As String) As Date
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then
            Return Date.MinValue
        End If
        Dim d As Date
        If Date.TryParse(Convert.ToString(row(col), CultureInfo.CurrentCulture), d) Then
            Return d.Date
        End If
        Return Date.MinValue
    End Function

End Module
