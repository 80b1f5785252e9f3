''' <summary>
''' Consultas de actividad de marcaje PE: tabla dedicada (DodoM_pe_accion_marcaje) + log/remesa/informe.
''' </summary>
Public Module PorcentajeEndActividadMarcajeConsultas

    ''' <summary>
    ''' Per-query timeout in seconds, passed to Consulta_datatable_sin_aviso for every activity
    ''' block and for the employee-name lookup. TablaExiste uses its own value of 10.
    ''' </summary>
    Private Const TimeoutConsultaActividadSeg As Integer = 45
    ''' <summary>
    ''' Caps rows twice. Each SQL block ends in LIMIT with this value, and CargarActividad keeps
    ''' only this many of the merged, sorted rows. Up to five blocks can therefore bring back 15000
    ''' rows before the final cut to 3000.
    ''' </summary>
    Private Const LimiteFilasActividad As Integer = 3000

    ''' <summary>
    ''' Channel codes as stored in canal_ui. NormalizarCanalUi accepts only these, compared
    ''' upper-case, and maps anything else to CanalDesconocido. The SQL blocks write the literals
    ''' HISTORICO and DESCONOCIDO directly, so renaming a value here must be mirrored in that SQL.
    ''' </summary>
    Public Const CanalBoton As String = "BOTON"
    Public Const CanalMenu As String = "MENU"
    Public Const CanalDialogo As String = "DIALOGO"
    Public Const CanalBatch As String = "BATCH"
    Public Const CanalAutomatico As String = "AUTOMATICO"
    Public Const CanalDesconocido As String = "DESCONOCIDO"
    Public Const CanalHistorico As String = "HISTORICO"

    ''' <summary>
    ''' The empty type means no type filter. The Incluir* and Sql* helpers test both "" and this
    ''' constant, which hold the same value.
    ''' </summary>
    Public Const TipoTodos As String = ""
    ''' <summary>
    ''' Action type codes, lower-case, used both as tipo_accion values and as filter values.
    ''' NormalizarTipoAccion lowercases input before it is compared with these.
    ''' </summary>
    Public Const TipoMarcarEnd As String = "marcar_end"
    Public Const TipoAnadirRemesa As String = "anadir_remesa"
    Public Const TipoCambiarRemesa As String = "cambiar_remesa"
    Public Const TipoOkSinInforme As String = "ok_sin_informe"
    Public Const TipoNaSinInforme As String = "na_sin_informe"
    Public Const TipoAnadirInforme As String = "anadir_informe"
    Public Const TipoCambiarInforme As String = "cambiar_informe"
    Public Const TipoEditarRemesa As String = "editar_remesa"
    Public Const TipoEditarInforme As String = "editar_informe"
    Public Const TipoSubirPdf As String = "subir_pdf"
    Public Const TipoInformeEnd As String = "informe_end"
    Public Const TipoNotaOperativa As String = "nota_operativa"
    Public Const TipoUnionMarcada As String = "union_marcada"
    Public Const TipoMotivoRechazo As String = "motivo_rechazo"
    Public Const TipoRevertirRechazo As String = "revertir_rechazo"
    Public Const TipoUtRxOverride As String = "ut_rx_override"
    ''' <summary>
    ''' Catch-all for log procedures outside the known list. ListarProcesosActividad offers it only
    ''' when incluirLogDodo is True, and CargarActividad clears it as a filter for users without log
    ''' access.
    ''' </summary>
    Public Const TipoOtroLog As String = "otro_log"

    ''' <summary>
    ''' After trimming, this is the only AuthId for which UsuarioPuedeUsarLogDodoActividad returns
    ''' True. That check gates both the slow log block and the otro_log type.
    ''' </summary>
    Public Const CodEmpleadoActividadLogDodo As String = "5647"
    ''' <summary>
    ''' Rows created by this employee code are dropped from loaded activity and from the employee
    ''' combos. The comparison trims the input and ignores case.
    ''' </summary>
    Public Const CodEmpleadoSistemaInterno As String = "1000"

    ''' <summary>
    ''' Immutable code/label pair for employee combos. Null arguments become empty strings, so
    ''' consumers never see Nothing.
    ''' </summary>
    Public NotInheritable Class EmpleadoItemActividad
        Public ReadOnly Property Codigo As String
        Public ReadOnly Property Etiqueta As String

        Public Sub New(codigo As String, etiqueta As String)
            Me.Codigo = If(codigo, "")
            Me.Etiqueta = If(etiqueta, "")
        End Sub
    End Class

    ''' <summary>
    ''' The defaults describe the "all processes" entry. CargarActividad treats its empty code as no
    ''' filter.
    ''' </summary>
    Public NotInheritable Class ItemProcesoActividad
        Public Property Codigo As String = ""
        Public Property Etiqueta As String = "Todos los procesos"
    End Class

    ''' <summary>
    ''' Query parameters for CargarActividad, where IdAsunto must be positive or an empty table
    ''' comes back. The date defaults are computed when the instance is created, giving the last 14
    ''' days through today. CargarActividad may set IncluirLogHistoricoLento to False on the
    ''' caller's own instance.
    ''' </summary>
    Public NotInheritable Class FiltroActividadMarcaje
        Public Property IdAsunto As Integer
        Public Property CodEmpleado As String = ""
        Public Property TipoProceso As String = ""
        Public Property FechaDesde As Date = Date.Today.AddDays(-14)
        Public Property FechaHasta As Date = Date.Today
        Public Property IncluirLogHistoricoLento As Boolean = False
        Public Property AuthId As String = ""
    End Class

    ''' <summary>
    ''' Cache for TablaAccionMarcajeExiste: -1 means not checked yet, 0 means missing and 1 means
    ''' present. Once it holds 0 or 1 it is not checked again while the process runs, so a table
    ''' created later is not seen.
    ''' </summary>
    Private _tablaAccionMarcajeExiste As Integer = -1

#Region "Utilidades públicas"

    ''' <summary>
    ''' Null input is treated as empty and returns False. Only the internal system code, ignoring
    ''' surrounding spaces and case, returns True.
    ''' </summary>
    Public Function EsEmpleadoExcluidoActividad(codEmpleado As String) As Boolean
        Return String.Equals(If(codEmpleado, "").Trim, CodEmpleadoSistemaInterno, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' A null or blank authId yields False.
    ''' </summary>
    Public Function UsuarioPuedeUsarLogDodoActividad(authId As String) As Boolean
        Return String.Equals(If(authId, "").Trim, CodEmpleadoActividadLogDodo, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Builds a fresh list on each call, with the empty-code entry first and otro_log appended last
    ''' only when incluirLogDodo is True. The codes in this list are the lookup keys for
    ''' EtiquetaProceso.
    ''' </summary>
    Public Function ListarProcesosActividad(Optional incluirLogDodo As Boolean = False) As List(Of ItemProcesoActividad)
        Dim items As New List(Of ItemProcesoActividad) From {
            New ItemProcesoActividad With {.Codigo = "", .Etiqueta = "Todos los procesos"},
            New ItemProcesoActividad With {.Codigo = TipoMarcarEnd, .Etiqueta = "Marcar END"},
            New ItemProcesoActividad With {.Codigo = TipoAnadirRemesa, .Etiqueta = "Añadir a remesa"},
            New ItemProcesoActividad With {.Codigo = TipoCambiarRemesa, .Etiqueta = "Cambiar remesa"},
            New ItemProcesoActividad With {.Codigo = TipoOkSinInforme, .Etiqueta = "OK sin informe"},
            New ItemProcesoActividad With {.Codigo = TipoNaSinInforme, .Etiqueta = "N/A sin informe"},
            New ItemProcesoActividad With {.Codigo = TipoAnadirInforme, .Etiqueta = "Añadir a informe"},
            New ItemProcesoActividad With {.Codigo = TipoCambiarInforme, .Etiqueta = "Cambiar informe"},
            New ItemProcesoActividad With {.Codigo = TipoEditarRemesa, .Etiqueta = "Editar remesa"},
            New ItemProcesoActividad With {.Codigo = TipoEditarInforme, .Etiqueta = "Editar informe"},
            New ItemProcesoActividad With {.Codigo = TipoSubirPdf, .Etiqueta = "Subir PDF informe"},
            New ItemProcesoActividad With {.Codigo = TipoInformeEnd, .Etiqueta = "Resultado informe / liberación"},
            New ItemProcesoActividad With {.Codigo = TipoNotaOperativa, .Etiqueta = "Nota operativa"},
            New ItemProcesoActividad With {.Codigo = TipoUnionMarcada, .Etiqueta = "Unión marcada en campo"},
            New ItemProcesoActividad With {.Codigo = TipoMotivoRechazo, .Etiqueta = "Motivo rechazo"},
            New ItemProcesoActividad With {.Codigo = TipoRevertirRechazo, .Etiqueta = "Revertir rechazo a aceptado"},
            New ItemProcesoActividad With {.Codigo = TipoUtRxOverride, .Etiqueta = "UT/Rx override"}
        }
        If incluirLogDodo Then
            items.Add(New ItemProcesoActividad With {.Codigo = TipoOtroLog, .Etiqueta = "Otros (log DodoM)"})
        End If
        Return items
    End Function

    Public Function EtiquetaProceso(codigo As String) As String
        Dim c As String = NormalizarTipoAccion(codigo)
        ' Passes True so that otro_log also gets a label. An unknown code falls back to the
        ' normalized code itself, so " Foo " is returned as "foo".
        Dim item = ListarProcesosActividad(True).FirstOrDefault(Function(x) x.Codigo = c)
        Return If(item IsNot Nothing, item.Etiqueta, c)
    End Function

    Public Function EtiquetaCanal(canal As String) As String
        ' Normalization first maps unknown input to DESCONOCIDO, which has no case of its own
        ' here. Both unknown values and DESCONOCIDO rows therefore show "—".
        Select Case NormalizarCanalUi(canal)
            Case CanalBoton : Return "Botón"
            Case CanalMenu : Return "Menú contextual"
            Case CanalDialogo : Return "Diálogo"
            Case CanalBatch : Return "Lote / selección"
            Case CanalAutomatico : Return "Automático"
            Case CanalHistorico : Return "Histórico BD"
            Case Else : Return "—"
        End Select
    End Function

    ''' <summary>
    ''' Null becomes "", so a missing type filter means all types.
    ''' </summary>
    Public Function NormalizarTipoAccion(tipo As String) As String
        Return If(tipo IsNot Nothing, tipo.Trim.ToLowerInvariant, "")
    End Function

    ''' <summary>
    ''' For example, " boton " becomes "BOTON", while "xyz" or Nothing become "DESCONOCIDO".
    ''' </summary>
    Public Function NormalizarCanalUi(canal As String) As String
        Dim c As String = If(canal IsNot Nothing, canal.Trim.ToUpperInvariant, "")
        Select Case c
            Case CanalBoton, CanalMenu, CanalDialogo, CanalBatch, CanalAutomatico, CanalHistorico
                Return c
            Case Else
                Return CanalDesconocido
        End Select
    End Function

    ''' <summary>
    ''' Holds the same procedure-to-type mapping as the CASE expressions in SqlBloqueLog and the
    ''' list in SqlListaProcedimientosPe. All three must change together, or client-side and
    ''' SQL-side types disagree. Some procedure names equal their type code and map to themselves.
    ''' Anything unlisted, including an empty value, becomes otro_log.
    ''' </summary>
    Public Function ProcedimientoLogATipo(procedimiento As String) As String
        Select Case If(procedimiento, "").Trim.ToLowerInvariant
            Case "marcar_end_pe" : Return TipoMarcarEnd
            Case "cambiar_remesa_pe" : Return TipoCambiarRemesa
            Case "cambiar_informe_pe" : Return TipoCambiarInforme
            Case TipoOkSinInforme : Return TipoOkSinInforme
            Case TipoNaSinInforme : Return TipoNaSinInforme
            Case "actualizar_remesa_pe" : Return TipoEditarRemesa
            Case "actualizar_informe_pe" : Return TipoEditarInforme
            Case TipoInformeEnd : Return TipoInformeEnd
            Case "motivo_rechazo_pe" : Return TipoMotivoRechazo
            Case "revertir_rechazo_pe" : Return TipoRevertirRechazo
            Case TipoUnionMarcada : Return TipoUnionMarcada
            Case "ut_rx_override_pe" : Return TipoUtRxOverride
            Case "nota_operativa_pe" : Return TipoNotaOperativa
            Case Else : Return TipoOtroLog
        End Select
    End Function

    ''' <summary>
    ''' Checks the current MySQL schema through information_schema with a 10-second timeout, after
    ''' doubling any quotes in the name. A null helper, a blank name, or a null or empty result all
    ''' yield False.
    ''' </summary>
    Public Function TablaExiste(funciones As Funciones, nombreTabla As String) As Boolean
        If funciones Is Nothing Then Return False
        Dim t As String = If(nombreTabla, "").Trim.Replace("'", "''")
        If t = "" Then Return False
        Dim sql As String = "SELECT 1 AS ok FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = '" & t & "' LIMIT 1"
        Dim dt As DataTable = funciones.Consulta_datatable_sin_aviso(sql, 10)
        Return (dt IsNot Nothing AndAlso dt.Rows.Count > 0)
    End Function

    ''' <summary>
    ''' The first call queries and stores 0 or 1, and later calls return the stored value. With a
    ''' null funciones, the first call stores 0, because TablaExiste returns False in that case.
    ''' </summary>
    Public Function TablaAccionMarcajeExiste(funciones As Funciones) As Boolean
        If _tablaAccionMarcajeExiste >= 0 Then Return _tablaAccionMarcajeExiste = 1
        _tablaAccionMarcajeExiste = If(TablaExiste(funciones, "DodoM_pe_accion_marcaje"), 1, 0)
        Return _tablaAccionMarcajeExiste = 1
    End Function
    ''' <summary>
    ''' Returns the codes only, in the same label-sorted order as the combo items.
    ''' </summary>
    Public Function ExtraerEmpleadosDesdeActividad(dt As DataTable) As List(Of String)
        Return ExtraerEmpleadosComboDesdeActividad(dt).
            Select(Function(x) x.Codigo).
            ToList()
    End Function

    ''' <summary>
    ''' Deduplicates codes ignoring case, keeping the label from the first row seen, and skips blank
    ''' and excluded codes. A blank or missing nombre_empleado leaves the code as the label. Without
    ''' an e_crear column the result is empty. The output is sorted by label, ordinal and
    ''' case-insensitive.
    ''' </summary>
    Public Function ExtraerEmpleadosComboDesdeActividad(dt As DataTable) As List(Of EmpleadoItemActividad)
        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        If dt IsNot Nothing AndAlso dt.Columns.Contains("e_crear") Then
            For Each row As DataRow In dt.Rows
                ' Convert.ToString turns DBNull into "", so rows with no creator are skipped by
                ' the next check.
                Dim codigo As String = Convert.ToString(row("e_crear"), Globalization.CultureInfo.InvariantCulture).Trim()
                If codigo = "" OrElse EsEmpleadoExcluidoActividad(codigo) OrElse dict.ContainsKey(codigo) Then Continue For

                Dim etiqueta As String = codigo
                If dt.Columns.Contains("nombre_empleado") Then
                    Dim nom As String = Convert.ToString(row("nombre_empleado"), Globalization.CultureInfo.InvariantCulture).Trim()
                    If nom <> "" Then etiqueta = nom
                End If

                dict(codigo) = etiqueta
            Next
        End If

        Return dict.
            Select(Function(kv) New EmpleadoItemActividad(kv.Key, kv.Value)).
            OrderBy(Function(x) x.Etiqueta, StringComparer.OrdinalIgnoreCase).
            ToList()
    End Function

    ''' <summary>
    ''' Cleans the input before the single batched lookup: a null list is allowed, codes are
    ''' trimmed, blanks are dropped and duplicates are removed ignoring case. Each value comes back
    ''' as "name (code)", or as the bare code when the name is empty.
    ''' </summary>
    Public Function ResolverNombresEmpleadoActividad(funciones As Funciones, codigos As IEnumerable(Of String)) As Dictionary(Of String, String)
        Dim src As IEnumerable(Of String) = If(codigos, Enumerable.Empty(Of String)())
        Dim lista = src _
            .Select(Function(c) If(c, "").Trim()) _
            .Where(Function(c) c <> "") _
            .Distinct(StringComparer.OrdinalIgnoreCase) _
            .ToList()

        Return ResolverNombresEmpleadoBatch(funciones, lista)
    End Function

#End Region

#Region "Carga de actividad"

    ''' <summary>
    ''' Runs the full CargarActividad load, with all its queries, only to obtain the employee codes
    ''' present in the result.
    ''' </summary>
    Public Function CargarEmpleadosActividad(funciones As Funciones, filtro As FiltroActividadMarcaje) As List(Of String)
        Return ExtraerEmpleadosDesdeActividad(CargarActividad(funciones, filtro))
    End Function

    ''' <summary>
    ''' Steps: validate the input, build SQL for each applicable source and run them in parallel.
    ''' The rows are then merged with exclusion and id dedup, sorted newest first and cut to the
    ''' limit, and finally given names and display labels.
    ''' </summary>
    Public Function CargarActividad(funciones As Funciones, filtro As FiltroActividadMarcaje) As DataTable
        ' Invalid input returns an empty table with the standard columns rather than Nothing, so
        ' callers can bind the result directly.
        If funciones Is Nothing OrElse filtro Is Nothing OrElse filtro.IdAsunto <= 0 Then
            Return CrearEsquemaActividad()
        End If

        Dim asunto As String = filtro.IdAsunto.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim d1 As String = SqlFecha(filtro.FechaDesde.Date)
        ' Makes the upper bound inclusive through the last second of FechaHasta's day: a
        ' FechaHasta of day D becomes D 23:59:59, compared with <= in every block.
        Dim d2 As String = SqlFecha(filtro.FechaHasta.Date.AddDays(1).AddSeconds(-1))
        ' Quotes are doubled here, once. SqlFiltroEmpleado embeds emp as received and relies on
        ' this step.
        Dim emp As String = If(filtro.CodEmpleado, "").Trim.Replace("'", "''")
        Dim tipo As String = NormalizarTipoAccion(filtro.TipoProceso)

        ' Users without log access cannot enable the slow log block. An otro_log filter is widened
        ' to all types for them, because only the log block produces that type. This writes to the
        ' caller's filtro object.
        If Not UsuarioPuedeUsarLogDodoActividad(filtro.AuthId) Then
            filtro.IncluirLogHistoricoLento = False
            If tipo = TipoOtroLog Then
                tipo = ""
            End If
        End If

        ' Chooses sources by tipo. With no type filter the sources are: the dedicated table if
        ' present, notes, and PDFs. RI history is added only when the dedicated table is missing,
        ' and the log only if it is allowed. For example, anadir_remesa with the table present
        ' gives the dedicated and RI blocks, while subir_pdf gives the dedicated and PDF blocks.
        Dim bloques As New List(Of String)
        If TablaAccionMarcajeExiste(funciones) Then
            bloques.Add(SqlBloqueAccionMarcaje(asunto, d1, d2, emp, tipo))
        End If
        If IncluirBloqueNotas(tipo) Then
            bloques.Add(SqlBloqueNotas(asunto, d1, d2, emp, tipo))
        End If
        If IncluirBloquePdf(tipo) Then
            bloques.Add(SqlBloquePdf(asunto, d1, d2, emp, tipo))
        End If
        If DebeCargarHistoricoRi(funciones, tipo) Then
            bloques.Add(SqlBloqueHistoricoRi(asunto, d1, d2, emp, tipo))
        End If
        If UsuarioPuedeUsarLogDodoActividad(filtro.AuthId) AndAlso filtro.IncluirLogHistoricoLento AndAlso IncluirBloqueLog(tipo) Then
            bloques.Add(SqlBloqueLog(asunto, d1, d2, emp, tipo))
        End If

        ' The Sql* builders return "" when the type does not apply to them; those entries are
        ' dropped here.
        bloques = bloques.Where(Function(s) Not String.IsNullOrWhiteSpace(s)).ToList()
        If bloques.Count = 0 Then
            Return CrearEsquemaActividad()
        End If

        ' Each block runs as its own task, so the wait is roughly that of the slowest query, and
        ' the tasks call into funciones concurrently. If any query throws, WaitAll rethrows it
        ' wrapped in an AggregateException and nothing is returned.
        Dim tareas = bloques.Select(Function(sql) Task.Run(Function() ConsultaActividadSilenciosa(funciones, sql))).ToArray()
        Task.WaitAll(tareas)

        Dim dt As DataTable = CrearEsquemaActividad()
        Dim idsVistos As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Merges results in block order. Ids carry a per-source prefix (PA, NO, UP, LG, RI), so
        ' dedup removes repeats within one source, and rows with an empty id are always kept.
        ' ImportRow copies values by column name into the shared schema.
        For Each tarea In tareas
            Dim parcial As DataTable = tarea.Result
            If parcial Is Nothing OrElse parcial.Rows.Count = 0 Then Continue For
            For Each row As DataRow In parcial.Rows
                If EsEmpleadoExcluidoActividad(Convert.ToString(row("e_crear"), Globalization.CultureInfo.InvariantCulture)) Then Continue For
                Dim idEv As String = Convert.ToString(row("id_evento"), Globalization.CultureInfo.InvariantCulture)
                If idEv = "" OrElse idsVistos.Add(idEv) Then dt.ImportRow(row)
            Next
        Next

        If dt.Rows.Count = 0 Then
            Return dt
        End If

        ' Sorts newest first, with null dates last. Ties are broken by id_evento descending as
        ' text, so "PA9" comes before "PA10".
        Dim orden = dt.AsEnumerable().OrderByDescending(Function(r) If(IsDBNull(r("fecha")), Date.MinValue, CDate(r("fecha")))).ThenByDescending(Function(r) Convert.ToString(r("id_evento"), Globalization.CultureInfo.InvariantCulture))
        ' Copies the first LimiteFilasActividad sorted rows into a fresh table, applying the same
        ' exclusion and id rules as the merge.
        Dim subset = orden.Take(LimiteFilasActividad)
        Dim dtRes As DataTable = CrearEsquemaActividad()
        Dim ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each row In subset
            If EsEmpleadoExcluidoActividad(Convert.ToString(row("e_crear"), Globalization.CultureInfo.InvariantCulture)) Then Continue For
            Dim idEv As String = Convert.ToString(row("id_evento"), Globalization.CultureInfo.InvariantCulture)
            If idEv = "" OrElse ids.Add(idEv) Then dtRes.ImportRow(row)
        Next

        ' Names must be filled before labels. Both steps work only on the final rows, so the name
        ' query covers the creators of at most LimiteFilasActividad rows.
        EnriquecerNombresEmpleadoBatch(funciones, dtRes)
        AplicarEtiquetasColumnasActividad(dtRes)
        Return dtRes
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing helper or blank SQL. CargarActividad and
    ''' ResolverNombresEmpleadoBatch both treat Nothing as no rows.
    ''' </summary>
    Private Function ConsultaActividadSilenciosa(funciones As Funciones, sql As String) As DataTable
        If funciones Is Nothing OrElse String.IsNullOrWhiteSpace(sql) Then Return Nothing
        Return funciones.Consulta_datatable_sin_aviso(sql.Trim(), TimeoutConsultaActividadSeg)
    End Function

    Private Function IncluirBloqueNotas(tipo As String) As Boolean
        Return tipo = "" OrElse tipo = TipoTodos OrElse tipo = TipoNotaOperativa
    End Function

    Private Function IncluirBloquePdf(tipo As String) As Boolean
        Return tipo = "" OrElse tipo = TipoTodos OrElse tipo = TipoSubirPdf
    End Function

    ''' <summary>
    ''' True for the add/change remesa and informe types, and for the unfiltered case.
    ''' </summary>
    Private Function IncluirBloqueHistoricoRi(tipo As String) As Boolean
        Return tipo = "" OrElse tipo = TipoTodos OrElse tipo = TipoAnadirRemesa OrElse tipo = TipoAnadirInforme OrElse tipo = TipoCambiarRemesa OrElse tipo = TipoCambiarInforme
    End Function

    ''' <summary>
    ''' RI creation history serves as a fallback for the unfiltered view and is skipped there when
    ''' the dedicated table exists. Any specific remesa or informe type still loads it alongside the
    ''' dedicated table.
    ''' </summary>
    Private Function DebeCargarHistoricoRi(funciones As Funciones, tipo As String) As Boolean
        If Not IncluirBloqueHistoricoRi(tipo) Then Return False
        If tipo = "" OrElse tipo = TipoTodos Then
            Return Not TablaAccionMarcajeExiste(funciones)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Lists the types whose events can come from the log. The anadir_* and cambiar_* types,
    ''' subir_pdf and nota_operativa do not enable the log block.
    ''' </summary>
    Private Function IncluirBloqueLog(tipo As String) As Boolean
        Return tipo = "" OrElse tipo = TipoTodos OrElse tipo = TipoOtroLog OrElse tipo = TipoMarcarEnd OrElse tipo = TipoOkSinInforme OrElse tipo = TipoNaSinInforme OrElse
               tipo = TipoEditarRemesa OrElse tipo = TipoEditarInforme OrElse tipo = TipoInformeEnd OrElse tipo = TipoMotivoRechazo OrElse tipo = TipoRevertirRechazo OrElse tipo = TipoUnionMarcada OrElse tipo = TipoUtRxOverride
    End Function

    ''' <summary>
    ''' Gives callers an empty table with the activity columns, for example to bind a grid before
    ''' the first load.
    ''' </summary>
    Public Function CrearEsquemaActividadPublico() As DataTable
        Return CrearEsquemaActividad()
    End Function

    ''' <summary>
    ''' Every SQL block must select columns with these names. No block selects nombre_empleado or
    ''' canal: nombre_empleado is filled afterwards, and canal is written by
    ''' AplicarEtiquetasColumnasActividad.
    ''' </summary>
    Private Function CrearEsquemaActividad() As DataTable
        Dim dt As New DataTable()
        dt.Columns.Add("id_evento", GetType(String))
        dt.Columns.Add("fecha", GetType(Date))
        dt.Columns.Add("e_crear", GetType(String))
        dt.Columns.Add("nombre_empleado", GetType(String))
        dt.Columns.Add("tipo_accion", GetType(String))
        dt.Columns.Add("proceso", GetType(String))
        dt.Columns.Add("canal_ui", GetType(String))
        dt.Columns.Add("canal", GetType(String))
        dt.Columns.Add("tabla", GetType(String))
        dt.Columns.Add("cod_isometrico", GetType(String))
        dt.Columns.Add("cod_union", GetType(String))
        dt.Columns.Add("cod_end", GetType(String))
        dt.Columns.Add("cod_end_remesa", GetType(String))
        dt.Columns.Add("cod_end_informe", GetType(String))
        dt.Columns.Add("detalle", GetType(String))
        dt.Columns.Add("origen_dato", GetType(String))
        Return dt
    End Function

    ''' <summary>
    ''' Looks up each distinct creator once, then writes "name (code)" into nombre_empleado. It
    ''' falls back to the bare code when no name was found.
    ''' </summary>
    Private Sub EnriquecerNombresEmpleadoBatch(funciones As Funciones, dt As DataTable)
        If dt Is Nothing OrElse Not dt.Columns.Contains("nombre_empleado") Then Return

        Dim codigos As List(Of String) = dt.AsEnumerable().
            Select(Function(r) Convert.ToString(r("e_crear"), Globalization.CultureInfo.InvariantCulture).Trim()).
            Where(Function(c) c <> "").
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()

        If codigos.Count = 0 Then Return

        Dim dict As Dictionary(Of String, String) = ResolverNombresEmpleadoBatch(funciones, codigos)

        For Each row As DataRow In dt.Rows
            Dim codigo As String = Convert.ToString(row("e_crear"), Globalization.CultureInfo.InvariantCulture).Trim()
            If codigo = "" Then Continue For
            Dim nom As String = ""
            If dict.TryGetValue(codigo, nom) AndAlso nom <> "" Then
                row("nombre_empleado") = nom
            Else
                row("nombre_empleado") = codigo
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs one IN query for all codes, with quotes doubled per code. The name is "apellidos,
    ''' nombre" trimmed, or apellidos alone when nombre is empty. For example, code 42 with
    ''' apellidos A and nombre B maps to "A, B (42)", and one with both empty maps to "42". Codes
    ''' without an employee row are absent from the dictionary.
    ''' </summary>
    Private Function ResolverNombresEmpleadoBatch(funciones As Funciones, codigos As List(Of String)) As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If funciones Is Nothing OrElse codigos Is Nothing OrElse codigos.Count = 0 Then Return dict

        Dim inList As String = String.Join(",", codigos.Select(Function(c) "'" & c.Replace("'", "''") & "'"))
        Dim sql As String = "SELECT e.cod_empleado, " &
                            "CONVERT(TRIM(CONCAT(IFNULL(e.apellidos,''), " &
                            "CASE WHEN IFNULL(e.nombre,'') <> '' THEN CONCAT(', ', e.nombre) ELSE '' END)) USING latin1) AS nom " &
                            "FROM empleados e WHERE e.cod_empleado IN (" & inList & ")"
        Dim dtEmp As DataTable = ConsultaActividadSilenciosa(funciones, sql)
        ' A null result yields an empty dictionary, so callers fall back to bare codes.
        If dtEmp Is Nothing Then Return dict

        For Each row As DataRow In dtEmp.Rows
            Dim cod As String = Convert.ToString(row("cod_empleado"), Globalization.CultureInfo.InvariantCulture).Trim()
            Dim nom As String = Convert.ToString(row("nom"), Globalization.CultureInfo.InvariantCulture).Trim()
            If cod = "" Then Continue For
            dict(cod) = If(nom = "", cod, nom & " (" & cod & ")")
        Next
        Return dict
    End Function

    ''' <summary>
    ''' Uses an invariant format wrapped in quotes, so the value can be embedded directly in SQL
    ''' whatever the current culture.
    ''' </summary>
    Private Function SqlFecha(f As Date) As String
        Return "'" & f.ToString("yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>
    ''' Must list the same procedure names as ProcedimientoLogATipo and the CASE in SqlBloqueLog;
    ''' the log block reads only these procedures.
    ''' </summary>
    Private Function SqlListaProcedimientosPe() As String
        Return "'marcar_end_pe','cambiar_remesa_pe','cambiar_informe_pe','ok_sin_informe','na_sin_informe','actualizar_remesa_pe'," &
               "'actualizar_informe_pe','informe_end','motivo_rechazo_pe','revertir_rechazo_pe','union_marcada','ut_rx_override_pe','nota_operativa_pe'"
    End Function

    ''' <summary>
    ''' Returns "" for the unfiltered case; otherwise an AND equality on the given column, with
    ''' quotes doubled.
    ''' </summary>
    Private Function SqlFiltroTipo(tipo As String, campo As String) As String
        If tipo = "" OrElse tipo = TipoTodos Then Return ""
        Return " AND " & campo & " = '" & tipo.Replace("'", "''") & "' "
    End Function

    ''' <summary>
    ''' A blank emp adds no filter. Otherwise emp is embedded as received, so it must already be
    ''' quote-escaped by the caller.
    ''' </summary>
    Private Function SqlFiltroEmpleado(campoSql As String, emp As String) As String
        If String.IsNullOrWhiteSpace(emp) Then Return ""
        Return " AND " & campoSql & " = '" & emp & "' "
    End Function

    ''' <summary>
    ''' Keeps an action row only if every referenced entity is still active. Each id column must be
    ''' unset (NULL or &lt;= 0) or point to a row with no f_eliminar. A referenced union must also
    ''' be non-annulled and belong to a non-deleted isometric of asunto a. Actions on entities
    ''' deleted later therefore vanish from the view.
    ''' </summary>
    Private Function SqlFiltroEntidadesActivasAccionMarcaje(a As String) As String
        Return vbCrLf & "  AND (pa.id_union IS NULL OR pa.id_union <= 0 OR EXISTS (" & vbCrLf &
               "    SELECT 1 FROM gstpr_wm_uniones u" & vbCrLf &
               "    INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico AND iso.f_eliminar IS NULL AND iso.id_asunto = " & a & vbCrLf &
               "    WHERE u.id_union = pa.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0))" & vbCrLf &
               "  AND (pa.id_end_requerido IS NULL OR pa.id_end_requerido <= 0 OR EXISTS (" & vbCrLf &
               "    SELECT 1 FROM gstpr_wm_end_requeridos rq WHERE rq.id_end_requerido = pa.id_end_requerido AND rq.f_eliminar IS NULL))" & vbCrLf &
               "  AND (pa.id_end_requerido_r_i IS NULL OR pa.id_end_requerido_r_i <= 0 OR EXISTS (" & vbCrLf &
               "    SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri WHERE ri.id_end_requerido_r_i = pa.id_end_requerido_r_i AND ri.f_eliminar IS NULL))" & vbCrLf &
               "  AND (pa.id_end_remesa IS NULL OR pa.id_end_remesa <= 0 OR EXISTS (" & vbCrLf &
               "    SELECT 1 FROM gstpr_wm_end_remesas rem WHERE rem.id_end_remesa = pa.id_end_remesa AND rem.f_eliminar IS NULL))" & vbCrLf &
               "  AND (pa.id_end_informe IS NULL OR pa.id_end_informe <= 0 OR EXISTS (" & vbCrLf &
               "    SELECT 1 FROM gstpr_wm_end_informes inf WHERE inf.id_end_informe = pa.id_end_informe AND inf.f_eliminar IS NULL))"
    End Function

    ''' <summary>
    ''' Applies the same union rule to notes; notes without a union always pass.
    ''' </summary>
    Private Function SqlFiltroUnionActivaNota(a As String) As String
        Return vbCrLf & "  AND (n.id_union IS NULL OR n.id_union <= 0 OR EXISTS (" & vbCrLf &
               "    SELECT 1 FROM gstpr_wm_uniones u" & vbCrLf &
               "    INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico AND iso.f_eliminar IS NULL AND iso.id_asunto = " & a & vbCrLf &
               "    WHERE u.id_union = n.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0))"
    End Function

    ''' <summary>
    ''' Reads the dedicated table, where type and channel are stored per row; ids get the PA prefix.
    ''' The type filter applies to tipo_accion directly. Sorting and LIMIT in SQL keep each block
    ''' within LimiteFilasActividad rows.
    ''' </summary>
    Private Function SqlBloqueAccionMarcaje(a As String, d1 As String, d2 As String, emp As String, tipo As String) As String
        Return "
SELECT CONCAT('PA', pa.id_pe_accion) AS id_evento,
  pa.f_crear AS fecha, pa.e_crear,
  pa.tipo_accion,
  pa.tipo_accion AS proceso,
  pa.canal_ui,
  IFNULL(pa.tabla_afectada, '') AS tabla,
  IFNULL(pa.cod_isometrico, '') AS cod_isometrico,
  IFNULL(pa.cod_union, '') AS cod_union,
  IFNULL(pa.cod_end, '') AS cod_end,
  IFNULL(pa.cod_end_remesa, '') AS cod_end_remesa,
  IFNULL(pa.cod_end_informe, '') AS cod_end_informe,
  IFNULL(pa.detalle, '') AS detalle,
  'accion_marcaje' AS origen_dato
FROM DodoM_pe_accion_marcaje pa
WHERE pa.id_asunto = " & a & " AND pa.f_eliminar IS NULL
  AND pa.f_crear >= " & d1 & " AND pa.f_crear <= " & d2 & SqlFiltroEmpleado("pa.e_crear", emp) & SqlFiltroTipo(tipo, "pa.tipo_accion") & SqlFiltroEntidadesActivasAccionMarcaje(a) & vbCrLf &
               "ORDER BY pa.f_crear DESC LIMIT " & LimiteFilasActividad.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Notes are always typed nota_operativa with channel HISTORICO. The detail is ambito_tipo plus
    ''' the first 180 characters of the text. Codes come from LEFT JOINs, so a note whose remesa or
    ''' informe was deleted still appears, with that code empty.
    ''' </summary>
    Private Function SqlBloqueNotas(a As String, d1 As String, d2 As String, emp As String, tipo As String) As String
        If tipo <> "" AndAlso tipo <> TipoTodos AndAlso tipo <> TipoNotaOperativa Then Return ""
        Return "
SELECT CONCAT('NO', n.id_end_nota_operativa) AS id_evento,
  n.f_crear AS fecha, n.e_crear,
  'nota_operativa' AS tipo_accion,
  'nota_operativa' AS proceso,
  'HISTORICO' AS canal_ui,
  'DodoM_end_nota_operativa' AS tabla,
  IFNULL(n.cod_isometrico, '') AS cod_isometrico,
  IFNULL(u.cod_union, '') AS cod_union,
  IFNULL(en.cod_end, '') AS cod_end,
  IFNULL(rem.cod_end_remesa, '') AS cod_end_remesa,
  IFNULL(inf.cod_end_informe, '') AS cod_end_informe,
  CONCAT(n.ambito_tipo, ': ', LEFT(n.texto, 180)) AS detalle,
  'nota_operativa' AS origen_dato
FROM DodoM_end_nota_operativa n
LEFT JOIN gstpr_wm_uniones u ON u.id_union = n.id_union AND u.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end en ON en.id_end = n.id_end
LEFT JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = n.id_end_remesa AND rem.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = n.id_end_informe AND inf.f_eliminar IS NULL
WHERE n.id_asunto = " & a & " AND n.f_eliminar IS NULL
  AND n.f_crear >= " & d1 & " AND n.f_crear <= " & d2 & SqlFiltroEmpleado("n.e_crear", emp) & SqlFiltroUnionActivaNota(a) & vbCrLf &
               "ORDER BY n.f_crear DESC LIMIT " & LimiteFilasActividad.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Gives upload events the UP prefix; the asunto is restricted only through the inner join with
    ''' an active informe. The uploader id is converted to text so it compares with emp and fits the
    ''' string e_crear column. The DESCONOCIDO channel displays as "—".
    ''' </summary>
    Private Function SqlBloquePdf(a As String, d1 As String, d2 As String, emp As String, tipo As String) As String
        If tipo <> "" AndAlso tipo <> TipoTodos AndAlso tipo <> TipoSubirPdf Then Return ""
        Return "
SELECT CONCAT('UP', w.id_upload_informe) AS id_evento,
  up.fh_upload AS fecha, CONVERT(CAST(up.id_empleado_upload AS CHAR) USING latin1) AS e_crear,
  'subir_pdf' AS tipo_accion,
  'subir_pdf' AS proceso,
  'DESCONOCIDO' AS canal_ui,
  'uploads' AS tabla,
  '' AS cod_isometrico,
  '' AS cod_union,
  '' AS cod_end,
  '' AS cod_end_remesa,
  IFNULL(inf.cod_end_informe, '') AS cod_end_informe,
  CONCAT('PDF: ', IFNULL(up.nombre_fichero, '')) AS detalle,
  'upload_pdf' AS origen_dato
FROM wm_uploads_informes_laboratorio w
INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = w.id_end_informe AND inf.f_eliminar IS NULL AND inf.id_asunto = " & a & vbCrLf &
               "INNER JOIN uploads up ON up.id_upload = w.id_upload
WHERE w.f_eliminar IS NULL
  AND up.fh_upload >= " & d1 & " AND up.fh_upload <= " & d2 & SqlFiltroEmpleado("CONVERT(CAST(up.id_empleado_upload AS CHAR) USING latin1)", emp) & vbCrLf &
               "ORDER BY up.fh_upload DESC LIMIT " & LimiteFilasActividad.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The log rows have no asunto column, so relevance is found through the comma-separated id
    ''' lists in actualizados and historicos. For any type filter other than otro_log, the CASE maps
    ''' each procedure to its type exactly as the SELECT does, so the filter matches the displayed
    ''' tipo_accion.
    ''' </summary>
    Private Function SqlBloqueLog(a As String, d1 As String, d2 As String, emp As String, tipo As String) As String
        Dim filtroProc As String = ""
        If tipo <> "" AndAlso tipo <> TipoTodos Then
            If tipo = TipoOtroLog Then
                filtroProc = " AND lg.procedimiento NOT IN (" & SqlListaProcedimientosPe() & ") "
            Else
                filtroProc = " AND CASE lg.procedimiento WHEN 'marcar_end_pe' THEN 'marcar_end' WHEN 'cambiar_remesa_pe' THEN 'cambiar_remesa' WHEN 'cambiar_informe_pe' THEN 'cambiar_informe' WHEN 'ok_sin_informe' THEN 'ok_sin_informe' WHEN 'na_sin_informe' THEN 'na_sin_informe' WHEN 'actualizar_remesa_pe' THEN 'editar_remesa' WHEN 'actualizar_informe_pe' THEN 'editar_informe' WHEN 'informe_end' THEN 'informe_end' WHEN 'motivo_rechazo_pe' THEN 'motivo_rechazo' WHEN 'revertir_rechazo_pe' THEN 'revertir_rechazo' WHEN 'union_marcada' THEN 'union_marcada' WHEN 'ut_rx_override_pe' THEN 'ut_rx_override' WHEN 'nota_operativa_pe' THEN 'nota_operativa' ELSE 'otro_log' END = '" & tipo.Replace("'", "''") & "' "
            End If
        End If

        ' Spaces are removed before FIND_IN_SET, so actualizados "12, 15" becomes "12,15" and id
        ' 15 is found at position 2. A requerido or r_i match must belong to an active,
        ' non-annulled union of the asunto. A remesa or informe match must belong to the asunto
        ' through its own id_asunto.
        Return "
SELECT CONCAT('LG', lg.id_log) AS id_evento,
  lg.f_crear AS fecha, lg.e_crear,
  CASE lg.procedimiento
    WHEN 'marcar_end_pe' THEN 'marcar_end'
    WHEN 'cambiar_remesa_pe' THEN 'cambiar_remesa'
    WHEN 'cambiar_informe_pe' THEN 'cambiar_informe'
    WHEN 'ok_sin_informe' THEN 'ok_sin_informe'
    WHEN 'na_sin_informe' THEN 'na_sin_informe'
    WHEN 'actualizar_remesa_pe' THEN 'editar_remesa'
    WHEN 'actualizar_informe_pe' THEN 'editar_informe'
    WHEN 'informe_end' THEN 'informe_end'
    WHEN 'motivo_rechazo_pe' THEN 'motivo_rechazo'
    WHEN 'revertir_rechazo_pe' THEN 'revertir_rechazo'
    WHEN 'union_marcada' THEN 'union_marcada'
    WHEN 'ut_rx_override_pe' THEN 'ut_rx_override'
    WHEN 'nota_operativa_pe' THEN 'nota_operativa'
    ELSE 'otro_log'
  END AS tipo_accion,
  lg.procedimiento AS proceso,
  'HISTORICO' AS canal_ui,
  lg.tabla,
  '' AS cod_isometrico,
  '' AS cod_union,
  '' AS cod_end,
  '' AS cod_end_remesa,
  '' AS cod_end_informe,
  CONCAT('IDs act: ', IFNULL(lg.actualizados,''), ' | hist: ', IFNULL(lg.historicos,'')) AS detalle,
  'dodo_log' AS origen_dato
FROM DodoM_log lg
WHERE lg.f_crear >= " & d1 & " AND lg.f_crear <= " & d2 & "
  AND lg.procedimiento IN (" & SqlListaProcedimientosPe() & ")
  AND EXISTS (
    SELECT 1 FROM gstpr_wm_end_requeridos rq
    INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0
    INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico AND iso.f_eliminar IS NULL AND iso.id_asunto = " & a & "
    WHERE rq.f_eliminar IS NULL AND (
       (lg.tabla = 'gstpr_wm_end_requeridos' AND (
            FIND_IN_SET(rq.id_end_requerido, REPLACE(IFNULL(lg.actualizados,''), ' ', '')) > 0
         OR FIND_IN_SET(rq.id_end_requerido, REPLACE(IFNULL(lg.historicos,''), ' ', '')) > 0))
       OR (lg.tabla = 'gstpr_wm_end_requeridos_r_i' AND EXISTS (
            SELECT 1 FROM gstpr_wm_end_requeridos_r_i ri
            WHERE ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL
              AND (FIND_IN_SET(ri.id_end_requerido_r_i, REPLACE(IFNULL(lg.actualizados,''), ' ', '')) > 0
                OR FIND_IN_SET(ri.id_end_requerido_r_i, REPLACE(IFNULL(lg.historicos,''), ' ', '')) > 0)))
       OR (lg.tabla = 'gstpr_wm_end_remesas' AND EXISTS (
            SELECT 1 FROM gstpr_wm_end_remesas rem
            WHERE rem.id_asunto = " & a & " AND rem.f_eliminar IS NULL
              AND (FIND_IN_SET(rem.id_end_remesa, REPLACE(IFNULL(lg.actualizados,''), ' ', '')) > 0
                OR FIND_IN_SET(rem.id_end_remesa, REPLACE(IFNULL(lg.historicos,''), ' ', '')) > 0)))
       OR (lg.tabla = 'gstpr_wm_end_informes' AND EXISTS (
            SELECT 1 FROM gstpr_wm_end_informes inf
            WHERE inf.id_asunto = " & a & " AND inf.f_eliminar IS NULL
              AND (FIND_IN_SET(inf.id_end_informe, REPLACE(IFNULL(lg.actualizados,''), ' ', '')) > 0
                OR FIND_IN_SET(inf.id_end_informe, REPLACE(IFNULL(lg.historicos,''), ' ', '')) > 0)))
    )
  ) " & SqlFiltroEmpleado("lg.e_crear", emp) & filtroProc & vbCrLf &
               "ORDER BY lg.f_crear DESC LIMIT " & LimiteFilasActividad.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Type is derived per row: a positive id_end_informe gives anadir_informe, anything else
    ''' anadir_remesa. Inner joins require an active requerido and a non-annulled union on a
    ''' non-deleted isometric of the asunto.
    ''' </summary>
    Private Function SqlBloqueHistoricoRi(a As String, d1 As String, d2 As String, emp As String, tipo As String) As String
        If tipo <> "" AndAlso tipo <> TipoTodos AndAlso tipo <> TipoAnadirRemesa AndAlso tipo <> TipoCambiarRemesa AndAlso tipo <> TipoAnadirInforme AndAlso tipo <> TipoCambiarInforme Then Return ""
        Return "
SELECT CONCAT('RI', ri.id_end_requerido_r_i) AS id_evento,
  ri.f_crear AS fecha, ri.e_crear,
  CASE WHEN ri.id_end_informe IS NOT NULL AND ri.id_end_informe > 0 THEN 'anadir_informe' ELSE 'anadir_remesa' END AS tipo_accion,
  CASE WHEN ri.id_end_informe IS NOT NULL AND ri.id_end_informe > 0 THEN 'anadir_informe' ELSE 'anadir_remesa' END AS proceso,
  'HISTORICO' AS canal_ui,
  'gstpr_wm_end_requeridos_r_i' AS tabla,
  CONVERT(iso.cod_isometrico USING latin1) AS cod_isometrico,
  CONVERT(u.cod_union USING latin1) AS cod_union,
  CONVERT(en.cod_end USING latin1) AS cod_end,
  IFNULL(rem.cod_end_remesa, '') AS cod_end_remesa,
  IFNULL(inf.cod_end_informe, '') AS cod_end_informe,
  'Alta vínculo remesa/informe' AS detalle,
  'hist_ri_crear' AS origen_dato
FROM gstpr_wm_end_requeridos_r_i ri
INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido AND rq.f_eliminar IS NULL
INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union AND u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0
INNER JOIN gstpr_wm_isometricos iso ON iso.id_isometrico = u.id_isometrico AND iso.f_eliminar IS NULL AND iso.id_asunto = " & a & "
LEFT JOIN gstpr_wm_end en ON en.id_end = rq.id_end
LEFT JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri.id_end_remesa AND rem.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL
WHERE ri.f_eliminar IS NULL AND ri.f_crear >= " & d1 & " AND ri.f_crear <= " & d2 & SqlFiltroEmpleado("ri.e_crear", emp) & SqlFiltroTipoRiCrear(tipo) & vbCrLf &
               "ORDER BY ri.f_crear DESC LIMIT " & LimiteFilasActividad.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' For cambiar_remesa and cambiar_informe no condition is added, so every RI row in the date
    ''' range is returned.
    ''' </summary>
    Private Function SqlFiltroTipoRiCrear(tipo As String) As String
        If tipo = "" OrElse tipo = TipoTodos Then Return ""
        If tipo = TipoAnadirInforme Then
            Return " AND ri.id_end_informe IS NOT NULL AND ri.id_end_informe > 0 "
        End If
        If tipo = TipoAnadirRemesa Then
            Return " AND (ri.id_end_informe IS NULL OR ri.id_end_informe <= 0) "
        End If
        Return ""
    End Function

#End Region

#Region "Etiquetas columnas"

    ''' <summary>
    ''' Needs tipo_accion and canal_ui columns. It adds proceso_txt if missing and overwrites canal
    ''' with the label derived from canal_ui. It also adds canal when absent, so it works on tables
    ''' not built by CrearEsquemaActividad.
    ''' </summary>
    Public Sub AplicarEtiquetasColumnasActividad(dt As DataTable)
        If dt Is Nothing Then Return
        If Not dt.Columns.Contains("canal") Then dt.Columns.Add("canal", GetType(String))
        If Not dt.Columns.Contains("proceso_txt") Then dt.Columns.Add("proceso_txt", GetType(String))
        For Each row As DataRow In dt.Rows
            Dim tipo As String = Convert.ToString(row("tipo_accion"), Globalization.CultureInfo.InvariantCulture)
            row("proceso_txt") = EtiquetaProceso(tipo)
            Dim canalUi As String = Convert.ToString(row("canal_ui"), Globalization.CultureInfo.InvariantCulture)
            row("canal") = EtiquetaCanal(canalUi)
        Next
    End Sub

#End Region

End Module
