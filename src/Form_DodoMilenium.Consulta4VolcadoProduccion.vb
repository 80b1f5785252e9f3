' Builds maximized modal preview windows for query results and writes the consulta 4 production
' data into the database. The generic preview and the consulta 7 preview only show grids, totals
' and export buttons. The consulta 4 preview adds a dump button. Its handlers reach the table,
' label and button through a context object and a components object, so the dialog can refresh
' them while it is open. Each row is sorted into insert, update or skip by
' ClasificarFilaVolcadoConsulta4. That same rule enables the button, feeds the totals label and
' drives AplicarVolcadoConsulta4ProduccionBd, which writes every row in one transaction and rolls
' all of it back if any row fails.
Imports MySqlConnector
Imports System.Globalization

Partial Public Class Form_DodoMilenium
    Inherits Form

    ''' <summary>
    ''' Shows the table in a read-only grid under a toolbar that holds a totals label and export
    ''' buttons. Returns True only when the dialog closes with DialogResult.OK. The Using block
    ''' disposes the window once ShowDialog returns.
    ''' </summary>
    Private Function MostrarVistaPreviaConsulta(titulo As String, datos As DataTable) As Boolean
        Using viewTemp As New Form()
            viewTemp.Text = titulo
            viewTemp.StartPosition = FormStartPosition.CenterParent
            viewTemp.WindowState = FormWindowState.Maximized
            Dim mainLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2
            }
            ' There is one full-width column. Row 0 takes the height of the toolbar, and row 1
            ' gets all the remaining height for the grid.
            mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim toolsPanel As New FlowLayoutPanel() With {
                .Dock = DockStyle.Top,
                .AutoSize = True,
                .WrapContents = True,
                .Padding = New Padding(4)
            }
            Dim lblTotalesPreview As New Label() With {
                .Name = "lbl_totales_preview_consulta",
                .AutoSize = True,
                .Padding = New Padding(4, 6, 12, 6),
                .Font = New Drawing.Font("Tahoma", 9, FontStyle.Bold)
            }
            ' A Nothing table counts as zero rows. The label is computed once when the window
            ' opens, and nothing refreshes it afterwards.
            Dim totalFilas = If(datos Is Nothing, 0, datos.Rows.Count)
            Dim totalPulgadasCent = CalcularTotalPulgadasCentesimales(datos)
            lblTotalesPreview.Text = "Total filas: " & totalFilas.ToString(CultureInfo.InvariantCulture) &
                                     "  |  Total pulgadas centesimales: " & totalPulgadasCent.ToString("0.##", CultureInfo.InvariantCulture)
            toolsPanel.Controls.Add(lblTotalesPreview)
            ' The predicate is a lambda, so the export helper evaluates it when it needs to. Here
            ' it only checks that a table exists, even an empty one.
            AnadirBotonesExportacionPreview(toolsPanel, viewTemp, Function() datos IsNot Nothing)
            Dim gridPreview As New DataGridView() With {
                .Name = "dgv_preview_consulta",
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False
            }
            PrepararGridPreviewMando(gridPreview)
            gridPreview.DataSource = datos
            OcultarColumnasIdEnGridMando(gridPreview)
            DesvincularGridPreviewAlCerrar(viewTemp, gridPreview)
            mainLayout.Controls.Add(toolsPanel, 0, 0)
            mainLayout.Controls.Add(gridPreview, 0, 1)
            viewTemp.Controls.Add(mainLayout)
            Return viewTemp.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' Consulta 4 variant of the preview, with a button that dumps WDUMP production data into the
    ''' database. A Nothing table is replaced by an empty one, so the summary, label and handlers
    ''' never receive Nothing. The context and components objects keep the table and controls
    ''' reachable by the handlers for the whole life of the modal dialog.
    ''' </summary>
    Private Function MostrarVistaPreviaConsulta4ConVolcadoBd(titulo As String, datos As DataTable) As Boolean
        Dim contexto = New VistaPreviaConsulta4Volcado With {
            .Owner = Me,
            .Datos = datos
        }
        If contexto.Datos Is Nothing Then contexto.Datos = New DataTable()
        Using viewTemp As New Form()
            Dim componentes As New ComponentesVistaPreviaConsulta4()
            componentes.Contexto = contexto
            viewTemp.Text = titulo
            viewTemp.StartPosition = FormStartPosition.CenterParent
            viewTemp.WindowState = FormWindowState.Maximized
            Dim mainLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2
            }
            mainLayout.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim toolsPanel As New FlowLayoutPanel() With {
                .Dock = DockStyle.Top,
                .AutoSize = True,
                .WrapContents = False,
                .Padding = New Padding(4)
            }
            componentes.LblTotales = New Label() With {
                .Name = "lbl_totales_consulta_4",
                .AutoSize = True,
                .Padding = New Padding(4, 6, 12, 6),
                .Font = New Drawing.Font("Tahoma", 9, FontStyle.Bold)
            }
            componentes.LblTotales.Text = FormatearEtiquetaTotalesConsulta4Volcado(contexto.Datos)
            componentes.BtVolcarBd = New Button() With {
                .Name = "bt_volcar_consulta_4_bd",
                .Text = "Volcar producción WDUMP → BD",
                .AutoSize = True,
                .Padding = New Padding(8, 4, 8, 4),
                .Enabled = ResumirVolcadoConsulta4(contexto.Datos).Volcables > 0
            }
            toolsPanel.Controls.Add(componentes.LblTotales)
            toolsPanel.Controls.Add(componentes.BtVolcarBd)
            ' Export uses TieneDatos, which requires at least one row, not just a table.
            AnadirBotonesExportacionPreview(toolsPanel, viewTemp, Function() contexto.TieneDatos)
            componentes.GridPreview = New DataGridView() With {
                .Name = "dgv_preview_consulta_4",
                .Dock = DockStyle.Fill,
                .ReadOnly = True,
                .AllowUserToAddRows = False,
                .AllowUserToDeleteRows = False
            }
            PrepararGridPreviewMando(componentes.GridPreview)
            componentes.GridPreview.DataSource = contexto.Datos
            ' Each time the grid finishes a binding operation, the handler recomputes the label
            ' and the button state from the current table.
            AddHandler componentes.GridPreview.DataBindingComplete, AddressOf componentes.OnDataBindingCompleteGridPreview
            DesvincularGridPreviewAlCerrar(viewTemp, componentes.GridPreview)
            ' The click is forwarded to the owner form together with the table, the button and the
            ' label.
            AddHandler componentes.BtVolcarBd.Click, AddressOf componentes.OnBtVolcarBdClick
            mainLayout.Controls.Add(toolsPanel, 0, 0)
            mainLayout.Controls.Add(componentes.GridPreview, 0, 1)
            viewTemp.Controls.Add(mainLayout)
            Return viewTemp.ShowDialog(contexto.Owner) = DialogResult.OK
        End Using
    End Function

    ''' <summary>
    ''' TotalFilas counts every row in the table. Volcables is always Inserts plus Updates, and rows
    ''' classified as skip appear only in TotalFilas.
    ''' </summary>
    Private Structure ResumenVolcadoConsulta4
        Friend TotalFilas As Integer
        Friend Volcables As Integer
        Friend Inserts As Integer
        Friend Updates As Integer
    End Structure

    ''' <summary>
    ''' Mantiene el contexto necesario para refrescar la pre-visualización y lanzar el volcado contra la BD.
    ''' </summary>
    Private NotInheritable Class VistaPreviaConsulta4Volcado
        Friend Property Owner As Form_DodoMilenium
        Friend Property Datos As DataTable

        Friend ReadOnly Property TieneDatos As Boolean
            Get
                ' False both for a missing table and for an empty one.
                Return Datos IsNot Nothing AndAlso Datos.Rows.Count > 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Controles y handlers del mando consulta 4 para leer el estado real del grid al lanzar el volcado.
    ''' </summary>
    Private NotInheritable Class ComponentesVistaPreviaConsulta4
        Friend Property Contexto As VistaPreviaConsulta4Volcado
        Friend Property LblTotales As Label
        Friend Property BtVolcarBd As Button
        Friend Property GridPreview As DataGridView

        ''' <summary>
        ''' Skips any control that has already been disposed, so a binding event that arrives while
        ''' the window is closing does not touch a dead label or button.
        ''' </summary>
        Friend Sub OnDataBindingCompleteGridPreview(sender As Object, e As DataGridViewBindingCompleteEventArgs)
            If LblTotales IsNot Nothing AndAlso Not LblTotales.IsDisposed Then
                LblTotales.Text = FormatearEtiquetaTotalesConsulta4Volcado(Contexto.Datos)
            End If
            If BtVolcarBd IsNot Nothing AndAlso Not BtVolcarBd.IsDisposed Then
                BtVolcarBd.Enabled = ResumirVolcadoConsulta4(Contexto.Datos).Volcables > 0
            End If
        End Sub

        Friend Sub OnBtVolcarBdClick(sender As Object, e As EventArgs)
            Contexto.Owner.EjecutarVolcadoConsulta4ProduccionDesdePreview(Contexto.Datos, BtVolcarBd, LblTotales)
        End Sub
    End Class

    ''' <summary>
    ''' A Nothing table returns an all-zero summary. Example: 5 rows, of which 2 are eligible and
    ''' marked CASADA_SIN_FILA_PROD, 1 is eligible with any other clasificacion, and 2 have no valid
    ''' id_union. That gives TotalFilas 5, Volcables 3, Inserts 2, Updates 1.
    ''' </summary>
    Private Shared Function ResumirVolcadoConsulta4(datos As DataTable) As ResumenVolcadoConsulta4
        Dim resultado As New ResumenVolcadoConsulta4
        If datos Is Nothing Then Return resultado
        resultado.TotalFilas = datos.Rows.Count
        For Each r As DataRow In datos.Rows
            If r Is Nothing Then Continue For
            Select Case ClasificarFilaVolcadoConsulta4(r)
                Case "insert"
                    resultado.Volcables += 1
                    resultado.Inserts += 1
                Case "update"
                    resultado.Volcables += 1
                    resultado.Updates += 1
            End Select
        Next
        Return resultado
    End Function

    ''' <summary>
    ''' Example output: "Total filas: 5  |  Volcables a BD: 3 (ins: 2, upd: 1)  |  Total pulgadas
    ''' centesimales: 12.5". The inches use the format 0.##, so at most two decimals are shown and
    ''' trailing zeros are dropped.
    ''' </summary>
    Private Shared Function FormatearEtiquetaTotalesConsulta4Volcado(datos As DataTable) As String
        Dim resumen = ResumirVolcadoConsulta4(datos)
        Dim pulgadas = CalcularTotalPulgadasCentesimales(datos)
        Return "Total filas: " & resumen.TotalFilas.ToString(CultureInfo.InvariantCulture) &
               "  |  Volcables a BD: " & resumen.Volcables.ToString(CultureInfo.InvariantCulture) &
               " (ins: " & resumen.Inserts.ToString(CultureInfo.InvariantCulture) &
               ", upd: " & resumen.Updates.ToString(CultureInfo.InvariantCulture) & ")" &
               "  |  Total pulgadas centesimales: " & pulgadas.ToString("0.##", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Returns "insert", "update" or "" for skip. The row must have an id_union that parses as a
    ''' positive integer: "12" passes, while "0", "-3", "abc" and "12.5" are skipped. It must also
    ''' have at least one file value whose database counterpart is empty. Only then does
    ''' clasificacion decide the result: CASADA_SIN_FILA_PROD, trimmed and compared
    ''' case-insensitively, gives insert. Anything else, including a missing or null column, gives
    ''' update.
    ''' </summary>
    Private Shared Function ClasificarFilaVolcadoConsulta4(r As DataRow) As String
        If r Is Nothing OrElse r.Table Is Nothing Then Return ""
        If Not r.Table.Columns.Contains("id_union") Then Return ""
        If r.IsNull("id_union") Then Return ""

        Dim idUnion As Integer
        If Not Integer.TryParse(Convert.ToString(r("id_union"), CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, idUnion) OrElse
           idUnion <= 0 Then
            Return ""
        End If

        If Not FilaConsulta4TieneHuecosVolcables(r) Then Return ""

        Dim clasificacion As String = ""
        If r.Table.Columns.Contains("clasificacion") AndAlso Not r.IsNull("clasificacion") Then
            clasificacion = Convert.ToString(r("clasificacion"), CultureInfo.InvariantCulture).Trim()
        End If

        If String.Equals(clasificacion, "CASADA_SIN_FILA_PROD", StringComparison.OrdinalIgnoreCase) Then
            Return "insert"
        End If

        Return "update"
    End Function

    ''' <summary>
    ''' True as soon as one field has a file-side value and an empty database side. The dates pair
    ''' beveling, fitup and weld with their _bd columns. The welder and WPS count only when their
    ''' resolved id is greater than 0.
    ''' </summary>
    Private Shared Function FilaConsulta4TieneHuecosVolcables(r As DataRow) As Boolean
        If LeerFechaCelda(r, "beveling_fic").HasValue AndAlso FechaProduccionBdHueca(r, "beveling_bd") Then Return True
        If LeerFechaCelda(r, "fitup_fic").HasValue AndAlso FechaProduccionBdHueca(r, "fitup_bd") Then Return True
        If LeerFechaCelda(r, "weld_fic").HasValue AndAlso FechaProduccionBdHueca(r, "weld_bd") Then Return True
        If LeerEnteroOpcionalCelda(r, "id_soldador_resuelto").GetValueOrDefault() > 0 AndAlso EnteroProduccionBdHueco(r, "soldador_bd") Then
            Return True
        End If
        If LeerEnteroOpcionalCelda(r, "id_wps_resuelto").GetValueOrDefault() > 0 AndAlso EnteroProduccionBdHueco(r, "wps_bd") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' A missing column counts as empty, the same as null or unreadable. A year of 1 or less also
    ''' counts as empty, matching the YEAR(...) &lt;= 1 test in the UPDATE statement.
    ''' </summary>
    Private Shared Function FechaProduccionBdHueca(r As DataRow, nombreColumna As String) As Boolean
        If Not r.Table.Columns.Contains(nombreColumna) Then Return True
        Dim fechaBd = LeerFechaCelda(r, nombreColumna)
        Return fechaBd Is Nothing OrElse fechaBd.Value.Year <= 1
    End Function

    ''' <summary>
    ''' A missing column, a null, an unparseable value or any value of 0 or less counts as empty,
    ''' matching the &lt;= 0 test in the UPDATE statement.
    ''' </summary>
    Private Shared Function EnteroProduccionBdHueco(r As DataRow, nombreColumna As String) As Boolean
        If Not r.Table.Columns.Contains(nombreColumna) Then Return True
        Dim valorBd = LeerEnteroOpcionalCelda(r, nombreColumna)
        Return valorBd Is Nothing OrElse valorBd.Value <= 0
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing row, table or column and for null. Integer and Long cells are
    ''' returned as they are, including 0 or negative values, and CInt throws OverflowException for
    ''' a Long outside the Integer range. Any other value goes through text parsing and is accepted
    ''' only if it is positive. So an Integer 0 returns 0, but the text "0" returns Nothing.
    ''' </summary>
    Private Shared Function LeerEnteroOpcionalCelda(r As DataRow, nombreColumna As String) As Integer?
        If r Is Nothing OrElse r.Table Is Nothing OrElse Not r.Table.Columns.Contains(nombreColumna) OrElse r.IsNull(nombreColumna) Then Return Nothing
        Dim valor = r(nombreColumna)
        If TypeOf valor Is Integer Then Return CInt(valor)
        If TypeOf valor Is Long Then Return CInt(CLng(valor))

        Dim parsed As Integer
        If Integer.TryParse(Convert.ToString(valor, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, parsed) AndAlso parsed > 0 Then
            Return parsed
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The time part is always dropped. Text is parsed with the invariant culture first, which
    ''' reads numeric day and month month-first, and only if that fails with the current culture.
    ''' Empty or unparseable text returns Nothing.
    ''' </summary>
    Private Shared Function LeerFechaCelda(r As DataRow, nombreColumna As String) As Date?
        If r Is Nothing OrElse r.Table Is Nothing OrElse Not r.Table.Columns.Contains(nombreColumna) OrElse r.IsNull(nombreColumna) Then
            Return Nothing
        End If

        Dim valor = r(nombreColumna)
        If TypeOf valor Is Date Then Return CType(valor, Date).Date
        If TypeOf valor Is DateTime Then Return CType(valor, DateTime).Date

        Dim texto = Convert.ToString(valor, CultureInfo.InvariantCulture).Trim()
        If texto.Length = 0 Then Return Nothing

        Dim parsed As Date
        If Date.TryParse(texto, CultureInfo.InvariantCulture, DateTimeStyles.None, parsed) Then
            Return parsed.Date
        End If
        If Date.TryParse(texto, CultureInfo.CurrentCulture, DateTimeStyles.None, parsed) Then
            Return parsed.Date
        End If
        Return Nothing
    End Function

    Private Shared Function ParametroFechaOpcional(fecha As Date?) As Object
        If fecha.HasValue Then Return fecha.Value
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' Values of 0 or less become DBNull as well, so the SQL never writes a non-positive welder or
    ''' WPS id.
    ''' </summary>
    Private Shared Function ParametroEnteroOpcional(valor As Integer?) As Object
        If valor.HasValue AndAlso valor.Value > 0 Then Return valor.Value
        Return DBNull.Value
    End Function

    ''' <summary>
    ''' The INSERT and UPDATE statements use the same parameter names, so one setup serves both.
    ''' AddWithValue takes each parameter type from the value passed in.
    ''' </summary>
    Private Shared Sub ConfigurarParametrosVolcadoConsulta4(cmd As MySqlCommand, idUnion As Integer, authId As String, beveling As Date?, fitup As Date?, weld As Date?, idSoldador As Integer?, idWps As Integer?)
        cmd.Parameters.AddWithValue("@u", idUnion)
        cmd.Parameters.AddWithValue("@bevel", ParametroFechaOpcional(beveling))
        cmd.Parameters.AddWithValue("@fitup", ParametroFechaOpcional(fitup))
        cmd.Parameters.AddWithValue("@weld", ParametroFechaOpcional(weld))
        cmd.Parameters.AddWithValue("@soldador", ParametroEnteroOpcional(idSoldador))
        cmd.Parameters.AddWithValue("@wps", ParametroEnteroOpcional(idWps))
        cmd.Parameters.AddWithValue("@e", authId)
    End Sub

    ''' <summary>
    ''' Fills only database columns that are empty (null, year of 1 or less, or an id of 0 or less)
    ''' when the parameter has a value, and keeps any existing value. The WHERE clause matches a row
    ''' only if at least one such gap can be filled, so nothing is affected when there is no gap.
    ''' Whenever a row is updated, e_crear and f_crear are overwritten. The mapping is bevel to
    ''' fecha_armado, fitup to fecha_punteado and weld to fecha_soldado.
    ''' </summary>
    Private Shared Function SqlUpdateVolcadoConsulta4Produccion() As String
        Return "UPDATE gstpr_wm_datos_produccion_union " &
               "SET fecha_armado = CASE WHEN (fecha_armado IS NULL OR YEAR(fecha_armado) <= 1) AND @bevel IS NOT NULL THEN @bevel ELSE fecha_armado END, " &
               "fecha_punteado = CASE WHEN (fecha_punteado IS NULL OR YEAR(fecha_punteado) <= 1) AND @fitup IS NOT NULL THEN @fitup ELSE fecha_punteado END, " &
               "fecha_soldado = CASE WHEN (fecha_soldado IS NULL OR YEAR(fecha_soldado) <= 1) AND @weld IS NOT NULL THEN @weld ELSE fecha_soldado END, " &
               "soldador1 = CASE WHEN (soldador1 IS NULL OR soldador1 <= 0) AND @soldador IS NOT NULL THEN @soldador ELSE soldador1 END, " &
               "wps = CASE WHEN (wps IS NULL OR wps <= 0) AND @wps IS NOT NULL THEN @wps ELSE wps END, " &
               "e_crear = @e, f_crear = NOW() " &
               "WHERE f_eliminar IS NULL AND id_union = @u AND ( " &
               " ((fecha_armado IS NULL OR YEAR(fecha_armado) <= 1) AND @bevel IS NOT NULL)  " &
               " OR ((fecha_punteado IS NULL OR YEAR(fecha_punteado) <= 1) AND @fitup IS NOT NULL)  " &
               " OR ((fecha_soldado IS NULL OR YEAR(fecha_soldado) <= 1) AND @weld IS NOT NULL)  " &
               " OR ((soldador1 IS NULL OR soldador1 <= 0) AND @soldador IS NOT NULL)  " &
               " OR ((wps IS NULL OR wps <= 0) AND @wps IS NOT NULL))"
    End Function

    ''' <summary>
    ''' Inserts from DUAL only when no row that is not deleted already exists for the union. If one
    ''' does exist, zero rows are affected, and the caller then falls back to the UPDATE.
    ''' </summary>
    Private Shared Function SqlInsertVolcadoConsulta4Produccion() As String
        Return "INSERT INTO gstpr_wm_datos_produccion_union (id_union, fecha_armado, fecha_punteado, fecha_soldado, soldador1, wps, e_crear, f_crear) " &
               "SELECT @u, @bevel, @fitup, @weld, @soldador, @wps, @e, NOW() FROM DUAL " &
               "WHERE NOT EXISTS ( " &
               " SELECT 1 FROM gstpr_wm_datos_produccion_union p  " &
               " WHERE p.f_eliminar IS NULL AND p.id_union = @u)"
    End Function

    ''' <summary>
    ''' Rows are classified again here, so the result reflects the table as it is at dump time.
    ''' Omitidas counts rows classified as skip plus rows where neither statement affected anything.
    ''' Errores counts rows whose command threw.
    ''' </summary>
    Private Shared Function AplicarVolcadoConsulta4ProduccionBd(datos As DataTable, authId As String) As ResultadoVolcadoConsulta4
        Dim resultado As New ResultadoVolcadoConsulta4 With {
            .FilasSoldadoCompletado = New List(Of Integer)()
        }
        ' An empty or missing table returns at once, with zero counters and an empty list.
        If datos Is Nothing OrElse datos.Rows.Count = 0 Then Return resultado

        Dim conexionTemp As New Conexion(Nothing)
        Try
            If Not conexionTemp.IsOpen() Then
                conexionTemp.AbrirConexion(True)
            End If
            If Not conexionTemp.IsOpen() Then
                Throw New InvalidOperationException("No hay conexión con la base de datos.")
            End If

            ' Auto-close is suspended so the connection stays open for the whole transaction. The
            ' Finally block resumes it and closes the connection, even when an exception escapes.
            conexionTemp.SuspenderAutoCierreConexion()
            conexionTemp.BeginTransaction()

            For Each r As DataRow In datos.Rows
                If r Is Nothing Then Continue For

                Dim clasificacion = ClasificarFilaVolcadoConsulta4(r)
                If clasificacion.Length = 0 Then
                    resultado.Omitidas += 1
                    Continue For
                End If

                ' This parse cannot fail, because the classification already checked that id_union
                ' is a positive integer.
                Dim idUnion = Integer.Parse(Convert.ToString(r("id_union"), CultureInfo.InvariantCulture), CultureInfo.InvariantCulture)
                Dim beveling = LeerFechaCelda(r, "beveling_fic")
                Dim fitup = LeerFechaCelda(r, "fitup_fic")
                Dim weld = LeerFechaCelda(r, "weld_fic")
                Dim idSoldador = LeerEnteroOpcionalCelda(r, "id_soldador_resuelto")
                Dim idWps = LeerEnteroOpcionalCelda(r, "id_wps_resuelto")
                ' This is read before any write, so FilasSoldadoCompletado lists only unions whose
                ' weld date was empty in the database and is now filled from the file.
                Dim soldadoEnBdHueco = FechaProduccionBdHueca(r, "weld_bd")

                Try
                    Dim afectadas As Boolean = False
                    ' An insert row tries the INSERT first. If a production row already exists,
                    ' that affects 0 rows and the UPDATE below runs instead. An update row goes
                    ' straight to the UPDATE.
                    If clasificacion = "insert" Then
                        Using cmdInsert As New MySqlCommand(SqlInsertVolcadoConsulta4Produccion(), conexionTemp.conexion)
                            cmdInsert.Transaction = conexionTemp.myTrans
                            ConfigurarParametrosVolcadoConsulta4(cmdInsert, idUnion, authId, beveling, fitup, weld, idSoldador, idWps)
                            afectadas = (cmdInsert.ExecuteNonQuery() > 0)
                            If afectadas Then resultado.Inserts += 1
                        End Using
                    End If

                    If Not afectadas Then
                        Using cmdUpdate As New MySqlCommand(SqlUpdateVolcadoConsulta4Produccion(), conexionTemp.conexion)
                            cmdUpdate.Transaction = conexionTemp.myTrans
                            ConfigurarParametrosVolcadoConsulta4(cmdUpdate, idUnion, authId, beveling, fitup, weld, idSoldador, idWps)
                            afectadas = (cmdUpdate.ExecuteNonQuery() > 0)
                            If afectadas Then resultado.Updates += 1
                        End Using
                    End If

                    If afectadas Then
                        If soldadoEnBdHueco AndAlso weld.HasValue Then
                            resultado.FilasSoldadoCompletado.Add(idUnion)
                        End If
                    Else
                        resultado.Omitidas += 1
                    End If
                Catch
                    resultado.Errores += 1
                End Try
            Next

            ' A single failed row rolls back the whole transaction. Inserts, Updates and the
            ' welded list are reset to reflect that, while Omitidas and Errores keep their counts.
            If resultado.Errores > 0 Then
                conexionTemp.RollbackTransaction()
                resultado.Inserts = 0
                resultado.Updates = 0
                resultado.FilasSoldadoCompletado.Clear()
            Else
                conexionTemp.CommitTransaction()
            End If
        Finally
            conexionTemp.ReanudarAutoCierreConexion()
            conexionTemp.CerrarConexion()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Shows three tabs: missing in the database, different between WDUMP and the database, and
    ''' incomplete in the database. Each tab title shows its row count. Missing tables become empty,
    ''' so the counts and lambdas never see Nothing.
    ''' </summary>
    Private Function MostrarVistaPreviaConsulta7DosFases(datosFaltantes As DataTable, datosDistintos As DataTable, Optional datosIncompletas As DataTable = Nothing) As Boolean
        If datosFaltantes Is Nothing Then datosFaltantes = New DataTable()
        If datosDistintos Is Nothing Then datosDistintos = New DataTable()
        If datosIncompletas Is Nothing Then datosIncompletas = New DataTable()
        Using viewTemp As New Form()
            viewTemp.Text = "Mando consulta 7 · Características unión (WDUMP / incompletas BD)"
            viewTemp.StartPosition = FormStartPosition.CenterParent
            viewTemp.WindowState = FormWindowState.Maximized
            Dim mainLayout As New TableLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .ColumnCount = 1,
                .RowCount = 2
            }
            mainLayout.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            mainLayout.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            Dim toolsPanel As New FlowLayoutPanel() With {
                .Dock = DockStyle.Fill,
                .AutoSize = True,
                .Padding = New Padding(6, 4, 6, 4)
            }
            ' Export is enabled when any of the three tables has rows.
            AnadirBotonesExportacionPreview(toolsPanel, viewTemp, Function() datosFaltantes.Rows.Count > 0 OrElse datosDistintos.Rows.Count > 0 OrElse datosIncompletas.Rows.Count > 0)
            Dim tabsFases As New TabControl() With {
                .Dock = DockStyle.Fill
            }
            Dim tabFaltantes As New TabPage("1. Faltantes en BD (" & datosFaltantes.Rows.Count.ToString(CultureInfo.InvariantCulture) & ")")
            tabFaltantes.Padding = New Padding(4)
            tabFaltantes.Controls.Add(CrearPanelFaseConsulta7(datosFaltantes, Consulta7Modo.Faltantes))
            Dim tabDistintos As New TabPage("2. Distintos WDUMP vs BD (" & datosDistintos.Rows.Count.ToString(CultureInfo.InvariantCulture) & ")")
            tabDistintos.Padding = New Padding(4)
            tabDistintos.Controls.Add(CrearPanelFaseConsulta7(datosDistintos, Consulta7Modo.Distintos))
            Dim totalIncompletas = datosIncompletas.Rows.Count
            Dim totalBridadas = 0
            ' Counts flanged unions only when the column exists and skips nulls. Only a value that
            ' converts to 1 counts. Convert.ToInt32 throws if a non-null value is not numeric.
            If datosIncompletas.Columns.Contains("es_bridada") Then
                For Each r As DataRow In datosIncompletas.Rows
                    If Not r.IsNull("es_bridada") AndAlso Convert.ToInt32(r("es_bridada"), CultureInfo.InvariantCulture) = 1 Then
                        totalBridadas += 1
                    End If
                Next
            End If
            Dim tabIncompletas As New TabPage("3. Datos incompletos BD (" & totalIncompletas.ToString(CultureInfo.InvariantCulture) & ")")
            tabIncompletas.Padding = New Padding(4)
            tabIncompletas.Controls.Add(CrearPanelSoloLecturaConsulta7(datosIncompletas,
                "Uniones con definición incompleta: " & totalIncompletas.ToString(CultureInfo.InvariantCulture) &
                " (bridadas: " & totalBridadas.ToString(CultureInfo.InvariantCulture) &
                "). Obligatorios: tipo_unión, ubicación, especificación, diámetro, material; schedule (soldadas) o rating (bridadas). Solo lectura."))
            tabsFases.TabPages.Add(tabFaltantes)
            tabsFases.TabPages.Add(tabDistintos)
            tabsFases.TabPages.Add(tabIncompletas)
            mainLayout.Controls.Add(toolsPanel, 0, 0)
            mainLayout.Controls.Add(tabsFases, 0, 1)
            viewTemp.Controls.Add(mainLayout)
            Return viewTemp.ShowDialog(Me) = DialogResult.OK
        End Using
    End Function

End Class
