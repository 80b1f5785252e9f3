Imports System.ComponentModel
Imports System.Globalization
Imports System.IO

Partial Public Class Form_DodoMilenium
    Inherits Form

    Partial Friend NotInheritable Class eh
        Public crj As Label
        Public crk As BindingSource
        Public crl As Action
        Public crm As DataGridView
        Public crn As Boolean
        Public cro As ComboBox
        Public crp As DateTimePicker
        Public crq As ComboBox
        Public crr As ComboBox
        Public crs As ComboBox
        Public crt As Action
        Public cru As ComboBox
        Public crv As CheckBox
        Public crw As Action
        Public crx As Action
        Public cry As eg

        ''' <summary>
        ''' When cry.crd is Nothing, the label shows zero rows and cry.cre is set to an empty table.
        ''' </summary>
        Friend Sub crz()
            If cry.crd Is Nothing Then
                crj.Text = "Total filas: 0"
                cry.cre = New DataTable()
                Exit Sub
            End If

            crj.Text = FormatearEtiquetaTotalesConsulta2(crk, cry.crd.Rows.Count)
            cry.cre = DataTableDesdeBindingSource(crk, cry.crd)
        End Sub

        ''' <summary>
        ''' crl runs while crm is still bound; the grid is detached only afterwards.
        ''' </summary>
        Friend Sub csa(sender As Object, e As FormClosingEventArgs)
            crl.Invoke()
            crm.DataSource = Nothing
        End Sub

        ''' <summary>
        ''' Both the binding-source filter and the auto-filter columns are removed before the
        ''' headers are refreshed, so the headers no longer show a filtered state.
        ''' </summary>
        Friend Sub csb()
            crk.RemoveFilter()
            DataGridViewAutoFilter.DataGridViewAutoFilterTextBoxColumn.RemoveFilter(crm)
            Funciones.ActualizarCabecerasConFiltroAutoFilter(crm, crk)
        End Sub

        ''' <summary>
        ''' crn is reset before binding, so the binding-complete handler converts the columns for
        ''' the new source.
        ''' </summary>
        Friend Sub csc()
            crn = False
            crk.DataSource = cry.crd
            crm.DataSource = crk
        End Sub

        ''' <summary>
        ''' ID columns are hidden on every binding. The auto-filter conversion runs once per csc
        ''' call.
        ''' </summary>
        Friend Sub csd(sender As Object, e As DataGridViewBindingCompleteEventArgs)
            OcultarColumnasIdEnGridMando(crm)

            If Not crn Then
                cry.crf.ConvertColumnsToAutoFilter(crm)
                crn = True
            End If

            Funciones.ActualizarCabecerasConFiltroAutoFilter(crm, crk)
            crl.Invoke()
        End Sub

        Friend Sub cse(sender As Object, e As ListChangedEventArgs)
            crl.Invoke()
        End Sub

        ''' <summary>
        ''' Only the exact strings "Dia", "Semana" and "Mes" show a picker; any other value hides
        ''' all four. Semana shows both crq and crr.
        ''' </summary>
        Friend Sub csf()
            Dim tipoSeleccionado As String = Convert.ToString(cro.SelectedItem, CultureInfo.InvariantCulture)

            crp.Visible = tipoSeleccionado = "Dia"
            crq.Visible = tipoSeleccionado = "Semana"
            crr.Visible = tipoSeleccionado = "Semana"
            crs.Visible = tipoSeleccionado = "Mes"
        End Sub

        Friend Sub csg(a0 As Object, a1 As EventArgs)
            csh()
        End Sub
        Friend Sub csh()
            crt.Invoke()
        End Sub

        Friend Sub csi(a0 As Object, a1 As EventArgs)
            csj()
        End Sub

        ''' <summary>
        ''' The range is half-open, from fechaDesde up to but not including fechaHastaExclusiva.
        ''' Examples: Dia 2024-03-05 gives 05 to 06, and Mes 2 of 2024 gives 2024-02-01 to
        ''' 2024-03-01. With no year selected the current year is used, with no week week 1, and
        ''' with no month the current month. Month items must expose an "Id" property, read
        ''' late-bound. Any other period string leaves both bounds Nothing.
        ''' </summary>
        Friend Sub csj()
            Try
                Dim fechaDesde As Date? = Nothing
                Dim fechaHastaExclusiva As Date? = Nothing
                Dim tipoPeriodo As String = Convert.ToString(cro.SelectedItem, CultureInfo.InvariantCulture)
                Dim anio As Integer = If(cru.SelectedItem Is Nothing, Date.Today.Year, Convert.ToInt32(cru.SelectedItem, CultureInfo.InvariantCulture))

                If tipoPeriodo = "Dia" Then
                    fechaDesde = crp.Value.Date
                    fechaHastaExclusiva = fechaDesde.Value.AddDays(1)
                ElseIf tipoPeriodo = "Semana" Then
                    Dim numeroSemana As Integer = If(crq.SelectedItem Is Nothing, 1, Convert.ToInt32(crq.SelectedItem, CultureInfo.InvariantCulture))
                    Dim diaInicio As DayOfWeek = ConvertirInicioSemanaDia(crr.SelectedItem)
                    Dim rango As Tuple(Of Date, Date) = ObtenerRangoSemanaPersonalizada(anio, numeroSemana, diaInicio)
                    fechaDesde = rango.Item1
                    fechaHastaExclusiva = rango.Item2
                ElseIf tipoPeriodo = "Mes" Then
                    Dim mes As Integer = If(crs.SelectedItem Is Nothing, Date.Today.Month, CType(CallByName(crs.SelectedItem, "Id", CallType.Get), Integer))
                    fechaDesde = New Date(anio, mes, 1)
                    fechaHastaExclusiva = fechaDesde.Value.AddMonths(1)
                End If

                ' The wait cursor is set only after the range is built, and Finally restores it
                ' even on error. If the query throws, cry.crd keeps its previous table.
                Cursor.Current = Cursors.WaitCursor
                cry.crd = cry.cri.EjecutarConsulta_mando_datos_genericos_produccion_total(fechaDesde, fechaHastaExclusiva, crv.Checked)
                crw.Invoke()
                crx.Invoke()
                ' cry.crg is True only for Dia and Semana. It is set last, so it stays unchanged
                ' if the query, crw or crx throws.
                cry.crg = (tipoPeriodo = "Dia" OrElse tipoPeriodo = "Semana")
            Catch ex As Exception
                MsgBox("No se pudo ejecutar la consulta con filtros: " & ex.Message)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

        Friend Sub csk(a0 As Object, a1 As EventArgs)
            csl()
        End Sub

        ''' <summary>
        ''' Cancelling returns before the cursor changes. The unfiltered result is kept in cry.crh
        ''' and queried again only when that is Nothing or has no rows, so an empty project is
        ''' queried on every reset.
        ''' </summary>
        Friend Sub csl()
            Try
                Dim respuesta As MsgBoxResult = MsgBox("Va a cargar TODAS las uniones de producción soldada del asunto (sin filtro de fechas)." & vbCrLf & "Puede tardar varios segundos (~40.000 filas en asuntos grandes)." & vbCrLf & vbCrLf & "¿Continuar?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Reset proyecto")
                If respuesta <> MsgBoxResult.Yes Then Exit Sub

                Cursor.Current = Cursors.WaitCursor

                If cry.crh Is Nothing OrElse cry.crh.Rows.Count = 0 Then
                    cry.crh = cry.cri.EjecutarConsulta_mando_datos_genericos_produccion_total(Nothing, Nothing, False)
                End If

                ' cry.crd and cry.crh now refer to the same DataTable, so row changes through one
                ' show in the other.
                cry.crd = cry.crh
                crw.Invoke()
                crx.Invoke()
                cry.crg = False
            Catch ex As Exception
                MsgBox("No se pudo restaurar el proyecto completo: " & ex.Message)
            Finally
                Cursor.Current = Cursors.Default
            End Try
        End Sub

    End Class

    Friend NotInheritable Class ei
        Public csm As Formatos_Excel
        Public csn As DataTable
        Public cso As String

        Friend Function csp() As Boolean
            Return csm.ExportarDataTableAExcel(csn, cso, "Hoja1", "datos_genericos")
        End Function

        Friend Function csq() As String
            Return "Excel generado correctamente:" & vbCrLf & cso
        End Function

    End Class

    Friend NotInheritable Class ej
        Public csr As Formatos_Excel
        Public css As DataTable
        Public cst As String

        Friend Function csu() As Boolean
            Return csr.ExportarDataTableAExcel(css, cst, "Hoja1", "datos_genericos")
        End Function

        Friend Function csw() As String
            Return "Excel generado correctamente:" & vbCrLf & cst
        End Function

    End Class

    Friend NotInheritable Class ek
        Public csx As Formatos_Excel
        Public csy As DataTable
        Public csz As String

        Friend Function cta() As Boolean
            Return csx.ExportarDataTableAExcel(csy, csz, "Hoja1", "datos_genericos")
        End Function

        Friend Function ctb() As String
            Return "Excel generado correctamente:" & vbCrLf & csz
        End Function

    End Class

    Friend NotInheritable Class el
        Public ctc As DataTable
        Public ctd As DataTable
        Public cte As DataTable
        Public ctf As String
        Public ctg As Integer
        Public cth As String
        Public cti As Formatos_Excel
        Public ctj As List(Of String)
        Public ctk As DataTable
        Public ctl As DataTable
        Public ctm As Form_DodoMilenium

        ''' <summary>
        ''' Each of the three tables is written only when it has rows. The file name uses invariant
        ''' formatting; for example ctg 12 and cth "x" give
        ''' "wdump_caracteristicas_faltantes_12_x.xlsx" inside ctf. A path is added to ctj only when
        ''' its export returns True. ctc and ctd are not written here.
        ''' </summary>
        Friend Function cto() As Boolean
            'OK: ningún resultado genera error (por ahora), guardamos solo los que sí tienen datos
            If cte.Rows.Count > 0 Then
                Dim rutaFaltantes As String = Path.Combine(ctf, "wdump_caracteristicas_faltantes_" & ctg.ToString(CultureInfo.InvariantCulture) & "_" & cth & ".xlsx")
                If cti.ExportarDataTableAExcel(cte, rutaFaltantes, "Faltantes", "datos_genericos") Then
                    ctj.Add(rutaFaltantes)
                End If
            End If

            If ctk.Rows.Count > 0 Then
                Dim rutaDistintos As String = Path.Combine(ctf, "wdump_caracteristicas_distintos_" & ctg.ToString(CultureInfo.InvariantCulture) & "_" & cth & ".xlsx")
                If cti.ExportarDataTableAExcel(ctk, rutaDistintos, "Distintos", "datos_genericos") Then
                    ctj.Add(rutaDistintos)
                End If
            End If

            If ctl.Rows.Count > 0 Then
                Dim rutaIncompletas As String = Path.Combine(ctf, "uniones_datos_incompletos_" & ctg.ToString(CultureInfo.InvariantCulture) & "_" & cth & ".xlsx")
                If cti.ExportarDataTableAExcel(ctl, rutaIncompletas, "Incompletas", "datos_genericos") Then
                    ctj.Add(rutaIncompletas)
                End If
            End If

            ' ctj is not cleared here, so entries already in it also count toward the result.
            Return ctj.Count > 0
        End Function

        Friend Function ctp() As String
            Return "Excel generado correctamente:" & vbCrLf & String.Join(vbCrLf, ctj)
        End Function

        ''' <summary>
        ''' Both queries run at the same time on thread-pool threads. Results are read only after
        ''' WhenAll, so .Result does not block. If either task faults, Await rethrows and neither
        ''' ctc nor ctd is assigned.
        ''' </summary>
        Friend Async Function ctn() As Task
            Dim presupuestadasTask As Task(Of DataTable) = Task.Run(Function() ctm.EjecutarConsulta_mando_wdump_caracteristicas_bd_completa())
            Dim incompletasTask As Task(Of DataTable) = Task.Run(Function() ctm.EjecutarConsulta_mando_uniones_datos_incompletos())
            Await Task.WhenAll(presupuestadasTask, incompletasTask)
            ctc = presupuestadasTask.Result
            ctd = incompletasTask.Result
        End Function

    End Class

    Friend NotInheritable Class em
        Public ctq As Task(Of DataTable)
        Public ctr As Task(Of DataTable)
        Public cts As Formatos_Excel
        Public ctt As DataTable
        Public ctu As DataTable
        Public ctv As String
        Public ctw As String
        Public cty As ResumenProyectoConsultas.ZonasPulgadasAsunto
        Public ctz As Form_DodoMilenium

        Friend Function cub() As Boolean
            Return cts.ExportarConsultaMandoResumenAreas(ctt, ctu, ctv, ctw, cty)
        End Function

        Friend Function cuc() As String
            Return "Excel generado correctamente:" & vbCrLf & ctw
        End Function

        ''' <summary>
        ''' The tasks stay in ctq and ctr so their results can be read after the await. A fault in
        ''' either one is rethrown here.
        ''' </summary>
        Friend Async Function cua() As Task
            ctq = Task.Run(Function() ResumenProyectoConsultas.CargarDetalleProduccionUniones(ctz._asunto, Nothing, Nothing))
            ctr = Task.Run(Function() ResumenProyectoConsultas.CargarResumenSoportesKg(ctz._asunto))
            Await Task.WhenAll(ctq, ctr)
        End Function

    End Class

    Friend NotInheritable Class en
        Public cud As Formatos_Excel
        Public cue As DataTable
        Public cuf As String

        Friend Function cug() As Boolean
            Return cud.ExportarDataTableAExcel(cue, cuf, "Hoja1", "datos_genericos")
        End Function

        Friend Function cuh() As String
            Return "Excel generado correctamente:" & vbCrLf & cuf
        End Function

    End Class

    Partial Friend NotInheritable Class eo
        Public cui As ComboBox
        Public cuj As ComboBox
        Public cuk As ComboBox
        Public cul As ComboBox
        Public cum As ComboBox
        Public cun As CheckBox
        Public cuo As CheckBox
        Public cup As CheckBox
        Public cuq As CheckBox
        Public cur As CheckBox
        Public cus As CheckBox
        Public cut As CheckBox
        Public cuu As ComboBox
        Public cuv As ComboBox
        Public cuw As DateTimePicker
        Public cux As ComboBox
        Public cuy As ComboBox
        Public cuz As Action
        Public cva As Func(Of ResumenProyectoConsultas.FiltrosMandoConsulta8)
        Public cvb As Label
        Public cvc As DataGridView
        Public cvd As Label
        Public cve As Action
        Public cvf As ep

        ''' <summary>
        ''' Every field except cvf is copied. A Nothing argument leaves all fields Nothing.
        ''' </summary>
        Public Sub New(ByVal arg0 As eo)
            If arg0 Is Nothing Then Exit Sub
            Me.cui = arg0.cui
            Me.cuj = arg0.cuj
            Me.cuk = arg0.cuk
            Me.cul = arg0.cul
            Me.cum = arg0.cum
            Me.cun = arg0.cun
            Me.cuo = arg0.cuo
            Me.cup = arg0.cup
            Me.cuq = arg0.cuq
            Me.cur = arg0.cur
            Me.cus = arg0.cus
            Me.cut = arg0.cut
            Me.cuu = arg0.cuu
            Me.cuv = arg0.cuv
            Me.cuw = arg0.cuw
            Me.cux = arg0.cux
            Me.cuy = arg0.cuy
            Me.cuz = arg0.cuz
            Me.cva = arg0.cva
            Me.cvb = arg0.cvb
            Me.cvc = arg0.cvc
            Me.cvd = arg0.cvd
            Me.cve = arg0.cve
        End Sub

        Friend Function cvg() As ResumenProyectoConsultas.FiltrosMandoConsulta8
            Dim f As New ResumenProyectoConsultas.FiltrosMandoConsulta8()

            ' "(todas)" is matched case-insensitively and leaves CodArea unset. No selection
            ' converts to an empty string, which is then used as CodArea.
            Dim codArea As String = Convert.ToString(cui.SelectedItem, CultureInfo.InvariantCulture)
            If Not String.Equals(codArea, "(todas)", StringComparison.OrdinalIgnoreCase) Then
                f.CodArea = codArea
            End If

            Dim tipoObj As Object = cuj.SelectedItem
            If tipoObj IsNot Nothing Then
                f.IdTipoUnion = CType(CallByName(tipoObj, "Id", CallType.Get), Integer)
            End If

            Dim matObj As Object = cuk.SelectedItem
            If matObj IsNot Nothing Then
                f.IdMaterial = CType(CallByName(matObj, "Id", CallType.Get), Integer)
            End If

            ' Index 0 or any other index leaves Metrica at its default.
            Select Case cul.SelectedIndex
                Case 1 : f.Metrica = ResumenProyectoConsultas.MetricaProduccion.Punteadas
                Case 2 : f.Metrica = ResumenProyectoConsultas.MetricaProduccion.Soldadas
            End Select

            Dim zona As String = Convert.ToString(cum.SelectedItem, CultureInfo.InvariantCulture)
            If Not String.Equals(zona, "(todas)", StringComparison.OrdinalIgnoreCase) Then
                f.SoloZona = zona
            End If

            f.ExcluirCampo = cun.Checked
            f.ExcluirTaller = cuo.Checked
            f.ExcluirSoldadas = cup.Checked
            f.ExcluirPunteadas = cuq.Checked
            f.SoloPendientesSoldar = cur.Checked
            f.ExcluirUnionesSoporte = cus.Checked
            f.SoloUnionesSoporte = cut.Checked

            ' These literals, "Día" with the accent, must match the period combo items exactly.
            ' "Proyecto" leaves both dates unset.
            Dim tipoPer As String = Convert.ToString(cuu.SelectedItem, CultureInfo.InvariantCulture)
            If tipoPer <> "Proyecto" Then
                ' Nothing is defaulted here. The year, week and month combos need a selection for
                ' their period type, and month items must expose "Id".
                Dim anio As Integer = Convert.ToInt32(cuv.SelectedItem, CultureInfo.InvariantCulture)
                If tipoPer = "Día" Then
                    f.FechaDesde = cuw.Value.Date
                    f.FechaHastaExclusiva = f.FechaDesde.Value.AddDays(1)
                ElseIf tipoPer = "Semana" Then
                    Dim numSemana As Integer = Convert.ToInt32(cux.SelectedItem, CultureInfo.InvariantCulture)
                    ' Weeks here always start on Monday.
                    Dim rangoSemana As Tuple(Of Date?, Date?) = ResumenProyectoConsultas.CalcularRangoSemanaNumero(anio, numSemana, DayOfWeek.Monday)
                    f.FechaDesde = rangoSemana.Item1
                    f.FechaHastaExclusiva = rangoSemana.Item2
                ElseIf tipoPer = "Mes" Then
                    Dim mesNum As Integer = CType(CallByName(cuy.SelectedItem, "Id", CallType.Get), Integer)
                    f.FechaDesde = New Date(anio, mesNum, 1)
                    f.FechaHastaExclusiva = f.FechaDesde.Value.AddMonths(1)
                End If
            End If

            Return f
        End Function

        ''' <summary>
        ''' The year picker shows for every period type except "Proyecto".
        ''' </summary>
        Friend Sub cvh()
            Dim tipoPer As String = Convert.ToString(cuu.SelectedItem, CultureInfo.InvariantCulture)
            cuw.Visible = (tipoPer = "Día")
            cux.Visible = (tipoPer = "Semana")
            cuv.Visible = (tipoPer <> "Proyecto")
            cuy.Visible = (tipoPer = "Mes")
        End Sub

        Friend Sub cvi(a0 As Object, a1 As EventArgs)
            cvj()
        End Sub
        Friend Sub cvj()
            cuz.Invoke()
        End Sub

        ''' <summary>
        ''' cvf must be assigned before this runs, because the constructor does not copy it.
        ''' </summary>
        Friend Sub cvk()
            cvf.cvu = cva.Invoke()
            ' When both boxes are checked, cut keeps its check and cus is cleared. cvf.cvu was
            ' already read before this line.
            If cut.Checked AndAlso cus.Checked Then cus.Checked = False
            cvf.cvv = ResumenProyectoConsultas.FiltrarDetalleMandoConsulta8(cvf.cvw, cvf.cvu, cvf.cvx)
            Dim dtResumenAreaActualizado As DataTable = ResumenProyectoConsultas.FiltrarTablaResumenPorArea(cvf.cvy, cvf.cvu.CodArea)
            cvf.cvz = ResumenProyectoConsultas.ConstruirResumenMandoConsulta8(cvf.cvv, dtResumenAreaActualizado, cvf.cvu.FechaDesde, cvf.cvu.FechaHastaExclusiva, cvf.cvx)
            cvf.cwa = ResumenProyectoConsultas.DescripcionFiltrosMandoConsulta8(cvf.cvu, cvf.cvx)
            cvb.Text = cvf.cwa
            cvc.DataSource = cvf.cvz
            Dim titulos As String() = ResumenProyectoConsultas.TitulosColumnasResumenMandoConsulta8(cvf.cvx)
            ' Titles are applied up to the shorter of the column count and the title count. Any
            ' extra columns keep their own headers.
            For c As Integer = 0 To Math.Min(cvc.Columns.Count, titulos.Length) - 1
                cvc.Columns(c).HeaderText = titulos(c)
            Next
            ' Column 0 is skipped. Decimal columns show at most two decimals, for example 3.5 as
            ' "3.5" and 2.000 as "2".
            For c As Integer = 1 To cvc.Columns.Count - 1
                If cvc.Columns(c).ValueType Is GetType(Decimal) Then cvc.Columns(c).DefaultCellStyle.Format = "0.##"
            Next
            ' One row of cvf.cvz is not counted as an area, so 6 rows show 5. The count is floored
            ' at 0.
            Dim nAreas As Integer = Math.Max(0, If(cvf.cvz Is Nothing, 0, cvf.cvz.Rows.Count) - 1)
            cvd.Text = "Áreas: " & nAreas.ToString(CultureInfo.InvariantCulture) &
                       "  |  Uniones (detalle filtrado): " & If(cvf.cvv Is Nothing, 0, cvf.cvv.Rows.Count).ToString(CultureInfo.InvariantCulture)
        End Sub

        Friend Sub cvl(a0 As Object, a1 As EventArgs)
            cvm()
        End Sub
        Friend Sub cvm()
            cve.Invoke()
        End Sub

        Friend Sub cvn(a0 As Object, a1 As EventArgs)
            cvo()
        End Sub
        ''' <summary>
        ''' Each combo needs at least one item, because setting SelectedIndex to 0 on an empty list
        ''' throws. These changes may raise the controls' own change events before cve runs at the
        ''' end.
        ''' </summary>
        Friend Sub cvo()
            cuu.SelectedIndex = 0
            cul.SelectedIndex = 0
            cui.SelectedIndex = 0
            cuj.SelectedIndex = 0
            cuk.SelectedIndex = 0
            cum.SelectedIndex = 0
            cun.Checked = False
            cuo.Checked = False
            cup.Checked = False
            cuq.Checked = False
            cur.Checked = False
            cus.Checked = False
            cut.Checked = False
            cve.Invoke()
        End Sub

    End Class

End Class
