' Lets the user pick the import file type and an already imported file, checks that choice against
' each TXT/CSV file's header, and lazily builds the extra buttons, labels and client-control zone
' of the import summary form. The type combo feeds _imp.CodTipoFicheroImportacion through
' AplicarTipoFicheroImportacionDesdeUi. ActualizarTextosBotonesFase1PorTipo reads that property
' back, so it must run after the type has been applied. Each Configurar method creates its
' controls only when the field is still Nothing, so calling it again adds no duplicates. The
' diff-review button routes to one of three review dialogs depending on _imp flags and _planes,
' and updates _res and _revisionPreDmlCompletada when the pre-DML review is accepted.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Collections.Generic

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    ' Plan de importación en memoria (plan_importacion_fila).
    ' Se usa para mostrar contadores por tabla destino en el resumen.
    ' Indica si el usuario ya completó la revisión de conflictos y decisiones
    ' relacionadas con los DML antes de ejecutar el INSERT/UPDATE/DELETE.

    Private Sub btnSeleccionarFicheroImportacion_Click(sender As Object, e As EventArgs) Handles btnSeleccionarFicheroImportacion.Click
        ' Opens a modal picker over the imported files of the current matter and, on acceptance,
        ' passes the chosen id_fichero to the main file combo. Without an importer nothing
        ' happens.
        If _imp Is Nothing Then Return

        ' Any failure while listing files, building the dialog or converting the selected id ends
        ' in a warning box instead of escaping the click handler.
        Try
            ' A null or empty table stops here with an information message, before any dialog is
            ' built.
            Dim t = _imp.ListarFicherosImportacionAsunto(False, Nothing)
            If t Is Nothing OrElse t.Rows.Count = 0 Then
                MostrarMensajePrimerPlano("No hay ficheros importados para este asunto.", "LorneRel — fichero importación", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
                Return
            End If

            ' The dialog is built entirely in code and disposed at End Using, so the grid and its
            ' selection can still be read after ShowDialog returns.
            Using dlg As New Form()
                dlg.Text = "Seleccionar fichero importado (fase 1)"
                dlg.StartPosition = FormStartPosition.CenterParent
                dlg.Width = 980
                dlg.Height = 620
                dlg.MinimumSize = New Size(760, 420)

                ' Three stacked rows: a fixed 74 px filter strip, a grid that takes all remaining
                ' height, and a fixed 44 px button strip.
                Dim root As New TableLayoutPanel() With {
                    .Dock = DockStyle.Fill,
                    .ColumnCount = 1,
                    .RowCount = 3
                }
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 74))
                root.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
                root.RowStyles.Add(New RowStyle(SizeType.Absolute, 44))
                Dim filtersPanel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .WrapContents = True, .AutoScroll = True, .Padding = New Padding(8, 8, 8, 0)}
                Dim lblFiltro As New Label() With {.AutoSize = True, .Text = "Nombre contiene:", .Padding = New Padding(0, 6, 0, 0)}
                Dim txtFiltro As New TextBox() With {.Width = 260}
                Dim lblFiltroTipo As New Label() With {.AutoSize = True, .Text = "Tipo:", .Padding = New Padding(12, 6, 0, 0)}
                Dim cboFiltroTipo As New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
                cboFiltroTipo.Items.Add("(Todos)")
                cboFiltroTipo.Items.Add("WDUMP")
                cboFiltroTipo.Items.Add("SDUMP")
                If _imp IsNot Nothing AndAlso _imp.EsAsuntoPilotoFjdump() Then
                    cboFiltroTipo.Items.Add("FJDUMP")
                End If
                cboFiltroTipo.SelectedIndex = 0
                filtersPanel.Controls.Add(lblFiltro)
                filtersPanel.Controls.Add(txtFiltro)
                filtersPanel.Controls.Add(lblFiltroTipo)
                filtersPanel.Controls.Add(cboFiltroTipo)

                Dim grid As New DataGridView() With {
                    .Dock = DockStyle.Fill,
                    .ReadOnly = True,
                    .AutoGenerateColumns = True,
                    .AllowUserToAddRows = False,
                    .AllowUserToDeleteRows = False,
                    .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
                    .RowHeadersVisible = False,
                    .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                }

                ' A DataView over the returned table lets sorting and RowFilter change only what
                ' is shown, not the table itself. Sorting by id_fichero descending lists the
                ' highest id first.
                Dim dv As New DataView(t)
                dv.Sort = "id_fichero DESC"
                grid.DataSource = dv

                If grid.Columns.Contains("fichero") Then
                    grid.Columns("fichero").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                    grid.Columns("fichero").MinimumWidth = 280
                End If

                ' Rebuilds the whole filter expression on every change. Single quotes are doubled
                ' for the DataView expression syntax, and LIKE wildcards are then escaped by
                ' Funciones.EscaparComodinesLike. For example, typing O'Neil gives fichero LIKE
                ' '%O''Neil%', assuming the text holds no wildcard characters.
                Dim aplicarFiltro As Action = Sub()
                                                  Dim f = If(txtFiltro.Text, "").Replace("'", "''").Trim()
                                                  Dim parts As New List(Of String)()
                                                  If Not String.IsNullOrWhiteSpace(f) Then
                                                      parts.Add("fichero LIKE '%" & Funciones.EscaparComodinesLike(f) & "%'")
                                                  End If
                                                  ' The type clause is added only for a concrete type
                                                  ' and only if the table has
                                                  ' cod_tipo_fichero_importacion. Without that column,
                                                  ' choosing a type leaves the list unfiltered.
                                                  Dim tipoSel = If(cboFiltroTipo.SelectedItem, "").ToString().Trim()
                                                  If Not String.IsNullOrWhiteSpace(tipoSel) AndAlso
                                                     Not tipoSel.Equals("(Todos)", StringComparison.OrdinalIgnoreCase) AndAlso
                                                     t.Columns.Contains("cod_tipo_fichero_importacion") Then
                                                      parts.Add("cod_tipo_fichero_importacion = '" & tipoSel.Replace("'", "''") & "'")
                                                  End If
                                                  ' Clauses are joined with AND, so name and type
                                                  ' filters combine. With neither clause, an empty
                                                  ' RowFilter shows every row.
                                                  dv.RowFilter = If(parts.Count > 0, String.Join(" AND ", parts), "")
                                              End Sub

                ' Both controls call the same action, so each change reapplies both criteria
                ' together.
                AddHandler txtFiltro.TextChanged, Sub() aplicarFiltro()
                AddHandler cboFiltroTipo.SelectedIndexChanged, Sub() aplicarFiltro()

                Dim bottomPanel As New FlowLayoutPanel() With {
                    .Dock = DockStyle.Fill,
                    .FlowDirection = FlowDirection.RightToLeft,
                    .Padding = New Padding(0, 8, 8, 0)
                }
                ' Setting DialogResult on the buttons closes the modal dialog with that result
                ' without click handlers. Because the panel flows right to left, the first button
                ' added (OK) sits at the right edge.
                Dim btnOk As New Button() With {.Text = "Usar seleccionado", .AutoSize = True, .DialogResult = DialogResult.OK}
                Dim btnCancel As New Button() With {.Text = "Cancelar", .AutoSize = True, .DialogResult = DialogResult.Cancel}
                bottomPanel.Controls.Add(btnOk)
                bottomPanel.Controls.Add(btnCancel)

                root.Controls.Add(filtersPanel, 0, 0)
                root.Controls.Add(grid, 0, 1)
                root.Controls.Add(bottomPanel, 0, 2)
                dlg.Controls.Add(root)

                ' A double-click accepts the dialog like OK. RowIndex -1 is the column header row
                ' and is ignored so that header clicks don't close the dialog.
                AddHandler grid.CellDoubleClick, Sub(sender2 As Object, e2 As DataGridViewCellEventArgs)
                                                     If e2.RowIndex < 0 Then Return
                                                     dlg.DialogResult = DialogResult.OK
                                                     dlg.Close()
                                                 End Sub

                ' Cancel, or a filter that leaves no row selected, ends without changing anything.
                ' Only the first selected row is used.
                If dlg.ShowDialog(Me) = DialogResult.OK AndAlso grid.SelectedRows IsNot Nothing AndAlso grid.SelectedRows.Count > 0 Then
                    Dim row = TryCast(grid.SelectedRows(0).DataBoundItem, DataRowView)
                    ' The bound item is a DataRowView because the grid is bound to the DataView.
                    ' The id column is checked before reading, since the table's columns come from
                    ' the importer.
                    If row IsNot Nothing AndAlso row.Row.Table.Columns.Contains("id_fichero") Then
                        ' The id is converted with the invariant culture to Int64, matching the
                        ' Long accepted by SeleccionarFicheroImportacionEnCombo.
                        Dim selId = Convert.ToInt64(row.Row("id_fichero"), Globalization.CultureInfo.InvariantCulture)
                        SeleccionarFicheroImportacionEnCombo(selId)
                    End If
                End If
            End Using

        Catch ex As Exception
            MostrarMensajePrimerPlano("No se pudo abrir el selector de fichero importado: " & ex.Message, "LorneRel — fichero importación", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True for SDUMP or FJDUMP in any letter case and False for anything else, including
    ''' Nothing. Callers use it to restrict those types to the pilot matter.
    ''' </summary>
    Private Shared Function EsTipoFicheroSoloPiloto170380(codTipo As String) As Boolean
        Return String.Equals(codTipo, "SDUMP", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(codTipo, "FJDUMP", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Copies the combo's type into _imp, defaulting to WDUMP when nothing is selected. A
    ''' restricted type outside the SDUMP pilot matter is reported and reverted to WDUMP. The revert
    ''' can raise the combo's SelectedIndexChanged handler, which re-enters here with WDUMP and
    ''' passes straight through. Both SDUMP and FJDUMP are gated by EsAsuntoPilotoSdump here, while
    ''' the picker above uses EsAsuntoPilotoFjdump.
    ''' </summary>
    Private Sub AplicarTipoFicheroImportacionDesdeUi()
        If _imp Is Nothing OrElse cboTipoFicheroImportacion Is Nothing Then Return
        Dim codTipo = If(cboTipoFicheroImportacion.SelectedItem, "WDUMP").ToString()
        If EsTipoFicheroSoloPiloto170380(codTipo) AndAlso Not _imp.EsAsuntoPilotoSdump() Then
            MostrarMensajePrimerPlano(codTipo & " está habilitado solo para el asunto piloto 170380 en esta fase.", "LorneRel — tipo fichero", MessageBoxButtons.OK, MessageBoxIcon.Information, Me)
            cboTipoFicheroImportacion.SelectedItem = "WDUMP"
            codTipo = "WDUMP"
        End If
        _imp.CodTipoFicheroImportacion = codTipo
    End Sub

    ''' <summary>
    ''' Reads the type from _imp rather than from the combo, so it reflects only what
    ''' AplicarTipoFicheroImportacionDesdeUi last stored. A blank value is shown as WDUMP, and any
    ''' other value is upper-cased.
    ''' </summary>
    Private Sub ActualizarTextosBotonesFase1PorTipo()
        If _imp Is Nothing Then Return
        Dim codTipo = If(String.IsNullOrWhiteSpace(_imp.CodTipoFicheroImportacion), "WDUMP", _imp.CodTipoFicheroImportacion.ToUpperInvariant())
        Dim esSdump = String.Equals(codTipo, "SDUMP", StringComparison.OrdinalIgnoreCase)
        Dim esFjdump = String.Equals(codTipo, "FJDUMP", StringComparison.OrdinalIgnoreCase)
        If btnFase1Cargar IsNot Nothing Then
            ' In the fast control-IDs mode the load caption drops "+ preflight". Otherwise it
            ' states that preflight runs as well.
            If _imp.UsarNuevoProcesoControlIdsRapido Then
                btnFase1Cargar.Text = "1. Cargar TXT/CSV (" & codTipo & ") → control IDs"
            Else
                btnFase1Cargar.Text = "1. Cargar TXT/CSV (" & codTipo & ") → control IDs + preflight"
            End If
        End If
        If btnFase1Excel IsNot Nothing Then
            btnFase1Excel.Text = If(esSdump,
                                    "1b. (Opcional) Excel SDUMP",
                                    If(esFjdump, "1b. (Opcional) Excel FJDUMP", "1b. (Opcional) Excel WDUMP"))
        End If
        If lblTipoFicheroImportacion IsNot Nothing Then
            ' A bold label marks any non-WDUMP type. A new Font is created on each call from the
            ' label's current font.
            lblTipoFicheroImportacion.Font = New Font(lblTipoFicheroImportacion.Font, If(esSdump OrElse esFjdump, FontStyle.Bold, FontStyle.Regular))
        End If
    End Sub

    ''' <summary>
    ''' Returns False to abort the phase-1 TXT/CSV load and True to continue. The combo is applied
    ''' first so that codActual matches the UI. An unreadable or empty header, an ambiguous
    ''' inference, a blank detected code or a code equal to the current one all continue without
    ''' asking.
    ''' </summary>
    Private Function ConfirmarTipoFicheroAntesFase1TxtCsv(ruta As String) As Boolean
        If _imp Is Nothing OrElse String.IsNullOrWhiteSpace(ruta) Then Return False

        AplicarTipoFicheroImportacionDesdeUi()
        Dim cabecera() As String = importacion_datos_cliente.LeerCabeceraFicheroImportacion(ruta)
        If cabecera Is Nothing OrElse cabecera.Length = 0 Then Return True

        Dim tipoDetectado = importacion_datos_cliente.InferirTipoFicheroDesdeCabecera(cabecera)
        If tipoDetectado = importacion_datos_cliente.ResultadoInferenciaTipoFicheroImportacion.Ambiguo Then Return True

        Dim codDetectado = importacion_datos_cliente.InferirCodTipoFicheroDesdeCabecera(cabecera)
        Dim codActual = _imp.CodTipoFicheroImportacion
        If String.IsNullOrWhiteSpace(codDetectado) OrElse String.Equals(codDetectado, codActual, StringComparison.OrdinalIgnoreCase) Then Return True
        ' A detected type that is restricted outside its pilot matter aborts the load outright,
        ' rather than offering to switch the combo to a type that would be reverted.
        If EsTipoFicheroSoloPiloto170380(codDetectado) AndAlso Not _imp.EsAsuntoPilotoSdump() Then
            MostrarMensajePrimerPlano("El fichero parece " & codDetectado & ", pero " & codDetectado & " solo está habilitado para el asunto piloto 170380.", "LorneRel — tipo fichero", MessageBoxButtons.OK, MessageBoxIcon.Warning, Me)
            Return False
        End If

        Dim pistas = importacion_datos_cliente.DescribirPistasCabeceraTipoFichero(cabecera)
        Dim mensaje = "El fichero «" & IO.Path.GetFileName(ruta) & "» parece " & codDetectado & " (" & pistas & "), " &
                      "pero el combo está en " & codActual & "." & vbCrLf & vbCrLf &
                      "Sí = cambiar el combo a " & codDetectado & " y continuar" & vbCrLf &
                      "No = continuar con " & codActual & " (puede fallar la validación de cabecera)" & vbCrLf &
                      "Cancelar = no importar"
        ' For example, with the combo on WDUMP and a header detected as SDUMP in the pilot matter:
        ' Yes switches to SDUMP and continues, No continues as WDUMP, and Cancel aborts.
        Dim resp = MostrarMensajePrimerPlano(mensaje, "LorneRel — revisar tipo fichero", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning, Me)
        If resp = DialogResult.Cancel Then Return False
        ' The explicit apply and caption refresh keep _imp and the buttons in line even if the
        ' combo's own handler is suppressed by _sincronizandoSelectorFicheroImportacion. Without a
        ' combo, Yes behaves like No.
        If resp = DialogResult.Yes AndAlso cboTipoFicheroImportacion IsNot Nothing Then
            cboTipoFicheroImportacion.SelectedItem = codDetectado
            AplicarTipoFicheroImportacionDesdeUi()
            ActualizarTextosBotonesFase1PorTipo()
        End If
        Return True
    End Function

    ''' <summary>
    ''' The flag lets code that fills the selector programmatically skip this cascade. The order
    ''' matters: apply the type, refresh the captions, reload the session file combo for the new
    ''' type (0L argument), then re-evaluate the phase buttons.
    ''' </summary>
    Private Sub cboTipoFicheroImportacion_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboTipoFicheroImportacion.SelectedIndexChanged
        If _sincronizandoSelectorFicheroImportacion Then Return
        AplicarTipoFicheroImportacionDesdeUi()
        ActualizarTextosBotonesFase1PorTipo()
        CargarComboFicherosImportacionSesion(0L)
        ActualizarBotonesFases()
    End Sub

    ''' <summary>
    ''' Inicializa el botón de carga Excel (paso 1b).
    ''' </summary>
    Private Sub ConfigurarBotonFase1Excel()
        ' The Nothing check makes the button a one-time creation. Index 1 places it right after
        ' the first action, and the placeholder caption is replaced at once by the type-specific
        ' text.
        If _imp Is Nothing Then Return
        If btnFase1Excel Is Nothing Then
            btnFase1Excel = New Button() With {
                .AutoSize = True,
                .Name = "btnFase1Excel",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "1b. Cargar Excel WDUMP (mismo import)",
                .Enabled = True
            }
            flowAcciones.Controls.Add(btnFase1Excel)
            flowAcciones.Controls.SetChildIndex(btnFase1Excel, 1)
            ActualizarTextosBotonesFase1PorTipo()
        End If
    End Sub

    ''' <summary>
    ''' Botón independiente para abrir/revisar las diferencias entre fichero principal y BD
    ''' (cabeceras y/o valores) desde pantallas separadas sin cerrar la sesión de importación.
    ''' </summary>
    Private Sub ConfigurarBotonCompaneroConflictos()
        ' Created disabled, so another part of the form must enable it. Index 4 fixes its position
        ' among the action buttons.
        If _imp Is Nothing Then Return
        If btnCompaneroConflictos Is Nothing Then
            btnCompaneroConflictos = New Button() With {
                .AutoSize = True,
                .Name = "btnCompaneroConflictos",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Revisar diferencias fichero vs BD",
                .Enabled = False
            }
            flowAcciones.Controls.Add(btnCompaneroConflictos)
            flowAcciones.Controls.SetChildIndex(btnCompaneroConflictos, 4)
        End If
    End Sub

    ''' <summary>
    ''' Created only once and only when pnlAcciones exists. Child index 0 puts it first in the
    ''' panel's control order, and it shows a dash until a status is written.
    ''' </summary>
    Private Sub ConfigurarSemaforoImportacion()
        If _imp Is Nothing Then Return
        If lblSemaforoImportacion Is Nothing AndAlso pnlAcciones IsNot Nothing Then
            lblSemaforoImportacion = New Label() With {
                .AutoEllipsis = True,
                .Dock = DockStyle.Top,
                .Font = New Font("Tahoma", 9.0!, FontStyle.Bold, GraphicsUnit.Point),
                .ForeColor = Color.FromArgb(0, 70, 130),
                .Name = "lblSemaforoImportacion",
                .Padding = New Padding(0, 0, 0, 4),
                .Text = "Semáforo importación: —"
            }
            pnlAcciones.Controls.Add(lblSemaforoImportacion)
            pnlAcciones.Controls.SetChildIndex(lblSemaforoImportacion, 0)
        End If
    End Sub

    ''' <summary>
    ''' Botón para re-ejecutar los INSERT maestros (pasos 2/7-7/7) manualmente
    ''' desde la vista normal.
    ''' </summary>
    Private Sub ConfigurarBotonReejecutarInsertMaestros()
        ' Created disabled at child index 5, so its enablement is decided elsewhere.
        If _imp Is Nothing Then Return
        If btnReejecutarInsertMaestros Is Nothing Then
            btnReejecutarInsertMaestros = New Button() With {
                .AutoSize = True,
                .Name = "btnReejecutarInsertMaestros",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Re-ejecutar INSERT maestros (2/7-7/7)",
                .Enabled = False
            }
            flowAcciones.Controls.Add(btnReejecutarInsertMaestros)
            flowAcciones.Controls.SetChildIndex(btnReejecutarInsertMaestros, 5)
        End If
    End Sub

    ''' <summary>
    ''' Needs a positive active id_fichero. Otherwise it only explains that phase 1 must run with
    ''' the right file type.
    ''' </summary>
    Private Sub btnCompaneroConflictos_Click(sender As Object, e As EventArgs) Handles btnCompaneroConflictos.Click
        Dim idFichero = ResolverIdFicheroImportacionActivo()
        If idFichero <= 0 Then
            MostrarMensajePrimerPlano("No hay id_fichero de importación válido para revisar diferencias." & vbCrLf &
                            "Ejecute fase 1 con el tipo de fichero correcto (WDUMP/SDUMP).",
                            "LorneRel — revisar diferencias",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information,
                            Me)
            Return
        End If

        ' While the master INSERTs are pending, only the pre-insert review is offered. Its outcome
        ' is logged only if the dialog returns True, and the method then refreshes and returns
        ' without the DML review.
        If _imp.InsertMaestrosControlIdsPendiente Then
            If LorneRel_CompaneroConflictosForm.MostrarAntesControlIdsInsert(_imp, idFichero, Me) Then
                If _imp.UltimoInsertMaestrosControlIdsOk Then
                    AgregarLogFase2("Control IDs: INSERT maestros (2/7-7/7) completado tras decisiones.")
                Else
                    AgregarLogFase2("Control IDs: INSERT maestros (2/7-7/7) no completado; confirme en revisión de diferencias.")
                End If
            End If
            ActualizarVista()
            Return
        End If

        ' When plans exist, the DML review is built from them plus the conflict list. On
        ' acceptance, decisions are applied to the plans, the summary is recomputed, _res takes
        ' the importer's latest summary, counters refresh and _revisionPreDmlCompletada is set. On
        ' rejection the plans stay untouched.
        If _planes IsNot Nothing Then
            Dim revisionDml = _imp.ListarRevisionDmlFase2DesdePlanes(idFichero, _planes, Nothing)
            Dim listado = _imp.ListarConflictosImportacion(idFichero, True)
            If LorneRel_CompaneroConflictosForm.MostrarPreDml(_imp, idFichero, _planes, Me, listado, revisionDml) Then
                _imp.AplicarDecisionesRevisionDmlFase2EnPlanes(_planes, revisionDml)
                _imp.CompletarResumenConPlanes(_planes)
                _res = _imp.UltimoResumen
                ActualizarContadoresDmlResumenDesdePlanes(Nothing, Nothing, Nothing)
                _revisionPreDmlCompletada = True
            End If
        Else
            ' Without plans, only the post-staging review of phase 1 is shown, and no state is
            ' changed here.
            LorneRel_CompaneroConflictosForm.MostrarTrasStagingFase1(_imp, idFichero, Me)
        End If

        ActualizarVista()
    End Sub

    ''' <summary>
    ''' Inicializa el botón que abre la carpeta de SQL de control de IDs
    ''' para inspección de vistas/tablas de control fuera de la aplicación.
    ''' </summary>
    Private Sub ConfigurarBotonAbrirCarpetaSqlControlIds()
        ' Created enabled and appended at the end of the action panel, with no fixed index.
        If _imp Is Nothing Then Return
        If btnAbrirCarpetaSqlControlIds Is Nothing Then
            btnAbrirCarpetaSqlControlIds = New Button() With {
                .AutoSize = True,
                .Name = "btnAbrirCarpetaSqlControlIds",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Abrir carpeta SQL",
                .Enabled = True
            }
            flowAcciones.Controls.Add(btnAbrirCarpetaSqlControlIds)
        End If
    End Sub

    ''' <summary>
    ''' Botón para ver la conciliación detallada del último fichero de importación.
    ''' </summary>
    Private Sub ConfigurarBotonVerConciliacionControlIds()
        ' Like the SQL-folder button, it is created once, enabled and appended last.
        If _imp Is Nothing Then Return
        If btnVerConciliacionControlIds Is Nothing Then
            btnVerConciliacionControlIds = New Button() With {
                .AutoSize = True,
                .Name = "btnVerConciliacionControlIds",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Ver conciliación detallada",
                .Enabled = True
            }
            flowAcciones.Controls.Add(btnVerConciliacionControlIds)
        End If
    End Sub

    ''' <summary>
    ''' btnClienteBaseline serves as the sentinel for the whole zone, so every control below is
    ''' created together, once. It uses flowAccionesCliente when present and falls back to
    ''' flowAcciones otherwise.
    ''' </summary>
    Private Sub ConfigurarZonaControlCliente()
        If _imp Is Nothing Then Return
        If btnClienteBaseline Is Nothing Then
            Dim panelCliente As Control = If(flowAccionesCliente, flowAcciones)

            lblFicheroRefCliente = New Label() With {
                .AutoSize = True,
                .Padding = New Padding(2, 8, 2, 2),
                .Text = "id_fichero_ref para comparación cliente:"
            }
            txtIdFicheroRefCliente = New TextBox() With {
                .Name = "txtIdFicheroRefCliente",
                .Width = 90,
                .Text = ""
            }
            ' Editing the reference id refreshes its description and then the phase buttons, which
            ' can depend on that id.
            AddHandler txtIdFicheroRefCliente.TextChanged, Sub(senderObj As Object, eArgs As EventArgs)
                                                               ActualizarDescripcionFicheroRefCliente()
                                                               ActualizarBotonesFases()
                                                           End Sub

            lblFicheroRefSeleccionado = New Label() With {
                .AutoSize = True,
                .Padding = New Padding(2, 8, 2, 2),
                .Text = "Fichero seleccionado: (pendiente)"
            }

            btnSeleccionarFicheroRefCliente = New Button() With {
                .AutoSize = True,
                .Name = "btnSeleccionarFicheroRefCliente",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Seleccionar fichero..."
            }

            lblSeparadorControlCliente = New Label() With {
                .AutoSize = True,
                .Padding = New Padding(2, 8, 2, 2),
                .Text = "Zona 2 · Control envío cliente (sin importar a BD):"
            }

            btnClienteBaseline = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteBaseline",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Baseline inicial (fichero ref seleccionado)"
            }

            btnClienteAplicarRechazadas = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteAplicarRechazadas",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Aplicar rechazadas (staging cliente)"
            }

            btnClienteCompararEnvio = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteCompararEnvio",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Comparar datos a enviar al cliente"
            }

            dtpFechaProduccionCliente = New DateTimePicker() With {
                .Name = "dtpFechaProduccionCliente",
                .Format = DateTimePickerFormat.Short,
                .Width = 120,
                .Value = DateTime.Today
            }

            chkProduccionAtrasada = New CheckBox() With {
                .Name = "chkProduccionAtrasada",
                .AutoSize = True,
                .Text = "Producción atrasada",
                .Checked = False,
                .Padding = New Padding(4, 4, 0, 0)
            }

            ' The capture date starts disabled and is enabled only while "Producción atrasada" is
            ' checked, through chkProduccionAtrasada_CheckedChanged.
            dtpFechaCapturaProduccion = New DateTimePicker() With {
                .Name = "dtpFechaCapturaProduccion",
                .Format = DateTimePickerFormat.Short,
                .Width = 120,
                .Value = DateTime.Today,
                .Enabled = False
            }

            ' Checked by default, so the unions absent from the dump are included unless the user
            ' opts out.
            chkIncluirSinWdump = New CheckBox() With {
                .Name = "chkIncluirSinWdump",
                .AutoSize = True,
                .Text = "Incluir uniones que no están en el WDUMP",
                .Checked = True,
                .Padding = New Padding(4, 4, 0, 0)
            }
            ' Tooltip explicativo: sin tenerlo marcado, las uniones cuya creación fue posterior
            ' al último WDUMP (e.g. creadas hoy en LorneRel) no se incluyen en el envío del día
            ' porque no están en el WDUMP.
            Dim tipIncluirWdump As New ToolTip()
            tipIncluirWdump.SetToolTip(chkIncluirSinWdump,
                "El WDUMP es una foto anterior. Si la unión se ha creado hoy en LorneRel " &
                "todavía no figura en él y, sin esta opción, se quedaría fuera del envío del día.")

            btnClienteGenerarProduccionFecha = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteGenerarProduccionFecha",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Generar fichero producción por fecha"
            }

            btnClienteGenerarReenvioHomologadas = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteGenerarReenvioHomologadas",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Generar reenvío homologadas"
            }

            btnClienteNoHomologadas = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteNoHomologadas",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "No homologadas (resolver)"
            }

            btnClienteColadasVigencia = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteColadasVigencia",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Coladas aporte (vigencia)"
            }

            btnClienteChecklistSemaforo = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteChecklistSemaforo",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Checklist cierre diario (semáforo)"
            }

            btnClienteEstadoColaSubida = New Button() With {
                .AutoSize = True,
                .Name = "btnClienteEstadoColaSubida",
                .Padding = New Padding(4, 0, 4, 0),
                .Text = "Cola subida: consultar estado"
            }

            panelCliente.Controls.Add(lblFicheroRefCliente)
            panelCliente.Controls.Add(txtIdFicheroRefCliente)
            panelCliente.Controls.Add(btnSeleccionarFicheroRefCliente)
            ' Flow breaks exist only on FlowLayoutPanel. They end the row after the selector
            ' button, the selected-file label and the separator, so each group starts on a new
            ' line.
            If TypeOf panelCliente Is FlowLayoutPanel Then
                DirectCast(panelCliente, FlowLayoutPanel).SetFlowBreak(btnSeleccionarFicheroRefCliente, True)
            End If

            panelCliente.Controls.Add(lblFicheroRefSeleccionado)
            If TypeOf panelCliente Is FlowLayoutPanel Then
                DirectCast(panelCliente, FlowLayoutPanel).SetFlowBreak(lblFicheroRefSeleccionado, True)
            End If

            panelCliente.Controls.Add(lblSeparadorControlCliente)
            If TypeOf panelCliente Is FlowLayoutPanel Then
                DirectCast(panelCliente, FlowLayoutPanel).SetFlowBreak(lblSeparadorControlCliente, True)
            End If

            ' The add order is the visual order. The two Inicializar helpers insert their own
            ' controls between the production-by-date and resend buttons.
            panelCliente.Controls.Add(btnClienteBaseline)
            panelCliente.Controls.Add(btnClienteAplicarRechazadas)
            panelCliente.Controls.Add(btnClienteCompararEnvio)
            panelCliente.Controls.Add(dtpFechaProduccionCliente)
            panelCliente.Controls.Add(chkProduccionAtrasada)
            panelCliente.Controls.Add(dtpFechaCapturaProduccion)
            panelCliente.Controls.Add(chkIncluirSinWdump)
            panelCliente.Controls.Add(btnClienteGenerarProduccionFecha)
            InicializarBotonesFlangeJoint(panelCliente)
            panelCliente.Controls.Add(btnClienteGenerarReenvioHomologadas)
            InicializarBotonesSpoolsErectionProgress(panelCliente)
            panelCliente.Controls.Add(btnClienteNoHomologadas)
            panelCliente.Controls.Add(btnClienteColadasVigencia)
            panelCliente.Controls.Add(btnClienteChecklistSemaforo)
            panelCliente.Controls.Add(btnClienteEstadoColaSubida)

            ' Widths are recomputed on every resize and once immediately, so the first layout is
            ' already sized.
            AddHandler panelCliente.SizeChanged, Sub(senderObj As Object, eArgs As EventArgs) AjustarAnchoControlesCliente()
            AjustarAnchoControlesCliente()
            ActualizarDescripcionFicheroRefCliente()
        End If
    End Sub

    ''' <summary>
    ''' Sizes only flowAccionesCliente, so nothing is resized when the zone fell back to
    ''' flowAcciones. The available width is the client width minus horizontal padding and 8, never
    ''' below 120. For example, width 400 with 8+8 padding gives 376: text boxes and date pickers
    ''' get min(220, 376) = 220, and every other control gets 376, so each sits on its own line.
    ''' </summary>
    Private Sub AjustarAnchoControlesCliente()
        If flowAccionesCliente Is Nothing Then Return
        Dim available = Math.Max(120, flowAccionesCliente.ClientSize.Width - flowAccionesCliente.Padding.Horizontal - 8)
        For Each ctrl As Control In flowAccionesCliente.Controls
            If ctrl Is Nothing Then Continue For
            If TypeOf ctrl Is TextBox Then
                ctrl.Width = Math.Max(90, Math.Min(220, available))
            ElseIf TypeOf ctrl Is DateTimePicker Then
                ctrl.Width = Math.Max(120, Math.Min(220, available))
            Else
                ctrl.Width = available
            End If
        Next
    End Sub

    ''' <summary>
    ''' Keeps the capture date editable only while the late-production box is checked. Unchecking
    ''' disables it again.
    ''' </summary>
    Private Sub chkProduccionAtrasada_CheckedChanged(sender As Object, e As EventArgs) Handles chkProduccionAtrasada.CheckedChanged
        If dtpFechaCapturaProduccion Is Nothing Then Return
        dtpFechaCapturaProduccion.Enabled = (chkProduccionAtrasada IsNot Nothing AndAlso chkProduccionAtrasada.Checked)
    End Sub

    ''' <summary>
    ''' Counts the current matter's client unions with state PENDIENTE_REENVIO and reason
    ''' RESUELTA_PARA_REENVIO. The matter id is bound as a parameter. The Finally closes the
    ''' connection even when the query throws or the Return leaves the Using block, and COUNT's
    ''' result is converted to Int32 with the invariant culture.
    ''' </summary>
    Private Function ContarPendientesReenvioHomologadasCliente() As Integer
        Dim conSql As New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(conSql)
            Using cmd As New MySqlConnector.MySqlCommand(
                    "SELECT COUNT(*) FROM DodoM_cliente_uniones_control c " &
                    "WHERE c.id_asunto = @id_asunto " &
                    "  AND c.estado_control = 'PENDIENTE_REENVIO' " &
                    "  AND c.motivo_pendiente = 'RESUELTA_PARA_REENVIO'", conSql.conexion)
                cmd.Parameters.AddWithValue("@id_asunto", _imp._asunto)
                Return Convert.ToInt32(cmd.ExecuteScalar(), Globalization.CultureInfo.InvariantCulture)
            End Using
        Finally
            CerrarConexionConsultaLarga(conSql)
        End Try
    End Function

End Class
