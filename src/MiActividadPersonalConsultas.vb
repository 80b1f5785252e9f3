Imports System.Globalization

''' <summary>
''' Consultas de solo lectura usadas por la pestaña "Mi actividad" del hub de Informes:
'''   1. CargarResumenDia        -> contadores del empleado para un día y asunto.
'''   2. CargarDetalle           -> filas concretas detrás de cada contador (alcances, remesas,
'''      informes, PDFs, LorneRel) para que el usuario pueda hacer doble clic.
'''   3. CargarUnionesDeRegistro -> uniones incluidas en un registro del detalle.
''' El criterio es siempre "el empleado ha creado o actuado sobre el elemento ese día".
''' Las consultas recorren únicamente datos del empleado indicado y el asunto elegido.
''' </summary>
Public Module MiActividadPersonalConsultas

    ' ── Grupos: constantes y rótulos en castellano para mostrar ─────────────
    Public Const GrupoAlcances As String = "ALCANCES"
    Public Const GrupoRemesas As String = "REMESAS"
    Public Const GrupoInformes As String = "INFORMES"
    Public Const GrupoLorneRel As String = "LORNEREL"

    ''' <summary>
    ''' The SQL writes the group names as literals equal to these constants, so changing a
    ''' constant means changing every SELECT that emits it. Input is trimmed and compared in
    ''' upper case. An unknown group comes back unchanged, and Nothing becomes "".
    ''' </summary>
    Public Function EtiquetaGrupo(grupo As String) As String
        Select Case (If(grupo, "")).Trim().ToUpperInvariant()
            Case GrupoAlcances : Return "Alcances"
            Case GrupoRemesas : Return "Remesas"
            Case GrupoInformes : Return "Informes"
            Case GrupoLorneRel : Return "Informes LorneRel"
            Case Else : Return If(grupo, "")
        End Select
    End Function

    ''' <summary>
    ''' Un contador de la pestaña "Mi actividad": un concepto de un día concreto.
    ''' Clave sirve para saber qué pedir al hacer doble clic (ver CargarDetalle).
    ''' </summary>
    Public NotInheritable Class ContadorActividad
        Public Property Grupo As String = ""
        Public Property Concepto As String = ""
        Public Property Clave As String = ""
        Public Property Valor As Integer
    End Class

    ''' <summary>
    ''' Calcula todos los contadores de actividad de un empleado en un día y asunto.
    ''' Una consulta por cada concepto (alcances, remesas, informes, PDFs, LorneRel):
    ''' elementos creados por el empleado ese día y acciones suyas sobre ellos
    ''' (añadir/sacar uniones, eliminaciones).
    ''' Devuelve una fila por concepto; si la consulta no devuelve tabla, lista vacía.
    ''' </summary>
    Public Function CargarResumenDia(funciones As Funciones, idAsunto As Integer,
                                     codEmpleado As String, dia As Date) As List(Of ContadorActividad)
        Dim resultado As New List(Of ContadorActividad)
        ' A missing Funciones or a non-positive asunto returns an empty list without querying.
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return resultado

        Dim emp As String = (If(codEmpleado, "")).Trim()
        ' A code that is blank after trimming also returns an empty list without querying.
        If emp = "" Then Return resultado

        Dim dt As DataTable = funciones.Consulta_datatable(SqlResumenDia(idAsunto, emp, dia))
        ' A Nothing table is treated the same as no rows.
        If dt Is Nothing Then Return resultado

        ' Rows are read by column name. The counters appear in the order the server returns
        ' the parts.
        For Each fila As DataRow In dt.Rows
            resultado.Add(New ContadorActividad() With {
                .Grupo = TextoDb(fila, "grupo"),
                .Concepto = TextoDb(fila, "concepto"),
                .Clave = TextoDb(fila, "clave"),
                .Valor = EnteroDb(fila, "n")
            })
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Construye el SQL unificado (UNION ALL) que devuelve las 17 filas de actividad del
    ''' empleado para un día y asunto concretos. Las columnas son siempre:
    ''' grupo (rótulo literal) · concepto (rótulo literal) · clave (id interno) · n (contador).
    ''' La clave permite a CargarDetalle saber qué pedir al hacer doble clic.
    ''' </summary>
    Private Function SqlResumenDia(idAsunto As Integer, emp As String, dia As Date) As String
        Dim asuntoIsId As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim empTexto As String = SqlEmpleadoTexto(emp)
        ' The alcance tables and the production lot table take the text form, and every other
        ' table takes the numeric form. A code that is not a plain integer still matches the
        ' text-form parts but counts 0 in all the others.
        Dim empNumero As String = SqlEmpleadoNumero(emp)

        ' Each part is an aggregate without GROUP BY, so it returns exactly one row even when
        ' nothing matches. The joined query therefore always yields 17 rows, zero counts
        ' included. Column names come from the first SELECT only, so every later part must
        ' keep the same four columns in the same order.
        Dim partes As New List(Of String)
        ' ── Alcances: creados / uniones sobre ellos / eliminados ─────────────────────
        partes.Add("SELECT 'ALCANCES' AS grupo, 'Alcances creados' AS concepto, 'alc_nuevos' AS clave, COUNT(*) AS n " &
                   "FROM DodoM_porcentaje_end_alcance " &
                   "WHERE id_asunto = " & asuntoIsId &
                   " AND f_eliminar IS NULL AND e_crear = " & empTexto &
                   " AND " & RangoDia("f_crear", dia))
        ' This counts relation rows, so a scope holding 40 active unions adds 40. Only scopes
        ' that themselves count as created that day contribute.
        partes.Add("SELECT 'ALCANCES', 'Uniones incluidas en ellos', 'alc_uniones', COUNT(*) " &
                   "FROM DodoM_porcentaje_end_alcance al " &
                   "INNER JOIN DodoM_porcentaje_end_alcance_union au ON au.id_alcance = al.id_alcance AND au.f_eliminar IS NULL " &
                   "WHERE al.id_asunto = " & asuntoIsId &
                   " AND al.f_eliminar IS NULL AND al.e_crear = " & empTexto &
                   " AND " & RangoDia("al.f_crear", dia))
        ' Las eliminaciones de alcance registran al empleado en e_modif, así que
        ' se cuenta por esa columna y por f_modif.
        partes.Add("SELECT 'ALCANCES', 'Alcances eliminados', 'alc_elim', COUNT(*) " &
                   "FROM DodoM_porcentaje_end_alcance " &
                   "WHERE id_asunto = " & asuntoIsId &
                   " AND f_eliminar IS NOT NULL AND e_modif = " & empTexto &
                   " AND " & RangoDia("f_modif", dia))

        ' ── Remesas ──────────────────────────────────────────────────────────────────
        partes.Add("SELECT 'REMESAS', 'Remesas creadas', 'rem_nuevas', COUNT(*) " &
                   "FROM gstpr_wm_end_remesas WHERE id_asunto = " & asuntoIsId &
                   " AND f_eliminar IS NULL AND e_crear = " & empNumero &
                   " AND " & RangoDia("f_crear", dia))
        ' Las filas de relación (gstpr_wm_end_requeridos_r_i) se cruzan con la cabecera
        ' de la remesa para filtrar por asunto.
        partes.Add("SELECT 'REMESAS', 'Uniones añadidas a remesa', 'rem_add', COUNT(*) " &
                   "FROM gstpr_wm_end_requeridos_r_i ri " &
                   "INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri.id_end_remesa AND rem.id_asunto = " & asuntoIsId &
                   " WHERE ri.f_eliminar IS NULL AND ri.e_crear = " & empNumero &
                   " AND " & RangoDia("ri.f_crear", dia))
        ' This counts by e_eliminar and the day of f_eliminar, not by who created the relation
        ' row. Removing someone else's assignment counts for the person who removed it.
        partes.Add("SELECT 'REMESAS', 'Uniones sacadas o cambiadas de remesa', 'rem_out', COUNT(*) " &
                   "FROM gstpr_wm_end_requeridos_r_i ri " &
                   "INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri.id_end_remesa AND rem.id_asunto = " & asuntoIsId &
                   " WHERE ri.f_eliminar IS NOT NULL AND ri.e_eliminar = " & empNumero &
                   " AND " & RangoDia("ri.f_eliminar", dia))
        partes.Add("SELECT 'REMESAS', 'Remesas eliminadas', 'rem_elim', COUNT(*) " &
                   "FROM gstpr_wm_end_remesas WHERE id_asunto = " & asuntoIsId &
                   " AND e_eliminar = " & empNumero &
                   " AND " & RangoDia("f_eliminar", dia))

        ' ── Informes ─────────────────────────────────────────────────────────────────
        partes.Add("SELECT 'INFORMES', 'Informes creados', 'inf_nuevos', COUNT(*) " &
                   "FROM gstpr_wm_end_informes WHERE id_asunto = " & asuntoIsId &
                   " AND f_eliminar IS NULL AND e_crear = " & empNumero &
                   " AND " & RangoDia("f_crear", dia))
        ' Las filas de relación uniones<->informe se cruzan con la cabecera del informe
        ' para filtrar por asunto, igual que en REMESAS.
        partes.Add("SELECT 'INFORMES', 'Uniones asignadas a informe', 'inf_add', COUNT(*) " &
                   "FROM gstpr_wm_end_requeridos_r_i ri " &
                   "INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.id_asunto = " & asuntoIsId &
                   " WHERE ri.f_eliminar IS NULL AND ri.e_crear = " & empNumero &
                   " AND " & RangoDia("ri.f_crear", dia))
        partes.Add("SELECT 'INFORMES', 'Uniones quitadas o cambiadas de informe', 'inf_out', COUNT(*) " &
                   "FROM gstpr_wm_end_requeridos_r_i ri " &
                   "INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.id_asunto = " & asuntoIsId &
                   " WHERE ri.f_eliminar IS NOT NULL AND ri.e_eliminar = " & empNumero &
                   " AND " & RangoDia("ri.f_eliminar", dia))
        ' Uploads are attributed by u.id_empleado_upload and the day of u.fh_upload. The link
        ' row must be active and the informe must belong to the asunto. One upload linked to
        ' two informes of the asunto counts twice, once per join row.
        partes.Add("SELECT 'INFORMES', 'PDF subidos', 'inf_pdf', COUNT(*) " &
                   "FROM uploads u " &
                   "INNER JOIN wm_uploads_informes_laboratorio w ON w.id_upload = u.id_upload AND w.f_eliminar IS NULL " &
                   "INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = w.id_end_informe AND inf.id_asunto = " & asuntoIsId &
                   " WHERE u.id_empleado_upload = " & empNumero &
                   " AND " & RangoDia("u.fh_upload", dia))
        partes.Add("SELECT 'INFORMES', 'Informes eliminados', 'inf_elim', COUNT(*) " &
                   "FROM gstpr_wm_end_informes WHERE id_asunto = " & asuntoIsId &
                   " AND e_eliminar = " & empNumero &
                   " AND " & RangoDia("f_eliminar", dia))

        ' ── LorneRel: encolados / pendientes / subidos / errores / ficheros lote ───
        ' Las filas de la cola identifican al empleado por e_crear. Encolados y
        ' pendientes se fechan por f_crear; subidos por f_subida; errores por
        ' f_subida o, si no la hay, por f_crear.
        partes.Add("SELECT 'LORNEREL', 'Informes encolados', 'ep_encolados', COUNT(*) " &
                   "FROM DodoM_lornerel_cola_subida WHERE id_asunto = " & asuntoIsId &
                   " AND f_eliminar IS NULL AND e_crear = " & empNumero &
                   " AND " & RangoDia("f_crear", dia))
        ' This is a subset of ep_encolados: the same filters plus the three still-open states.
        partes.Add("SELECT 'LORNEREL', 'De lo encolado, pendiente de subir', 'ep_pend', COUNT(*) " &
                   "FROM DodoM_lornerel_cola_subida WHERE id_asunto = " & asuntoIsId &
                   " AND f_eliminar IS NULL AND e_crear = " & empNumero &
                   " AND " & RangoDia("f_crear", dia) &
                   " AND estado IN ('PENDIENTE', 'AUTORIZADO', 'EN_PROCESO')")
        ' Aquí la fecha es f_subida (el momento real de subida), no f_crear, igual que
        ' en el detalle de esta clave.
        partes.Add("SELECT 'LORNEREL', 'Subidos a LorneRel', 'ep_subidos', COUNT(*) " &
                   "FROM DodoM_lornerel_cola_subida WHERE id_asunto = " & asuntoIsId &
                   " AND f_eliminar IS NULL AND e_crear = " & empNumero &
                   " AND estado = 'SUBIDO' AND " & RangoDia("f_subida", dia))
        ' A row with no f_subida is dated by f_crear.
        partes.Add("SELECT 'LORNEREL', 'Con error de subida', 'ep_error', COUNT(*) " &
                   "FROM DodoM_lornerel_cola_subida WHERE id_asunto = " & asuntoIsId &
                   " AND f_eliminar IS NULL AND e_crear = " & empNumero &
                   " AND estado = 'ERROR' AND " & RangoDia("IFNULL(f_subida, f_crear)", dia))
        partes.Add("SELECT 'LORNEREL', 'Ficheros de producción generados', 'ep_ficheros', COUNT(*) " &
                   "FROM DodoM_cliente_uniones_envio_lote WHERE id_asunto = " & asuntoIsId &
                   " AND e_crear = " & empTexto &
                   " AND " & RangoDia("f_crear", dia))

        ' UNION ALL skips the duplicate-removal pass. No rows could merge anyway, because each
        ' part carries its own clave.
        Return String.Join(" UNION ALL ", partes)
    End Function

    ''' <summary>
    ''' Lista detallada de registros detrás de un contador (al hacer doble clic en una fila
    ''' del resumen). Cada clave genera una SELECT distinta que solo devuelve los datos que
    ''' el usuario reconoce (id, códigos, hora corta) para no inflar el grid. Las consultas
    ''' de uniones llevan LIMIT para no traer miles de filas.
    ''' </summary>
    Public Function CargarDetalle(funciones As Funciones, idAsunto As Integer,
                                  codEmpleado As String, dia As Date, clave As String) As DataTable
        If funciones Is Nothing OrElse idAsunto <= 0 Then Return Nothing
        Dim emp As String = (If(codEmpleado, "")).Trim()
        If emp = "" Then Return Nothing

        ' The key is trimmed, so " rem_add " still matches.
        Dim sql As String = SqlDetalle(idAsunto, emp, dia, (If(clave, "")).Trim())
        ' A key with no query returns Nothing instead of an empty table.
        If sql = "" Then Return Nothing
        Return funciones.Consulta_datatable(sql)
    End Function

    Private Function SqlDetalle(idAsunto As Integer, emp As String, dia As Date, clave As String) As String
        Dim asuntoIsId As String = idAsunto.ToString(CultureInfo.InvariantCulture)
        Dim empTexto As String = SqlEmpleadoTexto(emp)
        Dim empNumero As String = SqlEmpleadoNumero(emp)

        ' These keys must match the clave literals written in SqlResumenDia, or a double click
        ' on that counter gets Nothing. A key that matches no Case falls through to the empty
        ' string at the end.
        Select Case clave
            ' Las dos variantes "alc_nuevos" y "alc_elim" devuelven exactamente las
            ' mismas columnas (el id del alcance, el nombre, el técnico, filas/pares
            ' y si tiene la marca completa), así que las agrupamos en una única rama.
            Case "alc_nuevos", "alc_elim"
                Dim crit As String = If(clave = "alc_nuevos",
                    "al.f_eliminar IS NULL AND al.e_crear = " & empTexto & " AND " & RangoDia("al.f_crear", dia),
                    "al.f_eliminar IS NOT NULL AND al.e_modif = " & empTexto & " AND " & RangoDia("al.f_modif", dia))
                ' The key is quoted into the SQL only after it has matched one of this Case's
                ' literals, so the server compares two fixed strings to pick the time column.
                ' Hora is zero-padded 24-hour text, so sorting it as text matches time order:
                ' '09:05' comes before '14:30'.
                Return "SELECT al.id_alcance AS id, " &
                       "CONVERT(al.nombre USING latin1) AS alcance, " &
                       "CONVERT(IFNULL(al.nombre_tecnico, '') USING latin1) AS tecnico, " &
                       "al.n_filas AS filas, al.n_pares AS pares, " &
                       "IF(IFNULL(al.welding_completo, 0) = 1, 'Welding completo', 'Pendientes') AS modo, " &
                       "DATE_FORMAT(IF('" & clave & "' = 'alc_nuevos', al.f_crear, al.f_modif), '%H:%i') AS hora " &
                       "FROM DodoM_porcentaje_end_alcance al " &
                       "WHERE al.id_asunto = " & asuntoIsId & " AND " & crit & " " &
                       "ORDER BY hora DESC"

            Case "alc_uniones"
                ' This uses the same filter as the alc_uniones counter but is capped at 2000
                ' rows. A counter of 2500 therefore opens only 2000 rows.
                Return "SELECT au.id_alcance AS id, " &
                       "CONVERT(al.nombre USING latin1) AS alcance, " &
                       "CONVERT(au.cod_isometrico USING latin1) AS isometrico, " &
                       "CONVERT(IFNULL(au.cod_tramo, '') USING latin1) AS tramo, " &
                       "CONVERT(au.cod_union USING latin1) AS union_cod, " &
                       "CONVERT(IFNULL(au.cod_end, '') USING latin1) AS cod_end " &
                       "FROM DodoM_porcentaje_end_alcance al " &
                       "INNER JOIN DodoM_porcentaje_end_alcance_union au ON au.id_alcance = al.id_alcance AND au.f_eliminar IS NULL " &
                       "WHERE al.id_asunto = " & asuntoIsId &
                       " AND al.f_eliminar IS NULL AND al.e_crear = " & empTexto &
                       " AND " & RangoDia("al.f_crear", dia) & " " &
                       "ORDER BY isometrico, union_cod LIMIT 2000"

            ' Las dos variantes "rem_nuevas" y "rem_elim" comparten las mismas columnas
            ' (id, cod_end_remesa, tecnica_rx, marca general y nº de uniones asignadas).
            ' El número de uniones cuenta solo las filas activas (no anuladas) de la
            ' relación con la remesa.
            Case "rem_nuevas", "rem_elim"
                ' The elimination branch selects only by e_eliminar and the day of f_eliminar.
                ' The uniones subquery counts active relation rows at query time, not as they
                ' stood on dia.
                Dim crit As String = If(clave = "rem_nuevas",
                    "rem.f_eliminar IS NULL AND rem.e_crear = " & empNumero & " AND " & RangoDia("rem.f_crear", dia),
                    "rem.e_eliminar = " & empNumero & " AND " & RangoDia("rem.f_eliminar", dia))
                Return "SELECT rem.id_end_remesa AS id, " &
                       "CONVERT(rem.cod_end_remesa USING latin1) AS remesa, " &
                       "CONVERT(IFNULL(rem.tecnica_rx, '') USING latin1) AS tecnica, " &
                       "IF(IFNULL(rem.is_general, 0) = 1, 'General', '') AS general, " &
                       "(SELECT COUNT(*) FROM gstpr_wm_end_requeridos_r_i ri2 " &
                       " WHERE ri2.id_end_remesa = rem.id_end_remesa AND ri2.f_eliminar IS NULL) AS uniones, " &
                       "DATE_FORMAT(IF('" & clave & "' = 'rem_nuevas', rem.f_crear, rem.f_eliminar), '%H:%i') AS hora " &
                       "FROM gstpr_wm_end_remesas rem " &
                       "WHERE rem.id_asunto = " & asuntoIsId &
                       " AND " & crit & " " &
                       "ORDER BY hora DESC"

            ' Las dos variantes "rem_add" y "rem_out" comparten columnas (remesa, unión con
            ' sus códigos y la hora). Los códigos de la unión salen de SelectCodigosUnion y
            ' JoinCodigosUnion. La hora se toma de f_crear en las altas y de f_eliminar
            ' en las bajas.
            Case "rem_add", "rem_out"
                ' Hora comes from the same column the filter uses, so every row shows a time
                ' inside the chosen day.
                Dim crit As String = If(clave = "rem_add",
                    "ri.f_eliminar IS NULL AND ri.e_crear = " & empNumero & " AND " & RangoDia("ri.f_crear", dia),
                    "ri.f_eliminar IS NOT NULL AND ri.e_eliminar = " & empNumero & " AND " & RangoDia("ri.f_eliminar", dia))
                Return "SELECT rem.id_end_remesa AS id, " &
                       "CONVERT(rem.cod_end_remesa USING latin1) AS remesa, " &
                       SelectCodigosUnion() &
                       "DATE_FORMAT(IF('" & clave & "' = 'rem_add', ri.f_crear, ri.f_eliminar), '%H:%i') AS hora " &
                       "FROM gstpr_wm_end_requeridos_r_i ri " &
                       "INNER JOIN gstpr_wm_end_remesas rem ON rem.id_end_remesa = ri.id_end_remesa AND rem.id_asunto = " & asuntoIsId & " " &
                       JoinCodigosUnion() &
                       "WHERE " & crit & " " &
                       "ORDER BY hora DESC, isometrico, union_cod LIMIT 2000"

            ' Las dos variantes de informe siguen el mismo esquema que las remesas
            ' (cabecera + recuento de uniones y de PDF asociados).
            Case "inf_nuevos", "inf_elim"
                Dim crit As String = If(clave = "inf_nuevos",
                    "inf.f_eliminar IS NULL AND inf.e_crear = " & empNumero & " AND " & RangoDia("inf.f_crear", dia),
                    "inf.e_eliminar = " & empNumero & " AND " & RangoDia("inf.f_eliminar", dia))
                Return "SELECT inf.id_end_informe AS id, " &
                       "CONVERT(inf.cod_end_informe USING latin1) AS informe, " &
                       "(SELECT COUNT(*) FROM gstpr_wm_end_requeridos_r_i ri2 " &
                       " WHERE ri2.id_end_informe = inf.id_end_informe AND ri2.f_eliminar IS NULL) AS uniones, " &
                       "(SELECT COUNT(*) FROM wm_uploads_informes_laboratorio w2 " &
                       " WHERE w2.id_end_informe = inf.id_end_informe AND w2.f_eliminar IS NULL) AS pdf, " &
                       "DATE_FORMAT(IF('" & clave & "' = 'inf_nuevos', inf.f_crear, inf.f_eliminar), '%H:%i') AS hora " &
                       "FROM gstpr_wm_end_informes inf " &
                       "WHERE inf.id_asunto = " & asuntoIsId &
                       " AND " & crit & " " &
                       "ORDER BY hora DESC"

            ' Las dos variantes "inf_add" y "inf_out" están en la relación uniones<->
            ' informe igual que "rem_add"/"rem_out" en las remesas: alta por f_crear,
            ' baja por f_eliminar. La hora se monta en consecuencia.
            Case "inf_add", "inf_out"
                Dim crit As String = If(clave = "inf_add",
                    "ri.f_eliminar IS NULL AND ri.e_crear = " & empNumero & " AND " & RangoDia("ri.f_crear", dia),
                    "ri.f_eliminar IS NOT NULL AND ri.e_eliminar = " & empNumero & " AND " & RangoDia("ri.f_eliminar", dia))
                Return "SELECT inf.id_end_informe AS id, " &
                       "CONVERT(inf.cod_end_informe USING latin1) AS informe, " &
                       SelectCodigosUnion() &
                       "DATE_FORMAT(IF('" & clave & "' = 'inf_add', ri.f_crear, ri.f_eliminar), '%H:%i') AS hora " &
                       "FROM gstpr_wm_end_requeridos_r_i ri " &
                       "INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = ri.id_end_informe AND inf.id_asunto = " & asuntoIsId & " " &
                       JoinCodigosUnion() &
                       "WHERE " & crit & " " &
                       "ORDER BY hora DESC, isometrico, union_cod LIMIT 2000"

            Case "inf_pdf"
                ' Kb rounds bytes divided by 1024: 1536 bytes gives 2, 500 bytes gives 0, and
                ' a NULL size gives 0.
                Return "SELECT inf.id_end_informe AS id, " &
                       "CONVERT(inf.cod_end_informe USING latin1) AS informe, " &
                       "CONVERT(u.nombre_fichero USING latin1) AS fichero, " &
                       "CONVERT(IFNULL(u.extension, '') USING latin1) AS ext, " &
                       "ROUND(IFNULL(u.tam_bytes, 0) / 1024) AS kb, " &
                       "DATE_FORMAT(u.fh_upload, '%H:%i') AS hora " &
                       "FROM uploads u " &
                       "INNER JOIN wm_uploads_informes_laboratorio w ON w.id_upload = u.id_upload AND w.f_eliminar IS NULL " &
                       "INNER JOIN gstpr_wm_end_informes inf ON inf.id_end_informe = w.id_end_informe AND inf.id_asunto = " & asuntoIsId &
                       " WHERE u.id_empleado_upload = " & empNumero &
                       " AND " & RangoDia("u.fh_upload", dia) & " " &
                       "ORDER BY hora DESC"

            ' Cola LorneRel: cada fila identifica al empleado por e_crear y el filtro por
            ' día usa el mismo campo que el contador de cada concepto (f_crear para
            ' encolados/pendientes, f_subida para subidos, f_subida o f_crear para
            ' errores), así lo que se cuenta coincide con las filas que se abren al
            ' hacer doble clic. La hora mostrada es f_subida o, si no la hay, f_crear.
            Case "ep_encolados", "ep_pend", "ep_subidos", "ep_error"
                ' Case Else covers only ep_encolados, because the outer Case admits just these
                ' four keys.
                Dim critica As String
                Select Case clave
                    Case "ep_pend"
                        critica = RangoDia("c.f_crear", dia) & " AND c.estado IN ('PENDIENTE', 'AUTORIZADO', 'EN_PROCESO')"
                    Case "ep_subidos"
                        critica = "c.estado = 'SUBIDO' AND " & RangoDia("c.f_subida", dia)
                    Case "ep_error"
                        critica = "c.estado = 'ERROR' AND " & RangoDia("IFNULL(c.f_subida, c.f_crear)", dia)
                    Case Else
                        critica = RangoDia("c.f_crear", dia)
                End Select
                Return "SELECT c.id_cola AS id, " &
                       "CONVERT(c.cod_isometrico USING latin1) AS isometrico, " &
                       "CONVERT(IFNULL(c.cod_tramo, '') USING latin1) AS tramo, " &
                       "CONVERT(c.cod_union USING latin1) AS union_cod, " &
                       "CONVERT(c.cod_end USING latin1) AS cod_end, " &
                       "CONVERT(IFNULL(c.cod_informe, '') USING latin1) AS informe, " &
                       "CONVERT(c.estado USING latin1) AS estado, " &
                       "IFNULL(c.intentos, 0) AS intentos, " &
                       "CONVERT(IFNULL(c.resultado_subida, '') USING latin1) AS resultado, " &
                       "DATE_FORMAT(IFNULL(c.f_subida, c.f_crear), '%H:%i') AS hora " &
                       "FROM DodoM_lornerel_cola_subida c " &
                       "WHERE c.id_asunto = " & asuntoIsId &
                       " AND c.f_eliminar IS NULL AND c.e_crear = " & empNumero &
                       " AND " & critica & " " &
                       "ORDER BY hora DESC, isometrico, union_cod LIMIT 2000"

            Case "ep_ficheros"
                Return "SELECT l.id_envio_lote AS id, " &
                       "CONVERT(IFNULL(l.nombre_fichero, '') USING latin1) AS fichero, " &
                       "CONVERT(IFNULL(l.estado_lote, '') USING latin1) AS estado, " &
                       "IFNULL(l.total_uniones_fichero, 0) AS uniones, " &
                       "IFNULL(l.dwir_no, '') AS dwir, " &
                       "DATE_FORMAT(l.f_crear, '%H:%i') AS hora " &
                       "FROM DodoM_cliente_uniones_envio_lote l " &
                       "WHERE l.id_asunto = " & asuntoIsId &
                       " AND l.e_crear = " & empTexto &
                       " AND " & RangoDia("l.f_crear", dia) & " " &
                       "ORDER BY hora DESC"
        End Select

        Return ""
    End Function

    ''' <summary>
    ''' Indica si la clave admite expandir el grid detallado con filas-unión bajo
    ''' cada cabecera. Se usa para mostrar/ocultar el botón del selector del drill-down
    ''' sin tener que probar la SQL antes.
    ''' </summary>
    Public Function TieneUniones(clave As String) As Boolean
        ' This list must match the keys CargarUnionesDeRegistro handles. Any other key makes
        ' that function return Nothing.
        Select Case (If(clave, "")).Trim()
            Case "alc_nuevos", "alc_elim", "rem_nuevas", "rem_elim", "inf_nuevos", "inf_elim", "inf_pdf", "ep_ficheros"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Lista de uniones incluidas en un registro concreto (id = id del alcance / remesa /
    ''' informe / lote según corresponda a la clave). Estas filas se usan en modo
    ''' "detalle ampliado" (drill-down con padre/hijo en el grid), siempre bajo el registro
    ''' que el usuario ha desplegado: por eso no se filtra por empleado/fecha aquí, ya se
    ''' ha entrado al detalle desde la cabecera que sí filtró por empleado y día.
    ''' Devuelve Nothing si la clave no admite uniones.
    ''' </summary>
    Public Function CargarUnionesDeRegistro(funciones As Funciones, idAsunto As Integer,
                                            clave As String, id As Integer) As DataTable
        ' A non-positive id returns Nothing without querying.
        If funciones Is Nothing OrElse id <= 0 Then Return Nothing
        Dim idn As String = id.ToString(CultureInfo.InvariantCulture)
        ' Every branch that reaches the final call assigns sql; Case Else returns first.
        Dim sql As String
        Select Case (If(clave, "")).Trim()
            Case "alc_nuevos", "alc_elim"
                ' Las uniones del alcance; no devolvemos fechas porque las filas
                ' detalladas se piensan para revisar cuáles le corresponden.
                sql = "SELECT CONVERT(au.cod_isometrico USING latin1) AS isometrico, " &
                      "CONVERT(IFNULL(au.cod_tramo, '') USING latin1) AS tramo, " &
                      "CONVERT(au.cod_union USING latin1) AS union_cod, " &
                      "CONVERT(IFNULL(au.cod_end, '') USING latin1) AS cod_end " &
                      "FROM DodoM_porcentaje_end_alcance_union au " &
                      "WHERE au.id_alcance = " & idn & " AND au.f_eliminar IS NULL " &
                      "ORDER BY isometrico, union_cod LIMIT 2000"
            ' These rows are not filtered by day, so the date includes day and month; an
            ' addition can fall on a day other than the header's.
            Case "rem_nuevas", "rem_elim"
                ' Las uniones activas bajo esa remesa; no se repite el código de la
                ' remesa (ya está en el padre).
                sql = "SELECT " & SelectCodigosUnion() &
                      "DATE_FORMAT(ri.f_crear, '%d/%m %H:%i') AS anadida " &
                      "FROM gstpr_wm_end_requeridos_r_i ri " &
                      JoinCodigosUnion() &
                      "WHERE ri.id_end_remesa = " & idn & " AND ri.f_eliminar IS NULL " &
                      "ORDER BY isometrico, union_cod LIMIT 2000"
            ' An inf_pdf detail row carries the informe id, so it reuses the informe query.
            Case "inf_nuevos", "inf_elim", "inf_pdf"
                ' En informes se identifica a la unión igual que en remesas, con la
                ' fecha de alta de la relación (cuándo se asignó al informe).
                sql = "SELECT " & SelectCodigosUnion() &
                      "DATE_FORMAT(ri.f_crear, '%d/%m %H:%i') AS asignada " &
                      "FROM gstpr_wm_end_requeridos_r_i ri " &
                      JoinCodigosUnion() &
                      "WHERE ri.id_end_informe = " & idn & " AND ri.f_eliminar IS NULL " &
                      "ORDER BY isometrico, union_cod LIMIT 2000"
            ' Unions or isometricos soft-deleted since the lot was made are dropped by the
            ' inner joins. The rows listed can then be fewer than total_uniones_fichero shown
            ' in the header.
            Case "ep_ficheros"
                ' Las uniones que el fichero de producción incluye (están registradas en
                ' DodoM_cliente_uniones_envio_det a través del lote).
                sql = "SELECT CONVERT(i.cod_isometrico USING latin1) AS isometrico, " &
                      "CONVERT(u.cod_union USING latin1) AS union_cod, " &
                      "CONVERT(IFNULL(d.accion_envio, '') USING latin1) AS accion " &
                      "FROM DodoM_cliente_uniones_envio_det d " &
                      "INNER JOIN gstpr_wm_uniones u ON u.id_union = d.id_union AND u.f_eliminar IS NULL " &
                      "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL " &
                      "WHERE d.id_envio_lote = " & idn & " " &
                      "ORDER BY isometrico, union_cod LIMIT 2000"
            Case Else
                Return Nothing
        End Select
        Return funciones.Consulta_datatable(sql)
    End Function

    ''' <summary>
    ''' Bloque con las columnas habituales "isométrico / unión / end" para una unión
    ''' enlazada desde requeridos_r_i. Siempre el mismo orden y nombres, terminado en
    ''' coma para que quien lo use pueda seguir añadiendo sus propias columnas.
    ''' </summary>
    Private Function SelectCodigosUnion() As String
        ' These columns refer to aliases i, u and en, which exist only together with
        ' JoinCodigosUnion. The trailing comma needs at least one more column after it, and
        ' every caller adds a date column.
        Return "CONVERT(i.cod_isometrico USING latin1) AS isometrico, " &
               "CONVERT(u.cod_union USING latin1) AS union_cod, " &
               "CONVERT(IFNULL(en.cod_end, '') USING latin1) AS cod_end, "
    End Function

    ''' <summary>
    ''' Bloque con los JOIN necesarios para acompañar a <code>SelectCodigosUnion</code>:
    ''' requerido, unión, isométrico (y un LEFT al end porque a veces un requerido
    ''' está sin end asignado). Parte de la tabla de relación con alias ri.
    ''' </summary>
    Private Function JoinCodigosUnion() As String
        ' This expects the relation table aliased ri in the FROM clause. None of these joins
        ' test f_eliminar, so codes still show for soft-deleted uniones, requeridos or
        ' isometricos.
        Return "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido " &
               "INNER JOIN gstpr_wm_uniones u ON u.id_union = rq.id_union " &
               "INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico " &
               "LEFT JOIN gstpr_wm_end en ON en.id_end = rq.id_end "
    End Function

    ' ── Utilidades SQL ───────────────────────────────────────────────────────────
    ' Envuelve el filtro por día: columna >= 00:00 del día y < 00:00 del día siguiente.
    Private Function RangoDia(campo As String, dia As Date) As String
        ' Any time part of dia is dropped. The range is half-open: midnight of the chosen day
        ' is included and midnight of the next day is not, so each instant belongs to exactly
        ' one day. AddDays rolls over month and year ends, and the invariant culture keeps the
        ' text independent of regional settings.
        Dim iniFiltro As String = dia.Date.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        Dim finFiltro As String = dia.Date.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        Return campo & " >= '" & iniFiltro & "' AND " & campo & " < '" & finFiltro & "'"
    End Function

    ' Compara el código de empleado como texto (campo varchar, ej. "1994"). Escapa las
    ' barras invertidas y las comillas simples por seguridad.
    Private Function SqlEmpleadoTexto(emp As String) As String
        ' MySQL treats a backslash inside a string literal as an escape by default, so
        ' backslashes are doubled. Single quotes are doubled so they stay inside the literal.
        ' For example ab'c becomes 'ab''c' and a\b becomes 'a\\b'.
        Return "'" & emp.Trim().Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    ' Compara el código de empleado como número cuando las tablas lo guardan como
    ' entero. Si el código no es un entero válido, devuelve NULL y la comparación
    ' no coincide con ninguna fila.
    Private Function SqlEmpleadoNumero(emp As String) As String
        Dim valor As Long
        ' A code such as " 0012 " becomes 12 and matches the integer 12. A code with letters,
        ' or one beyond the Long range, becomes NULL. A comparison with NULL is never true in
        ' SQL, so every numeric-column count for that code is 0.
        If Long.TryParse(emp.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, valor) Then
            Return valor.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    Private Function TextoDb(row As DataRow, col As String) As String
        ' A missing column or NULL gives "" rather than an error, so a renamed column yields
        ' blank text without failing.
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return ""
        Return Convert.ToString(row(col), CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' COUNT(*) arrives as a 64-bit integer, and going through text accepts any integer type. A
    ''' value above 2147483647 fails the parse and yields 0, the same as a missing column or
    ''' NULL.
    ''' </summary>
    Private Function EnteroDb(row As DataRow, col As String) As Integer
        If row Is Nothing OrElse Not row.Table.Columns.Contains(col) OrElse row.IsNull(col) Then Return 0
        Dim n As Integer
        Integer.TryParse(Convert.ToString(row(col), CultureInfo.InvariantCulture),
                         NumberStyles.Integer, CultureInfo.InvariantCulture, n)
        Return n
    End Function

End Module
