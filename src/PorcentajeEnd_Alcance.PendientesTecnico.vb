' Two event handlers of the form. The first loads, on a background thread, the pending-work table
' and END list for the technician chosen in the combo. It then replaces the form's query state
' with them, sets pending-technician mode and rebinds the grid. The field _consultaEnCurso works
' as a reentrancy guard, and both buttons stay disabled until the Finally block runs. The second
' builds task contexts from the current grid row: an ALCANCE entry, plus REMESA and INFORME
' entries when their codes resolve to positive ids. It passes them to the new-task dialog.
Imports System.Data.Common
Imports System.Diagnostics.Eventing.Reader
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Security.Principal
Imports ICSharpCode.SharpZipLib.Zip
Imports MySqlConnector
Imports DataGridViewAutoFilter
Imports System.Security

Partial Public Class PorcentajeEnd_Alcance
    Inherits Form


    Private Async Sub OnPendienteTecnico(sender As Object, e As EventArgs)
        ' The flag is set before the first Await, so a second click during a load returns here
        ' instead of starting a parallel query.
        If _consultaEnCurso Then Return

        Dim tec = TryCast(cboTecnico.SelectedItem, PorcentajeEndAlcanceConsultas.ItemTecnico)
        ' A null item or a null Nombre both become an empty string, which the length check then
        ' rejects.
        Dim tecnicoSeleccionado As String = If(tec Is Nothing, "", (If(tec.Nombre, "")).Trim())
        If tecnicoSeleccionado.Length = 0 Then
            MsgBox("Selecciona antes un técnico en el combo (zona + remesa).", vbInformation)
            Return
        End If

        _consultaEnCurso = True
        Try
            If btPendienteTecnico IsNot Nothing Then btPendienteTecnico.Enabled = False
            If btConsultar IsNot Nothing Then btConsultar.Enabled = False
            lblEstado.Text = "Consultando pendiente de " & tecnicoSeleccionado & "…"

            ' Copied to a local so the background lambda uses the value from click time, not the
            ' field itself.
            Dim asunto As Integer = _asunto
            ' Both loads run on a thread-pool thread, and the anonymous object carries both
            ' results back to the UI thread after the Await.
            Dim res = Await Task.Run(Function()
                                         Dim dtPend As DataTable = PorcentajeEndAlcancePersistencia.CargarGridPendienteTecnico(asunto, tecnicoSeleccionado)
                                         Dim endsPend As List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo) = PorcentajeEndAlcancePersistencia.CargarEndsPendienteTecnico(asunto, tecnicoSeleccionado)
                                         Return New With {.Dt = dtPend, .Ends = endsPend}
                                     End Function)

            ' The form may have been closed while the query ran, so no controls are touched after
            ' that.
            If IsDisposed Then Return
            Dim dtNuevo As DataTable = res.Dt

            _dtConsulta = dtNuevo
            ' Each list gets its own copy of the loaded ENDs, so changing one does not change the
            ' other.
            _endsConsulta = New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)(res.Ends)
            _endsColumnasConsulta = New List(Of PorcentajeEndAlcanceConsultas.ItemCatalogo)(res.Ends)
            _tecnicaRxConsulta = ""
            _idAlcanceActual = 0
            _modoPendienteTecnico = True

            DescongelarColumnas(dgv)
            dgv.DataSource = Nothing
            dgv.DataSource = dtNuevo
            AplicarColumnasGrid(dgv)
            ' The column stays in the table but is hidden after AplicarColumnasGrid has set up the
            ' grid.
            If dgv.Columns.Contains("ends_alcance") Then dgv.Columns("ends_alcance").Visible = False
            ActualizarConteoGrid()
            lblEstado.Text = "Pendiente de " & tecnicoSeleccionado & " · filas " & dtNuevo.Rows.Count.ToString(CultureInfo.InvariantCulture) & " · sin remesa ni informe · END por requerido de la unión"
        Catch ex As Exception
            If Not IsDisposed Then
                lblEstado.Text = "Error: " & ex.Message
                MsgBox("Error en Pendiente Técnico: " & ex.Message, vbExclamation)
            End If
        Finally
            ' This runs on success, on error and on the disposed early return, so the guard never
            ' stays stuck.
            _consultaEnCurso = False
            If Not IsDisposed Then
                If btPendienteTecnico IsNot Nothing Then btPendienteTecnico.Enabled = True
                If btConsultar IsNot Nothing Then btConsultar.Enabled = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Abre Nueva Tarea personal con contexto desde fila actual de Alcance.
    ''' </summary>
    Private Async Sub OnAnadirTareaPendienteAlcance(sender As Object, e As EventArgs)
        ' IsNewRow excludes the blank append row, which has no data to read.
        If dgv Is Nothing OrElse dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.IsNewRow Then
            MsgBox("Seleccione una fila del grid.", vbInformation)
            Return
        End If

        Dim fila = dgv.CurrentRow
        Dim iso As String = LeerTextoFila(fila, "isometrico")

        Dim fNT As New Funciones(_asunto.ToString(CultureInfo.InvariantCulture), _auth_id, _id_cliente.ToString(CultureInfo.InvariantCulture))

        Dim ctxList As New List(Of MiActividadTareasConsultas.ContextoNuevaTarea) From {
            New MiActividadTareasConsultas.ContextoNuevaTarea() With {
                .OrigenTipo = "ALCANCE",
                .IdUnion = LeerEnteroFila(fila, "id_union"),
                .IdEnd = LeerEnteroFila(fila, "id_end_muestreo"),
                .CodIsometrico = iso,
                .Referencia = MiActividadTareasConsultas.ReferenciaUnion(iso, LeerTextoFila(fila, "uniones"), LeerTextoFila(fila, "muestreo"))}}

        Dim remesa As String = LeerTextoFila(fila, "remesa")
        Dim idRem As Integer = MiActividadTareasConsultas.ResolverIdRemesaPorCodigo(fNT, _asunto, remesa)
        ' Only a positive id adds a REMESA context, so an empty or unknown remesa code leaves just
        ' the ALCANCE entry.
        If idRem > 0 Then
            ctxList.Add(New MiActividadTareasConsultas.ContextoNuevaTarea() With {
                .OrigenTipo = "REMESA",
                .IdEndRemesa = idRem,
                .Referencia = MiActividadTareasConsultas.ReferenciaRemesa(remesa)})
        End If

        Dim informeCod As String = LeerTextoFila(fila, "informe")
        Dim idInf As Integer = MiActividadTareasConsultas.ResolverIdInformePorCodigo(fNT, _asunto, informeCod)
        If idInf > 0 Then
            ctxList.Add(New MiActividadTareasConsultas.ContextoNuevaTarea() With {
                .OrigenTipo = "INFORME",
                .IdEndInforme = idInf,
                .Referencia = MiActividadTareasConsultas.ReferenciaInforme(informeCod)})
        End If

        Dim mensaje As String = Await MiActividadDlgTarea.NuevaAsync(Me, fNT, _auth_id, _asunto, ctxList)
        ' An empty message from the dialog leaves the status label unchanged.
        If mensaje <> "" AndAlso lblEstado IsNot Nothing Then lblEstado.Text = mensaje
    End Sub

End Class
