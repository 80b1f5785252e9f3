' Part of a form that lists the current asunto's unions that have required end records but no
' complete production record, and handles sending chat messages and creating chat conversations.
' The query function opens a Conexion, fills a DataTable from one MySQL statement filtered by
' _asunto, and closes the connection in a Finally block. The consulta 12 handler reuses the
' consulta 11 handler. Both chat handlers treat an empty error string as success. On success they
' update _idConversacionActiva or _ultimoMensajePintado and then call the chat refresh methods.
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports iTextSharp.text.pdf.events
Imports MySqlConnector
Imports JalnoVio.Global_functions
Imports PdfSharp.Drawing
Imports PdfSharp.Fonts
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO
Imports Renci.SshNet
Imports System.Data
Imports System.Data.Common
Imports System.Diagnostics.CodeAnalysis
Imports System.DirectoryServices.Protocols
Imports System.IO.Compression
Imports System.Text.RegularExpressions
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Button

Partial Public Class Form_DodoMilenium
    Inherits Form

    Private Function EjecutarConsulta_mando_ensayos_sin_produccion() As DataTable
        Dim dt As New DataTable()
        Dim objconexion As New Conexion(Nothing)
        Try
            ' The Finally block closes the connection even when the query or Fill throws.
            If Not objconexion.IsOpen Then objconexion.AbrirConexion(True)
            ' The flanged test (a bridada row exists, or tipo_union is in
            ' SqlTipoUnionBridadaInList) appears in tipo_produccion, in motivo_sin_produccion and
            ' in the WHERE clause, so all three must be changed together. The inserted list must
            ' be valid SQL after IN. The w_pref subquery picks one WPS per
            ' especificacion/tipo_union pair used in the asunto. It scores procedimiento as 300
            ' for GTAW/TIG plus SMAW/MMA, 200 for TIG only, 100 for SMAW only and 10 otherwise,
            ' breaking ties by the lower id. For example, ids 7 (SMAW) and 4 (TIG) concatenate to
            ' "4,7", so 4 is taken. The <=> operator lets NULL keys match. Remesas count only when
            ' the requirement is not liberado. Rows with at least one informe sort first.
            Dim sqlUnidadesWeldSql As String =
