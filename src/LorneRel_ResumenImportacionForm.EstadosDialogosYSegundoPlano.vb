' Holds the small state objects that the form's dialogs and background work rely on. Each object
' keeps references to controls, views or the form, plus a few parameters, and exposes handlers or
' functions that pass those values on to the form or its `_imp` importer. The filter classes
' rebuild a DataView RowFilter from the current control values, and every change handler just
' invokes the stored `aplicarFiltro` action. The conciliation classes load summary and detail
' tables, color their rows green, amber or red, and filter the detail rows by the summary row that
' is selected. The loading classes carry a path and a progress sink into the form's phase 1 and
' phase 2 routines.
Imports System.Globalization

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

    Partial Friend NotInheritable Class EstadoFiltroSelectorFicheroImportacion

        Public txtFiltro As TextBox

        Public cboFiltroTipo As ComboBox

        ''' <summary>
        ''' `FiltrarVista` overwrites this view's RowFilter completely on each call, so any filter
        ''' set elsewhere is lost.
        ''' </summary>
        Public vistaFicheros As DataView

        ''' <summary>
        ''' Every change handler calls this action, so it must be assigned before the handlers are
        ''' attached; otherwise Invoke throws NullReferenceException.
        ''' </summary>
        Public aplicarFiltro As Action

        ''' <summary>
        ''' Builds up to two clauses and joins them with AND. For example, the text " ab " with the
        ''' type X selected gives `fichero LIKE '%ab%' AND tipo_fichero = 'X'`.
        ''' </summary>
        Friend Sub FiltrarVista()

            Dim filterParts As New List(Of String)()

            ' A Nothing Text is read as empty. The text is trimmed, and single quotes are doubled
            ' so it can sit inside a quoted literal, before it goes through
            ' `Funciones.EscaparComodinesLike`.
            Dim codigoText As String = Funciones.EscaparComodinesLike(If(txtFiltro.Text, "").Trim().Replace("'", "''"))

            If codigoText.Length > 0 Then

                ' The % on both sides matches the text anywhere in the name, not only at its
                ' start.
                filterParts.Add("fichero LIKE '%" & codigoText & "%'")

            End If

            Dim tipoSel As String = If(cboFiltroTipo.SelectedItem, "(Todos)").ToString()

            If Not String.Equals(tipoSel, "(Todos)", StringComparison.OrdinalIgnoreCase) Then

                filterParts.Add("tipo_fichero = '" & tipoSel.Replace("'", "''") & "'")

            End If

            ' An empty clause list joins to an empty string, which clears the filter and shows
            ' every row.
            vistaFicheros.RowFilter = String.Join(" AND ", filterParts)

        End Sub

        ''' <summary>
        ''' The sender and the arguments are ignored; a name or type change only triggers the shared
        ''' filter action.
        ''' </summary>
        Friend Sub AlCambiarNombre(senderObj As Object, eArgs As EventArgs)

            aplicarFiltro.Invoke()

        End Sub

        Friend Sub AlCambiarTipo(senderObj As Object, eArgs As EventArgs)

            aplicarFiltro.Invoke()

        End Sub

    End Class

    Friend NotInheritable Class EstadoDialogoSelectorFicheroImportacion

        Public dlg As Form

        ''' <summary>
        ''' Setting DialogResult before Close makes the caller's ShowDialog return OK, taking the
        ''' double-click as confirmation.
        ''' </summary>
        Friend Sub AlHacerDobleClicCelda(senderObj As Object, eArgs As DataGridViewCellEventArgs)

            dlg.DialogResult = DialogResult.OK

            dlg.Close()

        End Sub

    End Class

    Friend NotInheritable Class EstadoReejecutarInsertMaestros

        Public idFichero As Long

        Public formulario As LorneRel_ResumenImportacionForm

        Friend Function ReejecutarInsertMaestros() As Boolean

            ' Passes `idFichero` and the fixed values False and Nothing to the importer, and
            ' routes its log messages to the form's `AgregarLogFase2`. The Boolean result comes
            ' straight from that call.
            Return formulario._imp.EjecutarControlIdsInsertMaestrosPorAsunto(idFichero, False, Nothing, New Action(Of String)(AddressOf formulario.AgregarLogFase2))

        End Function

    End Class

    Friend NotInheritable Class EstadoCompararEnvioCliente

        Public idFichero As Long

        Public formulario As LorneRel_ResumenImportacionForm

        Friend Function EjecutarComparacion() As List(Of DataTable)

            Return formulario.EjecutarComparacionEnvioCliente(idFichero)

        End Function

    End Class

    Friend NotInheritable Class EstadoProduccionClientePorFecha

        ''' <summary>
        ''' These values are stored here and passed unchanged to
        ''' `EjecutarDatasetProduccionClientePorFecha` by both private functions.
        ''' </summary>
        Public fechaProduccion As DateTime

        Public esAtrasada As Boolean

        Public fechaCaptura As DateTime

        Public formulario As LorneRel_ResumenImportacionForm

        Private Function EjecutarSinConfirmarDwir() As ProduccionClientePorFechaResult

            ' This differs from EjecutarConfirmandoDwir only in the second argument passed, False
            ' here and True there.
            Return formulario.EjecutarDatasetProduccionClientePorFecha(fechaProduccion, False, False, esAtrasada, fechaCaptura)

        End Function

        Private Function EjecutarConfirmandoDwir() As ProduccionClientePorFechaResult

            Return formulario.EjecutarDatasetProduccionClientePorFecha(fechaProduccion, True, False, esAtrasada, fechaCaptura)

        End Function

    End Class

    Friend NotInheritable Class EstadoScriptControlCliente

        Public sql As String

        Friend Function EjecutarSql() As List(Of DataTable)

            ' Runs the stored text through the shared `EjecutarSqlMultiplesResultados` and returns
            ' its list of tables as is.
            Return LorneRel_ResumenImportacionForm.EjecutarSqlMultiplesResultados(sql)

        End Function

    End Class

    Friend NotInheritable Class EstadoFiltroSelectorFicheroRefCliente

        Public txtFiltroNombre As TextBox

        Public dtpDesde As DateTimePicker

        Public dtpHasta As DateTimePicker

        Public vistaFicheros As DataView

        Public aplicarFiltro As Action

        ''' <summary>
        ''' Works like the import file filter but adds a date range. "Desde" is inclusive from
        ''' midnight of its day. "Hasta" is turned into "before midnight of the next day", so the
        ''' whole chosen day is included: choosing day D adds `fecha &lt; #D+1#`.
        ''' </summary>
        Friend Sub FiltrarVista()

            Dim filterParts As New List(Of String)()

            Dim codigoText As String = Funciones.EscaparComodinesLike(If(txtFiltroNombre.Text, "").Trim().Replace("'", "''"))

            If codigoText.Length > 0 Then

                filterParts.Add("fichero LIKE '%" & codigoText & "%'")

            End If

            If dtpDesde.Checked Then

                ' An unchecked picker adds no clause. The date is written as MM/dd/yyyy with the
                ' invariant culture between # marks, the literal form DataView expressions read
                ' whatever the machine culture is.
                filterParts.Add("fecha >= #" & dtpDesde.Value.Date.ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "#")

            End If

            If dtpHasta.Checked Then

                filterParts.Add("fecha < #" & dtpHasta.Value.Date.AddDays(1).ToString("MM/dd/yyyy", CultureInfo.InvariantCulture) & "#")

            End If

            vistaFicheros.RowFilter = String.Join(" AND ", filterParts)

        End Sub

        ''' <summary>
        ''' The name, value and text handlers below all ignore their arguments and only re-run the
        ''' filter, so typing in a picker refreshes as selecting a date does.
        ''' </summary>
        Friend Sub AlCambiarNombre(senderObj As Object, eArgs As EventArgs)

            aplicarFiltro.Invoke()

        End Sub

        Friend Sub AlCambiarValorDesde(senderObj As Object, eArgs As EventArgs)

            aplicarFiltro.Invoke()

        End Sub

        Friend Sub AlCambiarTextoDesde(senderObj As Object, eArgs As EventArgs)

            aplicarFiltro.Invoke()

        End Sub

        Friend Sub AlCambiarValorHasta(senderObj As Object, eArgs As EventArgs)

            aplicarFiltro.Invoke()

        End Sub

        Friend Sub AlCambiarTextoHasta(senderObj As Object, eArgs As EventArgs)

            aplicarFiltro.Invoke()

        End Sub

    End Class

    Friend NotInheritable Class EstadoDialogoSelectorFicheroRefCliente

        Public dlg As Form

        ''' <summary>
        ''' Same behavior as the import file selector: a cell double-click accepts the dialog.
        ''' </summary>
        Friend Sub AlHacerDobleClicCelda(senderObj As Object, eArgs As DataGridViewCellEventArgs)

            dlg.DialogResult = DialogResult.OK

            dlg.Close()

        End Sub

    End Class

    Friend NotInheritable Class EstadoCargaConciliacionControlIds

        Public dtResumen As DataTable

        Public idFichero As Long

        Public dtDetalle As DataTable

        Public formulario As LorneRel_ResumenImportacionForm

        ''' <summary>
        ''' Caches the query delegate after the first call. Because the lambda reads `idFichero` and
        ''' `formulario` through this object when it runs, changing them later still affects the
        ''' cached delegate.
        ''' </summary>
        Public consultaGuardada As Func(Of Boolean)

        ''' <summary>
        ''' The results are not returned. They are left in `dtResumen` and `dtDetalle` for the
        ''' caller to read once the call finishes.
        ''' </summary>
        Friend Sub CargarConciliacion()

            Dim importador As importacion_datos_cliente = formulario._imp

            Dim consulta As Func(Of Boolean)

            If consultaGuardada IsNot Nothing Then

                consulta = consultaGuardada

            Else

                ' The query is built once and kept in consultaGuardada, so later calls reuse the same
                ' delegate and refill dtResumen and dtDetalle.
                consultaGuardada = Function()
                          ' The summary table is replaced on every run, even when the query
                          ' reports an error.
                          dtResumen = formulario._imp.ObtenerResumenConciliacionPorIsometrico(idFichero, Nothing)
                          ' The detail is loaded only when the summary left no error. Otherwise
                          ' dtDetalle keeps whatever it held before.
                          If String.IsNullOrWhiteSpace(formulario._imp.UltimoError) Then
                              dtDetalle = formulario._imp.ObtenerDetalleConciliacionControlIds(idFichero, Nothing)
                          End If
                          Return True
                      End Function

                consulta = consultaGuardada

            End If

            ' Runs the query through the importer's `EjecutarConAutoCierreSuspendido`; the Boolean
            ' it returns is discarded here.
            importador.EjecutarConAutoCierreSuspendido(Of Boolean)(consulta)

        End Sub

    End Class

    Friend NotInheritable Class EstadoDialogoConciliacionControlIds

        Public gridResumen As DataGridView

        Public gridDetalle As DataGridView

        Public viewDetalle As DataView

        ''' <summary>
        ''' Copies the two grids and the detail view; passing Nothing leaves all three empty.
        ''' </summary>
        Public Sub New(other As EstadoDialogoConciliacionControlIds)
            If other IsNot Nothing Then
                gridResumen = other.gridResumen
                gridDetalle = other.gridDetalle
                viewDetalle = other.viewDetalle
            End If
        End Sub

        ''' <summary>
        ''' Colors a summary row from its counts. Green means `total_filas` &gt; 0 and `sin_ninguno`
        ''' = 0. Amber means some rows have a match (for example 10 and 3). Red covers the rest: 10
        ''' and 10, zero totals, or missing columns.
        ''' </summary>
        Friend Sub AlPintarFilaResumen(senderObj As Object, eArgs As DataGridViewRowPrePaintEventArgs)

            ' The index is checked against the grid's row count before any row is read.
            If eArgs.RowIndex >= 0 AndAlso eArgs.RowIndex < gridResumen.Rows.Count Then

                Dim row As DataGridViewRow = gridResumen.Rows(eArgs.RowIndex)

                ' Rows without a DataRowView behind them are left with their current color.
                Dim rowView As DataRowView = TryCast(row.DataBoundItem, DataRowView)

                If rowView IsNot Nothing Then

                    Dim totalFilas As Integer = 0

                    Dim sinNinguno As Integer = 0

                    ' A missing column or a DBNull counts as 0, which steers the row toward red.
                    If rowView.Row.Table.Columns.Contains("total_filas") AndAlso Not rowView.Row.IsNull("total_filas") Then

                        totalFilas = Convert.ToInt32(rowView.Row("total_filas"), CultureInfo.InvariantCulture)

                    End If

                    If rowView.Row.Table.Columns.Contains("sin_ninguno") AndAlso Not rowView.Row.IsNull("sin_ninguno") Then

                        sinNinguno = Convert.ToInt32(rowView.Row("sin_ninguno"), CultureInfo.InvariantCulture)

                    End If

                    If totalFilas > 0 AndAlso sinNinguno = 0 Then

                        row.DefaultCellStyle.BackColor = Color.FromArgb(220, 245, 225)

                    Else

                        If totalFilas > 0 AndAlso sinNinguno < totalFilas Then

                            row.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 214)

                        Else

                            row.DefaultCellStyle.BackColor = Color.FromArgb(255, 228, 228)

                        End If

                    End If

                End If

            End If

        End Sub

        ''' <summary>
        ''' Counts the three OK flags of a detail row. Three flags give green, one or two give
        ''' amber, and none gives red. A flag is true for any nonzero integer value; a missing
        ''' column or DBNull counts as false.
        ''' </summary>
        Friend Sub AlPintarFilaDetalle(senderObj As Object, eArgs As DataGridViewRowPrePaintEventArgs)

            If eArgs.RowIndex >= 0 AndAlso eArgs.RowIndex < gridDetalle.Rows.Count Then

                Dim row As DataGridViewRow = gridDetalle.Rows(eArgs.RowIndex)

                Dim rowView As DataRowView = TryCast(row.DataBoundItem, DataRowView)

                If rowView IsNot Nothing Then

                    Dim okIso As Boolean = False

                    Dim okTramo As Boolean = False

                    Dim okUnion As Boolean = False

                    If rowView.Row.Table.Columns.Contains("ok_isometrico") AndAlso Not rowView.Row.IsNull("ok_isometrico") Then

                        okIso = Convert.ToInt32(rowView.Row("ok_isometrico"), CultureInfo.InvariantCulture) <> 0

                    End If

                    If rowView.Row.Table.Columns.Contains("ok_tramo") AndAlso Not rowView.Row.IsNull("ok_tramo") Then

                        okTramo = Convert.ToInt32(rowView.Row("ok_tramo"), CultureInfo.InvariantCulture) <> 0

                    End If

                    If rowView.Row.Table.Columns.Contains("ok_union") AndAlso Not rowView.Row.IsNull("ok_union") Then

                        okUnion = Convert.ToInt32(rowView.Row("ok_union"), CultureInfo.InvariantCulture) <> 0

                    End If

                    ' Example: `ok_isometrico` = 1, `ok_tramo` = 0 and `ok_union` = 1 give a score
                    ' of 2, so the row is amber.
                    Dim scoreCapas As Integer =
                        (If(okIso, 1, 0)) +
                        (If(okTramo, 1, 0)) +
                        (If(okUnion, 1, 0))

                    If scoreCapas = 3 Then

                        row.DefaultCellStyle.BackColor = Color.FromArgb(220, 245, 225)

                    Else

                        If scoreCapas > 0 Then

                            row.DefaultCellStyle.BackColor = Color.FromArgb(255, 244, 214)

                        Else

                            row.DefaultCellStyle.BackColor = Color.FromArgb(255, 228, 228)

                        End If

                    End If

                End If

            End If

        End Sub

        Friend Sub AlCambiarSeleccionResumen(sender As Object, e As EventArgs)

            Me.FiltrarDetallePorIsometrico()

        End Sub

        ''' <summary>
        ''' Shows only the detail rows that share the selected summary row's `id_isometrico`.
        ''' </summary>
        Friend Sub FiltrarDetallePorIsometrico()

            ' With no selection, the filter is cleared and every detail row is shown.
            If gridResumen.SelectedRows Is Nothing OrElse gridResumen.SelectedRows.Count = 0 Then

                viewDetalle.RowFilter = ""

                Return

            End If

            ' Only the first selected row is used, even when several are selected.
            Dim selectedRowView As DataRowView = TryCast(gridResumen.SelectedRows(0).DataBoundItem, DataRowView)

            If selectedRowView Is Nothing Then

                viewDetalle.RowFilter = ""

                Return

            End If

            ' A null id in the summary row matches the detail rows whose id is also null; an
            ' equality test would never match those.
            If selectedRowView.Row.IsNull("id_isometrico") Then

                viewDetalle.RowFilter = "id_isometrico IS NULL"

                Return

            End If

            Dim idIsometrico As Long = Convert.ToInt64(selectedRowView.Row("id_isometrico"), CultureInfo.InvariantCulture)

            ' Formatting with the invariant culture keeps the number free of group separators in
            ' the filter expression.
            viewDetalle.RowFilter = "id_isometrico = " & idIsometrico.ToString(CultureInfo.InvariantCulture)

        End Sub

    End Class

    Friend NotInheritable Class EstadoCargarFase1

        Public ruta As String

        Public formulario As LorneRel_ResumenImportacionForm

        ''' <summary>
        ''' Copies only `ruta`, so the copy's `formulario` is Nothing until it is assigned.
        ''' </summary>
        Public Sub New(other As EstadoCargarFase1)
            If other IsNot Nothing Then
                ruta = other.ruta
            End If
        End Sub

    End Class

    Friend NotInheritable Class EstadoProgresoCargarFase1

        Public progresoFilas As IProgress(Of LorneRelProgresoFilas)

        Public estadoCarga As EstadoCargarFase1

        ''' <summary>
        ''' Copies only `progresoFilas`. `estadoCarga` stays Nothing and must be set before either
        ''' function runs.
        ''' </summary>
        Public Sub New(other As EstadoProgresoCargarFase1)
            If other IsNot Nothing Then
                progresoFilas = other.progresoFilas
            End If
        End Sub

        Private Function EjecutarFase1() As ResultadoFase1SegundoPlano

            ' The "limpiar desglose" checkbox is read when the call happens, not when this object
            ' is built.
            Return Me.estadoCarga.formulario.EjecutarFase1EnSegundoPlano(Me.estadoCarga.ruta, Me.estadoCarga.formulario.chkLimpiarDesglose.Checked, Me.progresoFilas)

        End Function

        Private Function EjecutarFase2() As ResultadoFase2SegundoPlano

            ' Phase 2 takes only the progress sink; it uses no path or checkbox value from here.
            Return Me.estadoCarga.formulario.EjecutarAnalisisFase2EnSegundoPlano(Me.progresoFilas)

        End Function

    End Class

    Friend NotInheritable Class EstadoCargarFase1Excel

        Public ruta As String

        Public formulario As LorneRel_ResumenImportacionForm

    End Class

    Friend NotInheritable Class EstadoProgresoCargarFase1Excel

        Public progresoFilas As IProgress(Of LorneRelProgresoFilas)

        Public estadoCarga As EstadoCargarFase1Excel

        ''' <summary>
        ''' The text and Excel variants pass the same path, checkbox value and progress sink; they
        ''' differ only in the form routine they call.
        ''' </summary>
        Private Function EjecutarFase1Texto() As ResultadoFase1SegundoPlano

            Return Me.estadoCarga.formulario.EjecutarFase1EnSegundoPlano(Me.estadoCarga.ruta, Me.estadoCarga.formulario.chkLimpiarDesglose.Checked, Me.progresoFilas)

        End Function

        Private Function EjecutarFase1Excel() As ResultadoFase1SegundoPlano

            Return Me.estadoCarga.formulario.EjecutarFase1ExcelEnSegundoPlano(Me.estadoCarga.ruta, Me.estadoCarga.formulario.chkLimpiarDesglose.Checked, Me.progresoFilas)

        End Function

        Private Function EjecutarFase2() As ResultadoFase2SegundoPlano

            Return Me.estadoCarga.formulario.EjecutarAnalisisFase2EnSegundoPlano(Me.progresoFilas)

        End Function

    End Class

    Friend NotInheritable Class EstadoProcesarExcelFase1

        Public rutaXlsx As String

        ''' <summary>
        ''' Unlike the phase 1 state classes, the cleanup choice is stored in this field instead of
        ''' being read from the checkbox.
        ''' </summary>
        Public limpiarDesglose As Boolean

        Public logFase2 As Progress(Of String)

        Public progresoFilas As IProgress(Of LorneRelProgresoFilas)

        Public formulario As LorneRel_ResumenImportacionForm

        Friend Function ProcesarExcel() As LorneRelCompaneroCargaResultado

            ' The file type code is read from the importer at call time and passed along with the
            ' path, the cleanup flag and both progress sinks.
            Return Me.formulario._imp.ProcesarExcelComoFicheroImportacion(Me.rutaXlsx, Me.formulario._imp.CodTipoFicheroImportacion, Me.limpiarDesglose, Me.logFase2, Me.progresoFilas)

        End Function

    End Class

    Friend NotInheritable Class EstadoAnalisisFase2

        Public progresoFilas As IProgress(Of LorneRelProgresoFilas)

        Public formulario As LorneRel_ResumenImportacionForm

        Private Function EjecutarAnalisisCore() As ResultadoFase2SegundoPlano

            ' Calls the form's core phase 2 analysis directly, with only the progress sink.
            Return Me.formulario.EjecutarAnalisisFase2EnSegundoPlanoCore(Me.progresoFilas)

        End Function

    End Class

    Partial Friend NotInheritable Class EstadoDialogoPreflight

        ''' <summary>
        ''' Holds the key of the block most recently shown by `CargarBloque`.
        ''' </summary>
        Public claveSeleccionada As String

        Public gridBloque As DataGridView

        Public lblBloque As Label

        Public mostrarBloque As Action(Of String)

        Public btnContinuar As Button

        Public esBloqueante As Boolean

        Public btnCancelar As Button

        Public actualizarBotonContinuar As Action

        Public datos As DatosDialogoPreflight

        ''' <summary>
        ''' Copies every field except `datos`, which must be assigned before `CargarBloque` runs
        ''' because that method reads it.
        ''' </summary>
        Public Sub New(other As EstadoDialogoPreflight)
            If other IsNot Nothing Then
                claveSeleccionada = other.claveSeleccionada
                gridBloque = other.gridBloque
                lblBloque = other.lblBloque
                mostrarBloque = other.mostrarBloque
                btnContinuar = other.btnContinuar
                esBloqueante = other.esBloqueante
                btnCancelar = other.btnCancelar
                actualizarBotonContinuar = other.actualizarBotonContinuar
            End If
        End Sub

        ''' <summary>
        ''' Records the key, binds that block's table to the grid, and updates the label with the
        ''' block title and row count.
        ''' </summary>
        Friend Sub CargarBloque(clave As String)

            Me.claveSeleccionada = clave

            Dim dt As DataTable = LorneRel_ResumenImportacionForm.ObtenerTablaPreflight(Me.datos.preflightMostrado.resultado, clave)

            ' Clearing DataSource first makes the grid drop the previous block's columns and bind
            ' afresh, even when the same table comes back.
            Me.gridBloque.DataSource = Nothing

            Me.gridBloque.DataSource = dt

            ' A Nothing table is reported as 0 rows.
            Me.lblBloque.Text = "Bloque seleccionado: " & Me.datos.preflightMostrado.tituloBloque(clave) & " | filas: " & (If(dt Is Nothing, 0, dt.Rows.Count)).ToString(CultureInfo.InvariantCulture)

            If dt IsNot Nothing AndAlso dt.Columns.Count > 0 Then

                ' Sorting is turned off on every column so the grid keeps the table's own row
                ' order; this only happens when the table has columns.
                For i As Integer = 0 To Me.gridBloque.Columns.Count - 1

                    Me.gridBloque.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable

                Next

            End If

        End Sub

        Friend Sub FijarEstadoBotonContinuar()

            ' A critical validation result disables the button, so the process cannot continue
            ' until esBloqueante is false.
            Me.btnContinuar.Enabled = Not Me.esBloqueante

            If Me.esBloqueante Then

                ' The button text states why it is disabled, along with the Enabled state set
                ' above.
                Me.btnContinuar.Text = "Continuar proceso (bloqueado por validación crítica)"

            Else

                Me.btnContinuar.Text = "Continuar proceso (Master/Destination)"

            End If

        End Sub

        ''' <summary>
        ''' The dialog's contents are initialized when it is shown, through this handler, not at
        ''' construction.
        ''' </summary>
        Friend Sub AlMostrarDialogo(sender As Object, e As EventArgs)

            Me.InicializarDialogo()

        End Sub

    End Class

End Class
