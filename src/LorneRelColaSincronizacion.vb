' Rebuilds the upload queue table DodoM_lornerel_cola_subida for one asunto against the most
' recently imported WDUMP file. PrepararReportsWdump builds tmp_ep_rep, one row per union, and
' PrepararPoblacion joins it to the produced unions to build tmp_ep_pob, which gives each (union,
' informe, END) a computed state. The later steps then close, drop, reclassify, reassign, insert
' and refresh queue rows by joining to tmp_ep_pob, so they must run in the order Sincronizar calls
' them. Each step adds its row count to one Resultado, and the run ends by dropping both temporary
' tables.
Imports MySqlConnector

Public NotInheritable Class LorneRelColaSincronizacion

    ''' <summary>
    ''' Every command in this class gets this timeout in seconds, so one statement may run for up to
    ''' ten minutes before the driver gives up.
    ''' </summary>
    Private Const TimeoutSeg As Integer = 600

#Region "Constantes de negocio"

    ' Corte de f_crear: las filas creadas antes se asignan al empleado de la cola previa al corte.
    Friend Const SqlLiteralCorteRiFCrear As String = "'2026-07-20 00:00:00'"
    ''' <summary>
    ''' ReasignarPreviasAlCorte writes this value into e_crear of existing queue rows whose
    ''' population row has previo_corte = 1.
    ''' </summary>
    Friend Const EmpleadoColaPrevioCorte As Integer = 5647

    ' Estados de DodoM_lornerel_cola_subida.
    Friend Const EstadoPendiente As String = "PENDIENTE"
    ''' <summary>
    ''' The SQL statements below spell these state values as literals. Renaming a constant here
    ''' changes the parameters passed to them but not the text inside the SQL strings.
    ''' </summary>
    Friend Const EstadoAutorizado As String = "AUTORIZADO"
    Friend Const EstadoEnProceso As String = "EN_PROCESO"
    Friend Const EstadoSubido As String = "SUBIDO"
    Friend Const EstadoError As String = "ERROR"
    Friend Const EstadoSinLorneRel As String = "SIN_LORNEREL"
    Friend Const EstadoNombreDistinto As String = "NOMBRE_DISTINTO"
    Friend Const EstadoNoSeleccionado As String = "NO_SELECCIONADO"
    ''' <summary>
    ''' Rows in this state are kept out of ActualizarPayloadSinCambioEstado and
    ''' ActualizarValorLorneRel. AnularSobrescriturasSinDestino cancels authorised overwrites whose
    ''' queue row has left this state.
    ''' </summary>
    Friend Const EstadoSobrescribir As String = "SOBRESCRIBIR"

    ' Textos fijos que se escriben en resultado_subida.
    Private Const TextoCierreWdump As String = "Ya registrado en LorneRel segun WDUMP"
    ''' <summary>
    ''' This text is written both when a row is reclassified or inserted as NO_SELECCIONADO and when
    ''' an AUTORIZADO row is demoted, so every route into that state leaves the same message.
    ''' </summary>
    Friend Const TextoNoSeleccionado As String =
        "LorneRel no tiene este ensayo ni seleccionado ni en un batch para esta unión: la celda está deshabilitada y no la escribe nadie"

    ' Estados de control: requieren revisión del usuario.
    Friend Shared ReadOnly EstadosControl() As String = {
        EstadoSinLorneRel, EstadoNombreDistinto, EstadoNoSeleccionado}

#End Region

    ''' <summary>
    ''' The private constructor and shared members mean the class is only used through its shared
    ''' functions.
    ''' </summary>
    Private Sub New()
    End Sub

    Friend Shared Function EsEstadoControl(estado As String) As Boolean
        ' A null state becomes an empty string and then fails every comparison, so
        ' EsEstadoControl(Nothing) returns False.
        Dim valor As String = If(estado, "").Trim()
        ' The comparison ignores case and the trim removes surrounding spaces, so " sin_lornerel "
        ' returns True while "PENDIENTE" returns False.
        Return EstadosControl.Any(Function(c) String.Equals(valor, c, StringComparison.OrdinalIgnoreCase))
    End Function

#Region "API pública"

    ''' <summary>Abre una conexión propia, ejecuta el recorrido y la cierra. Si ya hay una
    ''' conexión abierta, use la otra sobrecarga.</summary>
    Public Shared Function Sincronizar(idAsunto As Integer, eAuditoria As Integer) As Resultado
        ' cnx is declared outside the Try so that the Finally block can still see it. It stays
        ' Nothing if the constructor throws.
        Dim cnx As Conexion = Nothing
        Try
            cnx = New Conexion(Nothing)
            ' The temporary tables exist only in the MySQL session that created them, so every
            ' step must run on this same open connection. The matching resume call in Finally
            ' undoes this suspension even when the run throws.
            cnx.SuspenderAutoCierreConexion()
            If Not cnx.IsOpen() Then
                cnx.AbrirConexion(False)
            End If
            ' This check runs after the open attempt. If the connection is still missing or
            ' closed, the message carries the last recorded open failure, or a generic hint when
            ' that failure is blank.
            If cnx.conexion Is Nothing OrElse Not cnx.IsOpen() Then
                Throw New InvalidOperationException("Sin conexión a BD. " &
                        If(String.IsNullOrWhiteSpace(cnx.UltimoFalloAbrirConexion), "Compruebe el entorno.", cnx.UltimoFalloAbrirConexion))
            End If
            ' The Return value is computed before the Finally block runs, so the caller receives
            ' the Resultado even though the connection is closed right afterwards.
            Return Sincronizar(cnx, idAsunto, eAuditoria)
        Finally
            ' The Finally block runs for both success and exceptions. It restores automatic
            ' closing before it closes the connection explicitly.
            If cnx IsNot Nothing Then
                cnx.ReanudarAutoCierreConexion()
                cnx.CerrarConexion()
            End If
        End Try
    End Function

    ''' <summary>Recorrido completo sobre una conexión ya abierta.</summary>
    Public Shared Function Sincronizar(cnx As Conexion, idAsunto As Integer, eAuditoria As Integer) As Resultado
        ' Both the wrapper and its inner connection object are needed, because every MySqlCommand
        ' below is built on cnx.conexion.
        If cnx Is Nothing OrElse cnx.conexion Is Nothing Then Throw New ArgumentNullException(NameOf(cnx))

        ' Each step adds its own row counts to this one object. Steps that only refresh data add
        ' nothing to it.
        Dim res As New Resultado()

        ' 1) Reports del último fichero WDUMP importado, una fila por unión.
        res.IdFicheroWdump = PrepararReportsWdump(cnx, idAsunto)

        ' 2) Población en vivo con el WDUMP en contexto -> tmp_ep_pob.
        PrepararPoblacion(cnx, idAsunto)

        ' 3) Las que WDUMP ya registra se cierran como "Ya registrado en LorneRel segun WDUMP".
        res.CerradasPorWdump = CerrarYaSubidas(cnx, idAsunto, res.IdFicheroWdump)

        ' 4) Las ya subidas salen de la población; las filas vivas que no están en ella se dan de baja.
        ExcluirYaSubidosDePoblacion(cnx)
        ' This step must follow the exclusion step. Otherwise a population entry that is already
        ' YA_SUBIDO would keep a matching live row from being dropped.
        res.DadasDeBaja = DarDeBajaFueraDePoblacion(cnx, idAsunto, eAuditoria)

        ' 5) Las filas pendientes o de control que siguen en población toman el estado que dicta la población.
        ReclasificarVivas(cnx, idAsunto, res)

        ' 6) Las previas al corte se asignan al empleado de la cola previa al corte.
        res.ReasignadasPrevias = ReasignarPreviasAlCorte(cnx, idAsunto)

        ' 7) Filas de la población que aún no están en la cola: se insertan en su estado
        '    (solo las posteriores al corte).
        InsertarNuevas(cnx, idAsunto, res)

        ' 8) Informe y fecha que LorneRel tiene para cada fila.
        ActualizarValorLorneRel(cnx, idAsunto)

        ' 9) Sobrescrituras autorizadas cuya fila ya no está en SOBRESCRIBIR se anulan.
        AnularSobrescriturasSinDestino(cnx, idAsunto)

        ' The temporary tables are dropped here only when every step has succeeded. If a run fails
        ' midway, the next run still works, because both build steps start with DROP TEMPORARY
        ' TABLE IF EXISTS.
        LimpiarTemporales(cnx)

        Return res
    End Function

