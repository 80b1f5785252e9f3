' Adds "Renombrar…" and "Eliminar unión…" buttons to the union configuration form and runs both
' actions on one union. When the form is shown, the buttons are placed in the same container as
' btGuardar. Each click finds the target id, with the editor's union taking precedence over the
' grid selection. It then loads a fresh dependency snapshot into InfoUnionAccion with one query,
' checks it, and asks for confirmation. Only then does it write through a new Funciones instance.
' A delete is a soft delete that sets f_eliminar and is refused while END reports are linked; a
' rename must be unique among the live unions of the same isometric.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports JalnoVio.PorcentajeEndConfigUnionesPersistencia
Imports JalnoVio.PorcentajeEndConfigUnionesSenaMod
Imports JalnoVio.PorcentajeEndConfigUnionesThinkMod

Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits Form

    ''' <summary>
    ''' Pairs a list of strings (Campos) with ValoresCaracteristicas values keyed by integer in
    ''' PorUnion.
    ''' </summary>
    Private Class UndoCaracteristicasAccion
        Public Campos As List(Of String)
        Public PorUnion As Dictionary(Of Integer, PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas)
    End Class

    ''' <summary>
    ''' Dependencias de una unión para decidir si se puede eliminar/renombrar.
    ''' Los ENDs requeridos y la cola viva NO bloquean la baja (la cola PENDIENTE/AUTORIZADO
    ''' se da de baja junto con la unión). Los informes SÍ, pues afectan a la facturación.
    ''' </summary>
    Private Class InfoUnionAccion
        Public IdUnion As Integer
        Public CodUnion As String
        ''' <summary>
        ''' Set to 0 when id_isometrico is DBNull in the loaded row.
        ''' </summary>
        Public IdIsometrico As Integer
        ''' <summary>
        ''' Empty rather than DBNull, because the query wraps the code in IFNULL; this includes the
        ''' case where the LEFT JOIN finds no isometric.
        ''' </summary>
        Public CodIsometrico As String
        Public NProd As Integer                 'fechas armado/punteado/soldado/embridado/apriete
        Public NEndRequeridos As Integer
        ''' <summary>
        ''' Counts live link rows, not requirements, so one requirement with two live links that
        ''' carry a remesa or informe adds 2.
        ''' </summary>
        Public NEndMarcados As Integer          'con remesa o informe
        ''' <summary>
        ''' Two links to the same report give 1, three links to two reports give 2; delete refuses
        ''' any value above 0.
        ''' </summary>
        Public NInformes As Integer             'distinct id_end_informe → bloqueo duro
        ''' <summary>
        ''' Counts live flanged-characteristics rows whose checklist row is also live; the delete
        ''' dialog shows it only as SÍ or no.
        ''' </summary>
        Public NChecklistBridas As Integer
        ''' <summary>
        ''' The only queue count that drives a write on delete; the rename message adds it to
        ''' NColaOtras.
        ''' </summary>
        Public NColaPendAut As Integer          'PENDIENTE/AUTORIZADO → se dan de baja
        Public NColaOtras As Integer            'EN_PROCESO/SUBIDO/ERROR → ni se tocan
    End Class