"SELECT
    COALESCE(ru.cod_unidad, ub.cod_ubicacion, '') AS area,
    i.cod_isometrico,
    IFNULL(CONVERT(t.cod_tramo USING latin1), '') AS cod_tramo,
    u.cod_union,
    u.id_union,
    CASE WHEN (bg.id_union IS NOT NULL OR IFNULL(tu.id_tipo_union, 0) IN " & BridasParAprieteConsultas.SqlTipoUnionBridadaInList & ") THEN 'BRIDADA' ELSE 'SOLDADA' END AS tipo_produccion,
    IFNULL(tu.tipo_union, '') AS tipo_union,
    IFNULL(esp.cod_especificacion, '') AS cod_especificacion,
    IFNULL(CAST(dia.diametro_pulgadas AS CHAR), '') AS diametro,
    IFNULL(ub.cod_ubicacion, '') AS zona_trabajo,
    CASE
        WHEN COUNT(DISTINCT inf.id_end_informe) > 0 THEN 'con end realizados'
        ELSE 'marcada para end'
    END AS estado_end,
    GROUP_CONCAT(DISTINCT CONVERT(en.cod_end USING latin1) ORDER BY en.cod_end SEPARATOR '+') AS ends,
    GROUP_CONCAT(DISTINCT CONVERT(inf.cod_end_informe USING latin1) ORDER BY inf.cod_end_informe SEPARATOR ', ') AS informes,
    COUNT(DISTINCT inf.id_end_informe) AS n_informes,
    MAX(CASE WHEN inf.id_end_informe IS NOT NULL THEN CAST(inf.f_crear AS DATE) END) AS fecha_ultimo_informe,
    CASE
        WHEN COUNT(DISTINCT CASE
                WHEN rem.id_end_remesa IS NOT NULL AND IFNULL(rq.liberado, 0) = 0
                THEN rem.id_end_remesa END) > 0 THEN 'Sí'
        ELSE 'No'
    END AS en_remesa,
    GROUP_CONCAT(DISTINCT CASE
        WHEN rem.id_end_remesa IS NOT NULL AND IFNULL(rq.liberado, 0) = 0
        THEN CONVERT(rem.cod_end_remesa USING latin1) END
        ORDER BY rem.cod_end_remesa SEPARATOR ', ') AS remesas,
    COUNT(DISTINCT CASE
        WHEN rem.id_end_remesa IS NOT NULL AND IFNULL(rq.liberado, 0) = 0
        THEN rem.id_end_remesa END) AS n_remesas,
    CASE
        WHEN p.id_union IS NULL THEN 'sin fila producción'
        WHEN (bg.id_union IS NOT NULL OR IFNULL(tu.id_tipo_union, 0) IN " & BridasParAprieteConsultas.SqlTipoUnionBridadaInList & ") THEN 'bridada sin fecha embridado/apriete'
        WHEN p.fecha_soldado IS NULL OR YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) <= 1 THEN 'sin fecha_soldado'
        ELSE 'sin soldador'
    END AS motivo_sin_produccion,
    IFNULL(wps_prod.procedimiento, '') AS wps_guardado,
    IFNULL(wps_calc.procedimiento, '') AS wps_calculado,
    IFNULL(CAST(emp_sold.cod_soldador_Portugal AS CHAR), '') AS soldador,
    p.fecha_armado,
    p.fecha_punteado,
    p.fecha_soldado,
    p.fecha_embridado,
    p.fecha_apriete
FROM gstpr_wm_uniones u
INNER JOIN gstpr_wm_isometricos i
        ON i.id_isometrico = u.id_isometrico
       AND i.f_eliminar IS NULL
       AND i.id_asunto = @id_asunto
INNER JOIN gstpr_wm_end_requeridos rq
        ON rq.id_union = u.id_union
       AND rq.f_eliminar IS NULL
INNER JOIN gstpr_wm_end en
        ON en.id_end = rq.id_end
LEFT JOIN gstpr_wm_end_requeridos_r_i ri
       ON ri.id_end_requerido = rq.id_end_requerido
      AND ri.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_informes inf
       ON inf.id_end_informe = ri.id_end_informe
      AND inf.f_eliminar IS NULL
LEFT JOIN gstpr_wm_end_remesas rem
       ON rem.id_end_remesa = ri.id_end_remesa
      AND rem.f_eliminar IS NULL
LEFT JOIN gstpr_wm_tramos t
       ON t.id_tramo = u.id_tramo
      AND t.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_produccion_union p
       ON p.id_union = u.id_union
      AND p.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_bridada_generales bg
       ON bg.id_union = u.id_union
      AND bg.f_eliminar IS NULL
LEFT JOIN gstpr_wm_datos_caracteristicas_union_generales gu
       ON gu.id_union = u.id_union
      AND gu.f_eliminar IS NULL
LEFT JOIN gstpr_iso_tipo_union tu
       ON tu.id_tipo_union = gu.tipo_union
LEFT JOIN gstpr_wm_ubicacion ub
       ON ub.id_ubicacion = gu.zona_trabajo
LEFT JOIN DodoM_norravex_contrato_unidad cu
       ON cu.id_contrato_unidad = i.id_contrato_unidad
LEFT JOIN DodoM_norravex_unidad ru
       ON ru.id_unidad = cu.id_unidad
      AND ru.f_eliminar IS NULL
LEFT JOIN gstpr_iso_diametros dia
       ON dia.id_diametro = gu.diametro
LEFT JOIN gstpr_wm_uniones_especificacion esp
       ON esp.id_especificacion = gu.cod_especificacion
