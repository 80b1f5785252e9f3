Imports System.Globalization

Partial Public Class PorcentajeEnd_Alcance
    Inherits System.Windows.Forms.Form

    Private Sub RefrescarOpcionesCoincidencias()
        If cboCoincidencias Is Nothing OrElse clbEnds Is Nothing Then Return
        Dim numEnds As Integer = ContarEndsMarcados()
        ' Guardamos el valor actual como string en lugar del índice: al reconstruir
        ' la combo, los ítems cambian (más o menos opciones según se marquen/desmarquen
        ' Ends) y restaurar por índice provoca selecciones inesperadas.
        Dim valorPrevio As String = Convert.ToString(cboCoincidencias.SelectedItem, CultureInfo.InvariantCulture)

        ' The flag makes OnCoincidenciasChanged and OnEndsYoChanged return early while the combo
        ' is rebuilt. Clearing and refilling the items therefore neither moves the Y/O radios nor
        ' asks for a facet recalculation.
        _syncYoCoincidencias = True
        Try
            cboCoincidencias.Items.Clear()
            ' Sin opción "0". El mínimo admitido es 1; a partir de ahí, hasta N-1
            ' donde N = número de Ends marcados (no tiene sentido pedir "al menos N"
            ' porque ya van obligados todos los Ends marcados).
            cboCoincidencias.Items.Add("(Todas)")
            ' With 0 or 1 Ends marked the range is 1 To 0, so only "(Todas)" is offered. With 4
            ' Ends marked the options are "(Todas)", 1, 2 and 3.
            For k As Integer = 1 To Math.Max(0, numEnds - 1)
                cboCoincidencias.Items.Add(k.ToString(CultureInfo.InvariantCulture))
            Next

            Dim idxSel As Integer = 0  ' por defecto "(Todas)"
            ' Any text starting with "(" counts as "(Todas)". If the previous number no longer
            ' exists (for example "3" when only 2 Ends are now marked), the selection falls back
            ' to index 0.
            If Not String.IsNullOrWhiteSpace(valorPrevio) AndAlso Not valorPrevio.StartsWith("(", StringComparison.Ordinal) Then
                ' Intentamos restaurar el valor previo.
                Dim iPrev As Integer = cboCoincidencias.FindStringExact(valorPrevio)
                If iPrev >= 0 Then
                    idxSel = iPrev
                End If
            ElseIf rbEndsO IsNot Nothing AndAlso rbEndsO.Checked Then
                ' Arrancando fresco, con O marcado: preselección de "1" (sentido de
                ' O: "al menos 1 End coincide").
                Dim iUno As Integer = cboCoincidencias.FindStringExact("1")
                If iUno >= 0 Then
                    idxSel = iUno
                End If
            End If
            cboCoincidencias.SelectedIndex = idxSel
        Finally
            _syncYoCoincidencias = False
        End Try
        ' This runs after the Finally has cleared the flag, so the radios follow the selection
        ' that was just restored or defaulted.
        SincronizarRadiosYoDesdeCoincidencias()
    End Sub

    ''' <summary>
    ''' Solo marcar Y/O no debe limpiar el grid de forma brusca, solo le cambiamos el valor
    ''' del cboCoincidencias.
    ''' </summary>
    Private Sub OnEndsYoChanged(sender As Object, e As EventArgs)
        If _syncYoCoincidencias OrElse cboCoincidencias Is Nothing OrElse cboCoincidencias.Items.Count = 0 Then Return
        Dim rb As RadioButton = TryCast(sender, RadioButton)
        ' CheckedChanged fires for the radio being unchecked as well. Only the one that ends up
        ' checked acts.
        If rb Is Nothing OrElse Not rb.Checked Then Return

        _syncYoCoincidencias = True
        Try
            If rb Is rbEndsO Then
                Dim iUno As Integer = cboCoincidencias.FindStringExact("1")
                If iUno >= 0 Then
                    ' The flag is set here, so OnCoincidenciasChanged returns early. Switching Y/O
                    ' changes only the combo and does not request a facet recalculation.
                    cboCoincidencias.SelectedIndex = iUno
                Else
                    ' With fewer than 2 Ends there is no "1", so O falls back to "(Todas)".
                    cboCoincidencias.SelectedIndex = 0
                End If
            Else
                cboCoincidencias.SelectedIndex = 0
            End If
        Finally
            _syncYoCoincidencias = False
        End Try
    End Sub

    Private Sub OnCoincidenciasChanged(sender As Object, e As EventArgs)
        ' Ignores selection changes made by code while the flag is set.
        If _syncYoCoincidencias Then Return
        SincronizarRadiosYoDesdeCoincidencias()
        SolicitarRecalculoFacetas()
    End Sub

    ''' <summary>
    ''' Mantiene coherentes el combo de Coincidencias y los radios Y/O de Ends:
    ''' con "(Todas)" se marca Y (si existe la opción "1"); con un número se marca O.
    ''' </summary>
    Private Sub SincronizarRadiosYoDesdeCoincidencias()
        If rbEndsY Is Nothing OrElse rbEndsO Is Nothing OrElse cboCoincidencias Is Nothing Then Return
        Dim txt As String = Convert.ToString(cboCoincidencias.SelectedItem, CultureInfo.InvariantCulture)
        _syncYoCoincidencias = True
        Try
            ' With "(Todas)", Y is checked only when option "1" exists, which needs at least 2
            ' Ends. Otherwise the radios are left as they are. The Return still passes through
            ' Finally, which clears the flag.
            If String.IsNullOrWhiteSpace(txt) OrElse txt.StartsWith("(", StringComparison.Ordinal) Then
                If cboCoincidencias.FindStringExact("1") >= 0 Then
                    rbEndsY.Checked = True
                End If
                Return
            End If
            ' Any number from 1 up corresponds to O.
            If String.Equals(txt.Trim(), "1", StringComparison.Ordinal) Then
                rbEndsO.Checked = True
            Else
                rbEndsO.Checked = True
            End If
        Finally
            _syncYoCoincidencias = False
        End Try
    End Sub

    Private Function ContarEndsMarcados() As Integer
        Dim n As Integer = 0
        For k As Integer = 0 To clbEnds.Items.Count - 1
            ' clbEnds must not be Nothing here. RefrescarOpcionesCoincidencias checks it before
            ' calling.
            If clbEnds.GetItemChecked(k) Then
                n += 1
            End If
        Next
        Return n
    End Function

    Private Function RecogerEndsMarcados(clb As CheckedListBox) As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)
        Dim r As New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)()
        If clb Is Nothing Then Return r
        For k As Integer = 0 To clb.Items.Count - 1
            If Not clb.GetItemChecked(k) Then Continue For
            Dim o = TryCast(clb.Items(k), PorcentajeEndAlcanceConsultas.ItemCatalogo)
            ' Checked items that are not ItemCatalogo are skipped. A missing list yields an empty
            ' list.
            If o IsNot Nothing Then r.Add(o)
        Next
        Return r
    End Function

    Private Sub PintarEndsAjenosAlAlcance(sender As Object, e As DataGridViewCellFormattingEventArgs)
        ' Solo técnicos con alcance asignado: resaltar los ENDs ajenos al alcance
        ' asignado de la fila. Para el resto no se resalta nada.
        If Not _modoPendienteTecnico Then Return
        ' Header cells arrive with index -1 and have no row to compare.
        If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
        Dim colED As DataGridViewColumn = dgv.Columns(e.ColumnIndex)
        ' Only columns with a Tag are treated as End cells. Without the ends_alcance column
        ' nothing is highlighted.
        If colED.Tag Is Nothing OrElse Not dgv.Columns.Contains("ends_alcance") Then Return
        Dim raw As String = Convert.ToString(e.Value, CultureInfo.InvariantCulture)
        If String.IsNullOrWhiteSpace(raw) Then Return

        ' If ends_alcance is empty, no header can match, so every non-empty End cell in the row is
        ' highlighted.
        Dim endsAsig As String = Convert.ToString(dgv.Rows(e.RowIndex).Cells("ends_alcance").Value, CultureInfo.InvariantCulture)
        ' The match uses the header text, not the column name. The header must equal an entry of
        ' the comma-separated ends_alcance list exactly (case-sensitive, after trimming). For
        ' example, "RX, PT" with header "PT" is in scope.
        Dim esv As String = Convert.ToString(colED.HeaderText, CultureInfo.InvariantCulture).Trim()
        Dim esAlcance As Boolean = endsAsig.Split(","c).Any(Function(t) t.Trim() = esv)
        If Not esAlcance Then
            e.CellStyle.BackColor = Color.FromArgb(255, 230, 190)
            e.CellStyle.ForeColor = Color.FromArgb(150, 80, 0)
        End If
    End Sub

    ' ---------- Columnas y ordenación del grid ----------

    Private Shared Sub AsegurarOrdenColumnasTabla(dt As DataTable)
        ' Garantiza que el DataTable lleve las columnas de identificación al principio
        ' y las de cierre (remesa/fecha_remesa/informe/fecha_informe) al final, con
        ' id_union como última columna.
        If dt Is Nothing OrElse dt.Columns.Count = 0 Then Return
        ' pos grows only for columns that exist, so missing names leave no gaps at the front.
        Dim pos As Integer = 0
        Dim prioridad As String() = {
            "isometrico", "spool", "uniones", "item",
            "especificacion", "material", "TU", "Zona", "diametro", "schedule",
            "soldador", "fecha_soldado", "tecnica", "muestreo", "batch_no_ep"
        }
        For Each nombrePrioritario In prioridad
            If dt.Columns.Contains(nombrePrioritario) Then
                dt.Columns(nombrePrioritario).SetOrdinal(pos)
                pos += 1
            End If
        Next
        Dim cierre As String() = {"remesa", "fecha_remesa", "informe", "fecha_informe"}
        For Each nombreCierre In cierre
            If dt.Columns.Contains(nombreCierre) Then
                ' Each closing column is moved to the end in turn. They finish in the order
                ' remesa, fecha_remesa, informe, fecha_informe.
                dt.Columns(nombreCierre).SetOrdinal(dt.Columns.Count - 1)
            End If
        Next
        If dt.Columns.Contains("id_union") Then
            ' This is moved after the closing columns, so id_union ends up last.
            dt.Columns("id_union").SetOrdinal(dt.Columns.Count - 1)
        End If
    End Sub

    Private Shared Sub DescongelarColumnas(grid As DataGridView)
        If grid Is Nothing OrElse grid.Columns Is Nothing Then Return
        For Each c As DataGridViewColumn In grid.Columns
            c.Frozen = False
        Next
    End Sub

    Private Sub AplicarColumnasGrid(grid As DataGridView)
        ' Configura las columnas de identificación (isometrico, spool, etc.), las de
        ' cierre y los encabezados de los Ends, y al final congela las columnas de
        ' identificación. No realinea (de eso se encarga AsegurarOrdenColumnasTabla).
        If grid Is Nothing OrElse grid.Columns Is Nothing Then Return

        ' Columnas técnicas que no se ven en el grid, pero siguen presentes en el
        ' DataTable: claves del registro y el código de la portadora.
        If grid.Columns.Contains("id_union") Then grid.Columns("id_union").Visible = False
        If grid.Columns.Contains("id_batch") Then grid.Columns("id_batch").Visible = False
        If grid.Columns.Contains("id_end_muestreo") Then grid.Columns("id_end_muestreo").Visible = False
        If grid.Columns.Contains("id_union_ensayo") Then grid.Columns("id_union_ensayo").Visible = False
        If grid.Columns.Contains("cod_portadora") Then grid.Columns("cod_portadora").Visible = False

        ' Columnas de identificación
        If grid.Columns.Contains("isometrico") Then
            grid.Columns("isometrico").HeaderText = "Isométrico"
            grid.Columns("isometrico").DefaultCellStyle.Font = New Font("Tahoma", 8.25F, FontStyle.Bold)
        End If
        If grid.Columns.Contains("spool") Then grid.Columns("spool").HeaderText = "Spool"
        If grid.Columns.Contains("uniones") Then grid.Columns("uniones").HeaderText = "Uniones"
        If grid.Columns.Contains("item") Then grid.Columns("item").HeaderText = "ITEM"
        If grid.Columns.Contains("especificacion") Then grid.Columns("especificacion").HeaderText = "Especificación"
        If grid.Columns.Contains("material") Then grid.Columns("material").HeaderText = "Material"
        If grid.Columns.Contains("TU") Then grid.Columns("TU").HeaderText = "TU"
        If grid.Columns.Contains("Zona") Then grid.Columns("Zona").HeaderText = "Zona"
        If grid.Columns.Contains("diametro") Then grid.Columns("diametro").HeaderText = "Diámetro"
        If grid.Columns.Contains("schedule") Then grid.Columns("schedule").HeaderText = "Schedule"
        If grid.Columns.Contains("soldador") Then grid.Columns("soldador").HeaderText = "Soldador"
        If grid.Columns.Contains("fecha_soldado") Then
            grid.Columns("fecha_soldado").HeaderText = "F. soldado"
            grid.Columns("fecha_soldado").DefaultCellStyle.Format = "dd/MM/yyyy"
        End If
        If grid.Columns.Contains("tecnica") Then grid.Columns("tecnica").HeaderText = "Técnica"
        If grid.Columns.Contains("muestreo") Then grid.Columns("muestreo").HeaderText = "Muestreo"
        If grid.Columns.Contains("batch_no_ep") Then grid.Columns("batch_no_ep").HeaderText = "Batch"

        ' Columnas de cierre
        If grid.Columns.Contains("remesa") Then grid.Columns("remesa").HeaderText = "Remesa"
        If grid.Columns.Contains("informe") Then grid.Columns("informe").HeaderText = "Informe"
        If grid.Columns.Contains("fecha_remesa") Then
            grid.Columns("fecha_remesa").HeaderText = "F. remesa"
            grid.Columns("fecha_remesa").DefaultCellStyle.Format = "dd/MM/yyyy"
        End If
        If grid.Columns.Contains("fecha_informe") Then
            grid.Columns("fecha_informe").HeaderText = "F. informe"
            grid.Columns("fecha_informe").DefaultCellStyle.Format = "dd/MM/yyyy"
        End If

        ' Columnas de Ends (nombres dinámicos): el HeaderText se obtiene con la
        ' técnica usada en la consulta.
        Dim listaColumnasEnds = If(_endsColumnasConsulta, _endsConsulta)
        If listaColumnasEnds IsNot Nothing Then
            For Each itEnd In listaColumnasEnds
                If itEnd Is Nothing OrElse String.IsNullOrWhiteSpace(itEnd.Cod) Then Continue For
                Dim nombreSan As String = PorcentajeEndAlcanceConsultas.SanitizarNombreColumna(itEnd.Cod)
                ' Ends with no matching column are skipped. The lookup uses the same sanitized
                ' name as the column.
                If Not grid.Columns.Contains(nombreSan) Then Continue For
                grid.Columns(nombreSan).HeaderText = PorcentajeEndAlcanceConsultas.TituloColumnaEnd(itEnd.Cod, _tecnicaRxConsulta)
                grid.Columns(nombreSan).HeaderCell.ToolTipText = "X = candidato a alcance · x = requerido cubierto (batch / otro alcance / remesa)"
            Next
        Else
            ' Fallback defensivo: las columnas visibles que no son de identificación
            ' ni cierre se tratan como Ends.
            Dim columnasSistema As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "isometrico", "spool", "uniones", "item",
                "especificacion", "material", "TU", "Zona", "diametro", "schedule",
                "soldador", "fecha_soldado", "tecnica", "muestreo", "batch_no_ep",
                "remesa", "fecha_remesa", "informe", "fecha_informe",
                "id_union", "id_batch", "id_end_muestreo", "id_union_ensayo", "cod_portadora"
            }
            ' Columns hidden above are skipped here too, since only visible ones are relabelled.
            ' The name comparison ignores case.
            For Each col As DataGridViewColumn In grid.Columns
                If col Is Nothing OrElse Not col.Visible Then Continue For
                Dim nombre As String = If(col.DataPropertyName, "").Trim()
                If nombre.Length = 0 OrElse columnasSistema.Contains(nombre) Then Continue For
                col.HeaderText = PorcentajeEndAlcanceConsultas.TituloColumnaEnd(nombre, _tecnicaRxConsulta)
                col.HeaderCell.ToolTipText = "X = candidato a alcance · x = requerido cubierto (batch / otro alcance / remesa)"
            Next
        End If

        ' Congelamos las columnas de identificación para que el usuario no las
        ' pierda de vista al hacer scroll horizontal.
        CongelarColumnasIdentificacion(grid)
    End Sub

    Private Shared Sub CongelarColumnasIdentificacion(grid As DataGridView)
        ' Congela las columnas visibles, por orden de presentación, hasta la columna
        ' "item" incluida (Isométrico / Spool / Uniones / Item).
        If grid Is Nothing OrElse grid.Columns Is Nothing OrElse Not grid.Columns.Contains("item") Then Return
        ' The walk follows DisplayIndex, not column index, so the frozen block matches what the
        ' user sees. Hidden columns are skipped.
        For Each c As DataGridViewColumn In grid.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(cc) cc.DisplayIndex)
            If c.Visible Then
                c.Frozen = True
                If String.Equals(c.Name, "item", StringComparison.OrdinalIgnoreCase) Then Exit Sub
            End If
        Next
    End Sub

    ' ---------- Filtro: ensamblado desde la UI ----------

    Private Function ConstruirFiltroDesdeUi() As PorcentajeEndAlcanceConsultas.FiltroAlcance
        Dim f As New PorcentajeEndAlcanceConsultas.FiltroAlcance With {
            .IdAsunto = _asunto,
            .WeldingCompleto = chkWeldingCompleto.Checked
        }
        ' Ver cubiertas: solo cuando no hay "Welding completo" marcado.
        f.IncluirCubiertas = chkVerCubiertas IsNot Nothing AndAlso chkVerCubiertas.Checked AndAlso Not chkWeldingCompleto.Checked
        ' Excluir Ends del Grupo Rx.
        f.ExcluirGrupoRx = chkEndSinRx IsNot Nothing AndAlso chkEndSinRx.Checked
        ' Solo tratamiento térmico.
        f.SoloTratamientoTermico = chkSoloTt IsNot Nothing AndAlso chkSoloTt.Checked
        ' El filtro "desde" solo aplica cuando el check principal de fecha está marcado.
        f.FiltrarFechaSoldado = chkFecha.Checked
        ' The date is always filled, without its time part. FiltrarFechaSoldado decides whether it
        ' applies.
        f.FechaSoldado = dtpFecha.Value.Date
        f.FechaSoldadoDesde = (chkFecha.Checked AndAlso chkFechaDesde.Checked)

        If rbTodo IsNot Nothing AndAlso rbTodo.Checked Then
            f.CampoTaller = ""
        ElseIf rbCampo IsNot Nothing AndAlso rbCampo.Checked Then
            f.CampoTaller = "C"
        ElseIf rbTaller IsNot Nothing AndAlso rbTaller.Checked Then
            f.CampoTaller = "T"
        Else
            f.CampoTaller = ""
        End If

        ' If both technique radios were checked, PAUT would win.
        If rbTecPaut IsNot Nothing AndAlso rbTecPaut.Checked Then
            f.TecnicaRx = "PAUT"
        ElseIf rbTecRx IsNot Nothing AndAlso rbTecRx.Checked Then
            f.TecnicaRx = "Rx"
        Else
            f.TecnicaRx = ""
        End If

        Dim tSel = TryCast(cboTecnico.SelectedItem, PorcentajeEndAlcanceConsultas.ItemTecnico)
        ' With no technician selected, Tecnico keeps the filter's default.
        If tSel IsNot Nothing Then f.Tecnico = tSel

        If _filtroCircuito IsNot Nothing Then _filtroCircuito.VolcarIdsMarcados(f.IdsCircuito)
        If _filtroIsometrico IsNot Nothing Then _filtroIsometrico.VolcarIdsMarcados(f.IdsIsometrico)

        If clbNotas IsNot Nothing Then
            For Each it In clbNotas.CheckedItems
                Dim itCat = TryCast(it, PorcentajeEndAlcanceConsultas.ItemCatalogo)
                ' Items that are not ItemCatalogo contribute their string form. A null Cod becomes
                ' empty.
                Dim code As String = If(itCat Is Nothing, Convert.ToString(it, CultureInfo.InvariantCulture), If(itCat.Cod, ""))
                code = code.Trim()
                ' Blank codes are not added.
                If code.Length > 0 Then f.LetrasNota.Add(code)
            Next
        End If

        RecogerIdsClb(clbArea, f.IdsArea)
        RecogerIdsClb(clbMaterial, f.IdsMaterial)
        RecogerIdsClb(clbDiametro, f.IdsDiametro)
        RecogerIdsClb(clbSchedule, f.IdsSchedule)
        RecogerIdsClb(clbEspecificacion, f.IdsEspecificacion)
        RecogerIdsClb(clbTipoUnion, f.IdsTipoUnion)
        For Each x In RecogerEndsMarcados(clbEnds)
            f.EndsSeleccionados.Add(x)
        Next
        For Each x In RecogerEndsMarcados(clbEndsColumnas)
            f.EndsColumnas.Add(x)
        Next
        ' Invariante: las columnas de Ends del grid SIEMPRE incluyen todos los Ends filtrados.
        Dim idsColumnas As New HashSet(Of Integer)(f.EndsColumnas.Select(Function(x) x.Id))
        For Each e In f.EndsSeleccionados
            If e IsNot Nothing AndAlso e.Id > 0 AndAlso Not idsColumnas.Contains(e.Id) Then
                f.EndsColumnas.Add(e)
                idsColumnas.Add(e.Id)
            End If
        Next

        Dim txtc As String = Convert.ToString(cboCoincidencias.SelectedItem, CultureInfo.InvariantCulture)
        ' "(Todas)" or an empty selection means no minimum.
        If Not String.IsNullOrWhiteSpace(txtc) AndAlso Not txtc.StartsWith("(", StringComparison.Ordinal) Then
            Dim nCov As Integer
            If Integer.TryParse(txtc.Trim(),
                                NumberStyles.Integer,
                                CultureInfo.InvariantCulture,
                                nCov) AndAlso nCov >= 1 Then
                f.MinCoincidenciasEnd = nCov
            Else
                f.MinCoincidenciasEnd = Nothing
            End If
        Else
            f.MinCoincidenciasEnd = Nothing
        End If

        Return f
    End Function

    Private Sub OnTecnicoChanged(sender As Object, e As EventArgs)
        ActualizarNombreSugerido(forzar:=False)
    End Sub

    Private Sub ActualizarNombreSugerido(forzar As Boolean)
        ' Si el usuario no ha editado el nombre a mano (o el texto está vacío)
        ' sustituimos la sugerencia al cambiar el técnico.
        If txtNombreAlcance Is Nothing Then Return
        ' forzar overrides a manual edit. Blank text is always replaced by the suggestion.
        If forzar OrElse Not _nombreManual OrElse String.IsNullOrWhiteSpace(txtNombreAlcance.Text) Then
            Dim t = TryCast(cboTecnico.SelectedItem, PorcentajeEndAlcanceConsultas.ItemTecnico)
            ' Cuando sugerimos, reseteamos el flag de manual: el usuario no ha tocado
            ' el nombre.
            _nombreManual = False
            txtNombreAlcance.Text = PorcentajeEndAlcancePersistencia.SugerirNombreAlcance(t)
            ' The flag is reset again after assigning Text, so the suggested name ends up not
            ' marked as manual whatever the text-change handling did.
            _nombreManual = False
        End If
    End Sub

    Private Sub RefrescarListaAlcancesGuardados(Optional idSeleccionar As Integer = 0)
        If cboAlcancesGuardados Is Nothing Then Return
        ' The handler is detached so Clear and the SelectedIndex assignment do not load a saved
        ' scope. Finally reattaches it even if the listing throws.
        RemoveHandler cboAlcancesGuardados.SelectedIndexChanged, AddressOf OnAlcanceGuardadoChanged
        Try
            cboAlcancesGuardados.Items.Clear()
            ' Opción "(Ninguno)" como primera posición
            cboAlcancesGuardados.Items.Add("(Ninguno)")
            Dim idxSel As Integer = 0
            For Each it In PorcentajeEndAlcancePersistencia.ListarAlcances(_asunto)
                ' Add returns the new item's index. If idSeleccionar is 0 or not found,
                ' "(Ninguno)" stays selected.
                Dim pos = cboAlcancesGuardados.Items.Add(it)
                If idSeleccionar > 0 AndAlso it.IdAlcance = idSeleccionar Then idxSel = pos
            Next
            cboAlcancesGuardados.SelectedIndex = idxSel
        Finally
            AddHandler cboAlcancesGuardados.SelectedIndexChanged, AddressOf OnAlcanceGuardadoChanged
        End Try
    End Sub

    ''' <summary>
    ''' Carga el alcance seleccionado en el combo: substituye el contenido del grid
    ''' por el snapshot guardado y recupera los Ends del alcance como columnas
    ''' dinámicas.
    ''' </summary>
    Private Sub OnAlcanceGuardadoChanged(sender As Object, e As EventArgs)
        Dim sel = TryCast(cboAlcancesGuardados.SelectedItem, PorcentajeEndAlcancePersistencia.ItemAlcanceGuardado)
        ' "(Ninguno)" is a plain string, so selecting it returns here and leaves the grid
        ' untouched.
        If sel Is Nothing OrElse sel.IdAlcance <= 0 Then Return
        Try
            Me.Cursor = Cursors.WaitCursor
            lblEstado.Text = "Cargando alcance guardado…"
            ' Lets the label and cursor repaint before the blocking load.
            Application.DoEvents()
            Dim dt As DataTable = PorcentajeEndAlcancePersistencia.CargarGridAlcance(sel.IdAlcance)
            ' Garantizamos el mismo orden de columnas que el grid.
            AsegurarOrdenColumnasTabla(dt)
            _dtConsulta = dt
            ' Los Ends del alcance pasan a ser los de la consulta y los de las columnas.
            Dim ends As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo) = PorcentajeEndAlcancePersistencia.CargarEndsAlcance(sel.IdAlcance)
            _endsConsulta = ends
            ' Both fields get the same list, so End headers come from the Ends saved with the
            ' scope.
            _endsColumnasConsulta = ends
            _tecnicaRxConsulta = ""
            ' Marcamos que seguimos con el mismo alcance (no hay que asignar uno nuevo)
            _idAlcanceActual = sel.IdAlcance
            ' El nombre en el TextBox es el del alcance cargado, no una sugerencia:
            ' se considera manual para no sugerir otro si se cambia el técnico.
            _nombreManual = True
            txtNombreAlcance.Text = sel.Nombre
            ' Restaurar el estado persistido de "Welding completo".
            If chkWeldingCompleto IsNot Nothing Then
                chkWeldingCompleto.Checked = PorcentajeEndAlcancePersistencia.ObtenerWeldingCompletoAlcance(sel.IdAlcance)
            End If

            ' Unfreeze before rebinding so the new column set is frozen only by
            ' AplicarColumnasGrid.
            DescongelarColumnas(dgv)
            ' Clearing the source first makes the grid regenerate its columns from the new table.
            dgv.DataSource = Nothing
            dgv.DataSource = dt
            AplicarColumnasGrid(dgv)
            ActualizarConteoGrid()
            lblEstado.Text = "Alcance #" & sel.IdAlcance.ToString(CultureInfo.InvariantCulture) & " · " & sel.Nombre & " · filas " & dt.Rows.Count.ToString(CultureInfo.InvariantCulture)
        Catch ex As Exception
            lblEstado.Text = "Error cargando alcance: " & ex.Message
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
        Finally
            Me.Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Activa/desactiva los botones Generar/Imprimir en función del check
    ''' Welding completo: con él marcado quedan desactivados.
    ''' </summary>
    Private Sub ActualizarBotonesAlcanceSegunWeldingCompleto()
        ' A missing checkbox counts as unchecked, so the buttons stay enabled.
        Dim habilitar As Boolean = (chkWeldingCompleto Is Nothing OrElse Not chkWeldingCompleto.Checked)
        If btGenerar IsNot Nothing Then btGenerar.Enabled = habilitar
        If btImprimir IsNot Nothing Then btImprimir.Enabled = habilitar
    End Sub

End Class
