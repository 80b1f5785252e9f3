Imports System.Globalization
Imports System.IO

Partial Public Class Form_DodoMilenium
    Inherits Form

    ''' <summary>Anchos (px) entre los que se reparte cada columna visible de los grids de mandos.</summary>
    Private Const AnchoMinimoColumnaMando As Integer = 60
    Private Const AnchoMaximoColumnaMando As Integer = 400

#Region "MANDOS_CONSULTA_1_2"

    ''' <summary>
    ''' Consulta 1 · Pendiente LorneRel: uniones de BD ausentes en el último WDUMP importado, con vista
    ''' previa y Excel en C:\Solvirel_dodom\consultas_mandos.
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_1(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(1) Then Exit Sub
        Try
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True

            Dim dtNoImportables As DataTable = Await DodoWaitOverlay.RunFuncAsync(Of DataTable)(Me, "Consulta 1 · Pendiente LorneRel…", Function() EjecutarConsulta_mando_datos_genericos_no_importables(), 2000)

            ProgressBar1.Visible = False
            Application.DoEvents()

            UiWait.PrepareForDialog()
            If dtNoImportables Is Nothing Then
                MsgBox("No se pudo obtener datos para la consulta 1.")
                Exit Sub
            End If

            If Not MostrarVistaPreviaConsulta("Mando consulta 1 · En BD, ausente en último WDUMP (pendiente LorneRel)", dtNoImportables) Then Exit Sub
            If dtNoImportables.Rows.Count = 0 Then Exit Sub

            Dim rutaExcel As String = Path.Combine(Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\"),
                                                  "datos_genericos_no_importables_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" & Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx")
            Dim exportador As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            EjecutarExportacionExcelMando(
                Function() exportador.ExportarDataTableAExcel(dtNoImportables, rutaExcel, "Hoja1", "datos_genericos"),
                Function() "Excel generado correctamente:" & vbCrLf & rutaExcel)
        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 1: " & ex.Message)
        Finally
            ProgressBar1.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Consulta 2 · Producción total: abre con el mes en curso, deja consultar otro periodo o el
    ''' proyecto completo y exporta lo visible (detalle, resumen y desglose por zona, y no importables).
    ''' </summary>
    Private Async Sub Ejecutar_mando_consulta_2(sender As Object, e As MouseEventArgs)
        If Not ValidarPermisoMandosConsulta(2) Then Exit Sub
        Try
            ProgressBar1.Style = ProgressBarStyle.Marquee
            ProgressBar1.MarqueeAnimationSpeed = 30
            ProgressBar1.Visible = True

            Dim inicioMes As New Date(Date.Today.Year, Date.Today.Month, 1)
            Dim dtProduccion As DataTable = Await DodoWaitOverlay.RunFuncAsync(Of DataTable)(Me, "Consulta 2 · Producción total…", Function() EjecutarConsulta_mando_datos_genericos_produccion_total(inicioMes, inicioMes.AddMonths(1), False), 2000)

            ProgressBar1.Visible = False
            Application.DoEvents()

            UiWait.PrepareForDialog()
            If dtProduccion Is Nothing Then
                MsgBox("No se pudo obtener datos para la consulta 2.")
                Exit Sub
            End If

            Dim resVp2 = MostrarVistaPreviaConsultaProduccionTotal("Mando consulta 2 · Datos genéricos · Producción total", dtProduccion, inicioMes)
            If Not resVp2.Item2 Then Exit Sub
            Dim dtDetalle As DataTable = resVp2.Item1
            If dtDetalle Is Nothing OrElse dtDetalle.Rows.Count = 0 Then Exit Sub

            ProgressBar1.Visible = True
            Dim dtNoImportables As DataTable = Await DodoWaitOverlay.RunFuncAsync(Of DataTable)(Me, "Consulta 2 · No importables…", Function() EjecutarConsulta_mando_datos_genericos_no_importables(), 2000)
            ProgressBar1.Visible = False
            If dtNoImportables Is Nothing Then dtNoImportables = New DataTable()

            Dim rutaExcel As String = Path.Combine(Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\"),
                                                  "datos_genericos_produccion_total_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" & Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx")
            Dim exportador As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
            EjecutarExportacionExcelMando(
                Function() exportador.ExportarConsultaMandoProduccionTotal(
                    dtDetalle,
                    ConstruirResumenPulgadasPorZona(dtDetalle),
                    ConstruirDesglosePulgadasPorZona(dtDetalle),
                    dtNoImportables,
                    ConstruirResumenPulgadasPorZona(dtNoImportables),
                    rutaExcel),
                Function() "Excel generado correctamente:" & vbCrLf & rutaExcel)
        Catch ex As Exception
            ProgressBar1.Visible = False
            UiWait.PrepareForDialog()
            MsgBox("Error ejecutando consulta 2: " & ex.Message)
        Finally
            ProgressBar1.Visible = False
        End Try
    End Sub

    ''' <summary>
    ''' Vista previa de la consulta 2 sobre el estado compartido VistaPreviaConsulta2/EstadoVistaPreviaConsulta2: filtros de periodo (día, semana,
    ''' mes), "Reset proyecto", filtros de cabecera y totales. Devuelve las filas visibles al cerrar y si
    ''' se pidió exportar.
    ''' </summary>
    Private Function MostrarVistaPreviaConsultaProduccionTotal(titulo As String, datosIniciales As DataTable, mesInicial As Date) As Tuple(Of DataTable, Boolean)
        Dim c As New VistaPreviaConsulta2()
        c.estado = New VistaPreviaConsulta2.EstadoVistaPreviaConsulta2 With {
            .resultado = If(datosIniciales, New DataTable()),
            .fn = New Funciones(CStr(_asunto), _auth_id, _id_cliente),
            .esPeriodoDiaOSemana = False,
            .formulario = Me
        }
        Dim aceptado As Boolean = False

        Using frm As New Form()
            frm.Text = titulo
            frm.StartPosition = FormStartPosition.CenterParent
            frm.WindowState = FormWindowState.Maximized

            Dim layout As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 2}
            layout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100.0F))
            layout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            layout.RowStyles.Add(New RowStyle(SizeType.Percent, 100.0F))

            Dim panel As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .AutoSize = True, .WrapContents = True, .Padding = New Padding(8, 6, 8, 6)}

            c.lblTotal = New Label() With {.AutoSize = True, .Font = New Font("Tahoma", 9.0F, FontStyle.Bold), .Margin = New Padding(0, 8, 12, 0)}

            c.cmbTipoPeriodo = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 90}
            c.cmbTipoPeriodo.Items.AddRange(New Object() {"Dia", "Semana", "Mes"})

            c.dtpDia = New DateTimePicker() With {.Format = DateTimePickerFormat.[Short], .Width = 105, .Value = Date.Today}

            c.cmbSemana = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 70}
            For numeroSemana As Integer = 1 To 53
                c.cmbSemana.Items.Add(numeroSemana.ToString(CultureInfo.InvariantCulture))
            Next
            c.cmbSemana.SelectedIndex = 0

            c.cmbInicioSemana = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 115}
            c.cmbInicioSemana.Items.AddRange(New Object() {"Lunes", "Martes", "Miércoles", "Jueves", "Viernes", "Sábado", "Domingo"})
            c.cmbInicioSemana.SelectedIndex = 0

            c.cmbAnio = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 85}
            Dim rangoAnios As Tuple(Of Integer, Integer) = ObtenerRangoAniosParaConsultaProduccion()
            For anio As Integer = rangoAnios.Item1 To rangoAnios.Item2
                c.cmbAnio.Items.Add(anio.ToString(CultureInfo.InvariantCulture))
            Next
            Dim anioInicial As String = mesInicial.Year.ToString(CultureInfo.InvariantCulture)
            If c.cmbAnio.Items.Contains(anioInicial) Then
                c.cmbAnio.SelectedItem = anioInicial
            ElseIf c.cmbAnio.Items.Count > 0 Then
                c.cmbAnio.SelectedIndex = 0
            End If

            c.cmbMes = New ComboBox() With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 130}
            For mes As Integer = 1 To 12
                c.cmbMes.Items.Add(New With {.Id = mes, .Texto = New DateTime(2000, mes, 1).ToString("MMMM", CultureInfo.GetCultureInfo("es-ES"))})
            Next
            c.cmbMes.DisplayMember = "Texto"
            c.cmbMes.ValueMember = "Id"
            c.cmbMes.SelectedIndex = mesInicial.Month - 1

            c.chkSoloFechaSoldado = New CheckBox() With {.Text = "Solo fecha soldado", .AutoSize = True, .Margin = New Padding(8, 10, 8, 0)}

            Dim btnEjecutar As New Button() With {.Text = "Ejecutar", .AutoSize = True}
            Dim btnResetProyecto As New Button() With {.Text = "Reset proyecto", .AutoSize = True, .Margin = New Padding(8, 6, 0, 0)}
            Dim btnQuitarFiltros As New Button() With {.Text = "Quitar filtros", .AutoSize = True, .Margin = New Padding(8, 6, 0, 0)}

            c.bsVista = New BindingSource()
            c.dgv = New DataGridView() With {
                .Name = "dgv_preview_consulta_produccion_total",
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False
            }
            PrepararGridPreviewMando(c.dgv)

            c.refrescarTotal = AddressOf c.ActualizarTotal
            c.actualizarSelectoresPeriodo = AddressOf c.MostrarSelectoresPeriodo
            c.recargar = AddressOf c.EnlazarResultado
            c.limpiarFiltros = AddressOf c.QuitarFiltros

            AddHandler c.cmbTipoPeriodo.SelectedIndexChanged, AddressOf c.OnTipoPeriodoCambiado
            AddHandler btnEjecutar.Click, AddressOf c.OnEjecutarClick
            AddHandler btnResetProyecto.Click, AddressOf c.OnResetProyectoClick
            AddHandler btnQuitarFiltros.Click, Sub(s, ev) c.limpiarFiltros.Invoke()
            AddHandler frm.FormClosing, AddressOf c.OnFormularioCerrando
            AddHandler c.dgv.DataBindingComplete, AddressOf c.OnEnlaceDatosCompletado
            AddHandler c.bsVista.ListChanged, AddressOf c.OnListaCambiada

            ' The opening data is the month passed in, so the period combo starts on "Mes".
            c.cmbTipoPeriodo.SelectedIndex = 2

            panel.Controls.AddRange(New Control() {
                c.lblTotal,
                New Label() With {.Text = "Filtro:", .AutoSize = True, .Margin = New Padding(0, 10, 4, 0)},
                c.cmbTipoPeriodo, c.dtpDia, c.cmbSemana, c.cmbInicioSemana, c.cmbAnio, c.cmbMes, c.chkSoloFechaSoldado,
                btnEjecutar, btnResetProyecto, btnQuitarFiltros
            })
            AnadirBotonesExportacionPreview(panel, frm, Function() ExportarDatosPreviewMando(c.estado.filtradas))

            layout.Controls.Add(panel, 0, 0)
            layout.Controls.Add(c.dgv, 0, 1)
            frm.Controls.Add(layout)

            c.recargar.Invoke()
            aceptado = (frm.ShowDialog(Me) = DialogResult.OK)
        End Using

        ' filtradas holds the rows left visible by the header filters, captured again when the form closed.
        Return Tuple.Create(If(c.estado.filtradas Is Nothing, New DataTable(), c.estado.filtradas.Copy()), aceptado)
    End Function

#End Region

#Region "MANDOS_AUXILIARES"

    ''' <summary>
    ''' Rango semiabierto [desde, hasta) del periodo elegido en la vista previa de la consulta 8.
    ''' "Proyecto" (o cualquier otro texto) deja ambos extremos vacíos. Las semanas empiezan en lunes.
    ''' </summary>
    Private Shared Function ConstruirRangoPeriodoPreview(tipoPeriodo As String, dia As Date, numeroSemana As Integer, anio As Integer, mes As Integer) As Tuple(Of Date?, Date?)
        Select Case If(tipoPeriodo, "")
            Case "Día"
                Return Tuple.Create(CType(dia.Date, Date?), CType(dia.Date.AddDays(1), Date?))
            Case "Semana"
                Return ResumenProyectoConsultas.CalcularRangoSemanaNumero(anio, numeroSemana, DayOfWeek.Monday)
            Case "Mes"
                Dim inicio As New Date(anio, mes, 1)
                Return Tuple.Create(CType(inicio, Date?), CType(inicio.AddMonths(1), Date?))
            Case Else
                Return Tuple.Create(CType(Nothing, Date?), CType(Nothing, Date?))
        End Select
    End Function

    ''' <summary>
    ''' Ajuste común de los grids de mandos tras enlazar: oculta las columnas id_*, parte las cabeceras
    ''' largas en varias líneas y alterna el color de las filas.
    ''' </summary>
    Private Shared Sub ajustargridv2(dgv As DataGridView)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Exit Sub
        OcultarColumnasIdEnGridMando(dgv)
        dgv.ColumnHeadersDefaultCellStyle.WrapMode = DataGridViewTriState.True
        dgv.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        dgv.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(245, 247, 250)
        dgv.RowHeadersVisible = False
    End Sub

    ''' <summary>
    ''' Mantiene el reparto Fill de los mandos, pero da a cada columna visible un peso y un mínimo
    ''' según el contenido de las filas mostradas, para que las columnas de texto largo no queden
    ''' estrechas.
    ''' </summary>
    Private Shared Sub AutoAjustarAnchoColumnasMando(dgv As DataGridView)
        If dgv Is Nothing OrElse dgv.Columns.Count = 0 Then Exit Sub
        Dim anchos As New Dictionary(Of DataGridViewColumn, Integer)()
        For Each col As DataGridViewColumn In dgv.Columns
            If Not col.Visible Then Continue For
            Dim ancho = col.GetPreferredWidth(DataGridViewAutoSizeColumnMode.DisplayedCells, True)
            anchos(col) = Math.Max(AnchoMinimoColumnaMando, Math.Min(ancho, AnchoMaximoColumnaMando))
        Next
        If anchos.Count = 0 Then Exit Sub

        ' The grid allows at most 65535 of total FillWeight, so the weights are scaled down when
        ' there are many columns.
        Dim total As Integer = anchos.Values.Sum()
        Dim escala As Double = If(total > 60000, 60000.0 / total, 1.0)
        For Each par In anchos
            par.Key.MinimumWidth = Math.Min(par.Value, AnchoMinimoColumnaMando * 2)
            par.Key.FillWeight = CSng(Math.Max(1.0, par.Value * escala))
        Next
    End Sub

    ''' <summary>
    ''' Validación del botón "Exportar Excel" de las vistas previas: solo deja cerrar para exportar si
    ''' hay filas; si no, avisa y la vista previa sigue abierta.
    ''' </summary>
    Private Function ExportarDatosPreviewMando(datos As DataTable) As Boolean
        If datos Is Nothing OrElse datos.Rows.Count = 0 Then
            MessageBox.Show(Me, "No hay datos para exportar.", "Exportar Excel", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Validación del botón "Exportar Excel" de la consulta 3: lo exportado es la memoria de la vista
    ''' previa, así que solo se comprueba que el usuario siga teniendo la consulta permitida.
    ''' </summary>
    Private Function ExportarVistaPreviaConsultaPendientesSoldar() As Boolean
        Return ValidarPermisoMandosConsulta(3)
    End Function

    ''' <summary>
    ''' Guarda un resultado de producción como .xlsx en C:\Solvirel_dodom\consultas_mandos, con el
    ''' asunto y la hora en el nombre.
    ''' </summary>
    Private Sub ExportarResultadoProduccion(datos As DataTable, nombreBase As String)
        If datos Is Nothing OrElse datos.Rows.Count = 0 Then Exit Sub
        Dim rutaExcel As String = Path.Combine(Asegurar_directorio_salida("C:\Solvirel_dodom\consultas_mandos\"),
                                              nombreBase & "_" & _asunto.ToString(CultureInfo.InvariantCulture) & "_" & Now.ToString("yyyyMMdd_HHmmss", CultureInfo.InvariantCulture) & ".xlsx")
        Dim exportador As New Formatos_Excel(_asunto, _auth_id, _id_cliente)
        Dim copia As DataTable = datos.Copy()
        EjecutarExportacionExcelMando(
            Function() exportador.ExportarDataTableAExcel(copia, rutaExcel, "Hoja1", nombreBase),
            Function() "Excel generado correctamente:" & vbCrLf & rutaExcel)
    End Sub

    ''' <summary>
    ''' Botón "Volcar producción WDUMP → BD" de la consulta 4: pide confirmación, escribe los huecos en
    ''' una transacción y quita de la vista previa las uniones que quedan soldadas en BD (ya no están
    ''' "soldadas en WDUMP, ausentes en BD"). Después refresca la etiqueta y el botón.
    ''' </summary>
    Private Sub EjecutarVolcadoConsulta4ProduccionDesdePreview(datos As DataTable, btVolcar As Button, lblTotales As Label)
        Dim resumen = ResumirVolcadoConsulta4(datos)
        If resumen.Volcables = 0 Then
            MessageBox.Show(Me, "No hay filas con datos WDUMP que volcar a BD.", "Volcado consulta 4", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        If MessageBox.Show(Me,
                           "Se van a volcar " & resumen.Volcables.ToString(CultureInfo.InvariantCulture) & " uniones a BD (" &
                           resumen.Inserts.ToString(CultureInfo.InvariantCulture) & " altas, " &
                           resumen.Updates.ToString(CultureInfo.InvariantCulture) & " actualizaciones)." & vbCrLf &
                           "Solo se rellenan fechas, soldador y WPS vacíos. ¿Continuar?",
                           "Volcado consulta 4", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            Exit Sub
        End If

        Dim resultado As ResultadoVolcadoConsulta4
        Dim cursorPrevio = Cursor.Current
        Try
            Cursor.Current = Cursors.WaitCursor
            If btVolcar IsNot Nothing Then btVolcar.Enabled = False
            resultado = AplicarVolcadoConsulta4ProduccionBd(datos, _auth_id)
        Catch ex As Exception
            Cursor.Current = cursorPrevio
            If btVolcar IsNot Nothing AndAlso Not btVolcar.IsDisposed Then btVolcar.Enabled = ResumirVolcadoConsulta4(datos).Volcables > 0
            MessageBox.Show(Me, "Error volcando la consulta 4: " & ex.Message, "Volcado consulta 4", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Finally
            Cursor.Current = cursorPrevio
        End Try

        If resultado.Errores = 0 AndAlso resultado.FilasSoldadoCompletado IsNot Nothing AndAlso resultado.FilasSoldadoCompletado.Count > 0 AndAlso
           datos IsNot Nothing AndAlso datos.Columns.Contains("id_union") Then
            Dim soldadas As New HashSet(Of Integer)(resultado.FilasSoldadoCompletado)
            For i As Integer = datos.Rows.Count - 1 To 0 Step -1
                Dim idUnion = LeerEnteroOpcionalCelda(datos.Rows(i), "id_union")
                If idUnion.HasValue AndAlso soldadas.Contains(idUnion.Value) Then datos.Rows.RemoveAt(i)
            Next
        End If

        If lblTotales IsNot Nothing AndAlso Not lblTotales.IsDisposed Then lblTotales.Text = FormatearEtiquetaTotalesConsulta4Volcado(datos)
        If btVolcar IsNot Nothing AndAlso Not btVolcar.IsDisposed Then btVolcar.Enabled = ResumirVolcadoConsulta4(datos).Volcables > 0

        Dim mensaje As String =
            "Altas: " & resultado.Inserts.ToString(CultureInfo.InvariantCulture) & vbCrLf &
            "Actualizaciones: " & resultado.Updates.ToString(CultureInfo.InvariantCulture) & vbCrLf &
            "Sin cambios: " & resultado.Omitidas.ToString(CultureInfo.InvariantCulture) & vbCrLf &
            "Errores: " & resultado.Errores.ToString(CultureInfo.InvariantCulture)
        If resultado.Errores > 0 Then
            mensaje = "Se ha deshecho el volcado completo por errores en algunas filas." & vbCrLf & mensaje
        End If
        MessageBox.Show(Me, mensaje, "Volcado consulta 4", MessageBoxButtons.OK,
                        If(resultado.Errores > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
    End Sub

#End Region

End Class
