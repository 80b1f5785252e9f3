' This partial form class runs the WPS catalogue side of welder homologation. It resolves a WPS
' from its id, procedure or Portugal code and keeps the header and catalogue boxes in step. It
' saves WPS data, edits and removes hash combinations, generates a capability template and copies
' that template onto the selected homologation. It also runs the lookup queries (union test,
' employee capabilities, processes and welders per union, isometric unions) and binds their
' results to grids. Each database call goes through _funciones as a CALL or UPDATE string, and
' replies are read from row 0's "ok" and "mensaje" columns. The _sync* flags are raised while
' boxes are filled from code, so that LostFocus handlers and the selector do not resolve again.
Partial Public Class HomologacionSoldadoresForm
    Inherits Form

    ''' <summary>
    ''' Rebuilds the WPS template and then copies it into idHomolog, both in 'REEMPLAZAR' mode. The
    ''' copy therefore replaces whatever capabilities the homologation had.
    ''' </summary>
    Private Sub RegenerarCapacidadesInterno(idHomolog As Integer, idWps As Integer)
        ' With ofrecerIrCatalogo True, a WPS without combinations lets the user jump to preparing
        ' it, and nothing is generated.
        If Not ValidarHashWpsParaRegenerar(idWps, True) Then Exit Sub
        Dim dtPlant = _funciones.Consulta_datatable("CALL sp_generar_wps_capacidad_plantilla(" & idWps & ", " & _authId & ", 'REEMPLAZAR')")
        If dtPlant IsNot Nothing AndAlso dtPlant.Rows.Count > 0 Then
            ' A reply with ok other than 1 stops here, so the homologation is not overwritten from
            ' a template that was not generated.
            If Convert.ToInt32(dtPlant.Rows(0)("ok")) <> 1 Then
                MessageBox.Show(Convert.ToString(dtPlant.Rows(0)("mensaje")), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If
        End If
        _funciones.Consulta_datatable("CALL sp_copiar_plantilla_wps_a_homologacion(" & idHomolog & ", " & idWps & ", " & _authId & ", 'REEMPLAZAR')")
    End Sub

    ''' <summary>
    ''' Returns False when the WPS detail has no row or num_hash is 0. Otherwise it returns True,
    ''' and a non-blank aviso_incompleto is only shown in the status label, so an incomplete warning
    ''' does not block regeneration.
    ''' </summary>
    Private Function ValidarHashWpsParaRegenerar(idWps As Integer, ofrecerIrCatalogo As Boolean) As Boolean
        Dim dt = _funciones.Consulta_datatable("CALL sp_homolog_wps_detalle(" & idWps.ToString() & ")")
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("WPS no encontrado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Dim numHash = Convert.ToInt32(dt.Rows(0)("num_hash"))
        Dim aviso = Convert.ToString(dt.Rows(0)("aviso_incompleto"))
        If numHash = 0 Then
            Dim txt = "Este WPS aún no tiene combinaciones. Hay que prepararlo antes de generar capacidades."
            ' If no offer is allowed, or the user answers No, the ElseIf branch runs instead and
            ' leaves a hint in the homologation footer.
            If ofrecerIrCatalogo AndAlso _
               MessageBox.Show(txt & Environment.NewLine & "¿Ir a Preparar este WPS?", Me.Text, MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) = DialogResult.Yes Then
                IrAPrepararWpsSeleccionado()
            ElseIf lblPieHomolog IsNot Nothing Then
                lblPieHomolog.Text = "WPS incompleto: pulse «Preparar este WPS…» o abra la pestaña Preparar WPS."
            End If
            Return False
        End If
        If Not String.IsNullOrWhiteSpace(aviso) AndAlso lblEstadoWpsHomolog IsNot Nothing Then
            lblEstadoWpsHomolog.Text = aviso
        End If
        Return True
    End Function

    ''' <summary>
    ''' Soft delete: the row is stamped with f_eliminar and e_eliminar instead of being removed. The
    ''' list is then reloaded and the editor reset through NuevaHomologacion.
    ''' </summary>
    Private Sub DarDeBajaHomologacion()
        Dim idHomolog = ObtenerIdHomologSeleccionado()
        ' A value of 0 or less from ObtenerIdHomologSeleccionado means no homologation is
        ' selected.
        If idHomolog <= 0 Then Exit Sub
        If MessageBox.Show("Dar de baja homologacion " & idHomolog & "?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Dim sql = "UPDATE DodoM_HomologacionSoldadores SET f_eliminar = NOW(), e_eliminar = " & _authId & " WHERE id_homologacion = " & idHomolog
        _funciones.ejecutar_update(sql)
        CargarHomologaciones()
        NuevaHomologacion()
    End Sub

    ''' <summary>
    ''' txtConsultaClave is read here as a union id. CargarCapacidadesEmpleado reads the same box as
    ''' an employee code, so its meaning depends on which action runs.
    ''' </summary>
    Private Sub EjecutarProbarUnion()
        Dim idU As Integer = 0
        Dim codSold As Integer = 0
        If Not Integer.TryParse(txtConsultaClave.Text.Trim(), idU) OrElse idU <= 0 Then
            If lblPieConsulta IsNot Nothing Then lblPieConsulta.Text = "Indique un id_unión válido."
            Exit Sub
        End If
        If Not Integer.TryParse(txtConsultaEmpleado.Text.Trim(), codSold) OrElse codSold <= 0 Then
            If lblPieConsulta IsNot Nothing Then lblPieConsulta.Text = "Indique el código de empleado del soldador."
            Exit Sub
        End If
        Dim proc = NormalizarProcesoHomolog(Convert.ToString(cboConsultaProceso.SelectedItem))
        ' The yyyy-MM-dd pattern with the invariant culture keeps the date string the same
        ' whatever the regional settings are.
        Dim fech = dtpConsultaFecha.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        ' The process text has single quotes doubled because it is embedded inside a quoted SQL
        ' string.
        Dim sql = "CALL sp_validar_wps_soldador_union(" & idU & ", " & codSold & ", '" & fech & "', '" &
                  proc.Replace("'", "''") & "', NULL)"
        Dim dt = _funciones.Consulta_datatable(sql)
        EnlazarGrid(dgvProbarResult, dt)
        ' The grid shows every returned row, while the label shows only the first row's mensaje.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            lblConsultaMsg.Text = Convert.ToString(dt.Rows(0)("mensaje"))
            If lblPieConsulta IsNot Nothing Then lblPieConsulta.Text = lblConsultaMsg.Text
        Else
            lblConsultaMsg.Text = "Sin resultado."
        End If
    End Sub

    Private Sub CargarCapacidadesEmpleado()
        Dim codSold As Integer = 0
        If Not Integer.TryParse(txtConsultaClave.Text.Trim(), codSold) OrElse codSold <= 0 Then
            If lblPieConsulta IsNot Nothing Then lblPieConsulta.Text = "Indique un código de empleado válido."
            Exit Sub
        End If
        Dim fech = dtpConsultaFecha.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        ' Only the query date changes the result, so re-running with another date shows the
        ' capabilities held at that date.
        Dim dt = _funciones.Consulta_datatable("CALL sp_homolog_capacidades_por_empleado(" & codSold & ", '" & fech & "', 1)")
        EnlazarGrid(dgvEmpCap, dt)
        If lblPieConsulta IsNot Nothing Then
            lblPieConsulta.Text = "Capacidades del empleado " & codSold.ToString() & " a " & fech & "."
        End If
    End Sub

    Private Sub CargarProcesosUnion()
        Dim idU As Integer = 0
        ' Unlike CargarSoldadoresUnion, an invalid id here leaves a hint in the footer before
        ' exiting.
        If Not Integer.TryParse(txtConsultaClave.Text.Trim(), idU) OrElse idU <= 0 Then
            If lblPieConsulta IsNot Nothing Then lblPieConsulta.Text = "Indique un id_unión válido."
            Exit Sub
        End If
        Dim dt = _funciones.Consulta_datatable("CALL sp_homolog_procesos_por_union(" & idU & ")")
        EnlazarGrid(dgvUnionProcesos, dt)
    End Sub

    ''' <summary>
    ''' An invalid id exits silently. The footer text pairs this grid with the processes grid filled
    ''' by CargarProcesosUnion.
    ''' </summary>
    Private Sub CargarSoldadoresUnion()
        Dim idU As Integer = 0
        If Not Integer.TryParse(txtConsultaClave.Text.Trim(), idU) OrElse idU <= 0 Then Exit Sub
        Dim fech = dtpConsultaFecha.Value.ToString("yyyy-MM-dd", System.Globalization.CultureInfo.InvariantCulture)
        Dim proc = NormalizarProcesoHomolog(Convert.ToString(cboConsultaProceso.SelectedItem))
        Dim sql = "CALL sp_homolog_soldadores_para_union(" & idU & ", '" & fech & "', '" & proc.Replace("'", "''") & "')"
        Dim dt = _funciones.Consulta_datatable(sql)
        EnlazarGrid(dgvUnionSoldadores, dt)
        If lblPieConsulta IsNot Nothing Then
            lblPieConsulta.Text = "Unión " & idU.ToString() & " · " & proc & " · " & fech & ": procesos a la izquierda, soldadores OK a la derecha."
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing, not 0, for empty, non-numeric or non-positive header text, so callers can
    ''' test HasValue.
    ''' </summary>
    Private Function ObtenerIdWpsCabecera() As Integer?
        Dim idWps As Integer = 0
        If Integer.TryParse(txtIdWpsCab.Text.Trim(), idWps) AndAlso idWps > 0 Then Return idWps
        Return Nothing
    End Function

    ''' <summary>
    ''' The capability being edited (_capIdEditando) takes priority, and the grid's current row is
    ''' used only when that id is 0 or less.
    ''' </summary>
    Private Sub BajaCapacidadManual()
        Dim idHomolog = ObtenerIdHomologSeleccionado()
        If idHomolog <= 0 Then Exit Sub
        Dim idCap As Long = _capIdEditando
        If idCap <= 0 AndAlso dgvCapacidades IsNot Nothing AndAlso dgvCapacidades.CurrentRow IsNot Nothing Then
            idCap = Convert.ToInt64(dgvCapacidades.CurrentRow.Cells("id_capacidad").Value)
        End If
        If idCap <= 0 Then
            MessageBox.Show("Seleccione una capacidad.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If MessageBox.Show("Dar de baja capacidad " & idCap.ToString() & "?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        _funciones.Consulta_datatable("CALL sp_homolog_capacidad_baja(" & idCap.ToString() & ", " & _authId & ")")
        ' Reloading the grid after the procedure call makes the removed capability disappear from
        ' the list.
        RecargarCapacidades(idHomolog)
        If lblPieHomolog IsNot Nothing Then lblPieHomolog.Text = "Capacidad dada de baja."
    End Sub

    Private Sub CargarUnionesIsometrico()
        Dim idIso As Integer = 0
        ' A plain number is tried first. Otherwise the id is taken from _funciones.id_dato of the
        ' text, as filled by the searcher.
        If Not Integer.TryParse(txtIdIsometrico.Text.Trim(), idIso) OrElse idIso <= 0 Then
            idIso = 0
            If Not Integer.TryParse(_funciones.id_dato(txtIdIsometrico.Text), idIso) OrElse idIso <= 0 Then
                If lblPieConsulta IsNot Nothing Then lblPieConsulta.Text = "Seleccione un isométrico en el buscador."
                Exit Sub
            End If
        End If
        Dim dt = _funciones.Consulta_datatable("CALL sp_homolog_uniones_isometrico(" & idIso & ")")
        EnlazarGrid(dgvIsoUniones, dt)
        If lblPieConsulta IsNot Nothing Then
            lblPieConsulta.Text = "Uniones del isométrico " & idIso.ToString() & ". Doble clic → crear combinación en Preparar WPS."
        End If
    End Sub

    ''' <summary>
    ''' Going through RellenarCamposWps with blanks also clears the selector and refreshes the
    ''' catalogue and status.
    ''' </summary>
    Private Sub LimpiarCamposWps()
        RellenarCamposWps("", "", "")
    End Sub

    ' Rellena los tres campos WPS sin disparar el LostFocus de cada TextBox.
    Private Sub RellenarCamposWps(idWps As String, wps As String, wpsPortugal As String)
        ' Both flags stay raised only while the boxes are written. They are lowered before the
        ' selector sync and the refresh, so those steps run normally.
        _syncWpsEnCurso = True
        _syncWpsCatEnCurso = True
        txtIdWpsCab.Text = If(idWps, "")
        txtWpsCab.Text = If(wps, "")
        txtWpsPortugalCab.Text = If(wpsPortugal, "")
        ' The catalogue copies are written only when txtIdWpsCat exists, and the other two
        ' catalogue boxes are assumed to exist alongside it.
        If txtIdWpsCat IsNot Nothing Then
            txtIdWpsCat.Text = If(idWps, "")
            txtWpsCat.Text = If(wps, "")
            txtWpsPortugalCat.Text = If(wpsPortugal, "")
        End If
        _syncWpsEnCurso = False
        _syncWpsCatEnCurso = False
        ' _syncAsistenteEnCurso stops a selector callback into this path from recursing. Finally
        ' resets the flag even if the selector throws.
        If Not _syncAsistenteEnCurso AndAlso selWpsAsist IsNot Nothing Then
            Dim idW As Integer = 0
            ' Non-numeric or blank id text leaves idW at 0, which clears the selector selection.
            Integer.TryParse(If(idWps, "").Trim(), idW)
            _syncAsistenteEnCurso = True
            Try
                If idW > 0 Then
                    selWpsAsist.SeleccionarPorId(idW)
                Else
                    selWpsAsist.LimpiarSeleccion()
                End If
            Finally
                _syncAsistenteEnCurso = False
            End Try
        End If
        ' Refresh must follow the writes, because RefrescarCatalogoWps picks its WPS from these
        ' boxes through ObtenerIdWpsCatalogo.
        RefrescarCatalogoWps()
        ActualizarEstadoWpsHomolog()
        ActualizarPieGuia()
    End Sub

    ''' <summary>
    ''' An emptied id box clears all three WPS fields. Emptying the procedure or Portugal box does
    ''' nothing (see WpsProcedimientoLostFocus and WpsPortugalLostFocus).
    ''' </summary>
    Private Sub WpsIdLostFocus(sender As Object, e As EventArgs)
        If _syncWpsEnCurso Then Exit Sub
        Dim t = txtIdWpsCab.Text.Trim()
        If t.Length = 0 Then
            LimpiarCamposWps()
            Exit Sub
        End If
        ResolverWps("ID", t, True)
    End Sub

    Private Sub WpsProcedimientoLostFocus(sender As Object, e As EventArgs)
        If _syncWpsEnCurso Then Exit Sub
        Dim t = txtWpsCab.Text.Trim()
        If t.Length = 0 Then Exit Sub
        ResolverWps("PROCEDIMIENTO", t, True)
    End Sub

    Private Sub WpsPortugalLostFocus(sender As Object, e As EventArgs)
        If _syncWpsEnCurso Then Exit Sub
        Dim t = txtWpsPortugalCab.Text.Trim()
        If t.Length = 0 Then Exit Sub
        ResolverWps("PORTUGAL", t, True)
    End Sub

    ''' <summary>
    ''' Asks the server to find a WPS by criterio ("ID", "PROCEDIMIENTO" or "PORTUGAL"). On ok = 1
    ''' it fills all three fields from id_wps, wps and wps_portugal. It returns False for blank
    ''' input, no reply row, or ok other than 1, and the fields are left unchanged in each of those
    ''' cases.
    ''' </summary>
    Private Function ResolverWps(criterio As String, valor As String, mostrarAviso As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(valor) Then Return False
        Dim sql = "CALL sp_homolog_wps_resolver('" & criterio.Replace("'", "''") & "', '" &
                  valor.Replace("'", "''") & "')"
        Dim dt = _funciones.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return False
        If Convert.ToInt32(dt.Rows(0)("ok")) <> 1 Then
            If mostrarAviso Then
                MessageBox.Show(Convert.ToString(dt.Rows(0)("mensaje")), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return False
        End If
        RellenarCamposWps(Convert.ToString(dt.Rows(0)("id_wps")),
                          Convert.ToString(dt.Rows(0)("wps")),
                          Convert.ToString(dt.Rows(0)("wps_portugal")))
        Return True
    End Function

    ''' <summary>
    ''' The catalogue id wins over the header id. For example, catalogue "12" and header "7" give
    ''' 12; an empty catalogue box with header "7" gives 7; if both are invalid the result is 0.
    ''' </summary>
    Private Function ObtenerIdWpsCatalogo() As Integer
        Dim idWps As Integer = 0
        If Integer.TryParse(txtIdWpsCat.Text.Trim(), idWps) AndAlso idWps > 0 Then
            Return idWps
        End If
        If Integer.TryParse(txtIdWpsCab.Text.Trim(), idWps) AndAlso idWps > 0 Then Return idWps
        Return 0
    End Function

    Private Sub RefrescarCatalogoWps()
        If txtIdWpsCat Is Nothing Then Exit Sub
        Dim idWps = ObtenerIdWpsCatalogo()
        ' With no WPS, the hash grid, the preparation footer and the hash data state are all
        ' reset.
        If idWps <= 0 Then
            If dgvHashWps IsNot Nothing Then dgvHashWps.DataSource = Nothing
            ActualizarPiePrepararWps(0, 0, "")
            ActualizarEstadoHashDatos(Nothing, Nothing)
            Exit Sub
        End If
        Dim dtd = _funciones.Consulta_datatable("CALL sp_homolog_wps_detalle(" & idWps.ToString() & ")")
        Dim numHashD As Integer = 0
        Dim avisoD As String = ""
        If dtd IsNot Nothing AndAlso dtd.Rows.Count > 0 Then
            Dim r = dtd.Rows(0)
            ' The flag covers only the box writes below and is lowered before
            ' AplicarAportesASelectores runs.
            _syncWpsCatEnCurso = True
            If r.Table.Columns.Contains("wps") Then txtWpsCat.Text = Convert.ToString(r("wps"))
            If r.Table.Columns.Contains("wps_portugal") Then txtWpsPortugalCat.Text = Convert.ToString(r("wps_portugal"))
            txtEsp1Cat.Text = ValorDecimalTexto(r("espesor1"))
            txtEsp2Cat.Text = ValorDecimalTexto(r("espesor2"))
            ' An e_todos value of 1 ticks the all-thicknesses box, and any other value clears it.
            chkTodosEspesores.Checked = (Convert.ToInt32(r("e_todos")) = 1)
            Dim aporteVarillaTxt = Convert.ToString(r("aporte_varilla_texto"))
            Dim aporteElectrodoTxt = Convert.ToString(r("aporte_electrodo_texto"))
            Dim idAporteVarilla = r("metal_aportacion_varilla")
            Dim idAporteElectrodo = r("metal_aportacion_electrodo")
            ' Filler metals are shown as "(id) text", for example "(15) " followed by
            ' aporte_varilla_texto. A DBNull id or an id of 0 or less empties the box. SqlIntMat
            ' later reads the id back from this format when saving.
            If Not IsDBNull(idAporteVarilla) AndAlso Convert.ToInt32(idAporteVarilla) > 0 Then
                txtAporteVarilla.Text = "(" & Convert.ToString(idAporteVarilla) & ") " & aporteVarillaTxt
            Else
                txtAporteVarilla.Text = ""
            End If
            If Not IsDBNull(idAporteElectrodo) AndAlso Convert.ToInt32(idAporteElectrodo) > 0 Then
                txtAporteElectrodo.Text = "(" & Convert.ToString(idAporteElectrodo) & ") " & aporteElectrodoTxt
            Else
                txtAporteElectrodo.Text = ""
            End If
            _syncWpsCatEnCurso = False
            ' If the detail query returns no row, numHashD stays 0 and the footer asks for
            ' combinations.
            numHashD = Convert.ToInt32(r("num_hash"))
            avisoD = Convert.ToString(r("aviso_incompleto"))
            AplicarAportesASelectores()
        End If
        ' The hash grid is loaded even when the detail query returned nothing.
        EnlazarGrid(dgvHashWps, _funciones.Consulta_datatable("CALL sp_homolog_wps_hash_listar(" & idWps.ToString() & ")"))
        SeleccionarWpsEnGrid(idWps)
        ActualizarPiePrepararWps(idWps, numHashD, avisoD)
        ActualizarEstadoHashDatos(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' The footer picks the next step in order: no WPS, then no combinations, then an
    ''' incompleteness warning, then ready. For example, idWps 5, numHash 3 and a blank aviso give
    ''' the "ready to homologate" text.
    ''' </summary>
    Private Sub ActualizarPiePrepararWps(idWps As Integer, numHash As Integer, aviso As String)
        If lblPieWpsCat Is Nothing Then Exit Sub
        If idWps <= 0 Then
            lblPieWpsCat.Text = "Siguiente: elija un WPS en el catalogo y complete datos / combinaciones."
        ElseIf numHash <= 0 Then
            lblPieWpsCat.Text = "Siguiente: añada combinaciones (Añadir o Desde unión…) y luego «Guardar y generar plantilla»."
        ElseIf Not String.IsNullOrWhiteSpace(aviso) Then
            lblPieWpsCat.Text = "Siguiente: complete espesores/aportes y pulse «Guardar y generar plantilla»."
        Else
            lblPieWpsCat.Text = "Este WPS ya se puede usar para homologar. Pulse «Volver a Homologar» o genere plantilla si cambió datos."
        End If
    End Sub

    ''' <summary>
    ''' The invariant culture writes a dot decimal, such as 2.5 and not 2,5, which SqlDecCat parses
    ''' back unchanged.
    ''' </summary>
    Private Function ValorDecimalTexto(v As Object) As String
        If v Is Nothing OrElse v Is DBNull.Value Then Return ""
        Return Convert.ToDecimal(v).ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' One match fills the box directly. Several matches open a modal picker, and a double-click
    ''' writes "(id) material_base" and closes it by setting DialogResult. Closing the picker
    ''' without a double-click leaves the typed text unchanged.
    ''' </summary>
    Private Sub BuscarMaterialAporte(tb As TextBox)
        Dim txt = If(tb.Text, "").Trim().Replace("'", "''")
        If String.IsNullOrEmpty(txt) Then Exit Sub
        Dim sql = "CALL sp_homolog_material_base_buscar('" & txt & "')"
        Dim dt = _funciones.Consulta_datatable(sql)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            MessageBox.Show("Sin resultados.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        If dt.Rows.Count = 1 Then
            Dim r = dt.Rows(0)
            tb.Text = "(" & Convert.ToString(r("id_material_base")) & ") " & Convert.ToString(r("material_base"))
            Exit Sub
        End If
        ' Using disposes the temporary picker form once ShowDialog returns.
        Using f As New Form()
            f.Text = "Seleccionar material aporte"
            f.StartPosition = FormStartPosition.CenterParent
            f.Width = 720
            f.Height = 400
            Dim grid = CrearDgv()
            grid.Dock = DockStyle.Fill
            EnlazarGrid(grid, dt)
            AddHandler grid.CellDoubleClick, Sub(s, args)
                                                 If args.RowIndex < 0 Then Exit Sub
                                                 Dim row = grid.Rows(args.RowIndex)
                                                 tb.Text = "(" & Convert.ToString(row.Cells("id_material_base").Value) & ") " & Convert.ToString(row.Cells("material_base").Value)
                                                 f.DialogResult = DialogResult.OK
                                             End Sub
            f.Controls.Add(grid)
            f.ShowDialog(Me)
        End Using
    End Sub

    ''' <summary>
    ''' Returns an SQL literal. Blank or unparseable text becomes NULL, and commas become dots
    ''' first, so "2,5" gives 2.5 while "1,000.5" becomes "1.000.5" and gives NULL.
    ''' </summary>
    Private Function SqlDecCat(texto As String) As String
        If String.IsNullOrWhiteSpace(texto) Then Return "NULL"
        Dim d As Decimal
        If Decimal.TryParse(texto.Trim().Replace(",", "."), System.Globalization.NumberStyles.Any,
                            System.Globalization.CultureInfo.InvariantCulture, d) Then
            Return d.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

    ''' <summary>
    ''' Extracts the id from "(id) text" through _funciones.id_dato. A non-numeric result or an id
    ''' of 0 or less becomes NULL.
    ''' </summary>
    Private Function SqlIntMat(tb As TextBox) As String
        Dim i As Integer = 0
        If Integer.TryParse(_funciones.id_dato(tb.Text), i) AndAlso i > 0 Then Return i.ToString()
        Return "NULL"
    End Function

    ' Guarda los datos del WPS. Devuelve True si ok=1.
    Private Function EjecutarGuardarWpsCatalogo(mostrarMessageBox As Boolean) As Boolean
        ' The catalogue id is used, falling back to the header id when the catalogue box is
        ' invalid.
        Dim idWps = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then
            If lblPieWpsCat IsNot Nothing Then lblPieWpsCat.Text = "Seleccione un WPS antes de guardar."
            If mostrarMessageBox Then MessageBox.Show("Seleccione un WPS.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        ' Thickness text is checked before the SQL is built, so an invalid value never reaches the
        ' save procedure.
        If EspesorNoValidoCap(txtEsp1Cat.Text) OrElse EspesorNoValidoCap(txtEsp2Cat.Text) Then
            If lblPieWpsCat IsNot Nothing Then lblPieWpsCat.Text = "Espesor no valido: introduzca un numero decimal."
            If mostrarMessageBox Then MessageBox.Show("Espesor no valido: introduzca un numero decimal.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Dim wp = txtWpsCat.Text.Trim().Replace("'", "''")
        Dim wpp = txtWpsPortugalCat.Text.Trim().Replace("'", "''")
        Dim sql = "CALL sp_homolog_wps_guardar(" & idWps.ToString() & ", " &
                  "'" & wp & "', " & "'" & wpp & "', " &
                  If(chkTodosEspesores.Checked, "1", "0") & ", " &
                  SqlDecCat(txtEsp1Cat.Text) & ", " &
                  SqlDecCat(txtEsp2Cat.Text) & ", " &
                  SqlIntMat(txtAporteVarilla) & ", " &
                  SqlIntMat(txtAporteElectrodo) & ", " &
                  _authId & ")"
        Dim dt = _funciones.Consulta_datatable(sql)
        ' A missing reply counts as failure and gets its own message.
        Dim ok As Boolean = dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Convert.ToInt32(dt.Rows(0)("ok")) = 1
        Dim msg As String = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0,
                               Convert.ToString(dt.Rows(0)("mensaje")),
                               "Sin respuesta al guardar.")
        If mostrarMessageBox Then
            MessageBox.Show(msg, Me.Text, MessageBoxButtons.OK, If(ok, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        End If
        ' The refresh runs whether or not the save succeeded, and it rewrites the catalogue boxes
        ' from the stored WPS detail.
        RefrescarCatalogoWps()
        ActualizarEstadoWpsHomolog()
        ' In silent mode the reply goes to the footer instead of a message box.
        ' GuardarYGenerarPlantillaWps later overwrites that footer text.
        If Not mostrarMessageBox AndAlso lblPieWpsCat IsNot Nothing Then lblPieWpsCat.Text = msg
        Return ok
    End Function

    Private Sub GuardarWpsCatalogo()
        EjecutarGuardarWpsCatalogo(True)
    End Sub

    ''' <summary>
    ''' Runs a silent save, then a combinations check, then template generation. The template is
    ''' offered for copying to the selected homologation only when generation returned ok = 1.
    ''' </summary>
    Private Sub GuardarYGenerarPlantillaWps()
        If Not EjecutarGuardarWpsCatalogo(False) Then
            MessageBox.Show("No se pudo guardar el WPS. Revise los datos.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If
        Dim idWps = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then Exit Sub
        ' False is passed so that a WPS without combinations gives only the footer hint below,
        ' with no offer to jump elsewhere.
        If Not ValidarHashWpsParaRegenerar(idWps, False) Then
            If lblPieWpsCat IsNot Nothing Then
                lblPieWpsCat.Text = "Datos guardados. Añada combinaciones y vuelva a «Guardar y generar plantilla»."
            End If
            Exit Sub
        End If
        Dim dt = _funciones.Consulta_datatable("CALL sp_generar_wps_capacidad_plantilla(" & idWps.ToString() & ", " &
                                               _authId & ", 'REEMPLAZAR')")
        Dim okPlantilla As Boolean = dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso
                                     Convert.ToInt32(dt.Rows(0)("ok")) = 1
        Dim msgPlantilla As String = If(dt IsNot Nothing AndAlso dt.Rows.Count > 0, Convert.ToString(dt.Rows(0)("mensaje")), "")
        ' A failed generation with an empty message shows no box, and the footer falls back to a
        ' generic note.
        If Not okPlantilla AndAlso msgPlantilla.Length > 0 Then
            MessageBox.Show(msgPlantilla, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        Dim idHomolog = ObtenerIdHomologSeleccionado()
        If okPlantilla AndAlso idHomolog > 0 Then
            If MessageBox.Show("¿Copiar la plantilla a la homologación seleccionada?", Me.Text, MessageBoxButtons.YesNo,
                               MessageBoxIcon.Question) = DialogResult.Yes Then
                _funciones.Consulta_datatable("CALL sp_copiar_plantilla_wps_a_homologacion(" & idHomolog.ToString() &
                                              ", " & idWps.ToString() & ", " & _authId & ", 'REEMPLAZAR')")
                RecargarCapacidades(idHomolog)
            End If
        End If
        RefrescarCatalogoWps()
        ActualizarEstadoWpsHomolog()
        If lblPieWpsCat IsNot Nothing Then
            lblPieWpsCat.Text = If(okPlantilla,
                "Plantilla generada. Este WPS ya se puede usar para homologar — «Volver a Homologar».",
                If(String.IsNullOrWhiteSpace(msgPlantilla), "Guardado OK; revise la generación de plantilla.", msgPlantilla))
        End If
    End Sub

    ''' <summary>
    ''' Unlike GuardarYGenerarPlantillaWps, nothing is saved first. The copy prompt appears whenever
    ''' a homologation is selected, independent of the generation result.
    ''' </summary>
    Private Sub RegenerarPlantillaWps()
        Dim idWps = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then Exit Sub
        If Not ValidarHashWpsParaRegenerar(idWps, False) Then Exit Sub
        Dim dt = _funciones.Consulta_datatable("CALL sp_generar_wps_capacidad_plantilla(" & idWps.ToString() & ", " &
                                               _authId & ", 'REEMPLAZAR')")
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
            MessageBox.Show(Convert.ToString(dt.Rows(0)("mensaje")), Me.Text, MessageBoxButtons.OK,
                            If(Convert.ToInt32(dt.Rows(0)("ok")) = 1, MessageBoxIcon.Information, MessageBoxIcon.Warning))
        End If
        Dim idHomolog = ObtenerIdHomologSeleccionado()
        If idHomolog > 0 Then
            If MessageBox.Show("¿Copiar plantilla regenerada a la homologacion seleccionada?", Me.Text,
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                _funciones.Consulta_datatable("CALL sp_copiar_plantilla_wps_a_homologacion(" & idHomolog.ToString() &
                                              ", " & idWps.ToString() & ", " & _authId & ", 'REEMPLAZAR')")
                RecargarCapacidades(idHomolog)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Switches to the first tab and refreshes the WPS state and guide, so the homologation view
    ''' reflects the catalogue changes.
    ''' </summary>
    Private Sub VolverAHomologarDesdeCatalogo()
        If tabMain IsNot Nothing Then tabMain.SelectedIndex = 0
        ActualizarEstadoWpsHomolog()
        ActualizarPieGuia()
        If btnGuardarHomolog IsNot Nothing Then btnGuardarHomolog.Focus()
    End Sub

    ''' <summary>
    ''' Passing Nothing as the row opens the edit form for a new combination. The catalogue is
    ''' refreshed only when the dialog returns OK.
    ''' </summary>
    Private Sub NuevaCombinacionHash()
        Dim idWps = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then Exit Sub
        Using f As New HomologacionWpsHashEditForm(_funciones, _authId, idWps, Nothing)
            If f.ShowDialog(Me) = DialogResult.OK Then RefrescarCatalogoWps()
        End Using
    End Sub

    Private Sub EditarCombinacionHash()
        Dim idWps = ObtenerIdWpsCatalogo()
        If idWps <= 0 OrElse dgvHashWps.CurrentRow Is Nothing Then Exit Sub
        ' The current grid row is handed over so the dialog edits that combination.
        Using f As New HomologacionWpsHashEditForm(_funciones, _authId, idWps, dgvHashWps.CurrentRow)
            If f.ShowDialog(Me) = DialogResult.OK Then RefrescarCatalogoWps()
        End Using
    End Sub

    ''' <summary>
    ''' The combination is identified by the row's id_especificacion, id_tipo_union, id_materiales
    ''' and proceso_soldadura values together with the WPS id. The row is captured before the
    ''' confirmation dialog.
    ''' </summary>
    Private Sub BajaCombinacionHash()
        Dim idWps = ObtenerIdWpsCatalogo()
        If idWps <= 0 OrElse dgvHashWps.CurrentRow Is Nothing Then Exit Sub
        Dim row = dgvHashWps.CurrentRow
        If MessageBox.Show("Dar de baja esta combinacion hash?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Dim useStrict = "CALL sp_homolog_wps_hash_baja(" & idWps.ToString() & ", " &
                        SqlIntNullableRow(row, "id_especificacion") & ", " &
                        SqlIntNullableRow(row, "id_tipo_union") & ", " &
                        SqlIntNullableRow(row, "id_materiales") & ", " &
                        "'" & Convert.ToString(row.Cells("proceso_soldadura").Value).Replace("'", "''") & "', " &
                         _authId & ")"
        _funciones.Consulta_datatable(useStrict)
        ' The refresh reloads the hash grid and recounts combinations, so the footer can fall back
        ' to asking for combinations.
        RefrescarCatalogoWps()
    End Sub

End Class
