' Runs two preview windows and a set of Excel export jobs for Form_DodoMilenium.
' VistaPreviaConsulta2 binds a query result to a grid through a BindingSource. It keeps a total
' label and a filtered copy in its shared estado object in step with binding and list-change
' events. It also reruns the query for a day, week or month range, or for the whole project.
' VistaPreviaConsulta8 turns its combo boxes and check boxes into a filter object and rebuilds a
' per-area summary grid from detail data held in its estado. The export classes keep their inputs
' in public fields, write them with a Formatos_Excel exporter in Exportar, and report the written
' paths in MensajeExito; two of them can first load source tables on parallel tasks.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO

Partial Public Class Form_DodoMilenium
    Inherits Form

    Partial Friend NotInheritable Class VistaPreviaConsulta2
        ''' <summary>
        ''' All members are public fields that the building code assigns. The Action fields
        ''' (refrescarTotal, actualizarSelectoresPeriodo, recargar, limpiarFiltros) are only invoked
        ''' here, so each must be set before its handler runs; otherwise Invoke throws
        ''' NullReferenceException.
        ''' </summary>
        Public lblTotal As Label
        Public bsVista As BindingSource
        Public refrescarTotal As Action
        Public dgv As DataGridView
        ''' <summary>
        ''' Guard flag: False means the grid's columns still need converting to auto-filter columns
        ''' for the current data source.
        ''' </summary>
        Public columnasAutoFiltroConvertidas As Boolean
        Public cmbTipoPeriodo As ComboBox
        Public dtpDia As DateTimePicker
        Public cmbSemana As ComboBox
        Public cmbInicioSemana As ComboBox
        Public cmbMes As ComboBox
        Public actualizarSelectoresPeriodo As Action
        Public cmbAnio As ComboBox
        Public chkSoloFechaSoldado As CheckBox
        Public recargar As Action
        Public limpiarFiltros As Action
        ''' <summary>
        ''' Shared state read and written by these handlers: resultado (the bound table), filtradas,
        ''' proyectoCompleto, esPeriodoDiaOSemana, plus formulario and fn, which are used to run the
        ''' query and convert columns.
        ''' </summary>
        Public estado As EstadoVistaPreviaConsulta2

        ''' <summary>
        ''' When estado.resultado is Nothing, the label shows zero rows and estado.filtradas is set to an empty table.
        ''' </summary>
        Friend Sub ActualizarTotal()
            If estado.resultado Is Nothing Then
                lblTotal.Text = "Total filas: 0"
                estado.filtradas = New DataTable()
                Exit Sub
            End If

            ' The label gets both bsVista and the unfiltered row count, so it can show the visible
            ' rows against the total.
            lblTotal.Text = FormatearEtiquetaTotalesConsulta2(bsVista, estado.resultado.Rows.Count)
            ' estado.filtradas is rebuilt on every refresh, so code reading it sees the table as
            ' it stood at the last total refresh.
            estado.filtradas = DataTableDesdeBindingSource(bsVista, estado.resultado)
        End Sub

        ''' <summary>
        ''' refrescarTotal runs while dgv is still bound; the grid is detached only afterwards.
        ''' </summary>
        Friend Sub OnFormularioCerrando(sender As Object, e As FormClosingEventArgs)
            refrescarTotal.Invoke()
            dgv.DataSource = Nothing
        End Sub

        Friend Sub QuitarFiltros()
            ' The BindingSource filter is removed first, then the per-column auto-filter state.
            ' Headers are updated last so they show the cleared state rather than the old filter
            ' marks.
            bsVista.RemoveFilter()
            DataGridViewAutoFilter.DataGridViewAutoFilterTextBoxColumn.RemoveFilter(dgv)
            Funciones.ActualizarCabecerasConFiltroAutoFilter(dgv, bsVista)
        End Sub

        ''' <summary>
        ''' columnasAutoFiltroConvertidas is reset before binding, so the binding-complete handler converts the columns for
        ''' the new source.
        ''' </summary>
        Friend Sub EnlazarResultado()
            columnasAutoFiltroConvertidas = False
            bsVista.DataSource = estado.resultado
            dgv.DataSource = bsVista
        End Sub

        ''' <summary>
        ''' ID columns are hidden on every binding. The auto-filter conversion runs once per EnlazarResultado
        ''' call.
        ''' </summary>
        Friend Sub OnEnlaceDatosCompletado(sender As Object, e As DataGridViewBindingCompleteEventArgs)
            OcultarColumnasIdEnGridMando(dgv)

            If Not columnasAutoFiltroConvertidas Then
                estado.fn.ConvertColumnsToAutoFilter(dgv)
                columnasAutoFiltroConvertidas = True
            End If

            Funciones.ActualizarCabecerasConFiltroAutoFilter(dgv, bsVista)
            refrescarTotal.Invoke()
        End Sub

        ''' <summary>
        ''' A ListChanged event from the binding source, such as a filter, sort or row change,
        ''' refreshes the label and estado.filtradas.
        ''' </summary>
        Friend Sub OnListaCambiada(sender As Object, e As ListChangedEventArgs)
            refrescarTotal.Invoke()
        End Sub

        ''' <summary>
        ''' Only the exact strings "Dia", "Semana" and "Mes" show a picker; any other value hides
        ''' all four. Semana shows both cmbSemana and cmbInicioSemana.
        ''' </summary>
        Friend Sub MostrarSelectoresPeriodo()
            ' Convert.ToString returns an empty string for a missing selection, so with nothing
            ' selected every picker is hidden. cmbAnio is never hidden here.
            Dim tipoSeleccionado As String = Convert.ToString(cmbTipoPeriodo.SelectedItem, CultureInfo.InvariantCulture)

            dtpDia.Visible = tipoSeleccionado = "Dia"
            cmbSemana.Visible = tipoSeleccionado = "Semana"
            cmbInicioSemana.Visible = tipoSeleccionado = "Semana"
            cmbMes.Visible = tipoSeleccionado = "Mes"
        End Sub

        ''' <summary>
        ''' The change handler goes through the actualizarSelectoresPeriodo delegate rather than
        ''' calling MostrarSelectoresPeriodo directly, so whatever the builder assigned to that
        ''' field is what runs.
        ''' </summary>
        Friend Sub OnTipoPeriodoCambiado(sender As Object, e As EventArgs)
            AlCambiarTipoPeriodo()
        End Sub
        Friend Sub AlCambiarTipoPeriodo()
            actualizarSelectoresPeriodo.Invoke()
        End Sub

        Friend Sub OnEjecutarClick(sender As Object, e As EventArgs)
            EjecutarConsultaPeriodo()
        End Sub

        ''' <summary>
        ''' Builds a half-open date range [fechaDesde, fechaHastaExclusiva) from the selected
        ''' period, then reruns the query and reloads the grid. For any period type other than Dia,
        ''' Semana or Mes, both dates stay Nothing and are passed as Nothing.
        ''' </summary>
        Friend Sub EjecutarConsultaPeriodo()
            Try
                Dim fechaDesde As Date? = Nothing
                Dim fechaHastaExclusiva As Date? = Nothing
                Dim tipoPeriodo As String = Convert.ToString(cmbTipoPeriodo.SelectedItem, CultureInfo.InvariantCulture)
                ' If no year is selected, the current year is used. The year only matters for
                ' Semana and Mes; Dia takes its date straight from dtpDia.
                Dim anio As Integer = If(cmbAnio.SelectedItem Is Nothing, Date.Today.Year, Convert.ToInt32(cmbAnio.SelectedItem, CultureInfo.InvariantCulture))

                If tipoPeriodo = "Dia" Then
                    fechaDesde = dtpDia.Value.Date
                    ' Dia covers exactly one calendar day: midnight of the picked date up to, but
                    ' not including, midnight of the next day.
                    fechaHastaExclusiva = fechaDesde.Value.AddDays(1)
                ElseIf tipoPeriodo = "Semana" Then
                    ' If no week is selected, week 1 is used. The week start day comes from
                    ' cmbInicioSemana, so the same week number can map to different ranges.
                    Dim numeroSemana As Integer = If(cmbSemana.SelectedItem Is Nothing, 1, Convert.ToInt32(cmbSemana.SelectedItem, CultureInfo.InvariantCulture))
                    Dim diaInicio As DayOfWeek = ConvertirInicioSemanaDia(cmbInicioSemana.SelectedItem)
                    Dim rango As Tuple(Of Date, Date) = ObtenerRangoSemanaPersonalizada(anio, numeroSemana, diaInicio)
                    fechaDesde = rango.Item1
                    fechaHastaExclusiva = rango.Item2
                ElseIf tipoPeriodo = "Mes" Then
                    ' The month number is read late-bound from the selected item's Id property; an
                    ' item without Id throws, and the Catch below reports it. For example, mes 2
                    ' gives the first of month 2 up to the first of month 3.
                    Dim mes As Integer = If(cmbMes.SelectedItem Is Nothing, Date.Today.Month, CType(CallByName(cmbMes.SelectedItem, "Id", CallType.Get), Integer))
                    fechaDesde = New Date(anio, mes, 1)
                    fechaHastaExclusiva = fechaDesde.Value.AddMonths(1)
                End If

                ' The wait cursor is set only after the range is built, and Finally restores it
                ' even on error. If the query throws, estado.resultado keeps its previous table.
                Cursor.Current = Cursors.WaitCursor
                ' The checkbox value is passed to the query as its third argument; the reset path
                ' passes False in the same position.
                estado.resultado = estado.formulario.EjecutarConsulta_mando_datos_genericos_produccion_total(fechaDesde, fechaHastaExclusiva, chkSoloFechaSoldado.Checked)
                ' recargar runs before limpiarFiltros, so filters left over from the previous
                ' result are cleared against the newly loaded data.
                recargar.Invoke()
                limpiarFiltros.Invoke()
                ' estado.esPeriodoDiaOSemana is True only for Dia and Semana. It is set last, so it stays unchanged
                ' if the query, recargar or limpiarFiltros throws.
                estado.esPeriodoDiaOSemana = (tipoPeriodo = "Dia" OrElse tipoPeriodo = "Semana")
            Catch ex As Exception
                ' Any failure while building the range or querying, including a bad month or a
                ' late-bound Id error, ends up in this message box instead of propagating.
                MsgBox("No se pudo ejecutar la consulta con filtros: " & ex.Message)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        Friend Sub OnResetProyectoClick(sender As Object, e As EventArgs)
            RestaurarProyectoCompleto()
        End Sub

        ''' <summary>
        ''' Cancelling returns before the cursor changes. The unfiltered result is kept in estado.proyectoCompleto
        ''' and queried again only when that is Nothing or has no rows, so an empty project is
        ''' queried on every reset.
        ''' </summary>
        Friend Sub RestaurarProyectoCompleto()
            Try
                ' The confirmation appears before the Try body does any work, so answering No
                ' leaves every field unchanged.
                Dim respuesta As MsgBoxResult = MsgBox("Va a cargar TODAS las uniones de producción soldada del asunto (sin filtro de fechas)." & vbCrLf & "Puede tardar varios segundos (~40.000 filas en asuntos grandes)." & vbCrLf & vbCrLf & "¿Continuar?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Reset proyecto")
                If respuesta <> MsgBoxResult.Yes Then Exit Sub

                Cursor.Current = Cursors.WaitCursor

                ' A cached project table with rows is reused without a new query, so later resets
                ' are cheap but do not pick up new data.
                If estado.proyectoCompleto Is Nothing OrElse estado.proyectoCompleto.Rows.Count = 0 Then
                    estado.proyectoCompleto = estado.formulario.EjecutarConsulta_mando_datos_genericos_produccion_total(Nothing, Nothing, False)
                End If

                ' estado.resultado and estado.proyectoCompleto now refer to the same DataTable, so row changes through one
                ' show in the other.
                estado.resultado = estado.proyectoCompleto
                recargar.Invoke()
                limpiarFiltros.Invoke()
                ' After a reset the view is no longer a day or week period, so the flag is cleared
                ' explicitly.
                estado.esPeriodoDiaOSemana = False
            Catch ex As Exception
                MsgBox("No se pudo restaurar el proyecto completo: " & ex.Message)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' A single-table export job: Exportar writes datos to rutaExcel as sheet "Hoja1" with
    ''' "datos_genericos" as the fourth argument, and returns the exporter's own success flag
    ''' unchanged.
    ''' </summary>
    Friend NotInheritable Class ExportacionExcelDatosGenericos1
        Public exportador As Formatos_Excel
        Public datos As DataTable
        Public rutaExcel As String

        Friend Function Exportar() As Boolean
            Return exportador.ExportarDataTableAExcel(datos, rutaExcel, "Hoja1", "datos_genericos")
        End Function

        ''' <summary>
        ''' Used only for the success message; the path appears on its own line after the heading.
        ''' </summary>
        Friend Function MensajeExito() As String
            Return "Excel generado correctamente:" & vbCrLf & rutaExcel
        End Function

    End Class

    ''' <summary>
    ''' Same contract as ExportacionExcelDatosGenericos1: one table, one file, sheet "Hoja1", and
    ''' the exporter's Boolean returned as the result.
    ''' </summary>
    Friend NotInheritable Class ExportacionExcelDatosGenericos2
        Public exportador As Formatos_Excel
        Public datos As DataTable
        Public rutaExcel As String

        Friend Function Exportar() As Boolean
            Return exportador.ExportarDataTableAExcel(datos, rutaExcel, "Hoja1", "datos_genericos")
        End Function

        Friend Function MensajeExito() As String
            Return "Excel generado correctamente:" & vbCrLf & rutaExcel
        End Function

    End Class

    ''' <summary>
    ''' Same contract as ExportacionExcelDatosGenericos1: one table to rutaExcel on sheet "Hoja1".
    ''' </summary>
    Friend NotInheritable Class ExportacionExcelDatosGenericos3
        Public exportador As Formatos_Excel
        Public datos As DataTable
        Public rutaExcel As String

        Friend Function Exportar() As Boolean
            Return exportador.ExportarDataTableAExcel(datos, rutaExcel, "Hoja1", "datos_genericos")
        End Function

        Friend Function MensajeExito() As String
            Return "Excel generado correctamente:" & vbCrLf & rutaExcel
        End Function

    End Class

    ''' <summary>
    ''' Multi-file export job. CargarDatosEnParalelo fills datosBase and datosIncompletos;
    ''' faltantes, distintos and incompletas are what Exportar writes. rutasGeneradas must be a live
    ''' list before Exportar or MensajeExito runs.
    ''' </summary>
    Friend NotInheritable Class ExportacionConsulta7
        Public datosBase As DataTable
        Public datosIncompletos As DataTable
        Public faltantes As DataTable
        Public rutaSalida As String
        Public asunto As Integer
        Public marcaTiempo As String
        Public exportador As Formatos_Excel
        Public rutasGeneradas As List(Of String)
        Public distintos As DataTable
        Public incompletas As DataTable
        Public formulario As Form_DodoMilenium

        ''' <summary>
        ''' Each of the three tables is written only when it has rows. The file name uses invariant
        ''' formatting; for example asunto 12 and marcaTiempo "x" give
        ''' "wdump_caracteristicas_faltantes_12_x.xlsx" inside rutaSalida. A path is added to rutasGeneradas only when
        ''' its export returns True. datosBase and datosIncompletos are not written here.
        ''' </summary>
        Friend Function Exportar() As Boolean
            'OK: ningún resultado genera error (por ahora), guardamos solo los que sí tienen datos
            If faltantes.Rows.Count > 0 Then
                ' Path.Combine joins the folder and file name with the platform separator;
                ' marcaTiempo is inserted as given, so two runs with the same value target the
                ' same file names.
                Dim rutaFaltantes As String = Path.Combine(rutaSalida, "wdump_caracteristicas_faltantes_" & asunto.ToString(CultureInfo.InvariantCulture) & "_" & marcaTiempo & ".xlsx")
                If exportador.ExportarDataTableAExcel(faltantes, rutaFaltantes, "Faltantes", "datos_genericos") Then
                    rutasGeneradas.Add(rutaFaltantes)
                End If
            End If

            ' Same pattern as the first table, with the "Distintos" sheet name and its own file
            ' prefix.
            If distintos.Rows.Count > 0 Then
                Dim rutaDistintos As String = Path.Combine(rutaSalida, "wdump_caracteristicas_distintos_" & asunto.ToString(CultureInfo.InvariantCulture) & "_" & marcaTiempo & ".xlsx")
                If exportador.ExportarDataTableAExcel(distintos, rutaDistintos, "Distintos", "datos_genericos") Then
                    rutasGeneradas.Add(rutaDistintos)
                End If
            End If

            ' The third file uses a different prefix from the other two, but the same asunto and
            ' marcaTiempo suffix.
            If incompletas.Rows.Count > 0 Then
                Dim rutaIncompletas As String = Path.Combine(rutaSalida, "uniones_datos_incompletos_" & asunto.ToString(CultureInfo.InvariantCulture) & "_" & marcaTiempo & ".xlsx")
                If exportador.ExportarDataTableAExcel(incompletas, rutaIncompletas, "Incompletas", "datos_genericos") Then
                    rutasGeneradas.Add(rutaIncompletas)
                End If
            End If

            ' rutasGeneradas is not cleared here, so entries already in it also count toward the result.
            Return rutasGeneradas.Count > 0
        End Function

        ''' <summary>
        ''' Lists every path in rutasGeneradas, one per line, including any the list held before
        ''' Exportar ran.
        ''' </summary>
        Friend Function MensajeExito() As String
            Return "Excel generado correctamente:" & vbCrLf & String.Join(vbCrLf, rutasGeneradas)
        End Function

        ''' <summary>
        ''' Both queries run at the same time on thread-pool threads. Results are read only after
        ''' WhenAll, so .Result does not block. If either task faults, Await rethrows and neither
        ''' datosBase nor datosIncompletos is assigned.
        ''' </summary>
        Friend Async Function CargarDatosEnParalelo() As Task
            ' Both lambdas call instance query methods on formulario from thread-pool threads, so
            ' those methods run away from the UI thread.
            Dim presupuestadasTask As Task(Of DataTable) = Task.Run(Function() formulario.EjecutarConsulta_mando_wdump_caracteristicas_bd_completa())
            Dim incompletasTask As Task(Of DataTable) = Task.Run(Function() formulario.EjecutarConsulta_mando_uniones_datos_incompletos())
            Await Task.WhenAll(presupuestadasTask, incompletasTask)
            datosBase = presupuestadasTask.Result
            datosIncompletos = incompletasTask.Result
        End Function

    End Class

    ''' <summary>
    ''' Summary export job. Exportar hands resumen, detalle, descripcionFiltros, rutaExcel and zonas
    ''' to the exporter in one call. The detalleTask and soportesKgTask fields are filled only by
    ''' CargarDatosEnParalelo.
    ''' </summary>
    Friend NotInheritable Class ExportacionConsulta8
        Public detalleTask As Task(Of DataTable)
        Public soportesKgTask As Task(Of DataTable)
        Public exportador As Formatos_Excel
        Public resumen As DataTable
        Public detalle As DataTable
        Public descripcionFiltros As String
        Public rutaExcel As String
        Public zonas As ResumenProyectoConsultas.ZonasPulgadasAsunto
        Public formulario As Form_DodoMilenium

        ''' <summary>
        ''' The result is the exporter's own Boolean; this method adds no checks of its own.
        ''' </summary>
        Friend Function Exportar() As Boolean
            Return exportador.ExportarConsultaMandoResumenAreas(resumen, detalle, descripcionFiltros, rutaExcel, zonas)
        End Function

        Friend Function MensajeExito() As String
            Return "Excel generado correctamente:" & vbCrLf & rutaExcel
        End Function

        ''' <summary>
        ''' The tasks stay in detalleTask and soportesKgTask so their results can be read after the await. A fault in
        ''' either one is rethrown here.
        ''' </summary>
        Friend Async Function CargarDatosEnParalelo() As Task
            ' formulario._asunto is read inside the lambda when the task starts, not when the
            ' lambda is created. The two Nothing arguments are passed as they are.
            detalleTask = Task.Run(Function() ResumenProyectoConsultas.CargarDetalleProduccionUniones(formulario._asunto, Nothing, Nothing))
            soportesKgTask = Task.Run(Function() ResumenProyectoConsultas.CargarResumenSoportesKg(formulario._asunto))
            Await Task.WhenAll(detalleTask, soportesKgTask)
        End Function

    End Class

    Friend NotInheritable Class ExportacionExcelDatosGenericos4
        Public exportador As Formatos_Excel
        Public datos As DataTable
        Public rutaExcel As String

        Friend Function Exportar() As Boolean
            Return exportador.ExportarDataTableAExcel(datos, rutaExcel, "Hoja1", "datos_genericos")
        End Function

        Friend Function MensajeExito() As String
            Return "Excel generado correctamente:" & vbCrLf & rutaExcel
        End Function

    End Class

    Partial Friend NotInheritable Class VistaPreviaConsulta8
        Public cmbArea As ComboBox
        Public cmbTipoUnion As ComboBox
        Public cmbMaterial As ComboBox
        Public cmbMetrica As ComboBox
        Public cmbSoloZona As ComboBox
        Public chkSinZona1 As CheckBox
        Public chkSinZona2 As CheckBox
        Public chkSinSoldadas As CheckBox
        Public chkSinPunteadas As CheckBox
        Public chkSoloPendientes As CheckBox
        Public chkSinSoporte As CheckBox
        Public chkSoloSoporte As CheckBox
        Public cmbPeriodoTipo As ComboBox
        Public cmbPeriodoAnio As ComboBox
        Public dtpPeriodoDia As DateTimePicker
        Public cmbPeriodoSemana As ComboBox
        Public cmbPeriodoMes As ComboBox
        Public actualizarSelectoresPeriodo As Action
        ''' <summary>
        ''' RefrescarVista gets its filter through this delegate, not by calling
        ''' ConstruirFiltrosActuales directly.
        ''' </summary>
        Public construirFiltros As Func(Of ResumenProyectoConsultas.FiltrosMandoConsulta8)
        Public lblFiltros As Label
        Public dgvResumen As DataGridView
        Public lblTotales As Label
        Public refrescar As Action
        Public estado As EstadoVistaPreviaConsulta8

        ''' <summary>
        ''' Every field except estado is copied. A Nothing argument leaves all fields Nothing.
        ''' </summary>
        Public Sub New(ByVal other As VistaPreviaConsulta8)
            If other Is Nothing Then Exit Sub
            Me.cmbArea = other.cmbArea
            Me.cmbTipoUnion = other.cmbTipoUnion
            Me.cmbMaterial = other.cmbMaterial
            Me.cmbMetrica = other.cmbMetrica
            Me.cmbSoloZona = other.cmbSoloZona
            Me.chkSinZona1 = other.chkSinZona1
            Me.chkSinZona2 = other.chkSinZona2
            Me.chkSinSoldadas = other.chkSinSoldadas
            Me.chkSinPunteadas = other.chkSinPunteadas
            Me.chkSoloPendientes = other.chkSoloPendientes
            Me.chkSinSoporte = other.chkSinSoporte
            Me.chkSoloSoporte = other.chkSoloSoporte
            Me.cmbPeriodoTipo = other.cmbPeriodoTipo
            Me.cmbPeriodoAnio = other.cmbPeriodoAnio
            Me.dtpPeriodoDia = other.dtpPeriodoDia
            Me.cmbPeriodoSemana = other.cmbPeriodoSemana
            Me.cmbPeriodoMes = other.cmbPeriodoMes
            Me.actualizarSelectoresPeriodo = other.actualizarSelectoresPeriodo
            Me.construirFiltros = other.construirFiltros
            Me.lblFiltros = other.lblFiltros
            Me.dgvResumen = other.dgvResumen
            Me.lblTotales = other.lblTotales
            Me.refrescar = other.refrescar
        End Sub

        ''' <summary>
        ''' Maps each control to one filter property. A field left unset keeps the default value of
        ''' FiltrosMandoConsulta8.
        ''' </summary>
        Friend Function ConstruirFiltrosActuales() As ResumenProyectoConsultas.FiltrosMandoConsulta8
            Dim f As New ResumenProyectoConsultas.FiltrosMandoConsulta8()

            Dim codArea As String = Convert.ToString(cmbArea.SelectedItem, CultureInfo.InvariantCulture)
            ' Only "(todas)", matched case-insensitively, means no area filter. With no selection,
            ' Convert.ToString gives an empty string, which is not "(todas)", so CodArea becomes
            ' empty instead of staying unset.
            If Not String.Equals(codArea, "(todas)", StringComparison.OrdinalIgnoreCase) Then
                f.CodArea = codArea
            End If

            Dim tipoObj As Object = cmbTipoUnion.SelectedItem
            ' Any selected item sets IdTipoUnion from its late-bound Id, including the item at
            ' index 0 after a reset; only having no selection leaves it unset.
            If tipoObj IsNot Nothing Then
                f.IdTipoUnion = CType(CallByName(tipoObj, "Id", CallType.Get), Integer)
            End If

            Dim matObj As Object = cmbMaterial.SelectedItem
            If matObj IsNot Nothing Then
                f.IdMaterial = CType(CallByName(matObj, "Id", CallType.Get), Integer)
            End If

            ' Index 0, or any index other than 1 and 2, leaves Metrica at its default.
            Select Case cmbMetrica.SelectedIndex
                Case 1 : f.Metrica = ResumenProyectoConsultas.MetricaProduccion.Punteadas
                Case 2 : f.Metrica = ResumenProyectoConsultas.MetricaProduccion.Soldadas
            End Select

            Dim zona As String = Convert.ToString(cmbSoloZona.SelectedItem, CultureInfo.InvariantCulture)
            ' Same "(todas)" rule as the area filter; an empty selection sets SoloZona to an empty
            ' string.
            If Not String.Equals(zona, "(todas)", StringComparison.OrdinalIgnoreCase) Then
                f.SoloZona = zona
            End If

            ' Each check box is copied directly, so a cleared box always sets its flag to False.
            f.ExcluirCampo = chkSinZona1.Checked
            f.ExcluirTaller = chkSinZona2.Checked
            f.ExcluirSoldadas = chkSinSoldadas.Checked
            f.ExcluirPunteadas = chkSinPunteadas.Checked
            f.SoloPendientesSoldar = chkSoloPendientes.Checked
            f.ExcluirUnionesSoporte = chkSinSoporte.Checked
            f.SoloUnionesSoporte = chkSoloSoporte.Checked

            ' "Proyecto" leaves both dates unset. Any other text, including an empty one, reads
            ' the year; Convert.ToInt32 of a missing item gives 0, and 0 makes New Date throw in
            ' the Mes branch.
            Dim tipoPer As String = Convert.ToString(cmbPeriodoTipo.SelectedItem, CultureInfo.InvariantCulture)
            If tipoPer <> "Proyecto" Then
                Dim anio As Integer = Convert.ToInt32(cmbPeriodoAnio.SelectedItem, CultureInfo.InvariantCulture)
                ' This window matches "Día" with an accent, while VistaPreviaConsulta2 matches
                ' "Dia", so the combo items of the two windows must be spelled differently.
                If tipoPer = "Día" Then
                    f.FechaDesde = dtpPeriodoDia.Value.Date
                    f.FechaHastaExclusiva = f.FechaDesde.Value.AddDays(1)
                ElseIf tipoPer = "Semana" Then
                    Dim numSemana As Integer = Convert.ToInt32(cmbPeriodoSemana.SelectedItem, CultureInfo.InvariantCulture)
                    ' Weeks always start on Monday here, unlike VistaPreviaConsulta2, where the
                    ' start day can be chosen. The range comes back as nullable dates and is
                    ' copied as it is.
                    Dim rangoSemana As Tuple(Of Date?, Date?) = ResumenProyectoConsultas.CalcularRangoSemanaNumero(anio, numSemana, DayOfWeek.Monday)
                    f.FechaDesde = rangoSemana.Item1
                    f.FechaHastaExclusiva = rangoSemana.Item2
                ElseIf tipoPer = "Mes" Then
                    ' No Nothing check here, so when Mes is chosen cmbPeriodoMes must have a
                    ' selected item that exposes Id; otherwise CallByName throws out of this
                    ' method.
                    Dim mesNum As Integer = CType(CallByName(cmbPeriodoMes.SelectedItem, "Id", CallType.Get), Integer)
                    f.FechaDesde = New Date(anio, mesNum, 1)
                    f.FechaHastaExclusiva = f.FechaDesde.Value.AddMonths(1)
                End If
            End If

            Return f
        End Function

        Friend Sub MostrarSelectoresPeriodo()
            Dim tipoPer As String = Convert.ToString(cmbPeriodoTipo.SelectedItem, CultureInfo.InvariantCulture)
            ' Unlike VistaPreviaConsulta2, the year combo is shown for every period type except
            ' Proyecto, because Día, Semana and Mes all read it.
            dtpPeriodoDia.Visible = (tipoPer = "Día")
            cmbPeriodoSemana.Visible = (tipoPer = "Semana")
            cmbPeriodoAnio.Visible = (tipoPer <> "Proyecto")
            cmbPeriodoMes.Visible = (tipoPer = "Mes")
        End Sub

        Friend Sub OnTipoPeriodoCambiado(sender As Object, e As EventArgs)
            AlCambiarTipoPeriodo()
        End Sub
        Friend Sub AlCambiarTipoPeriodo()
            actualizarSelectoresPeriodo.Invoke()
        End Sub

        ''' <summary>
        ''' estado must be assigned before this runs, because the constructor does not copy it.
        ''' </summary>
        Friend Sub RefrescarVista()
            ' When both boxes are checked, chkSoloSoporte keeps its check and chkSinSoporte is cleared
            ' before estado.filtros is read.
            If chkSoloSoporte.Checked AndAlso chkSinSoporte.Checked Then chkSinSoporte.Checked = False
            estado.filtros = construirFiltros.Invoke()
            ' Detail rows are filtered first; the summary is then rebuilt from that filtered
            ' detail and from the area summary cut down to filtros.CodArea, with the same date
            ' range and zonas.
            estado.detalleFiltrado = ResumenProyectoConsultas.FiltrarDetalleMandoConsulta8(estado.detalleCompleto, estado.filtros, estado.zonas)
            Dim dtResumenAreaActualizado As DataTable = ResumenProyectoConsultas.FiltrarTablaResumenPorArea(estado.resumenArea, estado.filtros.CodArea)
            estado.resumenAreaFiltrado = ResumenProyectoConsultas.ConstruirResumenMandoConsulta8(estado.detalleFiltrado, dtResumenAreaActualizado, estado.filtros.FechaDesde, estado.filtros.FechaHastaExclusiva, estado.zonas)
            estado.descripcionFiltros = ResumenProyectoConsultas.DescripcionFiltrosMandoConsulta8(estado.filtros, estado.zonas)
            lblFiltros.Text = estado.descripcionFiltros
            ' Binding a new DataTable regenerates the grid's columns, so titles and formats must
            ' be applied again after every refresh.
            dgvResumen.DataSource = estado.resumenAreaFiltrado
            Dim titulos As String() = ResumenProyectoConsultas.TitulosColumnasResumenMandoConsulta8(estado.zonas)
            ' Titles are applied by position, up to the shorter of the two lengths. For example, 5
            ' columns and 7 titles set columns 0 to 4 and ignore the extra titles.
            For c As Integer = 0 To Math.Min(dgvResumen.Columns.Count, titulos.Length) - 1
                dgvResumen.Columns(c).HeaderText = titulos(c)
            Next
            ' Column 0 is skipped. Decimal columns show at most two decimals: 3.456 shows as
            ' "3.46" and 2.0 as "2".
            For c As Integer = 1 To dgvResumen.Columns.Count - 1
                If dgvResumen.Columns(c).ValueType Is GetType(Decimal) Then dgvResumen.Columns(c).DefaultCellStyle.Format = "0.##"
            Next
            ' One row of estado.resumenAreaFiltrado is not counted as an area, so 6 rows show 5. The count is floored
            ' at 0.
            Dim nAreas As Integer = Math.Max(0, If(estado.resumenAreaFiltrado Is Nothing, 0, estado.resumenAreaFiltrado.Rows.Count) - 1)
            ' The union count is the row count of the filtered detail, or 0 when that table is
            ' Nothing.
            lblTotales.Text = "Áreas: " & nAreas.ToString(CultureInfo.InvariantCulture) &
                       "  |  Uniones (detalle filtrado): " & If(estado.detalleFiltrado Is Nothing, 0, estado.detalleFiltrado.Rows.Count).ToString(CultureInfo.InvariantCulture)
        End Sub

        Friend Sub OnAplicarFiltrosClick(sender As Object, e As EventArgs)
            AplicarFiltros()
        End Sub
        ''' <summary>
        ''' Applying filters goes through the refrescar delegate, so the same path runs whether the
        ''' refresh comes from this button or from a reset.
        ''' </summary>
        Friend Sub AplicarFiltros()
            refrescar.Invoke()
        End Sub

        Friend Sub OnResetClick(sender As Object, e As EventArgs)
            ResetearFiltros()
        End Sub
        ''' <summary>
        ''' Each combo needs at least one item, because setting SelectedIndex to 0 on an empty list
        ''' throws. These changes may raise the controls' own change events before refrescar runs at the
        ''' end.
        ''' </summary>
        Friend Sub ResetearFiltros()
            ' The period type is reset first. Its change handler can then update the period
            ' pickers before the other combos change.
            cmbPeriodoTipo.SelectedIndex = 0
            cmbMetrica.SelectedIndex = 0
            cmbArea.SelectedIndex = 0
            cmbTipoUnion.SelectedIndex = 0
            cmbMaterial.SelectedIndex = 0
            cmbSoloZona.SelectedIndex = 0
            chkSinZona1.Checked = False
            chkSinZona2.Checked = False
            chkSinSoldadas.Checked = False
            chkSinPunteadas.Checked = False
            chkSoloPendientes.Checked = False
            ' Both support boxes end up unchecked, so the conflict rule in RefrescarVista does not
            ' apply after a reset.
            chkSinSoporte.Checked = False
            chkSoloSoporte.Checked = False
            refrescar.Invoke()
        End Sub

    End Class

End Class
