''' <summary>
''' Shows a modal checklist where the user picks which END column blocks stay visible, and returns
''' the edited choices or Nothing. Mostrar builds the private DlgEndsVisibles form and passes the
''' items and the optional codes with requerido to Inicializar. It shows the form and reads
''' ObtenerResultado only when Aceptado is set. The form works on its own copies of the items. Every
''' check, filter and bulk button writes MostrarBloque on those copies, and RellenarLista then
''' rebuilds the visible list from them, so the caller's objects are never modified.
''' </summary>
Public NotInheritable Class PorcentajeEndDlgEndsVisibles

    Public NotInheritable Class ItemEnd
        Public Property CodEnd As String
        Public Property Etiqueta As String
        Public Property MostrarBloque As Boolean
    End Class

    Public Shared Function Mostrar(owner As Form, items As IList(Of ItemEnd), Optional codEndsConRequerido As ICollection(Of String) = Nothing) As IList(Of ItemEnd)
        ' Null or empty input returns Nothing without showing anything, the same value a cancelled
        ' dialog gives.
        If items Is Nothing OrElse items.Count = 0 Then Return Nothing
        Using dlg As New DlgEndsVisibles()
            dlg.Inicializar(items, codEndsConRequerido)
            ' With an owner the dialog is centred on it and modal to it; without one it keeps the
            ' default start position.
            If owner IsNot Nothing Then
                dlg.StartPosition = FormStartPosition.CenterParent
                dlg.ShowDialog(owner)
            Else
                dlg.ShowDialog()
            End If
            ' Aceptado is set only by a successful Aplicar, so closing with Cancelar, Esc or the
            ' window box falls through to Nothing.
            If dlg.Aceptado Then Return dlg.ObtenerResultado()
        End Using
        Return Nothing
    End Function

    Private NotInheritable Class DlgEndsVisibles
        Inherits Form

        ''' <summary>
        ''' Copies of the caller's items in their original order; this list, not the CheckedListBox,
        ''' is the source of truth for MostrarBloque, and the list box only mirrors the filtered
        ''' subset.
        ''' </summary>
        Private ReadOnly _copia As New List(Of ItemEnd)()
        ''' <summary>
        ''' Codes with requerido, trimmed and compared ignoring case, so "e07" matches an item whose
        ''' CodEnd is " E07 ".
        ''' </summary>
        Private ReadOnly _conRequerido As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Private _filtroActual As String = ""
        Private _clb As CheckedListBox
        Private _tbBuscar As TextBox
        Private _btConRequerido As Button
        Private ReadOnly _tips As New ToolTip()
        Public Property Aceptado As Boolean

        Public Sub Inicializar(items As IList(Of ItemEnd), Optional codEndsConRequerido As ICollection(Of String) = Nothing)
            _copia.Clear()
            For Each it In items
                ' Each item is copied field by field, so edits made here never reach the caller's
                ' objects, even when the dialog is cancelled.
                _copia.Add(New ItemEnd() With {.CodEnd = it.CodEnd, .Etiqueta = it.Etiqueta, .MostrarBloque = it.MostrarBloque})
            Next
            _conRequerido.Clear()
            If codEndsConRequerido IsNot Nothing Then
                For Each c In codEndsConRequerido
                    ' Blank entries are skipped, so the set can end up empty even when a non-empty
                    ' collection was passed.
                    If Not String.IsNullOrWhiteSpace(c) Then _conRequerido.Add(c.Trim())
                Next
            End If
            If _btConRequerido IsNot Nothing Then
                ' The button shows whenever a collection was supplied, even an empty one;
                ' OnConRequeridoClick then reports that none qualify.
                _btConRequerido.Visible = (codEndsConRequerido IsNot Nothing)
            End If
            RellenarLista()
        End Sub

        Public Function ObtenerResultado() As IList(Of ItemEnd)
            Return _copia
        End Function

        Public Sub New()
            Me.Text = "Columnas END en detalle uniones"
            Me.FormBorderStyle = FormBorderStyle.Sizable
            Me.MinimizeBox = False
            Me.Width = 380
            Me.Height = 480
            Me.MinimumSize = New Size(320, 360)

            Dim lb As New Label() With {
                .Dock = DockStyle.Top,
                .Height = 36,
                .Padding = New Padding(8, 8, 8, 4),
                .Text = "Marque los END cuyo bloque de columnas desea ver en el detalle."
            }

            _tbBuscar = New TextBox() With {.Dock = DockStyle.Top}
            AddHandler _tbBuscar.TextChanged, AddressOf OnBuscarTextChanged

            _clb = New CheckedListBox() With {
                .Dock = DockStyle.Fill,
                .CheckOnClick = True,
                .IntegralHeight = False,
                .BorderStyle = BorderStyle.FixedSingle,
                .DisplayMember = "Etiqueta"
            }
            AddHandler _clb.ItemCheck, AddressOf OnItemCheck

            Dim pnlBtns As New FlowLayoutPanel() With {
                .Dock = DockStyle.Top,
                .Height = 34,
                .FlowDirection = FlowDirection.LeftToRight,
                .Padding = New Padding(6, 4, 6, 0),
                .WrapContents = False
            }
            Dim bt As New Button() With {.Text = "Todos", .Width = 64, .Height = 26}
            Dim bn As New Button() With {.Text = "Ninguno", .Width = 72, .Height = 26}
            ' Hidden until Inicializar receives a collection of codes with requerido.
            _btConRequerido = New Button() With {.Text = "Con requerido", .Width = 104, .Height = 26, .Visible = False}
            Dim bi As New Button() With {.Text = "Invertir", .Width = 68, .Height = 26}
            AddHandler bt.Click, AddressOf OnTodosClick
            AddHandler bn.Click, AddressOf OnNingunoClick
            AddHandler _btConRequerido.Click, AddressOf OnConRequeridoClick
            AddHandler bi.Click, AddressOf OnInvertirClick
            pnlBtns.Controls.Add(bt)
            pnlBtns.Controls.Add(bn)
            pnlBtns.Controls.Add(_btConRequerido)
            pnlBtns.Controls.Add(bi)
            _tips.SetToolTip(_btConRequerido, "Deja marcados solo los END con algún requerido en las uniones visibles del detalle (filtro actual).")

            Dim pnlAcciones As New FlowLayoutPanel() With {
                .Dock = DockStyle.Bottom,
                .Height = 40,
                .FlowDirection = FlowDirection.RightToLeft,
                .Padding = New Padding(8, 6, 8, 6),
                .WrapContents = False
            }
            Dim btCancel As New Button() With {.Text = "Cancelar", .Width = 84, .Height = 28, .DialogResult = DialogResult.Cancel}
            ' No DialogResult is set here, so OnAplicarClick can keep the dialog open when nothing
            ' is checked.
            Dim btOk As New Button() With {.Text = "Aplicar", .Width = 84, .Height = 28}
            AddHandler btOk.Click, AddressOf OnAplicarClick
            pnlAcciones.Controls.Add(btCancel)
            pnlAcciones.Controls.Add(btOk)

            Dim pnlCentro As New Panel() With {.Dock = DockStyle.Fill, .Padding = New Padding(8, 0, 8, 4)}
            pnlCentro.Controls.Add(_clb)
            ' WinForms docks the last-added control first, so this order puts pnlAcciones at the
            ' bottom and the label at the top, with the search box and button strip under it and
            ' pnlCentro filling the rest.
            Controls.Add(pnlCentro)
            Controls.Add(pnlBtns)
            Controls.Add(_tbBuscar)
            Controls.Add(lb)
            Controls.Add(pnlAcciones)
            ' Enter runs the Aplicar validation; Esc closes through btCancel's DialogResult.Cancel
            ' without setting Aceptado.
            AcceptButton = btOk
            CancelButton = btCancel
        End Sub

        Private Sub RellenarLista()
            _clb.BeginUpdate()
            _clb.Items.Clear()
            For Each it In _copia
                ' An item stays when the filter occurs anywhere in its label or its code, ignoring
                ' case; e.g. filter "07" keeps CodEnd "E07" even if its label lacks that text.
                If _filtroActual.Length > 0 AndAlso Not (it.Etiqueta.IndexOf(_filtroActual, StringComparison.OrdinalIgnoreCase) >= 0 OrElse it.CodEnd.IndexOf(_filtroActual, StringComparison.OrdinalIgnoreCase) >= 0) Then
                    Continue For
                End If
                ' The check state comes from the copy, so items that reappear after the filter
                ' changes keep the marks they had while hidden.
                _clb.Items.Add(it, it.MostrarBloque)
            Next
            _clb.EndUpdate()
        End Sub

        Private Sub OnBuscarTextChanged(sender As Object, e As EventArgs)
            _filtroActual = _tbBuscar.Text.Trim()
            RellenarLista()
        End Sub

        Private Sub OnTodosClick(sender As Object, e As EventArgs)
            For Each it In _copia
                it.MostrarBloque = True
            Next
            RellenarLista()
        End Sub

        Private Sub OnNingunoClick(sender As Object, e As EventArgs)
            For Each it In _copia
                it.MostrarBloque = False
            Next
            RellenarLista()
        End Sub

        Private Sub OnConRequeridoClick(sender As Object, e As EventArgs)
            If _conRequerido.Count = 0 Then
                MessageBox.Show(Me, "Ningún END tiene requeridos en las uniones visibles con el filtro actual.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            For Each it In _copia
                ' Items whose trimmed code is in the set become visible and all others hidden;
                ' e.g. set {E02} with items E01 and E02 leaves only E02 marked. A null code
                ' becomes "" and never matches.
                it.MostrarBloque = _conRequerido.Contains((If(it.CodEnd, "")).Trim())
            Next
            RellenarLista()
        End Sub

        Private Sub OnInvertirClick(sender As Object, e As EventArgs)
            For Each it In _copia
                it.MostrarBloque = Not it.MostrarBloque
            Next
            RellenarLista()
        End Sub

        Private Sub OnItemCheck(sender As Object, e As ItemCheckEventArgs)
            ' e.Index refers to the filtered list, so the item is read from Items rather than from
            ' _copia by position.
            Dim it = TryCast(_clb.Items(e.Index), ItemEnd)
            If it IsNot Nothing Then
                ' ItemCheck fires before the box changes, so NewValue is the state being applied;
                ' only Checked counts as visible.
                it.MostrarBloque = (e.NewValue = CheckState.Checked)
            End If
        End Sub

        Private Sub OnAplicarClick(sender As Object, e As EventArgs)
            ' The count covers all copies, not just the filtered ones, so an item that is checked
            ' but hidden by the search still satisfies the rule.
            Dim contMost = _copia.Where(Function(x) x.MostrarBloque).Count()
            If contMost <= 0 Then
                MessageBox.Show(Me, "Debe quedar visible al menos un END.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return
            End If
            ' Set before closing so Mostrar knows to return the result.
            Aceptado = True
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End Sub
    End Class
End Class
