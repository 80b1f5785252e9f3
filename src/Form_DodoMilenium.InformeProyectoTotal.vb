' Runs three of the form's query commands: a per-area summary of unions and supports, a list of
' welded joints with no EP weld date, and the full project report. Each command does its database
' work behind a wait overlay or on a pool thread, hides the marquee progress bar before any
' dialog, and writes an .xlsx whose name is built from _asunto. Queries 8 and 9 check the
' per-query permission first and show a preview that can stop the export. The full report builds
' MySQL temporary tables and a dynamic pivot in one batch on a single connection, then loads the
' final result set.
Imports System.Globalization
Imports DocumentFormat.OpenXml
Imports MySqlConnector
Imports System.IO

Imports System.Runtime.CompilerServices
Imports System.Data.OleDb
Imports JalnoVio.HERRAMIENTAS_PATH
Imports System.ComponentModel.Design

Partial Public Class Form_DodoMilenium
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Query 8 handler: loads two tables in parallel, previews them with area and inch filters, and
    ''' exports the filtered result to three sheets.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_8(sender As Object, e As MouseEventArgs)
        ' A failed permission check returns before any UI state is changed.
        If Not ValidarPermisoMandosConsulta(8) Then Return

        Try
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True

            ' The tasks are declared outside the lambda so that their results can be read after
            ' the overlay returns; Task.WhenAll has already awaited both, so .Result does not
            ' block here.
            Dim vistaPreviaTask As Task(Of DataTable) = Nothing
            Dim exportacionTask As Task(Of DataTable) = Nothing
            Await DodoWaitOverlay.RunAsync(Me, "Consulta 8 · Resumen por área…",
                Async Function()
                    ' The detail load gets Nothing for both filter arguments, so filtering happens
                    ' in the preview and not in SQL.
                    vistaPreviaTask = Task.Run(Function() ResumenProyectoConsultas.CargarDetalleProduccionUniones(_asunto, Nothing, Nothing))
                    exportacionTask = Task.Run(Function() ResumenProyectoConsultas.CargarResumenSoportesKg(_asunto))
                    Await Task.WhenAll(vistaPreviaTask, exportacionTask)
                End Function, 2000)
            ProgressBar1.Visible = False
            ' DoEvents lets the hidden progress bar repaint before the modal preview opens.
            Application.DoEvents()
            UiWait.PrepareForDialog()

            ' The area and inch list is read on the UI thread after the overlay has closed, not in
            ' parallel with the two loads.
            Dim zonasPulgadas = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(_asunto)
            Dim previewOk = MostrarVistaPreviaConsulta8ConFiltros(
                "Mando consulta 8 · Resumen uniones y soportes por área",
                vistaPreviaTask.Result,
                exportacionTask.Result,
                zonasPulgadas)

            ' The preview returns a tuple; the export goes ahead only when it is not Nothing and
            ' Item4 is True.
            If previewOk Is Nothing OrElse Not previewOk.Item4 Then Return

            Dim dt8 = previewOk.Item1
            Dim dtExp8 = previewOk.Item2
            Dim label8 = previewOk.Item3

            ' An empty detail table ends the command without a file, even when the summary table
            ' has rows.
            If dt8 Is Nothing OrElse dt8.Rows.Count = 0 Then
                Return
            End If

            Dim ruta8 = Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\")
            ' With _asunto = 412 the name looks like
            ' resumen_areas_union_soportes_412_yyyyMMdd_HHmmss.xlsx; the invariant culture keeps
            ' the digits and separators fixed, and the name resolves only to the second.
            Dim archivoSalida8 = Path.Combine(
            ruta8,
            "resumen_areas_union_soportes_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" &
            Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx")

            Dim formatos8 As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            ' The filter list is copied to a local before the lambda captures it.
            Dim zonasPulgadas8 = zonasPulgadas
            ' The export and the success message are passed as functions, so both run only when
            ' EjecutarExportacionExcelMando calls them.
            EjecutarExportacionExcelMando(
                Function()
                    ' Hojas Resumen (dtExp8), Detalle uniones (dt8) y Filtros (label8).
                    Return formatos8.ExportarConsultaMandoResumenAreas(dtExp8, dt8, label8, archivoSalida8, zonasPulgadas8)
                End Function,
                Function() "Excel generado correctamente:" & vbCrLf & archivoSalida8)
        Catch ex As Exception
            ' Hides the bar and prepares the UI before the error box, so the message is not shown
            ' over the running marquee.
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 8: " & ex.Message)
        Finally
            ' Finally also runs on every early Return, including a cancelled preview or an empty
            ' table.
            ProgressBar1.Visible = False
        End Try
    End Sub
    ''' <summary>
    ''' Handler for query 9. The query runs behind the wait overlay, like the other mandos.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_9(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(9) Then Return

        Try
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True
            ' The query returns a single DataTable through RunFuncAsync, with no parallel loads.
            Dim dt9 As DataTable = Await DodoWaitOverlay.RunFuncAsync(Of DataTable)(Me, "Consulta 9 · BD sin Weld Date EP…", Function() EjecutarConsulta_mando_bd_soldado_sin_weld_date_ep(), 2000)
            ProgressBar1.Visible = False
            Application.DoEvents()
            UiWait.PrepareForDialog()
            ' Nothing and an empty table take different paths: Nothing shows an error, while an
            ' empty table is still previewed and then ends quietly.
            If dt9 Is Nothing Then
                MsgBox("No se pudo obtener datos para la consulta 9.")
                Return
            End If
            ' A False result from the preview stops the command before any file is written.
            If Not MostrarVistaPreviaConsultaBdProduccionSinWdump(
        "Mando consulta 9 · BD soldada, Weld Date vacío en EP (cruce NH/hash/EP histórico)", dt9) Then
                Return
            End If
            If dt9.Rows.Count = 0 Then Return

            Dim ruta9 = Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\")
            Dim archivoSalida9 = Path.Combine(
        ruta9,
        "bd_soldado_ep_sin_weld_date_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" &
        Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx")

            ' The file is built from the table returned by PrepararDataTableExportacionConsulta9
            ' and not from dt9 itself, so the columns in the file can differ from the preview.
            Dim dtExport9 As DataTable = Form_DodoMilenium.PrepararDataTableExportacionConsulta9(dt9)
            Dim formatos9 As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            EjecutarExportacionExcelMando(
                Function()
                    ' The last two arguments are the sheet and title labels that
                    ' ExportarDataTableAExcel receives.
                    Return formatos9.ExportarDataTableAExcel(
                        dtExport9,
                        archivoSalida9,
                        "Consulta_9",
                        "BD_soldado_EP_sin_Weld_Date")
                End Function,
                Function() "Excel generado correctamente:" & vbCrLf & archivoSalida9)
        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 9: " & ex.Message)
        Finally
            ProgressBar1.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Full project report: the query runs on a pool thread and ExportarInformeExcel takes care of
    ''' the file path and the writing.
    ''' </summary>
    Private Async Sub consulta_informe_proyecto_total(sender As Object, e As EventArgs)
        ' EjecutarConsulta contains no Await, so Task.Run is what moves its blocking database work
        ' off the UI thread.
        Await ExportarInformeExcel(Function() Task.Run(Function() EjecutarConsulta()),
            Function()
                ' Takes the text after the first ")" and replaces "/" with "-". For "(12) ABC/01"
                ' this gives " ABC-01", keeping the leading space. Text with no ")" makes index 1
                ' fail.
                Dim asunto As String = tb_asunto.Text.Split(")"c)(1).Replace("/", "-")
                Return "C:\Solvirel_dodom\Proyecto_completo\" & asunto & "_" & Now.ToString("yyyy-MM-dd") & ".xlsx"
            End Function, "proyecto")
    End Sub
    ''' <summary>
    ''' Runs the whole report as one multi-statement batch and returns the rows of its final SELECT;
    ''' any database error propagates to the caller.
    ''' </summary>
    Private Async Function EjecutarConsulta() As Task(Of DataTable)
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim resultado As New DataTable()
        Dim conex As New Conexion
        Dim conexionStr As String = conex.ConnectionStringCompleta
        ' Every statement must use this one connection, because MySQL temporary tables belong to
        ' the session that created them.
        Using conexion As New MySqlConnection(conexionStr)
            ' The batch builds four temporary tables. tmp_estado_union pivots to one column per
            ' cod_end in gstpr_wm_end, using a prepared statement built with GROUP_CONCAT. Per
            ' union and end, a row with no informe link is MARCADO or EN REMESA, and a linked row
            ' is LIBERADO when liberado = 1. Example: 3 ends with 2 LIBERADO gives t_end_u=3,
            ' t_end_l=2, U_liberada=0, U_Pend=1. The main SELECT names pivot columns such as
            ' Durezas and Rx directly. Rows with is_desglose = 0 return NULL for the aggregates. A
            ' tmp_ejecutado row matches either by union, or by material when its id_union is NULL.
            ' comprometido is filled only when progress is above zero.
            conexion.Open()
            ' Parte 1: Temporales y variables fuera de SELECT
            Dim queryBeforeResult As String = " -- Variables
SET @id_asunto= " & _asunto & ";
-- tmp_estado_union
DROP TEMPORARY TABLE IF EXISTS tmp_estado_union;
SET @sql = NULL;
SELECT GROUP_CONCAT(
    DISTINCT CONCAT(
        'GROUP_CONCAT(CASE WHEN b.cod_end = ""', a.cod_end, '"" THEN b.estado ELSE NULL END) AS `', a.cod_end, '`'
    )
) INTO @sql
FROM (SELECT cod_end FROM gstpr_wm_end) AS a;
SET @sql = CONCAT(
'CREATE TEMPORARY TABLE tmp_estado_union ENGINE=InnoDB AS
 SELECT b.id_union, b.cod_end, b.estado, 
        COUNT(b.estado) AS t_end_u,
        SUM(IF(b.estado = ''LIBERADO'', 1, 0)) AS t_end_l,
        IF(COUNT(b.estado) - SUM(IF(b.estado = ''LIBERADO'', 1, 0)) = 0, 1, 0) AS U_liberada,
        IF(COUNT(b.estado) - SUM(IF(b.estado = ''LIBERADO'', 1, 0)) != 0, 1, 0) AS U_Pend, ',
@sql,
' FROM (
        SELECT r.id_union, r.id_end, e.cod_end,
               IF(ISNULL(ri.id_end_informe),
                  IF(ISNULL(ri.id_end_remesa), ''MARCADO'', ''EN REMESA''),
                  IF(r.liberado = 1, ''LIBERADO'', '''')
               ) AS estado
        FROM gstpr_wm_end_requeridos r
        LEFT JOIN gstpr_wm_end_requeridos_r_i ri 
               ON ri.id_end_requerido = r.id_end_requerido AND ri.f_eliminar IS NULL
        LEFT JOIN gstpr_wm_end e ON e.id_end = r.id_end
        WHERE r.f_eliminar IS NULL
          AND r.id_union IN (
              SELECT u.id_union
              FROM gstpr_wm_uniones u
              LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico
              WHERE i.f_eliminar IS NULL AND u.f_eliminar IS NULL AND i.id_asunto = ', @id_asunto, '
          )
        GROUP BY r.id_union, r.id_end
     ) AS b
 GROUP BY b.id_union'
);
PREPARE stmt FROM @sql;
EXECUTE stmt;
DEALLOCATE PREPARE stmt;
ALTER TABLE tmp_estado_union ADD INDEX idx_estado_union(id_union);

