' Keeps a per-laboratory catalogue of inspectors in MySQL and links them to remesas and to rows of
' gstpr_wm_end_requeridos_r_i. It also provides the WinForms pieces used to pick inspectors. Most
' public methods first consult the cached schema probes and return an empty or neutral result when
' the tables or the id_inspector column are missing, so callers keep working on databases without
' the feature. Each method that touches the database opens its own Conexion and closes it in
' Finally. Catalogue rows and remesa links are soft-deleted through f_eliminar and revived on
' re-use rather than duplicated. The assignment methods pick one of a remesa's linked inspectors
' and write it to rows through AsignarInspectorARis.
Imports MySqlConnector
Imports System.Globalization

''' <summary>
''' Inspector de laboratorio (catálogo BD) para ensayos por remesa.
''' </summary>
Public Module PorcentajeEndRemesaInspectores

    ''' <summary>
    ''' Tri-state cache for the table probe: -1 not yet checked, 0 absent, 1 present. It is shared
    ''' by every caller in the process until InvalidarCacheEsquemaInspectores resets it.
    ''' </summary>
    Private _esquema As Integer = -1
    ''' <summary>
    ''' Same tri-state cache, for the id_inspector column probe. It is only set to 1 after the table
    ''' probe has succeeded.
    ''' </summary>
    Private _esquemaColRi As Integer = -1

    ''' <summary>
    ''' Returns the cached answer when one exists. Otherwise it counts how many of the two inspector
    ''' tables exist in the current schema and caches 1 only when both are found.
    ''' </summary>
    Public Function EsquemaInspectoresDisponible() As Boolean
        If _esquema >= 0 Then Return _esquema = 1
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT COUNT(*) FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME IN ('DodoM_laboratorio_inspector','DodoM_end_remesa_inspector')",
                cnTemp.conexion)
                ' If only one of the two tables exists, COUNT returns 1, so the cache becomes 0
                ' and every inspector feature behaves as not deployed.
                _esquema = If(Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) >= 2, 1, 0)
            End Using
        Catch
            ' A failed probe, for example a connection error, is cached as absent too, so the
            ' feature stays off until the cache is invalidated.
            _esquema = 0
        Finally
            cnTemp.CerrarConexion()
        End Try
        Return _esquema = 1
    End Function

    ''' <summary>
    ''' Reports whether the id_inspector column exists on gstpr_wm_end_requeridos_r_i. Row-level
    ''' assignment needs both this column and the two inspector tables.
    ''' </summary>
    Public Function EsquemaInspectorEnRiDisponible() As Boolean
        If _esquemaColRi >= 0 Then Return _esquemaColRi = 1
        ' When the tables are missing, absence of the column is cached without querying
        ' information_schema.
        If Not EsquemaInspectoresDisponible() Then
            _esquemaColRi = 0
            Return False
        End If
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT COUNT(*) FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = 'gstpr_wm_end_requeridos_r_i' AND COLUMN_NAME = 'id_inspector'",
                cnTemp.conexion)
                _esquemaColRi = If(Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture) > 0, 1, 0)
            End Using
        Catch
            _esquemaColRi = 0
        Finally
            cnTemp.CerrarConexion()
        End Try
        Return _esquemaColRi = 1
    End Function

    ''' <summary>
    ''' Resetting both caches to -1 makes the next probe call query information_schema again, for
    ''' example after the tables have been created.
    ''' </summary>
    Public Sub InvalidarCacheEsquemaInspectores()
        _esquema = -1
        _esquemaColRi = -1
    End Sub

    ''' <summary>
    ''' Turns the caller's auth id into a positive Integer for the e_crear and e_eliminar columns.
    ''' For example, " 12 " becomes 12, while Nothing, "0", "-3" or "abc" become DBNull.Value, which
    ''' stores NULL.
    ''' </summary>
    Private Function AuthComoEntero(authId As String) As Object
        Dim n As Integer
        If Integer.TryParse(If(authId, "").Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, n) AndAlso n > 0 Then
            Return n
        End If
        Return DBNull.Value
    End Function

