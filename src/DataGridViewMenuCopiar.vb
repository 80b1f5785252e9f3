''' <summary>
''' Menú contextual "click derecho" con opciones "Copiar celda" y "Copiar
''' selección" sobre un DataGridView, SIN tocar el diseñador de los
''' formularios.
'''
''' Funciona de dos modos combinados:
'''   1) Seguimiento automático: cada ~0.75 s, en el hilo de inactividad de
'''      la aplicación, recorre los formularios abiertos y adjunta el menú a
'''      todo DataGridView que aún no lo tenga. Así cada formulario con
'''      grillas recibe el menú automáticamente, incluidos los que se añaden
'''      a futuro, sin recordar escribirlo en cada pantalla.
'''   2) Adjuntado explícito y defensivo (método Adjuntar): si el grid ya
'''      trae su propio menú con las tres opciones de copia, se respeta tal
'''      cual. Si trae un menú sin ellas (por ejemplo con exportación a
'''      Excel), no se sobreescribe: sólo se le agregan las opciones de
'''      copiado al inicio, manteniendo intacta la exportación original.
'''
''' Las dos rutas usan el mismo método Adjuntar, por lo que no hay
''' duplicidad de código. También se puede excluir un grid en particular
''' con [Excluir] (p.ej. los grids del Bot).
''' </summary>
Public Module DataGridViewMenuCopiar

    ''' <summary>
    ''' These Names are how this module recognises its own items in MenuEsNuestro,
    ''' ItemCopiaPresente, Excluir and OnMenuOpening. Renaming them would make menus built earlier
    ''' look foreign and get a second set of copy items.
    ''' </summary>
    Private Const NombreCelda As String = "dgvMenuCopiar_celda"
    Private Const NombreFila As String = "dgvMenuCopiar_fila"
    Private Const NombreTodo As String = "dgvMenuCopiar_todo"
    Private Const NombreSep As String = "dgvMenuCopiar_sep"

    Private _seguimientoRegistrado As Boolean
    Private _ultimoScanTick As Integer

    ''' <summary>Guarda el estado asociado a cada grid (fila/columna de contexto).</summary>
    Private NotInheritable Class EstadoAdjunto
        ''' <summary>
        ''' -1 means no right-click on a data row has been recorded for this grid yet.
        ''' </summary>
        Public Property CtxRow As Integer = -1
        Public Property CtxCol As Integer = -1
        ''' <summary>True si el menú contextual fue creado por este módulo.</summary>
        Public Property MenuPropio As Boolean
        ''' <summary>True si ya enganchamos los eventos KeyDown/CellMouseDown del grid.</summary>
        Public Property HandlersPropios As Boolean
        ''' <summary>Menú cuyo evento Opening seguimos (para no enganchar de más).</summary>
        Public Property MenuOpeningEnganchado As ContextMenuStrip
        ''' <summary>Modo de copia que tenía el grid antes de deshabilitarlo este módulo.</summary>
        Public Property ModoCopiaOriginal As DataGridViewClipboardCopyMode?
    End Class

    ''' <summary>
    ''' Keys are held weakly, so a grid closed without disposal can still be collected.
    ''' ConditionalWeakTable.Add throws on an existing key, which is why every Add here is preceded
    ''' by TryGetValue.
    ''' </summary>
    Private ReadOnly Adjuntos As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, EstadoAdjunto)()

    ''' <summary>
    ''' Grids excluidos explícitamente (rastreados débilmente; marcador dummy).
    ''' Usado para no enchufar el menú en grids que quieren comportamiento propio
    ''' (p.ej. los grids de solo lectura del Bot).  La exclusión vive `fuera' del
    ''' EstadoAdjunto para evitar un ciclo de referencia fuerte (la tabla mantiene
    ''' la clave -grid- con un valor marcador, no con el propio estado).
    ''' </summary>
    Private ReadOnly Excluidos As New Runtime.CompilerServices.ConditionalWeakTable(Of DataGridView, Object)()
    Private ReadOnly MarcadorExcluido As New Object()

    ''' <summary>
    ''' Pide evitar que el menú se agregue automáticamente a [dgv] y, si
    ''' alguno de este módulo quedó ya asignado, lo retira.  Pensado para
    ''' grids que manejan su propio portapapeles (por ejemplo, los grids del
    ''' Bot, donde se ocupa clic derecho -> "Copiar" vía TSV al portapapeles).
    ''' Llámese después de InitializeComponent().
    ''' </summary>
    Public Sub Excluir(dgv As DataGridView)
        If dgv Is Nothing OrElse dgv.IsDisposed Then Return
        Dim marca As Object = Nothing
        ' A grid can be excluded more than once; the check avoids Add throwing on a key already
        ' present.
        If Not Excluidos.TryGetValue(dgv, marca) Then
            Excluidos.Add(dgv, MarcadorExcluido)
        End If
        Dim estado As EstadoAdjunto = Nothing
        Dim registrado As Boolean = Adjuntos.TryGetValue(dgv, estado)
        If registrado AndAlso estado.ModoCopiaOriginal.HasValue Then
            dgv.ClipboardCopyMode = estado.ModoCopiaOriginal.Value
            estado.ModoCopiaOriginal = Nothing
        End If
        ' Si antes ya se le había asignado nuestro menú, se retira; si el menú
        ' es del propio form, sólo se quitan los ítems de copia agregados.
        If MenuEsNuestro(dgv.ContextMenuStrip) Then
            If registrado AndAlso Not estado.MenuPropio Then
                For Each clave As String In {NombreCelda, NombreFila, NombreTodo, NombreSep}
                    dgv.ContextMenuStrip.Items.RemoveByKey(clave)
                Next
            Else
                dgv.ContextMenuStrip = Nothing
            End If
        End If
    End Sub

    Private Function EstaExcluido(dgv As DataGridView) As Boolean
        Dim marca As Object = Nothing
        Return Excluidos.TryGetValue(dgv, marca)
    End Function

    ''' <summary>
    ''' Registra el seguimiento automático de formularios. Idempotente: sólo
    ''' hace efecto la primera vez que se llama. Conviene invocarla al
    ''' arrancar la aplicación (p.ej. desde Principal.Load).
    ''' </summary>
    Public Sub RegistrarSeguimientoFormularios()
        ' Without this flag, each extra call would add another Idle handler, and each idle cycle
        ' would scan the forms again. Idle is raised for the thread that subscribed, so call this
        ' from the UI thread.
        If _seguimientoRegistrado Then Exit Sub
        _seguimientoRegistrado = True
        AddHandler Application.Idle, AddressOf OnApplicationIdle
    End Sub

    ''' <summary>
    ''' Adjunta el menú de copia a todos los DataGridView presentes en el
    ''' contenedor dado y a sus descendientes. Útil si en algún momento se
    ''' quiere forzar un recorrido explícito; el seguimiento ya lo hace solo.
    ''' </summary>
    Public Sub AdjuntarEnContenedor(raiz As Control)
        If raiz Is Nothing OrElse raiz.IsDisposed Then Exit Sub
        If TypeOf raiz Is DataGridView Then
            Adjuntar(DirectCast(raiz, DataGridView))
        End If
        For Each hijo As Control In raiz.Controls
            AdjuntarEnContenedor(hijo)
        Next
    End Sub

    ' ==================================================================
    '  SEGUIMIENTO AUTOMATICO
    ' ==================================================================

    Private Sub OnApplicationIdle(sender As Object, e As EventArgs)
        Dim ahora As Integer = Environment.TickCount
        ' Application.Idle fires after every burst of messages, so the full scan of open forms
        ' runs at most once per 750 ms; the first scan also waits until TickCount is 750 or more
        ' away from the initial value of 0.
        If Math.Abs(CLng(ahora) - _ultimoScanTick) < 750 Then Exit Sub
        _ultimoScanTick = ahora

        Try
            For Each frm As Form In Application.OpenForms
                If frm IsNot Nothing AndAlso Not frm.IsDisposed AndAlso frm.IsHandleCreated Then
                    AdjuntarEnContenedor(frm)
                End If
            Next
        Catch
            ' Cualquier colisión con el framework (colección modificada,
            ' control ya destruido) simplemente se reintenta más tarde.
        End Try
    End Sub

    ' ==================================================================
    '  ADJUNTADO
    ' ==================================================================

    ''' <summary>
    ''' Adjunta el menú "Copiar" a un DataGridView.
    ''' </summary>
    Public Sub Adjuntar(dgv As DataGridView)
        ' Grids without a handle are skipped here. A later idle scan picks them up once the form
        ' is shown.
        If dgv Is Nothing OrElse dgv.IsDisposed OrElse Not dgv.IsHandleCreated Then Exit Sub
        If EstaExcluido(dgv) Then Exit Sub

        Dim estado As EstadoAdjunto = Nothing
        Dim yaRegistrado As Boolean = Adjuntos.TryGetValue(dgv, estado)

        Dim menu As ContextMenuStrip = dgv.ContextMenuStrip

        ' All three copy items are needed to leave a foreign menu alone. A menu with only some of
        ' them falls through, and the missing ones are inserted.
        If MenuTieneCopiaCompleta(menu) AndAlso Not MenuEsNuestro(menu) Then
            ' El grid ya trae su propio menú de copia -> se respeta tal cual.
            If Not yaRegistrado Then
                estado = New EstadoAdjunto()
                Adjuntos.Add(dgv, estado)
                AddHandler dgv.Disposed, Sub(_s, _e) QuitarAdjunto(dgv)
            End If
            Exit Sub
        End If

        ' ----------- El grid no tiene menú propio con copia: adjuntamos el nuestro.
        Dim menuCreadoAqui As Boolean = False
        If menu Is Nothing Then
            menu = New ContextMenuStrip()
            dgv.ContextMenuStrip = menu
            menuCreadoAqui = True
        End If

        ' Repeated idle scans call Adjuntar on the same grid every cycle. The state is created and
        ' the Disposed hook added only on the first pass.
        If Not yaRegistrado Then
            estado = New EstadoAdjunto() With {.MenuPropio = menuCreadoAqui, .HandlersPropios = False}
            Adjuntos.Add(dgv, estado)
            AddHandler dgv.Disposed, Sub(_s, _e) QuitarAdjunto(dgv)
        Else
            ' The grid's menu was set to Nothing after the first pass and a new one was built
            ' here, so from now on the menu counts as created by this module.
            If menuCreadoAqui AndAlso Not estado.MenuPropio Then
                estado.MenuPropio = True
            End If
        End If

        ' La copia la manejamos nosotros; la nativa del grid interfiere (Ctrl+C)
        If dgv.ClipboardCopyMode <> DataGridViewClipboardCopyMode.Disable Then
            estado.ModoCopiaOriginal = dgv.ClipboardCopyMode
            dgv.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable
        End If

        AsegurarOpcionesCopia(menu, dgv, estado)
        AsegurarHandlers(dgv, menu, estado)
    End Sub

    Private Sub QuitarAdjunto(dgv As DataGridView)
        Try
            Adjuntos.Remove(dgv)
        Catch
            ' sin impacto
        End Try
    End Sub

    ' ==================================================================
    '  DETECCIÓN DE MENÚ PREEXISTENTE / PROPIEDAD DEL MENÚ
    ' ==================================================================

    ''' <summary>True si el menú ya incluye opciones efectivas de copiar GLOBAL.</summary>
    Private Function MenuTieneCopiaCompleta(menu As ContextMenuStrip) As Boolean
        If menu Is Nothing Then Return False
        Dim tieneCelda As Boolean = False, tieneFila As Boolean = False, tieneTodo As Boolean = False
        For Each item As ToolStripItem In menu.Items
            Dim nombre As String = If(item.Name, "")
            Dim texto As String = If(item.Text, "").Trim()
            ' An item matches by this module's Name, by the form's mnuCopiar* Name, or by its
            ' visible text. Trim removes surrounding spaces before the text check.
            If String.Equals(nombre, NombreCelda, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(nombre, "mnuCopiarTexto", StringComparison.OrdinalIgnoreCase) OrElse TextoEsCopiarCelda(texto) Then tieneCelda = True
            If String.Equals(nombre, NombreFila, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(nombre, "mnuCopiarFilas", StringComparison.OrdinalIgnoreCase) OrElse TextoEsCopiarFila(texto) Then tieneFila = True
            If String.Equals(nombre, NombreTodo, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(nombre, "mnuCopiarTodoGrid", StringComparison.OrdinalIgnoreCase) OrElse TextoEsCopiarTodo(texto) Then tieneTodo = True
        Next
        Return tieneCelda AndAlso tieneFila AndAlso tieneTodo
    End Function

    ''' <summary>True si [menu] trae ítems construidos por este módulo
    ''' (identificables por sus Name = dgvMenuCopiar_*).</summary>
    Private Function MenuEsNuestro(menu As ContextMenuStrip) As Boolean
        If menu Is Nothing Then Return False
        Return menu.Items.ContainsKey(NombreCelda) OrElse
               menu.Items.ContainsKey(NombreFila) OrElse
               menu.Items.ContainsKey(NombreTodo)
    End Function

    ' Reconocimiento de ítems ya existentes del form, por texto o por
    ' Name, y en cualquiera de las variantes textuales conocidas.
    Private Function TextoEsCopiarCelda(t As String) As Boolean
        If String.IsNullOrEmpty(t) Then Return False
        ' "Copiar selección" is treated as an existing cell-copy option, so no "Copiar celda" is
        ' added beside it.
        Return t.StartsWith("Copiar celda", StringComparison.OrdinalIgnoreCase) OrElse
               t.StartsWith("Copiar selección", StringComparison.OrdinalIgnoreCase)
    End Function
    Private Function TextoEsCopiarFila(t As String) As Boolean
        If String.IsNullOrEmpty(t) Then Return False
        ' The test is substring-based, so variants such as "Copiar filas visibles" also count as a
        ' row copy.
        Return t.IndexOf("Copiar fila", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               t.IndexOf("Copiar filas", StringComparison.OrdinalIgnoreCase) >= 0
    End Function
    Private Function TextoEsCopiarTodo(t As String) As Boolean
        If String.IsNullOrEmpty(t) Then Return False
        Return t.IndexOf("Copiar todo", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Si ya existen opciones de copia distintas de las del módulo en el
    ''' menú, NO se reemplazan ni se renombran. Si falta alguna, se
    ''' agregan al inicio (sobre el primer grupo de ítems) para que el menú
    ''' de Pedidos u otros muestre la copia GLOBAL.
    ''' </summary>
    Private Sub AsegurarOpcionesCopia(menu As ContextMenuStrip, dgv As DataGridView,
                                      estado As EstadoAdjunto)
        If menu Is Nothing Then Exit Sub
        Dim faltaCelda As Boolean = Not ItemCopiaPresente(menu, NombreCelda, AddressOf TextoEsCopiarCelda)
        Dim faltaFila As Boolean = Not ItemCopiaPresente(menu, NombreFila, AddressOf TextoEsCopiarFila)
        Dim faltaTodo As Boolean = Not ItemCopiaPresente(menu, NombreTodo, AddressOf TextoEsCopiarTodo)

        If Not faltaCelda AndAlso Not faltaFila AndAlso Not faltaTodo Then Return

        Dim posicion As Integer = 0
        If faltaCelda Then
            Dim itCelda As New ToolStripMenuItem("Copiar celda") With {.Name = NombreCelda}
            ' The lambdas capture this grid and its state, so the items only ever copy from the
            ' grid they were built for.
            AddHandler itCelda.Click, Sub(s, e) CopiarCelda(dgv, estado, False)
            menu.Items.Insert(posicion, itCelda) : posicion += 1
        End If
        If faltaFila Then
            Dim itFila As New ToolStripMenuItem("Copiar fila (Excel)") With {.Name = NombreFila}
            AddHandler itFila.Click, Sub(s, e) CopiarFilasSeleccionadas(dgv, False)
            menu.Items.Insert(posicion, itFila) : posicion += 1
        End If
        If faltaTodo Then
            Dim itTodo As New ToolStripMenuItem("Copiar todo el grid (Excel)") With {.Name = NombreTodo}
            AddHandler itTodo.Click, Sub(s, e) CopiarTodo(dgv, False)
            menu.Items.Insert(posicion, itTodo) : posicion += 1
        End If

        If posicion > 0 AndAlso menu.Items.Count > posicion Then
            Dim item As ToolStripItem = menu.Items(posicion)
            If Not (TypeOf item Is ToolStripSeparator OrElse String.Equals(If(item.Name, ""), NombreSep, StringComparison.OrdinalIgnoreCase)) Then
                Dim sep As New ToolStripSeparator() With {.Name = NombreSep}
                menu.Items.Insert(posicion, sep)
            End If
        End If
    End Sub

    ''' <summary>True si [menu] YA trae un ítem de copiado del tipo [nombreNuestro]
    ''' por Name (nuestros propios Names o los nombres fijos del form), o por
    ''' texto que [matchTexto] reconoce. Evita duplicar opciones "Copiar
    ''' fila" cuando el menú trae varias variantes (Copiar fila, Copiar
    ''' filas seleccionadas, Copiar filas visibles, etc.).</summary>
    Private Function ItemCopiaPresente(menu As ContextMenuStrip, nombreNuestro As String,
                                       matchTexto As Func(Of String, Boolean)) As Boolean
        If menu.Items.ContainsKey(nombreNuestro) Then Return True

        For Each item As ToolStripItem In menu.Items
            Dim n As String = If(item.Name, "")
            If String.Equals(n, "mnuCopiarTexto", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(n, "mnuCopiarFilas", StringComparison.OrdinalIgnoreCase) OrElse
               String.Equals(n, "mnuCopiarTodoGrid", StringComparison.OrdinalIgnoreCase) Then
                ' Each mnuCopiar* Name satisfies only its own kind. For example, mnuCopiarFilas
                ' never hides a missing "Copiar celda".
                If (nombreNuestro = NombreCelda AndAlso String.Equals(n, "mnuCopiarTexto", StringComparison.OrdinalIgnoreCase)) OrElse
                   (nombreNuestro = NombreFila AndAlso String.Equals(n, "mnuCopiarFilas", StringComparison.OrdinalIgnoreCase)) OrElse
                   (nombreNuestro = NombreTodo AndAlso String.Equals(n, "mnuCopiarTodoGrid", StringComparison.OrdinalIgnoreCase)) Then
                    Return True
                End If
            End If

            Dim texto As String = If(item.Text, "").Trim()
            If matchTexto(texto) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Engancha los eventos para: (a) registrar la celda bajo el click
    ''' derecho y ajustar la selección, (b) copiar con Ctrl+C, y (c)
    ''' sincronizar los ítems antes de mostrar, según el contexto.  Cada
    ''' evento se engancha sólo una vez por grid.
    ''' </summary>
    Private Sub AsegurarHandlers(dgv As DataGridView, menu As ContextMenuStrip,
                                 estado As EstadoAdjunto)

        ' (a) + (b): CellMouseDown y KeyDown - se agregan una única vez.
        If Not estado.HandlersPropios Then
            AddHandler dgv.CellMouseDown, Sub(sender, e) OnCellMouseDown(dgv, estado, e)
            AddHandler dgv.KeyDown, Sub(sender, e) OnKeyDown(dgv, estado, e)
            estado.HandlersPropios = True
        End If

        ' (c): Opening (sincronizar antes de mostrar).  Re-enganchamos si el
        ' menú fue reemplazado por asignación nueva al ContextMenuStrip del
        ' grid.  La comparación por referencia evita engancharse de más al
        ' mismo menú.
        If Not ReferenceEquals(estado.MenuOpeningEnganchado, menu) Then
            AddHandler menu.Opening, Sub(sender, e) OnMenuOpening(dgv, estado, menu)
            estado.MenuOpeningEnganchado = menu
        End If
    End Sub

    ' ==================================================================
    '  EVENTOS
    ' ==================================================================

    Private Sub OnMenuOpening(dgv As DataGridView, estado As EstadoAdjunto, menu As ContextMenuStrip)
        If menu Is Nothing Then Exit Sub

        ' The string indexer returns Nothing when no item has that Name. Copy items the form
        ' brought itself, found by text or by the mnu* names, are left untouched here.
        Dim ti As ToolStripMenuItem = TryCast(menu.Items(NombreCelda), ToolStripMenuItem)
        Dim tf As ToolStripMenuItem = TryCast(menu.Items(NombreFila), ToolStripMenuItem)
        Dim tt As ToolStripMenuItem = TryCast(menu.Items(NombreTodo), ToolStripMenuItem)

        Dim texto As String = ObtenerTextoCeldaContexto(dgv, estado)

        If ti IsNot Nothing Then
            ' The cell item is disabled when neither the right-clicked cell nor CurrentCell gives
            ' any text.
            ti.Enabled = (texto.Length > 0)
            ' Texto fijo: "Copiar celda".
            ti.Text = "Copiar celda"
        End If

        ' Texto del copiar-fila: en singular con una sola fila seleccionada,
        ' en plural si son varias.
        Dim filasSel As Integer = ContarFilasSeleccionadasVisibles(dgv)
        If tf IsNot Nothing Then
            tf.Enabled = (filasSel > 0)
            ' Zero selected rows keeps the singular text, though the item is then disabled.
            If filasSel <= 1 Then
                tf.Text = "Copiar fila (Excel)"
            Else
                tf.Text = "Copiar filas seleccionadas (Excel)"
            End If
        End If

        ' The whole-grid copy depends only on visible non-new rows, not on the selection.
        If tt IsNot Nothing Then tt.Enabled = (ContarFilasGridVisibles(dgv) > 0)
    End Sub

    Private Sub OnCellMouseDown(dgv As DataGridView, estado As EstadoAdjunto, e As DataGridViewCellMouseEventArgs)
        ' RowIndex -1 is the column header. ColumnIndex can be -1 on the row header; CeldaValida
        ' then rejects it, and copying falls back to CurrentCell.
        If e.Button <> MouseButtons.Right OrElse e.RowIndex < 0 Then Exit Sub
        estado.CtxRow = e.RowIndex
        estado.CtxCol = e.ColumnIndex

        ' Alineado con el comportamiento nativo de DataGridView:
        '  - En grids con selección por fila completa, seleccionar también la fila
        '    bajo el puntero antes de que abra el menú (si no, "Copiar fila"
        '    quedaría deshabilitado sin filas seleccionadas).
        '  - En grids con selección por celda, mover CurrentCell a la celda
        '    apuntada con el mouse.
        If e.RowIndex < dgv.Rows.Count AndAlso Not dgv.Rows(e.RowIndex).Selected Then
            If dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect OrElse
                    dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect Then
                dgv.ClearSelection()
                dgv.Rows(e.RowIndex).Selected = True
            ElseIf e.ColumnIndex >= 0 AndAlso e.ColumnIndex < dgv.Columns.Count AndAlso
                    dgv.Columns(e.ColumnIndex).Visible Then
                Try
                    dgv.CurrentCell = dgv.Rows(e.RowIndex).Cells(e.ColumnIndex)
                Catch
                    ' La celda puede estar temporalmente no apta (estado intermedio
                    ' de edición/scroll): el copiado se apoyará sólo en Ctx*.
                End Try
            End If
        End If
    End Sub

    Private Sub OnKeyDown(dgv As DataGridView, estado As EstadoAdjunto, e As KeyEventArgs)
        If EstaExcluido(dgv) Then Exit Sub
        ' Any other non-modifier key (moving with the keyboard, opening the menu by key) drops
        ' the right-click context, so CurrentCell is used from then on.
        If Not e.Control OrElse e.KeyCode <> Keys.C Then
            If e.KeyCode <> Keys.ControlKey AndAlso e.KeyCode <> Keys.ShiftKey AndAlso e.KeyCode <> Keys.Menu Then
                estado.CtxRow = -1
                estado.CtxCol = -1
            End If
        End If
        ' Ctrl+C sobre el grid: si hay filas seleccionadas, exportamos filas; si
        ' no (o no se pudo), copiamos la celda. Marcamos Handled sólo si alguna
        ' acción copió.
        If e.Control AndAlso e.KeyCode = Keys.C Then
            ' The row branch runs when visible rows are selected and either the mode selects whole
            ' rows or SelectedRows is non-empty. If the row copy fails, the cell is tried next.
            ' Both calls are silent, so failure shows no message and the key goes on to the grid.
            Dim hizoAlgo As Boolean =
                If(ContarFilasSeleccionadasVisibles(dgv) > 0 AndAlso
                   (dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect OrElse
                    dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect OrElse
                    dgv.SelectedRows.Count > 0),
                   CopiarFilasSeleccionadas(dgv, True) OrElse CopiarCelda(dgv, estado, True),
                   CopiarCelda(dgv, estado, True))
            If hizoAlgo Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If
        End If
    End Sub

    ' ==================================================================
    '  ACCIONES DE COPIA
    ' ==================================================================

    ''' <summary>
    ''' Copia el contenido TEXTUAL de la celda bajo el puntero (no de toda la
    ''' fila seleccionada). Cuando el usuario usa el menú contextual, la
    ''' semántica más natural es "estoy parado sobre una celda, yo la quiero":
    ''' sin importar cuántas filas tenga seleccionadas.  En ese caso, si Ctx*
    ''' viene vacío o fuera de rango (Ctrl+C sin contexto previo), copiamos
    ''' la CurrentCell.
    ''' </summary>
    Private Function CopiarCelda(dgv As DataGridView, estado As EstadoAdjunto, Optional silencioso As Boolean = False) As Boolean
        Dim texto As String = ObtenerTextoCeldaContexto(dgv, estado)
        If texto.Length = 0 Then
            ' A missing form title falls back to "Copiar" as the caption.
            If Not silencioso Then MessageBox.Show("No hay texto para copiar.", If(dgv.FindForm()?.Text, "Copiar"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        If Not EstablecerPortapapelesTexto(texto) Then
            If Not silencioso Then MessageBox.Show("No se pudo copiar al portapapeles.", If(dgv.FindForm()?.Text, "Copiar"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Copia al portapapeles la SELECCIÓN del grid. Las filas se copian
    ''' según el orden en que aparecen visibles en el grid, con encabezado.
    ''' Si no hay selección pero hay contexto de fila, exporta esa fila.
    ''' </summary>
    Private Function CopiarFilasSeleccionadas(dgv As DataGridView, Optional silencioso As Boolean = False) As Boolean
        Dim filas As List(Of DataGridViewRow) = FilasSeleccionadasVisibles(dgv)
        ' With nothing selected, the row under the last right-click is used, then the CurrentCell
        ' row. The new-row placeholder is never exported.
        If filas.Count = 0 Then
            Dim estado As EstadoAdjunto = Nothing
            Adjuntos.TryGetValue(dgv, estado)
            Dim fila As Integer = If(estado Is Nothing, -1, estado.CtxRow)
            If fila < 0 AndAlso dgv.CurrentCell IsNot Nothing Then
                fila = dgv.CurrentCell.RowIndex
            End If
            If fila >= 0 AndAlso fila < dgv.Rows.Count AndAlso Not dgv.Rows(fila).IsNewRow Then
                filas.Add(dgv.Rows(fila))
            End If
        End If
        If filas.Count = 0 Then
            If Not silencioso Then MessageBox.Show("No hay filas para copiar.", If(dgv.FindForm()?.Text, "Copiar"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Dim tsv As String = ConstruirTsv(dgv, filas, incluirCabecera:=True)
        If Not EstablecerPortapapelesTexto(tsv) Then
            If Not silencioso Then MessageBox.Show("No se pudo copiar al portapapeles.", If(dgv.FindForm()?.Text, "Copiar"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>Copia al portapapeles TODAS las filas visibles, en formato Excel (TSV).</summary>
    Private Function CopiarTodo(dgv As DataGridView, Optional silencioso As Boolean = False) As Boolean
        Dim filas As List(Of DataGridViewRow) = FilasGridVisibles(dgv)
        If filas.Count = 0 Then
            If Not silencioso Then MessageBox.Show("No hay datos visibles para copiar.", If(dgv.FindForm()?.Text, "Copiar"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
        Dim tsv As String = ConstruirTsv(dgv, filas, incluirCabecera:=True)
        If Not EstablecerPortapapelesTexto(tsv) Then
            If Not silencioso Then MessageBox.Show("No se pudo copiar al portapapeles.", If(dgv.FindForm()?.Text, "Copiar"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        Return True
    End Function

    ' ==================================================================
    '  HELPERS - TEXTO DE CELDA Y CONTEXTO
    ' ==================================================================

    Private Function ObtenerTextoCeldaContexto(dgv As DataGridView, estado As EstadoAdjunto) As String
        Dim row As Integer = If(estado Is Nothing, -1, estado.CtxRow)
        Dim col As Integer = If(estado Is Nothing, -1, estado.CtxCol)

        ' The right-clicked cell wins. CurrentCell is used when no right-click was recorded or
        ' that cell is gone, hidden or the new row.
        If Not CeldaValida(dgv, row, col) AndAlso dgv.CurrentCell IsNot Nothing Then
            row = dgv.CurrentCell.RowIndex
            col = dgv.CurrentCell.ColumnIndex
        End If
        If Not CeldaValida(dgv, row, col) Then Return ""
        Return TextoCelda(dgv, row, col)
    End Function

    Private Function CeldaValida(dgv As DataGridView, rowIndex As Integer, columnIndex As Integer) As Boolean
        Return rowIndex >= 0 AndAlso columnIndex >= 0 AndAlso
               rowIndex < dgv.Rows.Count AndAlso columnIndex < dgv.Columns.Count AndAlso
               Not dgv.Rows(rowIndex).IsNewRow AndAlso dgv.Columns(columnIndex).Visible
    End Function

    Private Function TextoCelda(dgv As DataGridView, rowIndex As Integer, columnIndex As Integer) As String
        If Not CeldaValida(dgv, rowIndex, columnIndex) Then Return ""
        ' FormattedValue is used so the copied text matches what the cell displays, with its
        ' formatting, rather than the raw bound value. Nothing and DBNull both give "".
        Dim valor = dgv.Rows(rowIndex).Cells(columnIndex).FormattedValue
        If valor Is Nothing OrElse IsDBNull(valor) Then Return ""
        Return Convert.ToString(valor, System.Globalization.CultureInfo.CurrentCulture)
    End Function

    ' ==================================================================
    '  HELPERS - FILAS/COLUMNAS A EXPORTAR
    ' ==================================================================

    ''' <summary>Filas seleccionadas y visibles, ordenadas por índice para
    ''' preservar el orden que el usuario ve en el grid.</summary>
    Private Function FilasSeleccionadasVisibles(dgv As DataGridView) As List(Of DataGridViewRow)
        Dim rows As New List(Of DataGridViewRow)()
        For Each r As DataGridViewRow In dgv.SelectedRows
            If r IsNot Nothing AndAlso Not r.IsNewRow AndAlso r.Visible Then rows.Add(r)
        Next
        ' Sorting by Index puts rows in grid order, whatever order SelectedRows lists them in.
        rows.Sort(Function(a, b) a.Index.CompareTo(b.Index))
        Return rows
    End Function

    Private Function FilasGridVisibles(dgv As DataGridView) As List(Of DataGridViewRow)
        Dim rows As New List(Of DataGridViewRow)()
        For Each r As DataGridViewRow In dgv.Rows
            If r IsNot Nothing AndAlso Not r.IsNewRow AndAlso r.Visible Then rows.Add(r)
        Next
        Return rows
    End Function

    Private Function ContarFilasSeleccionadasVisibles(dgv As DataGridView) As Integer
        Return FilasSeleccionadasVisibles(dgv).Count
    End Function

    Private Function ContarFilasGridVisibles(dgv As DataGridView) As Integer
        Dim n As Integer = 0
        For Each r As DataGridViewRow In dgv.Rows
            If r IsNot Nothing AndAlso Not r.IsNewRow AndAlso r.Visible Then n += 1
        Next
        Return n
    End Function

    Private Function ColumnasVisiblesOrdenadas(dgv As DataGridView) As List(Of DataGridViewColumn)
        Dim cols As New List(Of DataGridViewColumn)()
        For Each c As DataGridViewColumn In dgv.Columns
            If c IsNot Nothing AndAlso c.Visible Then cols.Add(c)
        Next
        ' Columns are ordered by DisplayIndex so the copy follows the order the user sees after
        ' dragging columns, not the Columns collection order.
        cols.Sort(Function(a, b) a.DisplayIndex.CompareTo(b.DisplayIndex))
        Return cols
    End Function

    ''' <summary>TSV con codificación de campos al estilo de Excel (entrecomillado
    ''' según convención RFC 4180 admitida por Excel).</summary>
    Private Function ConstruirTsv(dgv As DataGridView, filas As IList(Of DataGridViewRow), incluirCabecera As Boolean) As String
        Dim cols As List(Of DataGridViewColumn) = ColumnasVisiblesOrdenadas(dgv)
        ' With no visible columns or no rows, nothing is built. The empty result then makes
        ' EstablecerPortapapelesTexto report failure.
        If cols.Count = 0 OrElse filas Is Nothing OrElse filas.Count = 0 Then Return ""
        Dim sb As New Text.StringBuilder()

        If incluirCabecera Then
            ' Each String() returned becomes one header line, matched to the visible columns by
            ' position. A shorter array leaves the trailing columns empty and extra entries are
            ' ignored. When it returns nothing, a single line built from HeaderText is used.
            Dim cabeceras = PorcentajeEndGridEstilo.CabecerasVisiblesParaPortapapeles(dgv)
            If cabeceras Is Nothing OrElse cabeceras.Count = 0 Then
                Dim vec As New List(Of String())()
                vec.Add(cols.Select(Function(c) If(c.HeaderText, "")).ToArray)
                cabeceras = vec
            End If
            For Each columnasFila In cabeceras
                For j As Integer = 0 To cols.Count - 1
                    If j > 0 Then sb.Append(ControlChars.Tab)
                    Dim valor As String = ""
                    If columnasFila IsNot Nothing AndAlso j < columnasFila.Length Then valor = If(columnasFila(j), "")
                    sb.Append(EscaparCampoTsv(valor))
                Next
                sb.Append(ControlChars.CrLf)
            Next
        End If

        For Each r As DataGridViewRow In filas
            For j As Integer = 0 To cols.Count - 1
                If j > 0 Then sb.Append(ControlChars.Tab)
                sb.Append(EscaparCampoTsv(TextoCelda(dgv, r.Index, cols(j).Index)))
            Next
            sb.Append(ControlChars.CrLf)
        Next
        Return sb.ToString()
    End Function

    Private Function EscaparCampoTsv(valor As String) As String
        If valor Is Nothing Then Return ""
        ' Si trae cualquier carácter controlado, entrecomillado para que
        ' Excel lo interprete como un solo campo conservando saltos.
        If valor.IndexOfAny(New Char() {ControlChars.Tab, ControlChars.Cr, ControlChars.Lf, """"c}) >= 0 Then
            Return """" & valor.Replace("""", """""") & """"
        End If
        Return valor
    End Function

    ' ==================================================================
    '  PORTAPAPELES (con fallback)
    ' ==================================================================

    Private Function EstablecerPortapapelesTexto(texto As String) As Boolean
        ' Clipboard.SetText rejects an empty string, so empty input is reported as a failure
        ' before the call. Callers check for empty text first, so "No hay texto" is shown instead.
        If String.IsNullOrEmpty(texto) Then Return False
        Try
            Clipboard.SetText(texto, TextDataFormat.UnicodeText)
            Return True
        Catch
            ' Alternativa: SetDataObject con copia persistente.
            Try
                ' Passing True keeps the data on the clipboard after the application exits. This
                ' is tried only when SetText threw, for example while another process holds the
                ' clipboard.
                Clipboard.SetDataObject(texto, True)
                Return True
            Catch
                Return False
            End Try
        End Try
    End Function

End Module
