' Builds three kinds of feature for the main form: a report query, two launchers for
' single-instance panels, and a filter dialog for preview data.
' EjecutarConsulta_mando_wdump_soldado_sin_bd finds the asunto's code and its latest imported
' WDUMP file. It then returns each union that the file reports as welded while the database has no
' valid weld date. The two mando handlers check the permission first and then reuse or create a
' named panel form that receives the form's _asunto, _auth_id and _id_cliente.
' MostrarVistaPreviaConsulta8ConFiltros wraps raw detail data in a modal dialog whose closures
' rebuild the filters, the grid and the totals on demand. SqlConsulta7JoinGuActiva supplies a join
' fragment for the union-listing queries.
Imports DocumentFormat.OpenXml.EMMA
Imports Renci.SshNet.Messages
Imports System.Data.SqlClient
Imports System.Globalization
Imports MySqlConnector
Imports System.Text


Partial Public Class Form_DodoMilenium
    Inherits Form

    ''' <summary>
    ''' Returns an empty table only if the final query matches nothing. Each missing prerequisite
    ''' throws InvalidOperationException instead: no connection, an asunto code that leaves no table
    ''' suffix, or no WDUMP file.
    ''' </summary>
    Private Function EjecutarConsulta_mando_wdump_soldado_sin_bd() As DataTable
        Dim resultado As New DataTable()
        ' The connection object is local to this call and is always closed in the Finally block,
        ' so callers never share it.
        Dim conexion As New Conexion(Nothing)
        Try
            ' Opening is attempted once, and the second check turns a failed open into a clear
            ' exception before any command runs.
            If Not conexion.IsOpen() Then conexion.AbrirConexion(True)
            If Not conexion.IsOpen Then
                Throw New InvalidOperationException("No hay conexión con la base de datos.")
            End If

            ' Three commands run on the same connection. The suspension is undone in Finally, so
            ' ReanudarAutoCierreConexion and CerrarConexion run even when a lookup or the main
            ' query throws.
            conexion.SuspenderAutoCierreConexion()

            ' Stays empty when the asunto row is missing or its value is NULL. The suffix check
            ' below then rejects it.
            Dim codigoAsunto As String = ""
            Using cmd As New MySqlCommand("SELECT asunto FROM asuntos WHERE id_asunto = @id_asunto LIMIT 1;", conexion.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim dbValue = cmd.ExecuteScalar()
                If dbValue IsNot Nothing AndAlso dbValue IsNot DBNull.Value Then
                    codigoAsunto = Convert.ToString(dbValue)
                End If
            End Using

            ' Each run of non-alphanumeric characters becomes one underscore, the edge underscores
            ' are trimmed and the result is lowercased. For example, "AB-12 x" becomes "ab_12_x".
            ' A code made only of symbols produces an empty suffix and fails the next check.
            Dim sufijoTablaDinamica As String = System.Text.RegularExpressions.Regex.Replace(If(codigoAsunto, ""), "[^a-zA-Z0-9]+", "_").Trim("_"c).ToLowerInvariant()
            If String.IsNullOrWhiteSpace(sufijoTablaDinamica) Then
                Throw New InvalidOperationException("No se pudo resolver el sufijo de tablas dinámicas para el asunto.")
            End If

            ' Both per-asunto import tables are named from the suffix. With "ab_12_x" they are
            ' DodoM_import_ab_12_x_wdump_ids and DodoM_import_ab_12_x_wdump_csv. The names are
            ' concatenated into the SQL because table names cannot be passed as parameters.
            Dim tablaDesgloseCsv As String = "DodoM_import_" & sufijoTablaDinamica & "_wdump_ids"
            Dim tablaCsv As String = "DodoM_import_" & sufijoTablaDinamica & "_wdump_csv"

            ' Only the highest id_fichero_csv of type WDUMP is used, compared case-insensitively
            ' after trimming. IFNULL makes "no file" come back as 0 rather than NULL.
            Dim idFicheroUltimoWDUMP As Long = 0
            Using cmdUltimoWDUMP As New MySqlCommand("SELECT IFNULL(MAX(f.id_fichero_csv), 0) FROM dodoM_import_ficheros f INNER JOIN DodoM_import_tipos_fichero tf ON tf.id_tipo_fichero = f.id_tipo_fichero WHERE f.id_asunto = @id_asunto AND UPPER(TRIM(tf.cod_tipo_fichero)) = 'WDUMP';", conexion.conexion)
                cmdUltimoWDUMP.Parameters.AddWithValue("@id_asunto", _asunto)
                Dim dbValue = cmdUltimoWDUMP.ExecuteScalar()
                If dbValue IsNot Nothing AndAlso dbValue IsNot DBNull.Value Then
                    ' A value that does not parse leaves the id at 0, which the next check treats
                    ' the same as no file.
                    Long.TryParse(Convert.ToString(dbValue), idFicheroUltimoWDUMP)
                End If
            End Using
            ' Without a positive file id the main query would filter on a nonexistent file, so it
            ' is stopped here with the asunto id in the message.
            If idFicheroUltimoWDUMP <= 0 Then
                Throw New InvalidOperationException("No existe último fichero WDUMP importado para el asunto " & _asunto.ToString(Globalization.CultureInfo.InvariantCulture) & ".")
            End If

            ' The three WDUMP date columns are stored as text. ExprParsearFechaWdumpSql returns
            ' the SQL expression that converts each one. The weld expression is reused in the
            ' WHERE clause, so rows whose weld text does not convert are excluded.
            Dim fechaSoldaFic As String = ExprParsearFechaWdumpSql("Weld_Date")
            Dim fechaBisFic As String = ExprParsearFechaWdumpSql("Beveling_Date")
            Dim fechaArmaFic As String = ExprParsearFechaWdumpSql("Fitup_Date")

            ' Each union in the latest file keeps only its highest id_desglose_csv row, through
            ' the ult subquery. Its single production row p is ranked by how many of five fields
            ' are filled, then by newest f_crear, then by highest id. For example, a row with
            ' armado and soldado dates scores 2 and beats a newer row that only has wps, which
            ' scores 1. The welder and the WPS are resolved to the lowest matching id, trimmed and
            ' case-insensitive. The diameter falls back to dia_w, matched from Dia_inch by text or
            ' by value to four decimals, so "2,5" matches 2.5.
            Dim query As String = "SELECT
    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area,
    i.cod_isometrico,
    IFNULL(COALESCE(t.cod_tramo, t_ref.cod_tramo), '') AS cod_tramo,
    u.cod_union,
    u.id_union,
    CASE
        WHEN UPPER(TRIM(IFNULL(u.cod_union, ''))) LIKE 'S%' THEN 1
        ELSE 0
    END AS soporte,
    IFNULL(CAST(COALESCE(dia.diametro_centesimal, dia_w.diametro_centesimal) AS CHAR), '') AS diametro,
    IFNULL(COALESCE(dia.diametro_pulgadas, dia_w.diametro_pulgadas), '') AS diametro_pulgadas,
    IFNULL(s.schedule, '') AS schedule,
    IFNULL(ub.cod_ubicacion, '') AS zona_trabajo,
    IFNULL(mat.material, '') AS material,
    IFNULL(esp.cod_especificacion, '') AS cod_especificacion,
    gu.cod_especificacion AS id_especificacion,
    NULLIF(TRIM(o.`Dia_inch`), '') AS dia_inch_wdump,
    NULLIF(TRIM(o.`Beveling_Date`), '') AS beveling_date_wdump,
    NULLIF(TRIM(o.`Fitup_Date`), '') AS fitup_date_wdump,
    NULLIF(TRIM(o.`Weld_Date`), '') AS weld_date_wdump,
    NULLIF(TRIM(o.`Welder`), '') AS welder_wdump,
    NULLIF(TRIM(o.`WPS_No`), '') AS wps_wdump,
    " & fechaBisFic & " AS beveling_fic,
    " & fechaArmaFic & " AS fitup_fic,
    " & fechaSoldaFic & " AS weld_fic,
    DATE(p.fecha_armado) AS beveling_bd,
    DATE(p.fecha_punteado) AS fitup_bd,
    DATE(p.fecha_soldado) AS weld_bd,
    p.soldador1 AS soldador_bd,
    p.wps AS wps_bd,
    (
        SELECT MIN(e.cod_empleado)
        FROM empleados e
        WHERE NULLIF(TRIM(o.`Welder`), '') IS NOT NULL
          AND (
               UPPER(TRIM(e.cod_soldador_Portugal)) = UPPER(TRIM(o.`Welder`))
            OR UPPER(TRIM(e.cod_soldador)) = UPPER(TRIM(o.`Welder`))
            OR UPPER(TRIM(CAST(e.cod_empleado AS CHAR))) = UPPER(TRIM(o.`Welder`))
          )
    ) AS id_soldador_resuelto,
    (
        SELECT MIN(w.id_wps)
        FROM gstpr_calidad_wps w
        WHERE NULLIF(TRIM(o.`WPS_No`), '') IS NOT NULL
          AND UPPER(TRIM(w.wps_portugal)) = UPPER(TRIM(o.`WPS_No`))
          AND w.f_eliminar IS NULL
    ) AS id_wps_resuelto,
    " & ProduccionPulgadasSql.SqlExprPulgadasSop("u", "COALESCE(dia.diametro_centesimal, dia_w.diametro_centesimal)") & " AS `pulgadas sop`,
    " & ProduccionPulgadasSql.SqlExprPulgadasSinSop("u", "tu", "COALESCE(dia.diametro_centesimal, dia_w.diametro_centesimal)") & " AS `pulgadas sin sop`,
    CASE
        WHEN p.id_datos_produccion_union IS NULL THEN 'CASADA_SIN_FILA_PROD'
        WHEN p.fecha_soldado IS NULL OR YEAR(p.fecha_soldado) <= 1 THEN 'CASADA_SIN_FECHA_SOLDADO'
        ELSE 'OTRO'
    END AS clasificacion,
    'Soldado en WDUMP, sin fecha soldadura en BD' AS incidencia
FROM `" & tablaCsv & "` o
INNER JOIN `" & tablaDesgloseCsv & "` d ON d.id_desglose_csv = o.id_desglose_csv
INNER JOIN (
    SELECT d2.id_union, MAX(c2.id_desglose_csv) AS id_desglose_max
    FROM `" & tablaDesgloseCsv & "` d2
    INNER JOIN `" & tablaCsv & "` c2 ON c2.id_desglose_csv = d2.id_desglose_csv
    WHERE c2.id_fichero = @id_fichero_ultimo AND d2.id_union IS NOT NULL
    GROUP BY d2.id_union
) ult ON ult.id_union = d.id_union AND ult.id_desglose_max = o.id_desglose_csv
INNER JOIN gstpr_wm_uniones u ON u.id_union = d.id_union AND u.f_eliminar IS NULL
INNER JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico AND i.f_eliminar IS NULL AND i.id_asunto = @id_asunto
LEFT JOIN gstpr_wm_tramos t ON t.id_tramo = u.id_tramo AND t.f_eliminar IS NULL
LEFT JOIN gstpr_wm_tramos t_ref ON t_ref.id_tramo = u.id_tramo
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu
       ON gu.id_union = u.id_union AND gu.f_eliminar IS NULL
" & ProduccionPulgadasSql.SqlJoinTipoUnion("gu", "tu") & "
LEFT JOIN gstpr_wm_ubicacion ub ON ub.id_ubicacion = gu.zona_trabajo
LEFT JOIN DodoM_norravex_contrato_unidad cu ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru ON ru.id_unidad = cu.id_unidad AND ru.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros dia ON dia.id_diametro = gu.diametro
LEFT JOIN gstpr_wm_uniones_especificacion esp
       ON esp.id_especificacion = gu.cod_especificacion
LEFT JOIN gstpr_iso_diametros dia_w
       ON NULLIF(TRIM(o.`Dia_inch`), '') IS NOT NULL
      AND (
           TRIM(dia_w.diametro_pulgadas) = TRIM(o.`Dia_inch`)
        OR TRIM(CAST(dia_w.diametro_centesimal AS CHAR)) = TRIM(o.`Dia_inch`)
        OR TRIM(CAST(dia_w.diametro_centesimal AS CHAR)) = TRIM(REPLACE(o.`Dia_inch`, ',', '.'))
        OR (o.`Dia_inch` REGEXP '^-?[0-9]+([\\.,][0-9]+)?$'
            AND CAST(dia_w.diametro_centesimal AS DECIMAL(12,4))
                = CAST(REPLACE(TRIM(o.`Dia_inch`), ',', '.') AS DECIMAL(12,4)))
      )
LEFT JOIN gstpr_iso_material mat ON mat.id_material = gu.material
LEFT JOIN gstpr_iso_schedule s ON s.id_schedule = gu.`schedule` AND s.f_eliminar IS NULL
LEFT JOIN (
    SELECT px.*
    FROM (
        SELECT p0.*,
            ROW_NUMBER() OVER (
                PARTITION BY p0.id_union
                ORDER BY
                    (
                        IF(p0.fecha_armado IS NOT NULL AND YEAR(p0.fecha_armado) > 1, 1, 0)
                      + IF(p0.fecha_punteado IS NOT NULL AND YEAR(p0.fecha_punteado) > 1, 1, 0)
                      + IF(p0.fecha_soldado IS NOT NULL AND YEAR(p0.fecha_soldado) > 1, 1, 0)
                      + IF(p0.soldador1 IS NOT NULL AND p0.soldador1 > 0, 1, 0)
                      + IF(p0.wps IS NOT NULL AND p0.wps > 0, 1, 0)
                    ) DESC,
                    p0.f_crear DESC,
                    p0.id_datos_produccion_union DESC
            ) AS rn_prod
        FROM gstpr_wm_datos_produccion_union p0
        WHERE p0.f_eliminar IS NULL
    ) px
    WHERE px.rn_prod = 1
) p ON p.id_union = u.id_union
WHERE o.id_fichero = @id_fichero_ultimo
  AND d.id_union IS NOT NULL
  AND NULLIF(TRIM(o.`Weld_Date`), '') IS NOT NULL
  AND " & fechaSoldaFic & " IS NOT NULL
  AND (p.fecha_soldado IS NULL OR YEAR(p.fecha_soldado) <= 1)
ORDER BY area, i.cod_isometrico, cod_tramo, u.cod_union;"

            ' @id_asunto is used both by the isometric join and by nothing else in this query.
            ' @id_fichero_ultimo restricts both the ult subquery and the outer rows to the same
            ' file.
            Using comando As New MySqlCommand(query, conexion.conexion)
                comando.Parameters.AddWithValue("@id_asunto", _asunto)
                comando.Parameters.AddWithValue("@id_fichero_ultimo", idFicheroUltimoWDUMP)
                ' The timeout is 600 seconds, because the window function runs over the whole
                ' production table, not only this asunto.
                comando.CommandTimeout = 600
                Using adaptador As New MySqlDataAdapter(comando)
                    adaptador.Fill(resultado)
                End Using
            End Using
        Finally
            ' Resume comes before close, so that the close call runs with the automatic closing
            ' behaviour restored.
            conexion.ReanudarAutoCierreConexion()
            conexion.CerrarConexion()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Opens the project summary panel at most once. If a form with the given Name is already open
    ''' it is activated and no new one is built.
    ''' </summary>
    Private Sub Ejecutar_mando_consulta_6(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(6) Then Return
        Dim funciones As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim panel_resumen_proyecto As String = "Panel_Resumen_Proyecto"
        ' If existe_formulario_abierto reports the panel as open but no form in OpenForms has that
        ' Name, the loop ends without returning and a new panel is created below.
        If funciones.existe_formulario_abierto(panel_resumen_proyecto) = True Then
            For Each frmhijo As Form In Application.OpenForms
                If frmhijo.Name = panel_resumen_proyecto Then
                    ' Si el formulario hijo ya está abierto, lo activamos
                    frmhijo.Activate()
                    Return ' Salimos del método después de activar el formulario
                End If
            Next
        End If


        ' The panel receives the same asunto, its display text, the user id and the client id that
        ' this form holds.
        Dim frm_panel_resumen_proyecto As New Panel_Resumen_Proyecto()
        frm_panel_resumen_proyecto._asunto = _asunto
        frm_panel_resumen_proyecto.texto_asunto = tb_asunto.Text
        frm_panel_resumen_proyecto._auth_id = _auth_id
        frm_panel_resumen_proyecto._id_cliente = _id_cliente
        ' Setting Name is what lets the lookup above find this instance on the next click.
        frm_panel_resumen_proyecto.Name = panel_resumen_proyecto
        frm_panel_resumen_proyecto.Show()


    End Sub

    ''' <summary>
    ''' Like the summary panel launcher, but it searches OpenForms directly, skips disposed forms,
    ''' and shows the new window in the taskbar with minimize and maximize buttons.
    ''' </summary>
    Private Sub Ejecutar_mando_consulta_13(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(13) Then Return
        Dim panel_informes_consulta As String = "Panel_Informes_Consulta"

        ' Only the first open form with the panel's Name is reused.
        For Each frmhijo As Form In Application.OpenForms
            If frmhijo.Name = panel_informes_consulta AndAlso Not frmhijo.IsDisposed Then
                ' Activate alone does not restore a minimized window, so the state is set back to
                ' Normal first.
                If frmhijo.WindowState = FormWindowState.Minimized Then
                    frmhijo.WindowState = FormWindowState.Normal
                End If
                frmhijo.Activate()
                frmhijo.BringToFront()
                Return
            End If
        Next

        Dim frm As New Panel_Informes_Consulta()
        frm._asunto = _asunto
        frm.texto_asunto = tb_asunto.Text
        frm._auth_id = _auth_id
        frm._id_cliente = _id_cliente
        frm.Name = panel_informes_consulta
        frm.MinimizeBox = True
        frm.MaximizeBox = True
        frm.ShowInTaskbar = True
        frm.Show()
    End Sub

    ''' <summary>
    ''' Filters the supplied detail and support data in a maximized modal dialog. It returns the
    ''' last preview tables, the period label, and whether ShowDialog ended with OK. Nothing is
    ''' written back to the inputs. The local copies are only replaced when they are Nothing.
    ''' </summary>
    Private Function MostrarVistaPreviaConsulta8ConFiltros(titulo As String, detalleCrudo As DataTable, soportesKg As DataTable, zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto) As Tuple(Of DataTable, DataTable, String, Boolean)
        Dim detalleCrudoLocal As DataTable = detalleCrudo
        Dim soportesKgLocal As DataTable = soportesKg
        Dim zonasLocal As ResumenProyectoConsultas.ZonasPulgadasAsunto = zonas
        ' Null tables become empty ones so that the preview builders always receive a table.
        If detalleCrudoLocal Is Nothing Then detalleCrudoLocal = New DataTable()
        If soportesKgLocal Is Nothing Then soportesKgLocal = New DataTable()
        ' Zone codes are only queried when the caller did not supply them.
        If zonasLocal Is Nothing Then zonasLocal = ResumenProyectoConsultas.ObtenerZonasPulgadasAsunto(_asunto)

        Dim filtros As New ResumenProyectoConsultas.FiltrosMandoConsulta8()
        Dim detallePreview As DataTable = Nothing
        Dim soportesPreview As DataTable = Nothing
        Dim periodoEtiqueta As String = ""
        Dim aceptado As Boolean = False

        ' Item1 holds union types, Item2 materials and Item3 areas. These are the catalogs used to
        ' fill the combo boxes below.
        Dim catalogos = ResumenProyectoConsultas.CargarCatalogosFiltro(_asunto)

        ' The dialog and its controls are disposed at End Using. The results are therefore copied
        ' into locals captured by the closures before that happens.
        Using frmFiltros As New Form()
            frmFiltros.Text = titulo
            frmFiltros.StartPosition = FormStartPosition.CenterParent
            frmFiltros.WindowState = FormWindowState.Maximized

            ' Row 0 holds the filter bar and row 1 the labels, both autosized, and row 2 gives the
            ' grid all remaining height.
            Dim tlp As New TableLayoutPanel()
            tlp.Dock = DockStyle.Fill
            tlp.ColumnCount = 1
            tlp.RowCount = 3
            tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

            ' ===== Barra de filtros =====
            Dim flp As New FlowLayoutPanel()
            flp.Dock = DockStyle.Fill
            flp.AutoSize = True
            flp.WrapContents = True
            flp.Padding = New Padding(8, 6, 8, 4)

            Dim lblPeriodoUniones As New Label() With {.Text = "Periodo uniones:", .AutoSize = True, .Margin = New Padding(0, 10, 4, 0)}
            Dim cmbPeriodoTipo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 110}
            ' Index 0, "Proyecto", is the default. The other items decide which date selectors are
            ' visible and are passed as text to ConstruirRangoPeriodoPreview.
            cmbPeriodoTipo.Items.AddRange(New Object() {"Proyecto", "Día", "Semana", "Mes"})
            cmbPeriodoTipo.SelectedIndex = 0

            Dim dtpPeriodoDia As New DateTimePicker() With {.Format = DateTimePickerFormat.[Short], .Width = 105, .Value = DateTime.Today}

            Dim cmbPeriodoSemana As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 55}
            ' Weeks are offered as text from 1 to 53, so the selected item converts straight to
            ' the week number.
            For s As Integer = 1 To 53
                cmbPeriodoSemana.Items.Add(s.ToString(CultureInfo.InvariantCulture))
            Next
            ' The default week index is DayOfYear \ 7. On 10 January this gives 10 \ 7 = 1, which
            ' selects "2". On day 366 it gives 52, which selects "53".
            cmbPeriodoSemana.SelectedIndex = Math.Max(0, DateTime.Today.DayOfYear \ 7)

            Dim cmbPeriodoAnio As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 70}
            ' Years are listed from Item1 to Item2 inclusive, as returned by
            ' ObtenerRangoAniosParaConsultaProduccion.
            Dim rangoAnios = ObtenerRangoAniosParaConsultaProduccion()
            For anio As Integer = rangoAnios.Item1 To rangoAnios.Item2
                cmbPeriodoAnio.Items.Add(anio.ToString(CultureInfo.InvariantCulture))
            Next
            ' The current year is selected by matching its text, because the items are strings.
            cmbPeriodoAnio.SelectedItem = DateTime.Today.Year.ToString(CultureInfo.InvariantCulture)

            Dim cmbPeriodoMes As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
            For m As Integer = 1 To 12
                ' Year 2000 is used only to get each month's Spanish name. Id carries the month
                ' number from 1 to 12, so SelectedIndex is month − 1.
                cmbPeriodoMes.Items.Add(New With {.Id = m, .Texto = New DateTime(2000, m, 1).ToString("MMMM", CultureInfo.GetCultureInfo("es-ES"))})
            Next
            cmbPeriodoMes.DisplayMember = "Texto"
            cmbPeriodoMes.ValueMember = "Id"
            cmbPeriodoMes.SelectedIndex = DateTime.Today.Month - 1

            Dim cmbMetrica As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 130}
            cmbMetrica.Items.AddRange(New Object() {"Todas", "Solo punteadas", "Solo soldadas"})
            cmbMetrica.SelectedIndex = 0

            ' Item 0, "(todas)", means no area filter. The other items are the area codes taken as
            ' text.
            Dim cmbArea As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 100}
            cmbArea.Items.Add("(todas)")
            For Each rowU As DataRow In catalogos.Item3.Rows
                cmbArea.Items.Add(Convert.ToString(rowU("area"), CultureInfo.InvariantCulture))
            Next
            cmbArea.SelectedIndex = 0

            Dim cmbTipoUnion As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 140}
            cmbTipoUnion.Items.Add(New With {.Id = -1, .Texto = "(todos)"})
            For Each rowT As DataRow In catalogos.Item1.Rows
                cmbTipoUnion.Items.Add(New With {.Id = Convert.ToInt32(rowT("id_tipo_union"), CultureInfo.InvariantCulture), .Texto = Convert.ToString(rowT("tipo_union"), CultureInfo.InvariantCulture)})
            Next
            cmbTipoUnion.DisplayMember = "Texto"
            cmbTipoUnion.ValueMember = "Id"
            cmbTipoUnion.SelectedIndex = 0

            Dim cmbMaterial As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 120}
            cmbMaterial.Items.Add(New With {.Id = -1, .Texto = "(todos)"})
            For Each rowM As DataRow In catalogos.Item2.Rows
                cmbMaterial.Items.Add(New With {.Id = Convert.ToInt32(rowM("id_material"), CultureInfo.InvariantCulture), .Texto = Convert.ToString(rowM("material"), CultureInfo.InvariantCulture)})
            Next
            cmbMaterial.DisplayMember = "Texto"
            cmbMaterial.ValueMember = "Id"
            cmbMaterial.SelectedIndex = 0

            ' The two zone codes of the asunto come first. FW and WS are then added when they
            ' differ, ignoring case, from both codes and are not already listed. For example,
            ' zones FW and SH give (todas), FW, SH, WS.
            Dim cmbSoloZona As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 80}
            cmbSoloZona.Items.AddRange(New Object() {"(todas)", zonasLocal.CodZona1, zonasLocal.CodZona2})
            For Each zonaExtra As String In {"FW", "WS"}
                If Not String.Equals(zonasLocal.CodZona1, zonaExtra, StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(zonasLocal.CodZona2, zonaExtra, StringComparison.OrdinalIgnoreCase) AndAlso Not cmbSoloZona.Items.Contains(zonaExtra) Then
                    cmbSoloZona.Items.Add(zonaExtra)
                End If
            Next
            cmbSoloZona.SelectedIndex = 0

            ' The check box labels follow the asunto's zone codes. The first maps to ExcluirCampo
            ' and the second to ExcluirTaller in the filter builder.
            Dim chkSinZona1 As New CheckBox() With {.Text = "Sin " & zonasLocal.CodZona1, .AutoSize = True, .Margin = New Padding(8, 8, 4, 0)}
            Dim chkSinZona2 As New CheckBox() With {.Text = "Sin " & zonasLocal.CodZona2, .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)}
            Dim chkSinSold As New CheckBox() With {.Text = "Sin soldadas", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)}
            Dim chkSinPunt As New CheckBox() With {.Text = "Sin punteadas", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)}
            Dim chkSoloPend As New CheckBox() With {.Text = "Solo pend. soldar", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)}
            Dim chkSinSoporte As New CheckBox() With {.Text = "Sin uniones S%", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)}
            Dim chkSoloSoporte As New CheckBox() With {.Text = "Solo uniones S%", .AutoSize = True, .Margin = New Padding(4, 8, 4, 0)}

            Dim btnAplicar As New Button() With {.Text = "Aplicar filtros", .AutoSize = True, .Margin = New Padding(12, 6, 4, 0)}
            Dim btnReset As New Button() With {.Text = "Reset", .AutoSize = True, .Margin = New Padding(4, 6, 0, 0)}

            flp.Controls.AddRange(New Control() {
                lblPeriodoUniones, cmbPeriodoTipo, dtpPeriodoDia, cmbPeriodoSemana, cmbPeriodoAnio, cmbPeriodoMes,
                New Label() With {.Text = "Métrica:", .AutoSize = True, .Margin = New Padding(8, 10, 4, 0)}, cmbMetrica,
                New Label() With {.Text = "Área:", .AutoSize = True, .Margin = New Padding(8, 10, 4, 0)}, cmbArea,
                New Label() With {.Text = "Tipo:", .AutoSize = True, .Margin = New Padding(8, 10, 4, 0)}, cmbTipoUnion,
                New Label() With {.Text = "Material:", .AutoSize = True, .Margin = New Padding(8, 10, 4, 0)}, cmbMaterial,
                New Label() With {.Text = "Solo zona:", .AutoSize = True, .Margin = New Padding(8, 10, 4, 0)}, cmbSoloZona,
                chkSinZona1, chkSinZona2, chkSinSold, chkSinPunt, chkSoloPend, chkSinSoporte, chkSoloSoporte,
                btnAplicar, btnReset
            })

            ' ===== Etiquetas =====
            Dim lblPeriodo As New Label()
            lblPeriodo.Dock = DockStyle.Top
            lblPeriodo.AutoSize = True
            lblPeriodo.Padding = New Padding(8, 2, 8, 4)
            lblPeriodo.Font = New Drawing.Font("Tahoma", 8.25F, Drawing.FontStyle.Italic)

            Dim lblTotal As New Label()
            lblTotal.Dock = DockStyle.Top
            lblTotal.AutoSize = True
            lblTotal.Padding = New Padding(8, 4, 8, 2)
            lblTotal.Font = New Drawing.Font("Tahoma", 9.0F, Drawing.FontStyle.Bold)

            Dim dgv As New DataGridView()
            dgv.Dock = DockStyle.Fill
            dgv.ReadOnly = True
            dgv.AllowUserToAddRows = False
            dgv.AllowUserToDeleteRows = False
            ' Grid setup beyond read-only and no add or delete is left to
            ' PrepararGridPreviewMando.
            PrepararGridPreviewMando(dgv)

            ' ==== FUNC que construye los filtros actuales ====
            Dim construirFiltros As Func(Of ResumenProyectoConsultas.FiltrosMandoConsulta8) =
                Function()
                    ' A SelectedIndex of -1 or 0 is folded to 0, which the builder reads as "no
                    ' filter" for area, material and type.
                    Dim idxArea As Integer = If(cmbArea.SelectedIndex <= 0, 0, cmbArea.SelectedIndex)
                    Dim idxMat As Integer = If(cmbMaterial.SelectedIndex <= 0, 0, cmbMaterial.SelectedIndex)
                    Dim idxTip As Integer = If(cmbTipoUnion.SelectedIndex <= 0, 0, cmbTipoUnion.SelectedIndex)

                    ' The period selectors are all read every time, including hidden ones. The
                    ' range is returned as a start date and an exclusive end date.
                    Dim periodoUniones = ConstruirRangoPeriodoPreview(cmbPeriodoTipo.SelectedItem?.ToString(), dtpPeriodoDia.Value, CInt(cmbPeriodoSemana.SelectedItem), CInt(cmbPeriodoAnio.SelectedItem), CInt(cmbPeriodoMes.SelectedItem.Id))
                    ' Métrica index 1 maps to Punteadas, index 2 to Soldadas, and anything else to
                    ' Totales. The type and material filters take the Id of the selected anonymous
                    ' item.
                    Return New ResumenProyectoConsultas.FiltrosMandoConsulta8() With {
                        .FechaDesde = periodoUniones.Item1, .FechaHastaExclusiva = periodoUniones.Item2,
                        .Metrica = If(cmbMetrica.SelectedIndex = 1, ResumenProyectoConsultas.MetricaProduccion.Punteadas, If(cmbMetrica.SelectedIndex = 2, ResumenProyectoConsultas.MetricaProduccion.Soldadas, ResumenProyectoConsultas.MetricaProduccion.Totales)),
                        .CodArea = If(idxArea = 0, Nothing, cmbArea.SelectedItem?.ToString()),
                        .IdTipoUnion = If(idxTip = 0, Nothing, cmbTipoUnion.SelectedItem.Id),
                        .IdMaterial = If(idxMat = 0, Nothing, cmbMaterial.SelectedItem.Id),
                        .SoloZona = If(cmbSoloZona.SelectedIndex <= 0, Nothing, cmbSoloZona.SelectedItem?.ToString()),
                        .ExcluirCampo = chkSinZona1.Checked,
                        .ExcluirTaller = chkSinZona2.Checked,
                        .ExcluirSoldadas = chkSinSold.Checked,
                        .ExcluirPunteadas = chkSinPunt.Checked,
                        .SoloPendientesSoldar = chkSoloPend.Checked,
                        .ExcluirUnionesSoporte = chkSinSoporte.Checked,
                        .SoloUnionesSoporte = chkSoloSoporte.Checked
                    }
                End Function

            ' ==== ACTION que muestra solo los selectores del periodo elegido ====
            Dim actualizarSelectoresPeriodo As Action =
                Sub()
                    ' "Proyecto" hides every date selector. Día, Semana and Mes each show their
                    ' own selector plus the year.
                    Dim opcion As String = cmbPeriodoTipo.SelectedItem?.ToString()
                    dtpPeriodoDia.Visible = (opcion = "Día")
                    cmbPeriodoSemana.Visible = (opcion = "Semana")
                    cmbPeriodoMes.Visible = (opcion = "Mes")
                    cmbPeriodoAnio.Visible = (opcion = "Día" OrElse opcion = "Semana" OrElse opcion = "Mes")
                End Sub

            ' Changing the period type updates only which selectors are visible. The grid is not
            ' refreshed until Aplicar or Reset is pressed.
            AddHandler cmbPeriodoTipo.SelectedIndexChanged,
                Sub()
                    actualizarSelectoresPeriodo.Invoke()
                End Sub
            ' Runs once so that the initial "Proyecto" state hides the day, week, month and year
            ' selectors before the dialog opens.
            actualizarSelectoresPeriodo.Invoke()

            ' ==== ACTION que repinta la vista con los filtros actuales ====
            Dim refrescar As Action =
                Sub()
                    ' Overwrites the captured filters variable, so the last applied filters are
                    ' the ones in force when the dialog closes.
                    filtros = construirFiltros()
                    ' Each refresh works from the unfiltered local data. Filters therefore never
                    ' stack across refreshes. Item1 is the detail, Item2 the supports and Item3
                    ' the period text.
                    Dim r = ResumenProyectoConsultas.ConstruirVistaPreviaDuroTramoDesdeDetalle(detalleCrudoLocal, soportesKgLocal, filtros, zonasLocal)
                    detallePreview = r.Item1
                    soportesPreview = r.Item2
                    periodoEtiqueta = r.Item3
                    lblPeriodo.Text = periodoEtiqueta
                    ' Totals come from the filtered tables, not from the raw data. They are
                    ' formatted with the invariant culture, so 1234.567 kg shows as "1,234.57".
                    With ProduccionPulgadasSql.CalcularTotalesPreviewDuroTramoPulgadas(detallePreview, soportesPreview, zonasLocal)
                        lblTotal.Text = "Total: " & .Kg.ToString("N2", CultureInfo.InvariantCulture) & " kg  |  " & .Pulgadas.ToString("N1", CultureInfo.InvariantCulture) & " pulgadas"
                    End With
                    ' Binding the new table replaces the grid contents in one step.
                    dgv.DataSource = detallePreview
                End Sub

            AddHandler btnAplicar.Click,
                Sub()
                    refrescar.Invoke()
                End Sub

            ' Restores every selector to the same defaults used when the dialog was built, then
            ' refreshes at once, unlike ordinary edits.
            AddHandler btnReset.Click,
                Sub()
                    ' Setting index 0 also fires the period type handler, which hides the date
                    ' selectors again.
                    cmbPeriodoTipo.SelectedIndex = 0
                    dtpPeriodoDia.Value = DateTime.Today
                    cmbPeriodoSemana.SelectedIndex = Math.Max(0, DateTime.Today.DayOfYear \ 7)
                    cmbPeriodoAnio.SelectedItem = DateTime.Today.Year.ToString(CultureInfo.InvariantCulture)
                    cmbPeriodoMes.SelectedIndex = DateTime.Today.Month - 1
                    cmbMetrica.SelectedIndex = 0
                    cmbArea.SelectedIndex = 0
                    cmbTipoUnion.SelectedIndex = 0
                    cmbMaterial.SelectedIndex = 0
                    cmbSoloZona.SelectedIndex = 0
                    chkSinZona1.Checked = False
                    chkSinZona2.Checked = False
                    chkSinSold.Checked = False
                    chkSinPunt.Checked = False
                    chkSoloPend.Checked = False
                    chkSinSoporte.Checked = False
                    chkSoloSoporte.Checked = False
                    ' Reset is the only control change besides Aplicar that repaints the grid.
                    refrescar.Invoke()
                End Sub

            ' Keeps the two support check boxes mutually exclusive. Unchecking the other box fires
            ' its handler, but that handler does nothing for an unchecked box, so no loop occurs.
            AddHandler chkSoloSoporte.CheckedChanged,
                Sub()
                    If chkSoloSoporte.Checked Then
                        ' "Solo uniones S%" activado -> desactivar "Sin uniones S%"
                        chkSinSoporte.Checked = False
                    End If
                End Sub

            ' Mirror of the handler above. Checking "Sin uniones S%" clears "Solo uniones S%".
            AddHandler chkSinSoporte.CheckedChanged,
                Sub()
                    If chkSinSoporte.Checked Then
                        ' "Sin uniones S%" activado -> desactivar "Solo uniones S%"
                        chkSoloSoporte.Checked = False
                    End If
                End Sub

            ' Permitir re-filtrar en vivo; botones de exportación para exportar lo que están viendo
            AnadirBotonesExportacionPreview(flp, frmFiltros, Function() ValidarPermisoMandosConsulta(8))

            ' ===== Zona DataGrid =====
            Dim dockTop As New Panel() With {.Dock = DockStyle.Top, .AutoSize = True}
            ' Both labels are docked to the top of an autosized panel, which sits in layout row 1
            ' above the grid.
            dockTop.Controls.Add(lblTotal)
            dockTop.Controls.Add(lblPeriodo)
            lblPeriodo.Top = lblTotal.Bottom + 2

            ' The filter bar goes into row 0 and the grid into row 2, the row with the 100 percent
            ' style.
            tlp.Controls.Add(flp, 0, 0)
            tlp.Controls.Add(dockTop, 0, 1)
            tlp.Controls.Add(dgv, 0, 2)


            frmFiltros.Controls.Add(tlp)
            ' Registered before ShowDialog so that the grid's handling on close is attached for
            ' the dialog's whole life.
            DesvincularGridPreviewAlCerrar(frmFiltros, dgv)
            ' The single initial refresh makes the grid and totals show the unfiltered "Proyecto"
            ' view when the dialog opens.
            refrescar.Invoke() ' pintamos el DataGrid completo una sola vez

            ' aceptado is True only when the dialog closes with DialogResult.OK. Closing it any
            ' other way returns False together with the last preview.
            aceptado = frmFiltros.ShowDialog(Me) = DialogResult.OK
        End Using
        ' The tuple holds whatever the last refresh produced, even when aceptado is False.
        Return Tuple.Create(detallePreview, soportesPreview, periodoEtiqueta, aceptado)
    End Function

#Region "MANDOS_LISTADO_UNIONES"

    Private Shared Function SqlConsulta7JoinGuActiva(aliasGu As String) As String
        Return "LEFT JOIN (" &
               "SELECT gu0.* FROM gstpr_wm_datos_caracteristicas_union_generales gu0 " &
               "INNER JOIN (" &
               "  SELECT gux.id_union, MAX(gux.id_datos_caracteristicas_union) AS id_max " &
               "  FROM gstpr_wm_datos_caracteristicas_union_generales gux " &
               "  INNER JOIN gstpr_wm_uniones ux ON ux.id_union = gux.id_union AND ux.f_eliminar IS NULL " &
               "  INNER JOIN gstpr_wm_isometricos ix ON ix.id_isometrico = ux.id_isometrico AND ix.f_eliminar IS NULL AND ix.id_asunto = @id_asunto " &
               "  WHERE gux.f_eliminar IS NULL GROUP BY gux.id_union" &
               ") gu_pick ON gu_pick.id_union = gu0.id_union AND gu_pick.id_max = gu0.id_datos_caracteristicas_union " &
               "WHERE gu0.f_eliminar IS NULL) " & aliasGu & " ON " & aliasGu & ".id_union = u.id_union"
    End Function

#End Region

End Class
