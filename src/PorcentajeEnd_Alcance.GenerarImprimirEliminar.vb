' Partial form logic for scopes ("alcances"): generating one from the last query result, printing
' one to Excel and PDF, deleting one, and starting the catalog load without blocking. Generating
' needs a prior query, because it reads _dtConsulta and _endsConsulta to build the checked
' union/END pairs before saving them with a header describing the filters. _idAlcanceActual links
' the three actions: generating sets it, printing reads it first and falls back to the combo
' selection, and deleting clears it when it points to the removed scope. Both generating and
' printing are refused while «Welding completo» is checked.
Option Strict On
Option Explicit On


Partial Public Class PorcentajeEnd_Alcance
    Inherits Form

    ' Estado interno

    ' =====================================================================
    '   GENERAR ALCANCE
    '   Guarda las combinaciones unión/END marcadas (✓) del último
    '   resultado consultado como alcance asignado al técnico indicado.
    ' =====================================================================
    Private Sub OnGenerar(sender As Object, e As EventArgs)
        ' Returns inside this Try still run the Finally block, so every early exit below also
        ' restores the cursor.
        Try
            ' The null check means a form without this checkbox skips the restriction instead of
            ' failing.
            If chkWeldingCompleto IsNot Nothing AndAlso chkWeldingCompleto.Checked Then
                MsgBox("Con «Welding completo» no se puede generar un alcance.", _
                       vbExclamation)
                Return
            End If

            Dim tec As PorcentajeEndAlcanceConsultas.ItemTecnico = TryCast(cboTecnico.SelectedItem, PorcentajeEndAlcanceConsultas.ItemTecnico)
            If tec Is Nothing Then
                MsgBox("Seleccione un técnico para asignar el alcance.", vbExclamation)
                Return
            End If

            If _dtConsulta Is Nothing OrElse _dtConsulta.Rows.Count = 0 Then
                MsgBox("Consulte primero un resultado antes de generar.", vbExclamation)
                Return
            End If

            ' A null _endsConsulta becomes an empty list, and an empty list falls back to the END
            ' items currently checked in clbEnds, so pairs can still be built when the query
            ' stored no END list.
            Dim endsLista As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo) = If(_endsConsulta, New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)())
            If endsLista.Count = 0 Then endsLista = RecogerEndsMarcados(clbEnds)

            ' Pairs come from the queried DataTable, not from the grid's current view, so the
            ' checked cells of the last query decide what is saved.
            Dim pares As List(Of PorcentajeEndAlcancePersistencia.ParUnionEnd) = _
                PorcentajeEndAlcancePersistencia.ExtraerParesDesdeGrid(_dtConsulta, endsLista)

            If pares.Count = 0 Then
                MsgBox("No hay combinaciones unión/END (✓) para guardar.", vbExclamation)
                Return
            End If

            ' Opcional: con "Generar Seleccionado" marcado, el alcance sólo recoge
            ' las uniones/END plasmadas (seleccionadas) en el grid de resultados.
            Dim soloSeleccion As Boolean = (chkGenerarSeleccion IsNot Nothing AndAlso chkGenerarSeleccion.Checked)
            ' Example: with pairs (union 7, RX) and (union 7, PT) and only the union 7 RX cell
            ' selected, only the RX pair remains. An empty result stops the save rather than
            ' storing an empty scope.
            If soloSeleccion Then
                Dim claves = ClavesCeldasSeleccionadasAlcance()
                If claves.Count = 0 Then
                    MsgBox("«Generar Seleccionado» está activo: seleccione antes en el grid las uniones/END a incluir.", vbExclamation)
                    Return
                End If
                ' Keys are built as "UnionId|columna END", the format of ClavesCeldasSeleccionadasAlcance.
                pares = pares.Where(Function(p) claves.Contains(ClaveCeldaAlcance(p.UnionId, p.Columna))).ToList()
                If pares.Count = 0 Then
                    MsgBox("Lo seleccionado no incluye ninguna combinación unión/END marcada (✓).", vbExclamation)
                    Return
                End If
            End If

            ' If() guards against a Nothing Text. A suggested name is written back to the textbox
            ' so the user sees the name that was saved.
            Dim nombre As String = If(txtNombreAlcance.Text, "").Trim()
            If nombre.Length = 0 Then
                nombre = PorcentajeEndAlcancePersistencia.SugerirNombreAlcance(tec)
                txtNombreAlcance.Text = nombre
            End If

            ' Filtros usados para generar (trazabilidad en cabecera del alcance).
            Dim filtro As PorcentajeEndAlcanceConsultas.FiltroAlcance = ConstruirFiltroDesdeUi()

            ' A technician code of 0 or less is stored as Nothing. The weld date is stored only
            ' when that filter is enabled, and EndsIds records the same END list used to extract
            ' the pairs.
            Dim cab As New PorcentajeEndAlcancePersistencia.DatosCabeceraAlcance() With { _
                .IdAsunto = _asunto, _
                .Nombre = nombre, _
                .CodEmpleado = If(tec.CodEmpleado > 0, CType(tec.CodEmpleado, Integer?), Nothing), _
                .NombreTecnico = tec.Nombre, _
                .CampoTaller = filtro.CampoTaller, _
                .FechaSoldado = If(filtro.FiltrarFechaSoldado, CType(filtro.FechaSoldado, Date?), Nothing), _
                .WeldingCompleto = filtro.WeldingCompleto, _
                .MinCoincidencias = filtro.MinCoincidenciasEnd, _
                .EndsIds = endsLista.Select(Function(x) x.Id).ToList(), _
                .AuthId = _auth_id _
            }

            Cursor = Cursors.WaitCursor
            ' Keeping the new id lets Imprimir use it without reselecting it in the combo.
            Dim idAlcance As Integer = PorcentajeEndAlcancePersistencia.GuardarAlcance(cab, pares)
            _idAlcanceActual = idAlcance

            ' The new id is passed so the refreshed list can point at the scope just saved.
            RefrescarListaAlcancesGuardados(idAlcance)

            lblEstado.Text = "Alcance guardado #" & idAlcance.ToString(Globalization.CultureInfo.InvariantCulture) & _
                " · " & nombre & " · " & pares.Count.ToString(Globalization.CultureInfo.InvariantCulture) & " pares" & _
                If(soloSeleccion, " · solo lo seleccionado", "")
            MsgBox("Alcance generado: " & nombre, vbInformation)
        Catch ex As Exception
            lblEstado.Text = "Error al generar: " & ex.Message
            MsgBox("Error al generar alcance: " & ex.Message, vbExclamation)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ' =====================================================================
    '   IMPRIMIR ALCANCE
    '   Genera el Excel + PDF de las uniones del alcance actual
    '   (recién creado / seleccionado), usando el grid de resultados.
    ' =====================================================================
    Private Sub OnImprimir(sender As Object, e As EventArgs)
        Try
            If chkWeldingCompleto IsNot Nothing AndAlso chkWeldingCompleto.Checked Then
                MsgBox("Con «Welding completo» no se puede imprimir un alcance.", _
                       vbExclamation)
                Return
            End If

            ' A scope generated in this session takes priority over the combo selection.
            Dim idAlcance As Integer = _idAlcanceActual

            ' Si no hay uno recién generado, usar el seleccionado en el combo.
            If idAlcance <= 0 Then
                Dim itSel As PorcentajeEndAlcancePersistencia.ItemAlcanceGuardado = _
                    TryCast(cboAlcancesGuardados.SelectedItem, PorcentajeEndAlcancePersistencia.ItemAlcanceGuardado)
                If itSel IsNot Nothing Then idAlcance = itSel.IdAlcance
            End If

            If idAlcance <= 0 Then
                MsgBox("Debe generar (guardar) el alcance antes de imprimir, o seleccionar uno guardado.", vbExclamation)
                Return
            End If

            Cursor = Cursors.WaitCursor
            lblEstado.Text = "Imprimiendo alcance #" & idAlcance.ToString(Globalization.CultureInfo.InvariantCulture) & "…"
            ' Lets the status label repaint before the blocking print call.
            Application.DoEvents()

            ' Origen = grid de resultados.
            Dim dt As DataTable = TryCast(dgv.DataSource, DataTable)
            Dim cols As List(Of PorcentajeEndAlcancePersistencia.ColumnaExportAlcance) = _
                PorcentajeEndAlcancePersistencia.ColumnasDesdeGrid(dgv)
            ' The call reports failure through the returned text: an empty string means success,
            ' and any other text is shown to the user.
            Dim err As String = PorcentajeEndAlcancePersistencia.ImprimirAlcance( _
                idAlcance, "C:\Solvirel_dodom\alcances\", dt, cols, _tecnicaRxConsulta)

            If err.Length > 0 Then
                MsgBox(err, vbExclamation)
                lblEstado.Text = "Error impresión: " & err
            Else
                lblEstado.Text = "Impresión OK · Excel + PDF en C:\Solvirel_dodom\alcances\"
            End If
        Catch ex As Exception
            MsgBox("Error al imprimir: " & ex.Message, vbExclamation)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the combo's selected scope after a Yes/No confirmation. Nothing is removed if the
    ''' user declines or nothing valid is selected.
    ''' </summary>
    Private Sub OnEliminarAlcance(sender As Object, e As EventArgs)
        Dim it As PorcentajeEndAlcancePersistencia.ItemAlcanceGuardado = _
            TryCast(cboAlcancesGuardados.SelectedItem, PorcentajeEndAlcancePersistencia.ItemAlcanceGuardado)
        If it Is Nothing OrElse it.IdAlcance <= 0 Then
            MsgBox("Seleccione un alcance guardado para eliminar.", vbExclamation)
            Return
        End If

        If MsgBox("¿Eliminar el alcance «" & it.Nombre & "»?", _
                  vbQuestion Or vbYesNo) <> vbYes Then Return

        Try
            PorcentajeEndAlcancePersistencia.EliminarAlcance(it.IdAlcance, _auth_id)
            ' Clearing the id keeps Imprimir from targeting the deleted scope. It then falls back
            ' to the combo selection.
            If _idAlcanceActual = it.IdAlcance Then _idAlcanceActual = 0
            ' Passing 0 refreshes the list without naming a scope to point at, since the deleted
            ' one is gone.
            RefrescarListaAlcancesGuardados(0)
            lblEstado.Text = "Alcance eliminado: " & it.Nombre
        Catch ex As Exception
            MsgBox("Error al eliminar: " & ex.Message, vbExclamation)
        End Try
    End Sub

    ''' <summary>
    ''' As an Async Sub, callers cannot await it: the catalogs load in the background, and an
    ''' exception from the load is raised on the UI context instead of reaching the caller.
    ''' </summary>
    Private Async Sub IniciarCargaCatalogosAsync()
        Await CargarCatalogosInicialesAsync()
    End Sub

End Class