#End Region

#Region "Pasos SQL"

    ''' <summary>Normaliza un código de informe: mayúsculas, sin espacios, puntos, guiones
    ''' ni barras bajas.</summary>
    Private Shared Function SqlNormCodInforme(exprSql As String) As String
        ' The expression puts the value in latin1, trims it, uppercases it and removes spaces,
        ' dots, hyphens and underscores. For example, " rt-01.a_b " becomes "RT01AB". It returns
        ' SQL text and runs nothing itself.
        Return "REPLACE(REPLACE(REPLACE(REPLACE(UPPER(TRIM(CONVERT(" & exprSql & " USING latin1))),' ',''),'.',''),'-',''),'_','')"
    End Function

    ''' <summary>Concordancia de nombre tolerante: iguales, o uno contenido en el otro si
    ''' tiene al menos 6 caracteres.</summary>
    Private Shared Function SqlInformesEquivalentes(normA As String, normB As String) As String
        ' Equal normalised names always match. Containment counts only when the contained name has
        ' at least 6 characters, so "RT0123" matches "RT0123REV1" but "RT01" does not match
        ' "RT01X". A NULL on either side makes every branch NULL, and the caller's IF then yields
        ' 0.
        Return "((" & normA & ") = (" & normB & ")" &
               " OR (CHAR_LENGTH(" & normA & ") >= 6 AND (" & normB & ") LIKE CONCAT('%', (" & normA & "), '%'))" &
               " OR (CHAR_LENGTH(" & normB & ") >= 6 AND (" & normA & ") LIKE CONCAT('%', (" & normB & "), '%')))"
    End Function

    ''' <summary>Id del último fichero WDUMP importado del asunto (0 si no hay ninguno).</summary>
    Public Shared Function UltimoIdFicheroWdump(cnx As Conexion, idAsunto As Integer) As Long
        ' The highest id_fichero_csv among the asunto's WDUMP imports is taken as the latest file.
        ' IFNULL turns "no file" into 0 instead of NULL.
        Using cmd As New MySqlCommand(
            "SELECT IFNULL(MAX(f.id_fichero_csv), 0) " &
            "FROM dodoM_import_ficheros f " &
            "INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero " &
            "WHERE f.id_asunto = @a AND tf.cod_tipo_fichero = 'WDUMP'", cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            ' ExecuteScalar always returns a number here because of the IFNULL, so the conversion
            ' does not receive DBNull.
            Return Convert.ToInt64(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>Una fila por unión con los reports, fechas y selección presentes en el
    ''' último fichero WDUMP importado. Si no hay ningún fichero importado, la tabla queda
    ''' vacía.</summary>
    Private Shared Function PrepararReportsWdump(cnx As Conexion, idAsunto As Integer) As Long
        ' Both branches below produce a tmp_ep_rep with the same column names. This lets
        ' PrepararPoblacion LEFT JOIN it without knowing whether a WDUMP file exists.
        Dim idFichero As Long = UltimoIdFicheroWdump(cnx, idAsunto)

        ' The drop comes first because a temporary table left over from a failed run on the same
        ' session would make the CREATE fail.
        Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ep_rep")
        Dim sql As String
        ' Each flag column is the MAX of a per-CSV-row boolean, so it is 1 if any CSV row for the
        ' union has a non-blank value. The text columns keep the greatest non-blank value. The _ok
        ' columns are 1 when any row has a selected date or a batch number. There are no _ok
        ' columns for UT or PWHT.
        If idFichero > 0 Then
            sql =
                "
CREATE TEMPORARY TABLE tmp_ep_rep (PRIMARY KEY (id_union)) ENGINE=InnoDB AS
SELECT ids.id_union,
  MAX(TRIM(IFNULL(CONVERT(c.FN_Report USING latin1),''))   <> '') AS fn_rep,
  MAX(TRIM(IFNULL(CONVERT(c.MT_Report USING latin1),''))   <> '') AS mt_rep,
  MAX(TRIM(IFNULL(CONVERT(c.RT_Report USING latin1),''))   <> '') AS rt_rep,
  MAX(TRIM(IFNULL(CONVERT(c.HT_Report USING latin1),''))   <> '') AS ht_rep,
  MAX(TRIM(IFNULL(CONVERT(c.PMI_Report USING latin1),''))  <> '') AS pmi_rep,
  MAX(TRIM(IFNULL(CONVERT(c.UT_Report USING latin1),''))   <> '') AS ut_rep,
  MAX(TRIM(IFNULL(CONVERT(c.PT_Report USING latin1),''))   <> '') AS pt_rep,
  MAX(TRIM(IFNULL(CONVERT(c.PWHT_Report USING latin1),'')) <> '') AS pwht_rep,
  MAX(NULLIF(TRIM(CONVERT(c.FN_Report USING latin1)), ''))   AS fn_report,
  MAX(NULLIF(TRIM(CONVERT(c.MT_Report USING latin1)), ''))   AS mt_report,
  MAX(NULLIF(TRIM(CONVERT(c.RT_Report USING latin1)), ''))   AS rt_report,
  MAX(NULLIF(TRIM(CONVERT(c.HT_Report USING latin1)), ''))   AS ht_report,
  MAX(NULLIF(TRIM(CONVERT(c.PMI_Report USING latin1)), ''))  AS pmi_report,
  MAX(NULLIF(TRIM(CONVERT(c.UT_Report USING latin1)), ''))   AS ut_report,
  MAX(NULLIF(TRIM(CONVERT(c.PT_Report USING latin1)), ''))   AS pt_report,
  MAX(NULLIF(TRIM(CONVERT(c.PWHT_Report USING latin1)), '')) AS pwht_report,
  MAX(NULLIF(TRIM(CONVERT(c.FN_Date USING latin1)), ''))   AS fn_fecha,
  MAX(NULLIF(TRIM(CONVERT(c.MT_Date USING latin1)), ''))   AS mt_fecha,
  MAX(NULLIF(TRIM(CONVERT(c.RT_Date USING latin1)), ''))   AS rt_fecha,
  MAX(NULLIF(TRIM(CONVERT(c.HT_Date USING latin1)), ''))   AS ht_fecha,
  MAX(NULLIF(TRIM(CONVERT(c.PMI_Date USING latin1)), ''))  AS pmi_fecha,
  MAX(NULLIF(TRIM(CONVERT(c.UT_Date USING latin1)), ''))   AS ut_fecha,
  MAX(NULLIF(TRIM(CONVERT(c.PT_Date USING latin1)), ''))   AS pt_fecha,
  MAX(NULLIF(TRIM(CONVERT(c.PWHT_Date USING latin1)), '')) AS pwht_fecha,
  MAX(NULLIF(TRIM(CONVERT(c.FN_Selected_Date USING latin1)), '') IS NOT NULL
      OR NULLIF(TRIM(CONVERT(c.FN_Batch_No USING latin1)), '') IS NOT NULL) AS fn_ok,
  MAX(NULLIF(TRIM(CONVERT(c.MT_Selected_Date USING latin1)), '') IS NOT NULL
      OR NULLIF(TRIM(CONVERT(c.MT_Batch_No USING latin1)), '') IS NOT NULL) AS mt_ok,
  MAX(NULLIF(TRIM(CONVERT(c.RT_Selected_Date USING latin1)), '') IS NOT NULL
      OR NULLIF(TRIM(CONVERT(c.RT_Batch_No USING latin1)), '') IS NOT NULL) AS rt_ok,
  MAX(NULLIF(TRIM(CONVERT(c.HT_Selected_Date USING latin1)), '') IS NOT NULL
      OR NULLIF(TRIM(CONVERT(c.HT_Batch_No USING latin1)), '') IS NOT NULL) AS ht_ok,
  MAX(NULLIF(TRIM(CONVERT(c.PMI_Selected_Date USING latin1)), '') IS NOT NULL
      OR NULLIF(TRIM(CONVERT(c.PMI_Batch_No USING latin1)), '') IS NOT NULL) AS pmi_ok,
  MAX(NULLIF(TRIM(CONVERT(c.PT_Selected_Date USING latin1)), '') IS NOT NULL
      OR NULLIF(TRIM(CONVERT(c.PT_Batch_No USING latin1)), '') IS NOT NULL) AS pt_ok
FROM DodoM_import_pm25_005_wdump_csv c
INNER JOIN DodoM_import_pm25_005_wdump_ids ids ON ids.id_desglose_csv = c.id_desglose_csv
WHERE c.id_fichero = @f AND ids.id_union IS NOT NULL
GROUP BY ids.id_union"
        Else
            ' With no file, the table is created empty and has the same columns and defaults, so
            ' the later LEFT JOIN simply finds no match for any union.
            sql =
                "
CREATE TEMPORARY TABLE tmp_ep_rep (
  id_union INT UNSIGNED NOT NULL PRIMARY KEY,
  fn_rep TINYINT NOT NULL DEFAULT 0, mt_rep TINYINT NOT NULL DEFAULT 0,
  rt_rep TINYINT NOT NULL DEFAULT 0, ht_rep TINYINT NOT NULL DEFAULT 0,
  pmi_rep TINYINT NOT NULL DEFAULT 0, ut_rep TINYINT NOT NULL DEFAULT 0,
  pt_rep TINYINT NOT NULL DEFAULT 0, pwht_rep TINYINT NOT NULL DEFAULT 0,
  fn_report VARCHAR(120) NULL, mt_report VARCHAR(120) NULL,
  rt_report VARCHAR(120) NULL, ht_report VARCHAR(120) NULL,
  pmi_report VARCHAR(120) NULL, ut_report VARCHAR(120) NULL,
  pt_report VARCHAR(120) NULL, pwht_report VARCHAR(120) NULL,
  fn_fecha VARCHAR(40) NULL, mt_fecha VARCHAR(40) NULL,
  rt_fecha VARCHAR(40) NULL, ht_fecha VARCHAR(40) NULL,
  pmi_fecha VARCHAR(40) NULL, ut_fecha VARCHAR(40) NULL,
  pt_fecha VARCHAR(40) NULL, pwht_fecha VARCHAR(40) NULL,
  fn_ok TINYINT NOT NULL DEFAULT 0, mt_ok TINYINT NOT NULL DEFAULT 0,
  rt_ok TINYINT NOT NULL DEFAULT 0, ht_ok TINYINT NOT NULL DEFAULT 0,
  pmi_ok TINYINT NOT NULL DEFAULT 0, pt_ok TINYINT NOT NULL DEFAULT 0
) ENGINE=InnoDB"
        End If

        ' Only the file branch references @f, so the parameter is added just in that case.
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            If idFichero > 0 Then cmd.Parameters.AddWithValue("@f", idFichero)
            cmd.ExecuteNonQuery()
        End Using

        ' This id is returned as well, so the caller can mention it in the closing text and in the
        ' Resultado summary.
        Return idFichero
    End Function

    ''' <summary>Expresiones por END sobre tmp_ep_rep: tiene report, admite escritura
    ''' (seleccionado o en batch; el resto de END siempre), informe y fecha que tiene
    ''' LorneRel, y concordancia del nombre con inf.cod_end_informe.</summary>
    Private Shared Function CaseTieneReport() As String
        ' MIN is needed because the population query groups by union, informe and END. Every
        ' joined row in a group must have the report for the result to be 1. Any END code not
        ' listed yields 0, meaning no report.
        Return "MIN(CASE en.cod_end " &
               " WHEN 'Ferrita'  THEN IFNULL(w.fn_rep, 0) " &
               " WHEN 'PM'       THEN IFNULL(w.mt_rep, 0) " &
               " WHEN 'Rx'       THEN IFNULL(w.rt_rep, 0) " &
               " WHEN 'Durezas'  THEN IFNULL(w.ht_rep, 0) " &
               " WHEN 'PMI'      THEN IFNULL(w.pmi_rep, 0) " &
               " WHEN 'UT'       THEN IFNULL(w.ut_rep, 0) " &
               " WHEN 'LP_Final' THEN IFNULL(w.pt_rep, 0) " &
               " WHEN 'PWHT'     THEN IFNULL(w.pwht_rep, 0) " &
               " ELSE 0 END)"
    End Function

    ''' <summary>
    ''' The default here is 1, unlike the report flag. UT, PWHT and any unlisted END are always
    ''' writable, so they can never become NO_SELECCIONADO.
    ''' </summary>
    Private Shared Function CaseAdmiteEscritura() As String
        Return "MIN(CASE en.cod_end " &
               " WHEN 'Ferrita'  THEN IFNULL(w.fn_ok, 0) " &
               " WHEN 'PM'       THEN IFNULL(w.mt_ok, 0) " &
               " WHEN 'Rx'       THEN IFNULL(w.rt_ok, 0) " &
               " WHEN 'Durezas'  THEN IFNULL(w.ht_ok, 0) " &
               " WHEN 'PMI'      THEN IFNULL(w.pmi_ok, 0) " &
               " WHEN 'LP_Final' THEN IFNULL(w.pt_ok, 0) " &
               " ELSE 1 END)"
    End Function

    ''' <summary>
    ''' MAX is used only to collapse the group into one value. It returns NULL for an unlisted END
    ''' or when the WDUMP has no report for that column.
    ''' </summary>
    Private Shared Function CaseRepLorneRel() As String
        Return "MAX(CASE en.cod_end " &
               " WHEN 'Ferrita'  THEN w.fn_report " &
               " WHEN 'PM'       THEN w.mt_report " &
               " WHEN 'Rx'       THEN w.rt_report " &
               " WHEN 'Durezas'  THEN w.ht_report " &
               " WHEN 'PMI'      THEN w.pmi_report " &
               " WHEN 'UT'       THEN w.ut_report " &
               " WHEN 'LP_Final' THEN w.pt_report " &
               " WHEN 'PWHT'     THEN w.pwht_report " &
               " ELSE NULL END)"
    End Function

    ''' <summary>
    ''' This works like CaseRepLorneRel but picks the date column for the same END. The date stays
    ''' the raw trimmed text from the CSV, so no date parsing happens here.
    ''' </summary>
    Private Shared Function CaseFechaLorneRel() As String
        Return "MAX(CASE en.cod_end " &
               " WHEN 'Ferrita'  THEN w.fn_fecha " &
               " WHEN 'PM'       THEN w.mt_fecha " &
               " WHEN 'Rx'       THEN w.rt_fecha " &
               " WHEN 'Durezas'  THEN w.ht_fecha " &
               " WHEN 'PMI'      THEN w.pmi_fecha " &
               " WHEN 'UT'       THEN w.ut_fecha " &
               " WHEN 'LP_Final' THEN w.pt_fecha " &
               " WHEN 'PWHT'     THEN w.pwht_fecha " &
               " ELSE NULL END)"
    End Function

    ''' <summary>
    ''' The result is 0 whenever there is no report, so a 1 always means the report exists and its
    ''' name matches. PrepararPoblacion relies on this only after it has checked tiene_report.
    ''' </summary>
    Private Shared Function CaseNombreOk() As String
        ' The informe code of the queue row is normalised once. The same SQL fragment is then
        ' embedded in every branch below.
        Dim normInforme As String = SqlNormCodInforme("inf.cod_end_informe")
        ' For example, with inf.cod_end_informe "RT-0123" and w.rt_report "rt0123", both normalise
        ' to "RT0123", so an Rx row gets nombre_ok = 1.
        Return "MIN(CASE en.cod_end " &
               " WHEN 'Ferrita'  THEN IF(IFNULL(w.fn_rep,0)=0, 0, IF(" & SqlInformesEquivalentes(normInforme, SqlNormCodInforme("w.fn_report")) & ",1,0)) " &
               " WHEN 'PM'       THEN IF(IFNULL(w.mt_rep,0)=0, 0, IF(" & SqlInformesEquivalentes(normInforme, SqlNormCodInforme("w.mt_report")) & ",1,0)) " &
               " WHEN 'Rx'       THEN IF(IFNULL(w.rt_rep,0)=0, 0, IF(" & SqlInformesEquivalentes(normInforme, SqlNormCodInforme("w.rt_report")) & ",1,0)) " &
               " WHEN 'Durezas'  THEN IF(IFNULL(w.ht_rep,0)=0, 0, IF(" & SqlInformesEquivalentes(normInforme, SqlNormCodInforme("w.ht_report")) & ",1,0)) " &
               " WHEN 'PMI'      THEN IF(IFNULL(w.pmi_rep,0)=0, 0, IF(" & SqlInformesEquivalentes(normInforme, SqlNormCodInforme("w.pmi_report")) & ",1,0)) " &
               " WHEN 'UT'       THEN IF(IFNULL(w.ut_rep,0)=0, 0, IF(" & SqlInformesEquivalentes(normInforme, SqlNormCodInforme("w.ut_report")) & ",1,0)) " &
               " WHEN 'LP_Final' THEN IF(IFNULL(w.pt_rep,0)=0, 0, IF(" & SqlInformesEquivalentes(normInforme, SqlNormCodInforme("w.pt_report")) & ",1,0)) " &
               " WHEN 'PWHT'     THEN IF(IFNULL(w.pwht_rep,0)=0, 0, IF(" & SqlInformesEquivalentes(normInforme, SqlNormCodInforme("w.pwht_report")) & ",1,0)) " &
               " ELSE 0 END)"
    End Function

    ''' <summary>Población en vivo: una fila por (unión, informe, END) producida, con su
    ''' estado calculado frente al último WDUMP.</summary>
    Private Shared Sub PrepararPoblacion(cnx As Conexion, idAsunto As Integer)
        ' The population table is rebuilt from scratch on every run, so rows that are no longer
        ' produced simply vanish from it.
        Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ep_pob")

        ' These two SQL fragments come from LorneRel_ColaSubidaForm, so the queue screen and this
        ' routine share the same definitions of informe date and produced union. They use the
        ' aliases inf, p and bg declared in the query below.
        Dim sqlFechaInforme As String = LorneRel_ColaSubidaForm.SqlExprFechaInformeCar91("inf.id_end_informe")
        ' The fragment is evaluated per group in the inner SELECT. The outer WHERE keeps only
        ' groups where it equals 1.
        Dim sqlProducida As String = LorneRel_ColaSubidaForm.SqlExprUnionProducida("p", "bg")

        ' The order of the CASE decides the state. A report that is present wins over every other
        ' test, so a union with a matching report is YA_SUBIDO and one with a different report is
        ' NOMBRE_DISTINTO, even if LorneRel has not selected it. Only unions with no report at all
        ' fall through to SIN_LORNEREL, then NO_SELECCIONADO, and last PENDIENTE.
        Dim sql As String =
            "
