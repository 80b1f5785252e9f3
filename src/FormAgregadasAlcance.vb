''' <summary>
''' Ventana que muestra las demás uniones del mismo grupo de muestreo. Permite cambiar la portadora del
''' muestreo del grupo a una unión agregada. La ventana solo presenta y valida; el cambio lo hace la capa de acciones.
''' </summary>
Friend Class FormAgregadasAlcance
    Inherits Form

    ''' <summary>
    ''' Rows of the group that feed three readers: the grid binds to this table directly, the
    ''' carrier search scans it for marked or suggested rows, and the technique warning looks up the
    ''' current carrier's technique in it.
    ''' </summary>
    Private ReadOnly _dt As DataTable
    Private ReadOnly _idAsunto As Integer
    Private ReadOnly _authId As String
    Private ReadOnly _idCliente As Integer
    Private ReadOnly _idUnionOrigen As Integer
    Private ReadOnly _idEnd As Integer
    ''' <summary>
    ''' Carrier as received from the caller; zero or negative means none was given, which sends both
    ''' the header and the change handler to search the table instead.
    ''' </summary>
    Private ReadOnly _idUnionPortadora As Integer
    Private ReadOnly _codPortadora As String
    Private ReadOnly _codUnionOrigen As String

    ''' <summary>
    ''' Kept as fields because the binding handler and the change handler both read the grid and the
    ''' button after construction.
    ''' </summary>
    Private dgv As DataGridView
    Private btCambiar As Button
    Private lblInfo As Label

    ''' <summary>
    ''' True si el usuario cambió la portadora del muestreo del grupo: entonces el llamante debe volver a cargar el grupo.
    ''' </summary>
    Public Property PortadoraCambiada As Boolean

    ''' <summary>
    ''' Null strings become empty here, and the codes are also trimmed, so later code can test
    ''' Length without checking for Nothing.
    ''' </summary>
    Public Sub New(dt As DataTable, idAsunto As Integer, authId As String, idCliente As Integer, idUnionOrigen As Integer, idEnd As Integer, idUnionPortadora As Integer, codPortadora As String, codUnionOrigen As String)
        _dt = dt
        _idAsunto = idAsunto
        _authId = If(authId, "")
        _idCliente = idCliente
        _idUnionOrigen = idUnionOrigen
        _idEnd = idEnd
        _idUnionPortadora = idUnionPortadora
        _codPortadora = If(codPortadora, "").Trim()
        _codUnionOrigen = If(codUnionOrigen, "").Trim()

        Text = "Agregadas del grupo · muestreo"
        StartPosition = FormStartPosition.CenterParent
        MinimizeBox = False
        MaximizeBox = True
        ShowInTaskbar = False
        Width = 920
        Height = 480

        ConstruirUi()
    End Sub

    Private Sub ConstruirUi()
        Dim tlp As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 3, .Padding = New Padding(8)}
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 36))
        tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))

        ' Si el grupo aún no tiene portadora, se busca la marcada o, si no hay, la sugerida del batch,
        ' y así esta pantalla queda abierta para cambiarla.
        Dim idP As Integer = _idUnionPortadora
        ' Rows are read only when no carrier id was passed in; a carrier passed in keeps the flag
        ' True and shows the first header text.
        Dim codP As String = _codPortadora
        ' Stays True unless the search returns a suggested, unmarked row, which switches the
        ' header to the suggested-carrier wording.
        Dim sinPortadora As Boolean = True
        If idP <= 0 Then BuscarPortadoraEfectiva(idP, codP, sinPortadora)

        ' Header label: the code if there is one, otherwise "#" plus the id, for example id 57
        ' with no code gives "#57", and "?" when neither is known.
        Dim etiquetaP As String = If(codP.Length > 0, codP, If(idP > 0, "#" & idP.ToString(Globalization.CultureInfo.InvariantCulture), "?"))
        lblInfo = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = Drawing.ContentAlignment.MiddleLeft,
            .Font = New Font("Tahoma", 8.25F),
            .Text = If(sinPortadora, "Batch de la portadora «", "Batch sin portadora, sugerida «") & etiquetaP & "»" & If(String.IsNullOrWhiteSpace(LeerBatchDeDt(_dt)), "", " · " & LeerBatchDeDt(_dt)) & " · origen " & If(_codUnionOrigen.Length > 0, _codUnionOrigen, "#" & _idUnionOrigen.ToString(Globalization.CultureInfo.InvariantCulture)) & ". Revise «Otros END pend.» y, si conviene, cambie la portadora a una agregada."
        }

        dgv = New DataGridView()
        ' The properties set on the next lines come after this call, so they override anything it
        ' set for those same properties.
        PorcentajeEndGridEstilo.PrepararGrid(dgv, "pe_alcance_agregadas")
        dgv.Dock = DockStyle.Fill
        dgv.ReadOnly = True
        dgv.MultiSelect = False
        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
        dgv.DataSource = _dt

        ' Columns are generated when the table is bound, so hiding and renaming has to wait for
        ' this event instead of running right away.
        AddHandler dgv.DataBindingComplete, AddressOf OnGridBound

        Dim fp As New FlowLayoutPanel() With {.Dock = DockStyle.Fill, .FlowDirection = FlowDirection.RightToLeft, .WrapContents = False, .Padding = New Padding(0)}

        ' DialogResult Cancel lets this button, and Esc through CancelButton, close the dialog
        ' without the change handler.
        Dim btCerrar As New Button() With {.Text = "Cerrar", .Width = 90, .Height = 28, .DialogResult = DialogResult.Cancel, .Margin = New Padding(4, 4, 0, 0)}
        btCambiar = New Button() With {.Text = "Cambiar portadora a la seleccionada", .Width = 240, .Height = 28, .Margin = New Padding(4, 4, 0, 0)}
        AddHandler btCambiar.Click, AddressOf OnCambiarPortadora
        ' With right-to-left flow the first control added sits at the far right, so Close ends up
        ' rightmost and the change button to its left.
        fp.Controls.Add(btCerrar)
        fp.Controls.Add(btCambiar)

        tlp.Controls.Add(lblInfo, 0, 0)
        tlp.Controls.Add(dgv, 0, 1)
        tlp.Controls.Add(fp, 0, 2)
        Controls.Add(tlp)
        CancelButton = btCerrar
    End Sub

    Private Shared Function LeerBatchDeDt(dt As DataTable) As String
        ' The batch is read from the first row only, and an empty string makes the header leave
        ' out the batch part.
        If dt Is Nothing OrElse dt.Rows.Count = 0 OrElse Not dt.Columns.Contains("batch_no_ep") Then Return ""
        Return Convert.ToString(dt.Rows(0)("batch_no_ep"), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>Oculta columnas técnicas y pone cabeceras frecuentes.</summary>
    Private Sub OnGridBound(ByVal sender As Object, ByVal e As DataGridViewBindingCompleteEventArgs)
        If dgv Is Nothing OrElse dgv.Columns Is Nothing Then Exit Sub

        For Each colName As String In New String() {
            "id_union",
            "id_batch",
            "id_end",
            "id_union_ensayo",
            "id_union_ensayo_recomendada",
            "marcado",
            "en_remesa",
            "cod_portadora"
        }
            ' Hidden columns stay in the table and in the grid, so the change handler can still
            ' read id_union, id_end, id_union_ensayo and cod_portadora from the selected row's
            ' cells.
            If dgv.Columns.Contains(colName) Then dgv.Columns(colName).Visible = False
        Next

        If dgv.Columns.Contains("isometrico") Then dgv.Columns("isometrico").HeaderText = "Isométrico"
        If dgv.Columns.Contains("spool") Then dgv.Columns("spool").HeaderText = "Spool"
        If dgv.Columns.Contains("uniones") Then dgv.Columns("uniones").HeaderText = "Unión"
        If dgv.Columns.Contains("rol") Then dgv.Columns("rol").HeaderText = "Rol"
        If dgv.Columns.Contains("end_muestreo") Then dgv.Columns("end_muestreo").HeaderText = "END muestreo"
        If dgv.Columns.Contains("tecnica") Then dgv.Columns("tecnica").HeaderText = "Técnica"
        If dgv.Columns.Contains("batch_no_ep") Then dgv.Columns("batch_no_ep").HeaderText = "Batch"
        If dgv.Columns.Contains("otros_end_pendientes") Then dgv.Columns("otros_end_pendientes").HeaderText = "Otros END pend."
    End Sub

    ''' <summary>
    ''' Busca la unión portadora del batch cuando el grupo aún no la tiene: primero la marcada y, si no hay,
    ''' la sugerida. Así el selector queda siempre abierto para poder cambiarla. Devuelve si la encontrada
    ''' estaba marcada.
    ''' </summary>
    Private Sub BuscarPortadoraEfectiva(ByRef idPortadora As Integer, ByRef codPortadora As String, ByRef estaMarcada As Boolean)
        ' With no rows the ByRef arguments stay as the caller set them, so the caller's id remains
        ' zero or below and the flag keeps its starting value.
        If _dt Is Nothing OrElse _dt.Rows.Count = 0 Then Exit Sub

        Dim filaMarcada As DataRow = Nothing
        Dim filaSugerida As DataRow = Nothing

        For Each fila As DataRow In _dt.Rows
            ' Only the first matching row of each kind is kept; a row counts as marked when its
            ' marcado value reads as exactly 1.
            If filaMarcada Is Nothing AndAlso LeerEntero(fila, "marcado") = 1 Then filaMarcada = fila
            If filaSugerida Is Nothing AndAlso String.Equals(LeerTexto(fila, "rol"), "Sugerida", StringComparison.OrdinalIgnoreCase) Then filaSugerida = fila
        Next

        ' A marked row wins over a suggested one, even when the suggested row comes earlier in the
        ' table.
        Dim fila2 As DataRow = If(filaMarcada, filaSugerida)
        If fila2 Is Nothing Then Exit Sub

        idPortadora = LeerEntero(fila2, "id_union")
        ' A zero or unreadable id is written back to the caller, but the code and the flag are
        ' left unchanged.
        If idPortadora <= 0 Then Exit Sub

        codPortadora = LeerTexto(fila2, "uniones")
        ' False only when the result came from the suggested row, which the callers show as a
        ' group without a marked carrier.
        estaMarcada = (filaMarcada IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Cambiar la portadora puede pasar el muestreo a otra técnica. Devuelve el matiz que se añade al aviso
    ''' de confirmación, o vacío si la nueva técnica es la misma.
    ''' </summary>
    Private Function AvisoCambioTecnica(idPortadora As Integer, tecnicaNueva As String, codPortadora As String, codNueva As String) As String
        ' Without a new technique there is nothing to compare, so no warning is added.
        If _dt Is Nothing OrElse tecnicaNueva = "" Then Return ""
        Dim tecnicaActual As String = ""
        For Each fila As DataRow In _dt.Rows
            ' The first row whose id_union equals the current carrier supplies the current
            ' technique; if no row matches, it stays empty and no warning is given.
            If LeerEntero(fila, "id_union") = idPortadora Then
                tecnicaActual = LeerTexto(fila, "tecnica")
                Exit For
            End If
        Next
        ' The comparison ignores case, so "RT" and "rt" count as the same technique and produce no
        ' warning.
        If tecnicaActual = "" OrElse String.Equals(tecnicaActual, tecnicaNueva, StringComparison.OrdinalIgnoreCase) Then Return ""

        Return vbCrLf & vbCrLf & "Ojo: «" & codNueva & "» es " & tecnicaNueva & " y «" & codPortadora & "» es " & tecnicaActual & ". El muestreo del grupo pasa a hacerse con otra técnica."
    End Function

    Private Shared Function LeerEntero(fila As DataRow, columna As String) As Integer
        ' A missing column, a null row or DBNull all give 0, the same value the callers treat as
        ' "no id".
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(columna) OrElse IsDBNull(fila(columna)) Then Return 0
        Dim aux As Integer = 0
        ' A failed parse leaves aux at 0; NumberStyles.Integer allows no decimal point, so text
        ' such as "3.5" also gives 0.
        Integer.TryParse(Convert.ToString(fila(columna), Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, aux)
        Return aux
    End Function

    Private Shared Function LeerTexto(fila As DataRow, columna As String) As String
        If fila Is Nothing OrElse Not fila.Table.Columns.Contains(columna) OrElse IsDBNull(fila(columna)) Then Return ""
        Return Convert.ToString(fila(columna), Globalization.CultureInfo.InvariantCulture).Trim()
    End Function

    ''' <summary>
    ''' Pasa el muestreo del grupo desde la portadora actual a la unión seleccionada. El cambio lo hace
    ''' la capa de acciones; la ventana solo valida la selección y recibe el resultado.
    ''' </summary>
    Private Async Sub OnCambiarPortadora(ByVal sender As Object, ByVal e As EventArgs)
        ' The grid allows a single selection only, so CurrentRow is the target; the placeholder
        ' row for new entries is rejected like an empty selection.
        If dgv Is Nothing OrElse dgv.CurrentRow Is Nothing OrElse dgv.CurrentRow.IsNewRow Then
            MsgBox("Seleccione la unión que será la nueva portadora.", MsgBoxStyle.Information)
            Exit Sub
        End If

        Dim filaSelec As DataGridViewRow = dgv.CurrentRow
        Dim idNueva As Integer = 0
        ' A value that cannot be parsed leaves idNueva at 0 and is rejected on the next line.
        Int32.TryParse(Convert.ToString(filaSelec.Cells("id_union").Value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idNueva)
        If idNueva <= 0 Then
            MsgBox("Unión no válida.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        Dim codNueva As String = Convert.ToString(filaSelec.Cells("uniones").Value, Globalization.CultureInfo.InvariantCulture).Trim()

        ' This first check uses the row's own role text, before any carrier id is worked out.
        If String.Equals(Convert.ToString(filaSelec.Cells("rol").Value, Globalization.CultureInfo.InvariantCulture).Trim(), "Portadora", StringComparison.OrdinalIgnoreCase) Then
            MsgBox("La unión seleccionada ya es la portadora.", MsgBoxStyle.Information)
            Exit Sub
        End If

        Dim idPortadora As Integer = _idUnionPortadora
        Dim codPortadora As String = _codPortadora
        ' Fallbacks when no carrier was passed in: the id comes from the selected row's
        ' id_union_ensayo and the code from its cod_portadora column.
        If idPortadora <= 0 Then Int32.TryParse(Convert.ToString(filaSelec.Cells("id_union_ensayo").Value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idPortadora)
        If String.IsNullOrWhiteSpace(codPortadora) Then codPortadora = Convert.ToString(filaSelec.Cells("cod_portadora").Value, Globalization.CultureInfo.InvariantCulture).Trim()

        ' Grupo sin portadora marcada: se toma la sugerida y la seleccionada pasa a ser la portadora marcada del muestreo.
        Dim sinPortadora As Boolean = True
        ' Searched only when neither the constructor nor the selected row gave an id; it may clear
        ' the flag if the only candidate is the suggested row.
        If idPortadora <= 0 Then BuscarPortadoraEfectiva(idPortadora, codPortadora, sinPortadora)
        If idPortadora <= 0 Then
            MsgBox("Este grupo no tiene todavía ni portadora ni sugerida, así que no hay ensayo que mover." & vbCrLf & "Marque el END en la unión que quiera y quedará como portadora del grupo.", MsgBoxStyle.Information)
            Exit Sub
        End If
        ' With no code, the carrier is named "#" plus its id in the messages and in the call to
        ' the actions layer.
        If String.IsNullOrWhiteSpace(codPortadora) Then codPortadora = "#" & idPortadora.ToString(Globalization.CultureInfo.InvariantCulture)

        ' A second check by id, for a carrier whose row does not carry the "Portadora" role text.
        If idNueva = idPortadora Then
            MsgBox("La unión seleccionada ya es la portadora.", MsgBoxStyle.Information)
            Exit Sub
        End If

        Dim idEnd As Integer = _idEnd
        ' As with the carrier, the END id falls back to the selected row's id_end column when the
        ' constructor gave none.
        If idEnd <= 0 Then Int32.TryParse(Convert.ToString(filaSelec.Cells("id_end").Value, Globalization.CultureInfo.InvariantCulture), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, idEnd)
        If idEnd <= 0 Then
            MsgBox("No se pudo determinar el END de muestreo del batch.", MsgBoxStyle.Exclamation)
            Exit Sub
        End If

        ' The confirmation text depends on the flag: True describes unmarking the old carrier and
        ' marking the new one, False describes marking the new one when only a suggestion existed;
        ' the technique warning is added at the end.
        Dim msg As String = "¿Cambiar la portadora del muestreo de «" & codPortadora & "» a «" & If(codNueva.Length > 0, codNueva, "#" & idNueva.ToString(Globalization.CultureInfo.InvariantCulture)) & "»?" & vbCrLf & vbCrLf & If(sinPortadora, "Se desmarcará el END en la portadora actual y se marcará en la nueva.", "El grupo solo tenía sugerida «" & codPortadora & "», sin marcar. Se marcará el END en la nueva, que pasa a ser la portadora del grupo.") & AvisoCambioTecnica(idPortadora, Convert.ToString(filaSelec.Cells("tecnica").Value, Globalization.CultureInfo.InvariantCulture).Trim(), codPortadora, If(codNueva.Length > 0, codNueva, "#" & idNueva.ToString(Globalization.CultureInfo.InvariantCulture)))
        If MessageBox.Show(Me, msg, "Cambiar portadora del grupo", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub

        Try
            ' The button stays disabled while the call is awaited, which blocks a second click
            ' from starting a parallel change.
            btCambiar.Enabled = False
            Me.Cursor = Cursors.WaitCursor

            Dim fun As New Funciones(CStr(_idAsunto), _authId, CStr(_idCliente))
            ' Item1 is read as success and Item2 as an optional message; a failure with an empty
            ' message gets a generic text.
            Dim r = Await PorcentajeEndMarcajeAcciones.CambiarPortadorMuestreoBatchAsync(fun, _authId, _idAsunto, idNueva, idEnd, codPortadora, idPortadora)

            If Not r.Item1 Then
                MsgBox(If(String.IsNullOrWhiteSpace(r.Item2), "No se pudo cambiar la portadora.", r.Item2), MsgBoxStyle.Exclamation)
                Exit Sub
            End If

            ' The flag and the OK result tell the caller to reload the group; both are set only
            ' after a successful result.
            PortadoraCambiada = True
            DialogResult = DialogResult.OK
            Close()
        Catch ex As Exception
            MsgBox("Error al cambiar portadora: " & ex.Message, MsgBoxStyle.Exclamation)
        Finally
            ' The Finally block also runs after Close, so the button is only touched when the form
            ' has not been disposed.
            Cursor = Cursors.Default
            If Not Me.IsDisposed AndAlso btCambiar IsNot Nothing Then btCambiar.Enabled = True
        End Try
    End Sub

End Class
