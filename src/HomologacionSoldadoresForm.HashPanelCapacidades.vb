' Implements two panels of the welder qualification form: inline editing of WPS combinations and
' the capacities panel. A WPS combination is a specification, union type, material and process,
' and it can be entered by hand or created from an isometric union. Each save or preview builds a
' stored-procedure CALL string from the selectors and runs it through
' _funciones.Consulta_datatable. The first result row's "ok" column decides success, and "mensaje"
' holds the reason. Shared state links the steps: the _hash*Orig fields hold the combination as
' loaded, and the _capMap* dictionaries map catalog codes to selector ids.
' CargarCatalogosCapacidad must fill those maps before LimpiarFormularioCapacidad selects defaults
' through them.
Imports System.Globalization

Partial Public Class HomologacionSoldadoresForm
    Inherits Form

    ''' <summary>
    ''' Saves the selected combination to the WPS chosen in the catalog. When _hashProcesoOrig is
    ''' Nothing, nothing was loaded for editing and the save is an INSERT. Otherwise the current
    ''' keys are compared with the loaded ones, and the outcome picks between UPDATE and INSERT.
    ''' </summary>
    Private Sub HashGuardarInline()
        Dim idWps As Integer = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then
            MessageBox.Show("Seleccione un WPS.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If selHashProceso.Seleccion Is Nothing Then
            MessageBox.Show("Seleccione un proceso.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        ' The process is normalized before it is sent and before it is compared with the original
        ' key, so the comparison and the CALL use the same form.
        Dim proc As String = NormalizarProcesoHomolog(selHashProceso.Seleccion.Cod)
        ' A missing optional selection becomes the text NULL, which goes straight into the CALL as
        ' a SQL literal. ClavesHashDistintas renders the originals the same way, so an empty
        ' selection matches an original that was also empty.
        Dim idEspec As String = If(selHashEspec.Seleccion Is Nothing, "NULL", selHashEspec.Seleccion.Id.ToString())
        Dim idTipo As String = If(selHashTipo.Seleccion Is Nothing, "NULL", selHashTipo.Seleccion.Id.ToString())
        Dim idMat As String = If(selHashMaterial.Seleccion Is Nothing, "NULL", selHashMaterial.Seleccion.Id.ToString())
        Dim qSp As String
        Dim bajaOrig As Boolean = False
        If _hashProcesoOrig Is Nothing Then
            ' The sixth argument is left NULL here. CrearDesdeUnionInline puts a note in that
            ' slot, and the last argument names the mode the procedure runs in.
            qSp = "CALL sp_homolog_wps_hash_upsert(" & idWps & ", " & idEspec & ", " & idTipo & ", " & idMat & ", '" & proc.Replace("'", "''") & "', NULL, " & _authId & ", 'INSERT')"
        Else
            ' If all four keys match the loaded ones, the row keeps its identity and UPDATE is
            ' sent.
            If Not ClavesHashDistintas(idEspec, idTipo, idMat, proc) Then
                qSp = "CALL sp_homolog_wps_hash_upsert(" & idWps & ", " & idEspec & ", " & idTipo & ", " & idMat & ", '" & proc.Replace("'", "''") & "', NULL, " & _authId & ", 'UPDATE')"
            Else
                ' A changed key means a different combination. The old one is dropped first and
                ' the new one inserted, rather than the key being rewritten. The drop runs only
                ' after the insert succeeds and its result is not checked.
                bajaOrig = True
                qSp = "CALL sp_homolog_wps_hash_upsert(" & idWps & ", " & idEspec & ", " & idTipo & ", " & idMat & ", '" & proc.Replace("'", "''") & "', NULL, " & _authId & ", 'INSERT')"
            End If
        End If
        Dim dt As DataTable = _funciones.Consulta_datatable(qSp)
        ' Success needs a table with at least one row and ok = 1. A missing table or an empty
        ' result goes to the error branch.
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Convert.ToInt32(dt.Rows(0)("ok")) = 1 Then
            If bajaOrig Then BajaHashActualSilencioso(idWps)
            ' The refresh runs after the optional drop, so the grid shows both the new and the
            ' removed combination in one reload.
            RefrescarCatalogoWps()
            If lblPieWpsCat IsNot Nothing Then lblPieWpsCat.Text = "Combinación guardada."
        Else
            ' When the procedure returned a row, its "mensaje" text is shown. With no row there is
            ' nothing to read, so a generic "Error" is shown instead.
            MessageBox.Show(If(dt Is Nothing OrElse dt.Rows.Count = 0, "Error", Convert.ToString(dt.Rows(0)("mensaje"))), Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Renders a nullable integer as a SQL literal, using invariant culture so the text does not
    ''' depend on the user's locale. For example, 12 becomes "12" and Nothing becomes "NULL".
    ''' </summary>
    Private Function SqlIntOpt(ByVal n As Integer?) As String
        If Not n.HasValue Then Return "NULL"
        Return n.Value.ToString(CultureInfo.InvariantCulture)
    End Function

    Private Function ClavesHashDistintas(ByVal idEspec As String, ByVal idTipo As String, ByVal idMat As String, ByVal proc As String) As Boolean
        Dim origE As String = If(_hashIdEspecOrig.HasValue, _hashIdEspecOrig.Value.ToString(), "NULL")
        Dim origT As String = If(_hashIdTipoOrig.HasValue, _hashIdTipoOrig.Value.ToString(), "NULL")
        Dim origM As String = If(_hashIdMatOrig.HasValue, _hashIdMatOrig.Value.ToString(), "NULL")
        Return (origE <> idEspec OrElse origT <> idTipo OrElse origM <> idMat OrElse Not String.Equals(_hashProcesoOrig, proc, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Drops the originally loaded combination from the given WPS. The result table is discarded
    ''' and no message is shown. With no original loaded there is nothing to drop, and it returns at
    ''' once.
    ''' </summary>
    Private Sub BajaHashActualSilencioso(ByVal idWps As Integer)
        If _hashProcesoOrig Is Nothing Then Exit Sub
        ' SqlIntOpt gives the original ids the same NULL rendering the insert used, so the
        ' procedure receives the exact key that was loaded.
        Dim qBaja As String = "CALL sp_homolog_wps_hash_baja(" & idWps.ToString() & ", " & SqlIntOpt(_hashIdEspecOrig) & ", " & SqlIntOpt(_hashIdTipoOrig) & ", " & SqlIntOpt(_hashIdMatOrig) & ", '" & _hashProcesoOrig.Replace("'", "''") & "', " & _authId & ")"
        _funciones.Consulta_datatable(qBaja)
    End Sub

    ''' <summary>
    ''' Discards inline edits. If the grid has a current row, the selectors are reloaded from it;
    ''' otherwise the editor is reset to a new entry.
    ''' </summary>
    Private Sub HashCancelarInline()
        If dgvHashWps IsNot Nothing AndAlso dgvHashWps.CurrentRow IsNot Nothing Then
            CargarHashEnSelectores(dgvHashWps.CurrentRow)
        Else
            HashNuevaInline()
        End If
    End Sub

    ''' <summary>
    ''' Handler for a change of isometric selection. It reloads that isometric's unions and then
    ''' refreshes the preview. With no isometric selected, the union list is emptied.
    ''' </summary>
    Private Sub IsoHashSeleccionCambiada(sender As Object, e As EventArgs)
        ' _cargandoUnionesHash is true only while this method reloads the union list. During that
        ' window, any call that reaches this handler returns without doing anything.
        If _cargandoUnionesHash Then Exit Sub
        If selIsoHash Is Nothing OrElse selIsoHash.Seleccion Is Nothing Then
            selUnionHash.Cargar(New List(Of String)())
            Exit Sub
        End If
        Dim idIso As Integer = selIsoHash.Seleccion.Id
        ' Lists only unions without a deletion date and orders them by the letter part of the
        ' code, then by the digits cast to a number. So "W2" sorts before "W10", which plain text
        ' ordering would reverse.
        Dim qUniones As String = "SELECT u.id_union AS id, u.cod_union AS cod FROM gstpr_wm_uniones u WHERE u.f_eliminar IS NULL AND u.id_isometrico = " & idIso.ToString() & " ORDER BY REGEXP_REPLACE(u.cod_union, '[0-9]', ''), CAST(REGEXP_REPLACE(u.cod_union, '[^0-9]', '') AS UNSIGNED)"
        _cargandoUnionesHash = True
        Try
            selUnionHash.Cargar(_funciones.consulta_lista_string(qUniones))
            selUnionHash.LimpiarSeleccion()
        Finally
            ' Cleared in Finally so that a failed query does not leave the guard set and block
            ' every later reload.
            _cargandoUnionesHash = False
        End Try
        ' The union selection was just cleared, so this call resets the preview label to its
        ' prompt.
        ActualizarPreviewDesdeUnion()
    End Sub

    ''' <summary>
    ''' The optional parameters let this method serve as an event handler and also be called
    ''' directly. The label is muted when there is no data, orange for a warning and green when the
    ''' union can be created. The checks run in order: the procedure's ok flag, then the union's
    ''' status in the current WPS, then the procedure's ya_existe flag.
    ''' </summary>
    Private Sub ActualizarPreviewDesdeUnion(Optional sender As Object = Nothing, Optional e As EventArgs = Nothing)
        If lblPreviewDesdeUnion Is Nothing Then Exit Sub
        If selUnionHash Is Nothing OrElse selUnionHash.Seleccion Is Nothing Then
            lblPreviewDesdeUnion.ForeColor = SolvirelUi.TextoMuted
            lblPreviewDesdeUnion.Text = "Seleccione isométrico y unión."
            Exit Sub
        End If
        Dim idUnion As Integer = selUnionHash.Seleccion.Id
        Dim proc As String = NormalizarProcesoHomolog(Convert.ToString(cboProcDesdeUnion.SelectedItem))
        Dim qPreview As String = "CALL sp_homolog_wps_hash_preview_union(" & idUnion & ", '" & proc.Replace("'", "''") & "')"
        Dim dt As DataTable = _funciones.Consulta_datatable(qPreview)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            lblPreviewDesdeUnion.ForeColor = SolvirelUi.TextoMuted
            lblPreviewDesdeUnion.Text = "Sin preview."
            Exit Sub
        End If
        Dim r As DataRow = dt.Rows(0)
        If Convert.ToInt32(r("ok")) <> 1 Then
            lblPreviewDesdeUnion.ForeColor = Color.DarkOrange
            lblPreviewDesdeUnion.Text = Convert.ToString(r("mensaje"))
            Exit Sub
        End If
        ' The summary has the form "<specification> · <union type> · <material>" and starts every
        ' warning or OK message below.
        Dim resumen As String = String.Format(CultureInfo.InvariantCulture, "{0} · {1} · {2}", r("cod_especificacion"), r("tipo_union"), r("material"))
        Dim idWpsPrev As Integer = ObtenerIdWpsCatalogo()
        Dim idEspecPrev As Integer? = Nothing
        Dim idTipoPrev As Integer? = Nothing
        Dim idMatPrev As Integer? = Nothing
        ' A DBNull column leaves its key as Nothing, so the WPS status lookup receives a missing
        ' value rather than zero.
        If r("id_especificacion") IsNot DBNull.Value Then idEspecPrev = Convert.ToInt32(r("id_especificacion"))
        If r("id_tipo_union") IsNot DBNull.Value Then idTipoPrev = Convert.ToInt32(r("id_tipo_union"))
        If r("id_materiales") IsNot DBNull.Value Then idMatPrev = Convert.ToInt32(r("id_materiales"))
        ' The WPS-specific status is checked only when a WPS is selected, and an ACTIVA or BAJA
        ' result ends the method before ya_existe is read. Any other status falls through to the
        ' procedure's own check.
        If idWpsPrev > 0 Then
            Dim estWps As String = ConsultarEstadoHashEnWps(idWpsPrev, proc, idEspecPrev, idTipoPrev, idMatPrev)
            If estWps = "ACTIVA" Then
                lblPreviewDesdeUnion.ForeColor = Color.DarkOrange
                lblPreviewDesdeUnion.Text = resumen & " · Ya existe en este WPS (no se puede crear otra igual)."
                Exit Sub
            ElseIf estWps = "BAJA" Then
                lblPreviewDesdeUnion.ForeColor = Color.DarkOrange
                lblPreviewDesdeUnion.Text = resumen & " · Estuvo en este WPS (baja); Crear la reactivará."
                Exit Sub
            End If
        End If
        ' A ya_existe of 1 shows the procedure's message after the summary instead of the OK text.
        If Convert.ToInt32(r("ya_existe")) = 1 Then
            lblPreviewDesdeUnion.ForeColor = Color.DarkOrange
            lblPreviewDesdeUnion.Text = resumen & " · " & Convert.ToString(r("mensaje"))
        Else
            lblPreviewDesdeUnion.ForeColor = Color.DarkGreen
            lblPreviewDesdeUnion.Text = resumen & " · OK. Lista para crear en este WPS."
        End If
    End Sub

    ''' <summary>
    ''' Creates a combination in the selected WPS from a union's data. It runs the preview procedure
    ''' again instead of reading the label, so the specification, type and material ids come
    ''' straight from the server. The ACTIVA and BAJA status check is not made here; the upsert
    ''' result alone decides success.
    ''' </summary>
    Private Sub CrearDesdeUnionInline()
        Dim idWps As Integer = ObtenerIdWpsCatalogo()
        If idWps <= 0 Then
            MessageBox.Show("Seleccione un WPS.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        If selUnionHash Is Nothing OrElse selUnionHash.Seleccion Is Nothing Then
            MessageBox.Show("Seleccione una unión.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim idUnion As Integer = selUnionHash.Seleccion.Id
        Dim proc As String = NormalizarProcesoHomolog(Convert.ToString(cboProcDesdeUnion.SelectedItem))
        Dim dtPrev As DataTable = _funciones.Consulta_datatable("CALL sp_homolog_wps_hash_preview_union(" & idUnion & ", '" & proc.Replace("'", "''") & "')")
        ' Any preview that is missing, empty or not ok stops the method with one generic message;
        ' the procedure's own text is not shown.
        If dtPrev Is Nothing OrElse dtPrev.Rows.Count = 0 OrElse Convert.ToInt32(dtPrev.Rows(0)("ok")) <> 1 Then
            MessageBox.Show("No se pudo leer la unión.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        End If
        Dim r As DataRow = dtPrev.Rows(0)
        ' The sixth argument records "UI union <id>" as a note. The keys pass through
        ' SqlIntNullableObj, so DBNull columns become NULL literals.
        Dim qUpsert As String = "CALL sp_homolog_wps_hash_upsert(" & idWps & ", " & SqlIntNullableObj(r("id_especificacion")) & ", " & SqlIntNullableObj(r("id_tipo_union")) & ", " & SqlIntNullableObj(r("id_materiales")) & ", '" & proc.Replace("'", "''") & "', 'UI union " & idUnion & "', " & _authId & ", 'INSERT')"
        Dim dt As DataTable = _funciones.Consulta_datatable(qUpsert)
        If dt IsNot Nothing AndAlso dt.Rows.Count > 0 AndAlso Convert.ToInt32(dt.Rows(0)("ok")) = 1 Then
            RefrescarCatalogoWps()
            ' The confirmation names the union by its code, read from the selector that is still
            ' selected.
            If lblPieWpsCat IsNot Nothing Then lblPieWpsCat.Text = "Combinación creada desde unión " & selUnionHash.Seleccion.Cod & "."
        Else
            MessageBox.Show(If(dt Is Nothing OrElse dt.Rows.Count = 0, "Error", Convert.ToString(dt.Rows(0)("mensaje"))), Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' Maps Nothing or DBNull to "NULL". Any other value goes through Convert.ToInt32, which throws
    ''' for text that is not numeric.
    ''' </summary>
    Private Function SqlIntNullableObj(ByVal v As Object) As String
        If v Is Nothing OrElse v Is DBNull.Value Then Return "NULL"
        Return Convert.ToInt32(v).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Resets the from-union editor by clearing the isometric selection, emptying the union list
    ''' and restoring the prompt text.
    ''' </summary>
    Private Sub CancelarDesdeUnionInline()
        selIsoHash.LimpiarSeleccion()
        selUnionHash.Cargar(New List(Of String)())
        lblPreviewDesdeUnion.Text = "Seleccione isométrico y unión."
    End Sub

    ''' <summary>
    ''' Builds the capacities group box with the grid taking 60 percent of the height above and the
    ''' editor 40 percent below.
    ''' </summary>
    Private Function CrearPanelCapacidades() As Control
        ' Igual idea que el listado: lista arriba, formulario debajo; datos en grilla + editor inline.
        Dim gbCapacidades As GroupBox = CrearGroupBoxSolvirel("gb_capacidades", "3) Capacidades de esta homologación")

        Dim mainSplit As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Padding = New Padding(4)
        }
        mainSplit.RowStyles.Add(New RowStyle(SizeType.Percent, 60))
        mainSplit.RowStyles.Add(New RowStyle(SizeType.Percent, 40))

        dgvCapacidades = CrearDgv()
        ' Row changes in the grid go to CapacidadSelectionChanged, which is wired here so that it
        ' is attached before any data is loaded.
        AddHandler dgvCapacidades.SelectionChanged, AddressOf CapacidadSelectionChanged

        Dim gbCapLista As GroupBox = CrearGroupBoxSolvirel("gb_cap_lista", "Capacidades")
        gbCapLista.Padding = New Padding(4)
        gbCapLista.Controls.Add(dgvCapacidades)
        mainSplit.Controls.Add(gbCapLista, 0, 0)

        Dim gbCapForm As GroupBox = CrearGroupBoxSolvirel("gb_cap_datos", "Datos de la capacidad")
        gbCapForm.Padding = New Padding(4)
        gbCapForm.Controls.Add(CrearFormularioCapacidad())
        mainSplit.Controls.Add(gbCapForm, 0, 1)

        gbCapacidades.Controls.Add(mainSplit)

        CargarCatalogosCapacidad()
        LimpiarFormularioCapacidad()

        Return gbCapacidades
    End Function

    ''' <summary>
    ''' Lays out the editor in three equal columns: two columns of stacked selectors and one column
    ''' of text fields and buttons. The widths 33.34 + 33.33 + 33.33 add up to 100 percent.
    ''' </summary>
    Private Function CrearFormularioCapacidad() As Control
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Padding = New Padding(2)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.34F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 33.33F))

        selCapProceso = New SelectorLista("Proceso", "SMAW / GTAW / Ambos…", "procesos", False, 0, True, True)
        selCapTipoAporte = New SelectorLista("Tipo aporte", "Escriba tipo de aporte…", "aportes", False, 0, True, True)
        selCapOrigen = New SelectorLista("Origen", "MANUAL / PLANTILLA…", "orígenes", False, 0, True, True)
        selCapTipoLimite = New SelectorLista("Lím. espesor", "SIN_LIMITE / RANGO…", "límites", False, 0, True, True)

        tlp.Controls.Add(CrearColumnaCapacidadSelectores(selCapProceso, selCapOrigen), 0, 0)
        tlp.Controls.Add(CrearColumnaCapacidadSelectores(selCapTipoAporte, selCapTipoLimite), 1, 0)
        tlp.Controls.Add(CrearColumnaCapacidadResto(), 2, 0)

        Return tlp
    End Function

    ''' <summary>
    ''' Stacks two selectors at half height each. The 3-pixel margins facing each other leave a
    ''' 6-pixel gap between them.
    ''' </summary>
    Private Function CrearColumnaCapacidadSelectores(ByVal selArriba As SelectorLista, ByVal selAbajo As SelectorLista) As Control
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(2, 0, 2, 0),
            .Padding = New Padding(0)
        }
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 50F))
        selArriba.Contenedor.Dock = DockStyle.Fill
        selArriba.Contenedor.Margin = New Padding(0, 0, 0, 3)
        selAbajo.Contenedor.Dock = DockStyle.Fill
        selAbajo.Contenedor.Margin = New Padding(0, 3, 0, 0)
        tlp.Controls.Add(selArriba.Contenedor, 0, 0)
        tlp.Controls.Add(selAbajo.Contenedor, 0, 1)
        Return tlp
    End Function

    Private Function CrearColumnaCapacidadResto() As Control
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Margin = New Padding(2, 0, 0, 0),
            .Padding = New Padding(2)
        }
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))

        txtCapPNumber = CrearTxt("txtCapPNumber")
        txtCapFNumber = CrearTxt("txtCapFNumber")
        txtCapEspMin = CrearTxt("txtCapEspMin")
        txtCapEspMax = CrearTxt("txtCapEspMax")
        txtCapEspExacto = CrearTxt("txtCapEspExacto")
        txtCapComentario = CrearTxt("txtCapComentario")
        chkCapActiva = CrearChk("Activa", 1)

        tlp.Controls.Add(CrearFilaCamposCapacidad(CrearLabelAsistente("P-Number"), txtCapPNumber, CrearLabelAsistente("F-Number"), txtCapFNumber), 0, 0)
        tlp.Controls.Add(CrearFilaCamposCapacidad(CrearLabelAsistente("Esp.min"), txtCapEspMin, CrearLabelAsistente("Esp.max"), txtCapEspMax), 0, 1)

        ' The exact thickness shares its row with the Activa checkbox: a fixed 72-pixel label,
        ' then 55 and 45 percent of the remaining width.
        Dim tlpExacto As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 3,
            .RowCount = 1,
            .Margin = New Padding(0)
        }
        tlpExacto.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))
        tlpExacto.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 55))
        tlpExacto.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 45))
        tlpExacto.Controls.Add(CrearLabelAsistente("Esp.exacto"), 0, 0)
        tlpExacto.Controls.Add(txtCapEspExacto, 1, 0)
        tlpExacto.Controls.Add(chkCapActiva, 2, 0)
        tlp.Controls.Add(tlpExacto, 0, 2)

        Dim tlpComentario As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Margin = New Padding(0)
        }
        ' The 72-pixel label column matches the other rows, so all field labels line up
        ' vertically.
        tlpComentario.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))
        tlpComentario.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
        tlpComentario.Controls.Add(CrearLabelAsistente("Comentario"), 0, 0)
        tlpComentario.Controls.Add(txtCapComentario, 1, 0)
        tlp.Controls.Add(tlpComentario, 0, 3)

        tlp.Controls.Add(New Panel() With {.Dock = DockStyle.Fill}, 0, 4)

        Dim flFooter As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .FlowDirection = FlowDirection.LeftToRight,
            .WrapContents = True,
            .Padding = New Padding(0)
        }
        btnCapNuevaInline = CrearBtn("Nueva")
        btnCapGuardarInline = CrearBtn("Guardar")
        btnCapCancelarInline = CrearBtn("Cancelar")
        btnCapBajaInline = CrearBtn("Baja")
        SolvirelUi.EstiloBotonSecundarioCompacto(btnCapNuevaInline)
        SolvirelUi.EstiloBotonPrimarioCompacto(btnCapGuardarInline)
        SolvirelUi.EstiloBotonSecundarioCompacto(btnCapCancelarInline)
        SolvirelUi.EstiloBotonSecundarioCompacto(btnCapBajaInline)

        ' The lambdas discard the click's sender and arguments, since each action reads only the
        ' form's own state.
        AddHandler btnCapNuevaInline.Click, Sub() CapacidadNuevaInline()
        AddHandler btnCapGuardarInline.Click, Sub() CapacidadGuardarInline()
        AddHandler btnCapCancelarInline.Click, Sub() CapacidadCancelarInline()
        AddHandler btnCapBajaInline.Click, Sub() BajaCapacidadManual()

        For Each b As Button In {btnCapNuevaInline, btnCapGuardarInline, btnCapCancelarInline, btnCapBajaInline}
            b.AutoSize = True
            b.Margin = New Padding(0, 2, 6, 2)
            flFooter.Controls.Add(b)
        Next

        tlp.Controls.Add(flFooter, 0, 5)

        Return tlp
    End Function

    ''' <summary>
    ''' Builds a row of two label and control pairs. The labels are fixed at 72 pixels and the
    ''' controls split the remaining width equally.
    ''' </summary>
    Private Function CrearFilaCamposCapacidad(ByVal lbl1 As Label, ByVal ctrl1 As Control, ByVal lbl2 As Label, ByVal ctrl2 As Control) As TableLayoutPanel
        Dim tlp As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 4,
            .RowCount = 1,
            .Margin = New Padding(0)
        }
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50))
        tlp.Controls.Add(lbl1, 0, 0)
        tlp.Controls.Add(ctrl1, 1, 0)
        tlp.Controls.Add(lbl2, 2, 0)
        tlp.Controls.Add(ctrl2, 3, 0)
        Return tlp
    End Function

    ''' <summary>
    ''' One procedure call returns every catalog in a single table, which is split by its "tipo"
    ''' column. The loaded flag is set only at the end, so a null result leaves it False and the
    ''' next call tries again.
    ''' </summary>
    Private Sub CargarCatalogosCapacidad()
        If _capCatalogosCargados Then Exit Sub
        Dim dt As DataTable = _funciones.Consulta_datatable("CALL sp_homolog_catalogos()")
        If dt Is Nothing Then Exit Sub

        CargarSelectorCapacidad(selCapProceso, _capMapProceso, dt, "PROCESO")
        CargarSelectorCapacidad(selCapTipoAporte, _capMapTipoAporte, dt, "APORTE")
        CargarSelectorCapacidad(selCapOrigen, _capMapOrigen, dt, "ORIGEN")
        CargarSelectorCapacidad(selCapTipoLimite, _capMapTipoLimite, dt, "LIMITE")

        _capCatalogosCargados = True
    End Sub

    ''' <summary>
    ''' Selector ids are not database ids. They are a sequence starting at 1 in "orden" order, and
    ''' mapa records code to sequence so that other code can select by code. Blank codes are skipped
    ''' without using up a number. Example: "SMAW", blank, "GTAW" gives SMAW = 1 and GTAW = 2. A
    ''' repeated code appears twice in the list, but mapa keeps the later number.
    ''' </summary>
    Private Sub CargarSelectorCapacidad(ByVal sel As SelectorLista, ByVal mapa As Dictionary(Of String, Integer), ByVal dt As DataTable, ByVal tipo As String)
        If sel Is Nothing OrElse mapa Is Nothing Then Exit Sub
        Dim items As New List(Of SelectorLista.Item)()

        mapa.Clear()
        Dim seq As Integer = 1
        ' Single quotes in tipo are doubled for the DataTable filter expression, not for SQL.
        Dim rows() As DataRow = dt.Select("tipo = '" & tipo.Replace("'", "''") & "'", "orden ASC")
        For Each rw As DataRow In rows
            Dim cod As String = Convert.ToString(rw("codigo"))
            If String.IsNullOrWhiteSpace(cod) Then Continue For
            items.Add(New SelectorLista.Item(seq, cod))
            mapa(cod) = seq
            seq += 1
        Next
        sel.Cargar(items)
    End Sub

    ''' <summary>
    ''' Selects the item whose code matches the trimmed input. Keys are stored exactly as read, and
    ''' the lookup is case-sensitive. A blank or unknown code clears the selection instead of
    ''' leaving the previous one.
    ''' </summary>
    Private Sub SeleccionarSelectorCapacidad(ByVal sel As SelectorLista, ByVal mapa As Dictionary(Of String, Integer), ByVal codigo As String)
        If sel Is Nothing Then Exit Sub
        Dim idSel As Integer
        If Not String.IsNullOrWhiteSpace(codigo) AndAlso mapa IsNot Nothing AndAlso mapa.TryGetValue(codigo.Trim(), idSel) Then
            sel.SeleccionarPorId(idSel)
        Else
            sel.LimpiarSeleccion()
        End If
    End Sub

    ''' <summary>
    ''' Selects the smallest id, which is the first catalog row by "orden". An empty or missing map
    ''' clears the selection.
    ''' </summary>
    Private Sub SeleccionarPrimerSelectorCapacidad(ByVal sel As SelectorLista, ByVal mapa As Dictionary(Of String, Integer))
        If sel Is Nothing Then Exit Sub
        If mapa Is Nothing OrElse mapa.Count = 0 Then
            sel.LimpiarSeleccion()
            Exit Sub
        End If
        Dim idMin As Integer = Integer.MaxValue
        For Each kvp As KeyValuePair(Of String, Integer) In mapa
            If kvp.Value < idMin Then idMin = kvp.Value
        Next
        sel.SeleccionarPorId(idMin)
    End Sub

    ''' <summary>
    ''' Gives the reverse mapping from selector to code, returning the trimmed code or an empty
    ''' string when nothing is selected.
    ''' </summary>
    Private Function CodigoSelectorCapacidad(ByVal sel As SelectorLista) As String
        If sel Is Nothing OrElse sel.Seleccion Is Nothing Then Return ""
        Return If(sel.Seleccion.Cod, "").Trim()
    End Function

    ''' <summary>
    ''' Puts the editor into new-capacity state: no record id, first process and first filler type,
    ''' MANUAL origin and SIN_LIMITE limit. Either of the last two clears if that code is not in the
    ''' catalog. _capSyncEnCurso stays raised while the fields are set from code and is lowered in
    ''' Finally, even if a step throws.
    ''' </summary>
    Private Sub LimpiarFormularioCapacidad()
        _capSyncEnCurso = True
        Try
            _capIdEditando = 0
            SeleccionarPrimerSelectorCapacidad(selCapProceso, _capMapProceso)
            SeleccionarPrimerSelectorCapacidad(selCapTipoAporte, _capMapTipoAporte)
            SeleccionarSelectorCapacidad(selCapOrigen, _capMapOrigen, "MANUAL")
            SeleccionarSelectorCapacidad(selCapTipoLimite, _capMapTipoLimite, "SIN_LIMITE")
            If txtCapPNumber IsNot Nothing Then txtCapPNumber.Text = ""
            If txtCapFNumber IsNot Nothing Then txtCapFNumber.Text = ""
            If txtCapEspMin IsNot Nothing Then txtCapEspMin.Text = ""
            If txtCapEspMax IsNot Nothing Then txtCapEspMax.Text = ""
            If txtCapEspExacto IsNot Nothing Then txtCapEspExacto.Text = ""
            If txtCapComentario IsNot Nothing Then txtCapComentario.Text = ""
            If chkCapActiva IsNot Nothing Then chkCapActiva.Checked = True
        Finally
            _capSyncEnCurso = False
        End Try
    End Sub

End Class