CREATE TEMPORARY TABLE tmp_ep_pob (
  PRIMARY KEY (id_union, id_informe, id_end), KEY ix_estado (estado)
) ENGINE=InnoDB AS
SELECT z.*,
  CASE WHEN z.tiene_report = 1 AND z.nombre_ok = 1 THEN 'YA_SUBIDO'
       WHEN z.tiene_report = 1 THEN 'NOMBRE_DISTINTO'
       WHEN z.en_wdump = 0 THEN 'SIN_LORNEREL'
       WHEN z.admite_escritura = 0 THEN 'NO_SELECCIONADO'
       ELSE 'PENDIENTE' END AS estado
FROM (
  SELECT
    u.id_union,
    inf.id_end_informe AS id_informe,
    en.id_end,
    CONVERT(u.cod_union USING latin1) AS cod_union,
    IFNULL(CONVERT(t.cod_tramo USING latin1), '') AS cod_tramo,
    CONVERT(i.cod_isometrico USING latin1) AS cod_isometrico,
    CONVERT(en.cod_end USING latin1) AS cod_end,
    MAX((SELECT CONVERT(bh.batch_no_ep USING latin1)
           FROM DodoM_porcentaje_end_batch_union bu
           INNER JOIN DodoM_porcentaje_end_batch bh ON bh.id_batch = bu.id_batch
             AND bh.f_eliminar IS NULL AND bh.id_asunto = @a AND bh.id_end = rq.id_end
           WHERE bu.id_union = u.id_union
           ORDER BY bh.id_batch DESC LIMIT 1)) AS cod_batch,
    CONVERT(inf.cod_end_informe USING latin1) AS cod_informe,
    " & sqlFechaInforme & " AS fecha_informe,
    MAX(ri.e_crear) AS e_crear,
    IF(MAX(ri.f_crear) < " & SqlLiteralCorteRiFCrear & ", 1, 0) AS previo_corte,
    " & sqlProducida & " AS producida,
    MAX(IF(w.id_union IS NULL, 0, 1)) AS en_wdump,
    " & CaseAdmiteEscritura() & " AS admite_escritura,
    " & CaseTieneReport() & " AS tiene_report,
    " & CaseNombreOk() & " AS nombre_ok,
    " & CaseRepLorneRel() & " AS rep_lornerel,
    " & CaseFechaLorneRel() & " AS fecha_lornerel
  FROM gstpr_wm_isometricos i
  INNER JOIN gstpr_wm_uniones u ON u.id_isometrico = i.id_isometrico
    AND u.f_eliminar IS NULL AND u.f_anular IS NULL
  INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_union = u.id_union AND rq.f_eliminar IS NULL
  INNER JOIN gstpr_wm_end en ON en.id_end = rq.id_end AND en.f_eliminar IS NULL
  INNER JOIN DodoM_lornerel_end_mapeo ep_m ON ep_m.id_end = en.id_end
    AND ep_m.f_eliminar IS NULL AND ep_m.flg_subible = 1
  INNER JOIN gstpr_wm_end_requeridos_r_i ri ON ri.id_end_requerido = rq.id_end_requerido
    AND ri.f_eliminar IS NULL AND ri.id_end_informe IS NOT NULL
  INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales bg
    ON bg.id_union = u.id_union AND bg.f_eliminar IS NULL
  LEFT JOIN tmp_ep_rep w ON w.id_union = u.id_union
  WHERE i.id_asunto = @a AND i.f_eliminar IS NULL
    AND NOT (IFNULL(rq.liberado, 0) = 0 AND EXISTS (
        SELECT 1 FROM gstpr_wm_end_sectores sc_e
        WHERE sc_e.id_end_requerido = rq.id_end_requerido AND sc_e.f_eliminar IS NULL
          AND sc_e.id_end_requerido_r_i IS NOT NULL AND sc_e.resultado <> 1))
  GROUP BY u.id_union, inf.id_end_informe, en.id_end
) z
WHERE z.producida = 1"

        ' A single parameter @a serves both the outer WHERE and the correlated batch subquery.
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Cierra como SUBIDO las filas de la cola que el WDUMP ya registra con el
    ''' mismo informe, salvo las que están en proceso o ya subidas.</summary>
    Private Shared Function CerrarYaSubidas(cnx As Conexion, idAsunto As Integer, idFicheroWdump As Long) As Integer
        ' When a file exists, its id is appended to the fixed closing text, for example "... segun
        ' WDUMP (fichero 42)". With no file, the text stays bare.
        Dim txt As String = TextoCierreWdump &
            If(idFicheroWdump > 0, " (fichero " & idFicheroWdump.ToString(Globalization.CultureInfo.InvariantCulture) & ")", "")

        ' EN_PROCESO and SUBIDO rows are not in the state list, so a running upload is never
        ' overwritten. IFNULL keeps an upload date that is already there and sets NOW() only where
        ' it is missing.
        Dim sql As String =
            "UPDATE DodoM_lornerel_cola_subida c
INNER JOIN tmp_ep_pob q ON q.id_union = c.id_union AND q.id_informe = c.id_informe AND q.id_end = c.id_end
SET c.estado = 'SUBIDO', c.f_subida = IFNULL(c.f_subida, NOW()), c.resultado_subida = @txt
WHERE c.id_asunto = @a AND c.f_eliminar IS NULL
  AND q.estado = 'YA_SUBIDO'
  AND c.estado IN ('PENDIENTE','AUTORIZADO','ERROR','SIN_LORNEREL','NOMBRE_DISTINTO','NO_SELECCIONADO','SOBRESCRIBIR')"

        ' The return value is the number of rows MySQL reports as affected, and it becomes
        ' CerradasPorWdump.
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@txt", txt)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Private Shared Sub ExcluirYaSubidosDePoblacion(cnx As Conexion)
        ' This must run after CerrarYaSubidas, which needs these rows to find the queue rows to
        ' close. Once they are removed, the later updates and inserts no longer touch finished
        ' rows.
        Ejecutar(cnx, "DELETE FROM tmp_ep_pob WHERE estado = 'YA_SUBIDO'")
    End Sub

    ''' <summary>Da de baja las filas vivas que ya no están en la población.</summary>
    Private Shared Function DarDeBajaFueraDePoblacion(cnx As Conexion, idAsunto As Integer, eAuditoria As Integer) As Integer
        ' The LEFT JOIN combined with q.id_union IS NULL selects live queue rows that have no
        ' population match. The rows are soft-deleted with a millisecond timestamp. SUBIDO and
        ' EN_PROCESO rows are never dropped.
        Dim sql As String =
            "UPDATE DodoM_lornerel_cola_subida c
