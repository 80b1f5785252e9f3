' Helpers on the partial Funciones class work over SQL, DataTables and grids. One helper marks
' hashed files so they stay out of a dump, and another builds a multi-statement MySQL script that
' summarises the circuits of the current asunto. That script only returns text, so the caller must
' run it as one batch and read the rows produced by its final EXECUTE. The DataTable helpers copy
' columns, filter rows, or push Hashtable values into matching rows. The grid helpers recolour
' AutoFilter column headers whose column appears in the BindingSource filter, and re-run after
' each list change or mouse-up.
Imports System.Text.RegularExpressions
Imports MySqlConnector
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices

Partial Public Class Funciones

    ''' <summary>
    ''' Collects every id_hash_file value from the given Hashtables, sets those rows to
    ''' is_gestionado '2' and renames their hash_file, then returns the affected-row count from
    ''' ejecutar_update. Other keys in the Hashtables are ignored, and an id that appears twice is
    ''' simply listed twice in the IN clause.
    ''' </summary>
    Public Function marcar_ficheros_para_no_volcar(ByVal list_informes_no_volcar As List(Of Hashtable)) As Integer
        Dim ids_hash_ficheros_a_borrar As New List(Of String)()
        For Each hash As Hashtable In list_informes_no_volcar
            For Each registro As DictionaryEntry In hash
                If registro.Key = "id_hash_file" Then
                    ' Backslashes are doubled before quotes are doubled, so each id becomes a
                    ' MySQL string literal. For example, a\b'c becomes 'a\\b''c'.
                    ids_hash_ficheros_a_borrar.Add("'" & Replace(Replace(CStr(registro.Value), "\", "\\"), "'", "''") & "'")
                End If
            Next
        Next

        ' Rnd with a positive argument gives the next number of the random sequence. Its text is
        ' appended after '_eliminado', so a marked hash_file no longer equals its previous value.
        Dim aleatorio As String = Rnd(10000)

        'update de ficheros a no participar en el volcado
        Dim filas_modificadas As Integer = ejecutar_update("UPDATE DodoM_mail_uids_email_hash_files SET is_gestionado = '2', hash_file = CONCAT(hash_file, '_eliminado', " & aleatorio & ") WHERE id_hash_file IN (" & String.Join(",", ids_hash_ficheros_a_borrar) & ");")

        ' The message box blocks until it is dismissed and shows even when no row changed, so the
        ' count is returned only after the user closes it.
        MsgBox("Proceso terminado")
        Return filas_modificadas
    End Function

    ''' <summary>
    ''' Returns a single MySQL script as text. desglose 1 gives one row per circuit and contract
    ''' unit, 2 gives totals per zone, and any other value gives one row per circuit with its units
    ''' joined. When referenciaInterna is True, the cod_circuito column comes from
    ''' CircuitoReferencia instead of ct.cod_circuito.
    ''' </summary>
    Public Function consulta_resumen_circuitos(ByVal desglose As Integer, Optional referenciaInterna As Boolean = False) As String
        Dim select_cod_circuito = If(referenciaInterna, CircuitoReferencia.SqlReferenciaInternaEscapada("ct") & " AS cod_circuito", "ct.cod_circuito")
        ' This expression serves as both the id_circuito value and the GROUP BY key in the
        ' pulgadas and tramo subqueries, so both group on the same circuit id that the outer joins
        ' compare against.
        Dim select_id_circuito = CircuitoSpoolAsignacion.SqlColIdCircuitoUnion(_asunto, "trm")
        Dim left_ct_u = CircuitoSpoolAsignacion.SqlLeftJoinUnionesPorCircuito("ct", _asunto, "trm")
        Dim from_u = "FROM gstpr_wm_uniones AS u " & CircuitoSpoolAsignacion.SqlPrefijoTramoUnion(_asunto, "trm")
        ' from_trm is pasted inside the quoted CONCAT that builds @sql_final. That is why its
        ' quotes are written as \' and why ', @id_asunto, ' closes the literal, inserts the
        ' variable, and reopens the literal. Only unions whose cod_union contains ST count, and a
        ' union is mounted when any of its four dates is set. For example, ST weights 2, 3 and 5
        ' with only the 3 welded give 10 total, 3 mounted and 7 pending.
        Dim from_trm = "(SELECT " & select_id_circuito & " AS id_circuito, i.id_contrato_unidad, SUM(IF(u.cod_union LIKE \'%ST%\', gu.peso, 0)) AS metros_totales, SUM(IF(u.cod_union LIKE \'%ST%\' AND (p.fecha_soldado IS NOT NULL OR p.fecha_armado IS NOT NULL OR p.fecha_punteado IS NOT NULL OR p.fecha_embridado IS NOT NULL), gu.peso, 0)) AS metros_montados, SUM(IF(u.cod_union LIKE \'%ST%\', gu.peso, 0)) - SUM(IF(u.cod_union LIKE \'%ST%\' AND (p.fecha_soldado IS NOT NULL OR p.fecha_armado IS NOT NULL OR p.fecha_punteado IS NOT NULL OR p.fecha_embridado IS NOT NULL), gu.peso, 0)) AS metros_pendientes " & from_u & "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales AS gu ON gu.id_union = u.id_union AND gu.f_eliminar IS NULL LEFT JOIN gstpr_wm_datos_produccion_union AS p ON p.id_union = u.id_union AND p.f_eliminar IS NULL LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL WHERE u.f_eliminar IS NULL AND EXISTS (SELECT 1 FROM DodoM_tipificado_tareas_iso ti INNER JOIN DodoM_tipificado_tareas t ON t.id_tipificado_tarea = ti.id_tipificado_tarea AND t.f_eliminar IS NULL WHERE ti.id_isometrico = u.id_isometrico AND t.id_tarea_tipo = 10 AND t.id_unidad_equipo IN (SELECT id_unidad_equipo FROM DodoM_norravex_unidad_equipo WHERE id_contrato_unidad IN (SELECT id_contrato_unidad FROM DodoM_norravex_contrato_unidad WHERE id_contrato_cliente IN (SELECT id_contrato_cliente FROM DodoM_contrato_cliente WHERE id_asunto = ', @id_asunto, ')))) GROUP BY " & select_id_circuito & ")"
        Dim group_by_circuitos = "GROUP BY " & select_id_circuito
        Dim group_by_circuitos_unidades = "GROUP BY ct.id_circuito"
        Dim order_by_desglose = ""
        ' In the default mode, only contract units of this asunto join, ordered by priority, and
        ' their abbreviations are later merged per circuit.
        Dim left_join_unidades = "LEFT JOIN (SELECT c.id_contrato_unidad, u.id_unidad, u.abreviatura, c.prioridad, c.orden_prioridad FROM DodoM_norravex_contrato_unidad AS c 
  LEFT JOIN DodoM_contrato_cliente as cc on cc.id_contrato_cliente=c.id_contrato_cliente 
  LEFT JOIN DodoM_norravex_unidad as u on u.id_unidad=c.id_unidad 
  WHERE c.f_eliminar IS NULL AND cc.id_asunto = @id_asunto ORDER BY c.prioridad ASC, c.orden_prioridad ASC) AS c ON c.id_contrato_unidad = i.id_contrato_unidad"
        ' GROUP_CONCAT lists each unit abbreviation once, in priority then orden_prioridad order.
        ' The first entry is therefore the highest-priority unit.
        Dim select_cod_unidad = " GROUP_CONCAT(DISTINCT c.abreviatura ORDER BY c.prioridad ASC, c.orden_prioridad ASC) as cod_unidad, "
        Dim select_grupo = ""
        Dim grupo_cfm = ""
        ' Per-unit breakdown. The pulgadas CTE is also grouped by contract unit and joined on it,
        ' so each output row carries only that unit's inches rather than the whole circuit's.
        If desglose = 1 Then
            group_by_circuitos = "GROUP BY " & select_id_circuito & ", i.id_contrato_unidad"
            group_by_circuitos_unidades = "GROUP BY ct.id_circuito, c.abreviatura"
            order_by_desglose = "AND pg.id_contrato_unidad=i.id_contrato_unidad"
            left_join_unidades = " LEFT JOIN (SELECT c.id_contrato_unidad, p.id_unidad, p.abreviatura FROM DodoM_norravex_contrato_unidad AS c 
LEFT JOIN DodoM_norravex_unidad AS p ON p.id_unidad = c.id_unidad AND p.f_eliminar IS NULL WHERE c.f_eliminar IS NULL) AS c ON c.id_contrato_unidad = i.id_contrato_unidad "
            select_cod_unidad = " c.abreviatura as cod_unidad, "
        End If
        ' Appends a cf CTE around the main SELECT and regroups it by the first two characters of
        ' cod_unidad. Ptes_LF_SOLVIREL counts circuits with an emitidas date minus those with a
        ' corregidas date, so 5 emitted and 3 corrected give 2.
        If desglose = 2 Then
            ' select_grupo lands right after the pulgadas CTE closes, so the main SELECT becomes
            ' the body of a cf CTE. Because the unit join stays in its default form here,
            ' cod_unidad is the priority-ordered list. For example, AB12,CD34 gives the zone AB.
            select_grupo = ", cf as ( "
            grupo_cfm = ")
SELECT 
LEFT(cod_unidad, 2) AS Zona
, COUNT(cf.id_circuito) as Total_Circuitos
, sum(IF(STR_TO_DATE(cf.Aceptado, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as Aceptado
, sum(IF(STR_TO_DATE(cf.Fin_mecanico, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as Terminado_Mecanicamente
-- , sum(IF(STR_TO_DATE(cf.emitidas_SOLVIREL_A, \'%Y-%m-%d\') IS NOT NULL OR STR_TO_DATE(cf.emitidas_SOLVIREL_B, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) - sum(IF(STR_TO_DATE(cf.corregidas_SOLVIREL_A, \'%Y-%m-%d\') IS NOT NULL OR STR_TO_DATE(cf.corregidas_SOLVIREL_B, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as Ptes_LF_SOLVIREL
, sum(IF(STR_TO_DATE(cf.emitidas_SOLVIREL_A, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) - sum(IF(STR_TO_DATE(cf.corregidas_SOLVIREL_A, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as Ptes_LF_SOLVIREL
-- , sum(IF(STR_TO_DATE(cf.emitidas_SOLVIREL_A, \'%Y-%m-%d\') IS NOT NULL OR STR_TO_DATE(cf.corregidas_SOLVIREL_B, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as LF_Corregidas
, sum(IF(STR_TO_DATE(cf.corregidas_SOLVIREL_A, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as LF_Corregidas
, sum(IF(STR_TO_DATE(cf.Entrega_cliente_Dosier, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as Entrega_cliente_Dosier
-- , sum(IF(STR_TO_DATE(cf.emitidas_CLIENTE_A, \'%Y-%m-%d\') IS NOT NULL OR STR_TO_DATE(cf.emitidas_CLIENTE_B, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) - sum(IF(STR_TO_DATE(cf.corregidas_CLIENTE_A, \'%Y-%m-%d\') IS NOT NULL OR STR_TO_DATE(cf.corregidas_CLIENTE_B, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as LF_Talnorix
, sum(IF(STR_TO_DATE(cf.emitidas_CLIENTE_A, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) - sum(IF(STR_TO_DATE(cf.corregidas_CLIENTE_A, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as LF_Talnorix
, sum(IF(STR_TO_DATE(cf.Autorizado, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as Autorizados_PH
, sum(IF(STR_TO_DATE(cf.Realizado, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as Probados
, sum(IF(STR_TO_DATE(cf.Rearmado, \'%Y-%m-%d\') IS NOT NULL, 1, 0)) as Rearmados
FROM cf
GROUP BY Zona"

        End If
        ' Runs as one multi-statement script, and only EXECUTE stmt returns rows. The
        ' group_concat_max_len raise stops the generated column lists from being cut at the server
        ' default. faltas_posibles is dropped first so a rerun on the same connection can recreate
        ' it. Its DISTINCT drops clase, leaving four origen/tipo_falta pairs, so @sql_emitidas and
        ' @sql_corregidas each hold four columns, such as emitidas_SOLVIREL_A.
        Dim consulta = "SET SESSION group_concat_max_len = 1000000;
SET @id_asunto = " & _asunto & ";
SET @sql = NULL;
SELECT
  GROUP_CONCAT(
    DISTINCT CONCAT(
      'GROUP_CONCAT(CASE WHEN b.etapa = ""', a.etapa, 
      '"" THEN f_etapa ELSE NULL END) AS ""', a.etapa, '""'
    )
  )
INTO @sql_etapas
FROM (
  SELECT cod_circ_fechas AS etapa 
  FROM DodoM_circuitos_fechas 
  WHERE f_eliminar IS NULL 
) AS a;

DROP TABLE IF EXISTS faltas_posibles; 
CREATE TEMPORARY TABLE faltas_posibles AS
SELECT DISTINCT origen, tipo_falta
FROM (
    SELECT 'emitidas' AS clase, 'SOLVIREL' AS origen, 'A' AS tipo_falta
    UNION SELECT 'emitidas', 'SOLVIREL', 'B'
    UNION SELECT 'emitidas', 'CLIENTE', 'A'
    UNION SELECT 'emitidas', 'CLIENTE', 'B'
    UNION SELECT 'corregidas', 'SOLVIREL', 'A'
    UNION SELECT 'corregidas', 'SOLVIREL', 'B'
    UNION SELECT 'corregidas', 'CLIENTE', 'A'
    UNION SELECT 'corregidas', 'CLIENTE', 'B'
ORDER BY origen
) AS base;

SELECT GROUP_CONCAT(
    CONCAT(
        ""MIN(CASE WHEN origen = '"", origen, ""' AND tipo_falta = '"", tipo_falta, ""' THEN f_falta ELSE NULL END) AS `emitidas_"",
        origen, ""_"", tipo_falta, ""`""
    )
ORDER BY origen, tipo_falta
SEPARATOR ', '
) INTO @sql_emitidas
FROM faltas_posibles;

SELECT GROUP_CONCAT(
    CONCAT(
        ""IF(SUM(CASE WHEN origen = '"", origen, ""' AND tipo_falta = '"", tipo_falta, ""' AND f_cierre IS NULL THEN 1 ELSE 0 END) > 0, NULL, MAX(CASE WHEN origen = '"", origen, ""' AND tipo_falta = '"", tipo_falta, ""' AND f_cierre IS NOT NULL THEN f_cierre ELSE NULL END)) AS `corregidas_"",
        origen, ""_"", tipo_falta, ""`""
    )
ORDER BY origen, tipo_falta
SEPARATOR ', '
) INTO @sql_corregidas
FROM faltas_posibles;

SET @sql_faltas = CONCAT(@sql_emitidas, ', ', @sql_corregidas);

SET @sql_final = CONCAT('
WITH 
-- Etapas por circuito
etapas AS (
  SELECT b.id_circuito as id_circuito1, ', @sql_etapas, '
  FROM (
    SELECT DISTINCT ct.id_circuito, cf.cod_circ_fechas AS etapa, f.f_etapa
    FROM gstpr_wm_circuitos AS ct
    LEFT JOIN DodoM_circuitos_datos_pruebas AS p ON p.id_circuito = ct.id_circuito AND p.f_eliminar IS NULL
    LEFT JOIN DodoM_circuitos_fechas_datos AS f ON f.id_circuito = ct.id_circuito AND f.f_eliminar IS NULL
    LEFT JOIN DodoM_circuitos_entrega_cliente AS e ON e.id_circuito = ct.id_circuito AND e.f_eliminar IS NULL
    LEFT JOIN gstpr_wm_circuitos_tipo_pruebas AS tp ON tp.id_prueba = p.id_prueba 
    LEFT JOIN DodoM_circuitos_manometros AS m ON m.id_circ_datos_prueba = p.id_circ_datos_prueba AND m.f_eliminar IS NULL
    LEFT JOIN DodoM_circuitos_fechas AS cf ON cf.id_circ_fechas = f.id_circ_fechas AND cf.f_eliminar IS NULL
    WHERE ct.f_eliminar IS NULL AND ct.id_asunto = ', @id_asunto, '  AND ct.f_eliminar IS NULL
  ) AS b
  GROUP BY b.id_circuito
),
-- Faltas por circuito
faltas AS (
  SELECT id_circuito as id_circuito2, ', @sql_faltas, '
  FROM DodoM_circuitos_faltas
  WHERE f_eliminar IS NULL
    AND id_circuito IN (
      SELECT id_circuito FROM gstpr_wm_circuitos WHERE id_asunto = ', @id_asunto, '
    )
  GROUP BY id_circuito
),
-- Pulgadas y datos generales
pulgadas AS (
  SELECT 
    " & select_id_circuito & " AS id_circuito,
	i.id_contrato_unidad,
	GROUP_CONCAT(DISTINCT g.tie_in) as tie_in,
    SUM(d.diametro_centesimal)  AS total_pulgadas,
    SUM(IF(NOT ISNULL(p.fecha_soldado), d.diametro_centesimal, 0)) AS pulgadas_soldadas,
    ROUND( SUM(IF(NOT ISNULL(p.fecha_soldado), d.diametro_centesimal, 0)) /
      NULLIF(SUM(d.diametro_centesimal), 0), 4) AS proporcion_soldado
  " & from_u & "
	LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
  LEFT JOIN gstpr_wm_datos_produccion_union AS p ON p.id_union = u.id_union AND p.f_eliminar IS NULL AND p.fecha_soldado IS NOT NULL
  LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales AS g ON g.id_union = u.id_union AND g.f_eliminar IS NULL 
  LEFT JOIN gstpr_iso_tipo_union AS tu_pul ON tu_pul.id_tipo_union = g.tipo_union
  LEFT JOIN gstpr_iso_diametros AS d ON d.id_diametro = g.diametro
  WHERE u.f_eliminar IS NULL AND u.is_produccion =  \'1\' AND i.id_asunto = ', @id_asunto, '
  " & ProduccionPulgadasSql.SqlWhereFiltroPulgadasTuberiaCircuito("u", "tu_pul").Replace("'", "\'") & "
  " & group_by_circuitos & "
)

-- Consulta final
  " & select_grupo & "
SELECT 
  ct.id_circuito,
  i.id_contrato_unidad,
  ep.nombre_completo as responsable,
  s.cod_circ_sistema as sistema,
  ss.cod_circ_subsistema as subsistema,
  " & select_cod_circuito & ",
  " & select_cod_unidad & "
  COUNT(DISTINCT i.id_isometrico) AS isos_x_circuito,
  """" AS avance_wm,
  pg.total_pulgadas,
  pg.pulgadas_soldadas,
  pg.total_pulgadas - pg.pulgadas_soldadas as pulgadas_pdtes,
  CONCAT(ROUND(pg.proporcion_soldado*100, 2), \'%\') as proporcion_soldado,
  tp.abreviatura AS cod_prueba,
  pb.presion_prueba as presion,
  cg.categoria,
  pg.tie_in AS tie_in_asociados,
  et.*, 
  e.notas,
  e.avance_pintura,
  IF(tr.id_circuito>0, e.avance_traceado, \'N/A\') AS avance_traceado,
  tr.metros_totales,
  tr.metros_montados,
  tr.metros_pendientes,
  IF(e.aislamiento=\'1\', \'SI\', \'\') as avance_aislamiento,
  fl.*
FROM gstpr_wm_circuitos AS ct
" & left_ct_u & "
LEFT JOIN gstpr_wm_isometricos AS i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL
" & left_join_unidades & "
LEFT JOIN DodoM_circuitos_entrega_cliente AS e ON e.id_circuito = ct.id_circuito AND e.f_eliminar IS NULL
LEFT JOIN DodoM_circuitos_datos_pruebas AS pb ON pb.id_circuito = ct.id_circuito AND pb.f_eliminar IS NULL
LEFT JOIN DodoM_circuitos_subsistemas AS ss ON ss.id_circ_subsistema=ct.id_circ_subsistema AND ss.f_eliminar IS NULL
LEFT JOIN DodoM_circuitos_sistemas AS s ON s.id_circ_sistema=ss.id_circ_sistema AND s.f_eliminar IS NULL
LEFT JOIN gstpr_wm_circuitos_tipo_pruebas AS tp ON tp.id_prueba = pb.id_prueba
LEFT JOIN pulgadas AS pg ON pg.id_circuito = ct.id_circuito " & order_by_desglose & "
LEFT JOIN etapas AS et ON et.id_circuito1 = ct.id_circuito
LEFT JOIN faltas AS fl ON fl.id_circuito2 = ct.id_circuito
LEFT JOIN DodoM_circuitos_categoria AS cg ON cg.id_circ_categoria=pb.id_circ_categoria
LEFT JOIN empleados AS ep ON ep.cod_empleado=pb.responsable_produccion
LEFT JOIN " & from_trm & " as tr on tr.id_circuito=ct.id_circuito
WHERE ct.id_asunto = ', @id_asunto, ' AND ct.f_eliminar IS NULL
" & group_by_circuitos_unidades & " ORDER BY cod_circuito " & grupo_cfm & "');

-- Ejecutar la consulta final
PREPARE stmt FROM @sql_final;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;"

        ' _asunto is written straight into SET @id_asunto, and every later part of the script
        ' reads the asunto through that variable.
        Return consulta
    End Function

    ''' <summary>
    ''' Checks every requested name before copying anything, so a missing column throws before any
    ''' row is built. The new columns follow the order of columnasDeseadas and keep the original
    ''' DataType. A name repeated in the list makes Columns.Add throw.
    ''' </summary>
    Public Function FiltrarColumnasDataTable(ByVal tablaOriginal As DataTable, ByVal columnasDeseadas As List(Of String)) As DataTable
        ' Crear una nueva tabla para almacenar los datos filtrados
        Dim nuevaTabla As New DataTable()

        ' 1. Definir las columnas en el DataTable de resultado
        For Each nombreColumna As String In columnasDeseadas
            If tablaOriginal.Columns.Contains(nombreColumna) Then
                ' Añadimos la columna al DataTable de resultado
                nuevaTabla.Columns.Add(nombreColumna, tablaOriginal.Columns(nombreColumna).DataType)
            Else
                ' Si la columna no existe en la original, generar un error
                Throw New ArgumentException("La columna '" & nombreColumna & "' no existe en la tabla original.")
            End If
        Next

        ' 2. Copiar los datos de las columnas deseadas
        For Each filaOriginal As DataRow In tablaOriginal.Rows
            ' One new row is added per original row, so an empty column list still gives the
            ' original row count, just with no columns.
            Dim nuevaFila As DataRow = nuevaTabla.NewRow()

            For Each nombreColumna As String In columnasDeseadas
                ' Copiar el valor de la columna de la fila original a la nueva fila
                nuevaFila(nombreColumna) = filaOriginal(nombreColumna)
            Next

            ' Añadir la nueva fila al DataTable de resultado
            nuevaTabla.Rows.Add(nuevaFila)
        Next

        ' Devolver el DataTable de resultado
        Return nuevaTabla
    End Function

    ''' <summary>
    ''' RowFilter uses DataColumn expression syntax, and ToTable copies the matching rows with every
    ''' column into a new DataTable. An empty filter keeps all rows, and a malformed expression
    ''' throws.
    ''' </summary>
    Public Function FiltrarDataTable(ByVal tablaOriginal As DataTable, ByVal filtro As String) As DataTable
        Dim vista As New DataView(tablaOriginal)
        vista.RowFilter = filtro
        Return vista.ToTable()
    End Function

    ''' <summary>
    ''' Updates the given table in place and returns it. Hashtables without the key, or whose key
    ''' matches no row, are skipped, and only the first matching row is written. A columna_index of
    ''' -1 writes each key to the column of the same name. Any other index appends the index to the
    ''' key, so fecha with 2 writes fecha2.
    ''' </summary>
    Public Function ActualizarDataTableDesdeLista(ByVal tabla As DataTable, ByVal lista As List(Of Hashtable), ByVal clavePrimaria As String, ByVal columna_index As Integer) As DataTable
        If (columna_index = -1) Then
            ' Recorrer la lista
            For Each hash As Hashtable In lista
                If hash.ContainsKey(clavePrimaria) Then
                    Dim idValor = hash(clavePrimaria)
                    ' The value is compared as quoted text, with single quotes doubled, so O'Neil
                    ' is searched as 'O''Neil'.
                    Dim filas = tabla.Select(clavePrimaria & " = '" & idValor.ToString().Replace("'", "''") & "'") ' Escapa comillas simples en el valor

                    If filas.Length > 0 Then
                        Dim filaDestino = filas(0)

                        ' Actualizar las columnas con las claves del Hashtable (excepto la clave primaria)
                        For Each clave In hash.Keys
                            If clave.ToString() <> clavePrimaria AndAlso tabla.Columns.Contains(clave.ToString()) Then
                                filaDestino(clave.ToString()) = hash(clave)
                            End If
                        Next
                    End If
                End If
            Next
        Else

            For Each hash As Hashtable In lista
                If hash.ContainsKey(clavePrimaria) Then
                    Dim idValor = hash(clavePrimaria)
                    Dim filas = tabla.Select(clavePrimaria & " = '" & idValor.ToString().Replace("'", "''") & "'") ' Escapa comillas simples en el valor

                    If filas.Length > 0 Then
                        Dim filaDestino = filas(0)

                        ' Actualizar las columnas con las claves del Hashtable (excepto la clave primaria)
                        For Each clave In hash.Keys
                            ' An index of 14 is redirected to the columns suffixed 3. After the
                            ' first key it stays 3 for the rest of the call.
                            If (columna_index = 14) Then
                                columna_index = 3
                            End If

                            ' The key exclusion compares the suffixed name, so the key is skipped
                            ' only when its suffixed form equals clavePrimaria. Keys with no
                            ' matching suffixed column are ignored.
                            If clave.ToString() & columna_index <> clavePrimaria AndAlso tabla.Columns.Contains(clave.ToString() & columna_index) Then
                                filaDestino(clave.ToString() & columna_index) = hash(clave)
                            End If

                        Next
                    End If
                End If
            Next
        End If


        Return tabla
    End Function

    ''' <summary>
    ''' Works like the indexed branch of ActualizarDataTableDesdeLista but has no special case for
    ''' -1 or 14. The index is always appended, so key estado with index 5 fills column estado5.
    ''' Rows are never added, only filled.
    ''' </summary>
    Public Function RellenarCamposDesdeLista(ByVal tabla As DataTable, ByVal lista As List(Of Hashtable), clavePrimaria As String, ByVal columna_index As Integer) As DataTable
        ' Recorrer la lista de Hashtable
        For Each hash As Hashtable In lista
            ' Verificar que el Hashtable contenga un identificador válido

            If hash.ContainsKey(clavePrimaria) Then
                Dim idValor As String = hash(clavePrimaria).ToString()

                ' Buscar la fila correspondiente en el DataTable
                Dim filas As DataRow() = tabla.Select($"{clavePrimaria} = '{idValor.Replace("'", "''")}'")

                If filas.Length > 0 Then
                    ' Si la fila ya existe, obtenerla
                    Dim fila As DataRow = filas(0)

                    ' Actualizar los valores de las columnas
                    For Each columna As Object In hash.Keys
                        If columna.ToString() & columna_index <> clavePrimaria AndAlso tabla.Columns.Contains(columna.ToString() & columna_index) Then
                            fila(columna.ToString() & columna_index) = hash(columna)
                        End If
                    Next
                End If
            End If
        Next

        ' Retornar el DataTable actualizado
        Return tabla
    End Function

    ''' <summary>
    ''' Wraps a column name in brackets as a filter column reference, escaping ] as \]. For example,
    ''' Precio]x becomes [Precio\]x]. A null or empty name yields an empty token, which callers
    ''' treat as not filtered.
    ''' </summary>
    Private Shared Function TokenColumnaEnFiltroAutoFilter(ByVal nombreColumna As String) As String
        If String.IsNullOrEmpty(nombreColumna) Then Return ""
        Return "[" & nombreColumna.Replace("]", "\]") & "]"
    End Function

    ''' <summary>
    ''' Searches the filter with DataPropertyName rather than the header text, and ignores case.
    ''' Keeping the brackets stops a name from matching inside a longer one, so [Zon] is not found
    ''' in [Zona] = 'AB'.
    ''' </summary>
    Private Shared Function ColumnaApareceEnFiltroAutoFilter(ByVal col As DataGridViewColumn, ByVal filtro As String) As Boolean
        If col Is Nothing OrElse String.IsNullOrWhiteSpace(filtro) Then Return False

        Dim token = TokenColumnaEnFiltroAutoFilter(col.DataPropertyName)
        If token.Length = 0 Then Return False

        Return filtro.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Uses the given BindingSource, otherwise the grid's DataSource if it is one. With neither, or
    ''' with a null Filter, every AutoFilter column gets the normal colour.
    ''' </summary>
    Public Shared Sub ActualizarCabecerasConFiltroAutoFilter(ByVal dgv As DataGridView, Optional ByVal bindingSource As BindingSource = Nothing)
        If dgv Is Nothing Then Return

        Dim bs = If(bindingSource, TryCast(dgv.DataSource, BindingSource))
        Dim filtro = If(bs IsNot Nothing, If(bs.Filter, String.Empty), String.Empty)

        For Each col As DataGridViewColumn In dgv.Columns
            ' Only AutoFilter text box columns are recoloured, and other column types keep their
            ' header style.
            If TypeOf col Is DataGridViewAutoFilter.DataGridViewAutoFilterTextBoxColumn Then
                Dim colorCabecera = If(ColumnaApareceEnFiltroAutoFilter(col, filtro), ColorCabeceraAutoFilterActiva, ColorCabeceraAutoFilterNormal)
                col.HeaderCell.Style.BackColor = colorCabecera
                ' SelectionBackColor is set too, so a selected header keeps the same colour.
                col.HeaderCell.Style.SelectionBackColor = colorCabecera
            End If
        Next

        ' Forces a repaint so the new header colours show without waiting for another paint
        ' trigger.
        dgv.Invalidate()
    End Sub

    Private Shared Sub ProgramarActualizacionCabecerasFiltroAutoFilter(ByVal dgv As DataGridView, ByVal bindingSource As BindingSource)
        If dgv Is Nothing OrElse bindingSource Is Nothing Then Return
        ' BeginInvoke needs a created handle, so a grid with no handle yet, or one already
        ' disposed, is updated at once instead.
        If dgv.IsDisposed OrElse Not dgv.IsHandleCreated Then
            ActualizarCabecerasConFiltroAutoFilter(dgv, bindingSource)
            Exit Sub
        End If

        ' Queues the update on the grid's message loop, so it runs after the current event has
        ' finished.
        dgv.BeginInvoke(DirectCast(Sub() ActualizarCabecerasConFiltroAutoFilter(dgv, bindingSource), MethodInvoker))
    End Sub

    ''' <summary>
    ''' Does nothing without a BindingSource. The shared GridsResaltadoCabecerasAutoFilter list
    ''' makes sure handlers are attached only once per grid. Those handlers keep the BindingSource
    ''' found on that first call.
    ''' </summary>
    Public Shared Sub ConfigurarResaltadoCabecerasFiltroAutoFilter(ByVal dgv As DataGridView, Optional ByVal bindingSource As BindingSource = Nothing)
        If dgv Is Nothing Then Return

        Dim bs = If(bindingSource, TryCast(dgv.DataSource, BindingSource))
        If bs Is Nothing Then Return

        If Not GridsResaltadoCabecerasAutoFilter.Contains(dgv) Then
            GridsResaltadoCabecerasAutoFilter.Add(dgv)

            ' El plugin cambia bindingSource.Filter durante ListChangedType.PropertyDescriptorChanged
            ' pero no emite un ListChanged nuevo al terminar. Retrasamos una pasada hasta después de
            ' cerrar el popup para evitar refrescar el grid mientras la lista sigue visible.
            AddHandler bs.ListChanged, Sub(sender, e)
                                           ProgramarActualizacionCabecerasFiltroAutoFilter(dgv, bs)
                                       End Sub

            ' Mouse-up on a cell also schedules a refresh, which covers filter changes that raise
            ' no ListChanged event.
            AddHandler dgv.CellMouseUp, Sub(sender, e)
                                            ProgramarActualizacionCabecerasFiltroAutoFilter(dgv, bs)
                                        End Sub
        End If

        ' Colours the headers at once, so an existing filter is shown before any event fires, and
        ' again on every later call.
        ActualizarCabecerasConFiltroAutoFilter(dgv, bs)
    End Sub

End Class