-- tmp_desglose
DROP TEMPORARY TABLE IF EXISTS tmp_desglose;
CREATE TEMPORARY TABLE tmp_desglose ENGINE=InnoDB AS
SELECT *
FROM vw_gstpr_wm_avance_desglose
WHERE id_asunto = @id_asunto;

ALTER TABLE tmp_desglose
ADD INDEX idx_desg_union(id_union),
ADD INDEX idx_desg_isom(id_isometrico),
ADD INDEX idx_desg_unidad(id_unidad_equipo),
ADD INDEX idx_desg_tarea(id_tarea_tipo),
ADD INDEX idx_desg_material(id_material);

-- tmp_prod
DROP TEMPORARY TABLE IF EXISTS tmp_prod;
CREATE TEMPORARY TABLE tmp_prod ENGINE=InnoDB AS
SELECT *
FROM vw_gstpr_wm_avance_produccion
WHERE id_asunto = @id_asunto;

ALTER TABLE tmp_prod
ADD INDEX idx_prod_union(id_union),
ADD INDEX idx_prod_isom(id_isometrico),
ADD INDEX idx_prod_tarea(id_tarea_tipo);

-- tmp_ejecutado
DROP TEMPORARY TABLE IF EXISTS tmp_ejecutado;
CREATE TEMPORARY TABLE tmp_ejecutado ENGINE=InnoDB AS
SELECT *
FROM vw_gstpr_wm_ejecutado
WHERE id_asunto = @id_asunto AND id_preciario IS NOT NULL;