LEFT JOIN tmp_ep_pob q ON q.id_union = c.id_union AND q.id_informe = c.id_informe AND q.id_end = c.id_end
SET c.f_eliminar = NOW(3), c.e_eliminar = @e
WHERE c.id_asunto = @a AND c.f_eliminar IS NULL
  AND q.id_union IS NULL
  AND c.estado IN ('PENDIENTE','AUTORIZADO','SIN_LORNEREL','NOMBRE_DISTINTO','NO_SELECCIONADO','SOBRESCRIBIR','ERROR')"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            ' An eAuditoria of 0 or less is stored as NULL in e_eliminar instead of as a number.
            cmd.Parameters.AddWithValue("@e", If(eAuditoria > 0, CObj(eAuditoria), DBNull.Value))
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Las filas pendientes o de control que siguen en población toman el estado
    ''' que dicta la población; las autorizadas que dejan de estar seleccionadas vuelven a
    ''' control.</summary>
    Private Shared Sub ReclasificarVivas(cnx As Conexion, idAsunto As Integer, res As Resultado)
        ' The same list filters both sides, so only moves between PENDIENTE and the control states
        ' are made here. AUTORIZADO, ERROR and SOBRESCRIBIR rows keep their state in this step.
        Dim controlIn As String = "'PENDIENTE','SIN_LORNEREL','NOMBRE_DISTINTO','NO_SELECCIONADO'"
        ' One statement serves all four target states through @destino. Each run moves only rows
        ' whose population state equals that target and differs from their current state, so the
        ' order of the four calls does not change which rows move.
        Dim sql As String =
            "UPDATE DodoM_lornerel_cola_subida c
