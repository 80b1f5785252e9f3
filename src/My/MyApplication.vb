Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports MySqlConnector

Namespace My
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThrough()>
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            ' The console backfill opens no window; under Mono, visual styles would need an X server.
            Me.EnableVisualStyles = Not Environment.GetCommandLineArgs().Skip(1).Take(1).Any(Function(a) String.Equals(a, "--backfill-liberado", StringComparison.OrdinalIgnoreCase))
            Me.SaveMySettingsOnExit = True
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThrough()>
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = My.Forms.Panel_Inicio
        End Sub

        ''' <summary>
        ''' Arranque de la aplicación. Si recibe el comando <c>--backfill-liberado</c> (backfill de
        ''' los marcajes de LIBERACIÓN de una obra), ejecuta el recálculo masivo por consola y cancela
        ''' el arranque sin mostrar la interfaz. En cualquier otro caso instala los servicios globales
        ''' y sigue el arranque estándar de VB (abre <see cref="Panel_Inicio"/>).
        ''' </summary>
        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' --- Backfill por consola --------------------------------------------------------------
            ' Se comprueba ANTES de instalar nada gráfico: si corresponde la opción de comando, se
            ' ejecuta el backfill y la aplicación termina sin mostrar ningún formulario.
            Try
                ' The first argument must be exactly the command name, in any case. Options are
                ' read only after it.
                Dim args = e.CommandLine
                If args IsNot Nothing AndAlso args.Count > 0 _
                   AndAlso String.Equals(args(0), "--backfill-liberado", StringComparison.OrdinalIgnoreCase) Then
                    ' Startup is cancelled before the backfill runs, so no form opens even if the
                    ' backfill throws. The helper installs below still run, but the app stays
                    ' cancelled.
                    e.Cancel = True
                    EjecutarBackfillLiberadoConsola(args)
                    Return
                End If
            Catch ex As Exception
                ' Console writing is itself wrapped in a Try so that a broken console cannot stop
                ' startup.
                Try : Console.Error.WriteLine("backfill-liberado ERROR: " & ex.ToString()) : Catch : End Try
            End Try

            ' Capa global de espera/bloqueo de UI.
            Try : UiWait.Install() : Catch : End Try

            ' Seguimiento de formularios para añadir "Copiar" a los DataGridView.
            Try : DataGridViewMenuCopiar.RegistrarSeguimientoFormularios() : Catch : End Try

            ' Fecha de trabajo de la sesión.
            Try : FechaTrabajoSesion.Install() : Catch : End Try

            ' Marca visual del entorno de pruebas.
            Try : EntornoPreMarcaVisual.Install() : Catch : End Try
        End Sub

        ''' <summary>
        ''' Ejecuta el recálculo masivo (backfill) de las etapas de marcaje 22–25
        ''' (<see cref="SpoolLiberacionRecalc.PersistirDesdeIndice"/>) por consola, sobre un asunto dado.
        ''' <para>
        ''' <c>--backfill-liberado &lt;idAsunto&gt; [--pro] [--dry-run] [--solo-iso ISO1,ISO2] [--out c:\ruta\log.txt]</c>
        ''' </para>
        ''' <para>
        ''' El entorno por defecto es <b>pre-producción</b>; se pasa a producción con <c>--pro</c> explícito.
        ''' </para>
        ''' <para>
        ''' Se trabaja POR ISOMÉTRICO, en lotes de 80 iso por tanda: cada tanda carga el detalle de sus
        ''' uniones, construye su índice maestro y persiste sólo de sus iso; al final se vuelca el conteo
        ''' por etapa. Sin <c>--solo-iso</c> procesa todo el asunto (todas sus iso); con
        ''' <c>--solo-iso ISO1,ISO2</c> acota a esas iso (prueba focalizada). Con <c>--dry-run</c> no se
        ''' confirma nada: todo se deshace al final.
        ''' </para>
        ''' </summary>
        Private Shared Sub EjecutarBackfillLiberadoConsola(args As ReadOnlyCollection(Of String))
            ' --- Parseo de opciones ---------------------------------------------------------------
            Dim idAsunto As Integer = 0
            Dim dryRun As Boolean = False
            Dim pro As Boolean = False
            ' An empty set (for example `--solo-iso ,`) is treated the same as null later: every
            ' iso of the project is processed.
            Dim soloIsos As HashSet(Of String) = Nothing     ' nulo = TODAS las iso del asunto
            Dim outPath As String = Nothing
            For i As Integer = 1 To args.Count - 1
                Dim a = args(i)
                If String.Equals(a, "--dry-run", StringComparison.OrdinalIgnoreCase) Then
                    dryRun = True
                ElseIf String.Equals(a, "--pro", StringComparison.OrdinalIgnoreCase) Then
                    pro = True
                ElseIf String.Equals(a, "--solo-iso", StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < args.Count Then
                    i += 1
                    soloIsos = New HashSet(Of String)(args(i).Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> ""), StringComparer.OrdinalIgnoreCase)
                ElseIf String.Equals(a, "--out", StringComparison.OrdinalIgnoreCase) AndAlso i + 1 < args.Count Then
                    i += 1
                    outPath = args(i)
                ElseIf idAsunto = 0 Then
                    ' A failed TryParse leaves idAsunto at 0, so the first argument that parses as
                    ' an integer becomes the project id.
                    Integer.TryParse(a, NumberStyles.Integer, CultureInfo.InvariantCulture, idAsunto)
                End If
            Next

            ' Toda la salida al log/consola se acumula aquí y se vuelca al final a consola y fichero.
            Dim log As New StringBuilder
            ' Each line is timestamped, appended to the buffer, appended to the `--out` file and
            ' echoed to the console as it happens. Failures on the file or console are swallowed.
            Dim Log_Linea As Action(Of String) = Sub(m As String)
                                                     Dim l = DateTime.Now.ToString("HH:mm:ss", CultureInfo.InvariantCulture) & "  " & m
                                                     log.AppendLine(l)
                                                     Try
                                                         If Not String.IsNullOrWhiteSpace(outPath) Then File.AppendAllText(outPath, l & Environment.NewLine, New UTF8Encoding(True))
                                                     Catch : End Try
                                                     Try : Console.WriteLine(l) : Catch : End Try
                                                 End Sub

            Dim entorno As String = If(pro, "Produccion", "Preproduccion")
            Dim etiqueta As String = If(pro, "PRO", "PRE")
            Dim puerto As Integer = If(pro, 23306, 41306)

            ' The early returns below exit before VolcarLog, so the output of those runs is only
            ' what Log_Linea has already written.
            Log_Linea("=== backfill-liberado (etapas 22-25) ===")
            Log_Linea("asunto=" & idAsunto.ToString(CultureInfo.InvariantCulture) & " modo=" & If(dryRun, "DRY-RUN", "APPLY") & " entorno=" & etiqueta & " (" & entorno & ") host=203.0.113.10 puerto=" & puerto.ToString(CultureInfo.InvariantCulture) & If(soloIsos IsNot Nothing, " solo_iso=" & String.Join(",", soloIsos), ""))
            If pro Then Log_Linea("*** ATENCIÓN: operando contra PRODUCCIÓN (PRO) ***")
            If idAsunto <= 0 Then
                Log_Linea("ERROR: idAsunto no válido.")
                Return
            End If

            ' --- Apertura: fija el entorno y abre la conexión sin la comprobación de heartbeat. -----
            Conexion.entorno = entorno
            Dim cn As New Conexion(entorno)
            Try
                Log_Linea("abriendo conexión " & etiqueta & " (resuelto=" & cn.ModoEntornoResuelto & ")...")
                cn.AbrirConexion(False)
                If Not cn.IsOpen() Then
                    Log_Linea("ERROR: no se pudo abrir conexión " & etiqueta & ". " & cn.UltimoFalloAbrirConexion)
                    Return
                End If
                Log_Linea("conexión " & etiqueta & " abierta (entorno resuelto=" & cn.ModoEntornoResuelto & ").")

                ' The Finally below always resumes auto-close, even when an error occurs or the
                ' method returns early.
                cn.SuspenderAutoCierreConexion()
                Log_Linea("auto-cierre por inactividad suspendido durante el backfill.")

                ' Una transacción por tanda: salvo en DRY-RUN, cada 80 iso se confirma y se abre otra.
                Dim tr As MySqlTransaction = cn.conexion.BeginTransaction
                Try
                    ' Mapa de etapas y lista de iso a procesar: las del flag o, si no se ha pasado
                    ' --solo-iso, todas las del asunto.
                    Dim cols = PorcentajeEndLiberacionConsultas.CargarCodEndsMarcajeAsunto(idAsunto)
                    Log_Linea("codEnds = " & cols.Count.ToString(CultureInfo.InvariantCulture))
                    Dim isos As List(Of String)
                    ' Isos loaded from the database come sorted by code. Isos from `--solo-iso`
                    ' follow the HashSet's enumeration order.
                    If soloIsos IsNot Nothing AndAlso soloIsos.Count > 0 Then isos = soloIsos.ToList() Else isos = CargarIsosAsunto(cn.conexion, tr, idAsunto)
                    Log_Linea("isometricos a procesar = " & isos.Count.ToString(CultureInfo.InvariantCulture))

                    Dim total As New SpoolLiberacionRecalc.ResultadoPersistencia
                    Dim MARCAJE_CHUNK As Integer = 80
                    Dim procIso As Integer = 0
                    ' Example: 200 isos give batches of 80, 80 and 40, and the progress lines read
                    ' 80/200, 160/200 and 200/200. With zero isos the loop never runs.
                    For off As Integer = 0 To isos.Count - 1 Step MARCAJE_CHUNK
                        Dim chunk As New HashSet(Of String)(isos.Skip(off).Take(MARCAJE_CHUNK), StringComparer.OrdinalIgnoreCase)

                        ' Uniones reales de la tanda (excluye eliminadas/anuladas) y su detalle; se
                        ' construye su índice maestro y se persiste sólo de sus iso.
                        Dim idUnions = CargarIdsUnionPorIsos(cn.conexion, tr, idAsunto, chunk)
                        ' A batch whose isos have no live unions, or whose detail comes back
                        ' empty, writes nothing but still counts toward progress and is still
                        ' committed.
                        If idUnions.Count > 0 Then
                            Dim dts = PorcentajeEndLiberacionConsultas.CargarDetalleMarcajeEndPorUniones(idAsunto, idUnions, "", "", "", 0, False, False, Nothing, True)
                            If dts IsNot Nothing AndAlso dts.Rows.Count > 0 Then
                                ' The index is built only from this batch's detail, and the batch
                                ' set is passed so that persistence is limited to these isos.
                                Dim rp = SpoolLiberacionRecalc.PersistirDesdeIndice(PorcentajeEndSpoolLiberacion.ConstruirIndiceDesdePivot(dts, cols, True, idAsunto), idAsunto, chunk, Nothing, cn.conexion, tr, "BACKFILL_LIB")
                                total.SegmentosProcesados += rp.SegmentosProcesados : total.TramosProcesados += rp.TramosProcesados
                                total.SegmentosOmitidos += rp.SegmentosOmitidos : total.Errores += rp.Errores
                            End If
                        End If
                        procIso += chunk.Count
                        ' Confirma las escrituras ya hechas para no acumularlas en una transacción enorme.
                        If Not dryRun Then tr.Commit() : tr = cn.conexion.BeginTransaction
                        Log_Linea("  chunk " & procIso.ToString(CultureInfo.InvariantCulture) & "/" & isos.Count.ToString(CultureInfo.InvariantCulture) & " · segmentos=" & total.SegmentosProcesados.ToString(CultureInfo.InvariantCulture) & " errores=" & total.Errores.ToString(CultureInfo.InvariantCulture))
                    Next

                    Log_Linea("segmentos_procesados=" & total.SegmentosProcesados.ToString(CultureInfo.InvariantCulture) & " tramos=" & total.TramosProcesados.ToString(CultureInfo.InvariantCulture) & " omitidos=" & total.SegmentosOmitidos.ToString(CultureInfo.InvariantCulture) & " errores=" & total.Errores.ToString(CultureInfo.InvariantCulture))

                    ' Volcado final de contexto: conteos por etapa (todo el asunto) y detalle por iso.
                    log.AppendLine("--- conteos por etapa (filas activas automáticas del asunto en esta transacción) ---")
                    ' The counts are read inside the current transaction. In DRY-RUN they
                    ' therefore include the writes that are about to be rolled back, which shows
                    ' what APPLY would leave.
                    VolcarConteosEtapa(cn.conexion, tr, idAsunto, log)
                    If soloIsos IsNot Nothing AndAlso soloIsos.Count > 0 Then
                        log.AppendLine("--- detalle por iso/spool (validación) ---")
                        VolcarDetalleIsos(cn.conexion, tr, idAsunto, soloIsos, log)
                    End If

                    If dryRun Then
                        tr.Rollback()
                        log.AppendLine("DRY-RUN [" & etiqueta & "/" & entorno & "]: rollback (no se ha escrito nada).")
                    Else
                        tr.Commit()
                        log.AppendLine("APPLY [" & etiqueta & "/" & entorno & "]: commit realizado.")
                    End If
                Catch exTx As Exception
                    ' The Rollback is wrapped in a Try because the transaction may already be
                    ' committed or unusable. Example: BeginTransaction fails after a batch commit
                    ' and tr still points at the committed one.
                    Try : tr.Rollback() : Catch : End Try
                    log.AppendLine("ERROR transacción: " & exTx.ToString())
                End Try
            Catch ex As Exception
                log.AppendLine("ERROR: " & ex.ToString())
            Finally
                Try : cn.ReanudarAutoCierreConexion() : Catch : End Try
                cn.CerrarConexion()
            End Try
            VolcarLog(log, outPath)
        End Sub

        ''' <summary>Códigos de isométrico del asunto que tienen alguna unión activa (no eliminada/anulada).</summary>
        Private Shared Function CargarIsosAsunto(cx As MySqlConnection, tr As MySqlTransaction, idAsunto As Integer) As List(Of String)
            Dim res As New List(Of String)
            Using cmd As New MySqlCommand("SELECT DISTINCT i.cod_isometrico " &
                                          "FROM gstpr_wm_isometricos i " &
                                          "INNER JOIN gstpr_wm_uniones u ON u.id_isometrico=i.id_isometrico AND u.f_eliminar IS NULL AND IFNULL(u.f_anular,0)=0 " &
                                          "WHERE i.f_eliminar IS NULL AND i.id_asunto=@a AND i.cod_isometrico IS NOT NULL AND TRIM(i.cod_isometrico)<>'' " &
                                          "ORDER BY i.cod_isometrico", cx)
                cmd.Transaction = tr
                ' The 300-second timeout applies to each command.
                cmd.CommandTimeout = 300
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ' Codes are trimmed here so that they match the trimmed values used for
                        ' `--solo-iso`.
                        res.Add(Convert.ToString(dr("cod_isometrico"), CultureInfo.InvariantCulture).Trim())
                    End While
                End Using
            End Using
            Return res
        End Function

        ''' <summary>Ids de unión reales (no eliminadas ni anuladas) de las iso dadas del asunto.</summary>
        Private Shared Function CargarIdsUnionPorIsos(cx As MySqlConnection, tr As MySqlTransaction, idAsunto As Integer, soloIsos As HashSet(Of String)) As List(Of Integer)
            Dim ids As New List(Of Integer)
            Dim valores As List(Of String) = soloIsos.ToList()
            ' One placeholder per iso is generated. Example: three isos give "@iso0,@iso1,@iso2",
            ' each bound below, so iso codes never enter the SQL text. The set must not be empty,
            ' because `IN ()` is not valid SQL. The batch loop only calls this with at least one
            ' iso.
            Dim listaIso As String = String.Join(",", valores.Select(Function(s, k) "@iso" & k.ToString(CultureInfo.InvariantCulture)))
            Using cmd As New MySqlCommand("SELECT u.id_union FROM gstpr_wm_uniones u " &
                                          "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico=u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto=@a " &
                                          "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular,0)=0 AND i.cod_isometrico IN (" & listaIso & ")", cx)
                cmd.Transaction = tr
                cmd.CommandTimeout = 300
                cmd.Parameters.AddWithValue("@a", idAsunto)
                For k As Integer = 0 To valores.Count - 1
                    cmd.Parameters.AddWithValue("@iso" & k.ToString(CultureInfo.InvariantCulture), valores(k))
                Next
                Using dr = cmd.ExecuteReader
                    While dr.Read
                        ids.Add(Convert.ToInt32(dr("id_union"), CultureInfo.InvariantCulture))
                    End While
                End Using
            End Using
            Return ids
        End Function

        ''' <summary>Conteo, por etapa 22–25, de las filas activas automáticas del asunto en esta transacción.</summary>
        Private Shared Sub VolcarConteosEtapa(cx As MySqlConnection, tr As MySqlTransaction, idAsunto As Integer, log As StringBuilder)
            ' Only rows with e_crear = 1000 and stages 22–25 are counted. The LEFT JOIN keeps rows
            ' with no stage name. DBNull converts to an empty string in the output.
            Using cs As New MySqlCommand("SELECT f.id_etapa_produccion, e.etapa_produccion, COUNT(*) AS filas, MIN(f.f_etapa) AS min_f, MAX(f.f_etapa) AS max_f FROM DodoM_tramos_fechas_datos f INNER JOIN gstpr_wm_tramos t ON t.id_tramo=f.id_tramo AND t.f_eliminar IS NULL INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico=t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto=@a LEFT JOIN DodoM_norravex_etapas_produccion e ON e.id_etapa_produccion=f.id_etapa_produccion WHERE f.f_eliminar IS NULL AND f.e_crear=@ec AND f.id_etapa_produccion IN (22,23,24,25) GROUP BY f.id_etapa_produccion, e.etapa_produccion ORDER BY f.id_etapa_produccion", cx)
                cs.Transaction = tr : cs.CommandTimeout = 300
                cs.Parameters.AddWithValue("@a", idAsunto) : cs.Parameters.AddWithValue("@ec", 1000)
                Using dr = cs.ExecuteReader
                    While dr.Read
                        log.AppendLine("  etapa " & Convert.ToString(dr("id_etapa_produccion"), CultureInfo.InvariantCulture) & " (" & Convert.ToString(dr("etapa_produccion"), CultureInfo.InvariantCulture) & "): " & Convert.ToString(dr("filas"), CultureInfo.InvariantCulture) & " filas · min=" & Convert.ToString(dr("min_f"), CultureInfo.InvariantCulture) & " max=" & Convert.ToString(dr("max_f"), CultureInfo.InvariantCulture))
                    End While
                End Using
            End Using
        End Sub

        ''' <summary>Detalle, por iso/tramo/etapa 22–25, de las filas activas tocadas por el backfill (validación).</summary>
        Private Shared Sub VolcarDetalleIsos(cx As MySqlConnection, tr As MySqlTransaction, idAsunto As Integer, soloIsos As HashSet(Of String), log As StringBuilder)
            Dim valores As List(Of String) = soloIsos.ToList()
            Dim listaIso As String = String.Join(",", valores.Select(Function(s, k) "@iso" & k.ToString(CultureInfo.InvariantCulture)))
            ' Same filters as VolcarConteosEtapa, limited to the given isos, with one row per iso,
            ' tramo and stage.
            Using cd As New MySqlCommand("SELECT i.cod_isometrico, t.cod_tramo, f.id_etapa_produccion, e.etapa_produccion, f.f_etapa FROM DodoM_tramos_fechas_datos f INNER JOIN gstpr_wm_tramos t ON t.id_tramo=f.id_tramo AND t.f_eliminar IS NULL INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico=t.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto=@a LEFT JOIN DodoM_norravex_etapas_produccion e ON e.id_etapa_produccion=f.id_etapa_produccion WHERE f.f_eliminar IS NULL AND f.e_crear=@ec AND f.id_etapa_produccion IN (22,23,24,25) AND i.cod_isometrico IN (" & listaIso & ") ORDER BY i.cod_isometrico, t.cod_tramo, f.id_etapa_produccion", cx)
                cd.Transaction = tr : cd.CommandTimeout = 300
                cd.Parameters.AddWithValue("@a", idAsunto) : cd.Parameters.AddWithValue("@ec", 1000)
                For k As Integer = 0 To valores.Count - 1
                    cd.Parameters.AddWithValue("@iso" & k.ToString(CultureInfo.InvariantCulture), valores(k))
                Next
                Using dr = cd.ExecuteReader
                    While dr.Read
                        log.AppendLine("  " & Convert.ToString(dr("cod_isometrico"), CultureInfo.InvariantCulture) & " / " & Convert.ToString(dr("cod_tramo"), CultureInfo.InvariantCulture) & " · etapa " & Convert.ToString(dr("id_etapa_produccion"), CultureInfo.InvariantCulture) & " (" & Convert.ToString(dr("etapa_produccion"), CultureInfo.InvariantCulture) & ") = " & Convert.ToString(dr("f_etapa"), CultureInfo.InvariantCulture))
                    End While
                End Using
            End Using
        End Sub

        ''' <summary>Vuelca el log acumulado a consola y al fichero <c>--out</c>.</summary>
        Private Shared Sub VolcarLog(log As StringBuilder, outPath As String)
            Try : Console.WriteLine(log.ToString()) : Catch : End Try
            Try
                ' WriteAllText replaces the file. The per-line appends made during the run are
                ' overwritten by the complete buffer, which also holds the lines added without
                ' Log_Linea. The console therefore receives the timed lines twice: once as they
                ' happen and once here.
                If Not String.IsNullOrWhiteSpace(outPath) Then File.WriteAllText(outPath, log.ToString(), New UTF8Encoding(True))
            Catch : End Try
        End Sub
    End Class
End Namespace