#Region "Auxiliares"

    ''' <summary>
    ''' Null or DBNull gives "—" and a DateTime is formatted directly; any other value is turned
    ''' into text and parsed, and text that does not parse is returned unchanged.
    ''' </summary>
    Private Shared Function FmtFecha(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return "—"
        If TypeOf v Is DateTime Then Return DirectCast(v, DateTime).ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        Dim s = Convert.ToString(v, CultureInfo.InvariantCulture)
        Dim d As DateTime
        ' Parses with the invariant culture first; text it rejects, such as day-first text with a
        ' day above 12, gets a second attempt with the current culture.
        If DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AssumeLocal, d) _
            OrElse DateTime.TryParse(s, d) Then
            Return d.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)
        End If
        Return s
    End Function

    ''' <summary>
    ''' Null and DBNull both become an empty string, and other values are converted with the
    ''' invariant culture and trimmed.
    ''' </summary>
    Private Shared Function FmtTxt(v As Object) As String
        If v Is Nothing OrElse IsDBNull(v) Then Return ""
        Return Convert.ToString(v, CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' auth_id como literal SQL: el entero validado o NULL.
    ''' </summary>
    Private Function AuthIdSql() As String
        Dim authId As Integer
        ' Nothing counts as empty text; empty or non-integer text yields the bare literal NULL,
        ' which lets the result go straight into SQL without quotes. Zero and negative ids pass
        ' through as numbers here, unlike in RegistrarHistRenombrado.
        If Integer.TryParse(If(_auth_id, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, authId) Then
            Return authId.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

#End Region

#Region "Botones Eliminar / Renombrar union"
    ' --- Botones "Eliminar unión" / "Renombrar unión" (Acciones sobre la unión) ---

    Private Sub AccionesUnion_FormShown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Los botones se crean al mostrar el form, cuando btGuardar ya tiene Parent.
        AsegurarBotonesAccionesUnion()
    End Sub

    ''' <summary>
    ''' Crea los botones "Renombrar unión" y "Eliminar unión" una sola vez, junto a "Guardar".
    ''' Idempotente. No bloqueante: si btGuardar es null o no tiene Parent se sale en
    ''' silencio (los botones no se insertan y no rompe nada).
    ''' </summary>
    Private Sub AsegurarBotonesAccionesUnion()
        ' btEliminarUnion marks the work as done: once it exists, later calls return at once and
        ' no duplicate buttons are added.
        If btEliminarUnion IsNot Nothing Then Return
        ' Returning here leaves btEliminarUnion Nothing, so the first check does not stop a later
        ' call from building the buttons.
        If btGuardar Is Nothing OrElse btGuardar.Parent Is Nothing Then Return

        ' Renombrar va primero y Eliminar lo sigue. Mar. izq. de Renombrar = 12 para despegarlo de Guardar.
        btRenombrarUnion = New Button() With {
            .Text = "Renombrar…", .AutoSize = True,
            .Font = New Font("Tahoma", 8.0!), .Margin = New Padding(12, 0, 4, 0), .Height = 26
        }
        btEliminarUnion = New Button() With {
            .Text = "Eliminar unión…", .AutoSize = True,
            .Font = New Font("Tahoma", 8.0!), .ForeColor = Color.FromArgb(150, 30, 30),
            .Margin = New Padding(0), .Height = 26
        }
        AddHandler btRenombrarUnion.Click, AddressOf OnRenombrarUnionClick
        AddHandler btEliminarUnion.Click, AddressOf OnEliminarUnionClick
        ' Both buttons join btGuardar's parent after its existing controls; Renombrar is added
        ' first, so in a flowing container it sits before Eliminar, and its left margin of 12
        ' separates it from Guardar.
        btGuardar.Parent.Controls.Add(btRenombrarUnion)
        btGuardar.Parent.Controls.Add(btEliminarUnion)
    End Sub


    ''' <summary>
    ''' A value of 0 or below in _idUnionEditor means no union is in the editor and falls back to
    ''' the grid selection; callers treat a final result of 0 or below as nothing selected.
    ''' </summary>
    Private Function IdUnionParaAccion() As Integer
        Dim id As Integer = _idUnionEditor
        If id <= 0 Then id = IdUnionSeleccionadaGrid()
        Return id
    End Function

    Private Function CargarInfoUnionAccion(idUnion As Integer) As InfoUnionAccion
        ' Produces one row per union, with each count from its own correlated subquery; the
        ' f_eliminar IS NULL filter makes an already-deleted union return no row at all.
        Dim sId = idUnion.ToString(CultureInfo.InvariantCulture)
        Dim sql As String =
            "SELECT" & vbCrLf &
            "  u.id_union," & vbCrLf &
            "  CONVERT(IFNULL(u.cod_union, '') USING latin1) AS cod_union," & vbCrLf &
            "  u.id_isometrico," & vbCrLf &
            "  CONVERT(IFNULL(i.cod_isometrico, '') USING latin1) AS cod_isometrico," & vbCrLf &
            "  (SELECT COUNT(*) FROM gstpr_wm_datos_produccion_union p" & vbCrLf &
            "    WHERE p.id_union = u.id_union AND p.f_eliminar IS NULL" & vbCrLf &
            "      AND (p.fecha_armado IS NOT NULL OR p.fecha_punteado IS NOT NULL OR p.fecha_soldado IS NOT NULL" & vbCrLf &
            "           OR p.fecha_embridado IS NOT NULL OR p.fecha_apriete IS NOT NULL)) AS n_prod," & vbCrLf &
            "  (SELECT COUNT(*) FROM gstpr_wm_end_requeridos rq" & vbCrLf &
            "    WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL) AS n_end_req," & vbCrLf &
            "  (SELECT COUNT(*) FROM gstpr_wm_end_requeridos rq" & vbCrLf &
            "    INNER JOIN gstpr_wm_end_requeridos_r_i ri" & vbCrLf &
            "      ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL" & vbCrLf &
            "    WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & vbCrLf &
            "      AND (ri.id_end_remesa IS NOT NULL OR ri.id_end_informe IS NOT NULL)) AS n_end_marcados," &
            vbCrLf &
            "  (SELECT COUNT(DISTINCT ri.id_end_informe) FROM gstpr_wm_end_requeridos rq" & vbCrLf &
            "    INNER JOIN gstpr_wm_end_requeridos_r_i ri" & vbCrLf &
            "      ON ri.id_end_requerido = rq.id_end_requerido AND ri.f_eliminar IS NULL" & vbCrLf &
            "    WHERE rq.id_union = u.id_union AND rq.f_eliminar IS NULL" & vbCrLf &
            "      AND ri.id_end_informe IS NOT NULL) AS n_informes," & vbCrLf &
            "  (SELECT COUNT(*) FROM gstpr_wm_datos_caracteristicas_union_bridada_generales b" & vbCrLf &
            "    INNER JOIN DodoM_chkl_check_list_bridas ck" & vbCrLf &
            "      ON ck.id_check_list_bridas = b.id_check_list_bridas AND ck.f_eliminar IS NULL" & vbCrLf &
            "    WHERE b.id_union = u.id_union AND b.f_eliminar IS NULL) AS n_chkl," & vbCrLf &
            "  (SELECT COUNT(*) FROM DodoM_lornerel_cola_subida c" & vbCrLf &
            "    WHERE c.id_union = u.id_union AND c.f_eliminar IS NULL" & vbCrLf &
            "      AND c.estado IN ('PENDIENTE','AUTORIZADO')) AS n_cola_pend_aut," & vbCrLf &
            "  (SELECT COUNT(*) FROM DodoM_lornerel_cola_subida c" & vbCrLf &
            "    WHERE c.id_union = u.id_union AND c.f_eliminar IS NULL" & vbCrLf &
            "      AND c.estado IN ('EN_PROCESO','SUBIDO','ERROR')) AS n_cola_otras" & vbCrLf &
            "FROM gstpr_wm_uniones u" & vbCrLf &
            "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico" & vbCrLf &
            "WHERE u.id_union = " & sId & vbCrLf &
            "  AND u.f_eliminar IS NULL" & vbCrLf &
            "LIMIT 1"
        ' A Nothing result or an empty table returns Nothing, which both callers report as missing
        ' or deleted; exceptions from the query reach the caller's Try.
        Dim dt As DataTable = _funcionesUi.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return Nothing
        Dim r As DataRow = dt.Rows(0)
        ' IdUnion comes from the argument rather than the row; the counts convert without DBNull
        ' checks because COUNT always returns a number.
        Return New InfoUnionAccion With {
            .IdUnion = idUnion,
            .CodUnion = Convert.ToString(r("cod_union"), CultureInfo.InvariantCulture),
            .IdIsometrico = If(IsDBNull(r("id_isometrico")), 0, Convert.ToInt32(r("id_isometrico"), CultureInfo.InvariantCulture)),
            .CodIsometrico = Convert.ToString(r("cod_isometrico"), CultureInfo.InvariantCulture),
            .NProd = Convert.ToInt32(r("n_prod"), CultureInfo.InvariantCulture),
            .NEndRequeridos = Convert.ToInt32(r("n_end_req"), CultureInfo.InvariantCulture),
            .NEndMarcados = Convert.ToInt32(r("n_end_marcados"), CultureInfo.InvariantCulture),
            .NInformes = Convert.ToInt32(r("n_informes"), CultureInfo.InvariantCulture),
            .NChecklistBridas = Convert.ToInt32(r("n_chkl"), CultureInfo.InvariantCulture),
            .NColaPendAut = Convert.ToInt32(r("n_cola_pend_aut"), CultureInfo.InvariantCulture),
            .NColaOtras = Convert.ToInt32(r("n_cola_otras"), CultureInfo.InvariantCulture)
        }
    End Function

    ''' <summary>
    ''' Eliminar (baja): UPDATE gstpr_wm_uniones SET f_eliminar + baja del hist + wm_anadir_estado(3)
    ''' + bloqueo anti-WDUMP + cancelación SOLO de la cola PENDIENTE/AUTORIZADO. Chequeos previos:
    ''' bloqueo duro por informes END (facturados). ENDs requeridos y bridas no se tocan.
    ''' </summary>
    Private Sub OnEliminarUnionClick(sender As Object, e As EventArgs)
        Dim idUnion = IdUnionParaAccion()
        If idUnion <= 0 Then
            MessageBox.Show(Me, "Seleccione una unión en el grid.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        ' The snapshot is reloaded on every click, so the block and the counts in the dialog
        ' reflect the database at that moment rather than the grid.
        Dim info As InfoUnionAccion
        Try
            info = CargarInfoUnionAccion(idUnion)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al consultar dependencias: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        If info Is Nothing Then
            MessageBox.Show(Me, "La unión no existe o ya está eliminada. Refresque la consulta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Bloqueo duro: informes END facturados → no se puede eliminar.
        If info.NInformes > 0 Then
            ' Stops before any confirmation or write; a union whose links point only to remesas,
            ' with no informe, passes this check.
            MessageBox.Show(Me,
                "La unión «" & info.CodUnion & "» (id " & info.IdUnion.ToString(CultureInfo.InvariantCulture) & ") tiene " &
                info.NInformes.ToString(CultureInfo.InvariantCulture) &
                " informe(s) END vinculados." & vbCrLf & vbCrLf &
                "No se puede eliminar con informes vivos: desvincule primero los ENDs del informe (Marcaje END).",
                "Eliminar unión — bloqueado", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Production and checklist appear only as SÍ or no, while the END and queue figures show
        ' their counts.
        Dim msg As New System.Text.StringBuilder()
        msg.AppendLine("Se va a ELIMINAR (baja con histórico) la unión:")
        msg.AppendLine()
        msg.AppendLine("  ISO " & info.CodIsometrico & " · unión «" & info.CodUnion & "» · id " &
                       info.IdUnion.ToString(CultureInfo.InvariantCulture))
        msg.AppendLine()
        msg.AppendLine("Dependencias detectadas:")
        msg.AppendLine("  · Producción (fechas armado/soldado/apriete): " & If(info.NProd > 0, "SÍ", "no"))
        msg.AppendLine("  · ENDs requeridos: " & info.NEndRequeridos.ToString(CultureInfo.InvariantCulture) &
                       "  (marcados con remesa/informe: " & info.NEndMarcados.ToString(CultureInfo.InvariantCulture) & ")")
        msg.AppendLine("  · Checklist de bridas: " & If(info.NChecklistBridas > 0, "SÍ", "no"))
        msg.AppendLine("  · Cola LorneRel viva PENDIENTE/AUTORIZADO: " & info.NColaPendAut.ToString(CultureInfo.InvariantCulture) &
                       If(info.NColaPendAut > 0, "  → se darán de baja de la cola", ""))
        ' The line for EN_PROCESO, SUBIDO and ERROR rows appears only when there is at least one
        ' such row.
        If info.NColaOtras > 0 Then
            msg.AppendLine("  · Cola LorneRel EN_PROCESO/SUBIDO/ERROR: " & info.NColaOtras.ToString(CultureInfo.InvariantCulture) & _
                           "  (NO se tocan: histórico de subidas)")
        End If
        msg.AppendLine()
        msg.AppendLine("La baja es reversible desde «Uniones eliminadas» (Restaurar) y queda registrada")
        msg.AppendLine("en DodoM_wm_union_baja_hist. Además se bloquea su recreación desde WDUMP.")
        msg.AppendLine()
        msg.Append("¿Continuar?")

        ' The default button is Button2 (No), so pressing Enter cancels; any answer other than Yes
        ' returns without writing.
        If MessageBox.Show(Me, msg.ToString(), "Eliminar unión",
                      MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        ' The steps run in order: soft delete, history row, state entry, WDUMP block, then queue
        ' cleanup. If one throws, the catch shows the error and skips the refresh, and steps
        ' already run are not undone here.
        Try
            Dim F As New Funciones(_asunto, _auth_id, _id_cliente)
            Dim sId = info.IdUnion.ToString(CultureInfo.InvariantCulture)
            Dim sAuth = AuthIdSql()
            ' e_eliminar receives AuthIdSql's literal, either a bare integer or NULL.
            F.ejecutar_update("UPDATE gstpr_wm_uniones SET f_eliminar = Now(), e_eliminar = " & sAuth &
                              " WHERE id_union = " & sId)
            WmUnionBajaHist.Registrar(F, info.IdUnion, _auth_id, "ELIMINAR", "config_uniones")
            F.wm_anadir_estado(3, info.IdUnion, 2, -1, -1, -1)
            ' The id is passed as text in a one-element list, the same string used in the UPDATE.
            LorneRelWdumpUnionBloqueo.RegistrarBloqueosTrasEliminarUniones(_asunto, _auth_id, New List(Of String) From {sId}, Nothing)
            ' Cola subida: viva PENDIENTE/AUTORIZADO → se desmarca (baja). El resto NO se toca.
            If info.NColaPendAut > 0 Then
                ' This runs only when the snapshot counted rows; if the count was 0 at load time,
                ' rows added later are not cancelled.
                F.ejecutar_update("UPDATE DodoM_lornerel_cola_subida SET f_eliminar = NOW(3), e_eliminar = " & sAuth &
                                  " WHERE id_union = " & sId & " AND f_eliminar IS NULL" &
                                  " AND estado IN ('PENDIENTE','AUTORIZADO')")
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error al eliminar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Reached only on success, because each failure path returns earlier; the grid then
        ' reloads without the deleted union.
        Consultar()
        MessageBox.Show(Me, "Unión «" & info.CodUnion & "» eliminada (recuperable desde «Uniones eliminadas»).",
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Renombrar: UPDATE gstpr_wm_uniones SET cod_union. Valida formato y unicidad dentro
    ''' del ISO (si ya existe otra unión con ese cod_union → aborta). Deja fila en
    ''' DodoM_wm_union_baja_hist (RENOMBRAR) y actualiza el cod_union de la cola viva si la hubiera.
    ''' NO renombra en cascada los ENDs (sus requeridos apuntan por id_union, no por cod_union).
    ''' Avisa de que si el nombre antiguo sigue en el WDUMP, una futura importación podría
    ''' recrear una unión con el nombre antiguo.
    ''' </summary>
    Private Sub OnRenombrarUnionClick(sender As Object, e As EventArgs)
        Dim idUnion = IdUnionParaAccion()
        If idUnion <= 0 Then
            MessageBox.Show(Me, "Seleccione una unión en el grid.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim info As InfoUnionAccion
        Try
            info = CargarInfoUnionAccion(idUnion)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al consultar la unión: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try
        If info Is Nothing Then
            MessageBox.Show(Me, "La unión no existe o está eliminada. Refresque la consulta.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' InputBox returns an empty string on Cancel, and the next check treats that, or text of
        ' only spaces, as giving up without a message.
        Dim nuevo = InputBox("Nuevo nombre (cod_union) para la unión «" & info.CodUnion & "» del ISO " & info.CodIsometrico & ":",
                             "Renombrar unión", info.CodUnion)
        If String.IsNullOrWhiteSpace(nuevo) Then Return
        nuevo = nuevo.Trim()
        ' The comparison is ordinal, so a change of case alone, such as «a1» to «A1», counts as a
        ' real rename.
        If String.Equals(nuevo, info.CodUnion, StringComparison.Ordinal) Then
            MessageBox.Show(Me, "El nuevo nombre coincide con el actual. Sin cambios.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        ' Length is checked after trimming, so a 65-character name is refused before
        ' PatronCodUnionValido is even tried.
        If nuevo.Length > 64 OrElse Not PatronCodUnionValido.IsMatch(nuevo) Then
            MessageBox.Show(Me, "Nombre no válido. Use letras/números y - _ . / (máx. 64 caracteres, sin empezar por símbolo).",
                            Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Unicidad dentro del mismo ISO contra uniones vivas (excluyendo la propia).
        Dim nDup As Integer
        ' A Nothing result becomes "0", and if the text is not an integer TryParse leaves nDup at
        ' 0 and the rename goes on. The name has its quotes doubled and is converted to latin1
        ' like the stored column, and the union itself is excluded by id.
        Integer.TryParse(If(_funcionesUi.Consulta_string(
            "SELECT COUNT(*) AS n FROM gstpr_wm_uniones" &
            " WHERE f_eliminar IS NULL AND id_isometrico = " & info.IdIsometrico.ToString(CultureInfo.InvariantCulture) &
            " AND cod_union = CONVERT('" & nuevo.Replace("'", "''") & "' USING latin1)" &
            " AND id_union <> " & info.IdUnion.ToString(CultureInfo.InvariantCulture), "n"), "0"),
            NumberStyles.Integer, CultureInfo.InvariantCulture, nDup)
        If nDup > 0 Then
            MessageBox.Show(Me,
                "Ya existe otra unión «" & nuevo & "» en el ISO " & info.CodIsometrico & ". Proceso cancelado.",
                Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        Dim msg As New System.Text.StringBuilder()
        msg.AppendLine("Renombrar la unión del ISO " & info.CodIsometrico & ":")
        msg.AppendLine()
        msg.AppendLine("  «" & info.CodUnion & "»  →  «" & nuevo & "»   (id " &
                       info.IdUnion.ToString(CultureInfo.InvariantCulture) & ")")
        msg.AppendLine()
        msg.AppendLine("AVISO IMPORTANTE:")
        msg.AppendLine("· El cod_union es la clave de casado con LorneRel (Weld No. exacta) y con los")
        msg.AppendLine("  ficheros del cliente (WDUMP/FJDUMP): renombrar puede descolgar esa correspondencia.")
        msg.AppendLine("· Si el nombre antiguo sigue en el WDUMP del cliente, una futura importación podría")
        msg.AppendLine("  recrear una unión con el nombre antiguo.")
        ' The two queue counts are added because the later update changes every live queue row of
        ' the union, whatever its estado.
        If info.NColaPendAut + info.NColaOtras > 0 Then
            msg.AppendLine("· Cola LorneRel: se actualizará el cod_union de sus " &
                           (info.NColaPendAut + info.NColaOtras).ToString(CultureInfo.InvariantCulture) & " fila(s) viva(s).")
        End If
        msg.AppendLine()
        msg.Append("¿Continuar?")

        If MessageBox.Show(Me, msg.ToString(), "Renombrar unión",
                       MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            Return
        End If

        ' Order of writes: the union's name, the audit row, the live queue rows, then revocation
        ' of the WDUMP block for the new name; a failure skips the refresh and leaves earlier
        ' steps applied.
        Try
            Dim F As New Funciones(_asunto, _auth_id, _id_cliente)
            Dim sId = info.IdUnion.ToString(CultureInfo.InvariantCulture)
            ' The same quoted, latin1-converted literal is used for the union and for the queue,
            ' so both store an identical value.
            Dim sNuevo = "CONVERT('" & nuevo.Replace("'", "''") & "' USING latin1)"
            F.ejecutar_update("UPDATE gstpr_wm_uniones SET cod_union = " & sNuevo & " WHERE id_union = " & sId)
            ' The old name is passed separately because the history INSERT reads the union after
            ' the UPDATE, so its cod_union column already holds the new name.
            RegistrarHistRenombrado(F, info.IdUnion, info.CodUnion)
            ' Cola subida: actualiza el cod_union de todas sus filas vivas, sea cual sea su estado.
            F.ejecutar_update("UPDATE DodoM_lornerel_cola_subida SET cod_union = " & sNuevo &
                              " WHERE id_union = " & sId & " AND f_eliminar IS NULL")
            ' Revoca el bloqueo anti-WDUMP para el nombre nuevo de la unión.
            LorneRelWdumpUnionBloqueo.RevocarBloqueosTrasCrearUniones(_asunto, info.IdIsometrico,
                New List(Of String) From {nuevo}, Nothing)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al renombrar: " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Reached only on success; after the reload, the union is reselected by id, since the grid
        ' now shows its new name.
        Consultar()
        SeleccionarIdUnion(info.IdUnion)
        MessageBox.Show(Me, "Unión renombrada: «" & info.CodUnion & "» → «" & nuevo & "».",
                        Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ''' <summary>
    ''' Fila de auditoría en DodoM_wm_union_baja_hist para un renombrado (RENOMBRAR, nota con el
    ''' nombre anterior). Robusta: si el INSERT falla, el error se ignora y la acción NO falla.
    ''' e_accion = auth_id numérico o NULL.
    ''' </summary>
    Private Sub RegistrarHistRenombrado(funciones As Funciones, idUnion As Integer, codAnterior As String)
        ' Any exception in this method is swallowed, including one raised while building the SQL,
        ' so the caller always continues to the queue update.
        Try
            Dim sId = idUnion.ToString(CultureInfo.InvariantCulture)
            Dim sAuth = "NULL"
            Dim authId As Integer
            ' Only a positive integer reaches e_accion; zero, negative, empty or non-numeric
            ' _auth_id becomes NULL.
            If Integer.TryParse(If(_auth_id, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, authId) AndAlso authId > 0 Then
                sAuth = authId.ToString(CultureInfo.InvariantCulture)
            End If
            ' The 255-character cap is applied before quotes are doubled. The prefix is 18
            ' characters, so a 240-character old name gives 259 and loses the closing quote plus
            ' its last three characters.
            Dim nota = "renombrada desde '" & codAnterior & "'"
            If nota.Length > 255 Then nota = nota.Substring(0, 255)

            ' The INSERT…SELECT copies ids and codes from the live union row, and id_asunto comes
            ' through the LEFT JOIN, so it is NULL when no isometric matches. If the union row is
            ' missing, nothing is inserted and no error is raised.
            funciones.ejecutar_insert(
                "INSERT INTO DodoM_wm_union_baja_hist (" & vbCrLf &
                "  id_union, id_asunto, id_isometrico, cod_union, cod_isometrico," & vbCrLf &
                "  accion, e_accion, f_accion, origen, nota" & vbCrLf &
                ")" & vbCrLf &
                "SELECT" & vbCrLf &
                "  u.id_union," & vbCrLf &
                "  i.id_asunto," & vbCrLf &
                "  u.id_isometrico," & vbCrLf &
                "  CONVERT(IFNULL(u.cod_union, '') USING latin1)," & vbCrLf &
                "  CONVERT(IFNULL(i.cod_isometrico, '') USING latin1)," & vbCrLf &
                "  'RENOMBRAR'," & vbCrLf &
                "  " & sAuth & "," & vbCrLf &
                "  NOW(3)," & vbCrLf &
                "  'config_uniones'," & vbCrLf &
                "  CONVERT('" & nota.Replace("'", "''") & "' USING latin1)" & vbCrLf &
                "FROM gstpr_wm_uniones u" & vbCrLf &
                "LEFT JOIN gstpr_wm_isometricos i ON i.id_isometrico = u.id_isometrico" & vbCrLf &
                "WHERE u.id_union = " & sId & vbCrLf &
                "LIMIT 1")
        Catch ex As Exception
            ' Auditoría best-effort: no bloquea el renombrado.
        End Try
    End Sub
#End Region
End Class
