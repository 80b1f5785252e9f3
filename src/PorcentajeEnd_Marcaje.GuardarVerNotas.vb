' Backs the form's operational-note features: a quick filter by END code and text, a view of the
' open notes that match the current filter context, and saving new or edited notes. Each event
' handler reads the in-memory list _notasOperativas, passes it to
' PorcentajeEndNotaOperativaConsultas for filtering or saving, and shows the result in a message
' or a dialog. After a dialog asks for a reload, or after a save succeeds,
' CargarNotasOperativasAsync fetches the list again. A union-scoped note is saved as one record
' per union/END pair, and pairs already written are remembered until the whole save succeeds.
Imports System.Threading.Tasks
Imports DocumentFormat.OpenXml.Drawing
Imports MySqlConnector
Imports JalnoVio.UnionesAutoPreparationService


Partial Public Class PorcentajeEnd_Marcaje
    Inherits System.Windows.Forms.Form

    ' Union/END pairs already saved for the note being captured, so a repeated save does not store them twice.
    Private ReadOnly _paresNotaGuardados As New HashSet(Of String)(StringComparer.Ordinal)


    ''' <summary>
    ''' Lists the notes that match the selected END code and combo text, using the same marking
    ''' context as OnVerNotas, and reloads the list only if the dialog reports changes.
    ''' </summary>
    Private Async Sub OnFiltroNotasRapido(sender As Object, e As EventArgs)
        Dim endCodigo = CodEndPct100SeleccionadoTexto()
        Dim textoFiltro = ""
        If cboFiltroNotaTexto IsNot Nothing AndAlso cboFiltroNotaTexto.SelectedItem IsNot Nothing Then
            ' The "—" item means no text filter, so the message and title below leave it out, just
            ' as they do for an empty string.
            textoFiltro = Convert.ToString(cboFiltroNotaTexto.SelectedItem, System.Globalization.CultureInfo.InvariantCulture).Trim()
        End If

        Dim ctx = ConstruirContextoNotasMarcaje()
        Dim candidatas = PorcentajeEndFiltrosRapidosConsultas.FiltrarNotasRapido(_notasOperativas, endCodigo, textoFiltro, ctx)

        If candidatas.Count = 0 Then
            MessageBox.Show("No hay notas abiertas para END " & If(endCodigo <> "", endCodigo, "(todos)") &
                If(textoFiltro <> "" AndAlso textoFiltro <> "—", " y texto «" & textoFiltro & "»", "") & ".",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim titulo = "Notas operativas"
        If endCodigo <> "" Then titulo &= " · " & endCodigo
        If textoFiltro <> "" AndAlso textoFiltro <> "—" Then titulo &= " · " & textoFiltro

        Dim opts = New PorcentajeEndDlgListaFiltrada.Opciones With {
            .Titulo = titulo,
            .Resumen = candidatas.Count.ToString(System.Globalization.CultureInfo.InvariantCulture) & " nota(s) abierta(s)",
            .Notas = candidatas,
            .EsPendienteProduccion = True
        }
        Dim res = PorcentajeEndDlgListaFiltrada.Mostrar(Me, opts)
        If res.Recargar Then Await CargarNotasOperativasAsync()
    End Sub


    Private Async Sub OnVerNotas(sender As Object, e As EventArgs)
        ' Only open notes reach the context filter, so closed notes never show in this dialog.
        Dim abiertas = _notasOperativas.Where(Function(n) n.Abierta).ToList()
        Dim ctx = ConstruirContextoNotasMarcaje()
        Dim filtradas = PorcentajeEndNotaOperativaConsultas.FiltrarPorContexto(abiertas, ctx)
        If filtradas.Count = 0 Then
            MessageBox.Show(
                "No hay notas abiertas para el contexto actual." & vbCrLf & vbCrLf &
                "Filtre un informe, remesa, isométrico o circuito, seleccione uniones en el detalle, o pulse «Ver uniones».",
                Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim textoContexto = PorcentajeEndNotaOperativaConsultas.FormatearResumenNotasContexto(filtradas, ctx)
        ' The button stays disabled while the modal dialog and any reload run, and Finally enables
        ' it again even if either throws.
        btVerNotas.Enabled = False
        Try
            Dim resNotas = PorcentajeEndDlgNotasMarcaje.Mostrar(Me, filtradas, textoContexto, _funciones, _auth_id)
            If resNotas.Recargar Then
                Await CargarNotasOperativasAsync()
            End If
            ' Editing starts after the reload, so the note is looked up in the refreshed list.
            If resNotas.IdNotaEditar > 0 Then
                MostrarEdicionNota(resNotas.IdNotaEditar)
            End If
        Finally
            btVerNotas.Enabled = True
        End Try
    End Sub


    Private Async Sub OnGuardarNota(sender As Object, e As EventArgs)
        If _funciones Is Nothing Then Return
        btGuardarNota.Enabled = False
        Try
            Dim ambito = AmbitoDesdeComboNota()
            Dim prioridad = cboNotaPrioridad.SelectedIndex
            ' The combo index starts at 0 and the stored priority starts at 1, so the first item
            ' is saved as 1.
            Dim prioridadBd = prioridad + 1
            Dim fechaLimite As DateTime? = If(chkNotaFechaLimite.Checked,
                CType(dtpNotaFechaLimite.Value.Date, Date?), CType(Nothing, Date?))
            Dim texto = txtNotaTexto.Text

            ' An edit changes only the text, priority and deadline, and leaves the note's scope
            ' and unions as they were.
            If _notaEditandoId > 0 Then
                Dim errorEdicion = Await PorcentajeEndNotaOperativaConsultas.ActualizarAbiertaAsync(
                    _funciones, _notaEditandoId, texto, prioridadBd, fechaLimite)
                If errorEdicion <> "" Then
                    MessageBox.Show(errorEdicion, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
            Else
                Dim paresUnion = RecogerParesUnionParaNota()
                ' Two checks: the first catches no selected detail rows, the second catches rows
                ' whose END could not be resolved. In the pivot grid the END comes from the END
                ' combo.
                If ambito = "UNION" AndAlso RecogerFilasDetalleParaNota().Count = 0 Then
                    MessageBox.Show("Seleccione al menos una unión en el detalle.", Me.Text,
                        MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                If ambito = "UNION" AndAlso paresUnion.Count = 0 Then
                    MessageBox.Show(
                        If(EsDetallePivotGrid(),
                            "Seleccione un END en el combo (END) para asociar la nota a la unión.",
                            "No se pudo obtener el END de la unión seleccionada."),
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                Dim idRemesa = IdRemesaSeleccionada()
                Dim idInforme = IdInformeSeleccionado()
                Dim isoNota = CodigoIsometricoNotaContexto()
                Dim circuitoNota = CodigoCircuitoNotaContexto()

                ' Validation sees only the first union/END pair, and 0 when there is none. The
                ' other pairs are checked only by the save itself.
                Dim errorNota = PorcentajeEndNotaOperativaConsultas.ValidarNuevaNota(ambito, texto,
                    If(paresUnion.Count > 0, paresUnion(0).Item1, 0),
                    If(paresUnion.Count > 0, paresUnion(0).Item2, 0),
                    idRemesa, idInforme, isoNota, circuitoNota)
                If errorNota <> "" Then
                    MessageBox.Show(errorNota, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                If ambito = "UNION" Then
                    For Each par In paresUnion
                        ' The key joins union, END, priority, deadline and text. For example,
                        ' union 15, END 3, priority 2, no deadline and text "fuga" gives
                        ' "15|3|2||fuga". Changing any of these parts makes every pair count as
                        ' unsaved again.
                        Dim clavePar = Convert.ToString(par.Item1, System.Globalization.CultureInfo.InvariantCulture) & "|" &
                            Convert.ToString(par.Item2, System.Globalization.CultureInfo.InvariantCulture) & "|" &
                            prioridadBd.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" &
                            If(fechaLimite.HasValue, fechaLimite.Value.ToString("yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture), "") & "|" & texto
                        ' Skips pairs stored by an earlier attempt, so a retry after a partial
                        ' failure does not write duplicates.
                        If _paresNotaGuardados.Contains(clavePar) Then Continue For
                        Dim codigosAmbitoUnion = ResolverCodigosAmbitoNotaUnion(par.Item1)
                        Dim resUnion = Await PorcentajeEndNotaOperativaConsultas.GuardarNuevaAsync(
                            _funciones, _auth_id, _asunto, ambito, texto, prioridadBd, fechaLimite,
                            par.Item1, par.Item2, 0, 0, codigosAmbitoUnion.Item1, codigosAmbitoUnion.Item2)
                        ' Returning here keeps the pairs saved so far in the set and leaves the
                        ' capture panel open, so the next save continues from the failed pair.
                        If resUnion.Item2 <> "" Then
                            MessageBox.Show(resUnion.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Return
                        End If
                        _paresNotaGuardados.Add(clavePar)
                    Next
                Else
                    ' Notes not scoped to a union pass 0 for union and END and take their scope
                    ' from the selected remesa, informe, isometric and circuit.
                    Dim resNota = Await PorcentajeEndNotaOperativaConsultas.GuardarNuevaAsync(
                        _funciones, _auth_id, _asunto, ambito, texto, prioridadBd, fechaLimite, 0, 0,
                        idRemesa, idInforme, isoNota, circuitoNota)
                    If resNota.Item2 <> "" Then
                        MessageBox.Show(resNota.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return
                    End If
                End If
            End If

            ' Capture state is cleared only after every write succeeded, because each failure path
            ' above returns before this point.
            _notasCapturaAbierta = False
            _notaEditandoId = 0
            _paresNotaGuardados.Clear()
            pnlNotasCaptura.Visible = False
            Await CargarNotasOperativasAsync()
        Finally
            btGuardarNota.Enabled = True
        End Try
    End Sub


    Private Async Function CargarNotasOperativasAsync() As Task
        ' No asunto or no connection helper means there is nothing to load, and the current list
        ' stays as it is.
        If _funciones Is Nothing OrElse _asunto <= 0 Then Return
        ' The query runs on a worker thread, and the result is assigned through EjecutarEnUi so
        ' that the form field is written on the UI side.
        Dim notas = Await Task.Run(Function() PorcentajeEndNotaOperativaConsultas.CargarActuales(_funciones, _asunto))
        EjecutarEnUi(Sub() _notasOperativas = notas)
    End Function
End Class
