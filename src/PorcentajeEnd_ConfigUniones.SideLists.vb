' Backs the side editor of the union configuration form, where the user edits characteristic
' combos, the weight and tie-in text boxes, and the spool and circuit localization combos, then
' ticks checkboxes to choose which values get written to the grid's selected unions.
' LeerValoresEditor turns the controls into a ValoresCaracteristicas, which drives both the
' validation label and OnGuardarSeleccion. Saving first snapshots the current database values for
' undo, then writes characteristics, then localization, then element changes, in that order. A
' single-level undo is kept in form fields and replayed by OnDeshacerUltimo. The _cargandoEditor
' flag keeps change handlers quiet while controls are being filled programmatically.
Imports MySqlConnector

Partial Public Class PorcentajeEnd_ConfigUniones
    Inherits Form

    ''' <summary>
    ''' Sets or clears all fifteen field checkboxes at once, including the spool and circuit
    ''' localization boxes. Controls not yet created are skipped.
    ''' </summary>
    Private Sub SetChecksCaracteristicas(marcar As Boolean)
        For Each chk As CheckBox In {chkTipoUnion, chkZona, chkDiametro, chkSchedule, chkRating, chkMaterial,
                                      chkEspecificacion, chkUnidadMedida, chkUnionCritica, chkTipoConexion,
                                      chkNumPernos, chkPeso, chkTieIn, chkSpool, chkCircuito}
            If chk IsNot Nothing Then chk.Checked = marcar
        Next
    End Sub

    Private Sub OnLimpiarCamposCaracteristicas(sender As Object, e As EventArgs)
        ' While this flag is set, OnEditorCampoChanged returns at once, so resetting many controls
        ' costs no per-control refresh. Finally clears the flag even if a reset throws, and
        ' validation runs once at the end.
        _cargandoEditor = True
        Try
            For Each cbo As ComboBox In {cboTipoUnion, cboZona, cboDiametro, cboSchedule, cboRating, cboMaterial,
                                          cboEspecificacion, cboUnidadMedida, cboUnionCritica, cboTipoConexion,
                                          cboNumPernos}
                ' Index 0 is the first catalog entry, which IdCombo reads as no value when its Id
                ' is zero or below.
                SafeSelectedIndex(cbo, 0)
            Next
            If txtPeso IsNot Nothing Then txtPeso.Text = ""
            If txtTieIn IsNot Nothing Then txtTieIn.Text = ""
            SafeSelectedIndex(cboSpool, 0)
            SafeSelectedIndex(cboCircuito, 0)
        Finally
            _cargandoEditor = False
        End Try
        ActualizarValidacionUi(LeerValoresEditor())
    End Sub

    ''' <summary>
    ''' Selects the item whose Id equals id, with Nothing treated as 0. If nothing matches, the
    ''' first item is selected. The combo must already be bound, because with no DataSource the call
    ''' leaves the selection untouched.
    ''' </summary>
    Private Shared Sub SeleccionarId(cbo As ComboBox, id As Integer?)
        If cbo Is Nothing OrElse cbo.DataSource Is Nothing Then Return
        Dim v = If(id, 0)
        For i As Integer = 0 To cbo.Items.Count - 1
            Dim it = TryCast(cbo.Items(i), PorcentajeEndConfigUnionesPersistencia.ItemCat)
            If it IsNot Nothing AndAlso it.Id = v Then
                SafeSelectedIndex(cbo, i)
                Return
            End If
        Next
        SafeSelectedIndex(cbo, 0)
    End Sub

    ''' <summary>
    ''' Maps the selected catalog item to its Id. Ids of zero or below, or a selection that is not
    ''' an ItemCat, give Nothing, so the placeholder means "no value". For example, an item with Id
    ''' 7 gives 7 and one with Id 0 gives Nothing.
    ''' </summary>
    Private Shared Function IdCombo(cbo As ComboBox) As Integer?
        If cbo Is Nothing Then Return Nothing
        Dim it = TryCast(cbo.SelectedItem, PorcentajeEndConfigUnionesPersistencia.ItemCat)
        If it Is Nothing OrElse it.Id <= 0 Then Return Nothing
        Return it.Id
    End Function

    ''' <summary>
    ''' Builds the characteristic values from the current controls. Combos go through IdCombo and
    ''' tie-in text is trimmed. Peso is set only when the text parses.
    ''' </summary>
    Private Function LeerValoresEditor() As PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas
        Dim v As New PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas With {
            .TipoUnion = IdCombo(cboTipoUnion),
            .ZonaTrabajo = IdCombo(cboZona),
            .Diametro = IdCombo(cboDiametro),
            .Schedule = IdCombo(cboSchedule),
            .Rating = IdCombo(cboRating),
            .Material = IdCombo(cboMaterial),
            .Especificacion = IdCombo(cboEspecificacion),
            .UnidadMedida = IdCombo(cboUnidadMedida),
            .UnionCritica = IdCombo(cboUnionCritica),
            .TipoConexion = IdCombo(cboTipoConexion),
            .NumPernos = IdCombo(cboNumPernos),
            .TieIn = If(txtTieIn Is Nothing, "", txtTieIn.Text.Trim())}
        Dim pe As Decimal
        ' A comma becomes a point before parsing with the invariant culture, so "12,5" gives 12.5.
        ' A value that mixes both separators, such as "1.234,5", becomes "1.234.5", fails to
        ' parse, and leaves Peso unset.
        If txtPeso IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(txtPeso.Text) _
            AndAlso Decimal.TryParse(txtPeso.Text.Trim().Replace(","c, "."c), Globalization.NumberStyles.Any,
                                    Globalization.CultureInfo.InvariantCulture, pe) Then
            v.Peso = pe
        End If
        Return v
    End Function

    ''' <summary>
    ''' Returns the database field names of the ticked characteristic checkboxes, which Guardar
    ''' receives as the list of columns to overwrite. Spool and circuit are left out because they
    ''' are saved through GuardarLocalizacion. The order matches the labels in
    ''' EtiquetasCamposMarcados.
    ''' </summary>
    Private Function CamposMarcadosParaMasivo() As List(Of String)
        Dim c As New List(Of String)
        If chkTipoUnion IsNot Nothing AndAlso chkTipoUnion.Checked Then c.Add("tipo_union")
        If chkZona IsNot Nothing AndAlso chkZona.Checked Then c.Add("zona_trabajo")
        If chkDiametro IsNot Nothing AndAlso chkDiametro.Checked Then c.Add("diametro")
        If chkSchedule IsNot Nothing AndAlso chkSchedule.Checked Then c.Add("schedule")
        If chkRating IsNot Nothing AndAlso chkRating.Checked Then c.Add("rating")
        If chkMaterial IsNot Nothing AndAlso chkMaterial.Checked Then c.Add("material")
        If chkEspecificacion IsNot Nothing AndAlso chkEspecificacion.Checked Then c.Add("cod_especificacion")
        If chkUnidadMedida IsNot Nothing AndAlso chkUnidadMedida.Checked Then c.Add("unidad_medida")
        If chkUnionCritica IsNot Nothing AndAlso chkUnionCritica.Checked Then c.Add("union_critica")
        If chkTipoConexion IsNot Nothing AndAlso chkTipoConexion.Checked Then c.Add("tipo_conexion")
        If chkNumPernos IsNot Nothing AndAlso chkNumPernos.Checked Then c.Add("num_pernos")
        If chkPeso IsNot Nothing AndAlso chkPeso.Checked Then c.Add("peso")
        If chkTieIn IsNot Nothing AndAlso chkTieIn.Checked Then c.Add("tie_in")
        Return c
    End Function

    Private Shared Function TodosLosCamposEditor() As List(Of String)
        Return PorcentajeEndConfigUnionesPersistencia.CamposParidadGestion()
    End Function

    ''' <summary>
    ''' True when either localization checkbox is ticked. This decides whether OnGuardarSeleccion
    ''' calls GuardarLocalizacionSeleccion.
    ''' </summary>
    Private Function TieneCamposLocalizacionMarcados() As Boolean
        Return (chkSpool IsNot Nothing AndAlso chkSpool.Checked) OrElse
               (chkCircuito IsNot Nothing AndAlso chkCircuito.Checked)
    End Function

    Private Sub ActualizarValidacionUi(v As PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas)
        If lblValidacion Is Nothing Then Return
        ' The persistence layer returns "OK" when values are complete. Any other text is shown as
        ' is, in the warning colour.
        Dim msg = PorcentajeEndConfigUnionesPersistencia.TextoValidacionIncompleto(v)
        lblValidacion.Text = "Validación: " & msg
        lblValidacion.ForeColor = If(msg = "OK",
            Color.FromArgb(30, 120, 60),
            Color.FromArgb(140, 60, 30))
    End Sub

    ''' <summary>
    ''' Skipped while the editor is being loaded or reset. Otherwise it re-reads the controls,
    ''' refreshes validation and reapplies the characteristic error markers.
    ''' </summary>
    Private Sub OnEditorCampoChanged(sender As Object, e As EventArgs)
        If _cargandoEditor Then Return
        ActualizarValidacionUi(LeerValoresEditor())
        AplicarEpCaracteristicas()
    End Sub

    ''' <summary>
    ''' Collects positive id_union values from the selected grid rows. It skips the new-row
    ''' placeholder and any null or non-numeric cells. When that yields nothing, it falls back to
    ''' IdUnionSeleccionadaGrid. Duplicates are removed before returning.
    ''' </summary>
    Private Function IdsUnionSeleccionadosGrid() As List(Of Integer)
        Dim ids As New List(Of Integer)
        If dgv Is Nothing OrElse Not dgv.Columns.Contains("id_union") Then Return ids
        For Each row As DataGridViewRow In dgv.SelectedRows
            If row.IsNewRow Then Continue For
            Dim v = row.Cells("id_union").Value
            Dim i As Integer
            If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso
               Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), i) AndAlso i > 0 Then
                ids.Add(i)
            End If
        Next
        If ids.Count = 0 Then
            Dim one = IdUnionSeleccionadaGrid()
            If one > 0 Then ids.Add(one)
        End If
        Return ids.Distinct().ToList()
    End Function

    ''' <summary>
    ''' Builds a yes/no summary of what will be written and returns true only on Yes.
    ''' Characteristics and localization go to all nUniones unions, but elements go only to the
    ''' union loaded in the editor.
    ''' </summary>
    Private Function ConfirmarGuardado(campos As List(Of String), guardarLoc As Boolean,
                                       guardarElem As Boolean, nUniones As Integer) As Boolean
        ' Gives "1 unión" for one union and, for example, "3 uniones" for three.
        Dim uLabel = nUniones.ToString(Globalization.CultureInfo.CurrentCulture) &
                     If(nUniones = 1, " unión", " uniones")
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("Se va a guardar:")
        sb.AppendLine()
        If campos.Count > 0 Then
            sb.AppendLine("  · Características: " & String.Join(", ", EtiquetasCamposMarcados()) & "  →  " & uLabel)
        End If
        If guardarLoc Then
            Dim locBits As New List(Of String)
            If chkSpool IsNot Nothing AndAlso chkSpool.Checked Then locBits.Add("Spool")
            If chkCircuito IsNot Nothing AndAlso chkCircuito.Checked Then locBits.Add("Circuito")
            sb.AppendLine("  · Localización: " & String.Join(", ", locBits) & "  →  " & uLabel)
        End If
        If guardarElem Then
            sb.AppendLine("  · Elementos: " & String.Join(", ", CambiosElementos()) & "  →  unión " & _idUnionEditor.ToString(Globalization.CultureInfo.InvariantCulture))
        End If
        sb.AppendLine()
        sb.Append("¿Continuar?")
        Return MessageBox.Show(Me, sb.ToString(), Text,
            MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Returns short labels for the ticked characteristic boxes, in the same order as
    ''' CamposMarcadosParaMasivo, for use in the confirmation text.
    ''' </summary>
    Private Function EtiquetasCamposMarcados() As List(Of String)
        Dim out As New List(Of String)
        For Each p In {Tuple.Create(chkTipoUnion, "TU"), Tuple.Create(chkZona, "Zona"),
                       Tuple.Create(chkDiametro, "Ø"), Tuple.Create(chkSchedule, "Sch"),
                       Tuple.Create(chkRating, "Rating"), Tuple.Create(chkMaterial, "Material"),
                       Tuple.Create(chkEspecificacion, "Espec."), Tuple.Create(chkUnidadMedida, "UM"),
                       Tuple.Create(chkUnionCritica, "Crítica"), Tuple.Create(chkTipoConexion, "Conex."),
                       Tuple.Create(chkNumPernos, "Pernos"), Tuple.Create(chkPeso, "Peso"),
                       Tuple.Create(chkTieIn, "Tie-in")}
            If p.Item1 IsNot Nothing AndAlso p.Item1.Checked Then out.Add(p.Item2)
        Next
        Return out
    End Function

    ''' <summary>
    ''' Bulk save for the selected grid rows. It validates the selection and the ticked fields, asks
    ''' for confirmation, snapshots the old values for undo, writes, and then refreshes the grid and
    ''' the editor.
    ''' </summary>
    Private Sub OnGuardarSeleccion(sender As Object, e As EventArgs)
        Dim ids = IdsUnionSeleccionadosGrid()
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Seleccione una o más uniones en el grid.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim camposMod As List(Of String) = CamposMarcadosParaMasivo()
        Dim guardarLoc As Boolean = TieneCamposLocalizacionMarcados()
        ' Element edits belong only to the union loaded in the editor. They are saved only when
        ' that union is among the selected ids and HayCambiosElementos reports pending changes.
        Dim guardarElem As Boolean = _idUnionEditor > 0 AndAlso ids.Contains(_idUnionEditor) AndAlso
                                     HayCambiosElementos()

        If camposMod.Count = 0 AndAlso Not guardarLoc AndAlso Not guardarElem Then
            MessageBox.Show(Me, "Marque al menos un campo (☑) de características o localización.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If Not ConfirmarGuardado(camposMod, guardarLoc, guardarElem, ids.Count) Then Return

        ' Values are read once, after confirmation. Every selected union therefore gets the same
        ' values for the ticked fields.
        Dim valores = LeerValoresEditor()

        ' Stores, per union, the values from before this save, plus the list of fields about to be
        ' overwritten. Undo then restores only those fields.
        Dim undoCarac = New UndoCaracteristicasAccion() With {
            .Campos = New List(Of String)(camposMod),
            .PorUnion = New Dictionary(Of Integer, PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas)()}
        Dim undoElemIdUnion As Integer = 0
        Dim undoElemValores As PorcentajeEndConfigUnionesPersistencia.ValoresElementos = Nothing

        Dim tocarElementos As Boolean = guardarElem

        Try
            If camposMod.Count > 0 Then
                For Each idU In ids
                    ' Snapshots are loaded before any write, so they hold the values as they were
                    ' before this save.
                    Dim snap = PorcentajeEndConfigUnionesPersistencia.CargarSnapshot(_funcionesUi, idU)
                    undoCarac.PorUnion(idU) = ClonarValoresCaracteristicas(snap.Valores)
                Next
            End If
            If tocarElementos Then
                Dim s = PorcentajeEndConfigUnionesPersistencia.CargarSnapshotElementos(_funcionesUi, _idUnionEditor)
                undoElemIdUnion = _idUnionEditor
                undoElemValores = ClonarValoresElementos(s.Valores)
            End If

            If camposMod.Count > 0 Then
                PorcentajeEndConfigUnionesPersistencia.Guardar(_funcionesUi, _auth_id, ids, valores, camposMod)
            End If
            If guardarLoc Then
                ' A failed localization save shows its message. When no characteristic fields were
                ' ticked, the handler ends here, so undo state and the refresh below are skipped.
                ' Otherwise it goes on to elements.
                Dim rLoc = GuardarLocalizacionSeleccion(ids)
                If Not rLoc.Ok Then
                    MessageBox.Show(Me, rLoc.Mensaje, Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    If camposMod.Count = 0 Then Return
                End If
            End If
            If tocarElementos Then
                GuardarElementosFila(_idUnionEditor)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error al guardar: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Any exception ends the handler before the undo fields are replaced, so the earlier
            ' undo state stays in place.
            Return
        End Try

        ' The characteristic undo is replaced only when this save snapshotted characteristics, so
        ' a save of localization alone keeps the earlier one. The element undo is replaced every
        ' time, and is set to 0 and Nothing when elements were not touched.
        If undoCarac.PorUnion.Count > 0 Then _undoCaracteristicas = undoCarac
        _undoElementosIdUnion = undoElemIdUnion
        _undoElementosValores = undoElemValores
        ActualizarEstadoDeshacer()

        ' Keeps the union already loaded in the editor when it was part of the save. Otherwise it
        ' moves to the first saved id.
        Dim idSel As Integer = If(_idUnionEditor > 0 AndAlso ids.Contains(_idUnionEditor), _idUnionEditor, ids(0))
        ActualizarValidacionUi(valores)
        ' The grid is requeried before the union is reselected and loaded into the editor, so both
        ' show the values just written.
        Consultar()
        SeleccionarIdUnion(idSel)
        CargarEditor(idSel)
        ActualizarResumenInferior()
    End Sub

    ''' <summary>
    ''' Single-level undo. Each union is rewritten with its own pre-save values, limited to the
    ''' field list recorded at save time. Element values are restored too, but only together with a
    ''' characteristic undo, because that undo is what enables the action.
    ''' </summary>
    Private Sub OnDeshacerUltimo(sender As Object, e As EventArgs)
        If _undoCaracteristicas Is Nothing OrElse _undoCaracteristicas.PorUnion Is Nothing OrElse
           _undoCaracteristicas.PorUnion.Count = 0 Then
            MessageBox.Show(Me, "No hay ninguna aplicación reciente para deshacer.", Text,
                MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If
        Dim n As Integer = _undoCaracteristicas.PorUnion.Count
        Dim msg = "¿Deshacer la última aplicación en " & n.ToString(Globalization.CultureInfo.InvariantCulture) & " unión(es)?"
        If MessageBox.Show(Me, msg, Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Dim campos = _undoCaracteristicas.Campos
        Dim refrescarId As Integer = 0
        Try
            ' Unions are saved one at a time because each has its own earlier values, unlike the
            ' bulk save where all share one set.
            For Each kv In _undoCaracteristicas.PorUnion
                PorcentajeEndConfigUnionesPersistencia.Guardar(_funcionesUi, _auth_id,
                    New List(Of Integer)({kv.Key}), kv.Value, campos)
                ' Refreshes the first restored union, unless an element restore below replaces it
                ' with the element union.
                If refrescarId = 0 Then refrescarId = kv.Key
            Next
            If _undoElementosIdUnion > 0 AndAlso _undoElementosValores IsNot Nothing Then
                PorcentajeEndConfigUnionesPersistencia.GuardarElementos(_funcionesUi, _auth_id,
                    New List(Of Integer)({_undoElementosIdUnion}), _undoElementosValores, 0)
                refrescarId = _undoElementosIdUnion
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "Error al deshacer: " & ex.Message, Text,
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        ' Undo state is cleared only after every write succeeds. After an exception it is kept and
        ' can be retried.
        LimpiarUndo()
        ' With no union restored, the current grid selection is used. If that gives no positive
        ' id, nothing is reselected after requerying.
        If refrescarId <= 0 Then refrescarId = IdUnionSeleccionadaGrid()
        Consultar()
        If refrescarId > 0 Then
            SeleccionarIdUnion(refrescarId)
            CargarEditor(refrescarId)
        End If
        ActualizarResumenInferior()
    End Sub

    Private Sub LimpiarUndo()
        _undoCaracteristicas = Nothing
        _undoElementosIdUnion = 0
        _undoElementosValores = Nothing
        ActualizarEstadoDeshacer()
    End Sub

    ''' <summary>
    ''' The button follows only the characteristic undo. Element undo on its own does not enable it.
    ''' </summary>
    Private Sub ActualizarEstadoDeshacer()
        If btDeshacer Is Nothing Then Return
        Dim hay As Boolean = (_undoCaracteristicas IsNot Nothing AndAlso
                              _undoCaracteristicas.PorUnion IsNot Nothing AndAlso
                              _undoCaracteristicas.PorUnion.Count > 0)
        btDeshacer.Enabled = hay
    End Sub

    ''' <summary>
    ''' Copies every field into a new instance, so the undo snapshot is a separate object from the
    ''' loaded snapshot. Nothing gives an empty instance.
    ''' </summary>
    Private Shared Function ClonarValoresCaracteristicas(v As PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas) As PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas
        If v Is Nothing Then Return New PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas()
        Return New PorcentajeEndConfigUnionesPersistencia.ValoresCaracteristicas With {
            .TipoUnion = v.TipoUnion,
            .ZonaTrabajo = v.ZonaTrabajo,
            .Diametro = v.Diametro,
            .Schedule = v.Schedule,
            .Rating = v.Rating,
            .Material = v.Material,
            .Especificacion = v.Especificacion,
            .UnidadMedida = v.UnidadMedida,
            .Peso = v.Peso,
            .TieIn = v.TieIn,
            .UnionCritica = v.UnionCritica,
            .TipoConexion = v.TipoConexion,
            .NumPernos = v.NumPernos}
    End Function

    ''' <summary>
    ''' Copies both ends through ClonarExtremo, so the ends are new objects as well. Nothing gives
    ''' an empty instance.
    ''' </summary>
    Private Shared Function ClonarValoresElementos(v As PorcentajeEndConfigUnionesPersistencia.ValoresElementos) As PorcentajeEndConfigUnionesPersistencia.ValoresElementos
        If v Is Nothing Then Return New PorcentajeEndConfigUnionesPersistencia.ValoresElementos()
        Return New PorcentajeEndConfigUnionesPersistencia.ValoresElementos With {
            .Extremo1 = ClonarExtremo(v.Extremo1),
            .Extremo2 = ClonarExtremo(v.Extremo2),
            .MaterialBase = v.MaterialBase}
    End Function

    Private Shared Function ClonarExtremo(e As PorcentajeEndConfigUnionesPersistencia.ExtremoElemento) As PorcentajeEndConfigUnionesPersistencia.ExtremoElemento
        If e Is Nothing Then Return New PorcentajeEndConfigUnionesPersistencia.ExtremoElemento()
        Return New PorcentajeEndConfigUnionesPersistencia.ExtremoElemento With {
            .Elemento = e.Elemento,
            .Diametro = e.Diametro,
            .Rating = e.Rating,
            .Colada = e.Colada,
            .Reduccion = e.Reduccion}
    End Function

    ''' <summary>
    ''' Builds the localization tab as a three-column grid: checkbox at 22 px, label at 70 px and
    ''' combo at 250 px, in fixed 28 px rows. Spool is in row 0, circuit in row 1, and the hint
    ''' label spans all columns in row 2. It also assigns the chkSpool, cboSpool, chkCircuito,
    ''' cboCircuito and lblLocalizacionHint fields that the rest of this file reads.
    ''' </summary>
    Private Function ConstruirTabLocalizacion() As TabPage
        Dim tp As New TabPage("Localización")
        Dim tbl As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .ColumnCount = 3,
            .AutoSize = True,
            .Padding = New Padding(8, 8, 8, 8)}
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 22))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 70))
        tbl.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 250))
        tbl.RowCount = 4
        For i As Integer = 0 To 3
            tbl.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        Next

        chkSpool = New CheckBox() With {.Dock = DockStyle.Fill}
        Dim lblSp As New Label() With {
            .Text = "Spool", .Dock = DockStyle.Fill,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25!)}
        cboSpool = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Tahoma", 8.25!),
            .Width = 250, .Anchor = AnchorStyles.Left,
            .IntegralHeight = False}
        ' Pairs each localization checkbox with its combo, the same pairing that the save reads
        ' through the Checked flags.
        GobernarPorCheck(chkSpool, cboSpool)
        tbl.Controls.Add(chkSpool, 0, 0)
        tbl.Controls.Add(lblSp, 1, 0)
        tbl.Controls.Add(cboSpool, 2, 0)

        chkCircuito = New CheckBox() With {.Dock = DockStyle.Fill}
        Dim lblCirc As New Label() With {
            .Text = "Circuito", .Dock = DockStyle.Fill,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25!)}
        cboCircuito = New ComboBox() With {
            .DropDownStyle = ComboBoxStyle.DropDownList,
            .Font = New Font("Tahoma", 8.25!),
            .Width = 250, .Anchor = AnchorStyles.Left,
            .IntegralHeight = False}
        GobernarPorCheck(chkCircuito, cboCircuito)
        tbl.Controls.Add(chkCircuito, 0, 1)
        tbl.Controls.Add(lblCirc, 1, 1)
        tbl.Controls.Add(cboCircuito, 2, 1)

        lblLocalizacionHint = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 7.5!, FontStyle.Italic),
            .ForeColor = Color.FromArgb(90, 90, 90),
            .Text = "Spool = tramo del ISO · Circuito del asunto (modo SPOOL: requiere spool antes)"}
        tbl.Controls.Add(lblLocalizacionHint, 0, 2)
        tbl.SetColumnSpan(lblLocalizacionHint, 3)

        tp.Controls.Add(tbl)

        ' catálogos vacíos; se rellenan al cargar editor por unión
        EnlazarCombo(cboSpool, New List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat))
        ' Binding now gives both combos a DataSource, which SeleccionarId and SeleccionarCod need
        ' before they will select anything.
        EnlazarCombo(cboCircuito, New List(Of PorcentajeEndConfigUnionesPersistencia.ItemCat))
        Return tp
    End Function

    ''' <summary>
    ''' The circuit catalog depends only on the current asunto. It loads once, only when
    ''' _funcionesUi exists and _asunto is positive. The flag is set before the load, so a load that
    ''' throws is not retried.
    ''' </summary>
    Private Sub AsegurarCatalogoCircuitos()
        If _catalogoCircuitosCargado OrElse _funcionesUi Is Nothing OrElse _asunto <= 0 Then Return
        _catalogoCircuitosCargado = True
        Dim items = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoCircuitosAsunto(_funcionesUi, _asunto)
        EnlazarCombo(cboCircuito, items)
    End Sub

    ''' <summary>
    ''' Loads the localization part of the editor for one union. It makes sure the circuit catalog
    ''' is loaded, rebinds the spool catalog for the union's isometric, selects the stored spool and
    ''' circuit, and updates the hint text with the mode.
    ''' </summary>
    Private Sub CargarEditorLocalizacion(idUnion As Integer)
        AsegurarCatalogoCircuitos()

        Dim idIso As Integer = IdIsometricoSeleccionadoGrid()
        ' When the grid selection gives no isometric, this scans every grid row for the one with
        ' this id_union and takes its id_isometrico. If none is found, idIso stays at zero or
        ' below.
        If idIso <= 0 AndAlso dgv IsNot Nothing AndAlso dgv.Columns.Contains("id_isometrico") Then
            For Each row As DataGridViewRow In dgv.Rows
                If row.IsNewRow OrElse Not dgv.Columns.Contains("id_union") Then Continue For
                Dim v = row.Cells("id_union").Value
                Dim i As Integer
                If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso
                   Integer.TryParse(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), i) AndAlso i = idUnion AndAlso
                   row.Cells("id_isometrico").Value IsNot Nothing AndAlso
                   Not IsDBNull(row.Cells("id_isometrico").Value) Then
                    Integer.TryParse(Convert.ToString(row.Cells("id_isometrico").Value, Globalization.CultureInfo.InvariantCulture), idIso)
                    Exit For
                End If
            Next
        End If

        ' Spool items depend on the isometric, so the catalog is reloaded only when idIso differs
        ' from the last one loaded. Moving between unions of the same isometric keeps the bound
        ' list.
        If idIso <> _idIsoEditorLocalizacion Then
            _idIsoEditorLocalizacion = idIso
            Dim tramos = PorcentajeEndConfigUnionesPersistencia.CargarCatalogoTramosIso(_funcionesUi, idIso)
            EnlazarCombo(cboSpool, tramos)
        End If

        Dim snap = PorcentajeEndConfigUnionesPersistencia.CargarSnapshotLocalizacion(_funcionesUi, _asunto, idUnion)
        SeleccionarId(cboSpool, snap.IdTramo)
        ' Circuit selection priority: an override with an id selects by id, otherwise a non-blank
        ' stored code selects by code, and otherwise the stored id is used, which may be Nothing
        ' and then picks the first item.
        If snap.CircuitoOverride AndAlso snap.IdCircuito.HasValue Then
            SeleccionarId(cboCircuito, snap.IdCircuito)
        ElseIf Not String.IsNullOrWhiteSpace(snap.CodCircuito) Then
            SeleccionarCod(cboCircuito, snap.CodCircuito)
        Else
            SeleccionarId(cboCircuito, snap.IdCircuito)
        End If

        If lblLocalizacionHint IsNot Nothing Then
            ' The mode label comes from CircuitoSpoolAsignacion for the current asunto, and the
            ' override note is added only when the snapshot flags it.
            Dim modo = If(CircuitoSpoolAsignacion.EsModoSpool(_asunto), "SPOOL", "UNION")
            Dim ov = If(snap.CircuitoOverride, " · override circuito", "")
            lblLocalizacionHint.Text =
                "Modo " & modo & ov & " · Spool ISO · Circuito asunto · ☑ + Guardar aplica a filas seleccionadas"
        End If
    End Sub

    ''' <summary>
    ''' Selects the item whose code matches after trimming, ignoring case, so " c-01 " matches
    ''' "C-01". Items that are not ItemCat are skipped, and a null Cod counts as an empty string.
    ''' With no match, the first item is selected. A blank code or an unbound combo goes through
    ''' SeleccionarId with Nothing.
    ''' </summary>
    Private Shared Sub SeleccionarCod(cbo As ComboBox, cod As String)
        If cbo Is Nothing OrElse cbo.DataSource Is Nothing OrElse String.IsNullOrWhiteSpace(cod) Then
            SeleccionarId(cbo, Nothing)
            Return
        End If
        Dim c As String = cod.Trim()
        For i As Integer = 0 To cbo.Items.Count - 1
            Dim it = TryCast(cbo.Items(i), PorcentajeEndConfigUnionesPersistencia.ItemCat)
            If it Is Nothing Then Continue For
            If String.Equals(If(it.Cod, "").Trim(), c, StringComparison.OrdinalIgnoreCase) Then
                cbo.SelectedIndex = i
                Return
            End If
        Next
        If cbo.Items.Count > 0 Then SafeSelectedIndex(cbo, 0)
    End Sub

    ''' <summary>
    ''' Passes the spool and circuit ids, where a placeholder becomes Nothing through IdCombo,
    ''' together with both checkbox states, so the persistence layer knows which of the two values
    ''' to write for each selected union.
    ''' </summary>
    Private Function GuardarLocalizacionSeleccion(ids As System.Collections.Generic.IList(Of Integer)) As PorcentajeEndConfigUnionesPersistencia.ResultadoLocalizacion
        Return PorcentajeEndConfigUnionesPersistencia.GuardarLocalizacion(_funcionesUi, _auth_id, _asunto, ids,
            IdCombo(cboSpool), IdCombo(cboCircuito),
            chkSpool IsNot Nothing AndAlso chkSpool.Checked,
            chkCircuito IsNot Nothing AndAlso chkCircuito.Checked)
    End Function

End Class