LEFT JOIN gstpr_calidad_wps wps_prod
       ON wps_prod.id_wps = p.wps
      AND wps_prod.f_eliminar IS NULL
LEFT JOIN (
    SELECT h.id_especificacion, h.id_tipo_union,
        CAST(SUBSTRING_INDEX(
            GROUP_CONCAT(
                h.id_wps ORDER BY
                (CASE
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'GTAW|TIG'
                     AND UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'SMAW|MMA' THEN 300
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'GTAW|TIG' THEN 200
                    WHEN UPPER(IFNULL(wx.procedimiento, '')) REGEXP 'SMAW|MMA' THEN 100
                    ELSE 10
                 END) DESC,
                h.id_wps ASC SEPARATOR ','
            ),
            ',', 1
        ) AS UNSIGNED) AS id_wps_pref
    FROM DodoM_combinaciones_wps_hash h
    INNER JOIN (
        SELECT DISTINCT gu_k.cod_especificacion, gu_k.tipo_union
        FROM gstpr_wm_uniones u_k
        INNER JOIN gstpr_wm_isometricos i_k
          ON i_k.id_isometrico = u_k.id_isometrico AND i_k.f_eliminar IS NULL AND i_k.id_asunto = @id_asunto
        INNER JOIN gstpr_wm_datos_caracteristicas_union_generales gu_k
          ON gu_k.id_union = u_k.id_union AND gu_k.f_eliminar IS NULL
        WHERE u_k.f_eliminar IS NULL
    ) keys_as ON keys_as.cod_especificacion <=> h.id_especificacion AND keys_as.tipo_union <=> h.id_tipo_union
    INNER JOIN gstpr_calidad_wps wx
           ON wx.id_wps = h.id_wps
          AND wx.f_eliminar IS NULL
    WHERE h.f_eliminar IS NULL
    GROUP BY h.id_especificacion, h.id_tipo_union
) w_pref
       ON w_pref.id_especificacion <=> gu.cod_especificacion
      AND w_pref.id_tipo_union <=> gu.tipo_union
LEFT JOIN gstpr_calidad_wps wps_calc
       ON wps_calc.id_wps = w_pref.id_wps_pref
      AND wps_calc.f_eliminar IS NULL
LEFT JOIN empleados emp_sold
       ON emp_sold.cod_empleado = p.soldador1
WHERE u.f_eliminar IS NULL
  AND u.f_anular IS NULL
  AND NOT (
        CASE WHEN (bg.id_union IS NOT NULL OR IFNULL(tu.id_tipo_union, 0) IN " & BridasParAprieteConsultas.SqlTipoUnionBridadaInList & ") THEN
            (p.id_union IS NOT NULL AND (
                   (p.fecha_embridado IS NOT NULL AND YEAR(IFNULL(p.fecha_embridado, '1900-01-01')) > 1)
                OR (p.fecha_apriete   IS NOT NULL AND YEAR(IFNULL(p.fecha_apriete,   '1900-01-01')) > 1)))
        ELSE
            (p.id_union IS NOT NULL
             AND p.fecha_soldado IS NOT NULL
             AND YEAR(IFNULL(p.fecha_soldado, '1900-01-01')) > 1
             AND IFNULL(p.soldador1, 0) > 0)
        END
      )