ALTER TABLE tmp_ejecutado
ADD INDEX idx_ej_union_tarea(id_union, id_tarea_tipo),
ADD INDEX idx_ej_material_isom(id_material, id_isometrico);

-- Consulta principal optimizada
SELECT 
	desgl.is_desglose,
    desgl.id_contrato_unidad,
	desgl.id_isometrico,
	desgl.id_unidad_equipo,
	desgl.id_tipo_equipo,
	desgl.id_tarea_tipo, 
	desgl.id_tipificado_tarea,
	desgl.id_material,
	desgl.UNIDAD,
	desgl.TIPO_EQUIPO,
	desgl.EQUIPO,
	desgl.TAREA,
	desgl.ISOMETRICO,
	desgl.cod_especificacion,
	prod.id_union,
	prod.`schedule`,
	prod.rating,
	prod.tie_in,
	prod.autorizacion_cambio,
	prod.id_estado_fabricacion,
	prod.cod_union,
	prod.cod_ubicacion, 
	prod.tipo_union, 
	prod.cod_estado_fabricacion,
	prod.cod_estado_activo,
	prod.avance_produccion,
	desgl.tipo_pieza, 
    desgl.descripcion, 
	IF(desgl.is_desglose=0, NULL, desgl.avance) as avance,
	IF(desgl.is_desglose=0, NULL, desgl.pz) as pz,
	IF(desgl.is_desglose=0, NULL, CONVERT(desgl.diametro, DECIMAL(10,2))) as diametro,
    IF(desgl.is_desglose=0, NULL, prod.cuenta) as cuenta,
	IF(desgl.is_desglose=0, NULL, prod.is_corte) as is_corte,
	IF(desgl.is_desglose=0, NULL, prod.is_bisel) as is_bisel,
	IF(desgl.is_desglose=0, NULL, prod.is_soldadura) as is_soldadura,
	IF(desgl.is_desglose=0, NULL, prod.is_embridado) as is_embridado,
	IF(desgl.is_desglose=0, NULL, prod.is_par_apriete) as is_par_apriete,
	IF(desgl.is_desglose=0, NULL, IF(ISNULL(prod.peso), sum(CONVERT(desgl.cantidad, DECIMAL(10,2))), prod.peso)) as peso,
	IF(ISNULL(prod.unidad_medida), IF(NOT ISNULL(desgl.tipo_pieza), 'ML', ''), prod.unidad_medida) as unidad_medida,
	IF(LENGTH(desgl.tipo_pieza)>1, 'AC', prod.material) as material,
	IF(desgl.is_desglose=0, NULL, prod.num_pernos) as num_pernos,
	IF(desgl.is_desglose=0, NULL, prod.diametro_pulgadas) as pulgadas,
	IF(desgl.is_desglose=0, NULL, prod.pulgadas) as pulgadas_diametrales,
	IF(desgl.is_desglose=0, NULL, if(prod.tipo_union NOT IN ('BD', 'UB'), prod.pulgadas, 0)) as pulg_soldadas,
	IF(desgl.is_desglose=0, NULL, if(prod.tipo_union IN ('BD', 'UB'), prod.pulgadas, 0)) as pulg_bridadas,
	desgl.EQUIPO as cod_equipo,
	desgl.avance_equipo as Av_Equipo,
	prod.avance_union,
	prod.avance_total_isometrico AS avance_isom,
	sum(prod.avance_total_isometrico) over (PARTITION BY desgl.id_tipificado_tarea) / count(prod.id_isometrico) over (PARTITION BY desgl.id_tipificado_tarea) AS avance_tar,
	prod.avance_total_unidad as avance_unidad,
	prod.pulgadas_isometrico AS pulgadas_isom,
	sum( if(prod.is_soldadura>0, prod.pulgadas_isometrico, 0) ) AS pulgadas_soldadas_isom,
	sum( if(prod.is_soldadura=0, prod.pulgadas_isometrico, 0) )  AS pulgadas_pendientes_isom,
	sum( prod.pulgadas ) AS pulgadas_tar,
	sum( if(prod.is_soldadura>0, prod.pulgadas, 0) ) AS pulgadas_soldadas_tar,
	sum( if(prod.is_soldadura=0, prod.pulgadas, 0) ) AS pulgadas_pendientes_tar,
	sum( prod.pulgadas ) AS pulgadas_unidad,
	sum( if(prod.is_soldadura>0, prod.pulgadas, 0) ) AS pulgadas_soldadas_unidad,
	sum( if(prod.is_soldadura=0, prod.pulgadas, 0) ) AS pulgadas_pendientes_unidad,
    tmp.cod_end,
    tmp.estado as liberado_end,
    IF(desgl.is_desglose=0, NULL, tmp.t_end_u) as t_end_u,
    IF(desgl.is_desglose=0, NULL, tmp.t_end_l) as t_end_l,
    tmp.U_liberada,
    tmp.Durezas,
    tmp.Ens_de_Fugas,
    tmp.Espesores,
    tmp.Ferrita,
    tmp.LP_ATT,
    tmp.LP_Bisel,
    tmp.LP_DTT,
    tmp.LP_Final,
    tmp.LP_Raiz,
    tmp.PM,
    tmp.PMI,
    tmp.PWHT,
    tmp.Rx,
    tmp.RxATT,
    tmp.RxDTT,
    tmp.UT,
    tmp.Visual,
    IF(desgl.is_desglose=0, NULL, COUNT(prod.id_union)) AS Tot_U_ISO,
	IF(desgl.is_desglose=0, NULL, count(tmp.t_end_u))  as Tot_U_Marc,
    IF(desgl.is_desglose=0, NULL, SUM(tmp.U_liberada)) AS Tot_U_Lib,
    IF(desgl.is_desglose=0, NULL, SUM(tmp.U_Pend)) AS Tot_U_Pend,
    e.id_preciario,
    e.capitulo,
    e.linea,
    e.precio_unitario,
    e.descripcion as descr_preciario,
    e.total_estimado AS estimado,
    IF(IFNULL(prod.avance_union, desgl.avance_equipo) > 0, e.total_estimado, Null) AS comprometido,
    e.total_ejecutado
