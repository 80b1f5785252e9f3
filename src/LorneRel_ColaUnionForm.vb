' Shows one subject's queue of pending union creations in a grid and lets the employee enqueue new
' unions, assign Rework Codes, authorize or unauthorize rows, discard them and launch
' LorneRelRobot. Every action follows the same pattern: open an operating connection, call a
' static helper on LorneRelColaUnionAcciones or LorneRelColaUnionConsultas, close the connection
' in Finally, then rebuild the grid with CargarGrid so it shows the database state again. Writes
' never use the whole grid; IdsSeleccionPorEstado first narrows the selected rows to the states
' that action accepts. Authorization rights are read once in the constructor and both hide the
' authorize buttons and guard their handlers. The constructor only builds controls; the Load event
' then fills the Rework catalog and the grid, in that order.
Imports System.Globalization

''' <summary>
''' Ventana y controles de la cola de uniones de LorneRel.
''' </summary>
''' <remarks>
''' Las filas nacen en PENDIENTE: solo el empleado con permiso las AUTORIZA.
''' El robot (LorneRelRobot) solo consume lo AUTORIZADO. Cada reparación lleva
''' el Rework Code que el empleado asigna antes de autorizar.
''' </remarks>
Public Class LorneRel_ColaUnionForm
    Inherits Form

    ''' <summary>Slug del permiso que abre la ventana.</summary>
    Public Const SlugPermisoForm As String = "acceso_form_lornerel_crear_uniones"

    ''' <summary>Slug del permiso que permite autorizar la creación.</summary>
    Public Const SlugPermisoAutorizar As String = "acceso_lornerel_autorizar_creacion_union"

    ''' <summary>Tope de filas del grid.</summary>
    Private Const MaxFilasGrid As Integer = 5000

    ''' <summary>
    ''' Subject id that scopes every query, write and robot launch made from this window.
    ''' </summary>
    Private ReadOnly _idAsunto As Integer
    Private ReadOnly _authId As String
    ''' <summary>
    ''' Numeric form of the employee id, used for state changes, discard reasons and the robot
    ''' launch; it stays 0 when authId is not a whole number.
    ''' </summary>
    Private ReadOnly _authIdInt As Integer
    ''' <summary>
    ''' Fixed for the window's lifetime, so a permission granted or revoked while the window is open
    ''' has no effect until it is reopened.
    ''' </summary>
    Private ReadOnly _puedeAutorizar As Boolean

    Private cboEstado As ComboBox
    Private chkSoloConProduccion As CheckBox
    Private cboReworkCode As ComboBox
    Private btnBuscarPendientes As Button
    Private btnRefrescar As Button

    Private btnAsignarRework As Button
    Private btnAutorizar As Button
    Private btnQuitarAutorizacion As Button
    Private btnDescartar As Button
    Private btnLanzarRobot As Button
    Private lblResumen As Label
    Private dgv As DataGridView
    Private bs As BindingSource

    Public Sub New(idAsunto As Integer, authId As String, permisos As ArrayList)
        _idAsunto = idAsunto
        _authId = If(authId, "")
        ' The TryParse result is ignored on purpose here: on failure it writes 0 into _authIdInt,
        ' and that 0 is what later calls receive.
        Integer.TryParse(_authId, NumberStyles.Integer, CultureInfo.InvariantCulture, _authIdInt)
        ' Checked once against the permissions list passed in; the slug must match
        ' SlugPermisoAutorizar exactly as the guard compares it.
        _puedeAutorizar = PermissionGuard.TienePermiso(permisos, SlugPermisoAutorizar)
        InicializarUi()
    End Sub

    Private Sub InicializarUi()
        Me.Text = "Crear uniones en LorneRel · asunto " & _idAsunto.ToString(CultureInfo.InvariantCulture)
        Me.StartPosition = FormStartPosition.CenterScreen
        Me.FormBorderStyle = FormBorderStyle.Sizable
        Me.MinimizeBox = True
        Me.MaximizeBox = True
        Me.ShowInTaskbar = True
        Me.Width = 1180
        Me.Height = 680
        Me.MinimumSize = New Size(940, 540)

        ' Four stacked rows: a 40 px filter bar, a 28 px summary line, the grid taking all
        ' remaining height, and a 76 px action bar tall enough for its buttons to wrap onto a
        ' second line.
        Dim outer As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4
        }
        outer.RowStyles.Add(New RowStyle(SizeType.Absolute, 40))
        outer.RowStyles.Add(New RowStyle(SizeType.Absolute, 28))
        outer.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
        outer.RowStyles.Add(New RowStyle(SizeType.Absolute, 76))

        Dim filtros As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .Padding = New Padding(6, 6, 0, 0)
        }
        filtros.Controls.Add(New Label() With {
            .Text = "Estado:",
            .AutoSize = True,
            .Padding = New Padding(0, 6, 0, 0)
        })
        cboEstado = New ComboBox() With {.Width = 140, .DropDownStyle = ComboBoxStyle.DropDownList}
        cboEstado.Items.AddRange(New Object() {
            "PENDIENTE", "AUTORIZADO", "EN_PROCESO", "CREADO", "ERROR", "DESCARTADO", "(todos)"
        })
        ' Selecting the first item before the handler is attached keeps the grid from loading
        ' during construction; the first load happens in FormLoad.
        cboEstado.SelectedIndex = 0
        ' Each change of the state filter goes back to the database rather than filtering the rows
        ' already loaded.
        AddHandler cboEstado.SelectedIndexChanged, Sub(s, a) CargarGrid()
        filtros.Controls.Add(cboEstado)

        ' Read only by BuscarPendientesClick when enqueuing; it does not filter what the grid
        ' shows.
        chkSoloConProduccion = New CheckBox() With {
            .Text = "Al buscar, solo uniones con producción",
            .AutoSize = True,
            .Checked = True,
            .Padding = New Padding(14, 4, 0, 0)
        }
        filtros.Controls.Add(chkSoloConProduccion)

        btnBuscarPendientes = New Button() With {
            .Text = "Buscar pendientes y encolar…",
            .Width = 200,
            .Height = 26,
            .Margin = New Padding(14, 2, 0, 0)
        }
        AddHandler btnBuscarPendientes.Click, AddressOf BuscarPendientesClick
        filtros.Controls.Add(btnBuscarPendientes)

        btnRefrescar = New Button() With {
            .Text = "Refrescar",
            .Width = 90,
            .Height = 26,
            .Margin = New Padding(8, 2, 0, 0)
        }
        AddHandler btnRefrescar.Click, Sub(s, a) CargarGrid()
        filtros.Controls.Add(btnRefrescar)

        lblResumen = New Label() With {
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Padding = New Padding(6, 0, 0, 0)
        }

        bs = New BindingSource()
        ' The grid is read-only with multi-row full selection: rows change only through the action
        ' buttons, which read the selected rows' bound DataRowView.
        dgv = New DataGridView() With {
            .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False,
            .AllowUserToDeleteRows = False,
            .ReadOnly = True,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
            .MultiSelect = True,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells,
            .RowHeadersVisible = False
        }
        ' Columns are generated from whatever DataTable is bound, so hiding and renaming must run
        ' again after every rebind.
        AddHandler dgv.DataBindingComplete, AddressOf OnDataBindingComplete

        Dim acciones As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = True,
            .Padding = New Padding(6, 6, 0, 0)
        }
        acciones.Controls.Add(New Label() With {
            .Text = "Rework Code:",
            .AutoSize = True,
            .Padding = New Padding(0, 6, 0, 0)
        })
        ' Filled by CargarCatalogoRework; index 0 is always the "(sin Rework Code)" entry that
        ' AsignarReworkClick treats as clearing the code.
        cboReworkCode = New ComboBox() With {.Width = 150, .DropDownStyle = ComboBoxStyle.DropDownList}
        acciones.Controls.Add(cboReworkCode)

        btnAsignarRework = New Button() With {
            .Text = "Asignar a la selección",
            .Width = 150,
            .Height = 26,
            .Margin = New Padding(6, 2, 0, 0)
        }
        AddHandler btnAsignarRework.Click, AddressOf AsignarReworkClick
        acciones.Controls.Add(btnAsignarRework)

        ' Hidden without permission; AutorizarClick still checks _puedeAutorizar itself, so
        ' visibility is not the only barrier.
        btnAutorizar = New Button() With {
            .Text = "Autorizar selección",
            .Width = 140,
            .Height = 26,
            .Margin = New Padding(18, 2, 0, 0),
            .Visible = _puedeAutorizar
        }
        AddHandler btnAutorizar.Click, AddressOf AutorizarClick
        acciones.Controls.Add(btnAutorizar)

        btnQuitarAutorizacion = New Button() With {
            .Text = "Quitar autorización",
            .Width = 140,
            .Height = 26,
            .Margin = New Padding(6, 2, 0, 0),
            .Visible = _puedeAutorizar
        }
        AddHandler btnQuitarAutorizacion.Click, AddressOf QuitarAutorizacionClick
        acciones.Controls.Add(btnQuitarAutorizacion)

        btnDescartar = New Button() With {
            .Text = "Descartar",
            .Width = 100,
            .Height = 26,
            .Margin = New Padding(6, 2, 0, 0)
        }
        AddHandler btnDescartar.Click, AddressOf DescartarClick
        acciones.Controls.Add(btnDescartar)

        btnLanzarRobot = New Button() With {
            .Text = "Lanzar LorneRelRobot",
            .Width = 160,
            .Height = 26,
            .Margin = New Padding(18, 2, 0, 0),
            .Visible = _puedeAutorizar
        }
        AddHandler btnLanzarRobot.Click, AddressOf LanzarRobotClick
        acciones.Controls.Add(btnLanzarRobot)

        outer.Controls.Add(filtros, 0, 0)
        outer.Controls.Add(lblResumen, 0, 1)
        outer.Controls.Add(dgv, 0, 2)
        outer.Controls.Add(acciones, 0, 3)
        Me.Controls.Add(outer)

        ' Loading is deferred to Load so data access and its error dialogs run when the window is
        ' being shown, not inside the constructor.
        AddHandler Me.Load, AddressOf FormLoad
    End Sub

    Private Sub FormLoad(sender As Object, e As EventArgs)
        ' If the catalog load throws, control jumps to Catch and CargarGrid is skipped, leaving an
        ' empty grid until the user refreshes.
        Try
            CargarCatalogoRework()
            CargarGrid()
        Catch ex As Exception
            MessageBox.Show(Me, "Error al inicializar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>Rellena el selector de Rework Code con el catálogo de códigos
    ''' del último fichero WDUMP del asunto.</summary>
    Private Sub CargarCatalogoRework()
        ' Starts as Nothing so Finally can always call CerrarConexionOperativa, even when opening
        ' the connection itself failed.
        Dim con As Conexion = Nothing
        Try
            con = LorneRelColaUnionAcciones.AbrirConexionOperativa()
            ' The catalog is taken from the subject's most recent WDUMP file, the same file
            ' AutorizarClick compares against.
            Dim idFichero As Long = LorneRelColaUnionConsultas.UltimoIdFicheroWdump(con, _idAsunto)
            Dim catalogo As DataTable = LorneRelColaUnionConsultas.CatalogoReworkCode(con, idFichero)
            ' Clear and re-add so the sentinel always sits at index 0 whatever the catalog holds.
            cboReworkCode.Items.Clear()
            cboReworkCode.Items.Add("(sin Rework Code)")
            For Each row As DataRow In catalogo.Rows
                Dim codigo As String = Convert.ToString(row("rework_code"), CultureInfo.InvariantCulture)
                ' Blank codes are skipped and the rest trimmed; repeated codes in the catalog are
                ' not merged here.
                If Not String.IsNullOrWhiteSpace(codigo) Then cboReworkCode.Items.Add(codigo.Trim())
            Next
            ' Always resets to the sentinel, so no code is preselected after a load.
            cboReworkCode.SelectedIndex = 0
        Finally
            LorneRelColaUnionAcciones.CerrarConexionOperativa(con)
        End Try
    End Sub

    ''' <summary>Recarga el grid con la cola del asunto filtrada por estado.</summary>
    Private Sub CargarGrid()
        Dim con As Conexion = Nothing
        ' Wait cursor for the duration of the query; Finally restores it even when loading fails.
        Me.UseWaitCursor = True
        Try
            con = LorneRelColaUnionAcciones.AbrirConexionOperativa()
            Dim estado As String = Convert.ToString(cboEstado.SelectedItem, CultureInfo.InvariantCulture)
            ' MaxFilasGrid caps the rows loaded at 5000, so the grid may show fewer rows than the
            ' queue holds.
            Dim tabla As DataTable = LorneRelColaUnionConsultas.CargarCola(con, _idAsunto, estado, MaxFilasGrid)
            ' Rebinding replaces the table and raises DataBindingComplete; the previous selection
            ' is lost.
            bs.DataSource = tabla
            dgv.DataSource = bs
            ' The first count is the rows loaded under the current filter, e.g. "Filtro actual: 12
            ' filas", while ResumenCola reports on the whole subject queue independent of the
            ' filter.
            lblResumen.Text = "Filtro actual: " & tabla.Rows.Count.ToString(CultureInfo.InvariantCulture) &
                " filas · Cola del asunto: " & LorneRelColaUnionConsultas.ResumenCola(con, _idAsunto)
        Catch ex As Exception
            MessageBox.Show(Me, "Error al cargar la cola: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            LorneRelColaUnionAcciones.CerrarConexionOperativa(con)
            Me.UseWaitCursor = False
        End Try
    End Sub

    ''' <summary>Pone cabeceras legibles y esconde las columnas id_* (internas).</summary>
    Private Sub OnDataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs)
        ' Guards against the event arriving before the grid field is assigned.
        If dgv Is Nothing Then Return
        For Each col As DataGridViewColumn In dgv.Columns
            ' Columns such as id_cola and id_union are only hidden; their values stay readable
            ' through DataBoundItem, which the action handlers rely on.
            If col.Name.StartsWith("id_", StringComparison.OrdinalIgnoreCase) Then
                col.Visible = False
            End If
        Next
        ' PonerCabecera skips absent columns, so the query may omit any of these without error.
        PonerCabecera("cod_isometrico", "ISO")
        PonerCabecera("cod_tramo", "Spool")
        PonerCabecera("cod_union", "W.No")
        PonerCabecera("weld_size", "Dia (in)")
        PonerCabecera("espesor", "Espesor")
        PonerCabecera("weld_cat", "W.Cat")
        PonerCabecera("weld_type", "W.Type")
        PonerCabecera("rework_code", "Rework")
        PonerCabecera("cod_union_original", "Repara a")
        PonerCabecera("f_creacion", "Creada en LorneRel")
        PonerCabecera("f_verificacion", "Verificada vs WDUMP")
    End Sub

    Private Sub PonerCabecera(col As String, texto As String)
        If dgv.Columns.Contains(col) Then dgv.Columns(col).HeaderText = texto
    End Sub

    Private Sub BuscarPendientesClick(sender As Object, e As EventArgs)
        Dim con As Conexion = Nothing
        Me.UseWaitCursor = True
        Try
            con = LorneRelColaUnionAcciones.AbrirConexionOperativa()
            ' Runs with the numeric employee id and the checkbox state; the summary text shown
            ' comes from the result's Texto().
            Dim resultado As LorneRelColaUnionAcciones.ResultadoEncolado = LorneRelColaUnionAcciones.Encolar(con, _idAsunto, _authIdInt, chkSoloConProduccion.Checked, Nothing)
            MessageBox.Show(Me, resultado.Texto(), Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo encolar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            LorneRelColaUnionAcciones.CerrarConexionOperativa(con)
            Me.UseWaitCursor = False
        End Try
        ' Outside the Try, so the grid reloads even after a failed enqueue.
        CargarGrid()
    End Sub

    ''' <summary>Devuelve los id_cola de las filas seleccionadas cuyo estado está
    ''' entre los admitidos.</summary>
    Private Function IdsSeleccionPorEstado(ParamArray estados As String()) As List(Of Long)
        Dim ids As New List(Of Long)
        ' No selection yields an empty list, which every caller treats as "nothing to do".
        If dgv Is Nothing OrElse dgv.SelectedRows.Count = 0 Then Return ids

        For Each fila As DataGridViewRow In dgv.SelectedRows
            ' Rows not backed by a DataRowView cannot give an id_cola and are skipped.
            Dim drv As DataRowView = TryCast(fila.DataBoundItem, DataRowView)
            If drv Is Nothing Then Continue For

            Dim estado As String = Convert.ToString(drv("estado"), CultureInfo.InvariantCulture)
            ' No states means any state is accepted; otherwise the match ignores case. Example:
            ' selected rows PENDIENTE, CREADO, error with ("PENDIENTE","ERROR") return the first
            ' and third id_cola.
            If estados.Length = 0 OrElse estados.Contains(estado, StringComparer.OrdinalIgnoreCase) Then
                ids.Add(Convert.ToInt64(drv("id_cola"), CultureInfo.InvariantCulture))
            End If
        Next
        Return ids
    End Function

    Private Function TextoFila(drv As DataRowView, col As String) As String
        ' Returns "" for a missing row, missing column or DBNull, never Nothing, so callers can
        ' test with IsNullOrWhiteSpace directly.
        If drv Is Nothing OrElse Not drv.Row.Table.Columns.Contains(col) OrElse drv.Row.IsNull(col) Then Return ""
        Return Convert.ToString(drv(col), CultureInfo.InvariantCulture).Trim()
    End Function

    Private Sub AsignarReworkClick(sender As Object, e As EventArgs)
        ' EN_PROCESO, CREADO and DESCARTADO rows are excluded from the selection.
        Dim ids As List(Of Long) = IdsSeleccionPorEstado("PENDIENTE", "AUTORIZADO", "ERROR")
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Seleccione filas en PENDIENTE, AUTORIZADO o ERROR.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim codigo As String = Convert.ToString(cboReworkCode.SelectedItem, CultureInfo.InvariantCulture)
        ' Index 0 (the sentinel) or -1 (nothing selected) saves an empty string; any other entry
        ' saves its text, e.g. choosing "R1" writes "R1" to every selected row.
        Dim aGuardar As String = If(cboReworkCode.SelectedIndex <= 0, "", codigo)

        Dim con As Conexion = Nothing
        Try
            con = LorneRelColaUnionAcciones.AbrirConexionOperativa()
            Dim n As Integer = LorneRelColaUnionAcciones.AsignarReworkCode(con, _idAsunto, ids, aGuardar)
            MessageBox.Show(Me, n.ToString(CultureInfo.InvariantCulture) & " fila(s) actualizadas.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo asignar el Rework Code: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            LorneRelColaUnionAcciones.CerrarConexionOperativa(con)
        End Try
        ' Reloads even after a failure, so the grid reflects what was actually stored.
        CargarGrid()
    End Sub

    ''' <summary>Autoriza la creación en LorneRel de las filas seleccionadas. Las
    ''' filas PENDIENTE pasan a AUTORIZADO (lista para que el robot las cree);
    ''' las ERROR vuelven a AUTORIZADO para reintentarlas. Antes verifica que
    ''' cada fila lleva los datos que el robot necesita para rellenar el
    ''' formulario de alta de LorneRel (W.Cat, diámetro, espesor y, en una
    ''' reparación, Rework Code).</summary>
    Private Sub AutorizarClick(sender As Object, e As EventArgs)
        ' Enforces the permission even if the handler were reached with the button shown.
        If Not _puedeAutorizar Then Return

        ' Only PENDIENTE and ERROR rows are candidates: ERROR rows are retried by authorizing them
        ' again.
        Dim ids As List(Of Long) = IdsSeleccionPorEstado("PENDIENTE", "ERROR")
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Seleccione filas en PENDIENTE (o ERROR para reintentar).", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim omitidas As New List(Of String)
        ' Second pass over the same selection validates each candidate and removes from ids those
        ' the robot could not fill in.
        For Each fila As DataGridViewRow In dgv.SelectedRows
            Dim drv As DataRowView = TryCast(fila.DataBoundItem, DataRowView)
            If drv Is Nothing Then Continue For

            Dim estado As String = TextoFila(drv, "estado")
            ' Uses the same two states as the ids list, so every row validated here has its
            ' id_cola in ids.
            If Not (String.Equals(estado, "PENDIENTE", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(estado, "ERROR", StringComparison.OrdinalIgnoreCase)) Then Continue For

            ' Human-readable label for the warning, e.g. "ISO-1 / 5" from isometric and union
            ' codes.
            Dim referencia As String = TextoFila(drv, "cod_isometrico") & " / " & TextoFila(drv, "cod_union")
            Dim problemas As New List(Of String)
            If String.IsNullOrWhiteSpace(TextoFila(drv, "weld_cat")) Then problemas.Add("falta W.Cat")
            If String.IsNullOrWhiteSpace(TextoFila(drv, "weld_size")) Then problemas.Add("falta diámetro")
            If String.IsNullOrWhiteSpace(TextoFila(drv, "espesor")) Then problemas.Add("falta espesor")
            ' The Rework Code is required only when EsReparacionPorCodigo says the union code
            ' denotes a repair.
            If LorneRelColaUnionConsultas.EsReparacionPorCodigo(TextoFila(drv, "cod_union")) AndAlso
               String.IsNullOrWhiteSpace(TextoFila(drv, "rework_code")) Then problemas.Add("reparación sin Rework Code")
            If problemas.Count > 0 Then
                omitidas.Add(referencia & ": " & String.Join(", ", problemas))
                ' id_cola identifies one queue row, so removing its first occurrence drops exactly
                ' that row.
                ids.Remove(Convert.ToInt64(drv("id_cola"), CultureInfo.InvariantCulture))
            End If
        Next

        If omitidas.Count > 0 Then
            ' At most 15 problems are listed, with "…" appended beyond that; with 20 omitted rows
            ' the text says 20 and lists 15.
            MessageBox.Show(Me,
                            "No se autorizan " & omitidas.Count.ToString(CultureInfo.InvariantCulture) &
                            " fila(s) porque al robot le falta información para rellenar el formulario:" & vbCrLf & vbCrLf &
                            String.Join(vbCrLf, omitidas.Take(15)) &
                            If(omitidas.Count > 15, vbCrLf & "…", ""),
                            Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End If
        ' When validation removed everything, the grid is reloaded and no confirmation is asked.
        If ids.Count = 0 Then
            CargarGrid()
            Return
        End If

        ' Anything other than Yes returns immediately, without touching the database or reloading
        ' the grid.
        If MessageBox.Show(Me,
                           "Se van a autorizar " & ids.Count.ToString(CultureInfo.InvariantCulture) & " unión(es)." & vbCrLf &
                           "AUTORIZADO es el único estado que el robot consume: creará esas welds en LorneRel," & vbCrLf &
                           "y crear una weld en la web del cliente no se deshace desde JalnoVio." & vbCrLf & vbCrLf &
                           "¿Continuar?",
                           "Autorizar creación en LorneRel",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return

        Dim con As Conexion = Nothing
        Dim autorizadas As Integer = 0
        Dim descartadasRepetidas As Integer = 0
        Me.UseWaitCursor = True
        Try
            con = LorneRelColaUnionAcciones.AbrirConexionOperativa()
            ' Si la unión ya existe en LorneRel no se debe autorizar de nuevo ni
            ' crear otro ID encima. La coincidencia se valida contra el último
            ' WDUMP del asunto.
            Dim idFicheroComparacion As Long = LorneRelColaUnionConsultas.UltimoIdFicheroWdump(con, _idAsunto)
            ' Keyed by id_union; rows whose id_union is empty, zero or not numeric never enter the
            ' map and are neither authorized nor discarded in this pass, and two rows sharing an
            ' id_union keep only the later id_cola.
            Dim idPorUnion As New Dictionary(Of Integer, Long)
            For Each fila As DataGridViewRow In dgv.SelectedRows
                Dim drv As DataRowView = TryCast(fila.DataBoundItem, DataRowView)
                If drv Is Nothing Then Continue For

                Dim idCola As Long = Convert.ToInt64(drv("id_cola"), CultureInfo.InvariantCulture)
                If Not ids.Contains(idCola) Then Continue For

                Dim idUnion As Integer
                Integer.TryParse(TextoFila(drv, "id_union"), NumberStyles.Integer, CultureInfo.InvariantCulture, idUnion)
                ' TryParse leaves idUnion at 0 on failure, which the > 0 test excludes.
                If idUnion > 0 Then idPorUnion(idUnion) = idCola
            Next

            ' Asks which of these unions already appear in the latest WDUMP; that set decides the
            ' split below.
            Dim unionesYaEnLorneRel As HashSet(Of Integer) = LorneRelColaUnionConsultas.UnionesYaEnLorneRel(con, idPorUnion.Keys.ToList(), idFicheroComparacion)
            Dim autorizablesIds As New List(Of Long)
            Dim descartablesIds As New List(Of Long)
            ' Each union goes to exactly one list: already present means discard, otherwise
            ' authorize.
            For Each par As KeyValuePair(Of Integer, Long) In idPorUnion
                If unionesYaEnLorneRel.Contains(par.Key) Then
                    descartablesIds.Add(par.Value)
                Else
                    autorizablesIds.Add(par.Value)
                End If
            Next

            If descartablesIds.Count > 0 Then
                ' Already-present rows are discarded with a reason naming the WDUMP file id, and
                ' their count feeds the final message.
                descartadasRepetidas += LorneRelColaUnionAcciones.Descartar(con, _idAsunto, descartablesIds,
                                                                            "Ya existe en LorneRel segun el WDUMP " &
                                                                            idFicheroComparacion.ToString(CultureInfo.InvariantCulture) &
                                                                            "; no se crea")
            End If

            If autorizablesIds.Count > 0 Then
                ' Rows whose union is annulled or removed are discarded, so the changes below skip them.
                LorneRelColaUnionAcciones.Descartar(con, _idAsunto, autorizablesIds, "Unión anulada o eliminada; no se crea", True)
                ' The same id list is passed once with PENDIENTE and once with ERROR as the source
                ' state, covering both kinds of candidate; the two returned counts are added.
                autorizadas += LorneRelColaUnionAcciones.CambiarEstado(con, _idAsunto, autorizablesIds, "PENDIENTE", "AUTORIZADO", _authIdInt)
                autorizadas += LorneRelColaUnionAcciones.CambiarEstado(con, _idAsunto, autorizablesIds, "ERROR", "AUTORIZADO", _authIdInt)
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo autorizar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            LorneRelColaUnionAcciones.CerrarConexionOperativa(con)
            Me.UseWaitCursor = False
        End Try
        ' The reload and summary run even after an exception, with counts reflecting only the
        ' steps finished before it.
        CargarGrid()
        MessageBox.Show(Me,
                        "Autorizadas " & autorizadas.ToString(CultureInfo.InvariantCulture) &
                        If(descartadasRepetidas > 0, " · descartadas por estar ya en LorneRel " & descartadasRepetidas.ToString(CultureInfo.InvariantCulture), ""),
                        Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        ' The robot is offered only when at least one row actually reached AUTORIZADO.
        If autorizadas > 0 Then OfrecerLanzarRobot(autorizadas)
    End Sub

    ''' <summary>Quita la autorización: las filas AUTORIZADO vuelven a PENDIENTE.</summary>
    Private Sub QuitarAutorizacionClick(sender As Object, e As EventArgs)
        If Not _puedeAutorizar Then Return

        ' Only AUTORIZADO rows can be sent back; rows the robot has taken further are left out.
        Dim ids As List(Of Long) = IdsSeleccionPorEstado("AUTORIZADO")
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Seleccione filas AUTORIZADO.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        Dim con As Conexion = Nothing
        Try
            con = LorneRelColaUnionAcciones.AbrirConexionOperativa()
            ' Moves the rows from AUTORIZADO back to PENDIENTE, recording the numeric employee id.
            Dim n As Integer = LorneRelColaUnionAcciones.CambiarEstado(con, _idAsunto, ids, "AUTORIZADO", "PENDIENTE", _authIdInt)
            MessageBox.Show(Me, n.ToString(CultureInfo.InvariantCulture) & " fila(s) de vuelta a PENDIENTE.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo quitar la autorización: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            LorneRelColaUnionAcciones.CerrarConexionOperativa(con)
        End Try
        CargarGrid()
    End Sub

    ''' <summary>Descarta a mano filas que no se van a crear. NO se tocan las que
    ''' el robot ya ha marcado CREADO.</summary>
    Private Sub DescartarClick(sender As Object, e As EventArgs)
        ' EN_PROCESO, CREADO and DESCARTADO rows are never offered for manual discard.
        Dim ids As List(Of Long) = IdsSeleccionPorEstado("PENDIENTE", "AUTORIZADO", "ERROR")
        If ids.Count = 0 Then
            MessageBox.Show(Me, "Seleccione filas PENDIENTE, AUTORIZADO o ERROR. CREADO no se toca.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return
        End If

        If MessageBox.Show(Me,
                           "Se marcarán " & ids.Count.ToString(CultureInfo.InvariantCulture) & " fila(s) como DESCARTADO (no se crearán en LorneRel). ¿Continuar?",
                           Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

        Dim con As Conexion = Nothing
        Try
            con = LorneRelColaUnionAcciones.AbrirConexionOperativa()
            ' The stored reason embeds the numeric employee id, which is 0 when authId was not a
            ' number.
            Dim n As Integer = LorneRelColaUnionAcciones.Descartar(con, _idAsunto, ids, "Descartada a mano por el empleado " & _authIdInt.ToString(CultureInfo.InvariantCulture))
            MessageBox.Show(Me, n.ToString(CultureInfo.InvariantCulture) & " fila(s) descartadas.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(Me, "No se pudo descartar: " & ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            LorneRelColaUnionAcciones.CerrarConexionOperativa(con)
        End Try
        CargarGrid()
    End Sub

    Private Sub LanzarRobotClick(sender As Object, e As EventArgs)
        ' A manual launch processes at most 20 items regardless of how many are authorized.
        LanzarRobot(20)
    End Sub

    Private Sub OfrecerLanzarRobot(nAutorizadas As Integer)
        If MessageBox.Show(Me,
                           "¿Lanzar LorneRelRobot ahora para crear las uniones autorizadas?" & vbCrLf &
                           "(MFA en el móvil si la sesión Chromium está caducada)",
                           "Lanzar robot", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            ' Launches at least 5 items: 3 authorized give 5, 12 authorized give 12.
            LanzarRobot(Math.Max(nAutorizadas, 5))
        End If
    End Sub

    Private Sub LanzarRobot(maxItems As Integer)
        ' The wait cursor is set directly because the launcher call blocks the UI thread until it
        ' returns.
        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim resultado As String
        Try
            ' An exception from the launcher is not caught here; Finally only restores the cursor
            ' before it propagates.
            resultado = LorneRel_RobotLauncher.LanzarAutorizados(maxItems, False, _authIdInt, _authIdInt, Me, False, _idAsunto, False, False, True)
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
        ' Success is judged from the returned text: it must start with "Robot lanzado" and must
        ' not contain "terminó al instante"; any other text, including a changed message wording,
        ' gets the warning icon.
        Dim exito As Boolean = resultado.StartsWith("Robot lanzado", StringComparison.OrdinalIgnoreCase) AndAlso
                               resultado.IndexOf("terminó al instante", StringComparison.OrdinalIgnoreCase) < 0
        LorneRel_UiDialogos.Mostrar(resultado, "LorneRelRobot · crear uniones", MessageBoxButtons.OK,
                                    If(exito, MessageBoxIcon.Information, MessageBoxIcon.Warning), Me)
    End Sub

End Class
