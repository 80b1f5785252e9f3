' Drives the dossier section detail panel of the circuit management form and its toolbar actions.
' `ActualizarPanelDetalle` reads the row selected in `_dgvDosierSecciones` through
' `FilaSeccionActiva`. It fills the title, meta and status labels and sets the action button's
' text and Tag. It also shows the blind-list capture button. The other handlers open modal dialogs
' for the page override, the index templates at obra or client level, and the Excel cell mapping,
' and they check or create obra overrides before opening them. The template, mapping and override
' handlers end by reloading the panel through `CargarPanelDosierConfig`. Shared state includes
' `_idCircuitoDosierCargado`, `_dtDosierSecciones` and `_overridePaginaGenerar`, which holds a
' page override for a later generation.
Imports System.Globalization
Imports MySqlConnector
Imports DataGridViewAutoFilter

Partial Public Class Gestion_Circuitos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the whole detail panel from the current grid row. When no bound row is selected, it
    ''' delegates to `MostrarDetalleVacio` and leaves every other control untouched.
    ''' </summary>
    Private Sub ActualizarPanelDetalle()
        Dim row As DataRow = FilaSeccionActiva()
        If row Is Nothing Then MostrarDetalleVacio() : Return

        Dim titulo As String = Convert.ToString(row("titulo"))
        Dim origen As String = Convert.ToString(row("origen"))
        Dim estado As String = Convert.ToString(row("estado"))
        ' These flags are text columns. Only an exact lowercase "si" is true, so "Si" or a DBNull
        ' value (which `Convert.ToString` turns into "") reads as false.
        Dim obli As Boolean = Convert.ToString(row("obligatorio")) = "si"
        Dim adem As Boolean = Convert.ToString(row("a_demanda")) = "si"
        Dim codSeccion As String = Convert.ToString(row("cod_seccion"))

        Dim codFormato As String = Convert.ToString(row("cod_formato"))
        Dim codGen As String = Convert.ToString(row("cod_generador"))
        Dim codPlant As String = Convert.ToString(row("cod_plantilla"))

        _lblDetalleTitulo.Text = titulo

        ' The origin always comes first, followed by whichever optional parts exist. For example,
        ' origen "GENERAR", cod_formato "F1" and obligatorio "si" give "GENERAR  |  formato F1  |
        ' obligatorio".
        Dim meta As New List(Of String) From {origen}
        If codFormato <> "" Then meta.Add("formato " & codFormato)
        If codGen <> "" Then meta.Add("gen. " & codGen)
        If codPlant <> "" Then meta.Add("plantilla " & codPlant)
        If obli Then meta.Add("obligatorio")
        If adem Then meta.Add("a demanda")
        _lblDetalleMeta.Text = String.Join("  |  ", meta)

        _lblDetalleEstado.Text = TextoEstadoAmigable(estado)
        _lblDetalleEstado.ForeColor = ColorEstado(estado)

        ' Branch order matters. A COVER section, or a section with a template and the INDEX
        ' generator, gets MAPEO even when its origin is UPLOAD or GENERAR. A template alone gives
        ' MAPEO only when the origin matches neither. Tag carries the action key, and it differs
        ' from Text for uploads ("UPLOAD" vs "SUBIR").
        If String.Equals(codSeccion, "COVER", StringComparison.OrdinalIgnoreCase) OrElse
           ((codPlant <> "" AndAlso String.Equals(codGen, "INDEX", StringComparison.OrdinalIgnoreCase))) Then
            _btDetalleAccion.Text = "MAPEO"
            _btDetalleAccion.Enabled = True
            _btDetalleAccion.Tag = "MAPEO"
        ElseIf String.Equals(origen, "UPLOAD", StringComparison.OrdinalIgnoreCase) Then
            _btDetalleAccion.Text = "SUBIR"
            _btDetalleAccion.Enabled = True
            _btDetalleAccion.Tag = "UPLOAD"
        ElseIf String.Equals(origen, "GENERAR", StringComparison.OrdinalIgnoreCase) Then
            _btDetalleAccion.Text = "GENERAR"
            _btDetalleAccion.Enabled = True
            _btDetalleAccion.Tag = "GENERAR"
        ElseIf codPlant <> "" Then
            _btDetalleAccion.Text = "MAPEO"
            _btDetalleAccion.Enabled = True
            _btDetalleAccion.Tag = "MAPEO"
        Else
            _btDetalleAccion.Text = "-"
            _btDetalleAccion.Enabled = False
            _btDetalleAccion.Tag = ""
        End If

        ' A section counts as a blind list when any of its section, generator or format codes
        ' equals BLINDLIST, ignoring case. The capture button is shown for such sections but
        ' enabled only once a circuit dossier is loaded (id greater than 0).
        Dim esCiegas As Boolean = String.Equals(codSeccion, "BLINDLIST", StringComparison.OrdinalIgnoreCase) OrElse
                                  String.Equals(codGen, "BLINDLIST", StringComparison.OrdinalIgnoreCase) OrElse
                                  String.Equals(codFormato, "BLINDLIST", StringComparison.OrdinalIgnoreCase)
        If _btDetalleCapturar IsNot Nothing Then
            _btDetalleCapturar.Visible = esCiegas
            _btDetalleCapturar.Enabled = esCiegas AndAlso _idCircuitoDosierCargado > 0
        End If

        ' The page button is enabled whenever a row is selected. `MostrarDetalleVacio` does not
        ' reset it, which is why `OnDosierPaginaSeccion` checks for a selected row again.
        If _btDetallePagina IsNot Nothing Then _btDetallePagina.Enabled = True
    End Sub

    Private Sub MostrarDetalleVacio()
        ' Returns early when the panel controls have not been built yet. The other labels and the
        ' action button are used without their own checks once the title label exists.
        If _lblDetalleTitulo Is Nothing Then Return
        _lblDetalleTitulo.Text = "-"
        _lblDetalleMeta.Text = "Seleccione un documento de la lista."
        _lblDetalleEstado.Text = ""
        _btDetalleAccion.Text = "-"
        _btDetalleAccion.Enabled = False
        _btDetalleAccion.Tag = ""
        If _btDetalleCapturar IsNot Nothing Then _btDetalleCapturar.Visible = False : _btDetalleCapturar.Enabled = False
    End Sub

    ''' <summary>
    ''' Prefixes a marker to the trimmed status, and the ready check runs first. "Listo" gives "[OK]
    ''' Listo", "falta archivo" gives "[--]  falta archivo", and "pendiente" gives "[?]  pendiente".
    ''' An empty or Nothing status gives "".
    ''' </summary>
    Private Shared Function TextoEstadoAmigable(estado As String) As String
        Dim s As String = If(estado, "").Trim()
        If s = "" Then Return ""
        If s.IndexOf("listo", StringComparison.OrdinalIgnoreCase) >= 0 OrElse s.Equals("generable", StringComparison.OrdinalIgnoreCase) OrElse s.Equals("auto", StringComparison.OrdinalIgnoreCase) Then Return "[OK]  " & s
        If s.IndexOf("falta", StringComparison.OrdinalIgnoreCase) >= 0 OrElse s.IndexOf("sin ", StringComparison.OrdinalIgnoreCase) >= 0 Then Return "[--]  " & s
        Return "[?]  " & s
    End Function

    ''' <summary>
    ''' Follows nearly the same rules as `TextoEstadoAmigable`, but "generable" is matched as a
    ''' substring and the text is not trimmed. So "no generable" gets the OK color while its text is
    ''' prefixed "[?]".
    ''' </summary>
    Private Shared Function ColorEstado(estado As String) As Color
        Dim s As String = (If(estado, "")).ToLowerInvariant()
        If s.Contains("listo") OrElse s.Contains("generable") OrElse s = "auto" Then Return DosierColorOk
        If s.Contains("falta") OrElse s.Contains("sin ") Then Return DosierColorWarn
        Return DosierColorMuted
    End Function

    ''' <summary>
    ''' Returns Nothing when the grid is missing, has no current row, or sits on the placeholder new
    ''' row. It also returns Nothing when the bound item is not a DataRowView, through the
    ''' null-conditional operator.
    ''' </summary>
    Private Function FilaSeccionActiva() As DataRow
        If _dgvDosierSecciones Is Nothing OrElse _dgvDosierSecciones.CurrentRow Is Nothing Then Return Nothing
        If _dgvDosierSecciones.CurrentRow.IsNewRow Then Return Nothing
        Return TryCast(_dgvDosierSecciones.CurrentRow.DataBoundItem, DataRowView)?.Row
    End Function

    ''' <summary>
    ''' Opens the blind-list form for the loaded circuit without blocking (modeless), passing this
    ''' form as the caller. If a form with that Name is already open, it is activated instead, so
    ''' only one copy is opened from here.
    ''' </summary>
    Private Sub OnDosierCapturarBlind(sender As Object, e As EventArgs)
        If _idCircuitoDosierCargado <= 0 Then MsgBox("Seleccione un circuito.", MsgBoxStyle.Information) : Return
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        If Not fn.existe_formulario_abierto("CircuitoCiegasForm") Then
            Dim frm As New CircuitoCiegasForm With {._asunto = _asunto, ._auth_id = CInt(_auth_id), ._id_cliente = CInt(_id_cliente), ._id_circuito = _idCircuitoDosierCargado, .formllamador = Me}
            frm.Show()
            Return
        End If
        For Each ff As Form In Application.OpenForms
            If ff.Name = "CircuitoCiegasForm" Then ff.Activate() : Exit For
        Next
    End Sub

    ''' <summary>
    ''' Resolves the section id by looking up the row's cod_seccion in the DOSSIER_CALIDAD index for
    ''' this obra and client. When there is no index or no match, the page is loaded with id 0.
    ''' </summary>
    Private Sub OnDosierPaginaSeccion(sender As Object, e As EventArgs)
        Dim row As DataRow = FilaSeccionActiva()
        If row Is Nothing Then MsgBox("Seleccione un documento del indice.", MsgBoxStyle.Information) : Return
        Dim fn As Funciones = New Funciones(_asunto, _auth_id, _id_cliente)
        Dim idSeccion As Integer = 0
        Dim idCliente As Integer = 0
        Integer.TryParse(Convert.ToString(_id_cliente), idCliente)
        Dim idx = DocumentoDosierIndice.Cargar(fn, "DOSSIER_CALIDAD", _asunto, idCliente)
        Dim codSec As String = Convert.ToString(row("cod_seccion"))
        If idx IsNot Nothing Then
            ' Matches codes with `=` rather than the case-insensitive comparisons used elsewhere
            ' in this panel.
            Dim s = idx.Secciones.FirstOrDefault(Function(x) x.Cod = codSec)
            If s IsNot Nothing Then idSeccion = s.Id
        End If
        Dim pagina As DocumentoDosierPagina = DocumentoDosierPagina.Cargar(fn, idSeccion)
        pagina.IdDosierSeccion = idSeccion

        Using dlg As New DlgDosierPagina(fn, Integer.Parse(_auth_id), pagina, Convert.ToString(row("titulo")))
            ' Only a Yes result that also carries an override replaces `_overridePaginaGenerar`.
            ' Any other outcome keeps the previously stored override.
            If dlg.ShowDialog(Me) = DialogResult.Yes AndAlso dlg.OverrideAlGenerar IsNot Nothing Then
                _overridePaginaGenerar = dlg.OverrideAlGenerar
                MsgBox("Override de pagina listo para la proxima generacion individual/seleccion.", MsgBoxStyle.Information)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds a dropdown-style button. It gets no click handler of its own, and its click opens a
    ''' context menu right under the button (offset by its height). The menu is created once and
    ''' kept alive by the lambda.
    ''' </summary>
    Private Function BotonMenuPlantilla() As Button
        Dim btn As Button = BotonPrimario("bt_dosier_menu_plantilla", "Plantilla v", Nothing, False, 100)
        Dim menu As New ContextMenuStrip()
        menu.Items.Add("Editar indice de obra...", Nothing, AddressOf OnDosierPlantillaObra)
        menu.Items.Add("Editar indice de cliente...", Nothing, AddressOf OnDosierPlantillaCliente)
        menu.Items.Add(New ToolStripSeparator())
        menu.Items.Add("Quitar override de obra", Nothing, AddressOf OnDosierQuitarOverride)
        AddHandler btn.Click, Sub() menu.Show(btn, New Point(0, btn.Height))
        Return btn
    End Function

    ''' <summary>
    ''' An `ancho` of 0 or less lets the button size itself, while a positive value fixes the width.
    ''' `acentuado` selects the accent fill with white text, and otherwise the card colors are used.
    ''' The click handler is optional.
    ''' </summary>
    Private Function BotonPrimario(nombre As String, texto As String, handler As EventHandler, Optional acentuado As Boolean = False, Optional ancho As Integer = 0) As Button
        Dim b As New Button With {
            .Name = nombre, .Text = texto, .Height = 28, .AutoSize = (ancho <= 0), .Margin = New Padding(0, 0, 6, 0),
            .FlatStyle = FlatStyle.Flat, .Font = New Font("Segoe UI Semibold", 8.5F, FontStyle.Bold),
            .Cursor = Cursors.Hand, .Padding = New Padding(10, 0, 10, 0)
        }
        If ancho > 0 Then b.AutoSize = False : b.Width = ancho
        If acentuado Then
            b.BackColor = DosierColorAcento : b.ForeColor = Color.White : b.FlatAppearance.BorderColor = DosierColorAcento
        Else
            b.BackColor = DosierColorTarjeta : b.ForeColor = DosierColorTexto : b.FlatAppearance.BorderColor = DosierColorBorde
        End If
        b.FlatAppearance.BorderSize = 1
        If handler IsNot Nothing Then AddHandler b.Click, handler
        Return b
    End Function

    ''' <summary>
    ''' Produces a 1-pixel-wide vertical line in the border color, used to separate groups of
    ''' toolbar buttons.
    ''' </summary>
    Private Shared Function SeparadorBarra() As Panel
        Return New Panel() With {
            .Width = 1, .Height = 22, .Margin = New Padding(4, 4, 10, 0), .BackColor = DosierColorBorde
        }
    End Function

    ''' <summary>
    ''' Creates a read-only-rows grid with a single full-row selection. Columns fill the width, so
    ''' only a vertical scrollbar is needed.
    ''' </summary>
    Private Shared Function NuevoGridDosier(nombre As String) As DataGridView
        Return New DataGridView() With {
            .Name = nombre, .Dock = DockStyle.Fill,
            .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .MultiSelect = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill, .RowHeadersVisible = False,
            .AllowUserToResizeRows = False, .ScrollBars = ScrollBars.Vertical
        }
    End Function

    ''' <summary>
    ''' Paint handler for card panels. Subtracting 1 keeps the right and bottom edges inside the
    ''' panel, because `DrawRectangle` draws one pixel past the given width and height.
    ''' </summary>
    Private Shared Sub PintarBordeTarjeta(sender As Object, e As PaintEventArgs)
        Dim p As Panel = TryCast(sender, Panel)
        If p Is Nothing Then Return

        Using pen As New Pen(DosierColorBorde)
            e.Graphics.DrawRectangle(pen, 0, 0, p.Width - 1, p.Height - 1)
        End Using
    End Sub

    ''' <summary>
    ''' Collects the codes of rows whose sel column is checked, skipping blank codes and COVER. For
    ''' example, COVER(sel), A(sel) and B(not sel) give ["A"]. The sel column must convert to
    ''' Boolean, because a DBNull value makes `Convert.ToBoolean` throw.
    ''' </summary>
    Private Function CodigosSeccionesMarcadas() As List(Of String)
        Dim lista As New List(Of String)()
        If _dtDosierSecciones Is Nothing Then Return lista

        For Each R As DataRow In _dtDosierSecciones.Rows
            If Convert.ToBoolean(R("sel"), CultureInfo.InvariantCulture) Then
                Dim cod As String = Convert.ToString(R("cod_seccion"), CultureInfo.InvariantCulture)
                If Not String.IsNullOrWhiteSpace(cod) AndAlso Not String.Equals(cod, "COVER", StringComparison.OrdinalIgnoreCase) Then
                    lista.Add(cod)
                End If
            End If
        Next
        Return lista
    End Function

    ''' <summary>
    ''' Returns "" when no section row is selected.
    ''' </summary>
    Private Function CodigoSeccionFilaActiva() As String
        Dim row As DataRow = FilaSeccionActiva()
        If row Is Nothing Then Return ""
        Return Convert.ToString(row("cod_seccion"))
    End Function

    ''' <summary>
    ''' Prefers the circuit currently active in the form and falls back to the loaded dossier
    ''' circuit when `CircuitoActivoId` returns 0 or less.
    ''' </summary>
    Private Sub OnDosierRefrescar(sender As Object, e As EventArgs)
        Dim idCircuito As Integer = CircuitoActivoId()
        If idCircuito <= 0 Then idCircuito = _idCircuitoDosierCargado
        CargarPanelDosierConfig(idCircuito)
    End Sub

    ''' <summary>
    ''' Returns True without prompting when `PuedeImprimirCircuito` allows printing. Otherwise it
    ''' shows the reason that call filled in and asks for confirmation. No is the default button, so
    ''' pressing Enter does not generate.
    ''' </summary>
    Private Function ConfirmarPuedeEmitir() As Boolean
        Dim motivo As String = ""
        If PuedeImprimirCircuito(_idCircuitoDosierCargado, motivo) Then Return True

        Return MessageBox.Show(Me, motivo & vbCrLf & vbCrLf & "¿Generar el dosier de todas formas?", "Generar dosier",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Warning,
                               MessageBoxDefaultButton.Button2) = DialogResult.Yes
    End Function

    ''' <summary>
    ''' Obra-level editing needs an obra override of the index. If none exists, the user must accept
    ''' creating a copy. Declining or a failed creation returns before the dialog opens, and no
    ''' reload is done.
    ''' </summary>
    Private Sub OnDosierPlantillaObra(sender As Object, e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim idAuth As Integer = 0, idCliente As Integer = 0
        Integer.TryParse(Convert.ToString(_auth_id), idAuth)
        Integer.TryParse(Convert.ToString(_id_cliente), idCliente)
        If Not DocumentoDosierIndice.ExisteOverrideAsunto(fn, "DOSSIER_CALIDAD", _asunto) Then
            If MsgBox("Esta obra usa la plantilla del cliente/global." & vbCrLf &
                      "Crear un override de obra (copia editable, sin tocar el cliente)?",
                      MsgBoxStyle.YesNo Or MsgBoxStyle.Question) <> MsgBoxResult.Yes Then Return
            Try
                DocumentoDosierIndice.CrearOverrideAsunto(fn, "DOSSIER_CALIDAD", _asunto, idCliente, idAuth)
            Catch ex As Exception
                MsgBox("No se pudo crear el override: " & ex.Message)
                Return
            End Try
        End If
        Using dlg As New DlgDosierPlantilla(_asunto, idAuth, idCliente, DocumentoDosierIndice.NivelPlantilla.Asunto)
            dlg.ShowDialog(Me)
        End Using
        CargarPanelDosierConfig(CircuitoActivoId())
    End Sub

    ''' <summary>
    ''' Requires an existing client-level index and stops with a message otherwise. When the obra
    ''' has its own override, it warns first, since client edits only reach obras without one.
    ''' </summary>
    Private Sub OnDosierPlantillaCliente(sender As Object, e As EventArgs)
        Dim idAuth As Integer = 0, idCliente As Integer = 0
        Integer.TryParse(Convert.ToString(_auth_id), idAuth)
        Integer.TryParse(Convert.ToString(_id_cliente), idCliente)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        If DocumentoDosierIndice.CargarEnNivel(fn, "DOSSIER_CALIDAD", _asunto, idCliente,
                                               DocumentoDosierIndice.NivelPlantilla.Cliente) Is Nothing Then
            MsgBox("No hay plantilla a nivel cliente. Creela primero por SQL o seed MELMEBEX.")
            Return
        End If
        If DocumentoDosierIndice.ExisteOverrideAsunto(fn, "DOSSIER_CALIDAD", _asunto) Then
            MsgBox("Atencion: esta obra tiene override propio." & vbCrLf &
                   "Editar la plantilla de cliente afecta a las obras del cliente sin override.", MsgBoxStyle.Information)
        End If
        Using dlg As New DlgDosierPlantilla(_asunto, idAuth, idCliente, DocumentoDosierIndice.NivelPlantilla.Cliente)
            dlg.ShowDialog(Me)
        End Using
        CargarPanelDosierConfig(CircuitoActivoId())
    End Sub

    ''' <summary>
    ''' Takes the template code from the selected row, or falls back to the cover template in the
    ''' index, and aborts when neither is found. Without an obra override, Yes creates and edits an
    ''' obra copy, No edits the client template, and Cancel exits. With an override, Yes edits the
    ''' obra copy and No edits the client template.
    ''' </summary>
    Private Sub OnDosierMapeoCover(sender As Object, e As EventArgs)
        Dim idAuth As Integer = 0, idCliente As Integer = 0
        Integer.TryParse(Convert.ToString(_auth_id), idAuth)
        Integer.TryParse(Convert.ToString(_id_cliente), idCliente)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        Dim codPlantilla As String = ""
        Dim row As DataRow = FilaSeccionActiva()
        If row IsNot Nothing Then codPlantilla = Convert.ToString(row("cod_plantilla")).Trim()
        If codPlantilla = "" Then codPlantilla = CodPlantillaCoverActiva(fn, idCliente)
        If codPlantilla = "" Then
            MsgBox("Seleccione una seccion con plantilla Excel, o configure COVER (p.ej. COVER_MELMEBEX).")
            Return
        End If

        Dim editaObra As Boolean = False
        ' `editaObra` stays False on the No path, which is how the dialog is told to open the
        ' client-level template.
        If Not DocumentoPlantillaXlsx.ExisteOverrideAsunto(fn, codPlantilla, _asunto) Then
            Dim r = MsgBox("Plantilla '" & codPlantilla & "'." & vbCrLf & vbCrLf &
                          "Si = crear/editar override de obra (recomendado)." & vbCrLf &
                          "No = editar plantilla del cliente (afecta otras obras)." & vbCrLf &
                          "Cancelar = salir.",
                          MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question)
            If r = MsgBoxResult.Cancel Then Return
            If r = MsgBoxResult.Yes Then
                Try
                    DocumentoPlantillaXlsx.CrearOverrideAsunto(fn, codPlantilla, _asunto, idCliente, idAuth)
                    editaObra = True
                Catch ex As Exception
                    MsgBox("No se pudo crear override de mapeo: " & ex.Message)
                    Return
                End Try
            End If
        Else
            editaObra = (MsgBox("Hay override de obra para '" & codPlantilla & "'." & vbCrLf &
                               "Si = editar override de obra." & vbCrLf &
                               "No = editar plantilla del cliente.",
                               MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes)
        End If

        Using dlg As New DlgDosierMapeoCeldas(_asunto, idAuth, idCliente, codPlantilla, editaObra)
            dlg.ShowDialog(Me)
        End Using
        CargarPanelDosierConfig(CircuitoActivoId())
    End Sub

    ''' <summary>
    ''' Returns the trimmed template code of the first index section that is COVER or uses the INDEX
    ''' generator. It returns "" when there is no index, no such section, or no template code.
    ''' </summary>
    Private Function CodPlantillaCoverActiva(fn As Funciones, idCliente As Integer) As String
        Dim idx = DocumentoDosierIndice.Cargar(fn, "DOSSIER_CALIDAD", _asunto, idCliente)
        If idx Is Nothing Then Return ""
        Dim cover = idx.Secciones.FirstOrDefault(Function(s) String.Equals(s.Cod, "COVER", StringComparison.OrdinalIgnoreCase) OrElse
                                                              String.Equals(s.CodGenerador, "INDEX", StringComparison.OrdinalIgnoreCase))
        If cover Is Nothing Then Return ""
        Return If(cover.CodPlantilla, "").Trim()
    End Function

    ''' <summary>
    ''' Deletes the obra's own index template after confirmation. The panel reloads after either
    ''' success or a caught failure, but only when the user answered Yes.
    ''' </summary>
    Private Sub OnDosierQuitarOverride(sender As Object, e As EventArgs)
        Dim fn As New Funciones(_asunto, _auth_id, _id_cliente)
        If Not DocumentoDosierIndice.ExisteOverrideAsunto(fn, "DOSSIER_CALIDAD", _asunto) Then
            MsgBox("No hay override de obra que quitar.")
            Return
        End If
        If MsgBox("Eliminar la plantilla propia de esta obra?" & vbCrLf &
                  "Volvera a usarse la del cliente (o global).",
                  MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            Dim idAuth As Integer = 0
            Integer.TryParse(Convert.ToString(_auth_id), idAuth)
            Try
                DocumentoDosierIndice.EliminarOverrideAsunto(fn, "DOSSIER_CALIDAD", _asunto, idAuth)
                MsgBox("Override de obra eliminado.")
            Catch ex As Exception
                MsgBox("No se pudo eliminar: " & ex.Message)
            End Try
            CargarPanelDosierConfig(CircuitoActivoId())
        End If
    End Sub

    ''' <summary>
    ''' Immutable description of where a summary card leads: a grid mode plus either a joints filter
    ''' or a material status. Its constructor is private, so instances come only from the three
    ''' factory functions.
    ''' </summary>
    Private NotInheritable Class DestinoTarjeta
        Public ReadOnly Modo As ModoGrid
        Public ReadOnly Filtro As CircuitoDetalleConsultas.FiltroUniones
        Public ReadOnly EstadoMaterial As String

        Private Sub New(modo As ModoGrid, filtro As CircuitoDetalleConsultas.FiltroUniones, estadoMaterial As String)
            Me.Modo = modo
            ' `Filtro` is never Nothing: modes without a filter get `FiltroUniones.Todas()`.
            ' `EstadoMaterial` is set only for the materials mode and is Nothing otherwise.
            Me.Filtro = If(filtro, CircuitoDetalleConsultas.FiltroUniones.Todas())
            Me.EstadoMaterial = estadoMaterial
        End Sub

        Public Shared Function ParaModo(modo As ModoGrid) As DestinoTarjeta
            Return New DestinoTarjeta(modo, Nothing, Nothing)
        End Function

        Public Shared Function ParaUniones(filtro As CircuitoDetalleConsultas.FiltroUniones) As DestinoTarjeta
            Return New DestinoTarjeta(ModoGrid.Uniones, filtro, Nothing)
        End Function

        Public Shared Function ParaMateriales(estado As String) As DestinoTarjeta
            Return New DestinoTarjeta(ModoGrid.Materiales, Nothing, estado)
        End Function
    End Class

    Partial Private NotInheritable Class Celda
    End Class

End Class