INNER JOIN tmp_ep_pob q ON q.id_union = c.id_union AND q.id_informe = c.id_informe AND q.id_end = c.id_end
SET c.estado = q.estado,
    c.id_end = q.id_end,
    c.cod_end = q.cod_end,
    c.cod_batch = q.cod_batch,
    c.cod_informe = q.cod_informe,
    c.fecha_informe = q.fecha_informe,
    c.rep_lornerel = q.rep_lornerel,
    c.fecha_lornerel = q.fecha_lornerel,
    c.resultado_subida = @txt
WHERE c.id_asunto = @a AND c.f_eliminar IS NULL
  AND c.estado IN (" & controlIn & ")
  AND q.estado IN (" & controlIn & ")
  AND q.estado <> c.estado
  AND q.estado = @destino"

        ' For example, a SIN_LORNEREL row whose population state is now PENDIENTE moves in this
        ' first call and counts toward PasadasAPendiente.
        res.PasadasAPendiente = EjecutarReclasificacion(cnx, sql, idAsunto, EstadoPendiente,
            "La unión ya está en LorneRel: pasa a la cola de subida")
        Dim noEnFichero As Integer = EjecutarReclasificacion(cnx, sql, idAsunto, EstadoSinLorneRel,
            "La unión no aparece en el último WDUMP: el robot no la encontraría")
        Dim reportDistinto As Integer = EjecutarReclasificacion(cnx, sql, idAsunto, EstadoNombreDistinto,
            "LorneRel ya tiene otro informe en esa columna: revisar antes de subir")
        Dim noSeleccionada As Integer = EjecutarReclasificacion(cnx, sql, idAsunto, EstadoNoSeleccionado,
            TextoNoSeleccionado)
        ' PasadasAControl adds up the three control reclassifications plus the AUTORIZADO rows
        ' demoted to NO_SELECCIONADO.
        res.PasadasAControl = noEnFichero + reportDistinto + noSeleccionada + DegradarAutorizadasNoSeleccionadas(cnx, idAsunto)

        ' This runs after the state changes. It refreshes code, batch, informe and date on rows
        ' whose state did not move, and it skips rows whose values are already equal.
        ActualizarPayloadSinCambioEstado(cnx, idAsunto)
    End Sub

    Private Shared Sub ActualizarPayloadSinCambioEstado(cnx As Conexion, idAsunto As Integer)
        ' The null-safe operator <=> treats two NULLs as equal, so a row updates only when a value
        ' really differs. EN_PROCESO and SOBRESCRIBIR rows keep their stored payload.
        Dim sql As String =
            "UPDATE DodoM_lornerel_cola_subida c
