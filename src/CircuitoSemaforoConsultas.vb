' Builds the SEMAFORO grid for one matter, with one row per live circuit of that asunto: pending
' END count, open faults, blinds not yet re-armed, uploaded dossier sections, last emission date,
' a verdict and a readable pending summary. CargarSemaforo opens one connection and first uses it
' for CargarSeccionesUpload. Sections whose table name fails TablaValida are dropped. The rest
' become a UNION ALL subquery of circuit/section pairs. That subquery is spliced into one large
' SQL statement with several LEFT JOINed aggregates, bound to @a, filled into a DataTable, and the
' connection is closed in Finally.
Imports MySqlConnector
Imports System.Text

Public Module CircuitoSemaforoConsultas

    ' Etiquetas del veredicto (coinciden con el Excel actual)
    Public Const VeredictoListo As String = "LISTO"
    Public Const VeredictoSoloDocs As String = "SOLO DOCS"
    Public Const VeredictoBloqueado As String = "BLOQUEADO"

    ''' <summary>
    ''' One row from the section query: a section code paired with one upload table. The pair is
    ''' DISTINCT, so the same code can appear several times with different tables.
    ''' </summary>
    Private Class SeccionUpload
        Public Property CodSeccion As String = ""
        Public Property TablaUpload As String = ""
    End Class

    '' Secciones UPLOAD del dossier: las que exigen documentos. Origen de qué tabla de
    '' upload usar para cada docurep (cod_seccion = codigo_upload del tipo de fichero).
    Private Function CargarSeccionesUpload(cnx As Conexion) As List(Of SeccionUpload)
        Dim resultado As New List(Of SeccionUpload)
        ' Keeps only non-deleted UPLOAD sections whose file type has a non-deleted upload row with
        ' a non-blank table name.
        Using cmd As New MySqlCommand("SELECT DISTINCT CONVERT(s.cod_seccion USING latin1) AS cod_seccion,
        CONVERT(g.tabla_upload USING latin1) AS tabla_upload
 FROM DodoM_doc_dosier_seccion s
 INNER JOIN gestorDocumental_gestion_upload g
         ON g.id_tipo_fichero = s.id_tipo_fichero AND g.f_eliminar IS NULL
 WHERE s.f_eliminar IS NULL AND s.origen = 'UPLOAD'
   AND s.id_tipo_fichero IS NOT NULL
   AND IFNULL(TRIM(g.tabla_upload), '') <> ''
 ORDER BY cod_seccion", cnx.conexion)
            cmd.CommandTimeout = 120
            Using reader As MySqlDataReader = cmd.ExecuteReader
                Do While reader.Read
                    resultado.Add(New SeccionUpload With {
                        .CodSeccion = Convert.ToString(reader("cod_seccion"), System.Globalization.CultureInfo.InvariantCulture).Trim,
                        .TablaUpload = Convert.ToString(reader("tabla_upload"), System.Globalization.CultureInfo.InvariantCulture).Trim
                    })
                Loop
            End Using
        End Using
        Return resultado
    End Function

    '' Solo se consultan tablas con nombre alfanumérico simple (no son valores de usuario).
    Private Function TablaValida(nombre As String) As Boolean
        ' The name ends up between backticks in fuenteDocs, so only letters, digits and underscore
        ' pass. For example, "doc_upload1" passes while "doc-upload" or "a b" return False.
        ' Char.IsLetterOrDigit also accepts non-ASCII letters.
        If String.IsNullOrWhiteSpace(nombre) Then Return False
        For Each c In nombre
            If Not Char.IsLetterOrDigit(c) AndAlso c <> "_"c Then Return False
        Next
        Return True
    End Function

    ' =========================================================================
    ' Carga la pestaña SEMAFORO (requisitos para pasar a enviar) para un asunto.
    ' Una fila por circuito. Veredictos del Excel actual:
    '   BLOQUEADO  - END pendiente, faltas A abiertas o ciegas propias sin rearmar
    '   SOLO DOCS  - unión lista pero faltan documentos del dossier
    '   LISTO      - todo en orden (para enviar al despacho)
    ' =========================================================================
    Public Function CargarSemaforo(idAsunto As Integer) As DataTable
        Dim dt As New DataTable
        ' A zero or negative id returns an empty table with no columns and never opens a
        ' connection.
        If idAsunto <= 0 Then Return dt

        Dim cnx As New Conexion
        Try
            cnx.AbrirConexion()

            '' Origen de datos para los documentos subidos (uno por sección UPLOAD
            '' del dossier, con la tabla de upload de su tipo de fichero)
            Dim secciones = CargarSeccionesUpload(cnx).Where(Function(s) TablaValida(s.TablaUpload)).ToList
            ' Expected documents are distinct section codes, not tables. For example, pairs
            ' (S1,t1), (S1,t2) and (S2,t3) give totalDocs = 2.
            Dim totalDocs As Integer = secciones.Select(Function(s) s.CodSeccion).Distinct.Count
            Dim fuenteDocs As String
            If secciones.Count = 0 Then
                ' This always-empty subquery keeps the derived table dd valid. With totalDocs = 0,
                ' "n_docs < 0" is never true, so SOLO DOCS cannot occur.
                fuenteDocs = "SELECT NULL AS id_circuito, NULL AS cod_seccion FROM DUAL WHERE 1 = 0"
            Else
                ' Each branch lists the circuits that have at least one non-deleted row in that
                ' upload table, tagged with the section code. Overlaps between tables are removed
                ' later by COUNT(DISTINCT cod_seccion).
                fuenteDocs = String.Join(" UNION ALL ",
                    secciones.Select(Function(s) "SELECT DISTINCT x.id_circuito, " & importacion_datos_cliente.SqlLiteralLatin1(s.CodSeccion) & " AS cod_seccion FROM `" & s.TablaUpload & "` x WHERE x.f_eliminar IS NULL AND x.id_circuito IS NOT NULL"))
            End If

            Dim sql As New StringBuilder
            sql.AppendLine("SELECT c.id_circuito,")
            sql.AppendLine("  CONVERT(c.cod_circuito USING latin1) AS Circuito,")
            sql.AppendLine("  CONVERT(IFNULL(es.cod_circ_estado,'') USING latin1) AS Estado,")
            sql.AppendLine("  IFNULL(t.uniones, 0) AS Uniones,")
            sql.AppendLine("  IFNULL(t.end_pendientes, 0) AS END_pend,")
            sql.AppendLine("  IFNULL(fa.abiertas_a, 0) AS Faltas_A,")
            sql.AppendLine("  IFNULL(fa.abiertas_bcd, 0) AS Faltas_BCD,")
            sql.AppendLine("  IFNULL(ci.propios_sin_rearmar, 0) AS Ciegas_pend,")
            sql.AppendLine("  IFNULL(ci.compartidos_sin_rearmar, 0) AS Ciegas_otros,")
            sql.AppendLine("  IFNULL(d.n_docs, 0) AS Docs,")
            ' totalDocs is inlined as a literal here and again in the CASE and the Pendiente text,
            ' so all three use the same figure.
            sql.AppendLine("  " & totalDocs.ToString(System.Globalization.CultureInfo.InvariantCulture) & " AS Docs_esperados,")
            sql.AppendLine("  CONVERT(IFNULL(d.tiene, '') USING latin1) AS Subidos,")
            sql.AppendLine("  IFNULL(DATE_FORMAT(em.ultima, '%d/%m/%Y'), '') AS Emitido,")
            ' BLOQUEADO is tested first, so a circuit with pending END and missing documents is
            ' BLOQUEADO. B-C-D faults and third-party blinds never change the verdict.
            sql.AppendLine("  CASE")
            sql.AppendLine("    WHEN IFNULL(t.end_pendientes,0) > 0 OR IFNULL(fa.abiertas_a,0) > 0")
            sql.AppendLine("      OR IFNULL(ci.propios_sin_rearmar,0) > 0 THEN " & importacion_datos_cliente.SqlLiteralLatin1(VeredictoBloqueado))
            sql.AppendLine("    WHEN IFNULL(d.n_docs,0) < " & totalDocs.ToString(System.Globalization.CultureInfo.InvariantCulture) & " THEN " & importacion_datos_cliente.SqlLiteralLatin1(VeredictoSoloDocs))
            sql.AppendLine("    ELSE " & importacion_datos_cliente.SqlLiteralLatin1(VeredictoListo) & " END AS Veredicto,")
            ' Every part ends in ", " and TRIM strips the trailing separator. For example, 2 END
            ' and 3 of 5 documents give "2 END, faltan 2 docs". A circuit with nothing pending
            ' gives an empty string.
            sql.AppendLine("  TRIM(BOTH ', ' FROM CONCAT(")
            sql.AppendLine("    IF(IFNULL(t.end_pendientes,0) > 0, CONCAT(t.end_pendientes, ' END, '), ''),")
            sql.AppendLine("    IF(IFNULL(fa.abiertas_a,0) > 0, CONCAT(fa.abiertas_a, ' faltas A, '), ''),")
            sql.AppendLine("    IF(IFNULL(ci.propios_sin_rearmar,0) > 0,")
            sql.AppendLine("       CONCAT(ci.propios_sin_rearmar, ' ciegas sin rearmar, '), ''),")
            sql.AppendLine("    IF(IFNULL(ci.compartidos_sin_rearmar,0) > 0,")
            sql.AppendLine("       CONCAT(ci.compartidos_sin_rearmar, ' ciegas de terceros, '), ''),")
            sql.AppendLine("    IF(IFNULL(d.n_docs,0) < " & totalDocs.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", CONCAT('faltan ', " & totalDocs.ToString(System.Globalization.CultureInfo.InvariantCulture) & " - IFNULL(d.n_docs,0), ' docs, '), ''))) AS Pendiente")
            sql.AppendLine("FROM gstpr_wm_circuitos c")
            sql.AppendLine("LEFT JOIN DodoM_circuitos_estado es")
            sql.AppendLine("       ON es.id_circ_estado = c.id_circ_estado AND es.f_eliminar IS NULL")
            '' Uniones pendientes de END: misma condicion de bloqueante que usa Pieza 2
            sql.AppendLine("LEFT JOIN (")
            sql.AppendLine("  SELECT v.id_circuito_efectivo AS id_circuito,")
            sql.AppendLine("         COUNT(DISTINCT v.id_union) AS uniones,")
            ' A requirement counts as pending only if it is not released, has no linked report,
            ' and both v_b_ok and n_a are NULL or have year <= 1. DISTINCT stops several report
            ' rows from counting one requirement twice.
            sql.AppendLine("         COUNT(DISTINCT CASE")
            sql.AppendLine("           WHEN rq.id_end_requerido IS NOT NULL AND IFNULL(rq.liberado,0) = 0")
            sql.AppendLine("            AND ri.id_end_informe IS NULL")
            sql.AppendLine("            AND (rq.v_b_ok IS NULL OR YEAR(IFNULL(rq.v_b_ok,'1900-01-01')) <= 1)")
            sql.AppendLine("            AND (rq.n_a IS NULL OR YEAR(IFNULL(rq.n_a,'1900-01-01')) <= 1)")
            sql.AppendLine("           THEN rq.id_end_requerido END) AS end_pendientes")
            sql.AppendLine("  FROM vw_union_circuito_efectivo v")
            sql.AppendLine("  LEFT JOIN gstpr_wm_end_requeridos rq")
            sql.AppendLine("         ON rq.id_union = v.id_union AND rq.f_eliminar IS NULL")
            sql.AppendLine("  LEFT JOIN gstpr_wm_end_requeridos_r_i ri")
            sql.AppendLine("         ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL")
            ' @a is used twice, here and in the outer WHERE, and is bound once as a single
            ' parameter.
            sql.AppendLine("  WHERE v.id_asunto = @a AND v.id_circuito_efectivo IS NOT NULL")
            sql.AppendLine("  GROUP BY v.id_circuito_efectivo) t ON t.id_circuito = c.id_circuito")
            '' Faltas abiertas (f_eliminar IS NULL = abierta): A bloquea, B-C-D solo aviso
            sql.AppendLine("LEFT JOIN (")
            sql.AppendLine("  SELECT id_circuito,")
            ' MySQL sums comparisons as 1/0. A NULL tipo_falta yields NULL in the A count and
            ' counts as B-C-D in the next line.
            sql.AppendLine("         SUM(tipo_falta = 'A') AS abiertas_a,")
            sql.AppendLine("         SUM(IFNULL(tipo_falta,'') <> 'A') AS abiertas_bcd")
            sql.AppendLine("  FROM DodoM_circuitos_faltas")
            ' An open fault is one that is neither deleted nor closed.
            sql.AppendLine("  WHERE f_eliminar IS NULL AND f_cierre IS NULL")
            sql.AppendLine("  GROUP BY id_circuito) fa ON fa.id_circuito = c.id_circuito")
            '' Ciegas insertadas y no rearmadas: las propias bloquean, las de terceros solo aviso
            sql.AppendLine("LEFT JOIN (")
            sql.AppendLine("  SELECT id_circuito,")
            ' Only own blinds feed the BLOQUEADO rule. Any titularidad other than COMPARTIDO,
            ' empty included, counts as own, as in CircuitoRearmeForm.PropiosSinRearmar.
            sql.AppendLine("         SUM(UPPER(IFNULL(titularidad,'PROPIO')) <> 'COMPARTIDO' AND f_rearmado IS NULL) AS propios_sin_rearmar,")
            ' A NULL titularidad counts toward the own blinds but never here.
            sql.AppendLine("         SUM(titularidad = 'COMPARTIDO' AND f_rearmado IS NULL) AS compartidos_sin_rearmar")
            sql.AppendLine("  FROM DodoM_circuitos_ciegas")
            ' Only blinds that were actually inserted are considered.
            sql.AppendLine("  WHERE f_eliminar IS NULL AND f_insertada IS NOT NULL")
            sql.AppendLine("  GROUP BY id_circuito) ci ON ci.id_circuito = c.id_circuito")
            '' Documentos del dossier subidos (nunca eliminados en DB)
            sql.AppendLine("LEFT JOIN (")
            ' n_docs counts distinct sections per circuit. tiene lists them sorted and
            ' comma-separated for the Subidos column.
            sql.AppendLine("  SELECT id_circuito, COUNT(DISTINCT cod_seccion) AS n_docs,")
            sql.AppendLine("         GROUP_CONCAT(DISTINCT cod_seccion ORDER BY cod_seccion SEPARATOR ', ') AS tiene")
            sql.AppendLine("  FROM (" & fuenteDocs & ") dd")
            sql.AppendLine("  GROUP BY id_circuito) d ON d.id_circuito = c.id_circuito")
            sql.AppendLine("LEFT JOIN (")
            ' The latest non-deleted emission per circuit, shown as dd/mm/yyyy, or empty if there
            ' is none.
            sql.AppendLine("  SELECT id_circuito, MAX(f_crear) AS ultima")
            sql.AppendLine("  FROM DodoM_circuitos_dossier_emision")
            sql.AppendLine("  WHERE f_eliminar IS NULL")
            sql.AppendLine("  GROUP BY id_circuito) em ON em.id_circuito = c.id_circuito")
            ' Because every aggregate is LEFT JOINed, circuits with no END, faults, blinds or
            ' uploads still appear, with zeros.
            sql.AppendLine("WHERE c.f_eliminar IS NULL AND c.id_asunto = @a")
            ' Sorting uses the output alias Veredicto: LISTO first, then SOLO DOCS, then
            ' BLOQUEADO. Within each group, larger END and fault counts come first, then circuit
            ' code.
            sql.AppendLine("ORDER BY FIELD(Veredicto, " & importacion_datos_cliente.SqlLiteralLatin1(VeredictoListo) & ", " & importacion_datos_cliente.SqlLiteralLatin1(VeredictoSoloDocs) & ", " & importacion_datos_cliente.SqlLiteralLatin1(VeredictoBloqueado) & "),")
            sql.AppendLine("         END_pend DESC, Faltas_A DESC, Faltas_BCD DESC, Circuito")

            Using cmd As New MySqlCommand(sql.ToString, cnx.conexion)
                ' The long timeout covers the per-circuit aggregates and the UNION over every
                ' upload table.
                cmd.CommandTimeout = 600
                cmd.Parameters.AddWithValue("@a", idAsunto)
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
        Finally
            ' Runs even when a query fails. The exception still propagates to the caller, after
            ' the connection is closed.
            cnx.CerrarConexion()
        End Try
        Return dt
    End Function

End Module