#Region "Catálogo"

    ''' <summary>
    ''' Catalogue entry as read from DodoM_laboratorio_inspector. The same instances are shown in
    ''' the selector dialog and in PanelUi's list and combo.
    ''' </summary>
    Public NotInheritable Class InspectorLab
        Public Property IdInspector As Integer
        Public Property IdLaboratorio As Integer
        Public Property Nombre As String = ""
        ''' <summary>
        ''' CheckedListBox shows items through ToString when it has no DisplayMember, so this is the
        ''' text the user sees in PanelUi.Lista.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return If(Nombre, "").Trim()
        End Function
    End Class

    ''' <summary>
    ''' Returns an empty list when the schema is missing or idLaboratorio is zero or negative.
    ''' Database errors are not caught here: the connection is closed and the exception reaches the
    ''' caller.
    ''' </summary>
    Public Function CargarInspectoresLaboratorio(idLaboratorio As Integer, Optional soloActivos As Boolean = True) As List(Of InspectorLab)
        Dim lista As New List(Of InspectorLab)
        If Not EsquemaInspectoresDisponible() OrElse idLaboratorio <= 0 Then Return lista
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            ' Soft-deleted inspectors are always excluded; inactive ones are excluded only when
            ' soloActivos is True. The name is read through CONVERT USING latin1.
            Dim sql = "SELECT id_inspector, id_laboratorio, CONVERT(nombre USING latin1) AS nombre " &
                      "FROM DodoM_laboratorio_inspector WHERE id_laboratorio = @lab AND f_eliminar IS NULL"
            If soloActivos Then sql &= " AND activo = 1"
            sql &= " ORDER BY nombre"
            Using cmd As New MySqlConnector.MySqlCommand(sql, cnTemp.conexion)
                cmd.Parameters.AddWithValue("@lab", idLaboratorio)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New InspectorLab With {
                            .IdInspector = Convert.ToInt32(dr("id_inspector"), CultureInfo.InvariantCulture),
                            .IdLaboratorio = Convert.ToInt32(dr("id_laboratorio"), CultureInfo.InvariantCulture),
                            .Nombre = Convert.ToString(dr("nombre"), CultureInfo.InvariantCulture).Trim()
                        })
                    End While
                End Using
            End Using
        Finally
            cnTemp.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Creates or reuses a catalogue inspector and returns its id, or 0 with a message. Checks run
    ''' in this order: schema, laboratory, empty name, then length. Any database exception becomes
    ''' (0, ex.Message).
    ''' </summary>
    Public Function AltaInspectorLaboratorio(idLaboratorio As Integer, nombre As String, authId As String) As (IdInspector As Integer, MensajeError As String)
        If Not EsquemaInspectoresDisponible() Then Return (0, "El modelo de inspectores no está desplegado.")
        If idLaboratorio <= 0 Then Return (0, "Seleccione un laboratorio.")
        ' Length limits apply to the normalized name. For example, "  A \t B  " is checked as "A
        ' B", 3 characters, against the 120 limit.
        Dim n = NormalizarNombre(nombre)
        If n.Length = 0 Then Return (0, "Indique el nombre del inspector.")
        If n.Length > 120 Then Return (0, "El nombre del inspector es demasiado largo.")
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            ' Looks for the same normalized name in the same laboratory, including deleted rows.
            ' The ORDER BY prefers a live row, then the highest id, so a live duplicate wins over
            ' a deleted one.
            Using chk As New MySqlConnector.MySqlCommand(
                "SELECT id_inspector, f_eliminar IS NULL AS vivo FROM DodoM_laboratorio_inspector " &
                "WHERE id_laboratorio = @lab AND CONVERT(nombre USING latin1) = @nom " &
                "ORDER BY (f_eliminar IS NULL) DESC, id_inspector DESC LIMIT 1", cnTemp.conexion)
                chk.Parameters.AddWithValue("@lab", idLaboratorio)
                chk.Parameters.AddWithValue("@nom", n)
                Using dr = chk.ExecuteReader()
                    If dr.Read() Then
                        Dim id = Convert.ToInt32(dr("id_inspector"), CultureInfo.InvariantCulture)
                        Dim vivo = Convert.ToInt32(dr("vivo"), CultureInfo.InvariantCulture) = 1
                        ' The reader must be closed before the UPDATE runs, because MySqlConnector
                        ' allows only one open reader per connection.
                        dr.Close()
                        ' A matching deleted row is revived: deletion marks are cleared and it is
                        ' set active. Its id is returned instead of inserting a duplicate.
                        If Not vivo Then
                            Using u As New MySqlConnector.MySqlCommand(
                                "UPDATE DodoM_laboratorio_inspector SET f_eliminar = NULL, e_eliminar = NULL, activo = 1 WHERE id_inspector = @id",
                                cnTemp.conexion)
                                u.Parameters.AddWithValue("@id", id)
                                u.ExecuteNonQuery()
                            End Using
                        Else
                            ' A live but inactive match is simply switched back to active. The
                            ' activo = 0 guard makes this a no-op when it is already active.
                            Using u2 As New MySqlConnector.MySqlCommand(
                                "UPDATE DodoM_laboratorio_inspector SET activo = 1 WHERE id_inspector = @id AND activo = 0",
                                cnTemp.conexion)
                                u2.Parameters.AddWithValue("@id", id)
                                u2.ExecuteNonQuery()
                            End Using
                        End If
                        Return (id, "")
                    End If
                End Using
            End Using
            ' The INSERT and LAST_INSERT_ID run as one batch on the same connection. The INSERT
            ' yields no result set, so ExecuteScalar returns the new id from the SELECT.
            Using ins As New MySqlConnector.MySqlCommand(
                "INSERT INTO DodoM_laboratorio_inspector (id_laboratorio, nombre, activo, e_crear, f_crear) " &
                "VALUES (@lab, @nom, 1, @e, NOW()); SELECT LAST_INSERT_ID();", cnTemp.conexion)
                ins.Parameters.AddWithValue("@lab", idLaboratorio)
                ins.Parameters.AddWithValue("@nom", n)
                ins.Parameters.AddWithValue("@e", AuthComoEntero(authId))
                Dim idNuevo = Convert.ToInt32(ins.ExecuteScalar(), CultureInfo.InvariantCulture)
                Return (idNuevo, "")
            End Using
        Catch ex As Exception
            Return (0, ex.Message)
        Finally
            cnTemp.CerrarConexion()
        End Try
    End Function

#End Region

#Region "Asignación por remesa"

    ''' <summary>
    ''' Same rows as InspectoresDeRemesa, reduced to their ids. It inherits that method's schema and
    ''' id guards.
    ''' </summary>
    Public Function IdsInspectoresDeRemesa(idRemesa As Integer) As List(Of Integer)
        Return InspectoresDeRemesa(idRemesa).Select(Function(x) x.IdInspector).ToList()
    End Function

    ''' <summary>
    ''' Lists the inspectors linked to a remesa, ordered by name. A row needs both a live link and a
    ''' live catalogue entry. The activo flag is not checked here, so an inactive inspector still
    ''' linked to the remesa is returned.
    ''' </summary>
    Public Function InspectoresDeRemesa(idRemesa As Integer) As List(Of InspectorLab)
        Dim lista As New List(Of InspectorLab)
        If Not EsquemaInspectoresDisponible() OrElse idRemesa <= 0 Then Return lista
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT i.id_inspector, i.id_laboratorio, CONVERT(i.nombre USING latin1) AS nombre " &
                "FROM DodoM_end_remesa_inspector ri " &
                "INNER JOIN DodoM_laboratorio_inspector i ON i.id_inspector = ri.id_inspector AND i.f_eliminar IS NULL " &
                "WHERE ri.id_end_remesa = @r AND ri.f_eliminar IS NULL ORDER BY i.nombre", cnTemp.conexion)
                cmd.Parameters.AddWithValue("@r", idRemesa)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(New InspectorLab With {
                            .IdInspector = Convert.ToInt32(dr("id_inspector"), CultureInfo.InvariantCulture),
                            .IdLaboratorio = Convert.ToInt32(dr("id_laboratorio"), CultureInfo.InvariantCulture),
                            .Nombre = Convert.ToString(dr("nombre"), CultureInfo.InvariantCulture).Trim()
                        })
                    End While
                End Using
            End Using
        Finally
            cnTemp.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Reads is_general for a live remesa. It does not depend on the inspector schema probes, and
    ''' any exception yields False.
    ''' </summary>
    Public Function EsRemesaGeneral(idRemesa As Integer) As Boolean
        If idRemesa <= 0 Then Return False
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT IFNULL(is_general, '0') AS g FROM gstpr_wm_end_remesas WHERE id_end_remesa = @r AND f_eliminar IS NULL LIMIT 1",
                cnTemp.conexion)
                cmd.Parameters.AddWithValue("@r", idRemesa)
                Dim o = cmd.ExecuteScalar()
                ' ExecuteScalar returns Nothing when no live remesa matches, so an unknown or
                ' deleted remesa counts as not general.
                If o Is Nothing OrElse o Is DBNull.Value Then Return False
                Dim v = Convert.ToString(o, CultureInfo.InvariantCulture).Trim()
                ' The value is compared as text. "1", "true" or "TRUE" give True, while "0", ""
                ' and the IFNULL default '0' give False.
                Return v = "1" OrElse String.Equals(v, "true", StringComparison.OrdinalIgnoreCase)
            End Using
        Catch
            Return False
        Finally
            cnTemp.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Determina el inspector a asignar a ensayos nuevos según las líneas ID_i de la remesa.
    ''' Remesa sin inspectores: aviso obligatorio. Remesa general: vacío sin bloqueo.
    ''' </summary>
    ''' <returns>(IdInspector, MensajeError, Cancelado)</returns>
    Public Function ResolverInspectorParaAsignacion(owner As Form, idRemesa As Integer,
                                                    Optional titulo As String = "Inspector de laboratorio") _
        As (IdInspector As Integer, MensajeError As String, Cancelado As Boolean)
        ' Without the id_inspector column the result is (0, "", False), which means continue
        ' without an inspector. The caller has to tell this apart from an error by the empty
        ' message.
        If Not EsquemaInspectorEnRiDisponible() Then Return (0, "", False)
        Dim inspectoresRemesa = InspectoresDeRemesa(idRemesa)
        If inspectoresRemesa.Count = 0 Then
            ' A general remesa with no linked inspectors is not blocked and also yields inspector
            ' 0. Any other remesa without inspectors gets the mandatory warning.
            If EsRemesaGeneral(idRemesa) Then Return (0, "", False)
            Return (0, "La remesa no tiene inspectores. Edite la remesa y asigne al menos uno.", False)
        End If
        ' A single linked inspector is chosen without showing a dialog.
        If inspectoresRemesa.Count = 1 Then
            Return (inspectoresRemesa(0).IdInspector, "", False)
        End If
        Dim elegido = MostrarSelectorInspector(owner, inspectoresRemesa, titulo)
        ' Closing or cancelling the selector sets Cancelado, so the caller can abort instead of
        ' treating 0 as "no inspector".
        If elegido <= 0 Then Return (0, "", True)
        Return (elegido, "", False)
    End Function

    ''' <summary>
    ''' Selector modal simple: pulse el inspector y se acepta (una sola acción).
    ''' </summary>
    Public Function MostrarSelectorInspector(owner As Form,
                                             inspectores As IList(Of InspectorLab),
                                             Optional titulo As String = "Inspector de laboratorio") As Integer
        ' Returns 0 without showing anything when the list is Nothing or empty. Otherwise the
        ' chosen id comes back only when a button click closed the dialog with OK.
        If inspectores Is Nothing OrElse inspectores.Count = 0 Then Return 0
        ' Captured by each button's Click lambda. The lambda writes it, and the value is read
        ' after ShowDialog returns.
        Dim elegido As Integer = 0
        Using dlg As New Form()
            dlg.Text = titulo
            dlg.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedDialog
            dlg.StartPosition = FormStartPosition.CenterParent
            dlg.MinimizeBox = False
            dlg.MaximizeBox = False
            dlg.ShowInTaskbar = False
            dlg.Width = 420
            If owner IsNot Nothing Then dlg.Owner = owner

            Dim lblAyuda As New Label() With {
                .Dock = DockStyle.Top,
                .AutoSize = False,
                .Height = 40,
                .Padding = New Padding(10, 10, 10, 0),
                .Text = "Pulse el inspector que controla estos ensayos:"
            }

            Dim pnlBotones As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .FlowDirection = FlowDirection.TopDown,
                .WrapContents = False,
                .AutoScroll = True,
                .Padding = New Padding(12, 4, 12, 4)
            }

            For Each insp In inspectores
                Dim id = insp.IdInspector
                Dim btn As New Button() With {
                    .Text = insp.Nombre,
                    .Width = 370,
                    .Height = 36,
                    .Margin = New Padding(0, 0, 0, 6),
                    .Tag = id,
                    .UseVisualStyleBackColor = True
                }
                ' Each button carries its inspector id in Tag. A click stores that id, sets
                ' DialogResult OK and closes the dialog, so one click both selects and accepts.
                AddHandler btn.Click, Sub(s, e)
                                          Dim b = TryCast(s, Button)
                                          If b IsNot Nothing AndAlso b.Tag IsNot Nothing Then
                                              elegido = Convert.ToInt32(b.Tag, CultureInfo.InvariantCulture)
                                              dlg.DialogResult = DialogResult.OK
                                              dlg.Close()
                                          End If
                                      End Sub
                pnlBotones.Controls.Add(btn)
            Next

            Dim pnlAcciones As New Panel() With {
                .Dock = DockStyle.Bottom,
                .Height = 44,
                .Padding = New Padding(12, 6, 12, 8)
            }
            ' Because DialogResult is Cancel and it is also the form's CancelButton, both clicking
            ' it and pressing Escape end ShowDialog with Cancel.
            Dim btnCancelar As New Button() With {
                .Text = "Cancelar",
                .Width = 100,
                .Height = 28,
                .DialogResult = DialogResult.Cancel,
                .Anchor = AnchorStyles.Top Or AnchorStyles.Right
            }
            ' The Left position is computed from the panel's current size and recomputed on every
            ' Resize. This keeps the button at the right edge once docking gives the panel its
            ' final width.
            btnCancelar.Left = pnlAcciones.ClientSize.Width - btnCancelar.Width - pnlAcciones.Padding.Right
            AddHandler pnlAcciones.Resize, Sub() btnCancelar.Left = pnlAcciones.ClientSize.Width - btnCancelar.Width - pnlAcciones.Padding.Right
            pnlAcciones.Controls.Add(btnCancelar)

            ' The Fill panel is added first. The Top label and Bottom bar, added after it, are
            ' docked first and take their edges, and the button list fills what is left.
            dlg.Controls.Add(pnlBotones)
            dlg.Controls.Add(pnlAcciones)
            dlg.Controls.Add(lblAyuda)
            dlg.CancelButton = btnCancelar

            ' Each button takes 42 px: 36 high plus a 6 px bottom margin. At most 8 are counted.
            ' For 3 inspectors the list gets 3*42+16 = 142 and the client height is 40+142+44 =
            ' 226. For 12 inspectors the list stays at 352 and AutoScroll shows the rest.
            Dim altoLista = Math.Min(inspectores.Count, 8) * 42 + 16
            dlg.ClientSize = New Size(420, lblAyuda.Height + altoLista + pnlAcciones.Height)

            ' Closing the dialog with the title-bar X also gives a result other than OK, so it
            ' returns 0 just like Cancelar.
            If dlg.ShowDialog(owner) <> DialogResult.OK OrElse elegido <= 0 Then Return 0
        End Using
        Return elegido
    End Function

    Public Function AsignarInspectorARis(idRemesa As Integer, idsRi As IEnumerable(Of Long), idInspector As Integer,
                                         authId As String) As (ActualizadasRi As Integer, MensajeError As String)
        ' Writes one inspector onto the given rows of one remesa. It returns the count from
        ' ExecuteNonQuery, or 0 with a message when validation or the database fails.
        If Not EsquemaInspectorEnRiDisponible() Then Return (0, "La columna id_inspector no está en BD.")
        If idRemesa <= 0 OrElse idInspector <= 0 Then Return (0, "Datos no válidos.")
        ' The inspector must currently be linked to the remesa through a live link and a live
        ' catalogue entry, so inspectors from other remesas are rejected before any write.
        Dim permitidos = IdsInspectoresDeRemesa(idRemesa)
        If Not permitidos.Contains(idInspector) Then Return (0, "El inspector no pertenece a esta remesa.")
        ' Non-positive ids and repeats are dropped. For example, {0, 7, 7, 9} becomes [7, 9]. The
        ' remaining Long values are joined into the IN list as plain digits.
        Dim ids = (If(idsRi, Enumerable.Empty(Of Long)())).Where(Function(x) x > 0).Distinct().ToList()
        If ids.Count = 0 Then Return (0, "No hay ensayos seleccionados.")
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            ' The id_end_remesa filter means that ids belonging to another remesa, or to deleted
            ' rows, are ignored rather than reassigned.
            Using cmd As New MySqlConnector.MySqlCommand(
                "UPDATE gstpr_wm_end_requeridos_r_i SET id_inspector = @i " &
                "WHERE id_end_remesa = @r AND f_eliminar IS NULL AND id_end_requerido_r_i IN (" & String.Join(",", ids) & ")", cnTemp.conexion)
                cmd.Parameters.AddWithValue("@i", idInspector)
                cmd.Parameters.AddWithValue("@r", idRemesa)
                Return (cmd.ExecuteNonQuery(), "")
            End Using
        Catch ex As Exception
            Return (0, ex.Message)
        Finally
            cnTemp.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Counts live rows of the remesa that still have no inspector. It returns 0 when the column
    ''' probe fails or the id is not positive. Database errors propagate.
    ''' </summary>
    Public Function ContarRiSinInspector(idRemesa As Integer) As Integer
        If Not EsquemaInspectorEnRiDisponible() OrElse idRemesa <= 0 Then Return 0
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT COUNT(*) FROM gstpr_wm_end_requeridos_r_i WHERE id_end_remesa = @r AND f_eliminar IS NULL AND id_inspector IS NULL",
                cnTemp.conexion)
                cmd.Parameters.AddWithValue("@r", idRemesa)
                Return Convert.ToInt32(cmd.ExecuteScalar(), CultureInfo.InvariantCulture)
            End Using
        Finally
            cnTemp.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same rows that ContarRiSinInspector counts, as ids in ascending order.
    ''' AsignarInspectorHistoricoUi uses it as its default target list.
    ''' </summary>
    Public Function IdsRiSinInspector(idRemesa As Integer) As List(Of Long)
        Dim lista As New List(Of Long)
        If Not EsquemaInspectorEnRiDisponible() OrElse idRemesa <= 0 Then Return lista
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i " &
                "WHERE id_end_remesa = @r AND f_eliminar IS NULL AND id_inspector IS NULL " &
                "ORDER BY id_end_requerido_r_i", cnTemp.conexion)
                cmd.Parameters.AddWithValue("@r", idRemesa)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(Convert.ToInt64(dr(0), CultureInfo.InvariantCulture))
                    End While
                End Using
            End Using
        Finally
            cnTemp.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>RIs en remesa cuyo requerido coincide con algún par (Union, ENDTC).</summary>
    Public Function IdsRiDeParesEnRemesa(idRemesa As Integer,
                                         pares As IEnumerable(Of (Union As Integer, EndTc As Integer)),
                                         Optional soloSinInspector As Boolean = True) As List(Of Long)
        Dim lista As New List(Of Long)
        If Not EsquemaInspectorEnRiDisponible() OrElse idRemesa <= 0 Then Return lista
        ' Pairs with any non-positive part are dropped and duplicate pairs removed. When nothing
        ' is left, the method returns an empty list without querying.
        Dim lista_pares = (If(pares, Enumerable.Empty(Of (Union As Integer, EndTc As Integer))())).
            Where(Function(p) p.Union > 0 AndAlso p.EndTc > 0).
            Distinct().ToList()
        If lista_pares.Count = 0 Then Return lista

        ' Each pair becomes one inlined Integer condition. For example, (5,2) and (5,3) give
        ' "(rq.id_union = 5 AND rq.id_end = 2) OR (rq.id_union = 5 AND rq.id_end = 3)". The whole
        ' group is wrapped in parentheses so the OR does not escape the remesa filter.
        Dim condiciones As New List(Of String)
        For Each p In lista_pares
            condiciones.Add("(rq.id_union = " & p.Union.ToString(CultureInfo.InvariantCulture) &
                            " AND rq.id_end = " & p.EndTc.ToString(CultureInfo.InvariantCulture) & ")")
        Next
        ' By default only rows still without an inspector are returned. Passing False also returns
        ' rows that already have one. The query has no ORDER BY, so the order of the result is not
        ' fixed.
        Dim whereInsp = If(soloSinInspector, " AND ri.id_inspector IS NULL", "")
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT ri.id_end_requerido_r_i FROM gstpr_wm_end_requeridos_r_i ri " &
                "INNER JOIN gstpr_wm_end_requeridos rq ON rq.id_end_requerido = ri.id_end_requerido " &
                " AND rq.f_eliminar IS NULL " &
                "WHERE ri.id_end_remesa = @r AND ri.f_eliminar IS NULL" & whereInsp &
                " AND (" & String.Join(" OR ", condiciones) & ")", cnTemp.conexion)
                cmd.Parameters.AddWithValue("@r", idRemesa)
                Using dr = cmd.ExecuteReader()
                    While dr.Read()
                        lista.Add(Convert.ToInt64(dr(0), CultureInfo.InvariantCulture))
                    End While
                End Using
            End Using
        Finally
            cnTemp.CerrarConexion()
        End Try
        Return lista
    End Function

    ''' <summary>
    ''' Asignación puntual desde el historial de una remesa (sin formularios master-detail).
    ''' Si no se pasan RIs, aplica al 100% a las ID_i sin inspector tras confirmar.
    ''' </summary>
    Public Function AsignarInspectorHistoricoUi(owner As Form, idRemesa As Integer,
                                                Optional idsRiPreferidos As IEnumerable(Of Long) = Nothing,
                                                Optional authId As String = "") _
        As (ActualizadasRi As Integer, MensajeError As String, Cancelado As Boolean)
        ' Runs the steps in a fixed order: check schema and remesa, load inspectors, choose rows
        ' (with confirmation), choose the inspector, then write. A cancel at either prompt returns
        ' Cancelado without writing anything.
        If Not EsquemaInspectorEnRiDisponible() Then Return (0, "La columna id_inspector no está en BD.", False)
        If idRemesa <= 0 Then Return (0, "Seleccione una remesa.", False)

        Dim inspectoresRemesa = InspectoresDeRemesa(idRemesa)
        ' Unlike ResolverInspectorParaAsignacion, a general remesa with no inspectors is not
        ' exempt here and gets the error.
        If inspectoresRemesa.Count = 0 Then
            Return (0, "La remesa no tiene inspectores. Edite la remesa y asigne al menos uno.", False)
        End If

        Dim idsRi = (If(idsRiPreferidos, Enumerable.Empty(Of Long)())).Where(Function(x) x > 0).Distinct().ToList()
        ' When no usable preferred ids are given, every unassigned row of the remesa is targeted,
        ' and the user must confirm the count first. Preferred ids skip this confirmation, and
        ' those rows may already have an inspector that will be overwritten.
        If idsRi.Count = 0 Then
            idsRi = IdsRiSinInspector(idRemesa)
            If idsRi.Count = 0 Then Return (0, "No hay ensayos sin inspector en esta remesa.", False)
            If MessageBox.Show(owner,
                              "Se asignará el inspector a " & idsRi.Count.ToString(CultureInfo.InvariantCulture) &
                              " ensayo(s) sin inspector de la remesa." & vbCrLf & "¿Continuar?",
                              "Asignar inspector", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return (0, "", True)
            End If
        End If

        Dim idInspector As Integer
        ' With exactly one linked inspector, no selector is shown. MostrarSelectorInspector is
        ' used only for two or more.
        If inspectoresRemesa.Count = 1 Then
            idInspector = inspectoresRemesa(0).IdInspector
        Else
            idInspector = MostrarSelectorInspector(owner, inspectoresRemesa, "Inspector para ensayos históricos")
            If idInspector <= 0 Then Return (0, "", True)
        End If

        ' AsignarInspectorARis checks membership and the remesa again before writing, and its
        ' error message is passed through unchanged.
        Dim aplicado = AsignarInspectorARis(idRemesa, idsRi, idInspector, authId)
        Return (aplicado.ActualizadasRi, aplicado.MensajeError, False)
    End Function

#End Region

    ''' <summary>
    ''' Lista inspectores activos de la remesa (orden alfabético) o cadena vacía si no hay esquema.
    ''' Sin tope de ancho (listas multilínea).
    ''' </summary>
    Public Function NombresInspectoresDeRemesa(idRemesa As Integer) As String
        ' Joins the names of the live linked inspectors into one string ordered by name. Two links
        ' give "A, B". It returns "" when the schema is missing, the id is not positive or nothing
        ' is linked. Database errors propagate.
        If Not EsquemaInspectoresDisponible() OrElse idRemesa <= 0 Then Return ""
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            Using cmd As New MySqlConnector.MySqlCommand(
                "SELECT GROUP_CONCAT(CONVERT(i.nombre USING latin1) ORDER BY i.nombre SEPARATOR ', ') AS nombres " &
                "FROM DodoM_end_remesa_inspector ri " &
                "INNER JOIN DodoM_laboratorio_inspector i ON i.id_inspector = ri.id_inspector AND i.f_eliminar IS NULL " &
                "WHERE ri.id_end_remesa = @r AND ri.f_eliminar IS NULL", cnTemp.conexion)
                cmd.Parameters.AddWithValue("@r", idRemesa)
                Dim o = cmd.ExecuteScalar()
                ' GROUP_CONCAT over zero rows yields NULL, which reaches this check as DBNull.
                If o Is Nothing OrElse IsDBNull(o) Then Return ""
                Return Convert.ToString(o, CultureInfo.InvariantCulture).Trim()
            End Using
        Finally
            cnTemp.CerrarConexion()
        End Try
    End Function

    ''' <summary>
    ''' Makes the remesa's live links match idsInspectores and returns "" on success or an error
    ''' text. A missing schema is treated as success with nothing written.
    ''' </summary>
    Public Function GuardarInspectoresRemesa(idRemesa As Integer, idsInspectores As IEnumerable(Of Integer),
                                              authId As String,
                                              Optional permitirSinInspector As Boolean = False) As String
        If Not EsquemaInspectoresDisponible() Then Return ""
        If idRemesa <= 0 Then Return "Remesa no válida."
        ' An empty selection is accepted only when permitirSinInspector is set or the remesa is
        ' general. In that case every live link is soft-deleted.
        Dim ids = (If(idsInspectores, Enumerable.Empty(Of Integer)())).Where(Function(x) x > 0).Distinct().ToList()
        Dim esGeneral = permitirSinInspector OrElse EsRemesaGeneral(idRemesa)
        If ids.Count = 0 AndAlso Not esGeneral Then
            Return "Debe asignar al menos un inspector de laboratorio a la remesa."
        End If
        Dim cnTemp As New Conexion(Nothing)
        Try
            If Not cnTemp.IsOpen() Then cnTemp.AbrirConexion(True)
            ' All reads and writes run in one transaction. An exception before Commit leaves the
            ' Using block, which disposes and rolls back the transaction, and the message is
            ' returned.
            Using tx As MySqlConnector.MySqlTransaction = cnTemp.conexion.BeginTransaction()
                ' Maps each inspector already linked to this remesa, deleted or not, to whether
                ' the link is live. The following loops use it to choose between revive, insert
                ' and soft delete.
                Dim existentes As New Dictionary(Of Integer, Boolean)
                Using q As New MySqlConnector.MySqlCommand(
                    "SELECT id_inspector, f_eliminar IS NULL AS vivo FROM DodoM_end_remesa_inspector WHERE id_end_remesa = @r",
                    cnTemp.conexion, tx)
                    q.Parameters.AddWithValue("@r", idRemesa)
                    Using dr = q.ExecuteReader()
                        While dr.Read()
                            ' Assigning by index instead of Add means that repeated rows for the
                            ' same inspector do not throw; the last row read decides.
                            existentes(Convert.ToInt32(dr("id_inspector"), CultureInfo.InvariantCulture)) =
                                Convert.ToInt32(dr("vivo"), CultureInfo.InvariantCulture) = 1
                        End While
                    End Using
                End Using
                Dim uid = AuthComoEntero(authId)
                ' Live links in the list are left untouched, deleted ones are revived and unknown
                ' ones are inserted. For example, existing {3 live, 5 deleted, 7 live} with ids
                ' [5, 9] revives 5 and inserts 9.
                For Each idInsp In ids
                    If existentes.ContainsKey(idInsp) Then
                        If Not existentes(idInsp) Then
                            Using u As New MySqlConnector.MySqlCommand(
                                "UPDATE DodoM_end_remesa_inspector SET f_eliminar = NULL, e_eliminar = NULL " &
                                "WHERE id_end_remesa = @r AND id_inspector = @i", cnTemp.conexion, tx)
                                u.Parameters.AddWithValue("@r", idRemesa)
                                u.Parameters.AddWithValue("@i", idInsp)
                                u.ExecuteNonQuery()
                            End Using
                        End If
                    Else
                        Using ins As New MySqlConnector.MySqlCommand(
                            "INSERT INTO DodoM_end_remesa_inspector (id_end_remesa, id_inspector, e_crear, f_crear) VALUES (@r, @i, @e, NOW())",
                            cnTemp.conexion, tx)
                            ins.Parameters.AddWithValue("@r", idRemesa)
                            ins.Parameters.AddWithValue("@i", idInsp)
                            ins.Parameters.AddWithValue("@e", uid)
                            ins.ExecuteNonQuery()
                        End Using
                    End If
                Next
                ' Live links not in the list are soft-deleted with the user id. Continuing the
                ' example, links 3 and 7 are marked deleted. Already-deleted links stay as they
                ' are.
                For Each kv In existentes
                    If kv.Value AndAlso Not ids.Contains(kv.Key) Then
                        Using del As New MySqlConnector.MySqlCommand(
                            "UPDATE DodoM_end_remesa_inspector SET f_eliminar = NOW(), e_eliminar = @e " &
                            "WHERE id_end_remesa = @r AND id_inspector = @i AND f_eliminar IS NULL", cnTemp.conexion, tx)
                            del.Parameters.AddWithValue("@r", idRemesa)
                            del.Parameters.AddWithValue("@i", kv.Key)
                            del.Parameters.AddWithValue("@e", uid)
                            del.ExecuteNonQuery()
                        End Using
                    End If
                Next
                tx.Commit()
            End Using
            Return ""
        Catch ex As Exception
            Return ex.Message
        Finally
            cnTemp.CerrarConexion()
        End Try
    End Function

    ''' <summary>Expresión SQL para GROUP_CONCAT de inspectores (charset latin1).</summary>
    Public Function SqlExprNombresInspectoresRemesa(Optional aliasRemesa As String = "@id_end_remesa") As String
        ' Builds a correlated subquery for an outer SELECT. The trimmed alias is pasted in as
        ' written, so it must be a parameter name or column reference valid in that query. A blank
        ' alias falls back to @id_end_remesa.
        Dim a = If(String.IsNullOrWhiteSpace(aliasRemesa), "@id_end_remesa", aliasRemesa.Trim())
        ' Without the schema, a constant empty latin1 string is returned so the outer query keeps
        ' the same column.
        If Not EsquemaInspectoresDisponible() Then Return "CONVERT('' USING latin1)"
        Return "(SELECT GROUP_CONCAT(CONVERT(i.nombre USING latin1) ORDER BY i.nombre SEPARATOR ', ') " &
               "FROM DodoM_end_remesa_inspector ri " &
               "INNER JOIN DodoM_laboratorio_inspector i ON i.id_inspector = ri.id_inspector AND i.f_eliminar IS NULL " &
               "WHERE ri.id_end_remesa = " & a & " AND ri.f_eliminar IS NULL)"
    End Function

    ''' <summary>
    ''' Trims the name and collapses every run of spaces, tabs, CR and LF into one space. For
    ''' example, "  A \t  B \r\n" becomes "A B", and Nothing becomes "".
    ''' </summary>
    Private Function NormalizarNombre(nombre As String) As String
        Return String.Join(" ", (If(nombre, "")).Trim().Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf},
                                                             StringSplitOptions.RemoveEmptyEntries))
    End Function

#Region "Panel en gestión comercial (Detalles de inspectores)"

    ''' <summary>Panel Detalles de inspectores: lista activos del lab; BotonNuevo da de alta un inspector.</summary>
    Public NotInheritable Class PanelUi
        Public Property Panel As Panel
        Public Property Lista As CheckedListBox
        Public Property BotonNuevo As Button
        Public Property LabelInfo As Label
        ''' <summary>
        ''' The combo and Añadir button only check entries that are already in Lista; they never add
        ''' new items to it.
        ''' </summary>
        Private _cboExistentes As ComboBox
        Private _btAnadir As Button
        Private ReadOnly _authId As String
        Private ReadOnly _owner As Form
        Private _idLab As Integer
        ''' <summary>
        ''' True while CargarParaLaboratorio rebuilds the controls, so the click handlers ignore
        ''' events raised in that window.
        ''' </summary>
        Private _cargando As Boolean
        ''' <summary>
        ''' Active inspectors of _idLab as last loaded. The combo is bound to a copy of this list,
        ''' and Lista holds the same instances.
        ''' </summary>
        Private _catalogo As New List(Of InspectorLab)

        ''' <summary>
        ''' Instances are created only through this factory, so Construir has always run before any
        ''' public member is used.
        ''' </summary>
        Public Shared Function Crear(owner As Form, authId As String) As PanelUi
            Dim u As New PanelUi(owner, authId)
            u.Construir()
            Return u
        End Function

        ''' <summary>
        ''' A Nothing authId is stored as "", which AuthComoEntero later turns into a NULL user.
        ''' </summary>
        Private Sub New(owner As Form, authId As String)
            _owner = owner
            _authId = If(authId, "").Trim()
        End Sub

        ''' <summary>
        ''' Builds a one-column layout: info label, combo with Añadir, the checklist (filling the
        ''' remaining height) and Nuevo inspector, with fixed heights of 18, 28 and 26 px for the
        ''' other rows.
        ''' </summary>
        Private Sub Construir()
            Panel = New Panel() With {.Dock = DockStyle.Fill}
            Dim tlp As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill, .ColumnCount = 1, .RowCount = 4, .Margin = New Padding(0), .Padding = New Padding(0)
            }
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 18))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
            tlp.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            tlp.RowStyles.Add(New RowStyle(SizeType.Absolute, 26))

            LabelInfo = New Label() With {.Dock = DockStyle.Fill, .ForeColor = Color.DimGray,
                .Text = "Obligatorio · elija ≥1 inspector del laboratorio (lista de BD)"}


            Dim tlpSel As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 1, .Margin = New Padding(0)
            }
            tlpSel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            tlpSel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 72))
            _cboExistentes = New ComboBox() With {
                .Dock = DockStyle.Fill, .DropDownStyle = ComboBoxStyle.DropDownList,
                .DisplayMember = "Nombre", .ValueMember = "IdInspector"
            }
            _btAnadir = New Button() With {.Text = "Añadir", .Dock = DockStyle.Fill, .Margin = New Padding(4, 0, 0, 0)}
            AddHandler _btAnadir.Click, AddressOf OnAnadirDesdeCombo
            tlpSel.Controls.Add(_cboExistentes, 0, 0)
            tlpSel.Controls.Add(_btAnadir, 1, 0)

            Lista = New CheckedListBox() With {
                .Dock = DockStyle.Fill,
                .CheckOnClick = True,
                .IntegralHeight = False,
                .HorizontalScrollbar = True
            }
            BotonNuevo = New Button() With {.Text = "Nuevo inspector…", .Dock = DockStyle.Fill}
            AddHandler BotonNuevo.Click, AddressOf OnNuevo

            tlp.Controls.Add(LabelInfo, 0, 0)
            tlp.Controls.Add(tlpSel, 0, 1)
            tlp.Controls.Add(Lista, 0, 2)
            tlp.Controls.Add(BotonNuevo, 0, 3)
            Panel.Controls.Add(tlp)
            ' _idLab is still 0 at this point, so every control starts disabled until
            ' CargarParaLaboratorio is given a valid laboratory.
            ActualizarEnabled()
        End Sub

        ''' <summary>
        ''' Controls are enabled only when valor is True, the schema exists and a laboratory is
        ''' loaded. Añadir also needs at least one combo entry. The first call may query
        ''' information_schema.
        ''' </summary>
        Public Sub EstablecerEnabled(valor As Boolean)
            Dim ok = valor AndAlso EsquemaInspectoresDisponible() AndAlso _idLab > 0
            Lista.Enabled = ok
            BotonNuevo.Enabled = ok
            If _cboExistentes IsNot Nothing Then _cboExistentes.Enabled = ok
            If _btAnadir IsNot Nothing Then _btAnadir.Enabled = ok AndAlso _cboExistentes IsNot Nothing AndAlso _cboExistentes.Items.Count > 0
        End Sub

        Private Sub ActualizarEnabled()
            EstablecerEnabled(True)
        End Sub

        ''' <summary>
        ''' Resets the list, combo and catalogue, then reloads them for idLaboratorio and re-checks
        ''' idsMarcados. Ids that are not among the lab's active inspectors are silently dropped
        ''' from the checks.
        ''' </summary>
        Public Sub CargarParaLaboratorio(idLaboratorio As Integer, Optional idsMarcados As IEnumerable(Of Integer) = Nothing)
            ' _idLab is stored before the guards so that EstablecerEnabled and OnNuevo see the new
            ' laboratory even when loading stops early.
            _idLab = idLaboratorio
            _cargando = True
            Try
                Lista.Items.Clear()
                _catalogo = New List(Of InspectorLab)
                ' Unbinding first empties the combo, so an early return does not leave entries
                ' from the previous laboratory.
                If _cboExistentes IsNot Nothing Then _cboExistentes.DataSource = Nothing
                If Not EsquemaInspectoresDisponible() Then
                    LabelInfo.Text = "Inspectores: modelo no desplegado en BD"
                    EstablecerEnabled(False)
                    Return
                End If
                If idLaboratorio <= 0 Then
                    LabelInfo.Text = "Obligatorio · elija laboratorio para ver inspectores de BD"
                    EstablecerEnabled(False)
                    Return
                End If
                Dim marcados As New HashSet(Of Integer)(
                    (If(idsMarcados, Enumerable.Empty(Of Integer)())).Where(Function(x) x > 0))
                _catalogo = CargarInspectoresLaboratorio(idLaboratorio, True)
                If _cboExistentes IsNot Nothing Then
                    ' A combo not yet placed on a form may have no BindingContext, and DataSource
                    ' binding needs one, so an empty one is created.
                    If _cboExistentes.BindingContext Is Nothing Then _cboExistentes.BindingContext = New BindingContext()
                    _cboExistentes.DisplayMember = "Nombre"
                    _cboExistentes.ValueMember = "IdInspector"
                    ' The combo is bound to a separate List, so later changes to _catalogo do not
                    ' alter its contents.
                    _cboExistentes.DataSource = _catalogo.ToList()
                    If _cboExistentes.Items.Count > 0 Then _cboExistentes.SelectedIndex = 0
                End If
                For Each inspector In _catalogo
                    Dim idx = Lista.Items.Add(inspector)
                    If marcados.Contains(inspector.IdInspector) Then Lista.SetItemChecked(idx, True)
                Next
                If _catalogo.Count = 0 Then
                    LabelInfo.Text = "Sin inspectores en BD para este lab · use «Nuevo inspector…»"
                Else
                    LabelInfo.Text = _catalogo.Count.ToString(CultureInfo.InvariantCulture) &
                        " en catálogo · marque o use el desplegable + Añadir (≥1)"
                End If
                EstablecerEnabled(True)
            Finally
                _cargando = False
            End Try
        End Sub

        ''' <summary>
        ''' Reads the ids of the checked items in their list order, skipping anything that is not an
        ''' InspectorLab with a positive id.
        ''' </summary>
        Public Function IdsSeleccionados() As List(Of Integer)
            Dim seleccion As New List(Of Integer)
            For Each item In Lista.CheckedItems
                Dim insp = TryCast(item, InspectorLab)
                If insp IsNot Nothing AndAlso insp.IdInspector > 0 Then seleccion.Add(insp.IdInspector)
            Next
            Return seleccion
        End Function

        Private Sub OnAnadirDesdeCombo(sender As Object, e As EventArgs)
            If _cargando OrElse _cboExistentes Is Nothing OrElse _cboExistentes.SelectedItem Is Nothing Then Return
            Dim insp = TryCast(_cboExistentes.SelectedItem, InspectorLab)
            If insp Is Nothing OrElse insp.IdInspector <= 0 Then Return
            ' Finds the combo's inspector in Lista by id, then checks and selects it. Both
            ' controls come from the same catalogue load, so a match is normally found.
            For i = 0 To Lista.Items.Count - 1
                Dim x = TryCast(Lista.Items(i), InspectorLab)
                If x IsNot Nothing AndAlso x.IdInspector = insp.IdInspector Then
                    Lista.SetItemChecked(i, True)
                    Lista.SelectedIndex = i
                    Return
                End If
            Next
        End Sub

        ''' <summary>
        ''' Asks for a name, creates or reuses the inspector, then reloads the list while keeping
        ''' the current checks and adding the new id.
        ''' </summary>
        Private Sub OnNuevo(sender As Object, e As EventArgs)
            If _cargando Then Return
            If Not EsquemaInspectoresDisponible() OrElse _idLab <= 0 Then
                MessageBox.Show(_owner, "Seleccione primero un laboratorio.", "Inspector", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' InputBox returns an empty string on Cancel, so the whitespace test below covers both
            ' cancelling and a blank name.
            Dim nombre = InputBox("Nombre del inspector del laboratorio:", "Nuevo inspector", "")
            If String.IsNullOrWhiteSpace(nombre) Then Return
            ' An existing inspector with the same normalized name is reused or revived, so the id
            ' may be one that is already in the list.
            Dim r = AltaInspectorLaboratorio(_idLab, nombre, _authId)
            If Not String.IsNullOrWhiteSpace(r.MensajeError) Then
                MessageBox.Show(_owner, r.MensajeError, "Nuevo inspector", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            ' The checks are captured before reloading, because CargarParaLaboratorio clears
            ' Lista. The new id is added so the inspector appears checked after the reload.
            Dim sel = IdsSeleccionados()
            If Not sel.Contains(r.IdInspector) Then sel.Add(r.IdInspector)
            CargarParaLaboratorio(_idLab, sel)
        End Sub


    End Class

#End Region

End Module