INNER JOIN tmp_ep_pob q ON q.id_union = c.id_union AND q.id_informe = c.id_informe AND q.id_end = c.id_end
SET c.cod_end = q.cod_end,
    c.cod_batch = q.cod_batch,
    c.cod_informe = q.cod_informe,
    c.fecha_informe = q.fecha_informe
WHERE c.id_asunto = @a AND c.f_eliminar IS NULL
  AND c.estado NOT IN ('EN_PROCESO','SOBRESCRIBIR')
  AND (NOT (CONVERT(c.cod_end USING latin1) <=> CONVERT(q.cod_end USING latin1))
       OR NOT (CONVERT(c.cod_batch USING latin1) <=> CONVERT(q.cod_batch USING latin1))
       OR NOT (CONVERT(c.cod_informe USING latin1) <=> CONVERT(q.cod_informe USING latin1))
       OR NOT (c.fecha_informe <=> q.fecha_informe))"

        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Las autorizadas que LorneRel no tiene seleccionadas ni en un batch vuelven
    ''' a NO_SELECCIONADO.</summary>
    Private Shared Function DegradarAutorizadasNoSeleccionadas(cnx As Conexion, idAsunto As Integer) As Integer
        ' Only AUTORIZADO rows whose population state is NO_SELECCIONADO are demoted. An
        ' authorised row whose population state is a different control state stays AUTORIZADO.
        Dim sql As String =
            "UPDATE DodoM_lornerel_cola_subida c
INNER JOIN tmp_ep_pob q ON q.id_union = c.id_union AND q.id_informe = c.id_informe AND q.id_end = c.id_end
SET c.estado = 'NO_SELECCIONADO', c.resultado_subida = @txt
WHERE c.id_asunto = @a AND c.f_eliminar IS NULL
  AND c.estado = 'AUTORIZADO'
  AND q.estado = 'NO_SELECCIONADO'"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@txt", TextoNoSeleccionado)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' This helper runs the shared reclassification SQL with a different target state and message
    ''' each time, and returns the number of affected rows.
    ''' </summary>
    Private Shared Function EjecutarReclasificacion(cnx As Conexion, sql As String,
                                                    idAsunto As Integer, destino As String, texto As String) As Integer
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@destino", destino)
            cmd.Parameters.AddWithValue("@txt", texto)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Asigna las filas previas al corte al empleado de la cola previa al corte,
    ''' salvo las ya subidas o en proceso.</summary>
    Private Shared Function ReasignarPreviasAlCorte(cnx As Conexion, idAsunto As Integer) As Integer
        ' The IFNULL(c.e_crear, 0) <> @e condition skips rows already assigned, so repeat runs
        ' report 0 for them. SUBIDO and EN_PROCESO rows keep their original creator.
        Dim sql As String =
            "UPDATE DodoM_lornerel_cola_subida c