FROM tmp_desglose AS desgl
LEFT JOIN tmp_prod AS prod
    ON prod.id_union = desgl.id_union AND prod.id_tarea_tipo = desgl.id_tarea_tipo
LEFT JOIN tmp_estado_union AS tmp
    ON tmp.id_union = desgl.id_union
LEFT JOIN tmp_ejecutado AS e
    ON (e.id_union = desgl.id_union OR (e.id_union IS NULL AND e.id_material = desgl.id_material)) AND e.id_tarea_tipo = desgl.id_tarea_tipo
GROUP BY desgl.id_unidad_equipo, desgl.id_isometrico, desgl.id_union, desgl.id_material, desgl.id_tarea_tipo
ORDER BY UNIDAD, TIPO_EQUIPO, EQUIPO, ISOMETRICO, cod_union;"
            ' The timeout is 1500 seconds for the whole batch. DataTable.Load reads the first
            ' result set, which is the final SELECT, because the SET, DROP, CREATE and ALTER
            ' statements return no rows.
            Dim commandBefore As New MySqlCommand(queryBeforeResult, conexion) With {.CommandTimeout = 1500}
            Using readerMain As MySqlDataReader = commandBefore.ExecuteReader()
                resultado.Load(readerMain)
            End Using
        End Using

        ' If the SELECT matches nothing, this is an empty table that still has the full column
        ' schema.
        Return resultado
    End Function

End Class
