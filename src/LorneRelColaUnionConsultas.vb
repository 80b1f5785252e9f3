' Builds and runs MySQL queries for a union queue: choosing which welds from the gstpr_wm_* tables
' are candidates to enqueue, reading the queue back, and summarising it by state. Queries that
' compare against a WDUMP import first load a per-connection snapshot into three MEMORY temporary
' tables, with ISO and weld codes normalised. A Finally block drops those tables afterwards, so
' PrepararFotoWdump must run before the snapshot joins, and SoltarFotoWdump after them, on the
' same Conexion. UltimoIdFicheroWdump supplies the file id the other methods take; an id of zero
' or less makes them return empty results without querying. Small helper functions build the
' normalisation SQL text that all the queries share.
Imports System.Data
Imports MySqlConnector
Imports System.Globalization

''' <summary>
''' Consultas y catálogo para la cola de union LorneRel (tabla DodoM_lornerel_cola_union).
'''
''' El generador toma los welds desde gstpr_wm_* (lo gestionado en PM). La importacion a
''' DodoM_import_pm25_005_wdump_csv queda solo de referencia/seguimiento y como foto
''' temporal para descartar uniones ya resueltas en Easy (sin volver a grabarla en el CSV).
'''
''' Criterio de la cola: tipo de union con Cuenta en soldadas (tipo_union.cuenta_soldadas = 1).
''' </summary>
Public Module LorneRelColaUnionConsultas

    ''' <summary>
    ''' Queue table name, inlined between backticks into every queue query in this module.
    ''' </summary>
    Public Const TablaColaUnion As String = "DodoM_lornerel_cola_union"
    Public Const EstadoPendiente As String = "PENDIENTE"
    Public Const EstadoAutorizado As String = "AUTORIZADO"
    Public Const EstadoEnProceso As String = "EN_PROCESO"
    Public Const EstadoCreado As String = "CREADO"
    Public Const EstadoError As String = "ERROR"
    Public Const EstadoDescartado As String = "DESCARTADO"
    Public Const EmpleadoProceso As Integer = 1000

    ''' <summary>
    ''' Timeout in seconds, ten minutes, applied to every MySqlCommand this module creates.
    ''' </summary>
    Private Const TimeoutSeg As Integer = 600
    Private Const TablaWdumpCsv As String = "DodoM_import_pm25_005_wdump_csv"
    Private Const TablaWdumpIds As String = "DodoM_import_pm25_005_wdump_ids"
    ''' <summary>
    ''' Repair suffix: CWR, C or R followed by one or more digits at the very end of the code. The
    ''' same pattern is written literally into the SQL of SqlCandidatas, so both must change
    ''' together.
    ''' </summary>
    Private Const RegexSufijoReparacion As String = "(CWR|C|R)[0-9]+$"


    ' ----- Expresiones de normalizado (igual que en el generador) -----
    Private Function SqlNorm(ByVal expr As String) As String
        ' Converts to latin1, trims and uppercases so values from different tables compare on the
        ' same character set; for example " iso-12 " becomes "ISO-12".
        Return "UPPER(TRIM(CONVERT(" & expr & " USING latin1)))"
    End Function

    ''' <summary>
    ''' Purely numeric weld numbers are left-padded with zeros to at least three characters, so "7"
    ''' becomes "007" and matches it, "1234" stays "1234", and "7a" is not numeric and only becomes
    ''' "7A".
    ''' </summary>
    Private Function SqlNormWeld(ByVal expr As String) As String
        Dim s As String = "TRIM(CONVERT(" & expr & " USING latin1))"
        Return "UPPER(CASE WHEN " & s & " REGEXP '^[0-9]+$' THEN LPAD(" & s & ", GREATEST(3, CHAR_LENGTH(" & s & ")), '0') ELSE " & s & " END)"
    End Function

    Private Function SqlDecimalCorto(ByVal expr As String) As String
        ' Strips trailing zeros and then a trailing dot from the value's text: 12.500 gives
        ' "12.5", 6.000 gives "6", and an empty result becomes NULL.
        Return "NULLIF(TRIM(TRAILING '.' FROM TRIM(TRAILING '0' FROM CAST(" & expr & " AS CHAR))), '')"
    End Function

    ''' <summary>
    ''' Detecta si una union es reparacion/repeticion (suffix CWRn / Cn / Rn al final del codigo).
    ''' </summary>
    Public Function EsReparacionPorCodigo(ByVal codUnion As String) As Boolean
        ' Nothing is treated as an empty code and returns False.
        Dim u As String = If(codUnion, "").Trim()
        If u.Length = 0 Then Return False
        ' Case-insensitive: "105cwr1" and "105R2" are repairs, while "105R" (no digits) and "105"
        ' are not.
        Return System.Text.RegularExpressions.Regex.IsMatch(u, RegexSufijoReparacion, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function


    ''' <summary>
    ''' Ultima importacion de tipo WDUMP para el asunto.
    ''' Retorna 0 si no hay fichero.
    ''' </summary>
    Public Function UltimoIdFicheroWdump(ByVal cnx As Conexion, ByVal idAsunto As Integer) As Long
        ' Takes the highest import id among the asunto's files whose type code is WDUMP; IFNULL
        ' turns "no such file" into 0, which the other methods treat as no snapshot.
        Using cmd As New MySqlCommand("SELECT IFNULL(MAX(f.id_fichero_csv), 0) FROM dodoM_import_ficheros f " &
                                      "INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero " &
                                      "WHERE f.id_asunto = @a AND UPPER(TRIM(CONVERT(tf.cod_tipo_fichero USING latin1))) = 'WDUMP'", cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            Return Convert.ToInt64(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Uniones de la lista que ya estan reflejadas en el WDUMP indicado
    ''' (iso y weld en el wdump csv, o id_union en el wdump ids).
    ''' </summary>
    Public Function UnionesYaEnLorneRel(ByVal cnx As Conexion, ByVal idsUnion As IList(Of Integer), ByVal idFichero As Long) As HashSet(Of Integer)
        Dim ids As New HashSet(Of Integer)
        ' With no ids or no file there is nothing to compare, so an empty set comes back without
        ' touching the database.
        If idsUnion Is Nothing OrElse idsUnion.Count = 0 OrElse idFichero <= 0 Then Return ids

        ' Ids of zero or less are dropped and the rest are formatted invariant and inlined as an
        ' IN list; if none remain the method returns before building the snapshot.
        Dim lista As String = String.Join(",", idsUnion.Where(Function(i) i > 0).Select(Function(i) i.ToString(CultureInfo.InvariantCulture)))
        If lista.Length = 0 Then Return ids

        Try
            ' The query below joins the temporary tables by name, so they must exist on this same
            ' connection first.
            PrepararFotoWdump(cnx, idFichero)
            ' A union counts as reflected when its normalised iso and weld pair is in the CSV
            ' snapshot, or its id is linked in the ids snapshot; deleted unions and isometrics
            ' never match.
            Dim sql As String = "SELECT u.id_union " &
                "FROM gstpr_wm_uniones u " &
                "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                "LEFT JOIN tmp_ecu_wdump_txt wt ON wt.iso = " & SqlNorm("i.cod_isometrico") & "        AND wt.weld = " & SqlNormWeld("u.cod_union") & " " &
                "LEFT JOIN tmp_ecu_wdump_ids wid ON wid.id_union = u.id_union " &
                "WHERE u.id_union IN (" & lista & ") AND u.f_eliminar IS NULL  " &
                " AND (wt.iso IS NOT NULL OR wid.id_union IS NOT NULL)"
            Using cmd As New MySqlCommand(sql, cnx.conexion)
                cmd.CommandTimeout = TimeoutSeg
                Using rdr As MySqlDataReader = cmd.ExecuteReader()
                    While rdr.Read()
                        ids.Add(rdr.GetInt32(0))
                    End While
                End Using
            End Using
        Finally
            ' Runs even if the query throws, so the temporary tables do not stay in the session.
            SoltarFotoWdump(cnx)
        End Try
        Return ids
    End Function

    ''' <summary>
    ''' Catalogo de Rework_Code existentes en el WDUMP indicado, con el numero de welds de cada uno.
    ''' </summary>
    Public Function CatalogoReworkCode(ByVal cnx As Conexion, ByVal idFichero As Long) As DataTable
        Dim dt As New DataTable()
        ' Without a file the DataTable comes back with no columns.
        If idFichero <= 0 Then Return dt

        ' Groups on the normalised code, so "rw1" and " RW1 " count as one row; blank codes are
        ' excluded and the largest groups come first.
        Dim sql As String =
            "SELECT " & SqlNorm("w.Rework_Code") & " AS rework_code, COUNT(*) AS welds " &
            "FROM `" & TablaWdumpCsv & "` w " &
            "WHERE w.id_fichero = @f AND NULLIF(TRIM(CONVERT(w.Rework_Code USING latin1)), '') IS NOT NULL " &
            "GROUP BY 1 ORDER BY welds DESC"
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@f", idFichero)
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

#Region "Foto temporal WDUMP (misma logica que el generador)"
    ''' <summary>
    ''' Rebuilds three session temporary tables from one WDUMP import. Each is dropped before
    ''' creation so the method can run again on a connection where an earlier snapshot was left.
    ''' </summary>
    Private Sub PrepararFotoWdump(ByVal cnx As Conexion, ByVal idFichero As Long)

        Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ecu_wdump_txt")
        ' The primary key on (iso, weld) together with INSERT IGNORE collapses rows that become
        ' equal after normalisation, such as weld "7" and "007" on one ISO.
        Ejecutar(cnx, "CREATE TEMPORARY TABLE tmp_ecu_wdump_txt (" &
                 " iso VARCHAR(160) NOT NULL," &
                 " weld VARCHAR(80) NOT NULL," &
                 " PRIMARY KEY (iso, weld)) ENGINE=MEMORY")
        ' Rows with a blank ISO or weld number are skipped because they cannot match any union.
        Ejecutar(cnx, "INSERT IGNORE INTO tmp_ecu_wdump_txt (iso, weld) " &
                 "SELECT " & SqlNorm("w.ISO_Number") & ", " & SqlNormWeld("w.Weld_No") & " " &
                 "FROM `" & TablaWdumpCsv & "` w " &
                 "WHERE w.id_fichero = " & idFichero.ToString(CultureInfo.InvariantCulture) & "   AND IFNULL(TRIM(CONVERT(w.ISO_Number USING latin1)), '') <> ''   AND IFNULL(TRIM(CONVERT(w.Weld_No USING latin1)), '') <> ''")

        ' Distinct ISO codes taken from the pair table; SqlCandidatas uses it only to flag whether
        ' an isometric appears in the WDUMP at all.
        Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ecu_wdump_iso")
        Ejecutar(cnx, "CREATE TEMPORARY TABLE tmp_ecu_wdump_iso (" &
                 " iso VARCHAR(160) NOT NULL," &
                 " PRIMARY KEY (iso)) ENGINE=MEMORY")
        Ejecutar(cnx, "INSERT IGNORE INTO tmp_ecu_wdump_iso (iso) " &
                 "SELECT iso FROM tmp_ecu_wdump_txt")

        Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ecu_wdump_ids")
        Ejecutar(cnx, "CREATE TEMPORARY TABLE tmp_ecu_wdump_ids (" &
                 " id_union INT UNSIGNED NOT NULL," &
                 " PRIMARY KEY (id_union)) ENGINE=MEMORY")
        ' Union ids already linked to this file's CSV rows through the ids table; rows without a
        ' link are left out.
        Ejecutar(cnx, "INSERT IGNORE INTO tmp_ecu_wdump_ids (id_union) " &
                 "SELECT ids.id_union " &
                 "FROM `" & TablaWdumpCsv & "` c " &
                 "INNER JOIN `" & TablaWdumpIds & "` ids ON ids.id_desglose_csv = c.id_desglose_csv " &
                 "WHERE c.id_fichero = " & idFichero.ToString(CultureInfo.InvariantCulture) & "   AND ids.id_union IS NOT NULL")
    End Sub

    ''' <summary>
    ''' Drops in reverse order of creation and swallows any error, so cleanup inside a Finally
    ''' cannot replace the exception already in flight.
    ''' </summary>
    Private Sub SoltarFotoWdump(ByVal cnx As Conexion)
        Try
            Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ecu_wdump_ids")
            Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ecu_wdump_iso")
            Ejecutar(cnx, "DROP TEMPORARY TABLE IF EXISTS tmp_ecu_wdump_txt")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Runs one statement with the shared timeout; MySQL errors reach the caller unchanged.
    ''' </summary>
    Private Sub Ejecutar(ByVal cnx As Conexion, ByVal sql As String)
        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.ExecuteNonQuery()
        End Using
    End Sub
#End Region


    Private Function SqlCandidatas(ByVal soloConProduccion As Boolean,
                                   Optional ByVal soloIdsUnion As IList(Of Integer) = Nothing) As String
        Dim soloIds As String = ""
        ' A Nothing or empty list adds no filter; otherwise the ids are inlined as an IN list.
        If soloIdsUnion IsNot Nothing AndAlso soloIdsUnion.Count > 0 Then
            soloIds = " AND u.id_union IN (" &
                      String.Join(",", soloIdsUnion.Select(Function(i) i.ToString(CultureInfo.InvariantCulture))) &
                      ")"
        End If
        ' The production join is a LEFT JOIN, so requiring p.id_union keeps only unions with live
        ' production data.
        Dim filtProd As String = If(soloConProduccion, " AND p.id_union IS NOT NULL", "")

        ' A union qualifies when it is live, not annulled, and of a union type that counts as
        ' welded. It must not match the snapshot by iso/weld or by id, must have no live queue
        ' row, and no live sibling on its isometric may be a repair of it: "105" is excluded when
        ' "105C1" exists. weld_cat keeps only locations F or S, and cod_union_base strips the
        ' suffix, so "105CWR1" gives "105".
        Return "SELECT u.id_union, u.id_isometrico, u.id_tramo, " &
            "CONVERT(i.cod_isometrico USING latin1) AS cod_isometrico, CONVERT(NULLIF(TRIM(IFNULL(t.cod_tramo, '')), '') USING latin1) AS cod_tramo, CONVERT(u.cod_union USING latin1) AS cod_union, " & SqlDecimalCorto("dia.diametro_centesimal") & " AS weld_size, " & SqlDecimalCorto("s.grosor_mm") & " AS espesor, CASE WHEN " & SqlNorm("IFNULL(ub.cod_ubicacion, '')") & " IN ('F','S')      THEN " & SqlNorm("ub.cod_ubicacion") & " ELSE NULL END AS weld_cat, CONVERT(NULLIF(TRIM(IFNULL(tu.tipo_union, '')), '') USING latin1) AS weld_type, IF(TRIM(CONVERT(u.cod_union USING latin1)) REGEXP '(CWR|C|R)[0-9]+$', 1, 0) AS es_reparacion, NULLIF(REGEXP_REPLACE(TRIM(CONVERT(u.cod_union USING latin1)), '(CWR|C|R)[0-9]+$', ''), '') AS cod_union_base, IF(wi.iso IS NULL, 0, 1) AS iso_en_lornerel, IF(p.id_union IS NULL, 0, 1) AS con_produccion, " &
            "DATE(u.f_crear) AS alta " &
            "FROM gstpr_wm_uniones u " &
            "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico        AND i.f_eliminar IS NULL AND i.id_asunto = @a " &
            "LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales g        ON g.id_union = u.id_union AND g.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_iso_tipo_union tu ON tu.id_tipo_union = g.tipo_union " &
            "LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = g.zona_trabajo " &
            "LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = g.diametro " &
            "LEFT JOIN gstpr_iso_schedule s ON s.id_schedule = g.`schedule` AND s.f_eliminar IS NULL " &
            "LEFT JOIN gstpr_wm_datos_produccion_union p ON p.id_union = u.id_union AND p.f_eliminar IS NULL " &
            "LEFT JOIN tmp_ecu_wdump_txt wt ON wt.iso = " & SqlNorm("i.cod_isometrico") & "        AND wt.weld = " & SqlNormWeld("u.cod_union") & " " &
            "LEFT JOIN tmp_ecu_wdump_iso wi ON wi.iso = " & SqlNorm("i.cod_isometrico") & " " &
            "LEFT JOIN tmp_ecu_wdump_ids wid ON wid.id_union = u.id_union " &
            "WHERE u.f_eliminar IS NULL AND IFNULL(u.f_anular, 0) = 0 " &
            "  AND IFNULL(tu.cuenta_soldadas, 0) = 1" &
            soloIds & filtProd &
            "   AND wt.iso IS NULL AND wid.id_union IS NULL " &
            "  AND NOT EXISTS (SELECT 1 FROM `" & TablaColaUnion & "` col " &
            "                   WHERE col.id_union = u.id_union AND col.f_eliminar IS NULL) " &
            "  AND NOT EXISTS (SELECT 1 FROM gstpr_wm_uniones us " &
            "                   WHERE us.id_isometrico = u.id_isometrico AND us.f_eliminar IS NULL " &
            "                     AND IFNULL(us.f_anular, 0) = 0 " &
            "                     AND TRIM(us.cod_union) REGEXP CONCAT('^', TRIM(u.cod_union), '(CWR|C|R)[0-9]+$')) " &
            "ORDER BY i.cod_isometrico, u.cod_union"
    End Function

    ''' <summary>
    ''' Candidatas = uniones del asunto con Cuenta en soldadas, no anuladas, que no estan
    ''' reflejadas en el WDUMP, que no estan ya en la cola y que no tienen una reparacion
    ''' (CWR/C/R) de la misma base. Si soloConProduccion, solo las que tienen produccion.
    '''
    ''' Si soloIdsUnion se informa, solo se traen esas uniones. Los filtros del WDUMP/cola
    ''' se siguen aplicando.
    ''' </summary>
    Public Function CargarCandidatas(ByVal cnx As Conexion, ByVal idAsunto As Integer, ByVal idFichero As Long, ByVal soloConProduccion As Boolean, Optional ByVal soloIdsUnion As IList(Of Integer) = Nothing) As DataTable
        Dim dt As New DataTable()
        ' Without a WDUMP file the table comes back with no columns, and no candidates are
        ' computed.
        If idFichero <= 0 Then Return dt
        Try
            PrepararFotoWdump(cnx, idFichero)
            Using cmd As New MySqlCommand(SqlCandidatas(soloConProduccion, soloIdsUnion), cnx.conexion)
                cmd.CommandTimeout = TimeoutSeg
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            SoltarFotoWdump(cnx)
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Carga las filas de la cola del asunto, opcionalmente filtrando por estado. Incluye el
    ''' cod_union original cuando la fila es reparacion/repeticion. Orden por ISO y weld.
    ''' </summary>
    Public Function CargarCola(ByVal cnx As Conexion, ByVal idAsunto As Integer, ByVal estado As String, Optional ByVal maxFilas As Integer = 5000) As DataTable
        Dim dt As New DataTable()
        Dim filtroEstado As String = ""
        ' A blank state, or one starting with "(", adds no filter and loads every state; any other
        ' value is matched exactly through @e.
        If Not String.IsNullOrWhiteSpace(estado) AndAlso Not estado.StartsWith("(", StringComparison.Ordinal) Then
            filtroEstado = " AND c.estado = @e"
        End If

        ' cod_union_original comes from the live union referenced by id_union_original and is ""
        ' when there is none or it was deleted. Rows are sorted by ISO and union, then cut at
        ' maxFilas.
        Dim sql As String = "SELECT c.id_cola, c.estado, c.cod_isometrico, c.cod_tramo, c.cod_union, c.weld_size, c.espesor, c.weld_cat, c.weld_type, IFNULL(c.rework_code, '') AS rework_code, IFNULL(CONVERT(uo.cod_union USING latin1), '') AS cod_union_original, c.intentos, IFNULL(c.resultado, '') AS resultado, c.f_creacion, c.id_fichero_verificado, c.f_verificacion, c.e_crear, c.f_crear, c.id_union, c.id_isometrico, c.id_tramo, c.id_union_original " &
            "FROM `" & TablaColaUnion & "` c " &
            "LEFT JOIN gstpr_wm_uniones uo ON uo.id_union = c.id_union_original AND uo.f_eliminar IS NULL " &
            "WHERE c.id_asunto = @a AND c.f_eliminar IS NULL" & filtroEstado &
            " ORDER BY c.cod_isometrico, c.cod_union LIMIT " & maxFilas.ToString(CultureInfo.InvariantCulture)

        Using cmd As New MySqlCommand(sql, cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            If filtroEstado.Length > 0 Then cmd.Parameters.AddWithValue("@e", estado)
            Using da As New MySqlDataAdapter(cmd)
                da.Fill(dt)
            End Using
        End Using
        Return dt
    End Function

    ''' <summary>Resumen compacto de la cola por estado.</summary>
    Public Function ResumenCola(ByVal cnx As Conexion, ByVal idAsunto As Integer) As String
        Dim partes As New List(Of String)
        ' Counts live queue rows per state for the asunto, in alphabetical order of state.
        Using cmd As New MySqlCommand("SELECT c.estado, COUNT(*) AS n FROM `" & TablaColaUnion & "` c WHERE c.id_asunto = @a AND c.f_eliminar IS NULL GROUP BY c.estado ORDER BY c.estado", cnx.conexion)
            cmd.CommandTimeout = TimeoutSeg
            cmd.Parameters.AddWithValue("@a", idAsunto)
            Using rdr As MySqlDataReader = cmd.ExecuteReader()
                While rdr.Read()
                    ' Each part is the state and its count, joined as for example "AUTORIZADO 3 -
                    ' PENDIENTE 12"; an asunto with no live rows gives "vacia".
                    partes.Add(rdr.GetString(0) & " " & rdr.GetInt32(1).ToString(CultureInfo.InvariantCulture))
                End While
            End Using
        End Using
        If partes.Count = 0 Then Return "vacia"
        Return String.Join(" - ", partes)
    End Function

End Module
