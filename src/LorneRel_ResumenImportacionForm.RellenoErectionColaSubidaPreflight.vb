Imports System.Globalization
Imports System.IO

Partial Public Class LorneRel_ResumenImportacionForm
    Inherits System.Windows.Forms.Form

#Region " Fase 2 LorneRel — relleno Erection Progress, cola de subida, preflight"

    ''' <summary>
    ''' Rellena la plantilla Erection Progress (ZIP o Excel) con las fechas del lote y cierra la
    ''' reconciliación del lote con la plantilla recibida y el fichero relleno.
    ''' </summary>
    Private Function RellenarPlantillaErection(rutaEntrada As String, idEnvioLoteSpool As Long, analisis As AnalisisPlantillaErection,
                                               fechasBd As Dictionary(Of String, SpoolFechasExport)) As ResultadoRellenoErection
        ' Un ZIP se resuelve a su libro Excel interior; un Excel vuelve tal cual.
        Dim rutaPlantilla As String = ResolverRutaPlantillaErectionProgress(rutaEntrada)
        Dim resultado As ResultadoRellenoErection = RellenarYGuardarPlantillaErectionProgress(rutaPlantilla, analisis, fechasBd)
        CerrarReconciliacionPlantillaSpools(idEnvioLoteSpool,
                                            Path.GetFileName(rutaEntrada), rutaEntrada,
                                            Path.GetFileName(resultado.RutaSalida), resultado.RutaSalida,
                                            resultado.TotalEnPlantilla, resultado.TotalNoDevueltos)
        Return resultado
    End Function

    ''' <summary>
    ''' Tras cerrar la reconciliación el lote recordado puede haber dejado de estar abierto: se olvida
    ''' y se vuelve a leer el último lote abierto (SOLICITUD_GENERADA) del asunto, 0 si no queda ninguno.
    ''' </summary>
    Private Sub RefrescarEstadoLotesSpool()
        _ultimoIdEnvioLoteSpool = 0
        _ultimoIdEnvioLoteSpool = ResolverIdEnvioLoteSpoolsActivo()
    End Sub

    ''' <summary>Texto resumen de la cola de subida LorneRel del asunto (pendientes / autorizados / subidos / error).</summary>
    Private Function ConsultarEstadoColaSubidaControlCliente(idAsunto As Integer) As String
        Dim cnx As New Conexion(Nothing)
        Try
            AbrirConexionConsultaLarga(cnx)
            Return LorneRel_ColaSubidaForm.ConsultarResumenCola(cnx, idAsunto)
        Finally
            CerrarConexionConsultaLarga(cnx)
        End Try
    End Function

    ''' <summary>
    ''' Escribe en el log los avisos más repetidos del análisis de fase 2 (operaciones sin INSERT ni
    ''' UPDATE cuyo comentario no es de valores coincidentes), agrupados por comentario.
    ''' </summary>
    Private Sub AgregarTopAvisosFase2EnLog(maxAvisos As Integer)
        If _res Is Nothing OrElse _res.OperacionesDml Is Nothing OrElse maxAvisos <= 0 Then Return
        Dim grupos = _res.OperacionesDml.
            Where(Function(o) o IsNot Nothing AndAlso String.Equals(o.ClaseOperacion, "AVISO", StringComparison.OrdinalIgnoreCase)).
            GroupBy(Function(o) If(o.Comentario, "").Trim()).
            OrderByDescending(Function(g) g.Count()).
            Take(maxAvisos).ToList()
        If grupos.Count = 0 Then Return
        AgregarLogFase2("Fase 2: avisos más frecuentes (" & _res.ContadorAvisos.ToString(CultureInfo.InvariantCulture) & " en total):")
        For Each g In grupos
            Dim ejemplo = g.First()
            AgregarLogFase2("  · " & g.Count().ToString(CultureInfo.InvariantCulture) & "× " &
                            If(g.Key.Length = 0, "(sin comentario)", g.Key) &
                            " [ej. línea " & ejemplo.NumLineaFichero.ToString(CultureInfo.InvariantCulture) & ", " & If(ejemplo.TablaDestino, "") & "]")
        Next
    End Sub

    ''' <summary>
    ''' Muestra los bloques del preflight (lista a la izquierda, tabla del bloque a la derecha) y
    ''' devuelve True si el operador continúa. Un preflight ausente, no OK o con filas en estado
    ''' ERROR/CRITICO bloquea el botón de continuar.
    ''' </summary>
    Private Function MostrarDialogoPreflightImportacion(preflight As LorneRelPreflightImportacionResultado) As Boolean
        Dim datos As New DatosDialogoPreflight() With {.preflightMostrado = New PreflightMostrado() With {.resultado = preflight}}
        datos.preflightMostrado.tituloBloque = Function(clave As String) As String
                            Dim dt = If(preflight Is Nothing, Nothing, preflight.ObtenerTabla(clave))
                            Return clave & " (" & If(dt Is Nothing, 0, dt.Rows.Count).ToString(CultureInfo.InvariantCulture) & ")"
                        End Function

        Using dlg As New Form()
            dlg.Text = "LorneRel — preflight importación" &
                If(preflight Is Nothing, "", " (id_fichero " & preflight.IdFichero.ToString(CultureInfo.InvariantCulture) & ")")
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.Size = New Size(1200, 700)

            Dim estado As New EstadoDialogoPreflight(Nothing) With {
                .datos = datos,
                .gridBloque = New DataGridView() With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False,
                                                .AllowUserToDeleteRows = False, .RowHeadersVisible = False,
                                                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells},
                .lblBloque = New Label() With {.Dock = DockStyle.Top, .Height = 24, .Padding = New Padding(6, 4, 0, 0)},
                .btnContinuar = New Button() With {.AutoSize = True, .DialogResult = DialogResult.OK},
                .btnCancelar = New Button() With {.AutoSize = True, .Text = "Cancelar", .DialogResult = DialogResult.Cancel},
                .esBloqueante = EsPreflightBloqueante(preflight)
            }
            estado.mostrarBloque = AddressOf estado.CargarBloque
            estado.actualizarBotonContinuar = AddressOf estado.FijarEstadoBotonContinuar

            Dim claves As List(Of String) = If(preflight Is Nothing OrElse preflight.Tablas Is Nothing,
                                               New List(Of String)(), preflight.Tablas.Keys.ToList())
            Dim lista As New ListBox() With {.Dock = DockStyle.Left, .Width = 280, .IntegralHeight = False}
            For Each clave In claves
                lista.Items.Add(clave)
            Next
            estado.claveSeleccionada = If(claves.Count > 0, claves(0), "")
            AddHandler lista.SelectedIndexChanged, Sub()
                                                       If lista.SelectedItem IsNot Nothing Then estado.mostrarBloque(CStr(lista.SelectedItem))
                                                   End Sub

            Dim lblMensaje As New Label() With {
                .Dock = DockStyle.Top, .Height = 28, .Padding = New Padding(6, 6, 0, 0),
                .Text = If(preflight Is Nothing, "No hay preflight disponible.", If(preflight.Mensaje, ""))
            }
            Dim pnlBotones As New FlowLayoutPanel() With {.Dock = DockStyle.Bottom, .Height = 44,
                                                          .FlowDirection = FlowDirection.RightToLeft, .Padding = New Padding(8)}
            pnlBotones.Controls.Add(estado.btnCancelar)
            pnlBotones.Controls.Add(estado.btnContinuar)

            ' Fill primero: WinForms acopla en orden inverso al de inserción.
            dlg.Controls.Add(estado.gridBloque)
            dlg.Controls.Add(estado.lblBloque)
            dlg.Controls.Add(lista)
            dlg.Controls.Add(lblMensaje)
            dlg.Controls.Add(pnlBotones)
            dlg.AcceptButton = estado.btnContinuar
            dlg.CancelButton = estado.btnCancelar
            AddHandler dlg.Shown, AddressOf estado.AlMostrarDialogo

            Return dlg.ShowDialog(Me) = DialogResult.OK AndAlso Not estado.esBloqueante
        End Using
    End Function

    ''' <summary>True si no hay preflight, no es OK o algún bloque trae filas en estado ERROR o CRITICO.</summary>
    Private Shared Function EsPreflightBloqueante(preflight As LorneRelPreflightImportacionResultado) As Boolean
        If preflight Is Nothing OrElse Not preflight.Ok Then Return True
        If preflight.Tablas Is Nothing Then Return False
        For Each dt As DataTable In preflight.Tablas.Values
            If dt Is Nothing OrElse Not dt.Columns.Contains("estado") Then Continue For
            For Each r As DataRow In dt.Rows
                Dim est = If(r.IsNull("estado"), "", Convert.ToString(r("estado"), CultureInfo.InvariantCulture).Trim())
                If String.Equals(est, "ERROR", StringComparison.OrdinalIgnoreCase) OrElse
                   String.Equals(est, "CRITICO", StringComparison.OrdinalIgnoreCase) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>Datos del preflight mostrado: el resultado y el título de cada bloque.</summary>
    Friend NotInheritable Class PreflightMostrado
        Public resultado As LorneRelPreflightImportacionResultado
        Public tituloBloque As Func(Of String, String)
    End Class

    Friend NotInheritable Class DatosDialogoPreflight
        Public preflightMostrado As PreflightMostrado
    End Class

    Partial Friend NotInheritable Class EstadoDialogoPreflight
        ''' <summary>Al mostrarse el diálogo: carga el bloque seleccionado y fija el estado del botón continuar.</summary>
        Friend Sub InicializarDialogo()
            Me.mostrarBloque(Me.claveSeleccionada)
            Me.actualizarBotonContinuar()
        End Sub
    End Class

#End Region

End Class