GROUP BY u.id_union
ORDER BY
    CASE
        WHEN COUNT(DISTINCT inf.id_end_informe) > 0 THEN 0
        ELSE 1
    END,
    area, i.cod_isometrico, cod_tramo, u.cod_union;"

            Using cmd As New MySqlCommand(sqlUnidadesWeldSql, objconexion.conexion)
                ' The single @id_asunto binding serves both places it appears: the main isometric
                ' join and the keys_as subquery inside w_pref.
                cmd.Parameters.AddWithValue("@id_asunto", _asunto)
                ' Allows the statement up to 300 seconds before the command times out.
                cmd.CommandTimeout = 300
                Using adapter As New MySqlDataAdapter(cmd)
                    adapter.Fill(dt)
                End Using
            End Using
        Finally
            objconexion.CerrarConexion()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Delegates to the consulta 11 handler with the same sender and event arguments, so consulta
    ''' 12 produces whatever consulta 11 produces.
    ''' </summary>
    Private Sub Ejecutar_mando_consulta_12(sender As Object, e As MouseEventArgs)
        Ejecutar_mando_consulta_11(sender, e)
    End Sub

    Private NotInheritable Class TarjetaHomeInfo
        Public Clave As String
        Public LblAcceso As Label
    End Class

    ''' <summary>
    ''' Does nothing unless a conversation is active (id above 0) and the message box exists. A
    ''' validation failure is shown only in the status label, with no dialog.
    ''' </summary>
    Private Async Sub OnEnviarMensaje()
        If _idConversacionActiva <= 0 OrElse _txtMensaje Is Nothing Then Return
        Dim texto As String = _txtMensaje.Text.Trim()
        Dim errorEnvio As String = MiActividadChatConsultas.ValidarMensaje(texto)
        If errorEnvio <> "" Then
            If _lblChatEstado IsNot Nothing Then _lblChatEstado.Text = errorEnvio
            Return
        End If

        ' Disables the input while the send is awaited. The Finally block re-enables it whether
        ' the send returns or throws, and an exception is converted into the error text shown
        ' below.
        _txtMensaje.Enabled = False
        Try
            errorEnvio = Await MiActividadChatConsultas.EnviarAsync(FuncionesMiActividad(), _idConversacionActiva, _auth_id, texto, "")
        Catch ex As Exception
            errorEnvio = ex.Message
        Finally
            _txtMensaje.Enabled = True
        End Try

        If errorEnvio <> "" Then
            MessageBox.Show(Me, "No se pudo enviar: " & errorEnvio, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            _txtMensaje.Clear()
            _txtMensaje.Focus()
            If _lblChatEstado IsNot Nothing Then _lblChatEstado.Text = "Intro envía · Mayús+Intro salta de línea"
            ' Clears the painted-message marker before the message and conversation lists are
            ' refreshed.
            _ultimoMensajePintado = 0
            RefrescarMensajesChat(False)
            RecargarConversacionesChat(True, False)
        End If
    End Sub

    ''' <summary>
    ''' Returns without action if the dialog yields Nothing or is not accepted. Otherwise it asks
    ''' MiActividadChatConsultas to create the conversation with the chosen participants and title.
    ''' The returned tuple carries the new id in Item1 and an error text in Item2, where an empty
    ''' Item2 means success.
    ''' </summary>
    Private Async Sub OnNuevaConversacion()
        Dim fn As Funciones = FuncionesMiActividad()
        Dim resultado As MiActividadDlgConversacion.Resultado = MiActividadDlgConversacion.Pedir(Me, fn, _auth_id)
        If resultado Is Nothing OrElse Not resultado.Aceptado Then Return

        Dim creada As (Integer, String) = Await MiActividadChatConsultas.CrearConversacionAsync(fn, _asunto, _auth_id, resultado.Participantes, resultado.Titulo)
        If creada.Item2 <> "" Then
            MessageBox.Show(Me, "No se pudo crear la conversación: " & creada.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        Else
            ' Makes the new conversation active and clears the painted-message marker before
            ' reloading the conversation list. It then re-enables and focuses the message box so
            ' the user can type immediately.
            _idConversacionActiva = creada.Item1
            _ultimoMensajePintado = 0
            RecargarConversacionesChat(True, False)
            If _txtMensaje IsNot Nothing Then
                _txtMensaje.Enabled = True
                _txtMensaje.Focus()
            End If
        End If
    End Sub

End Class
