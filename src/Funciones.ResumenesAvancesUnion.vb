' Builds MySQL query texts that summarise one selection process or one drawing, and one method
' runs its text to fill a Windows Forms grid. The economic summaries set the contract value from
' gstpr_prod_preciario beside committed work, valued as c_comprometido times precio_unitario and
' split into OT and TNP amounts. Two further texts total per-OT amounts by certificate state, or
' by asunto name or contract code. Several texts are scripts of several statements that set
' session variables and, for pivots, build a query into @sql and run it with PREPARE and EXECUTE,
' so each must run in one session in the order written. The instance fields _asunto, _auth_id and
' _id_cliente are shared: _asunto filters the isometric count query, and all three are handed to
' the helper instance that builds the progress grid.
Imports System.Data.OleDb
Imports MySqlConnector
Imports System.Runtime.CompilerServices
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports NPOI.HSSF.UserModel
Imports System.Math
Imports System.Text.RegularExpressions
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Net.NetworkInformation


Partial Public Class Funciones

    ''' <summary>
    ''' Returns one row per non-deleted contract with imprimir = 1 in selection process listado. The
    ''' rc stage values committed work per id_asunto as c_comprometido times precio_unitario: 'Ot'
    ''' rows feed the trabajos columns, and 'Tnp' rows feed tnp_firmado when the DodoM_ots_tnps
    ''' state is 3 and tnp_pte_firma when it is 2. Within each kind, _parada takes id_tipo_not 6,
    ''' _inversion takes 13 and the unsplit column takes every row. So an 'Ot' row with
    ''' c_comprometido 10, precio_unitario 5 and id_tipo_not 6 adds 50 to `importe trabajos_parada`
    ''' and to `importe trabajos` only.
    ''' </summary>
    Public Function consulta_resumen_econominco_inv_parada(ByVal listado As Integer) As String
        ' The text is several statements in one: SET first, then the query that reads
        ' @id_proceso_seleccion. Running it through MySqlConnector needs AllowUserVariables=True
        ' on the connection; otherwise @id_proceso_seleccion is taken as an undefined command
        ' parameter. listado is an Integer, so only a number is written into the SQL text.
        Dim consulta As String = "SET @id_proceso_seleccion =" & listado & "; " & vbCrLf &
                                    "WITH rc as (WITH a as (SELECT DISTINCT o.id_ot, c.id_asunto FROM DodoM_ots as o " &
                                            "LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot " &
                                            "LEFT JOIN DodoM_contrato_cliente as c on c.cod_contrato=d.contrato_certificacion  " &
                                            "WHERE d.f_eliminar IS NULL AND c.id_asunto = o.id_asunto ORDER BY o.id_ot) " & vbCrLf &
                                        "SELECT " & vbCrLf &
                                        "o.id_asunto," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Ot' AND cl.id_tipo_not=6, c.c_comprometido*p.precio_unitario, 0)) as `importe trabajos_parada`," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Ot' AND cl.id_tipo_not=13, c.c_comprometido*p.precio_unitario, 0)) as `importe trabajos_inversion`," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Ot', c.c_comprometido*p.precio_unitario, 0)) as `importe trabajos`," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Tnp' AND t.id_ot_tnp_t_estado=3 AND cl.id_tipo_not=6, c.c_comprometido*p.precio_unitario, 0)) as `importe tnp_firmado_parada`," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Tnp' AND t.id_ot_tnp_t_estado=3 AND cl.id_tipo_not=13, c.c_comprometido*p.precio_unitario, 0)) as `importe tnp_firmado_inversion`," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Tnp' AND t.id_ot_tnp_t_estado=3, c.c_comprometido*p.precio_unitario, 0)) as `importe tnp_firmado`," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Tnp' AND t.id_ot_tnp_t_estado=2 AND cl.id_tipo_not=6, c.c_comprometido*p.precio_unitario, 0)) as `importe tnp_pte_firma_parada`," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Tnp' AND t.id_ot_tnp_t_estado=2 AND cl.id_tipo_not=13, c.c_comprometido*p.precio_unitario, 0)) as `importe tnp_pte_firma_inversion`," & vbCrLf &
                                        "SUM(if(o.ot_tnp='Tnp' AND t.id_ot_tnp_t_estado=2, c.c_comprometido*p.precio_unitario, 0)) as `importe tnp_pte_firma`" & vbCrLf &
                                        "FROM DodoM_ots as o" & vbCrLf &
                                        "LEFT JOIN a on a.id_ot=o.id_ot AND a.id_asunto=o.id_asunto" & vbCrLf &
                                        "LEFT JOIN  DodoM_ots_datos_cliente as cl on cl.id_ot=o.id_ot AND cl.f_eliminar IS NULL" & vbCrLf &
                                        "LEFT JOIN  DodoM_norravex_ce_comprometido as c on o.id_ot=c.id_ot AND c.f_eliminar IS NULL" & vbCrLf &
                                        "LEFT JOIN gstpr_prod_preciario as p on c.id_preciario=p.id_preciario -- and p.id_asunto=a.id_asunto" & vbCrLf &
                                        "LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar IS NULL and t.id_ot_tnp_t_estado IN (2,3)" & vbCrLf &
                                        "WHERE  o.f_eliminar IS NULL and o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = @id_proceso_seleccion)" & vbCrLf &
                                        "GROUP BY o.id_asunto )," & vbCrLf &
                                        "ct as (SELECT" & vbCrLf &
                                        "p.id_asunto," & vbCrLf &
                                        "sum(if(ISNULL(p.subcapitulo), p.cantidad*p.precio_unitario, 0)) as `importe contrato_parada`," & vbCrLf &
                                        "sum(if(p.subcapitulo='INV', p.cantidad*p.precio_unitario, 0)) as `importe contrato_inversion`," & vbCrLf &
                                        "sum(p.cantidad*p.precio_unitario) as `importe contrato`" & vbCrLf &
                                        "FROM gstpr_prod_preciario as p" & vbCrLf &
                                        "WHERE p.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = @id_proceso_seleccion) GROUP BY p.id_asunto )" & vbCrLf &
                                        "SELECT" & vbCrLf &
                                        "cc.id_asunto," & vbCrLf &
                                        "a.asunto," & vbCrLf &
                                        "cc.cod_contrato," & vbCrLf &
                                        "a.cod_oferta as oferta," & vbCrLf &
                                        "cc.descripcion," & vbCrLf &
                                        "ct.`importe contrato_parada`," & vbCrLf &
                                        "ct.`importe contrato_inversion`," & vbCrLf &
                                        "ct.`importe contrato`," & vbCrLf &
                                        "rc.`importe trabajos_parada`," & vbCrLf &
                                        "rc.`importe trabajos_inversion`," & vbCrLf &
                                        "rc.`importe trabajos`," & vbCrLf &
                                        "rc.`importe tnp_firmado_parada`," & vbCrLf &
                                        "rc.`importe tnp_firmado_inversion`," & vbCrLf &
                                        "rc.`importe tnp_firmado`," & vbCrLf &
                                        "rc.`importe tnp_pte_firma_parada`," & vbCrLf &
                                        "rc.`importe tnp_pte_firma_inversion`," & vbCrLf &
                                        "rc.`importe tnp_pte_firma`" & vbCrLf &
                                        "FROM DodoM_contrato_cliente as cc" & vbCrLf &
                                        "LEFT JOIN gstpr_prod_preciario as p on cc.id_asunto=p.id_asunto" & vbCrLf &
                                        "LEFT JOIN asuntos as a on a.id_asunto=cc.id_asunto" & vbCrLf &
                                        "LEFT JOIN DodoM_ots as o on a.id_asunto=cc.id_asunto and o.f_eliminar IS NULL" & vbCrLf &
                                        "LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot and d.f_eliminar IS NULL" & vbCrLf &
                                        "LEFT JOIN rc on rc.id_asunto=cc.id_asunto" & vbCrLf &
                                        "LEFT JOIN ct on ct.id_asunto=cc.id_asunto" & vbCrLf &
                                        "WHERE cc.f_eliminar IS NULL AND cc.imprimir = 1 AND cc.id_proceso_seleccion = @id_proceso_seleccion" & vbCrLf &
                                        "GROUP BY cc.id_asunto"
        ' In the returned text, ct sums cantidad times precio_unitario per id_asunto, counting a
        ' NULL subcapitulo as parada, 'INV' as inversion and every line in `importe contrato`. The
        ' outer joins to gstpr_prod_preciario, DodoM_ots and DodoM_ots_datos_cliente add rows per
        ' contract. Every amount comes from rc or ct, which hold one row per id_asunto, so
        ' grouping by cc.id_asunto keeps each amount unmultiplied. No IFNULL is applied, so a
        ' contract without committed work or price lines shows NULL rather than 0.
        Return consulta
    End Function
    ''' <summary>
    ''' Builds the same contract summary without the parada and inversion split, passing each
    ''' committed amount through IFNULL. Here rc is grouped by o.id_asunto, so it joins at most one
    ''' row to each contract and does not multiply the price lines summed into `importe contrato`.
    ''' </summary>
    Public Function consulta_resumen_econominco(ByVal listado As Integer) As String
        ' `contrato disponible` allows 10% over the contract. For example, a contract of 100,000
        ' gives a ceiling of 110,000; trabajos 60,000 plus tnp firmado 20,000 plus tnp pte 5,000
        ' make 85,000, leaving 25,000. With no price lines the SUM is NULL, so `importe contrato`
        ' shows 0 through IFNULL while `contrato disponible` stays NULL.
        Dim consulta As String = "SET @id_proceso_seleccion =" & listado & ";" & vbCrLf &
                            "WITH rc as (WITH a as (SELECT DISTINCT o.id_ot, d.contrato_certificacion as id_asunto " &
                                    "FROM DodoM_ots as o " &
                                    "LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot " &
                                    "WHERE o.f_eliminar IS NULL AND d.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion) " &
                                    "ORDER BY o.id_ot)  " &
                            "SELECT DISTINCT" & vbCrLf &
                            "o.id_asunto," & vbCrLf &
                            "o.id_ot," & vbCrLf &
                            "SUM(if(o.ot_tnp='Ot', c.c_comprometido*p.precio_unitario, 0)) as `importe trabajos`," & vbCrLf &
                            "SUM(if(o.ot_tnp='Tnp' AND t.id_ot_tnp_t_estado=3, c.c_comprometido*p.precio_unitario, 0)) as `importe tnp_firmado`," & vbCrLf &
                            "SUM(if(o.ot_tnp='Tnp' AND t.id_ot_tnp_t_estado=2, c.c_comprometido*p.precio_unitario, 0)) as `importe tnp_pte_firma`" & vbCrLf &
                            "FROM DodoM_ots as o" & vbCrLf &
                            "LEFT JOIN a on a.id_ot=o.id_ot AND a.id_asunto=o.id_asunto" & vbCrLf &
                            "LEFT JOIN  DodoM_norravex_ce_comprometido as c on o.id_ot=c.id_ot AND c.f_eliminar IS NULL" & vbCrLf &
                            "LEFT JOIN gstpr_prod_preciario as p on c.id_preciario=p.id_preciario -- and p.id_asunto=a.id_asunto" & vbCrLf &
                            "LEFT JOIN DodoM_ots_tnps as t on t.id_ot=o.id_ot and t.f_eliminar IS NULL and t.id_ot_tnp_t_estado IN (2,3)" & vbCrLf &
                            "WHERE  o.f_eliminar IS NULL and o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = " & listado & ")" & vbCrLf &
                            "GROUP BY o.id_asunto )" & vbCrLf &
                            "SELECT" & vbCrLf &
                            "cc.id_asunto," & vbCrLf &
                            "a.asunto," & vbCrLf &
                            "cc.cod_contrato," & vbCrLf &
                            "a.cod_oferta as oferta," & vbCrLf &
                            "cc.descripcion," & vbCrLf &
                            "IFNULL(sum(p.cantidad*p.precio_unitario), 0) as `importe contrato`," & vbCrLf &
                            "IFNULL(rc.`importe trabajos`, 0) as `importe trabajos`," & vbCrLf &
                            "IFNULL(rc.`importe tnp_firmado`, 0) + IFNULL(rc.`importe tnp_pte_firma`, 0) as `importe tnp`," & vbCrLf &
                            "IFNULL(rc.`importe tnp_firmado`, 0) as `importe tnp_firmado`," & vbCrLf &
                            "IFNULL(rc.`importe tnp_pte_firma`, 0) as `importe tnp_pte_firma`," & vbCrLf &
                            "(sum(p.cantidad*p.precio_unitario) * 1.1) - (IFNULL(rc.`importe trabajos`, 0) + IFNULL(rc.`importe tnp_firmado`, 0) + IFNULL(rc.`importe tnp_pte_firma`, 0)) as `contrato disponible`," & vbCrLf &
                            "IFNULL(rc.`importe trabajos`, 0) + IFNULL(rc.`importe tnp_firmado`, 0) + IFNULL(rc.`importe tnp_pte_firma`, 0) as `total contrato`" & vbCrLf &
                            "FROM DodoM_contrato_cliente as cc" & vbCrLf &
                            "LEFT JOIN gstpr_prod_preciario as p on cc.id_asunto=p.id_asunto" & vbCrLf &
                            "LEFT JOIN asuntos as a on a.id_asunto=cc.id_asunto" & vbCrLf &
                            "LEFT JOIN rc on rc.id_asunto=cc.id_asunto" & vbCrLf &
                            "WHERE cc.f_eliminar IS NULL AND cc.imprimir = 1 AND cc.id_proceso_seleccion = " & listado & vbCrLf &
                            "GROUP BY cc.id_asunto"
        ' `importe tnp` and `total contrato` add IFNULL-wrapped parts. So a contract with no
        ' signed TNP, 3,000 pending signature and 7,000 of trabajos shows `importe tnp` 3,000 and
        ' `total contrato` 10,000. listado reaches the text both through @id_proceso_seleccion and
        ' written directly into two conditions, and both carry the same Integer value.
        Return consulta
    End Function

    ''' <summary>
    ''' Returns a script whose result is a single row labelled TOTALES, holding b.TOTAL and one
    ''' column per certificate state. Each OT contributes once. Its importe is the matching
    ''' certificate's importe, or else the sum of c_comprometido times precio_unitario. Its estado
    ''' is 'ACTA' when `Acta 1` is filled, else the certificate's estado, else 'PTE. SUBIR'. For
    ''' example, an OT with no certificate row and committed lines worth 200 adds 200 to the 'PTE.
    ''' SUBIR' column and to TOTAL.
    ''' </summary>
    Public Function consulta_resumen_asunto_contrato_estado_totalizado(id_proceso_seleccion As String) As String
        Dim id_proceso_num As Long
        ' On a parse failure id_proceso_num stays 0, so only a number ever reaches the SQL text.
        Long.TryParse(id_proceso_seleccion, id_proceso_num)
        ' Same two-step pivot as the joint grid. The column list comes from every certificate
        ' state except 'Cancelado', plus the 'PTE. SUBIR' and 'ACTA' labels that the inner query
        ' assigns itself. Those two UNION literals make the list non-empty, so @sql is never NULL
        ' after the first SELECT. The list length is bounded by the session's
        ' group_concat_max_len, and a state containing a double quote would end the quoted alias
        ' early.
        Dim consulta As String = "SET @sql =NULL;" & vbCrLf &
                            "SET @id_proceso_seleccion =" & id_proceso_num & ";" & vbCrLf &
                            "SELECT GROUP_CONCAT(DISTINCT CONCAT('SUM(CASE WHEN b.estado = ""', a.estado, '"" THEN b.importe ELSE NULL END) AS ""', a.estado, '""' )) INTO @sql " & vbCrLf &
                            "FROM (SELECT DISTINCT d.estado FROM DodoM_norravex_descarga_certificaciones as d WHERE d.estado != 'Cancelado' UNION SELECT 'PTE. SUBIR' as estado UNION SELECT 'ACTA' as estado) as a;" & vbCrLf &
                                vbTab & "SET @sql = CONCAT( 'SELECT \'TOTALES\' as asunto, \' \' as cod_contrato, b.TOTAL, ',@sql, ' FROM (WITH o as " &
                                    "(SELECT DISTINCT o.id_ot, o.id_asunto, d.contrato_certificacion as id_asunto_certif FROM DodoM_ots as o " &
                                    "LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL " &
                                    "WHERE o.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion) " &
                                    "ORDER BY o.id_ot)  " &
                                "SELECT DISTINCT " & vbCrLf &
                                "c.id_proceso_seleccion," & vbCrLf &
                                "o.id_ot," & vbCrLf &
                                "o.id_asunto," & vbCrLf &
                                "o.id_asunto_certif, " & vbCrLf &
                                "c.cod_contrato, " & vbCrLf &
                                "a.asunto, " & vbCrLf &
                                "ifnull(d.importe, SUM( rc.c_comprometido*p.precio_unitario)) as importe," & vbCrLf &
                                "IF(ISNULL(d.`Acta 1`), IFNULL(d.estado, \'PTE. SUBIR\'), \'ACTA\') as estado," & vbCrLf &
                                    "sum(IFNULL(d.importe, SUM( rc.c_comprometido*p.precio_unitario))) over w as TOTAL" & vbCrLf &
                                "FROM o" & vbCrLf &
                                "LEFT JOIN DodoM_contrato_cliente as c on c.id_asunto=o.id_asunto_certif" & vbCrLf &
                                "LEFT JOIN DodoM_norravex_descarga_certificaciones as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL AND d.Contrato=c.cod_contrato" & vbCrLf &
                                "LEFT JOIN DodoM_norravex_ce_comprometido as rc on rc.id_ot=o.id_ot AND rc.f_eliminar IS NULL " & vbCrLf &
                                "LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=rc.id_preciario " & vbCrLf &
                                "LEFT JOIN asuntos as a on a.id_asunto=o.id_asunto" & vbCrLf &
                                "WHERE p.id_asunto=o.id_asunto_certif and o.id_asunto_certif IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = @id_proceso_seleccion) GROUP BY o.id_ot" & vbCrLf &
                                "window w as(PARTITION BY c.id_proceso_seleccion)) as b'" &
                                ");" & vbTab & vbCrLf &
                            "-- ejecutamos la consulta" & vbCrLf &
                            "PREPARE stmt FROM @sql;" & vbCrLf &
                            "EXECUTE stmt;" & vbCrLf &
                            "DEALLOCATE PREPARE stmt;"
        ' Only EXECUTE stmt returns a result set, since SET and SELECT ... INTO return none. The
        ' pivot's outer SELECT has aggregates and no GROUP BY, so it collapses to one row, and
        ' b.TOTAL is a window sum over c.id_proceso_seleccion repeated on each OT row. The WHERE
        ' on p.id_asunto admits an OT only if it has a committed line priced under its
        ' certification contract, even when a certificate exists. Quotes inside the @sql literal
        ' are escaped as \', and the double-quoted state names act as strings only while
        ' ANSI_QUOTES is off.
        Return consulta
    End Function
    ''' <summary>
    ''' Returns per-OT amounts computed as in the TOTALES query and sums them per asunto name (a_c
    ''' "a") or per contract code (a_c "c"). WITH ROLLUP appends a row whose grouping column is NULL
    ''' and whose TOTAL is the grand sum. So OTs worth 100 and 50 under contract C1 and 30 under C2
    ''' give C1 150, C2 30 and NULL 180.
    ''' </summary>
    Public Function consulta_resumen_totalizado_asunto_contrato(id_proceso_seleccion As String, a_c As String) As String
        ' p holds the grouping column name and is concatenated into the SQL text twice: in the
        ' SELECT list and in GROUP BY.
        Dim p As String = ""
        If a_c = "a" Then
            ' asunto is the name taken from the asuntos table, so two id_asunto values with the
            ' same name are summed into one row.
            p = "asunto"
        ElseIf a_c = "c" Then
            ' cod_contrato comes from DodoM_contrato_cliente matched on the OT's certification
            ' contract, not on the OT's own id_asunto.
            p = "cod_contrato"
        End If
        Dim id_proceso_num As Long
        ' A non-numeric id leaves 0, so the query matches selection process 0 instead of failing.
        Long.TryParse(id_proceso_seleccion, id_proceso_num)
        ' Callers must pass "a" or "c". With any other value p stays empty and "z.," is not valid
        ' SQL.
        Dim consulta As String = "SET @sql =NULL;" & vbCrLf &
                            "SET @id_proceso_seleccion =" & id_proceso_num & ";" & vbCrLf &
                            "WITH z as (WITH o as (SELECT DISTINCT o.id_ot, o.id_asunto, d.contrato_certificacion as id_asunto_certif FROM DodoM_ots as o " &
                                "LEFT JOIN DodoM_ots_datos_cliente as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL " &
                                "WHERE o.f_eliminar IS NULL AND o.id_asunto IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion=@id_proceso_seleccion) " &
                                "ORDER BY o.id_ot)  " &
                            "SELECT DISTINCT " & vbCrLf &
                            "c.id_proceso_seleccion," & vbCrLf &
                            "o.id_ot," & vbCrLf &
                            "o.id_asunto," & vbCrLf &
                            "o.id_asunto_certif, " & vbCrLf &
                            "c.cod_contrato, " & vbCrLf &
                            "a.asunto, " & vbCrLf &
                            "ifnull(d.importe, SUM( rc.c_comprometido*p.precio_unitario)) as importe," & vbCrLf &
                            "IF(ISNULL(d.`Acta 1`), IFNULL(d.estado, 'PTE. SUBIR'), 'ACTA') as estado" & vbCrLf &
                            "FROM o" & vbCrLf &
                            "LEFT JOIN DodoM_contrato_cliente as c on c.id_asunto=o.id_asunto_certif" & vbCrLf &
                            "LEFT JOIN DodoM_norravex_descarga_certificaciones as d on d.id_ot=o.id_ot AND d.f_eliminar IS NULL AND d.Contrato=c.cod_contrato" & vbCrLf &
                            "LEFT JOIN DodoM_norravex_ce_comprometido as rc on rc.id_ot=o.id_ot AND rc.f_eliminar IS NULL " & vbCrLf &
                            "LEFT JOIN gstpr_prod_preciario as p on p.id_preciario=rc.id_preciario " & vbCrLf &
                            "LEFT JOIN asuntos as a on a.id_asunto=o.id_asunto" & vbCrLf &
                            "WHERE p.id_asunto=o.id_asunto_certif and o.id_asunto_certif IN (SELECT id_asunto FROM DodoM_contrato_cliente WHERE id_proceso_seleccion = @id_proceso_seleccion) GROUP BY o.id_ot)" & vbCrLf &
                            "SELECT DISTINCT" & vbCrLf &
                            "z." & p & "," & vbCrLf &
                            "sum(z.importe) as TOTAL" & vbCrLf &
                            "FROM z" & vbCrLf &
                            "GROUP BY z." & p & " WITH ROLLUP;"
        ' z keeps one row per OT through GROUP BY o.id_ot, so each OT adds its importe to TOTAL
        ' once. An OT without a committed line priced under its certification contract fails the
        ' WHERE on p.id_asunto and adds nothing.
        Return consulta
    End Function

    ''' <summary>
    ''' Matches on Form.Name, not on the window caption, and stops at the first match. With no open
    ''' forms it returns False.
    ''' </summary>
    Public Function existe_formulario_abierto(nombre_formulario As String) As Boolean
        Dim existe As Boolean = False
        Dim forms As FormCollection = Application.OpenForms
        For Each f As Form In forms
            If f.Name = nombre_formulario Then
                existe = True
                Exit For
            End If
        Next

        Return existe
    End Function
    ''' <summary>
    ''' Where this text is nested as derived table ti in
    ''' consulta_isometricos_por_tarea_con_cuenta_resumen, its id_isometrico column is read by name,
    ''' so that alias must stay unchanged.
    ''' </summary>
    Public Function consulta_isometricos_por_tarea(id_tipificado_tarea As Integer) As String
        ' When the isometric has a characteristic 4 value, it is appended after a hyphen, so cod
        ' "ISO-001" with value "A" shows as "ISO-001-A". Only isometrics linked to the task by a
        ' non-deleted DodoM_tipificado_tareas_iso row are listed.
        Dim consulta As String = "Select i.id_isometrico, If(ISNULL(c.valor), i.cod_isometrico, CONCAT(i.cod_isometrico, '-', c.valor)) as cod_isometrico" &
                                    " FROM gstpr_wm_isometricos as i " & vbCrLf &
                                    "Left Join(SELECT c.id_isometrico, c.valor FROM gstpr_wm_datos_caracteristicas_isometrico As c WHERE c.id_caracteristica=4 And c.f_eliminar Is NULL) as c on c.id_isometrico=i.id_isometrico " & vbCrLf &
                                    "WHERE i.f_eliminar Is NULL And i.id_isometrico IN (SELECT id_isometrico FROM DodoM_tipificado_tareas_iso as t WHERE t.f_eliminar Is null " & vbCrLf &
                                        "And t.id_tipificado_tarea = " & id_tipificado_tarea & ")"
        ' An isometric with more than one non-deleted characteristic 4 row appears once per value,
        ' each time with its own combined code.
        Return consulta
    End Function
    ''' <summary>
    ''' Returns, per isometric of the task that belongs to the current _asunto and per joint-type
    ''' label, the number of joints and how many of them are liberada. The inner stage yields one
    ''' row per required inspection of a joint, or one row of NULLs when the joint has none. The
    ''' window w over id_union repeats that joint's counts on each such row, and datos then groups
    ''' by id_union to keep one row per joint before the final count.
    ''' </summary>
    Public Function consulta_isometricos_por_tarea_con_cuenta_resumen(id_tipificado_tarea As Integer) As String
        Dim lista_isometricos As New List(Of String)
        ' In the query built below, end_pte_realizar takes a joint's required inspections and
        ' subtracts those with an id_end_informe and those pending a report. A pending one has no
        ' id_end_informe and a characteristic 87 date on its remesa that is already past. For
        ' example, 3 required, 1 with a report and 1 in a remesa dated yesterday leave 1 still to
        ' do; a remesa dated today gives DATEDIFF 0 and is not yet counted as pending.
        ' end_rechazado is 1 when any sector of the inspection has a resultado other than 1 and is
        ' linked to an r_i row.
        Dim dt_isometricos = consulta_lista_string(Me.consulta_isometricos_por_tarea(id_tipificado_tarea))
        ' A joint counts as liberada when its number of required inspections equals its number
        ' released. A joint with no required inspections gives 0 = 0 and therefore also counts as
        ' liberada.
        Dim consulta As String = "WITH datos as (SELECT c.id_valor, tu.cuenta_suma, a.*" & vbCrLf &
                                    "FROM(" & vbCrLf &
                                "SELECT " & vbCrLf &
                                "u.id_isometrico," & vbCrLf &
                                "u.id_union," & vbCrLf &
                                "COUNT(rq.id_end_requerido) over w as end_por_union, " & vbCrLf &
                                "COUNT(rq.id_end_requerido) over w - IFNULL(SUM(rqri.end_realizado_con_informe) over w, 0) - IFNULL(SUM(rqri.end_realizado_pte_informe) over w, 0) as end_pte_realizar, " & vbCrLf &
                                "IFNULL(SUM(rqri.end_realizado_con_informe) over w, 0) as end_realizado_con_informe, " & vbCrLf &
                                "IFNULL(SUM(rqri.end_realizado_pte_informe) over w, 0) as end_realizado_pte_informe, " & vbCrLf &
                                "sum(IF(rq.liberado=1,1,0)) over w as end_liberados_union, " & vbCrLf &
                                "sum(IF(sc.end_rechazado=1,1,0)) over w as end_rechazado," & vbCrLf &
                                "IF(COUNT(rq.id_end_requerido) over w = sum(IF(rq.liberado=1,1,0)) over w, 1, 0) as union_liberada" & vbCrLf &
                                "FROM gstpr_wm_uniones as u" & vbCrLf &
                                "LEFT JOIN (SELECT rq.id_end_requerido, rq.id_union, rq.id_end, rq.liberado FROM gstpr_wm_end_requeridos AS rq WHERE rq.f_eliminar IS NULL) as rq on rq.id_union=u.id_union" & vbCrLf &
                                "LEFT JOIN (SELECT rqri.id_end_requerido, IF(NOT ISNULL(rqri.id_end_informe), 1 ,0) AS end_realizado_con_informe, IF(ISNULL(rqri.id_end_informe)," &
                                "IF( DATEDIFF( now(), DATE( r.valor ))> 0, SUM(IF(ISNULL(rqri.id_end_informe), 1 ,0)), 0), 0) AS end_realizado_pte_informe FROM gstpr_wm_end_requeridos_r_i AS rqri " &
                                "LEFT JOIN gstpr_wm_datos_caracteristicas_end_remesa AS r ON r.id_end_remesa = rqri.id_end_remesa AND r.id_caracteristica = 87 AND r.f_eliminar IS NULL " &
                                "WHERE rqri.f_eliminar IS NULL GROUP BY rqri.id_end_requerido) as rqri on rqri.id_end_requerido=rq.id_end_requerido" & vbCrLf &
                                "LEFT JOIN (SELECT sc.id_end_requerido, COUNT(sc.id_sector_rx) as sectores_por_union_end, sum(IF(sc.resultado=1, 1, 0)) as sectores_ok_por_union_end, sum(IF(sc.resultado<>1 AND NOT ISNULL(sc.id_end_requerido_r_i), 1, 0)) as sectores_rechazados, IF(sum(IF(sc.resultado<>1 AND NOT ISNULL(sc.id_end_requerido_r_i),1,0))>0, 1, 0) as end_rechazado FROM gstpr_wm_end_sectores as sc WHERE sc.f_eliminar IS NULL GROUP BY sc.id_end_requerido ) as sc on sc.id_end_requerido=rq.id_end_requerido" & vbCrLf &
                                "LEFT JOIN gstpr_wm_isometricos as i on i.id_isometrico=u.id_isometrico AND i.f_eliminar IS NULL" & vbCrLf &
                                "WHERE u.f_eliminar IS NULL  AND i.id_asunto = " & _asunto & " AND u.id_isometrico IN (SELECT ti.id_isometrico FROM (" & Me.consulta_isometricos_por_tarea(id_tipificado_tarea) & ") as ti)" & vbCrLf &
                                "window w as (PARTITION BY u.id_union)) as a" & vbCrLf &
                                "LEFT JOIN gstpr_wm_datos_caracteristicas_union AS c ON c.id_union = a.id_union AND c.f_eliminar IS NULL AND c.id_caracteristica = 18 " & vbCrLf &
                                "LEFT JOIN (SELECT c.id_union, if(tu.cuenta_soldadas=1, 'Soldada', if(tu.cuenta_roscadas=1, 'Roscada', if(tu.cuenta_soportes=1, 'Soporte', ''))) as cuenta_suma FROM gstpr_wm_datos_caracteristicas_union AS c LEFT JOIN gstpr_iso_tipo_union as tu on tu.id_tipo_union=c.id_valor WHERE c.id_caracteristica=18) as tu on tu.id_union=a.id_union" & vbCrLf &
                                "GROUP BY a.id_union)" & vbCrLf &
                                "SELECT" & vbCrLf &
                                    "datos.id_isometrico," & vbCrLf &
                                    "datos.cuenta_suma," & vbCrLf &
                                    "COUNT(id_union) as Total_uniones," & vbCrLf &
                                    "-- SUM(end_por_union) as Total_END_requeridos," & vbCrLf &
                                    "-- SUM(end_pte_realizar) as Total_END_Ptes_realizar, " & vbCrLf &
                                    "-- SUM(end_realizado_con_informe) as Total_END_realizados_con_Informe, " & vbCrLf &
                                    "-- SUM(end_realizado_pte_informe) as Total_END_realizados_Pte_Informe,  " & vbCrLf &
                                    "-- SUM(end_liberados_union) as Total_END_liberados, " & vbCrLf &
                                    "-- SUM(end_rechazado) as Total_END_rechazados," & vbCrLf &
                                    "Sum(union_liberada) as Total_Uniones_libereadas" & vbCrLf &
                                "FROM datos" & vbCrLf &
                                "WHERE id_valor is not null" & vbCrLf &
                                "GROUP BY id_isometrico, cuenta_suma"
        ' cuenta_suma comes from the joint's characteristic 18 type, testing cuenta_soldadas
        ' first, then cuenta_roscadas, then cuenta_soportes. So a type with the first two flags
        ' set counts as 'Soldada', and one with none set gets ''. A joint without a non-deleted
        ' characteristic 18 row has NULL id_valor and is excluded by WHERE id_valor is not null,
        ' so it counts in neither Total_uniones nor Total_Uniones_libereadas.
        Return consulta
    End Function

    ''' <summary>
    ''' Removes one existing TableLayoutPanel from gb so that repeated calls do not stack grids. The
    ''' new panel is returned and not added to gb here.
    ''' </summary>
    Public Function crear_tlp_avances_union(id_isometrico As String, gb As GroupBox, lista_uniones As List(Of String)) As TableLayoutPanel
        ' The helper instance carries this instance's _asunto, _auth_id and _id_cliente.
        Dim f As New Funciones(_asunto, _auth_id, _id_cliente)
        ' Only TableLayoutPanels that ObtenerControles returns for gb are candidates; any other
        ' control in gb stays in place.
        For Each ctrl As TableLayoutPanel In f.ObtenerControles(Of TableLayoutPanel)(gb)
            Dim tlp As New TableLayoutPanel
            tlp = CType(ctrl, TableLayoutPanel)
            ' Disposing a control also disposes its child controls, so the old grid inside the
            ' panel is released together with it.
            gb.Controls.Remove(tlp)
            tlp.Dispose()
            ' Stops after the first removal, so only one earlier panel is taken out per call.
            Exit For
        Next
        Dim filtro_lista_uniones As String = ""
        ' lista_uniones is read without a Nothing check, so callers must pass a list, which may be
        ' empty.
        If lista_uniones.Count > 0 Then
            Dim uniones_validas As New List(Of String)
            For Each id_union As String In lista_uniones
                Dim id_union_num As Long
                ' The parsed number is written back with ToString, so ' 12' and '007' enter the
                ' filter as 12 and 7.
                If Long.TryParse(id_union, id_union_num) Then uniones_validas.Add(id_union_num.ToString())
            Next
            ' Only entries that parse as Long are kept, so the filter placed inside the
            ' single-quoted @sql literal contains nothing but digits and commas. If the list is
            ' non-empty but no entry parses, the text becomes "IN ()", which MySQL rejects. An
            ' empty lista_uniones adds no filter and shows every joint of the drawing.
            filtro_lista_uniones = " WHERE b.id_union IN (" & String.Join(",", uniones_validas) & ")"
        End If
        Dim tlp_avances_union As New TableLayoutPanel
        ' The panel comes from crear_tlp under the name tlp_avances_union; the grid is placed into
        ' it further down.
        tlp_avances_union = f.crear_tlp(1, 1, "tlp_avances_union", 0)

        Dim id_isometrico_num As Long
        ' A non-numeric id leaves 0, so the grid is built for isometric 0.
        Long.TryParse(id_isometrico, id_isometrico_num)

        ' Inside the derived table b, each required inspection gets a state from its
        ' gstpr_wm_end_requeridos row and any linked gstpr_wm_end_requeridos_r_i row. It is
        ' 'Liberado' when liberado = 1, else 'Marcado' when id_end_informe and id_end_remesa are
        ' both NULL, else 'Remesa' when only id_end_informe is NULL, else 'rechazado'. So a
        ' requirement with an id_end_remesa but no id_end_informe shows 'Remesa'. Each pivot
        ' column uses GROUP_CONCAT, so two requirements of one type on a joint, or one requirement
        ' with two linked rows, show both states separated by a comma.
        Dim dt As New DataTable
        ' Two-step pivot. The first SELECT writes into @sql one GROUP_CONCAT(CASE ...) column per
        ' distinct inspection type in all of gstpr_wm_end, not only the types this drawing uses.
        ' Each column is named with orden padded to two digits plus cod_end, so orden 3 and
        ' cod_end "X" give "03_X", and "03" sorts as text ahead of "12". If gstpr_wm_end has no
        ' rows, @sql stays NULL, the second CONCAT returns NULL and PREPARE fails.
        Dim sql_dt As String = "SET @sql =NULL;" & vbCrLf &
                            "SET @id_isometrico =" & id_isometrico_num & ";" & vbCrLf &
                            "SELECT" & vbCrLf &
                                    vbTab & "GROUP_CONCAT(" & vbCrLf &
                                vbTab & "DISTINCT CONCAT(' GROUP_CONCAT(CASE WHEN b.encabezado = ""', a.encabezado, '"" THEN b.estado " &
                                        "ELSE NULL END) AS ""', a.encabezado, '""' )) INTO @sql" & vbCrLf & vbCrLf &
                                "FROM" & vbCrLf &
                                    vbTab & "( SELECT DISTINCT CONCAT(LPAD(e.orden, 2, '0'), '_', e.cod_end) as encabezado FROM gstpr_wm_end AS e ) AS a;" & vbCrLf & vbCrLf &
                        vbTab & "SET @sql = CONCAT( 'SELECT b.id_estado_activo, b.id_union, b.cod_union, b.`date` as fecha_soldado, " &
                                "b.weld1 as soldador, b.etiqueta as item, b.diametro, b.Ubicacion, b.tipo_union, b.`schedule`, b.material, b.rating, ',@sql, ' " & vbCrLf &
                                "FROM (SELECT u.id_union, u.cod_union, r.cod_end as encabezado, d.diametro, d.Ubicacion, d.tipo_union, d.`schedule`, d.material, d.rating, p.`date`, p.id_estado_activo, p.weld1, r.estado, r.etiqueta FROM gstpr_wm_uniones as u" & vbCrLf &
                                "LEFT JOIN (SELECT DISTINCT" & vbCrLf &
                                "u.id_union" & vbCrLf &
                                ", d.diametro_pulgadas as diametro" & vbCrLf &
                                ", b.cod_ubicacion as Ubicacion" & vbCrLf &
                                ", t.tipo_union" & vbCrLf &
                                ", s.`schedule`" & vbCrLf &
                                ", m.material" & vbCrLf &
                                ", r.rating" & vbCrLf &
                                "FROM gstpr_wm_uniones as u" & vbCrLf &
                                "LEFT JOIN gstpr_wm_datos_estados_union as st on st.id_union=u.id_union AND st.f_eliminar IS NULL" & vbCrLf &
                                "LEFT JOIN gstpr_wm_estados_fabricacion as ee on ee.id_estado_fabricacion=st.id_estado_fabricacion" & vbCrLf &
                                "LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales as g on g.id_union=u.id_union AND g.f_eliminar IS NULL" & vbCrLf &
                                "LEFT JOIN gstpr_iso_diametros as d on d.id_diametro=g.diametro" & vbCrLf &
                                "LEFT JOIN gstpr_wm_ubicacion as b on b.id_ubicacion =g.zona_trabajo" & vbCrLf &
                                "LEFT JOIN gstpr_iso_tipo_union as t on t.id_tipo_union=g.tipo_union" & vbCrLf &
                                "LEFT JOIN gstpr_iso_schedule as s on s.id_schedule=g.schedule" & vbCrLf &
                                "LEFT JOIN gstpr_iso_material as m on m.id_material=g.material" & vbCrLf &
                                "LEFT JOIN gstpr_iso_rating as r on r.id_rating=g.rating" & vbCrLf &
                                "WHERE u.f_eliminar IS NULL AND u.id_union IN (SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico IN (@id_isometrico)) " &
                                "GROUP BY id_union) as d on d.id_union=u.id_union" & vbCrLf &
                                "LEFT JOIN (SELECT " & vbCrLf &
                                "u.id_union" & vbCrLf &
                                ", p.wps" & vbCrLf &
                                ", IFNULL(p.fecha_soldado, p.fecha_embridado) as `date`" & vbCrLf &
                                ", e1.cod_soldador as weld1" & vbCrLf &
                                ", e2.cod_soldador as weld2" & vbCrLf &
                                ", z.id_estado_activo" & vbCrLf &
                                "FROM gstpr_wm_uniones as u" & vbCrLf &
                                "LEFT JOIN gstpr_wm_datos_produccion_union as p on p.id_union=u.id_union and p.f_eliminar IS NULL" & vbCrLf &
                                "LEFT JOIN empleados as e1 on e1.cod_empleado=p.soldador1" & vbCrLf &
                                "LEFT JOIN empleados as e2 on e2.cod_empleado=p.soldador2" & vbCrLf &
                                "LEFT JOIN gstpr_wm_datos_estados_union as z on z.id_union=u.id_union and z.f_eliminar IS NULL" & vbCrLf &
                                "WHERE u.f_eliminar IS NULL AND p.f_eliminar IS NULL AND u.id_union IN (SELECT id_union FROM gstpr_wm_uniones WHERE id_isometrico IN (@id_isometrico)) GROUP BY id_union) as p on p.id_union=u.id_union" & vbCrLf &
                                "LEFT JOIN (SELECT r.id_union, CONCAT(LPAD(e.orden, 2, \'0\'), \'_\', e.cod_end) as cod_end, r.etiqueta, " & vbCrLf &
                                "-- st.cod_estado_ensayo as estado" & vbCrLf &
                                "IF(ISNULL(r.id_end_requerido), \'\', IF(r.liberado=1, \'Liberado\', " &
                                "IF(ISNULL(ri.id_end_informe) and ISNULL(ri.id_end_remesa), \'Marcado\', " &
                                    "IF(ISNULL(ri.id_end_informe), \'Remesa\', \'rechazado\')))) as estado" & vbCrLf &
                                "FROM gstpr_wm_uniones as u " & vbCrLf &
                                "LEFT JOIN gstpr_wm_end_requeridos as r on r.id_union=u.id_union AND r.f_eliminar IS NULL" & vbCrLf &
                                "LEFT JOIN gstpr_wm_end as e on e.id_end=r.id_end" & vbCrLf &
                                "LEFT JOIN gstpr_wm_end_requeridos_r_i as ri on ri.id_end_requerido=r.id_end_requerido AND ri.f_eliminar IS NULL -- AND ri.f_crear IN (SELECT MAX(z.f_crear) FROM gstpr_wm_end_requeridos_r_i as z WHERE z.id_end_requerido=r.id_end_requerido)" & vbCrLf &
                                "LEFT JOIN gstpr_wm_datos_estados_union as s on s.id_union=r.id_union and s.f_eliminar IS NULL" & vbCrLf &
                                "LEFT JOIN gstpr_wm_estados_ensayos as st on st.id_estado_ensayo=s.id_estado_ensayo" & vbCrLf &
                                "WHERE  u.f_eliminar IS NULL and u.id_isometrico=@id_isometrico AND r.id_end=e.id_end) as r on r.id_union=u.id_union" & vbCrLf &
                                "WHERE u.f_eliminar IS NULL AND u.id_isometrico IN (@id_isometrico)) as b " & filtro_lista_uniones & " GROUP BY REGEXP_REPLACE(b.cod_union, \'[0-9]\', \'\')," & vbCrLf &
                                "    CAST(REGEXP_REPLACE(b.cod_union, \'[^0-9]\', \'\') AS UNSIGNED)');" & vbTab & vbCrLf &
                            "-- ejecutamos la consulta" & vbCrLf &
                            "PREPARE stmt FROM @sql;" & vbCrLf &
                            "EXECUTE stmt;" & vbCrLf &
                            "DEALLOCATE PREPARE stmt;"
        ' Rows are grouped by the letters of cod_union and the number its digits form, so 'S12'
        ' and 'S012' share a group, and the b.id_union filter applies before that grouping. SET
        ' and SELECT ... INTO yield no result set, so the only result set the script gives is the
        ' one from EXECUTE stmt.
        dt = f.Consulta_datatable(sql_dt)
        Dim dtg_avances_unioness As New DataGridView
        dtg_avances_unioness = f.crear_datagridview(dt, "dtg_avances_union", 17, CInt("1"))
        ' TableLayoutPanel.Controls.Add takes the column before the row, so the grid goes into the
        ' first column of the first row.
        tlp_avances_union.Controls.Add(dtg_avances_unioness, 0, 0)

        ' By this point the earlier panel has already been removed from gb, so gb shows no
        ' progress grid until the caller adds this one.
        Return tlp_avances_union
    End Function


End Class