INNER JOIN tmp_ep_pob q ON q.id_union = c.id_union AND q.id_informe = c.id_informe AND q.id_end = c.id_end
SET c.e_crear = @e
WHERE c.id_asunto = @a AND c.f_eliminar IS NULL
  AND q.previo_corte = 1
  AND IFNULL(c.e_crear, 0) <> @e
  AND c.estado NOT IN ('SUBIDO','EN_PROCESO')"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@e", EmpleadoColaPrevioCorte)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Las entradas nuevas nacen directamente en su estado.</summary>
    Private Shared Sub InsertarNuevas(cnx As Conexion, idAsunto As Integer, res As Resultado)
        ' The four calls never overlap, because each population row has exactly one state.
        ' YA_SUBIDO rows were already deleted from tmp_ep_pob, so they cannot be inserted.
        res.NuevasPendientes = InsertarNuevasDeEstado(cnx, idAsunto, EstadoPendiente,
            "Falta el informe en LorneRel según el último WDUMP")
        res.NuevasSinLorneRel = InsertarNuevasDeEstado(cnx, idAsunto, EstadoSinLorneRel,
            "La unión no aparece en el último WDUMP: el robot no la encontraría")
        res.NuevasNombreDistinto = InsertarNuevasDeEstado(cnx, idAsunto, EstadoNombreDistinto,
            "LorneRel ya tiene otro informe en esa columna: revisar antes de subir")
        res.NuevasNoSeleccionado = InsertarNuevasDeEstado(cnx, idAsunto, EstadoNoSeleccionado,
            TextoNoSeleccionado)
    End Sub

    Private Shared Function InsertarNuevasDeEstado(cnx As Conexion, idAsunto As Integer,
                                                   estado As String, texto As String) As Integer
        ' Rows before the cutoff are never inserted here; they can only be reassigned if they
        ' already exist. The NOT EXISTS check looks for any live row with the same union, informe
        ' and END triple. resultado is always written as 'ACEPTADO', and e_crear comes from the
        ' population's MAX(ri.e_crear).
        Dim sql As String =
            "INSERT INTO DodoM_lornerel_cola_subida
  (id_asunto, id_union, id_informe, id_end, cod_union, cod_tramo, cod_isometrico,
   cod_end, cod_batch, cod_informe, fecha_informe, resultado, estado,
   resultado_subida, rep_lornerel, fecha_lornerel, e_crear, f_crear)
SELECT @a, q.id_union, q.id_informe, q.id_end, q.cod_union, q.cod_tramo, q.cod_isometrico,
       q.cod_end, q.cod_batch, q.cod_informe, q.fecha_informe, 'ACEPTADO', @estado,
       @txt, q.rep_lornerel, q.fecha_lornerel, q.e_crear, NOW(3)
FROM tmp_ep_pob q
WHERE q.estado = @estado
  AND q.previo_corte = 0
  AND NOT EXISTS (SELECT 1 FROM DodoM_lornerel_cola_subida c
    WHERE c.id_union = q.id_union AND c.id_informe = q.id_informe
      AND c.id_end = q.id_end AND c.f_eliminar IS NULL)"
        ' @estado is used twice, as the inserted state and as the population filter, so every
        ' inserted row carries exactly the state it was selected by.
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            cmd.Parameters.AddWithValue("@estado", estado)
            cmd.Parameters.AddWithValue("@txt", texto)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>Copia el informe y la fecha que LorneRel tiene, salvo en las filas a
    ''' sobrescribir.</summary>
    Private Shared Function ActualizarValorLorneRel(cnx As Conexion, idAsunto As Integer) As Integer
        ' The comparison runs on latin1-converted values with <=>, so only rows whose stored value
        ' differs, including NULL versus non-NULL, are written. Rows in SOBRESCRIBIR keep the
        ' value they had when they entered that state.
        Dim sql As String =
            "UPDATE DodoM_lornerel_cola_subida c
INNER JOIN tmp_ep_pob q ON q.id_union = c.id_union AND q.id_informe = c.id_informe AND q.id_end = c.id_end
SET c.rep_lornerel = q.rep_lornerel,
    c.fecha_lornerel = q.fecha_lornerel
WHERE c.id_asunto = @a AND c.f_eliminar IS NULL
  AND c.estado <> 'SOBRESCRIBIR'
  AND (NOT (CONVERT(c.rep_lornerel USING latin1) <=> CONVERT(q.rep_lornerel USING latin1))
       OR NOT (CONVERT(c.fecha_lornerel USING latin1) <=> CONVERT(q.fecha_lornerel USING latin1)))"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' This step must run after the drop and reclassification steps, because it reacts to rows they
    ''' moved out of SOBRESCRIBIR or soft-deleted.
    ''' </summary>
    Private Shared Function AnularSobrescriturasSinDestino(cnx As Conexion, idAsunto As Integer) As Integer
        ' Only AUTORIZADA overwrites are cancelled, and only when their queue row is no longer
        ' SOBRESCRIBIR or has been soft-deleted. Overwrites in any other state are left untouched.
        Dim sql As String =
            "UPDATE DodoM_lornerel_sobrescritura s
INNER JOIN DodoM_lornerel_cola_subida c ON c.id_cola = s.id_cola
SET s.estado = 'ANULADA',
    s.resultado = 'La fila salió de SOBRESCRIBIR antes de ejecutarse: ya no procede'
WHERE s.id_asunto = @a
  AND s.estado = 'AUTORIZADA'
  AND (c.estado <> 'SOBRESCRIBIR' OR c.f_eliminar IS NOT NULL)"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Both temporary tables are dropped so that a reused connection does not carry them into later
    ''' work on the same session.
    ''' </summary>
    Private Shared Sub LimpiarTemporales(cnx As Conexion)
        Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ep_pob")
        Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ep_rep")
    End Sub

    ''' <summary>
    ''' This helper runs a statement with no parameters, using the shared timeout.
    ''' </summary>
    Private Shared Sub Ejecutar(cnx As Conexion, sql As String)
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.ExecuteNonQuery()
        End Using
    End Sub

#End Region

    ''' <summary>Resumen legible del recorrido.</summary>
    Public NotInheritable Class Resultado
        ''' <summary>
        ''' This stays 0 when no WDUMP has been imported, and TextoFichero then reports that case.
        ''' </summary>
        Public Property IdFicheroWdump As Long
        Public Property NuevasPendientes As Integer
        Public Property NuevasSinLorneRel As Integer
        Public Property NuevasNombreDistinto As Integer
        Public Property NuevasNoSeleccionado As Integer
        Public Property PasadasAPendiente As Integer
        Public Property PasadasAControl As Integer
        Public Property CerradasPorWdump As Integer
        Public Property DadasDeBaja As Integer
        Public Property ReasignadasPrevias As Integer

        ''' <summary>
        ''' This total counts only rows inserted in this run, across the four insert states.
        ''' </summary>
        Public ReadOnly Property Nuevas As Integer
            Get
                Return NuevasPendientes + NuevasSinLorneRel + NuevasNombreDistinto + NuevasNoSeleccionado
            End Get
        End Property

        ''' <summary>
        ''' IdFicheroWdump and the payload or LorneRel-value refreshes are not taken into account,
        ''' so a run that only refreshed those still reports no changes.
        ''' </summary>
        Public ReadOnly Property HuboCambios As Boolean
            Get
                Return Nuevas > 0 OrElse PasadasAPendiente > 0 OrElse PasadasAControl > 0 _
                    OrElse CerradasPorWdump > 0 OrElse DadasDeBaja > 0 OrElse ReasignadasPrevias > 0
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Texto()
        End Function

        ''' <summary>
        ''' Counts are formatted with the invariant culture, so the text does not change with the
        ''' machine's regional settings.
        ''' </summary>
        Public Function Texto() As String
            Dim cult As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
            ' For a run with no changes and file 15, the result is "Cola al día con el WDUMP
            ' (fichero 15): sin cambios."
            If Not HuboCambios Then
                Return "Cola al día con el WDUMP" & TextoFichero() & ": sin cambios."
            End If
            ' Only nonzero counts are listed, in a fixed order. For example, NuevasPendientes = 2
            ' and DadasDeBaja = 1 give "2 nuevas pendientes · 1 dadas de baja".
            Dim partes As New List(Of String)
            If NuevasPendientes > 0 Then partes.Add(NuevasPendientes.ToString(cult) & " nuevas pendientes")
            If NuevasSinLorneRel > 0 Then partes.Add(NuevasSinLorneRel.ToString(cult) & " nuevas sin LorneRel")
            If NuevasNombreDistinto > 0 Then partes.Add(NuevasNombreDistinto.ToString(cult) & " nuevas con nombre distinto")
            If NuevasNoSeleccionado > 0 Then partes.Add(NuevasNoSeleccionado.ToString(cult) & " nuevas no seleccionadas en LorneRel")
            If PasadasAPendiente > 0 Then partes.Add(PasadasAPendiente.ToString(cult) & " ya en LorneRel → pendientes")
            If PasadasAControl > 0 Then partes.Add(PasadasAControl.ToString(cult) & " pasadas a control")
            If CerradasPorWdump > 0 Then partes.Add(CerradasPorWdump.ToString(cult) & " cerradas por WDUMP")
            If DadasDeBaja > 0 Then partes.Add(DadasDeBaja.ToString(cult) & " dadas de baja")
            If ReasignadasPrevias > 0 Then partes.Add(ReasignadasPrevias.ToString(cult) & " previas al corte reasignadas")
            ' With file 15 and the counts above, the full text is "Cola actualizada con el WDUMP
            ' (fichero 15): 2 nuevas pendientes · 1 dadas de baja."
            Return "Cola actualizada con el WDUMP" & TextoFichero() & ": " & String.Join(" · ", partes) & "."
        End Function

        Private Function TextoFichero() As String
            ' Any id of 0 or less is treated as having no imported WDUMP, which matches the 0
            ' returned by UltimoIdFicheroWdump.
            If IdFicheroWdump <= 0 Then Return " (sin WDUMP importado)"
            Return " (fichero " & IdFicheroWdump.ToString(Globalization.CultureInfo.InvariantCulture) & ")"
        End Function
    End Class

End Class
